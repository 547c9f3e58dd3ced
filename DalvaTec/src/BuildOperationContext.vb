''' <summary>
''' Follows one build operation: the stage it has reached and what to advise when it fails.
''' Stage starts as the operation caption and is set before each step.
''' </summary>
Friend NotInheritable Class BuildOperationContext

    Friend Sub New(caption As String, suggestedAction As String, operationName As String)
        Me.Caption = caption
        Me.SuggestedAction = suggestedAction
        Me.OperationName = operationName
        Stage = caption
    End Sub

    Friend ReadOnly Property Caption As String
    Friend ReadOnly Property SuggestedAction As String
    Friend ReadOnly Property OperationName As String
    Friend Property Stage As String

    ''' <summary>
    ''' A staged failure (BuildStageException, also found as an inner exception) reports its own
    ''' stage, reason, advice and method; any other failure the current stage and the advice of
    ''' this operation.
    ''' </summary>
    Friend Function CreateReport(failure As Exception) As BuildFailureReport
        If failure Is Nothing Then Throw New ArgumentNullException(NameOf(failure))
        Dim staged As BuildStageException = Nothing
        Dim current = failure
        While current IsNot Nothing AndAlso staged Is Nothing
            staged = TryCast(current, BuildStageException)
            current = current.InnerException
        End While
        If staged Is Nothing Then
            Return New BuildFailureReport(Caption, OperationName, Stage, failure.Message, SuggestedAction, failure)
        End If
        Return New BuildFailureReport(Caption,
                                      If(String.IsNullOrWhiteSpace(staged.SourceMethod), OperationName, OperationName & " / " & staged.SourceMethod),
                                      If(String.IsNullOrWhiteSpace(staged.Stage), Stage, staged.Stage),
                                      staged.Reason,
                                      If(String.IsNullOrWhiteSpace(staged.SuggestedAction), SuggestedAction, staged.SuggestedAction),
                                      failure)
    End Function
End Class
