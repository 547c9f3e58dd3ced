' Turns a JSON update manifest into an immutable release description and checks a downloaded
' installer file against it. Parse reads the text with Newtonsoft.Json under length and depth
' limits. It requires an exact property set at each level and checks schema, channel, product,
' version, timestamp, installer address, hash, size and host requirements. Only then does it call
' the private constructor, so every instance holds values that passed these checks. Callers then
' use IsNewerThan to compare versions, and VerifyInstaller or VerifyInstallerAsync to confirm that
' a file's length and SHA-256 digest match the manifest.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Deployment

    Public NotInheritable Class UpdateRelease

        ''' <summary>
        ''' Counted in characters of the string, not bytes, and checked before any parsing starts.
        ''' </summary>
        Private Const MaximumManifestLength As Integer = 65536

        ''' <summary>
        ''' 512 × 1024 × 1024 = 536,870,912 bytes, the inclusive upper bound for the declared
        ''' installer size.
        ''' </summary>
        Private Const MaximumInstallerSize As Long = 512L * 1024 * 1024

        Private Const TrustedHost As String = "mirobex.example"

        Private Const TrustedPathPrefix As String = "/downloads/mirobex/"

        ''' <summary>
        ''' Requires exactly four numeric components, so "1.2.3" is rejected even though
        ''' Version.TryParse alone would accept it.
        ''' </summary>
        Private Shared ReadOnly VersionPattern As New Regex("^\d+\.\d+\.\d+\.\d+$", RegexOptions.CultureInvariant)

        ''' <summary>
        ''' Either hex case passes here; Parse lowercases the value afterwards so the verify methods
        ''' can compare ordinally.
        ''' </summary>
        Private Shared ReadOnly Sha256Pattern As New Regex("^[0-9a-fA-F]{64}$", RegexOptions.CultureInvariant)

        ''' <summary>
        ''' Private, so Parse is the only way to obtain an instance and every field has already been
        ''' validated.
        ''' </summary>
        Private Sub New(releaseVersion As Version, releaseInstallerUri As Uri, installerHash As String,
                        installerSize As Long, releaseSummary As String)
            _Version = releaseVersion
            _InstallerUri = releaseInstallerUri
            _Sha256 = installerHash
            _Size = installerSize
            _Summary = releaseSummary
        End Sub

        Public ReadOnly Property Version As Version

        Public ReadOnly Property InstallerUri As Uri

        Public ReadOnly Property Sha256 As String

        Public ReadOnly Property Size As Long

        Public ReadOnly Property Summary As String

        Public Shared Function Parse(json As String) As UpdateRelease
            If json Is Nothing OrElse json.Length = 0 OrElse json.Length > MaximumManifestLength Then
                Throw New InvalidDataException("Недопустимый размер манифеста обновления.")
            End If

            Try
                Dim value As JObject
                Using reader As New JsonTextReader(New StringReader(json))
                    ' The manifest needs only two levels of nesting, so deeper input fails fast
                    ' with a JsonException that the catch below wraps.
                    reader.MaxDepth = 8
                    ' Keeps publishedUtc as a string token; otherwise the reader could turn it
                    ' into a Date token and StringValue would reject it.
                    reader.DateParseHandling = DateParseHandling.None
                    ' A root that is an array or scalar casts to Nothing and is rejected on the
                    ' next line.
                    value = TryCast(JToken.ReadFrom(reader), JObject)
                    ' Read returning True means more content follows the root object, so input
                    ' such as "{}{}" fails.
                    If value Is Nothing OrElse reader.Read() Then
                        Throw New InvalidDataException("Некорректный JSON манифеста.")
                    End If
                End Using

                ' Any extra or missing top-level property fails, because RequireProperties also
                ' checks the count.
                RequireProperties(value, "schemaVersion", "channel", "product", "version", "publishedUtc",
                                  "installer", "releaseNotes", "minimumHost")
                If IntegerValue(value, "schemaVersion") <> 1 Then
                    Throw New InvalidDataException("Неподдерживаемая схема манифеста.")
                End If
                If StringValue(value, "channel") <> "stable" Then
                    Throw New InvalidDataException("Неподдерживаемый канал обновлений.")
                End If
                If StringValue(value, "product") <> "MirobexRoadTools-Road16-x64" Then
                    Throw New InvalidDataException("Манифест предназначен для другого продукта.")
                End If

                Dim versionText = StringValue(value, "version")
                Dim releaseVersion As Version = Nothing
                ' Version.TryParse still runs after the pattern match, because a component that is
                ' too large for Int32 matches the digits pattern but fails to parse.
                If Not VersionPattern.IsMatch(versionText) OrElse Not Version.TryParse(versionText, releaseVersion) Then
                    Throw New InvalidDataException("Некорректная версия выпуска.")
                End If

                Dim publishedText = StringValue(value, "publishedUtc")
                Dim publishedUtc As DateTimeOffset
                ' Only a literal trailing Z is allowed, so a timestamp with an offset such as
                ' "+03:00", or with fractional seconds, fails the exact format.
                If Not publishedText.EndsWith("Z", StringComparison.Ordinal) OrElse
                   Not DateTimeOffset.TryParseExact(publishedText, "yyyy-MM-dd'T'HH:mm:ss'Z'",
                                                    Globalization.CultureInfo.InvariantCulture,
                                                    Globalization.DateTimeStyles.AssumeUniversal Or
                                                    Globalization.DateTimeStyles.AdjustToUniversal,
                                                    publishedUtc) Then
                    Throw New InvalidDataException("Некорректная дата выпуска.")
                End If

                Dim installer = ObjectValue(value, "installer")
                RequireProperties(installer, "url", "sha256", "size")
                Dim trustedUri = ParseTrustedUri(StringValue(installer, "url"))
                Dim installerHash = StringValue(installer, "sha256")
                If Not Sha256Pattern.IsMatch(installerHash) Then
                    Throw New InvalidDataException("Некорректная контрольная сумма установщика.")
                End If
                ' Lowercased to match the lowercase hex that both verify methods build from
                ' BitConverter output.
                installerHash = installerHash.ToLowerInvariant()
                Dim installerSize = LongValue(installer, "size")
                ' Zero, negative and oversized values are rejected; the range is 1 to
                ' MaximumInstallerSize inclusive.
                If installerSize < 1 OrElse installerSize > MaximumInstallerSize Then
                    Throw New InvalidDataException("Некорректный размер установщика.")
                End If

                Dim releaseNotes = ObjectValue(value, "releaseNotes")
                RequireProperties(releaseNotes, "summary")
                Dim releaseSummary = StringValue(releaseNotes, "summary")
                ' 4096 characters is the inclusive maximum; an empty summary is allowed.
                If releaseSummary.Length > 4096 Then
                    Throw New InvalidDataException("Описание выпуска слишком длинное.")
                End If

                Dim minimumHost = ObjectValue(value, "minimumHost")
                RequireProperties(minimumHost, "roburMajor", "architecture")
                ' Both checks test equality, not a minimum, so any other major version or
                ' architecture is refused.
                If IntegerValue(minimumHost, "roburMajor") <> 16 OrElse
                   StringValue(minimumHost, "architecture") <> "x64" Then
                    Throw New InvalidDataException("Неподдерживаемая версия Topomatic Robur.")
                End If

                Return New UpdateRelease(releaseVersion, trustedUri, installerHash, installerSize, releaseSummary)
            Catch ex As InvalidDataException
                ' Rethrows this method's own errors unchanged instead of wrapping them a second
                ' time.
                Throw
            Catch ex As Exception When TypeOf ex Is JsonException OrElse
                                       TypeOf ex Is FormatException OrElse
                                       TypeOf ex Is OverflowException OrElse
                                       TypeOf ex Is ArgumentException
                ' Library parse and conversion failures are reported as the single
                ' InvalidDataException type; other exception types propagate unwrapped.
                Throw New InvalidDataException("Некорректный манифест обновления.", ex)
            End Try
        End Function

        Public Function IsNewerThan(current As Version) As Boolean
            If current Is Nothing Then Throw New ArgumentNullException(NameOf(current))
            Return Version.CompareTo(current) > 0
        End Function

        Public Function VerifyInstaller(filePath As String) As Boolean
            Dim fileInfo As New FileInfo(filePath)
            ' Comparing the length first avoids hashing a file that cannot match.
            If fileInfo.Length <> Me.Size Then Return False

            Using stream = File.OpenRead(filePath)
                Using sha As SHA256 = System.Security.Cryptography.SHA256.Create()
                    ' BitConverter gives uppercase pairs joined by dashes, e.g. "AB-CD"; removing
                    ' dashes and lowercasing yields the form stored in Sha256.
                    Dim hash = BitConverter.ToString(sha.ComputeHash(stream)).Replace("-", "").ToLowerInvariant()
                    Return String.Equals(hash, Me.Sha256, StringComparison.Ordinal)
                End Using
            End Using
        End Function

        Friend Async Function VerifyInstallerAsync(filePath As String, cancellationToken As CancellationToken) As Task(Of Boolean)
            ' Checked before touching the file; after this point the token is only observed by
            ' ReadAsync.
            cancellationToken.ThrowIfCancellationRequested()
            Dim fileInfo As New FileInfo(filePath)
            If fileInfo.Length <> Me.Size Then Return False

            ' The 81920-byte buffer matches the read buffer below, and SequentialScan suits a
            ' single front-to-back pass.
            Using stream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read, 81920,
                                           FileOptions.Asynchronous Or FileOptions.SequentialScan)
                Using sha As SHA256 = System.Security.Cryptography.SHA256.Create()
                    Dim buffer(81919) As Byte
                    Dim totalRead As Long = 0L
                    Do
                        Dim bytesRead As Integer = Await stream.ReadAsync(buffer, 0, buffer.Length, cancellationToken).ConfigureAwait(False)
                        If bytesRead = 0 Then Exit Do
                        totalRead += bytesRead
                        ' Stops early if the file grew after the length check, without reading the
                        ' rest.
                        If totalRead > Me.Size Then Return False
                        ' Passing Nothing as the output buffer only feeds the hash state without
                        ' copying data.
                        sha.TransformBlock(buffer, 0, bytesRead, Nothing, 0)
                    Loop

                    ' Catches a file that shrank after the length check.
                    If totalRead <> Me.Size Then Return False
                    ' Finalizing with an empty block is required before sha.Hash can be read.
                    sha.TransformFinalBlock(Array.Empty(Of Byte)(), 0, 0)
                    Return String.Equals(BitConverter.ToString(sha.Hash).Replace("-", "").ToLowerInvariant(),
                                         Me.Sha256, StringComparison.Ordinal)
                End Using
            End Using
        End Function

        Private Shared Function ParseTrustedUri(value As String) As Uri
            ' Checks the decoded text, so an encoded "%2e%2e" segment or "%5c" backslash is caught
            ' before Uri normalization could hide it.
            Dim unescaped = Uri.UnescapeDataString(value)
            If unescaped.IndexOf("\", StringComparison.Ordinal) >= 0 OrElse
               unescaped.Split("/"c).Any(Function(segment) segment = "..") Then
                Throw New InvalidDataException("Недопустимый путь к установщику.")
            End If

            Dim candidate As Uri = Nothing
            ' Requires https on the fixed host and the default port, with no user info, query or
            ' fragment. The path must start with the prefix and be strictly longer than it, so the
            ' bare directory itself is refused.
            If Not Uri.TryCreate(value, UriKind.Absolute, candidate) OrElse
               Not String.Equals(candidate.Scheme, Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase) OrElse
               Not String.Equals(candidate.Host, TrustedHost, StringComparison.OrdinalIgnoreCase) OrElse
               candidate.Port <> 443 OrElse
               Not String.IsNullOrEmpty(candidate.UserInfo) OrElse
               Not String.IsNullOrEmpty(candidate.Query) OrElse
               Not String.IsNullOrEmpty(candidate.Fragment) OrElse
               Not candidate.AbsolutePath.StartsWith(TrustedPathPrefix, StringComparison.Ordinal) OrElse
               candidate.AbsolutePath.Length = TrustedPathPrefix.Length Then
                Throw New InvalidDataException("Недоверенный адрес установщика.")
            End If
            Return candidate
        End Function

        Private Shared Sub RequireProperties(value As JObject, ParamArray expectedNames() As String)
            ' The count check plus the name loop means the object must hold exactly the listed
            ' names, with names compared case-sensitively.
            If value Is Nothing OrElse value.Properties().Count() <> expectedNames.Length Then
                Throw New InvalidDataException("Некорректная структура манифеста.")
            End If

            For Each propertyName In expectedNames
                If Not value.Properties().Any(Function(item) String.Equals(item.Name, propertyName,
                                                                           StringComparison.Ordinal)) Then
                    Throw New InvalidDataException("В манифесте отсутствует обязательное поле.")
                End If
            Next
        End Sub

        Private Shared Function StringValue(value As JObject, propertyName As String) As String
            Dim result = value(propertyName)
            ' Type checks are strict: a numeric token where text is expected fails here, just as a
            ' quoted "1" fails IntegerValue.
            If result Is Nothing OrElse result.Type <> JTokenType.String Then
                Throw New InvalidDataException("Ожидалась строка.")
            End If
            Return CStr(result)
        End Function

        Private Shared Function IntegerValue(value As JObject, propertyName As String) As Integer
            Dim result = value(propertyName)
            If result Is Nothing OrElse result.Type <> JTokenType.Integer Then
                Throw New InvalidDataException("Ожидалось целое число.")
            End If
            ' A JSON integer beyond Int32 range throws OverflowException during conversion, which
            ' Parse wraps as InvalidDataException.
            Return result.Value(Of Integer)()
        End Function

        Private Shared Function LongValue(value As JObject, propertyName As String) As Long
            Dim result = value(propertyName)
            If result Is Nothing OrElse result.Type <> JTokenType.Integer Then
                Throw New InvalidDataException("Ожидалось целое число.")
            End If
            Return result.Value(Of Long)()
        End Function

        Private Shared Function ObjectValue(value As JObject, propertyName As String) As JObject
            ' A missing property, a null token or an array all become Nothing through TryCast and
            ' fail the same way.
            Dim result = TryCast(value(propertyName), JObject)
            If result Is Nothing Then
                Throw New InvalidDataException("Ожидался объект.")
            End If
            Return result
        End Function

    End Class

End Namespace
