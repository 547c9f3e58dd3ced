' Carries a download's bytes received so far and its expected total as one immutable value.
Option Strict On
Option Explicit On

Namespace Deployment
    Friend Structure UpdateDownloadProgress
        Public Sub New(bytesReceived As Long, totalBytes As Long)
            Me.BytesReceived = bytesReceived
            Me.TotalBytes = totalBytes
        End Sub

        Public ReadOnly Property BytesReceived As Long
        Public ReadOnly Property TotalBytes As Long
    End Structure
End Namespace
