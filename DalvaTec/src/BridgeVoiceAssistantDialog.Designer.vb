Partial Friend NotInheritable Class BridgeVoiceAssistantDialog
    Inherits Form
    Private ReadOnly _resultBox As TextBox
    Private ReadOnly _statusLabel As Label
    Private ReadOnly _listenButton As Button
    Private ReadOnly _stopButton As Button
    Private ReadOnly _executeButton As Button

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            Dim client = _client
            _client = Nothing
            If client IsNot Nothing Then client.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
