Imports System.IO
Imports Newtonsoft.Json
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg.Entities

''' <summary>
''' Beam layout of a bridge (command PlacementFixedBeams): the bridges sub-object and bridge, the
''' surface the beams follow, the layout mode (fixed beam length, span lengths, span lengths with
''' a maximum gap), the structure widths and the beam rows, the offsets in millimetres, the album
''' and mark of the beam in every span and row, the cover thickness and the support gaps. A layout
''' can be kept in and read from the scheme library. «Разложить балки» places the beams in one
''' transaction (ProjectBridge.PlacementStructureBeams) and refreshes the existing supports.
''' </summary>
Partial Public NotInheritable Class FormPlacementBeams
    Inherits Form

    ''' <summary>Legacy flag: True while the dialog is shown (BridgeVoiceWindowCloser resets it).</summary>
    Public boolShowDlg As Boolean

    ''' <summary>
    ''' The values follow the order of the modeCombo items, so a combo index casts straight to a
    ''' mode and a scheme stores the same number.
    ''' </summary>
    Private Enum LayoutMode
        FixedLength = 0
        SpanLengths = 1
        MaximumGap = 2
    End Enum

    ''' <summary>What the scheme library keeps of a layout.</summary>
    Private NotInheritable Class PlacementScheme
        ''' <summary>
        ''' This is the raw modeCombo index at save time. LoadScheme clamps it to 0–2, so an
        ''' out-of-range number in a file falls back to the nearest mode.
        ''' </summary>
        Public Property Mode As Integer
        ''' <summary>
        ''' The widths are in metres, like the width boxes. The fields whose names end in
        ''' Millimetres hold the box values in millimetres.
        ''' </summary>
        Public Property LeftWidth As Double
        Public Property RightWidth As Double
        Public Property RowCount As Integer
        Public Property RowStepMillimetres As Double
        Public Property TransverseOffsetMillimetres As Double
        Public Property StartOffsetMillimetres As Double
        Public Property CoverMillimetres As Double
        Public Property GapMillimetres As Double
        Public Property MaximumGapMillimetres As Double
        ''' <summary>
        ''' There is one entry per span column. A length that could not be read is stored as 0.0,
        ''' and LoadScheme turns it back into an empty cell; the number of entries sets the span
        ''' count on load.
        ''' </summary>
        Public Property SpanLengths As New List(Of Double)()
        ''' <summary>
        ''' Each array is {span number, row number, album, mark} as text. There is one array per
        ''' beam cell, and the album is empty when the cell had none.
        ''' </summary>
        Public Property Cells As New List(Of String())()
    End Class

    Private ReadOnly modernStyle As New BridgeModernDialogStyle()
    ''' <summary>
    ''' The catalogue is read once in the constructor. It is the only source for album names in
    ''' albumCombo and for ResolveAlbum lookups.
    ''' </summary>
    Private ReadOnly albums As List(Of BridgeCustomBeamAlbumCatalogEntry)
    ''' <summary>
    ''' This cache serves every album read made by MarksOf. MarksOf runs for each cell that SetCell
    ''' fills, so the same album may be asked for many times.
    ''' </summary>
    Private ReadOnly albumCache As New BridgeCustomBeamAlbumCache()
    ''' <summary>
    ''' This is the bridges model entry of the selected sub-object. It is Nothing until
    ''' SubobjectChanged resolves one, and ValidateInputs rejects placement while it or its Root is
    ''' missing.
    ''' </summary>
    Private _entry As BridgeModelEntry
    ''' <summary>
    ''' While True, RebuildGrids and SubobjectChanged return at once. This lets several boxes change
    ''' together without a grid rebuild for each ValueChanged.
    ''' </summary>
    Private _loading As Boolean

    Public Sub New()
        ' The albums must be known before InitializeDialog, which fills albumCombo from this list
        ' and selects its first item.
        albums = BridgeCustomBeamAlbumCatalog.Discover(RopExample1.RopExample1Module.StockBeamsDirectory, BridgeCustomBeamAlbumCatalog.DefaultUserRoot)
        InitializeDialog()
        ' This runs after InitializeDialog so the combo handlers are attached. Selecting a
        ' sub-object then cascades through SubobjectChanged into StructureChanged and fills the
        ' form from the drawing.
        LoadSubobjects()
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        boolShowDlg = True
        MyBase.OnShown(e)
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        boolShowDlg = False
        MyBase.OnFormClosed(e)
    End Sub

