Imports System.Globalization
Imports System.IO
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg.Entities

''' <summary>The element models of one sub-support, as the form reads them from its grids.</summary>
Friend NotInheritable Class SupportPillarModels
    ''' <summary>
    ''' Pillar holds the support-wide options and sub-supports, and ReadModels rebuilds it on every
    ''' read. Cap is the rigel or the nozzle. Racks, Grillage and Preparation stay Nothing while
    ''' their box is unticked. The CabinetWall and wing fields are set only by
    ''' FormCreateLastPillars.
    ''' </summary>
    Friend Pillar As Pillar
    Friend Cap As PillarElement
    Friend Bearings As SubFermenters()
    Friend Racks As RackPillar()
    Friend Grillage As GrillagePillar
    Friend Preparation As PreparationPillar
    Friend Piles As PilePillar()
    Friend CabinetWall As CabinetWallPillar
    Friend LeftHand As HandPillar
    Friend RightHand As HandPillar
    Friend LeftPostcard As PostcardPillar
    Friend RightPostcard As PostcardPillar
End Class

''' <summary>
''' What the pier and abutment forms share: the bridge and support choice, the scheme library, the
''' bearing, rack, grillage, preparation and pile tabs, the live front, side and pile previews and
''' the placement through ProjectBridge with the relayout plan.
''' </summary>
Friend MustInherit Class SupportPillarFormBase
    Inherits Form

    ''' <summary>
    ''' The style shapes the window, the combos, the buttons and the grids. Dispose releases it only
    ''' after the controls, as the comment there explains.
    ''' </summary>
    Protected ReadOnly modernStyle As New BridgeModernDialogStyle()
    Protected ReadOnly CB_Structure As New ComboBox() With {.Name = "CB_Structure", .DropDownStyle = ComboBoxStyle.DropDownList, .Width = 220}
    Protected ReadOnly CB_NumberPillar As New ComboBox() With {.Name = "CB_NumberPillar", .DropDownStyle = ComboBoxStyle.DropDownList, .Width = 70}
    ''' <summary>
    ''' The only combo without the drop-down-list style, so the user can type a new name for
    ''' SaveScheme. InitializeForm configures it as editable.
    ''' </summary>
    Protected ReadOnly CB_Scheme As New ComboBox() With {.Name = "CB_Scheme", .Width = 200}
    Protected ReadOnly ChB_SurfaceFromStructure As New CheckBox() With {.Name = "ChB_SurfaceFromStructure", .Text = "Поверхность из параметров сооружения", .Checked = True, .AutoSize = True}
    Protected ReadOnly CB_EarthSurface As New ComboBox() With {.Name = "CB_EarthSurface", .DropDownStyle = ComboBoxStyle.DropDownList, .Width = 160}
    ''' <summary>
    ''' Its two radio buttons choose between one support across the whole width and two independent
    ''' parts. Only RB_DualSupport's CheckedChanged is handled, which is enough because the two
    ''' buttons always change together.
    ''' </summary>
    Protected ReadOnly SupportLayoutModeBox As New GroupBox() With {.Name = "SupportLayoutModeBox", .Text = "Опора", .Width = 330, .Height = 48}
    Protected ReadOnly RB_SingleSupport As New RadioButton() With {.Name = "RB_SingleSupport", .Text = "Одна на всю ширину", .Checked = True, .AutoSize = True, .Location = New Point(8, 20)}
    Protected ReadOnly RB_DualSupport As New RadioButton() With {.Name = "RB_DualSupport", .Text = "Две независимые", .AutoSize = True, .Location = New Point(180, 20)}
    ''' <summary>
    ''' Lists the sub-support numbers of working.Definitions. Picking one swaps the grids to that
    ''' part's draft.
    ''' </summary>
    Protected ReadOnly SupportSectionSelector As New ComboBox() With {.Name = "SupportSectionSelector", .DropDownStyle = ComboBoxStyle.DropDownList, .Width = 70}
    Protected ReadOnly ElementTabs As New TabControl() With {.Name = "TC_Elements", .Dock = DockStyle.Fill}
    Protected ReadOnly PreviewTabs As New TabControl() With {.Name = "TC_Preview", .Dock = DockStyle.Fill}
    Protected ReadOnly FrontPanel As New SupportScenePanel("PB_Front")
    Protected ReadOnly SidePanel As New SupportScenePanel("PB_Side")
    Protected ReadOnly PilePanel As New SupportScenePanel("PB_Piles")
    Protected ReadOnly StatusLabel As New Label() With {.Name = "L_Status", .Dock = DockStyle.Fill, .AutoEllipsis = True}
    Protected ReadOnly ChB_PresenceRacks As New CheckBox() With {.Name = "ChB_PresenceRacks", .Text = "Стойки", .Checked = True, .AutoSize = True}
    ''' <summary>
    ''' Ranges from 1 to 100 and starts at 2. Its ValueChanged resizes the rack grid to that many
    ''' value columns.
    ''' </summary>
    Protected ReadOnly NUpD_CountRack As New NumericUpDown() With {.Name = "NUpD_CountRack", .Minimum = 1, .Maximum = 100, .Value = 2, .Width = 60}
    Protected ReadOnly ChB_fixedHeightRack As New CheckBox() With {.Name = "ChB_fixedHeightRack", .Text = "Фиксированная высота", .AutoSize = True}
    Protected ReadOnly ChB_PresenceGrillage As New CheckBox() With {.Name = "ChB_PresenceGrillage", .Text = "Ростверк", .Checked = True, .AutoSize = True}
    Protected ReadOnly ChB_PresencePreparation As New CheckBox() With {.Name = "ChB_PresencePreparation", .Text = "Подготовка", .Checked = True, .AutoSize = True}
    Protected ReadOnly ChB_PileInRack As New CheckBox() With {.Name = "ChB_PileInRack", .Text = "Сваи в стойки", .AutoSize = True}
    Protected ReadOnly ChB_SharedBearing As New CheckBox() With {.Name = "ChB_SharedBearing", .Text = "Единый подферменник", .AutoSize = True}
    Protected ReadOnly CB_ModelPile As New ComboBox() With {.Name = "CB_ModelPile", .DropDownStyle = ComboBoxStyle.DropDownList, .Width = 220}
    ''' <summary>
    ''' Created in the constructor rather than as a field initializer, because its title is the
    ''' constructor's capTitle.
    ''' </summary>
    Protected ReadOnly PileLayoutEditor As PileLayoutEditorControl
    ''' <summary>
    ''' The shared grids are created in AddSharedTabs. Each value column is numbered from 1, and
    ''' column 0 is never read as a value.
    ''' </summary>
    Protected DGV_SubFermenter As DataGridView
    Protected DGV_Rack As DataGridView
    Protected DGV_Grillage As DataGridView
    Protected DGV_Preparation As DataGridView
    Protected DGV_Piles As DataGridView

    ''' <summary>
    ''' Set by LoadContext. It stays Nothing when the project has no bridges model, and then
    ''' RunPreview and AcceptSupport do nothing.
    ''' </summary>
    Protected entry As BridgeModelEntry
    Protected bridgeAxis As StructureElement
    Protected bridge As Bridges
    ''' <summary>
    ''' The bridge's elements grouped by type. It is read again after every drawing step in
    ''' AcceptSupport and after a rollback, so lookups do not use records that have been removed.
    ''' </summary>
    Protected objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement))
    ''' <summary>
    ''' The selected support's axis record, or Nothing when the drawing has none. RequirePillarAxis
    ''' turns Nothing into an error for drawing and placement.
    ''' </summary>
    Protected pillarAxis As StructureElement
    Protected numberPillar As Integer
    ''' <summary>
    ''' Holds the part definitions, one grid draft per part, the cached custom racks by column, the
    ''' last preview of each part and the selected part number. It is rebuilt from scratch whenever
    ''' a support is selected.
    ''' </summary>
    Private working As SupportLayoutWorkingState
    ''' <summary>
    ''' The last preview section, handed to the next SupportSectionPreviewState.Create. It is reset
    ''' to Nothing on a support or part change, so a section is never built on another part's one.
    ''' </summary>
    Private previousSection As SupportSectionPreviewState
    ''' <summary>
    ''' The models of the last RunPreview. They are stored before the plan is checked, so the shared
    ''' bearing and rack layout dialogs can use them even when the plan reports a failure.
    ''' </summary>
    Private calculated As SupportPillarModels
    ''' <summary>
    ''' A one-shot debounce of 700 ms. Each edit restarts it, and the Tick handler stops it before
    ''' previewing.
    ''' </summary>
    Private ReadOnly previewTimer As New Timer() With {.Interval = 700}
    ''' <summary>
    ''' True while the code fills the grids. SchedulePreview, RunPreview and ChangeLayoutMode ignore
    ''' events while it is set, so filling triggers neither previews nor a layout change.
    ''' </summary>
    Private loading As Boolean

    ''' <summary>The rows the rigel and the nozzle grids share.</summary>
    Protected Shared ReadOnly CapRows As SupportParameterRow() = {
        New SupportParameterRow("axisOffset", "Смещение от оси опоры, м", 0.0, "AxisOffset"),
        New SupportParameterRow("outletLeftBeam", "Вылет за крайнюю балку слева, м", 0.6, "OutletLeftBeam"),
        New SupportParameterRow("outletRightBeam", "Вылет за крайнюю балку справа, м", 0.6, "OutletRightBeam"),
        New SupportParameterRow("heightDrain", "Подъём гребня, м", 0.0, "HeightDrain"),
        New SupportParameterRow("offsetLeftRack", "Зазор до крайней стойки слева, м", 0.5, "OffsetLeftRack"),
        New SupportParameterRow("offsetRightRack", "Зазор до крайней стойки справа, м", 0.5, "OffsetRightRack"),
        New SupportParameterRow("heightLeftConsole", "Высота левой консоли, м", 0.0, "HeightLeftConsole"),
        New SupportParameterRow("lenghtLeftConsole", "Длина левой консоли, м", 0.0, "LenghtLeftConsole"),
        New SupportParameterRow("heightRightConsole", "Высота правой консоли, м", 0.0, "HeightRightConsole"),
        New SupportParameterRow("lenghtRightConsole", "Длина правой консоли, м", 0.0, "LenghtRightConsole")}
    ''' <summary>
    ''' numberProlet and numberRow name the span and the beam row a bearing column belongs to. They
    ''' default to 0, and ReadModels drops a column whose row is 0.
    ''' </summary>
    Protected Shared ReadOnly BearingRows As SupportParameterRow() = {
        New SupportParameterRow("numberProlet", "Пролёт", 0, "NumberProlet"),
        New SupportParameterRow("numberRow", "Ряд балок", 0, "NumberRow"),
        New SupportParameterRow("width", "Ширина вдоль ригеля, м", 0.9, "Width"),
        New SupportParameterRow("lenght", "Длина поперёк ригеля, м", 0.6, "Lenght"),
        New SupportParameterRow("deltaHeightBeam", "Зазор под балкой, м", 0.05, "DeltaHeightBeam"),
        New SupportParameterRow("offsetX", "Вдоль ригеля X, м", 0.0, "OffsetX"),
        New SupportParameterRow("offsetY", "Вдоль оси балки Y, м", 0.0, "OffsetY"),
        New SupportParameterRow("height", "Высота подферменника от ребра, м", 0.15, "Height"),
        New SupportParameterRow("deltaHeight", "Высота уширения, м", 0.0, "DeltaHeight"),
        New SupportParameterRow("topWidthU", "Уширение поверху, м", 0.0, "TopWidthU"),
        New SupportParameterRow("bottomWidthU", "Уширение понизу, м", 0.0, "BottomWidthU")}
    ''' <summary>
    ''' customRack has no default and no model name. ReadModels reads it separately by tag and, when
    ''' it holds a name, loads that rack from the custom rack library and marks the rack as Custom.
    ''' </summary>
    Protected Shared ReadOnly RackRows As SupportParameterRow() = {
        New SupportParameterRow("number", "Номер стойки", 1, "Number"),
        New SupportParameterRow("typeRack", "Сечение (1 круг, 2 квадрат, 3 восьмигранник, 4 трапеция)", 1, "RackType"),
        New SupportParameterRow("customRack", "Своя стойка (имя в библиотеке)", Nothing, Nothing),
        New SupportParameterRow("bridge_racks_diam", "Диаметр / сторона, м", 1.0, "Diameter"),
        New SupportParameterRow("bridge_trapracks_wheightnozzle", "Ширина поверху, м", 1.0, "WidthTop"),
        New SupportParameterRow("bridge_trapracks_wheightgrillage", "Ширина понизу, м", 1.0, "WidthBottom"),
        New SupportParameterRow("bridge_racks_height", "Высота, м", 0.0, "Height"),
        New SupportParameterRow("topSeal", "Заделка в ригель, м", 0.0, "TopSeal"),
        New SupportParameterRow("offsetAxisTopX", "Сдвиг по оси, м", 0.0, "OffsetAxisX")}
    Protected Shared ReadOnly GrillageRows As SupportParameterRow() = {
        New SupportParameterRow("bridge_grillage_height", "Высота, м", 1.5, "Height"),
        New SupportParameterRow("bridge_grillage_width", "Ширина поперёк оси, м", 4.0, "Width"),
        New SupportParameterRow("offsetLeftRack", "Вылет слева от стойки, м", 0.8, "OffsetLeftRack"),
        New SupportParameterRow("offsetRightRack", "Вылет справа от стойки, м", 0.8, "OffsetRightRack"),
        New SupportParameterRow("bridge_grillage_laying", "Заглубление от земли, м", 0.5, "Laying"),
        New SupportParameterRow("heightDrain", "Высота скоса поверху, м", 0.0, "HeightDrain")}
    Protected Shared ReadOnly PreparationRows As SupportParameterRow() = {
        New SupportParameterRow("bridge_preparation_width", "Толщина, м", 0.1, "Height"),
        New SupportParameterRow("offsetCenter", "Выступ за ростверк, м", 0.1, "Offset")}
    ''' <summary>
    ''' Each value column is one pile. ReadModels reads every column whatever the presence boxes
    ''' show. With a V1 pile layout, Calculate replaces these piles with the calculated ones.
    ''' </summary>
    Protected Shared ReadOnly PileRows As SupportParameterRow() = {
        New SupportParameterRow("numberRow", "Ряд", 1, "NumberRow"),
        New SupportParameterRow("numberColl", "Столбец", 1, "NumberColumn"),
        New SupportParameterRow("Type", "Тип (0 буронабивная, 1 двутавр, 2 призматическая)", 0, "Type"),
        New SupportParameterRow("Height", "Длина, м", 12.0, "Height"),
        New SupportParameterRow("Diameter", "Диаметр, м", 1.2, "Diameter"),
        New SupportParameterRow("Width", "Сторона, м", 0.35, "Width"),
        New SupportParameterRow("TopSeal", "Заделка в ростверк, м", 0.1, "TopSeal"),
        New SupportParameterRow("AngleX", "Наклон вдоль, °", 90.0, "AngleX"),
        New SupportParameterRow("AngleY", "Наклон поперёк, °", 90.0, "AngleY"),
        New SupportParameterRow("OffsetX", "Смещение X, м", 0.0, "OffsetX"),
        New SupportParameterRow("OffsetY", "Смещение Y, м", 0.0, "OffsetY"),
        New SupportParameterRow("WidthExpand", "Уширение, м", 0.0, "WidthExpand"),
        New SupportParameterRow("HeightExpand", "Высота уширения, м", 0.0, "HeightExpand")}

    ''' <summary>Legacy flag: True while the form is open; the voice closer clears it.</summary>
    Public boolShow As Boolean = True

    ''' <summary>
    ''' Passed to the reconciler when the working dictionary is built and when old elements are
    ''' reconciled away, so only elements of this support kind are touched.
    ''' </summary>
    Protected ReadOnly Kind As SupportRelayoutReconciler.SupportKind
    ''' <summary>
    ''' Its text selects the support axes in SelectStructure and names the scheme subfolder.
    ''' </summary>
    Protected ReadOnly PillarClass As StructureElement.classStructure
    Private ReadOnly FormTitle As String
    ''' <summary>The grid of the cap (rigel or nozzle) the form adds; its heightDrain and rack clearance rows.</summary>
    Protected CapGrid As DataGridView

    ''' <summary>
    ''' Keeps the values the layout and the reconciler need. It does not build the window, because
    ''' the derived form's controls do not exist yet at this point.
    ''' </summary>
    Protected Sub New(kind As SupportRelayoutReconciler.SupportKind, pillarClass As StructureElement.classStructure, capTitle As String, formTitle As String)
        Me.Kind = kind
        Me.PillarClass = pillarClass
        Me.FormTitle = formTitle
        PileLayoutEditor = New PileLayoutEditorControl(capTitle) With {.Dock = DockStyle.Top, .Height = 230}
    End Sub

