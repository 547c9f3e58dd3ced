Partial Class CubeDrawingStyleDialog
    Inherits Form

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            If _document IsNot Nothing Then _document.Dispose()
            _renderer.Dispose()
            _modernStyle.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private ReadOnly _preview As New Panel()
    Private ReadOnly _status As New Label()
    Private ReadOnly _name As New TextBox()
    Private ReadOnly _font As New ComboBox()
    Private ReadOnly _designation As New TextBox()
    Private ReadOnly _drawingName As New TextBox()
    Private ReadOnly _material As New TextBox()
    Private ReadOnly _organization As New TextBox()
End Class
