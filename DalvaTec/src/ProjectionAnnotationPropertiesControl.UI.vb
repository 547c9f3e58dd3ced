' Drives the dimension-group part of the annotation editor and the input-tracking plumbing around
' it. It shows hover tooltips on group item lists and reorders group members while keeping the
' anchor slot fixed. It validates the ordered member list and hands it to the workspace to create,
' replace or ungroup a group. Every editor change sets dirty flags (per-field bits in
' pendingInputKeys, or groupInputDirty), refreshes the reset row and command UI, and publishes a
' pending-input notification. Membership changes delay that notification through a BeginInvoke
' posted on GroupCandidatesInput. It also starts new annotations, runs the primary action for the
' current state, and supplies captions for views and enum-backed combo items.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows.Forms
Imports Topomatic.Cad.Foundation
Imports DalvaTec.DrawingCore
Imports DalvaTec.DrawingView
Imports DalvaTec.DrawingCanvas
Partial Friend NotInheritable Class ProjectionAnnotationPropertiesControl
    Inherits UserControl
    Implements IProjectionAnnotationCanvasHost

    ''' <summary>
    ''' Caches the control, index and text of the item whose tooltip is set, so SetToolTip runs only
    ''' when the hovered item changes, not on every mouse move inside the same row.
    ''' </summary>
    Private Sub GroupItemListMouseMove(sender As Object, e As MouseEventArgs)
        If disposedValue Then Return

        Dim listControl = TryCast(sender, ListBox)
        If listControl Is Nothing Then Return

        ' IndexFromPoint returns -1 when the pointer is off every item, for example below the last
        ' row of a short list, so the range test clears the tooltip there.
        Dim index = listControl.IndexFromPoint(e.Location)
        If index < 0 OrElse index >= listControl.Items.Count Then
            ClearGroupItemToolTip()
            Return
        End If

        Dim itemText = listControl.GetItemText(listControl.Items(index))
        If String.IsNullOrEmpty(itemText) Then
            ClearGroupItemToolTip()
            Return
        End If

        ' Moving within the same row of the same list with unchanged text keeps the current
        ' tooltip as it is.
        If ReferenceEquals(groupItemToolTipControl, listControl) _
            AndAlso groupItemToolTipIndex = index _
            AndAlso String.Equals(groupItemToolTipText, itemText, StringComparison.Ordinal) Then
            Return
        End If

        ' RemoveAll first, so at most one list carries tooltip text at a time.
        groupItemToolTip.RemoveAll()
        groupItemToolTip.SetToolTip(listControl, itemText)
        groupItemToolTipControl = listControl
        groupItemToolTipIndex = index
        groupItemToolTipText = itemText
    End Sub

    Private Sub GroupItemListMouseLeave(sender As Object, e As EventArgs)
        ClearGroupItemToolTip()
    End Sub

    ''' <summary>
    ''' Tests this control's own Visible, not the sender's, so the tooltip and its cache are dropped
    ''' when the panel hides.
    ''' </summary>
    Private Sub GroupItemToolTipOwnerVisibleChanged(sender As Object, e As EventArgs)
        If Not Visible Then ClearGroupItemToolTip()
    End Sub

    ''' <summary>
    ''' Resetting the index to -1 and the text to Nothing forces the next mouse move to set the
    ''' tooltip again.
    ''' </summary>
    Private Sub ClearGroupItemToolTip()
        groupItemToolTip.RemoveAll()
        groupItemToolTipControl = Nothing
        groupItemToolTipIndex = -1
        groupItemToolTipText = Nothing
    End Sub

    ''' <summary>
    ''' The cached tooltip text may no longer match the reformatted captions, so it is cleared
    ''' before the list reformats its items.
    ''' </summary>
    Private Sub RefreshGroupOrderCaptions()
        ClearGroupItemToolTip()
        DirectCast(GroupOrderList, GroupOrderListBox).RefreshFormattedItems()
    End Sub

    ''' <summary>
    ''' delta is the step in list positions, for example -1 for up and +1 for down. With four items,
    ''' the second selected and delta -1, the target is 0, and the move is refused when an anchor is
    ''' selected.
    ''' </summary>
    Private Sub MoveGroupMember(delta As Integer)
        If workspace.PickStage <> ProjectionElementPickStage.None Then Return
        Dim sourceIndex = GroupOrderList.SelectedIndex
        Dim targetIndex = sourceIndex + delta
        If sourceIndex < 0 OrElse targetIndex < 0 OrElse targetIndex >= GroupOrderList.Items.Count Then Return
        ' While an anchor is selected, position 0 is reserved for it: it can neither move nor be
        ' displaced. ApplyDimensionGroup requires the anchor to match the first item.
        If HasSelectedGroupAnchor() AndAlso (sourceIndex = 0 OrElse targetIndex = 0) Then Return
        Dim item = GroupOrderList.Items(sourceIndex)
        GroupOrderList.Items.RemoveAt(sourceIndex)
        GroupOrderList.Items.Insert(targetIndex, item)
        GroupOrderList.SelectedIndex = targetIndex
        ' The order changed, so the anchor choices are rebuilt, keeping the current
        ' groupAnchorKey.
        RebuildGroupAnchorItems(groupAnchorKey)
        RefreshGroupOrderCaptions()
        MarkGroupInputDirty()
    End Sub

    Private Sub GroupOrderSelectionChanged(sender As Object, e As EventArgs)
        If IsSynchronizing Then Return
        UpdateGroupCommandUi()
    End Sub

    Private Sub GroupModeChanged(sender As Object, e As EventArgs)
        If IsSynchronizing Then Return
        UpdateGroupModeUi()
        MarkGroupInputDirty()
    End Sub

    Private Sub GroupPersistentInputChanged(sender As Object, e As EventArgs)
        If IsSynchronizing Then Return
        MarkGroupInputDirty()
    End Sub

    Private Sub UpdateGroupModeUi()
        UpdateGroupCommandUi()
    End Sub

    ''' <summary>
    ''' Any non-negative sign, including 0, selects the +1 entry; for example -3 selects -1.
    ''' Rebuilding inside RunSynchronized keeps handlers that check IsSynchronizing from treating
    ''' the refill as user input.
    ''' </summary>
    Private Sub UpdateGroupDirectionItems(normalSign As Integer)
        RunSynchronized(
            Sub()
                GroupDirectionInput.Items.Clear()
                GroupDirectionInput.Items.Add(New GroupDirectionItem(1, "Справа или сверху"))
                GroupDirectionInput.Items.Add(New GroupDirectionItem(-1, "Слева или снизу"))
                SelectGroupDirection(If(normalSign >= 0, 1, -1))
            End Sub)
    End Sub

    ''' <summary>
    ''' With nothing selected, Line mode is the fallback.
    ''' </summary>
    Private Function SelectedGroupMode() As ProjectionDimensionGroupMode
        Dim item = TryCast(GroupModeInput.SelectedItem, GroupModeItem)
        Return If(item IsNot Nothing, item.Value, ProjectionDimensionGroupMode.Line)
    End Function

    ''' <summary>
    ''' With nothing selected, the sign defaults to +1.
    ''' </summary>
    Private Function SelectedGroupNormalSign() As Integer
        Dim item = TryCast(GroupDirectionInput.SelectedItem, GroupDirectionItem)
        Return If(item IsNot Nothing, item.Value, 1)
    End Function

    ''' <summary>
    ''' Linear search by value. If no item matches, the current selection stays as it is.
    ''' </summary>
    Private Sub SelectGroupMode(value As ProjectionDimensionGroupMode)
        For index = 0 To GroupModeInput.Items.Count - 1
            If DirectCast(GroupModeInput.Items(index), GroupModeItem).Value = value Then
                GroupModeInput.SelectedIndex = index
                Return
            End If
        Next
    End Sub

    Private Sub SelectGroupDirection(value As Integer)
        For index = 0 To GroupDirectionInput.Items.Count - 1
            If DirectCast(GroupDirectionInput.Items(index), GroupDirectionItem).Value = value Then
                GroupDirectionInput.SelectedIndex = index
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Publishes right away, unlike MarkGroupMembershipDirty, which delays the publish through the
    ''' posted queue.
    ''' </summary>
    Private Sub MarkGroupInputDirty()
        groupInputDirty = True
        UpdateResetInputUi()
        UpdateGroupCommandUi()
        PublishPendingAnnotationInputChanged()
    End Sub

    Private Sub MarkGroupMembershipDirty()
        groupInputDirty = True
        UpdateResetInputUi()
        UpdateGroupCommandUi()
        QueueGroupMembershipNotification()
    End Sub

    ''' <summary>
    ''' The queued flag merges repeated membership changes into one publish per posted callback.
    ''' </summary>
    Private Sub QueueGroupMembershipNotification()
        If disposedValue OrElse IsDisposed OrElse groupMembershipNotificationQueued Then Return
        groupMembershipNotificationQueued = True
        ScheduleGroupMembershipNotification()
    End Sub

    ''' <summary>
    ''' BeginInvoke needs a window handle. Until GroupCandidatesInput has one, the request waits on
    ''' HandleCreated and resumes from GroupCandidatesHandleCreated.
    ''' </summary>
    Private Sub ScheduleGroupMembershipNotification()
        If disposedValue OrElse IsDisposed OrElse Not groupMembershipNotificationQueued Then Return
        If Not GroupCandidatesInput.IsHandleCreated Then
            HookGroupMembershipHandleCreated()
            Return
        End If

        ' The HandleCreated hook is removed before posting, so a later handle creation does not
        ' schedule a second callback for the same request.
        UnhookGroupMembershipHandleCreated()
        Try
            GroupCandidatesInput.BeginInvoke(
            New MethodInvoker(AddressOf CompleteGroupMembershipNotification))
        Catch ex As InvalidOperationException
            If Not disposedValue AndAlso Not IsDisposed Then
                HookGroupMembershipHandleCreated()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The flag prevents the same HandleCreated handler from being attached twice.
    ''' </summary>
    Private Sub HookGroupMembershipHandleCreated()
        If groupMembershipHandleCreatedHooked _
            OrElse disposedValue OrElse IsDisposed Then
            Return
        End If
        AddHandler GroupCandidatesInput.HandleCreated,
            AddressOf GroupCandidatesHandleCreated
        groupMembershipHandleCreatedHooked = True
    End Sub

    Private Sub UnhookGroupMembershipHandleCreated()
        If Not groupMembershipHandleCreatedHooked Then Return
        RemoveHandler GroupCandidatesInput.HandleCreated,
            AddressOf GroupCandidatesHandleCreated
        groupMembershipHandleCreatedHooked = False
    End Sub

    Private Sub GroupCandidatesHandleCreated(sender As Object, e As EventArgs)
        UnhookGroupMembershipHandleCreated()
        ScheduleGroupMembershipNotification()
    End Sub

    ''' <summary>
    ''' Runs later on the UI thread. It checks disposal and the flag again, then clears the flag
    ''' before publishing so that a change made during the publish can queue a new notification.
    ''' </summary>
    Private Sub CompleteGroupMembershipNotification()
        If disposedValue OrElse IsDisposed OrElse Not groupMembershipNotificationQueued Then Return
        groupMembershipNotificationQueued = False
        PublishPendingAnnotationInputChanged()
    End Sub

    ''' <summary>
    ''' Sets the flag to either value, for example false after a load, and publishes right away.
    ''' </summary>
    Private Sub SetGroupInputDirty(value As Boolean)
        groupInputDirty = value
        UpdateResetInputUi()
        UpdateGroupCommandUi()
        PublishPendingAnnotationInputChanged()
    End Sub

    ''' <summary>
    ''' Checks run in this order: no drag or pick, no pending annotation input, at least two
    ''' members, all available and sharing the first item's ViewId, View and Orientation, anchor
    ''' equal to the first item, then spacing. Validation failures throw InvalidOperationException
    ''' with a user-facing message, and the workspace is not touched.
    ''' </summary>
    Private Sub ApplyDimensionGroup()
        If activeDimensionDrag IsNot Nothing OrElse workspace.PickStage <> ProjectionElementPickStage.None Then Return
        If pendingInputKeys <> EditorInputKey.None Then
            RaiseStatus("Сначала примените или сбросьте ввод аннотации.", True)
            Return
        End If

        ' Member keys are passed in the current list order, so the on-screen order becomes the
        ' group order.
        Dim dimensionKeys = GroupOrderList.Items.Cast(Of GroupDimensionItem)() _
            .Select(Function(item) item.DimensionKey) _
            .ToArray()
        If dimensionKeys.Length < 2 Then Throw New InvalidOperationException("Выберите не менее двух доступных размеров.")
        Dim reference = DirectCast(GroupOrderList.Items(0), GroupDimensionItem)
        For Each item As GroupDimensionItem In GroupOrderList.Items
            If Not item.IsAvailable Then Throw New InvalidOperationException("Размер недоступен на текущем листе.")
            If Not String.Equals(item.ViewId, reference.ViewId, StringComparison.Ordinal) OrElse
               item.View <> reference.View OrElse
               item.Orientation <> reference.Orientation Then
                Throw New InvalidOperationException("Размеры группы должны иметь один вид и ориентацию.")
            End If
        Next

        Dim anchorItem = TryCast(GroupAnchorInput.SelectedItem, GroupDimensionItem)
        If anchorItem Is Nothing OrElse Not anchorItem.IsAvailable _
            OrElse Not String.Equals(reference.DimensionKey, anchorItem.DimensionKey, StringComparison.Ordinal) Then
            Throw New InvalidOperationException("Выберите доступный опорный размер.")
        End If

        Dim mode = SelectedGroupMode()
        ' Only Stair mode reads spacing. Line mode passes 0.
        Dim spacing = 0.0R
        If mode = ProjectionDimensionGroupMode.Stair Then
            spacing = ExactNumeric(GroupSpacingInput).CaptureExactValue("Шаг группы")
            ' NaN, infinities, zero and negative values are rejected. Focus goes back to the
            ' spacing box before the throw.
            If Double.IsNaN(spacing) OrElse Double.IsInfinity(spacing) OrElse spacing <= 0.0R Then
                FocusGroupSpacing()
                Throw New InvalidOperationException("Шаг размерной лесенки должен быть положительным.")
            End If
        End If

        Dim normalSign = SelectedGroupNormalSign()
        ' An empty loadedGroupId means no group is loaded, so a new one is created. Otherwise the
        ' loaded group is replaced in place.
        Dim isCreate = String.IsNullOrEmpty(loadedGroupId)
        ' The "N" format gives 32 hex digits without hyphens.
        Dim groupId = If(isCreate, Guid.NewGuid().ToString("N"), loadedGroupId)
        Dim mutationContext = New DimensionGroupMutationContext(groupId, False)
        ' The context sits in a field only while the workspace call runs, so notifications raised
        ' during the call can find it and mark it Handled. Finally clears it even when the call
        ' throws.
        groupMutationContext = mutationContext
        Try
            Dim created = If(isCreate,
                             workspace.CreateDimensionGroup(groupId, mode, normalSign, spacing, dimensionKeys),
                             workspace.ReplaceDimensionGroup(groupId, mode, normalSign, spacing, dimensionKeys))
            ' If the workspace reports no change, or nothing handled the resulting notification,
            ' the selector is reloaded here so the UI still shows the group's state.
            If Not created OrElse Not mutationContext.Handled Then ReloadGroupSelector(groupId)
        Finally
            groupMutationContext = Nothing
        End Try
    End Sub

    Private Sub FocusGroupSpacing()
        ' First() throws if GroupSpacingInput has no TextBox child. The text is selected even when
        ' the box cannot take focus.
        Dim spacingText = GroupSpacingInput.Controls.OfType(Of TextBox)().First()
        If spacingText.CanFocus Then spacingText.Focus()
        spacingText.SelectAll()
    End Sub

    ''' <summary>
    ''' Does nothing during a pick, with no loaded group, or when TryAllowEditorStateReplacement
    ''' refuses. The context carries no group id and a true flag, unlike the one used by apply.
    ''' </summary>
    Private Sub UngroupSelectedGroup()
        If workspace.PickStage <> ProjectionElementPickStage.None Then Return
        If String.IsNullOrEmpty(loadedGroupId) OrElse Not TryAllowEditorStateReplacement() Then Return
        Dim mutationContext = New DimensionGroupMutationContext(Nothing, True)
        groupMutationContext = mutationContext
        Try
            If Not workspace.UngroupDimensionGroup(loadedGroupId) OrElse Not mutationContext.Handled Then ReloadGroupSelector(Nothing)
        Finally
            groupMutationContext = Nothing
        End Try
    End Sub

    Private Sub BeginNewAnnotation()
        If Not TryAllowEditorStateReplacement() Then Return
        ' Read before CancelProjectionPick, which may change pickControlsCaptured.
        ' ProjectionPickCancelled is raised here only when no pick controls were captured
        ' beforehand.
        Dim wasCapturing = pickControlsCaptured
        CancelProjectionPick()
        If Not wasCapturing Then RaiseEvent ProjectionPickCancelled(Me, EventArgs.Empty)
        ' This snapshot is what ResetPendingInput restores while in creation mode.
        creationEntrySnapshot = CaptureEditorInputSnapshot(EditorInputKey.None)
        creationMode = True
        advancedExpanded = False
        bindingDetailsExpanded = False
        bindingDetailsSelectionId = Nothing
        ' Synchronization wraps the selection clear so handlers that check IsSynchronizing ignore
        ' it. The workspace id is changed without notification.
        EnterSynchronization()
        Try
            annotationList.ClearSelected()
            workspace.SetCurrentAnnotationIdWithoutNotification(Nothing)
        Finally
            ExitSynchronization()
        End Try
        UpdateExactControls(Nothing, Nothing, Nothing)
        UpdateContextualUi()
        ResetEditorScroll()
        RaiseStatus(String.Empty, False)
        RaiseEvent CanvasInvalidated(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Only works in creation mode and while no pick is running.
    ''' </summary>
    Private Sub ToggleAdvancedCreation()
        If Not creationMode OrElse workspace.PickStage <> ProjectionElementPickStage.None Then Return
        advancedExpanded = Not advancedExpanded
        UpdateContextualUi()
    End Sub

    ''' <summary>
    ''' Only works in the LabCompact layout with an annotation loaded. The scroll is reset because
    ''' the editor height changes.
    ''' </summary>
    Private Sub ToggleBindingDetails()
        If layoutModeValue <> ProjectionAnnotationPropertiesLayoutMode.LabCompact OrElse
           String.IsNullOrEmpty(CurrentAnnotationId) Then Return
        bindingDetailsExpanded = Not bindingDetailsExpanded
        UpdateContextualUi()
        ResetEditorScroll()
    End Sub

    ''' <summary>
    ''' Does nothing during a drag and acts as Cancel during a pick. In creation mode it starts the
    ''' pick for the chosen kind (0 dimension, 1 leader, 2 level mark, 3 free text; other indices do
    ''' nothing). Otherwise it applies the edited fields.
    ''' </summary>
    Private Sub RunPrimaryAction()
        If activeDimensionDrag IsNot Nothing Then Return
        If workspace.PickStage <> ProjectionElementPickStage.None Then
            CancelProjectionPick()
            RaiseStatus("Выбор отменён.", False)
            RaiseEvent CanvasInvalidated(Me, EventArgs.Empty)
            Return
        End If

        If creationMode Then
            Select Case kindInput.SelectedIndex
                Case 0
                    BeginExactDimensionPick()
                Case 1
                    BeginExactLeaderPick()
                Case 2
                    BeginExactLevelMarkPick()
                Case 3
                    BeginFreeTextPick()
            End Select
            Return
        End If

        ApplySelectedFields()
    End Sub

    Private Sub ContextInputChanged(sender As Object, e As EventArgs)
        If IsSynchronizing Then Return
        ' Any sender other than kindInput is counted as a text-mode change. Only a kind change
        ' resets the scroll.
        MarkPendingInput(If(ReferenceEquals(sender, kindInput), EditorInputKey.Kind, EditorInputKey.TextMode))
        UpdateContextualUi()
        If ReferenceEquals(sender, kindInput) Then
            ResetEditorScroll()
        End If
        PublishPendingAnnotationInputChanged()
    End Sub

    Private Sub LevelDatumModeChanged(sender As Object, e As EventArgs)
        If IsSynchronizing Then Return
        MarkPendingInput(EditorInputKey.DatumMode)
        ' Switching to Absolute sets the elevation field to 0.
        If SelectedLevelDatumMode() = ProjectionLevelDatumMode.Absolute Then
            ExactNumeric(LevelDatumElevationInput).SetEditedValue(0D)
        End If
        UpdateContextualUi()
        PublishPendingAnnotationInputChanged()
    End Sub

    ''' <summary>
    ''' Maps the sender to its pending-input bit. A sender not listed here returns early without
    ''' marking or publishing.
    ''' </summary>
    Private Sub PersistentInputChanged(sender As Object, e As EventArgs)
        If IsSynchronizing Then Return
        Dim inputKey As EditorInputKey
        If ReferenceEquals(sender, viewInput) Then
            inputKey = EditorInputKey.View
        ElseIf ReferenceEquals(sender, axisInput) Then
            inputKey = EditorInputKey.Axis
        ElseIf ReferenceEquals(sender, firstReferenceInput) Then
            inputKey = EditorInputKey.FirstReference
        ElseIf ReferenceEquals(sender, firstExtremumInput) Then
            inputKey = EditorInputKey.FirstExtremum
        ElseIf ReferenceEquals(sender, secondReferenceInput) Then
            inputKey = EditorInputKey.SecondReference
        ElseIf ReferenceEquals(sender, secondExtremumInput) Then
            inputKey = EditorInputKey.SecondExtremum
        ElseIf ReferenceEquals(sender, AnnotationTextInput) Then
            inputKey = EditorInputKey.Text
        ElseIf ReferenceEquals(sender, offsetXInput) Then
            inputKey = EditorInputKey.OffsetX
        ElseIf ReferenceEquals(sender, offsetYInput) Then
            inputKey = EditorInputKey.OffsetY
        ElseIf ReferenceEquals(sender, LevelDatumElevationInput) Then
            inputKey = EditorInputKey.DatumValue
        Else
            Return
        End If
        MarkPendingInput(inputKey)
        PublishPendingAnnotationInputChanged()
    End Sub

    ''' <summary>
    ''' Keys are bit flags, so repeated edits gather into one set; for example Text then OffsetX
    ''' gives Text Or OffsetX. None is ignored.
    ''' </summary>
    Private Sub MarkPendingInput(key As EditorInputKey)
        If key = EditorInputKey.None Then Return
        pendingInputKeys = pendingInputKeys Or key
        UpdateResetInputUi()
    End Sub

    Private Sub UpdateResetInputUi()
        If resetInputButton Is Nothing Then Return
        Dim hasPendingInput = HasPendingAnnotationInput
        ' The reset row is 36 high while input is pending and collapses to 0 otherwise. The button
        ' stays disabled during a pick.
        editorResetRowStyle.Height = If(hasPendingInput, 36.0F, 0.0F)
        resetInputButton.Visible = hasPendingInput
        resetInputButton.Enabled = hasPendingInput AndAlso workspace.PickStage = ProjectionElementPickStage.None
    End Sub

    ''' <summary>
    ''' Creation mode restores the snapshot taken in BeginNewAnnotation. If there is no snapshot, it
    ''' does nothing. Edit mode reloads the selected annotation instead.
    ''' </summary>
    Private Sub ResetPendingInput()
        If Not HasPendingAnnotationInput OrElse workspace.PickStage <> ProjectionElementPickStage.None Then Return
        If creationMode Then
            If creationEntrySnapshot Is Nothing Then Return
            RestoreEditorInputSnapshot(creationEntrySnapshot)
            UpdateContextualUi()
            PublishPendingAnnotationInputChanged()
        Else
            LoadSelectedAnnotation()
        End If
    End Sub

    Private Sub FormatProjectionView(sender As Object, e As ListControlConvertEventArgs)
        Dim choice = TryCast(e.ListItem, ViewChoice)
        If choice IsNot Nothing Then e.Value = choice.Caption
    End Sub

    Private Shared Function ViewChoiceCaption(
        view As ProjectionKind,
        canonical As Boolean,
        ordinal As Integer,
        isEnabled As Boolean) As String

        ' Non-canonical views get the "Дополнительный" prefix, the lower-cased base caption and
        ' the ordinal. For example Top with ordinal 2 gives "Дополнительный вид сверху 2". "
        ' (отключён)" is appended when the view is disabled.
        Dim caption = If(
            canonical,
            ProjectionViewCaption(view),
            "Дополнительный " & ProjectionViewCaption(view).ToLowerInvariant() & " " &
            ordinal.ToString(CultureInfo.CurrentCulture))
        Return caption & If(isEnabled, "", " (отключён)")
    End Function

    Private Shared Function ViewChoiceCompactCaption(
        view As ProjectionKind,
        canonical As Boolean,
        ordinal As Integer,
        isEnabled As Boolean) As String

        ' Canonical views return the full caption with no disabled suffix. For example a disabled
        ' extra Left view with ordinal 1 gives "Доп. 1 слева (откл.)".
        If canonical Then Return ProjectionViewCaption(view)

        Dim positionName As String
        Select Case view
            Case ProjectionKind.Front
                positionName = "спереди"
            Case ProjectionKind.Top
                positionName = "сверху"
            Case ProjectionKind.Left
                positionName = "слева"
            Case Else
                positionName = ProjectionViewCaption(view).ToLowerInvariant()
        End Select
        Dim caption = "Доп. " & ordinal.ToString(CultureInfo.CurrentCulture) & " " &
                      positionName
        Return caption & If(isEnabled, "", " (откл.)")
    End Function

    Private Function CompactProjectionViewCaption(
        viewId As String,
        view As ProjectionKind) As String

        ' Looks up the view by exact ViewId among the current viewInput items. If no item matches,
        ' it falls back to the full caption for the kind.
        Dim choice = viewInput.Items.Cast(Of Object)().OfType(Of ViewChoice)() _
            .FirstOrDefault(Function(item) String.Equals(
                item.ViewId, viewId, StringComparison.Ordinal))
        If choice IsNot Nothing Then Return choice.CompactCaption
        Return ProjectionViewCaption(view)
    End Function

    Private Shared Function ProjectionViewCaption(
        value As ProjectionKind) As String

        Select Case value
            Case ProjectionKind.Front
                Return "Главный вид"
            Case ProjectionKind.Top
                Return "Вид сверху"
            Case ProjectionKind.Left
                Return "Вид слева"
            ' Kinds without a Russian caption show their enum name.
            Case Else
                Return value.ToString()
        End Select
    End Function

    ''' <summary>
    ''' Values with no matching case leave e.Value untouched, so the default formatting applies.
    ''' </summary>
    Private Sub FormatSemanticExtremum(sender As Object, e As ListControlConvertEventArgs)
        If TypeOf e.ListItem IsNot SemanticExtremum Then Return
        Select Case CType(e.ListItem, SemanticExtremum)
            Case SemanticExtremum.Minimum
                e.Value = "Минимум"
            Case SemanticExtremum.Maximum
                e.Value = "Максимум"
        End Select
    End Sub

    Private Sub FormatLevelDatumMode(sender As Object, e As ListControlConvertEventArgs)
        If TypeOf e.ListItem IsNot ProjectionLevelDatumMode Then Return
        Select Case CType(e.ListItem, ProjectionLevelDatumMode)
            Case ProjectionLevelDatumMode.Absolute
                e.Value = "Абсолютная"
            Case ProjectionLevelDatumMode.Relative
                e.Value = "От заданного нуля"
        End Select
    End Sub

    Friend Function AnnotationExists(annotationId As String) As Boolean
        ' An empty or Nothing id returns False. Otherwise all four annotation collections in Draft
        ' are searched for the id.
        If String.IsNullOrEmpty(annotationId) Then Return False
        Return Draft.Dimensions.Any(Function(item) item.Id = annotationId) OrElse
               Draft.Leaders.Any(Function(item) item.Id = annotationId) OrElse
               Draft.LevelMarks.Any(Function(item) item.Id = annotationId) OrElse
               Draft.FreeTexts.Any(Function(item) item.Id = annotationId)
    End Function
End Class
