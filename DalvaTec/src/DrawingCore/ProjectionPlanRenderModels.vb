' Holds immutable render models for a projection plan. Local 2D primitives (straight lines and
' conic arcs) add their extents to a ProjectionPlanLocalBoundsBuilder and produce a
' culture-invariant canonical key. Paths group primitives and build a sort key from those keys,
' and render features order their paths by that sort key. Features, failures and quality issues
' are gathered into one payload. Constructors that take sequences copy them with ToArray and wrap
' the copy in a ReadOnlyCollection, so later changes to the caller's sequence do not reach the
' model.
Imports System.Collections.ObjectModel
Imports System.Globalization

Namespace DrawingCore
    ''' <summary>
    ''' Base for plan-local geometry. Each subclass must extend a bounds builder with its full
    ''' extent and return a key that changes whenever any coordinate changes, because
    ''' ProjectionPlanRenderPath concatenates these keys into its sort key.
    ''' </summary>
    Friend MustInherit Class ProjectionPlanLocalPrimitive
        Friend MustOverride Sub IncludeBounds(bounds As ProjectionPlanLocalBoundsBuilder)
        Friend MustOverride Function CanonicalKey() As String
    End Class
    Friend NotInheritable Class ProjectionPlanLocalLine
        Inherits ProjectionPlanLocalPrimitive
        ''' <summary>
        ''' Null endpoints are rejected, but coordinates are not checked for being finite.
        ''' </summary>
        Friend Sub New(a As LocalViewPoint2, b As LocalViewPoint2)
            If a Is Nothing Then Throw New ArgumentNullException(NameOf(a))
            If b Is Nothing Then Throw New ArgumentNullException(NameOf(b))
            Me.A = a : Me.B = b
        End Sub
        Public ReadOnly Property A() As LocalViewPoint2
        Public ReadOnly Property B() As LocalViewPoint2
        Friend Overrides Sub IncludeBounds(bounds As ProjectionPlanLocalBoundsBuilder)
            bounds.Include(A.U, A.V) : bounds.Include(B.U, B.V)
        End Sub
        ''' <summary>
        ''' The "R" round-trip format keeps distinct doubles distinct in the key, and the invariant
        ''' culture always writes "." as the decimal separator. For example, a line from (0,0) to
        ''' (1.5,2) gives "L:0:0:1.5:2". Endpoint order matters, so the reversed line gets a
        ''' different key.
        ''' </summary>
        Friend Overrides Function CanonicalKey() As String
            Return "L:" & Number(A.U) & ":" & Number(A.V) & ":" & Number(B.U) & ":" & Number(B.V)
        End Function
        Private Shared Function Number(ByVal value As Double) As String
            Return value.ToString("R", CultureInfo.InvariantCulture)
        End Function
    End Class
    ''' <summary>
    ''' Elliptic arc parameterised as Center + U·cos t + V·sin t, where t runs from
    ''' StartAngleRadians through StartAngleRadians + SweepAngleRadians. U and V are the two axis
    ''' vectors in plan coordinates.
    ''' </summary>
    Friend NotInheritable Class ProjectionPlanLocalConic
        Inherits ProjectionPlanLocalPrimitive
        Friend Sub New(center As LocalViewPoint2, u As LocalViewPoint2, v As LocalViewPoint2, startAngleRadians As Double, sweepAngleRadians As Double)
            If center Is Nothing Then Throw New ArgumentNullException(NameOf(center))
            If u Is Nothing Then Throw New ArgumentNullException(NameOf(u))
            If v Is Nothing Then Throw New ArgumentNullException(NameOf(v))
            ' The sweep must be finite, nonzero and at most one full turn in magnitude. Its sign
            ' gives the direction: positive runs toward increasing t.
            If Not Finite(startAngleRadians) Then Throw New ArgumentException("Начальный угол должен быть конечным.", NameOf(startAngleRadians))
            If Not Finite(sweepAngleRadians) OrElse sweepAngleRadians = 0.0R OrElse Math.Abs(sweepAngleRadians) > Math.PI * 2.0R Then Throw New ArgumentOutOfRangeException(NameOf(sweepAngleRadians))
            ' Parallel or zero axis vectors would flatten the arc into a segment in the plan, so
            ' the constructor refuses them.
            If Not Independent(u, v) Then Throw New InvalidOperationException("Аналитическая кривая вырождается в проекции на плоскость плана.")
            ' Only the start angle is normalised into [0, 2π); the sweep keeps its sign. For
            ' example, a start of −π/2 is stored as 3π/2.
            Me.Center = center : Me.U = u : Me.V = v : Me.StartAngleRadians = NormalizeAngle(startAngleRadians) : Me.SweepAngleRadians = sweepAngleRadians
        End Sub
        Public ReadOnly Property Center() As LocalViewPoint2
        Public ReadOnly Property U() As LocalViewPoint2
        Public ReadOnly Property V() As LocalViewPoint2
        Public ReadOnly Property StartAngleRadians() As Double
        Public ReadOnly Property SweepAngleRadians() As Double
        ''' <summary>
        ''' Each coordinate reaches its extremes either at the arc's endpoints or where its
        ''' derivative is zero. For the U coordinate, −U.U·sin t + V.U·cos t = 0 gives t =
        ''' atan2(V.U, U.U) and that angle + π; the V coordinate is handled the same way. Only
        ''' stationary angles inside the arc are added. Example: for the unit circle with U=(1,0),
        ''' V=(0,1), start 0 and sweep π/2, the candidates are 0, π/2, π and 3π/2. Only 0 and π/2
        ''' lie inside the arc, so the bounds are [0,1]×[0,1].
        ''' </summary>
        Friend Overrides Sub IncludeBounds(bounds As ProjectionPlanLocalBoundsBuilder)
            IncludeAt(bounds, StartAngleRadians) : IncludeAt(bounds, StartAngleRadians + SweepAngleRadians)
            IncludeStationary(bounds, Math.Atan2(V.U, U.U)) : IncludeStationary(bounds, Math.Atan2(V.U, U.U) + Math.PI)
            IncludeStationary(bounds, Math.Atan2(V.V, U.V)) : IncludeStationary(bounds, Math.Atan2(V.V, U.V) + Math.PI)
        End Sub
        ''' <summary>
        ''' Uses the normalised start and the signed sweep, so arcs that are equal after
        ''' normalisation get the same key.
        ''' </summary>
        Friend Overrides Function CanonicalKey() As String
            Return "C:" & Number(Center.U) & ":" & Number(Center.V) & ":" & Number(U.U) & ":" & Number(U.V) & ":" & Number(V.U) & ":" & Number(V.V) & ":" & Number(StartAngleRadians) & ":" & Number(SweepAngleRadians)
        End Function
        Private Sub IncludeStationary(bounds As ProjectionPlanLocalBoundsBuilder, angle As Double)
            If AngleBelongs(angle) Then IncludeAt(bounds, angle)
        End Sub
        ''' <summary>
        ''' Evaluates the parametric point at the given angle; the angle does not have to be
        ''' normalised, since only its sine and cosine are used.
        ''' </summary>
        Private Sub IncludeAt(bounds As ProjectionPlanLocalBoundsBuilder, angle As Double)
            bounds.Include(Center.U + U.U * Math.Cos(angle) + V.U * Math.Sin(angle), Center.V + U.V * Math.Cos(angle) + V.V * Math.Sin(angle))
        End Sub
        ''' <summary>
        ''' A full turn contains every angle. Otherwise the code measures the counter-clockwise
        ''' distance from the start to the angle (positive sweep), or from the angle back to the
        ''' start (negative sweep), and compares it with the sweep magnitude. Example: start 3π/2,
        ''' sweep −π/2, angle π: PositiveDelta(π, 3π/2) = π/2 ≤ π/2, so the angle belongs.
        ''' </summary>
        Private Function AngleBelongs(angle As Double) As Boolean
            If Math.Abs(SweepAngleRadians) = Math.PI * 2.0R Then Return True
            If SweepAngleRadians > 0.0R Then Return PositiveDelta(StartAngleRadians, angle) <= SweepAngleRadians
            Return PositiveDelta(angle, StartAngleRadians) <= -SweepAngleRadians
        End Function
        ''' <summary>
        ''' VB's Mod on doubles keeps the sign of the dividend, so a negative remainder is shifted
        ''' up by one full turn. The result is the counter-clockwise distance from first to second.
        ''' </summary>
        Private Shared Function PositiveDelta(first As Double, second As Double) As Double
            Dim result = (second - first) Mod (Math.PI * 2.0R)
            If result < 0.0R Then result += Math.PI * 2.0R
            Return result
        End Function
        ''' <summary>
        ''' If the remainder is a tiny negative value, adding 2π can round to exactly 2π. The last
        ''' check folds that case back to 0 so the result stays in [0, 2π).
        ''' </summary>
        Private Shared Function NormalizeAngle(value As Double) As Double
            Dim result = value Mod (Math.PI * 2.0R)
            If result < 0.0R Then result += Math.PI * 2.0R
            If result = Math.PI * 2.0R Then result = 0.0R
            Return result
        End Function
        ''' <summary>
        ''' Tests linear independence with a 2D cross product. Each vector is first divided by its
        ''' largest absolute component, so very large or very small coordinates do not overflow or
        ''' underflow the product. Example: (2,4) and (1,2) scale to (0.5,1) and (0.5,1); the cross
        ''' product is 0, so they are rejected. Only an exact zero (or non-finite) cross product
        ''' fails, so nearly parallel vectors pass.
        ''' </summary>
        Private Shared Function Independent(first As LocalViewPoint2, second As LocalViewPoint2) As Boolean
            Dim firstScale = Math.Max(Math.Abs(first.U), Math.Abs(first.V)), secondScale = Math.Max(Math.Abs(second.U), Math.Abs(second.V))
            If firstScale = 0.0R OrElse secondScale = 0.0R Then Return False
            Dim cross = (first.U / firstScale) * (second.V / secondScale) - (first.V / firstScale) * (second.U / secondScale) : Return cross <> 0.0R AndAlso Finite(cross)
        End Function
        Private Shared Function Number(ByVal value As Double) As String
            Return value.ToString("R", CultureInfo.InvariantCulture)
        End Function
        Private Shared Function Finite(ByVal value As Double) As Boolean
            Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
        End Function
    End Class
    ''' <summary>
    ''' Plain holder for an axis-aligned box in plan-local U/V coordinates; it does not check that
    ''' each minimum is at most its maximum.
    ''' </summary>
    Friend NotInheritable Class ProjectionPlanLocalBounds
        Friend Sub New(minimumU As Double, maximumU As Double, minimumV As Double, maximumV As Double)
            Me.MinimumU = minimumU : Me.MaximumU = maximumU : Me.MinimumV = minimumV : Me.MaximumV = maximumV
        End Sub
        Friend ReadOnly Property MinimumU() As Double
        Friend ReadOnly Property MaximumU() As Double
        Friend ReadOnly Property MinimumV() As Double
        Friend ReadOnly Property MaximumV() As Double
    End Class
    ''' <summary>
    ''' An ordered chain of primitives, with a flag that marks whether the chain is closed. The
    ''' primitive order given by the caller is kept.
    ''' </summary>
    Friend NotInheritable Class ProjectionPlanRenderPath
        Private ReadOnly primitivesValue As ReadOnlyCollection(Of ProjectionPlanLocalPrimitive)
        Friend Sub New(primitives As IEnumerable(Of ProjectionPlanLocalPrimitive), closed As Boolean)
            If primitives Is Nothing Then Throw New ArgumentNullException(NameOf(primitives))
            ' A path must hold at least one primitive and no null entries, since every entry is
            ' asked for its canonical key.
            Dim itemsValue = primitives.ToArray() : If itemsValue.Length = 0 OrElse itemsValue.Any(Function(item) item Is Nothing) Then Throw New ArgumentException("Путь плана должен содержать примитивы.", NameOf(primitives))
            ' The sort key joins the primitive keys with "|" and ends with ":Z" for closed or ":O"
            ' for open paths. For example, one closed line from (0,0) to (1,0) gives
            ' "L:0:0:1:0:Z".
            primitivesValue = New ReadOnlyCollection(Of ProjectionPlanLocalPrimitive)(itemsValue) : Me.Closed = closed : SortKey = String.Join("|", itemsValue.Select(Function(item) item.CanonicalKey())) & If(closed, ":Z", ":O")
        End Sub
        Friend ReadOnly Property Primitives() As IReadOnlyList(Of ProjectionPlanLocalPrimitive)
            Get
                Return primitivesValue
            End Get
        End Property
        Friend ReadOnly Property Closed() As Boolean
        Friend ReadOnly Property SortKey() As String
    End Class
    ''' <summary>
    ''' Links one local primitive to an integer source segment index and a start/end parameter pair;
    ''' none of these values is range-checked here.
    ''' </summary>
    Friend NotInheritable Class ProjectionPlanRenderedAnchorSegment
        Friend Sub New(localPrimitive As ProjectionPlanLocalPrimitive, sourceSegmentIndex As Integer, startParameter As Double, endParameter As Double)
            If localPrimitive Is Nothing Then Throw New ArgumentNullException(NameOf(localPrimitive))
            Me.LocalPrimitive = localPrimitive : Me.SourceSegmentIndex = sourceSegmentIndex : Me.StartParameter = startParameter : Me.EndParameter = endParameter
        End Sub
        Friend ReadOnly Property LocalPrimitive() As ProjectionPlanLocalPrimitive
        Friend ReadOnly Property SourceSegmentIndex() As Integer
        Friend ReadOnly Property StartParameter() As Double
        Friend ReadOnly Property EndParameter() As Double
    End Class
    Friend NotInheritable Class ProjectionPlanRenderedAnchorCurve
        Private ReadOnly segmentsValue As ReadOnlyCollection(Of ProjectionPlanRenderedAnchorSegment)
        ''' <summary>
        ''' Same as the full constructor, with hasPhysicalElevation set to True.
        ''' </summary>
        Friend Sub New(primitiveKey As String, featureGeometryRevision As String, sourcePrimitive As ProjectionPlanPrimitive, path As ProjectionPlanRenderPath, segments As IEnumerable(Of ProjectionPlanRenderedAnchorSegment), endpointsEmitted As Boolean, interiorEmitted As Boolean)
            Me.New(primitiveKey, featureGeometryRevision, sourcePrimitive, path, segments, endpointsEmitted, interiorEmitted, True)
        End Sub
        Friend Sub New(primitiveKey As String, featureGeometryRevision As String, sourcePrimitive As ProjectionPlanPrimitive, path As ProjectionPlanRenderPath, segments As IEnumerable(Of ProjectionPlanRenderedAnchorSegment), endpointsEmitted As Boolean, interiorEmitted As Boolean, hasPhysicalElevation As Boolean)
            If String.IsNullOrWhiteSpace(primitiveKey) Then Throw New ArgumentException("Не задан ключ якорного примитива.", NameOf(primitiveKey))
            If String.IsNullOrWhiteSpace(featureGeometryRevision) Then Throw New ArgumentException("Не задана ревизия геометрии группы.", NameOf(featureGeometryRevision))
            If sourcePrimitive Is Nothing Then Throw New ArgumentNullException(NameOf(sourcePrimitive))
            If path Is Nothing Then Throw New ArgumentNullException(NameOf(path))
            If segments Is Nothing Then Throw New ArgumentNullException(NameOf(segments))
            ' Unlike path primitives, the segment list may be empty; only null entries are
            ' rejected.
            Dim segmentsValue = segments.ToArray() : If segmentsValue.Any(Function(item) item Is Nothing) Then Throw New ArgumentException("Описание кривой содержит пустой сегмент.", NameOf(segments))
            Me.PrimitiveKey = primitiveKey : Me.FeatureGeometryRevision = featureGeometryRevision : Me.SourcePrimitive = sourcePrimitive : Me.Path = path
            Me.segmentsValue = New ReadOnlyCollection(Of ProjectionPlanRenderedAnchorSegment)(segmentsValue) : Me.EndpointsEmitted = endpointsEmitted
            Me.InteriorEmitted = interiorEmitted : Me.HasPhysicalElevation = hasPhysicalElevation
        End Sub

        Friend ReadOnly Property PrimitiveKey() As String
        Friend ReadOnly Property FeatureGeometryRevision() As String
        Friend ReadOnly Property SourcePrimitive() As ProjectionPlanPrimitive
        Friend ReadOnly Property Path() As ProjectionPlanRenderPath
        Friend ReadOnly Property Segments() As IReadOnlyList(Of ProjectionPlanRenderedAnchorSegment)
            Get
                Return segmentsValue
            End Get
        End Property
        Friend ReadOnly Property EndpointsEmitted() As Boolean

        Friend ReadOnly Property InteriorEmitted() As Boolean

        Friend ReadOnly Property HasPhysicalElevation() As Boolean
    End Class
    ''' <summary>
    ''' Render output for one source geometry feature. It copies the feature's identity, role, kind,
    ''' ownership and appearance when it is built, and holds the rendered paths, the anchor curves
    ''' and the bounds.
    ''' </summary>
    Friend NotInheritable Class ProjectionPlanRenderFeature
        Private ReadOnly ownerSemanticKeysValue As ReadOnlyCollection(Of String), pathsValue As ReadOnlyCollection(Of ProjectionPlanRenderPath), renderedAnchorCurvesValue As ReadOnlyCollection(Of ProjectionPlanRenderedAnchorCurve)
        Friend Sub New(source As ProjectionPlanGeometryFeature, paths As IEnumerable(Of ProjectionPlanRenderPath), bounds As ProjectionPlanLocalBounds)
            ' Uses an empty anchor-curve list when the caller has none.
            Me.New(source, paths, bounds, Array.Empty(Of ProjectionPlanRenderedAnchorCurve)())
        End Sub
        Friend Sub New(source As ProjectionPlanGeometryFeature, paths As IEnumerable(Of ProjectionPlanRenderPath), bounds As ProjectionPlanLocalBounds, renderedAnchorCurves As IEnumerable(Of ProjectionPlanRenderedAnchorCurve))
            If source Is Nothing Then Throw New ArgumentNullException(NameOf(source))
            If paths Is Nothing Then Throw New ArgumentNullException(NameOf(paths))
            If bounds Is Nothing Then Throw New ArgumentNullException(NameOf(bounds))
            If renderedAnchorCurves Is Nothing Then Throw New ArgumentNullException(NameOf(renderedAnchorCurves))
            ' Ordinal ordering by SortKey makes the path order independent of input order and of
            ' the current culture.
            Dim pathsValue = paths.OrderBy(Function(item) item.SortKey, StringComparer.Ordinal).ToArray()
            Dim curvesValue = renderedAnchorCurves.ToArray()
            If curvesValue.Any(Function(item) item Is Nothing) Then Throw New ArgumentException("Группа содержит пустое описание выведенной якорной кривой.", NameOf(renderedAnchorCurves))
            SourceFeature = source : StableKey = source.StableKey : RawNativeId = source.RawNativeId
            SourceRole = source.SourceRole : SourceKind = source.SourceKind : OwnershipMode = source.OwnershipMode
            ' Takes a snapshot of the owner keys, so the feature keeps the keys it had at
            ' construction time.
            ownerSemanticKeysValue = New ReadOnlyCollection(Of String)(source.OwnerSemanticKeys.ToArray()) : Appearance = source.Appearance
            Me.pathsValue = New ReadOnlyCollection(Of ProjectionPlanRenderPath)(pathsValue)
            Me.renderedAnchorCurvesValue = New ReadOnlyCollection(Of ProjectionPlanRenderedAnchorCurve)(curvesValue)
            Me.Bounds = bounds
        End Sub
        Friend ReadOnly Property SourceFeature() As ProjectionPlanGeometryFeature
        Friend ReadOnly Property StableKey() As String
        Friend ReadOnly Property RawNativeId() As String
        Friend ReadOnly Property SourceRole() As String
        Friend ReadOnly Property SourceKind() As ProjectionPlanSourceKind
        Friend ReadOnly Property OwnershipMode() As ProjectionPlanOwnershipMode
        Friend ReadOnly Property OwnerSemanticKeys() As IReadOnlyList(Of String)
            Get
                Return ownerSemanticKeysValue
            End Get
        End Property
        Friend ReadOnly Property Appearance() As ProjectionPlanAppearance
        Friend ReadOnly Property Paths() As IReadOnlyList(Of ProjectionPlanRenderPath)
            Get
                Return pathsValue
            End Get
        End Property
        Friend ReadOnly Property RenderedAnchorCurves() As IReadOnlyList(Of ProjectionPlanRenderedAnchorCurve)
            Get
                Return renderedAnchorCurvesValue
            End Get
        End Property
        Friend ReadOnly Property Bounds() As ProjectionPlanLocalBounds
    End Class
    ''' <summary>
    ''' Records the identity of a source feature that could not be rendered, together with a
    ''' message, using the same identity fields as ProjectionPlanRenderFeature.
    ''' </summary>
    Friend NotInheritable Class ProjectionPlanRenderFailure
        Private ReadOnly ownerSemanticKeysValue As ReadOnlyCollection(Of String)
        Friend Sub New(source As ProjectionPlanGeometryFeature, message As String)
            ' Owner keys are copied into a snapshot here as well.
            StableKey = source.StableKey : RawNativeId = source.RawNativeId : SourceKind = source.SourceKind : OwnershipMode = source.OwnershipMode : ownerSemanticKeysValue = New ReadOnlyCollection(Of String)(source.OwnerSemanticKeys.ToArray()) : Me.Message = message
        End Sub
        Friend ReadOnly Property StableKey() As String
        Friend ReadOnly Property RawNativeId() As String
        Friend ReadOnly Property SourceKind() As ProjectionPlanSourceKind
        Friend ReadOnly Property OwnershipMode() As ProjectionPlanOwnershipMode
        Friend ReadOnly Property OwnerSemanticKeys() As IReadOnlyList(Of String)
            Get
                Return ownerSemanticKeysValue
            End Get
        End Property
        Friend ReadOnly Property Message() As String
    End Class
    ''' <summary>
    ''' Top-level result that gathers rendered features, failures and geometry quality issues, each
    ''' kept in the order it was supplied.
    ''' </summary>
    Friend NotInheritable Class ProjectionPlanRenderPayload
        Private ReadOnly featuresValue As ReadOnlyCollection(Of ProjectionPlanRenderFeature), failedFeaturesValue As ReadOnlyCollection(Of ProjectionPlanRenderFailure), qualityIssuesValue As ReadOnlyCollection(Of ProjectionPlanGeometryQualityIssue)
        Friend Sub New(features As IEnumerable(Of ProjectionPlanRenderFeature), failures As IEnumerable(Of ProjectionPlanRenderFailure), qualityIssues As IEnumerable(Of ProjectionPlanGeometryQualityIssue))
            featuresValue = New ReadOnlyCollection(Of ProjectionPlanRenderFeature)(features.ToArray()) : failedFeaturesValue = New ReadOnlyCollection(Of ProjectionPlanRenderFailure)(failures.ToArray()) : qualityIssuesValue = New ReadOnlyCollection(Of ProjectionPlanGeometryQualityIssue)(qualityIssues.ToArray())
        End Sub
        Friend ReadOnly Property Features() As IReadOnlyList(Of ProjectionPlanRenderFeature)
            Get
                Return featuresValue
            End Get
        End Property
        Friend ReadOnly Property FailedFeatures() As IReadOnlyList(Of ProjectionPlanRenderFailure)
            Get
                Return failedFeaturesValue
            End Get
        End Property
        Friend ReadOnly Property QualityIssues() As IReadOnlyList(Of ProjectionPlanGeometryQualityIssue)
            Get
                Return qualityIssuesValue
            End Get
        End Property
    End Class
End Namespace
