' Picks, for one span and one side, the beam whose outer top edge a console attaches to, and
' checks that stored beam geometry still agrees with the beam parameters. Resolve builds one
' attachment per beam axis of the span, either from the published mesh of a custom beam
' (PublishedCustomSource, LocalRoot, ReadPublishedMesh) or from the saved top contour of a
' standard beam (ValidatePublishedTop). It then compares every pair of beams in plan to find the
' single outermost one, using AtProjection to sample positions along each edge. SceneFingerprint
' hashes the same source objects, so a caller can tell when any input Resolve reads has changed.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg.Entities
Imports Topomatic.Visualization.Runtime

Friend NotInheritable Class BridgeEdgeConsoleSourceAdapter
    ''' <summary>
    ''' Tolerance in model units for comparing the published custom mesh with the mesh rebuilt from
    ''' parameters; it is looser than the 1e-7 applied to the rebuilt mesh itself, so differences up
    ''' to 5e-5 between the two are accepted.
    ''' </summary>
    Private Const NativeTolerance As Double = 0.00005

    ''' <summary>
    ''' Every failure is an ArgumentException carrying a user message, and no partial result is
    ''' returned. travelDirection need not be unit length because it is normalised below, but a zero
    ''' vector would make every projection NaN.
    ''' </summary>
    Friend Shared Function Resolve(ByVal objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)), ByVal item As BridgeEdgeConsoleItem, ByVal travelDirection As Vector2D) As BridgeEdgeConsoleAttachment
        If objects Is Nothing Then Throw New ArgumentException("Объекты сооружения отсутствуют.")
        Dim beams As List(Of StructureElement) = Nothing
        Dim customTops As List(Of StructureElement) = Nothing
        ' Axis beams are required, while counter-top contours are optional here; a missing contour
        ' list only fails later, when a standard beam finds no matching contour.
        If Not objects.TryGetValue(StructureElement.typeObject.axisBeam, beams) OrElse beams Is Nothing Then Throw New ArgumentException("В сооружении нет осей балок.")
        objects.TryGetValue(StructureElement.typeObject.counterTopBeam, customTops)
        Dim span As New List(Of BridgeEdgeConsoleAttachment)
        Dim rowIds As New HashSet(Of Integer)
        For Each element In beams
            ' Beam parameters come from the JSON in KeyParameter, and a second axis with the same
            ' row in this span is rejected.
            Dim beam = JsonConvert.DeserializeObject(Of BeamI)(element.KeyParameter)
            If beam.numberProlet <> item.SpanNumber Then Continue For
            If Not rowIds.Add(beam.numberRow) Then Throw New ArgumentException("Найдено несколько осей одной балки.")
            Dim axis = TryCast(element.DWGEntity, DwgLine)
            If axis Is Nothing Then Throw New ArgumentException("Ось балки должна быть отрезком.")
            Dim source As BridgeEdgeConsoleAttachment
            ' Beams with CustomGeometry are checked against their published mesh. Every other beam
            ' needs exactly one counter-top polyline with the same span and row numbers, which are
            ' read from each candidate's KeyParameter JSON.
            If beam.CustomGeometry IsNot Nothing Then
                source = PublishedCustomSource(objects, axis, beam, item.Side, travelDirection)
            Else
                Dim matched = If(customTops, New List(Of StructureElement)()).Where(Function(candidate)
                                                                                       Dim values = JObject.Parse(candidate.KeyParameter)
                                                                                       Return CInt(values("numberProlet")) = beam.numberProlet AndAlso CInt(values("numberRow")) = beam.numberRow
                                                                                   End Function).ToList()
                If matched.Count <> 1 Then Throw New ArgumentException("Требуется ровно один актуальный верхний контур для каждой балки пролёта.")
                Dim source3 = TryCast(matched(0).DWGEntity, DwgPolyline3D)
                If source3 Is Nothing Then Throw New ArgumentException("Неизвестный тип верхнего контура балки.")
                Dim top As New List(Of Vector3D)
                For i = 0 To source3.Count - 1 : top.Add(source3.Item(i)) : Next
                ' The stored contour is used only if it matches the top rebuilt from the axis and
                ' parameters, allowing any starting corner and either vertex order.
                ValidatePublishedTop(axis, beam, top)
                source = BridgeEdgeConsoleSourceGeometry.FromStandardTopContour(axis.StartPoint, axis.EndPoint, top, item.Side, travelDirection)
            End If
            ' The attachment is rewrapped so its identity fields come from the axis element. Its
            ' hash combines the geometry fingerprint with the axis parameters, so a change in
            ' either gives a new hash.
            span.Add(New BridgeEdgeConsoleAttachment(source.RootKnots, source.Outward, item.Side, BridgeEdgeConsoleSourceGeometry.Hash(source.Fingerprint & element.KeyParameter), element.IdElement, beam.numberProlet, beam.numberRow))
        Next
        If span.Count = 0 Then Throw New ArgumentException("В выбранном пролёте нет балок.")

        ' The side vector is travel turned a quarter turn counter-clockwise, which is left in
        ' plan: travel (1, 0) gives (0, 1), and for the right side it becomes (0, -1). Both
        ' projections measure from the first knot of the first beam, so only their differences
        ' matter.
        Dim side As New Vector2D(-travelDirection.Y, travelDirection.X)
        side /= side.Length
        If item.Side = BridgeEdgeConsoleSide.Right Then side *= -1.0
        Dim travel = travelDirection / travelDirection.Length
        Dim origin = span(0).RootKnots(0).Point
        Dim travelProjection = Function(p As Vector3D) (p.X - origin.X) * travel.X + (p.Y - origin.Y) * travel.Y
        Dim sideProjection = Function(p As Vector3D) (p.X - origin.X) * side.X + (p.Y - origin.Y) * side.Y
        For Each source In span
            For i = 1 To source.RootKnots.Count - 1
                ' Knots must advance strictly along travel, so that each station maps to a single
                ' edge point; this also keeps AtProjection from dividing by a zero-length step.
                If travelProjection(source.RootKnots(i).Point) <= travelProjection(source.RootKnots(i - 1).Point) + 0.0000001 Then
                    Throw New ArgumentException("Наружная граница не однозначна вдоль оси сооружения.")
                End If
            Next
        Next
        Dim covered As New HashSet(Of BridgeEdgeConsoleAttachment)
        ' Every pair of beams is compared over the stretch both of them cover along travel, and in
        ' each pair the beam lying further inward is marked as covered.
        For firstIndex = 0 To span.Count - 2
            For secondIndex = firstIndex + 1 To span.Count - 1
                Dim left = span(firstIndex)
                Dim right = span(secondIndex)
                Dim start = Math.Max(travelProjection(left.RootKnots.First().Point), travelProjection(right.RootKnots.First().Point))
                Dim finish = Math.Min(travelProjection(left.RootKnots.Last().Point), travelProjection(right.RootKnots.Last().Point))
                ' The overlap runs from the later start to the earlier end, so ranges 0–30 and
                ' 5–25 give 5–25. Beams that only touch end to end are rejected.
                If finish - start <= 0.000001 Then Throw New ArgumentException("У балок нет общего продольного участка для выбора крайней стороны.")
                ' Between neighbouring samples both edges are linear, so their difference is
                ' linear too; one sign at every sample therefore means the edges cannot cross in
                ' between.
                Dim samples = left.RootKnots.Concat(right.RootKnots).Select(Function(knot) travelProjection(knot.Point)).Where(Function(x) x > start AndAlso x < finish).Concat({start, finish})
                Dim sign = 0
                For Each q In samples
                    Dim difference = sideProjection(AtProjection(left, q, travelProjection)) - sideProjection(AtProjection(right, q, travelProjection))
                    ' A difference within 1e-6 counts as touching, and a change of sign means the
                    ' edges cross; either case stops the search.
                    If Math.Abs(difference) <= 0.000001 OrElse (sign <> 0 AndAlso sign <> Math.Sign(difference)) Then Throw New ArgumentException("Балки пересекаются или крайняя сторона меняется вдоль пролёта.")
                    sign = Math.Sign(difference)
                Next
                ' A positive difference means the first beam lies further toward the chosen side,
                ' so the second one is covered. For three beams at side offsets 0, 1 and 2, the
                ' three pairs mark the first two as covered and leave the third.
                covered.Add(If(sign > 0, right, left))
            Next
        Next
        Dim outer = span.Where(Function(source) Not covered.Contains(source)).ToList()
        ' Each pair covers one of its two beams, so at most one beam can stay uncovered. Zero
        ' uncovered beams happens only when the pairwise results form a cycle. A span with a
        ' single beam has no pairs, so that beam is the result.
        If outer.Count <> 1 Then Throw New ArgumentException("Не удалось однозначно выбрать крайнюю балку.")
        Dim result = outer(0)
        ' A saved source is matched by axis id first and, if no attachment has that id, by row;
        ' the match must still be the outer beam. Without a saved id, a row of 0 skips the check,
        ' and any other row must equal the outer beam's row.
        If Not String.IsNullOrWhiteSpace(item.SourceBeamAxisId) Then
            Dim byId = span.Where(Function(source) source.SourceBeamAxisId = item.SourceBeamAxisId).ToList()
            If byId.Count = 0 Then byId = span.Where(Function(source) source.RowNumber = item.SourceBeamRow).ToList()
            If byId.Count <> 1 OrElse byId(0) IsNot result Then Throw New ArgumentException("Сохранённая балка отсутствует или перестала быть крайней. Выберите источник явно.")
        ElseIf item.SourceBeamRow <> 0 AndAlso item.SourceBeamRow <> result.RowNumber Then
            Throw New ArgumentException("Выбранный ряд не является крайним с указанной стороны.")
        End If
        Return result
    End Function

    ''' <summary>
    ''' Builds the "span:row" key that pairs model elements with axes, reading both numbers
    ''' case-insensitively from KeyParameter; span 3 and row 2 give "3:2".
    ''' </summary>
    Private Shared Function SourceKey(ByVal data As StructureElement) As String
        Dim values = JObject.Parse(data.KeyParameter)
        Return CInt(values.GetValue("numberProlet", StringComparison.OrdinalIgnoreCase)).ToString(Globalization.CultureInfo.InvariantCulture) & ":" & CInt(values.GetValue("numberRow", StringComparison.OrdinalIgnoreCase)).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Turns the stored 3D model into a world-coordinate mesh in which each triangle gets its own
    ''' three vertices, so N triangles give 3N vertices, all marked Outer. Models with more than
    ''' 500000 triangles are refused.
    ''' </summary>
    Private Shared Function ReadPublishedMesh(ByVal data As StructureElement) As BridgeCustomBeamMesh
        Dim model = TryCast(data.DWGEntity, DwgModel3DElement)
        If model Is Nothing Then Throw New ArgumentException("Опубликованная модель пользовательской балки отсутствует. Перестройте балку.")
        Dim geometry = BridgeSectionBuilder.GetWorldGeometryStrict(model, model.Position, True, True)
        If geometry.Triangles.Count > 500000 Then Throw New ArgumentException("Опубликованная пользовательская балка превышает допустимую сложность.")
        Dim result = New BridgeCustomBeamMesh()
        For Each triangle In geometry.Triangles
            Dim first = result.Vertices.Count
            For Each point In {triangle.A, triangle.B, triangle.C}
                result.Vertices.Add(New Vector3D(point.X, point.Y, point.Z))
            Next
            result.Triangles.Add(New BridgeCustomBeamTriangle(first, first + 1, first + 2, BridgeCustomBeamTriangleKind.Outer))
        Next
        Return result
    End Function

    ''' <summary>
    ''' The hash ignores both triangle order and vertex order within a triangle. Each point is
    ''' written with round-trip precision, the points of each triangle are sorted, and then the
    ''' triangle strings are sorted, so reversing a triangle's winding leaves the hash unchanged.
    ''' </summary>
    Private Shared Function MeshFingerprint(ByVal mesh As BridgeCustomBeamMesh) As String
        Dim facets As New List(Of String)()
        For Each triangle In mesh.Triangles
            Dim points = {mesh.Vertices(triangle.A), mesh.Vertices(triangle.B), mesh.Vertices(triangle.C)}
            facets.Add(String.Join(";", points.Select(Function(p) p.X.ToString("R", Globalization.CultureInfo.InvariantCulture) & "," & p.Y.ToString("R", Globalization.CultureInfo.InvariantCulture) & "," & p.Z.ToString("R", Globalization.CultureInfo.InvariantCulture)).OrderBy(Function(v) v, StringComparer.Ordinal)))
        Next
        Return BridgeEdgeConsoleSourceGeometry.Hash(String.Join(vbLf, facets.OrderBy(Function(v) v, StringComparer.Ordinal)))
    End Function

    ''' <summary>
    ''' Compares the published model with a mesh rebuilt from the beam parameters, both expressed in
    ''' a frame tied to the axis, and returns the root knots of the published mesh in world
    ''' coordinates. The identity fields are left empty or zero because Resolve fills them from the
    ''' axis element.
    ''' </summary>
    Private Shared Function PublishedCustomSource(ByVal objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)), ByVal axis As DwgLine, ByVal beam As BeamI, ByVal side As BridgeEdgeConsoleSide, ByVal travel As Vector2D) As BridgeEdgeConsoleAttachment
        Dim modelsElement As List(Of StructureElement) = Nothing
        If Not objects.TryGetValue(StructureElement.typeObject.modelBeam, modelsElement) Then
            Throw New ArgumentException("Опубликованная модель пользовательской балки отсутствует. Перестройте балку.")
        End If
        Dim key = beam.numberProlet.ToString(Globalization.CultureInfo.InvariantCulture) & ":" & beam.numberRow.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim models = modelsElement.Where(Function(data) SourceKey(data) = key).ToList()
        If models.Count <> 1 Then Throw New ArgumentException("Для пользовательской балки требуется ровно одна опубликованная модель.")
        Dim published = ReadPublishedMesh(models(0))
        Dim world = BridgeCustomBeamRuntimeGeometry.CreateWorldMesh(beam, axis.StartPoint, axis.EndPoint)

        ' The frame starts at whichever axis end comes first along travel, so local X grows with
        ' travel. Y is horizontal and to the left of X, and Z completes a right-handed frame; for
        ' a level axis, Z points straight up.
        Dim origin = axis.StartPoint
        Dim xAxis = axis.EndPoint - axis.StartPoint
        BridgeEdgeConsoleGeometry.Positive(xAxis.Length, "Длина оси балки")
        xAxis /= xAxis.Length
        If xAxis.X * travel.X + xAxis.Y * travel.Y < 0 Then
            origin = axis.EndPoint
            xAxis *= -1.0
        End If
        Dim yAxis = Vector3D.Cross(Vector3D.UnitZ, xAxis)
        ' Because X has unit length, the length of this cross product is the horizontal part of
        ' the axis direction; below 0.1 the axis is too close to vertical to define a left side.
        If yAxis.Length < 0.1 Then Throw New ArgumentException("Вертикальная пользовательская балка не задаёт сторону примыкания консоли.")
        yAxis /= yAxis.Length
        Dim zAxis = Vector3D.Cross(xAxis, yAxis)
        Dim toAxis = Function(p As Vector3D) New Vector3D(Vector3D.Dot(p - origin, xAxis), Vector3D.Dot(p - origin, yAxis), Vector3D.Dot(p - origin, zAxis))
        Dim actual = LocalRoot(world, toAxis, side, 0.0000001)
        Dim nativeData = LocalRoot(published, toAxis, side, NativeTolerance)
        ' Both meshes must agree, within NativeTolerance, on their available start and end
        ' stations and on the edge point at every knot station of either mesh. Each station is
        ' clamped into each mesh's own range before sampling.
        If Math.Abs(actual.AvailableStartM - nativeData.AvailableStartM) > NativeTolerance OrElse Math.Abs(actual.AvailableEndM - nativeData.AvailableEndM) > NativeTolerance Then
            Throw New ArgumentException("Торцы опубликованной пользовательской балки не соответствуют её оси и параметрам. Перестройте балку.")
        End If
        For Each q In actual.RootKnots.Concat(nativeData.RootKnots).Select(Function(knot) knot.StationM)
            Dim actualStation = Math.Max(actual.AvailableStartM, Math.Min(actual.AvailableEndM, q))
            Dim nativeStation = Math.Max(nativeData.AvailableStartM, Math.Min(nativeData.AvailableEndM, q))
            Dim difference = actual.At(actualStation) - nativeData.At(nativeStation)
            If difference.Length > NativeTolerance Then Throw New ArgumentException("Наружная грань опубликованной пользовательской балки не соответствует её оси и параметрам. Перестройте балку.")
        Next

        ' Knots come from the published mesh and are mapped back to world coordinates, with each
        ' station taken as the plan distance from the frame origin along the axis. Outward points
        ' to the frame's left for the left side and to its right otherwise.
        Dim direction2 = New Vector2D(xAxis.X, xAxis.Y)
        direction2 /= direction2.Length
        Dim outward2 = New Vector2D(yAxis.X, yAxis.Y) * CDbl(If(side = BridgeEdgeConsoleSide.Left, 1, -1))
        Dim roots As New List(Of BridgeEdgeConsoleRootKnot)()
        For Each knot In nativeData.RootKnots
            Dim worldPoint = origin + xAxis * knot.Point.X + yAxis * knot.Point.Y + zAxis * knot.Point.Z
            Dim p2 = (worldPoint.X - origin.X) * direction2.X + (worldPoint.Y - origin.Y) * direction2.Y
            roots.Add(New BridgeEdgeConsoleRootKnot(p2, worldPoint))
        Next
        Return New BridgeEdgeConsoleAttachment(roots, outward2, side, BridgeEdgeConsoleSourceGeometry.Hash(nativeData.Fingerprint & MeshFingerprint(published) & models(0).KeyParameter), "", 0, 0)
    End Function

    ''' <summary>
    ''' Moves the mesh into the frame given by transform and keeps only facets that run along X and
    ''' are not vertical in plan. A facet whose X spread is within tolerance, such as a face square
    ''' to the axis, is dropped. So is a facet whose doubled plan area is at most tolerance times
    ''' its longest edge; with tolerance 5e-5 and a 2 m edge, that means any area up to 1e-4. The
    ''' edge is then taken from the upper surface, with X as the travel direction.
    ''' </summary>
    Private Shared Function LocalRoot(ByVal world As BridgeCustomBeamMesh, ByVal transform As Func(Of Vector3D, Vector3D), ByVal side As BridgeEdgeConsoleSide, ByVal tolerance As Double) As BridgeEdgeConsoleAttachment
        Dim local = New BridgeCustomBeamMesh() With {.Vertices = world.Vertices.Select(transform).ToList()}
        For Each facet In world.Triangles
            Dim longitudinal = {local.Vertices(facet.A).X, local.Vertices(facet.B).X, local.Vertices(facet.C).X}
            If longitudinal.Max() - longitudinal.Min() <= tolerance Then Continue For
            Dim vertexA = local.Vertices(facet.A)
            Dim vertexB = local.Vertices(facet.B)
            Dim vertexC = local.Vertices(facet.C)
            Dim area = Math.Abs((vertexB.X - vertexA.X) * (vertexC.Y - vertexA.Y) - (vertexB.Y - vertexA.Y) * (vertexC.X - vertexA.X))
            Dim edge = Math.Max((vertexB.Pos - vertexA.Pos).Length, Math.Max((vertexC.Pos - vertexB.Pos).Length, (vertexA.Pos - vertexC.Pos).Length))
            If area <= tolerance * edge Then Continue For
            local.Triangles.Add(New BridgeCustomBeamTriangle(facet.A, facet.B, facet.C, facet.Kind))
        Next
        Dim surface = BridgeCustomBeamRuntimeGeometry.GetUpperSurface(local)
        Return BridgeEdgeConsoleSourceGeometry.FromTopMeshCore(Vector3D.Empty, New Vector3D(1, 0, 0), surface, side, New Vector2D(1, 0), tolerance)
    End Function

    ''' <summary>
    ''' Returns the point at projection q by linear interpolation in the first segment whose end
    ''' reaches q; with segment projections 0 and 10 and q = 4, it returns the point 40% along. Past
    ''' the last knot it returns that knot, and before the first knot it extrapolates along the
    ''' first segment.
    ''' </summary>
    Private Shared Function AtProjection(ByVal source As BridgeEdgeConsoleAttachment, ByVal q As Double, ByVal projection As Func(Of Vector3D, Double)) As Vector3D
        For i = 1 To source.RootKnots.Count - 1
            Dim startPoint = source.RootKnots(i - 1).Point
            Dim endPoint = source.RootKnots(i).Point
            Dim q1 = projection(startPoint)
            Dim q2 = projection(endPoint)
            If q <= q2 + 0.0000001 Then Return startPoint + (endPoint - startPoint) * ((q - q1) / (q2 - q1))
        Next
        Return source.RootKnots.Last().Point
    End Function

    ''' <summary>
    ''' Rebuilds the top of a standard beam from the axis shortened to lenght - a - b and compares
    ''' it with the saved contour, returning on a match and throwing otherwise. Both lengths and all
    ''' four sizes must be positive first.
    ''' </summary>
    Private Shared Sub ValidatePublishedTop(ByVal axis As DwgLine, ByVal beam As BeamI, ByVal actual As List(Of Vector3D))
        Dim expectedLengthAxis As Double = beam.lenght - beam.a - beam.b
        Dim vector = axis.EndPoint - axis.StartPoint
        BridgeEdgeConsoleGeometry.Positive(expectedLengthAxis, "Длина каталожной оси балки")
        BridgeEdgeConsoleGeometry.Positive(vector.Length, "Длина оси балки")
        For Each value In {beam.height, beam.widthTopPlateLeft, beam.widthTopPlateRight, beam.widthBottom}
            BridgeEdgeConsoleGeometry.Positive(value, "Размер балки")
        Next
        Dim expectedAxis As New DwgLine() With {.StartPoint = axis.StartPoint, .EndPoint = axis.StartPoint + vector * (expectedLengthAxis / vector.Length)}
        Using expectedAxis
            Dim localCorners As New List(Of Vector3D)(), worldUpper As New List(Of Vector3D)()
            If Not CalculationBeams.restoreElementsBeam(expectedAxis, beam, localCorners, worldUpper, CalculationBeams.rectoreBeam.siteMonolit) OrElse localCorners.Count <> 4 OrElse worldUpper.Count <> 4 Then Throw New ArgumentException("Не удалось восстановить актуальный верх балки. Перестройте балку.")
            Dim template = {localCorners(0), worldUpper(0), worldUpper(1), localCorners(1)}
            Dim expected = New List(Of Vector3D)(actual)
            ' A closed contour repeats its first point as a fifth vertex; dropping it leaves the
            ' four corners.
            If expected.Count = 5 AndAlso (expected(0) - expected(4)).Length < 0.000001 Then expected.RemoveAt(4)
            If expected.Count <> 4 Then Throw New ArgumentException("Контур верха балки повреждён.")
            ' The four corners may start at any index and run in either direction, so eight cyclic
            ' alignments are tried. Adding 8 keeps the index non-negative: shift 0, direction -1
            ' and i = 1 give 7 Mod 4 = 3.
            For Each direction In {-1, 1}
                For shift = 0 To 3
                    Dim ok = True
                    For i = 0 To 3
                        If (template(i) - expected((shift + direction * i + 8) Mod 4)).Length > 0.000001 Then ok = False : Exit For
                    Next
                    If ok Then Return
                Next
            Next
        End Using
        Throw New ArgumentException("Ось, параметры и сохранённый верх балки не согласованы. Сначала перестройте балку.")
    End Sub

    ''' <summary>
    ''' Hashes every axis, counter-top and custom model across all spans; the parts are sorted
    ''' first, so list order does not matter. A model counts only when a custom axis has the same
    ''' span:row key, and it contributes its mesh fingerprint. Axes and contours contribute their
    ''' endpoints or vertices as JSON.
    ''' </summary>
    Friend Shared Function SceneFingerprint(ByVal objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement))) As String
        Dim parts As New List(Of String)()
        Dim customSources As New HashSet(Of String)(StringComparer.Ordinal)
        Dim axes As List(Of StructureElement) = Nothing
        If objects.TryGetValue(StructureElement.typeObject.axisBeam, axes) Then
            For Each data As StructureElement In axes
                If JsonConvert.DeserializeObject(Of BeamI)(data.KeyParameter).CustomGeometry IsNot Nothing Then customSources.Add(SourceKey(data))
            Next
        End If
        For Each objectType In {StructureElement.typeObject.axisBeam, StructureElement.typeObject.counterTopBeam, StructureElement.typeObject.modelBeam}
            Dim values As List(Of StructureElement) = Nothing
            If objects.TryGetValue(objectType, values) Then
                For Each data As StructureElement In values
                    If objectType = StructureElement.typeObject.modelBeam Then
                        If customSources.Contains(SourceKey(data)) Then parts.Add(data.IdElement & "|" & data.KeyParameter & "|" & MeshFingerprint(ReadPublishedMesh(data)))
                    Else
                        Dim points As New List(Of Vector3D)
                        Dim axisSource = TryCast(data.DWGEntity, DwgLine)
                        Dim polyline = TryCast(data.DWGEntity, DwgPolyline3D)
                        If axisSource IsNot Nothing Then
                            points.Add(axisSource.StartPoint)
                            points.Add(axisSource.EndPoint)
                        End If
                        If polyline IsNot Nothing Then
                            For i = 0 To polyline.Count - 1
                                points.Add(polyline.Item(i))
                            Next
                        End If
                        parts.Add(data.IdElement & "|" & data.KeyParameter & "|" & JsonConvert.SerializeObject(points))
                    End If
                Next
            End If
        Next
        Return BridgeEdgeConsoleSourceGeometry.Hash(String.Join(vbLf, parts.OrderBy(Function(p) p, StringComparer.Ordinal)))
    End Function
End Class
