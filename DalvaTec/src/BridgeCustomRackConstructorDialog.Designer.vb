Partial Public NotInheritable Class BridgeCustomRackConstructorDialog
    Inherits Form

    Private ReadOnly presetBox As New ComboBox()
    Private ReadOnly nameBox As New TextBox()
    Private ReadOnly widthBox As New NumericUpDown()
    Private ReadOnly depthBox As New NumericUpDown()
    Private ReadOnly topWidthBox As New NumericUpDown()
    Private ReadOnly heightBox As New NumericUpDown()
    Private ReadOnly inclinationBox As New NumericUpDown()
    Private ReadOnly stationBox As New ComboBox()
    Private ReadOnly levelBox As New NumericUpDown()
    Private ReadOnly vertexGrid As New DataGridView()
    Private ReadOnly sectionEditor As New BridgeCustomBeamSectionEditor() With {.Dock = DockStyle.Fill}
    Private ReadOnly planPreview As New PictureBox() With {.Dock = DockStyle.Fill, .BackColor = Color.White}
    Private ReadOnly preview3d As New BridgeCustomBeamPreview3d()

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
        If disposing Then modernStyle.Dispose()
    End Sub

End Class
