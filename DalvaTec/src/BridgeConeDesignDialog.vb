' Holds the standard-cone half of the cone design dialog: a per-cone store of field texts, and the
' tab pages and handlers that edit it. InitializeStandardEditorState starts from the context's
' stored state, then uses EnsureStandardConeState to give every cone in working an entry. Entries
' that are missing are filled from the cone's numeric parameters through StandardFormat. The
' Create…Tab functions lay out controls that must already exist. AddStandardPreviewHandlers then
' attaches change handlers to them. EditorState hands the store back to callers, and in the
' standard workflow it first flushes the current control values into it.
Imports System.ComponentModel
Imports System.Globalization

Partial Public NotInheritable Class BridgeConeDesignDialog
    Inherits Form

    ''' <summary>
    ''' Per-cone field texts keyed by cone id, with a null id stored under the empty key. It is
    ''' rebuilt by InitializeStandardEditorState, and callers only ever receive a Clone of it.
    ''' </summary>
    Private standardEditorState As BridgeConeStandardEditorState
    Private standardTierRows As BindingList(Of BridgeConeStandardTierEditorRow)
    ''' <summary>
    ''' Supplies the starting editor state, the workflow flag and the help note that the
    ''' specification tab shows.
    ''' </summary>
    Private ReadOnly context As BridgeConeDesignDialogContext
    ''' <summary>
    ''' Its Cones decide which entries InitializeStandardEditorState creates, so it must be assigned
    ''' before that method runs.
    ''' </summary>
    Private working As BridgeConeDesignParameters
    Private draftValue As BridgeConeDesignParameters
    Private requestValue As BridgeDeckDialogRequest
    Private requestedStairPlacementValue As Boolean
    Private requestedStairConeIdValue As String
    Private requestedStairIdValue As String
    Private requestedRoadTransitionCadValue As Boolean
    Private requestedRoadTransitionConeIdValue As String
    Private requestedRoadTransitionRequestValue As BridgeConeRoadTransitionCadRequest
    Private requestedRoadTransitionEditorStateValue As BridgeConeRoadTransitionEditorState
    Private reopenStairConeId As String
    Private reopenStairId As String
    Private reopenRoadTransitionConeId As String
    Private reopenRoadTransitionEditorState As BridgeConeRoadTransitionEditorState
    Private bindingTargets As Boolean
    Private loadingControls As Boolean

    ''' <summary>
    ''' In the standard workflow, SaveCurrentStandardRawState runs before the Clone so that the
    ''' returned state includes text the user is still typing, not just the last saved values.
    ''' </summary>
    Friend ReadOnly Property EditorState() As BridgeConeStandardEditorState
        Get
            If context.IsStandardWorkflow Then SaveCurrentStandardRawState()
            Return BridgeConeStandardEditorState.Clone(standardEditorState)
        End Get
    End Property

    ''' <summary>
    ''' Replaces any earlier store outright. Entries the context already holds are kept as they are,
    ''' and only cones with no entry are seeded from their parameters.
    ''' </summary>
    Private Sub InitializeStandardEditorState()
        standardEditorState = BridgeConeStandardEditorState.Clone(context.EditorState)
        For Each cone As BridgeConeEndDesignParameters In working.Cones
            EnsureStandardConeState(cone)
        Next
    End Sub

    ''' <summary>
    ''' Returns the entry for a cone and creates it if needed. An existing entry is reused and only
    ''' gets an empty LowerTiers list if that list is null. A new entry is filled from the model
    ''' only when both StandardDesign and StandardReference are present; otherwise it stays with its
    ''' defaults. The new entry is stored even when it is blank, so later calls return that same
    ''' object.
    ''' </summary>
    Private Function EnsureStandardConeState(cone As BridgeConeEndDesignParameters) As BridgeConeStandardConeEditorState
        ' A null id maps to the empty key, so every cone without an id shares one entry.
        Dim key As String = If(cone.Id, String.Empty)
        Dim state As BridgeConeStandardConeEditorState = Nothing
        If standardEditorState.Cones.TryGetValue(key, state) Then
            If state.LowerTiers Is Nothing Then state.LowerTiers = New List(Of BridgeConeStandardTierEditorRow)()
            Return state
        End If
        state = New BridgeConeStandardConeEditorState()
        ' Fields are read from both objects below, so a cone missing either one gets no values at
        ' all rather than a partly filled state.
        If cone.StandardDesign IsNot Nothing AndAlso cone.StandardReference IsNot Nothing Then
            state.UpperTierHeight = StandardFormat(cone.StandardDesign.UpperTierHeight)
            state.MinimumEmbankmentWidth = StandardFormat(cone.StandardDesign.MinimumEmbankmentWidth)
            state.AbutmentWidth = StandardFormat(cone.StandardDesign.AbutmentWidth)
            state.SideSlope = StandardFormat(cone.StandardDesign.SideSlope)
            state.UpperFrontSlope = StandardFormat(cone.StandardDesign.UpperFrontSlope)
            state.MinimumProjection = StandardFormat(cone.StandardDesign.MinimumProjection)
            state.ApproachLength = StandardFormat(cone.ApproachLength)
            Dim extension As BridgeConeStandardSideExtensionParameters = cone.StandardSideExtension
            ' The enabled flag follows only whether the extension object exists. When it does not,
            ' the four extent texts keep their default values.
            state.SideExtensionEnabled = extension IsNot Nothing
            If extension IsNot Nothing Then
                state.LeftExtent = StandardFormat(extension.LeftExtent)
                state.RightExtent = StandardFormat(extension.RightExtent)
                state.LeftReserveLength = StandardFormat(extension.LeftReserveLength)
                state.RightReserveLength = StandardFormat(extension.RightReserveLength)
            End If
            state.AxisX = StandardFormat(cone.StandardReference.AxisX)
            state.CenterY = StandardFormat(cone.StandardReference.CenterY)
            state.UpperEarthCrestElevation = StandardFormat(cone.StandardReference.UpperEarthCrestElevation)
            state.GroundElevation = StandardFormat(cone.GroundElevation)
            ' A null tier list adds no rows. Otherwise each tier becomes one grid row, in the same
            ' order as the list.
            If cone.StandardDesign.LowerTiers IsNot Nothing Then
                For Each tier As BridgeConeStandardTierParameters In cone.StandardDesign.LowerTiers
                    state.LowerTiers.Add(New BridgeConeStandardTierEditorRow() With {.StandardTierHeight = StandardFormat(tier.Height), .StandardTierFrontSlope = StandardFormat(tier.FrontSlope)})
                Next
            End If
        End If
        standardEditorState.Cones(key) = state
        Return state
    End Function

    ''' <summary>
    ''' Turns a number into field text. NaN and either infinity give an empty string, so the field
    ''' shows blank. Other values use the "R" round-trip format with the invariant culture, so 1.5
    ''' becomes "1.5" even where the current culture writes a decimal comma, and parsing the text
    ''' back gives the same Double.
    ''' </summary>
    Private Shared Function StandardFormat(value As Double) As String
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then Return String.Empty
        Return value.ToString("R", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Builds the specification tab: an optional help note, six numeric fields, and a final row
    ''' holding the rounding-digit selector and the round button. The button is styled and given its
    ''' handler and tooltip before the minimum-projection field is added, but the rounding row is
    ''' still appended after all the fields.
    ''' </summary>
    Private Function CreateStandardSpecificationTab() As TabPage
        Dim tab As TabPage = New TabPage("Типовой конус") With {.BackColor = BridgeModernDialogStyle.CardColor}
        Dim layout As TableLayoutPanel = FormLayout()
        layout.Name = "standardSpecificationLayout"
        AddStandardHelp(layout, context.StandardInitializationNote)
        AddField(layout, "Высота верхнего яруса h', м", standardUpperTierHeight)
        AddField(layout, "Минимальная ширина насыпи Pmin, м", standardMinimumEmbankmentWidth)
        AddField(layout, "Ширина устоя T, м", standardAbutmentWidth)
        AddField(layout, "Боковой откос 1:m", standardSideSlope)
        AddField(layout, "Торцевой откос 1:n", standardUpperFrontSlope)
        standardRoundingDigits.Items.AddRange(New Object() {"1", "2", "3", "4"})
        ' Index 2 of the items "1" to "4" preselects three digits.
        standardRoundingDigits.SelectedIndex = 2
        modernStyle.ConfigureButton(standardRoundButton, False)
        AddHandler standardRoundButton.Click, AddressOf RoundStandardButtonClick
        contentToolTip.SetToolTip(standardRoundButton, "Округлить только числовые параметры текущего выбранного типового конуса. Слои, шаги сетки, лестницы и принадлежности не изменяются.")
        AddField(layout, "Минимальная проекция gmin, м", standardMinimumProjection)
        ' The panel height of 34 matches the absolute row height added below, so the selector and
        ' button are not clipped.
        Dim roundingPanel As FlowLayoutPanel = New FlowLayoutPanel() With {.Dock = DockStyle.Top, .AutoSize = False, .Height = 34, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False, .Margin = Padding.Empty, .Padding = Padding.Empty}
        roundingPanel.Controls.Add(New Label() With {.Text = "Округление:", .AutoSize = True, .Margin = New Padding(3, 7, 8, 3), .TextAlign = ContentAlignment.MiddleLeft})
        roundingPanel.Controls.Add(standardRoundingDigits)
        roundingPanel.Controls.Add(standardRoundButton)
        ' Appends a row: the current RowCount becomes the new row index, then the count and a
        ' matching style are added. The panel spans both label and field columns.
        Dim roundingRow As Integer = layout.RowCount
        layout.RowCount += 1
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        layout.Controls.Add(roundingPanel, 0, roundingRow)
        layout.SetColumnSpan(roundingPanel, 2)
        ' Wrapping the layout in an auto-scrolling panel keeps every field reachable when the tab
        ' is shorter than the form.
        Dim scroll As Panel = New Panel() With {.Name = "standardSpecificationPanel", .Dock = DockStyle.Fill, .AutoScroll = True}
        scroll.Controls.Add(layout)
        tab.Controls.Add(scroll)
        Return tab
    End Function

    ''' <summary>
    ''' Builds the tab of the cone's placement values: approach length, X axis, Y centre and crest
    ''' elevation, followed by a help note.
    ''' </summary>
    Private Function CreateStandardReferenceTab() As TabPage
        Dim tab As TabPage = New TabPage("Привязка") With {.BackColor = BridgeModernDialogStyle.CardColor}
        Dim layout As TableLayoutPanel = FormLayout()
        layout.Name = "standardReferenceLayout"
        AddField(layout, "Длина ядра к подходу, м", standardApproachLength)
        AddField(layout, "Ось X, м", standardAxisX)
        AddField(layout, "Центр Y, м", standardCenterY)
        AddField(layout, "Отметка верхней земляной бровки, м", standardUpperEarthCrestElevation)
        AddStandardHelp(layout, "+X — к подходу, +Y — вправо. Начальные X/Y/Z вычислены по модели один раз и редактируемы; живой перепривязки и пересчёта h' нет. Z — абсолютная горизонтальная земляная бровка от минимальной отметки внешней грани; на наклонной насадке это консервативное предложение, не точное прилегание.")
        Dim scroll As Panel = New Panel() With {.Name = "standardReferencePanel", .Dock = DockStyle.Fill, .AutoScroll = True}
        scroll.Controls.Add(layout)
        tab.Controls.Add(scroll)
        Return tab
    End Function

    ''' <summary>
    ''' Places controls shared with the rest of the dialog here, among them the base mode, the
    ''' surface choice and the grid step settings, next to the standard ground elevation field. Only
    ''' standardGroundElevation among these is in StandardTextInputs.
    ''' </summary>
    Private Function CreateStandardGroundTab() As TabPage
        Dim tab As TabPage = New TabPage("Основание и сетка") With {.BackColor = BridgeModernDialogStyle.CardColor}
        Dim layout As TableLayoutPanel = FormLayout()
        layout.Name = "standardGroundLayout"
        AddField(layout, "Основание", groundMode)
        AddField(layout, "Поверхность земли", surfaceReference)
        AddFullWidthControl(layout, allowTerrainFallbackCheck)
        AddField(layout, "Отметка основания / резерв, м", standardGroundElevation)
        AddField(layout, "Шаг границы, м", boundaryStep)
        AddField(layout, "Сегментов по лучу", radialSegments)
        AddField(layout, "Предельная длина луча, м", maxRayLength)
        contentToolTip.SetToolTip(allowTerrainFallbackCheck, "Резерв применяется ко всему конусу только при разрыве покрытия выбранной ЦМР. Поверхность — фактическая ЦМР. Резервная отметка нового черновика — расчётный уровень шаблона, не измеренная земля. При недостаточном покрытии весь конус пересчитывается по этой отметке.")
        Dim scroll As Panel = New Panel() With {.Name = "standardGroundPanel", .Dock = DockStyle.Fill, .AutoScroll = True}
        scroll.Controls.Add(layout)
        tab.Controls.Add(scroll)
        Return tab
    End Function

    ''' <summary>
    ''' The margin loop treats row 0 as the help label and rows 1 to 4 as the four extent fields.
    ''' This holds only while the help is added first and each AddField takes exactly one row, so a
    ''' field inserted above them shifts these indices.
    ''' </summary>
    Private Function CreateStandardSideExtensionTab() As TabPage
        Dim tab As TabPage = New TabPage("Продление вдоль бровки") With {.BackColor = BridgeModernDialogStyle.CardColor}
        Dim layout As TableLayoutPanel = FormLayout()
        layout.Name = "standardSideExtensionLayout"
        layout.Padding = New Padding(6)
        AddStandardHelp(layout, "Продление меняет откосы по прямой вдоль подхода. Доступная длина — полный максимум. Для переключения отключите другой режим; его настройки сохранятся.")
        AddField(layout, "Активное продление слева, м", standardSideExtensionLeftExtent)
        AddField(layout, "Активное продление справа, м", standardSideExtensionRightExtent)
        AddField(layout, "Доступная длина направляющей слева, м (максимум)", standardSideExtensionLeftReserveLength)
        AddField(layout, "Доступная длина направляющей справа, м (максимум)", standardSideExtensionRightReserveLength)
        ' This assumes FormLayout created two column styles. The label column is widened to 62.5 %
        ' so the long captions fit.
        layout.ColumnStyles(0).Width = 62.5F
        layout.ColumnStyles(1).Width = 37.5F
        CType(layout.GetControlFromPosition(0, 0), Label).Margin = New Padding(3)
        For rowIndex As Integer = 1 To 4
            layout.GetControlFromPosition(0, rowIndex).Margin = New Padding(3, 3, 8, 2)
            layout.GetControlFromPosition(1, rowIndex).Margin = New Padding(3, 2, 3, 2)
        Next
        ' The toggle button is added after the fields so it takes the last full-width row.
        modernStyle.ConfigureButton(standardSideExtensionToggleButton, False)
        AddFullWidthControl(layout, standardSideExtensionToggleButton)
        standardSideExtensionToggleButton.Margin = New Padding(3, 3, 3, 3)
        Dim scroll As Panel = New Panel() With {.Name = "standardSideExtensionPanel", .Dock = DockStyle.Fill, .AutoScroll = True}
        scroll.Controls.Add(layout)
        tab.Controls.Add(scroll)
        Return tab
    End Function

    ''' <summary>
    ''' Uses a fixed-height layout docked to the top rather than FormLayout. The row heights 42 + 34
    ''' + 60 + 42 + 64 = 242, plus 16 px of padding above and below, give exactly the 274 set as
    ''' Height.
    ''' </summary>
    Private Function CreateStandardRoadTransitionTab() As TabPage
        Dim tab As TabPage = New TabPage("Сопряжение с дорогой") With {.BackColor = BridgeModernDialogStyle.CardColor}

        Dim layout As TableLayoutPanel = New TableLayoutPanel() With {.Dock = DockStyle.Top, .AutoSize = False, .Height = 274, .ColumnCount = 1, .RowCount = 5, .Padding = New Padding(16)}
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 42.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 60.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 42.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 64.0F))

        ' Puts the road-model caption in a fixed 140 px column, and the roadReference selector
        ' takes the rest of the width.
        Dim referenceLayout As TableLayoutPanel = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1, .Margin = Padding.Empty}
        referenceLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 140.0F))
        referenceLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        referenceLayout.Controls.Add(New Label() With {.Text = "Модель дороги", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 0)
        referenceLayout.Controls.Add(roadReference, 1, 0)
        layout.Controls.Add(referenceLayout, 0, 0)

        layout.Controls.Add(standardRoadTransitionEnabledCheck, 0, 1)
        layout.Controls.Add(standardRoadTransitionSummaryLabel, 0, 2)
        modernStyle.ConfigureButton(standardRoadTransitionEditButton, False)
        layout.Controls.Add(standardRoadTransitionEditButton, 0, 3)
        layout.Controls.Add(New Label() With {.Text = "Задайте профиль дороги и бровки. Длину сопряжения изменяйте маркерами на плане.", .AutoSize = False, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .ForeColor = BridgeModernDialogStyle.MutedTextColor}, 0, 4)

        Dim scroll As Panel = New Panel() With {.Dock = DockStyle.Fill, .AutoScroll = True}
        scroll.Controls.Add(layout)
        tab.Controls.Add(scroll)
        Return tab
    End Function

    ''' <summary>
    ''' Blank or whitespace text adds nothing, so callers can pass an optional note. Otherwise it
    ''' appends an auto-sized row spanning both columns. MaximumSize(560, 0) wraps the text at 560
    ''' px with no height limit.
    ''' </summary>
    Private Shared Sub AddStandardHelp(layout As TableLayoutPanel, text As String)
        If String.IsNullOrWhiteSpace(text) Then Return
        Dim help As Label = New Label() With {.AutoSize = True, .Dock = DockStyle.Fill, .Margin = New Padding(3, 10, 3, 6), .MaximumSize = New Size(560, 0), .ForeColor = BridgeModernDialogStyle.MutedTextColor, .Text = text}
        Dim row As Integer = layout.RowCount
        layout.RowCount += 1
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.Controls.Add(help, 0, row)
        layout.SetColumnSpan(help, 2)
    End Sub

    ''' <summary>
    ''' The tab has three rows: a 28 px caption, the tier grid filling the remaining height, and a
    ''' 42 px bar with the add and remove buttons. Those buttons, through AddTier and RemoveTier,
    ''' are the only way rows change, because the grid itself forbids adding and deleting.
    ''' </summary>
    Private Function CreateStandardTierTab() As TabPage
        Dim tab As TabPage = New TabPage("Нижние ярусы") With {.BackColor = BridgeModernDialogStyle.CardColor}
        Dim layout As TableLayoutPanel = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .Padding = New Padding(8)}
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 42.0F))
        layout.Controls.Add(New Label() With {.Text = "Нижние ярусы задаются высотой h и торцевым откосом 1:m.", .Dock = DockStyle.Fill, .ForeColor = BridgeModernDialogStyle.MutedTextColor, .TextAlign = ContentAlignment.MiddleLeft}, 0, 0)
        layout.Controls.Add(tiersGrid, 0, 1)
        Dim buttons As FlowLayoutPanel = New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False, .Margin = Padding.Empty}
        Dim add As Button = New Button() With {.Text = "Добавить ярус", .Width = 120, .Height = 30}
        Dim remove As Button = New Button() With {.Text = "Удалить ярус", .Width = 120, .Height = 30}
        modernStyle.ConfigureButton(add, False)
        modernStyle.ConfigureButton(remove, False)
        AddHandler add.Click, AddressOf AddTier
        AddHandler remove.Click, AddressOf RemoveTier
        buttons.Controls.Add(add)
        buttons.Controls.Add(remove)
        layout.Controls.Add(buttons, 0, 2)
        tab.Controls.Add(layout)
        Return tab
    End Function

    ''' <summary>
    ''' With AutoGenerateColumns off, only these two columns appear. They bind by DataPropertyName
    ''' to the StandardTierHeight and StandardTierFrontSlope text properties of each row, and cell
    ''' edits reach OnStandardTierCellChanged.
    ''' </summary>
    Private Sub ConfigureStandardTiersGrid()
        modernStyle.ConfigureGrid(tiersGrid, False)
        tiersGrid.AutoGenerateColumns = False
        tiersGrid.AllowUserToAddRows = False
        tiersGrid.AllowUserToDeleteRows = False
        tiersGrid.Columns.Clear()
        tiersGrid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "Высота h, м", .DataPropertyName = "StandardTierHeight", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})
        tiersGrid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "Торцевой откос 1:m", .DataPropertyName = "StandardTierFrontSlope", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})
        AddHandler tiersGrid.CellValueChanged, AddressOf OnStandardTierCellChanged
    End Sub

    ''' <summary>
    ''' Connects every box listed by StandardTextInputs to OnStandardTextChanged, plus the
    ''' road-transition check box, its edit button and the side-extension toggle. A text box left
    ''' out of that list gets no change handling.
    ''' </summary>
    Private Sub AddStandardPreviewHandlers()
        For Each box As TextBox In StandardTextInputs()
            AddHandler box.TextChanged, AddressOf OnStandardTextChanged
        Next
        AddHandler standardRoadTransitionEnabledCheck.CheckedChanged, AddressOf StandardRoadTransitionEnabledChanged
        AddHandler standardRoadTransitionEditButton.Click, AddressOf OpenStandardRoadTransitionEditor
        AddHandler standardSideExtensionToggleButton.Click, AddressOf ToggleStandardSideExtension
    End Sub

    ''' <summary>
    ''' Fifteen standard text boxes. The boundary step, radial segment and ray length inputs are not
    ''' among them.
    ''' </summary>
    Private Function StandardTextInputs() As TextBox()
        Return {standardUpperTierHeight, standardMinimumEmbankmentWidth, standardAbutmentWidth, standardSideSlope, standardUpperFrontSlope, standardMinimumProjection, standardApproachLength, standardSideExtensionLeftExtent, standardSideExtensionRightExtent, standardSideExtensionLeftReserveLength, standardSideExtensionRightReserveLength, standardAxisX, standardCenterY, standardUpperEarthCrestElevation, standardGroundElevation}
    End Function
End Class
