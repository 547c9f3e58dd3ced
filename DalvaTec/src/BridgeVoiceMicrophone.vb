' Runs a helper executable from the VoiceAssistant folder beside the assembly to record speech
' into a uniquely named WAV file under the runtime root's temp folder, and returns the string the
' helper prints. RecordAsync starts the process and publishes it in a lock-guarded field, so
' Dispose can kill it from another thread. It then waits for exit while draining both output
' streams and parses the last stdout line as JSON. Cancellation and Dispose both end a recording
' by killing the process.
Imports System.IO
Imports System.Text
Imports System.Threading

Friend NotInheritable Class BridgeVoiceMicrophone
    Implements IDisposable

    Private ReadOnly _helperPath As String
    Private ReadOnly _sync As Object = New Object
    Private _process As Process

    Friend Sub New()
        _helperPath = Path.Combine(
            Path.GetDirectoryName(GetType(BridgeVoiceMicrophone).Assembly.Location),
            "VoiceAssistant",
            "BridgeVoiceRecognizer.exe"
        )
    End Sub

    ''' <summary>
    ''' The process can exit between the check and Kill, so errors are swallowed; cancellation and
    ''' Dispose never throw from here.
    ''' </summary>
    Private Shared Sub TryKill(process As Process)
        Try
            If Not process.HasExited Then process.Kill()
        Catch ex As Exception
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dim process As Process
        ' The field is swapped out under the lock and the kill happens outside it, so
        ' RecordAsync's Finally then finds Nothing and leaves the field alone.
        SyncLock _sync
            process = _process
            _process = Nothing
        End SyncLock
        If process IsNot Nothing Then TryKill(process)
    End Sub

    Friend Async Function RecordAsync(runtimeRoot As String, cancellationToken As CancellationToken) As Task(Of String)
        cancellationToken.ThrowIfCancellationRequested()
        If Not File.Exists(_helperPath) Then
            Throw New FileNotFoundException("Не найден компонент записи с микрофона.", _helperPath)
        End If

        Dim tempDir = Path.Combine(runtimeRoot, "temp")
        Directory.CreateDirectory(tempDir)
        ' A GUID in "N" format is 32 hex digits with no dashes, so concurrent recordings get
        ' distinct file names.
        Dim audioPath = Path.Combine(tempDir, "speech-" & Guid.NewGuid().ToString("N") & ".wav")

        Dim process As New Process() With {
            .StartInfo = New ProcessStartInfo() With {
                .FileName = _helperPath,
                .Arguments = "--record """ & audioPath & """",
                .WorkingDirectory = Path.GetDirectoryName(_helperPath),
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True,
                .StandardOutputEncoding = Encoding.UTF8,
                .StandardErrorEncoding = Encoding.UTF8
            }
        }

        Try
            If Not process.Start() Then
                Throw New InvalidOperationException("Не удалось запустить компонент записи с микрофона.")
            End If
            ' Publishing before the wait lets Dispose stop a recording in progress.
            SyncLock _sync
                _process = process
            End SyncLock

            Using cancellationToken.Register(Sub() TryKill(process))
                ' Both pipes are drained before waiting, because a helper blocked on a full unread
                ' pipe would keep WaitForExit from returning.
                Dim stdoutTask = process.StandardOutput.ReadToEndAsync()
                Dim stderrTask = process.StandardError.ReadToEndAsync()
                Await Task.Run(Sub() process.WaitForExit())
                Dim stdout = Await stdoutTask
                Dim stderr = Await stderrTask

                ' A killed process still exits with some code, so cancellation is checked first
                ' and reported as cancellation.
                cancellationToken.ThrowIfCancellationRequested()
                If process.ExitCode <> 0 Then
                    Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(stderr), "Ошибка записи с микрофона.", stderr.Trim()))
                End If

                ' Only the last non-empty line counts: stdout "log\r\n{...}\r\n" yields "{...}".
                ' Empty stdout yields an empty string.
                Dim payloadLine = stdout.Split({ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries).LastOrDefault()
                If payloadLine Is Nothing Then Return String.Empty

                Dim payload = Newtonsoft.Json.Linq.JObject.Parse(payloadLine)
                ' A missing or null noSpeech is treated as False.
                If payload.Value(Of Boolean?)("noSpeech").GetValueOrDefault() Then Return String.Empty
                Return payload.Value(Of String)("audio")
            End Using
        Catch
            Try
                If File.Exists(audioPath) Then File.Delete(audioPath)
            Catch ex As Exception
            End Try
            Throw
        Finally
            SyncLock _sync
                ' Clears the field only if it still holds this call's process, so a process from a
                ' later call stays reachable by Dispose.
                If ReferenceEquals(_process, process) Then
                    _process = Nothing
                End If
            End SyncLock
            process.Dispose()
        End Try
    End Function
End Class
