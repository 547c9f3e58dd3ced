' Holds the editable state of one projection drawing tied to a source capture: the selected
' models, layout, style, views, plan categories and annotations. It rebuilds the association
' document whenever the selection, style or capture changes. Setters validate their input and
' build any new document before assigning fields, so a rejected call leaves the session as it was.
' Three lazy caches form a chain: the effective capture (the capture cut down to the selection)
' feeds the presentation state, which feeds the annotation resolution, and each setter clears only
' the caches that read what it changed. Refresh swaps in a newer capture of the same scope, and
' any failure there sets a stale flag that blocks export until a later refresh succeeds.
Imports System.Collections.ObjectModel

Namespace DrawingCore
Public NotInheritable Class ProjectionDrawingSession
    ''' <summary>
    ''' Carries a ReferenceResolutionKind so that Refresh can turn a resolution or inventory failure
    ''' into a failure plan of that kind. Because the class is private, when it escapes from the
    ''' constructor, SetSelection or ApplySettings, callers can only catch it as Exception.
    ''' </summary>
    Private NotInheritable Class ProjectionResolutionException
        Inherits Exception

        Friend Sub New(kindValue As ReferenceResolutionKind, message As String)
            MyBase.New(message)
            _Kind = kindValue
        End Sub

        Friend ReadOnly Property Kind As ReferenceResolutionKind
    End Class

    Private captureValue As SourceCapture
    Private selectionModeValue As ProjectionSelectionMode
    Private referencesValue As List(Of SourceElementReference)
    ''' <summary>
    ''' Denominator of the drawing scale. SetLayout keeps it finite and above zero, and it is passed
    ''' to view-link validation whenever the views or the scale change.
    ''' </summary>
    Private scaleDenominatorValue As Double
    Private originValue As PaperPoint2
    Private showHiddenLinesValue As Boolean
    Private styleValue As CubeDrawingStyle
    Private titleFieldsValue As CubeDrawingTitleFields
    Private planAnnotationOptionsValue As ProjectionPlanAnnotationOptions
    Private viewsValue As ReadOnlyCollection(Of ProjectionViewSettings)
    Private hiddenPlanCategoryKeysValue As ReadOnlyCollection(Of String)
    Private planCategoryStylesValue As ReadOnlyCollection(Of ProjectionPlanCategoryStyle)
    ''' <summary>
    ''' Set by MarkSourceChanged and by every failed Refresh, and cleared only by a successful
    ''' Refresh; Freshness reads nothing else.
    ''' </summary>
    Private forcedStale As Boolean
    Private documentValue As DrawingAssociationDocument
    ''' <summary>
    ''' Capture filtered to the selection, with Nothing meaning not built yet; it is never filled in
    ''' All mode, where the raw capture is returned.
    ''' </summary>
    Private effectiveCaptureCache As SourceCapture
    ''' <summary>
    ''' Built from Kind, the effective capture and the hidden category keys, so it must be cleared
    ''' whenever any of those three changes.
    ''' </summary>
    Private presentationStateCache As ProjectionPresentationState
    Private annotationsValue As ProjectionAnnotationDocument
    ''' <summary>
    ''' Result of the parameterless ResolveAnnotations; it reads the annotations, capture,
    ''' presentation state and views, so setters that touch any of them reset it to Nothing.
    ''' </summary>
    Private annotationResolutionCache As ProjectionAnnotationResolution

    Public Sub New(capture As SourceCapture,
                   kind As ProjectionDrawingKind,
                   selectionMode As ProjectionSelectionMode,
                   selectedReferences As IEnumerable(Of SourceElementReference),
                   style As CubeDrawingStyle)
        ' Starts with the empty annotation document, which the full constructor still checks
        ' against the capture scope.
        Me.New(capture, kind, selectionMode, selectedReferences, style, ProjectionAnnotationDocument.Empty)
    End Sub

    Public Sub New(capture As SourceCapture,
                   kind As ProjectionDrawingKind,
                   selectionMode As ProjectionSelectionMode,
                   selectedReferences As IEnumerable(Of SourceElementReference),
                   style As CubeDrawingStyle,
                   annotations As ProjectionAnnotationDocument)
        ' Checks run in order: nulls, enum ranges, the kind and selection-mode pairing, then
        ' annotation scope, so the first broken rule decides which exception is thrown.
        If capture Is Nothing Then Throw New ArgumentNullException(NameOf(capture))
        If style Is Nothing Then Throw New ArgumentNullException(NameOf(style))
        If annotations Is Nothing Then Throw New ArgumentNullException(NameOf(annotations))
        ContractValidation.ValidateEnum(kind, NameOf(kind))
        ContractValidation.ValidateEnum(selectionMode, NameOf(selectionMode))
        ProjectionDrawingSettings.ValidateKindAndSelectionMode(kind, selectionMode, NameOf(selectionMode))
        ValidateAnnotationScope(capture.Scope, annotations, NameOf(annotations))
        _Kind = kind
        captureValue = capture
        annotationsValue = annotations
        styleValue = style
        ' These defaults stand until SetStyle, SetLayout, SetViewSettings or ApplySettings replace
        ' them.
        titleFieldsValue = New CubeDrawingTitleFields("IB.DC.0001", "", "Материал не задан", "MIROBEX")
        planAnnotationOptionsValue = ProjectionPlanAnnotationOptions.None
        viewsValue = ProjectionDrawingSettings.CreateLegacyViewDefaults(kind)
        hiddenPlanCategoryKeysValue = New ReadOnlyCollection(Of String)(New List(Of String)())
        planCategoryStylesValue = New ReadOnlyCollection(Of ProjectionPlanCategoryStyle)(New List(Of ProjectionPlanCategoryStyle)())
        scaleDenominatorValue = 100.0R
        originValue = New PaperPoint2(80.0R, 110.0R)
        ' ValidateSelection also checks the whole model inventory of the capture, so a capture
        ' with duplicate model ids or a model without triangles is rejected even in All mode.
        Dim references = ValidateSelection(capture, selectionMode, selectedReferences, NameOf(selectedReferences))
        selectionModeValue = selectionMode
        referencesValue = references
        ' The document is built from the validated references, which are the capture's own
        ' reference objects rather than the caller's.
        documentValue = CreateDocument(capture, selectionMode, references, style)
    End Sub

    Public ReadOnly Property Kind As ProjectionDrawingKind

    Public ReadOnly Property Views As IReadOnlyList(Of ProjectionViewSettings)
        Get
            Return viewsValue
        End Get
    End Property

    Public ReadOnly Property HiddenPlanCategoryKeys As IReadOnlyList(Of String)
        Get
            Return hiddenPlanCategoryKeysValue
        End Get
    End Property

    Public Function ViewSettings(view As ProjectionKind) As ProjectionViewSettings
        ' Maps the projection kind to its canonical id and looks it up ordinally. A view that is
        ' not configured throws ArgumentException, and two views sharing that id would make
        ' SingleOrDefault throw InvalidOperationException.
        Dim viewId = ProjectionViewIdentity.CanonicalId(view)
        Dim settings = Views.SingleOrDefault(Function(item) String.Equals(item.ViewId, viewId, StringComparison.Ordinal))
        If settings Is Nothing Then
            Throw New ArgumentException("Вид не поддерживается проекционным чертежом.", NameOf(view))
        End If
        Return settings
    End Function

    Public ReadOnly Property SourceCapture As SourceCapture
        Get
            Return captureValue
        End Get
    End Property

    Public ReadOnly Property Annotations As ProjectionAnnotationDocument
        Get
            Return annotationsValue
        End Get
    End Property

    Public ReadOnly Property Freshness As AssociationFreshness
        Get
            ' No check of the capture happens here, so a changed source only shows as Stale once
            ' MarkSourceChanged or a failed Refresh sets the flag.
            If forcedStale Then Return AssociationFreshness.Stale
            Return AssociationFreshness.Current
        End Get
    End Property

    Public ReadOnly Property CanExport As Boolean
        Get
            ' Export needs a current session and a publishable annotation resolution; the
            ' resolution comes from the cached overload, so repeated checks do not re-run the
            ' engine.
            Return Freshness = AssociationFreshness.Current AndAlso ResolveAnnotations().CanPublish
        End Get
    End Property

    Public Function ResolveAnnotations() As ProjectionAnnotationResolution
        ' Resolved once and reused until a setter clears the cache; this overload passes no
        ' emitted plan or section feature catalogs.
        If annotationResolutionCache Is Nothing Then
            annotationResolutionCache = ProjectionAnnotationEngine.ResolvePresentedById(
                annotationsValue, captureValue, GetPresentationState(), AvailableViewsById(), viewsValue, Nothing, Nothing)
        End If
        Return annotationResolutionCache
    End Function

    ''' <summary>
    ''' Unlike the parameterless overload, this one and the next are computed afresh on every call
    ''' and never stored, since their result depends on the catalogs passed in.
    ''' </summary>
    Friend Function ResolveAnnotations(emittedPlanFeatures As ProjectionEmittedPlanFeatureCatalog) As ProjectionAnnotationResolution
        If emittedPlanFeatures Is Nothing Then Throw New ArgumentNullException(NameOf(emittedPlanFeatures))
        Return ProjectionAnnotationEngine.ResolvePresentedById(
            annotationsValue, captureValue, GetPresentationState(), AvailableViewsById(), emittedPlanFeatures)
    End Function

    Friend Function ResolveAnnotations(
        emittedPlanFeatures As ProjectionEmittedPlanFeatureCatalog,
        emittedSectionFeatures As ProjectionEmittedSectionFeatureCatalog) As ProjectionAnnotationResolution
        If emittedPlanFeatures Is Nothing Then Throw New ArgumentNullException(NameOf(emittedPlanFeatures))
        If emittedSectionFeatures Is Nothing Then Throw New ArgumentNullException(NameOf(emittedSectionFeatures))
        Return ProjectionAnnotationEngine.ResolvePresentedById(
            annotationsValue, captureValue, GetPresentationState(),
            AvailableViewsById(), viewsValue, emittedPlanFeatures, emittedSectionFeatures)
    End Function

    ''' <summary>
    ''' Lets a caller that resolved with emitted feature catalogs check exportability against that
    ''' result instead of the cached one; a Nothing resolution gives False.
    ''' </summary>
    Friend Function CanExportWithResolution(resolution As ProjectionAnnotationResolution) As Boolean
        Return Freshness = AssociationFreshness.Current AndAlso resolution IsNot Nothing AndAlso resolution.CanPublish
    End Function

    Public Function CaptureSettings() As ProjectionDrawingSettings
        ' Snapshot of every setting. The origin is copied into a new point, while the reference
        ' list, views and category collections are handed over as the session's own instances.
        Return New ProjectionDrawingSettings(
            captureValue.Scope,
            Kind,
            selectionModeValue,
            referencesValue,
            scaleDenominatorValue,
            New PaperPoint2(originValue.X, originValue.Y),
            showHiddenLinesValue,
            styleValue,
            titleFieldsValue,
            planAnnotationOptionsValue,
            viewsValue,
            hiddenPlanCategoryKeysValue,
            planCategoryStylesValue)
    End Function

    Public Sub SetSelection(mode As ProjectionSelectionMode, references As IEnumerable(Of SourceElementReference))
        ContractValidation.ValidateEnum(mode, NameOf(mode))
        ProjectionDrawingSettings.ValidateKindAndSelectionMode(Kind, mode, NameOf(mode))
        ' The selection and the document are fully built before any field changes, so an invalid
        ' selection throws and leaves the session untouched.
        Dim selected = ValidateSelection(captureValue, mode, references, NameOf(references))
        Dim document = CreateDocument(captureValue, mode, selected, styleValue)
        selectionModeValue = mode
        referencesValue = selected
        documentValue = document
        ' The effective capture depends on the selection, and both later caches depend on the
        ' effective capture, so all three are dropped.
        effectiveCaptureCache = Nothing
        presentationStateCache = Nothing
        annotationResolutionCache = Nothing
    End Sub

    Public Sub SetLayout(scaleDenominator As Double, origin As PaperPoint2)
        If origin Is Nothing Then Throw New ArgumentNullException(NameOf(origin))
        ContractValidation.Finite(scaleDenominator, NameOf(scaleDenominator))
        If scaleDenominator <= 0.0R Then Throw New ArgumentOutOfRangeException(NameOf(scaleDenominator))
        ' Views are checked against the new scale before it is stored, so a scale that breaks a
        ' view link is rejected and the old layout is kept. No cache is cleared, because none of
        ' them is built from scale or origin.
        ProjectionDrawingSettings.ValidateViewLinks(viewsValue, scaleDenominator, NameOf(scaleDenominator))
        scaleDenominatorValue = scaleDenominator
        originValue = origin
    End Sub

    Public Sub SetStyle(style As CubeDrawingStyle, titleFields As CubeDrawingTitleFields)
        If style Is Nothing Then Throw New ArgumentNullException(NameOf(style))
        If titleFields Is Nothing Then Throw New ArgumentNullException(NameOf(titleFields))
        ' The new document is built before style and title fields are stored; the caches are kept
        ' because none of them is built from the style.
        Dim document = CreateDocument(captureValue, selectionModeValue, referencesValue, style)
        styleValue = style
        titleFieldsValue = titleFields
        documentValue = document
    End Sub

    Public Sub SetShowHiddenLines(value As Boolean)
        ' Only stored and reported through CaptureSettings; nothing cached depends on it.
        showHiddenLinesValue = value
    End Sub

    Public Sub SetViewSettings(views As IEnumerable(Of ProjectionViewSettings))
        ' Views are copied and checked for scope and kind, section metadata relationships and
        ' links at the current scale before they replace the list. Only the annotation resolution
        ' reads the views, so only that cache is cleared.
        Dim copied = ProjectionDrawingSettings.ValidateAndCopyViews(captureValue.Scope, Kind, views, NameOf(views))
        ProjectionDrawingSettings.ValidateSectionMetadataRelationships(copied, NameOf(views))
        ProjectionDrawingSettings.ValidateViewLinks(copied, scaleDenominatorValue, NameOf(views))
        viewsValue = copied
        annotationResolutionCache = Nothing
    End Sub

    Public Sub SetPlanAnnotationOptions(optionsValue As ProjectionPlanAnnotationOptions)
        ' Options are validated against the drawing kind; no cache reads them.
        ProjectionDrawingSettings.ValidatePlanAnnotationOptions(Kind, optionsValue, NameOf(optionsValue))
        planAnnotationOptionsValue = optionsValue
    End Sub

    Public Sub SetAnnotations(annotations As ProjectionAnnotationDocument)
        If annotations Is Nothing Then Throw New ArgumentNullException(NameOf(annotations))
        ' Annotations must belong to the same structure scope as the capture, and replacing them
        ' only invalidates the annotation resolution.
        ValidateAnnotationScope(captureValue.Scope, annotations, NameOf(annotations))
        annotationsValue = annotations
        annotationResolutionCache = Nothing
    End Sub

    Public Sub MarkSourceChanged()
        ' Only flags the session as stale; the capture and document stay as they are until Refresh
        ' is called with a new capture.
        forcedStale = True
    End Sub

    Public Function Refresh(capture As SourceCapture) As RefreshPlan
        If capture Is Nothing Then Throw New ArgumentNullException(NameOf(capture))
        ' A capture of another scope is refused without touching the session apart from the stale
        ' flag, and the failure plan carries the unchanged document.
        If Not captureValue.Scope.Matches(capture.Scope) Then
            forcedStale = True
            Return CreateFailurePlan(ReferenceResolutionKind.Incompatible, "Снимок относится к другому сооружению.")
        End If
        Try
            Dim replacement As List(Of SourceElementReference)
            ' In All mode there are no stored references, so only the new capture's inventory is
            ' checked and the selection stays empty; CreateDocument then binds every model of the
            ' new capture.
            If selectionModeValue = ProjectionSelectionMode.All Then
                ValidateModelInventory(capture, NameOf(capture))
                replacement = New List(Of SourceElementReference)()
            Else
                ' Otherwise each stored reference must resolve exactly in the new capture; the
                ' first one that is missing, ambiguous or has changed role throws
                ' ProjectionResolutionException with that kind.
                replacement = ResolveSelectedForRefresh(capture, referencesValue)
                If replacement Is Nothing Then
                    forcedStale = True
                    Return CreateFailurePlan(ReferenceResolutionKind.Missing, "Выбранная модель отсутствует или изменила роль.")
                End If
            End If
            ' Everything that can throw happens before the first assignment, so a failed refresh
            ' keeps the previous capture, references and document.
            Dim replacementDocument = CreateDocument(capture, selectionModeValue, replacement, styleValue)
            captureValue = capture
            referencesValue = replacement
            documentValue = replacementDocument
            effectiveCaptureCache = Nothing
            presentationStateCache = Nothing
            annotationResolutionCache = Nothing
            ' Success clears all caches because the capture they were built from has been
            ' replaced, and it also clears the stale flag.
            forcedStale = False
            Return New RefreshPlan(True, replacementDocument, Array.Empty(Of RefreshIssue)())
        Catch ex As ProjectionResolutionException
            forcedStale = True
            Return CreateFailurePlan(ex.Kind, ex.Message)
        Catch ex As Exception
            forcedStale = True
            Return CreateFailurePlan(ReferenceResolutionKind.Error, "Не удалось обновить проекционный чертёж: " & ex.Message)
        End Try
    End Function

    Public Function GetEffectiveCapture() As SourceCapture
        ' In All mode the raw capture is already the effective one, so nothing is built or cached.
        If selectionModeValue = ProjectionSelectionMode.All Then Return captureValue
        If effectiveCaptureCache IsNot Nothing Then Return effectiveCaptureCache

        Dim selectedElements As New List(Of SourceElementSnapshot)()
        For Each reference In referencesValue
            ' Stored references were always resolved against this same capture, so this normally
            ' succeeds; if it does not, the exception keeps a partial capture from being cached.
            Dim resolution = ResolveExact(reference, captureValue)
            If resolution.Kind <> ReferenceResolutionKind.Exact Then
                Throw New InvalidOperationException("Согласованный снимок не содержит выбранную модель.")
            End If
            selectedElements.Add(resolution.Element)
        Next
        Dim filteredPlanGeometry = FilterPlanGeometry(captureValue.PlanGeometry, selectedElements)
        ' The filtered capture keeps the scope, generation, frame and bridge plan annotations of
        ' the source, but only the selected elements and their plan geometry.
        effectiveCaptureCache = New SourceCapture(captureValue.Scope, captureValue.SnapshotGeneration, captureValue.Frame, selectedElements, captureValue.BridgePlanAnnotations, filteredPlanGeometry)
        Return effectiveCaptureCache
    End Function

    Friend Function GetPresentationState() As ProjectionPresentationState
        If presentationStateCache Is Nothing Then
            ' Building this may first build the effective capture, and so it can throw
            ' InvalidOperationException from GetEffectiveCapture.
            presentationStateCache = ProjectionPresentationState.Create(Kind, GetEffectiveCapture(), hiddenPlanCategoryKeysValue)
        End If
        Return presentationStateCache
    End Function

    Private Shared Function FilterPlanGeometry(
        source As ProjectionPlanGeometrySnapshot,
        elements As IEnumerable(Of SourceElementSnapshot)) As ProjectionPlanGeometrySnapshot
        ' An empty source short-circuits to the shared empty snapshot.
        If source.IsEmpty Then
            Return ProjectionPlanGeometrySnapshot.Empty
        End If
        ' Owner keys are the semantic keys of the selected model elements, compared ordinally.
        Dim selectedModelKeys = New HashSet(Of String)(
            elements.Where(Function(item) item.Reference.Representation = SourceRepresentation.Model).Select(Function(item) item.Reference.SemanticKey),
            StringComparer.Ordinal)
        Dim features = New List(Of ProjectionPlanGeometryFeature)()
        For Each item In source.Features
            Dim included As Boolean
            Select Case item.OwnershipMode
                ' Owned features survive only when every owner is selected. With owners {A, B} and
                ' only A selected the feature is dropped, with owners {A} it is kept, and a
                ' feature with no owners is kept because All over an empty list is True. Global
                ' features always stay. AllOnly features are dropped, because All mode never
                ' reaches this filter.
                Case ProjectionPlanOwnershipMode.ExactOwners, ProjectionPlanOwnershipMode.RequiresAllOwners
                    included = item.OwnerSemanticKeys.All(Function(owner) selectedModelKeys.Contains(owner))
                Case ProjectionPlanOwnershipMode.Global
                    included = True
                Case ProjectionPlanOwnershipMode.AllOnly
                    included = False
            End Select
            If included Then features.Add(item)
        Next
        Dim selectedFeatureKeys = New HashSet(Of String)(features.Select(Function(item) item.StableKey), StringComparer.Ordinal)
        ' Quality issues not tied to a feature are always kept; the rest follow their feature.
        Dim qualityIssues = source.QualityIssues.Where(Function(issue) issue.FeatureStableKey Is Nothing OrElse selectedFeatureKeys.Contains(issue.FeatureStableKey)).ToArray()
        ' When nothing remains, the shared empty snapshot is returned instead of a new empty one.
        If features.Count = 0 AndAlso qualityIssues.Length = 0 Then Return ProjectionPlanGeometrySnapshot.Empty
        Return New ProjectionPlanGeometrySnapshot(features, qualityIssues)
    End Function

    Friend Function CreatePresentationCopy(annotations As ProjectionAnnotationDocument) As ProjectionDrawingSession
        If annotations Is Nothing Then Throw New ArgumentNullException(NameOf(annotations))
        ValidateAnnotationScope(captureValue.Scope, annotations, NameOf(annotations))
        ' The copy is built through the public constructor, so its selection and annotations are
        ' validated again against the same capture.
        Dim copy = New ProjectionDrawingSession(captureValue, Kind, selectionModeValue, referencesValue, styleValue, annotations)
        ' ApplySettings carries over layout, style, views and categories and clears the copy's
        ' caches. This session's effective capture and presentation state are then handed in so
        ' the copy does not rebuild them, and the stale flag is carried over. The annotation
        ' resolution stays empty, so it is resolved with the new annotations.
        copy.ApplySettings(CaptureSettings())
        copy.effectiveCaptureCache = GetEffectiveCapture()
        copy.presentationStateCache = GetPresentationState()
        copy.forcedStale = forcedStale
        Return copy
    End Function

    Public Sub ApplySettings(settings As ProjectionDrawingSettings)
        If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))
        ' Settings from another scope or kind are refused before any validation work is done.
        If Not captureValue.Scope.Matches(settings.Scope) OrElse settings.Kind <> Kind Then
            Throw New ArgumentException("Настройки относятся к другому проекционному чертежу.", NameOf(settings))
        End If
        ' Every part is validated and the document built first; fields are assigned only after
        ' every check passes.
        Dim references = ValidateSelection(captureValue, settings.SelectionMode, settings.References, NameOf(settings))
        Dim views = ProjectionDrawingSettings.ValidateAndCopyViews(captureValue.Scope, Kind, settings.Views, NameOf(settings))
        ProjectionDrawingSettings.ValidateSectionMetadataRelationships(views, NameOf(settings))
        ProjectionDrawingSettings.ValidateViewLinks(views, settings.ScaleDenominator, NameOf(settings))
        Dim document = CreateDocument(captureValue, settings.SelectionMode, references, settings.Style)
        ' Selection counts as changed if the mode, the count or any pair of references in order
        ' differs by stable identity. Zip only pairs items up to the shorter list, which is why
        ' the counts are compared first.
        Dim selectionChanged = selectionModeValue <> settings.SelectionMode OrElse
                               referencesValue.Count <> references.Count OrElse
                               Not referencesValue.Zip(references, Function(left, right) ProjectionDrawingSettings.StableReferenceEquals(left, right)).All(Function(equal) equal)
        ' The presentation state reads the effective capture and the hidden keys, so it is kept
        ' only when neither the selection nor the hidden key sequence changed. For example,
        ' re-applying the same settings with a new scale keeps it.
        Dim hiddenCategoriesChanged = selectionChanged OrElse
            Not hiddenPlanCategoryKeysValue.SequenceEqual(settings.HiddenPlanCategoryKeys, StringComparer.Ordinal)

        selectionModeValue = settings.SelectionMode
        referencesValue = references
        scaleDenominatorValue = settings.ScaleDenominator
        originValue = settings.Origin
        showHiddenLinesValue = settings.ShowHiddenLines
        styleValue = settings.Style
        titleFieldsValue = settings.TitleFields
        planAnnotationOptionsValue = settings.PlanAnnotationOptions
        viewsValue = views
        ' Hidden keys and category styles are copied into new read-only lists, so later changes to
        ' the settings' collections do not reach the session.
        hiddenPlanCategoryKeysValue = New ReadOnlyCollection(Of String)(settings.HiddenPlanCategoryKeys.ToList())
        planCategoryStylesValue = New ReadOnlyCollection(Of ProjectionPlanCategoryStyle)(settings.PlanCategoryStyles.ToList())
        documentValue = document
        effectiveCaptureCache = Nothing
        If hiddenCategoriesChanged Then presentationStateCache = Nothing
        annotationResolutionCache = Nothing
    End Sub

    Private Function AvailableViews() As IEnumerable(Of ProjectionKind)
        ' A bridge plan offers only the top view; every other kind offers front, top and left.
        If Kind = ProjectionDrawingKind.BridgePlan Then Return New ProjectionKind() {ProjectionKind.Top}
        Return New ProjectionKind() {ProjectionKind.Front, ProjectionKind.Top, ProjectionKind.Left}
    End Function

    ''' <summary>
    ''' Maps each configured view id to its projection kind and skips views whose kind this drawing
    ''' does not offer; Add would throw if two offered views shared an id.
    ''' </summary>
    Private Function AvailableViewsById() As IReadOnlyDictionary(Of String, ProjectionKind)
        Dim availableKinds = New HashSet(Of ProjectionKind)(AvailableViews())
        Dim result = New Dictionary(Of String, ProjectionKind)(StringComparer.Ordinal)
        For Each view In viewsValue
            If availableKinds.Contains(view.View) Then result.Add(view.ViewId, view.View)
        Next
        Return result
    End Function

    Private Shared Sub ValidateAnnotationScope(scope As SupportScope, annotations As ProjectionAnnotationDocument, parameterName As String)
        If Not annotations.MatchesScope(scope) Then
            Throw New ArgumentException("Аннотации относятся к другому сооружению.", parameterName)
        End If
    End Sub

    ''' <summary>
    ''' The failure plan reports False, the current document (which the failed call did not replace)
    ''' and one issue with the given kind and message.
    ''' </summary>
    Private Function CreateFailurePlan(kind As ReferenceResolutionKind, message As String) As RefreshPlan
        Return New RefreshPlan(
            False,
            documentValue,
            New RefreshIssue() {New RefreshIssue(String.Empty, kind, message)})
    End Function

    Private Shared Function ValidateSelection(
        capture As SourceCapture,
        mode As ProjectionSelectionMode,
        references As IEnumerable(Of SourceElementReference),
        parameterName As String) As List(Of SourceElementReference)
        ContractValidation.ValidateEnum(mode, NameOf(mode))
        If references Is Nothing Then Throw New ArgumentNullException(parameterName)
        ValidateModelInventory(capture, NameOf(capture))
        Dim copied = references.ToList()
        ' Nothing entries are refused before the mode checks. All mode then requires an empty list
        ' and returns a fresh empty one.
        If copied.Any(Function(item) item Is Nothing) Then Throw New ArgumentException("Коллекция содержит пустую ссылку.", parameterName)
        If mode = ProjectionSelectionMode.All Then
            If copied.Count <> 0 Then Throw New ArgumentException("Режим всех элементов не принимает отдельные ссылки.", parameterName)
            Return New List(Of SourceElementReference)()
        End If
        ' Selected mode needs at least one reference. Each must be a model of this scope with a
        ' raw id not seen earlier in the list; for example, two references with the same raw id
        ' fail on the second.
        If copied.Count = 0 Then Throw New ArgumentException("Выберите хотя бы одну модель.", parameterName)
        Dim selected = New List(Of SourceElementReference)()
        Dim rawIds = New HashSet(Of String)(StringComparer.Ordinal)
        For Each reference In copied
            If reference.Representation <> SourceRepresentation.Model OrElse
               Not capture.Scope.Matches(reference.Scope) OrElse
               Not rawIds.Add(reference.RawElementId) Then
                Throw New ArgumentException("Выбор должен содержать уникальные ссылки на модели этого сооружения.", parameterName)
            End If
            ' Each reference must resolve exactly, and the capture's own reference is stored so
            ' that later comparisons use the capture's data.
            Dim resolution = ResolveExact(reference, capture)
            If resolution.Kind <> ReferenceResolutionKind.Exact Then
                Throw New ArgumentException("Выбранная модель не найдена по точному идентификатору и роли.", parameterName)
            End If
            selected.Add(resolution.Element.Reference)
        Next
        Return selected
    End Function

    Private Shared Function ResolveSelectedForRefresh(
        capture As SourceCapture,
        references As IEnumerable(Of SourceElementReference)) As List(Of SourceElementReference)
        ' Unlike ValidateSelection, failures here throw ProjectionResolutionException with the
        ' resolution's kind and message, which Refresh turns into a failure plan.
        ValidateModelInventory(capture, NameOf(capture))
        Dim resolved = New List(Of SourceElementReference)()
        For Each reference In references
            Dim resolution = ResolveExact(reference, capture)
            If resolution.Kind <> ReferenceResolutionKind.Exact Then
                Throw New ProjectionResolutionException(resolution.Kind, resolution.Message)
            End If
            resolved.Add(resolution.Element.Reference)
        Next
        Return resolved
    End Function

    Private Shared Function ResolveExact(reference As SourceElementReference, capture As SourceCapture) As ReferenceResolution
        If reference Is Nothing Then Throw New ArgumentNullException(NameOf(reference))
        If capture Is Nothing Then Throw New ArgumentNullException(NameOf(capture))
        If reference.Representation <> SourceRepresentation.Model OrElse
           Not reference.Scope.Matches(capture.Scope) Then
            Return New ReferenceResolution(ReferenceResolutionKind.Incompatible, Nothing, "Ссылка относится к другому сооружению или представлению.")
        End If
        ' Lookup is by raw id among model elements only. The logical kind is checked separately,
        ' so a model that kept its id but changed role is reported as Incompatible rather than
        ' Missing.
        Dim matches = capture.Elements.Where(Function(item) item.Reference.Representation = SourceRepresentation.Model AndAlso
                                                           String.Equals(item.Reference.RawElementId, reference.RawElementId, StringComparison.Ordinal)).ToList()
        ' Zero matches give Missing and more than one give Ambiguous; only a single match with the
        ' same logical kind is Exact and carries the element.
        If matches.Count = 0 Then Return New ReferenceResolution(ReferenceResolutionKind.Missing, Nothing, "Модель не найдена.")
        If matches.Count > 1 Then Return New ReferenceResolution(ReferenceResolutionKind.Ambiguous, Nothing, "Идентификатор модели неоднозначен.")
        If Not String.Equals(matches(0).Reference.LogicalKind, reference.LogicalKind, StringComparison.Ordinal) Then
            Return New ReferenceResolution(ReferenceResolutionKind.Incompatible, Nothing, "Роль модели изменилась.")
        End If
        Return New ReferenceResolution(ReferenceResolutionKind.Exact, matches(0), Nothing)
    End Function

    Private Shared Sub ValidateModelInventory(capture As SourceCapture, parameterName As String)
        Dim rawIds = New HashSet(Of String)(StringComparer.Ordinal)
        For Each element In capture.Elements
            ' Only model elements take part. Each raw id must be unique, with a duplicate reported
            ' as an Ambiguous resolution failure, and each model needs at least one triangle, with
            ' a failure reported as an ArgumentException.
            If element.Reference.Representation <> SourceRepresentation.Model Then Continue For
            If Not rawIds.Add(element.Reference.RawElementId) Then
                Throw New ProjectionResolutionException(ReferenceResolutionKind.Ambiguous, "Идентификатор модели должен быть уникальным.")
            End If
            If element.Triangles.Count = 0 Then Throw New ArgumentException("Модель не содержит геометрии.", parameterName)
        Next
    End Sub

    Private Shared Function CreateDocument(
        capture As SourceCapture,
        mode As ProjectionSelectionMode,
        references As IEnumerable(Of SourceElementReference),
        style As CubeDrawingStyle) As DrawingAssociationDocument
        Dim bindings = New List(Of SourceElementBinding)()
        ' In All mode the bindings come from every model element of the capture and the references
        ' argument is ignored; otherwise there is one binding per given reference. No dimension
        ' intents are created here.
        If mode = ProjectionSelectionMode.All Then
            For Each element In capture.Elements
                If element.Reference.Representation = SourceRepresentation.Model Then
                    bindings.Add(New SourceElementBinding(element.Reference.RawElementId, element.Reference))
                End If
            Next
        Else
            For Each reference In references
                bindings.Add(New SourceElementBinding(reference.RawElementId, reference))
            Next
        End If
        Return New DrawingAssociationDocument(capture, bindings, Array.Empty(Of DrawingDimensionIntent), style)
    End Function
End Class
End Namespace
