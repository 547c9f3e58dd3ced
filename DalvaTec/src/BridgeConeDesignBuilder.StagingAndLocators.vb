' Turns a bridge-cone end design that was solved in a local frame into world-space output: 3D
' breakline polylines, one plan entity carrying stair, road-transition and side-extension
' locators, and staged entities for earthwork, protection layers, toe, riprap and stairs.
' StageGeometry drives the process. It sends each local line or grid through the
' BridgeConeWorldGeometry transforms, calls the normalization and locator helpers below, and
' appends to the staged and breaklines lists that the caller passes in. Every staged key starts
' with "start" or "finish", taken from the cone's end position, so the two ends of a bridge never
' share a key. EnsurePlanLayer supplies the layer that StageGeometry expects as planLayer.
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg

Partial Public NotInheritable Class BridgeConeDesignBuilder

    ''' <summary>
    ''' Results are only appended to staged and breaklines. Neither list is cleared, so entries from
    ''' earlier calls stay in place. The local crest is passed as the elevation points of every
    ''' staged element, including the stair elements staged through StageStairs.
    ''' </summary>
    Private Shared Sub StageGeometry(bridgeId As String, geometry As BridgeConeWorldGeometry, sourceFingerprint As String, planLayer As DwgLayer, staged As List(Of StagedElement), breaklines As List(Of Topomatic.Dwg.Entities.DwgPolyline3D))
        Dim cone = geometry.Local.Parameters
        Dim crest = geometry.Local.Crest
        ' The Start end position maps to "start" and the left cone class. Every other end position
        ' maps to "finish" and the right cone class.
        Dim endKey = If(cone.EndPosition = BridgeConeDesignEndPosition.Start, "start", "finish")
        Dim classObject = If(cone.EndPosition = BridgeConeDesignEndPosition.Start, StructureElement.classStructure.bridgeConeLeft, StructureElement.classStructure.bridgeConeRight)
        ' Breaklines are collected in a fixed order: crest, daylight, tier lines, berm lines, the
        ' finished-shelf edge, then the road-transition lines.
        Dim lines As New List(Of KeyValuePair(Of String, List(Of Vector3D))) From {
            New KeyValuePair(Of String, List(Of Vector3D))("crest", geometry.TransformLine(geometry.Local.Crest)),
            New KeyValuePair(Of String, List(Of Vector3D))("daylight", geometry.TransformLine(geometry.Local.Daylight))}
        ' Indices are formatted with the invariant culture, so tags such as "tier-near:0" do not
        ' depend on the user's locale.
        For index = 0 To geometry.Local.TierBreaklines.Count - 1
            lines.Add(New KeyValuePair(Of String, List(Of Vector3D))("tier-near:" + index.ToString(CultureInfo.InvariantCulture), geometry.TransformLine(geometry.Local.TierBreaklines(index))))
        Next

        For index = 0 To geometry.Local.BermBreaklines.Count - 1
            lines.Add(New KeyValuePair(Of String, List(Of Vector3D))("berm-far:" + index.ToString(CultureInfo.InvariantCulture), geometry.TransformLine(geometry.Local.BermBreaklines(index))))
        Next

        ' Finished-shelf fragments take precedence. The single outer polyline is used only when
        ' there are no fragments, so the shelf edge is never added twice.
        If geometry.Local.FinishedShelfOuterFragments IsNot Nothing AndAlso geometry.Local.FinishedShelfOuterFragments.Count > 0 Then
            For index = 0 To geometry.Local.FinishedShelfOuterFragments.Count - 1
                lines.Add(New KeyValuePair(Of String, List(Of Vector3D))("finished-shelf-outer:" + index.ToString(CultureInfo.InvariantCulture), geometry.TransformLine(geometry.Local.FinishedShelfOuterFragments(index))))
            Next

        ElseIf geometry.Local.FinishedShelfOuter IsNot Nothing AndAlso geometry.Local.FinishedShelfOuter.Count > 0 Then
            lines.Add(New KeyValuePair(Of String, List(Of Vector3D))("finished-shelf-outer", geometry.TransformLine(geometry.Local.FinishedShelfOuter)))
        End If

        ' These four lines are added whenever a road transition exists, even when its guides later
        ' fail the usability check before the road-transition locators are set.
        If geometry.Local.RoadTransition IsNot Nothing Then
            lines.Add(New KeyValuePair(Of String, List(Of Vector3D))("road-transition:left-guide", geometry.TransformLine(geometry.Local.RoadTransition.ActiveLeftGuide)))
            lines.Add(New KeyValuePair(Of String, List(Of Vector3D))("road-transition:right-guide", geometry.TransformLine(geometry.Local.RoadTransition.ActiveRightGuide)))
            lines.Add(New KeyValuePair(Of String, List(Of Vector3D))("road-transition:target", geometry.TransformLine(geometry.Local.RoadTransition.EffectiveTargetSection)))
            lines.Add(New KeyValuePair(Of String, List(Of Vector3D))("road-transition:boundary", geometry.TransformLine(geometry.Local.RoadTransition.OuterBoundary)))
        End If

        For Each entry In lines
            ' Each collected line becomes exactly one 3D polyline, in the order built above.
            breaklines.Add(CreatePolyline(entry.Value, False))
        Next

        ' The plan is built from the local geometry and then moved into world coordinates.
        ' TransformPlanLine keeps only X and Y after the full 3D frame transform.
        Dim planGeometry = BridgeConePlanGeometry.Build(geometry.Local)
        Dim outline = TransformPlanLine(geometry, planGeometry.Outline)
        Dim detailLines = planGeometry.DetailLines.Select(Function(line) TransformPlanLine(geometry, line)).ToList()
        Dim planEntity = New BridgeConePlanEntity() With {
            .Layer = planLayer
        }
        planEntity.SetGeometry(outline, detailLines)

        ' Locators are created only for stairs that have a designed resolved profile. StageStairs
        ' still stages the components of every stair, including those without such a profile.
        Dim stairLocators As New List(Of BridgeConePlanStairLocator)()
        Dim stairMergedCrest As List(Of Vector2D) = Nothing
        For Each stairGeometry In geometry.Local.StairGeometries.Where(Function(value) value.DesignedResolvedProfile IsNot Nothing)
            ' Single throws unless exactly one parameter entry has this stair Id under ordinal
            ' comparison, so a missing or duplicated stair Id aborts staging.
            Dim stairParameters = cone.Stairs.Single(Function(item) String.Equals(item.Id, stairGeometry.StairId, StringComparison.Ordinal))
            Dim profile = stairGeometry.DesignedResolvedProfile
            ' The anchor is placed at the upper walking elevation and the end at the end walking
            ' elevation. Only the X/Y of the world results go into the locator.
            Dim anchorWorld = geometry.Frame.ToWorld(profile.Anchor.X, profile.Anchor.Y, profile.UpperWalkingElevation)
            Dim endWorld = geometry.Frame.ToWorld(profile.EndPoint.X, profile.EndPoint.Y, profile.EndWalkingElevation)
            Dim anchorMode = stairParameters.DesignedProfile.AnchorMode
            stairLocators.Add(New BridgeConePlanStairLocator(
                stairGeometry.StairId,
                stairGeometry.Name,
                New Vector2D(anchorWorld.X, anchorWorld.Y),
                New Vector2D(endWorld.X, endWorld.Y),
                anchorMode))
            ' Every stair in merge mode must point at the same full crest. The first one fixes it,
            ' and each later one is normalized, transformed and compared exactly; any difference
            ' throws InvalidDataException.
            If anchorMode = BridgeConeStairAnchorMode.MergeCrestWithPreviousComponent Then
                Dim mergedCrest = TransformPlanLine(geometry, NormalizeStairFinishedCrest(profile.CrestPath))
                If stairMergedCrest Is Nothing Then
                    stairMergedCrest = mergedCrest
                ElseIf Not SamePlanLine(stairMergedCrest, mergedCrest) Then
                    Throw New InvalidDataException("Лестницы конуса ссылаются на разные полные бровки.")
                End If
            End If
        Next

        ' When no stair merges, an empty array is passed. The TryCast gives both branches of If
        ' the common type IEnumerable(Of Vector2D).
        planEntity.SetStairLocators(
            cone.Id,
            sourceFingerprint,
            stairLocators,
            If(stairMergedCrest Is Nothing, TryCast(Array.Empty(Of Vector2D)(), IEnumerable(Of Vector2D)), stairMergedCrest))
        ' Road-transition locators are set only when both the left and right guides are usable.
        ' Otherwise the plan entity gets none, although the road breaklines and road earthwork are
        ' still staged.
        If CanStageRoadTransitionLocators(geometry.Local.RoadTransition) Then
            Dim roadTransition = geometry.Local.RoadTransition
            planEntity.SetRoadTransitionLocators(
                cone.Id,
                sourceFingerprint,
                {
                    CreateRoadTransitionLocator(geometry, BridgeConeRoadTransitionGuideSide.Left, roadTransition.ActiveLeftGuide, roadTransition.FullLeftGuide),
                    CreateRoadTransitionLocator(geometry, BridgeConeRoadTransitionGuideSide.Right, roadTransition.ActiveRightGuide, roadTransition.FullRightGuide)})
        End If
        ' Unlike the road transition, side-extension locators are set whenever the extension
        ' exists, with no guide check.
        If geometry.Local.StandardSideExtension IsNot Nothing Then
            Dim sideExtension = geometry.Local.StandardSideExtension
            planEntity.SetStandardSideExtensionLocators(
                cone.Id,
                sourceFingerprint,
                {
                    CreateStandardSideExtensionLocator(geometry, BridgeConeStandardSideExtensionSide.Left, sideExtension.LeftActiveGuide, sideExtension.LeftFullGuide),
                    CreateStandardSideExtensionLocator(geometry, BridgeConeStandardSideExtensionSide.Right, sideExtension.RightActiveGuide, sideExtension.RightFullGuide)})
        End If

        ' The plan is staged under the key "<end>:plan", with the crest as its elevation points.
        staged.Add(New StagedElement(CreateData(bridgeId, cone, classObject, endKey + ":plan", StructureElement.typeObject.bridgeConeDesignPlan, Caption(cone) + " · план", planEntity, crest), 8))

        ' The slope earthwork is always staged. The transformed design grid and ground grid are
        ' passed to CreateGridEntity as its two surfaces.
        Dim decoratedEarthwork = geometry.TransformGrid(geometry.Local.DesignGrid)
        Dim decoratedGround = geometry.TransformGrid(geometry.Local.GroundGrid)
        Dim earthwork = BridgeConeDesignMaterialFactory.CreateGridEntity(Caption(cone) + " · земляное тело", decoratedEarthwork, decoratedGround, EarthBodyColor)
        staged.Add(New StagedElement(CreateData(bridgeId, cone, classObject, endKey + ":earthwork:slope", StructureElement.typeObject.bridgeConeDesignEarthworkModel, Caption(cone) + " · откосное земляное тело", earthwork, crest), 32))

        Dim coreDecoratedGrid = geometry.TransformGrid(geometry.Local.CoreDesignGrid)
        Dim coreDecoratedGround = geometry.TransformGrid(geometry.Local.CoreGroundGrid)
        Dim coreWorldKey = endKey + ":earthwork:core"
        ' A snapshot part found for the core key replaces the grid-based construction. A part with
        ' no shells suppresses the core element entirely.
        Dim coreSnapshotPart = FindSnapshotPart(geometry, coreWorldKey)
        Dim hasTransition = geometry.Local.RoadTransition IsNot Nothing
        ' The volume is computed from the untransformed local grids. The core is staged only when
        ' IsOmittedCoreVolume rejects omission and either there is no snapshot part or the part
        ' has at least one shell.
        Dim coreVolume = CalculateVerticalGridVolume(geometry.Local.CoreDesignGrid, geometry.Local.CoreGroundGrid)
        If Not IsOmittedCoreVolume(geometry.Local, coreVolume) AndAlso (coreSnapshotPart Is Nothing OrElse coreSnapshotPart.Shells.Count > 0) Then
            Dim coreCaption = Caption(cone) + " · внутреннее земляное тело"
            ' The entity is chosen as follows. With a snapshot part, shells are used through the
            ' support-subtracted factory. Without a snapshot but with a road transition, a grid
            ' entity is built. Without either, a validated solid is built from the two transformed
            ' grids.
            Dim coreEntity = If(coreSnapshotPart Is Nothing, If(hasTransition, BridgeConeDesignMaterialFactory.CreateGridEntity(coreCaption, coreDecoratedGrid, coreDecoratedGround, EarthBodyColor), BridgeDeckBuilder.CreateValidatedSolidFromGrids(coreCaption, coreDecoratedGrid, coreDecoratedGround)), BridgeConeSupportSubtractedMaterialFactory.CreateEntity(coreCaption, geometry, coreSnapshotPart.Shells, EarthBodyColor))
            Dim coreSolid = TryCast(coreEntity.Element, Topomatic.Visualization.StaticSolidElement)
            ' Only a StaticSolidElement is recoloured to the earth body colour; any other element
            ' keeps what its factory assigned.
            If coreSolid IsNot Nothing Then
                coreSolid.Color = EarthBodyColor
            End If
            staged.Add(New StagedElement(CreateData(bridgeId, cone, classObject, coreWorldKey, StructureElement.typeObject.bridgeConeDesignEarthworkModel, coreCaption, coreEntity, crest), 32))
        End If
        ' The road-transition earthwork is staged under its own key, separate from the core,
        ' whenever a transition exists, regardless of the locator check above.
        If geometry.Local.RoadTransition IsNot Nothing Then
            Dim roadCaption = Caption(cone) + " · дорожное сопряжение"
            Dim decoratedRoadGrid = geometry.TransformGrid(geometry.Local.RoadTransition.DesignGrid)
            Dim decoratedRoadGround = geometry.TransformGrid(geometry.Local.RoadTransition.GroundGrid)
            Dim roadEntity = BridgeConeDesignMaterialFactory.CreateGridEntity(roadCaption, decoratedRoadGrid, decoratedRoadGround, EarthBodyColor)
            staged.Add(New StagedElement(CreateData(bridgeId, cone, classObject, endKey + ":earthwork:road-transition", StructureElement.typeObject.bridgeConeDesignEarthworkModel, roadCaption, roadEntity, crest), 32))
        End If

        ' Parameters and geometry are paired by index, so LayerGeometries must hold an entry for
        ' every protection layer. Mod binds tighter than +, so the last argument is 3 + (index Mod
        ' 4): indices 0 to 3 give 3 to 6, and index 5 gives 4.
        If cone.ProtectionLayers.Count > 0 Then
            For index = 0 To cone.ProtectionLayers.Count - 1
                Dim layerParameters = cone.ProtectionLayers(index)
                Dim layerGeometry = geometry.Local.ProtectionGeometry.LayerGeometries(index)
                Dim decoratedBottomGrid = geometry.TransformGrid(layerGeometry.BottomGrid)
                Dim decoratedTopGrid = geometry.TransformGrid(layerGeometry.TopGrid)
                Dim protectionEntity = BridgeConeDesignMaterialFactory.CreateGridEntity(Caption(cone) + " · " + layerParameters.Material, decoratedTopGrid, decoratedBottomGrid, ProtectionColor(index))
                staged.Add(New StagedElement(CreateData(bridgeId, cone, classObject, endKey + ":protection:" + layerParameters.Id, StructureElement.typeObject.bridgeConeDesignProtectionModel, Caption(cone) + " · укрепление · " + layerParameters.Material, protectionEntity, crest), 3 + index Mod 4))
            Next
        End If

        ' Without side geometries, one toe and one riprap are staged. With side geometries, each
        ' side gets both, and its side key and caption are appended to the key and caption.
        If geometry.Local.ToeSideGeometries.Count = 0 Then
            StageToeGrid(bridgeId, cone, classObject, endKey + ":toe", Caption(cone) + " · бетонный упор", StructureElement.typeObject.bridgeConeDesignToeModel, geometry, geometry.Local.ToeTopGrid, geometry.Local.ToeBottomGrid, geometry.Local.ToeFacets, 8, staged, crest)
            StageToeGrid(bridgeId, cone, classObject, endKey + ":riprap", Caption(cone) + " · рисберма", StructureElement.typeObject.bridgeConeDesignRiprapModel, geometry, geometry.Local.RiprapTopGrid, geometry.Local.RiprapBottomGrid, geometry.Local.RiprapFacets, 6, staged, crest)
        Else
            For Each sideGeometry In geometry.Local.ToeSideGeometries
                Dim sideKey = ToeSideKey(sideGeometry.Side)
                Dim sideCaption = ToeSideCaption(sideGeometry.Side)
                StageToeGrid(bridgeId, cone, classObject, endKey + ":toe:" + sideKey, Caption(cone) + " · бетонный упор · " + sideCaption, StructureElement.typeObject.bridgeConeDesignToeModel, geometry, sideGeometry.ToeTopGrid, sideGeometry.ToeBottomGrid, sideGeometry.ToeFacets, 8, staged, crest)
                StageToeGrid(bridgeId, cone, classObject, endKey + ":riprap:" + sideKey, Caption(cone) + " · рисберма · " + sideCaption, StructureElement.typeObject.bridgeConeDesignRiprapModel, geometry, sideGeometry.RiprapTopGrid, sideGeometry.RiprapBottomGrid, sideGeometry.RiprapFacets, 6, staged, crest)
            Next
        End If
        ' Stairs are staged last, after all earthwork, protection, toe and riprap elements.
        StageStairs(bridgeId, cone, classObject, endKey, geometry, staged, crest)
    End Sub

    ''' <summary>
    ''' Each point goes through the full 3D frame transform, and only world X and Y are kept. The
    ''' output preserves the order and count of the input, and an empty source gives an empty list.
    ''' </summary>
    Private Shared Function TransformPlanLine(
        geometry As BridgeConeWorldGeometry,
        source As IEnumerable(Of BridgeConeDesignPoint)) As List(Of Vector2D)
        Dim result As New List(Of Vector2D)()
        For Each item In source
            Dim world = geometry.Frame.ToWorld(item.X, item.Y, item.Z)
            result.Add(New Vector2D(world.X, world.Y))
        Next

        Return result
    End Function

    ''' <summary>
    ''' Consecutive points with identical X and Y collapse into one when their Z also matches, and
    ''' the method throws when their Z differs. For example, (0,0,5),(0,0,5),(1,0,5) becomes two
    ''' points, while (0,0,5),(0,0,6) throws. A null input, a non-finite coordinate, or a result
    ''' rejected by HasUsablePolyline also throws InvalidDataException.
    ''' </summary>
    Private Shared Function NormalizeStairFinishedCrest(source As IEnumerable(Of BridgeConeDesignPoint)) As List(Of BridgeConeDesignPoint)
        If source Is Nothing Then
            Throw New InvalidDataException("Полная бровка готовой поверхности для лестницы не задана.")
        End If

        Dim normalized As New List(Of BridgeConeDesignPoint)()
        For Each point In source
            If Not IsFinite(point.X) OrElse Not IsFinite(point.Y) OrElse Not IsFinite(point.Z) Then
                Throw New InvalidDataException("Полная бровка готовой поверхности для лестницы недопустима.")
            End If

            ' Each point is compared only with the last kept point, so a repeat that is not
            ' adjacent is kept.
            If normalized.Count = 0 OrElse normalized(normalized.Count - 1).X <> point.X OrElse normalized(normalized.Count - 1).Y <> point.Y Then
                normalized.Add(point)
            ElseIf normalized(normalized.Count - 1).Z <> point.Z Then
                Throw New InvalidDataException("Совпадающие точки полной бровки имеют разные отметки.")
            End If
        Next

        If Not BridgeConeStairHandleGeometry.HasUsablePolyline(normalized) Then
            Throw New InvalidDataException("Полная бровка готовой поверхности для лестницы имеет нулевую длину.")
        End If

        Return normalized
    End Function

    ''' <summary>
    ''' Coordinates are compared exactly, without tolerance. A null line or a different point count
    ''' gives False. Crests that went through the same normalization and transform compare equal
    ''' when their inputs are equal.
    ''' </summary>
    Private Shared Function SamePlanLine(first As IList(Of Vector2D), second As IList(Of Vector2D)) As Boolean
        If first Is Nothing OrElse second Is Nothing OrElse first.Count <> second.Count Then
            Return False
        End If

        For index = 0 To first.Count - 1
            If first(index).X <> second(index).X OrElse first(index).Y <> second(index).Y Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' The locator position is the last point of the active guide, projected to plan. The full
    ''' guide is projected through a deferred Select, so each point is transformed when the locator
    ''' enumerates the sequence.
    ''' </summary>
    Private Shared Function CreateRoadTransitionLocator(
        geometry As BridgeConeWorldGeometry,
        side As BridgeConeRoadTransitionGuideSide,
        activeGuide As IList(Of BridgeConeDesignPoint),
        fullGuide As IList(Of BridgeConeDesignPoint)) As BridgeConePlanRoadTransitionLocator
        Dim active = activeGuide(activeGuide.Count - 1)
        Dim world = geometry.Frame.ToWorld(active.X, active.Y, active.Z)
        Return New BridgeConePlanRoadTransitionLocator(
            side,
            New Vector2D(world.X, world.Y),
            fullGuide.Select(Function(point)
                                 Dim projected = geometry.Frame.ToWorld(point.X, point.Y, point.Z)
                                 Return New Vector2D(projected.X, projected.Y)
                             End Function))
    End Function

    ''' <summary>
    ''' Follows the same pattern as the road-transition locator: the end of the active guide gives
    ''' the position, and the full guide gives a lazily projected plan path.
    ''' </summary>
    Private Shared Function CreateStandardSideExtensionLocator(
        geometry As BridgeConeWorldGeometry,
        side As BridgeConeStandardSideExtensionSide,
        activeGuide As IList(Of BridgeConeDesignPoint),
        fullGuide As IList(Of BridgeConeDesignPoint)) As BridgeConePlanStandardSideExtensionLocator
        Dim active = activeGuide(activeGuide.Count - 1)
        Dim world = geometry.Frame.ToWorld(active.X, active.Y, active.Z)
        Return New BridgeConePlanStandardSideExtensionLocator(
            side,
            New Vector2D(world.X, world.Y),
            fullGuide.Select(Function(point)
                                 Dim projected = geometry.Frame.ToWorld(point.X, point.Y, point.Z)
                                 Return New Vector2D(projected.X, projected.Y)
                             End Function))
    End Function

    ''' <summary>
    ''' A missing transition, or either side's guide failing the check, yields False.
    ''' </summary>
    Private Shared Function CanStageRoadTransitionLocators(roadTransition As BridgeConeRoadTransitionResult) As Boolean
        Return roadTransition IsNot Nothing AndAlso
               HasUsableRoadTransitionGuide(roadTransition.ActiveLeftGuide, roadTransition.FullLeftGuide) AndAlso
               HasUsableRoadTransitionGuide(roadTransition.ActiveRightGuide, roadTransition.FullRightGuide)
    End Function

    ''' <summary>
    ''' The active guide needs at least one point and the full guide at least two. Squared XY
    ''' segment lengths are summed, and any non-finite delta returns False. For example, (0,0),(3,4)
    ''' sums to 25 and passes, while a guide of identical points sums to 0 and fails.
    ''' </summary>
    Private Shared Function HasUsableRoadTransitionGuide(
        activeGuide As IList(Of BridgeConeDesignPoint),
        fullGuide As IList(Of BridgeConeDesignPoint)) As Boolean
        If activeGuide Is Nothing OrElse activeGuide.Count = 0 OrElse
           fullGuide Is Nothing OrElse fullGuide.Count < 2 Then
            Return False
        End If

        ' The sum starts at zero. Squares of finite deltas can still overflow to infinity, which
        ' the final check rejects.
        Dim totalLengthSquared As Double
        For index = 1 To fullGuide.Count - 1
            Dim deltaX = fullGuide(index).X - fullGuide(index - 1).X
            Dim deltaY = fullGuide(index).Y - fullGuide(index - 1).Y
            If Double.IsNaN(deltaX) OrElse Double.IsInfinity(deltaX) OrElse
               Double.IsNaN(deltaY) OrElse Double.IsInfinity(deltaY) Then
                Return False
            End If
            totalLengthSquared += deltaX * deltaX + deltaY * deltaY
        Next

        Return Not Double.IsNaN(totalLengthSquared) AndAlso
               Not Double.IsInfinity(totalLengthSquared) AndAlso
               totalLengthSquared > 1.0E-24
    End Function

    ''' <summary>
    ''' Returns the existing layer with the fixed plan-layer name and leaves its visibility
    ''' untouched. Only a newly added layer is explicitly made visible. A null drawing throws
    ''' ArgumentNullException.
    ''' </summary>
    Private Shared Function EnsurePlanLayer(drawing As Topomatic.Dwg.Drawing) As DwgLayer
        If drawing Is Nothing Then Throw New ArgumentNullException(NameOf(drawing))
        If drawing.Layers.Names.ContainsKey("ИССО-П_Конусы (план)") Then
            Return drawing.Layers("ИССО-П_Конусы (план)")
        End If
        Dim layer = drawing.Layers.Add("ИССО-П_Конусы (план)")
        layer.Visible = True
        Return layer
    End Function

    ''' <summary>
    ''' Every stair is processed, whether or not it has a resolved profile. Its components, body
    ''' wedges and rail segments each become separate staged elements. Keys combine the end key, the
    ''' stair Id, and either the component Id or the running index.
    ''' </summary>
    Private Shared Sub StageStairs(bridgeId As String, cone As BridgeConeEndDesignParameters, classObject As StructureElement.classStructure, endKey As String, geometry As BridgeConeWorldGeometry, staged As List(Of StagedElement), elevationPoints As IEnumerable(Of BridgeConeDesignPoint))
        For Each stairGeometry In geometry.Local.StairGeometries
            For Each component In stairGeometry.Components
                ' The component mark is used in the caption when present. A blank mark falls back
                ' to the caption for the component's role.
                Dim stairCaption = Caption(cone) + " · лестница · " + stairGeometry.Name + " · " + If(String.IsNullOrWhiteSpace(component.Mark), BridgeConeStairComponentPresentation.RoleCaption(component.Role), component.Mark)
                ' Only the exact, case-sensitive material "Steel" gets the darker colour; every
                ' other material uses the lighter grey.
                Dim componentColor = If(component.Material = "Steel", Color.FromArgb(73, 84, 99), Color.FromArgb(170, 170, 176))
                Dim entity = BridgeConeStairMaterialFactory.CreateComponentEntity(stairCaption, component, geometry.Frame, componentColor)
                Dim key = endKey + ":stair:" + stairGeometry.StairId + ":component:" + component.Id
                ' Roles starting with "rail-" under ordinal comparison are staged as railing with
                ' 7. All other components are staged as stair components with 8.
                Dim typeObject = If(component.Role.StartsWith("rail-", StringComparison.Ordinal), StructureElement.typeObject.bridgeConeDesignStairRailingModel, StructureElement.typeObject.bridgeConeDesignStairComponentModel)
                staged.Add(New StagedElement(CreateData(bridgeId, cone, classObject, key, typeObject, stairCaption, entity, elevationPoints), If(typeObject = StructureElement.typeObject.bridgeConeDesignStairRailingModel, 7, 8)))
            Next

            ' Each wedge's top and bottom vertex lines are transformed to world coordinates and
            ' built into one body entity per wedge, keyed by its index.
            For index = 0 To stairGeometry.BodyWedges.Count - 1
                Dim wedge = stairGeometry.BodyWedges(index)
                Dim stairCaption = Caption(cone) + " · лестница · " + stairGeometry.Name + " · тело"
                Dim entity = BridgeConeStairMaterialFactory.CreateWedgeEntity(
                    stairCaption,
                    geometry.TransformLine(wedge.TopVertices),
                    geometry.TransformLine(wedge.BottomVertices),
                    Color.FromArgb(170, 170, 176))
                Dim key = endKey + ":stair:" + stairGeometry.StairId + ":body:" + index.ToString(CultureInfo.InvariantCulture)
                staged.Add(New StagedElement(CreateData(bridgeId, cone, classObject, key, StructureElement.typeObject.bridgeConeDesignStairBodyModel, stairCaption, entity, elevationPoints), 8))
            Next

            For index = 0 To stairGeometry.RailSegments.Count - 1
                Dim rail = stairGeometry.RailSegments(index)
                Dim stairCaption = Caption(cone) + " · лестница · " + stairGeometry.Name + " · перила"
                ' A rail is a straight bar from its first to its last point, both transformed to
                ' world coordinates, with the segment's own diameter.
                Dim entity = BridgeConeStairMaterialFactory.CreateBarEntity(stairCaption, geometry.Frame.ToWorld(rail.First.X, rail.First.Y, rail.First.Z), geometry.Frame.ToWorld(rail.Last.X, rail.Last.Y, rail.Last.Z), rail.Diameter, Color.FromArgb(73, 84, 99))
                Dim key = endKey + ":stair:" + stairGeometry.StairId + ":rail:" + index.ToString(CultureInfo.InvariantCulture)
                staged.Add(New StagedElement(CreateData(bridgeId, cone, classObject, key, StructureElement.typeObject.bridgeConeDesignStairRailingModel, stairCaption, entity, elevationPoints), 7))
            Next
        Next
    End Sub

End Class
