''' <summary>
''' One step of a voice request: run the command CommandId, or, when IsClose, close the window
''' that CommandId names.
''' </summary>
Friend NotInheritable Class BridgeVoiceAction
    Friend Sub New(isClose As Boolean, commandId As String)
        Me.IsClose = isClose
        Me.CommandId = commandId
    End Sub

    Friend ReadOnly Property IsClose As Boolean
    Friend ReadOnly Property CommandId As String
End Class
