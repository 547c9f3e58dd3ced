' A modal editor for a custom rack definition: the rack is a list of cross-section levels
' (stations) whose outer contours are extruded to a design height. The left panel holds template
' parameters, level add and remove, a per-vertex coordinate grid and library load and save. The
' right side shows the selected section, a top view of every contour and a 3D mesh. Every edit
' goes through LoadDefinition or CommitVertexCoordinates and ends in RefreshPreviews, which pushes
' the current _definition to all three views and the grid. Vertex edits are tried on a JSON clone
' and adopted only after Validate accepts them, so _definition stays valid.
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports Newtonsoft.Json

Partial Public NotInheritable Class BridgeCustomRackConstructorDialog

    ''' <summary>
    ''' Shared styling helper that builds the header, footer and buttons and sets the form's sizes.
    ''' </summary>
    Private ReadOnly modernStyle As New BridgeModernDialogStyle()
    ''' <summary>
    ''' The working definition the dialog owns. It is always a clone or a freshly built preset,
    ''' never the caller's object. It is replaced wholesale by template, library and vertex edits.
    ''' </summary>
    Private _definition As BridgeCustomRackDefinition
    ''' <summary>
    ''' Index into Stations of the level shown in the section editor and grid. It is clamped in
    ''' LoadDefinition after levels are added or removed.
    ''' </summary>
    Private _selectedStation As Integer
    ''' <summary>
    ''' Set while LoadDefinition fills the controls, so PresetChanged and WidthChanged don't react
    ''' to values that come from the loaded geometry.
    ''' </summary>
    Private _binding As Boolean
    ''' <summary>
    ''' Set while the grid is rebuilt or its selection is set in code, so the grid and section
    ''' editor don't echo selection changes back to each other.
    ''' </summary>
    Private _updatingGrid As Boolean

    Public Sub New(Optional definition As BridgeCustomRackDefinition = Nothing)
        ' With no argument, starts from a rectangle 1.2 m wide, 0.8 m deep and 5 m high, with zero
        ' top width and inclination. A passed definition is cloned, so edits never reach the
        ' caller's object unless it reads Definition after OK.
        _definition = If(definition Is Nothing,
            BridgeCustomRackGeometry.CreatePreset(BridgeCustomRackPreset.Rectangle, 1.2, 0.8, 5.0, 0.0, 0.0),
            CloneDefinition(definition))
        ' A Validate exception here propagates out of the constructor, so an invalid incoming
        ' definition never opens the dialog.
        BridgeCustomRackGeometry.Validate(_definition)

        Text = "Конструктор стоек"
        modernStyle.ConfigureForm(Me, New Size(1180, 820), New Size(920, 650))
        Controls.Add(modernStyle.CreateRoot(
            modernStyle.CreateHeader("Конструктор стоек", "Контуры по уровням, высота выдавливания и общий 3D-вид"),
            BuildBody(),
            modernStyle.CreateFooter("Использовать стойку", AddressOf AcceptDefinition, Me, True)))
        ' Handlers are attached only after BuildBody and BuildTools have set the initial control
        ' values, so that setup doesn't run any of them.
        AddHandler sectionEditor.PointCommitRequested, AddressOf CommitPoint
        AddHandler sectionEditor.SelectionChanged, AddressOf SectionSelectionChanged
        AddHandler stationBox.SelectedIndexChanged, AddressOf StationChanged
        AddHandler presetBox.SelectedIndexChanged, AddressOf PresetChanged
        AddHandler widthBox.ValueChanged, AddressOf WidthChanged
        AddHandler vertexGrid.SelectionChanged, AddressOf VertexGridSelectionChanged
        AddHandler vertexGrid.CellEndEdit, AddressOf VertexGridCellEndEdit
        AddHandler planPreview.Paint, AddressOf PaintPlan
        AddHandler heightBox.ValueChanged, AddressOf HeightChanged
        ' Runs last, once the handlers exist, so the controls and all previews show _definition.
        LoadDefinition()
    End Sub

    ''' <summary>
    ''' The edited rack; callers should read it only after the dialog returns OK.
    ''' </summary>
    Public ReadOnly Property Definition As BridgeCustomRackDefinition
        Get
            Return _definition
        End Get
    End Property

    Private Function BuildBody() As Control
        ' The SplitterDistance given here is applied before the form has its real size; the Shown
        ' handler below sets it again.
        Dim content As New SplitContainer() With {
            .Dock = DockStyle.Fill,
            .Size = New Size(1152, 640),
            .Padding = New Padding(14),
            .FixedPanel = FixedPanel.Panel1,
            .Panel1MinSize = 320,
            .Panel2MinSize = 440,
            .SplitterDistance = 360
        }
        content.Panel1.Controls.Add(BuildTools())

        Dim tabs As New TabControl() With {.Dock = DockStyle.Fill}
        Dim sectionTab As New TabPage("Сечение")
        Dim planTab As New TabPage("Вид сверху")
        Dim previewTab As New TabPage("3D")

        sectionTab.Controls.Add(sectionEditor)
        planTab.Controls.Add(planPreview)

        Dim previewRoot As New Panel() With {.Dock = DockStyle.Fill}
        Dim toolbar As New FlowLayoutPanel() With {
            .Dock = DockStyle.Top,
            .Height = 42,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .Padding = New Padding(6, 2, 6, 2)
        }
        Dim fitButton As New Button() With {.Text = "Вписать"}
        Dim resetButton As New Button() With {.Text = "Исходный вид"}
        ConfigureToolButton(fitButton, 92)
        ConfigureToolButton(resetButton, 116)
        AddHandler fitButton.Click, Sub() preview3d.Fit()
        AddHandler resetButton.Click, Sub() preview3d.ResetView()
        toolbar.Controls.Add(fitButton)
        toolbar.Controls.Add(resetButton)
        previewRoot.Controls.Add(preview3d)
        previewRoot.Controls.Add(toolbar)
        previewTab.Controls.Add(previewRoot)

        tabs.TabPages.Add(sectionTab)
        tabs.TabPages.Add(planTab)
        tabs.TabPages.Add(previewTab)

        content.Panel2.Controls.Add(tabs)
        ' After the form is shown, the client size is final, so the splitter can be placed.
        ' BeginInvoke delays fitting the section view until the pending layout has run.
        AddHandler Shown, Sub()
                              SetInitialSplitterDistance(content)
                              BeginInvoke(New MethodInvoker(Sub() sectionEditor.Fit()))
                          End Sub
        Return content
    End Function

    Private Function BuildTools() As Control
        Dim grid As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .AutoScroll = True, .BackColor = BridgeModernDialogStyle.CardColor}
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 48.0F))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 52.0F))

        presetBox.Items.AddRange(New Object() {"Прямоугольная", "Круглая", "Восьмигранная", "Уширенная", "Молотковая", "Наклонная"})
        ' Template inputs in metres. Any initial value outside its range is clamped by
        ' ConfigureNumber.
        ConfigureNumber(widthBox, 1.2D, 0.05D, 100D)
        ConfigureNumber(depthBox, 0.8D, 0.05D, 100D)
        ConfigureNumber(topWidthBox, 1.2D, 0.05D, 100D)
        ConfigureNumber(heightBox, 5.0D, 0.1D, 200D)
        ConfigureNumber(inclinationBox, 0.08D, -2D, 2D)
        ' Levels are fractions of the height, limited to 0.01–0.99 so a new level always falls
        ' strictly between 0 and 1.
        ConfigureNumber(levelBox, 0.5D, 0.01D, 0.99D)
        AddRow(grid, "Имя", nameBox)
        AddRow(grid, "Шаблон", presetBox)
        AddRow(grid, "Ширина, м", widthBox)
        AddRow(grid, "Глубина, м", depthBox)
        AddRow(grid, "Ширина вверху, м", topWidthBox)
        AddRow(grid, "Высота, м", heightBox)
        AddRow(grid, "Наклон, м/м", inclinationBox)

        Dim applyPreset As New Button() With {.Text = "Применить шаблон", .Dock = DockStyle.Top, .Height = 34}
        modernStyle.ConfigureButton(applyPreset, True)
        AddHandler applyPreset.Click, AddressOf ApplyPresetClick
        AddWideRow(grid, applyPreset, 44.0F)

        AddRow(grid, "Уровень 0…1", levelBox)
        Dim levelButtons As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False, .Margin = Padding.Empty}
        Dim addButton As New Button() With {.Text = "Добавить"}
        Dim removeButton As New Button() With {.Text = "Удалить"}
        ConfigureToolButton(addButton, 108)
        ConfigureToolButton(removeButton, 108)
        AddHandler addButton.Click, AddressOf AddLevelClick
        AddHandler removeButton.Click, AddressOf RemoveLevelClick
        levelButtons.Controls.Add(addButton)
        levelButtons.Controls.Add(removeButton)
        AddWideRow(grid, levelButtons, 46.0F)

        AddRow(grid, "Сечение", stationBox)
        ConfigureVertexGrid()
        AddWideRow(grid, vertexGrid, 218.0F)

        Dim libraryButtons As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False, .Margin = Padding.Empty}
        Dim saveButton As New Button() With {.Text = "В библиотеку"}
        Dim openButton As New Button() With {.Text = "Из библиотеки"}
        ConfigureToolButton(saveButton, 124)
        ConfigureToolButton(openButton, 132)
        AddHandler saveButton.Click, AddressOf SaveLibrary
        AddHandler openButton.Click, AddressOf OpenLibrary
        libraryButtons.Controls.Add(saveButton)
        libraryButtons.Controls.Add(openButton)
        AddWideRow(grid, libraryButtons, 46.0F)
        ' Mono's table does not scroll to rows below its client area by itself.
        grid.AutoScrollMinSize = New Size(0, CInt(grid.RowStyles.Cast(Of RowStyle)().Sum(Function(style) style.Height)))

        Return grid
    End Function

    Private Sub ConfigureVertexGrid()
        vertexGrid.Dock = DockStyle.Fill
        vertexGrid.AllowUserToAddRows = False
        vertexGrid.AllowUserToDeleteRows = False
        vertexGrid.AllowUserToResizeRows = False
        vertexGrid.AutoGenerateColumns = False
        vertexGrid.MultiSelect = False
        vertexGrid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        vertexGrid.RowHeadersVisible = False
        vertexGrid.BackgroundColor = Color.White
        vertexGrid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "№", .ReadOnly = True, .Width = 42})
        vertexGrid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "Уровень", .ReadOnly = True, .Width = 66})
        vertexGrid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "X, мм", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})
        vertexGrid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "Y, мм", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})
    End Sub

    Private Shared Sub SetInitialSplitterDistance(split As SplitContainer)
        ' Largest distance that still leaves Panel2 its minimum width. For example, a 1124 px
        ' client with Panel2MinSize 440 and a 4 px splitter gives 680, so the distance becomes
        ' 360. If the window is so narrow that the maximum falls below 320, the splitter is left
        ' as it is.
        Dim maximumDistance As Integer = split.ClientSize.Width - split.Panel2MinSize - split.SplitterWidth
        If maximumDistance >= split.Panel1MinSize Then split.SplitterDistance = Math.Max(split.Panel1MinSize, Math.Min(360, maximumDistance))
    End Sub

    Private Sub ConfigureToolButton(button As Button, minimumWidth As Integer)
        button.AutoSize = True
        button.AutoSizeMode = AutoSizeMode.GrowAndShrink
        button.MinimumSize = New Size(minimumWidth, 34)
        button.Padding = New Padding(10, 0, 10, 0)
        button.Margin = New Padding(0, 4, 8, 4)
        modernStyle.ConfigureButton(button, False)
    End Sub

    ''' <summary>
    ''' The value is clamped before it is assigned because NumericUpDown throws when Value is
    ''' outside Minimum..Maximum. Minimum and Maximum are therefore set first.
    ''' </summary>
    Private Shared Sub ConfigureNumber(control As NumericUpDown, value As Decimal, minimum As Decimal, maximum As Decimal)
        control.DecimalPlaces = 3
        control.Increment = 0.05D
        control.Minimum = minimum
        control.Maximum = maximum
        control.Value = Math.Max(minimum, Math.Min(maximum, value))
        control.Dock = DockStyle.Top
    End Sub

    Private Shared Sub AddRow(panel As TableLayoutPanel, caption As String, control As Control)
        ' Rows are appended one at a time, each with a fixed 42 px height: the caption goes in
        ' column 0 and the editor in column 1.
        Dim index As Integer = panel.RowCount
        panel.RowCount += 1
        panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 42.0F))
        panel.Controls.Add(New Label() With {.Text = caption, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, index)
        control.Dock = DockStyle.Top
        panel.Controls.Add(control, 1, index)
    End Sub

    Private Shared Sub AddWideRow(panel As TableLayoutPanel, control As Control, Optional height As Single = 44.0F)
        ' Same as AddRow, but one control spans both columns at the given fixed height.
        Dim index As Integer = panel.RowCount
        panel.RowCount += 1
        panel.RowStyles.Add(New RowStyle(SizeType.Absolute, height))
        panel.Controls.Add(control, 0, index)
        panel.SetColumnSpan(control, 2)
    End Sub

    Private Sub ApplyPresetClick(sender As Object, e As EventArgs)
        ' The template list order must match the BridgeCustomRackPreset enum order, since the
        ' index is cast straight to the enum. An empty selection (-1) falls back to preset 0. The
        ' new preset replaces every level, including any manual vertex edits.
        _definition = BridgeCustomRackGeometry.CreatePreset(
            CType(Math.Max(0, presetBox.SelectedIndex), BridgeCustomRackPreset),
            CDbl(widthBox.Value), CDbl(depthBox.Value), CDbl(heightBox.Value),
            CDbl(topWidthBox.Value), CDbl(inclinationBox.Value))
        _definition.Name = nameBox.Text.Trim()
        LoadDefinition()
    End Sub

    Private Sub PresetChanged(sender As Object, e As EventArgs)
        ' While LoadDefinition is binding, depth keeps the value measured from the geometry.
        If _binding Then Return
        UpdateCircleEditor(True)
    End Sub

    Private Sub WidthChanged(sender As Object, e As EventArgs)
        ' Only for template index 1, which the code treats as a circle: depth follows width,
        ' clamped to depthBox's range.
        If _binding OrElse presetBox.SelectedIndex <> 1 Then Return
        depthBox.Value = ClampDecimal(CDbl(widthBox.Value), depthBox)
    End Sub

    Private Sub UpdateCircleEditor(syncDepth As Boolean)
        ' For the circular template, depth is disabled because its value always mirrors width.
        Dim circle = presetBox.SelectedIndex = 1
        depthBox.Enabled = Not circle
        If circle AndAlso syncDepth Then depthBox.Value = ClampDecimal(CDbl(widthBox.Value), depthBox)
    End Sub

    Private Sub AddLevelClick(sender As Object, e As EventArgs)
        Dim position As Double = CDbl(levelBox.Value)
        ' A level within 1e-6 of an existing one is ignored, so duplicate positions never enter
        ' the list.
        If _definition.Definition.Stations.Any(Function(candidate) Math.Abs(candidate.Position - position) < 0.000001) Then Return
        ' The new station is interpolated from its neighbours and then re-sorted by Position. For
        ' example, levels at 0 and 1 plus 0.5 give [0, 0.5, 1], and the new level is selected at
        ' index 1.
        Dim station = BridgeCustomBeamGeometry.Interpolate(_definition.Definition, position)
        _definition.Definition.Stations.Add(station)
        _definition.Definition.Stations = _definition.Definition.Stations.OrderBy(Function(item) item.Position).ToList()
        LoadDefinition()
        ' Setting SelectedIndex after LoadDefinition has rebuilt the items raises StationChanged,
        ' which shows the new level.
        stationBox.SelectedIndex = _definition.Definition.Stations.FindIndex(Function(item) item.Position = position)
    End Sub

    Private Sub RemoveLevelClick(sender As Object, e As EventArgs)
        ' Only interior levels can be removed: the first and last are kept, and a rack with two
        ' levels stays unchanged. For example, with four levels and index 2 selected, removing it
        ' leaves three levels with index 1 selected.
        If _definition.Definition.Stations.Count <= 2 OrElse _selectedStation <= 0 OrElse _selectedStation >= _definition.Definition.Stations.Count - 1 Then Return
        _definition.Definition.Stations.RemoveAt(_selectedStation)
        _selectedStation = Math.Max(0, _selectedStation - 1)
        LoadDefinition()
    End Sub

    Private Sub LoadDefinition()
        ' The Finally clears _binding even if reading the definition throws.
        _binding = True
        Try
            nameBox.Text = _definition.Name
            presetBox.SelectedIndex = CInt(_definition.Preset)
            ' Setting heightBox raises HeightChanged, which _binding does not gate. When the value
            ' changes, DesignHeight is written back as the clamped value.
            heightBox.Value = CDec(Math.Max(CDbl(heightBox.Minimum), Math.Min(CDbl(heightBox.Maximum), _definition.DesignHeight)))
            Dim first = _definition.Definition.Stations.First().Outer
            Dim last = _definition.Definition.Stations.Last().Outer
            If first IsNot Nothing AndAlso first.Count > 0 Then
                ' Width and depth are the Y and Z extents of the first level's contour; top width
                ' is the Y extent of the last level. For example, Y from -0.6 to 0.6 gives 1.2.
                widthBox.Value = ClampDecimal(CDbl(first.Max(Function(point) point.Y) - first.Min(Function(point) point.Y)), widthBox)
                depthBox.Value = ClampDecimal(CDbl(first.Max(Function(point) point.Z) - first.Min(Function(point) point.Z)), depthBox)
            End If
            If last IsNot Nothing AndAlso last.Count > 0 Then
                topWidthBox.Value = ClampDecimal(CDbl(last.Max(Function(point) point.Y) - last.Min(Function(point) point.Y)), topWidthBox)
            End If
            ' Clearing the items may briefly report SelectedIndex -1; StationChanged ignores that.
            stationBox.Items.Clear()
            For Each station In _definition.Definition.Stations
                ' Labels show each position as a whole percent, so 0.5 appears as 50 % in the
                ' current culture.
                stationBox.Items.Add(String.Format(CultureInfo.CurrentCulture, "{0:P0}", station.Position))
            Next
            ' Keeps the previous selection where possible, but clamps it into the new level count
            ' after a removal or reload.
            _selectedStation = Math.Max(0, Math.Min(_selectedStation, stationBox.Items.Count - 1))
            stationBox.SelectedIndex = _selectedStation
            ' False keeps the loaded depth even for the circular template.
            UpdateCircleEditor(False)
        Finally
            _binding = False
        End Try
        ' Runs after _binding is cleared and fits all views to the loaded geometry.
        RefreshPreviews(True)
    End Sub

    Private Sub StationChanged(sender As Object, e As EventArgs)
        If stationBox.SelectedIndex < 0 Then Return
        _selectedStation = stationBox.SelectedIndex
        RefreshPreviews(True)
    End Sub

    Private Sub CommitPoint(sender As Object, e As BridgeCustomBeamPointCommitEventArgs)
        ' Only ring 0, the outer contour, is edited. The editor reports metres, which are
        ' converted to millimetres because CommitVertexCoordinates works in the grid's units.
        If e.RingIndex = 0 AndAlso _selectedStation >= 0 AndAlso
           Not CommitVertexCoordinates(_selectedStation, e.VertexIndex, e.Y * 1000.0, e.Z * 1000.0) Then
            MessageBox.Show("Точка создаёт недопустимый контур сечения.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' Redraws from the unchanged _definition so the dragged point snaps back.
            RefreshPreviews(False)
        End If
    End Sub

    Friend Function CommitVertexCoordinates(stationIndex As Integer, vertexIndex As Integer, xMillimeters As Double,
                                            yMillimeters As Double) As Boolean
        ' Returns False without touching anything when the level index is out of range or a
        ' coordinate is NaN or infinite.
        If stationIndex < 0 OrElse stationIndex >= _definition.Definition.Stations.Count OrElse
           Double.IsNaN(xMillimeters) OrElse Double.IsInfinity(xMillimeters) OrElse
           Double.IsNaN(yMillimeters) OrElse Double.IsInfinity(yMillimeters) Then
            Return False
        End If

        ' The edit is made on a clone so a rejected point never alters _definition.
        Dim candidate = CloneDefinition(_definition)
        Dim outer = candidate.Definition.Stations(stationIndex).Outer
        If vertexIndex < 0 OrElse vertexIndex >= outer.Count Then Return False
        ' The grid's X maps to point Y and its Y to point Z. For example, x = 600 mm is stored as
        ' Y = 0.6 m.
        outer(vertexIndex).Y = xMillimeters / 1000.0
        outer(vertexIndex).Z = yMillimeters / 1000.0
        Try
            ' Any Validate exception is caught below and returns False, leaving the previous
            ' definition in place.
            BridgeCustomRackGeometry.Validate(candidate)
            _definition = candidate
            _selectedStation = stationIndex
            ' False keeps the current zoom. The vertex is selected again because SetStation
            ' rebuilds the editor's contour.
            RefreshPreviews(False)
            sectionEditor.SelectVertex(0, vertexIndex)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub RefreshPreviews(fit As Boolean)
        If _selectedStation >= 0 AndAlso _selectedStation < _definition.Definition.Stations.Count Then
            ' fit is True on load or level change and False after edits, so the view does not jump
            ' while the user works.
            sectionEditor.SetStation(_definition.Definition.Stations(_selectedStation), fit)
        End If
        RefreshVertexGrid()
        ' The 3D view is rebuilt on every refresh from the full definition at its design height.
        preview3d.SetMesh(BridgeCustomRackGeometry.CreateLocalMesh(_definition, _definition.DesignHeight, 0.0))
        If fit Then preview3d.Fit()
        planPreview.Invalidate()
    End Sub

    Private Sub PaintPlan(sender As Object, e As PaintEventArgs)
        e.Graphics.Clear(Color.White)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        ' Levels are sorted so the last one drawn is the top level. It is drawn solid in the
        ' accent colour on top of the dashed grey lower levels.
        Dim stations = _definition.Definition.Stations.OrderBy(Function(station) station.Position).ToList()
        Dim points = stations.SelectMany(Function(station) station.Outer).Select(Function(point) New PointF(CSng(point.Y), CSng(point.Z))).ToList()
        If points.Count = 0 Then Return
        Dim minimumY = points.Min(Function(point) point.X)
        Dim maximumY = points.Max(Function(point) point.X)
        Dim minimumZ = points.Min(Function(point) point.Y)
        Dim maximumZ = points.Max(Function(point) point.Y)
        ' A 20 px margin on each side (40 in total) and a 0.001 floor on each extent, which keeps
        ' a flat contour from dividing by zero. For example, a 440×340 client with extents 1.2 ×
        ' 0.8 gives min(400/1.2, 300/0.8) ≈ 333 px per metre.
        Dim scale = Math.Min((planPreview.ClientSize.Width - 40) / Math.Max(0.001F, maximumY - minimumY),
                             (planPreview.ClientSize.Height - 40) / Math.Max(0.001F, maximumZ - minimumZ))
        ' Screen Y is flipped so larger Z goes up: minimumZ lands 20 px above the bottom edge.
        Dim transform As Func(Of PointF, PointF) = Function(point) New PointF(20.0F + (point.X - minimumY) * scale,
                                                                               (planPreview.ClientSize.Height - 20) - (point.Y - minimumZ) * scale)
        For index = 0 To stations.Count - 1
            Dim points2d = stations(index).Outer.Select(Function(point) transform(New PointF(CSng(point.Y), CSng(point.Z)))).ToArray()
            Using pen As New Pen(If(index = stations.Count - 1, BridgeModernDialogStyle.AccentColor, Color.FromArgb(108, 126, 132)), If(index = stations.Count - 1, 2.2F, 1.3F))
                If index < stations.Count - 1 Then pen.DashStyle = DashStyle.Dash
                e.Graphics.DrawPolygon(pen, points2d)
            End Using
        Next
    End Sub

    Private Sub RefreshVertexGrid()
        _updatingGrid = True
        Try
            ' Rows are rebuilt from scratch each refresh. An early Return still runs Finally and
            ' clears the flag.
            vertexGrid.Rows.Clear()
            If _selectedStation < 0 OrElse _selectedStation >= _definition.Definition.Stations.Count Then Return
            Dim station = _definition.Definition.Stations(_selectedStation)
            For index = 0 To station.Outer.Count - 1
                Dim point = station.Outer(index)
                ' The № column is 1-based for display. The real 0-based vertex index is kept in
                ' Tag, and the coordinates are shown in millimetres.
                Dim rowIndex = vertexGrid.Rows.Add(index + 1, station.Position.ToString("0.##", CultureInfo.CurrentCulture),
                                                   (point.Y * 1000.0).ToString("0.###", CultureInfo.CurrentCulture),
                                                   (point.Z * 1000.0).ToString("0.###", CultureInfo.CurrentCulture))
                vertexGrid.Rows(rowIndex).Tag = index
            Next
            Dim selectedVertex = sectionEditor.SelectedVertexIndex
            ' Restores the grid highlight to the vertex the section editor has selected.
            If selectedVertex >= 0 AndAlso selectedVertex < vertexGrid.Rows.Count Then vertexGrid.Rows(selectedVertex).Selected = True
        Finally
            _updatingGrid = False
        End Try
    End Sub

    Private Sub VertexGridSelectionChanged(sender As Object, e As EventArgs)
        If _updatingGrid OrElse vertexGrid.CurrentRow Is Nothing OrElse vertexGrid.CurrentRow.Tag Is Nothing Then Return
        ' Grid to editor: the row's Tag gives the vertex on ring 0.
        sectionEditor.SelectVertex(0, CInt(vertexGrid.CurrentRow.Tag))
    End Sub

    Private Sub SectionSelectionChanged(sender As Object, e As EventArgs)
        If _updatingGrid Then Return
        Dim selectedRow As Integer = sectionEditor.SelectedVertexIndex
        If selectedRow < 0 OrElse selectedRow >= vertexGrid.Rows.Count Then Return
        ' Editor to grid: the flag keeps the resulting grid SelectionChanged from sending the same
        ' vertex back to the editor.
        _updatingGrid = True
        Try
            vertexGrid.ClearSelection()
            vertexGrid.Rows(selectedRow).Selected = True
            ' The current cell goes in the X column, so typing starts editing a coordinate rather
            ' than a read-only column.
            vertexGrid.CurrentCell = vertexGrid.Rows(selectedRow).Cells(2)
        Finally
            _updatingGrid = False
        End Try
    End Sub

    Private Sub VertexGridCellEndEdit(sender As Object, e As DataGridViewCellEventArgs)
        ' Columns 0 and 1 are read-only, so only the X (2) and Y (3) columns commit edits.
        If _updatingGrid OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 2 Then Return
        Dim row = vertexGrid.Rows(e.RowIndex)
        Dim vertexIndex As Integer = CInt(row.Tag)
        Dim point = _definition.Definition.Stations(_selectedStation).Outer(vertexIndex)
        ' The coordinate that was not edited keeps its stored value in millimetres.
        Dim xValue As Double = point.Y * 1000.0
        Dim yValue As Double = point.Z * 1000.0
        Dim parsed As Double
        ' Text is parsed in the current culture, as it was formatted. Unparseable input is
        ' discarded by redrawing the grid from the definition.
        If Not Double.TryParse(Convert.ToString(row.Cells(e.ColumnIndex).Value), NumberStyles.Float, CultureInfo.CurrentCulture, parsed) Then
            RefreshPreviews(False)
            Return
        End If
        If e.ColumnIndex = 2 Then xValue = parsed Else yValue = parsed
        ' A rejected value is reverted the same way. A successful commit has already refreshed the
        ' views.
        If Not CommitVertexCoordinates(_selectedStation, vertexIndex, xValue, yValue) Then RefreshPreviews(False)
    End Sub

    Private Sub HeightChanged(sender As Object, e As EventArgs)
        ' Returns when no definition is set.
        If _definition Is Nothing Then Return
        _definition.DesignHeight = CDbl(heightBox.Value)
        RefreshPreviews(False)
    End Sub

    Private Shared Function ClampDecimal(value As Double, control As NumericUpDown) As Decimal
        ' Clamps into the control's range so assigning Value never throws.
        Return Math.Max(control.Minimum, Math.Min(control.Maximum, CDec(value)))
    End Function

    Private Shared Function CloneDefinition(value As BridgeCustomRackDefinition) As BridgeCustomRackDefinition
        ' Deep copy by a JSON round trip: only the members Json.NET serializes are carried into
        ' the copy.
        Return JsonConvert.DeserializeObject(Of BridgeCustomRackDefinition)(JsonConvert.SerializeObject(value))
    End Function

    Private Sub SaveLibrary(sender As Object, e As EventArgs)
        Try
            ' The name is applied to a copy, and _definition is replaced only after Save succeeds.
            ' On failure the working definition keeps its old name.
            Dim definitionCopy = CloneDefinition(_definition)
            definitionCopy.Name = nameBox.Text.Trim()
            BridgeCustomRackLibrary.Save(definitionCopy, Nothing)
            _definition = definitionCopy
            MessageBox.Show("Стойка сохранена в библиотеке.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("Не удалось сохранить стойку: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub OpenLibrary(sender As Object, e As EventArgs)
        Dim names As String()
        Try
            names = BridgeCustomRackLibrary.ListNames(Nothing)
        Catch ex As Exception
            MessageBox.Show("Не удалось прочитать библиотеку стоек: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        ' With no saved racks, the picker is not shown.
        If names.Length = 0 Then
            MessageBox.Show("Библиотека стоек пуста.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' A small modal picker that opens with the first name selected. Closing it without OK
        ' leaves everything unchanged.
        Using dialog As New Form() With {.Text = "Библиотека стоек", .StartPosition = FormStartPosition.CenterParent, .ClientSize = New Size(420, 120)}
            MirobexWindowIcon.Apply(dialog)
            Dim combo As New ComboBox() With {.Left = 16, .Top = 18, .Width = 388, .DropDownStyle = ComboBoxStyle.DropDownList}
            combo.Items.AddRange(names)
            combo.SelectedIndex = 0
            Dim open As New Button() With {.Text = "Открыть", .DialogResult = DialogResult.OK, .Left = 314, .Top = 68, .Width = 90}
            dialog.Controls.Add(combo)
            dialog.Controls.Add(open)
            dialog.AcceptButton = open
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            ' The current definition and level are kept so a failed load can restore them exactly.
            Dim previous = _definition
            Dim previousStation = _selectedStation
            Try
                Dim loaded = BridgeCustomRackLibrary.Load(CStr(combo.SelectedItem), Nothing)
                _definition = loaded
                LoadDefinition()
            Catch ex As Exception
                ' Reloading the previous definition resets the controls in case the failure
                ' happened partway through LoadDefinition.
                _definition = previous
                _selectedStation = previousStation
                LoadDefinition()
                MessageBox.Show("Не удалось открыть стойку: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    Private Sub AcceptDefinition(sender As Object, e As EventArgs)
        Try
            ' Name and height are copied from the controls before validation, so the returned
            ' definition matches what is shown.
            _definition.Name = nameBox.Text.Trim()
            _definition.DesignHeight = CDbl(heightBox.Value)
            ' On a Validate exception the message is shown and the dialog stays open with
            ' DialogResult unset.
            BridgeCustomRackGeometry.Validate(_definition)
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class
