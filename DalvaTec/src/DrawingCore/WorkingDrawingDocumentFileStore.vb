' Stores a book of working-drawing pages as one strictly validated XML document. The root carries
' the version and unit attributes and has three children in a fixed order: the base book written
' by WorkingDrawingBookFileStore, a PageAnnotations container and a PageViews container, each
' holding one Page per book page in the same order. Save removes annotations and real view
' settings from the pages before handing them to the base store, then writes both separately. Load
' reads the base book first, then the views, rebuilds each page's settings from those views, and
' then reads annotations against them. Save writes to a temporary file, reloads it with Load and
' compares it before replacing the target.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Linq
Imports DalvaTec.PipeDrawings
Imports Topomatic.FoundationClasses

Namespace DrawingCore
''' <summary>Прочитать и записать единственный рабочий чертеж в формате version 17.</summary>
Public NotInheritable Class WorkingDrawingDocumentFileStore

    ''' <summary>
    ''' Version that Save writes into the root "version" attribute. Load accepts this value and the
    ''' two older values below; any other text is rejected.
    ''' </summary>
    Public Const CurrentVersion As Integer = 17
    ''' <summary>
    ''' Version from which ModelEdgePoint and ProjectedIntersection anchor kinds are accepted;
    ''' ReadWitnessInScope rejects them in lower versions.
    ''' </summary>
    Private Const ExactAnchorVersion As Integer = 16
    Private Const CompatibilityVersion As Integer = 16
    ''' <summary>
    ''' Oldest version Load accepts. It differs from version 16 only in the anchor kinds that
    ''' ReadWitnessInScope allows.
    ''' </summary>
    Private Const LegacyVersion As Integer = 15
    ''' <summary>
    ''' Byte limit of 64 MiB. Load checks it before parsing, and SaveAtomically checks it on the
    ''' temporary file before verifying it.
    ''' </summary>
    Private Const MaximumDocumentBytes As Long = 64L * 1024L * 1024L
    ''' <summary>
    ''' Passed to XmlReaderSettings.MaxCharactersInDocument, so the reader itself fails with an
    ''' XmlException once a document exceeds this many characters.
    ''' </summary>
    Private Const MaximumCharacters As Long = 64L * 1024L * 1024L

    ''' <summary>
    ''' Private constructor: the class is only a holder for shared members and is never
    ''' instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Writes the whole book to path and verifies it by reading it back. Throws
    ''' ArgumentNullException for a missing definition and ArgumentException for a blank path.
    ''' </summary>
    Public Shared Sub Save(path As String, definition As WorkingDrawingBookDefinition)
        If definition Is Nothing Then Throw New ArgumentNullException(NameOf(definition))
        ValidatePath(path)
        ' The base store receives copies of the pages with legacy default views and empty
        ' annotations. The real views and annotations are written in the PageViews and
        ' PageAnnotations containers, and Load puts them back into the pages.
        Dim basePages = New List(Of WorkingDrawingPageDefinition)()
        For Each page In definition.Pages
            basePages.Add(New WorkingDrawingPageDefinition(page.Id, page.Name, CreateLegacySettings(page.Settings), page.PageFormat, page.TitleProfile, page.TitleMetadata, ProjectionAnnotationDocument.Empty))
        Next
        Dim baseDefinition = New WorkingDrawingBookDefinition(basePages)
        Dim pageAnnotations = New XElement("PageAnnotations")
        ' Annotation blocks are written in page order and carry the page id, because Load matches
        ' them to pages by position and then checks the id.
        For Each page In definition.Pages
            pageAnnotations.Add(New XElement("Page", New XAttribute("id", page.Id), CreateAnnotationsElement(page.Annotations)))
        Next
        ' The child order here (book, PageAnnotations, PageViews) must stay the same as the order
        ' Load checks for the root's three children.
        Dim root = New XElement("WorkingDrawingDocument",
                                New XAttribute("version", CurrentVersion),
                                New XAttribute("modelUnits", "m"),
                                New XAttribute("paperUnits", "mm"),
                                New XAttribute("paperAxes", "x-right-y-down"),
                                WorkingDrawingBookFileStore.CreateDocumentElement(baseDefinition),
                                pageAnnotations,
                                CreatePageViewsElement(definition))
        Dim xml = New XDocument(root)
        ' The definition is passed along so the written file can be reloaded and compared with it
        ' before the target is touched.
        SaveAtomically(path, xml, definition)
    End Sub

    ''' <summary>
    ''' Reads and fully validates a book. Schema, XML and value errors come out as
    ''' InvalidDataException. I/O errors such as a missing file are not caught, and a blank path
    ''' fails earlier with ArgumentException.
    ''' </summary>
    Public Shared Function Load(path As String) As WorkingDrawingBookDefinition
        ValidatePath(path)
        Try
            Dim info = New FileInfo(path)
            ' Size is checked from file metadata before any parsing, so an oversized file is
            ' rejected without reading it.
            If info.Length > MaximumDocumentBytes Then Throw SchemaError("Файл рабочего чертежа слишком велик.")
            ' DTDs are prohibited and no resolver is set, so no external entities or documents are
            ' fetched. The character cap bounds memory use while parsing.
            Dim settings = New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Prohibit, .XmlResolver = Nothing, .MaxCharactersInDocument = MaximumCharacters}
            Dim xml As XDocument
            Using stream = New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)
                Using reader = XmlReader.Create(stream, settings)
                    ' PreserveWhitespace keeps whitespace text nodes. Children accepts them
                    ' between elements, and ExactText returns text content exactly as written.
                    xml = XDocument.Load(reader, LoadOptions.PreserveWhitespace)
                End Using
            End Using
            Dim root = RequireRoot(xml)
            RequireAttributes(root, "version", "modelUnits", "paperUnits", "paperAxes")
            Dim versionText = CStr(root.Attribute("version"))
            Dim documentVersion As Integer
            ' The version is matched as an exact string, so forms such as "017" or " 17" fail even
            ' though they would parse as numbers.
            Select Case versionText
                Case CurrentVersion.ToString(CultureInfo.InvariantCulture)
                    documentVersion = CurrentVersion
                Case ExactAnchorVersion.ToString(CultureInfo.InvariantCulture)
                    documentVersion = ExactAnchorVersion
                Case LegacyVersion.ToString(CultureInfo.InvariantCulture)
                    documentVersion = LegacyVersion
                Case Else
                    Throw SchemaError("Неподдерживаемая версия рабочего чертежа.")
            End Select
            ' Units and axes are fixed values: coordinates are stored in metres for the model and
            ' millimetres for paper, with y pointing down.
            RequireValue(root, "modelUnits", "m")
            RequireValue(root, "paperUnits", "mm")
            RequireValue(root, "paperAxes", "x-right-y-down")
            Dim rootChildren = Children(root)
            ' Exactly three children in this order. Because the check uses only local names,
            ' Children has already made sure none of them has a namespace.
            If rootChildren.Count <> 3 OrElse rootChildren(0).Name.LocalName <> "WorkingDrawingBook" OrElse rootChildren(1).Name.LocalName <> "PageAnnotations" OrElse rootChildren(2).Name.LocalName <> "PageViews" Then Throw SchemaError("Рабочий чертёж должен содержать WorkingDrawingBook, PageAnnotations и допустимый слой видов в заданном порядке.")
            ' The base book is read first because its page count, ids and scopes drive the checks
            ' on both containers that follow.
            Dim baseDefinition = WorkingDrawingBookFileStore.ReadDocumentElement(rootChildren(0))
            ' Views are read before annotations because every annotation's viewId has to be
            ' resolved against the views of its own page.
            Dim pageViews = ReadPageViewsElement(rootChildren(2), baseDefinition, documentVersion)
            Dim viewSettings = New List(Of ProjectionDrawingSettings)()
            For index = 0 To baseDefinition.Pages.Count - 1
                ' Replaces the legacy default views stored in the base book with the views read
                ' from PageViews. Index i of pageViews belongs to page i.
                viewSettings.Add(CreateSettingsWithViews(baseDefinition.Pages(index).Settings, pageViews(index)))
            Next
            Dim annotationsContainer = rootChildren(1)
            ' Calling RequireAttributes with no names means the container must have no attributes
            ' at all.
            RequireAttributes(annotationsContainer)
            Dim annotationPages = Children(annotationsContainer)
            If annotationPages.Count <> baseDefinition.Pages.Count Then Throw SchemaError("Количество блоков аннотаций не соответствует количеству листов.")
            Dim annotations = New List(Of ProjectionAnnotationDocument)()
            For index = 0 To baseDefinition.Pages.Count - 1
                Dim pageElement = annotationPages(index)
                If pageElement.Name.LocalName <> "Page" Then Throw SchemaError("Неизвестный элемент в PageAnnotations.")
                RequireAttributes(pageElement, "id")
                Dim page = baseDefinition.Pages(index)
                ' The block's position and id must both match the page. For example, two pages
                ' written in swapped order fail here, even though the counts agree.
                If Not String.Equals(CStr(pageElement.Attribute("id")), page.Id, StringComparison.Ordinal) Then Throw SchemaError("Порядок или идентификатор блока аннотаций не соответствует листу.")
                Dim pageChildren = Children(pageElement)
                If pageChildren.Count <> 1 OrElse pageChildren(0).Name.LocalName <> "ProjectionAnnotations" Then Throw SchemaError("Лист должен содержать один ProjectionAnnotations.")
                Dim settingsAtIndex = viewSettings(index)
                ' Annotation references take the page's scope, and their view ids resolve against
                ' the rebuilt view list of the same index.
                annotations.Add(ReadAnnotationsElement(pageChildren(0), settingsAtIndex.Scope, settingsAtIndex.Views, documentVersion))
            Next
            ' Final pages join the base data, the rebuilt settings and the annotations. All three
            ' lists are aligned by page index.
            Dim completePages = New List(Of WorkingDrawingPageDefinition)()
            For index = 0 To baseDefinition.Pages.Count - 1
                Dim page = baseDefinition.Pages(index)
                Dim pageSettings = viewSettings(index)
                completePages.Add(New WorkingDrawingPageDefinition(page.Id, page.Name, pageSettings, page.PageFormat, page.TitleProfile, page.TitleMetadata, annotations(index)))
            Next
            Return New WorkingDrawingBookDefinition(completePages)
        Catch error1 As InvalidDataException
            Throw
        Catch error2 As XmlException
            ' Malformed XML, DTD use and exceeding the character limit surface from the reader as
            ' XmlException.
            Throw New InvalidDataException("Файл рабочего чертежа содержит недопустимый XML.", error2)
        Catch error3 As Exception When TypeOf error3 Is ArgumentException OrElse TypeOf error3 Is FormatException OrElse TypeOf error3 Is OverflowException OrElse TypeOf error3 Is InvalidOperationException
            Throw New InvalidDataException("Файл рабочего чертежа имеет недопустимую структуру или значения.", error3)
        End Try
    End Function

    ''' <summary>
    ''' Copies every setting unchanged except the view list, which is replaced by the defaults
    ''' CreateLegacyViewDefaults gives for the page's projection kind.
    ''' </summary>
    Private Shared Function CreateLegacySettings(settings As ProjectionDrawingSettings) As ProjectionDrawingSettings
        Return New ProjectionDrawingSettings(settings.Scope, settings.Kind, settings.SelectionMode, settings.References,
                                             settings.ScaleDenominator, settings.Origin, settings.ShowHiddenLines,
                                             settings.Style, settings.TitleFields, settings.PlanAnnotationOptions,
                                             ProjectionDrawingSettings.CreateLegacyViewDefaults(settings.Kind),
                                             settings.HiddenPlanCategoryKeys, settings.PlanCategoryStyles)
    End Function

    ''' <summary>
    ''' Same copy as CreateLegacySettings, but with the given views; Load uses it to rebuild each
    ''' page's settings.
    ''' </summary>
    Private Shared Function CreateSettingsWithViews(settings As ProjectionDrawingSettings, views As IEnumerable(Of ProjectionViewSettings)) As ProjectionDrawingSettings
        Return New ProjectionDrawingSettings(settings.Scope, settings.Kind, settings.SelectionMode, settings.References,
                                             settings.ScaleDenominator, settings.Origin, settings.ShowHiddenLines,
                                             settings.Style, settings.TitleFields, settings.PlanAnnotationOptions,
                                             views, settings.HiddenPlanCategoryKeys, settings.PlanCategoryStyles)
    End Function

    ''' <summary>
    ''' Builds PageViews with one Page per book page and one View per view setting, in collection
    ''' order. Load requires the first three views to be the canonical Front, Top and Left views,
    ''' and any extra views to follow in strictly ascending ordinal id order. A book whose views
    ''' break this fails the read-back in SaveAtomically.
    ''' </summary>
    Private Shared Function CreatePageViewsElement(definition As WorkingDrawingBookDefinition) As XElement
        Dim container = New XElement("PageViews")
        For Each page In definition.Pages
            Dim pageElement = New XElement("Page", New XAttribute("id", page.Id))
            For Each viewSettings In page.Settings.Views
                Dim sectionElements = New XElement("SectionElements")
                ' Section overrides are written in collection order. Load requires them strictly
                ' ascending by ProjectionSectionElementOverride.CompareReferences, so duplicates
                ' or unsorted entries fail verification.
                For Each pair In viewSettings.SectionElements
                    Dim element = pair.Reference
                    sectionElements.Add(New XElement("Element",
                        New XAttribute("rawElementId", element.RawElementId),
                        New XAttribute("semanticKey", element.SemanticKey),
                        New XAttribute("logicalKind", element.LogicalKind),
                        New XAttribute("representation", element.Representation.ToString()),
                        New XAttribute("visibleInView", If(pair.VisibleInView, "true", "false")),
                        New XAttribute("includeInSection", If(pair.IncludeInSection, "true", "false")),
                        New XAttribute("allowCut", If(pair.AllowCut, "true", "false"))))
                Next
                ' Booleans are written as lowercase "true"/"false" and numbers through Number,
                ' which are the only forms ParseBoolean and ParseNumber accept.
                Dim viewElement = New XElement("View",
                    New XAttribute("id", viewSettings.ViewId),
                    New XAttribute("kind", viewSettings.View.ToString()),
                    New XAttribute("enabled", If(viewSettings.Enabled, "true", "false")),
                    New XAttribute("linkedToFront", If(viewSettings.LinkedToFront, "true", "false")),
                    New XAttribute("offsetXmm", Number(viewSettings.PaperOffset.X)),
                    New XAttribute("offsetYmm", Number(viewSettings.PaperOffset.Y)),
                    New XAttribute("hiddenMode", viewSettings.HiddenMode.ToString()),
                    New XAttribute("sectionMode", viewSettings.SectionMode.ToString()),
                    New XAttribute("localCoordinateMetres", Number(viewSettings.LocalCoordinateMetres)),
                    New XAttribute("sectionDesignation", viewSettings.SectionDesignation),
                    New XAttribute("sectionCutHostViewId", viewSettings.SectionCutHostViewId),
                    New XAttribute("hatchEnabled", If(viewSettings.SectionHatch.Enabled, "true", "false")),
                    New XAttribute("hatchAngleDegrees", Number(viewSettings.SectionHatch.AngleDegrees)),
                    New XAttribute("hatchSpacingMm", Number(viewSettings.SectionHatch.SpacingMm)))
                ' The override attribute is present only when a value exists; Load treats its
                ' presence as the signal to read it.
                If viewSettings.ScaleDenominatorOverride.HasValue Then viewElement.Add(New XAttribute("scaleDenominatorOverride", Number(viewSettings.ScaleDenominatorOverride.Value)))
                ' beamRowNumber is written only in BeamRowSectionOnly mode. Load allows the
                ' attribute in that mode and rejects it as unknown in any other.
                If viewSettings.SectionMode = ProjectionSectionMode.BeamRowSectionOnly Then
                    viewElement.Add(New XAttribute("beamRowNumber", viewSettings.BeamRowNumber.Value.ToString(CultureInfo.InvariantCulture)))
                End If
                viewElement.Add(sectionElements)
                pageElement.Add(viewElement)
            Next
            container.Add(pageElement)
        Next
        Return container
    End Function

    ''' <summary>
    ''' Returns one view list per page, in page order. It checks element names, attribute sets, id
    ''' uniqueness, canonical view order, section override order and all value formats.
    ''' </summary>
    Private Shared Function ReadPageViewsElement(element As XElement, baseDefinition As WorkingDrawingBookDefinition, documentVersion As Integer) As List(Of IReadOnlyList(Of ProjectionViewSettings))
        RequireAttributes(element)
        Dim pages = Children(element)
        If pages.Count <> baseDefinition.Pages.Count Then Throw SchemaError("Количество блоков видов не соответствует количеству листов.")
        ' Canonical slots: view 0 must be Front, 1 Top, 2 Left, each with the id
        ' ProjectionViewIdentity.CanonicalId gives for that kind.
        Dim canonicalKinds = New ProjectionKind() {ProjectionKind.Front, ProjectionKind.Top, ProjectionKind.Left}
        Dim result = New List(Of IReadOnlyList(Of ProjectionViewSettings))()
        For pageIndex = 0 To baseDefinition.Pages.Count - 1
            Dim pageElement = pages(pageIndex)
            If pageElement.Name.LocalName <> "Page" Then Throw SchemaError("Неизвестный элемент в PageViews.")
            RequireAttributes(pageElement, "id")
            Dim page = baseDefinition.Pages(pageIndex)
            If Not String.Equals(CStr(pageElement.Attribute("id")), page.Id, StringComparison.Ordinal) Then Throw SchemaError("Порядок или идентификатор блока видов не соответствует листу.")
            Dim viewElements = Children(pageElement)
            If viewElements.Count < canonicalKinds.Length Then Throw SchemaError("Лист должен содержать как минимум три настройки видов.")
            Dim views = New List(Of ProjectionViewSettings)()
            ' Ordinal set of ids on this page. Duplicates fail here, including an extra view that
            ' reuses a canonical id.
            Dim viewIds = New HashSet(Of String)(StringComparer.Ordinal)
            ' Tracks the last id after the three canonical views. Extra ids must rise strictly, so
            ' "v2" after "v10" is accepted (ordinal '2' > '1') but "v10" after "v2" is not.
            Dim previousExtendedViewId As String = Nothing
            For viewIndex = 0 To viewElements.Count - 1
                Dim viewElement = viewElements(viewIndex)
                If viewElement.Name.LocalName <> "View" Then Throw SchemaError("Неизвестный элемент настройки вида.")
                ' sectionMode is parsed before the attribute check because it decides whether
                ' beamRowNumber is allowed. If the attribute is missing, the null value fails
                ' parsing and gives a schema error.
                Dim sectionMode = ParseEnumExact(Of ProjectionSectionMode)(CStr(viewElement.Attribute("sectionMode")), "sectionMode")
                Dim viewAttributeNames = New List(Of String) From {"id", "kind", "enabled", "linkedToFront", "offsetXmm", "offsetYmm", "hiddenMode", "sectionMode", "localCoordinateMetres", "sectionDesignation", "sectionCutHostViewId", "hatchEnabled", "hatchAngleDegrees", "hatchSpacingMm"}
                ' Optional attribute: it is added to the allowed set only when present, so the
                ' exact-set check accepts both forms.
                If viewElement.Attribute("scaleDenominatorOverride") IsNot Nothing Then viewAttributeNames.Add("scaleDenominatorOverride")
                If sectionMode = ProjectionSectionMode.BeamRowSectionOnly Then viewAttributeNames.Add("beamRowNumber")
                RequireAttributes(viewElement, viewAttributeNames.ToArray())
                Dim kind = ParseEnumExact(Of ProjectionKind)(CStr(viewElement.Attribute("kind")), "kind")
                Dim viewId = CStr(viewElement.Attribute("id"))
                If Not viewIds.Add(viewId) Then Throw SchemaError("Идентификатор вида повторяется.")
                ' Position decides the rule: indices 0–2 must match the canonical kind and id, and
                ' later indices must follow the ascending-id rule.
                If viewIndex < canonicalKinds.Length Then
                    If kind <> canonicalKinds(viewIndex) OrElse Not String.Equals(viewId, ProjectionViewIdentity.CanonicalId(canonicalKinds(viewIndex)), StringComparison.Ordinal) Then Throw SchemaError("Нарушен канонический порядок видов.")
                Else
                    If previousExtendedViewId IsNot Nothing AndAlso StringComparer.Ordinal.Compare(previousExtendedViewId, viewId) >= 0 Then Throw SchemaError("Нарушен канонический порядок дополнительных видов.")
                    previousExtendedViewId = viewId
                End If
                ' A View has exactly one child, SectionElements, even when it holds no overrides.
                Dim sectionContainers = Children(viewElement)
                If sectionContainers.Count <> 1 OrElse sectionContainers(0).Name.LocalName <> "SectionElements" Then Throw SchemaError("View должен содержать один SectionElements.")
                Dim sectionContainer = sectionContainers(0)
                RequireAttributes(sectionContainer)
                Dim elements = New List(Of ProjectionSectionElementOverride)()
                Dim previousElement As SourceElementReference = Nothing
                For Each child In Children(sectionContainer)
                    If child.Name.LocalName <> "Element" Then Throw SchemaError("Неизвестный элемент настройки разреза.")
                    Dim elementAttributeNames = New List(Of String) From {"rawElementId", "semanticKey", "logicalKind", "representation", "includeInSection", "allowCut"}
                    ' visibleInView exists only from version 17. In older files it must be absent,
                    ' because RequireAttributes rejects unknown names, and it is read as True
                    ' below.
                    If documentVersion >= CurrentVersion Then elementAttributeNames.Add("visibleInView")
                    RequireAttributes(child, elementAttributeNames.ToArray())
                    If Children(child).Count <> 0 Then Throw SchemaError("Element не должен содержать дочерние элементы.")
                    Dim representation = ParseEnumExact(Of SourceRepresentation)(CStr(child.Attribute("representation")), "representation")
                    ' Section overrides may point only at model elements, unlike annotation
                    ' bindings, which also allow plan geometry.
                    If representation <> SourceRepresentation.Model Then Throw SchemaError("Настройка разреза может ссылаться только на модель.")
                    ' The reference takes the scope of the page's base settings; scope is not
                    ' stored per element in the file.
                    Dim reference = New SourceElementReference(page.Settings.Scope, CStr(child.Attribute("rawElementId")), CStr(child.Attribute("semanticKey")), CStr(child.Attribute("logicalKind")), representation)
                    ' A strictly increasing order means any repeated reference is rejected as
                    ' well.
                    If previousElement IsNot Nothing AndAlso ProjectionSectionElementOverride.CompareReferences(previousElement, reference) >= 0 Then Throw SchemaError("Нарушен канонический порядок настроек элементов разреза.")
                    previousElement = reference
                    elements.Add(New ProjectionSectionElementOverride(reference, If(documentVersion >= CurrentVersion, ParseBoolean(CStr(child.Attribute("visibleInView"))), True), ParseBoolean(CStr(child.Attribute("includeInSection"))), ParseBoolean(CStr(child.Attribute("allowCut")))))
                Next
                Dim scaleOverride As Double? = Nothing
                If viewElement.Attribute("scaleDenominatorOverride") IsNot Nothing Then scaleOverride = ParseNumber(CStr(viewElement.Attribute("scaleDenominatorOverride")), "scaleDenominatorOverride")
                Dim beamRowNumber As Integer? = Nothing
                ' Parsed as a canonical integer, so "+3" or "03" is rejected even though
                ' Integer.TryParse would accept it.
                If sectionMode = ProjectionSectionMode.BeamRowSectionOnly Then beamRowNumber = ParseCanonicalInteger(CStr(viewElement.Attribute("beamRowNumber")), "beamRowNumber")
                ' Any argument checks inside the settings constructors throw exception types that
                ' Load wraps as invalid structure.
                views.Add(New ProjectionViewSettings(viewId, kind, ParseBoolean(CStr(viewElement.Attribute("enabled"))), New PaperPoint2(ParseNumber(CStr(viewElement.Attribute("offsetXmm")), "offsetXmm"), ParseNumber(CStr(viewElement.Attribute("offsetYmm")), "offsetYmm")), ParseEnumExact(Of ProjectionHiddenLineMode)(CStr(viewElement.Attribute("hiddenMode")), "hiddenMode"), sectionMode, ParseNumber(CStr(viewElement.Attribute("localCoordinateMetres")), "localCoordinateMetres"), New SupportHatchSettings(ParseBoolean(CStr(viewElement.Attribute("hatchEnabled"))), ParseNumber(CStr(viewElement.Attribute("hatchAngleDegrees")), "hatchAngleDegrees"), ParseNumber(CStr(viewElement.Attribute("hatchSpacingMm")), "hatchSpacingMm")), elements, scaleOverride, ParseBoolean(CStr(viewElement.Attribute("linkedToFront"))), beamRowNumber, CStr(viewElement.Attribute("sectionDesignation")), CStr(viewElement.Attribute("sectionCutHostViewId"))))
            Next
            result.Add(views)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Builds ProjectionAnnotations with all seven containers in a fixed order, each present even
    ''' when empty, which is exactly the layout ReadAnnotationsElement requires. Items are written
    ''' in collection order, while the reader requires strictly ascending ids or keys within each
    ''' container.
    ''' </summary>
    Friend Shared Function CreateAnnotationsElement(document As ProjectionAnnotationDocument) As XElement
        Dim bindings = New XElement("Bindings")
        For Each binding In document.Bindings
            Dim reference = binding.Reference
            bindings.Add(New XElement("Binding", New XAttribute("id", binding.BindingId), New XAttribute("rawElementId", reference.RawElementId), New XAttribute("semanticKey", reference.SemanticKey), New XAttribute("logicalKind", reference.LogicalKind), New XAttribute("representation", reference.Representation.ToString())))
        Next
        Dim dimensions = New XElement("LinearDimensions")
        For Each dimension In document.Dimensions
            ' Child order is FirstFeature, optional FirstWitness, SecondFeature, optional
            ' SecondWitness, optional TextOverride. The reader walks the children in this order.
            Dim element = New XElement("LinearDimension", New XAttribute("id", dimension.AnnotationId), New XAttribute("viewId", dimension.ViewId), New XAttribute("offsetXmm", Number(dimension.PaperManualOffset.X)), New XAttribute("offsetYmm", Number(dimension.PaperManualOffset.Y)))
            element.Add(CreateFeatureElement("FirstFeature", dimension.FirstFeature))
            If dimension.FirstWitness IsNot Nothing Then element.Add(CreateWitnessElement("FirstWitness", dimension.FirstWitness))
            element.Add(CreateFeatureElement("SecondFeature", dimension.SecondFeature))
            If dimension.SecondWitness IsNot Nothing Then element.Add(CreateWitnessElement("SecondWitness", dimension.SecondWitness))
            ' Text goes in as an XText child; ExactText reads it back character for character, and
            ' Entitize in SaveAtomically keeps line breaks intact.
            If dimension.TextOverride IsNot Nothing Then element.Add(New XElement("TextOverride", New XText(dimension.TextOverride)))
            dimensions.Add(element)
        Next
        Dim leaders = New XElement("Leaders")
        For Each leader In document.Leaders
            Dim element = New XElement("Leader", New XAttribute("id", leader.AnnotationId), New XAttribute("viewId", leader.ViewId), New XAttribute("offsetXmm", Number(leader.PaperManualOffset.X)), New XAttribute("offsetYmm", Number(leader.PaperManualOffset.Y)))
            element.Add(CreateFeatureElement("AnchorFeature", leader.AnchorFeature))
            If leader.AnchorWitness IsNot Nothing Then element.Add(CreateWitnessElement("AnchorWitness", leader.AnchorWitness))
            ' A leader always writes a Text element, so the reader requires it as the last child.
            element.Add(New XElement("Text", New XText(leader.Text)))
            leaders.Add(element)
        Next
        Dim levelMarks = New XElement("LevelMarks")
        For Each mark In document.LevelMarks
            Dim element = New XElement("LevelMark", New XAttribute("id", mark.AnnotationId), New XAttribute("viewId", mark.ViewId), New XAttribute("bindingId", mark.BindingId), New XAttribute("offsetXmm", Number(mark.PaperManualOffset.X)), New XAttribute("offsetYmm", Number(mark.PaperManualOffset.Y)), New XAttribute("datumMode", mark.DatumMode.ToString()), New XAttribute("datumElevationMetres", Number(mark.DatumElevationMetres)))
            ' Level marks always write a witness, unlike dimensions and leaders, where witnesses
            ' are optional.
            element.Add(CreateWitnessElement("AnchorWitness", mark.AnchorWitness))
            levelMarks.Add(element)
        Next
        Dim freeTexts = New XElement("FreeTexts")
        For Each item In document.FreeTexts
            ' Free text has no view id; it is placed only by its paper top-left point in
            ' millimetres.
            freeTexts.Add(New XElement("FreeText", New XAttribute("id", item.AnnotationId), New XAttribute("leftMm", Number(item.PaperTopLeft.X)), New XAttribute("topMm", Number(item.PaperTopLeft.Y)), New XElement("Text", New XText(item.Text))))
        Next
        Dim offsets = New XElement("AutomaticDimensionOffsets")
        For Each offset In document.AutomaticDimensionOffsets
            offsets.Add(New XElement("Offset", New XAttribute("dimensionKey", offset.DimensionKey), New XAttribute("offsetXmm", Number(offset.PaperManualOffset.X)), New XAttribute("offsetYmm", Number(offset.PaperManualOffset.Y))))
        Next
        Dim groups = New XElement("DimensionGroups")
        For Each group In document.DimensionGroups
            ' normalSign is an integer written in invariant form, which ParseCanonicalInteger
            ' requires when reading.
            Dim element = New XElement("Group", New XAttribute("id", group.GroupId), New XAttribute("viewId", group.ViewId), New XAttribute("orientation", group.Orientation.ToString()), New XAttribute("mode", group.Mode.ToString()), New XAttribute("normalSign", group.NormalSign.ToString(CultureInfo.InvariantCulture)), New XAttribute("spacingMm", Number(group.SpacingMm)))
            For Each key In group.MemberDimensionKeys
                element.Add(New XElement("Member", New XAttribute("dimensionKey", key)))
            Next
            groups.Add(element)
        Next
        Return New XElement("ProjectionAnnotations", New XAttribute("showAutomaticDimensions", If(document.ShowAutomaticDimensions, "true", "false")), bindings, dimensions, leaders, levelMarks, freeTexts, offsets, groups)
    End Function

    ''' <summary>
    ''' Reads one page's annotations. scope is attached to every binding and checked against
    ''' intersection arms, and views supplies the targets for viewId lookups. The seven containers
    ''' are read in order and each one enforces its own element names, attributes and id ordering.
    ''' </summary>
    Private Shared Function ReadAnnotationsElement(element As XElement, scope As SupportScope, views As IReadOnlyList(Of ProjectionViewSettings), documentVersion As Integer) As ProjectionAnnotationDocument
        RequireAttributes(element, "showAutomaticDimensions")
        Dim groups = Children(element)
        ' Exactly seven containers in the order CreateAnnotationsElement writes them; any missing,
        ' extra or reordered container is rejected.
        If groups.Count <> 7 OrElse groups(0).Name.LocalName <> "Bindings" OrElse groups(1).Name.LocalName <> "LinearDimensions" OrElse groups(2).Name.LocalName <> "Leaders" OrElse groups(3).Name.LocalName <> "LevelMarks" OrElse groups(4).Name.LocalName <> "FreeTexts" OrElse groups(5).Name.LocalName <> "AutomaticDimensionOffsets" OrElse groups(6).Name.LocalName <> "DimensionGroups" Then Throw SchemaError("ProjectionAnnotations содержит неверный состав или порядок контейнеров.")
        Dim bindings = New List(Of SourceElementBinding)()
        RequireAttributes(groups(0))
        Dim identities As String
        ' identities holds the previous id within the container being read. It is reset to Nothing
        ' before each container, so ids only have to be sorted within their own kind.
        identities = Nothing
        For Each item In Children(groups(0))
            If item.Name.LocalName <> "Binding" Then Throw SchemaError("Неизвестный элемент привязки.")
            RequireAttributes(item, "id", "rawElementId", "semanticKey", "logicalKind", "representation")
            If Children(item).Count <> 0 Then Throw SchemaError("Binding не должен содержать дочерние элементы.")
            Dim bindingId = CStr(item.Attribute("id"))
            RequireCanonicalId(identities, bindingId, "привязок")
            identities = bindingId
            Dim representation = ParseEnumExact(Of SourceRepresentation)(CStr(item.Attribute("representation")), "representation")
            ' Bindings accept Model or PlanGeometry representations; every other representation is
            ' rejected.
            If representation <> SourceRepresentation.Model AndAlso representation <> SourceRepresentation.PlanGeometry Then Throw SchemaError("Аннотация может ссылаться только на модель или плановую геометрию.")
            bindings.Add(New SourceElementBinding(bindingId, New SourceElementReference(scope, CStr(item.Attribute("rawElementId")), CStr(item.Attribute("semanticKey")), CStr(item.Attribute("logicalKind")), representation)))
        Next
        Dim dimensions = New List(Of ProjectionLinearDimensionIntent)()
        RequireAttributes(groups(1))
        identities = Nothing
        For Each item In Children(groups(1))
            If item.Name.LocalName <> "LinearDimension" Then Throw SchemaError("Неизвестный линейный размер.")
            RequireAttributes(item, "id", "viewId", "offsetXmm", "offsetYmm")
            Dim dimensionId = CStr(item.Attribute("id"))
            RequireCanonicalId(identities, dimensionId, "размеров")
            identities = dimensionId
            Dim parts = Children(item)
            ' index is a cursor over the children, and optional parts advance it only when
            ' present. For [FirstFeature, SecondFeature, TextOverride] the cursor ends at 3, equal
            ' to the count, so the dimension is accepted with no witnesses.
            Dim index = 0
            If parts.Count = 0 OrElse parts(index).Name.LocalName <> "FirstFeature" Then Throw SchemaError("LinearDimension содержит неверный состав или порядок элементов.")
            Dim first = ReadFeature(parts(index))
            index += 1
            Dim firstWitness As ProjectionAnchorWitness = Nothing
            If index < parts.Count AndAlso parts(index).Name.LocalName = "FirstWitness" Then
                firstWitness = ReadWitnessInScope(parts(index), documentVersion, scope)
                index += 1
            End If
            If index >= parts.Count OrElse parts(index).Name.LocalName <> "SecondFeature" Then Throw SchemaError("LinearDimension содержит неверный состав или порядок элементов.")
            Dim second = ReadFeature(parts(index))
            index += 1
            Dim secondWitness As ProjectionAnchorWitness = Nothing
            If index < parts.Count AndAlso parts(index).Name.LocalName = "SecondWitness" Then
                secondWitness = ReadWitnessInScope(parts(index), documentVersion, scope)
                index += 1
            End If
            Dim textOverride As String = Nothing
            If index < parts.Count AndAlso parts(index).Name.LocalName = "TextOverride" Then
                textOverride = ExactText(parts(index))
                index += 1
            End If
            ' Any child left after the optional parts, such as a second TextOverride or a witness
            ' out of order, leaves the cursor short of the count.
            If index <> parts.Count Then Throw SchemaError("LinearDimension содержит неверный состав или порядок элементов.")
            ' The resolved view supplies both the id and the projection kind that the dimension
            ' stores.
            Dim view = ResolveAnnotationView(CStr(item.Attribute("viewId")), views)
            dimensions.Add(New ProjectionLinearDimensionIntent(dimensionId, view.ViewId, view.View, first, second, ReadOffset(item), textOverride, firstWitness, secondWitness))
        Next
        Dim leaders = New List(Of ProjectionLeaderIntent)()
        RequireAttributes(groups(2))
        identities = Nothing
        For Each item In Children(groups(2))
            If item.Name.LocalName <> "Leader" Then Throw SchemaError("Неизвестная выноска.")
            RequireAttributes(item, "id", "viewId", "offsetXmm", "offsetYmm")
            Dim leaderId = CStr(item.Attribute("id"))
            RequireCanonicalId(identities, leaderId, "выносок")
            identities = leaderId
            Dim parts = Children(item)
            ' A leader has two or three children. [AnchorFeature, Text] leaves index 1 on Text,
            ' and [AnchorFeature, AnchorWitness, Text] moves it to 2; in both cases Text must be
            ' the last child.
            If parts.Count < 2 OrElse parts.Count > 3 OrElse parts(0).Name.LocalName <> "AnchorFeature" Then Throw SchemaError("Leader содержит неверный состав или порядок элементов.")
            Dim witness As ProjectionAnchorWitness = Nothing
            Dim index = 1
            If parts(index).Name.LocalName = "AnchorWitness" Then
                witness = ReadWitnessInScope(parts(index), documentVersion, scope)
                index += 1
            End If
            If index >= parts.Count OrElse parts(index).Name.LocalName <> "Text" OrElse index <> parts.Count - 1 Then Throw SchemaError("Leader содержит неверный состав или порядок элементов.")
            Dim view = ResolveAnnotationView(CStr(item.Attribute("viewId")), views)
            ' The anchor feature is parsed only after the whole child layout has been checked.
            leaders.Add(New ProjectionLeaderIntent(leaderId, view.ViewId, view.View, ReadFeature(parts(0)), ReadOffset(item), ExactText(parts(index)), witness))
        Next
        Dim marks = New List(Of ProjectionLevelMarkIntent)()
        RequireAttributes(groups(3))
        identities = Nothing
        For Each item In Children(groups(3))
            If item.Name.LocalName <> "LevelMark" Then Throw SchemaError("Неизвестная отметка уровня.")
            RequireAttributes(item, "id", "viewId", "bindingId", "offsetXmm", "offsetYmm", "datumMode", "datumElevationMetres")
            Dim markId = CStr(item.Attribute("id"))
            RequireCanonicalId(identities, markId, "отметок уровня")
            identities = markId
            Dim parts = Children(item)
            ' A level mark has exactly one child, its required AnchorWitness.
            If parts.Count <> 1 OrElse parts(0).Name.LocalName <> "AnchorWitness" Then Throw SchemaError("LevelMark содержит неверный состав или порядок элементов.")
            Dim view = ResolveAnnotationView(CStr(item.Attribute("viewId")), views)
            marks.Add(New ProjectionLevelMarkIntent(markId, view.ViewId, view.View, CStr(item.Attribute("bindingId")), ReadWitnessInScope(parts(0), documentVersion, scope), ReadOffset(item), ParseEnumExact(Of ProjectionLevelDatumMode)(CStr(item.Attribute("datumMode")), "datumMode"), ParseNumber(CStr(item.Attribute("datumElevationMetres")), "datumElevationMetres")))
        Next
        Dim freeTexts = New List(Of ProjectionFreeTextIntent)()
        RequireAttributes(groups(4))
        identities = Nothing
        For Each item In Children(groups(4))
            If item.Name.LocalName <> "FreeText" Then Throw SchemaError("Неизвестный свободный текст.")
            ' Free texts need no view, so no view lookup is done for them.
            RequireAttributes(item, "id", "leftMm", "topMm")
            Dim textId = CStr(item.Attribute("id"))
            RequireCanonicalId(identities, textId, "свободных текстов")
            identities = textId
            Dim parts = Children(item)
            If parts.Count <> 1 OrElse parts(0).Name.LocalName <> "Text" Then Throw SchemaError("FreeText содержит неверный состав или порядок элементов.")
            freeTexts.Add(New ProjectionFreeTextIntent(textId, ExactText(parts(0)), New PaperPoint2(ParseNumber(CStr(item.Attribute("leftMm")), "leftMm"), ParseNumber(CStr(item.Attribute("topMm")), "topMm"))))
        Next
        Dim offsets = New List(Of ProjectionAutomaticDimensionOffset)()
        RequireAttributes(groups(5))
        identities = Nothing
        For Each item In Children(groups(5))
            If item.Name.LocalName <> "Offset" Then Throw SchemaError("Неизвестное смещение автоматического размера.")
            RequireAttributes(item, "dimensionKey", "offsetXmm", "offsetYmm")
            If Children(item).Count <> 0 Then Throw SchemaError("Offset не должен содержать дочерние элементы.")
            Dim dimensionKey = CStr(item.Attribute("dimensionKey"))
            ' Keys, not ids, are ordered here, so each automatic dimension key can have at most
            ' one offset.
            RequireCanonicalId(identities, dimensionKey, "смещений автоматических размеров")
            identities = dimensionKey
            offsets.Add(New ProjectionAutomaticDimensionOffset(dimensionKey, New PaperPoint2(ParseNumber(CStr(item.Attribute("offsetXmm")), "offsetXmm"), ParseNumber(CStr(item.Attribute("offsetYmm")), "offsetYmm"))))
        Next
        Dim alignmentGroups = New List(Of ProjectionDimensionAlignmentGroup)()
        RequireAttributes(groups(6))
        identities = Nothing
        For Each item In Children(groups(6))
            If item.Name.LocalName <> "Group" Then Throw SchemaError("Неизвестная группа размеров.")
            RequireAttributes(item, "id", "viewId", "orientation", "mode", "normalSign", "spacingMm")
            Dim groupId = CStr(item.Attribute("id"))
            RequireCanonicalId(identities, groupId, "групп размеров")
            identities = groupId
            Dim members = New List(Of String)()
            ' Member keys are kept in file order, and a group may have none.
            For Each child In Children(item)
                If child.Name.LocalName <> "Member" Then Throw SchemaError("Group содержит неизвестный дочерний элемент.")
                RequireAttributes(child, "dimensionKey")
                If Children(child).Count <> 0 Then Throw SchemaError("Member не должен содержать дочерние элементы.")
                members.Add(CStr(child.Attribute("dimensionKey")))
            Next
            Dim view = ResolveAnnotationView(CStr(item.Attribute("viewId")), views)
            alignmentGroups.Add(New ProjectionDimensionAlignmentGroup(groupId, view.ViewId, view.View, ParseEnumExact(Of ProjectionDimensionOrientation)(CStr(item.Attribute("orientation")), "orientation"), ParseEnumExact(Of ProjectionDimensionGroupMode)(CStr(item.Attribute("mode")), "mode"), ParseCanonicalInteger(CStr(item.Attribute("normalSign")), "normalSign"), ParseNumber(CStr(item.Attribute("spacingMm")), "spacingMm"), members))
        Next
        Return New ProjectionAnnotationDocument(bindings, dimensions, leaders, marks, freeTexts, offsets, alignmentGroups, ParseBoolean(CStr(element.Attribute("showAutomaticDimensions"))))
    End Function

    ''' <summary>
    ''' Finds the single view with this ordinal id. ReadPageViewsElement already makes ids unique
    ''' per page, so SingleOrDefault finds at most one; no match becomes a schema error.
    ''' </summary>
    Private Shared Function ResolveAnnotationView(viewId As String, views As IReadOnlyList(Of ProjectionViewSettings)) As ProjectionViewSettings
        Dim view = views.SingleOrDefault(Function(item) String.Equals(item.ViewId, viewId, StringComparison.Ordinal))
        If view Is Nothing Then Throw SchemaError("Аннотация ссылается на неизвестный вид листа.")
        Return view
    End Function

    ''' <summary>
    ''' Writes a feature as its binding id plus axis and extremum enum names, which ReadFeature
    ''' parses back with exact names.
    ''' </summary>
    Private Shared Function CreateFeatureElement(name As String, feature As SemanticFeatureReference) As XElement
        Return New XElement(name, New XAttribute("bindingId", feature.BindingId), New XAttribute("axis", feature.Axis.ToString()), New XAttribute("extremum", feature.Extremum.ToString()))
    End Function

    ''' <summary>
    ''' A feature is a leaf: three attributes and no child elements.
    ''' </summary>
    Private Shared Function ReadFeature(element As XElement) As SemanticFeatureReference
        RequireAttributes(element, "bindingId", "axis", "extremum")
        If Children(element).Count <> 0 Then Throw SchemaError("Семантическая граница не должна содержать дочерние элементы.")
        Return New SemanticFeatureReference(CStr(element.Attribute("bindingId")), ParseEnumExact(Of SemanticAxis)(CStr(element.Attribute("axis")), "axis"), ParseEnumExact(Of SemanticExtremum)(CStr(element.Attribute("extremum")), "extremum"))
    End Function

    ''' <summary>
    ''' Four anchor kinds get their own attribute layouts. Every other kind falls through to the
    ''' general form with two world points, an owner revision and a parameter.
    ''' </summary>
    Private Shared Function CreateWitnessElement(name As String, witness As ProjectionAnchorWitness) As XElement
        If witness.Kind = ProjectionAnchorKind.ProjectedIntersection Then
            Dim payload = witness.ProjectedIntersection
            Return New XElement(name,
                New XAttribute("kind", witness.Kind.ToString()),
                New XAttribute("viewId", payload.ViewId),
                New XAttribute("view", payload.View.ToString()),
                New XAttribute("projectedU", Number(payload.ProjectedPoint.U)),
                New XAttribute("projectedV", Number(payload.ProjectedPoint.V)),
                CreateIntersectionArmElement("FirstArm", payload.FirstReference, payload.FirstAnchor),
                CreateIntersectionArmElement("SecondArm", payload.SecondReference, payload.SecondAnchor))
        ElseIf witness.Kind = ProjectionAnchorKind.PlanCircleCenter Then
            ' A circle-centre anchor stores the primitive key, geometry revision and world centre;
            ' it has no children.
            Return New XElement(name, New XAttribute("kind", witness.Kind.ToString()), New XAttribute("primitiveKey", witness.PlanCircle.PrimitiveKey), New XAttribute("geometryRevision", witness.PlanCircle.GeometryRevision), New XAttribute("worldCenterX", Number(witness.PlanCircle.WorldCenter.X)), New XAttribute("worldCenterY", Number(witness.PlanCircle.WorldCenter.Y)), New XAttribute("worldCenterZ", Number(witness.PlanCircle.WorldCenter.Z)))
        ElseIf witness.Kind = ProjectionAnchorKind.PlanCurvePoint Then
            Return New XElement(name, New XAttribute("kind", witness.Kind.ToString()), New XAttribute("primitiveKey", witness.PlanCurve.PrimitiveKey), New XAttribute("featureGeometryRevision", witness.PlanCurve.FeatureGeometryRevision), New XAttribute("pointRole", witness.PlanCurve.PointRole.ToString()), New XAttribute("parameter", Number(witness.PlanCurve.Parameter)), New XAttribute("worldPointX", Number(witness.PlanCurve.WorldPoint.X)), New XAttribute("worldPointY", Number(witness.PlanCurve.WorldPoint.Y)), New XAttribute("worldPointZ", Number(witness.PlanCurve.WorldPoint.Z)))
        ElseIf witness.Kind = ProjectionAnchorKind.SectionContourPoint Then
            Dim payload = witness.SectionContourPoint
            Return New XElement(name, New XAttribute("kind", witness.Kind.ToString()), New XAttribute("viewId", payload.ViewId), New XAttribute("view", payload.View.ToString()), New XAttribute("sectionCoordinateMetres", Number(payload.SectionCoordinateMetres)), New XAttribute("sourceRevision", payload.SourceRevision), New XAttribute("contourIndex", payload.ContourIndex.ToString(CultureInfo.InvariantCulture)), New XAttribute("segmentIndex", payload.SegmentIndex.ToString(CultureInfo.InvariantCulture)), New XAttribute("canonicalAU", Number(payload.CanonicalA.U)), New XAttribute("canonicalAV", Number(payload.CanonicalA.V)), New XAttribute("canonicalBU", Number(payload.CanonicalB.U)), New XAttribute("canonicalBV", Number(payload.CanonicalB.V)), New XAttribute("parameter", Number(payload.Parameter)), New XAttribute("worldPointX", Number(payload.WorldPoint.X)), New XAttribute("worldPointY", Number(payload.WorldPoint.Y)), New XAttribute("worldPointZ", Number(payload.WorldPoint.Z)))
        End If
        ' General edge form. The reader requires WorldA to sort before WorldB, comparing X, then
        ' Y, then Z, so an edge stored in reverse order is rejected when read back.
        Return New XElement(name, New XAttribute("kind", witness.Kind.ToString()), New XAttribute("ownerSourceRevision", witness.OwnerSourceRevision), New XAttribute("worldAX", Number(witness.WorldA.X)), New XAttribute("worldAY", Number(witness.WorldA.Y)), New XAttribute("worldAZ", Number(witness.WorldA.Z)), New XAttribute("worldBX", Number(witness.WorldB.X)), New XAttribute("worldBY", Number(witness.WorldB.Y)), New XAttribute("worldBZ", Number(witness.WorldB.Z)), New XAttribute("parameter", Number(witness.Parameter)))
    End Function

    ''' <summary>
    ''' Each arm stores its full scope (bridgeId, supportAxisRawId) and wraps its own witness in an
    ''' Anchor element, because an arm's reference is not tied to the page scope the way bindings
    ''' are.
    ''' </summary>
    Private Shared Function CreateIntersectionArmElement(name As String, referenceValue As SourceElementReference, witness As ProjectionAnchorWitness) As XElement
        Return New XElement(name, New XAttribute("bridgeId", referenceValue.Scope.BridgeId), New XAttribute("supportAxisRawId", referenceValue.Scope.SupportAxisRawId), New XAttribute("rawElementId", referenceValue.RawElementId), New XAttribute("semanticKey", referenceValue.SemanticKey), New XAttribute("logicalKind", referenceValue.LogicalKind), New XAttribute("representation", referenceValue.Representation.ToString()), CreateWitnessElement("Anchor", witness))
    End Function

    ''' <summary>
    ''' Reads a witness with no page scope, so intersection arms inside it are not checked against
    ''' any page scope.
    ''' </summary>
    Private Shared Function ReadWitness(element As XElement, documentVersion As Integer) As ProjectionAnchorWitness
        Return ReadWitnessInScope(element, documentVersion, Nothing)
    End Function

    ''' <summary>
    ''' Dispatches on the kind attribute, which is checked first because it decides which attribute
    ''' set is required. pageScope, when given, must match the scope of every intersection arm.
    ''' </summary>
    Private Shared Function ReadWitnessInScope(element As XElement, documentVersion As Integer, pageScope As SupportScope) As ProjectionAnchorWitness
        Dim kindAttribute = element.Attribute("kind")
        If kindAttribute Is Nothing Then Throw SchemaError("Отсутствует обязательный атрибут.")
        Dim kind = ParseEnumExact(Of ProjectionAnchorKind)(CStr(kindAttribute), "kind")
        ' Version gate: version 15 files may not use ModelEdgePoint or ProjectedIntersection; from
        ' version 16 all kinds are allowed.
        If documentVersion < ExactAnchorVersion Then
            If kind = ProjectionAnchorKind.ModelEdgePoint OrElse kind = ProjectionAnchorKind.ProjectedIntersection Then Throw SchemaError("Версия 15 не поддерживает новые типы точных якорей.")
        End If
        If kind = ProjectionAnchorKind.ProjectedIntersection Then
            RequireAttributes(element, "kind", "viewId", "view", "projectedU", "projectedV")
            Dim parts = Children(element)
            If parts.Count <> 2 OrElse parts(0).Name.LocalName <> "FirstArm" OrElse parts(1).Name.LocalName <> "SecondArm" Then Throw SchemaError("Пересечение должно содержать ровно FirstArm и SecondArm.")
            ' Both arms are read with the same version and page scope. ReadIntersectionArm forbids
            ' a nested intersection, so this recursion goes only one level deep.
            Dim first = ReadIntersectionArm(parts(0), documentVersion, pageScope), second = ReadIntersectionArm(parts(1), documentVersion, pageScope)
            Return New ProjectionAnchorWitness(New ProjectionProjectedIntersectionAnchorPayload(CStr(element.Attribute("viewId")), ParseEnumExact(Of ProjectionKind)(CStr(element.Attribute("view")), "view"), first.Item1, first.Item2, second.Item1, second.Item2, New ViewPoint2(ParseNumber(CStr(element.Attribute("projectedU")), "projectedU"), ParseNumber(CStr(element.Attribute("projectedV")), "projectedV"))))
        ElseIf kind = ProjectionAnchorKind.PlanCircleCenter Then
            RequireAttributes(element, "kind", "primitiveKey", "geometryRevision", "worldCenterX", "worldCenterY", "worldCenterZ")
            If Children(element).Count <> 0 Then Throw SchemaError("Точный якорь не должен содержать дочерние элементы.")
            Return New ProjectionAnchorWitness(New ProjectionPlanCircleAnchorPayload(CStr(element.Attribute("primitiveKey")), CStr(element.Attribute("geometryRevision")), New ModelPoint3(ParseNumber(CStr(element.Attribute("worldCenterX")), "worldCenterX"), ParseNumber(CStr(element.Attribute("worldCenterY")), "worldCenterY"), ParseNumber(CStr(element.Attribute("worldCenterZ")), "worldCenterZ"))))
        ElseIf kind = ProjectionAnchorKind.PlanCurvePoint Then
            RequireAttributes(element, "kind", "primitiveKey", "featureGeometryRevision", "pointRole", "parameter", "worldPointX", "worldPointY", "worldPointZ")
            If Children(element).Count <> 0 Then Throw SchemaError("Точный якорь не должен содержать дочерние элементы.")
            Return New ProjectionAnchorWitness(New ProjectionPlanCurvePointAnchorPayload(CStr(element.Attribute("primitiveKey")), CStr(element.Attribute("featureGeometryRevision")), ParseEnumExact(Of ProjectionPlanCurvePointRole)(CStr(element.Attribute("pointRole")), "pointRole"), ParseNumber(CStr(element.Attribute("parameter")), "parameter"), New ModelPoint3(ParseNumber(CStr(element.Attribute("worldPointX")), "worldPointX"), ParseNumber(CStr(element.Attribute("worldPointY")), "worldPointY"), ParseNumber(CStr(element.Attribute("worldPointZ")), "worldPointZ"))))
        ElseIf kind = ProjectionAnchorKind.SectionContourPoint Then
            RequireAttributes(element, "kind", "viewId", "view", "sectionCoordinateMetres", "sourceRevision", "contourIndex", "segmentIndex", "canonicalAU", "canonicalAV", "canonicalBU", "canonicalBV", "parameter", "worldPointX", "worldPointY", "worldPointZ")
            If Children(element).Count <> 0 Then Throw SchemaError("Точный якорь не должен содержать дочерние элементы.")
            Return New ProjectionAnchorWitness(New ProjectionSectionContourPointAnchorPayload(CStr(element.Attribute("viewId")), ParseEnumExact(Of ProjectionKind)(CStr(element.Attribute("view")), "view"), ParseNumber(CStr(element.Attribute("sectionCoordinateMetres")), "sectionCoordinateMetres"), CStr(element.Attribute("sourceRevision")), ParseCanonicalInteger(CStr(element.Attribute("contourIndex")), "contourIndex"), ParseCanonicalInteger(CStr(element.Attribute("segmentIndex")), "segmentIndex"), New ViewPoint2(ParseNumber(CStr(element.Attribute("canonicalAU")), "canonicalAU"), ParseNumber(CStr(element.Attribute("canonicalAV")), "canonicalAV")), New ViewPoint2(ParseNumber(CStr(element.Attribute("canonicalBU")), "canonicalBU"), ParseNumber(CStr(element.Attribute("canonicalBV")), "canonicalBV")), ParseNumber(CStr(element.Attribute("parameter")), "parameter"), New ModelPoint3(ParseNumber(CStr(element.Attribute("worldPointX")), "worldPointX"), ParseNumber(CStr(element.Attribute("worldPointY")), "worldPointY"), ParseNumber(CStr(element.Attribute("worldPointZ")), "worldPointZ"))))
        End If
        ' Every kind not handled above uses the general edge form, including ModelEdgePoint.
        RequireAttributes(element, "kind", "ownerSourceRevision", "worldAX", "worldAY", "worldAZ", "worldBX", "worldBY", "worldBZ", "parameter")
        If Children(element).Count <> 0 Then Throw SchemaError("Точный якорь не должен содержать дочерние элементы.")
        Dim firstPoint = New ModelPoint3(ParseNumber(CStr(element.Attribute("worldAX")), "worldAX"), ParseNumber(CStr(element.Attribute("worldAY")), "worldAY"), ParseNumber(CStr(element.Attribute("worldAZ")), "worldAZ"))
        Dim secondPoint = New ModelPoint3(ParseNumber(CStr(element.Attribute("worldBX")), "worldBX"), ParseNumber(CStr(element.Attribute("worldBY")), "worldBY"), ParseNumber(CStr(element.Attribute("worldBZ")), "worldBZ"))
        ' The order is strict, so equal endpoints fail as well. For A=(1,5,0) and B=(1,2,0), X is
        ' equal and Y gives 5 > 2, so the result is positive and the anchor is rejected.
        If ComparePoints(firstPoint, secondPoint) >= 0 Then Throw SchemaError("Концы ребра точного якоря записаны не в каноническом порядке.")
        Return New ProjectionAnchorWitness(kind, CStr(element.Attribute("ownerSourceRevision")), firstPoint, secondPoint, ParseNumber(CStr(element.Attribute("parameter")), "parameter"))
    End Function

    ''' <summary>
    ''' Reads one arm: its own scope and reference, plus exactly one Anchor witness. The anchor's
    ''' kind is checked before the full read so that an intersection inside an intersection is
    ''' rejected early.
    ''' </summary>
    Private Shared Function ReadIntersectionArm(element As XElement, documentVersion As Integer, pageScope As SupportScope) As Tuple(Of SourceElementReference, ProjectionAnchorWitness)
        RequireAttributes(element, "bridgeId", "supportAxisRawId", "rawElementId", "semanticKey", "logicalKind", "representation")
        Dim armChildren = Children(element)
        If armChildren.Count <> 1 OrElse armChildren(0).Name.LocalName <> "Anchor" Then Throw SchemaError("Плечо пересечения должно содержать один Anchor.")
        Dim kindAttribute = armChildren(0).Attribute("kind")
        If kindAttribute Is Nothing Then Throw SchemaError("Отсутствует обязательный атрибут.")
        If ParseEnumExact(Of ProjectionAnchorKind)(CStr(kindAttribute), "kind") = ProjectionAnchorKind.ProjectedIntersection Then Throw SchemaError("Вложенное пересечение недопустимо.")
        Dim reference = New SourceElementReference(New SupportScope(CStr(element.Attribute("bridgeId")), CStr(element.Attribute("supportAxisRawId"))), CStr(element.Attribute("rawElementId")), CStr(element.Attribute("semanticKey")), CStr(element.Attribute("logicalKind")), ParseEnumExact(Of SourceRepresentation)(CStr(element.Attribute("representation")), "representation"))
        ' With a page scope present, an arm pointing into another scope is rejected; ReadWitness
        ' passes no scope, which skips this check.
        If pageScope IsNot Nothing AndAlso Not pageScope.Matches(reference.Scope) Then Throw SchemaError("Плечо пересечения относится к другой области листа.")
        ' The arm's witness is read with the page scope, not the arm's own scope.
        Dim witness = ReadWitnessInScope(armChildren(0), documentVersion, pageScope)
        Return Tuple.Create(reference, witness)
    End Function

    ''' <summary>
    ''' Lexicographic comparison by X, then Y, then Z. NaN cannot reach it because ParseNumber
    ''' rejects non-finite values.
    ''' </summary>
    Private Shared Function ComparePoints(left As ModelPoint3, right As ModelPoint3) As Integer
        Dim value = left.X.CompareTo(right.X) : If value <> 0 Then Return value
        value = left.Y.CompareTo(right.Y) : If value <> 0 Then Return value
        Return left.Z.CompareTo(right.Z)
    End Function

    ''' <summary>
    ''' Callers have already required offsetXmm and offsetYmm through RequireAttributes, so both
    ''' attributes exist here.
    ''' </summary>
    Private Shared Function ReadOffset(element As XElement) As PaperPoint2
        Return New PaperPoint2(ParseNumber(CStr(element.Attribute("offsetXmm")), "offsetXmm"), ParseNumber(CStr(element.Attribute("offsetYmm")), "offsetYmm"))
    End Function

    ''' <summary>
    ''' Joins the text nodes of an element that has no attributes and contains only text; CDATA
    ''' sections count because XCData derives from XText. Nothing is trimmed, so "  a " stays as
    ''' written, and an empty element gives an empty string. Child elements, comments or processing
    ''' instructions are rejected.
    ''' </summary>
    Private Shared Function ExactText(element As XElement) As String
        RequireAttributes(element)
        Dim text = New StringBuilder()
        For Each node In element.Nodes()
            Dim value = TryCast(node, XText)
            If value Is Nothing Then Throw SchemaError("Текстовый элемент содержит недопустимый дочерний узел.")
            text.Append(value.Value)
        Next
        Return text.ToString()
    End Function

    Private Shared Function RequireRoot(xml As XDocument) As XElement
        ' The root must be WorkingDrawingDocument with no namespace.
        If xml.Root Is Nothing OrElse xml.Root.Name.NamespaceName.Length <> 0 OrElse xml.Root.Name.LocalName <> "WorkingDrawingDocument" Then Throw SchemaError("Неожиданный корневой элемент.")
        ' At document level, only whitespace text may sit beside the root; comments and processing
        ' instructions before or after it are rejected.
        For Each node In xml.Nodes()
            If node IsNot xml.Root Then
                Dim value = TryCast(node, XText)
                If value Is Nothing OrElse Not String.IsNullOrWhiteSpace(value.Value) Then Throw SchemaError("Неизвестный узел документа.")
            End If
        Next
        Return xml.Root
    End Function

    ''' <summary>
    ''' Returns the child elements in document order and rejects everything else except
    ''' whitespace-only text. For example, &lt;Page&gt;\n &lt;View/&gt;\n&lt;/Page&gt; gives one
    ''' View, while a comment or the text "x" between children throws.
    ''' </summary>
    Private Shared Function Children(element As XElement) As List(Of XElement)
        Dim result = New List(Of XElement)()
        For Each node In element.Nodes()
            Dim child = TryCast(node, XElement)
            If child IsNot Nothing Then
                If child.Name.NamespaceName.Length <> 0 Then Throw SchemaError("Пространства имён не поддерживаются.")
                result.Add(child)
            Else
                Dim value = TryCast(node, XText)
                If value Is Nothing OrElse Not String.IsNullOrWhiteSpace(value.Value) Then Throw SchemaError("Недопустимый текстовый узел.")
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Enforces an exact attribute set. Each attribute found must remove one allowed name, so an
    ''' unknown name or a namespaced attribute throws, and any name left over is missing. For names
    ''' {"id"}, an element with id and kind fails on kind, and an element with no attributes fails
    ''' as missing id. With no names, the element must have no attributes.
    ''' </summary>
    Private Shared Sub RequireAttributes(element As XElement, ParamArray names() As String)
        Dim allowed = New HashSet(Of String)(names, StringComparer.Ordinal)
        For Each attribute In element.Attributes()
            If attribute.IsNamespaceDeclaration OrElse attribute.Name.NamespaceName.Length <> 0 OrElse Not allowed.Remove(attribute.Name.LocalName) Then Throw SchemaError("Неизвестный или повторяющийся атрибут.")
        Next
        If allowed.Count <> 0 Then Throw SchemaError("Отсутствует обязательный атрибут.")
    End Sub

    Private Shared Sub RequireValue(element As XElement, name As String, expected As String)
        ' Requires the exact string value; a missing attribute also fails this check.
        If CStr(element.Attribute(name)) <> expected Then Throw SchemaError("Неподдерживаемое значение " & name & ".")
    End Sub

    ''' <summary>
    ''' Ids must rise strictly in ordinal order, and the first item (previous Nothing) always
    ''' passes. "a1" followed by "a1" gives 0 and fails; "B" after "a" fails because 'B' (66) sorts
    ''' before 'a' (97).
    ''' </summary>
    Private Shared Sub RequireCanonicalId(previous As String, current As String, kind As String)
        If previous IsNot Nothing AndAlso StringComparer.Ordinal.Compare(previous, current) >= 0 Then Throw SchemaError("Нарушен канонический порядок " & kind & ".")
    End Sub

    ''' <summary>
    ''' Accepts only the exact, case-sensitive name of a defined member. The round-trip check
    ''' rejects numeric text such as "1", padded text such as " Front" and combined names, because
    ''' ToString of the parsed value gives back a different string.
    ''' </summary>
    Private Shared Function ParseEnumExact(Of T As Structure)(value As String, name As String) As T
        Dim result As T
        If Not [Enum].TryParse(Of T)(value, False, result) OrElse Not [Enum].IsDefined(GetType(T), result) OrElse Not String.Equals(result.ToString(), value, StringComparison.Ordinal) Then Throw SchemaError("Недопустимое значение " & name & ".")
        Return result
    End Function

    ''' <summary>
    ''' Only lowercase "true" and "false" are accepted; "True", "1" or a missing attribute throws.
    ''' </summary>
    Private Shared Function ParseBoolean(value As String) As Boolean
        If value = "true" Then Return True
        If value = "false" Then Return False
        Throw SchemaError("Недопустимое логическое значение.")
    End Function

    Private Shared Function ParseNumber(value As String, name As String) As Double
        Dim result As Double
        ' Parses invariant-culture floating-point text. NaN and infinities are rejected, so every
        ' stored coordinate is finite.
        If Not Double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, result) OrElse Double.IsNaN(result) OrElse Double.IsInfinity(result) Then Throw SchemaError("Недопустимое число " & name & ".")
        Return result
    End Function

    Private Shared Function ParseCanonicalInteger(value As String, name As String) As Integer
        Dim result As Integer
        ' The text must equal the invariant ToString of the parsed value: "7" passes, while "+7",
        ' "07" and "-0" fail, since they parse to 7, 7 and 0 but print differently.
        If Not Integer.TryParse(value, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, result) OrElse Not String.Equals(result.ToString(CultureInfo.InvariantCulture), value, StringComparison.Ordinal) Then Throw SchemaError("Недопустимое целое число " & name & ".")
        Return result
    End Function

    Private Shared Function Number(value As Double) As String
        ' Negative zero compares equal to zero, so this assignment replaces it with positive zero
        ' and "-0" is never written.
        If value = 0 Then value = 0
        ' Uses the "R" round-trip format with the invariant culture, which is the format
        ' ParseNumber reads back.
        Return value.ToString("R", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Writes the XML to a uniquely named temporary file in the target's folder, checks its size,
    ''' reloads it with Load and requires SemanticallyEquals with the original definition. Only then
    ''' does it replace or create the target. If any step fails, the target is left as it was and
    ''' the temporary file is deleted.
    ''' </summary>
    Private Shared Sub SaveAtomically(filePath As String, xml As XDocument, expected As WorkingDrawingBookDefinition)
        Dim target = Path.GetFullPath(filePath)
        Dim folder = Path.GetDirectoryName(target)
        ' The folder must already exist; it is not created.
        If String.IsNullOrEmpty(folder) OrElse Not Directory.Exists(folder) Then Throw New DirectoryNotFoundException("Каталог файла рабочего чертежа не найден.")
        ' A GUID in the file name avoids collisions, and FileMode.CreateNew below fails rather
        ' than overwrite an existing file.
        Dim temporary = Path.Combine(folder, Path.GetFileName(target) & "." & Guid.NewGuid().ToString("N") & ".tmp")
        Try
            ' UTF-8 without BOM, LF line breaks, and Entitize, so line breaks inside attribute
            ' values and text are written as character references and come back unchanged rather
            ' than being normalised when read.
            Dim settings = New XmlWriterSettings With {.Encoding = New UTF8Encoding(False), .Indent = True, .NewLineChars = ChrW(10), .NewLineHandling = NewLineHandling.Entitize}
            Using stream = New FileStream(temporary, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                Using writer = XmlWriter.Create(stream, settings)
                    xml.Save(writer)
                    writer.Flush()
                    ' Flush(True) pushes the data to the disk, not only out of the .NET buffer,
                    ' before the file is reopened for verification.
                    stream.Flush(True)
                End Using
            End Using
            ' The same size limit Load applies, checked here so the error message is the size
            ' message rather than a later verification failure.
            If New FileInfo(temporary).Length > MaximumDocumentBytes Then Throw New InvalidDataException("Файл рабочего чертежа слишком велик.")
            ' Full read-back through Load; any mismatch, or any value that Load rejects, stops the
            ' save before the target changes.
            If Not Load(temporary).SemanticallyEquals(expected) Then Throw New InvalidDataException("Проверка записанного рабочего чертежа не пройдена.")
            If File.Exists(target) Then
                ' An existing target is swapped with File.Replace, keeping no backup (null backup
                ' name); a new target is moved into place.
                File.Replace(temporary, target, Nothing)
            Else
                File.Move(temporary, target)
            End If
        Finally
            ' After a successful replace or move, the temporary file is gone; it is still present
            ' only after a failure, and is deleted here.
            If File.Exists(temporary) Then File.Delete(temporary)
        End Try
    End Sub

    ''' <summary>
    ''' Only blank or whitespace paths are rejected here; other path problems surface from the file
    ''' APIs.
    ''' </summary>
    Private Shared Sub ValidatePath(path As String)
        If String.IsNullOrWhiteSpace(path) Then Throw New ArgumentException("Не указан путь к файлу.", NameOf(path))
    End Sub

    ''' <summary>
    ''' Every schema failure uses InvalidDataException, which Load rethrows unchanged instead of
    ''' wrapping it again.
    ''' </summary>
    Private Shared Function SchemaError(message As String) As InvalidDataException
        Return New InvalidDataException(message)
    End Function

End Class
End Namespace
