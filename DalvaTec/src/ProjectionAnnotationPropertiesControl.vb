' A Windows Forms user control that edits the projection annotations held by a
' ProjectionAnnotationWorkspace and also serves as the canvas host, raising CanvasInvalidated for
' it. It holds an annotation list card, an editor card and a dimension-group panel inside a root
' table layout. The constructor builds and wires these before it loads the list, and it subscribes
' to the workspace last. Unapplied edits are tracked in two places, the pendingInputKeys flags and
' groupInputDirty. Together they decide whether editor state may be replaced and whether palette
' commands may run. The active palette command is derived from the workspace pick stage rather
' than stored.
Imports System.ComponentModel
Imports System.Diagnostics.CodeAnalysis
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms

Partial Friend NotInheritable Class ProjectionAnnotationPropertiesControl
    Inherits UserControl
    Implements IProjectionAnnotationCanvasHost

    Private ReadOnly workspace As ProjectionAnnotationWorkspace
    Private ReadOnly modernStyle As BridgeModernDialogStyle
    Private ReadOnly layoutRoot As New TableLayoutPanel()
    Private ReadOnly listCard As Panel
    Private ReadOnly editorCard As Panel
    Private ReadOnly editorSurfaceHost As New Panel()
    Private ReadOnly listContentHost As New Panel()
    Private ReadOnly listTitlePanel As New FlowLayoutPanel()
    Private ReadOnly groupPanel As Panel
    Private ReadOnly groupLayout As New TableLayoutPanel()
    Private ReadOnly groupHost As New Panel()
    Private ReadOnly groupFieldsLayout As New TableLayoutPanel()
    Private ReadOnly groupPrimaryRowStyle As New RowStyle(SizeType.Absolute, 46.0F)
    Private ReadOnly editorLayout As New TableLayoutPanel()
    Private ReadOnly editorHost As New Panel()
    Private ReadOnly fieldsLayout As New TableLayoutPanel()
    Private ReadOnly listButtonsRowStyle As New RowStyle(SizeType.Absolute, 78.0F)
    Private ReadOnly listTitleRowStyle As New RowStyle(SizeType.Absolute, 32.0F)
    Private ReadOnly automaticDimensionsRowStyle As New RowStyle(SizeType.Absolute, 32.0F)
    Private ReadOnly editorResetRowStyle As New RowStyle(SizeType.Absolute, 0.0F)
    Private ReadOnly editorPrimaryRowStyle As New RowStyle(SizeType.Absolute, 46.0F)
    Private ReadOnly compactListRowStyle As New RowStyle(SizeType.Absolute, 0.0F)
    Private ReadOnly listButtonsPanel As New FlowLayoutPanel()
    Private ReadOnly exactActionsPanel As New FlowLayoutPanel()
    Private layoutModeValue As ProjectionAnnotationPropertiesLayoutMode
    Private layoutInitialized As Boolean
    Private compactListBaseHeight As Single
    Private updatingListCommandLayout As Boolean
    ''' <summary>
    ''' Starts at -1 so that it differs from any real control width, and the first width seen always
    ''' counts as a change.
    ''' </summary>
    Private lastListCommandWidth As Integer = -1
    Private creationMode As Boolean
    Private advancedExpanded As Boolean
    Private bindingDetailsExpanded As Boolean
    Private bindingDetailsSelectionId As String
    Private repickFirstIntendedVisible As Boolean
    Private repickSecondIntendedVisible As Boolean
    Private convertToSemanticIntendedVisible As Boolean
    ''' <summary>
    ''' An integer depth rather than a Boolean, read together with RunSynchronized, which wraps
    ''' programmatic changes to inputs such as the view selection.
    ''' </summary>
    Private synchronizationDepth As Integer
    Private disposedValue As Boolean
    Private pickControls As Control()
    Private pickControlEnabledValues As Boolean()
    Private pickControlValues As Object()
    Private pickInputSnapshot As EditorInputSnapshot
    Private pickControlsCaptured As Boolean
    Private pickPreferredExtremumOverride As DrawingCore.SemanticExtremum?
    Private activeExistingRepick As ExistingRepickContext
    Private activePaletteCreationCommand As ProjectionAnnotationPaletteCommand?
    Private acceptingExistingRepick As Boolean
    Private existingRepickCommitObserved As Boolean
    Private activeDimensionDrag As DimensionDragContext
    Private dimensionOffsetApplyDepth As Integer
    Private lastPublishedPendingAnnotationInput As Boolean
    ''' <summary>
    ''' Starts with every snap mode enabled; later values pass through the validating
    ''' ActiveSnapModes setter.
    ''' </summary>
    Private activeSnapModesValue As DrawingCore.ProjectionSnapModes = DrawingCore.ProjectionSnapModes.All
    Private ReadOnly exactAnchorLockPriorEnabled As New Dictionary(Of Control, Boolean)
    Private ReadOnly firstAnchorInfoLabel As New Label()
    Private ReadOnly secondAnchorInfoLabel As New Label()
    Private ReadOnly repickFirstButton As Button
    Private ReadOnly repickSecondButton As Button
    Private ReadOnly convertToSemanticButton As Button
    Private newAnnotationButton As Button
    Private deleteAnnotationButton As Button
    Private undoButton As Button
    Private redoButton As Button
    Private annotationsPageButton As Button
    Private dimensionsPageButton As Button
    Private newGroupButton As Button
    Private resetGroupButton As Button
    Private ungroupButton As Button
    Private applyGroupButton As Button
    Private groupUpButton As Button
    Private groupDownButton As Button
    Private resetInputButton As Button
    Private primaryActionButton As Button
    Private advancedToggleButton As Button
    Private manualDimensionButton As Button
    Private pickDimensionBoundsButton As Button
    Private manualLeaderButton As Button
    Private pickLeaderBoundsButton As Button
    Private idleHelpRow As ContextRow
    Private kindRow As ContextRow
    Private viewRow As ContextRow
    Private axisRow As ContextRow
    Private firstReferenceRow As ContextRow
    Private firstExtremumRow As ContextRow
    Private secondReferenceRow As ContextRow
    Private secondExtremumRow As ContextRow
    Private firstAnchorInfoRow As ContextRow
    Private secondAnchorInfoRow As ContextRow
    Private exactActionsRow As ContextRow
    Private offsetXRow As ContextRow
    Private offsetYRow As ContextRow
    Private textModeRow As ContextRow
    Private annotationTextRow As ContextRow
    Private levelDatumModeRow As ContextRow
    Private levelDatumElevationRow As ContextRow
    Private bindingDetailsRow As ContextRow
    Private advancedToggleRow As ContextRow
    Private advancedActionsRow As ContextRow
    ''' <summary>
    ''' Flag set of editor inputs edited but not yet applied; EditorInputKey.None means nothing is
    ''' pending. CanConsumePaletteDimensionAxisPreference compares it for exact equality with Axis,
    ''' so a combination of flags never matches there.
    ''' </summary>
    Private pendingInputKeys As EditorInputKey
    Private creationEntrySnapshot As EditorInputSnapshot
    Private dimensionsPageActive As Boolean
    ''' <summary>
    ''' Counts as pending input in HasPendingAnnotationInput even when pendingInputKeys is None, so
    ''' unapplied group edits also block editor replacement and palette commands.
    ''' </summary>
    Private groupInputDirty As Boolean
    Private loadedGroupId As String
    Private groupAnchorKey As String
    Private groupViewIdValue As String
    Private groupViewValue As DrawingCore.ProjectionKind?
    Private groupOrientationValue As DrawingCore.ProjectionDimensionOrientation?
    Private groupMutationContext As DimensionGroupMutationContext
    Private groupMembershipNotificationQueued As Boolean
    Private groupMembershipHandleCreatedHooked As Boolean
    Private ReadOnly groupItemToolTip As New ToolTip()
    Private groupItemToolTipControl As ListBox
    ''' <summary>
    ''' -1 stands for no list item under the tooltip yet.
    ''' </summary>
    Private groupItemToolTipIndex As Integer = -1
    Private groupItemToolTipText As String
    Friend ReadOnly annotationList As New ListBox()
    Friend ReadOnly kindInput As New ComboBox()
    Friend ReadOnly viewInput As New ComboBox()
    Friend ReadOnly axisInput As New ComboBox()
    Friend ReadOnly SnapModeInput As New ComboBox()
    Friend ReadOnly firstReferenceInput As New ComboBox()
    Friend ReadOnly firstExtremumInput As New ComboBox()
    Friend ReadOnly secondReferenceInput As New ComboBox()
    Friend ReadOnly secondExtremumInput As New ComboBox()
    ''' <summary>
    ''' Declared as NumericUpDown but created as ExactNumericUpDown; the constructor reaches the
    ''' AuthoredInputChanged event through ExactNumeric on these fields.
    ''' </summary>
    Friend ReadOnly offsetXInput As NumericUpDown = New ExactNumericUpDown()
    Friend ReadOnly offsetYInput As NumericUpDown = New ExactNumericUpDown()
    Friend ReadOnly automaticDimensionsInput As New CheckBox()
    Friend ReadOnly TextModeInput As New ComboBox()
    Friend ReadOnly AnnotationTextInput As New TextBox()
    Friend ReadOnly LevelDatumModeInput As New ComboBox()
    Friend ReadOnly LevelDatumElevationInput As NumericUpDown = New ExactNumericUpDown()
    Friend ReadOnly BindingDetailsSummaryLabel As New Label()
    Friend ReadOnly BindingDetailsToggleButton As Button
    Friend ReadOnly GroupSelectorInput As New ComboBox()
    Friend ReadOnly GroupCandidatesInput As New CheckedListBox()
    Friend ReadOnly GroupAnchorInput As New ComboBox()
    ''' <summary>
    ''' Declared as a plain ListBox but created as GroupOrderListBox; the constructor wires its
    ''' Format event to FormatGroupOrderItem.
    ''' </summary>
    Friend ReadOnly GroupOrderList As ListBox = New GroupOrderListBox()
    Friend ReadOnly GroupModeInput As New ComboBox()
    Friend ReadOnly GroupDirectionInput As New ComboBox()
    Friend ReadOnly GroupSpacingInput As NumericUpDown = New ExactNumericUpDown()

    ''' <summary>
    ''' The interface event of IProjectionAnnotationCanvasHost, exposed as Friend.
    ''' </summary>
    Friend Event CanvasInvalidated As EventHandler Implements IProjectionAnnotationCanvasHost.CanvasInvalidated
    Friend Event PendingAnnotationInputChanged As EventHandler
    Friend Event ProjectionPickCancelled As EventHandler
    Friend Event StatusChanged As EventHandler(Of ProjectionAnnotationStatusEventArgs)

    ''' <summary>
    ''' Ordered list of the basic automatic dimension keys; BasicAutomaticDimensionKeys is built
    ''' from it, so both share the same entries and only this array keeps their order.
    ''' </summary>
    Private Shared ReadOnly BasicAutomaticDimensionKeyOrder As String() =
        {
            "gabarit-plan-x",
            "gabarit-plan-y",
            "gabarit-part-x",
            "gabarit-part-z",
            "gabarit-part-top-x",
            "gabarit-part-y"
        }
    ''' <summary>
    ''' Set for membership tests with ordinal, case-sensitive matching; a key that differs only in
    ''' case is not a member.
    ''' </summary>
    Private Shared ReadOnly BasicAutomaticDimensionKeys As New HashSet(Of String)(BasicAutomaticDimensionKeyOrder, StringComparer.Ordinal)

    Friend Sub New(
        workspace As ProjectionAnnotationWorkspace,
        modernStyle As BridgeModernDialogStyle,
        mode As ProjectionAnnotationPropertiesLayoutMode)
        ' The mode is checked before the null checks, so an unknown mode raises
        ' ArgumentOutOfRangeException even when workspace or modernStyle is also Nothing.
        If mode <> ProjectionAnnotationPropertiesLayoutMode.BookWide AndAlso
           mode <> ProjectionAnnotationPropertiesLayoutMode.LabCompact Then
            Throw New ArgumentOutOfRangeException(NameOf(mode))
        End If
        If workspace Is Nothing Then
            Throw New ArgumentNullException(NameOf(workspace))
        End If
        If modernStyle Is Nothing Then
            Throw New ArgumentNullException(NameOf(modernStyle))
        End If
        Me.workspace = workspace
        Me.modernStyle = modernStyle
        Me.Dock = DockStyle.Fill
        Me.BackColor = BridgeModernDialogStyle.CanvasColor
        ConfigureCombos()
        ' These buttons are ReadOnly fields, so they must be assigned here in the constructor.
        ' Their actions are wrapped in RunDimensionDragUiAction or RunGuardedUiAction rather than
        ' called directly.
        repickFirstButton = ActionButton("Перевыбрать первую точку", Sub() RunDimensionDragUiAction(AddressOf BeginExactFirstAnchorPick), False, 184)
        repickSecondButton = ActionButton("Перевыбрать вторую точку", Sub() RunDimensionDragUiAction(Sub() BeginExactDimensionTerminalPick(ProjectionDimensionTerminal.Second)), False, 184)
        convertToSemanticButton = ActionButton("Использовать габариты", Sub() RunGuardedUiAction(AddressOf ConvertSelectedAnnotationToSemantic), False, 170)
        BindingDetailsToggleButton = ActionButton("Привязки: подробнее", AddressOf ToggleBindingDetails, False, 156)
        ' The width comes from the wider of the button's two captions, measured in the button's
        ' font, plus 18 pixels of padding. The button therefore fits either caption without being
        ' resized.
        BindingDetailsToggleButton.Width = Math.Max(
            TextRenderer.MeasureText("Привязки: подробнее", BindingDetailsToggleButton.Font).Width,
            TextRenderer.MeasureText("Скрыть привязки", BindingDetailsToggleButton.Font).Width) + 18
        BindingDetailsToggleButton.Height = 28
        BindingDetailsToggleButton.Margin = New Padding(4, 2, 0, 2)
        listCard = BuildListCard()
        editorCard = BuildEditorCard()
        groupPanel = BuildGroupPanel()
        ' Kind and text mode go to ContextInputChanged, level datum mode has its own handler, and
        ' the remaining editor inputs go to PersistentInputChanged.
        AddHandler kindInput.SelectedIndexChanged, AddressOf ContextInputChanged
        AddHandler TextModeInput.SelectedIndexChanged, AddressOf ContextInputChanged
        AddHandler LevelDatumModeInput.SelectedIndexChanged, AddressOf LevelDatumModeChanged
        AddHandler viewInput.SelectedIndexChanged, AddressOf PersistentInputChanged
        AddHandler axisInput.SelectedIndexChanged, AddressOf PersistentInputChanged
        AddHandler firstReferenceInput.SelectedIndexChanged, AddressOf PersistentInputChanged
        AddHandler firstExtremumInput.SelectedIndexChanged, AddressOf PersistentInputChanged
        AddHandler secondReferenceInput.SelectedIndexChanged, AddressOf PersistentInputChanged
        AddHandler secondExtremumInput.SelectedIndexChanged, AddressOf PersistentInputChanged
        AddHandler AnnotationTextInput.TextChanged, AddressOf PersistentInputChanged
        ' Numeric inputs are wired through AuthoredInputChanged of the exact numeric control, not
        ' through the standard ValueChanged event.
        AddHandler ExactNumeric(offsetXInput).AuthoredInputChanged, AddressOf PersistentInputChanged
        AddHandler ExactNumeric(offsetYInput).AuthoredInputChanged, AddressOf PersistentInputChanged
        AddHandler ExactNumeric(LevelDatumElevationInput).AuthoredInputChanged, AddressOf PersistentInputChanged
        AddHandler GroupSelectorInput.SelectedIndexChanged, AddressOf GroupSelectorChanged
        AddHandler GroupCandidatesInput.ItemCheck, AddressOf GroupCandidateItemCheck
        AddHandler GroupAnchorInput.SelectedIndexChanged, AddressOf GroupAnchorChanged
        AddHandler GroupOrderList.SelectedIndexChanged, AddressOf GroupOrderSelectionChanged
        AddHandler GroupOrderList.Format, AddressOf FormatGroupOrderItem
        ' The candidate list and the order list share the same mouse handlers, so one tooltip and
        ' its index and text fields serve both lists.
        AddHandler GroupCandidatesInput.MouseMove, AddressOf GroupItemListMouseMove
        AddHandler GroupCandidatesInput.MouseLeave, AddressOf GroupItemListMouseLeave
        AddHandler GroupOrderList.MouseMove, AddressOf GroupItemListMouseMove
        AddHandler GroupOrderList.MouseLeave, AddressOf GroupItemListMouseLeave
        AddHandler Me.VisibleChanged, AddressOf GroupItemToolTipOwnerVisibleChanged
        AddHandler GroupModeInput.SelectedIndexChanged, AddressOf GroupModeChanged
        AddHandler GroupDirectionInput.SelectedIndexChanged, AddressOf GroupPersistentInputChanged
        AddHandler ExactNumeric(GroupSpacingInput).AuthoredInputChanged, AddressOf GroupPersistentInputChanged
        ' The group panel and the editor card are both added to the same docked host panel.
        editorSurfaceHost.Dock = DockStyle.Fill
        editorSurfaceHost.Controls.Add(groupPanel)
        editorSurfaceHost.Controls.Add(editorCard)
        layoutRoot.Dock = DockStyle.Fill
        layoutRoot.BackColor = BridgeModernDialogStyle.CanvasColor
        Me.Controls.Add(layoutRoot)
        ' The layout mode is applied only after the cards, the group panel and the editor host
        ' exist. ReloadAnnotationList then selects the workspace's current annotation, with True
        ' as its second argument.
        SetLayoutMode(mode)
        ReloadAnnotationList(workspace.CurrentAnnotationId, True)
        ' Workspace events are hooked only after the initial list load in the constructor.
        AddHandler workspace.StateChanged, AddressOf WorkspaceStateChanged
        AddHandler workspace.BasisChanged, AddressOf WorkspaceBasisChanged
    End Sub

    Friend ReadOnly Property LayoutMode As ProjectionAnnotationPropertiesLayoutMode
        Get
            Return layoutModeValue
        End Get
    End Property

    Friend ReadOnly Property Draft As DrawingCore.ProjectionAnnotationDocument
        Get
            Return workspace.Draft
        End Get
    End Property

    Friend ReadOnly Property PreviewCandidate As IProjectionAnnotationWorkspaceCandidate
        Get
            Return workspace.PreviewCandidate
        End Get
    End Property

    Friend ReadOnly Property HasPendingAnnotationInput As Boolean
        Get
            ' True when any editor input flag is set or the group inputs are dirty.
            Return pendingInputKeys <> EditorInputKey.None OrElse groupInputDirty
        End Get
    End Property

    Friend Property ActiveSnapModes As DrawingCore.ProjectionSnapModes
        Get
            Return activeSnapModesValue
        End Get
        Set(value As DrawingCore.ProjectionSnapModes)
            ' Validate receives the parameter name and runs before the value is stored.
            DrawingCore.ProjectionSnapModeUtility.Validate(value, NameOf(value))
            activeSnapModesValue = value
        End Set
    End Property

    ''' <summary>
    ''' A dimension drag in progress is checked first. During a drag it refuses with its own status
    ''' message even when no input is pending. Otherwise it refuses only while input is pending, and
    ''' it raises a status message each time it refuses.
    ''' </summary>
    Friend Function TryAllowEditorStateReplacement() As Boolean
        If activeDimensionDrag IsNot Nothing Then
            RaiseStatus("Завершите или отмените перемещение размера.", True)
            Return False
        End If
        If Not HasPendingAnnotationInput Then
            Return True
        End If
        RaiseStatus("Сначала примените или сбросьте ввод аннотации.", True)
        Return False
    End Function

    ''' <summary>
    ''' This is the one case where pending input does not block a palette command. The command must
    ''' be LinearDimension, no annotation may be current, the group inputs must be clean, and the
    ''' pending flags must be exactly Axis. For example, pendingInputKeys = Axis gives True, while
    ''' Axis combined with any other flag gives False.
    ''' </summary>
    Private Function CanConsumePaletteDimensionAxisPreference(command As ProjectionAnnotationPaletteCommand) As Boolean
        Return command = ProjectionAnnotationPaletteCommand.LinearDimension AndAlso
               String.IsNullOrEmpty(CurrentAnnotationId) AndAlso
               Not groupInputDirty AndAlso
               pendingInputKeys = EditorInputKey.Axis
    End Function

    ''' <summary>
    ''' The axis exception is checked first, so it passes even during a dimension drag. Every other
    ''' command falls back to TryAllowEditorStateReplacement, which refuses with a status message.
    ''' </summary>
    Friend Function TryAllowPaletteCommandStateReplacement(command As ProjectionAnnotationPaletteCommand) As Boolean
        If CanConsumePaletteDimensionAxisPreference(command) Then
            Return True
        End If
        Return TryAllowEditorStateReplacement()
    End Function

    Friend ReadOnly Property ActivePaletteCommand As ProjectionAnnotationPaletteCommand
        Get
            ' The pick stages map onto their palette commands: the three dimension stages to
            ' LinearDimension, the two leader stages to Leader, the level stages to LevelMark and
            ' the free-text position stage to FreeText. None and any unlisted stage report
            ' SelectTool.
            Select Case workspace.PickStage
                Case ProjectionElementPickStage.DimensionFirst,
                     ProjectionElementPickStage.DimensionSecond,
                     ProjectionElementPickStage.DimensionPlacement
                    Return ProjectionAnnotationPaletteCommand.LinearDimension
                Case ProjectionElementPickStage.LeaderAnchor,
                     ProjectionElementPickStage.LeaderText
                    Return ProjectionAnnotationPaletteCommand.Leader
                Case ProjectionElementPickStage.LevelAnchor,
                     ProjectionElementPickStage.LevelPlacement
                    Return ProjectionAnnotationPaletteCommand.LevelMark
                Case ProjectionElementPickStage.FreeTextPosition
                    Return ProjectionAnnotationPaletteCommand.FreeText
                Case Else
                    Return ProjectionAnnotationPaletteCommand.SelectTool
            End Select
        End Get
    End Property

    Friend ReadOnly Property SelectedPaletteViewId As String
        Get
            ' Nothing when no view is selected or the selected item is not a ViewChoice.
            Dim choice = TryCast(viewInput.SelectedItem, ViewChoice)
            Return If(choice Is Nothing, Nothing, choice.ViewId)
        End Get
    End Property

    ''' <summary>
    ''' Matches ViewId exactly, with ordinal comparison, and takes the first matching item. An empty
    ''' or Nothing id, or an id that is not found, returns False without touching the selection. On
    ''' a match the index is set inside RunSynchronized, and then UpdateContextualUi runs once.
    ''' </summary>
    Friend Function SelectPaletteViewById(viewId As String) As Boolean
        If String.IsNullOrEmpty(viewId) Then
            Return False
        End If
        Dim selectedIndex = -1
        For index = 0 To viewInput.Items.Count - 1
            Dim choice = TryCast(viewInput.Items(index), ViewChoice)
            If choice IsNot Nothing AndAlso String.Equals(choice.ViewId, viewId, StringComparison.Ordinal) Then
                selectedIndex = index
                Exit For
            End If
        Next
        If selectedIndex < 0 Then
            Return False
        End If
        RunSynchronized(Sub()
                            viewInput.SelectedIndex = selectedIndex
                        End Sub)
        UpdateContextualUi()
        Return True
    End Function

    ''' <summary>
    ''' SelectTool is always allowed, even during a drag or an active pick. Every other command is
    ''' refused while a dimension drag is active or any pick stage is in progress. Pending input
    ''' also refuses it unless the exact Axis-only case in CanConsumePaletteDimensionAxisPreference
    ''' applies, which only LinearDimension can meet.
    ''' </summary>
    Friend Function CanExecutePaletteCommand(command As ProjectionAnnotationPaletteCommand) As Boolean
        If command = ProjectionAnnotationPaletteCommand.SelectTool Then
            Return True
        End If
        Dim replacementAllowed = CanConsumePaletteDimensionAxisPreference(command)
        If activeDimensionDrag IsNot Nothing OrElse
           (HasPendingAnnotationInput AndAlso Not replacementAllowed) OrElse
           workspace.PickStage <> ProjectionElementPickStage.None Then
            Return False
        End If
        Select Case command
            ' Automatic dimensions and free text need no selected view.
            Case ProjectionAnnotationPaletteCommand.AutomaticDimensions,
                 ProjectionAnnotationPaletteCommand.FreeText
                Return True
            Case ProjectionAnnotationPaletteCommand.LinearDimension,
                 ProjectionAnnotationPaletteCommand.Leader,
                 ProjectionAnnotationPaletteCommand.LevelMark
                ' View-bound commands need a selected ViewChoice that is enabled and whose section
                ' mode is not BeamRowSectionOnly. A view in that mode refuses LinearDimension,
                ' Leader and LevelMark alike.
                Dim view = TryCast(viewInput.SelectedItem, ViewChoice)
                Return view IsNot Nothing AndAlso
                       view.Enabled AndAlso
                       view.SectionMode <> DrawingCore.ProjectionSectionMode.BeamRowSectionOnly
            Case ProjectionAnnotationPaletteCommand.Undo
                ' Undo and Redo are available exactly when the matching workspace stack holds at
                ' least one entry.
                Return workspace.UndoValues.Count > 0
            Case ProjectionAnnotationPaletteCommand.Redo
                Return workspace.RedoValues.Count > 0
            ' Any command not listed above, including unknown enum values, is refused.
            Case Else
                Return False
        End Select
    End Function

End Class
