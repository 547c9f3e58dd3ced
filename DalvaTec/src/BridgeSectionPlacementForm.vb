' Lays out the input form for placing a bridge section in a seven-row, two-column table. The rows
' hold a station text box, the angle deviation, the half-width, a preset list, a move-with-mouse
' check box, the create and close buttons and a status line. Each control goes into the underscore
' backing field of the matching read-only property, so other code can read values and hook events
' through those properties. The constructor only builds and places controls; it reads no input and
' handles no clicks. Presets are listed as given, and the first one is preselected.
Imports System.Windows.Forms

Friend NotInheritable Partial Class BridgeSectionPlacementForm

    Friend Sub New(presets As IEnumerable(Of BridgeSectionPreset), defaultHalfWidth As Double)
        MirobexWindowIcon.Apply(Me)
        Text = "Сечение моста"
        FormBorderStyle = FormBorderStyle.SizableToolWindow
        StartPosition = FormStartPosition.CenterScreen
        ShowInTaskbar = False
        TopMost = False
        KeyPreview = True
        ClientSize = New Size(410, 252)
        MinimumSize = New Size(430, 290)
        BackColor = Color.FromArgb(243, 246, 250)
        ForeColor = Color.FromArgb(32, 50, 77)
        Font = New Font("Segoe UI", 9.5F, FontStyle.Regular, GraphicsUnit.Point)

        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 7,
            .Padding = New Padding(8)
        }
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 178))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        ' Rows 0–4 are 31 px each, for the four captioned inputs and the check box. Row 5 is 39
        ' px, for the buttons, and row 6 takes the remaining height for the status label.
        For i = 0 To 4
            layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 31))
        Next
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 39))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        _StationText = New TextBox() With {.Dock = DockStyle.Fill}
        ' New Decimal(1, 0, 0, False, 1) is 1 with scale 1, so the spinner steps by 0.1 degree
        ' within ±180.
        _AngleInput = New NumericUpDown() With {.Dock = DockStyle.Fill, .Minimum = -180D, .Maximum = 180D, .DecimalPlaces = 4, .Increment = New Decimal(1, 0, 0, False, 1)}
        ' The default is clamped into 0.1..1000000 before it is assigned, because NumericUpDown
        ' throws when Value is outside Minimum..Maximum. Minimum and Maximum are listed first in
        ' the initializer, so they are already set when Value is assigned. For example, a default
        ' of 0 becomes 0.1 and 2e6 becomes 1e6.
        _WidthInput = New NumericUpDown() With {.Dock = DockStyle.Fill, .Minimum = New Decimal(1, 0, 0, False, 1), .Maximum = 1000000D, .DecimalPlaces = 2, .Increment = 1D, .Value = CDec(Math.Min(1000000, Math.Max(0.1, defaultHalfWidth)))}
        _PresetInput = New ComboBox() With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList}
        For Each preset In presets
            PresetInput.Items.Add(preset)
        Next
        ' Setting SelectedIndex to 0 on an empty list would throw, so with no presets the combo is
        ' left with no selection.
        If PresetInput.Items.Count > 0 Then
            PresetInput.SelectedIndex = 0
        End If
        _MoveWithMouse = New CheckBox() With {.Text = "Перемещать мышью", .Dock = DockStyle.Fill, .Checked = True, .AutoSize = True}
        _StatusLabel = New Label() With {.Dock = DockStyle.Fill, .AutoEllipsis = True, .BorderStyle = BorderStyle.FixedSingle, .Padding = New Padding(4)}

        ' RightToLeft flow puts the first control added, the create button, at the right edge and
        ' the close button to its left.
        Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft}
        _CreateButton = New Button() With {.Text = "Создать сечение", .AutoSize = True, .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.FromArgb(239, 246, 255), .ForeColor = Color.FromArgb(30, 64, 175)}
        CreateButton.FlatAppearance.BorderColor = Color.FromArgb(147, 197, 253)
        CreateButton.FlatAppearance.MouseOverBackColor = Color.FromArgb(219, 234, 254)
        CreateButton.FlatAppearance.MouseDownBackColor = Color.FromArgb(191, 219, 254)
        _CloseButton = New Button() With {.Text = "Закрыть", .AutoSize = True, .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.White, .ForeColor = Color.FromArgb(32, 50, 77)}
        CloseButton.FlatAppearance.BorderColor = Color.FromArgb(203, 213, 225)
        CloseButton.FlatAppearance.MouseOverBackColor = Color.FromArgb(241, 245, 249)
        CloseButton.FlatAppearance.MouseDownBackColor = Color.FromArgb(226, 232, 240)
        buttons.Controls.AddRange({CreateButton, CloseButton})

        AddRow(layout, 0, "Пикет", StationText)
        AddRow(layout, 1, "Отклонение от нормали, °", AngleInput)
        AddRow(layout, 2, "Полуширина сечения, м", WidthInput)
        AddRow(layout, 3, "Привязка", PresetInput)
        ' The check box goes in the value column and has no caption label in column 0.
        layout.Controls.Add(MoveWithMouse, 1, 4)
        layout.Controls.Add(buttons, 0, 5)
        layout.SetColumnSpan(buttons, 2)
        layout.Controls.Add(StatusLabel, 0, 6)
        layout.SetColumnSpan(StatusLabel, 2)
        Controls.Add(layout)
    End Sub

    ''' <summary>
    ''' Places a caption label, vertically centred on the left, in column 0 and the given control in
    ''' column 1 of the same row.
    ''' </summary>
    Private Shared Sub AddRow(table As TableLayoutPanel, row As Integer, caption As String, control As Control)
        table.Controls.Add(New Label() With {.Text = caption, .Dock = DockStyle.Fill, .TextAlign = Drawing.ContentAlignment.MiddleLeft}, 0, row)
        table.Controls.Add(control, 1, row)
    End Sub
End Class
