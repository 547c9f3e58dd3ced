''' <summary>Serializes annotation refresh with source updates.</summary>
Friend NotInheritable Class BridgeSectionRefreshGate
    Implements IDisposable
    ''' <summary>
    ''' Nesting count of open source updates. Refresh is refused while it is positive, and unmatched
    ''' EndSourceUpdate calls never take it below zero.
    ''' </summary>
    Private _updateDepth As Integer
    Private _dirty As Boolean
    Private _refreshing As Boolean
    Private _changedDuringRefresh As Boolean
    Private _disposed As Boolean

    Friend Sub BeginSourceUpdate()
        If _disposed Then Return
        _updateDepth += 1
    End Sub

    Friend Sub NotifyChanged()
        If _disposed Then Return
        ' A change during a refresh is held separately because TryBeginRefresh already cleared
        ' _dirty; CompleteRefresh turns it back into _dirty.
        If _refreshing Then
            _changedDuringRefresh = True
        Else
            _dirty = True
        End If
    End Sub

    Friend Sub EndSourceUpdate()
        If _disposed Then Return
        If _updateDepth > 0 Then _updateDepth -= 1
    End Sub

    Friend Function TryBeginRefresh() As Boolean
        ' Succeeds only when the gate is idle, outside all source updates and dirty, and it
        ' consumes the dirty flag.
        If _disposed OrElse _refreshing OrElse _updateDepth > 0 OrElse Not _dirty Then Return False
        _dirty = False
        _refreshing = True
        _changedDuringRefresh = False
        Return True
    End Function

    Friend Sub CompleteRefresh(succeeded As Boolean)
        If _disposed OrElse Not _refreshing Then Return
        _refreshing = False
        ' A failed refresh, or a change that arrived during it, re-arms the gate so the next
        ' TryBeginRefresh runs again.
        If Not succeeded OrElse _changedDuringRefresh Then _dirty = True
        _changedDuringRefresh = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' After disposal every method becomes a no-op and TryBeginRefresh always returns False.
        _disposed = True
        _dirty = False
        _refreshing = False
        _changedDuringRefresh = False
        _updateDepth = 0
    End Sub
End Class
