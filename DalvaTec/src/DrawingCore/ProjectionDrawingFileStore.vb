' Reads and writes projection drawing settings as a strictly validated XML file. Save rejects
' settings this format cannot hold, builds the tree with CreateSettingsElement and passes it to
' SaveAtomically. SaveAtomically writes a temporary sibling file, reloads it through Load,
' compares the result with the original settings, and only then swaps it into place. Load parses
' with DTDs prohibited and a character cap, then ReadSettingsElement walks each child with the
' Require helpers. Those helpers reject unknown, duplicate or missing attributes and elements,
' namespaces, and non-whitespace text. Structural and value failures reach callers as
' InvalidDataException.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml
Imports DalvaTec.DrawingCore

Namespace DrawingCore
Public NotInheritable Class ProjectionDrawingFileStore
  ''' <summary>
  ''' Written on save and required as the exact string "3" on load, so a file carrying any other
  ''' version number is rejected rather than interpreted.
  ''' </summary>
  Public Const CurrentVersion As Integer = 3

  ''' <summary>
  ''' Passed as MaxCharactersInDocument, so a document longer than 1,048,576 characters makes the
  ''' reader throw an XmlException, which LoadXml reports as InvalidDataException.
  ''' </summary>
  Private Const MaximumCharacters As Long = 1024L * 1024L

  ''' <summary>
  ''' Only shared members are used, so no instance is ever created.
  ''' </summary>
  Private Sub New()
  End Sub

  ''' <summary>
  ''' The reader always rebuilds legacy view defaults and empty plan annotations, so settings with
  ''' custom views or annotations are refused up front instead of being silently lost on the round
  ''' trip.
  ''' </summary>
  Public Shared Sub Save(path As String, settings As ProjectionDrawingSettings)
    If settings Is Nothing Then
      Throw New ArgumentNullException(NameOf(settings))
    End If
    If Not settings.UsesLegacyViewDefaults Then
      Throw New InvalidOperationException("Формат .ibprojection не сохраняет пользовательские настройки видов. Используйте формат .ibwork.")
    End If
    If settings.PlanAnnotationOptions.HasAny Then
      Throw New InvalidOperationException("Формат .ibprojection не сохраняет аннотации плана. Используйте рабочий чертёж .ibdrawing.")
    End If
    ' The verifier reloads the temporary file and compares it semantically with the input, so a
    ' value that does not survive writing and reading aborts the save before the target file is
    ' touched.
    SaveAtomically(path,
                   New XDocument(CreateSettingsElement(settings)),
                   Function(candidate) Load(candidate).SemanticallyEquals(settings))
  End Sub

  ''' <summary>
  ''' Failures from LoadXml, including a bad path or missing file, occur outside the Try and are not
  ''' rewrapped; inside it, argument, format, overflow and invalid-operation errors, for example
  ''' from model constructors, become InvalidDataException.
  ''' </summary>
  Public Shared Function Load(path As String) As ProjectionDrawingSettings
    Dim xml = LoadXml(path)
    Try
      Return ReadSettingsElement(RequireRoot(xml, "ProjectionDrawingSettings"))
    Catch ex As InvalidDataException
      Throw
    Catch ex As Exception When TypeOf ex Is ArgumentException OrElse
                               TypeOf ex Is FormatException OrElse
                               TypeOf ex Is OverflowException OrElse
                               TypeOf ex Is InvalidOperationException
      Throw New InvalidDataException("Файл проекционного чертежа имеет недопустимую структуру или значения.", ex)
    End Try
  End Function

  ''' <summary>
  ''' Checks the element name itself so it can be called with an element that did not come through
  ''' RequireRoot. It validates the header attributes first, then requires the exact set of nine
  ''' children, then reads each child in turn.
  ''' </summary>
  Friend Shared Function ReadSettingsElement(root As XElement) As ProjectionDrawingSettings
    If root Is Nothing OrElse
       root.Name.NamespaceName.Length <> 0 OrElse
       Not String.Equals(root.Name.LocalName, "ProjectionDrawingSettings", StringComparison.Ordinal) Then
      Throw SchemaError("Неожиданный элемент настроек проекционного чертежа.")
    End If
    ' RequireAttributes fixes which attributes exist, and the following calls pin their values, so
    ' units and axis orientation cannot vary between files.
    RequireAttributes(root, "version", "modelUnits", "paperUnits", "paperAxes")
    RequireAttribute(root, "version", CurrentVersion.ToString(CultureInfo.InvariantCulture))
    RequireAttribute(root, "modelUnits", "m")
    RequireAttribute(root, "paperUnits", "mm")
    RequireAttribute(root, "paperAxes", "x-right-y-down")
    ' Each name must appear exactly once, in any order, which guarantees that the root.Element
    ' lookups below return an element.
    RequireChildren(root, "Scope", "Drawing", "References", "Layout", "Style", "Title", "Options", "PlanVisibility",
                    "PlanStyles")

    Dim scopeElement = root.Element("Scope")
    RequireAttributes(scopeElement, "bridgeId", "axisRawId")
    RequireLeaf(scopeElement)
    Dim scope = New SupportScope(CStr(scopeElement.Attribute("bridgeId")),
                                 CStr(scopeElement.Attribute("axisRawId")))

    Dim drawingElement = root.Element("Drawing")
    RequireAttributes(drawingElement, "kind", "selectionMode")
    RequireLeaf(drawingElement)
    ' Only the two names produced by the enum's ToString on save are accepted. The kind also
    ' selects the view defaults rebuilt at the end.
    Dim kind = ReadKind(CStr(drawingElement.Attribute("kind")))
    Dim selectionMode = ReadSelectionMode(CStr(drawingElement.Attribute("selectionMode")))

    Dim references = New List(Of SourceElementReference)()
    Dim referenceIds = New HashSet(Of String)(StringComparer.Ordinal)
    Dim referencesElement = root.Element("References")
    RequireAttributes(referencesElement)
    ' An empty References element is allowed and yields an empty list.
    For Each referenceElement In RequireRepeatedChildren(referencesElement, "Reference")
      RequireAttributes(referenceElement, "rawElementId", "logicalKind", "representation")
      RequireLeaf(referenceElement)
      ' The raw element id is passed for both of the constructor's identifier arguments, because
      ' the file stores only one id per reference.
      RequireAttribute(referenceElement, "representation", "Model")
      Dim rawId = CStr(referenceElement.Attribute("rawElementId"))
      ' The comparison is ordinal, so ids that differ only in letter case count as distinct
      ' references.
      If Not referenceIds.Add(rawId) Then
        Throw SchemaError("Ссылка на модель повторяется.")
      End If
      references.Add(New SourceElementReference(scope,
                                               rawId,
                                               rawId,
                                               CStr(referenceElement.Attribute("logicalKind")),
                                               SourceRepresentation.Model))
    Next

    Dim layoutElement = root.Element("Layout")
    RequireAttributes(layoutElement, "scaleDenominator", "originXmm", "originYmm")
    RequireLeaf(layoutElement)
    ' Style validation is delegated, and its exceptions pass through the same mapping in Load.
    Dim style = CubeDrawingFileStore.ReadStyle(root.Element("Style"))
    Dim titleElement = root.Element("Title")
    RequireAttributes(titleElement, "designation", "drawingName", "material", "organization")
    RequireLeaf(titleElement)
    Dim titleFields = New CubeDrawingTitleFields(CStr(titleElement.Attribute("designation")),
                                                CStr(titleElement.Attribute("drawingName")),
                                                CStr(titleElement.Attribute("material")),
                                                CStr(titleElement.Attribute("organization")))
    Dim optionsElement = root.Element("Options")
    RequireAttributes(optionsElement, "showHiddenLines")
    RequireLeaf(optionsElement)
    Dim hiddenCategoryKeys = New List(Of String)()
    Dim hiddenCategoryKeySet = New HashSet(Of String)(StringComparer.Ordinal)
    Dim planVisibilityElement = root.Element("PlanVisibility")
    RequireAttributes(planVisibilityElement)
    For Each hiddenCategoryElement In RequireRepeatedChildren(planVisibilityElement, "HiddenCategory")
      RequireAttributes(hiddenCategoryElement, "key")
      RequireLeaf(hiddenCategoryElement)
      Dim key = CStr(hiddenCategoryElement.Attribute("key"))
      ' Blank keys and repeated keys are both rejected. The accepted keys keep their file order.
      If String.IsNullOrWhiteSpace(key) OrElse Not hiddenCategoryKeySet.Add(key) Then
        Throw SchemaError("Ключ скрытой категории плана не задан или повторяется.")
      End If
      hiddenCategoryKeys.Add(key)
    Next
    Dim planStyles = ReadPlanStyles(root.Element("PlanStyles"))
    ' Layout numbers are parsed only here. Annotations are always None and view defaults come from
    ' the kind, which matches what Save requires before writing.
    Return New ProjectionDrawingSettings(scope, kind, selectionMode, references,
                                         ReadDouble(layoutElement, "scaleDenominator"),
                                         New PaperPoint2(ReadDouble(layoutElement, "originXmm"),
                                                         ReadDouble(layoutElement, "originYmm")),
                                         ReadBoolean(optionsElement, "showHiddenLines"), style, titleFields,
                                         ProjectionPlanAnnotationOptions.None,
                                         ProjectionDrawingSettings.CreateLegacyViewDefaults(kind), hiddenCategoryKeys,
                                         planStyles)
  End Function

  ''' <summary>
  ''' Produces children in the order the reader lists them, although the reader does not enforce
  ''' order. Enum values are written with ToString and must match the strings accepted by ReadKind,
  ''' ReadSelectionMode and ReadPlanStyles.
  ''' </summary>
  Friend Shared Function CreateSettingsElement(settings As ProjectionDrawingSettings) As XElement
    If settings Is Nothing Then
      Throw New ArgumentNullException(NameOf(settings))
    End If
    If Not settings.UsesLegacyViewDefaults Then
      Throw New InvalidOperationException("Формат .ibprojection не сохраняет пользовательские настройки видов. Используйте формат .ibwork.")
    End If
    Dim referencesElement = New XElement("References")
    For Each reference In settings.References
      referencesElement.Add(New XElement("Reference",
                                        New XAttribute("rawElementId", reference.RawElementId),
                                        New XAttribute("logicalKind", reference.LogicalKind),
                                        New XAttribute("representation", "Model")))
    Next
    ' The integer version attribute is written as "3", the same text the reader compares against.
    Return New XElement("ProjectionDrawingSettings",
                        New XAttribute("version", CurrentVersion),
                        New XAttribute("modelUnits", "m"),
                        New XAttribute("paperUnits", "mm"),
                        New XAttribute("paperAxes", "x-right-y-down"),
                        New XElement("Scope",
                                     New XAttribute("bridgeId", settings.Scope.BridgeId),
                                     New XAttribute("axisRawId", settings.Scope.SupportAxisRawId)),
                        New XElement("Drawing",
                                     New XAttribute("kind", settings.Kind.ToString()),
                                     New XAttribute("selectionMode", settings.SelectionMode.ToString())),
                        referencesElement,
                        New XElement("Layout",
                                     New XAttribute("scaleDenominator", Number(settings.ScaleDenominator)),
                                     New XAttribute("originXmm", Number(settings.Origin.X)),
                                     New XAttribute("originYmm", Number(settings.Origin.Y))),
                        CubeDrawingFileStore.CreateStyleElement("Style", settings.Style),
                        New XElement("Title",
                                     New XAttribute("designation", settings.TitleFields.Designation),
                                     New XAttribute("drawingName", settings.TitleFields.DrawingName),
                                     New XAttribute("material", settings.TitleFields.Material),
                                     New XAttribute("organization", settings.TitleFields.Organization)),
                        New XElement("Options",
                                     New XAttribute("showHiddenLines", BooleanValue(settings.ShowHiddenLines))),
                        New XElement("PlanVisibility",
                                     settings.HiddenPlanCategoryKeys.Select(
                                       Function(key) New XElement("HiddenCategory", New XAttribute("key", key)))),
                        CreatePlanStyles(settings.PlanCategoryStyles))
  End Function

  ''' <summary>
  ''' Optional attributes are written only when the value is present. Colors use six uppercase hex
  ''' digits, so 255 becomes "0000FF". A value outside 0 to 0xFFFFFF yields a different length,
  ''' which the reader rejects. A style with no overrides produces a key-only Category, which the
  ''' reader also rejects.
  ''' </summary>
  Private Shared Function CreatePlanStyles(styles As IEnumerable(Of ProjectionPlanCategoryStyle)) As XElement
    Dim element = New XElement("PlanStyles")
    For Each style In styles
      Dim categoryElement = New XElement("Category",
                                         New XAttribute("key", style.CategoryKey))
      If style.StrokeRgb.HasValue Then
        categoryElement.Add(New XAttribute("color", style.StrokeRgb.Value.ToString("X6", CultureInfo.InvariantCulture)))
      End If
      If style.LineWidthMm.HasValue Then
        categoryElement.Add(New XAttribute("widthMm", Number(style.LineWidthMm.Value)))
      End If
      If style.LinePattern.HasValue Then
        categoryElement.Add(New XAttribute("pattern", style.LinePattern.Value.ToString()))
      End If
      element.Add(categoryElement)
    Next
    Return element
  End Function

  ''' <summary>
  ''' Attributes here are optional, so RequireAttributes cannot be used on each Category. The loop
  ''' checks for namespaces, duplicates and names outside the four allowed ones.
  ''' </summary>
  Private Shared Function ReadPlanStyles(element As XElement) As IReadOnlyList(Of ProjectionPlanCategoryStyle)
    RequireAttributes(element)
    Dim styles = New List(Of ProjectionPlanCategoryStyle)()
    Dim categoryKeys = New HashSet(Of String)(StringComparer.Ordinal)
    For Each categoryElement In RequireRepeatedChildren(element, "Category")
      Dim attributeNames = New HashSet(Of String)(StringComparer.Ordinal)
      For Each attribute In categoryElement.Attributes()
        If attribute.IsNamespaceDeclaration OrElse
           attribute.Name.NamespaceName.Length <> 0 OrElse
           Not attributeNames.Add(attribute.Name.LocalName) OrElse
           Not {"key", "color", "widthMm", "pattern"}.Contains(attribute.Name.LocalName, StringComparer.Ordinal) Then
          Throw SchemaError("Неизвестный или повторяющийся атрибут стиля категории плана.")
        End If
      Next
      If Not attributeNames.Contains("key") Then
        Throw SchemaError("Отсутствует ключ стиля категории плана.")
      End If
      ' A count of one means only the key is present, which the format treats as an invalid empty
      ' override.
      If attributeNames.Count = 1 Then
        Throw SchemaError("Стиль категории плана не содержит переопределений.")
      End If
      RequireLeaf(categoryElement)
      Dim key = CStr(categoryElement.Attribute("key"))
      If String.IsNullOrWhiteSpace(key) OrElse Not categoryKeys.Add(key) Then
        Throw SchemaError("Ключ стиля категории плана не задан или повторяется.")
      End If
      Dim color As Integer? = Nothing
      Dim colorAttribute = categoryElement.Attribute("color")
      If colorAttribute IsNot Nothing Then
        Dim colorText = colorAttribute.Value
        Dim colorValue As Integer
        ' Exactly six hex digits are required, with no prefix or sign, and lowercase is accepted.
        ' For example, "00FF80" parses to 65408.
        If colorText.Length <> 6 OrElse
           Not Integer.TryParse(colorText, NumberStyles.AllowHexSpecifier,
                                CultureInfo.InvariantCulture, colorValue) Then
          Throw SchemaError("Цвет стиля категории плана должен содержать шесть шестнадцатеричных цифр.")
        End If
        color = colorValue
      End If
      Dim lineWidth As Double? = Nothing
      If categoryElement.Attribute("widthMm") IsNot Nothing Then
        ' Width is checked only for being a finite number; no range is enforced here.
        lineWidth = ReadDouble(categoryElement, "widthMm")
      End If
      Dim pattern As ProjectionPlanLinePattern? = Nothing
      Dim patternAttribute = categoryElement.Attribute("pattern")
      If patternAttribute IsNot Nothing Then
        ' Matching is case-sensitive against the enum names written by CreatePlanStyles.
        Select Case patternAttribute.Value
          Case "Solid"
            pattern = ProjectionPlanLinePattern.Solid
          Case "Dashed"
            pattern = ProjectionPlanLinePattern.Dashed
          Case "DashDot"
            pattern = ProjectionPlanLinePattern.DashDot
          Case Else
            Throw SchemaError("Недопустимый тип линии категории плана.")
        End Select
      End If
      styles.Add(New ProjectionPlanCategoryStyle(key, color, lineWidth, pattern))
    Next
    Return styles.AsReadOnly()
  End Function

  Private Shared Function ReadKind(value As String) As ProjectionDrawingKind
    Select Case value
      Case "BridgePlan" : Return ProjectionDrawingKind.BridgePlan
      Case "ElementOrthographic" : Return ProjectionDrawingKind.ElementOrthographic
      Case Else : Throw SchemaError("Неизвестный тип проекционного чертежа.")
    End Select
  End Function

  Private Shared Function ReadSelectionMode(value As String) As ProjectionSelectionMode
    Select Case value
      Case "All" : Return ProjectionSelectionMode.All
      Case "Selected" : Return ProjectionSelectionMode.Selected
      Case Else : Throw SchemaError("Неизвестный режим выбора моделей.")
    End Select
  End Function

  ''' <summary>
  ''' DTDs are prohibited and no resolver is set, so entity declarations and external references are
  ''' refused. The file is shared for reading only while it is parsed.
  ''' </summary>
  Private Shared Function LoadXml(path As String) As XDocument
    ValidatePath(path)
    Dim settings As XmlReaderSettings = New XmlReaderSettings With
      {
        .DtdProcessing = DtdProcessing.Prohibit,
        .XmlResolver = Nothing,
        .MaxCharactersInDocument = MaximumCharacters
      }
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
  ''' The temporary file sits in the target's directory so Replace or Move stays on the same volume.
  ''' A GUID in its name plus CreateNew prevents clobbering an existing file.
  ''' </summary>
  Private Shared Sub SaveAtomically(path As String, xml As XDocument, verifier As Func(Of String, Boolean))
    ValidatePath(path)
    ' Resolves relative paths. A root or unresolvable directory yields an empty directory name and
    ' is reported as not found.
    Dim fullPath = System.IO.Path.GetFullPath(path)
    Dim directory = System.IO.Path.GetDirectoryName(fullPath)
    If String.IsNullOrEmpty(directory) OrElse Not System.IO.Directory.Exists(directory) Then
      Throw New DirectoryNotFoundException("Каталог файла проекционного чертежа не найден.")
    End If
    Dim temporaryPath = System.IO.Path.Combine(directory,
                                               $"{System.IO.Path.GetFileName(fullPath)}.{Guid.NewGuid():N}.tmp")
    Try
      ' UTF-8 without a byte-order mark, LF line endings and indentation. The Require helpers
      ' accept the whitespace-only text nodes this indentation may produce.
      Dim settings As XmlWriterSettings = New XmlWriterSettings With
        {
          .Encoding = New UTF8Encoding(False),
          .Indent = True,
          .NewLineChars = ControlChars.Lf,
          .NewLineHandling = NewLineHandling.Replace
        }
      Using stream = New FileStream(temporaryPath, FileMode.CreateNew, FileAccess.Write, FileShare.None)
        ' The writer is flushed into the stream, and Flush(True) then pushes the bytes to disk
        ' before the streams close and the file is verified.
        Using writer = XmlWriter.Create(stream, settings)
          xml.Save(writer)
          writer.Flush()
          stream.Flush(True)
        End Using
      End Using
      ' Runs after both Using blocks have closed the file, so Load can open it. A false result
      ' leaves the existing target untouched.
      If Not verifier(temporaryPath) Then
        Throw New InvalidDataException("Проверка записанного файла не пройдена.")
      End If
      ' File.Replace needs an existing destination, so a first save uses Move instead. No backup
      ' copy is kept.
      If System.IO.File.Exists(fullPath) Then
        System.IO.File.Replace(temporaryPath, fullPath, Nothing)
      Else
        System.IO.File.Move(temporaryPath, fullPath)
      End If
    Finally
      ' After success the temporary file has already been moved away. After any failure, including
      ' a verifier exception, it is removed here.
      If System.IO.File.Exists(temporaryPath) Then
        System.IO.File.Delete(temporaryPath)
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Besides the root, the document may contain only whitespace text. Comments and processing
  ''' instructions fail, while the XML declaration is not a node and is allowed.
  ''' </summary>
  Private Shared Function RequireRoot(xml As XDocument, expectedName As String) As XElement
    If xml.Root Is Nothing OrElse
       xml.Root.Name.NamespaceName.Length <> 0 OrElse
       Not String.Equals(xml.Root.Name.LocalName, expectedName, StringComparison.Ordinal) Then
      Throw SchemaError("Неожиданный корневой элемент.")
    End If
    For Each node In xml.Nodes()
      If Not ReferenceEquals(node, xml.Root) Then
        Dim text = TryCast(node, XText)
        If text Is Nothing OrElse Not String.IsNullOrWhiteSpace(text.Value) Then
          Throw SchemaError("Документ содержит неизвестный узел.")
        End If
      End If
    Next
    Return xml.Root
  End Function

  ''' <summary>
  ''' Each present attribute must remove one expected name, so unexpected or namespaced attributes
  ''' fail immediately. Any name left over afterwards is missing. With no names given, the element
  ''' must have no attributes. A Nothing element is reported as a missing element.
  ''' </summary>
  Private Shared Sub RequireAttributes(element As XElement, ParamArray expectedNames() As String)
    If element Is Nothing Then
      Throw SchemaError("Отсутствует обязательный элемент.")
    End If
    Dim expected = New HashSet(Of String)(expectedNames, StringComparer.Ordinal)
    For Each attribute In element.Attributes()
      If attribute.IsNamespaceDeclaration OrElse
         attribute.Name.NamespaceName.Length <> 0 OrElse
         Not expected.Remove(attribute.Name.LocalName) Then
        Throw SchemaError("Неизвестный или повторяющийся атрибут.")
      End If
    Next
    If expected.Count <> 0 Then
      Throw SchemaError("Отсутствует обязательный атрибут.")
    End If
  End Sub

  ''' <summary>
  ''' Removing from the set rejects a second occurrence, for example two Style elements, as well as
  ''' unknown names.
  ''' </summary>
  Private Shared Sub RequireChildren(element As XElement, ParamArray expectedNames() As String)
    Dim expected = New HashSet(Of String)(expectedNames, StringComparer.Ordinal)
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
  ''' The children are collected into a list, so the whole container is validated before the caller
  ''' starts building objects. Zero children are allowed.
  ''' </summary>
  Private Shared Function RequireRepeatedChildren(element As XElement, expectedName As String) As IEnumerable(Of XElement)
    Dim children = New List(Of XElement)()
    For Each child In RequireElementChildren(element)
      If Not String.Equals(child.Name.LocalName, expectedName, StringComparison.Ordinal) Then
        Throw SchemaError("Неизвестный дочерний элемент.")
      End If
      children.Add(child)
    Next
    Return children
  End Function

  ''' <summary>
  ''' Whitespace text is tolerated between children. Any other node, such as a comment or non-blank
  ''' text, is rejected, as is any namespaced element.
  ''' </summary>
  Private Shared Function RequireElementChildren(element As XElement) As IEnumerable(Of XElement)
    Dim children = New List(Of XElement)()
    For Each node In element.Nodes()
      Dim child = TryCast(node, XElement)
      If child Is Nothing Then
        Dim text = TryCast(node, XText)
        If text Is Nothing OrElse Not String.IsNullOrWhiteSpace(text.Value) Then
          Throw SchemaError("Контейнер содержит недопустимый узел или текст.")
        End If
      Else
        If child.Name.NamespaceName.Length <> 0 Then
          Throw SchemaError("Пространства имён не поддерживаются.")
        End If
        children.Add(child)
      End If
    Next
    Return children
  End Function

  ''' <summary>
  ''' Checks content only; callers pair it with RequireAttributes to constrain attributes.
  ''' </summary>
  Private Shared Sub RequireLeaf(element As XElement)
    For Each node In element.Nodes()
      Dim text = TryCast(node, XText)
      If text Is Nothing OrElse Not String.IsNullOrWhiteSpace(text.Value) Then
        Throw SchemaError("Элемент не должен содержать текст или дочерние узлы.")
      End If
    Next
  End Sub

  ''' <summary>
  ''' A missing attribute converts to Nothing and never equals the expected value, so absence also
  ''' fails. The comparison is case-sensitive.
  ''' </summary>
  Private Shared Sub RequireAttribute(element As XElement, name As String, expectedValue As String)
    If Not String.Equals(CStr(element.Attribute(name)), expectedValue, StringComparison.Ordinal) Then
      Throw SchemaError($"Неподдерживаемое значение атрибута {name}.")
    End If
  End Sub

  ''' <summary>
  ''' Only lowercase "true" and "false" are accepted, which are exactly the strings BooleanValue
  ''' writes.
  ''' </summary>
  Private Shared Function ReadBoolean(element As XElement, attributeName As String) As Boolean
    Select Case CStr(element.Attribute(attributeName))
      Case "true" : Return True
      Case "false" : Return False
      Case Else : Throw SchemaError("Недопустимое логическое значение.")
    End Select
  End Function

  ''' <summary>
  ''' Invariant culture with NumberStyles.Float allows a sign, a decimal point and an exponent but
  ''' no thousands separators, so "1,5" fails. "NaN" and infinity parse successfully, so they are
  ''' rejected by the explicit checks. A missing attribute also fails.
  ''' </summary>
  Private Shared Function ReadDouble(element As XElement, attributeName As String) As Double
    Dim value As Double
    If Not Double.TryParse(CStr(element.Attribute(attributeName)), NumberStyles.Float,
                           CultureInfo.InvariantCulture, value) OrElse
       Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
      Throw SchemaError("Недопустимое числовое значение.")
    End If
    Return value
  End Function

  ''' <summary>
  ''' The round-trip format reloads to the identical double, which the semantic comparison in Save
  ''' relies on.
  ''' </summary>
  Private Shared Function Number(value As Double) As String
    Return value.ToString("R", CultureInfo.InvariantCulture)
  End Function

  Private Shared Function BooleanValue(value As Boolean) As String
    Return If(value, "true", "false")
  End Function

  ''' <summary>
  ''' A null, empty or whitespace path fails before any file access.
  ''' </summary>
  Private Shared Sub ValidatePath(path As String)
    If String.IsNullOrWhiteSpace(path) Then
      Throw New ArgumentException("Не указан путь к файлу.", NameOf(path))
    End If
  End Sub

  ''' <summary>
  ''' All schema failures use this type, which Load lets through unchanged.
  ''' </summary>
  Private Shared Function SchemaError(message As String) As InvalidDataException
    Return New InvalidDataException(message)
  End Function
End Class
End Namespace
