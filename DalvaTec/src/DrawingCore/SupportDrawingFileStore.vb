' Persists support-drawing settings as a strictly shaped XML file and reads them back. Save
' rejects references that are not models and builds the tree with CreateXml. SaveAtomically writes
' it to a uniquely named temporary file beside the target, reloads that file through Load,
' compares the result with the input, and only then moves or replaces the target. Load parses with
' DTDs prohibited and a character cap, then walks the tree with the Require helpers. These demand
' an exact set of attributes and children and allow only whitespace text, so any unknown, missing
' or repeated item raises InvalidDataException. The Style element is written and read by
' CubeDrawingFileStore.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml

Namespace DrawingCore
''' <summary>Атомарно сохраняет и строго загружает файл настроек чертежа опоры.</summary>
Public NotInheritable Class SupportDrawingFileStore
    ' Версия определяет переносимый формат настроек.
    Public Const CurrentVersion As Integer = 1

    ''' <summary>
    ''' Passed to XmlReaderSettings.MaxCharactersInDocument: 1024 * 1024 = 1,048,576 characters. A
    ''' larger document raises XmlException, which LoadXml wraps into InvalidDataException.
    ''' </summary>
    Private Const MaximumCharacters As Long = 1024 * 1024

    ''' <summary>
    ''' The private constructor means the type only exposes shared members and cannot be
    ''' instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Проверяет записанный файл через отдельное чтение и переставляет его только после успеха.</summary>
    Public Shared Sub Save(path As String, settings As SupportDrawingSettings)
        If settings Is Nothing Then
            Throw New ArgumentNullException(NameOf(settings))
        End If
        ' Load always rebuilds references as SourceRepresentation.Model and accepts only the
        ' literal "Model", so any other representation could not round-trip. Checking here fails
        ' before anything is written.
        For Each reference In settings.References
            If reference.Representation <> SourceRepresentation.Model Then
                Throw New ArgumentException("Файл настроек опоры может содержать только ссылки на модели.", NameOf(settings))
            End If
        Next
        ' The verifier reloads the temporary file through the full strict Load and requires
        ' semantic equality with the input. If it returns false or Load throws, the target is left
        ' untouched and SaveAtomically's Finally deletes the temporary file.
        SaveAtomically(path, CreateXml(settings),
                       Function(candidate As String) Load(candidate).SemanticallyEquals(settings))
    End Sub

    ''' <summary>Загружает известную версию формата, отклоняя лишние элементы и атрибуты.</summary>
    Public Shared Function Load(path As String) As SupportDrawingSettings
        ' This call sits outside the Try, so a blank path surfaces as ArgumentException and
        ' malformed XML as the InvalidDataException from LoadXml. Neither is rewrapped below.
        Dim xml = LoadXml(path)
        Try
            Dim root = RequireRoot(xml, "SupportDrawingSettings")
            ' The attribute set must match exactly before any value is checked. Each fixed value
            ' is then compared ordinally, so version="01" or modelUnits="M" is rejected.
            RequireAttributes(root, "version", "modelUnits", "paperUnits", "paperAxes")
            RequireAttribute(root, "version", CurrentVersion.ToString(CultureInfo.InvariantCulture))
            RequireAttribute(root, "modelUnits", "m")
            RequireAttribute(root, "paperUnits", "mm")
            RequireAttribute(root, "paperAxes", "x-right-y-down")
            ' Only the set of names is checked, not their order; each name must occur exactly
            ' once. Because of this, every root.Element lookup below finds its element.
            RequireChildren(root, "Scope", "References", "FrontView", "SectionView", "Displays",
                            "Dimensions", "Style", "Title", "Options")

            Dim scopeElement = root.Element("Scope")
            RequireAttributes(scopeElement, "bridgeId", "supportAxisRawId")
            RequireLeaf(scopeElement)
            ' CStr on an XAttribute yields its value; both attributes are guaranteed present by
            ' the check above.
            Dim scope As New SupportScope(CStr(scopeElement.Attribute("bridgeId")),
                                          CStr(scopeElement.Attribute("supportAxisRawId")))

            Dim references As New List(Of SourceElementReference)()
            Dim referencesElement = root.Element("References")
            RequireAttributes(referencesElement)
            ' Zero Reference children is accepted and gives an empty list.
            For Each element In RequireRepeatedChildren(referencesElement, "Reference")
                RequireAttributes(element, "rawElementId", "logicalKind", "representation")
                RequireLeaf(element)
                RequireAttribute(element, "representation", "Model")
                Dim rawElementId = CStr(element.Attribute("rawElementId"))
                ' The file stores a single id per reference, so the same value fills both string
                ' arguments that follow the scope.
                references.Add(New SourceElementReference(scope, rawElementId, rawElementId,
                                                           CStr(element.Attribute("logicalKind")),
                                                           SourceRepresentation.Model))
            Next

            Dim frontView = ReadView(root.Element("FrontView"))
            Dim sectionView = ReadView(root.Element("SectionView"))

            Dim displays As New List(Of SupportElementDisplay)()
            Dim displaysElement = root.Element("Displays")
            RequireAttributes(displaysElement)
            For Each element In RequireRepeatedChildren(displaysElement, "Display")
                ' Display is a container rather than a leaf. The loop below requires BaseHatch
                ' exactly once and allows at most one SectionHatchOverride, in either order.
                RequireAttributes(element, "bindingId", "includeInSection", "allowCut")
                Dim baseElement As XElement = Nothing
                Dim overrideElement As XElement = Nothing
                For Each child In RequireElementChildren(element)
                    Select Case child.Name.LocalName
                        Case "BaseHatch"
                            If baseElement IsNot Nothing Then
                                Throw SchemaError("Базовая штриховка повторяется.")
                            End If
                            baseElement = child
                        Case "SectionHatchOverride"
                            If overrideElement IsNot Nothing Then
                                Throw SchemaError("Локальная штриховка повторяется.")
                            End If
                            overrideElement = child
                        Case Else
                            Throw SchemaError("Неизвестный элемент настройки отображения.")
                    End Select
                Next
                If baseElement Is Nothing Then
                    Throw SchemaError("Отсутствует базовая штриховка.")
                End If
                displays.Add(New SupportElementDisplay(
                    CStr(element.Attribute("bindingId")),
                    ReadBoolean(element, "includeInSection"),
                    ReadBoolean(element, "allowCut"),
                    ReadHatch(baseElement),
                    If(overrideElement Is Nothing, Nothing, ReadHatch(overrideElement))))
            Next

            Dim dimensions As New List(Of SupportDimensionSettings)()
            Dim dimensionsElement = root.Element("Dimensions")
            RequireAttributes(dimensionsElement)
            For Each element In RequireRepeatedChildren(dimensionsElement, "Dimension")
                RequireAttributes(element, "id", "visible", "offsetXmm", "offsetYmm")
                RequireLeaf(element)
                dimensions.Add(New SupportDimensionSettings(
                    CStr(element.Attribute("id")),
                    ReadBoolean(element, "visible"),
                    New PaperPoint2(ReadDouble(element, "offsetXmm"), ReadDouble(element, "offsetYmm"))))
            Next

            ' Style validation lives in CubeDrawingFileStore, so its rules are not enforced in
            ' this file.
            Dim style = CubeDrawingFileStore.ReadStyle(root.Element("Style"))
            Dim titleElement = root.Element("Title")
            RequireAttributes(titleElement, "designation", "drawingName", "material", "organization")
            RequireLeaf(titleElement)
            Dim titleFields As New CubeDrawingTitleFields(
                CStr(titleElement.Attribute("designation")),
                CStr(titleElement.Attribute("drawingName")),
                CStr(titleElement.Attribute("material")),
                CStr(titleElement.Attribute("organization")))

            Dim optionsElement = root.Element("Options")
            RequireAttributes(optionsElement, "showHiddenLines")
            RequireLeaf(optionsElement)

            ' The domain constructors can throw ArgumentException, for example
            ' SupportViewDefinition with a scale denominator of 0. The filter below converts
            ' those.
            Return New SupportDrawingSettings(
                scope, references, frontView, sectionView, displays, dimensions, style, titleFields,
                ReadBoolean(optionsElement, "showHiddenLines"))
        Catch ex As InvalidDataException
            ' Schema errors are rethrown unchanged so their specific message is kept instead of
            ' being wrapped in the generic one.
            Throw
        Catch ex As Exception When _
            TypeOf ex Is ArgumentException OrElse
            TypeOf ex Is FormatException OrElse
            TypeOf ex Is OverflowException OrElse
            TypeOf ex Is InvalidOperationException
            ' Argument, format, overflow and invalid-operation failures from helpers or
            ' constructors become one InvalidDataException with the cause as inner exception.
            ' Other types, such as I/O errors, propagate unchanged.
            Throw New InvalidDataException("Файл настроек чертежа опоры имеет недопустимую структуру или значения.", ex)
        End Try
    End Function

    Private Shared Function CreateXml(settings As SupportDrawingSettings) As XDocument
        Dim referencesElement As New XElement("References")
        ' Each collection is sorted ordinally by its id, so equal settings give identical file
        ' text whatever their input order. For example, "b10" is written before "b2" because '1'
        ' sorts before '2'.
        For Each reference In settings.References.OrderBy(Function(item) item.RawElementId, StringComparer.Ordinal)
            referencesElement.Add(New XElement("Reference",
                New XAttribute("rawElementId", reference.RawElementId),
                New XAttribute("logicalKind", reference.LogicalKind),
                New XAttribute("representation", "Model")))
        Next

        Dim displaysElement As New XElement("Displays")
        For Each display In settings.Displays.OrderBy(Function(item) item.BindingId, StringComparer.Ordinal)
            Dim displayElement As New XElement("Display",
                New XAttribute("bindingId", display.BindingId),
                New XAttribute("includeInSection", BooleanValue(display.IncludeInSection)),
                New XAttribute("allowCut", BooleanValue(display.AllowCut)),
                CreateHatchElement("BaseHatch", display.BaseHatch))
            ' The override element is emitted only when present, matching Load's optional
            ' handling.
            If display.SectionHatchOverride IsNot Nothing Then
                displayElement.Add(CreateHatchElement("SectionHatchOverride", display.SectionHatchOverride))
            End If
            displaysElement.Add(displayElement)
        Next

        Dim dimensionsElement As New XElement("Dimensions")
        For Each dimension In settings.DimensionSettings.OrderBy(Function(item) item.DimensionId, StringComparer.Ordinal)
            dimensionsElement.Add(New XElement("Dimension",
                New XAttribute("id", dimension.DimensionId),
                New XAttribute("visible", BooleanValue(dimension.Visible)),
                New XAttribute("offsetXmm", Number(dimension.Offset.X)),
                New XAttribute("offsetYmm", Number(dimension.Offset.Y))))
        Next

        ' The child order written here is fixed, although Load accepts the children in any order.
        Return New XDocument(
            New XElement("SupportDrawingSettings",
                         New XAttribute("version", CurrentVersion),
                         New XAttribute("modelUnits", "m"),
                         New XAttribute("paperUnits", "mm"),
                         New XAttribute("paperAxes", "x-right-y-down"),
                         New XElement("Scope",
                                      New XAttribute("bridgeId", settings.Scope.BridgeId),
                                      New XAttribute("supportAxisRawId", settings.Scope.SupportAxisRawId)),
                         referencesElement,
                         CreateViewElement("FrontView", settings.FrontView),
                         CreateViewElement("SectionView", settings.SectionView),
                         displaysElement,
                         dimensionsElement,
                         CubeDrawingFileStore.CreateStyleElement("Style", settings.Style),
                         New XElement("Title",
                         New XAttribute("designation", settings.TitleFields.Designation),
                         New XAttribute("drawingName", settings.TitleFields.DrawingName),
                         New XAttribute("material", settings.TitleFields.Material),
                         New XAttribute("organization", settings.TitleFields.Organization)),
                         New XElement("Options",
                                      New XAttribute("showHiddenLines", BooleanValue(settings.ShowHiddenLines)))))
    End Function

    Private Shared Function CreateViewElement(name As String, view As SupportViewDefinition) As XElement
        Return New XElement(name,
                            New XAttribute("id", view.ViewId),
                            New XAttribute("kind", view.Kind.ToString()),
                            New XAttribute("originXmm", Number(view.PaperOrigin.X)),
                            New XAttribute("originYmm", Number(view.PaperOrigin.Y)),
                            New XAttribute("scaleDenominator", Number(view.ScaleDenominator)),
                            New XAttribute("sectionYMetres", Number(view.SectionYMetres)))
    End Function

    Private Shared Function ReadView(element As XElement) As SupportViewDefinition
        RequireAttributes(element, "id", "kind", "originXmm", "originYmm", "scaleDenominator", "sectionYMetres")
        RequireLeaf(element)
        Dim kind As SupportViewKind
        ' Matching is case-sensitive; anything else, including a numeric enum value, is rejected.
        Select Case CStr(element.Attribute("kind"))
            Case "Front" : kind = SupportViewKind.Front
            Case "Section" : kind = SupportViewKind.Section
            Case Else : Throw SchemaError("Неизвестный тип вида.")
        End Select
        Return New SupportViewDefinition(
            CStr(element.Attribute("id")), kind,
            New PaperPoint2(ReadDouble(element, "originXmm"), ReadDouble(element, "originYmm")),
            ReadDouble(element, "scaleDenominator"), ReadDouble(element, "sectionYMetres"))
    End Function

    Private Shared Function CreateHatchElement(name As String, hatch As SupportHatchSettings) As XElement
        Return New XElement(name,
                            New XAttribute("enabled", BooleanValue(hatch.Enabled)),
                            New XAttribute("angleDegrees", Number(hatch.AngleDegrees)),
                            New XAttribute("spacingMm", Number(hatch.SpacingMm)))
    End Function

    Private Shared Function ReadHatch(element As XElement) As SupportHatchSettings
        RequireAttributes(element, "enabled", "angleDegrees", "spacingMm")
        RequireLeaf(element)
        Return New SupportHatchSettings(ReadBoolean(element, "enabled"),
                                        ReadDouble(element, "angleDegrees"),
                                        ReadDouble(element, "spacingMm"))
    End Function

    Private Shared Function LoadXml(path As String) As XDocument
        ValidatePath(path)
        ' Prohibiting DTDs makes any DOCTYPE fail with XmlException. A Nothing resolver means no
        ' external resources are fetched while parsing.
        Dim settings As New XmlReaderSettings() With {
            .DtdProcessing = DtdProcessing.Prohibit,
            .XmlResolver = Nothing,
            .MaxCharactersInDocument = MaximumCharacters
        }
        Try
            ' FileShare.Read lets other readers open the file during the load but blocks writers.
            Using stream As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)
                Using reader = XmlReader.Create(stream, settings)
                    Return XDocument.Load(reader, LoadOptions.None)
                End Using
            End Using
        Catch ex As XmlException
            ' Only parse errors are wrapped here; a missing file or access failure propagates as
            ' its own I/O exception.
            Throw New InvalidDataException("Файл содержит недопустимый XML.", ex)
        End Try
    End Function

    Private Shared Sub SaveAtomically(filePath As String,
                                      xml As XDocument,
                                      verifier As Func(Of String, Boolean))
        ValidatePath(filePath)
        Dim targetPath = Path.GetFullPath(filePath)
        ' The temporary file sits in the target's directory, named as the target plus "." plus 32
        ' hex GUID digits plus ".tmp", so the final rename stays within one directory.
        Dim temporaryPath = Path.Combine(
            Path.GetDirectoryName(targetPath),
            Path.GetFileName(targetPath) & "." &
            Guid.NewGuid().ToString("N") & ".tmp")
        Try
            ' UTF-8 without a byte-order mark, LF line endings and fixed indentation keep the
            ' written bytes the same on every platform.
            Dim writerSettings As New XmlWriterSettings() With {
                .Encoding = New UTF8Encoding(False),
                .Indent = True,
                .NewLineChars = vbLf,
                .NewLineHandling = NewLineHandling.Replace
            }
            ' CreateNew throws if the name already exists rather than overwriting another file.
            Using stream As New FileStream(temporaryPath, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                Using writer = XmlWriter.Create(stream, writerSettings)
                    xml.Save(writer)
                    writer.Flush()
                    ' Flush(True) asks the operating system to push the bytes to disk before
                    ' verification and the rename, so the renamed file has its content persisted.
                    stream.Flush(True)
                End Using
            End Using
            ' The verifier runs after both writer and stream are closed, so Load can open the file
            ' for reading.
            If Not verifier(temporaryPath) Then
                Throw New InvalidDataException("Проверка записанного файла не пройдена.")
            End If
            If File.Exists(targetPath) Then
                ' The temporary file replaces the existing target without keeping a backup copy.
                File.Replace(temporaryPath, targetPath, Nothing)
            Else
                ' If the target appears between the existence check and Move, Move throws and the
                ' Finally removes the temporary file.
                File.Move(temporaryPath, targetPath)
            End If
        Finally
            ' After a successful replace or move the temporary name no longer exists. On any
            ' failure the file is deleted here so no stray .tmp remains.
            If File.Exists(temporaryPath) Then
                File.Delete(temporaryPath)
            End If
        End Try
    End Sub

    Private Shared Function RequireRoot(xml As XDocument, expectedName As String) As XElement
        ' The root must have no namespace and exactly the expected local name, compared ordinally.
        If xml.Root Is Nothing OrElse
           xml.Root.Name.NamespaceName.Length <> 0 OrElse
           Not String.Equals(xml.Root.Name.LocalName, expectedName, StringComparison.Ordinal) Then
            Throw SchemaError("Неожиданный корневой элемент.")
        End If
        ' At document level only the root and whitespace-only text are allowed, so comments,
        ' processing instructions or a DOCTYPE node are rejected. The XML declaration is not a
        ' node and is not affected.
        For Each node In xml.Nodes()
            ' AndAlso binds tighter than OrElse, so this reads: a node that is neither the root
            ' nor text, or text that is not blank.
            If node IsNot xml.Root AndAlso TypeOf node IsNot XText OrElse
               (TypeOf node Is XText AndAlso Not String.IsNullOrWhiteSpace(DirectCast(node, XText).Value)) Then
                Throw SchemaError("Документ содержит неизвестный узел.")
            End If
        Next
        Return xml.Root
    End Function

    Private Shared Sub RequireAttributes(element As XElement,
                                         ParamArray expectedNames() As String)
        ' Remove returns False both for unknown names and for a name already consumed. Namespace
        ' declarations and prefixed attributes are rejected outright, and with no expected names
        ' any attribute fails.
        Dim expected As New HashSet(Of String)(expectedNames, StringComparer.Ordinal)
        For Each attribute In element.Attributes()
            If attribute.IsNamespaceDeclaration OrElse
               attribute.Name.NamespaceName.Length <> 0 OrElse
               Not expected.Remove(attribute.Name.LocalName) Then
                Throw SchemaError("Неизвестный или повторяющийся атрибут.")
            End If
        Next
        ' Names left in the set were never seen, so they are missing.
        If expected.Count <> 0 Then
            Throw SchemaError("Отсутствует обязательный атрибут.")
        End If
    End Sub

    Private Shared Sub RequireChildren(element As XElement, ParamArray expectedNames() As String)
        ' Only local names are compared, because RequireElementChildren already rejects namespaced
        ' elements.
        Dim expected As New HashSet(Of String)(expectedNames, StringComparer.Ordinal)
        For Each child In RequireElementChildren(element)
            If Not expected.Remove(child.Name.LocalName) Then
                Throw SchemaError("Неизвестный или повторяющийся дочерний элемент.")
            End If
        Next
        If expected.Count <> 0 Then
            Throw SchemaError("Отсутствует обязательный дочерний элемент.")
        End If
    End Sub

    ''' <summary>
    ''' Any number of matching children, including zero, is accepted, and document order is
    ''' preserved.
    ''' </summary>
    Private Shared Function RequireRepeatedChildren(element As XElement, expectedName As String) As IEnumerable(Of XElement)
        Dim result As New List(Of XElement)()
        For Each child In RequireElementChildren(element)
            If Not String.Equals(child.Name.LocalName, expectedName, StringComparison.Ordinal) Then
                Throw SchemaError("Неизвестный дочерний элемент.")
            End If
            result.Add(child)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Collects child elements; comments and processing instructions are rejected, and only blank
    ''' text may sit between elements.
    ''' </summary>
    Private Shared Function RequireElementChildren(element As XElement) As IEnumerable(Of XElement)
        Dim result As New List(Of XElement)()
        For Each node In element.Nodes()
            Dim childElement = TryCast(node, XElement)
            If childElement IsNot Nothing Then
                If childElement.Name.NamespaceName.Length <> 0 Then
                    Throw SchemaError("Пространства имён не поддерживаются.")
                End If
                result.Add(childElement)
            ElseIf TypeOf node IsNot XText OrElse
                   Not String.IsNullOrWhiteSpace(DirectCast(node, XText).Value) Then
                Throw SchemaError("Контейнер содержит недопустимый узел или текст.")
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Checks content only: no child elements and no non-blank text. Attributes are checked
    ''' separately by RequireAttributes.
    ''' </summary>
    Private Shared Sub RequireLeaf(element As XElement)
        For Each node In element.Nodes()
            If TypeOf node IsNot XText OrElse
               Not String.IsNullOrWhiteSpace(DirectCast(node, XText).Value) Then
                Throw SchemaError("Элемент не должен содержать текст или дочерние узлы.")
            End If
        Next
    End Sub

    Private Shared Sub RequireAttribute(element As XElement,
                                        name As String,
                                        expectedValue As String)
        ' A missing attribute gives Nothing through CStr, which never equals the non-empty
        ' expected literals, so it fails here too.
        If Not String.Equals(CStr(element.Attribute(name)), expectedValue, StringComparison.Ordinal) Then
            Throw SchemaError("Неподдерживаемое значение атрибута " & name & ".")
        End If
    End Sub

    Private Shared Function ReadBoolean(element As XElement, attributeName As String) As Boolean
        ' Only lowercase "true" and "false" are accepted, matching BooleanValue; "True" or "1" is
        ' rejected.
        Select Case CStr(element.Attribute(attributeName))
            Case "true" : Return True
            Case "false" : Return False
            Case Else : Throw SchemaError("Недопустимое логическое значение.")
        End Select
    End Function

    Private Shared Function ReadDouble(element As XElement, attributeName As String) As Double
        Dim value As Double
        ' The invariant culture requires "." as the decimal point, and Float allows a sign, an
        ' exponent and surrounding whitespace, so "1e3" reads as 1000. Text that fails to parse is
        ' rejected, as are values that parse to NaN or infinity.
        If Not Double.TryParse(CStr(element.Attribute(attributeName)),
                               NumberStyles.Float,
                               CultureInfo.InvariantCulture,
                               value) OrElse
           Double.IsNaN(value) OrElse
           Double.IsInfinity(value) Then
            Throw SchemaError("Недопустимое числовое значение.")
        End If
        Return value
    End Function

    Private Shared Function Number(value As Double) As String
        ' The "R" format writes a string that parses back to the same double, such as "0.1" for
        ' 0.1. Save's verification relies on this, since it compares the reloaded settings with
        ' the originals.
        Return value.ToString("R", CultureInfo.InvariantCulture)
    End Function

    Private Shared Function BooleanValue(value As Boolean) As String
        Return If(value, "true", "false")
    End Function

    Private Shared Sub ValidatePath(path As String)
        ' A null, empty or whitespace path is rejected before any file is touched.
        If String.IsNullOrWhiteSpace(path) Then
            Throw New ArgumentException("Не указан путь к файлу.", NameOf(path))
        End If
    End Sub

    ''' <summary>
    ''' Returns the exception instead of throwing it, so call sites read Throw SchemaError(...).
    ''' This lets the compiler see that those branches end.
    ''' </summary>
    Private Shared Function SchemaError(message As String) As InvalidDataException
        Return New InvalidDataException(message)
    End Function
End Class
End Namespace
