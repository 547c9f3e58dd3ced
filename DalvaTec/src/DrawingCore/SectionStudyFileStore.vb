' Saves a section study as XML and reads it back under strict validation. Save builds the tree
' with CreateXml and writes it through SaveAtomically, which reloads the written temp file with
' Load and replaces the target only if the result equals the document. Load reads the file through
' LoadXml, then walks the tree with the Require helpers. These reject any unknown, duplicate or
' missing attribute or child, and any non-whitespace text, before domain objects are built. Style
' elements go through CubeDrawingFileStore in both directions, and schema and value failures
' surface as InvalidDataException.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Linq

Namespace DrawingCore
''' <summary>
''' Versioned XML persistence for an authored section study.  The file stores semantic
''' problem data only; derived section results, macros, and sheet vectors are reproducible.
''' </summary>
Public NotInheritable Class SectionStudyFileStore

    ''' <summary>
    ''' Load compares the version attribute to this exact text, so changing the constant makes files
    ''' written with the old value fail to load.
    ''' </summary>
    Public Const CurrentVersion As Integer = 1
    ''' <summary>
    ''' Passed to the XmlReader: a file longer than 65536 characters raises XmlException, which
    ''' LoadXml turns into InvalidDataException.
    ''' </summary>
    Private Const MaximumCharacters As Long = 65536L

    ''' <summary>
    ''' Every member is Shared, so a private constructor keeps the class from being instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' A null document throws before any file work. The verifier runs the same Load that readers
    ''' use, so a document that cannot survive a round trip never replaces an existing file.
    ''' </summary>
    Public Shared Sub Save(path As String, document As SectionStudyDocument)
        If document Is Nothing Then Throw New ArgumentNullException(NameOf(document))
        SaveAtomically(path, CreateXml(document), Function(candidate) SectionStudyFileStore.Load(candidate).SemanticallyEquals(document))
    End Sub

    ''' <summary>
    ''' LoadXml runs outside the Try, so a missing file or other I/O failure propagates as-is rather
    ''' than being wrapped.
    ''' </summary>
    Public Shared Function Load(path As String) As SectionStudyDocument
        Dim xml = LoadXml(path)
        Try
            Dim root = RequireRoot(xml, "SectionStudyDocument")
            RequireAttributes(root, "version", "modelUnits")
            ' The check is a plain string comparison: "01" or "1.0" fails even though they mean
            ' one.
            RequireAttribute(root, "version", CurrentVersion.ToString(CultureInfo.InvariantCulture))
            RequireAttribute(root, "modelUnits", "m")
            ' Child order is free, but each of the five names must appear exactly once.
            RequireChildren(root, "Assembly", "Plane", "View", "Displays", "Style")

            Dim assemblyElement = root.Element("Assembly")
            ' With no expected names, any attribute on Assembly is rejected.
            RequireAttributes(assemblyElement)
            ' Whitespace between Element children is allowed, and comments are not checked here.
            RejectNonElementText(assemblyElement)
            Dim elements As New List(Of AxisAlignedBoxElement)
            For Each element In assemblyElement.Elements()
                ' XName.Get with a bare local name means an Element in any namespace also counts
                ' as unknown.
                If element.Name <> XName.Get("Element") Then Throw SchemaError("Неизвестный элемент сборки.")
                RequireAttributes(element, "id", "name", "minX", "minY", "minZ", "maxX", "maxY", "maxZ")
                RequireLeaf(element)
                ' Ids and names are taken verbatim; any ArgumentException, FormatException or
                ' OverflowException raised by the constructors is wrapped by the catch below.
                elements.Add(New AxisAlignedBoxElement(CStr(element.Attribute("id")), CStr(element.Attribute("name")), New ModelPoint3(ReadDouble(element, "minX"), ReadDouble(element, "minY"), ReadDouble(element, "minZ")), New ModelPoint3(ReadDouble(element, "maxX"), ReadDouble(element, "maxY"), ReadDouble(element, "maxZ"))))
            Next
            Dim assembly As New CuboidAssemblyModel(elements)

            Dim planeElement = root.Element("Plane")
            RequireAttributes(planeElement, "axis", "coordinate", "direction")
            RequireLeaf(planeElement)
            ' The axis and direction text must match the enum member names that CreateXml writes
            ' with ToString.
            Dim plane As New OrthogonalSectionPlane(ParseAxis(CStr(planeElement.Attribute("axis"))), ReadDouble(planeElement, "coordinate"), ParseDirection(CStr(planeElement.Attribute("direction"))))

            Dim viewElement = root.Element("View")
            RequireAttributes(viewElement, "mode")
            RequireLeaf(viewElement)
            Dim viewMode = ParseViewMode(CStr(viewElement.Attribute("mode")))

            Dim displaysElement = root.Element("Displays")
            RequireAttributes(displaysElement)
            RejectNonElementText(displaysElement)
            Dim displays As New List(Of SectionElementDisplay)
            For Each display In displaysElement.Elements()
                If display.Name <> XName.Get("Display") Then Throw SchemaError("Неизвестный элемент отображения.")
                RequireAttributes(display, "elementId", "includeInSectionView", "allowSectionCut")
                RequireLeaf(display)
                ' Display entries are not matched against assembly element ids at this point.
                displays.Add(New SectionElementDisplay(CStr(display.Attribute("elementId")), ReadBoolean(display, "includeInSectionView"), ReadBoolean(display, "allowSectionCut")))
            Next

            ' Validation of the Style subtree is left to CubeDrawingFileStore.ReadStyle.
            Dim style = CubeDrawingFileStore.ReadStyle(root.Element("Style"))
            Return New SectionStudyDocument(assembly, plane, viewMode, displays, style)
        Catch ex As InvalidDataException
            Throw
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
            Throw New InvalidDataException("Файл исследования сечения имеет недопустимую структуру или значения.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Numbers go through Number, so Load reparses exactly the same double values, and the semantic
    ''' check in Save depends on that.
    ''' </summary>
    Private Shared Function CreateXml(document As SectionStudyDocument) As XDocument
        Dim assembly = New XElement("Assembly")
        For Each element In document.Assembly.Elements
            assembly.Add(New XElement("Element",
                                      New XAttribute("id", element.Id),
                                      New XAttribute("name", element.Name),
                                      New XAttribute("minX", Number(element.MinPoint.X)),
                                      New XAttribute("minY", Number(element.MinPoint.Y)),
                                      New XAttribute("minZ", Number(element.MinPoint.Z)),
                                      New XAttribute("maxX", Number(element.MaxPoint.X)),
                                      New XAttribute("maxY", Number(element.MaxPoint.Y)),
                                      New XAttribute("maxZ", Number(element.MaxPoint.Z))))
        Next

        Dim displays = New XElement("Displays")
        For Each display In document.Displays
            displays.Add(New XElement("Display",
                                      New XAttribute("elementId", display.ElementId),
                                      New XAttribute("includeInSectionView", BooleanText(display.IncludeInSectionView)),
                                      New XAttribute("allowSectionCut", BooleanText(display.AllowSectionCut))))
        Next

        Return New XDocument(New XElement("SectionStudyDocument",
                                          New XAttribute("version", CurrentVersion),
                                          New XAttribute("modelUnits", "m"),
                                          assembly,
                                          New XElement("Plane",
                                                       New XAttribute("axis", document.Plane.Axis.ToString()),
                                                       New XAttribute("coordinate", Number(document.Plane.Coordinate)),
                                                       New XAttribute("direction", document.Plane.Direction.ToString())),
                                          New XElement("View", New XAttribute("mode", document.ViewMode.ToString())),
                                          displays,
                                          CubeDrawingFileStore.CreateStyleElement("Style", document.Style)))
    End Function

    ''' <summary>
    ''' DTDs are prohibited and there is no resolver, so no external entity or schema is fetched.
    ''' FileShare.Read lets other readers open the file at the same time.
    ''' </summary>
    Private Shared Function LoadXml(path As String) As XDocument
        ValidatePath(path)
        Dim settings As New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Prohibit,
                                                    .XmlResolver = Nothing,
                                                    .MaxCharactersInDocument = MaximumCharacters}
        Try
            Using stream = New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)
                Using reader = XmlReader.Create(stream, settings)
                    Return XDocument.Load(reader, LoadOptions.None)
                End Using
            End Using
        Catch ex As XmlException
            Throw New InvalidDataException("Файл содержит недопустимый XML.", ex)
        End Try
    End Function

    ''' <summary>
    ''' The temp file sits in the target's own folder, so Replace or Move stays on one volume. For
    ''' example, a target C:\d\a.xml gets a temp name of C:\d\a.xml plus a dot, 32 hex digits and
    ''' .tmp.
    ''' </summary>
    Private Shared Sub SaveAtomically(filePath As String, xml As XDocument, verifier As Func(Of String, Boolean))
        ValidatePath(filePath)
        Dim target = Path.GetFullPath(filePath)
        Dim temp = Path.Combine(Path.GetDirectoryName(target), Path.GetFileName(target) & "." & Guid.NewGuid().ToString("N") & ".tmp")
        Try
            ' Output is UTF-8 without a byte order mark and uses LF line endings on every
            ' platform.
            Dim settings As New XmlWriterSettings With {.Encoding = New UTF8Encoding(False),
                                                        .Indent = True,
                                                        .NewLineChars = ControlChars.Lf,
                                                        .NewLineHandling = NewLineHandling.Replace}
            ' CreateNew fails rather than overwrite if a file with the temp name already exists.
            Using stream = New FileStream(temp, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                Using writer = XmlWriter.Create(stream, settings)
                    xml.Save(writer)
                    writer.Flush()
                    ' Flush(True) pushes the bytes to disk before verification and the swap.
                    stream.Flush(True)
                End Using
            End Using
            ' Verification reads back the temp file, not the in-memory tree, so encoding or writer
            ' problems are caught before the target is touched.
            If Not verifier(temp) Then Throw New InvalidDataException("Проверка записанного файла не пройдена.")
            If File.Exists(target) Then
                ' Replace swaps in the new content without keeping a backup; Move is used when no
                ' target exists yet.
                File.Replace(temp, target, Nothing)
            Else
                File.Move(temp, target)
            End If
        Finally
            ' After a successful Replace or Move the temp file is already gone. On any failure it
            ' is removed here, so failed saves leave no leftovers.
            If File.Exists(temp) Then File.Delete(temp)
        End Try
    End Sub

    Private Shared Sub ValidatePath(path As String)
        If String.IsNullOrWhiteSpace(path) Then Throw New ArgumentException("Не указан путь к файлу.", NameOf(path))
    End Sub

    Private Shared Function RequireRoot(xml As XDocument, expectedName As String) As XElement
        ' A root element in any namespace is rejected even when its local name matches.
        If xml.Root Is Nothing OrElse xml.Root.Name.NamespaceName.Length <> 0 OrElse xml.Root.Name.LocalName <> expectedName Then Throw SchemaError("Неожиданный корневой элемент.")
        Return xml.Root
    End Function

    ''' <summary>
    ''' Names are matched case-sensitively. Remove returns False for a name already consumed or
    ''' never expected, and xmlns declarations are rejected outright.
    ''' </summary>
    Private Shared Sub RequireAttributes(element As XElement, ParamArray expectedNames As String())
        Dim expected As New HashSet(Of String)(expectedNames, StringComparer.Ordinal)
        For Each attribute In element.Attributes()
            If attribute.IsNamespaceDeclaration OrElse attribute.Name.NamespaceName.Length <> 0 OrElse Not expected.Remove(attribute.Name.LocalName) Then Throw SchemaError("Неизвестный или повторяющийся атрибут.")
        Next
        If expected.Count <> 0 Then Throw SchemaError("Отсутствует обязательный атрибут.")
    End Sub

    ''' <summary>
    ''' Comments and processing instructions among the children are ignored, since they are neither
    ''' elements nor text. Only non-whitespace text fails.
    ''' </summary>
    Private Shared Sub RequireChildren(element As XElement, ParamArray expectedNames As String())
        Dim expected As New HashSet(Of String)(expectedNames, StringComparer.Ordinal)
        For Each node In element.Nodes()
            Dim child = TryCast(node, XElement)
            If child IsNot Nothing Then
                If child.Name.NamespaceName.Length <> 0 OrElse Not expected.Remove(child.Name.LocalName) Then Throw SchemaError("Неизвестный или повторяющийся дочерний элемент.")
            Else
                Dim text = TryCast(node, XText)
                If text IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(text.Value) Then Throw SchemaError("Контейнер содержит недопустимый текст.")
            End If
        Next
        If expected.Count <> 0 Then Throw SchemaError("Отсутствует обязательный дочерний элемент.")
    End Sub

    ''' <summary>
    ''' Stricter than the container checks: any node other than whitespace text, such as a comment,
    ''' makes a leaf invalid.
    ''' </summary>
    Private Shared Sub RequireLeaf(element As XElement)
        If element.HasElements Then Throw SchemaError("Элемент не должен содержать дочерние элементы.")
        For Each node In element.Nodes()
            Dim text = TryCast(node, XText)
            If text Is Nothing OrElse Not String.IsNullOrWhiteSpace(text.Value) Then Throw SchemaError("Элемент не должен содержать текст или другие узлы.")
        Next
    End Sub

    Private Shared Sub RejectNonElementText(element As XElement)
        For Each node In element.Nodes()
            Dim text = TryCast(node, XText)
            If text IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(text.Value) Then Throw SchemaError("Контейнер содержит недопустимый текст.")
        Next
    End Sub

    Private Shared Sub RequireAttribute(element As XElement, name As String, expectedValue As String)
        If CStr(element.Attribute(name)) <> expectedValue Then Throw SchemaError("Неподдерживаемое значение атрибута " & name & ".")
    End Sub

    ''' <summary>
    ''' NumberStyles.Float allows a sign, a decimal point, an exponent and surrounding whitespace,
    ''' but no thousands separators; "2.5E-3" reads as 0.0025. NaN and infinity are rejected, and
    ''' "1e400" fails whether parsing returns infinity or reports failure.
    ''' </summary>
    Private Shared Function ReadDouble(element As XElement, attributeName As String) As Double
        Dim value As Double
        If Not Double.TryParse(CStr(element.Attribute(attributeName)), NumberStyles.Float, CultureInfo.InvariantCulture, value) OrElse Double.IsNaN(value) OrElse Double.IsInfinity(value) Then Throw SchemaError("Недопустимое числовое значение.")
        Return value
    End Function

    ''' <summary>
    ''' Only lowercase "true" and "false" are accepted, matching BooleanText; "True" or "1" fail.
    ''' </summary>
    Private Shared Function ReadBoolean(element As XElement, attributeName As String) As Boolean
        Select Case CStr(element.Attribute(attributeName))
            Case "true" : Return True
            Case "false" : Return False
            Case Else : Throw SchemaError("Недопустимое логическое значение.")
        End Select
    End Function

    ''' <summary>
    ''' Unlike Enum.Parse, this rejects numeric text and any change of case.
    ''' </summary>
    Private Shared Function ParseAxis(value As String) As SectionAxis
        Select Case value
            Case NameOf(SectionAxis.X) : Return SectionAxis.X
            Case NameOf(SectionAxis.Y) : Return SectionAxis.Y
            Case NameOf(SectionAxis.Z) : Return SectionAxis.Z
            Case Else : Throw SchemaError("Неизвестная ось сечения.")
        End Select
    End Function

    Private Shared Function ParseDirection(value As String) As SectionDirection
        Select Case value
            Case NameOf(SectionDirection.Positive) : Return SectionDirection.Positive
            Case NameOf(SectionDirection.Negative) : Return SectionDirection.Negative
            Case Else : Throw SchemaError("Неизвестное направление взгляда.")
        End Select
    End Function

    Private Shared Function ParseViewMode(value As String) As SectionViewMode
        Select Case value
            Case NameOf(SectionViewMode.SectionOnly) : Return SectionViewMode.SectionOnly
            Case NameOf(SectionViewMode.CutWithBackground) : Return SectionViewMode.CutWithBackground
            Case Else : Throw SchemaError("Неизвестный режим вида.")
        End Select
    End Function

    ''' <summary>
    ''' "R" with the invariant culture gives round-trip text with a period as the decimal mark; for
    ''' example, 0.1 is written as "0.1".
    ''' </summary>
    Private Shared Function Number(value As Double) As String
        Return value.ToString("R", CultureInfo.InvariantCulture)
    End Function

    Private Shared Function BooleanText(value As Boolean) As String
        Return If(value, "true", "false")
    End Function

    ''' <summary>
    ''' Returns rather than throws, so call sites write Throw SchemaError(...) and the compiler sees
    ''' that the path ends.
    ''' </summary>
    Private Shared Function SchemaError(message As String) As InvalidDataException
        Return New InvalidDataException(message)
    End Function

End Class

End Namespace
