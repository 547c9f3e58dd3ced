' Reads and writes working-drawing settings as a strict XML document. The root carries fixed
' version, unit and axis attributes, and holds exactly two children: a nested settings element
' built and parsed by ProjectionDrawingFileStore, then a PlanAnnotations leaf with five boolean
' flags. Save builds the tree, writes it to a uniquely named temporary file next to the target,
' reloads it through Load, and compares the result semantically with the input before moving it
' into place. Both read paths turn argument, format, overflow and invalid-operation failures into
' InvalidDataException, so bad content reaches callers as one exception type.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Linq

Namespace DrawingCore
    ''' <summary>Отдельное persistence-chunk прикладного чертежного формата .ibdrawing.</summary>
    Public NotInheritable Class WorkingDrawingFileStore
        ''' <summary>
        ''' The version attribute must equal this number exactly on read, so a file carrying any
        ''' other version is rejected rather than migrated.
        ''' </summary>
        Public Const CurrentVersion As Integer = 3

        ''' <summary>
        ''' Passed as MaxCharactersInDocument, so a document over 1,048,576 characters makes the
        ''' reader throw XmlException, which LoadXml reports as InvalidDataException.
        ''' </summary>
        Private Const MaximumCharacters As Long = 1024 * 1024

        ''' <summary>
        ''' The private constructor leaves only the shared members usable.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>Сохраняет атомарно только browser-independent settings рабочего чертежа.</summary>
        Public Shared Sub Save(ByVal path As String, ByVal settings As ProjectionDrawingSettings)
            If settings Is Nothing Then Throw New ArgumentNullException("settings")
            ' Unsupported settings are refused before any file is created, so an existing target
            ' file stays untouched.
            If Not settings.UsesLegacyViewDefaults Then Throw New InvalidOperationException("Формат .ibdrawing не сохраняет пользовательские настройки видов. Используйте формат .ibwork.")
            Dim xml = New XDocument(CreateDocumentElement(settings))
            SaveAtomically(path, xml, settings)
        End Sub

        ''' <summary>Читает XML-only файл рабочего чертежа со strict schema validation.</summary>
        Public Shared Function Load(ByVal path As String) As ProjectionDrawingSettings
            ' Called outside the Try, so file-system errors such as a missing file propagate
            ' unchanged instead of being wrapped as InvalidDataException.
            Dim xml = LoadXml(path)
            Try
                Return ReadDocumentElement(RequireRoot(xml))
            Catch ex As InvalidDataException
                Throw
            Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException OrElse TypeOf ex Is InvalidOperationException
                Throw New InvalidDataException("Файл рабочего чертежа имеет недопустимую структуру или значения.", ex)
            End Try
        End Function

        Friend Shared Function CreateDocumentElement(ByVal settings As ProjectionDrawingSettings) As XElement
            If settings Is Nothing Then Throw New ArgumentNullException("settings")
            ' The check is repeated because this Friend method can be called directly, without
            ' going through Save.
            If Not settings.UsesLegacyViewDefaults Then Throw New InvalidOperationException("Формат .ibdrawing не сохраняет пользовательские настройки видов. Используйте формат .ibwork.")
            Dim annotations = settings.PlanAnnotationOptions
            ' Names and child order here must match ReadDocumentElement, which demands exactly
            ' these two children in this order. Flags are written as lowercase "true" or "false",
            ' the only spellings ReadBoolean accepts.
            Return New XElement("WorkingDrawingSettings", New XAttribute("version", CurrentVersion), New XAttribute("modelUnits", "m"), New XAttribute("paperUnits", "mm"), New XAttribute("paperAxes", "x-right-y-down"), ProjectionDrawingFileStore.CreateSettingsElement(settings), New XElement("PlanAnnotations", New XAttribute("showBridgeAxis", BooleanValue(annotations.ShowBridgeAxis)), New XAttribute("showSupportAxes", BooleanValue(annotations.ShowSupportAxes)), New XAttribute("showSpanChain", BooleanValue(annotations.ShowSpanChain)), New XAttribute("showAxisLength", BooleanValue(annotations.ShowAxisLength)), New XAttribute("showSupportAxisElevations", BooleanValue(annotations.ShowSupportAxisElevations))))
        End Function

        Friend Shared Function ReadDocumentElement(ByVal root As XElement) As ProjectionDrawingSettings
            If root Is Nothing Then Throw New ArgumentNullException("root")
            Try
                ' The root is checked again because a caller inside the assembly can pass an
                ' element that never went through RequireRoot.
                If root.Name.NamespaceName.Length <> 0 OrElse Not String.Equals(root.Name.LocalName, "WorkingDrawingSettings", StringComparison.Ordinal) Then Throw SchemaError("Неожиданный корневой элемент.")
                ' This only fixes the set of attribute names; the next four calls pin each value,
                ' so version="2" passes here and fails on the following line.
                RequireAttributes(root, "version", "modelUnits", "paperUnits", "paperAxes")
                RequireAttribute(root, "version", CurrentVersion.ToString(CultureInfo.InvariantCulture))
                RequireAttribute(root, "modelUnits", "m")
                RequireAttribute(root, "paperUnits", "mm")
                RequireAttribute(root, "paperAxes", "x-right-y-down")
                Dim children = ElementChildren(root)
                ' Only local names are compared, because ElementChildren has already rejected any
                ' child that has a namespace.
                If children.Count <> 2 OrElse Not String.Equals(children(0).Name.LocalName, "ProjectionDrawingSettings", StringComparison.Ordinal) OrElse Not String.Equals(children(1).Name.LocalName, "PlanAnnotations", StringComparison.Ordinal) Then Throw SchemaError("Рабочий чертёж должен содержать настройки и параметры аннотаций.")
                Dim settings = ProjectionDrawingFileStore.ReadSettingsElement(children(0))
                Dim planElement = children(1)
                RequireAttributes(planElement, "showBridgeAxis", "showSupportAxes", "showSpanChain", "showAxisLength", "showSupportAxisElevations")
                RequireLeaf(planElement)
                Dim annotations = New ProjectionPlanAnnotationOptions(ReadBoolean(planElement, "showBridgeAxis"), ReadBoolean(planElement, "showSupportAxes"), ReadBoolean(planElement, "showSpanChain"), ReadBoolean(planElement, "showAxisLength"), ReadBoolean(planElement, "showSupportAxisElevations"))
                ' Everything is copied from the nested settings except the annotation options,
                ' which are replaced by the values read from PlanAnnotations.
                Return New ProjectionDrawingSettings(settings.Scope, settings.Kind, settings.SelectionMode, settings.References, settings.ScaleDenominator, settings.Origin, settings.ShowHiddenLines, settings.Style, settings.TitleFields, annotations, settings.Views, settings.HiddenPlanCategoryKeys, settings.PlanCategoryStyles)
            Catch ex As InvalidDataException
                Throw
            Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException OrElse TypeOf ex Is InvalidOperationException
                Throw New InvalidDataException("Файл рабочего чертежа имеет недопустимую структуру или значения.", ex)
            End Try
        End Function

        Private Shared Function LoadXml(ByVal path As String) As XDocument
            ValidatePath(path)
            ' With DTDs prohibited and no resolver, a DOCTYPE raises XmlException and no external
            ' resource is fetched.
            Dim settings = New XmlReaderSettings() With {.DtdProcessing = DtdProcessing.Prohibit, .XmlResolver = Nothing, .MaxCharactersInDocument = MaximumCharacters}
            Try
                Using stream = New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)
                    Using reader = XmlReader.Create(stream, settings)
                        Return XDocument.Load(reader, LoadOptions.None)
                    End Using
                End Using
            Catch ex As XmlException
                ' Only parse failures are translated; I/O errors from opening the stream propagate
                ' as they are.
                Throw New InvalidDataException("Файл содержит недопустимый XML.", ex)
            End Try
        End Function

        Private Shared Sub SaveAtomically(ByVal path As String, ByVal xml As XDocument, ByVal expected As ProjectionDrawingSettings)
            ValidatePath(path)
            ' Resolving the full path lets a relative path yield its directory. Keeping the
            ' temporary file in that directory puts it on the same volume as the target, which
            ' File.Replace needs.
            Dim fullPath = Global.System.IO.Path.GetFullPath(path)
            Dim directory = Global.System.IO.Path.GetDirectoryName(fullPath)
            If String.IsNullOrEmpty(directory) OrElse Not Global.System.IO.Directory.Exists(directory) Then Throw New DirectoryNotFoundException("Каталог файла рабочего чертежа не найден.")
            ' For "plan.ibdrawing" this gives "plan.ibdrawing.<32 hex digits>.tmp".
            ' FileMode.CreateNew below throws instead of overwriting if that name already exists.
            Dim temporaryPath = Global.System.IO.Path.Combine(directory, Global.System.IO.Path.GetFileName(fullPath) & "." & Guid.NewGuid().ToString("N") & ".tmp")
            Try
                ' Writes UTF-8 without a byte-order mark, indented, with every newline written as
                ' LF.
                Dim settings = New XmlWriterSettings() With {.Encoding = New UTF8Encoding(False), .Indent = True, .NewLineChars = vbLf, .NewLineHandling = NewLineHandling.Replace}
                Using stream = New FileStream(temporaryPath, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                    Using writer = XmlWriter.Create(stream, settings)
                        xml.Save(writer)
                        writer.Flush()
                        ' Flush(True) asks the OS to push the bytes to disk before the file is
                        ' verified and swapped in.
                        stream.Flush(True)
                    End Using
                End Using
                ' The temporary file is read back through the full Load path, so anything Load
                ' would reject makes Save fail while the target is still unchanged.
                If Not Load(temporaryPath).SemanticallyEquals(expected) Then Throw New InvalidDataException("Проверка записанного рабочего чертежа не пройдена.")
                ' File.Replace is used when the target exists, with no backup file because the
                ' third argument is Nothing; otherwise the file is simply moved into place.
                If Global.System.IO.File.Exists(fullPath) Then
                    Global.System.IO.File.Replace(temporaryPath, fullPath, Nothing)
                Else
                    Global.System.IO.File.Move(temporaryPath, fullPath)
                End If
            Finally
                ' After a successful replace or move the temporary file is gone, so this only
                ' removes leftovers from a failed write, verification or swap.
                If Global.System.IO.File.Exists(temporaryPath) Then Global.System.IO.File.Delete(temporaryPath)
            End Try
        End Sub

        Private Shared Function RequireRoot(ByVal xml As XDocument) As XElement
            If xml.Root Is Nothing OrElse xml.Root.Name.NamespaceName.Length <> 0 OrElse Not String.Equals(xml.Root.Name.LocalName, "WorkingDrawingSettings", StringComparison.Ordinal) Then Throw SchemaError("Неожиданный корневой элемент.")
            ' At document level only blank text may sit beside the root; comments, processing
            ' instructions and other text are rejected.
            For Each node In xml.Nodes()
                If Object.ReferenceEquals(node, xml.Root) Then Continue For
                Dim text = TryCast(node, XText)
                If text Is Nothing OrElse Not String.IsNullOrWhiteSpace(text.Value) Then Throw SchemaError("Документ содержит неизвестный узел.")
            Next
            Return xml.Root
        End Function

        ''' <summary>
        ''' Returns the child elements in document order. Blank text between them is allowed; any
        ''' other node, or non-blank text, is a schema error.
        ''' </summary>
        Private Shared Function ElementChildren(ByVal element As XElement) As List(Of XElement)
            Dim result = New List(Of XElement)()
            For Each node In element.Nodes()
                Dim child = TryCast(node, XElement)
                If child IsNot Nothing Then
                    If child.Name.NamespaceName.Length <> 0 Then Throw SchemaError("Пространства имён не поддерживаются.")
                    result.Add(child)
                Else
                    Dim text = TryCast(node, XText)
                    If text Is Nothing OrElse Not String.IsNullOrWhiteSpace(text.Value) Then Throw SchemaError("Контейнер содержит недопустимый узел или текст.")
                End If
            Next
            Return result
        End Function

        Private Shared Sub RequireAttributes(ByVal element As XElement, ByVal ParamArray names() As String)
            Dim expected = New HashSet(Of String)(names, StringComparer.Ordinal)
            For Each attribute In element.Attributes()
                ' Remove returns False for a name that is not expected, which rejects it.
                ' Namespace declarations and namespaced attributes are refused outright.
                If attribute.IsNamespaceDeclaration OrElse attribute.Name.NamespaceName.Length <> 0 OrElse Not expected.Remove(attribute.Name.LocalName) Then Throw SchemaError("Неизвестный или повторяющийся атрибут.")
            Next
            ' Any name still left in the set was not present on the element.
            If expected.Count <> 0 Then Throw SchemaError("Отсутствует обязательный атрибут.")
        End Sub

        Private Shared Sub RequireAttribute(ByVal element As XElement, ByVal name As String, ByVal value As String)
            ' CStr of a missing attribute gives Nothing, which never equals the expected value, so
            ' an absent attribute fails here as well.
            If Not String.Equals(CStr(element.Attribute(name)), value, StringComparison.Ordinal) Then Throw SchemaError("Неподдерживаемое значение атрибута " & name & ".")
        End Sub

        Private Shared Sub RequireLeaf(ByVal element As XElement)
            For Each node In element.Nodes()
                Dim text = TryCast(node, XText)
                If text Is Nothing OrElse Not String.IsNullOrWhiteSpace(text.Value) Then Throw SchemaError("Элемент не должен содержать текст или дочерние узлы.")
            Next
        End Sub

        Private Shared Function ReadBoolean(ByVal element As XElement, ByVal name As String) As Boolean
            ' The match is exact and case-sensitive, so "True", "1" or a value with surrounding
            ' spaces is rejected.
            Select Case CStr(element.Attribute(name))
                Case "true" : Return True
                Case "false" : Return False
                Case Else : Throw SchemaError("Недопустимое логическое значение.")
            End Select
        End Function

        Private Shared Function BooleanValue(ByVal value As Boolean) As String
            Return If(value, "true", "false")
        End Function

        Private Shared Sub ValidatePath(ByVal path As String)
            ' Only null or blank paths are caught here; other invalid paths fail later in Path or
            ' FileStream with their own exceptions.
            If String.IsNullOrWhiteSpace(path) Then Throw New ArgumentException("Не указан путь к файлу.", "path")
        End Sub

        ''' <summary>
        ''' Returns the exception instead of throwing it, so call sites read "Throw
        ''' SchemaError(...)" and the control flow stays visible.
        ''' </summary>
        Private Shared Function SchemaError(ByVal message As String) As InvalidDataException
            Return New InvalidDataException(message)
        End Function
    End Class
End Namespace
