' Checks and freezes a request describing a drag of a road-transition point on a detailed cone,
' then delivers it from the plan view to the command "BridgeMoveConeRoadTransitionHandle". Queue
' registers the request as the single pending one for its drawing and posts Dispatch through the
' view's BeginInvoke. Dispatch runs the command only while that same instance is still pending,
' and during the command it exposes the request on a per-thread stack that TakeDispatched reads.
' Take and Clear remove pending entries, and the Finally in Dispatch frees the drawing so a later
' request can be queued.
Option Strict On
Option Explicit On
Option Infer On

Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports Topomatic
Imports Topomatic.ApplicationPlatform
Imports Topomatic.Cad.View
Imports Topomatic.Dwg

''' <summary>Заявка движения точки дорожного сопряжения детального конуса.</summary>
Friend NotInheritable Class BridgeConeRoadTransitionPlanHandleRequest

    ''' <summary>
    ''' The constructor rejects a null drawing with ArgumentNullException and rejects blank
    ''' identifiers, an invalid side, or a NaN or infinite coordinate with InvalidDataException. As
    ''' a result, the broker never holds a half-valid request.
    ''' </summary>
    Friend Sub New(
        drawing As Drawing,
        bridgeId As String,
        coneId As String,
        side As BridgeConeRoadTransitionGuideSide,
        worldPoint As Cad.Foundation.Vector2D,
        sourceFingerprint As String,
        originalEndpoint As Cad.Foundation.Vector2D)
        If drawing Is Nothing Then
            Throw New ArgumentNullException(NameOf(drawing))
        End If
        If String.IsNullOrWhiteSpace(bridgeId) OrElse String.IsNullOrWhiteSpace(coneId) OrElse
           String.IsNullOrWhiteSpace(sourceFingerprint) Then
            Throw New IO.InvalidDataException("Идентификаторы перемещения дорожного сопряжения не заданы.")
        End If
        ' An enum parameter accepts any underlying integer, so this explicit check rejects values
        ' such as a cast 5 that are neither Left nor Right.
        If side <> BridgeConeRoadTransitionGuideSide.Left AndAlso side <> BridgeConeRoadTransitionGuideSide.Right Then
            Throw New IO.InvalidDataException("Сторона дорожного сопряжения задана неверно.")
        End If
        If Not IsFinite(worldPoint) OrElse Not IsFinite(originalEndpoint) Then
            Throw New IO.InvalidDataException("Координаты перемещения дорожного сопряжения недопустимы.")
        End If

        Me._Drawing = drawing
        ' The bridge id is kept as returned by BridgeDrawingGroupManager.GetGroupName, not as
        ' passed in, while the cone id and fingerprint are only trimmed.
        Me._BridgeId = BridgeDrawingGroupManager.GetGroupName(bridgeId)
        Me._ConeId = coneId.Trim()
        Me._Side = side
        ' Both points were checked finite above, so readers of WorldPoint and OriginalEndpoint
        ' need no further NaN tests.
        Me._WorldPoint = worldPoint
        Me._SourceFingerprint = sourceFingerprint.Trim()
        Me._OriginalEndpoint = originalEndpoint
    End Sub

    Friend ReadOnly Property Drawing As Drawing
        Get
            Return Me._Drawing
        End Get
    End Property

    Friend ReadOnly Property BridgeId As String
        Get
            Return Me._BridgeId
        End Get
    End Property

    Friend ReadOnly Property ConeId As String
        Get
            Return Me._ConeId
        End Get
    End Property

    Friend ReadOnly Property Side As BridgeConeRoadTransitionGuideSide
        Get
            Return Me._Side
        End Get
    End Property

    Friend ReadOnly Property WorldPoint As Cad.Foundation.Vector2D
        Get
            Return Me._WorldPoint
        End Get
    End Property

    Friend ReadOnly Property SourceFingerprint As String
        Get
            Return Me._SourceFingerprint
        End Get
    End Property

    Friend ReadOnly Property OriginalEndpoint As Cad.Foundation.Vector2D
        Get
            Return Me._OriginalEndpoint
        End Get
    End Property

    ''' <summary>
    ''' A point counts as finite only when neither component is NaN or positive or negative
    ''' infinity; one bad component fails the whole point.
    ''' </summary>
    Private Shared Function IsFinite(value As Cad.Foundation.Vector2D) As Boolean
        Return Not Double.IsNaN(value.X) AndAlso Not Double.IsInfinity(value.X) AndAlso
               Not Double.IsNaN(value.Y) AndAlso Not Double.IsInfinity(value.Y)
    End Function

    Private ReadOnly _Drawing As Drawing
    Private ReadOnly _BridgeId As String
    Private ReadOnly _ConeId As String
    Private ReadOnly _Side As BridgeConeRoadTransitionGuideSide
    Private ReadOnly _WorldPoint As Cad.Foundation.Vector2D
    Private ReadOnly _SourceFingerprint As String
    Private ReadOnly _OriginalEndpoint As Cad.Foundation.Vector2D

End Class

