' Keeps reusable bridge deck schemes as one JSON file per scheme in a caller-supplied directory,
' named by the trimmed scheme name. Save writes a validated clone stripped of fields tied to a
' particular drawing. Load reads a file back through the same contract check and geometry
' validation, and GetNames lists the stored schemes.
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json

Public NotInheritable Class BridgeDeckSchemeLibrary

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Lists top-level .json files by name without extension, sorted case-insensitively in the
    ''' current culture; a blank or missing directory gives an empty list, not an error.
    ''' </summary>
    Public Shared Function GetNames(directoryPath As String) As List(Of String)
        If String.IsNullOrWhiteSpace(directoryPath) OrElse Not Directory.Exists(directoryPath) Then
            Return New List(Of String)()
        End If

        Return Directory.GetFiles(directoryPath, "*.json", SearchOption.TopDirectoryOnly).
            Select(Function(filePath) Path.GetFileNameWithoutExtension(filePath)).
            OrderBy(Function(name) name, StringComparer.CurrentCultureIgnoreCase).
            ToList()
    End Function

    Public Shared Sub Save(directoryPath As String,
                           schemeName As String,
                           parameters As BridgeDeckParameters)
        ' The path is built and checked before validation and before the directory is created, so
        ' a bad name or bad parameters leave the disk untouched.
        Dim schemePath As String = GetSchemePath(directoryPath, schemeName)
        BridgeDeckGeometry.Validate(parameters)
        Directory.CreateDirectory(directoryPath)

        Dim schemeParameters As BridgeDeckParameters = BridgeDeckParametersStore.Clone(parameters)
        schemeParameters.Name = schemeName.Trim()
        ' Surface facets belong to the currently inserted block instance and
        ' must not bind a reusable scheme to one particular axis.
        schemeParameters.SurfacePatchHandle = 0
        schemeParameters.SurfacePointStart = 0
        schemeParameters.SurfacePointCount = 0
        schemeParameters.ClipContour.Clear()

        Dim payload As String = JsonConvert.SerializeObject(schemeParameters, Formatting.Indented)
        ' Indented UTF-8 without a byte order mark; an existing file for the same name is
        ' overwritten.
        File.WriteAllText(schemePath, payload, New UTF8Encoding(False))
    End Sub

    Public Shared Function Load(directoryPath As String,
                                schemeName As String) As BridgeDeckParameters
        Dim schemePath As String = GetSchemePath(directoryPath, schemeName)
        If Not File.Exists(schemePath) Then
            Throw New FileNotFoundException("Схема мостового полотна не найдена.", schemePath)
        End If

        Dim payload As String = File.ReadAllText(schemePath, Encoding.UTF8)
        BridgeDeckParametersStore.ValidateSerializedContract(payload)
        Dim parameters As BridgeDeckParameters = JsonConvert.DeserializeObject(Of BridgeDeckParameters)(payload)
        ' Surface fields are zeroed again on load so a loaded scheme carries no surface references
        ' whatever the file holds; ClipContour is kept as read.
        parameters.SurfacePatchHandle = 0
        parameters.SurfacePointStart = 0
        parameters.SurfacePointCount = 0
        BridgeDeckGeometry.Validate(parameters)
        Return parameters
    End Function

    Private Shared Function GetSchemePath(directoryPath As String,
                                          schemeName As String) As String
        If String.IsNullOrWhiteSpace(directoryPath) Then
            Throw New ArgumentException("Каталог библиотеки схем не задан.", NameOf(directoryPath))
        End If

        If String.IsNullOrWhiteSpace(schemeName) Then
            Throw New ArgumentException("Имя схемы не задано.", NameOf(schemeName))
        End If

        Dim name As String = schemeName.Trim()
        ' Path separators are among the invalid file-name characters, so the name maps to one file
        ' directly inside the directory; for example " Span A " becomes Span A.json.
        If name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then
            Throw New ArgumentException("Имя схемы содержит недопустимые символы.", NameOf(schemeName))
        End If

        Return Path.Combine(directoryPath, name & ".json")
    End Function
End Class
