' Holds at most one pending side-extension move per drawing and runs the
' "BridgeMoveConeStandardSideExtensionHandle" plugin command for it asynchronously. Queue
' registers the request, then posts Dispatch to the view with BeginInvoke. Dispatch checks the
' request is still the pending one, pushes it on a per-thread stack and executes the command. The
' command can fetch the request with TakeDispatched, or with Take by drawing. The Pending
' dictionary is shared under RequestLock. The dispatch stack is per thread.
Imports System.Collections.Generic
Imports System.Windows.Forms

Imports Topomatic.ApplicationPlatform
Imports Topomatic.Cad.View
Imports Topomatic.Dwg

Friend NotInheritable Class BridgeConeStandardSideExtensionPlanHandleRequestBroker
    ''' <summary>
    ''' ThreadStatic gives each thread its own stack. Because a field initializer would run only
    ''' once, the stack is created on first use in Dispatch. Nested dispatches stack up, and
    ''' TakeDispatched sees the innermost one.
    ''' </summary>
    <ThreadStatic>
    Private Shared DispatchStack As Stack(Of BridgeConeStandardSideExtensionPlanHandleRequest)

    Private Shared ReadOnly RequestLock As New Object()
    Private Shared ReadOnly Pending As New Dictionary(Of Drawing, BridgeConeStandardSideExtensionPlanHandleRequest)()

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The first request for a drawing wins. Example: two moves before dispatch runs; the second
    ''' returns False until the first is taken or cleared.
    ''' </summary>
    Friend Shared Function TryQueue(request As BridgeConeStandardSideExtensionPlanHandleRequest) As Boolean
        If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))
        SyncLock RequestLock
            If Pending.ContainsKey(request.Drawing) Then Return False
            Pending.Add(request.Drawing, request)
            Return True
        End SyncLock
    End Function

    Friend Shared Function Queue(view As CadView,
                                  request As BridgeConeStandardSideExtensionPlanHandleRequest) As Boolean
        If view Is Nothing Then Throw New ArgumentNullException(NameOf(view))
        If Not TryQueue(request) Then Return False
        Try
            ' If posting fails, the entry just added is removed so the drawing is not blocked for
            ' good.
            view.BeginInvoke(New MethodInvoker(Sub() Dispatch(request)))
        Catch
            Clear(request)
            Throw
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Removes the request by drawing whether or not it has been dispatched. Dispatch's later Clear
    ''' then finds nothing and does nothing.
    ''' </summary>
    Friend Shared Function Take(drawing As Drawing) As BridgeConeStandardSideExtensionPlanHandleRequest
        If drawing Is Nothing Then Return Nothing
        SyncLock RequestLock
            Dim request As BridgeConeStandardSideExtensionPlanHandleRequest = Nothing
            If Not Pending.TryGetValue(drawing, request) Then Return Nothing
            Pending.Remove(drawing)
            Return request
        End SyncLock
    End Function

    ''' <summary>
    ''' Leaves the request in place. It returns the request only while the top of this thread's
    ''' stack is still the pending instance, so after a Take it returns Nothing.
    ''' </summary>
    Friend Shared Function TakeDispatched() As BridgeConeStandardSideExtensionPlanHandleRequest
        If DispatchStack Is Nothing OrElse DispatchStack.Count = 0 Then Return Nothing
        SyncLock RequestLock
            Dim request = DispatchStack.Peek()
            Dim pendingRequest As BridgeConeStandardSideExtensionPlanHandleRequest = Nothing
            If Not Pending.TryGetValue(request.Drawing, pendingRequest) OrElse
               Not Object.ReferenceEquals(request, pendingRequest) Then
                Return Nothing
            End If
            Return request
        End SyncLock
    End Function

    ''' <summary>
    ''' Removes only the very same instance, leaving any other request stored for that drawing
    ''' untouched.
    ''' </summary>
    Friend Shared Sub Clear(request As BridgeConeStandardSideExtensionPlanHandleRequest)
        If request Is Nothing Then Return
        SyncLock RequestLock
            Dim pendingRequest As BridgeConeStandardSideExtensionPlanHandleRequest = Nothing
            If Pending.TryGetValue(request.Drawing, pendingRequest) AndAlso
               Object.ReferenceEquals(request, pendingRequest) Then
                Pending.Remove(request.Drawing)
            End If
        End SyncLock
    End Sub

    Private Shared Sub Dispatch(request As BridgeConeStandardSideExtensionPlanHandleRequest)
        ' The lock covers only the check, not the command. If the request was taken or cleared
        ' since it was queued, nothing runs.
        SyncLock RequestLock
            Dim pendingRequest As BridgeConeStandardSideExtensionPlanHandleRequest = Nothing
            If Not Pending.TryGetValue(request.Drawing, pendingRequest) OrElse
               Not Object.ReferenceEquals(request, pendingRequest) Then Return
        End SyncLock
        If DispatchStack Is Nothing Then
            DispatchStack = New Stack(Of BridgeConeStandardSideExtensionPlanHandleRequest)()
        End If
        DispatchStack.Push(request)
        Try
            ApplicationHost.Current.Plugins.Execute("BridgeMoveConeStandardSideExtensionHandle")
        Finally
            ' Pops only when the top is still this request, so an unbalanced stack left by the
            ' command does not pop someone else's entry.
            If DispatchStack.Count > 0 AndAlso
               Object.ReferenceEquals(DispatchStack.Peek(), request) Then
                DispatchStack.Pop()
            End If
            ' Runs even if the command throws, so the drawing can accept a new move afterwards.
            Clear(request)
        End Try
    End Sub
End Class
