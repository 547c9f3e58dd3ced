' Checks a JSON text describing downloadable runtime assets and builds a manifest only when every
' rule holds, reporting failure through a Boolean and a message instead of throwing. TryParse
' drives the work, while the private helpers throw FormatException on the first broken rule. The
' single catch turns any exception into that message. Asset ids and relative paths must each be
' unique across the list, ignoring case.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Friend NotInheritable Class BridgeVoiceRuntimeManifestParser
    ''' <summary>
    ''' Accepts only exactly 64 lowercase hex characters, so an uppercase digest fails.
    ''' </summary>
    Private Shared ReadOnly LowerHash As New Regex("^[0-9a-f]{64}$", RegexOptions.CultureInvariant)
    Private Sub New()
    End Sub

    Friend Shared Function TryParse(ByVal json As String, ByRef manifest As BridgeVoiceRuntimeManifest, ByRef errorMessage As String) As Boolean
        manifest = Nothing
        errorMessage = String.Empty
        Try
            ' Runs on the raw text before JObject.Parse.
            BridgeVoiceTurnPlanner.EnsureNoDuplicateProperties(json)
            Dim root = JObject.Parse(json)
            ' Key names are matched case-sensitively, so a "SchemaVersion" key fails here.
            RequireExact(root, New String() {"schemaVersion", "runtimeVersion", "assets"})
            ' A value of 2.0 is rejected because its token type is Float, not Integer.
            If root("schemaVersion") Is Nothing OrElse root("schemaVersion").Type <> JTokenType.Integer OrElse CInt(root("schemaVersion")) <> 2 Then Throw New FormatException("Неподдерживаемая схема manifest.")
            Dim runtimeVersion = RequiredString(root, "runtimeVersion")
            If runtimeVersion.Length = 0 Then Throw New FormatException("Не задана версия runtime.")
            Dim assetsJson = TryCast(root("assets"), JArray)
            If assetsJson Is Nothing Then Throw New FormatException("Неверный список assets.")
            Dim ids As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim paths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim assets As New List(Of BridgeVoiceRuntimeAsset)()
            For Each item In assetsJson
                Dim assetJson = TryCast(item, JObject)
                If assetJson Is Nothing Then Throw New FormatException("Неверная запись asset.")
                RequireExact(assetJson, New String() {"id", "url", "sha256", "bytes", "format", "relativePath", "extractTo"})
                Dim id = RequiredString(assetJson, "id")
                Dim url = RequiredString(assetJson, "url")
                Dim sha256 = RequiredString(assetJson, "sha256")
                Dim format = RequiredString(assetJson, "format")
                Dim relativePath = RequiredString(assetJson, "relativePath")
                Dim extractTo = RequiredString(assetJson, "extractTo")
                Dim bytes = assetJson("bytes")
                ' The size must be a JSON integer above zero: 0, -5 and 1.5 all fail.
                If bytes Is Nothing OrElse bytes.Type <> JTokenType.Integer OrElse CLng(bytes) <= 0 Then Throw New FormatException("Неверный размер asset.")
                Dim parsedUri As Uri = Nothing
                ' Relative URLs and schemes other than https, such as http or ftp, are refused.
                If Not Uri.TryCreate(url, UriKind.Absolute, parsedUri) OrElse parsedUri.Scheme <> Uri.UriSchemeHttps Then Throw New FormatException("Для asset разрешён только HTTPS.")
                If Not LowerHash.IsMatch(sha256) Then Throw New FormatException("Неверный SHA-256 asset.")
                If format <> "file" AndAlso format <> "zip" Then Throw New FormatException("Неизвестный формат asset.")
                ValidateRelativePath(relativePath)
                ' A "file" asset needs an empty extractTo, while a "zip" asset needs a valid
                ' relative extractTo.
                If format = "file" Then
                    If extractTo.Length <> 0 Then Throw New FormatException("Файл asset не должен распаковываться.")
                Else
                    ValidateRelativePath(extractTo)
                End If
                ' Ids are compared ignoring case, so "Voice" after "voice" fails, and an empty id
                ' fails with the same message.
                If id.Length = 0 OrElse Not ids.Add(id) Then Throw New FormatException("Повторяется id asset.")
                If Not paths.Add(relativePath) Then Throw New FormatException("Повторяется путь asset.")
                assets.Add(New BridgeVoiceRuntimeAsset(id, url, sha256, CLng(bytes), format, relativePath, extractTo))
            Next
            manifest = New BridgeVoiceRuntimeManifest(2, runtimeVersion, assets)
            Return True
        Catch ex As Exception
            ' Parse errors from Newtonsoft also land here, so manifest stays Nothing and a blank
            ' message gets replaced by a generic one.
            errorMessage = If(String.IsNullOrWhiteSpace(ex.Message), "Неверный manifest runtime.", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rejects empty values, non-ASCII characters, leading slashes or backslashes and drive
    ''' prefixes like "C:".
    ''' </summary>
    Private Shared Sub ValidateRelativePath(ByVal value As String)
        If String.IsNullOrEmpty(value) OrElse value.Any(Function(character) AscW(character) > 127) OrElse value.StartsWith("/", StringComparison.Ordinal) OrElse value.StartsWith("\", StringComparison.Ordinal) OrElse Regex.IsMatch(value, "^[A-Za-z]:") Then Throw New FormatException("Путь asset должен быть безопасным ASCII путём.")
        ' Backslashes become slashes first, so "a\..\b" is checked as "a/../b" and fails.
        Dim parts = value.Replace("\"c, "/"c).Split("/"c)
        ' Empty segments catch "a//b" and a trailing "dir/", while "models/voice.onnx" passes.
        If parts.Any(Function(part) part.Length = 0 OrElse part = "." OrElse part = "..") Then Throw New FormatException("Путь asset содержит небезопасный сегмент.")
    End Sub

    ''' <summary>
    ''' Missing keys and non-string tokens such as numbers or null both fail, naming the field in
    ''' the message.
    ''' </summary>
    Private Shared Function RequiredString(ByVal value As JObject, ByVal name As String) As String
        Dim token = value(name)
        If token Is Nothing OrElse token.Type <> JTokenType.String Then Throw New FormatException("Неверное поле " & name & ".")
        Return CStr(token)
    End Function

    Private Shared Sub RequireExact(ByVal value As JObject, ByVal names As IEnumerable(Of String))
        Dim expected As New HashSet(Of String)(names, StringComparer.Ordinal)
        Dim actual = value.Properties().Select(Function(item) item.Name).ToArray()
        ' Both the count and the membership of names must match, so one extra or one missing key
        ' fails.
        If actual.Length <> expected.Count OrElse actual.Any(Function(name) Not expected.Contains(name)) Then Throw New FormatException("Объект manifest содержит недопустимые поля.")
    End Sub
End Class
