' Runs an external recognizer executable as a child process, one recognition at a time, and turns
' its output into Ready, Recognized and Failed events. Start checks the helper and model paths,
' launches the process with redirected streams, and arms a one-shot 25-second timer. Each stdout
' line is either READY or JSON carrying a text field, while stderr lines and unparsable lines are
' collected. On exit, CompleteProcess clears the shared state and raises Failed only when no
' result arrived and neither Stop nor Dispose was requested. The current _process reference,
' guarded by _syncRoot, is how callbacks from a stale process are recognized and ignored.
Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json.Linq

Friend NotInheritable Class BridgeVoiceRecognitionClient
    Implements IDisposable

    ''' <summary>
    ''' This must match the "25 seconds" text in CompleteProcess's timeout message, so changing one
    ''' means changing the other.
    ''' </summary>
    Private Const RecognitionTimeoutMilliseconds As Integer = 25000
    Private Const ModelDirectoryName As String = "vosk-model-small-ru-0.22"

    ''' <summary>
    ''' Guards every mutable field below, because output, exit and timer callbacks arrive on
    ''' thread-pool threads.
    ''' </summary>
    Private ReadOnly _syncRoot As New Object()
    ''' <summary>
    ''' Cleared on each Start. Its text becomes the failure message when the process exits with no
    ''' result and no timeout.
    ''' </summary>
    Private ReadOnly _errorOutput As New StringBuilder()
    Private ReadOnly _helperDirectory As String

    ''' <summary>
    ''' Non-Nothing while a recognition runs, and Start refuses a second run. Callbacks compare
    ''' against it to ignore stale processes.
    ''' </summary>
    Private _process As Process
    Private _timeout As Threading.Timer
    Private _disposed As Boolean
    Private _stopRequested As Boolean
    Private _timedOut As Boolean
    ''' <summary>
    ''' Set as soon as any stdout line parses as JSON. Once set, the exit is not reported as a
    ''' failure, whatever the exit code.
    ''' </summary>
    Private _resultReceived As Boolean

    Friend Event Ready As EventHandler
    Friend Event Recognized As EventHandler(Of BridgeVoiceRecognitionEventArgs)
    Friend Event Failed As EventHandler(Of BridgeVoiceRecognitionEventArgs)

    ''' <summary>
    ''' A blank argument selects a VoiceAssistant folder next to the assembly. Otherwise GetFullPath
    ''' resolves a relative path against the current directory at construction time.
    ''' </summary>
    Friend Sub New(Optional helperDirectory As String = Nothing)
        Dim applicationDirectory As String =
            IO.Path.GetDirectoryName(GetType(BridgeVoiceRecognitionClient).Assembly.Location)
        Me._helperDirectory =
            If(String.IsNullOrWhiteSpace(helperDirectory),
               IO.Path.Combine(applicationDirectory, "VoiceAssistant"),
               IO.Path.GetFullPath(helperDirectory))
    End Sub

    Friend Sub Start()
        Dim helperPath As String = IO.Path.Combine(Me._helperDirectory, "BridgeVoiceRecognizer.exe")
        Dim modelPath As String = IO.Path.Combine(Me._helperDirectory, "model", ModelDirectoryName)
        ' Missing files are reported through Failed instead of thrown, and before any state
        ' changes, so _process stays Nothing.
        If Not IO.File.Exists(helperPath) Then
            RaiseEvent Failed(Me, New BridgeVoiceRecognitionEventArgs("Компонент распознавания не найден: " & helperPath))
            Return
        End If
        If Not IO.Directory.Exists(modelPath) Then
            RaiseEvent Failed(Me, New BridgeVoiceRecognitionEventArgs("Русская голосовая модель не найдена: " & modelPath))
            Return
        End If
        Dim recognizerProcess As New Process() With {
            .StartInfo = New ProcessStartInfo() With {
                .FileName = helperPath,
                .WorkingDirectory = Me._helperDirectory,
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True,
                .StandardOutputEncoding = Encoding.UTF8,
                .StandardErrorEncoding = Encoding.UTF8
            },
            .EnableRaisingEvents = True
        }
        ' Handlers are attached before the process starts, so no early output or exit notification
        ' is missed.
        AddHandler recognizerProcess.OutputDataReceived, AddressOf Me.ProcessOutputReceived
        AddHandler recognizerProcess.ErrorDataReceived, AddressOf Me.ProcessErrorReceived
        AddHandler recognizerProcess.Exited, AddressOf Me.ProcessExited
        ' The process is built outside the lock and only claimed inside it. Disposal and a run
        ' already in progress throw, unlike startup failures, which go to Failed.
        SyncLock Me._syncRoot
            If Me._disposed Then
                recognizerProcess.Dispose()
                Throw New ObjectDisposedException(NameOf(BridgeVoiceRecognitionClient))
            End If
            If Not Me._process Is Nothing Then
                recognizerProcess.Dispose()
                Throw New InvalidOperationException("Распознавание уже выполняется.")
            End If

            Me._process = recognizerProcess
            Me._stopRequested = False
            Me._timedOut = False
            Me._resultReceived = False
            Me._errorOutput.Clear()
        End SyncLock
        Try
            If Not recognizerProcess.Start() Then
                Throw New InvalidOperationException("Процесс распознавания не запущен.")
            End If
            ' Asynchronous line reading can only begin after Start. From then on, the handlers run
            ' on other threads.
            recognizerProcess.BeginOutputReadLine()
            recognizerProcess.BeginErrorReadLine()
            SyncLock Me._syncRoot
                ' A fast exit may already have cleared _process in CompleteProcess. Creating the
                ' timer then would leave it with nothing to clean it up.
                If ReferenceEquals(Me._process, recognizerProcess) Then
                    Me._timeout = New Threading.Timer(
                        AddressOf Me.RecognitionTimedOut,
                        recognizerProcess,
                        RecognitionTimeoutMilliseconds,
                        Threading.Timeout.Infinite)
                End If
            End SyncLock
        Catch ex As Exception
            ' Releases the slot so Start can be retried. The process is killed in case it did
            ' start, handlers are detached, and the error becomes a Failed event.
            SyncLock Me._syncRoot
                If ReferenceEquals(Me._process, recognizerProcess) Then
                    Me._process = Nothing
                End If
            End SyncLock
            BridgeVoiceRecognitionClient.KillProcess(recognizerProcess)
            Me.RemoveProcessHandlers(recognizerProcess)
            recognizerProcess.Dispose()
            Me.RaiseFailure("Не удалось запустить распознавание: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The process is killed outside the lock, and _process stays set. The resulting exit runs
    ''' CompleteProcess, which sees _stopRequested and stays silent.
    ''' </summary>
    Friend Sub [Stop]()
        Dim processToStop As Process = Nothing
        SyncLock Me._syncRoot
            Me._stopRequested = True
            processToStop = Me._process
            Me.DisposeTimeoutLocked()
        End SyncLock
        BridgeVoiceRecognitionClient.KillProcess(processToStop)
    End Sub

    Private Sub ProcessOutputReceived(sender As Object, e As DataReceivedEventArgs)
        If String.IsNullOrWhiteSpace(e.Data) Then
            Return
        End If
        If String.Equals(e.Data.Trim(), "READY", StringComparison.Ordinal) Then
            Me.RaiseReady()
            Return
        End If
        Dim messageText As String = Nothing
        Try
            ' A JSON object without "text" yields Nothing, which is passed on as an empty string.
            ' It still counts as a result.
            messageText = JObject.Parse(e.Data).Value(Of String)("text")
            SyncLock Me._syncRoot
                Me._resultReceived = True
            End SyncLock
        Catch ex As Exception
            SyncLock Me._syncRoot
                ' A bad line does not fail the run at once. It surfaces only if the process exits
                ' without any result.
                Me._errorOutput.AppendLine("Некорректный ответ распознавателя: " & e.Data)
            End SyncLock
            Return
        End Try
        ' A handler that throws is reported through Failed, not taken for a bad reply.
        Try
            Me.RaiseRecognized(If(messageText, String.Empty))
        Catch ex As Exception
            Me.RaiseFailure(ex.Message)
        End Try
    End Sub

    Private Sub ProcessErrorReceived(sender As Object, e As DataReceivedEventArgs)
        If String.IsNullOrWhiteSpace(e.Data) Then
            Return
        End If
        SyncLock Me._syncRoot
            Me._errorOutput.AppendLine(e.Data.Trim())
        End SyncLock
    End Sub

    Private Sub ProcessExited(sender As Object, e As EventArgs)
        Dim exitedProcess As Process = DirectCast(sender, Process)
        ' The parameterless WaitForExit also waits for redirected output to be fully read, so
        ' CompleteProcess sees the final _resultReceived. Task.Run keeps this wait off the Exited
        ' callback thread.
        Task.Run(Sub()
                     Try
                         exitedProcess.WaitForExit()
                     Catch ex As InvalidOperationException
                     End Try
                     Me.CompleteProcess(exitedProcess)
                 End Sub)
    End Sub

    Private Sub CompleteProcess(exitedProcess As Process)
        Dim shouldRaiseFailure As Boolean
        Dim failureMessage As String = String.Empty
        ' Stays -1 when the exit code cannot be read.
        Dim exitCode As Integer = -1
        Try
            exitCode = exitedProcess.ExitCode
        Catch ex As InvalidOperationException
        End Try
        SyncLock Me._syncRoot
            ' Only the current process is completed, so a repeated or stale exit returns here
            ' without touching state.
            If Not ReferenceEquals(Me._process, exitedProcess) Then
                Return
            End If

            Me._process = Nothing
            Me.DisposeTimeoutLocked()
            ' If the timer fired at 25 s and killed a process with no result, the timeout message
            ' wins even when stderr text was collected.
            If Not Me._disposed AndAlso Not Me._stopRequested AndAlso Not Me._resultReceived Then
                shouldRaiseFailure = True
                If Me._timedOut Then
                    failureMessage = "Распознавание не завершилось за 25 секунд."
                ElseIf Me._errorOutput.Length > 0 Then
                    failureMessage = "Распознавание завершилось с ошибкой: " & Me._errorOutput.ToString().Trim()
                Else
                    failureMessage = "Распознавание завершилось без результата (код " & exitCode.ToString() & ")."
                End If
            End If
        End SyncLock
        ' Cleanup happens outside the lock, and Failed is raised last, after _process is cleared,
        ' so a handler may call Start again.
        Me.RemoveProcessHandlers(exitedProcess)
        exitedProcess.Dispose()
        If shouldRaiseFailure Then
            Me.RaiseFailure(failureMessage)
        End If
    End Sub

    ''' <summary>
    ''' The timer passes its process as state. The callback only flags the timeout and kills the
    ''' process, and the exit path does the reporting.
    ''' </summary>
    Private Sub RecognitionTimedOut(state As Object)
        Dim timedOutProcess As Process = DirectCast(state, Process)
        SyncLock Me._syncRoot
            If Not ReferenceEquals(Me._process, timedOutProcess) Then
                Return
            End If

            Me._timedOut = True
        End SyncLock
        BridgeVoiceRecognitionClient.KillProcess(timedOutProcess)
    End Sub

    ''' <summary>
    ''' Accepts Nothing and swallows the exceptions thrown for a process that is gone or cannot be
    ''' killed.
    ''' </summary>
    Private Shared Sub KillProcess(activeProcess As Process)
        If activeProcess Is Nothing Then
            Return
        End If
        Try
            If Not activeProcess.HasExited Then
                activeProcess.Kill()
            End If
        Catch ex As InvalidOperationException
        Catch ex As Win32Exception
        End Try
    End Sub

    Private Sub RemoveProcessHandlers(activeProcess As Process)
        RemoveHandler activeProcess.OutputDataReceived, AddressOf Me.ProcessOutputReceived
        RemoveHandler activeProcess.ErrorDataReceived, AddressOf Me.ProcessErrorReceived
        RemoveHandler activeProcess.Exited, AddressOf Me.ProcessExited
    End Sub

    ''' <summary>
    ''' The disposed check runs under the lock, but the event is raised outside it, so handlers
    ''' never run while holding _syncRoot.
    ''' </summary>
    Private Sub RaiseReady()
        SyncLock Me._syncRoot
            If Me._disposed Then
                Return
            End If
        End SyncLock
        RaiseEvent Ready(Me, EventArgs.Empty)
    End Sub

    Private Sub RaiseRecognized(text As String)
        SyncLock Me._syncRoot
            If Me._disposed Then
                Return
            End If
        End SyncLock
        RaiseEvent Recognized(Me, New BridgeVoiceRecognitionEventArgs(text))
    End Sub

    Private Sub RaiseFailure(message As String)
        SyncLock Me._syncRoot
            If Me._disposed Then
                Return
            End If
        End SyncLock
        RaiseEvent Failed(Me, New BridgeVoiceRecognitionEventArgs(message))
    End Sub

    ''' <summary>
    ''' The "Locked" suffix means the caller must already hold _syncRoot.
    ''' </summary>
    Private Sub DisposeTimeoutLocked()
        If Not Me._timeout Is Nothing Then
            Me._timeout.Dispose()
            Me._timeout = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Dispose can be called repeatedly. It suppresses later events through the Raise methods and
    ''' kills any running process, whose exit path then detaches handlers and disposes it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim processToStop As Process = Nothing
        SyncLock Me._syncRoot
            If Me._disposed Then
                Return
            End If

            Me._disposed = True
            Me._stopRequested = True
            processToStop = Me._process
            Me.DisposeTimeoutLocked()
        End SyncLock
        BridgeVoiceRecognitionClient.KillProcess(processToStop)
    End Sub

End Class
