Partial Public Class SupportDrawingLabForm
    Inherits Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            CloseController()
            If _listSource IsNot Nothing Then
                _listSource.Dispose()
                _listSource = Nothing
            End If
            _modernStyle.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private ReadOnly _preview As New SupportDrawingPreviewControl()
    Private ReadOnly _supports As New ComboBox()
    Private ReadOnly _groups As New DataGridView()
    Private ReadOnly _hiddenLines As New CheckBox()
    Private ReadOnly _status As New Label()
    Private ReadOnly _freshness As New Label()
End Class
