' Builds and holds an immutable preview of a support cut along a line from start to finish. Create
' projects the captured surfaces into a local frame and finds a station for each rack. It then
' builds the front cut with its dimension chain and annotations, and chooses where the side cut
' sits. WithSide copies the state with another side station, and Snapshot builds the side cut and
' its two views when asked. BuildPlan merges several states into one plan scene in the frame of
' the lowest owner. Plan outlines are shared through a static cache guarded by SyncLock.
Imports Topomatic.Cad.Foundation

Friend NotInheritable Class SupportSectionPreviewState
    ''' <summary>
    ''' Cached plan outlines keyed by source revision plus the common frame's origin and X axis,
    ''' shared by all instances; it is read and written only inside SyncLock in PlanOutline.
    ''' </summary>
    Private Shared ReadOnly outlineCache As New Dictionary(Of String, SupportPreviewScene)(StringComparer.Ordinal)
    ''' <summary>
    ''' Private, so instances come only from Create and WithSide; every field is ReadOnly, so a
    ''' changed selection always yields a new object.
    ''' </summary>
    Private Sub New(sourceValue As SupportFrontSourceSnapshot, frameValue As DrawingCore.SourceFrame, layoutValue As SupportSectionLayout, racksValue As IReadOnlyList(Of SupportSectionRackStation), frontValue As SupportPreviewScene, station As Double, selected As Integer?, minY As Double, maxY As Double)
        Source = sourceValue
        Frame = frameValue
        Layout = layoutValue
        Racks = racksValue
        Front = frontValue
        SideStation = station
        SelectedRack = selected
        MinimumOffset = minY
        MaximumOffset = maxY
    End Sub

    Friend ReadOnly Source As SupportFrontSourceSnapshot
    Friend ReadOnly Frame As DrawingCore.SourceFrame
    Friend ReadOnly Layout As SupportSectionLayout
    Friend ReadOnly Racks As IReadOnlyList(Of SupportSectionRackStation)
    Friend ReadOnly Front As SupportPreviewScene
    ''' <summary>
    ''' Local X along the cut line where the side cut is taken; Snapshot passes it to BuildSide and
    ''' BuildPlan draws the B–B line there.
    ''' </summary>
    Friend ReadOnly SideStation As Double
    ''' <summary>
    ''' Number of the rack whose station became SideStation, or Nothing when the station was kept as
    ''' a free value from a previous state.
    ''' </summary>
    Friend ReadOnly SelectedRack As Integer?
    Friend ReadOnly MinimumOffset As Double
    Friend ReadOnly MaximumOffset As Double

    ''' <summary>
    ''' Throws InvalidOperationException when source is missing or not ready, when no points are
    ''' captured, when a rack has no tagged geometry, or when the front cut fails; previous may be
    ''' Nothing and only steers the side station.
    ''' </summary>
    Friend Shared Function Create(source As SupportFrontSourceSnapshot, start As Vector2D, finish As Vector2D, racks As RackPillar(), previous As SupportSectionPreviewState) As SupportSectionPreviewState
        If source Is Nothing OrElse Not source.IsReady Then
            Throw New InvalidOperationException("Сечение опоры: " & If(source Is Nothing, "Нет геометрии.", source.FailureMessage))
        End If
        Dim direction = finish - start
        ' The frame starts at start with its X axis along finish − start, and Z is forced to 0 so
        ' the frame stays horizontal.
        Dim frame = DrawingCore.SourceFrame.CreateFromOriginAndDirection(New DrawingCore.ModelPoint3(start.X, start.Y, 0), New DrawingCore.ModelPoint3(direction.X, direction.Y, 0), Nothing)
        Dim allZ As New List(Of DrawingCore.ModelPoint3)()
        Dim zByRack As New Dictionary(Of Integer, List(Of DrawingCore.ModelPoint3))()
        Dim analyticCenters As New Dictionary(Of Integer, DrawingCore.ModelPoint3)()
        For Each element In source.Capture.Elements
            Dim info As SupportFrontElementMetadata = Nothing
            source.Metadata.TryGetValue(element.Reference.RawElementId, info)
            ' Every triangle vertex is converted to frame-local coordinates, so all later X, Y and
            ' Z values are station, offset and height.
            Dim points = element.Triangles.SelectMany(Function(t) New DrawingCore.ModelPoint3() {frame.ToLocal(t.A), frame.ToLocal(t.B), frame.ToLocal(t.C)}).ToList()
            Dim circle = SupportSectionGeometry.ReadAnalyticCircle(element, frame, False)
            If circle IsNot Nothing Then
                ' An analytic circle replaces the triangles with two corners of its bounding box:
                ' for center (2,1,0), radius 0.5 and height 3 they are (1.5,0.5,0) and
                ' (2.5,1.5,3).
                points = New List(Of DrawingCore.ModelPoint3)() From {
                    New DrawingCore.ModelPoint3(circle.Center.X - circle.Radius, circle.Center.Y - circle.Radius, circle.Center.Z),
                    New DrawingCore.ModelPoint3(circle.Center.X + circle.Radius, circle.Center.Y + circle.Radius, circle.Center.Z + circle.Height)
                }
            End If
            allZ.AddRange(points)
            Dim idx As Integer
            ' A role such as "rack-12-top" gives Substring(5) "12-top", split on '-' to "12", so
            ' idx is 12; other roles only add to allZ.
            If info IsNot Nothing AndAlso info.Role.StartsWith("rack-", StringComparison.Ordinal) AndAlso Integer.TryParse(info.Role.Substring(5).Split("-"c)(0), idx) Then
                If Not zByRack.ContainsKey(idx) Then zByRack(idx) = New List(Of DrawingCore.ModelPoint3)()
                zByRack(idx).AddRange(points)
                ' If several elements of one rack carry a circle, the last one read wins.
                If circle IsNot Nothing Then analyticCenters(idx) = circle.Center
            End If
        Next
        If allZ.Count = 0 Then Throw New InvalidOperationException("Нет поверхностей для сечения опоры.")
        Dim rackStations As New List(Of SupportSectionRackStation)()
        For Each rack As RackPillar In If(racks, Array.Empty(Of RackPillar)())
            Dim head = rack._elementBridgePoint.CenterTopPoint.Pos
            Dim local = frame.ToLocal(New DrawingCore.ModelPoint3(head.X, head.Y, 0))
            Dim analyticCenter As DrawingCore.ModelPoint3 = Nothing
            ' An analytic center replaces the head point projected at Z 0, so the station follows
            ' the modelled column and not the bridge point.
            If analyticCenters.TryGetValue(rack.Number, analyticCenter) Then local = analyticCenter
            Dim pts As List(Of DrawingCore.ModelPoint3) = Nothing
            ' Every rack passed in must have tagged geometry; a single missing rack aborts the
            ' whole preview.
            If Not zByRack.TryGetValue(rack.Number, pts) OrElse pts.Count = 0 Then Throw New InvalidOperationException("Нет геометрии стойки №" & CStr(rack.Number) & " для сечения.")
            ' The extent takes the station's X together with the rack's point X values, so it
            ' always contains the station.
            rackStations.Add(New SupportSectionRackStation(rack.Number, local.X, local.Y, Math.Min(local.X, pts.Min(Function(p) p.X)), Math.Max(local.X, pts.Max(Function(p) p.X))))
        Next
        rackStations = rackStations.OrderBy(Function(r) r.StationM).ToList()
        ' The stepped layout spans the full X range of all captured points, not just the rack
        ' range.
        Dim layout = SupportSectionLayout.CreateStepped(rackStations, allZ.Min(Function(p) p.X), allZ.Max(Function(p) p.X))
        Dim result = SupportSectionGeometry.BuildFront(source, frame, layout, 2000000L)
        If Not result.IsReady Then Throw New InvalidOperationException(result.FailureMessage)
        Dim scene = ComposeDisplay(source, frame, result, False)
        ' Chain offsets prefer LayoutRawCenter over the head point and ignore analytic centers, so
        ' they may differ slightly from the rack stations; they are sorted ascending.
        Dim rackOffsets = (If(racks, Array.Empty(Of RackPillar)())).Select(Function(r) If(r.LayoutRawCenter.HasValue, r.LayoutRawCenter.Value, r._elementBridgePoint.CenterTopPoint.Pos)).Select(Function(head) frame.ToLocal(New DrawingCore.ModelPoint3(head.X, head.Y, 0)).X).OrderBy(Function(x) x).ToArray()
        ' The chain runs from 0 through each rack offset to the line length: length 12 with racks
        ' at 3 and 9 gives 0,3,9,12 and dimensions 3000, 6000 and 3000 mm.
        Dim allParameters = (New Double() {0}).Concat(rackOffsets).Concat(New Double() {direction.Length}).ToArray()
        ' Lowest Z of the cut edges, or of all points when the cut produced no edges.
        Dim cutZ As Double = If(result.Segments.Count <> 0, result.Segments.Min(Function(edge) Math.Min(edge.Z1, edge.Z2)), allZ.Min(Function(p) p.Z))
        ' The chain sits below the cut by at least 0.3 or 2.5% of the length: a 20 m line puts it
        ' 0.5 below.
        Dim chainZ = cutZ - Math.Max(0.3, direction.Length * 0.025)
        For index = 1 To allParameters.Length - 1
            scene.AddDimension(allParameters(index - 1), chainZ, allParameters(index), chainZ, (allParameters(index) - allParameters(index - 1)) * 1000, source.Owner)
        Next
        scene.AddPlacedLabel(0, chainZ, "А–А · группа " & CStr(source.Owner) & " · размеры по оси, мм", source.Owner, StringAlignment.Near, Color.FromArgb(55, 105, 155), 6)
        ' Annotation errors, including missing keys in AddSectionAnnotations, do not abort the
        ' preview; the message is drawn in red below the chain.
        Try
            Dim endRefs = SupportSectionGeometry.BuildEndReferences(source, frame, rackStations)
            Dim annotations = SupportSectionDimensions.Build(result, rackStations, source.Metadata, endRefs)
            ' Highest triangle Z of rigel, nozzle and bearing elements, read from raw vertices, or
            ' 0 when there are none; cap-axis measures are raised above it.
            Dim maximumTriangleZ = source.Capture.Elements.Where(Function(element)
                                                                     Dim elementInfo As SupportFrontElementMetadata = Nothing
                                                                     Return source.Metadata.TryGetValue(element.Reference.RawElementId, elementInfo) AndAlso (elementInfo.Role = "rigel" OrElse elementInfo.Role = "nozzle" OrElse IsBearing(elementInfo))
                                                                 End Function).SelectMany(Function(element) element.Triangles.SelectMany(Function(t) New Double() {t.A.Z, t.B.Z, t.C.Z})).DefaultIfEmpty(0).Max()
            AddSectionAnnotations(scene, annotations, direction.Length, chainZ, maximumTriangleZ)
        Catch ex As Exception
            scene.AddColoredLabel(0, chainZ - Math.Max(0.6, direction.Length * 0.05), "Размеры граней: " & ex.Message, source.Owner, StringAlignment.Near, Color.Firebrick)
        End Try
        ' Called only so this frame's outline is built and cached now; the result is discarded.
        PlanOutline(source, frame)
        Dim selected = CType(Nothing, Integer?)
        Dim station = direction.Length / 2
        ' A previous free station is kept; otherwise the previously selected rack is reused if it
        ' still exists. Failing that the middle rack is taken (4 racks give index 2). With no
        ' racks and no previous state the station stays at mid-length with no selection.
        If previous IsNot Nothing AndAlso Not previous.SelectedRack.HasValue Then
            station = previous.SideStation
        ElseIf rackStations.Count > 0 Then
            Dim selection = If(previous IsNot Nothing AndAlso previous.SelectedRack.HasValue, rackStations.FirstOrDefault(Function(r) r.Number = previous.SelectedRack.Value), Nothing)
            If selection Is Nothing Then selection = rackStations(rackStations.Count \ 2)
            selected = selection.Number
            station = selection.StationM
        End If
        Return New SupportSectionPreviewState(source, frame, layout, rackStations.AsReadOnly(), scene, station, selected, allZ.Min(Function(p) p.Y), allZ.Max(Function(p) p.Y))
    End Function

    Private Shared Sub AddSectionAnnotations(scene As SupportPreviewScene, annotations As SupportSectionAnnotations, span As Double, chainZ As Double, upperDisplayZ As Double)
        ' Axis lines overshoot by at least 0.2 or 0.8% of the span.
        Dim inset = Math.Max(0.2, span * 0.008)
        For Each axis In annotations.Axes
            ' Each axis reaches down to the dimension chain even when the rack ends above it.
            scene.AddLine(axis.StationM, Math.Min(axis.MinimumZ, chainZ) - inset, axis.StationM, axis.MaximumZ + inset, SupportPreviewElementKind.PlacementAxis, axis.Owner)
            scene.AddColoredLabel(axis.StationM, axis.MaximumZ + inset, "№" & CStr(axis.RackNumber), axis.Owner, StringAlignment.Center, Color.FromArgb(35, 135, 75))
        Next
        ' ToDictionary throws on a duplicate owner/rack pair, and the lookup below throws for a
        ' measure whose rack has no axis.
        Dim axesByRack = annotations.Axes.ToDictionary(Function(a) Tuple.Create(a.Owner, a.RackNumber))
        For Each intervalMeasure In annotations.Measures
            Dim labelZ = intervalMeasure.MeasurementElevationM
            Dim textAnchor = StringAlignment.Center
            Dim rackAxis = axesByRack(Tuple.Create(intervalMeasure.Owner, intervalMeasure.FirstRackNumber))
            ' Offset is 10% of the rack axis height clamped to 0.15..0.5: a 3 m axis gives 0.3.
            Dim labelInset = Math.Max(0.15, Math.Min(0.5, (rackAxis.MaximumZ - rackAxis.MinimumZ) * 0.1))
            ' Cap-axis labels go above the highest displayed element, cap labels drop below their
            ' elevation, and grillage labels rise above it.
            Select Case intervalMeasure.Kind
                Case SupportSectionMeasureKind.CapAxisLeft, SupportSectionMeasureKind.CapAxisRight
                    labelZ = upperDisplayZ + Math.Max(0.3, span * 0.025)
                Case SupportSectionMeasureKind.CapLeft, SupportSectionMeasureKind.CapRight
                    labelZ -= labelInset
                Case SupportSectionMeasureKind.GrillageLeft, SupportSectionMeasureKind.GrillageRight
                    labelZ += labelInset
            End Select
            ' Left-hand kinds anchor text Far and right-hand kinds Near; every other kind stays
            ' centered.
            Select Case intervalMeasure.Kind
                Case SupportSectionMeasureKind.CapLeft, SupportSectionMeasureKind.GrillageLeft, SupportSectionMeasureKind.CapAxisLeft
                    textAnchor = StringAlignment.Far
                Case SupportSectionMeasureKind.CapRight, SupportSectionMeasureKind.GrillageRight, SupportSectionMeasureKind.CapAxisRight
                    textAnchor = StringAlignment.Near
            End Select
            scene.AddMeasuredDimension(intervalMeasure.WitnessStart, intervalMeasure.WitnessEnd, labelZ, intervalMeasure.ValueMm, intervalMeasure.Owner, intervalMeasure.Kind.ToString(), textAnchor)
        Next
        ' Between-face clearances are grouped into rows by owner and elevation rounded to 6
        ' places; each row gets one caption, centered on its largest positive clearance.
        For Each rowMeasures In annotations.Measures.Where(Function(m) m.Kind = SupportSectionMeasureKind.BetweenFaces).GroupBy(Function(m) Tuple.Create(Of Integer, Double)(m.Owner, Math.Round(m.MeasurementElevationM, 6)))
            Dim label = rowMeasures.Where(Function(clearance) clearance.ValueMm > 0).OrderByDescending(Function(clearance) clearance.ValueMm).FirstOrDefault()
            If label IsNot Nothing Then
                Dim centerX = (label.WitnessStart.X + label.WitnessEnd.X) / 2
                scene.AddPlacedLabel(centerX, label.MeasurementElevationM, "Просветы, мм · отм. " & label.MeasurementElevationM.ToString("0.###", Globalization.CultureInfo.CurrentCulture) & " м", label.Owner, StringAlignment.Center, Color.FromArgb(55, 105, 155), 4)
            End If
        Next
        ' Only the first diagnostic is shown, followed by "(+n)" for the rest.
        If annotations.Diagnostics.Count > 0 Then scene.AddColoredLabel(0, chainZ - Math.Max(0.7, span * 0.05), "Размеры: " & annotations.Diagnostics.First() & If(annotations.Diagnostics.Count > 1, " (+" & CStr(annotations.Diagnostics.Count - 1) & ")", ""), 0, StringAlignment.Near, Color.Firebrick)
    End Sub

    ''' <summary>
    ''' Reuses the front scene, layout and racks as they are; only the side station and selection
    ''' change.
    ''' </summary>
    Friend Function WithSide(station As Double, selected As Integer?) As SupportSectionPreviewState
        Return New SupportSectionPreviewState(Source, Frame, Layout, Racks, Front, station, selected, MinimumOffset, MaximumOffset)
    End Function

    ''' <summary>
    ''' The side cut is recomputed on each call; Left is drawn as is, and Right is the same cut with
    ''' X negated.
    ''' </summary>
    Friend Function Snapshot(pileLayout As PileLayoutSourceSnapshot) As SupportPreviewSnapshot
        Dim cut = SupportSectionGeometry.BuildSide(Source, Frame, SideStation)
        If Not cut.IsReady Then Throw New InvalidOperationException(cut.FailureMessage)
        Return New SupportPreviewSnapshot() With {.Front = Front, .FrontSource = Source, .Left = ComposeDisplay(Source, Frame, cut, True), .Right = ComposeDisplay(Source, Frame, cut, True, True), .PileLayout = pileLayout, .Section = Me}
    End Function

    ''' <summary>
    ''' Both the element kind and the "bearing-" role prefix must match.
    ''' </summary>
    Private Shared Function IsBearing(info As SupportFrontElementMetadata) As Boolean
        Return info IsNot Nothing AndAlso info.Kind = SupportPreviewElementKind.Bearing AndAlso info.Role.StartsWith("bearing-", StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Bearing edges are dropped from the cut segments and replaced by projections of their whole
    ''' surfaces. Bearing triangles are counted cumulatively, and the call throws once they pass
    ''' 500000.
    ''' </summary>
    Friend Shared Function ComposeDisplay(source As SupportFrontSourceSnapshot, frame As DrawingCore.SourceFrame, cut As SupportSectionResult, side As Boolean, Optional mirror As Boolean = False) As SupportPreviewScene
        If cut Is Nothing OrElse Not cut.IsReady Then Throw New InvalidOperationException(If(cut Is Nothing, "Нет сечения.", cut.FailureMessage))
        Dim scene As New SupportPreviewScene()
        For Each s In cut.Segments
            Dim info As SupportFrontElementMetadata = Nothing
            If Not source.Metadata.TryGetValue(s.BindingId, info) OrElse Not IsBearing(info) Then scene.AddLine(If(mirror, -s.X1, s.X1), s.Z1, If(mirror, -s.X2, s.X2), s.Z2, s.Kind, s.Owner)
        Next
        Dim size As Int64
        For Each element In source.Capture.Elements
            Dim info As SupportFrontElementMetadata = Nothing
            If source.Metadata.TryGetValue(element.Reference.RawElementId, info) AndAlso IsBearing(info) Then
                size += element.Triangles.Count
                If size > 500000 Then Throw New InvalidOperationException("Слишком много поверхностей подферменников для предпросмотра.")
                For Each path In SupportDrawingGeometry.ProjectFront(SupportSectionGeometry.Transform(element, frame, side))
                    ' A path holds flat x,y pairs; stepping index by 2 joins consecutive points,
                    ' so a length-6 path gives (0,1)–(2,3) and (2,3)–(4,5).
                    For index = 2 To path.Length - 2 Step 2 : scene.AddLine(If(mirror, -path(index - 2), path(index - 2)), path(index - 1), If(mirror, -path(index), path(index)), path(index + 1), info.Kind, info.Owner) : Next
                Next
            End If
        Next
        Return scene
    End Function

    Friend Shared Function BuildPlan(states As IEnumerable(Of SupportSectionPreviewState)) As SupportPreviewScene
        ' Null states are skipped; the state with the lowest owner supplies the common frame for
        ' all others.
        Dim ordered = states.Where(Function(s) s IsNot Nothing).OrderBy(Function(s) s.Source.Owner).ToArray()
        Dim result As New SupportPreviewScene()
        If ordered.Length = 0 Then Return result
        Dim commonFrame = ordered(0).Frame
        For Each state In ordered
            result.AppendFrom(PlanOutline(state.Source, commonFrame))
            Dim owner = state.Source.Owner
            Dim localPlan = state.Layout.PlanPoints.Select(Function(p) MapPoint(p, state.Frame, commonFrame)).ToArray()
            For index = 1 To localPlan.Length - 1 : result.AddLine(localPlan(index - 1).X, localPlan(index - 1).Y, localPlan(index).X, localPlan(index).Y, SupportPreviewElementKind.SectionCut, owner) : Next
            ' Dot products express this state's Y axis in the common frame, giving the viewing
            ' direction of the A–A arrows.
            Dim frontDx = state.Frame.YAxis.X * commonFrame.XAxis.X + state.Frame.YAxis.Y * commonFrame.XAxis.Y
            Dim frontDy = state.Frame.YAxis.X * commonFrame.YAxis.X + state.Frame.YAxis.Y * commonFrame.YAxis.Y
            If localPlan.Length > 0 Then
                AddFrontArrow(result, localPlan.First(), frontDx, frontDy, -1, owner)
                AddFrontArrow(result, localPlan.Last(), frontDx, frontDy, +1, owner)
            End If
            ' The B–B line is drawn at the side station and spans the captured offsets plus 0.5
            ' each side.
            Dim a = MapPoint(New SupportPreviewPoint(state.SideStation, state.MinimumOffset - 0.5), state.Frame, commonFrame)
            Dim b = MapPoint(New SupportPreviewPoint(state.SideStation, state.MaximumOffset + 0.5), state.Frame, commonFrame)
            result.AddLine(a.X, a.Y, b.X, b.Y, SupportPreviewElementKind.SectionCut, owner)
            Dim dx = b.X - a.X, dy = b.Y - a.Y, length = Math.Sqrt(dx * dx + dy * dy)
            ' Both arrows point along (dy, −dx)/length, perpendicular to the B–B line.
            AddArrow(result, a, dy / length, -dx / length, "Б–Б / " & CStr(owner), owner)
            AddArrow(result, b, dy / length, -dx / length, "Б–Б / " & CStr(owner), owner)
            For Each rack In state.Racks
                ' Each rack is marked with a 0.24 cross and an owner/number label.
                Dim p = MapPoint(New SupportPreviewPoint(rack.StationM, rack.OffsetM), state.Frame, commonFrame)
                result.AddLine(p.X - 0.12, p.Y, p.X + 0.12, p.Y, SupportPreviewElementKind.SectionCut, owner)
                result.AddLine(p.X, p.Y - 0.12, p.X, p.Y + 0.12, SupportPreviewElementKind.SectionCut, owner)
                result.AddLabel(p.X + 0.15, p.Y + 0.15, CStr(owner) & "/" & CStr(rack.Number), owner)
            Next
        Next
        Return result
    End Function

    Private Shared Function PlanOutline(source As SupportFrontSourceSnapshot, common As DrawingCore.SourceFrame) As SupportPreviewScene
        ' The key holds the revision and the frame's origin and X axis in round-trip format; the Y
        ' axis is not part of it.
        Dim key = source.Revision & ":" & String.Join(";", {common.Origin.X, common.Origin.Y, common.XAxis.X, common.XAxis.Y}.Select(Function(v) v.ToString("R", Globalization.CultureInfo.InvariantCulture)))
        Dim cached As SupportPreviewScene = Nothing
        ' The lock covers only the lookup and the store, so two threads may build the same
        ' outline; the last store wins.
        SyncLock outlineCache
            If outlineCache.TryGetValue(key, cached) Then Return cached
        End SyncLock
        Dim result As New SupportPreviewScene()
        Dim size As Int64
        For Each element In source.Capture.Elements
            size += element.Triangles.Count
            If size > 500000 Then Throw New InvalidOperationException("Слишком много поверхностей для плана опоры.")
            Dim info As SupportFrontElementMetadata = Nothing
            If source.Metadata.TryGetValue(element.Reference.RawElementId, info) Then
                Dim paths = SupportSectionGeometry.Transform(element, common, False)
                For Each points In paths
                    ' Swaps the second and third coordinates of each of the first three triples in
                    ' every path before the front projection is applied.
                    For index = 0 To 6 Step 3
                        Dim temp = points(index + 1)
                        points(index + 1) = points(index + 2)
                        points(index + 2) = temp
                    Next
                Next
                For Each projected In SupportDrawingGeometry.ProjectFront(paths)
                    For index = 2 To projected.Length - 2 Step 2 : result.AddLine(projected(index - 2), projected(index - 1), projected(index), projected(index + 1), info.Kind, info.Owner) : Next
                Next
            End If
        Next
        SyncLock outlineCache
            ' Once 32 entries are held, the whole cache is dropped rather than evicting single
            ' keys.
            If outlineCache.Count >= 32 Then outlineCache.Clear()
            outlineCache(key) = result
        End SyncLock
        Return result
    End Function

    ''' <summary>
    ''' Maps a point from one frame's local XY into world XY, then into the common frame's local
    ''' coordinates.
    ''' </summary>
    Private Shared Function MapPoint(p As SupportPreviewPoint, frame As DrawingCore.SourceFrame, common As DrawingCore.SourceFrame) As SupportPreviewPoint
        Dim local = common.ToLocal(New DrawingCore.ModelPoint3(frame.Origin.X + p.X * frame.XAxis.X + p.Y * frame.YAxis.X, frame.Origin.Y + p.X * frame.XAxis.Y + p.Y * frame.YAxis.Y, 0))
        Return New SupportPreviewPoint(local.X, local.Y)
    End Function

    Private Shared Sub AddFrontArrow(scene As SupportPreviewScene, p As SupportPreviewPoint, nx As Double, ny As Double, direction As Double, owner As Integer)
        ' The arrow offset is the normal rotated by ±90° according to direction; the tip sits 0.65
        ' away, and the label's alignment follows the offset's X sign.
        Dim ux = direction * ny, uy = -direction * nx, tip As New SupportPreviewPoint(p.X + ux * 0.65, p.Y + uy * 0.65)
        scene.AddLine(p.X, p.Y, tip.X, tip.Y, SupportPreviewElementKind.SectionCut, owner)
        AddArrow(scene, tip, nx, ny, Nothing, owner)
        Dim alignment = If(ux < -0.1, StringAlignment.Far, If(ux > 0.1, StringAlignment.Near, StringAlignment.Center))
        scene.AddAnchoredLabel(tip.X + ux * 0.2 - nx * 0.75, tip.Y + uy * 0.2 - ny * 0.75, "А–А / " & CStr(owner), owner, alignment)
    End Sub

    ''' <summary>
    ''' Draws a shaft 0.4 long ending at p and two head strokes reaching 0.14 back and 0.07 to each
    ''' side; the optional label sits 0.5 back along the shaft.
    ''' </summary>
    Private Shared Sub AddArrow(scene As SupportPreviewScene, p As SupportPreviewPoint, ux As Double, uy As Double, text As String, owner As Integer)
        scene.AddLine(p.X - ux * 0.4, p.Y - uy * 0.4, p.X, p.Y, SupportPreviewElementKind.SectionCut, owner)
        scene.AddLine(p.X, p.Y, p.X - ux * 0.14 + uy * 0.07, p.Y - uy * 0.14 - ux * 0.07, SupportPreviewElementKind.SectionCut, owner)
        scene.AddLine(p.X, p.Y, p.X - ux * 0.14 - uy * 0.07, p.Y - uy * 0.14 + ux * 0.07, SupportPreviewElementKind.SectionCut, owner)
        If text IsNot Nothing Then scene.AddLabel(p.X - ux * 0.5, p.Y - uy * 0.5, text, owner)
    End Sub
End Class
