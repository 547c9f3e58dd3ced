' Carries a stair grip release from the plan view to the command "BridgeMoveConeStairHandle". A
' BridgeConeStairPlanHandleRequest is checked and frozen when it is built. Queue accepts it only
' if its drawing has no pending request, then posts Dispatch through the view's BeginInvoke.
' Dispatch runs the command only while that exact instance is still pending, exposes it on a
' thread-static stack that TakeDispatched reads, and clears the drawing afterwards. Take lets a
' caller claim a drawing's pending request directly.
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

''' <summary>
''' Immutable record of one stair handle move: identifiers, handle kind, dropped point, and the
''' upper and lower points at the start of the drag.
''' </summary>
Friend NotInheritable Class BridgeConeStairPlanHandleRequest

    ''' <summary>
    ''' Unlike the road-transition request, blank identifiers or bad coordinates raise
    ''' ArgumentException here, and kind is stored without a range check.
    ''' </summary>
    Friend Sub New(
        drawing As Drawing,
        bridgeId As String,
        coneId As String,
        stairId As String,
        kind As BridgeConeStairPlanHandleKind,
        worldPoint As Cad.Foundation.Vector2D,
        sourceFingerprint As String,
        originalUpper As Cad.Foundation.Vector2D,
        originalLower As Cad.Foundation.Vector2D)
        If drawing Is Nothing Then
            Throw New ArgumentNullException(NameOf(drawing))
        End If
        If String.IsNullOrWhiteSpace(bridgeId) OrElse String.IsNullOrWhiteSpace(coneId) OrElse String.IsNullOrWhiteSpace(stairId) OrElse
           String.IsNullOrWhiteSpace(sourceFingerprint) Then
            Throw New ArgumentException("Идентификаторы перемещения лестницы не заданы.")
        End If
        If Not IsFinite(worldPoint) OrElse Not IsFinite(originalUpper) OrElse Not IsFinite(originalLower) Then
            Throw New ArgumentException("Координаты перемещения лестницы недопустимы.")
        End If
        Me._Drawing = drawing
        ' BridgeId keeps the result of GetGroupName; the cone id, stair id and fingerprint are
        ' only trimmed of surrounding spaces.
        Me._BridgeId = BridgeDrawingGroupManager.GetGroupName(bridgeId)
        Me._ConeId = coneId.Trim()
        Me._StairId = stairId.Trim()
        Me._Kind = kind
        Me._WorldPoint = worldPoint
        Me._SourceFingerprint = sourceFingerprint.Trim()
        Me._OriginalUpper = originalUpper
        Me._OriginalLower = originalLower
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

    Friend ReadOnly Property StairId As String
        Get
            Return Me._StairId
        End Get
    End Property

    Friend ReadOnly Property Kind As BridgeConeStairPlanHandleKind
        Get
            Return Me._Kind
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

    Friend ReadOnly Property OriginalUpper As Cad.Foundation.Vector2D
        Get
            Return Me._OriginalUpper
        End Get
    End Property

    Friend ReadOnly Property OriginalLower As Cad.Foundation.Vector2D
        Get
            Return Me._OriginalLower
        End Get
    End Property

    ''' <summary>
    ''' A point passes only when neither component is NaN or infinite.
    ''' </summary>
    Private Shared Function IsFinite(value As Cad.Foundation.Vector2D) As Boolean
        Return Not Double.IsNaN(value.X) AndAlso Not Double.IsInfinity(value.X) AndAlso
               Not Double.IsNaN(value.Y) AndAlso Not Double.IsInfinity(value.Y)
    End Function

    Private ReadOnly _Drawing As Drawing
    Private ReadOnly _BridgeId As String
    Private ReadOnly _ConeId As String
    Private ReadOnly _StairId As String
    Private ReadOnly _Kind As BridgeConeStairPlanHandleKind
    Private ReadOnly _WorldPoint As Cad.Foundation.Vector2D
    Private ReadOnly _SourceFingerprint As String
    Private ReadOnly _OriginalUpper As Cad.Foundation.Vector2D
    Private ReadOnly _OriginalLower As Cad.Foundation.Vector2D
End Class

''' <summary>
''' Static broker with a shared, lock-guarded map that allows one outstanding stair request per
''' drawing.
''' </summary>
Friend NotInheritable Class BridgeConeStairPlanHandleRequestBroker

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The first request for a drawing wins. A later one gets False and is not stored, even if its
    ''' data differs.
    ''' </summary>
    Friend Shared Function TryQueue(request As BridgeConeStairPlanHandleRequest) As Boolean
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
    ''' Posting is asynchronous: True means the request is registered and Dispatch is scheduled, not
    ''' that the command has run.
    ''' </summary>
    Friend Shared Function Queue(view As Cad.View.CadView, request As BridgeConeStairPlanHandleRequest) As Boolean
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
    ''' Claims and removes the pending request for a drawing. A Dispatch already scheduled for that
    ''' instance then sees no match and does not run the command.
    ''' </summary>
    Friend Shared Function Take(drawing As Drawing) As BridgeConeStairPlanHandleRequest
        If drawing Is Nothing Then
            Return Nothing
        End If

        SyncLock RequestLock
            Dim request As BridgeConeStairPlanHandleRequest = Nothing
            If Not Pending.TryGetValue(drawing, request) Then
                Return Nothing
            End If
            Pending.Remove(drawing)
            Return request
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns the request being dispatched on this thread, without removing it, as long as it
    ''' still holds its drawing's slot. For example, if request A is being dispatched and code in
    ''' the command calls Take on A's drawing, a later TakeDispatched returns Nothing.
    ''' </summary>
    Friend Shared Function TakeDispatched() As BridgeConeStairPlanHandleRequest
        If DispatchStack Is Nothing OrElse DispatchStack.Count = 0 Then
            Return Nothing
        End If

        SyncLock RequestLock
            Dim request = DispatchStack.Peek()
            Dim pendingRequest As BridgeConeStairPlanHandleRequest = Nothing
            If Not Pending.TryGetValue(request.Drawing, pendingRequest) OrElse
               Not Object.ReferenceEquals(request, pendingRequest) Then
                Return Nothing
            End If
            Return request
        End SyncLock
    End Function

    ''' <summary>
    ''' The identity check makes Clear harmless for a request that was already taken or replaced by
    ''' a newer one.
    ''' </summary>
    Friend Shared Sub Clear(request As BridgeConeStairPlanHandleRequest)
        If request Is Nothing Then
            Return
        End If

        SyncLock RequestLock
            Dim current As BridgeConeStairPlanHandleRequest = Nothing
            If Pending.TryGetValue(request.Drawing, current) AndAlso Object.ReferenceEquals(request, current) Then
                Pending.Remove(request.Drawing)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Skips a request that was taken or replaced before the posted call arrived. The lock covers
    ''' only this check, not the command.
    ''' </summary>
    Private Shared Sub Dispatch(request As BridgeConeStairPlanHandleRequest)
        SyncLock RequestLock
            Dim current As BridgeConeStairPlanHandleRequest = Nothing
            If Not Pending.TryGetValue(request.Drawing, current) OrElse
               Not Object.ReferenceEquals(request, current) Then
                Return
            End If
        End SyncLock

        ' Thread-static fields start as Nothing on every thread, so the stack is created lazily.
        If DispatchStack Is Nothing Then
            DispatchStack = New Stack(Of BridgeConeStairPlanHandleRequest)()
        End If
        ' The push makes the request reachable through TakeDispatched during Execute; a nested
        ' dispatch on the same thread stacks on top of it.
        DispatchStack.Push(request)
        Try
            ApplicationHost.Current.Plugins.Execute("BridgeMoveConeStairHandle")
        Finally
            ' Pops only when this request is on top, then frees its drawing's slot whether Execute
            ' returned or threw.
            If DispatchStack.Count > 0 AndAlso
               Object.ReferenceEquals(DispatchStack.Peek(), request) Then
                DispatchStack.Pop()
            End If
            Clear(request)
        End Try
    End Sub

    <ThreadStatic>
    Private Shared DispatchStack As Stack(Of BridgeConeStairPlanHandleRequest)
    Private Shared ReadOnly RequestLock As New Object()
    ''' <summary>
    ''' Maps each drawing to its single outstanding stair request.
    ''' </summary>
    Private Shared ReadOnly Pending As New Dictionary(Of Drawing, BridgeConeStairPlanHandleRequest)()
End Class
