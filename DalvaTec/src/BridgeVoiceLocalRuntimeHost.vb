''' <summary>
''' Starts two local HTTP servers as child processes inside a runtime folder and hands out
''' HttpClients pointed at them. StartAsync picks two loopback ports and writes a random API key to
''' a temp file. It then launches the llama server with that key file and polls its health endpoint.
''' Next it launches the whisper server and polls it, switching to a CPU build if a non-CPU build
''' never becomes healthy. Every started process is kept in a shared list, so health polling can
''' spot early exits and Dispose can kill them and delete the key file.
''' </summary>
Friend NotInheritable Class BridgeVoiceLocalRuntimeHost
    Implements IDisposable

    ''' <summary>
    ''' Full path of the runtime folder; it is the working directory of each child process and the
    ''' base that RelativeArgument requires service files to lie under.
    ''' </summary>
    Private ReadOnly _root As String
    ''' <summary>
    ''' Processes started by StartOwned and not yet stopped; WaitForServerAsync checks them for
    ''' exits and Dispose kills them.
    ''' </summary>
    Private ReadOnly _processes As New List(Of Process)
    ''' <summary>
    ''' Bearer token written to the key file for the llama server and sent by CreateLlamaClient; it
    ''' stays Nothing until StartAsync runs.
    ''' </summary>
    Private _apiKey As String
    Private _keyPath As String

    Friend Property LlamaEndpoint As Uri
    Friend Property WhisperEndpoint As Uri

    Friend Sub New(ByVal root As String)
        _root = IO.Path.GetFullPath(root)
    End Sub

    Friend Function CreateLlamaClient() As Net.Http.HttpClient
        Dim client As New Net.Http.HttpClient() With {
            .BaseAddress = LlamaEndpoint,
            .Timeout = TimeSpan.FromSeconds(90)
        }
        client.DefaultRequestHeaders.Authorization = New Net.Http.Headers.AuthenticationHeaderValue("Bearer", _apiKey)
        Return client
    End Function

    ''' <summary>
    ''' No Authorization header is added, because the whisper server is launched without a key
    ''' argument.
    ''' </summary>
    Friend Function CreateWhisperClient() As Net.Http.HttpClient
        Return New Net.Http.HttpClient() With {
            .BaseAddress = WhisperEndpoint,
            .Timeout = TimeSpan.FromMinutes(3)
        }
    End Function

    Private Function StartOwned(ByVal fileName As String, ByVal arguments As String) As Process
        ' A missing executable is reported here as FileNotFoundException naming the path, before
        ' any start attempt.
        If Not IO.File.Exists(fileName) Then Throw New IO.FileNotFoundException("Не найден локальный runtime.", fileName)
        Dim started As New Process() With {
            .StartInfo = New ProcessStartInfo() With {
                .FileName = fileName,
                .Arguments = arguments,
                .WorkingDirectory = _root,
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True
            }
        }
        Try
            If Not started.Start() Then Throw New InvalidOperationException("Не удалось запустить " & IO.Path.GetFileName(fileName) & ".")
            ' The process is listed only after a successful start; any failure in this Try
            ' disposes it and rethrows, so an unstarted process never enters the list.
            _processes.Add(started)
            ' With output and error redirected, both streams are read asynchronously so the
            ' child's pipes are drained.
            started.BeginOutputReadLine()
            started.BeginErrorReadLine()
            Return started
        Catch
            started.Dispose()
            Throw
        End Try
    End Function

    Private Function RelativeArgument(ByVal filePath As String) As String
        ' Trimming and then appending one separator gives the same prefix whether or not root ends
        ' in a separator; for example, root C:\rt and key C:\rt\temp\k.txt give temp\k.txt, which
        ' resolves against the working directory.
        Dim prefix As String = _root.TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        If Not filePath.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("Служебный файл находится вне runtime.")
        End If
        Return filePath.Substring(prefix.Length)
    End Function

    Private Shared Function WhisperArguments(ByVal port As Integer) As String
        Return "--host 127.0.0.1 --port " & port & " -m models\ggml-large-v3-turbo-q5_0.bin -l ru"
    End Function

    Private Shared Function IsCudaWhisper(ByVal serverPath As String) As Boolean
        ' Returns True unless the path contains "whisper-cpu" (case ignored), so a CPU build gets
        ' no fallback in StartAsync.
        Return serverPath.IndexOf("whisper-cpu", StringComparison.OrdinalIgnoreCase) < 0
    End Function

    Private Sub StopOwned(ByVal owned As Process)
        If owned Is Nothing Then Return
        ' Removing the process first keeps the exit check in a later WaitForServerAsync from
        ' tripping on the process killed here.
        _processes.Remove(owned)
        Try
            If Not owned.HasExited Then owned.Kill()
        Catch ex As Exception
            ' The Finally block still disposes the process on this early return.
            Return
        Finally
            owned.Dispose()
        End Try
    End Sub

    Private Shared Function FreePort() As Integer
        ' Port 0 makes the OS choose a free loopback port; the number is read and the listener
        ' released so a server can bind it.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Try
            Return CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        Finally
            listener.Stop()
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each item As Process In _processes
            Try
                ' A failed Kill moves on to the next process, and Finally disposes each one either
                ' way.
                If Not item.HasExited Then item.Kill()
            Catch ex As Exception
                Continue For
            Finally
                item.Dispose()
            End Try
        Next

        _processes.Clear()

        ' Deleting the key file removes the token from disk; errors are ignored, and the path is
        ' cleared so a repeated Dispose skips this.
        If Not String.IsNullOrWhiteSpace(_keyPath) Then
            Try
                If IO.File.Exists(_keyPath) Then IO.File.Delete(_keyPath)
            Catch ex As Exception
            End Try
            _keyPath = Nothing
        End If
    End Sub

    Friend Async Function StartAsync(Optional ByVal cancellationToken As Threading.CancellationToken = Nothing) As Task
        cancellationToken.ThrowIfCancellationRequested()
        Try
            Dim temp As String = IO.Path.Combine(_root, "temp")
            IO.Directory.CreateDirectory(temp)
            Dim llamaPort As Integer = FreePort()
            Dim whisperPort As Integer = FreePort()
            ' The 16 GUID bytes encode to 24 Base64 characters ending in "==", which are trimmed
            ' to 22.
            _apiKey = Convert.ToBase64String(Guid.NewGuid().ToByteArray()).TrimEnd("="c)
            _keyPath = IO.Path.Combine(temp, "llama-api-key-" & Guid.NewGuid().ToString("N") & ".txt")
            ' UTF8Encoding(False) writes no BOM, so the file holds exactly the key characters.
            IO.File.WriteAllText(_keyPath, _apiKey, New Text.UTF8Encoding(False))

            cancellationToken.ThrowIfCancellationRequested()
            StartOwned(IO.Path.Combine(_root, "llama", "llama-server.exe"), "--host 127.0.0.1 --port " & llamaPort & " -m models\Qwen3-4B-Q4_K_M.gguf --reasoning off --jinja -ngl 99 -c 8192 --api-key-file """ & RelativeArgument(_keyPath) & """")
            ' Both endpoints are set before any wait, since the waits build health URIs from them
            ' and CreateLlamaClient reads LlamaEndpoint.
            LlamaEndpoint = New Uri("http://127.0.0.1:" & llamaPort & "/")
            WhisperEndpoint = New Uri("http://127.0.0.1:" & whisperPort & "/")
            Await WaitForServerAsync(New Uri(LlamaEndpoint, "health"), True, TimeSpan.FromSeconds(90), cancellationToken)

            cancellationToken.ThrowIfCancellationRequested()
            Dim whisper As String = BridgeVoiceRuntimeManager.ResolveWhisperServer(_root)
            If whisper Is Nothing Then Throw New IO.FileNotFoundException("Не найден whisper-server.exe.")
            Dim whisperProcess As Process = StartOwned(whisper, WhisperArguments(whisperPort))
            Dim whisperFailure As Exception = Nothing
            Try
                Await WaitForServerAsync(New Uri(WhisperEndpoint, "health"), False, TimeSpan.FromSeconds(45), cancellationToken)
            Catch ex As Exception When Not cancellationToken.IsCancellationRequested AndAlso IsCudaWhisper(whisper)
                whisperFailure = ex
            End Try
            If whisperFailure IsNot Nothing Then
                ' The fallback reuses the same port once the failed process is stopped and removed
                ' from the list.
                StopOwned(whisperProcess)
                Dim cpu As String = BridgeVoiceRuntimeManager.ResolveCpuWhisperServer(_root)
                If cpu Is Nothing Then Throw whisperFailure
                StartOwned(cpu, WhisperArguments(whisperPort))
                Await WaitForServerAsync(New Uri(WhisperEndpoint, "health"), False, TimeSpan.FromSeconds(90), cancellationToken)
            End If
        Catch
            ' Kills whatever was started so far and deletes the key file, then the original
            ' exception is rethrown.
            Dispose()
            Throw
        End Try
    End Function

    Private Async Function WaitForServerAsync(ByVal endpoint As Uri, ByVal authorized As Boolean, ByVal timeout As TimeSpan, ByVal cancellationToken As Threading.CancellationToken) As Task
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Do While clock.Elapsed < timeout
            cancellationToken.ThrowIfCancellationRequested()
            ' An exit by any owned process, including the llama server during the whisper wait,
            ' ends the wait at once.
            If _processes.Any(Function(item As Process) item.HasExited) Then Throw New InvalidOperationException("Локальный голосовой runtime завершился при запуске.")
            Try
                ' Unauthorized polls use a client with a two-second timeout and no base address,
                ' so the endpoint must be absolute.
                Using client As Net.Http.HttpClient = If(authorized, CreateLlamaClient(), New Net.Http.HttpClient() With {.Timeout = TimeSpan.FromSeconds(2)})
                    Using response As Net.Http.HttpResponseMessage = Await client.GetAsync(endpoint, cancellationToken)
                        If response.IsSuccessStatusCode Then
                            Dim body As String = Await response.Content.ReadAsStringAsync()
                            cancellationToken.ThrowIfCancellationRequested()
                            Dim info As Newtonsoft.Json.Linq.JObject = Nothing
                            Try
                                info = Newtonsoft.Json.Linq.JObject.Parse(body)
                            Catch ex As Newtonsoft.Json.JsonException
                            End Try
                            ' The server counts as ready only on a success status with a JSON
                            ' object whose "status" is "ok" in any case; non-JSON bodies count as
                            ' not ready.
                            If info IsNot Nothing AndAlso String.Equals(info.Value(Of String)("status"), "ok", StringComparison.OrdinalIgnoreCase) Then Return
                        End If
                    End Using
                End Using
            Catch ex As Net.Http.HttpRequestException
            Catch ex As Threading.Tasks.TaskCanceledException When Not cancellationToken.IsCancellationRequested
            End Try
            Await Task.Delay(250, cancellationToken)
        Loop
        ' Reached when no poll succeeded within the given timeout, with polls spaced 250 ms apart.
        Throw New TimeoutException("Локальный голосовой runtime не запустился вовремя.")
    End Function
End Class
