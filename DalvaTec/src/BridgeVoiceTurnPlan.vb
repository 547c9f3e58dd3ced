' Immutable carriers for a voice turn plan, plus two static policies over them. A
' BridgeVoiceTurnPlan holds ordered steps and a reply that may be Nothing. The constructors copy
' incoming sequences into arrays and turn Nothing strings into empty ones, so Kind, Target,
' Argument, Text and SourceKeys are never Nothing. BridgeVoiceSessionPolicy decides whether a
' callback is still current and whether an open must wait. BridgeVoiceReplyPolicy checks which
' sources a plan's reply draws on.
Option Strict On
Option Explicit On

Friend NotInheritable Class BridgeVoiceTurnStep
    Friend Sub New(kind As String, target As String, argument As String)
        Me.Kind = If(kind, String.Empty)
        Me.Target = If(target, String.Empty)
        Me.Argument = If(argument, String.Empty)
    End Sub

    Friend ReadOnly Property Kind As String
    Friend ReadOnly Property Target As String
    Friend ReadOnly Property Argument As String
End Class

Friend NotInheritable Class BridgeVoiceGroundedReply
    Friend Sub New(text As String, sourceKeys As IEnumerable(Of String), missingData As Boolean)
        Me.Text = If(text, String.Empty)
        Me.SourceKeys = If(sourceKeys, Enumerable.Empty(Of String)()).ToArray()
        Me.MissingData = missingData
    End Sub

    Friend ReadOnly Property Text As String
    Friend ReadOnly Property SourceKeys As String()
    Friend ReadOnly Property MissingData As Boolean
End Class

Friend NotInheritable Class BridgeVoiceTurnPlan
    Friend Sub New(steps As IEnumerable(Of BridgeVoiceTurnStep), reply As BridgeVoiceGroundedReply)
        Me.Steps = If(steps, Enumerable.Empty(Of BridgeVoiceTurnStep)()).ToArray()
        Me.Reply = reply
    End Sub

    Friend ReadOnly Property Steps As BridgeVoiceTurnStep()
    Friend ReadOnly Property Reply As BridgeVoiceGroundedReply
End Class

Friend NotInheritable Class BridgeVoiceSessionPolicy
    Private Sub New()
    End Sub

    ''' <summary>
    ''' A callback counts only while voice is enabled, no cancellation is pending and its generation
    ''' equals the current one. Any change to the generation makes older callbacks stale.
    ''' </summary>
    Friend Shared Function IsCurrent(enabled As Boolean, currentGeneration As Integer, callbackGeneration As Integer, cancellationRequested As Boolean) As Boolean
        Return enabled AndAlso currentGeneration = callbackGeneration AndAlso Not cancellationRequested
    End Function

    Friend Shared Function ShouldQueueOpen(commandRunning As Boolean, actionKind As String) As Boolean
        ' Uses an ordinal, case-sensitive compare: only exactly "open" is queued, and only while a
        ' command runs.
        Return commandRunning AndAlso String.Equals(actionKind, "open", StringComparison.Ordinal)
    End Function
End Class

Friend NotInheritable Class BridgeVoiceReplyPolicy
    Private Sub New()
    End Sub

    Friend Shared Function RequiresFreshBridgeFacts(plan As BridgeVoiceTurnPlan) As Boolean
        ' True when the reply draws on "bridge.summary" or "bridge.beams"; a missing plan or reply
        ' gives False.
        Return plan IsNot Nothing AndAlso plan.Reply IsNot Nothing AndAlso
               plan.Reply.SourceKeys.Any(Function(value) value = "bridge.summary" OrElse value = "bridge.beams")
    End Function
End Class
