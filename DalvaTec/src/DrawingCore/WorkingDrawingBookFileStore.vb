' Writes a book of drawing sheets to a strict, versioned XML format and reads it back, rejecting
' anything outside the expected shape. Save checks the definition, CreateDocumentElement builds
' the tree, and SaveAtomically writes a temporary file, reloads it through Load and compares it
' with the definition before it replaces the target. Load reads with DTDs prohibited and a size
' cap, checks the document level, then ReadDocumentElement walks Sheets, each holding
' TitleMetadata then WorkingDrawingSettings, and hands each sheet's settings to
' WorkingDrawingFileStore. XML, argument, format, overflow and invalid-operation errors raised
' while loading all surface as InvalidDataException.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Linq

Namespace DrawingCore

Public NotInheritable Class WorkingDrawingBookFileStore
    ''' <summary>
    ''' Written as the root version attribute and required verbatim on read, so a file carrying any
    ''' other number, older or newer, is rejected.
    ''' </summary>
    Public Const CurrentVersion As Integer = 4
    ''' <summary>
    ''' 64 * 1024 * 1024 = 67,108,864 characters; a larger document makes the reader throw
    ''' XmlException, which Load turns into InvalidDataException.
    ''' </summary>
    Private Const MaximumCharacters As Long = 64L * 1024L * 1024L
    ''' <summary>
    ''' The complete attribute set of TitleMetadata; ReadMetadata passes it to RequireAttributes, so
    ''' any extra or missing name fails, while order does not matter.
    ''' </summary>
    Private Shared ReadOnly MetadataNames() As String = {
        "projectName", "objectName", "stage", "developedBy", "checkedBy",
        "normControl", "approvedBy", "dateText", "inventoryNumber"}

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The two unsupported-content checks run before anything touches disk, so a rejected
    ''' definition leaves an existing file unchanged; a null definition fails before the path is
    ''' checked.
    ''' </summary>
    Public Shared Sub Save(path As String, definition As WorkingDrawingBookDefinition)
        If definition Is Nothing Then Throw New ArgumentNullException(NameOf(definition))
        If definition.Pages.Any(Function(page) Not page.Settings.UsesLegacyViewDefaults) Then
            Throw New InvalidOperationException($"Формат .ibbook не сохраняет пользовательские настройки видов. Используйте формат .ibwork.")
        End If
        ValidatePath(path)
        If definition.Pages.Any(Function(page) Not page.Annotations.IsDefault) Then
            Throw New InvalidOperationException($"Формат .ibbook версии {CurrentVersion} не поддерживает пользовательские проекционные аннотации.")
        End If
        Dim xml As New XDocument(New Object() {CreateDocumentElement(definition)})
        SaveAtomically(path, xml, definition)
    End Sub

    ''' <summary>
    ''' Repeats Save's content checks so callers that embed the book element elsewhere get the same
    ''' limits.
    ''' </summary>
    Friend Shared Function CreateDocumentElement(definition As WorkingDrawingBookDefinition) As XElement
        If definition Is Nothing Then Throw New ArgumentNullException(NameOf(definition))
        If definition.Pages.Any(Function(page) Not page.Settings.UsesLegacyViewDefaults) Then
            Throw New InvalidOperationException($"Формат .ibbook не сохраняет пользовательские настройки видов. Используйте формат .ibwork.")
        End If
        If definition.Pages.Any(Function(page) Not page.Annotations.IsDefault) Then
            Throw New InvalidOperationException($"Формат .ibbook версии {CurrentVersion} не поддерживает пользовательские проекционные аннотации.")
        End If
        Dim sheets As New XElement("Sheets")
        For Each page In definition.Pages
            Dim pageElement As New XElement("Sheet",
                New XAttribute("id", page.Id),
                New XAttribute("name", page.Name),
                New XAttribute("format", page.PageFormat.Kind.ToString()),
                New XAttribute("orientation", page.PageFormat.Orientation.ToString()),
                New XAttribute("titleProfile", page.TitleProfile.ToString()))
            ' ReadDocumentElement requires columns and rows exactly when format is A4Modules and
            ' rejects them otherwise, so this condition must match the reader's.
            If page.PageFormat.Kind = SheetFormatKind.A4Modules Then
                pageElement.Add(New XAttribute("columns", page.PageFormat.Columns.Value))
                pageElement.Add(New XAttribute("rows", page.PageFormat.Rows.Value))
            End If
            ' The reader expects exactly these two children in this order: TitleMetadata first,
            ' settings second.
            pageElement.Add(MetadataElement(page.TitleMetadata))
            pageElement.Add(WorkingDrawingFileStore.CreateDocumentElement(page.Settings))
            sheets.Add(pageElement)
        Next
        ' These root values are fixed strings that ReadDocumentElement compares by exact equality.
        Return New XElement("WorkingDrawingBook",
            New XAttribute("version", CurrentVersion),
            New XAttribute("modelUnits", "m"),
            New XAttribute("paperUnits", "mm"),
            New XAttribute("paperAxes", "x-right-y-down"),
            sheets)
    End Function

    Public Shared Function Load(path As String) As WorkingDrawingBookDefinition
        ValidatePath(path)
        Try
            ' Prohibiting DTDs and clearing the resolver keeps the reader from expanding entities
            ' or fetching external resources.
            Dim settings As New XmlReaderSettings With {
                .DtdProcessing = DtdProcessing.Prohibit,
                .XmlResolver = Nothing,
                .MaxCharactersInDocument = MaximumCharacters}
            Dim xml As XDocument
            Using stream As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read),
                      reader As XmlReader = XmlReader.Create(stream, settings)
                xml = XDocument.Load(reader, LoadOptions.None)
            End Using
            Return ReadDocumentElement(RequireRoot(xml))
        Catch ex As InvalidDataException
            Throw
        Catch ex As XmlException
            Throw New InvalidDataException("Файл комплекта содержит недопустимый XML.", ex)
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is FormatException OrElse
                TypeOf ex Is OverflowException OrElse TypeOf ex Is InvalidOperationException
            Throw New InvalidDataException("Файл комплекта имеет недопустимую структуру или значения.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Rechecks the root name itself because Friend callers can pass an element without going
    ''' through RequireRoot.
    ''' </summary>
    Friend Shared Function ReadDocumentElement(root As XElement) As WorkingDrawingBookDefinition
        If root Is Nothing Then Throw New ArgumentNullException(NameOf(root))
        If root.Name.NamespaceName.Length <> 0 OrElse root.Name.LocalName <> "WorkingDrawingBook" Then Throw SchemaError("Неожиданный корневой элемент.")
        RequireAttributes(root, "version", "modelUnits", "paperUnits", "paperAxes")
        RequireValue(root, "version", CurrentVersion.ToString(CultureInfo.InvariantCulture))
        RequireValue(root, "modelUnits", "m")
        RequireValue(root, "paperUnits", "mm")
        RequireValue(root, "paperAxes", "x-right-y-down")
        ' Whitespace between elements is allowed; comments, processing instructions and namespaced
        ' elements are rejected by BookChildren.
        Dim children = BookChildren(root)
        If children.Count <> 1 OrElse children(0).Name.LocalName <> "Sheets" Then Throw SchemaError("Комплект должен содержать один контейнер Sheets.")
        Dim sheetsElement = children(0)
        ' With no names given, Sheets must carry no attributes at all.
        RequireAttributes(sheetsElement)
        Dim pages As New List(Of WorkingDrawingPageDefinition)()
        ' An empty Sheets element yields an empty page list passed straight to the book
        ' constructor.
        For Each pageElement In BookChildren(sheetsElement)
            If pageElement.Name.LocalName <> "Sheet" Then Throw SchemaError("Неизвестный элемент в Sheets.")
            ' Format is parsed first because it decides which attribute set the sheet must have; a
            ' missing attribute gives Nothing, which fails TryParse and raises a schema error.
            Dim formatKind As SheetFormatKind = ParseEnum(Of SheetFormatKind)(CStr(pageElement.Attribute("format")), "format")
            If formatKind = SheetFormatKind.A4Modules Then
                RequireAttributes(pageElement, "id", "name", "format", "orientation", "titleProfile", "columns", "rows")
            Else
                RequireAttributes(pageElement, "id", "name", "format", "orientation", "titleProfile")
            End If
            Dim pageChildren = BookChildren(pageElement)
            ' The child names are checked before any parsing, so the indexes 0 and 1 used below
            ' are known to be metadata and settings.
            If pageChildren.Count <> 2 OrElse pageChildren(0).Name.LocalName <> "TitleMetadata" OrElse
                    pageChildren(1).Name.LocalName <> "WorkingDrawingSettings" Then Throw SchemaError("Лист должен содержать TitleMetadata и WorkingDrawingSettings в заданном порядке.")
            Dim orientation As SheetOrientation = ParseEnum(Of SheetOrientation)(CStr(pageElement.Attribute("orientation")), "orientation")
            Dim titleProfile As SheetTitleProfile = ParseEnum(Of SheetTitleProfile)(CStr(pageElement.Attribute("titleProfile")), "titleProfile")
            Dim pageFormat As SheetPageFormat
            If formatKind = SheetFormatKind.A4Modules Then
                ' Counts go through ParseInteger, so "+2", " 2" or "-1" are rejected before
                ' CreateA4Modules sees them.
                pageFormat = SheetPageFormat.CreateA4Modules(
                    orientation,
                    ParseInteger(CStr(pageElement.Attribute("columns")), "columns"),
                    ParseInteger(CStr(pageElement.Attribute("rows")), "rows"))
            Else
                pageFormat = New SheetPageFormat(formatKind, orientation)
            End If
            ' Id and name are taken as raw strings; nothing here checks that ids are unique across
            ' sheets.
            pages.Add(New WorkingDrawingPageDefinition(
                CStr(pageElement.Attribute("id")),
                CStr(pageElement.Attribute("name")),
                WorkingDrawingFileStore.ReadDocumentElement(pageChildren(1)),
                pageFormat,
                titleProfile,
                ReadMetadata(pageChildren(0))))
        Next
        Return New WorkingDrawingBookDefinition(pages)
    End Function

    Private Shared Function MetadataElement(value As SheetTitleMetadata) As XElement
        Return New XElement("TitleMetadata",
            New XAttribute("projectName", value.ProjectName),
            New XAttribute("objectName", value.ObjectName),
            New XAttribute("stage", value.Stage),
            New XAttribute("developedBy", value.DevelopedBy),
            New XAttribute("checkedBy", value.CheckedBy),
            New XAttribute("normControl", value.NormControl),
            New XAttribute("approvedBy", value.ApprovedBy),
            New XAttribute("dateText", value.DateText),
            New XAttribute("inventoryNumber", value.InventoryNumber))
    End Function

    ''' <summary>
    ''' Metadata lives only in attributes; a child element of any kind is a schema error.
    ''' </summary>
    Private Shared Function ReadMetadata(element As XElement) As SheetTitleMetadata
        RequireAttributes(element, MetadataNames)
        If BookChildren(element).Count <> 0 Then Throw SchemaError("TitleMetadata не должен содержать дочерние элементы.")
        Return New SheetTitleMetadata(
            CStr(element.Attribute("projectName")),
            CStr(element.Attribute("objectName")),
            CStr(element.Attribute("stage")),
            CStr(element.Attribute("developedBy")),
            CStr(element.Attribute("checkedBy")),
            CStr(element.Attribute("normControl")),
            CStr(element.Attribute("approvedBy")),
            CStr(element.Attribute("dateText")),
            CStr(element.Attribute("inventoryNumber")))
    End Function

    ''' <summary>
    ''' At document level only the root element and whitespace text are accepted, so a comment or
    ''' processing instruction before or after the root fails.
    ''' </summary>
    Private Shared Function RequireRoot(xml As XDocument) As XElement
        If xml.Root Is Nothing OrElse xml.Root.Name.NamespaceName.Length <> 0 OrElse
                xml.Root.Name.LocalName <> "WorkingDrawingBook" Then Throw SchemaError("Неожиданный корневой элемент.")
        For Each node As XNode In xml.Nodes()
            If node IsNot xml.Root Then
                Dim text = TryCast(node, XText)
                If text Is Nothing OrElse Not String.IsNullOrWhiteSpace(text.Value) Then Throw SchemaError("Неизвестный узел документа.")
            End If
        Next
        Return xml.Root
    End Function

    ''' <summary>
    ''' Returns child elements in document order after filtering out whitespace-only text; any other
    ''' node, including text with visible characters, aborts the read.
    ''' </summary>
    Private Shared Function BookChildren(element As XElement) As List(Of XElement)
        Dim result As New List(Of XElement)()
        For Each node As XNode In element.Nodes()
            Dim child = TryCast(node, XElement)
            If child IsNot Nothing Then
                If child.Name.NamespaceName.Length <> 0 Then Throw SchemaError("Пространства имён не поддерживаются.")
                result.Add(child)
            Else
                Dim text = TryCast(node, XText)
                If text Is Nothing OrElse Not String.IsNullOrWhiteSpace(text.Value) Then Throw SchemaError("Недопустимый текстовый узел.")
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Each attribute must remove one entry from the required set. For example, a Sheet with format
    ''' A4 that also has columns="2" fails, because "columns" is not in its set and Remove returns
    ''' False. Any entries still left at the end mean a required attribute is missing. Namespace
    ''' declarations count as unknown, so xmlns on a checked element fails too.
    ''' </summary>
    Private Shared Sub RequireAttributes(element As XElement, ParamArray names() As String)
        Dim required As New HashSet(Of String)(names, StringComparer.Ordinal)
        For Each attribute As XAttribute In element.Attributes()
            If attribute.IsNamespaceDeclaration OrElse attribute.Name.NamespaceName.Length <> 0 OrElse
                    Not required.Remove(attribute.Name.LocalName) Then Throw SchemaError("Неизвестный или повторяющийся атрибут.")
        Next
        If required.Count <> 0 Then Throw SchemaError("Отсутствует обязательный атрибут.")
    End Sub

    ''' <summary>
    ''' Ordinal string comparison: version "04" does not match "4", and a missing attribute
    ''' (Nothing) does not match either.
    ''' </summary>
    Private Shared Sub RequireValue(element As XElement, name As String, expected As String)
        If CStr(element.Attribute(name)) <> expected Then Throw SchemaError($"Неподдерживаемое значение {name}.")
    End Sub

    ''' <summary>
    ''' NumberStyles.None accepts digits only, with no sign, whitespace or separators; "2147483648"
    ''' overflows, so TryParse returns False and a schema error follows.
    ''' </summary>
    Private Shared Function ParseInteger(value As String, name As String) As Integer
        Dim result As Integer
        If Not Integer.TryParse(value, NumberStyles.None, CultureInfo.InvariantCulture, result) Then
            Throw SchemaError($"Атрибут {name} должен быть целым числом.")
        End If
        Return result
    End Function

    ''' <summary>
    ''' Parsing is case-sensitive, and IsDefined rejects numeric strings such as "99" that TryParse
    ''' would otherwise turn into an undeclared value.
    ''' </summary>
    Private Shared Function ParseEnum(Of T As Structure)(value As String, name As String) As T
        Dim result As New T
        If Not [Enum].TryParse(Of T)(value, False, result) OrElse Not [Enum].IsDefined(GetType(T), result) Then
            Throw SchemaError($"Недопустимое значение {name}.")
        End If
        Return result
    End Function

    Private Shared Sub SaveAtomically(filePath As String, xml As XDocument, expected As WorkingDrawingBookDefinition)
        Dim targetPath = Path.GetFullPath(filePath)
        Dim directoryPath = Path.GetDirectoryName(targetPath)
        If String.IsNullOrEmpty(directoryPath) OrElse Not Directory.Exists(directoryPath) Then Throw New DirectoryNotFoundException("Каталог файла комплекта не найден.")
        ' The temporary file sits in the target's own directory so Replace or Move stays on one
        ' volume, and its random name with CreateNew keeps it from overwriting an existing file.
        Dim temporaryPath = Path.Combine(directoryPath, Path.GetFileName(targetPath) & "." & Guid.NewGuid().ToString("N") & ".tmp")
        Try
            ' UTF-8 without a byte order mark and LF line endings, so the same definition always
            ' produces the same bytes.
            Dim settings As New XmlWriterSettings With {
                .Encoding = New UTF8Encoding(False),
                .Indent = True,
                .NewLineChars = vbLf,
                .NewLineHandling = NewLineHandling.Replace}
            Using stream As New FileStream(temporaryPath, FileMode.CreateNew, FileAccess.Write, FileShare.None),
                      writer As XmlWriter = XmlWriter.Create(stream, settings)
                xml.Save(writer)
                writer.Flush()
                ' Flush(True) pushes the data to disk before the file is re-read and swapped in.
                stream.Flush(True)
            End Using
            ' The written file is reloaded through the full Load path and compared with the
            ' definition; on a mismatch the target is left untouched.
            If Not Load(temporaryPath).SemanticallyEquals(expected) Then
                Throw New InvalidDataException("Проверка записанного комплекта не пройдена.")
            End If
            ' File.Replace needs an existing target, so a first save uses Move instead; no backup
            ' copy is kept.
            If File.Exists(targetPath) Then
                File.Replace(temporaryPath, targetPath, Nothing)
            Else
                File.Move(temporaryPath, targetPath)
            End If
        Finally
            ' After a successful swap the temporary file is gone, so this only removes leftovers
            ' from a failure.
            If File.Exists(temporaryPath) Then File.Delete(temporaryPath)
        End Try
    End Sub

    ''' <summary>
    ''' Only rejects null, empty or blank paths; existence and directory checks happen later in Load
    ''' and SaveAtomically.
    ''' </summary>
    Private Shared Sub ValidatePath(path As String)
        If String.IsNullOrWhiteSpace(path) Then Throw New ArgumentException("Не указан путь к файлу.", NameOf(path))
    End Sub

    ''' <summary>
    ''' Returns rather than throws, so callers write Throw SchemaError(...) and the throw site stays
    ''' visible.
    ''' </summary>
    Private Shared Function SchemaError(message As String) As InvalidDataException
        Return New InvalidDataException(message)
    End Function

End Class

End Namespace
