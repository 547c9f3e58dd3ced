' Builds the window for designing the end cones of a bridge structure and connects its controls to
' the dialog's handlers. InitializeDialog fills and styles the choice lists, binds the cone list
' to working.Cones and assembles three cards: subobject and structure, section selection, and
' preview. The selection card pairs a navigation tree with a tab control whose tab strip is shrunk
' to 1×1 pixels, so sections are switched through the tree. The tab set depends on
' context.IsStandardWorkflow, and context.IsStandalone disables the choices that need project
' data. Each Create…Tab function places already-created field controls into a form layout inside a
' scrolling panel and returns the page.
Imports System.Numerics

Imports Topomatic.Cad.Foundation
Imports Topomatic.FoundationClasses
Imports Topomatic.Sfc
Imports Topomatic.Arrangements
Imports Topomatic.Sites.Core

Partial Public NotInheritable Class BridgeConeDesignDialog
    Inherits Form

    ''' <summary>
    ''' Runs the setup in a fixed order. Lists are filled and the grids configured before the tabs
    ''' that host them are built, the tabs are built before the navigation nodes that mirror them,
    ''' and the selection and preview handlers are attached only after all bindings and layout
    ''' exist.
    ''' </summary>
    Private Sub InitializeDialog()
        Text = "Конусы"
        ' Opens at 1420×900 and is held at designMinimumSize as its smallest size.
        modernStyle.ConfigureForm(Me, New Size(1420, 900), designMinimumSize)
        protectionLongitudinalJointSpacing.Name = "protectionLongitudinalJointSpacing"
        protectionTransverseJointSpacing.Name = "protectionTransverseJointSpacing"

        ' Every listed combo gets the same style call before any items are added to it.
        For Each combo As ComboBox In {
            subobjectCombo, structureCombo, coneCombo, crestMode,
            crestElevationMode, sectionRole, groundMode,
            toeMode, toeTerrainConformance, supportSubtraction,
            toeBottomAlignment, surfaceReference, roadReference}
            modernStyle.ConfigureCombo(combo, False)
        Next
        crestMode.Items.AddRange(New Object() {"По размерам", "По контуру крыльев в плане"})
        ' The first item is always present. The other three are added only outside standalone
        ' mode, so there the list has four entries and in standalone mode only index 0 exists.
        crestElevationMode.Items.Add("Ручная плоскость")
        If Not context.IsStandalone Then
            crestElevationMode.Items.Add("По верху откосных крыльев")
            crestElevationMode.Items.Add("Красный профиль дороги и поперечные уклоны")
            crestElevationMode.Items.Add("Проектная поверхность дороги")
        End If
        ' Index 1, the front face, is the initial section role. The combo starts disabled.
        sectionRole.Items.AddRange(New Object() {"Слева", "Торец", "Справа"})
        sectionRole.SelectedIndex = 1
        sectionRole.Width = 105
        sectionRole.Enabled = False
        groundMode.Items.AddRange(New Object() {"Постоянная отметка", "ЦМР без экстраполяции"})
        toeMode.Items.AddRange(New Object() {"Нет", "Бетонный упор", "Рисберма", "Упор и рисберма"})
        toeTerrainConformance.Items.AddRange(New Object() {"По дискретной сетке", "Точно по фасетам ЦМР"})
        supportSubtraction.Items.AddRange(New Object() {"Не вычитать опору", "Вычесть крайнюю опору"})
        toeBottomAlignment.Items.AddRange(New Object() {"По центру", "Неподвижная внутренняя грань", "Неподвижная внешняя грань"})

        ' DisplayMember is set before DataSource, so the bound cone objects show their Name from
        ' the first fill.
        coneCombo.DisplayMember = "Name"
        coneCombo.DataSource = working.Cones
        ' Standalone mode has no project surfaces or road models. Each reference combo gets a
        ' single placeholder item that is selected and locked, and the ground, crest and support
        ' choices that depend on project data are disabled with them.
        If context.IsStandalone Then
            surfaceReference.Items.Add("Недоступно в демонстрационном примере")
            surfaceReference.SelectedIndex = 0
            surfaceReference.Enabled = False
            roadReference.Items.Add("Недоступно в демонстрационном примере")
            roadReference.SelectedIndex = 0
            roadReference.Enabled = False
            groundMode.Enabled = False
            crestMode.Enabled = False
            supportSubtraction.Enabled = False
        Else
            ' Собственный BindingContext для каждого списка выбора.
            surfaceReference.BindingContext = New BindingContext()
            ' With a shared context, controls bound to the same data source share one position and
            ' change their selection together. A separate context for each combo keeps the two
            ' selections independent.
            roadReference.BindingContext = New BindingContext()
            FuncSurface.ConfigureSurfaceCombo(surfaceReference, context.SurfaceOwnerModel, working.TerrainSurfaceReference)
            ' With no cones the road combo starts from an empty reference. Otherwise it starts
            ' from the first cone's road model, the item the bound cone list starts on.
            Dim initialRoadReference As String = If(working.Cones.Count = 0, String.Empty, working.Cones(0).RoadElevationModelReference)
            BridgeConeRoadElevationSource.ConfigureCombo(roadReference, context.SurfaceOwnerModel, initialRoadReference)
        End If

        ' The grids are configured here, before any tab places them. The tier tab reads
        ' tiersGrid's header and row heights while it is being built.
        ConfigureLayersGrid()
        ConfigureTiersGrid()
        ConfigureToeSidesGrid()
        ConfigureResultsGrid()

        Dim subobjectCard = modernStyle.CreateCard(10)
        ' Caption and combo pairs sit in columns 0–3 of a single row.
        Dim subobjectTable = MakeTable(4, 1)
        subobjectTable.Controls.Add(CaptionLabel("Подобъект"), 0, 0)
        subobjectTable.Controls.Add(subobjectCombo, 1, 0)
        subobjectTable.Controls.Add(CaptionLabel("Сооружение"), 2, 0)
        subobjectTable.Controls.Add(structureCombo, 3, 0)
        subobjectCard.Controls.Add(subobjectTable)

        Dim selectionCard = modernStyle.CreateCard(12)
        Dim selectionTable As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3}
        selectionTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 70))
        selectionTable.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        ' The footer row is 58 px when the replacement checkbox and its note are shown (28 px row
        ' plus the remainder), and 30 px for the single note label otherwise.
        selectionTable.RowStyles.Add(New RowStyle(SizeType.Absolute, If(context.LegacyReplacementRequired, 58, 30)))
        ' Row 0 holds the cone caption and combo. Row 1 holds the enable checkbox spanning both
        ' columns.
        Dim coneControlsTable As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .Margin = Padding.Empty,
            .ColumnCount = 2,
            .RowCount = 2}
        coneControlsTable.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        coneControlsTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        coneControlsTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
        coneControlsTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
        coneCombo.Dock = DockStyle.Fill
        coneControlsTable.Controls.Add(CaptionLabel("Крайний конус"), 0, 0)
        coneControlsTable.Controls.Add(coneCombo, 1, 0)
        coneControlsTable.Controls.Add(enabledCheck, 0, 1)
        coneControlsTable.SetColumnSpan(enabledCheck, 2)
        selectionTable.Controls.Add(coneControlsTable, 0, 0)

        ' FlatButtons with a fixed 1×1 item size reduces the tab headers to almost nothing. Pages
        ' are switched only through the navigation tree.
        tabs.Dock = DockStyle.Fill
        tabs.Margin = Padding.Empty
        tabs.Appearance = TabAppearance.FlatButtons
        tabs.SizeMode = TabSizeMode.Fixed
        tabs.ItemSize = New Size(1, 1)
        tabs.Padding = New Point(0, 0)
        tabs.Multiline = False
        tabs.TabStop = False
        tabs.MinimumSize = New Size(260, 220)
        ' The tree is styled as a flat list: no lines, no expanders, full-row selection.
        ' HideSelection is off, so the current section stays highlighted when focus moves into a
        ' page.
        sectionNavigation.Dock = DockStyle.Fill
        sectionNavigation.Margin = New Padding(0, 0, 8, 0)
        sectionNavigation.BorderStyle = BorderStyle.FixedSingle
        sectionNavigation.BackColor = BridgeModernDialogStyle.CardColor
        sectionNavigation.ForeColor = BridgeModernDialogStyle.TextColor
        sectionNavigation.FullRowSelect = True
        sectionNavigation.HideSelection = False
        sectionNavigation.HotTracking = True
        sectionNavigation.ShowLines = False
        sectionNavigation.ShowPlusMinus = False
        sectionNavigation.ShowRootLines = False
        sectionNavigation.ItemHeight = 32
        Dim sectionPagesList As Tuple(Of String, TabPage)()
        ' The standard workflow shows eleven sections and the other workflow eight. The nasadka,
        ' protection, toe, stairs and results pages come from the same builders in both. Each
        ' string key identifies its section in sectionPages and in the tree node.
        If context.IsStandardWorkflow Then
            sectionPagesList = {
                Tuple.Create("standard", CreateStandardSpecificationTab()),
                Tuple.Create("tiers", CreateStandardTierTab()),
                Tuple.Create("reference", CreateStandardReferenceTab()),
                Tuple.Create("nasadka", CreateNasadkaTab()),
                Tuple.Create("ground", CreateStandardGroundTab()),
                Tuple.Create("side-extension", CreateStandardSideExtensionTab()),
                Tuple.Create("road-transition", CreateStandardRoadTransitionTab()),
                Tuple.Create("protection", CreateProtectionTab()),
                Tuple.Create("toe", CreateToeTab()),
                Tuple.Create("stairs", CreateStairsTab()),
                Tuple.Create("results", CreateResultsTab())}
        Else
            sectionPagesList = {
                Tuple.Create("geometry", CreateGeometryTab()),
                Tuple.Create("elevation", CreateElevationTab()),
                Tuple.Create("nasadka", CreateNasadkaTab()),
                Tuple.Create("tiers", CreateTierTab()),
                Tuple.Create("protection", CreateProtectionTab()),
                Tuple.Create("toe", CreateToeTab()),
                Tuple.Create("stairs", CreateStairsTab()),
                Tuple.Create("results", CreateResultsTab())}
        End If
        ' Page and node are added in the same loop, so tree node i always corresponds to tab page
        ' i. The node text is copied from the page caption.
        For Each sectionPage In sectionPagesList
            sectionPages.Add(sectionPage.Item1, sectionPage.Item2)
            tabs.TabPages.Add(sectionPage.Item2)
            sectionNavigation.Nodes.Add(New TreeNode(sectionPage.Item2.Text) With {
                .Name = sectionPage.Item1,
                .Tag = sectionPage.Item1})
        Next
        ' The handlers are attached before the first node is selected, so any AfterSelect raised
        ' by that selection reaches SectionNavigationChanged.
        AddHandler sectionNavigation.AfterSelect, New TreeViewEventHandler(AddressOf SectionNavigationChanged)
        AddHandler tabs.SelectedIndexChanged, AddressOf SelectedTabChanged
        AddHandler tabs.SizeChanged, AddressOf FitTabPages
        sectionNavigation.SelectedNode = sectionNavigation.Nodes(0)
        Dim workingArea As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .Margin = Padding.Empty,
            .ColumnCount = 2,
            .RowCount = 1}
        ' The navigation column is fixed at 180 px and the pages take the rest of the width.
        workingArea.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 180))
        workingArea.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        workingArea.Controls.Add(sectionNavigation, 0, 0)
        workingArea.Controls.Add(tabs, 1, 0)
        ' Snaps the navigation tree's height to whole multiples of 102 px (three 30 px rows plus
        ' 12 px) and pushes the remainder into its bottom margin. For a height of 500: Floor(501 /
        ' 103) = 4, giving 408 px for the tree and a 92 px margin. For a height of 100: Floor(101
        ' / 103) = 0, raised to the 102 px minimum, and the margin is clamped to 0.
        AddHandler workingArea.SizeChanged, Sub()
            Const minimalTableHeight As Integer = 3 * 30 + 3 * 2 * 2
            Dim tableHeight As Integer = Math.Max(minimalTableHeight,
                CInt(Math.Floor((workingArea.ClientSize.Height + 1) / (minimalTableHeight + 1)) * minimalTableHeight))
            Dim freeRowHeight As Integer = Math.Max(0, workingArea.ClientSize.Height - tableHeight)
            sectionNavigation.Margin = New Padding(0, 0, 8, freeRowHeight)
        End Sub
        selectionTable.Controls.Add(workingArea, 0, 1)
        ' In replacement mode the checkbox is drawn in amber with an explanatory note under it.
        ' Otherwise the footer shows a single status label whose text depends on standalone mode.
        If context.LegacyReplacementRequired Then
            replacementCheck.ForeColor = Color.FromArgb(180, 83, 9)
            Dim selectionFooter As New TableLayoutPanel With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 1,
                .RowCount = 2}
            selectionFooter.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
            selectionFooter.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            selectionFooter.Controls.Add(replacementCheck, 0, 0)
            selectionFooter.Controls.Add(New Label With {
                .Text = "Существующие конусы будут заменены после проверки нового построения.",
                .Dock = DockStyle.Fill,
                .ForeColor = BridgeModernDialogStyle.MutedTextColor,
                .TextAlign = ContentAlignment.MiddleLeft}, 0, 1)
            selectionTable.Controls.Add(selectionFooter, 0, 2)
        Else
            selectionTable.Controls.Add(New Label With {
                .Text = If(context.IsStandalone, "Демонстрационный пример", "Значения задаются по проекту"),
                .Dock = DockStyle.Fill,
                .ForeColor = BridgeModernDialogStyle.MutedTextColor,
                .TextAlign = ContentAlignment.MiddleLeft}, 0, 2)
        End If
        selectionCard.Controls.Add(selectionTable)

        Dim previewCard = modernStyle.CreateCard(12)
        Dim previewTable As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3}
        ' Rows are 74 px for view controls, the remainder for the preview, and 84 px for the
        ' status text.
        previewTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 74))
        previewTable.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        previewTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 84))
        ' Панель вида: режимы в первой строке, роль секции и сброс во второй.
        Dim previewControlsTable As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .Margin = Padding.Empty,
            .ColumnCount = 1,
            .RowCount = 2}
        ' Two 36 px rows fit inside the 74 px top row of the preview table.
        previewControlsTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
        previewControlsTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
        Dim modeButtonsPanel As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .Margin = Padding.Empty,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False}
        ' Creates the Plan, Section and 3D buttons. Tag holds each button's index 0–2, so one
        ' Click handler serves all three. Only the first is styled as selected, and
        ' previewModeButtons keeps them in the same order.
        For modeIndex As Integer = 0 To 2
            Dim modeButton As New Button With {
                .Text = {"План", "Сечение", "3D"}(modeIndex),
                .Width = 90,
                .Height = 30,
                .Tag = modeIndex}
            modernStyle.ConfigureButton(modeButton, modeIndex = 0)
            AddHandler modeButton.Click, AddressOf PreviewModeClick
            modeButtonsPanel.Controls.Add(modeButton)
            previewModeButtons.Add(modeButton)
        Next
        Dim actionsPanel As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .Margin = Padding.Empty,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False}
        ' The section role combo sits beside the reset button in the second control row.
        actionsPanel.Controls.Add(sectionRole)
        Dim resetButton As New Button With {
            .Text = "Сброс вида",
            .Width = 105,
            .Height = 30}
        modernStyle.ConfigureButton(resetButton, False)
        ' The lambda drops sender and event arguments and just resets the view.
        AddHandler resetButton.Click, Sub() ResetPreviewView()
        actionsPanel.Controls.Add(resetButton)
        previewControlsTable.Controls.Add(modeButtonsPanel, 0, 0)
        previewControlsTable.Controls.Add(actionsPanel, 0, 1)
        previewTable.Controls.Add(previewControlsTable, 0, 0)
        previewTable.Controls.Add(preview, 0, 1)
        ' Положение текста подписи фиксируется верхним левым углом.
        statusLabel.Margin = Padding.Empty
        statusLabel.Padding = New Padding(4, 6, 4, 0)
        statusLabel.TextAlign = ContentAlignment.TopLeft
        previewTable.Controls.Add(statusLabel, 0, 2)
        ' The tooltip is refreshed on every status text change, so it always matches the visible
        ' status.
        AddHandler statusLabel.TextChanged, AddressOf UpdateStatusToolTip
        previewCard.Controls.Add(previewTable)

        Dim contentTable As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 2,
            .Padding = New Padding(20, 14, 20, 14)}
        ' The selection and preview cards split the width 53:47. The 54 px top row holds the
        ' subobject card spanning both columns.
        contentTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 53))
        contentTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 47))
        contentTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 54))
        contentTable.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        contentTable.Controls.Add(subobjectCard, 0, 0)
        contentTable.SetColumnSpan(subobjectCard, 2)
        contentTable.Controls.Add(selectionCard, 0, 1)
        contentTable.Controls.Add(previewCard, 1, 1)
        ' The footer's build button is wired to AcceptClick.
        Dim footer = modernStyle.CreateFooter("Построить конусы", New EventHandler(AddressOf AcceptClick), Me, True)
        Me.Controls.Add(modernStyle.CreateRoot(
            modernStyle.CreateHeader("Конусы", "Первый и последний конусы настраиваются независимо. Предварительный просмотр и итоговое построение используют один расчёт."),
            contentTable, footer))

        ' These handlers are attached only after the cone list has been bound and the combos
        ' filled. Selection changes made during construction therefore do not run ConeChanged or
        ' the subobject and structure switch requests.
        AddHandler coneCombo.SelectedIndexChanged, New EventHandler(AddressOf ConeChanged)
        AddHandler subobjectCombo.SelectedIndexChanged, Sub()
            RequestSwitchSubobject()
        End Sub
        AddHandler structureCombo.SelectedIndexChanged, Sub()
            RequestSwitchStructure()
        End Sub
        AddHandler previewTimer.Tick, New EventHandler(AddressOf PreviewTimerTick)
        AddHandler sectionRole.SelectedIndexChanged, AddressOf ApplySectionRole
        AddHandler Shown, New EventHandler(AddressOf DialogShown)
        AddHandler FormClosed, New FormClosedEventHandler(AddressOf DialogFormClosed)

        ' Preview update handlers are attached last, once every input control has been created and
        ' placed.
        AddHandlersForPreview()
    End Sub

    ''' <summary>
    ''' Lists the plan geometry, ground and slope fields in display order. The ground surface combo
    ''' and the ground mode combo are the ones disabled in standalone mode.
    ''' </summary>
    Private Function CreateGeometryTab() As TabPage
        Dim tab As New TabPage("Геометрия") With {.BackColor = BridgeModernDialogStyle.CardColor}
        Dim table = FormLayout()
        AddField(table, "Положение бровки", crestMode)
        AddField(table, "Длина сопряжения, м", approachLength)
        AddField(table, "Бровка слева у устоя, м", leftWidth)
        AddField(table, "Бровка справа у устоя, м", rightWidth)
        AddField(table, "Уширение слева к подходу, м", leftWidening)
        AddField(table, "Уширение справа к подходу, м", rightWidening)
        AddField(table, "Берма от контура бровки, м", abutmentBerm)
        AddField(table, "Основание", groundMode)
        AddField(table, "Отметка основания / резерв, м", groundElevation)
        AddFullWidthControl(table, allowTerrainFallbackCheck)
        AddField(table, "Поверхность земли", surfaceReference)
        AddField(table, "Торцевой откос 1:m", frontSlope)
        AddField(table, "Левый откос 1:m", leftSlope)
        AddField(table, "Правый откос 1:m", rightSlope)
        ' The scrolling panel is the tab's only child, so Controls(0) on the next line is that
        ' panel.
        tab.Controls.Add(New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True})
        tab.Controls(0).Controls.Add(table)
        Return tab
    End Function

    ''' <summary>
    ''' Collects the crest elevation source with its manual plane, wing top offset and road profile
    ''' parameters. A hint on sign conventions is placed beside them.
    ''' </summary>
    Private Function CreateElevationTab() As TabPage
        Dim tab As New TabPage("Отметки") With {.BackColor = BridgeModernDialogStyle.CardColor}
        Dim table = FormLayout()
        AddField(table, "Источник отметок бровки", crestElevationMode)
        AddField(table, "Базовая отметка, м", crestElevation)
        AddField(table, "Продольный уклон, ‰", crestLongitudinalGradient)
        AddField(table, "Поперечный уклон, ‰", crestTransverseGradient)
        AddField(table, "Смещение от верха крыльев, м", supportWingTopOffset)
        AddField(table, "Модель дороги", roadReference)
        AddField(table, "Вертикальное смещение дороги, м", roadProfileVerticalOffset)
        AddField(table, "Поперечный уклон слева, ‰", negativeOffsetGradient)
        AddField(table, "Поперечный уклон справа, ‰", positiveOffsetGradient)
        ' The hint wording changes with standalone mode. A maximum width of 520 with height 0
        ' makes the auto-sized label wrap its text at 520 px with unlimited height.
        Dim hint As New Label With {
            .Text = "Знаки ручных уклонов: +X — от опоры к подходу, +Y — вправо. Для красного профиля знак смещения определяется стороной оси дороги. " & If(context.IsStandalone, "Дорожные режимы и режим по верху крыльев недоступны в демонстрационном примере.", "Дорожная модель выбирается по точному пути .roadx."),
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .MaximumSize = New Size(520, 0),
            .Padding = New Padding(10, 8, 10, 8),
            .ForeColor = BridgeModernDialogStyle.MutedTextColor}
        Dim scrollPanel = New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True}
        scrollPanel.Controls.Add(hint)
        scrollPanel.Controls.Add(table)
        ' Places the hint first in the panel's z-order, which among docked siblings decides their
        ' stacking order.
        hint.BringToFront()
        tab.Controls.Add(scrollPanel)
        Return tab
    End Function

    ''' <summary>
    ''' Builds the nasadka and shelf page: a connection checkbox row, the shelf fields, then an
    ''' explanation whose text is chosen by workflow and standalone mode.
    ''' </summary>
    Private Function CreateNasadkaTab() As TabPage
        Dim tab As New TabPage("Насадка и полка") With {.BackColor = BridgeModernDialogStyle.CardColor}
        Dim table = FormLayout()
        ' The checkbox row is inserted by hand at the current row count and given a fixed 44 px
        ' height. It spans both columns.
        Dim connectionRowIndex As Integer = table.RowCount
        table.RowCount += 1
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))
        nasadkaConnectionEnabled.Margin = New Padding(3, 8, 3, 4)
        table.Controls.Add(nasadkaConnectionEnabled, 0, connectionRowIndex)
        table.SetColumnSpan(nasadkaConnectionEnabled, 2)
        ' Records where the shelf fields start, so the loop below adjusts only the rows that
        ' AddField appends after this point.
        Dim sharedBermRowIndex As Integer = table.RowCount
        AddField(table, "Понижение готовой полки от верха насадки, м", nasadkaFinishedDrop)
        AddField(table, "Ширина готовой полки в плане, м", nasadkaShelfWidth)
        AddField(table, "Поперечный уклон готовой полки, ‰", nasadkaShelfCrossfall)
        AddField(table, "Длина схода полки слева, м", nasadkaLeftTaperLength)
        AddField(table, "Длина схода полки справа, м", nasadkaRightTaperLength)
        ' Строки полей полки подстраиваются по высоте под длинные подписи.
        For rowIndex As Integer = sharedBermRowIndex To table.RowCount - 1
            table.RowStyles(rowIndex).SizeType = SizeType.AutoSize
            Dim nameLabel = TryCast(table.GetControlFromPosition(0, rowIndex), Label)
            If nameLabel IsNot Nothing Then
                nameLabel.Dock = DockStyle.Fill
            End If
            Dim valueControl = TryCast(table.GetControlFromPosition(1, rowIndex), NumericUpDown)
            If valueControl IsNot Nothing Then
                valueControl.Dock = DockStyle.Top
                valueControl.Height = valueControl.PreferredHeight
            End If
        Next
        ' The explanation row is appended after the fields with automatic height.
        Dim explanationRowIndex As Integer = table.RowCount
        table.RowCount += 1
        table.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        table.Controls.Add(New Label With {
            .Text = If(context.IsStandardWorkflow,
                If(context.IsStandalone,
                    "Для сопряжения типового конуса требуется фактический верх насадки сооружения. Сохранённые параметры показаны без возможности редактирования.",
                    "Параметры задают сопряжение типового конуса с фактическим верхом насадки. Понижение отсчитывается до готовой полки, а ширина задаётся в плане."),
                If(context.IsStandalone,
                    "Привязка недоступна в демонстрационном режиме: требуется фактический верх насадки сооружения.",
                    "Понижение отсчитывается до готовой полки, а ширина задаётся в плане. Положительный поперечный уклон повышает внешнюю кромку, отрицательный — понижает её к откосу. При включённой привязке общая берма на вкладке «Геометрия» не используется.")),
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .MaximumSize = New Size(520, 0),
            .Padding = New Padding(3, 8, 3, 8),
            .ForeColor = BridgeModernDialogStyle.MutedTextColor}, 0, explanationRowIndex)
        ' Reads back the label just added at column 0 so that it can span both columns.
        table.SetColumnSpan(table.GetControlFromPosition(0, explanationRowIndex), 2)
        tab.Controls.Add(New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True})
        tab.Controls(0).Controls.Add(table)
        Return tab
    End Function

    ''' <summary>
    ''' Builds the tier page from four stacked rows: tier inputs, the tiers grid section, a 42 px
    ''' row for the add and remove buttons, and the boundary step fields. The button panel is not a
    ''' table cell. It is placed over the 42 px row by updateTierLayout.
    ''' </summary>
    Private Function CreateTierTab() As TabPage
        Dim tab As New TabPage("Ярусы") With {.BackColor = BridgeModernDialogStyle.CardColor}
        Dim scrollPanel As New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True}
        Dim tableHost As New TableLayoutPanel With {.Dock = DockStyle.Top, .ColumnCount = 1, .RowCount = 4, .Padding = New Padding(8)}
        tableHost.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        ' Row 1 starts at 0 px; updateTierLayout sets its real height.
        tableHost.RowStyles.Add(New RowStyle(SizeType.Absolute, 0))
        tableHost.RowStyles.Add(New RowStyle(SizeType.Absolute, 42))
        tableHost.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Dim tierInputTable = FormLayout()
        AddField(tierInputTable, "Количество ярусов", tierCount)
        AddField(tierInputTable, "Высота яруса, м", tierHeight)
        AddField(tierInputTable, "Межъярусная берма, м", tierBerm)
        tableHost.Controls.Add(tierInputTable, 0, 0)
        Dim tiersSection As New Panel With {.Dock = DockStyle.Fill}
        ' Высота таблицы = высота шапки + две строки размера по умолчанию
        ' + полоса горизонтальной прокрутки + рамка.
        Dim tableBorderHeight As Integer = If(tiersGrid.BorderStyle = BorderStyle.Fixed3D,
            SystemInformation.Border3DSize.Height,
            If(tiersGrid.BorderStyle = BorderStyle.FixedSingle, 1, 0))
        Dim tableHeight As Integer = tiersGrid.ColumnHeadersHeight + 2 * tiersGrid.RowTemplate.Height +
            SystemInformation.HorizontalScrollBarHeight + 2 * tableBorderHeight
        tiersGrid.MinimumSize = New Size(0, tableHeight)
        Dim tiersHeader As New Label With {.Text = "Индивидуальные ярусы", .Dock = DockStyle.Top, .Height = 24, .ForeColor = BridgeModernDialogStyle.MutedTextColor, .TextAlign = ContentAlignment.MiddleLeft}
        contentToolTip.SetToolTip(tiersHeader, "Индивидуальные ярусы (строки заменяют общие значения; берма задаётся между ярусами)")
        ' The section is never shorter than the 24 px caption plus the grid's minimum height.
        tiersSection.MinimumSize = New Size(0, tiersHeader.Height + tableHeight)
        tiersSection.Controls.Add(tiersGrid)
        tiersSection.Controls.Add(tiersHeader)
        tableHost.Controls.Add(tiersSection, 0, 1)
        Dim actions As New FlowLayoutPanel With {
            .Dock = DockStyle.None,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left,
            .Margin = Padding.Empty,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False}
        Dim addTierButton As New Button With {.Text = "Добавить ярус", .Width = 120, .Height = 30}
        Dim removeTierButton As New Button With {.Text = "Удалить ярус", .Width = 120, .Height = 30}
        modernStyle.ConfigureButton(addTierButton, False)
        modernStyle.ConfigureButton(removeTierButton, False)
        AddHandler addTierButton.Click, AddressOf AddTier
        AddHandler removeTierButton.Click, AddressOf RemoveTier
        actions.Controls.Add(addTierButton)
        actions.Controls.Add(removeTierButton)
        Dim stepsTable = FormLayout()
        AddField(stepsTable, "Шаг границы, м", boundaryStep)
        AddField(stepsTable, "Сегментов по лучу", radialSegments)
        AddField(stepsTable, "Предельная длина луча, м", maxRayLength)
        tableHost.Controls.Add(stepsTable, 0, 3)
        ' Gives the grid section whatever height is left after the inputs, the 42 px button row
        ' and the step fields, but never less than its minimum. For a 600 px panel with 16 px
        ' padding and two 100 px blocks: 600 − 16 − 100 − 42 − 100 = 342 px, and tableHost totals
        ' exactly 600. When the panel is smaller the minimum wins, tableHost grows past the panel,
        ' and AutoScroll adds a scrollbar.
        Dim updateTierLayout As Action = Sub()
            ' Таблица ярусов занимает свободную высоту, кнопки стоят в строке под ней.
            Dim inputHeight As Integer = tierInputTable.Height + tierInputTable.Margin.Vertical
            Dim stepsHeight As Integer = stepsTable.Height + stepsTable.Margin.Vertical
            Dim sectionHeight As Integer = Math.Max(tiersSection.MinimumSize.Height + tiersSection.Margin.Vertical,
                scrollPanel.ClientSize.Height - tableHost.Padding.Vertical - inputHeight - 42 - stepsHeight)
            tableHost.RowStyles(1).Height = sectionHeight
            tableHost.Height = tableHost.Padding.Vertical + inputHeight + sectionHeight + 42 + stepsHeight
            ' Centres the buttons vertically in the 42 px row using integer division. They are
            ' indented 3 px past the host's padding and brought to the front so that the table
            ' does not cover them.
            actions.Location = New Point(tableHost.Left + tableHost.Padding.Left + 3,
                tableHost.Top + tableHost.Padding.Top + inputHeight + sectionHeight + (42 - actions.Height) \ 2)
            actions.BringToFront()
        End Sub
        ' Runs the layout again whenever the scrolling panel's client area changes size.
        AddHandler scrollPanel.ClientSizeChanged, Sub() updateTierLayout()
        scrollPanel.Controls.Add(tableHost)
        scrollPanel.Controls.Add(actions)
        ' Пересчёт выполняется сразу при создании и при смене размера панели.
        updateTierLayout()
        tab.Controls.Add(scrollPanel)
        Return tab
    End Function

End Class
