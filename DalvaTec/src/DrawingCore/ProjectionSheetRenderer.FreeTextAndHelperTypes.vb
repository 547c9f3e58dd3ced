' Places user free-text annotations on the sheet as glyph paths, formats level elevations, and
' decides which annotation axes run horizontally in each view. It also defines the renderer's
' small private record types for section picking, coordinate intervals, dimension spans, plan
' styles and plan feature results. ProjectionFallbackAxisGeometry turns bridge or support axes
' into local plan coordinates. It builds them from ProjectionFallbackAxisSegment pieces, each
' either a straight line or an arc derived from a bulge value. The segments' bounds include each
' arc's extreme points, not only the endpoints.
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Globalization

Namespace DrawingCore
Partial Public NotInheritable Class ProjectionSheetRenderer
    Implements IDisposable

    ''' <summary>
    ''' Builds the glyph at the origin first, then moves it so its measured bounds land at the
    ''' intent's paper position. Ownership of the glyph passes to the SheetGlyphPath, and the
    ''' Try/Finally makes sure it is disposed exactly once if anything fails.
    ''' </summary>
    Private Sub AddProjectionFreeText(ByVal document As SheetDocument, ByVal intent As ProjectionFreeTextIntent)
        Dim glyph As GraphicsPath = Nothing
        Try
            glyph = paperRenderer.CreateTextPath(intent.Text, 0.0, 0.0, document.Style.NoteTextHeightMm, "left", 0.0,
                                                 document.Style.FontKey)
            Dim bounds = glyph.GetBounds()
            Using transform As New Matrix
                ' The left edge moves to PaperTopLeft.X, and the bounds' Bottom moves to page
                ' height minus PaperTopLeft.Y, which flips the top-down paper Y. For example, page
                ' height 297, top-left (20, 30) and bounds left 0.4, bottom 2.5 give a shift of
                ' (19.6, 264.5), so the bounds end at left 20 and bottom 267.
                transform.Translate(CSng(intent.PaperTopLeft.X - bounds.Left),
                                    CSng(document.RenderSpec.PageFormat.HeightMm - intent.PaperTopLeft.Y - bounds.Bottom))
                glyph.Transform(transform)
            End Using
            ' Text that yields no points, such as an empty string, keeps occupiedBounds as
            ' RectangleF.Empty and is stored with hasGeometry False.
            Dim hasGeometry = glyph.PointCount > 0
            Dim occupiedBounds = RectangleF.Empty
            If hasGeometry Then
                occupiedBounds = glyph.GetBounds()
                ' The margin is half of TextGapMm, capped at 0.5 mm, and Inflate adds it on every
                ' side. TextGapMm 2 gives 0.5, and 0.6 gives 0.3.
                Dim gap = CSng(Math.Min(0.5, document.Style.TextGapMm * 0.5))
                occupiedBounds.Inflate(gap, gap)
            End If
            Dim path As New SheetGlyphPath(intent.Text, glyph, "user:" & intent.AnnotationId, False, RectangleF.Empty, hasGeometry,
                                           occupiedBounds)
            ' The path now owns the glyph. Clearing the local stops the Finally block from
            ' disposing a GraphicsPath that the document still holds.
            glyph = Nothing
            Try
                document.TextPaths.Add(path)
            Catch
                ' If adding to the document fails, the path is disposed here, because the Finally
                ' block no longer holds the glyph reference.
                path.Dispose()
                Throw
            End Try
        Finally
            If glyph IsNot Nothing Then glyph.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Rounds to three decimals with midpoints away from zero, then formats with an explicit sign
    ''' and the ru-RU decimal comma. For example, 1.2345 becomes "+1,235" and -2.5 becomes "-2,500".
    ''' </summary>
    Private Shared Function FormatLevelElevation(ByVal value As Double) As String
        Dim rounded = Math.Round(value, 3, MidpointRounding.AwayFromZero)
        ' The comparison is also true for negative zero, such as -0.0004 rounded to -0.0.
        ' Reassigning a literal 0.0 replaces it with positive zero, so the unsigned third format
        ' section gives "0,000".
        If rounded = 0.0 Then
            rounded = 0.0
        End If
        Return rounded.ToString("+0.000;-0.000;0.000", CultureInfo.GetCultureInfo("ru-RU"))
    End Function

    ''' <summary>
    ''' Returns True only for Front with X, Top with X and Left with Y. Every other view and axis
    ''' pairing counts as not horizontal.
    ''' </summary>
    Private Shared Function AnnotationAxisIsHorizontal(ByVal view As ProjectionKind, ByVal axis As SemanticAxis) As Boolean
        If view <> ProjectionKind.Front OrElse axis <> SemanticAxis.X Then
            If view <> ProjectionKind.Top OrElse axis <> SemanticAxis.X Then
                Return view = ProjectionKind.Left AndAlso axis = SemanticAxis.Y
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Delegates directly to the layout, passing both the view id and the kind.
    ''' </summary>
    Private Shared Function AnnotationViewOrigin(ByVal viewId As String, ByVal view As ProjectionKind, ByVal layout As ProjectionLayout) As PaperPoint2
        Return layout.ViewOrigin(viewId, view)
    End Function

