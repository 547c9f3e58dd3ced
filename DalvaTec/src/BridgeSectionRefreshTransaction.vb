''' <summary>
''' Runs a bridge section refresh transaction and restores the section when applying changes fails.
''' </summary>
Friend NotInheritable Class BridgeSectionRefreshTransaction
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Applies changes inside a caller-owned transaction and publishes them only after success.
    ''' </summary>
    Friend Shared Sub Execute(beginUpdate As Action, applyChanges As Action, endUpdate As Action,
                              rollback As Action, publish As Action)
        ' All five callbacks are required; a null one throws ArgumentNullException before
        ' beginUpdate runs.
        If beginUpdate Is Nothing OrElse applyChanges Is Nothing OrElse endUpdate Is Nothing OrElse
           rollback Is Nothing OrElse publish Is Nothing Then
            Throw New ArgumentNullException()
        End If

        ' beginUpdate runs outside the Try, so if it throws, nothing is rolled back or ended.
        beginUpdate()
        Dim originalError As Exception = Nothing

        Try
            applyChanges()
        Catch ex As Exception
            originalError = ex
        End Try

        ' On failure, rollback happens before endUpdate, and publish is never reached.
        If originalError IsNot Nothing Then
            Dim errors As New List(Of Exception) From {originalError}

            Try
                rollback()
            Catch ex As Exception
                errors.Add(ex)
            End Try

            Try
                endUpdate()
            Catch ex As Exception
                errors.Add(ex)
            End Try

            ' This call always throws, so the success path below runs only when applyChanges
            ' succeeded.
            ThrowRefreshErrors(errors)
        End If

        ' If endUpdate fails after successful changes, rollback still runs, but endUpdate is not
        ' retried.
        Try
            endUpdate()
        Catch ex As Exception
            Dim errors As New List(Of Exception) From {ex}

            Try
                rollback()
            Catch rollbackError As Exception
                errors.Add(rollbackError)
            End Try

            ThrowRefreshErrors(errors)
        End Try

        ' Reached only when both applyChanges and endUpdate succeeded.
        publish()
    End Sub

    Private Shared Sub ThrowRefreshErrors(errors As IList(Of Exception))
        ' A single error is rethrown unwrapped; several become one AggregateException whose inner
        ' exceptions keep their order.
        If errors.Count = 1 Then
            Throw errors(0)
        End If

        Throw New AggregateException(
            "Не удалось полностью восстановить прежнее сечение после ошибки обновления.",
            errors)
    End Sub

End Class
