' Checks a fixed JSON manifest for an available release, downloads the installer it names into a
' `.part` file, checks it, and then starts it. `CheckAsync` parses the manifest into an
' `UpdateRelease`. That release is passed to `DownloadInstallerAsync`, whose returned path is what
' `LaunchVerifiedInstaller` expects. Both network calls share one `HttpClient` and the
' `EnsureExpectedResponse` checks. Each call enforces its own deadline through a linked
' cancellation source, and disposes the response on cancellation so that a blocked read aborts.
Imports System.Globalization
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Authentication
Imports System.Text
Imports System.Threading

Namespace Deployment

    ''' <summary>
    ''' Загружает и проверяет обновления установщика.
    ''' </summary>
    Friend NotInheritable Class UpdateClient
        Implements IDisposable

        ''' <summary>
        ''' Caps the manifest both by its declared Content-Length and by the bytes actually read,
        ''' because the header may be absent or wrong.
        ''' </summary>
        Private Const MaximumManifestBytes As Integer = 65536
        Private ReadOnly _httpClient As HttpClient

        Friend Shared ReadOnly ManifestUri As New Uri("https://mirobex.example/downloads/mirobex/stable.json")
        ''' <summary>
        ''' Per-call deadlines applied with `CancelAfter`, since the client's own timeout is
        ''' disabled.
        ''' </summary>
        Private Shared ReadOnly ManifestTimeout As TimeSpan = TimeSpan.FromSeconds(20)
        Private Shared ReadOnly DownloadTimeout As TimeSpan = TimeSpan.FromMinutes(15)

        Public Sub New()
            Me.New(CreateDefaultHandler())
        End Sub

        ''' <summary>
        ''' Accepts any handler, and the client takes ownership of it, so disposing this object also
        ''' disposes the handler. A null handler is rejected before any client exists.
        ''' </summary>
        Friend Sub New(handler As HttpMessageHandler)
            If handler Is Nothing Then
                Throw New ArgumentNullException(NameOf(handler))
            End If

            ' An infinite client timeout leaves the 20-second manifest and 15-minute download
            ' limits to the linked token sources as the only deadlines.
            _httpClient = New HttpClient(handler, True) With {
                .Timeout = Timeout.InfiniteTimeSpan
            }
            _httpClient.DefaultRequestHeaders.UserAgent.ParseAdd("MirobexRoadTools-Road16/1.1")
        End Sub

        ''' <summary>
        ''' Redirects, cookies and credentials are turned off, and TLS is limited to 1.2.
        ''' `MaxResponseHeadersLength` is counted in kilobytes.
        ''' </summary>
        Private Shared Function CreateDefaultHandler() As HttpMessageHandler
            Return New HttpClientHandler With {
                .AllowAutoRedirect = False,
                .UseCookies = False,
                .UseDefaultCredentials = False,
                .Credentials = Nothing,
                .PreAuthenticate = False,
                .MaxResponseHeadersLength = 16,
                .SslProtocols = SslProtocols.Tls12
            }
        End Function

        ''' <summary>
        ''' Opens the path through the shell. The caller is expected to pass the path returned by
        ''' `DownloadInstallerAsync`.
        ''' </summary>
        Friend Shared Sub LaunchVerifiedInstaller(filePath As String)
            Process.Start(New ProcessStartInfo(filePath) With {.UseShellExecute = True})
        End Sub

        Private Shared Sub EnsureExpectedResponse(response As HttpResponseMessage, expectedUri As Uri)
            ' Catches a handler that followed a redirect on its own: the final request URI must
            ' still equal the one that was asked for.
            If response.RequestMessage Is Nothing OrElse response.RequestMessage.RequestUri <> expectedUri Then
                Throw New HttpRequestException("Сервер изменил адрес запроса.")
            End If

            Dim statusCode As Integer = CInt(response.StatusCode)
            ' A 3xx response gets its own message before the generic non-success check below.
            If statusCode >= 300 AndAlso statusCode < 400 Then
                Throw New HttpRequestException("Перенаправления для обновлений запрещены.")
            End If

            response.EnsureSuccessStatusCode()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _httpClient.Dispose()
        End Sub

        ''' <summary>
        ''' Returns the path of a downloaded and checked installer. On any failure, both the partial
        ''' file and the final file are deleted and the original exception is rethrown.
        ''' </summary>
        Friend Async Function DownloadInstallerAsync(release As UpdateRelease, destinationDirectory As String, progress As IProgress(Of UpdateDownloadProgress), cancellationToken As CancellationToken) As Task(Of String)
            If release Is Nothing Then
                Throw New ArgumentNullException(NameOf(release))
            End If

            Directory.CreateDirectory(destinationDirectory)
            ' A random GUID suffix keeps each download's name unique, which lets
            ' `FileMode.CreateNew` below succeed without clashing with earlier attempts.
            Dim installerFileName As String = String.Format(CultureInfo.InvariantCulture,
                                                           "MirobexSetup-{0}-{1}.exe",
                                                           release.Version,
                                                           Guid.NewGuid().ToString("N"))
            Dim installerPath As String = Path.Combine(destinationDirectory, installerFileName)
            ' Bytes are written to the `.part` file first, so the final name exists only after the
            ' check at the end passes.
            Dim temporaryPath As String = installerPath & ".part"

            Try
                Using linkedCts As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken)
                    linkedCts.CancelAfter(DownloadTimeout)

                    Using request As New HttpRequestMessage(HttpMethod.Get, release.InstallerUri)
                        request.Headers.ConnectionClose = True

                        Using response As HttpResponseMessage = Await _httpClient.SendAsync(request, HttpCompletionOption.ResponseHeadersRead, linkedCts.Token).ConfigureAwait(False)
                            ' Disposing the response on cancellation or timeout breaks a read that
                            ' is stuck waiting on the network. The resulting exception is turned
                            ' into cancellation by the filter below.
                            Using cancellationRegistration As CancellationTokenRegistration = linkedCts.Token.Register(Sub() response.Dispose())
                                Try
                                    EnsureExpectedResponse(response, release.InstallerUri)
                                    ' Rejects a mismatched declared length before any file is
                                    ' created. When there is no Content-Length header, the check
                                    ' falls through to the byte count in the loop.
                                    If response.Content.Headers.ContentLength.HasValue AndAlso response.Content.Headers.ContentLength.Value <> release.Size Then
                                        Throw New InvalidDataException("Размер загружаемого установщика не совпадает с манифестом.")
                                    End If

                                    Using sourceStream As Stream = Await response.Content.ReadAsStreamAsync().ConfigureAwait(False)
                                        Using targetStream As New FileStream(temporaryPath, FileMode.CreateNew, FileAccess.Write, FileShare.None, 81920, FileOptions.Asynchronous Or FileOptions.SequentialScan)
                                            Dim readBuffer(81919) As Byte
                                            Dim totalBytesRead As Long = 0

                                            Do
                                                Dim bytesRead As Integer = Await sourceStream.ReadAsync(readBuffer, 0, readBuffer.Length, linkedCts.Token).ConfigureAwait(False)
                                                If bytesRead = 0 Then
                                                    Exit Do
                                                End If

                                                totalBytesRead += bytesRead
                                                ' Stops as soon as the stream passes the manifest
                                                ' size. For example, with Size 100000, reads of
                                                ' 81920 and 18080 are accepted, but one more byte
                                                ' throws. A shorter stream simply ends the loop.
                                                If totalBytesRead > release.Size Then
                                                    Throw New InvalidDataException("Загружаемый установщик превышает заявленный размер.")
                                                End If

                                                Await targetStream.WriteAsync(readBuffer, 0, bytesRead, linkedCts.Token).ConfigureAwait(False)
                                                If progress IsNot Nothing Then
                                                    progress.Report(New UpdateDownloadProgress(totalBytesRead, release.Size))
                                                End If
                                            Loop
                                        End Using
                                    End Using
                                Catch ex As Exception When linkedCts.IsCancellationRequested
                                    ' Timeout and caller cancellation both arrive here as an
                                    ' `OperationCanceledException` carrying the linked token. Only
                                    ' the caller's own token shows which one occurred.
                                    Throw New OperationCanceledException("Загрузка обновления отменена.", ex, linkedCts.Token)
                                End Try
                            End Using
                        End Using
                    End Using
                End Using

                ' Uses the caller's token rather than the linked one, so the 15-minute download
                ' deadline does not limit this step. A false result is reported as a checksum
                ' mismatch.
                Dim verified As Boolean = Await release.VerifyInstallerAsync(temporaryPath, cancellationToken).ConfigureAwait(False)
                ' Even if the check finishes, a cancellation requested meanwhile stops the rename.
                cancellationToken.ThrowIfCancellationRequested()
                If Not verified Then
                    Throw New InvalidDataException("Контрольная сумма загруженного установщика не совпадает с манифестом.")
                End If

                File.Move(temporaryPath, installerPath)
                Return installerPath
            Catch
                Try
                    If File.Exists(installerPath) Then
                        File.Delete(installerPath)
                    End If
                    If File.Exists(temporaryPath) Then
                        File.Delete(temporaryPath)
                    End If
                Catch
                End Try
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Buffers at most `maximumBytes`, then decodes the result as UTF-8. With 4096-byte reads,
        ''' 16 full reads reach exactly 65536 and are accepted, while any further byte throws before
        ''' it is written.
        ''' </summary>
        Private Shared Async Function ReadLimitedStringAsync(content As HttpContent, maximumBytes As Integer, cancellationToken As CancellationToken) As Task(Of String)
            Using sourceStream As Stream = Await content.ReadAsStreamAsync().ConfigureAwait(False)
                Using memoryStream As New MemoryStream()
                    Dim readBuffer(4095) As Byte

                    Do
                        Dim bytesRead As Integer = Await sourceStream.ReadAsync(readBuffer, 0, readBuffer.Length, cancellationToken).ConfigureAwait(False)
                        If bytesRead = 0 Then
                            Exit Do
                        End If

                        If memoryStream.Length + bytesRead > maximumBytes Then
                            Throw New InvalidDataException("Манифест обновления слишком большой.")
                        End If

                        memoryStream.Write(readBuffer, 0, bytesRead)
                    Loop

                    Return Encoding.UTF8.GetString(memoryStream.ToArray())
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Returns the parsed release, or propagates a validation, HTTP or parse error.
        ''' Cancellation and the 20-second deadline are both raised as `OperationCanceledException`.
        ''' </summary>
        Friend Async Function CheckAsync(cancellationToken As CancellationToken) As Task(Of UpdateRelease)
            Using linkedCts As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken)
                linkedCts.CancelAfter(ManifestTimeout)

                Using request As New HttpRequestMessage(HttpMethod.Get, ManifestUri)
                    request.Headers.ConnectionClose = True
                    ' Asks caches along the way neither to serve a stored copy nor to keep this
                    ' response.
                    request.Headers.CacheControl = New CacheControlHeaderValue() With {
                        .NoCache = True,
                        .NoStore = True
                    }

                    Using response As HttpResponseMessage = Await _httpClient.SendAsync(request, HttpCompletionOption.ResponseHeadersRead, linkedCts.Token).ConfigureAwait(False)
                        Using cancellationRegistration As CancellationTokenRegistration = linkedCts.Token.Register(Sub() response.Dispose())
                            Try
                                EnsureExpectedResponse(response, ManifestUri)
                                ' Rejects an oversized manifest from its header before reading the
                                ' body. The limited reader still guards against an absent or
                                ' understated length.
                                If response.Content.Headers.ContentLength.HasValue AndAlso response.Content.Headers.ContentLength.Value > MaximumManifestBytes Then
                                    Throw New InvalidDataException("Манифест обновления слишком большой.")
                                End If
                                Dim manifestJson As String = Await ReadLimitedStringAsync(response.Content, MaximumManifestBytes, linkedCts.Token).ConfigureAwait(False)
                                Return UpdateRelease.Parse(manifestJson)
                            Catch ex As Exception When linkedCts.IsCancellationRequested
                                Throw New OperationCanceledException("Проверка обновлений отменена.", ex, linkedCts.Token)
                            End Try
                        End Using
                    End Using
                End Using
            End Using
        End Function

    End Class

End Namespace
