' Edits a BridgeSectionAnnotationStyle in a fixed-size dialog. The constructor keeps a Copy() of
' the incoming style, fills a ten-row table of inputs from that style's values and makes the OK
' and Cancel buttons the dialog's accept and cancel buttons. After the dialog closes, the caller
' reads ReadStyle for the edited style and ApplyToExisting for the check box. Both read the
' controls directly when called, so they reflect whatever the user left in the dialog. ReadStyle
' starts from a fresh Copy() of the stored snapshot and overwrites only the eight edited values.
Imports System.Drawing
Imports System.Windows.Forms

Friend NotInheritable Partial Class BridgeSectionStyleDialog

    ''' <summary>
    ''' Snapshot taken once in the constructor and never reassigned. It is the base that ReadStyle
    ''' copies each time it is called.
    ''' </summary>
    Private ReadOnly _sourceStyle As BridgeSectionAnnotationStyle

    Friend Sub New(style As BridgeSectionAnnotationStyle, layerNames As IEnumerable(Of String))
        _sourceStyle = style.Copy()
        MirobexWindowIcon.Apply(Me)
        Text = "Стиль аннотаций сечения"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        MaximizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(500, 455)
        Font = New Font("Segoe UI", 9.5F)
        BackColor = Color.FromArgb(243, 246, 250)

        Dim header As New Panel() With {.Dock = DockStyle.Top, .Height = 72, .BackColor = Color.White}
        Dim accent As New Panel() With {.Dock = DockStyle.Left, .Width = 5, .BackColor = Color.FromArgb(37, 99, 235)}
        Dim title As New Label() With {.Text = "Стиль аннотаций сечения", .AutoSize = True, .Left = 22, .Top = 13, .ForeColor = Color.FromArgb(32, 50, 77), .Font = New Font("Segoe UI Semibold", 13.0F)}
        Dim subtitle As New Label() With {.Text = "Настройте масштаб, размеры и слой оформления", .AutoSize = True, .Left = 24, .Top = 42, .ForeColor = Color.FromArgb(100, 116, 139)}
        header.Controls.AddRange({accent, title, subtitle})

        ' Rows 0–7 are 32 px each, for the eight captioned inputs, and row 8 is 34 px, for the
        ' check box. Row 9 takes the remaining height for the buttons.
        Dim rows As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 10, .Padding = New Padding(20, 18, 20, 14), .BackColor = Color.White}
        rows.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 58))
        rows.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 42))
        For i = 0 To 7
            rows.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
        Next
        rows.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        rows.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        _ScaleInput = BridgeSectionUiFactory.CreateStyleNumber(style.ScaleDenominator, 2, 1000000)
        ' DropDown style lets the user type a layer name that is not in the list, with suggestions
        ' completed from the items added next.
        _LayerInput = New ComboBox() With {
            .Dock = DockStyle.Fill,
            .DropDownStyle = ComboBoxStyle.DropDown,
            .Text = style.LayerName,
            .AutoCompleteMode = AutoCompleteMode.SuggestAppend,
            .AutoCompleteSource = AutoCompleteSource.ListItems
        }
        ' Cast(Of Object) turns the string sequence into the object array that AddRange takes. A
        ' Nothing sequence makes Cast throw ArgumentNullException.
        LayerInput.Items.AddRange(layerNames.Cast(Of Object)().ToArray())
        _TextInput = BridgeSectionUiFactory.CreateStyleNumber(style.TextHeightMm, 2, 1000)
        _TickInput = BridgeSectionUiFactory.CreateStyleNumber(style.TickSizeMm, 2, 1000)
        _GapInput = BridgeSectionUiFactory.CreateStyleNumber(style.GapMm, 2, 1000)
        _ExtensionOffsetInput = BridgeSectionUiFactory.CreateStyleNumber(style.ExtensionOffsetMm, 2, 1000)
        _ExtensionBeyondInput = BridgeSectionUiFactory.CreateStyleNumber(style.ExtensionBeyondMm, 2, 1000)
        _PrecisionInput = BridgeSectionUiFactory.CreateStyleNumber(style.Precision, 0, 8)
        ' Left unchecked, so ApplyToExisting is False unless the user ticks it.
        _ApplyExistingInput = New CheckBox() With {.Text = "Применить к аннотациям текущего сечения", .Dock = DockStyle.Fill, .AutoSize = True}

        AddStyleRow(rows, 0, "Масштаб 1:", ScaleInput)
        AddStyleRow(rows, 1, "Слой", LayerInput)
        AddStyleRow(rows, 2, "Высота текста, мм", TextInput)
        AddStyleRow(rows, 3, "Размер засечки, мм", TickInput)
        AddStyleRow(rows, 4, "Зазор текста, мм", GapInput)
        AddStyleRow(rows, 5, "Отступ выносной линии, мм", ExtensionOffsetInput)
        AddStyleRow(rows, 6, "Выход выносной линии, мм", ExtensionBeyondInput)
        AddStyleRow(rows, 7, "Знаков после запятой", PrecisionInput)
        rows.Controls.Add(ApplyExistingInput, 0, 8)
        rows.SetColumnSpan(ApplyExistingInput, 2)

        Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft}
        ' Because DialogResult is set on both buttons, a click closes a modal dialog with that
        ' result without any handler code.
        _OkButton = New Button() With {.Text = "ОК", .DialogResult = DialogResult.OK, .AutoSize = True}
        _CancelStyleButton = New Button() With {.Text = "Отмена", .DialogResult = DialogResult.Cancel, .AutoSize = True}
        buttons.Controls.AddRange({OkButton, CancelStyleButton})
        rows.Controls.Add(buttons, 0, 9)
        rows.SetColumnSpan(buttons, 2)

        Dim body As New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(14), .BackColor = Color.FromArgb(243, 246, 250)}
        body.Controls.Add(rows)
        ' Body is added before header because docked controls are laid out from the back of the
        ' z-order. The later-added top header claims its 72 px first, and the Fill body gets the
        ' rest; reversing the order would let the body sit under the header.
        Controls.Add(body)
        Controls.Add(header)
        AcceptButton = OkButton
        CancelButton = CancelStyleButton
    End Sub

    Friend ReadOnly Property ApplyToExisting As Boolean
        Get
            Return ApplyExistingInput.Checked
        End Get
    End Property

    ''' <summary>
    ''' Returns a new style each call, built from the snapshot plus the current control values.
    ''' Calling it twice gives two separate results.
    ''' </summary>
    Friend Function ReadStyle() As BridgeSectionAnnotationStyle
        Dim result = _sourceStyle.Copy()
        result.ScaleDenominator = CDbl(ScaleInput.Value)
        ' The layer text is trimmed: "  Dims " becomes "Dims" and a blank entry becomes an empty
        ' string. The name is not checked against the list of layers.
        result.LayerName = LayerInput.Text.Trim()
        result.TextHeightMm = CDbl(TextInput.Value)
        result.TickSizeMm = CDbl(TickInput.Value)
        result.GapMm = CDbl(GapInput.Value)
        result.ExtensionOffsetMm = CDbl(ExtensionOffsetInput.Value)
        result.ExtensionBeyondMm = CDbl(ExtensionBeyondInput.Value)
        ' CInt rounds the decimal to the nearest integer, ties to even, so a fractional value of
        ' 2.5 would give 2.
        result.Precision = CInt(PrecisionInput.Value)
        Return result
    End Function

    ''' <summary>
    ''' Same layout as the placement form's helper: a left-aligned caption in column 0 and the input
    ''' in column 1 of the given row.
    ''' </summary>
    Private Shared Sub AddStyleRow(table As TableLayoutPanel, row As Integer, caption As String, control As Control)
        table.Controls.Add(New Label() With {.Text = caption, .Dock = DockStyle.Fill, .TextAlign = Drawing.ContentAlignment.MiddleLeft}, 0, row)
        table.Controls.Add(control, 1, row)
    End Sub
End Class
