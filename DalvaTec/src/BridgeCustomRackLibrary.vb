' Stores rack definitions as one indented JSON file per rack name, in a given folder or by default
' a per-user local application data folder. Load and Save both map names to paths through
' DefinitionPath. ListNames returns file names without extension, which are the trimmed,
' character-replaced names, and passing such a name back to Load finds the same file. Both Load
' and Save run BridgeCustomRackGeometry.Validate on the definition.
Imports System.IO
Imports Newtonsoft.Json

Public NotInheritable Class BridgeCustomRackLibrary
    Private Sub New()
    End Sub

    Public Shared ReadOnly Property DefaultRoot As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Mirobex", "RackLibrary")
        End Get
    End Property

    Public Shared Function ListNames(Optional root As String = Nothing) As String()
        Dim folder As String = If(String.IsNullOrWhiteSpace(root), DefaultRoot, root)
        ' A missing folder gives an empty list rather than an error, so listing works before
        ' anything has been saved.
        If Not Directory.Exists(folder) Then Return Array.Empty(Of String)()

        ' Names are sorted case-insensitively using the current culture.
        Return Directory.GetFiles(folder, "*.json").
            Select(AddressOf Path.GetFileNameWithoutExtension).
            OrderBy(Function(name) name, StringComparer.CurrentCultureIgnoreCase).
            ToArray()
    End Function

    Public Shared Function Load(name As String, Optional root As String = Nothing) As BridgeCustomRackDefinition
        ' A missing file makes File.ReadAllText throw. Validation runs before the definition is
        ' returned.
        Dim definition As BridgeCustomRackDefinition = JsonConvert.DeserializeObject(Of BridgeCustomRackDefinition)(File.ReadAllText(DefinitionPath(name, root)))
        BridgeCustomRackGeometry.Validate(definition)
        Return definition
    End Function

    Public Shared Function Save(definition As BridgeCustomRackDefinition, Optional root As String = Nothing) As String
        BridgeCustomRackGeometry.Validate(definition)
        ' The name check comes after validation, so a definition that fails both reports the
        ' validation error.
        If String.IsNullOrWhiteSpace(definition.Name) Then Throw New ArgumentException("Укажите имя стойки.", NameOf(definition))

        Dim folder As String = If(String.IsNullOrWhiteSpace(root), DefaultRoot, root)
        Directory.CreateDirectory(folder)
        Dim targetPath As String = DefinitionPath(definition.Name, folder)
        ' The temporary file sits in the target folder with a unique GUID suffix, so concurrent
        ' saves never share a temp file and the final Replace or Move stays within one folder.
        Dim temporaryPath As String = Path.Combine(folder, "." & Path.GetFileName(targetPath) & "." & Guid.NewGuid().ToString("N") & ".tmp")
        Try
            File.WriteAllText(temporaryPath, JsonConvert.SerializeObject(definition, Formatting.Indented))
            ' File.Move fails when the destination exists, so an existing file is swapped in with
            ' File.Replace instead.
            If File.Exists(targetPath) Then
                File.Replace(temporaryPath, targetPath, Nothing)
            Else
                File.Move(temporaryPath, targetPath)
            End If
        Finally
            ' After a successful Replace or Move the temp file is gone; this only removes a
            ' leftover from a failed write.
            If File.Exists(temporaryPath) Then File.Delete(temporaryPath)
        End Try
        Return targetPath
    End Function

    Private Shared Function DefinitionPath(name As String, root As String) As String
        If String.IsNullOrWhiteSpace(name) Then Throw New ArgumentException("Имя стойки не задано.", NameOf(name))
        Dim folder As String = If(String.IsNullOrWhiteSpace(root), DefaultRoot, root)
        ' Trims the name and turns each invalid file-name character into an underscore, so " A/B "
        ' becomes "A_B.json". Names that differ only in such characters share one file.
        Dim safeName As String = String.Concat(name.Trim().Select(Function(ch) If(Path.GetInvalidFileNameChars().Contains(ch), "_"c, ch)))
        Return Path.Combine(folder, safeName & ".json")
    End Function
End Class
