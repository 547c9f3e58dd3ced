' Builds geometry and text for bridge cones: it turns point sequences into 3D polylines, offsets a
' slope grid to lay protection layers, strips owned structure lines and orphaned points from a TIN
' surface, and formats captions and summaries. Protection geometry runs in two steps.
' CreateProtectionOffsetDirections collects triangle normals per vertex through AddFaceNormal and
' merges them into one offset vector per vertex. OffsetGridAlongDirections then moves each grid
' point along that vector. RemoveOwnedLines passes the point indices of the lines it deletes to
' RemoveUnusedSurfacePoints. PartCaption decodes part keys, and ToeSideFromKey reverses
' ToeSideKey.
Imports Topomatic.Cad.Foundation.Brep
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg.Entities
Imports Topomatic.Dwg.UI
Imports Topomatic.Sfc

Partial Public NotInheritable Class BridgeConeDesignBuilder

    ''' <summary>
    ''' Only consecutive near-coincident points are dropped, each compared with the last kept point;
    ''' for example A, A', B with A' within tolerance of A yields A, B. A closed polyline's first
    ''' and last points are not compared with each other.
    ''' </summary>
    Private Shared Function CreatePolyline(points As IEnumerable(Of Vector3D), closed As Boolean) As DwgPolyline3D
        Dim originalPoints As New List(Of Vector3D)()
        For Each point As Vector3D In points
            If originalPoints.Count = 0 OrElse Not SamePoint(originalPoints(originalPoints.Count - 1), point) Then
                originalPoints.Add(point)
            End If
        Next
        ' Fails when the filtered sequence has fewer than two points or every point matches the
        ' first one.
        If originalPoints.Count < 2 OrElse originalPoints.All(Function(point) SamePoint(originalPoints(0), point)) Then
            Throw New InvalidOperationException("Линия конуса выродилась в одну точку.")
        End If
        Dim polyline As New DwgPolyline3D()
        For Each point As Vector3D In originalPoints
            polyline.Add(point)
        Next
        polyline.Closed = closed
        Return polyline
    End Function

    ''' <summary>
    ''' The sum is a squared distance, so OmittedCoreVolumeThreshold acts as a squared tolerance:
    ''' with a value of 1e-6, points closer than 0.001 count as the same.
    ''' </summary>
    Private Shared Function SamePoint(first As Vector3D, second As Vector3D) As Boolean
        Dim dx As Double = first.X - second.X
        Dim dy As Double = first.Y - second.Y
        Dim dz As Double = first.Z - second.Z
        Return dx * dx + dy * dy + dz * dz <= OmittedCoreVolumeThreshold
    End Function

    ''' <summary>
    ''' The grid is row-major. Each cell uses row+1 with the current row's column indexes, so the
    ''' next row needs at least as many columns as the current one. Fewer than two rows, or a first
    ''' row shorter than two points, is rejected up front.
    ''' </summary>
    Private Shared Function CreateProtectionOffsetDirections(source As List(Of List(Of Vector3D))) _
            As List(Of List(Of Vector3D))
        If source Is Nothing OrElse source.Count < 2 OrElse source(0).Count < 2 Then
            Throw New InvalidOperationException("Сетка откоса недостаточна для построения укрепления.")
        End If

        ' One list of adjacent unit face normals per grid vertex, shaped like the source grid.
        Dim faceNormals As New List(Of List(Of List(Of Vector3D)))()
        For rowIndex As Integer = 0 To source.Count - 1
            Dim row = New List(Of List(Of Vector3D))()
            For columnIndex As Integer = 0 To source(rowIndex).Count - 1
                row.Add(New List(Of Vector3D)())
            Next
            faceNormals.Add(row)
        Next

        ' Each cell is split along its (r,c)-(r+1,c+1) diagonal into two triangles, and each
        ' triangle adds its normal to its three corners.
        For rowIndex As Integer = 0 To source.Count - 2
            For columnIndex As Integer = 0 To source(rowIndex).Count - 2
                AddFaceNormal(faceNormals, source, rowIndex, columnIndex, rowIndex + 1, columnIndex,
                              rowIndex + 1, columnIndex + 1)
                AddFaceNormal(faceNormals, source, rowIndex, columnIndex, rowIndex + 1, columnIndex + 1,
                              rowIndex, columnIndex + 1)
            Next
        Next

        Dim result As New List(Of List(Of Vector3D))()
        For rowIndex As Integer = 0 To faceNormals.Count - 1
            Dim row = New List(Of Vector3D)()
            For columnIndex As Integer = 0 To faceNormals(rowIndex).Count - 1
                Dim faces = faceNormals(rowIndex)(columnIndex)
                ' A vertex gets no normal when every adjacent triangle is degenerate, or when no
                ' cell reaches it.
                If faces.Count = 0 Then
                    Throw New InvalidOperationException("Не удалось определить нормаль укрепления откоса.")
                End If

                ' Near-parallel normals (dot product above 0.99999) are merged, so a flat area
                ' made of many triangles counts as one plane and does not outweigh a single
                ' differently tilted face.
                Dim unique As New List(Of Vector3D)()
                For Each face As Vector3D In faces
                    If Not unique.Any(Function(item) item.X * face.X + item.Y * face.Y + item.Z * face.Z >
                                                      0.99999) Then
                        unique.Add(face)
                    End If
                Next
                Dim sumX As Double = 0.0R
                Dim sumY As Double = 0.0R
                Dim sumZ As Double = 0.0R
                For Each face As Vector3D In unique
                    sumX += face.X
                    sumY += face.Y
                    sumZ += face.Z
                Next
                Normalize3D(sumX, sumY, sumZ,
                            "Не удалось согласовать нормали укрепления откоса.")
                ' Dividing by the smallest dot product of a face normal with the averaged
                ' direction lengthens the vector. An offset t then puts the point at least t from
                ' every adjacent face plane, and exactly t from the most tilted one. Example:
                ' faces with normals (0,0,1) and (1,0,0) average to (0.707,0,0.707), both dot
                ' products are 0.707, and the result is (1,0,1). Offsetting by t gives (t,0,t),
                ' which is t from both planes once the sum is a unit vector.
                Dim shortestFaceNormal As Double = unique.Min(Function(face) face.X * sumX + face.Y * sumY + face.Z * sumZ)
                ' A dot product of 0.01 or less means a fold so sharp that the vector would grow
                ' more than a hundredfold, so it is rejected.
                If shortestFaceNormal <= 0.01 Then
                    Throw New InvalidOperationException(
                        "Сетка откоса содержит слишком резкий перелом для слоя укрепления.")
                End If
                row.Add(New Vector3D(sumX / shortestFaceNormal, sumY / shortestFaceNormal,
                                     sumZ / shortestFaceNormal))
            Next
            result.Add(row)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Takes the cross product (b-a)×(c-a) of one triangle, normalises it and appends it to the
    ''' normal lists of all three corners.
    ''' </summary>
    Private Shared Sub AddFaceNormal(
            target As List(Of List(Of List(Of Vector3D))),
            source As List(Of List(Of Vector3D)),
            rowA As Integer,
            columnA As Integer,
            rowB As Integer,
            columnB As Integer,
            rowC As Integer,
            columnC As Integer)
        Dim a As Vector3D = source(rowA)(columnA)
        Dim b As Vector3D = source(rowB)(columnB)
        Dim c As Vector3D = source(rowC)(columnC)
        Dim x1 As Double = b.X - a.X
        Dim y1 As Double = b.Y - a.Y
        Dim z1 As Double = b.Z - a.Z
        Dim x2 As Double = c.X - a.X
        Dim y2 As Double = c.Y - a.Y
        Dim z2 As Double = c.Z - a.Z
        Dim normalX As Double = y1 * z2 - z1 * y2
        Dim normalY As Double = z1 * x2 - x1 * z2
        Dim normalZ As Double = x1 * y2 - y1 * x2
        ' Flipping to a non-negative Z makes both triangles of a cell, and their opposite
        ' windings, report the upward side. This keeps the averaging in
        ' CreateProtectionOffsetDirections from cancelling opposite normals.
        If normalZ < 0.0R Then
            normalX = -normalX
            normalY = -normalY
            normalZ = -normalZ
        End If
        Dim length As Double = Math.Sqrt(normalX * normalX + normalY * normalY + normalZ * normalZ)
        ' Degenerate triangles (collinear or coincident corners) add nothing rather than a zero or
        ' undefined normal.
        If length <= 0.000000001R Then Return
        Dim normal As New Vector3D(normalX / length, normalY / length, normalZ / length)
        target(rowA)(columnA).Add(normal)
        target(rowB)(columnB).Add(normal)
        target(rowC)(columnC).Add(normal)
    End Sub

    ''' <summary>
    ''' Returns a new grid with the same shape; directions must match source row by row. A negative
    ''' offset moves points against the upward directions.
    ''' </summary>
    Private Shared Function OffsetGridAlongDirections(source As List(Of List(Of Vector3D)),
                                                      directions As List(Of List(Of Vector3D)),
                                                      offset As Double) As List(Of List(Of Vector3D))
        Dim result As New List(Of List(Of Vector3D))()
        For rowIndex As Integer = 0 To source.Count - 1
            Dim row = New List(Of Vector3D)()
            For columnIndex As Integer = 0 To source(rowIndex).Count - 1
                Dim point = source(rowIndex)(columnIndex)
                Dim normal = directions(rowIndex)(columnIndex)
                row.Add(
                    New Vector3D(point.X + normal.X * offset, point.Y + normal.Y * offset,
                                 point.Z + normal.Z * offset))
            Next
            result.Add(row)
        Next
        Return result
    End Function

    Private Shared Sub RemoveOwnedLines(surface As Surface, uids As IEnumerable(Of Integer))
        If surface Is Nothing OrElse uids Is Nothing Then Return
        Dim owned As New HashSet(Of Integer)(uids)
        Dim candidates As New HashSet(Of Integer)()
        ' Iterates backwards so that RemoveAt does not shift the lines still to be visited.
        For index As Integer = surface.StructureLines.Count - 1 To 0 Step -1
            Dim line = surface.StructureLines(index)
            If owned.Contains(line.Uid) Then
                For pointIndex = 0 To line.Count - 1
                    ' Point indices of deleted lines become candidates; whether they are actually
                    ' removed is decided after all lines are gone.
                    candidates.Add(line(pointIndex).Index)
                Next
                surface.StructureLines.RemoveAt(index)
            End If
        Next
        RemoveUnusedSurfacePoints(surface, candidates)
    End Sub

    ''' <summary>
    ''' A candidate point is deleted only if no triangle corner and no remaining structure line
    ''' vertex refers to it.
    ''' </summary>
    Private Shared Sub RemoveUnusedSurfacePoints(surface As Surface, candidates As IEnumerable(Of Integer))
        If surface Is Nothing OrElse candidates Is Nothing Then Return
        Dim used As New HashSet(Of Integer)()
        For triangleIndex As Integer = 0 To surface.Triangles.Count - 1
            Dim triangle = surface.Triangles(triangleIndex)
            used.Add(triangle.A)
            used.Add(triangle.B)
            used.Add(triangle.C)
        Next
        For Each structureLine As Topomatic.Sfc.StructureLine In surface.StructureLines
            For pointIndex As Integer = 0 To structureLine.Count - 1
                used.Add(structureLine(pointIndex).Index)
            Next
        Next
        ' Distinct guards against repeated indices, since candidates may be any enumerable, not
        ' only a set.
        Dim indexes = candidates.Distinct().Where(Function(index) Not used.Contains(index)).ToArray()
        If indexes.Length = 0 Then Return
        Dim pointEditor = New Topomatic.Sfc.PointEditor(surface)
        For Each index As Integer In indexes
            pointEditor.Remove(index)
            ' After PointEditor.Remove, the point must be flagged IsRemoved; otherwise the removal
            ' is treated as failed.
            If index < surface.Points.Count AndAlso Not surface.Points(index).IsRemoved Then _
                Throw New InvalidOperationException(
                    "Не удалось удалить неиспользуемую точку конструктора конусов.")
        Next
    End Sub

    ''' <summary>
    ''' Start maps to the first support; any other end position maps to the last support.
    ''' </summary>
    Private Shared Function Caption(cone As BridgeConeEndDesignParameters) As String
        Return "Конус · " + If(cone.EndPosition = BridgeConeDesignEndPosition.Start, "первая опора", "последняя опора")
    End Function

    ''' <summary>
    ''' Three formats. Standard geometry lists lower tiers with height and front slope. Without
    ''' overrides it gives a uniform line such as "3 × 2.5 м; берма 1 м". With overrides it lists
    ''' each tier's height, front/left/right slopes and following berm. Numbers use the invariant
    ''' culture with up to three decimals, so 2.5 prints as "2.5" and 3.0 as "3".
    ''' </summary>
    Private Shared Function TierSummary(cone As BridgeConeEndDesignParameters) As String
        If BridgeConeDesignGeometry.UsesStandardGeometry(cone) Then
            If cone.StandardDesign.LowerTiers Is Nothing OrElse cone.StandardDesign.LowerTiers.Count = 0 _
                Then Return "Нет нижних ярусов"
            Return _
                String.Join("; ", cone.StandardDesign.LowerTiers.Select(
                    Function(tier, tierIndex) (tierIndex + 1).ToString(
                        Globalization.CultureInfo.InvariantCulture) + ": h=" _
                    + tier.Height.ToString("0.###", Globalization.CultureInfo.InvariantCulture) + " м, торцевой откос " _
                    + tier.FrontSlope.ToString("0.###", Globalization.CultureInfo.InvariantCulture)))
        End If
        If cone.TierOverrides Is Nothing OrElse cone.TierOverrides.Count = 0 Then _
            Return cone.TierCount.ToString(Globalization.CultureInfo.InvariantCulture) + " × " _
                   + cone.TierHeight.ToString("0.###", Globalization.CultureInfo.InvariantCulture) + " м; берма " _
                   + cone.IntermediateBermWidth.ToString("0.###", Globalization.CultureInfo.InvariantCulture) + " м"
        Return _
            String.Join("; ", cone.TierOverrides.Select(
                Function(tier, tierIndex) (tierIndex + 1).ToString(
                    Globalization.CultureInfo.InvariantCulture) + ": h=" _
                + tier.Height.ToString("0.###", Globalization.CultureInfo.InvariantCulture) + " м, откосы " _
                + tier.FrontSlopeRatio.ToString("0.###", Globalization.CultureInfo.InvariantCulture) + "/" _
                + tier.LeftSlopeRatio.ToString("0.###", Globalization.CultureInfo.InvariantCulture) + "/" _
                + tier.RightSlopeRatio.ToString("0.###", Globalization.CultureInfo.InvariantCulture) + ", берма " _
                + tier.BermWidthAfter.ToString("0.###", Globalization.CultureInfo.InvariantCulture) + " м"))
    End Function

    ''' <summary>
    ''' Lists each layer as "material — thickness м", joined with semicolons; a null or empty list
    ''' gives "Нет".
    ''' </summary>
    Private Shared Function ProtectionSummary(cone As BridgeConeEndDesignParameters) As String
        If cone.ProtectionLayers Is Nothing OrElse cone.ProtectionLayers.Count = 0 Then Return "Нет"
        Return _
            String.Join("; ", cone.ProtectionLayers.Select(
                Function(layer) layer.Material + " — " + layer.Thickness.ToString(
                    "0.###", Globalization.CultureInfo.InvariantCulture) + " м"))
    End Function

    ''' <summary>
    ''' Disabled stairs stay in the list but are marked as switched off.
    ''' </summary>
    Private Shared Function StairSummary(cone As BridgeConeEndDesignParameters) As String
        If cone.Stairs Is Nothing OrElse cone.Stairs.Count = 0 Then Return "Нет"
        Return String.Join("; ", cone.Stairs.Select(
            Function(stair) stair.Name + If(stair.Enabled, String.Empty, " (отключена)")))
    End Function

    ''' <summary>
    ''' Translates internal part keys into Russian captions, and returns unknown keys unchanged. The
    ''' exact keys "toe" and "riprap" are checked before their "toe:" and "riprap:" prefixed forms.
    ''' Substring(4) and Substring(7) strip those prefixes to get the side key, for example
    ''' "toe:left" → "бетонный упор · слева".
    ''' </summary>
    Private Shared Function PartCaption(part As String) As String
        If part = "crest" Then Return "бровка"
        If part = "daylight" Then Return "подошва"
        If part.StartsWith("berm-far:", StringComparison.Ordinal) Then Return "дальняя кромка бермы"
        If part.StartsWith("tier-near:", StringComparison.Ordinal) Then Return "ближняя кромка межъярусной бермы"
        If part = "earthwork:slope" Then Return "откосное земляное тело"
        If part = "earthwork:core" Then Return "внутреннее земляное тело"
        If part = "earthwork:road-transition" Then Return "дорожное сопряжение"
        If part.StartsWith("protection:", StringComparison.Ordinal) Then Return "слой укрепления"
        If part = "toe" Then Return "бетонный упор"
        If part = "riprap" Then Return "рисберма"
        If part.StartsWith("toe:", StringComparison.Ordinal) _
            Then Return "бетонный упор · " + ToeSideCaption(ToeSideFromKey(part.Substring(4)))
        If part.StartsWith("riprap:", StringComparison.Ordinal) _
            Then Return "рисберма · " + ToeSideCaption(ToeSideFromKey(part.Substring(7)))
        ' Stair keys need both the "stair:" prefix and a ":body:" or ":rail:" segment; other stair
        ' keys fall through unchanged.
        If part.StartsWith("stair:", StringComparison.Ordinal) AndAlso part.Contains(":body:") _
            Then Return "тело лестничного схода"
        If part.StartsWith("stair:", StringComparison.Ordinal) AndAlso part.Contains(":rail:") _
            Then Return "перила лестничного схода"
        Return part
    End Function

    ''' <summary>
    ''' Any side other than Left and Right is encoded as "front", matching the fallback in
    ''' ToeSideFromKey, so keys round-trip.
    ''' </summary>
    Private Shared Function ToeSideKey(side As BridgeConeDesignToeSide) As String
        Select Case side
            Case BridgeConeDesignToeSide.Left
                Return "left"
            Case BridgeConeDesignToeSide.Right
                Return "right"
            Case Else
                Return "front"
        End Select
    End Function

    ''' <summary>
    ''' Any unrecognised or empty key decodes to Front.
    ''' </summary>
    Private Shared Function ToeSideFromKey(value As String) As BridgeConeDesignToeSide
        If value = "left" Then Return BridgeConeDesignToeSide.Left
        If value = "right" Then Return BridgeConeDesignToeSide.Right
        Return BridgeConeDesignToeSide.Front
    End Function

    Private Shared Function ToeSideCaption(side As BridgeConeDesignToeSide) As String
        Select Case side
            Case BridgeConeDesignToeSide.Left
                Return "слева"
            Case BridgeConeDesignToeSide.Right
                Return "справа"
            Case Else
                Return "торец"
        End Select
    End Function

    ''' <summary>
    ''' Cycles through four fixed colours by index, so index 5 gets the second colour. A negative
    ''' index gives a negative Mod result and fails on the array access.
    ''' </summary>
    Private Shared Function ProtectionColor(index As Integer) As System.Drawing.Color
        Dim colors As System.Drawing.Color() = {Drawing.Color.FromArgb(139, 152, 115),
                                                Drawing.Color.FromArgb(153, 165, 184),
                                                Drawing.Color.FromArgb(181, 164, 130),
                                                Drawing.Color.FromArgb(126, 151, 160)}
        Return colors(index Mod colors.Length)
    End Function

    ''' <summary>
    ''' Groups the shells of one subtracted part with its key and kind, all fixed at construction.
    ''' </summary>
    Private NotInheritable Class SupportSubject
        Friend Sub New(partKey As String, kind As BridgeConeSubtractedPartKind, shells As List(Of Shell))
            Me.PartKey = partKey
            Me.Kind = kind
            Me.Shells = shells
        End Sub

        Friend ReadOnly Property PartKey As String
        Friend ReadOnly Property Kind As BridgeConeSubtractedPartKind
        Friend ReadOnly Property Shells As List(Of Shell)

    End Class

    ''' <summary>
    ''' Pairs a structure element with a colour index, both read-only after construction.
    ''' </summary>
    Private NotInheritable Class StagedElement
        Public Sub New(data As StructureElement, colorIndex As Integer)
            Me.Data = data
            Me.ColorIndex = colorIndex
        End Sub

        Public ReadOnly Property Data As StructureElement
        Public ReadOnly Property ColorIndex As Integer
    End Class

End Class
