' Builds the annotation editor card and the dimension-group card, fills the combo boxes with their
' fixed choices and defaults, and reacts to workspace notifications. On a workspace state change,
' a pending repick of an existing annotation is finished first if the workspace has returned to
' the same annotation. Finishing it restores the captured enabled states, reloads the reference
' inputs and the annotation list, and then lays the user's dirty input from a snapshot back over
' the reloaded values. Otherwise the group page or the annotation list is reloaded. Control values
' set in code are wrapped in Enter/ExitSynchronization, and UpdateContextualUi runs only after the
' wrapper is left.
Imports DalvaTec.DrawingCore
Partial Friend NotInheritable Class ProjectionAnnotationPropertiesControl
    Inherits UserControl
    Implements IProjectionAnnotationCanvasHost

    ''' <summary>
    ''' Creates a three-row card. Row 0 is a scrolling host holding the stacked field rows, row 1
    ''' holds the reset button, and row 2 holds the primary button. The handles returned for the
    ''' field rows are kept in fields for use by other members.
    ''' </summary>
    Private Function BuildEditorCard() As Panel
        Dim panel = modernStyle.CreateCard(10)
        panel.Dock = DockStyle.Fill

        editorLayout.Dock = DockStyle.Fill
        editorLayout.ColumnCount = 1
        editorLayout.RowCount = 3
        editorLayout.Margin = Padding.Empty
        ' Row 0 takes all remaining height. The other two rows use RowStyle instances held in
        ' fields, so their sizes can be changed later on the same objects without rebuilding the
        ' layout.
        editorLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        editorLayout.RowStyles.Add(editorResetRowStyle)
        editorLayout.RowStyles.Add(editorPrimaryRowStyle)

        editorHost.Dock = DockStyle.Fill
        editorHost.AutoScroll = True
        ' Top docking with AutoSize lets the field stack grow to its content height, and the
        ' AutoScroll host then scrolls once that height exceeds the visible area.
        fieldsLayout.Dock = DockStyle.Top
        fieldsLayout.AutoSize = True
        fieldsLayout.ColumnCount = 1
        fieldsLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))

        Dim idleHelp As New Label() With {
            .Text = "Нажмите «Новая», чтобы добавить аннотацию.",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = BridgeModernDialogStyle.MutedTextColor,
            .Padding = New Padding(3, 0, 3, 0)
        }
        ' Rows are appended in display order, and the last argument differs per row, for example
        ' 48 for this help text versus 38 for a plain combo.
        idleHelpRow = AddContextFullWidthRow(fieldsLayout, idleHelp, 48)

        kindRow = AddContextRow(fieldsLayout, "Тип", kindInput, 38)
        viewRow = AddContextRow(fieldsLayout, "Вид", viewInput, 38)
        axisRow = AddContextRow(fieldsLayout, "Ось", axisInput, 38)
        bindingDetailsRow = AddContextFullWidthRow(fieldsLayout, BuildBindingDetailsRow(), 32)
        firstReferenceRow = AddContextRow(fieldsLayout, "Первая модель", firstReferenceInput, 42)
        firstExtremumRow = AddContextRow(fieldsLayout, "Первая точка", firstExtremumInput, 38)
        secondReferenceRow = AddContextRow(fieldsLayout, "Вторая модель", secondReferenceInput, 42)
        secondExtremumRow = AddContextRow(fieldsLayout, "Вторая точка", secondExtremumInput, 38)
        ' The two anchor info labels are styled before they are placed in their own full-width
        ' rows.
        ConfigureAnchorInfoLabel(firstAnchorInfoLabel)
        ConfigureAnchorInfoLabel(secondAnchorInfoLabel)
        firstAnchorInfoRow = AddContextFullWidthRow(fieldsLayout, firstAnchorInfoLabel, 28)
        secondAnchorInfoRow = AddContextFullWidthRow(fieldsLayout, secondAnchorInfoLabel, 28)

        exactActionsPanel.Dock = DockStyle.Fill
        exactActionsPanel.WrapContents = True
        exactActionsPanel.AutoScroll = False
        exactActionsPanel.Margin = New Padding(0)
        exactActionsPanel.Controls.Add(repickFirstButton)
        exactActionsPanel.Controls.Add(repickSecondButton)
        exactActionsPanel.Controls.Add(convertToSemanticButton)
        ' The panel wraps its buttons, so the number of button lines depends on its width. Size
        ' changes are routed to ExactActionsPanelSizeChanged.
        AddHandler exactActionsPanel.SizeChanged, AddressOf ExactActionsPanelSizeChanged
        exactActionsRow = AddContextFullWidthRow(fieldsLayout, exactActionsPanel, 117)

        offsetXRow = AddContextRow(fieldsLayout, "Смещение X, мм", offsetXInput, 38)
        offsetYRow = AddContextRow(fieldsLayout, "Смещение Y вниз, мм", offsetYInput, 38)
        textModeRow = AddContextRow(fieldsLayout, "Режим текста", TextModeInput, 38)
        ' Multiline and vertical scrolling are set before the text box is added in its taller row,
        ' 72 against the usual 38.
        AnnotationTextInput.Multiline = True
        AnnotationTextInput.ScrollBars = ScrollBars.Vertical
        annotationTextRow = AddContextRow(fieldsLayout, "Текст", AnnotationTextInput, 72)
        levelDatumModeRow = AddContextRow(fieldsLayout, "Уровень отсчёта", LevelDatumModeInput, 38)
        levelDatumElevationRow = AddContextRow(fieldsLayout, "Нулевая отметка, м", LevelDatumElevationInput, 38)

        advancedToggleButton = ActionButton("Дополнительно: габариты модели", AddressOf ToggleAdvancedCreation, False, 245)
        advancedToggleRow = AddContextFullWidthRow(fieldsLayout, advancedToggleButton, 42)
        Dim advancedActionsPanel As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .WrapContents = True,
            .AutoScroll = False,
            .Margin = New Padding(0)
        }
        ' Each advanced action runs through RunDimensionDragUiAction. The Add methods are passed
        ' by AddressOf, while the pick starters are wrapped in lambdas.
        manualDimensionButton = ActionButton("Размер по габаритам модели", Sub() RunDimensionDragUiAction(AddressOf AddDimensionFromControls), False, 245)
        pickDimensionBoundsButton = ActionButton("Выбрать габариты на виде", Sub() RunDimensionDragUiAction(Sub() BeginDimensionPick()), False, 220)
        manualLeaderButton = ActionButton("Выноска по габариту модели", Sub() RunDimensionDragUiAction(AddressOf AddLeaderFromControls), False, 245)
        pickLeaderBoundsButton = ActionButton("Выбрать габарит на виде", Sub() RunDimensionDragUiAction(Sub() BeginLeaderPick()), False, 220)
        advancedActionsPanel.Controls.Add(manualDimensionButton)
        advancedActionsPanel.Controls.Add(pickDimensionBoundsButton)
        advancedActionsPanel.Controls.Add(manualLeaderButton)
        advancedActionsPanel.Controls.Add(pickLeaderBoundsButton)
        advancedActionsRow = AddContextFullWidthRow(fieldsLayout, advancedActionsPanel, 84)
        editorHost.Controls.Add(fieldsLayout)
        editorLayout.Controls.Add(editorHost, 0, 0)

        ' The width is measured from the caption in the control's current Font plus 24. A caption
        ' measuring 100 wide gives a 124-wide button.
        resetInputButton = ActionButton("Сбросить ввод", AddressOf ResetPendingInput, False, TextRenderer.MeasureText("Сбросить ввод", Font).Width + 24)
        resetInputButton.Height = 30
        resetInputButton.Margin = New Padding(6, 3, 0, 3)
        ' RightToLeft flow with no wrapping keeps the single reset button on the right edge of its
        ' row.
        Dim adaptiveActions As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False,
            .Margin = Padding.Empty
        }
        adaptiveActions.Controls.Add(resetInputButton)
        editorLayout.Controls.Add(adaptiveActions, 0, 1)

        ' The primary action goes through the same RunDimensionDragUiAction wrapper as the
        ' advanced and group actions.
        primaryActionButton = ActionButton("Применить изменения", Sub() RunDimensionDragUiAction(AddressOf RunPrimaryAction), True, 245)
        primaryActionButton.Dock = DockStyle.Fill
        primaryActionButton.Margin = New Padding(0, 6, 0, 0)
        editorLayout.Controls.Add(primaryActionButton, 0, 2)

        panel.Controls.Add(editorLayout)
        Return panel
    End Function

    ''' <summary>
    ''' Mirrors the editor card: a scrolling field host over a primary button whose row style is
    ''' held in a field. The card starts hidden.
    ''' </summary>
    Private Function BuildGroupPanel() As Panel
        Dim panel = modernStyle.CreateCard(10)
        panel.Dock = DockStyle.Fill
        panel.Visible = False

        groupLayout.Dock = DockStyle.Fill
        groupLayout.ColumnCount = 1
        groupLayout.RowCount = 2
        groupLayout.Margin = Padding.Empty
        groupLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        groupLayout.RowStyles.Add(groupPrimaryRowStyle)
        groupHost.Dock = DockStyle.Fill
        groupHost.AutoScroll = True
        groupFieldsLayout.Dock = DockStyle.Top
        groupFieldsLayout.AutoSize = True
        groupFieldsLayout.ColumnCount = 1
        groupFieldsLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))

        ' CheckOnClick toggles an item with one click. IntegralHeight off lets the list fill its
        ' docked cell exactly instead of snapping to whole item heights.
        GroupCandidatesInput.CheckOnClick = True
        GroupCandidatesInput.IntegralHeight = False
        ' Unlike the editor card, the handles of the group rows are not stored.
        AddContextFullWidthRow(groupFieldsLayout, GroupFieldBlock("Размеры группы", GroupCandidatesInput), 156)
        AddContextRow(groupFieldsLayout, "Опорный размер", GroupAnchorInput, 38)
        GroupOrderList.IntegralHeight = False
        GroupOrderList.FormattingEnabled = True
        ' The ordering block is a 24-high caption, a list that takes the remaining space, and a
        ' 36-high strip with the move buttons.
        Dim orderLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Margin = Padding.Empty
        }
        orderLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 24.0F))
        orderLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        orderLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 36.0F))
        orderLayout.Controls.Add(New Label() With {.Text = "Порядок размеров", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 0)
        GroupOrderList.Dock = DockStyle.Fill
        orderLayout.Controls.Add(GroupOrderList, 0, 1)
        Dim orderButtons As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .WrapContents = False,
            .Margin = Padding.Empty
        }
        ' The argument is the move direction: -1 moves the selected member up the order and 1
        ' moves it down.
        groupUpButton = ActionButton("Выше", Sub() MoveGroupMember(-1), False, 76)
        groupDownButton = ActionButton("Ниже", Sub() MoveGroupMember(1), False, 76)
        orderButtons.Controls.Add(groupUpButton)
        orderButtons.Controls.Add(groupDownButton)
        orderLayout.Controls.Add(orderButtons, 0, 2)
        AddContextFullWidthRow(groupFieldsLayout, orderLayout, 160)
        AddContextRow(groupFieldsLayout, "Расположение", GroupModeInput, 38)
        AddContextRow(groupFieldsLayout, "Направление", GroupDirectionInput, 38)
        AddContextRow(groupFieldsLayout, "Шаг на бумаге, мм", GroupSpacingInput, 38)
        groupHost.Controls.Add(groupFieldsLayout)
        groupLayout.Controls.Add(groupHost, 0, 0)

        applyGroupButton = ActionButton("Применить группу", Sub() RunDimensionDragUiAction(AddressOf ApplyDimensionGroup), True, 245)
        applyGroupButton.Dock = DockStyle.Fill
        applyGroupButton.Margin = Padding.Empty
        groupLayout.Controls.Add(applyGroupButton, 0, 1)

        panel.Controls.Add(groupLayout)
        Return panel
    End Function

    ''' <summary>
    ''' Stacks a 24-high caption over the given control and sets the control's own Dock to Fill,
    ''' changing the passed-in control.
    ''' </summary>
    Private Shared Function GroupFieldBlock(caption As String, control As Control) As Control
        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Margin = Padding.Empty
        }
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 24.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        layout.Controls.Add(New Label() With {
            .Text = caption,
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft
        }, 0, 0)
        control.Dock = DockStyle.Fill
        layout.Controls.Add(control, 0, 1)
        Return layout
    End Function

    ''' <summary>
    ''' Puts the summary label in a stretching column next to the toggle button.
    ''' </summary>
    Private Function BuildBindingDetailsRow() As Control
        BindingDetailsSummaryLabel.Dock = DockStyle.Fill
        BindingDetailsSummaryLabel.AutoEllipsis = True
        BindingDetailsSummaryLabel.TextAlign = ContentAlignment.MiddleLeft
        BindingDetailsSummaryLabel.ForeColor = BridgeModernDialogStyle.MutedTextColor
        BindingDetailsSummaryLabel.Margin = New Padding(3, 0, 3, 0)

        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Margin = Padding.Empty
        }
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        ' The width of the button column is read once, at build time, as the button width plus 4.
        ' A 28-wide button gives a 32 column, so the button's width must already be set before
        ' this runs.
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, BindingDetailsToggleButton.Width + 4))
        layout.Controls.Add(BindingDetailsSummaryLabel, 0, 0)
        layout.Controls.Add(BindingDetailsToggleButton, 1, 0)
        Return layout
    End Function

    ''' <summary>
    ''' Order matters: every combo is styled, formatters are attached, and the items are filled
    ''' before any SelectedIndex is assigned. An index set on an empty combo would be out of range.
    ''' </summary>
    Private Sub ConfigureCombos()
        For Each combo In {kindInput, viewInput, axisInput, SnapModeInput, firstReferenceInput, firstExtremumInput,
                           secondReferenceInput, secondExtremumInput, TextModeInput, LevelDatumModeInput,
                           GroupSelectorInput, GroupAnchorInput, GroupModeInput, GroupDirectionInput}
            modernStyle.ConfigureCombo(combo, False)
        Next
        viewInput.FormattingEnabled = True
        AddHandler viewInput.Format, AddressOf FormatProjectionView
        firstExtremumInput.FormattingEnabled = True
        secondExtremumInput.FormattingEnabled = True
        AddHandler firstExtremumInput.Format, AddressOf FormatSemanticExtremum
        AddHandler secondExtremumInput.Format, AddressOf FormatSemanticExtremum
        LevelDatumModeInput.FormattingEnabled = True
        AddHandler LevelDatumModeInput.Format, AddressOf FormatLevelDatumMode

        kindInput.Items.AddRange(New Object() {"Размер", "Выноска", "Отметка уровня", "Текст"})
        ' Counts the non-canonical entries per projection kind so duplicates can be numbered.
        Dim viewOccurrences As New Dictionary(Of ProjectionKind, Integer)()
        For Each item In workspace.Basis.Settings.Views
            ' A bridge-plan drawing offers only Top views, and every other view is skipped.
            If workspace.Basis.Settings.Kind = ProjectionDrawingKind.BridgePlan AndAlso item.View <> ProjectionKind.Top Then Continue For
            ' A view is canonical when its id matches the canonical id for its kind, compared
            ' ordinally. A canonical view keeps occurrence 0, while the first and second
            ' non-canonical Top views get 1 and 2.
            Dim isCanonical = String.Equals(item.ViewId, SheetViewIdentity.CanonicalId(item.View), StringComparison.Ordinal)
            Dim occurrence As Integer = 0
            If Not isCanonical Then
                viewOccurrences.TryGetValue(item.View, occurrence)
                occurrence += 1
                viewOccurrences(item.View) = occurrence
            End If
            ' Disabled views are still listed, and the enabled flag goes into both captions and
            ' into the choice.
            viewInput.Items.Add(New ViewChoice(item.ViewId, item.View, item.Enabled, item.SectionMode,
                                               ViewChoiceCaption(item.View, isCanonical, occurrence, item.Enabled),
                                               ViewChoiceCompactCaption(item.View, isCanonical, occurrence, item.Enabled)))
        Next
        axisInput.Items.AddRange(New Object() {SemanticAxis.X, SemanticAxis.Y, SemanticAxis.Z})
        SnapModeInput.Items.AddRange(New Object() {"Точки геометрии", "Габариты элемента"})
        ' The snap mode combo is populated and later set to index 0, but it stays hidden.
        SnapModeInput.Visible = False
        firstExtremumInput.Items.AddRange(New Object() {SemanticExtremum.Minimum, SemanticExtremum.Maximum})
        secondExtremumInput.Items.AddRange(New Object() {SemanticExtremum.Minimum, SemanticExtremum.Maximum})
        TextModeInput.Items.AddRange(New Object() {"Автоматически", "Без текста", "Заданный текст"})
        LevelDatumModeInput.Items.AddRange(New Object() {ProjectionLevelDatumMode.Absolute,
                                                         ProjectionLevelDatumMode.Relative})
        GroupModeInput.Items.AddRange(New Object() {
            New GroupModeItem(ProjectionDimensionGroupMode.Line, "В линию"),
            New GroupModeItem(ProjectionDimensionGroupMode.Stair, "Лесенкой")
        })

        ReloadReferenceInputs()
        ConfigureOffset(offsetXInput)
        ConfigureOffset(offsetYInput)
        ' Committed values are loaded as both a double and a decimal, zero for the offsets.
        ExactNumeric(offsetXInput).LoadCommitted(0.0, 0D)
        ExactNumeric(offsetYInput).LoadCommitted(0.0, 0D)
        kindInput.SelectedIndex = 0
        ' This assumes at least one view survived the filter above, because index 0 does not exist
        ' in an empty list.
        viewInput.SelectedIndex = 0
        axisInput.SelectedIndex = 0
        SnapModeInput.SelectedIndex = 0
        firstExtremumInput.SelectedIndex = 0
        ' The first point defaults to Minimum and the second to Maximum, so a new dimension spans
        ' the full extent by default.
        secondExtremumInput.SelectedIndex = 1
        TextModeInput.SelectedIndex = 0
        ConfigureDatumElevation(LevelDatumElevationInput)
        ExactNumeric(LevelDatumElevationInput).LoadCommitted(0.0, 0D)
        ' The items are enum values, so the default is chosen by value rather than by index.
        LevelDatumModeInput.SelectedItem = ProjectionLevelDatumMode.Absolute
        ConfigureGroupSpacing(GroupSpacingInput)
        ' Group spacing on paper starts at 7 mm.
        ExactNumeric(GroupSpacingInput).LoadCommitted(7.0, 7D)
        GroupModeInput.SelectedIndex = 0

        ' Reference lists can be empty, so index 0 is set only when an item exists.
        If firstReferenceInput.Items.Count > 0 Then firstReferenceInput.SelectedIndex = 0
        If secondReferenceInput.Items.Count > 0 Then secondReferenceInput.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Ignored once the control is disposed. Any exception is shown as a status message and not
    ''' rethrown.
    ''' </summary>
    Private Sub WorkspaceStateChanged(sender As Object, e As EventArgs)
        If disposedValue Then Return
        Try
            ' A completed repick commit takes priority and ends the handling here, so neither the
            ' group page nor the list is reloaded a second time.
            If TryCompleteExistingRepickCommit() Then
                RaiseEvent CanvasInvalidated(Me, EventArgs.Empty)
                Return
            End If
            RestorePickControlsIfWorkspaceCancelled()
            If dimensionsPageActive Then
                ' After a group mutation, the group it targeted is reselected and the context is
                ' marked handled. Without a mutation, the selector is reloaded only when the user
                ' has no unsaved group input, so their edits are not overwritten.
                If groupMutationContext IsNot Nothing Then
                    Dim committedId = groupMutationContext.TargetGroupId
                    groupMutationContext.Handled = True
                    ReloadGroupSelector(committedId)
                ElseIf Not groupInputDirty Then
                    ReloadGroupSelector(loadedGroupId)
                End If
                UpdateGroupPageUi()
                RaiseEvent CanvasInvalidated(Me, EventArgs.Empty)
                Return
            End If
            ' Leaves creation mode, and collapses the advanced section, once the annotation being
            ' created exists in the workspace.
            If creationMode AndAlso AnnotationExists(workspace.CurrentAnnotationId) Then
                creationMode = False
                advancedExpanded = False
            End If
            ' The second argument is True only when no dimension-offset apply is in progress, that
            ' is, when the depth counter is 0.
            ReloadAnnotationList(workspace.CurrentAnnotationId, dimensionOffsetApplyDepth = 0)
            RaiseEvent CanvasInvalidated(Me, EventArgs.Empty)
        Catch ex As Exception
            RaiseStatus(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' All five conditions must hold. Repick acceptance must be on, a context must exist, no pick
    ''' stage may be active, the current annotation must be the repick target (ordinal id match),
    ''' and the draft must still hold that annotation in the matching collection.
    ''' </summary>
    Private Function TryCompleteExistingRepickCommit() As Boolean
        Dim context = activeExistingRepick
        If Not acceptingExistingRepick OrElse
           context Is Nothing OrElse
           workspace.PickStage <> ProjectionElementPickStage.None OrElse
           Not String.Equals(workspace.CurrentAnnotationId, context.AnnotationId, StringComparison.Ordinal) OrElse
           Not ExistingRepickMatchesCurrentDraft(context) Then
            Return False
        End If
        ' The captured enabled states are restored and the capture state cleared before listeners
        ' are told the pick has ended.
        RestoreCapturedPickEnabledStates()
        ClearProjectionPickCaptureState()
        RaiseEvent ProjectionPickCancelled(Me, EventArgs.Empty)
        RunSynchronized(Sub() ReloadReferenceInputs())
        ' Reloading the list with the target id resets the fields, so the snapshot overlay must
        ' come after it or the user's edits would be lost.
        ReloadAnnotationList(context.AnnotationId, True)
        OverlayExistingRepickPayload(context)
        existingRepickCommitObserved = True
        Return True
    End Function

    ''' <summary>
    ''' Looks for the annotation id only in the collection for the repick kind, skipping null
    ''' entries. An unknown kind never matches.
    ''' </summary>
    Private Function ExistingRepickMatchesCurrentDraft(context As ExistingRepickContext) As Boolean
        Select Case context.Kind
            Case ExistingRepickKind.Dimension
                Return Draft.Dimensions.Any(Function(x) x IsNot Nothing AndAlso String.Equals(x.Id, context.AnnotationId, StringComparison.Ordinal))
            Case ExistingRepickKind.Leader
                Return Draft.Leaders.Any(Function(x) x IsNot Nothing AndAlso String.Equals(x.Id, context.AnnotationId, StringComparison.Ordinal))
            Case ExistingRepickKind.LevelMark
                Return Draft.LevelMarks.Any(Function(x) x IsNot Nothing AndAlso String.Equals(x.Id, context.AnnotationId, StringComparison.Ordinal))
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Only inputs marked dirty in the snapshot are restored. The pending key set is then replaced
    ''' by exactly the restored keys. For a Leader with OffsetX, Text and DatumMode dirty, OffsetX
    ''' and Text are kept and DatumMode is dropped.
    ''' </summary>
    Private Sub OverlayExistingRepickPayload(context As ExistingRepickContext)
        Dim snapshot = context.InputSnapshot
        Dim dirtyKeys = snapshot.DirtyKeys
        Dim preservedKeys = EditorInputKey.None
        EnterSynchronization()
        Try
            If HasEditorInputKey(dirtyKeys, EditorInputKey.OffsetX) Then
                ExactNumeric(offsetXInput).RestoreSnapshot(snapshot.OffsetX)
                preservedKeys = preservedKeys Or EditorInputKey.OffsetX
            End If
            If HasEditorInputKey(dirtyKeys, EditorInputKey.OffsetY) Then
                ExactNumeric(offsetYInput).RestoreSnapshot(snapshot.OffsetY)
                preservedKeys = preservedKeys Or EditorInputKey.OffsetY
            End If

            Select Case context.Kind
                Case ExistingRepickKind.Dimension
                    Dim dimensionValue = Draft.Dimensions.FirstOrDefault(Function(x) x IsNot Nothing AndAlso
                                                                               String.Equals(x.Id, context.AnnotationId, StringComparison.Ordinal))
                    If dimensionValue IsNot Nothing Then
                        ' Restores a reference and its point only when the opposite witness of the
                        ' repicked dimension is still empty.
                        RestoreOppositeDimensionPayload(context, dimensionValue, snapshot, dirtyKeys, preservedKeys)
                    End If
                    Dim textKeys = EditorInputKey.TextMode Or EditorInputKey.Text
                    ' If either text key is dirty, both the text mode and the text are restored.
                    ' Only the bits that were actually dirty are recorded as preserved.
                    If (dirtyKeys And textKeys) <> 0 Then
                        RestorePickControlValue(TextModeInput, snapshot.TextMode)
                        AnnotationTextInput.Text = snapshot.Text
                        preservedKeys = preservedKeys Or (dirtyKeys And textKeys)
                    End If
                Case ExistingRepickKind.Leader
                    If HasEditorInputKey(dirtyKeys, EditorInputKey.Text) Then
                        AnnotationTextInput.Text = snapshot.Text
                        preservedKeys = preservedKeys Or EditorInputKey.Text
                    End If
                Case ExistingRepickKind.LevelMark
                    Dim datumKeys = EditorInputKey.DatumMode Or EditorInputKey.DatumValue
                    ' Same rule for the datum: either dirty key restores both the mode and the
                    ' elevation.
                    If (dirtyKeys And datumKeys) <> 0 Then
                        RestorePickControlValue(LevelDatumModeInput, snapshot.DatumMode)
                        ExactNumeric(LevelDatumElevationInput).RestoreSnapshot(snapshot.DatumValue)
                        preservedKeys = preservedKeys Or (dirtyKeys And datumKeys)
                    End If
            End Select
            pendingInputKeys = preservedKeys
        Finally
            ExitSynchronization()
        End Try
        ' Runs outside the synchronization scope so the refreshed UI reflects the restored values.
        UpdateContextualUi()
    End Sub

    ''' <summary>
    ''' Repicking one terminal can leave the other witness empty in the draft. In that case the
    ''' other terminal's reference and point are refilled from the snapshot, if they were dirty.
    ''' </summary>
    Private Sub RestoreOppositeDimensionPayload(context As ExistingRepickContext,
                                                dimensionValue As ProjectionLinearDimensionIntent,
                                                snapshot As EditorInputSnapshot,
                                                originalKeys As EditorInputKey,
                                                ByRef restoredKeys As EditorInputKey)
        If Not context.DimensionTerminal.HasValue Then Return
        ' A repick of the First terminal checks the second witness. Any other terminal value
        ' checks the first witness.
        If context.DimensionTerminal.Value = ProjectionDimensionTerminal.First Then
            If dimensionValue.SecondWitness Is Nothing Then
                RestoreDimensionSemanticInput(secondReferenceInput, snapshot.SecondReference, EditorInputKey.SecondReference, originalKeys, restoredKeys)
                RestoreDimensionSemanticInput(secondExtremumInput, snapshot.SecondExtremum, EditorInputKey.SecondExtremum, originalKeys, restoredKeys)
            End If
        ElseIf dimensionValue.FirstWitness Is Nothing Then
            RestoreDimensionSemanticInput(firstReferenceInput, snapshot.FirstReference, EditorInputKey.FirstReference, originalKeys, restoredKeys)
            RestoreDimensionSemanticInput(firstExtremumInput, snapshot.FirstExtremum, EditorInputKey.FirstExtremum, originalKeys, restoredKeys)
        End If
    End Sub

    ''' <summary>
    ''' Restores a single control only when its key was dirty, and adds that key to the caller's
    ''' preserved set through ByRef.
    ''' </summary>
    Private Sub RestoreDimensionSemanticInput(input As Control,
                                              value As PickComboValue,
                                              key As EditorInputKey,
                                              originalKeys As EditorInputKey,
                                              ByRef restoredKeys As EditorInputKey)
        If Not HasEditorInputKey(originalKeys, key) Then Return
        RestorePickControlValue(input, value)
        restoredKeys = restoredKeys Or key
    End Sub

    ''' <summary>
    ''' True when any bit of key is set in keys.
    ''' </summary>
    Private Shared Function HasEditorInputKey(keys As EditorInputKey, key As EditorInputKey) As Boolean
        Return (keys And key) <> EditorInputKey.None
    End Function

    ''' <summary>
    ''' Reloads the reference inputs inside synchronization, then refreshes the contextual UI. On
    ''' failure, a canvas invalidation is attempted with its own errors swallowed, the status is
    ''' reported, and the exception is rethrown.
    ''' </summary>
    Private Sub WorkspaceBasisChanged(sender As Object, e As EventArgs)
        Try
            EnterSynchronization()
            Try
                ReloadReferenceInputs()
            Finally
                ExitSynchronization()
            End Try
            UpdateContextualUi()
        Catch ex As Exception
            Try
                RaiseEvent CanvasInvalidated(Me, EventArgs.Empty)
            Catch
            End Try
            RaiseStatus(ex.Message, True)
            Throw
        End Try
    End Sub

End Class
