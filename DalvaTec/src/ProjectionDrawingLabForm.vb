' Builds the drawing-lab window. A tab strip on the left covers source, layout, views, plan
' layers, annotations and style, and a preview card on the right has the annotation tool palette
' above the canvas and a quality bar below it. The constructor checks its arguments, wires preview
' and views-editor events, then builds every control through BuildInterface and the page builders.
' Loading the drawing source waits until the form is first shown. The form's handlers share field
' state: the session, the build result, baseline settings and draft plan-layer choices.
Option Strict On
Imports DalvaTec.DrawingCore

Partial Friend NotInheritable Class ProjectionDrawingLabForm
    Inherits Form

    ''' <summary>
    ''' Produces the drawing source used once the form is shown. The constructor rejects Nothing, so
    ''' later code can call it without a null check.
    ''' </summary>
    Private ReadOnly sourceFactory As Func(Of IProjectionDrawingSource)
    ''' <summary>
    ''' Read only while the interface is built: it picks the initial sheet-kind and selection-mode
    ''' entries and the first annotation-availability state. CurrentKind reads the live combo
    ''' instead.
    ''' </summary>
    Private ReadOnly initialKind As ProjectionDrawingKind
    Private ReadOnly modernStyle As New BridgeModernDialogStyle()
    ''' <summary>
    ''' The preview control is constructed around this same instance, so the form and the preview
    ''' render with one shared renderer.
    ''' </summary>
    Private ReadOnly renderer As New ProjectionSheetRenderer()

    Private ReadOnly bridgeCombo As New ComboBox()
    Private ReadOnly kindCombo As New ComboBox()
    Private ReadOnly modeCombo As New ComboBox()
    Private ReadOnly elementTree As New TreeView()
    Private ReadOnly formatInput As New ComboBox()
    Private ReadOnly orientationInput As New ComboBox()
    Private ReadOnly moduleColumnsInput As New NumericUpDown()
    Private ReadOnly moduleRowsInput As New NumericUpDown()
    Private ReadOnly formatSizeLabel As New Label()
    Private ReadOnly scaleInput As New NumericUpDown()
    Private ReadOnly originXInput As New NumericUpDown()
    Private ReadOnly originYInput As New NumericUpDown()
    Private ReadOnly hiddenLines As New CheckBox()
    Private ReadOnly planGeometryHelp As New Label()
    Private ReadOnly showBridgeAxis As New CheckBox()
    Private ReadOnly showSupportAxes As New CheckBox()
    Private ReadOnly showSpanChain As New CheckBox()
    Private ReadOnly showAxisLength As New CheckBox()
    Private ReadOnly showSupportAxisElevations As New CheckBox()
    Private ReadOnly annotationAvailability As New Label()
    Private ReadOnly styleName As New Label()
    Private ReadOnly statusLabel As New Label()
    Private ReadOnly qualitySummary As New Label()
    Private ReadOnly qualityDetailsButton As New Button()
    ''' <summary>
    ''' Assigned in the constructor rather than inline because it needs the renderer, which must
    ''' already exist.
    ''' </summary>
    Private ReadOnly preview As ProjectionDrawingPreviewControl
    Private ReadOnly viewsEditor As New ProjectionViewsEditorControl()
    Private ReadOnly viewsHint As New Label()
    Private ReadOnly publishButtons As New List(Of Button)()
    Private ReadOnly saveDocumentButton As New Button()
    ''' <summary>
    ''' Not ReadOnly because BuildViewsPage assigns it, and a ReadOnly field can only be set in the
    ''' constructor or its initializer.
    ''' </summary>
    Private planAndSectionsButton As Button
    Private ReadOnly tabs As New TabControl()
    Private ReadOnly canvasHost As New Panel()
    Private ReadOnly annotationPropertiesHost As New Panel()
    ''' <summary>
    ''' Built in the constructor with callbacks into this form, then docked into the top row of the
    ''' preview layout by BuildInterface.
    ''' </summary>
    Friend ReadOnly AnnotationToolPalette As ProjectionAnnotationToolPalette
    ''' <summary>
    ''' Kept as a field because BuildViewsPage fills and returns this same page, and BuildInterface
    ''' selects it as the tab shown at startup.
    ''' </summary>
    Private ReadOnly viewsTab As New TabPage("Виды")
    Private ReadOnly planLayersTab As New TabPage("Слои плана")
    Private ReadOnly annotationTab As New TabPage("Аннотации")
    Private ReadOnly planLayersList As New ListView()
    Private ReadOnly unavailablePlanLayersLabel As New Label()
    Private ReadOnly showAllPlanLayersButton As New Button()
    Private ReadOnly hideAllPlanLayersButton As New Button()
    Private ReadOnly showSelectedPlanLayerButton As New Button()
    Private ReadOnly applyPlanLayersButton As New Button()
    Private ReadOnly planLayerAppearanceGroup As New GroupBox()
    Private ReadOnly planLayerUseDefaultColor As New CheckBox()
    Private ReadOnly planLayerColorButton As New Button()
    Private ReadOnly planLayerLineWidthInput As New ComboBox()
    Private ReadOnly planLayerLinePatternInput As New ComboBox()
    Private ReadOnly resetSelectedPlanLayerStyleButton As New Button()

    Private source As IProjectionDrawingSource
    ''' <summary>
    ''' Starts as an empty list rather than Nothing, so code that reads it before a source loads
    ''' sees zero choices.
    ''' </summary>
    Private choices As IReadOnlyList(Of ProjectionElementChoice) = Array.Empty(Of ProjectionElementChoice)()
    Private session As ProjectionDrawingSession
    Private result As ProjectionSheetBuildResult
    Private lastBuildFailureReport As BuildFailureReport
    Private styleValue As CubeDrawingStyle = CubeDrawingStyle.CreateDefault()
    Private titleValue As New CubeDrawingTitleFields("IB.DC.0001", "", "Материал не задан", "MIROBEX")
    Private sourceRevision As Long
    Private synchronizing As Boolean
    Private pendingSelection As Boolean = True
    Private pendingSettings As Boolean
    Private sourceUpdating As Boolean
    ''' <summary>
    ''' The three baseline fields start equal to the working defaults: an empty annotation document
    ''' and the same legacy A3 landscape format that pageFormatValue holds.
    ''' </summary>
    Private baselineSettings As ProjectionDrawingSettings
    Private baselineAnnotations As ProjectionAnnotationDocument = ProjectionAnnotationDocument.Empty
    Private baselinePageFormat As SheetPageFormat = SheetPageFormat.LegacyA3Landscape
    Private currentDocumentPath As String
    Private singlePageDocument As WorkingDrawingBookDefinition
    Private viewsWereAutoPreset As Boolean
    Private viewsWereLoadedExplicitly As Boolean
    ''' <summary>
    ''' BuildInterface reads its Kind and Orientation to preselect the format and orientation
    ''' combos.
    ''' </summary>
    Private pageFormatValue As SheetPageFormat = SheetPageFormat.LegacyA3Landscape
    Private annotationWorkspace As ProjectionAnnotationWorkspace
    Private annotationProperties As ProjectionAnnotationPropertiesControl
    Private annotationCanvas As ProjectionAnnotationEditorCanvas
    Private refreshingAnnotationBasis As Boolean
    ''' <summary>
    ''' Both draft collections compare keys ordinally and keep them sorted, so plan category keys
    ''' are case-sensitive and always iterate in a stable order.
    ''' </summary>
    Private ReadOnly draftHiddenPlanCategoryKeys As New SortedSet(Of String)(StringComparer.Ordinal)
    Private ReadOnly draftPlanCategoryStyles As New SortedDictionary(Of String, ProjectionPlanCategoryStyle)(StringComparer.Ordinal)
    ''' <summary>
    ''' Empty until plan categories are known, never Nothing.
    ''' </summary>
    Private availablePlanCategoryKeys As IReadOnlyList(Of String) = Array.Empty(Of String)()

    ''' <summary>
    ''' Order matters. The preview and palette are created before their events are wired and before
    ''' BuildInterface docks them into the layout. The quality bar and palette state are set once
    ''' the controls exist, and the source is loaded only after Shown.
    ''' </summary>
    Friend Sub New(factory As Func(Of IProjectionDrawingSource), kind As ProjectionDrawingKind)
        If factory Is Nothing Then Throw New ArgumentNullException(NameOf(factory))
        ' Enum.IsDefined also rejects integers cast to the enum that match no member, e.g.
        ' CType(99, ProjectionDrawingKind) throws here instead of reaching BuildInterface.
        If Not [Enum].IsDefined(GetType(ProjectionDrawingKind), kind) Then
            Throw New ArgumentOutOfRangeException(NameOf(kind))
        End If
        sourceFactory = factory
        initialKind = kind
        preview = New ProjectionDrawingPreviewControl(renderer)
        AnnotationToolPalette = New ProjectionAnnotationToolPalette(
            AddressOf BeginAnnotationPaletteCommand,
            AddressOf AnnotationSnapModesChanged)
        ' Dragging a view on the preview sheet is reported back to the form in two steps, start
        ' and commit.
        AddHandler preview.ViewDragStarting, AddressOf PreviewViewDragStarting
        AddHandler preview.ViewDragCommitted, AddressOf PreviewViewDragCommitted
        AddHandler viewsEditor.ViewCollectionChangeRequested, AddressOf ViewsCollectionChangeRequested
        ' The views editor asks this form to create candidates for extra sections instead of
        ' creating them itself.
        viewsEditor.ExtraSectionCandidateFactory = AddressOf CreateLabExtraSectionCandidate
        Text = "Лаборатория чертежей"
        modernStyle.ConfigureForm(Me, New Size(1420, 900), New Size(1080, 720))
        StartPosition = FormStartPosition.CenterParent
        ' Must follow the creation of preview and AnnotationToolPalette, since the layout adds
        ' both as child controls.
        BuildInterface()
        ' Passing an empty array puts the quality bar into its no-notes state before any sheet is
        ' built.
        UpdateQualityNotes(Array.Empty(Of String)())
        UpdateAnnotationPaletteState()
        ' InitializeSource runs when the window first appears, after the whole layout exists, so
        ' source loading never runs against half-built controls.
        AddHandler Shown, AddressOf InitializeSource
        AddHandler FormClosing, AddressOf ConfirmFormClosing
    End Sub

    ''' <summary>
    ''' Reflects the user's current pick in the kind combo, not the kind passed to the constructor.
    ''' </summary>
    Friend ReadOnly Property CurrentKind As ProjectionDrawingKind
        Get
            Return SelectedKind()
        End Get
    End Property

    ''' <summary>
    ''' Fills the combos and numeric inputs, wires their handlers, builds the tab pages, and nests
    ''' everything in a three-row host: header, then the workbench of tabs and preview, then a
    ''' footer with status and Close.
    ''' </summary>
    Private Sub BuildInterface()
        modernStyle.ConfigureCombo(bridgeCombo, False)
        modernStyle.ConfigureCombo(kindCombo, False)
        modernStyle.ConfigureCombo(modeCombo, False)
        modernStyle.ConfigureCombo(formatInput, False)
        modernStyle.ConfigureCombo(orientationInput, False)
        ' Bridge entries are displayed through their Caption property.
        bridgeCombo.DisplayMember = "Caption"
        kindCombo.Items.Add(New ChoiceItem("План по контурам и осям", ProjectionDrawingKind.BridgePlan))
        kindCombo.Items.Add(New ChoiceItem("Проекции модели — спереди, сверху, слева", ProjectionDrawingKind.ElementOrthographic))
        modeCombo.Items.Add(New ChoiceItem("Все модели моста", ProjectionSelectionMode.All))
        modeCombo.Items.Add(New ChoiceItem("Выбранные модели", ProjectionSelectionMode.Selected))
        ' Indices follow the Items.Add order above. BridgePlan opens on the plan entry with all
        ' bridge models; any other kind opens on the orthographic entry with selected models.
        kindCombo.SelectedIndex = If(initialKind = ProjectionDrawingKind.BridgePlan, 0, 1)
        modeCombo.SelectedIndex = If(initialKind = ProjectionDrawingKind.BridgePlan, 0, 1)
        ' A4Modules is wrapped in a ChoiceItem with its own caption, while every other format is
        ' added as the bare enum value and shown by its enum text.
        For Each format As SheetFormatKind In [Enum].GetValues(GetType(SheetFormatKind))
            If format = SheetFormatKind.A4Modules Then
                formatInput.Items.Add(New ChoiceItem("Дополнительный формат A4", format))
            Else
                formatInput.Items.Add(format)
            End If
        Next
        For Each orientation As SheetOrientation In [Enum].GetValues(GetType(SheetOrientation))
            ' Only Portrait gets the first caption, and every other orientation value gets the
            ' second.
            orientationInput.Items.Add(New ChoiceItem(If(orientation = SheetOrientation.Portrait, "Книжная", "Альбомная"), orientation))
        Next
        ' These selections, like the SelectedIndex settings above, happen before the
        ' SelectedIndexChanged handlers are attached, so startup does not trigger bridge, kind,
        ' mode or format changes.
        SelectChoiceValue(formatInput, pageFormatValue.Kind)
        SelectChoiceValue(orientationInput, pageFormatValue.Orientation)
        AddHandler bridgeCombo.SelectedIndexChanged, AddressOf BridgeChanged
        AddHandler kindCombo.SelectedIndexChanged, AddressOf KindChanged
        AddHandler modeCombo.SelectedIndexChanged, AddressOf ModeChanged
        AddHandler formatInput.SelectedIndexChanged, AddressOf FormatControlChanged
        AddHandler orientationInput.SelectedIndexChanged, AddressOf FormatControlChanged
        elementTree.Dock = DockStyle.Fill
        elementTree.CheckBoxes = True
        elementTree.HideSelection = False
        elementTree.BorderStyle = BorderStyle.FixedSingle
        elementTree.BackColor = BridgeModernDialogStyle.CardColor
        elementTree.ForeColor = BridgeModernDialogStyle.TextColor
        AddHandler elementTree.AfterCheck, AddressOf ElementChecked
        ' Ranges: scale 1 to 100000, origin coordinates -100000 to 100000, module columns and rows
        ' 1 to 20.
        ConfigureNumber(scaleInput, 1D, 100000D, 3)
        ConfigureNumber(originXInput, -100000D, 100000D, 3)
        ConfigureNumber(originYInput, -100000D, 100000D, 3)
        ConfigureNumber(moduleColumnsInput, 1D, 20D, 0)
        ConfigureNumber(moduleRowsInput, 1D, 20D, 0)
        ' Defaults of 1×1 modules, scale 100 and origin (80, 110) are set before the ValueChanged
        ' handlers are attached, so they raise no settings or format change.
        moduleColumnsInput.Value = 1D
        moduleRowsInput.Value = 1D
        scaleInput.Value = 100D
        originXInput.Value = 80D
        originYInput.Value = 110D
        hiddenLines.Text = "Невидимые линии моделей"
        hiddenLines.AutoSize = True
        planGeometryHelp.AutoSize = True
        planGeometryHelp.MaximumSize = New Size(420, 0)
        planGeometryHelp.ForeColor = BridgeModernDialogStyle.MutedTextColor
        planGeometryHelp.Text = "Контуры и оси плана берутся из видимых объектов исходной модели. Невидимые линии относятся к проекциям моделей и резервному построению плана."
        ' Scale, origin and hidden lines go to SettingsControlChanged. The module counts share
        ' FormatControlChanged with the format and orientation combos, because they describe the
        ' page format.
        AddHandler scaleInput.ValueChanged, AddressOf SettingsControlChanged
        AddHandler originXInput.ValueChanged, AddressOf SettingsControlChanged
        AddHandler originYInput.ValueChanged, AddressOf SettingsControlChanged
        AddHandler hiddenLines.CheckedChanged, AddressOf SettingsControlChanged
        AddHandler moduleColumnsInput.ValueChanged, AddressOf FormatControlChanged
        AddHandler moduleRowsInput.ValueChanged, AddressOf FormatControlChanged
        ConfigureAnnotationOption(showBridgeAxis, "Ось моста")
        ConfigureAnnotationOption(showSupportAxes, "Оси опор")
        ConfigureAnnotationOption(showSpanChain, "Цепочка пролётов")
        ConfigureAnnotationOption(showAxisLength, "Длина по оси")
        ConfigureAnnotationOption(showSupportAxisElevations, "Отметки осей опор")
        ' Nothing is passed because no source or build result exists yet; availability follows
        ' only the initial kind.
        UpdateAnnotationAvailability(initialKind, Nothing)
        tabs.Dock = DockStyle.Fill
        tabs.Multiline = True
        tabs.Padding = New Point(10, 3)
        ' The order of these calls fixes the tab order. The handler for tab changes is attached
        ' only after the Views tab is selected, so the startup selection does not reach
        ' SelectedEditorTabChanged.
        tabs.TabPages.Add(BuildSourcePage())
        tabs.TabPages.Add(BuildLayoutPage())
        tabs.TabPages.Add(BuildViewsPage())
        tabs.TabPages.Add(BuildPlanLayersPage())
        tabs.TabPages.Add(BuildAnnotationPage())
        tabs.TabPages.Add(BuildStylePage())
        tabs.SelectedTab = viewsTab
        AddHandler tabs.SelectedIndexChanged, AddressOf SelectedEditorTabChanged
        Dim workbench As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Padding = New Padding(10, 4, 10, 4),
            .BackColor = BridgeModernDialogStyle.CanvasColor
        }
        ' The left card with the tabs keeps a fixed 484-pixel width, and the preview card takes
        ' the rest of the window.
        workbench.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 484.0F))
        workbench.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        workbench.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        Dim leftCard = modernStyle.CreateCard(6)
        leftCard.Margin = New Padding(0, 0, 10, 0)
        leftCard.Controls.Add(tabs)
        workbench.Controls.Add(leftCard, 0, 0)
        Dim previewCard = modernStyle.CreateCard(6)
        Dim previewLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3
        }
        previewLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        ' Preview rows: 34 px for the annotation palette, the canvas in the middle taking the
        ' remaining height, and 42 px for the quality bar.
        previewLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        previewLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        previewLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 42.0F))
        canvasHost.Dock = DockStyle.Fill
        canvasHost.Controls.Add(preview)
        previewLayout.Controls.Add(AnnotationToolPalette, 0, 0)
        previewLayout.Controls.Add(canvasHost, 0, 1)
        Dim qualityBar As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Padding = New Padding(6, 5, 4, 0)
        }
        qualityBar.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        qualityBar.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110.0F))
        qualitySummary.Dock = DockStyle.Fill
        qualitySummary.AutoEllipsis = True
        qualitySummary.ForeColor = BridgeModernDialogStyle.MutedTextColor
        qualitySummary.TextAlign = ContentAlignment.MiddleLeft
        qualityDetailsButton.Text = "Подробнее…"
        qualityDetailsButton.Dock = DockStyle.Fill
        modernStyle.ConfigureButton(qualityDetailsButton, False)
        ' Starts disabled, before any quality notes exist.
        qualityDetailsButton.Enabled = False
        AddHandler qualityDetailsButton.Click, AddressOf ShowQualityDetails
        qualityBar.Controls.Add(qualitySummary, 0, 0)
        qualityBar.Controls.Add(qualityDetailsButton, 1, 0)
        previewLayout.Controls.Add(qualityBar, 0, 2)
        previewCard.Controls.Add(previewLayout)
        workbench.Controls.Add(previewCard, 1, 0)
        Dim footer As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Padding = New Padding(14, 9, 14, 7),
            .BackColor = BridgeModernDialogStyle.CardColor
        }
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 120.0F))
        statusLabel.Dock = DockStyle.Fill
        statusLabel.TextAlign = ContentAlignment.MiddleLeft
        statusLabel.AutoEllipsis = True
        statusLabel.ForeColor = BridgeModernDialogStyle.MutedTextColor
        footer.Controls.Add(statusLabel, 0, 0)
        ' Close raises FormClosing, so this button also goes through ConfirmFormClosing.
        Dim closeButton = ActionButton("Закрыть", AddressOf Close, False, 120)
        closeButton.Dock = DockStyle.Fill
        footer.Controls.Add(closeButton, 1, 0)
        Dim host As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .BackColor = BridgeModernDialogStyle.CanvasColor,
            .ColumnCount = 1,
            .RowCount = 3,
            .Margin = Padding.Empty,
            .Padding = Padding.Empty
        }
        host.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        ' The header is 68 px and the footer 54 px; the workbench gets all remaining height.
        host.RowStyles.Add(New RowStyle(SizeType.Absolute, 68.0F))
        host.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        host.RowStyles.Add(New RowStyle(SizeType.Absolute, 54.0F))
        host.Controls.Add(modernStyle.CreateHeader("Лаборатория чертежей", "Связанный проекционный лист: план моста или ортогональные виды выбранной детали"), 0, 0)
        host.Controls.Add(workbench, 0, 1)
        host.Controls.Add(footer, 0, 2)
        Controls.Add(host)
    End Sub

    ''' <summary>
    ''' Eight rows: three label-and-combo pairs with 34 px combo rows, the element tree filling the
    ''' free height, and a 46 px row of actions.
    ''' </summary>
    Private Function BuildSourcePage() As TabPage
        Dim page As New TabPage("Состав") With {.BackColor = BridgeModernDialogStyle.CardColor, .Padding = New Padding(8)}
        bridgeCombo.Dock = DockStyle.Fill
        kindCombo.Dock = DockStyle.Fill
        modeCombo.Dock = DockStyle.Fill
        Dim root As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 8}
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 46.0F))
        root.Controls.Add(FieldLabel("Мост"), 0, 0)
        root.Controls.Add(bridgeCombo, 0, 1)
        root.Controls.Add(FieldLabel("Лист"), 0, 2)
        root.Controls.Add(kindCombo, 0, 3)
        root.Controls.Add(FieldLabel("Состав"), 0, 4)
        root.Controls.Add(modeCombo, 0, 5)
        root.Controls.Add(elementTree, 0, 6)
        Dim actions As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .WrapContents = False, .Padding = New Padding(0, 7, 0, 0)}
        ' The main button for applying the selection, and a second one for refreshing the source.
        actions.Controls.Add(ActionButton("Применить выбор", AddressOf ApplySelection, True, 160))
        actions.Controls.Add(ActionButton("Обновить", AddressOf RefreshSource, False, 110))
        root.Controls.Add(actions, 0, 7)
        page.Controls.Add(root)
        Return page
    End Function

    ''' <summary>
    ''' Every control except the editor is docked Top. WinForms lays out the last-added Top control
    ''' highest, so from the top down the order is the apply-views buttons, the plan-and-sections
    ''' button, the drag hint, viewsHint, and then the editor filling what is left.
    ''' </summary>
    Private Function BuildViewsPage() As TabPage
        viewsTab.BackColor = BridgeModernDialogStyle.CardColor
        viewsTab.Padding = New Padding(8)
        viewsTab.AutoScroll = True
        viewsHint.Dock = DockStyle.Top
        viewsHint.Height = 34
        viewsHint.Text = "Сначала примените выбор."
        viewsHint.ForeColor = BridgeModernDialogStyle.MutedTextColor
        viewsHint.TextAlign = ContentAlignment.MiddleLeft
        Dim pagePlanActions As New FlowLayoutPanel() With {.Dock = DockStyle.Top, .Height = 44, .WrapContents = False, .Padding = New Padding(0, 4, 0, 5)}
        planAndSectionsButton = ActionButton("План и два сечения", AddressOf ApplyPlanAndSections, False, 190)
        pagePlanActions.Controls.Add(planAndSectionsButton)
        Dim actions As New FlowLayoutPanel() With {.Dock = DockStyle.Top, .Height = 44, .WrapContents = False, .Padding = New Padding(0, 4, 0, 5)}
        actions.Controls.Add(ActionButton("Применить виды", AddressOf ApplyLayout, True, 160))
        actions.Controls.Add(ActionButton("Обычные виды", AddressOf ApplyOrdinaryViews, False, 145))
        Dim hint As New Label() With {.Dock = DockStyle.Top, .Height = 36, .ForeColor = BridgeModernDialogStyle.MutedTextColor, .TextAlign = ContentAlignment.MiddleLeft, .Text = "Перетащите вид на листе; щелчок слева по пустому месту снимает выбор, средняя кнопка перемещает лист."}
        viewsEditor.Dock = DockStyle.Fill
        ' Starts disabled, matching the hint's initial text; it stays unusable until something
        ' enables it after a selection.
        viewsEditor.Enabled = False
        AddHandler viewsEditor.DraftChanged, AddressOf ViewsDraftChanged
        ' Changing the view in the editor's selector also updates the annotation palette's target
        ' view.
        AddHandler viewsEditor.ViewSelectorControl.SelectedIndexChanged, AddressOf AnnotationPaletteViewChanged
        AddHandler viewsEditor.LinkToggleRequested, AddressOf ViewsLinkToggleRequested
        ' Requests for link toggles and implicit link breaks both go to the form instead of being
        ' resolved inside the editor.
        AddHandler viewsEditor.ImplicitLinkBreakRequested, AddressOf ViewsImplicitLinkBreakRequested
        viewsTab.Controls.Add(viewsEditor)
        viewsTab.Controls.Add(viewsHint)
        viewsTab.Controls.Add(hint)
        viewsTab.Controls.Add(pagePlanActions)
        viewsTab.Controls.Add(actions)
        Return viewsTab
    End Function

End Class
