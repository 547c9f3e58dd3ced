' Declares the controls, working state and outward-facing surface of a WinForms dialog for
' designing bridge cones. The constructor works on a clone of the supplied parameters, prepares
' standard-workflow state when the context asks for it, builds the dialog and loads the first
' cone. Callers read the result through Parameters, or through DraftParameters when the dialog
' closed mid-edit. When PublishRoadTransitionCadRequest closes the dialog with Retry, the
' Requested* properties say what CAD work to do. ReopenStairDesigner and
' ReopenRoadTransitionEditor defer reopening a sub-editor until the form's Shown event fires.
Imports System.Globalization
Imports System.IO

Partial Public NotInheritable Class BridgeConeDesignDialog
    Inherits Form

    ''' <summary>
    ''' Standard-workflow inputs are plain text boxes named after their fields, not NumericUpDown
    ''' controls, so their contents are raw text with no range or digit limits applied by the
    ''' control.
    ''' </summary>
    Private ReadOnly standardUpperTierHeight As New TextBox() With {.Name = "standardUpperTierHeight", .Dock = DockStyle.Fill}
    Private ReadOnly standardMinimumEmbankmentWidth As New TextBox() With {.Name = "standardMinimumEmbankmentWidth", .Dock = DockStyle.Fill}
    Private ReadOnly standardAbutmentWidth As New TextBox() With {.Name = "standardAbutmentWidth", .Dock = DockStyle.Fill}
    Private ReadOnly standardSideSlope As New TextBox() With {.Name = "standardSideSlope", .Dock = DockStyle.Fill}
    Private ReadOnly standardUpperFrontSlope As New TextBox() With {.Name = "standardUpperFrontSlope", .Dock = DockStyle.Fill}
    Private ReadOnly standardMinimumProjection As New TextBox() With {.Name = "standardMinimumProjection", .Dock = DockStyle.Fill}
    Private ReadOnly standardApproachLength As New TextBox() With {.Name = "standardApproachLength", .Dock = DockStyle.Fill}
    Private ReadOnly standardSideExtensionLeftExtent As New TextBox() With {.Name = "standardSideExtensionLeftExtent", .Dock = DockStyle.Fill}
    Private ReadOnly standardSideExtensionRightExtent As New TextBox() With {.Name = "standardSideExtensionRightExtent", .Dock = DockStyle.Fill}
    Private ReadOnly standardSideExtensionLeftReserveLength As New TextBox() With {.Name = "standardSideExtensionLeftReserveLength", .Dock = DockStyle.Fill}
    Private ReadOnly standardSideExtensionRightReserveLength As New TextBox() With {.Name = "standardSideExtensionRightReserveLength", .Dock = DockStyle.Fill}
    ''' <summary>
    ''' The caption offers to enable the side-slope extension; it is only the initial text.
    ''' </summary>
    Private ReadOnly standardSideExtensionToggleButton As New Button() With {.Name = "standardSideExtensionToggleButton", .Text = "Включить продление боковых откосов", .Width = 270, .Height = 32}
    Private ReadOnly standardAxisX As New TextBox() With {.Name = "standardAxisX", .Dock = DockStyle.Fill}
    Private ReadOnly standardCenterY As New TextBox() With {.Name = "standardCenterY", .Dock = DockStyle.Fill}
    Private ReadOnly standardUpperEarthCrestElevation As New TextBox() With {.Name = "standardUpperEarthCrestElevation", .Dock = DockStyle.Fill}
    Private ReadOnly standardGroundElevation As New TextBox() With {.Name = "standardGroundElevation", .Dock = DockStyle.Fill}
    ''' <summary>
    ''' DropDownList style limits the rounding digits to the listed items, so no free text can be
    ''' typed.
    ''' </summary>
    Private ReadOnly standardRoundingDigits As New ComboBox() With {
        .Name = "standardRoundingDigits",
        .DropDownStyle = ComboBoxStyle.DropDownList,
        .Width = 64,
        .Margin = New Padding(3, 4, 3, 4)
    }
    Private ReadOnly standardRoundButton As New Button() With {
        .Name = "standardRoundButton",
        .Text = "Округлить",
        .Width = 116,
        .Height = 30,
        .Margin = New Padding(3, 1, 3, 1)
    }
    Private ReadOnly standardRoadTransitionEnabledCheck As New CheckBox() With {
        .Name = "standardRoadTransitionEnabledCheck",
        .Text = "Строить дорожное сопряжение",
        .AutoSize = True
    }
    Private ReadOnly standardRoadTransitionSummaryLabel As New Label() With {
        .Name = "standardRoadTransitionSummaryLabel",
        .Dock = DockStyle.Fill,
        .AutoSize = False,
        .AutoEllipsis = False,
        .ForeColor = BridgeModernDialogStyle.MutedTextColor,
        .TextAlign = ContentAlignment.MiddleLeft
    }
    Private ReadOnly standardRoadTransitionEditButton As New Button() With {
        .Name = "standardRoadTransitionEditButton",
        .Text = "Настроить сопряжение…",
        .Width = 190,
        .Height = 32
    }
    ''' <summary>
    ''' Tells the user that the analytic S and V figures cover one quarter of the cone, while the
    ''' full calculation grid volumes are shown separately.
    ''' </summary>
    Private ReadOnly standardCalculationCaption As New Label() With {
        .AutoSize = True,
        .Dock = DockStyle.Top,
        .TextAlign = ContentAlignment.MiddleLeft,
        .ForeColor = BridgeModernDialogStyle.MutedTextColor,
        .Text = "Аналитические S и V приведены для одной четверти конуса; объёмы полной расчётной сетки показаны отдельно."
    }
    Private ReadOnly designMinimumSize As New Size(1100, 720)
    Private ReadOnly modernStyle As New BridgeModernDialogStyle()
    ''' <summary>
    ''' Starts at -1, meaning no cone is loaded; the constructor then calls LoadCone(0) to select
    ''' the first cone.
    ''' </summary>
    Private currentConeIndex As Integer = -1
    ''' <summary>
    ''' Holds the geometry results for the preview; it is not ReadOnly, so the whole list can be
    ''' replaced rather than only edited.
    ''' </summary>
    Private previewResults As New List(Of BridgeConeDesignGeometryResult)()
    ''' <summary>
    ''' A 280 ms timer for the preview; it is a component rather than a child control, so Dispose
    ''' releases it explicitly.
    ''' </summary>
    Private ReadOnly previewTimer As New Timer() With {.Interval = 280}
    Private ReadOnly subobjectCombo As New ComboBox()
    Private ReadOnly structureCombo As New ComboBox()
    Private ReadOnly coneCombo As New ComboBox()
    Private ReadOnly enabledCheck As New CheckBox() With {.Text = "Строить выбранный крайний конус", .AutoSize = True}
    Private ReadOnly replacementCheck As New CheckBox() With {.Text = "Заменить ранее созданные конусы", .AutoSize = True}
    ''' <summary>
    ''' Declared as TabControl but built as SectionTabControl, so code using this field sees only
    ''' the base TabControl members.
    ''' </summary>
    Private ReadOnly tabs As TabControl = New SectionTabControl()
    Friend ReadOnly sectionNavigation As New TreeView()
    ''' <summary>
    ''' Section keys are compared ordinally, so lookups are case-sensitive and culture-independent.
    ''' </summary>
    Private ReadOnly sectionPages As New Dictionary(Of String, TabPage)(StringComparer.Ordinal)
    Private ReadOnly previewTabs As New TabControl()
    Private ReadOnly preview As New BridgeConeDesignPreviewControl()
    Private ReadOnly previewModeButtons As New List(Of Button)()
    ''' <summary>
    ''' Fills its cell, cuts long messages with an ellipsis instead of wrapping, and shows them in
    ''' red.
    ''' </summary>
    Private ReadOnly statusLabel As New Label() With {.AutoSize = False, .AutoEllipsis = True, .Dock = DockStyle.Fill, .ForeColor = Color.FromArgb(185, 28, 28)}
    ''' <summary>
    ''' Tooltips stay up for 30 s and appear after 400 ms, which leaves time to read long
    ''' explanatory text.
    ''' </summary>
    Private ReadOnly contentToolTip As New ToolTip() With {.AutoPopDelay = 30000, .InitialDelay = 400, .ReshowDelay = 100}
    Private ReadOnly resultsGrid As New DataGridView()
    Private ReadOnly layersGrid As New DataGridView()
    Private ReadOnly tiersGrid As New DataGridView()
    Private ReadOnly toeSidesGrid As New DataGridView()
    ''' <summary>
    ''' Starts disabled; nothing in this part of the class enables it.
    ''' </summary>
    Private ReadOnly coneDetailButton As New Button() With {.Name = "BridgeConeDetailButton", .Text = "Чертёж выбранного конуса…", .Width = 225, .Height = 34, .Enabled = False}
    Private ReadOnly crestMode As New ComboBox()
    Private ReadOnly crestElevationMode As New ComboBox()
    Private ReadOnly sectionRole As New ComboBox()
    ''' <summary>
    ''' Every numeric field is created through NumberBox, and the nasadka fields through
    ''' NasadkaNumberBox. Count fields such as tierCount and radialSegments pass 0 as the last
    ''' argument, where lengths pass 3.
    ''' </summary>
    Private ReadOnly approachLength As NumericUpDown = NumberBox(0.01D, 1000, 3)
    Private ReadOnly leftWidth As NumericUpDown = NumberBox(0.01D, 1000, 3)
    Private ReadOnly rightWidth As NumericUpDown = NumberBox(0.01D, 1000, 3)
    Private ReadOnly leftWidening As NumericUpDown = NumberBox(0D, 1000, 3)
    Private ReadOnly rightWidening As NumericUpDown = NumberBox(0D, 1000, 3)
    Private ReadOnly abutmentBerm As NumericUpDown = NumberBox(0D, 100, 3)
    Private ReadOnly nasadkaConnectionEnabled As New CheckBox() With {.Text = "Сопрягать конус с фактическим верхом насадки", .AutoSize = True}
    Private ReadOnly nasadkaFinishedDrop As NumericUpDown = NasadkaNumberBox(0D, 100, 3)
    Private ReadOnly nasadkaShelfWidth As NumericUpDown = NasadkaNumberBox(0D, 100, 3)
    Private ReadOnly nasadkaShelfCrossfall As NumericUpDown = NasadkaNumberBox(-10000, 10000, 3)
    Private ReadOnly nasadkaLeftTaperLength As NumericUpDown = NasadkaNumberBox(0D, 1000, 3)
    Private ReadOnly nasadkaRightTaperLength As NumericUpDown = NasadkaNumberBox(0D, 1000, 3)
    ''' <summary>
    ''' The bounds of -10000 to 10000 allow negative crest and ground elevations.
    ''' </summary>
    Private ReadOnly crestElevation As NumericUpDown = NumberBox(-10000, 10000, 3)
    ''' <summary>
    ''' The gradients, the offset and the vertical offset use free text boxes rather than bounded
    ''' numeric boxes.
    ''' </summary>
    Private ReadOnly crestLongitudinalGradient As New TextBox()
    Private ReadOnly crestTransverseGradient As New TextBox()
    Private ReadOnly supportWingTopOffset As New TextBox()
    Private ReadOnly roadReference As New ComboBox()
    Private ReadOnly roadProfileVerticalOffset As New TextBox()
    Private ReadOnly negativeOffsetGradient As New TextBox()
    Private ReadOnly positiveOffsetGradient As New TextBox()
    Private ReadOnly groundMode As New ComboBox()
    Private ReadOnly groundElevation As NumericUpDown = NumberBox(-10000, 10000, 3)
    Private ReadOnly allowTerrainFallbackCheck As New CheckBox() With {.Name = "allowTerrainFallbackCheck", .Text = "Резервная отметка при разрывах ЦМР", .AutoSize = True}
    Private ReadOnly frontSlope As NumericUpDown = NumberBox(0.01D, 20, 3)
    Private ReadOnly leftSlope As NumericUpDown = NumberBox(0.01D, 20, 3)
    Private ReadOnly rightSlope As NumericUpDown = NumberBox(0.01D, 20, 3)
    Private ReadOnly tierCount As NumericUpDown = NumberBox(1, 20, 0)
    Private ReadOnly tierHeight As NumericUpDown = NumberBox(0.01D, 50, 3)
    Private ReadOnly tierBerm As NumericUpDown = NumberBox(0D, 100, 3)
    Private ReadOnly boundaryStep As NumericUpDown = NumberBox(0.05D, 20, 3)
    Private ReadOnly radialSegments As NumericUpDown = NumberBox(4, 200, 0)
    Private ReadOnly maxRayLength As NumericUpDown = NumberBox(1, 2000, 3)
    Private ReadOnly toeMode As New ComboBox()
    Private ReadOnly toeTerrainConformance As New ComboBox()
    Private ReadOnly supportSubtraction As New ComboBox()
    Private ReadOnly toeWidth As NumericUpDown = NumberBox(0D, 100, 3)
    Private ReadOnly toeBottomWidthCheck As New CheckBox() With {.Text = "Задать ширину низа отдельно", .AutoSize = True}
    Private ReadOnly toeBottomWidth As NumericUpDown = NumberBox(0D, 100, 3)
    Private ReadOnly toeBottomAlignment As New ComboBox()
    Private ReadOnly toeDepth As NumericUpDown = NumberBox(0D, 100, 3)
    Private ReadOnly riprapWidth As NumericUpDown = NumberBox(0D, 100, 3)
    Private ReadOnly riprapThickness As NumericUpDown = NumberBox(0D, 100, 3)
    Private ReadOnly protectionLongitudinalJointSpacing As NumericUpDown = NumberBox(0.001D, 10000, 3)
    Private ReadOnly protectionTransverseJointSpacing As NumericUpDown = NumberBox(0.001D, 10000, 3)
    Private ReadOnly toeBySideCheck As New CheckBox() With {.Text = "Настраивать отдельно по сторонам", .AutoSize = True}
    Private ReadOnly surfaceReference As New ComboBox()

    ''' <summary>
    ''' Both arguments are required. The dialog edits BridgeConeDesignParameters.Clone(parameters),
    ''' not the caller's object, and stores the context before InitializeStandardEditorState and
    ''' InitializeDialog use it. LoadCone(0) runs last, once all controls exist.
    ''' </summary>
    Public Sub New(parameters As BridgeConeDesignParameters, geometryContext As BridgeConeDesignDialogContext)
        If parameters Is Nothing Then Throw New ArgumentNullException(NameOf(parameters))
        If geometryContext Is Nothing Then Throw New ArgumentNullException(NameOf(geometryContext))
        working = BridgeConeDesignParameters.Clone(parameters)
        context = geometryContext
        If context.IsStandardWorkflow Then InitializeStandardEditorState()
        InitializeDialog()
        LoadCone(0)
    End Sub

    ''' <summary>
    ''' Reading this property has side effects. In the standard workflow it returns
    ''' CreateStandardAcceptCandidate. Otherwise it writes the control values into working, runs
    ''' ValidateParameters on them, and only then returns a clone, so an invalid state surfaces as
    ''' an exception from the getter.
    ''' </summary>
    Public ReadOnly Property Parameters As BridgeConeDesignParameters
        Get
            If context.IsStandardWorkflow Then Return CreateStandardAcceptCandidate()
            CommitControls()
            BridgeConeDesignGeometry.ValidateParameters(working)
            Return BridgeConeDesignParameters.Clone(working)
        End Get
    End Property

    ''' <summary>
    ''' Returns draftValue when PublishRoadTransitionCadRequest has stored a snapshot, otherwise
    ''' working. It runs no CommitControls and no validation, so the draft may be incomplete. In the
    ''' standard workflow the raw editor state is saved first so the clone includes it.
    ''' </summary>
    Public ReadOnly Property DraftParameters As BridgeConeDesignParameters
        Get
            If context.IsStandardWorkflow Then SaveCurrentStandardRawState()
            Return BridgeConeDesignParameters.Clone(If(draftValue, working))
        End Get
    End Property

    ''' <summary>
    ''' Exposes requestValue as it was last assigned, with no copy.
    ''' </summary>
    Public ReadOnly Property Request As BridgeDeckDialogRequest
        Get
            Return requestValue
        End Get
    End Property

    Public ReadOnly Property RequestedSubobjectId As String
        Get
            ' SelectedValue is Nothing when no item is selected, and Convert.ToString then yields
            ' an empty string rather than Nothing.
            Return Convert.ToString(subobjectCombo.SelectedValue, CultureInfo.InvariantCulture)
        End Get
    End Property

    Public ReadOnly Property RequestedStructureId As String
        Get
            Return Convert.ToString(structureCombo.SelectedValue, CultureInfo.InvariantCulture)
        End Get
    End Property

    ''' <summary>
    ''' True only when the context requires legacy replacement and the user also ticked the
    ''' replacement box; ticking the box alone has no effect.
    ''' </summary>
    Public ReadOnly Property ReplaceLegacyV1 As Boolean
        Get
            Return context.LegacyReplacementRequired AndAlso replacementCheck.Checked
        End Get
    End Property

    Public ReadOnly Property RequestedStairPlacement As Boolean
        Get
            Return requestedStairPlacementValue
        End Get
    End Property

    Public ReadOnly Property RequestedStairConeId As String
        Get
            Return requestedStairConeIdValue
        End Get
    End Property

    Public ReadOnly Property RequestedStairPlacementId As String
        Get
            Return requestedStairIdValue
        End Get
    End Property

    Friend ReadOnly Property RequestedRoadTransitionCad As Boolean
        Get
            Return requestedRoadTransitionCadValue
        End Get
    End Property

    Friend ReadOnly Property RequestedRoadTransitionConeId As String
        Get
            Return requestedRoadTransitionConeIdValue
        End Get
    End Property

    Friend ReadOnly Property RequestedRoadTransitionRequest As BridgeConeRoadTransitionCadRequest
        Get
            Return requestedRoadTransitionRequestValue
        End Get
    End Property

    Friend ReadOnly Property RequestedRoadTransitionEditorState As BridgeConeRoadTransitionEditorState
        Get
            ' Hands out a Clone of the stored editor state, or Nothing when none was stored.
            Return If(requestedRoadTransitionEditorStateValue Is Nothing,
                      Nothing, requestedRoadTransitionEditorStateValue.Clone())
        End Get
    End Property

    ''' <summary>
    ''' Stores the target ids and opens the stair designer from the Shown event, that is, once the
    ''' form is visible. Each call adds another Shown handler.
    ''' </summary>
    Public Sub ReopenStairDesigner(coneId As String, stairId As String)
        reopenStairConeId = coneId
        reopenStairId = stairId
        AddHandler Me.Shown,
            Sub(sender As Object, e As EventArgs) ReopenStairDesignerNow()
    End Sub

    ''' <summary>
    ''' Hands a road-transition CAD request back to the caller by closing the dialog with Retry. The
    ''' caller then reads the RequestedRoadTransition* properties and DraftParameters.
    ''' </summary>
    Friend Sub PublishRoadTransitionCadRequest(coneIndex As Integer,
                                               request As BridgeConeRoadTransitionCadRequest,
                                               typedDraft As BridgeConeStandardRoadTransitionParameters,
                                               editorState As BridgeConeRoadTransitionEditorState)
        ' The index must address an existing cone; with two cones, only 0 and 1 pass, and 2
        ' throws.
        If coneIndex < 0 OrElse coneIndex >= working.Cones.Count Then Throw New ArgumentOutOfRangeException(NameOf(coneIndex))
        ' All three objects are needed together, so a missing one stops the method before any
        ' state changes.
        If request Is Nothing OrElse typedDraft Is Nothing OrElse editorState Is Nothing Then Throw New InvalidDataException("CAD-запрос сопряжения задан не полностью.")
        ' Raw standard-editor input is saved before the typed draft is written, so the snapshot
        ' below includes both.
        SaveCurrentStandardRawState()
        working.Cones(coneIndex).StandardRoadTransition = CloneStandardRoadTransition(typedDraft)
        ' Snapshots working after the draft is applied, so DraftParameters returns this state
        ' after the dialog closes.
        draftValue = BridgeConeDesignParameters.Clone(working)
        requestedRoadTransitionCadValue = True
        ' Records the cone by Id rather than by index, so the caller can find it again in the
        ' snapshot.
        requestedRoadTransitionConeIdValue = working.Cones(coneIndex).Id
        requestedRoadTransitionRequestValue = request
        requestedRoadTransitionEditorStateValue = editorState.Clone()
        ' Retry distinguishes this exit from OK and Cancel; it must be set before Close so the
        ' caller sees it.
        DialogResult = DialogResult.Retry
        Close()
    End Sub

    ''' <summary>
    ''' Like ReopenStairDesigner, this stores the target and waits for Shown. The editor state is
    ''' kept as a Clone, or Nothing when none is given.
    ''' </summary>
    Friend Sub ReopenRoadTransitionEditor(coneId As String,
                                          editorState As BridgeConeRoadTransitionEditorState)
        reopenRoadTransitionConeId = coneId
        reopenRoadTransitionEditorState = If(editorState Is Nothing,
                                             Nothing, editorState.Clone())
        AddHandler Me.Shown,
            Sub(sender As Object, e As EventArgs) ReopenRoadTransitionEditorNow()
    End Sub

    Public Sub SetSubobjectChoices(choices As IEnumerable(Of BridgeDeckSubobjectChoice), selectedId As String)
        ' The flag stays set while DataSource and SelectedValue are assigned, since those
        ' assignments raise selection events. Finally clears it even if binding throws.
        bindingTargets = True
        Try
            subobjectCombo.DisplayMember = "DisplayName"
            subobjectCombo.ValueMember = "Id"
            ' ToList materialises the choices once, so the combo binds to a fixed list and not a
            ' lazily re-enumerated sequence.
            subobjectCombo.DataSource = choices.ToList()
            subobjectCombo.SelectedValue = selectedId
        Finally
            bindingTargets = False
        End Try
    End Sub

    Public Sub SetStructureChoices(choices As IEnumerable(Of BridgeDeckStructureChoice), selectedId As String)
        bindingTargets = True
        Try
            structureCombo.DisplayMember = "DisplayName"
            structureCombo.ValueMember = "Id"
            ' Choices marked IsNew are dropped, so a selectedId naming a new structure matches no
            ' item.
            structureCombo.DataSource = choices.Where(Function(item) Not item.IsNew).ToList()
            structureCombo.SelectedValue = selectedId
        Finally
            bindingTargets = False
        End Try
    End Sub

    ''' <summary>
    ''' The timer and tooltip are components, not child controls, and so are not disposed along with
    ''' the form's controls. They are released here together with the style object, and only when
    ''' disposing is true.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            previewTimer.Dispose()
            contentToolTip.Dispose()
            modernStyle.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
