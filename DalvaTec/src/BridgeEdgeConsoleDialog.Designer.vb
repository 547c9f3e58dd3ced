Partial Friend Class BridgeEdgeConsoleDialog
    Inherits System.Windows.Forms.Form

    Private ReadOnly items As New ListBox With {.Dock = DockStyle.Fill, .DisplayMember = "Name"}
    Private ReadOnly values As New DataGridView With {
        .Dock = DockStyle.Fill,
        .AllowUserToAddRows = False,
        .AllowUserToDeleteRows = False,
        .RowHeadersVisible = False,
        .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
    }
    Private ReadOnly sideBox As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 110}
    Private ReadOnly shapeBox As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 210}
    Private ReadOnly lengthBox As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 180}
    Private ReadOnly enabledBox As New CheckBox With {.Text = "Строить", .AutoSize = True}
    Private ReadOnly message As New Label With {.Dock = DockStyle.Fill, .AutoEllipsis = True, .ForeColor = Color.DarkSlateGray}
    Private ReadOnly sketch As New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.White}
    Private ReadOnly viewBox As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 190}

End Class