#Region "What each form adds"
    ''' <summary>The tabs of the form's own elements, added before the shared ones.</summary>
    Protected MustOverride Sub AddOwnTabs(tabs As TabControl)
    ''' <summary>Reads the form's own elements (cap, walls, wings) of sub-support number.</summary>
    Protected MustOverride Sub ReadOwnModels(models As SupportPillarModels, subNumber As Integer)
    ''' <summary>Fills the form's own grids from the stored records of the support.</summary>
    Protected MustOverride Sub LoadOwnModels(subNumber As Integer)
    ''' <summary>
    ''' Calculates the models without drawing. The preview runs it on a copy of the objects
    ''' dictionary, and acceptance runs it on the freshly read one.
    ''' </summary>
    Protected MustOverride Sub Placement(pb As ProjectBridge, models As SupportPillarModels, items As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)))
    ''' <summary>
    ''' Draws the calculated models into the drawing, using the working dictionary built from the
    ''' plan.
    ''' </summary>
    Protected MustOverride Sub Drawing(pb As ProjectBridge, models As SupportPillarModels, items As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)))
    ''' <summary>
    ''' preview True gives the plan whose validity RunPreview reports. False gives the plan
    ''' AcceptSupport reconciles against.
    ''' </summary>
    Protected MustOverride Function BuildPlan(models As SupportPillarModels, preview As Boolean) As SupportRelayoutPlan
    ''' <summary>
    ''' Builds the front section source for one part, where owner is the part number. RunPreview
    ''' throws when the source is not ready.
    ''' </summary>
    Protected MustOverride Function CaptureFront(scope As DrawingCore.SupportScope, owner As Integer, frame As DrawingCore.SourceFrame, models As SupportPillarModels) As SupportFrontSourceSnapshot
#End Region

#Region "Layout"
    ''' <summary>Builds the window; the derived form calls it once its own controls exist.</summary>
    Protected Sub InitializeForm()
        ' The window name is the runtime type's name, for example FormCreateMiddlePillars.
        Name = [GetType]().Name
        Text = FormTitle
        ' The first size is the window size and the second its minimum.
        modernStyle.ConfigureForm(Me, New Size(1400, 860), New Size(1100, 680))
        For Each combo In {CB_Structure, CB_NumberPillar, CB_Scheme, CB_EarthSurface, SupportSectionSelector, CB_ModelPile}
            ' Only CB_Scheme is configured as editable, which matches its missing drop-down-list
            ' style.
            modernStyle.ConfigureCombo(combo, combo Is CB_Scheme)
        Next

        Dim top As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .WrapContents = True, .AutoSize = False}
        top.Controls.Add(Caption("Сооружение"))
        top.Controls.Add(CB_Structure)
        top.Controls.Add(Caption("Опора №"))
        top.Controls.Add(CB_NumberPillar)
        top.Controls.Add(Caption("Схема"))
        top.Controls.Add(CB_Scheme)
        Dim saveSchemeButton As New Button() With {.Name = "Btn_SaveScheme", .Text = "Сохранить схему", .AutoSize = True}
        modernStyle.ConfigureButton(saveSchemeButton)
        top.Controls.Add(saveSchemeButton)
        top.Controls.Add(Caption("Поверхность земли"))
        top.Controls.Add(CB_EarthSurface)
        top.Controls.Add(ChB_SurfaceFromStructure)
        SupportLayoutModeBox.Controls.Add(RB_SingleSupport)
        SupportLayoutModeBox.Controls.Add(RB_DualSupport)
        top.Controls.Add(SupportLayoutModeBox)
        top.Controls.Add(Caption("Часть"))
        top.Controls.Add(SupportSectionSelector)

        ' The derived form's tabs are added first, so its elements come before the bearings,
        ' racks, grillage, preparation and piles.
        AddOwnTabs(ElementTabs)
        AddSharedTabs(ElementTabs)
        PreviewTabs.TabPages.Add(PreviewPage("Вид спереди", FrontPanel))
        PreviewTabs.TabPages.Add(PreviewPage("Вид сбоку", SidePanel))
        PreviewTabs.TabPages.Add(PreviewPage("Раскладка свай", PilePanel))

        ' Element tabs go on the left and previews on the right. The splitter position is set only
        ' after the shell has been docked into the form.
        Dim split As New SplitContainer() With {.Dock = DockStyle.Fill}
        split.Panel1.Controls.Add(ElementTabs)
        split.Panel2.Controls.Add(PreviewTabs)

        Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft}
        Dim cancel As New Button() With {.Name = "Btn_Cancel", .Text = "Отмена", .DialogResult = DialogResult.Cancel, .AutoSize = True}
        Dim place As New Button() With {.Name = "Btn_Place", .Text = "Разместить опору", .AutoSize = True}
        Dim calculateButton As New Button() With {.Name = "Btn_Calculate", .Text = "Расчёт", .AutoSize = True}
        modernStyle.ConfigureButton(cancel)
        modernStyle.ConfigureButton(place, True)
        modernStyle.ConfigureButton(calculateButton)
        buttons.Controls.Add(cancel)
        buttons.Controls.Add(place)
        buttons.Controls.Add(calculateButton)
        ' Pressing Esc clicks Cancel, which closes the form with DialogResult.Cancel. Placement
        ' sets DialogResult.OK itself.
        CancelButton = cancel

        ' Four rows: 64 px for the selectors, all remaining height for the split, 40 px for the
        ' status line and 44 px for the buttons.
        Dim shell As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 4, .Padding = New Padding(8)}
        shell.RowStyles.Add(New RowStyle(SizeType.Absolute, 64))
        shell.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        shell.RowStyles.Add(New RowStyle(SizeType.Absolute, 40))
        shell.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))
        shell.Controls.Add(top, 0, 0)
        shell.Controls.Add(split, 0, 1)
        shell.Controls.Add(StatusLabel, 0, 2)
        shell.Controls.Add(buttons, 0, 3)
        Controls.Add(shell)
        ' Set once docked: on the new 150 px container 640 would be cut to its width and then kept as a share.
        split.SplitterDistance = 640

        ' The scheme button saves the current grids and the pile layout under the name typed in
        ' CB_Scheme.
        AddHandler saveSchemeButton.Click, Sub() SaveScheme()
        ' Calculate runs the preview loudly, so a failure also opens a message box instead of only
        ' appearing in the status line.
        AddHandler calculateButton.Click, Sub() RunPreview(False)
        AddHandler place.Click, Sub() AcceptSupport()
        ' SelectionChangeCommitted fires only when the user changes the selection, not when code
        ' sets SelectedIndex or SelectedItem. That is why SelectStructure calls SelectSupport
        ' itself and why ShowGroup can set the part selector without recursion.
        AddHandler CB_Structure.SelectionChangeCommitted, Sub() SelectStructure()
        AddHandler CB_NumberPillar.SelectionChangeCommitted, Sub() SelectSupport()
        AddHandler CB_Scheme.SelectionChangeCommitted, Sub() LoadScheme()
        ' The ground chosen here is the bridge's own (Bridges.EarthSurfaceName), kept on placement.
        AddHandler CB_EarthSurface.SelectionChangeCommitted, Sub()
                                                                 ' bridge is Nothing until a structure is chosen, and
                                                                 ' then only the preview is scheduled.
                                                                 If bridge IsNot Nothing Then bridge.EarthSurfaceName = FuncSurface.getSelectedSurfaceReference(CB_EarthSurface)
                                                                 SchedulePreview()
                                                             End Sub
        AddHandler RB_DualSupport.CheckedChanged, Sub() ChangeLayoutMode()
        AddHandler SupportSectionSelector.SelectionChangeCommitted, Sub() SelectGroup()
        ' This handler has no loading check. It resizes the rack grid even while LoadGroup or the
        ' rack layout dialog sets the count, and those callers then set the exact column count
        ' themselves.
        AddHandler NUpD_CountRack.ValueChanged, Sub() SupportParameterGrid.SetColumnCount(DGV_Rack, CInt(NUpD_CountRack.Value), "Стойка №")
        AddHandler PileLayoutEditor.ApplyRequested, Sub() ApplyPileLayout()
        ' The pile editor is told about the grillage and piles-in-racks boxes on every change of
        ' either box, so it can adapt to them.
        AddHandler ChB_PresenceGrillage.CheckedChanged, Sub() PileLayoutEditor.UpdateContext(ChB_PresenceGrillage.Checked, ChB_PileInRack.Checked)
        AddHandler ChB_PileInRack.CheckedChanged, Sub() PileLayoutEditor.UpdateContext(ChB_PresenceGrillage.Checked, ChB_PileInRack.Checked)
        AddHandler PileLayoutEditor.LayoutValueChanged, AddressOf ScheduleNoArgs
        ' Stopping first makes each burst of edits produce one quiet preview, RunPreview(True),
        ' 700 ms after the last edit.
        AddHandler previewTimer.Tick, Sub()
                                          previewTimer.Stop()
                                          RunPreview(True)
                                      End Sub
        ' Any edit in the element tabs rebuilds the previews a moment later.
        SupportPreviewInvalidation.Wire(ElementTabs, AddressOf ScheduleNoArgs, Sub(sender, e) SchedulePreview())
    End Sub

    ''' <summary>
    ''' Adapts SchedulePreview to the EventHandler signature that AddHandler and Wire expect.
    ''' </summary>
    Private Sub ScheduleNoArgs(sender As Object, e As EventArgs)
        SchedulePreview()
    End Sub

    ''' <summary>
    ''' Restarting the timer postpones the preview on each edit. While loading is set, nothing is
    ''' scheduled, so filling grids in code never starts a preview.
    ''' </summary>
    Private Sub SchedulePreview()
        If loading Then Return
        previewTimer.Stop()
        previewTimer.Start()
    End Sub

    ''' <summary>
    ''' A caption label with a fixed margin of 8 px above, which lines it up with the combos in the
    ''' flow rows.
    ''' </summary>
    Protected Shared Function Caption(text As String) As Label
        Return New Label() With {.Text = text, .AutoSize = True, .Margin = New Padding(6, 8, 3, 0)}
    End Function

    Private Shared Function PreviewPage(text As String, panel As Control) As TabPage
        Dim page As New TabPage(text)
        page.Controls.Add(panel)
        Return page
    End Function

    ''' <summary>A tab with an optional tool row over its grid.</summary>
    Protected Function ElementPage(text As String, grid As DataGridView, ParamArray tools As Control()) As TabPage
        ' The page name comes from the grid's name, for example "DGV_Nozzle" gives "TP_Nozzle". A
        ' grid name without "DGV_" is used whole.
        Dim page As New TabPage(text) With {.Name = "TP_" & grid.Name.Replace("DGV_", "")}
        modernStyle.ConfigureGrid(grid, False)
        page.Controls.Add(grid)
        ' Without tools the page holds only the grid. Otherwise one wrapping row of the given
        ' controls is added after the grid and docked at the top.
        If tools.Length > 0 Then
            Dim row As New FlowLayoutPanel() With {.Dock = DockStyle.Top, .AutoSize = True, .WrapContents = True}
            row.Controls.AddRange(tools)
            page.Controls.Add(row)
        End If
        Return page
    End Function

    ''' <summary>
    ''' Any exception from the action is caught and shown by ShowFailure. EditSharedBearing,
    ''' EditRackLayout and the copy buttons rely on this to report their refusals by throwing.
    ''' </summary>
    Protected Function ToolButton(name As String, text As String, action As Action) As Button
        Dim button As New Button() With {.Name = name, .Text = text, .AutoSize = True}
        modernStyle.ConfigureButton(button)
        AddHandler button.Click, Sub()
                                     Try
                                         action()
                                     Catch ex As Exception
                                         ShowFailure(ex.Message)
                                     End Try
                                 End Sub
        Return button
    End Function

    ''' <summary>
    ''' The rack grid starts with as many columns as NUpD_CountRack shows, 2 by default. Every other
    ''' grid starts with one value column.
    ''' </summary>
    Private Sub AddSharedTabs(tabs As TabControl)
        DGV_SubFermenter = SupportParameterGrid.Create("DGV_SubFermenter", BearingRows, 1, "Подферменник")
        DGV_Rack = SupportParameterGrid.Create("DGV_Rack", RackRows, CInt(NUpD_CountRack.Value), "Стойка №")
        DGV_Grillage = SupportParameterGrid.Create("DGV_Grillage", GrillageRows, 1, "Ростверк")
        DGV_Preparation = SupportParameterGrid.Create("DGV_Preparation", PreparationRows, 1, "Подготовка")
        DGV_Piles = SupportParameterGrid.Create("DGV_Piles", PileRows, 1, "Свая")
        SupportBearingGrid.EnsureOffsets(DGV_SubFermenter)
        tabs.TabPages.Add(ElementPage("Подферменники", DGV_SubFermenter,
            ToolButton("Btn_FillBearings", "Заполнить по 1 столбцу", AddressOf FillBearingsFromFirst),
            ToolButton("Btn_BearingLength", "Длина…", AddressOf EditBearingLength),
            ToolButton("Btn_BearingHeight", "Высота…", AddressOf EditBearingHeight),
            ChB_SharedBearing,
            ToolButton("Btn_SharedBearing", "Общий подферменник…", AddressOf EditSharedBearing),
            ToolButton("Btn_ResetOffsets", "Сбросить смещения", Sub() SupportBearingGrid.ResetOptionalOffsets(DGV_SubFermenter))))
        tabs.TabPages.Add(ElementPage("Стойки", DGV_Rack, ChB_PresenceRacks, Caption("Количество"), NUpD_CountRack, ChB_fixedHeightRack,
            ToolButton("Btn_RackLayout", "Расставить по размерам…", AddressOf EditRackLayout)))
        tabs.TabPages.Add(ElementPage("Ростверк", DGV_Grillage, ChB_PresenceGrillage))
        tabs.TabPages.Add(ElementPage("Подготовка", DGV_Preparation, ChB_PresencePreparation))
        ' The pile page adds the model choice and the piles-in-racks box to the tool row. The pile
        ' layout editor is added after them.
        Dim pilePage = ElementPage("Сваи", DGV_Piles, Caption("Модель TLC"), CB_ModelPile, ChB_PileInRack)
        pilePage.Controls.Add(PileLayoutEditor)
        ' BringToFront reorders the page's controls so the layout editor and then the pile grid
        ' come to the front. The docking layout depends on this order.
        PileLayoutEditor.BringToFront()
        DGV_Piles.BringToFront()
        tabs.TabPages.Add(pilePage)
        ' The first pile model is preselected. PileModelNames always returns two fallback names
        ' when the library folder is missing, so the list is not empty in that case.
        CB_ModelPile.Items.AddRange(PileModelNames())
        If CB_ModelPile.Items.Count > 0 Then CB_ModelPile.SelectedIndex = 0
    End Sub
