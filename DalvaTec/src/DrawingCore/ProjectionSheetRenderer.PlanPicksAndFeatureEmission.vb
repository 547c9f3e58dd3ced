' Decides which 2D plan features are drawn over the model projection, and builds paper-space pick
' data for a projection sheet. ResolvePlanFeatureEmission runs first. It maps semantic keys to
' unique model elements, withholds replacing plan features whose owners are ambiguous or failed,
' and returns the kept features with the raw ids of the model elements they hide.
' ComposePlanGeometry then drops projected segments owned by those ids and accumulates the view
' and snap bounds. The pick helpers turn rendered curves, single-circle features and hidden-line
' traces into pick curves and points through ToPaper, using the shared origin and scale
' denominator.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Linq
Imports Topomatic.Dwg.UI.ViewModels

Namespace DrawingCore
Partial Public NotInheritable Class ProjectionSheetRenderer
    Implements IDisposable

    ''' <summary>
    ''' Adds a stroke join only at vertices where exactly two incidents meet. They must come from
    ''' different source edges, have thicknesses within 1e-9 and have common points within 1e-6 on
    ''' paper. A vertex touched by three edges, or by edges of different thickness, gets no join.
    ''' </summary>
    Private Shared Sub AddHlrSolidStrokeJoins(
        document As SheetDocument,
        incidents As IEnumerable(Of HlrSolidJoinIncident))

        For Each group In incidents.GroupBy(Function(item) item.VertexKey, StringComparer.Ordinal)
            ' Sorting by source edge key makes the choice of matches(0) deterministic, so the
            ' negated direction below is the same on every run.
            Dim matches = group.OrderBy(Function(item) item.SourceEdgeKey, StringComparer.Ordinal).ToArray()
            If matches.Length <> 2 OrElse matches(0).Trace.HasSameSourceEdge(matches(1).Trace) _
                OrElse Math.Abs(matches(0).Thickness - matches(1).Thickness) > 0.000000001R _
                OrElse PaperDistance(matches(0).CommonPoint, matches(1).CommonPoint) > 0.000001R Then
                Continue For
            End If

            Dim first = UnitPaperDirection(matches(0).CommonPoint, matches(0).OtherPoint)
            Dim second = UnitPaperDirection(matches(1).CommonPoint, matches(1).OtherPoint)
            ' If either direction cannot be formed from its point pair, no join is added at this
            ' vertex.
            If first Is Nothing OrElse second Is Nothing Then
                Continue For
            End If

            ' The first direction is negated so the join runs into the vertex along the first edge
            ' and out along the second. For example, if the first edge leaves the vertex toward
            ' (1,0), the incoming vector is (-1,0).
            AddSolidStrokeJoin(
                document,
                matches(0).CommonPoint,
                New PaperPoint2(-first.X, -first.Y),
                second,
                matches(0).Thickness,
                4.0R)
        Next
    End Sub

    ''' <summary>
    ''' Emits one pick curve per rendered anchor curve. All curves of a feature share a single
    ''' reference tagged as plan geometry, and features with no rendered curves add nothing.
    ''' </summary>
    Private Sub AddPlanCurvePicks(
        viewId As String,
        view As ProjectionKind,
        features As IEnumerable(Of ProjectionPlanRenderFeature),
        frame As SourceFrame,
        scope As SupportScope,
        origin As PaperPoint2,
        scaleDenominator As Double,
        curves As IList(Of ProjectionPickCurve))

        ' The paper position of local (0,0) is computed once and handed to every pick curve
        ' together with the scale denominator, instead of pre-projected coordinates.
        Dim localOrigin = ToPaper(0.0R, 0.0R, origin, scaleDenominator)
        For Each feature In features
            If feature.RenderedAnchorCurves.Count = 0 Then
                Continue For
            End If

            Dim reference = New SourceElementReference(
                scope,
                feature.RawNativeId,
                feature.StableKey,
                feature.SourceRole,
                SourceRepresentation.PlanGeometry)

            For Each renderedCurve In feature.RenderedAnchorCurves
                curves.Add(New ProjectionPickCurve(
                    reference,
                    viewId,
                    view,
                    frame,
                    localOrigin,
                    scaleDenominator,
                    renderedCurve))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Works in two passes. The first records pile-axis head points per owner key. The second emits
    ''' one pick point per single-circle feature, except a counterPileTop circle whose centre
    ''' coincides with a recorded head of one of its owners.
    ''' </summary>
    Private Sub AddPlanCirclePickPoints(
        viewId As String,
        view As ProjectionKind,
        features As IEnumerable(Of ProjectionPlanRenderFeature),
        frame As SourceFrame,
        scope As SupportScope,
        origin As PaperPoint2,
        scaleDenominator As Double,
        points As IList(Of ProjectionPickPoint))

        Dim pileAxisHeadsByOwner As New Dictionary(Of String, List(Of ModelPoint3))(StringComparer.Ordinal)
        For Each feature In features.Where(
            Function(candidate) IsPileAxis(candidate) AndAlso
                candidate.RenderedAnchorCurves.Any(Function(curve) curve.EndpointsEmitted))

            For Each curve In feature.RenderedAnchorCurves.Where(
                Function(candidate) candidate.EndpointsEmitted)

                ' The head is the source primitive evaluated at parameter 0. A feature with
                ' several owner keys registers the same head under each key.
                Dim head = ProjectionPlanCurveGeometry.Evaluate(curve.SourcePrimitive, 0.0R)
                For Each owner In feature.OwnerSemanticKeys
                    Dim heads As List(Of ModelPoint3) = Nothing
                    If Not pileAxisHeadsByOwner.TryGetValue(owner, heads) Then
                        heads = New List(Of ModelPoint3)()
                        pileAxisHeadsByOwner.Add(owner, heads)
                    End If
                    heads.Add(head)
                Next
            Next
        Next

        For Each feature In features
            ' Only features whose source has exactly one primitive, and that primitive a circle,
            ' qualify. A feature made of a circle plus other primitives is skipped.
            If feature.SourceFeature.Primitives.Count <> 1 OrElse
                Not TypeOf feature.SourceFeature.Primitives(0) Is ProjectionPlanCirclePrimitive Then

                Continue For
            End If

            Dim circle = DirectCast(feature.SourceFeature.Primitives(0), ProjectionPlanCirclePrimitive)
            If String.Equals(feature.SourceRole, "counterPileTop", StringComparison.Ordinal) AndAlso
                HasCoincidentPileAxisHead(feature.OwnerSemanticKeys, pileAxisHeadsByOwner, circle.Center) Then

                Continue For
            End If

            ' The model centre goes to frame-local coordinates, then through the view transform.
            ' The paper point uses the result's X and Z.
            Dim world = TransformSectionPoint(frame.ToLocal(circle.Center), view)
            Dim reference = New SourceElementReference(
                scope,
                feature.RawNativeId,
                feature.StableKey,
                feature.SourceRole,
                SourceRepresentation.PlanGeometry)
            Dim anchor = New ProjectionAnchorWitness(
                New ProjectionPlanCircleAnchorPayload(
                    "single-circle",
                    ProjectionPlanGeometryRevision.CircleGeometry(circle),
                    circle.Center))

            points.Add(New ProjectionPickPoint(
                reference,
                viewId,
                view,
                ToPaper(world.X, world.Z, origin, scaleDenominator),
                anchor,
                ProjectionPlanCurveSnapKind.None))
        Next
    End Sub

    ''' <summary>
    ''' Offers anchors at parameters 0, 0.5 and 1 along the traced segment, keeping only those
    ''' inside the trace's source parameter range widened by four representable steps on each side.
    ''' For example, a trace covering 0.5 to 1 yields the midpoint and the end vertex, but not the
    ''' start. A missing trace, or one owned by another element or revision, yields an empty list.
    ''' </summary>
    Private Function CreateExactPickPoints(
        segmentValue As SupportHiddenLineSegment,
        pickElement As ProjectionPickElement,
        frame As SourceFrame,
        kind As ProjectionKind,
        origin As PaperPoint2,
        scaleDenominator As Double) As IReadOnlyList(Of ProjectionPickExactPoint)

        Dim trace = segmentValue.SourceTrace
        If trace Is Nothing OrElse
            Not ProjectionAnnotationValidation.ReferencesEqual(trace.OwnerReference, pickElement.Reference) OrElse
            Not String.Equals(trace.OwnerSourceRevision, pickElement.SourceRevision, StringComparison.Ordinal) Then

            Return Array.Empty(Of ProjectionPickExactPoint)()
        End If

        ' Min and Max let reversed traces, whose SourceTAtA exceeds SourceTAtB, produce the same
        ' range.
        Dim sourceLowerBound = Math.Min(trace.SourceTAtA, trace.SourceTAtB)
        Dim sourceUpperBound = Math.Max(trace.SourceTAtA, trace.SourceTAtB)
        Dim lowerBound = ExpandParameterLowerBound(sourceLowerBound)
        Dim upperBound = ExpandParameterUpperBound(sourceUpperBound)
        Dim points As New List(Of ProjectionPickExactPoint)()
        For Each parameter In New Double() {0.0R, 0.5R, 1.0R}
            If parameter < lowerBound OrElse parameter > upperBound Then
                Continue For
            End If

            Dim kindValue = If(parameter = 0.5R, ProjectionAnchorKind.ModelEdgeMidpoint, ProjectionAnchorKind.ModelVertex)
            Dim anchor = New ProjectionAnchorWitness(
                kindValue,
                trace.OwnerSourceRevision,
                trace.WorldA,
                trace.WorldB,
                parameter)

            ' A midpoint anchor whose world point equals either endpoint exactly is dropped, so it
            ' never duplicates a vertex pick.
            If kindValue = ProjectionAnchorKind.ModelEdgeMidpoint AndAlso
                (SameWorldPoint(anchor.WorldPoint, anchor.WorldA) OrElse SameWorldPoint(anchor.WorldPoint, anchor.WorldB)) Then

                Continue For
            End If

            Dim local = frame.ToLocal(anchor.WorldPoint)
            Dim localX As Double
            Dim localY As Double
            ' Maps local axes to paper per view: Front uses (X, Z), Top uses (X, Y) and Left uses
            ' (-Y, Z). Any other view kind throws.
            Select Case kind
                Case ProjectionKind.Front
                    localX = local.X
                    localY = local.Z
                Case ProjectionKind.Top
                    localX = local.X
                    localY = local.Y
                Case ProjectionKind.Left
                    localX = -local.Y
                    localY = local.Z
                Case Else
                    Throw New ArgumentOutOfRangeException(NameOf(kind))
            End Select

            points.Add(New ProjectionPickExactPoint(
                anchor,
                ToPaper(localX, localY, origin, scaleDenominator)))
        Next

        Return New ReadOnlyCollection(Of ProjectionPickExactPoint)(points)
    End Function

    ''' <summary>
    ''' Values at or below 0 clamp to 0. For a positive double, the Int64 bit pattern grows with the
    ''' value, so subtracting 4 gives the fourth representable double below it. Max(0L, ...) keeps
    ''' tiny subnormal inputs from crossing into negative bit patterns.
    ''' </summary>
    Private Shared Function ExpandParameterLowerBound(value As Double) As Double
        If value <= 0.0R Then
            Return 0.0R
        End If

        Dim bits = BitConverter.DoubleToInt64Bits(value)
        Return BitConverter.Int64BitsToDouble(Math.Max(0L, bits - 4L))
    End Function

    ''' <summary>
    ''' Values at or above 1 clamp to 1. For inputs in [0, 1), each bit increment moves to the next
    ''' larger double, so four steps widen the bound by four representable values. The result is
    ''' then capped at 1.
    ''' </summary>
    Private Shared Function ExpandParameterUpperBound(value As Double) As Double
        If value >= 1.0R Then
            Return 1.0R
        End If

        Dim expanded = value
        For index As Integer = 1 To 4
            expanded = BitConverter.Int64BitsToDouble(BitConverter.DoubleToInt64Bits(expanded) + 1L)
        Next

        Return Math.Min(1.0R, expanded)
    End Function

    ''' <summary>
    ''' Exact comparison with no tolerance. It is used only to drop midpoint anchors that land on an
    ''' endpoint.
    ''' </summary>
    Private Shared Function SameWorldPoint(first As ModelPoint3, second As ModelPoint3) As Boolean
        Return first.X = second.X AndAlso
            first.Y = second.Y AndAlso
            first.Z = second.Z
    End Function

    ''' <summary>
    ''' Returns true as soon as any owner key has a recorded head within tolerance of the circle
    ''' centre. Keys with no recorded heads are skipped, and no keys means false.
    ''' </summary>
    Private Shared Function HasCoincidentPileAxisHead(
        ownerSemanticKeys As IEnumerable(Of String),
        headsByOwner As IDictionary(Of String, List(Of ModelPoint3)),
        circleCenter As ModelPoint3) As Boolean

        For Each ownerSemanticKey In ownerSemanticKeys
            Dim heads As List(Of ModelPoint3) = Nothing
            If headsByOwner.TryGetValue(ownerSemanticKey, heads) AndAlso
                heads.Any(Function(head) SameWorldPointWithinTolerance(head, circleCenter)) Then

                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' The tolerance is the larger of an absolute 1e-10 and a term proportional to the largest
    ''' coordinate magnitude of either point, with that magnitude taken as at least 1. Near 1000 the
    ''' proportional term is about 1.4e-11, so 1e-10 applies. Near 1e5 it is about 1.4e-9 and takes
    ''' over.
    ''' </summary>
    Private Shared Function SameWorldPointWithinTolerance(first As ModelPoint3, second As ModelPoint3) As Boolean
        Dim scale = Math.Max(
            1.0R,
            Math.Max(
                Math.Max(Math.Abs(first.X), Math.Abs(first.Y)),
                Math.Max(Math.Abs(first.Z), Math.Max(Math.Max(Math.Abs(second.X), Math.Abs(second.Y)), Math.Abs(second.Z)))))
        Dim tolerance = Math.Max(1.0E-10R, 1.4210854715202004E-14R * scale)
        Return Math.Abs(first.X - second.X) <= tolerance AndAlso
            Math.Abs(first.Y - second.Y) <= tolerance AndAlso
            Math.Abs(first.Z - second.Z) <= tolerance
    End Function

    Private Shared Function ResolvePlanFeatureEmission(
        capture As SourceCapture,
        settings As ProjectionDrawingSettings,
        payload As ProjectionPlanRenderPayload) As ProjectionPlanFeatureEmissionResolution

        ' Every payload quality issue and every failed feature produces one note, whatever else is
        ' decided below.
        Dim notes As New List(Of String)()
        For Each issue In payload.QualityIssues
            notes.Add("2D-план [" + issue.Code + "]: " + issue.Message)
        Next
        For Each failure In payload.FailedFeatures
            notes.Add("2D-геометрия «" + failure.RawNativeId + "» не выведена; сохранена проекция модели: " + failure.Message)
        Next

        ' A semantic key maps to a raw id only when exactly one model-representation element
        ' carries it. For example, keys A, B, A leave only B mapped; A becomes ambiguous, and
        ' later copies of A are ignored.
        Dim dominantOwnerBySemanticKey As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Dim ambiguousOwnerSemanticKeys As New HashSet(Of String)(StringComparer.Ordinal)
        For Each element In capture.Elements
            If element.Reference.Representation <> SourceRepresentation.Model Then
                Continue For
            End If

            Dim semanticKey = element.Reference.SemanticKey
            If dominantOwnerBySemanticKey.ContainsKey(semanticKey) Then
                dominantOwnerBySemanticKey.Remove(semanticKey)
                ambiguousOwnerSemanticKeys.Add(semanticKey)
            ElseIf Not ambiguousOwnerSemanticKeys.Contains(semanticKey) Then
                dominantOwnerBySemanticKey.Add(semanticKey, element.Reference.RawElementId)
            End If
        Next

        Dim capturedFeatures = payload.Features.Where(Function(feature) feature IsNot Nothing).ToArray()
        Dim suppressedOwnerSemanticKeys As New HashSet(Of String)(StringComparer.Ordinal)
        ' Failed replacing features suppress their owners, so those elements keep their model
        ' projection.
        For Each failure In payload.FailedFeatures
            If ReplacesOwnedModel(failure.SourceKind) Then
                suppressedOwnerSemanticKeys.UnionWith(failure.OwnerSemanticKeys)
            End If
        Next

        ' A feature with any owner key that is missing or ambiguous in the map gets a note, and
        ' suppresses its owners if it is a replacing kind. A feature with no owner keys passes
        ' untouched.
        For Each feature In capturedFeatures
            If feature.OwnerSemanticKeys.Any(
                Function(ownerSemanticKey) Not dominantOwnerBySemanticKey.ContainsKey(ownerSemanticKey)) Then

                If ReplacesOwnedModel(feature.SourceKind) Then
                    suppressedOwnerSemanticKeys.UnionWith(feature.OwnerSemanticKeys)
                End If
                notes.Add("2D-геометрия «" + feature.RawNativeId + "» не связана с единственным элементом модели; сохранена проекция модели.")
            End If
        Next

        ' Repeats until no new key is added. A replacing feature that shares any suppressed key
        ' suppresses all of its keys. For example, with F1 owning {A, B}, F2 owning {B, C} and A
        ' suppressed, B and then C become suppressed. The loop ends because the set only grows
        ' over a finite key set.
        Dim closureChanged As Boolean
        Do
            closureChanged = False
            For Each feature In capturedFeatures
                If Not ReplacesOwnedModel(feature.SourceKind) OrElse feature.OwnerSemanticKeys.Count = 0 Then
                    Continue For
                End If
                If Not feature.OwnerSemanticKeys.Any(
                    Function(ownerSemanticKey) suppressedOwnerSemanticKeys.Contains(ownerSemanticKey)) Then

                    Continue For
                End If

                For Each ownerSemanticKey In feature.OwnerSemanticKeys
                    If suppressedOwnerSemanticKeys.Add(ownerSemanticKey) Then
                        closureChanged = True
                    End If
                Next
            Next
        Loop While closureChanged

        ' A feature is kept when its options allow it and it either does not replace the model or
        ' touches no suppressed owner.
        Dim features = capturedFeatures.
            Where(Function(feature) PlanFeatureEnabled(feature, settings.PlanAnnotationOptions) AndAlso
                (Not ReplacesOwnedModel(feature.SourceKind) OrElse
                    Not feature.OwnerSemanticKeys.Any(
                        Function(ownerSemanticKey) suppressedOwnerSemanticKeys.Contains(ownerSemanticKey)))).
            ToArray()

        ' Only kept replacing features in ExactOwners or RequiresAllOwners mode hide model
        ' elements. Each of their uniquely mapped owner keys contributes its raw id, and unmapped
        ' keys are skipped.
        Dim suppressedRawIds As New HashSet(Of String)(StringComparer.Ordinal)
        For Each feature In features
            If Not ReplacesOwnedModel(feature.SourceKind) Then
                Continue For
            End If
            If feature.OwnershipMode <> ProjectionPlanOwnershipMode.ExactOwners AndAlso
                feature.OwnershipMode <> ProjectionPlanOwnershipMode.RequiresAllOwners Then

                Continue For
            End If

            For Each ownerSemanticKey In feature.OwnerSemanticKeys
                Dim rawNativeId As String = Nothing
                If dominantOwnerBySemanticKey.TryGetValue(ownerSemanticKey, rawNativeId) Then
                    suppressedRawIds.Add(rawNativeId)
                End If
            Next
        Next

        Return New ProjectionPlanFeatureEmissionResolution(
            features,
            suppressedRawIds,
            notes)
    End Function

    ''' <summary>
    ''' True only for the Front view with a non-empty element list. Every element must be a
    ''' model-representation complete B-rep without a top boundary mask, and its raw id must be
    ''' suppressed. A null entry or null set gives false.
    ''' </summary>
    Private Shared Function CanSkipFullyCoveredPlanProjection(
        settings As ProjectionDrawingSettings,
        visibleModels As IReadOnlyList(Of SourceElementSnapshot),
        suppressedRawIds As ISet(Of String)) As Boolean

        If settings.Kind <> ProjectionKind.Front OrElse
            visibleModels Is Nothing OrElse
            visibleModels.Count = 0 OrElse
            suppressedRawIds Is Nothing Then

            Return False
        End If

        For Each element In visibleModels
            If element Is Nothing OrElse
                element.Reference.Representation <> SourceRepresentation.Model OrElse
                element.Topology.Kind <> ModelTopologyKind.CompleteBrep OrElse
                element.TopBoundaryMask IsNot Nothing OrElse
                Not suppressedRawIds.Contains(element.Reference.RawElementId) Then

                Return False
            End If
        Next

        Return True
    End Function

    Private Function ComposePlanGeometry(
        capture As SourceCapture,
        settings As ProjectionDrawingSettings,
        view As ProjectionViewSettings,
        projection As SupportHiddenLineProjectionResult,
        emission As ProjectionPlanFeatureEmissionResolution) As ProjectionPlanViewComposition

        Dim qualityNotes As New List(Of String)(emission.QualityNotes)
        Dim features = emission.Features.ToArray()
        Dim suppressedRawIds = emission.SuppressedRawIds
        ' Segments without a source trace are always kept. Traced segments are dropped when their
        ' owner's raw id is hidden by a plan feature.
        Dim segments = projection.Segments.Where(
            Function(segment) segment.SourceTrace Is Nothing OrElse
                Not suppressedRawIds.Contains(segment.SourceTrace.OwnerReference.RawElementId)).
            ToArray()
        Dim bounds = New ViewGeometryBoundsBuilder()
        Dim snapBounds = New ViewGeometryBoundsBuilder()
        Dim showHidden = EffectiveShowHiddenLines(settings, view)
        For Each segment In segments
            ' Hidden segments affect the bounds only when hidden lines are shown. Segments use X
            ' and Z as the plan coordinates.
            If segment.IsHidden AndAlso Not showHidden Then
                Continue For
            End If

            bounds.Include(segment.A.X, segment.A.Z)
            bounds.Include(segment.B.X, segment.B.Z)
            snapBounds.Include(segment.A.X, segment.A.Z)
            snapBounds.Include(segment.B.X, segment.B.Z)
        Next

        Dim drawnAxes As New HashSet(Of String)(StringComparer.Ordinal)
        For Each feature In features
            ' Axis keys are gathered and passed to CreateFallbackPlanAxes. Global axes never enter
            ' the snap bounds, and a pile axis adds only its start point to the view bounds.
            If feature.SourceKind = ProjectionPlanSourceKind.GlobalAxis Then
                drawnAxes.Add(PlanAxisKey(feature.SourceRole, feature.RawNativeId))
                If IsPileAxis(feature) Then
                    Dim axisStart = PlanPathStart(feature)
                    bounds.Include(axisStart.U, axisStart.V)
                Else
                    IncludeBounds(bounds, feature.Bounds)
                End If
            Else
                IncludeBounds(bounds, feature.Bounds)
                IncludeBounds(snapBounds, feature.Bounds)
            End If
        Next

        ' Fallback axes enlarge the view bounds but not the snap bounds.
        Dim axes = CreateFallbackPlanAxes(capture, settings, drawnAxes)
        For Each axis In axes
            axis.IncludeBounds(bounds)
        Next

        Dim outset = CalculateExplicitStrokeOutsetMm(
            capture,
            settings,
            segments,
            features,
            axes,
            showHidden)

        ' Quality notes are deduplicated with ordinal comparison before being handed on.
        Return New ProjectionPlanViewComposition(
            segments,
            features,
            bounds.CreateBounds(),
            snapBounds.CreateBounds(),
            drawnAxes,
            axes,
            outset,
            qualityNotes.Distinct(StringComparer.Ordinal))
    End Function

    Private Shared Function PlanFeatureEnabled(
        feature As ProjectionPlanRenderFeature,
        optionsValue As ProjectionPlanAnnotationOptions) As Boolean

        Return PlanFeatureEnabled(feature.SourceKind, feature.SourceRole, optionsValue)
    End Function

    ''' <summary>
    ''' Non-axis features are always enabled. The bridge axis follows ShowBridgeAxis, and the four
    ''' support-axis roles follow ShowSupportAxes. Any other axis role stays enabled.
    ''' </summary>
    Private Shared Function PlanFeatureEnabled(
        sourceKind As ProjectionPlanSourceKind,
        sourceRole As String,
        optionsValue As ProjectionPlanAnnotationOptions) As Boolean

        If sourceKind <> ProjectionPlanSourceKind.GlobalAxis Then
            Return True
        End If
        If String.Equals(sourceRole, "axisBridge", StringComparison.Ordinal) Then
            Return optionsValue.ShowBridgeAxis
        End If
        If String.Equals(sourceRole, "axisPillar", StringComparison.Ordinal) OrElse
            String.Equals(sourceRole, "axisPillarBeams", StringComparison.Ordinal) OrElse
            String.Equals(sourceRole, "axisPile", StringComparison.Ordinal) OrElse
            String.Equals(sourceRole, "axisGrillage", StringComparison.Ordinal) Then

            Return optionsValue.ShowSupportAxes
        End If
        Return True
    End Function

    ''' <summary>
    ''' Only SpecialPlan and TopContour features count as replacing the owned model's projection in
    ''' the emission and suppression rules above.
    ''' </summary>
    Private Shared Function ReplacesOwnedModel(sourceKind As ProjectionPlanSourceKind) As Boolean
        Return sourceKind = ProjectionPlanSourceKind.SpecialPlan OrElse
            sourceKind = ProjectionPlanSourceKind.TopContour
    End Function

    ''' <summary>
    ''' Tolerates a null feature, returning false for it.
    ''' </summary>
    Private Shared Function IsPileAxis(feature As ProjectionPlanRenderFeature) As Boolean
        Return feature IsNot Nothing AndAlso
            feature.SourceKind = ProjectionPlanSourceKind.GlobalAxis AndAlso
            String.Equals(feature.SourceRole, "axisPile", StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Keeps option-enabled features. A quality issue is kept when it has no feature key or refers
    ''' to a retained feature. When both lists end up empty, the shared Empty snapshot is returned.
    ''' </summary>
    Private Shared Function FilterOptionEligiblePlanGeometry(
        source As ProjectionPlanGeometrySnapshot,
        optionsValue As ProjectionPlanAnnotationOptions) As ProjectionPlanGeometrySnapshot

        Dim features = source.Features.
            Where(Function(feature) PlanFeatureEnabled(feature.SourceKind, feature.SourceRole, optionsValue)).
            ToArray()
        Dim retainedStableKeys = New HashSet(Of String)(
            features.Select(Function(feature) feature.StableKey),
            StringComparer.Ordinal)
        Dim qualityIssues = source.QualityIssues.
            Where(Function(issue) issue.FeatureStableKey Is Nothing OrElse retainedStableKeys.Contains(issue.FeatureStableKey)).
            ToArray()

        If features.Length = 0 AndAlso qualityIssues.Length = 0 Then Return ProjectionPlanGeometrySnapshot.Empty
        Return New ProjectionPlanGeometrySnapshot(features, qualityIssues)
    End Function

End Class
End Namespace
