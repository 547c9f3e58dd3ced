' Builds the 3D geometry of a bridge cone whose crest is attached to the top line of a nasadka,
' for either straight sides or resolved broken crest paths. After validation, BuildAttached fixes
' a four-corner crest boundary and picks longitudinal and transverse fractions. It turns them into
' an ordered chain of boundary samples that runs from the far left, around the near front, to the
' far right. For each sample it casts a ray along the sample's normal to the daylight line and
' fills the design and ground grids row by row. The finished grids then feed the breakline,
' quantity, toe, protection and stair builders.
Imports System.IO

Partial Public NotInheritable Class BridgeConeDesignGeometry

    ''' <summary>
    ''' Control runs validation, crest boundary, fractions, boundary samples, one ray row per
    ''' sample, and then post-processing of the filled grids. The post-processing calls read the
    ''' rows built in the loop, so they must stay after it.
    ''' </summary>
    Public Shared Function BuildAttached(
        parameters As BridgeConeEndDesignParameters,
        attachment As BridgeConeNasadkaAttachment,
        boundaryStep As Double,
        radialSegmentCount As Integer,
        maxRayLength As Double,
        daylightTolerance As Double,
        terrain As BridgeConeTerrainSampler,
        Optional terrainProfile As BridgeConeTerrainProfileSampler = Nothing,
        Optional crestBoundary As BridgeConeDesignCrestBoundary = Nothing,
        Optional crestElevationSampler As BridgeConeTerrainSampler = Nothing) As BridgeConeDesignGeometryResult
        ValidateCone(parameters)
        If UsesStandardGeometry(parameters) Then Throw New InvalidOperationException("Сопряжение типового конуса с насадкой пока не поддерживается.")
        RequireFinitePositive(boundaryStep, "Шаг дискретизации границы")
        If radialSegmentCount < 4 OrElse radialSegmentCount > 200 Then Throw New ArgumentOutOfRangeException("radialSegmentCount")
        RequireFinitePositive(maxRayLength, "Предельная длина луча")
        RequireFinitePositive(daylightTolerance, "Точность поиска подошвы")
        If parameters.GroundMode = BridgeConeDesignGroundMode.TerrainSurface AndAlso terrain Is Nothing Then Throw New InvalidOperationException("Для режима ЦМР не передан строгий источник отметок поверхности.")
        If IsRoadElevationMode(parameters.CrestElevationMode) AndAlso crestElevationSampler Is Nothing Then Throw New InvalidOperationException("Для дорожного режима не передан строгий источник отметок бровки.")
        If attachment Is Nothing Then Throw New InvalidDataException("Привязка конуса к насадке отсутствует.")
        ValidateAttachedPoint(attachment.TopLeft, "Левая точка верха насадки")
        ValidateAttachedPoint(attachment.TopRight, "Правая точка верха насадки")
        If Distance2D(attachment.TopLeft, attachment.TopRight) <= MinimumLength Then Throw New InvalidDataException("Линия верха насадки имеет нулевую длину.")
        Dim connection = parameters.NasadkaConnection
        If connection Is Nothing Then Throw New InvalidDataException("Параметры сопряжения конуса с насадкой отсутствуют.")
        ValidateAttachedConnection(connection)
        Dim hasCrestPath = BridgeConeCrestPathGeometry.IsEnabled(parameters)
        If hasCrestPath AndAlso Not connection.Enabled Then Throw New InvalidDataException("Ломаная бровка требует активного сопряжения конуса с насадкой.")
        If parameters.CrestMode = BridgeConeDesignCrestMode.SupportContour AndAlso crestBoundary Is Nothing Then Throw New InvalidOperationException("Для режима «По контуру крыльев в плане» не передан фактический контур крайней опоры.")
        ' Without a supplied support contour, a manual boundary built from the parameters gives
        ' the far corners.
        Dim sourceBoundary = If(crestBoundary, CreateManualCrestBoundary(parameters))
        ValidateCrestBoundary(sourceBoundary, parameters.CrestElevationMode = BridgeConeDesignCrestElevationMode.SupportWingTop)
        Dim resolvedCrestPaths = If(hasCrestPath,
                                    BridgeConeCrestPathGeometry.Resolve(parameters, attachment, sourceBoundary, boundaryStep, crestElevationSampler),
                                    Nothing)
        Dim boundary As BridgeConeDesignCrestBoundary
        If resolvedCrestPaths Is Nothing Then
            boundary = CreateAttachedFinishedBoundary(parameters, attachment, sourceBoundary, connection.FinishedDrop, crestElevationSampler)
            ValidateCrestBoundary(boundary, True)
        Else
            ' Resolved paths start at the near corner and end at the far corner. So Left(0) and
            ' Right(0) become the near corners, and the last points become the far corners.
            boundary = New BridgeConeDesignCrestBoundary(resolvedCrestPaths.Left(0), resolvedCrestPaths.Left(resolvedCrestPaths.Left.Count - 1),
                                                         resolvedCrestPaths.Right(resolvedCrestPaths.Right.Count - 1), resolvedCrestPaths.Right(0))
        End If
        ' A path of only two points is a straight side. It keeps the straight-side fractions and
        ' sampling while still using the resolved corners.
        Dim hasBrokenCrest = resolvedCrestPaths IsNot Nothing AndAlso (resolvedCrestPaths.Left.Count > 2 OrElse resolvedCrestPaths.Right.Count > 2)
        Dim leftLength = If(hasBrokenCrest, resolvedCrestPaths.LeftLength, Distance2D(boundary.NearLeft, boundary.FarLeft))
        Dim rightLength = If(hasBrokenCrest, resolvedCrestPaths.RightLength, Distance2D(boundary.NearRight, boundary.FarRight))
        ' Taper lengths only matter when there is a shelf. The bound 0 < taper ≤ side length also
        ' keeps AttachedSideWidth from dividing by zero.
        If connection.ShelfWidth > 0.0R Then
            If resolvedCrestPaths IsNot Nothing Then
                BridgeConeCrestPathGeometry.ValidateTapers(resolvedCrestPaths, connection)
            Else
                If connection.LeftTaperLength <= 0.0R OrElse connection.LeftTaperLength > leftLength Then Throw New InvalidDataException("Длина левого схода полки должна быть больше нуля и не превышать длину боковой стороны.")
                If connection.RightTaperLength <= 0.0R OrElse connection.RightTaperLength > rightLength Then Throw New InvalidDataException("Длина правого схода полки должна быть больше нуля и не превышать длину боковой стороны.")
            End If
        End If
        Dim longitudinalFractions = If(Not hasBrokenCrest,
                                       AttachedLongitudinalFractions(leftLength, rightLength, boundaryStep, connection),
                                       BridgeConeCrestPathGeometry.CommonFractions(resolvedCrestPaths, boundaryStep, connection))
        Dim transverseFractions = If(Not hasBrokenCrest,
                                     AttachedTransverseFractions(boundary, boundaryStep),
                                     BridgeConeCrestPathGeometry.TransverseFractions(resolvedCrestPaths, longitudinalFractions, boundaryStep))

        ' This is the cross slope of the near edge, as rise over plan length. For example, near Z
        ' values of 10.00 and 10.30 over 15 m give 0.02.
        Dim slopeY = (boundary.NearRight.Z - boundary.NearLeft.Z) / Distance2D(boundary.NearLeft, boundary.NearRight)
        Dim shelfCrossfall = connection.ShelfCrossfallPermille / 1000.0R
        ' This is the length factor of a plane with slopes slopeY and crossfall. With 0.02 and
        ' 0.02 it is √1.0008 ≈ 1.0004. It turns the normal layer thickness into the vertical
        ' offset used as reserve.
        Dim boundaryScale = Math.Sqrt(1.0R + slopeY * slopeY + shelfCrossfall * shelfCrossfall)
        ' The reserve is the vertical drop from the finished surface to the source surface (see
        ' CreateAttachedBoundarySample). With 0.5 m of layers and scale 1.0004, the reserve is
        ' about 0.5002 m.
        Dim reserve = parameters.ProtectionLayers.Sum(Function(layer) layer.Thickness) * boundaryScale
        If Not IsFinite(boundaryScale) OrElse Not IsFinite(reserve) Then Throw New InvalidDataException("Расчётный резерв слоёв укрепления содержит недопустимое значение.")
        Dim boundarySamples = If(Not hasBrokenCrest,
                                 SampleAttachedBoundary(boundary, longitudinalFractions, transverseFractions, connection, reserve, shelfCrossfall),
                                 SampleAttachedBoundary(resolvedCrestPaths, longitudinalFractions, transverseFractions, connection, reserve, shelfCrossfall))
        ' At least four samples are required, so that the chain has a left side, a front and a
        ' right side to span.
        If boundarySamples.Count < 4 Then Throw New InvalidOperationException("Недостаточно точек для построения конуса.")
        Dim segmentCount = Math.Max(radialSegmentCount, EffectiveTierCount(parameters) * 2)
        ' The product is formed as Long, so a large count cannot overflow Integer. For example,
        ' 2000 samples × 202 = 404 000 passes, but 2500 × 202 = 505 000 is rejected.
        If CLng(boundarySamples.Count) * (segmentCount + 2) > 500000L Then Throw New InvalidOperationException("Сетка откоса превышает 500 000 точек. Увеличьте шаг границы или уменьшите число сегментов по лучу.")
        ValidateAttachedShelf(boundarySamples)
        ' The note records the step and the ray count in invariant culture. This keeps the decimal
        ' separator fixed whatever the machine locale is.
        Dim geometry = New BridgeConeDesignGeometryResult With {
            .Parameters = parameters,
            .EffectiveCrestBoundary = boundary,
            .DaylightTolerance = daylightTolerance,
            .DiscretizationNote = "Площади и объёмы вычислены по дискретизированной сетке сопряжения с насадкой: шаг границы " & boundaryStep.ToString("0.###", Globalization.CultureInfo.InvariantCulture) &
                                  " м, лучей по откосу " & radialSegmentCount.ToString(Globalization.CultureInfo.InvariantCulture) & ". D/W заданы по готовой полке; " &
                                  "нормальная толщина соблюдается во фронтальной плоскости, в боковых отгонах используется приближение общего резерва."
        }
        If resolvedCrestPaths IsNot Nothing Then
            geometry.EffectiveLeftCrestPath.AddRange(resolvedCrestPaths.Left)
            geometry.EffectiveRightCrestPath.AddRange(resolvedCrestPaths.Right)
        End If
        ' These three lists run in parallel with boundarySamples. Index i in each list refers to
        ' the same boundary sample and the same ray.
        Dim sections As New List(Of BoundarySample)()
        Dim rayRows As New List(Of List(Of BridgeConeDesignPoint))()
        Dim rayOffsets As New List(Of Double)()
        ' Each iteration adds exactly one entry to every per-sample collection of geometry. This
        ' keeps the crest lines, grids and daylight list aligned by index.
        For Each attachedSample In boundarySamples
            geometry.FinishedCrest.Add(attachedSample.FinishedInner)
            geometry.FinishedShelfOuter.Add(attachedSample.FinishedOuter)
            geometry.Crest.Add(attachedSample.SourceInner)
            sections.Add(attachedSample.SlopeSample)

            ' The ray starts at the source outer shelf edge, which is the slope sample, not at the
            ' crest itself. The daylight offset is measured along the sample's plan normal.
            Dim daylightOffset = FindAttachedDaylight(parameters, attachedSample.SlopeSample, maxRayLength, daylightTolerance, terrain, terrainProfile)
            rayOffsets.Add(daylightOffset)
            Dim designRaySamples = New List(Of BridgeConeDesignPoint)()
            Dim groundRaySamples = New List(Of BridgeConeDesignPoint)()
            Dim profileStations = BuildAttachedProfileStations(parameters, attachedSample.SlopeSample, daylightOffset, radialSegmentCount)
            For Each station In profileStations
                ' The station is a plan distance along the unit normal. The design elevation comes
                ' from the profile, and the ground elevation comes from the terrain at the same
                ' plan point.
                Dim x = attachedSample.SlopeSample.X + attachedSample.SlopeSample.NormalX * station
                Dim y = attachedSample.SlopeSample.Y + attachedSample.SlopeSample.NormalY * station
                Dim designZ = AttachedProfileElevation(parameters, attachedSample.SlopeSample, station)
                Dim groundZ = RequireGround(parameters, terrain, x, y)
                ' The match to the daylight station is relative: 1e-9 × max(1, offset). A ray of
                ' 20 m therefore tolerates 2e-8 m.
                Dim isDaylightStation = Math.Abs(station - daylightOffset) <= 0.000000001R * Math.Max(1.0R, daylightOffset)
                ' Dipping below the ground by more than the daylight tolerance before the daylight
                ' station means the profile search missed an earlier crossing, so the build stops.
                If designZ < groundZ - daylightTolerance AndAlso Not isDaylightStation Then Throw New InvalidOperationException("Проектный откос пересекает основание до найденной линии подошвы.")
                ' Small dips within the tolerance, and the daylight station itself, are snapped
                ' onto the ground. This makes the slope close exactly on the terrain.
                If isDaylightStation OrElse designZ < groundZ Then designZ = groundZ
                designRaySamples.Add(New BridgeConeDesignPoint(x, y, designZ))
                groundRaySamples.Add(New BridgeConeDesignPoint(x, y, groundZ))
            Next
            rayRows.Add(designRaySamples)

            ' Each design row starts with the source inner crest point, so it is one point longer
            ' than the matching ray row. rayRows keeps only the ray part for the protection
            ' builder.
            Dim designRowSamples As New List(Of BridgeConeDesignPoint) From {attachedSample.SourceInner}
            designRowSamples.AddRange(designRaySamples)
            geometry.DesignGrid.Add(designRowSamples)
            ' The ground row is prefixed with the terrain elevation under the same inner point.
            ' This keeps the design and ground rows equal in length and column alignment.
            Dim groundRowSamples As New List(Of BridgeConeDesignPoint) From {New BridgeConeDesignPoint(attachedSample.SourceInner.X, attachedSample.SourceInner.Y,
                               RequireGround(parameters, terrain, attachedSample.SourceInner.X, attachedSample.SourceInner.Y))}
            groundRowSamples.AddRange(groundRaySamples)
            geometry.GroundGrid.Add(groundRowSamples)
            ' The last station of the design row is taken as the daylight point of this sample.
            geometry.Daylight.Add(designRaySamples(designRaySamples.Count - 1))
        Next
        ' The section indices are derived from the finished sections and the crest boundary before
        ' the topology check and the breakline builders, which work on the same sections and
        ' offsets.
        BuildSectionRowIndices(geometry, sections, boundary)
        ValidateRayTopology(sections, rayOffsets)
        ' Core grids use the same fractions and reserve as the boundary samples. This lets them
        ' line up with the slope rows.
        If Not hasBrokenCrest Then
            BuildAttachedCoreGrids(geometry, parameters, boundary, reserve, longitudinalFractions, transverseFractions, terrain, daylightTolerance)
        Else
            BuildAttachedCoreGrids(geometry, parameters, resolvedCrestPaths, reserve, longitudinalFractions, transverseFractions, terrain, daylightTolerance)
        End If
        BuildAttachedTierBreaklines(geometry, parameters, sections, rayOffsets)
        BuildAttachedBermBreaklines(geometry, parameters, sections, rayOffsets)
        AddAttachedShelfOuterBreakline(geometry, boundarySamples)
        ComputeAttachedQuantities(geometry)
        BuildToeAndRiprap(geometry, parameters, sections, terrain)
        ' Protection layers are built from the design grid and the bare ray rows, using the same
        ' boundaryScale as the reserve. The finished surface grid and the volume estimate are then
        ' taken from that result.
        geometry.ProtectionGeometry = BridgeConeProtectionGeometry.BuildAttached(geometry.DesignGrid, rayRows, parameters.ProtectionLayers, boundaryScale)
        geometry.FinishedSurfaceGrid = geometry.ProtectionGeometry.FinishedSurfaceGrid
        geometry.ProtectionVolumeEstimate = geometry.ProtectionGeometry.EstimatedVolume
        ' Stairs are built last, because each one receives the whole geometry, including the
        ' protection result.
        For Each stairParameters In parameters.Stairs.Where(Function(item) item.Enabled)
            geometry.StairGeometries.Add(BridgeConeStairGeometry.Build(stairParameters, geometry, terrain))
        Next
        ' No deductions are applied in this method, so each net volume is set equal to its gross
        ' value.
        geometry.EarthworkNetVolume = geometry.EarthworkGrossVolume
        geometry.ConcreteToeNetVolume = geometry.ConcreteToeVolume
        geometry.RiprapNetVolume = geometry.RiprapVolume
        Return geometry
    End Function

    ''' <summary>
    ''' Rejects NaN or infinity in any of X, Y or Z. The caption names the point in the error
    ''' message.
    ''' </summary>
    Private Shared Sub ValidateAttachedPoint(pointValue As BridgeConeDesignPoint, caption As String)
        If Not IsFinite(pointValue.X) OrElse Not IsFinite(pointValue.Y) OrElse Not IsFinite(pointValue.Z) Then Throw New InvalidDataException(caption & " содержит недопустимые координаты.")
    End Sub

    ''' <summary>
    ''' The crossfall may be negative, which slopes the shelf downward outward. All other connection
    ''' values must be finite and non-negative.
    ''' </summary>
    Private Shared Sub ValidateAttachedConnection(connection As BridgeConeNasadkaConnectionParameters)
        RequireFiniteNonNegative(connection.FinishedDrop, "Понижение готовой бровки от верха насадки")
        RequireFiniteNonNegative(connection.ShelfWidth, "Ширина полки насадки")
        RequireFinite(connection.ShelfCrossfallPermille, "Поперечный уклон полки насадки")
        RequireFiniteNonNegative(connection.LeftTaperLength, "Длина левого схода полки")
        RequireFiniteNonNegative(connection.RightTaperLength, "Длина правого схода полки")
    End Sub

    ''' <summary>
    ''' The near corners take the plan position of the nasadka top, lowered by finishedDrop. For
    ''' example, a top Z of 12.40 with a 0.15 drop gives 12.25. The far corners keep the source plan
    ''' position and get their elevation from the active crest elevation mode.
    ''' </summary>
    Private Shared Function CreateAttachedFinishedBoundary(
        parameters As BridgeConeEndDesignParameters,
        attachment As BridgeConeNasadkaAttachment,
        source As BridgeConeDesignCrestBoundary,
        finishedDrop As Double,
        crestElevationSampler As BridgeConeTerrainSampler) As BridgeConeDesignCrestBoundary
        Dim farLeftZ As Double
        Dim farRightZ As Double
        If parameters.CrestElevationMode = BridgeConeDesignCrestElevationMode.SupportWingTop Then
            ' In wing-top mode, the far elevation is the source boundary's Z plus a fixed offset.
            ' Road modes sample the crest source instead, and any other mode uses the manual
            ' plane.
            farLeftZ = source.FarLeft.Z + parameters.SupportWingTopOffset
            farRightZ = source.FarRight.Z + parameters.SupportWingTopOffset
        ElseIf IsRoadElevationMode(parameters.CrestElevationMode) Then
            farLeftZ = RequireCrestElevation(crestElevationSampler, source.FarLeft.X, source.FarLeft.Y)
            farRightZ = RequireCrestElevation(crestElevationSampler, source.FarRight.X, source.FarRight.Y)
        Else
            farLeftZ = ManualPlaneElevation(parameters, source.FarLeft.X, source.FarLeft.Y)
            farRightZ = ManualPlaneElevation(parameters, source.FarRight.X, source.FarRight.Y)
        End If
        Return New BridgeConeDesignCrestBoundary(WithElevation(attachment.TopLeft, attachment.TopLeft.Z - finishedDrop),
                                                 WithElevation(source.FarLeft, farLeftZ),
                                                 WithElevation(source.FarRight, farRightZ),
                                                 WithElevation(attachment.TopRight, attachment.TopRight.Z - finishedDrop))
    End Function

    ''' <summary>
    ''' Both sides share one uniform division, taken from the longer side, plus the end fraction of
    ''' each taper. For example, sides of 12 m and 10 m with a 1 m step give k/12. A left taper of 3
    ''' m adds 0.25, which is already present, and a right taper of 4 m adds 0.4.
    ''' </summary>
    Private Shared Function AttachedLongitudinalFractions(leftLength As Double, rightLength As Double, stepValue As Double,
                                                          connection As BridgeConeNasadkaConnectionParameters) As List(Of Double)
        Dim countValue = AttachedBoundarySubdivisionCount(Math.Max(leftLength, rightLength), stepValue)
        ' The SortedSet keeps the fractions ascending and drops exact duplicates. Values that
        ' differ only by rounding are both kept.
        Dim values As New SortedSet(Of Double)()
        For index = 0 To countValue
            values.Add(CDbl(index) / countValue)
        Next

        If connection.ShelfWidth > 0.0R Then
            ' The fraction is clamped to 1, but a taper equal to the side length already gives
            ' exactly 1.
            values.Add(Math.Min(1.0R, connection.LeftTaperLength / leftLength))
            values.Add(Math.Min(1.0R, connection.RightTaperLength / rightLength))
        End If
        Return values.ToList()
    End Function

    ''' <summary>
    ''' Divides the front from 0 to 1 using the longer of the near and far edges. For example, 7.2 m
    ''' with a 0.5 m step gives 15 equal parts and 16 fractions.
    ''' </summary>
    Private Shared Function AttachedTransverseFractions(boundary As BridgeConeDesignCrestBoundary, stepValue As Double) As List(Of Double)
        Dim maximumLength = Math.Max(Distance2D(boundary.NearLeft, boundary.NearRight), Distance2D(boundary.FarLeft, boundary.FarRight))
        Dim countValue = AttachedBoundarySubdivisionCount(maximumLength, stepValue)
        Return Enumerable.Range(0, countValue + 1).Select(Function(index) CDbl(index) / countValue).ToList()
    End Function

    ''' <summary>
    ''' Returns ceil(length / step), with a minimum of 1 and a maximum of 4096. For example, 12.3 /
    ''' 0.5 = 24.6 gives 25, and a zero length gives 1.
    ''' </summary>
    Private Shared Function AttachedBoundarySubdivisionCount(length As Double, stepValue As Double) As Integer
        Dim rawCount = length / stepValue
        If Not IsFinite(rawCount) OrElse rawCount > 4096.0R Then Throw New InvalidOperationException("Граница конуса требует более 4096 точек. Увеличьте шаг дискретизации.")
        Dim countValue = Math.Ceiling(rawCount)
        If Not IsFinite(countValue) OrElse countValue > 4096.0R Then Throw New InvalidOperationException("Граница конуса требует более 4096 точек. Увеличьте шаг дискретизации.")
        Return Math.Max(1, CInt(countValue))
    End Function

    ''' <summary>
    ''' Walks the straight boundary as one chain: the left side from far to near, a fan at the
    ''' near-left corner, the inner front points, a fan at the near-right corner, and the right side
    ''' from near to far. Each sample's weights give its share of left, front and right.
    ''' </summary>
    Private Shared Function SampleAttachedBoundary(
        boundary As BridgeConeDesignCrestBoundary,
        longitudinalFractions As List(Of Double),
        transverseFractions As List(Of Double),
        connection As BridgeConeNasadkaConnectionParameters,
        reserve As Double,
        crossfall As Double) As List(Of AttachedBoundarySample)
        ' The corner order is FarLeft, NearLeft, NearRight, FarRight. Each normal is the edge
        ' direction turned by (-dy, dx), which is the same rotation for all three edges.
        Dim corners = New BridgeConeDesignPoint() {boundary.FarLeft, boundary.NearLeft, boundary.NearRight, boundary.FarRight}
        Dim normals As New List(Of Double())
        For index = 0 To 2
            Dim deltaValue = corners(index + 1).X - corners(index).X
            Dim deltaY = corners(index + 1).Y - corners(index).Y
            Dim lengthValue = Math.Sqrt(deltaValue * deltaValue + deltaY * deltaY)
            normals.Add(New Double() {-deltaY / lengthValue, deltaValue / lengthValue})
        Next

        ' The corner fan gets one subdivision per angular step of the normal turn, with a minimum
        ' of 1. For example, a turn of 2.5 steps gives 3 subdivisions and 4 samples at the same
        ' corner point.
        Dim leftCornerSubdivisions = Math.Max(1, CInt(Math.Ceiling(NormalTurn(normals(0), normals(1)) / 0.03490658503988659R)))
        Dim rightCornerSubdivisions = Math.Max(1, CInt(Math.Ceiling(NormalTurn(normals(1), normals(2)) / 0.03490658503988659R)))
        ' The sample count is bounded against the row limit before any sample is built.
        If longitudinalFractions.Count * 2 + transverseFractions.Count - 2 + leftCornerSubdivisions + rightCornerSubdivisions + 2 > StandardMaximumBoundaryRows Then
            Throw New InvalidOperationException("Граница конуса требует более 4096 точек. Увеличьте шаг дискретизации.")
        End If

        Dim samples As New List(Of AttachedBoundarySample)()
        ' Index 0, the near end, is skipped here, because the corner fan supplies the samples at
        ' NearLeft.
        For index = longitudinalFractions.Count - 1 To 1 Step -1
            Dim fraction = longitudinalFractions(index)
            Dim fin = Lerp(boundary.NearLeft, boundary.FarLeft, fraction)
            ' The shelf width narrows along the side according to the taper length. The front and
            ' the corners keep the full width.
            Dim width = AttachedSideWidth(connection.ShelfWidth, connection.LeftTaperLength, fraction, Distance2D(boundary.NearLeft, boundary.FarLeft))
            samples.Add(CreateAttachedBoundarySample(fin, normals(0), 1.0R, 0.0R, 0.0R, width, reserve, crossfall))
        Next
        For index = 0 To leftCornerSubdivisions
            Dim fraction = CDbl(index) / leftCornerSubdivisions
            samples.Add(CreateAttachedBoundarySample(boundary.NearLeft, InterpolateNormal(normals(0), normals(1), fraction),
                                                     1.0R - fraction, fraction, 0.0R, connection.ShelfWidth, reserve, crossfall))
        Next
        ' The first and last transverse fractions are skipped, because they coincide with the
        ' corner fans.
        For index = 1 To transverseFractions.Count - 2
            Dim fraction = transverseFractions(index)
            samples.Add(CreateAttachedBoundarySample(Lerp(boundary.NearLeft, boundary.NearRight, fraction), normals(1), 0.0R, 1.0R, 0.0R, connection.ShelfWidth, reserve, crossfall))
        Next
        For index = 0 To rightCornerSubdivisions
            Dim fraction = CDbl(index) / rightCornerSubdivisions
            samples.Add(CreateAttachedBoundarySample(boundary.NearRight, InterpolateNormal(normals(1), normals(2), fraction),
                                                     0.0R, 1.0R - fraction, fraction, connection.ShelfWidth, reserve, crossfall))
        Next
        For index = 1 To longitudinalFractions.Count - 1
            Dim fraction = longitudinalFractions(index)
            Dim fin = Lerp(boundary.NearRight, boundary.FarRight, fraction)
            Dim width = AttachedSideWidth(connection.ShelfWidth, connection.RightTaperLength, fraction, Distance2D(boundary.NearRight, boundary.FarRight))
            samples.Add(CreateAttachedBoundarySample(fin, normals(2), 0.0R, 0.0R, 1.0R, width, reserve, crossfall))
        Next
        Return samples
    End Function

    ''' <summary>
    ''' Broken-path variant of the chain. Side samples come from SampleAttachedSide, and the corner
    ''' fans sit at the first points of the paths, joined by the chord between them.
    ''' </summary>
    Private Shared Function SampleAttachedBoundary(
       paths As BridgeConeResolvedCrestPaths,
       longitudinalFractions As List(Of Double),
       transverseFractions As List(Of Double),
       connection As BridgeConeNasadkaConnectionParameters,
       reserve As Double,
       crossfall As Double) As List(Of AttachedBoundarySample)
        Dim leftSide = SampleAttachedSide(paths.Left, longitudinalFractions, True, connection.ShelfWidth, connection.LeftTaperLength, reserve, crossfall)
        Dim rightSide = SampleAttachedSide(paths.Right, longitudinalFractions, False, connection.ShelfWidth, connection.RightTaperLength, reserve, crossfall)
        ' The end normals use the first segment of each path. This makes the fans meet the side
        ' samples nearest the near corners.
        Dim leftNormal = SideNormal(paths.Left(0), paths.Left(1), True)
        Dim rightNormal = SideNormal(paths.Right(0), paths.Right(1), False)
        Dim chordDeltaX = paths.Right(0).X - paths.Left(0).X
        Dim chordDeltaY = paths.Right(0).Y - paths.Left(0).Y
        Dim chordLength = Math.Sqrt(chordDeltaX * chordDeltaX + chordDeltaY * chordDeltaY)
        ' The front normal uses the same (-dy, dx) rotation as the straight variant, applied to
        ' the chord from Left(0) to Right(0).
        Dim nearNormal = New Double() {-chordDeltaY / chordLength, chordDeltaX / chordLength}
        Dim samples As New List(Of AttachedBoundarySample)()
        ' The left side is sampled from near to far, so it is reversed to keep the chain running
        ' from far left toward the front.
        leftSide.Reverse()
        samples.AddRange(leftSide)
        AddAttachedCornerFan(samples, paths.Left(0), leftNormal, nearNormal, 1.0R, 0.0R, 0.0R, connection.ShelfWidth, reserve, crossfall, True)
        For index = 1 To transverseFractions.Count - 2
            Dim fraction = transverseFractions(index)
            samples.Add(CreateAttachedBoundarySample(Lerp(paths.Left(0), paths.Right(0), fraction), nearNormal, 0.0R, 1.0R, 0.0R, connection.ShelfWidth, reserve, crossfall))
        Next
        AddAttachedCornerFan(samples, paths.Right(0), nearNormal, rightNormal, 0.0R, 0.0R, 1.0R, connection.ShelfWidth, reserve, crossfall, False)
        samples.AddRange(rightSide)
        ' The count is checked after building here, because interior vertex fans make the size
        ' hard to know in advance.
        If samples.Count > StandardMaximumBoundaryRows Then
            Throw New InvalidOperationException("Граница конуса требует более 4096 точек. Увеличьте шаг дискретизации.")
        End If
        Return samples
    End Function

    ''' <summary>
    ''' Samples one side path at the shared fractions. Near-zero fractions are skipped, because the
    ''' corner fan covers the start point. A fraction that lands on an interior vertex gets a fan of
    ''' normals across the bend, and any other fraction takes the normal of the segment containing
    ''' it.
    ''' </summary>
    Private Shared Function SampleAttachedSide(
        path As List(Of BridgeConeDesignPoint),
        fractions As List(Of Double),
        leftSide As Boolean,
        maximumWidth As Double,
        taperLength As Double,
        reserve As Double,
        crossfall As Double) As List(Of AttachedBoundarySample)
        Dim samples As New List(Of AttachedBoundarySample)()
        Dim totalLength = BridgeConeCrestPathGeometry.Length(path)
        For Each fraction In fractions
            If fraction <= 0.0000000001R Then Continue For
            Dim fin = BridgeConeCrestPathGeometry.PointAtFraction(path, fraction)
            Dim vertexIndex = PathVertexIndex(path, fraction * totalLength)
            ' The taper is measured along the full path length, not along a straight chord.
            Dim shelfWidth = AttachedSideWidth(maximumWidth, taperLength, fraction, totalLength)
            If vertexIndex > 0 AndAlso vertexIndex < path.Count - 1 Then
                Dim firstNormal = SideNormal(path(vertexIndex - 1), path(vertexIndex), leftSide)
                Dim secondNormal = SideNormal(path(vertexIndex), path(vertexIndex + 1), leftSide)
                Dim turn = NormalTurn(firstNormal, secondNormal)
                ' A turn at or below 1e-9 is treated as straight, so it adds a single sample
                ' instead of a fan.
                If turn <= 0.000000001R Then
                    samples.Add(CreateAttachedBoundarySample(fin, firstNormal, If(leftSide, 1.0R, 0.0R), 0.0R, If(leftSide, 0.0R, 1.0R), shelfWidth, reserve, crossfall))
                Else
                    Dim corners = Math.Max(1, CInt(Math.Ceiling(turn / 0.03490658503988659R)))
                    For subIndex = 0 To corners
                        Dim subFraction = CDbl(subIndex) / corners
                        samples.Add(CreateAttachedBoundarySample(fin, InterpolateNormal(firstNormal, secondNormal, subFraction),
                                                                 If(leftSide, 1.0R, 0.0R), 0.0R, If(leftSide, 0.0R, 1.0R), shelfWidth, reserve, crossfall))
                    Next
                End If
            Else
                ' At the final vertex, the last segment supplies the normal. Elsewhere, the
                ' segment is found by the arc distance.
                Dim segmentIndex = If(vertexIndex = path.Count - 1, path.Count - 2, SegmentIndexAtDistance(path, fraction * totalLength))
                Dim normal = SideNormal(path(segmentIndex), path(segmentIndex + 1), leftSide)
                samples.Add(CreateAttachedBoundarySample(fin, normal, If(leftSide, 1.0R, 0.0R), 0.0R, If(leftSide, 0.0R, 1.0R), shelfWidth, reserve, crossfall))
            End If
        Next
        Return samples
    End Function

    Private Shared Sub AddAttachedCornerFan(
        target As List(Of AttachedBoundarySample),
        pointValue As BridgeConeDesignPoint,
        firstNormal As Double(),
        secondNormal As Double(),
        firstLeftWeight As Double,
        firstFrontWeight As Double,
        firstRightWeight As Double,
        width As Double,
        reserve As Double,
        crossfall As Double,
        rightCorner As Boolean)
        ' The fan weights depend only on rightCorner and the fraction. Each fan sample keeps the
        ' same point and width, and only the normal and weights change.
        Dim subdivisions = Math.Max(1, CInt(Math.Ceiling(NormalTurn(firstNormal, secondNormal) / 0.03490658503988659R)))
        For index = 0 To subdivisions
            Dim fraction = CDbl(index) / subdivisions
            Dim leftWeight As Double
            Dim frontWeight As Double
            Dim rightWeight As Double
            If rightCorner Then
                leftWeight = 1.0R - fraction
                frontWeight = fraction
                rightWeight = 0.0R
            Else
                leftWeight = 0.0R
                frontWeight = 1.0R - fraction
                rightWeight = fraction
            End If
            target.Add(CreateAttachedBoundarySample(pointValue, InterpolateNormal(firstNormal, secondNormal, fraction),
                                                    leftWeight, frontWeight, rightWeight, width, reserve, crossfall))
        Next
    End Sub

    ''' <summary>
    ''' The two sides use opposite rotations of the segment direction. For the direction (1, 0), the
    ''' left side gets (0, -1) and the right side gets (0, 1), so mirrored paths get mirrored
    ''' normals.
    ''' </summary>
    Private Shared Function SideNormal(first As BridgeConeDesignPoint, last As BridgeConeDesignPoint, leftSide As Boolean) As Double()
        Dim deltaX = last.X - first.X
        Dim deltaY = last.Y - first.Y
        Dim lengthValue = Math.Sqrt(deltaX * deltaX + deltaY * deltaY)
        If leftSide Then Return New Double() {deltaY / lengthValue, -deltaX / lengthValue}
        Return New Double() {-deltaY / lengthValue, deltaX / lengthValue}
    End Function

    ''' <summary>
    ''' Returns the index of the vertex whose running distance matches within 1e-9 × max(1, total),
    ''' or -1 if none does. Index 0 is never returned. For segments of 4 m and 6 m, a distance of 4
    ''' gives 1, 10 gives 2, and 5 gives -1.
    ''' </summary>
    Private Shared Function PathVertexIndex(path As List(Of BridgeConeDesignPoint), distanceValue As Double) As Integer
        Dim totalLength = BridgeConeCrestPathGeometry.Length(path)
        Dim accumulated As Double
        For index = 1 To path.Count - 1
            accumulated += Distance2D(path(index - 1), path(index))
            If Math.Abs(distanceValue - accumulated) <= 0.000000001R * Math.Max(1.0R, totalLength) Then Return index
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Returns the first segment whose end distance reaches the given distance, within 1e-9. If
    ''' none does, the last segment is used. For segments of 4 m and 6 m, a distance of 5 gives
    ''' segment 1.
    ''' </summary>
    Private Shared Function SegmentIndexAtDistance(path As List(Of BridgeConeDesignPoint), distanceValue As Double) As Integer
        Dim accumulated As Double
        For index = 1 To path.Count - 1
            accumulated += Distance2D(path(index - 1), path(index))
            If distanceValue <= accumulated + 0.000000001R Then Return index - 1
        Next

        Return path.Count - 2
    End Function

    ''' <summary>
    ''' The width falls linearly from the maximum at the near end to zero at the taper length, and
    ''' stays zero beyond it. For example, a maximum of 1.5, a taper of 3 and a side of 12 at
    ''' fraction 0.125 (1.5 m along) give 0.75, and any fraction of 0.25 or more gives 0.
    ''' </summary>
    Private Shared Function AttachedSideWidth(maximumWidth As Double, taperLength As Double, fraction As Double, sideLength As Double) As Double
        If maximumWidth <= 0.0R Then Return 0.0R
        If fraction >= Math.Min(1.0R, taperLength / sideLength) Then Return 0.0R
        Return maximumWidth * Math.Max(0.0R, 1.0R - fraction * sideLength / taperLength)
    End Function

    ''' <summary>
    ''' The finished outer edge lies the given width along the normal, raised by crossfall × width.
    ''' Both source points sit the reserve below their finished points. For example, fin (100, 50,
    ''' 12.25), normal (0, 1), width 0.75, crossfall 0.02 and reserve 0.5 give an outer point of
    ''' (100, 50.75, 12.265) and a source outer Z of 11.765.
    ''' </summary>
    Private Shared Function CreateAttachedBoundarySample(
        fin As BridgeConeDesignPoint,
        normal As Double(),
        leftWeight As Double,
        frontWeight As Double,
        rightWeight As Double,
        width As Double,
        reserve As Double,
        crossfall As Double) As AttachedBoundarySample
        Dim finishedOuter = New BridgeConeDesignPoint(fin.X + normal(0) * width, fin.Y + normal(1) * width, fin.Z + crossfall * width)
        Dim sourceInner = New BridgeConeDesignPoint(fin.X, fin.Y, fin.Z - reserve)
        Dim sourceOuter = New BridgeConeDesignPoint(finishedOuter.X, finishedOuter.Y, finishedOuter.Z - reserve)
        ValidateAttachedPoint(finishedOuter, "Внешняя кромка полки насадки")
        ValidateAttachedPoint(sourceInner, "Внутренняя исходная кромка полки насадки")
        ValidateAttachedPoint(sourceOuter, "Внешняя исходная кромка полки насадки")
        ' The slope ray starts at the source outer edge, which coincides in plan with the crest
        ' when the width is zero.
        Dim slopeSample = New BoundarySample(sourceOuter.X, sourceOuter.Y, sourceOuter.Z, normal(0), normal(1), leftWeight, frontWeight, rightWeight)
        Return New AttachedBoundarySample(fin, finishedOuter, sourceInner, slopeSample, width)
    End Function
End Class
