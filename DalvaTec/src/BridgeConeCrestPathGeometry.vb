' Builds the left and right crest polylines of a bridge cone in plan, checks them, and supplies
' the sampling helpers used on them. ResolvePlan starts each guide at the attachment's top point
' and runs it through the user nodes, or through a single far point when there are no nodes. It
' trims each guide to an optional length and requires the trimmed pair to form a simple convex
' closed boundary on the approach side. Resolve calls ResolvePlan and then sets elevations that
' vary linearly with arc length between a near and a far elevation. CommonFractions and
' TransverseFractions turn resolved paths into normalized sampling parameters, which
' PointAtFraction, PointAtDistance, Project and OutwardDirection evaluate. All members are shared
' and keep no state between calls.
Imports System.IO

''' <summary>Строит и проверяет ломаную бровку конуса.</summary>
Friend NotInheritable Class BridgeConeCrestPathGeometry
    ''' <summary>
    ''' Used as an absolute bound for segment lengths, cross products and on-segment boxes; Truncate
    ''' and OutwardDirection scale it by Math.Max(1, path length), so long paths get a
    ''' proportionally wider length tolerance.
    ''' </summary>
    Private Const Tolerance As Double = 1.0E-09
    ''' <summary>
    ''' Caps guide node counts and the sample counts in CommonFractions and TransverseFractions; the
    ''' error messages spell out 4096, so they must change together with this value.
    ''' </summary>
    Private Const MaximumGuideNodes As Integer = 4096

    ''' <summary>
    ''' Private constructor: every member is shared, so the class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Null-safe form of the same enabled test that makes Resolve and ResolvePlan return Nothing.
    ''' </summary>
    Friend Shared Function IsEnabled(parameters As BridgeConeEndDesignParameters) As Boolean
        Return parameters IsNot Nothing AndAlso
               parameters.CrestPath IsNot Nothing AndAlso
               parameters.CrestPath.Enabled
    End Function

    ''' <summary>Строит активные направляющие бровки с расчётными отметками.</summary>
    Friend Shared Function Resolve(
        parameters As BridgeConeEndDesignParameters,
        attachment As BridgeConeNasadkaAttachment,
        source As BridgeConeDesignCrestBoundary,
        stepValue As Double,
        crestElevationSampler As BridgeConeTerrainSampler) As BridgeConeResolvedCrestPaths
        ' The argument checks come before parameters.CrestPath and NasadkaConnection are read, so
        ' a missing argument is reported as such.
        If parameters Is Nothing Then
            Throw New ArgumentNullException(NameOf(parameters))
        End If
        If attachment Is Nothing Then
            Throw New InvalidDataException("Привязка конуса к насадке отсутствует.")
        End If
        If source Is Nothing Then
            Throw New InvalidDataException("Исходный контур бровки отсутствует.")
        End If
        Dim crestPath = parameters.CrestPath
        ' A disabled or absent crest path gives Nothing, not an error; callers must handle a
        ' Nothing result.
        If crestPath Is Nothing OrElse Not crestPath.Enabled Then
            Return Nothing
        End If
        ' Only the elevated resolve needs the connection, because its FinishedDrop sets the
        ' near-end elevation; ResolvePlan does not check it.
        If parameters.NasadkaConnection Is Nothing OrElse Not parameters.NasadkaConnection.Enabled Then
            Throw New InvalidDataException("Ломаная бровка требует активного сопряжения конуса с насадкой.")
        End If
        Dim paths = ResolvePlan(parameters, attachment, source, stepValue)
        Dim connection = parameters.NasadkaConnection
        ' Far elevations are evaluated at the last point of the truncated active path, or at the
        ' legacy far point in SupportWingTop mode, not at the end of the full guide.
        Dim leftFarElevation = FarElevation(parameters, source.FarLeft, paths.Left(paths.Left.Count - 1), crestElevationSampler)
        Dim rightFarElevation = FarElevation(parameters, source.FarRight, paths.Right(paths.Right.Count - 1), crestElevationSampler)
        ' Only the active paths get elevations; the full guides stay as FullGuide built them, with
        ' Z = 0. Example: TopLeft.Z 12.0 and FinishedDrop 0.5 give 11.5 at the start of the left
        ' path.
        Return New BridgeConeResolvedCrestPaths(
            WithArcElevations(paths.Left, attachment.TopLeft.Z - connection.FinishedDrop, leftFarElevation),
            WithArcElevations(paths.Right, attachment.TopRight.Z - connection.FinishedDrop, rightFarElevation),
            paths.FullLeft,
            paths.FullRight)
    End Function

    ''' <summary>Строит плановые направляющие бровки без расчётных отметок.</summary>
    Friend Shared Function ResolvePlan(
        parameters As BridgeConeEndDesignParameters,
        attachment As BridgeConeNasadkaAttachment,
        source As BridgeConeDesignCrestBoundary,
        stepValue As Double) As BridgeConeResolvedCrestPaths
        If parameters Is Nothing Then
            Throw New ArgumentNullException(NameOf(parameters))
        End If
        If attachment Is Nothing Then
            Throw New InvalidDataException("Привязка конуса к насадке отсутствует.")
        End If
        If source Is Nothing Then
            Throw New InvalidDataException("Исходный контур бровки отсутствует.")
        End If
        Dim crestPath = parameters.CrestPath
        If crestPath Is Nothing OrElse Not crestPath.Enabled Then
            Return Nothing
        End If
        ' The step is only validated here; CommonFractions and TransverseFractions divide by a
        ' step but do not check it themselves.
        If Not IsFinite(stepValue) OrElse stepValue <= 0.0 Then
            Throw New InvalidDataException("Шаг дискретизации бровки должен быть конечным положительным числом.")
        End If
        If crestPath.LeftNodes Is Nothing OrElse crestPath.RightNodes Is Nothing Then
            Throw New InvalidDataException("Список узлов ломаной бровки отсутствует.")
        End If
        ' Both guides begin at the attachment's top points, so the segment between the two near
        ' ends closes the boundary in ValidateActiveBoundary.
        Dim leftGuide = FullGuide(attachment.TopLeft, source.FarLeft, crestPath.LeftNodes, "левой")
        Dim rightGuide = FullGuide(attachment.TopRight, source.FarRight, crestPath.RightNodes, "правой")
        ' Truncation runs after FullGuide has rejected zero-length segments, so an extent is
        ' measured along a guide with positive segment lengths.
        Dim leftPath = Truncate(leftGuide, crestPath.LeftExtent, "левой")
        Dim rightPath = Truncate(rightGuide, crestPath.RightExtent, "правой")
        ' Both checks see only the truncated paths; the full guides are returned without the
        ' half-plane and convexity checks.
        ValidateApproachHalfPlane(leftPath, rightPath, attachment, source)
        ValidateActiveBoundary(leftPath, rightPath)
        Return New BridgeConeResolvedCrestPaths(leftPath, rightPath, leftGuide, rightGuide)
    End Function

    ''' <summary>
    ''' Checks each taper length against its active side length. Nothing is checked when either
    ''' argument is Nothing or the shelf width is exactly zero, which is also when CommonFractions
    ''' adds no taper fractions.
    ''' </summary>
    Friend Shared Sub ValidateTapers(
        paths As BridgeConeResolvedCrestPaths,
        connection As BridgeConeNasadkaConnectionParameters)
        If paths Is Nothing OrElse connection Is Nothing Then
            Return
        End If
        If Not IsFinite(connection.ShelfWidth) OrElse connection.ShelfWidth < 0.0 Then
            Throw New InvalidDataException("Ширина полки насадки содержит недопустимое значение.")
        End If
        If connection.ShelfWidth = 0.0 Then
            Return
        End If
        ' For a left path 6.0 long, 6.0 passes but 0.0 or 6.000001 fails; no tolerance is applied
        ' to the upper bound.
        If Not IsFinite(connection.LeftTaperLength) OrElse connection.LeftTaperLength <= 0.0 OrElse
           connection.LeftTaperLength > paths.LeftLength Then
            Throw New InvalidDataException("Длина левого схода полки должна быть больше нуля и не превышать длину боковой стороны.")
        End If
        If Not IsFinite(connection.RightTaperLength) OrElse connection.RightTaperLength <= 0.0 OrElse
           connection.RightTaperLength > paths.RightLength Then
            Throw New InvalidDataException("Длина правого схода полки должна быть больше нуля и не превышать длину боковой стороны.")
        End If
    End Sub

    ''' <summary>
    ''' Z is forced to 0 on every guide point, so elevations come only from WithArcElevations.
    ''' </summary>
    Private Shared Function FullGuide(
        nearPoint As BridgeConeDesignPoint,
        legacyFar As BridgeConeDesignPoint,
        nodes As List(Of BridgeConeCrestPathPoint),
        sideCaption As String) As List(Of BridgeConeDesignPoint)
        ' The +1 counts the near point added below; nodes must not be Nothing, which ResolvePlan
        ' ensures.
        If nodes.Count + 1 > MaximumGuideNodes Then
            Throw New InvalidDataException("Полная направляющая " & sideCaption & " бровки содержит более 4096 узлов.")
        End If
        Dim result = New List(Of BridgeConeDesignPoint) From {New BridgeConeDesignPoint(nearPoint.X, nearPoint.Y, 0.0)}
        ' The legacy far point is used only when no nodes are given, which yields a single
        ' straight segment.
        If nodes.Count = 0 Then
            result.Add(New BridgeConeDesignPoint(legacyFar.X, legacyFar.Y, 0.0))
        Else
            For Each node In nodes
                If node Is Nothing OrElse Not IsFinite(node.X) OrElse Not IsFinite(node.Y) Then
                    Throw New InvalidDataException("Полная направляющая " & sideCaption & " бровки содержит недопустимые координаты.")
                End If
                result.Add(New BridgeConeDesignPoint(node.X, node.Y, 0.0))
            Next
        End If
        ' Called for its checks: it rejects non-finite coordinates, including those of the near
        ' point, and segments no longer than Tolerance.
        ValidatedLength(result, "Полная направляющая " & sideCaption & " бровки")
        Return result
    End Function

    ''' <summary>
    ''' Cuts a guide to a requested arc length. Example: for a guide (0,0),(3,0),(3,4) of length 7,
    ''' extent 5 keeps (0,0),(3,0) and adds (3,2); extent 3 stops exactly at (3,0).
    ''' </summary>
    Private Shared Function Truncate(
        fullGuide As List(Of BridgeConeDesignPoint),
        extent As Double?,
        sideCaption As String) As List(Of BridgeConeDesignPoint)
        ' With no extent the whole guide is active; a new list is returned so it is not the same
        ' list object as fullGuide.
        If Not extent.HasValue Then
            Return New List(Of BridgeConeDesignPoint)(fullGuide)
        End If
        Dim requestedLength = extent.Value
        Dim fullLength = Length(fullGuide)
        ' Overshoot is allowed only within the relative tolerance, which covers rounding when the
        ' caller passes the full length.
        If Not IsFinite(requestedLength) OrElse requestedLength <= 0.0 OrElse
           requestedLength > fullLength + Tolerance * Math.Max(1.0, fullLength) Then
            Throw New InvalidDataException("Длина активной части " & sideCaption & " бровки должна быть положительной и не превышать полную направляющую.")
        End If
        ' Clamping absorbs the tolerated overshoot, so the walk below never runs past the last
        ' vertex.
        requestedLength = Math.Min(requestedLength, fullLength)
        Dim result = New List(Of BridgeConeDesignPoint) From {fullGuide(0)}
        Dim accumulated = 0.0
        For index = 1 To fullGuide.Count - 1
            Dim segmentLength = Distance(fullGuide(index - 1), fullGuide(index))
            Dim candidate = accumulated + segmentLength
            Dim lengthTolerance = Tolerance * Math.Max(1.0, fullLength)
            ' The whole segment fits within the requested length, so its end vertex is kept
            ' unchanged.
            If requestedLength >= candidate - lengthTolerance Then
                result.Add(fullGuide(index))
                accumulated = candidate
                ' Stopping at a vertex that matches the requested length avoids appending a
                ' second, interpolated copy of it, which would create a zero-length segment.
                If Math.Abs(requestedLength - candidate) <= lengthTolerance Then
                    Exit For
                End If
                Continue For
            End If
            Dim nearPoint = fullGuide(index - 1)
            Dim farPoint = fullGuide(index)
            ' Despite its name this is a distance along the segment, not a 0..1 ratio; it
            ' multiplies the segment's unit direction. In the example above it is 5 - 3 = 2.
            Dim fraction = requestedLength - accumulated
            result.Add(New BridgeConeDesignPoint(
                nearPoint.X + fraction * ((farPoint.X - nearPoint.X) / segmentLength),
                nearPoint.Y + fraction * ((farPoint.Y - nearPoint.Y) / segmentLength),
                nearPoint.Z + fraction * ((farPoint.Z - nearPoint.Z) / segmentLength)))
            Exit For
        Next
        Return result
    End Function

    ''' <summary>
    ''' Picks the far-end elevation by mode. Any mode that is not named below falls to the sloped
    ''' plane.
    ''' </summary>
    Private Shared Function FarElevation(
        parameters As BridgeConeEndDesignParameters,
        legacyFar As BridgeConeDesignPoint,
        activeFar As BridgeConeDesignPoint,
        sampler As BridgeConeTerrainSampler) As Double
        Dim value As Double
        Select Case parameters.CrestElevationMode
            Case BridgeConeDesignCrestElevationMode.SupportWingTop
                ' Uses the Z of the legacy far point even when nodes or an extent move the active
                ' far end elsewhere.
                value = legacyFar.Z + parameters.SupportWingTopOffset
            Case BridgeConeDesignCrestElevationMode.SystemSurface,
                 BridgeConeDesignCrestElevationMode.DesignSurface
                If sampler Is Nothing Then
                    Throw New InvalidOperationException("Источник дорожных отметок бровки недоступен.")
                End If
                ' The sampler returns success and writes the elevation into value by reference; a
                ' False result is an error, with no fallback.
                If Not sampler(activeFar.X, activeFar.Y, value) Then
                    Throw New InvalidOperationException("Источник дорожных отметок не содержит значение в точке бровки.")
                End If
            Case Else
                ' A plane through CrestElevation with per-mille gradients along X and Y. Example:
                ' CrestElevation 100, X = 20 and 5‰ longitudinal give 100.1 when the transverse
                ' term is zero.
                value = parameters.CrestElevation +
                        activeFar.X * parameters.CrestLongitudinalGradientPermille / 1000.0 +
                        activeFar.Y * parameters.CrestTransverseGradientPermille / 1000.0
        End Select
        If Not IsFinite(value) Then
            Throw New InvalidDataException("Расчётная отметка бровки содержит недопустимое значение.")
        End If
        Return value
    End Function

    ''' <summary>
    ''' Sets Z from the plan arc length between the two end elevations. Example: near 10, far 12,
    ''' path length 4, a vertex 1 along gets 10.5.
    ''' </summary>
    Private Shared Function WithArcElevations(
        planPath As List(Of BridgeConeDesignPoint),
        nearElevation As Double,
        farElevation As Double) As List(Of BridgeConeDesignPoint)
        If Not IsFinite(nearElevation) OrElse Not IsFinite(farElevation) Then
            Throw New InvalidDataException("Расчётная отметка бровки содержит недопустимое значение.")
        End If
        Dim pathLength = Length(planPath)
        Dim result = New List(Of BridgeConeDesignPoint)
        Dim accumulated = 0.0
        For index = 0 To planPath.Count - 1
            If index > 0 Then
                accumulated += Distance(planPath(index - 1), planPath(index))
            End If
            ' pathLength is positive because Truncate keeps a positive length of a guide with
            ' non-degenerate segments; the last point gets exactly farElevation.
            Dim elevation = nearElevation + (farElevation - nearElevation) * accumulated / pathLength
            result.Add(New BridgeConeDesignPoint(planPath(index).X, planPath(index).Y, elevation))
        Next
        Return result
    End Function

    Private Shared Sub ValidateApproachHalfPlane(
        leftPath As List(Of BridgeConeDesignPoint),
        rightPath As List(Of BridgeConeDesignPoint),
        attachment As BridgeConeNasadkaAttachment,
        source As BridgeConeDesignCrestBoundary)
        ' The reference line runs from TopLeft to TopRight; the sign of a cross product with it
        ' tells which side a point lies on.
        Dim forwardX = attachment.TopRight.X - attachment.TopLeft.X
        Dim forwardY = attachment.TopRight.Y - attachment.TopLeft.Y
        ' The approach side comes from the legacy far points; FarRight is tried only if FarLeft
        ' lies on the reference line.
        Dim orientation = Cross(forwardX, forwardY, source.FarLeft.X - attachment.TopLeft.X, source.FarLeft.Y - attachment.TopLeft.Y)
        If Math.Abs(orientation) <= Tolerance Then
            orientation = Cross(forwardX, forwardY, source.FarRight.X - attachment.TopLeft.X, source.FarRight.Y - attachment.TopLeft.Y)
        End If
        If Math.Abs(orientation) <= Tolerance Then
            Throw New InvalidDataException("Не удалось определить сторону подхода относительно насадки.")
        End If
        Dim requiredSign = Math.Sign(orientation)
        ' Skip(1) leaves out the near ends, which are the attachment points and lie on the
        ' reference line.
        For Each point In leftPath.Skip(1).Concat(rightPath.Skip(1))
            Dim pointOrientation = Cross(forwardX, forwardY, point.X - attachment.TopLeft.X, point.Y - attachment.TopLeft.Y)
            ' Points on the line are accepted within Tolerance; that tolerance is absolute on the
            ' cross product, so it does not scale with distance.
            If pointOrientation * requiredSign < -Tolerance Then
                Throw New InvalidDataException("Ломаная бровка выходит за допустимую полуплоскость подхода к насадке.")
            End If
        Next
    End Sub

    Private Shared Sub ValidateActiveBoundary(leftPath As List(Of BridgeConeDesignPoint), rightPath As List(Of BridgeConeDesignPoint))
        ' The closed ring runs left near to left far, then right far back to right near; the
        ' closing edge from right near to left near is the attachment segment.
        Dim boundary = New List(Of BridgeConeDesignPoint)(leftPath)
        boundary.AddRange(rightPath.AsEnumerable().Reverse())
        If boundary.Count < 4 Then
            Throw New InvalidDataException("Активная граница бровки содержит недостаточно точек.")
        End If
        ' Tests every pair of edges, where edge i runs from boundary(i) to boundary((i + 1) Mod
        ' n). Touching within tolerance counts as intersecting.
        For first = 0 To boundary.Count - 1
            Dim second = (first + 1) Mod boundary.Count
            For third = first + 1 To boundary.Count - 1
                Dim fourth = (third + 1) Mod boundary.Count
                ' Adjacent edges share a vertex and would always "touch"; fourth = first covers
                ' the wrap-around pair of the last and first edges.
                If first = third OrElse second = third OrElse fourth = first Then
                    Continue For
                End If
                If SegmentsIntersect(boundary(first), boundary(second), boundary(third), boundary(fourth)) Then
                    Throw New InvalidDataException("Активная замкнутая граница ломаной бровки самопересекается или касается сама себя.")
                End If
            Next
        Next
        ' Convexity test: every non-straight turn must have the same sign, so the ring may wind
        ' either way.
        Dim sign = 0
        For index = 0 To boundary.Count - 1
            Dim previous = boundary((index + boundary.Count - 1) Mod boundary.Count)
            Dim current = boundary(index)
            Dim [next] = boundary((index + 1) Mod boundary.Count)
            Dim vectorX = current.X - previous.X
            Dim vectorY = current.Y - previous.Y
            Dim nextVectorX = [next].X - current.X
            Dim nextVectorY = [next].Y - current.Y
            Dim turn = Cross(vectorX, vectorY, nextVectorX, nextVectorY)
            If Math.Abs(turn) <= Tolerance Then
                ' A straight turn is allowed only when the direction continues, that is when the
                ' dot product is positive; a reversal or a repeated point makes it zero or
                ' negative.
                If vectorX * nextVectorX + vectorY * nextVectorY <= 0.0 Then
                    Throw New InvalidDataException("Активная граница ломаной бровки содержит обратный или нулевой участок.")
                End If
                Continue For
            End If
            Dim current_sign = Math.Sign(turn)
            If sign = 0 Then
                sign = current_sign
            ElseIf current_sign <> sign Then
                Throw New InvalidDataException("Вогнутая ломаная бровка не поддерживается.")
            End If
        Next
        ' Every turn was straight, so all points are collinear and no area is enclosed.
        If sign = 0 Then
            Throw New InvalidDataException("Активная граница ломаной бровки вырождена.")
        End If
    End Sub

    ''' <summary>
    ''' Merges the normalized parameters at which both sides are sampled together: uniform steps
    ''' over the longer side, each side's vertices, and the two taper ends. Example: lengths 10 and
    ''' 7.5 with step 2 give 0, 0.2 … 1; a left vertex at 4 and a right vertex at 3 both map to 0.4,
    ''' and the set keeps one copy.
    ''' </summary>
    Friend Shared Function CommonFractions(
        paths As BridgeConeResolvedCrestPaths,
        stepValue As Double,
        connection As BridgeConeNasadkaConnectionParameters) As List(Of Double)
        Dim samplingEstimate = Math.Max(paths.LeftLength, paths.RightLength) / stepValue
        ' Checked before any allocation so an unusably small step fails quickly; the final count
        ' is checked again below because vertices and tapers add values.
        If Not IsFinite(samplingEstimate) OrElse samplingEstimate > MaximumGuideNodes Then
            Throw New InvalidOperationException("Граница конуса требует более 4096 точек. Увеличьте шаг дискретизации.")
        End If
        ' At least one interval, so the loop always yields both 0 and 1.
        Dim sampleCount = Math.Max(1, CInt(Math.Ceiling(samplingEstimate)))
        Dim result = New SortedSet(Of Double)()
        For index = 0 To sampleCount
            result.Add(CDbl(index) / sampleCount)
        Next
        AddVertexFractions(result, paths.Left)
        AddVertexFractions(result, paths.Right)
        ' Same shelf-width condition that ValidateTapers uses, so these divisors and lengths have
        ' been checked when it passed.
        If connection.ShelfWidth > 0.0 Then
            result.Add(connection.LeftTaperLength / paths.LeftLength)
            result.Add(connection.RightTaperLength / paths.RightLength)
        End If
        If result.Count > MaximumGuideNodes Then
            Throw New InvalidOperationException("Граница конуса требует более 4096 точек. Увеличьте шаг дискретизации.")
        End If
        Return result.ToList()
    End Function

    ''' <summary>
    ''' Adds each vertex's arc length divided by that path's own length; the two sides may differ in
    ''' length, so equal fractions are not equal distances.
    ''' </summary>
    Private Shared Sub AddVertexFractions(values As SortedSet(Of Double), path As List(Of BridgeConeDesignPoint))
        Dim pathLength = Length(path)
        values.Add(0.0)
        Dim accumulated = 0.0
        For index = 1 To path.Count - 1
            accumulated += Distance(path(index - 1), path(index))
            ' The Min clamp keeps accumulated rounding from producing a last value just above 1.
            values.Add(Math.Min(1.0, accumulated / pathLength))
        Next
    End Sub

    ''' <summary>
    ''' Gives uniform cross-section parameters sized by the widest plan gap between points at equal
    ''' fractions on the two sides. Example: a widest gap of 5 and step 2 give ceil(2.5) = 3
    ''' intervals: 0, 1/3, 2/3, 1.
    ''' </summary>
    Friend Shared Function TransverseFractions(
        paths As BridgeConeResolvedCrestPaths,
        longitudinalFractions As List(Of Double),
        stepValue As Double) As List(Of Double)
        Dim maximumWidth = 0.0
        For Each fraction In longitudinalFractions
            maximumWidth = Math.Max(
                maximumWidth,
                Distance(PointAtFraction(paths.Left, fraction), PointAtFraction(paths.Right, fraction)))
        Next
        Dim estimate = maximumWidth / stepValue
        If Not IsFinite(estimate) OrElse estimate > MaximumGuideNodes Then
            Throw New InvalidOperationException("Поперечная граница конуса требует более 4096 точек. Увеличьте шаг дискретизации.")
        End If
        Dim count = Math.Max(1, CInt(Math.Ceiling(estimate)))
        Return Enumerable.Range(0, count + 1).Select(Function(index) CDbl(index) / count).ToList()
    End Function

    ''' <summary>
    ''' Out-of-range fractions are clamped to the ends before converting to arc length.
    ''' </summary>
    Friend Shared Function PointAtFraction(path As IList(Of BridgeConeDesignPoint), fraction As Double) As BridgeConeDesignPoint
        Return PointAtDistance(path, Math.Max(0.0, Math.Min(1.0, fraction)) * Length(path))
    End Function

    Friend Shared Function PointAtDistance(path As IList(Of BridgeConeDesignPoint), distanceValue As Double) As BridgeConeDesignPoint
        Dim pathLength = Length(path)
        ' Distances outside 0..length are clamped to the path ends.
        Dim clamped = Math.Max(0.0, Math.Min(pathLength, distanceValue))
        Dim accumulated = 0.0
        For index = 1 To path.Count - 1
            Dim segmentLength = Distance(path(index - 1), path(index))
            ' The tolerance makes a distance that lands on a vertex resolve to the end of the
            ' earlier segment; Z is interpolated together with X and Y.
            If clamped <= accumulated + segmentLength + Tolerance Then
                Return Lerp(path(index - 1), path(index), Math.Max(0.0, Math.Min(1.0, (clamped - accumulated) / segmentLength)))
            End If
            accumulated += segmentLength
        Next
        ' Reached only when the loop returns nothing, for example for a single-point path.
        Return path(path.Count - 1)
    End Function

    ''' <summary>
    ''' Returns the arc length of the nearest plan point on the path. Example: path
    ''' (0,0),(4,0),(4,4) and point (5,1): the first segment gives squared distance 2 at (4,0), the
    ''' second gives 1 at (4,1), so the result is 4 + 1 = 5.
    ''' </summary>
    Friend Shared Function Project(path As IList(Of BridgeConeDesignPoint), pointValue As BridgeConeDesignPoint) As Double
        Dim bestDistance = Double.PositiveInfinity
        Dim bestLength = 0.0
        Dim accumulated = 0.0
        For index = 1 To path.Count - 1
            Dim first = path(index - 1)
            Dim last = path(index)
            Dim vectorX = last.X - first.X
            Dim vectorY = last.Y - first.Y
            Dim segmentLengthSquared = vectorX * vectorX + vectorY * vectorY
            ' Projection parameter clamped to the segment, so points beyond an end snap to that
            ' endpoint.
            Dim fraction = Math.Max(0.0, Math.Min(1.0, ((pointValue.X - first.X) * vectorX + (pointValue.Y - first.Y) * vectorY) / segmentLengthSquared))
            Dim projectionX = first.X + vectorX * fraction
            Dim projectionY = first.Y + vectorY * fraction
            Dim candidate = Math.Pow(pointValue.X - projectionX, 2.0) + Math.Pow(pointValue.Y - projectionY, 2.0)
            Dim segmentLength = Math.Sqrt(segmentLengthSquared)
            ' The strict comparison keeps the earlier segment when two are equally close.
            If candidate < bestDistance Then
                bestDistance = candidate
                bestLength = accumulated + segmentLength * fraction
            End If
            accumulated += segmentLength
        Next
        Return bestLength
    End Function

    ''' <summary>Возвращает ломаную бровки для указанной стороны конуса.</summary>
    Friend Shared Function CrestPath(geometry As BridgeConeDesignGeometryResult, side As BridgeConeDesignSectionRole) As List(Of BridgeConeDesignPoint)
        ' The Effective*CrestPath list for the requested side must be non-null, since its Count is
        ' read.
        If geometry Is Nothing OrElse geometry.EffectiveCrestBoundary Is Nothing Then
            Throw New ArgumentNullException(NameOf(geometry))
        End If
        ' The left path is copied so callers can change it without touching the geometry result.
        If side = BridgeConeDesignSectionRole.Left AndAlso geometry.EffectiveLeftCrestPath.Count >= 2 Then
            Return New List(Of BridgeConeDesignPoint)(geometry.EffectiveLeftCrestPath)
        End If
        If side = BridgeConeDesignSectionRole.Right AndAlso geometry.EffectiveRightCrestPath.Count >= 2 Then
            ' The right path is reversed so it runs far to near, the same order as the straight
            ' fallback FarRight, NearRight below.
            Return geometry.EffectiveRightCrestPath.AsEnumerable().Reverse().ToList()
        End If
        Dim boundary = geometry.EffectiveCrestBoundary
        Select Case side
            Case BridgeConeDesignSectionRole.Left
                Return New List(Of BridgeConeDesignPoint) From {boundary.NearLeft, boundary.FarLeft}
            Case BridgeConeDesignSectionRole.Right
                Return New List(Of BridgeConeDesignPoint) From {boundary.FarRight, boundary.NearRight}
            ' The front side is never taken from the polylines; it is always the straight near
            ' edge.
            Case BridgeConeDesignSectionRole.Front
                Return New List(Of BridgeConeDesignPoint) From {boundary.NearLeft, boundary.NearRight}
            Case Else
                Throw New ArgumentOutOfRangeException(NameOf(side))
        End Select
    End Function

    ''' <summary>
    ''' Returns a unit normal at an arc length. Inside a segment it is that segment's normal; at an
    ''' interior vertex the two segment directions are averaged first. Example: direction (1,0)
    ''' gives (0,1) for front and (0,-1) otherwise.
    ''' </summary>
    Friend Shared Function OutwardDirection(path As IList(Of BridgeConeDesignPoint), distanceValue As Double, front As Boolean) As Double()
        Dim pathLength = Length(path)
        Dim clamped = Math.Max(0.0, Math.Min(pathLength, distanceValue))
        Dim accumulated = 0.0
        Dim directionX = 0.0
        Dim directionY = 0.0
        For index = 1 To path.Count - 1
            Dim segmentLength = Distance(path(index - 1), path(index))
            Dim segmentEnd = accumulated + segmentLength
            If clamped <= segmentEnd + Tolerance Then
                directionX = (path(index).X - path(index - 1).X) / segmentLength
                directionY = (path(index).Y - path(index - 1).Y) / segmentLength
                ' The vertex match uses the relative tolerance; Normalize throws when the two
                ' directions cancel, that is at a reversal.
                If index < path.Count - 1 AndAlso Math.Abs(clamped - segmentEnd) <= Tolerance * Math.Max(1.0, pathLength) Then
                    Dim nextLength = Distance(path(index), path(index + 1))
                    directionX += (path(index + 1).X - path(index).X) / nextLength
                    directionY += (path(index + 1).Y - path(index).Y) / nextLength
                    Normalize(directionX, directionY)
                End If
                Exit For
            End If
            accumulated = segmentEnd
        Next
        ' Front rotates the direction 90° counterclockwise; otherwise it rotates 90° clockwise.
        Return If(
            front,
            New Double() {-directionY, directionX},
            New Double() {directionY, -directionX})
    End Function

    ''' <summary>
    ''' Lists are indexed directly; other sequences are materialized once so they are not enumerated
    ''' twice.
    ''' </summary>
    Friend Shared Function Length(path As IEnumerable(Of BridgeConeDesignPoint)) As Double
        Dim items = TryCast(path, IList(Of BridgeConeDesignPoint))
        If items Is Nothing Then
            items = path.ToList()
        End If
        Dim result = 0.0
        For index = 1 To items.Count - 1
            result += Distance(items(index - 1), items(index))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns the plan length but throws on non-finite coordinates, segments no longer than
    ''' Tolerance, or an overflowing total.
    ''' </summary>
    Private Shared Function ValidatedLength(
        path As IList(Of BridgeConeDesignPoint),
        caption As String) As Double
        Dim result = 0.0
        For index = 0 To path.Count - 1
            If Not IsFinite(path(index).X) OrElse Not IsFinite(path(index).Y) Then
                Throw New InvalidDataException(caption & " содержит недопустимые координаты.")
            End If
            If index = 0 Then
                Continue For
            End If
            Dim segmentLength = Distance(path(index - 1), path(index))
            If Not IsFinite(segmentLength) OrElse segmentLength <= Tolerance Then
                Throw New InvalidDataException(caption & " содержит участок нулевой длины.")
            End If
            result += segmentLength
            If Not IsFinite(result) Then
                Throw New InvalidDataException(caption & " имеет недопустимую длину.")
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Scaled hypotenuse: dividing by the larger delta keeps the squares at most 1, so large
    ''' coordinates do not overflow. Example: deltas (3,4) give 4 × sqrt(0.5625 + 1) = 5.
    ''' </summary>
    Private Shared Function Distance(first As BridgeConeDesignPoint, last As BridgeConeDesignPoint) As Double
        Dim deltaX = last.X - first.X
        Dim deltaY = last.Y - first.Y
        Dim scale = Math.Max(Math.Abs(deltaX), Math.Abs(deltaY))
        If scale = 0.0 Then
            Return 0.0
        End If
        ' A NaN delta also lands here, because Math.Max propagates NaN; callers such as
        ' ValidatedLength then see a non-finite length.
        If Not IsFinite(scale) Then
            Return Double.PositiveInfinity
        End If
        Return scale * Math.Sqrt(Math.Pow(deltaX / scale, 2.0) + Math.Pow(deltaY / scale, 2.0))
    End Function

    Private Shared Function Lerp(first As BridgeConeDesignPoint, last As BridgeConeDesignPoint, fraction As Double) As BridgeConeDesignPoint
        Return New BridgeConeDesignPoint(
            first.X + (last.X - first.X) * fraction,
            first.Y + (last.Y - first.Y) * fraction,
            first.Z + (last.Z - first.Z) * fraction)
    End Function

    ''' <summary>
    ''' Orientation test for closed segments: collinear overlap or touching counts as an
    ''' intersection, otherwise the endpoints of each segment must lie on opposite sides of the
    ''' other.
    ''' </summary>
    Private Shared Function SegmentsIntersect(
        first As BridgeConeDesignPoint,
        second As BridgeConeDesignPoint,
        third As BridgeConeDesignPoint,
        fourth As BridgeConeDesignPoint) As Boolean
        Dim firstSide = Orientation(first, second, third)
        Dim secondSide = Orientation(first, second, fourth)
        Dim thirdSide = Orientation(third, fourth, first)
        Dim fourthSide = Orientation(third, fourth, second)
        ' OnSegment only checks the bounding box, which is enough here because the point is
        ' already known to be collinear within Tolerance.
        If Math.Abs(firstSide) <= Tolerance AndAlso OnSegment(first, second, third) Then
            Return True
        End If
        If Math.Abs(secondSide) <= Tolerance AndAlso OnSegment(first, second, fourth) Then
            Return True
        End If
        If Math.Abs(thirdSide) <= Tolerance AndAlso OnSegment(third, fourth, first) Then
            Return True
        End If
        If Math.Abs(fourthSide) <= Tolerance AndAlso OnSegment(third, fourth, second) Then
            Return True
        End If
        ' Math.Sign treats near-zero values that passed no OnSegment test as their exact sign.
        Return Math.Sign(firstSide) <> Math.Sign(secondSide) AndAlso Math.Sign(thirdSide) <> Math.Sign(fourthSide)
    End Function

    Private Shared Function Orientation(first As BridgeConeDesignPoint, second As BridgeConeDesignPoint, third As BridgeConeDesignPoint) As Double
        Return Cross(second.X - first.X, second.Y - first.Y, third.X - first.X, third.Y - first.Y)
    End Function

    Private Shared Function OnSegment(first As BridgeConeDesignPoint, last As BridgeConeDesignPoint, pointValue As BridgeConeDesignPoint) As Boolean
        Return pointValue.X >= Math.Min(first.X, last.X) - Tolerance AndAlso
               pointValue.X <= Math.Max(first.X, last.X) + Tolerance AndAlso
               pointValue.Y >= Math.Min(first.Y, last.Y) - Tolerance AndAlso
               pointValue.Y <= Math.Max(first.Y, last.Y) + Tolerance
    End Function

    ''' <summary>
    ''' Z component of the 2D cross product: positive when the second vector turns counterclockwise
    ''' from the first.
    ''' </summary>
    Private Shared Function Cross(firstX As Double, firstY As Double, secondX As Double, secondY As Double) As Double
        Return firstX * secondY - firstY * secondX
    End Function

    ''' <summary>
    ''' Throws instead of dividing by a near-zero length, for example when OutwardDirection sums two
    ''' opposite unit vectors.
    ''' </summary>
    Private Shared Sub Normalize(ByRef xValue As Double, ByRef yValue As Double)
        Dim vectorLength = Math.Sqrt(xValue * xValue + yValue * yValue)
        If vectorLength <= Tolerance Then
            Throw New InvalidDataException("Не удалось определить направление ломаной бровки.")
        End If
        xValue /= vectorLength
        yValue /= vectorLength
    End Sub

    ''' <summary>
    ''' Rejects both NaN and positive or negative infinity.
    ''' </summary>
    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function
End Class
