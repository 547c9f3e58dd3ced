' A modal dialog lets the user edit a rack dimension chain. Each edit reparses it, compares its
' total with the beam/cap axis span and enables Apply only when the two agree within 0.001 mm.
' Apply builds a plan through the injected planner callback and passes it to the apply callback,
' which decides whether the dialog closes. Spans and clearances are held in metres and shown in
' millimetres. SupportGridMemento snapshots the columns and rows of every DataGridView under a
' control so they can be restored, and it writes a rack plan into a parameter grid whose rows are
' keyed by Tag.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.Windows.Forms

''' <summary>
''' Модальное окно расстановки стоек по общей размерной цепочке. Редактируется
''' исходная строка размеров.
''' </summary>
Friend NotInheritable Class SupportRackLayoutDialog
    Inherits Form

    Private ReadOnly chainBox As New TextBox() With {.Dock = DockStyle.Fill}
    Private ReadOnly leftBox As New TextBox() With {.Dock = DockStyle.Fill}
    Private ReadOnly rightBox As New TextBox() With {.Dock = DockStyle.Fill}
    Private ReadOnly status As New Label() With {.Dock = DockStyle.Fill, .AutoSize = False}
    Private ReadOnly preview As New PictureBox() With {.Dock = DockStyle.Fill, .BackColor = Color.White}
    Private ReadOnly applyButton As New Button() With {.Text = "Применить", .AutoSize = True}
    ''' <summary>
    ''' Axis span in metres. Parsed chain totals and the right margin are measured against it.
    ''' </summary>
    Private ReadOnly span As Double
    ''' <summary>
    ''' Takes the parsed chain and the left and right clearances in metres. Nothing means that
    ''' clearance field was blank.
    ''' </summary>
    Private ReadOnly createPlan As Func(Of SupportRackLayoutChain, Double?, Double?, SupportRackLayoutPlan)
    Private ReadOnly applyPlan As Func(Of SupportRackLayoutPlan, Boolean)
    ''' <summary>
    ''' Last chain that parsed and validated, or Nothing after a failure; DrawDraft then draws
    ''' nothing.
    ''' </summary>
    Private draft As SupportRackLayoutChain

    Friend Sub New(initialChain As String, spanM As Double, leftClearance As Double, rightClearance As Double,
                   planner As Func(Of SupportRackLayoutChain, Double?, Double?, SupportRackLayoutPlan),
                   apply As Func(Of SupportRackLayoutPlan, Boolean))
        Me.Text = "Расстановка стоек по размерам"
        Me.Name = "SupportRackLayoutDialog"
        Font = New Font("Segoe UI", 10.0!)
        StartPosition = FormStartPosition.CenterParent
        MinimumSize = New Size(720, 500)
        Size = New Size(900, 600)
        span = spanM
        createPlan = planner
        applyPlan = apply

        ' Eight rows: five fixed-height header rows, the preview taking all remaining height, then
        ' the status row and the button row.
        Dim shell As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .Padding = New Padding(16), .ColumnCount = 1, .RowCount = 8}
        For Each rowHeight As Single In {30.0!, 38.0!, 64.0!, 64.0!, 32.0!}
            shell.RowStyles.Add(New RowStyle(SizeType.Absolute, rowHeight))
        Next
        shell.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        shell.RowStyles.Add(New RowStyle(SizeType.Absolute, 52.0!))
        shell.RowStyles.Add(New RowStyle(SizeType.Absolute, 42.0!))

        shell.Controls.Add(New Label() With {.Text = "Размерная цепочка по осям, мм", .Dock = DockStyle.Fill}, 0, 0)
        Dim chainLine As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1}
        chainLine.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        chainLine.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 225.0!))
        Dim calculateRight As New Button() With {.Text = "Рассчитать правый отступ", .Dock = DockStyle.Fill}
        chainLine.Controls.Add(chainBox, 0, 0)
        chainLine.Controls.Add(calculateRight, 1, 0)
        AddHandler calculateRight.Click, AddressOf CalculateRightMargin
        shell.Controls.Add(chainLine, 0, 1)
        shell.Controls.Add(New Label() With {.Dock = DockStyle.Fill,
            .Text = "Первый и последний размеры — от торца оси ригеля / насадки до оси стойки. " &
                    "Между ними — шаги; повтор: 2*3500. Например: " &
                    "1240+2*3500+4770+2*3500+1240. Допуск суммы — 0,001 мм; шаги не растягиваются."}, 0, 2)

        Dim clearance As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 2}
        clearance.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0!))
        clearance.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0!))
        clearance.Controls.Add(New Label() With {.Text = "Минимальный зазор до грани слева, мм", .AutoSize = True}, 0, 0)
        clearance.Controls.Add(New Label() With {.Text = "Минимальный зазор до грани справа, мм", .AutoSize = True}, 1, 0)
        clearance.Controls.Add(leftBox, 0, 1)
        clearance.Controls.Add(rightBox, 1, 1)
        shell.Controls.Add(clearance, 0, 3)
        shell.Controls.Add(New Label() With {.Text = "Номера осей и размеры по оси ригеля / насадки; сечения стоек сохраняются.", .Dock = DockStyle.Fill}, 0, 4)
        shell.Controls.Add(preview, 0, 5)
        shell.Controls.Add(status, 0, 6)

        Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft}
        Dim cancel As New Button() With {.Text = "Отмена", .DialogResult = DialogResult.Cancel, .AutoSize = True}
        buttons.Controls.Add(cancel)
        buttons.Controls.Add(applyButton)
        shell.Controls.Add(buttons, 0, 7)
        Controls.Add(shell)
        CancelButton = cancel

        ' Clearances arrive in metres and are shown in millimetres with up to eight decimals in
        ' invariant culture, e.g. 0.05 becomes "50". Both are set before the handlers are
        ' attached, so no parse runs while the chain box is still empty.
        leftBox.Text = (leftClearance * 1000.0).ToString("0.########", CultureInfo.InvariantCulture)
        rightBox.Text = (rightClearance * 1000.0).ToString("0.########", CultureInfo.InvariantCulture)
        AddHandler chainBox.TextChanged, AddressOf DraftChanged
        AddHandler leftBox.TextChanged, AddressOf DraftChanged
        AddHandler rightBox.TextChanged, AddressOf DraftChanged
        AddHandler preview.Paint, AddressOf DrawDraft
        AddHandler applyButton.Click, AddressOf ApplyDraft
        ' Set after the handlers are attached, so this assignment runs DraftChanged once and
        ' produces the initial status, draft and preview.
        chainBox.Text = initialChain
    End Sub

    Private Sub DraftChanged(sender As Object, e As EventArgs)
        Try
            draft = SupportRackLayoutCalculator.ParseChain(chainBox.Text)
            ' The results are discarded; the calls only validate the fields and throw
            ' ArgumentException on bad input.
            ReadClearance(leftBox)
            ReadClearance(rightBox)
            ' Difference in millimetres. A chain of 21.2505 m against a span of 21.25 m gives 0.5,
            ' which is over the tolerance and keeps Apply disabled.
            Dim difference As Double = (draft.RequiredSpanM - span) * 1000.0
            status.Text = $"Стоек: {draft.PositionsM.Count}. Цепочка: {draft.RequiredSpanM * 1000.0:0.######} мм. " &
                          $"Ось ригеля / насадки: {span * 1000.0:0.######} мм. Разница: {difference:0.######} мм."
            applyButton.Enabled = Math.Abs(difference) <= 0.001
            status.ForeColor = If(applyButton.Enabled, Color.DarkSlateGray, Color.Firebrick)
        Catch ex As ArgumentException
            draft = Nothing
            status.Text = ex.Message
            status.ForeColor = Color.Firebrick
            applyButton.Enabled = False
        End Try
        ' Runs on both paths, so the preview either redraws the new draft or clears.
        preview.Invalidate()
    End Sub

    ''' <summary>
    ''' Returns metres, or Nothing for a blank or whitespace field. For example, "50" returns 0.05,
    ''' and a negative or non-finite entry throws.
    ''' </summary>
    Private Shared Function ReadClearance(box As TextBox) As Double?
        If String.IsNullOrWhiteSpace(box.Text) Then Return Nothing
        Dim value As Double
        If Not SupportNumericInput.TryParseFinite(box.Text, value) OrElse value < 0.0 Then
            Throw New ArgumentException("Зазор до грани должен быть неотрицательным числом; пустое поле сохраняет прежний зазор.")
        End If
        Return value / 1000.0
    End Function

    ''' <summary>
    ''' Replaces everything after the last '+' with the gap from the last rack axis to the span end.
    ''' With a span of 21.25 m and a last position of 20.01 m the tail becomes "1240". A repeat term
    ''' such as "2*3500" at the end is replaced as a whole. Success writes no status itself; the
    ''' text assignment fires DraftChanged, which updates it.
    ''' </summary>
    Private Sub CalculateRightMargin(sender As Object, e As EventArgs)
        Try
            Dim chain As SupportRackLayoutChain = SupportRackLayoutCalculator.ParseChain(chainBox.Text)
            Dim rightMargin As Double = span - chain.PositionsM.Last()
            If rightMargin < 0 Then
                Throw New ArgumentException("Последняя ось выходит за конец ригеля / насадки; правый отступ отрицателен.")
            End If
            Dim index As Integer = chainBox.Text.LastIndexOf("+"c)
            ' A single-term chain has no '+' to split at, so it is rejected.
            If index < 0 Then Throw New ArgumentException("Не задана размерная цепочка.")
            chainBox.Text = chainBox.Text.Substring(0, index + 1) & (rightMargin * 1000.0).ToString("0.########", CultureInfo.InvariantCulture)
        Catch ex As ArgumentException
            status.Text = ex.Message
            status.ForeColor = Color.Firebrick
        End Try
    End Sub

    ''' <summary>
    ''' Reparses the text instead of reusing the draft field. Errors from the planner or apply
    ''' callbacks, of any exception type, are shown in the status line instead of closing the
    ''' dialog.
    ''' </summary>
    Private Sub ApplyDraft(sender As Object, e As EventArgs)
        Try
            Dim chain As SupportRackLayoutChain = SupportRackLayoutCalculator.ParseChain(chainBox.Text)
            Dim plan As SupportRackLayoutPlan = createPlan(chain, ReadClearance(leftBox), ReadClearance(rightBox))
            If applyPlan(plan) Then
                DialogResult = DialogResult.OK
                Close()
            Else
                status.Text = "Расчёт не завершён. Исходные параметры и предыдущий предпросмотр восстановлены."
                status.ForeColor = Color.Firebrick
            End If
        Catch ex As Exception
            status.Text = ex.Message
            status.ForeColor = Color.Firebrick
        End Try
    End Sub

    Private Sub DrawDraft(sender As Object, e As PaintEventArgs)
        If draft Is Nothing Then Return
        Dim scene As New SupportPreviewScene()
        ' Segment boundaries: 0, each rack position, then the chain total; consecutive pairs give
        ' each dimension.
        Dim check As Double() = (New Double() {0.0}).Concat(draft.PositionsM).Concat(New Double() {draft.RequiredSpanM}).ToArray()
        scene.AddLine(0.0, 0.0, draft.RequiredSpanM, 0.0, SupportPreviewElementKind.MainBeam, 0)
        ' Limits axis numbers to about 35. With 100 racks the step is 3, so racks 1, 4, 7… are
        ' numbered.
        Dim [step] As Integer = Math.Max(1, CInt(Math.Ceiling(draft.PositionsM.Count / 35.0)))
        For index As Integer = 0 To draft.PositionsM.Count - 1
            Dim offset As Double = draft.PositionsM(index)
            scene.AddLine(offset, -0.3, offset, 0.8, SupportPreviewElementKind.SectionCut, 0)
            If index Mod [step] = 0 Then scene.AddLabel(offset, 0.8, (index + 1).ToString(), 0)
        Next
        ' Up to 40 boundaries (39 segments) are dimensioned one by one; beyond that a single
        ' overall dimension is drawn.
        If check.Length <= 40 Then
            For index As Integer = 1 To check.Length - 1
                ' The label value is the segment length in millimetres.
                scene.AddDimension(check(index - 1), -0.7, check(index), -0.7, (check(index) - check(index - 1)) * 1000.0, 0)
            Next
        Else
            scene.AddDimension(0.0, -0.7, draft.RequiredSpanM, -0.7, draft.RequiredSpanM * 1000.0, 0)
        End If
        scene.Draw(e.Graphics, preview.ClientRectangle, 1.0, PointF.Empty)
    End Sub
