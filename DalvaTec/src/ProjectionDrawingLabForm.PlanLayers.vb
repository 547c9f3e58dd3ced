' Builds and drives a tab where each plan category's visibility and stroke style is edited as a
' draft. Edits go into draftHiddenPlanCategoryKeys and draftPlanCategoryStyles and stay pending
' until the user presses the apply button, which runs ApplyLayout. Selecting a list row runs
' SyncSelectedPlanCategoryStyleControls, which copies that category's draft style into the colour,
' width and pattern editors. Each editor's change handler passes its guards, then writes through
' SetSelectedPlanCategoryStyle, which marks the settings pending and re-syncs. The shared
' synchronizing flag stops these handlers from reacting to values the code sets itself, and
' PlanLayerControlsCanChange decides whether anything may be edited at all.
Imports System.ComponentModel
Imports System.Globalization
Imports DalvaTec.DrawingCore
Imports DalvaTec.DrawingView

Partial Friend NotInheritable Class ProjectionDrawingLabForm
    Inherits Form

    ''' <summary>
    ''' Creates the tab's layout and attaches every event handler, so it is meant to run once: a
    ''' second call would add the controls and handlers again.
    ''' </summary>
    Private Function BuildPlanLayersPage() As TabPage
        planLayersTab.BackColor = BridgeModernDialogStyle.CardColor
        planLayersTab.Padding = New Padding(8)

        ' The five rows are the description, the category list taking the leftover height, the
        ' unavailable-categories note, the appearance group at 142 px and the button block at 120
        ' px, which holds three 38 px rows.
        Dim page As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 5
        }
        page.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        page.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        page.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        page.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        page.RowStyles.Add(New RowStyle(SizeType.Absolute, 142.0F))
        page.RowStyles.Add(New RowStyle(SizeType.Absolute, 120.0F))

        Dim description As New Label With {
            .AutoSize = True,
            .MaximumSize = New Size(360, 0),
            .Padding = New Padding(0, 0, 0, 2),
            .ForeColor = BridgeModernDialogStyle.MutedTextColor,
            .Text = "Настройте видимость и оформление категорий плана. Изменения применяются вместе с параметрами листа."
        }
        page.Controls.Add(description, 0, 0)

        planLayersList.Dock = DockStyle.Fill
        planLayersList.View = View.Details
        planLayersList.HeaderStyle = ColumnHeaderStyle.None
        planLayersList.CheckBoxes = True
        planLayersList.FullRowSelect = True
        planLayersList.HideSelection = False
        planLayersList.MultiSelect = False
        ' The list has one unnamed column and no header, and the SizeChanged handler below keeps
        ' that column as wide as the control.
        planLayersList.Columns.Add(String.Empty, 350)
        ' ItemCheck fires before the check state changes, so PlanLayerItemCheck can still veto a
        ' click by resetting e.NewValue.
        AddHandler planLayersList.ItemCheck, AddressOf PlanLayerItemCheck
        AddHandler planLayersList.SizeChanged,
            Sub(sender, e)
                If planLayersList.Columns.Count > 0 Then
                    ' The column fills the client width less 4 px, with a floor of 40 px: a 300 px
                    ' client gives 296, and a 30 px client gives 40.
                    planLayersList.Columns(0).Width = Math.Max(40, planLayersList.ClientSize.Width - 4)
                End If
            End Sub
        page.Controls.Add(planLayersList, 0, 1)

        unavailablePlanLayersLabel.AutoSize = True
        unavailablePlanLayersLabel.Dock = DockStyle.Fill
        unavailablePlanLayersLabel.ForeColor = BridgeModernDialogStyle.MutedTextColor
        unavailablePlanLayersLabel.Padding = New Padding(0, 2, 0, 2)
        page.Controls.Add(unavailablePlanLayersLabel, 0, 2)

        planLayerAppearanceGroup.Text = "Оформление выбранной категории"
        planLayerAppearanceGroup.Dock = DockStyle.Fill
        planLayerAppearanceGroup.Margin = New Padding(0, 3, 0, 3)
        planLayerAppearanceGroup.ForeColor = BridgeModernDialogStyle.TextColor

        Dim appearance As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 3,
            .Padding = New Padding(6, 3, 6, 5)
        }
        ' The appearance grid has a 96 px label column, a stretching editor column and an 84 px
        ' column for the colour and reset buttons, with three equal rows.
        appearance.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 96.0F))
        appearance.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        appearance.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 84.0F))
        appearance.RowStyles.Add(New RowStyle(SizeType.Percent, 33.333F))
        appearance.RowStyles.Add(New RowStyle(SizeType.Percent, 33.333F))
        appearance.RowStyles.Add(New RowStyle(SizeType.Percent, 33.334F))

        Dim colorLabel As New Label With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Text = "Цвет"
        }
        Dim widthLabel As New Label With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Text = "Толщина, мм"
        }
        Dim patternLabel As New Label With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Text = "Тип линии"
        }

        planLayerUseDefaultColor.Text = "По умолчанию"
        planLayerUseDefaultColor.Dock = DockStyle.Fill
        planLayerUseDefaultColor.TextAlign = ContentAlignment.MiddleLeft

        ConfigurePlanLayerButton(planLayerColorButton, "Выбрать…",
            AddressOf ChoosePlanLayerColor, False)

        modernStyle.ConfigureCombo(planLayerLineWidthInput, False)
        planLayerLineWidthInput.Dock = DockStyle.Fill
        planLayerLineWidthInput.Margin = New Padding(2, 3, 2, 3)
        ' Index 0 holds a Nothing value that means no width override, and SelectPlanLayerLineWidth
        ' depends on this when it selects index 0 for a null width and searches only from index 1.
        planLayerLineWidthInput.Items.Add(New ChoiceItem("По умолчанию", Nothing))
        ' The list text uses at most two decimals in the current culture, so 0.125 would show as
        ' "0.13" or "0,13", while the item keeps the exact Double for matching and storing.
        For Each lineWidth As Double In ProjectionPlanCategoryStyle.GetSupportedLineWidthsMm()
            planLayerLineWidthInput.Items.Add(New ChoiceItem(
                lineWidth.ToString("0.##", CultureInfo.CurrentCulture), lineWidth))
        Next
        planLayerLineWidthInput.SelectedIndex = 0

        modernStyle.ConfigureCombo(planLayerLinePatternInput, False)
        planLayerLinePatternInput.Dock = DockStyle.Fill
        planLayerLinePatternInput.Margin = New Padding(2, 3, 2, 3)
        ' As with width, the Nothing entry at index 0 stands for the default pattern, and
        ' SelectPlanLayerLinePattern matches a null pattern to it.
        planLayerLinePatternInput.Items.Add(New ChoiceItem("По умолчанию", Nothing))
        planLayerLinePatternInput.Items.Add(New ChoiceItem(
            "Сплошная", ProjectionPlanLinePattern.Solid))
        planLayerLinePatternInput.Items.Add(New ChoiceItem(
            "Штриховая", ProjectionPlanLinePattern.Dashed))
        planLayerLinePatternInput.Items.Add(New ChoiceItem(
            "Штрихпунктирная", ProjectionPlanLinePattern.DashDot))
        planLayerLinePatternInput.SelectedIndex = 0

        ConfigurePlanLayerButton(resetSelectedPlanLayerStyleButton, "Сбросить",
            AddressOf ResetSelectedPlanLayerStyle, False)

        appearance.Controls.Add(colorLabel, 0, 0)
        appearance.Controls.Add(planLayerUseDefaultColor, 1, 0)
        appearance.Controls.Add(planLayerColorButton, 2, 0)
        appearance.Controls.Add(widthLabel, 0, 1)
        appearance.Controls.Add(planLayerLineWidthInput, 1, 1)
        ' The width row has no action button, so its combo spans the editor and button columns.
        appearance.SetColumnSpan(planLayerLineWidthInput, 2)
        appearance.Controls.Add(patternLabel, 0, 2)
        appearance.Controls.Add(planLayerLinePatternInput, 1, 2)
        appearance.Controls.Add(resetSelectedPlanLayerStyleButton, 2, 2)
        planLayerAppearanceGroup.Controls.Add(appearance)
        page.Controls.Add(planLayerAppearanceGroup, 0, 3)

        Dim layerButtons As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 3,
            .Margin = Padding.Empty
        }
        layerButtons.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        layerButtons.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        layerButtons.RowStyles.Add(New RowStyle(SizeType.Absolute, 38.0F))
        layerButtons.RowStyles.Add(New RowStyle(SizeType.Absolute, 38.0F))
        layerButtons.RowStyles.Add(New RowStyle(SizeType.Absolute, 38.0F))

        ' Show-all and hide-all share SetAvailablePlanLayersVisible, while the primary-styled
        ' apply button calls ApplyLayout, which commits the drafts.
        ConfigurePlanLayerButton(showAllPlanLayersButton, "Показать всё",
            Sub() SetAvailablePlanLayersVisible(True), False)
        ConfigurePlanLayerButton(hideAllPlanLayersButton, "Скрыть всё",
            Sub() SetAvailablePlanLayersVisible(False), False)
        ConfigurePlanLayerButton(showSelectedPlanLayerButton, "Только выбранную",
            AddressOf ShowOnlySelectedPlanLayer, False)
        ConfigurePlanLayerButton(applyPlanLayersButton, "Применить изменения",
            AddressOf ApplyLayout, True)

        layerButtons.Controls.Add(showAllPlanLayersButton, 0, 0)
        layerButtons.Controls.Add(hideAllPlanLayersButton, 1, 0)
        layerButtons.Controls.Add(showSelectedPlanLayerButton, 0, 1)
        layerButtons.SetColumnSpan(showSelectedPlanLayerButton, 2)
        layerButtons.Controls.Add(applyPlanLayersButton, 0, 2)
        layerButtons.SetColumnSpan(applyPlanLayersButton, 2)
        page.Controls.Add(layerButtons, 0, 4)

        ' These handlers are attached after both combos have been filled and set to index 0, so
        ' that setup does not run the change handlers.
        AddHandler planLayersList.SelectedIndexChanged, AddressOf SelectedPlanLayerChanged
        AddHandler planLayerUseDefaultColor.CheckedChanged, AddressOf PlanLayerDefaultColorChanged
        AddHandler planLayerLineWidthInput.SelectedIndexChanged, AddressOf PlanLayerLineWidthChanged
        AddHandler planLayerLinePatternInput.SelectedIndexChanged, AddressOf PlanLayerLinePatternChanged

        planLayersTab.Controls.Add(page)
        ' Fills the editors from the current selection's draft and then sets which controls are
        ' enabled.
        SyncSelectedPlanCategoryStyleControls()
        UpdatePlanLayerControlState()
        Return planLayersTab
    End Function

    ''' <summary>
    ''' Wraps any Action in a Click handler; primary only changes how modernStyle styles the button.
    ''' </summary>
    Private Sub ConfigurePlanLayerButton(button As Button, caption As String, action As Action, Optional primary As Boolean = False)
        button.Text = caption
        button.Dock = DockStyle.Fill
        button.Margin = New Padding(2)
        modernStyle.ConfigureButton(button, primary)
        AddHandler button.Click, Sub() action()
    End Sub

    ''' <summary>
    ''' Reloads the editors for the newly selected category, except while the code itself is
    ''' changing the selection.
    ''' </summary>
    Private Sub SelectedPlanLayerChanged(sender As Object, e As EventArgs)
        If synchronizing Then
            Return
        End If

        SyncSelectedPlanCategoryStyleControls()
    End Sub

    ''' <summary>
    ''' Checking the box clears the colour override, and unchecking it stores 0 (black) as a
    ''' placeholder until a colour is picked. The draft's width and pattern are passed through
    ''' unchanged.
    ''' </summary>
    Private Sub PlanLayerDefaultColorChanged(sender As Object, e As EventArgs)
        If synchronizing Then
            Return
        End If

        ' When pending annotation input blocks the edit, re-syncing puts the checkbox back to the
        ' value held in the draft.
        If RejectPendingAnnotationInput() Then
            SyncSelectedPlanCategoryStyleControls()
            Return
        End If

        If Not PlanLayerControlsCanChange() Then
            Return
        End If

        Dim categoryKey = SelectedPlanCategoryKey()
        If categoryKey Is Nothing Then
            Return
        End If

        Dim draftStyle = DraftPlanCategoryStyle(categoryKey)
        ' For example, a draft with width 0.5 and Dashed, when the box is unchecked, becomes (0,
        ' 0.5, Dashed).
        SetSelectedPlanCategoryStyle(
            If(planLayerUseDefaultColor.Checked, CType(Nothing, Integer?), 0),
            If(draftStyle Is Nothing, CType(Nothing, Double?), draftStyle.LineWidthMm),
            If(draftStyle Is Nothing, CType(Nothing, ProjectionPlanLinePattern?), draftStyle.LinePattern))
    End Sub

    ''' <summary>
    ''' Opens a colour dialog that starts at the draft colour, or at black when the category has no
    ''' colour override.
    ''' </summary>
    Private Sub ChoosePlanLayerColor()
        If RejectPendingAnnotationInput() OrElse
           Not PlanLayerControlsCanChange() Then
            Return
        End If

        Dim categoryKey = SelectedPlanCategoryKey()
        If categoryKey Is Nothing Then
            Return
        End If

        Dim draftStyle = DraftPlanCategoryStyle(categoryKey)
        Using dialog As New ColorDialog With {
            .AnyColor = True,
            .FullOpen = True,
            .Color = If(draftStyle IsNot Nothing AndAlso draftStyle.StrokeRgb.HasValue,
                        ColorFromRgb(draftStyle.StrokeRgb.Value),
                        Color.Black)}
            ' The dialog's result goes to CompletePlanCategoryColorSelection, which reads the
            ' selection and draft again once the modal dialog has closed.
            CompletePlanCategoryColorSelection(dialog.ShowDialog(Me), dialog.Color)
        End Using
    End Sub

    Private Sub CompletePlanCategoryColorSelection(result As DialogResult,
                                                   selectedColor As Color)
        ' A cancelled dialog, or pending annotation input at the moment it closes, leaves the
        ' draft as it was.
        If result <> DialogResult.OK OrElse RejectPendingAnnotationInput() Then
            Return
        End If

        Dim categoryKey = SelectedPlanCategoryKey()
        If categoryKey Is Nothing Then
            Return
        End If

        Dim draftStyle = DraftPlanCategoryStyle(categoryKey)
        ' Packs the colour as 0xRRGGBB and drops alpha: R=255, G=128, B=0 gives 16711680 + 32768 +
        ' 0 = 16744448 (0xFF8000).
        Dim strokeRgb As Integer = CInt(selectedColor.R) << 16 Or CInt(selectedColor.G) << 8 Or CInt(selectedColor.B)
        SetSelectedPlanCategoryStyle(
            strokeRgb,
            If(draftStyle Is Nothing, CType(Nothing, Double?), draftStyle.LineWidthMm),
            If(draftStyle Is Nothing, CType(Nothing, ProjectionPlanLinePattern?), draftStyle.LinePattern))
    End Sub

    ''' <summary>
    ''' Keeps the draft's colour and pattern and takes the width from the combo, where the default
    ''' entry yields Nothing and so clears the width override.
    ''' </summary>
    Private Sub PlanLayerLineWidthChanged(sender As Object, e As EventArgs)
        If synchronizing Then
            Return
        End If

        If RejectPendingAnnotationInput() Then
            SyncSelectedPlanCategoryStyleControls()
            Return
        End If

        If Not PlanLayerControlsCanChange() Then
            Return
        End If

        Dim categoryKey = SelectedPlanCategoryKey()
        If categoryKey Is Nothing Then
            Return
        End If

        Dim draftStyle = DraftPlanCategoryStyle(categoryKey)
        SetSelectedPlanCategoryStyle(
            If(draftStyle Is Nothing, CType(Nothing, Integer?), draftStyle.StrokeRgb),
            SelectedOptionalChoiceValue(Of Double)(planLayerLineWidthInput),
            If(draftStyle Is Nothing, CType(Nothing, ProjectionPlanLinePattern?), draftStyle.LinePattern))
    End Sub

    ''' <summary>
    ''' Keeps the draft's colour and width and takes the pattern from the combo, where the default
    ''' entry yields Nothing.
    ''' </summary>
    Private Sub PlanLayerLinePatternChanged(sender As Object, e As EventArgs)
        If synchronizing Then
            Return
        End If

        If RejectPendingAnnotationInput() Then
            SyncSelectedPlanCategoryStyleControls()
            Return
        End If

        If Not PlanLayerControlsCanChange() Then
            Return
        End If

        Dim categoryKey = SelectedPlanCategoryKey()
        If categoryKey Is Nothing Then
            Return
        End If

        Dim draftStyle = DraftPlanCategoryStyle(categoryKey)
        SetSelectedPlanCategoryStyle(
            If(draftStyle Is Nothing, CType(Nothing, Integer?), draftStyle.StrokeRgb),
            If(draftStyle Is Nothing, CType(Nothing, Double?), draftStyle.LineWidthMm),
            SelectedOptionalChoiceValue(Of ProjectionPlanLinePattern)(planLayerLinePatternInput))
    End Sub

    ''' <summary>
    ''' Dropping the draft entry clears all three overrides at once. Settings are marked pending
    ''' only when an entry was actually removed.
    ''' </summary>
    Private Sub ResetSelectedPlanLayerStyle()
        If RejectPendingAnnotationInput() OrElse
           Not PlanLayerControlsCanChange() Then
            Return
        End If

        Dim categoryKey = SelectedPlanCategoryKey()
        If categoryKey IsNot Nothing AndAlso
           draftPlanCategoryStyles.Remove(categoryKey) Then
            MarkPlanLayersPending("Оформление категории плана изменено. Нажмите «Применить изменения».")
            SyncSelectedPlanCategoryStyleControls()
        End If
    End Sub

    ''' <summary>
    ''' Writes the draft style for the selected category. The dictionary holds no all-null style,
    ''' because an all-null request removes the entry instead. A request equal to the current draft
    ''' does nothing, so settings are not marked pending without a change.
    ''' </summary>
    Private Sub SetSelectedPlanCategoryStyle(strokeRgb As Integer?,
                                             lineWidthMm As Double?,
                                             linePattern As ProjectionPlanLinePattern?)
        If synchronizing OrElse
           Not PlanLayerControlsCanChange() Then
            Return
        End If

        Dim categoryKey = SelectedPlanCategoryKey()
        If categoryKey Is Nothing Then
            Return
        End If

        Dim currentStyle = DraftPlanCategoryStyle(categoryKey)
        ' With no existing draft, an all-null request is already satisfied. With an existing
        ' draft, all three values must match before the write is skipped.
        If currentStyle Is Nothing Then
            If Not strokeRgb.HasValue AndAlso
               Not lineWidthMm.HasValue AndAlso
               Not linePattern.HasValue Then
                Return
            End If
        ElseIf Nullable.Equals(currentStyle.StrokeRgb, strokeRgb) AndAlso
               Nullable.Equals(currentStyle.LineWidthMm, lineWidthMm) AndAlso
               Nullable.Equals(currentStyle.LinePattern, linePattern) Then
            Return
        End If

        ' With all three values null, the category falls back to defaults by removing its entry
        ' rather than storing an empty style.
        If Not strokeRgb.HasValue AndAlso
           Not lineWidthMm.HasValue AndAlso
           Not linePattern.HasValue Then
            draftPlanCategoryStyles.Remove(categoryKey)
        Else
            draftPlanCategoryStyles(categoryKey) =
                New ProjectionPlanCategoryStyle(
                    categoryKey, strokeRgb, lineWidthMm, linePattern)
        End If

        MarkPlanLayersPending("Оформление категории плана изменено. Нажмите «Применить изменения».")
        ' Re-syncing refreshes the colour button's text and colours and the checkbox from the
        ' style just stored.
        SyncSelectedPlanCategoryStyleControls()
    End Sub

    ''' <summary>
    ''' Returns Nothing unless exactly one row is selected. A row whose Tag is not a String also
    ''' gives Nothing.
    ''' </summary>
    Private Function SelectedPlanCategoryKey() As String
        If planLayersList.SelectedItems.Count <> 1 Then
            Return Nothing
        End If

        Return TryCast(planLayersList.SelectedItems(0).Tag, String)
    End Function

    ''' <summary>
    ''' The null check lets callers pass SelectedPlanCategoryKey's result straight in. A category
    ''' without an entry gives Nothing, which means every value is the default.
    ''' </summary>
    Private Function DraftPlanCategoryStyle(key As String) As ProjectionPlanCategoryStyle
        If key Is Nothing Then
            Return Nothing
        End If

        Dim style As ProjectionPlanCategoryStyle = Nothing
        draftPlanCategoryStyles.TryGetValue(key, style)
        Return style
    End Function

    Private Sub SyncSelectedPlanCategoryStyleControls()
        Dim categoryKey = SelectedPlanCategoryKey()
        Dim style = DraftPlanCategoryStyle(categoryKey)
        ' The earlier flag value is saved and restored, so a call made while another block is
        ' synchronizing does not clear that block's flag early.
        Dim previousSynchronizing = synchronizing
        synchronizing = True
        Try
            ' The box counts as "default" both when no draft exists and when a draft has width or
            ' pattern but no colour.
            planLayerUseDefaultColor.Checked = style Is Nothing OrElse
                                               Not style.StrokeRgb.HasValue
            UpdatePlanLayerColorButton(If(style Is Nothing, CType(Nothing, Integer?), style.StrokeRgb))
            SelectPlanLayerLineWidth(If(style Is Nothing, CType(Nothing, Double?), style.LineWidthMm))
            SelectPlanLayerLinePattern(
                If(style Is Nothing,
                   CType(Nothing, ProjectionPlanLinePattern?),
                   style.LinePattern))
        Finally
            synchronizing = previousSynchronizing
        End Try

        ' Runs outside the synchronizing block, because enabling controls depends on the
        ' selection, not on editor values.
        UpdatePlanLayerControlState()
    End Sub

    ''' <summary>
    ''' Without a colour override the button shows the neutral card look and the choose caption.
    ''' </summary>
    Private Sub UpdatePlanLayerColorButton(strokeRgb As Integer?)
        If Not strokeRgb.HasValue Then
            planLayerColorButton.Text = "Выбрать…"
            planLayerColorButton.BackColor = BridgeModernDialogStyle.CardColor
            planLayerColorButton.ForeColor = BridgeModernDialogStyle.AccentColor
            Return
        End If

        Dim strokeColor = ColorFromRgb(strokeRgb.Value)
        ' The caption is the six-digit hex value, so 16744448 shows as "#FF8000".
        planLayerColorButton.Text = "#" & strokeRgb.Value.ToString("X6")
        planLayerColorButton.BackColor = strokeColor
        ' Perceived brightness uses the 299/587/114 per-mille weights; 128000 equals 128 × 1000.
        ' For 0xFF8000: 76245 + 75136 + 0 = 151381, which gives black text. For pure blue: 114 ×
        ' 255 = 29070, which gives white text.
        Dim luminance = 299 * strokeColor.R + 587 * strokeColor.G + 114 * strokeColor.B
        planLayerColorButton.ForeColor = If(luminance >= 128000, Color.Black, Color.White)
    End Sub

    ''' <summary>
    ''' Reverses the packing in CompletePlanCategoryColorSelection; the three-argument FromArgb
    ''' produces an opaque colour.
    ''' </summary>
    Private Shared Function ColorFromRgb(strokeRgb As Integer) As Color
        Return Color.FromArgb(
            (strokeRgb >> 16) And &HFF,
            (strokeRgb >> 8) And &HFF,
            strokeRgb And &HFF)
    End Function

    ''' <summary>
    ''' A null width selects index 0. Otherwise the supported widths are matched within 1e-12, and a
    ''' width not in the list throws, so draft widths must come from GetSupportedLineWidthsMm.
    ''' </summary>
    Private Sub SelectPlanLayerLineWidth(lineWidthMm As Double?)
        If Not lineWidthMm.HasValue Then
            planLayerLineWidthInput.SelectedIndex = 0
            Return
        End If

        For index = 1 To planLayerLineWidthInput.Items.Count - 1
            Dim itemValue = OptionalChoiceValue(Of Double)(planLayerLineWidthInput.Items(index))
            If itemValue.HasValue AndAlso
               Math.Abs(itemValue.Value - lineWidthMm.Value) <= 0.000000000001 Then
                planLayerLineWidthInput.SelectedIndex = index
                Return
            End If
        Next

        Throw New InvalidOperationException(
            "Толщина линии категории не поддерживается редактором.")
    End Sub

    ''' <summary>
    ''' The search starts at index 0, so a null pattern matches the default entry through
    ''' Nullable.Equals. An enum value missing from the combo throws.
    ''' </summary>
    Private Sub SelectPlanLayerLinePattern(linePattern As ProjectionPlanLinePattern?)
        For index = 0 To planLayerLinePatternInput.Items.Count - 1
            If Nullable.Equals(OptionalChoiceValue(Of ProjectionPlanLinePattern)(
                   planLayerLinePatternInput.Items(index)), linePattern) Then
                planLayerLinePatternInput.SelectedIndex = index
                Return
            End If
        Next

        Throw New InvalidOperationException(
            "Тип линии категории не поддерживается редактором.")
    End Sub

    ''' <summary>
    ''' With no selected item this returns null, the same result as choosing the default entry.
    ''' </summary>
    Private Shared Function SelectedOptionalChoiceValue(Of T As Structure)(combo As ComboBox) As T?
        If combo.SelectedItem Is Nothing Then
            Return Nothing
        End If

        Return OptionalChoiceValue(Of T)(combo.SelectedItem)
    End Function

    ''' <summary>
    ''' Accepts a ChoiceItem or a raw value. A Nothing value gives a null T?, and anything else is
    ''' unboxed with CType, which requires the stored value to be of type T.
    ''' </summary>
    Private Shared Function OptionalChoiceValue(Of T As Structure)(item As Object) As T?
        Dim choice = TryCast(item, ChoiceItem)
        Dim value = If(choice Is Nothing, item, choice.Value)
        Return If(value Is Nothing, CType(Nothing, T?), CType(value, T))
    End Function

    ''' <summary>
    ''' Programmatic check changes and the time before a session exists are ignored. When a guard
    ''' rejects the click, e.NewValue is set back to e.CurrentValue before the new state takes
    ''' effect.
    ''' </summary>
    Private Sub PlanLayerItemCheck(sender As Object, e As ItemCheckEventArgs)
        If synchronizing OrElse session Is Nothing Then
            Return
        End If

        If RejectPendingAnnotationInput() Then
            e.NewValue = e.CurrentValue
            Return
        End If

        If RejectAnnotationBasisMutation(True) Then
            e.NewValue = e.CurrentValue
            Return
        End If

        ' Checked means visible, so the key leaves the hidden set; unchecked adds it. Settings are
        ' marked pending only when Add or Remove reports a change.
        Dim categoryKey = CStr(planLayersList.Items(e.Index).Tag)
        Dim isChanged As Boolean
        If e.NewValue = CheckState.Checked Then
            isChanged = draftHiddenPlanCategoryKeys.Remove(categoryKey)
        Else
            isChanged = draftHiddenPlanCategoryKeys.Add(categoryKey)
        End If

        If isChanged Then
            MarkPlanLayersPending(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' The synchronizing flag stops each item.Checked assignment from re-entering
    ''' PlanLayerItemCheck, so the hidden set is updated here directly.
    ''' </summary>
    Private Sub SetAvailablePlanLayersVisible(visible As Boolean)
        If RejectPendingAnnotationInput() OrElse
           Not PlanLayerControlsCanChange() Then
            Return
        End If

        synchronizing = True
        Try
            For Each item As ListViewItem In planLayersList.Items
                item.Checked = visible
                Dim categoryKey = CStr(item.Tag)
                If visible Then
                    draftHiddenPlanCategoryKeys.Remove(categoryKey)
                Else
                    draftHiddenPlanCategoryKeys.Add(categoryKey)
                End If
            Next
        Finally
            synchronizing = False
        End Try

        ' Settings are marked pending even when every row already had the requested state.
        MarkPlanLayersPending(Nothing)
    End Sub

    ''' <summary>
    ''' Makes the single selected category the only visible one; keys are compared ordinally.
    ''' </summary>
    Private Sub ShowOnlySelectedPlanLayer()
        If RejectPendingAnnotationInput() OrElse
           Not PlanLayerControlsCanChange() Then
            Return
        End If

        ' This path reports a status message instead of silently doing nothing, unlike the editor
        ' handlers.
        If planLayersList.SelectedItems.Count <> 1 Then
            SetStatus("Выберите одну категорию плана.", True)
            Return
        End If

        Dim selectedCategory = CStr(planLayersList.SelectedItems(0).Tag)
        synchronizing = True
        Try
            For Each item As ListViewItem In planLayersList.Items
                Dim categoryKey = CStr(item.Tag)
                Dim visible = String.Equals(
                    categoryKey, selectedCategory, StringComparison.Ordinal)
                item.Checked = visible
                If visible Then
                    draftHiddenPlanCategoryKeys.Remove(categoryKey)
                Else
                    draftHiddenPlanCategoryKeys.Add(categoryKey)
                End If
            Next
        Finally
            synchronizing = False
        End Try

        MarkPlanLayersPending(Nothing)
    End Sub

    ''' <summary>
    ''' A null message falls back to the default visibility text. The unavailable label and publish
    ''' state are refreshed because pendingSettings has just changed.
    ''' </summary>
    Private Sub MarkPlanLayersPending(Optional message As String = Nothing)
        pendingSettings = True
        UpdateUnavailablePlanLayersLabel()
        UpdatePublishState()
        SetStatus(If(message, "Видимость слоёв плана изменена. Нажмите «Применить изменения»."),
                  True)
    End Sub

    ''' <summary>
    ''' Editing is allowed only when a session exists, no annotation draft, fields or selection are
    ''' pending, no source update is running and the session's freshness is Current.
    ''' </summary>
    Private Function PlanLayerControlsCanChange() As Boolean
        Return session IsNot Nothing AndAlso
               Not HasAnnotationDraftChanges AndAlso
               Not HasPendingAnnotationFields AndAlso
               Not pendingSelection AndAlso
               Not sourceUpdating AndAlso
               session.Freshness = AssociationFreshness.Current
    End Function

    ''' <summary>
    ''' The appearance group also needs exactly one selected category, because its editors act on
    ''' SelectedPlanCategoryKey.
    ''' </summary>
    Private Sub UpdatePlanLayerControlState()
        Dim canChange = PlanLayerControlsCanChange()
        planLayersList.Enabled = canChange
        showAllPlanLayersButton.Enabled = canChange
        hideAllPlanLayersButton.Enabled = canChange
        showSelectedPlanLayerButton.Enabled = canChange
        applyPlanLayersButton.Enabled = canChange
        planLayerAppearanceGroup.Enabled =
            canChange AndAlso
            SelectedPlanCategoryKey() IsNot Nothing
    End Sub

End Class
