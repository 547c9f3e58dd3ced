' Builds a per-view spatial pick map over projected drawing geometry and answers element hits,
' exact snaps and anchor re-validation from it. The constructor checks and freezes the model
' segments, plan points, plan curves and section segments, derives fixed curve snap points into
' the point list, and packs one STRtree per view id for segments, points and straight or circular
' curve pieces. HitTest keeps the nearest segment hit per element with a suggested axis extremum.
' HitTestExact layers section snaps, stored exact points, dynamic nearest points and projected
' line intersections, with each stage reading the candidates of the earlier ones, then prunes ties
' and sorts deterministically. The validation methods recompute a stored anchor witness from the
' current map and accept it only when coordinates match exactly, and nothing mutates the map after
' construction.
Imports System.Collections.ObjectModel

Namespace DrawingCore
Friend NotInheritable Class ProjectionPickMap
    ''' <summary>
    ''' Relative floating-point tolerance, never an absolute distance: TryIntersectSegments
    ''' multiplies it by the squared larger arm extent, NumericalDistanceTolerance by the largest
    ''' coordinate magnitude (at least 1), and CircularConic applies it to dimensionless ratios.
    ''' With a query near (100, 50) paper mm, for example, two distances count as tied when they
    ''' differ by less than about 1.4e-12 mm.
    ''' </summary>
    Private Const ExactNumericalPaperTolerance As Double = 0.0000000000000142108547152020037

    ''' <summary>
    ''' Input collections in caller order after null checks; pointsValue also holds the curve snap
    ''' points derived in the constructor. A segment's or point's position in these lists is the
    ''' Order stored with it in the spatial index, which queries use to restore a deterministic
    ''' visiting order.
    ''' </summary>
    Private ReadOnly elementsValue As ReadOnlyCollection(Of ProjectionPickElement)
    Private ReadOnly segmentsValue As ReadOnlyCollection(Of ProjectionPickSegment)
    Private ReadOnly pointsValue As ReadOnlyCollection(Of ProjectionPickPoint)
    Private ReadOnly curvesValue As ReadOnlyCollection(Of ProjectionPickCurve)
    Private ReadOnly sectionSegmentsValue As ReadOnlyCollection(Of ProjectionPickSectionSegment)
    ''' <summary>
    ''' Catalog of every view id seen on a segment, point, curve or section segment, mapped to its
    ''' single ProjectionKind. Elements alone register no view. Queries for an id missing here
    ''' return empty results or False, while an id registered with another kind throws from
    ''' IsAvailableViewIdentity.
    ''' </summary>
    Private ReadOnly viewKindsById As Dictionary(Of String, ProjectionKind)
    ''' <summary>
    ''' One STRtree per registered view id, keyed by each segment's paper envelope widened to its
    ''' exact points (PaperBounds), holding the segment together with its input position.
    ''' </summary>
    Private ReadOnly segmentIndexesByViewId As _
        Dictionary(Of String, NetTopologySuite.Index.Strtree.STRtree(Of IndexedPickSegment))
    ''' <summary>
    ''' Point trees hold zero-area envelopes at each point's paper position, including the curve
    ''' points derived in the constructor.
    ''' </summary>
    Private ReadOnly pointIndexesByViewId As _
        Dictionary(Of String, NetTopologySuite.Index.Strtree.STRtree(Of IndexedPickPoint))
    ''' <summary>
    ''' Curve trees hold only the rendered sub-segments of interior-emitted curves that are straight
    ''' lines or circular arcs; these are the only shapes NearestCurveHit and the plan arms of
    ''' intersection snapping handle.
    ''' </summary>
    Private ReadOnly curveIndexesByViewId As _
        Dictionary(Of String, NetTopologySuite.Index.Strtree.STRtree(Of IndexedPickCurveSegment))
    ''' <summary>
    ''' Precomputed answer for SegmentsFor: each element reference and view id mapped to that
    ''' element's segments in input order. Keys compare through ReferenceViewKeyComparer, because
    ''' ReferenceViewKey has no equality of its own.
    ''' </summary>
    Private ReadOnly segmentsByReferenceAndView As _
        Dictionary(Of ReferenceViewKey, ReadOnlyCollection(Of ProjectionPickSegment))

    ''' <summary>
    ''' Shortest public form, for model-edge data only: points, plan curves and section segments
    ''' start empty, so section snapping and plan snapping find nothing on a map built this way.
    ''' </summary>
    Public Sub New(ByVal captureSourceRevision As String,
                   ByVal elements As IEnumerable(Of ProjectionPickElement),
                   ByVal segments As IEnumerable(Of ProjectionPickSegment))
        Me.New(captureSourceRevision,
               elements,
               segments,
               Array.Empty(Of ProjectionPickPoint)(),
               Array.Empty(Of ProjectionPickCurve)(),
               Array.Empty(Of ProjectionPickSectionSegment)())
    End Sub

    ''' <summary>
    ''' Adds plan points but still no curves or section segments; everything is checked in the full
    ''' constructor.
    ''' </summary>
    Friend Sub New(ByVal captureSourceRevision As String,
                   ByVal elements As IEnumerable(Of ProjectionPickElement),
                   ByVal segments As IEnumerable(Of ProjectionPickSegment),
                   ByVal points As IEnumerable(Of ProjectionPickPoint))
        Me.New(captureSourceRevision,
               elements,
               segments,
               points,
               Array.Empty(Of ProjectionPickCurve)(),
               Array.Empty(Of ProjectionPickSectionSegment)())
    End Sub

    ''' <summary>
    ''' Adds plan curves, whose snap points are derived in the full constructor; section segments
    ''' stay empty.
    ''' </summary>
    Friend Sub New(ByVal captureSourceRevision As String,
                   ByVal elements As IEnumerable(Of ProjectionPickElement),
                   ByVal segments As IEnumerable(Of ProjectionPickSegment),
                   ByVal points As IEnumerable(Of ProjectionPickPoint),
                   ByVal curves As IEnumerable(Of ProjectionPickCurve))
        Me.New(captureSourceRevision,
               elements,
               segments,
               points,
               curves,
               Array.Empty(Of ProjectionPickSectionSegment)())
    End Sub

    ''' <summary>
    ''' Steps run in a fixed order: reject null arguments and null items, register every view id
    ''' with one kind, derive curve snap points into the point list, check that segments and section
    ''' segments belong to the given elements, then freeze the lists and build the per-view spatial
    ''' indexes and the reference/view groups. The point list has to be complete before it is
    ''' wrapped and indexed, which is why curve points are added first.
    ''' </summary>
    Friend Sub New(ByVal captureSourceRevision As String,
                   ByVal elements As IEnumerable(Of ProjectionPickElement),
                   ByVal segments As IEnumerable(Of ProjectionPickSegment),
                   ByVal points As IEnumerable(Of ProjectionPickPoint),
                   ByVal curves As IEnumerable(Of ProjectionPickCurve),
                   ByVal sectionSegments As IEnumerable(Of ProjectionPickSectionSegment))
        ' Null collections fail before any work; null items inside them are rejected one
        ' collection at a time after each sequence is materialised.
        If elements Is Nothing Then
            Throw New ArgumentNullException("elements")
        End If
        If segments Is Nothing Then
            Throw New ArgumentNullException("segments")
        End If
        If points Is Nothing Then
            Throw New ArgumentNullException("points")
        End If
        If curves Is Nothing Then
            Throw New ArgumentNullException("curves")
        End If
        If sectionSegments Is Nothing Then
            Throw New ArgumentNullException("sectionSegments")
        End If

        ' The revision string is required text; ContractValidation rejects it otherwise and
        ' supplies the stored value.
        CaptureSourceRevision = ContractValidation.RequiredText(captureSourceRevision, "captureSourceRevision")

        ' ToList materialises each sequence once, so later checks, derivation and indexing all see
        ' the same items in the same order even if the caller's enumerable would yield differently
        ' on a second pass.
        Dim orderedElements = elements.ToList()
        If orderedElements.Any(Function(item) item Is Nothing) Then
            Throw New ArgumentException("Коллекция содержит пустой элемент.", "elements")
        End If

        Dim orderedSegments = segments.ToList()
        If orderedSegments.Any(Function(item) item Is Nothing) Then
            Throw New ArgumentException("Коллекция содержит пустой сегмент.", "segments")
        End If

        Dim orderedPoints = points.ToList()
        If orderedPoints.Any(Function(item) item Is Nothing) Then
            Throw New ArgumentException("Коллекция содержит пустую точку плана.", "points")
        End If

        Dim orderedCurves = curves.ToList()
        If orderedCurves.Any(Function(item) item Is Nothing) Then
            Throw New ArgumentException("Коллекция содержит пустую кривую плана.", "curves")
        End If

        Dim orderedSectionSegments = sectionSegments.ToList()
        If orderedSectionSegments.Any(Function(item) item Is Nothing) Then
            Throw New ArgumentException("Коллекция содержит пустой сегмент сечения.", "sectionSegments")
        End If

        ' Ordinal comparison: view ids that differ only in letter case are distinct views.
        viewKindsById = New Dictionary(Of String, ProjectionKind)(StringComparer.Ordinal)
        ' RegisterViewIdentity lets an id appear any number of times with the same kind but throws
        ' when an id already seen with one ProjectionKind arrives with another; the exception's
        ' parameter name names the collection carrying the conflicting item.
        For Each segment In orderedSegments
            RegisterViewIdentity(
                viewKindsById,
                segment.ViewId,
                segment.View,
                "segments")
        Next

        For Each pointValue In orderedPoints
            RegisterViewIdentity(
                viewKindsById,
                pointValue.ViewId,
                pointValue.View,
                "points")
        Next

        For Each curveValue In orderedCurves
            RegisterViewIdentity(
                viewKindsById,
                curveValue.ViewId,
                curveValue.View,
                "curves")
        Next

        For Each sectionSegment In orderedSectionSegments
            RegisterViewIdentity(
                viewKindsById,
                sectionSegment.Descriptor.ViewId,
                sectionSegment.Descriptor.View,
                "sectionSegments")
        Next

        ' Rendered plan-curve endpoints become ordinary known snap points; intermediate
        ' Dynamic anchors remain query-dependent and are therefore generated only during hit-test.
        For Each curveValue In orderedCurves
            ' AddCurveKnownPoints appends to orderedPoints itself, so the derived Start, End,
            ' Midpoint, Vertex and segment-centre points become ordinary entries of Points and of
            ' the point index. A derived point is skipped when the list already has a plan-curve
            ' point for that curve at the same parameter, so caller-supplied points take
            ' precedence.
            AddCurveKnownPoints(orderedPoints, curveValue)
        Next

        ' Membership is by object identity (ProjectionPickElementReferenceComparer), so each
        ' segment must carry the very ProjectionPickElement instance passed in elements; an equal
        ' but separate instance is rejected.
        Dim supportedElements = New HashSet(Of ProjectionPickElement)(
            ProjectionPickElementReferenceComparer.Instance)
        For Each element In orderedElements
            supportedElements.Add(element)
        Next

        For Each segment In orderedSegments
            If Not supportedElements.Contains(segment.Element) Then
                Throw New ArgumentException(
                    "Сегмент относится к другой карте выбора.",
                    "segments")
            End If
        Next

        ' Section segments are tied to elements by value instead: full reference plus ordinal
        ' source revision. Passing this check is what lets AddSectionSnapCandidate's First lookup
        ' always find an element later.
        Dim sectionOwners = New HashSet(Of SectionPickOwnerIdentity)(
            orderedElements.Select(Function(elementValue) New SectionPickOwnerIdentity(
                elementValue.Reference,
                elementValue.SourceRevision)))
        For Each sectionSegment In orderedSectionSegments
            If Not sectionOwners.Contains(New SectionPickOwnerIdentity(
                sectionSegment.Descriptor.Reference,
                sectionSegment.Descriptor.SourceRevision)) Then
                Throw New ArgumentException(
                    "Сегмент сечения не имеет соответствующего элемента карты выбора.",
                    "sectionSegments")
            End If
        Next

        ' From here on the lists are exposed read-only and are not modified again.
        elementsValue = New ReadOnlyCollection(Of ProjectionPickElement)(orderedElements)
        segmentsValue = New ReadOnlyCollection(Of ProjectionPickSegment)(orderedSegments)
        pointsValue = New ReadOnlyCollection(Of ProjectionPickPoint)(orderedPoints)
        curvesValue = New ReadOnlyCollection(Of ProjectionPickCurve)(orderedCurves)
        sectionSegmentsValue = New ReadOnlyCollection(Of ProjectionPickSectionSegment)(
            orderedSectionSegments)
        segmentIndexesByViewId = New Dictionary(Of String, _
            NetTopologySuite.Index.Strtree.STRtree(Of IndexedPickSegment))(StringComparer.Ordinal)
        pointIndexesByViewId = New Dictionary(Of String, _
            NetTopologySuite.Index.Strtree.STRtree(Of IndexedPickPoint))(StringComparer.Ordinal)
        curveIndexesByViewId = New Dictionary(Of String, _
            NetTopologySuite.Index.Strtree.STRtree(Of IndexedPickCurveSegment))(StringComparer.Ordinal)
        ' Every registered view gets an empty tree of each kind, even when it holds no item of
        ' that kind, so the unguarded dictionary lookups in the hit tests cannot miss for a view
        ' that passed IsAvailableViewIdentity.
        For Each viewIdentity In viewKindsById.Keys
            segmentIndexesByViewId.Add(
                viewIdentity,
                New NetTopologySuite.Index.Strtree.STRtree(Of IndexedPickSegment)())
            pointIndexesByViewId.Add(
                viewIdentity,
                New NetTopologySuite.Index.Strtree.STRtree(Of IndexedPickPoint)())
            curveIndexesByViewId.Add(
                viewIdentity,
                New NetTopologySuite.Index.Strtree.STRtree(Of IndexedPickCurveSegment)())
        Next
        ' Temporary grouping of segments by element reference and view id, frozen into
        ' segmentsByReferenceAndView at the end.
        Dim grouped = New Dictionary(Of ReferenceViewKey, List(Of ProjectionPickSegment))(
            ReferenceViewKeyComparer.Instance)

        ' order is the segment's position in the input list. It travels with the tree item because
        ' STRtree queries return items in tree order, and the hit tests re-sort by it.
        For order As Integer = 0 To orderedSegments.Count - 1
            Dim segmentValue = orderedSegments(order)
            ' The envelope covers both endpoints and every exact point of the segment, so a query
            ' near an exact point that lies off the drawn line still returns the segment.
            segmentIndexesByViewId(segmentValue.ViewId).Insert(
                PaperBounds(segmentValue),
                New IndexedPickSegment(segmentValue, order))
            Dim key = New ReferenceViewKey(
                segmentValue.Element.Reference,
                segmentValue.ViewId)
            Dim bucket As List(Of ProjectionPickSegment) = Nothing
            If Not grouped.TryGetValue(key, bucket) Then
                bucket = New List(Of ProjectionPickSegment)()
                grouped.Add(key, bucket)
            End If
            bucket.Add(segmentValue)
        Next
        ' An STRtree is packed when it is built, so every insert for segments has to happen before
        ' this loop.
        For Each index In segmentIndexesByViewId.Values
            index.Build()
        Next

        For order As Integer = 0 To orderedPoints.Count - 1
            Dim pointValue = orderedPoints(order)
            ' A point is indexed as a degenerate envelope whose minimum equals its maximum on both
            ' axes.
            pointIndexesByViewId(pointValue.ViewId).Insert(
                New NetTopologySuite.Geometries.Envelope(
                    pointValue.PaperPoint.X, pointValue.PaperPoint.X,
                    pointValue.PaperPoint.Y, pointValue.PaperPoint.Y),
                New IndexedPickPoint(pointValue, order))
        Next
        For Each index In pointIndexesByViewId.Values
            index.Build()
        Next

        For order As Integer = 0 To orderedCurves.Count - 1
            Dim curveValue = orderedCurves(order)
            ' Curves whose interior is not emitted get no dynamic sub-segments; their endpoints,
            ' if emitted, stay reachable as derived points.
            If curveValue.RenderedCurve.InteriorEmitted Then
                For segmentIndex As Integer = 0 To curveValue.RenderedCurve.Segments.Count - 1
                    Dim segmentValue = curveValue.RenderedCurve.Segments(segmentIndex)
                    ' Only straight local lines and circular conics are indexed. TryCast yields
                    ' Nothing for other primitive types and CircularConic returns False for
                    ' Nothing, so non-circular conics and other primitives are skipped rather than
                    ' failing.
                    If TypeOf segmentValue.LocalPrimitive Is ProjectionPlanLocalLine OrElse
                       CircularConic(TryCast(segmentValue.LocalPrimitive, _
                                             ProjectionPlanLocalConic)) Then
                        ' The envelope is the local primitive's bounds mapped to paper; both the
                        ' curve and the sub-segment travel with the item.
                        curveIndexesByViewId(curveValue.ViewId).Insert(
                            CurvePaperBounds(curveValue, segmentValue.LocalPrimitive),
                            New IndexedPickCurveSegment(
                                curveValue, segmentValue, order, segmentIndex))
                    End If
                Next
            End If
        Next
        For Each index In curveIndexesByViewId.Values
            index.Build()
        Next

        ' Each group becomes a read-only collection that SegmentsFor hands out directly, with no
        ' copy per call.
        segmentsByReferenceAndView = New Dictionary(Of ReferenceViewKey, ReadOnlyCollection(Of ProjectionPickSegment))(
            ReferenceViewKeyComparer.Instance)
        For Each entry In grouped
            segmentsByReferenceAndView.Add(
                entry.Key,
                New ReadOnlyCollection(Of ProjectionPickSegment)(entry.Value))
        Next
    End Sub

    ''' <summary>
    ''' Revision the map was captured from, checked as required text in the constructor.
    ''' </summary>
    Friend ReadOnly Property CaptureSourceRevision As String

    ''' <summary>
    ''' The collection properties expose the frozen lists; Points includes the derived curve points,
    ''' so its count can exceed the number of points passed in.
    ''' </summary>
    Friend ReadOnly Property Elements As IReadOnlyList(Of ProjectionPickElement)
        Get
            Return elementsValue
        End Get
    End Property

    Friend ReadOnly Property Segments As IReadOnlyList(Of ProjectionPickSegment)
        Get
            Return segmentsValue
        End Get
    End Property

    Friend ReadOnly Property Points As IReadOnlyList(Of ProjectionPickPoint)
        Get
            Return pointsValue
        End Get
    End Property

    Friend ReadOnly Property Curves As IReadOnlyList(Of ProjectionPickCurve)
        Get
            Return curvesValue
        End Get
    End Property

    Friend ReadOnly Property SectionSegments As IReadOnlyList(Of ProjectionPickSectionSegment)
        Get
            Return sectionSegmentsValue
        End Get
    End Property

    ''' <summary>
    ''' Rechecks a section contour witness against this map. The section segment is found by view
    ''' id, kind, full reference, contour index and segment index; the witness must then agree
    ''' exactly with the descriptor on view, section coordinate, source revision and both canonical
    ''' endpoints, and its world point must equal the descriptor's world segment interpolated at the
    ''' witness parameter. Example: WorldA (0,0,0), WorldB (2,4,0) and Parameter 0.25 give
    ''' (0.5,1,0).
    ''' </summary>
    Friend Function ValidateSectionAnchor(
            ByVal viewId As String,
            ByVal view As ProjectionKind,
            ByVal reference As SourceElementReference,
            ByVal witness As ProjectionAnchorWitness) As Boolean
        ProjectionPickViewIdentity.Validate(viewId, view)
        If reference Is Nothing Then
            Throw New ArgumentNullException("reference")
        End If
        ' A missing witness or one of another kind is a plain mismatch answered with False; only a
        ' missing reference throws.
        If witness Is Nothing OrElse witness.Kind <> ProjectionAnchorKind.SectionContourPoint Then
            Return False
        End If

        ' The contour and segment indexes stored in the witness drive the lookup, so a witness
        ' whose indexes no longer exist in this map fails even when a similar segment is present.
        Dim expectedAnchor = witness.SectionContourPoint
        ' Linear scan over all section segments; when several share the lookup keys, only the
        ' first in input order is checked.
        Dim sectionSegmentValue = sectionSegmentsValue.FirstOrDefault(
            Function(item)
                Return String.Equals(item.Descriptor.ViewId, viewId, StringComparison.Ordinal) AndAlso
                       item.Descriptor.View = view AndAlso
                       ProjectionSectionElementOverride.FullReferenceEquals(
                        item.Descriptor.Reference,
                        reference) AndAlso
                       item.Descriptor.ContourIndex = expectedAnchor.ContourIndex AndAlso
                       item.Descriptor.SegmentIndex = expectedAnchor.SegmentIndex
            End Function)
        If sectionSegmentValue Is Nothing Then
            Return False
        End If

        Dim descriptor = sectionSegmentValue.Descriptor
        ' Recomputed with the same a + (b − a)·t arithmetic that Interpolate applies in
        ' AddSectionSnapCandidate, so a witness produced there at the same parameter reproduces
        ' the point bit for bit; SamePoint has no tolerance.
        Dim expectedWorldPoint = New ModelPoint3(
            descriptor.WorldA.X + (descriptor.WorldB.X - descriptor.WorldA.X) * expectedAnchor.Parameter,
            descriptor.WorldA.Y + (descriptor.WorldB.Y - descriptor.WorldA.Y) * expectedAnchor.Parameter,
            descriptor.WorldA.Z + (descriptor.WorldB.Z - descriptor.WorldA.Z) * expectedAnchor.Parameter)
        Return String.Equals(
            expectedAnchor.ViewId,
            descriptor.ViewId,
            StringComparison.Ordinal) AndAlso
               expectedAnchor.View = descriptor.View AndAlso
               expectedAnchor.SectionCoordinateMetres =
               descriptor.SectionCoordinateMetres AndAlso
               String.Equals(
                expectedAnchor.SourceRevision,
                descriptor.SourceRevision,
                StringComparison.Ordinal) AndAlso
               expectedAnchor.CanonicalA.U = descriptor.CanonicalA.U AndAlso
               expectedAnchor.CanonicalA.V = descriptor.CanonicalA.V AndAlso
               expectedAnchor.CanonicalB.U = descriptor.CanonicalB.U AndAlso
               expectedAnchor.CanonicalB.V = descriptor.CanonicalB.V AndAlso
               SamePoint(expectedAnchor.WorldPoint, expectedWorldPoint)
    End Function

    ''' <summary>
    ''' True when any stored or derived plan point, or any plan curve, carries this reference, in
    ''' any view. No geometry or witness is checked.
    ''' </summary>
    Friend Function SupportsPlanReference(ByVal reference As SourceElementReference) As Boolean
        If reference Is Nothing Then
            Throw New ArgumentNullException("reference")
        End If

        Return pointsValue.Any(
            Function(item) ProjectionAnnotationValidation.ReferencesEqual(
                item.Reference,
                reference)) OrElse curvesValue.Any(
                    Function(item) ProjectionAnnotationValidation.ReferencesEqual(
                        item.Reference,
                        reference))
    End Function

    ''' <summary>
    ''' Convenience overload using the canonical view id of the given kind.
    ''' </summary>
    Friend Function ValidatePlanAnchor(
            ByVal view As ProjectionKind,
            ByVal reference As SourceElementReference,
            ByVal witness As ProjectionAnchorWitness) As Boolean
        Return ValidatePlanAnchor(
            ProjectionPickViewIdentity.CanonicalId(view),
            view,
            reference,
            witness)
    End Function

    ''' <summary>
    ''' Circle-centre witnesses must match a stored point in this view with the same reference and
    ''' an equal witness. Plan-curve witnesses are checked against the curve with the same view,
    ''' reference, primitive key and geometry revision: its role must have been emitted, then either
    ''' a stored point with equal parameter and world point exists, or, for the Parameter role only,
    ''' the curve is re-evaluated at that parameter. Any other kind returns False.
    ''' </summary>
    Friend Function ValidatePlanAnchor(
            ByVal viewId As String,
            ByVal view As ProjectionKind,
            ByVal reference As SourceElementReference,
            ByVal witness As ProjectionAnchorWitness) As Boolean
        ProjectionPickViewIdentity.Validate(viewId, view)
        If reference Is Nothing Then
            Throw New ArgumentNullException("reference")
        End If
        ' An unknown view id returns False, but a known id paired with another kind throws inside
        ' IsAvailableViewIdentity.
        If Not IsAvailableViewIdentity(viewId, view) Then
            Return False
        End If
        If witness Is Nothing Then
            Return False
        End If
        If witness.Kind = ProjectionAnchorKind.PlanCircleCenter Then
            ' SameWitness compares primitive key, geometry revision and world centre exactly.
            Return pointsValue.Any(
                Function(item)
                    Return String.Equals(
                        item.ViewId,
                        viewId,
                        StringComparison.Ordinal) AndAlso
                           ProjectionAnnotationValidation.ReferencesEqual(
                               item.Reference,
                               reference) AndAlso
                           SameWitness(item.Witness, witness)
                End Function)
        End If
        If witness.Kind <> ProjectionAnchorKind.PlanCurvePoint Then
            Return False
        End If

        Dim expectedAnchor = witness.PlanCurve
        ' The first curve that passes the identity filter decides the answer, because every path
        ' after the filter returns; later curves with the same keys are never consulted.
        For Each curveValue In curvesValue
            Dim rendered = curveValue.RenderedCurve
            If Not String.Equals(
                    curveValue.ViewId,
                    viewId,
                    StringComparison.Ordinal) OrElse
               Not ProjectionAnnotationValidation.ReferencesEqual(curveValue.Reference, reference) OrElse
               Not String.Equals(
                    rendered.PrimitiveKey,
                    expectedAnchor.PrimitiveKey,
                    StringComparison.Ordinal) OrElse
               Not String.Equals(
                    rendered.FeatureGeometryRevision,
                    expectedAnchor.FeatureGeometryRevision,
                    StringComparison.Ordinal) Then
                Continue For
            End If

            ' Midpoint and Parameter lie inside the curve; Start, End and any other role count as
            ' end anchors.
            Dim interiorAnchor =
                expectedAnchor.PointRole = ProjectionPlanCurvePointRole.Midpoint OrElse
                expectedAnchor.PointRole = ProjectionPlanCurvePointRole.Parameter
            ' AndAlso binds tighter than OrElse: interior roles need InteriorEmitted and end roles
            ' need EndpointsEmitted, otherwise the anchor refers to geometry that was not drawn.
            If interiorAnchor AndAlso Not rendered.InteriorEmitted OrElse
               Not interiorAnchor AndAlso Not rendered.EndpointsEmitted Then
                Return False
            End If
            ' Stored points include those derived in the constructor. The match ignores PointRole
            ' and compares parameter and world point exactly, so a witness at a parameter the
            ' constructor also derived is accepted without re-evaluating the curve.
            If pointsValue.FirstOrDefault(
                    Function(item)
                        Return String.Equals(
                            item.ViewId,
                            viewId,
                            StringComparison.Ordinal) AndAlso
                               item.Witness.Kind = ProjectionAnchorKind.PlanCurvePoint AndAlso
                               ProjectionAnnotationValidation.ReferencesEqual(
                                   item.Reference,
                                   reference) AndAlso
                               String.Equals(
                                   item.Witness.PlanCurve.PrimitiveKey,
                                   expectedAnchor.PrimitiveKey,
                                   StringComparison.Ordinal) AndAlso
                               String.Equals(
                                   item.Witness.PlanCurve.FeatureGeometryRevision,
                                   expectedAnchor.FeatureGeometryRevision,
                                   StringComparison.Ordinal) AndAlso
                               item.Witness.PlanCurve.Parameter = expectedAnchor.Parameter AndAlso
                               SamePoint(item.Witness.PlanCurve.WorldPoint, expectedAnchor.WorldPoint)
                    End Function) IsNot Nothing Then
                Return True
            End If
            ' Only a Parameter anchor may be re-derived, and only when its value falls inside the
            ' range of some rendered line or circular sub-segment; a Midpoint or end role that is
            ' not stored fails here.
            If expectedAnchor.PointRole <> ProjectionPlanCurvePointRole.Parameter OrElse
               Not rendered.Segments.Any(
                   Function(segmentValue) DynamicSegmentContainsParameter(
                       segmentValue,
                       expectedAnchor.Parameter)) Then
                Return False
            End If
            ' The world point is recomputed from the source primitive and must equal the witness
            ' exactly; evaluation failures count as a mismatch instead of propagating.
            Try
                Return SamePoint(
                    ProjectionPlanCurveGeometry.Evaluate(
                        rendered.SourcePrimitive,
                        expectedAnchor.Parameter),
                    expectedAnchor.WorldPoint)
            Catch ex As ArgumentException
                Return False
            Catch ex As InvalidOperationException
                Return False
            Catch ex As OverflowException
                Return False
            End Try
        Next

        ' No curve in this view carries the reference, primitive key and revision.
        Return False
    End Function

    ''' <summary>
    ''' Convenience overload using the canonical view id of the given kind.
    ''' </summary>
    Friend Function ValidatePhysicalLevelAnchor(ByVal view As ProjectionKind,
                                                ByVal reference As SourceElementReference,
                                                ByVal witness As ProjectionAnchorWitness) As Boolean
        Return ValidatePhysicalLevelAnchor(
            ProjectionPickViewIdentity.CanonicalId(view),
            view,
            reference,
            witness)
    End Function

    ''' <summary>
    ''' Accepts anchors that carry a real elevation. Projected intersections need both arms to meet
    ''' in 3D, section contour points pass on section validation alone, circle centres on plan
    ''' validation alone, and plan-curve points additionally need a matching curve with
    ''' HasPhysicalElevation. Model-edge witness kinds fall through to ValidatePlanAnchor and
    ''' therefore return False.
    ''' </summary>
    Friend Function ValidatePhysicalLevelAnchor(ByVal viewId As String,
                                                ByVal view As ProjectionKind,
                                                ByVal reference As SourceElementReference,
                                                ByVal witness As ProjectionAnchorWitness) As Boolean
        If witness IsNot Nothing AndAlso
           witness.Kind = ProjectionAnchorKind.ProjectedIntersection Then
            Return ValidatePhysicalProjectedIntersection(
                viewId,
                view,
                reference,
                witness)
        ElseIf witness IsNot Nothing AndAlso
               witness.Kind = ProjectionAnchorKind.SectionContourPoint Then
            Return ValidateSectionAnchor(viewId, view, reference, witness)
        End If
        ' A Nothing witness also stops here: ValidatePlanAnchor returns False for it (or throws
        ' for a null reference), so the dereferences below never see Nothing.
        If Not ValidatePlanAnchor(viewId, view, reference, witness) Then
            Return False
        End If

        If witness.Kind = ProjectionAnchorKind.PlanCircleCenter Then
            Return True
        End If

        Dim curveAnchor = witness.PlanCurve

        ' Repeats ValidatePlanAnchor's curve identity filter and adds the elevation flag.
        Dim result = curvesValue.Any(
            Function(curveValue)
                Dim rendered = curveValue.RenderedCurve
                Return String.Equals(curveValue.ViewId, viewId, StringComparison.Ordinal) AndAlso
                       ProjectionAnnotationValidation.ReferencesEqual(curveValue.Reference, reference) AndAlso
                       String.Equals(rendered.PrimitiveKey, curveAnchor.PrimitiveKey, StringComparison.Ordinal) AndAlso
                       String.Equals(rendered.FeatureGeometryRevision, curveAnchor.FeatureGeometryRevision, StringComparison.Ordinal) AndAlso
                       rendered.HasPhysicalElevation
            End Function)
        Return result
    End Function

    ''' <summary>
    ''' A projected crossing of two lines at different depths is only a paper coincidence. Both arms
    ''' are resolved to world points, plan arms must have physical elevation, and the result is True
    ''' only when the two points agree on X, Y and Z under ProjectionCoordinateCoincidence.AreEqual.
    ''' </summary>
    Private Function ValidatePhysicalProjectedIntersection(ByVal viewId As String,
                                                           ByVal view As ProjectionKind,
                                                           ByVal reference As SourceElementReference,
                                                           ByVal witness As ProjectionAnchorWitness) As Boolean
        ' Structural validity first: view, kind, reference and both arm witnesses must resolve in
        ' this map.
        If Not ValidateProjectedIntersectionAnchor(viewId, view, reference, witness) Then
            Return False
        End If

        Dim anchor = witness.ProjectedIntersection
        Dim firstPoint As ModelPoint3 = Nothing
        Dim secondPoint As ModelPoint3 = Nothing
        If Not TryGetCurrentPhysicalArmPoint(
            viewId,
            view,
            anchor.FirstReference,
            anchor.FirstAnchor,
            firstPoint) OrElse
           Not TryGetCurrentPhysicalArmPoint(
            viewId,
            view,
            anchor.SecondReference,
            anchor.SecondAnchor,
            secondPoint) Then
            Return False
        End If

        Return ProjectionCoordinateCoincidence.AreEqual(firstPoint.X, secondPoint.X) AndAlso
               ProjectionCoordinateCoincidence.AreEqual(firstPoint.Y, secondPoint.Y) AndAlso
               ProjectionCoordinateCoincidence.AreEqual(firstPoint.Z, secondPoint.Z)
    End Function

    ''' <summary>
    ''' Structural check of a projected-intersection witness: the caller's reference must be the
    ''' first arm's reference, the anchor must name this view id and kind, and each arm must resolve
    ''' through TryGetCurrentArmPoint without the physical-elevation requirement. The resolved
    ''' points are not compared here.
    ''' </summary>
    Friend Function ValidateProjectedIntersectionAnchor(
            ByVal viewId As String,
            ByVal view As ProjectionKind,
            ByVal reference As SourceElementReference,
            ByVal witness As ProjectionAnchorWitness) As Boolean
        ProjectionPickViewIdentity.Validate(viewId, view)
        ' Unlike the plan and section validators, a null reference returns False here instead of
        ' throwing.
        If reference Is Nothing OrElse witness Is Nothing OrElse
           witness.Kind <> ProjectionAnchorKind.ProjectedIntersection OrElse
           Not IsAvailableViewIdentity(viewId, view) Then
            Return False
        End If

        Dim anchor = witness.ProjectedIntersection
        If Not String.Equals(anchor.ViewId, viewId, StringComparison.Ordinal) OrElse
           anchor.View <> view OrElse
           Not ProjectionAnnotationValidation.ReferencesEqual(
               reference,
               anchor.FirstReference) Then
            Return False
        End If
        Dim firstPoint As ModelPoint3 = Nothing
        Return TryGetCurrentArmPoint(
            viewId,
            view,
            anchor.FirstReference,
            anchor.FirstAnchor,
            requirePhysicalPlan:=False,
            point:=firstPoint) AndAlso
               TryGetCurrentArmPoint(
            viewId,
            view,
            anchor.SecondReference,
            anchor.SecondAnchor,
            requirePhysicalPlan:=False,
            point:=firstPoint)
    End Function

    Private Function TryGetCurrentPhysicalArmPoint(
            ByVal viewId As String,
            ByVal view As ProjectionKind,
            ByVal reference As SourceElementReference,
            ByVal witness As ProjectionAnchorWitness,
            ByRef point As ModelPoint3) As Boolean
        Return TryGetCurrentArmPoint(
            viewId,
            view,
            reference,
            witness,
            True,
            point)
    End Function

    ''' <summary>
    ''' Resolves one arm of a projected intersection to a world point. A model arm is current when
    ''' some segment in this view has a source trace with the same owner reference, owner revision
    ''' and exact edge endpoints; the witness's own WorldPoint is then returned. A plan arm must
    ''' pass ValidatePlanAnchor, may be required to lie on a physically elevated curve, and returns
    ''' the plan anchor's world point. Other representations always fail.
    ''' </summary>
    Private Function TryGetCurrentArmPoint(
            ByVal viewId As String,
            ByVal view As ProjectionKind,
            ByVal reference As SourceElementReference,
            ByVal witness As ProjectionAnchorWitness,
            ByVal requirePhysicalPlan As Boolean,
            ByRef point As ModelPoint3) As Boolean
        ' Model arms are matched by source trace, not by element identity, so any segment carrying
        ' the same source edge validates the arm.
        If reference.Representation = SourceRepresentation.Model Then
            Dim modelSegment = segmentsValue.Any(
                Function(candidate)
                    Dim trace = candidate.SourceTrace
                    Return String.Equals(
                               candidate.ViewId,
                               viewId,
                               StringComparison.Ordinal) AndAlso
                           candidate.View = view AndAlso
                           trace IsNot Nothing AndAlso
                           ProjectionAnnotationValidation.ReferencesEqual(
                               reference,
                               trace.OwnerReference) AndAlso
                           String.Equals(
                               witness.OwnerSourceRevision,
                               trace.OwnerSourceRevision,
                               StringComparison.Ordinal) AndAlso
                           SamePoint(witness.WorldA, trace.WorldA) AndAlso
                           SamePoint(witness.WorldB, trace.WorldB)
                End Function)
            If Not modelSegment Then
                Return False
            End If
            point = witness.WorldPoint
            Return True
        End If
        If reference.Representation = SourceRepresentation.PlanGeometry AndAlso
           ValidatePlanAnchor(viewId, view, reference, witness) Then
            Dim planAnchor = witness.PlanCurve
            Dim physicalPlan = curvesValue.Any(
                Function(curveValue)
                    Dim rendered = curveValue.RenderedCurve
                    Return String.Equals(
                        curveValue.ViewId,
                        viewId,
                        StringComparison.Ordinal) AndAlso
                           ProjectionAnnotationValidation.ReferencesEqual(
                               curveValue.Reference,
                               reference) AndAlso
                           String.Equals(
                               rendered.PrimitiveKey,
                               planAnchor.PrimitiveKey,
                               StringComparison.Ordinal) AndAlso
                           String.Equals(
                               rendered.FeatureGeometryRevision,
                               planAnchor.FeatureGeometryRevision,
                               StringComparison.Ordinal) AndAlso
                           rendered.HasPhysicalElevation
                End Function)
            ' Without the physical requirement, a plan arm on a flat curve still resolves to the
            ' world point recorded in its witness.
            If requirePhysicalPlan AndAlso Not physicalPlan Then
                Return False
            End If
            point = planAnchor.WorldPoint
            Return True
        End If
        Return False
    End Function

    Friend Function SegmentsFor(ByVal reference As SourceElementReference,
                                ByVal view As ProjectionKind) As IReadOnlyList(Of ProjectionPickSegment)
        If reference Is Nothing Then
            Throw New ArgumentNullException("reference")
        End If
        Return SegmentsFor(reference, ProjectionPickViewIdentity.CanonicalId(view), view)
    End Function

    ''' <summary>
    ''' Returns the segments grouped in the constructor, in input order. An unknown view id, or a
    ''' reference with no segments in that view, yields a fresh empty collection rather than
    ''' Nothing.
    ''' </summary>
    Friend Function SegmentsFor(ByVal reference As SourceElementReference,
                                ByVal viewId As String,
                                ByVal view As ProjectionKind) As IReadOnlyList(Of ProjectionPickSegment)
        If reference Is Nothing Then
            Throw New ArgumentNullException("reference")
        End If
        ProjectionPickViewIdentity.Validate(viewId, view)
        If Not IsAvailableViewIdentity(viewId, view) Then
            Return New ReadOnlyCollection(Of ProjectionPickSegment)(New List(Of ProjectionPickSegment)())
        End If
        Dim result As ReadOnlyCollection(Of ProjectionPickSegment) = Nothing
        If segmentsByReferenceAndView.TryGetValue(
            New ReferenceViewKey(reference, viewId),
            result) Then
            Return result
        End If
        Return New ReadOnlyCollection(Of ProjectionPickSegment)(New List(Of ProjectionPickSegment)())
    End Function

    Friend Function HitTest(ByVal view As ProjectionKind,
                            ByVal axis As SemanticAxis,
                            ByVal paperPoint As PaperPoint2,
                            ByVal tolerancePaperMm As Double,
                            ByVal preferredExtremum As SemanticExtremum) _
                            As IReadOnlyList(Of ProjectionPickCandidate)
        Return HitTest(
            ProjectionPickViewIdentity.CanonicalId(view),
            view,
            axis,
            paperPoint,
            tolerancePaperMm,
            preferredExtremum)
    End Function

    ''' <summary>
    ''' Element-level hit test over model segments only. Each segment whose envelope meets the
    ''' tolerance square is measured exactly; survivors become candidates carrying the paper hit
    ''' point and a suggested extremum of the element along the axis. Only the best candidate per
    ''' element reference is kept.
    ''' </summary>
    Friend Function HitTest(ByVal viewId As String,
                            ByVal view As ProjectionKind,
                            ByVal axis As SemanticAxis,
                            ByVal paperPoint As PaperPoint2,
                            ByVal tolerancePaperMm As Double,
                            ByVal preferredExtremum As SemanticExtremum) _
                            As IReadOnlyList(Of ProjectionPickCandidate)
        ProjectionPickViewIdentity.Validate(viewId, view)
        ContractValidation.ValidateEnum(axis, "axis")
        ContractValidation.ValidateEnum(preferredExtremum, "preferredExtremum")

        ' Some axes do not exist in some views; asking for one is a caller error, not an empty
        ' result.
        If Not ProjectionAnnotationValidation.IsDimensionAxisAvailable(view, axis) Then
            Throw New ArgumentException("Ось недоступна для выбранного вида.", "axis")
        End If
        If paperPoint Is Nothing Then
            Throw New ArgumentNullException("paperPoint")
        End If
        ' A zero tolerance is allowed and accepts only points exactly on a segment; NaN, infinite
        ' or negative values throw.
        If Double.IsNaN(tolerancePaperMm) OrElse
           Double.IsInfinity(tolerancePaperMm) OrElse
           tolerancePaperMm < 0.0 Then
            Throw New ArgumentOutOfRangeException("tolerancePaperMm")
        End If

        Dim candidates = New List(Of ProjectionPickCandidate)()
        If Not IsAvailableViewIdentity(viewId, view) Then
            Return New ReadOnlyCollection(Of ProjectionPickCandidate)(candidates)
        End If

        ' A square of half-width tolerance around the query. It over-covers the circular tolerance
        ' at its corners, so the exact distance test below still filters; the bound helpers keep
        ' the edges finite near the limits of the double range.
        Dim queryBounds = New NetTopologySuite.Geometries.Envelope(
            LowerToleranceBound(paperPoint.X, tolerancePaperMm),
            UpperToleranceBound(paperPoint.X, tolerancePaperMm),
            LowerToleranceBound(paperPoint.Y, tolerancePaperMm),
            UpperToleranceBound(paperPoint.Y, tolerancePaperMm))
        ' Sorting by input position makes the visiting order independent of how the tree packed
        ' its items.
        For Each indexed In segmentIndexesByViewId(viewId).Query(queryBounds).OrderBy(Function(item) item.Order)
            Dim segmentValue = indexed.Segment
            Dim parameter As Double
            ' parameter receives the clamped position of the closest point along the segment, 0 at
            ' PaperA and 1 at PaperB.
            Dim distance = DistanceToSegment(
                paperPoint,
                segmentValue.PaperA,
                segmentValue.PaperB,
                parameter)
            If distance > tolerancePaperMm Then
                Continue For
            End If

            ' The paper parameter is applied to the view coordinates as well, so the semantic
            ' coordinate is taken at the same fraction of the segment as the hit point.
            Dim u = Interpolate(segmentValue.ViewA.U, segmentValue.ViewB.U, parameter)
            Dim v = Interpolate(segmentValue.ViewA.V, segmentValue.ViewB.V, parameter)
            ' SemanticCoordinate picks the view coordinate for the requested model axis; in a Left
            ' view the Y axis is −u, so u = 3 gives −3.
            Dim coordinate = SemanticCoordinate(view, axis, u, v)
            Dim bounds = segmentValue.Element.LocalBounds
            Dim minimum = AxisMinimum(bounds, axis)
            Dim maximum = AxisMaximum(bounds, axis)
            ' The suggested extremum is the element bound nearer to the hit along the axis. With
            ' local bounds 0..10, coordinate 2 gives Minimum, 8 gives Maximum, and 5 is a tie that
            ' returns preferredExtremum.
            Dim extremum = ChooseExtremum(coordinate, minimum, maximum, preferredExtremum)
            Dim hitPoint = New PaperPoint2(
                Interpolate(segmentValue.PaperA.X, segmentValue.PaperB.X, parameter),
                Interpolate(segmentValue.PaperA.Y, segmentValue.PaperB.Y, parameter))
            Dim candidate = New ProjectionPickCandidate(
                Me,
                segmentValue.Element,
                segmentValue.ViewId,
                view,
                axis,
                extremum,
                hitPoint,
                distance,
                segmentValue.IsHidden,
                Nothing)
            ' One candidate per element reference: a later segment of the same element replaces
            ' the kept candidate only if it ranks strictly better by CompareCandidates, for
            ' example at a smaller distance, or visible at equal distance.
            Dim duplicateIndex = candidates.FindIndex(
                Function(item) ProjectionAnnotationValidation.ReferencesEqual(
                    item.Reference,
                    candidate.Reference))
            If duplicateIndex < 0 Then
                candidates.Add(candidate)
            ElseIf CompareCandidates(candidate, candidates(duplicateIndex)) < 0 Then
                candidates(duplicateIndex) = candidate
            End If
        Next

        ' Final order: distance, visible before hidden (False sorts before True), reference,
        ' extremum, then hit X and Y.
        candidates.Sort(AddressOf CompareCandidates)
        Return New ReadOnlyCollection(Of ProjectionPickCandidate)(candidates)
    End Function

    ''' <summary>
    ''' Canonical-view overload with every snap mode enabled.
    ''' </summary>
    Friend Function HitTestExact(ByVal view As ProjectionKind,
                                 ByVal axis As SemanticAxis,
                                 ByVal paperPoint As PaperPoint2,
                                 ByVal tolerancePaperMm As Double,
                                 ByVal preferredExtremum As SemanticExtremum) _
                                 As IReadOnlyList(Of ProjectionPickCandidate)
        Return HitTestExact(
            ProjectionPickViewIdentity.CanonicalId(view),
            view,
            axis,
            paperPoint,
            tolerancePaperMm,
            preferredExtremum,
            ProjectionSnapModes.All)
    End Function

    ''' <summary>
    ''' Canonical-view overload with explicit snap modes.
    ''' </summary>
    Friend Function HitTestExact(ByVal view As ProjectionKind,
                                 ByVal axis As SemanticAxis,
                                 ByVal paperPoint As PaperPoint2,
                                 ByVal tolerancePaperMm As Double,
                                 ByVal preferredExtremum As SemanticExtremum,
                                 ByVal snapModes As ProjectionSnapModes) _
                                 As IReadOnlyList(Of ProjectionPickCandidate)
        Return HitTestExact(
            ProjectionPickViewIdentity.CanonicalId(view),
            view,
            axis,
            paperPoint,
            tolerancePaperMm,
            preferredExtremum,
            snapModes)
    End Function

    ''' <summary>
    ''' Explicit view id with every snap mode enabled.
    ''' </summary>
    Friend Function HitTestExact(ByVal viewId As String,
                                 ByVal view As ProjectionKind,
                                 ByVal axis As SemanticAxis,
                                 ByVal paperPoint As PaperPoint2,
                                 ByVal tolerancePaperMm As Double,
                                 ByVal preferredExtremum As SemanticExtremum) _
                                 As IReadOnlyList(Of ProjectionPickCandidate)
        Return HitTestExact(
            viewId,
            view,
            axis,
            paperPoint,
            tolerancePaperMm,
            preferredExtremum,
            ProjectionSnapModes.All)
    End Function

    ''' <summary>
    ''' Candidates are collected in a fixed order because later stages read earlier results: section
    ''' nodes, midpoints and nearest points; exact points stored on model segments; stored and
    ''' derived points; then, if Nearest is enabled, dynamic model-edge and plan-curve points, which
    ''' skip edges and curves that already have an exact anchor; then projected intersections, which
    ''' remove continuous candidates on their arms. Numerical ties on one curve are pruned before
    ''' the final CompareExactCandidates sort.
    ''' </summary>
    Friend Function HitTestExact(ByVal viewId As String,
                                 ByVal view As ProjectionKind,
                                 ByVal axis As SemanticAxis,
                                 ByVal paperPoint As PaperPoint2,
                                 ByVal tolerancePaperMm As Double,
                                 ByVal preferredExtremum As SemanticExtremum,
                                 ByVal snapModes As ProjectionSnapModes) _
                                 As IReadOnlyList(Of ProjectionPickCandidate)
        ProjectionPickViewIdentity.Validate(viewId, view)
        ContractValidation.ValidateEnum(axis, "axis")
        ContractValidation.ValidateEnum(preferredExtremum, "preferredExtremum")
        ProjectionSnapModeUtility.Validate(snapModes, "snapModes")
        If Not ProjectionAnnotationValidation.IsDimensionAxisAvailable(view, axis) Then
            Throw New ArgumentException("Ось недоступна для выбранного вида.", "axis")
        End If
        If paperPoint Is Nothing Then
            Throw New ArgumentNullException("paperPoint")
        End If
        If Double.IsNaN(tolerancePaperMm) OrElse
           Double.IsInfinity(tolerancePaperMm) OrElse
           tolerancePaperMm < 0.0 Then
            Throw New ArgumentOutOfRangeException("tolerancePaperMm")
        End If

        Dim candidates = New List(Of ProjectionPickCandidate)()
        If Not IsAvailableViewIdentity(viewId, view) Then
            Return New ReadOnlyCollection(Of ProjectionPickCandidate)(candidates)
        End If

        ' Section segments are not spatially indexed; all of them are scanned and filtered by view
        ' id and kind.
        For Each sectionValue In sectionSegmentsValue.Where(
                Function(item) String.Equals(item.Descriptor.ViewId, viewId, StringComparison.Ordinal) AndAlso
                               item.Descriptor.View = view)
            ' Records whether any node or midpoint of this section lies within tolerance. Each new
            ' call sits on the left of OrElse so it runs even when the flag is already True; with
            ' the operands swapped, short-circuiting would skip adding the second endpoint and the
            ' midpoint.
            Dim sectionHasUsableExtent As Boolean = False
            If ProjectionSnapModeUtility.IsEnabled(
                    snapModes,
                    ProjectionSnapKind.Node) Then
                ' Parameters 0 and 1 are the two ends of the section segment.
                sectionHasUsableExtent = AddSectionSnapCandidate(
                    candidates,
                    sectionValue,
                    viewId,
                    view,
                    axis,
                    preferredExtremum,
                    paperPoint,
                    tolerancePaperMm,
                    0.0,
                    ProjectionSnapKind.Node) OrElse
                    sectionHasUsableExtent
                sectionHasUsableExtent = AddSectionSnapCandidate(
                    candidates,
                    sectionValue,
                    viewId,
                    view,
                    axis,
                    preferredExtremum,
                    paperPoint,
                    tolerancePaperMm,
                    1.0,
                    ProjectionSnapKind.Node) OrElse
                    sectionHasUsableExtent
            End If
            If ProjectionSnapModeUtility.IsEnabled(
                    snapModes,
                    ProjectionSnapKind.Midpoint) Then
                sectionHasUsableExtent = AddSectionSnapCandidate(
                    candidates,
                    sectionValue,
                    viewId,
                    view,
                    axis,
                    preferredExtremum,
                    paperPoint,
                    tolerancePaperMm,
                    0.5,
                    ProjectionSnapKind.Midpoint) OrElse
                    sectionHasUsableExtent
            End If
            If ProjectionSnapModeUtility.IsEnabled(
                    snapModes,
                    ProjectionSnapKind.Nearest) AndAlso
               Not sectionHasUsableExtent Then
                ' Nearest on a section is offered only when none of its nodes or midpoint was
                ' close enough. The query is projected onto the paper segment: A (0,0), B (10,0)
                ' and query (4,3) give 0.4; query (−2,1) gives −0.2, clamped to 0; a zero-length
                ' section uses 0.
                Dim segmentDeltaX = sectionValue.PaperB.X - sectionValue.PaperA.X
                Dim segmentDeltaY = sectionValue.PaperB.Y - sectionValue.PaperA.Y
                Dim segmentLengthSquared = segmentDeltaX * segmentDeltaX +
                                           segmentDeltaY * segmentDeltaY
                Dim parameter As Double = 0.0
                If segmentLengthSquared > 0.0 Then
                    parameter = ((paperPoint.X - sectionValue.PaperA.X) * segmentDeltaX +
                                 (paperPoint.Y - sectionValue.PaperA.Y) * segmentDeltaY) /
                                segmentLengthSquared
                End If
                parameter = Math.Max(0.0, Math.Min(1.0, parameter))
                AddSectionSnapCandidate(
                    candidates,
                    sectionValue,
                    viewId,
                    view,
                    axis,
                    preferredExtremum,
                    paperPoint,
                    tolerancePaperMm,
                    parameter,
                    ProjectionSnapKind.Nearest)
            End If
        Next

        ' One query square serves segments, points, dynamic curves and intersections alike.
        Dim queryBounds = New NetTopologySuite.Geometries.Envelope(
            LowerToleranceBound(paperPoint.X, tolerancePaperMm),
            UpperToleranceBound(paperPoint.X, tolerancePaperMm),
            LowerToleranceBound(paperPoint.Y, tolerancePaperMm),
            UpperToleranceBound(paperPoint.Y, tolerancePaperMm))
        ' The query result is reused by AddDynamicModelEdgeCandidates, so both passes see the same
        ' set of segments.
        Dim indexedSegments = segmentIndexesByViewId(viewId).Query(queryBounds)
        For Each indexed In indexedSegments.OrderBy(Function(item) item.Order)
            Dim segmentValue = indexed.Segment
            ' Exact points are tested by their own paper position, not by distance to the segment.
            For Each exactValue In segmentValue.ExactPoints
                Dim snappedDistance = DistanceToPoint(
                    paperPoint,
                    exactValue.ExactPaperPoint)
                If snappedDistance > tolerancePaperMm Then
                    Continue For
                End If
                ' The snap kind is inferred from the witness. When that kind is disabled but
                ' Nearest is enabled, the point is still offered, labelled Nearest; when neither
                ' is enabled it is dropped.
                Dim snapKind = ProjectionSnapModeUtility.Infer(
                    exactValue.Witness,
                    ProjectionPlanCurveSnapKind.None)
                Dim effectiveSnapKind As ProjectionSnapKind
                If ProjectionSnapModeUtility.IsEnabled(snapModes, snapKind) Then
                    effectiveSnapKind = snapKind
                ElseIf ProjectionSnapModeUtility.IsEnabled(
                           snapModes,
                           ProjectionSnapKind.Nearest) Then
                    effectiveSnapKind = ProjectionSnapKind.Nearest
                Else
                    Continue For
                End If
                Dim candidate = New ProjectionPickCandidate(
                    Me,
                    segmentValue.Element,
                    segmentValue.ViewId,
                    view,
                    axis,
                    preferredExtremum,
                    exactValue.ExactPaperPoint,
                    snappedDistance,
                    segmentValue.IsHidden,
                    exactValue.Witness,
                    effectiveSnapKind)
                ' A vertex shared by several segments yields several equal anchors;
                ' SameExactAnchor matches ModelVertex on owner revision and world point only, so
                ' they collapse into one candidate and PreferExactDuplicate decides whose copy
                ' remains.
                Dim duplicateIndex = candidates.FindIndex(
                    Function(item) SameExactAnchor(item, candidate))
                If duplicateIndex < 0 Then
                    candidates.Add(candidate)
                ElseIf PreferExactDuplicate(
                        candidate,
                        candidates(duplicateIndex)) < 0 Then
                    candidates(duplicateIndex) = candidate
                End If
            Next
        Next

        ' Stored and derived points get no Nearest fallback: a point whose inferred kind is
        ' disabled is skipped.
        Dim indexedPoints = pointIndexesByViewId(viewId).Query(queryBounds)
        For Each indexed In indexedPoints.OrderBy(Function(item) item.Order)
            Dim pointValue = indexed.Point
            Dim distance = DistanceToPoint(paperPoint, pointValue.PaperPoint)
            If distance > tolerancePaperMm Then
                Continue For
            End If
            Dim snapKind = ProjectionSnapModeUtility.Infer(
                pointValue.Witness,
                pointValue.PlanCurveSnapKind)
            If Not ProjectionSnapModeUtility.IsEnabled(snapModes, snapKind) Then
                Continue For
            End If
            Dim candidate = New ProjectionPickCandidate(
                Me,
                pointValue,
                axis,
                preferredExtremum,
                distance,
                snapKind)
            Dim duplicateIndex = candidates.FindIndex(
                Function(item) SameExactAnchor(item, candidate))
            If duplicateIndex < 0 Then
                candidates.Add(candidate)
            ElseIf PreferExactDuplicate(
                    candidate,
                    candidates(duplicateIndex)) < 0 Then
                candidates(duplicateIndex) = candidate
            End If
        Next

        ' Dynamic anchors are generated, never retained as records.
        ' Arbitrary model-edge and plan-curve points are ordinary Nearest projections.
        If ProjectionSnapModeUtility.IsEnabled(
               snapModes,
               ProjectionSnapKind.Nearest) Then
            ' Dynamic edge points run after all stored exact points so HasKnownModelCandidate can
            ' see vertices and midpoints of the same edge.
            AddDynamicModelEdgeCandidates(
                candidates,
                indexedSegments,
                viewId,
                view,
                axis,
                paperPoint,
                tolerancePaperMm,
                preferredExtremum)
            ' Dynamic curve points likewise skip curves that already have a non-Nearest plan-curve
            ' candidate from the point stage.
            AddDynamicCurveCandidates(
                candidates,
                viewId,
                view,
                axis,
                paperPoint,
                tolerancePaperMm,
                preferredExtremum,
                queryBounds)
        End If

        If ProjectionSnapModeUtility.IsEnabled(
               snapModes,
               ProjectionSnapKind.Intersection) Then
            ' Intersections come last: they need the finished vertex list to detect redundant
            ' crossings, and they may remove continuous edge and curve points lying on their arms.
            AddProjectedIntersectionCandidates(
                candidates,
                viewId,
                view,
                axis,
                paperPoint,
                tolerancePaperMm,
                preferredExtremum,
                queryBounds)
        End If

        ' Pruned before sorting so only one parameter per curve survives a floating-point tie; the
        ' sort then orders what remains.
        PreferLowerCurveParametersAtNumericalTies(candidates, paperPoint)

        candidates.Sort(AddressOf CompareExactCandidates)
        Return New ReadOnlyCollection(Of ProjectionPickCandidate)(candidates)
    End Function

    ''' <summary>
    ''' Adds one section snap at a segment parameter and reports whether its paper point lies within
    ''' tolerance. The result is True also when the candidate is dropped or replaced as a duplicate
    ''' endpoint, so the caller's flag means something of this section is close, not that something
    ''' was added.
    ''' </summary>
    Private Function AddSectionSnapCandidate(
            ByVal result As IList(Of ProjectionPickCandidate),
            ByVal sectionValue As ProjectionPickSectionSegment,
            ByVal viewId As String,
            ByVal view As ProjectionKind,
            ByVal axis As SemanticAxis,
            ByVal preferredExtremum As SemanticExtremum,
            ByVal query As PaperPoint2,
            ByVal tolerancePaperMm As Double,
            ByVal parameter As Double,
            ByVal snapKind As ProjectionSnapKind) As Boolean
        Dim snapPoint = New PaperPoint2(
            Interpolate(sectionValue.PaperA.X, sectionValue.PaperB.X, parameter),
            Interpolate(sectionValue.PaperA.Y, sectionValue.PaperB.Y, parameter))
        Dim distance = DistanceToPoint(query, snapPoint)
        If distance > tolerancePaperMm Then
            Return False
        End If

        Dim descriptor = sectionValue.Descriptor
        ' Built with the same interpolation that ValidateSectionAnchor repeats, so the witness
        ' validates later against an unchanged map.
        Dim worldPoint = New ModelPoint3(
            Interpolate(descriptor.WorldA.X, descriptor.WorldB.X, parameter),
            Interpolate(descriptor.WorldA.Y, descriptor.WorldB.Y, parameter),
            Interpolate(descriptor.WorldA.Z, descriptor.WorldB.Z, parameter))
        Dim anchor = New ProjectionSectionContourPointAnchorPayload(
            descriptor.ViewId,
            descriptor.View,
            descriptor.SectionCoordinateMetres,
            descriptor.SourceRevision,
            descriptor.ContourIndex,
            descriptor.SegmentIndex,
            descriptor.CanonicalA,
            descriptor.CanonicalB,
            parameter,
            worldPoint)
        ' First cannot come up empty for a section segment accepted by the constructor, which
        ' required an element with the same full reference and revision.
        Dim pickElement = elementsValue.First(
            Function(item)
                Return ProjectionSectionElementOverride.FullReferenceEquals(
                           item.Reference,
                           descriptor.Reference) AndAlso
                       String.Equals(
                           item.SourceRevision,
                           descriptor.SourceRevision,
                           StringComparison.Ordinal)
            End Function)
        ' Section candidates are always visible (IsHidden False) and carry the caller's preferred
        ' extremum unchanged.
        Dim candidate = New ProjectionPickCandidate(
            Me,
            pickElement,
            viewId,
            view,
            axis,
            preferredExtremum,
            snapPoint,
            distance,
            False,
            New ProjectionAnchorWitness(anchor),
            snapKind)

        ' A shared mathematical endpoint has the same world point in both sections.
        ' Keep one public candidate by the deterministic section identity.
        Dim duplicateIndex = SectionEndpointDuplicateIndex(result, candidate)
        If duplicateIndex < 0 Then
            result.Add(candidate)
        ElseIf CompareSectionIdentity(candidate, result(duplicateIndex)) < 0 Then
            result(duplicateIndex) = candidate
        End If
        Return True
    End Function

    ''' <summary>
    ''' Finds an existing section candidate at the same contour endpoint. Only Node and Nearest
    ''' candidates at parameter exactly 0 or 1 qualify, and a match also needs the same snap kind,
    ''' view id, reference, identical paper hit point, contour index, revision and world point. The
    ''' segment index is not compared, since the end of segment 3 and the start of segment 4 of one
    ''' contour are the same vertex.
    ''' </summary>
    Private Shared Function SectionEndpointDuplicateIndex(
            ByVal candidates As IList(Of ProjectionPickCandidate),
            ByVal candidate As ProjectionPickCandidate) As Integer
        If candidate.AnchorWitness Is Nothing OrElse
           candidate.AnchorWitness.Kind <> ProjectionAnchorKind.SectionContourPoint OrElse
           (candidate.SnapKind <> ProjectionSnapKind.Node AndAlso
            candidate.SnapKind <> ProjectionSnapKind.Nearest) Then
            Return -1
        End If
        Dim anchor = candidate.AnchorWitness.SectionContourPoint
        ' Interior section points, midpoints included, never collapse; only exact endpoints can be
        ' shared by adjacent segments.
        If anchor.Parameter <> 0.0 AndAlso anchor.Parameter <> 1.0 Then
            Return -1
        End If
        For order As Integer = 0 To candidates.Count - 1
            Dim existing = candidates(order)
            If existing.SnapKind <> candidate.SnapKind OrElse
               existing.AnchorWitness Is Nothing OrElse
               existing.AnchorWitness.Kind <> ProjectionAnchorKind.SectionContourPoint OrElse
               Not String.Equals(
                   existing.ViewId,
                   candidate.ViewId,
                   StringComparison.Ordinal) OrElse
               Not ProjectionAnnotationValidation.ReferencesEqual(
                   existing.Reference,
                   candidate.Reference) OrElse
               existing.PaperHitPoint.X <> candidate.PaperHitPoint.X OrElse
               existing.PaperHitPoint.Y <> candidate.PaperHitPoint.Y Then
                Continue For
            End If
            Dim existingAnchor = existing.AnchorWitness.SectionContourPoint
            If existingAnchor.Parameter <> 0.0 AndAlso existingAnchor.Parameter <> 1.0 Then
                Continue For
            End If
            If existingAnchor.ContourIndex = anchor.ContourIndex AndAlso
               String.Equals(
                   existingAnchor.SourceRevision,
                   anchor.SourceRevision,
                   StringComparison.Ordinal) AndAlso
               SamePoint(existingAnchor.WorldPoint, anchor.WorldPoint) Then
                Return order
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Orders section candidates by contour index, segment index, then parameter. For segment 3 at
    ''' t = 1 and segment 4 at t = 0 of one contour, segment 3 has the lower index and its candidate
    ''' is kept.
    ''' </summary>
    Private Shared Function CompareSectionIdentity(
            ByVal left As ProjectionPickCandidate,
            ByVal right As ProjectionPickCandidate) As Integer
        Dim leftAnchor = left.AnchorWitness.SectionContourPoint
        Dim rightAnchor = right.AnchorWitness.SectionContourPoint
        Dim comparison = leftAnchor.ContourIndex.CompareTo(rightAnchor.ContourIndex)
        If comparison <> 0 Then
            Return comparison
        End If
        comparison = leftAnchor.SegmentIndex.CompareTo(rightAnchor.SegmentIndex)
        If comparison <> 0 Then
            Return comparison
        End If
        Return leftAnchor.Parameter.CompareTo(rightAnchor.Parameter)
    End Function

    ''' <summary>
    ''' Adds Nearest candidates on traced model edges. For each segment in input order, the closest
    ''' paper point is mapped to the source edge parameter through SourceTAtA and SourceTAtB, and
    ''' only true interior edge points are kept. Segments without a trace, beyond tolerance, or
    ''' whose edge already has an exact vertex or midpoint candidate are skipped.
    ''' </summary>
    Private Sub AddDynamicModelEdgeCandidates(
            ByVal result As IList(Of ProjectionPickCandidate),
            ByVal indexedSegments As IEnumerable(Of IndexedPickSegment),
            ByVal viewId As String,
            ByVal view As ProjectionKind,
            ByVal axis As SemanticAxis,
            ByVal paperPoint As PaperPoint2,
            ByVal tolerancePaperMm As Double,
            ByVal preferredExtremum As SemanticExtremum)
        For Each indexed In indexedSegments.OrderBy(Function(item) item.Order)
            Dim segmentValue = indexed.Segment
            Dim trace = segmentValue.SourceTrace
            If trace Is Nothing Then
                Continue For
            End If

            Dim parameter As Double
            Dim distance = DistanceToSegment(
                paperPoint,
                segmentValue.PaperA,
                segmentValue.PaperB,
                parameter)
            If distance > tolerancePaperMm OrElse
               HasKnownModelCandidate(result, trace) Then
                Continue For
            End If
            ' Example: SourceTAtA 0.2, SourceTAtB 0.6 and paper parameter 0.75 give 0.5, which
            ' CreateModelEdgeWitness classifies as a midpoint, so the check below drops it; paper
            ' parameter 0.25 gives 0.3, a ModelEdgePoint.
            Dim sourceParameter = Interpolate(trace.SourceTAtA, trace.SourceTAtB, parameter)
            Dim witness = CreateModelEdgeWitness(trace, sourceParameter)
            ' A point landing exactly on a vertex or the midpoint is left to the stored exact
            ' points instead of appearing again as Nearest.
            If witness Is Nothing OrElse witness.Kind <> ProjectionAnchorKind.ModelEdgePoint Then
                Continue For
            End If
            Dim hitPoint = New PaperPoint2(
                Interpolate(segmentValue.PaperA.X, segmentValue.PaperB.X, parameter),
                Interpolate(segmentValue.PaperA.Y, segmentValue.PaperB.Y, parameter))
            result.Add(New ProjectionPickCandidate(
                Me,
                segmentValue.Element,
                viewId,
                view,
                axis,
                preferredExtremum,
                hitPoint,
                distance,
                segmentValue.IsHidden,
                witness,
                ProjectionSnapKind.Nearest))
        Next
    End Sub

    ''' <summary>
    ''' True when the list already holds an exact, non-Nearest ModelVertex or ModelEdgeMidpoint for
    ''' this trace's owner reference and revision. A vertex matches either edge end; a midpoint
    ''' needs the same WorldA and WorldB in the same order. Vertices relabelled Nearest by the
    ''' snap-mode fallback do not count.
    ''' </summary>
    Private Shared Function HasKnownModelCandidate(
            ByVal candidates As IEnumerable(Of ProjectionPickCandidate),
            ByVal trace As SupportHiddenLineSourceTrace) As Boolean
        Return candidates.Any(
            Function(item)
                If item.SnapKind = ProjectionSnapKind.Nearest OrElse
                   item.AnchorWitness Is Nothing OrElse
                   (item.AnchorWitness.Kind <> ProjectionAnchorKind.ModelVertex AndAlso
                    item.AnchorWitness.Kind <> ProjectionAnchorKind.ModelEdgeMidpoint) OrElse
                   Not ProjectionAnnotationValidation.ReferencesEqual(
                       item.Reference,
                       trace.OwnerReference) OrElse
                   Not String.Equals(
                       item.AnchorWitness.OwnerSourceRevision,
                       trace.OwnerSourceRevision,
                       StringComparison.Ordinal) Then
                    Return False
                End If
                If item.AnchorWitness.Kind = ProjectionAnchorKind.ModelVertex Then
                    Return SamePoint(item.AnchorWitness.WorldPoint, trace.WorldA) OrElse
                           SamePoint(item.AnchorWitness.WorldPoint, trace.WorldB)
                End If
                Return SamePoint(item.AnchorWitness.WorldA, trace.WorldA) AndAlso
                       SamePoint(item.AnchorWitness.WorldB, trace.WorldB)
            End Function)
    End Function

    ''' <summary>
    ''' Clamps the source parameter to [0, 1] and classifies it by exact equality: 0 or 1 is a
    ''' ModelVertex, exactly 0.5 a ModelEdgeMidpoint, anything else a ModelEdgePoint, so
    ''' 0.5000000001 stays an edge point.
    ''' </summary>
    Private Shared Function CreateModelEdgeWitness(
            ByVal trace As SupportHiddenLineSourceTrace,
            ByVal sourceParameter As Double) As ProjectionAnchorWitness
        sourceParameter = Math.Max(0.0, Math.Min(1.0, sourceParameter))
        Dim kind As ProjectionAnchorKind
        If sourceParameter = 0.0 OrElse sourceParameter = 1.0 Then
            kind = ProjectionAnchorKind.ModelVertex
        ElseIf sourceParameter = 0.5 Then
            kind = ProjectionAnchorKind.ModelEdgeMidpoint
        Else
            kind = ProjectionAnchorKind.ModelEdgePoint
        End If
        Return New ProjectionAnchorWitness(
            kind,
            trace.OwnerSourceRevision,
            trace.WorldA,
            trace.WorldB,
            sourceParameter)
    End Function

    ''' <summary>
    ''' Builds Intersection candidates from pairs of straight arms near the query: traced model
    ''' segments in any view, and in the Top view also straight plan sub-segments from the curve
    ''' index. n arms give n(n − 1)/2 pairs, so four arms mean six tests. Arms are taken in tree
    ''' query order, and whichever arm of a pair comes first supplies the candidate's reference and
    ''' projected view point.
    ''' </summary>
    Private Sub AddProjectedIntersectionCandidates(
            ByVal result As IList(Of ProjectionPickCandidate),
            ByVal viewId As String,
            ByVal view As ProjectionKind,
            ByVal axis As SemanticAxis,
            ByVal paperPoint As PaperPoint2,
            ByVal tolerancePaperMm As Double,
            ByVal preferredExtremum As SemanticExtremum,
            ByVal queryBounds As NetTopologySuite.Geometries.Envelope)
        Dim arms = New List(Of StraightPickArm)()
        For Each indexed In segmentIndexesByViewId(viewId).Query(queryBounds)
            Dim segmentValue = indexed.Segment
            If segmentValue.SourceTrace IsNot Nothing Then
                arms.Add(StraightPickArm.FromModel(segmentValue))
            End If
        Next
        If view = ProjectionKind.Top Then
            For Each indexed In curveIndexesByViewId(viewId).Query(queryBounds)
                If TypeOf indexed.Segment.LocalPrimitive Is ProjectionPlanLocalLine Then
                    arms.Add(StraightPickArm.FromPlan(indexed.Curve, indexed.Segment))
                End If
            Next
        End If
        For first As Integer = 0 To arms.Count - 2
            For second As Integer = first + 1 To arms.Count - 1
                Dim firstArm = arms(first)
                Dim secondArm = arms(second)
                ' Two pieces of one source edge, or two sub-segments of one plan primitive, meet
                ' only at a shared end; such pairs are not treated as crossings.
                If firstArm.SameSourceArm(secondArm) Then
                    Continue For
                End If
                Dim firstParameter As Double
                Dim secondParameter As Double
                Dim hit As PaperPoint2 = Nothing
                If Not TryIntersectSegments(
                        firstArm.PaperA,
                        firstArm.PaperB,
                        secondArm.PaperA,
                        secondArm.PaperB,
                        firstParameter,
                        secondParameter,
                        hit) Then
                    Continue For
                End If
                Dim distance = DistanceToPoint(paperPoint, hit)
                ' The crossing itself, not the arms, must lie within tolerance of the query.
                If distance > tolerancePaperMm Then
                    Continue For
                End If
                ' Each arm turns its own paper parameter into a witness; a plan arm whose curve
                ' fails to evaluate returns Nothing and the pair is skipped.
                Dim firstWitness = firstArm.CreateWitness(firstParameter)
                Dim secondWitness = secondArm.CreateWitness(secondParameter)
                If firstWitness Is Nothing OrElse secondWitness Is Nothing OrElse
                   IsRedundantSameOwnerVertexIntersection(
                       result,
                       firstArm.Reference,
                       firstWitness,
                       secondArm.Reference,
                       secondWitness) Then
                    Continue For
                End If
                ' The projected view point comes from the first arm's view coordinates at its
                ' parameter.
                Dim projected = New ViewPoint2(
                    Interpolate(firstArm.ViewA.U, firstArm.ViewB.U, firstParameter),
                    Interpolate(firstArm.ViewA.V, firstArm.ViewB.V, firstParameter))
                Dim intersectionValue As ProjectionProjectedIntersectionAnchorPayload
                Dim witness As ProjectionAnchorWitness
                ' The payload constructor applies its own rules; a pair it rejects with
                ' ArgumentException is skipped rather than reported.
                Try
                    intersectionValue = New ProjectionProjectedIntersectionAnchorPayload(
                        viewId,
                        view,
                        firstArm.Reference,
                        firstWitness,
                        secondArm.Reference,
                        secondWitness,
                        projected)
                Catch ex As ArgumentException
                    Continue For
                End Try
                witness = New ProjectionAnchorWitness(intersectionValue)
                ' The crossing counts as hidden if either arm is hidden.
                Dim candidate = New ProjectionPickCandidate(
                    Me,
                    intersectionValue.FirstReference,
                    viewId,
                    view,
                    axis,
                    preferredExtremum,
                    hit,
                    distance,
                    firstArm.IsHidden OrElse secondArm.IsHidden,
                    witness,
                    ProjectionSnapKind.Intersection)
                ' An identical anchor already present (same references, arm witnesses and
                ' projected point) means this crossing was produced before; the earlier one stays.
                If result.Any(Function(item) SameExactAnchor(item, candidate)) Then
                    Continue For
                End If
                ' Continuous candidates on either arm are removed before the crossing is added, so
                ' the crossing takes their place.
                SuppressContinuousArmCandidates(
                    result,
                    candidate,
                    firstArm,
                    secondArm)
                result.Add(candidate)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Applies only to two Model-representation arms with equal references whose witness world
    ''' points are exactly equal; any other pair is never redundant.
    ''' </summary>
    Private Shared Function IsRedundantSameOwnerVertexIntersection(
            ByVal candidates As IEnumerable(Of ProjectionPickCandidate),
            ByVal firstReference As SourceElementReference,
            ByVal firstWitness As ProjectionAnchorWitness,
            ByVal secondReference As SourceElementReference,
            ByVal secondWitness As ProjectionAnchorWitness) As Boolean
        If firstReference.Representation <> SourceRepresentation.Model OrElse
           secondReference.Representation <> SourceRepresentation.Model OrElse
           Not ProjectionAnnotationValidation.ReferencesEqual(
               firstReference,
               secondReference) OrElse
           Not SamePoint(firstWitness.WorldPoint, secondWitness.WorldPoint) Then
            Return False
        End If

        ' A projected exact straight intersection is derived.  A pure double equality of
        ' two nearly independent continuations is not sufficient to treat it as redundant.
        ' Suppress it only when the same source owner already has a direct exact
        ' ModelVertex candidate; otherwise the arm relationship is a
        ' genuine exact inference and must not be discarded by numerical proximity.
        Return candidates.Any(
            Function(candidate)
                Return candidate.SnapKind = ProjectionSnapKind.Node AndAlso
                       candidate.AnchorWitness IsNot Nothing AndAlso
                       candidate.AnchorWitness.Kind = ProjectionAnchorKind.ModelVertex AndAlso
                       ProjectionAnnotationValidation.ReferencesEqual(
                           candidate.Reference,
                           firstReference) AndAlso
                       String.Equals(
                           candidate.AnchorWitness.OwnerSourceRevision,
                           firstWitness.OwnerSourceRevision,
                           StringComparison.Ordinal) AndAlso
                       SamePoint(candidate.AnchorWitness.WorldPoint, firstWitness.WorldPoint)
            End Function)
    End Function

    ''' <summary>
    ''' Removes candidates lying along either arm before an intersection is added; iterates over a
    ''' snapshot because the list is modified inside the loop.
    ''' </summary>
    Private Shared Sub SuppressContinuousArmCandidates(
            ByVal candidates As IList(Of ProjectionPickCandidate),
            ByVal intersection As ProjectionPickCandidate,
            ByVal first As StraightPickArm,
            ByVal second As StraightPickArm)
        For Each candidate In candidates.ToArray()
            ' A visible projected corner must not be displaced by a hidden crossing of the
            ' same two continuous lines that pass beneath it.  A hidden crossing, by
            ' contrast, has no anchor independent of those hidden lines and deliberately
            ' takes exact precedence over hidden endpoint/midpoint/nearest fallbacks.
            If intersection.IsHidden AndAlso Not candidate.IsHidden Then
                Continue For
            End If
            If Not IsContinuousCandidateOnArm(candidate, first) AndAlso
               Not IsContinuousCandidateOnArm(candidate, second) Then
                Continue For
            End If
            ' Ordinary finite exact points such as ModelVertex, ModelEdgeMidpoint,
            ' CircleCenter and plan-curve endpoints/midpoints are independent anchors,
            ' even when their witness owner also owns a straight line.  They must survive
            ' a projected line/line crossing; only ModelEdgePoint and nearest
            ' plan-curve candidates are derived along the whole continuous arm.
            candidates.Remove(candidate)
        Next
    End Sub

    ''' <summary>
    ''' A candidate is continuous on an arm when it has the arm's reference and was derived along
    ''' the whole line: for model arms a ModelEdgePoint on the same edge and owner revision; for
    ''' plan arms a PlanCurvePoint with the Nearest plan snap kind on the same primitive key and
    ''' revision, which includes the segment-centre points AddCurveKnownPoints derives with that
    ''' kind.
    ''' </summary>
    Private Shared Function IsContinuousCandidateOnArm(
            ByVal candidate As ProjectionPickCandidate,
            ByVal arm As StraightPickArm) As Boolean
        If candidate.AnchorWitness Is Nothing OrElse
           Not ProjectionAnnotationValidation.ReferencesEqual(
               candidate.Reference,
               arm.Reference) Then
            Return False
        End If
        If arm.ModelTrace IsNot Nothing Then
            Return candidate.AnchorWitness.Kind = ProjectionAnchorKind.ModelEdgePoint AndAlso
                   String.Equals(
                       candidate.AnchorWitness.OwnerSourceRevision,
                       arm.ModelTrace.OwnerSourceRevision,
                       StringComparison.Ordinal) AndAlso
                   SamePoint(candidate.AnchorWitness.WorldA, arm.ModelTrace.WorldA) AndAlso
                   SamePoint(candidate.AnchorWitness.WorldB, arm.ModelTrace.WorldB)
        End If
        Return candidate.AnchorWitness.Kind = ProjectionAnchorKind.PlanCurvePoint AndAlso
               candidate.PlanCurveSnapKind = ProjectionPlanCurveSnapKind.Nearest AndAlso
               String.Equals(
                   candidate.AnchorWitness.PlanCurve.PrimitiveKey,
                   arm.PlanCurve.RenderedCurve.PrimitiveKey,
                   StringComparison.Ordinal) AndAlso
               String.Equals(
                   candidate.AnchorWitness.PlanCurve.FeatureGeometryRevision,
                   arm.PlanCurve.RenderedCurve.FeatureGeometryRevision,
                   StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Intersects two closed paper segments with 2D cross products. The denominator is zero for
    ''' parallel arms and is rejected below a tolerance scaled by the square of the larger L1 arm
    ''' length (at least 1), so nearly parallel arms give no crossing. Example: (0,0)–(2,0) against
    ''' (1,−1)–(1,1) gives denominator 4, both parameters 0.5 and hit (1,0).
    ''' </summary>
    Private Shared Function TryIntersectSegments(
            ByVal firstA As PaperPoint2,
            ByVal firstB As PaperPoint2,
            ByVal secondA As PaperPoint2,
            ByVal secondB As PaperPoint2,
            ByRef firstParameter As Double,
            ByRef secondParameter As Double,
            ByRef hit As PaperPoint2) As Boolean
        Dim firstDeltaX = firstB.X - firstA.X
        Dim firstDeltaY = firstB.Y - firstA.Y
        Dim secondDeltaX = secondB.X - secondA.X
        Dim secondDeltaY = secondB.Y - secondA.Y
        Dim denominator = firstDeltaX * secondDeltaY - firstDeltaY * secondDeltaX
        ' Example: arms with L1 lengths 20 and 8 use scale 20, so any denominator up to 400 times
        ' the tolerance counts as parallel.
        Dim scale = Math.Max(
            1.0,
            Math.Max(
                Math.Abs(firstDeltaX) + Math.Abs(firstDeltaY),
                Math.Abs(secondDeltaX) + Math.Abs(secondDeltaY)))
        If Math.Abs(denominator) <= ExactNumericalPaperTolerance * scale * scale Then
            Return False
        End If
        Dim deltaStartX = secondA.X - firstA.X
        Dim deltaStartY = secondA.Y - firstA.Y
        ' These solve firstA + t1·d1 = secondA + t2·d2 by crossing both sides with d2 and with d1
        ' respectively.
        firstParameter = (deltaStartX * secondDeltaY - deltaStartY * secondDeltaX) / denominator
        secondParameter = (deltaStartX * firstDeltaY - deltaStartY * firstDeltaX) / denominator
        ' Parameters outside [0, 1] mean the infinite lines meet beyond a segment; exact endpoints
        ' (0 or 1) still count as hits.
        If firstParameter < 0.0 OrElse firstParameter > 1.0 OrElse
           secondParameter < 0.0 OrElse secondParameter > 1.0 Then
            Return False
        End If
        ' The hit point is computed from the first segment only.
        hit = New PaperPoint2(
            Interpolate(firstA.X, firstB.X, firstParameter),
            Interpolate(firstA.Y, firstB.Y, firstParameter))
        Return True
    End Function

    ''' <summary>
    ''' Adds at most one Nearest plan-curve candidate per curve near the query. Each indexed
    ''' sub-segment yields its own closest point; hits within tolerance are grouped by curve, and
    ''' the group keeps the lowest parameter among hits tied with the minimum distance up to
    ''' NumericalDistanceTolerance, then the lowest source segment index. The result is a transient
    ''' ProjectionPickPoint with a Parameter-role witness.
    ''' </summary>
    Private Sub AddDynamicCurveCandidates(
            ByVal result As IList(Of ProjectionPickCandidate),
            ByVal viewId As String,
            ByVal view As ProjectionKind,
            ByVal axis As SemanticAxis,
            ByVal paperPoint As PaperPoint2,
            ByVal tolerancePaperMm As Double,
            ByVal preferredExtremum As SemanticExtremum,
            ByVal queryBounds As NetTopologySuite.Geometries.Envelope)
        Dim nearestHitsByCurve = New Dictionary(Of ProjectionPickCurve, List(Of CurveHit))()
        Dim indexedCurves = curveIndexesByViewId(viewId).Query(queryBounds)
        For Each indexed In indexedCurves
            ' A curve already represented by an exact endpoint, midpoint or vertex candidate in
            ' this view gets no Nearest point at all, even when the query is closer to another
            ' part of it.
            If HasKnownCurveCandidate(result, indexed.Curve, tolerancePaperMm) Then
                Continue For
            End If
            Dim nearestHit = NearestCurveHit(indexed, paperPoint)
            If nearestHit Is Nothing OrElse nearestHit.Distance > tolerancePaperMm Then
                Continue For
            End If
            Dim bucket As List(Of CurveHit) = Nothing
            If Not nearestHitsByCurve.TryGetValue(indexed.Curve, bucket) Then
                bucket = New List(Of CurveHit)()
                nearestHitsByCurve.Add(indexed.Curve, bucket)
            End If
            bucket.Add(nearestHit)
        Next

        For Each entry In nearestHitsByCurve
            ' Равноудалённые значения могут иметь численно одинаковую проекцию, но
            ' являются разными параметрами кривой. Единственный детерминированный
            ' результат должен сохранить наименьший параметр; сортировка списка не
            ' заменяет явный тай-брейк.
            Dim nearest = entry.Value.
                Where(Function(hit) hit.Distance <= entry.Value.Min(Function(item) item.Distance) +
                                     NumericalDistanceTolerance(paperPoint, hit.PaperPoint)).
                OrderBy(Function(hit) hit.Parameter).
                ThenBy(Function(hit) hit.SourceSegmentIndex).
                First()
            Dim renderedCurve = entry.Key.RenderedCurve
            Dim anchor = New ProjectionPlanCurvePointAnchorPayload(
                renderedCurve.PrimitiveKey,
                renderedCurve.FeatureGeometryRevision,
                ProjectionPlanCurvePointRole.Parameter,
                nearest.Parameter,
                nearest.WorldPoint)
            Dim pointValue = New ProjectionPickPoint(
                entry.Key.Reference,
                entry.Key.ViewId,
                entry.Key.View,
                nearest.PaperPoint,
                New ProjectionAnchorWitness(anchor),
                ProjectionPlanCurveSnapKind.Nearest)
            ' Added directly; each curve contributes at most one candidate from this pass.
            result.Add(New ProjectionPickCandidate(
                Me,
                pointValue,
                axis,
                preferredExtremum,
                nearest.Distance))
        Next
    End Sub

    ''' <summary>
    ''' True when an exact, non-Nearest plan-curve candidate in the same view for the same
    ''' reference, primitive key and geometry revision is already in the list.
    ''' </summary>
    Private Shared Function HasKnownCurveCandidate(
            ByVal candidates As IEnumerable(Of ProjectionPickCandidate),
            ByVal curveValue As ProjectionPickCurve,
            ByVal tolerancePaperMm As Double) As Boolean
        Return candidates.Any(
            Function(item)
                Return item.SnapKind <> ProjectionSnapKind.Nearest AndAlso
                       item.DistancePaperMm <= tolerancePaperMm AndAlso
                       item.AnchorWitness IsNot Nothing AndAlso
                       item.AnchorWitness.Kind = ProjectionAnchorKind.PlanCurvePoint AndAlso
                       String.Equals(
                           item.ViewId,
                           curveValue.ViewId,
                           StringComparison.Ordinal) AndAlso
                       ProjectionAnnotationValidation.ReferencesEqual(
                           item.Reference,
                           curveValue.Reference) AndAlso
                       String.Equals(
                           item.AnchorWitness.PlanCurve.PrimitiveKey,
                           curveValue.RenderedCurve.PrimitiveKey,
                           StringComparison.Ordinal) AndAlso
                       String.Equals(
                           item.AnchorWitness.PlanCurve.FeatureGeometryRevision,
                           curveValue.RenderedCurve.FeatureGeometryRevision,
                           StringComparison.Ordinal)
            End Function)
    End Function

    ''' <summary>
    ''' Groups plan-curve candidates by CurveIdentity. Within a group, candidates whose distance is
    ''' within NumericalDistanceTolerance of the group minimum are tied, and only the one with the
    ''' smallest parameter, then smallest PlanCurveSnapKind, survives. Example: candidates at 1.0 mm
    ''' and 1.0 mm + 1e-15 with parameters 0.7 and 0.2 leave only 0.2. Candidates farther away are
    ''' untouched.
    ''' </summary>
    Private Shared Sub PreferLowerCurveParametersAtNumericalTies(
            ByVal candidates As IList(Of ProjectionPickCandidate),
            ByVal query As PaperPoint2)
        For Each group In candidates.
                Where(Function(item)
                          Return item.AnchorWitness IsNot Nothing AndAlso
                                 item.AnchorWitness.Kind = ProjectionAnchorKind.PlanCurvePoint
                      End Function).
                GroupBy(Function(item) CurveIdentity(item))
            Dim values = group.ToArray()
            If values.Length < 2 Then
                Continue For
            End If
            Dim bestDistance = values.Min(Function(item) item.DistancePaperMm)
            Dim tying = values.
                Where(Function(item) item.DistancePaperMm <= bestDistance +
                                      NumericalDistanceTolerance(query, item.PaperHitPoint)).
                ToArray()
            ' A lone candidate on a curve, or a single one at the minimum distance, needs no
            ' pruning.
            If tying.Length < 2 Then
                Continue For
            End If
            ' Early cancellation terms change the floating-point value of distinct
            ' parameters. Keep the smallest parameter, then the first snap kind.
            Dim selected = tying.
                OrderBy(Function(item) item.AnchorWitness.PlanCurve.Parameter).
                ThenBy(Function(item) item.PlanCurveSnapKind).
                First()
            For Each candidate In tying
                If Not ReferenceEquals(candidate, selected) Then
                    candidates.Remove(candidate)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Grouping key for PreferLowerCurveParametersAtNumericalTies: the reference fields, view id
    ''' and kind, primitive key and geometry revision joined with a null character as separator. A
    ''' missing support-axis id becomes an empty string.
    ''' </summary>
    Private Shared Function CurveIdentity(
            ByVal candidate As ProjectionPickCandidate) As String
        Dim witness = candidate.AnchorWitness.PlanCurve
        Dim reference = candidate.Reference
        Return String.Join(
            vbNullChar,
            New String() {
                reference.Scope.BridgeId,
                If(reference.Scope.SupportAxisRawId, String.Empty),
                reference.RawElementId,
                reference.SemanticKey,
                reference.LogicalKind,
                CInt(reference.Representation).ToString(),
                candidate.ViewId,
                CInt(candidate.View).ToString(),
                witness.PrimitiveKey,
                witness.FeatureGeometryRevision})
    End Function

    ''' <summary>
    ''' Closest point of one indexed sub-segment to the query. The query is mapped from paper to
    ''' plan-local units by inverting origin + local·(1000 / ScaleDenominator): with denominator 100
    ''' the scale is 10 paper units per local unit, so query X 35 with origin X 5 gives u = 3. The
    ''' local parameter is mapped into the curve range of the sub-segment, evaluated on the source
    ''' primitive, and re-projected to paper to measure the distance.
    ''' </summary>
    Private Shared Function NearestCurveHit(
            ByVal indexed As IndexedPickCurveSegment,
            ByVal query As PaperPoint2) As CurveHit
        Dim curveValue = indexed.Curve
        Dim segmentValue = indexed.Segment
        Dim scale = 1000.0 / curveValue.ScaleDenominator
        Dim queryU = (query.X - curveValue.PaperOrigin.X) / scale
        Dim queryV = (query.Y - curveValue.PaperOrigin.Y) / scale
        Dim localParameter As Double
        Dim line = TryCast(segmentValue.LocalPrimitive, ProjectionPlanLocalLine)
        If line IsNot Nothing Then
            localParameter = NearestLineParameter(line, queryU, queryV)
        Else
            Dim conic = TryCast(segmentValue.LocalPrimitive, ProjectionPlanLocalConic)
            ' Only lines and circular conics reach the curve index, so any other primitive yields
            ' no hit.
            If Not CircularConic(conic) Then
                Return Nothing
            End If
            localParameter = NearestCircularParameter(conic, queryU, queryV)
        End If

        ' Linear map from the sub-segment's local 0..1 into the curve's own parameter; a
        ' sub-segment spanning 0.25..0.5 with local 0.4 gives 0.35.
        Dim parameter = segmentValue.StartParameter +
                        localParameter * (segmentValue.EndParameter - segmentValue.StartParameter)
        ' On a closed polyline or a full circle, parameter 1 is the same point as 0; it is
        ' reported as 0 so the seam has one parameter and matches the derived point at 0.
        If parameter = 1.0 Then
            Dim polyline = TryCast(curveValue.RenderedCurve.SourcePrimitive, ProjectionPlanPolylinePrimitive)
            If (polyline IsNot Nothing AndAlso polyline.Closed) OrElse
               (TypeOf segmentValue.LocalPrimitive Is ProjectionPlanLocalConic AndAlso
                Math.Abs(CType(segmentValue.LocalPrimitive, ProjectionPlanLocalConic).SweepAngleRadians) = 2.0 * Math.PI) Then
                parameter = 0.0
            End If
        End If
        Dim worldPoint As ModelPoint3
        Dim paperPoint As PaperPoint2
        ' Evaluation errors drop this sub-segment instead of failing the whole query.
        Try
            worldPoint = ProjectionPlanCurveGeometry.Evaluate(
                curveValue.RenderedCurve.SourcePrimitive, parameter)
            paperPoint = CurvePaperPoint(curveValue, worldPoint)
        Catch ex As ArgumentException
            Return Nothing
        Catch ex As InvalidOperationException
            Return Nothing
        Catch ex As OverflowException
            Return Nothing
        End Try
        ' The distance is measured to the re-evaluated paper point, not to the local foot point,
        ' so it reflects the curve as the source primitive defines it.
        Return New CurveHit(
            parameter,
            indexed.Segment.SourceSegmentIndex,
            worldPoint,
            paperPoint,
            DistanceToPoint(query, paperPoint))
    End Function

    ''' <summary>
    ''' Clamped parameter of the closest point on a local line. The finite path divides the
    ''' direction and the start offset each by their own largest component before the dot product,
    ''' then rescales by startScale / scale, giving t = (s·d)/(d·d) without squaring extreme
    ''' magnitudes. Example: A (0,0), B (4,0), query (1,3): unit direction (1,0), start scale 3,
    ''' normalised dot 1/3, ratio 3/4, t = 0.25.
    ''' </summary>
    Private Shared Function NearestLineParameter(ByVal line As ProjectionPlanLocalLine,
                                                 ByVal queryU As Double,
                                                 ByVal queryV As Double) As Double
        Dim deltaU = line.B.U - line.A.U
        Dim deltaV = line.B.V - line.A.V
        Dim startU = queryU - line.A.U
        Dim startV = queryV - line.A.V
        If Not Double.IsNaN(deltaU) AndAlso Not Double.IsInfinity(deltaU) AndAlso
           Not Double.IsNaN(deltaV) AndAlso Not Double.IsInfinity(deltaV) AndAlso
           Not Double.IsNaN(startU) AndAlso Not Double.IsInfinity(startU) AndAlso
           Not Double.IsNaN(startV) AndAlso Not Double.IsInfinity(startV) Then
            ' Normalise before squaring. Subnormal arms and extreme cursor
            ' coordinates differ by huge powers of two, but the dimensionless
            ' projection of the same physical range is unchanged.
            Dim scale = Math.Max(Math.Abs(deltaU), Math.Abs(deltaV))
            If scale = 0.0 Then
                ' Zero-length line: every query projects onto A.
                Return 0.0
            End If
            Dim unitDeltaU = deltaU / scale
            Dim unitDeltaV = deltaV / scale
            Dim lengthSquared = unitDeltaU * unitDeltaU + unitDeltaV * unitDeltaV
            Dim startScale = Math.Max(Math.Abs(startU), Math.Abs(startV))
            If startScale = 0.0 Then
                ' The query sits exactly on A.
                Return 0.0
            End If
            Dim normalizedParameter =
                ((startU / startScale) * unitDeltaU +
                 (startV / startScale) * unitDeltaV) / lengthSquared
            Dim pointRatio = startScale / scale
            ' The query is so far from A relative to the line's length that the ratio overflows;
            ' only the sign of the projection remains, choosing the nearer end.
            If Double.IsInfinity(pointRatio) Then
                Return If(normalizedParameter > 0.0, 1.0, 0.0)
            End If
            Dim parameter = normalizedParameter * pointRatio
            Return Math.Max(0.0, Math.Min(1.0, parameter))
        End If

        ' Fallback when a difference overflowed to infinity or became NaN: every coordinate is
        ' divided by the largest magnitude first, so differences stay within ±2. An infinite or
        ' all-zero magnitude gives 0.
        Dim maximumCoordinate = Math.Max(
            Math.Max(Math.Abs(line.A.U), Math.Abs(line.A.V)),
            Math.Max(
                Math.Max(Math.Abs(line.B.U), Math.Abs(line.B.V)),
                Math.Max(Math.Abs(queryU), Math.Abs(queryV))))
        If maximumCoordinate = 0.0 OrElse Double.IsInfinity(maximumCoordinate) Then
            Return 0.0
        End If
        Dim scaledOriginU = line.A.U / maximumCoordinate
        Dim scaledOriginV = line.A.V / maximumCoordinate
        deltaU = line.B.U / maximumCoordinate - scaledOriginU
        deltaV = line.B.V / maximumCoordinate - scaledOriginV
        Dim scaledLength = deltaU * deltaU + deltaV * deltaV
        If scaledLength <= 0.0 OrElse Double.IsInfinity(scaledLength) Then
            Return 0.0
        End If
        Dim parameterValue =
            (((queryU / maximumCoordinate) - scaledOriginU) * deltaU +
             ((queryV / maximumCoordinate) - scaledOriginV) * deltaV) /
            scaledLength
        Return Math.Max(0.0, Math.Min(1.0, parameterValue))
    End Function

    ''' <summary>
    ''' Clamped curve parameter of the closest point on a circular arc. The query offset from the
    ''' centre, scaled by its own largest component, is projected onto the normalised U and V axes,
    ''' and atan2 gives its angle. The offset from the start angle is measured in the sweep
    ''' direction; inside the sweep it becomes offset / |sweep|, outside it snaps to the angularly
    ''' nearer end.
    ''' </summary>
    Private Shared Function NearestCircularParameter(ByVal conic As ProjectionPlanLocalConic,
                                                     ByVal queryU As Double,
                                                     ByVal queryV As Double) As Double
        ' The plan-local radii vectors are identical up to floating-point rounding, but
        ' a rotated circle can differ by larger rounding than a distance tolerance.
        ' Use scaled computations to preserve the angle for very small and large radii;
        ' otherwise close sweep-end tests can select the wrong branch of the circle.
        Dim radiusScaleU = StableLength(conic.U.U, conic.U.V)
        Dim radiusScaleV = StableLength(conic.V.U, conic.V.V)
        ' CircularConic has already rejected zero and infinite radii, so these divisions are
        ' finite.
        Dim firstUnitU = conic.U.U / radiusScaleU
        Dim firstUnitV = conic.U.V / radiusScaleU
        Dim secondUnitU = conic.V.U / radiusScaleV
        Dim secondUnitV = conic.V.V / radiusScaleV
        Dim centerDeltaU = queryU - conic.Center.U
        Dim centerDeltaV = queryV - conic.Center.V
        Dim pointScale = Math.Max(Math.Abs(centerDeltaU), Math.Abs(centerDeltaV))
        ' A query at the centre has no direction; the arc start is returned.
        If pointScale = 0.0 Then
            Return 0.0
        End If
        ' localU is the component along V and localX the one along U, so the angle is measured
        ' from the U axis toward V.
        Dim localU = (centerDeltaU / pointScale) * secondUnitU +
                     (centerDeltaV / pointScale) * secondUnitV
        Dim localX = (centerDeltaU / pointScale) * firstUnitU +
                     (centerDeltaV / pointScale) * firstUnitV
        Dim angle = Math.Atan2(localU, localX)
        Dim sweep = conic.SweepAngleRadians
        Dim angleOffset As Double
        ' Example with start 0 and sweep −π/2: a query at angle −π/4 has offset
        ' PositiveAngleDelta(−π/4, 0) = π/4 and parameter 0.5.
        If sweep > 0.0 Then
            angleOffset = PositiveAngleDelta(conic.StartAngleRadians, angle)
        Else
            angleOffset = PositiveAngleDelta(angle, conic.StartAngleRadians)
        End If
        Dim fullSweep = Math.Abs(sweep)

        ' A full circle has no outside region; an offset of exactly 2π is the start again and maps
        ' to 0.
        If fullSweep = 2.0 * Math.PI Then
            Return If(angleOffset = fullSweep, 0.0, angleOffset / fullSweep)
        End If
        If angleOffset <= fullSweep Then
            Return angleOffset / fullSweep
        End If

        ' Outside a partial arc the nearer end wins. With start 0 and sweep π/2, a query at π has
        ' start distance π and end distance π/2, giving 1; a query at −π/2 has start distance π/2
        ' and end distance π, giving 0.
        Dim startDistance = AngularDistance(angle, conic.StartAngleRadians)
        Dim endAngle = conic.StartAngleRadians + sweep
        Dim endDistance = AngularDistance(angle, endAngle)
        Return If(startDistance <= endDistance, 0.0, 1.0)
    End Function

    ''' <summary>
    ''' Counter-clockwise angle from first to second. VB Mod keeps the dividend's sign, so negatives
    ''' are shifted up: first 3π/2 and second 0 give −3π/2, then π/2. A tiny negative remainder can
    ''' round up to exactly 2π, which NearestCircularParameter maps back to 0 for full circles.
    ''' </summary>
    Private Shared Function PositiveAngleDelta(ByVal first As Double,
                                               ByVal second As Double) As Double
        Dim delta = (second - first) Mod (2.0 * Math.PI)
        If delta < 0.0 Then
            delta += 2.0 * Math.PI
        End If
        Return delta
    End Function

    ''' <summary>
    ''' Shorter angular distance either way round, between 0 and π.
    ''' </summary>
    Private Shared Function AngularDistance(ByVal first As Double,
                                            ByVal second As Double) As Double
        Dim delta = PositiveAngleDelta(first, second)
        Return Math.Min(delta, 2.0 * Math.PI - delta)
    End Function

    ''' <summary>
    ''' Absolute tie tolerance for distances near these two points: the shared relative tolerance
    ''' times the largest coordinate magnitude of either point, never less than the tolerance
    ''' itself.
    ''' </summary>
    Private Shared Function NumericalDistanceTolerance(
            ByVal query As PaperPoint2,
            ByVal candidate As PaperPoint2) As Double
        Return ExactNumericalPaperTolerance * Math.Max(
            1.0,
            Math.Max(
                Math.Max(Math.Abs(query.X), Math.Abs(query.Y)),
                Math.Max(Math.Abs(candidate.X), Math.Abs(candidate.Y))))
    End Function

    ''' <summary>
    ''' Envelope of a segment widened to its exact points, so an exact point off the drawn line
    ''' stays reachable through the index.
    ''' </summary>
    Private Shared Function PaperBounds(
            ByVal segmentValue As ProjectionPickSegment) As NetTopologySuite.Geometries.Envelope
        Dim minimumX = Math.Min(segmentValue.PaperA.X, segmentValue.PaperB.X)
        Dim maximumX = Math.Max(segmentValue.PaperA.X, segmentValue.PaperB.X)
        Dim minimumY = Math.Min(segmentValue.PaperA.Y, segmentValue.PaperB.Y)
        Dim maximumY = Math.Max(segmentValue.PaperA.Y, segmentValue.PaperB.Y)
        For Each exactValue In segmentValue.ExactPoints
            minimumX = Math.Min(minimumX, exactValue.ExactPaperPoint.X)
            maximumX = Math.Max(maximumX, exactValue.ExactPaperPoint.X)
            minimumY = Math.Min(minimumY, exactValue.ExactPaperPoint.Y)
            maximumY = Math.Max(maximumY, exactValue.ExactPaperPoint.Y)
        Next
        Return New NetTopologySuite.Geometries.Envelope(
            minimumX,
            maximumX,
            minimumY,
            maximumY)
    End Function

    ''' <summary>
    ''' Derives the fixed snap points of one plan curve. References of logical kind axisPile get
    ''' only their start point. Other curves get Start at 0 and End at 1 when endpoints are emitted;
    ''' when the interior is emitted, a Midpoint at 0.5, a Vertex at 0 for closed polylines, and for
    ''' polylines every interior sub-segment boundary as Vertex and every sub-segment centre as
    ''' Nearest. AddCurvePoint keeps the first point per parameter, so call order decides the kind
    ''' at shared parameters.
    ''' </summary>
    Private Shared Sub AddCurveKnownPoints(
            ByVal points As IList(Of ProjectionPickPoint),
            ByVal curveValue As ProjectionPickCurve)
        Dim rendered = curveValue.RenderedCurve
        If String.Equals(
            curveValue.Reference.LogicalKind,
            "axisPile",
            StringComparison.Ordinal) Then
            ' A rendered pile is a point, not a filled polygon.
            If rendered.EndpointsEmitted Then
                AddCurvePoint(points, curveValue, 0.0, ProjectionPlanCurveSnapKind.Start)
            End If
            Return
        End If
        If rendered.EndpointsEmitted Then
            AddCurvePoint(points, curveValue, 0.0, ProjectionPlanCurveSnapKind.Start)
        End If
        If rendered.InteriorEmitted Then
            Dim polyline = TryCast(rendered.SourcePrimitive, ProjectionPlanPolylinePrimitive)
            ' When endpoints are also emitted, parameter 0 already exists as Start and the Vertex
            ' below is skipped.
            If polyline IsNot Nothing AndAlso polyline.Closed Then
                ' Closed rings have an analytic seam parameter. It is a vertex node of
                ' the rendered polyline, not a spurious Start/End pair.
                AddCurvePoint(points, curveValue, 0.0, ProjectionPlanCurveSnapKind.Vertex)
            End If
            ' Example for ranges 0–0.25, 0.25–0.5 and 0.5–1 with both flags set: Start 0, Midpoint
            ' 0.5, Vertex 0.25, Nearest centres 0.125, 0.375 and 0.75, then End 1; the repeated
            ' 0.25 and 0.5 are skipped.
            AddCurvePoint(points, curveValue, 0.5, ProjectionPlanCurveSnapKind.Midpoint)
            If polyline IsNot Nothing Then
                ' The rendered seam between two adjacent visible polyline arms is a polyline
                ' vertex, not a round-curve midpoint. A legacy half-seam parameter is still
                ' classified as the midpoint because both representations coincide there.
                For Each rangeValue In rendered.Segments
                    If rangeValue.StartParameter > 0.0 AndAlso rangeValue.StartParameter < 1.0 Then
                        AddCurvePoint(
                            points,
                            curveValue,
                            rangeValue.StartParameter,
                            If(rangeValue.StartParameter = 0.5,
                               ProjectionPlanCurveSnapKind.Midpoint,
                               ProjectionPlanCurveSnapKind.Vertex))
                    End If
                    If rangeValue.EndParameter > 0.0 AndAlso rangeValue.EndParameter < 1.0 Then
                        AddCurvePoint(
                            points,
                            curveValue,
                            rangeValue.EndParameter,
                            If(rangeValue.EndParameter = 0.5,
                               ProjectionPlanCurveSnapKind.Midpoint,
                               ProjectionPlanCurveSnapKind.Vertex))
                    End If
                    ' Sub-segment centres get the Nearest plan kind unless exactly 0.5;
                    ' IsContinuousCandidateOnArm lets a crossing on the same arm remove them.
                    Dim centerParameter = rangeValue.StartParameter * 0.5 +
                                          rangeValue.EndParameter * 0.5
                    AddCurvePoint(
                        points,
                        curveValue,
                        centerParameter,
                        If(centerParameter = 0.5,
                           ProjectionPlanCurveSnapKind.Midpoint,
                           ProjectionPlanCurveSnapKind.Nearest))
                Next
            End If
        End If
        If rendered.EndpointsEmitted Then
            AddCurvePoint(points, curveValue, 1.0, ProjectionPlanCurveSnapKind.End)
        End If
    End Sub

    ''' <summary>
    ''' Adds one derived plan-curve point unless a plan-curve point for the same view, reference,
    ''' primitive key, geometry revision and exact parameter is already present. Evaluation failures
    ''' skip the point silently. Start, End and Midpoint keep matching roles; Vertex, Nearest and
    ''' any other kind are recorded with the Parameter role, which ValidatePlanAnchor treats as
    ''' interior.
    ''' </summary>
    Private Shared Sub AddCurvePoint(ByVal points As IList(Of ProjectionPickPoint),
                                     ByVal curveValue As ProjectionPickCurve,
                                     ByVal parameter As Double,
                                     ByVal snapKind As ProjectionPlanCurveSnapKind)
        Dim rendered = curveValue.RenderedCurve
        If points.Any(
            Function(item)
                Return String.Equals(
                           item.ViewId,
                           curveValue.ViewId,
                           StringComparison.Ordinal) AndAlso
                       item.Witness.Kind = ProjectionAnchorKind.PlanCurvePoint AndAlso
                       ProjectionAnnotationValidation.ReferencesEqual(
                           item.Reference,
                           curveValue.Reference) AndAlso
                       String.Equals(
                           item.Witness.PlanCurve.PrimitiveKey,
                           rendered.PrimitiveKey,
                           StringComparison.Ordinal) AndAlso
                       String.Equals(
                           item.Witness.PlanCurve.FeatureGeometryRevision,
                           rendered.FeatureGeometryRevision,
                           StringComparison.Ordinal) AndAlso
                       item.Witness.PlanCurve.Parameter = parameter
            End Function) Then
            Return
        End If
        Dim worldPoint As ModelPoint3
        Dim paperPoint As PaperPoint2
        Try
            worldPoint = ProjectionPlanCurveGeometry.Evaluate(
                rendered.SourcePrimitive,
                parameter)
            paperPoint = CurvePaperPoint(curveValue, worldPoint)
        Catch ex As ArgumentException
            Return
        Catch ex As InvalidOperationException
            Return
        Catch ex As OverflowException
            Return
        End Try
        Dim role As ProjectionPlanCurvePointRole
        Select Case snapKind
            Case ProjectionPlanCurveSnapKind.Start
            role = ProjectionPlanCurvePointRole.Start
            Case ProjectionPlanCurveSnapKind.End
            role = ProjectionPlanCurvePointRole.End
            Case ProjectionPlanCurveSnapKind.Midpoint
            role = ProjectionPlanCurvePointRole.Midpoint
            Case Else
            role = ProjectionPlanCurvePointRole.Parameter
        End Select
        Dim witness = New ProjectionAnchorWitness(
            New ProjectionPlanCurvePointAnchorPayload(
                rendered.PrimitiveKey,
                rendered.FeatureGeometryRevision,
                role,
                parameter,
                worldPoint))
        points.Add(New ProjectionPickPoint(
            curveValue.Reference,
            curveValue.ViewId,
            curveValue.View,
            paperPoint,
            witness,
            snapKind))
    End Sub

    ''' <summary>
    ''' Inclusive range test that works for either orientation of the sub-segment's parameters;
    ''' primitives the curve index would not hold never contain a parameter.
    ''' </summary>
    Private Shared Function DynamicSegmentContainsParameter(
            ByVal segmentValue As ProjectionPlanRenderedAnchorSegment,
            ByVal parameter As Double) As Boolean
        If Not TypeOf segmentValue.LocalPrimitive Is ProjectionPlanLocalLine AndAlso
           Not CircularConic(TryCast(segmentValue.LocalPrimitive,
                                     ProjectionPlanLocalConic)) Then
            Return False
        End If
        Return parameter >= Math.Min(
            segmentValue.StartParameter,
            segmentValue.EndParameter) AndAlso
               parameter <= Math.Max(
                   segmentValue.StartParameter,
                   segmentValue.EndParameter)
    End Function

    ''' <summary>
    ''' World to paper for plan curves: the curve frame gives local X and Y, scaled by 1000 /
    ''' ScaleDenominator around the paper origin. With denominator 50, local (0.5, −0.25) lands at
    ''' the origin plus (10, −5).
    ''' </summary>
    Private Shared Function CurvePaperPoint(
            ByVal curveValue As ProjectionPickCurve,
            ByVal worldPoint As ModelPoint3) As PaperPoint2
        Dim local = curveValue.Frame.ToLocal(worldPoint)
        Dim scale = 1000.0 / curveValue.ScaleDenominator
        Return New PaperPoint2(
            curveValue.PaperOrigin.X + local.X * scale,
            curveValue.PaperOrigin.Y + local.Y * scale)
    End Function

    ''' <summary>
    ''' Paper envelope of a local primitive, applying CurvePaperPoint's origin and scale to the
    ''' primitive's local bounds.
    ''' </summary>
    Private Shared Function CurvePaperBounds(
            ByVal curveValue As ProjectionPickCurve,
            ByVal primitive As ProjectionPlanLocalPrimitive) As NetTopologySuite.Geometries.Envelope
        Dim builder = New ProjectionPlanLocalBoundsBuilder()
        primitive.IncludeBounds(builder)
        Dim bounds = builder.Create()
        Dim scale = 1000.0 / curveValue.ScaleDenominator
        Return New NetTopologySuite.Geometries.Envelope(
            curveValue.PaperOrigin.X + bounds.MinimumU * scale,
            curveValue.PaperOrigin.X + bounds.MaximumU * scale,
            curveValue.PaperOrigin.Y + bounds.MinimumV * scale,
            curveValue.PaperOrigin.Y + bounds.MaximumV * scale)
    End Function

    ''' <summary>
    ''' Treats a conic as a circle when both axis vectors have positive finite length, their lengths
    ''' differ by at most the relative tolerance, and their unit directions are orthogonal within
    ''' it. U (2,0) with V (0,2) passes; V (0,2.1) fails on a relative length difference of about
    ''' 0.048; Nothing fails at once.
    ''' </summary>
    Private Shared Function CircularConic(ByVal conic As ProjectionPlanLocalConic) As Boolean
        If conic Is Nothing Then
            Return False
        End If

        Dim radiusU = StableLength(conic.U.U, conic.U.V)
        Dim radiusV = StableLength(conic.V.U, conic.V.V)
        If radiusU <= 0.0 OrElse radiusV <= 0.0 OrElse
           Double.IsInfinity(radiusU) OrElse Double.IsInfinity(radiusV) Then
            Return False
        End If
        Dim tolerance = ExactNumericalPaperTolerance
        If Math.Abs(radiusU - radiusV) / Math.Max(radiusU, radiusV) > tolerance Then
            Return False
        End If

        ' Dot product of the unit axes, 0 for exactly perpendicular axes.
        Dim orthogonality = (conic.U.U / radiusU) * (conic.V.U / radiusV) +
                            (conic.U.V / radiusU) * (conic.V.V / radiusV)
        Return Not Double.IsNaN(orthogonality) AndAlso
               Not Double.IsInfinity(orthogonality) AndAlso
               Math.Abs(orthogonality) <= tolerance
    End Function

    ''' <summary>
    ''' Length of (x, y) without overflow or underflow: dividing by the larger magnitude first keeps
    ''' the squares near 1. (3e200, 4e200) gives 5e200, where squaring directly would overflow to
    ''' infinity.
    ''' </summary>
    Private Shared Function StableLength(
            ByVal x As Double,
            ByVal y As Double) As Double
        Dim scale = Math.Max(Math.Abs(x), Math.Abs(y))
        If scale = 0.0 Then
            Return 0.0
        End If
        Return scale * Math.Sqrt(
            (x / scale) * (x / scale) +
            (y / scale) * (y / scale))
    End Function

    ''' <summary>
    ''' The query bounds are clamped to the finite double range, so the envelope never holds an
    ''' infinity; UpperToleranceBound mirrors this.
    ''' </summary>
    Private Shared Function LowerToleranceBound(
            ByVal value As Double,
            ByVal tolerance As Double) As Double
        Dim result = value - tolerance
        Return If(Double.IsNegativeInfinity(result), Double.MinValue, result)
    End Function

    Private Shared Function UpperToleranceBound(
            ByVal value As Double,
            ByVal tolerance As Double) As Double
        Dim result = value + tolerance
        Return If(Double.IsPositiveInfinity(result), Double.MaxValue, result)
    End Function

    ''' <summary>
    ''' Used both to choose between hits on one element and to sort the final list, so the same
    ''' rules decide both.
    ''' </summary>
    Private Shared Function CompareCandidates(ByVal left As ProjectionPickCandidate,
                                              ByVal right As ProjectionPickCandidate) As Integer
        Dim comparison = left.DistancePaperMm.CompareTo(right.DistancePaperMm)
        If comparison <> 0 Then
            Return comparison
        End If
        comparison = left.IsHidden.CompareTo(right.IsHidden)
        If comparison <> 0 Then
            Return comparison
        End If
        comparison = ProjectionAnnotationValidation.CompareReferences(left.Reference, right.Reference)
        If comparison <> 0 Then
            Return comparison
        End If
        comparison = left.SuggestedExtremum.CompareTo(right.SuggestedExtremum)
        If comparison <> 0 Then
            Return comparison
        End If
        comparison = left.PaperHitPoint.X.CompareTo(right.PaperHitPoint.X)
        If comparison <> 0 Then
            Return comparison
        End If
        Return left.PaperHitPoint.Y.CompareTo(right.PaperHitPoint.Y)
    End Function

    ''' <summary>
    ''' Decides whether two candidates name the same anchor. Kind, view id and reference must match
    ''' first; then circle centres compare key, revision and centre; plan-curve points also role and
    ''' parameter; section points contour, segment and parameter; intersections both references,
    ''' both arm witnesses and the projected point; model kinds owner revision plus either the
    ''' vertex world point or both edge ends and parameter. All coordinate comparisons are exact.
    ''' </summary>
    Private Shared Function SameExactAnchor(ByVal left As ProjectionPickCandidate,
                                            ByVal right As ProjectionPickCandidate) As Boolean
        If left.AnchorWitness Is Nothing OrElse right.AnchorWitness Is Nothing OrElse
           left.AnchorWitness.Kind <> right.AnchorWitness.Kind OrElse
           Not String.Equals(left.ViewId, right.ViewId, StringComparison.Ordinal) OrElse
           Not ProjectionAnnotationValidation.ReferencesEqual(left.Reference, right.Reference) Then
            Return False
        End If
        If left.AnchorWitness.Kind = ProjectionAnchorKind.PlanCircleCenter Then
            Return String.Equals(
                    left.AnchorWitness.PlanCircle.PrimitiveKey,
                    right.AnchorWitness.PlanCircle.PrimitiveKey,
                    StringComparison.Ordinal) AndAlso
                   String.Equals(
                       left.AnchorWitness.PlanCircle.GeometryRevision,
                       right.AnchorWitness.PlanCircle.GeometryRevision,
                       StringComparison.Ordinal) AndAlso
                   SamePoint(
                       left.AnchorWitness.PlanCircle.WorldCenter,
                       right.AnchorWitness.PlanCircle.WorldCenter)
        End If
        If left.AnchorWitness.Kind = ProjectionAnchorKind.PlanCurvePoint Then
            Return String.Equals(
               left.AnchorWitness.PlanCurve.PrimitiveKey,
               right.AnchorWitness.PlanCurve.PrimitiveKey,
               StringComparison.Ordinal) AndAlso
               String.Equals(
                   left.AnchorWitness.PlanCurve.FeatureGeometryRevision,
                   right.AnchorWitness.PlanCurve.FeatureGeometryRevision,
                   StringComparison.Ordinal) AndAlso
               left.AnchorWitness.PlanCurve.PointRole =
               right.AnchorWitness.PlanCurve.PointRole AndAlso
               left.AnchorWitness.PlanCurve.Parameter =
               right.AnchorWitness.PlanCurve.Parameter AndAlso
               SamePoint(
                   left.AnchorWitness.PlanCurve.WorldPoint,
                   right.AnchorWitness.PlanCurve.WorldPoint)
        End If
        If left.AnchorWitness.Kind = ProjectionAnchorKind.SectionContourPoint Then
            Dim leftAnchor = left.AnchorWitness.SectionContourPoint
            Dim rightAnchor = right.AnchorWitness.SectionContourPoint
            Return String.Equals(
                leftAnchor.ViewId,
                rightAnchor.ViewId,
                StringComparison.Ordinal) AndAlso
                   leftAnchor.ContourIndex = rightAnchor.ContourIndex AndAlso
                   leftAnchor.SegmentIndex = rightAnchor.SegmentIndex AndAlso
                   leftAnchor.Parameter = rightAnchor.Parameter
        End If
        If left.AnchorWitness.Kind = ProjectionAnchorKind.ProjectedIntersection Then
            Dim anchor = left.AnchorWitness.ProjectedIntersection
            Dim rightAnchor = right.AnchorWitness.ProjectedIntersection
            Return String.Equals(anchor.ViewId,
                                 rightAnchor.ViewId,
                                 StringComparison.Ordinal) AndAlso
                   anchor.View = rightAnchor.View AndAlso
                   ProjectionAnnotationValidation.ReferencesEqual(
                       anchor.FirstReference,
                       rightAnchor.FirstReference) AndAlso
                   ProjectionAnnotationValidation.ReferencesEqual(
                       anchor.SecondReference,
                       rightAnchor.SecondReference) AndAlso
                   SameAtomicWitness(anchor.FirstAnchor, rightAnchor.FirstAnchor) AndAlso
                   SameAtomicWitness(anchor.SecondAnchor, rightAnchor.SecondAnchor) AndAlso
                   anchor.ProjectedPoint.U = rightAnchor.ProjectedPoint.U AndAlso
                   anchor.ProjectedPoint.V = rightAnchor.ProjectedPoint.V
        End If
        If Not String.Equals(
            left.AnchorWitness.OwnerSourceRevision,
            right.AnchorWitness.OwnerSourceRevision,
            StringComparison.Ordinal) Then
            Return False
        End If
        ' A vertex ignores which edge it came from, so copies from neighbouring edges are
        ' duplicates.
        If left.AnchorWitness.Kind = ProjectionAnchorKind.ModelVertex Then
            Return SamePoint(
                left.AnchorWitness.WorldPoint,
                right.AnchorWitness.WorldPoint)
        End If
        Return SamePoint(left.AnchorWitness.WorldA, right.AnchorWitness.WorldA) AndAlso
               SamePoint(left.AnchorWitness.WorldB, right.AnchorWitness.WorldB) AndAlso
               left.AnchorWitness.Parameter = right.AnchorWitness.Parameter
    End Function

    ''' <summary>
    ''' Chooses between duplicate exact anchors: visible before hidden, then for vertices the copy
    ''' whose source edge is lexicographically smaller by WorldA then WorldB, then the general exact
    ''' ordering.
    ''' </summary>
    Private Shared Function PreferExactDuplicate(
            ByVal left As ProjectionPickCandidate,
            ByVal right As ProjectionPickCandidate) As Integer
        Dim comparison = left.IsHidden.CompareTo(right.IsHidden)
        If comparison <> 0 Then
            Return comparison
        End If
        ' Для нескольких равно подходящих видимых рёбер сейчас нет проекционного
        ' контекста, пригодного для безопасного выбора. Детерминированно оставляем
        ' глобально меньшее ребро.
        If left.AnchorWitness.Kind = ProjectionAnchorKind.ModelVertex Then
            Dim relation = CompareWitnessEdges(left.AnchorWitness, right.AnchorWitness)
            If relation <> 0 Then
                Return relation
            End If
        End If
        Return CompareExactCandidates(left, right)
    End Function

    ''' <summary>
    ''' Total order for exact candidates: distance, visibility, anchor kind in enum order,
    ''' reference, then keys specific to the kind, ending with the suggested extremum and the paper
    ''' hit point. The kind branches are chosen from the left candidate, which is only reached once
    ''' both kinds are equal.
    ''' </summary>
    Private Shared Function CompareExactCandidates(ByVal left As ProjectionPickCandidate,
                                                   ByVal right As ProjectionPickCandidate) As Integer
        Dim comparison = left.DistancePaperMm.CompareTo(right.DistancePaperMm)
        If comparison <> 0 Then
            Return comparison
        End If
        comparison = left.IsHidden.CompareTo(right.IsHidden)
        If comparison <> 0 Then
            Return comparison
        End If
        comparison = left.AnchorWitness.Kind.CompareTo(right.AnchorWitness.Kind)
        If comparison <> 0 Then
            Return comparison
        End If
        comparison = ProjectionAnnotationValidation.CompareReferences(left.Reference, right.Reference)
        If comparison <> 0 Then
            Return comparison
        End If
        If left.AnchorWitness.Kind = ProjectionAnchorKind.PlanCircleCenter Then
            comparison = StringComparer.Ordinal.Compare(
                left.AnchorWitness.PlanCircle.PrimitiveKey,
                right.AnchorWitness.PlanCircle.PrimitiveKey)
            If comparison <> 0 Then
                Return comparison
            End If
            comparison = StringComparer.Ordinal.Compare(
                left.AnchorWitness.PlanCircle.GeometryRevision,
                right.AnchorWitness.PlanCircle.GeometryRevision)
            If comparison <> 0 Then
                Return comparison
            End If
            comparison = ComparePoints(
                left.AnchorWitness.PlanCircle.WorldCenter,
                right.AnchorWitness.PlanCircle.WorldCenter)
            If comparison <> 0 Then
                Return comparison
            End If
            comparison = left.SuggestedExtremum.CompareTo(right.SuggestedExtremum)
            If comparison <> 0 Then
                Return comparison
            End If
            comparison = left.PaperHitPoint.X.CompareTo(right.PaperHitPoint.X)
            If comparison <> 0 Then
                Return comparison
            End If
            Return left.PaperHitPoint.Y.CompareTo(right.PaperHitPoint.Y)
        End If
        If left.AnchorWitness.Kind = ProjectionAnchorKind.ProjectedIntersection Then
            Dim anchor = left.AnchorWitness.ProjectedIntersection
            Dim rightAnchor = right.AnchorWitness.ProjectedIntersection
            comparison = ProjectionAnnotationValidation.CompareReferences(
                anchor.FirstReference,
                rightAnchor.FirstReference)
            If comparison <> 0 Then
                Return comparison
            End If
            comparison = ProjectionAnnotationValidation.CompareReferences(
                anchor.SecondReference,
                rightAnchor.SecondReference)
            If comparison <> 0 Then
                Return comparison
            End If
            comparison = CompareAtomicWitness(
                anchor.FirstAnchor,
                rightAnchor.FirstAnchor)
            If comparison <> 0 Then
                Return comparison
            End If
            comparison = CompareAtomicWitness(
                anchor.SecondAnchor,
                rightAnchor.SecondAnchor)
            If comparison <> 0 Then
                Return comparison
            End If
            comparison = anchor.ProjectedPoint.U.CompareTo(
                rightAnchor.ProjectedPoint.U)
            If comparison <> 0 Then
                Return comparison
            End If
            comparison = anchor.ProjectedPoint.V.CompareTo(
                rightAnchor.ProjectedPoint.V)
            If comparison <> 0 Then
                Return comparison
            End If
            comparison = left.PaperHitPoint.X.CompareTo(right.PaperHitPoint.X)
            If comparison <> 0 Then
                Return comparison
            End If
            Return left.PaperHitPoint.Y.CompareTo(right.PaperHitPoint.Y)
        End If
        If left.AnchorWitness.Kind = ProjectionAnchorKind.SectionContourPoint Then
            Dim anchor = left.AnchorWitness.SectionContourPoint
            Dim rightAnchor = right.AnchorWitness.SectionContourPoint
            comparison = StringComparer.Ordinal.Compare(
                anchor.ViewId,
                rightAnchor.ViewId)
            If comparison <> 0 Then
                Return comparison
            End If
            comparison = ProjectionAnnotationValidation.CompareReferences(
                left.Reference,
                right.Reference)
            If comparison <> 0 Then
                Return comparison
            End If
            comparison = anchor.ContourIndex.CompareTo(
                rightAnchor.ContourIndex)
            If comparison <> 0 Then
                Return comparison
            End If
            comparison = anchor.SegmentIndex.CompareTo(
                rightAnchor.SegmentIndex)
            If comparison <> 0 Then
                Return comparison
            End If
            comparison = anchor.Parameter.CompareTo(
                rightAnchor.Parameter)
            If comparison <> 0 Then
                Return comparison
            End If
            comparison = left.SuggestedExtremum.CompareTo(
                right.SuggestedExtremum)
            If comparison <> 0 Then
                Return comparison
            End If
            comparison = left.PaperHitPoint.X.CompareTo(
                right.PaperHitPoint.X)
            If comparison <> 0 Then
                Return comparison
            End If
            Return left.PaperHitPoint.Y.CompareTo(
                right.PaperHitPoint.Y)
        End If
        If left.AnchorWitness.Kind = ProjectionAnchorKind.PlanCurvePoint Then
            comparison = StringComparer.Ordinal.Compare(
                left.AnchorWitness.PlanCurve.PrimitiveKey,
                right.AnchorWitness.PlanCurve.PrimitiveKey)
            If comparison <> 0 Then
                Return comparison
            End If
            comparison = StringComparer.Ordinal.Compare(
                left.AnchorWitness.PlanCurve.FeatureGeometryRevision,
                right.AnchorWitness.PlanCurve.FeatureGeometryRevision)
            If comparison <> 0 Then
                Return comparison
            End If
            comparison = left.AnchorWitness.PlanCurve.Parameter.CompareTo(
                right.AnchorWitness.PlanCurve.Parameter)
            If comparison <> 0 Then
                Return comparison
            End If
            comparison = ComparePoints(
                left.AnchorWitness.PlanCurve.WorldPoint,
                right.AnchorWitness.PlanCurve.WorldPoint)
            If comparison <> 0 Then
                Return comparison
            End If
            comparison = left.PlanCurveSnapKind.CompareTo(
                right.PlanCurveSnapKind)
            If comparison <> 0 Then
                Return comparison
            End If
            comparison = left.SuggestedExtremum.CompareTo(
                right.SuggestedExtremum)
            If comparison <> 0 Then
                Return comparison
            End If
            comparison = left.PaperHitPoint.X.CompareTo(right.PaperHitPoint.X)
            If comparison <> 0 Then
                Return comparison
            End If
            Return left.PaperHitPoint.Y.CompareTo(right.PaperHitPoint.Y)
        End If
        ' Remaining model kinds: owner revision, world point, then edge endpoints.
        comparison = StringComparer.Ordinal.Compare(left.AnchorWitness.OwnerSourceRevision, right.AnchorWitness.OwnerSourceRevision)
        If comparison <> 0 Then
            Return comparison
        End If
        comparison = ComparePoints(left.AnchorWitness.WorldPoint, right.AnchorWitness.WorldPoint)
        If comparison <> 0 Then
            Return comparison
        End If
        comparison = CompareWitnessEdges(left.AnchorWitness, right.AnchorWitness)
        If comparison <> 0 Then
            Return comparison
        End If
        comparison = left.SuggestedExtremum.CompareTo(right.SuggestedExtremum)
        If comparison <> 0 Then
            Return comparison
        End If
        comparison = left.PaperHitPoint.X.CompareTo(right.PaperHitPoint.X)
        If comparison <> 0 Then
            Return comparison
        End If
        Return left.PaperHitPoint.Y.CompareTo(right.PaperHitPoint.Y)
    End Function

    ''' <summary>
    ''' Orders the arm witnesses inside projected intersections: by kind, then for plan-curve arms
    ''' by key, revision, role, parameter and world point, and for model arms by owner revision,
    ''' edge ends and parameter.
    ''' </summary>
    Private Shared Function CompareAtomicWitness(
            ByVal left As ProjectionAnchorWitness,
            ByVal right As ProjectionAnchorWitness) As Integer
        Dim comparison = left.Kind.CompareTo(right.Kind)
        If comparison <> 0 Then
            Return comparison
        End If
        If left.Kind = ProjectionAnchorKind.PlanCurvePoint Then
            comparison = StringComparer.Ordinal.Compare(
                left.PlanCurve.PrimitiveKey,
                right.PlanCurve.PrimitiveKey)
            If comparison <> 0 Then
                Return comparison
            End If
            comparison = StringComparer.Ordinal.Compare(
                left.PlanCurve.FeatureGeometryRevision,
                right.PlanCurve.FeatureGeometryRevision)
            If comparison <> 0 Then
                Return comparison
            End If
            comparison = left.PlanCurve.PointRole.CompareTo(
                right.PlanCurve.PointRole)
            If comparison <> 0 Then
                Return comparison
            End If
            comparison = left.PlanCurve.Parameter.CompareTo(
                right.PlanCurve.Parameter)
            If comparison <> 0 Then
                Return comparison
            End If
            Return ComparePoints(
                left.PlanCurve.WorldPoint,
                right.PlanCurve.WorldPoint)
        End If

        comparison = StringComparer.Ordinal.Compare(
            left.OwnerSourceRevision,
            right.OwnerSourceRevision)
        If comparison <> 0 Then
            Return comparison
        End If
        comparison = ComparePoints(
            left.WorldA,
            right.WorldA)
        If comparison <> 0 Then
            Return comparison
        End If
        comparison = ComparePoints(
            left.WorldB,
            right.WorldB)
        If comparison <> 0 Then
            Return comparison
        End If
        Return left.Parameter.CompareTo(
            right.Parameter)
    End Function

    ''' <summary>
    ''' Equality counterpart of CompareAtomicWitness, except that plan-curve arms ignore the point
    ''' role.
    ''' </summary>
    Private Shared Function SameAtomicWitness(
            ByVal left As ProjectionAnchorWitness,
            ByVal right As ProjectionAnchorWitness) As Boolean
        If left Is Nothing OrElse right Is Nothing OrElse left.Kind <> right.Kind Then
            Return False
        End If
        If left.Kind = ProjectionAnchorKind.PlanCurvePoint Then
            Return String.Equals(
                left.PlanCurve.PrimitiveKey,
                right.PlanCurve.PrimitiveKey,
                StringComparison.Ordinal) AndAlso
                   String.Equals(
                       left.PlanCurve.FeatureGeometryRevision,
                       right.PlanCurve.FeatureGeometryRevision,
                       StringComparison.Ordinal) AndAlso
                   left.PlanCurve.Parameter = right.PlanCurve.Parameter AndAlso
                   SamePoint(
                       left.PlanCurve.WorldPoint,
                       right.PlanCurve.WorldPoint)
        End If
        Return String.Equals(
            left.OwnerSourceRevision,
            right.OwnerSourceRevision,
            StringComparison.Ordinal) AndAlso
               SamePoint(left.WorldA, right.WorldA) AndAlso
               SamePoint(left.WorldB, right.WorldB) AndAlso
               left.Parameter = right.Parameter
    End Function

    ''' <summary>
    ''' Lexicographic order of the edge endpoints, WorldA first.
    ''' </summary>
    Private Shared Function CompareWitnessEdges(ByVal left As ProjectionAnchorWitness,
                                                ByVal right As ProjectionAnchorWitness) As Integer
        Dim comparison = ComparePoints(left.WorldA, right.WorldA)
        If comparison <> 0 Then
            Return comparison
        End If
        Return ComparePoints(left.WorldB, right.WorldB)
    End Function

    ''' <summary>
    ''' Lexicographic X, then Y, then Z.
    ''' </summary>
    Private Shared Function ComparePoints(ByVal left As ModelPoint3,
                                          ByVal right As ModelPoint3) As Integer
        Dim comparison = left.X.CompareTo(right.X)
        If comparison <> 0 Then
            Return comparison
        End If
        comparison = left.Y.CompareTo(right.Y)
        If comparison <> 0 Then
            Return comparison
        End If
        Return left.Z.CompareTo(right.Z)
    End Function

    ''' <summary>
    ''' Exact equality with no tolerance; two world points match only when produced by the same
    ''' arithmetic from the same inputs.
    ''' </summary>
    Private Shared Function SamePoint(ByVal left As ModelPoint3,
                                      ByVal right As ModelPoint3) As Boolean
        Return left.X = right.X AndAlso left.Y = right.Y AndAlso left.Z = right.Z
    End Function

    ''' <summary>
    ''' Witness equality for stored plan points; only circle centres and plan-curve points can be
    ''' equal, every other kind returns False.
    ''' </summary>
    Private Shared Function SameWitness(ByVal left As ProjectionAnchorWitness,
                                        ByVal right As ProjectionAnchorWitness) As Boolean
        If left Is Nothing OrElse right Is Nothing OrElse left.Kind <> right.Kind Then
            Return False
        End If
        If left.Kind = ProjectionAnchorKind.PlanCircleCenter Then
            Return String.Equals(
                    left.PlanCircle.PrimitiveKey,
                    right.PlanCircle.PrimitiveKey,
                    StringComparison.Ordinal) AndAlso
                   String.Equals(
                       left.PlanCircle.GeometryRevision,
                       right.PlanCircle.GeometryRevision,
                       StringComparison.Ordinal) AndAlso
                   SamePoint(
                       left.PlanCircle.WorldCenter,
                       right.PlanCircle.WorldCenter)
        End If
        If left.Kind = ProjectionAnchorKind.PlanCurvePoint Then
            Return String.Equals(
               left.PlanCurve.PrimitiveKey,
               right.PlanCurve.PrimitiveKey,
               StringComparison.Ordinal) AndAlso
               String.Equals(
                   left.PlanCurve.FeatureGeometryRevision,
                   right.PlanCurve.FeatureGeometryRevision,
                   StringComparison.Ordinal) AndAlso
               left.PlanCurve.PointRole =
               right.PlanCurve.PointRole AndAlso
               left.PlanCurve.Parameter =
               right.PlanCurve.Parameter AndAlso
               SamePoint(
                   left.PlanCurve.WorldPoint,
                   right.PlanCurve.WorldPoint)
        End If
        Return False
    End Function

    Private Shared Function DistanceToPoint(ByVal first As PaperPoint2,
                                            ByVal second As PaperPoint2) As Double
        Dim deltaX = first.X - second.X
        Dim deltaY = first.Y - second.Y
        Return Math.Sqrt(deltaX * deltaX + deltaY * deltaY)
    End Function

    ''' <summary>
    ''' Distance from a point to a closed segment. Example: A (0,0), B (10,0), P (12,5): t = 1.2
    ''' clamps to 1, the foot is (10,0) and the distance √29 ≈ 5.385. A degenerate segment measures
    ''' to A with t = 0.
    ''' </summary>
    Private Shared Function DistanceToSegment(ByVal point As PaperPoint2,
                                              ByVal a As PaperPoint2,
                                              ByVal b As PaperPoint2,
                                              ByRef parameter As Double) As Double
        Dim deltaX = b.X - a.X
        Dim deltaY = b.Y - a.Y
        Dim lengthSquared = deltaX * deltaX + deltaY * deltaY
        If lengthSquared <= 0.0 Then
            parameter = 0.0
        Else
            parameter = ((point.X - a.X) * deltaX + (point.Y - a.Y) * deltaY) / lengthSquared
            parameter = Math.Max(0.0, Math.Min(1.0, parameter))
        End If

        Dim projectionX = a.X + deltaX * parameter
        Dim projectionY = a.Y + deltaY * parameter
        Return Math.Sqrt(
            Math.Pow(point.X - projectionX, 2.0) +
            Math.Pow(point.Y - projectionY, 2.0))
    End Function

    ''' <summary>
    ''' Selects the view coordinate that carries the requested model axis: in Front and Top u for X
    ''' and v otherwise, in Left −u for Y and v otherwise. Other views throw.
    ''' </summary>
    Private Shared Function SemanticCoordinate(ByVal view As ProjectionKind,
                                               ByVal axis As SemanticAxis,
                                               ByVal u As Double,
                                               ByVal v As Double) As Double
        Select Case view
            Case ProjectionKind.Front
                Return If(axis = SemanticAxis.X, u, v)
            Case ProjectionKind.Top
                Return If(axis = SemanticAxis.X, u, v)
            Case ProjectionKind.Left
                Return If(axis = SemanticAxis.Y, -u, v)
            Case Else
                Throw New ArgumentOutOfRangeException("view")
        End Select
    End Function

    ''' <summary>
    ''' Picks the bound for the requested axis from the element's local bounds; AxisMaximum mirrors
    ''' it.
    ''' </summary>
    Private Shared Function AxisMinimum(ByVal bounds As ProjectionElementBounds,
                                        ByVal axis As SemanticAxis) As Double
        Select Case axis
            Case SemanticAxis.X
                Return bounds.MinimumX
            Case SemanticAxis.Y
                Return bounds.MinimumY
            Case SemanticAxis.Z
                Return bounds.MinimumZ
            Case Else
                Throw New ArgumentOutOfRangeException("axis")
        End Select
    End Function

    Private Shared Function AxisMaximum(ByVal bounds As ProjectionElementBounds,
                                        ByVal axis As SemanticAxis) As Double
        Select Case axis
            Case SemanticAxis.X
                Return bounds.MaximumX
            Case SemanticAxis.Y
                Return bounds.MaximumY
            Case SemanticAxis.Z
                Return bounds.MaximumZ
            Case Else
                Throw New ArgumentOutOfRangeException("axis")
        End Select
    End Function

    ''' <summary>
    ''' Ties, including a zero-size extent along the axis where minimum equals maximum, fall back to
    ''' the preferred extremum.
    ''' </summary>
    Private Shared Function ChooseExtremum(ByVal coordinate As Double,
                                           ByVal minimum As Double,
                                           ByVal maximum As Double,
                                           ByVal preferred As SemanticExtremum) As SemanticExtremum
        Dim distanceToMinimum = Math.Abs(coordinate - minimum)
        Dim distanceToMaximum = Math.Abs(coordinate - maximum)
        If distanceToMinimum < distanceToMaximum Then
            Return SemanticExtremum.Minimum
        End If
        If distanceToMaximum < distanceToMinimum Then
            Return SemanticExtremum.Maximum
        End If
        Return preferred
    End Function

    ''' <summary>
    ''' The section world points built in AddSectionSnapCandidate and recomputed in
    ''' ValidateSectionAnchor use this same formula, so they compare equal under SamePoint.
    ''' </summary>
    Private Shared Function Interpolate(ByVal a As Double,
                                         ByVal b As Double,
                                         ByVal parameter As Double) As Double
        Return a + (b - a) * parameter
    End Function

    ''' <summary>
    ''' The first kind seen for an id wins and becomes the kind later queries must pass with that
    ''' id.
    ''' </summary>
    Private Shared Sub RegisterViewIdentity(ByVal catalog As IDictionary(Of String, ProjectionKind),
                                            ByVal viewId As String,
                                            ByVal view As ProjectionKind,
                                            ByVal parameterName As String)
        Dim existingView As ProjectionKind
        If catalog.TryGetValue(viewId, existingView) Then
            If existingView <> view Then
                Throw New ArgumentException(
                    "Идентификатор вида уже связан с другой ориентацией.",
                    parameterName)
            End If
            Return
        End If

        catalog.Add(viewId, view)
    End Sub

    ''' <summary>
    ''' Three outcomes: unknown id gives False, a known id with the same kind True, a known id with
    ''' another kind an ArgumentException on view.
    ''' </summary>
    Private Function IsAvailableViewIdentity(ByVal viewId As String,
                                             ByVal view As ProjectionKind) As Boolean
        Dim mappedView As ProjectionKind
        If Not viewKindsById.TryGetValue(viewId, mappedView) Then
            Return False
        End If
        If mappedView <> view Then
            Throw New ArgumentException(
                "Идентификатор вида связан с другой ориентацией.",
                "view")
        End If
        Return True
    End Function

    ''' <summary>
    ''' Accepts only Front, Top and Left.
    ''' </summary>
    Private Shared Sub ValidateView(ByVal view As ProjectionKind)
        If view <> ProjectionKind.Front AndAlso
           view <> ProjectionKind.Top AndAlso
           view <> ProjectionKind.Left Then
            Throw New ArgumentOutOfRangeException("view")
        End If
    End Sub

    ''' <summary>
    ''' One straight line used as an intersection arm, from either a traced model segment or a
    ''' straight plan sub-segment. As built in AddProjectedIntersectionCandidates, model arms set
    ''' ModelTrace and plan arms set PlanCurve, and that choice decides how CreateWitness maps an
    ''' arm parameter to a witness.
    ''' </summary>
    Private NotInheritable Class StraightPickArm
        Friend Property Reference As SourceElementReference
        Friend Property Element As ProjectionPickElement
        Friend Property PaperA As PaperPoint2
        Friend Property PaperB As PaperPoint2
        Friend Property ViewA As ViewPoint2
        Friend Property ViewB As ViewPoint2
        Friend Property IsHidden As Boolean
        Friend Property ModelTrace As SupportHiddenLineSourceTrace
        Friend Property PlanCurve As ProjectionPickCurve
        Friend Property PlanSegment As ProjectionPlanRenderedAnchorSegment

        Private Sub New()
        End Sub

        Friend Shared Function FromModel(
                ByVal segmentValue As ProjectionPickSegment) As StraightPickArm
            Return New StraightPickArm() With {
                .Reference = segmentValue.Element.Reference,
                .Element = segmentValue.Element,
                .PaperA = segmentValue.PaperA,
                .PaperB = segmentValue.PaperB,
                .ViewA = segmentValue.ViewA,
                .ViewB = segmentValue.ViewB,
                .IsHidden = segmentValue.IsHidden,
                .ModelTrace = segmentValue.SourceTrace}
        End Function

        ''' <summary>
        ''' Plan arms use the local line's u, v as view coordinates and map them to paper with
        ''' origin + local·(1000 / ScaleDenominator). They have no Element and are never hidden.
        ''' </summary>
        Friend Shared Function FromPlan(
                ByVal curveValue As ProjectionPickCurve,
                ByVal segmentValue As ProjectionPlanRenderedAnchorSegment) _
                As StraightPickArm
            Dim line = CType(segmentValue.LocalPrimitive, ProjectionPlanLocalLine)
            Dim scale = 1000.0 / curveValue.ScaleDenominator
            Return New StraightPickArm() With {
                .Reference = curveValue.Reference,
                .PaperA = New PaperPoint2(
                    curveValue.PaperOrigin.X + line.A.U * scale,
                    curveValue.PaperOrigin.Y + line.A.V * scale),
                .PaperB = New PaperPoint2(
                    curveValue.PaperOrigin.X + line.B.U * scale,
                    curveValue.PaperOrigin.Y + line.B.V * scale),
                .ViewA = New ViewPoint2(line.A.U, line.A.V),
                .ViewB = New ViewPoint2(line.B.U, line.B.V),
                .PlanCurve = curveValue,
                .PlanSegment = segmentValue}
        End Function

        ''' <summary>
        ''' Model arms map the arm parameter through SourceTAtA/SourceTAtB and reuse
        ''' CreateModelEdgeWitness, so a crossing at an edge end becomes a vertex witness. Plan arms
        ''' map it into the sub-segment's curve range and evaluate the source primitive, returning
        ''' Nothing when evaluation fails.
        ''' </summary>
        Friend Function CreateWitness(ByVal parameter As Double) As ProjectionAnchorWitness
            If ModelTrace IsNot Nothing Then
                Return CreateModelEdgeWitness(
                    ModelTrace,
                    Interpolate(
                        ModelTrace.SourceTAtA,
                        ModelTrace.SourceTAtB,
                        parameter))
            End If
            Dim planParameter = Interpolate(
                PlanSegment.StartParameter,
                PlanSegment.EndParameter,
                parameter)
            Dim worldPoint As ModelPoint3
            Try
                worldPoint = ProjectionPlanCurveGeometry.Evaluate(
                    PlanCurve.RenderedCurve.SourcePrimitive,
                    planParameter)
            Catch ex As ArgumentException
                Return Nothing
            Catch ex As InvalidOperationException
                Return Nothing
            Catch ex As OverflowException
                Return Nothing
            End Try
            Dim anchor = New ProjectionPlanCurvePointAnchorPayload(
                PlanCurve.RenderedCurve.PrimitiveKey,
                PlanCurve.RenderedCurve.FeatureGeometryRevision,
                ProjectionPlanCurvePointRole.Parameter,
                planParameter,
                worldPoint)
            Return New ProjectionAnchorWitness(anchor)
        End Function

        ''' <summary>
        ''' Two model arms are the same when their traces share a source edge; two plan arms when
        ''' reference, primitive key and revision match. A model arm and a plan arm are never the
        ''' same.
        ''' </summary>
        Friend Function SameSourceArm(
                ByVal other As StraightPickArm) As Boolean
            If ModelTrace IsNot Nothing AndAlso other.ModelTrace IsNot Nothing Then
                Return ModelTrace.HasSameSourceEdge(other.ModelTrace)
            End If
            If PlanCurve IsNot Nothing AndAlso other.PlanCurve IsNot Nothing Then
                Return ProjectionAnnotationValidation.ReferencesEqual(
                           Reference,
                           other.Reference) AndAlso
                       String.Equals(
                           PlanCurve.RenderedCurve.PrimitiveKey,
                           other.PlanCurve.RenderedCurve.PrimitiveKey,
                           StringComparison.Ordinal) AndAlso
                       String.Equals(
                           PlanCurve.RenderedCurve.FeatureGeometryRevision,
                           other.PlanCurve.RenderedCurve.FeatureGeometryRevision,
                           StringComparison.Ordinal)
            End If
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Tree item pairing a segment with its input position, which gives queries a stable visiting
    ''' order.
    ''' </summary>
    Private NotInheritable Class IndexedPickSegment
        Friend Sub New(ByVal segment As ProjectionPickSegment,
                       ByVal order As Integer)
            Me.Segment = segment
            Me.Order = order
        End Sub

        Friend ReadOnly Property Segment As ProjectionPickSegment
        Friend ReadOnly Property Order As Integer
    End Class

    Private NotInheritable Class IndexedPickPoint
        Friend Sub New(ByVal point As ProjectionPickPoint,
                       ByVal order As Integer)
            Me.Point = point
            Me.Order = order
        End Sub

        Friend ReadOnly Property Point As ProjectionPickPoint
        Friend ReadOnly Property Order As Integer
    End Class

    ''' <summary>
    ''' Tree item for one rendered sub-segment of a plan curve, with the positions of the curve and
    ''' of the sub-segment.
    ''' </summary>
    Private NotInheritable Class IndexedPickCurveSegment
        Friend Sub New(ByVal curveValue As ProjectionPickCurve,
                       ByVal segmentValue As ProjectionPlanRenderedAnchorSegment,
                       ByVal curveOrder As Integer,
                       ByVal segmentOrder As Integer)
            Me.Curve = curveValue
            Me.Segment = segmentValue
            Me.CurveOrder = curveOrder
            Me.SegmentOrder = segmentOrder
        End Sub

        Friend ReadOnly Property Curve As ProjectionPickCurve
        Friend ReadOnly Property Segment As ProjectionPlanRenderedAnchorSegment
        Friend ReadOnly Property CurveOrder As Integer
        Friend ReadOnly Property SegmentOrder As Integer
    End Class

    ''' <summary>
    ''' Closest point of one sub-segment: curve parameter, source segment index for tie-breaking,
    ''' world point, re-projected paper point and its distance to the query.
    ''' </summary>
    Private NotInheritable Class CurveHit
        Friend Sub New(ByVal parameter As Double,
                       ByVal sourceSegmentIndex As Integer,
                       ByVal worldPoint As ModelPoint3,
                       ByVal paperPoint As PaperPoint2,
                       ByVal distance As Double)
            Me.Parameter = parameter
            Me.SourceSegmentIndex = sourceSegmentIndex
            Me.WorldPoint = worldPoint
            Me.PaperPoint = paperPoint
            Me.Distance = distance
        End Sub

        Friend ReadOnly Property Parameter As Double
        Friend ReadOnly Property SourceSegmentIndex As Integer
        Friend ReadOnly Property WorldPoint As ModelPoint3
        Friend ReadOnly Property PaperPoint As PaperPoint2
        Friend ReadOnly Property Distance As Double
    End Class

    ''' <summary>
    ''' Lookup key for segmentsByReferenceAndView; equality and hashing come from
    ''' ReferenceViewKeyComparer.
    ''' </summary>
    Private NotInheritable Class ReferenceViewKey
        Friend Sub New(ByVal reference As SourceElementReference,
                       ByVal viewId As String)
            Me.Reference = reference
            Me.ViewId = viewId
        End Sub

        Friend ReadOnly Property Reference As SourceElementReference
        Friend ReadOnly Property ViewId As String
    End Class

    ''' <summary>
    ''' Value key for matching section segments to elements: full reference plus source revision.
    ''' HashSet uses it through the default comparer, which picks up IEquatable.
    ''' </summary>
    Private Structure SectionPickOwnerIdentity
        Implements IEquatable(Of SectionPickOwnerIdentity)

        Private ReadOnly Reference As SourceElementReference
        Private ReadOnly Revision As String

        Friend Sub New(ByVal reference As SourceElementReference,
                       ByVal revision As String)
            Me.Reference = reference
            Me.Revision = revision
        End Sub

        Public Overloads Function Equals(ByVal other As SectionPickOwnerIdentity) _
            As Boolean Implements IEquatable(Of SectionPickOwnerIdentity).Equals
            Return ProjectionSectionElementOverride.FullReferenceEquals(
                       Reference,
                       other.Reference) AndAlso
                   String.Equals(
                       Revision,
                       other.Revision,
                       StringComparison.Ordinal)
        End Function

        Public Overrides Function Equals(ByVal value As Object) As Boolean
            Return TypeOf value Is SectionPickOwnerIdentity AndAlso
                   Equals(CType(value, SectionPickOwnerIdentity))
        End Function

        ''' <summary>
        ''' Folds the reference fields and the revision through AddHash, hashing null strings as
        ''' empty. For HashSet lookups to work, references that FullReferenceEquals reports equal
        ''' must agree on every hashed field.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return CInt(AddHash(
                AddHash(
                    AddHash(
                        AddHash(
                            AddHash(
                                AddHash(
                                    StringComparer.Ordinal.GetHashCode(
                                        If(Reference.Scope.BridgeId, String.Empty)) And &H7FFFFFFF,
                                    StringComparer.Ordinal.GetHashCode(
                                        If(Reference.Scope.SupportAxisRawId, String.Empty))),
                                StringComparer.Ordinal.GetHashCode(
                                    If(Reference.RawElementId, String.Empty))),
                            StringComparer.Ordinal.GetHashCode(
                                If(Reference.SemanticKey, String.Empty))),
                        StringComparer.Ordinal.GetHashCode(
                            If(Reference.LogicalKind, String.Empty))),
                    CInt(Reference.Representation)),
                StringComparer.Ordinal.GetHashCode(If(Revision, String.Empty))))
        End Function

        ''' <summary>
        ''' Polynomial hash step modulo 2147483647 that keeps the running value non-negative and
        ''' below Integer.MaxValue, so the final CInt cannot overflow. Example: current 5 and value
        ''' 7 give 5·31 + 7 = 162.
        ''' </summary>
        Private Shared Function AddHash(ByVal current As Long,
                                        ByVal value As Integer) As Long
            Return (current * 31L + (value And &H7FFFFFFFL)) Mod 2147483647L
        End Function
    End Structure

    ''' <summary>
    ''' Key equality for segment groups: ordinal view id plus
    ''' ProjectionAnnotationValidation.ReferencesEqual; two Nothing keys are equal, one Nothing key
    ''' never.
    ''' </summary>
    Private NotInheritable Class ReferenceViewKeyComparer
        Implements IEqualityComparer(Of ReferenceViewKey)

        Friend Shared ReadOnly Instance As New ReferenceViewKeyComparer()

        Private Sub New()
        End Sub

        Public Overloads Function Equals(ByVal left As ReferenceViewKey,
                                         ByVal right As ReferenceViewKey) As Boolean _
            Implements IEqualityComparer(Of ReferenceViewKey).Equals
            If left Is Nothing OrElse right Is Nothing Then
                Return Object.ReferenceEquals(left, right)
            End If
            Return String.Equals(left.ViewId, right.ViewId, StringComparison.Ordinal) AndAlso
                   ProjectionAnnotationValidation.ReferencesEqual(left.Reference, right.Reference)
        End Function

        ''' <summary>
        ''' Starts at 17 and folds the view id, reference scope ids, raw id, semantic key, logical
        ''' kind and representation; a null support-axis id hashes as empty.
        ''' </summary>
        Public Overloads Function GetHashCode(ByVal value As ReferenceViewKey) As Integer _
            Implements IEqualityComparer(Of ReferenceViewKey).GetHashCode
            Return CInt(AddHash(
                AddHash(
                    AddHash(
                        AddHash(
                            AddHash(
                                AddHash(
                                    AddHash(
                                        17L,
                                        StringComparer.Ordinal.GetHashCode(value.ViewId)),
                                    StringComparer.Ordinal.GetHashCode(value.Reference.Scope.BridgeId)),
                                StringComparer.Ordinal.GetHashCode(
                                    If(value.Reference.Scope.SupportAxisRawId, String.Empty))),
                            StringComparer.Ordinal.GetHashCode(value.Reference.RawElementId)),
                        StringComparer.Ordinal.GetHashCode(value.Reference.SemanticKey)),
                    StringComparer.Ordinal.GetHashCode(value.Reference.LogicalKind)),
                CInt(value.Reference.Representation)))
        End Function

        Private Shared Function AddHash(ByVal current As Long,
                                        ByVal value As Integer) As Long
            Return (current * 31L + (value And &H7FFFFFFFL)) Mod 2147483647L
        End Function
    End Class

    ''' <summary>
    ''' Identity comparer: RuntimeHelpers.GetHashCode ignores any overridden GetHashCode, matching
    ''' ReferenceEquals in Equals.
    ''' </summary>
    Private NotInheritable Class ProjectionPickElementReferenceComparer
        Implements IEqualityComparer(Of ProjectionPickElement)

        Friend Shared ReadOnly Instance As New ProjectionPickElementReferenceComparer()

        Private Sub New()
        End Sub

        Public Overloads Function Equals(ByVal left As ProjectionPickElement,
                                         ByVal right As ProjectionPickElement) As Boolean _
            Implements IEqualityComparer(Of ProjectionPickElement).Equals
            Return Object.ReferenceEquals(left, right)
        End Function

        Public Overloads Function GetHashCode(ByVal value As ProjectionPickElement) As Integer _
            Implements IEqualityComparer(Of ProjectionPickElement).GetHashCode
            Return System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(value)
        End Function
    End Class
End Class
End Namespace
