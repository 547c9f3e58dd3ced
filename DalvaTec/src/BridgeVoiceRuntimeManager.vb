' Installs, verifies and locates a local voice runtime described by a manifest and an inventory
' that sit beside the assembly. InstallAsync downloads each manifest asset into a chosen root,
' checks its size and SHA-256, and unpacks zip assets. It then runs the same full check as
' VerifyPreparedRuntimeAsync, which hashes every inventory component and writes a receipt into the
' root. IsReady is the cheap later check: it matches that receipt against the current manifest and
' inventory hashes and checks only component sizes. The chosen root is saved to settings only
' after verification succeeds.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Linq
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Newtonsoft.Json.Linq

Friend NotInheritable Class BridgeVoiceRuntimeManager
    ''' <summary>
    ''' The manifest and inventory are looked up under this directory, so the runtime's expected
    ''' contents travel with the application binaries rather than with the runtime root.
    ''' </summary>
    Private ReadOnly _assemblyDirectory As String = Path.GetDirectoryName(GetType(BridgeVoiceRuntimeManager).Assembly.Location)
    ''' <summary>
    ''' The receipt lives inside the runtime root. Its presence, with matching hashes, is what
    ''' IsReady treats as proof that a full verification already ran.
    ''' </summary>
    Private Const ReceiptFileName As String = ".mirobex-voice-runtime-v2.json"

    Friend ReadOnly Property DefaultRoot As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Mirobex", "VoiceLocal", "v2")
        End Get
    End Property

    ''' <summary>
    ''' Any read or parse failure, or a blank runtimeRoot value, falls back to DefaultRoot, so
    ''' callers always get a path even when the settings file is corrupt.
    ''' </summary>
    Friend Function LoadRoot() As String
        Dim settingsPath As String = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "Mirobex",
            "VoiceLocal",
            "settings.json")
        Try
            If File.Exists(settingsPath) Then
                Dim root As String = JObject.Parse(File.ReadAllText(settingsPath, Encoding.UTF8)).Value(Of String)("runtimeRoot")
                If Not String.IsNullOrWhiteSpace(root) Then Return Path.GetFullPath(root)
            End If
        Catch ex As Exception
        End Try
        Return DefaultRoot
    End Function

    ''' <summary>
    ''' Overwrites the whole settings file with just the runtimeRoot key, stored as an absolute path
    ''' and written as UTF-8 without a byte order mark.
    ''' </summary>
    Friend Sub SaveRoot(ByVal root As String)
        Dim settingDirectory As String = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "Mirobex",
            "VoiceLocal")
        Directory.CreateDirectory(settingDirectory)
        Dim settings As New JObject() From {
            {"runtimeRoot", Path.GetFullPath(root)}
        }
        File.WriteAllText(Path.Combine(settingDirectory, "settings.json"), settings.ToString(Newtonsoft.Json.Formatting.Indented), New UTF8Encoding(False))
    End Sub

    Friend Function LoadManifest(ByRef manifest As BridgeVoiceRuntimeManifest, ByRef message As String) As Boolean
        Dim manifestFile As String = ManifestPath()
        If Not File.Exists(manifestFile) Then
            message = "Не найден manifest локального голосового runtime."
            manifest = Nothing
            Return False
        End If
        ' Parsing and the failure message are left entirely to the parser, whose result is passed
        ' back unchanged.
        Return BridgeVoiceRuntimeManifestParser.TryParse(File.ReadAllText(manifestFile, Encoding.UTF8), manifest, message)
    End Function

    ''' <summary>
    ''' Checks run from cheapest to most expensive, and the first failure sets message and returns
    ''' False. Any exception, such as malformed receipt JSON, is also turned into False with the
    ''' exception text.
    ''' </summary>
    Friend Function IsReady(ByVal root As String, ByRef message As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(root) Then
                message = "Не выбрана папка локального голосового runtime."
                Return False
            End If
            root = Path.GetFullPath(root)
            If Not Directory.Exists(root) Then
                message = "Папка локального голосового runtime не найдена."
                Return False
            End If

            Dim manifest As BridgeVoiceRuntimeManifest = Nothing
            Dim manifestMessage As String = Nothing
            Dim inventory As JObject = Nothing
            Dim inventoryMessage As String = Nothing
            If Not LoadManifest(manifest, manifestMessage) Then
                message = manifestMessage
                Return False
            End If
            If Not LoadInventory(inventory, inventoryMessage) Then
                message = inventoryMessage
                Return False
            End If
            Dim receiptPath As String = Path.Combine(root, ReceiptFileName)
            If Not File.Exists(receiptPath) Then
                message = "Локальный runtime ещё не прошёл полную проверку."
                Return False
            End If
            ' Parsing the receipt can throw; the outer Catch reports that as not ready rather than
            ' letting it escape.
            Dim receipt As JObject = JObject.Parse(File.ReadAllText(receiptPath, Encoding.UTF8))
            Dim manifestFile As String = ManifestPath()
            Dim inventoryFile As String = InventoryPath()
            ' A missing schemaVersion reads as 0 and fails. Replacing either the manifest or the
            ' inventory file beside the assembly changes its hash, so an older receipt is reported
            ' as stale and verification must run again.
            If receipt.Value(Of Integer?)("schemaVersion").GetValueOrDefault() <> 1 OrElse
               Not String.Equals(receipt.Value(Of String)("runtimeVersion"), manifest.RuntimeVersion, StringComparison.Ordinal) OrElse
               Not String.Equals(receipt.Value(Of String)("manifestSha256"), FileSha256(manifestFile), StringComparison.Ordinal) OrElse
               Not String.Equals(receipt.Value(Of String)("inventorySha256"), FileSha256(inventoryFile), StringComparison.Ordinal) Then
                message = "Проверка локального runtime устарела; выполните её снова."
                Return False
            End If

            ' Only existence and exact byte length are checked here; hashes are checked only by
            ' the full verification, which keeps this call fast enough for routine use.
            For Each entry As JObject In InventoryEntries(inventory)
                ' Throws for an inventory path that leaves the root; the outer Catch turns that
                ' into a not-ready message.
                Dim path As String = SafePath(root, entry.Value(Of String)("path"))
                If Not File.Exists(path) OrElse New FileInfo(path).Length <> entry.Value(Of Long)("bytes") Then
                    message = "Компоненты локального голоса установлены не полностью."
                    Return False
                End If
            Next
            ' A runtime with all inventory files but no server executable in any known location is
            ' still reported as not ready.
            If ResolveWhisperServer(root) Is Nothing Then
                message = "Не найден локальный сервер распознавания речи."
                Return False
            End If

            message = String.Empty
            Return True
        Catch ex As Exception
            message = "Локальный runtime не готов: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Candidates are tried in order, so the "whisper" folder wins over "whisper-cpu", and a
    ''' Release subfolder wins over the folder itself. Returns Nothing when no candidate exists.
    ''' </summary>
    Friend Shared Function ResolveWhisperServer(ByVal root As String) As String
        Dim candidates As IEnumerable(Of String) = {
            "whisper/Release/whisper-server.exe",
            "whisper/whisper-server.exe",
            "whisper-cpu/Release/whisper-server.exe",
            "whisper-cpu/whisper-server.exe"
        }.[Select](Function(value) Path.Combine(root, value.Replace("/"c, Path.DirectorySeparatorChar)))
        Return candidates.FirstOrDefault(Function(value) File.Exists(value))
    End Function

    ''' <summary>
    ''' Same lookup as ResolveWhisperServer, limited to the "whisper-cpu" folder.
    ''' </summary>
    Friend Shared Function ResolveCpuWhisperServer(ByVal root As String) As String
        Dim candidates As IEnumerable(Of String) = {
            "whisper-cpu/Release/whisper-server.exe",
            "whisper-cpu/whisper-server.exe"
        }.[Select](Function(value) Path.Combine(root, value.Replace("/"c, Path.DirectorySeparatorChar)))
        Return candidates.FirstOrDefault(Function(value) File.Exists(value))
    End Function

    Friend Async Function InstallAsync(ByVal root As String, ByVal progress As IProgress(Of String), Optional ByVal cancellationToken As CancellationToken = Nothing) As Task
        cancellationToken.ThrowIfCancellationRequested()
        Dim manifest As BridgeVoiceRuntimeManifest = Nothing
        Dim message As String = Nothing
        ' The manifest and inventory are both loaded and checked against each other before
        ' anything touches the disk, so a mismatched pair fails without deleting a receipt or
        ' downloading.
        If Not LoadManifest(manifest, message) Then Throw New InvalidOperationException(message)
        Dim inventory As JObject = Nothing
        If Not LoadInventory(inventory, message) Then Throw New InvalidOperationException(message)
        ValidateInventoryForManifest(inventory, manifest)

        root = Path.GetFullPath(root)
        cancellationToken.ThrowIfCancellationRequested()
        Directory.CreateDirectory(root)
        ' The receipt is removed before any file changes, so a run that stops partway leaves a
        ' root that IsReady rejects.
        InvalidateReceipt(root)
        ' Twice the total asset size is required, to leave room for both the downloaded archives
        ' and their unpacked contents. For example, assets totalling 3,000,000,000 bytes need
        ' 6,000,000,000 free. In the message, 6e9 / 1073741824 ≈ 5.59, and Math.Ceiling gives 6,
        ' shown as "6.0".
        Dim requiredSpace As Long = manifest.Assets.Sum(Function(item) item.Bytes) * 2
        If New DriveInfo(Path.GetPathRoot(root)).AvailableFreeSpace < requiredSpace Then
            Throw New IOException("Для установки требуется не менее " & Math.Ceiling(requiredSpace / 1073741824.0).ToString("0.0") & " ГБ свободного места.")
        End If

        Using client As New WebClient()
            ' CancelAsync aborts a download in progress. The resulting WebException is turned into
            ' OperationCanceledException below, so callers see ordinary cancellation.
            Using cancellationToken.Register(Sub() client.CancelAsync())
                For Each asset As BridgeVoiceRuntimeAsset In manifest.Assets
                    cancellationToken.ThrowIfCancellationRequested()
                    Dim assetPath As String = SafePath(root, asset.RelativePath)
                    ' An asset already on disk with the right size and hash is reused, so a rerun
                    ' after an interruption downloads only what is missing or damaged.
                    If File.Exists(assetPath) AndAlso Await MatchesAsync(assetPath, asset, cancellationToken) Then
                        Report(progress, "Проверено: " & asset.Id)
                    Else
                        Directory.CreateDirectory(Path.GetDirectoryName(assetPath))
                        ' Downloads go to a ".download" side file, so a half-written download
                        ' never sits at the real asset path. A leftover side file from an earlier
                        ' run is deleted first.
                        Dim partPath As String = assetPath & ".download"
                        If File.Exists(partPath) Then File.Delete(partPath)
                        Report(progress, "Загрузка: " & asset.Id)
                        Try
                            Await client.DownloadFileTaskAsync(New Uri(asset.Url), partPath)
                            cancellationToken.ThrowIfCancellationRequested()
                        Catch ex As WebException When cancellationToken.IsCancellationRequested
                            Throw New OperationCanceledException(cancellationToken)
                        Finally
                            ' The partial file is removed only on cancellation. On other failures
                            ' it stays and is deleted at the start of the next attempt for this
                            ' asset.
                            If cancellationToken.IsCancellationRequested AndAlso File.Exists(partPath) Then
                                Try
                                    File.Delete(partPath)
                                Catch
                                End Try
                            End If
                        End Try
                        ' A downloaded file with the wrong size or hash is deleted and the whole
                        ' install stops. No retry is made.
                        If Not Await MatchesAsync(partPath, asset, cancellationToken) Then
                            File.Delete(partPath)
                            Throw New InvalidDataException("Размер или SHA-256 не совпал для " & asset.Id & ".")
                        End If
                        ' File.Move will not overwrite, so a stale asset at the target path is
                        ' deleted first.
                        If File.Exists(assetPath) Then File.Delete(assetPath)
                        File.Move(partPath, assetPath)
                    End If
                    cancellationToken.ThrowIfCancellationRequested()
                    ' Zip assets are unpacked even when the archive itself was only reverified, so
                    ' extracted files removed or damaged since the last run are restored by
                    ' overwriting.
                    If asset.Format = "zip" Then
                        Report(progress, "Распаковка: " & asset.Id)
                        ExtractZip(assetPath, SafePath(root, asset.ExtractTo), cancellationToken)
                    End If
                    ' Runs after the python asset has been handled in this loop, writing the path
                    ' configuration file into the root's python folder.
                    If asset.Id = "python" Then ConfigurePortablePython(root)
                Next
            End Using
        End Using
        ' The root is saved as the active runtime only if the full verification passes.
        ' Verification also writes the receipt.
        Await VerifyInstalledRuntimeAsync(root, manifest, progress, cancellationToken)
        SaveRoot(root)
    End Function

    ''' <summary>
    ''' Checks an existing folder, for example one prepared elsewhere, without downloading anything.
    ''' </summary>
    Friend Async Function VerifyPreparedRuntimeAsync(ByVal root As String, ByVal progress As IProgress(Of String), Optional ByVal cancellationToken As CancellationToken = Nothing) As Task
        cancellationToken.ThrowIfCancellationRequested()
        Dim manifest As BridgeVoiceRuntimeManifest = Nothing
        Dim message As String = Nothing
        If Not LoadManifest(manifest, message) Then Throw New InvalidOperationException(message)
        root = Path.GetFullPath(root)
        cancellationToken.ThrowIfCancellationRequested()
        If Not Directory.Exists(root) Then Throw New DirectoryNotFoundException("Папка готового runtime не найдена.")
        Try
            Await VerifyInstalledRuntimeAsync(root, manifest, progress, cancellationToken)
        Catch ex As OperationCanceledException
            Throw
        Catch ex As InvalidDataException
            InvalidateReceipt(root)
            Throw
        End Try
        SaveRoot(root)
    End Function

    Private Async Function VerifyInstalledRuntimeAsync(ByVal root As String, ByVal manifest As BridgeVoiceRuntimeManifest,
                                                       ByVal progress As IProgress(Of String),
                                                       ByVal cancellationToken As CancellationToken) As Task
        ' Only assets of format "file" are rehashed here. Zip archives are not checked here; the
        ' files unpacked from them are covered by the inventory entries checked below.
        For Each asset As BridgeVoiceRuntimeAsset In manifest.Assets.Where(Function(item) item.Format = "file")
            cancellationToken.ThrowIfCancellationRequested()
            Report(progress, "Проверка SHA-256: " & asset.Id)
            Dim assetPath As String = SafePath(root, asset.RelativePath)
            If Not File.Exists(assetPath) OrElse Not Await MatchesAsync(assetPath, asset, cancellationToken) Then
                Throw New InvalidDataException("Готовая папка не прошла проверку: " & asset.Id & ".")
            End If
        Next

        Dim inventory As JObject = Nothing
        Dim message As String = Nothing
        ' An inventory problem is raised as InvalidDataException, so VerifyPreparedRuntimeAsync
        ' treats it like any other failed check and removes the receipt.
        If Not LoadInventory(inventory, message) Then Throw New InvalidDataException(message)
        ValidateInventoryForManifest(inventory, manifest)
        For Each entry As JObject In InventoryEntries(inventory)
            cancellationToken.ThrowIfCancellationRequested()
            Dim relativePath As String = entry.Value(Of String)("path")
            Report(progress, "Проверка компонента: " & relativePath)
            Dim componentPath As String = SafePath(root, relativePath)
            ' Conditions are checked in order. A missing file or wrong length fails before the
            ' file is hashed, and the hash comparison is exact and case-sensitive against the
            ' lowercase inventory value.
            If Not File.Exists(componentPath) OrElse New FileInfo(componentPath).Length <> entry.Value(Of Long)("bytes") OrElse
               Not String.Equals(Await ComputeSha256Async(componentPath, cancellationToken), entry.Value(Of String)("sha256"), StringComparison.Ordinal) Then
                Throw New InvalidDataException("Готовая папка не прошла проверку: " & relativePath & ".")
            End If
        Next
        cancellationToken.ThrowIfCancellationRequested()
        ' The receipt is written only after every asset and component check has passed, because
        ' its existence is what IsReady relies on.
        WriteReceipt(root, manifest.RuntimeVersion)
    End Function

    Private Shared Async Function MatchesAsync(ByVal path As String, ByVal asset As BridgeVoiceRuntimeAsset,
                                               ByVal cancellationToken As CancellationToken) As Task(Of Boolean)
        ' The length is compared first, so a file of the wrong size fails without being read and
        ' hashed.
        If New FileInfo(path).Length <> asset.Bytes Then Return False
        Return String.Equals(Await ComputeSha256Async(path, cancellationToken), asset.Sha256, StringComparison.Ordinal)
    End Function

    Private Shared Async Function ComputeSha256Async(ByVal path As String, ByVal cancellationToken As CancellationToken) As Task(Of String)
        ' Hashing runs on a thread-pool task and checks the token before each 1 MiB read, so
        ' cancelling a multi-gigabyte hash stops within one buffer's worth of work.
        Return Await Task.Run(
            Function()
                cancellationToken.ThrowIfCancellationRequested()
                Using stream As FileStream = File.OpenRead(path)
                    Using hash As SHA256 = SHA256.Create()
                        ' The upper bound 1048575 gives a buffer of 1,048,576 bytes.
                        Dim buffer(1048575) As Byte
                        Do
                            cancellationToken.ThrowIfCancellationRequested()
                            Dim length As Integer = stream.Read(buffer, 0, buffer.Length)
                            If length = 0 Then Exit Do
                            hash.TransformBlock(buffer, 0, length, Nothing, 0)
                        Loop
                        hash.TransformFinalBlock(Array.Empty(Of Byte)(), 0, 0)
                        ' Produces 64 lowercase hex characters, the same form required of
                        ' inventory sha256 values and produced by FileSha256, so ordinal
                        ' comparison works.
                        Return BitConverter.ToString(hash.Hash).Replace("-", "").ToLowerInvariant()
                    End Using
                End Using
            End Function, cancellationToken)
    End Function

    Private Shared Sub ExtractZip(ByVal archivePath As String, ByVal destination As String, ByVal cancellationToken As CancellationToken)
        Directory.CreateDirectory(destination)
        Using archive As ZipArchive = ZipFile.OpenRead(archivePath)
            For Each entry As ZipArchiveEntry In archive.Entries
                cancellationToken.ThrowIfCancellationRequested()
                ' Entry names use "/" separators and are converted before combining. GetFullPath
                ' resolves any "..", so the prefix check below compares the real target location.
                Dim target As String = Path.GetFullPath(Path.Combine(destination, entry.FullName.Replace("/"c, Path.DirectorySeparatorChar)))
                Dim rootPrefix As String = destination.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
                ' The trailing separator stops a sibling folder sharing the destination's name
                ' prefix from passing. The comparison ignores case, matching Windows path rules.
                If Not target.StartsWith(rootPrefix, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidDataException("Архив содержит небезопасный путь.")
                ' An empty Name means the entry is a directory, such as "lib/". Otherwise the
                ' file's parent folder is created and any existing file is overwritten.
                If entry.Name.Length = 0 Then
                    Directory.CreateDirectory(target)
                Else
                    Directory.CreateDirectory(Path.GetDirectoryName(target))
                    entry.ExtractToFile(target, True)
                End If
            Next
        End Using
    End Sub

    Private Shared Sub ConfigurePortablePython(ByVal root As String)
        ' The lines list the bundled standard library zip, the python folder itself and
        ' Lib\site-packages as the module search path, and "import site" turns site processing
        ' back on for that embedded layout.
        File.WriteAllText(Path.Combine(root, "python", "python312._pth"), "python312.zip" & vbLf & "." & vbLf & "Lib\site-packages" & vbLf & "import site" & vbLf, New UTF8Encoding(False))
    End Sub

    ''' <summary>
    ''' Example: root "C:\rt" with "whisper/a.exe" gives "C:\rt\whisper\a.exe", while "../x"
    ''' resolves to "C:\x". That does not start with "C:\rt\" and throws. The trailing separator
    ''' also rejects "C:\rt2\...".
    ''' </summary>
    Private Shared Function SafePath(ByVal root As String, ByVal relativePath As String) As String
        Dim fullPath As String = Path.GetFullPath(Path.Combine(root, relativePath.Replace("/"c, Path.DirectorySeparatorChar)))
        Dim rootPath As String = Path.GetFullPath(root).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        If Not fullPath.StartsWith(rootPath, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidDataException("Путь выходит за пределы runtime.")
        Return fullPath
    End Function

    Private Function ManifestPath() As String
        Return Path.Combine(_assemblyDirectory, "VoiceAssistant", "runtime-manifest-v2.json")
    End Function

    Private Function InventoryPath() As String
        Return Path.Combine(_assemblyDirectory, "VoiceAssistant", "runtime-inventory-v2.json")
    End Function

    Private Function LoadInventory(ByRef inventory As JObject, ByRef message As String) As Boolean
        Dim path As String = InventoryPath()
        If Not File.Exists(path) Then
            message = "Не найден inventory локального голосового runtime."
            Return False
        End If
        Try
            inventory = JObject.Parse(File.ReadAllText(path, Encoding.UTF8))
            ' A missing schemaVersion reads as 0 and is rejected; runtimeVersion must be
            ' non-blank.
            If inventory.Value(Of Integer?)("schemaVersion").GetValueOrDefault() <> 1 OrElse
               String.IsNullOrWhiteSpace(inventory.Value(Of String)("runtimeVersion")) Then
                Throw New InvalidDataException("Неверная версия inventory.")
            End If
            ' Called only for its validation. Any bad entry throws and is reported through the
            ' Catch below.
            InventoryEntries(inventory)
            message = String.Empty
            Return True
        Catch ex As Exception
            inventory = Nothing
            message = "Неверный inventory локального runtime: " & ex.Message
            Return False
        End Try
    End Function

    Private Sub ValidateInventoryForManifest(ByVal inventory As JObject, ByVal manifest As BridgeVoiceRuntimeManifest)
        ' Both the version string and the hash of the actual manifest file must match. An
        ' inventory built for a different manifest with the same version number is still rejected.
        If Not String.Equals(inventory.Value(Of String)("runtimeVersion"), manifest.RuntimeVersion, StringComparison.Ordinal) Then
            Throw New InvalidDataException("Версия inventory не совпадает с manifest.")
        End If
        If Not String.Equals(inventory.Value(Of String)("manifestSha256"), FileSha256(ManifestPath()), StringComparison.Ordinal) Then
            Throw New InvalidDataException("Inventory не соответствует manifest.")
        End If
    End Sub

    ''' <summary>
    ''' Returns all entries, or throws at the first invalid one. An absent or empty entries array is
    ''' itself an error, so callers never loop over zero components.
    ''' </summary>
    Private Shared Function InventoryEntries(ByVal inventory As JObject) As JObject()
        Dim entries As JArray = TryCast(inventory("entries"), JArray)
        If entries Is Nothing OrElse entries.Count = 0 Then Throw New InvalidDataException("Inventory не содержит компонентов.")
        Dim result As New List(Of JObject)
        Dim paths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each item As JToken In entries
            Dim entry As JObject = TryCast(item, JObject)
            ' Each entry may contain only the keys path, bytes and sha256. Missing keys are caught
            ' by the null and HasValue checks below.
            If entry Is Nothing OrElse
               entry.Properties().[Select](Function(prop) prop.Name).Except({"path", "bytes", "sha256"}).Any() Then Throw New InvalidDataException("Неверная запись inventory.")
            Dim entryPath As String = entry.Value(Of String)("path")
            Dim bytes As Long? = entry.Value(Of Long?)("bytes")
            Dim sha256 As String = entry.Value(Of String)("sha256")
            ' A path must be relative, use only "/" separators and contain no empty, "." or ".."
            ' segment. So "a/b.dll" passes, while "a//b", "./a" and "a/../b" fail. Paths that
            ' differ only in letter case count as duplicates and are rejected.
            If String.IsNullOrWhiteSpace(entryPath) OrElse entryPath.Contains("\") OrElse Path.IsPathRooted(entryPath) OrElse
               entryPath.Split("/"c).Any(Function(part) part.Length = 0 OrElse part = "." OrElse part = "..") OrElse Not bytes.HasValue OrElse bytes.Value < 0 OrElse
               sha256 Is Nothing OrElse Not Regex.IsMatch(sha256, "\A[0-9a-f]{64}\z") OrElse Not paths.Add(entryPath) Then Throw New InvalidDataException("Неверная запись inventory.")
            result.Add(entry)
        Next
        Return result.ToArray()
    End Function

    Private Sub InvalidateReceipt(ByVal root As String)
        Dim receiptPath As String = Path.Combine(root, ReceiptFileName)
        If File.Exists(receiptPath) Then File.Delete(receiptPath)
    End Sub

    Private Sub WriteReceipt(ByVal root As String, ByVal runtimeVersion As String)
        Dim receiptPath As String = Path.Combine(root, ReceiptFileName)
        ' The receipt is written to a temporary file and then swapped in, so a crash mid-write
        ' never leaves a truncated receipt at the real path. File.Replace is needed because Move
        ' fails when the target exists.
        Dim temporaryPath As String = receiptPath & ".tmp"
        Dim receipt As New JObject() From {
            {"schemaVersion", 1},
            {"runtimeVersion", runtimeVersion},
            {"manifestSha256", FileSha256(ManifestPath())},
            {"inventorySha256", FileSha256(InventoryPath())},
            {"verifiedAtUtc", DateTime.UtcNow.ToString("o", CultureInfo.InvariantCulture)}
        }
        File.WriteAllText(temporaryPath, receipt.ToString(Newtonsoft.Json.Formatting.None), New UTF8Encoding(False))
        If File.Exists(receiptPath) Then
            File.Replace(temporaryPath, receiptPath, Nothing)
        Else
            File.Move(temporaryPath, receiptPath)
        End If
    End Sub

    ''' <summary>
    ''' Synchronous and not cancellable. It is used for the small manifest and inventory files, and
    ''' its output matches ComputeSha256Async.
    ''' </summary>
    Private Shared Function FileSha256(ByVal path As String) As String
        Using stream As FileStream = File.OpenRead(path), hash As SHA256 = SHA256.Create()
            Return BitConverter.ToString(hash.ComputeHash(stream)).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    ''' <summary>
    ''' Lets every caller pass Nothing for progress.
    ''' </summary>
    Private Shared Sub Report(ByVal progress As IProgress(Of String), ByVal value As String)
        If progress IsNot Nothing Then progress.Report(value)
    End Sub
End Class