#Region "Layout"

    Private Sub InitializeDialog()
        Text = "Раскладка балок"
        ' The two sizes are the initial and the minimum size of the form.
        modernStyle.ConfigureForm(Me, New Size(1180, 780), New Size(960, 640))
        ' The six combos share one style and fill their table cells.
        For Each combo In {subobjectCombo, structureCombo, surfaceCombo, modeCombo, albumCombo, markCombo}
            modernStyle.ConfigureCombo(combo, False)
            combo.Dock = DockStyle.Fill
        Next
        modernStyle.ConfigureGrid(spanLengthGrid, False)
        modernStyle.ConfigureGrid(beamGrid, False)
        ' Rows are made only by RebuildGrids: one length row, and one beam row per beam row of the
        ' layout.
        spanLengthGrid.AllowUserToAddRows = False
        spanLengthGrid.RowHeadersWidth = 150
        beamGrid.AllowUserToAddRows = False
        beamGrid.RowHeadersWidth = 150
        spanLengthGrid.Dock = DockStyle.Fill
        beamGrid.Dock = DockStyle.Fill

        modeCombo.Items.AddRange(New Object() {"Фиксированная длина балок", "По длинам пролётов", "По длинам пролётов с максимальным зазором"})
        surfaceCombo.Items.AddRange(New Object() {"Проектная поверхность трассы", "Поверхность мостового полотна"})
        ' These defaults apply before the ValueChanged handlers are attached further down, so
        ' setting them does not rebuild the grids. The lengths in metres keep two decimals; the
        ' millimetre boxes keep whole numbers.
        ConfigureNumber(leftWidthBox, 0.5, 100, 6, 2)
        ConfigureNumber(rightWidthBox, 0.5, 100, 6, 2)
        ConfigureNumber(rowCountBox, 1, 40, 6, 0)
        ConfigureNumber(rowStepBox, 100, 10000, 2000, 0)
        ConfigureNumber(transverseOffsetBox, -100000, 100000, 0, 0)
        ConfigureNumber(startOffsetBox, -100000, 1000000, 0, 0)
        ConfigureNumber(spanCountBox, 1, 60, 2, 0)
        ConfigureNumber(coverBox, 0, 2000, 100, 0)
        ConfigureNumber(gapBox, 0, 2000, 50, 0)
        ConfigureNumber(maxGapBox, 0, 5000, 200, 0)
        ' Only album names go into the combo. ResolveAlbum maps a name back to its XML path.
        albumCombo.Items.AddRange(albums.Select(Function(item) CObj(item.AlbumName)).ToArray())

        ' The first card is a six-column row: sub-object, structure and surface, each with its
        ' caption.
        Dim targetCard = modernStyle.CreateCard(12)
        Dim target = NewTable(6, 1)
        target.Controls.Add(Caption("Подобъект"), 0, 0)
        target.Controls.Add(subobjectCombo, 1, 0)
        target.Controls.Add(Caption("Сооружение"), 2, 0)
        target.Controls.Add(structureCombo, 3, 0)
        target.Controls.Add(Caption("Поверхность"), 4, 0)
        target.Controls.Add(surfaceCombo, 5, 0)
        targetCard.Controls.Add(target)

        Dim parametersCard = modernStyle.CreateCard(12)
        ' With eight columns, NewTable makes columns 0, 2, 4 and 6 auto-sized for the captions,
        ' and columns 1, 3, 5 and 7 each take 25% for the inputs.
        Dim parameters = NewTable(8, 3)
        AddField(parameters, "Режим раскладки", modeCombo, 0, 0)
        AddField(parameters, "Пролётов", spanCountBox, 2, 0)
        AddField(parameters, "Ширина слева, м", leftWidthBox, 4, 0)
        AddField(parameters, "Ширина справа, м", rightWidthBox, 6, 0)
        AddField(parameters, "Рядов балок", rowCountBox, 0, 1)
        AddField(parameters, "Шаг рядов, мм", rowStepBox, 2, 1)
        AddField(parameters, "Смещение оси, мм", transverseOffsetBox, 4, 1)
        AddField(parameters, "Первая опора от начала, мм", startOffsetBox, 6, 1)
        AddField(parameters, "Толщина покрытия, мм", coverBox, 0, 2)
        AddField(parameters, "Зазор на опорах, мм", gapBox, 2, 2)
        AddField(parameters, "Макс. зазор, мм", maxGapBox, 4, 2)
        parametersCard.Controls.Add(parameters)

        ' The album bar holds the album and mark pickers and the three buttons that act on the
        ' beam grid and the scheme library.
        Dim albumBar = NewTable(7, 1)
        albumBar.Controls.Add(Caption("Альбом"), 0, 0)
        albumBar.Controls.Add(albumCombo, 1, 0)
        albumBar.Controls.Add(Caption("Марка"), 2, 0)
        albumBar.Controls.Add(markCombo, 3, 0)
        albumBar.Controls.Add(SecondaryButton("Во все ячейки", AddressOf FillAllCells), 4, 0)
        albumBar.Controls.Add(SecondaryButton("Сохранить схему…", AddressOf SaveScheme), 5, 0)
        albumBar.Controls.Add(SecondaryButton("Загрузить схему…", AddressOf LoadScheme), 6, 0)

        statusLabel.Dock = DockStyle.Fill
        statusLabel.ForeColor = BridgeModernDialogStyle.MutedTextColor
        statusLabel.TextAlign = Drawing.ContentAlignment.MiddleLeft

        ' There are six rows: target, parameters, span lengths, album bar, beam grid and status
        ' line. Only the beam grid row stretches with the window.
        Dim content As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 6, .Padding = New Padding(20, 12, 20, 12)}
        content.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        content.RowStyles.Add(New RowStyle(SizeType.Absolute, 58.0F))
        content.RowStyles.Add(New RowStyle(SizeType.Absolute, 128.0F))
        content.RowStyles.Add(New RowStyle(SizeType.Absolute, 74.0F))
        content.RowStyles.Add(New RowStyle(SizeType.Absolute, 44.0F))
        content.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        content.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F))
        content.Controls.Add(targetCard, 0, 0)
        content.Controls.Add(parametersCard, 0, 1)
        content.Controls.Add(spanLengthGrid, 0, 2)
        content.Controls.Add(albumBar, 0, 3)
        content.Controls.Add(beamGrid, 0, 4)
        content.Controls.Add(statusLabel, 0, 5)

        ' The footer button runs AcceptDialog. That method validates the inputs, places the beams
        ' and closes the form only on success.
        Dim footer = modernStyle.CreateFooter("Разложить балки", AddressOf AcceptDialog, Me, True)
        Controls.Add(modernStyle.CreateRoot(modernStyle.CreateHeader("Раскладка балок", "Марки балок по пролётам и рядам, режим раскладки, зазоры и смещения (мм)."), content, footer))

        AddHandler subobjectCombo.SelectedIndexChanged, AddressOf SubobjectChanged
        AddHandler structureCombo.SelectedIndexChanged, AddressOf StructureChanged
        ' A mode change only switches which inputs are enabled. The grids keep their contents.
        AddHandler modeCombo.SelectedIndexChanged, Sub() UpdateModeState()
        ' Changing the span or row count rebuilds both grids. RebuildGrids carries over lengths
        ' and beam cells whose span and row still exist.
        AddHandler spanCountBox.ValueChanged, Sub() RebuildGrids()
        AddHandler rowCountBox.ValueChanged, Sub() RebuildGrids()
        AddHandler albumCombo.SelectedIndexChanged, AddressOf AlbumChanged
        AddHandler beamGrid.CellValueChanged, AddressOf BeamCellChanged
        ' A combo cell stays dirty until focus leaves it. Committing on every change raises
        ' CellValueChanged, and so BeamCellChanged, as soon as a mark is picked.
        AddHandler beamGrid.CurrentCellDirtyStateChanged, Sub()
                                                              If beamGrid.IsCurrentCellDirty Then beamGrid.CommitEdit(DataGridViewDataErrorContexts.Commit)
                                                          End Sub
        ' A combo cell whose value is not among its items would raise a data error. Such errors
        ' are dropped here, and SetCell also adds an unknown mark to the cell's items.
        AddHandler beamGrid.DataError, Sub(sender, e) e.ThrowException = False
        ' Setting the index fires UpdateModeState, so the enabled state matches the first mode
        ' from the start.
        modeCombo.SelectedIndex = 0
        surfaceCombo.SelectedIndex = 0
        ' Selecting the first album fills markCombo through AlbumChanged. With an empty catalogue
        ' both combos stay empty.
        If albumCombo.Items.Count > 0 Then albumCombo.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Minimum and Maximum are set before Value because NumericUpDown rejects a value outside its
    ''' range. Setting Value last keeps it valid for every call in InitializeDialog.
    ''' </summary>
    Private Shared Sub ConfigureNumber(box As NumericUpDown, minimum As Decimal, maximum As Decimal, value As Decimal, decimals As Integer)
        box.Minimum = minimum
        box.Maximum = maximum
        box.DecimalPlaces = decimals
        box.Value = value
        box.Dock = DockStyle.Fill
    End Sub

    ''' <summary>
    ''' Even columns hold captions and size to them. Odd columns share the width equally: for
    ''' example, six columns give columns 1, 3 and 5 one third each.
    ''' </summary>
    Private Shared Function NewTable(columns As Integer, rows As Integer) As TableLayoutPanel
        Dim table As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = columns, .RowCount = rows, .Margin = Padding.Empty}
        For index As Integer = 0 To columns - 1
            ' Math.Max keeps a one-column table from dividing by zero, since 1 \ 2 is 0.
            table.ColumnStyles.Add(If(index Mod 2 = 0, New ColumnStyle(SizeType.AutoSize), New ColumnStyle(SizeType.Percent, 100.0F / Math.Max(1, columns \ 2))))
        Next
        For index As Integer = 0 To rows - 1
            ' Every row gets the same share of the height; for example, three rows get 33.3% each.
            table.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F / rows))
        Next
        Return table
    End Function

    ''' <summary>
    ''' The caption goes in the given column and the control in the next one, so callers pass even
    ''' columns to match the layout from NewTable.
    ''' </summary>
    Private Shared Sub AddField(table As TableLayoutPanel, caption As String, control As Control, column As Integer, row As Integer)
        table.Controls.Add(New Label() With {.Text = caption, .AutoSize = True, .Margin = New Padding(0, 6, 6, 0)}, column, row)
        table.Controls.Add(control, column + 1, row)
    End Sub

    Private Function Caption(text As String) As Label
        ' These are bold captions for the target row and album bar. AddField makes plain labels
        ' for the parameter fields instead.
        Return New Label() With {.Text = text, .AutoSize = True, .Font = modernStyle.BoldFont, .ForeColor = BridgeModernDialogStyle.TextColor, .Margin = New Padding(0, 8, 8, 0)}
    End Function

    Private Function SecondaryButton(text As String, handler As EventHandler) As Button
        Dim result As New Button() With {.Text = text, .Dock = DockStyle.Fill, .Height = 32, .Margin = New Padding(6, 2, 0, 2)}
        modernStyle.ConfigureButton(result, False)
        AddHandler result.Click, handler
        Return result
    End Function

