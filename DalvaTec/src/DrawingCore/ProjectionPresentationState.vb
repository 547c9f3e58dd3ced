' Builds a read-only snapshot of what a projection drawing shows, from a captured source
' composition and a set of hidden plan category keys. Create first gathers every category key
' found in model elements, plan geometry features and available axis annotations. Only for a
' bridge plan does it then drop models, features, quality issues and axis ink whose keys are
' hidden. The private constructor copies the results and derives HasVisibleSourceInk. Comparing
' that with HasSelectedSourceInk lets IsIntentionallyAllHidden tell a selection with nothing in it
' from one the user hid completely.
Imports System.Collections.ObjectModel

Namespace DrawingCore
Friend NotInheritable Class ProjectionPresentationState
    Private ReadOnly visibleModelsValue As IReadOnlyList(Of SourceElementSnapshot)
    Private ReadOnly availableCategoryKeysValue As IReadOnlyList(Of String)
    ''' <summary>
    ''' Ordinal set of hidden keys. It is read only by IsCategoryVisible, and only when Kind is
    ''' BridgePlan.
    ''' </summary>
    Private ReadOnly hiddenCategoryKeysValue As HashSet(Of String)

    Private Sub New(kindValue As ProjectionDrawingKind, selectedCompositionValue As SourceCapture,
        visibleModelItems As IEnumerable(Of SourceElementSnapshot),
        visiblePlanGeometryValue As ProjectionPlanGeometrySnapshot,
        availableCategoryKeyItems As IEnumerable(Of String),
        hiddenCategoryKeys As IEnumerable(Of String),
        hasSelectedSourceInkValue As Boolean,
        hasVisibleFallbackAxisInkValue As Boolean)
        Me.Kind = kindValue
        Me.SelectedComposition = selectedCompositionValue
        ' ToList materialises the input now. This matters because visibleModelItems can be a
        ' deferred Where query built in Create.
        Me.visibleModelsValue = New ReadOnlyCollection(Of SourceElementSnapshot)(visibleModelItems.ToList())
        Me.VisiblePlanGeometry = visiblePlanGeometryValue
        Me.availableCategoryKeysValue = New ReadOnlyCollection(Of String)(availableCategoryKeyItems.ToList())
        Me.hiddenCategoryKeysValue = New HashSet(Of String)(hiddenCategoryKeys, StringComparer.Ordinal)
        Me.HasSelectedSourceInk = hasSelectedSourceInkValue
        ' VisibleModels and VisiblePlanGeometry must already be assigned, so this line depends on
        ' the order above. For a bridge plan it counts only what survived hiding, and fallback
        ' axis ink alone is enough to make it true.
        Me.HasVisibleSourceInk = Me.VisibleModels.Any(Function(item) item.Triangles.Count > 0) OrElse
                                 Me.VisiblePlanGeometry.Features.Count > 0 OrElse hasVisibleFallbackAxisInkValue
    End Sub

    Friend Shared Function Create(kind As ProjectionDrawingKind, selectedComposition As SourceCapture,
        hiddenPlanCategoryKeys As IEnumerable(Of String)) As ProjectionPresentationState
        ContractValidation.ValidateEnum(kind, "kind")
        If selectedComposition Is Nothing Then
            Throw New ArgumentNullException(NameOf(selectedComposition))
        End If
        If hiddenPlanCategoryKeys Is Nothing Then
            Throw New ArgumentNullException(NameOf(hiddenPlanCategoryKeys))
        End If

        ' Sorted with an ordinal comparer, so duplicate keys collapse to one. Blank keys throw
        ' instead of being skipped.
        Dim hiddenKeys As New SortedSet(Of String)(StringComparer.Ordinal)
        For Each key In hiddenPlanCategoryKeys
            If String.IsNullOrWhiteSpace(key) Then
                Throw New ArgumentException("Ключ скрытой категории плана не задан.", NameOf(hiddenPlanCategoryKeys))
            End If
            hiddenKeys.Add(key)
        Next

        ' Only the Model representation counts. Elements in other representations add no category
        ' key and never become visible models.
        Dim selectedModels = selectedComposition.Elements.Where(Function(item) _
            item.Reference.Representation = SourceRepresentation.Model).ToArray()
        ' Built before any filtering, so hidden categories still appear in AvailableCategoryKeys.
        ' The keys come out in sorted ordinal order.
        Dim allnessCategoryKeys As New SortedSet(Of String)(StringComparer.Ordinal)
        For Each item In selectedModels
            allnessCategoryKeys.Add(ProjectionPlanCategoryClassifier.ModelCategoryKey(item.Reference))
        Next

        ' Each feature's keys are cached so the bridge-plan filter below does not classify it
        ' again. Dictionary.Add throws if the same feature occurs twice.
        Dim featureCategoryKeys As New Dictionary(Of ProjectionPlanGeometryFeature, IReadOnlyList(Of String))()
        For Each feature In selectedComposition.PlanGeometry.Features
            Dim categoryKeys = ProjectionPlanCategoryClassifier.FeatureCategoryKeys(feature, selectedModels)
            featureCategoryKeys.Add(feature, categoryKeys)
            allnessCategoryKeys.UnionWith(categoryKeys)
        Next

        Dim bridgeAnnotations As BridgePlanAnnotationSnapshot = selectedComposition.BridgePlanAnnotations
        ' A missing annotation snapshot means neither axis group is available.
        Dim availableAxisBridge = bridgeAnnotations IsNot Nothing AndAlso
            bridgeAnnotations.IsAvailable(BridgePlanAnnotationGroup.BridgeAxis)
        Dim availableAxisPillar = bridgeAnnotations IsNot Nothing AndAlso
            bridgeAnnotations.IsAvailable(BridgePlanAnnotationGroup.SupportAxes)
        If availableAxisBridge Then
            ' These literal keys must match the ones checked against hiddenKeys further down.
            ' Otherwise a hidden axis would keep its ink.
            allnessCategoryKeys.Add("axis/axisBridge")
        End If
        If availableAxisPillar Then
            allnessCategoryKeys.Add("axis/axisPillar")
        End If

        Dim visibleModelItems As IEnumerable(Of SourceElementSnapshot) = selectedModels
        Dim visiblePlanGeometrySnapshot = selectedComposition.PlanGeometry
        ' Outside a bridge plan, any available axis group counts as visible ink.
        Dim hasVisibleFallbackAxisInk =
            (availableAxisBridge OrElse availableAxisPillar)
        If kind = ProjectionDrawingKind.BridgePlan Then
            visibleModelItems = selectedModels.Where(Function(item) _
                Not hiddenKeys.Contains(ProjectionPlanCategoryClassifier.ModelCategoryKey(item.Reference)))
            Dim visibleFeatures = selectedComposition.PlanGeometry.Features.Where(Function(feature) _
                featureCategoryKeys(feature).All(Function(key) Not hiddenKeys.Contains(key))).ToArray()
            Dim visibleFeatureKeys As New HashSet(Of String)(
                visibleFeatures.Select(Function(item) item.StableKey), StringComparer.Ordinal)
            ' Issues without a feature key always stay. Issues that belong to a hidden feature are
            ' dropped with it.
            Dim visibleIssues = selectedComposition.PlanGeometry.QualityIssues.Where(Function(issue) _
                issue.FeatureStableKey Is Nothing OrElse visibleFeatureKeys.Contains(issue.FeatureStableKey)).ToArray()
            ' When nothing survives, the shared Empty snapshot is used instead of building a new
            ' empty one.
            visiblePlanGeometrySnapshot = If(visibleFeatures.Length = 0 AndAlso visibleIssues.Length = 0,
                                     ProjectionPlanGeometrySnapshot.Empty,
                                     New ProjectionPlanGeometrySnapshot(visibleFeatures, visibleIssues))
            ' Example: the bridge axis is available but its key is hidden, and support axes are
            ' unavailable. The first term is false, the second is false, so there is no fallback
            ' axis ink.
            hasVisibleFallbackAxisInk =
                (availableAxisBridge AndAlso Not hiddenKeys.Contains("axis/axisBridge")) OrElse
                (availableAxisPillar AndAlso Not hiddenKeys.Contains("axis/axisPillar"))
        End If

        ' Uses the unfiltered selection, so it reports whether anything would be drawn if no
        ' category were hidden.
        Dim selectedSourceInk = selectedModels.Any(Function(item) item.Triangles.Count > 0) OrElse
            selectedComposition.PlanGeometry.Features.Count > 0 OrElse
            availableAxisBridge OrElse availableAxisPillar
        Return New ProjectionPresentationState(kind, selectedComposition, visibleModelItems,
                                               visiblePlanGeometrySnapshot, allnessCategoryKeys, hiddenKeys,
                                               selectedSourceInk, hasVisibleFallbackAxisInk)
    End Function

    Friend ReadOnly Property Kind As ProjectionDrawingKind
    Friend ReadOnly Property SelectedComposition As SourceCapture
    Friend ReadOnly Property VisibleModels As IReadOnlyList(Of SourceElementSnapshot)
        Get
            Return Me.visibleModelsValue
        End Get
    End Property

    Friend ReadOnly Property VisiblePlanGeometry As ProjectionPlanGeometrySnapshot
    Friend ReadOnly Property AvailableCategoryKeys As IReadOnlyList(Of String)
        Get
            Return Me.availableCategoryKeysValue
        End Get
    End Property

    Friend ReadOnly Property HasSelectedSourceInk As Boolean
    Friend ReadOnly Property HasVisibleSourceInk As Boolean
    ''' <summary>
    ''' True only for a bridge plan whose selection has ink while the filtered result has none. That
    ''' is, every category holding content has been hidden.
    ''' </summary>
    Friend ReadOnly Property IsIntentionallyAllHidden As Boolean
        Get
            Return Me.Kind = ProjectionDrawingKind.BridgePlan AndAlso Me.HasSelectedSourceInk AndAlso
                   Not Me.HasVisibleSourceInk
        End Get
    End Property

    Friend Function IsCategoryVisible(categoryKey As String) As Boolean
        If String.IsNullOrWhiteSpace(categoryKey) Then
            Throw New ArgumentException("Ключ категории не задан.", NameOf(categoryKey))
        End If
        ' For other drawing kinds this returns true for any non-blank key, whatever is in the
        ' hidden set.
        Return Me.Kind <> ProjectionDrawingKind.BridgePlan OrElse Not Me.hiddenCategoryKeysValue.Contains(categoryKey)
    End Function
End Class
End Namespace
