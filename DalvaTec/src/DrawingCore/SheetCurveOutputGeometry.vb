' Works out which parts of an elliptical sheet curve are actually inked, turns them into a
' GraphicsPath of cubic Béziers within a given millimetre error, and decides whether the painted
' stroke touches a rectangle or reaches outside it. Painted pieces come from walking the dash
' pattern by arc length. ArcLengthMap measures that arc length and converts dash boundaries back
' to angles; CurveLengthMm, and PaintedSpans whenever a pattern is set, both go through it. The
' clearance checks take PaintedSpans' output and bisect each span recursively. Each piece is
' settled either by an enclosing box or by a stroke cross-section, both carried with explicit
' rounding-error bounds, and a piece is reported unresolved when budgets or precision run out.
' Numerical and complexity limits raise InvalidDataException throughout, and the clearance entry
' points turn that exception from PaintedSpans into an unresolved result.
Imports System.Drawing.Drawing2D
Imports System.IO

Namespace DrawingCore
    Friend NotInheritable Class SheetCurveOutputGeometry
        ''' <summary>
        ''' Width, in mm, within which a dash boundary's arc-length position must be pinned when it
        ''' is turned back into an angle. PaintedSpans and CurveLengthMm use this default, while
        ''' CreatePath passes its own share of the output error instead.
        ''' </summary>
        Private Const DashBoundaryToleranceMm As Double = 0.0005R
        ''' <summary>
        ''' Cap on painted dash intervals per curve; BuildPaintedIntervals throws as soon as the
        ''' count goes past it.
        ''' </summary>
        Private Const MaximumPaintedSpans As Integer = 100000
        ''' <summary>
        ''' Shared cap on three things: Bézier segments in one path, dash and gap steps walked by
        ''' BuildPaintedIntervals, and quarter-turn pieces in one clearance span.
        ''' </summary>
        Private Const MaximumPathSegments As Integer = 200000
        ''' <summary>
        ''' Budget of SegmentBounds evaluations for one ArcLengthMap, counted over its construction
        ''' and every later ProgressAtLength call on the same instance.
        ''' </summary>
        Private Const MaximumArcLengthOperations As Integer = 2000000
        ''' <summary>
        ''' Bisection depth limit for bounding arc length; reaching it with a bracket still wider
        ''' than its tolerance raises a complexity failure.
        ''' </summary>
        Private Const MaximumArcLengthDepth As Integer = 56
        ''' <summary>
        ''' Cap on bisection steps when inverting length inside one leaf; the loop also exits early
        ''' once the midpoint can no longer be split in doubles.
        ''' </summary>
        Private Const MaximumInverseIterations As Integer = 64
        ''' <summary>
        ''' Total recursion nodes one clearance classification may visit across all of its spans;
        ''' ClearanceContext enforces it.
        ''' </summary>
        Private Const MaximumClearanceNodes As Integer = 200000
        ''' <summary>
        ''' Recursion depth after which a clearance piece that is still undecided is reported
        ''' unresolved.
        ''' </summary>
        Private Const MaximumClearanceDepth As Integer = 48
        ''' <summary>
        ''' Arc-length bound, in mm, at or below which an undecided clearance piece is not split
        ''' further and is reported unresolved.
        ''' </summary>
        Private Const ClearancePhysicalStopMm As Double = 0.0005R
        ''' <summary>
        ''' Largest residual evaluation error, in mm, that CrossSectionIntersectsRectangle accepts
        ''' for a near-contact decision, and also the most it will grow the rectangle by.
        ''' </summary>
        Private Const NumericalContactPhysicalCapMm As Double = 0.0000000001R
        ''' <summary>
        ''' Spacing of doubles just above 1. Every rounding allowance below is a multiple of it,
        ''' scaled by operand magnitudes.
        ''' </summary>
        Private Const MachineEpsilon As Double = 2.220446049250313E-16R

        ''' <summary>
        ''' Double-precision point or vector used for curve samples, derivatives and Bézier control
        ''' points before they are rounded to PointF.
        ''' </summary>
        Private Structure OutputPoint
            Friend ReadOnly X As Double
            Friend ReadOnly Y As Double

            Friend Sub New(ByVal x As Double, ByVal y As Double)
                Me.X = x
                Me.Y = y
            End Sub
        End Structure

        ''' <summary>
        ''' Axis-aligned rectangle held in doubles, so the clearance tests compare and widen its
        ''' edges without further single-precision rounding.
        ''' </summary>
        Private Structure ClearanceRectangle
            Friend ReadOnly Left As Double
            Friend ReadOnly Top As Double
            Friend ReadOnly Right As Double
            Friend ReadOnly Bottom As Double

            ''' <summary>
            ''' Copies the RectangleF edges. Right and Bottom are the float sums X+Width and
            ''' Y+Height, which ValidateClearanceArguments has already checked are finite.
            ''' </summary>
            Friend Sub New(ByVal bounds As RectangleF)
                Me.New(bounds.Left, bounds.Top, bounds.Right, bounds.Bottom)
            End Sub

            Friend Sub New(
                ByVal left As Double,
                ByVal top As Double,
                ByVal right As Double,
                ByVal bottom As Double)
                Me.Left = left
                Me.Top = top
                Me.Right = right
                Me.Bottom = bottom
            End Sub
        End Structure

        ''' <summary>
        ''' Two boxes that contain a piece of the painted stroke. One is an oriented box given by
        ''' projection ranges onto a tangent vector and its normal; the other is the axis-aligned
        ''' box that TryCreateEnclosure derives from it.
        ''' </summary>
        Private Structure ClearanceEnclosure
            Friend ReadOnly TangentX As Double
            Friend ReadOnly TangentY As Double
            Friend ReadOnly NormalX As Double
            Friend ReadOnly NormalY As Double
            ''' <summary>
            ''' These ranges are dot products with the stored tangent and normal vectors, not
            ''' coordinates in a normalised frame, so they can only be compared with projections
            ''' onto the same vectors.
            ''' </summary>
            Friend ReadOnly MinimumTangent As Double
            Friend ReadOnly MaximumTangent As Double
            Friend ReadOnly MinimumNormal As Double
            Friend ReadOnly MaximumNormal As Double
            ''' <summary>
            ''' Axis-aligned extents covering the oriented box, rounded outward.
            ''' </summary>
            Friend ReadOnly MinimumX As Double
            Friend ReadOnly MaximumX As Double
            Friend ReadOnly MinimumY As Double
            Friend ReadOnly MaximumY As Double

            Friend Sub New(
                ByVal tangentX As Double,
                ByVal tangentY As Double,
                ByVal normalX As Double,
                ByVal normalY As Double,
                ByVal minimumTangent As Double,
                ByVal maximumTangent As Double,
                ByVal minimumNormal As Double,
                ByVal maximumNormal As Double,
                ByVal minimumX As Double,
                ByVal maximumX As Double,
                ByVal minimumY As Double,
                ByVal maximumY As Double)
                Me.TangentX = tangentX
                Me.TangentY = tangentY
                Me.NormalX = normalX
                Me.NormalY = normalY
                Me.MinimumTangent = minimumTangent
                Me.MaximumTangent = maximumTangent
                Me.MinimumNormal = minimumNormal
                Me.MaximumNormal = maximumNormal
                Me.MinimumX = minimumX
                Me.MaximumX = maximumX
                Me.MinimumY = minimumY
                Me.MaximumY = maximumY
            End Sub
        End Structure

        ''' <summary>
        ''' State shared by every node of one clearance classification. It holds the target
        ''' rectangle, which of the two questions is asked, |U| + |V| as a bound on the curve's
        ''' speed per radian, and the node counter that caps the total work.
        ''' </summary>
        Private NotInheritable Class ClearanceContext
            Friend ReadOnly Bounds As ClearanceRectangle
            Friend ReadOnly DetectOutside As Boolean
            Friend ReadOnly RadiusBound As Double
            Private nodes As Integer

            Friend Sub New(
                ByVal bounds As ClearanceRectangle,
                ByVal detectOutside As Boolean,
                ByVal radiusBound As Double)
                Me.Bounds = bounds
                Me.DetectOutside = detectOutside
                Me.RadiusBound = radiusBound
            End Sub

            ''' <summary>
            ''' Reserves one node from the shared budget. After MaximumClearanceNodes successful
            ''' calls it keeps returning False, and callers turn that into an unresolved result.
            ''' </summary>
            Friend Function ConsumeNode() As Boolean
                If nodes >= MaximumClearanceNodes Then
                    Return False
                End If

                nodes += 1
                Return True
            End Function
        End Class

        ''' <summary>
        ''' Painted dash given as a range of arc length measured from the curve's start.
        ''' BuildPaintedIntervals produces it, and ArcLengthMap maps it back to angles.
        ''' </summary>
        Private Structure PaintedInterval
            Friend ReadOnly StartLength As Double
            Friend ReadOnly EndLength As Double

            Friend Sub New(ByVal startLength As Double, ByVal endLength As Double)
                Me.StartLength = startLength
                Me.EndLength = endLength
            End Sub
        End Structure

        ''' <summary>
        ''' Bracket on an arc length: the true length lies between Lower and Upper, up to the small
        ''' rounding slack that SegmentBounds allows.
        ''' </summary>
        Private Structure LengthBounds
            Friend ReadOnly Lower As Double
            Friend ReadOnly Upper As Double

            Friend Sub New(ByVal lower As Double, ByVal upper As Double)
                Me.Lower = lower
                Me.Upper = upper
            End Sub
        End Structure

        ''' <summary>
        ''' One leaf of the arc-length subdivision: a progress range, meaning the non-negative angle
        ''' travelled from the start angle, together with the bracket on the leaf's own arc length.
        ''' </summary>
        Private Structure RawArcLengthLeaf
            Friend ReadOnly StartProgress As Double
            Friend ReadOnly EndProgress As Double
            Friend ReadOnly Lower As Double
            Friend ReadOnly Upper As Double

            Friend Sub New(
                ByVal startProgress As Double,
                ByVal endProgress As Double,
                ByVal lower As Double,
                ByVal upper As Double)
                Me.StartProgress = startProgress
                Me.EndProgress = endProgress
                Me.Lower = lower
                Me.Upper = upper
            End Sub
        End Structure

        ''' <summary>
        ''' A leaf plus the bracketed arc length of all leaves before it. With both, the length from
        ''' the curve start to any progress inside the leaf can be bracketed without revisiting
        ''' earlier leaves.
        ''' </summary>
        Private Structure ArcLengthLeaf
            Friend ReadOnly StartProgress As Double
            Friend ReadOnly EndProgress As Double
            Friend ReadOnly Lower As Double
            Friend ReadOnly Upper As Double
            Friend ReadOnly PrefixLower As Double
            Friend ReadOnly PrefixUpper As Double

            Friend Sub New(
                ByVal source As RawArcLengthLeaf,
                ByVal prefixLower As Double,
                ByVal prefixUpper As Double)
                StartProgress = source.StartProgress
                EndProgress = source.EndProgress
                Lower = source.Lower
                Upper = source.Upper
                Me.PrefixLower = prefixLower
                Me.PrefixUpper = prefixUpper
            End Sub

            ''' <summary>
            ''' Bracket on the arc length from the curve start to this leaf's end; for the final
            ''' leaf it brackets the total length.
            ''' </summary>
            Friend ReadOnly Property EndLower As Double
                Get
                    Return PrefixLower + Lower
                End Get
            End Property

            Friend ReadOnly Property EndUpper As Double
                Get
                    Return PrefixUpper + Upper
                End Get
            End Property
        End Structure

        ''' <summary>
        ''' Maps arc length along a curve to progress, the absolute angle travelled from
        ''' StartAngleRadians. Exact circles use length divided by radius. Other ellipses get a list
        ''' of leaves with bracketed lengths, built once, and later queries only refine inside a
        ''' single leaf. Direction keeps the sweep's sign, so callers rebuild signed angles as start
        ''' + Direction × progress.
        ''' </summary>
        Private NotInheritable Class ArcLengthMap
            Private ReadOnly curveValue As SheetCurve
            ''' <summary>
            ''' Zero unless TryGetCircleRadius succeeded; a nonzero value selects the closed-form
            ''' circle route in both the constructor and ProgressAtLength.
            ''' </summary>
            Private ReadOnly circleRadius As Double
            Private ReadOnly boundaryTolerance As Double
            Private ReadOnly lengthTolerance As Double
            ''' <summary>
            ''' Left as Nothing for circles; the leaf route is only reached when circleRadius is 0.
            ''' </summary>
            Private ReadOnly leaves As List(Of ArcLengthLeaf)
            ''' <summary>
            ''' Counts SegmentBounds calls over the map's whole life. ProgressAtLength keeps adding
            ''' to it, so all dash boundaries converted through one map share the
            ''' MaximumArcLengthOperations budget.
            ''' </summary>
            Private operations As Integer

            Friend Sub New(ByVal curve As SheetCurve, ByVal boundaryToleranceMm As Double)
                curveValue = curve
                boundaryTolerance = boundaryToleranceMm
                ' One tenth of the boundary tolerance is spent on the length brackets; the rest is
                ' left for locating a length inside a leaf. With the default 0.0005 mm, the leaves
                ' together must bracket the total within 0.00005 mm.
                lengthTolerance = boundaryToleranceMm * 0.1R
                If Not Finite(lengthTolerance) OrElse lengthTolerance <= 0.0R Then
                    Throw NumericalFailure()
                End If

                ' A zero sweep yields a TotalLength of 0 on both routes, so the final check in
                ' this constructor rejects it.
                Direction = Math.Sign(curve.SweepAngleRadians)
                AbsoluteSweep = Math.Abs(curve.SweepAngleRadians)
                Dim radius As Double
                ' Only an exactly circular parametrisation takes the closed-form route. A radius
                ' left at 0 selects the leaf route.
                If TryGetCircleRadius(curve, radius) Then
                    circleRadius = radius
                End If

                If circleRadius > 0.0R Then
                    TotalLength = circleRadius * AbsoluteSweep
                Else
                    leaves = BuildCertifiedLeaves()
                    ' The last leaf's prefix bounds plus its own bounds bracket the whole curve
                    ' length.
                    Dim minimum As Double = leaves(leaves.Count - 1).EndLower
                    Dim maximum As Double = leaves(leaves.Count - 1).EndUpper
                    ' Leaf widths were budgeted to sum to lengthTolerance; the extra millionth
                    ' only absorbs rounding in the prefix sums.
                    If maximum - minimum > lengthTolerance * 1.000001R Then
                        Throw NumericalFailure()
                    End If

                    ' Taking the bracket's midpoint puts the reported length within half the
                    ' bracket width of the true value.
                    TotalLength = (minimum + maximum) * 0.5R
                End If

                If Not Finite(TotalLength) OrElse TotalLength <= 0 Then
                    Throw NumericalFailure()
                End If
            End Sub

            Friend ReadOnly Property Direction As Double
            ''' <summary>
            ''' Progress always runs from 0 to AbsoluteSweep, whichever way the curve turns.
            ''' </summary>
            Friend ReadOnly Property AbsoluteSweep As Double
            Friend ReadOnly Property TotalLength As Double

            ''' <summary>
            ''' Inverts arc length to progress. Lengths at or beyond the ends clamp to 0 or
            ''' AbsoluteSweep, and circles simply divide by the radius. Other curves pick the leaf
            ''' whose end bracket reaches the length, snap to a leaf edge when both bounds there lie
            ''' within boundaryTolerance, and otherwise bisect progress inside the leaf. Throws
            ''' InvalidDataException when no progress can be pinned within boundaryTolerance.
            ''' </summary>
            Friend Function ProgressAtLength(ByVal length As Double) As Double
                If length <= 0.0R Then
                    Return 0.0R
                End If
                If length >= TotalLength Then
                    Return AbsoluteSweep
                End If

                If circleRadius > 0.0R Then
                    ' Example: radius 5 and length 7.5 give progress 1.5 radians.
                    Return length / circleRadius
                End If

                Dim leaf As ArcLengthLeaf = FindLeaf(length)
                ' Snapping requires both bounds of the prefix to lie within tolerance, so the true
                ' length at the leaf start is within tolerance too.
                If Math.Max(Math.Abs(length - leaf.PrefixLower), Math.Abs(leaf.PrefixUpper - length)) <= boundaryTolerance Then
                    Return leaf.StartProgress
                End If
                If Math.Max(Math.Abs(length - leaf.EndLower), Math.Abs(leaf.EndUpper - length)) <= boundaryTolerance Then
                    Return leaf.EndProgress
                End If

                Dim lower As Double = leaf.StartProgress
                Dim upper As Double = leaf.EndProgress
                ' Each step brackets the length from the leaf start to middle and keeps the half
                ' that must contain the target. When the target falls inside the bracket, the
                ' bracket's centre decides.
                For iteration As Integer = 1 To MaximumInverseIterations
                    Dim middle As Double = (lower + upper) * 0.5R
                    If middle <= lower OrElse middle >= upper Then
                        Exit For
                    End If

                    ' Bounding from the leaf start, not the curve start, keeps each step's work to
                    ' one leaf; adding the stored prefix brackets then gives the length from the
                    ' curve start.
                    Dim prefix As LengthBounds = BoundSegment(leaf.StartProgress, middle, lengthTolerance, MaximumArcLengthDepth)
                    Dim prefixLower As Double = leaf.PrefixLower + prefix.Lower
                    Dim prefixUpper As Double = leaf.PrefixUpper + prefix.Upper
                    If Math.Max(Math.Abs(length - prefixLower), Math.Abs(prefixUpper - length)) <= boundaryTolerance Then
                        Return middle
                    End If
                    ' A target below every possible prefix length puts the progress before middle;
                    ' a target above every possible prefix length puts it after.
                    If length < prefixLower Then
                        upper = middle
                    ElseIf length > prefixUpper Then
                        lower = middle
                    ElseIf length <= (prefixLower + prefixUpper) * 0.5R Then
                        upper = middle
                    Else
                        lower = middle
                    End If
                Next

                ' The loop ended without an early return, so the final midpoint is checked once
                ' more. A result on the leaf's own edge is rejected, because edges would already
                ' have been snapped above.
                Dim progress As Double = (lower + upper) * 0.5R
                If Not Finite(progress) OrElse progress <= leaf.StartProgress OrElse progress >= leaf.EndProgress Then
                    Throw NumericalFailure()
                End If

                Dim boundedPrefix As LengthBounds = BoundSegment(leaf.StartProgress, progress, lengthTolerance, MaximumArcLengthDepth)
                Dim actualLower As Double = leaf.PrefixLower + boundedPrefix.Lower
                Dim actualUpper As Double = leaf.PrefixUpper + boundedPrefix.Upper
                ' Fails rather than return a progress whose length may be more than
                ' boundaryTolerance from the requested one.
                If Math.Max(Math.Abs(length - actualLower), Math.Abs(actualUpper - length)) > boundaryTolerance Then
                    Throw NumericalFailure()
                End If

                Return progress
            End Function

            ''' <summary>
            ''' Splits the sweep into equal pieces no wider than a quarter turn and shares the
            ''' tolerance evenly between them. Each piece is bisected until its bracket is narrow
            ''' enough, and prefix sums are then accumulated. Example: a full turn of 2π makes four
            ''' pieces, each allowed lengthTolerance/4 of bracket width. The quarter-turn limit also
            ''' keeps the cosine of each half-width positive in SegmentBounds.
            ''' </summary>
            Private Function BuildCertifiedLeaves() As List(Of ArcLengthLeaf)
                Dim raw As New List(Of RawArcLengthLeaf)()
                Dim angularSegments As Integer = Math.Max(1, CInt(Math.Ceiling(AbsoluteSweep / (Math.PI * 0.5R))))
                For index As Integer = 0 To angularSegments - 1
                    Dim firstProgress As Double = AbsoluteSweep * index / angularSegments
                    ' The last piece ends exactly at AbsoluteSweep, so repeated division cannot
                    ' leave a gap or an overshoot at the end.
                    Dim lastProgress As Double = If(
                        index = angularSegments - 1,
                        AbsoluteSweep,
                        AbsoluteSweep * (index + 1) / angularSegments)
                    BuildLeafSegment(firstProgress, lastProgress, lengthTolerance / angularSegments, MaximumArcLengthDepth, raw)
                Next

                If raw.Count = 0 Then
                    Throw NumericalFailure()
                End If

                Dim result As New List(Of ArcLengthLeaf)(raw.Count)
                Dim lowerSum As Double
                Dim upperSum As Double
                ' Prefix sums are read before the leaf itself is added, so each leaf records the
                ' bracket up to its own start.
                For Each leaf As RawArcLengthLeaf In raw
                    result.Add(New ArcLengthLeaf(leaf, lowerSum, upperSum))
                    lowerSum += leaf.Lower
                    upperSum += leaf.Upper
                Next

                If Not Finite(lowerSum) OrElse Not Finite(upperSum) OrElse
                   lowerSum < 0.0R OrElse upperSum < lowerSum Then
                    Throw NumericalFailure()
                End If

                Return result
            End Function

            ''' <summary>
            ''' Appends leaves depth first, in increasing progress order. A range whose bracket is
            ''' within tolerance becomes one leaf. Otherwise each half gets half the tolerance, so
            ''' the widths of all leaves from one call sum to at most the tolerance it was given.
            ''' Reaching the depth limit, or a midpoint equal to an end, throws.
            ''' </summary>
            Private Sub BuildLeafSegment(
                ByVal firstProgress As Double,
                ByVal lastProgress As Double,
                ByVal tolerance As Double,
                ByVal depth As Integer,
                ByVal result As ICollection(Of RawArcLengthLeaf))
                Dim bounds As LengthBounds = SegmentBounds(firstProgress, lastProgress)
                If bounds.Upper - bounds.Lower <= tolerance Then
                    result.Add(New RawArcLengthLeaf(firstProgress, lastProgress, bounds.Lower, bounds.Upper))
                    Return
                End If

                If depth <= 0 Then
                    Throw ComplexityFailure()
                End If

                Dim middle As Double = (firstProgress + lastProgress) * 0.5R
                ' A middle equal to an end means the range is too narrow to split in doubles.
                If middle <= firstProgress OrElse middle >= lastProgress Then
                    Throw NumericalFailure()
                End If

                BuildLeafSegment(firstProgress, middle, tolerance * 0.5R, depth - 1, result)
                BuildLeafSegment(middle, lastProgress, tolerance * 0.5R, depth - 1, result)
            End Sub

            ''' <summary>
            ''' Binary search for the first leaf whose upper end bound reaches length, which is the
            ''' earliest leaf that could contain it. Example: end bounds 1.0, 2.0 and 3.0 with
            ''' length 1.5 select the second leaf; a length above every bound selects the last one.
            ''' </summary>
            Private Function FindLeaf(ByVal length As Double) As ArcLengthLeaf
                Dim low As Integer
                Dim high As Integer = leaves.Count - 1
                Do While low < high
                    Dim middle As Integer = low + (high - low) \ 2
                    If length <= leaves(middle).EndUpper Then
                        high = middle
                    Else
                        low = middle + 1
                    End If
                Loop

                Return leaves(low)
            End Function

            ''' <summary>
            ''' Same bisection as BuildLeafSegment, but it only returns the summed bracket;
            ''' ProgressAtLength uses it for partial leaves. The tolerance halves at each level, so
            ''' the summed width stays within the tolerance passed in.
            ''' </summary>
            Private Function BoundSegment(
                ByVal firstProgress As Double,
                ByVal lastProgress As Double,
                ByVal tolerance As Double,
                ByVal depth As Integer) As LengthBounds
                Dim bounds As LengthBounds = SegmentBounds(firstProgress, lastProgress)
                If bounds.Upper - bounds.Lower <= tolerance Then
                    Return bounds
                End If
                If depth <= 0 Then
                    Throw ComplexityFailure()
                End If
                Dim middle As Double = (firstProgress + lastProgress) * 0.5R
                If middle <= firstProgress OrElse middle >= lastProgress Then
                    Throw NumericalFailure()
                End If

                Dim firstBounds As LengthBounds = BoundSegment(firstProgress, middle, tolerance * 0.5R, depth - 1)
                Dim secondBounds As LengthBounds = BoundSegment(middle, lastProgress, tolerance * 0.5R, depth - 1)
                Return New LengthBounds(
                    firstBounds.Lower + secondBounds.Lower,
                    firstBounds.Upper + secondBounds.Upper)
            End Function

            ''' <summary>
            ''' Brackets the arc length of one piece. The chord between its ends gives the lower
            ''' bound. The curve is an affine image of a circle arc whose end tangents meet at the
            ''' mid-angle point divided by the cosine of half the angular width. The path through
            ''' that corner encloses the convex arc, so its length is an upper bound. Points are
            ''' taken relative to Center, since distances do not depend on it.
            ''' </summary>
            Private Function SegmentBounds(
                ByVal firstProgress As Double,
                ByVal lastProgress As Double) As LengthBounds
                ' Every call counts against the map's lifetime budget, including calls made later
                ' from ProgressAtLength.
                operations += 1
                If operations > MaximumArcLengthOperations Then
                    Throw ComplexityFailure()
                End If

                Dim firstAngle As Double = curveValue.StartAngleRadians + Direction * firstProgress
                Dim lastAngle As Double = curveValue.StartAngleRadians + Direction * lastProgress
                Dim middleAngle As Double = (firstAngle + lastAngle) * 0.5R
                Dim first As OutputPoint = RelativePoint(firstAngle)
                Dim last As OutputPoint = RelativePoint(lastAngle)
                ' Example for a unit circle and a quarter-turn piece: the factor cos(π/4) ≈ 0.7071
                ' puts the corner about 1.4142 from the centre. The bounds are then the chord ≈
                ' 1.4142 and an upper bound of 1 + 1 = 2, around the true π/2 ≈ 1.5708. Widths of
                ' π or more make the factor non-positive and fail.
                Dim centralFactor As Double = Math.Cos((lastProgress - firstProgress) * 0.5R)
                If Not Finite(centralFactor) OrElse centralFactor <= 0.0R Then
                    Throw NumericalFailure()
                End If

                Dim centralPoint As OutputPoint = RelativePoint(middleAngle)
                Dim centralChord As New OutputPoint(
                    centralPoint.X / centralFactor,
                    centralPoint.Y / centralFactor)
                Dim lower As Double = Distance(first, last)
                Dim upper As Double = Distance(first, centralChord) + Distance(centralChord, last)
                If Not Finite(lower) OrElse Not Finite(upper) Then
                    Throw NumericalFailure()
                End If
                ' Small inversions from rounding, up to 1e-14 relative to the chord with a floor
                ' of 1, collapse to an empty bracket. Larger ones mean the bounds cannot be relied
                ' on.
                If upper < lower Then
                    If lower - upper <= Math.Max(1.0R, lower) * 1.0E-14R Then
                        upper = lower
                    Else
                        Throw NumericalFailure()
                    End If
                End If

                Return New LengthBounds(lower, upper)
            End Function

            ''' <summary>
            ''' Curve point without the centre offset: U cos + V sin.
            ''' </summary>
            Private Function RelativePoint(ByVal angle As Double) As OutputPoint
                Dim cos As Double = Math.Cos(angle)
                Dim sin As Double = Math.Sin(angle)
                Return New OutputPoint(
                    curveValue.U.X * cos + curveValue.V.X * sin,
                    curveValue.U.Y * cos + curveValue.V.Y * sin)
            End Function

            Private Shared Function Distance(
                ByVal first As OutputPoint,
                ByVal second As OutputPoint) As Double
                Return RobustHypot(second.X - first.X, second.Y - first.Y)
            End Function
        End Class

        ''' <summary>
        ''' Only shared members are used, and the private constructor prevents instances.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Splits a curve into its painted pieces using the default dash boundary tolerance; the
        ''' private overload below does the work.
        ''' </summary>
        Friend Shared Function PaintedSpans(ByVal curve As SheetCurve) As IReadOnlyList(Of SheetCurve)
            Return PaintedSpans(curve, DashBoundaryToleranceMm)
        End Function

        ''' <summary>
        ''' Returns the arc length in mm. It is exact for circles; otherwise it is the midpoint of a
        ''' bracket no wider than one tenth of DashBoundaryToleranceMm. Throws InvalidDataException
        ''' for a zero sweep or when the length cannot be bracketed within budget.
        ''' </summary>
        Friend Shared Function CurveLengthMm(ByVal curve As SheetCurve) As Double
            If curve Is Nothing Then
                Throw New ArgumentNullException(NameOf(curve))
            End If

            Return New ArcLengthMap(curve, DashBoundaryToleranceMm).TotalLength
        End Function

        ''' <summary>
        ''' Produces one undashed SheetCurve per painted interval, in order along the curve from its
        ''' start, except that a full curve's first and last dashes are joined. With an empty dash
        ''' pattern it returns the curve as a single solid span and never measures its length. The
        ''' result is empty when the phase puts the whole curve inside a gap, for example pattern
        ''' {1, 10}, phase 2 and length 5.
        ''' </summary>
        Private Shared Function PaintedSpans(
            ByVal curve As SheetCurve,
            ByVal boundaryToleranceMm As Double) As IReadOnlyList(Of SheetCurve)
            If curve Is Nothing Then
                Throw New ArgumentNullException(NameOf(curve))
            End If
            If Not Finite(boundaryToleranceMm) OrElse boundaryToleranceMm <= 0.0R Then
                Throw New ArgumentOutOfRangeException(NameOf(boundaryToleranceMm))
            End If

            Dim pattern As Double() = curve.DashPatternMm
            If pattern.Length = 0 Then
                Return New List(Of SheetCurve) From {
                CreateSolidSpan(curve, curve.StartAngleRadians, curve.SweepAngleRadians)
            }.AsReadOnly()
            End If

            Dim map As New ArcLengthMap(curve, boundaryToleranceMm)
            Dim intervals As List(Of PaintedInterval) = BuildPaintedIntervals(
            curve, pattern, map.TotalLength)
            Dim result As New List(Of SheetCurve)(intervals.Count)
            ' On a full curve, dashes that start at length 0 and end at the total length meet at
            ' the seam. They are emitted as one span that starts at the last dash and wraps past
            ' the end into the first. Example: total length 10 with painted intervals [0,2], [3,6]
            ' and [7,10] gives the wrapped span from 7 through 10 to 2, then [3,6]. A single
            ' interval is never merged.
            If curve.IsFull AndAlso intervals.Count > 1 AndAlso
       intervals(0).StartLength = 0.0R AndAlso
       intervals(intervals.Count - 1).EndLength = map.TotalLength Then
                Dim first As PaintedInterval = intervals(0)
                Dim last As PaintedInterval = intervals(intervals.Count - 1)
                Dim lastProgress As Double = map.ProgressAtLength(last.StartLength)
                Dim firstProgress As Double = map.ProgressAtLength(first.EndLength)
                ' Progress from the last dash's start to the sweep end, plus progress from the
                ' start to the first dash's end; Direction restores the sweep's sign.
                Dim sweep As Double = map.Direction *
         (map.AbsoluteSweep - lastProgress + firstProgress)
                result.Add(CreateSolidSpan(
             curve,
             curve.StartAngleRadians + map.Direction * lastProgress,
             sweep))
                For index As Integer = 1 To intervals.Count - 2
                    result.Add(CreateSpan(curve, intervals(index), map))
                Next
            Else
                For Each interval As PaintedInterval In intervals
                    result.Add(CreateSpan(curve, interval, map))
                Next
            End If

            Return result.AsReadOnly()
        End Function

        ''' <summary>
        ''' Builds a GraphicsPath with one figure per painted span, each made of cubic Béziers.
        ''' maxErrorMm is split into 80% for the gap between cubic and curve, 10% for dash boundary
        ''' placement and 10% for rounding coordinates to single precision. With the default 0.005
        ''' mm that gives 0.004, 0.0005 and 0.0005 mm. All segment counts are computed before the
        ''' path exists, so an over-budget curve throws without allocating one. The caller owns the
        ''' returned path.
        ''' </summary>
        Friend Shared Function CreatePath(
            ByVal curve As SheetCurve,
            Optional ByVal maxErrorMm As Double = 0.005R) As GraphicsPath
            If curve Is Nothing Then
                Throw New ArgumentNullException(NameOf(curve))
            End If
            If Not Finite(maxErrorMm) OrElse maxErrorMm <= 0.0R Then
                Throw New ArgumentOutOfRangeException(NameOf(maxErrorMm))
            End If

            Dim hermiteTolerance As Double = maxErrorMm * 0.8R
            Dim boundaryTolerance As Double = maxErrorMm * 0.1R
            Dim pointTolerance As Double = maxErrorMm * 0.1R
            ' Catches shares that underflow to zero or overflow when maxErrorMm is extremely small
            ' or large.
            If Not Finite(hermiteTolerance) OrElse
   Not Finite(boundaryTolerance) OrElse
   Not Finite(pointTolerance) OrElse
   hermiteTolerance <= 0.0R OrElse
   boundaryTolerance <= 0.0R OrElse
   pointTolerance <= 0.0R Then
                Throw New InvalidDataException("Невозможно распределить допуск вывода кривой.")
            End If
            Dim spans As IReadOnlyList(Of SheetCurve) =
            PaintedSpans(curve, boundaryTolerance)
            Dim segmentCounts As New List(Of Integer)(spans.Count)
            Dim total As Integer
            For Each span As SheetCurve In spans
                Dim count As Integer = HermiteSegmentCount(span, hermiteTolerance)
                ' Written as a subtraction, so the running total cannot overflow Integer before it
                ' is compared with MaximumPathSegments.
                If total > MaximumPathSegments - count Then
                    Throw ComplexityFailure()
                End If
                total += count
                segmentCounts.Add(count)
            Next

            Dim path As New GraphicsPath()
            Try
                For index As Integer = 0 To spans.Count - 1
                    AppendSpan(
                    path,
                    spans(index),
                    segmentCounts(index),
                    pointTolerance)
                Next
                Return path
            Catch
                path.Dispose()
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Turns one painted interval into a solid span by mapping both length ends to progress.
        ''' Throws when the end's progress is not past the start's, so no zero or reversed span is
        ''' produced.
        ''' </summary>
        Private Shared Function CreateSpan(
            ByVal curve As SheetCurve,
            ByVal interval As PaintedInterval,
            ByVal map As ArcLengthMap) As SheetCurve
            Dim firstProgress As Double = map.ProgressAtLength(interval.StartLength)
            Dim lastProgress As Double = map.ProgressAtLength(interval.EndLength)
            If lastProgress <= firstProgress Then
                Throw NumericalFailure()
            End If

            Return CreateSolidSpan(
            curve,
            curve.StartAngleRadians + map.Direction * firstProgress,
            map.Direction * (lastProgress - firstProgress))
        End Function

        ''' <summary>
        ''' Copies geometry, thickness, dimension id and colour into a new curve with the given
        ''' angles. It passes no dash pattern and a zero phase, so the span draws solid.
        ''' </summary>
        Private Shared Function CreateSolidSpan(
            ByVal curve As SheetCurve,
            ByVal startAngle As Double,
            ByVal sweepAngle As Double) As SheetCurve
            Return New SheetCurve(
            curve.Center,
            curve.U,
            curve.V,
            startAngle,
            sweepAngle,
            curve.Thickness,
            CType(Nothing, IEnumerable(Of Double)),
            0.0R,
            curve.DimensionId,
            curve.StrokeRgb)
        End Function

        ''' <summary>
        ''' Reports a radius only when U and V have exactly equal lengths and their normalised dot
        ''' product is exactly zero. Any rounding difference, however small, returns False and sends
        ''' callers to the general ellipse route. Example: U = (5, 0) with V = (0, 5) gives radius
        ''' 5; U = (5, 0) with V = (0, 5.0000001) does not. On False, radius is left unchanged.
        ''' </summary>
        Friend Shared Function TryGetCircleRadius(
            ByVal curve As SheetCurve,
            ByRef radius As Double) As Boolean
            Dim uLength As Double = RobustHypot(curve.U.X, curve.U.Y)
            Dim vLength As Double = RobustHypot(curve.V.X, curve.V.Y)
            If Not Finite(uLength) OrElse
       Not Finite(vLength) OrElse
       uLength <= 0.0R OrElse
       vLength <= 0.0R OrElse
       uLength <> vLength Then
                Return False
            End If

            Dim orthogonality As Double =
            (curve.U.X / uLength) * (curve.V.X / vLength) +
            (curve.U.Y / uLength) * (curve.V.Y / vLength)
            If orthogonality <> 0.0R Then
                Return False
            End If

            radius = uLength
            Return True
        End Function

        ''' <summary>
        ''' Asks whether any painted part of the stroke, thickness included, touches the rectangle
        ''' at its exact bounds. The code returns Intersects on a proven contact, Clear when every
        ''' piece is proven apart or nothing is painted, and Unresolved otherwise.
        ''' </summary>
        Friend Shared Function PaintedStrokeIntersectsRectangle(
            ByVal curve As SheetCurve,
            ByVal bounds As RectangleF) As SheetCurveClearanceResult
            ValidateClearanceArguments(curve, bounds)
            Return ClassifyPaintedStroke(
            curve,
            New ClearanceRectangle(bounds),
            detectOutside:=False)
        End Function

        ''' <summary>
        ''' Asks whether any painted part of the stroke reaches outside the rectangle grown by
        ''' toleranceMm on every side. Example: bounds 0..10 on both axes with the default 0.02 mm
        ''' become -0.02..10.02. Here Intersects means some stroke edge point is proven outside, and
        ''' Clear means every piece is proven inside. A zero tolerance is accepted.
        ''' </summary>
        Friend Shared Function PaintedStrokeOutsideRectangle(
            ByVal curve As SheetCurve,
            ByVal bounds As RectangleF,
            Optional ByVal toleranceMm As Double = 0.02R) As SheetCurveClearanceResult
            ValidateClearanceArguments(curve, bounds)
            If Not Finite(toleranceMm) OrElse toleranceMm < 0.0R Then
                Throw New ArgumentOutOfRangeException(NameOf(toleranceMm))
            End If

            Return ClassifyPaintedStroke(
            curve,
            New ClearanceRectangle(
                bounds.Left - toleranceMm,
                bounds.Top - toleranceMm,
                bounds.Right + toleranceMm,
                bounds.Bottom + toleranceMm),
            detectOutside:=True)
        End Function

        ''' <summary>
        ''' Finds the principal axes of the ellipse Center + U cos t + V sin t from the symmetric
        ''' matrix built from U and V. Its larger eigenvalue λ gives the major radius √λ, and since
        ''' the product of both radii is |det(U, V)|, the minor radius is |det| / √λ. Components are
        ''' first divided by their largest magnitude so the squares neither overflow nor underflow,
        ''' and the scale is restored afterwards.
        ''' </summary>
        Friend Shared Function DecomposeEllipse(
            ByVal curve As SheetCurve) As SheetEllipseDecomposition
            If curve Is Nothing Then
                Throw New ArgumentNullException(NameOf(curve))
            End If

            Dim scale As Double = Math.Max(
            Math.Max(Math.Abs(curve.U.X), Math.Abs(curve.U.Y)),
            Math.Max(Math.Abs(curve.V.X), Math.Abs(curve.V.Y)))
            If Not Finite(scale) OrElse scale <= 0.0R Then
                Throw NumericalFailure()
            End If

            Dim ux As Double = curve.U.X / scale
            Dim uy As Double = curve.U.Y / scale
            Dim vx As Double = curve.V.X / scale
            Dim vy As Double = curve.V.Y / scale
            Dim xx As Double = ux * ux + vx * vx
            Dim xy As Double = ux * uy + vx * vy
            Dim yy As Double = uy * uy + vy * vy
            Dim trace As Double = xx + yy
            ' Square root of the squared eigenvalue gap, computed with RobustHypot so it cannot
            ' overflow.
            Dim difference As Double = RobustHypot(xx - yy, 2.0R * xy)
            Dim robustEigenvalue As Double = (trace + difference) * 0.5R
            If Not Finite(robustEigenvalue) OrElse robustEigenvalue <= 0.0R Then
                Throw NumericalFailure()
            End If

            Dim axisX As Double
            Dim axisY As Double
            ' With no cross term the axes are the coordinate axes; a tie, as for a circle, picks
            ' the X axis.
            If xy = 0.0R Then
                If xx >= yy Then
                    axisX = 1.0R
                    axisY = 0.0R
                Else
                    axisX = 0.0R
                    axisY = 1.0R
                End If
            Else
                ' Both vectors are eigenvectors for λ in exact arithmetic. The longer one is used,
                ' because the shorter can lose most of its digits to cancellation.
                Dim firstX As Double = xy
                Dim firstY As Double = robustEigenvalue - xx
                Dim secondX As Double = robustEigenvalue - yy
                Dim secondY As Double = xy
                If firstX * firstX + firstY * firstY >= secondX * secondX + secondY * secondY Then
                    axisX = firstX
                    axisY = firstY
                Else
                    axisX = secondX
                    axisY = secondY
                End If

                Dim axisLength As Double = RobustHypot(axisX, axisY)
                If Not Finite(axisLength) OrElse axisLength = 0.0R Then
                    Throw NumericalFailure()
                End If
                axisX /= axisLength
                axisY /= axisLength
            End If

            ' Normalises the sign so the major axis points to positive X, or to positive Y when it
            ' is vertical; the result then does not depend on the eigenvector's arbitrary sign.
            If axisX < 0.0R OrElse
    (axisX = 0.0R AndAlso axisY < 0.0R) Then
                axisX = -axisX
                axisY = -axisY
            End If

            ' The minor axis is the major axis turned a quarter turn, as (−y, x).
            Dim otherX As Double = -axisY
            Dim otherY As Double = axisX
            ' A zero determinant means U and V are parallel, a degenerate ellipse with no minor
            ' radius.
            Dim determinant As Double = ux * vy - uy * vx
            If Not Finite(determinant) OrElse determinant = 0.0R Then
                Throw NumericalFailure()
            End If

            Dim radicand As Double = robustEigenvalue
            Dim majorRadius As Double = scale * Math.Sqrt(radicand)
            Dim minorRadius As Double = scale * Math.Abs(determinant) / Math.Sqrt(radicand)
            If Not Finite(majorRadius) OrElse Not Finite(minorRadius) OrElse
   majorRadius <= 0.0R OrElse minorRadius <= 0.0R Then
                Throw NumericalFailure()
            End If

            ' U expressed in the axis frame and divided by the radii gives the cosine and sine of
            ' where the curve's angle 0 lies on the axis-aligned ellipse, and Atan2 turns that
            ' into the rotation. Example: U = (3, 0) with V = (0, 2) gives axis (1, 0), radii 3
            ' and 2, rotation 0 and orientation +1.
            Dim majorLocal As Double =
            (curve.U.X * axisX + curve.U.Y * axisY) / majorRadius
            Dim minorLocal As Double =
            (curve.U.X * otherX + curve.U.Y * otherY) / minorRadius
            Dim rotation As Double = Math.Atan2(minorLocal, majorLocal)
            If Not Finite(rotation) Then
                Throw NumericalFailure()
            End If

            Return New SheetEllipseDecomposition(
            curve.Center,
            New PaperPoint2(axisX, axisY),
            New PaperPoint2(otherX, otherY),
            majorRadius,
            minorRadius,
            rotation,
            Math.Sign(determinant))
        End Function

        ''' <summary>
        ''' Walks the dash pattern along the curve from the phase offset, treating even entries as
        ''' painted and odd entries as gaps. The last step is cut off at totalLength.
        ''' </summary>
        Private Shared Function BuildPaintedIntervals(
            ByVal curve As SheetCurve,
            ByVal pattern As Double(),
            ByVal totalLength As Double) As List(Of PaintedInterval)
            If Not Finite(totalLength) OrElse totalLength < 0.0R Then
                Throw NumericalFailure()
            End If

            ' Each entry must increase the running sum, so zero, negative, non-finite or
            ' negligibly small entries fail.
            Dim patternLength As Double
            For Each segment As Double In pattern
                Dim nextLength As Double = patternLength + segment
                If Not Finite(nextLength) OrElse nextLength <= patternLength Then
                    Throw NumericalFailure()
                End If
                patternLength = nextLength
            Next

            ' Reduces the phase into [0, patternLength). A negative phase is shifted up; if that
            ' shift rounds to exactly patternLength, as for a phase of -1e-20 with pattern length
            ' 4, it wraps to 0.
            Dim phase As Double = curve.DashPhaseMm Mod patternLength
            If phase < 0.0R Then
                phase += patternLength
            End If
            If phase = patternLength Then
                phase = 0.0R
            End If
            If Not Finite(phase) Then
                Throw NumericalFailure()
            End If

            ' Skips whole entries covered by the phase. The loop stops at the last entry, so the
            ' remainder always comes from an existing one. Example: pattern {3, 1} with phase 5
            ' reduces to phase 1, which stays in entry 0 with 2 left.
            Dim segmentIndex As Integer
            Dim remaining As Double = phase
            Do While segmentIndex < pattern.Length - 1 AndAlso remaining >= pattern(segmentIndex)
                remaining -= pattern(segmentIndex)
                segmentIndex += 1
            Loop
            Dim segmentRemaining As Double = pattern(segmentIndex) - remaining

            Dim result As New List(Of PaintedInterval)()
            Dim length As Double
            Dim examinedSegments As Integer
            ' Continuing the example with totalLength 10: the walk paints [0,2], skips [2,3],
            ' paints [3,6], skips [6,7] and paints [7,10], with the last dash cut at the end.
            Do While length < totalLength
                examinedSegments += 1
                If examinedSegments > MaximumPathSegments Then
                    Throw ComplexityFailure()
                End If

                ' Snapping to totalLength when the current entry reaches it makes the final
                ' interval end exactly at the total, which the full-curve seam merge compares
                ' against.
                Dim nextLength As Double =
                If(segmentRemaining >= totalLength - length,
                   totalLength,
                   length + segmentRemaining)
                ' A step that does not advance, such as an entry tiny compared with the current
                ' length, would loop forever, so it fails instead.
                If Not Finite(nextLength) OrElse nextLength <= length Then
                    Throw ComplexityFailure()
                End If

                If segmentIndex Mod 2 = 0 Then
                    result.Add(New PaintedInterval(length, nextLength))
                    If result.Count > MaximumPaintedSpans Then
                        Throw ComplexityFailure()
                    End If
                End If

                length = nextLength
                ' The next entry is loaded only while the curve continues.
                If length < totalLength Then
                    segmentIndex = (segmentIndex + 1) Mod pattern.Length
                    segmentRemaining = pattern(segmentIndex)
                End If
            Loop

            Return result
        End Function

        ''' <summary>
        ''' Chooses how many equal angular steps keep each cubic within tolerance of the span. The
        ''' curve's fourth derivative in angle is bounded by |U| + |V|, and cubic Hermite
        ''' interpolation errs by at most step⁴/384 times that bound. So step = (384 × tolerance /
        ''' bound)^(1/4), capped at a quarter turn. Example: |U| = |V| = 5 and tolerance 0.004 give
        ''' 0.1536^(1/4) ≈ 0.626, so a full turn needs ceil(6.2832 / 0.626) = 11 segments.
        ''' </summary>
        Private Shared Function HermiteSegmentCount(
            ByVal span As SheetCurve,
            ByVal hermiteTolerance As Double) As Integer
            Dim radiusBound As Double =
            RobustHypot(span.U.X, span.U.Y) +
            RobustHypot(span.V.X, span.V.Y)
            If Not Finite(radiusBound) OrElse radiusBound <= 0.0R Then
                Throw NumericalFailure()
            End If
            Dim maximumStep As Double = Math.Pow(
            384.0R * hermiteTolerance / radiusBound,
            0.25R)
            If Not Finite(maximumStep) OrElse maximumStep <= 0.0R Then
                Throw NumericalFailure()
            End If
            maximumStep = Math.Min(maximumStep, Math.PI * 0.5R)
            Dim count As Double =
            Math.Ceiling(Math.Abs(span.SweepAngleRadians) / maximumStep)
            ' A zero sweep gives a count of 0 and fails here, as does an oversized count.
            If Not Finite(count) OrElse count < 1.0R OrElse count > MaximumPathSegments Then
                Throw ComplexityFailure()
            End If
            Return CInt(count)
        End Function

        ''' <summary>
        ''' Adds one figure of Bézier segments for a span, each segment being the cubic Hermite
        ''' interpolant of the curve between its end angles. The first and last angles are set
        ''' exactly to the span's ends. Each segment reuses the previous segment's rounded end
        ''' point, so neighbouring segments join at identical PointF values. Full spans are closed.
        ''' </summary>
        Private Shared Sub AppendSpan(
            ByVal path As GraphicsPath,
            ByVal span As SheetCurve,
            ByVal segmentCount As Integer,
            ByVal pointTolerance As Double)
            Dim startAngle As Double = span.StartAngleRadians
            Dim firstPoint As OutputPoint = Evaluate(span, startAngle)
            Dim firstPoint2 As PointF = ToPointF(firstPoint, pointTolerance)

            path.StartFigure()
            For segmentIndex As Integer = 0 To segmentCount - 1
                Dim firstAngle As Double = If(
                    segmentIndex = 0,
                    startAngle,
                    startAngle + span.SweepAngleRadians * segmentIndex / segmentCount)
                Dim lastAngle As Double = If(
                    segmentIndex = segmentCount - 1,
                    startAngle + span.SweepAngleRadians,
                    startAngle + span.SweepAngleRadians * (segmentIndex + 1) / segmentCount)
                Dim delta As Double = lastAngle - firstAngle
                Dim lastPoint As OutputPoint = Evaluate(span, lastAngle)
                Dim firstDerivative As OutputPoint = Derivative(span, firstAngle)
                Dim lastDerivative As OutputPoint = Derivative(span, lastAngle)
                ' Hermite-to-Bézier conversion: each control point sits one third of the angle
                ' step along the tangent from its end. The derivative is per radian while the
                ' Bézier parameter runs over the whole step, hence the factor delta.
                Dim firstControl As New OutputPoint(
                firstPoint.X + delta * firstDerivative.X / 3.0R,
                firstPoint.Y + delta * firstDerivative.Y / 3.0R)
                Dim secondControl As New OutputPoint(
                lastPoint.X - delta * lastDerivative.X / 3.0R,
                lastPoint.Y - delta * lastDerivative.Y / 3.0R)
                Dim lastPoint2 As PointF = ToPointF(lastPoint, pointTolerance)

                path.AddBezier(
            firstPoint2,
            ToPointF(firstControl, pointTolerance),
            ToPointF(secondControl, pointTolerance),
            lastPoint2)

                firstPoint = lastPoint
                firstPoint2 = lastPoint2
            Next

            If span.IsFull Then
                path.CloseFigure()
            End If
        End Sub

        ''' <summary>
        ''' Point on the curve at a given angle: Center + U cos + V sin.
        ''' </summary>
        Private Shared Function Evaluate(
            ByVal curve As SheetCurve,
            ByVal angle As Double) As OutputPoint
            Dim cos As Double = Math.Cos(angle)
            Dim sin As Double = Math.Sin(angle)
            Return New OutputPoint(
            curve.Center.X + curve.U.X * cos + curve.V.X * sin,
            curve.Center.Y + curve.U.Y * cos + curve.V.Y * sin)
        End Function

        ''' <summary>
        ''' Derivative of Evaluate with respect to the angle, per radian.
        ''' </summary>
        Private Shared Function Derivative(
            ByVal curve As SheetCurve,
            ByVal angle As Double) As OutputPoint
            Dim cos As Double = Math.Cos(angle)
            Dim sin As Double = Math.Sin(angle)
            Return New OutputPoint(
            -curve.U.X * sin + curve.V.X * cos,
            -curve.U.Y * sin + curve.V.Y * cos)
        End Function

        ''' <summary>
        ''' Rounds to single precision and fails if the rounded point moves by more than tolerance.
        ''' Example: near 1000 mm the float spacing is about 6.1e-5 mm, well within 0.0005 mm; near
        ''' 100000 mm it is about 0.0078 mm, so coordinates there throw with the default tolerance.
        ''' </summary>
        Private Shared Function ToPointF(
            ByVal value As OutputPoint,
            ByVal tolerance As Double) As PointF
            ' The range check comes first, so the conversion to Single cannot overflow to
            ' infinity.
            If Not Finite(value.X) OrElse Not Finite(value.Y) OrElse
       value.X < -Single.MaxValue OrElse value.X > Single.MaxValue OrElse
       value.Y < -Single.MaxValue OrElse value.Y > Single.MaxValue Then
                Throw NumericalFailure()
            End If

            Dim result As New PointF(CSng(value.X), CSng(value.Y))
            If Not Finite(result.X) OrElse Not Finite(result.Y) OrElse
       RobustHypot(result.X - value.X, result.Y - value.Y) > tolerance Then
                Throw New InvalidDataException(
                "Округление PointF превышает допуск вывода кривой.")
            End If

            Return result
        End Function

        ''' <summary>
        ''' Rejects a null curve, and rectangles with a non-finite position or size, a negative
        ''' size, or edges that overflow when X+Width or Y+Height is formed.
        ''' </summary>
        Private Shared Sub ValidateClearanceArguments(
            ByVal curve As SheetCurve,
            ByVal bounds As RectangleF)
            If curve Is Nothing Then
                Throw New ArgumentNullException(NameOf(curve))
            End If
            If Not Finite(bounds.X) OrElse Not Finite(bounds.Y) OrElse
       Not Finite(bounds.Width) OrElse Not Finite(bounds.Height) OrElse
       bounds.Width < 0.0F OrElse bounds.Height < 0.0F OrElse
       Not Finite(bounds.Right) OrElse Not Finite(bounds.Bottom) Then
                Throw New ArgumentException(
                "Прямоугольник проверки должен быть конечным и неотрицательным.",
                NameOf(bounds))
            End If
        End Sub

        ''' <summary>
        ''' Runs one question over all painted spans with a single shared node budget, cutting each
        ''' span into equal pieces of at most a quarter turn before recursing. A proven hit ends the
        ''' search at once. An unresolved piece is remembered, but later pieces are still checked,
        ''' because a later hit can still decide the answer. A curve whose painted spans cannot be
        ''' built is Unresolved.
        ''' </summary>
        Private Shared Function ClassifyPaintedStroke(
            ByVal curve As SheetCurve,
            ByVal bounds As ClearanceRectangle,
            ByVal detectOutside As Boolean) As SheetCurveClearanceResult
            Dim spans As IReadOnlyList(Of SheetCurve)
            Try
                spans = PaintedSpans(curve)
            Catch ex As InvalidDataException
                Return SheetCurveClearanceResult.Unresolved
            End Try

            If spans.Count = 0 Then
                Return SheetCurveClearanceResult.Clear
            End If

            ' |U| + |V| bounds the curve's speed per radian, so multiplying it by an angle width
            ' bounds a piece's arc length. It is taken from the original curve, whose U and V the
            ' spans copy.
            Dim radiusBound As Double =
            RobustHypot(curve.U.X, curve.U.Y) +
            RobustHypot(curve.V.X, curve.V.Y)
            If Not Finite(radiusBound) OrElse radiusBound <= 0.0R Then
                Return SheetCurveClearanceResult.Unresolved
            End If

            Dim context As New ClearanceContext(
            bounds,
            detectOutside,
            radiusBound)
            Dim unresolved As Boolean

            For Each span As SheetCurve In spans
                ' Pieces of at most a quarter turn let TryStrokeProjectionRange meet only a few
                ' extrema in each.
                Dim countValue As Double =
                Math.Ceiling(Math.Abs(span.SweepAngleRadians) / (Math.PI * 0.5R))
                If Not Finite(countValue) OrElse countValue < 1.0R OrElse
       countValue > MaximumPathSegments Then
                    Return SheetCurveClearanceResult.Unresolved
                End If

                Dim count As Integer = CInt(countValue)
                For index As Integer = 0 To count - 1
                    Dim firstAngle As Double =
                    If(index = 0,
                       span.StartAngleRadians,
                       span.StartAngleRadians + span.SweepAngleRadians * index / count)
                    Dim lastAngle As Double =
                    If(index = count - 1,
                       span.StartAngleRadians + span.SweepAngleRadians,
                       span.StartAngleRadians + span.SweepAngleRadians * (index + 1) / count)
                    Dim nodeResult As SheetCurveClearanceResult =
                    ClassifyClearanceNode(
                        span,
                        firstAngle,
                        lastAngle,
                        0,
                        context)
                    If nodeResult = SheetCurveClearanceResult.Intersects Then
                        Return nodeResult
                    End If
                    If nodeResult = SheetCurveClearanceResult.Unresolved Then
                        unresolved = True
                    End If
                Next
            Next

            Return If(
            unresolved,
            SheetCurveClearanceResult.Unresolved,
            SheetCurveClearanceResult.Clear)
        End Function

        ''' <summary>
        ''' Decides one angular piece. It first tries to prove the whole piece harmless from an
        ''' enclosure: inside the rectangle for the outside question, disjoint from it for the
        ''' contact question. Next it looks for a proven witness in the stroke cross-sections at
        ''' both ends and the middle. If neither settles the piece, it splits at the middle angle
        ''' and recurses, ending with Unresolved at the depth limit, at the arc-length stop, or when
        ''' the shared budget is gone.
        ''' </summary>
        Private Shared Function ClassifyClearanceNode(
            ByVal curve As SheetCurve,
            ByVal firstAngle As Double,
            ByVal lastAngle As Double,
            ByVal depth As Integer,
            ByVal context As ClearanceContext) As SheetCurveClearanceResult
            If Not context.ConsumeNode() Then
                Return SheetCurveClearanceResult.Unresolved
            End If

            Dim middleAngle As Double = (firstAngle + lastAngle) * 0.5R
            ' A middle equal to an end means the angles can no longer be split in doubles.
            If Not Finite(middleAngle) OrElse
        middleAngle = firstAngle OrElse middleAngle = lastAngle Then
                Return SheetCurveClearanceResult.Unresolved
            End If

            Dim enclosure As ClearanceEnclosure
            If Not TryCreateClearanceEnclosure(
            curve,
            firstAngle,
            middleAngle,
            lastAngle,
            enclosure) Then
                Return SheetCurveClearanceResult.Unresolved
            End If

            ' The containment and disjointness proofs cover the whole piece, thickness included,
            ' so either one settles it.
            If context.DetectOutside Then
                If EnclosureIsInside(enclosure, context.Bounds) Then
                    Return SheetCurveClearanceResult.Clear
                End If
            ElseIf EnclosureIsDisjoint(enclosure, context.Bounds) Then
                Return SheetCurveClearanceResult.Clear
            End If

            Dim firstCross0 As OutputPoint
            Dim firstCross1 As OutputPoint
            Dim firstCrossErrorBound As Double
            ' All three cross-sections reuse the same variables; each pass tests only the current
            ' angle's values.
            Dim crossSectionAngles() As Double = {
            firstAngle,
            middleAngle,
            lastAngle
        }
            For Each angle As Double In crossSectionAngles
                If Not TryNormalCrossSection(
                curve,
                angle,
                firstCross0,
                firstCross1,
                firstCrossErrorBound) Then
                    Return SheetCurveClearanceResult.Unresolved
                End If

                ' Cross-section end points lie on the stroke's edges. If the whole uncertainty box
                ' of either end lies past one side, ink is certainly outside.
                If context.DetectOutside Then
                    If UncertaintyBoxIsOutsideRectangle(
                    firstCross0, firstCrossErrorBound, context.Bounds) OrElse
               UncertaintyBoxIsOutsideRectangle(
                    firstCross1, firstCrossErrorBound, context.Bounds) Then
                        Return SheetCurveClearanceResult.Intersects
                    End If
                ElseIf CrossSectionIntersectsRectangle(
               firstCross0, firstCross1, firstCrossErrorBound, context.Bounds) Then
                    Return SheetCurveClearanceResult.Intersects
                End If
            Next

            ' Bound on this piece's arc length. Example: |U| + |V| = 10 and a width of 0.00004 rad
            ' give 0.0004 mm, under the 0.0005 mm stop, so the piece is left unresolved.
            Dim radiusBound As Double = context.RadiusBound *
            Math.Abs(lastAngle - firstAngle)
            If Not Finite(radiusBound) OrElse
        depth >= MaximumClearanceDepth OrElse
        radiusBound <= ClearancePhysicalStopMm Then
                Return SheetCurveClearanceResult.Unresolved
            End If

            Dim firstHalf As SheetCurveClearanceResult =
            ClassifyClearanceNode(
                curve,
                firstAngle,
                middleAngle,
                depth + 1,
                context)
            ' A hit in the first half returns before the second half spends any budget.
            If firstHalf = SheetCurveClearanceResult.Intersects Then
                Return firstHalf
            End If

            Dim secondHalf As SheetCurveClearanceResult =
            ClassifyClearanceNode(
                curve,
                middleAngle,
                lastAngle,
                depth + 1,
                context)
            If secondHalf = SheetCurveClearanceResult.Intersects Then
                Return secondHalf
            End If

            If firstHalf = SheetCurveClearanceResult.Unresolved OrElse
        secondHalf = SheetCurveClearanceResult.Unresolved Then
                Return SheetCurveClearanceResult.Unresolved
            End If

            Return SheetCurveClearanceResult.Clear
        End Function

        ''' <summary>
        ''' Builds the enclosure for a piece around the unit tangent at its middle angle. The
        ''' stroke's projection ranges onto the tangent and onto the normal (−ty, tx) form an
        ''' oriented box, and TryCreateEnclosure derives axis-aligned bounds from it. The tangent's
        ''' squared length, less its rounding error, must be positive, because it becomes the
        ''' divisor when the box is turned back into coordinates.
        ''' </summary>
        Private Shared Function TryCreateClearanceEnclosure(
            ByVal curve As SheetCurve,
            ByVal firstAngle As Double,
            ByVal middleAngle As Double,
            ByVal lastAngle As Double,
            ByRef result As ClearanceEnclosure) As Boolean
            Dim tangentX As Double
            Dim tangentY As Double
            Dim tangentError As Double
            If Not TryUnitTangent(
            curve,
            middleAngle,
            tangentX,
            tangentY,
            tangentError) Then
                Return False
            End If

            Dim normalX As Double = -tangentY
            Dim normalY As Double = tangentX
            If Not Finite(tangentX) OrElse Not Finite(tangentY) OrElse
        Not Finite(normalX) OrElse Not Finite(normalY) Then
                Return False
            End If

            Dim tangentSquared As Double
            Dim tangentSquaredError As Double
            If Not TryDotProductWithError(
            tangentX,
            tangentY,
            tangentX,
            tangentY,
            tangentSquared,
            tangentSquaredError) OrElse
       tangentSquared - tangentSquaredError <= 0.0R Then
                Return False
            End If

            Dim minimumTangent As Double
            Dim maximumTangent As Double
            Dim minimumNormal As Double
            Dim maximumNormal As Double
            If Not TryStrokeProjectionRange(
            curve,
            tangentX,
            tangentY,
            firstAngle,
            lastAngle,
            minimumTangent,
            maximumTangent) OrElse
       Not TryStrokeProjectionRange(
            curve,
            normalX,
            normalY,
            firstAngle,
            lastAngle,
            minimumNormal,
            maximumNormal) Then
                Return False
            End If

            Return TryCreateEnclosure(
            tangentX,
            tangentY,
            normalX,
            normalY,
            minimumTangent,
            maximumTangent,
            minimumNormal,
            maximumNormal,
            tangentSquared,
            tangentSquaredError,
            result)
        End Function

        ''' <summary>
        ''' Bounds the projection of the painted stroke between two angles onto an axis. Along the
        ''' centre line the projection is c + p cos θ + q sin θ, where c, p and q are the dot
        ''' products of Center, U and V with the axis. That equals c + R cos(θ − φ) with R =
        ''' hypot(p, q) and φ = atan2(q, p). Its range is covered by the end values plus any
        ''' extremum at θ = φ + kπ inside the piece, then padded for half the thickness and for
        ''' rounding.
        ''' </summary>
        Private Shared Function TryStrokeProjectionRange(
            ByVal curve As SheetCurve,
            ByVal axisX As Double,
            ByVal axisY As Double,
            ByVal firstAngle As Double,
            ByVal lastAngle As Double,
            ByRef minimum As Double,
            ByRef maximum As Double) As Boolean
            Dim centerProjection As Double
            Dim centerError As Double
            Dim cosineProjection As Double
            Dim cosineError As Double
            Dim sineProjection As Double
            Dim sineError As Double
            Dim firstValue As Double
            Dim firstError As Double
            Dim lastValue As Double
            Dim lastError As Double
            If Not TryDotProductWithError(
            curve.Center.X,
            curve.Center.Y,
            axisX,
            axisY,
            centerProjection,
            centerError) OrElse
       Not TryDotProductWithError(
            curve.U.X,
            curve.U.Y,
            axisX,
            axisY,
            cosineProjection,
            cosineError) OrElse
       Not TryDotProductWithError(
            curve.V.X,
            curve.V.Y,
            axisX,
            axisY,
            sineProjection,
            sineError) OrElse
       Not TryLinearTrigValue(
            centerProjection,
            centerError,
            cosineProjection,
            cosineError,
            sineProjection,
            sineError,
            firstAngle,
            firstValue,
            firstError) OrElse
       Not TryLinearTrigValue(
            centerProjection,
            centerError,
            cosineProjection,
            cosineError,
            sineProjection,
            sineError,
            lastAngle,
            lastValue,
            lastError) Then
                Return False
            End If

            ' Starts from the two end values, each widened by its error bound and then by one more
            ' step outward.
            Dim minimumValue As Double =
            NextDown(Math.Min(
            firstValue - firstError,
            lastValue - lastError))
            Dim maximumValue As Double =
            NextUp(Math.Max(
            firstValue + firstError,
            lastValue + lastError))
            If Not Finite(minimumValue) OrElse
        Not Finite(maximumValue) Then
                Return False
            End If

            ' The angle ends are put in order, because a negative sweep gives lastAngle below
            ' firstAngle.
            Dim firstAngleBound As Double = Math.Min(firstAngle, lastAngle)
            Dim lastAngleBound As Double = Math.Max(firstAngle, lastAngle)
            Dim radius As Double =
            RobustHypot(cosineProjection, sineProjection)
            Dim radiusUncertainty As Double =
            RobustHypot(cosineError, sineError)
            Dim radiusError As Double =
            ClearanceRoundoffBound(
            radius,
            cosineProjection,
            sineProjection)
            ' guaranteedRadius is a lower bound and maximumRadius an upper bound on the true
            ' amplitude R after input errors and rounding; the lower bound is clamped at zero.
            Dim guaranteedRadius As Double =
            Math.Max(
            0.0R,
            radius - radiusUncertainty - radiusError)
            Dim maximumRadius As Double =
            RobustHypot(
            Math.Abs(cosineProjection) + cosineError,
            Math.Abs(sineProjection) + sineError) +
            radiusError
            If Not Finite(radius) OrElse Not Finite(radiusUncertainty) OrElse
       Not Finite(guaranteedRadius) OrElse
       Not Finite(maximumRadius) Then
                Return False
            End If

            Dim tangentExtent As Double
            Dim tangentCertified As Boolean
            ' When R is not more than 8 times its uncertainty, φ is unreliable, so the full band c
            ' ± (error + maximumRadius) is included instead of locating extrema.
            If radius <= radiusUncertainty * 8.0R Then
                minimumValue = Math.Min(
                minimumValue,
                NextDown(
                    centerProjection -
                    centerError -
                    maximumRadius))
                maximumValue = Math.Max(
                maximumValue,
                NextUp(
                    centerProjection +
                    centerError +
                    maximumRadius))
                tangentCertified = True
            Else
                Dim phase As Double = Math.Atan2(sineProjection, cosineProjection)
                Dim margin As Double = radius - radiusUncertainty
                If margin <= 0.0R Then
                    Return False
                End If
                ' Widens the angle window for the uncertainty in φ: with amplitude uncertainty e
                ' and margin R − e, the code adds asin(e / (R − e)) plus rounding.
                Dim supportCoefficient As Double =
                Math.Asin(Math.Min(1.0R, radiusUncertainty / margin)) +
                ClearanceRoundoffBound(
                    firstAngleBound,
                    lastAngleBound,
                    phase)
                If Not Finite(phase) OrElse Not Finite(supportCoefficient) Then
                    Return False
                End If

                ' Indices k of extrema φ + kπ that may fall inside the widened window; more than
                ' five candidates fail. Example: φ = 0.2 on [0, 1.5] with a support of 0.01 gives
                ' k from ceil(-0.067) = 0 to floor(0.417) = 0, so one maximum near θ = 0.2.
                Dim firstPeriod As Double =
                Math.Ceiling((firstAngleBound - supportCoefficient - phase) / Math.PI)
                Dim lastPeriod As Double =
                Math.Floor((lastAngleBound + supportCoefficient - phase) / Math.PI)
                If Not Finite(firstPeriod) OrElse Not Finite(lastPeriod) OrElse
           firstPeriod < Long.MinValue OrElse
            lastPeriod > Long.MaxValue OrElse
            lastPeriod - firstPeriod > 4.0R Then
                    Return False
                End If
                For period As Long = CLng(firstPeriod) To CLng(lastPeriod)
                    If Not Finite(phase + period * Math.PI) Then
                        Return False
                    End If

                    ' Even k gives a maximum c + R and odd k a minimum c − R. Because R is only
                    ' bracketed, the included range runs from the guaranteed amplitude to the
                    ' largest possible one.
                    Dim evenPeriod As Boolean = period Mod 2L = 0L
                    Dim lowValue As Double =
                    If(evenPeriod,
                       centerProjection - centerError + guaranteedRadius,
                       centerProjection - centerError - maximumRadius)
                    Dim highValue As Double =
                    If(evenPeriod,
                       centerProjection + centerError + maximumRadius,
                       centerProjection + centerError - guaranteedRadius)
                    minimumValue = Math.Min(
                    minimumValue,
                    NextDown(lowValue))
                    maximumValue = Math.Max(
                    maximumValue,
                    NextUp(highValue))
                    ' Records that an interior extremum may lie in the piece.
                    tangentCertified = True
                Next
            End If

            Dim firstNormalExtent As Double
            Dim lastNormalExtent As Double
            ' Padding factor for the half thickness. The stroke edge is offset along the curve
            ' normal, whose projection onto the axis has magnitude at most 1. The full factor 1 is
            ' used if an extremum or an unreliable phase was counted, or if a normal projection
            ' cannot be computed. Otherwise the factor is the larger end value plus rounding,
            ' capped at 1.
            If tangentCertified Then
                tangentExtent = 1.0R
            ElseIf Not TryNormalProjection(
                curve,
                axisX,
                axisY,
                firstAngle,
                firstNormalExtent) OrElse
                Not TryNormalProjection(
                curve,
                axisX,
                axisY,
                lastAngle,
                lastNormalExtent) Then
                tangentExtent = 1.0R
            Else
                tangentExtent = Math.Min(
                1.0R,
                Math.Max(firstNormalExtent, lastNormalExtent) +
                ClearanceRoundoffBound(firstNormalExtent, lastNormalExtent))
            End If
            If Not Finite(tangentExtent) Then
                Return False
            End If

            ' Pads the range by half the thickness times that factor, plus a rounding allowance
            ' over every magnitude involved.
            Dim halfThickness As Double = curve.Thickness * 0.5R
            Dim boundaryPadding As Double =
            halfThickness * tangentExtent
            Dim roundoffPadding As Double =
            ClearanceRoundoffBound(
            centerProjection,
            cosineProjection,
            sineProjection,
            minimumValue,
            maximumValue,
            halfThickness,
            boundaryPadding)
            If Not Finite(halfThickness) OrElse
        Not Finite(boundaryPadding) OrElse
        Not Finite(roundoffPadding) Then
                Return False
            End If

            minimum = NextDown(
            minimumValue -
            boundaryPadding -
            roundoffPadding)
            maximum = NextUp(
            maximumValue +
            boundaryPadding +
            roundoffPadding)
            Return Finite(minimum) AndAlso
           Finite(maximum) AndAlso
           minimum <= maximum
        End Function

        ''' <summary>
        ''' Upper bound on |axis · n|, where n = (−ty, tx) is the unit normal at angle, counting
        ''' dot-product rounding and the tangent's direction error, capped at 1.
        ''' </summary>
        Private Shared Function TryNormalProjection(
            ByVal curve As SheetCurve,
            ByVal axisX As Double,
            ByVal axisY As Double,
            ByVal angle As Double,
            ByRef result As Double) As Boolean
            Dim tangentX As Double
            Dim tangentY As Double
            Dim directionError As Double
            If Not TryUnitTangent(curve, angle, tangentX, tangentY, directionError) Then
                Return False
            End If

            Dim dot As Double
            Dim dotError As Double
            If Not TryDotProductWithError(
            axisX,
            axisY,
            -tangentY,
            tangentX,
            dot,
            dotError) Then
                Return False
            End If

            result = Math.Min(1.0R, Math.Abs(dot) + dotError + directionError)
            Return Finite(result)
        End Function

        ''' <summary>
        ''' Normalises the derivative at angle into a unit tangent and bounds its direction error.
        ''' It refuses when the derivative's error is at least an eighth of its length, or when the
        ''' direction error comes out above 0.25. Example: length 1 with error 0.01 gives 2 × 0.01 /
        ''' 0.99 ≈ 0.0202 plus rounding.
        ''' </summary>
        Private Shared Function TryUnitTangent(
            ByVal curve As SheetCurve,
            ByVal angle As Double,
            ByRef tangentX As Double,
            ByRef tangentY As Double,
            ByRef directionError As Double) As Boolean
            Dim derivativeValue As OutputPoint
            Dim derivativeErrorX As Double
            Dim derivativeErrorY As Double
            If Not TryDerivativeWithError(
            curve,
            angle,
            derivativeValue,
            derivativeErrorX,
            derivativeErrorY) Then
                Return False
            End If

            Dim norm As Double = RobustHypot(derivativeValue.X, derivativeValue.Y)
            Dim errorNorm As Double = RobustHypot(derivativeErrorX, derivativeErrorY)
            If Not Finite(norm) OrElse Not Finite(errorNorm) OrElse
       norm <= 0.0R OrElse errorNorm >= norm / 8.0R Then
                Return False
            End If

            tangentX = derivativeValue.X / norm
            tangentY = derivativeValue.Y / norm
            ' Lower bound on the true derivative length, used as the denominator of the direction
            ' error.
            Dim reverseNormalizationError As Double =
            norm - errorNorm
            If Not Finite(tangentX) OrElse Not Finite(tangentY) OrElse
       reverseNormalizationError <= 0.0R Then
                Return False
            End If

            directionError = NextUp(
            2.0R * errorNorm /
            reverseNormalizationError +
            ClearanceRoundoffBound(tangentX, tangentY))
            Return Finite(directionError) AndAlso directionError <= 0.25R
        End Function

        ''' <summary>
        ''' Computes the derivative −U sin + V cos with an error bound for each coordinate. Each
        ''' bound is the rounding of the final sum plus 16 epsilons times |U| + |V| in that
        ''' coordinate.
        ''' </summary>
        Private Shared Function TryDerivativeWithError(
            ByVal curve As SheetCurve,
            ByVal angle As Double,
            ByRef result As OutputPoint,
            ByRef errorX As Double,
            ByRef errorY As Double) As Boolean
            Dim cos As Double = Math.Cos(angle)
            Dim sin As Double = Math.Sin(angle)
            If Not Finite(cos) OrElse Not Finite(sin) Then
                Return False
            End If

            Dim xFromU As Double = -curve.U.X * sin
            Dim xFromV As Double = curve.V.X * cos
            Dim yFromU As Double = -curve.U.Y * sin
            Dim yFromV As Double = curve.V.Y * cos

            ' Each trig factor is within one rounded trig value of this range,
            ' and each product magnitude is bounded by the corresponding axis.
            result = New OutputPoint(
            xFromU + xFromV,
            yFromU + yFromV)
            errorX = NextUp(ClearanceRoundoffBound(
                xFromU,
                xFromV,
                result.X) +
                (Math.Abs(curve.U.X) + Math.Abs(curve.V.X)) *
                MachineEpsilon * 16.0R)
            errorY = NextUp(ClearanceRoundoffBound(
                yFromU,
                yFromV,
                result.Y) +
                (Math.Abs(curve.U.Y) + Math.Abs(curve.V.Y)) *
                MachineEpsilon * 16.0R)
            Return Finite(result.X) AndAlso
           Finite(result.Y) AndAlso
           Finite(errorX) AndAlso
           Finite(errorY)
        End Function

        ''' <summary>
        ''' Fails, rather than return an unbounded result, when either product, the sum or the bound
        ''' is not finite.
        ''' </summary>
        Private Shared Function TryDotProductWithError(
            ByVal firstX As Double,
            ByVal firstY As Double,
            ByVal secondX As Double,
            ByVal secondY As Double,
            ByRef result As Double,
            ByRef errorBound As Double) As Boolean
            Dim firstTerm As Double = firstX * secondX
            Dim secondTerm As Double = firstY * secondY
            result = firstTerm + secondTerm
            ' Each binary operation result has relative error no greater than
            ' MachineEpsilon/2; the final term gives an easy upper bound.
            errorBound = ClearanceRoundoffBound(
            firstTerm,
            secondTerm,
            result)
            Return Finite(firstTerm) AndAlso
           Finite(secondTerm) AndAlso
           Finite(result) AndAlso
           Finite(errorBound)
        End Function

        ''' <summary>
        ''' Evaluates center + a cos θ + b sin θ when center, a and b carry known absolute errors.
        ''' Input errors are weighted by |cos| and |sin|, and 16 epsilons of |a| + |b| are added for
        ''' the rounded trig values and products. When all input errors are zero, as
        ''' TryEvaluatePointWithError passes them, only the rounding terms remain.
        ''' </summary>
        Private Shared Function TryLinearTrigValue(
            ByVal center As Double,
            ByVal centerError As Double,
            ByVal cosineCoefficient As Double,
            ByVal cosineCoefficientError As Double,
            ByVal sineCoefficient As Double,
            ByVal sineCoefficientError As Double,
            ByVal angle As Double,
            ByRef result As Double,
            ByRef errorBound As Double) As Boolean
            Dim cos As Double = Math.Cos(angle)
            Dim sin As Double = Math.Sin(angle)
            Dim cosTerm As Double = cosineCoefficient * cos
            Dim sinTerm As Double = sineCoefficient * sin

            ' The coefficient errors propagate through each trig factor, and
            ' the products and sums contribute their own rounding bounds.
            result = center + cosTerm + sinTerm
            Dim valueAbsoluteError As Double =
            centerError +
            Math.Abs(cos) * cosineCoefficientError +
            Math.Abs(sin) * sineCoefficientError
            Dim productRoundoffAbsoluteError As Double =
            (Math.Abs(cosineCoefficient) + Math.Abs(sineCoefficient)) *
            MachineEpsilon * 16.0R
            errorBound = NextUp(
            valueAbsoluteError +
            productRoundoffAbsoluteError +
            ClearanceRoundoffBound(center, cosTerm, sinTerm, result))
            Return Finite(cos) AndAlso
           Finite(sin) AndAlso
           Finite(cosTerm) AndAlso
           Finite(sinTerm) AndAlso
           Finite(result) AndAlso
           Finite(errorBound)
        End Function

        ''' <summary>
        ''' Curve point at angle, Center + U cos + V sin, with separate X and Y error bounds. The
        ''' inputs are taken as exact, so only evaluation rounding is counted.
        ''' </summary>
        Private Shared Function TryEvaluatePointWithError(
            ByVal curve As SheetCurve,
            ByVal angle As Double,
            ByRef result As OutputPoint,
            ByRef errorX As Double,
            ByRef errorY As Double) As Boolean
            Dim x As Double
            Dim y As Double
            If Not TryLinearTrigValue(
            curve.Center.X,
            0.0R,
            curve.U.X,
            0.0R,
            curve.V.X,
            0.0R,
            angle,
            x,
            errorX) OrElse
       Not TryLinearTrigValue(
            curve.Center.Y,
            0.0R,
            curve.U.Y,
            0.0R,
            curve.V.Y,
            0.0R,
            angle,
            y,
            errorY) Then
                Return False
            End If

            result = New OutputPoint(x, y)
            Return True
        End Function

        ''' <summary>
        ''' Turns the oriented box into an axis-aligned one. T and N are orthogonal with equal
        ''' squared length s, so a point P equals ((P·T)T + (P·N)N) / s. That gives x = (a·tx +
        ''' b·nx) / s over the a and b ranges, and likewise for y, evaluated in interval arithmetic
        ''' with s bracketed by its error.
        ''' </summary>
        Private Shared Function TryCreateEnclosure(
            ByVal tangentX As Double,
            ByVal tangentY As Double,
            ByVal normalX As Double,
            ByVal normalY As Double,
            ByVal minimumTangent As Double,
            ByVal maximumTangent As Double,
            ByVal minimumNormal As Double,
            ByVal maximumNormal As Double,
            ByVal axisSquared As Double,
            ByVal axisSquaredError As Double,
            ByRef result As ClearanceEnclosure) As Boolean
            Dim minimumX As Double
            Dim maximumX As Double
            Dim minimumY As Double
            Dim maximumY As Double
            If Not TryCoordinateRange(
            tangentX,
            normalX,
            minimumTangent,
            maximumTangent,
            minimumNormal,
            maximumNormal,
            axisSquared,
            axisSquaredError,
            minimumX,
            maximumX) OrElse
       Not TryCoordinateRange(
            tangentY,
            normalY,
            minimumTangent,
            maximumTangent,
            minimumNormal,
            maximumNormal,
            axisSquared,
            axisSquaredError,
            minimumY,
            maximumY) Then
                Return False
            End If

            result = New ClearanceEnclosure(
            tangentX,
            tangentY,
            normalX,
            normalY,
            minimumTangent,
            maximumTangent,
            minimumNormal,
            maximumNormal,
            minimumX,
            maximumX,
            minimumY,
            maximumY)
            Return True
        End Function

        ''' <summary>
        ''' Interval of (c1·a + c2·b) / d for a and b in their given ranges and d in [d − e, d + e].
        ''' The divisor interval must be positive, so the quotient's extremes are among the four
        ''' corner quotients.
        ''' </summary>
        Private Shared Function TryCoordinateRange(
            ByVal firstCoefficient As Double,
            ByVal secondCoefficient As Double,
            ByVal firstMinimum As Double,
            ByVal firstMaximum As Double,
            ByVal secondMinimum As Double,
            ByVal secondMaximum As Double,
            ByVal divisor As Double,
            ByVal divisorError As Double,
            ByRef minimum As Double,
            ByRef maximum As Double) As Boolean
            Dim firstMinimumTerm As Double
            Dim firstMaximumTerm As Double
            Dim secondMinimumTerm As Double
            Dim secondMaximumTerm As Double
            If Not TryScaledRange(
            firstCoefficient,
            firstMinimum,
            firstMaximum,
            firstMinimumTerm,
            firstMaximumTerm) OrElse
       Not TryScaledRange(
            secondCoefficient,
            secondMinimum,
            secondMaximum,
            secondMinimumTerm,
            secondMaximumTerm) Then
                Return False
            End If

            ' Each canonical term was rounded before the sum; add that trivial
            ' floating-point allowance instead of dropping the addition error.
            Dim sumError As Double =
            ClearanceRoundoffBound(
            firstMinimumTerm,
            firstMaximumTerm,
            secondMinimumTerm,
            secondMaximumTerm)
            Dim numeratorMinimum As Double =
            NextDown(firstMinimumTerm + secondMinimumTerm - sumError)
            Dim numeratorMaximum As Double =
            NextUp(firstMaximumTerm + secondMaximumTerm + sumError)
            Dim divisorMinimum As Double = NextDown(divisor - divisorError)
            Dim divisorMaximum As Double = NextUp(divisor + divisorError)
            If Not Finite(numeratorMinimum) OrElse
        Not Finite(numeratorMaximum) OrElse
        Not Finite(divisorMinimum) OrElse
        Not Finite(divisorMaximum) OrElse
        divisorMinimum <= 0.0R OrElse
        divisorMaximum < divisorMinimum Then
                Return False
            End If

            Dim quotients(3) As Double
            quotients(0) = numeratorMinimum / divisorMinimum
            quotients(1) = numeratorMinimum / divisorMaximum
            quotients(2) = numeratorMaximum / divisorMinimum
            quotients(3) = numeratorMaximum / divisorMaximum
            If quotients.Any(Function(value) Not Finite(value)) Then
                Return False
            End If

            Dim quotientError As Double =
            ClearanceRoundoffBound(quotients)
            If Not Finite(quotientError) Then
                Return False
            End If

            minimum = NextDown(quotients.Min() - quotientError)
            maximum = NextUp(quotients.Max() + quotientError)
            Return Finite(minimum) AndAlso
           Finite(maximum) AndAlso
           minimum <= maximum
        End Function

        ''' <summary>
        ''' Interval of coefficient × value over a range. Both products are compared because a
        ''' negative coefficient swaps the ends; for example −2 over [1, 3] gives about [−6, −2],
        ''' widened by rounding.
        ''' </summary>
        Private Shared Function TryScaledRange(
            ByVal coefficient As Double,
            ByVal sourceMinimum As Double,
            ByVal sourceMaximum As Double,
            ByRef resultMinimum As Double,
            ByRef resultMaximum As Double) As Boolean
            Dim minimumProduct As Double = coefficient * sourceMinimum
            Dim maximumProduct As Double = coefficient * sourceMaximum
            Dim minimumProductError As Double =
            ClearanceRoundoffBound(minimumProduct)
            Dim maximumProductError As Double =
            ClearanceRoundoffBound(maximumProduct)
            If Not Finite(minimumProduct) OrElse
        Not Finite(maximumProduct) OrElse
        Not Finite(minimumProductError) OrElse
        Not Finite(maximumProductError) Then
                Return False
            End If

            resultMinimum = NextDown(Math.Min(
            minimumProduct - minimumProductError,
            maximumProduct - maximumProductError))
            resultMaximum = NextUp(Math.Max(
            minimumProduct + minimumProductError,
            maximumProduct + maximumProductError))
            Return Finite(resultMinimum) AndAlso
           Finite(resultMaximum) AndAlso
           resultMinimum <= resultMaximum
        End Function

        ''' <summary>
        ''' Separating-axis test between the enclosure and the rectangle on four axes: X and Y from
        ''' the axis-aligned box, then the tangent and normal vectors, onto which the rectangle's
        ''' corners are projected with outward rounding. A gap on any axis proves the two apart. A
        ''' failed projection only means disjointness is not proven.
        ''' </summary>
        Private Shared Function EnclosureIsDisjoint(
            ByVal enclosure As ClearanceEnclosure,
            ByVal bounds As ClearanceRectangle) As Boolean
            If enclosure.MaximumX < bounds.Left OrElse
        enclosure.MinimumX > bounds.Right OrElse
        enclosure.MaximumY < bounds.Top OrElse
        enclosure.MinimumY > bounds.Bottom Then
                Return True
            End If

            Dim minimum As Double
            Dim maximum As Double
            If Not TryRectangleProjection(
            bounds,
            enclosure.TangentX,
            enclosure.TangentY,
            minimum,
            maximum) Then
                Return False
            End If
            If enclosure.MaximumTangent < minimum OrElse
        enclosure.MinimumTangent > maximum Then
                Return True
            End If

            If Not TryRectangleProjection(
            bounds,
            enclosure.NormalX,
            enclosure.NormalY,
            minimum,
            maximum) Then
                Return False
            End If
            Return enclosure.MaximumNormal < minimum OrElse
           enclosure.MinimumNormal > maximum
        End Function

        ''' <summary>
        ''' Containment uses only the axis-aligned box; lying exactly on an edge still counts as
        ''' inside.
        ''' </summary>
        Private Shared Function EnclosureIsInside(
            ByVal enclosure As ClearanceEnclosure,
            ByVal bounds As ClearanceRectangle) As Boolean
            Return enclosure.MinimumX >= bounds.Left AndAlso
           enclosure.MaximumX <= bounds.Right AndAlso
           enclosure.MinimumY >= bounds.Top AndAlso
           enclosure.MaximumY <= bounds.Bottom
        End Function

        ''' <summary>
        ''' Projection range of the rectangle onto an arbitrary vector, taken from its four corners,
        ''' each widened by its rounding bound. Corners suffice because a projection is linear.
        ''' </summary>
        Private Shared Function TryRectangleProjection(
            ByVal bounds As ClearanceRectangle,
            ByVal axisX As Double,
            ByVal axisY As Double,
            ByRef minimum As Double,
            ByRef maximum As Double) As Boolean
            Dim xCoordinates() As Double = {
            bounds.Left,
            bounds.Right,
            bounds.Right,
            bounds.Left
        }
            Dim yCoordinates() As Double = {
            bounds.Top,
            bounds.Top,
            bounds.Bottom,
            bounds.Bottom
        }
            minimum = Double.PositiveInfinity
            maximum = Double.NegativeInfinity

            For index As Integer = 0 To xCoordinates.Length - 1
                Dim projection As Double
                Dim projectionError As Double
                If Not TryDotProductWithError(
                xCoordinates(index),
                yCoordinates(index),
                axisX,
                axisY,
                projection,
                projectionError) Then
                    Return False
                End If

                minimum = Math.Min(minimum, NextDown(projection - projectionError))
                maximum = Math.Max(maximum, NextUp(projection + projectionError))
            Next

            Return Finite(minimum) AndAlso
           Finite(maximum) AndAlso
           minimum <= maximum
        End Function

        ''' <summary>
        ''' Finds the two stroke edge points at angle, centre ± half thickness × unit normal, with
        ''' one error bound that covers both points in both coordinates. The bound collects the
        ''' centre's evaluation error, the offset's error from the tangent direction and from
        ''' rounding the half thickness, and the rounding of adding the offset.
        ''' </summary>
        Private Shared Function TryNormalCrossSection(
            ByVal curve As SheetCurve,
            ByVal angle As Double,
            ByRef first As OutputPoint,
            ByRef second As OutputPoint,
            ByRef errorBound As Double) As Boolean
            Dim center As OutputPoint
            Dim centerErrorX As Double
            Dim centerErrorY As Double
            If Not TryEvaluatePointWithError(
            curve,
            angle,
            center,
            centerErrorX,
            centerErrorY) Then
                Return False
            End If

            Dim tangentX As Double
            Dim tangentY As Double
            Dim tangentError As Double
            If Not TryUnitTangent(
            curve,
            angle,
            tangentX,
            tangentY,
            tangentError) Then
                Return False
            End If

            ' A non-positive thickness fails here. The piece then becomes unresolved unless its
            ' enclosure has already proven it clear.
            Dim halfThickness As Double = curve.Thickness * 0.5R
            Dim halfThicknessError As Double =
            ClearanceRoundoffBound(
            curve.Thickness,
            0.5R,
            halfThickness)
            If Not Finite(halfThickness) OrElse
        halfThickness <= 0.0R OrElse
        Not Finite(halfThicknessError) Then
                Return False
            End If

            Dim offsetX As Double = -tangentY * halfThickness
            Dim offsetY As Double = tangentX * halfThickness
            Dim offsetErrorX As Double = NextUp(
            Math.Abs(halfThickness) * tangentError +
            Math.Abs(tangentY) * halfThicknessError +
            ClearanceRoundoffBound(
                tangentY, halfThickness, offsetX))
            Dim offsetErrorY As Double = NextUp(
            Math.Abs(halfThickness) * tangentError +
            Math.Abs(tangentX) * halfThicknessError +
            ClearanceRoundoffBound(
                tangentX, halfThickness, offsetY))
            first = New OutputPoint(center.X + offsetX, center.Y + offsetY)
            second = New OutputPoint(center.X - offsetX, center.Y - offsetY)

            ' Takes the larger rounding bound of the two edge points, so one value serves both.
            Dim firstOffsetError As Double = Math.Max(
            ClearanceRoundoffBound(center.X, offsetX, first.X),
            ClearanceRoundoffBound(center.X, -offsetX, second.X))
            Dim secondOffsetError As Double = Math.Max(
            ClearanceRoundoffBound(center.Y, offsetY, first.Y),
            ClearanceRoundoffBound(center.Y, -offsetY, second.Y))
            Dim xError As Double = NextUp(
            centerErrorX + offsetErrorX +
            firstOffsetError +
            ClearanceRoundoffBound(
                centerErrorX,
                offsetErrorX,
                firstOffsetError))
            Dim yError As Double = NextUp(
            centerErrorY + offsetErrorY +
            secondOffsetError +
            ClearanceRoundoffBound(
                centerErrorY,
                offsetErrorY,
                secondOffsetError))
            errorBound = NextUp(Math.Max(xError, yError))
            Return Finite(first.X) AndAlso
           Finite(first.Y) AndAlso
           Finite(second.X) AndAlso
           Finite(second.Y) AndAlso
           Finite(errorBound) AndAlso
           errorBound >= 0.0R
        End Function

        ''' <summary>
        ''' True only if the square of half-width errorBound around the point lies entirely beyond
        ''' one edge, so every position the true point could have is outside. A non-finite box
        ''' proves nothing and gives False.
        ''' </summary>
        Private Shared Function UncertaintyBoxIsOutsideRectangle(
            ByVal point As OutputPoint,
            ByVal errorBound As Double,
            ByVal bounds As ClearanceRectangle) As Boolean
            Dim left As Double = NextDown(point.X - errorBound)
            Dim right As Double = NextUp(point.X + errorBound)
            Dim top As Double = NextDown(point.Y - errorBound)
            Dim bottom As Double = NextUp(point.Y + errorBound)
            If Not Finite(left) OrElse Not Finite(right) OrElse
       Not Finite(top) OrElse Not Finite(bottom) Then
                Return False
            End If

            Return right < bounds.Left OrElse
           left > bounds.Right OrElse
           bottom < bounds.Top OrElse
           top > bounds.Bottom
        End Function

        ''' <summary>
        ''' Picks one candidate point on the cross-section segment: the middle of the part clipped
        ''' to the rectangle, or the nearer end point if clipping leaves nothing. Contact is proven
        ''' when the candidate's uncertainty box lies inside the rectangle. Otherwise near-contact
        ''' is accepted only when the evaluation error is within both a magnitude-scaled padding and
        ''' NumericalContactPhysicalCapMm. The candidate must then lie inside the rectangle grown by
        ''' the smaller of those two.
        ''' </summary>
        Private Shared Function CrossSectionIntersectsRectangle(
            ByVal first As OutputPoint,
            ByVal second As OutputPoint,
            ByVal endpointError As Double,
            ByVal bounds As ClearanceRectangle) As Boolean
            Dim candidateParameter As Double
            If Not TryClippedSegmentParameter(
            first,
            second,
            bounds,
            candidateParameter) Then
                candidateParameter = ClosestEndpointParameter(
                first, second, bounds)
            End If

            Dim candidate As OutputPoint
            Dim totalError As Double
            If Not TryEvaluateSegmentPointWithError(
            first,
            second,
            endpointError,
            endpointError,
            candidateParameter,
            candidate,
            totalError) Then
                Return False
            End If

            If UncertaintyBoxIsInsideRectangle(candidate, totalError, bounds) Then
                Return True
            End If

            Dim deltaX As Double = second.X - first.X
            Dim deltaY As Double = second.Y - first.Y
            Dim parameterX As Double = deltaX * candidateParameter
            Dim parameterY As Double = deltaY * candidateParameter
            ' The padding grows with the magnitudes of every coordinate involved and serves as the
            ' relative part of the near-contact allowance.
            Dim scale As Double = ClearancePadding(
            first.X, first.Y, second.X, second.Y,
            candidate.X, candidate.Y, deltaX, deltaY,
            parameterX, parameterY,
            bounds.Left, bounds.Top, bounds.Right, bounds.Bottom)
            If Not Finite(scale) OrElse
        totalError > scale OrElse
        totalError > NumericalContactPhysicalCapMm Then
                Return False
            End If

            Dim capPadding As Double = Math.Min(
            scale,
            NumericalContactPhysicalCapMm)
            Return candidate.X >= bounds.Left - capPadding AndAlso
               candidate.X <= bounds.Right + capPadding AndAlso
               candidate.Y >= bounds.Top - capPadding AndAlso
               candidate.Y <= bounds.Bottom + capPadding
        End Function

        ''' <summary>
        ''' Returns 0 for the first end point or 1 for the second, whichever is closer to the
        ''' rectangle; a tie chooses the first.
        ''' </summary>
        Private Shared Function ClosestEndpointParameter(
            ByVal first As OutputPoint,
            ByVal second As OutputPoint,
            ByVal bounds As ClearanceRectangle) As Double
            Dim firstDistance As Double = DistanceToRectangle(first, bounds)
            Dim secondDistance As Double = DistanceToRectangle(second, bounds)
            If firstDistance <= secondDistance Then
                Return 0.0R
            End If
            Return 1.0R
        End Function

        ''' <summary>
        ''' Euclidean distance from a point to the rectangle; zero inside it or on its edge.
        ''' </summary>
        Private Shared Function DistanceToRectangle(
            ByVal point As OutputPoint,
            ByVal bounds As ClearanceRectangle) As Double
            Dim dx As Double = If(
            point.X < bounds.Left,
            bounds.Left - point.X,
            If(point.X > bounds.Right, point.X - bounds.Right, 0.0R))
            Dim dy As Double = If(
            point.Y < bounds.Top,
            bounds.Top - point.Y,
            If(point.Y > bounds.Bottom, point.Y - bounds.Bottom, 0.0R))
            Return RobustHypot(dx, dy)
        End Function

        ''' <summary>
        ''' Clips the segment first + t(second − first), t in [0, 1], against both slabs of the
        ''' rectangle and returns the middle of the surviving t range. Example: x running from 0 to
        ''' 10 against Left 2 and Right 5 leaves [0.2, 0.5]; with y inside throughout, the candidate
        ''' is 0.35.
        ''' </summary>
        Private Shared Function TryClippedSegmentParameter(
            ByVal first As OutputPoint,
            ByVal second As OutputPoint,
            ByVal bounds As ClearanceRectangle,
            ByRef candidateParameter As Double) As Boolean
            Dim minimumParameter As Double
            Dim maximumParameter As Double = 1.0R
            If Not TryClipCoordinate(
            first.X,
            second.X,
            bounds.Left,
            bounds.Right,
            minimumParameter,
            maximumParameter) OrElse
       Not TryClipCoordinate(
            first.Y,
            second.Y,
            bounds.Top,
            bounds.Bottom,
            minimumParameter,
            maximumParameter) Then
                Return False
            End If

            If minimumParameter > maximumParameter Then
                Return False
            End If

            candidateParameter = minimumParameter +
                             (maximumParameter - minimumParameter) * 0.5R
            Return Finite(candidateParameter) AndAlso
                   candidateParameter >= 0.0R AndAlso
                   candidateParameter <= 1.0R
        End Function

        ''' <summary>
        ''' Narrows [minimumParameter, maximumParameter] to the t values where one coordinate lies
        ''' between minimum and maximum. A segment whose coordinate does not change leaves the range
        ''' as it is, and passes only if that coordinate already lies within the slab.
        ''' </summary>
        Private Shared Function TryClipCoordinate(
            ByVal first As Double,
            ByVal second As Double,
            ByVal minimum As Double,
            ByVal maximum As Double,
            ByRef minimumParameter As Double,
            ByRef maximumParameter As Double) As Boolean
            Dim delta As Double = second - first
            If Not Finite(delta) Then
                Return False
            End If
            If delta = 0.0R Then
                Return first >= minimum AndAlso first <= maximum
            End If

            Dim firstParameter As Double = (minimum - first) / delta
            Dim secondParameter As Double = (maximum - first) / delta
            If Not Finite(firstParameter) OrElse Not Finite(secondParameter) Then
                Return False
            End If

            Dim entering As Double = Math.Min(firstParameter, secondParameter)
            Dim exiting As Double = Math.Max(firstParameter, secondParameter)
            minimumParameter = Math.Max(minimumParameter, entering)
            maximumParameter = Math.Min(maximumParameter, exiting)
            Return minimumParameter <= maximumParameter
        End Function

        ''' <summary>
        ''' Evaluates the segment point at parameter from endpoint errors and returns the larger of
        ''' the X and Y bounds. The parameter must lie in [0, 1] and both errors must be
        ''' non-negative.
        ''' </summary>
        Private Shared Function TryEvaluateSegmentPointWithError(
            ByVal first As OutputPoint,
            ByVal second As OutputPoint,
            ByVal firstError As Double,
            ByVal secondError As Double,
            ByVal parameter As Double,
            ByRef result As OutputPoint,
            ByRef errorBound As Double) As Boolean
            If Not Finite(parameter) OrElse
        parameter < 0.0R OrElse parameter > 1.0R OrElse
        Not Finite(firstError) OrElse Not Finite(secondError) OrElse
        firstError < 0.0R OrElse secondError < 0.0R Then
                Return False
            End If

            Dim x As Double
            Dim y As Double
            Dim xError As Double
            Dim yError As Double
            If Not TryEvaluateSegmentCoordinateWithError(
            first.X, second.X, firstError, secondError, parameter, x, xError) OrElse
       Not TryEvaluateSegmentCoordinateWithError(
            first.Y, second.Y, firstError, secondError, parameter, y, yError) Then
                Return False
            End If

            result = New OutputPoint(x, y)
            errorBound = NextUp(Math.Max(xError, yError))
            Return Finite(errorBound)
        End Function

        ''' <summary>
        ''' Computes first + t(second − first). The error blends the endpoint errors as (1 −
        ''' t)·firstError + t·secondError, then adds the rounding of the difference, of the scaling
        ''' and of the addition.
        ''' </summary>
        Private Shared Function TryEvaluateSegmentCoordinateWithError(
            ByVal first As Double,
            ByVal second As Double,
            ByVal firstError As Double,
            ByVal secondError As Double,
            ByVal parameter As Double,
            ByRef result As Double,
            ByRef errorBound As Double) As Boolean
            Dim delta As Double = second - first
            Dim scaledDelta As Double = delta * parameter
            result = first + scaledDelta
            If Not Finite(delta) OrElse Not Finite(scaledDelta) OrElse
       Not Finite(result) Then
                Return False
            End If

            Dim affineError As Double =
            (1.0R - parameter) * firstError + parameter * secondError
            Dim deltaError As Double =
            ClearanceRoundoffBound(second, first, delta)
            Dim scaledDeltaError As Double =
            NextUp(Math.Abs(parameter) * deltaError +
               ClearanceRoundoffBound(delta, parameter, scaledDelta))
            Dim additionError As Double =
            ClearanceRoundoffBound(first, scaledDelta, result)
            errorBound = NextUp(affineError + scaledDeltaError +
                           additionError +
                           ClearanceRoundoffBound(
                               affineError,
                               scaledDeltaError,
                               additionError))
            Return Finite(errorBound) AndAlso errorBound >= 0.0R
        End Function

        ''' <summary>
        ''' True only if the whole uncertainty box around the point lies within the rectangle, edges
        ''' included.
        ''' </summary>
        Private Shared Function UncertaintyBoxIsInsideRectangle(
            ByVal point As OutputPoint,
            ByVal errorBound As Double,
            ByVal bounds As ClearanceRectangle) As Boolean
            Dim left As Double = NextDown(point.X - errorBound)
            Dim right As Double = NextUp(point.X + errorBound)
            Dim top As Double = NextDown(point.Y - errorBound)
            Dim bottom As Double = NextUp(point.Y + errorBound)
            If Not Finite(left) OrElse Not Finite(right) OrElse
       Not Finite(top) OrElse Not Finite(bottom) Then
                Return False
            End If
            Return left >= bounds.Left AndAlso
           right <= bounds.Right AndAlso
           top >= bounds.Top AndAlso
           bottom <= bounds.Bottom
        End Function

        Private Shared Function SegmentIntersectsRectangle(
            ByVal first As OutputPoint,
            ByVal second As OutputPoint,
            ByVal bounds As ClearanceRectangle) As Boolean
            If PointInRectangle(first, bounds) OrElse PointInRectangle(second, bounds) Then
                Return True
            End If

            Dim topLeft As New OutputPoint(bounds.Left, bounds.Top)
            Dim topRight As New OutputPoint(bounds.Right, bounds.Top)
            Dim bottomRight As New OutputPoint(bounds.Right, bounds.Bottom)
            Dim bottomLeft As New OutputPoint(bounds.Left, bounds.Bottom)
            Return SegmentsIntersect(first, second, topLeft, topRight) OrElse
               SegmentsIntersect(first, second, topRight, bottomRight) OrElse
               SegmentsIntersect(first, second, bottomRight, bottomLeft) OrElse
               SegmentsIntersect(first, second, bottomLeft, topLeft)
        End Function

        Private Shared Function PointInRectangle(
            ByVal point As OutputPoint,
            ByVal bounds As ClearanceRectangle) As Boolean
            Dim scale As Double = ClearancePadding(
            point.X, point.Y,
            bounds.Left, bounds.Top, bounds.Right, bounds.Bottom)
            Return Finite(scale) AndAlso
               point.X >= bounds.Left - scale AndAlso
               point.X <= bounds.Right + scale AndAlso
               point.Y >= bounds.Top - scale AndAlso
               point.Y <= bounds.Bottom + scale
        End Function

        Private Shared Function SegmentsIntersect(
            ByVal firstA As OutputPoint,
            ByVal firstB As OutputPoint,
            ByVal secondA As OutputPoint,
            ByVal secondB As OutputPoint) As Boolean
            Dim side1 As Double = CrossProduct(firstA, firstB, secondA)
            Dim side2 As Double = CrossProduct(firstA, firstB, secondB)
            Dim side3 As Double = CrossProduct(secondA, secondB, firstA)
            Dim side4 As Double = CrossProduct(secondA, secondB, firstB)
            If Not Finite(side1) OrElse Not Finite(side2) OrElse
       Not Finite(side3) OrElse Not Finite(side4) Then
                Return False
            End If

            If ((side1 > 0.0R AndAlso side2 < 0.0R) OrElse
            (side1 < 0.0R AndAlso side2 > 0.0R)) AndAlso
           ((side3 > 0.0R AndAlso side4 < 0.0R) OrElse
            (side3 < 0.0R AndAlso side4 > 0.0R)) Then
                Return True
            End If

            Return side1 = 0.0R AndAlso PointOnSegment(secondA, firstA, firstB) OrElse
               side2 = 0.0R AndAlso PointOnSegment(secondB, firstA, firstB) OrElse
               side3 = 0.0R AndAlso PointOnSegment(firstA, secondA, secondB) OrElse
               side4 = 0.0R AndAlso PointOnSegment(firstB, secondA, secondB)
        End Function

        Private Shared Function CrossProduct(
            ByVal first As OutputPoint,
            ByVal second As OutputPoint,
            ByVal point As OutputPoint) As Double
            Return (second.X - first.X) * (point.Y - first.Y) -
               (second.Y - first.Y) * (point.X - first.X)
        End Function

        Private Shared Function PointOnSegment(
            ByVal point As OutputPoint,
            ByVal first As OutputPoint,
            ByVal second As OutputPoint) As Boolean
            Return point.X >= Math.Min(first.X, second.X) AndAlso
               point.X <= Math.Max(first.X, second.X) AndAlso
               point.Y >= Math.Min(first.Y, second.Y) AndAlso
               point.Y <= Math.Max(first.Y, second.Y)
        End Function

        ''' <summary>
        ''' Tolerance scaled by magnitude: 128 epsilons times (1 + sum of |values|), plus the
        ''' smallest subnormal so it is never zero. Example: values summing to 10 give about 11 ×
        ''' 2.84e-14 ≈ 3.1e-13. Any non-finite input or sum gives infinity, which callers treat as a
        ''' failed test.
        ''' </summary>
        Private Shared Function ClearancePadding(ParamArray values() As Double) As Double
            Dim result As Double = 1.0R
            For Each value As Double In values
                If Not Finite(value) Then
                    Return Double.PositiveInfinity
                End If
                result += Math.Abs(value)
                If Not Finite(result) Then
                    Return Double.PositiveInfinity
                End If
            Next
            Return result * MachineEpsilon * 128.0R + Double.Epsilon
        End Function

        ''' <summary>
        ''' Rounding allowance for an expression whose operands and result are passed in: 64
        ''' epsilons times the sum of their magnitudes, plus the smallest subnormal, stepped up once
        ''' more. Example: magnitudes summing to 1 give about 1.42e-14. A non-finite input gives
        ''' infinity, so the callers' Finite checks fail.
        ''' </summary>
        Private Shared Function ClearanceRoundoffBound(
            ParamArray values() As Double) As Double
            Dim sum As Double
            For Each value As Double In values
                If Not Finite(value) Then
                    Return Double.PositiveInfinity
                End If
                sum += Math.Abs(value)
                If Not Finite(sum) Then
                    Return Double.PositiveInfinity
                End If
            Next
            Return NextUp(sum * MachineEpsilon * 64.0R + Double.Epsilon)
        End Function

        ''' <summary>
        ''' Next representable double above value, found by stepping the bit pattern: away from zero
        ''' for positives and toward zero for negatives. Zero steps to the smallest subnormal, while
        ''' NaN and +∞ stay as they are. MaxValue becomes +∞, which later Finite checks catch. Used
        ''' to round bounds outward.
        ''' </summary>
        Private Shared Function NextUp(ByVal value As Double) As Double
            If Double.IsNaN(value) OrElse value = Double.PositiveInfinity Then
                Return value
            End If
            If value = 0.0R Then
                Return Double.Epsilon
            End If

            Return BitConverter.Int64BitsToDouble(
    BitConverter.DoubleToInt64Bits(value) +
    If(value > 0.0R, 1L, -1L))
        End Function

        ''' <summary>
        ''' Mirror of NextUp: the next double below value, with zero going to minus the smallest
        ''' subnormal.
        ''' </summary>
        Private Shared Function NextDown(ByVal value As Double) As Double
            If Double.IsNaN(value) OrElse value = Double.NegativeInfinity Then
                Return value
            End If
            If value = 0.0R Then
                Return -Double.Epsilon
            End If

            Return BitConverter.Int64BitsToDouble(
    BitConverter.DoubleToInt64Bits(value) +
    If(value > 0.0R, -1L, 1L))
        End Function

        ''' <summary>
        ''' Computes sqrt(x² + y²) after dividing by the larger magnitude, so the squares cannot
        ''' overflow or underflow for very large or very small inputs. Zero inputs give 0, and a NaN
        ''' or infinite input gives +∞, which callers' Finite checks reject.
        ''' </summary>
        Private Shared Function RobustHypot(ByVal x As Double, ByVal y As Double) As Double
            Dim scale As Double = Math.Max(Math.Abs(x), Math.Abs(y))
            If scale = 0.0R Then
                Return 0.0R
            End If
            If Not Finite(scale) Then
                Return Double.PositiveInfinity
            End If
            Dim normalizedX As Double = x / scale
            Dim normalizedY As Double = y / scale
            Return scale *
               Math.Sqrt(normalizedX * normalizedX + normalizedY * normalizedY)
        End Function

        Private Shared Function Finite(ByVal value As Double) As Boolean
            Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
        End Function

        ''' <summary>
        ''' Single overload, used to check PointF coordinates after conversion.
        ''' </summary>
        Private Shared Function Finite(ByVal value As Single) As Boolean
            Return Not Single.IsNaN(value) AndAlso Not Single.IsInfinity(value)
        End Function

        ''' <summary>
        ''' Builds the exception without throwing it, so callers write Throw ComplexityFailure().
        ''' Both failure kinds are InvalidDataException, which ClassifyPaintedStroke catches as
        ''' Unresolved.
        ''' </summary>
        Private Shared Function ComplexityFailure() As InvalidDataException
            Return New InvalidDataException(
            "Сложность вывода кривой превышает безопасный предел.")
        End Function

        Private Shared Function NumericalFailure() As InvalidDataException
            Return New InvalidDataException(
            "Аналитическая кривая не представима с требуемой численной точностью.")
        End Function
    End Class
End Namespace
