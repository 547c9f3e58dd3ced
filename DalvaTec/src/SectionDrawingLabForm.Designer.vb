Partial Class SectionDrawingLabForm
    Inherits Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The fonts outlive the controls: disposing them still lays out text with the style's fonts.
        MyBase.Dispose(disposing)
        If disposing Then
            _renderer.Dispose()
            _modernStyle.Dispose()
        End If
    End Sub

    Private ReadOnly _preview As New CubeSectionPreviewControl()
    Private ReadOnly _axis As New ComboBox()
    Private ReadOnly _coordinateMm As New NumericUpDown()
    Private ReadOnly _direction As New ComboBox()
    Private ReadOnly _mode As New ComboBox()
    Private ReadOnly _elements As New DataGridView()
    Private ReadOnly _styleName As New Label()
    Private ReadOnly _status As New Label()
End Class
