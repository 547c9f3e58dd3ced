' Builds the triangulated top surface of a bridge deck's beams from drawing entities. Custom beams
' contribute the top mesh of their placed geometry; other beams contribute a four-point top
' polyline split into two triangles, and a custom beam replaces any polyline with the same span
' and row. When row connection is on, contours are grouped by span and ordered by row, and
' connector triangles are added between neighbouring rows and between the end border of one span
' and the start border of the next. Without custom beams the raw four-point contours are joined
' directly; with them, every contour is converted to a common form and joined through a clip
' context built from the panels already produced.
Option Strict On

Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg.Entities

Partial Public NotInheritable Class BridgeDeckBuilder

#Region "Surface building"

    ''' <summary>
    ''' Returns an empty list when no objects are given. Panel triangles are always added first, and
    ''' connector triangles follow only when connectRows is True.
    ''' </summary>
    Private Shared Function GetBeamTopSurface(bridgeObjects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)), Optional connectRows As Boolean = True) As List(Of BeamTopTriangle)
        Dim resultTriangles As New List(Of BeamTopTriangle)
        If bridgeObjects Is Nothing Then Return resultTriangles

        Dim topSurfaceContours As New List(Of BeamTopSurfaceContour)
        Dim customTopBeamKeys As New HashSet(Of String)(StringComparer.Ordinal)
        ' Custom beams come first so their span:row keys are known before the polylines are read.
        ' A beam without a line axis or custom geometry is skipped and adds neither triangles nor
        ' a key.
        If bridgeObjects.ContainsKey(StructureElement.typeObject.axisBeam) AndAlso bridgeObjects(StructureElement.typeObject.axisBeam) IsNot Nothing Then
            For Each customBeamElement As StructureElement In bridgeObjects(StructureElement.typeObject.axisBeam)
                Dim axisLine = TryCast(customBeamElement?.DWGEntity, DwgLine)
                Dim beam = customBeamElement?.getBeamI()
                If axisLine Is Nothing OrElse beam Is Nothing OrElse beam.CustomGeometry Is Nothing Then Continue For

                Dim topMesh = BridgeCustomBeamPlacementGeometry.CreateWorldTopMesh(beam, axisLine.StartPoint, axisLine.EndPoint)
                For Each triangle In topMesh.Triangles
                    AddStripTriangle(resultTriangles, topMesh.Vertices(triangle.A), topMesh.Vertices(triangle.B), topMesh.Vertices(triangle.C))
                Next

                topSurfaceContours.Add(CreateCustomBeamTopContour(beam, axisLine, topMesh))
                ' The key lets a polyline top for the same span and row be dropped below, so the
                ' surface is not built twice.
                customTopBeamKeys.Add(GetBeamTopKey(beam.numberProlet, beam.numberRow))
            Next
        End If

        Dim contours As New List(Of BeamTopContour)
        If bridgeObjects.ContainsKey(StructureElement.typeObject.counterTopBeam) AndAlso bridgeObjects(StructureElement.typeObject.counterTopBeam) IsNot Nothing Then
            For Each topElement As StructureElement In bridgeObjects(StructureElement.typeObject.counterTopBeam)
                Dim topPoly3D = TryCast(topElement.DWGEntity, DwgPolyline3D)
                ' Only the first four vertices are used as the panel corners. Shorter polylines
                ' cannot form a quad and are ignored.
                If topPoly3D Is Nothing OrElse topPoly3D.Count < 4 Then Continue For

                Dim beam = topElement.getCounterBeam()
                Dim spanIndex = If(beam Is Nothing, 0, beam.numberProlet)
                ' With no beam the contour gets span 0 and its position in the list as the row,
                ' e.g. the third such polyline becomes row 2 of span 0.
                Dim rowIndex = If(beam Is Nothing, contours.Count, beam.numberRow)
                If customTopBeamKeys.Contains(GetBeamTopKey(spanIndex, rowIndex)) Then Continue For

                contours.Add(New BeamTopContour(spanIndex, rowIndex, topPoly3D.Take(4).ToArray()))
            Next
        End If

        For Each contour In contours
            ' Each quad is split along the diagonal from point 0 to point 2 into triangles (0,1,2)
            ' and (2,3,0).
            resultTriangles.Add(New BeamTopTriangle(contour.Points(0), contour.Points(1), contour.Points(2)))
            resultTriangles.Add(New BeamTopTriangle(contour.Points(2), contour.Points(3), contour.Points(0)))
        Next

        ' Without connection the result is just the custom meshes plus the split quads.
        If Not connectRows Then Return resultTriangles

        'Группируем контуры по пролетам, чтобы потом связать ряды внутри этих пролетов.
        Dim contoursBySpan = contours.GroupBy(Function(contour) contour.Span).OrderBy(Function(spanGroup) spanGroup.Key).Select(Function(spanGroup) spanGroup.OrderBy(Function(contour) contour.Row).ToList()).ToList()
        If topSurfaceContours.Count = 0 Then
            'Считаем, что внутри пролета контуры идут подряд, поэтому соединяем все пары соседних верхних панелей.
            For Each contoursList In contoursBySpan
                For i = 0 To contoursList.Count - 2
                    Dim firstContour As BeamTopContour = contoursList(i)
                    Dim secondContour As BeamTopContour = contoursList(i + 1)
                    ' Rows are joined by a strip from corners 3 and 2 of the lower row to corners
                    ' 1 and 0 of the next row. Row numbers are not checked for gaps here, so rows
                    ' 1 and 3 with no row 2 are still joined.
                    resultTriangles.Add(New BeamTopTriangle(firstContour.Points(3), firstContour.Points(2), secondContour.Points(1)))
                    resultTriangles.Add(New BeamTopTriangle(secondContour.Points(1), secondContour.Points(0), firstContour.Points(3)))
                Next
            Next

            'Теперь соединяем соседние пролеты.
            For iSpan = 0 To contoursBySpan.Count - 2
                ' The end border of a span is corners 1 and 2 of each contour, and the start
                ' border of the next span is corners 0 and 3, both in row order. Unlike the custom
                ' branch, span numbers are not checked for being consecutive.
                Dim firstSpanBorder As New List(Of Vector3D)
                For Each contour In contoursBySpan(iSpan)
                    firstSpanBorder.Add(contour.Points(1))
                    firstSpanBorder.Add(contour.Points(2))
                Next

                Dim secondSpanBorder As New List(Of Vector3D)
                For Each contour In contoursBySpan(iSpan + 1)
                    secondSpanBorder.Add(contour.Points(0))
                    secondSpanBorder.Add(contour.Points(3))
                Next

                ConnectBeamTopBorders(resultTriangles, firstSpanBorder, secondSpanBorder)
            Next

            Return resultTriangles
        End If

        'Есть пользовательские балки: обычные контуры приводятся к общему виду и соединяются вместе с ними.
        Dim legacySurfaceContours As New List(Of BeamTopSurfaceContour)(topSurfaceContours)
        legacySurfaceContours.AddRange(contours.Select(Function(contour) CreateLegacyBeamTopSurfaceContour(contour)))
        ' The clip context is built from every panel triangle made so far, custom meshes included,
        ' before any connector is added.
        Dim connectorClipContext As New BeamTopConnectorClipContext(resultTriangles)

        Dim surfaceBySpan = legacySurfaceContours.GroupBy(Function(contour) contour.Span).OrderBy(Function(spanGroup) spanGroup.Key).Select(Function(spanGroup) spanGroup.OrderBy(Function(contour) contour.Row).ToList()).ToList()
        'Внутри пролета соединяем только соседние ряды.
        For Each contoursList In surfaceBySpan
            For i = 0 To contoursList.Count - 2
                ' Only rows next to each other in row order are joined.
                ConnectBeamTopRows(resultTriangles, contoursList(i), contoursList(i + 1), connectorClipContext)
            Next
        Next

        'Затем соединяем соседние пролеты.
        For iSpan = 0 To surfaceBySpan.Count - 2
            ' Spans whose numbers differ by more than one, such as 2 and 4, are left unconnected.
            ' Index 0 is valid because each group holds at least one contour.
            If surfaceBySpan(iSpan + 1)(0).Span <> surfaceBySpan(iSpan)(0).Span + 1 Then Continue For

            Dim firstSpanBorder As New List(Of Vector3D)
            For Each contour In surfaceBySpan(iSpan)
                ' Borders of all rows in the span are joined end to end in row order into one
                ' polyline.
                firstSpanBorder.AddRange(contour.EndBorder)
            Next

            Dim secondSpanBorder As New List(Of Vector3D)
            For Each contour In surfaceBySpan(iSpan + 1)
                secondSpanBorder.AddRange(contour.StartBorder)
            Next

            ConnectBeamTopBordersClipped(resultTriangles, firstSpanBorder, secondSpanBorder, connectorClipContext)
        Next

        Return resultTriangles
    End Function

    Private Shared Function GetBeamTopKey(span As Integer, row As Integer) As String
        ' The invariant culture keeps keys stable across locales, and the colon separator keeps
        ' pairs such as (1,23) and (12,3) distinct.
        Return span.ToString(System.Globalization.CultureInfo.InvariantCulture) & ":" & row.ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Groups the mesh vertices into cross-sections along the beam axis and takes side points and
    ''' end borders from them, so a custom beam can be joined like a polyline contour. A zero-length
    ''' axis or a mesh with fewer than two sections throws.
    ''' </summary>
    Private Shared Function CreateCustomBeamTopContour(beam As BeamI, axis As DwgLine, topMesh As BridgeCustomBeamMesh) As BeamTopSurfaceContour
        Dim axisDirection = axis.EndPoint - axis.StartPoint
        If axisDirection.Length <= GeometryTolerance Then
            Throw New InvalidOperationException("Ось пользовательской балки имеет нулевую длину.")
        End If

        axisDirection.Normalize()
        Dim helper = Vector3D.UnitZ
        ' For an almost vertical axis, the cross product with Z would be near zero, so Y is used
        ' to get a valid transverse direction.
        If Math.Abs(Vector3D.Dot(helper, axisDirection)) > 0.999 Then helper = Vector3D.UnitY
        Dim transverse = Vector3D.Cross(helper, axisDirection)
        transverse.Normalize()

        ' Distances along the axis are measured from a point moved back by beam.a from the axis
        ' start.
        Dim topLinePoint = axis.StartPoint - axisDirection * beam.a
        Dim groupedVertices As New SortedDictionary(Of Long, List(Of CustomBeamTopVertex))
        For Each vertex In topMesh.Vertices
            Dim relative = vertex - topLinePoint
            Dim offset = Vector3D.Dot(relative, axisDirection)
            Dim transversePosition = Vector3D.Dot(relative, transverse)
            ' Vertices whose quantized axial distances match fall into one cross-section, and the
            ' sorted keys keep the sections in order along the axis.
            Dim key = QuantizeCoordinate(offset)
            Dim bucket As List(Of CustomBeamTopVertex) = Nothing
            If Not groupedVertices.TryGetValue(key, bucket) Then
                bucket = New List(Of CustomBeamTopVertex)()
                groupedVertices.Add(key, bucket)
            End If
            bucket.Add(New CustomBeamTopVertex(offset, transversePosition, vertex))
        Next

        If groupedVertices.Count < 2 Then
            Throw New InvalidOperationException("Верхняя поверхность пользовательской балки не содержит продольной границы.")
        End If

        ' For an axis of 30 with a and b of 0.5, the length is 31, and a section whose averaged
        ' Station is 15.5 gets station 0.5.
        Dim beamLength = axis.Length + beam.a + beam.b
        Dim leftSide As New List(Of BeamTopSidePoint)()
        Dim rightSide As New List(Of BeamTopSidePoint)()
        For Each bucket In groupedVertices.Values
            Dim minTransverse = bucket.Min(Function(value) value.Offset)
            Dim maxTransverse = bucket.Max(Function(value) value.Offset)
            ' The station is clamped to the range 0 to 1.
            Dim station = Math.Max(0.0, Math.Min(1.0, bucket.Average(Function(value) value.Station) / beamLength))
            ' Points within tolerance of the smallest and largest Offset in the section form the
            ' two side lines. Among those, the highest point by Z is taken.
            leftSide.Add(New BeamTopSidePoint(station, bucket.Where(Function(value) value.Offset <= minTransverse + GeometryTolerance).OrderByDescending(Function(value) value.Point.Z).First().Point))
            rightSide.Add(New BeamTopSidePoint(station, bucket.Where(Function(value) value.Offset >= maxTransverse - GeometryTolerance).OrderByDescending(Function(value) value.Point.Z).First().Point))
        Next

        ' The sections with the smallest and largest keys become the start and end borders used
        ' when spans are joined.
        Dim startBorder = CreateCustomBeamTopBorder(groupedVertices.Values.First())
        Dim endBorder = CreateCustomBeamTopBorder(groupedVertices.Values.Last())
        Return New BeamTopSurfaceContour(beam.numberProlet, beam.numberRow, leftSide, rightSide, startBorder, endBorder)
    End Function
#End Region

End Class
