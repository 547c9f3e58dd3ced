Imports System.Globalization
Imports System.Text

''' <summary>
''' What went wrong in a build operation, for the failure dialog and the log.
''' </summary>
Friend NotInheritable Class BuildFailureReport

    ''' <summary>
    ''' CreatedAt is stamped with the local time at construction.
    ''' </summary>
    Friend Sub New(caption As String, operationName As String, stage As String, reason As String,
                   suggestedAction As String, failure As Exception)
        Me.Caption = caption
        Me.OperationName = operationName
        Me.Stage = stage
        Me.Reason = reason
        Me.SuggestedAction = suggestedAction
        Me.Failure = failure
        CreatedAt = DateTime.Now
    End Sub

    Friend ReadOnly Property Caption As String
    Friend ReadOnly Property OperationName As String
    Friend ReadOnly Property Stage As String
    Friend ReadOnly Property Reason As String
    Friend ReadOnly Property SuggestedAction As String
    Friend ReadOnly Property Failure As Exception
    Friend ReadOnly Property CreatedAt As DateTime

    Public Overrides Function ToString() As String
        Dim text As New StringBuilder()
        text.AppendLine(Caption)
        ' A fixed pattern with the invariant culture gives the same time text in every locale.
        text.AppendLine("Время: " & CreatedAt.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
        text.AppendLine("Этап: " & Stage)
        text.AppendLine("Причина: " & Reason)
        ' The advice line is optional and is left out when the advice is empty or blank.
        If Not String.IsNullOrWhiteSpace(SuggestedAction) Then text.AppendLine("Что сделать: " & SuggestedAction)
        text.AppendLine("Операция: " & OperationName)
        ' An empty line and then the exception's full ToString text (type, message, stack and
        ' inner exceptions) follow; without an exception the report ends with the operation line.
        If Failure IsNot Nothing Then
            text.AppendLine()
            text.AppendLine(Failure.ToString())
        End If
        Return text.ToString()
    End Function
End Class
