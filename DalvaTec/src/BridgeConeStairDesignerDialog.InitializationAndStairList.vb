' Builds and runs the editor for a list of cone stairs. InitializeDialog lays out three columns:
' the stair list with its action buttons, a tabbed editor with a button strip that mirrors the
' tabs, and a preview with view-mode buttons and result labels. It also connects every editor
' control to the preview refresh. A change of selection goes through StairChanged, which commits
' the edited stair before LoadStair copies the chosen stair into the controls and then either
' refreshes the preview or blocks it. The shared loading flag makes handlers ignore control
' changes made by code, and currentIndex records which entry of working.Stairs the editor is
' showing.
Imports System.Globalization
Imports DalvaTec.BridgeModernDialogStyle

Partial Public NotInheritable Class BridgeConeStairDesignerDialog
    Inherits Form

    Private Sub InitializeDialog()
        Text = "Лестничные сходы конуса"
        modernStyle.ConfigureForm(Me, New Size(1420, 900), New Size(1100, 720))

        ' Combos are styled before their items are added. Item order matters because LoadStair
        ' selects items by the integer value of the matching enum, so each list must follow its
        ' enum's order.
        For Each combo In New ComboBox() {constructionCombo, placementModeCombo, verticalModeCombo, sideCombo, directionCombo, handrailCombo}
            modernStyle.ConfigureCombo(combo)
        Next
        ' constructionCombo.SelectedIndex is CInt(stair.ConstructionType), so the position of each
        ' item here is that enum's value.
        constructionCombo.Items.AddRange(New Object() {"Монолитная", "Сборная ЖБ", "Стальная"})
        placementModeCombo.Items.AddRange(New Object() {"По бровке", "По плану"})
        verticalModeCombo.Items.AddRange(New Object() {"По конусу", "По отметкам", "По ЦМР"})
        contentToolTip.SetToolTip(constructionCombo, "Выберите тип конструкции лестницы.")
        contentToolTip.SetToolTip(placementModeCombo, "«По бровке» — режим совместимости; «По плану» — свободное размещение с независимой привязкой XY.")
        contentToolTip.SetToolTip(verticalModeCombo, "Высоты: по конусу (совместимость); по отметкам — прямой профиль между двумя заданными отметками; по ЦМР — строго по расчётным узлам выбранной поверхности.")
        sideCombo.Items.AddRange(New Object() {"Слева", "Торец", "Справа"})
        ' LoadStair sets this combo to CInt(DirectionMode) - 1, so the first item stands for the
        ' enum value 1. A DirectionMode of 2 selects index 1, "По азимуту".
        directionCombo.Items.AddRange(New Object() {"По нормали", "По азимуту"})
        handrailCombo.Items.AddRange(New Object() {"Нет", "Слева", "Справа", "С обеих сторон"})
        modernStyle.ConfigureGrid(overridesGrid)
        ' Users can add and delete rows freely. The first column is a 1-based flight number, while
        ' the stored FlightIndex is zero-based; LoadStair adds 1 when it fills the grid.
        overridesGrid.AllowUserToAddRows = True
        overridesGrid.AllowUserToDeleteRows = True
        overridesGrid.Columns.Add("FlightIndex", "Марш №")
        overridesGrid.Columns.Add("RiserCount", "Расчётное N")
        ' The grid is not in the control loop further down, so these lambdas send finished cell
        ' edits and removed rows to the same PreviewTextChanged handler, with a null sender.
        AddHandler overridesGrid.CellEndEdit, Sub() PreviewTextChanged(Nothing, EventArgs.Empty)
        AddHandler overridesGrid.RowsRemoved, Sub() PreviewTextChanged(Nothing, EventArgs.Empty)

        Dim presetCard = modernStyle.CreateCard(10)
        Dim presetLayout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2}
        presetLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100!))
        ' The list takes all the spare height, and the bottom row keeps a fixed 112 px so the
        ' wrapping action buttons fit.
        presetLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 112!))
        presetLayout.Controls.Add(stairList, 0, 0)
        Dim actions As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = True}
        AddToolButton(actions, "Добавить", AddressOf AddStair)
        AddToolButton(actions, "Копировать", AddressOf CopyStair)
        AddToolButton(actions, "Удалить", AddressOf DeleteStair)
        ' The two preset buttons get control names so that SetLegacyPresetButtonsAvailable can
        ' find them with Controls.Find.
        AddToolButton(actions, "КЖ7 / ЛС4", AddressOf ApplyLs4Preset, "BridgeConeStairLs4PresetButton")
        AddToolButton(actions, "Стальная схема", AddressOf ApplySteelPreset, "BridgeConeStairSteelPresetButton")
        presetLayout.Controls.Add(actions, 0, 1)
        presetCard.Controls.Add(presetLayout)

        placementLayout = FormLayout()
        AddField(placementLayout, String.Empty, enabledCheck)
        AddField(placementLayout, "Название", nameText)
        AddField(placementLayout, "Тип конструкции", constructionCombo)
        AddField(placementLayout, "Размещение", placementModeCombo)
        AddField(placementLayout, "Сторона бровки", sideCombo)
        AddField(placementLayout, "Смещение вдоль бровки, м", offsetText)
        AddField(placementLayout, "Направление", directionCombo)
        AddField(placementLayout, "Азимут от локальной X, °", azimuthText)
        AddField(placementLayout, "Локальная X начала, м", localAnchorXText)
        AddField(placementLayout, "Локальная Y начала, м", localAnchorYText)
        contentToolTip.SetToolTip(azimuthText, "Азимут лестницы от локальной оси X, градусы.")
        contentToolTip.SetToolTip(localAnchorXText, "Координата X начала лестницы в локальной системе, м.")
        contentToolTip.SetToolTip(localAnchorYText, "Координата Y начала лестницы в локальной системе, м.")
        AddField(placementLayout, "Длина на плане, м", planRunLengthText)
        AddField(placementLayout, "Высотный режим", verticalModeCombo)
        AddField(placementLayout, "Верхняя отметка основания, м", profileUpperElevationText)
        AddField(placementLayout, "Нижняя отметка основания, м", profileLowerElevationText)
        AddField(placementLayout, String.Empty, legacyTerrainHelp)
        modernStyle.ConfigureButton(planPickButton, False)
        AddHandler planPickButton.Click, AddressOf StartPlanPlacement
        AddField(placementLayout, String.Empty, planPickButton)
        ' GetRow returns the table row that AddField put the button in, and the row number is kept
        ' in a field.
        legacyPlanPickRow = placementLayout.GetRow(planPickButton)
        ' The CAD pick button, its handler and its stored row exist only when allowCadPick is set;
        ' otherwise legacyCadPickRow keeps its default value.
        If allowCadPick Then
            modernStyle.ConfigureButton(cadPickButton, False)
            AddHandler cadPickButton.Click, AddressOf RequestCadPlacement
            AddField(placementLayout, String.Empty, cadPickButton)
            legacyCadPickRow = placementLayout.GetRow(cadPickButton)
        End If
        modernStyle.ConfigureButton(shiftToCrestButton, False)
        AddHandler shiftToCrestButton.Click, AddressOf ShiftAssemblyToCrest
        AddField(placementLayout, String.Empty, shiftToCrestButton)
        placementPage.Controls.Add(New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True})
        ' Controls(0) is the scrolling panel added on the line above, because it is the page's
        ' only child, so the form layout scrolls inside it.
        placementPage.Controls(0).Controls.Add(placementLayout)

        Dim dimensionsLayout = FormLayout()
        AddField(dimensionsLayout, "Ширина, м", widthText)
        AddField(dimensionsLayout, "Минимальная толщина плиты, м", slabText)
        AddField(dimensionsLayout, "Высота подступенка: минимум, м", minRiserText)
        AddField(dimensionsLayout, "Высота подступенка: максимум, м", maxRiserText)
        AddField(dimensionsLayout, "Глубина проступи: минимум, м", minTreadText)
        AddField(dimensionsLayout, "Глубина проступи: максимум, м", maxTreadText)
        AddField(dimensionsLayout, "Минимальная площадка, м", landingText)
        AddField(dimensionsLayout, "Перила", handrailCombo)
        AddField(dimensionsLayout, "Высота перил, м", handrailHeightText)
        AddField(dimensionsLayout, "Шаг стоек, м", postSpacingText)
        AddField(dimensionsLayout, "Размер стержня, м", barSizeText)
        dimensionsPage.Controls.Add(New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True})
        dimensionsPage.Controls(0).Controls.Add(dimensionsLayout)

        Dim overridesLayout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2, .Padding = New Padding(8)}
        overridesLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 44!))
        overridesLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100!))
        overridesLayout.Controls.Add(New Label With {.Text = "Номера маршей в таблице начинаются с 1. Пустой список выбирает минимальное расчётное N. Внутренних перепадов без нижней площадки: N−1; внешний перепад показывается отдельно.", .Dock = DockStyle.Fill, .ForeColor = MutedTextColor}, 0, 0)
        overridesLayout.Controls.Add(overridesGrid, 0, 1)
        overridesPage.Controls.Add(overridesLayout)
        ' The tabs are added in this order: placement, dimensions, then any pages
        ' InitializeDesignedEditor adds, then overrides and assembly.
        editorTabs.TabPages.Add(placementPage)
        editorTabs.TabPages.Add(dimensionsPage)
        InitializeDesignedEditor()
        editorTabs.TabPages.Add(overridesPage)
        assemblyPage.Controls.Add(assemblyEditor)
        editorTabs.TabPages.Add(assemblyPage)
        designedConstructionPage.Controls.Add(designedConstructionEditor)
        InitializeDesignedSupportEditor()

        Dim editorCard = modernStyle.CreateCard(10)
        Dim editorLayout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Margin = Padding.Empty,
            .Padding = Padding.Empty
        }
        editorLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100!))
        ' The navigation row sizes itself to its wrapped buttons, and the tab control fills the
        ' height that remains.
        editorLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        editorLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100!))
        editorLayout.Controls.Add(sectionNavigation, 0, 0)
        editorLayout.Controls.Add(editorTabs, 0, 1)
        editorCard.Controls.Add(editorLayout)
        Dim previewCard = modernStyle.CreateCard(10)
        Dim previewLayout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 4}
        previewLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        previewLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100!))
        ' The quantity label has a fixed 66 px row. The status row sizes itself, so a long wrapped
        ' status message makes the row taller.
        previewLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 66!))
        previewLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Dim previewModes As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .WrapContents = True}
        modernStyle.ConfigureButton(previewPlanButton, True)
        modernStyle.ConfigureButton(previewSectionButton)
        modernStyle.ConfigureButton(previewThreeDimensionalButton)
        modernStyle.ConfigureButton(previewFocusButton)
        ' Mode numbers 0, 1 and 2 are plan, section and 3D; SetPreviewMode uses the same numbering
        ' when it highlights the buttons.
        AddHandler previewPlanButton.Click, Sub() SetPreviewMode(0)
        AddHandler previewSectionButton.Click, Sub() SetPreviewMode(1)
        AddHandler previewThreeDimensionalButton.Click, Sub() SetPreviewMode(2)
        AddHandler previewFocusButton.Click, AddressOf FocusSelectedStair
        previewModes.Controls.Add(previewPlanButton)
        previewModes.Controls.Add(previewSectionButton)
        previewModes.Controls.Add(previewThreeDimensionalButton)
        previewModes.Controls.Add(previewFocusButton)
        modernStyle.ConfigureButton(detailButton)
        AddHandler detailButton.Click, AddressOf OpenDetail
        previewModes.Controls.Add(detailButton)
        previewLayout.Controls.Add(previewModes, 0, 0)
        previewLayout.Controls.Add(preview, 0, 1)
        previewLayout.Controls.Add(quantityLabel, 0, 2)
        previewLayout.Controls.Add(statusLabel, 0, 3)
        ' The wrap width is recalculated both when the preview layout is resized and when the
        ' status text changes.
        AddHandler previewLayout.SizeChanged, AddressOf SpacePreviewControls
        previewCard.Controls.Add(previewLayout)
        AddHandler statusLabel.TextChanged, AddressOf SpacePreviewControls

        Dim body As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 1, .Padding = New Padding(18, 12, 18, 12)}
        ' The stair list column is a fixed 230 px, and the editor and preview split the remaining
        ' width 48:52.
        body.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 230!))
        body.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 48!))
        body.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 52!))
        body.Controls.Add(presetCard, 0, 0)
        body.Controls.Add(editorCard, 1, 0)
        body.Controls.Add(previewCard, 2, 0)
        Controls.Add(modernStyle.CreateRoot(modernStyle.CreateHeader("Лестничные сходы", "Положение задаётся на плане. Сечение проходит по фактической оси выбранной лестницы."), body, modernStyle.CreateFooter("Применить лестницы", AddressOf AcceptClick, Me)))

        AddHandler stairList.SelectedIndexChanged, AddressOf StairChanged
        AddHandler previewTimer.Tick, AddressOf PendingPreviewTimerTick
        AddHandler preview.PlanClick, AddressOf PreviewPlanClick
        AddHandler preview.PlanDragStarted, AddressOf PreviewPlanDragStarted
        AddHandler preview.PlanDragMoved, AddressOf PreviewPlanDragMoved
        AddHandler preview.PlanDragFinished, AddressOf PreviewPlanDragFinished
        AddHandler preview.PlanDragCancelled, AddressOf PreviewPlanDragCancelled
        ' Only these controls start a preview refresh directly. The construction, placement-mode
        ' and vertical-mode combos are left out because they have their own handlers below. The
        ' type checks attach the change event that fits each kind of control.
        For Each editorControl In New Control() {enabledCheck, nameText, sideCombo, offsetText, directionCombo, azimuthText, localAnchorXText, localAnchorYText, planRunLengthText, profileUpperElevationText, profileLowerElevationText, widthText, slabText, minRiserText, maxRiserText, minTreadText, maxTreadText, landingText, handrailCombo, handrailHeightText, postSpacingText, barSizeText}
            If TypeOf editorControl Is TextBox Then AddHandler DirectCast(editorControl, TextBox).TextChanged, AddressOf PreviewTextChanged
            If TypeOf editorControl Is ComboBox Then AddHandler DirectCast(editorControl, ComboBox).SelectedIndexChanged, AddressOf PreviewTextChanged
            If TypeOf editorControl Is CheckBox Then AddHandler DirectCast(editorControl, CheckBox).CheckedChanged, AddressOf PreviewTextChanged
        Next
        AddHandler constructionCombo.SelectedIndexChanged, AddressOf ConstructionTypeChanged
        AddHandler placementModeCombo.SelectedIndexChanged, AddressOf PlacementModeChanged
        AddHandler verticalModeCombo.SelectedIndexChanged, AddressOf VerticalModeChanged
        AddHandler assemblyEditor.AssemblyChanged, AddressOf AssemblyEditorChanged
        AddHandler designedConstructionEditor.ConfigurationChanged, AddressOf DesignedConstructionConfigurationChanged
        AddHandler editorTabs.SelectedIndexChanged, AddressOf UpdateSectionNavigationSelection
        ' The preview starts with the base geometry before any stair is loaded.
        preview.Geometry = baseGeometry
    End Sub

    ''' <summary>
    ''' Adds a styled button that calls the given handler. Captions longer than 10 characters get a
    ''' 128 px button, the rest 96 px: "КЖ7 / ЛС4" has 9 characters and gets 96, "Стальная схема"
    ''' has 14 and gets 128. Without a controlName the button's Name is empty.
    ''' </summary>
    Private Sub AddToolButton(panel As FlowLayoutPanel, caption As String, handler As EventHandler, Optional controlName As String = Nothing)
        Dim toolButton As New Button With {.Name = If(controlName, String.Empty), .Text = caption, .Width = If(caption.Length > 10, 128, 96), .Height = 30}
        modernStyle.ConfigureButton(toolButton)
        AddHandler toolButton.Click, handler
        panel.Controls.Add(toolButton)
    End Sub

    ''' <summary>
    ''' Replaces the strip with one button per tab page. The old buttons are copied into an array
    ''' before Clear so they can still be disposed after they leave the collection. Layout is
    ''' suspended during the rebuild, and the Finally block resumes it even if measuring fails.
    ''' </summary>
    Private Sub RebuildSectionNavigation()
        sectionNavigation.SuspendLayout()
        Try
            Dim buttons = sectionNavigation.Controls.OfType(Of Button)().ToArray()
            sectionNavigation.Controls.Clear()
            For Each obsolete In buttons
                obsolete.Dispose()
            Next

            For Each page As TabPage In editorTabs.TabPages
                ' Each button width is the measured caption width plus 24, with a floor of 78.
                ' Text 40 px wide gives 78, and text 100 px wide gives 124.
                Dim textWidth = TextRenderer.MeasureText(page.Text, modernStyle.BoldFont, Size.Empty, TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding).Width
                Dim navigationButton As New Button With {
                    .Text = page.Text,
                    .Tag = page,
                    .Width = Math.Max(78, textWidth + 24),
                    .Height = 30,
                    .Padding = New Padding(8, 0, 8, 0),
                    .Margin = New Padding(0, 0, 6, 6)
                }
                modernStyle.ConfigureButton(navigationButton, Object.ReferenceEquals(page, editorTabs.SelectedTab))
                AddHandler navigationButton.Click, AddressOf SectionNavigationButtonClick
                sectionNavigation.Controls.Add(navigationButton)
            Next
        Finally
            sectionNavigation.ResumeLayout(True)
        End Try
    End Sub

    ''' <summary>
    ''' The button's Tag holds its TabPage. The page is selected only if the tab control still
    ''' contains it, and selecting it raises SelectedIndexChanged, which restyles the strip.
    ''' </summary>
    Private Sub SectionNavigationButtonClick(sender As Object, e As EventArgs)
        Dim clickedButton = TryCast(sender, Button)
        Dim page = If(clickedButton Is Nothing, Nothing, TryCast(clickedButton.Tag, TabPage))
        If page IsNot Nothing AndAlso editorTabs.TabPages.Contains(page) Then editorTabs.SelectedTab = page
    End Sub

    ''' <summary>
    ''' Restyles every navigation button, highlighting the one whose Tag is the selected tab.
    ''' </summary>
    Private Sub UpdateSectionNavigationSelection(sender As Object, e As EventArgs)
        For Each navigationButton In sectionNavigation.Controls.OfType(Of Button)()
            modernStyle.ConfigureButton(navigationButton, Object.ReferenceEquals(navigationButton.Tag, editorTabs.SelectedTab))
        Next
    End Sub

    Private Sub SetPreviewMode(mode As Integer)
        ' Out-of-range modes are clamped, so 5 becomes 2 and -1 becomes 0. Exactly one of the
        ' three mode buttons is then highlighted.
        Dim effectiveMode As Integer = Math.Max(0, Math.Min(2, mode))
        preview.ViewMode = effectiveMode
        modernStyle.ConfigureButton(previewPlanButton, effectiveMode = 0)
        modernStyle.ConfigureButton(previewSectionButton, effectiveMode = 1)
        modernStyle.ConfigureButton(previewThreeDimensionalButton, effectiveMode = 2)
    End Sub

    ''' <summary>
    ''' The auto-sized status label wraps at the width of the preview column, so a long message
    ''' makes its row taller instead of widening the column.
    ''' </summary>
    Private Sub SpacePreviewControls(sender As Object, e As EventArgs)
        ' The label has no parent until it is added to the layout. Width is kept at least 1, and a
        ' height of 0 in MaximumSize leaves the height unlimited.
        If statusLabel.Parent Is Nothing Then Return
        statusLabel.MaximumSize = New Size(Math.Max(1, statusLabel.Parent.ClientSize.Width - statusLabel.Margin.Horizontal), 0)
    End Sub

    Private Sub ShowSectionCurrentTab()
        ' Switches the preview to the section view, mode 1.
        SetPreviewMode(1)
    End Sub

    Private Sub FocusSelectedStair(sender As Object, e As EventArgs)
        ' Focusing acts on the plan view, so the plan view is selected first.
        SetPreviewMode(0)
        preview.FocusSelectedStair()
    End Sub

    ''' <summary>
    ''' Skipped while loading, so selections made by code do not run this again. The requested index
    ''' is saved first because a failed commit puts the old selection back. Drags and placement in
    ''' progress are cancelled so they cannot apply to the wrong stair.
    ''' </summary>
    Private Sub StairChanged(sender As Object, e As EventArgs)
        If loading Then Return
        Dim requestedIndex = stairList.SelectedIndex
        CancelDesignedProfileSectionDrag()
        CancelActiveFreePlanDrag()
        CancelPlanPlacement()
        ' If the edited values cannot be committed, the list goes back to the stair still being
        ' edited, with loading set so this handler does not run again.
        If Not TryCommitCurrent() Then
            loading = True
            stairList.SelectedIndex = currentIndex
            loading = False
            Return
        End If
        ' The requested index is selected again with the guard up, so the list matches what
        ' LoadStair is about to load without another pass through this handler.
        loading = True
        stairList.SelectedIndex = requestedIndex
        loading = False
        LoadStair(requestedIndex)
    End Sub

    Private Sub BindList()
        ' Rebinding raises SelectedIndexChanged, and the loading flag keeps StairChanged from
        ' reacting to it.
        loading = True
        ' Clearing DataSource first makes the ListBox re-read working.Stairs. Assigning the
        ' same list object again would not refresh added, removed or renamed items. Clearing it
        ' also clears DisplayMember, which is therefore set afterwards.
        stairList.DataSource = Nothing
        stairList.DataSource = working.Stairs
        stairList.DisplayMember = "Name"
        ' Nothing is left selected. Callers set the index afterwards with loading off, so that
        ' assignment runs StairChanged, which commits and then loads the stair.
        stairList.SelectedIndex = -1
        loading = False
    End Sub

    Private Sub LoadStair(index As Integer)
        CancelPendingPreview()
        CancelDesignedProfileSectionDrag()
        ' An index of -1 or one past the end clears the editor instead of loading.
        If index < 0 OrElse index >= working.Stairs.Count Then
            ClearEditor()
            Return
        End If
        ' loading stays set while the controls are filled, so their change handlers do not refresh
        ' the preview once per field.
        loading = True
        Dim assemblyIsIncomplete As Boolean
        Try
            Dim stair = working.Stairs(index)
            ' The preset buttons are offered only for stairs without a DesignedProfile, which is
            ' the same condition ApplyAssemblyPreset checks.
            SetLegacyPresetButtonsAvailable(stair.DesignedProfile Is Nothing)
            enabledCheck.Checked = stair.Enabled
            nameText.Text = stair.Name
            constructionCombo.SelectedIndex = CInt(stair.ConstructionType)
            ' Shift-to-crest is disabled for monolithic stairs.
            shiftToCrestButton.Enabled = stair.ConstructionType <> BridgeConeStairConstructionType.Monolith
            placementModeCombo.SelectedIndex = CInt(stair.PlacementMode)
            sideCombo.SelectedIndex = CInt(stair.CrestSide)
            offsetText.Text = FormatNumber(stair.OffsetAlongCrest)
            directionCombo.SelectedIndex = CInt(stair.DirectionMode) - 1
            azimuthText.Text = FormatNumber(stair.PlanAzimuthDegrees)
            localAnchorXText.Text = FormatNumber(stair.LocalAnchorX)
            localAnchorYText.Text = FormatNumber(stair.LocalAnchorY)
            planRunLengthText.Text = FormatNumber(stair.PlanRunLength)
            verticalModeCombo.SelectedIndex = CInt(stair.VerticalMode)
            profileUpperElevationText.Text = FormatNumber(stair.ProfileUpperElevation)
            profileLowerElevationText.Text = FormatNumber(stair.ProfileLowerElevation)
            widthText.Text = FormatNumber(stair.Width)
            slabText.Text = FormatNumber(stair.SlabThickness)
            minRiserText.Text = FormatNumber(stair.MinimumRiserHeight)
            maxRiserText.Text = FormatNumber(stair.MaximumRiserHeight)
            minTreadText.Text = FormatNumber(stair.MinimumTreadDepth)
            maxTreadText.Text = FormatNumber(stair.MaximumTreadDepth)
            landingText.Text = FormatNumber(stair.MinimumLandingLength)
            handrailCombo.SelectedIndex = CInt(stair.HandrailSide)
            handrailHeightText.Text = FormatNumber(stair.HandrailHeight)
            postSpacingText.Text = FormatNumber(stair.PostSpacing)
            barSizeText.Text = FormatNumber(stair.BarSize)
            ' Zero-based FlightIndex values are shown 1-based, so an override stored with
            ' FlightIndex 0 appears as flight 1.
            overridesGrid.Rows.Clear()
            For Each row In stair.FlightOverrides
                overridesGrid.Rows.Add(row.FlightIndex + 1, row.RiserCount)
            Next
            ' currentIndex is set before the designed and assembly editors are loaded, so they act
            ' on the stair at this index.
            currentIndex = index
            LoadDesignedEditor(stair)
            ' Only stairs without a designed profile that are not monolithic are checked. Such a
            ' stair counts as incomplete when its assembly, or any of its flight, platform,
            ' support or bearing-beam lists, is Nothing. The flag is acted on after Finally, so
            ' loading is already cleared.
            assemblyIsIncomplete = stair.DesignedProfile Is Nothing AndAlso
                                   stair.ConstructionType <> BridgeConeStairConstructionType.Monolith AndAlso
                                   (stair.Assembly Is Nothing OrElse stair.Assembly.Flights Is Nothing OrElse
                                    stair.Assembly.Platforms Is Nothing OrElse stair.Assembly.Supports Is Nothing OrElse
                                    stair.Assembly.BearingBeams Is Nothing)
            assemblyEditor.LoadAssembly(stair.Assembly)
            CancelPlanPlacement()
            UpdatePlacementControls()
        Catch ex As Exception
            currentIndex = index
            preview.StairGeometry = Nothing
            previewStale = False
            currentDetailGeometry = Nothing
            detailButton.Enabled = False
            quantityLabel.Text = String.Empty
            statusLabel.ForeColor = Color.FromArgb(185, 28, 28)
            ShowError(ex)
            Return
        Finally
            loading = False
        End Try
        ' An incomplete legacy assembly shows a red message in place of a preview, and the detail
        ' view stays off.
        If assemblyIsIncomplete Then
            preview.StairGeometry = Nothing
            previewStale = False
            currentDetailGeometry = Nothing
            detailButton.Enabled = False
            quantityLabel.Text = String.Empty
            statusLabel.ForeColor = Color.FromArgb(185, 28, 28)
            statusLabel.Text = "Сохранённые данные сборки лестницы неполны. Выберите готовую схему или заполните таблицы."
        Else
            RefreshStairPreview()
        End If
    End Sub

    ''' <summary>
    ''' Puts the editor into the no-selection state with currentIndex at -1. The combos are
    ''' deselected and the preview is cleared, while the text boxes keep their last values.
    ''' </summary>
    Private Sub ClearEditor()
        CancelPendingPreview()
        currentIndex = -1
        SetLegacyPresetButtonsAvailable(True)
        CancelPlanPlacement()
        constructionCombo.SelectedIndex = -1
        placementModeCombo.SelectedIndex = -1
        verticalModeCombo.SelectedIndex = -1
        shiftToCrestButton.Enabled = False
        assemblyEditor.LoadAssembly(Nothing)
        designedModeActive = False
        LoadDesignedEditor(Nothing)
        preview.StairGeometry = Nothing
        previewStale = False
        currentDetailGeometry = Nothing
        detailButton.Enabled = False
        quantityLabel.Text = "Добавьте лестничный сход."
        statusLabel.Text = String.Empty
    End Sub

    ''' <summary>
    ''' The edited stair is committed first, and nothing is added if that fails. The name uses the
    ''' count plus 1, so with 3 stairs the new one is "Лестница 4". RequirePreview runs before Add,
    ''' so if it throws the list is unchanged.
    ''' </summary>
    Private Sub AddStair(sender As Object, e As EventArgs)
        If Not TryCommitCurrent() Then Return
        Try
            Dim stair = CreateDefaultDesignedStair("Лестница " & (working.Stairs.Count + 1).ToString(CultureInfo.InvariantCulture))
            RequirePreview(stair)
            working.Stairs.Add(stair)
            BindList()
            ' Selecting the new last entry runs StairChanged, which loads it.
            stairList.SelectedIndex = working.Stairs.Count - 1
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Needs a selected stair and a successful commit. The clone gets a new 32-hex-digit Id so it
    ''' is a separate entry, and it is inserted directly after the original. BindList leaves
    ''' currentIndex unchanged, so currentIndex + 1 is the copy.
    ''' </summary>
    Private Sub CopyStair(sender As Object, e As EventArgs)
        If currentIndex < 0 OrElse Not TryCommitCurrent() Then Return
        Dim copy = CloneStair(working.Stairs(currentIndex))
        copy.Id = Guid.NewGuid().ToString("N")
        With copy
            .Name &= " — копия"
        End With
        working.Stairs.Insert(currentIndex + 1, copy)
        BindList()
        stairList.SelectedIndex = currentIndex + 1
    End Sub

    Private Sub DeleteStair(sender As Object, e As EventArgs)
        If currentIndex < 0 OrElse Not TryCommitCurrent() Then Return
        ' The next selection is worked out before removal. With 3 stairs, deleting index 2 selects
        ' 1 and deleting index 0 selects 0, the stair that moves up. Deleting the only stair gives
        ' -1, which clears the editor.
        Dim nextIndex = Math.Min(currentIndex, working.Stairs.Count - 2)
        working.Stairs.RemoveAt(currentIndex)
        ' currentIndex is reset before rebinding because it no longer points at the removed stair.
        currentIndex = -1
        BindList()
        If nextIndex >= 0 Then
            stairList.SelectedIndex = nextIndex
        Else
            ClearEditor()
        End If
    End Sub

    Private Sub ApplyLs4Preset(sender As Object, e As EventArgs)
        ' Both preset buttons pass a factory that turns the current parameters into a preset
        ' assembly.
        ApplyAssemblyPreset(AddressOf BridgeConeStairAssemblyPresets.CreateLs4)
    End Sub

    Private Sub ApplySteelPreset(sender As Object, e As EventArgs)
        ApplyAssemblyPreset(AddressOf BridgeConeStairAssemblyPresets.CreateSteel)
    End Sub

    Private Sub ApplyAssemblyPreset(factory As Func(Of BridgeConeStairDesignParameters, BridgeConeStairDesignParameters))
        ' Presets apply only to a selected stair without a DesignedProfile. A pending preview is
        ' cancelled before the stair is replaced.
        If currentIndex < 0 OrElse working.Stairs(currentIndex).DesignedProfile IsNot Nothing Then Return
        CancelPendingPreview()
        Try
            ' The stair is read from the controls under its existing Id, so unsaved edits are
            ' carried into the preset. The factory's result replaces the list entry and is
            ' reloaded. If reading or the factory throws, the list keeps the old stair and the
            ' error is shown.
            Dim editedStair = ReadControls(working.Stairs(currentIndex).Id)
            editedStair.DesignedProfile = Nothing
            working.Stairs(currentIndex) = factory(editedStair)
            LoadStair(currentIndex)
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Controls.Find searches every nested control for the names set in AddToolButton. Each button
    ''' found is shown and enabled, or hidden and disabled, together.
    ''' </summary>
    Private Sub SetLegacyPresetButtonsAvailable(available As Boolean)
        For Each buttonName In New String() {"BridgeConeStairLs4PresetButton", "BridgeConeStairSteelPresetButton"}
            Dim matches = Controls.Find(buttonName, True)
            Dim presetButton = If(matches.Length = 0, Nothing, TryCast(matches(0), Button))
            If presetButton IsNot Nothing Then
                presetButton.Visible = available
                presetButton.Enabled = available
            End If
        Next
    End Sub

End Class