#End Region

#Region "Context"
    ''' <summary>Reads the bridges model, its bridges and their supports of this kind.</summary>
    Protected Sub LoadContext()
        ' loading stays set while the structure list is filled and the schemes are reloaded. The
        ' Finally block clears it even on the early Return. After that Return, SelectStructure is
        ' not reached.
        loading = True
        Try
            entry = RopExample1.RopExample1Module.ResolveEntry(quiet:=True)
            If entry Is Nothing Then
                ShowFailure("В проекте нет модели мостов.")
                Return
            End If
            ' The structure list comes from the drawing. Each choice is shown by its DisplayName
            ' and carries its axis record.
            Dim choices = RopExample1.GetStructureChoices(entry.Root.Drawing, False)
            CB_Structure.DisplayMember = "DisplayName"
            CB_Structure.Items.Clear()
            For Each choice In choices
                CB_Structure.Items.Add(choice)
            Next
            ' When no choice has this id, SelectedItem becomes Nothing and SelectStructure reports
            ' that the model has no structure.
            Dim selectedId = RopExample1.RopExample1Module.ResolveStructureId(entry.Root.Drawing, Nothing)
            CB_Structure.SelectedItem = choices.FirstOrDefault(Function(item) item.Id = selectedId)
            ReloadSchemes()
        Finally
            loading = False
        End Try
        ' Runs after loading is cleared, so the first support's preview can be calculated.
        SelectStructure()
    End Sub

    ''' <summary>
    ''' Each call clears the support list first, so a structure without supports of this kind leaves
    ''' the list empty after the failure message.
    ''' </summary>
    Private Sub SelectStructure()
        Dim choice = TryCast(CB_Structure.SelectedItem, BridgeDeckStructureChoice)
        CB_NumberPillar.Items.Clear()
        If choice Is Nothing Then
            ShowFailure("В модели нет сооружения.")
            Return
        End If
        bridgeAxis = choice.AxisData
        bridge = bridgeAxis.getBridge()
        ' A bridge with no ground of its own takes the model's last chosen ground.
        If String.IsNullOrWhiteSpace(bridge.EarthSurfaceName) Then bridge.EarthSurfaceName = BridgeModelSettingsStore.GetSettings(entry.Root.Arrangement).EarthSurfaceRelativePath
        ' The ground combo is filled from the model and preselects the bridge's own ground, which
        ' has just been defaulted if it was blank.
        FuncSurface.ConfigureSurfaceCombo(CB_EarthSurface, entry.Root.Arrangement, bridge.EarthSurfaceName)
        ' Reading the bridge's objects once here gives SelectSupport and every later lookup one
        ' consistent set until the next drawing step.
        objects = bridge.getBridgeObjects(bridgeAxis.DWGEntity)
        ' The keys of getPillars are the support numbers of this support class. They are listed in
        ' the order getPillars returns them.
        For Each number In bridge.getPillars(objects, PillarClass.ToString()).Keys
            CB_NumberPillar.Items.Add(number)
        Next
        If CB_NumberPillar.Items.Count = 0 Then
            ShowFailure("У сооружения нет осей опор этого вида: сначала разложите балки.")
            Return
        End If
        ' Setting SelectedIndex in code does not raise SelectionChangeCommitted, so SelectSupport
        ' is called explicitly.
        CB_NumberPillar.SelectedIndex = 0
        SelectSupport()
    End Sub

    ''' <summary>
    ''' Rebuilds all editing state for the chosen support. It makes a definition per part, loads
    ''' each part's stored values into the grids, captures them as drafts, shows part 1 and runs a
    ''' quiet preview.
    ''' </summary>
    Private Sub SelectSupport()
        If CB_NumberPillar.SelectedItem Is Nothing Then Return
        numberPillar = CInt(CB_NumberPillar.SelectedItem)
        pillarAxis = Pillar.getAxisPillar(objects, numberPillar)
        Dim stored As Pillar = If(pillarAxis Is Nothing, Nothing, pillarAxis.getPillar())
        ' A support with no stored record starts with racks, grillage and preparation switched on.
        If stored Is Nothing Then stored = New Pillar With {.Number = numberPillar, .NumberPillar = numberPillar, .PresenceRacks = True, .PresencGrillage = True, .PresencPreparation = True}
        ' Two or more stored sub-supports reopen the support in dual mode. Fewer reopen it as one
        ' support across the width.
        Dim mode = If(stored.CountSubPillars >= 2, SupportLayoutMode.DualIndependent, SupportLayoutMode.SingleFullWidth)
        loading = True
        Try
            ' The radio buttons are set while loading is True, so ChangeLayoutMode ignores the
            ' change.
            RB_DualSupport.Checked = mode = SupportLayoutMode.DualIndependent
            RB_SingleSupport.Checked = Not RB_DualSupport.Checked
            Dim definitions As New Dictionary(Of Integer, SupportInstanceDefinition)()
            ' With fewer than two beam rows the support cannot be split, so single mode is forced
            ' whatever was stored. Each part then keeps its stored options through
            ' ResolveSupportInstance, but takes its beam range and rows from the new definition.
            For Each item In SupportLayoutPolicy.CreateInitialDefinitions(BeamRowsOfSupport(), If(BeamRowsOfSupport().Count < 2, SupportLayoutMode.SingleFullWidth, mode))
                Dim resolved = stored.ResolveSupportInstance(item.Number)
                resolved.BeamFrom = item.BeamFrom
                resolved.BeamTo = item.BeamTo
                resolved.BeamRows = item.BeamRows
                definitions(item.Number) = resolved
            Next
            ' The last argument makes part 1 the selected part.
            working = New SupportLayoutWorkingState(definitions, New Dictionary(Of Integer, SupportFormState)(),
                                                   New Dictionary(Of Integer, BridgeCustomRackDefinition)(),
                                                   New Dictionary(Of Integer, SupportPreviewSnapshot)(), 1)
            FillGroupSelector()
            ' The grids are shared by all parts. Each part is loaded from the drawing and captured
            ' as a draft before the next part overwrites the grids, so every draft holds its own
            ' part's values.
            For Each number In definitions.Keys.ToList()
                LoadGroup(number, definitions(number))
                working.Drafts(number) = SupportFormState.CaptureWithSubFermenterSpan(ElementTabs, Nothing)
            Next
            ' After the loop the grids show the last part loaded. RestoreGroup(1) puts part 1 back
            ' on screen.
            working.SelectedGroup = 1
            RestoreGroup(1)
        Finally
            loading = False
        End Try
        ' The new support must not reuse the previous support's section when the first preview is
        ' built.
        previousSection = Nothing
        RunPreview(True)
    End Sub

    ''' <summary>The beam rows resting on the support (from the spans on both sides).</summary>
    Private Function BeamRowsOfSupport() As List(Of Integer)
        ' Joins the row numbers of all spans resting on the support, without duplicates and in
        ' ascending order. For example, rows 1-3 on one side and 2-4 on the other give 1, 2, 3, 4.
        Return Pillar.getBeamsPillarByNumber(numberPillar, objects).SelectMany(Function(span) span.Keys).Distinct().OrderBy(Function(row) row).ToList()
    End Function

    Private Sub FillGroupSelector()
        SupportSectionSelector.Items.Clear()
        For Each number In working.Definitions.Keys.OrderBy(Function(item) item)
            SupportSectionSelector.Items.Add(number)
        Next
        ' The selector is refilled from the definitions in ascending order and then shows the
        ' selected part.
        SupportSectionSelector.SelectedItem = working.SelectedGroup
    End Sub

    ''' <summary>Fills the grids of one sub-support from the drawing, or with defaults.</summary>
    Private Sub LoadGroup(number As Integer, definition As SupportInstanceDefinition)
        ChB_PresenceRacks.Checked = definition.PresenceRacks.GetValueOrDefault(True)
        ChB_PresenceGrillage.Checked = definition.PresenceGrillage.GetValueOrDefault(True)
        ChB_PresencePreparation.Checked = definition.PresencePreparation.GetValueOrDefault(True)
        ChB_PileInRack.Checked = definition.PileInRack.GetValueOrDefault(False)
        ' Bearings: one column per beam end resting on this part of the support.
        Dim ends As New List(Of Tuple(Of Integer, Integer))()
        ' Keeps only the spans and rows that this part's beam range and rows cover.
        Dim spans = SupportBeamSelection.Filter(Pillar.getBeamsPillarByNumber(numberPillar, objects), definition.BeamFrom, definition.BeamTo, definition.BeamRows)
        For index = 0 To spans.Count - 1
            For Each row In spans(index).Keys
                ' The span at index i is numbered numberPillar-1+i. For support 3 with rows 1 and
                ' 2 on both sides, this gives the columns (2,1), (2,2), (3,1), (3,2).
                ends.Add(Tuple.Create(numberPillar - 1 + index, row))
            Next
        Next
        ' The grid always keeps at least one bearing column, even when no beam end rests on this
        ' part.
        SupportParameterGrid.SetColumnCount(DGV_SubFermenter, Math.Max(1, ends.Count), "Подферменник")
        Dim stored = SubFermenters.getSubFermentersPillar(objects, numberPillar, number)
        For column = 1 To ends.Count
            SupportParameterGrid.SetValue(DGV_SubFermenter, "numberProlet", column, ends(column - 1).Item1)
            SupportParameterGrid.SetValue(DGV_SubFermenter, "numberRow", column, ends(column - 1).Item2)
            ' The stored bearing is matched by span and row, not by column position, so a changed
            ' beam layout still finds the bearings that remain. A missing list is treated as
            ' empty.
            Dim existing = If(stored, Array.Empty(Of SubFermenters)()).FirstOrDefault(Function(item) item IsNot Nothing AndAlso item.NumberProlet = ends(column - 1).Item1 AndAlso item.NumberRow = ends(column - 1).Item2)
            SupportParameterGrid.WriteFrom(DGV_SubFermenter, column, BearingRows, existing)
        Next
        Dim racks = RackPillar.getRackPillarToArray(objects, numberPillar, number)
        If racks IsNot Nothing AndAlso racks.Length > 0 Then
            ' The counter is clamped to 100, but the grid is then sized to the full number of
            ' stored racks.
            NUpD_CountRack.Value = Math.Min(NUpD_CountRack.Maximum, racks.Length)
            SupportParameterGrid.SetColumnCount(DGV_Rack, racks.Length, "Стойка №")
            For column = 1 To racks.Length
                SupportParameterGrid.WriteFrom(DGV_Rack, column, RackRows, racks(column - 1))
                If racks(column - 1) IsNot Nothing AndAlso racks(column - 1).CustomGeometry IsNot Nothing Then
                    SupportParameterGrid.SetValue(DGV_Rack, "customRack", column, racks(column - 1).CustomGeometry.Name)
                    ' The stored custom rack is cached by column, so ReadModels reuses it without
                    ' reloading it from the library while the name is unchanged.
                    working.CustomRacks(column) = racks(column - 1).CustomGeometry
                End If
            Next
        End If
        Dim grillage = GrillagePillar.getGrillagePillar(objects, numberPillar, number)
        If grillage IsNot Nothing Then SupportParameterGrid.WriteFrom(DGV_Grillage, 1, GrillageRows, grillage.getGrillagePillar())
        Dim preparation = PreparationPillar.getPreparationPillar(objects, numberPillar, number)
        If preparation IsNot Nothing Then SupportParameterGrid.WriteFrom(DGV_Preparation, 1, PreparationRows, preparation.getPreparationPillar())
        Dim piles = PilePillar.getPilePillarToArray(objects, numberPillar, number)
        If piles IsNot Nothing AndAlso piles.Length > 0 Then
            SupportParameterGrid.SetColumnCount(DGV_Piles, piles.Length, "Свая")
            For column = 1 To piles.Length
                SupportParameterGrid.WriteFrom(DGV_Piles, column, PileRows, piles(column - 1))
            Next
        End If
        ' The derived form's own grids are loaded last, after all shared ones.
        LoadOwnModels(number)
    End Sub

    ''' <summary>
    ''' Returns while loading, before a support is selected, and in the moment during a switch when
    ''' neither button is checked.
    ''' </summary>
    Private Sub ChangeLayoutMode()
        If loading OrElse working Is Nothing OrElse Not RB_DualSupport.Checked AndAlso Not RB_SingleSupport.Checked Then Return
        Dim mode = If(RB_DualSupport.Checked, SupportLayoutMode.DualIndependent, SupportLayoutMode.SingleFullWidth)
        Try
            ' The new definitions are built first. If they throw InvalidOperationException, the
            ' catch below sets the radio back to single before any other state has changed.
            Dim created = SupportLayoutPolicy.CreateInitialDefinitions(BeamRowsOfSupport(), mode)
            ' The part being edited is captured and used as the template for every new part.
            working.Drafts(working.SelectedGroup) = SupportFormState.CaptureWithSubFermenterSpan(ElementTabs, Nothing)
            Dim template = working.Drafts(working.SelectedGroup)
            working.Definitions.Clear()
            For Each item In created
                working.Definitions(item.Number) = item
                ' A new part starts from the part being edited, with its own bearings.
                loading = True
                ' Each new part restores the template and then gets bearing columns for its own
                ' beam ends. The result is captured as that part's draft. loading is set around
                ' this so the grid edits schedule no preview.
                template.Restore(ElementTabs)
                LoadBearingsOnly(item)
                loading = False
                working.Drafts(item.Number) = SupportFormState.CaptureWithSubFermenterSpan(ElementTabs, Nothing)
            Next
            ' Drops drafts of parts the new layout no longer has. For example, switching from dual
            ' to single removes draft 2.
            For Each number In working.Drafts.Keys.Where(Function(value) Not working.Definitions.ContainsKey(value)).ToList()
                working.Drafts.Remove(number)
            Next
            working.SelectedGroup = 1
            loading = True
            RestoreGroup(1)
            loading = False
            FillGroupSelector()
            SchedulePreview()
        Catch ex As InvalidOperationException
            ' Sets the single button back under loading so that this handler is not re-entered,
            ' then shows the refusal.
            loading = True
            RB_SingleSupport.Checked = True
            loading = False
            ShowFailure(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the bearing columns for a definition's beam ends. Every new column starts from
    ''' column 1's values, and its span and row are then written in. Shrinking the grid to one
    ''' column first drops the old bearing columns.
    ''' </summary>
    Private Sub LoadBearingsOnly(definition As SupportInstanceDefinition)
        Dim spans = SupportBeamSelection.Filter(Pillar.getBeamsPillarByNumber(numberPillar, objects), definition.BeamFrom, definition.BeamTo, definition.BeamRows)
        ' Uses the same numbering as LoadGroup: span index i becomes span numberPillar-1+i, with
        ' one entry per row.
        Dim ends = spans.SelectMany(Function(span, index) span.Keys.Select(Function(row) Tuple.Create(numberPillar - 1 + index, row))).ToList()
        ' Takes column 1's value of every row before the grid is resized.
        Dim template = Enumerable.Range(0, DGV_SubFermenter.RowCount).Select(Function(index) DGV_SubFermenter.Rows(index).Cells(1).Value).ToArray()
        SupportParameterGrid.SetColumnCount(DGV_SubFermenter, 1, "Подферменник")
        SupportParameterGrid.SetColumnCount(DGV_SubFermenter, Math.Max(1, ends.Count), "Подферменник")
        For column = 1 To ends.Count
            For index = 0 To template.Length - 1
                DGV_SubFermenter.Rows(index).Cells(column).Value = template(index)
            Next
            SupportParameterGrid.SetValue(DGV_SubFermenter, "numberProlet", column, ends(column - 1).Item1)
            SupportParameterGrid.SetValue(DGV_SubFermenter, "numberRow", column, ends(column - 1).Item2)
        Next
    End Sub

    ''' <summary>
    ''' Choosing the part already shown does nothing. Otherwise the current grids are saved as that
    ''' part's draft before the new part is restored.
    ''' </summary>
    Private Sub SelectGroup()
        If working Is Nothing OrElse SupportSectionSelector.SelectedItem Is Nothing Then Return
        Dim target = CInt(SupportSectionSelector.SelectedItem)
        If target = working.SelectedGroup Then Return
        SaveCurrentDraft()
        working.SelectedGroup = target
        loading = True
        Try
            RestoreGroup(target)
        Finally
            loading = False
        End Try
        ' The new part's preview must not build on the section of the part shown before.
        previousSection = Nothing
        RunPreview(True)
    End Sub

    ''' <summary>
    ''' Shows the draft of a sub-support: its bearing columns (span and row) first, as the draft
    ''' keeps bearing values by those, then every saved value and its pile layout.
    ''' </summary>
    Private Sub RestoreGroup(number As Integer)
        LoadBearingsOnly(working.Definitions(number))
        working.Drafts(number).Restore(ElementTabs)
        ' The pile layout is kept in the definition, not in the grid draft, so it is loaded
        ' separately.
        PileLayoutEditor.LoadDefinition(working.Definitions(number).PileLayout)
    End Sub

    ''' <summary>
    ''' Saves both halves of a part's state: the grids as its draft and the pile editor's layout
    ''' into its definition.
    ''' </summary>
    Private Sub SaveCurrentDraft()
        working.Drafts(working.SelectedGroup) = SupportFormState.CaptureWithSubFermenterSpan(ElementTabs, Nothing)
        working.Definitions(working.SelectedGroup).PileLayout = PileLayoutEditor.CaptureDefinition()
    End Sub
#End Region

#Region "Schemes"
    ''' <summary>
    ''' The folder is one per support class, for example Schemes under the design folder and then
    ''' "MiddlePillar". Abutment and pier schemes therefore never mix.
    ''' </summary>
    Private ReadOnly Property SchemeDirectory As String
        Get
            Return Path.Combine(RopExample1.RopExample1Module.DesignBridgeFolder, "Schemes", PillarClass.ToString())
        End Get
    End Property

    ''' <summary>
    ''' Lists scheme names without the .xml extension, sorted without regard to case. A missing
    ''' folder leaves the list empty.
    ''' </summary>
    Private Sub ReloadSchemes()
        CB_Scheme.Items.Clear()
        If Directory.Exists(SchemeDirectory) Then
            For Each file In Directory.GetFiles(SchemeDirectory, "*.xml").OrderBy(Function(item) item, StringComparer.CurrentCultureIgnoreCase)
                CB_Scheme.Items.Add(Path.GetFileNameWithoutExtension(file))
            Next
        End If
    End Sub

    Private Sub SaveScheme()
        Try
            Dim name = CB_Scheme.Text.Trim()
            ' A blank name or a name with characters not allowed in file names is refused with an
            ' ArgumentException, which the catch shows.
            If name.Length = 0 OrElse name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then Throw New ArgumentException("Введите имя схемы.")
            SupportSchemeFile.Save(Path.Combine(SchemeDirectory, name & ".xml"), ElementTabs, PileLayoutEditor.CaptureDefinition())
            ReloadSchemes()
            ' ReloadSchemes clears the combo, so the saved name is written back into its text.
            CB_Scheme.Text = name
            ShowStatus("Схема «" & name & "» сохранена.")
        Catch ex As Exception
            ShowFailure(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The scheme fills the grids and returns the pile layout, which is passed to the editor.
    ''' loading is set so these writes schedule nothing, and one preview follows.
    ''' </summary>
    Private Sub LoadScheme()
        Try
            Dim file = Path.Combine(SchemeDirectory, CStr(CB_Scheme.SelectedItem) & ".xml")
            loading = True
            Dim layout = SupportSchemeFile.Load(file, ElementTabs)
            PileLayoutEditor.LoadDefinition(layout)
            loading = False
            SchedulePreview()
        Catch ex As Exception
            ' loading is cleared on failure as well, otherwise every later edit would stop
            ' scheduling previews.
            loading = False
            ShowFailure(ex.Message)
        End Try
    End Sub

    ''' <summary>The pile models of the template library (TLC files), without the technical axis ones.</summary>
    Private Shared Function PileModelNames() As Object()
        ' Without the models folder, two fallback pile names are offered. With the folder, names
        ' matching *pile*.tlc are listed, except those PileTemplateResolver treats as technical.
        Dim folder = Path.Combine(RopExample1.RopExample1Module.DesignBridgeFolder, "Models")
        If Not Directory.Exists(folder) Then Return New Object() {"Circle_pile.tlc", "Prismatic_pile.tlc"}
        Return Directory.GetFiles(folder, "*pile*.tlc").Select(AddressOf Path.GetFileName).
            Where(Function(name) Not PileTemplateResolver.IsTechnicalTemplate(name)).Cast(Of Object)().ToArray()
    End Function

    ''' <summary>The pile model chosen, resolved for the layout; Nothing when the file is not there.</summary>
    Private Function PileDocument(layout As PileLayoutDefinition) As Topomatic.Visualization.Constructions.ConstructionDocument
        ' Loads the chosen pile model when its file exists, and leaves it Nothing otherwise.
        Dim folder = Path.Combine(RopExample1.RopExample1Module.DesignBridgeFolder, "Models")
        Dim file = Path.Combine(folder, CB_ModelPile.Text)
        Dim original As Topomatic.Visualization.Constructions.ConstructionDocument = Nothing
        If IO.File.Exists(file) Then
            original = New Topomatic.Visualization.Constructions.ConstructionDocument()
            original.LoadFromFile(file)
        End If
        ' Without a layout, or with the Legacy mode, the loaded model is returned as it is.
        ' Otherwise the resolver gets the layout, the model name, the folder (or Nothing when it
        ' is missing) and the loaded model.
        If layout Is Nothing OrElse layout.Mode = PileLayoutMode.Legacy Then Return original
        Return PileTemplateResolver.Resolve(layout, CB_ModelPile.Text, If(Directory.Exists(folder), folder, Nothing), original)
    End Function
#End Region

#Region "Models"
    ''' <summary>True for the rack grid when one of its racks is a custom rack of the library.</summary>
    Friend Function UsesCustomRackGeometry(grid As DataGridView) As Boolean
        ' Answers only for the form's own rack grid. It returns True as soon as one value column
        ' has a non-blank customRack name.
        If grid Is Nothing OrElse Not ReferenceEquals(grid, DGV_Rack) Then Return False
        Dim row = SupportParameterGrid.Row(grid, "customRack")
        If row Is Nothing Then Return False
        For column = 1 To grid.ColumnCount - 1
            If Not String.IsNullOrWhiteSpace(Convert.ToString(row.Cells(column).Value)) Then Return True
        Next
        Return False
    End Function

    ''' <summary>Reads the models of the sub-support shown in the tabs.</summary>
    Protected Function ReadModels() As SupportPillarModels
        ' Reads the part shown in the tabs. The pile layout is captured once and used for both the
        ' support record and the part's definition.
        Dim group = working.SelectedGroup
        Dim definition = working.Definitions(group)
        Dim layout = PileLayoutEditor.CaptureDefinition()
        Dim result As New SupportPillarModels()
        ' Starts from the stored support record, or a new one for this number. All its flags and
        ' the pile layout are then overwritten with what the form shows.
        result.Pillar = If(pillarAxis Is Nothing, Nothing, pillarAxis.getPillar())
        If result.Pillar Is Nothing Then result.Pillar = New Pillar With {.Number = numberPillar, .NumberPillar = numberPillar}
        result.Pillar.PresenceRacks = ChB_PresenceRacks.Checked
        result.Pillar.PresencGrillage = ChB_PresenceGrillage.Checked
        result.Pillar.PresencPreparation = ChB_PresencePreparation.Checked
        result.Pillar.PileInRack = ChB_PileInRack.Checked
        result.Pillar.PileLayout = layout
        result.Pillar.CountSubPillars = working.Definitions.Count
        ' The same flags and layout go into the part's definition, so the working state keeps them
        ' after a part switch.
        definition.PresenceRacks = ChB_PresenceRacks.Checked
        definition.PresenceGrillage = ChB_PresenceGrillage.Checked
        definition.PresencePreparation = ChB_PresencePreparation.Checked
        definition.PileInRack = ChB_PileInRack.Checked
        definition.PileLayout = layout
        ' Every part's definition is copied into the support record, not only the one shown.
        ' CountSubPillars above holds the number of parts.
        For Each pair In working.Definitions
            result.Pillar.SetSupportInstance(SupportLayoutWorkingState.CloneDefinition(pair.Value))
        Next

        Dim bearings As New List(Of SubFermenters)()
        For column = 1 To DGV_SubFermenter.ColumnCount - 1
            ' A bearing's Number is its column, and NumberSubPillar is the part. A column whose
            ' row is still 0 is left out.
            Dim bearing As New SubFermenters With {.NumberPillar = numberPillar, .Number = column, .NumberSubPillar = group, .SharedPhysical = ChB_SharedBearing.Checked}
            SupportParameterGrid.ReadInto(DGV_SubFermenter, column, BearingRows, bearing)
            If bearing.NumberRow <> 0 Then bearings.Add(bearing)
        Next
        result.Bearings = bearings.ToArray()

        ' With racks unticked, Racks stays Nothing and the rack grid is not read.
        If ChB_PresenceRacks.Checked Then
            Dim racks As New List(Of RackPillar)()
            For column = 1 To DGV_Rack.ColumnCount - 1
                Dim rack As New RackPillar With {.NumberPillar = numberPillar, .Number = column, .NumberSubPillars = group, .FixedHeight = ChB_fixedHeightRack.Checked}
                SupportParameterGrid.ReadInto(DGV_Rack, column, RackRows, rack)
                Dim custom = Convert.ToString(SupportParameterGrid.Value(DGV_Rack, "customRack", column))
                If Not String.IsNullOrWhiteSpace(custom) Then
                    Dim definitionValue As BridgeCustomRackDefinition = Nothing
                    ' The cached custom rack is reused only when this column has one with the same
                    ' trimmed name. Otherwise the rack is loaded from the library and cached for
                    ' the column.
                    If Not working.CustomRacks.TryGetValue(column, definitionValue) OrElse definitionValue Is Nothing OrElse definitionValue.Name <> custom.Trim() Then
                        definitionValue = BridgeCustomRackLibrary.Load(custom.Trim())
                        working.CustomRacks(column) = definitionValue
                    End If
                    rack.RackType = RackPillar.TypeRack.Custom
                    rack.CustomGeometry = definitionValue
                End If
                racks.Add(rack)
            Next
            result.Racks = racks.ToArray()
        End If
        If ChB_PresenceGrillage.Checked Then
            result.Grillage = New GrillagePillar With {.NumberPillar = numberPillar, .Number = group}
            SupportParameterGrid.ReadInto(DGV_Grillage, 1, GrillageRows, result.Grillage)
            ' Only the interval layout writes its pile field diagrams into the grillage. A missing
            ' diagram becomes an empty string.
            If layout IsNot Nothing AndAlso layout.Mode = PileLayoutMode.ByIntervals Then
                result.Grillage.PileColumnFieldDiagram = If(layout.AlongAxis.DiagramMm, String.Empty)
                result.Grillage.PileRowsFieldDiagram = If(layout.AcrossAxis.DiagramMm, String.Empty)
            End If
        End If
        If ChB_PresencePreparation.Checked Then
            result.Preparation = New PreparationPillar With {.NumberPillar = numberPillar, .Number = group}
            SupportParameterGrid.ReadInto(DGV_Preparation, 1, PreparationRows, result.Preparation)
        End If
        ' Piles are read from every value column whatever the presence boxes show. Calculate and
        ' the plan builders decide what is used.
        Dim piles As New List(Of PilePillar)()
        For column = 1 To DGV_Piles.ColumnCount - 1
            Dim pile As New PilePillar With {.NumberPillar = numberPillar, .Number = column, .NumberSubPillars = group}
            SupportParameterGrid.ReadInto(DGV_Piles, column, PileRows, pile)
            piles.Add(pile)
        Next
        result.Piles = piles.ToArray()
        ' The derived form's elements are read last, once the support record and the shared parts
        ' exist.
        ReadOwnModels(result, group)
        Return result
    End Function

    ''' <summary>Checks every value grid of the form; the first wrong value throws its message.</summary>
    Protected Sub ValidateGrids()
        ' Searches the element tabs for every grid, including the derived form's grids, in control
        ' order.
        For Each grid In AllGrids(ElementTabs)
            ' A cell whose edit was refused keeps the user in it: its reason, else the number check's.
            If Not grid.EndEdit() AndAlso grid.CurrentCell IsNot Nothing Then
                Dim cell = grid.CurrentCell
                If cell.ErrorText.Length > 0 Then Throw New ArgumentException(cell.ErrorText)
                Dim number As Double
                SupportNumericInput.TryReadOptional(cell.EditedFormattedValue, Convert.ToString(cell.OwningRow.Tag), number)
            End If
            ' Every grid is checked as a whole after its edit has been ended. The first invalid
            ' value throws its message.
            SupportNumericInput.ValidateGrid(grid)
        Next
        Dim layout As PileLayoutDefinition = Nothing
        Dim errorText As String = Nothing
        ' The pile layout must pass the editor's own check and then the check against the presence
        ' boxes. Each failure throws its message as an ArgumentException.
        If Not PileLayoutEditor.TryCaptureValidated(ChB_PresenceGrillage.Checked, ChB_PileInRack.Checked, layout, errorText) Then Throw New ArgumentException(errorText)
        If Not PileLayoutValidation.TryValidateContext(layout, ChB_PresenceRacks.Checked, ChB_PresenceGrillage.Checked, ChB_PresencePreparation.Checked, ChB_PileInRack.Checked, errorText) Then Throw New ArgumentException(errorText)
        ' For an active V1 layout, the pile grid must match the layout. For the under-racks mode,
        ' the rack numbers are read from every rack value column first.
        If PileTemplateResolver.IsActiveV1(layout) Then
            Dim rackNumbers As IEnumerable(Of Integer) = Nothing
            If layout.Mode = PileLayoutMode.UnderRacks AndAlso Not PileLayoutGridAdapter.TryReadRackNumbers(DGV_Rack, DGV_Rack.ColumnCount - 1, rackNumbers, errorText) Then Throw New ArgumentException(errorText)
            If Not PileLayoutGridAdapter.TryValidateMatchingGrid(DGV_Piles, layout, rackNumbers, errorText) Then Throw New ArgumentException(errorText & " Нажмите «Применить к таблице».")
        End If
    End Sub

    ''' <summary>
    ''' Walks the control tree depth first. A grid inside a container is returned along with any
    ''' grids nested deeper.
    ''' </summary>
    Private Shared Iterator Function AllGrids(parent As Control) As IEnumerable(Of DataGridView)
        For Each child As Control In parent.Controls
            If TypeOf child Is DataGridView Then Yield DirectCast(child, DataGridView)
            If child.HasChildren Then
                For Each nested In AllGrids(child)
                    Yield nested
                Next
            End If
        Next
    End Function

    ''' <summary>
    ''' Writes the layout into the pile grid. The rack numbers are needed only for the under-racks
    ''' mode.
    ''' </summary>
    Private Sub ApplyPileLayout()
        Dim layout As PileLayoutDefinition = Nothing
        Dim errorText As String = Nothing
        If Not PileLayoutEditor.TryCaptureValidated(ChB_PresenceGrillage.Checked, ChB_PileInRack.Checked, layout, errorText) Then
            ShowFailure(errorText)
            Return
        End If
        Dim rackNumbers As IEnumerable(Of Integer) = Nothing
        If layout IsNot Nothing AndAlso layout.Mode = PileLayoutMode.UnderRacks AndAlso Not PileLayoutGridAdapter.TryReadRackNumbers(DGV_Rack, DGV_Rack.ColumnCount - 1, rackNumbers, errorText) Then
            ShowFailure(errorText)
            Return
        End If
        ' A failed apply with no message does not stop here and still schedules a preview. Only a
        ' failure with a message is shown.
        If Not PileLayoutGridAdapter.TryApply(DGV_Piles, layout, rackNumbers, errorText) AndAlso errorText IsNot Nothing Then
            ShowFailure(errorText)
            Return
        End If
        SchedulePreview()
    End Sub

    ''' <summary>
    ''' The alignment is looked up by the bridge's alignment name. The surfaces are set up from the
    ''' structure or from the form, depending on the surface box.
    ''' </summary>
    Protected Function NewProjectBridge() As ProjectBridge
        Dim alignment = RopExample1.RopExample1Module.RequireAlignment(bridge.AlignmentName)
        Dim result As New ProjectBridge With {.BridgeModel = entry.Root.Arrangement, .ActivDocument = entry.Root.Drawing, .ProjectAlignment = alignment}
        BridgeRotationService.ConfigureSupportSurfaces(result, bridgeAxis.IdStructure, bridge, ChB_SurfaceFromStructure.Checked)
        Return result
    End Function

    ''' <summary>Calculates the models of the shown sub-support without drawing them.</summary>
    Private Function Calculate(pb As ProjectBridge) As SupportPillarModels
        ' The new dictionary holds the same lists as objects. Adding or removing keys during
        ' Placement leaves objects unchanged.
        Dim models = ReadModels()
        Dim items = New Dictionary(Of StructureElement.typeObject, List(Of StructureElement))(objects)
        Placement(pb, models, items)
        ' With an active V1 layout, the grid piles are replaced by the calculated field. The
        ' calculator uses the cap's position, the grillage and the racks keyed by number, and the
        ' field is flattened row by row. With racks off, the rack dictionary is empty, and two
        ' racks with the same number make ToDictionary throw.
        If PileTemplateResolver.IsActiveV1(models.Pillar.PileLayout) Then
            Dim racks = If(models.Racks, Array.Empty(Of RackPillar)()).ToDictionary(Function(item) item.Number)
            Dim grid = PileLayoutCalculator.Calculate(models.Pillar.PileLayout, models.Cap._elementBridgePoint, models.Grillage, models.Grillage IsNot Nothing, racks, models.Pillar.PileInRack, models.Piles)
            models.Piles = grid.SelectMany(Function(row) row.Value.Values).ToArray()
        End If
        Return models
    End Function
#End Region

#Region "Preview"
    ''' <summary>
    ''' Calculates the shown sub-support and draws its front and side sections and its pile plan;
    ''' quiet runs (while editing) only report in the status line.
    ''' </summary>
    Protected Sub RunPreview(quiet As Boolean)
        ' Returns while grids are being filled, before a support is selected and before a
        ' structure is chosen.
        If loading OrElse working Is Nothing OrElse bridge Is Nothing Then Return
        Try
            Dim pb = NewProjectBridge()
            Dim models = Calculate(pb)
            ' Stored before any later step can throw, so the dialogs that need calculated models
            ' can still use them.
            calculated = models
            Dim plan = BuildPlan(models, True)
            Dim group = working.SelectedGroup
            ' The frame follows the support axis line when the axis entity is a line. Otherwise it
            ' follows the cap's own axis from start to end.
            Dim axisLine = TryCast(If(pillarAxis Is Nothing, Nothing, pillarAxis.DWGEntity), DwgLine)
            Dim capStart = models.Cap._elementBridgePoint.StartAxisPoint
            Dim capEnd = models.Cap._elementBridgePoint.EndAxisPoint
            Dim capLine As New DwgLine() With {.StartPoint = capStart, .EndPoint = capEnd}
            ' The scope is keyed by the structure and by the support's element id. When the
            ' support has none, a generated key is used, for example "support-3".
            Dim scope As New DrawingCore.SupportScope(bridgeAxis.IdStructure, If(pillarAxis Is Nothing OrElse String.IsNullOrWhiteSpace(pillarAxis.IdElement), "support-" & numberPillar.ToString(CultureInfo.InvariantCulture), pillarAxis.IdElement))
            Dim source = CaptureFront(scope, group, SupportFrontCaptureBuilder.CreateFrame(If(axisLine, capLine)), models)
            If Not source.IsReady Then Throw New InvalidOperationException(source.FailureMessage)
            ' Piles are appended only when there are some and EffectivePiles keeps them for this
            ' support.
            If models.Piles IsNot Nothing AndAlso models.Piles.Length > 0 AndAlso SupportRelayoutReconciler.EffectivePiles(models.Pillar, models.Grillage, models.Piles) IsNot Nothing Then
                source = SupportFrontCaptureBuilder.AppendPiles(source, models.Piles, PileDocument(models.Pillar.PileLayout), models.Pillar.PileLayout)
            End If
            ' The new section builds on the previous one and becomes the previous one for the next
            ' run.
            Dim section = SupportSectionPreviewState.Create(source, capStart.Pos, capEnd.Pos, models.Racks, previousSection)
            previousSection = section
            Dim snapshot = section.Snapshot(Nothing)
            ' Each part keeps its last snapshot. The pile plan is drawn from all parts' snapshots,
            ' so in dual mode it also shows the other part as last previewed.
            working.PreviewSnapshots(group) = snapshot
            Dim front As New SupportPreviewScene()
            front.AppendFrom(snapshot.Front)
            Dim projector As New SupportPreviewProjector(section.Frame)
            ' The project and ground surfaces are drawn along the cap line into the front view
            ' only.
            SupportPreviewBuilder.AddSurface(front, pb.ProjectSurface, capLine, 0, 0, SupportPreviewElementKind.ProjectSurface, projector, group)
            SupportPreviewBuilder.AddSurface(front, pb.EgSurface, capLine, 0, 0, SupportPreviewElementKind.EarthSurface, projector, group)
            FrontPanel.ShowScene(front)
            SidePanel.ShowScene(snapshot.Left)
            PilePanel.ShowScene(SupportSectionPreviewState.BuildPlan(working.PreviewSnapshots.Values.Where(Function(item) item IsNot Nothing).Select(Function(item) item.Section)))
            ' An invalid plan does not stop the preview. Its failure is shown as a warning in the
            ' status line.
            If plan.IsValid Then
                ShowStatus("Опора №" & numberPillar & ": расчёт выполнен.")
            Else
                ShowStatus(plan.Failure, True)
            End If
        Catch ex As Exception
            ' Every preview panel shows the error. A quiet run only warns in the status line,
            ' while a Calculate click also opens a message box.
            FrontPanel.ShowMessage(ex.Message)
            SidePanel.ShowMessage(ex.Message)
            PilePanel.ShowMessage(ex.Message)
            If quiet Then ShowStatus(ex.Message, True) Else ShowFailure(ex.Message)
        End Try
    End Sub
#End Region

#Region "Dialogs of the tabs"
    ''' <summary>
    ''' Copies each row of column 1 into every other bearing column. The span and row rows are
    ''' skipped, so each column keeps the beam end it belongs to.
    ''' </summary>
    Private Sub FillBearingsFromFirst()
        For Each row As DataGridViewRow In DGV_SubFermenter.Rows
            Dim tag = Convert.ToString(row.Tag)
            If tag = "numberProlet" OrElse tag = "numberRow" Then Continue For
            For column = 2 To DGV_SubFermenter.ColumnCount - 1
                row.Cells(column).Value = row.Cells(1).Value
            Next
        Next
    End Sub

    ''' <summary>
    ''' Falls back to column 1 when no cell is current or the caption column is.
    ''' </summary>
    Private Function CurrentBearingColumn() As Integer
        Dim cell = DGV_SubFermenter.CurrentCell
        Return If(cell Is Nothing OrElse cell.ColumnIndex < 1, 1, cell.ColumnIndex)
    End Function

    ''' <summary>
    ''' Returns an empty list when there are no objects or no beam axes, so the resolvers always get
    ''' a list.
    ''' </summary>
    Private Function BeamAxes() As List(Of StructureElement)
        Dim items As List(Of StructureElement) = Nothing
        If objects Is Nothing OrElse Not objects.TryGetValue(StructureElement.typeObject.axisBeam, items) Then Return New List(Of StructureElement)()
        Return items
    End Function

    ''' <summary>
    ''' The dialog opens on the current column's beam end, found by span and row. It shows the
    ''' column's length (0.6 when none can be read) and its Y offset, and on OK writes both back to
    ''' that column.
    ''' </summary>
    Private Sub EditBearingLength()
        Dim column = CurrentBearingColumn()
        Dim span = CInt(SupportParameterGrid.Number(DGV_SubFermenter, "numberProlet", column))
        Dim row = CInt(SupportParameterGrid.Number(DGV_SubFermenter, "numberRow", column))
        Dim beamEnd = SupportBearingInputGeometry.ResolveBeamEnd(BeamAxes(), numberPillar, span, row)
        Using dialog As New SupportBearingLengthDialog(SupportParameterGrid.Number(DGV_SubFermenter, "lenght", column, 0.6), SupportBearingGrid.Read(DGV_SubFermenter, "offsetY", column), beamEnd)
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            SupportParameterGrid.SetValue(DGV_SubFermenter, "lenght", column, dialog.BearingLength)
            SupportParameterGrid.SetValue(DGV_SubFermenter, "offsetY", column, dialog.OffsetY)
        End Using
    End Sub

    Private Sub EditBearingHeight()
        Dim column = CurrentBearingColumn()
        ' The bearing's edge height (0.15 when none can be read) is edited together with the cap's
        ' ridge rise. Only the height is written back.
        Using dialog As New SupportBearingHeightDialog(SupportParameterGrid.Number(DGV_SubFermenter, "height", column, 0.15), CapDrain())
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            SupportParameterGrid.SetValue(DGV_SubFermenter, "height", column, dialog.EdgeHeight)
        End Using
    End Sub

    ''' <summary>The ridge rise of the cap top, metres (the heightDrain row of the cap grid).</summary>
    Private Function CapDrain() As Double
        ' CapGrid must already be set by the derived form's AddOwnTabs.
        Return SupportParameterGrid.Number(CapGrid, "heightDrain", 1)
    End Function

    ''' <summary>One pad under both spans of each row; needs a calculated cap.</summary>
    Private Sub EditSharedBearing()
        ' Runs a loud preview first when nothing has been calculated yet. If that also fails, it
        ' stops without a further message.
        If calculated Is Nothing Then RunPreview(False)
        If calculated Is Nothing Then Return
        Dim pairs As New Dictionary(Of Integer, SupportBearingBeamPair)()
        Dim seeds As New List(Of SubFermenters)()
        ' Takes one seed bearing per beam row from the span before the support, and resolves the
        ' beam pair of each of those rows.
        For Each bearing In calculated.Bearings.Where(Function(item) item.NumberProlet = numberPillar - 1)
            If pairs.ContainsKey(bearing.NumberRow) Then Continue For
            pairs(bearing.NumberRow) = SupportBearingInputGeometry.ResolveBeamPair(BeamAxes(), numberPillar, bearing.NumberRow)
            seeds.Add(bearing)
        Next
        ' The message shows through ToolButton. Without a bearing on the previous span, no shared
        ' pad can be offered.
        If seeds.Count = 0 Then Throw New InvalidOperationException("На опору не опираются балки двух пролётов.")
        Dim capStart = calculated.Cap._elementBridgePoint.StartAxisPoint.Pos
        Dim capEnd = calculated.Cap._elementBridgePoint.EndAxisPoint.Pos
        ' The dialog refuses any width or length that is not positive. Its suggestion places each
        ' pad between the two bearing points of its row on the cap axis.
        Using dialog As New SupportSharedBearingDialog(seeds.ToArray(), pairs, capStart, capEnd, False, True,
                                                       Function(values) If(values.Any(Function(item) item.Width <= 0 OrElse item.Lenght <= 0), "Размеры должны быть положительными.", Nothing),
                                                       Function(along, across) seeds.Select(Function(seed) SupportBearingInputGeometry.SuggestShared(pairs(seed.NumberRow).Previous.BearingPoint, pairs(seed.NumberRow).Next.BearingPoint, capStart, capEnd, 0, 0, seed.OffsetX, seed.OffsetY, along, across)).ToArray())
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            ChB_SharedBearing.Checked = True
            ' Each returned pad is written to every bearing column with its row. Both spans'
            ' bearings of that row therefore get the same size and offsets.
            For Each value In dialog.Values
                For column = 1 To DGV_SubFermenter.ColumnCount - 1
                    If CInt(SupportParameterGrid.Number(DGV_SubFermenter, "numberRow", column)) <> value.NumberRow Then Continue For
                    SupportParameterGrid.SetValue(DGV_SubFermenter, "width", column, value.Width)
                    SupportParameterGrid.SetValue(DGV_SubFermenter, "lenght", column, value.Lenght)
                    SupportParameterGrid.SetValue(DGV_SubFermenter, "offsetX", column, value.OffsetX)
                    SupportParameterGrid.SetValue(DGV_SubFermenter, "offsetY", column, value.OffsetY)
                Next
            Next
        End Using
    End Sub

    ''' <summary>Lays the racks out by a dimension chain along the calculated cap.</summary>
    Private Sub EditRackLayout()
        ' Always recalculates loudly first, so the chain reflects the current grids.
        RunPreview(False)
        If calculated Is Nothing OrElse calculated.Racks Is Nothing OrElse calculated.Racks.Length = 0 Then Throw New InvalidOperationException("Сначала рассчитайте хотя бы одну стойку.")
        Dim models = calculated
        Dim cap = models.Cap
        ' The cap length in metres, measured between its axis start and end.
        Dim span = (cap._elementBridgePoint.EndAxisPoint.Pos - cap._elementBridgePoint.StartAxisPoint.Pos).Length
        Dim rigelCap = TryCast(cap, RigelPillar)
        Dim nozzleCap = TryCast(cap, NozzlePillar)
        Dim left = If(rigelCap IsNot Nothing, rigelCap.OffsetLeftRack, nozzleCap.OffsetLeftRack)
        Dim right = If(rigelCap IsNot Nothing, rigelCap.OffsetRightRack, nozzleCap.OffsetRightRack)
        ' The chain gives the distances in millimetres between the cap start, each rack station
        ' and the cap end, joined with "+". For a 10 m cap with racks at 2.5 m and 7.5 m it reads
        ' "2500+5000+2500".
        Dim chain = String.Join("+", (New Double() {0}).Concat(models.Racks.Select(Function(rack) Station(cap, rack))).Concat(New Double() {span}).
            Zip((New Double() {0}).Concat(models.Racks.Select(Function(rack) Station(cap, rack))).Concat(New Double() {span}).Skip(1), Function(a, b) ((b - a) * 1000).ToString("0.###", CultureInfo.InvariantCulture)))
        ' Chooses the planner overload for a rigel cap, and the nozzle overload otherwise.
        Dim planner As Func(Of SupportRackLayoutChain, Double?, Double?, SupportRackLayoutPlan) =
            Function(value, l, r)
                If rigelCap IsNot Nothing Then Return SupportRackLayoutCalculator.CreatePlan(rigelCap, models.Racks, models.Grillage, value, l, r)
                Return SupportRackLayoutCalculator.CreatePlan(nozzleCap, models.Racks, models.Grillage, value, l, r)
            End Function
        Dim apply As Func(Of SupportRackLayoutPlan, Boolean) =
            Function(plan)
                ' The grids are captured before the plan is written. If writing throws, they are
                ' restored and the dialog is told the plan was not applied.
                Dim mementos = SupportGridMemento.CaptureAll(ElementTabs)
                Try
                    ' Writing is done under loading so the grid edits schedule nothing. The
                    ' preview then runs once, quietly, with the new layout.
                    loading = True
                    NUpD_CountRack.Value = Math.Min(NUpD_CountRack.Maximum, plan.Racks.Count)
                    SupportGridMemento.WriteRackPlan(DGV_Rack, plan)
                    If plan.LeftFaceClearance.HasValue Then SetCapClearance("offsetLeftRack", plan.LeftFaceClearance.Value)
                    If plan.RightFaceClearance.HasValue Then SetCapClearance("offsetRightRack", plan.RightFaceClearance.Value)
                    loading = False
                    RunPreview(True)
                    Return True
                Catch ex As Exception
                    For Each memento In mementos
                        memento.Restore()
                    Next
                    loading = False
                    Return False
                End Try
            End Function
        Using dialog As New SupportRackLayoutDialog(chain, span, left, right, planner, apply)
            dialog.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Projects a rack's centre onto the cap's axis and returns its distance along the axis from
    ''' the cap start, in metres. The rack's raw layout centre is used when it has one. For a cap
    ''' from (0,0) to (10,0), a rack at (2.5, 0.3) gives 2.5.
    ''' </summary>
    Private Shared Function Station(cap As PillarElement, rack As RackPillar) As Double
        Dim start = cap._elementBridgePoint.StartAxisPoint.Pos
        Dim unit = cap._elementBridgePoint.EndAxisPoint.Pos - start
        unit /= unit.Length
        Dim center = If(rack.LayoutRawCenter, rack._elementBridgePoint.CenterTopPoint.Pos)
        Return (center - start).X * unit.X + (center - start).Y * unit.Y
    End Function

    ''' <summary>Writes a face clearance of the racks into the cap grid of the form.</summary>
    Private Sub SetCapClearance(tag As String, value As Double)
        ' The clearance goes into column 1 of the cap grid under the same tag the cap row uses.
        SupportParameterGrid.SetValue(CapGrid, tag, 1, value)
    End Sub
#End Region

#Region "Placement"
    ''' <summary>
    ''' Checks the values, then for each sub-support calculates and draws it through ProjectBridge
    ''' and removes what the relayout plan no longer needs. A failure restores the model.
    ''' </summary>
    Private Sub AcceptSupport()
        ' Does nothing except report when no support or bridge is selected.
        If working Is Nothing OrElse bridge Is Nothing Then
            ShowFailure("Не выбрана опора.")
            Return
        End If
        Try
            ' Saves the part on screen before switching parts. ShowGroup then shows each part in
            ' turn, so ValidateGrids checks that part's own values. Only ArgumentException is
            ' caught here.
            SaveCurrentDraft()
            ' Each part's values are checked before the model is touched.
            For Each number In working.Definitions.Keys.OrderBy(Function(item) item).ToList()
                ShowGroup(number)
                ValidateGrids()
            Next
        Catch ex As ArgumentException
            ShowFailure(ex.Message)
            Return
        End Try
        Dim root = entry.Root
        Using snapshot As New MemoryStream()
            ' The whole model is saved to memory first. Any failure from here on reloads this
            ' copy, so a half-placed support is not left behind.
            root.NativeSaveToStream(snapshot)
            Try
                ' The bridge's parameters, including the chosen ground, are saved into the
                ' structure's axis record before anything is drawn.
                bridgeAxis.KeyParameter = Newtonsoft.Json.JsonConvert.SerializeObject(bridge)
                If Not FuncXRecords.setXRecords(bridgeAxis.DWGEntity, StructureElement.tableXRecords.PROJECT_STRUCTURES, bridgeAxis, "") Then Throw New InvalidOperationException("Не удалось сохранить параметры сооружения.")
                Dim pb = NewProjectBridge()
                Dim mode = If(working.Definitions.Count >= 2, SupportLayoutMode.DualIndependent, SupportLayoutMode.SingleFullWidth)
                Dim lastPillar As Pillar = Nothing
                For Each number In working.Definitions.Keys.OrderBy(Function(item) item).ToList()
                    ShowGroup(number)
                    ' Objects and the support axis are read again for each part, because drawing
                    ' the previous part changed the drawing.
                    objects = bridge.getBridgeObjects(bridgeAxis.DWGEntity)
                    pillarAxis = Pillar.getAxisPillar(objects, numberPillar)
                    Dim models = ReadModels()
                    lastPillar = models.Pillar
                    Placement(pb, models, objects)
                    ' The final plan is built from the same models that Placement calculated. An
                    ' invalid plan throws and triggers the rollback.
                    Dim plan = BuildPlan(models, False)
                    If Not plan.IsValid Then Throw New InvalidOperationException(plan.Failure)
                    Dim before = objects
                    Dim items = SupportRelayoutReconciler.CreateWorkingDictionary(objects, plan, Kind)
                    Using BridgeAppearanceRebuildScope.Begin(bridgeAxis.DWGEntity)
                        Drawing(pb, models, items)
                    End Using
                    ' The state before and after drawing is compared against the plan, so the
                    ' reconciler can remove what the plan no longer needs.
                    Dim after = bridge.getBridgeObjects(bridgeAxis.DWGEntity)
                    Dim failure As String = Nothing
                    If Not SupportRelayoutReconciler.Reconcile(root.Drawing, before, after, plan, Kind, failure) Then Throw New InvalidOperationException(failure)
                Next
                objects = bridge.getBridgeObjects(bridgeAxis.DWGEntity)
                ' The last part's support record and the layout mode decide which sub-support
                ' numbers to retire. Before and after are both the freshly read objects.
                Dim retired = SupportLayoutPolicy.SupportNumbersToRetire(lastPillar, mode, True)
                If retired.Count > 0 Then
                    Dim retirement = SupportRelayoutReconciler.BuildRetirementPlan(bridgeAxis.IdStructure, numberPillar, retired)
                    Dim failure As String = Nothing
                    If Not SupportRelayoutReconciler.Reconcile(root.Drawing, objects, objects, retirement, Kind, failure) Then Throw New InvalidOperationException(failure)
                End If
                ' The open pier window gets the support's models once the parts the new layout drops have left the drawing.
                ProjectBridge.ResendPierWindow(pillarAxis, pb.ProjectSurface, pb.EgSurface)
                ' The support record is stored last, after every part has been drawn, so it points
                ' to the axis record as it now stands.
                StorePillar(lastPillar)
                BridgeModelSettingsStore.GetSettings(root.Arrangement).EarthSurfaceRelativePath = bridge.EarthSurfaceName
                root.Modified = True
                ' The form closes with OK only when every step succeeded.
                boolShow = False
                DialogResult = DialogResult.OK
                Close()
            Catch ex As Exception
                ' Rewinds the saved copy and reloads it. The plan layer is bound to the reloaded
                ' model, and objects is read again so the form matches the restored drawing.
                snapshot.Position = 0
                root.NativeLoadFromStream(snapshot)
                BridgePlanCompoundLayer.RebindModel(root)
                objects = bridge.getBridgeObjects(bridgeAxis.DWGEntity)
                ShowFailure(ex.Message)
            End Try
        End Using
    End Sub

    ''' <summary>Shows the stored values of a sub-support in the tabs.</summary>
    Private Sub ShowGroup(number As Integer)
        ' Showing the part already on screen changes nothing. Otherwise the current part is saved
        ' before the next part is restored under loading.
        If working.SelectedGroup = number Then Return
        SaveCurrentDraft()
        working.SelectedGroup = number
        loading = True
        Try
            RestoreGroup(number)
            SupportSectionSelector.SelectedItem = number
        Finally
            loading = False
        End Try
    End Sub

    ''' <summary>Keeps the support options (flags, sub-supports, pile layout) in the support axis record.</summary>
    Private Sub StorePillar(value As Pillar)
        ' The axis record is read again from the drawing after placement. A missing record or a
        ' missing support leaves the drawing unchanged.
        Dim axisRecord = Pillar.getAxisPillar(bridge.getBridgeObjects(bridgeAxis.DWGEntity), numberPillar)
        If axisRecord Is Nothing OrElse value Is Nothing Then Return
        ' The number of parts is taken from the working state, and the support is then saved as
        ' JSON into its axis record.
        value.CountSubPillars = working.Definitions.Count
        axisRecord.KeyParameter = Newtonsoft.Json.JsonConvert.SerializeObject(value)
        FuncXRecords.setXRecords(axisRecord.DWGEntity, StructureElement.tableXRecords.PROJECT_STRUCTURES, axisRecord, Nothing)
    End Sub

    Protected Function RequirePillarAxis() As StructureElement
        If pillarAxis Is Nothing Then Throw New InvalidOperationException("Не найдена ось опоры №" & numberPillar & ".")
        Return pillarAxis
    End Function

    ''' <summary>The support axis record as placement reads it: with the options now in the form, saved to the drawing on acceptance.</summary>
    Protected Function PlacementAxis(models As SupportPillarModels) As StructureElement
        ' Placement reads a copy of the axis record whose parameters are the form's current
        ' support as JSON. The drawing's record is changed only by StorePillar.
        Return SupportFormState.CloneElementForCalculation(RequirePillarAxis(), Newtonsoft.Json.JsonConvert.SerializeObject(models.Pillar))
    End Function
#End Region

    ''' <summary>The options of sub-support number (beam rows, flags, pile layout).</summary>
    Protected Function Definition(number As Integer) As SupportInstanceDefinition
        ' Throws for a number that working.Definitions does not hold.
        Return working.Definitions(number)
    End Function

    ''' <summary>The element models of the library (TLC files) for a model choice.</summary>
    Protected Shared Function ElementModelNames() As Object()
        ' Unlike PileModelNames, this returns an empty list when the folder is missing. Any name
        ' containing "pile", in any case, is left out.
        Dim folder = Path.Combine(RopExample1.RopExample1Module.DesignBridgeFolder, "Models")
        If Not Directory.Exists(folder) Then Return Array.Empty(Of Object)()
        Return Directory.GetFiles(folder, "*.tlc").Select(AddressOf Path.GetFileName).
            Where(Function(name) name.IndexOf("pile", StringComparison.OrdinalIgnoreCase) < 0).Cast(Of Object)().ToArray()
    End Function

    Protected Sub ShowStatus(text As String, Optional warning As Boolean = False)
        StatusLabel.Text = text
        ' Warnings show in firebrick, and other messages in the style's text colour.
        StatusLabel.ForeColor = If(warning, Color.Firebrick, BridgeModernDialogStyle.TextColor)
    End Sub

    ''' <summary>A refused value or step: shown in the status line and in a message.</summary>
    Protected Sub ShowFailure(text As String)
        ShowStatus(text, True)
        ' Shows the message box owned by this window, with the window's title.
        MessageBox.Show(Me, text, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' The context is loaded once the window is shown, so its failure messages appear over the
        ' open window.
        LoadContext()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The preview timer is released with the form, so no tick can run after the form is
        ' disposed.
        If disposing Then previewTimer.Dispose()
        MyBase.Dispose(disposing)
        ' The fonts go after the controls that draw with them (Mono recreates handles while disposing).
        If disposing Then modernStyle.Dispose()
    End Sub
End Class
