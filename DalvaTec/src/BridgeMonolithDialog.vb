' A dialog for editing the monolithic infill settings of one bridge deck. Each grid row is one
' interval between two adjacent beam rows in a span, with type 1 (the gap between the two beams)
' and type 2 (start and end zones) switches and sizes. The constructor reconciles the incoming
' parameters against the beam layout, indexes the interval geometry by Id and fills the grid, and
' each row's Tag carries that Id back into the index. The dialog closes with OK after a validated
' capture into working. It closes with Retry when a target combo changes, so the caller can read
' Request, the requested ids and DraftParameters and reopen the dialog for another target.
' bindingTargets stops the combos from requesting a switch while their lists are filled in code.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.Windows.Forms

Partial Public NotInheritable Class BridgeMonolithDialog
    Inherits Form

    ''' <summary>
    ''' Draws a schematic of the selected row: two beams, green end zones for type 2 and a red band
    ''' between the beams for type 1. It is double buffered so repaints do not flicker.
    ''' </summary>
    Private NotInheritable Class MonolithPreviewPanel
        Inherits Panel

        Public Sub New()
            DoubleBuffered = True
        End Sub

        Friend Property Settings As PreviewSettings
            Get
                Return settingsValue
            End Get
            Set(value As PreviewSettings)
                ' Invalidate makes each assignment repaint, so UpdatePreview only has to swap in a
                ' new PreviewSettings to refresh the drawing.
                settingsValue = value
                Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
            ' Nothing means the grid has no current row, so only the background is drawn.
            If settingsValue Is Nothing Then Return
            Dim area = CType(ClientRectangle, RectangleF)
            ' Below 120 by 80 pixels the fixed 45-pixel margins and the legend leave no room for
            ' the beams.
            If area.Width < 120 OrElse area.Height < 80 Then Return
            Dim leftEdge = 45.0F
            Dim rightEdge = area.Width - 45.0F
            Dim topY = 32.0F
            Dim legendY = area.Height - 22.0F
            ' Worked sizing for a 200-pixel-high panel: legendY is 178, beamsHeight is max(40,
            ' 178-32-8) = 138, beamHeight is max(14, min(30, 46)) = 30, gap is max(8, 138-60) =
            ' 78, so the beams start at y 32 and y 140.
            Dim beamsHeight = Math.Max(40.0F, legendY - topY - 8.0F)
            Dim beamHeight = Math.Max(14.0F, Math.Min(30.0F, beamsHeight / 3.0F))
            Dim gap = Math.Max(8.0F, beamsHeight - beamHeight * 2.0F)
            Dim firstBeam = New RectangleF(leftEdge, topY, rightEdge - leftEdge, beamHeight)
            Dim secondBeam = New RectangleF(leftEdge, topY + beamHeight + gap, rightEdge - leftEdge, beamHeight)
            Using beamBrush = New SolidBrush(Color.FromArgb(255, 202, 143)),
                beamPen = New Pen(Color.FromArgb(184, 111, 45), 1.4F),
                type1Brush = New SolidBrush(Color.FromArgb(150, 239, 68, 68)),
                type2Brush = New SolidBrush(Color.FromArgb(150, 34, 197, 94)),
                textBrush = New SolidBrush(BridgeModernDialogStyle.TextColor)
                e.Graphics.FillRectangle(beamBrush, firstBeam)
                e.Graphics.DrawRectangle(beamPen, firstBeam.X, firstBeam.Y, firstBeam.Width, firstBeam.Height)
                e.Graphics.FillRectangle(beamBrush, secondBeam)
                e.Graphics.DrawRectangle(beamPen, secondBeam.X, secondBeam.Y, secondBeam.Width, secondBeam.Height)
                ' End zones take 22% of the beam width, capped at 82 pixels; a beam 510 pixels
                ' wide gives min(82, 112.2) = 82.
                Dim endWidth = Math.Min(82.0F, firstBeam.Width * 0.22F)
                ' A type 2 zone covers both beams and the gap between them, at the left end for
                ' Start and at the right end for Finish.
                If settingsValue.Start Then e.Graphics.FillRectangle(type2Brush, leftEdge, topY, endWidth, beamHeight * 2.0F + gap)
                If settingsValue.Finish Then e.Graphics.FillRectangle(type2Brush, rightEdge - endWidth, topY, endWidth, beamHeight * 2.0F + gap)
                ' The type 1 band spans only the gap between the beams and stops short of both end
                ' zones.
                If settingsValue.Type1 Then e.Graphics.FillRectangle(type1Brush, leftEdge + endWidth, firstBeam.Bottom, Math.Max(0.0F, firstBeam.Width - 2.0F * endWidth), gap)
                ' The caption shows the span number and the row-pair text exactly as the grid
                ' displays them.
                e.Graphics.DrawString("Пролёт " & settingsValue.Span.ToString() & " · " & settingsValue.Rows, Font, textBrush, leftEdge, 8.0F)
                e.Graphics.DrawString("красный — тип 1", Font, Brushes.Firebrick, leftEdge, legendY)
                e.Graphics.DrawString("зелёный — тип 2", Font, Brushes.SeaGreen, leftEdge + 150.0F, legendY)
            End Using
        End Sub

        Private settingsValue As PreviewSettings
    End Class

    ''' <summary>
    ''' A snapshot of one grid row for the preview. Finish is read from the grid column named "End".
    ''' </summary>
    Private NotInheritable Class PreviewSettings

        Public Span As Integer
        Public Rows As String
        Public Type1 As Boolean
        Public Start As Boolean
        Public Finish As Boolean
    End Class

    ''' <summary>
    ''' Text shown in a size cell when the value is automatic. ParseSetting accepts it in any letter
    ''' case, and also treats an empty cell as automatic.
    ''' </summary>
    Private Const AutomaticText As String = "Авто"
    Private ReadOnly modernStyle As New BridgeModernDialogStyle()
    ''' <summary>
    ''' The beam layout given to the constructor, passed unchanged to Reconcile, GetIntervals and
    ''' Validate.
    ''' </summary>
    Private ReadOnly beams As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement))
    ''' <summary>
    ''' Interval geometry keyed by interval Id with ordinal comparison. Every grid row's Tag must be
    ''' one of these keys, or the lookups throw.
    ''' </summary>
    Private ReadOnly layouts As Dictionary(Of String, BridgeMonolithIntervalGeometry)
    ''' <summary>
    ''' The accepted parameters. Only AcceptDialog replaces this field after construction, and only
    ''' after validation succeeds.
    ''' </summary>
    Private working As BridgeMonolithParameters
    ''' <summary>
    ''' True while a combo's DataSource or selection is set in code. Without it those assignments
    ''' would raise SelectedValueChanged, which would capture a draft and close the dialog.
    ''' </summary>
    Private bindingTargets As Boolean
    Private requestValue As BridgeDeckDialogRequest
    Private requestedSubobjectValue As String = String.Empty
    Private requestedStructureValue As String = String.Empty
    ''' <summary>
    ''' Set only by RequestSwitch to an unvalidated capture of the grid; it stays Nothing if the
    ''' user never switches target.
    ''' </summary>
    Private draftValue As BridgeMonolithParameters

    ''' <summary>
    ''' The order matters. working must be reconciled before BindRows reads it, layouts must exist
    ''' before any row is looked up, and InitializeDialog must create the columns before BindRows
    ''' adds rows positionally.
    ''' </summary>
    Public Sub New(initialParameters As BridgeMonolithParameters, beamLayout As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement)))
        beams = beamLayout
        working = BridgeMonolithGeometry.Reconcile(initialParameters, beams)
        layouts = BridgeMonolithGeometry.GetIntervals(beams).ToDictionary(Function(item) item.Id, StringComparer.Ordinal)
        InitializeDialog()
        BindRows()
    End Sub

    Public ReadOnly Property Parameters As BridgeMonolithParameters
        Get
            ' Returns the result of BridgeMonolithParametersStore.Clone, not the working field
            ' itself.
            Return BridgeMonolithParametersStore.Clone(working)
        End Get
    End Property

    Public ReadOnly Property DraftParameters As BridgeMonolithParameters
        Get
            ' Falls back to working when no switch was requested.
            Return BridgeMonolithParametersStore.Clone(If(draftValue, working))
        End Get
    End Property

    Public ReadOnly Property Request As BridgeDeckDialogRequest
        Get
            Return requestValue
        End Get
    End Property

    Public ReadOnly Property RequestedSubobjectId As String
        Get
            Return requestedSubobjectValue
        End Get
    End Property

    Public ReadOnly Property RequestedStructureId As String
        Get
            Return requestedStructureValue
        End Get
    End Property

    ''' <summary>
    ''' Null choices give an empty list. A non-blank selectedId is applied by value, and if nothing
    ''' ends up selected the first item is chosen. The Finally block clears bindingTargets even if
    ''' binding throws.
    ''' </summary>
    Public Sub SetSubobjectChoices(choices As IEnumerable(Of BridgeDeckSubobjectChoice), selectedId As String)
        bindingTargets = True
        Try
            subobjectCombo.DisplayMember = NameOf(BridgeDeckSubobjectChoice.DisplayName)
            subobjectCombo.ValueMember = NameOf(BridgeDeckSubobjectChoice.Id)
            subobjectCombo.DataSource = If(choices, Enumerable.Empty(Of BridgeDeckSubobjectChoice)()).ToList()
            If Not String.IsNullOrWhiteSpace(selectedId) Then subobjectCombo.SelectedValue = selectedId
            If subobjectCombo.SelectedIndex < 0 AndAlso subobjectCombo.Items.Count > 0 Then
                subobjectCombo.SelectedIndex = 0
            End If
        Finally
            bindingTargets = False
        End Try
    End Sub

    ''' <summary>
    ''' Same binding as SetSubobjectChoices, except that choices flagged IsNew are left out of the
    ''' list.
    ''' </summary>
    Public Sub SetStructureChoices(choices As IEnumerable(Of BridgeDeckStructureChoice), selectedId As String)
        bindingTargets = True
        Try
            structureCombo.DisplayMember = NameOf(BridgeDeckStructureChoice.DisplayName)
            structureCombo.ValueMember = NameOf(BridgeDeckStructureChoice.Id)
            structureCombo.DataSource = If(choices, Enumerable.Empty(Of BridgeDeckStructureChoice)()).
                Where(Function(item) Not item.IsNew).ToList()
            If Not String.IsNullOrWhiteSpace(selectedId) Then structureCombo.SelectedValue = selectedId
            If structureCombo.SelectedIndex < 0 AndAlso structureCombo.Items.Count > 0 Then
                structureCombo.SelectedIndex = 0
            End If
        Finally
            bindingTargets = False
        End Try
    End Sub

    ''' <summary>
    ''' Builds the form top to bottom: the target combos, the toolbar, the hint, then the grid over
    ''' the preview, with the footer's accept button wired to AcceptDialog.
    ''' </summary>
    Private Sub InitializeDialog()
        Text = "Участки омоноличивания"
        modernStyle.ConfigureForm(Me, New Size(1240, 760), New Size(980, 620))
        modernStyle.ConfigureCombo(subobjectCombo, False)
        modernStyle.ConfigureCombo(structureCombo, False)
        modernStyle.ConfigureGrid(settingsGrid, False)
        ConfigureGridColumns()

        Dim targetCard = modernStyle.CreateCard(14)
        Dim targetLayout = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 4, .RowCount = 1, .Margin = Padding.Empty}
        targetLayout.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        targetLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        targetLayout.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        targetLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        targetLayout.Controls.Add(CreateCaption("Подобъект"), 0, 0)
        targetLayout.Controls.Add(subobjectCombo, 1, 0)
        targetLayout.Controls.Add(CreateCaption("Сооружение"), 2, 0)
        targetLayout.Controls.Add(structureCombo, 3, 0)
        subobjectCombo.Dock = DockStyle.Fill
        structureCombo.Dock = DockStyle.Fill
        targetCard.Controls.Add(targetLayout)

        Dim toolbar = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 1, .Padding = New Padding(0, 4, 0, 4), .Margin = Padding.Empty}
        toolbar.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 40.0F))
        toolbar.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 32.0F))
        toolbar.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 28.0F))
        Dim applyToSpans = CreateSecondaryButton("По образцу во все пролёты", AddressOf ApplySelectedToSpans, 210)
        Dim enableAll = CreateSecondaryButton("Включить доступные", AddressOf EnableAvailable, 165)
        Dim disableAll = CreateSecondaryButton("Отключить всё", AddressOf Me.DisableAll, 135)
        applyToSpans.Dock = DockStyle.Fill
        enableAll.Dock = DockStyle.Fill
        disableAll.Dock = DockStyle.Fill
        applyToSpans.Margin = New Padding(0, 0, 8, 0)
        enableAll.Margin = New Padding(0, 0, 8, 0)
        disableAll.Margin = Padding.Empty
        toolbar.Controls.Add(applyToSpans, 0, 0)
        toolbar.Controls.Add(enableAll, 1, 0)
        toolbar.Controls.Add(disableAll, 2, 0)

        Dim hintLabel = New Label() With {.Dock = DockStyle.Fill, .AutoSize = False, .Margin = New Padding(0, 2, 0, 2), .TextAlign = Drawing.ContentAlignment.MiddleLeft, .ForeColor = BridgeModernDialogStyle.MutedTextColor, .Text = "Размеры в мм; «Авто» берёт фактическую плиту и концевой участок балки. Тип 2 занимает полосу между осями соседних рядов; крайние полосы включают внешнюю половину балки. Флажок «По торцам плит» повторяет реальные торцы; без флажка сохраняется перпендикулярная форма старого омоноличивания."}
        Dim contentCard = modernStyle.CreateCard(0)
        ' The split is not docked. The contentCard SizeChanged handler below sets its bounds to
        ' the card's client area and then re-applies the splitter position.
        Dim contentSplit = New SplitContainer() With {.Dock = DockStyle.None, .Orientation = Orientation.Horizontal, .SplitterDistance = 230, .Panel1MinSize = 120, .Panel2MinSize = 120}
        contentSplit.Panel1.Controls.Add(settingsGrid)
        preview.Dock = DockStyle.Fill
        preview.BackColor = Color.White
        contentSplit.Panel2.Padding = New Padding(10)
        contentSplit.Panel2.Controls.Add(preview)
        AddHandler contentSplit.SizeChanged, Sub() MaintainPreviewSplit(contentSplit)
        contentCard.Controls.Add(contentSplit)
        AddHandler contentCard.SizeChanged, Sub()
                                                contentSplit.Bounds = contentCard.ClientRectangle
                                                MaintainPreviewSplit(contentSplit)
                                            End Sub

        ' The first three rows have fixed heights and the last row, holding the grid and preview,
        ' takes all remaining height.
        Dim content = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 4, .Padding = New Padding(20, 14, 20, 14)}
        content.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        content.RowStyles.Add(New RowStyle(SizeType.Absolute, 56.0F))
        content.RowStyles.Add(New RowStyle(SizeType.Absolute, 42.0F))
        content.RowStyles.Add(New RowStyle(SizeType.Absolute, 48.0F))
        content.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        content.Controls.Add(targetCard, 0, 0)
        content.Controls.Add(toolbar, 0, 1)
        content.Controls.Add(hintLabel, 0, 2)
        content.Controls.Add(contentCard, 0, 3)
        Dim footer = modernStyle.CreateFooter("Построить и сохранить", AddressOf AcceptDialog, Me, True)
        Controls.Add(modernStyle.CreateRoot(modernStyle.CreateHeader("Участки омоноличивания", "Тип 1 заполняет зазор между верхними плитами; тип 2 заполняет начало и конец без плиты."), content, footer))
        AddHandler settingsGrid.SelectionChanged, AddressOf SelectedRowChanged
        AddHandler settingsGrid.CellValueChanged, AddressOf GridValueChanged
        ' Committing as soon as a cell turns dirty makes a checkbox click raise CellValueChanged
        ' at once, so the preview updates without the user leaving the cell.
        AddHandler settingsGrid.CurrentCellDirtyStateChanged, Sub()
                                                                  If settingsGrid.IsCurrentCellDirty Then
                                                                      settingsGrid.CommitEdit(DataGridViewDataErrorContexts.Commit)
                                                                  End If
                                                              End Sub
        AddHandler subobjectCombo.SelectedValueChanged, AddressOf SubobjectChanged
        AddHandler structureCombo.SelectedValueChanged, AddressOf StructureChanged
    End Sub

    ''' <summary>
    ''' Column names are the keys used by CellBoolean, ParseSetting, UpdatePreview and the toolbar
    ''' actions. Column order matters too, because BindRows adds values by position and
    ''' ApplySelectedToSpans copies from index 2 on, skipping Span and Rows.
    ''' </summary>
    Private Sub ConfigureGridColumns()
        settingsGrid.Name = "MonolithSettingsGrid"
        settingsGrid.AutoGenerateColumns = False
        settingsGrid.Columns.Add(ReadOnlyTextColumn("Span", "Пролёт", 58))
        settingsGrid.Columns.Add(ReadOnlyTextColumn("Rows", "Между рядами", 92))
        settingsGrid.Columns.Add(CheckColumn("Type1", "Тип 1", 54))
        Dim follow = CheckColumn("Type1Follow", "По торцам плит", 104)
        follow.ToolTipText = "Включено: повторять реальные границы верхних плит. Выключено: перпендикулярные торцы старого типа."
        settingsGrid.Columns.Add(follow)
        settingsGrid.Columns.Add(TextColumn("Type1Thickness", "Толщина 1", 82))
        settingsGrid.Columns.Add(CheckColumn("Start", "Тип 2 начало", 82))
        settingsGrid.Columns.Add(TextColumn("StartLength", "Длина нач.", 82))
        settingsGrid.Columns.Add(TextColumn("StartThickness", "Толщ. нач.", 82))
        settingsGrid.Columns.Add(CheckColumn("End", "Тип 2 конец", 82))
        settingsGrid.Columns.Add(TextColumn("EndLength", "Длина кон.", 82))
        settingsGrid.Columns.Add(TextColumn("EndThickness", "Толщ. кон.", 82))
        settingsGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        settingsGrid.ScrollBars = ScrollBars.Both
    End Sub

    ''' <summary>
    ''' Rows are sorted by span and then by left row number. Sizes are shown through FormatSetting,
    ''' and each row's Tag keeps the interval Id for later lookups in layouts.
    ''' </summary>
    Private Sub BindRows()
        settingsGrid.Rows.Clear()
        For Each value In working.Intervals.OrderBy(Function(item) item.SpanNumber).ThenBy(Function(item) item.LeftRowNumber)
            Dim rowIndex = settingsGrid.Rows.Add(value.SpanNumber,
                                                 RowCaption(value.LeftRowNumber) & " – " & RowCaption(value.RightRowNumber),
                                                 value.Type1Enabled,
                                                 value.Type1FollowBeamEnds,
                                                 FormatSetting(value.Type1AutomaticThickness, value.Type1Thickness),
                                                 value.StartEnabled,
                                                 FormatSetting(value.StartAutomaticLength, value.StartLength),
                                                 FormatSetting(value.StartAutomaticThickness, value.StartThickness),
                                                 value.EndEnabled,
                                                 FormatSetting(value.EndAutomaticLength, value.EndLength),
                                                 FormatSetting(value.EndAutomaticThickness, value.EndThickness))
            settingsGrid.Rows(rowIndex).Tag = value.Id
        Next
        If settingsGrid.Rows.Count > 0 Then settingsGrid.Rows(0).Selected = True
        UpdatePreview()
    End Sub

    ''' <summary>
    ''' A parse or validation exception is shown in a message box and the dialog stays open with
    ''' working unchanged.
    ''' </summary>
    Private Sub AcceptDialog(sender As Object, e As EventArgs)
        Try
            working = CaptureGrid(True)
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Copies every editable cell of the current row into each row with the same left and right row
    ''' numbers, that is, the same beam pair in every span, including the source row itself. For
    ''' example, settings on span 2 between Л-1 and Ось are copied to that pair in spans 1 and 3.
    ''' </summary>
    Private Sub ApplySelectedToSpans(sender As Object, e As EventArgs)
        If settingsGrid.CurrentRow Is Nothing Then Return
        Try
            Dim source = settingsGrid.CurrentRow
            Dim sourceId = CType(source.Tag, String)
            Dim sourceLayout = layouts(sourceId)
            For Each row As DataGridViewRow In settingsGrid.Rows
                Dim interval = layouts(CType(row.Tag, String))
                If interval.LeftRowNumber = sourceLayout.LeftRowNumber AndAlso interval.RightRowNumber = sourceLayout.RightRowNumber Then
                    For column = 2 To settingsGrid.Columns.Count - 1
                        row.Cells(column).Value = source.Cells(column).Value
                    Next
                End If
            Next
            UpdatePreview()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Type 1 is turned on in every row, while Start and End are turned on only where the interval
    ''' geometry reports automatic start or end geometry. Size cells and the follow flag are left as
    ''' they are.
    ''' </summary>
    Private Sub EnableAvailable(sender As Object, e As EventArgs)
        For Each row As DataGridViewRow In settingsGrid.Rows
            Dim interval = layouts(CType(row.Tag, String))
            row.Cells("Type1").Value = True
            row.Cells("Start").Value = interval.HasAutomaticStartGeometry
            row.Cells("End").Value = interval.HasAutomaticEndGeometry
        Next
        UpdatePreview()
    End Sub

    ''' <summary>
    ''' Clears only the three enable checkboxes; the follow flag and the size cells keep their
    ''' values.
    ''' </summary>
    Private Sub DisableAll(sender As Object, e As EventArgs)
        For Each row As DataGridViewRow In settingsGrid.Rows
            row.Cells("Type1").Value = False
            row.Cells("Start").Value = False
            row.Cells("End").Value = False
        Next
        UpdatePreview()
    End Sub

    ''' <summary>
    ''' Builds a new parameter set from the grid. Id, span and row numbers come from layouts, not
    ''' from the displayed text. A bad size cell throws even when validateGeometry is False, so a
    ''' target switch is blocked by the same input errors as accepting.
    ''' </summary>
    Private Function CaptureGrid(validateGeometry As Boolean) As BridgeMonolithParameters
        Dim result = New BridgeMonolithParameters()
        For Each row As DataGridViewRow In settingsGrid.Rows
            Dim interval = layouts(CType(row.Tag, String))
            Dim value = New BridgeMonolithIntervalParameters() With {
                .Id = interval.Id,
                .SpanNumber = interval.SpanNumber,
                .LeftRowNumber = interval.LeftRowNumber,
                .RightRowNumber = interval.RightRowNumber,
                .Type1Enabled = CellBoolean(row, "Type1"),
                .Type1FollowBeamEnds = CellBoolean(row, "Type1Follow"),
                .StartEnabled = CellBoolean(row, "Start"),
                .EndEnabled = CellBoolean(row, "End")}
            ParseSetting(row, "Type1Thickness", value.Type1AutomaticThickness, value.Type1Thickness)
            ParseSetting(row, "StartLength", value.StartAutomaticLength, value.StartLength)
            ParseSetting(row, "StartThickness", value.StartAutomaticThickness, value.StartThickness)
            ParseSetting(row, "EndLength", value.EndAutomaticLength, value.EndLength)
            ParseSetting(row, "EndThickness", value.EndAutomaticThickness, value.EndThickness)
            result.Intervals.Add(value)
        Next
        If validateGeometry Then BridgeMonolithGeometry.Validate(result, beams)
        Return result
    End Function

    ''' <summary>
    ''' Ignores programmatic changes and an empty selection; otherwise asks to reopen for the chosen
    ''' subobject with no structure id.
    ''' </summary>
    Private Sub SubobjectChanged(sender As Object, e As EventArgs)
        If bindingTargets OrElse subobjectCombo.SelectedValue Is Nothing Then Return
        RequestSwitch(BridgeDeckDialogRequest.SwitchSubobject, CType(subobjectCombo.SelectedValue, String), String.Empty)
    End Sub

    Private Sub StructureChanged(sender As Object, e As EventArgs)
        If bindingTargets OrElse structureCombo.SelectedValue Is Nothing Then Return
        RequestSwitch(BridgeDeckDialogRequest.SwitchStructure, String.Empty, CType(structureCombo.SelectedValue, String))
    End Sub

    ''' <summary>
    ''' Captures the grid without geometry validation and closes with Retry, leaving the caller to
    ''' read Request, the two requested ids (one of them empty) and DraftParameters. If the capture
    ''' throws, the dialog stays open even though the combo already shows the new choice.
    ''' </summary>
    Private Sub RequestSwitch(switchRequest As BridgeDeckDialogRequest, subobjectId As String, structureId As String)
        Try
            draftValue = CaptureGrid(False)
            requestValue = switchRequest
            requestedSubobjectValue = subobjectId
            requestedStructureValue = structureId
            DialogResult = DialogResult.Retry
            Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    Private Sub SelectedRowChanged(sender As Object, e As EventArgs)
        UpdatePreview()
    End Sub

    Private Sub GridValueChanged(sender As Object, e As DataGridViewCellEventArgs)
        UpdatePreview()
    End Sub

    ''' <summary>
    ''' Builds the preview from the current row, not from the selected rows; with no current row the
    ''' preview is cleared.
    ''' </summary>
    Private Sub UpdatePreview()
        If settingsGrid.CurrentRow Is Nothing Then
            preview.Settings = Nothing
            Return
        End If
        Dim row = settingsGrid.CurrentRow
        preview.Settings = New PreviewSettings() With {
            .Span = CInt(row.Cells("Span").Value),
            .Rows = CStr(row.Cells("Rows").Value),
            .Type1 = CellBoolean(row, "Type1"),
            .Start = CellBoolean(row, "Start"),
            .Finish = CellBoolean(row, "End")}
    End Sub

    ''' <summary>
    ''' Converts a size cell from millimetres to metres. For example, "250" gives automatic False
    ''' and metres 0.25, while an empty cell or "Авто" gives automatic True and metres 0. Zero,
    ''' negative, NaN, infinite and unparsable text throw, naming the row pair. Parsing uses the
    ''' current culture's decimal separator.
    ''' </summary>
    Private Shared Sub ParseSetting(row As DataGridViewRow, columnName As String, ByRef automatic As Boolean, ByRef metres As Double)
        ' Convert.ToString turns a Nothing cell value into an empty string, so an empty new cell
        ' counts as automatic.
        Dim cellText = Convert.ToString(row.Cells(columnName).Value, CultureInfo.CurrentCulture).Trim()
        If String.IsNullOrWhiteSpace(cellText) OrElse String.Equals(cellText, AutomaticText, StringComparison.CurrentCultureIgnoreCase) Then
            automatic = True
            metres = 0.0
            Return
        End If
        Dim parsed As Double
        If Not Double.TryParse(cellText, NumberStyles.Float, CultureInfo.CurrentCulture, parsed) OrElse
           Double.IsNaN(parsed) OrElse Double.IsInfinity(parsed) OrElse parsed <= 0.0 Then
            Throw New InvalidOperationException("Введите положительный размер в мм или «Авто»: " & row.Cells("Rows").Value.ToString() & ".")
        End If
        automatic = False
        metres = parsed / 1000.0
    End Sub

    ''' <summary>
    ''' Inverse of ParseSetting: 0.25 metres shows as "250", and 0.0123456 shows as 12.346 with the
    ''' current culture's separator.
    ''' </summary>
    Private Shared Function FormatSetting(automatic As Boolean, metres As Double) As String
        Return If(automatic, AutomaticText, (metres * 1000.0).ToString("0.###", CultureInfo.CurrentCulture))
    End Function

    ''' <summary>
    ''' An unset checkbox cell holds Nothing, which is read as False.
    ''' </summary>
    Private Shared Function CellBoolean(row As DataGridViewRow, columnName As String) As Boolean
        Return Convert.ToBoolean(If(row.Cells(columnName).Value, False), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Negative row numbers get the "Л-" prefix with their absolute value, positive numbers get
    ''' "П-", and zero is "Ось"; so -2 gives "Л-2" and 3 gives "П-3".
    ''' </summary>
    Private Shared Function RowCaption(row As Integer) As String
        If row < 0 Then Return "Л-" & Math.Abs(row).ToString(CultureInfo.InvariantCulture)
        If row > 0 Then Return "П-" & row.ToString(CultureInfo.InvariantCulture)
        Return "Ось"
    End Function

    ''' <summary>
    ''' Creates a toolbar button with the shared secondary style and attaches the given click
    ''' handler.
    ''' </summary>
    Private Function CreateSecondaryButton(captionText As String, handler As EventHandler, buttonWidth As Integer) As Button
        Dim result = New Button() With {.Text = captionText, .Width = buttonWidth, .Height = 34}
        modernStyle.ConfigureButton(result, False)
        AddHandler result.Click, handler
        Return result
    End Function

    ''' <summary>
    ''' Keeps the preview panel about 150 pixels high. With height 600 and splitter 4, the limit is
    ''' 600-120-4 = 476 and the target is 600-150-4 = 446, so the distance is 446. The early return
    ''' skips heights where both minimum panel sizes cannot fit.
    ''' </summary>
    Private Shared Sub MaintainPreviewSplit(split As SplitContainer)
        If split Is Nothing OrElse split.Height <= split.Panel1MinSize + split.Panel2MinSize + split.SplitterWidth Then Return
        Dim minimum = split.Height - split.Panel2MinSize - split.SplitterWidth
        Dim desired = Math.Max(split.Panel1MinSize, split.Height - 150 - split.SplitterWidth)
        split.SplitterDistance = Math.Min(minimum, desired)
    End Sub

    ''' <summary>
    ''' Creates a bold caption label for a target combo, with top margin to line it up with the
    ''' combo.
    ''' </summary>
    Private Function CreateCaption(captionText As String) As Label
        Return New Label() With {.Text = captionText, .AutoSize = True, .Font = modernStyle.BoldFont, .ForeColor = BridgeModernDialogStyle.TextColor, .Margin = New Padding(0, 8, 8, 0)}
    End Function

    ''' <summary>
    ''' Used for Span and Rows, which are filled only by BindRows and identify the interval.
    ''' </summary>
    Private Shared Function ReadOnlyTextColumn(columnName As String, header As String, columnWidth As Integer) As DataGridViewTextBoxColumn
        Return New DataGridViewTextBoxColumn() With {.Name = columnName, .HeaderText = header, .Width = columnWidth, .ReadOnly = True}
    End Function

    Private Shared Function TextColumn(columnName As String, header As String, columnWidth As Integer) As DataGridViewTextBoxColumn
        Return New DataGridViewTextBoxColumn() With {.Name = columnName, .HeaderText = header, .Width = columnWidth}
    End Function

    Private Shared Function CheckColumn(columnName As String, header As String, columnWidth As Integer) As DataGridViewCheckBoxColumn
        Return New DataGridViewCheckBoxColumn() With {.Name = columnName, .HeaderText = header, .Width = columnWidth}
    End Function
End Class
