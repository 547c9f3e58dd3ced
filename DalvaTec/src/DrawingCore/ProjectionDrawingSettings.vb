' Holds the immutable settings for one projection drawing: its drawing kind, how source models are
' selected, scale, origin, style, title fields, plan annotations, per-view settings and plan
' category visibility and styles. Shorter constructor overloads fill in defaults and forward to
' the full constructor. The full constructor validates every argument, including the rules between
' views, sections and scale, before it assigns any field, so a failed call builds no object.
' Shared helpers carry the view rules and the stable comparisons used by SemanticallyEquals and
' UsesLegacyViewDefaults. The Friend Require* methods let callers reject view layouts they cannot
' handle.
Imports System.Collections.ObjectModel
Imports DalvaTec.DrawingCore

Namespace DrawingCore
''' <summary>
''' порядок источников, план и геометрия одного проекционного чертежа.
''' </summary>
Public NotInheritable Class ProjectionDrawingSettings

    ''' <summary>
    ''' Read-only wrappers over lists built in the constructor. References keep the caller's order,
    ''' views are sorted front, top, left and then extras, and category keys and styles are sorted
    ''' by ordinal key.
    ''' </summary>
    Private ReadOnly referencesValue As ReadOnlyCollection(Of SourceElementReference)
    Private ReadOnly viewsValue As ReadOnlyCollection(Of ProjectionViewSettings)
    ''' <summary>
    ''' Sorted ordinally with duplicates collapsed, so SemanticallyEquals can compare two instances
    ''' with SequenceEqual.
    ''' </summary>
    Private ReadOnly hiddenPlanCategoryKeysValue As ReadOnlyCollection(Of String)
    ''' <summary>
    ''' Ordered by CategoryKey because the values come from a SortedDictionary; SemanticallyEquals
    ''' compares these by position.
    ''' </summary>
    Private ReadOnly planCategoryStylesValue As ReadOnlyCollection(Of ProjectionPlanCategoryStyle)

    Public Sub New(
            scope As SupportScope,
            kind As ProjectionDrawingKind,
            selectionMode As ProjectionSelectionMode,
            references As IEnumerable(Of SourceElementReference),
            scaleDenominator As Double,
            origin As PaperPoint2,
            showHiddenLines As Boolean,
            style As CubeDrawingStyle,
            titleFields As CubeDrawingTitleFields)
        ' Defaults to ProjectionPlanAnnotationOptions.None. The remaining defaults come from the
        ' next overload.
        Me.New(scope, kind, selectionMode, references, scaleDenominator, origin,
               showHiddenLines, style, titleFields, ProjectionPlanAnnotationOptions.None)
    End Sub

    Public Sub New(
            scope As SupportScope,
            kind As ProjectionDrawingKind,
            selectionMode As ProjectionSelectionMode,
            references As IEnumerable(Of SourceElementReference),
            scaleDenominator As Double,
            origin As PaperPoint2,
            showHiddenLines As Boolean,
            style As CubeDrawingStyle,
            titleFields As CubeDrawingTitleFields,
            planAnnotationOptions As ProjectionPlanAnnotationOptions)
        ' Uses the fixed three-view layout for the kind, with no hidden plan categories and no
        ' category styles.
        Me.New(scope, kind, selectionMode, references, scaleDenominator, origin,
               showHiddenLines, style, titleFields, planAnnotationOptions,
               CreateLegacyViewDefaults(kind),
               Array.Empty(Of String)(), Array.Empty(Of ProjectionPlanCategoryStyle)())
    End Sub

    Public Sub New(
            scope As SupportScope,
            kind As ProjectionDrawingKind,
            selectionMode As ProjectionSelectionMode,
            references As IEnumerable(Of SourceElementReference),
            scaleDenominator As Double,
            origin As PaperPoint2,
            showHiddenLines As Boolean,
            style As CubeDrawingStyle,
            titleFields As CubeDrawingTitleFields,
            planAnnotationOptions As ProjectionPlanAnnotationOptions,
            views As IEnumerable(Of ProjectionViewSettings))
        ' Views are used as given. A Nothing collection is rejected inside ValidateAndCopyViews
        ' under the name "views".
        Me.New(scope, kind, selectionMode, references, scaleDenominator, origin,
               showHiddenLines, style, titleFields, planAnnotationOptions, views,
               Array.Empty(Of String)(), Array.Empty(Of ProjectionPlanCategoryStyle)())
    End Sub

    Public Sub New(
            scope As SupportScope,
            kind As ProjectionDrawingKind,
            selectionMode As ProjectionSelectionMode,
            references As IEnumerable(Of SourceElementReference),
            scaleDenominator As Double,
            origin As PaperPoint2,
            showHiddenLines As Boolean,
            style As CubeDrawingStyle,
            titleFields As CubeDrawingTitleFields,
            planAnnotationOptions As ProjectionPlanAnnotationOptions,
            views As IEnumerable(Of ProjectionViewSettings),
            hiddenPlanCategoryKeys As IEnumerable(Of String))
        Me.New(scope, kind, selectionMode, references, scaleDenominator, origin,
               showHiddenLines, style, titleFields, planAnnotationOptions, views,
               hiddenPlanCategoryKeys, Array.Empty(Of ProjectionPlanCategoryStyle)())
    End Sub

    Public Sub New(
            scope As SupportScope,
            kind As ProjectionDrawingKind,
            selectionMode As ProjectionSelectionMode,
            references As IEnumerable(Of SourceElementReference),
            scaleDenominator As Double,
            origin As PaperPoint2,
            showHiddenLines As Boolean,
            style As CubeDrawingStyle,
            titleFields As CubeDrawingTitleFields,
            planAnnotationOptions As ProjectionPlanAnnotationOptions,
            views As IEnumerable(Of ProjectionViewSettings),
            hiddenPlanCategoryKeys As IEnumerable(Of String),
            planCategoryStyles As IEnumerable(Of ProjectionPlanCategoryStyle))
        ' The checks run in dependency order: nulls first, then enums and kind rules, then scale,
        ' then views, then categories and references. Nothing is stored until all of them pass.
        If scope Is Nothing Then Throw New ArgumentNullException(NameOf(scope))
        If references Is Nothing Then Throw New ArgumentNullException(NameOf(references))
        If origin Is Nothing Then Throw New ArgumentNullException(NameOf(origin))
        If style Is Nothing Then Throw New ArgumentNullException(NameOf(style))
        If titleFields Is Nothing Then Throw New ArgumentNullException(NameOf(titleFields))
        If planAnnotationOptions Is Nothing Then Throw New ArgumentNullException(NameOf(planAnnotationOptions))
        If hiddenPlanCategoryKeys Is Nothing Then Throw New ArgumentNullException(NameOf(hiddenPlanCategoryKeys))
        If planCategoryStyles Is Nothing Then Throw New ArgumentNullException(NameOf(planCategoryStyles))

        ContractValidation.ValidateEnum(kind, NameOf(kind))
        ContractValidation.ValidateEnum(selectionMode, NameOf(selectionMode))
        ' ElementOrthographic cannot use the All selection mode, and it cannot carry plan
        ' annotations.
        ValidateKindAndSelectionMode(kind, selectionMode, NameOf(selectionMode))
        ValidatePlanAnnotationOptions(kind, planAnnotationOptions, NameOf(planAnnotationOptions))

        ' The scale must be finite and strictly positive. For example, 0 or -100 raises
        ' ArgumentOutOfRangeException.
        ContractValidation.Finite(scaleDenominator, NameOf(scaleDenominator))
        If scaleDenominator <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(scaleDenominator))
        ' Views are copied and sorted first, because the section and link checks below look up
        ' "front" and the host views by id.
        Dim normalizedViews = ValidateAndCopyViews(scope, kind, views, NameOf(views))
        ValidateSectionMetadataRelationships(normalizedViews, NameOf(views))
        ' Needs the drawing scale to resolve views that have no scale override.
        ValidateViewLinks(normalizedViews, scaleDenominator, NameOf(views))
        Dim categoryKeys As New SortedSet(Of String)(StringComparer.Ordinal)
        ' A blank or whitespace key is an error, but a repeated key is silently merged by the
        ' SortedSet. For example, {"b","a","b"} is stored as {"a","b"}.
        For Each providerKey In hiddenPlanCategoryKeys
            If String.IsNullOrWhiteSpace(providerKey) Then
                Throw New ArgumentException("Ключ скрытой категории плана не задан.", NameOf(hiddenPlanCategoryKeys))
            End If
            categoryKeys.Add(providerKey)
        Next
        Dim styleRegistry As New SortedDictionary(Of String, ProjectionPlanCategoryStyle)(StringComparer.Ordinal)
        For Each explicitStyle In planCategoryStyles
            If explicitStyle Is Nothing Then
                Throw New ArgumentException("Коллекция содержит пустой стиль категории плана.", NameOf(planCategoryStyles))
            End If
            ' Unlike hidden keys, two styles with the same CategoryKey (ordinal comparison) are
            ' rejected rather than merged.
            If styleRegistry.ContainsKey(explicitStyle.CategoryKey) Then
                Throw New ArgumentException("Стиль категории плана повторяется.", NameOf(planCategoryStyles))
            End If
            styleRegistry.Add(explicitStyle.CategoryKey, explicitStyle)
        Next

        Dim normalizedReferences = New List(Of SourceElementReference)()
        Dim referenceKeys = New HashSet(Of String)(StringComparer.Ordinal)
        ' References keep their input order. Each one must be non-null, belong to this drawing's
        ' scope and point to a model. Its RawElementId must also be unique under ordinal
        ' comparison.
        For Each item In references
            If item Is Nothing Then Throw New ArgumentException("Коллекция содержит пустую ссылку.", NameOf(references))
            If Not scope.Matches(item.Scope) Then Throw New ArgumentException("Ссылка относится к другому сооружению.", NameOf(references))
            If item.Representation <> SourceRepresentation.Model Then
                Throw New ArgumentException("Проекционный чертёж поддерживает только ссылки на модели.", NameOf(references))
            End If
            If Not referenceKeys.Add(item.RawElementId) Then Throw New ArgumentException("Ссылка на модель повторяется.", NameOf(references))
            normalizedReferences.Add(item)
        Next
        ' All mode stores no references, and Selected mode needs at least one. Other modes do not
        ' check the count.
        If selectionMode = ProjectionSelectionMode.All AndAlso normalizedReferences.Count <> 0 Then
            Throw New ArgumentException("Режим всех элементов не должен содержать сохранённые ссылки.", NameOf(references))
        End If
        If selectionMode = ProjectionSelectionMode.Selected AndAlso normalizedReferences.Count = 0 Then
            Throw New ArgumentException("Для режима выбранных элементов требуется хотя бы одна модель.", NameOf(references))
        End If

        _Scope = scope
        _Kind = kind
        _SelectionMode = selectionMode
        referencesValue = New ReadOnlyCollection(Of SourceElementReference)(normalizedReferences)
        _ScaleDenominator = scaleDenominator
        _Origin = origin
        _ShowHiddenLines = showHiddenLines
        _Style = style
        _TitleFields = titleFields
        _PlanAnnotationOptions = planAnnotationOptions
        viewsValue = normalizedViews
        ' ToList takes a snapshot, so later changes to the caller's sequences do not affect this
        ' object.
        hiddenPlanCategoryKeysValue = New ReadOnlyCollection(Of String)(categoryKeys.ToList())
        planCategoryStylesValue = New ReadOnlyCollection(
Of ProjectionPlanCategoryStyle)(styleRegistry.Values.ToList())
    End Sub

    Public ReadOnly Property Scope As SupportScope
    Public ReadOnly Property Kind As ProjectionDrawingKind
    Public ReadOnly Property SelectionMode As ProjectionSelectionMode
    Public ReadOnly Property References As IReadOnlyList(Of SourceElementReference)
        Get
            Return referencesValue
        End Get
    End Property
    Public ReadOnly Property ScaleDenominator As Double
    Public ReadOnly Property Origin As PaperPoint2
    Public ReadOnly Property ShowHiddenLines As Boolean
    Public ReadOnly Property Style As CubeDrawingStyle
    Public ReadOnly Property TitleFields As CubeDrawingTitleFields
    Public ReadOnly Property PlanAnnotationOptions As ProjectionPlanAnnotationOptions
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

    ''' <summary>
    ''' Converts the projection kind to its canonical view id and then looks it up by string.
    ''' </summary>
    Public Function ViewSettings(view As ProjectionKind) As ProjectionViewSettings
        Return ViewSettings(ProjectionViewIdentity.CanonicalId(view))
    End Function

    Public Function ViewSettings(viewId As String) As ProjectionViewSettings
        If viewId Is Nothing Then Throw New ArgumentNullException(NameOf(viewId))
        ' SingleOrDefault cannot find two matches here, because the constructor keeps ViewIds
        ' unique. An unknown id gives Nothing, which is then turned into ArgumentException.
        Dim item = Views.SingleOrDefault(Function(value) String.Equals(value.ViewId, viewId, StringComparison.Ordinal))
        If item Is Nothing Then Throw New ArgumentException("Вид не поддерживается проекционным чертежом.", NameOf(viewId))
        Return item
    End Function

    Public ReadOnly Property PlanCategoryStyles As IReadOnlyList(Of ProjectionPlanCategoryStyle)
        Get
            Return planCategoryStylesValue
        End Get
    End Property

    Friend ReadOnly Property UsesLegacyViewDefaults As Boolean
        Get
            ' Builds the default three-view layout for the current Kind on every call and compares
            ' it with Views by position. Any extra view makes the counts differ, so the result is
            ' False.
            Return ViewsSemanticallyEqual(Views, CreateLegacyViewDefaults(Kind))
        End Get
    End Property

    ''' <summary>
    ''' The constructor already guarantees at least three views, so a count other than 3 means extra
    ''' views are present, and such callers refuse them.
    ''' </summary>
    Friend Shared Sub RequireCanonicalRuntimeViews(settings As ProjectionDrawingSettings)
        If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))
        If settings.Views.Count <> 3 Then
            Throw New NotSupportedException(
                "Этот инструмент пока не поддерживает дополнительные виды.")
        End If
    End Sub

    ''' <summary>
    ''' Extra views are accepted only on ElementOrthographic drawings. Every view must be Front, Top
    ''' or Left, and each view after the first three must be Left with either no section or
    ''' SectionOnly. This repeats the constructor's rule for extras.
    ''' </summary>
    Friend Shared Sub RequireSupportedNormalExtraViews(settings As ProjectionDrawingSettings)
        If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))
        If settings.Views.Count <> 3 Then
            Dim ordinaryExtraView = settings.Kind = ProjectionDrawingKind.ElementOrthographic AndAlso
                Not settings.Views.Any(Function(item) item.View <> ProjectionKind.Front AndAlso
                        item.View <> ProjectionKind.Top AndAlso item.View <> ProjectionKind.Left) AndAlso
                Not settings.Views.Skip(3).Any(Function(item) item.View <> ProjectionKind.Left OrElse
                        (item.SectionMode <> ProjectionSectionMode.None AndAlso
                        item.SectionMode <> ProjectionSectionMode.SectionOnly))
            If Not ordinaryExtraView Then
                Throw New NotSupportedException(
                    "Дополнительные виды доступны только для обычных видов и сечений слева.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Scalar fields are checked first so the method can return early. Origin and scale are
    ''' compared as exact doubles. References, views, hidden keys and styles are compared by
    ''' position, so two instances with the same references in a different order are not equal.
    ''' </summary>
    Public Function SemanticallyEquals(other As ProjectionDrawingSettings) As Boolean
        If other Is Nothing OrElse Not Scope.Matches(other.Scope) OrElse Kind <> other.Kind OrElse
        SelectionMode <> other.SelectionMode OrElse ScaleDenominator <> other.ScaleDenominator OrElse
        Origin.X <> other.Origin.X OrElse Origin.Y <> other.Origin.Y OrElse
        ShowHiddenLines <> other.ShowHiddenLines OrElse Not Style.SemanticallyEquals(other.Style) OrElse
        Not TitleFields.SemanticallyEquals(other.TitleFields) OrElse
        Not PlanAnnotationOptions.SemanticallyEquals(other.PlanAnnotationOptions) OrElse
        References.Count <> other.References.Count OrElse
        Not ViewsSemanticallyEqual(Views, other.Views) OrElse
        Not HiddenPlanCategoryKeys.SequenceEqual(other.HiddenPlanCategoryKeys, StringComparer.Ordinal) OrElse
        PlanCategoryStyles.Count <> other.PlanCategoryStyles.Count Then Return False
        ' The counts already match, so indexing other.References is in range.
        ' StableReferenceEquals compares content (scope, id, logical kind, representation), not
        ' object identity.
        For index = 0 To References.Count - 1
            If Not StableReferenceEquals(References(index), other.References(index)) Then Return False
        Next
        For index = 0 To PlanCategoryStyles.Count - 1
            If Not PlanCategoryStyles(index).SemanticallyEquals(other.PlanCategoryStyles(index)) Then Return False
        Next
        Return True
    End Function
    ''' <summary>
    ''' For ElementOrthographic, front, top and left are all enabled, and top and left are linked to
    ''' front. For any other kind, only top is enabled and nothing is linked. Top is enabled in both
    ''' cases, which meets the rule of at least one enabled view and the BridgePlan top-only rule.
    ''' </summary>
    Friend Shared Function CreateLegacyViewDefaults(kind As ProjectionDrawingKind) As ReadOnlyCollection(Of ProjectionViewSettings)
        Dim hostOpeningsAllowedByDefault = kind = ProjectionDrawingKind.ElementOrthographic
        Dim values As New List(Of ProjectionViewSettings) From {
            CreateLegacyView(ProjectionKind.Front, hostOpeningsAllowedByDefault, linkedToFront:=False),
            CreateLegacyView(ProjectionKind.Top, enabled:=True, linkedToFront:=hostOpeningsAllowedByDefault),
            CreateLegacyView(ProjectionKind.Left, hostOpeningsAllowedByDefault, hostOpeningsAllowedByDefault)
        }
        Return New ReadOnlyCollection(Of ProjectionViewSettings)(values)
    End Function

    ''' <summary>
    ''' Single throws InvalidOperationException when no view has the id "front". The constructor
    ''' runs ValidateAndCopyViews before this, which ensures that view exists.
    ''' </summary>
    Friend Shared Sub ValidateViewLinks(views As IReadOnlyList(Of ProjectionViewSettings), scaleDenominator As Double, parameterName As String)
        If views Is Nothing Then Throw New ArgumentNullException(parameterName)
        Dim frontView = views.
Single(Function(item) String.Equals(item.ViewId, "front", StringComparison.Ordinal))
        ' Effective scale is the view's override when present, otherwise the drawing scale. For
        ' example, with drawing scale 50 and front override 25, a linked left view with no
        ' override resolves to 50 ≠ 25, and the call throws.
        Dim frontScale = If(frontView.ScaleDenominatorOverride, scaleDenominator)
        ' If front itself is marked linked, it compares with itself and always passes.
        For Each view In views.Where(Function(item) item.LinkedToFront)
            Dim viewScale = If(view.ScaleDenominatorOverride, scaleDenominator)
            If viewScale <> frontScale Then
                Throw New ArgumentException("Связанный вид должен иметь тот же эффективный масштаб, что и главный вид.", parameterName)
            End If
        Next
    End Sub

    Friend Shared Sub ValidateSectionMetadataRelationships(
            views As IReadOnlyList(Of ProjectionViewSettings),
            parameterName As String)
        If views Is Nothing Then Throw New ArgumentNullException(parameterName)
        If views.Any(Function(item) item Is Nothing) Then
            Throw New ArgumentException("Коллекция содержит пустую настройку вида.", parameterName)
        End If
        ' ToDictionary throws on a duplicate ViewId. Inside the constructor, ids are already
        ' unique by this point.
        Dim viewsById = views.
ToDictionary(Function(item) item.ViewId, StringComparer.Ordinal)
        ' Only views with an active section take part. Their designations must be unique ignoring
        ' case, so "A" and "a" conflict.
        Dim sectionDesignations As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each view In views.Where(Function(item) item.SectionMode <> ProjectionSectionMode.None)
            If Not sectionDesignations.Add(view.SectionDesignation) Then
                Throw New ArgumentException("Обозначение активного сечения повторяется.", parameterName)
            End If
            Dim hostView As ProjectionViewSettings = Nothing
            ' The section's cut line is drawn on another view, named by SectionCutHostViewId. That
            ' view must exist, and its projection kind must differ from the section view's own
            ' kind.
            If Not viewsById.TryGetValue(view.SectionCutHostViewId, hostView) Then
                Throw New ArgumentException("Вид линии активного сечения отсутствует.", parameterName)
            End If
            If hostView.View = view.View Then
                Throw New ArgumentException("Линия сечения должна находиться на перпендикулярном виде.", parameterName)
            End If
            ' A BeamRowSectionOnly cut must be drawn on a Top view.
            If view.SectionMode = ProjectionSectionMode.BeamRowSectionOnly AndAlso
            hostView.View <> ProjectionKind.Top Then
                Throw New ArgumentException("Линия продольного сечения ряда должна находиться на виде сверху.", parameterName)
            End If
        Next
    End Sub
    Friend Shared Function ValidateAndCopyViews(
            scope As SupportScope,
            kind As ProjectionDrawingKind,
            views As IEnumerable(Of ProjectionViewSettings),
            parameterName As String) As ReadOnlyCollection(Of ProjectionViewSettings)
        If scope Is Nothing Then Throw New ArgumentNullException(NameOf(scope))
        If views Is Nothing Then Throw New ArgumentNullException(parameterName)
        ' Snapshots the sequence so it is enumerated once and the returned list does not depend on
        ' the caller's collection.
        Dim normalized = views.ToList()
        If normalized.Any(Function(item) item Is Nothing) Then
            Throw New ArgumentException("Коллекция содержит пустую настройку вида.", parameterName)
        End If
        Dim keys As New HashSet(Of String)(StringComparer.Ordinal)
        For Each item In normalized
            If Not keys.Add(item.ViewId) Then
                Throw New ArgumentException("Настройка вида повторяется.", parameterName)
            End If
        Next
        ' Sorts the canonical ids first by rank, then extras by ordinal ViewId. For example,
        ' {"left-2","left","top","front"} becomes front, top, left, left-2.
        Dim ordered = normalized.
OrderBy(AddressOf ViewOrder).
ThenBy(Function(item) item.ViewId, StringComparer.Ordinal).
ToList()
        ' After sorting, the first three positions must hold the ids "front", "top" and "left"
        ' with matching projection kinds. This also rejects a list where "top" is missing and an
        ' extra takes its slot.
        If ordered.Count < 3 OrElse
        Not String.Equals(ordered(0).ViewId, "front", StringComparison.Ordinal) OrElse
        ordered(0).View <> ProjectionKind.Front OrElse
        Not String.Equals(ordered(1).ViewId, "top", StringComparison.Ordinal) OrElse
        ordered(1).View <> ProjectionKind.Top OrElse
        Not String.Equals(ordered(2).ViewId, "left", StringComparison.Ordinal) OrElse
        ordered(2).View <> ProjectionKind.Left Then
            Throw New ArgumentException(
                "Требуются уникальные настройки видов спереди, сверху и слева.",
                parameterName)
        End If
        ' Extra views are allowed only for ElementOrthographic. They must be Left views with
        ' either no section or SectionOnly.
        If ordered.Count > 3 Then
            If kind <> ProjectionDrawingKind.ElementOrthographic OrElse
            ordered.Skip(3).
Any(Function(item) item.View <> ProjectionKind.Left OrElse
                    (item.SectionMode <> ProjectionSectionMode.None AndAlso
                    item.SectionMode <> ProjectionSectionMode.SectionOnly)) Then
                Throw New ArgumentException(
                    "Дополнительные виды не поддерживаются для этих настроек.",
                    parameterName)
            End If
        End If
        If Not normalized.Any(Function(item) item.Enabled) Then Throw New ArgumentException("Должен быть включен хотя бы один вид.", parameterName)
        ' BridgePlan may keep disabled front or left entries, but only a Top view may be enabled.
        If kind = ProjectionDrawingKind.BridgePlan AndAlso normalized.Any(Function(item) item.Enabled AndAlso item.View <> ProjectionKind.Top) Then
            Throw New ArgumentException("Для плана моста доступен только вид сверху.", parameterName)
        End If
        If kind <> ProjectionDrawingKind.ElementOrthographic AndAlso
        normalized.Any(Function(item) item.SectionMode = ProjectionSectionMode.BeamRowSectionOnly) Then
            Throw New ArgumentException(
                "Продольное сечение ряда доступно только для ортогонального чертежа.",
                parameterName)
        End If
        ' Section element overrides must refer to elements in the drawing's own scope, the same
        ' rule the constructor applies to references.
        For Each view In normalized
            For Each item In view.SectionElements
                If Not scope.Matches(item.Reference.Scope) Then
                    Throw New ArgumentException("Настройка элемента разреза относится к другому сооружению.", parameterName)
                End If
            Next
        Next
        ' Returns the sorted list. The checks above on the unsorted copy hold the same items, so
        ' the order does not affect them.
        Return New ReadOnlyCollection(Of ProjectionViewSettings)(ordered)
    End Function

    Private Shared Function CreateLegacyView(
                view As ProjectionKind,
                enabled As Boolean,
                linkedToFront As Boolean) As ProjectionViewSettings
        ' Builds a default view: zero paper offset, hidden lines inherited from the global
        ' setting, no section, fixed hatch settings and no section element overrides. Only the
        ' enabled flag and the link to front vary.
        Return New ProjectionViewSettings(
            view,
            enabled,
            New PaperPoint2(0.0R, 0.0R),
            ProjectionHiddenLineMode.InheritGlobal,
            ProjectionSectionMode.None,
            0.0R,
            New SupportHatchSettings(True, 45.0R, 3.0R),
            Array.Empty(Of ProjectionSectionElementOverride)(),
            Nothing,
            linkedToFront)
    End Function

    ''' <summary>
    ''' Gives the sort rank: 0, 1 and 2 for the canonical ids and 3 for every other id, so all
    ''' extras sort after left.
    ''' </summary>
    Private Shared Function ViewOrder(
        view As ProjectionViewSettings) As Integer
        If String.Equals(view.ViewId, "front", StringComparison.Ordinal) Then Return 0
        If String.Equals(view.ViewId, "top", StringComparison.Ordinal) Then Return 1
        If String.Equals(view.ViewId, "left", StringComparison.Ordinal) Then Return 2
        Return 3
    End Function

    Private Shared Function ViewsSemanticallyEqual(
            left As IReadOnlyList(Of ProjectionViewSettings),
            right As IReadOnlyList(Of ProjectionViewSettings)) As Boolean
        ' Returns False when either list is Nothing, even when both are. Otherwise items are
        ' compared pairwise by index, so order matters.
        If left Is Nothing OrElse right Is Nothing OrElse left.Count <> right.Count Then Return False
        For index = 0 To left.Count - 1
            If Not left(index).SemanticallyEquals(right(index)) Then Return False
        Next
        Return True
    End Function


    ''' <summary>
    ''' Returns False when either reference is Nothing. Otherwise two references are equal when they
    ''' share scope, ordinal raw element id, ordinal logical kind and representation.
    ''' </summary>
    Friend Shared Function StableReferenceEquals(left As SourceElementReference, right As SourceElementReference) As Boolean
        Return left IsNot Nothing AndAlso right IsNot Nothing AndAlso
            left.Scope.Matches(right.Scope) AndAlso
            String.Equals(left.RawElementId, right.RawElementId, StringComparison.Ordinal) AndAlso
            String.Equals(left.LogicalKind, right.LogicalKind, StringComparison.Ordinal) AndAlso
            left.Representation = right.Representation
    End Function

    Friend Shared Sub ValidateKindAndSelectionMode(kind As ProjectionDrawingKind, selectionMode As ProjectionSelectionMode, parameterName As String)
        ' A single-element sheet must list its models explicitly, so All selection is rejected for
        ' it.
        If kind = ProjectionDrawingKind.ElementOrthographic AndAlso selectionMode = ProjectionSelectionMode.All Then
            Throw New ArgumentException("Для листа отдельной детали требуется явный выбор моделей.", parameterName)
        End If
    End Sub

    Friend Shared Sub ValidatePlanAnnotationOptions(kind As ProjectionDrawingKind, optionsValue As ProjectionPlanAnnotationOptions, parameterName As String)
        If optionsValue Is Nothing Then Throw New ArgumentNullException(parameterName)
        ' Any plan annotation set on an ElementOrthographic drawing is rejected. Other kinds
        ' accept any options.
        If kind = ProjectionDrawingKind.ElementOrthographic AndAlso optionsValue.HasAny Then
            Throw New ArgumentException("Аннотации плана моста недоступны для ортогонального листа детали.", parameterName)
        End If
    End Sub


End Class

End Namespace
