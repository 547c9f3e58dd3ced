''' <summary>
''' Builds the exception to report after a failed refresh: it runs cleanup, then always runs
''' completeFailure through Finally, collecting any exception either one throws instead of letting
''' it escape. When both succeed, the original exception object comes back unchanged; otherwise it
''' returns an AggregateException that holds the original plus the new errors, with a message
''' joining every collected message with spaces.
''' </summary>
Friend NotInheritable Class BridgeSectionRefreshFailureCoordinator
    Private Sub New()
    End Sub

    Friend Shared Function FinalizeFailure(originalError As Exception,
                                           cleanup As Action,
                                           completeFailure As Action) As Exception

        If originalError Is Nothing Then Throw New ArgumentNullException(NameOf(originalError))
        If cleanup Is Nothing Then Throw New ArgumentNullException(NameOf(cleanup))
        If completeFailure Is Nothing Then Throw New ArgumentNullException(NameOf(completeFailure))

        Dim errors As New List(Of Exception) From {originalError}
        Try
            cleanup()

        Catch ex As Exception
            errors.Add(ex)

        Finally
            Try
                completeFailure()

            Catch ex As Exception
                errors.Add(ex)
            End Try
        End Try

        If errors.Count = 1 Then Return originalError

        Dim details As String = String.Join(" ", errors.Select(Function(item) item.Message))
        Return New AggregateException(
            $"Не удалось полностью завершить обновление сечения. {details}",
            errors)

    End Function

End Class
