' Drives the annotation editor panel: it shows, hides, captions and enables rows and buttons based
' on which annotation is selected, whether a new annotation is being created, and whether a
' workspace pick is running. Before a pick, CaptureProjectionPickControls records the given
' controls' enabled flags and values plus a full editor snapshot, then disables the controls.
' RestoreProjectionPickControls later reloads the reference lists, puts all of that back inside an
' EnterSynchronization/ExitSynchronization pair, refreshes the UI and raises
' ProjectionPickCancelled. Combo selections are stored as PickComboValue, with reference combos
' keyed by SourceElementReference and matched through ReferencesEqual, so they survive the list
' rebuild done by ReloadReferenceInputs. The manual add methods read the same controls and report
' any failure through RaiseStatus.
Imports DalvaTec.DrawingCore

Partial Friend NotInheritable Class ProjectionAnnotationPropertiesControl
    Inherits UserControl
    Implements IProjectionAnnotationCanvasHost

    ''' <summary>
    ''' Recomputes the whole panel state from scratch on each call, from CurrentAnnotationId,
    ''' creationMode, kindInput, the workspace pick stage and the expand flags, then lets the
    ''' dependent helpers at the end adjust their own parts.
    ''' </summary>
    Private Sub UpdateContextualUi()
        ' Returns early while primaryActionButton is still Nothing, so calls made before the
        ' controls exist have no effect.
        If primaryActionButton Is Nothing Then Return

        ' Each collection is searched for the first item whose AnnotationId equals
        ' CurrentAnnotationId, compared ordinally. If the id is in none of them, all four are
        ' Nothing and the panel falls back to the idle or creation layout.
        Dim selectedDimension = Draft.Dimensions.FirstOrDefault(Function(item) String.Equals(item.AnnotationId, CurrentAnnotationId, StringComparison.Ordinal))
        Dim selectedLeader = Draft.Leaders.FirstOrDefault(Function(item) String.Equals(item.AnnotationId, CurrentAnnotationId, StringComparison.Ordinal))
        Dim selectedLevel = Draft.LevelMarks.FirstOrDefault(Function(item) String.Equals(item.AnnotationId, CurrentAnnotationId, StringComparison.Ordinal))
        Dim selectedText = Draft.FreeTexts.FirstOrDefault(Function(item) String.Equals(item.AnnotationId, CurrentAnnotationId, StringComparison.Ordinal))
        Dim selectedDimensionTarget = selectedDimension IsNot Nothing
        Dim selectedLeaderTarget = selectedLeader IsNot Nothing
        Dim selectedLevelTarget = selectedLevel IsNot Nothing
        Dim selectedTextTarget = selectedText IsNot Nothing
        Dim selectedExistingAnnotation = selectedDimensionTarget OrElse selectedLeaderTarget OrElse selectedLevelTarget OrElse selectedTextTarget
        Dim creationModeActive = creationMode
        Dim pickingActive = workspace.PickStage <> ProjectionElementPickStage.None
        ' The kind flags hold only in creation mode and depend on kindInput's index: 0 is the
        ' two-point kind, 1 the text-with-anchor kind, 2 the level kind and 3 free text. Index -1
        ' leaves all four False.
        Dim kindCanBePickedByReferences = creationModeActive AndAlso kindInput.SelectedIndex = 0
        Dim isTextCreation = creationModeActive AndAlso kindInput.SelectedIndex = 1
        Dim isLevelCreation = creationModeActive AndAlso kindInput.SelectedIndex = 2
        Dim isFreeTextCreation = creationModeActive AndAlso kindInput.SelectedIndex = 3
        ' With no view selected the view counts as available; otherwise the ViewChoice's Enabled
        ' flag decides whether the pick-based primary actions can start.
        Dim selectedViewAvailable = viewInput.SelectedItem Is Nothing OrElse DirectCast(viewInput.SelectedItem, ViewChoice).Enabled
        Dim dimensionAnchorAdvanced = kindCanBePickedByReferences AndAlso advancedExpanded
        Dim leaderAnchorAdvanced = isTextCreation AndAlso advancedExpanded
        ' Must run before bindingDetailsExpanded is read below, because it collapses the details
        ' whenever the selected annotation changes.
        TrackBindingDetailsSelection()
        Dim referenceTarget = selectedDimensionTarget OrElse selectedLeaderTarget OrElse selectedLevelTarget
        ' The details toggle exists only in the LabCompact layout, only for dimensions, leaders
        ' and level marks, and only outside creation mode. In every other case
        ' bindingDetailsVisible is True, so the binding rows show without a toggle.
        Dim showBindingDetailsToggle = layoutModeValue = ProjectionAnnotationPropertiesLayoutMode.LabCompact AndAlso
                                       referenceTarget AndAlso Not creationModeActive
        Dim bindingDetailsVisible = Not showBindingDetailsToggle OrElse bindingDetailsExpanded

        ' Level marks call their first reference a source. Free text measures its offsets from the
        ' left and top edges rather than as a shift.
        SetRowCaption(firstReferenceInput, If(selectedLevelTarget, "Источник", "Первая модель"))
        SetRowCaption(offsetXInput, If(selectedTextTarget, "X от левого края, мм", "Смещение X, мм"))
        SetRowCaption(offsetYInput, If(selectedTextTarget, "Y от верхнего края, мм", "Смещение Y вниз, мм"))

        idleHelpRow.SetVisible(Not creationModeActive AndAlso Not selectedExistingAnnotation AndAlso Not pickingActive)
        ' In creation mode the kind row always shows; otherwise it shows only when an existing
        ' annotation is selected.
        kindRow.SetVisible(If(creationModeActive, True, selectedExistingAnnotation))
        viewRow.SetVisible(kindCanBePickedByReferences OrElse isTextCreation OrElse isLevelCreation OrElse
                           selectedDimensionTarget OrElse selectedLeaderTarget OrElse selectedLevelTarget)
        axisRow.SetVisible(kindCanBePickedByReferences OrElse isTextCreation OrElse selectedDimensionTarget OrElse selectedLeaderTarget)
        bindingDetailsRow.SetVisible(showBindingDetailsToggle)
        BindingDetailsSummaryLabel.Text = BindingDetailsSummary(selectedDimension, selectedLeader, selectedLevel)
        BindingDetailsToggleButton.Text = If(bindingDetailsExpanded, "Скрыть привязки", "Привязки: подробнее")

        ' The reference and extremum rows show either for a selected annotation with details
        ' visible or in the advanced part of dimension or text creation.
        firstReferenceRow.SetVisible((referenceTarget AndAlso bindingDetailsVisible) OrElse
                                     dimensionAnchorAdvanced OrElse
                                     leaderAnchorAdvanced)
        ' AndAlso binds tighter than OrElse, so this reads as (dimension or leader, with details
        ' visible) or either advanced creation mode. Level marks therefore get a first reference
        ' row but no extremum row.
        firstExtremumRow.SetVisible((selectedDimensionTarget OrElse selectedLeaderTarget) AndAlso bindingDetailsVisible OrElse
                                    dimensionAnchorAdvanced OrElse
                                    leaderAnchorAdvanced)
        secondReferenceRow.SetVisible(selectedDimensionTarget AndAlso bindingDetailsVisible OrElse dimensionAnchorAdvanced)
        secondExtremumRow.SetVisible(selectedDimensionTarget AndAlso bindingDetailsVisible OrElse dimensionAnchorAdvanced)
        ' A level mark always gets the first anchor info row when details are visible. A dimension
        ' or leader gets it only when its witness is set.
        firstAnchorInfoRow.SetVisible(bindingDetailsVisible AndAlso
                                      (((selectedDimensionTarget AndAlso selectedDimension.FirstWitness IsNot Nothing) OrElse
                                       (selectedLeaderTarget AndAlso selectedLeader.AnchorWitness IsNot Nothing)) OrElse
                                       selectedLevelTarget))
        secondAnchorInfoRow.SetVisible(bindingDetailsVisible AndAlso selectedDimensionTarget AndAlso selectedDimension.SecondWitness IsNot Nothing)
        exactActionsRow.SetVisible(bindingDetailsVisible AndAlso referenceTarget)
        offsetXRow.SetVisible(selectedExistingAnnotation)
        offsetYRow.SetVisible(selectedExistingAnnotation)
        textModeRow.SetVisible(selectedDimensionTarget)
        ' A dimension shows the text row only when TextModeInput is at index 2; leaders, free
        ' texts and both text creation kinds always show it.
        annotationTextRow.SetVisible(isTextCreation OrElse isFreeTextCreation OrElse selectedLeaderTarget OrElse selectedTextTarget OrElse
                                     (selectedDimensionTarget AndAlso TextModeInput.SelectedIndex = 2))
        levelDatumModeRow.SetVisible(isLevelCreation OrElse selectedLevelTarget)
        levelDatumElevationRow.SetVisible(isLevelCreation OrElse selectedLevelTarget)
        advancedToggleRow.SetVisible(kindCanBePickedByReferences OrElse isTextCreation)
        advancedActionsRow.SetVisible((kindCanBePickedByReferences OrElse isTextCreation) AndAlso advancedExpanded)
        manualDimensionButton.Visible = dimensionAnchorAdvanced
        pickDimensionBoundsButton.Visible = dimensionAnchorAdvanced
        manualLeaderButton.Visible = leaderAnchorAdvanced
        pickLeaderBoundsButton.Visible = leaderAnchorAdvanced

        ' Kind and the advanced toggle are locked during a pick, so the kind being picked for
        ' cannot change mid-pick.
        advancedToggleButton.Enabled = creationModeActive AndAlso Not pickingActive
        kindInput.Enabled = creationModeActive AndAlso Not pickingActive
        ' Elevation is editable only in Relative datum mode, for a level being created or
        ' selected, and never during a pick.
        LevelDatumElevationInput.Enabled = (isLevelCreation OrElse selectedLevelTarget) AndAlso
                                           SelectedLevelDatumMode() = ProjectionLevelDatumMode.Relative AndAlso Not pickingActive

        ' Branch order sets the priority: a running pick always turns the button into cancel. Then
        ' come the creation kinds, and last the apply action for a selected annotation. Free text
        ' creation is always enabled because it does not depend on the selected view.
        If pickingActive Then
            primaryActionButton.Text = "Отменить выбор (Esc)"
            primaryActionButton.Enabled = True
        ElseIf isTextCreation Then
            primaryActionButton.Text = "Указать привязку и положение текста"
            primaryActionButton.Enabled = selectedViewAvailable
        ElseIf kindCanBePickedByReferences Then
            primaryActionButton.Text = "Указать две точки на виде"
            primaryActionButton.Enabled = selectedViewAvailable
        ElseIf isLevelCreation Then
            primaryActionButton.Text = "Указать точку на виде"
            primaryActionButton.Enabled = selectedViewAvailable
        ElseIf isFreeTextCreation Then
            primaryActionButton.Text = "Указать положение текста"
            primaryActionButton.Enabled = True
        Else
            primaryActionButton.Text = "Применить изменения"
            primaryActionButton.Enabled = selectedExistingAnnotation
        End If
        deleteAnnotationButton.Enabled = selectedExistingAnnotation AndAlso Not pickingActive
        undoButton.Enabled = Not pickingActive
        redoButton.Enabled = Not pickingActive
        ' These run after the SetVisible calls because they read the new visibility.
        ' UpdateExactActionsRowHeight, for example, returns early unless exactActionsRow is
        ' intended visible.
        UpdateManualModelActions()
        UpdateExactActionsRowHeight()
        UpdateResetInputUi()
        UpdateGroupPageUi()
    End Sub

    ''' <summary>
    ''' Collapses binding details and scrolls the editor to the top only when the selected id
    ''' differs from the one last seen. Repeated refreshes of the same selection keep the user's
    ''' expand state.
    ''' </summary>
    Private Sub TrackBindingDetailsSelection()
        If Not String.Equals(bindingDetailsSelectionId, CurrentAnnotationId, StringComparison.Ordinal) Then
            bindingDetailsSelectionId = CurrentAnnotationId
            bindingDetailsExpanded = False
            ResetEditorScroll()
        End If
    End Sub

    ''' <summary>
    ''' Builds the short label beside the details toggle. A dimension counts how many of its two
    ''' witnesses are set: with FirstWitness set and SecondWitness Nothing the count is 1, giving
    ''' the mixed label. A leader depends on AnchorWitness, and a level mark is always reported as
    ''' exact. With no argument set, for example for free text, the result is an empty string.
    ''' </summary>
    Private Shared Function BindingDetailsSummary(ByVal dimensionValue As ProjectionLinearDimensionIntent,
                                                  ByVal leaderValue As ProjectionLeaderIntent,
                                                  ByVal levelValue As ProjectionLevelMarkIntent) As String
        If dimensionValue IsNot Nothing Then
            Dim preciseCount = 0
            If dimensionValue.FirstWitness IsNot Nothing Then preciseCount += 1
            If dimensionValue.SecondWitness IsNot Nothing Then preciseCount += 1
            Select Case preciseCount
                Case 0 : Return "2 точки · габариты"
                Case 1 : Return "2 точки · смешанные"
                Case Else : Return "2 точки · точные"
            End Select
        ElseIf leaderValue IsNot Nothing Then
            Return If(leaderValue.AnchorWitness Is Nothing, "1 точка · габарит", "1 точка · точная")
        ElseIf levelValue IsNot Nothing Then
            Return "1 точка · точная"
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Switches every row height and input margin between the compact and regular sizes.
    ''' bindingDetailsRow stays 32 in both, and the exact actions row is left to
    ''' UpdateExactActionsRowHeight.
    ''' </summary>
    Private Sub ConfigureEditorDensity(ByVal compact As Boolean)
        Dim detailRowHeight = If(compact, 31, 38)
        idleHelpRow.SetHeight(If(compact, 40, 48))
        For Each row In New ContextRow() {kindRow, viewRow, axisRow, firstExtremumRow, secondExtremumRow,
                                          offsetXRow, offsetYRow, textModeRow, levelDatumModeRow,
                                          levelDatumElevationRow}
            row.SetHeight(detailRowHeight)
        Next
        firstReferenceRow.SetHeight(If(compact, 34, 42))
        secondReferenceRow.SetHeight(If(compact, 34, 42))
        firstAnchorInfoRow.SetHeight(If(compact, 24, 28))
        secondAnchorInfoRow.SetHeight(If(compact, 24, 28))
        annotationTextRow.SetHeight(If(compact, 62, 72))
        bindingDetailsRow.SetHeight(32)
        advancedToggleRow.SetHeight(If(compact, 38, 42))
        advancedActionsRow.SetHeight(If(compact, 78, 84))

        Dim compactPadding = New Padding(3, 2, 3, 2)
        Dim regularPadding = New Padding(3, 4, 3, 4)
        For Each control In New Control() {kindInput, viewInput, axisInput, firstReferenceInput,
                                           firstExtremumInput, secondReferenceInput, secondExtremumInput,
                                           offsetXInput, offsetYInput, TextModeInput, AnnotationTextInput,
                                           LevelDatumModeInput, LevelDatumElevationInput}
            control.Margin = If(compact, compactPadding, regularPadding)
        Next
    End Sub

    ''' <summary>
    ''' Re-wraps the exact action buttons whenever their panel is resized.
    ''' </summary>
    Private Sub ExactActionsPanelSizeChanged(ByVal sender As Object, ByVal e As EventArgs)
        UpdateExactActionsRowHeight()
    End Sub

    ''' <summary>
    ''' Computes the row height by simulating a left-to-right wrapping layout of the visible buttons
    ''' over the available width. Example at width 350 with three buttons each 150 wide and 30 tall
    ''' including margins: the rows hold 150, then 300, then the third would reach 450, so it wraps;
    ''' the total is 30 + 30 = 60.
    ''' </summary>
    Private Sub UpdateExactActionsRowHeight()
        If exactActionsRow Is Nothing OrElse Not exactActionsRow.IntendedVisible Then Return

        ' Width falls back to the fields layout, then to a fixed width per layout mode, so the
        ' height can be computed before the panel has been laid out.
        Dim availableWidth = exactActionsPanel.ClientSize.Width
        If availableWidth <= 0 Then availableWidth = fieldsLayout.ClientSize.Width
        If availableWidth <= 0 Then availableWidth = If(layoutModeValue = ProjectionAnnotationPropertiesLayoutMode.LabCompact, 350, 570)
        Dim buttons = New List(Of Button)()
        If repickFirstIntendedVisible Then buttons.Add(repickFirstButton)
        If repickSecondIntendedVisible Then buttons.Add(repickSecondButton)
        If convertToSemanticIntendedVisible Then buttons.Add(convertToSemanticButton)
        ' With no visible buttons the row collapses to height 0; otherwise the height is at least
        ' 1.
        If buttons.Count = 0 Then
            exactActionsRow.SetHeight(0)
            Return
        End If

        Dim currentRowWidth = 0
        Dim currentRowHeight = 0
        Dim totalHeight = 0
        For Each button In buttons
            Dim buttonWidth = button.Width + button.Margin.Horizontal
            Dim buttonHeight = button.Height + button.Margin.Vertical
            ' The currentRowWidth > 0 check keeps the first button of a row on that row even if it
            ' alone is wider than the available width.
            If currentRowWidth > 0 AndAlso currentRowWidth + buttonWidth > availableWidth Then
                totalHeight += currentRowHeight
                currentRowWidth = 0
                currentRowHeight = 0
            End If
            currentRowWidth += buttonWidth
            currentRowHeight = Math.Max(currentRowHeight, buttonHeight)
        Next
        totalHeight += currentRowHeight
        exactActionsRow.SetHeight(Math.Max(1, totalHeight))
    End Sub

    ''' <summary>
    ''' Point.Empty moves the scroll position back to the top-left corner.
    ''' </summary>
    Private Sub ResetEditorScroll()
        If editorHost IsNot Nothing Then editorHost.AutoScrollPosition = Point.Empty
    End Sub

    ''' <summary>
    ''' Restores the controls only once the workspace reports that no pick stage is active.
    ''' </summary>
    Private Sub RestorePickControlsIfWorkspaceCancelled()
        If workspace.PickStage = ProjectionElementPickStage.None Then RestoreProjectionPickControls()
    End Sub

    ''' <summary>
    ''' Ends a pick capture. Without a capture, only the pending existing-repick is dropped.
    ''' Otherwise the reference lists are rebuilt before the snapshot is restored, so the captured
    ''' references have items to match. Values are restored inside synchronization, with
    ''' ExitSynchronization guaranteed by Finally, and the UI refresh, cancel event and
    ''' pending-input publication happen only after that.
    ''' </summary>
    Private Sub RestoreProjectionPickControls()
        If Not pickControlsCaptured Then
            activeExistingRepick = Nothing
            Return
        End If

        ' The flag is cleared first, so a nested call made while restoring takes the no-capture
        ' path.
        pickControlsCaptured = False
        EnterSynchronization()
        Try
            ReloadReferenceInputs()
            RestoreEditorInputSnapshotCore(pickInputSnapshot)
            For index = 0 To pickControls.Length - 1
                ' Only SnapModeInput gets its value back from the per-control arrays, since the
                ' editor snapshot does not cover it. Every captured control gets its enabled state
                ' back.
                If ReferenceEquals(pickControls(index), SnapModeInput) Then RestorePickControlValue(pickControls(index), pickControlValues(index))
                pickControls(index).Enabled = pickControlEnabledValues(index)
            Next
            ' Restores the dirty-input keys recorded at capture time, dropping any key changes
            ' made during the pick.
            pendingInputKeys = pickInputSnapshot.DirtyKeys
        Finally
            ExitSynchronization()
        End Try
        ClearProjectionPickCaptureState()
        activeExistingRepick = Nothing
        UpdateContextualUi()
        RaiseEvent ProjectionPickCancelled(Me, EventArgs.Empty)
        PublishPendingAnnotationInputChanged()
    End Sub

    ''' <summary>
    ''' Re-applies the enabled flags saved at capture without restoring values or ending the
    ''' capture.
    ''' </summary>
    Private Sub RestoreCapturedPickEnabledStates()
        If Not pickControlsCaptured Then Return
        For index = 0 To pickControls.Length - 1
            pickControls(index).Enabled = pickControlEnabledValues(index)
        Next
    End Sub

    ''' <summary>
    ''' After this, both restore methods find no capture and do not touch the controls.
    ''' </summary>
    Private Sub ClearProjectionPickCaptureState()
        pickControlsCaptured = False
        pickControls = Nothing
        pickControlEnabledValues = Nothing
        pickControlValues = Nothing
        pickInputSnapshot = Nothing
        pickPreferredExtremumOverride = Nothing
    End Sub

    ''' <summary>
    ''' The array is cloned, and the enabled flags and values are kept in parallel arrays with the
    ''' same indices as pickControls. Enabled states are read before the loop disables every
    ''' control, so the restore gets the pre-pick states.
    ''' </summary>
    Private Sub CaptureProjectionPickControls(ByVal controls As Control())
        pickControls = CType(controls.Clone(), Control())
        pickControlEnabledValues = pickControls.Select(Function(control) control.Enabled).ToArray()
        pickControlValues = pickControls.Select(Function(control) CapturePickControlValue(control)).ToArray()
        pickInputSnapshot = CaptureEditorInputSnapshot(pendingInputKeys)
        pickControlsCaptured = True
        For Each control In pickControls
            control.Enabled = False
        Next
    End Sub

    ''' <summary>
    ''' Captures every editor input plus the given dirty keys. Combo boxes always yield a
    ''' PickComboValue from CapturePickControlValue, so the casts hold. Numeric fields go through
    ''' ExactNumeric snapshots.
    ''' </summary>
    Private Function CaptureEditorInputSnapshot(ByVal keys As EditorInputKey) As EditorInputSnapshot
        Return New EditorInputSnapshot(
            CType(CapturePickControlValue(kindInput), PickComboValue),
            CType(CapturePickControlValue(viewInput), PickComboValue),
            CType(CapturePickControlValue(axisInput), PickComboValue),
            CType(CapturePickControlValue(firstReferenceInput), PickComboValue),
            CType(CapturePickControlValue(firstExtremumInput), PickComboValue),
            CType(CapturePickControlValue(secondReferenceInput), PickComboValue),
            CType(CapturePickControlValue(secondExtremumInput), PickComboValue),
            CType(CapturePickControlValue(TextModeInput), PickComboValue),
            AnnotationTextInput.Text,
            ExactNumeric(offsetXInput).CaptureSnapshot(),
            ExactNumeric(offsetYInput).CaptureSnapshot(),
            CType(CapturePickControlValue(LevelDatumModeInput), PickComboValue),
            ExactNumeric(LevelDatumElevationInput).CaptureSnapshot(),
            keys)
    End Function

    ''' <summary>
    ''' Full restore for callers outside a pick. It rejects Nothing, rebuilds the reference lists
    ''' first, restores the values and dirty keys inside synchronization, and then refreshes the
    ''' reset UI outside it.
    ''' </summary>
    Private Sub RestoreEditorInputSnapshot(ByVal snapshot As EditorInputSnapshot)
        If snapshot Is Nothing Then Throw New ArgumentNullException(NameOf(snapshot))
        EnterSynchronization()
        Try
            ReloadReferenceInputs()
            RestoreEditorInputSnapshotCore(snapshot)
            pendingInputKeys = snapshot.DirtyKeys
        Finally
            ExitSynchronization()
        End Try
        UpdateResetInputUi()
    End Sub

    ''' <summary>
    ''' Writes the values only. Callers must reload the reference lists, enter synchronization and
    ''' set pendingInputKeys themselves.
    ''' </summary>
    Private Sub RestoreEditorInputSnapshotCore(ByVal snapshot As EditorInputSnapshot)
        If snapshot Is Nothing Then Throw New ArgumentNullException(NameOf(snapshot))
        RestorePickControlValue(kindInput, snapshot.Kind)
        RestorePickControlValue(viewInput, snapshot.View)
        RestorePickControlValue(axisInput, snapshot.Axis)
        RestorePickControlValue(firstReferenceInput, snapshot.FirstReference)
        RestorePickControlValue(firstExtremumInput, snapshot.FirstExtremum)
        RestorePickControlValue(secondReferenceInput, snapshot.SecondReference)
        RestorePickControlValue(secondExtremumInput, snapshot.SecondExtremum)
        RestorePickControlValue(TextModeInput, snapshot.TextMode)
        AnnotationTextInput.Text = snapshot.Text
        ExactNumeric(offsetXInput).RestoreSnapshot(snapshot.OffsetX)
        ExactNumeric(offsetYInput).RestoreSnapshot(snapshot.OffsetY)
        RestorePickControlValue(LevelDatumModeInput, snapshot.DatumMode)
        ExactNumeric(LevelDatumElevationInput).RestoreSnapshot(snapshot.DatumValue)
    End Sub

    ''' <summary>
    ''' Reference combos store the SourceElementReference rather than the ReferenceItem, because
    ''' ReloadReferenceInputs creates new items each time and restore matches them through
    ''' ReferencesEqual. HadSelection records whether any index was selected. ExactNumericUpDown is
    ''' tested before NumericUpDown so it is captured as its snapshot. Any other unhandled control
    ''' yields Nothing.
    ''' </summary>
    Private Function CapturePickControlValue(ByVal control As Control) As Object
        Dim input = TryCast(control, ComboBox)
        If input IsNot Nothing Then
            Dim value = input.SelectedItem
            Dim reference = ReferenceEquals(input, firstReferenceInput) OrElse ReferenceEquals(input, secondReferenceInput)
            If reference Then
                Dim item = TryCast(value, ReferenceItem)
                value = If(item Is Nothing, Nothing, item.Reference)
            End If
            Return New PickComboValue(input.SelectedIndex >= 0, value, reference)
        End If
        Dim numeric = TryCast(control, ExactNumericUpDown)
        If numeric IsNot Nothing Then Return numeric.CaptureSnapshot()
        Dim updown = TryCast(control, NumericUpDown)
        If updown IsNot Nothing Then Return updown.Value
        Dim text = TryCast(control, TextBox)
        Return If(text Is Nothing, Nothing, CObj(text.Text))
    End Function

    ''' <summary>
    ''' Combo boxes go to the first item matching the stored value, or to -1 when nothing was
    ''' selected, the value is not a PickComboValue, or no item matches. Numeric controls change
    ''' only when the stored value has the matching type. A TextBox given a non-string value
    ''' receives Nothing.
    ''' </summary>
    Private Sub RestorePickControlValue(ByVal control As Control, ByVal value As Object)
        Dim input = TryCast(control, ComboBox)
        If input IsNot Nothing Then
            Dim pickValue = TryCast(value, PickComboValue)
            If pickValue Is Nothing OrElse Not pickValue.HadSelection Then
                input.SelectedIndex = -1
                Return
            End If
            For index = 0 To input.Items.Count - 1
                If pickValue.IsReference Then
                    Dim item = TryCast(input.Items(index), ReferenceItem)
                    Dim reference = TryCast(pickValue.Value, SourceElementReference)
                    If item IsNot Nothing AndAlso reference IsNot Nothing AndAlso ProjectionAnnotationEditing.ReferencesEqual(item.Reference, reference) Then
                        input.SelectedIndex = index
                        Return
                    End If
                ElseIf Object.Equals(input.Items(index), pickValue.Value) Then
                    input.SelectedIndex = index
                    Return
                End If
            Next
            input.SelectedIndex = -1
            Return
        End If

        Dim numeric = TryCast(control, ExactNumericUpDown)
        Dim snapshot = TryCast(value, ExactNumericSnapshot)
        If numeric IsNot Nothing AndAlso snapshot IsNot Nothing Then
            numeric.RestoreSnapshot(snapshot)
            Return
        End If
        Dim updown = TryCast(control, NumericUpDown)
        If updown IsNot Nothing AndAlso TypeOf value Is Decimal Then
            updown.Value = CDec(value)
            Return
        End If
        Dim text = TryCast(control, TextBox)
        If text IsNot Nothing Then text.Text = TryCast(value, String)
    End Sub

    ''' <summary>
    ''' In All selection mode every basis choice is offered. Otherwise only choices matching at
    ''' least one configured reference are offered, so an empty reference list yields no choices.
    ''' </summary>
    Private Function NewAnnotationChoices() As IEnumerable(Of ProjectionElementChoice)
        If workspace.Basis.Settings.SelectionMode = ProjectionSelectionMode.All Then Return workspace.Basis.Choices
        Dim references = workspace.Basis.Settings.References
        Return workspace.Basis.Choices.Where(Function(item) references.Any(Function(reference) item.MatchesReference(reference))).ToArray()
    End Function

    ''' <summary>
    ''' Both lists are rebuilt identically: basis choices captioned as group, colon, caption, then
    ''' draft bindings. The previous selection of each list is matched back by reference afterwards.
    ''' </summary>
    Private Sub ReloadReferenceInputs()
        Dim firstSelection = SelectedReferenceOrNothing(firstReferenceInput)
        Dim secondSelection = SelectedReferenceOrNothing(secondReferenceInput)

        firstReferenceInput.Items.Clear()
        secondReferenceInput.Items.Clear()
        For Each choice In NewAnnotationChoices()
            AddReferenceChoice(firstReferenceInput, choice.Reference, choice.GroupCaption & ": " & choice.Caption)
            AddReferenceChoice(secondReferenceInput, choice.Reference, choice.GroupCaption & ": " & choice.Caption)
        Next
        For Each binding In Draft.Bindings
            Dim caption As String = BindingReferenceCaption(binding.Reference)
            AddReferenceChoice(firstReferenceInput, binding.Reference, caption)
            AddReferenceChoice(secondReferenceInput, binding.Reference, caption)
        Next

        RestoreReferenceSelection(firstReferenceInput, firstSelection)
        RestoreReferenceSelection(secondReferenceInput, secondSelection)
        UpdateManualModelActions()
    End Sub

    ''' <summary>
    ''' A reference already in the list is skipped, so a binding whose reference is also a basis
    ''' choice keeps the first caption added.
    ''' </summary>
    Private Shared Sub AddReferenceChoice(ByVal input As ComboBox, ByVal reference As SourceElementReference, ByVal caption As String)
        For Each existing As Object In input.Items
            Dim item = TryCast(existing, ReferenceItem)
            If item IsNot Nothing AndAlso ProjectionAnnotationEditing.ReferencesEqual(item.Reference, reference) Then Return
        Next
        input.Items.Add(New ReferenceItem(reference, caption))
    End Sub

    Private Shared Function SelectedReferenceOrNothing(ByVal input As ComboBox) As SourceElementReference
        Dim item = TryCast(input.SelectedItem, ReferenceItem)
        Return If(item Is Nothing, Nothing, item.Reference)
    End Function

    ''' <summary>
    ''' Selects the item with the previous reference, or falls back to the first item when there is
    ''' no previous reference or it is gone. An empty list gets -1.
    ''' </summary>
    Private Shared Sub RestoreReferenceSelection(ByVal input As ComboBox, ByVal previous As SourceElementReference)
        If previous IsNot Nothing Then
            For index = 0 To input.Items.Count - 1
                Dim item = TryCast(input.Items(index), ReferenceItem)
                If item IsNot Nothing AndAlso ProjectionAnnotationEditing.ReferencesEqual(item.Reference, previous) Then
                    input.SelectedIndex = index
                    Return
                End If
            Next
        End If
        input.SelectedIndex = If(input.Items.Count = 0, -1, 0)
    End Sub

    ''' <summary>
    ''' Does nothing while a dimension drag is active or either reference is unselected. Both
    ''' references must be model representations; otherwise the thrown message is reported through
    ''' RaiseStatus as an error. The new dimension gets a Nothing id and the workspace default
    ''' offset for the chosen view and axis.
    ''' </summary>
    Private Sub AddDimensionFromControls()
        If activeDimensionDrag IsNot Nothing OrElse firstReferenceInput.SelectedIndex < 0 OrElse secondReferenceInput.SelectedIndex < 0 Then Return
        Try
            If Not (SelectedReference(firstReferenceInput).Representation = SourceRepresentation.Model AndAlso
                    SelectedReference(secondReferenceInput).Representation = SourceRepresentation.Model) Then
                Throw New InvalidOperationException("Ручной размер по габаритам доступен только для моделей.")
            End If
            Dim projectionValue = SelectedView()
            Dim axisValue = SelectedAxis()
            SetLinearDimensionById(
                Nothing,
                SelectedViewId(),
                projectionValue,
                axisValue,
                SelectedReference(firstReferenceInput),
                SelectedExtremum(firstExtremumInput),
                SelectedReference(secondReferenceInput),
                SelectedExtremum(secondExtremumInput),
                workspace.DefaultDimensionOffsetById(SelectedViewId(), projectionValue, axisValue),
                Nothing)
        Catch ex As Exception
            RaiseStatus(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same guards as AddDimensionFromControls, with one reference. The leader is placed at a fixed
    ''' paper offset, and blank text is replaced by the default caption.
    ''' </summary>
    Private Sub AddLeaderFromControls()
        If activeDimensionDrag IsNot Nothing OrElse firstReferenceInput.SelectedIndex < 0 Then Return
        Try
            If SelectedReference(firstReferenceInput).Representation <> SourceRepresentation.Model Then
                Throw New InvalidOperationException("Ручная выноска по габариту доступна только для модели.")
            End If
            SetLeaderById(
                Nothing,
                SelectedViewId(),
                SelectedView(),
                SelectedReference(firstReferenceInput),
                SelectedAxis(),
                SelectedExtremum(firstExtremumInput),
                New PaperPoint2(12.0R, 6.0R),
                If(String.IsNullOrWhiteSpace(AnnotationTextInput.Text), "Выноска", AnnotationTextInput.Text))
        Catch ex As Exception
            RaiseStatus(ex.Message, True)
        End Try
    End Sub

End Class
