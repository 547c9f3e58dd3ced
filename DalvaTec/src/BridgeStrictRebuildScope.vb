''' <summary>
''' Counts nested scopes on the current thread. IsEnabled is true while at least one instance
''' returned by Begin is undisposed; each instance decrements the count once, and the count never
''' drops below zero.
''' </summary>
Friend NotInheritable Class BridgeStrictRebuildScope
    Implements IDisposable

    <ThreadStatic>
    Private Shared ActiveDepth As Integer

    Private _disposed As Boolean

    Private Sub New()
        ActiveDepth += 1
    End Sub

    Friend Shared ReadOnly Property IsEnabled As Boolean
        Get
            Return ActiveDepth > 0
        End Get
    End Property

    Friend Shared Function Begin() As IDisposable
        Return New BridgeStrictRebuildScope()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
        ActiveDepth = Math.Max(0, ActiveDepth - 1)
    End Sub
End Class
