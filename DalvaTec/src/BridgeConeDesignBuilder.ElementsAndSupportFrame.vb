' Builds the staged model elements of a bridge-end cone design, and the local frame and outlines
' taken from the terminal support that the cone geometry is built in. ResolveFrame derives an
' origin, an approach direction and a transverse axis from the support's nozzle line, its axis
' line and its two wing pillars. The boundary and attachment helpers then use that frame to turn
' wing and nozzle points into local coordinates, so the frame must be resolved before they are
' called; their results feed BuildLocalGeometry. StageToeGrid turns one part into a DWG entity and
' wraps it through CreateData, which stores CreateElementProperties as compact JSON. Support
' numbers read from axis pillars pick the terminal and adjacent supports.
Imports System.IO
Imports Newtonsoft.Json.Linq
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg.Entities
Imports Topomatic.Visualization.Runtime

Partial Public NotInheritable Class BridgeConeDesignBuilder

    ''' <summary>
    ''' Picks the entity source for one part in a fixed priority: a matching part in the
    ''' support-subtraction snapshot first, then exact terrain facets when the cone asks for them,
    ''' and otherwise a validated solid built between the top and bottom grids. The finished element
    ''' is appended to the shared staged list together with its colour index.
    ''' </summary>
    Private Shared Sub StageToeGrid(
        bridgeId As String,
        cone As BridgeConeEndDesignParameters,
        classObject As StructureElement.classStructure,
        part As String,
        description As String,
        objectType As StructureElement.typeObject,
        geometry As BridgeConeWorldGeometry,
        top As List(Of List(Of BridgeConeDesignPoint)),
        bottom As List(Of List(Of BridgeConeDesignPoint)),
        facets As IList(Of BridgeConeTerrainConformingCell),
        colorIndex As Integer,
        staged As List(Of StagedElement),
        elevationPoints As IEnumerable(Of BridgeConeDesignPoint))
        ' An empty top grid stages nothing. This applies to the snapshot and facet branches too,
        ' even though they never read the grids.
        If top.Count = 0 Then Return
        Dim entity As DwgModel3DElement
        Dim nativePart = FindSnapshotPart(geometry, part)
        ' A snapshot part with no shells stages nothing. It does not fall back to the grids or the
        ' facets.
        If nativePart IsNot Nothing AndAlso nativePart.Shells.Count = 0 Then Return
        If nativePart IsNot Nothing Then
            ' The toe model type gets the grey colour and every other type gets the blue-grey one.
            ' The facet branch below uses the same rule.
            entity = BridgeConeSupportSubtractedMaterialFactory.CreateEntity(
                description,
                geometry,
                nativePart.Shells,
                If(objectType = StructureElement.typeObject.bridgeConeDesignToeModel,
                   System.Drawing.Color.FromArgb(146, 146, 154),
                   System.Drawing.Color.FromArgb(126, 151, 160)))
        ElseIf cone.ToeTerrainConformanceMode = BridgeConeToeTerrainConformanceMode.ExactTinFacets Then
            entity = BridgeConeTerrainFacetMaterialFactory.CreateEntity(
                description,
                geometry,
                facets,
                If(objectType = StructureElement.typeObject.bridgeConeDesignToeModel,
                   System.Drawing.Color.FromArgb(146, 146, 154),
                   System.Drawing.Color.FromArgb(126, 151, 160)))
        Else
            ' The grids hold local frame coordinates, so each one is moved to world coordinates
            ' before the solid is built.
            entity = BridgeDeckBuilder.CreateValidatedSolidFromGrids(
                description,
                geometry.TransformGrid(top),
                geometry.TransformGrid(bottom))
        End If
        staged.Add(New StagedElement(
            CreateData(bridgeId, cone, classObject, part, objectType,
                       description, entity, elevationPoints),
            colorIndex))
    End Sub

    ''' <summary>
    ''' Returns Nothing when the geometry or its snapshot is missing, or when no part has this key.
    ''' If several parts share the key, the first one wins.
    ''' </summary>
    Private Shared Function FindSnapshotPart(geometry As BridgeConeWorldGeometry, partKey As String) As BridgeConeNativeSubtractedPart
        Return If(
            geometry Is Nothing OrElse geometry.SupportSubtractionSnapshot Is Nothing,
            Nothing,
            geometry.SupportSubtractionSnapshot.Parts.FirstOrDefault(Function(candidate) candidate.PartKey = partKey))
    End Function

    ''' <summary>
    ''' Gathers the descriptive properties stored with every cone element. Standard cones take their
    ''' slopes and crest elevation from the standard design and reference. Custom cones take them
    ''' from their own parameters, with a text that describes the chosen crest-elevation mode.
    ''' elevationPoints must not be empty, because Min and Max throw on an empty sequence.
    ''' </summary>
    Friend Shared Function CreateElementProperties(
        cone As BridgeConeEndDesignParameters,
        elevationPoints As IEnumerable(Of BridgeConeDesignPoint)) As BridgeConeDesignElementProperties
        ' Turned into an array because it is read twice, once for Min and once for Max.
        Dim z = elevationPoints.Select(Function(point) point.Z).ToArray()
        Dim crestElevationDefinition As String
        Dim crestDefinition As String
        Dim frontSlopeRatio As Double
        Dim leftSlopeRatio As Double
        Dim rightSlopeRatio As Double
        Dim crestElevation As Double
        ' A standard cone uses its single side slope for both the left and right ratios.
        If BridgeConeDesignGeometry.UsesStandardGeometry(cone) Then
            Dim standardReference = BridgeConeDesignGeometry.CreateStandardReference(cone.StandardReference)
            crestDefinition = "Типовой конус по серии 3.503.1-96"
            frontSlopeRatio = cone.StandardDesign.UpperFrontSlope
            leftSlopeRatio = cone.StandardDesign.SideSlope
            rightSlopeRatio = cone.StandardDesign.SideSlope
            crestElevation = standardReference.TopElevation
            crestElevationDefinition = "Верхняя земляная бровка типового конуса по серии 3.503.1-96"
        Else
            crestDefinition =
                If(cone.CrestMode = BridgeConeDesignCrestMode.SupportContour,
                   "По контуру откосных крыльев в плане",
                   "По заданным размерам")
            frontSlopeRatio = cone.FrontSlopeRatio
            leftSlopeRatio = cone.LeftSlopeRatio
            rightSlopeRatio = cone.RightSlopeRatio
            crestElevation = cone.CrestElevation
            ' Numbers in these texts use the invariant culture and the "0.###" format, so a
            ' gradient of 12.5 appears as "12.5" whatever the locale is.
            Select Case cone.CrestElevationMode
                Case BridgeConeDesignCrestElevationMode.SupportWingTop
                    crestElevationDefinition =
                        "По верху откосных крыльев; смещение " &
                        cone.SupportWingTopOffset.ToString(
                        "0.###", System.Globalization.CultureInfo.InvariantCulture) & " м"
                Case BridgeConeDesignCrestElevationMode.RoadRedProfileWithExplicitCrossSlope
                    crestElevationDefinition =
                        "Красный профиль дороги " & cone.RoadElevationModelReference &
                        "; вертикальное смещение " &
                        cone.RoadProfileVerticalOffset.ToString(
                        "0.###", System.Globalization.CultureInfo.InvariantCulture) &
                        " м, уклон слева " &
                        cone.NegativeOffsetGradientPermille.ToString(
                        "0.###", System.Globalization.CultureInfo.InvariantCulture) &
                        " ‰, справа " &
                        cone.PositiveOffsetGradientPermille.ToString(
                        "0.###", System.Globalization.CultureInfo.InvariantCulture) & " ‰"
                Case BridgeConeDesignCrestElevationMode.RoadDesignSurface
                    crestElevationDefinition =
                        "Проектная поверхность дороги " & cone.RoadElevationModelReference &
                        "; вертикальное смещение " &
                        cone.RoadProfileVerticalOffset.ToString(
                        "0.###", System.Globalization.CultureInfo.InvariantCulture) & " м"
                ' Covers the manual plane and any mode not listed above.
                Case Else
                    crestElevationDefinition = "Ручная плоскость; продольный уклон " &
                        cone.CrestLongitudinalGradientPermille.ToString(
                        "0.###", System.Globalization.CultureInfo.InvariantCulture) &
                        " ‰, поперечный " &
                        cone.CrestTransverseGradientPermille.ToString(
                        "0.###", System.Globalization.CultureInfo.InvariantCulture) & " ‰"
            End Select
        End If
        Dim result = New BridgeConeDesignElementProperties With {
            .Name = cone.Name,
            .EndPosition = cone.EndPosition,
            .SupportNumber = cone.SupportNumber,
            .ApproachLength = cone.ApproachLength,
            .CrestDefinition = crestDefinition,
            .FrontSlopeRatio = frontSlopeRatio,
            .LeftSlopeRatio = leftSlopeRatio,
            .RightSlopeRatio = rightSlopeRatio,
            .CrestElevation = crestElevation,
            .CrestElevationDefinition = crestElevationDefinition
        }
        ' Written as the lowest and highest Z joined by a dash. For example, Z values of 101.2 and
        ' 103.4567 give "101.2 — 103.457", rounded to at most three decimals.
        result.CrestElevationRange =
            z.Min().ToString("0.###", System.Globalization.CultureInfo.InvariantCulture) &
            " — " &
            z.Max().ToString("0.###", System.Globalization.CultureInfo.InvariantCulture)
        result.TierOverrides = TierSummary(cone)
        result.ProtectionLayers = ProtectionSummary(cone)
        result.Stairs = StairSummary(cone)
        result.ToeTerrainConformance =
            If(cone.ToeTerrainConformanceMode =
               BridgeConeToeTerrainConformanceMode.ExactTinFacets,
               "Точно по фасетам ЦМР",
               "По дискретной сетке")
        result.SupportSubtraction =
            If(cone.SupportSubtractionMode =
                BridgeConeSupportSubtractionMode.SupportedTerminalSupport,
               "Вычтена из внутреннего земляного тела, упора и рисбермы",
               "Не выполняется")
        Return result
    End Function

    ''' <summary>
    ''' Wraps an entity in a StructureElement under the cone-pillars bridge class. The part key sets
    ''' both the element id and the caption of the part.
    ''' </summary>
    Private Shared Function CreateData(
        bridgeId As String,
        cone As BridgeConeEndDesignParameters,
        classObject As StructureElement.classStructure,
        part As String,
        objectType As StructureElement.typeObject,
        description As String,
        entity As Topomatic.Dwg.Entities.DwgEntity,
        elevationPoints As IEnumerable(Of BridgeConeDesignPoint)) As StructureElement
        Dim properties = CreateElementProperties(cone, elevationPoints)
        ' Only the text after the first colon is captioned. "toe:left" passes "left". A key with
        ' no colon gives an IndexOf of -1, so Substring(0) passes the whole key.
        properties.Part = PartCaption(part.Substring(part.IndexOf(":"c) + 1))
        ' Serialised after Part is set, so the JSON in KeyParameter includes the part caption.
        Dim parameters = JObject.FromObject(properties)
        Return New StructureElement With {
            .Label = description,
            .ClassBridgeObject = StructureElement.classBridge.ConePillars,
            .ClassObject = classObject,
            .Name = objectType,
            .Description = description,
            .KeyParameter = parameters.ToString(Newtonsoft.Json.Formatting.None),
            .IdStructure = bridgeId,
            .IdElement = "cone-design:" & part,
            .DWGEntity = entity}
    End Function

    ''' <summary>
    ''' Returns Nothing for a null or empty list and leaves it to the caller to decide whether a
    ''' missing element is an error. More than one match throws. A single null entry throws
    ''' InvalidDataException. The caption is only used in the messages.
    ''' </summary>
    Friend Shared Function RequireUniqueSupportElement(items As List(Of StructureElement), caption As String) As StructureElement
        If items Is Nothing OrElse items.Count = 0 Then Return Nothing
        If items.Count > 1 Then Throw New InvalidOperationException("Найдено несколько элементов: " & caption & ".")
        If items(0) Is Nothing Then Throw New InvalidDataException("Элемент повреждён: " & caption & ".")
        Return items(0)
    End Function

    ''' <summary>
    ''' Builds the world frame of the terminal support. The origin is the midpoint of the nozzle
    ''' line. The transverse axis runs along the support axis line, turned so the left wing lies on
    ''' its negative side. The approach direction is that axis turned by +90°, then oriented away
    ''' from the adjacent support, or toward the far wing ends if there is no adjacent support. All
    ''' direction work is in plan; Z only enters through the origin.
    ''' </summary>
    Private Shared Function ResolveFrame(
        objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
        supportNumber As Integer,
        endPosition As BridgeConeDesignEndPosition) As BridgeConeWorldFrame
        ' The axis element is looked up without the uniqueness check used for the nozzle and
        ' wings. It is only required to be non-null and to carry an entity.
        Dim axisElement = Pillar.getAxisPillar(objects, supportNumber, False)
        Dim nozzleElement = RequireUniqueSupportElement(NozzlePillar.getAxis(objects, supportNumber, 0), "насадка крайней опоры №" & supportNumber.ToString())
        Dim leftElement = RequireUniqueSupportElement(HandPillar.getHandPillar(objects, supportNumber, Pillar.SidePillarElement.Left, 0), "левое откосное крыло крайней опоры №" & supportNumber.ToString())
        Dim rightElement = RequireUniqueSupportElement(HandPillar.getHandPillar(objects, supportNumber, Pillar.SidePillarElement.Right, 0), "правое откосное крыло крайней опоры №" & supportNumber.ToString())
        If axisElement Is Nothing OrElse axisElement.DWGEntity Is Nothing OrElse nozzleElement Is Nothing OrElse leftElement Is Nothing OrElse rightElement Is Nothing Then
            Throw New InvalidOperationException("Для крайней опоры №" & supportNumber.ToString() & " нужны насадка и оба откосных крыла.")
        End If
        Dim nozzle = nozzleElement.getNozzlePillar()
        Dim left = leftElement.getHandPillar()
        Dim right = rightElement.getHandPillar()
        If nozzle Is Nothing OrElse left Is Nothing OrElse right Is Nothing Then Throw New InvalidOperationException("Геометрия крайней опоры повреждена.")
        ' The rightPt1 and rightPt2 codes of the nozzle mark its line. ResolveNasadkaAttachment
        ' reads the same two points.
        Dim nozzleLeft = nozzle.getPointByCode("rightPt1", True)
        Dim nozzleRight = nozzle.getPointByCode("rightPt2", True)
        ' The two nozzle points must be at least 0.1 apart, otherwise the origin and the fallback
        ' axis direction would be meaningless.
        If (nozzleLeft.Pos - nozzleRight.Pos).Length < 0.1 Then Throw New InvalidOperationException("Линия насадки крайней опоры имеет нулевую длину.")
        Dim origin = New Vector3D((nozzleLeft.X + nozzleRight.X) * 0.5, (nozzleLeft.Y + nozzleRight.Y) * 0.5, (nozzleLeft.Z + nozzleRight.Z) * 0.5)
        ' On both wings, leftPt1 is treated as the near end at the support and leftPt2 as the far
        ' end toward the approach. The boundary helpers rely on the same reading.
        Dim leftTop1 = WingPoint(left, "leftPt1")
        Dim leftTop2 = WingPoint(left, "leftPt2")
        Dim rightTop1 = WingPoint(right, "leftPt1")
        Dim rightTop2 = WingPoint(right, "leftPt2")
        ' The axis direction comes from the axis line when it is a DwgLine. Otherwise it comes
        ' from the nozzle line.
        Dim axisLine = TryCast(axisElement.DWGEntity, DwgLine)
        Dim axisDx As Double
        Dim axisDy As Double
        If axisLine IsNot Nothing Then
            axisDx = axisLine.EndPoint.X - axisLine.StartPoint.X
            axisDy = axisLine.EndPoint.Y - axisLine.StartPoint.Y
        Else
            axisDx = nozzleRight.X - nozzleLeft.X
            axisDy = nozzleRight.Y - nozzleLeft.Y
        End If
        ' Must run before the projections below, so that they give plan distances along a unit
        ' axis.
        Normalize(axisDx, axisDy, "Не удалось определить поперечное направление крайней опоры.")
        Dim leftCenterX = (leftTop1.X + leftTop2.X) * 0.5
        Dim leftCenterY = (leftTop1.Y + leftTop2.Y) * 0.5
        Dim rightCenterX = (rightTop1.X + rightTop2.X) * 0.5
        Dim rightCenterY = (rightTop1.Y + rightTop2.Y) * 0.5
        ' Signed offsets of each wing's midpoint along the axis. Example: with origin (0,0), axis
        ' (1,0) and wing centres (-3,5) and (4,5), the offsets are -3 and 4. With axis (-1,0) they
        ' are 3 and -4, and the flip below runs.
        Dim leftProjection = (leftCenterX - origin.X) * axisDx + (leftCenterY - origin.Y) * axisDy
        Dim rightProjection = (rightCenterX - origin.X) * axisDx + (rightCenterY - origin.Y) * axisDy
        ' After this step leftProjection is never greater than rightProjection, which fixes the
        ' side of the axis that counts as left.
        If leftProjection > rightProjection Then
            axisDx = -axisDx
            axisDy = -axisDy
            leftProjection = -leftProjection
            rightProjection = -rightProjection
        End If
        ' Turning the axis (dx, dy) by +90° gives (-dy, dx). An axis of (1,0) gives an approach of
        ' (0,1). Only the sign is settled below.
        Dim approachX = -axisDy
        Dim approachY = axisDx
        Dim adjacentSupportCenter = ResolveAdjacentSupportCenter(objects, supportNumber, endPosition)
        If adjacentSupportCenter IsNot Nothing Then
            ' This vector runs from the neighbouring support to this one. An approach that points
            ' against it would head back into the span, so it is flipped.
            Dim toAdjacentX = origin.X - adjacentSupportCenter.Value.X
            Dim toAdjacentY = origin.Y - adjacentSupportCenter.Value.Y
            If toAdjacentX * approachX + toAdjacentY * approachY < 0.0R Then
                approachX = -approachX
                approachY = -approachY
            End If
        Else
            ' With no usable neighbour, the approach is pointed toward the midpoint of the two far
            ' wing ends.
            Dim approachCenterX = (leftTop2.X + rightTop2.X) * 0.5
            Dim approachCenterY = (leftTop2.Y + rightTop2.Y) * 0.5
            Dim fallbackApproachX = approachCenterX - origin.X
            Dim fallbackApproachY = approachCenterY - origin.Y
            If fallbackApproachX * approachX + fallbackApproachY * approachY < 0.0R Then
                approachX = -approachX
                approachY = -approachY
            End If
        End If
        ' The midpoint of the far wing ends may lie at most 0.1 behind the origin along the
        ' approach. The check can only fail when the neighbouring support set the direction,
        ' because the fallback branch already points the approach at this same midpoint.
        If ((leftTop2.X + rightTop2.X) * 0.5 - origin.X) * approachX +
           ((leftTop2.Y + rightTop2.Y) * 0.5 - origin.Y) * approachY < -0.1 Then
            Throw New InvalidOperationException("Направление откосных крыльев не согласовано с положением крайней опоры.")
        End If
        ' Passes the wing offsets along the axis as unsigned distances. For the -3 and 4 example
        ' this gives 3 and 4.
        Return New BridgeConeWorldFrame(
            origin,
            approachX, approachY,
            axisDx, axisDy,
            Math.Abs(leftProjection), Math.Abs(rightProjection))
    End Function

    ''' <summary>
    ''' Turns the two top points of the nozzle line into frame-local points. Any NaN or infinite
    ''' coordinate throws. The pair is ordered by local Y so the point with the smaller Y comes
    ''' first: local Ys of 2.1 and -1.8 are passed as (-1.8 point, 2.1 point).
    ''' </summary>
    Friend Shared Function CreateNasadkaAttachment(
        frame As BridgeConeWorldFrame,
        firstTop As Vector3D,
        secondTop As Vector3D) As BridgeConeNasadkaAttachment
        If frame Is Nothing Then Throw New ArgumentNullException(NameOf(frame))
        If Not IsFinite(firstTop.X) OrElse Not IsFinite(firstTop.Y) OrElse Not IsFinite(firstTop.Z) OrElse Not IsFinite(secondTop.X) OrElse Not IsFinite(secondTop.Y) OrElse Not IsFinite(secondTop.Z) Then
            Throw New InvalidOperationException("Линия фактического верха насадки содержит недопустимые координаты.")
        End If
        Dim first = frame.ToLocal(firstTop)
        Dim second = frame.ToLocal(secondTop)
        Return If(first.Y <= second.Y,
                  New BridgeConeNasadkaAttachment(first, second),
                  New BridgeConeNasadkaAttachment(second, first))
    End Function

    ''' <summary>
    ''' Unlike ResolveFrame, this treats a missing nozzle as the only failure. It reads the same
    ''' rightPt1 and rightPt2 points, so the attachment lies on the line whose midpoint is the frame
    ''' origin.
    ''' </summary>
    Private Shared Function ResolveNasadkaAttachment(
        objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
        supportNumber As Integer,
        frame As BridgeConeWorldFrame) As BridgeConeNasadkaAttachment
        Dim nozzleElement = RequireUniqueSupportElement(
            NozzlePillar.getAxis(objects, supportNumber, 0),
            "насадка крайней опоры №" & supportNumber.ToString())
        Dim nozzle = If(nozzleElement Is Nothing, Nothing, nozzleElement.getNozzlePillar())
        If nozzle Is Nothing Then
            Throw New InvalidOperationException("Для сопряжения конуса нужна насадка крайней опоры №" & supportNumber.ToString() & ".")
        End If
        Return CreateNasadkaAttachment(frame,
                                       nozzle.getPointByCode("rightPt1", True),
                                       nozzle.getPointByCode("rightPt2", True))
    End Function

    ''' <summary>
    ''' Dispatches to one of four geometry builders. Standard cones use the attached builder with
    ''' zero protection when the nozzle connection is enabled, and the plain standard builder
    ''' otherwise. Both standard builders ignore crestBoundary and crestElevationSampler. A
    ''' non-standard cone uses the attached builder when a crest path or the nozzle connection is
    ''' enabled, and the free builder otherwise.
    ''' </summary>
    Friend Shared Function BuildLocalGeometry(
        parameters As BridgeConeDesignParameters,
        cone As BridgeConeEndDesignParameters,
        attachment As BridgeConeNasadkaAttachment,
        terrain As BridgeConeTerrainSampler,
        terrainProfile As BridgeConeTerrainProfileSampler,
        crestBoundary As BridgeConeDesignCrestBoundary,
        crestElevationSampler As BridgeConeTerrainSampler) As BridgeConeDesignGeometryResult
        If parameters Is Nothing Then Throw New ArgumentNullException(NameOf(parameters))
        If cone Is Nothing Then Throw New ArgumentNullException(NameOf(cone))
        If BridgeConeDesignGeometry.UsesStandardGeometry(cone) Then
            Return If(cone.NasadkaConnection IsNot Nothing AndAlso
                       cone.NasadkaConnection.Enabled,
                BridgeConeDesignGeometry.BuildStandardAttachedZeroProtection(
                cone,
                BridgeConeDesignGeometry.CreateStandardReference(cone.StandardReference),
                attachment,
                parameters.BoundaryStep,
                parameters.RadialSegmentCount,
                parameters.MaxRayLength,
                parameters.DaylightTolerance,
                terrain,
                terrainProfile),
                      BridgeConeDesignGeometry.BuildStandard(
                cone,
                BridgeConeDesignGeometry.CreateStandardReference(cone.StandardReference),
                parameters.BoundaryStep,
                parameters.RadialSegmentCount,
                parameters.MaxRayLength,
                parameters.DaylightTolerance,
                terrain,
                terrainProfile))
        End If
        ' In VB, AndAlso binds tighter than OrElse, so this reads: crest path enabled, or else
        ' (connection present and enabled).
        If BridgeConeCrestPathGeometry.IsEnabled(cone) OrElse
           cone.NasadkaConnection IsNot Nothing AndAlso cone.NasadkaConnection.Enabled Then
            Return BridgeConeDesignGeometry.BuildAttached(
                cone,
                attachment,
                parameters.BoundaryStep,
                parameters.RadialSegmentCount,
                parameters.MaxRayLength,
                parameters.DaylightTolerance,
                terrain, terrainProfile,
                crestBoundary, crestElevationSampler)
        End If
        Return BridgeConeDesignGeometry.Build(
            cone, parameters.BoundaryStep, parameters.RadialSegmentCount,
            parameters.MaxRayLength, parameters.DaylightTolerance, terrain, terrainProfile,
            crestBoundary, crestElevationSampler)
    End Function

    ''' <summary>
    ''' Default nozzle connection: enabled, a 0.2 finished drop, a shelf as wide as the abutment
    ''' berm and with no crossfall. Each taper length is the plan length of that wing, capped at 2.
    ''' A 1.5 wing gives 1.5 and a 3.4 wing gives 2.
    ''' </summary>
    Friend Shared Function CreateDefaultNasadkaConnection(
        cone As BridgeConeEndDesignParameters,
        boundary As BridgeConeDesignCrestBoundary) As BridgeConeNasadkaConnectionParameters
        If cone Is Nothing Then Throw New ArgumentNullException(NameOf(cone))
        If boundary Is Nothing Then Throw New ArgumentNullException(NameOf(boundary))
        Return New BridgeConeNasadkaConnectionParameters With {
            .Enabled = True,
            .FinishedDrop = 0.2,
            .ShelfWidth = cone.AbutmentBermWidth,
            .ShelfCrossfallPermille = 0.0R,
            .LeftTaperLength =
            Math.Min(2.0R,
                     Distance2D(boundary.NearLeft, boundary.FarLeft)),
            .RightTaperLength =
            Math.Min(2.0R,
                     Distance2D(boundary.NearRight, boundary.FarRight))}
    End Function

    ''' <summary>
    ''' The Start end takes the lowest support number found on the axis pillars and the End end
    ''' takes the highest. With no numbered axis pillars, it falls back to 1 or ProletCount + 1, so
    ''' three spans give support 4. The bridge is only read in that fallback.
    ''' </summary>
    Private Shared Function ResolveTerminalSupportNumber(
        objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
        bridge As Bridges,
        endPosition As BridgeConeDesignEndPosition) As Integer
        Dim numbers = SupportNumbers(objects)
        If numbers.Count > 0 Then
            Return If(endPosition = BridgeConeDesignEndPosition.Start,
                      numbers.First(),
                      numbers.Last())
        End If
        Return If(endPosition = BridgeConeDesignEndPosition.Start,
                  1,
                  bridge.ProletCount + 1)
    End Function

    ''' <summary>
    ''' Returns the distinct positive support numbers of the axis pillars in ascending order. The
    ''' list is empty when the dictionary, the axis-pillar key or its list is missing. Null elements
    ''' and pillars without a positive number are skipped.
    ''' </summary>
    Private Shared Function SupportNumbers(
        objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement))) As List(Of Integer)
        Dim numbers As New List(Of Integer)()
        If objects Is Nothing OrElse Not objects.ContainsKey(StructureElement.typeObject.axisPillar) OrElse objects(StructureElement.typeObject.axisPillar) Is Nothing Then Return numbers
        For Each element In objects(StructureElement.typeObject.axisPillar)
            Dim supportPillar = If(element Is Nothing, Nothing, element.getPillar())
            If supportPillar IsNot Nothing AndAlso supportPillar.Number > 0 Then numbers.Add(supportPillar.Number)
        Next
        Return numbers.Distinct().OrderBy(Function(number) number).ToList()
    End Function

    ''' <summary>
    ''' Finds the plan centre of the support next to this one toward the bridge interior: the next
    ''' number for the Start end and the previous one for the End end. With [1,2,3,4], support 1 at
    ''' Start gives support 2 and support 4 at End gives support 3. Returns Nothing when the support
    ''' is not listed, when it has no neighbour on that side, or when the neighbour's axis is not a
    ''' DwgLine.
    ''' </summary>
    Private Shared Function ResolveAdjacentSupportCenter(
        objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
        supportNumber As Integer,
        endPosition As BridgeConeDesignEndPosition) As Vector3D?
        Dim numbers = SupportNumbers(objects)
        Dim currentIndex = numbers.IndexOf(supportNumber)
        If currentIndex < 0 Then Return Nothing

        Dim adjacentIndex =
            If(endPosition = BridgeConeDesignEndPosition.Start,
               currentIndex + 1,
               currentIndex - 1)
        If adjacentIndex < 0 OrElse adjacentIndex >= numbers.Count Then Return Nothing

        Dim axisElement = Pillar.getAxisPillar(objects, numbers(adjacentIndex), False)
        Dim axisLine = If(axisElement Is Nothing,
                          Nothing,
                          TryCast(axisElement.DWGEntity, DwgLine))
        If axisLine Is Nothing Then Return Nothing

        ' The midpoint of the neighbour's axis line stands for its centre. ResolveFrame only uses
        ' its X and Y.
        Return New Vector3D(
            (axisLine.StartPoint.X + axisLine.EndPoint.X) * 0.5,
            (axisLine.StartPoint.Y + axisLine.EndPoint.Y) * 0.5,
            (axisLine.StartPoint.Z + axisLine.EndPoint.Z) * 0.5)
    End Function

    ''' <summary>
    ''' Only checks that the wing has a point list with at least one point. Finding the code is left
    ''' to getPointByCode.
    ''' </summary>
    Private Shared Function WingPoint(hand As HandPillar, code As String) As Vector3D
        If hand Is Nothing OrElse hand._elementBridgePoint Is Nothing OrElse hand._elementBridgePoint.ListPointModel.Count = 0 Then Throw New InvalidOperationException("Точки откосного крыла отсутствуют.")
        Return hand.getPointByCode(code)
    End Function

    ''' <summary>
    ''' Stricter than WingPoint. The code must occur exactly once among the stored points, and its
    ''' coordinates must be finite. The raw stored X, Y and Z are returned.
    ''' </summary>
    Private Shared Function WingTopPoint(hand As HandPillar, code As String) As Vector3D
        If hand Is Nothing OrElse hand._elementBridgePoint Is Nothing OrElse hand._elementBridgePoint.ListPointModel Is Nothing Then
            Throw New InvalidOperationException("Точки верха откосного крыла отсутствуют.")
        End If
        Dim matches = hand._elementBridgePoint.ListPointModel.Values.Where(Function(candidate) CStr(candidate.Code) = code).ToList()
        If matches.Count <> 1 Then Throw New InvalidOperationException("Точка верха откосного крыла «" & code & "» должна быть задана ровно один раз.")
        Dim point = matches(0)
        If Not IsFinite(point.X) OrElse Not IsFinite(point.Y) OrElse Not IsFinite(point.Z) Then
            Throw New InvalidOperationException("Точка верха откосного крыла «" & code & "» содержит недопустимые координаты.")
        End If
        Return New Vector3D(point.X, point.Y, point.Z)
    End Function

    ''' <summary>
    ''' The support-wing-top elevation mode takes the outline from the wing top points. Every other
    ''' mode uses the plain wing points.
    ''' </summary>
    Private Shared Function ResolveSelectedCrestBoundary(
        objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
        supportNumber As Integer,
        frame As BridgeConeWorldFrame,
        elevationMode As BridgeConeDesignCrestElevationMode) As BridgeConeDesignCrestBoundary
        If elevationMode = BridgeConeDesignCrestElevationMode.SupportWingTop Then
            Return ResolveSupportWingTopBoundary(objects, supportNumber, frame)
        End If
        Return ResolveSupportCrestBoundary(objects, supportNumber, frame)
    End Function

    ''' <summary>
    ''' Builds the crest outline from the wing ends in frame-local coordinates. Each wing's far end
    ''' must lie more than 0.001 further along local X than its near end. The corners are passed in
    ''' the order near-left, far-left, far-right, near-right, which walks around the outline.
    ''' </summary>
    Private Shared Function ResolveSupportCrestBoundary(
        objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
        supportNumber As Integer,
        frame As BridgeConeWorldFrame) As BridgeConeDesignCrestBoundary
        Dim leftElement = RequireUniqueSupportElement(
            HandPillar.getHandPillar(objects, supportNumber, Pillar.SidePillarElement.Left, 0),
            "левое откосное крыло крайней опоры №" & supportNumber.ToString())
        Dim rightElement = RequireUniqueSupportElement(
            HandPillar.getHandPillar(objects, supportNumber, Pillar.SidePillarElement.Right, 0),
            "правое откосное крыло крайней опоры №" & supportNumber.ToString())
        Dim left = If(leftElement Is Nothing, Nothing, leftElement.getHandPillar())
        Dim right = If(rightElement Is Nothing, Nothing, rightElement.getHandPillar())
        If left Is Nothing OrElse right Is Nothing Then Throw New InvalidOperationException("Для построения по контуру нужны оба откосных крыла крайней опоры №" & supportNumber.ToString() & ".")

        Dim nearLeft = frame.ToLocal(WingPoint(left, "leftPt1"))
        Dim farLeft = frame.ToLocal(WingPoint(left, "leftPt2"))
        Dim nearRight = frame.ToLocal(WingPoint(right, "leftPt1"))
        Dim farRight = frame.ToLocal(WingPoint(right, "leftPt2"))
        If farLeft.X <= nearLeft.X + 0.001 OrElse farRight.X <= nearRight.X + 0.001 Then Throw New InvalidOperationException("Контур откосных крыльев не направлен от крайней опоры к подходу.")
        Return New BridgeConeDesignCrestBoundary(nearLeft, farLeft, farRight, nearRight)
    End Function

    ''' <summary>
    ''' Same outline and X-order check as ResolveSupportCrestBoundary. It reads the points through
    ''' WingTopPoint, so a duplicated, missing or non-finite code throws instead of being resolved
    ''' by getPointByCode.
    ''' </summary>
    Private Shared Function ResolveSupportWingTopBoundary(
        objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
        supportNumber As Integer,
        frame As BridgeConeWorldFrame) As BridgeConeDesignCrestBoundary
        Dim leftElement = RequireUniqueSupportElement(
            HandPillar.getHandPillar(
                objects, supportNumber, Pillar.SidePillarElement.Left, 0),
            "левое откосное крыло крайней опоры №" & supportNumber.ToString())
        Dim rightElement = RequireUniqueSupportElement(
            HandPillar.getHandPillar(
                objects, supportNumber, Pillar.SidePillarElement.Right, 0),
            "правое откосное крыло крайней опоры №" & supportNumber.ToString())
        Dim left = If(leftElement Is Nothing, Nothing, leftElement.getHandPillar())
        Dim right = If(rightElement Is Nothing, Nothing, rightElement.getHandPillar())
        If left Is Nothing OrElse right Is Nothing Then
            Throw New InvalidOperationException("Для отметок по верху нужны оба откосных крыла крайней опоры №" & supportNumber.ToString() & ".")
        End If

        Dim nearLeft = frame.ToLocal(WingTopPoint(left, "leftPt1"))
        Dim farLeft = frame.ToLocal(WingTopPoint(left, "leftPt2"))
        Dim nearRight = frame.ToLocal(WingTopPoint(right, "leftPt1"))
        Dim farRight = frame.ToLocal(WingTopPoint(right, "leftPt2"))
        If farLeft.X <= nearLeft.X + 0.001 OrElse farRight.X <= nearRight.X + 0.001 Then
            Throw New InvalidOperationException("Контур верха откосных крыльев не направлен от крайней опоры к подходу.")
        End If

        Return New BridgeConeDesignCrestBoundary(nearLeft, farLeft, farRight, nearRight)
    End Function

    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    ''' <summary>
    ''' Writes the outline back into the cone's size parameters. The approach length is the mean
    ''' plan length of the two wings, at least 0.01. Each crest width is the |Y| of the near corner.
    ''' Each widening is how much the far corner's |Y| exceeds that width, never below 0. A near Y
    ''' of 4 and a far Y of 5.5 give a width of 4 and a widening of 1.5; a far Y of 3.5 gives 0.
    ''' </summary>
    Private Shared Sub ApplyBoundaryDimensions(cone As BridgeConeEndDesignParameters, boundary As BridgeConeDesignCrestBoundary)
        cone.ApproachLength = Math.Max(0.01, (Distance2D(boundary.NearLeft, boundary.FarLeft) + Distance2D(boundary.NearRight, boundary.FarRight)) * 0.5)
        cone.LeftCrestWidth = Math.Max(0.01, Math.Abs(boundary.NearLeft.Y))
        cone.RightCrestWidth = Math.Max(0.01, Math.Abs(boundary.NearRight.Y))
        cone.LeftApproachWidening = Math.Max(0.0, Math.Abs(boundary.FarLeft.Y) - cone.LeftCrestWidth)
        cone.RightApproachWidening = Math.Max(0.0, Math.Abs(boundary.FarRight.Y) - cone.RightCrestWidth)
    End Sub

    ''' <summary>
    ''' Plan distance only; Z is ignored.
    ''' </summary>
    Private Shared Function Distance2D(first As BridgeConeDesignPoint, second As BridgeConeDesignPoint) As Double
        Dim dx = second.X - first.X
        Dim dy = second.Y - first.Y
        Return Math.Sqrt(dx * dx + dy * dy)
    End Function

    ''' <summary>
    ''' Scales the pair in place to unit length. A length below 1e-6 throws with the caller's
    ''' message instead of dividing by almost zero.
    ''' </summary>
    Private Shared Sub Normalize(ByRef x As Double, ByRef y As Double, message As String)
        Dim length = Math.Sqrt(x * x + y * y)
        If length < 0.000001 Then Throw New InvalidOperationException(message)
        x /= length
        y /= length
    End Sub

    ''' <summary>
    ''' Same as Normalize but in 3D, with a smaller 1e-9 length threshold.
    ''' </summary>
    Private Shared Sub Normalize3D(ByRef x As Double, ByRef y As Double, ByRef z As Double, message As String)
        Dim length = Math.Sqrt(x * x + y * y + z * z)
        If length < 0.000000001 Then Throw New InvalidOperationException(message)
        x /= length
        y /= length
        z /= length
    End Sub
End Class
