Partial Class CubeDrawingLabForm
    Inherits Form

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            _renderer.Dispose()
            _modernStyle.Dispose()
        End If

        MyBase.Dispose(disposing)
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
