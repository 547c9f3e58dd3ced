Option Strict On
Option Explicit On

Namespace Deployment
    Partial Friend NotInheritable Class UpdateDialog
        Private ReadOnly _status As Label
        Private ReadOnly _releaseNotes As TextBox
        Private ReadOnly _progress As ProgressBar
        Private ReadOnly _checkButton As Button
        Private ReadOnly _downloadButton As Button
        Private ReadOnly _launchButton As Button
        Private ReadOnly _automaticCheck As CheckBox

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                _cancellation.Dispose()
                _client.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub
    End Class
End Namespace