End Class

''' <summary>
''' Snapshot of one grid's columns and non-placeholder rows, taken at construction and written back
''' by Restore.
''' </summary>
Friend NotInheritable Class SupportGridMemento
    Private ReadOnly grid As DataGridView
    Private ReadOnly columns As DataGridViewColumn()
    Private ReadOnly rows As DataGridViewRow()

    ''' <summary>
    ''' Private; instances come only from CaptureAll. Cell values and Tag are copied explicitly onto
    ''' each cloned row.
    ''' </summary>
    Private Sub New(value As DataGridView)
        grid = value
        columns = value.Columns.Cast(Of DataGridViewColumn)().Select(
            Function(c) CType(c.Clone(), DataGridViewColumn)).ToArray()
        ' The new-row placeholder is excluded so Restore adds only real rows.
        rows = value.Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow).Select(
            Function(r)
                Dim clone As DataGridViewRow = CType(r.Clone(), DataGridViewRow)
                clone.Tag = r.Tag
                For index As Integer = 0 To r.Cells.Count - 1
                    clone.Cells(index).Value = r.Cells(index).Value
                Next
                Return clone
            End Function).ToArray()
    End Sub

    ''' <summary>
    ''' Walks the whole control tree depth-first, adding a grid before any grids nested inside its
    ''' children.
    ''' </summary>
    Friend Shared Function CaptureAll(root As Control) As List(Of SupportGridMemento)
        Dim result As New List(Of SupportGridMemento)()
        For Each child As Control In root.Controls
            If TypeOf child Is DataGridView Then result.Add(New SupportGridMemento(CType(child, DataGridView)))
            If child.HasChildren Then result.AddRange(CaptureAll(child))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Таблица становится точным отражением memento: очищаются строки
    ''' и колонки, после чего восстанавливаются clone-объекты.
    ''' </summary>
    Friend Sub Restore()
        ' Rows are cleared before columns, and the grid is then rebuilt from fresh clones.
        grid.Rows.Clear()
        grid.Columns.Clear()
        For Each column As DataGridViewColumn In columns
            grid.Columns.Add(CType(column.Clone(), DataGridViewColumn))
        Next
        ' Clones are made again on each restore, so the stored snapshot is never handed to the
        ' grid and one memento can be restored repeatedly.
        For Each original As DataGridViewRow In rows
            Dim clone As DataGridViewRow = CType(original.Clone(), DataGridViewRow)
            clone.Tag = original.Tag
            For index As Integer = 0 To original.Cells.Count - 1
                clone.Cells(index).Value = original.Cells(index).Value
            Next
            grid.Rows.Add(clone)
        Next
    End Sub

    ''' <summary>
    ''' Finds the first row whose Tag, read as a string, matches ordinally. If none exists, a row is
    ''' appended with the tag also written to column 0, then the value is written to the given
    ''' column.
    ''' </summary>
    Friend Shared Sub WriteValue(grid As DataGridView, tag As String, column As Integer, value As Double)
        Dim row As DataGridViewRow = grid.Rows.Cast(Of DataGridViewRow)().FirstOrDefault(
            Function(item) String.Equals(Convert.ToString(item.Tag), tag, StringComparison.Ordinal))
        If row Is Nothing Then
            Dim index As Integer = grid.Rows.Add()
            row = grid.Rows(index)
            row.Tag = tag
            row.Cells(0).Value = tag
        End If
        row.Cells(column).Value = value
    End Sub

    ''' <summary>
    ''' Column 0 holds row labels and columns 1..N hold one rack each, so the grid is resized to
    ''' rack count + 1 columns. With 3 racks, a 6-column grid loses its last 2 columns. The per-rack
    ''' offsets are then written to the "offsetAxisTopX" row.
    ''' </summary>
    Friend Shared Sub WriteRackPlan(grid As DataGridView, plan As SupportRackLayoutPlan)
        If grid.ColumnCount < 2 Then Throw New ArgumentException("Не загружена таблица параметров стоек.")
        While grid.ColumnCount < plan.Racks.Count + 1
            ' New rack columns copy column 1's settings, and each row copies column 1's value,
            ' giving new racks the first rack's parameters.
            Dim index As Integer = grid.Columns.Add(CType(grid.Columns(1).Clone(), DataGridViewColumn))
            grid.Columns(index).Name = "DGV_Rack_Column_" & index
            grid.Columns(index).HeaderText = "Стойка №" & index
            For Each row As DataGridViewRow In grid.Rows
                If Not row.IsNewRow Then
                    ' The "number" row gets the column index, which equals the rack number because
                    ' column 0 holds labels.
                    row.Cells(index).Value = If(Convert.ToString(row.Tag) = "number", index, row.Cells(1).Value)
                End If
            Next
        End While
        ' Removal takes columns from the end, so the first racks keep their data.
        While grid.ColumnCount > plan.Racks.Count + 1
            grid.Columns.RemoveAt(grid.ColumnCount - 1)
        End While
        For index As Integer = 0 To plan.Racks.Count - 1
            WriteValue(grid, "offsetAxisTopX", index + 1, plan.OffsetsX(index))
        Next
    End Sub
End Class
