' Builds and checks the attached standard cone surface and prepares its road transition. Ray
' segments are appended one at a time by StandardAttachedAddSemanticSegment, which clips them to
' the remaining ray budget held in a shared StandardAttachedRayState and records where they first
' meet terrain. Built rows then feed breakline extraction and a fold check over the finished grid,
' which throws on any cell whose triangles flip plan winding. The road transition side joins the
' outer grid rows and core-row ends into one deduplicated cross-section with left and right crest
' indexes. That section both seeds default target sections and goes into a transition request.
' ValidateParameters checks the whole designer parameter set and normalises null strings in place.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Text
Imports Topomatic.Arrangements
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dtm
Imports Topomatic.FoundationClasses
Imports Topomatic.Sites.Core

Partial Public NotInheritable Class BridgeConeDesignGeometry

    ''' <summary>
    ''' Appends one segment of a ray from first toward requested and returns True once the segment
    ''' reaches terrain, recording the contact elevation in state.ContactGround; False means the ray
    ''' may continue. Each segment stores its start, its end or contact point, the uncut end, a
    ''' contact flag and the fraction at which contact happens. No segment is added only when the
    ''' ray budget is already spent.
    ''' </summary>
    Private Shared Function StandardAttachedAddSemanticSegment(
        segments As List(Of StandardAttachedSemanticSegment),
        state As StandardAttachedRayState,
        kind As StandardAttachedSegmentKind,
        tierIndex As Integer,
        first As BridgeConeDesignPoint,
        requested As BridgeConeDesignPoint,
        parameters As BridgeConeEndDesignParameters,
        terrain As BridgeConeTerrainSampler,
        terrainProfile As BridgeConeTerrainProfileSampler,
        maxRayLength As Double,
        Optional forceTerminalContact As Boolean = False,
        Optional forceTolerance As Double = StandardTiny
    ) As Boolean
        Dim requestedPlanLength = StandardPlanDistance(first, requested)
        ' A step with no plan length is a vertical drop at first's plan position, so terrain is
        ' sampled once there instead of being searched along the segment, and state.PlanLength is
        ' not advanced.
        If requestedPlanLength <= StandardTiny Then
            ' Coincident points give a zero-length, non-contact placeholder segment.
            If StandardSamePoint(first, requested) Then
                segments.Add(New StandardAttachedSemanticSegment(kind, tierIndex, first, requested, requested, False, 1.0))
                Return False
            End If
            Dim ground = StandardGround(parameters, terrain, first.X, first.Y)
            Dim first_remainder = first.Z - ground
            Dim requested_remainder = requested.Z - ground
            ' Forced contact demands that the drop start on or above ground and end on it within
            ' tolerance; otherwise the event row and the contact boundary disagree and the call
            ' throws.
            If forceTerminalContact Then
                ' The tolerance is capped at 1.0E-9 however loose forceTolerance is, but never
                ' drops below StandardTiny.
                Dim force_tol = Math.Max(StandardTiny, Math.Min(forceTolerance, 1.0E-9))
                If first_remainder < 0R OrElse Math.Abs(requested_remainder) > force_tol Then
                    Throw New InvalidOperationException("Строка события не совпала с границей контакта сопряжения.")
                End If
                segments.Add(New StandardAttachedSemanticSegment(kind, tierIndex, first, requested, requested, True, 1.0))
                state.ContactGround = ground
                Return True
            End If
            ' A start below ground is rejected outright.
            If first_remainder < 0R Then
                Throw New InvalidOperationException("Основание расположено выше проектной поверхности.")
            End If
            If first_remainder = 0R OrElse requested_remainder <= 0R Then
                ' The fraction is how far down the drop the ground lies: first.Z 10, ground 8 and
                ' requested.Z 6 give 2 / 4 = 0.5. The divisor is positive here because first is
                ' above ground and requested is at or below it; a start exactly on ground gives 0.
                Dim fraction = If(first_remainder = 0R, 0.0, first_remainder / (first.Z - requested.Z))
                Dim contact_point = New BridgeConeDesignPoint(first.X, first.Y, ground)
                segments.Add(New StandardAttachedSemanticSegment(kind, tierIndex, first, contact_point, requested, True, fraction))
                state.ContactGround = ground
                Return True
            End If
            ' Both ends lie above ground, so the drop is kept whole without contact.
            segments.Add(New StandardAttachedSemanticSegment(kind, tierIndex, first, requested, requested, False, 1.0))
            Return False
        End If

        ' The step is clipped to what remains of maxRayLength: with a limit of 50, 45 already used
        ' and a step of 10, only 5 is taken, requestedFraction becomes 0.5 and last is the
        ' midpoint.
        Dim segmentPlanLength = Math.Min(requestedPlanLength, maxRayLength - state.PlanLength)
        ' An exhausted ray adds nothing and reports no contact.
        If segmentPlanLength <= 0R Then
            Return False
        End If

        Dim requestedFraction = segmentPlanLength / requestedPlanLength
        Dim last = If(requestedFraction < 1.0, StandardInterpolatePoint(first, requested, requestedFraction), requested)
        ' The terrain crossing is searched only between first and the clipped end, so ground
        ' beyond the ray limit is never reached.
        Dim hit = StandardFindSegmentHit(parameters, terrainProfile, first, last)
        ' Forced contact must land exactly on requested: the step may not have been clipped,
        ' requested must sit on terrain within the tolerance, and no crossing may come before the
        ' very end of the segment.
        If forceTerminalContact Then
            Dim force_tol = Math.Max(StandardTiny, Math.Min(forceTolerance, 1.0E-9))
            Dim terminal_ground = StandardGround(parameters, terrain, requested.X, requested.Y)
            If last.X <> requested.X OrElse last.Y <> requested.Y OrElse
                    Math.Abs(requested.Z - terminal_ground) > force_tol OrElse
                    (hit IsNot Nothing AndAlso hit.Fraction < 0.999999999) Then
                Throw New InvalidOperationException(
                    "Строка события не совпала с первым контактом сопряжения: остаток=" &
                    (requested.Z - terminal_ground).ToString("R", CultureInfo.InvariantCulture) &
                    ", доля=" & If(hit Is Nothing, "нет", hit.Fraction.ToString("R", CultureInfo.InvariantCulture)) & ".")
            End If
            segments.Add(New StandardAttachedSemanticSegment(kind, tierIndex, first, requested, requested, True, 1.0))
            ' The whole requested length is charged because the step was just shown to be
            ' unclipped.
            state.PlanLength += requestedPlanLength
            state.ContactGround = terminal_ground
            Return True
        End If
        If hit IsNot Nothing Then
            ' The contact point is interpolated in plan by the hit fraction and takes the sampled
            ' ground elevation rather than an interpolated design elevation.
            Dim intersection = New BridgeConeDesignPoint(
                first.X + (last.X - first.X) * hit.Fraction,
                first.Y + (last.Y - first.Y) * hit.Fraction,
                hit.GroundElevation)
            segments.Add(New StandardAttachedSemanticSegment(kind, tierIndex, first, intersection, last, True, hit.Fraction))
            ' Only the plan length up to contact counts toward the ray budget.
            state.PlanLength += segmentPlanLength * hit.Fraction
            state.ContactGround = hit.GroundElevation
            Return True
        End If

        ' With no crossing, the clipped step is stored whole and the ray continues from last.
        segments.Add(New StandardAttachedSemanticSegment(kind, tierIndex, first, last, last, False, 1.0))
        state.PlanLength += segmentPlanLength
        Return False
    End Function

    ''' <summary>
    ''' Locates point along first..last as a fraction from plan distances, clamped to 0..1. The
    ''' distance is measured from first rather than projected, so points off the line still get a
    ''' ratio. Segments too short in plan fall back to the elevation ratio, and ones with neither
    ''' plan nor height extent return 1.
    ''' </summary>
    Private Shared Function StandardAttachedSegmentFraction(first As BridgeConeDesignPoint, last As BridgeConeDesignPoint,
        point As BridgeConeDesignPoint) As Double
        Dim planLength = StandardPlanDistance(first, last)
        If planLength > StandardTiny Then
            Return Math.Max(0.0, Math.Min(1.0, StandardPlanDistance(first, point) / planLength))
        End If
        Dim elevationDelta = last.Z - first.Z
        If Math.Abs(elevationDelta) <= StandardTiny Then
            Return 1.0
        End If
        Return Math.Max(0.0, Math.Min(1.0, (point.Z - first.Z) / elevationDelta))
    End Function

    ''' <summary>
    ''' Linear scan matching by StandardSamePoint; an empty list gives False.
    ''' </summary>
    Private Shared Function StandardAttachedContainsPoint(points As List(Of BridgeConeDesignPoint),
        desired As BridgeConeDesignPoint) As Boolean
        For Each existing In points
            If StandardSamePoint(existing, desired) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Like StandardAttachedContainsPoint but ignores the final point, so a match only at the row's
    ''' end does not count; lists of zero or one point never match.
    ''' </summary>
    Private Shared Function StandardAttachedContainsInternalPoint(points As List(Of BridgeConeDesignPoint),
        desired As BridgeConeDesignPoint) As Boolean
        For index = 0 To points.Count - 2
            If StandardSamePoint(points(index), desired) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Splits rows into runs of consecutive rows whose selector yields a point, with rows yielding
    ''' Nothing acting as breaks. A run is handed to StandardAddRenderableBreakline only if at least
    ''' one of its rows passes internalSelector; runs where no row passes are dropped.
    ''' </summary>
    Private Shared Sub StandardAttachedPopulateReachedBreakline(target As List(Of List(Of BridgeConeDesignPoint)),
        rows As List(Of StandardAttachedBuiltRow),
        selector As Func(Of StandardAttachedBuiltRow, BridgeConeDesignPoint?),
        internalSelector As Func(Of StandardAttachedBuiltRow, Boolean))
        Dim current As New List(Of BridgeConeDesignPoint)()
        Dim hasInternal As Boolean
        For Each row In rows
            Dim point = selector(row)
            If point.HasValue Then
                current.Add(point.Value)
                ' internalSelector is consulted only for rows that yielded a point.
                hasInternal = hasInternal OrElse internalSelector(row)
            Else
                If hasInternal Then
                    StandardAddRenderableBreakline(target, current)
                End If
                current = New List(Of BridgeConeDesignPoint)()
                hasInternal = False
            End If
        Next
        ' The last run has no closing break row, so it is flushed after the loop.
        If hasInternal Then
            StandardAddRenderableBreakline(target, current)
        End If
    End Sub

    ''' <summary>
    ''' Outer shelf edge points come from rows whose Fout was reached. A run is kept only if some
    ''' Fout lies inside its row's point list rather than at its end.
    ''' </summary>
    Private Shared Sub StandardAttachedPopulateShelfOuter(result As BridgeConeDesignGeometryResult,
        rows As List(Of StandardAttachedBuiltRow))
        StandardAttachedPopulateReachedBreakline(
            result.FinishedShelfOuterFragments,
            rows,
            Function(row) If(row.FoutReached, CType(row.Fout, BridgeConeDesignPoint?), Nothing),
            Function(row) StandardAttachedContainsInternalPoint(row.Points, row.Fout))
        ' A single continuous fragment is also copied into FinishedShelfOuter; with several
        ' fragments or none, that list is left untouched.
        If result.FinishedShelfOuterFragments.Count = 1 Then
            result.FinishedShelfOuter.AddRange(result.FinishedShelfOuterFragments(0))
        End If
    End Sub

    ''' <summary>
    ''' Splits every grid cell into two triangles along the top-left to bottom-right diagonal and
    ''' checks that all non-degenerate triangles in the whole grid share one plan winding, which a
    ''' fold would reverse. Each row must be no shorter than the one above it, and sourceRows and
    ''' builtRows must line up with grid rows for the error context.
    ''' </summary>
    Private Shared Sub StandardAttachedValidateCells(grid As List(Of List(Of BridgeConeDesignPoint)),
        sourceRows As List(Of StandardBoundaryRow), builtRows As List(Of StandardAttachedBuiltRow))
        ' Starts at 0, meaning unknown, and is fixed by the first triangle with a clear winding;
        ' it is shared by every cell through ByRef.
        Dim orientation As Integer
        For rowIndex = 0 To grid.Count - 2
            For columnIndex = 0 To grid(rowIndex).Count - 2
                Dim topLeft = grid(rowIndex)(columnIndex)
                Dim bottomLeft = grid(rowIndex + 1)(columnIndex)
                Dim bottomRight = grid(rowIndex + 1)(columnIndex + 1)
                Dim topRight = grid(rowIndex)(columnIndex + 1)
                StandardAttachedValidateTriangleOrientation(
                    topLeft, bottomLeft, bottomRight, orientation, rowIndex, columnIndex, grid, sourceRows, builtRows)
                StandardAttachedValidateTriangleOrientation(
                    topLeft, bottomRight, topRight, orientation, rowIndex, columnIndex, grid, sourceRows, builtRows)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Takes the cross product of first-&gt;second and first-&gt;third. Only its Z component
    ''' decides, because its sign is the plan winding: first (0,0), second (1,0) and third (0,1)
    ''' give cz = 1, counterclockwise. Triangles whose whole normal is near zero are skipped as
    ''' degenerate.
    ''' </summary>
    Private Shared Sub StandardAttachedValidateTriangleOrientation(
        first As BridgeConeDesignPoint,
        second As BridgeConeDesignPoint,
        third As BridgeConeDesignPoint,
        ByRef orientation As Integer,
        rowIndex As Integer,
        columnIndex As Integer,
        grid As List(Of List(Of BridgeConeDesignPoint)),
        sourceRows As List(Of StandardBoundaryRow),
        builtRows As List(Of StandardAttachedBuiltRow))
        Dim ax = second.X - first.X
        Dim ay = second.Y - first.Y
        Dim az = second.Z - first.Z
        Dim bx = third.X - first.X
        Dim by = third.Y - first.Y
        Dim bz = third.Z - first.Z
        Dim cx = ay * bz - az * by
        Dim cy = az * bx - ax * bz
        Dim cz = ax * by - ay * bx
        If Math.Max(Math.Abs(cx), Math.Max(Math.Abs(cy), Math.Abs(cz))) <= StandardTiny Then
            Return
        End If
        ' A triangle that is vertical in plan has cz = 0, or within StandardTiny of it after
        ' rounding, and is also skipped.
        Dim sign = If(Math.Abs(cz) <= StandardTiny, 0, Math.Sign(cz))
        If sign = 0 Then
            Return
        End If
        ' The first decided triangle sets the expected sign, and any later opposite sign throws.
        If orientation = 0 Then
            orientation = sign
        ElseIf sign <> orientation Then
            Dim context As New StringBuilder()
            ' The diagnostic context covers rows from one before to two after the cell and columns
            ' from two before to three after, clamped to the grid. It holds each row's kind,
            ' theta, build diagnostic and point coordinates, written in the "R" format so the
            ' values round-trip.
            For contextRowIndex = Math.Max(0, rowIndex - 1) To Math.Min(grid.Count - 1, rowIndex + 2)
                context.Append(" row=").Append(contextRowIndex) _
                    .Append(" kind=").Append(sourceRows(contextRowIndex).Kind.ToString()) _
                    .Append(" theta=").Append(sourceRows(contextRowIndex).Theta.ToString("R", CultureInfo.InvariantCulture)) _
                    .Append(" ").Append(builtRows(contextRowIndex).Diagnostic) _
                    .Append(" points:")
                For contextColumnIndex = Math.Max(0, columnIndex - 2) To Math.Min(grid(contextRowIndex).Count - 1, columnIndex + 3)
                    Dim point = grid(contextRowIndex)(contextColumnIndex)
                    context.Append(" c").Append(contextColumnIndex) _
                        .Append("=(").Append(point.X.ToString("R", CultureInfo.InvariantCulture)) _
                        .Append(",").Append(point.Y.ToString("R", CultureInfo.InvariantCulture)) _
                        .Append(",").Append(point.Z.ToString("R", CultureInfo.InvariantCulture)) _
                        .Append(")")
                Next
            Next
            Throw New InvalidOperationException(
                "Сетка типового конуса с насадкой содержит складку в ячейке " &
                rowIndex.ToString() & ", " & columnIndex.ToString() &
                " (" &
                first.X.ToString("R", CultureInfo.InvariantCulture) & "," & first.Y.ToString("R", CultureInfo.InvariantCulture) & "; " &
                second.X.ToString("R", CultureInfo.InvariantCulture) & "," & second.Y.ToString("R", CultureInfo.InvariantCulture) & "; " &
                third.X.ToString("R", CultureInfo.InvariantCulture) & "," & third.Y.ToString("R", CultureInfo.InvariantCulture) & ")." &
                context.ToString())
        End If
    End Sub

    ''' <summary>
    ''' Private constructor, so the class cannot be created from outside; the members here are all
    ''' Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds a disabled starting transition whose target section is the current source
    ''' cross-section shifted by approachLength along +X, keeping the source crest indexes. For
    ''' example, a point (3, -2, 10) with approachLength 20 becomes (23, -2, 10). Missing inputs and
    ''' a non-positive or non-finite length throw.
    ''' </summary>
    Friend Shared Function CreateDefaultStandardRoadTransition(
        result As BridgeConeDesignGeometryResult,
        reference As BridgeConeStandardReference,
        approachLength As Double) As BridgeConeStandardRoadTransitionParameters
        If result Is Nothing OrElse reference Is Nothing OrElse Not IsFinite(approachLength) OrElse approachLength <= 0.0 Then
            Throw New InvalidDataException("Недостаточно данных для начального дорожного сопряжения.")
        End If
        Dim leftCrest As Integer, rightCrest As Integer
        Dim sourceSection = StandardTransitionSource(result, reference, leftCrest, rightCrest)
        ' Enabled stays False, so the default has no effect until turned on, and
        ' ValidateStandardRoadTransition skips it meanwhile.
        Dim parameters As New BridgeConeStandardRoadTransitionParameters With {
            .Enabled = False,
            .TargetLeftCrestIndex = leftCrest,
            .TargetRightCrestIndex = rightCrest
        }
        For Each pointValue In sourceSection
            parameters.TargetSection.Add(New BridgeConeRoadTransitionPoint With {
                .X = pointValue.X + approachLength,
                .Y = pointValue.Y,
                .Z = pointValue.Z
            })
        Next
        Return parameters
    End Function

    ''' <summary>
    ''' Combines a freshly rebuilt source cross-section with the stored target section, crest
    ''' indexes, extents and guides into a request. boundaryStep, radialSegmentCount and tolerance
    ''' are passed through unchanged.
    ''' </summary>
    Friend Shared Function CreateStandardRoadTransitionRequest(
        result As BridgeConeDesignGeometryResult,
        transition As BridgeConeStandardRoadTransitionParameters,
        reference As BridgeConeStandardReference,
        boundaryStep As Double,
        radialSegmentCount As Integer,
        tolerance As Double) As BridgeConeRoadTransitionRequest
        If result Is Nothing Then
            Throw New ArgumentNullException(NameOf(result))
        End If
        If reference Is Nothing Then
            Throw New ArgumentNullException(NameOf(reference))
        End If
        ' Validation runs before the enabled check but returns early for Nothing or disabled
        ' transitions, so those reach the next check and throw there.
        ValidateStandardRoadTransition(transition)
        If transition Is Nothing OrElse Not transition.Enabled Then
            Throw New InvalidDataException("Дорожное сопряжение типового конуса не включено.")
        End If
        Dim leftCrest As Integer, rightCrest As Integer
        ' The source is rebuilt from the current grid on every call, so its crest indexes always
        ' match the section being sent.
        Dim sourceSection = StandardTransitionSource(result, reference, leftCrest, rightCrest)
        Dim targetSection As List(Of BridgeConeDesignPoint) = transition.TargetSection.
                                                              Select(Function(pointValue) New BridgeConeDesignPoint(pointValue.X, pointValue.Y, pointValue.Z)).
                                                              ToList()
        Return New BridgeConeRoadTransitionRequest With {
            .SourceSection = sourceSection,
            .TargetSection = targetSection,
            .SourceLeftCrestIndex = leftCrest,
            .SourceRightCrestIndex = rightCrest,
            .TargetLeftCrestIndex = transition.TargetLeftCrestIndex,
            .TargetRightCrestIndex = transition.TargetRightCrestIndex,
            .LeftExtent = transition.LeftExtent,
            .RightExtent = transition.RightExtent,
            .LongitudinalStep = boundaryStep,
            .TransverseSegmentCount = radialSegmentCount,
            .Tolerance = tolerance,
            .LeftGuide = StandardTransitionGuide(transition.LeftGuideNodes, sourceSection(leftCrest)),
            .RightGuide = StandardTransitionGuide(transition.RightGuideNodes, sourceSection(rightCrest))
        }
    End Function
    ''' <summary>
    ''' Builds one cross-section across the cone: the first DesignGrid row in reverse, then the last
    ''' point of each core row moved onto X = reference.AxisX, then the last DesignGrid row in
    ''' order. Consecutive near-identical points are merged. A 3-point left row, 2 core rows and a
    ''' 3-point right row with no merges give 8 points, left crest 2 and right crest 4.
    ''' </summary>
    Private Shared Function StandardTransitionSource(result As BridgeConeDesignGeometryResult,
        reference As BridgeConeStandardReference,
        ByRef leftCrestIndex As Integer, ByRef rightCrestIndex As Integer) As List(Of BridgeConeDesignPoint)
        If result Is Nothing OrElse
                reference Is Nothing OrElse
                result.DesignGrid Is Nothing OrElse
                result.DesignGrid.Count < 2 OrElse
                result.CoreDesignGrid Is Nothing OrElse
                result.CoreDesignGrid.Count = 0 Then
            Throw New InvalidDataException("Исходная сетка типового конуса недостаточна для дорожного сопряжения.")
        End If
        Dim source As New List(Of BridgeConeDesignPoint)()
        Dim leftRow = result.DesignGrid(0)
        Dim rightRow = result.DesignGrid(result.DesignGrid.Count - 1)
        If leftRow Is Nothing OrElse leftRow.Count = 0 OrElse
                rightRow Is Nothing OrElse rightRow.Count = 0 Then
            Throw New InvalidDataException("Граничные ряды типового конуса не заданы.")
        End If
        For index = leftRow.Count - 1 To 0 Step -1
            StandardTransitionAddPoint(source, leftRow(index))
        Next
        ' The left crest is the point where the reversed left row ends, that is leftRow(0) or the
        ' point it merged into.
        leftCrestIndex = source.Count - 1
        For Each row In result.CoreDesignGrid
            If row Is Nothing OrElse row.Count = 0 Then
                Throw New InvalidDataException("Сетка ядра типового конуса содержит пустой ряд.")
            End If
            ' Only Y and Z of each core row's last point are kept; X is replaced by the axis.
            Dim pass = row(row.Count - 1)
            StandardTransitionAddPoint(source, New BridgeConeDesignPoint(reference.AxisX, pass.Y, pass.Z))
        Next
        ' The right crest is the last core point kept, and the right row's first point merges into
        ' it when they coincide. If every core point merges into the left crest, both indexes are
        ' equal.
        rightCrestIndex = source.Count - 1
        For Each pointValue In rightRow
            StandardTransitionAddPoint(source, pointValue)
        Next
        Return source
    End Function

    ''' <summary>
    ''' Checks only enabled transitions. The three lists must exist without null entries, and the
    ''' target crests must satisfy 0 &lt; left &lt; right &lt; Count - 1. That leaves at least one
    ''' target point outside each crest and needs at least four points; for Count 4, left 1 and
    ''' right 2 is the only valid pair.
    ''' </summary>
    Private Shared Sub ValidateStandardRoadTransition(transition As BridgeConeStandardRoadTransitionParameters)
        If transition Is Nothing OrElse Not transition.Enabled Then
            Return
        End If
        If transition.TargetSection Is Nothing OrElse
                transition.LeftGuideNodes Is Nothing OrElse
                transition.RightGuideNodes Is Nothing Then
            Throw New InvalidDataException("Списки дорожного сопряжения типового конуса не заданы.")
        End If
        If transition.TargetSection.Any(Function(pointValue) pointValue Is Nothing) OrElse
                transition.LeftGuideNodes.Any(Function(pointValue) pointValue Is Nothing) OrElse
                transition.RightGuideNodes.Any(Function(pointValue) pointValue Is Nothing) Then
            Throw New InvalidDataException("Дорожное сопряжение типового конуса содержит пустую точку.")
        End If
        If transition.TargetLeftCrestIndex <= 0 OrElse
                transition.TargetRightCrestIndex <= transition.TargetLeftCrestIndex OrElse
                transition.TargetRightCrestIndex >= transition.TargetSection.Count - 1 Then
            Throw New InvalidDataException("Индексы бровок целевого сечения дорожного сопряжения неверны.")
        End If
    End Sub
    ''' <summary>
    ''' A guide starts at the source crest and runs through the nodes' plan positions, all at the
    ''' crest's elevation. No nodes means an empty guide rather than a lone crest point.
    ''' </summary>
    Private Shared Function StandardTransitionGuide(nodes As List(Of BridgeConeCrestPathPoint),
        sourceCrest As BridgeConeDesignPoint) As List(Of BridgeConeDesignPoint)
        Dim result As New List(Of BridgeConeDesignPoint)()
        If nodes.Count = 0 Then
            Return result
        End If
        result.Add(sourceCrest)
        For Each node In nodes
            result.Add(New BridgeConeDesignPoint(node.X, node.Y, sourceCrest.Z))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Appends pointValue unless it matches the current last point within 4 ULPs in every
    ''' coordinate, so only consecutive repeats are merged.
    ''' </summary>
    Private Shared Sub StandardTransitionAddPoint(target As List(Of BridgeConeDesignPoint),
        pointValue As BridgeConeDesignPoint)
        If target.Count = 0 OrElse
                Not StandardTransitionSameWithinUlps(target(target.Count - 1), pointValue, 4L) Then
            target.Add(pointValue)
        End If
    End Sub

    Private Shared Function StandardTransitionSameWithinUlps(first As BridgeConeDesignPoint,
        second As BridgeConeDesignPoint, maximumUlps As Long) As Boolean
        Return StandardTransitionUlpDistance(first.X, second.X) <= maximumUlps AndAlso
            StandardTransitionUlpDistance(first.Y, second.Y) <= maximumUlps AndAlso
            StandardTransitionUlpDistance(first.Z, second.Z) <= maximumUlps
    End Function

    ''' <summary>
    ''' Counts representable doubles between two values by mapping bit patterns onto one ordered
    ''' integer line. Negative patterns are reflected through Long.MinValue, so -0.0 and +0.0 both
    ''' map to 0, and adjacent doubles, such as 1.0 and the next double up, differ by 1.
    ''' </summary>
    Private Shared Function StandardTransitionUlpDistance(first As Double, second As Double) As Long
        Dim firstBits = BitConverter.DoubleToInt64Bits(first)
        Dim secondBits = BitConverter.DoubleToInt64Bits(second)
        If firstBits < 0L Then
            firstBits = Long.MinValue - firstBits
        End If
        If secondBits < 0L Then
            secondBits = Long.MinValue - secondBits
        End If
        ' Values on opposite sides of zero are reported as maximally far apart, so they never
        ' merge, however close they are.
        If firstBits < 0L AndAlso secondBits >= 0L OrElse
                secondBits < 0L AndAlso firstBits >= 0L Then
            Return Long.MaxValue
        End If
        ' The difference is taken in Decimal so that subtracting two Long values cannot overflow,
        ' and the result is capped at Long.MaxValue.
        Dim distance = Math.Abs(CDec(firstBits) - CDec(secondBits))
        Return If(distance > CDec(Long.MaxValue), Long.MaxValue, CLng(distance))
    End Function

    ''' <summary>
    ''' Checks the whole designer parameter set and throws InvalidDataException at the first
    ''' problem. It also writes to the input: a null TerrainSurfaceReference becomes empty, and a
    ''' disabled cone with a null Name gets an empty one.
    ''' </summary>
    Public Shared Sub ValidateParameters(parameters As BridgeConeDesignParameters)
        If parameters Is Nothing Then
            Throw New InvalidDataException("Параметры конструктора конусов отсутствуют.")
        End If
        ' Only version 1 of the parameter layout is accepted.
        If parameters.Version <> 1 Then
            Throw New InvalidDataException("Неподдерживаемая версия параметров конструктора конусов.")
        End If
        RequireFinitePositive(parameters.BoundaryStep, "Шаг дискретизации границы")
        If parameters.BoundaryStep > 20.0 Then
            Throw New InvalidDataException("Шаг дискретизации границы слишком велик.")
        End If
        If parameters.RadialSegmentCount < 4 OrElse parameters.RadialSegmentCount > 200 Then
            Throw New InvalidDataException("Число сегментов откоса должно быть от 4 до 200.")
        End If
        RequireFinitePositive(parameters.MaxRayLength, "Предельная длина луча")
        If parameters.MaxRayLength > 2000.0 Then
            Throw New InvalidDataException("Предельная длина луча слишком велика.")
        End If
        RequireFinitePositive(parameters.DaylightTolerance, "Точность поиска подошвы")
        If parameters.DaylightTolerance > 0.5 Then
            Throw New InvalidDataException("Точность поиска подошвы слишком грубая.")
        End If
        If parameters.TerrainSurfaceReference Is Nothing Then
            parameters.TerrainSurfaceReference = String.Empty
        End If
        If parameters.Cones Is Nothing Then
            Throw New InvalidDataException("Список крайних конусов отсутствует.")
        End If
        ' One or two cones are allowed; since end positions must also be distinct, each bridge end
        ' has at most one cone.
        If parameters.Cones.Count = 0 OrElse parameters.Cones.Count > 2 Then
            Throw New InvalidDataException("Должен быть задан хотя бы один и не более двух крайних конусов.")
        End If
        Dim ids As New HashSet(Of String)(StringComparer.Ordinal)
        Dim ends As New HashSet(Of BridgeConeDesignEndPosition)()
        For Each cone In parameters.Cones
            If cone Is Nothing Then
                Throw New InvalidDataException("Параметры крайнего конуса отсутствуют.")
            End If
            ' Enabled cones get the full ValidateCone check, while disabled ones only need a valid
            ' identity; both kinds still count in the id and end uniqueness tests.
            If cone.Enabled Then
                ValidateCone(cone)
            Else
                ValidateDisabledConeIdentity(cone)
            End If
            If Not ids.Add(cone.Id) Then
                Throw New InvalidDataException("Идентификаторы крайних конусов повторяются.")
            End If
            If Not ends.Add(cone.EndPosition) Then
                Throw New InvalidDataException("Параметры одного конца моста заданы дважды.")
            End If
        Next
        If parameters.StructureLineUids Is Nothing Then
            Throw New InvalidDataException("Список структурных линий конструктора конусов отсутствует.")
        End If
        ' Structure line uids must be positive and unique.
        If parameters.StructureLineUids.Any(Function(uid) uid <= 0) OrElse
                parameters.StructureLineUids.Distinct().Count() <> parameters.StructureLineUids.Count Then
            Throw New InvalidDataException("Список структурных линий конструктора конусов поврежден.")
        End If
        If parameters.OwnedElementIds Is Nothing Then
            Throw New InvalidDataException("Список элементов конструктора конусов отсутствует.")
        End If
        ' Owned element ids must be non-blank and unique by ordinal comparison.
        If parameters.OwnedElementIds.Any(Function(id) String.IsNullOrWhiteSpace(id)) OrElse
                parameters.OwnedElementIds.Distinct(StringComparer.Ordinal).Count() <> parameters.OwnedElementIds.Count Then
            Throw New InvalidDataException("Список элементов конструктора конусов поврежден.")
        End If
    End Sub
    ''' <summary>
    ''' Minimal check for a disabled cone: a non-blank Id, a non-null Name and an EndPosition that
    ''' is a defined enum value. Its geometry is not checked.
    ''' </summary>
    Private Shared Sub ValidateDisabledConeIdentity(cone As BridgeConeEndDesignParameters)
        If String.IsNullOrWhiteSpace(cone.Id) Then
            Throw New InvalidDataException("Идентификатор крайнего конуса не задан.")
        End If
        If cone.Name Is Nothing Then
            cone.Name = String.Empty
        End If
        ' Enum.IsDefined rejects integer values cast into the enum that match no named member.
        If Not [Enum].IsDefined(GetType(BridgeConeDesignEndPosition), cone.EndPosition) Then
            Throw New InvalidDataException("Конец моста для конуса не задан.")
        End If
    End Sub

End Class
