' Edits the designed stair profile from the section preview. Clicking an endpoint handle jumps to
' the tab and text box that sets that end. Dragging a node, landing chain or endpoint works in
' four steps. At the start it saves the parameters, geometry and status. On each move it rebuilds
' a candidate from that saved state and compiles it to show a ghost. At the finish it publishes
' the last valid candidate, and on cancel it restores the saved state. The profileDrag* fields
' carry this state between the preview's start, move, finish and cancel events, and
' ClearDesignedProfileDragState empties them. A tab control with hidden headers, whose pages fill
' the client area, is also defined here.
Partial Public NotInheritable Class BridgeConeStairDesignerDialog
    Inherits Form

    ''' <summary>
    ''' Acts only in designed mode and only for the upper and lower endpoint handles. Node and
    ''' landing-chain clicks, and the id, station and elevation arguments, are ignored here.
    ''' </summary>
    Private Sub ProfileSectionHandleClicked(
        kind As BridgeConeStairProfileHandleKind,
        stableId As String,
        station As Double,
        walkingElevation As Double)
        If designedModeActive Then
            If kind = BridgeConeStairProfileHandleKind.UpperEndpoint OrElse
               kind = BridgeConeStairProfileHandleKind.LowerEndpoint Then
                Dim targetControl = DesignedEndpointFocusTarget(kind)
                ' The two layout walking-elevation boxes are on the profile page and every other
                ' target is on the designed page. The tab is switched first so the target is on
                ' the visible page when CanSelect is checked.
                editorTabs.SelectedTab = If(
                    ReferenceEquals(targetControl, designedStartWalkingElevationText) OrElse
                    ReferenceEquals(targetControl, designedLayoutEndWalkingElevationText),
                    designedProfilePage,
                    designedPage)
                If targetControl IsNot Nothing AndAlso targetControl.CanSelect Then
                    targetControl.Select()
                    targetControl.Focus()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Picks the control that sets the clicked end. With a current layout, both ends map to the
    ''' layout's walking-elevation boxes. Without one, the upper end follows the anchor mode: index
    ''' 1 gives anchor X, anything else gives crest station. The lower end follows the end mode: 0
    ''' gives end walking elevation or clearance, depending on the elevation mode, and 2 gives rise
    ''' above foot. Any other index, including -1 for no selection, gives run length.
    ''' </summary>
    Private Function DesignedEndpointFocusTarget(
        kind As BridgeConeStairProfileHandleKind) As Control
        Dim layout = CurrentDesignedLayout()
        If kind = BridgeConeStairProfileHandleKind.UpperEndpoint Then
            If layout IsNot Nothing Then Return designedStartWalkingElevationText
            Return If(designedAnchorModeCombo.SelectedIndex = 1,
                      CType(designedAnchorXText, Control),
                      designedCrestStationText)
        Else
            If layout IsNot Nothing Then Return designedLayoutEndWalkingElevationText
            Select Case designedEndModeCombo.SelectedIndex
                Case 0
                    Return If(designedEndElevationModeCombo.SelectedIndex = 1,
                              CType(designedEndWalkingElevationText, Control),
                              designedEndClearanceText)
                Case 2
                    Return designedRiseAboveFootText
                Case Else
                    Return designedRunLengthText
            End Select
        End If
    End Function

    Private Sub ProfileSectionDragStarted(
        kind As BridgeConeStairProfileHandleKind,
        stableId As String,
        station As Double,
        walkingElevation As Double)
        ' Only these four handle kinds start a drag. Any other kind returns before any state is
        ' touched.
        If kind <> BridgeConeStairProfileHandleKind.Node AndAlso
           kind <> BridgeConeStairProfileHandleKind.LandingChain AndAlso
           kind <> BridgeConeStairProfileHandleKind.UpperEndpoint AndAlso
           kind <> BridgeConeStairProfileHandleKind.LowerEndpoint Then Exit Sub
        ' The generation is captured so that if previewActivationGeneration changes while the
        ' pending preview is flushed or the controls are read, the drag is abandoned instead of
        ' being built on replaced state.
        Dim generation = previewActivationGeneration
        Try
            If Not FlushPendingPreview() OrElse generation <> previewActivationGeneration Then
                preview.CancelSectionDrag()
                Exit Sub
            End If
            ' A drag is refused while node, segment or endpoint fields hold unapplied edits. The
            ' exception lands in the Catch below, which clears drag state, cancels the preview
            ' drag and shows the message.
            If DesignedNodeFieldsDirty() Then
                Throw New System.IO.InvalidDataException(
                    "Сначала примените изменения выбранного узла.")
            End If
            If DesignedSegmentFieldsDirty() Then
                Throw New System.IO.InvalidDataException(
                    "Сначала примените изменения выбранного участка.")
            End If
            If DesignedEndpointFieldsDirty() Then
                Throw New System.IO.InvalidDataException(
                    "Сначала примените изменения отметок концов профиля.")
            End If
            ' The flag is raised only for the ReadControls call, and the Finally lowers it even
            ' when reading throws.
            designedProfileOperationRead = True
            Dim parameters As BridgeConeStairDesignParameters
            Try
                parameters = ReadControls(working.Stairs(currentIndex).Id, True, Nothing)
            Finally
                designedProfileOperationRead = False
            End Try
            Dim geometry = currentDetailGeometry
            If generation <> previewActivationGeneration Then
                preview.CancelSectionDrag()
                Exit Sub
            End If
            If geometry Is Nothing OrElse geometry.DesignedResolvedProfile Is Nothing Then
                Throw New System.IO.InvalidDataException(
                    "Расчётный профиль лестницы недоступен.")
            End If
            ' Every later move is computed from these saved originals, so positions are measured
            ' from the drag start, not accumulated. Last-valid starts as the original parameters,
            ' so a finish with no valid move republishes the starting state. The status text and
            ' colour are saved so a cancel can undo messages written during the drag.
            profileDragKind = kind
            profileDragId = If(stableId, String.Empty)
            profileDragOriginalStation = station
            profileDragOriginalElevation = walkingElevation
            profileDragOriginal = parameters
            profileDragOriginalGeometry = geometry
            profileDragOriginalDetailGeometry = currentDetailGeometry
            profileDragLastValid = parameters
            profileDragLastValidGeometry = Nothing
            profileDragOriginalStatus = statusLabel.Text
            profileDragOriginalStatusColor = statusLabel.ForeColor
            profileDragOriginalSegmentId = designedProfileSegmentId
            profileDragOriginalNodeId = designedProfileNodeId
            profileDragActive = True
        Catch ex As Exception
            ClearDesignedProfileDragState()
            preview.CancelSectionDrag()
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A failed move only shows its error. The previous valid candidate stays in
    ''' profileDragLastValid.
    ''' </summary>
    Private Sub ProfileSectionDragMoved(
        kind As BridgeConeStairProfileHandleKind,
        stableId As String,
        station As Double,
        walkingElevation As Double)
        TryApplyDesignedProfileDrag(kind, stableId, station, walkingElevation)
    End Sub

    Private Sub ProfileSectionDragFinished(
        kind As BridgeConeStairProfileHandleKind,
        stableId As String,
        station As Double,
        walkingElevation As Double)
        ' Ignores finish events when no drag is active or when they come from a handle other than
        ' the one that started the drag.
        If Not profileDragActive OrElse kind <> profileDragKind OrElse
           Not String.Equals(stableId, profileDragId, StringComparison.Ordinal) Then
            Exit Sub
        End If
        TryApplyDesignedProfileDrag(kind, stableId, station, walkingElevation)
        ' The candidate and snapshot are copied out because ClearDesignedProfileDragState below
        ' wipes the fields.
        Dim candidate = profileDragLastValid
        Dim originalGeometry = profileDragOriginalGeometry
        Dim originalDetailGeometry = profileDragOriginalDetailGeometry
        Dim segmentId = profileDragOriginalSegmentId
        Dim nodeId = profileDragOriginalNodeId
        ' The dragged node or landing chain becomes the selection to publish. An endpoint drag
        ' keeps the segment and node selected at drag start.
        If kind = BridgeConeStairProfileHandleKind.Node Then nodeId = stableId
        If kind = BridgeConeStairProfileHandleKind.LandingChain Then segmentId = stableId
        preview.CancelSectionDrag()
        ClearDesignedProfileDragState()
        If candidate Is Nothing Then Exit Sub
        Try
            ' If building the full geometry or publishing throws, the geometry from drag start is
            ' put back and previewStale is cleared. The detail button is enabled only if detail
            ' geometry existed at the start.
            Dim geometry = RequirePreview(candidate)
            PublishDesignedProfileCandidate(candidate, geometry, segmentId, nodeId)
        Catch ex As Exception
            preview.StairGeometry = originalGeometry
            currentDetailGeometry = originalDetailGeometry
            previewStale = False
            detailButton.Enabled = originalDetailGeometry IsNot Nothing
            ShowError(ex)
        End Try
    End Sub

    Private Sub ProfileSectionDragCancelled(
        kind As BridgeConeStairProfileHandleKind,
        stableId As String,
        station As Double,
        walkingElevation As Double)
        If profileDragActive Then RestoreDesignedProfileDrag()
    End Sub

    ''' <summary>
    ''' Leaving the profile page cancels an active drag and restores the geometry and status saved
    ''' at its start.
    ''' </summary>
    Private Sub ProfileEditorTabChanged(sender As Object, e As EventArgs)
        If profileDragActive AndAlso editorTabs.SelectedTab IsNot designedProfilePage Then
            CancelDesignedProfileSectionDrag()
        End If
    End Sub

    ''' <summary>
    ''' Returns False for an event that does not match the active drag, or when nothing is saved.
    ''' Nodes take the absolute station and elevation. Landing chains are shifted by the offset from
    ''' the grab point: grabbed at station 10.0, elevation 5.0 and moved to 12.5, 4.8, the chain
    ''' shifts by 2.5 and -0.2. Endpoints set the upper or lower walking elevation.
    ''' </summary>
    Private Function TryApplyDesignedProfileDrag(
        kind As BridgeConeStairProfileHandleKind,
        stableId As String,
        station As Double,
        walkingElevation As Double) As Boolean
        If Not profileDragActive OrElse kind <> profileDragKind OrElse
           Not String.Equals(stableId, profileDragId, StringComparison.Ordinal) OrElse
           profileDragOriginal Is Nothing OrElse profileDragOriginalGeometry Is Nothing Then
            Return False
        End If
        Try
            Dim movedParameters As BridgeConeStairDesignParameters
            Dim overriddenProfile = profileDragOriginalGeometry.DesignedResolvedProfile
            If kind = BridgeConeStairProfileHandleKind.Node Then
                walkingElevation = ConstrainFixedLandingNodeElevation(stableId, walkingElevation)
                movedParameters = BridgeConeStairDesignedLayoutOperations.MoveNode(
                    profileDragOriginal, overriddenProfile, stableId, station, walkingElevation)
            ElseIf kind = BridgeConeStairProfileHandleKind.LandingChain Then
                movedParameters = BridgeConeStairDesignedLayoutOperations.MoveLandingChain(
                    profileDragOriginal, overriddenProfile, stableId,
                    station - profileDragOriginalStation,
                    walkingElevation - profileDragOriginalElevation)
            Else
                movedParameters = BridgeConeStairDesignedLayoutOperations.MoveEndpointElevation(
                    profileDragOriginal, overriddenProfile,
                    kind = BridgeConeStairProfileHandleKind.UpperEndpoint, walkingElevation)
                ' For endpoint drags, the resolved profile used for validation is rebuilt with the
                ' new end elevations. It takes the layout's explicit value where one is set and
                ' the resolved profile's value otherwise.
                Dim layout = movedParameters.DesignedProfile.Layout
                Dim upperElevation = If(layout.StartWalkingElevation.HasValue,
                                        layout.StartWalkingElevation.Value, overriddenProfile.UpperWalkingElevation)
                Dim lowerElevation = If(layout.EndWalkingElevation.HasValue,
                                        layout.EndWalkingElevation.Value, overriddenProfile.EndWalkingElevation)
                overriddenProfile = BridgeConeStairDesignedLayoutOperations.WithEndpointElevations(
                    overriddenProfile, upperElevation, lowerElevation)
            End If
            ' Compiling is the validation step. If it throws, neither the candidate nor the ghost
            ' changes, and the Catch shows the error.
            Dim validationProfile = BridgeConeStairDesignedProfileCompiler.Compile(
                movedParameters, overriddenProfile, Nothing, Nothing)
            profileDragLastValid = movedParameters
            profileDragLastValidGeometry = Nothing
            preview.SetProfileDragGhost(validationProfile)
            Return True
        Catch ex As Exception
            ShowError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Pins the elevation of nodes on an outer landing run while their station can still move. It
    ''' returns the requested value when there is no compiled profile or the node id is not found.
    ''' </summary>
    Private Function ConstrainFixedLandingNodeElevation(
        nodeId As String,
        requestedElevation As Double) As Double
        Dim profile = profileDragOriginalGeometry.DesignedCompiledProfile
        If profile Is Nothing Then Return requestedElevation
        Dim nodeIndex = -1
        For index = 0 To profile.Nodes.Count - 1
            If String.Equals(profile.Nodes(index).Id, nodeId, StringComparison.Ordinal) Then
                nodeIndex = index
                Exit For
            End If
        Next
        If nodeIndex < 0 Then Return requestedElevation
        Dim segmentIndex = 0
        ' Consecutive landing segments form one run, from the first segment's StartNodeIndex to
        ' the last segment's EndNodeIndex. Example: landing nodes 0-1, landing nodes 1-2, then a
        ' flight over nodes 2-5. The run covers nodes 0-2 and starts at node 0, so dragging node 1
        ' keeps its compiled elevation and shows the warning.
        Do While segmentIndex < profile.Segments.Count
            Dim segment = profile.Segments(segmentIndex)
            If segment.Kind <> BridgeConeStairDesignedSegmentKind.Landing Then
                segmentIndex += 1
                Continue Do
            End If
            Dim lastLanding = segment
            Dim nextIndex = segmentIndex + 1
            Do While nextIndex < profile.Segments.Count AndAlso
                     profile.Segments(nextIndex).Kind =
                         BridgeConeStairDesignedSegmentKind.Landing
                lastLanding = profile.Segments(nextIndex)
                nextIndex += 1
            Loop
            If nodeIndex >= segment.StartNodeIndex AndAlso
               nodeIndex <= lastLanding.EndNodeIndex Then
                If segment.StartNodeIndex = 0 OrElse
                   lastLanding.EndNodeIndex = profile.Nodes.Count - 1 Then
                    statusLabel.ForeColor = Color.FromArgb(180, 83, 9)
                    statusLabel.Text =
                        "Узел крайней площадки перемещается только вдоль профиля; " &
                        "её отметка закреплена окончанием лестницы."
                    Return profile.Nodes(nodeIndex).WalkingElevation
                End If
            End If
            ' Jumps past the whole run, so each run is checked once. Non-landing segments advance
            ' by one.
            segmentIndex = nextIndex
        Loop
        Return requestedElevation
    End Function

    ''' <summary>
    ''' Returns False when no drag is active, after still telling the preview to cancel its section
    ''' drag. The saved values are read before ClearDesignedProfileDragState empties them.
    ''' </summary>
    Private Function CancelDesignedProfileSectionDrag() As Boolean
        If Not profileDragActive Then
            preview.CancelSectionDrag()
            Return False
        End If
        Dim detailGeometry = profileDragOriginalGeometry
        Dim originalDetailGeometry = profileDragOriginalDetailGeometry
        Dim status = profileDragOriginalStatus
        Dim statusColor = profileDragOriginalStatusColor
        ClearDesignedProfileDragState()
        preview.CancelSectionDrag()
        preview.StairGeometry = detailGeometry
        currentDetailGeometry = originalDetailGeometry
        statusLabel.Text = status
        statusLabel.ForeColor = statusColor
        Return True
    End Function

    ''' <summary>
    ''' Does the same restore as CancelDesignedProfileDragState without the active check, so callers
    ''' check profileDragActive first, as ProfileSectionDragCancelled does.
    ''' </summary>
    Private Sub RestoreDesignedProfileDrag()
        Dim detailGeometry = profileDragOriginalGeometry
        Dim originalDetailGeometry = profileDragOriginalDetailGeometry
        Dim status = profileDragOriginalStatus
        Dim statusColor = profileDragOriginalStatusColor
        ClearDesignedProfileDragState()
        preview.CancelSectionDrag()
        preview.StairGeometry = detailGeometry
        currentDetailGeometry = originalDetailGeometry
        statusLabel.Text = status
        statusLabel.ForeColor = statusColor
    End Sub

    ''' <summary>
    ''' With profileDragActive False, later move and finish events fail their guards and do nothing.
    ''' The kind is reset to Node only as a neutral value.
    ''' </summary>
    Private Sub ClearDesignedProfileDragState()
        profileDragActive = False
        profileDragKind = BridgeConeStairProfileHandleKind.Node
        profileDragId = Nothing
        profileDragOriginal = Nothing
        profileDragOriginalGeometry = Nothing
        profileDragOriginalDetailGeometry = Nothing
        profileDragLastValid = Nothing
        profileDragLastValidGeometry = Nothing
        profileDragOriginalStatus = Nothing
        profileDragOriginalSegmentId = Nothing
        profileDragOriginalNodeId = Nothing
    End Sub

    ''' <summary>
    ''' Pairs an id with a caption. ToString returns the caption, which list controls such as combo
    ''' boxes show by default, while Id keeps the identity.
    ''' </summary>
    Private NotInheritable Class DesignedProfileIdentityItem
        Private ReadOnly displayText As String

        Friend Sub New(itemId As String, caption As String)
            Me.Id = itemId
            Me.displayText = caption
        End Sub

        Public ReadOnly Property Id As String

        Public Overrides Function ToString() As String
            Return displayText
        End Function
    End Class

End Class

''' <summary>
''' The tab headers are shrunk to 1x1 flat buttons with no padding and no tab stop, so pages are
''' switched from code rather than by the user. DisplayRectangle returns the whole client area, so
''' pages also cover the header strip.
''' </summary>
Friend NotInheritable Class BridgeConeStairSectionTabControl
    Inherits TabControl

    Friend Sub New()
        Appearance = TabAppearance.FlatButtons
        SizeMode = TabSizeMode.Fixed
        ItemSize = New Size(1, 1)
        Padding = New Point(0, 0)
        TabStop = False
    End Sub

    Public Overrides ReadOnly Property DisplayRectangle As Rectangle
        Get
            Return ClientRectangle
        End Get
    End Property

    ' The pages follow every resize, also before the handle exists, so no page is still at the
    ' size it had when added (zero wide) once its window is made.
    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        For Each page As TabPage In TabPages
            page.Bounds = DisplayRectangle
        Next
    End Sub
End Class
