' Turns bridge support geometry into flat 2D line work on a SupportPreviewScene: deck
' cross-section profiles, pillar bodies, racks, bearings, piles, custom rack meshes and a ground
' section along an axis. Every public entry point takes an optional SupportPreviewProjector; when
' one is given it maps world points, otherwise a fixed view maps world X (Front/Back) or Y (any
' other view) together with Z onto the preview plane. Deck profiles are found by scanning each
' enabled element's vertex track along the alignment for the station where it crosses the axis
' line, then projecting that crossing. Custom racks are drawn from triangle meshes, hiding edges
' inside smooth same-facing patches and drawing each projected edge once. All members are shared
' and keep no state between calls.
Imports Topomatic.Alg

Friend NotInheritable Class SupportPreviewBuilder

    ''' <summary>
    ''' Used three ways: as the minimum tolerance for projected triangle orientation, as the cell
    ''' size of the grid that finds duplicate projected edges, and as the distance within which
    ''' neighbouring hull input points are merged.
    ''' </summary>
    Private Const CustomRackProjectionTolerance As Double = 0.000000001

    ''' <summary>
    ''' Draws only after every enabled element has resolved, so the scene gets either the whole
    ''' profile or nothing. Any failed check, unresolved vertex or exception returns False. The
    ''' reference station comes from the axis midpoint. It is clamped to the deck range and then
    ''' used to choose among several crossings.
    ''' </summary>
    Friend Shared Function TryAddDeckProfile(scene As SupportPreviewScene, parameters As BridgeDeckParameters, alignment As Topomatic.Alg.Alignment, elevationSourceSurface As Topomatic.Sfc.Surface, transverseOffset As Double, axis As Topomatic.Dwg.Entities.DwgLine, projector As SupportPreviewProjector, owner As Integer) As Boolean
        ' Rejects missing inputs, an axis that is at most 1e-7 long, and non-finite offsets or
        ' axis endpoints before any geometry is built.
        If scene Is Nothing OrElse parameters Is Nothing OrElse alignment Is Nothing OrElse axis Is Nothing OrElse projector Is Nothing OrElse axis.Length <= 0.0000001 OrElse
           Not IsFinite(transverseOffset) OrElse
           Not IsFinite(axis.StartPoint.X) OrElse
           Not IsFinite(axis.StartPoint.Y) OrElse
           Not IsFinite(axis.EndPoint.X) OrElse
           Not IsFinite(axis.EndPoint.Y) Then
            Return False
        End If
        ' An ElevationSource value outside the enum's declared members would otherwise reach the
        ' elevation lookup further down.
        If Not [Enum].IsDefined(GetType(BridgeDeckElevationSource), parameters.ElevationSource) Then
            Return False
        End If
        Try
            ' Any exception raised here or by later steps is caught at the end of the method and
            ' turns into False.
            BridgeDeckGeometry.Validate(parameters)
            ' A deck with a non-empty clip contour gets no profile preview.
            If parameters.ClipContour IsNot Nothing AndAlso parameters.ClipContour.Any() Then
                Return False
            End If
            ' For the road surface source, the method gives up when no surface was passed or when
            ' BridgeDeckBuilder.IsSurfaceReference is true for the stored reference.
            If parameters.ElevationSource = BridgeDeckElevationSource.RoadSurface Then
                If BridgeDeckBuilder.IsSurfaceReference(parameters.SurfaceReference) OrElse elevationSourceSurface Is Nothing Then
                    Return False
                End If
            End If
            ' The midpoint of the axis segment is mapped onto the alignment. Only the resulting
            ' station is kept, as the reference for choosing the nearest crossing; the offset is
            ' discarded.
            Dim midpoint As New Topomatic.Cad.Foundation.Vector2D((axis.StartPoint.X + axis.EndPoint.X) / 2, (axis.StartPoint.Y + axis.EndPoint.Y) / 2)
            Dim station As Double = 0
            Dim offset As Double = 0
            If Not alignment.Plan.CompoundLine.PosToStaOffset(midpoint, station, offset) OrElse Not IsFinite(station) Then
                Return False
            End If
            ' Clamps into the deck range, e.g. StartStation 100, EndStation 200 and a midpoint
            ' station of 215 give 200.
            station = Math.Max(parameters.StartStation, Math.Min(parameters.EndStation, station))
            ' Segments are collected first and drawn only after the loop, so a failure on a later
            ' element leaves the scene untouched.
            Dim segments As New List(Of Tuple(Of SupportPreviewPoint, SupportPreviewPoint))()
            For Each element In parameters.Elements
                If element IsNot Nothing AndAlso element.Enabled Then
                    Dim innerPoint As Topomatic.Cad.Foundation.Vector3D
                    Dim outerPoint As Topomatic.Cad.Foundation.Vector3D
                    ' Both ends of the element must resolve; if either fails, the whole profile is
                    ' abandoned rather than drawn with gaps.
                    If Not TryResolveDeckVertex(parameters, alignment, elevationSourceSurface, transverseOffset, axis, station, element.Id, DeckVertexKind.Inner, innerPoint) OrElse
                       Not TryResolveDeckVertex(parameters, alignment, elevationSourceSurface, transverseOffset, axis, station, element.Id, DeckVertexKind.Outer, outerPoint) Then
                        Return False
                    End If
                    ' A curb is drawn as one vertical stroke: the outer point is moved to the
                    ' inner point's plan position and keeps the outer elevation.
                    If element.Kind = BridgeDeckElementKind.Curb Then
                        outerPoint = New Topomatic.Cad.Foundation.Vector3D(innerPoint.X, innerPoint.Y, outerPoint.Z)
                        segments.Add(Tuple.Create(projector.Project(innerPoint), projector.Project(outerPoint)))
                    ElseIf BridgeDeckGeometry.BuildSection(parameters, station, 0).Single(Function(item) String.Equals(item.ElementId, element.Id, StringComparison.Ordinal)).HasReverseSlope Then
                        Dim breakPoint As Topomatic.Cad.Foundation.Vector3D
                        If Not TryResolveDeckVertex(parameters, alignment, elevationSourceSurface, transverseOffset, axis, station, element.Id, DeckVertexKind.BreakPoint, breakPoint) Then
                            Return False
                        End If
                        segments.Add(Tuple.Create(projector.Project(innerPoint), projector.Project(breakPoint)))
                        segments.Add(Tuple.Create(projector.Project(breakPoint), projector.Project(outerPoint)))
                    Else
                        segments.Add(Tuple.Create(projector.Project(innerPoint), projector.Project(outerPoint)))
                    End If
                End If
            Next
            ' With no enabled elements there is nothing to draw, and the caller gets False.
            If segments.Count = 0 Then
                Return False
            End If
            For Each segment In segments
                ' Every deck segment is drawn with the ProjectSurface kind under the caller's
                ' owner id.
                scene.AddLine(segment.Item1.X, segment.Item1.Y, segment.Item2.X, segment.Item2.Y, SupportPreviewElementKind.ProjectSurface, owner)
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds the station where the chosen vertex's plan track crosses the infinite axis line.
    ''' Signed distance is sampled at StartStation and at 512 equal steps. Samples within 1e-8 count
    ''' as roots; sign changes are refined by bisection. The roots are tried nearest to
    ''' referenceStation first, and the first that passes every check supplies the point. Its plan
    ''' position lies on the axis line and its Z comes from the section. On failure worldPoint stays
    ''' Nothing.
    ''' </summary>
    Private Shared Function TryResolveDeckVertex(parameters As BridgeDeckParameters, alignment As Topomatic.Alg.Alignment, elevationSourceSurface As Topomatic.Sfc.Surface, transverseOffset As Double, axis As Topomatic.Dwg.Entities.DwgLine, referenceStation As Double, elementId As String, vertexKind As DeckVertexKind, ByRef worldPoint As Topomatic.Cad.Foundation.Vector3D) As Boolean
        worldPoint = Nothing
        Dim roots As New List(Of Double)()
        Dim previousStation As Double = parameters.StartStation
        Dim previousDistance As Double = 0
        If Not TryGetDeckAxisDistance(parameters, alignment, transverseOffset, axis, elementId, vertexKind, previousStation, previousDistance) Then
            Return False
        End If
        ' The start sample is tested on its own because the loop below only looks at the interval
        ' ends from step 1 on.
        If Math.Abs(previousDistance) <= 0.00000001 Then
            roots.Add(previousStation)
        End If
        For stepIndex = 1 To 512
            ' Example: StartStation 100 and EndStation 356 give a step of 256/512 = 0.5, so step 1
            ' samples station 100.5 and step 512 lands exactly on 356.
            Dim station As Double = parameters.StartStation + (parameters.EndStation - parameters.StartStation) * stepIndex / 512
            Dim distance As Double = 0
            If Not TryGetDeckAxisDistance(parameters, alignment, transverseOffset, axis, elementId, vertexKind, station, distance) Then
                Return False
            End If
            ' A near-zero sample is taken as a root directly. The strict product test below only
            ' fires when the two samples have opposite signs, so touching zero without crossing it
            ' is caught only by this tolerance.
            If Math.Abs(distance) <= 0.00000001 Then
                roots.Add(station)
            ElseIf previousDistance * distance < 0 Then
                Dim low As Double = previousStation
                Dim high As Double = station
                Dim lowDistance As Double = previousDistance
                ' Sixty halvings shrink the bracket by a factor of 2^60, so the interval ends up
                ' within floating-point resolution of the crossing for any practical step length.
                For iteration = 0 To 59
                    Dim middle As Double = (low + high) / 2
                    Dim middleDistance As Double = 0
                    If Not TryGetDeckAxisDistance(parameters, alignment, transverseOffset, axis, elementId, vertexKind, middle, middleDistance) Then
                        Return False
                    End If
                    ' An exact hit collapses the bracket onto the midpoint, so the final average
                    ' below returns it unchanged.
                    If Math.Abs(middleDistance) <= 0.00000001 Then
                        low = middle
                        high = middle
                        Exit For
                    End If
                    ' Keeps the half whose ends differ in sign; lowDistance follows the low end so
                    ' the next test compares against the correct sign.
                    If lowDistance * middleDistance <= 0 Then
                        high = middle
                    Else
                        low = middle
                        lowDistance = middleDistance
                    End If
                Next
                ' The root is the centre of the final bracket.
                roots.Add((low + high) / 2)
            End If
            previousStation = station
            previousDistance = distance
        Next
        ' Distinct drops repeated stations. The ordering makes the crossing nearest the axis
        ' midpoint win when the vertex track crosses the axis line more than once.
        For Each root In roots.Distinct().OrderBy(Function(value) Math.Abs(value - referenceStation))
            Dim planPosition As Topomatic.Cad.Foundation.Vector2D
            Dim axisPosition As Topomatic.Cad.Foundation.Vector2D
            Dim section As BridgeDeckSectionElement = Nothing
            ' The root's plan point is projected perpendicularly onto the axis line, and that
            ' projected point is the one that is drawn.
            If TryGetDeckVertexPlan(parameters, alignment, transverseOffset, elementId, vertexKind, root, planPosition, section) AndAlso TryProjectToAxisLine(planPosition, axis, axisPosition) Then
                Dim axisStation As Double = 0
                Dim axisOffset As Double = 0
                ' The projected point is mapped back to a station and must lie within the deck's
                ' station range; otherwise the next root is tried.
                If alignment.Plan.CompoundLine.PosToStaOffset(axisPosition, axisStation, axisOffset) AndAlso Not (axisStation < parameters.StartStation) AndAlso Not (axisStation > parameters.EndStation) Then
                    Dim axisElevation As Double = 0
                    ' The deck section is rebuilt with the real axis elevation at the projected
                    ' station, so its vertex elevations are absolute, not relative to 0 as in the
                    ' scan.
                    If BridgeDeckBuilder.TryGetAxisElevation(alignment, parameters.ElevationSource, elevationSourceSurface, axisStation, axisElevation, transverseOffset) Then
                        Dim sections As List(Of BridgeDeckSectionElement) = BridgeDeckGeometry.BuildSection(parameters, axisStation, axisElevation)
                        Dim resolved = sections.SingleOrDefault(Function(item) String.Equals(item.ElementId, elementId, StringComparison.Ordinal))
                        ' Checks that the projected point really sits on this vertex: its
                        ' alignment offset must match the section offset plus transverseOffset
                        ' within 0.002. For example, an expected 3.5 + 0.2 = 3.7 accepts 3.7015
                        ' and rejects 3.703.
                        If resolved IsNot Nothing AndAlso IsFinite(axisOffset) AndAlso Not (Math.Abs(axisOffset - (DeckVertexOffset(resolved, vertexKind) + transverseOffset)) > 0.002) Then
                            Dim elevation As Double = DeckVertexElevation(resolved, vertexKind)
                            If IsFinite(elevation) Then
                                ' Plan position from the axis line, height from the section.
                                worldPoint = New Topomatic.Cad.Foundation.Vector3D(axisPosition, elevation)
                                Return True
                            End If
                        End If
                    End If
                End If
            End If
        Next
        ' Reached when no sample crossed or no root passed the checks.
        Return False
    End Function

    ''' <summary>
    ''' Signed perpendicular distance from the vertex's plan position at a station to the infinite
    ''' axis line. It is positive to the left of the start-to-end direction. Example: axis
    ''' (0,0)-(10,0) and point (3,2) give (10*2 - 0*3)/10 = 2, and point (3,-2) gives -2.
    ''' </summary>
    Private Shared Function TryGetDeckAxisDistance(parameters As BridgeDeckParameters, alignment As Topomatic.Alg.Alignment, transverseOffset As Double, axis As Topomatic.Dwg.Entities.DwgLine, elementId As String, vertexKind As DeckVertexKind, station As Double, ByRef distance As Double) As Boolean
        distance = 0
        Dim position As Topomatic.Cad.Foundation.Vector2D
        Dim section As BridgeDeckSectionElement = Nothing
        If Not TryGetDeckVertexPlan(parameters, alignment, transverseOffset, elementId, vertexKind, station, position, section) Then
            Return False
        End If
        Dim deltaX As Double = axis.EndPoint.X - axis.StartPoint.X
        Dim deltaY As Double = axis.EndPoint.Y - axis.StartPoint.Y
        Dim axisLength As Double = Math.Sqrt(deltaX * deltaX + deltaY * deltaY)
        ' A zero-length axis has no direction, so no distance can be defined.
        If axisLength <= 0.0000001 Then
            Return False
        End If
        ' The cross product of the axis direction with the vector to the point, divided by the
        ' axis length, gives the perpendicular distance with its side.
        distance = (deltaX * (position.Y - axis.StartPoint.Y) - deltaY * (position.X - axis.StartPoint.X)) / axisLength
        Return IsFinite(distance)
    End Function

    ''' <summary>
    ''' Finds the element in a section built at the station with elevation 0; only its offsets
    ''' matter here. The chosen vertex offset plus transverseOffset is turned into a plan point
    ''' through the alignment's station/offset conversion. Returns False for a missing element, a
    ''' non-finite offset or a failed conversion.
    ''' </summary>
    Private Shared Function TryGetDeckVertexPlan(parameters As BridgeDeckParameters, alignment As Topomatic.Alg.Alignment, transverseOffset As Double, elementId As String, vertexKind As DeckVertexKind, station As Double, ByRef position As Topomatic.Cad.Foundation.Vector2D, ByRef section As BridgeDeckSectionElement) As Boolean
        position = Nothing
        ' SingleOrDefault yields Nothing when the id is absent and throws when it appears twice.
        ' Ids are compared ordinally, so case differences count.
        section = BridgeDeckGeometry.BuildSection(parameters, station, 0).SingleOrDefault(Function(item) String.Equals(item.ElementId, elementId, StringComparison.Ordinal))
        If section Is Nothing Then
            Return False
        End If
        Dim offset As Double = DeckVertexOffset(section, vertexKind) + transverseOffset
        Return IsFinite(offset) AndAlso alignment.Plan.CompoundLine.StaOffsetToPos(station, offset, position) AndAlso IsFinite(position.X) AndAlso IsFinite(position.Y)
    End Function

    ''' <summary>
    ''' Any kind other than Inner or BreakPoint falls back to the outer offset.
    ''' </summary>
    Private Shared Function DeckVertexOffset(section As BridgeDeckSectionElement, vertexKind As DeckVertexKind) As Double
        If vertexKind = DeckVertexKind.Inner Then
            Return section.InnerOffset
        ElseIf vertexKind = DeckVertexKind.BreakPoint Then
            Return section.BreakOffset
        End If
        Return section.OuterOffset
    End Function

    ''' <summary>
    ''' Same fallback as DeckVertexOffset: anything not Inner or BreakPoint reads the outer
    ''' elevation.
    ''' </summary>
    Private Shared Function DeckVertexElevation(section As BridgeDeckSectionElement, vertexKind As DeckVertexKind) As Double
        If vertexKind = DeckVertexKind.Inner Then
            Return section.InnerElevation
        ElseIf vertexKind = DeckVertexKind.BreakPoint Then
            Return section.BreakElevation
        End If
        Return section.OuterElevation
    End Function

    ''' <summary>
    ''' Orthogonal projection onto the infinite line through the axis. The ratio is not clamped, so
    ''' the result can lie beyond either end. Example: axis (0,0)-(10,0) and point (12,3) give ratio
    ''' 120/100 = 1.2 and projected point (12,0).
    ''' </summary>
    Private Shared Function TryProjectToAxisLine(point As Topomatic.Cad.Foundation.Vector2D, axis As Topomatic.Dwg.Entities.DwgLine, ByRef projected As Topomatic.Cad.Foundation.Vector2D) As Boolean
        projected = Nothing
        Dim deltaX As Double = axis.EndPoint.X - axis.StartPoint.X
        Dim deltaY As Double = axis.EndPoint.Y - axis.StartPoint.Y
        Dim squaredLength As Double = deltaX * deltaX + deltaY * deltaY
        If squaredLength <= 0.00000000000001 Then
            Return False
        End If
        Dim ratio As Double = ((point.X - axis.StartPoint.X) * deltaX + (point.Y - axis.StartPoint.Y) * deltaY) / squaredLength
        If Not IsFinite(ratio) Then
            Return False
        End If
        projected = New Topomatic.Cad.Foundation.Vector2D(axis.StartPoint.X + deltaX * ratio, axis.StartPoint.Y + deltaY * ratio)
        Return IsFinite(projected.X) AndAlso IsFinite(projected.Y)
    End Function

    ''' <summary>
    ''' Rack bodies are outlined by the convex hull of all their points together. Every other kind
    ''' goes through AddSelectedBodies, which lets Pillar.selectPointForDraw choose one body for the
    ''' view and draws it as a closed polygon.
    ''' </summary>
    Friend Shared Sub AddBodies(scene As SupportPreviewScene, bodies As IEnumerable(Of Dictionary(Of String, ProjectionPoint)), view As ProjectionPoint.projectView, kind As SupportPreviewElementKind, Optional projector As SupportPreviewProjector = Nothing, Optional owner As Integer = 0)
        If scene Is Nothing OrElse bodies Is Nothing Then
            Return
        End If
        ' Null bodies are dropped first; an empty remainder draws nothing.
        Dim validBodies = bodies.Where(Function(item) item IsNot Nothing).ToList()
        If validBodies.Count = 0 Then
            Return
        End If
        If kind = SupportPreviewElementKind.Rack Then
            AddProjectedSilhouette(scene, validBodies, view, kind, projector, owner)
        Else
            AddSelectedBodies(scene, validBodies, view, view, kind, projector, owner)
        End If
    End Sub

    ''' <summary>
    ''' selectionView decides which body Pillar.selectPointForDraw picks, and displayView decides
    ''' how the picked body is mapped to the plane. With a projector the world originPoint is used;
    ''' without one, the precomputed projectPoint is used.
    ''' </summary>
    Friend Shared Sub AddSelectedBodies(scene As SupportPreviewScene, bodies As IEnumerable(Of Dictionary(Of String, ProjectionPoint)), selectionView As ProjectionPoint.projectView, displayView As ProjectionPoint.projectView, kind As SupportPreviewElementKind, Optional projector As SupportPreviewProjector = Nothing, Optional owner As Integer = 0)
        If scene Is Nothing OrElse bodies Is Nothing Then
            Return
        End If
        Dim validBodies = bodies.Where(Function(item) item IsNot Nothing).ToList()
        If validBodies.Count = 0 Then
            Return
        End If
        Dim selectedBody = Pillar.selectPointForDraw(validBodies, selectionView)
        ' Fewer than two points cannot form an edge.
        If selectedBody Is Nothing OrElse selectedBody.Count < 2 Then
            Return
        End If
        Dim points = selectedBody.Values.Where(Function(item) item IsNot Nothing).ToList()
        ' Points are joined in dictionary enumeration order, and the modulo closes the loop. Four
        ' points give edges 0-1, 1-2, 2-3 and 3-0.
        For i = 0 To points.Count - 1
            Dim p1 As Topomatic.Cad.Foundation.Vector3D
            Dim p2 As Topomatic.Cad.Foundation.Vector3D
            If projector Is Nothing Then
                p1 = points(i).projectPoint
                p2 = points(CInt((i + 1) Mod points.Count)).projectPoint
            Else
                p1 = points(i).originPoint
                p2 = points(CInt((i + 1) Mod points.Count)).originPoint
            End If
            AddProjectedLine(scene, p1, p2, displayView, kind, projector, owner)
        Next
    End Sub

    ''' <summary>
    ''' Each inner list is handled as an independent AddBodies call. The null checks for the scene
    ''' and for each inner list happen there.
    ''' </summary>
    Friend Shared Sub AddNestedBodies(scene As SupportPreviewScene, values As IEnumerable(Of List(Of Dictionary(Of String, ProjectionPoint))), view As ProjectionPoint.projectView, kind As SupportPreviewElementKind, Optional projector As SupportPreviewProjector = Nothing, Optional owner As Integer = 0)
        If values Is Nothing Then
            Return
        End If
        For Each bodies In values
            AddBodies(scene, bodies, view, kind, projector, owner)
        Next
    End Sub

    ''' <summary>
    ''' In Left and Right views only the lowest or highest rack number is drawn; other views draw
    ''' every entry. Custom racks are skipped because AddCustomRacks draws them from their meshes.
    ''' Circle and Octagonal racks get a rectangle of their diameter when AddRoundRack can build
    ''' one; all other racks fall back to the hull of their bodies.
    ''' </summary>
    Friend Shared Sub AddRackBodies(scene As SupportPreviewScene, values As Dictionary(Of Integer, List(Of Dictionary(Of String, ProjectionPoint))), definitions As RackPillar(), view As ProjectionPoint.projectView, Optional projector As SupportPreviewProjector = Nothing, Optional owner As Integer = 0)
        If values Is Nothing Then
            Return
        End If
        ' Nothing here means no filtering, which ExtremeNumbers returns for views other than Left
        ' and Right.
        Dim selectedNumbers = ExtremeNumbers(values.Keys, view)
        For Each entry In values
            If selectedNumbers IsNot Nothing AndAlso Not selectedNumbers.Contains(entry.Key) Then
                Continue For
            End If
            ' With no definitions array or no matching number, definition stays Nothing and the
            ' entry is drawn from its bodies.
            Dim definition = definitions?.FirstOrDefault(Function(rack) rack IsNot Nothing AndAlso rack.Number = entry.Key)
            If definition IsNot Nothing AndAlso definition.RackType = RackPillar.TypeRack.Custom Then
                Continue For
            End If
            ' When AddRoundRack returns False, control falls through to the body outline below, so
            ' the rack is still drawn.
            If definition IsNot Nothing AndAlso (definition.RackType = RackPillar.TypeRack.Circle OrElse definition.RackType = RackPillar.TypeRack.Octagonal) AndAlso AddRoundRack(scene, definition, view, projector, owner) Then
                Continue For
            End If
            AddBodies(scene, entry.Value, view, SupportPreviewElementKind.Rack, projector, owner)
        Next
    End Sub

    ''' <summary>
    ''' In Left and Right views only one bearing per NumberProlet group is kept: the lowest
    ''' NumberRow for Left, the highest for Right. Other views keep all bearings. Both point models
    ''' of each kept bearing are drawn as sections.
    ''' </summary>
    Friend Shared Sub AddBearings(scene As SupportPreviewScene, values As IEnumerable(Of SubFermenters), view As ProjectionPoint.projectView, Optional projector As SupportPreviewProjector = Nothing, Optional owner As Integer = 0)
        If scene Is Nothing OrElse values Is Nothing Then
            Return
        End If
        Dim bearings = values.Where(Function(value) value IsNot Nothing)
        If view = ProjectionPoint.projectView.Left Then
            ' Example: a group holding rows 1, 2 and 3 keeps row 1 in the Left view and row 3 in
            ' the Right view.
            bearings = bearings.GroupBy(Function(value) value.NumberProlet) _
                              .Select(Function(group) group.OrderBy(Function(value) value.NumberRow).First())
        ElseIf view = ProjectionPoint.projectView.Right Then
            bearings = bearings.GroupBy(Function(value) value.NumberProlet) _
                              .Select(Function(group) group.OrderByDescending(Function(value) value.NumberRow).First())
        End If
        For Each bearing In bearings
            ' A bearing without bridge-point data has no point models to draw.
            If bearing Is Nothing OrElse bearing._elementBridgePoint Is Nothing Then
                Continue For
            End If
            AddPointModelSection(scene, bearing._elementBridgePoint.ListPointModel, view, SupportPreviewElementKind.Bearing, projector, owner)
            AddPointModelSection(scene, bearing._elementBridgePoint.ListPointSecondModel, view, SupportPreviewElementKind.Bearing, projector, owner)
        Next
    End Sub

    ''' <summary>
    ''' Each pile becomes a four-line outline between its first point (top) and second point
    ''' (bottom). The width comes from the definition whose NumberRow and NumberColumn match the
    ''' outer and inner dictionary keys.
    ''' </summary>
    Friend Shared Sub AddPiles(scene As SupportPreviewScene, piles As Dictionary(Of Integer, Dictionary(Of Integer, ProjectionPoint())), definitions As PilePillar(), view As ProjectionPoint.projectView, Optional projector As SupportPreviewProjector = Nothing, Optional owner As Integer = 0)
        If piles Is Nothing Then
            Return
        End If
        For Each row In piles
            Dim columnPiles = row.Value
            If columnPiles Is Nothing Then
                Continue For
            End If
            For Each pile In columnPiles
                Dim pointSet = pile.Value
                ' A pile needs at least two non-null points; extra points beyond the first two are
                ' ignored.
                If pointSet Is Nothing OrElse pointSet.Length < 2 OrElse pointSet(0) Is Nothing OrElse pointSet(1) Is Nothing Then
                    Continue For
                End If
                ' A projector maps the world originPoint; otherwise the stored projectPoint is
                ' flattened by view.
                Dim top = If(projector Is Nothing, Project(pointSet(0).projectPoint, view), projector.Project(pointSet(0).originPoint))
                Dim bottom = If(projector Is Nothing, Project(pointSet(1).projectPoint, view), projector.Project(pointSet(1).originPoint))
                Dim width As Double = 0.0
                If definitions IsNot Nothing Then
                    Dim definition = definitions.FirstOrDefault(Function(item) item IsNot Nothing AndAlso item.NumberRow = row.Key AndAlso item.NumberColumn = pile.Key)
                    If definition IsNot Nothing Then
                        ' Width wins when positive, otherwise Diameter is used. Example: Width 0
                        ' and Diameter 0.6 give a half width of 0.3.
                        width = If(definition.Width > 0, definition.Width, definition.Diameter)
                    End If
                End If
                ' The 0.02 floor keeps a pile without a definition, or with zero size, visible as
                ' a narrow outline.
                Dim halfWidth = Math.Max(0.02, width / 2)
                ' Sides are offset horizontally in the preview plane, so an inclined pile appears
                ' as a parallelogram rather than a rotated rectangle.
                scene.AddLine(top.X - halfWidth, top.Y, bottom.X - halfWidth, bottom.Y, SupportPreviewElementKind.Pile, owner)
                scene.AddLine(bottom.X - halfWidth, bottom.Y, bottom.X + halfWidth, bottom.Y, SupportPreviewElementKind.Pile, owner)
                scene.AddLine(bottom.X + halfWidth, bottom.Y, top.X + halfWidth, top.Y, SupportPreviewElementKind.Pile, owner)
                scene.AddLine(top.X + halfWidth, top.Y, top.X - halfWidth, top.Y, SupportPreviewElementKind.Pile, owner)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Draws each custom rack from its world mesh. Every vertex is projected. Edges shared by two
    ''' triangles of the same surface patch that face the same way on screen are hidden. Edges that
    ''' are non-finite, have zero length, or were already drawn are skipped. What remains shows the
    ''' outline and the feature edges.
    ''' </summary>
    Friend Shared Sub AddCustomRacks(scene As SupportPreviewScene, racks As RackPillar(), transform As TransformCivilStructure, view As ProjectionPoint.projectView, Optional projector As SupportPreviewProjector = Nothing, Optional owner As Integer = 0)
        If scene Is Nothing OrElse racks Is Nothing OrElse transform Is Nothing Then
            Return
        End If
        Dim customRacks = racks.Where(Function(rack) rack IsNot Nothing).ToList()
        ' The Left/Right filter is computed over every non-null rack, custom or not. When the
        ' extreme number belongs to a non-custom rack, no custom rack is drawn in that view.
        Dim selectedNumbers = ExtremeNumbers(customRacks.Select(Function(rack) rack.Number), view)
        For Each rack In customRacks
            Dim extremeNumber = rack.Number
            If selectedNumbers IsNot Nothing AndAlso Not selectedNumbers.Contains(extremeNumber) Then
                Continue For
            End If
            If rack Is Nothing OrElse rack.RackType <> RackPillar.TypeRack.Custom OrElse rack.CustomGeometry Is Nothing OrElse rack._elementBridgePoint Is Nothing Then
                Continue For
            End If
            ' Rotation is converted from radians to degrees before building the mesh, e.g. π/2
            ' becomes 90.
            Dim worldMesh = BridgeCustomRackGeometry.CreateWorldMesh(rack.CustomGeometry, rack._elementBridgePoint.CenterBottomPoint, rack._elementBridgePoint.CenterTopPoint, rack.Rotation * 180 / Math.PI)
            If worldMesh Is Nothing OrElse worldMesh.Vertices Is Nothing OrElse worldMesh.Triangles Is Nothing OrElse worldMesh.Triangles.Count = 0 Then
                Continue For
            End If

            ' projectedVertices keeps the mesh's vertex order, so triangle indices A, B and C
            ' address it directly.
            Dim projectedVertices As New List(Of SupportPreviewPoint)(worldMesh.Vertices.Count)
            For Each vertex In worldMesh.Vertices
                projectedVertices.Add(ProjectCustomRackVertex(vertex, transform, view, projector))
            Next

            ' edgeTriangles collects, for each undirected edge, the triangles that use it.
            ' edgeOrder records first appearance so lines are drawn in a stable order.
            Dim edgeTriangles As New Dictionary(Of Tuple(Of Integer, Integer), List(Of Integer))()
            Dim edgeOrder As New List(Of Tuple(Of Integer, Integer))()
            ' Holds 1, -1 or 0 per triangle, the sign of its projected area, used to tell
            ' same-facing neighbours from folds.
            Dim triangleOrientations(worldMesh.Triangles.Count - 1) As Integer
            For triIndex = 0 To worldMesh.Triangles.Count - 1
                Dim triangle = worldMesh.Triangles(triIndex)
                triangleOrientations(triIndex) = ProjectedTriangleOrientation(projectedVertices(triangle.A), projectedVertices(triangle.B), projectedVertices(triangle.C))
                AddCustomRackIndexedEdge(edgeTriangles, edgeOrder, triangle.A, triangle.B, triIndex)
                AddCustomRackIndexedEdge(edgeTriangles, edgeOrder, triangle.B, triangle.C, triIndex)
                AddCustomRackIndexedEdge(edgeTriangles, edgeOrder, triangle.C, triangle.A, triIndex)
            Next

            Dim projectedEdges As New List(Of Tuple(Of SupportPreviewPoint, SupportPreviewPoint))()
            Dim projectedBuckets As New Dictionary(Of Tuple(Of Boolean, Double, Boolean, Double), List(Of Integer))()
            Dim projectedExactEdges As New HashSet(Of Tuple(Of Double, Double, Double, Double))()
            Dim projectedOrigin As SupportPreviewPoint
            Dim hasProjectedOrigin As Boolean = False
            ' The first finite projected vertex anchors the duplicate-edge grid, so cell numbers
            ' stay relative to the rack. A rack with no finite vertex is skipped.
            For Each projected In projectedVertices
                If IsFinite(projected.X) AndAlso IsFinite(projected.Y) Then
                    projectedOrigin = projected
                    hasProjectedOrigin = True
                    Exit For
                End If
            Next
            If Not hasProjectedOrigin Then
                Continue For
            End If
            For Each indexedEdge In edgeOrder
                Dim triangleIndexes = edgeTriangles(indexedEdge)
                ' Only an edge shared by exactly two triangles can be hidden. Boundary edges with
                ' one triangle and edges with three or more are always candidates for drawing.
                If triangleIndexes.Count = 2 Then
                    Dim firstTriangle = worldMesh.Triangles(triangleIndexes(0))
                    Dim secondTriangle = worldMesh.Triangles(triangleIndexes(1))
                    ' Hidden only when both triangles carry the same non-null patch object,
                    ' compared by reference, and face the same way on screen. A change of
                    ' orientation marks a projected fold, which stays visible.
                    If firstTriangle.SurfacePatchIdentity IsNot Nothing AndAlso
                       ReferenceEquals(firstTriangle.SurfacePatchIdentity, secondTriangle.SurfacePatchIdentity) AndAlso
                       triangleOrientations(triangleIndexes(0)) = triangleOrientations(triangleIndexes(1)) Then
                        Continue For
                    End If
                End If
                Dim firstProjected = projectedVertices(indexedEdge.Item1)
                Dim secondProjected = projectedVertices(indexedEdge.Item2)
                ' Edges with non-finite ends, zero projected length, or a match among the edges
                ' drawn so far are left out.
                If Not IsFinite(firstProjected.X) OrElse
                   Not IsFinite(firstProjected.Y) OrElse
                   Not IsFinite(secondProjected.X) OrElse
                   Not IsFinite(secondProjected.Y) OrElse
                   SameProjectedPoint(firstProjected, secondProjected) OrElse
                   ContainsProjectedEdge(projectedEdges, projectedBuckets, projectedExactEdges, projectedOrigin, firstProjected, secondProjected) Then
                    Continue For
                End If
                scene.AddLine(firstProjected.X, firstProjected.Y, secondProjected.X, secondProjected.Y, SupportPreviewElementKind.Rack, owner)
                ' The edge is indexed only after it is drawn, so later edges can find it in the
                ' duplicate checks.
                IndexProjectedEdge(projectedEdges, projectedBuckets, projectedExactEdges, projectedOrigin, firstProjected, secondProjected)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing for views other than Left and Right, meaning no filtering. Returns an empty
    ''' set when there are no numbers, so nothing passes. Otherwise returns one number: the smallest
    ''' for Left, the largest for Right. Example: {3, 1, 2} gives {1} for Left and {3} for Right.
    ''' </summary>
    Private Shared Function ExtremeNumbers(numbers As IEnumerable(Of Integer), view As ProjectionPoint.projectView) As HashSet(Of Integer)
        If view <> ProjectionPoint.projectView.Left AndAlso view <> ProjectionPoint.projectView.Right Then
            Return Nothing
        End If
        Dim sorted = numbers.Distinct().OrderBy(Function(value) value).ToArray()
        If sorted.Length = 0 Then
            Return New HashSet(Of Integer)()
        End If
        Return New HashSet(Of Integer) From {
            If(view = ProjectionPoint.projectView.Left, sorted(0), sorted(sorted.Length - 1))
        }
    End Function

    Private Shared Function ProjectCustomRackVertex(vertex As Topomatic.Cad.Foundation.Vector3D,
                                                   transform As TransformCivilStructure,
                                                   view As ProjectionPoint.projectView,
                                                   projector As SupportPreviewProjector) As SupportPreviewPoint
        ' A projector works on the world vertex directly; otherwise the vertex is first taken
        ' through the structure transform and then flattened by view.
        If projector IsNot Nothing Then
            Return projector.Project(vertex)
        End If
        Dim transformed = transform.transformUserPoint(vertex)
        Return Project(transformed, view)
    End Function

    Private Shared Sub AddCustomRackIndexedEdge(edgeTriangles As Dictionary(Of Tuple(Of Integer, Integer), List(Of Integer)),
                                                edgeOrder As List(Of Tuple(Of Integer, Integer)),
                                                firstIndex As Integer,
                                                secondIndex As Integer,
                                                triangleIndex As Integer)
        ' Orders the pair so that (5,2) and (2,5) share one key. Each call appends the triangle
        ' index, so a triangle listing the same edge twice is counted twice.
        Dim canonicalEdge = Tuple.Create(Math.Min(firstIndex, secondIndex), Math.Max(firstIndex, secondIndex))
        Dim triangleIndexes As List(Of Integer) = Nothing
        If Not edgeTriangles.TryGetValue(canonicalEdge, triangleIndexes) Then
            triangleIndexes = New List(Of Integer)()
            edgeTriangles.Add(canonicalEdge, triangleIndexes)
            edgeOrder.Add(canonicalEdge)
        End If
        triangleIndexes.Add(triangleIndex)
    End Sub

    ''' <summary>
    ''' Sign of twice the projected triangle area, e.g. (0,0), (1,0), (0,1) gives 1*1 - 0*0 = 1, so
    ''' 1 (counterclockwise). The dead band is CustomRackProjectionTolerance times the longest edge,
    ''' but never less than the tolerance itself. A longest edge of 1000 gives 1e-6. Areas inside
    ''' the band count as 0 (edge-on).
    ''' </summary>
    Private Shared Function ProjectedTriangleOrientation(first As SupportPreviewPoint, second As SupportPreviewPoint, third As SupportPreviewPoint) As Integer
        Dim firstX = second.X - first.X
        Dim firstY = second.Y - first.Y
        Dim secondX = third.X - first.X
        Dim secondY = third.Y - first.Y
        Dim thirdX = third.X - second.X
        Dim thirdY = third.Y - second.Y
        Dim area = firstX * secondY - firstY * secondX
        Dim maxEdgeLength = Math.Max(Math.Sqrt(firstX * firstX + firstY * firstY),
                                     Math.Max(Math.Sqrt(secondX * secondX + secondY * secondY),
                                              Math.Sqrt(thirdX * thirdX + thirdY * thirdY)))
        Dim orientationTolerance = CustomRackProjectionTolerance * Math.Max(1.0, maxEdgeLength)
        If area > orientationTolerance Then
            Return 1
        End If
        If area < -orientationTolerance Then
            Return -1
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Compares the squared distance with 1e-18, so points count as the same when they lie within
    ''' 1e-9 of each other.
    ''' </summary>
    Private Shared Function SameProjectedPoint(first As SupportPreviewPoint, second As SupportPreviewPoint) As Boolean
        Dim deltaX = second.X - first.X
        Dim deltaY = second.Y - first.Y
        Return deltaX * deltaX + deltaY * deltaY <= 0.000000000000000001
    End Function

    ''' <summary>
    ''' Checks the exact endpoint key first. It then searches the 3x3 block of grid cells around the
    ''' first endpoint's cell for an edge whose endpoints match within 1e-9 in either direction.
    ''' Every edge is indexed under both endpoint cells, so a reversed duplicate is found through
    ''' the cell of its second endpoint.
    ''' </summary>
    Private Shared Function ContainsProjectedEdge(edges As IList(Of Tuple(Of SupportPreviewPoint, SupportPreviewPoint)),
                                                  buckets As Dictionary(Of Tuple(Of Boolean, Double, Boolean, Double), List(Of Integer)),
                                                  exactEdges As HashSet(Of Tuple(Of Double, Double, Double, Double)),
                                                  origin As SupportPreviewPoint,
                                                  first As SupportPreviewPoint,
                                                  second As SupportPreviewPoint) As Boolean
        If exactEdges.Contains(ExactProjectedEdgeKey(first, second)) Then
            Return True
        End If
        Dim sourceCell = ProjectedCellKey(first, origin)
        For deltaX = -1 To 1
            ' An axis whose cell number overflowed holds a raw coordinate instead of a cell index,
            ' so neighbouring cells are not searched along that axis.
            If sourceCell.Item1 AndAlso deltaX <> 0 Then
                Continue For
            End If
            For deltaY = -1 To 1
                If sourceCell.Item3 AndAlso deltaY <> 0 Then
                    Continue For
                End If
                Dim candidateIndexes As List(Of Integer) = Nothing
                Dim candidateCell = Tuple.Create(sourceCell.Item1, sourceCell.Item2 + deltaX, sourceCell.Item3, sourceCell.Item4 + deltaY)
                If Not buckets.TryGetValue(candidateCell, candidateIndexes) Then
                    Continue For
                End If
                For Each indexedEdge In candidateIndexes
                    Dim existing = edges(indexedEdge)
                    ' AndAlso binds tighter than OrElse in Visual Basic, so this accepts a
                    ' same-direction match or a reversed one.
                    If SameProjectedPoint(existing.Item1, first) AndAlso SameProjectedPoint(existing.Item2, second) OrElse
                       SameProjectedPoint(existing.Item1, second) AndAlso SameProjectedPoint(existing.Item2, first) Then
                        Return True
                    End If
                Next
            Next
        Next
        Return False
    End Function

    Private Shared Sub IndexProjectedEdge(edges As IList(Of Tuple(Of SupportPreviewPoint, SupportPreviewPoint)),
                                          buckets As Dictionary(Of Tuple(Of Boolean, Double, Boolean, Double), List(Of Integer)),
                                          exactEdges As HashSet(Of Tuple(Of Double, Double, Double, Double)),
                                          origin As SupportPreviewPoint,
                                          first As SupportPreviewPoint,
                                          second As SupportPreviewPoint)
        ' The index is taken before adding, so it points at the new tuple.
        Dim edgeIndex = edges.Count
        edges.Add(Tuple.Create(first, second))
        exactEdges.Add(ExactProjectedEdgeKey(first, second))
        Dim firstCell = ProjectedCellKey(first, origin)
        Dim secondCell = ProjectedCellKey(second, origin)
        ' The edge is filed under both endpoint cells, or once when both ends share a cell, so the
        ' neighbour search can reach it from either end.
        AddProjectedEdgeToBucket(buckets, firstCell, edgeIndex)
        If Not firstCell.Equals(secondCell) Then
            AddProjectedEdgeToBucket(buckets, secondCell, edgeIndex)
        End If
    End Sub

    Private Shared Sub AddProjectedEdgeToBucket(buckets As Dictionary(Of Tuple(Of Boolean, Double, Boolean, Double), List(Of Integer)),
                                                cell As Tuple(Of Boolean, Double, Boolean, Double),
                                                edgeIndex As Integer)
        Dim edgeIndexes As List(Of Integer) = Nothing
        If Not buckets.TryGetValue(cell, edgeIndexes) Then
            edgeIndexes = New List(Of Integer)()
            buckets.Add(cell, edgeIndexes)
        End If
        edgeIndexes.Add(edgeIndex)
    End Sub

    ''' <summary>
    ''' Cell indices are the floored offset from the origin in units of 1e-9, e.g. an X offset of
    ''' 2.5e-9 falls in cell 2. When the division overflows or yields NaN, the flag is set and the
    ''' raw coordinate replaces the index.
    ''' </summary>
    Private Shared Function ProjectedCellKey(point As SupportPreviewPoint, origin As SupportPreviewPoint) As Tuple(Of Boolean, Double, Boolean, Double)
        Dim deltaX = point.X - origin.X
        Dim deltaY = point.Y - origin.Y
        Dim cellWidth = deltaX / CustomRackProjectionTolerance
        Dim cellHeight = deltaY / CustomRackProjectionTolerance
        Dim xInvalid = Not IsFinite(cellWidth)
        Dim yInvalid = Not IsFinite(cellHeight)
        Return Tuple.Create(xInvalid, If(xInvalid, point.X, Math.Floor(cellWidth)), yInvalid, If(yInvalid, point.Y, Math.Floor(cellHeight)))
    End Function

    ''' <summary>
    ''' Orders the endpoints by X and then Y, so both directions give one key. Example: (5,1)-(2,7)
    ''' becomes (2,7,5,1).
    ''' </summary>
    Private Shared Function ExactProjectedEdgeKey(first As SupportPreviewPoint, second As SupportPreviewPoint) As Tuple(Of Double, Double, Double, Double)
        If first.X > second.X OrElse (first.X = second.X AndAlso first.Y > second.Y) Then
            Return Tuple.Create(second.X, second.Y, first.X, first.Y)
        End If
        Return Tuple.Create(first.X, first.Y, second.X, second.Y)
    End Function

    ''' <summary>
    ''' Cuts the surface along the axis segment, asking for station and elevation on each node. The
    ''' nodes are ordered by SurfaceElevationGeometry.OrderSectionVertices, which is given a
    ''' callback that evaluates the surface elevation at a distance along the axis. Consecutive
    ''' vertices are then joined. Without a projector, X is offset plus station and Y is deltaZ
    ''' minus elevation.
    ''' </summary>
    Friend Shared Sub AddSurface(scene As SupportPreviewScene, surface As Topomatic.Sfc.Surface, axis As Topomatic.Dwg.Entities.DwgLine, deltaZ As Double, offset As Double, kind As SupportPreviewElementKind, Optional projector As SupportPreviewProjector = Nothing, Optional owner As Integer = 0)
        If scene Is Nothing OrElse surface Is Nothing OrElse axis Is Nothing OrElse axis.Length <= 0 Then
            Return
        End If
        Dim points As New List(Of Topomatic.Cad.Foundation.Vector2D) From {axis.StartPoint.Pos, axis.EndPoint.Pos}
        Dim section = surface.CreateSection(points, Topomatic.Sfc.Sections.SectionFlags.Sta Or Topomatic.Sfc.Sections.SectionFlags.elevation)
        ' A section with fewer than two nodes has no segment to draw.
        If section Is Nothing OrElse section.Count < 2 Then
            Return
        End If
        Dim coords = SurfaceElevationGeometry.OrderSectionVertices(section.Select(Function(node) node.Vertex), Function(distance) surface.GetElevation(MathFunction.FuncCalcPoint2DInLine(axis.StartPoint.Pos, axis.EndPoint.Pos, distance, 3)).Value)
        For i = 1 To coords.Count - 1
            Dim first = coords(i - 1)
            Dim second = coords(i)
            If projector Is Nothing Then
                ' Example: offset 10, deltaZ 50 and vertex (station 3, elevation 48) give the
                ' point (13, 2).
                scene.AddLine(offset + first.X, deltaZ - first.Y, offset + second.X, deltaZ - second.Y, kind, owner)
            Else
                ' With a projector, each station/elevation pair is placed back on the axis through
                ' SupportSurfacePreview.ProjectSectionVertex before projection.
                Dim firstProjection = SupportSurfacePreview.ProjectSectionVertex(axis, first.X, first.Y, projector)
                Dim secondProjection = SupportSurfacePreview.ProjectSectionVertex(axis, second.X, second.Y, projector)
                scene.AddLine(firstProjection.X, firstProjection.Y, secondProjection.X, secondProjection.Y, kind, owner)
            End If
        Next
    End Sub

    ''' <summary>
    ''' A projector takes precedence. Otherwise Front and Back use (X, Z) and every other view uses
    ''' (Y, Z), the same mapping as Project.
    ''' </summary>
    Private Shared Sub AddProjectedLine(scene As SupportPreviewScene, first As Topomatic.Cad.Foundation.Vector3D, second As Topomatic.Cad.Foundation.Vector3D, view As ProjectionPoint.projectView, kind As SupportPreviewElementKind, Optional projector As SupportPreviewProjector = Nothing, Optional owner As Integer = 0)
        If projector IsNot Nothing Then
            Dim projectedFirst = projector.Project(first)
            Dim projectedSecond = projector.Project(second)
            scene.AddLine(projectedFirst.X, projectedFirst.Y, projectedSecond.X, projectedSecond.Y, kind, owner)
        ElseIf view = ProjectionPoint.projectView.Front OrElse view = ProjectionPoint.projectView.Back Then
            scene.AddLine(first.X, first.Z, second.X, second.Z, kind, owner)
        Else
            scene.AddLine(first.Y, first.Z, second.Y, second.Z, kind, owner)
        End If
    End Sub

    ''' <summary>
    ''' All points of all bodies are pooled and only their convex hull is drawn, giving one outline
    ''' for the whole group. A hull of two points draws the segment in both directions; a single
    ''' point draws a zero-length line.
    ''' </summary>
    Private Shared Sub AddProjectedSilhouette(scene As SupportPreviewScene, bodies As IEnumerable(Of Dictionary(Of String, ProjectionPoint)), view As ProjectionPoint.projectView, kind As SupportPreviewElementKind, projector As SupportPreviewProjector, owner As Integer)
        Dim projectedPoints As New List(Of SupportPreviewPoint)()
        For Each body In bodies
            For Each point In body.Values
                If point Is Nothing Then
                    Continue For
                End If
                If projector Is Nothing Then
                    projectedPoints.Add(Project(point.projectPoint, view))
                Else
                    projectedPoints.Add(projector.Project(point.originPoint))
                End If
            Next
        Next

        Dim hull = ConvexHull(projectedPoints)
        For i = 0 To hull.Count - 1
            Dim first = hull(i)
            Dim second = hull(CInt((i + 1) Mod hull.Count))
            scene.AddLine(first.X, first.Y, second.X, second.Y, kind, owner)
        Next
    End Sub

    ''' <summary>
    ''' Draws each body as a closed polygon in dictionary order. Then joins points that share a key
    ''' between the first two bodies, like the connecting edges between two rings. Bodies after the
    ''' second get no connectors.
    ''' </summary>
    Private Shared Sub AddProjectedProfile(scene As SupportPreviewScene, bodies As IList(Of Dictionary(Of String, ProjectionPoint)), view As ProjectionPoint.projectView, kind As SupportPreviewElementKind, projector As SupportPreviewProjector, owner As Integer)
        If bodies Is Nothing Then
            Return
        End If
        For Each body In bodies
            Dim points = body.Values.Where(Function(value) value IsNot Nothing).ToList()
            ' A body with fewer than two non-null points is skipped rather than drawn as a
            ' degenerate loop.
            If points.Count < 2 Then
                Continue For
            End If
            For i = 0 To points.Count - 1
                Dim first = points(i)
                Dim second = points(CInt((i + 1) Mod points.Count))
                AddProjectedLine(scene,
                                 If(projector Is Nothing, first.projectPoint, first.originPoint),
                                 If(projector Is Nothing, second.projectPoint, second.originPoint),
                                 view, kind, projector, owner)
            Next
        Next
        ' Connectors need two bodies; with one there is nothing to pair.
        If bodies.Count < 2 Then
            Return
        End If
        For Each pair In bodies(0)
            Dim second As ProjectionPoint = Nothing
            If pair.Value IsNot Nothing AndAlso
               bodies(1).TryGetValue(pair.Key, second) AndAlso
               second IsNot Nothing Then
                AddProjectedLine(scene,
                                 If(projector Is Nothing, pair.Value.projectPoint, pair.Value.originPoint),
                                 If(projector Is Nothing, second.projectPoint, second.originPoint),
                                 view, kind, projector, owner)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Draws a round rack as a rectangle as wide as its diameter, spanning the projected top and
    ''' bottom centres. Returns False when the diameter is not positive, the bridge-point data is
    ''' missing, or top and bottom lie within 1e-7 of each other. The caller then falls back to the
    ''' body outline.
    ''' </summary>
    Private Shared Function AddRoundRack(scene As SupportPreviewScene, definition As RackPillar, view As ProjectionPoint.projectView, projector As SupportPreviewProjector, owner As Integer) As Boolean
        If definition.Diameter <= 0 OrElse definition._elementBridgePoint Is Nothing Then
            Return False
        End If
        Dim top = definition._elementBridgePoint.CenterTopPoint
        Dim bottom = definition._elementBridgePoint.CenterBottomPoint
        If (top - bottom).Length <= 0.0000001 Then
            Return False
        End If
        Dim projectedTop = If(projector Is Nothing, Project(top, view), projector.Project(top))
        Dim projectedBottom = If(projector Is Nothing, Project(bottom, view), projector.Project(bottom))
        Dim radius = definition.Diameter / 2
        scene.AddLine(projectedTop.X - radius, projectedTop.Y, projectedTop.X + radius, projectedTop.Y, SupportPreviewElementKind.Rack, owner)
        scene.AddLine(projectedTop.X + radius, projectedTop.Y, projectedBottom.X + radius, projectedBottom.Y, SupportPreviewElementKind.Rack, owner)
        scene.AddLine(projectedBottom.X + radius, projectedBottom.Y, projectedBottom.X - radius, projectedBottom.Y, SupportPreviewElementKind.Rack, owner)
        scene.AddLine(projectedBottom.X - radius, projectedBottom.Y, projectedTop.X - radius, projectedTop.Y, SupportPreviewElementKind.Rack, owner)
        Return True
    End Function

    ''' <summary>
    ''' Builds an upper ring from the points and a lower ring shifted by (-dx, -dy, +dz). Draws both
    ''' rings closed plus one vertical edge per point. Needs at least three points. A null point
    ''' aborts before anything is drawn, because drawing starts only after both rings are complete.
    ''' </summary>
    Private Shared Sub AddPointModel(scene As SupportPreviewScene, points As Dictionary(Of Integer, PointStructure), view As ProjectionPoint.projectView, kind As SupportPreviewElementKind, projector As SupportPreviewProjector, owner As Integer)
        If points Is Nothing OrElse points.Count < 3 Then
            Return
        End If
        Dim upper = New List(Of Topomatic.Cad.Foundation.Vector3D)()
        Dim lower = New List(Of Topomatic.Cad.Foundation.Vector3D)()
        ' Ordering by key makes the ring follow the point numbering, not insertion order.
        For Each point In points.OrderBy(Function(pair) pair.Key).Select(Function(pair) pair.Value)
            If point Is Nothing Then
                Return
            End If
            upper.Add(New Topomatic.Cad.Foundation.Vector3D(point.X, point.Y, point.Z))
            lower.Add(New Topomatic.Cad.Foundation.Vector3D(point.X - point.dx, point.Y - point.dy, point.Z + point.dz))
        Next
        For i = 0 To upper.Count - 1
            Dim [next] As Integer = (i + 1) Mod upper.Count
            AddProjectedLine(scene, upper(i), upper([next]), view, kind, projector, owner)
            AddProjectedLine(scene, lower(i), lower([next]), view, kind, projector, owner)
            AddProjectedLine(scene, upper(i), lower(i), view, kind, projector, owner)
        Next
    End Sub

    ''' <summary>
    ''' Builds upper and lower bodies from the points, the same way as AddPointModel, and lets
    ''' Pillar.selectPointForDraw choose one for the view. A chosen ring with at least three points
    ''' is drawn closed. Otherwise the convex hull of every projected upper and lower point is
    ''' drawn. A null point aborts the whole section.
    ''' </summary>
    Private Shared Sub AddPointModelSection(scene As SupportPreviewScene, points As Dictionary(Of Integer, PointStructure), view As ProjectionPoint.projectView, kind As SupportPreviewElementKind, projector As SupportPreviewProjector, owner As Integer)
        If points Is Nothing OrElse points.Count < 3 Then
            Return
        End If
        Dim upperBody As New Dictionary(Of String, ProjectionPoint)()
        Dim lowerBody As New Dictionary(Of String, ProjectionPoint)()
        Dim projectedPoints As New List(Of SupportPreviewPoint)()
        For Each entry In points.OrderBy(Function(item) item.Key)
            Dim point = entry.Value
            If point Is Nothing Then
                Return
            End If
            ' A blank Code falls back to "p" plus the dictionary key, e.g. key 4 becomes "p4".
            ' Repeated codes overwrite each other in the bodies, but every point still reaches the
            ' hull list.
            Dim key As String = If(String.IsNullOrWhiteSpace(point.Code), "p" & entry.Key.ToString(), point.Code)
            Dim upper = New Topomatic.Cad.Foundation.Vector3D(point.X, point.Y, point.Z)
            Dim lower = New Topomatic.Cad.Foundation.Vector3D(point.X - point.dx, point.Y - point.dy, point.Z + point.dz)
            ' originPoint and projectPoint are set to the same vector, so the ring drawn below
            ' works both with and without a projector.
            upperBody(key) = New ProjectionPoint() With {.originPoint = upper, .projectPoint = upper}
            lowerBody(key) = New ProjectionPoint() With {.originPoint = lower, .projectPoint = lower}
            projectedPoints.Add(If(projector Is Nothing, Project(upper, view), projector.Project(upper)))
            projectedPoints.Add(If(projector Is Nothing, Project(lower, view), projector.Project(lower)))
        Next
        Dim selectedRing = Pillar.selectPointForDraw(New List(Of Dictionary(Of String, ProjectionPoint)) From {upperBody, lowerBody}, view)
        If selectedRing IsNot Nothing AndAlso selectedRing.Count >= 3 Then
            Dim ring = selectedRing.Values.Where(Function(item) item IsNot Nothing).ToList()
            For i = 0 To ring.Count - 1
                AddProjectedLine(scene, ring(i).originPoint, ring(CInt((i + 1) Mod ring.Count)).originPoint, view, kind, projector, owner)
            Next
            Return
        End If
        Dim hull = ConvexHull(projectedPoints)
        For i = 0 To hull.Count - 1
            Dim first = hull(i)
            Dim second = hull(CInt((i + 1) Mod hull.Count))
            scene.AddLine(first.X, first.Y, second.X, second.Y, kind, owner)
        Next
    End Sub

    ''' <summary>
    ''' Monotone-chain convex hull. Non-finite points are dropped and the rest sorted by X, then Y.
    ''' A point within the tolerance of the previously kept one, in sorted order, is merged into it.
    ''' Collinear points are removed because turns of zero or less are popped. Example: the square
    ''' (0,0), (1,0), (1,1), (0,1) plus (0.5,0.5) gives (0,0), (1,0), (1,1), (0,1) counterclockwise.
    ''' </summary>
    Private Shared Function ConvexHull(points As IEnumerable(Of SupportPreviewPoint)) As List(Of SupportPreviewPoint)
        Dim unique = points.Where(Function(point) IsFinite(point.X) AndAlso IsFinite(point.Y)).OrderBy(Function(point) point.X).ThenBy(Function(point) point.Y).ToList()
        Dim filtered As New List(Of SupportPreviewPoint)()
        For Each point In unique
            If filtered.Count = 0 OrElse Math.Abs(point.X - filtered(filtered.Count - 1).X) > CustomRackProjectionTolerance OrElse Math.Abs(point.Y - filtered(filtered.Count - 1).Y) > CustomRackProjectionTolerance Then
                filtered.Add(point)
            End If
        Next
        ' Zero, one or two points are returned as they are; the chains below need three.
        If filtered.Count <= 2 Then
            Return filtered
        End If

        Dim lower As New List(Of SupportPreviewPoint)()
        For Each point In filtered
            While lower.Count >= 2 AndAlso Cross(lower(lower.Count - 2), lower(lower.Count - 1), point) <= 0
                lower.RemoveAt(lower.Count - 1)
            End While
            lower.Add(point)
        Next

        Dim upper As New List(Of SupportPreviewPoint)()
        For i = filtered.Count - 1 To 0 Step -1
            Dim point = filtered(i)
            While upper.Count >= 2 AndAlso Cross(upper(upper.Count - 2), upper(upper.Count - 1), point) <= 0
                upper.RemoveAt(upper.Count - 1)
            End While
            upper.Add(point)
        Next

        ' The last point of each chain is the first point of the other, so it is removed before
        ' the two are joined.
        lower.RemoveAt(lower.Count - 1)
        upper.RemoveAt(upper.Count - 1)
        lower.AddRange(upper)
        Return lower
    End Function

    ''' <summary>
    ''' Positive for a counterclockwise turn from first through second to third, negative for
    ''' clockwise, zero when collinear.
    ''' </summary>
    Private Shared Function Cross(first As SupportPreviewPoint, second As SupportPreviewPoint, third As SupportPreviewPoint) As Double
        Return (second.X - first.X) * (third.Y - first.Y) - (second.Y - first.Y) * (third.X - first.X)
    End Function

    ''' <summary>
    ''' Excludes NaN and both infinities; every geometric guard in this class relies on it.
    ''' </summary>
    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    ''' <summary>
    ''' Example: (5, 7, 12) becomes (5, 12) in the Front view and (7, 12) in the Left view.
    ''' </summary>
    Private Shared Function Project(point As Topomatic.Cad.Foundation.Vector3D, view As ProjectionPoint.projectView) As SupportPreviewPoint
        If view = ProjectionPoint.projectView.Front OrElse view = ProjectionPoint.projectView.Back Then
            Return New SupportPreviewPoint(point.X, point.Z)
        End If
        Return New SupportPreviewPoint(point.Y, point.Z)
    End Function

    ''' <summary>
    ''' The private constructor keeps the class from being instantiated; it is used only through its
    ''' shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Selects which offset and elevation pair of a deck section element is read. Any value other
    ''' than Inner or BreakPoint is read as Outer.
    ''' </summary>
    Private Enum DeckVertexKind As Integer
        Inner = 0
        BreakPoint = 1
        Outer = 2
    End Enum
End Class