End Class

Partial Public NotInheritable Class ProjectionSheetRenderer

    ''' <summary>
    ''' A hashable key made of a source element reference plus its revision string. Two owners match
    ''' only when FullReferenceEquals holds and the revisions are equal ordinally.
    ''' </summary>
    Private Structure SectionPickOwnerIdentity
        Implements IEquatable(Of SectionPickOwnerIdentity)

        Private ReadOnly Reference As SourceElementReference
        Private ReadOnly Revision As String

        Friend Sub New(ByVal reference As SourceElementReference, ByVal revision As String)
            Me.Reference = reference
            Me.Revision = revision
        End Sub

        Public Overloads Function Equals(ByVal other As SectionPickOwnerIdentity) As Boolean Implements IEquatable(Of SectionPickOwnerIdentity).Equals
            Return ProjectionSectionElementOverride.FullReferenceEquals(Reference, other.Reference) AndAlso String.Equals(Revision, other.Revision, StringComparison.Ordinal)
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            ' Boxed values of any other type, and Nothing, compare unequal.
            Return TypeOf obj Is SectionPickOwnerIdentity AndAlso Equals(CType(obj, SectionPickOwnerIdentity))
        End Function

        ''' <summary>
        ''' Chains the ordinal hashes of the reference's scope ids, raw id, semantic key, logical
        ''' kind, representation and the revision through AddHash, with null strings hashed as
        ''' empty. Equal identities must give equal hashes, so any field folded in here must also be
        ''' covered by the equality check. Each step reduces modulo 2147483647, so the final Long
        ''' always fits CInt.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return CInt(AddHash(AddHash(AddHash(AddHash(AddHash(AddHash(
                StringComparer.Ordinal.GetHashCode(If(Reference.Scope.BridgeId, String.Empty)) And Integer.MaxValue,
                StringComparer.Ordinal.GetHashCode(If(Reference.Scope.SupportAxisRawId, String.Empty))),
                StringComparer.Ordinal.GetHashCode(If(Reference.RawElementId, String.Empty))),
                StringComparer.Ordinal.GetHashCode(If(Reference.SemanticKey, String.Empty))),
                StringComparer.Ordinal.GetHashCode(If(Reference.LogicalKind, String.Empty))),
                CInt(Reference.Representation)),
                StringComparer.Ordinal.GetHashCode(If(Revision, String.Empty))))
        End Function

        ''' <summary>
        ''' A polynomial step with base 31, reduced modulo 2^31 - 1. Because current stays below
        ''' that modulus, current * 31 plus a masked value cannot overflow Long. For example,
        ''' current 10 and value 5 give 315.
        ''' </summary>
        Private Shared Function AddHash(ByVal current As Long, ByVal value As Integer) As Long
            Return (current * 31L + (value And 2147483647L)) Mod 2147483647L
        End Function
    End Structure

    ''' <summary>
    ''' An immutable numeric range. The midpoint is computed once in the constructor.
    ''' </summary>
    Private NotInheritable Class SectionCoordinateInterval
        Friend Sub New(ByVal minimum As Double, ByVal maximum As Double)
            Me.Minimum = minimum
            Me.Maximum = maximum
            ' Halving each end before adding avoids the overflow to infinity that summing two very
            ' large doubles could cause. For example, 2 and 6 give 4.
            Midpoint = minimum * 0.5 + maximum * 0.5
        End Sub

        Friend ReadOnly Property Minimum As Double

        Friend ReadOnly Property Maximum As Double

        Friend ReadOnly Property Midpoint As Double

    End Class

    ''' <summary>
    ''' Records one contour of a section owner, with its coordinate extent and its NetTopologySuite
    ''' polygon. ContourIndex identifies the contour within that owner.
    ''' </summary>
    Private NotInheritable Class SectionContourCandidate
        Friend Sub New(ByVal ownerId As String, ByVal contourIndex As Integer, ByVal minimum As Double, ByVal maximum As Double, ByVal polygon As NetTopologySuite.Geometries.Polygon)
            Me.OwnerId = ownerId
            Me.ContourIndex = contourIndex
            Me.Minimum = minimum
            Me.Maximum = maximum
            Me.Polygon = polygon
        End Sub

        Friend ReadOnly Property OwnerId As String

        Friend ReadOnly Property ContourIndex As Integer

        Friend ReadOnly Property Minimum As Double

        Friend ReadOnly Property Maximum As Double

        Friend ReadOnly Property Polygon As NetTopologySuite.Geometries.Polygon

    End Class

    ''' <summary>
    ''' The range one contour covers, tagged with the owner and contour index it came from.
    ''' </summary>
    Private NotInheritable Class SectionComponentInterval
        Friend Sub New(ByVal minimum As Double, ByVal maximum As Double, ByVal ownerId As String, ByVal contourIndex As Integer)
            Me.Minimum = minimum
            Me.Maximum = maximum
            Me.OwnerId = ownerId
            Me.ContourIndex = contourIndex
        End Sub

        Friend ReadOnly Property Minimum As Double

        Friend ReadOnly Property Maximum As Double

        Friend ReadOnly Property OwnerId As String

        Friend ReadOnly Property ContourIndex As Integer

    End Class

    ''' <summary>
    ''' A dimension range in section coordinates, with its label text and dimension id.
    ''' </summary>
    Private NotInheritable Class SectionDimensionSpan
        Friend Sub New(ByVal minimum As Double, ByVal maximum As Double, ByVal label As String, ByVal dimensionId As String)
            Me.Minimum = minimum
            Me.Maximum = maximum
            Me.Label = label
            Me.DimensionId = dimensionId
        End Sub

        Friend ReadOnly Property Minimum As Double

        Friend ReadOnly Property Maximum As Double

        Friend ReadOnly Property Label As String

        Friend ReadOnly Property DimensionId As String

    End Class

    ''' <summary>
    ''' A dimension span in paper X. The range, label, id and probe rectangle are fixed at
    ''' construction. The placement results (fit, glyph bounds and leader Y values) are settable so
    ''' that layout code can fill them in afterwards.
    ''' </summary>
    Private NotInheritable Class SectionPaperDimensionSpan
        Friend Sub New(ByVal minimumX As Double, ByVal maximumX As Double, ByVal label As String, ByVal dimensionId As String, ByVal probeBounds As RectangleF)
            Me.MinimumX = minimumX
            Me.MaximumX = maximumX
            Me.Label = label
            Me.DimensionId = dimensionId
            Me.ProbeBounds = probeBounds
        End Sub

        Friend ReadOnly Property MinimumX As Double

        Friend ReadOnly Property MaximumX As Double

        Friend ReadOnly Property MidpointX As Double
            Get
                ' Uses the same halving order as SectionCoordinateInterval. For example, 10 and 30
                ' give 20.
                Return MinimumX * 0.5 + MaximumX * 0.5
            End Get
        End Property

        Friend ReadOnly Property Label As String

        Friend ReadOnly Property DimensionId As String

        Friend ReadOnly Property ProbeBounds As RectangleF

        Friend Property FitsInside As Boolean

        Friend Property GlyphBounds As RectangleF

        Friend Property LaunchY As Double

        Friend Property LeaderEndY As Double

    End Class

    ''' <summary>
    ''' One X position of a dimension edge, tagged with the dimension it belongs to.
    ''' </summary>
    Private NotInheritable Class SectionDimensionBoundary
        Friend Sub New(ByVal x As Double, ByVal dimensionId As String)
            Me.X = x
            Me.DimensionId = dimensionId
        End Sub

        Friend ReadOnly Property X As Double

        Friend ReadOnly Property DimensionId As String

    End Class

    ''' <summary>
    ''' A start/end pair. Nothing here requires StartValue to be less than or equal to EndValue.
    ''' </summary>
    Private NotInheritable Class TopBoundaryInterval
        Friend Sub New(ByVal startValue As Double, ByVal endValue As Double)
            Me.StartValue = startValue
            Me.EndValue = endValue
        End Sub

        Friend ReadOnly Property StartValue As Double

        Friend ReadOnly Property EndValue As Double

    End Class

    ''' <summary>
    ''' A possible section coordinate with its count, a flag marking a legacy midpoint, and its
    ''' distance from the overall midpoint, all kept for later comparison.
    ''' </summary>
    Private NotInheritable Class SectionCoordinateCandidate
        Friend Sub New(ByVal value As Double, ByVal potentialCount As Integer, ByVal isLegacyMidpoint As Boolean, ByVal distanceFromOverallMidpoint As Double)
            Me.Value = value
            Me.PotentialCount = potentialCount
            Me.IsLegacyMidpoint = isLegacyMidpoint
            Me.DistanceFromOverallMidpoint = distanceFromOverallMidpoint
        End Sub

        Friend ReadOnly Property Value As Double

        Friend ReadOnly Property PotentialCount As Integer

        Friend ReadOnly Property IsLegacyMidpoint As Boolean

        Friend ReadOnly Property DistanceFromOverallMidpoint As Double

    End Class

    ''' <summary>
    ''' Groups an owner's transformed triangles with its vertex coordinates. The interval uses the
    ''' first and last entries as minimum and maximum, so the array must be non-empty (index 0
    ''' throws otherwise) and is expected in ascending order.
    ''' </summary>
    Private NotInheritable Class SectionCoordinateOwner
        Friend Sub New(ByVal transformedTriangles As List(Of Double()), ByVal vertexCoordinates As Double())
            Me.TransformedTriangles = transformedTriangles
            Me.VertexCoordinates = vertexCoordinates
            Interval = New SectionCoordinateInterval(vertexCoordinates(0), vertexCoordinates(vertexCoordinates.Length - 1))
        End Sub

        Friend ReadOnly Property TransformedTriangles As List(Of Double())

        Friend ReadOnly Property VertexCoordinates As IReadOnlyList(Of Double)

        Friend ReadOnly Property Interval As SectionCoordinateInterval

    End Class

    ''' <summary>
    ''' A fallback plan axis identified by role and raw id. First is its starting point. Anchor is
    ''' set only for supports. The geometry is built only through the two factory methods.
    ''' </summary>
    Private NotInheritable Class ProjectionFallbackAxisGeometry
        Private ReadOnly segmentsValue As ReadOnlyCollection(Of ProjectionFallbackAxisSegment)

        Private Sub New(ByVal role As String, ByVal rawId As String, ByVal first As LocalViewPoint2, ByVal anchor As LocalViewPoint2, ByVal segments As IEnumerable(Of ProjectionFallbackAxisSegment))
            Me.Role = role
            Me.RawId = rawId
            Me.First = first
            Me.Anchor = anchor
            ' Copies the sequence into an array, so later changes to the caller's collection do
            ' not affect Segments.
            segmentsValue = New ReadOnlyCollection(Of ProjectionFallbackAxisSegment)(segments.ToArray())
        End Sub

        ''' <summary>
        ''' Converts every vertex into plan coordinates. Each consecutive pair becomes a segment
        ''' using the bulge of the starting vertex, and zero-length pairs are skipped. A polyline
        ''' with fewer than two vertices, or with only coincident points, ends with no segments and
        ''' throws InvalidOperationException.
        ''' </summary>
        Friend Shared Function CreateBridge(ByVal frame As SourceFrame, ByVal axis As BridgePlanAxisSnapshot) As ProjectionFallbackAxisGeometry
            Dim points = axis.Vertices.Select(Function(vertex) ToPlanPoint(frame, vertex.Position)).ToArray()
            Dim segments As New List(Of ProjectionFallbackAxisSegment)
            For index = 0 To points.Length - 2
                Dim segment = ProjectionFallbackAxisSegment.Create(points(index), points(index + 1), axis.Vertices(index).Bulge)
                If segment IsNot Nothing Then segments.Add(segment)
            Next
            If segments.Count = 0 Then
                Throw New InvalidOperationException("Ось моста не содержит ненулевого сегмента в плане.")
            End If
            Return New ProjectionFallbackAxisGeometry("axisBridge", axis.AxisRawElementId, points(0), Nothing, segments)
        End Function

        ''' <summary>
        ''' A support axis is a single straight segment from AxisStart to AxisEnd. The intersection
        ''' point becomes the anchor, and a zero-length axis throws.
        ''' </summary>
        Friend Shared Function CreateSupport(ByVal frame As SourceFrame, ByVal support As BridgePlanSupportAnchor) As ProjectionFallbackAxisGeometry
            Dim first = ToPlanPoint(frame, support.AxisStart)
            Dim last = ToPlanPoint(frame, support.AxisEnd)
            Dim segment = ProjectionFallbackAxisSegment.Create(first, last, 0.0)
            If segment Is Nothing Then
                Throw New InvalidOperationException("Ось опоры не содержит ненулевого сегмента в плане.")
            End If
            Return New ProjectionFallbackAxisGeometry("axisPillar", support.AxisRawElementId, first, ToPlanPoint(frame, support.Intersection), {segment})
        End Function

        Friend ReadOnly Property Role As String

        Friend ReadOnly Property RawId As String

        Friend ReadOnly Property First As LocalViewPoint2

        Friend ReadOnly Property Anchor As LocalViewPoint2

        Friend ReadOnly Property Segments As IReadOnlyList(Of ProjectionFallbackAxisSegment)
            Get
                Return segmentsValue
            End Get
        End Property

        ''' <summary>
        ''' Both role and raw id must match exactly and case-sensitively.
        ''' </summary>
        Friend Function Matches(ByVal roleValue As String, ByVal rawIdValue As String) As Boolean
            Return String.Equals(Role, roleValue, StringComparison.Ordinal) AndAlso
                   String.Equals(RawId, rawIdValue, StringComparison.Ordinal)
        End Function

        ''' <summary>
        ''' Bounds come only from the segments, so First and Anchor add nothing beyond the segment
        ''' endpoints.
        ''' </summary>
        Friend Sub IncludeBounds(ByVal bounds As ViewGeometryBoundsBuilder)
            For Each segment In segmentsValue
                segment.IncludeBounds(bounds)
            Next
        End Sub

        ''' <summary>
        ''' Keeps the local X and Y and drops the local Z, projecting the point onto the plan.
        ''' </summary>
        Private Shared Function ToPlanPoint(ByVal frame As SourceFrame, ByVal point As ModelPoint3) As LocalViewPoint2
            Dim local = frame.ToLocal(point)
            Return New LocalViewPoint2(local.X, local.Y)
        End Function
    End Class

    Private NotInheritable Class ProjectionFallbackAxisSegment
        Private Sub New(ByVal first As LocalViewPoint2, ByVal last As LocalViewPoint2, ByVal center As LocalViewPoint2, ByVal radius As Double, ByVal startAngle As Double, ByVal sweep As Double)
            Me.First = first
            Me.Last = last
            Me.Center = center
            Me.Radius = radius
            Me.StartAngle = startAngle
            Me.Sweep = sweep
        End Sub

        ''' <summary>
        ''' Treats bulge as the tangent of a quarter of the arc's sweep. The center lies on the
        ''' chord's perpendicular bisector, at a signed distance of chord * (1 - bulge²) / (4 *
        ''' bulge). Example: from (0,0) to (2,0) with bulge 1, the sweep is π, the distance is 0,
        ''' the center is (1,0), the radius is 1 and the start angle is π.
        ''' </summary>
        Friend Shared Function Create(ByVal first As LocalViewPoint2, ByVal last As LocalViewPoint2, ByVal bulge As Double) As ProjectionFallbackAxisSegment
            Dim deltaU = last.U - first.U
            Dim deltaV = last.V - first.V
            Dim chord = Math.Sqrt(deltaU * deltaU + deltaV * deltaV)
            ' Coincident endpoints give no segment, and the callers either skip this case or
            ' throw.
            If chord = 0.0 Then Return Nothing
            ' Bulges within the threshold become straight segments with no center, which makes
            ' IsArc False.
            If Math.Abs(bulge) <= FallbackAxisBulgeThreshold Then Return New ProjectionFallbackAxisSegment(first, last, Nothing, 0.0, 0.0, 0.0)
            Dim sweep = 4.0 * Math.Atan(bulge)
            Dim sagitta = chord * (1.0 - bulge * bulge) / (4.0 * bulge)
            ' Offsets the chord midpoint along the left-hand unit normal (-deltaV, deltaU) / chord
            ' by the signed distance. A positive bulge gives a positive sweep.
            Dim center = New LocalViewPoint2(first.U + deltaU * 0.5 - deltaV / chord * sagitta, first.V + deltaV * 0.5 + deltaU / chord * sagitta)
            Dim radius = Math.Sqrt((first.U - center.U) * (first.U - center.U) + (first.V - center.V) * (first.V - center.V))
            Dim startAngle = Math.Atan2(first.V - center.V, first.U - center.U)
            Return New ProjectionFallbackAxisSegment(first, last, center, radius, startAngle, sweep)
        End Function

        Friend ReadOnly Property First As LocalViewPoint2

        Friend ReadOnly Property Last As LocalViewPoint2

        Friend ReadOnly Property Center As LocalViewPoint2

        Friend ReadOnly Property Radius As Double

        Friend ReadOnly Property StartAngle As Double

        Friend ReadOnly Property Sweep As Double

        Friend ReadOnly Property IsArc As Boolean
            Get
                Return Center IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' A circular arc can only reach its extreme U and V at its endpoints or at the cardinal
        ''' directions 0, π/2, π and 3π/2. Adding the cardinal points that lie inside the sweep
        ''' therefore gives tight bounds.
        ''' </summary>
        Friend Sub IncludeBounds(ByVal bounds As ViewGeometryBoundsBuilder)
            bounds.Include(First.U, First.V)
            bounds.Include(Last.U, Last.V)
            If Not IsArc Then Return
            Dim cardinalAngles As Double() = {0.0, Math.PI * 0.5, Math.PI, Math.PI * 1.5}
            For Each angle In cardinalAngles
                If AngleBelongs(angle) Then
                    bounds.Include(Center.U + Radius * Math.Cos(angle), Center.V + Radius * Math.Sin(angle))
                End If
            Next
        End Sub

        ''' <summary>
        ''' For a positive sweep, measures the counterclockwise turn from StartAngle to the angle.
        ''' For a negative sweep, measures the turn from the angle back to StartAngle and compares
        ''' it with |Sweep|. With start π and sweep π, the angle 3π/2 gives π/2 and is included,
        ''' while π/2 gives 3π/2 and is excluded.
        ''' </summary>
        Private Function AngleBelongs(ByVal angle As Double) As Boolean
            If Sweep > 0.0 Then Return PositiveDelta(StartAngle, angle) <= Sweep
            Return PositiveDelta(angle, StartAngle) <= -Sweep
        End Function

        Private Shared Function PositiveDelta(ByVal first As Double, ByVal second As Double) As Double
            ' VB Mod keeps the sign of the dividend, so a negative remainder is shifted into the
            ' range 0 to 2π.
            Dim delta = (second - first) Mod (Math.PI * 2.0)
            If delta < 0.0 Then delta += Math.PI * 2.0
            Return delta
        End Function
    End Class

    ''' <summary>
    ''' Optional stroke color, width and pattern overrides. A value left as Nothing means the
    ''' default applies. Inherited has no values, so its HasAnyOverride is False.
    ''' </summary>
    Private NotInheritable Class ResolvedPlanCategoryStyle
        Friend Shared ReadOnly Inherited As New ResolvedPlanCategoryStyle(Nothing, Nothing, Nothing)

        Friend Sub New(ByVal strokeRgbValue As Integer?, ByVal lineWidthMmValue As Double?, ByVal linePatternValue As ProjectionPlanLinePattern?)
            StrokeRgb = strokeRgbValue
            LineWidthMm = lineWidthMmValue
            LinePattern = linePatternValue
        End Sub

        Friend ReadOnly Property StrokeRgb As Integer?

        Friend ReadOnly Property LineWidthMm As Double?

        Friend ReadOnly Property LinePattern As ProjectionPlanLinePattern?

        Friend ReadOnly Property HasAnyOverride As Boolean
            Get
                Return StrokeRgb.HasValue OrElse LineWidthMm.HasValue OrElse LinePattern.HasValue
            End Get
        End Property
    End Class

    ''' <summary>
    ''' An immutable result of resolving plan features. It holds the features to draw, the raw ids
    ''' to suppress and quality notes.
    ''' </summary>
    Private NotInheritable Class ProjectionPlanFeatureEmissionResolution
        Private ReadOnly featuresValue As ReadOnlyCollection(Of ProjectionPlanRenderFeature)
        Private ReadOnly suppressedRawIdsValue As HashSet(Of String)
        Private ReadOnly qualityNotesValue As ReadOnlyCollection(Of String)

        Friend Sub New(ByVal features As IEnumerable(Of ProjectionPlanRenderFeature), ByVal suppressedRawIds As IEnumerable(Of String), ByVal qualityNotes As IEnumerable(Of String))
            featuresValue = New ReadOnlyCollection(Of ProjectionPlanRenderFeature)(features.ToArray())
            ' The set uses ordinal comparison, so duplicate suppressed ids collapse to one entry
            ' and differences in case keep ids distinct.
            suppressedRawIdsValue = New HashSet(Of String)(suppressedRawIds, StringComparer.Ordinal)
            qualityNotesValue = New ReadOnlyCollection(Of String)(qualityNotes.ToArray())
        End Sub

        Friend ReadOnly Property Features As IReadOnlyList(Of ProjectionPlanRenderFeature)
            Get
                Return featuresValue
            End Get
        End Property

        Friend ReadOnly Property SuppressedRawIds As ISet(Of String)
            Get
                Return suppressedRawIdsValue
            End Get
        End Property

        Friend ReadOnly Property QualityNotes As IReadOnlyList(Of String)
            Get
                Return qualityNotesValue
            End Get
        End Property
    End Class

    Partial Private NotInheritable Class ProjectionPlanViewComposition
        Private ReadOnly retainedSegmentsValue As ReadOnlyCollection(Of SupportHiddenLineSegment)
        Private ReadOnly featuresValue As ReadOnlyCollection(Of ProjectionPlanRenderFeature)
        ''' <summary>
        ''' Being a HashSet, it holds each rendered axis key at most once.
        ''' </summary>
        Private ReadOnly renderedAxisKeysValue As HashSet(Of String)
        Private ReadOnly fallbackAxesValue As ReadOnlyCollection(Of ProjectionFallbackAxisGeometry)
        Private ReadOnly qualityNotesValue As ReadOnlyCollection(Of String)
    End Class

End Class
End Namespace
