' Edits a pile layout definition through a layout mode selector, a plan reference selector, one
' row per plan axis (interval diagram or single offset) and a fixed top elevation field.
' LoadDefinition pushes a definition into the controls. CaptureDefinition and TryCaptureValidated
' read it back, and the validating path adds mode and context rules. Every handler shares the
' loadingDefinition guard, so programmatic control updates do not count as user edits. Three
' fields decide which plan reference is stored: implicitLegacy, the remembered draft reference and
' the optional explicit reference. UpdateContext supplies the grillage and pile-in-rack flags,
' which change both the displayed reference and whether the elevation field is enabled.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

''' <summary>
''' Вкладка QAT "Сваи" будущей формы расстановки свай по плану.
''' </summary>
Friend Partial Class PileLayoutEditorControl

    ''' <summary>
    ''' Stays True while the loaded definition was Nothing and the user has not changed the mode or
    ''' committed a reference. In that state, Legacy mode captures as Nothing, so a missing
    ''' definition stays missing.
    ''' </summary>
    Private implicitLegacy As Boolean = True
    ''' <summary>
    ''' Set while controls are filled in code, so EditorValueChanged and ReferenceSelectionCommitted
    ''' ignore the change events this raises.
    ''' </summary>
    Private loadingDefinition As Boolean
    Private hasGrillageContext As Boolean
    Private pileInRackContext As Boolean
    ''' <summary>
    ''' Reference kept for ByIntervals mode when the user has made no explicit choice. It is also
    ''' the stored PlanReference fallback.
    ''' </summary>
    Private planReferenceDraft As PilePlanReference = PilePlanReference.SupportHead
    ''' <summary>
    ''' Has a value once the user commits a reference, or when one is loaded. While set, it
    ''' overrides the mode-based default in SynchronizeEffectiveReference.
    ''' </summary>
    Private explicitPlanReferenceDraft As PilePlanReference?

    ''' <summary>
    ''' ApplyRequested comes from the apply button. ModeChanged follows a mode switch or a load.
    ''' LayoutValueChanged follows any user edit of a field.
    ''' </summary>
    Friend Event ApplyRequested As EventHandler
    Friend Event ModeChanged As EventHandler
    Friend Event LayoutValueChanged As EventHandler

    Friend ReadOnly Property RecommendedLogicalHeight As Integer
        Get
            ' Height is chosen per selected mode, with the last value covering Legacy and no
            ' selection. UpdateEditorState copies it into Tag after each state refresh.
            Return If(modeCombo.SelectedIndex = CInt(PileLayoutMode.UnderRacks), 112, If(modeCombo.SelectedIndex = CInt(PileLayoutMode.ByIntervals), 230, 76))
        End Get
    End Property

    ''' <summary>
    ''' The supportHeadCaption text becomes the first plan reference item, so that entry maps to
    ''' PilePlanReference index 0.
    ''' </summary>
    Public Sub New(supportHeadCaption As String)
        Me.Name = "PileLayoutEditor"
        Me.AutoSize = False
        Me.Height = 210

        Dim mainRow As New FlowLayoutPanel() With {.Dock = DockStyle.Top, .AutoSize = True, .WrapContents = True}
        mainRow.Controls.Add(New Label() With {.Text = "Размещение свай", .AutoSize = True, .Margin = New Padding(3, 7, 3, 0)})
        modeCombo.Name = "PileLayoutMode"
        modeCombo.DropDownStyle = ComboBoxStyle.DropDownList
        ' The selected index is cast straight to PileLayoutMode, so this item order must match the
        ' enum's numeric values.
        modeCombo.Items.AddRange(New Object() {"Схема свай от базового края", "По интервалам", "По осям стоек"})
        mainRow.Controls.Add(modeCombo)
        mainRow.Controls.Add(referenceLabel)
        referenceCombo.Name = "PileLayoutPlanReference"
        referenceCombo.DropDownStyle = ComboBoxStyle.DropDownList
        ' Index 0 is the support head and index 1 the grillage, matching the casts to
        ' PilePlanReference in SelectedReference and SynchronizeEffectiveReference.
        referenceCombo.Items.AddRange(New Object() {supportHeadCaption, "Ростверк"})
        mainRow.Controls.Add(referenceCombo)
        mainRow.Controls.Add(New Label() With {.Name = "PileLayoutSupportHeadCaption", .Text = supportHeadCaption, .AutoSize = True, .Visible = False})

        fixedTopPanel.Name = "PileLayoutFixedTopElevation"
        fixedTopPanel.Dock = DockStyle.Top
        fixedTopPanel.AutoSize = True
        fixedTopPanel.Controls.Add(New Label() With {.Text = "Отметка верха свай, м:", .AutoSize = True, .Margin = New Padding(3, 7, 3, 0)})
        fixedTopText.Name = "PileLayoutFixedTopElevationValue"
        fixedTopText.Width = 100
        fixedTopPanel.Controls.Add(fixedTopText)

        axesPanel.Name = "PileLayoutAxes"
        axesPanel.Dock = DockStyle.Fill
        axesPanel.ColumnCount = 5
        ' Row 0 holds the column headers; AddAxisRow fills rows 1 and 2 for the two axes.
        axesPanel.RowCount = 3
        axesPanel.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        axesPanel.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        axesPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 55))
        axesPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 45))
        axesPanel.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        axesPanel.Controls.Add(New Label() With {.Text = "Ось", .AutoSize = True}, 0, 0)
        axesPanel.Controls.Add(New Label() With {.Text = "Режим", .AutoSize = True}, 1, 0)
        axesPanel.Controls.Add(New Label() With {.Text = "Схема, мм", .AutoSize = True}, 2, 0)
        Dim offsetCaption As New Label() With {.Text = "Отступ, мм", .AutoSize = True}
        axesPanel.Controls.Add(offsetCaption, 3, 0)
        editorToolTip.SetToolTip(offsetCaption, "Отступ от края выбранной плановой основы.")
        axesPanel.Controls.Add(New Label() With {.Text = "Результат", .AutoSize = True}, 4, 0)
        alongModeCombo.Name = "PileLayoutAlongMode"
        alongDiagramText.Name = "PileLayoutAlongDiagram"
        alongSingleText.Name = "PileLayoutAlongSingleOffset"
        acrossModeCombo.Name = "PileLayoutAcrossMode"
        acrossDiagramText.Name = "PileLayoutAcrossDiagram"
        acrossSingleText.Name = "PileLayoutAcrossSingleOffset"
        AddAxisRow(1, "Вдоль", alongModeCombo, alongDiagramText, alongSingleText, alongSummary)
        AddAxisRow(2, "Поперёк", acrossModeCombo, acrossDiagramText, acrossSingleText, acrossSummary)

        Const diagramTooltip As String = "2*3500 — два промежутка; крайние числа — отступы."
        editorToolTip.SetToolTip(alongDiagramText, diagramTooltip)
        editorToolTip.SetToolTip(acrossDiagramText, diagramTooltip)
        editorToolTip.SetToolTip(alongSingleText, "Отступ от края выбранной плановой основы.")
        editorToolTip.SetToolTip(acrossSingleText, "Отступ от края выбранной плановой основы.")
        ' The click only raises ApplyRequested; the host decides whether to call
        ' TryCaptureValidated.
        AddHandler applyButton.Click, Sub(sender, e) RaiseEvent ApplyRequested(Me, EventArgs.Empty)

        ' WinForms docks controls from the last added to the first, so mainRow lands at the very
        ' top and the fill panel, added first, takes the space that is left.
        Me.Controls.Add(axesPanel)
        Me.Controls.Add(fixedTopPanel)
        Me.Controls.Add(underRacksHint)
        Me.Controls.Add(modeHint)
        Me.Controls.Add(applyButton)
        Me.Controls.Add(mainRow)

        AddHandler modeCombo.SelectedIndexChanged, AddressOf EditorValueChanged
        AddHandler referenceCombo.SelectedIndexChanged, AddressOf EditorValueChanged
        ' SelectionChangeCommitted fires only on a user pick, not on code assignments. This lets a
        ' real choice become explicit while SynchronizeEffectiveReference changes stay implicit.
        AddHandler referenceCombo.SelectionChangeCommitted, AddressOf ReferenceSelectionCommitted
        AddHandler alongModeCombo.SelectedIndexChanged, AddressOf EditorValueChanged
        AddHandler acrossModeCombo.SelectedIndexChanged, AddressOf EditorValueChanged
        AddHandler alongDiagramText.TextChanged, AddressOf EditorValueChanged
        AddHandler acrossDiagramText.TextChanged, AddressOf EditorValueChanged
        AddHandler alongSingleText.TextChanged, AddressOf EditorValueChanged
        AddHandler acrossSingleText.TextChanged, AddressOf EditorValueChanged
        AddHandler fixedTopText.TextChanged, AddressOf EditorValueChanged
        ' These assignments fire EditorValueChanged with the guard off, which clears
        ' implicitLegacy. LoadDefinition(Nothing) below then restores the default state.
        modeCombo.SelectedIndex = 0
        referenceCombo.SelectedIndex = 0
        alongModeCombo.SelectedIndex = 0
        acrossModeCombo.SelectedIndex = 0
        LoadDefinition(Nothing)
    End Sub

    ''' <summary>
    ''' Throws on a null styler. Inputs are styled first and the button last, after which its height
    ''' is raised to its preferred size in case styling grew the font.
    ''' </summary>
    Friend Sub ApplyHostStyles(inputStyler As Action(Of Control),
                               buttonStyler As Action(Of Button))
        If inputStyler Is Nothing Then Throw New ArgumentNullException(NameOf(inputStyler))
        If buttonStyler Is Nothing Then Throw New ArgumentNullException(NameOf(buttonStyler))

        For Each inputControl In New Control() {
            modeCombo,
            referenceCombo,
            alongModeCombo,
            acrossModeCombo,
            fixedTopText,
            alongDiagramText,
            acrossDiagramText,
            alongSingleText,
            acrossSingleText
        }
            inputStyler(inputControl)
        Next

        buttonStyler(applyButton)
        ' Size.Empty asks for the unconstrained preferred size.
        Dim preferredButtonHeight = applyButton.GetPreferredSize(Size.Empty).Height
        applyButton.MinimumSize = New Size(0, preferredButtonHeight)
        If applyButton.Height < preferredButtonHeight Then applyButton.Height = preferredButtonHeight
    End Sub

    ''' <summary>
    ''' Fills one axis row. The mode items must follow PileLayoutAxisMode order, since CaptureAxis
    ''' and UpdateAxisState compare or cast the raw index.
    ''' </summary>
    Private Sub AddAxisRow(rowIndex As Integer,
                           caption As String,
                           mode As ComboBox,
                           diagram As TextBox,
                           singleOffset As TextBox,
                           summary As Label)
        mode.DropDownStyle = ComboBoxStyle.DropDownList
        mode.Items.AddRange(New Object() {"Интервалы", "Одна свая"})
        diagram.Dock = DockStyle.Fill
        singleOffset.Dock = DockStyle.Fill
        summary.AutoSize = True
        summary.Margin = New Padding(6, 7, 3, 0)
        axesPanel.Controls.Add(New Label() With {.Text = caption, .AutoSize = True, .Margin = New Padding(3, 7, 3, 0)}, 0, rowIndex)
        axesPanel.Controls.Add(mode, 1, rowIndex)
        axesPanel.Controls.Add(diagram, 2, rowIndex)
        axesPanel.Controls.Add(singleOffset, 3, rowIndex)
        axesPanel.Controls.Add(summary, 4, rowIndex)
    End Sub

    ''' <summary>
    ''' Nothing is treated as a default definition and marks the state as implicit legacy. Control
    ''' values are set under the guard, then the reference, visibility and ModeChanged are refreshed
    ''' once at the end.
    ''' </summary>
    Friend Sub LoadDefinition(value As PileLayoutDefinition)
        loadingDefinition = True
        Try
            Dim normalized = If(value, New PileLayoutDefinition())
            modeCombo.SelectedIndex = CInt(normalized.Mode)
            planReferenceDraft = normalized.PlanReference
            explicitPlanReferenceDraft = normalized.ExplicitPlanReference
            ' An explicit reference wins; otherwise the stored draft is shown.
            ' SynchronizeEffectiveReference may still replace it below when no explicit value
            ' exists.
            referenceCombo.SelectedIndex = CInt(If(normalized.ExplicitPlanReference,
                                                   planReferenceDraft))
            LoadAxis(normalized.AlongAxis,
                     alongModeCombo,
                     alongDiagramText,
                     alongSingleText)
            LoadAxis(normalized.AcrossAxis,
                     acrossModeCombo,
                     acrossDiagramText,
                     acrossSingleText)
            ' Written as a plain invariant decimal so the value reads back through
            ' TryParsePlainNumber, which expects a dot separator and no exponent.
            fixedTopText.Text = If(
                normalized.FixedTopElevationM.HasValue,
                PileLayoutXmlCodec.FormatPlainNumber(normalized.FixedTopElevationM.Value),
                String.Empty)
        Finally
            loadingDefinition = False
        End Try
        ' Set after the guard is cleared but before synchronization, which reads no handlers that
        ' would reset it.
        implicitLegacy = value Is Nothing
        SynchronizeEffectiveReference()
        UpdateEditorState()
        RaiseEvent ModeChanged(Me, EventArgs.Empty)
    End Sub

    Private Shared Sub LoadAxis(value As PileLayoutAxisDefinition,
                                mode As ComboBox,
                                diagram As TextBox,
                                singleOffset As TextBox)
        ' A null axis falls back to a default axis definition, so the text boxes always get
        ' values.
        Dim axis = If(value, New PileLayoutAxisDefinition())
        mode.SelectedIndex = CInt(axis.Mode)
        diagram.Text = If(axis.DiagramMm, String.Empty)
        singleOffset.Text = PileLayoutXmlCodec.FormatPlainNumber(axis.SingleOffsetMm)
    End Sub

    Friend Function CaptureDefinition() As PileLayoutDefinition
        ' Nothing is returned only for an untouched implicit state still in Legacy mode. Changing
        ' the mode once, even back to Legacy, makes the result a full definition.
        If implicitLegacy AndAlso modeCombo.SelectedIndex = CInt(PileLayoutMode.Legacy) Then Return Nothing
        Dim value As New PileLayoutDefinition() With {
            .Version = 1,
            .Mode = SelectedMode(),
            .PlanReference = If(explicitPlanReferenceDraft, planReferenceDraft),
            .ExplicitPlanReference = explicitPlanReferenceDraft,
            .AlongAxis = CaptureAxis(alongModeCombo, alongDiagramText, alongSingleText),
            .AcrossAxis = CaptureAxis(acrossModeCombo, acrossDiagramText, acrossSingleText)
        }
        ' Unparsable elevation text leaves FixedTopElevationM at the definition's own default.
        Dim topElevation As Double
        If TryParsePlainNumber(fixedTopText.Text, topElevation) Then
            value.FixedTopElevationM = topElevation
        End If
        Return value
    End Function

    Private Shared Function CaptureAxis(mode As ComboBox,
                                        diagram As TextBox,
                                        singleOffset As TextBox) As PileLayoutAxisDefinition
        Dim singleValue As Double
        ' On failure singleValue stays 0, so an invalid offset is captured as 0 here; only
        ' ValidateActiveAxisInput rejects it.
        TryParsePlainNumber(singleOffset.Text, singleValue)

        Return New PileLayoutAxisDefinition() With {
            .Mode = CType(Math.Max(0, mode.SelectedIndex), PileLayoutAxisMode),
            .DiagramMm = diagram.Text,
            .SingleOffsetMm = singleValue
        }
    End Function

    ''' <summary>
    ''' Every rule failure is thrown and turned into errorText by the catch, including exceptions
    ''' from the diagram parser. Returns True with a Nothing value for the implicit legacy state.
    ''' </summary>
    Friend Function TryCaptureValidated(hasGrillage As Boolean,
                                        pileInRack As Boolean,
                                        ByRef value As PileLayoutDefinition,
                                        ByRef errorText As String) As Boolean
        Try
            Dim definition = CaptureDefinition()
            If definition Is Nothing Then
                value = Nothing
                errorText = Nothing
                Return True
            End If
            If definition.Version <> 1 Then Throw New InvalidOperationException("Версия схемы свай не поддерживается.")
            If definition.Mode = PileLayoutMode.Legacy Then
                ' Legacy passes unchecked unless a reference was chosen explicitly while piles are
                ' embedded in racks.
                If definition.ExplicitPlanReference.HasValue AndAlso pileInRack Then
                    Throw New InvalidOperationException("Для заделки свай в стойки выберите режим «Под стойками».")
                End If
                value = definition
                errorText = Nothing
                Return True
            End If
            If definition.Mode <> PileLayoutMode.ByIntervals AndAlso definition.Mode <> PileLayoutMode.UnderRacks Then
                Throw New InvalidOperationException("Неизвестный режим размещения свай.")
            End If
            ' Applies to both ByIntervals and UnderRacks.
            If hasGrillage AndAlso pileInRack Then
                Throw New InvalidOperationException("Заделка свай в стойки несовместима с ростверком.")
            End If
            If definition.Mode = PileLayoutMode.ByIntervals Then
                ' Single-offset checks run before the pile-in-rack check, so offset errors are
                ' reported first.
                ValidateActiveAxisInput(alongModeCombo, alongSingleText, "продольной")
                ValidateActiveAxisInput(acrossModeCombo, acrossSingleText, "поперечной")
                If pileInRack Then Throw New InvalidOperationException("Для размещения по интервалам отключите заделку свай в стойки.")
                ' The parsed results are discarded; these calls only make an invalid diagram throw
                ' its message.
                PileLayoutDiagramParser.Parse(definition.AlongAxis)
                PileLayoutDiagramParser.Parse(definition.AcrossAxis)
                ' Without a grillage, the top elevation is required and overwrites the captured
                ' value. With a grillage, the field is disabled and whatever was captured is kept.
                If Not hasGrillage Then
                    Dim elevation As Double
                    If Not TryParsePlainNumber(fixedTopText.Text, elevation) OrElse Not IsFinite(elevation) Then
                        Throw New InvalidOperationException("Укажите конечную отметку верха свай.")
                    End If
                    definition.FixedTopElevationM = elevation
                End If
            End If
            value = definition
            errorText = Nothing
            Return True
        Catch ex As Exception
            errorText = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only Single mode is checked. For example "12,5" passes, while "-5", an empty field or "1e3"
    ''' throws.
    ''' </summary>
    Private Shared Sub ValidateActiveAxisInput(mode As ComboBox,
                                               singleOffset As TextBox,
                                               axisCaption As String)
        If mode.SelectedIndex <> CInt(PileLayoutAxisMode.Single) Then Return
        Dim value As Double
        If Not TryParsePlainNumber(singleOffset.Text, value) OrElse value < 0 Then
            Throw New InvalidOperationException(
                "Смещение одиночной сваи по " & axisCaption & " оси должно быть конечным неотрицательным числом.")
        End If
    End Sub

    ''' <summary>
    ''' These flags feed only the reference default and the elevation field's Enabled state;
    ''' TryCaptureValidated takes its own flags.
    ''' </summary>
    Friend Sub UpdateContext(hasGrillage As Boolean,
                             pileInRack As Boolean)
        hasGrillageContext = hasGrillage
        pileInRackContext = pileInRack
        SynchronizeEffectiveReference()
        UpdateEditorState()
    End Sub

    ''' <summary>
    ''' Same -1 guard as CaptureAxis; an empty selection reads as the first mode.
    ''' </summary>
    Private Function SelectedMode() As PileLayoutMode
        Return CType(Math.Max(0, modeCombo.SelectedIndex), PileLayoutMode)
    End Function

    Private Function SelectedReference() As PilePlanReference
        Return CType(Math.Max(0, referenceCombo.SelectedIndex), PilePlanReference)
    End Function

    ''' <summary>
    ''' A mode change clears implicitLegacy. Entering ByIntervals without an explicit reference
    ''' adopts the currently displayed reference as the draft, so a grillage default shown in
    ''' another mode carries over. ModeChanged is raised before LayoutValueChanged.
    ''' </summary>
    Private Sub EditorValueChanged(sender As Object, e As EventArgs)
        If loadingDefinition Then Return
        If sender Is modeCombo Then
            implicitLegacy = False
            If SelectedMode() = PileLayoutMode.ByIntervals AndAlso Not explicitPlanReferenceDraft.HasValue Then
                planReferenceDraft = SelectedReference()
            End If
            SynchronizeEffectiveReference()
        End If
        UpdateEditorState()
        If sender Is modeCombo Then RaiseEvent ModeChanged(Me, EventArgs.Empty)
        RaiseEvent LayoutValueChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Marks the pick as explicit and stored; no resync is needed because the combo already shows
    ''' it.
    ''' </summary>
    Private Sub ReferenceSelectionCommitted(sender As Object, e As EventArgs)
        If loadingDefinition Then Return
        planReferenceDraft = SelectedReference()
        explicitPlanReferenceDraft = planReferenceDraft
        implicitLegacy = False
        RaiseEvent LayoutValueChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Priority runs from the explicit reference, to the draft in ByIntervals, to the grillage
    ''' context. For example, UnderRacks with a grillage in context and no explicit pick selects
    ''' index 1.
    ''' </summary>
    Private Sub SynchronizeEffectiveReference()
        Dim reference = If(explicitPlanReferenceDraft,
                           If(SelectedMode() = PileLayoutMode.ByIntervals,
                              planReferenceDraft,
                              If(hasGrillageContext, PilePlanReference.Grillage, PilePlanReference.SupportHead)))
        ' Restores the previous guard value rather than clearing it, so calls made during a load
        ' stay guarded.
        Dim wasLoading = loadingDefinition
        loadingDefinition = True
        Try
            referenceCombo.SelectedIndex = CInt(reference)
        Finally
            loadingDefinition = wasLoading
        End Try
    End Sub

    Private Sub UpdateEditorState()
        Dim mode = SelectedMode()
        Dim isV1 = mode = PileLayoutMode.ByIntervals
        axesPanel.Visible = isV1
        fixedTopPanel.Visible = isV1
        underRacksHint.Visible = mode = PileLayoutMode.UnderRacks
        modeHint.Visible = mode <> PileLayoutMode.UnderRacks
        ' UnderRacks shows its own hint and hides modeHint, so no text is set for it here.
        If mode = PileLayoutMode.Legacy Then
            modeHint.Text = "Пример: 500+5*800+500 — 5 свай от первого края."
        ElseIf mode = PileLayoutMode.ByIntervals Then
            modeHint.Text = "Пример: 500+4*1000+500 — 5 свай от края; последний отступ — не меньше 500 мм."
        End If
        applyButton.Visible = mode <> PileLayoutMode.Legacy
        ' Elevation input is disabled with a grillage, matching validation that requires it only
        ' without one.
        fixedTopText.Enabled = Not hasGrillageContext
        referenceLabel.Visible = True
        referenceCombo.Visible = True
        referenceCombo.Enabled = mode <> PileLayoutMode.UnderRacks
        Me.Tag = Me.RecommendedLogicalHeight
        UpdateAxisState(alongModeCombo, alongDiagramText, alongSingleText, alongSummary)
        UpdateAxisState(acrossModeCombo, acrossDiagramText, acrossSingleText, acrossSummary)
    End Sub

    ''' <summary>
    ''' True for both non-legacy modes, unlike the local isV1 in UpdateEditorState, which covers
    ''' ByIntervals only.
    ''' </summary>
    Friend ReadOnly Property IsV1Mode As Boolean
        Get
            Return SelectedMode() = PileLayoutMode.ByIntervals OrElse SelectedMode() = PileLayoutMode.UnderRacks
        End Get
    End Property

    ''' <summary>
    ''' Shows "1 свая" for Single mode. Otherwise it parses the diagram and shows the pile count,
    ''' the spans as count minus one, and the required span converted from metres to millimetres.
    ''' </summary>
    Private Shared Sub UpdateAxisState(mode As ComboBox,
                                       diagram As TextBox,
                                       singleOffset As TextBox,
                                       summary As Label)
        Dim [single] = mode.SelectedIndex = CInt(PileLayoutAxisMode.Single)
        diagram.Enabled = Not [single]
        singleOffset.Enabled = [single]
        If [single] Then
            summary.Text = "1 свая"
            Return
        End If
        Try
            Dim parsed = PileLayoutDiagramParser.Parse(New PileLayoutAxisDefinition() With {
                .Mode = PileLayoutAxisMode.Intervals, .DiagramMm = diagram.Text})
            Dim spans = parsed.PositionsM.Length - 1
            summary.Text = String.Format(CultureInfo.CurrentCulture,
                                         "{0} свай · {1} промежутков · {2:0.###} мм",
                                         parsed.PositionsM.Length,
                                         spans,
                                         parsed.RequiredSpanM.Value * 1000.0)
        Catch
            summary.Text = String.Empty
        End Try
    End Sub

    ''' <summary>
    ''' Trims the text and turns a comma into a dot. The pattern admits an optional minus sign and
    ''' digits with an optional fraction, or a leading-dot fraction, so " 12,5 " gives 12.5, "-.5"
    ''' gives -0.5 and "5." gives 5. It rejects "", "+1", "1e3" and "1 000", and any infinite result
    ''' fails IsFinite.
    ''' </summary>
    Friend Shared Function TryParsePlainNumber(text As String, ByRef value As Double) As Boolean
        Dim invariant = (If(text, String.Empty)).Trim().Replace(","c, "."c)
        If Not Regex.IsMatch(invariant, "^-?(?:[0-9]+(?:\.[0-9]*)?|\.[0-9]+)$", RegexOptions.CultureInvariant) Then Return False
        Return Double.TryParse(invariant, NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, value) AndAlso
               IsFinite(value)
    End Function

    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function
End Class
