''' <summary>
''' Keeps a bounded, in-order list of trimmed user and assistant turns and ignores blank text. After
''' each add, the oldest turns are dropped until the turn count and then the total text length fit
''' the limits. The constructor raises both limits to at least 1. Snapshot returns a copy of the
''' list.
''' </summary>
Friend NotInheritable Class BridgeVoiceConversationTurn
    Friend Sub New(role As String, text As String)
        Me.Role = role
        Me.Text = text
    End Sub

    Friend ReadOnly Property Role As String
    Friend ReadOnly Property Text As String
End Class

Friend NotInheritable Class BridgeVoiceConversationHistory
    Private ReadOnly _maxTurns As Integer
    Private ReadOnly _maxCharacters As Integer
    Private ReadOnly _turns As New List(Of BridgeVoiceConversationTurn)()

    Friend Sub New(maxTurns As Integer, maxCharacters As Integer)
        _maxTurns = Math.Max(1, maxTurns)
        _maxCharacters = Math.Max(1, maxCharacters)
    End Sub

    Friend Sub AddUser(text As String)
        Add("user", text)
    End Sub

    Friend Sub AddAssistant(text As String)
        Add("assistant", text)
    End Sub

    Friend Function Snapshot() As BridgeVoiceConversationTurn()
        Return _turns.ToArray()
    End Function

    Friend Sub Clear()
        _turns.Clear()
    End Sub

    Private Sub Add(role As String, text As String)
        If String.IsNullOrWhiteSpace(text) Then Return
        _turns.Add(New BridgeVoiceConversationTurn(role, text.Trim()))
        While _turns.Count > _maxTurns
            _turns.RemoveAt(0)
        End While
        ' With a 10-character limit and turns of 6 and 7 characters, the 6-character turn is
        ' dropped. A single turn longer than the limit is removed as well, which leaves the
        ' history empty.
        While _turns.Sum(Function(item) item.Text.Length) > _maxCharacters
            _turns.RemoveAt(0)
        End While
    End Sub
End Class
