Partial Class ProjectionViewsEditorDialog
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            freshnessTimer.Stop()
            freshnessTimer.Dispose()
            modernStyle.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private ReadOnly editor As ProjectionViewsEditorControl = New ProjectionViewsEditorControl()
    Private ReadOnly errorLabel As New System.Windows.Forms.Label()
    Private ReadOnly freshnessTimer As New System.Windows.Forms.Timer()

End Class
