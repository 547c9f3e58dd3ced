' Keeps a drawing study in step with a support drawing source that it takes ownership of. The
' constructor subscribes to the source's three events and takes the first snapshot, which becomes
' the study session. Refresh takes a new snapshot and hands it to the study. Each source event
' bumps a generation counter, adjusts the update nesting depth, marks the study stale and raises
' StateChanged. Comparing the counter before and after a capture rejects snapshots taken while the
' source was changing; Dispose detaches the handlers and disposes the source.
Namespace DrawingCore

    Public NotInheritable Class SupportDrawingController
        Implements IDisposable

        ''' <summary>
        ''' Owned by the controller: it is disposed in Dispose and also when the constructor fails.
        ''' </summary>
        Private ReadOnly source As ISupportDrawingSource
        Private disposedValue As Boolean
        ''' <summary>
        ''' Counts UpdateStarted events not yet matched by UpdateFinished; it never goes below zero.
        ''' </summary>
        Private updateDepth As Integer
        ''' <summary>
        ''' Incremented by every source event so that a capture can be checked against it: if it was
        ''' 5 before Capture and a Changed event made it 6, the snapshot is discarded.
        ''' </summary>
        Private sourceEventGeneration As Long

        Public Event StateChanged As EventHandler

        Public Sub New(source As ISupportDrawingSource, selection As SupportDrawingSelection, style As CubeDrawingStyle)
            If source Is Nothing Then
                Throw New ArgumentNullException(NameOf(source))
            End If
            If selection Is Nothing Then
                Throw New ArgumentNullException(NameOf(selection))
            End If
            If style Is Nothing Then
                Throw New ArgumentNullException(NameOf(style))
            End If

            Me.source = source
            Me.Selection = selection

            ' Handlers are attached before the first capture so events raised during Capture are
            ' counted; on any failure they are removed and the source is disposed before
            ' rethrowing, so the caller must not reuse the source.
            Try
                AddHandler source.Changed, AddressOf SourceChanged
                AddHandler source.UpdateStarted, AddressOf SourceUpdateStarted
                AddHandler source.UpdateFinished, AddressOf SourceUpdateFinished
                Dim initialEventGeneration = sourceEventGeneration
                ' No previous frame exists for the first snapshot, hence Nothing.
                Dim initialCapture = source.Capture(selection.Scope, Nothing)
                If initialEventGeneration <> sourceEventGeneration OrElse updateDepth <> 0 Then
                    Throw New InvalidOperationException("Источник изменился во время получения исходного снимка.")
                End If
                ' Study stays Nothing until this line, which is why the event handlers test it
                ' before use.
                Me.Study = New SupportDrawingStudySession(initialCapture, style)
            Catch
                RemoveHandler source.Changed, AddressOf SourceChanged
                RemoveHandler source.UpdateStarted, AddressOf SourceUpdateStarted
                RemoveHandler source.UpdateFinished, AddressOf SourceUpdateFinished
                source.Dispose()
                Throw
            End Try
        End Sub

        Public ReadOnly Property Selection As SupportDrawingSelection
        Public ReadOnly Property Study As SupportDrawingStudySession

        Public ReadOnly Property IsUpdating As Boolean
            Get
                Return updateDepth > 0
            End Get
        End Property

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return disposedValue
            End Get
        End Property

        ''' <summary>
        ''' Capture and study errors come back as an unsuccessful plan rather than an exception;
        ''' only use after disposal throws.
        ''' </summary>
        Public Function Refresh() As RefreshPlan
            ThrowIfDisposed()

            ' While the source is mid-update, no capture is attempted and StateChanged is not
            ' raised; the study is only marked stale.
            If updateDepth > 0 Then
                Study.MarkSourceChanged()
                Return Failure("Модель опоры обновляется. Повторите обновление после завершения операции.")
            End If

            Study.MarkSourceChanged()
            Dim plan As RefreshPlan
            Try
                ' The last known frame lets the source relate the new capture to the previous one.
                Dim previous = Study.Document.LastKnownCapture.Frame
                ' This local shadows the field; the field is read again through Me after Capture
                ' to detect events raised meanwhile.
                Dim sourceEventGeneration = Me.sourceEventGeneration
                Dim capture = source.Capture(Selection.Scope, previous)
                If sourceEventGeneration <> Me.sourceEventGeneration OrElse updateDepth > 0 Then
                    plan = Failure("Источник изменился во время получения снимка. Повторите обновление.")
                Else
                    plan = Study.Refresh(capture)
                End If
            Catch ex As Exception
                plan = Failure("Не удалось получить снимок опоры: " & ex.Message)
            End Try
            ' Raised after every attempt that got past the update check, whether the plan
            ' succeeded or not.
            RaiseEvent StateChanged(Me, EventArgs.Empty)
            Return plan
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Repeated calls do nothing; the flag is set first so handlers fired during
            ' source.Dispose return early.
            If Not disposedValue Then
                disposedValue = True
                RemoveHandler source.Changed, AddressOf SourceChanged
                RemoveHandler source.UpdateStarted, AddressOf SourceUpdateStarted
                RemoveHandler source.UpdateFinished, AddressOf SourceUpdateFinished
                source.Dispose()
            End If
        End Sub

        Private Sub SourceChanged(sender As Object, e As EventArgs)
            If disposedValue Then
                Return
            End If
            sourceEventGeneration += 1L
            If Study IsNot Nothing Then
                Study.MarkSourceChanged()
            End If
            RaiseEvent StateChanged(Me, EventArgs.Empty)
        End Sub

        Private Sub SourceUpdateStarted(sender As Object, e As EventArgs)
            If disposedValue Then
                Return
            End If
            ' Start, change and finish all bump the generation, so a capture that overlaps any of
            ' them is rejected.
            sourceEventGeneration += 1L
            updateDepth += 1
            If Study IsNot Nothing Then
                Study.MarkSourceChanged()
            End If
            RaiseEvent StateChanged(Me, EventArgs.Empty)
        End Sub

        Private Sub SourceUpdateFinished(sender As Object, e As EventArgs)
            If disposedValue Then
                Return
            End If
            sourceEventGeneration += 1L
            ' An unmatched UpdateFinished leaves the depth at zero instead of going negative.
            If updateDepth > 0 Then
                updateDepth -= 1
            End If
            If Study IsNot Nothing Then
                Study.MarkSourceChanged()
            End If
            RaiseEvent StateChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Reports the study's current document unchanged with a single error issue and an empty
        ''' key; it needs Study to be set, which holds once construction has succeeded.
        ''' </summary>
        Private Function Failure(message As String) As RefreshPlan
            Return New RefreshPlan(
                False,
                Study.Document,
                New RefreshIssue() {New RefreshIssue(String.Empty, ReferenceResolutionKind.Error, message)})
        End Function

        Private Sub ThrowIfDisposed()
            If disposedValue Then
                Throw New ObjectDisposedException(NameOf(SupportDrawingController))
            End If
        End Sub

    End Class

End Namespace
