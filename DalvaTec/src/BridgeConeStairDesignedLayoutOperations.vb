' Edits an explicit stair layout, which is a chain of flight and landing segments joined by
' interior nodes, and returns a changed copy of the design rather than altering the one passed in.
' Every layout edit deep-copies the design with CloneStair and changes only that copy. Most edits
' find their target segment or node by ordinal id. The copy is then recompiled through
' ValidateCandidate or ValidateTopologyCandidate, so an invalid result throws instead of being
' returned. Interior node j lies between segments j and j+1 and matches compiled node j+1, while
' compiled nodes 0 and last correspond to the start and end elevations stored on the layout. Runs
' of adjacent landings are kept level as one chain, and a chain touching either end is pinned to
' that end's elevation.
Imports System.IO
Imports Newtonsoft.Json

''' <summary>
''' Pure geometry, topology, and membership transitions for explicit stair layouts.
''' </summary>
Friend NotInheritable Class BridgeConeStairDesignedLayoutOperations
    ''' <summary>
    ''' Absorbs floating-point error in NearestFeasibleStepCount's ceiling and floor, so a quotient
    ''' such as 1.8 / 0.18 that comes out a hair above 10 still yields 10 and not 11.
    ''' </summary>
    Private Const Tolerance As Double = 0.00000001R

    ''' <summary>
    ''' The class has only shared members, so no instance is ever created.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Materializes the current generated profile as the first explicit layout.
    ''' </summary>
    Friend Shared Function CreateEditable(
        source As BridgeConeStairDesignParameters,
        resolved As BridgeConeStairResolvedProfile) As BridgeConeStairDesignParameters

        ' Compile validates the source and compiles the generated profile. It runs before the
        ' early return, so a broken source throws even when a layout already exists. Only the
        ' first compiled segment's step count is read, and the new layout is a single flight with
        ' no interior nodes and with unset end elevations.
        Dim compiled = Compile(source, resolved)
        Dim candidate = CloneStair(source)
        ' If the copy already holds a layout, it is returned as is and is not revalidated, so
        ' repeated calls do not rebuild an existing layout.
        If candidate.DesignedProfile.Layout IsNot Nothing Then
            Return candidate
        End If

        Dim layout As New BridgeConeStairDesignedLayoutParameters()
        layout.Segments.Add(New BridgeConeStairDesignedLayoutSegmentParameters() With {
            .Id = NewId(),
            .Kind = BridgeConeStairDesignedSegmentKind.Flight,
            .Mark = String.Empty,
            .StepCount = compiled.Segments(0).StepCount,
            .Thickness = BridgeConeStairConstructionConverter.DefaultDesignedFlightThickness(candidate)})
        candidate.DesignedProfile.Layout = layout
        ' Flight overrides are cleared on the copy, so values from the previous generated profile
        ' do not carry over into the explicit segments.
        candidate.FlightOverrides = New List(Of BridgeConeStairFlightOverrideParameters)()
        ' Recompiles the finished copy against the same resolved profile. A layout that fails to
        ' compile surfaces as an exception here rather than reaching the caller.
        Return ValidateCandidate(candidate, resolved)
    End Function

    ''' <summary>
    ''' Materializes a caller-provided projected profile into the first explicit layout.
    ''' </summary>
    Friend Shared Function CreateEditable(
        source As BridgeConeStairDesignParameters,
        resolved As BridgeConeStairResolvedProfile,
        compiled As BridgeConeStairCompiledProfile) As BridgeConeStairDesignParameters

        If source Is Nothing Then Throw New ArgumentNullException(NameOf(source))
        If resolved Is Nothing Then Throw New ArgumentNullException(NameOf(resolved))
        If compiled Is Nothing Then Throw New ArgumentNullException(NameOf(compiled))
        ' The loops below rely on the chain shape: at least two nodes and exactly one segment
        ' between each pair of neighbouring nodes. For 4 nodes that means 3 segments.
        If compiled.Nodes Is Nothing OrElse compiled.Nodes.Count < 2 OrElse
           compiled.Segments Is Nothing OrElse compiled.Segments.Count <> compiled.Nodes.Count - 1 Then

            Throw New InvalidDataException("Расчётный профиль лестницы повреждён.")
        End If

        Dim candidate = CloneStair(source)
        If candidate.DesignedProfile.Layout IsNot Nothing Then
            Return candidate
        End If

        ' The first and last compiled nodes supply only the end elevations. Their stations are not
        ' stored on the layout, which keeps only interior stations.
        Dim layout As New BridgeConeStairDesignedLayoutParameters() With {
            .StartWalkingElevation = compiled.Nodes(0).WalkingElevation,
            .EndWalkingElevation = compiled.Nodes(compiled.Nodes.Count - 1).WalkingElevation}
        ' Interior nodes are the compiled nodes other than the first and last. For 4 compiled
        ' nodes, indices 1 and 2 become InteriorNodes 0 and 1, each with a fresh id.
        For index = 1 To compiled.Nodes.Count - 2
            Dim node = compiled.Nodes(index)
            layout.InteriorNodes.Add(New BridgeConeStairDesignedLayoutNodeParameters() With {
                .Id = NewId(),
                .Station = node.Station,
                .WalkingElevation = node.WalkingElevation})
        Next

        ' Segments are copied in compiled order with new ids, so segment k still spans
        ' InteriorNodes k-1 and k. Material pieces also get new ids, and a Nothing piece list
        ' stays Nothing.
        For Each segment In compiled.Segments
            layout.Segments.Add(New BridgeConeStairDesignedLayoutSegmentParameters() With {
                .Id = NewId(),
                .Kind = segment.Kind,
                .Mark = segment.Mark,
                .StepCount = segment.StepCount,
                .Thickness = segment.Thickness,
                .MaterialPieces = MaterializeCompiledPieces(segment.MaterialPieces)})
        Next

        candidate.DesignedProfile.Layout = layout
        candidate.FlightOverrides = New List(Of BridgeConeStairFlightOverrideParameters)()
        Return ValidateCandidate(candidate, resolved)
    End Function

    ''' <summary>
    ''' Moves only the profile endpoint band; the horizontal anchor remains a native terrain constraint.
    ''' </summary>
    Friend Shared Function UpdateEndpointElevations(
        source As BridgeConeStairDesignParameters,
        resolved As BridgeConeStairResolvedProfile,
        startWalkingElevation As Double,
        endWalkingElevation As Double) As BridgeConeStairDesignParameters

        ' Both ends are checked before anything is cloned, so NaN or infinity never reaches the
        ' layout.
        RequireFinite(startWalkingElevation, "Верхняя отметка редактируемого профиля")
        RequireFinite(endWalkingElevation, "Нижняя отметка редактируемого профиля")

        Dim candidate = CloneStair(source)
        Dim layout = RequireLayout(candidate)
        ' Rejects a layout whose lists or entries are missing, because the landing walks below
        ' index into both lists without further checks.
        If layout.Segments Is Nothing OrElse layout.InteriorNodes Is Nothing OrElse
           layout.Segments.Any(Function(item) item Is Nothing) OrElse
           layout.InteriorNodes.Any(Function(item) item Is Nothing) Then

            Throw New InvalidDataException("Редактируемый профиль лестницы повреждён.")
        End If

        ' A profile made only of landings is flat, so its two ends must be exactly equal. No
        ' tolerance is applied.
        Dim uniformLandingFrame = layout.Segments.Count > 0 AndAlso
                                  layout.Segments.All(Function(item) item IsNot Nothing AndAlso item.Kind = BridgeConeStairDesignedSegmentKind.Landing)
        If uniformLandingFrame AndAlso startWalkingElevation <> endWalkingElevation Then _
            Throw New InvalidDataException("Конечные отметки профиля из одних площадок должны точно совпадать.")

        layout.StartWalkingElevation = startWalkingElevation
        layout.EndWalkingElevation = endWalkingElevation

        ' With all landings, every interior node takes the common elevation and the whole profile
        ' stays level.
        If uniformLandingFrame Then
            For Each node In layout.InteriorNodes
                node.WalkingElevation = startWalkingElevation
            Next
        Else
            ' Walks over the leading landings. The loop ends at the index of the last leading
            ' landing, or at -1 when segment 0 is a flight. For Landing, Landing, Flight it stops
            ' at 1, and InteriorNodes 0 and 1, which bound those two landings, move to the start
            ' elevation.
            Dim firstInterior = -1
            While firstInterior + 1 < layout.Segments.Count AndAlso
                  layout.Segments(firstInterior + 1).Kind = BridgeConeStairDesignedSegmentKind.Landing

                firstInterior += 1
            End While

            For index = 1 To Math.Min(firstInterior + 1, layout.InteriorNodes.Count)
                layout.InteriorNodes(index - 1).WalkingElevation = startWalkingElevation
            Next
            ' Walks back over the trailing landings to the index of the first one, or stays at
            ' Count when the last segment is a flight. For Flight, Landing, Landing it stops at 1,
            ' so InteriorNodes 0 and 1 take the end elevation. With a trailing flight the range is
            ' empty.
            Dim lowerInterior = layout.Segments.Count
            While lowerInterior - 1 >= 0 AndAlso
                  layout.Segments(lowerInterior - 1).Kind = BridgeConeStairDesignedSegmentKind.Landing

                lowerInterior -= 1
            End While
            Dim firstLower = Math.Max(1, lowerInterior)
            For index = firstLower To layout.InteriorNodes.Count
                layout.InteriorNodes(index - 1).WalkingElevation = endWalkingElevation
            Next
        End If

        ' Validation uses a copy of the resolved profile that carries the new end elevations, so
        ' the layout is checked against the moved ends rather than the stored ones.
        Return ValidateCandidate(candidate, WithEndpointElevations(resolved, startWalkingElevation, endWalkingElevation))
    End Function

    ''' <summary>
    ''' Moves one profile endpoint while keeping the other endpoint and its crest path fixed.
    ''' </summary>
    Friend Shared Function MoveEndpointElevation(
        source As BridgeConeStairDesignParameters,
        resolved As BridgeConeStairResolvedProfile,
        moveUpperEndpoint As Boolean,
        walkingElevation As Double) As BridgeConeStairDesignParameters

        ' Works like UpdateEndpointElevations but changes one end. The other end keeps the
        ' elevation read from the resolved profile, and its leading or trailing landings stay
        ' untouched.
        RequireFinite(walkingElevation, "Отметка конца редактируемого профиля")

        Dim candidate = CloneStair(source)
        Dim layout = RequireLayout(candidate)
        If layout.Segments Is Nothing OrElse layout.InteriorNodes Is Nothing OrElse
           layout.Segments.Any(Function(item) item Is Nothing) OrElse
           layout.InteriorNodes.Any(Function(item) item Is Nothing) Then

            Throw New InvalidDataException("Редактируемый профиль лестницы повреждён.")
        End If

        Dim uniformLandingFrame = layout.Segments.Count > 0 AndAlso
                                  layout.Segments.All(Function(item) item.Kind = BridgeConeStairDesignedSegmentKind.Landing)

        ' The unmoved end defaults to the resolved elevation, so the validation profile keeps it
        ' unchanged. Only the stored elevation of the moved end is rewritten.
        Dim startElevation = resolved.UpperWalkingElevation
        Dim endElevation = resolved.EndWalkingElevation
        ' A profile made only of landings cannot tilt, so moving either end moves both ends and
        ' every interior node to the same elevation.
        If uniformLandingFrame Then
            startElevation = walkingElevation
            endElevation = walkingElevation
            layout.StartWalkingElevation = walkingElevation
            layout.EndWalkingElevation = walkingElevation
            For Each node In layout.InteriorNodes
                node.WalkingElevation = walkingElevation
            Next

        ElseIf moveUpperEndpoint Then
            startElevation = walkingElevation
            layout.StartWalkingElevation = walkingElevation
            ' Finds the leading landing run as in UpdateEndpointElevations. Those landings stay
            ' level with the moved upper end, while flights beyond them absorb the change in
            ' height.
            Dim lastAdjacentInterior = -1
            While lastAdjacentInterior + 1 < layout.Segments.Count AndAlso
                  layout.Segments(lastAdjacentInterior + 1).Kind = BridgeConeStairDesignedSegmentKind.Landing

                lastAdjacentInterior += 1
            End While

            For index = 1 To Math.Min(lastAdjacentInterior + 1, layout.InteriorNodes.Count)
                layout.InteriorNodes(index - 1).WalkingElevation = walkingElevation
            Next
        Else
            endElevation = walkingElevation
            layout.EndWalkingElevation = walkingElevation
            ' Finds the trailing landing run. The Math.Max floor below keeps the index at 1 or
            ' more, so no stored node before the first interior one is addressed.
            Dim firstAdjacentLower = layout.Segments.Count
            While firstAdjacentLower - 1 >= 0 AndAlso
                  layout.Segments(firstAdjacentLower - 1).Kind = BridgeConeStairDesignedSegmentKind.Landing

                firstAdjacentLower -= 1
            End While

            For index = Math.Max(1, firstAdjacentLower) To layout.InteriorNodes.Count
                layout.InteriorNodes(index - 1).WalkingElevation = walkingElevation
            Next
        End If

        Return ValidateCandidate(candidate, WithEndpointElevations(resolved, startElevation, endElevation))
    End Function

    ''' <summary>
    ''' Replaces a landing's material pieces with one piece that starts at offset 0 and covers the
    ''' landing's full compiled length, carrying the landing's mark or an empty mark. Compiled
    ''' segment positions are read at the layout position found by id, so the two lists must stay in
    ''' step.
    ''' </summary>
    Friend Shared Function CreateDefaultLandingMaterialPieces(
        source As BridgeConeStairDesignParameters,
        resolved As BridgeConeStairResolvedProfile,
        landingId As String) As BridgeConeStairDesignParameters

        Dim compiled = Compile(source, resolved)
        Dim candidate = CloneStair(source)
        Dim layout = RequireLayout(candidate)
        Dim position = FindSegment(layout, landingId, BridgeConeStairDesignedSegmentKind.Landing)
        Dim segment = layout.Segments(position)
        segment.MaterialPieces = New List(Of BridgeConeStairDesignedLandingMaterialPieceParameters)() From {
            New BridgeConeStairDesignedLandingMaterialPieceParameters() With {
                .Id = NewId(),
                .StartOffset = 0.0R,
                .Length = compiled.Segments(position).Length,
                .Mark = If(segment.Mark, String.Empty)}}
        Return ValidateCandidate(candidate, resolved)
    End Function

    ''' <summary>
    ''' Compile is called only to reject a broken source before editing, and its result is
    ''' discarded. The supplied pieces are cloned so the stored layout does not share the caller's
    ''' list, and Nothing clears the pieces.
    ''' </summary>
    Friend Shared Function SetLandingMaterialPieces(
        source As BridgeConeStairDesignParameters,
        resolved As BridgeConeStairResolvedProfile,
        landingId As String,
        pieces As List(Of BridgeConeStairDesignedLandingMaterialPieceParameters)) As BridgeConeStairDesignParameters

        Compile(source, resolved)
        Dim candidate = CloneStair(source)
        Dim layout = RequireLayout(candidate)
        Dim position = FindSegment(layout, landingId, BridgeConeStairDesignedSegmentKind.Landing)
        layout.Segments(position).MaterialPieces = CloneMaterialPieces(pieces)
        Return ValidateCandidate(candidate, resolved)
    End Function

    ''' <summary>
    ''' Moves one interior node. If the node touches a landing, the new elevation is applied to that
    ''' landing's whole chain so the landings stay level. A chain that reaches either end must keep
    ''' that end's fixed elevation. The station is changed only on this node.
    ''' </summary>
    Friend Shared Function MoveNode(
        source As BridgeConeStairDesignParameters,
        resolved As BridgeConeStairResolvedProfile,
        nodeId As String,
        station As Double,
        walkingElevation As Double) As BridgeConeStairDesignParameters

        Compile(source, resolved)
        RequireFinite(station, "Положение узла")
        RequireFinite(walkingElevation, "Отметка узла")
        Dim candidate = CloneStair(source)
        Dim layout = RequireLayout(candidate)
        Dim nodePosition = FindNode(layout, nodeId)
        ' Node j lies between segments j and j+1. Passing j+1 lets TryGetLandingChain look at
        ' segment j before the node and segment j+1 after it. For example, node 2 is checked
        ' against segments 2 and 3.
        Dim segmentPosition = nodePosition + 1
        Dim firstLanding As Integer
        Dim lastLanding As Integer
        If TryGetLandingChain(layout, segmentPosition, firstLanding, lastLanding) Then
            RequireFixedLandingElevation(resolved, layout, firstLanding, lastLanding, walkingElevation)
            SetLandingChainElevation(layout, firstLanding, lastLanding, walkingElevation)
        Else
            layout.InteriorNodes(nodePosition).WalkingElevation = walkingElevation
        End If
        layout.InteriorNodes(nodePosition).Station = station
        Return ValidateCandidate(candidate, resolved)
    End Function

    ''' <summary>
    ''' Shifts the whole landing chain that contains the given landing. A chain that touches either
    ''' end is fixed, and there only zero deltas pass, which leaves the layout unchanged apart from
    ''' revalidation.
    ''' </summary>
    Friend Shared Function MoveLandingChain(
        source As BridgeConeStairDesignParameters,
        resolved As BridgeConeStairResolvedProfile,
        landingId As String,
        deltaStation As Double,
        deltaElevation As Double) As BridgeConeStairDesignParameters

        Dim compiled = Compile(source, resolved)
        RequireFinite(deltaStation, "Смещение площадки")
        RequireFinite(deltaElevation, "Смещение отметки площадки")
        Dim candidate = CloneStair(source)
        Dim layout = RequireLayout(candidate)
        Dim firstLanding = FindSegment(layout, landingId, BridgeConeStairDesignedSegmentKind.Landing)
        Dim lastLanding = firstLanding
        ExpandLandingChain(layout, firstLanding, lastLanding)
        If firstLanding = 0 OrElse lastLanding = layout.Segments.Count - 1 Then
            If deltaStation <> 0.0R OrElse deltaElevation <> 0.0R Then _
                Throw New InvalidDataException("Цепочка площадок с фиксированным концом не может быть смещена.")
        End If

        ' The new elevation comes from the compiled elevation at the chain's first node plus the
        ' delta. Every node of the chain is set to that one value, which levels any residual tilt.
        Dim elevation = compiled.Nodes(firstLanding).WalkingElevation + deltaElevation
        ' Compiled nodes firstLanding to lastLanding+1 bound the chain. Indices 0 and
        ' Segments.Count are the profile ends, which are skipped here. A chain over segments 2 and
        ' 3 updates compiled nodes 2, 3 and 4, which are InteriorNodes 1, 2 and 3.
        For node = firstLanding To lastLanding + 1
            If node <= 0 OrElse node >= layout.Segments.Count Then Continue For
            With layout.InteriorNodes(node - 1)
                .Station += deltaStation
                .WalkingElevation = elevation
            End With
        Next
        Return ValidateCandidate(candidate, resolved)
    End Function

    ''' <summary>
    ''' Splits a flight at a whole step. Integer division gives the first half the smaller share, so
    ''' 5 steps become 2 and 3. The split point follows the compiled tread and rise, so both halves
    ''' keep the original step geometry.
    ''' </summary>
    Friend Shared Function SplitFlight(
        source As BridgeConeStairDesignParameters,
        resolved As BridgeConeStairResolvedProfile,
        flightId As String) As BridgeConeStairDesignParameters

        Dim compiled = Compile(source, resolved)
        Dim candidate = CloneStair(source)
        Dim layout = RequireLayout(candidate)
        Dim position = FindSegment(layout, flightId, BridgeConeStairDesignedSegmentKind.Flight)
        Dim segment = compiled.Segments(position)
        If segment.StepCount < 2 Then _
            Throw New InvalidDataException("Марш должен содержать не менее двух ступеней для разделения.")

        Dim firstStepCount = segment.StepCount \ 2
        Dim secondStepCount = segment.StepCount - firstStepCount
        Dim startNode = compiled.Nodes(segment.StartNodeIndex)
        ' Stations grow and elevations fall along the profile. With start station 10, tread 0.3,
        ' rise 0.15 and 2 first steps, the node lands at station 10.6 and 0.3 below the start.
        Dim splitStation = startNode.Station + segment.TreadDepth * firstStepCount
        Dim splitElevation = startNode.WalkingElevation - segment.Rise * firstStepCount
        ' The new node goes in at index position, between the shortened flight and the new one,
        ' and the flight's old end node moves to position+1. The new flight takes only the mark
        ' and thickness.
        layout.InteriorNodes.Insert(
            position,
            New BridgeConeStairDesignedLayoutNodeParameters() With {
                .Id = NewId(),
                .Station = splitStation,
                .WalkingElevation = splitElevation})

        Dim storedSegment = layout.Segments(position)
        storedSegment.StepCount = firstStepCount
        layout.Segments.Insert(
            position + 1,
            New BridgeConeStairDesignedLayoutSegmentParameters() With {
                .Id = NewId(),
                .Kind = BridgeConeStairDesignedSegmentKind.Flight,
                .Mark = storedSegment.Mark,
                .StepCount = secondStepCount,
                .Thickness = storedSegment.Thickness})
        ' Passes the source, the candidate, both compiled profiles and the split flight's id to
        ' RemapTopology.
        Return ValidateTopologyCandidate(source, candidate, resolved, compiled, {flightId})
    End Function

    ''' <summary>
    ''' Splits a flight at a caller-chosen interior point. Each half's step count starts from a
    ''' share of the original steps in proportion to height and is then fitted into the feasible
    ''' range for that half's own length and height.
    ''' </summary>
    Friend Shared Function InsertNodeAt(
        source As BridgeConeStairDesignParameters,
        resolved As BridgeConeStairResolvedProfile,
        flightId As String,
        station As Double,
        walkingElevation As Double) As BridgeConeStairDesignParameters

        Dim compiled = Compile(source, resolved)
        RequireFinite(station, "Положение узла")
        RequireFinite(walkingElevation, "Отметка узла")
        Dim candidate = CloneStair(source)
        Dim layout = RequireLayout(candidate)
        Dim position = FindSegment(layout, flightId, BridgeConeStairDesignedSegmentKind.Flight)
        Dim segment = compiled.Segments(position)
        Dim startNode = compiled.Nodes(segment.StartNodeIndex)
        Dim endNode = compiled.Nodes(segment.EndNodeIndex)
        ' The station must lie strictly between the flight's end stations, so neither half has
        ' zero length. A height of zero or less on either side fails later in PreferredStepCount.
        If station <= startNode.Station OrElse station >= endNode.Station Then _
            Throw New InvalidDataException("Новый узел должен находиться строго внутри марша.")

        Dim firstLength = station - startNode.Station
        Dim secondLength = endNode.Station - station
        Dim firstHeight = startNode.WalkingElevation - walkingElevation
        Dim secondHeight = walkingElevation - endNode.WalkingElevation
        ' Example: a flight of 10 steps dropping 1.5, with the node 0.6 below its start, prefers 4
        ' steps before the node and 6 after. Each count is then clamped by the riser and tread
        ' limits, with at least 1 step.
        Dim firstStepCount = NearestFeasibleStepCount(
            source,
            firstLength,
            firstHeight,
            PreferredStepCount(segment, firstHeight),
            1)
        Dim secondStepCount = NearestFeasibleStepCount(
            source,
            secondLength,
            secondHeight,
            PreferredStepCount(segment, secondHeight),
            1)

        layout.InteriorNodes.Insert(
            position,
            New BridgeConeStairDesignedLayoutNodeParameters() With {
                .Id = NewId(),
                .Station = station,
                .WalkingElevation = walkingElevation})
        Dim storedSegment = layout.Segments(position)
        storedSegment.StepCount = firstStepCount
        layout.Segments.Insert(
            position + 1,
            New BridgeConeStairDesignedLayoutSegmentParameters() With {
                .Id = NewId(),
                .Kind = BridgeConeStairDesignedSegmentKind.Flight,
                .Mark = storedSegment.Mark,
                .StepCount = secondStepCount,
                .Thickness = storedSegment.Thickness})
        Return ValidateTopologyCandidate(source, candidate, resolved, compiled, {flightId})
    End Function

    ''' <summary>
    ''' Inserts a landing at an existing node by taking the landing's length from the flight on the
    ''' chosen side. That flight keeps its height, becomes shorter by the landing length, and has
    ''' its step count refitted. The landing stays level at the node's elevation.
    ''' </summary>
    Friend Shared Function InsertLandingAtNode(
        source As BridgeConeStairDesignParameters,
        resolved As BridgeConeStairResolvedProfile,
        nodeId As String,
        side As BridgeConeStairLandingInsertionSide,
        length As Double,
        thickness As Double) As BridgeConeStairDesignParameters

        Dim compiled = Compile(source, resolved)
        RequireFinitePositive(length, "Длина площадки")
        RequireFinitePositive(thickness, "Толщина площадки")
        If length < source.MinimumLandingLength Then _
            Throw New InvalidDataException("Длина площадки меньше заданного минимума.")

        Dim candidate = CloneStair(source)
        Dim layout = RequireLayout(candidate)
        Dim nodePosition = FindNode(layout, nodeId)
        Dim landingPosition = nodePosition + 1
        Dim flightPosition As Integer
        Dim landingStation As Double
        Dim nodeInsertIndex As Integer
        ' With Before, the landing ends at the node and the new node goes in at length ahead of
        ' it, where the shortened flight now ends. With After, the landing starts at the node and
        ' the new node goes in at length beyond it, where the flight now starts.
        Select Case side
            Case BridgeConeStairLandingInsertionSide.Before
                flightPosition = landingPosition - 1
                landingStation = layout.InteriorNodes(nodePosition).Station - length
                nodeInsertIndex = nodePosition

            Case BridgeConeStairLandingInsertionSide.After
                flightPosition = landingPosition
                landingStation = layout.InteriorNodes(nodePosition).Station + length
                nodeInsertIndex = nodePosition + 1

            Case Else
                Throw New InvalidDataException("Сторона вставки площадки не задана.")
        End Select

        ' Only a flight can give up length. A missing neighbour segment or a neighbouring landing
        ' on that side is rejected.
        If flightPosition < 0 OrElse flightPosition >= layout.Segments.Count OrElse
           layout.Segments(flightPosition).Kind <> BridgeConeStairDesignedSegmentKind.Flight Then

            Throw New InvalidDataException("С выбранной стороны узла нет марша для укорачивания.")
        End If

        Dim compiledFlight = compiled.Segments(flightPosition)
        ' Example: a flight 3.0 long with a landing of 1.2 leaves 1.8 for the same height. The
        ' compiled step count is clamped into the range that 1.8 allows.
        Dim remainingLength = compiledFlight.Length - length
        Dim remainingStepCount = NearestFeasibleStepCount(
            source,
            remainingLength,
            compiledFlight.Height,
            compiledFlight.StepCount,
            1)
        Dim node = layout.InteriorNodes(nodePosition)
        Dim flightId = layout.Segments(flightPosition).Id
        layout.Segments(flightPosition).StepCount = remainingStepCount
        layout.InteriorNodes.Insert(
            nodeInsertIndex,
            New BridgeConeStairDesignedLayoutNodeParameters() With {
                .Id = NewId(),
                .Station = landingStation,
                .WalkingElevation = node.WalkingElevation})
        ' The landing goes in at nodePosition+1. With After, this pushes the shortened flight one
        ' place later, which matches the node inserted after the original one.
        layout.Segments.Insert(
            landingPosition,
            New BridgeConeStairDesignedLayoutSegmentParameters() With {
                .Id = NewId(),
                .Kind = BridgeConeStairDesignedSegmentKind.Landing,
                .Mark = String.Empty,
                .StepCount = 0,
                .Thickness = thickness})
        Return ValidateTopologyCandidate(source, candidate, resolved, compiled, {flightId})
    End Function

    ''' <summary>
    ''' Replaces a flight with flight, landing, flight while keeping the original total length and
    ''' height. The landing length defaults to the stair's minimum landing length, and the remaining
    ''' run is shared between the two flights at one common tread and riser.
    ''' </summary>
    Friend Shared Function InsertLanding(
        source As BridgeConeStairDesignParameters,
        resolved As BridgeConeStairResolvedProfile,
        flightId As String,
        length As Double?,
        thickness As Double) As BridgeConeStairDesignParameters

        Dim compiled = Compile(source, resolved)
        Dim candidate = CloneStair(source)
        Dim layout = RequireLayout(candidate)
        Dim position = FindSegment(layout, flightId, BridgeConeStairDesignedSegmentKind.Flight)
        Dim segment = compiled.Segments(position)
        Dim landingLength = If(length, source.MinimumLandingLength)
        RequireFinitePositive(landingLength, "Длина площадки")
        RequireFinitePositive(thickness, "Толщина площадки")
        Dim remainingLength = segment.Length - landingLength
        ' At least 2 steps are required so that each flight gets one or more. An odd total gives
        ' the extra step to the second flight.
        Dim totalStepCount = NearestFeasibleStepCount(
            source,
            remainingLength,
            segment.Height,
            segment.StepCount,
            2)
        Dim firstFlightSteps = totalStepCount \ 2
        Dim secondFlightSteps = totalStepCount - firstFlightSteps
        ' Example: length 4.0, height 2.0, landing 1.0 and 12 steps give riser 2/12 and tread
        ' 0.25. The landing runs from start + 1.5 to start + 2.5 at 1.0 below the start, and the
        ' second flight covers the remaining 1.5 and 1.0.
        Dim riserHeight = segment.Height / totalStepCount
        Dim treadDepth = remainingLength / totalStepCount
        Dim startNode = compiled.Nodes(segment.StartNodeIndex)
        Dim landingStartStation = startNode.Station + treadDepth * firstFlightSteps
        Dim landingElevation = startNode.WalkingElevation - riserHeight * firstFlightSteps
        Dim landingEndStation = landingStartStation + landingLength

        ' Two nodes bound the landing at positions position and position+1. The flight's original
        ' end node moves to position+2, matching the three segments that now occupy position to
        ' position+2.
        layout.InteriorNodes.Insert(
            position,
            New BridgeConeStairDesignedLayoutNodeParameters() With {
                .Id = NewId(),
                .Station = landingStartStation,
                .WalkingElevation = landingElevation})
        layout.InteriorNodes.Insert(
            position + 1,
            New BridgeConeStairDesignedLayoutNodeParameters() With {
                .Id = NewId(),
                .Station = landingEndStation,
                .WalkingElevation = landingElevation})

        Dim firstSegment = layout.Segments(position)
        firstSegment.StepCount = firstFlightSteps
        layout.Segments.Insert(
            position + 1,
            New BridgeConeStairDesignedLayoutSegmentParameters() With {
                .Id = NewId(),
                .Kind = BridgeConeStairDesignedSegmentKind.Landing,
                .Mark = String.Empty,
                .StepCount = 0,
                .Thickness = thickness})
        layout.Segments.Insert(
            position + 2,
            New BridgeConeStairDesignedLayoutSegmentParameters() With {
                .Id = NewId(),
                .Kind = BridgeConeStairDesignedSegmentKind.Flight,
                .Mark = firstSegment.Mark,
                .StepCount = secondFlightSteps,
                .Thickness = firstSegment.Thickness})
        Return ValidateTopologyCandidate(source, candidate, resolved, compiled, {flightId})
    End Function

    ''' <summary>
    ''' Joins two neighbouring flights by removing the interior node between them. The merged flight
    ''' spans compiled nodes firstPosition to secondPosition+1. Its step count starts from the sum
    ''' of both flights and is clamped to what the combined length and height allow.
    ''' </summary>
    Friend Shared Function MergeAdjacentFlights(
        source As BridgeConeStairDesignParameters,
        resolved As BridgeConeStairResolvedProfile,
        firstId As String,
        secondId As String,
        propertySourceId As String) As BridgeConeStairDesignParameters

        Dim compiled = Compile(source, resolved)
        Dim candidate = CloneStair(source)
        Dim layout = RequireLayout(candidate)
        Dim firstPosition = FindSegment(layout, firstId, BridgeConeStairDesignedSegmentKind.Flight)
        Dim secondPosition = FindSegment(layout, secondId, BridgeConeStairDesignedSegmentKind.Flight)
        If secondPosition <> firstPosition + 1 Then _
            Throw New InvalidDataException("Объединяемые марши должны быть соседними и заданы по порядку.")

        ' The property source must be one of the two flights. Its mark, thickness and width are
        ' copied, but the id stays firstId and the step count is recomputed after the copy.
        Dim propertySource = RequirePropertySource(layout, propertySourceId, firstPosition, secondPosition)
        Dim mergedLength = compiled.Nodes(secondPosition + 1).Station - compiled.Nodes(firstPosition).Station
        Dim mergedHeight = compiled.Nodes(firstPosition).WalkingElevation - compiled.Nodes(secondPosition + 1).WalkingElevation
        Dim mergedStepCount = compiled.Segments(firstPosition).StepCount + compiled.Segments(secondPosition).StepCount
        Dim mergedStepDepth = NearestFeasibleStepCount(source, mergedLength, mergedHeight, mergedStepCount, 1)
        Dim first = layout.Segments(firstPosition)
        CopySegmentProperties(first, propertySource)
        first.Id = firstId
        first.Kind = BridgeConeStairDesignedSegmentKind.Flight
        first.StepCount = mergedStepDepth
        ' InteriorNodes(firstPosition) is the node shared by the two flights. Segment
        ' secondPosition is removed afterwards, which leaves the surviving segment at
        ' firstPosition.
        layout.InteriorNodes.RemoveAt(firstPosition)
        layout.Segments.RemoveAt(secondPosition)
        Return ValidateTopologyCandidate(source, candidate, resolved, compiled, {firstId, secondId})
    End Function

    ''' <summary>
    ''' Joins two neighbouring landings. Their material pieces are laid end to end, and the
    ''' surviving chain is levelled at the compiled elevation where the first landing started.
    ''' </summary>
    Friend Shared Function MergeAdjacentLandings(
        source As BridgeConeStairDesignParameters,
        resolved As BridgeConeStairResolvedProfile,
        firstId As String,
        secondId As String,
        propertySourceId As String) As BridgeConeStairDesignParameters

        Dim compiled = Compile(source, resolved)
        Dim candidate = CloneStair(source)
        Dim layout = RequireLayout(candidate)
        Dim firstPosition = FindSegment(layout, firstId, BridgeConeStairDesignedSegmentKind.Landing)
        Dim secondPosition = FindSegment(layout, secondId, BridgeConeStairDesignedSegmentKind.Landing)
        If secondPosition <> firstPosition + 1 Then _
            Throw New InvalidDataException("Объединяемые площадки должны быть соседними и заданы по порядку.")

        Dim propertySource = RequirePropertySource(layout, propertySourceId, firstPosition, secondPosition)
        ' Example: a first landing 1.5 long with one piece at 0 and a second landing 2.0 long with
        ' no pieces give pieces at offset 0 and at offset 1.5, the latter generated with length
        ' 2.0. If neither landing had pieces, the result stays Nothing.
        Dim pieces = MergeLandingMaterialPieces(
            layout.Segments(firstPosition),
            compiled.Segments(firstPosition).Length,
            layout.Segments(secondPosition),
            compiled.Segments(secondPosition).Length)
        Dim first = layout.Segments(firstPosition)
        CopySegmentProperties(first, propertySource)
        first.Id = firstId
        first.Kind = BridgeConeStairDesignedSegmentKind.Landing
        first.StepCount = 0
        first.MaterialPieces = pieces
        layout.InteriorNodes.RemoveAt(firstPosition)
        layout.Segments.RemoveAt(secondPosition)
        Dim firstChainPosition = firstPosition
        Dim lastChainPosition = firstPosition
        ' After the removal, the merged landing may still border other landings. The whole chain
        ' is therefore levelled with one elevation taken from the pre-edit compiled profile.
        ExpandLandingChain(layout, firstChainPosition, lastChainPosition)
        SetLandingChainElevation(layout, firstChainPosition, lastChainPosition, compiled.Nodes(firstPosition).WalkingElevation)

        Return ValidateTopologyCandidate(source, candidate, resolved, compiled, {firstId, secondId})
    End Function

    ''' <summary>
    ''' Removes a landing by absorbing its length and height into the neighbouring flights. Only a
    ''' landing without landing neighbours is accepted, and it must border at least one flight. The
    ''' property source must be one of those flights.
    ''' </summary>
    Friend Shared Function DeleteLanding(
        source As BridgeConeStairDesignParameters,
        resolved As BridgeConeStairResolvedProfile,
        landingId As String,
        propertySourceId As String) As BridgeConeStairDesignParameters

        Dim compiled = Compile(source, resolved)
        Dim candidate = CloneStair(source)
        Dim layout = RequireLayout(candidate)
        Dim landingPosition = FindSegment(layout, landingId, BridgeConeStairDesignedSegmentKind.Landing)
        If (landingPosition > 0 AndAlso layout.Segments(landingPosition - 1).Kind = BridgeConeStairDesignedSegmentKind.Landing) OrElse
           (landingPosition + 1 < layout.Segments.Count AndAlso layout.Segments(landingPosition + 1).Kind = BridgeConeStairDesignedSegmentKind.Landing) Then _
            Throw New InvalidDataException("Соседние площадки следует сначала объединить.")

        Dim previousFlight = landingPosition - 1
        Dim nextFlight = landingPosition + 1
        Dim hasPrevious = previousFlight >= 0 AndAlso
                          layout.Segments(previousFlight).Kind = BridgeConeStairDesignedSegmentKind.Flight
        Dim hasNext = nextFlight < layout.Segments.Count AndAlso
                      layout.Segments(nextFlight).Kind = BridgeConeStairDesignedSegmentKind.Flight
        If Not hasPrevious AndAlso Not hasNext Then _
            Throw New InvalidDataException("Удаляемая площадка не примыкает к маршу.")

        Dim affectedIds As New List(Of String) From {landingId}
        If hasPrevious Then affectedIds.Add(layout.Segments(previousFlight).Id)
        If hasNext Then affectedIds.Add(layout.Segments(nextFlight).Id)
        Dim affectedPositions As New List(Of Integer)
        If hasPrevious Then affectedPositions.Add(previousFlight)
        If hasNext Then affectedPositions.Add(nextFlight)
        Dim propertySource = RequirePropertySource(layout, propertySourceId, affectedPositions.ToArray())

        ' The combined span runs from the start of the first affected segment to the end of the
        ' last one. With both neighbours it covers flight, landing and flight. Example: 8 and 6
        ' steps prefer 14 across that whole length and drop.
        Dim firstFlight = If(hasPrevious, previousFlight, landingPosition)
        Dim lastFlight = If(hasNext, nextFlight, landingPosition)
        Dim combinedLength = compiled.Nodes(lastFlight + 1).Station - compiled.Nodes(firstFlight).Station
        Dim combinedHeight = compiled.Nodes(firstFlight).WalkingElevation - compiled.Nodes(lastFlight + 1).WalkingElevation
        Dim combinedSteps As Integer
        If hasPrevious Then combinedSteps += compiled.Segments(previousFlight).StepCount
        If hasNext Then combinedSteps += compiled.Segments(nextFlight).StepCount
        Dim combinedStepDepth = NearestFeasibleStepCount(source, combinedLength, combinedHeight, combinedSteps, 1)

        ' With both neighbours, the previous flight survives. Nodes and segments are removed from
        ' the higher index first, so the lower indices stay valid: the landing's end node, then
        ' its start node, then the next flight, then the landing.
        If hasPrevious AndAlso hasNext Then
            Dim survivor = layout.Segments(previousFlight)
            CopySegmentProperties(survivor, propertySource)
            survivor.Id = layout.Segments(previousFlight).Id
            survivor.Kind = BridgeConeStairDesignedSegmentKind.Flight
            survivor.StepCount = combinedStepDepth
            layout.InteriorNodes.RemoveAt(landingPosition)
            layout.InteriorNodes.RemoveAt(previousFlight)
            layout.Segments.RemoveAt(nextFlight)
            layout.Segments.RemoveAt(landingPosition)

        ElseIf hasPrevious Then
            Dim survivor = layout.Segments(previousFlight)
            CopySegmentProperties(survivor, propertySource)
            survivor.Id = layout.Segments(previousFlight).Id
            survivor.Kind = BridgeConeStairDesignedSegmentKind.Flight
            survivor.StepCount = combinedStepDepth
            layout.InteriorNodes.RemoveAt(previousFlight)
            layout.Segments.RemoveAt(landingPosition)

        Else
            Dim preservedNextId = layout.Segments(nextFlight).Id
            Dim survivor = layout.Segments(nextFlight)
            CopySegmentProperties(survivor, propertySource)
            survivor.Id = preservedNextId
            survivor.Kind = BridgeConeStairDesignedSegmentKind.Flight
            survivor.StepCount = combinedStepDepth
            layout.InteriorNodes.RemoveAt(landingPosition)
            layout.Segments.RemoveAt(landingPosition)
        End If

        Return ValidateTopologyCandidate(source, candidate, resolved, compiled, affectedIds)
    End Function

    ''' <summary>
    ''' Overwrites step count, thickness and mark on any segment kind with no range checks of its
    ''' own. The values are accepted only if the recompile in ValidateCandidate succeeds.
    ''' </summary>
    Friend Shared Function UpdateSegment(
        source As BridgeConeStairDesignParameters,
        resolved As BridgeConeStairResolvedProfile,
        segmentId As String,
        stepCount As Integer,
        thickness As Double,
        mark As String) As BridgeConeStairDesignParameters

        Compile(source, resolved)
        Dim candidate = CloneStair(source)
        Dim layout = RequireLayout(candidate)
        Dim position = FindSegment(layout, segmentId)
        Dim segment = layout.Segments(position)
        segment.StepCount = stepCount
        segment.Thickness = thickness
        segment.Mark = mark
        Return ValidateCandidate(candidate, resolved)
    End Function

    ''' <summary>
    ''' Nothing clears the landing's own width. A value must be finite and no smaller than the stair
    ''' width, and only landing segments are accepted.
    ''' </summary>
    Friend Shared Function SetLandingWidth(
        source As BridgeConeStairDesignParameters,
        resolved As BridgeConeStairResolvedProfile,
        segmentId As String,
        width As Double?) As BridgeConeStairDesignParameters

        Compile(source, resolved)
        If width.HasValue Then
            RequireFinite(width.Value, "Ширина площадки")
            If width.Value < source.Width Then
                Throw New InvalidDataException("Ширина площадки не может быть меньше ширины лестницы.")
            End If
        End If

        Dim candidate = CloneStair(source)
        Dim layout = RequireLayout(candidate)
        Dim position = FindSegment(layout, segmentId, BridgeConeStairDesignedSegmentKind.Landing)
        layout.Segments(position).LandingWidth = width
        Return ValidateCandidate(candidate, resolved)
    End Function

    ''' <summary>
    ''' Rounds stored dimensions to 1 to 4 decimal places, with midpoints away from zero, so 0.125
    ''' becomes 0.13 at 2 digits. End elevations are rounded only when stored, and otherwise the
    ''' resolved elevations are used unchanged.
    ''' </summary>
    Friend Shared Function RoundLayout(
        source As BridgeConeStairDesignParameters,
        resolved As BridgeConeStairResolvedProfile,
        digits As Integer) As BridgeConeStairDesignParameters

        Dim compiled = Compile(source, resolved)
        If digits < 1 OrElse digits > 4 Then _
            Throw New InvalidDataException("Число знаков округления должно быть от 1 до 4.")

        Dim candidate = CloneStair(source)
        Dim layout = RequireLayout(candidate)
        Dim hasStart = layout.StartWalkingElevation.HasValue
        Dim hasEnd = layout.EndWalkingElevation.HasValue
        Dim upper = If(Not hasStart,
                       resolved.UpperWalkingElevation,
                       Math.Round(layout.StartWalkingElevation.Value, digits, MidpointRounding.AwayFromZero))
        Dim lower = If(Not hasEnd,
                       resolved.EndWalkingElevation,
                       Math.Round(layout.EndWalkingElevation.Value, digits, MidpointRounding.AwayFromZero))
        ' A profile made only of landings gets one frame elevation for both ends. It is the
        ' resolved upper elevation if no start is stored, the resolved end elevation if no end is
        ' stored, and otherwise the rounded compiled start node.
        If layout.Segments.All(Function(item) item.Kind = BridgeConeStairDesignedSegmentKind.Landing) Then
            Dim frameElevation = If(Not hasStart,
                                    resolved.UpperWalkingElevation,
                                    If(Not hasEnd,
                                       resolved.EndWalkingElevation,
                                       Math.Round(compiled.Nodes(0).WalkingElevation, digits, MidpointRounding.AwayFromZero)))
            upper = frameElevation
            lower = frameElevation
        End If

        If hasStart Then layout.StartWalkingElevation = upper
        If hasEnd Then layout.EndWalkingElevation = lower
        ' Stations are rounded from the stored values. Elevations are rounded from the compiled
        ' node elevations, which are read one index higher because compiled node 0 is the start.
        For index = 0 To layout.InteriorNodes.Count - 1
            With layout.InteriorNodes(index)
                .Station = Math.Round(.Station, digits, MidpointRounding.AwayFromZero)
                .WalkingElevation = Math.Round(compiled.Nodes(index + 1).WalkingElevation, digits, MidpointRounding.AwayFromZero)
            End With
        Next
        For Each segment In layout.Segments
            segment.Thickness = Math.Round(segment.Thickness, digits, MidpointRounding.AwayFromZero)
            If segment.LandingWidth.HasValue Then
                segment.LandingWidth = Math.Round(segment.LandingWidth.Value, digits, MidpointRounding.AwayFromZero)
            End If
        Next

        ' Separate rounding could leave a landing chain tilted, so each chain is levelled again. A
        ' chain at the start takes upper, a chain at the end takes lower, and any other chain
        ' takes its rounded compiled start elevation. Position then jumps past the chain.
        Dim position = 0
        While position < layout.Segments.Count
            If layout.Segments(position).Kind <> BridgeConeStairDesignedSegmentKind.Landing Then
                position += 1
                Continue While
            End If

            Dim first = position
            Dim last = position
            ExpandLandingChain(layout, first, last)
            Dim elevation = If(first = 0,
                               upper,
                               If(last = layout.Segments.Count - 1,
                                  lower,
                                  Math.Round(compiled.Nodes(first).WalkingElevation, digits, MidpointRounding.AwayFromZero)))
            SetLandingChainElevation(layout, first, last, elevation)
            position = last + 1
        End While

        Return ValidateCandidate(candidate, WithEndpointElevations(resolved, upper, lower))
    End Function

    ''' <summary>
    ''' Validates the stored designed profile and then compiles it against the resolved profile.
    ''' Callers use the result as the geometry of the design before the edit.
    ''' </summary>
    Private Shared Function Compile(
        source As BridgeConeStairDesignParameters,
        resolved As BridgeConeStairResolvedProfile) As BridgeConeStairCompiledProfile

        BridgeConeStairResolver.ValidateDesignedProfile(source)
        Return BridgeConeStairDesignedProfileCompiler.Compile(source, resolved, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' The compiled result is discarded. The call matters only because it throws on a candidate
    ''' that does not compile.
    ''' </summary>
    Private Shared Function ValidateCandidate(
        candidate As BridgeConeStairDesignParameters,
        resolved As BridgeConeStairResolvedProfile) As BridgeConeStairDesignParameters

        Compile(candidate, resolved)
        Return candidate
    End Function

    ''' <summary>
    ''' Compiles the candidate and passes it, together with the source and the source's compiled
    ''' profile, to RemapTopology, along with the ids of the segments that were split, merged or
    ''' removed.
    ''' </summary>
    Private Shared Function ValidateTopologyCandidate(
        source As BridgeConeStairDesignParameters,
        candidate As BridgeConeStairDesignParameters,
        resolved As BridgeConeStairResolvedProfile,
        sourceCompiled As BridgeConeStairCompiledProfile,
        affectedIds As IEnumerable(Of String)) As BridgeConeStairDesignParameters

        Dim candidateCompiled = Compile(candidate, resolved)
        BridgeConeStairDesignedSupportGeometry.RemapTopology(
            source,
            candidate,
            sourceCompiled,
            candidateCompiled,
            affectedIds)
        Return candidate
    End Function

    ''' <summary>
    ''' Throws when no explicit layout exists yet, so every edit except CreateEditable needs a
    ''' layout that CreateEditable has already made.
    ''' </summary>
    Private Shared Function RequireLayout(
        stair As BridgeConeStairDesignParameters) As BridgeConeStairDesignedLayoutParameters

        If stair.DesignedProfile Is Nothing OrElse stair.DesignedProfile.Layout Is Nothing Then _
            Throw New InvalidDataException("Редактируемый проектный профиль лестницы не создан.")

        Return stair.DesignedProfile.Layout
    End Function

    ''' <summary>
    ''' Returns the index of the first interior node whose id matches exactly, case included, and
    ''' throws if none does.
    ''' </summary>
    Private Shared Function FindNode(
        layout As BridgeConeStairDesignedLayoutParameters,
        id As String) As Integer

        For index = 0 To layout.InteriorNodes.Count - 1
            If String.Equals(layout.InteriorNodes(index).Id, id, StringComparison.Ordinal) Then Return index
        Next
        Throw New InvalidDataException("Узел проектного профиля не найден.")
    End Function

    Private Shared Function FindSegment(
        layout As BridgeConeStairDesignedLayoutParameters,
        id As String) As Integer

        For index = 0 To layout.Segments.Count - 1
            If String.Equals(layout.Segments(index).Id, id, StringComparison.Ordinal) Then Return index
        Next
        Throw New InvalidDataException("Участок проектного профиля не найден.")
    End Function

    ''' <summary>
    ''' Adds a kind check to the id lookup, so an id naming a flight cannot reach a landing
    ''' operation and a landing id cannot reach a flight operation.
    ''' </summary>
    Private Shared Function FindSegment(
        layout As BridgeConeStairDesignedLayoutParameters,
        id As String,
        kind As BridgeConeStairDesignedSegmentKind) As Integer

        Dim index = FindSegment(layout, id)
        If layout.Segments(index).Kind <> kind Then _
            Throw New InvalidDataException("Тип участка проектного профиля не соответствует операции.")

        Return index
    End Function

    ''' <summary>
    ''' Searches only the given segment positions, so the property source has to be one of the
    ''' segments being merged.
    ''' </summary>
    Private Shared Function RequirePropertySource(
        layout As BridgeConeStairDesignedLayoutParameters,
        propertySourceId As String,
        ParamArray affectedIndices As Integer()) As BridgeConeStairDesignedLayoutSegmentParameters

        For Each index In affectedIndices
            If String.Equals(layout.Segments(index).Id, propertySourceId, StringComparison.Ordinal) Then _
                Return layout.Segments(index)
        Next
        Throw New InvalidDataException("Источник свойств должен входить в объединяемые участки.")
    End Function

    ''' <summary>
    ''' Copies mark, thickness and step count. Landing width is copied only from a landing and is
    ''' cleared when the source is a flight. Id and kind are not copied, and callers set them
    ''' afterwards.
    ''' </summary>
    Private Shared Sub CopySegmentProperties(
        target As BridgeConeStairDesignedLayoutSegmentParameters,
        source As BridgeConeStairDesignedLayoutSegmentParameters)

        target.Mark = source.Mark
        target.Thickness = source.Thickness
        target.StepCount = source.StepCount
        target.LandingWidth = If(source.Kind = BridgeConeStairDesignedSegmentKind.Landing, source.LandingWidth, Nothing)
    End Sub

    Private Shared Function MergeLandingMaterialPieces(
        first As BridgeConeStairDesignedLayoutSegmentParameters,
        firstLength As Double,
        second As BridgeConeStairDesignedLayoutSegmentParameters,
        secondLength As Double) As List(Of BridgeConeStairDesignedLandingMaterialPieceParameters)

        If first.MaterialPieces Is Nothing AndAlso second.MaterialPieces Is Nothing Then Return Nothing

        ' Each side contributes its own pieces, or one generated full-length piece when it has
        ' none. The second side's offsets are shifted by the first length so they follow on.
        ' Nothing entries are added without a shift.
        Dim firstPieces = MaterializeLandingMaterialPieces(first, firstLength)
        Dim secondPieces = MaterializeLandingMaterialPieces(second, secondLength)
        For Each piece In secondPieces
            If piece IsNot Nothing Then piece.StartOffset += firstLength
            firstPieces.Add(piece)
        Next
        Return firstPieces
    End Function

    Private Shared Function MaterializeLandingMaterialPieces(
        segment As BridgeConeStairDesignedLayoutSegmentParameters,
        length As Double) As List(Of BridgeConeStairDesignedLandingMaterialPieceParameters)

        ' Existing pieces are cloned, so later changes do not write through to the segment they
        ' came from.
        If segment.MaterialPieces IsNot Nothing Then Return CloneMaterialPieces(segment.MaterialPieces)

        Return New List(Of BridgeConeStairDesignedLandingMaterialPieceParameters)() From {
            New BridgeConeStairDesignedLandingMaterialPieceParameters() With {
                .Id = NewId(),
                .StartOffset = 0.0R,
                .Length = length,
                .Mark = If(segment.Mark, String.Empty)}}
    End Function

    ''' <summary>
    ''' Keeps the piece ids and any Nothing entries. This differs from MaterializeCompiledPieces,
    ''' which issues fresh ids.
    ''' </summary>
    Private Shared Function CloneMaterialPieces(
        source As List(Of BridgeConeStairDesignedLandingMaterialPieceParameters)) As List(Of BridgeConeStairDesignedLandingMaterialPieceParameters)

        If source Is Nothing Then Return Nothing
        Dim result As New List(Of BridgeConeStairDesignedLandingMaterialPieceParameters)(source.Count)
        For Each piece In source
            If piece Is Nothing Then
                result.Add(Nothing)
            Else
                result.Add(New BridgeConeStairDesignedLandingMaterialPieceParameters() With {
                    .Id = piece.Id,
                    .StartOffset = piece.StartOffset,
                    .Length = piece.Length,
                    .Mark = piece.Mark})
            End If
        Next
        Return result
    End Function

    Private Shared Function MaterializeCompiledPieces(
        source As IReadOnlyList(Of BridgeConeStairCompiledLandingMaterialPiece)) As List(Of BridgeConeStairDesignedLandingMaterialPieceParameters)

        If source Is Nothing Then Return Nothing
        Dim result As New List(Of BridgeConeStairDesignedLandingMaterialPieceParameters)(source.Count)
        For Each piece In source
            result.Add(New BridgeConeStairDesignedLandingMaterialPieceParameters() With {
                .Id = NewId(),
                .StartOffset = piece.StartOffset,
                .Length = piece.Length,
                .Mark = piece.Mark})
        Next
        Return result
    End Function

    ''' <summary>
    ''' Builds a new resolved profile that keeps every value from the source except the two walking
    ''' elevations. Those elevations are also written into the Z of the anchor and end points. The
    ''' crest path is copied into a new list so the two profiles do not share it.
    ''' </summary>
    Friend Shared Function WithEndpointElevations(
        source As BridgeConeStairResolvedProfile,
        startWalkingElevation As Double,
        endWalkingElevation As Double) As BridgeConeStairResolvedProfile

        If source Is Nothing Then Throw New ArgumentNullException(NameOf(source))
        Return New BridgeConeStairResolvedProfile(
            New BridgeConeDesignPoint(source.Anchor.X, source.Anchor.Y, startWalkingElevation),
            source.DirectionX,
            source.DirectionY,
            source.RunLength,
            New BridgeConeDesignPoint(source.EndPoint.X, source.EndPoint.Y, endWalkingElevation),
            source.GroundContact,
            startWalkingElevation,
            endWalkingElevation,
            New List(Of BridgeConeDesignPoint)(source.CrestPath),
            source.CrestStation,
            Nothing,
            source.ResolvedConeFootContact,
            source.EndSupportContact,
            source.UsedSourceSurfaceFallback)
    End Function

    ''' <summary>
    ''' Looks first at the segment before the node and then at the one after it, then grows to the
    ''' full chain. On False, the ByRef outputs are left unchanged.
    ''' </summary>
    Private Shared Function TryGetLandingChain(
        layout As BridgeConeStairDesignedLayoutParameters,
        nodePosition As Integer,
        ByRef firstLanding As Integer,
        ByRef lastLanding As Integer) As Boolean

        Dim candidate = -1
        If nodePosition > 0 AndAlso
           layout.Segments(nodePosition - 1).Kind = BridgeConeStairDesignedSegmentKind.Landing Then

            candidate = nodePosition - 1
        ElseIf nodePosition < layout.Segments.Count AndAlso
               layout.Segments(nodePosition).Kind = BridgeConeStairDesignedSegmentKind.Landing Then

            candidate = nodePosition
        End If
        If candidate < 0 Then Return False

        firstLanding = candidate
        lastLanding = candidate
        ExpandLandingChain(layout, firstLanding, lastLanding)
        Return True
    End Function

    ''' <summary>
    ''' Grows the range in both directions across contiguous landings. Example: in Flight, Landing,
    ''' Landing, Flight, starting from 2 gives first 1 and last 2.
    ''' </summary>
    Private Shared Sub ExpandLandingChain(
        layout As BridgeConeStairDesignedLayoutParameters,
        ByRef firstLanding As Integer,
        ByRef lastLanding As Integer)

        While firstLanding > 0 AndAlso
              layout.Segments(firstLanding - 1).Kind = BridgeConeStairDesignedSegmentKind.Landing

            firstLanding -= 1
        End While
        While lastLanding + 1 < layout.Segments.Count AndAlso
              layout.Segments(lastLanding + 1).Kind = BridgeConeStairDesignedSegmentKind.Landing

            lastLanding += 1
        End While
    End Sub

    ''' <summary>
    ''' Compares exactly, with no tolerance. A chain spanning the whole profile must match both
    ''' fixed elevations.
    ''' </summary>
    Private Shared Sub RequireFixedLandingElevation(
        resolved As BridgeConeStairResolvedProfile,
        layout As BridgeConeStairDesignedLayoutParameters,
        firstLanding As Integer,
        lastLanding As Integer,
        elevation As Double)

        If firstLanding = 0 AndAlso elevation <> resolved.UpperWalkingElevation Then
            Throw New InvalidDataException("Отметка верхнего фиксированного конца площадки не может быть изменена.")
        End If

        If lastLanding = layout.Segments.Count - 1 AndAlso elevation <> resolved.EndWalkingElevation Then
            Throw New InvalidDataException("Отметка нижнего фиксированного конца площадки не может быть изменена.")
        End If
    End Sub

    ''' <summary>
    ''' Chain nodes are numbered as compiled nodes. Indices 0 and Segments.Count are the profile
    ''' ends, which are stored separately and are not changed here.
    ''' </summary>
    Private Shared Sub SetLandingChainElevation(
        layout As BridgeConeStairDesignedLayoutParameters,
        firstLanding As Integer,
        lastLanding As Integer,
        elevation As Double)

        For node = firstLanding To lastLanding + 1
            If node > 0 AndAlso node < layout.Segments.Count Then
                layout.InteriorNodes(node - 1).WalkingElevation = elevation
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the step count closest to preferred that keeps each riser within the stair's riser
    ''' limits and each tread within its tread limits, and no less than minimumCount. It throws when
    ''' no count satisfies all of these.
    ''' </summary>
    Private Shared Function NearestFeasibleStepCount(
        stair As BridgeConeStairDesignParameters,
        length As Double,
        height As Double,
        preferred As Integer,
        minimumCount As Integer) As Integer

        RequireFinitePositive(length, "Длина марша")
        RequireFinitePositive(height, "Высота марша")
        If preferred <= 0 Then _
            Throw New InvalidDataException("Исходное число ступеней недопустимо.")

        ' The lower bound is the larger of ceiling(height / maximum riser) and ceiling(length /
        ' maximum tread). Example: height 1.8 with maximum riser 0.18 gives 10, and length 3.0
        ' with maximum tread 0.35 gives 9, so the lower bound is 10.
        Dim lowerBound = Math.Max(
            Math.Ceiling(height / stair.MaximumRiserHeight - Tolerance),
            Math.Ceiling(length / stair.MaximumTreadDepth - Tolerance))
        lowerBound = Math.Max(lowerBound, CDbl(minimumCount))
        ' The upper bound is the smaller of floor(height / minimum riser) and floor(length /
        ' minimum tread). Example: 1.8 / 0.12 gives 15 and 3.0 / 0.25 gives 12, so the upper bound
        ' is 12. A preferred 14 becomes 12 and a preferred 8 becomes 10.
        Dim upperBound = Math.Min(
            Math.Floor(height / stair.MinimumRiserHeight + Tolerance),
            Math.Floor(length / stair.MinimumTreadDepth + Tolerance))

        ' An empty or non-finite range throws. The Integer.MaxValue checks keep the CInt
        ' conversions below from overflowing.
        If Not IsFinite(lowerBound) OrElse Not IsFinite(upperBound) OrElse
           lowerBound < 1.0R OrElse lowerBound > Integer.MaxValue OrElse
           upperBound < lowerBound Then _
            Throw New InvalidDataException("Для изменённого марша нельзя подобрать число ступеней.")

        Dim minimum = CInt(lowerBound)
        Dim maximum = If(upperBound > Integer.MaxValue, Integer.MaxValue, CInt(upperBound))
        Return Math.Max(minimum, Math.Min(maximum, preferred))
    End Function

    ''' <summary>
    ''' Scales the flight's compiled step count by the share of its height. Example: 10 steps over
    ''' 1.5 with a part height of 0.6 gives 4. A zero or negative result throws, and rounding keeps
    ''' the count at 1 or more.
    ''' </summary>
    Private Shared Function PreferredStepCount(
        segment As BridgeConeStairCompiledProfileSegment,
        height As Double) As Integer

        Dim preferred = segment.StepCount * height / segment.Height
        If Not IsFinite(preferred) OrElse preferred <= 0.0R OrElse preferred > Integer.MaxValue Then _
            Throw New InvalidDataException("Для изменённого марша нельзя подобрать число ступеней.")

        Return Math.Max(1, CInt(Math.Round(preferred, MidpointRounding.AwayFromZero)))
    End Function

    Private Shared Sub RequireFinite(value As Double, caption As String)
        If Not IsFinite(value) Then _
            Throw New InvalidDataException(caption & " содержит недопустимое число.")
    End Sub

    Private Shared Sub RequireFinitePositive(value As Double, caption As String)
        If Not IsFinite(value) OrElse value <= 0.0R Then _
            Throw New InvalidDataException(caption & " должна быть положительным числом.")
    End Sub

    ''' <summary>
    ''' Rejects NaN and both infinities.
    ''' </summary>
    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    ''' <summary>
    ''' Ids are fresh GUID strings, compared elsewhere by ordinal match.
    ''' </summary>
    Private Shared Function NewId() As String
        Return Guid.NewGuid().ToString()
    End Function

    ''' <summary>
    ''' Deep-copies the design by a Json.NET round trip. Replace makes lists that the constructors
    ''' already created get replaced rather than appended to, so collections are not doubled. Only
    ''' what Json.NET serializes is carried into the copy.
    ''' </summary>
    Private Shared Function CloneStair(value As BridgeConeStairDesignParameters) As BridgeConeStairDesignParameters
        Return JsonConvert.DeserializeObject(Of BridgeConeStairDesignParameters)(
            JsonConvert.SerializeObject(value),
            New JsonSerializerSettings() With {.ObjectCreationHandling = ObjectCreationHandling.Replace})
    End Function
End Class
