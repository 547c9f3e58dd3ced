' Runs the designed-profile tab of the stair designer dialog. It caches the grid stations for each
' stair and layout, and loads the selected segment's or node's values into text fields, keeping
' the loaded text as baselines for change detection. While those fields hold unapplied edits, it
' blocks selection changes and layout operations. Every layout operation takes the same path:
' ReadDesignedProfileOperationSource checks for pending edits and reads the stair, a
' BridgeConeStairDesignedLayoutOperations call builds a candidate, RequirePreview computes its
' geometry, and PublishDesignedProfileCandidate stores it and reloads the editors. The
' designedProfileLoading flag mutes the selection handlers while code changes selection, and a
' generation counter discards stale deferred selection restores.
Imports Topomatic.Visualization.Runtime
Imports System.Globalization
Imports System.IO
Imports Topomatic.Crs
Imports System.Linq
Imports System
Imports Topomatic.Alg
Imports Topomatic.Alg.Survey
Imports Topomatic.Alg.Model
Imports Topomatic.Alg.MathG
Imports System.Collections.Generic

Partial Public NotInheritable Class BridgeConeStairDesignerDialog
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns one station per segment boundary, which is Segments.Count + 1 values. When it has a
    ''' geometry, it prefers the compiled profile's node stations. Otherwise it builds 0, then the
    ''' interior node stations, then the resolved run length. A list of the right length is cached
    ''' together with the stair id and layout identity. Without a usable geometry, it reuses the
    ''' cache while id, identity and count still match. Failing that, it falls back to the stored
    ''' layout. Callers always get a new list, so they can't alter the cache.
    ''' </summary>
    Private Function DesignedGridStations(stair As BridgeConeStairDesignParameters,
                                          geometry As BridgeConeStairGeometryResult) As List(Of Double)
        Dim layout As BridgeConeStairDesignedLayoutParameters = stair.DesignedProfile.Layout
        ' The identity ties the cache to the exact sequence of segment and node ids, so inserting,
        ' removing or reordering any of them makes the cache unusable.
        Dim layoutIdentity As String = DesignedLayoutIdentity(layout)

        If geometry IsNot Nothing Then
            Dim stations As New List(Of Double)
            ' Compiled node stations are used only when they line up one-to-one with segment
            ' boundaries; for example, 3 segments need exactly 4 nodes.
            If geometry.DesignedCompiledProfile IsNot Nothing AndAlso
                geometry.DesignedCompiledProfile.Nodes.Count = layout.Segments.Count + 1 Then
                stations.AddRange(geometry.DesignedCompiledProfile.Nodes.Select(
                        Function(node As BridgeConeStairCompiledProfileNode) node.Station))
            ElseIf geometry.DesignedResolvedProfile IsNot Nothing Then
                ' The outer boundaries are 0 and the resolved run length, and the interior nodes
                ' supply the stations between them.
                stations.Add(0.0)
                stations.AddRange(layout.InteriorNodes.Select(
                        Function(node As BridgeConeStairDesignedLayoutNodeParameters) node.Station))
                stations.Add(geometry.DesignedResolvedProfile.RunLength)
            End If
            ' Only a list whose length matches the layout is cached and returned. On a mismatch
            ' the code falls through to the cache check and then to the fallback.
            If stations.Count = layout.Segments.Count + 1 Then
                designedGridStairId = stair.Id
                designedGridLayoutIdentity = layoutIdentity
                cachedDesignedGridStations = stations
                Return New List(Of Double)(stations)
            End If
        End If
        ' Called with geometry Nothing, as PopulateDesignedPropertySources does, this branch
        ' serves the last computed stations while the stair, its id sequence and the segment count
        ' are unchanged.
        If cachedDesignedGridStations IsNot Nothing AndAlso
                String.Equals(designedGridStairId, stair.Id, StringComparison.Ordinal) AndAlso
                String.Equals(designedGridLayoutIdentity, layoutIdentity, StringComparison.Ordinal) AndAlso
                cachedDesignedGridStations.Count = layout.Segments.Count + 1 Then
            Return New List(Of Double)(cachedDesignedGridStations)
        End If
        ' As a last resort it uses the stored layout and the design's RunLength. The result is
        ' neither cached nor checked for length.
        Dim fallback As New List(Of Double) From {0.0}
        fallback.AddRange(layout.InteriorNodes.Select(
                Function(node As BridgeConeStairDesignedLayoutNodeParameters) node.Station))
        fallback.Add(stair.DesignedProfile.RunLength)
        Return fallback
    End Function

    ''' <summary>
    ''' Drops the cached stations whenever the stair id or layout identity differs from the pair the
    ''' cache was built for, then records the new pair. A Nothing stair gives a Nothing id.
    ''' Returning early when both match keeps a cache that is still valid.
    ''' </summary>
    Private Sub ResetDesignedGridCacheIfNeeded(stair As BridgeConeStairDesignParameters,
                                               layout As BridgeConeStairDesignedLayoutParameters)
        Dim stairId As String = If(stair Is Nothing, Nothing, stair.Id)
        Dim layoutIdentity As String = DesignedLayoutIdentity(layout)
        If String.Equals(designedGridStairId, stairId, StringComparison.Ordinal) AndAlso
                String.Equals(designedGridLayoutIdentity, layoutIdentity, StringComparison.Ordinal) Then
            Return
        End If
        designedGridStairId = stairId
        designedGridLayoutIdentity = layoutIdentity
        cachedDesignedGridStations = Nothing
    End Sub

    ''' <summary>
    ''' Builds a key from the segment ids and interior node ids. Each id is written as length:id,
    ''' each group is joined by |, and # separates the two groups; a null item or id counts as
    ''' empty. The length prefix keeps ids that contain separators from colliding: an id "a|b"
    ''' becomes "3:a|b", which is not ambiguous. Returns Nothing when the layout or either list is
    ''' missing. Such layouts compare equal only to each other under the ordinal checks.
    ''' </summary>
    Private Shared Function DesignedLayoutIdentity(layout As BridgeConeStairDesignedLayoutParameters) As String
        If layout Is Nothing OrElse layout.Segments Is Nothing OrElse layout.InteriorNodes Is Nothing Then
            Return Nothing
        End If
        Dim segments As String = String.Join("|", layout.Segments.Select(
                Function(item As BridgeConeStairDesignedLayoutSegmentParameters) As String
                    Dim value As String = If(item Is Nothing OrElse item.Id Is Nothing, String.Empty, item.Id)
                    Return value.Length.ToString(CultureInfo.InvariantCulture) & ":" & value
                End Function))
        Dim nodes As String = String.Join("|", layout.InteriorNodes.Select(
                Function(item As BridgeConeStairDesignedLayoutNodeParameters) As String
                    Dim value As String = If(item Is Nothing OrElse item.Id Is Nothing, String.Empty, item.Id)
                    Return value.Length.ToString(CultureInfo.InvariantCulture) & ":" & value
                End Function))
        Return segments & "#" & nodes
    End Function

    ''' <summary>
    ''' Selects the grid row whose Tag equals id, or the first row when none matches, including when
    ''' id is Nothing. It then stores that row's Tag as the current segment id. An empty grid leaves
    ''' both the selection and designedProfileSegmentId untouched. Callers that must not trigger the
    ''' selection handler set designedProfileLoading first.
    ''' </summary>
    Private Sub SelectDesignedSegment(id As String)
        Dim selectedIndex As Integer = -1
        For index As Integer = 0 To designedSegmentGrid.Rows.Count - 1
            If String.Equals(CType(designedSegmentGrid.Rows(index).Tag, String),
                                id, StringComparison.Ordinal) Then
                selectedIndex = index
                Exit For
            End If
        Next
        If selectedIndex < 0 AndAlso designedSegmentGrid.Rows.Count > 0 Then
            selectedIndex = 0
        End If
        If selectedIndex >= 0 Then
            designedSegmentGrid.CurrentCell = designedSegmentGrid.Rows(selectedIndex).Cells(0)
            designedSegmentGrid.Rows(selectedIndex).Selected = True
            ' The Tag is read back rather than using id, so the stored id reflects the fallback
            ' row when id was not found.
            designedProfileSegmentId = CType(designedSegmentGrid.Rows(selectedIndex).Tag, String)
        End If
    End Sub

    ''' <summary>
    ''' Puts back the row of a refused selection change. The selection handler is kept out, so
    ''' the unapplied field edits stay as they are.
    ''' </summary>
    Private Sub RestoreDesignedSegmentSelection(id As String)
        designedProfileLoading = True
        ' Finally clears the flag even if selection throws, so later selection events are not
        ' ignored forever.
        Try
            SelectDesignedSegment(id)
        Finally
            designedProfileLoading = False
        End Try
    End Sub

    ''' <summary>
    ''' Handles a selection change in the segment grid. If the user leaves a segment whose fields
    ''' hold unapplied edits, the old row is put back later and a status message asks for the edits
    ''' to be applied first. Otherwise any queued restore is cancelled, the new id becomes current,
    ''' and its fields are loaded with the handler muted.
    ''' </summary>
    Private Sub DesignedProfileSegmentSelectionChanged(sender As Object, e As EventArgs)
        If designedProfileLoading Then
            Return
        End If
        Dim currentId As String = CurrentDesignedSegmentId()
        If designedProfileSegmentId IsNot Nothing AndAlso
                Not String.Equals(currentId, designedProfileSegmentId, StringComparison.Ordinal) AndAlso
                DesignedSegmentFieldsDirty() Then
            ' The restore runs later through BeginInvoke, after this handler returns. The grid's
            ' own selection change is not undone from inside the event that reports it.
            ScheduleDesignedSegmentSelectionRestore(designedProfileSegmentId)
            ' The fields keep their unapplied text; only the status label tells the user what to
            ' do.
            statusLabel.ForeColor = System.Drawing.Color.FromArgb(180, 83, 9)
            statusLabel.Text = "Сначала примените изменения выбранного участка."
            Return
        End If
        ' Accepting a selection invalidates any restore still queued, so an older deferred restore
        ' cannot pull the grid back to the previous row.
        CancelDesignedSegmentSelectionRestore()
        designedProfileSegmentId = currentId
        ' Loading with the flag set keeps selection changes made while the form is filled, such as
        ' rebuilding the property source combo, from re-entering the handlers.
        designedProfileLoading = True
        Try
            LoadDesignedSegmentFields()
        Finally
            designedProfileLoading = False
        End Try
    End Sub

    ''' <summary>
    ''' Queues at most one restore at a time: while one is pending, further calls return at once.
    ''' Each scheduled restore captures the generation counter and runs only if no later schedule or
    ''' cancel has advanced it. For example, scheduled at generation 5 and then cancelled (counter
    ''' now 6), the callback sees 5 ≠ 6 and does nothing.
    ''' </summary>
    Private Sub ScheduleDesignedSegmentSelectionRestore(id As String)
        Dim generation As Integer
        If designedSegmentRestorePending Then
            Return
        End If
        designedSegmentRestoreGeneration += 1
        generation = designedSegmentRestoreGeneration
        designedSegmentRestorePending = True
        ' BeginInvoke needs a live window handle. A disposed form, a disposing form, or one
        ' without a handle skips the restore and clears the pending flag, so later refusals can
        ' schedule again.
        If IsDisposed OrElse
                Disposing OrElse
                Not IsHandleCreated Then
            designedSegmentRestorePending = False
            Return
        End If
        Try
            BeginInvoke(New MethodInvoker(Sub()
                                              ' A stale callback returns without touching the
                                              ' pending flag, which now belongs to the newer
                                              ' schedule or cancel.
                                              If generation =
                                                    designedSegmentRestoreGeneration Then
                                                  designedSegmentRestorePending = False
                                              Else
                                                  Return
                                              End If
                                              RestoreDesignedSegmentSelection(id)
                                          End Sub))
        Catch ex As InvalidOperationException
            If generation = designedSegmentRestoreGeneration Then
                designedSegmentRestorePending = False
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Advancing the generation voids any queued restore, and clearing the flag lets the next
    ''' refusal schedule a fresh one.
    ''' </summary>
    Private Sub CancelDesignedSegmentSelectionRestore()
        designedSegmentRestoreGeneration += 1
        designedSegmentRestorePending = False
    End Sub

    ''' <summary>
    ''' Follows the same rule as the segment handler, but for the interior-node selector. The
    ''' previous node is reselected at once, with the handler muted, instead of through a deferred
    ''' restore.
    ''' </summary>
    Private Sub DesignedProfileNodeSelectionChanged(sender As Object, e As EventArgs)
        If designedProfileLoading Then
            Return
        End If
        Dim currentId As String = CurrentDesignedIdentity(designedNodeSelector)
        If designedProfileNodeId IsNot Nothing AndAlso
                Not String.Equals(currentId, designedProfileNodeId, StringComparison.Ordinal) AndAlso
                DesignedNodeFieldsDirty() Then
            designedProfileLoading = True
            Try
                SelectDesignedIdentity(designedNodeSelector, designedProfileNodeId, 0)
            Finally
                designedProfileLoading = False
            End Try
            statusLabel.ForeColor = System.Drawing.Color.FromArgb(180, 83, 9)
            statusLabel.Text = "Сначала примените изменения выбранного узла."
            Return
        End If
        designedProfileNodeId = currentId
        designedProfileLoading = True
        Try
            LoadDesignedNodeFields()
        Finally
            designedProfileLoading = False
        End Try
    End Sub

    ''' <summary>
    ''' Reads the selected node id from the selector and fills station and walking elevation,
    ''' leaving both empty when no node matches. The displayed text is stored as baselines, so
    ''' DesignedNodeFieldsDirty compares against exactly what was loaded. Apply is enabled only for
    ''' a node that exists.
    ''' </summary>
    Private Sub LoadDesignedNodeFields()
        designedProfileNodeId = CurrentDesignedIdentity(designedNodeSelector)
        Dim node As BridgeConeStairDesignedLayoutNodeParameters = FindDesignedNode(designedProfileNodeId)
        designedNodeStationText.Text = If(node Is Nothing, String.Empty, FormatNumber(node.Station))
        designedNodeElevationText.Text = If(node Is Nothing, String.Empty, FormatNumber(node.WalkingElevation))
        designedNodeStationBaseline = designedNodeStationText.Text
        designedNodeElevationBaseline = designedNodeElevationText.Text
        designedApplyNodeButton.Enabled = node IsNot Nothing
    End Sub

    ''' <summary>
    ''' Fills the segment fields for designedProfileSegmentId and records text baselines for
    ''' DesignedSegmentFieldsDirty. Landing width appears only for a landing with a value, in
    ''' round-trip R format. Landing length always comes from the current stair. Landing thickness
    ''' also comes from the stair, unless the user has authored it. Neither landing field has a
    ''' baseline, so neither takes part in the dirty check. The segment index then drives the
    ''' property source list and the button states.
    ''' </summary>
    Private Sub LoadDesignedSegmentFields()
        Dim segmentIndex As Integer
        Dim segment As BridgeConeStairDesignedLayoutSegmentParameters = FindDesignedSegment(designedProfileSegmentId, segmentIndex)
        designedStepCountText.Text = If(segment Is Nothing, String.Empty, segment.StepCount.ToString(CultureInfo.InvariantCulture))
        designedThicknessText.Text = If(segment Is Nothing, String.Empty, FormatNumber(segment.Thickness))
        designedLandingWidthText.Text = If(segment Is Nothing OrElse segment.Kind <> BridgeConeStairDesignedSegmentKind.Landing OrElse Not segment.LandingWidth.HasValue,
            String.Empty, segment.LandingWidth.Value.ToString("R", CultureInfo.InvariantCulture))
        designedMarkText.Text = If(segment Is Nothing, String.Empty, If(segment.Mark, String.Empty))
        designedStepCountBaseline = designedStepCountText.Text
        designedThicknessBaseline = designedThicknessText.Text
        designedLandingWidthBaseline = designedLandingWidthText.Text
        designedMarkBaseline = designedMarkText.Text
        ' Skips the stair-level fields when currentIndex does not point at a stair.
        If currentIndex >= 0 AndAlso currentIndex < working.Stairs.Count Then
            Dim stair As BridgeConeStairDesignParameters = working.Stairs(currentIndex)
            designedLandingLengthText.Text = FormatNumber(stair.MinimumLandingLength)
            If Not designedLandingThicknessAuthored Then
                designedLandingThicknessText.Text = FormatNumber(CurrentDesignedLandingThickness(stair))
            End If
        End If
        PopulateDesignedPropertySources(segmentIndex)
        UpdateDesignedProfileButtons(segment, segmentIndex)
    End Sub

    ''' <summary>
    ''' Rebuilds the combo of segments the current one can take properties from, then reselects the
    ''' previous choice. When the next segment has the same kind, the current and next segments are
    ''' listed, which is the same condition the merge button uses. Otherwise a landing lists its
    ''' adjacent flights, and a flight whose next segment differs in kind gets an empty list. Labels
    ''' use DesignedGridStations without geometry, so they show cached or fallback stations.
    ''' </summary>
    Private Sub PopulateDesignedPropertySources(segmentIndex As Integer)
        Dim previous As String = CurrentDesignedIdentity(designedPropertySourceCombo)
        designedPropertySourceCombo.Items.Clear()
        Dim layout As BridgeConeStairDesignedLayoutParameters = CurrentDesignedLayout()
        ' The combo is cleared before this check, so an invalid index leaves it empty, and an
        ' empty combo keeps merge and delete disabled.
        If layout Is Nothing OrElse segmentIndex < 0 OrElse segmentIndex >= layout.Segments.Count Then
            Return
        End If
        Dim stair As BridgeConeStairDesignParameters = working.Stairs(currentIndex)
        Dim stations As List(Of Double) = DesignedGridStations(stair, Nothing)
        Dim segment As BridgeConeStairDesignedLayoutSegmentParameters = layout.Segments(segmentIndex)
        If segmentIndex + 1 < layout.Segments.Count AndAlso
                layout.Segments(segmentIndex + 1).Kind = segment.Kind Then
            AddDesignedPropertySource(layout, stations, segmentIndex)
            AddDesignedPropertySource(layout, stations, segmentIndex + 1)
        ElseIf segment.Kind = BridgeConeStairDesignedSegmentKind.Landing Then
            If segmentIndex > 0 AndAlso
                    layout.Segments(segmentIndex - 1).Kind = BridgeConeStairDesignedSegmentKind.Flight Then
                AddDesignedPropertySource(layout, stations, segmentIndex - 1)
            End If
            If segmentIndex + 1 < layout.Segments.Count AndAlso
                    layout.Segments(segmentIndex + 1).Kind = BridgeConeStairDesignedSegmentKind.Flight Then
                AddDesignedPropertySource(layout, stations, segmentIndex + 1)
            End If
        End If
        SelectDesignedIdentity(designedPropertySourceCombo, previous, 0)
    End Sub

    ''' <summary>
    ''' Adds a combo item keyed by the segment id. Its label holds the kind, a 1-based number among
    ''' segments of that kind, the start–end stations and the trimmed mark, if any. For example,
    ''' with Flight, Landing, Flight and stations 0, 3.2, 4.4, 7.6, index 2 gives "Марш 2 — 4.4–7.6
    ''' м", with digits set by DesignedDisplayPrecision. stations must hold at least segmentIndex +
    ''' 2 values.
    ''' </summary>
    Private Sub AddDesignedPropertySource(layout As BridgeConeStairDesignedLayoutParameters,
                                          stations As IList(Of Double),
                                          segmentIndex As Integer)
        Dim segment As BridgeConeStairDesignedLayoutSegmentParameters = layout.Segments(segmentIndex)
        Dim kind As String = If(segment.Kind = BridgeConeStairDesignedSegmentKind.Flight, "Марш", "Площадка")
        ' Take(segmentIndex + 1) includes the segment itself, so the first flight counts as 1
        ' rather than 0.
        Dim number As Integer = layout.Segments.Take(segmentIndex + 1).
            Count(Function(item As BridgeConeStairDesignedLayoutSegmentParameters) item.Kind = segment.Kind)
        Dim precision As Integer = DesignedDisplayPrecision()
        Dim label As String = kind & " " & number.ToString(CultureInfo.InvariantCulture) & " — " &
            DisplayNumber(stations(segmentIndex), precision) & "–" &
            DisplayNumber(stations(segmentIndex + 1), precision) & " м"
        If Not String.IsNullOrWhiteSpace(segment.Mark) Then
            label &= " — " & segment.Mark.Trim()
        End If
        designedPropertySourceCombo.Items.Add(
            New DesignedProfileIdentityItem(segment.Id, label))
    End Sub

    ''' <summary>
    ''' Sets which controls are enabled for the selected segment. Apply needs a segment, width
    ''' editing needs a landing, and split and insert-landing need a flight. Merge and delete start
    ''' disabled and can turn on only once both a layout and a segment are known. The material
    ''' pieces button is shown only in designed mode for precast concrete or steel stairs, and
    ''' enabled only for a landing. Fit widths and round depend only on a layout existing.
    ''' </summary>
    Private Sub UpdateDesignedProfileButtons(segment As BridgeConeStairDesignedLayoutSegmentParameters,
                                             segmentIndex As Integer)
        Dim hasSegment As Boolean = segment IsNot Nothing
        designedApplySegmentButton.Enabled = hasSegment
        designedLandingWidthText.Enabled = hasSegment AndAlso segment.Kind = BridgeConeStairDesignedSegmentKind.Landing
        designedSplitButton.Enabled = hasSegment AndAlso segment.Kind = BridgeConeStairDesignedSegmentKind.Flight
        designedInsertLandingButton.Enabled = designedSplitButton.Enabled
        designedMergeButton.Enabled = False
        designedDeleteButton.Enabled = False
        Dim usesPieceMaterial As Boolean = False
        If designedModeActive AndAlso currentIndex >= 0 AndAlso currentIndex < working.Stairs.Count Then
            Dim type As BridgeConeStairConstructionType = working.Stairs(currentIndex).ConstructionType
            usesPieceMaterial = type = BridgeConeStairConstructionType.PrecastConcrete OrElse
                type = BridgeConeStairConstructionType.Steel
        End If
        designedLandingMaterialPiecesButton.Visible = usesPieceMaterial
        designedLandingMaterialPiecesButton.Enabled = False
        Dim layout As BridgeConeStairDesignedLayoutParameters = CurrentDesignedLayout()
        designedFitLandingWidthsButton.Enabled = layout IsNot Nothing
        designedRoundButton.Enabled = layout IsNot Nothing
        If layout Is Nothing OrElse Not hasSegment Then
            Return
        End If
        ' Merge needs a following segment of the same kind and a non-empty source list.
        ' PopulateDesignedPropertySources fills that list in exactly this case.
        designedMergeButton.Enabled = segmentIndex + 1 < layout.Segments.Count AndAlso
            layout.Segments(segmentIndex + 1).Kind = segment.Kind AndAlso
            designedPropertySourceCombo.Items.Count > 0
        If segment.Kind = BridgeConeStairDesignedSegmentKind.Landing Then
            designedLandingMaterialPiecesButton.Enabled = usesPieceMaterial
            ' A landing next to another landing cannot be deleted. Otherwise delete also needs a
            ' non-empty source list, which here means at least one adjacent flight.
            Dim hasLandingNeighbor As Boolean =
                (segmentIndex > 0 AndAlso
                    layout.Segments(segmentIndex - 1).Kind = BridgeConeStairDesignedSegmentKind.Landing) OrElse
                (segmentIndex + 1 < layout.Segments.Count AndAlso
                    layout.Segments(segmentIndex + 1).Kind = BridgeConeStairDesignedSegmentKind.Landing)
            designedDeleteButton.Enabled = Not hasLandingNeighbor AndAlso designedPropertySourceCombo.Items.Count > 0
        End If
    End Sub

    ''' <summary>
    ''' Throws when any designed-profile field holds unapplied text. It does nothing outside
    ''' designed mode. It also does nothing while designedProfileOperationRead is set, that is,
    ''' during the ReadControls call in ReadDesignedProfileOperationSource, which has already made
    ''' its own checks.
    ''' </summary>
    Private Sub EnsureDesignedProfileEditsApplied()
        If designedProfileOperationRead OrElse
                Not designedModeActive Then
            Return
        End If
        If DesignedNodeFieldsDirty() OrElse
                DesignedSegmentFieldsDirty() OrElse
                DesignedEndpointFieldsDirty() Then
            Throw New InvalidDataException("Сначала примените изменения на вкладке «Профиль».")
        End If
    End Sub

    ''' <summary>
    ''' Dirty means the text differs ordinally from the loaded baseline, so retyping a number in
    ''' another form, such as "1.50" for "1.5", counts as a change. With no node selected the fields
    ''' are never dirty.
    ''' </summary>
    Private Function DesignedNodeFieldsDirty() As Boolean
        Return designedProfileNodeId IsNot Nothing AndAlso
            (Not String.Equals(designedNodeStationText.Text,
                designedNodeStationBaseline, StringComparison.Ordinal) OrElse
             Not String.Equals(designedNodeElevationText.Text,
                designedNodeElevationBaseline, StringComparison.Ordinal))
    End Function

    ''' <summary>
    ''' Compares step count, thickness, landing width and mark against their baselines. With no
    ''' segment selected the fields are never dirty.
    ''' </summary>
    Private Function DesignedSegmentFieldsDirty() As Boolean
        Return designedProfileSegmentId IsNot Nothing AndAlso
            (Not String.Equals(designedStepCountText.Text,
                designedStepCountBaseline, StringComparison.Ordinal) OrElse
             Not String.Equals(designedThicknessText.Text,
                designedThicknessBaseline, StringComparison.Ordinal) OrElse
             Not String.Equals(designedLandingWidthText.Text,
                designedLandingWidthBaseline, StringComparison.Ordinal) OrElse
             Not String.Equals(designedMarkText.Text,
                designedMarkBaseline, StringComparison.Ordinal))
    End Function

    ''' <summary>
    ''' Compares the start and end walking elevation fields with their baselines, and only while a
    ''' designed layout exists.
    ''' </summary>
    Private Function DesignedEndpointFieldsDirty() As Boolean
        Return CurrentDesignedLayout() IsNot Nothing AndAlso
            (Not String.Equals(designedStartWalkingElevationText.Text,
                designedStartWalkingElevationBaseline, StringComparison.Ordinal) OrElse
             Not String.Equals(designedLayoutEndWalkingElevationText.Text,
                designedEndWalkingElevationBaseline, StringComparison.Ordinal))
    End Function

    ''' <summary>
    ''' Shared entry point for layout operations. It flushes any pending preview and refuses dirty
    ''' node, segment or endpoint fields unless the caller allows them. Then it reads the stair from
    ''' the controls and computes its geometry with RequirePreview, returned through geometry. It
    ''' throws InvalidDataException when the preview cannot be flushed or no resolved designed
    ''' profile results, so callers can use geometry.DesignedResolvedProfile without a null check.
    ''' </summary>
    Private Function ReadDesignedProfileOperationSource(allowNodeEdits As Boolean,
                                                       allowSegmentEdits As Boolean,
                                                       ByRef geometry As BridgeConeStairGeometryResult,
                                                       Optional allowEndpointEdits As Boolean = False) As BridgeConeStairDesignParameters
        If Not FlushPendingPreview() Then
            Throw New InvalidDataException("Текущие параметры лестницы не рассчитаны.")
        End If
        If Not allowNodeEdits AndAlso DesignedNodeFieldsDirty() Then
            Throw New InvalidDataException("Сначала примените изменения выбранного узла.")
        End If
        If Not allowSegmentEdits AndAlso DesignedSegmentFieldsDirty() Then
            Throw New InvalidDataException("Сначала примените изменения выбранного участка.")
        End If
        If Not allowEndpointEdits AndAlso DesignedEndpointFieldsDirty() Then
            Throw New InvalidDataException("Сначала примените изменения отметок концов профиля.")
        End If
        ' The flag is raised only around ReadControls and lowered in Finally. Any other read still
        ' gets the full check in EnsureDesignedProfileEditsApplied.
        designedProfileOperationRead = True
        Dim source As BridgeConeStairDesignParameters
        Try
            source = ReadControls(working.Stairs(currentIndex).Id, True, Nothing)
        Finally
            designedProfileOperationRead = False
        End Try
        geometry = RequirePreview(source)
        If geometry.DesignedResolvedProfile Is Nothing Then
            Throw New InvalidDataException("Расчётный профиль лестницы недоступен.")
        End If
        Return source
    End Function

    ''' <summary>
    ''' Commits a candidate: it replaces the current stair in working, and enables the internal
    ''' handles and endpoint dragging only when the candidate has an explicit layout. It then
    ''' reloads the profile and support editors with the requested selections, applies the built
    ''' preview and refreshes control state. The support id is captured before the stair is
    ''' replaced, so the support editor can keep that selection. geometry must belong to candidate.
    ''' </summary>
    Private Sub PublishDesignedProfileCandidate(candidate As BridgeConeStairDesignParameters,
                                                geometry As BridgeConeStairGeometryResult,
                                                selectedSegmentId As String,
                                                selectedNodeId As String)
        Dim oldSupportId As String = designedSupportEditor.SelectedSupportId
        working.Stairs(currentIndex) = candidate
        preview.StairProfileInternalHandlesEnabled = candidate.DesignedProfile IsNot Nothing AndAlso
            candidate.DesignedProfile.Layout IsNot Nothing
        preview.StairProfileEndpointDragEnabled = candidate.DesignedProfile IsNot Nothing AndAlso
            candidate.DesignedProfile.Layout IsNot Nothing
        LoadDesignedProfileEditor(candidate, geometry, selectedSegmentId, selectedNodeId)
        LoadDesignedSupportEditor(candidate, oldSupportId)
        ApplyBuiltPreview(candidate, geometry)
        UpdateDesignedControlState()
        editorTabs.SelectedTab = designedProfilePage
        stairList.Refresh()
    End Sub

    ''' <summary>
    ''' Turns the computed profile into an editable layout, passing the compiled profile as well
    ''' when one exists, and selects its first segment. Errors, including refused dirty fields, are
    ''' shown rather than thrown. Because publishing is the last step, a failure leaves working
    ''' unchanged.
    ''' </summary>
    Private Sub CreateDesignedLayout(sender As Object, e As EventArgs)
        Try
            Dim geometry As BridgeConeStairGeometryResult = Nothing
            Dim source As BridgeConeStairDesignParameters = ReadDesignedProfileOperationSource(False, False, geometry, False)
            Dim candidate As BridgeConeStairDesignParameters
            If geometry.DesignedCompiledProfile IsNot Nothing Then
                candidate = BridgeConeStairDesignedLayoutOperations.CreateEditable(
                    source, geometry.DesignedResolvedProfile, geometry.DesignedCompiledProfile)
            Else
                candidate = BridgeConeStairDesignedLayoutOperations.CreateEditable(
                    source, geometry.DesignedResolvedProfile)
            End If
            Dim candidateGeometry As BridgeConeStairGeometryResult = RequirePreview(candidate)
            Dim selectedSegmentId As String = candidate.DesignedProfile.Layout.Segments(0).Id
            PublishDesignedProfileCandidate(candidate, candidateGeometry, selectedSegmentId, Nothing)
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts an interior node on a flight at a station and walking elevation that the profile
    ''' view supplies. The preview geometry is captured before the read and compared by reference
    ''' afterwards. If it is no longer the same object, the request was made against an outdated
    ''' view and is dropped without a message.
    ''' </summary>
    Private Sub ProfileSectionInsertNodeRequested(flightId As String,
                                                  station As Double,
                                                  walkingElevation As Double)
        Try
            ' Collect the ids before insertion so the inserted node can be selected.
            Dim sourceGeometry As BridgeConeStairGeometryResult = preview.StairGeometry
            If sourceGeometry Is Nothing Then
                Return
            End If
            Dim operationGeometry As BridgeConeStairGeometryResult = Nothing
            Dim source As BridgeConeStairDesignParameters =
                ReadDesignedProfileOperationSource(False, False, operationGeometry, False)
            If Not Object.ReferenceEquals(sourceGeometry,
                                          preview.StairGeometry) Then
                Return
            End If
            Dim existingNodeIds As New HashSet(Of String)(
                source.DesignedProfile.Layout.InteriorNodes.Select(
                    Function(item As BridgeConeStairDesignedLayoutNodeParameters) item.Id),
                StringComparer.Ordinal)
            Dim result As BridgeConeStairDesignParameters =
                BridgeConeStairDesignedLayoutOperations.InsertNodeAt(
                source, operationGeometry.DesignedResolvedProfile,
                flightId, station, walkingElevation)
            ' Single finds the one node id that was absent before insertion, and throws, reported
            ' by ShowError, if there is none or more than one. The flight and the new node are
            ' then selected.
            Dim newNodeId As String = result.DesignedProfile.Layout.InteriorNodes.Single(
                Function(item As BridgeConeStairDesignedLayoutNodeParameters) Not existingNodeIds.Contains(item.Id)).Id
            Dim geometry As BridgeConeStairGeometryResult = RequirePreview(result)
            PublishDesignedProfileCandidate(result, geometry, flightId, newNodeId)
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a landing of the typed length and thickness at an interior node, on the requested
    ''' side. Both numbers are parsed first, so invalid input fails before any read or geometry
    ''' check. The new landing is the only segment id not present before. It is selected together
    ''' with the node.
    ''' </summary>
    Private Sub ProfileSectionInsertLandingRequested(nodeId As String,
                                                     side As BridgeConeStairLandingInsertionSide)
        Try
            Dim length As Double = ParseNumber(designedLandingLengthText,
                "Длина площадки")
            Dim thickness As Double = ParseNumber(designedLandingThicknessText,
                "Толщина площадки")
            Dim sourceGeometry As BridgeConeStairGeometryResult = preview.StairGeometry
            If sourceGeometry Is Nothing Then
                Return
            End If
            Dim operationGeometry As BridgeConeStairGeometryResult = Nothing
            Dim source As BridgeConeStairDesignParameters =
                ReadDesignedProfileOperationSource(False, False, operationGeometry, False)
            If Not Object.ReferenceEquals(sourceGeometry,
                                          preview.StairGeometry) Then
                Return
            End If
            Dim existingSegmentIds As New HashSet(Of String)(
                source.DesignedProfile.Layout.Segments.Select(
                    Function(item As BridgeConeStairDesignedLayoutSegmentParameters) item.Id),
                StringComparer.Ordinal)
            Dim result As BridgeConeStairDesignParameters =
                BridgeConeStairDesignedLayoutOperations.InsertLandingAtNode(
                    source, operationGeometry.DesignedResolvedProfile,
                    nodeId, side, length, thickness)
            Dim newLandingId As String = result.DesignedProfile.Layout.Segments.Single(
                Function(item As BridgeConeStairDesignedLayoutSegmentParameters) Not existingSegmentIds.Contains(item.Id)).Id
            Dim geometry As BridgeConeStairGeometryResult = RequirePreview(result)
            PublishDesignedProfileCandidate(result, geometry, newLandingId, nodeId)
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the profile view's request to make a computed profile editable, with the same
    ''' stale-geometry guard as the insert handlers. It refuses when there is no designed profile or
    ''' when the profile already has an explicit layout.
    ''' </summary>
    Private Sub ProfileSectionCreateEditableRequested()
        Try
            Dim sourceGeometry As BridgeConeStairGeometryResult = preview.StairGeometry
            If sourceGeometry Is Nothing Then
                Return
            End If
            Dim source As BridgeConeStairDesignParameters
            Dim geometry As BridgeConeStairGeometryResult = Nothing
            source = ReadDesignedProfileOperationSource(False, False, geometry, False)
            If Not Object.ReferenceEquals(sourceGeometry,
                                          preview.StairGeometry) Then
                Return
            End If
            If source.DesignedProfile Is Nothing OrElse
                    source.DesignedProfile.Layout IsNot Nothing Then
                Throw New InvalidDataException("Расчётный профиль уже редактируется явно.")
            End If
            Dim candidate As BridgeConeStairDesignParameters
            If geometry.DesignedCompiledProfile IsNot Nothing Then
                candidate = BridgeConeStairDesignedLayoutOperations.CreateEditable(
                    source, geometry.DesignedResolvedProfile, geometry.DesignedCompiledProfile)
            Else
                candidate = BridgeConeStairDesignedLayoutOperations.CreateEditable(
                    source, geometry.DesignedResolvedProfile)
            End If
            Dim candidateGeometry As BridgeConeStairGeometryResult = RequirePreview(candidate)
            PublishDesignedProfileCandidate(
                candidate, candidateGeometry, candidate.DesignedProfile.Layout.Segments(0).Id, Nothing)
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the two typed walking elevations for the ends of the profile. Dirty endpoint fields
    ''' are allowed here because they are the input, while dirty node or segment fields still block.
    ''' The current segment and node ids are passed on so the selection survives the reload.
    ''' </summary>
    Private Sub ApplyDesignedEndpointElevations(sender As Object, e As EventArgs)
        Try
            Dim startElevation As Double = ParseNumber(designedStartWalkingElevationText,
                "Верхняя отметка прохода")
            Dim endElevation As Double = ParseNumber(designedLayoutEndWalkingElevationText,
                "Нижняя отметка прохода")
            Dim geometry As BridgeConeStairGeometryResult = Nothing
            Dim source As BridgeConeStairDesignParameters = ReadDesignedProfileOperationSource(
                False, False, geometry, True)
            Dim candidate As BridgeConeStairDesignParameters =
                BridgeConeStairDesignedLayoutOperations.UpdateEndpointElevations(
                    source, geometry.DesignedResolvedProfile,
                    startElevation, endElevation)
            Dim candidateGeometry As BridgeConeStairGeometryResult = RequirePreview(candidate)
            PublishDesignedProfileCandidate(candidate, candidateGeometry,
                designedProfileSegmentId, designedProfileNodeId)
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

End Class