''' <summary>
''' All state is shared and static; the dictionary and the lock allow at most one outstanding
''' request per drawing across all callers.
''' </summary>
Friend NotInheritable Class BridgeConeRoadTransitionPlanHandleRequestBroker

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Registers the request only when its drawing has no pending entry. A second release on the
    ''' same drawing gets False and does not replace the first until Take or Clear removes it.
    ''' </summary>
    Friend Shared Function TryQueue(request As BridgeConeRoadTransitionPlanHandleRequest) As Boolean
        If request Is Nothing Then
            Throw New ArgumentNullException(NameOf(request))
        End If

        SyncLock RequestLock
            If Pending.ContainsKey(request.Drawing) Then
                Return False
            End If
            Pending.Add(request.Drawing, request)
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns False without posting anything when TryQueue refuses. Otherwise it returns True as
    ''' soon as Dispatch is posted; the command runs later, not inside this call.
    ''' </summary>
    Friend Shared Function Queue(view As Cad.View.CadView, request As BridgeConeRoadTransitionPlanHandleRequest) As Boolean
        If view Is Nothing Then
            Throw New ArgumentNullException(NameOf(view))
        End If
        If Not TryQueue(request) Then
            Return False
        End If

        Try
            view.BeginInvoke(CType(Sub() Dispatch(request), MethodInvoker))
        Catch
            Clear(request)
            Throw
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Removes and returns the pending request for the drawing, or Nothing for a null drawing or a
    ''' missing entry. Once a request is taken, its still-queued Dispatch finds no match and skips
    ''' the command.
    ''' </summary>
    Friend Shared Function Take(drawing As Drawing) As BridgeConeRoadTransitionPlanHandleRequest
        If drawing Is Nothing Then
            Return Nothing
        End If

        SyncLock RequestLock
            Dim request As BridgeConeRoadTransitionPlanHandleRequest = Nothing
            If Not Pending.TryGetValue(drawing, request) Then
                Return Nothing
            End If
            Pending.Remove(drawing)
            Return request
        End SyncLock
    End Function

    ''' <summary>
    ''' Peeks without popping at the innermost request being dispatched on this thread. It returns
    ''' that request only while it is still the pending instance for its drawing, and Nothing if
    ''' Take removed it or another request now holds the drawing. The stack is per-thread, so it is
    ''' read before the lock.
    ''' </summary>
    Friend Shared Function TakeDispatched() As BridgeConeRoadTransitionPlanHandleRequest
        If DispatchStack Is Nothing OrElse DispatchStack.Count = 0 Then
            Return Nothing
        End If

        SyncLock RequestLock
            Dim request = DispatchStack.Peek()
            Dim pendingRequest As BridgeConeRoadTransitionPlanHandleRequest = Nothing
            If Not Pending.TryGetValue(request.Drawing, pendingRequest) OrElse
               Not Object.ReferenceEquals(request, pendingRequest) Then
                Return Nothing
            End If
            Return request
        End SyncLock
    End Function

    ''' <summary>
    ''' Removes the entry only when it is this exact instance. For example, if A is taken and B is
    ''' then queued for the same drawing, Clear(A) leaves B in place.
    ''' </summary>
    Friend Shared Sub Clear(request As BridgeConeRoadTransitionPlanHandleRequest)
        If request Is Nothing Then
            Return
        End If

        SyncLock RequestLock
            Dim current As BridgeConeRoadTransitionPlanHandleRequest = Nothing
            If Pending.TryGetValue(request.Drawing, current) AndAlso Object.ReferenceEquals(request, current) Then
                Pending.Remove(request.Drawing)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Only the pending check runs under the lock. The command runs after the lock is released, so
    ''' other threads can queue or take requests while it executes.
    ''' </summary>
    Private Shared Sub Dispatch(request As BridgeConeRoadTransitionPlanHandleRequest)
        SyncLock RequestLock
            Dim current As BridgeConeRoadTransitionPlanHandleRequest = Nothing
            If Not Pending.TryGetValue(request.Drawing, current) OrElse
               Not Object.ReferenceEquals(request, current) Then
                Return
            End If
        End SyncLock

        If DispatchStack Is Nothing Then
            ' A ThreadStatic field starts as Nothing on every thread, so each thread creates its
            ' own stack on first use.
            DispatchStack = New Stack(Of BridgeConeRoadTransitionPlanHandleRequest)()
        End If
        ' Pushing before Execute makes the request reachable through TakeDispatched for code the
        ' command runs on this thread; a nested dispatch stacks on top of it.
        DispatchStack.Push(request)
        Try
            ApplicationHost.Current.Plugins.Execute("BridgeMoveConeRoadTransitionHandle")
        Finally
            ' The Finally pops only this request's own entry and then clears the drawing. Whether
            ' the command returns or throws, the next request for this drawing can then be queued.
            If DispatchStack.Count > 0 AndAlso
               Object.ReferenceEquals(DispatchStack.Peek(), request) Then
                DispatchStack.Pop()
            End If
            Clear(request)
        End Try
    End Sub

    ''' <summary>
    ''' Requests currently inside Dispatch on this thread, innermost on top.
    ''' </summary>
    <ThreadStatic>
    Private Shared DispatchStack As Stack(Of BridgeConeRoadTransitionPlanHandleRequest)
    Private Shared ReadOnly RequestLock As New Object()
    ''' <summary>
    ''' Maps each drawing to the one request currently allowed for it.
    ''' </summary>
    Private Shared ReadOnly Pending As New Dictionary(Of Drawing, BridgeConeRoadTransitionPlanHandleRequest)()
End Class
