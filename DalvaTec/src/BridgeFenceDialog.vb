' Edits a set of bridge fence elements (curbs, parapets, barriers, railings) in a modal dialog,
' one element at a time, against a clone held in `working`. Selecting an element in the list binds
' its values into the editors while `binding` is set. Editor change handlers write values back
' through ApplyEditorsToElement, which also validates and can veto a selection change. Every
' accepted edit calls SchedulePreview: it redraws the plan, section and advisories at once and
' restarts a timer whose tick builds a 3D preview in which only the selected element is enabled.
' The dialog closes with OK after geometry validation, or with Retry plus a draft, a request kind
' and a fence id when the user asks to pick a station on the plan.
Imports System.ComponentModel
Imports Topomatic.Alg
Imports Topomatic.Arrangements

Public NotInheritable Partial Class BridgeFenceDialog

    ''' <summary>
    ''' Supplies the form, card, grid, combo and button styling and the header, footer and root
    ''' builders used below.
    ''' </summary>
    Private ReadOnly modernStyle As New BridgeModernDialogStyle()
    ''' <summary>
    ''' The owner model, bridge, alignment and deck are passed unchanged to BridgeFenceGeometry for
    ''' plan boundaries, 3D components and validation. The deck also supplies the deck-strip choices
    ''' and the default length of new elements.
    ''' </summary>
    Private ReadOnly ownerModel As ArrangementModel
    Private ReadOnly bridge As Bridges
    Private ReadOnly alignment As Alignment
    Private ReadOnly deck As BridgeDeckParameters
    ''' <summary>
    ''' The dialog's working set. Editors, grids and the property grid change its elements in place.
    ''' Parameters and DraftParameters hand out clones of it, never this instance.
    ''' </summary>
    Private working As BridgeFenceParameters
    ''' <summary>
    ''' True while code pushes values into controls. Every change handler and SchedulePreview check
    ''' it, so programmatic updates neither write stale editor values back nor trigger previews.
    ''' </summary>
    Private binding As Boolean
    ''' <summary>
    ''' Position in working.Elements of the element bound to the editors, or -1 when none.
    ''' ElementSelectionChanged reads it before updating it, so the previously bound element can be
    ''' committed first.
    ''' </summary>
    Private selectedIndex As Integer = -1
    ''' <summary>
    ''' Set only by RequestPick just before the dialog closes with Retry, together with the fence id
    ''' below.
    ''' </summary>
    Private requestValue As BridgeDeckDialogRequest
    Private requestFenceIdValue As String
    ''' <summary>
    ''' Snapshot of the working set taken when a plan pick is requested. Until then it is Nothing
    ''' and DraftParameters falls back to working.
    ''' </summary>
    Private draftValue As BridgeFenceParameters
    ''' <summary>
    ''' Message recorded by a grid's DataError handler. ApplyEditorsToElement uses it when EndEdit
    ''' fails and clears it after a successful commit.
    ''' </summary>
    Private gridEditError As String
    ''' <summary>
    ''' Id of the element last sent to the 3D view. The camera is refitted only when the preview
    ''' switches to a different fence, so ordinary edits keep the user's view.
    ''' </summary>
    Private previewFenceId As String
    ''' <summary>
    ''' Guards LayoutAllPages against re-entry, because switching tabs inside it can raise layout
    ''' and size events that call it again.
    ''' </summary>
    Private layoutingPages As Boolean
    ''' <summary>
    ''' Stays false until OnShown has run, so combo initialisation during construction cannot turn a
    ''' kind selection into ApplyPreset.
    ''' </summary>
    Private kindChangesEnabled As Boolean
    ''' <summary>
    ''' Cleared on every bind and set by MaterialChanged.
    ''' </summary>
    Private materialEdited As Boolean

    ''' <summary>
    ''' Only parameters is checked for Nothing. The dialog edits the object returned by
    ''' BridgeFenceParametersStore.Clone, not the argument. InitializeDialog must run before
    ''' RefreshList, because binding sets SelectedValue on combos that need their data sources
    ''' first. RefreshList(0) selects the first element, or clears the editors when there are none.
    ''' </summary>
    Public Sub New(parameters As BridgeFenceParameters,
                   arrangement As ArrangementModel,
                   bridgeParameters As Bridges,
                   currentAlignment As Alignment,
                   deckParameters As BridgeDeckParameters)
        If parameters Is Nothing Then Throw New ArgumentNullException(NameOf(parameters))
        ownerModel = arrangement
        bridge = bridgeParameters
        alignment = currentAlignment
        deck = deckParameters
        working = BridgeFenceParametersStore.Clone(parameters)
        InitializeDialog()
        RefreshList(0)
    End Sub

    ''' <summary>
    ''' Result to read after the dialog closes with OK; each read returns a fresh clone.
    ''' </summary>
    Public ReadOnly Property Parameters As BridgeFenceParameters
        Get
            Return BridgeFenceParametersStore.Clone(working)
        End Get
    End Property

    ''' <summary>
    ''' After a Retry close this is the snapshot taken by RequestPick; otherwise it is a clone of
    ''' the current working set.
    ''' </summary>
    Public ReadOnly Property DraftParameters As BridgeFenceParameters
        Get
            Return BridgeFenceParametersStore.Clone(If(draftValue, working))
        End Get
    End Property

    ''' <summary>
    ''' Which station pick was asked for. It keeps its default value when the dialog closes in any
    ''' other way.
    ''' </summary>
    Public ReadOnly Property Request As BridgeDeckDialogRequest
        Get
            Return requestValue
        End Get
    End Property

    Public ReadOnly Property RequestFenceId As String
        Get
            Return requestFenceIdValue
        End Get
    End Property

    ''' <summary>
    ''' Once the form is visible, every page of both tab controls is laid out and the selected
    ''' element is bound again so that editors on pages not shown before get its values. Kind
    ''' changes are enabled only after this rebind.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        LayoutAllPages(editorTabs)
        LayoutAllPages(previewTabs)
        BindElement(SelectedElement())
        kindChangesEnabled = True
    End Sub

    ''' <summary>
    ''' Each caption array is paired with its enum values by position in EnumItems, so its order
    ''' must follow the enum's value order. General editors route to EditorChanged, barrier-only
    ''' editors to BarrierEditorChanged, and kind and material to their own handlers. The footer's
    ''' accept button runs AcceptDialog.
    ''' </summary>
    Private Sub InitializeDialog()
        Text = "Ограждения мостового сооружения"
        modernStyle.ConfigureForm(Me, New Size(1320, 820), New Size(1040, 680))

        ConfigureEnumCombo(kindCombo, EnumItems(Of BridgeFenceKind)({"Бордюр", "Парапет", "Барьерное ограждение",
                                                                    "Перильное ограждение"}))
        ConfigureEnumCombo(sideCombo, EnumItems(Of BridgeFenceSide)({"Слева", "Справа", "Разделительная полоса"}))
        ConfigureEnumCombo(anchorCombo,
                           EnumItems(Of BridgeFenceAnchorLine)({"Внутренняя граница", "Центр полосы",
                                                                "Наружная граница"}))
        ConfigureEnumCombo(referenceCombo,
                           EnumItems(Of BridgeFenceReferenceLine)({"Начало профиля", "Лицевая поверхность"}))
        ConfigureEnumCombo(detailCombo,
                           EnumItems(Of BridgeFenceDetailLevel)({"Схематичный", "Стандартный", "Детальный"}))
        ConfigureEnumCombo(materialCombo, EnumItems(Of BridgeFenceMaterialPreset)({"Оцинкованная сталь",
                                                                                   "Сборный бетон",
                                                                                   "Пользовательский цвет"}))
        ConfigureEnumCombo(placementModeCombo,
                           EnumItems(Of BridgeFencePlacementMode)({"Непрерывно", "Блоками"}))
        ConfigureEnumCombo(placementContextCombo, EnumItems(Of BridgeFencePlacementContext)({"Край моста",
                                                                                            "Разделительная полоса",
                                                                                            "Переходная плита"}))
        ConfigureEnumCombo(walkwayCombo, EnumItems(Of BridgeFenceWalkwayContext)({"Без прохода", "Тротуар",
                                                                                  "Служебный проход"}))
        ConfigureEnumCombo(sectionRoleCombo, EnumItems(Of BridgeFenceSectionRole)({"Рабочий", "Переходный",
                                                                                   "Начальный", "Концевой",
                                                                                   "Терминал"}))
        ConfigureEnumCombo(railingStyleCombo,
                           EnumItems(Of BridgeFenceRailingStyle)({"Горизонтальные ригели",
                                                                  "Вертикальное заполнение",
                                                                  "Крестовое заполнение"}))
        ConfigureEnumCombo(postSectionCombo,
                           EnumItems(Of BridgeFencePostSectionKind)({"Сплошной прямоугольник", "Швеллер"}))
        ' Arguments are the initial value, minimum, maximum and decimal places. For example,
        ' postWidthNumber shows 4 decimals and steps by 0.0001. These are starting states only:
        ' BindElement overwrites the values, and SetNumberValue can widen the ranges.
        ConfigureNumber(postLengthNumber, 0.82, 0.001, 20.0, 3)
        ConfigureNumber(postEmbedmentNumber, 0.0, 0.0, 20.0, 3)
        ConfigureNumber(postHeightNumber, 0.82, -20.0, 20.0, 3)
        ConfigureNumber(postSpacingNumber, 2.0, 0.001, 100.0, 3)
        ConfigureNumber(postWidthNumber, 0.052, 0.001, 2.0, 4)
        ConfigureNumber(postDepthNumber, 0.12, 0.001, 2.0, 4)
        ConfigureNumber(postWebThicknessNumber, 0.0048, 0.0001, 1.0, 4)
        ConfigureNumber(postFlangeThicknessNumber, 0.0078, 0.0001, 1.0, 4)
        ConfigureNumber(railCenterHeightNumber, 0.65, -10.0, 20.0, 4)
        ConfigureNumber(railHeightNumber, 0.312, 0.001, 2.0, 4)
        ConfigureNumber(railDepthNumber, 0.083, 0.001, 2.0, 4)
        ConfigureNumber(railThicknessNumber, 0.004, 0.0001, 1.0, 4)
        ConfigureNumber(consoleLengthNumber, 0.18, 0.001, 2.0, 4)
        ConfigureNumber(consoleHeightNumber, 0.12, 0.001, 2.0, 4)
        ConfigureNumber(secondaryRailHeight, 0.35, -10.0, 20.0, 3)
        ConfigureNumber(railingHeight, 1.1, 0.05, 10.0, 3)
        ConfigureNumber(railingSpacing, 0.15, 0.02, 10.0, 3)
        ConfigureNumber(railingBarSize, 0.04, 0.005, 1.0, 3)
        ConfigureNumber(railingRailCount, 3, 1, 20, 0)
        ConfigureEditorAppearance()

        ' This combo is used by index, not by an enum. SchedulePreview passes False to the section
        ' preview only for index 1; any other index passes True.
        sectionModeCombo.Items.AddRange(New Object() {"Через стойку", "Между стойками"})
        sectionModeCombo.SelectedIndex = 0
        deckElementCombo.DisplayMember = "Name"
        deckElementCombo.ValueMember = "Id"
        ' Only enabled deck elements are offered; see DeckChoices for the display names.
        deckElementCombo.DataSource = DeckChoices()
        ConfigureProfileGrid()
        ConfigureSkipGrid()
        propertyGrid.PropertySort = PropertySort.Categorized
        AddHandler propertyGrid.PropertyValueChanged, AddressOf AdvancedPropertyChanged
        AddHandler previewTimer.Tick, AddressOf PreviewTimerTick

        AddHandler elementList.SelectedIndexChanged, AddressOf ElementSelectionChanged
        ' Combos and NumericUpDowns in this list also raise TextChanged, so a single edit can
        ' reach EditorChanged more than once. Each call reapplies every editor, which is why
        ' repeating it is harmless.
        For Each control As Control In {enabledCheck, nameText, sideCombo, deckElementCombo, anchorCombo,
                                        referenceCombo, detailCombo, placementModeCombo, startText, endText,
                                        lateralText, verticalText, placementContextCombo, walkwayCombo, sectionRoleCombo,
                                        productText, manufacturerText, protocolText, sectionModeCombo, secondaryRailHeight,
                                        railingStyleCombo, railingHeight, railingSpacing, railingBarSize, railingRailCount}
            AddHandler control.TextChanged, AddressOf EditorChanged
        Next
        ' Toggling a check box raises CheckedChanged, not TextChanged, so the three check boxes
        ' are wired separately.
        AddHandler enabledCheck.CheckedChanged, AddressOf EditorChanged
        AddHandler secondaryRailCheck.CheckedChanged, AddressOf EditorChanged
        AddHandler railingCheck.CheckedChanged, AddressOf EditorChanged
        AddHandler kindCombo.SelectedValueChanged, AddressOf KindChanged
        AddHandler materialCombo.SelectedValueChanged, AddressOf MaterialChanged
        For Each combo As ComboBox In {sideCombo, deckElementCombo, anchorCombo, referenceCombo, detailCombo,
                                       placementModeCombo, placementContextCombo, walkwayCombo, sectionRoleCombo,
                                       railingStyleCombo}
            AddHandler combo.SelectedValueChanged, AddressOf EditorChanged
        Next
        ' postHeightNumber gets no handler: it is display-only, always disabled, and refreshed
        ' from the element after each barrier commit.
        AddHandler postSectionCombo.SelectedValueChanged, AddressOf BarrierEditorChanged
        For Each control As NumericUpDown In {postLengthNumber, postEmbedmentNumber, postSpacingNumber,
                                              postWidthNumber, postDepthNumber, postWebThicknessNumber,
                                              postFlangeThicknessNumber, railCenterHeightNumber, railHeightNumber,
                                              railDepthNumber, railThicknessNumber, consoleLengthNumber,
                                              consoleHeightNumber}
            AddHandler control.ValueChanged, AddressOf BarrierEditorChanged
        Next
        AddHandler manualProfileCheck.CheckedChanged, AddressOf BarrierEditorChanged

        Dim editorArea = CreateEditorArea()
        Dim previewArea = CreatePreviewArea()
        Dim split As New SplitContainer With {.Dock = DockStyle.Fill}
        ' The editor pane keeps about 48% of the width on every resize; see SetResponsiveSplitter.
        AddHandler split.SizeChanged, Sub() SetResponsiveSplitter(split, 0.48)
        split.Panel1.Padding = New Padding(12, 10, 6, 10)
        split.Panel2.Padding = New Padding(6, 10, 12, 10)
        split.Panel1.Controls.Add(editorArea)
        split.Panel2.Controls.Add(previewArea)
        Dim footer = modernStyle.CreateFooter("Построить и сохранить", AddressOf AcceptDialog, Me, True)
        Controls.Add(modernStyle.CreateRoot(
            modernStyle.CreateHeader("Ограждения",
                                     "Бордюры, парапеты и барьерные ограждения с планом, сечением и реальным 3D‑материалом"),
            split, footer))
        ' A form resize lays out only the preview tabs again, not the editor tabs.
        AddHandler SizeChanged, Sub() LayoutAllPages(previewTabs)
    End Sub

    ''' <summary>
    ''' A fixed 180-pixel card at the top holds the element list and its buttons; the editor tabs
    ''' fill the remaining height.
    ''' </summary>
    Private Function CreateEditorArea() As Control
        Dim root As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2
        }
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 180.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        Dim listCard = modernStyle.CreateCard(8)
        Dim listLayout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2}
        listLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        listLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 38.0F))
        listLayout.Controls.Add(elementList, 0, 0)
        Dim listButtons As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .WrapContents = False}
        listButtons.Controls.Add(ActionButton("Добавить", AddressOf AddElement, 84))
        listButtons.Controls.Add(ActionButton("Копия", AddressOf CloneElement, 84))
        listButtons.Controls.Add(ActionButton("Удалить", AddressOf DeleteElement, 84))
        listLayout.Controls.Add(listButtons, 0, 1)
        listCard.Controls.Add(listLayout)
        root.Controls.Add(listCard, 0, 0)

        editorTabs.TabPages.Add(CreateBasicTab())
        editorTabs.TabPages.Add(CreateBarrierTab())
        editorTabs.TabPages.Add(CreateProfileTab())
        editorTabs.TabPages.Add(CreateGostTab())
        Dim advancedPage As New TabPage("Все параметры")
        advancedPage.Controls.Add(propertyGrid)
        editorTabs.TabPages.Add(advancedPage)
        ConfigureTabs(editorTabs)
        root.Controls.Add(editorTabs, 0, 1)
        Return root
    End Function

    ''' <summary>
    ''' FieldRow sets each editor's Dock to Fill and moves it into a new row, so each shared editor
    ''' control can appear on only one page.
    ''' </summary>
    Private Function CreateBasicTab() As TabPage
        Dim page As New TabPage("Основные")
        Dim flow As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .AutoScroll = True,
            .Padding = New Padding(8)
        }
        enabledCheck.Width = 430
        flow.Controls.Add(enabledCheck)
        flow.Controls.Add(FieldRow("Название", nameText))
        flow.Controls.Add(FieldRow("Тип", kindCombo))
        flow.Controls.Add(FieldRow("Сторона", sideCombo))
        flow.Controls.Add(FieldRow("Полоса полотна", deckElementCombo))
        flow.Controls.Add(FieldRow("Линия привязки", anchorCombo))
        flow.Controls.Add(FieldRow("Отсчёт профиля", referenceCombo))
        ' Both plan buttons close the dialog through RequestPick instead of editing the text box
        ' directly.
        flow.Controls.Add(FieldRow("Начало от начала полотна, м", startText, ActionButton("На плане", AddressOf PickStart, 88)))
        flow.Controls.Add(FieldRow("Конец от начала полотна, м", endText, ActionButton("На плане", AddressOf PickEnd, 88)))
        flow.Controls.Add(FieldRow("Поперечное смещение, м", lateralText))
        flow.Controls.Add(FieldRow("Вертикальное смещение, м", verticalText))
        flow.Controls.Add(FieldRow("Размещение", placementModeCombo))
        flow.Controls.Add(FieldRow("Детализация", detailCombo))
        flow.Controls.Add(FieldRow("Материал", materialCombo))
        flow.Controls.Add(railingCheck)
        flow.Controls.Add(FieldRow("Стиль перил", railingStyleCombo))
        flow.Controls.Add(FieldRow("Высота перил, м", railingHeight))
        flow.Controls.Add(FieldRow("Шаг заполнения, м", railingSpacing))
        flow.Controls.Add(FieldRow("Размер прутка, м", railingBarSize))
        flow.Controls.Add(FieldRow("Число горизонтальных ригелей", railingRailCount))
        page.Controls.Add(flow)
        Return page
    End Function

    ''' <summary>
    ''' Holds the post and W-beam editors that BarrierEditorChanged handles. The applyFieldColumns
    ''' closure resizes each field row to the panel width and sets the label column to 42% of it,
    ''' clamped between 130 and 190 pixels. For example, a 600-pixel client width with 16 pixels of
    ''' padding and a 17-pixel scrollbar gives 559-pixel rows and a label column of 190. A 400-pixel
    ''' width gives 359-pixel rows and a label column of about 151.
    ''' </summary>
    Private Function CreateBarrierTab() As TabPage
        Dim page As New TabPage("Стойки и балка")
        Dim flow As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .AutoScroll = True,
            .Padding = New Padding(8)
        }
        Dim note As New Label With {
            .Text = "Полная длина L = надземная часть + заглубление. Все размеры задаются в метрах.",
            .AutoSize = False,
            .Width = 455,
            .Height = 34
        }
        flow.Controls.Add(note)
        flow.Controls.Add(ActionButton("СД-1/СД-2 · 1700×120×52", AddressOf ApplySeriesPostPreset, 246))
        flow.Controls.Add(FieldRow("Полная длина стойки L, м", postLengthNumber))
        flow.Controls.Add(FieldRow("Заглубление, м", postEmbedmentNumber))
        flow.Controls.Add(FieldRow("Над основанием, м", postHeightNumber))
        flow.Controls.Add(FieldRow("Шаг стоек, м", postSpacingNumber))
        flow.Controls.Add(FieldRow("Сечение стойки", postSectionCombo))
        flow.Controls.Add(FieldRow("Ширина поперёк трассы, м", postWidthNumber))
        flow.Controls.Add(FieldRow("Размер вдоль трассы, м", postDepthNumber))
        flow.Controls.Add(FieldRow("Толщина стенки, м", postWebThicknessNumber))
        flow.Controls.Add(FieldRow("Толщина полок, м", postFlangeThicknessNumber))
        flow.Controls.Add(FieldRow("Центр основной балки, м", railCenterHeightNumber))
        flow.Controls.Add(FieldRow("Высота W-балки, м", railHeightNumber))
        flow.Controls.Add(FieldRow("Глубина W-балки, м", railDepthNumber))
        flow.Controls.Add(FieldRow("Толщина W-балки, м", railThicknessNumber))
        flow.Controls.Add(FieldRow("Длина консоли, м", consoleLengthNumber))
        flow.Controls.Add(FieldRow("Высота консоли, м", consoleHeightNumber))
        flow.Controls.Add(manualProfileCheck)
        flow.Controls.Add(secondaryRailCheck)
        flow.Controls.Add(FieldRow("Центр второй балки, м", secondaryRailHeight))
        Dim columnLayoutActive As Boolean
        Dim applyFieldColumns As Action =
            Sub()
                ' Resizing rows and calling PerformLayout can raise ClientSizeChanged again, so
                ' the flag stops recursion. A zero width means the panel has not been laid out
                ' yet.
                If columnLayoutActive OrElse flow.ClientSize.Width <= 0 Then Return
                columnLayoutActive = True
                Try
                    Dim columnWidth = Math.Max(220,
                                               flow.ClientSize.Width - flow.Padding.Horizontal -
                                               SystemInformation.VerticalScrollBarWidth - 8)
                    note.MaximumSize = New Size(columnWidth, note.Height)
                    note.Width = columnWidth
                    For Each rowPanel In flow.Controls.OfType(Of TableLayoutPanel)()
                        rowPanel.Width = columnWidth
                        rowPanel.ColumnStyles(0).Width = Math.Min(190.0F, Math.Max(130.0F, columnWidth * 0.42F))
                    Next
                    ' Clearing the minimum scroll size stops earlier, wider rows from keeping a
                    ' horizontal scrollbar.
                    flow.AutoScrollMinSize = Size.Empty
                    flow.PerformLayout()
                Finally
                    columnLayoutActive = False
                End Try
            End Sub
        AddHandler flow.ClientSizeChanged, Sub(sender, eventArgs) applyFieldColumns()
        page.Controls.Add(flow)
        ' At construction the panel usually has no width yet, so this first call returns early and
        ' the work happens on the first ClientSizeChanged.
        applyFieldColumns()
        Return page
    End Function

    ''' <summary>
    ''' The preset buttons call ApplyPreset directly, bypassing kind-change detection. The point
    ''' buttons edit the selected element's Profile list and switch it to a manual profile.
    ''' </summary>
    Private Function CreateProfileTab() As TabPage
        Dim page As New TabPage("Профиль и разрывы")
        Dim split As New SplitContainer() With {.Dock = DockStyle.Fill, .Orientation = Orientation.Horizontal}
        AddHandler split.SizeChanged, Sub() SetResponsiveSplitter(split, 0.52)
        Dim profileRoot As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2}
        profileRoot.RowStyles.Add(New RowStyle(SizeType.Absolute, 38.0F))
        profileRoot.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        Dim profileButtons As New FlowLayoutPanel() With {.Dock = DockStyle.Fill}
        profileButtons.Controls.Add(ActionButton("Бордюр", Sub() ApplyPreset(BridgeFenceKind.Curb), 84))
        profileButtons.Controls.Add(ActionButton("Парапет", Sub() ApplyPreset(BridgeFenceKind.Parapet), 84))
        profileButtons.Controls.Add(ActionButton("W‑балка", Sub() ApplyPreset(BridgeFenceKind.Barrier), 84))
        profileButtons.Controls.Add(ActionButton("+ точка", AddressOf AddProfilePoint, 84))
        profileButtons.Controls.Add(ActionButton("− точка", AddressOf DeleteProfilePoint, 84))
        profileRoot.Controls.Add(profileButtons, 0, 0)
        profileRoot.Controls.Add(profileGrid, 0, 1)
        split.Panel1.Controls.Add(profileRoot)

        Dim skipRoot As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2}
        skipRoot.RowStyles.Add(New RowStyle(SizeType.Absolute, 38.0F))
        skipRoot.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        Dim skipButtons As New FlowLayoutPanel() With {.Dock = DockStyle.Fill}
        skipButtons.Controls.Add(New Label With {.Text = "Разрывы для деформационных швов и оборудования",
                                                 .AutoSize = True, .Padding = New Padding(0, 8, 8, 0)})
        skipButtons.Controls.Add(ActionButton("Добавить", AddressOf AddSkip, 84))
        skipButtons.Controls.Add(ActionButton("Удалить", AddressOf DeleteSkip, 84))
        skipRoot.Controls.Add(skipButtons, 0, 0)
        skipRoot.Controls.Add(skipGrid, 0, 1)
        split.Panel2.Controls.Add(skipRoot)
        page.Controls.Add(split)
        Return page
    End Function

    ''' <summary>
    ''' Fields take a fixed 252-pixel band; advisoryText fills the rest and is rewritten by
    ''' SchedulePreview.
    ''' </summary>
    Private Function CreateGostTab() As TabPage
        Dim page As New TabPage("Размещение и ГОСТ")
        Dim root As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2, .Padding = New Padding(8)}
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 252.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        Dim fieldsFlow As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoScroll = True}
        fieldsFlow.Controls.Add(FieldRow("Контекст", placementContextCombo))
        fieldsFlow.Controls.Add(FieldRow("Проход", walkwayCombo))
        fieldsFlow.Controls.Add(FieldRow("Участок", sectionRoleCombo))
        fieldsFlow.Controls.Add(FieldRow("Модель изделия", productText))
        fieldsFlow.Controls.Add(FieldRow("Изготовитель", manufacturerText))
        fieldsFlow.Controls.Add(FieldRow("Протокол испытаний", protocolText))
        root.Controls.Add(fieldsFlow, 0, 0)
        root.Controls.Add(advisoryText, 0, 1)
        page.Controls.Add(root)
        Return page
    End Function

    ''' <summary>
    ''' The 3D tab is selected by default. previewStatus shows messages from failed commits and
    ''' failed preview builds.
    ''' </summary>
    Private Function CreatePreviewArea() As Control
        Dim card = modernStyle.CreateCard(8)
        Dim planPage As New TabPage("План")
        planPage.Controls.Add(planPreview)
        Dim view3d As New TabPage("3D с материалами")
        Dim threeLayout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2}
        threeLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 42.0F))
        threeLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        Dim toolbar As New FlowLayoutPanel() With {.Dock = DockStyle.Fill}
        toolbar.Controls.Add(ActionButton("Вписать", Sub() preview3d.Fit(), 84))
        toolbar.Controls.Add(ActionButton("Сбросить", Sub() preview3d.ResetView(), 84))
        toolbar.Controls.Add(New Label With {.Text = "Мышь — орбита/панорама, колесо — масштаб",
                                             .AutoSize = True, .Padding = New Padding(10, 8, 0, 0)})
        threeLayout.Controls.Add(toolbar, 0, 0)
        threeLayout.Controls.Add(preview3d, 0, 1)
        view3d.Controls.Add(threeLayout)
        Dim sectionPage As New TabPage("Сечение")
        Dim sectionLayout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2}
        sectionLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 42.0F))
        sectionLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        sectionLayout.Controls.Add(FieldRow("Положение сечения", sectionModeCombo), 0, 0)
        sectionLayout.Controls.Add(sectionPreview, 0, 1)
        sectionPage.Controls.Add(sectionLayout)
        previewTabs.TabPages.Add(planPage)
        previewTabs.TabPages.Add(view3d)
        previewTabs.TabPages.Add(sectionPage)
        ConfigureTabs(previewTabs)
        previewTabs.SelectedTab = view3d
        card.Controls.Add(previewTabs)
        card.Controls.Add(previewStatus)
        Return card
    End Function

    ''' <summary>
    ''' Columns bind to the Y and Z properties of BridgeFenceProfilePoint. The "0.####" format shows
    ''' up to four decimals, so 0.0830 displays as 0.083.
    ''' </summary>
    Private Sub ConfigureProfileGrid()
        modernStyle.ConfigureGrid(profileGrid, False)
        profileGrid.AutoGenerateColumns = False
        Dim numberStyle = New DataGridViewCellStyle() With {.Format = "0.####"}
        profileGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .HeaderText = "Y, м", .DataPropertyName = "Y",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill, .DefaultCellStyle = numberStyle
        })
        profileGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .HeaderText = "Z, м", .DataPropertyName = "Z",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill, .DefaultCellStyle = numberStyle.Clone()
        })
        ' A hand edit to a profile cell switches the element to a manual profile, so later
        ' rail-dimension changes no longer rebuild it. Rebinds are excluded by the binding check.
        AddHandler profileGrid.CellValueChanged, Sub()
                                                     If Not binding AndAlso SelectedElement() IsNot Nothing Then
                                                         SelectedElement().AutomaticRailProfile = False
                                                     End If
                                                     SchedulePreview()
                                                 End Sub
        ' A bad cell value is not thrown. Its message is kept and reported when
        ' ApplyEditorsToElement finds that EndEdit fails.
        AddHandler profileGrid.DataError, Sub(sender, e)
                                              gridEditError = "Профиль: исправьте значение в выделенной ячейке."
                                              e.ThrowException = False
                                          End Sub
    End Sub

    ''' <summary>
    ''' Binds the Name, StartOffset and EndOffset properties of the skip intervals. Unlike profile
    ''' edits, skip edits only reschedule the preview and leave the profile mode unchanged.
    ''' </summary>
    Private Sub ConfigureSkipGrid()
        modernStyle.ConfigureGrid(skipGrid, False)
        skipGrid.AutoGenerateColumns = False
        skipGrid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "Название", .DataPropertyName = "Name",
                                                                   .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})
        skipGrid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "Начало, м", .DataPropertyName = "StartOffset",
                                                                   .Width = 90})
        skipGrid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "Конец, м", .DataPropertyName = "EndOffset",
                                                                   .Width = 90})
        AddHandler skipGrid.CellValueChanged, Sub() SchedulePreview()
        AddHandler skipGrid.DataError, Sub(sender, e)
                                           gridEditError = "Разрывы: исправьте значение в выделенной ячейке."
                                           e.ThrowException = False
                                       End Sub
    End Sub

    ''' <summary>
    ''' Rebuilds all list captions, with a filled marker for enabled elements, a hollow one for
    ''' disabled ones and a default name when the name is blank. The requested index is clamped: 5
    ''' with three items selects 2, and -1 selects 0. With binding set, the list's selection event
    ''' returns early, so the element is bound only after the flag is cleared. BindElement sets
    ''' selectedIndex itself, and SchedulePreview would return early while binding is set.
    ''' </summary>
    Private Sub RefreshList(index As Integer)
        binding = True
        Try
            elementList.Items.Clear()
            For Each item In working.Elements
                elementList.Items.Add((If(item.Enabled, "● ", "○ ")) & If(String.IsNullOrWhiteSpace(item.Name),
                                                                           "Ограждение", item.Name))
            Next
            If elementList.Items.Count > 0 Then
                elementList.SelectedIndex = Math.Max(0, Math.Min(index, elementList.Items.Count - 1))
            Else
                ' With no elements, the grids and property grid are cleared and selectedIndex
                ' becomes -1.
                BindElement(Nothing)
            End If
        Finally
            binding = False
        End Try
        If elementList.SelectedIndex >= 0 Then BindElement(working.Elements(elementList.SelectedIndex))
    End Sub

    ''' <summary>
    ''' selectedIndex still points at the previously bound element here, so that element is
    ''' committed before switching. If its editors hold invalid input, the list is put back under
    ''' binding and the old element stays bound. The error appears only in previewStatus.
    ''' </summary>
    Private Sub ElementSelectionChanged(sender As Object, e As EventArgs)
        If binding Then Return
        If selectedIndex >= 0 AndAlso Not ApplyEditorsToElement(working.Elements(selectedIndex), False) Then
            binding = True
            elementList.SelectedIndex = selectedIndex
            binding = False
            Return
        End If
        selectedIndex = elementList.SelectedIndex
        BindElement(If(selectedIndex >= 0, working.Elements(selectedIndex), Nothing))
    End Sub

    ''' <summary>
    ''' Pushes every element property into the editors under binding, so no change handler writes
    ''' back or previews during the load. Enablement and the preview are refreshed after the flag is
    ''' cleared. A Nothing argument clears the grids and property grid and returns before those
    ''' refreshes.
    ''' </summary>
    Private Sub BindElement(item As BridgeFenceElementParameters)
        binding = True
        Try
            selectedIndex = If(item Is Nothing, -1, working.Elements.IndexOf(item))
            If item Is Nothing Then
                propertyGrid.SelectedObject = Nothing
                profileGrid.DataSource = Nothing
                skipGrid.DataSource = Nothing
                Return
            End If
            enabledCheck.Checked = item.Enabled
            nameText.Text = item.Name
            kindCombo.SelectedValue = item.Kind
            sideCombo.SelectedValue = item.Side
            deckElementCombo.SelectedValue = item.DeckElementId
            anchorCombo.SelectedValue = item.AnchorLine
            referenceCombo.SelectedValue = item.ReferenceLine
            detailCombo.SelectedValue = item.DetailLevel
            materialCombo.SelectedValue = item.MaterialPreset
            ' The new element starts with an unedited material, so the next commit keeps its
            ' stored preset unless the user picks another.
            materialEdited = False
            placementModeCombo.SelectedValue = item.PlacementMode
            ' Offsets are written with the round-trip "R" format in invariant culture; ParseNumber
            ' accepts that form back through its invariant fallback.
            startText.Text = item.StartOffset.ToString("R", System.Globalization.CultureInfo.InvariantCulture)
            endText.Text = item.EndOffset.ToString("R", System.Globalization.CultureInfo.InvariantCulture)
            lateralText.Text = item.LateralOffset.ToString("R", System.Globalization.CultureInfo.InvariantCulture)
            verticalText.Text = item.VerticalOffset.ToString("R", System.Globalization.CultureInfo.InvariantCulture)
            placementContextCombo.SelectedValue = item.PlacementContext
            walkwayCombo.SelectedValue = item.WalkwayContext
            sectionRoleCombo.SelectedValue = item.SectionRole
            productText.Text = item.ProductModel
            manufacturerText.Text = item.Manufacturer
            protocolText.Text = item.TestProtocol
            secondaryRailCheck.Checked = item.SecondaryRailEnabled
            ' These editors have fixed ranges, so out-of-range stored values are clamped: a
            ' RailingHeight of 12 shows as 10 and is written back as 10 on the next commit.
            secondaryRailHeight.Value = ClampNumber(item.SecondaryRailCenterHeight, secondaryRailHeight)
            railingCheck.Checked = item.RailingEnabled
            railingStyleCombo.SelectedValue = item.RailingStyle
            railingHeight.Value = ClampNumber(item.RailingHeight, railingHeight)
            railingSpacing.Value = ClampNumber(item.RailingBarSpacing, railingSpacing)
            railingBarSize.Value = ClampNumber(item.RailingBarSize, railingBarSize)
            railingRailCount.Value = ClampNumber(item.RailingRailCount, railingRailCount)
            ' Barrier editors use SetNumberValue instead, which widens the range so stored values
            ' are shown exactly.
            BindBarrierEditors(item)
            propertyGrid.SelectedObject = item
            ' BindingList built from an existing list wraps that list, so grid edits, added rows
            ' and deleted rows change item.Profile and item.SkipIntervals directly.
            profileGrid.DataSource = New BindingList(Of BridgeFenceProfilePoint)(item.Profile)
            skipGrid.DataSource = New BindingList(Of BridgeFenceSkipInterval)(item.SkipIntervals)
        Finally
            binding = False
        End Try
        UpdateRailingEditorState()
        UpdateBarrierEditorState()
        SchedulePreview()
    End Sub

    ''' <summary>
    ''' The manual-profile check box shows the inverse of AutomaticRailProfile.
    ''' </summary>
    Private Sub BindBarrierEditors(item As BridgeFenceElementParameters)
        SetNumberValue(postLengthNumber, item.PostLength)
        SetNumberValue(postEmbedmentNumber, item.PostEmbedment)
        SetNumberValue(postHeightNumber, item.PostHeight)
        SetNumberValue(postSpacingNumber, item.PostSpacing)
        postSectionCombo.SelectedValue = item.PostSectionKind
        SetNumberValue(postWidthNumber, item.PostWidth)
        SetNumberValue(postDepthNumber, item.PostDepth)
        SetNumberValue(postWebThicknessNumber, item.PostWebThickness)
        SetNumberValue(postFlangeThicknessNumber, item.PostFlangeThickness)
        SetNumberValue(railCenterHeightNumber, item.RailCenterHeight)
        SetNumberValue(railHeightNumber, item.RailHeight)
        SetNumberValue(railDepthNumber, item.RailDepth)
        SetNumberValue(railThicknessNumber, item.RailThickness)
        SetNumberValue(consoleLengthNumber, item.ConsoleLength)
        SetNumberValue(consoleHeightNumber, item.ConsoleHeight)
        manualProfileCheck.Checked = Not item.AutomaticRailProfile
    End Sub

    ''' <summary>
    ''' Central commit from editors to one element. Pending grid cell edits are ended first; a
    ''' refused EndEdit becomes a FormatException carrying the recorded DataError message. Fields
    ''' are assigned in order, so a parse failure part-way leaves earlier fields already written. On
    ''' any exception the message goes to previewStatus, a message box appears only when showErrors
    ''' is True, and the result is False. A Nothing item counts as success.
    ''' </summary>
    Private Function ApplyEditorsToElement(item As BridgeFenceElementParameters, showErrors As Boolean) As Boolean
        If item Is Nothing Then Return True
        Try
            If Not profileGrid.EndEdit OrElse Not skipGrid.EndEdit Then Throw New FormatException(If(
                String.IsNullOrWhiteSpace(gridEditError), "Исправьте ошибочное значение в таблице.", gridEditError))
            gridEditError = Nothing
            item.Enabled = enabledCheck.Checked
            item.Name = nameText.Text.Trim()
            item.Kind = CType(kindCombo.SelectedValue, BridgeFenceKind)
            item.Side = CType(sideCombo.SelectedValue, BridgeFenceSide)
            item.DeckElementId = Convert.ToString(deckElementCombo.SelectedValue, System.Globalization.CultureInfo.InvariantCulture)
            item.AnchorLine = CType(anchorCombo.SelectedValue, BridgeFenceAnchorLine)
            item.ReferenceLine = CType(referenceCombo.SelectedValue, BridgeFenceReferenceLine)
            item.DetailLevel = CType(detailCombo.SelectedValue, BridgeFenceDetailLevel)
            ' The material is taken from the combo only when the user changed it since the last
            ' bind.
            If materialEdited Then item.MaterialPreset = CType(materialCombo.SelectedValue, BridgeFenceMaterialPreset)
            item.PlacementMode = CType(placementModeCombo.SelectedValue, BridgeFencePlacementMode)
            ' Text that parses in neither culture throws with the field caption and stops the
            ' commit at this field.
            item.StartOffset = ParseNumber(startText.Text, "Начало")
            item.EndOffset = ParseNumber(endText.Text, "Конец")
            item.LateralOffset = ParseNumber(lateralText.Text, "Поперечное смещение")
            item.VerticalOffset = ParseNumber(verticalText.Text, "Вертикальное смещение")
            item.PlacementContext = CType(placementContextCombo.SelectedValue, BridgeFencePlacementContext)
            item.WalkwayContext = CType(walkwayCombo.SelectedValue, BridgeFenceWalkwayContext)
            item.SectionRole = CType(sectionRoleCombo.SelectedValue, BridgeFenceSectionRole)
            item.ProductModel = productText.Text.Trim()
            item.Manufacturer = manufacturerText.Text.Trim()
            item.TestProtocol = protocolText.Text.Trim()
            item.SecondaryRailEnabled = secondaryRailCheck.Checked
            item.SecondaryRailCenterHeight = CDbl(secondaryRailHeight.Value)
            item.RailingEnabled = railingCheck.Checked
            item.RailingStyle = CType(railingStyleCombo.SelectedValue, BridgeFenceRailingStyle)
            item.RailingHeight = CDbl(railingHeight.Value)
            item.RailingBarSpacing = CDbl(railingSpacing.Value)
            item.RailingBarSize = CDbl(railingBarSize.Value)
            item.RailingRailCount = CInt(railingRailCount.Value)
            ' Barrier fields are written only for barriers, so an element of another kind keeps
            ' whatever barrier dimensions it already stores. PostHeight is not read from its
            ' editor. Instead the disabled editor is refreshed from the element's value under
            ' binding, so the refresh counts as programmatic.
            If item.Kind = BridgeFenceKind.Barrier Then
                item.PostEmbedment = CDbl(postEmbedmentNumber.Value)
                item.PostLength = CDbl(postLengthNumber.Value)
                item.PostSpacing = CDbl(postSpacingNumber.Value)
                item.PostSectionKind = CType(postSectionCombo.SelectedValue, BridgeFencePostSectionKind)
                item.PostWidth = CDbl(postWidthNumber.Value)
                item.PostDepth = CDbl(postDepthNumber.Value)
                item.PostWebThickness = CDbl(postWebThicknessNumber.Value)
                item.PostFlangeThickness = CDbl(postFlangeThicknessNumber.Value)
                item.RailCenterHeight = CDbl(railCenterHeightNumber.Value)
                item.RailHeight = CDbl(railHeightNumber.Value)
                item.RailDepth = CDbl(railDepthNumber.Value)
                item.RailThickness = CDbl(railThicknessNumber.Value)
                item.ConsoleLength = CDbl(consoleLengthNumber.Value)
                item.ConsoleHeight = CDbl(consoleHeightNumber.Value)
                item.AutomaticRailProfile = Not manualProfileCheck.Checked
                binding = True
                Try
                    SetNumberValue(postHeightNumber, item.PostHeight)
                Finally
                    binding = False
                End Try
            End If
            Return True
        Catch ex As Exception
            previewStatus.Text = ex.Message
            If showErrors Then MessageBox.Show(ex.Message, "Параметры ограждения", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Common handler for the general editors. After a successful commit it refreshes editor
    ''' enablement, the property grid and the selected list caption, then schedules a preview. A
    ''' failed commit returns quietly, with its message already in previewStatus.
    ''' </summary>
    Private Sub EditorChanged(sender As Object, e As EventArgs)
        If binding OrElse selectedIndex < 0 OrElse Not ApplyEditorsToElement(working.Elements(selectedIndex),
                                                                             False) Then Return
        UpdateRailingEditorState()
        UpdateBarrierEditorState()
        propertyGrid.Refresh()
        RefreshCaptionsOnly()
        SchedulePreview()
    End Sub

    ''' <summary>
    ''' Handles barrier-only editors, which are ignored for other kinds. The automatic rail profile
    ''' is rebuilt only when one of the rail-shape editors or the manual check box raised the event.
    ''' Unchecking manual makes AutomaticRailProfile True, so the profile is regenerated from the
    ''' current rail dimensions. Checking it leaves the existing points in place for hand editing.
    ''' </summary>
    Private Sub BarrierEditorChanged(sender As Object, e As EventArgs)
        If binding OrElse selectedIndex < 0 Then Return
        Dim item = working.Elements(selectedIndex)
        If item.Kind <> BridgeFenceKind.Barrier OrElse Not ApplyEditorsToElement(item, False) Then Return
        If item.AutomaticRailProfile AndAlso
           (ReferenceEquals(sender, manualProfileCheck) OrElse ReferenceEquals(sender, railCenterHeightNumber) OrElse
            ReferenceEquals(sender, railHeightNumber) OrElse ReferenceEquals(sender, railDepthNumber) OrElse
            ReferenceEquals(sender, railThicknessNumber)) Then RebuildAutomaticRailProfile(item)
        UpdateBarrierEditorState()
        propertyGrid.Refresh()
        RefreshCaptionsOnly()
        SchedulePreview()
    End Sub

    ''' <summary>
    ''' The element gets a new Profile list, so the grid must be rebound. Otherwise it would keep
    ''' editing the discarded list. The rebind runs under binding, so it does not count as a manual
    ''' cell edit.
    ''' </summary>
    Private Sub RebuildAutomaticRailProfile(item As BridgeFenceElementParameters)
        item.Profile = BridgeFenceElementParameters.CreateBarrierProfile(item.RailCenterHeight, item.RailHeight,
                                                                         item.RailDepth, item.RailThickness)
        binding = True
        Try
            profileGrid.DataSource = New BindingList(Of BridgeFenceProfilePoint)(item.Profile)
        Finally
            binding = False
        End Try
    End Sub

    ''' <summary>
    ''' The element's stored kind is compared before any commit, so choosing the same kind again
    ''' does nothing. A real change goes through ApplyPreset, which resets the profile, material and
    ''' optional rails for the new kind.
    ''' </summary>
    Private Sub KindChanged(sender As Object, e As EventArgs)
        If binding OrElse Not kindChangesEnabled OrElse selectedIndex < 0 OrElse kindCombo.SelectedValue Is Nothing _
            Then Return
        Dim newKind As BridgeFenceKind = CType(kindCombo.SelectedValue, BridgeFenceKind)
        If working.Elements(selectedIndex).Kind = newKind Then Return
        ApplyPreset(newKind)
    End Sub

    ''' <summary>
    ''' Writes the material straight to the element without a full commit. It sets materialEdited,
    ''' so later commits keep taking the combo's choice until the next bind.
    ''' </summary>
    Private Sub MaterialChanged(sender As Object, e As EventArgs)
        If binding OrElse selectedIndex < 0 OrElse materialCombo.SelectedValue Is Nothing Then Return
        materialEdited = True
        working.Elements(selectedIndex).MaterialPreset = CType(materialCombo.SelectedValue, BridgeFenceMaterialPreset)
        propertyGrid.Refresh()
        SchedulePreview()
    End Sub

    ''' <summary>
    ''' Cheap views (plan outline, section and advisories) update immediately. The 3D build is
    ''' deferred by restarting the timer, so a burst of edits produces one build after the last
    ''' change. Returning while binding makes BindElement trigger this once, at its end.
    ''' </summary>
    Private Sub SchedulePreview()
        If binding Then Return
        previewTimer.Stop()
        previewTimer.Start()
        Dim selected = SelectedElement()
        planPreview.SetElement(selected)
        sectionPreview.SetElement(selected, sectionModeCombo.SelectedIndex <> 1)
        advisoryText.Text = If(selected Is Nothing, String.Empty,
                               String.Join(Environment.NewLine & Environment.NewLine,
                                           BridgeFenceGeometry.GetGostAdvisories(selected)))
    End Sub

    ''' <summary>
    ''' One-shot tick: the timer is stopped first. The selected element is committed again; if that
    ''' fails, the previews stay as they were. The plan uses the element's full length, while the 3D
    ''' model covers at most 4 m from its start. With start 10 and end 50 it shows 10 to 14; a skip
    ''' interval 13 to 15 is clipped to 13 to 14, and one at 20 to 21 is dropped.
    ''' </summary>
    Private Sub PreviewTimerTick(sender As Object, e As EventArgs)
        previewTimer.Stop()
        Dim selected = SelectedElement()
        If selected Is Nothing Then
            preview3d.SetComponents(Nothing, False)
            Return
        End If
        If ApplyEditorsToElement(selected, False) Then
            Dim planRendered = False
            Try
                Dim previewParameters = BridgeFenceParametersStore.Clone(working)
                ' Every other element is disabled in the clone, so geometry builds only the
                ' selected fence while the rest of the set still travels with it.
                For Each candidate In previewParameters.Elements
                    candidate.Enabled = String.Equals(candidate.Id, selected.Id, StringComparison.Ordinal)
                Next
                Dim previewElement = previewParameters.Elements.First(
                    Function(candidate) String.Equals(candidate.Id, selected.Id, StringComparison.Ordinal))
                Dim boundaries = BridgeFenceGeometry.BuildPlanBoundaries(ownerModel, bridge, alignment, deck,
                                                                         previewParameters, Nothing)
                planPreview.SetGeometry(selected, boundaries)
                planRendered = True
                previewElement.EndOffset = Math.Min(previewElement.EndOffset, previewElement.StartOffset + 4.0)
                previewElement.SkipIntervals = previewElement.SkipIntervals _
                    .Where(Function(interval) interval.StartOffset < previewElement.EndOffset AndAlso interval.EndOffset > previewElement.StartOffset) _
                    .Select(Function(interval) New BridgeFenceSkipInterval() With {
                        .Id = interval.Id,
                        .Name = interval.Name,
                        .StartOffset = Math.Max(interval.StartOffset, previewElement.StartOffset),
                        .EndOffset = Math.Min(interval.EndOffset, previewElement.EndOffset)
                    }).ToList()
                Dim components = BridgeFenceGeometry.Build(ownerModel, bridge, alignment, deck, previewParameters, Nothing)
                Dim fitPreview = Not String.Equals(previewFenceId, selected.Id, StringComparison.Ordinal)
                preview3d.SetComponents(components, fitPreview)
                previewFenceId = selected.Id
                previewStatus.Text = ""
            Catch ex As Exception
                preview3d.SetComponents(Nothing, False)
                If Not planRendered Then planPreview.SetElement(selected)
                previewStatus.Text = ex.Message
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Commits with message boxes, then runs both geometry validations on the whole working set.
    ''' Any exception shows its message and keeps the dialog open; OK is set and the form closed
    ''' only after both validations pass.
    ''' </summary>
    Private Sub AcceptDialog(sender As Object, e As EventArgs)
        If selectedIndex >= 0 AndAlso Not ApplyEditorsToElement(working.Elements(selectedIndex), True) Then Return
        Try
            BridgeFenceGeometry.ValidateStoredContract(working)
            BridgeFenceGeometry.ValidateForBuild(working, deck)
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Параметры ограждений", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' The current element is committed first, so invalid input blocks adding. The new element
    ''' spans the deck length but at least 1 m: stations 100 to 130 give 30, while 100 to 100.5
    ''' gives 1. It is attached to the first enabled deck strip when one exists and becomes the
    ''' selection.
    ''' </summary>
    Private Sub AddElement(sender As Object, e As EventArgs)
        If Not CommitSelectedElement() Then Return
        Dim item As New BridgeFenceElementParameters() With {.EndOffset = Math.Max(1.0, deck.EndStation - deck.StartStation)}
        Dim decks = CType(deckElementCombo.DataSource, List(Of DeckChoice))
        If decks.Count > 0 Then item.DeckElementId = decks(0).Id
        working.Elements.Add(item)
        RefreshList(working.Elements.Count - 1)
    End Sub

    ''' <summary>
    ''' The source is cloned by wrapping it alone in a temporary parameter set. The copy gets a new
    ''' 32-hex-digit id from the "N" format, a name suffix, and starts disabled, which shows as a
    ''' hollow marker in the list.
    ''' </summary>
    Private Sub CloneElement(sender As Object, e As EventArgs)
        Dim source = SelectedElement()
        If source Is Nothing OrElse Not ApplyEditorsToElement(source, False) Then Return
        Dim copy = BridgeFenceParametersStore.Clone(New BridgeFenceParameters() With {.Elements = New List(Of BridgeFenceElementParameters)() From {source}}).Elements(0)
        copy.Id = Guid.NewGuid().ToString("N")
        copy.Name &= " — копия"
        copy.Enabled = False
        working.Elements.Add(copy)
        RefreshList(working.Elements.Count - 1)
    End Sub

    ''' <summary>
    ''' Deleting also requires the current editors to commit. The same position stays selected, or
    ''' the new last one: removing index 2 of three selects 1. Removing the only element leaves the
    ''' list empty and clears the editors.
    ''' </summary>
    Private Sub DeleteElement(sender As Object, e As EventArgs)
        If selectedIndex < 0 OrElse Not CommitSelectedElement() Then Return
        working.Elements.RemoveAt(selectedIndex)
        RefreshList(Math.Min(selectedIndex, working.Elements.Count - 1))
    End Sub

    ''' <summary>
    ''' Commits the editors, then sets the kind and turns off the second rail and the railing. Curbs
    ''' and parapets get their default profiles and precast concrete. Barriers get an automatic
    ''' profile built from the current rail dimensions and galvanized steel. Any other kind keeps
    ''' its profile and gets galvanized steel. Rebinding shows the result and clears materialEdited,
    ''' so the preset material survives the next commit.
    ''' </summary>
    Private Sub ApplyPreset(kind As BridgeFenceKind)
        Dim item = SelectedElement()
        If item Is Nothing OrElse Not ApplyEditorsToElement(item, False) Then Return
        item.Kind = kind
        item.SecondaryRailEnabled = False
        item.RailingEnabled = False
        If kind = BridgeFenceKind.Curb Then
            item.Profile = BridgeFenceElementParameters.DefaultCurbProfile()
            item.MaterialPreset = BridgeFenceMaterialPreset.PrecastConcrete
        ElseIf kind = BridgeFenceKind.Parapet Then
            item.Profile = BridgeFenceElementParameters.DefaultParapetProfile()
            item.MaterialPreset = BridgeFenceMaterialPreset.PrecastConcrete
        ElseIf kind = BridgeFenceKind.Barrier Then
            item.AutomaticRailProfile = True
            item.Profile = BridgeFenceElementParameters.CreateBarrierProfile(item.RailCenterHeight, item.RailHeight,
                                                                             item.RailDepth, item.RailThickness)
            item.MaterialPreset = BridgeFenceMaterialPreset.GalvanizedSteel
        Else
            item.MaterialPreset = BridgeFenceMaterialPreset.GalvanizedSteel
        End If
        BindElement(item)
    End Sub

    ''' <summary>
    ''' Barriers only. Sets fixed post dimensions in metres: length 1.7, 0.12 along the route, 0.052
    ''' across it, and a channel section with a 0.0048 web and 0.0078 flanges. Embedment and spacing
    ''' are left as they are.
    ''' </summary>
    Private Sub ApplySeriesPostPreset(sender As Object, e As EventArgs)
        Dim item = SelectedElement()
        If item Is Nothing OrElse item.Kind <> BridgeFenceKind.Barrier OrElse Not ApplyEditorsToElement(item, False) _
            Then Return
        item.PostLength = 1.7
        item.PostDepth = 0.12
        item.PostWidth = 0.052
        item.PostSectionKind = BridgeFencePostSectionKind.Channel
        item.PostWebThickness = 0.0048
        item.PostFlangeThickness = 0.0078
        BindElement(item)
    End Sub

    ''' <summary>
    ''' Adds a copy of the last point 0.10 m higher, so (0.3, 0.8) is followed by (0.3, 0.9). This
    ''' requires the profile to hold at least one point, and it makes the profile manual.
    ''' </summary>
    Private Sub AddProfilePoint(sender As Object, e As EventArgs)
        Dim item = SelectedElement()
        If item Is Nothing OrElse Not ApplyEditorsToElement(item, False) Then Return
        Dim last = item.Profile(item.Profile.Count - 1)
        item.Profile.Add(New BridgeFenceProfilePoint(last.Y, last.Z + 0.10))
        item.AutomaticRailProfile = False
        BindElement(item)
    End Sub

    ''' <summary>
    ''' At least three points are always kept. The grid's current row is removed, or the last point
    ''' when no row is current. The index is clamped, so the new-row placeholder at index 5 of a
    ''' five-point profile removes point 4.
    ''' </summary>
    Private Sub DeleteProfilePoint(sender As Object, e As EventArgs)
        Dim item = SelectedElement()
        If item Is Nothing OrElse item.Profile.Count <= 3 OrElse Not ApplyEditorsToElement(item, False) Then Return
        Dim index = If(profileGrid.CurrentRow Is Nothing, item.Profile.Count - 1, profileGrid.CurrentRow.Index)
        item.Profile.RemoveAt(Math.Max(0, Math.Min(index, item.Profile.Count - 1)))
        item.AutomaticRailProfile = False
        BindElement(item)
    End Sub

    ''' <summary>
    ''' The property grid edits the element directly. For a barrier with an automatic profile, a
    ''' change to one of the four rail-shape properties regenerates the profile.
    ''' </summary>
    Private Sub AdvancedPropertyChanged(sender As Object, e As PropertyValueChangedEventArgs)
        Dim selected = SelectedElement()
        If selected IsNot Nothing AndAlso selected.Kind = BridgeFenceKind.Barrier AndAlso selected.AutomaticRailProfile AndAlso
           e IsNot Nothing AndAlso e.ChangedItem IsNot Nothing AndAlso e.ChangedItem.PropertyDescriptor IsNot Nothing _
           AndAlso (e.ChangedItem.PropertyDescriptor.Name = "RailCenterHeight" OrElse
                    e.ChangedItem.PropertyDescriptor.Name = "RailHeight" OrElse
                    e.ChangedItem.PropertyDescriptor.Name = "RailDepth" OrElse
                    e.ChangedItem.PropertyDescriptor.Name = "RailThickness") _
            Then RebuildAutomaticRailProfile(selected)
        If selected IsNot Nothing Then
            ' All editors are reloaded from the element under binding, so their change handlers
            ' and the preview timer do not write the old editor values back.
            BindElement(selected)
        End If
        SchedulePreview()
    End Sub

    ''' <summary>
    ''' The new gap starts at the element's midpoint and is 0.10 m long, capped at the element's
    ''' end. An element from 0 to 30 gets a gap from 15 to 15.1.
    ''' </summary>
    Private Sub AddSkip(sender As Object, e As EventArgs)
        Dim item = SelectedElement()
        If item Is Nothing OrElse Not ApplyEditorsToElement(item, False) Then Return
        Dim center = (item.StartOffset + item.EndOffset) / 2.0
        item.SkipIntervals.Add(New BridgeFenceSkipInterval() With {.Name = "Новый разрыв", .StartOffset = center,
                                                                    .EndOffset = Math.Min(item.EndOffset, center + 0.10)})
        BindElement(item)
    End Sub

    ''' <summary>
    ''' Only a current row that maps to an existing interval is removed; the grid's new-row
    ''' placeholder is ignored. The rebind runs in either case.
    ''' </summary>
    Private Sub DeleteSkip(sender As Object, e As EventArgs)
        Dim item = SelectedElement()
        If item Is Nothing OrElse skipGrid.CurrentRow Is Nothing OrElse Not ApplyEditorsToElement(item, False) Then Return
        Dim index = skipGrid.CurrentRow.Index
        If index >= 0 AndAlso index < item.SkipIntervals.Count Then item.SkipIntervals.RemoveAt(index)
        BindElement(item)
    End Sub

    Private Sub PickStart(sender As Object, e As EventArgs)
        RequestPick(BridgeDeckDialogRequest.PickStartStation)
    End Sub

    Private Sub PickEnd(sender As Object, e As EventArgs)
        RequestPick(BridgeDeckDialogRequest.PickEndStation)
    End Sub

    ''' <summary>
    ''' The element is committed with message boxes, so invalid input keeps the dialog open.
    ''' Otherwise a snapshot, the request kind and the element id are stored, and the dialog closes
    ''' with Retry so the caller can tell a pick request from OK.
    ''' </summary>
    Private Sub RequestPick(pickRequest As BridgeDeckDialogRequest)
        Dim item = SelectedElement()
        If item Is Nothing OrElse Not ApplyEditorsToElement(item, True) Then Return
        draftValue = BridgeFenceParametersStore.Clone(working)
        requestValue = pickRequest
        requestFenceIdValue = item.Id
        DialogResult = DialogResult.Retry
        Close()
    End Sub

    ''' <summary>
    ''' Lists enabled deck elements only. Each name gets a side suffix: Left gets the left suffix
    ''' and every other side value the right one.
    ''' </summary>
    Private Function DeckChoices() As List(Of DeckChoice)
        Return deck.Elements.Where(Function(item) item.Enabled).Select(Function(item) New DeckChoice(item.Id, item.Name & If(
            item.Side = BridgeDeckSide.Left, " · слева", " · справа"))).ToList()
    End Function

    ''' <summary>
    ''' Bounds-checked access. It returns Nothing for -1 and for an index past the end, for example
    ''' after a removal and before the next bind.
    ''' </summary>
    Private Function SelectedElement() As BridgeFenceElementParameters
        Return If(selectedIndex >= 0 AndAlso selectedIndex < working.Elements.Count, working.Elements(selectedIndex), Nothing)
    End Function

    ''' <summary>
    ''' Having nothing selected counts as a successful commit.
    ''' </summary>
    Private Function CommitSelectedElement() As Boolean
        Dim selected = SelectedElement()
        Return selected Is Nothing OrElse ApplyEditorsToElement(selected, False)
    End Function

    ''' <summary>
    ''' Updates only the selected caption, because RefreshList would rebuild the list and bind the
    ''' element again.
    ''' </summary>
    Private Sub RefreshCaptionsOnly()
        If selectedIndex >= 0 AndAlso selectedIndex < elementList.Items.Count Then
            Dim item = working.Elements(selectedIndex)
            elementList.Items(selectedIndex) = (If(item.Enabled, "● ", "○ ")) &
                                               If(String.IsNullOrWhiteSpace(item.Name), "Ограждение", item.Name)
        End If
    End Sub

    ''' <summary>
    ''' The current culture is tried first, then the invariant culture, so both "1,5" and "1.5" can
    ''' be accepted. NumberStyles.Float allows surrounding whitespace, a sign, a decimal point and
    ''' an exponent, but no thousands separators.
    ''' </summary>
    Private Shared Function ParseNumber(text As String, caption As String) As Double
        Dim value As Double
        If Double.TryParse(text, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.CurrentCulture,
                           value) OrElse Double.TryParse(text, System.Globalization.NumberStyles.Float,
                                                         System.Globalization.CultureInfo.InvariantCulture, value) Then Return value
        Throw New FormatException(caption & ": введите число.")
    End Function

    ''' <summary>
    ''' The increment is one unit in the last shown decimal: 3 places step by 0.001 and 0 places by
    ''' 1. The initial value is clamped into the new range.
    ''' </summary>
    Private Shared Sub ConfigureNumber(control As NumericUpDown, value As Double,
                                       minimum As Double, maximum As Double, Optional decimalPlaces As Integer = 3)
        control.DecimalPlaces = decimalPlaces
        control.Minimum = CDec(minimum)
        control.Maximum = CDec(maximum)
        control.Increment = If(decimalPlaces = 0, 1D, 1D / CDec(10 ^ decimalPlaces))
        control.Value = ClampNumber(value, control)
    End Sub

    ''' <summary>
    ''' Clamps into the control's current range. CDec throws OverflowException for NaN, infinity or
    ''' values beyond Decimal's range.
    ''' </summary>
    Private Shared Function ClampNumber(value As Double, control As NumericUpDown) As Decimal
        Return Math.Max(control.Minimum, Math.Min(control.Maximum, CDec(value)))
    End Function

    ''' <summary>
    ''' Widens the range rather than clamping: a PostLength of 25 on a control with maximum 20
    ''' raises the maximum to 25. The widened range stays in place for elements bound later.
    ''' </summary>
    Private Shared Sub SetNumberValue(control As NumericUpDown, value As Double)
        Dim decimalValue = CDec(value)
        If decimalValue < control.Minimum Then control.Minimum = decimalValue
        If decimalValue > control.Maximum Then control.Maximum = decimalValue
        control.Value = decimalValue
    End Sub

    ''' <summary>
    ''' Applies the card and text colours to every editor, list and property grid.
    ''' </summary>
    Private Sub ConfigureEditorAppearance()
        For Each combo In {kindCombo, sideCombo, deckElementCombo, anchorCombo, referenceCombo, detailCombo,
                           materialCombo, placementModeCombo, placementContextCombo, walkwayCombo, sectionRoleCombo,
                           railingStyleCombo, sectionModeCombo, postSectionCombo}
            modernStyle.ConfigureCombo(combo, False)
        Next
        For Each editBox In {nameText, startText, endText, lateralText, verticalText, productText, manufacturerText,
                             protocolText}
            editBox.BackColor = BridgeModernDialogStyle.CardColor
            editBox.ForeColor = BridgeModernDialogStyle.TextColor
            editBox.BorderStyle = BorderStyle.FixedSingle
        Next
        For Each number In {secondaryRailHeight, railingHeight, railingSpacing, railingBarSize, railingRailCount,
                            postLengthNumber, postEmbedmentNumber, postHeightNumber, postSpacingNumber,
                            postWidthNumber, postDepthNumber, postWebThicknessNumber, postFlangeThicknessNumber,
                            railCenterHeightNumber, railHeightNumber, railDepthNumber, railThicknessNumber,
                            consoleLengthNumber, consoleHeightNumber}
            number.BackColor = BridgeModernDialogStyle.CardColor
            number.ForeColor = BridgeModernDialogStyle.TextColor
            number.BorderStyle = BorderStyle.FixedSingle
        Next
        For Each box In {enabledCheck, secondaryRailCheck, railingCheck, manualProfileCheck}
            box.BackColor = BridgeModernDialogStyle.CardColor
            box.ForeColor = BridgeModernDialogStyle.TextColor
        Next
        elementList.BackColor = BridgeModernDialogStyle.CardColor
        elementList.ForeColor = BridgeModernDialogStyle.TextColor
        propertyGrid.BackColor = BridgeModernDialogStyle.CardColor
        propertyGrid.ViewBackColor = BridgeModernDialogStyle.CardColor
        propertyGrid.ViewForeColor = BridgeModernDialogStyle.TextColor
    End Sub

    ''' <summary>
    ''' UseVisualStyleBackColor must be False for a tab page to show its BackColor. Only pages
    ''' present at the time of the call are styled, so callers add their pages first.
    ''' </summary>
    Private Shared Sub ConfigureTabs(tabs As TabControl)
        tabs.BackColor = BridgeModernDialogStyle.CardColor
        For Each page As TabPage In tabs.TabPages
            page.UseVisualStyleBackColor = False
            page.BackColor = BridgeModernDialogStyle.CardColor
            page.ForeColor = BridgeModernDialogStyle.TextColor
        Next
    End Sub

    ''' <summary>
    ''' Reads the combo, not the element, and assumes horizontal rails when the combo has no value.
    ''' The rail count is editable only for horizontal rails and the bar spacing only for vertical
    ''' bars; the cross style disables both.
    ''' </summary>
    Private Sub UpdateRailingEditorState()
        Dim style As BridgeFenceRailingStyle = BridgeFenceRailingStyle.HorizontalRails
        If railingStyleCombo.SelectedValue IsNot Nothing Then style = CType(railingStyleCombo.SelectedValue,
                                                                            BridgeFenceRailingStyle)
        railingRailCount.Enabled = style = BridgeFenceRailingStyle.HorizontalRails
        railingSpacing.Enabled = style = BridgeFenceRailingStyle.VerticalBars
    End Sub

    ''' <summary>
    ''' Post and beam editors are enabled only for barriers, and web and flange thickness only for
    ''' channel-section barriers. The post height is always read-only. The profile grid is
    ''' read-only, without row adding or deleting, only for barriers with an automatic profile;
    ''' other kinds can always edit their profile.
    ''' </summary>
    Private Sub UpdateBarrierEditorState()
        Dim selected = SelectedElement()
        Dim isBarrier = selected IsNot Nothing AndAlso selected.Kind = BridgeFenceKind.Barrier
        For Each control As Control In {postLengthNumber, postEmbedmentNumber, postSpacingNumber, postSectionCombo,
                                        postWidthNumber, postDepthNumber, railCenterHeightNumber, railHeightNumber,
                                        railDepthNumber, railThicknessNumber, consoleLengthNumber, consoleHeightNumber,
                                        manualProfileCheck, secondaryRailCheck, secondaryRailHeight}
            control.Enabled = isBarrier
        Next
        Dim channelSection = isBarrier AndAlso postSectionCombo.SelectedValue IsNot Nothing AndAlso
                             CInt(postSectionCombo.SelectedValue) = CInt(BridgeFencePostSectionKind.Channel)
        postWebThicknessNumber.Enabled = channelSection
        postFlangeThicknessNumber.Enabled = channelSection
        postHeightNumber.Enabled = False
        profileGrid.ReadOnly = isBarrier AndAlso selected.AutomaticRailProfile
        profileGrid.AllowUserToAddRows = Not profileGrid.ReadOnly
        profileGrid.AllowUserToDeleteRows = Not profileGrid.ReadOnly
    End Sub

    ''' <summary>
    ''' Builds a 190-pixel caption column, a filling editor column and, with an action, a 92-pixel
    ''' button column. On the barrier tab, applyFieldColumns later overrides the row width and
    ''' caption column.
    ''' </summary>
    Private Function FieldRow(caption As String, editor As Control,
                              Optional action As Control = Nothing) As Control
        Dim layout As New TableLayoutPanel() With {.Width = 455, .Height = 34, .ColumnCount = If(action Is Nothing, 2, 3), .Margin = New Padding(0, 2, 0, 2)}
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 190.0F))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        If action IsNot Nothing Then layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 92.0F))
        layout.Controls.Add(New Label() With {.Text = caption, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = True}, 0, 0)
        editor.Dock = DockStyle.Fill
        layout.Controls.Add(editor, 1, 0)
        If action IsNot Nothing Then layout.Controls.Add(action, 2, 0)
        Return layout
    End Function

    ''' <summary>
    ''' Wraps the shared button styling and wires the click handler, so each button is fully created
    ''' in one call.
    ''' </summary>
    Private Function ActionButton(caption As String, handler As EventHandler, Optional buttonWidth As Integer = 84) As Button
        Dim button As New Button() With {.Text = caption, .Width = buttonWidth, .Height = 30, .Margin = New Padding(2)}
        modernStyle.ConfigureButton(button, False)
        AddHandler button.Click, handler
        Return button
    End Function

    ''' <summary>
    ''' Sets the splitter at a fraction of the usable size. For a 1000-pixel width with a 4-pixel
    ''' splitter, 996 at 0.48 gives 478. The result is clamped to leave at least 50 pixels on each
    ''' side. Sizes of 100 or less are skipped, and changes of 1 pixel or less are ignored so resize
    ''' events do not feed back.
    ''' </summary>
    Private Shared Sub SetResponsiveSplitter(split As SplitContainer, ratio As Double)
        Dim totalSize = If(split.Orientation = Orientation.Vertical, split.ClientSize.Width,
                           split.ClientSize.Height) - split.SplitterWidth
        If totalSize <= 100 Then Return
        Dim desired = CInt(totalSize * ratio)
        desired = Math.Max(50, Math.Min(totalSize - 50, desired))
        If Math.Abs(split.SplitterDistance - desired) > 1 Then split.SplitterDistance = desired
    End Sub

    ''' <summary>
    ''' Selects each page in turn so pages not yet shown get real sizes. It then restores the
    ''' previous page, or the first one when none was selected, and resumes layout once for the
    ''' whole control.
    ''' </summary>
    Private Sub LayoutAllPages(tabs As TabControl)
        If layoutingPages OrElse tabs.TabPages.Count = 0 Then Return
        layoutingPages = True
        Dim previousIndex = tabs.SelectedIndex
        tabs.SuspendLayout()
        Try
            For pageIndex = 0 To tabs.TabPages.Count - 1
                tabs.SelectedIndex = pageIndex
                tabs.TabPages(pageIndex).PerformLayout()
            Next
            tabs.SelectedIndex = Math.Max(0, previousIndex)
        Finally
            tabs.ResumeLayout(True)
            layoutingPages = False
        End Try
    End Sub

    ''' <summary>
    ''' Pairs enum values with captions by position, in the order Enum.GetValues returns them, which
    ''' is by underlying value. The caption array must therefore list one caption per value in that
    ''' order.
    ''' </summary>
    Private Shared Function EnumItems(Of T)(captions As String()) As List(Of EnumChoice(Of T))
        Return [Enum].GetValues(GetType(T)).Cast(Of T)().Select(
            Function(value, index) New EnumChoice(Of T)(value, captions(index))).ToList()
    End Function

    ''' <summary>
    ''' Because ValueMember is Value, SelectedValue returns the enum value itself, which is why the
    ''' code casts it with CType.
    ''' </summary>
    Private Shared Sub ConfigureEnumCombo(Of T)(combo As ComboBox, values As List(Of EnumChoice(Of T)))
        combo.DisplayMember = "Caption"
        combo.ValueMember = "Value"
        combo.DataSource = values
    End Sub

    ''' <summary>
    ''' List item for enum combos; ToString returns the caption so the display text is correct even
    ''' without DisplayMember.
    ''' </summary>
    Private NotInheritable Class EnumChoice(Of T)
        Public Sub New(value As T, caption As String)
            Me.Value = value
            Me.Caption = caption
        End Sub

        Public ReadOnly Property Value As T
        Public ReadOnly Property Caption As String

        Public Overrides Function ToString() As String
            Return Caption
        End Function
    End Class

    ''' <summary>
    ''' Deck strip item: Id is the combo value written to DeckElementId, and Name, with its side
    ''' suffix, is the displayed text.
    ''' </summary>
    Private NotInheritable Class DeckChoice
        Public Sub New(id As String, name As String)
            Me.Id = id
            Me.Name = name
        End Sub

        Public ReadOnly Property Id As String
        Public ReadOnly Property Name As String
    End Class
End Class
