' Reads and writes cube drawing documents and standalone drawing style documents as strictly
' validated XML. Save and SaveStyle build an XDocument and hand it to SaveAtomically.
' SaveAtomically writes it to a temporary file beside the target, reloads that file through Load
' or LoadStyle and compares the result with the source object before it replaces the target. Load
' and LoadStyle parse through LoadXml and then a set of Require helpers. These reject unknown,
' missing or repeated attributes and children as well as stray text, so a file must match the
' written layout apart from whitespace and ordering. ReadStyle and CreateStyleElement serve both
' document kinds.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Linq

Namespace DrawingCore
''' <summary>
''' All members are shared, and the private constructor prevents instances.
''' </summary>
Public NotInheritable Class CubeDrawingFileStore
    ''' <summary>Текущая версия документа CubeDrawingDocument.</summary>
    Public Const CurrentVersion As Integer = 1
    ''' <summary>
    ''' Passed to XmlReaderSettings.MaxCharactersInDocument in LoadXml; a larger file raises
    ''' XmlException there, which reaches callers as InvalidDataException.
    ''' </summary>
    Private Const MaximumCharacters As Long = 65536L
    ''' <summary>
    ''' The exact attribute set ReadStyle accepts on a style element; it has to list the same 16
    ''' names CreateStyleElement writes, or a saved style fails its own reload check.
    ''' </summary>
    Private Shared ReadOnly StyleAttributeNames As String() = {
        "version", "name", "fontKey", "visibleLineWidthMm", "thinLineWidthMm",
        "hiddenDashLengthMm", "hiddenGapLengthMm", "dimensionTextHeightMm",
        "noteTextHeightMm", "smallTextHeightMm", "titleTextHeightMm",
        "arrowLengthMm", "arrowHalfWidthMm", "horizontalDimensionOffsetMm",
        "verticalDimensionOffsetMm", "textGapMm"}

    Private Sub New()
    End Sub
    ''' <summary>Сохраняет снимок чертежа атомарно и проверяет его повторной загрузкой.</summary>
    Public Shared Sub Save(ByVal path As String, ByVal snapshot As CubeDrawingSnapshot)
        If snapshot Is Nothing Then
            Throw New ArgumentNullException(NameOf(snapshot))
        End If
        ' The verifier reloads the temporary file with Load and compares it with the snapshot, so
        ' a value that does not survive the XML round trip stops the save before the target file
        ' changes.
        SaveAtomically(path, CreateDocumentXml(snapshot), Function(candidate) Load(candidate).SemanticallyEquals(snapshot))
    End Sub
    ''' <summary>Загружает snapshot документа CubeDrawingDocument.</summary>
    Public Shared Function Load(ByVal path As String) As CubeDrawingSnapshot
        ' LoadXml runs outside the Try, so missing-file and other IO errors propagate unchanged,
        ' while XML syntax errors already arrive as InvalidDataException.
        Dim xml = LoadXml(path)
        Try
            Dim root = RequireRoot(xml, "CubeDrawingDocument")
            RequireAttributes(root, "version", "modelUnits", "paperUnits")
            ' Compared as exact text, so a value such as 01 or a padded 1 is refused even though
            ' it would parse to the current version.
            RequireAttribute(root, "version", CurrentVersion.ToString(CultureInfo.InvariantCulture))
            RequireAttribute(root, "modelUnits", "m")
            RequireAttribute(root, "paperUnits", "mm")
            ' Each of the five children must appear exactly once, in any order.
            RequireChildren(root, "Model", "Scales", "Offsets", "Style", "Title")

            Dim modelElement = root.Element("Model")
            RequireAttributes(modelElement, "width", "height", "depth")
            RequireLeaf(modelElement)
            ' The three dimensions are only checked here to be finite numbers; if CuboidModel
            ' raises an ArgumentException for them, it is wrapped in the Catch below.
            Dim model As New CuboidModel(
                ReadDouble(modelElement, "width"),
                ReadDouble(modelElement, "height"),
                ReadDouble(modelElement, "depth"))

            Dim scalesElement = root.Element("Scales")
            RequireAttributes(scalesElement, "ortho", "iso")
            RequireLeaf(scalesElement)
            Dim orthoScale = ReadDouble(scalesElement, "ortho")
            Dim isoScale = ReadDouble(scalesElement, "iso")

            Dim offsetsElement = root.Element("Offsets")
            ' No attributes are allowed on Offsets, and its children are checked by the loop below
            ' rather than RequireChildren because their number is open.
            RequireAttributes(offsetsElement)
            RejectNonElementText(offsetsElement)
            Dim offsets As New Dictionary(Of String, PaperPoint2)(StringComparer.Ordinal)
            ' Any count of Offset elements is accepted here, including none, although
            ' CreateDocumentXml always writes width, height and depth; each id must pass
            ' CubeDimensionIds.Validate and may occur only once under ordinal comparison.
            For Each offsetElement In offsetsElement.Elements()
                ' XName comparison includes the namespace, so an Offset element in any namespace
                ' is rejected as unknown.
                If offsetElement.Name <> XName.Get("Offset") Then
                    Throw SchemaError("Неизвестный элемент смещения.")
                End If
                RequireAttributes(offsetElement, "id", "x", "y")
                RequireLeaf(offsetElement)
                Dim id As String = CStr(offsetElement.Attribute("id"))
                CubeDimensionIds.Validate(id)
                If offsets.ContainsKey(id) Then
                    Throw SchemaError("Идентификатор смещения повторяется.")
                End If
                offsets.Add(id, New PaperPoint2(
                    ReadDouble(offsetElement, "x"),
                    ReadDouble(offsetElement, "y")))
            Next

            ' The embedded style goes through the same reader as standalone style files, including
            ' its own version check.
            Dim style = ReadStyle(root.Element("Style"))

            Dim titleElement = root.Element("Title")
            RequireAttributes(titleElement, "designation", "drawingName", "material", "organization")
            RequireLeaf(titleElement)
            ' RequireAttributes has already guaranteed all four attributes, so CStr never sees a
            ' missing one; empty strings pass through as they are.
            Dim titleFields As New CubeDrawingTitleFields(
                CStr(titleElement.Attribute("designation")),
                CStr(titleElement.Attribute("drawingName")),
                CStr(titleElement.Attribute("material")),
                CStr(titleElement.Attribute("organization")))
            Return New CubeDrawingSnapshot(model, orthoScale, isoScale, offsets, style, titleFields)
        Catch exception As InvalidDataException
            Throw
        Catch exception As Exception When TypeOf exception Is ArgumentException OrElse
                                       TypeOf exception Is FormatException OrElse
                                       TypeOf exception Is OverflowException
            Throw New InvalidDataException("Файл чертежа имеет недопустимую структуру или значения.", exception)
        End Try
    End Function
    ''' <summary>Сохраняет стиль как отдельный документ CubeDrawingStyle.</summary>
    Public Shared Sub SaveStyle(ByVal path As String, ByVal style As CubeDrawingStyle)
        If style Is Nothing Then
            Throw New ArgumentNullException(NameOf(style))
        End If
        ' The style becomes the root element, named CubeDrawingStyle, which is the root name
        ' LoadStyle requires.
        SaveAtomically(path, New XDocument(CreateStyleElement("CubeDrawingStyle", style)),
                       Function(candidate) LoadStyle(candidate).SemanticallyEquals(style))
    End Sub
    ''' <summary>Загружает стиль из документа CubeDrawingStyle.</summary>
    Public Shared Function LoadStyle(ByVal path As String) As CubeDrawingStyle
        Dim xml = LoadXml(path)
        Try
            ' Uses the same wrapping pattern as Load, so a structural or value error surfaces as
            ' InvalidDataException.
            Return ReadStyle(RequireRoot(xml, "CubeDrawingStyle"))
        Catch exception As InvalidDataException
            Throw
        Catch exception As Exception When TypeOf exception Is ArgumentException OrElse
                                       TypeOf exception Is FormatException OrElse
                                       TypeOf exception Is OverflowException
            Throw New InvalidDataException("Файл стиля имеет недопустимую структуру или значения.", exception)
        End Try
    End Function

    ''' <summary>
    ''' Offsets are written in the fixed order width, height, depth, each taken from
    ''' GetDimensionOffset. All numbers go through Number so they reload as the identical Double.
    ''' The integer version attribute is written as the invariant text 1 that Load compares against.
    ''' </summary>
    Private Shared Function CreateDocumentXml(ByVal snapshot As CubeDrawingSnapshot) As XDocument
        Dim offsetsElement As New XElement("Offsets")
        For Each name In {"width", "height", "depth"}
            Dim offset = snapshot.GetDimensionOffset(name)
            offsetsElement.Add(New XElement("Offset",
                New XAttribute("id", name),
                New XAttribute("x", Number(offset.X)),
                New XAttribute("y", Number(offset.Y))))
        Next
        Return New XDocument(
            New XElement("CubeDrawingDocument",
                New XAttribute("version", CurrentVersion),
                New XAttribute("modelUnits", "m"),
                New XAttribute("paperUnits", "mm"),
                New XElement("Model",
                    New XAttribute("width", Number(snapshot.Model.Width)),
                    New XAttribute("height", Number(snapshot.Model.Height)),
                    New XAttribute("depth", Number(snapshot.Model.Depth))),
                New XElement("Scales",
                    New XAttribute("ortho", Number(snapshot.OrthoScale)),
                    New XAttribute("iso", Number(snapshot.IsoScale))),
                offsetsElement,
                CreateStyleElement("Style", snapshot.Style),
                New XElement("Title",
                    New XAttribute("designation", snapshot.TitleFields.Designation),
                    New XAttribute("drawingName", snapshot.TitleFields.DrawingName),
                    New XAttribute("material", snapshot.TitleFields.Material),
                    New XAttribute("organization", snapshot.TitleFields.Organization))))
    End Function
    ''' <summary>
    ''' Builds all 16 style attributes. The caller chooses the element name, Style inside a drawing
    ''' document or CubeDrawingStyle as a document root.
    ''' </summary>
    Friend Shared Function CreateStyleElement(ByVal elementName As String,
                                              ByVal style As CubeDrawingStyle) As XElement
        Return New XElement(elementName,
            New XAttribute("version", CurrentVersion),
            New XAttribute("name", style.Name),
            New XAttribute("fontKey", style.FontKey),
            New XAttribute("visibleLineWidthMm", Number(style.VisibleLineWidthMm)),
            New XAttribute("thinLineWidthMm", Number(style.ThinLineWidthMm)),
            New XAttribute("hiddenDashLengthMm", Number(style.HiddenDashLengthMm)),
            New XAttribute("hiddenGapLengthMm", Number(style.HiddenGapLengthMm)),
            New XAttribute("dimensionTextHeightMm", Number(style.DimensionTextHeightMm)),
            New XAttribute("noteTextHeightMm", Number(style.NoteTextHeightMm)),
            New XAttribute("smallTextHeightMm", Number(style.SmallTextHeightMm)),
            New XAttribute("titleTextHeightMm", Number(style.TitleTextHeightMm)),
            New XAttribute("arrowLengthMm", Number(style.ArrowLengthMm)),
            New XAttribute("arrowHalfWidthMm", Number(style.ArrowHalfWidthMm)),
            New XAttribute("horizontalDimensionOffsetMm", Number(style.HorizontalDimensionOffsetMm)),
            New XAttribute("verticalDimensionOffsetMm", Number(style.VerticalDimensionOffsetMm)),
            New XAttribute("textGapMm", Number(style.TextGapMm)))
    End Function
    ''' <summary>
    ''' Requires exactly the StyleAttributeNames set and the current version before reading; name
    ''' and fontKey are taken as raw strings and the remaining fourteen through ReadDouble.
    ''' </summary>
    Friend Shared Function ReadStyle(ByVal element As XElement) As CubeDrawingStyle
        RequireAttributes(element, StyleAttributeNames)
        RequireAttribute(element, "version", CurrentVersion.ToString(CultureInfo.InvariantCulture))
        RequireLeaf(element)
        Return New CubeDrawingStyle(
            CStr(element.Attribute("name")),
            CStr(element.Attribute("fontKey")),
            ReadDouble(element, "visibleLineWidthMm"),
            ReadDouble(element, "thinLineWidthMm"),
            ReadDouble(element, "hiddenDashLengthMm"),
            ReadDouble(element, "hiddenGapLengthMm"),
            ReadDouble(element, "dimensionTextHeightMm"),
            ReadDouble(element, "noteTextHeightMm"),
            ReadDouble(element, "smallTextHeightMm"),
            ReadDouble(element, "titleTextHeightMm"),
            ReadDouble(element, "arrowLengthMm"),
            ReadDouble(element, "arrowHalfWidthMm"),
            ReadDouble(element, "horizontalDimensionOffsetMm"),
            ReadDouble(element, "verticalDimensionOffsetMm"),
            ReadDouble(element, "textGapMm"))
    End Function
    ''' <summary>
    ''' DTDs are prohibited and no resolver is set, so entity declarations and external references
    ''' are refused. The file is opened read-only with FileShare.Read, which lets other readers in
    ''' but blocks writers while parsing.
    ''' </summary>
    Private Shared Function LoadXml(ByVal path As String) As XDocument
        ValidatePath(path)
        Dim settings As New XmlReaderSettings With {
            .DtdProcessing = DtdProcessing.Prohibit,
            .XmlResolver = Nothing,
            .MaxCharactersInDocument = MaximumCharacters}
        Try
            Using stream As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)
                Using reader = XmlReader.Create(stream, settings)
                    Return XDocument.Load(reader, LoadOptions.None)
                End Using
            End Using
        Catch exception As XmlException
            ' Only XML syntax and size-limit errors are converted here.
            Throw New InvalidDataException("Файл содержит недопустимый XML.", exception)
        End Try
    End Function
    ''' <summary>
    ''' The temporary file sits in the target's directory, named from the target file name plus a
    ''' 32-digit hex GUID and .tmp, so Replace or Move stays within one folder.
    ''' </summary>
    Private Shared Sub SaveAtomically(ByVal filePath As String, ByVal xml As XDocument,
                                      ByVal verifier As Func(Of String, Boolean))
        ValidatePath(filePath)
        Dim fullPath = Path.GetFullPath(filePath)
        Dim temporaryPath = Path.Combine(Path.GetDirectoryName(fullPath),
                                         Path.GetFileName(fullPath) & "." & Guid.NewGuid().ToString("N") & ".tmp")
        Try
            ' Output is UTF-8 without a byte order mark, indented, with LF line endings on every
            ' platform.
            Dim settings As New XmlWriterSettings With {
                .Encoding = New UTF8Encoding(False),
                .Indent = True,
                .NewLineChars = ControlChars.Lf,
                .NewLineHandling = NewLineHandling.Replace}
            ' CreateNew fails if a file with the temporary name already exists, so nothing is
            ' overwritten.
            Using stream As New FileStream(temporaryPath, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                Using writer = XmlWriter.Create(stream, settings)
                    xml.Save(writer)
                    writer.Flush()
                    ' Flush(True) asks the OS to write its buffers through to disk before the file
                    ' is verified and swapped in.
                    stream.Flush(True)
                End Using
            End Using
            ' A False result or an exception from the loader ends the save here, before the target
            ' changes.
            If Not verifier(temporaryPath) Then
                Throw New InvalidDataException("Проверка записанного файла не пройдена.")
            End If
            ' File.Replace requires an existing destination, so a first save falls back to
            ' File.Move. Passing Nothing keeps no backup copy.
            If File.Exists(fullPath) Then
                File.Replace(temporaryPath, fullPath, Nothing)
            Else
                File.Move(temporaryPath, fullPath)
            End If
        Finally
            ' After a successful Replace or Move the temporary file no longer exists, so this only
            ' removes it when writing or verification failed.
            If File.Exists(temporaryPath) Then
                File.Delete(temporaryPath)
            End If
        End Try
    End Sub
    Private Shared Sub ValidatePath(ByVal path As String)
        ' Only null, empty or whitespace paths are rejected here; other path problems surface from
        ' the file and path calls that follow.
        If String.IsNullOrWhiteSpace(path) Then
            Throw New ArgumentException("Не указан путь к файлу.", NameOf(path))
        End If
    End Sub
    Private Shared Function RequireRoot(ByVal xml As XDocument, ByVal expectedName As String) As XElement
        ' The root must have no namespace and the exact local name, so a document declaring a
        ' default namespace is refused even with the right name.
        If xml.Root Is Nothing OrElse xml.Root.Name.NamespaceName.Length <> 0 OrElse
           xml.Root.Name.LocalName <> expectedName Then
            Throw SchemaError("Неожиданный корневой элемент.")
        End If
        Return xml.Root
    End Function
    ''' <summary>
    ''' Each attribute must consume one expected name from the set. An unknown name, a repeat of a
    ''' consumed local name, a namespaced attribute or an xmlns declaration all throw. Any name left
    ''' over means a required attribute is missing. With no expected names, as for Offsets, any
    ''' attribute is an error.
    ''' </summary>
    Private Shared Sub RequireAttributes(ByVal element As XElement, ByVal ParamArray expectedNames As String())
        Dim remaining As New HashSet(Of String)(expectedNames, StringComparer.Ordinal)
        For Each attribute In element.Attributes()
            If attribute.IsNamespaceDeclaration OrElse
               Not remaining.Remove(attribute.Name.LocalName) OrElse
               attribute.Name.NamespaceName.Length <> 0 Then
                Throw SchemaError("Неизвестный или повторяющийся атрибут.")
            End If
        Next
        If remaining.Count <> 0 Then Throw SchemaError("Отсутствует обязательный атрибут.")
    End Sub
    ''' <summary>
    ''' Whitespace-only text between children is allowed, and nodes that are neither elements nor
    ''' text, such as comments, are passed over.
    ''' </summary>
    Private Shared Sub RequireChildren(ByVal element As XElement, ByVal ParamArray expectedNames As String())
        Dim remaining As New HashSet(Of String)(expectedNames, StringComparer.Ordinal)
        For Each node In element.Nodes()
            Dim child = TryCast(node, XElement)
            If child IsNot Nothing Then
                If child.Name.NamespaceName.Length <> 0 OrElse Not remaining.Remove(child.Name.LocalName) Then
                    Throw SchemaError("Неизвестный или повторяющийся дочерний элемент.")
                End If
            Else
                Dim text = TryCast(node, XText)
                If text IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(text.Value) Then
                    Throw SchemaError("Контейнер содержит недопустимый текст.")
                End If
            End If
        Next
        If remaining.Count <> 0 Then Throw SchemaError("Отсутствует обязательный дочерний элемент.")
    End Sub
    ''' <summary>
    ''' Leaf elements carry data only in attributes: whitespace text is tolerated, but a child
    ''' element, non-blank text, comment or any other node fails.
    ''' </summary>
    Private Shared Sub RequireLeaf(ByVal element As XElement)
        If element.HasElements Then Throw SchemaError("Элемент не должен содержать дочерние элементы.")
        For Each node In element.Nodes()
            Dim text = TryCast(node, XText)
            If text Is Nothing OrElse Not String.IsNullOrWhiteSpace(text.Value) Then
                Throw SchemaError("Элемент не должен содержать текст или другие узлы.")
            End If
        Next
    End Sub
    ''' <summary>
    ''' Checks text only; the element children of Offsets are validated by the loop in Load.
    ''' </summary>
    Private Shared Sub RejectNonElementText(ByVal element As XElement)
        For Each node In element.Nodes()
            Dim text = TryCast(node, XText)
            If text IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(text.Value) Then
                Throw SchemaError("Контейнер содержит недопустимый текст.")
            End If
        Next
    End Sub
    Private Shared Sub RequireAttribute(ByVal element As XElement, ByVal name As String,
                                        ByVal expectedValue As String)
        ' A missing attribute gives Nothing, which compares unequal to each non-empty expected
        ' value used here.
        If CStr(element.Attribute(name)) <> expectedValue Then
            Throw SchemaError("Неподдерживаемое значение атрибута " & name & ".")
        End If
    End Sub
    Private Shared Function ReadDouble(ByVal element As XElement, ByVal attributeName As String) As Double
        Dim value As Double
        ' NumberStyles.Float with the invariant culture accepts surrounding whitespace, a leading
        ' sign, a period decimal point and an exponent, but no thousands separators. NaN and
        ' infinities are refused so every stored number is finite, and a value too large for
        ' Double is rejected either way.
        If Not Double.TryParse(CStr(element.Attribute(attributeName)), NumberStyles.Float,
                               CultureInfo.InvariantCulture, value) OrElse
           Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
            Throw SchemaError("Недопустимое числовое значение.")
        End If
        Return value
    End Function
    Private Shared Function Number(ByVal value As Double) As String
        ' The R format writes text that parses back to the identical Double, for example 0.1 as
        ' 0.1, which lets the save verification compare reloaded values exactly.
        Return value.ToString("R", CultureInfo.InvariantCulture)
    End Function
    Private Shared Function SchemaError(ByVal message As String) As InvalidDataException
        ' Every schema violation becomes a plain InvalidDataException, the one type Load and
        ' LoadStyle let pass without wrapping.
        Return New InvalidDataException(message)
    End Function
End Class
End Namespace
