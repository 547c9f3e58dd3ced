' Builds the derived parts of a cone slope design from boundary samples that each carry an outward
' normal and a ray length to the daylight line. It produces tier and berm breaklines along those
' rays, a bilinear grid for the core body under the crest, and earthwork volume and slope area
' from paired design and ground grids. It also builds the concrete toe and riprap strips at the
' daylight line, either per side or for the whole toe. Every ground elevation comes from
' RequireGround, so the constant-elevation and terrain-model modes behave alike everywhere. The
' caller must fill result.Daylight and result.Crest, one entry per sample, before the breakline
' and toe builders run.
Option Strict On

Imports System.IO
Imports System.Globalization

'''<summary>Вычисляемая геометрия конусного откоса и элементов укрепления.</summary>
Partial Public NotInheritable Class BridgeConeDesignGeometry

    ''' <summary>
    ''' Returns the ground elevation at (x, y). In constant mode it returns GroundElevation without
    ''' touching terrain. Otherwise the terrain sampler must be present, must report a hit, and must
    ''' give a finite value, or an exception is thrown. A miss is never extrapolated. Coordinates in
    ''' the messages use invariant culture and at most three decimals.
    ''' </summary>
    Private Shared Function RequireGround(parameters As BridgeConeEndDesignParameters, terrain As BridgeConeTerrainSampler,
                                          x As Double, y As Double) As Double
        If parameters.GroundMode = BridgeConeDesignGroundMode.ConstantElevation Then Return parameters.GroundElevation
        If terrain Is Nothing Then Throw New InvalidOperationException("Для режима ЦМР не передан источник отметок поверхности.")
        Dim z As Double
        If Not terrain.Invoke(x, y, z) Then _
            Throw New BridgeConeTerrainCoverageException(
                BridgeConeTerrainCoverageReason.PointOutsideSurface,
                "ЦМР не содержит точной отметки в точке X=" & x.ToString("0.###", CultureInfo.InvariantCulture) &
                ", Y=" & y.ToString("0.###", CultureInfo.InvariantCulture) &
                ". Экстраполяция не используется.")
        If Not IsFinite(z) Then _
            Throw New InvalidDataException("ЦМР вернула недопустимую отметку в точке X=" &
                                           x.ToString("0.###", CultureInfo.InvariantCulture) &
                                           ", Y=" & y.ToString("0.###", CultureInfo.InvariantCulture) & ".")
        Return z
    End Function

    ''' <summary>
    ''' Adds one breakline at the foot of each tier except the last, so N tiers give at most N-1
    ''' lines. Each point is clamped to its sample's ray length, so a tier that would end past the
    ''' daylight line collapses onto it.
    ''' </summary>
    Private Shared Sub BuildTierBreaklines(result As BridgeConeDesignGeometryResult,
                                           parameters As BridgeConeEndDesignParameters,
                                           samples As List(Of BoundarySample),
                                           rayLengths As List(Of Double))
        For tierIndex = 0 To EffectiveTierCount(parameters) - 2
            Dim line As New List(Of BridgeConeDesignPoint)
            For index = 0 To samples.Count - 1
                Dim sample = samples(index)
                Dim distance = TierSlopeEndDistance(parameters, sample, tierIndex)
                distance = Math.Min(distance, rayLengths(index))
                line.Add(ProfilePoint(result, parameters, sample, index, distance, rayLengths(index)))
            Next
            ' A line that was clamped everywhere is identical to the daylight line and is dropped
            ' rather than duplicated.
            If Not LinesCoincide(line, result.Daylight) Then result.TierBreaklines.Add(line)
        Next
    End Sub

    ''' <summary>
    ''' The abutment berm line lies at a constant distance AbutmentBermWidth from the boundary.
    ''' Inner berm lines lie at the outer edge of each berm between tiers. Berms no wider than
    ''' MinimumLength get no line.
    ''' </summary>
    Private Shared Sub BuildBermBreaklines(result As BridgeConeDesignGeometryResult,
                                           parameters As BridgeConeEndDesignParameters,
                                           samples As List(Of BoundarySample),
                                           rayLengths As List(Of Double))
        If parameters.AbutmentBermWidth > MinimumLength Then
            AddBermBreakline(result, parameters, samples, rayLengths, Function(sample) parameters.AbutmentBermWidth)
        End If
        For tierIndex = 0 To EffectiveTierCount(parameters) - 2
            If TierBermWidth(parameters, tierIndex) <= MinimumLength Then Continue For
            ' The lambda captures tierIndex, but AddBermBreakline calls it only during this call
            ' and does not keep it, so each line uses the intended tier.
            AddBermBreakline(result, parameters, samples, rayLengths, Function(sample) TierBermEndDistance(parameters, sample, tierIndex))
        Next
    End Sub

    ''' <summary>
    ''' Places one point per sample at the selected distance along the sample's normal, clamped to
    ''' the ray length. The line is kept only if it differs from the daylight line.
    ''' </summary>
    Private Shared Sub AddBermBreakline(result As BridgeConeDesignGeometryResult,
                                        parameters As BridgeConeEndDesignParameters,
                                        samples As List(Of BoundarySample),
                                        rayLengths As List(Of Double),
                                        distanceSelector As Func(Of BoundarySample, Double))
        Dim line As New List(Of BridgeConeDesignPoint)
        For index = 0 To samples.Count - 1
            Dim sample = samples(index)
            Dim distance = Math.Min(distanceSelector(sample), rayLengths(index))
            line.Add(ProfilePoint(result, parameters, sample, index, distance, rayLengths(index)))
        Next
        If Not LinesCoincide(line, result.Daylight) Then result.BermBreaklines.Add(line)
    End Sub

    ''' <summary>
    ''' Compares two polylines point by point, using squared 3D distance against StandardTiny. A
    ''' null line or a count mismatch never counts as coincident.
    ''' </summary>
    Private Shared Function LinesCoincide(first As List(Of BridgeConeDesignPoint),
                                          second As List(Of BridgeConeDesignPoint)) As Boolean
        If first Is Nothing OrElse second Is Nothing OrElse first.Count <> second.Count Then Return False
        For index = 0 To first.Count - 1
            Dim dx = first(index).X - second(index).X
            Dim dy = first(index).Y - second(index).Y
            Dim dz = first(index).Z - second(index).Z
            If dx * dx + dy * dy + dz * dz > StandardTiny Then Return False
        Next
        Return True
    End Function

    Private Shared Function ProfilePoint(result As BridgeConeDesignGeometryResult,
                                         parameters As BridgeConeEndDesignParameters,
                                         sample As BoundarySample,
                                         sampleIndex As Integer,
                                         distance As Double,
                                         daylight As Double) As BridgeConeDesignPoint
        ' Within a relative tolerance of the daylight distance, the stored daylight point itself
        ' is returned. For example, with daylight 20 the tolerance is 2e-8. Clamped points
        ' therefore share daylight vertices exactly, which is what lets LinesCoincide detect fully
        ' clamped lines.
        If Math.Abs(distance - daylight) <= 0.000000001 * Math.Max(1.0, daylight) Then _
            Return result.Daylight(sampleIndex)
        Return New BridgeConeDesignPoint(
            sample.X + sample.NormalX * distance,
            sample.Y + sample.NormalY * distance,
            ProfileElevation(parameters, sample, distance))
    End Function

    ''' <summary>
    ''' Sums horizontal run outward from the boundary: abutment berm, then height times slope for
    ''' each tier up to tierIndex, plus the berm after every earlier tier. Example: abutment berm 2,
    ''' tiers 3 high at slope 1.5, berm 1. Tier 0 ends at 2 + 4.5 = 6.5. Tier 1 ends at 6.5 + 1 +
    ''' 4.5 = 12.0.
    ''' </summary>
    Private Shared Function TierSlopeEndDistance(parameters As BridgeConeEndDesignParameters,
                                                 sample As BoundarySample,
                                                 tierIndex As Integer) As Double
        Dim distance = parameters.AbutmentBermWidth
        For index = 0 To tierIndex
            distance += TierHeight(parameters, index) * TierSlope(parameters, sample, index)
            If index < tierIndex Then distance += TierBermWidth(parameters, index)
        Next
        Return distance
    End Function

    ''' <summary>
    ''' Horizontal distance from the boundary to the outer edge of the berm after tier tierIndex:
    ''' the foot of that tier plus its berm width.
    ''' </summary>
    Private Shared Function TierBermEndDistance(parameters As BridgeConeEndDesignParameters,
                                                sample As BoundarySample,
                                                tierIndex As Integer) As Double
        Return TierSlopeEndDistance(parameters, sample, tierIndex) + TierBermWidth(parameters, tierIndex)
    End Function

    ''' <summary>
    ''' Fills CoreDesignGrid and CoreGroundGrid with matching rows over the crest quadrilateral. The
    ''' grid is bilinear: each row runs between points interpolated along the NearLeft-FarLeft and
    ''' NearRight-FarRight edges. Both grids keep the same shape, which AccumulateGridQuantities
    ''' depends on.
    ''' </summary>
    Private Shared Sub BuildCoreGrids(result As BridgeConeDesignGeometryResult,
                                      parameters As BridgeConeEndDesignParameters,
                                      stepValue As Double,
                                      terrain As BridgeConeTerrainSampler,
                                      tolerance As Double,
                                      boundary As BridgeConeDesignCrestBoundary,
                                      crestElevationSampler As BridgeConeTerrainSampler)
        Dim counts = CoreGridSubdivisionCounts(boundary, stepValue)
        Dim lengthCount = counts(0)
        Dim widthCount = counts(1)
        ' The count is multiplied as Long so large subdivision counts cannot overflow Integer
        ' before the limit test. For example, 999 by 999 subdivisions give 1,000,000 nodes.
        If CLng(lengthCount + 1) * (widthCount + 1) > StandardMaximumGridNodes Then _
            Throw New InvalidOperationException("Сетка внутреннего тела конуса превышает 1 000 000 точек. Увеличьте шаг дискретизации.")
        For lengthIndex = 0 To lengthCount
            Dim alongFraction = CDbl(lengthIndex) / CDbl(lengthCount)
            Dim nearX = boundary.NearLeft.X + (boundary.FarLeft.X - boundary.NearLeft.X) * alongFraction
            Dim nearY = boundary.NearLeft.Y + (boundary.FarLeft.Y - boundary.NearLeft.Y) * alongFraction
            Dim farX = boundary.NearRight.X + (boundary.FarRight.X - boundary.NearRight.X) * alongFraction
            Dim farY = boundary.NearRight.Y + (boundary.FarRight.Y - boundary.NearRight.Y) * alongFraction
            Dim nearZ = boundary.NearLeft.Z + (boundary.FarLeft.Z - boundary.NearLeft.Z) * alongFraction
            Dim farZ = boundary.NearRight.Z + (boundary.FarRight.Z - boundary.NearRight.Z) * alongFraction
            Dim designRow As New List(Of BridgeConeDesignPoint)
            Dim groundRow As New List(Of BridgeConeDesignPoint)
            For widthIndex = 0 To widthCount
                Dim widthFraction = CDbl(widthIndex) / CDbl(widthCount)
                Dim x = nearX + (farX - nearX) * widthFraction
                Dim y = nearY + (farY - nearY) * widthFraction
                ' In road elevation mode the top comes from the crest sampler. Otherwise it is
                ' interpolated linearly between the row's end elevations.
                Dim topZ = If(IsRoadElevationMode(parameters.CrestElevationMode),
                              RequireCrestElevation(crestElevationSampler, x, y),
                              nearZ + (farZ - nearZ) * widthFraction)
                Dim ground = RequireGround(parameters, terrain, x, y)
                ' The design top must stand above ground by more than tolerance at every node.
                ' Otherwise the core body would have no positive thickness there.
                If topZ <= ground + tolerance Then _
                    Throw New InvalidOperationException("Основание пересекает внутреннее тело конуса под бровкой.")
                designRow.Add(New BridgeConeDesignPoint(x, y, topZ))
                groundRow.Add(New BridgeConeDesignPoint(x, y, ground))
            Next
            result.CoreDesignGrid.Add(designRow)
            result.CoreGroundGrid.Add(groundRow)
        Next
    End Sub

    ''' <summary>
    ''' Returns {lengthCount, widthCount}. Each is the ceiling of the longer of the two opposite
    ''' edges divided by the step, and at least 1. Example: edges 10.2 and 9.8 with step 0.5 give
    ''' ceiling(20.4) = 21.
    ''' </summary>
    Private Shared Function CoreGridSubdivisionCounts(boundary As BridgeConeDesignCrestBoundary,
                                                      stepValue As Double) As Integer()
        Dim nearLength = Distance2D(boundary.NearLeft, boundary.FarLeft)
        Dim farLength = Distance2D(boundary.NearRight, boundary.FarRight)
        Dim lengthCount = Math.Max(1, CInt(Math.Ceiling(Math.Max(nearLength, farLength) / stepValue)))
        Dim nearWidth = Distance2D(boundary.NearLeft, boundary.NearRight)
        Dim farWidth = Distance2D(boundary.FarLeft, boundary.FarRight)
        Dim widthCount = Math.Max(1, CInt(Math.Ceiling(Math.Max(nearWidth, farWidth) / stepValue)))
        Return New Integer() {lengthCount, widthCount}
    End Function

    Private Shared Function Distance2D(first As BridgeConeDesignPoint,
                                       second As BridgeConeDesignPoint) As Double
        Dim dx = second.X - first.X
        Dim dy = second.Y - first.Y
        Return Math.Sqrt(dx * dx + dy * dy)
    End Function

    ''' <summary>
    ''' Treats each sample as a ray from its boundary point along its normal to its ray length. It
    ''' rejects the layout if any two non-neighbouring rays properly cross.
    ''' </summary>
    Private Shared Sub ValidateRayTopology(samples As List(Of BoundarySample), rayLengths As List(Of Double))
        For firstIndex = 0 To samples.Count - 1
            Dim first = samples(firstIndex)
            Dim firstFarX = first.X + first.NormalX * rayLengths(firstIndex)
            Dim firstFarY = first.Y + first.NormalY * rayLengths(firstIndex)
            ' Neighbouring samples share a fan region, so only pairs at least two indices apart
            ' are tested.
            For secondIndex = firstIndex + 2 To samples.Count - 1
                If secondIndex = firstIndex + 1 Then Continue For
                Dim second = samples(secondIndex)
                ' Rays starting from the same point within 1e-6, such as several samples at one
                ' corner, fan out from that point and are not treated as crossing.
                If Math.Abs(first.X - second.X) < 0.000001 AndAlso Math.Abs(first.Y - second.Y) < 0.000001 Then Continue For
                Dim secondFarX = second.X + second.NormalX * rayLengths(secondIndex)
                Dim secondFarY = second.Y + second.NormalY * rayLengths(secondIndex)
                If SegmentsCross(first.X, first.Y, firstFarX, firstFarY,
                                 second.X, second.Y, secondFarX, secondFarY) Then _
                    Throw New InvalidOperationException("Лучи откоса пересекаются. Уменьшите уширение или длину сопряжения.")
            Next
        Next
    End Sub

    ''' <summary>
    ''' Proper crossing test. Each segment's endpoints must lie strictly on opposite sides of the
    ''' other segment's line. The products must fall below -1e-10, so touching endpoints and
    ''' collinear overlap do not count.
    ''' </summary>
    Private Shared Function SegmentsCross(ax As Double, ay As Double, bx As Double, by As Double,
                                          cx As Double, cy As Double, dx As Double, dy As Double) As Boolean
        Dim d1 = Cross2D(ax, ay, bx, by, cx, cy)
        Dim d2 = Cross2D(ax, ay, bx, by, dx, dy)
        Dim d3 = Cross2D(cx, cy, dx, dy, ax, ay)
        Dim d4 = Cross2D(cx, cy, dx, dy, bx, by)
        Return d1 * d2 < -0.0000000001 AndAlso d3 * d4 < -0.0000000001
    End Function

    ''' <summary>
    ''' Z component of (b - a) x (p - a). It is positive when p lies left of the direction a to b,
    ''' negative to the right, and zero when collinear.
    ''' </summary>
    Private Shared Function Cross2D(ax As Double, ay As Double,
                                    bx As Double, by As Double,
                                    px As Double, py As Double) As Double
        Return (bx - ax) * (py - ay) - (by - ay) * (px - ax)
    End Function

    ''' <summary>
    ''' Adds slope volume and area from DesignGrid over GroundGrid, with the area going into
    ''' result.SlopeArea by reference. It then adds core volume with its area discarded, and the
    ''' road transition volume when there is one.
    ''' </summary>
    Private Shared Sub ComputeQuantities(result As BridgeConeDesignGeometryResult)
        result.EarthworkGrossVolume += AccumulateGridQuantities(result.DesignGrid, result.GroundGrid, True, result.SlopeArea)
        Dim ignoredSurface As Double
        result.EarthworkGrossVolume += AccumulateGridQuantities(result.CoreDesignGrid, result.CoreGroundGrid, False, ignoredSurface)
        If result.RoadTransition IsNot Nothing Then result.EarthworkGrossVolume += result.RoadTransition.EarthworkVolume
    End Sub

    ''' <summary>
    ''' Walks every cell of the paired grids and splits it into two triangles along the diagonal
    ''' from (i, j) to (i+1, j+1). Volume uses the same triangulation over the ground grid, which
    ''' must match the top grid's shape. The 3D surface area is added to surfaceArea only when
    ''' includeSurfaceArea is set.
    ''' </summary>
    Private Shared Function AccumulateGridQuantities(top As List(Of List(Of BridgeConeDesignPoint)),
                                                     ground As List(Of List(Of BridgeConeDesignPoint)),
                                                     includeSurfaceArea As Boolean,
                                                     ByRef surfaceArea As Double) As Double
        Dim volume As Double
        For lengthIndex = 0 To top.Count - 2
            For widthIndex = 0 To top(lengthIndex).Count - 2
                Dim nearLeft = top(lengthIndex)(widthIndex)
                Dim nearRight = top(lengthIndex + 1)(widthIndex)
                Dim farRight = top(lengthIndex + 1)(widthIndex + 1)
                Dim farLeft = top(lengthIndex)(widthIndex + 1)
                If includeSurfaceArea Then surfaceArea += TriangleArea3D(nearLeft, nearRight, farRight) +
                    TriangleArea3D(nearLeft, farRight, farLeft)
                volume += TriangleVolume(nearLeft, nearRight, farRight,
                                         ground(lengthIndex)(widthIndex).Z,
                                         ground(lengthIndex + 1)(widthIndex).Z,
                                         ground(lengthIndex + 1)(widthIndex + 1).Z)
                volume += TriangleVolume(nearLeft, farRight, farLeft,
                                         ground(lengthIndex)(widthIndex).Z,
                                         ground(lengthIndex + 1)(widthIndex + 1).Z,
                                         ground(lengthIndex)(widthIndex + 1).Z)
            Next
        Next
        Return volume
    End Function

    ''' <summary>
    ''' Prism volume: plan area times the mean of the three vertical depths, which is exact when
    ''' depth varies linearly over the triangle. Example: area 2 and depths 1, 2, 3 give 2 x 6 / 3 =
    ''' 4. Any depth below -1e-6 means ground above design and throws.
    ''' </summary>
    Private Shared Function TriangleVolume(a As BridgeConeDesignPoint, b As BridgeConeDesignPoint, c As BridgeConeDesignPoint,
                                           groundA As Double, groundB As Double, groundC As Double) As Double
        Dim area = TriangleArea2D(a, b, c)
        Dim depthA = a.Z - groundA
        Dim depthB = b.Z - groundB
        Dim depthC = c.Z - groundC
        If depthA < -0.000001 OrElse depthB < -0.000001 OrElse depthC < -0.000001 Then _
            Throw New InvalidOperationException("Основание пересекает проектное земляное тело.")
        Return area * (depthA + depthB + depthC) / 3.0
    End Function

    ''' <summary>
    ''' Chooses among three toe layouts. Per-side treatments come first. Without a bottom width, the
    ''' legacy prismatic strips are used. Otherwise a single Front treatment covers every boundary
    ''' row and its grids and volumes are copied into the result.
    ''' </summary>
    Private Shared Sub BuildToeAndRiprap(result As BridgeConeDesignGeometryResult,
                                         parameters As BridgeConeEndDesignParameters,
                                         samples As List(Of BoundarySample),
                                         terrain As BridgeConeTerrainSampler)
        If parameters.ToeSideTreatments.Count > 0 Then
            BuildToeBySide(result, parameters, samples, terrain)
            Return
        End If
        If Not parameters.ToeBottomWidth.HasValue Then
            BuildLegacyToeAndRiprap(result, parameters, samples, terrain)
            Return
        End If
        Dim treatment As New BridgeConeToeSideTreatmentParameters() With {
            .Side = BridgeConeDesignToeSide.Front,
            .Mode = parameters.ToeMode,
            .ConcreteTopWidth = parameters.ToeWidth,
            .ConcreteBottomWidth = parameters.ToeBottomWidth.Value,
            .ConcreteDepth = parameters.ToeDepth,
            .ConcreteBottomAlignment = parameters.ToeBottomAlignment,
            .RiprapWidth = parameters.RiprapWidth,
            .RiprapThickness = parameters.RiprapThickness
        }
        Dim target As New BridgeConeToeSideGeometry() With {
            .Side = BridgeConeDesignToeSide.Front,
            .FirstBoundaryRowIndex = 0,
            .LastBoundaryRowIndex = samples.Count - 1
        }
        BuildToeTreatment(result, parameters, samples, terrain, treatment, target)
        result.ToeTopGrid.AddRange(target.ToeTopGrid)
        result.ToeBottomGrid.AddRange(target.ToeBottomGrid)
        result.RiprapTopGrid.AddRange(target.RiprapTopGrid)
        result.RiprapBottomGrid.AddRange(target.RiprapBottomGrid)
        result.ConcreteToeVolume = target.ConcreteVolume
        result.RiprapVolume = target.RiprapVolume
    End Sub

    ''' <summary>
    ''' Legacy layout. The concrete strip starts at the daylight line, and its volume is plan area
    ''' times depth. The riprap strip starts ToeWidth further out when concrete is included,
    ''' otherwise at the daylight line. Its start points keep the daylight elevation, and its volume
    ''' is plan area times thickness.
    ''' </summary>
    Private Shared Sub BuildLegacyToeAndRiprap(result As BridgeConeDesignGeometryResult,
                                               parameters As BridgeConeEndDesignParameters,
                                               samples As List(Of BoundarySample),
                                               terrain As BridgeConeTerrainSampler)
        Dim includeConcrete = IncludesConcrete(parameters.ToeMode)
        Dim includeRiprap = IncludesRiprap(parameters.ToeMode)
        If includeConcrete AndAlso parameters.ToeWidth > 0.0 AndAlso parameters.ToeDepth > 0.0 Then
            BuildGroundStrip(result.Daylight, samples, parameters.ToeWidth, parameters.ToeDepth, parameters, terrain,
                             result.ToeTopGrid, result.ToeBottomGrid)
            result.ConcreteToeVolume = StripPlanArea(result.ToeTopGrid) * parameters.ToeDepth
        End If
        If includeRiprap AndAlso parameters.RiprapWidth > 0.0 AndAlso parameters.RiprapThickness > 0.0 Then
            Dim concreteOuterOffset = If(includeConcrete, parameters.ToeWidth, 0.0)
            Dim riprapStart As New List(Of BridgeConeDesignPoint)
            For index = 0 To samples.Count - 1
                riprapStart.Add(New BridgeConeDesignPoint(
                    result.Daylight(index).X + samples(index).NormalX * concreteOuterOffset,
                    result.Daylight(index).Y + samples(index).NormalY * concreteOuterOffset,
                    result.Daylight(index).Z))
            Next
            BuildGroundStrip(riprapStart, samples, parameters.RiprapWidth, parameters.RiprapThickness, parameters, terrain,
                             result.RiprapTopGrid, result.RiprapBottomGrid)
            result.RiprapVolume = StripPlanArea(result.RiprapTopGrid) * parameters.RiprapThickness
        End If
    End Sub

    ''' <summary>
    ''' Splits the toe into Left, Front and Right runs and builds each with its own treatment. It
    ''' adds the per-side volumes and validates the footprints for both flag values after all sides
    ''' exist.
    ''' </summary>
    Private Shared Sub BuildToeBySide(result As BridgeConeDesignGeometryResult,
                                      parameters As BridgeConeEndDesignParameters,
                                      samples As List(Of BoundarySample),
                                      terrain As BridgeConeTerrainSampler)
        Dim sides = PartitionToeSides(samples)
        For Each target In sides
            Dim currentTarget = target
            ' Single throws when a side has no treatment or more than one, so exactly one
            ' treatment per side is required.
            Dim treatment = parameters.ToeSideTreatments.Single(Function(item) item.Side = currentTarget.Side)
            BuildToeTreatment(result, parameters, samples, terrain, treatment, currentTarget)
            result.ToeSideGeometries.Add(currentTarget)
            result.ConcreteToeVolume += currentTarget.ConcreteVolume
            result.RiprapVolume += currentTarget.RiprapVolume
        Next
        ValidateSideFootprints(result.ToeSideGeometries, True)
        ValidateSideFootprints(result.ToeSideGeometries, False)
    End Sub

    ''' <summary>
    ''' Labels each boundary segment (sample i to i+1) by its averaged side weights, with ties going
    ''' to Front. It then requires the labels to form exactly one non-empty run each, in the order
    ''' Left, Front, Right.
    ''' </summary>
    Private Shared Function PartitionToeSides(samples As List(Of BoundarySample)) As List(Of BridgeConeToeSideGeometry)
        Dim segmentSides As New List(Of BridgeConeDesignToeSide)
        For index = 0 To samples.Count - 2
            Dim left = (samples(index).LeftWeight + samples(index + 1).LeftWeight) * 0.5
            Dim front = (samples(index).FrontWeight + samples(index + 1).FrontWeight) * 0.5
            Dim right = (samples(index).RightWeight + samples(index + 1).RightWeight) * 0.5
            If front >= left AndAlso front >= right Then
                segmentSides.Add(BridgeConeDesignToeSide.Front)
            ElseIf left > right Then
                segmentSides.Add(BridgeConeDesignToeSide.Left)
            ElseIf right > left Then
                segmentSides.Add(BridgeConeDesignToeSide.Right)
            Else
                segmentSides.Add(BridgeConeDesignToeSide.Front)
            End If
        Next
        Dim result As New List(Of BridgeConeToeSideGeometry)
        Dim first = 0
        ' Runs are indexed by segment, so a side spans sample rows first to nextIndex, and
        ' neighbouring sides share their joining row. Example: 5 samples with segment labels L, L,
        ' F, R give Left rows 0-2, Front rows 2-3 and Right rows 3-4.
        For Each side In {BridgeConeDesignToeSide.Left, BridgeConeDesignToeSide.Front, BridgeConeDesignToeSide.Right}
            Dim nextIndex = first
            While nextIndex < segmentSides.Count AndAlso segmentSides(nextIndex) = side
                nextIndex += 1
            End While
            If nextIndex = first Then Throw New InvalidOperationException(
                "Не удалось выделить непрерывный участок подошвы для стороны «" & ToeSideCaption(side) & "».")
            result.Add(New BridgeConeToeSideGeometry() With {
                .Side = side,
                .FirstBoundaryRowIndex = first,
                .LastBoundaryRowIndex = nextIndex
            })
            first = nextIndex
        Next
        ' Any segments left over after Right mean a label appeared out of order, for example Front
        ' again after Right.
        If first <> segmentSides.Count Then _
            Throw New InvalidOperationException("Не удалось непрерывно разделить подошву на левую, торцевую и правую стороны.")
        Return result
    End Function

    ''' <summary>
    ''' Builds the concrete strip before the riprap, because the riprap reads the concrete's top and
    ''' bottom grids when they exist. Each strip is built only if its mode includes it and its width
    ''' and depth are positive.
    ''' </summary>
    Private Shared Sub BuildToeTreatment(result As BridgeConeDesignGeometryResult,
                                         parameters As BridgeConeEndDesignParameters,
                                         samples As List(Of BoundarySample),
                                         terrain As BridgeConeTerrainSampler,
                                         treatment As BridgeConeToeSideTreatmentParameters,
                                         target As BridgeConeToeSideGeometry)
        Dim includeConcrete = IncludesConcrete(treatment.Mode)
        Dim includeRiprap = IncludesRiprap(treatment.Mode)
        If includeConcrete AndAlso treatment.ConcreteTopWidth > 0.0 AndAlso treatment.ConcreteDepth > 0.0 Then
            BuildConcreteStrip(result, parameters, samples, terrain, treatment, target)
            target.ConcreteVolume = ClosedGridVolume(target.ToeTopGrid, target.ToeBottomGrid)
        End If
        If includeRiprap AndAlso treatment.RiprapWidth > 0.0 AndAlso treatment.RiprapThickness > 0.0 Then
            BuildRiprapStrip(result, parameters, samples, terrain, treatment, target)
            target.RiprapVolume = ClosedGridVolume(target.RiprapTopGrid, target.RiprapBottomGrid)
        End If
    End Sub

    ''' <summary>
    ''' Adds one two-point row per boundary row: inner and outer top on the ground, with the bottom
    ''' ConcreteDepth below each top point. Bottom points are shifted along the normal by the
    ''' alignment offsets, so rows follow the local normal.
    ''' </summary>
    Private Shared Sub BuildConcreteStrip(result As BridgeConeDesignGeometryResult,
                                          parameters As BridgeConeEndDesignParameters,
                                          samples As List(Of BoundarySample),
                                          terrain As BridgeConeTerrainSampler,
                                          treatment As BridgeConeToeSideTreatmentParameters,
                                          target As BridgeConeToeSideGeometry)
        Dim bottomInnerOffset As Double, bottomOuterOffset As Double
        ConcreteBottomOffsets(treatment.ConcreteTopWidth, treatment.ConcreteBottomWidth,
                              treatment.ConcreteBottomAlignment, bottomInnerOffset, bottomOuterOffset)
        For boundaryIndex = target.FirstBoundaryRowIndex To target.LastBoundaryRowIndex
            ' An inward bottom offset, which is negative, eats into the horizontal
            ' crest-to-daylight span. At least MinimumLength must remain. Example: a span of 3.0
            ' with inner offset -0.4 leaves 2.6.
            If Distance2D(result.Crest(boundaryIndex), result.Daylight(boundaryIndex)) + Math.Min(0.0, bottomInnerOffset) <=
                MinimumLength Then _
                Throw New InvalidOperationException("Расширение низа бетонного упора стороны «" &
                                                    ToeSideCaption(target.Side) & "» заходит за центр закругления подошвы.")
            Dim sample = samples(boundaryIndex)
            Dim innerElevation = GroundPointAtOffset(result.Daylight(boundaryIndex), sample, 0.0, parameters, terrain)
            Dim outerElevation = GroundPointAtOffset(result.Daylight(boundaryIndex), sample,
                                                     treatment.ConcreteTopWidth, parameters, terrain)
            target.ToeTopGrid.Add(New List(Of BridgeConeDesignPoint) From {innerElevation, outerElevation})
            target.ToeBottomGrid.Add(New List(Of BridgeConeDesignPoint) From {
                PointAtOffset(result.Daylight(boundaryIndex), sample, bottomInnerOffset,
                              innerElevation.Z - treatment.ConcreteDepth),
                PointAtOffset(result.Daylight(boundaryIndex), sample, bottomOuterOffset,
                              outerElevation.Z - treatment.ConcreteDepth)
            })
        Next
        ValidateStripGeometry(target.ToeTopGrid, target.ToeBottomGrid,
                              "бетонного упора стороны «" & ToeSideCaption(target.Side) & "»")
    End Sub

    ''' <summary>
    ''' Builds one riprap row per boundary row, starting at the outer top edge of the concrete or,
    ''' without a concrete grid, at the concrete's outer offset on the ground. The far edge lies
    ''' RiprapWidth further out on the ground, and the bottom lies RiprapThickness below each top
    ''' point.
    ''' </summary>
    Private Shared Sub BuildRiprapStrip(result As BridgeConeDesignGeometryResult,
                                        parameters As BridgeConeEndDesignParameters,
                                        samples As List(Of BoundarySample),
                                        terrain As BridgeConeTerrainSampler,
                                        treatment As BridgeConeToeSideTreatmentParameters,
                                        target As BridgeConeToeSideGeometry)
        Dim includeConcrete = IncludesConcrete(treatment.Mode)
        Dim outwardConcrete = includeConcrete AndAlso treatment.ConcreteBottomWidth > treatment.ConcreteTopWidth
        ' When concrete widens outward next to existing concrete grids, the riprap bottom is
        ' interpolated along the concrete's outer face. Unless that face is fixed or its quads
        ' test planar, the layout is rejected.
        If outwardConcrete AndAlso target.ToeTopGrid.Count > 0 AndAlso
           treatment.ConcreteBottomAlignment <> BridgeConeDesignToeBottomAlignment.OuterFaceFixed AndAlso
           Not OuterFaceQuadsArePlanar(target.ToeTopGrid, target.ToeBottomGrid) Then _
            Throw New InvalidOperationException(
                "Для рисбермы рядом с расширяющимся упором на закруглении задайте неподвижную внешнюю грань.")
        For boundaryIndex = target.FirstBoundaryRowIndex To target.LastBoundaryRowIndex
            Dim localIndex = boundaryIndex - target.FirstBoundaryRowIndex
            Dim sample = samples(boundaryIndex)
            Dim riprapStart As BridgeConeDesignPoint
            Dim riprapBottom As BridgeConeDesignPoint
            Dim riprapStartOffset As Double
            If target.ToeTopGrid.Count > 0 Then
                riprapStart = target.ToeTopGrid(localIndex)(1)
                ' The concrete grid exists only when ConcreteDepth is positive, so this division
                ' is defined. Example: depth 1.0 and thickness 0.3 put the riprap bottom 30% of
                ' the way down the outer face.
                Dim transitionFraction = treatment.RiprapThickness / treatment.ConcreteDepth
                riprapBottom = Lerp(riprapStart, target.ToeBottomGrid(localIndex)(1), transitionFraction)
            Else
                Dim concreteOuterOffset = If(includeConcrete, treatment.ConcreteTopWidth, 0.0)
                riprapStart = GroundPointAtOffset(result.Daylight(boundaryIndex), sample, concreteOuterOffset, parameters, terrain)
                riprapStartOffset = concreteOuterOffset
                If outwardConcrete Then
                    Dim unusedTopOffset As Double, concreteOuterBottomOffset As Double
                    ConcreteBottomOffsets(treatment.ConcreteTopWidth, treatment.ConcreteBottomWidth,
                                          treatment.ConcreteBottomAlignment, unusedTopOffset, concreteOuterBottomOffset)
                    If concreteOuterBottomOffset > treatment.ConcreteTopWidth AndAlso
                       treatment.RiprapThickness > treatment.ConcreteDepth Then _
                        Throw New InvalidOperationException("Толщина рисбермы стороны «" & ToeSideCaption(target.Side) &
                                                            "» не может превышать глубину расширяющегося наружу упора.")
                    ' The riprap bottom is pushed outward along the sloping outer face in
                    ' proportion to thickness over depth. Example: top width 1.0, outer bottom
                    ' offset 1.4, depth 1.0, thickness 0.3 give a start offset of 1.0 + 0.4 x 0.3
                    ' = 1.12.
                    If treatment.ConcreteDepth > 0.0 Then _
                        riprapStartOffset += (concreteOuterBottomOffset - treatment.ConcreteTopWidth) *
                            treatment.RiprapThickness / treatment.ConcreteDepth
                End If
                riprapBottom = PointAtOffset(result.Daylight(boundaryIndex), sample, riprapStartOffset,
                                             riprapStart.Z - treatment.RiprapThickness)
            End If
            Dim riprapFarTop = GroundPointAtOffset(riprapStart, sample, treatment.RiprapWidth, parameters, terrain)
            Dim riprapFarBottom = PointAtOffset(riprapBottom, sample, treatment.RiprapWidth,
                                                riprapFarTop.Z - treatment.RiprapThickness)
            target.RiprapTopGrid.Add(New List(Of BridgeConeDesignPoint) From {riprapStart, riprapFarTop})
            target.RiprapBottomGrid.Add(New List(Of BridgeConeDesignPoint) From {riprapBottom, riprapFarBottom})
        Next
        ValidateStripGeometry(target.RiprapTopGrid, target.RiprapBottomGrid,
                              "рисбермы стороны «" & ToeSideCaption(target.Side) & "»")
    End Sub

    ''' <summary>
    ''' Offsets of the concrete bottom edges, measured from the daylight point along the normal.
    ''' Example: top 1.0 and bottom 1.4 give inner 0 and outer 1.4 with the inner face fixed, inner
    ''' -0.4 and outer 1.0 with the outer face fixed, and inner -0.2 and outer 1.2 otherwise.
    ''' </summary>
    Private Shared Sub ConcreteBottomOffsets(topWidth As Double, bottomWidth As Double,
                                             alignment As BridgeConeDesignToeBottomAlignment,
                                             ByRef innerOffset As Double, ByRef outerOffset As Double)
        Dim [widening] = bottomWidth - topWidth
        Select Case alignment
            Case BridgeConeDesignToeBottomAlignment.InnerFaceFixed
                innerOffset = 0.0
                outerOffset = bottomWidth
            Case BridgeConeDesignToeBottomAlignment.OuterFaceFixed
                innerOffset = -[widening]
                outerOffset = topWidth
            Case Else
                innerOffset = -[widening] * 0.5
                outerOffset = topWidth + [widening] * 0.5
        End Select
    End Sub

    ''' <summary>
    ''' Moves offset along the sample's normal from origin and takes the ground elevation there,
    ''' which can throw through RequireGround.
    ''' </summary>
    Private Shared Function GroundPointAtOffset(origin As BridgeConeDesignPoint, sample As BoundarySample, offset As Double,
                                                parameters As BridgeConeEndDesignParameters,
                                                terrain As BridgeConeTerrainSampler) As BridgeConeDesignPoint
        Dim x = origin.X + sample.NormalX * offset
        Dim y = origin.Y + sample.NormalY * offset
        Return New BridgeConeDesignPoint(x, y, RequireGround(parameters, terrain, x, y))
    End Function

    ''' <summary>
    ''' Same horizontal move as GroundPointAtOffset, but with a given elevation instead of sampled
    ''' ground.
    ''' </summary>
    Private Shared Function PointAtOffset(origin As BridgeConeDesignPoint, sample As BoundarySample,
                                          offset As Double, elevation As Double) As BridgeConeDesignPoint
        Return New BridgeConeDesignPoint(origin.X + sample.NormalX * offset, origin.Y + sample.NormalY * offset, elevation)
    End Function

    Private Shared Function Lerp(first As BridgeConeDesignPoint, second As BridgeConeDesignPoint, fraction As Double) As BridgeConeDesignPoint
        Return New BridgeConeDesignPoint(
            first.X + (second.X - first.X) * fraction,
            first.Y + (second.Y - first.Y) * fraction,
            first.Z + (second.Z - first.Z) * fraction)
    End Function

    ''' <summary>
    ''' ConcreteStopAndRiprap counts as concrete here and as riprap in IncludesRiprap, so a combined
    ''' mode builds both strips.
    ''' </summary>
    Private Shared Function IncludesConcrete(mode As BridgeConeDesignToeMode) As Boolean
        Return mode = BridgeConeDesignToeMode.ConcreteStop OrElse mode = BridgeConeDesignToeMode.ConcreteStopAndRiprap
    End Function

    Private Shared Function IncludesRiprap(mode As BridgeConeDesignToeMode) As Boolean
        Return mode = BridgeConeDesignToeMode.Riprap OrElse mode = BridgeConeDesignToeMode.ConcreteStopAndRiprap
    End Function

    Private Shared Function HasOutwardConcreteWidening(topWidth As Double, bottomWidth As Double,
                                                       alignment As BridgeConeDesignToeBottomAlignment) As Boolean
        Return bottomWidth > topWidth AndAlso alignment <> BridgeConeDesignToeBottomAlignment.OuterFaceFixed
    End Function

    ''' <summary>
    ''' Side caption used inside the error messages. Any value other than Left or Right, Front
    ''' included, gets the end-face wording.
    ''' </summary>
    Private Shared Function ToeSideCaption(side As BridgeConeDesignToeSide) As String
        Select Case side
            Case BridgeConeDesignToeSide.Left : Return "слева"
            Case BridgeConeDesignToeSide.Right : Return "справа"
            Case Else : Return "по торцевой стороне"
        End Select
    End Function
End Class
