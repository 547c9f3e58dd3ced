Partial Class CubeDrawingLabForm
    Inherits Form

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The fonts outlive the controls: disposing them still lays out text with the style's fonts.
        MyBase.Dispose(disposing)
        If disposing Then
            _renderer.Dispose()
            _modernStyle.Dispose()
        End If
    End Sub

    Private ReadOnly _canvas As New CubeDrawingLabCanvas
    Private ReadOnly _width As NumericUpDown = DimensionEditor()
    Private ReadOnly _height As NumericUpDown = DimensionEditor()
    Private ReadOnly _depth As NumericUpDown = DimensionEditor()
    Private ReadOnly _orthoScale As ComboBox = ScaleEditor()
    Private ReadOnly _isoScale As ComboBox = ScaleEditor()
    Private ReadOnly _dimension As New ComboBox
    Private ReadOnly _offsetX As NumericUpDown = OffsetEditor()
    Private ReadOnly _offsetY As NumericUpDown = OffsetEditor()
    Private ReadOnly _status As New Label

End Class
