' Manages the dimension-group page of the annotation properties control: it switches between the
' annotation list and the group editor, fills the group selector from Draft.DimensionGroups, and
' builds the candidate, order and anchor lists for the chosen group. Candidates come from the
' preview's live dimension catalog only while that preview still matches Draft; stored members
' missing from it are shown as unavailable. The fields loadedGroupId, groupViewIdValue,
' groupViewValue, groupOrientationValue and groupAnchorKey hold the group being edited and are
' shared by the loaders and the check/anchor handlers. Control updates made by code run between
' EnterSynchronization and ExitSynchronization, so handlers that test IsSynchronizing ignore them.
' Page or group changes first pass TryAllowEditorStateReplacement.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Windows.Forms
Imports DalvaTec.DrawingCore

Partial Friend NotInheritable Class ProjectionAnnotationPropertiesControl
    Inherits UserControl
    Implements IProjectionAnnotationCanvasHost

    ''' <summary>
    ''' The checkbox already shows the new value when this runs. If a replacement is refused or
    ''' SetAutomaticDimensions throws, the box is put back to Draft.ShowAutomaticDimensions.
    ''' </summary>
    Private Sub AutomaticDimensionsChanged(sender As Object, e As EventArgs)
        If IsSynchronizing Then Return
        If Not TryAllowEditorStateReplacement() Then
            EnterSynchronization()
            ' The revert runs under synchronization so the Checked change does not re-enter this
            ' handler.
            Try : automaticDimensionsInput.Checked = Draft.ShowAutomaticDimensions : Finally : ExitSynchronization() : End Try
            Return
        End If
        Try
            SetAutomaticDimensions(automaticDimensionsInput.Checked)
        Catch ex As Exception
            EnterSynchronization()
            Try : automaticDimensionsInput.Checked = Draft.ShowAutomaticDimensions : Finally : ExitSynchronization() : End Try
            ' After reverting, the exception text is reported through RaiseStatus instead of being
            ' rethrown.
            RaiseStatus(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing when the annotation page is already active. While a pick is in progress, or
    ''' when the editor refuses replacement, the page stays and only the UI is refreshed.
    ''' </summary>
    Private Sub ShowAnnotationsPage()
        If Not dimensionsPageActive Then Return
        If workspace.PickStage <> ProjectionElementPickStage.None OrElse Not TryAllowEditorStateReplacement() Then
            UpdateGroupPageUi()
            Return
        End If
        dimensionsPageActive = False
        ' The annotation list is reloaded around the workspace's current annotation so the editor
        ' reopens on it.
        ReloadAnnotationList(workspace.CurrentAnnotationId, False)
        UpdateGroupPageUi()
    End Sub

    ''' <summary>
    ''' Mirrors ShowAnnotationsPage. Entering the page always opens the new-group entry, because
    ''' ReloadGroupSelector gets Nothing.
    ''' </summary>
    Private Sub ShowDimensionsPage()
        If dimensionsPageActive Then Return
        If workspace.PickStage <> ProjectionElementPickStage.None OrElse Not TryAllowEditorStateReplacement() Then
            UpdateGroupPageUi()
            Return
        End If
        dimensionsPageActive = True
        ReloadGroupSelector(Nothing)
        UpdateGroupPageUi()
    End Sub

    ''' <summary>
    ''' Returns early until the page buttons and group panel exist. The annotation-side controls and
    ''' the group-side controls get opposite visibility from dimensionsPageActive.
    ''' </summary>
    Private Sub UpdateGroupPageUi()
        If annotationsPageButton Is Nothing OrElse groupPanel Is Nothing Then Return
        ' The candidate tooltip belongs to the group page, so it is cleared when that page is
        ' hidden.
        If Not dimensionsPageActive Then ClearGroupItemToolTip()
        annotationList.Visible = Not dimensionsPageActive
        GroupSelectorInput.Visible = dimensionsPageActive
        For Each annotationCommandButton In New Button() {newAnnotationButton, deleteAnnotationButton, undoButton, redoButton}
            annotationCommandButton.Visible = Not dimensionsPageActive
        Next
        For Each groupCommandButton In New Button() {newGroupButton, resetGroupButton, ungroupButton}
            groupCommandButton.Visible = dimensionsPageActive
        Next
        editorCard.Visible = Not dimensionsPageActive
        groupPanel.Visible = dimensionsPageActive
        If dimensionsPageActive Then groupPanel.BringToFront() Else editorCard.BringToFront()
        ' Only the button for the inactive page is enabled, and neither is enabled while a pick is
        ' in progress.
        annotationsPageButton.Enabled = dimensionsPageActive AndAlso workspace.PickStage = ProjectionElementPickStage.None
        dimensionsPageButton.Enabled = Not dimensionsPageActive AndAlso workspace.PickStage = ProjectionElementPickStage.None
        UpdateListCommandLayout()
        UpdateGroupCommandUi()
    End Sub

    ''' <summary>
    ''' Returns until applyGroupButton exists. An active pick stage disables every group command.
    ''' Reset needs unsaved edits, and ungroup needs a stored group to be loaded.
    ''' </summary>
    Private Sub UpdateGroupCommandUi()
        If applyGroupButton Is Nothing Then Return
        Dim groupCommandBusy As Boolean = workspace.PickStage <> ProjectionElementPickStage.None
        newGroupButton.Enabled = Not groupCommandBusy
        resetGroupButton.Enabled = Not groupCommandBusy AndAlso groupInputDirty
        ungroupButton.Enabled = Not groupCommandBusy AndAlso Not String.IsNullOrEmpty(loadedGroupId)
        applyGroupButton.Enabled = Not groupCommandBusy
        GroupSelectorInput.Enabled = Not groupCommandBusy
        GroupCandidatesInput.Enabled = Not groupCommandBusy
        GroupAnchorInput.Enabled = Not groupCommandBusy
        GroupOrderList.Enabled = Not groupCommandBusy
        GroupModeInput.Enabled = Not groupCommandBusy
        ' A selected anchor sits at index 0 of the order list (see GroupAnchorChanged), so it
        ' can't move and nothing can pass above it. Example with an anchor and 3 items: index 0
        ' has both buttons off; index 1 has up off (1 > 1 is false) and down on; index 2 has up on
        ' and down off.
        Dim anchorOffset As Integer = If(HasSelectedGroupAnchor(), 1, 0)
        groupUpButton.Enabled = Not groupCommandBusy AndAlso GroupOrderList.SelectedIndex > anchorOffset
        groupDownButton.Enabled = Not groupCommandBusy AndAlso GroupOrderList.SelectedIndex >= anchorOffset AndAlso
                                  GroupOrderList.SelectedIndex < GroupOrderList.Items.Count - 1
        Dim stairMode As Boolean = SelectedGroupMode() = ProjectionDimensionGroupMode.Stair
        ' Direction needs Stair mode and a fixed orientation, because the direction items are
        ' built from that orientation; spacing only needs Stair mode.
        GroupDirectionInput.Enabled = Not groupCommandBusy AndAlso stairMode AndAlso groupOrientationValue.HasValue
        GroupSpacingInput.Enabled = Not groupCommandBusy AndAlso stairMode
    End Sub

    ''' <summary>
    ''' When the change is refused, the selector is set back to loadedGroupId under synchronization,
    ''' so it keeps showing the group still being edited.
    ''' </summary>
    Private Sub GroupSelectorChanged(sender As Object, e As EventArgs)
        If IsSynchronizing Then Return
        Dim item = TryCast(GroupSelectorInput.SelectedItem, GroupSelectorItem)
        Dim key = If(item Is Nothing, Nothing, item.GroupId)
        If workspace.PickStage <> ProjectionElementPickStage.None OrElse Not TryAllowEditorStateReplacement() Then
            RunSynchronized(Sub() SelectGroupSelectorItem(loadedGroupId))
            Return
        End If
        LoadGroupInput(key)
    End Sub

    Private Sub BeginNewGroup()
        If workspace.PickStage <> ProjectionElementPickStage.None OrElse Not TryAllowEditorStateReplacement() Then Return
        ReloadGroupSelector(Nothing)
    End Sub

    ''' <summary>
    ''' Reloads the loaded group from Draft, dropping unsaved edits. Nothing happens during a
    ''' dimension drag or a pick.
    ''' </summary>
    Private Sub ResetGroupInput()
        If activeDimensionDrag IsNot Nothing OrElse workspace.PickStage <> ProjectionElementPickStage.None Then Return
        LoadGroupInput(loadedGroupId)
    End Sub

    ''' <summary>
    ''' Index 0 is always the new-group entry with a Nothing id. Stored groups follow in Draft order
    ''' and are numbered from 1 by position, so their captions shift when an earlier group is
    ''' removed.
    ''' </summary>
    Private Sub ReloadGroupSelector(preferredGroupId As String)
        EnterSynchronization()
        Try
            GroupSelectorInput.Items.Clear()
            GroupSelectorInput.Items.Add(New GroupSelectorItem(Nothing, "Новая группа"))
            Dim ordinal As Integer = 1
            For Each group In Draft.DimensionGroups
                GroupSelectorInput.Items.Add(New GroupSelectorItem(group.GroupId, "Группа " + ordinal.ToString(CultureInfo.CurrentCulture)))
                ordinal += 1
            Next
            ' A preferred id that is not found leaves the new-group entry selected.
            SelectGroupSelectorItem(preferredGroupId)
            Dim selectedItem = TryCast(GroupSelectorInput.SelectedItem, GroupSelectorItem)
            LoadGroupInputCore(If(selectedItem Is Nothing, Nothing, selectedItem.GroupId))
        Finally
            ExitSynchronization()
        End Try
        ' The dirty flag and UI are reset after synchronization ends, so these updates behave like
        ' user-visible state.
        SetGroupInputDirty(False)
        UpdateGroupPageUi()
    End Sub

    ''' <summary>
    ''' Leaves the selector list as it is and loads whichever item actually got selected, so an
    ''' unknown id falls back to a new group.
    ''' </summary>
    Private Sub LoadGroupInput(groupId As String)
        EnterSynchronization()
        Try
            SelectGroupSelectorItem(groupId)
            Dim selectedGroupItem = TryCast(GroupSelectorInput.SelectedItem, GroupSelectorItem)
            LoadGroupInputCore(If(selectedGroupItem Is Nothing, Nothing, selectedGroupItem.GroupId))
        Finally
            ExitSynchronization()
        End Try
        SetGroupInputDirty(False)
        UpdateGroupPageUi()
    End Sub

    Private Sub SelectGroupSelectorItem(groupId As String)
        ' Starts at the new-group entry and then scans from index 1, comparing ids ordinally.
        GroupSelectorInput.SelectedIndex = 0
        If groupId Is Nothing Then Return
        For index As Integer = 1 To GroupSelectorInput.Items.Count - 1
            Dim item = DirectCast(GroupSelectorInput.Items(index), GroupSelectorItem)
            If String.Equals(item.GroupId, groupId, StringComparison.Ordinal) Then
                GroupSelectorInput.SelectedIndex = index
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fills the editing fields from the group, or clears them when there is none. Candidates
    ''' appear in this order: manual dimensions found in the live catalog (sorted), then basic
    ''' automatic dimensions in their fixed order, then stored members missing from the catalog. It
    ''' then checks the members, fills the order list in stored order, and restores the anchor,
    ''' mode, spacing and direction.
    ''' </summary>
    Private Sub LoadGroupInputCore(groupId As String)
        ClearGroupItemToolTip()
        Dim group = Draft.DimensionGroups.FirstOrDefault(Function(item) String.Equals(item.GroupId, groupId, StringComparison.Ordinal))
        ' loadedGroupId is set before any captions are built, because DimensionCandidateCaption
        ' compares owners against it.
        loadedGroupId = If(group Is Nothing, Nothing, group.GroupId)
        groupViewIdValue = If(group Is Nothing, Nothing, group.ViewId)
        groupViewValue = If(group Is Nothing, New ProjectionKind?(), New ProjectionKind?(group.View))
        groupOrientationValue = If(group Is Nothing, New ProjectionDimensionOrientation?(), New ProjectionDimensionOrientation?(group.Orientation))
        groupAnchorKey = If(group Is Nothing, Nothing, group.AnchorDimensionKey)
        ' The catalog is Nothing when the preview is stale. In that case only stale members of the
        ' loaded group become candidates.
        Dim catalog = CurrentLiveDimensionCatalog()
        Dim liveCatalogByKey As New Dictionary(Of String, ProjectionDimensionCatalogEntry)(StringComparer.Ordinal)
        If catalog IsNot Nothing Then
            For Each catalogEntry In catalog.Entries
                If IsGroupCatalogCandidate(catalogEntry) Then liveCatalogByKey(catalogEntry.DimensionKey) = catalogEntry
            Next
        End If
        ' A key listed in several groups maps to the last such group in Draft order.
        Dim ownerByMember As New Dictionary(Of String, String)(StringComparer.Ordinal)
        For Each existingGroup In Draft.DimensionGroups
            For Each memberKey In existingGroup.MemberDimensionKeys
                ownerByMember(memberKey) = existingGroup.GroupId
            Next
        Next
        GroupCandidatesInput.Items.Clear()
        Dim liveItemsByKey As New Dictionary(Of String, GroupDimensionItem)(StringComparer.Ordinal)
        Dim manualOrdinalByKey As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        Dim liveCatalogEntries As New List(Of ProjectionDimensionCatalogEntry)
        For dimensionIndex As Integer = 0 To Draft.Dimensions.Count - 1
            Dim intent As ProjectionLinearDimensionIntent = Draft.Dimensions(dimensionIndex)
            Dim dimensionKey As String = "user:" + intent.AnnotationId
            ' Ordinals are 1-based positions in Draft.Dimensions and become "Размер N" captions.
            ' Add requires each AnnotationId to be distinct.
            manualOrdinalByKey.Add(dimensionKey, dimensionIndex + 1)
            Dim liveEntry As ProjectionDimensionCatalogEntry = Nothing
            If liveCatalogByKey.TryGetValue(dimensionKey, liveEntry) Then liveCatalogEntries.Add(liveEntry)
        Next
        ' OrderBy and ThenBy are stable, so entries that tie on view, view id and orientation keep
        ' their Draft order.
        Dim orderedLiveEntries As List(Of ProjectionDimensionCatalogEntry) =
            liveCatalogEntries.OrderBy(Function(entry) entry.View) _
                .ThenBy(Function(entry) entry.ViewId, StringComparer.Ordinal) _
                .ThenBy(Function(entry) entry.Orientation).ToList()
        ' Automatic entries are appended after the sorted manual ones in
        ' BasicAutomaticDimensionKeyOrder and are not sorted.
        For Each automaticDimensionKey In BasicAutomaticDimensionKeyOrder
            Dim catalogEntry As ProjectionDimensionCatalogEntry = Nothing
            If liveCatalogByKey.TryGetValue(automaticDimensionKey, catalogEntry) Then orderedLiveEntries.Add(catalogEntry)
        Next
        For Each liveEntry In orderedLiveEntries
            Dim ownerGroupId As String = Nothing
            ownerByMember.TryGetValue(liveEntry.DimensionKey, ownerGroupId)
            Dim item As GroupDimensionItem = New GroupDimensionItem(liveEntry.DimensionKey, liveEntry.ViewId, liveEntry.View,
                                                                       liveEntry.Orientation, liveEntry.IsAvailable, ownerGroupId,
                                                                       DimensionCandidateCaption(liveEntry.DimensionKey, liveEntry.ViewId,
                                                                            liveEntry.View, liveEntry.Orientation, liveEntry.IsAvailable,
                                                                            ownerGroupId, manualOrdinalByKey, 0))
            liveItemsByKey.Add(item.DimensionKey, item)
            GroupCandidatesInput.Items.Add(item)
        Next
        ' A member missing from the live catalog gets an unavailable item that uses the group's
        ' own view and orientation. Its fallback ordinal is its 1-based place in the group, so a
        ' missing second member with no manual ordinal is captioned "Размер 2 (сохранённый)".
        If group IsNot Nothing Then
            For index As Integer = 0 To group.MemberDimensionKeys.Count - 1
                Dim key As String = group.MemberDimensionKeys(index)
                If liveItemsByKey.ContainsKey(key) Then Continue For
                Dim ownerGroupId As String = Nothing
                ownerByMember.TryGetValue(key, ownerGroupId)
                Dim staleItem As GroupDimensionItem = New GroupDimensionItem(key, group.ViewId, group.View, group.Orientation,
                                                                               False, ownerGroupId,
                                                                               DimensionCandidateCaption(key, group.ViewId, group.View,
                                                                                    group.Orientation, False, ownerGroupId,
                                                                                    manualOrdinalByKey, index + 1))
                liveItemsByKey.Add(key, staleItem)
                GroupCandidatesInput.Items.Add(staleItem)
            Next
            For candidateIndex As Integer = 0 To GroupCandidatesInput.Items.Count - 1
                Dim item = DirectCast(GroupCandidatesInput.Items(candidateIndex), GroupDimensionItem)
                ' Checks exactly the stored members. For a new group the list was just rebuilt, so
                ' nothing is checked.
                GroupCandidatesInput.SetItemChecked(candidateIndex, group.MemberDimensionKeys.Contains(item.DimensionKey, StringComparer.Ordinal))
            Next
        End If
        GroupOrderList.Items.Clear()
        If group IsNot Nothing Then
            For Each memberKey In group.MemberDimensionKeys
                ' After the stale loop every member key is in liveItemsByKey, so the indexer finds
                ' it. The order list shares item instances with the candidate list.
                GroupOrderList.Items.Add(liveItemsByKey(memberKey))
            Next
        End If
        ' Anchor choices are built from the order list, so they must be filled after it.
        RebuildGroupAnchorItems(groupAnchorKey)
        ' A new group defaults to Line mode, 7 mm spacing and direction sign 1. A stored group
        ' that isn't Stair also shows 7, because its saved spacing doesn't apply.
        If group Is Nothing Then
            SelectGroupMode(ProjectionDimensionGroupMode.Line)
            ExactNumeric(GroupSpacingInput).LoadCommitted(7, 7D)
            UpdateGroupDirectionItems(1)
        Else
            SelectGroupMode(group.Mode)
            Dim spacing As Double = If(group.Mode = ProjectionDimensionGroupMode.Stair, group.SpacingMm, 7)
            ExactNumeric(GroupSpacingInput).LoadCommitted(spacing, SafeGroupSpacingDisplay(spacing, GroupSpacingInput))
            UpdateGroupDirectionItems(group.NormalSign)
        End If
        UpdateGroupModeUi()
    End Sub

    ''' <summary>
    ''' Returns Nothing unless the preview candidate and its build result are alive and the result's
    ''' annotations semantically equal Draft, so the catalog always describes the current draft.
    ''' </summary>
    Private Function CurrentLiveDimensionCatalog() As ProjectionDimensionDescriptorCatalog
        Dim candidate As IProjectionAnnotationWorkspaceCandidate = PreviewCandidate
        If candidate Is Nothing OrElse candidate.IsDisposed Then Return Nothing
        Dim result As ProjectionSheetBuildResult = candidate.Result
        If result Is Nothing OrElse result.IsDisposed OrElse result.DimensionCatalog Is Nothing OrElse
           result.Annotations Is Nothing OrElse Not result.Annotations.SemanticallyEquals(Draft) Then Return Nothing
        Return result.DimensionCatalog
    End Function

    ''' <summary>
    ''' Automatic entries count only if they are among the basic automatic keys. User entries count
    ''' only if "user:" plus some draft AnnotationId equals their key.
    ''' </summary>
    Private Function IsGroupCatalogCandidate(entry As ProjectionDimensionCatalogEntry) As Boolean
        If entry.IsAutomatic Then Return BasicAutomaticDimensionKeys.Contains(entry.DimensionKey)
        Return Draft.Dimensions.Any(Function(existingIntent) String.Equals("user:" + existingIntent.AnnotationId, entry.DimensionKey, StringComparison.Ordinal))
    End Function

    ''' <summary>
    ''' The caption is a status prefix, then a base name, the view and the orientation. A manual
    ''' ordinal takes precedence over the named automatic keys. Example: an available, ungrouped
    ''' "user:" key at Draft index 2 gives "Размер 3 · &lt;view&gt; · горизонтальный". An unknown
    ''' key with fallback 0 is numbered 1 by Math.Max.
    ''' </summary>
    Private Function DimensionCandidateCaption(key As String, viewId As String, view As ProjectionKind,
                                               orientation As ProjectionDimensionOrientation, available As Boolean,
                                               ownerGroupId As String, manualOrdinals As IDictionary(Of String, Integer), fallbackOrdinal As Integer) As String
        Dim caption As String
        Dim manualOrdinal As Integer
        If manualOrdinals.TryGetValue(key, manualOrdinal) Then
            caption = "Размер " + manualOrdinal.ToString(CultureInfo.CurrentCulture)
        Else
            Select Case key
                Case "gabarit-plan-x" : caption = "Габарит плана по X"
                Case "gabarit-plan-y" : caption = "Габарит плана по Y"
                Case "gabarit-part-x", "gabarit-part-top-x" : caption = "Габарит детали по X"
                Case "gabarit-part-z" : caption = "Габарит детали по Z"
                Case "gabarit-part-y" : caption = "Габарит детали по Y"
                Case Else : caption = "Размер " + Math.Max(1, fallbackOrdinal).ToString(CultureInfo.CurrentCulture) + " (сохранённый)"
            End Select
        End If
        caption += " · " + CompactProjectionViewCaption(viewId, view) + " · " +
                   If(orientation = ProjectionDimensionOrientation.Horizontal, "горизонтальный", "вертикальный")
        Dim isUnavailable As Boolean = Not available
        ' Being a member of the loaded group itself does not count as belonging to another group.
        Dim isOtherGroupMember As Boolean = Not String.IsNullOrEmpty(ownerGroupId) AndAlso
                                            Not String.Equals(ownerGroupId, loadedGroupId, StringComparison.Ordinal)
        Dim status As String = String.Empty
        If isUnavailable AndAlso isOtherGroupMember Then
            status = "[недоступен; другая группа] "
        ElseIf isUnavailable Then
            status = "[недоступен] "
        ElseIf isOtherGroupMember Then
            status = "[другая группа] "
        End If
        Return status + caption
    End Function

    ''' <summary>
    ''' ItemCheck fires before the check state changes, so setting e.NewValue back to e.CurrentValue
    ''' cancels the click. Unavailable items and members of another group can't be added. The first
    ''' item checked in an empty group fixes its view and orientation, and later items must match
    ''' both.
    ''' </summary>
    Private Sub GroupCandidateItemCheck(sender As Object, e As ItemCheckEventArgs)
        If IsSynchronizing Then Return
        ClearGroupItemToolTip()
        Dim item = DirectCast(GroupCandidatesInput.Items(e.Index), GroupDimensionItem)
        Dim shouldInclude As Boolean = e.NewValue = CheckState.Checked
        If shouldInclude Then
            If Not item.IsAvailable OrElse (Not String.IsNullOrEmpty(item.OwnerGroupId) AndAlso Not String.Equals(item.OwnerGroupId, loadedGroupId, StringComparison.Ordinal)) Then
                e.NewValue = e.CurrentValue
                Return
            End If
        End If
        If shouldInclude AndAlso groupViewValue.HasValue Then
            ' groupOrientationValue is always set together with groupViewValue here and in
            ' LoadGroupInputCore, so .Value is present.
            If Not String.Equals(item.ViewId, groupViewIdValue, StringComparison.Ordinal) OrElse
               item.View <> groupViewValue.Value OrElse
               item.Orientation <> groupOrientationValue.Value Then
                e.NewValue = e.CurrentValue
                Return
            End If
        End If
        If shouldInclude Then
            If Not groupViewValue.HasValue Then
                groupViewIdValue = item.ViewId
                groupViewValue = New ProjectionKind?(item.View)
                groupOrientationValue = New ProjectionDimensionOrientation?(item.Orientation)
                ' The direction choices depend on orientation, so they are rebuilt once an
                ' orientation is fixed, keeping the current sign.
                UpdateGroupDirectionItems(SelectedGroupNormalSign())
            End If
            If FindGroupOrderItem(item.DimensionKey) Is Nothing Then GroupOrderList.Items.Add(item)
            ' The check is set under synchronization so the re-raised ItemCheck returns early.
            RunSynchronized(Sub() GroupCandidatesInput.SetItemChecked(e.Index, True))
        Else
            Dim orderItem = FindGroupOrderItem(item.DimensionKey)
            If orderItem IsNot Nothing Then GroupOrderList.Items.Remove(orderItem)
            ' Removing the anchor's dimension also clears the anchor key.
            If String.Equals(groupAnchorKey, item.DimensionKey, StringComparison.Ordinal) Then groupAnchorKey = Nothing
            RunSynchronized(Sub() GroupCandidatesInput.SetItemChecked(e.Index, False))
            ' An unsaved group that becomes empty drops its view lock so any view can start it
            ' again. A stored group keeps its view.
            If loadedGroupId Is Nothing AndAlso GroupOrderList.Items.Count = 0 Then
                groupViewIdValue = Nothing
                groupViewValue = New ProjectionKind?()
                groupOrientationValue = New ProjectionDimensionOrientation?()
            End If
        End If
        UpdateGroupModeUi()
        RefreshGroupOrderCaptions()
        MarkGroupMembershipDirty()
    End Sub

    ''' <summary>
    ''' Switching to an unavailable item is refused unless it is already the anchor. An accepted
    ''' anchor is moved to the top of the order list, which UpdateGroupCommandUi relies on.
    ''' </summary>
    Private Sub GroupAnchorChanged(sender As Object, e As EventArgs)
        If IsSynchronizing Then Return
        Dim anchorItem = TryCast(GroupAnchorInput.SelectedItem, GroupDimensionItem)
        If anchorItem IsNot Nothing AndAlso Not anchorItem.IsAvailable AndAlso
           Not String.Equals(anchorItem.DimensionKey, groupAnchorKey, StringComparison.Ordinal) Then
            ' Restores the previous selection under synchronization so this handler is not
            ' re-entered.
            RunSynchronized(Sub() SelectGroupAnchor(groupAnchorKey))
            Return
        End If
        groupAnchorKey = If(anchorItem Is Nothing, Nothing, anchorItem.DimensionKey)
        If anchorItem IsNot Nothing Then
            Dim orderItem As GroupDimensionItem = FindGroupOrderItem(anchorItem.DimensionKey)
            If orderItem IsNot Nothing Then
                GroupOrderList.Items.Remove(orderItem)
                GroupOrderList.Items.Insert(0, orderItem)
                GroupOrderList.SelectedItem = orderItem
            End If
        End If
        RefreshGroupOrderCaptions()
        UpdateGroupCommandUi()
        MarkGroupInputDirty()
    End Sub

    ''' <summary>
    ''' Anchor options are exactly the current order-list items. groupAnchorKey takes preferredKey
    ''' even if no item matches; HasSelectedGroupAnchor then reports false.
    ''' </summary>
    Private Sub RebuildGroupAnchorItems(preferredKey As String)
        EnterSynchronization()
        Try
            GroupAnchorInput.Items.Clear()
            For Each item As GroupDimensionItem In GroupOrderList.Items
                GroupAnchorInput.Items.Add(item)
            Next
            groupAnchorKey = preferredKey
            SelectGroupAnchor(preferredKey)
            RefreshGroupOrderCaptions()
        Finally
            ExitSynchronization()
        End Try
    End Sub

    Private Sub SelectGroupAnchor(key As String)
        ' Index -1 clears the selection, which is what a Nothing or unmatched key leaves.
        GroupAnchorInput.SelectedIndex = -1
        If key Is Nothing Then Return
        For index As Integer = 0 To GroupAnchorInput.Items.Count - 1
            Dim item = DirectCast(GroupAnchorInput.Items(index), GroupDimensionItem)
            If String.Equals(item.DimensionKey, key, StringComparison.Ordinal) Then GroupAnchorInput.SelectedIndex = index : Return
        Next
    End Sub

    Private Function FindGroupOrderItem(key As String) As GroupDimensionItem
        Return GroupOrderList.Items.Cast(Of GroupDimensionItem)().FirstOrDefault(Function(item) String.Equals(item.DimensionKey, key, StringComparison.Ordinal))
    End Function

    ''' <summary>
    ''' Both the combo selection and groupAnchorKey must name the same dimension, so a key with no
    ''' matching item does not count as an anchor.
    ''' </summary>
    Private Function HasSelectedGroupAnchor() As Boolean
        Dim selected = TryCast(GroupAnchorInput.SelectedItem, GroupDimensionItem)
        Return selected IsNot Nothing AndAlso String.Equals(selected.DimensionKey, groupAnchorKey, StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Format handler for the order list. It shows the item caption and prefixes the current anchor
    ''' with "[опорный] ".
    ''' </summary>
    Private Sub FormatGroupOrderItem(sender As Object, e As ListControlConvertEventArgs)
        Dim item = TryCast(e.ListItem, GroupDimensionItem)
        If item Is Nothing Then Return
        e.Value = item.Caption
        If HasSelectedGroupAnchor() AndAlso String.Equals(item.DimensionKey, groupAnchorKey, StringComparison.Ordinal) Then
            e.Value = "[опорный] " + item.Caption
        End If
    End Sub
End Class
