Partial Class BridgeEdgeConsoleSeedDialog
    Inherits System.Windows.Forms.Form

    Private ReadOnly choice As New System.Windows.Forms.ComboBox() With {.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList, .Dock = System.Windows.Forms.DockStyle.Fill}
    Private ReadOnly length As New System.Windows.Forms.ComboBox() With {.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList, .Dock = System.Windows.Forms.DockStyle.Fill}
    Private ReadOnly y As New System.Windows.Forms.TextBox() With {.Text = "0", .Dock = System.Windows.Forms.DockStyle.Fill}
    Private ReadOnly z As New System.Windows.Forms.TextBox() With {.Text = "0", .Dock = System.Windows.Forms.DockStyle.Fill}
    Private ReadOnly sign As New System.Windows.Forms.ComboBox() With {.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList, .Dock = System.Windows.Forms.DockStyle.Fill}
    Private ReadOnly preview As New BridgeEdgeConsoleAttachmentSketch() With {.Dock = System.Windows.Forms.DockStyle.Fill}
    Private ReadOnly faceChoice As New System.Windows.Forms.ComboBox() With {.Dock = System.Windows.Forms.DockStyle.Fill, .DisplayMember = "Label"}
    Private ReadOnly advancedToggle As New System.Windows.Forms.CheckBox() With {.Text = "Точная привязка…", .AutoSize = True}
    Private ReadOnly feedback As New System.Windows.Forms.Label() With {.Dock = System.Windows.Forms.DockStyle.Fill, .AutoEllipsis = True}
    Private ReadOnly advancedPanel As New System.Windows.Forms.TableLayoutPanel() With {.Dock = System.Windows.Forms.DockStyle.Fill, .ColumnCount = 3, .RowCount = 1}
End Class
