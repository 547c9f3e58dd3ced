' Keeps a single slot holding the latest support-rotation request for any drawing, and runs the
' "BridgeRotateStructure" plugin command for it on the view's thread through BeginInvoke. Queue
' calls made before the posted Dispatch runs overwrite the slot but post only one Dispatch, so
' rapid requests collapse into the newest one. A rising generation number stamps each request. The
' command takes the request with Take, which empties the slot.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows.Forms

Imports Topomatic.ApplicationPlatform
Imports Topomatic.Cad.View
Imports Topomatic.Dwg

Friend NotInheritable Class BridgeSupportRotationRequestBroker
    Private Shared Pending As BridgeSupportRotationRequest
    Private Shared DispatchQueued As Boolean
    Private Shared Generation As Long
    Private Shared ReadOnly RequestLock As New Object()

    Private Sub New()
    End Sub

    Friend Shared Sub Queue(view As CadView,
                            drawing As Drawing,
                            bridgeId As String,
                            supportNumber As Integer,
                            action As BridgeSupportRotationRequestAction)

        ' Invalid input is dropped silently, without an exception.
        If view Is Nothing OrElse drawing Is Nothing OrElse String.IsNullOrWhiteSpace(bridgeId) OrElse supportNumber <= 0 Then Return
        Dim dispatchGeneration As Long = 0
        SyncLock RequestLock
            Generation += 1
            Pending = New BridgeSupportRotationRequest With {
                .Drawing = drawing,
                .BridgeId = BridgeDrawingGroupManager.GetGroupName(bridgeId),
                .SupportNumber = supportNumber,
                .Action = action,
                .Generation = Generation
            }
            ' Example: three calls before the message runs get generations 1, 2 and 3. Only the
            ' first posts Dispatch(1), which then finds generation 3 ≥ 1 and runs the newest
            ' request.
            If DispatchQueued Then Return
            DispatchQueued = True
            dispatchGeneration = Generation
        End SyncLock
        Try
            view.BeginInvoke(New MethodInvoker(Sub() Dispatch(dispatchGeneration)))
        Catch
            SyncLock RequestLock
                ' On a posting failure, the slot is cleared only if it still holds this call's
                ' request. DispatchQueued is reset so the next Queue can post again.
                If Pending IsNot Nothing AndAlso Pending.Generation = dispatchGeneration Then
                    Pending = Nothing
                End If
                DispatchQueued = False
            End SyncLock
            Throw
        End Try
    End Sub

    Private Shared Sub Dispatch(dispatchGeneration As Long)
        Dim request As BridgeSupportRotationRequest = Nothing
        SyncLock RequestLock
            If Pending Is Nothing OrElse Pending.Generation < dispatchGeneration Then
                DispatchQueued = False
                Return
            End If
            request = Pending
            ' The flag is reset before the command runs, so a Queue call made during the command
            ' posts a fresh Dispatch.
            DispatchQueued = False
        End SyncLock

        Try
            ApplicationHost.Current.Plugins.Execute("BridgeRotateStructure")
        Finally
            SyncLock RequestLock
                ' Clears the slot only if the command did not take it and no newer request
                ' replaced it. A newer request survives for its own dispatch.
                If ReferenceEquals(Pending, request) Then Pending = Nothing
            End SyncLock
        End Try
    End Sub

    Friend Shared Function Take(drawings As IEnumerable(Of Drawing)) As BridgeSupportRotationRequest
        If drawings Is Nothing Then Return Nothing
        SyncLock RequestLock
            If Pending Is Nothing Then Return Nothing
            ' A pending request whose drawing is not in the given set is discarded, not kept.
            If Not drawings.Any(Function(item) ReferenceEquals(item, Pending.Drawing)) Then
                Pending = Nothing
                Return Nothing
            End If

            Dim request As BridgeSupportRotationRequest = Pending
            Pending = Nothing
            Return request
        End SyncLock
    End Function

    Friend Shared Sub Clear(request As BridgeSupportRotationRequest)
        If request Is Nothing Then Return
        SyncLock RequestLock
            If ReferenceEquals(Pending, request) Then Pending = Nothing
        End SyncLock
    End Sub
End Class
