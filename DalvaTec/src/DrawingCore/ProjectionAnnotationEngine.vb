' Resolves the dimensions, leaders and level marks of a projection annotation document into
' concrete points. Each result carries local and world points, their 2D projection into the
' annotation's view and, for dimensions, a length; every part that cannot be placed yields an
' issue instead. The Resolve entry points null-check and validate their inputs, turn the available
' views into an id-to-kind map, optionally narrow it by the current view settings, and pass
' everything to ResolveValidatedCore. That routine walks dimensions, then leaders, then level
' marks. An anchor comes either from the extreme vertex of a bound model element or from a stored
' exact witness (model edge, plan circle, plan curve, section contour or projected intersection),
' checked against the full, effective and visible snapshots and the emitted-feature catalogs.
' Binding results, element extrema and issue keys live only for one resolve call.
Imports System.Collections.Generic
Imports System.Reflection
Imports DalvaTec.Data
Imports DalvaTec.Data.Projections
Imports DalvaTec.DrawingCore
Imports DalvaTec.DrawingCore.Drawing
Imports DalvaTec.DrawingCore.Drawing.Sections

Namespace DrawingCore
Public NotInheritable Class ProjectionAnnotationEngine
    ''' <summary>
    ''' Outcome of resolving one binding, cached per binding id for a single resolve call. The two
    ''' factories keep it in one of two shapes: Resolved sets Element and leaves IssueKind empty;
    ''' Failed leaves Element as Nothing and sets IssueKind, message and candidates. Callers test
    ''' IssueKind.HasValue before touching Element.
    ''' </summary>
    Private NotInheritable Class BindingState
        Friend ReadOnly Element As SourceElementSnapshot
        ''' <summary>
        ''' Nullable so that "no issue" can be told apart from any real issue kind without a
        ''' sentinel enum value.
        ''' </summary>
        Friend ReadOnly IssueKind As ProjectionAnnotationIssueKind?
        Friend ReadOnly Message As String
        ''' <summary>
        ''' Possible replacement or ambiguity matches to show with the issue; always empty for a
        ''' resolved state.
        ''' </summary>
        Friend ReadOnly Candidates As IReadOnlyList(Of SourceElementReference)

        Private Sub New(ByVal elementValue As SourceElementSnapshot,
                        ByVal issueKindValue As ProjectionAnnotationIssueKind?,
                        ByVal messageValue As String,
                        ByVal candidatesValue As IEnumerable(Of SourceElementReference))
            Element = elementValue
            IssueKind = issueKindValue
            Message = messageValue
            ' ToArray copies the candidate sequence now, so a deferred query from FindCandidates
            ' is evaluated once, when the failure is recorded, rather than every time the cached
            ' state is read.
            Candidates = candidatesValue.ToArray()

        End Sub

        ''' <summary>
        ''' Success carries only the element; the message is empty and there are no candidates.
        ''' </summary>
        Friend Shared Function Resolved(ByVal elementValue As SourceElementSnapshot) As BindingState
            Return New BindingState(elementValue, Nothing, String.Empty, Array.Empty(Of SourceElementReference)())
        End Function

        ''' <summary>
        ''' Failure carries no element, so any code that reads Element must first have checked
        ''' IssueKind.
        ''' </summary>
        Friend Shared Function Failed(ByVal kind As ProjectionAnnotationIssueKind,
                                      ByVal message As String,
                                      ByVal candidates As IEnumerable(Of SourceElementReference)) As BindingState
            Return New BindingState(Nothing, kind, message, candidates)
        End Function
    End Class

    ''' <summary>
    ''' Per-element extreme vertices along each local axis, computed once from all triangle corners
    ''' after converting them into the capture frame. For each axis, the minimum and maximum slots
    ''' hold a whole vertex rather than a bare coordinate. A dimension measured along one axis
    ''' therefore still gets a full 3D anchor that can be projected into any view.
    ''' </summary>
    Private NotInheritable Class ElementExtrema
        ''' <summary>
        ''' Indexed by axis value 0 to 2; slot i holds the vertex with the smallest coordinate on
        ''' that axis.
        ''' </summary>
        Private ReadOnly minima() As ModelPoint3
        Private ReadOnly maxima() As ModelPoint3

        Friend Sub New(ByVal elementValue As SourceElementSnapshot,
                       ByVal frame As SourceFrame)
            ' All slots stay Nothing until the first vertex arrives; an element with no triangles
            ' leaves them all empty, which HasGeometry reports.
            minima = New ModelPoint3(2) {}
            maxima = New ModelPoint3(2) {}
            ' Every corner goes through frame.ToLocal. Any exception it raises escapes the
            ' constructor, and TryResolveFeature turns ArgumentException and OverflowException
            ' into an issue.
            For Each triangle In elementValue.Triangles
                Accumulate(frame.ToLocal(triangle.A))
                Accumulate(frame.ToLocal(triangle.B))
                Accumulate(frame.ToLocal(triangle.C))

            Next

        End Sub

        Friend ReadOnly Property HasGeometry As Boolean
            Get
                ' Accumulate fills all three axes from the very first vertex, so checking slot 0
                ' is enough to know whether any vertex was seen.
                Return minima(0) IsNot Nothing
            End Get
        End Property

        Friend Function GetPoint(ByVal axis As SemanticAxis,
                                 ByVal extremum As SemanticExtremum) As ModelPoint3
            ' The array index is the numeric axis value. Accumulate fills indices 0 to 2 by
            ' casting them back to SemanticAxis for Coordinate, so lookup and filling use the same
            ' mapping.
            Dim index As Integer = CInt(axis)
            If extremum = SemanticExtremum.Minimum Then Return minima(index)
            If extremum = SemanticExtremum.Maximum Then Return maxima(index)
            ' Reached only for extremum values other than Minimum and Maximum.
            Throw New ArgumentOutOfRangeException(NameOf(extremum))
        End Function

        ''' <summary>
        ''' Updates the per-axis minimum and maximum with one vertex. Ties on the axis coordinate
        ''' are broken by CompareLexicographic for both slots, always keeping the lexicographically
        ''' smaller point, so the chosen vertex does not depend on triangle order. Example on X:
        ''' stored minimum (1,5,0) and new point (1,2,0) tie on X; the new point is smaller on Y and
        ''' replaces it.
        ''' </summary>
        Private Sub Accumulate(ByVal point As ModelPoint3)
            For index = 0 To 2
                Dim value = Coordinate(point, CType(index, SemanticAxis))
                If minima(index) Is Nothing OrElse value < Coordinate(minima(index), CType(index, SemanticAxis)) OrElse
                   (value = Coordinate(minima(index), CType(index, SemanticAxis)) AndAlso CompareLexicographic(point, minima(index)) < 0) Then
                    minima(index) = point
                End If

                If maxima(index) Is Nothing OrElse value > Coordinate(maxima(index), CType(index, SemanticAxis)) OrElse
                   (value = Coordinate(maxima(index), CType(index, SemanticAxis)) AndAlso CompareLexicographic(point, maxima(index)) < 0) Then
                    maxima(index) = point
                End If

            Next

        End Sub

        ''' <summary>
        ''' Orders points by X, then Y, then Z using Double.CompareTo, which gives a total order
        ''' even for NaN, since NaN sorts below every number.
        ''' </summary>
        Private Shared Function CompareLexicographic(ByVal left As ModelPoint3,
                                                     ByVal right As ModelPoint3) As Integer
            Dim result = left.X.CompareTo(right.X)
            If result <> 0 Then Return result
            result = left.Y.CompareTo(right.Y)
            If result <> 0 Then Return result
            Return left.Z.CompareTo(right.Z)

        End Function

    End Class

    ''' <summary>
    ''' Value key used to match one element across the full, effective and visible snapshots: bridge
    ''' id, support axis raw id, raw element id, logical kind and representation, all compared
    ''' ordinally. Semantic key and revision are not part of it. Two snapshots of the same element
    ''' with different revisions therefore share a key, and ResolveBinding can compare their
    ''' revisions explicitly.
    ''' </summary>
    Private Structure SourceIdentity
        Implements IEquatable(Of SourceIdentity)

        Private ReadOnly BridgeId As String
        Private ReadOnly AxisId As String
        Private ReadOnly RawId As String
        Private ReadOnly LogicalKind As String
        Private ReadOnly Representation As SourceRepresentation

        Friend Sub New(ByVal reference As SourceElementReference)
            BridgeId = reference.Scope.BridgeId
            AxisId = reference.Scope.SupportAxisRawId
            RawId = reference.RawElementId
            LogicalKind = reference.LogicalKind
            Representation = reference.Representation

        End Sub

        ''' <summary>
        ''' Ordinal String.Equals treats two Nothing values as equal, so ids missing on both sides
        ''' still match.
        ''' </summary>
        Public Overloads Function Equals(ByVal other As SourceIdentity) As Boolean Implements IEquatable(Of SourceIdentity).Equals
            Return String.Equals(BridgeId, other.BridgeId, StringComparison.Ordinal) AndAlso
                   String.Equals(AxisId, other.AxisId, StringComparison.Ordinal) AndAlso
                   String.Equals(RawId, other.RawId, StringComparison.Ordinal) AndAlso
                   String.Equals(LogicalKind, other.LogicalKind, StringComparison.Ordinal) AndAlso
                   Representation = other.Representation

        End Function

        ''' <summary>
        ''' Boxed comparison used by the non-generic path; any non-SourceIdentity value is unequal.
        ''' </summary>
        Public Overrides Function Equals(ByVal value As Object) As Boolean
            Return TypeOf value Is SourceIdentity AndAlso Equals(DirectCast(value, SourceIdentity))
        End Function

        ''' <summary>
        ''' Combines the five fields with a multiply-by-397-and-XOR scheme. Each partial hash is
        ''' masked to 31 bits and multiplied as a Long, so (2^31 − 1) × 397 cannot overflow, and
        ''' masking back with &amp;H7FFFFFFF keeps the final CInt inside Integer range. Nothing
        ''' fields hash like the empty string; that only causes a collision, because Equals still
        ''' tells Nothing and empty apart.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return CInt(((((((((StringComparer.Ordinal.GetHashCode(If(BridgeId, String.Empty)) And Integer.MaxValue) * 397L Xor
                (StringComparer.Ordinal.GetHashCode(If(AxisId, String.Empty)) And Integer.MaxValue)) And &H7FFFFFFFL) * 397L Xor
                (StringComparer.Ordinal.GetHashCode(If(RawId, String.Empty)) And Integer.MaxValue)) And &H7FFFFFFFL) * 397L Xor
                (StringComparer.Ordinal.GetHashCode(If(LogicalKind, String.Empty)) And Integer.MaxValue)) And &H7FFFFFFFL) * 397L Xor
                CInt(Representation)) And &H7FFFFFFFL)
        End Function

    End Structure

    ''' <summary>
    ''' Only shared members are exposed; the class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Public entry point without an emitted plan-feature catalog. It passes Nothing, so every
    ''' anchor on plan geometry ends with a missing-catalog error issue, while anchors on model
    ''' element extrema still resolve normally.
    ''' </summary>
    Public Shared Function Resolve(ByVal document As ProjectionAnnotationDocument,
                                   ByVal fullCapture As SourceCapture,
                                   ByVal effectiveCapture As SourceCapture,
                                   ByVal availableViews As IEnumerable(Of ProjectionKind)) As ProjectionAnnotationResolution
        Return Resolve(document, fullCapture, effectiveCapture, availableViews, Nothing)

    End Function

    Friend Shared Function Resolve(ByVal document As ProjectionAnnotationDocument,
                                   ByVal fullCapture As SourceCapture,
                                   ByVal effectiveCapture As SourceCapture,
                                   ByVal availableViews As IEnumerable(Of ProjectionKind),
                                   ByVal emittedPlanFeatures As ProjectionEmittedPlanFeatureCatalog) As ProjectionAnnotationResolution
        ' Checked here because effectiveCapture.Elements and PlanGeometry are read to build the
        ' arguments before ValidateResolveInputs runs. Without it the call would fail with a
        ' NullReferenceException instead of ArgumentNullException.
        If effectiveCapture Is Nothing Then Throw New ArgumentNullException(NameOf(effectiveCapture))
        Return ResolveCoreLegacy(document,
                                 fullCapture,
                                 effectiveCapture,
                                 effectiveCapture.Elements,
                                 effectiveCapture.PlanGeometry,
                                 availableViews,
                                 emittedPlanFeatures)

    End Function

    ''' <summary>
    ''' Resolves against what a presentation currently shows. Its selected composition is used as
    ''' the effective capture, and its visible models and visible plan geometry as the visibility
    ''' filters. Views are given by kind only, as in Resolve.
    ''' </summary>
    Friend Shared Function ResolvePresented(ByVal document As ProjectionAnnotationDocument,
                                            ByVal fullCapture As SourceCapture,
                                            ByVal presentation As ProjectionPresentationState,
                                            ByVal availableViews As IEnumerable(Of ProjectionKind),
                                            ByVal emittedPlanFeatures As ProjectionEmittedPlanFeatureCatalog) As ProjectionAnnotationResolution
        ' Needed before the presentation's properties are read for the arguments.
        If presentation Is Nothing Then Throw New ArgumentNullException(NameOf(presentation))
        Return ResolveCoreLegacy(document,
                                 fullCapture,
                                 presentation.SelectedComposition,
                                 presentation.VisibleModels,
                                 presentation.VisiblePlanGeometry,
                                 availableViews,
                                 emittedPlanFeatures)

    End Function

    ''' <summary>
    ''' Like ResolvePresented, but views are identified by exact sheet view id and kind. No per-view
    ''' settings are passed, so hidden-model checks and section anchoring are skipped for every
    ''' annotation.
    ''' </summary>
    Friend Shared Function ResolvePresentedById(ByVal document As ProjectionAnnotationDocument,
                                                ByVal fullCapture As SourceCapture,
                                                ByVal presentation As ProjectionPresentationState,
                                                ByVal availableViewsById As IReadOnlyDictionary(Of String, ProjectionKind),
                                                ByVal emittedPlanFeatures As ProjectionEmittedPlanFeatureCatalog) As ProjectionAnnotationResolution
        If presentation Is Nothing Then Throw New ArgumentNullException(NameOf(presentation))
        Return ResolveCoreById(document,
                               fullCapture,
                               presentation.SelectedComposition,
                               presentation.VisibleModels,
                               presentation.VisiblePlanGeometry,
                               availableViewsById,
                               emittedPlanFeatures)

    End Function

    ''' <summary>
    ''' Full overload. The current view settings both filter the availability map down to enabled
    ''' views and drive per-view visibility and section anchoring, and the section catalog supplies
    ''' the contour segments that section anchors are checked against.
    ''' </summary>
    Friend Shared Function ResolvePresentedById(ByVal document As ProjectionAnnotationDocument,
                                                ByVal fullCapture As SourceCapture,
                                                ByVal presentation As ProjectionPresentationState,
                                                ByVal availableViewsById As IReadOnlyDictionary(Of String, ProjectionKind),
                                                ByVal currentViews As IEnumerable(Of ProjectionViewSettings),
                                                ByVal emittedPlanFeatures As ProjectionEmittedPlanFeatureCatalog,
                                                ByVal emittedSectionFeatures As ProjectionEmittedSectionFeatureCatalog) As ProjectionAnnotationResolution
        If presentation Is Nothing Then Throw New ArgumentNullException(NameOf(presentation))
        Return ResolveCoreById(document,
                               fullCapture,
                               presentation.SelectedComposition,
                               presentation.VisibleModels,
                               presentation.VisiblePlanGeometry,
                               availableViewsById,
                               emittedPlanFeatures,
                               currentViews,
                               emittedSectionFeatures)

    End Function

    ''' <summary>
    ''' Kind-only path: validates, converts the kinds into the fixed ids front, top and left, and
    ''' resolves without view settings.
    ''' </summary>
    Private Shared Function ResolveCoreLegacy(ByVal document As ProjectionAnnotationDocument,
                                              ByVal fullCapture As SourceCapture,
                                              ByVal effectiveCapture As SourceCapture,
                                              ByVal visibleModels As IEnumerable(Of SourceElementSnapshot),
                                              ByVal visiblePlanGeometry As ProjectionPlanGeometrySnapshot,
                                              ByVal availableViews As IEnumerable(Of ProjectionKind),
                                              ByVal emittedPlanFeatures As ProjectionEmittedPlanFeatureCatalog) As ProjectionAnnotationResolution
        ValidateResolveInputs(document,
                              fullCapture,
                              effectiveCapture,
                              visibleModels,
                              visiblePlanGeometry,
                              availableViews,
                              NameOf(availableViews))
        ' On this path, annotations whose view id is not exactly "front", "top" or "left" get a
        ' view-unavailable issue.
        Dim availability = MaterializeLegacyAvailability(availableViews)
        Return ResolveValidatedCore(document,
                                    fullCapture,
                                    effectiveCapture,
                                    visibleModels,
                                    visiblePlanGeometry,
                                    availability,
                                    emittedPlanFeatures)

    End Function

    ''' <summary>
    ''' Id path: validates the availability map entry by entry, then, when settings are given,
    ''' narrows it to views the settings list as enabled.
    ''' </summary>
    Private Shared Function ResolveCoreById(ByVal document As ProjectionAnnotationDocument,
                                            ByVal fullCapture As SourceCapture,
                                            ByVal effectiveCapture As SourceCapture,
                                            ByVal visibleModels As IEnumerable(Of SourceElementSnapshot),
                                            ByVal visiblePlanGeometry As ProjectionPlanGeometrySnapshot,
                                            ByVal availableViewsById As IReadOnlyDictionary(Of String, ProjectionKind),
                                            ByVal emittedPlanFeatures As ProjectionEmittedPlanFeatureCatalog,
                                            Optional ByVal currentViews As IEnumerable(Of ProjectionViewSettings) = Nothing,
                                            Optional ByVal emittedSectionFeatures As ProjectionEmittedSectionFeatureCatalog = Nothing) As ProjectionAnnotationResolution
        ValidateResolveInputs(document,
                              fullCapture,
                              effectiveCapture,
                              visibleModels,
                              visiblePlanGeometry,
                              availableViewsById,
                              NameOf(availableViewsById))
        ' Throws on an invalid id/kind pair or a repeated id before any annotation is looked at.
        Dim availability = MaterializeExactAvailability(availableViewsById)
        If currentViews IsNot Nothing Then
            ' A view survives only if some settings entry has the same id and kind and is Enabled.
            ' A view with no matching entry is dropped, so its annotations are reported as
            ' unavailable rather than resolved without settings.
            Dim filtered As New Dictionary(Of String, ProjectionKind)(StringComparer.Ordinal)
            For Each item In availability
                Dim current = currentViews.FirstOrDefault(Function(value) String.Equals(value.ViewId, item.Key, StringComparison.Ordinal) AndAlso value.View = item.Value)
                If current IsNot Nothing AndAlso current.Enabled Then filtered.Add(item.Key, item.Value)
            Next

            availability = filtered
        End If

        ' currentViews travels on so that each feature lookup can find the settings of its own
        ' view.
        Return ResolveValidatedCore(document,
                                    fullCapture,
                                    effectiveCapture,
                                    visibleModels,
                                    visiblePlanGeometry,
                                    availability,
                                    emittedPlanFeatures,
                                    currentViews,
                                    emittedSectionFeatures)

    End Function

    ''' <summary>
    ''' Core loop, run only after validation. Dimensions, leaders and level marks are processed in
    ''' that order, each annotation on its own; a failure adds an issue and skips that annotation
    ''' without stopping the others. The bindings map, caches and issue keys are all local to this
    ''' call.
    ''' </summary>
    Private Shared Function ResolveValidatedCore(ByVal document As ProjectionAnnotationDocument,
                                                 ByVal fullCapture As SourceCapture,
                                                 ByVal effectiveCapture As SourceCapture,
                                                 ByVal visibleModels As IEnumerable(Of SourceElementSnapshot),
                                                 ByVal visiblePlanGeometry As ProjectionPlanGeometrySnapshot,
                                                 ByVal available As IReadOnlyDictionary(Of String, ProjectionKind),
                                                 ByVal emittedPlanFeatures As ProjectionEmittedPlanFeatureCatalog,
                                                 Optional ByVal currentViews As IEnumerable(Of ProjectionViewSettings) = Nothing,
                                                 Optional ByVal emittedSectionFeatures As ProjectionEmittedSectionFeatureCatalog = Nothing) As ProjectionAnnotationResolution
        ' Returns before the bindings map is built, so a document without annotations never looks
        ' at its bindings, even repeated ones.
        If document.Dimensions.Count = 0 AndAlso
           document.Leaders.Count = 0 AndAlso
           document.LevelMarks.Count = 0 Then
            Return New ProjectionAnnotationResolution(Array.Empty(Of ResolvedProjectionLinearDimension)(),
                                                      Array.Empty(Of ResolvedProjectionLeader)(),
                                                      Array.Empty(Of ResolvedProjectionLevelMark)(),
                                                      Array.Empty(Of ProjectionAnnotationIssue)())
        End If

        ' Dictionary.Add throws ArgumentException on a repeated binding id, which aborts the whole
        ' call. Later lookups index this map directly, so an annotation naming an id absent from
        ' Bindings throws KeyNotFoundException.
        Dim bindings As New Dictionary(Of String, SourceElementBinding)(StringComparer.Ordinal)
        For Each binding In document.Bindings
            bindings.Add(binding.BindingId, binding)
        Next

        ' Identity maps for the effective capture and for the visible models. An identity seen
        ' twice maps to Nothing, which ResolveBinding reports as inconsistent geometry.
        Dim effectiveElements = CreateElementMap(effectiveCapture.Elements)
        Dim visibleElements = CreateElementMap(visibleModels)
        ' Keyed by binding id; several annotations or both ends of a dimension on one binding
        ' share one resolution.
        Dim bindingCache As New Dictionary(Of String, BindingState)(StringComparer.Ordinal)
        ' Extremes depend only on the snapshot and the full frame, so all features on the same
        ' source element reuse one ElementExtrema.
        Dim extremaCache As New Dictionary(Of SourceElementSnapshot, ElementExtrema)()
        Dim dimensions As New List(Of ResolvedProjectionLinearDimension)()
        Dim leaders As New List(Of ResolvedProjectionLeader)()
        Dim levelMarks As New List(Of ResolvedProjectionLevelMark)()
        Dim issues As New List(Of ProjectionAnnotationIssue)()
        ' Holds the keys built by AddIssue from annotation id, binding id and kind. They stop the
        ' same problem from being reported twice, for example when both ends of a dimension fail
        ' on one binding.
        Dim issueKeys As New HashSet(Of String)(StringComparer.Ordinal)
        For Each dimension In document.Dimensions
            ' Both view id and kind must match the availability map. An unavailable view is
            ' reported against the first feature's binding only.
            If Not ViewIsAvailable(available, dimension.ViewId, dimension.View) Then
                AddIssue(issues, issueKeys, dimension.AnnotationId,
                         dimension.FirstFeature.BindingId,
                         ProjectionAnnotationIssueKind.ViewUnavailable,
                         "Вид размера отсутствует на этом листе.", Array.Empty(Of SourceElementReference)())

                Continue For
            End If

            ' Both ends are resolved before either result is checked. A dimension whose ends both
            ' fail therefore records the issues of both bindings in one pass.
            Dim first As ModelPoint3 = Nothing
            Dim second As ModelPoint3 = Nothing
            Dim firstResolved = TryResolveFeature(dimension.AnnotationId,
                           dimension.FirstFeature,
                           dimension.FirstWitness,
                           dimension.ViewId,
                           dimension.View,
                           bindings,
                           fullCapture,
                           effectiveCapture,
                           effectiveElements,
                           visibleElements,
                           visiblePlanGeometry,
                           emittedPlanFeatures,
                           currentViews,
                           emittedSectionFeatures,
                           bindingCache,
                           extremaCache,
                           issues,
                           issueKeys,
                           first)
            Dim secondResolved = TryResolveFeature(dimension.AnnotationId,
                           dimension.SecondFeature,
                           dimension.SecondWitness,
                           dimension.ViewId,
                           dimension.View,
                           bindings,
                           fullCapture,
                           effectiveCapture,
                           effectiveElements,
                           visibleElements,
                           visiblePlanGeometry,
                           emittedPlanFeatures,
                           currentViews,
                           emittedSectionFeatures,
                           bindingCache,
                           extremaCache,
                           issues,
                           issueKeys,
                           second)
            ' Issues for failed ends were already added by TryResolveFeature.
            If Not firstResolved OrElse Not secondResolved Then Continue For
            ' Length is measured along the first feature's axis only; the second feature's axis is
            ' not read. Example: with axis X, ends at local (1.5, 0, 2) and (4.0, 3, 2) give |4.0
            ' − 1.5| = 2.5.
            Dim length = Math.Abs(Coordinate(second, dimension.FirstFeature.Axis) - Coordinate(first, dimension.FirstFeature.Axis))
            ' Non-finite coordinates, or a difference that overflows, would produce an unusable
            ' length, so the dimension is reported as an error instead of being emitted.
            If Double.IsNaN(length) OrElse Double.IsInfinity(length) Then
                AddIssue(issues, issueKeys, dimension.AnnotationId,
                 dimension.FirstFeature.BindingId,
                 ProjectionAnnotationIssueKind.Error,
                 "Не удалось вычислить конечную длину размера.",
                 Array.Empty(Of SourceElementReference)())

                Continue For
            End If

            ' Stores the local end points, their projections into the dimension's view and the
            ' length.
            dimensions.Add(New ResolvedProjectionLinearDimension(dimension, first, second, Project(first, dimension.View), Project(second, dimension.View), length))
        Next

        ' Leaders follow the same availability check and single-feature resolution as one
        ' dimension end.
        For Each leader In document.Leaders
            If Not ViewIsAvailable(available, leader.ViewId, leader.View) Then
                AddIssue(issues, issueKeys, leader.AnnotationId,
                         leader.AnchorFeature.BindingId,
                         ProjectionAnnotationIssueKind.ViewUnavailable,
                         "Вид выноски отсутствует на этом листе.", Array.Empty(Of SourceElementReference)())

                Continue For
            End If

            Dim anchor As ModelPoint3 = Nothing
            ' Issues for a failed anchor are added inside TryResolveFeature.
            If Not TryResolveFeature(leader.AnnotationId,
                   leader.AnchorFeature,
                   leader.AnchorWitness,
                   leader.ViewId,
                   leader.View,
                   bindings,
                   fullCapture,
                   effectiveCapture,
                   effectiveElements,
                   visibleElements,
                   visiblePlanGeometry,
                   emittedPlanFeatures,
                   currentViews,
                   emittedSectionFeatures,
                   bindingCache,
                   extremaCache,
                   issues,
                   issueKeys,
                   anchor) Then

                Continue For
            End If

            ' A leader keeps its local anchor and its projection.
            leaders.Add(New ResolvedProjectionLeader(leader, anchor, Project(anchor, leader.View)))
        Next

        ' Level marks always take the exact-anchor path with physical elevation required, so
        ' element extrema never serve as their anchor.
        For Each level In document.LevelMarks
            If Not ViewIsAvailable(available, level.ViewId, level.View) Then
                AddIssue(issues, issueKeys, level.AnnotationId,
                         level.BindingId,
                         ProjectionAnnotationIssueKind.ViewUnavailable,
                         "Вид отметки уровня отсутствует на этом листе.", Array.Empty(Of SourceElementReference)())

                Continue For
            End If

            Dim anchor As ModelPoint3 = Nothing
            Dim physicalAnchor As ModelPoint3 = Nothing
            ' When this returns False the issue is already recorded inside, so the mark is skipped
            ' silently here.
            If TryResolveExactAnchor(level.AnnotationId,
                                     level.BindingId,
                                     level.AnchorWitness,
                                     level.ViewId,
                                     level.View,
                                     bindings,
                                     fullCapture,
                                     effectiveCapture,
                                     effectiveElements,
                                     visibleElements,
                                     visiblePlanGeometry,
                                     emittedPlanFeatures,
                                     currentViews,
                                     emittedSectionFeatures,
                                     bindingCache,
                                     issues,
                                     issueKeys,
                                     True,
                                     anchor,
                                     physicalAnchor) Then
                ' The world Z of the anchor is the physical height the mark reports.
                Dim physicalElevation = physicalAnchor.Z
                ' For a relative datum the elevation is measured from DatumElevationMetres.
                ' Example: anchor Z 12.5 with datum 10.0 gives 2.5. The adjusted value is only
                ' checked for finiteness here; the mark itself is built from the world Z below.
                If level.DatumMode = ProjectionLevelDatumMode.Relative Then physicalElevation -= level.DatumElevationMetres
                If Double.IsNaN(physicalElevation) OrElse Double.IsInfinity(physicalElevation) Then
                    AddIssue(issues, issueKeys, level.AnnotationId,
                             level.BindingId,
                             ProjectionAnnotationIssueKind.Error,
                             "Не удалось вычислить конечное значение отметки уровня.",
                             Array.Empty(Of SourceElementReference)())
                    Continue For
                End If

                ' The mark keeps the local anchor, its projection and the world Z of the physical
                ' anchor.
                levelMarks.Add(New ResolvedProjectionLevelMark(level, anchor, Project(anchor, level.View), physicalAnchor.Z))
            End If
        Next

        ' Lists are returned in document order, with issues in the order they were first raised.
        Return New ProjectionAnnotationResolution(dimensions, leaders, levelMarks, issues)

    End Function

    ''' <summary>
    ''' Argument checks shared by both core paths, followed by the capture-pair check. The
    ''' availability argument is typed Object so one routine serves both the kind list and the id
    ''' map, and its caller supplies the parameter name for the exception.
    ''' </summary>
    Private Shared Sub ValidateResolveInputs(ByVal document As ProjectionAnnotationDocument,
                                             ByVal fullCapture As SourceCapture,
                                             ByVal effectiveCapture As SourceCapture,
                                             ByVal visibleModels As IEnumerable(Of SourceElementSnapshot),
                                             ByVal visiblePlanGeometry As ProjectionPlanGeometrySnapshot,
                                             ByVal rawAvailability As Object,
                                             ByVal availabilityParameterName As String)
        If document Is Nothing Then
            Throw New ArgumentNullException(NameOf(document))
        End If

        If fullCapture Is Nothing Then
            Throw New ArgumentNullException(NameOf(fullCapture))
        End If

        If effectiveCapture Is Nothing Then
            Throw New ArgumentNullException(NameOf(effectiveCapture))
        End If

        If visibleModels Is Nothing Then
            Throw New ArgumentNullException(NameOf(visibleModels))
        End If

        If visiblePlanGeometry Is Nothing Then
            Throw New ArgumentNullException(NameOf(visiblePlanGeometry))
        End If

        If rawAvailability Is Nothing Then
            Throw New ArgumentNullException(availabilityParameterName)
        End If

        ' Runs last, since it reads Scope and Frame from both captures checked above.
        ValidateCapturePair(fullCapture, effectiveCapture)
    End Sub

    ''' <summary>
    ''' Maps each view kind to its fixed id. A repeated kind overwrites the same entry with the same
    ''' value. Isometric is accepted but adds no entry. Every value first passes
    ''' ContractValidation.ValidateEnum.
    ''' </summary>
    Private Shared Function MaterializeLegacyAvailability(ByVal availableViews As IEnumerable(Of ProjectionKind)) As IReadOnlyDictionary(Of String, ProjectionKind)
        Dim result As New Dictionary(Of String, ProjectionKind)(StringComparer.Ordinal)
        For Each view In availableViews
            ContractValidation.ValidateEnum(view, NameOf(availableViews))
            Select Case view
                Case ProjectionKind.Front
                    result("front") = view
                Case ProjectionKind.Top
                    result("top") = view
                Case ProjectionKind.Left
                    result("left") = view
                Case ProjectionKind.Isometric
            End Select
        Next

        Return result
    End Function

    ''' <summary>
    ''' Copies the id map after checking every pair. The duplicate check covers any
    ''' IReadOnlyDictionary implementation whose enumeration yields a key twice.
    ''' </summary>
    Private Shared Function MaterializeExactAvailability(ByVal availableViewsById As IReadOnlyDictionary(Of String, ProjectionKind)) As IReadOnlyDictionary(Of String, ProjectionKind)
        Dim result As New Dictionary(Of String, ProjectionKind)(StringComparer.Ordinal)
        For Each item In availableViewsById
            ValidateAvailableViewIdentity(item.Key, item.Value, NameOf(availableViewsById))
            If result.ContainsKey(item.Key) Then
                Throw New ArgumentException("Коллекция содержит повторный идентификатор вида.", NameOf(availableViewsById))
            End If

            result.Add(item.Key, item.Value)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Requires an orthographic kind and a valid id/kind pair. Failures from SheetViewIdentity are
    ''' rethrown as exceptions naming the caller's collection parameter. ArgumentNullException is
    ''' caught first because it derives from ArgumentException and would otherwise be wrapped.
    ''' </summary>
    Private Shared Sub ValidateAvailableViewIdentity(ByVal viewId As String,
                                                     ByVal view As ProjectionKind,
                                                     ByVal parameterName As String)
        ProjectionAnnotationValidation.OrthographicView(view, parameterName)
        Try
            SheetViewIdentity.Validate(viewId, view)
        Catch ex As ArgumentNullException
            Throw New ArgumentNullException(parameterName)
        Catch ex As ArgumentException
            Throw New ArgumentException("Коллекция содержит недопустимую пару идентификатора и ориентации вида.", parameterName, ex)
        End Try
    End Sub

    ''' <summary>
    ''' When TryGetValue fails, kind keeps its default and is ignored; a missing id is unavailable
    ''' whatever the kind.
    ''' </summary>
    Private Shared Function ViewIsAvailable(ByVal available As IReadOnlyDictionary(Of String, ProjectionKind),
                                            ByVal viewId As String,
                                            ByVal view As ProjectionKind) As Boolean
        Dim kind As ProjectionKind
        Return available.TryGetValue(viewId, kind) AndAlso kind = view

    End Function

    ''' <summary>
    ''' Returns True without further checks for a missing reference, a non-model reference, or when
    ''' no view settings apply. Only a model reference that the current view settings exclude yields
    ''' a not-in-view issue and False.
    ''' </summary>
    Private Shared Function EnsureReferenceVisibleInView(ByVal annotationId As String,
                                                         ByVal bindingId As String,
                                                         ByVal reference As SourceElementReference,
                                                         ByVal currentView As ProjectionViewSettings,
                                                         ByVal issues As IList(Of ProjectionAnnotationIssue),
                                                         ByVal issueKeys As ISet(Of String)) As Boolean
        If reference Is Nothing OrElse reference.Representation <> SourceRepresentation.Model OrElse
           currentView Is Nothing OrElse currentView.IncludesModel(reference) Then
            Return True
        End If

        AddIssue(issues, issueKeys, annotationId, bindingId,
                 ProjectionAnnotationIssueKind.NotInView,
                 "Источник скрыт на текущем виде.",
                 Array.Empty(Of SourceElementReference)())
        Return False
    End Function

    ''' <summary>
    ''' Resolves one semantic feature to a local point. Plan-geometry bindings, any stored witness,
    ''' or a section view send it to TryResolveExactAnchor. Otherwise the bound element is resolved,
    ''' its extrema computed and the requested axis extremum returned. Every failure adds an issue,
    ''' and the ByRef point is set only on success.
    ''' </summary>
    Private Shared Function TryResolveFeature(ByVal annotationId As String,
                                              ByVal feature As SemanticFeatureReference,
                                              ByVal witness As ProjectionAnchorWitness,
                                              ByVal viewId As String,
                                              ByVal view As ProjectionKind,
                                              ByVal bindings As IDictionary(Of String, SourceElementBinding),
                                              ByVal fullCapture As SourceCapture,
                                              ByVal effectiveCapture As SourceCapture,
                                              ByVal effectiveElements As IDictionary(Of SourceIdentity, SourceElementSnapshot),
                                              ByVal visibleElements As IDictionary(Of SourceIdentity, SourceElementSnapshot),
                                              ByVal visiblePlanGeometry As ProjectionPlanGeometrySnapshot,
                                              ByVal emittedPlanFeatures As ProjectionEmittedPlanFeatureCatalog,
                                              ByVal currentViews As IEnumerable(Of ProjectionViewSettings),
                                              ByVal emittedSectionFeatures As ProjectionEmittedSectionFeatureCatalog,
                                              ByVal bindingCache As IDictionary(Of String, BindingState),
                                              ByVal extremaCache As IDictionary(Of SourceElementSnapshot, ElementExtrema),
                                              ByVal issues As IList(Of ProjectionAnnotationIssue),
                                              ByVal issueKeys As ISet(Of String),
                                              ByRef point As ModelPoint3) As Boolean
        ' Indexes the map directly; an unknown binding id throws KeyNotFoundException here.
        Dim binding = bindings(feature.BindingId)
        ' Settings for this annotation's view, matched by id and kind. The value is Nothing when
        ' no settings were supplied or none match, which turns off the visibility and section
        ' checks below.
        Dim currentView = If(currentViews Is Nothing, Nothing, currentViews.FirstOrDefault(Function(value) String.Equals(value.ViewId, viewId, StringComparison.Ordinal) AndAlso value.View = view))
        If Not EnsureReferenceVisibleInView(annotationId, feature.BindingId, binding.Reference, currentView, issues, issueKeys) Then Return False
        If binding.Reference.Representation = SourceRepresentation.PlanGeometry OrElse
           witness IsNot Nothing OrElse (currentView IsNot Nothing AndAlso currentView.SectionMode <> ProjectionSectionMode.None) Then
            ' The exact path also yields a world point, which feature anchors do not need.
            Dim ignored As ModelPoint3 = Nothing
            Return TryResolveExactAnchor(annotationId,
                                         feature.BindingId,
                                         witness,
                                         viewId,
                                         view,
                                         bindings,
                                         fullCapture,
                                         effectiveCapture,
                                         effectiveElements,
                                         visibleElements,
                                         visiblePlanGeometry,
                                         emittedPlanFeatures,
                                         currentViews,
                                         emittedSectionFeatures,
                                         bindingCache,
                                         issues,
                                         issueKeys,
                                         False,
                                         point,
                                         ignored)
        End If

        Dim state As BindingState = Nothing
        ' Cached per binding id, so a failing binding is resolved once and then reported for every
        ' annotation that uses it, with AddIssue deduplicating per annotation.
        If Not bindingCache.TryGetValue(feature.BindingId, state) Then
            state = ResolveBinding(binding, fullCapture, effectiveCapture, effectiveElements, visibleElements)
            bindingCache.Add(feature.BindingId, state)
        End If

        ' The cached failure's own kind, message and candidates are reused for each annotation.
        If state.IssueKind.HasValue Then
            AddIssue(issues, issueKeys, annotationId, feature.BindingId,
                     state.IssueKind.Value, state.Message, state.Candidates)

            Return False
        End If

        Dim extrema As ElementExtrema = Nothing
        If Not extremaCache.TryGetValue(state.Element, extrema) Then
            ' ToLocal failures inside ElementExtrema surface here and become an error issue.
            ' Nothing is cached in that case, so a later feature on the same element retries and
            ' reports again.
            Try
                extrema = New ElementExtrema(state.Element, fullCapture.Frame)
            Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is OverflowException
                AddIssue(issues, issueKeys, annotationId, feature.BindingId,
                         ProjectionAnnotationIssueKind.Error,
                         "Не удалось получить конечные локальные координаты источника: " & ex.Message,
                         Array.Empty(Of SourceElementReference)())

                Return False
            End Try

            extremaCache.Add(state.Element, extrema)
        End If

        ' An element without vertices leaves the extrema empty; this reports it instead of
        ' returning Nothing as the point.
        If Not extrema.HasGeometry Then
            AddIssue(issues, issueKeys, annotationId, feature.BindingId,
                     ProjectionAnnotationIssueKind.EmptyGeometry,
                     "У источника отсутствуют вершины геометрии.", Array.Empty(Of SourceElementReference)())

            Return False
        End If

        ' Example: axis Z with Maximum returns the whole vertex with the largest local Z, with
        ' ties going to the lexicographically smallest vertex.
        point = extrema.GetPoint(feature.Axis, feature.Extremum)
        Return True

    End Function

    ''' <summary>
    ''' Resolves an anchor from a stored exact witness. It tries, in order: projected intersection,
    ''' section contour when the current view is sectioned, plan curve or plan circle for plan
    ''' geometry, and finally a model-edge witness. localPoint is in the capture frame and
    ''' worldPoint is the world position. requiresPhysicalElevation is set for level marks and
    ''' tightens the intersection and plan-curve checks.
    ''' </summary>
    Private Shared Function TryResolveExactAnchor(ByVal annotationId As String,
                                                  ByVal bindingId As String,
                                                  ByVal witness As ProjectionAnchorWitness,
                                                  ByVal viewId As String,
                                                  ByVal view As ProjectionKind,
                                                  ByVal bindings As IDictionary(Of String, SourceElementBinding),
                                                  ByVal fullCapture As SourceCapture,
                                                  ByVal effectiveCapture As SourceCapture,
                                                  ByVal effectiveElements As IDictionary(Of SourceIdentity, SourceElementSnapshot),
                                                  ByVal visibleElements As IDictionary(Of SourceIdentity, SourceElementSnapshot),
                                                  ByVal visiblePlanGeometry As ProjectionPlanGeometrySnapshot,
                                                  ByVal emittedPlanFeatures As ProjectionEmittedPlanFeatureCatalog,
                                                  ByVal currentViews As IEnumerable(Of ProjectionViewSettings),
                                                  ByVal emittedSectionFeatures As ProjectionEmittedSectionFeatureCatalog,
                                                  ByVal bindingCache As IDictionary(Of String, BindingState),
                                                  ByVal issues As IList(Of ProjectionAnnotationIssue),
                                                  ByVal issueKeys As ISet(Of String),
                                                  ByVal requiresPhysicalElevation As Boolean,
                                                  ByRef localPoint As ModelPoint3,
                                                  ByRef worldPoint As ModelPoint3) As Boolean
        Dim binding = bindings(bindingId)
        Dim currentView = If(currentViews Is Nothing, Nothing, currentViews.FirstOrDefault(Function(value) String.Equals(value.ViewId, viewId, StringComparison.Ordinal) AndAlso value.View = view))
        ' Repeated here because level marks call this method directly rather than through
        ' TryResolveFeature.
        If Not EnsureReferenceVisibleInView(annotationId, bindingId, binding.Reference, currentView, issues, issueKeys) Then Return False
        ' Intersections are handled before the section mode so that
        ' TryResolveProjectedIntersection can report them as unsupported on section views.
        If witness IsNot Nothing AndAlso witness.Kind = ProjectionAnchorKind.ProjectedIntersection Then
            Return TryResolveProjectedIntersection(annotationId,
                                                   bindingId,
                                                   binding.Reference,
                                                   witness.ProjectedIntersection,
                                                   viewId,
                                                   view,
                                                   currentView,
                                                   fullCapture,
                                                   effectiveCapture,
                                                   effectiveElements,
                                                   visibleElements,
                                                   visiblePlanGeometry,
                                                   emittedPlanFeatures,
                                                   issues,
                                                   issueKeys,
                                                   requiresPhysicalElevation,
                                                   localPoint,
                                                   worldPoint)
        End If

        ' In a section view every anchor must come from the emitted section contour, whatever the
        ' binding's representation.
        If currentView IsNot Nothing AndAlso currentView.SectionMode <> ProjectionSectionMode.None Then
            Return TryResolveSectionAnchor(annotationId,
                                           bindingId,
                                           binding.Reference,
                                           witness,
                                           currentView,
                                           emittedSectionFeatures,
                                           fullCapture,
                                           issues,
                                           issueKeys,
                                           localPoint,
                                           worldPoint)
        End If

        ' A section-contour witness only has meaning on a section view; reaching this line means
        ' the current view is not sectioned.
        If witness IsNot Nothing AndAlso witness.Kind = ProjectionAnchorKind.SectionContourPoint Then
            AddIssue(issues, issueKeys, annotationId, bindingId,
                     ProjectionAnnotationIssueKind.NotInView,
                     "Секционный якорь не относится к обычному виду.",
                     Array.Empty(Of SourceElementReference)())

            Return False
        End If

        ' Plan-geometry anchors never go through ResolveBinding. A plan-curve witness selects the
        ' curve path; anything else, including no witness, is tried as a circle centre.
        If binding.Reference.Representation = SourceRepresentation.PlanGeometry Then
            If witness IsNot Nothing AndAlso witness.Kind = ProjectionAnchorKind.PlanCurvePoint Then
                Return TryResolvePlanCurve(annotationId,
                              bindingId,
                              binding.Reference,
                              witness,
                              viewId,
                              view,
                              fullCapture,
                              effectiveCapture,
                              visiblePlanGeometry,
                              emittedPlanFeatures,
                              issues,
                              issueKeys,
                              requiresPhysicalElevation,
                              False,
                              localPoint,
                              worldPoint)
            End If

            Return TryResolvePlanCircle(annotationId,
                                        bindingId,
                                        binding.Reference,
                                        witness,
                                        viewId,
                                        view,
                                        fullCapture,
                                        effectiveCapture,
                                        visiblePlanGeometry,
                                        emittedPlanFeatures,
                                        issues,
                                        issueKeys,
                                        localPoint,
                                        worldPoint)
        End If

        ' Model anchors use the same cached binding resolution as extremum features.
        Dim state As BindingState = Nothing
        If Not bindingCache.TryGetValue(bindingId, state) Then
            state = ResolveBinding(binding, fullCapture, effectiveCapture, effectiveElements, visibleElements)
            bindingCache.Add(bindingId, state)
        End If

        If state.IssueKind.HasValue Then
            AddIssue(issues, issueKeys, annotationId, bindingId,
                     state.IssueKind.Value, state.Message, state.Candidates)

            Return False
        End If

        ' Only model vertex, edge-midpoint and edge-point witnesses are accepted, and only when
        ' their edge exists in the current element and their owner revision matches.
        ' PlanCircleCenter on a model binding is rejected explicitly; WitnessMatches rejects the
        ' other kinds.
        If witness Is Nothing OrElse witness.Kind = ProjectionAnchorKind.PlanCircleCenter OrElse
           Not WitnessMatches(state.Element, witness) Then
            AddIssue(issues, issueKeys, annotationId, bindingId,
                     ProjectionAnnotationIssueKind.Incompatible,
                     "Точный якорь не соответствует текущей физической топологии источника.",
                     Array.Empty(Of SourceElementReference)())

            Return False
        End If

        ' The witness's stored world point is used as given; WitnessMatches compared only its edge
        ' endpoints.
        worldPoint = witness.WorldPoint
        Try
            ' Conversion errors from the frame become an error issue rather than propagating to
            ' the caller.
            localPoint = fullCapture.Frame.ToLocal(worldPoint)
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is OverflowException
            AddIssue(issues, issueKeys, annotationId, bindingId,
                     ProjectionAnnotationIssueKind.Error,
                     "Не удалось получить конечные локальные координаты точного якоря: " & ex.Message,
                     Array.Empty(Of SourceElementReference)())

            Return False
        End Try

        Return True

    End Function


    ''' <summary>
    ''' Resolves an anchor stored as the crossing of two arms in one orthographic view. Both arms
    ''' are resolved on their own, their projections must coincide with each other and with the
    ''' stored projected point, and the result is pinned to that stored point. With
    ''' requiresPhysicalElevation the arms must also meet in 3D; otherwise the crossing exists only
    ''' in projection and cannot carry a level.
    ''' </summary>
    Private Shared Function TryResolveProjectedIntersection(ByVal annotationId As String,
                                                            ByVal bindingId As String,
                                                            ByVal outerReference As SourceElementReference,
                                                            ByVal payload As ProjectionProjectedIntersectionAnchorPayload,
                                                            ByVal viewId As String,
                                                            ByVal view As ProjectionKind,
                                                            ByVal currentView As ProjectionViewSettings,
                                                            ByVal fullCapture As SourceCapture,
                                                            ByVal effectiveCapture As SourceCapture,
                                                            ByVal effectiveElements As IDictionary(Of SourceIdentity, SourceElementSnapshot),
                                                            ByVal visibleElements As IDictionary(Of SourceIdentity, SourceElementSnapshot),
                                                            ByVal visiblePlanGeometry As ProjectionPlanGeometrySnapshot,
                                                            ByVal emittedPlanFeatures As ProjectionEmittedPlanFeatureCatalog,
                                                            ByVal issues As IList(Of ProjectionAnnotationIssue),
                                                            ByVal issueKeys As ISet(Of String),
                                                            ByVal requiresPhysicalElevation As Boolean,
                                                            ByRef localPoint As ModelPoint3,
                                                            ByRef worldPoint As ModelPoint3) As Boolean
        ' Projected crossings are defined only for plain orthographic views.
        If currentView IsNot Nothing AndAlso currentView.SectionMode <> ProjectionSectionMode.None Then
            AddIssue(issues, issueKeys, annotationId, bindingId,
                     ProjectionAnnotationIssueKind.Incompatible,
                     "Пересечение недоступно на секционном виде.", Array.Empty(Of SourceElementReference)())

            Return False
        End If

        ' The first arm must be the annotation's own binding, and the payload must have been
        ' recorded for this same view id and kind.
        If Not ProjectionAnnotationValidation.ReferencesEqual(outerReference, payload.FirstReference) OrElse Not String.Equals(payload.ViewId, viewId, StringComparison.Ordinal) OrElse payload.View <> view Then
            AddIssue(issues, issueKeys, annotationId, bindingId, ProjectionAnnotationIssueKind.Incompatible, "Точное пересечение не соответствует привязке или виду аннотации.", Array.Empty(Of SourceElementReference)())

            Return False
        End If

        ' Both arms must be visible in the current view. OrElse stops at the first hidden arm, so
        ' only its issue is added.
        If Not EnsureReferenceVisibleInView(annotationId, bindingId, payload.FirstReference, currentView, issues, issueKeys) OrElse Not EnsureReferenceVisibleInView(annotationId, bindingId, payload.SecondReference, currentView, issues, issueKeys) Then Return False
        Dim firstLocal As ModelPoint3 = Nothing
        Dim firstWorld As ModelPoint3 = Nothing
        Dim secondLocal As ModelPoint3 = Nothing
        Dim secondWorld As ModelPoint3 = Nothing
        ' The second arm is resolved only when the first succeeds, because OrElse stops at the
        ' first failure.
        If Not TryResolveIntersectionArm(annotationId,
                                         bindingId,
                                         payload.FirstReference,
                                         payload.FirstAnchor,
                                         viewId,
                                         view,
                                         fullCapture,
                                         effectiveCapture,
                                         effectiveElements,
                                         visibleElements,
                                         visiblePlanGeometry,
                                         emittedPlanFeatures,
                                         issues,
                                         issueKeys,
                                         requiresPhysicalElevation,
                                         firstLocal,
                                         firstWorld) OrElse Not TryResolveIntersectionArm(annotationId,
                        bindingId,
                        payload.SecondReference,
                        payload.SecondAnchor,
                        viewId,
                        view,
                        fullCapture,
                        effectiveCapture,
                        effectiveElements,
                        visibleElements,
                        visiblePlanGeometry,
                        emittedPlanFeatures,
                        issues,
                        issueKeys,
                        requiresPhysicalElevation,
                        secondLocal,
                        secondWorld) Then

            Return False
        End If

        ' Projection example in the Front view: local (1, 5, 2) becomes (1, 2). Both arms and the
        ' stored point must agree in U and V within ProjectionCoordinateCoincidence.
        Dim firstProjected = Project(firstLocal, view)
        Dim secondProjected = Project(secondLocal, view)
        If Not ProjectionCoordinateCoincidence.AreEqual(firstProjected.U, secondProjected.U) OrElse Not ProjectionCoordinateCoincidence.AreEqual(firstProjected.V, secondProjected.V) OrElse Not ProjectionCoordinateCoincidence.AreEqual(firstProjected.U, payload.ProjectedPoint.U) OrElse Not ProjectionCoordinateCoincidence.AreEqual(firstProjected.V, payload.ProjectedPoint.V) Then
            AddIssue(issues, issueKeys, annotationId, bindingId, ProjectionAnnotationIssueKind.Incompatible, "Сохранённое пересечение не соответствует текущей проекции плеч.", Array.Empty(Of SourceElementReference)())

            Return False
        End If

        ' Level marks need a real 3D point, not just a 2D crossing.
        If requiresPhysicalElevation Then
            If Not ProjectionCoordinateCoincidence.AreEqual(firstWorld.X, secondWorld.X) OrElse
               Not ProjectionCoordinateCoincidence.AreEqual(firstWorld.Y, secondWorld.Y) OrElse
               Not ProjectionCoordinateCoincidence.AreEqual(firstWorld.Z, secondWorld.Z) Then
                AddIssue(issues, issueKeys, annotationId, bindingId,
                         ProjectionAnnotationIssueKind.Incompatible,
                         "Пересечение существует только в проекции; для отметки выберите точку физического ребра.",
                         Array.Empty(Of SourceElementReference)())

                Return False
            End If

            ' The arms coincide within tolerance, so their average serves as the single physical
            ' point. Halving each term before adding keeps the sum finite for any finite inputs.
            worldPoint = New ModelPoint3(firstWorld.X * 0.5 + secondWorld.X * 0.5,
                                         firstWorld.Y * 0.5 + secondWorld.Y * 0.5,
                                         firstWorld.Z * 0.5 + secondWorld.Z * 0.5)
            Try
                localPoint = fullCapture.Frame.ToLocal(worldPoint)
            Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is OverflowException
                AddIssue(issues, issueKeys, annotationId, bindingId,
                         ProjectionAnnotationIssueKind.Error,
                         "Не удалось получить локальные координаты физического пересечения.",
                         Array.Empty(Of SourceElementReference)())
                Return False
            End Try

            ' Replaces the in-view coordinates with the stored projected point and keeps only the
            ' depth coordinate, so the anchor lands exactly on the recorded crossing. Example in
            ' Front: local (1.0000001, 5, 2) with stored point (1, 2) gives (1, 5, 2).
            localPoint = WithProjectedCoordinates(localPoint, view, payload.ProjectedPoint)
        Else
            ' Without an elevation requirement, the first arm supplies both the depth and the
            ' world position.
            localPoint = WithProjectedCoordinates(firstLocal, view, payload.ProjectedPoint)
            worldPoint = firstWorld
        End If

        Return True

    End Function


    ''' <summary>
    ''' Inverse of Project for one view: writes U and V back into the two in-plane axes and keeps
    ''' the depth axis of the given point. For Left, U is −Y, so Y becomes −U. Example: projected
    ''' (−2, 3) on point (7, 0, 0) gives (7, 2, 3).
    ''' </summary>
    Private Shared Function WithProjectedCoordinates(ByVal point As ModelPoint3,
                                                     ByVal view As ProjectionKind,
                                                     ByVal projected As ViewPoint2) As ModelPoint3
        Select Case view
            Case ProjectionKind.Front
                Return New ModelPoint3(projected.U, point.Y, projected.V)
            Case ProjectionKind.Top
                Return New ModelPoint3(projected.U, projected.V, point.Z)
            Case ProjectionKind.Left
                Return New ModelPoint3(point.X, -projected.U, projected.V)
            Case Else
                Throw New ArgumentOutOfRangeException(NameOf(view))
        End Select

    End Function

    ''' <summary>
    ''' Resolves one arm of an intersection to local and world points. Plan arms must be plan-curve
    ''' points and go through TryResolvePlanCurve with straight local interpolation preferred. Model
    ''' arms resolve their reference afresh and must match an existing edge. Unsupported witness
    ''' kinds or representations return False without adding an issue.
    ''' </summary>
    Private Shared Function TryResolveIntersectionArm(ByVal annotationId As String,
                                                      ByVal bindingId As String,
                                                      ByVal reference As SourceElementReference,
                                                      ByVal witness As ProjectionAnchorWitness,
                                                      ByVal viewId As String,
                                                      ByVal view As ProjectionKind,
                                                      ByVal fullCapture As SourceCapture,
                                                      ByVal effectiveCapture As SourceCapture,
                                                      ByVal effectiveElements As IDictionary(Of SourceIdentity, SourceElementSnapshot),
                                                      ByVal visibleElements As IDictionary(Of SourceIdentity, SourceElementSnapshot),
                                                      ByVal visiblePlanGeometry As ProjectionPlanGeometrySnapshot,
                                                      ByVal emittedPlanFeatures As ProjectionEmittedPlanFeatureCatalog,
                                                      ByVal issues As IList(Of ProjectionAnnotationIssue),
                                                      ByVal issueKeys As ISet(Of String),
                                                      ByVal requiresPhysicalElevation As Boolean,
                                                      ByRef localPoint As ModelPoint3,
                                                      ByRef worldPoint As ModelPoint3) As Boolean
        If reference.Representation = SourceRepresentation.PlanGeometry Then
            If witness.Kind <> ProjectionAnchorKind.PlanCurvePoint Then Return False

            Return TryResolvePlanCurve(annotationId,
                                    bindingId,
                                    reference,
                                    witness,
                                    viewId,
                                    view,
                                    fullCapture,
                                    effectiveCapture,
                                    visiblePlanGeometry,
                                    emittedPlanFeatures,
                                    issues,
                                    issueKeys,
                                    requiresPhysicalElevation,
                                    True,
                                    localPoint,
                                    worldPoint)
        End If

        ' Representations other than plan geometry and model cannot form an arm.
        If reference.Representation <> SourceRepresentation.Model Then Return False

        ' A temporary binding is built from the arm reference. It is not cached, so each arm
        ' resolves its reference again on every call.
        Dim state = ResolveBinding(New SourceElementBinding("intersection-arm", reference), fullCapture, effectiveCapture, effectiveElements, visibleElements)
        If state.IssueKind.HasValue Then
            AddIssue(issues, issueKeys, annotationId, bindingId, state.IssueKind.Value, state.Message, state.Candidates)
            Return False
        End If

        ' The arm's witness must name an existing edge of the current element with a matching
        ' owner revision.
        If Not WitnessMatches(state.Element, witness) Then
            AddIssue(issues, issueKeys, annotationId, bindingId, ProjectionAnnotationIssueKind.Incompatible, "Плечо пересечения не соответствует текущей физической топологии источника.", Array.Empty(Of SourceElementReference)())

            Return False
        End If

        worldPoint = witness.WorldPoint
        Try
            Dim localFirst = fullCapture.Frame.ToLocal(witness.WorldA)
            Dim localSecond = fullCapture.Frame.ToLocal(witness.WorldB)
            ' Interpolates the edge endpoints in local coordinates by the witness parameter
            ' instead of converting WorldPoint. Example: local ends (0,0,0) and (2,4,0) with
            ' parameter 0.25 give (0.5, 1, 0).
            localPoint = New ModelPoint3(localFirst.X + (localSecond.X - localFirst.X) * witness.Parameter,
                                         localFirst.Y + (localSecond.Y - localFirst.Y) * witness.Parameter,
                                         localFirst.Z + (localSecond.Z - localFirst.Z) * witness.Parameter)
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is OverflowException
            AddIssue(issues, issueKeys, annotationId, bindingId, ProjectionAnnotationIssueKind.Error, "Не удалось получить локальные координаты плеча пересечения.", Array.Empty(Of SourceElementReference)())
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Resolves an anchor on a section view from a section-contour witness. The view must be
    ''' section-only, the source must not be excluded by a section override, and the emitted section
    ''' catalog must hold the referenced contour segment. The witness must then match that segment
    ''' in view, cut coordinate, revision, canonical endpoints and interpolated world point before
    ''' its 2D contour point is lifted back into local coordinates.
    ''' </summary>
    Private Shared Function TryResolveSectionAnchor(ByVal annotationId As String,
                                                    ByVal bindingId As String,
                                                    ByVal reference As SourceElementReference,
                                                    ByVal witness As ProjectionAnchorWitness,
                                                    ByVal currentView As ProjectionViewSettings,
                                                    ByVal emittedSectionFeatures As ProjectionEmittedSectionFeatureCatalog,
                                                    ByVal fullCapture As SourceCapture,
                                                    ByVal issues As IList(Of ProjectionAnnotationIssue),
                                                    ByVal issueKeys As ISet(Of String),
                                                    ByRef localPoint As ModelPoint3,
                                                    ByRef worldPoint As ModelPoint3) As Boolean
        ' Sectioned views other than section-only do not take manual section anchors.
        If currentView.SectionMode <> ProjectionSectionMode.SectionOnly Then
            AddIssue(issues, issueKeys, annotationId, bindingId,
                     ProjectionAnnotationIssueKind.NotInView,
                     "Выбранный режим вида не поддерживает ручные секционные привязки.", Array.Empty(Of SourceElementReference)())

            Return False
        End If

        ' Overrides are matched by full reference equality. With no override, the source is
        ' allowed by default.
        Dim sectionOverride = currentView.SectionElements.FirstOrDefault(Function(value) ProjectionSectionElementOverride.FullReferenceEquals(value.Reference, reference))
        ' Any one of hidden, not included or not allowed to be cut excludes the source.
        If sectionOverride IsNot Nothing AndAlso (Not sectionOverride.VisibleInView OrElse Not sectionOverride.IncludeInSection OrElse Not sectionOverride.AllowCut) Then
            AddIssue(issues, issueKeys, annotationId, bindingId, ProjectionAnnotationIssueKind.NotInView, "Источник исключён из текущего сечения.", Array.Empty(Of SourceElementReference)())

            Return False
        End If

        If emittedSectionFeatures Is Nothing Then
            AddIssue(issues, issueKeys, annotationId, bindingId, ProjectionAnnotationIssueKind.Error, "Для секционного якоря отсутствует каталог выведенной геометрии.", Array.Empty(Of SourceElementReference)())

            Return False
        End If

        If witness Is Nothing OrElse witness.Kind <> ProjectionAnchorKind.SectionContourPoint Then
            AddIssue(issues, issueKeys, annotationId, bindingId,
                     ProjectionAnnotationIssueKind.Incompatible,
                     "Секционный вид требует точный якорь контура сечения.", Array.Empty(Of SourceElementReference)())

            Return False
        End If

        Dim sectionWitness = witness.SectionContourPoint
        Dim segment As ProjectionEmittedSectionContourSegment = Nothing
        ' The segment is addressed by view id, view kind, reference, contour index and segment
        ' index.
        If Not emittedSectionFeatures.TryGet(currentView.ViewId, currentView.View, reference, sectionWitness.ContourIndex, sectionWitness.SegmentIndex, segment) Then
            AddIssue(issues, issueKeys, annotationId, bindingId,
                     ProjectionAnnotationIssueKind.Incompatible,
                     "Сегмент секционного якоря отсутствует в текущем контуре.", Array.Empty(Of SourceElementReference)())

            Return False
        End If

        ' World point on the emitted segment at the witness parameter; it must equal the stored
        ' world point exactly.
        Dim world = New ModelPoint3(segment.WorldA.X + (segment.WorldB.X - segment.WorldA.X) * sectionWitness.Parameter,
                                    segment.WorldA.Y + (segment.WorldB.Y - segment.WorldA.Y) * sectionWitness.Parameter,
                                    segment.WorldA.Z + (segment.WorldB.Z - segment.WorldA.Z) * sectionWitness.Parameter)
        ' All comparisons are exact. The cut coordinate must equal both the view's and the
        ' segment's, so any change to the section plane, the source revision or the segment
        ' geometry invalidates the anchor.
        If Not String.Equals(sectionWitness.ViewId, currentView.ViewId, StringComparison.Ordinal) OrElse sectionWitness.View <> currentView.View OrElse sectionWitness.SectionCoordinateMetres <> currentView.LocalCoordinateMetres OrElse sectionWitness.SectionCoordinateMetres <> segment.SectionCoordinateMetres OrElse Not String.Equals(sectionWitness.SourceRevision, segment.SourceRevision, StringComparison.Ordinal) OrElse Not ViewPointsEqual(sectionWitness.CanonicalA, segment.CanonicalA) OrElse Not ViewPointsEqual(sectionWitness.CanonicalB, segment.CanonicalB) OrElse Not PointsEqual(sectionWitness.WorldPoint, world) Then
            AddIssue(issues, issueKeys, annotationId, bindingId, ProjectionAnnotationIssueKind.Incompatible, "Секционный якорь не соответствует текущей геометрии сечения.", Array.Empty(Of SourceElementReference)())

            Return False
        End If


        ' Example: canonical A (0, 0), B (4, 2) and parameter 0.25 give section coordinates (1,
        ' 0.5).
        Dim sectionU = sectionWitness.CanonicalA.U + (sectionWitness.CanonicalB.U - sectionWitness.CanonicalA.U) * sectionWitness.Parameter
        Dim sectionV = sectionWitness.CanonicalA.V + (sectionWitness.CanonicalB.V - sectionWitness.CanonicalA.V) * sectionWitness.Parameter
        ' The cut coordinate becomes the depth axis. With LocalCoordinateMetres 3, Front gives (1,
        ' 3, 0.5) for the example above. Top puts the cut in Z, and Left puts it in X and negates
        ' U into Y, as Project does. Other kinds return False without an issue.
        Select Case currentView.View
            Case ProjectionKind.Front
                localPoint = New ModelPoint3(sectionU, currentView.LocalCoordinateMetres, sectionV)
            Case ProjectionKind.Top
                localPoint = New ModelPoint3(sectionU, sectionV, currentView.LocalCoordinateMetres)
            Case ProjectionKind.Left
                localPoint = New ModelPoint3(currentView.LocalCoordinateMetres, -sectionU, sectionV)
            Case Else
                Return False
        End Select

        worldPoint = world
        Return True
    End Function
    ''' <summary>
    ''' Exact, null-safe comparison; Nothing on either side counts as unequal.
    ''' </summary>
    Private Shared Function ViewPointsEqual(ByVal left As ViewPoint2, ByVal right As ViewPoint2) As Boolean
        Return left IsNot Nothing AndAlso right IsNot Nothing AndAlso left.U = right.U AndAlso left.V = right.V
    End Function

    ''' <summary>
    ''' Resolves a plan-geometry anchor to the centre of a single-circle feature. The feature is
    ''' found by stable key in the full capture and must match the reference identity. It must then
    ''' reappear with the same circle revision in the effective capture, be visible on the sheet and
    ''' have been emitted into this view. Finally the witness must record the same revision and
    ''' centre, and only then is the centre converted to local coordinates.
    ''' </summary>
    Private Shared Function TryResolvePlanCircle(ByVal annotationId As String,
                                                 ByVal bindingId As String,
                                                 ByVal reference As SourceElementReference,
                                                 ByVal witness As ProjectionAnchorWitness,
                                                 ByVal viewId As String,
                                                 ByVal view As ProjectionKind,
                                                 ByVal fullCapture As SourceCapture,
                                                 ByVal effectiveCapture As SourceCapture,
                                                 ByVal visiblePlanGeometry As ProjectionPlanGeometrySnapshot,
                                                 ByVal emittedPlanFeatures As ProjectionEmittedPlanFeatureCatalog,
                                                 ByVal issues As IList(Of ProjectionAnnotationIssue),
                                                 ByVal issueKeys As ISet(Of String),
                                                 ByRef point As ModelPoint3,
                                                 ByRef worldPoint As ModelPoint3) As Boolean
        ' Without the catalog there is no way to confirm the circle was drawn in this view.
        If emittedPlanFeatures Is Nothing Then
            AddIssue(issues, issueKeys, annotationId, bindingId, ProjectionAnnotationIssueKind.Error,
                     "Для планового якоря отсутствует каталог выведенной геометрии.", Array.Empty(Of SourceElementReference)())

            Return False
        End If

        ' The reference must belong to the same source scope as the full capture.
        If Not fullCapture.Scope.Matches(reference.Scope) Then
            AddIssue(issues, issueKeys, annotationId, bindingId, ProjectionAnnotationIssueKind.Incompatible,
                     "Плановая ссылка относится к другой области источника.", Array.Empty(Of SourceElementReference)())

            Return False
        End If

        ' Searching by stable key first, then checking identity, means a vanished key and a key
        ' reused by another element give different issue kinds.
        Dim feature = FindPlanFeatureByStableKey(fullCapture.PlanGeometry,
                                                 reference.SemanticKey)
        If feature Is Nothing Then
            AddIssue(issues, issueKeys, annotationId, bindingId, ProjectionAnnotationIssueKind.Missing,
                     "Плановая геометрия с сохранённым устойчивым ключом отсутствует.", Array.Empty(Of SourceElementReference)())

            Return False
        End If

        If Not PlanFeatureMatchesReference(feature, reference) Then
            AddIssue(issues, issueKeys, annotationId, bindingId, ProjectionAnnotationIssueKind.Incompatible,
                     "Идентичность плановой геометрии не соответствует сохранённой ссылке.", Array.Empty(Of SourceElementReference)())

            Return False
        End If

        ' Groups with several primitives, or whose one primitive is not a circle, are rejected.
        Dim circle = SingleCircle(feature)
        If circle Is Nothing Then
            AddIssue(issues, issueKeys, annotationId, bindingId, ProjectionAnnotationIssueKind.Incompatible,
                     "Плановый якорь поддерживает только группу с одной окружностью.", Array.Empty(Of SourceElementReference)())

            Return False
        End If

        ' The effective snapshot is searched by full reference; a feature absent from the
        ' effective composition is reported as not in view rather than missing.
        Dim projectedFeature = FindPlanFeatureByReference(effectiveCapture.PlanGeometry,
                                                          reference)
        If projectedFeature Is Nothing Then
            AddIssue(issues, issueKeys, annotationId, bindingId, ProjectionAnnotationIssueKind.NotInView,
                     "Плановая геометрия не входит в эффективный состав видов.", Array.Empty(Of SourceElementReference)())

            Return False
        End If

        Dim projectedCircle = SingleCircle(projectedFeature)
        If projectedCircle Is Nothing Then
            ' The full snapshot has a circle under this reference but the effective one does not,
            ' which counts as a snapshot inconsistency.
            AddIssue(issues, issueKeys, annotationId, bindingId, ProjectionAnnotationIssueKind.Error,
                     "Полный и эффективный снимки содержат несогласованную плановую геометрию.", Array.Empty(Of SourceElementReference)())

            Return False
        End If

        ' Both revision strings come from the same function, so any difference means the two
        ' snapshots disagree about the circle.
        Dim fullRevision = ProjectionPlanGeometryRevision.CircleGeometry(circle)
        Dim projectedRevision = ProjectionPlanGeometryRevision.CircleGeometry(projectedCircle)
        If Not String.Equals(fullRevision, projectedRevision, StringComparison.Ordinal) Then
            AddIssue(issues, issueKeys, annotationId, bindingId, ProjectionAnnotationIssueKind.Error,
                     "Полный и эффективный снимки содержат разные ревизии окружности.", Array.Empty(Of SourceElementReference)())

            Return False
        End If

        ' Present in the effective composition but hidden by sheet settings.
        If FindPlanFeatureByReference(visiblePlanGeometry, reference) Is Nothing Then
            AddIssue(issues, issueKeys, annotationId, bindingId, ProjectionAnnotationIssueKind.NotInView,
                     "Плановая геометрия скрыта настройками листа.", Array.Empty(Of SourceElementReference)())

            Return False
        End If

        ' Drawn-into-view check by view id, kind and reference.
        If Not emittedPlanFeatures.ContainsById(viewId, view, reference) Then
            AddIssue(issues, issueKeys, annotationId, bindingId, ProjectionAnnotationIssueKind.NotInView,
                     "Плановая геометрия не была выведена в выбранный вид.", Array.Empty(Of SourceElementReference)())

            Return False
        End If

        Dim circleWitness = If(witness Is Nothing, Nothing, witness.PlanCircle)
        ' A missing witness or missing PlanCircle payload fails here as incompatible, as does a
        ' changed revision or a moved centre.
        If circleWitness Is Nothing OrElse Not String.Equals(circleWitness.GeometryRevision, fullRevision, StringComparison.Ordinal) OrElse Not PointsEqual(circleWitness.WorldCenter, circle.Center) Then
            AddIssue(issues, issueKeys, annotationId, bindingId, ProjectionAnnotationIssueKind.Incompatible,
                     "Точный якорь не соответствует текущей геометрии окружности.", Array.Empty(Of SourceElementReference)())

            Return False
        End If

        Try
            point = fullCapture.Frame.ToLocal(circle.Center)
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is OverflowException
            AddIssue(issues, issueKeys, annotationId, bindingId, ProjectionAnnotationIssueKind.Error,
                     "Не удалось получить конечные локальные координаты центра окружности: " & ex.Message,
                     Array.Empty(Of SourceElementReference)())

            Return False
        End Try

        ' The world point comes from the full snapshot's circle.
        worldPoint = circle.Center
        Return True

    End Function

    ''' <summary>
    ''' Resolves a plan-geometry anchor to a point on one curve primitive. The witness names the
    ''' primitive key, feature revision, parameter, point role and stored world point. The curve is
    ''' re-evaluated from the full snapshot and must reproduce that world point exactly. The same
    ''' curve must also exist in the effective snapshot, be visible, and have been emitted into this
    ''' view with the requested point role. preferStraightLocalInterpolation is set only for
    ''' intersection arms.
    ''' </summary>
    Private Shared Function TryResolvePlanCurve(ByVal annotationId As String,
                                                ByVal bindingId As String,
                                                ByVal reference As SourceElementReference,
                                                ByVal witness As ProjectionAnchorWitness,
                                                ByVal viewId As String,
                                                ByVal view As ProjectionKind,
                                                ByVal fullCapture As SourceCapture,
                                                ByVal effectiveCapture As SourceCapture,
                                                ByVal visiblePlanGeometry As ProjectionPlanGeometrySnapshot,
                                                ByVal emittedPlanFeatures As ProjectionEmittedPlanFeatureCatalog,
                                                ByVal issues As IList(Of ProjectionAnnotationIssue),
                                                ByVal issueKeys As ISet(Of String),
                                                ByVal requiresPhysicalElevation As Boolean,
                                                ByVal preferStraightLocalInterpolation As Boolean,
                                                ByRef point As ModelPoint3,
                                                ByRef worldPoint As ModelPoint3) As Boolean
        If emittedPlanFeatures Is Nothing Then
            AddIssue(issues, issueKeys, annotationId, bindingId, ProjectionAnnotationIssueKind.Error, "Для планового якоря отсутствует каталог выведенной геометрии.", Array.Empty(Of SourceElementReference)())
            Return False
        End If

        If Not fullCapture.Scope.Matches(reference.Scope) Then
            AddIssue(issues, issueKeys, annotationId, bindingId, ProjectionAnnotationIssueKind.Incompatible, "Плановая ссылка относится к другой области источника.", Array.Empty(Of SourceElementReference)())

            Return False
        End If

        Dim feature = FindPlanFeatureByStableKey(fullCapture.PlanGeometry, reference.SemanticKey)
        If feature Is Nothing Then
            AddIssue(issues, issueKeys, annotationId, bindingId, ProjectionAnnotationIssueKind.Missing, "Плановая геометрия с сохранённым устойчивым ключом отсутствует.", Array.Empty(Of SourceElementReference)())

            Return False
        End If

        If Not PlanFeatureMatchesReference(feature, reference) Then
            AddIssue(issues, issueKeys, annotationId, bindingId, ProjectionAnnotationIssueKind.Incompatible, "Идентичность плановой геометрии не соответствует сохранённой ссылке.", Array.Empty(Of SourceElementReference)())

            Return False
        End If

        ' Callers take this path only with a PlanCurvePoint witness, so the witness itself is set;
        ' its curve payload may still be missing.
        Dim curve = witness.PlanCurve
        If curve Is Nothing Then
            AddIssue(issues, issueKeys, annotationId, bindingId, ProjectionAnnotationIssueKind.Incompatible, "Точный якорь не содержит описания точки плановой кривой.", Array.Empty(Of SourceElementReference)())

            Return False
        End If

        Dim fullCurve = FindAnchorCurve(feature, curve.PrimitiveKey)
        ' Both the primitive key and the feature revision must match; a changed revision rejects
        ' the anchor even if this primitive is unchanged.
        If fullCurve Is Nothing OrElse Not String.Equals(curve.FeatureGeometryRevision, feature.FeatureGeometryRevision, StringComparison.Ordinal) Then
            AddIssue(issues, issueKeys, annotationId, bindingId, ProjectionAnnotationIssueKind.Incompatible, "Точный якорь не соответствует текущей плановой кривой.", Array.Empty(Of SourceElementReference)())

            Return False
        End If

        Dim expectedWorld As ModelPoint3

        Try
            ' Evaluation errors from the curve geometry become an error issue rather than
            ' propagating.
            expectedWorld = ProjectionPlanCurveGeometry.Evaluate(fullCurve.Primitive, curve.Parameter)
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is OverflowException
            AddIssue(issues, issueKeys, annotationId, bindingId, ProjectionAnnotationIssueKind.Error, "Не удалось вычислить точку плановой кривой: " & ex.Message, Array.Empty(Of SourceElementReference)())

            Return False

        End Try

        ' Exact comparison; any movement of the curve since the anchor was stored rejects it.
        If Not PointsEqual(curve.WorldPoint, expectedWorld) Then
            AddIssue(issues, issueKeys, annotationId, bindingId, ProjectionAnnotationIssueKind.Incompatible, "Сохранённая мировая точка не соответствует плановой кривой.", Array.Empty(Of SourceElementReference)())

            Return False
        End If

        ' Unlike the circle path, the effective feature is found by stable key and its identity
        ' checked afterwards, so an identity mismatch there counts as an inconsistency error
        ' rather than as not in view.
        Dim projectedFeature = FindPlanFeatureByStableKey(effectiveCapture.PlanGeometry, reference.SemanticKey)
        If projectedFeature Is Nothing Then
            AddIssue(issues, issueKeys, annotationId, bindingId, ProjectionAnnotationIssueKind.NotInView, "Плановая геометрия не входит в эффективный состав видов.", Array.Empty(Of SourceElementReference)())

            Return False
        End If

        Dim projectedCurve = FindAnchorCurve(projectedFeature, curve.PrimitiveKey)
        If Not PlanFeatureMatchesReference(projectedFeature, reference) OrElse projectedCurve Is Nothing OrElse Not String.Equals(projectedFeature.FeatureGeometryRevision, curve.FeatureGeometryRevision, StringComparison.Ordinal) Then
            AddIssue(issues, issueKeys, annotationId, bindingId, ProjectionAnnotationIssueKind.Error, "Полный и эффективный снимки содержат несогласованную плановую кривую.", Array.Empty(Of SourceElementReference)())

            Return False
        End If

        If FindPlanFeatureByReference(visiblePlanGeometry, reference) Is Nothing Then
            AddIssue(issues, issueKeys, annotationId, bindingId, ProjectionAnnotationIssueKind.NotInView, "Плановая геометрия скрыта настройками листа.", Array.Empty(Of SourceElementReference)())

            Return False
        End If

        Dim emittedCurve As ProjectionEmittedPlanCurve = Nothing
        ' The emitted record is matched by view id, kind, reference, primitive key and feature
        ' revision.
        If Not emittedPlanFeatures.TryGetCurveById(viewId, view, reference, curve.PrimitiveKey, curve.FeatureGeometryRevision, emittedCurve) Then
            AddIssue(issues, issueKeys, annotationId, bindingId, ProjectionAnnotationIssueKind.NotInView, "Плановая кривая не была выведена в выбранный вид.", Array.Empty(Of SourceElementReference)())

            Return False
        End If

        Dim pointRoleEmitted As Boolean

        ' Endpoint roles need emitted endpoints, and midpoint or free-parameter roles need an
        ' emitted interior. Any other role is never accepted.
        Select Case curve.PointRole
            Case ProjectionPlanCurvePointRole.Start,
                 ProjectionPlanCurvePointRole.End
                pointRoleEmitted = emittedCurve.EndpointsEmitted

            Case ProjectionPlanCurvePointRole.Midpoint,
                 ProjectionPlanCurvePointRole.Parameter
                pointRoleEmitted = emittedCurve.InteriorEmitted

            Case Else
                pointRoleEmitted = False
        End Select

        If Not pointRoleEmitted Then
            AddIssue(issues, issueKeys, annotationId, bindingId,
                     ProjectionAnnotationIssueKind.NotInView,
                     "Запрошенная точка плановой кривой не была достоверно выведена в выбранный вид.",
                     Array.Empty(Of SourceElementReference)())
            Return False
        End If

        ' For level marks the full, effective and emitted curves must all report physical
        ' elevation.
        If requiresPhysicalElevation Then
            If Not fullCurve.HasPhysicalElevation OrElse Not projectedCurve.HasPhysicalElevation OrElse Not emittedCurve.HasPhysicalElevation Then
                AddIssue(issues, issueKeys, annotationId, bindingId,
                         ProjectionAnnotationIssueKind.Incompatible,
                         "Плановая кривая не содержит достоверной физической высоты.",
                         Array.Empty(Of SourceElementReference)())
                Return False
            End If
        End If

        Try
            ' Straight segments are interpolated between their local endpoints. Arcs, bulged
            ' polyline segments, other primitives, or a parameter outside every span fall back to
            ' converting the evaluated world point.
            If Not preferStraightLocalInterpolation OrElse
               Not TryInterpolateStraightPlanLocalPoint(fullCapture.Frame, fullCurve.Primitive, curve.Parameter, point) Then
                point = fullCapture.Frame.ToLocal(expectedWorld)
            End If
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is OverflowException
            AddIssue(issues, issueKeys, annotationId, bindingId, ProjectionAnnotationIssueKind.Error, "Не удалось получить конечные локальные координаты точки кривой: " & ex.Message, Array.Empty(Of SourceElementReference)())

            Return False

        End Try

        ' The world point is the evaluated one, which equals the stored point exactly after the
        ' check above.
        worldPoint = expectedWorld
        Return True
    End Function

    ''' <summary>
    ''' Returns True and a local point only for straight geometry: a line primitive, or a polyline
    ''' span whose starting vertex has zero bulge. The span search is inclusive at both ends, so a
    ''' parameter on a shared boundary takes the earlier span.
    ''' </summary>
    Private Shared Function TryInterpolateStraightPlanLocalPoint(ByVal frame As SourceFrame,
                                                                 ByVal primitive As ProjectionPlanPrimitive,
                                                                 ByVal parameter As Double,
                                                                 ByRef point As ModelPoint3) As Boolean
        Dim line = TryCast(primitive, ProjectionPlanLinePrimitive)
        If line IsNot Nothing Then
            point = InterpolatePlanLocalLine(frame, line.A, line.B, parameter)
            Return True
        End If

        Dim polyline = TryCast(primitive, ProjectionPlanPolylinePrimitive)
        If polyline Is Nothing Then Return False
        For Each span In ProjectionPlanCurveGeometry.ParameterSegments(polyline)
            ' Example: a span from 0.5 to 1.0 with parameter 0.75 gives a local parameter of 0.5,
            ' the midpoint of that segment.
            If Not (parameter < span.StartParameter) AndAlso Not (parameter > span.EndParameter) Then
                Dim first = polyline.Vertices(span.SourceSegmentIndex)
                ' A bulged vertex starts an arc segment; returning False makes the caller use the
                ' evaluated world point instead.
                If first.Bulge <> 0.0R Then Return False

                ' Mod wraps the last segment of a closed polyline back to vertex 0.
                Dim second = polyline.Vertices((span.SourceSegmentIndex + 1) Mod polyline.Vertices.Count)
                Dim localParameter = (parameter - span.StartParameter) / (span.EndParameter - span.StartParameter)
                ' Clamping keeps rounding from pushing the point past either vertex of the
                ' segment.
                localParameter = Math.Max(0.0R, Math.Min(1.0R, localParameter))
                point = InterpolatePlanLocalLine(frame, first.Position, second.Position, localParameter)
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Converts both ends to local coordinates and interpolates linearly. ToLocal exceptions
    ''' propagate to TryResolvePlanCurve's handler.
    ''' </summary>
    Private Shared Function InterpolatePlanLocalLine(ByVal frame As SourceFrame,
                                                     ByVal firstWorld As ModelPoint3,
                                                     ByVal lastWorld As ModelPoint3,
                                                     ByVal parameter As Double) As ModelPoint3
        Dim firstLocal = frame.ToLocal(firstWorld)
        Dim lastLocal = frame.ToLocal(lastWorld)
        Return New ModelPoint3(firstLocal.X + (lastLocal.X - firstLocal.X) * parameter,
                               firstLocal.Y + (lastLocal.Y - firstLocal.Y) * parameter,
                               firstLocal.Z + (lastLocal.Z - firstLocal.Z) * parameter)
    End Function

    ''' <summary>
    ''' First feature whose stable key matches ordinally; Nothing when absent.
    ''' </summary>
    Private Shared Function FindPlanFeatureByStableKey(ByVal geometry As ProjectionPlanGeometrySnapshot,
                                                       ByVal stableKey As String) As ProjectionPlanGeometryFeature
        Return geometry.Features.FirstOrDefault(Function(candidate) String.Equals(candidate.StableKey, stableKey, StringComparison.Ordinal))
    End Function

    ''' <summary>
    ''' First feature matching stable key, raw native id and source role together.
    ''' </summary>
    Private Shared Function FindPlanFeatureByReference(ByVal geometry As ProjectionPlanGeometrySnapshot,
                                                       ByVal reference As SourceElementReference) As ProjectionPlanGeometryFeature
        Return geometry.Features.FirstOrDefault(Function(candidate) PlanFeatureMatchesReference(candidate, reference))
    End Function

    ''' <summary>
    ''' A plan feature matches a reference when stable key equals semantic key, raw native id equals
    ''' raw element id, and source role equals logical kind.
    ''' </summary>
    Private Shared Function PlanFeatureMatchesReference(ByVal feature As ProjectionPlanGeometryFeature,
                                                        ByVal reference As SourceElementReference) As Boolean
        Return String.Equals(feature.StableKey, reference.SemanticKey, StringComparison.Ordinal) AndAlso
               String.Equals(feature.RawNativeId, reference.RawElementId, StringComparison.Ordinal) AndAlso
               String.Equals(feature.SourceRole, reference.LogicalKind, StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Nothing when no anchor curve carries that key.
    ''' </summary>
    Private Shared Function FindAnchorCurve(ByVal feature As ProjectionPlanGeometryFeature,
                                            ByVal primitiveKey As String) As ProjectionPlanAnchorCurve
        Return feature.AnchorCurves.FirstOrDefault(Function(candidate) String.Equals(candidate.PrimitiveKey, primitiveKey, StringComparison.Ordinal))
    End Function

    ''' <summary>
    ''' Nothing unless the feature consists of exactly one circle primitive.
    ''' </summary>
    Private Shared Function SingleCircle(ByVal feature As ProjectionPlanGeometryFeature) As ProjectionPlanCirclePrimitive
        If feature.Primitives.Count <> 1 Then Return Nothing
        Return TryCast(feature.Primitives(0), ProjectionPlanCirclePrimitive)
    End Function

    ''' <summary>
    ''' Checks that a model witness still refers to an edge of the element. The element must be a
    ''' model element, the witness one of the three model kinds, and the owner revision equal. For
    ''' complete B-rep topology the witness edge must be one of the listed edges; for unknown
    ''' topology any triangle edge counts; every other topology kind is rejected. Edge ends are
    ''' compared exactly, in either direction.
    ''' </summary>
    Private Shared Function WitnessMatches(ByVal elementValue As SourceElementSnapshot,
                                           ByVal witness As ProjectionAnchorWitness) As Boolean
        If elementValue.Reference.Representation <> SourceRepresentation.Model OrElse
           witness Is Nothing OrElse
           (witness.Kind <> ProjectionAnchorKind.ModelVertex AndAlso
            witness.Kind <> ProjectionAnchorKind.ModelEdgeMidpoint AndAlso
            witness.Kind <> ProjectionAnchorKind.ModelEdgePoint) OrElse
           Not String.Equals(elementValue.SourceRevision,
                             witness.OwnerSourceRevision,
                             StringComparison.Ordinal) Then

            Return False
        End If

        If elementValue.Topology.Kind = ModelTopologyKind.CompleteBrep Then
            For Each edge In elementValue.Topology.Edges
                If SameUndirectedEdge(edge.A, edge.B, witness.WorldA, witness.WorldB) Then Return True
            Next

            Return False
        End If

        ' Any topology kind other than CompleteBrep and Unknown ends here.
        If elementValue.Topology.Kind <> ModelTopologyKind.Unknown Then Return False
        ' Each triangle contributes its three edges AB, BC and CA.
        For Each triangle In elementValue.Triangles
            If SameUndirectedEdge(triangle.A, triangle.B, witness.WorldA, witness.WorldB) OrElse
               SameUndirectedEdge(triangle.B, triangle.C, witness.WorldA, witness.WorldB) OrElse
               SameUndirectedEdge(triangle.C, triangle.A, witness.WorldA, witness.WorldB) Then
                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Example: edge (A, B) matches both (A, B) and (B, A). AndAlso binds tighter than OrElse, so
    ''' the expression reads as two alternatives.
    ''' </summary>
    Private Shared Function SameUndirectedEdge(ByVal firstA As ModelPoint3,
                                               ByVal firstB As ModelPoint3,
                                               ByVal secondA As ModelPoint3,
                                               ByVal secondB As ModelPoint3) As Boolean
        Return PointsEqual(firstA, secondA) AndAlso PointsEqual(firstB, secondB) OrElse
               PointsEqual(firstA, secondB) AndAlso PointsEqual(firstB, secondA)

    End Function

    ''' <summary>
    ''' Resolves a model binding against the snapshots in order: the full capture through
    ''' SourceReferenceResolver, then the effective (selected) composition, then the visible set,
    ''' each by SourceIdentity. A lookup hit that is Nothing (a duplicate identity), or a different
    ''' instance with a different revision, is reported as inconsistent. On success the
    ''' effective-composition snapshot is returned, so extrema are computed from it.
    ''' </summary>
    Private Shared Function ResolveBinding(ByVal binding As SourceElementBinding,
                                           ByVal fullCapture As SourceCapture,
                                           ByVal selectedCapture As SourceCapture,
                                           ByVal selectedElements As IDictionary(Of SourceIdentity, SourceElementSnapshot),
                                           ByVal visibleElements As IDictionary(Of SourceIdentity, SourceElementSnapshot)) As BindingState
        Dim resolution = SourceReferenceResolver.Resolve(binding.Reference, fullCapture)
        If resolution.Kind <> ReferenceResolutionKind.Exact Then
            ' Non-exact resolutions keep the resolver's message when it has one and attach
            ' replacement or ambiguity candidates.
            Return BindingState.Failed(MapIssueKind(resolution.Kind),
                                       If(String.IsNullOrWhiteSpace(resolution.Message),
                                          "Источник аннотации не разрешён.", resolution.Message),
                                       FindCandidates(binding.Reference, fullCapture, resolution))

        End If

        ' The identity comes from the element the resolver found, not from the stored reference,
        ' so later lookups follow the resolved element.
        Dim identity As New SourceIdentity(resolution.Element.Reference)
        Dim selectedElement As SourceElementSnapshot = Nothing
        If Not selectedElements.TryGetValue(identity, selectedElement) Then
            Return BindingState.Failed(ProjectionAnnotationIssueKind.NotInView,
                                       "Источник не входит в выбранный состав видов.", Array.Empty(Of SourceElementReference)())
        End If

        ' The same instance is accepted without a revision check; different instances must share
        ' the revision.
        If selectedElement Is Nothing OrElse
           (Not ReferenceEquals(selectedElement, resolution.Element) AndAlso
            Not String.Equals(selectedElement.SourceRevision, resolution.Element.SourceRevision, StringComparison.Ordinal)) Then
            Return BindingState.Failed(ProjectionAnnotationIssueKind.Error,
                                       "Полный и выбранный снимки содержат несогласованную геометрию источника.", Array.Empty(Of SourceElementReference)())
        End If

        Dim visibleElement As SourceElementSnapshot = Nothing
        If Not visibleElements.TryGetValue(identity, visibleElement) Then
            Return BindingState.Failed(ProjectionAnnotationIssueKind.NotInView, "Источник скрыт настройками листа.", Array.Empty(Of SourceElementReference)())
        End If

        ' The same rule applies between the effective and visible snapshots.
        If visibleElement Is Nothing OrElse (Not ReferenceEquals(visibleElement, selectedElement) AndAlso Not String.Equals(visibleElement.SourceRevision, selectedElement.SourceRevision, StringComparison.Ordinal)) Then
            Return BindingState.Failed(ProjectionAnnotationIssueKind.Error,
                                       "Выбранный и видимый составы содержат несогласованную геометрию источника.", Array.Empty(Of SourceElementReference)())
        End If

        ' Checked last, on the effective snapshot, after all membership checks have passed.
        If selectedElement.Triangles.Count = 0 Then
            Return BindingState.Failed(ProjectionAnnotationIssueKind.EmptyGeometry,
                                       "Источник не содержит геометрии.", Array.Empty(Of SourceElementReference)())

        End If

        Return BindingState.Resolved(selectedElement)

    End Function

    ''' <summary>
    ''' Builds an identity map in which an identity occurring more than once is marked with Nothing,
    ''' so later lookups can see the clash instead of picking one element. Example: two snapshots
    ''' with identical identity fields leave one key mapped to Nothing, and a third occurrence keeps
    ''' it that way.
    ''' </summary>
    Private Shared Function CreateElementMap(ByVal elements As IEnumerable(Of SourceElementSnapshot)) As Dictionary(Of SourceIdentity, SourceElementSnapshot)
        Dim result As New Dictionary(Of SourceIdentity, SourceElementSnapshot)()
        For Each element In elements
            Dim identity As New SourceIdentity(element.Reference)
            If result.ContainsKey(identity) Then
                result(identity) = Nothing
            Else
                result.Add(identity, element)
            End If

        Next

        Return result

    End Function

    ''' <summary>
    ''' Candidate references attached to a failed binding. ReplacementCandidate yields the
    ''' resolver's element, Ambiguous searches the capture, and every other kind yields none.
    ''' </summary>
    Private Shared Function FindCandidates(ByVal reference As SourceElementReference,
                                           ByVal capture As SourceCapture,
                                           ByVal resolution As ReferenceResolution) As IEnumerable(Of SourceElementReference)
        If resolution.Kind = ReferenceResolutionKind.ReplacementCandidate Then Return New SourceElementReference() {resolution.Element.Reference}
        If resolution.Kind <> ReferenceResolutionKind.Ambiguous Then Return Array.Empty(Of SourceElementReference)()
        ' Same representation and raw element id as the stored reference.
        Dim exact = capture.Elements.Where(Function(item) item.Reference.Representation = reference.Representation AndAlso String.Equals(item.Reference.RawElementId, reference.RawElementId, StringComparison.Ordinal)).ToList()
        ' Several raw-id matches are returned directly. The queries here are deferred;
        ' BindingState.ToArray evaluates them.
        If exact.Count > 1 Then Return exact.Select(Function(item) item.Reference)
        ' Exactly one raw-id match widens the search to compatible elements sharing that match's
        ' semantic key.
        If exact.Count = 1 Then Return capture.Elements.Where(Function(item) Compatible(reference, item.Reference) AndAlso String.Equals(item.Reference.SemanticKey, exact(0).Reference.SemanticKey, StringComparison.Ordinal)).Select(Function(item) item.Reference)
        ' With no raw-id match, compatible elements sharing the reference's own semantic key are
        ' returned.
        Return capture.Elements.Where(Function(item) Compatible(reference, item.Reference) AndAlso String.Equals(item.Reference.SemanticKey, reference.SemanticKey, StringComparison.Ordinal)).Select(Function(item) item.Reference)
    End Function


    ''' <summary>
    ''' Compatible means same scope, representation and logical kind; element ids are not compared.
    ''' </summary>
    Private Shared Function Compatible(ByVal expected As SourceElementReference,
                                       ByVal actual As SourceElementReference) As Boolean
        Return expected.Scope.Matches(actual.Scope) AndAlso expected.Representation = actual.Representation AndAlso
               String.Equals(expected.LogicalKind, actual.LogicalKind, StringComparison.Ordinal)

    End Function

    ''' <summary>
    ''' Called only for non-exact resolutions; anything not listed, including Exact, maps to Error.
    ''' </summary>
    Private Shared Function MapIssueKind(ByVal kind As ReferenceResolutionKind) As ProjectionAnnotationIssueKind
        Select Case kind
            Case ReferenceResolutionKind.Missing : Return ProjectionAnnotationIssueKind.Missing
            Case ReferenceResolutionKind.ReplacementCandidate : Return ProjectionAnnotationIssueKind.ReplacementCandidate
            Case ReferenceResolutionKind.Ambiguous : Return ProjectionAnnotationIssueKind.Ambiguous
            Case ReferenceResolutionKind.Incompatible : Return ProjectionAnnotationIssueKind.Incompatible
            Case Else : Return ProjectionAnnotationIssueKind.Error
        End Select

    End Function

    ''' <summary>
    ''' Appends an issue unless one with the same annotation id, binding id and kind already exists;
    ''' a later message or candidate list for that key is dropped. Different kinds for one binding
    ''' are all kept.
    ''' </summary>
    Private Shared Sub AddIssue(ByVal issues As IList(Of ProjectionAnnotationIssue),
                                ByVal issueKeys As ISet(Of String),
                                ByVal annotationId As String,
                                ByVal bindingId As String,
                                ByVal kind As ProjectionAnnotationIssueKind,
                                ByVal message As String,
                                ByVal candidates As IEnumerable(Of SourceElementReference))
        ' NUL separators keep the parts apart: ids "a" with "bc" and "ab" with "c" give different
        ' keys.
        Dim key = annotationId & ControlChars.NullChar & bindingId & ControlChars.NullChar & CInt(kind).ToString()
        If issueKeys.Add(key) Then issues.Add(New ProjectionAnnotationIssue(annotationId, bindingId, kind, message, candidates))

    End Sub

    ''' <summary>
    ''' Local-to-view mapping: Front takes (X, Z), Top takes (X, Y) and Left takes (−Y, Z). Example:
    ''' (1, 2, 3) gives (1, 3), (1, 2) and (−2, 3). Any other kind, isometric included, throws.
    ''' </summary>
    Private Shared Function Project(ByVal point As ModelPoint3,
                                    ByVal view As ProjectionKind) As ViewPoint2
        Select Case view
            Case ProjectionKind.Front : Return New ViewPoint2(point.X, point.Z)
            Case ProjectionKind.Top : Return New ViewPoint2(point.X, point.Y)
            Case ProjectionKind.Left : Return New ViewPoint2(-point.Y, point.Z)
            Case Else : Throw New ArgumentOutOfRangeException(NameOf(view))
        End Select

    End Function

    ''' <summary>
    ''' Reads one axis value; values outside X, Y and Z throw.
    ''' </summary>
    Private Shared Function Coordinate(ByVal point As ModelPoint3,
                                       ByVal axis As SemanticAxis) As Double
        Select Case axis
            Case SemanticAxis.X : Return point.X
            Case SemanticAxis.Y : Return point.Y
            Case SemanticAxis.Z : Return point.Z
            Case Else : Throw New ArgumentOutOfRangeException(NameOf(axis))
        End Select

    End Function

    ''' <summary>
    ''' The full and effective captures must share scope and have exactly equal frames, because
    ''' extrema are computed from effective-capture elements using the full capture's frame.
    ''' </summary>
    Private Shared Sub ValidateCapturePair(ByVal fullCapture As SourceCapture,
                                           ByVal effectiveCapture As SourceCapture)
        If Not fullCapture.Scope.Matches(effectiveCapture.Scope) OrElse Not FramesEqual(fullCapture.Frame, effectiveCapture.Frame) Then
            Throw New ArgumentException("Полный и эффективный снимки должны использовать одну область и локальную систему.")
        End If

    End Sub

    ''' <summary>
    ''' Exact comparison of the origin and the three axis vectors, all stored as ModelPoint3.
    ''' </summary>
    Private Shared Function FramesEqual(ByVal left As SourceFrame,
                                        ByVal right As SourceFrame) As Boolean
        Return PointsEqual(left.Origin, right.Origin) AndAlso PointsEqual(left.XAxis, right.XAxis) AndAlso
               PointsEqual(left.YAxis, right.YAxis) AndAlso PointsEqual(left.ZAxis, right.ZAxis)

    End Function

    ''' <summary>
    ''' Exact double equality with no tolerance; a NaN coordinate never equals anything, itself
    ''' included.
    ''' </summary>
    Private Shared Function PointsEqual(ByVal left As ModelPoint3,
                                        ByVal right As ModelPoint3) As Boolean
        Return left.X = right.X AndAlso left.Y = right.Y AndAlso left.Z = right.Z

    End Function
End Class
End Namespace