#End Region

#Region "Choices"

    ''' <summary>
    ''' This lists the sub-objects and preselects the one that ResolveEntry reports, falling back to
    ''' the first.
    ''' </summary>
    Private Sub LoadSubobjects()
        ' The flag is held while the list is cleared and refilled, so a clear that drops a
        ' selection does not run SubobjectChanged on a half-built list.
        _loading = True
        subobjectCombo.Items.Clear()
        For Each choice In RopExample1.RopExample1Module.SubobjectChoices()
            subobjectCombo.Items.Add(choice)
        Next
        Dim entry = RopExample1.RopExample1Module.ResolveEntry(quiet:=True)
        ' The flag is lowered before SelectedIndex is set, so that assignment does run
        ' SubobjectChanged.
        _loading = False
        If subobjectCombo.Items.Count = 0 Then
            statusLabel.Text = "В проекте нет модели мостов: создайте её командой «Создать сооружение»."
            ' Even with no model, the grids are built from the default counts so the form shows
            ' empty span and row cells.
            RebuildGrids()
            Return
        End If
        Dim index As Integer = 0
        If entry IsNot Nothing Then
            For position As Integer = 0 To subobjectCombo.Items.Count - 1
                ' The loop does not stop early: if several items share the entry's Id, the last
                ' one is chosen. With no match, index stays 0.
                If DirectCast(subobjectCombo.Items(position), BridgeDeckSubobjectChoice).Id = entry.Id Then index = position
            Next
        End If
        subobjectCombo.SelectedIndex = index
    End Sub

    ''' <summary>
    ''' This resolves the model entry for the chosen sub-object and lists its structures. Setting
    ''' the structure index then runs StructureChanged.
    ''' </summary>
    Private Sub SubobjectChanged(sender As Object, e As EventArgs)
        If _loading Then Return
        Dim choice = TryCast(subobjectCombo.SelectedItem, BridgeDeckSubobjectChoice)
        ' An unresolved choice leaves _entry Nothing. The structure list then stays empty and the
        ' method reports that there are no structures.
        _entry = If(choice Is Nothing, Nothing, RopExample1.RopExample1Module.ResolveEntry(choice.Id, quiet:=True))
        structureCombo.Items.Clear()
        If _entry IsNot Nothing AndAlso _entry.Root IsNot Nothing Then
            For Each item In RopExample1.BridgeStructureChoices.GetStructureChoices(_entry.Root.Drawing, False)
                structureCombo.Items.Add(item)
            Next
        End If
        If structureCombo.Items.Count = 0 Then
            statusLabel.Text = "В подобъекте нет сооружений: задайте их командой «Параметры сооружения»."
            RebuildGrids()
            Return
        End If
        ' The structure reported here becomes the preselected item; if no item has its Id, the
        ' first structure is used.
        Dim selectedId = RopExample1.RopExample1Module.ResolveStructureId(_entry.Root.Drawing, Nothing)
        Dim index As Integer = 0
        For position As Integer = 0 To structureCombo.Items.Count - 1
            If DirectCast(structureCombo.Items(position), BridgeDeckStructureChoice).Id = selectedId Then index = position
        Next
        structureCombo.SelectedIndex = index
    End Sub

    ''' <summary>The form takes the bridge's stored layout: widths, rows, offsets, spans and beams.</summary>
    Private Sub StructureChanged(sender As Object, e As EventArgs)
        Dim axis = SelectedAxis()
        Dim bridge = If(axis Is Nothing, Nothing, axis.getBridge())
        If bridge Is Nothing Then Return
        ' Several boxes change below, including the span and row counts. The flag stops each
        ' change from rebuilding the grids, and a single RebuildGrids follows the Finally.
        _loading = True
        Try
            ' Widths are taken only when the stored value is positive, so an unset width keeps the
            ' box's current value.
            If bridge.LeftStructureWidth > 0.0 Then leftWidthBox.Value = Clamp(leftWidthBox, bridge.LeftStructureWidth)
            If bridge.RightStructureWidth > 0.0 Then rightWidthBox.Value = Clamp(rightWidthBox, bridge.RightStructureWidth)
            ' The bridge keeps the offsets in metres and the boxes show millimetres. For example,
            ' a transverse offset of 0.35 m shows as 350.
            transverseOffsetBox.Value = Clamp(transverseOffsetBox, bridge.TransverseOffset * 1000.0)
            startOffsetBox.Value = Clamp(startOffsetBox, bridge.HorizontalOffset * 1000.0)
            ' A stored True selects the bridge deck surface. False or no value selects the design
            ' surface of the alignment.
            surfaceCombo.SelectedIndex = If(bridge.UseStructureParametersSurface.GetValueOrDefault(), 1, 0)
            Dim rows = bridge.getConditionalRows()
            If rows.Count > 0 Then
                rowCountBox.Value = Clamp(rowCountBox, rows.Count)
                If rows.Count > 1 Then
                    ' Each conditional row value is {transverse offset, cover} in metres, as
                    ' RunPlacement writes them. The step is read from the first two rows: offsets
                    ' −1.0 and 1.0 give 2000 mm.
                    Dim values = rows.Values.Select(Function(item) item(0)).ToList()
                    rowStepBox.Value = Clamp(rowStepBox, Math.Abs(values(1) - values(0)) * 1000.0)
                End If
                ' The cover is the second value of the first row; for example, 0.1 m gives 100 mm.
                coverBox.Value = Clamp(coverBox, rows.First().Value(1) * 1000.0)
            End If
            If bridge.ProletCount > 0 Then spanCountBox.Value = Clamp(spanCountBox, bridge.ProletCount)
        Finally
            _loading = False
        End Try
        RebuildGrids()
        ' Existing beams fill the grid with their album and mark.
        Dim objects = bridge.getBridgeObjects(axis.DWGEntity)
        Dim beams = bridge.getBeams(objects)
        ' Column and row Tags carry the 1-based span and row numbers used as keys in the beam
        ' dictionary. Cells with no stored beam keep whatever RebuildGrids carried over.
        For Each column As DataGridViewColumn In beamGrid.Columns
            For Each row As DataGridViewRow In beamGrid.Rows
                Dim span = CInt(column.Tag)
                Dim rowNumber = CInt(row.Tag)
                If Not beams.ContainsKey(span) OrElse Not beams(span).ContainsKey(rowNumber) Then Continue For
                Dim beam = beams(span)(rowNumber).getBeamI()
                If beam Is Nothing OrElse String.IsNullOrWhiteSpace(beam.nameAlbum) Then Continue For
                SetCell(row.Cells(column.Index), beam.nameAlbum, beam.model)
            Next
        Next
        ' The gap box takes the clearance of the defining support, in metres converted to
        ' millimetres, when that clearance is positive.
        Dim definingRecord = Pillar.GetDefiningAxis(objects)
        Dim pillarData = If(definingRecord Is Nothing, Nothing, definingRecord.getPillar())
        If pillarData IsNot Nothing AndAlso pillarData.Clearence > 0.0 Then gapBox.Value = Clamp(gapBox, pillarData.Clearence * 1000.0)
        statusLabel.Text = "Сооружение «" & bridge.NameBridge & "», трасса «" & bridge.AlignmentName & "»."
    End Sub

    ''' <summary>
    ''' Returns the axis record of the selected structure, or Nothing when there is no selection or
    ''' no entry.
    ''' </summary>
    Private Function SelectedAxis() As StructureElement
        Dim choice = TryCast(structureCombo.SelectedItem, BridgeDeckStructureChoice)
        If choice Is Nothing OrElse _entry Is Nothing Then Return Nothing
        ' Read again: the record on the drawing may have changed since the list was filled.
        Return RopExample1.BridgeStructureChoices.FindStructureAxis(_entry.Root.Drawing, choice.Id)
    End Function

    ''' <summary>
    ''' The value is rounded to the box's decimals and clamped to its range, while NaN and infinity
    ''' keep the current value. For example, 2000.4 in the row step box becomes 2000, and a width of
    ''' 150 becomes 100.
    ''' </summary>
    Private Shared Function Clamp(box As NumericUpDown, value As Double) As Decimal
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then Return box.Value
        Return Math.Min(box.Maximum, Math.Max(box.Minimum, CDec(Math.Round(value, box.DecimalPlaces))))
    End Function

    Private Sub UpdateModeState()
        ' Math.Max turns the −1 of an empty selection into FixedLength.
        Dim mode = CType(Math.Max(0, modeCombo.SelectedIndex), LayoutMode)
        ' The fixed-length mode uses only the support gap. Both span-length modes need the lengths
        ' grid, and only the last mode uses the maximum gap.
        spanLengthGrid.Enabled = mode <> LayoutMode.FixedLength
        maxGapBox.Enabled = mode = LayoutMode.MaximumGap
        gapBox.Enabled = mode = LayoutMode.FixedLength
    End Sub

    ''' <summary>Span columns (Tag = span number) and row lines (Tag = row number) of both grids.</summary>
    Private Sub RebuildGrids()
        ' During a batch update the caller runs RebuildGrids once itself after lowering the flag.
        If _loading Then Return
        Dim spans = CInt(spanCountBox.Value)
        Dim rows = CInt(rowCountBox.Value)
        Dim oldLengths As New Dictionary(Of Integer, Object)()
        ' The lengths grid has at most its one row, so row 0 holds every length.
        If spanLengthGrid.Rows.Count > 0 Then
            For Each column As DataGridViewColumn In spanLengthGrid.Columns
                oldLengths(CInt(column.Tag)) = spanLengthGrid.Rows(0).Cells(column.Index).Value
            Next
        End If
        Dim oldCells As New Dictionary(Of String, Tuple(Of String, String))()
        For Each row As DataGridViewRow In beamGrid.Rows
            For Each cell As DataGridViewCell In row.Cells
                Dim payload = TryCast(cell.Tag, String())
                ' Only cells that carry an album array are kept, keyed as "span:row" (for example
                ' "2:3"), together with the mark text.
                If payload IsNot Nothing AndAlso payload.Length > 0 Then oldCells(CInt(beamGrid.Columns(cell.ColumnIndex).Tag) & ":" & CInt(row.Tag)) = Tuple.Create(payload(0), Convert.ToString(cell.Value))
            Next
        Next

        spanLengthGrid.Columns.Clear()
        beamGrid.Columns.Clear()
        For span As Integer = 1 To spans
            spanLengthGrid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "Пролёт " & span.ToString(), .Tag = span, .SortMode = DataGridViewColumnSortMode.NotSortable})
            ' Beam cells are combo columns. SetCell fills each cell with its own mark list,
            ' because albums can differ from cell to cell.
            beamGrid.Columns.Add(New DataGridViewComboBoxColumn() With {.HeaderText = "Пролёт " & span.ToString(), .Tag = span, .FlatStyle = FlatStyle.Flat, .SortMode = DataGridViewColumnSortMode.NotSortable})
        Next
        spanLengthGrid.Rows.Add()
        spanLengthGrid.Rows(0).HeaderCell.Value = "Длина, м"
        For span As Integer = 1 To spans
            Dim value As Object = Nothing
            ' Cells are addressed as span − 1 because the columns were just added in span order.
            If oldLengths.TryGetValue(span, value) Then spanLengthGrid.Rows(0).Cells(span - 1).Value = value
        Next
        For row As Integer = 1 To rows
            Dim index = beamGrid.Rows.Add()
            beamGrid.Rows(index).Tag = row
            beamGrid.Rows(index).HeaderCell.Value = "Ряд " & row.ToString()
            For span As Integer = 1 To spans
                Dim old As Tuple(Of String, String) = Nothing
                ' A restored cell goes through SetCell again, so its mark list is read anew from
                ' the album.
                If oldCells.TryGetValue(span & ":" & row, old) Then SetCell(beamGrid.Rows(index).Cells(span - 1), old.Item1, old.Item2)
            Next
        Next
        ' This reapplies the mode's enabled state to the rebuilt grids.
        UpdateModeState()
    End Sub

    Private Sub AlbumChanged(sender As Object, e As EventArgs)
        markCombo.Items.Clear()
        ' TryCast gives Nothing when nothing is selected, and MarksOf then returns an empty list.
        For Each mark In MarksOf(TryCast(albumCombo.SelectedItem, String))
            markCombo.Items.Add(mark)
        Next
        If markCombo.Items.Count > 0 Then markCombo.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Returns the marks of an album in the album's own order. An unknown or empty album name gives
    ''' an empty list.
    ''' </summary>
    Private Function MarksOf(album As String) As List(Of String)
        Dim path = ResolveAlbum(album)
        If String.IsNullOrWhiteSpace(path) Then Return New List(Of String)()
        Try
            Return albumCache.ReadAlbum(path).Select(Function(beam) beam.model).ToList()
        Catch ex As Exception
            statusLabel.Text = "Альбом «" & album & "» не читается: " & ex.Message
            Return New List(Of String)()
        End Try
    End Function

    ''' <summary>The XML of an album of the catalogue, or Nothing.</summary>
    Private Function ResolveAlbum(album As String) As String
        If String.IsNullOrWhiteSpace(album) Then Return Nothing
        ' The name is trimmed and compared ignoring case. The first catalogue entry with that name
        ' wins, and FirstOrDefault gives Nothing when none match.
        Return albums.Where(Function(item) String.Equals(item.AlbumName, album.Trim(), StringComparison.OrdinalIgnoreCase)).Select(Function(item) item.XmlPath).FirstOrDefault()
    End Function

    ''' <summary>A grid cell holds the mark as its value and the album in its Tag.</summary>
    Private Sub SetCell(cell As DataGridViewCell, album As String, mark As String)
        ' Only combo cells are filled, so a call with another cell type does nothing.
        Dim combo = TryCast(cell, DataGridViewComboBoxCell)
        If combo Is Nothing Then Return
        combo.Items.Clear()
        For Each item In MarksOf(album)
            combo.Items.Add(item)
        Next
        ' A mark that the album does not list, such as one stored on the drawing or in a scheme,
        ' is added so the cell can still show it.
        If Not String.IsNullOrEmpty(mark) AndAlso Not combo.Items.Contains(mark) Then combo.Items.Add(mark)
        ' The album goes into a one-element String array in the Tag. RebuildGrids, SaveScheme and
        ' BeamCellChanged all read the Tag in that form.
        combo.Tag = New String() {album}
        combo.Value = mark
        combo.ToolTipText = album
    End Sub

    ''' <summary>
    ''' Every beam cell gets the same album and mark. Both must be chosen first; otherwise a message
    ''' is shown and no cell changes.
    ''' </summary>
    Private Sub FillAllCells(sender As Object, e As EventArgs)
        Dim album = TryCast(albumCombo.SelectedItem, String)
        Dim mark = TryCast(markCombo.SelectedItem, String)
        If String.IsNullOrWhiteSpace(album) OrElse String.IsNullOrWhiteSpace(mark) Then
            MessageBox.Show(Me, "Выберите альбом и марку балки.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        For Each row As DataGridViewRow In beamGrid.Rows
            For Each cell As DataGridViewCell In row.Cells
                SetCell(cell, album, mark)
            Next
        Next
    End Sub

    ''' <summary>A cell without an album takes the album chosen above when a mark is picked.</summary>
    Private Sub BeamCellChanged(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
        Dim cell = beamGrid.Rows(e.RowIndex).Cells(e.ColumnIndex)
        ' An album already in the Tag is kept, so picking a mark never moves a cell to another
        ' album.
        If cell.Tag Is Nothing AndAlso albumCombo.SelectedItem IsNot Nothing Then cell.Tag = New String() {CStr(albumCombo.SelectedItem)}
    End Sub

#End Region

#Region "Scheme library"

    Private Shared ReadOnly Property SchemesDirectory As String
        Get
            ' Schemes are kept as JSON files in a fixed folder under the user's local application
            ' data.
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Mirobex", "DesignBridge", "BeamSchemes")
        End Get
    End Property

    Private Sub SaveScheme(sender As Object, e As EventArgs)
        ' CreateDirectory does nothing when the folder exists. The call makes sure the dialog's
        ' initial folder is there.
        Directory.CreateDirectory(SchemesDirectory)
        Using dialog As New SaveFileDialog() With {.InitialDirectory = SchemesDirectory, .Filter = "Схема раскладки (*.json)|*.json", .DefaultExt = "json"}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            ' Decimal box values widen to Double here. Widths stay in metres and the rest stay in
            ' millimetres, as the property names say.
            Dim scheme As New PlacementScheme With {
                .Mode = modeCombo.SelectedIndex, .LeftWidth = leftWidthBox.Value, .RightWidth = rightWidthBox.Value,
                .RowCount = CInt(rowCountBox.Value), .RowStepMillimetres = rowStepBox.Value,
                .TransverseOffsetMillimetres = transverseOffsetBox.Value, .StartOffsetMillimetres = startOffsetBox.Value,
                .CoverMillimetres = coverBox.Value, .GapMillimetres = gapBox.Value, .MaximumGapMillimetres = maxGapBox.Value}
            For Each column As DataGridViewColumn In spanLengthGrid.Columns
                Dim value As Double
                ' The lengths are saved in every mode, so their count also records the span count
                ' for LoadScheme.
                scheme.SpanLengths.Add(If(TryReadLength(spanLengthGrid.Rows(0).Cells(column.Index).Value, value), value, 0.0))
            Next
            For Each row As DataGridViewRow In beamGrid.Rows
                For Each cell As DataGridViewCell In row.Cells
                    Dim payload = TryCast(cell.Tag, String())
                    ' Every cell is written, including ones with no album, as {span, row, album or
                    ' "", mark}.
                    scheme.Cells.Add({CInt(beamGrid.Columns(cell.ColumnIndex).Tag).ToString(), CInt(row.Tag).ToString(), If(payload Is Nothing, "", payload(0)), Convert.ToString(cell.Value)})
                Next
            Next
            Try
                File.WriteAllText(dialog.FileName, JsonConvert.SerializeObject(scheme, Formatting.Indented))
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                MessageBox.Show(Me, "Схема не сохранена: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    Private Sub LoadScheme(sender As Object, e As EventArgs)
        Directory.CreateDirectory(SchemesDirectory)
        Using dialog As New OpenFileDialog() With {.InitialDirectory = SchemesDirectory, .Filter = "Схема раскладки (*.json)|*.json"}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim scheme As PlacementScheme
            Try
                ' Any read or parse failure, including an empty file that deserializes to Nothing,
                ' ends here with a message and leaves the form unchanged.
                scheme = JsonConvert.DeserializeObject(Of PlacementScheme)(File.ReadAllText(dialog.FileName))
                If scheme Is Nothing Then Throw New InvalidDataException("Файл пуст.")
            Catch ex As Exception
                MessageBox.Show(Me, "Схема не читается: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End Try
            ' The flag stops each count box from rebuilding the grids. The mode combo's handler is
            ' not gated, so UpdateModeState still runs for the mode change.
            _loading = True
            modeCombo.SelectedIndex = Math.Max(0, Math.Min(2, scheme.Mode))
            leftWidthBox.Value = Clamp(leftWidthBox, scheme.LeftWidth)
            rightWidthBox.Value = Clamp(rightWidthBox, scheme.RightWidth)
            rowCountBox.Value = Clamp(rowCountBox, scheme.RowCount)
            rowStepBox.Value = Clamp(rowStepBox, scheme.RowStepMillimetres)
            transverseOffsetBox.Value = Clamp(transverseOffsetBox, scheme.TransverseOffsetMillimetres)
            startOffsetBox.Value = Clamp(startOffsetBox, scheme.StartOffsetMillimetres)
            coverBox.Value = Clamp(coverBox, scheme.CoverMillimetres)
            gapBox.Value = Clamp(gapBox, scheme.GapMillimetres)
            maxGapBox.Value = Clamp(maxGapBox, scheme.MaximumGapMillimetres)
            ' The span count comes from the number of saved lengths, at least 1, and is clamped to
            ' the box range of 1–60.
            spanCountBox.Value = Clamp(spanCountBox, Math.Max(1, scheme.SpanLengths.Count))
            _loading = False
            ' The grids are rebuilt once for the new counts, carrying over any old cells whose
            ' span and row still exist before the scheme's values overwrite them.
            RebuildGrids()
            For index As Integer = 0 To Math.Min(scheme.SpanLengths.Count, spanLengthGrid.ColumnCount) - 1
                ' Saved zeros mark lengths that were unreadable at save time, so they come back as
                ' empty cells.
                spanLengthGrid.Rows(0).Cells(index).Value = If(scheme.SpanLengths(index) > 0.0, CObj(scheme.SpanLengths(index)), Nothing)
            Next
            For Each item In scheme.Cells
                If item Is Nothing OrElse item.Length < 4 Then Continue For
                Dim span, row As Integer
                If Not Integer.TryParse(item(0), span) OrElse Not Integer.TryParse(item(1), row) Then Continue For
                ' Entries outside the rebuilt grid, for example a row 7 after the row count was
                ' clamped lower, are skipped.
                If span < 1 OrElse span > beamGrid.ColumnCount OrElse row < 1 OrElse row > beamGrid.RowCount Then Continue For
                ' An entry with an empty album still gets its mark. MarksOf returns no list for
                ' it, so the mark becomes the cell's only item.
                SetCell(beamGrid.Rows(row - 1).Cells(span - 1), item(2), item(3))
            Next
        End Using
    End Sub

#End Region

#Region "Placement"

    Private Shared Function TryReadLength(value As Object, ByRef length As Double) As Boolean
        ' A comma becomes a dot and the text is parsed with the invariant culture, so both "24,5"
        ' and "24.5" read as 24.5.
        Dim text = Convert.ToString(value, Globalization.CultureInfo.CurrentCulture).Trim().Replace(","c, "."c)
        ' Empty text, zero, negative values, NaN and infinity all fail, so a true result means a
        ' positive finite length in metres.
        Return text.Length > 0 AndAlso Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, length) AndAlso length > 0.0 AndAlso Not Double.IsInfinity(length)
    End Function

    ''' <summary>Checks the inputs; a message for the first wrong one, else Nothing.</summary>
    Private Function ValidateInputs(ByRef spanLengths As List(Of Double)) As String
        spanLengths = New List(Of Double)()
        If _entry Is Nothing OrElse _entry.Root Is Nothing Then Return "Не выбран подобъект с моделью мостов."
        If SelectedAxis() Is Nothing Then Return "Не выбрано сооружение."
        Dim mode = CType(Math.Max(0, modeCombo.SelectedIndex), LayoutMode)
        If mode <> LayoutMode.FixedLength Then
            For Each column As DataGridViewColumn In spanLengthGrid.Columns
                Dim length As Double
                If Not TryReadLength(spanLengthGrid.Rows(0).Cells(column.Index).Value, length) Then
                    ' The first unreadable length becomes the current cell, so the user lands on
                    ' the cell the message names.
                    spanLengthGrid.CurrentCell = spanLengthGrid.Rows(0).Cells(column.Index)
                    Return "Не задана длина пролёта №" & CInt(column.Tag).ToString() & "."
                End If
                spanLengths.Add(length)
            Next
        End If
        ' The beam grid check is handed to the validator together with ResolveAlbum, which it can
        ' use to turn cell albums into catalogue paths.
        Return BridgeBeamAlbumSelectionValidator.Validate(beamGrid, AddressOf ResolveAlbum)
    End Function

    ''' <summary>
    ''' Input problems show a warning and keep the form open. Placement problems show an error and
    ''' also keep it open, and only a full run closes the form with OK.
    ''' </summary>
    Private Sub AcceptDialog(sender As Object, e As EventArgs)
        Dim spanLengths As List(Of Double) = Nothing
        Dim failure = ValidateInputs(spanLengths)
        If Not String.IsNullOrEmpty(failure) Then
            MessageBox.Show(Me, failure, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            Cursor = Cursors.WaitCursor
            ' The placement maps span number to row number to the beam read from the grid and
            ' album catalogue, in the form CheckMaximumGap and RunPlacement take.
            Dim placement = BridgeBeamPlacementSnapshot.Capture(beamGrid, AddressOf ResolveAlbum)
            Dim mode = CType(Math.Max(0, modeCombo.SelectedIndex), LayoutMode)
            ' The gap check runs before RunPlacement, so an oversized gap stops the run before any
            ' transaction starts.
            If mode = LayoutMode.MaximumGap Then CheckMaximumGap(placement, spanLengths)
            RunPlacement(placement, mode, spanLengths)
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            Dim message = ex.Message
            Dim aggregate = TryCast(ex, AggregateException)
            ' An aggregate failure is shown as one message per inner exception, each on its own
            ' line.
            If aggregate IsNot Nothing Then message = String.Join(Environment.NewLine, aggregate.Flatten().InnerExceptions.Select(Function(item) item.Message))
            MessageBox.Show(Me, message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' The cursor is restored on both success and failure.
            Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>In every span the gap the longest beam leaves may not exceed the maximum.</summary>
    Private Sub CheckMaximumGap(placement As Dictionary(Of Integer, Dictionary(Of Integer, BeamI)), spanLengths As List(Of Double))
        ' The maximum is read from the box in millimetres and converted to metres; for example,
        ' 200 becomes 0.2.
        Dim maximum = CDbl(maxGapBox.Value) / 1000.0
        For Each span In placement
            ' Span keys are 1-based, so span k uses spanLengths(k − 1). Every span key in the
            ' placement must fall within the lengths list.
            Dim length = spanLengths(span.Key - 1)
            For Each beam In span.Value.Values
                ' Every beam in the span is checked. For example, a 24.00 m span with a 23.88 m
                ' beam leaves 0.12 m, within a 0.2 m maximum, while a 23.70 m beam leaves 0.30 m
                ' and fails, reported as 300 mm.
                Dim gap = length - beam.lenght
                ' The 1e-6 m tolerance stops rounding noise from failing a beam that fits exactly;
                ' anything clearly negative means the beam is longer than its span.
                If gap < -0.000001 Then Throw New InvalidOperationException("Балка «" & beam.model & "» длиннее пролёта №" & span.Key.ToString() & ".")
                If gap > maximum + 0.000001 Then
                    Throw New InvalidOperationException("Зазор в пролёте №" & span.Key.ToString() & " (" & Math.Round(gap * 1000.0).ToString() & " мм) больше максимального.")
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Stores the bridge parameters and rows, resolves the row trajectories, and places the beams
    ''' (and refreshes the supports) in one transaction of the bridges model.
    ''' </summary>
    Private Sub RunPlacement(placement As Dictionary(Of Integer, Dictionary(Of Integer, BeamI)), mode As LayoutMode, spanLengths As List(Of Double))
        Dim root = _entry.Root
        Dim axis = SelectedAxis()
        Dim bridge As Bridges = axis.getBridge()
        If bridge Is Nothing Then Throw New InvalidOperationException("Не удалось прочитать параметры сооружения.")
        Dim alignment = RopExample1.RopExample1Module.RequireAlignment(bridge.AlignmentName)
        Dim templateXml = RopExample1.RopExample1Module.TemplateXml
        Dim projectBridge As New ProjectBridge With {.BridgeModel = root.Arrangement, .ActivDocument = root.Drawing, .ProjectAlignment = alignment}

        ' Rows: symmetric about the structure axis, numbered from the left.
        Dim rowCount = CInt(rowCountBox.Value)
        ' The row step, offset and cover boxes are in millimetres, so each is divided by 1000 to
        ' give metres.
        Dim rowStep = CDbl(rowStepBox.Value) / 1000.0
        Dim axisOffset = CDbl(transverseOffsetBox.Value) / 1000.0
        Dim cover = CDbl(coverBox.Value) / 1000.0
        Dim rowOffsets As New Dictionary(Of Integer, Double())()
        For row As Integer = 1 To rowCount
            ' A row offset is axisOffset + (row − (n + 1)/2) × step. With 3 rows, a 2 m step and
            ' no axis offset, rows 1–3 sit at −2, 0 and +2; with 4 rows they sit at −3, −1, 1 and
            ' 3. The cover is stored with each row.
            rowOffsets.Add(row, New Double() {axisOffset + (row - (rowCount + 1) / 2.0) * rowStep, cover})
        Next
        Dim gap = CDbl(gapBox.Value) / 1000.0

        ' Both delegates are handed to the model transaction. The first stores the parameters and
        ' places the beams; the second re-reads the objects and rebuilds the existing supports.
        BridgeRebuildService.ExecuteBeamPlacementTransaction(
            root,
            axis.DWGEntity,
            Sub()
                bridge.LeftStructureWidth = CDbl(leftWidthBox.Value)
                bridge.RightStructureWidth = CDbl(rightWidthBox.Value)
                bridge.TransverseOffset = axisOffset
                bridge.HorizontalOffset = CDbl(startOffsetBox.Value) / 1000.0
                bridge.UseStructureParametersSurface = surfaceCombo.SelectedIndex = 1
                ' The fixed-length mode maps to fixedBeamLenght. Both span-length modes map to
                ' float.
                bridge.TypeBridge = If(mode = LayoutMode.FixedLength, Bridges.typePlacementBeam.fixedBeamLenght, Bridges.typePlacementBeam.float)
                ' The span count stored on the bridge is the number of spans in the placement
                ' snapshot.
                bridge.ProletCount = placement.Count
                bridge.ConditionalRows = rowOffsets.ToDictionary(Function(pair) pair.Key, Function(pair) pair.Value)
                ' The bridge is serialized into the axis record before it is written back to the
                ' drawing. A failed write raises an exception.
                axis.KeyParameter = JsonConvert.SerializeObject(bridge)
                If Not FuncXRecords.setXRecords(axis.DWGEntity, StructureElement.tableXRecords.PROJECT_STRUCTURES, axis, "") Then
                    Throw New InvalidOperationException("Не удалось сохранить параметры сооружения.")
                End If

                ' The objects are read after the bridge record is saved.
                Dim objects = bridge.getBridgeObjects(axis.DWGEntity)
                BridgeRotationService.ConfigureSupportSurfaces(projectBridge, axis.IdStructure, bridge, False)
                ' The row trajectories are resolved from the row offsets just stored and applied
                ' to the objects before the beams and supports are built.
                Dim trajectories = BridgeRebuildService.ResolvePlacementTrajectories(axis.IdStructure, alignment, objects, rowOffsets)
                BridgeRebuildService.ApplyResolvedPlacementTrajectories(objects, trajectories)

                ' Beams keep the id (and axis entity) of the beam already in their span and row.
                Dim beams As New Dictionary(Of Integer, Dictionary(Of Integer, StructureElement))()
                For Each span In placement
                    beams.Add(span.Key, New Dictionary(Of Integer, StructureElement)())
                    For Each item In span.Value
                        ' An existing axis beam in the same span and row gives its id and entity
                        ' to the new record, so placement reuses it instead of adding a second
                        ' one.
                        Dim existing = CalculationBeams.getAxisBeam(objects, span.Key, item.Key)
                        beams(span.Key).Add(item.Key, New StructureElement With {
                            .Name = StructureElement.typeObject.axisBeam,
                            .ClassObject = StructureElement.classStructure.BeamI,
                            .IdStructure = axis.IdStructure,
                            .IdElement = If(existing Is Nothing, Guid.NewGuid().ToString(), existing.IdElement),
                            .KeyParameter = JsonConvert.SerializeObject(item.Value),
                            .DWGEntity = If(existing Is Nothing, Nothing, existing.DWGEntity)})
                    Next
                Next

                ' Supports: the existing records with the gaps set here; in the span-length modes
                ' their axes stand across the alignment at the given lengths.
                Dim pillars = bridge.getPillars(objects, "")
                ' A layout of n spans has n + 1 supports, numbered from 1. The station starts at
                ' the bridge start plus the horizontal offset just stored.
                Dim supportCount = placement.Count + 1
                Dim station = bridge.startPlacementPosition + bridge.HorizontalOffset
                Dim definingLine As DwgLine = Nothing
                For number As Integer = 1 To supportCount
                    Dim record As StructureElement = Nothing
                    Dim list As List(Of StructureElement) = Nothing
                    ' When several records share a support number, the last non-Nothing one is
                    ' used. A missing number gets a new Pillar and, further down, a new record.
                    If pillars.TryGetValue(number, list) AndAlso list IsNot Nothing Then record = list.LastOrDefault(Function(item) item IsNot Nothing)
                    Dim supportData As Pillar = If(record Is Nothing, New Pillar(), record.getPillar())
                    If supportData Is Nothing Then Throw New InvalidOperationException("Параметры опоры №" & number.ToString() & " повреждены.")
                    supportData.Number = number
                    supportData.NumberPillar = number
                    ' The fixed-length mode overwrites all three gaps on every support. The
                    ' span-length modes keep each existing support's gaps and set them only on new
                    ' supports.
                    If mode = LayoutMode.FixedLength OrElse record Is Nothing Then
                        supportData.Clearence = gap
                        supportData.RightClearence = gap
                        supportData.MinClearence = gap
                    End If
                    If record Is Nothing Then
                        record = New StructureElement With {
                            .Label = "Мосты и путепроводы",
                            .Name = StructureElement.typeObject.axisPillar,
                            .ClassObject = If(number = 1 OrElse number = supportCount, StructureElement.classStructure.LastPillar, StructureElement.classStructure.MiddlePillar),
                            .Description = StructureElement.GetDescription(StructureElement.typeObject.axisPillar),
                            .IdStructure = axis.IdStructure,
                            .IdElement = Guid.NewGuid().ToString()}
                    End If
                    If mode <> LayoutMode.FixedLength Then
                        ' In the span-length modes each support axis is redrawn across the
                        ' alignment at its station, reusing the record's line object when it has
                        ' one.
                        record.DWGEntity = CrossLine(alignment, station, bridge, TryCast(record.DWGEntity, DwgLine))
                        ' The station advances by the span that follows this support. For example,
                        ' a start at 100 with lengths 24 and 33 gives supports at 100, 124 and
                        ' 157, and the last support adds nothing.
                        If number <= spanLengths.Count Then station += spanLengths(number - 1)
                    End If
                    record.KeyParameter = JsonConvert.SerializeObject(supportData)
                    ' Each support number keeps exactly one record from here on.
                    pillars(number) = New List(Of StructureElement) From {record}
                    If supportData.Defining AndAlso TypeOf record.DWGEntity Is DwgLine Then definingLine = DirectCast(record.DWGEntity, DwgLine)
                Next
                ' Supports past the new span count go.
                For Each number In pillars.Keys.Where(Function(value) value > supportCount).ToList()
                    For Each item In pillars(number)
                        If item IsNot Nothing AndAlso item.DWGEntity IsNot Nothing AndAlso root.Drawing.ActiveSpace.Entities.Contains(item.DWGEntity) Then root.Drawing.ActiveSpace.Entities.Remove(item.DWGEntity)
                    Next
                    pillars.Remove(number)
                Next
                ' When no support is marked defining with a line, support 1 becomes the defining
                ' one. Its line is used, or, if it has none, a new cross-line at the start station
                ' is built.
                If definingLine Is Nothing Then
                    Dim first = pillars(1)(0)
                    Dim firstPillar = first.getPillar()
                    firstPillar.Defining = True
                    first.KeyParameter = JsonConvert.SerializeObject(firstPillar)
                    definingLine = If(TryCast(first.DWGEntity, DwgLine), CrossLine(alignment, bridge.startPlacementPosition + bridge.HorizontalOffset, bridge, Nothing))
                End If

                ' Beams, supports, trajectories and the defining line go to the project bridge
                ' together, inside the first delegate of the transaction.
                projectBridge.PlacementStructureBeams(axis, beams, definingLine, pillars, trajectories, objects, String.Empty, templateXml)
            End Sub,
            Sub()
                Dim objects = bridge.getBridgeObjects(axis.DWGEntity)
                ' The surfaces are configured again with the flag set to True, before the existing
                ' supports are rebuilt from the freshly read objects.
                BridgeRotationService.ConfigureSupportSurfaces(projectBridge, axis.IdStructure, bridge, True)
                BridgeRotationService.RebuildExistingSupports(projectBridge, bridge, objects, templateXml)
            End Sub)
    End Sub

    ''' <summary>A support axis across the alignment at the station, as wide as the structure.</summary>
    Private Shared Function CrossLine(alignment As Topomatic.Alg.Alignment, station As Double, bridge As Bridges, reuse As DwgLine) As DwgLine
        Dim line = alignment.Plan.CompoundLine
        ' The line reaches 1.5 m past the wider side of the structure. For example, widths of 6
        ' and 5 with an offset of 0.5 give a half-length of 7.5 and endpoints at offsets −7.0 and
        ' +8.0.
        Dim half = Math.Max(bridge.LeftStructureWidth, bridge.RightStructureWidth) + 1.5
        Dim left As Vector2D, right As Vector2D
        ' If either end falls outside the alignment, the support cannot be placed, so the method
        ' throws with the station in the message.
        If Not line.StaOffsetToPos(station, bridge.TransverseOffset - half, left) OrElse
           Not line.StaOffsetToPos(station, bridge.TransverseOffset + half, right) Then
            Throw New InvalidOperationException("Опора на станции " & station.ToString("0.00") & " вне трассы.")
        End If
        ' A passed line is moved in place, so an existing support entity keeps its identity.
        ' Otherwise a new line is made.
        Dim result = If(reuse, New DwgLine())
        ' The plan points are lifted to 3D with a zero height.
        result.StartPoint = New Vector3D(left, 0.0)
        result.EndPoint = New Vector3D(right, 0.0)
        Return result
    End Function

#End Region

End Class
