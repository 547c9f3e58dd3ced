' Supplies layout helpers, UI action wrappers, disposal and small immutable snapshot types for the
' projection annotation properties control. Rows added to a single-column TableLayoutPanel get
' absolute heights and are wrapped in ContextRow, which hides a row by collapsing its RowStyle
' while remembering the height it should return to. The list command buttons are sized from their
' captions and the panel width, and the panel's size-change handler relayouts only when the width
' really changes, guarded by a reentrancy flag. UI actions run through RunUiAction so that
' exceptions become error status events; the variants also skip the action during a dimension drag
' or when editor state replacement is refused. Dispose detaches the event handlers and disposes
' the group item tooltip once.
Imports DalvaTec.PresentationComponents
Imports DalvaTec.DrawingCore
Imports DalvaTec.Forms
Imports Topomatic.Controls

Partial Friend NotInheritable Class ProjectionAnnotationPropertiesControl
    Inherits UserControl
    Implements IProjectionAnnotationCanvasHost

    ''' <summary>
    ''' Appends one absolutely sized row in column 0 and fills it with the control. The index is
    ''' read before RowCount is incremented, so the new row's index equals the old count: with 3
    ''' rows, the control lands at index 3 and RowCount becomes 4. The returned ContextRow holds the
    ''' same RowStyle instance, so its later SetVisible and SetHeight calls resize this row in
    ''' place.
    ''' </summary>
    Private Shared Function AddContextFullWidthRow(table As TableLayoutPanel, control As Control, height As Integer) As ContextRow
        Dim rowIndex = table.RowCount
        table.RowCount += 1
        Dim style = New RowStyle(SizeType.Absolute, CSng(height))
        table.RowStyles.Add(style)
        control.Dock = DockStyle.Fill
        control.Margin = Padding.Empty
        table.Controls.Add(control, 0, rowIndex)
        Return New ContextRow(control, style, height)
    End Function

    Private Sub ConfigureAnchorInfoLabel(label As Label)
        label.AutoEllipsis = True
        label.TextAlign = ContentAlignment.MiddleLeft
        label.ForeColor = BridgeModernDialogStyle.MutedTextColor
        label.Padding = New Padding(3, 0, 3, 0)
    End Sub

    ''' <summary>
    ''' Builds a 34 px high button that invokes the given action on Click. The primary flag is
    ''' passed to modernStyle.ConfigureButton, which applies the styling.
    ''' </summary>
    Private Function ActionButton(text As String, action As Action, primary As Boolean, width As Integer) As Button
        Dim value = New Button() With {
            .Text = text,
            .Width = width,
            .Height = 34,
            .Margin = New Padding(0, 0, 6, 5)
        }
        modernStyle.ConfigureButton(value, primary)
        ' The lambda discards the Click arguments and calls action directly, so no exception
        ' handling happens here unless the action itself goes through RunUiAction.
        AddHandler value.Click, Sub() action.Invoke()
        Return value
    End Function

    ''' <summary>
    ''' In compact mode wrapping is turned off and the four list buttons shrink to their caption
    ''' width plus 12 px, never below 53 px. Otherwise they all get 88 px. For example, a caption
    ''' measuring 30 px gives max(53, 42) = 53, and one measuring 60 px gives 72. The group buttons
    ''' only get their margins here; their widths are set in UpdateListCommandLayout.
    ''' </summary>
    Private Sub ConfigureListCommandLayout(compact As Boolean)
        listButtonsPanel.WrapContents = Not compact
        For Each button In New Button() {newAnnotationButton, deleteAnnotationButton, undoButton, redoButton}
            button.Margin = If(compact, New Padding(0, 0, 3, 5), New Padding(0, 0, 6, 5))
            button.Width = If(
                compact,
                Math.Max(53, TextRenderer.MeasureText(button.Text, button.Font).Width + 12),
                88)
        Next

        For Each button In New Button() {newGroupButton, resetGroupButton, ungroupButton}
            button.Margin = If(compact, New Padding(0, 0, 3, 5), New Padding(0, 0, 6, 5))
        Next
    End Sub

    ''' <summary>
    ''' Ignores resizes that happen during UpdateListCommandLayout or before layout is initialized.
    ''' It relayouts only for a positive width that differs from the last laid-out width, so
    ''' height-only changes do not trigger another pass.
    ''' </summary>
    Private Sub ListButtonsPanelSizeChanged(sender As Object, e As EventArgs)
        If updatingListCommandLayout OrElse Not layoutInitialized Then
            Return
        End If

        Dim width = listButtonsPanel.ClientSize.Width
        If width > 0 AndAlso width <> lastListCommandWidth Then
            UpdateListCommandLayout()
        End If
    End Sub

    ''' <summary>
    ''' Recomputes button sizes and the height of the row holding listButtonsPanel. The
    ''' updatingListCommandLayout flag, reset in Finally even if layout throws, blocks reentry from
    ''' the SizeChanged events that PerformLayout can raise.
    ''' </summary>
    Private Sub UpdateListCommandLayout()
        If updatingListCommandLayout OrElse Not layoutInitialized Then
            Return
        End If

        updatingListCommandLayout = True
        Try
            Dim compact = layoutModeValue = ProjectionAnnotationPropertiesLayoutMode.LabCompact
            ConfigureListCommandLayout(compact)

            Dim height As Integer
            ' On the dimensions page the group buttons wrap even in compact mode, overriding the
            ' WrapContents value that ConfigureListCommandLayout has just set.
            If dimensionsPageActive Then
                listButtonsPanel.WrapContents = True
                newGroupButton.Width = FullCaptionButtonWidth(newGroupButton, 110)
                resetGroupButton.Width = FullCaptionButtonWidth(resetGroupButton, 145)
                ungroupButton.Width = FullCaptionButtonWidth(ungroupButton, 125)

                ' The floor of 1 keeps the simulation defined for a zero-width panel; each button
                ' then ends up on its own row, because the first button in a row is always placed.
                Dim width = Math.Max(1, listButtonsPanel.ClientSize.Width)
                Dim rowWidth As Integer
                Dim rowHeight As Integer
                Dim total As Integer
                ' Simulates flow wrapping. A button starts a new row when at least one button is
                ' already in the row and it would overflow the width; each row adds its tallest
                ' button, margins included. For example, at width 300 with widths 116, 151 and 131
                ' including margins, 116+151=267 fits but 398 does not. With 39 px rows, that
                ' gives two rows and a total of 78.
                For Each button In New Button() {newGroupButton, resetGroupButton, ungroupButton}
                    Dim buttonWidth = button.Width + button.Margin.Horizontal
                    Dim buttonHeight = button.Height + button.Margin.Vertical
                    If rowWidth > 0 AndAlso rowWidth + buttonWidth > width Then
                        total += rowHeight
                        rowWidth = 0
                        rowHeight = 0
                    End If

                    rowWidth += buttonWidth
                    rowHeight = Math.Max(rowHeight, buttonHeight)
                Next

                ' The last open row is never closed inside the loop, so its height is added here.
                If rowWidth > 0 Then
                    total += rowHeight
                End If

                height = Math.Max(1, total)
            Else
                ' Off the dimensions page the command row uses fixed heights: 39 px when compact
                ' and 78 px otherwise.
                height = If(compact, 39, 78)
            End If

            listButtonsRowStyle.Height = height
            If compact Then
                ' In compact mode the list row grows by however much the command row exceeds 39
                ' px. A computed height of 78 adds 39 to compactListBaseHeight, while 39 or less
                ' adds nothing.
                compactListRowStyle.Height = compactListBaseHeight + Math.Max(0, height - 39)
            End If
            ' Recording the width lets ListButtonsPanelSizeChanged skip later size events that
            ' report this same width.
            lastListCommandWidth = listButtonsPanel.ClientSize.Width
            listButtonsPanel.PerformLayout()
            layoutRoot.PerformLayout()
        Finally
            updatingListCommandLayout = False
        End Try
    End Sub

    ''' <summary>
    ''' Caption width plus 12 px, floored at minimumWidth.
    ''' </summary>
    Private Shared Function FullCaptionButtonWidth(button As Button, minimumWidth As Integer) As Integer
        Return Math.Max(
            minimumWidth,
            TextRenderer.MeasureText(button.Text, button.Font).Width + 12)
    End Function

    ''' <summary>
    ''' Ctrl+Z sets redo to False and Ctrl+Y sets it to True; any other combination, including one
    ''' with Shift, returns False and leaves redo untouched. A recognized shortcut still returns
    ''' False while a native text editor inside host has focus, so that control keeps its own undo,
    ''' but redo has already been assigned.
    ''' </summary>
    Friend Shared Function TryGetHistoryShortcut(
        host As Control, keyData As Keys, ByRef redo As Boolean) As Boolean
        If host Is Nothing Then Throw New ArgumentNullException(NameOf(host))

        If keyData = (Keys.Z Or Keys.Control) Then
            redo = False
        ElseIf keyData = (Keys.Y Or Keys.Control) Then
            redo = True
        Else
            Return False
        End If

        Return Not NativeEditorContainsFocus(host)
    End Function

    ''' <summary>
    ''' Walks only down the focused branch. TextBoxBase, UpDownBase and any ComboBox whose style is
    ''' not DropDownList count as native editors, so a DropDownList combo with focus returns False.
    ''' </summary>
    Friend Shared Function NativeEditorContainsFocus(value As Control) As Boolean
        If value Is Nothing OrElse Not value.ContainsFocus Then Return False
        If TypeOf value Is TextBoxBase OrElse TypeOf value Is UpDownBase Then Return True

        Dim combo = TryCast(value, ComboBox)
        If combo IsNot Nothing AndAlso combo.DropDownStyle <>
           ComboBoxStyle.DropDownList Then
            Return True
        End If

        For Each child As Control In value.Controls
            If child.ContainsFocus AndAlso NativeEditorContainsFocus(child) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Turns any exception from the action into an error status message instead of letting it reach
    ''' the event source.
    ''' </summary>
    Private Sub RunUiAction(action As Action)
        Try
            action()
        Catch exception As Exception
            RaiseStatus(exception.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' While a dimension drag is active, the action is dropped silently, with no status message.
    ''' </summary>
    Private Sub RunDimensionDragUiAction(action As Action)
        If activeDimensionDrag IsNot Nothing Then Return
        RunUiAction(action)
    End Sub

    ''' <summary>
    ''' The action runs only when TryAllowEditorStateReplacement returns True; otherwise it is
    ''' dropped without a status message.
    ''' </summary>
    Private Sub RunGuardedUiAction(action As Action)
        If Not TryAllowEditorStateReplacement() Then Return
        RunUiAction(action)
    End Sub

    ''' <summary>
    ''' Exceptions thrown by StatusChanged subscribers are swallowed, so reporting an error from
    ''' RunUiAction cannot itself throw.
    ''' </summary>
    Private Sub RaiseStatus(message As String, isError As Boolean)
        Try
            RaiseEvent StatusChanged(Me, New ProjectionAnnotationStatusEventArgs(message, isError))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Raises PendingAnnotationInputChanged only when HasPendingAnnotationInput differs from the
    ''' last published value. While synchronizing or accepting a repick, neither the event nor the
    ''' stored value changes. The next call after those phases therefore reports any difference that
    ''' built up meanwhile.
    ''' </summary>
    Private Sub PublishPendingAnnotationInputChanged()
        If IsSynchronizing OrElse acceptingExistingRepick Then
            Return
        End If

        Dim hasPendingInput = HasPendingAnnotationInput
        If hasPendingInput = lastPublishedPendingAnnotationInput Then
            Return
        End If
        lastPublishedPendingAnnotationInput = hasPendingInput
        RaiseEvent PendingAnnotationInputChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Setting disposedValue first makes a repeated Dispose(True) skip this block. Each
    ''' RemoveHandler must match a handler attached with the same target and method, or the delegate
    ''' stays subscribed. MyBase.Dispose runs on every call.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso Not disposedValue Then
            disposedValue = True
            groupMembershipNotificationQueued = False
            UnhookGroupMembershipHandleCreated()
            RemoveHandler workspace.StateChanged, AddressOf WorkspaceStateChanged
            RemoveHandler workspace.BasisChanged, AddressOf WorkspaceBasisChanged
            RemoveHandler annotationList.SelectedIndexChanged, AddressOf AnnotationSelectionChanged
            RemoveHandler automaticDimensionsInput.CheckedChanged, AddressOf AutomaticDimensionsChanged
            RemoveHandler kindInput.SelectedIndexChanged, AddressOf ContextInputChanged
            RemoveHandler TextModeInput.SelectedIndexChanged, AddressOf ContextInputChanged
            RemoveHandler LevelDatumModeInput.SelectedIndexChanged,
                AddressOf LevelDatumModeChanged
            RemoveHandler viewInput.SelectedIndexChanged, AddressOf PersistentInputChanged
            RemoveHandler axisInput.SelectedIndexChanged, AddressOf PersistentInputChanged
            RemoveHandler firstReferenceInput.SelectedIndexChanged, AddressOf PersistentInputChanged
            RemoveHandler firstExtremumInput.SelectedIndexChanged, AddressOf PersistentInputChanged
            RemoveHandler secondReferenceInput.SelectedIndexChanged, AddressOf PersistentInputChanged
            RemoveHandler secondExtremumInput.SelectedIndexChanged, AddressOf PersistentInputChanged
            RemoveHandler AnnotationTextInput.TextChanged, AddressOf PersistentInputChanged
            RemoveHandler ExactNumeric(offsetXInput).AuthoredInputChanged,
                AddressOf PersistentInputChanged
            RemoveHandler ExactNumeric(offsetYInput).AuthoredInputChanged,
                AddressOf PersistentInputChanged
            RemoveHandler ExactNumeric(LevelDatumElevationInput).AuthoredInputChanged, AddressOf PersistentInputChanged
            RemoveHandler GroupSelectorInput.SelectedIndexChanged,
                AddressOf GroupSelectorChanged
            RemoveHandler GroupCandidatesInput.ItemCheck,
                AddressOf GroupCandidateItemCheck
            RemoveHandler GroupAnchorInput.SelectedIndexChanged,
                AddressOf GroupAnchorChanged
            RemoveHandler GroupOrderList.SelectedIndexChanged,
                AddressOf GroupOrderSelectionChanged
            RemoveHandler GroupOrderList.Format, AddressOf FormatGroupOrderItem
            RemoveHandler GroupCandidatesInput.MouseMove,
                AddressOf GroupItemListMouseMove
            RemoveHandler GroupCandidatesInput.MouseLeave,
                AddressOf GroupItemListMouseLeave
            RemoveHandler GroupOrderList.MouseMove,
                AddressOf GroupItemListMouseMove
            RemoveHandler GroupOrderList.MouseLeave,
                AddressOf GroupItemListMouseLeave
            RemoveHandler Me.VisibleChanged, AddressOf GroupItemToolTipOwnerVisibleChanged
            ' The tooltip is cleared before it is disposed.
            ClearGroupItemToolTip()
            groupItemToolTip.Dispose()
            RemoveHandler GroupModeInput.SelectedIndexChanged,
                AddressOf GroupModeChanged
            RemoveHandler GroupDirectionInput.SelectedIndexChanged,
                AddressOf GroupPersistentInputChanged
            RemoveHandler ExactNumeric(GroupSpacingInput).AuthoredInputChanged,
                AddressOf GroupPersistentInputChanged
            RemoveHandler viewInput.Format, AddressOf FormatProjectionView
            RemoveHandler firstExtremumInput.Format, AddressOf FormatSemanticExtremum
            RemoveHandler secondExtremumInput.Format, AddressOf FormatSemanticExtremum
            RemoveHandler LevelDatumModeInput.Format, AddressOf FormatLevelDatumMode
            RemoveHandler exactActionsPanel.SizeChanged, AddressOf ExactActionsPanelSizeChanged
            RemoveHandler listButtonsPanel.SizeChanged, AddressOf ListButtonsPanelSizeChanged
        End If

        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Pairs a row's control with its RowStyle so the row can be hidden and shown without losing
    ''' its configured height.
    ''' </summary>
    Private NotInheritable Class ContextRow

        Private ReadOnly containerValue As Control
        Private ReadOnly styleValue As RowStyle
        ''' <summary>
        ''' Keeps the intended height while the row is collapsed to 0.
        ''' </summary>
        Private heightValue As Single
        Private visibleValue As Boolean = True

        Friend Sub New(container As Control, style As RowStyle, height As Integer)
            containerValue = container
            styleValue = style
            heightValue = height
        End Sub

        ''' <summary>
        ''' Hiding hides the control and sets the style height to 0, so the row takes no space;
        ''' showing restores the stored height.
        ''' </summary>
        Friend Sub SetVisible(value As Boolean)
            visibleValue = value
            containerValue.Visible = value
            styleValue.Height = If(value, heightValue, 0F)
        End Sub

        Friend ReadOnly Property IntendedVisible As Boolean
            Get
                Return visibleValue
            End Get
        End Property

        ''' <summary>
        ''' Rejects negative heights. While the row is hidden, the new height is only stored and
        ''' takes effect on the next SetVisible(True).
        ''' </summary>
        Friend Sub SetHeight(value As Integer)
            If value < 0 Then Throw New ArgumentOutOfRangeException(NameOf(value))
            heightValue = value
            If visibleValue Then styleValue.Height = heightValue
        End Sub
    End Class

    ''' <summary>
    ''' Immutable capture of a numeric editor's state: the Double and Decimal values, the edit flags
    ''' and the pending and visible texts. The constructor stores the values as given, without
    ''' validation.
    ''' </summary>
    Private NotInheritable Class ExactNumericSnapshot

        Friend Sub New(
            rawValue As Double,
            stableValue As Decimal,
            explicitlyEdited As Boolean,
            hasPendingText As Boolean,
            pendingText As String,
            visibleText As String,
            userEdit As Boolean)
            Me.RawValue = rawValue
            Me.StableValue = stableValue
            Me.ExplicitlyEdited = explicitlyEdited
            Me.HasPendingText = hasPendingText
            Me.PendingText = pendingText
            Me.VisibleText = visibleText
            Me.UserEdit = userEdit
        End Sub

        Friend ReadOnly Property RawValue As Double
        Friend ReadOnly Property StableValue As Decimal
        Friend ReadOnly Property ExplicitlyEdited As Boolean
        Friend ReadOnly Property HasPendingText As Boolean
        Friend ReadOnly Property PendingText As String
        Friend ReadOnly Property VisibleText As String
        Friend ReadOnly Property UserEdit As Boolean
    End Class

    ''' <summary>
    ''' Immutable capture of all annotation editor inputs plus their dirty keys. Text is normalized
    ''' from Nothing to an empty string; the other references are stored as given and may be
    ''' Nothing.
    ''' </summary>
    Private NotInheritable Class EditorInputSnapshot

        Friend Sub New(kind As PickComboValue,
                       view As PickComboValue,
                       axis As PickComboValue,
                       firstReference As PickComboValue,
                       firstExtremum As PickComboValue,
                       secondReference As PickComboValue,
                       secondExtremum As PickComboValue,
                       textMode As PickComboValue,
                       text As String,
                       offsetX As ExactNumericSnapshot,
                       offsetY As ExactNumericSnapshot,
                       datumMode As PickComboValue,
                       datumValue As ExactNumericSnapshot,
                       dirtyKeys As EditorInputKey)
            Me.Kind = kind
            Me.View = view
            Me.Axis = axis
            Me.FirstReference = firstReference
            Me.FirstExtremum = firstExtremum
            Me.SecondReference = secondReference
            Me.SecondExtremum = secondExtremum
            Me.TextMode = textMode
            Me.Text = If(text, String.Empty)
            Me.OffsetX = offsetX
            Me.OffsetY = offsetY
            Me.DatumMode = datumMode
            Me.DatumValue = datumValue
            Me.DirtyKeys = dirtyKeys
        End Sub

        Friend ReadOnly Property Kind As PickComboValue
        Friend ReadOnly Property View As PickComboValue
        Friend ReadOnly Property Axis As PickComboValue
        Friend ReadOnly Property FirstReference As PickComboValue
        Friend ReadOnly Property FirstExtremum As PickComboValue
        Friend ReadOnly Property SecondReference As PickComboValue
        Friend ReadOnly Property SecondExtremum As PickComboValue
        Friend ReadOnly Property TextMode As PickComboValue
        Friend ReadOnly Property Text As String
        Friend ReadOnly Property OffsetX As ExactNumericSnapshot
        Friend ReadOnly Property OffsetY As ExactNumericSnapshot
        Friend ReadOnly Property DatumMode As PickComboValue
        Friend ReadOnly Property DatumValue As ExactNumericSnapshot
        Friend ReadOnly Property DirtyKeys As EditorInputKey
    End Class

    ''' <summary>
    ''' Immutable bundle of the edited annotation id, mode and expansion flags, the creation-entry
    ''' and current input snapshots, and the scroll position.
    ''' </summary>
    Private NotInheritable Class PaletteCommandEditorSnapshot

        Friend Sub New(
            annotationId As String,
            creationMode As Boolean,
            advancedExpanded As Boolean,
            bindingDetailsExpanded As Boolean,
            bindingDetailsSelectionId As String,
            creationEntrySnapshot As EditorInputSnapshot,
            input As EditorInputSnapshot,
            scrollPosition As Point)
            Me.AnnotationId = annotationId
            Me.CreationMode = creationMode
            Me.AdvancedExpanded = advancedExpanded
            Me.BindingDetailsExpanded = bindingDetailsExpanded
            Me.BindingDetailsSelectionId = bindingDetailsSelectionId
            Me.CreationEntrySnapshot = creationEntrySnapshot
            Me.Input = input
            Me.ScrollPosition = scrollPosition
        End Sub

        Friend ReadOnly Property AnnotationId As String
        Friend ReadOnly Property CreationMode As Boolean
        Friend ReadOnly Property AdvancedExpanded As Boolean
        Friend ReadOnly Property BindingDetailsExpanded As Boolean
        Friend ReadOnly Property BindingDetailsSelectionId As String
        Friend ReadOnly Property CreationEntrySnapshot As EditorInputSnapshot
        Friend ReadOnly Property Input As EditorInputSnapshot
        Friend ReadOnly Property ScrollPosition As Point
    End Class

    ''' <summary>
    ''' ToString returns Caption, so a list or combo box with no DisplayMember shows the caption
    ''' while GroupId stays available on the item.
    ''' </summary>
    Private NotInheritable Class GroupSelectorItem
        Friend Sub New(groupId As String, caption As String)
            Me.GroupId = groupId
            Me.Caption = caption
        End Sub

        Friend ReadOnly Property GroupId As String
        Friend ReadOnly Property Caption As String

        Public Overrides Function ToString() As String
            Return Caption
        End Function
    End Class

End Class
