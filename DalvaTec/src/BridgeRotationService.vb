' Rotates, moves or resets a bridge structure relative to its alignment by replacing support axis
' lines and then regenerating every dependent part inside one rollback-protected transaction. Each
' public entry point reads the bridge, its element map and the defining support through
' ReadTransformContext and computes a replacement axis for one support. It then hands that axis to
' TransformAndRebuild; a rotation whose skew already matches returns before that.
' TransformAndRebuild derives station shifts from where the old and new axes cross the offset
' structure axis and the alignment centerline, and saves the whole model to a memory stream. It
' then rewrites axes and placement records, rebuilds beams, supports, slabs, monolith, cones,
' deck, fences and consoles in a fixed order, re-reading the element map between builders, and
' reloads the stream if anything throws.
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Windows
Imports Newtonsoft.Json
Imports Topomatic.Alg
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities
Imports Topomatic.Dwg.Layer
Imports Topomatic.Dwg.Smt
Imports Topomatic.Planchet
Imports Topomatic.Sfc
Imports Topomatic.Sfc.Layer
Imports Topomatic.Visualization
Imports Topomatic.Visualization.Constructions

''' <summary>
''' NotInheritable with a private constructor, so it only holds shared routines; there is no
''' instance state, and everything passes between calls through parameters, the drawing and the
''' serialized element parameters written to XRecords.
''' </summary>
Public NotInheritable Class BridgeRotationService

    ''' <summary>
    ''' Pairs a support's structure element and its live axis line in the drawing with new line
    ''' geometry; ApplyPillarAxis later copies Replacement's end points into Axis, and
    ''' TransformAndRebuild also puts Replacement into the id-keyed map used by the axis
    ''' preservation scope.
    ''' </summary>
    Private NotInheritable Class PillarAxisReplacement

        Friend Data As StructureElement

        ''' <summary>
        ''' The line taken from the element's DWGEntity by TryCast, i.e. the drawing entity itself,
        ''' so assigning its end points changes the drawing.
        ''' </summary>
        Friend Axis As DwgLine

        ''' <summary>
        ''' Free-standing line used only as a source of coordinates; it is never added to the
        ''' drawing here.
        ''' </summary>
        Friend Replacement As DwgLine

    End Class

    Private NotInheritable Class BridgePillarMetadataSnapshot

        Friend Clearence As Double

        Friend RightClearence As Double

        Friend MinClearence As Double

        Friend Defining As Boolean

    End Class

    ''' <summary>
    ''' Width and axis offset of one rigel, recorded before a transverse-only rebuild so
    ''' ValidateRigelMetadata can prove the rebuild left them unchanged within 1e-9.
    ''' </summary>
    Private NotInheritable Class BridgeRigelMetadataSnapshot

        Friend Width As Double

        Friend AxisOffset As Double

    End Class

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Support number 0 makes the other overload fall back to the defining axis and take the
    ''' support number from its pillar.
    ''' </summary>
    Public Shared Sub RotateAndRebuild(
        root As MirobexBridgesModel,
        bridgeAxis As StructureElement,
        alignment As Topomatic.Alg.Alignment,
        skewDegrees As Double,
        templateXml As String)
        RotateAndRebuild(root, bridgeAxis, alignment, skewDegrees, templateXml, 0)
    End Sub

    ''' <summary>
    ''' Turns one support to skewDegrees about the point where its axis crosses the structure axis
    ''' shifted sideways by the bridge's TransverseOffset. A positive supportNumber picks that
    ''' support, otherwise the defining one is used. The pivot's distances to the old end points are
    ''' reused as the new arm lengths, and nothing is rebuilt when the measured skew already matches
    ''' the request.
    ''' </summary>
    Public Shared Sub RotateAndRebuild(
        root As MirobexBridgesModel,
        bridgeAxis As StructureElement,
        alignment As Topomatic.Alg.Alignment,
        skewDegrees As Double,
        templateXml As String,
        supportNumber As Integer)
        Dim bridge As Bridges = Nothing
        Dim objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)) = Nothing
        Dim definingData As StructureElement = Nothing
        Dim definingAxis As DwgLine = Nothing
        ' After this call bridge, objects, definingData and definingAxis are all non-Nothing,
        ' because ReadTransformContext throws otherwise.
        ReadTransformContext(
            root, bridgeAxis, alignment, bridge, objects, definingData, definingAxis)
        ' If getAxisPillar yields Nothing for the requested number, the check below rejects the
        ' call before anything is changed.
        Dim selectedData As StructureElement = If(
            supportNumber > 0,
            Pillar.getAxisPillar(objects, supportNumber, False),
            definingData)
        Dim selectedAxis As DwgLine = If(
            selectedData Is Nothing, Nothing, TryCast(selectedData.DWGEntity, DwgLine))
        Dim selectedPillar As Pillar = If(
            selectedData Is Nothing, Nothing, selectedData.getPillar())
        If selectedAxis Is Nothing OrElse selectedAxis.Length <= 0 OrElse selectedPillar Is Nothing Then
            Throw New InvalidOperationException(
                "Ось выбранной опоры не найдена.")
        End If
        ' An explicit number wins; otherwise the pillar's own Number is used. TransformAndRebuild
        ' needs it positive to take its transverse-only path and to validate the selected axis
        ' after the rebuild.
        Dim selectedSupportNumber As Integer = If(
            supportNumber > 0, supportNumber, selectedPillar.Number)
        If selectedSupportNumber <= 0 Then
            Throw New InvalidOperationException(
                "Не удалось определить номер выбранной опоры.")
        End If
        ' Search start for the pivot: the placement station plus the horizontal offset, i.e. where
        ' the structure is anchored on the alignment. Example: startPlacementPosition 1200 and
        ' HorizontalOffset 15 give 1215.
        Dim startStation As Double =
            bridge.startPlacementPosition + bridge.HorizontalOffset
        Dim referenceStation As Double = 0
        Dim referencePivot As Vector3D = Nothing
        ' The pivot is the crossing of the selected axis with the structure axis offset by
        ' TransverseOffset; referenceStation receives that crossing's station and is later used
        ' for the tangent angle.
        If Not BridgeRotationGeometry.TryGetDefiningPivotAtOffset(
            alignment, selectedAxis, startStation, bridge.TransverseOffset,
            referenceStation, referencePivot) Then
            Throw New InvalidOperationException(
                "Не удалось определить точку выбранной опоры на смещённой оси сооружения.")
        End If
        ' Current skew is measured from the pivot toward the axis end point against the alignment
        ' tangent at the pivot station. Because the test is Not (difference <= 1e-9), a NaN
        ' difference counts as a mismatch and leads to a rebuild, while differences of 1e-9 or
        ' less return without touching the model.
        If Not (Math.Abs(BridgeRotationGeometry.ResolveControlPointSkewDegrees(
            referencePivot.Pos, selectedAxis.EndPoint.Pos,
            BridgeRotationGeometry.GetTangentAngle(alignment, referenceStation)) -
            skewDegrees) <= 0.000000001) Then
            ' The new axis is laid out through the same pivot at the requested skew; the pivot's
            ' plan distances to the old start and end points are passed as the two arm lengths,
            ' e.g. 4 and 6 for a 10-unit axis pivoted off-centre.
            Dim replacement As DwgLine =
                BridgeRotationGeometry.CreateDefiningSupportAxis(
                    referencePivot,
                    BridgeRotationGeometry.GetTangentAngle(alignment, referenceStation),
                    skewDegrees,
                    Distance2D(referencePivot, selectedAxis.StartPoint),
                    Distance2D(referencePivot, selectedAxis.EndPoint))
            ' Source and target transverse offsets are the same because a rotation does not shift
            ' the structure sideways. preserveBaseStation is True only when a support was named,
            ' and the positive selected support number sends TransformAndRebuild onto its
            ' transverse-only path.
            TransformAndRebuild(
                root, bridgeAxis, alignment, bridge, objects, definingData,
                definingAxis, selectedData, selectedAxis, replacement,
                bridge.TransverseOffset, bridge.TransverseOffset, supportNumber > 0,
                referenceStation, templateXml, Nothing, Nothing, Nothing,
                selectedSupportNumber)
        End If
    End Sub

    ''' <summary>
    ''' Moves the structure so the defining support's current pivot lands exactly on targetPoint:
    ''' the pivot is found here and then passed to MoveAndRebuild as the source point, so the
    ''' translation equals targetPoint minus pivot. MoveAndRebuild reads the context again.
    ''' </summary>
    Public Shared Sub MovePivotToAndRebuild(
        root As MirobexBridgesModel,
        bridgeAxis As StructureElement,
        alignment As Topomatic.Alg.Alignment,
        targetPoint As Topomatic.Cad.Foundation.Vector2D,
        templateXml As String)
        Dim bridge As Bridges = Nothing
        Dim objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)) = Nothing
        Dim definingData As StructureElement = Nothing
        Dim definingAxis As DwgLine = Nothing
        ReadTransformContext(
            root, bridgeAxis, alignment, bridge, objects, definingData, definingAxis)
        Dim referenceStation As Double = 0
        Dim currentPivot As Vector3D = Nothing
        ' Pivot of the defining axis on the offset structure axis, searched from the anchor
        ' station.
        If Not BridgeRotationGeometry.TryGetDefiningPivotAtOffset(
            alignment, definingAxis, bridge.startPlacementPosition + bridge.HorizontalOffset,
            bridge.TransverseOffset, referenceStation, currentPivot) Then
            Throw New InvalidOperationException(
                "Не удалось определить текущее положение определяющей опоры.")
        End If
        MoveAndRebuild(
            root, bridgeAxis, alignment, currentPivot.Pos, targetPoint, templateXml)
    End Sub

    ''' <summary>
    ''' Translates the structure by targetPoint minus sourcePoint. The defining axis is shifted by
    ''' that vector, and the destination pivot is projected onto the alignment to obtain the new
    ''' transverse offset. The shifted axis must cross the new offset axis within 0.0001 of that
    ''' destination before anything changes. Deck and superstructure stations and contours follow
    ''' through TranslateMoveParameters.
    ''' </summary>
    Public Shared Sub MoveAndRebuild(
        root As MirobexBridgesModel,
        bridgeAxis As StructureElement,
        alignment As Topomatic.Alg.Alignment,
        sourcePoint As Topomatic.Cad.Foundation.Vector2D,
        targetPoint As Topomatic.Cad.Foundation.Vector2D,
        templateXml As String)
        Dim bridge As Bridges = Nothing
        Dim objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)) = Nothing
        Dim definingData As StructureElement = Nothing
        Dim definingAxis As DwgLine = Nothing
        ReadTransformContext(
            root, bridgeAxis, alignment, bridge, objects, definingData, definingAxis)
        Dim startStation As Double =
            bridge.startPlacementPosition + bridge.HorizontalOffset
        Dim referenceStation As Double = 0
        Dim referencePivot As Vector3D = Nothing
        If Not BridgeRotationGeometry.TryGetDefiningPivotAtOffset(
            alignment, definingAxis, startStation, bridge.TransverseOffset,
            referenceStation, referencePivot) Then
            Throw New InvalidOperationException(
                "Не удалось определить точку определяющей опоры на смещённой оси сооружения.")
        End If
        ' ResolveMovedPivot maps the defining pivot through the source-to-target move; the result
        ' is where the pivot must sit afterwards.
        Dim destinationPoint As Vector2D =
            BridgeRotationGeometry.ResolveMovedPivot(
                referencePivot.Pos, sourcePoint, targetPoint)
        Dim targetStationVariance As Double = 0
        Dim targetOffset As Double = 0
        ' targetOffset becomes the bridge's new TransverseOffset, so the sideways part of the move
        ' is stored as an offset change; the projected station only seeds the next pivot search.
        If Not BridgeRotationGeometry.TryProjectPlanPoint(
            alignment, destinationPoint, targetStationVariance, targetOffset) Then
            Throw New InvalidOperationException(
                "Новое положение определяющей опоры не удалось спроецировать на трассу.")
        End If
        ' This vector shifts the defining axis, the plan geometry handled by the appearance scope
        ' and the deck and slab contours, and it is passed to the baseline store as the move's
        ' plan delta.
        Dim translation As New Vector2D(
            targetPoint.X - sourcePoint.X, targetPoint.Y - sourcePoint.Y)
        Dim replacement As DwgLine =
            BridgeRotationGeometry.CreateTranslatedSupportAxis(definingAxis, translation)
        Dim targetReferenceStation As Double = 0
        Dim targetReferencePivot As Vector3D = Nothing
        ' Consistency check: the translated axis is intersected with the axis at the new offset,
        ' and the hit must lie within 0.0001 of destinationPoint in plan. Reusing the hit's own Z
        ' for the comparison point means only X and Y are compared.
        If Not BridgeRotationGeometry.TryGetDefiningPivotAtOffset(
            alignment, replacement, targetStationVariance, targetOffset,
            targetReferenceStation, targetReferencePivot) OrElse
            Distance2D(targetReferencePivot,
                       New Vector3D(destinationPoint.X, destinationPoint.Y,
                                    targetReferencePivot.Z)) > 0.0001 Then
            Throw New InvalidOperationException(
                "Перемещённая ось определяющей опоры не пересекает смещённую ось сооружения в выбранной точке.")
        End If
        ' definingAxis is passed as both the defining and the target axis, so ApplyPillarAxis
        ' later rewrites it in place and beam placement sees the moved geometry. Support number 0
        ' keeps the transverse-only, skew and fixed-length logic out of this path. The closure
        ' receives the pivot station shift computed inside TransformAndRebuild and moves deck
        ' stations by it.
        TransformAndRebuild(
            root, bridgeAxis, alignment, bridge, objects, definingData,
            definingAxis, definingData, definingAxis, replacement,
            bridge.TransverseOffset, targetOffset, True,
            targetReferenceStation, templateXml,
            Function(deck, superstructure, stationDelta) _
                TranslateMoveParameters(deck, superstructure, stationDelta, translation),
            translation, Nothing, 0)
    End Sub

    ''' <summary>
    ''' Returns the structure to the stored BridgeTransformBaseline: every support axis is restored
    ''' from its snapshot, row offsets and placement parameters come from the baseline, and the
    ''' stored plan move and station shift are reversed. Fails before any change if no baseline
    ''' exists, or if the bridge id, alignment name, support ids, support numbers or beam rows
    ''' differ from what was recorded.
    ''' </summary>
    Public Shared Sub ResetAndRebuild(
        root As MirobexBridgesModel,
        bridgeAxis As StructureElement,
        alignment As Topomatic.Alg.Alignment,
        templateXml As String)
        Dim bridge As Bridges = Nothing
        Dim objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)) = Nothing
        Dim definingData As StructureElement = Nothing
        Dim definingAxis As DwgLine = Nothing
        ReadTransformContext(
            root, bridgeAxis, alignment, bridge, objects, definingData, definingAxis)
        ' The baseline is read from the structure axis entity; without one there is nothing to
        ' return to, so the call throws before any change.
        Dim baseline As BridgeTransformBaseline =
            BridgeTransformBaselineStore.LoadFromAxis(bridgeAxis.DWGEntity)
        If baseline Is Nothing Then
            Throw New InvalidOperationException(
                "Исходное положение для сброса не сохранено. Оно будет записано перед первым новым поворотом или перемещением.")
        End If
        ValidateResetIdentity(bridgeAxis, bridge, baseline)
        ' Only the defining support's snapshot is looked up here; the remaining supports are
        ' matched by PrepareResetPillarReplacements inside TransformAndRebuild.
        Dim definingSnapshot As BridgeTransformSupportSnapshot =
            baseline.Supports.FirstOrDefault(Function(item) _
                String.Equals(item.IdElement, definingData.IdElement,
                              StringComparison.Ordinal))
        If definingSnapshot Is Nothing Then
            Throw New InvalidOperationException(
                "Состав опор изменился после сохранения исходного положения; сброс невозможен.")
        End If
        Dim replacement As DwgLine = CreateSnapshotAxis(definingSnapshot)
        ' Negating the stored plan totals gives the reverse move. If the baseline holds totals of
        ' (2, 3), the reset translates plan geometry by (-2, -3).
        Dim reverseTranslation As New Vector2D(
            -baseline.AccumulatedPlanX, -baseline.AccumulatedPlanY)
        ' preserveBaseStation is False and the target reference station is the baseline's anchor
        ' station. The translator ignores the station delta computed from geometry and uses the
        ' negated stored AccumulatedStationDelta, so deck stations go back by exactly the recorded
        ' amount.
        TransformAndRebuild(
            root, bridgeAxis, alignment, bridge, objects, definingData,
            definingAxis, definingData, definingAxis, replacement,
            bridge.TransverseOffset, baseline.TransverseOffset, False,
            baseline.StartPlacementPosition + baseline.HorizontalOffset, templateXml,
            Function(deck, superstructure, ignoredStationDelta) _
                TranslateMoveParameters(
                    deck, superstructure, -baseline.AccumulatedStationDelta,
                    reverseTranslation),
            reverseTranslation, baseline, 0)
    End Sub

    ''' <summary>
    ''' Returns shifted deck and superstructure parameters for a move, working on the objects
    ''' returned by the stores' Clone methods rather than on the inputs. Every station field is
    ''' offset by stationDelta and every plan contour point by planDelta, AddFinite rejects NaN,
    ''' infinity and overflow, and BridgeDeckGeometry.Validate runs on the result. Example: a deck
    ''' from 1200 to 1260 with stationDelta 3.5 becomes 1203.5 to 1263.5.
    ''' </summary>
    Friend Shared Function TranslateMoveParameters(
        deck As BridgeDeckParameters,
        superstructure As BridgeSuperstructureParameters,
        stationDelta As Double,
        planDelta As Vector2D) _
        As Tuple(Of BridgeDeckParameters, BridgeSuperstructureParameters)
        ' Only the deck is required; a Nothing superstructure is handled by the IsNot Nothing test
        ' before the slab and zone step.
        If deck Is Nothing Then Throw New ArgumentNullException("deck")
        If Not IsFinite(stationDelta) OrElse Not IsFinite(planDelta.X) OrElse Not IsFinite(planDelta.Y) Then
            Throw New ArgumentOutOfRangeException(
                "Параметры перемещения должны быть конечными.")
        End If
        Dim translatedDeck As BridgeDeckParameters = BridgeDeckParametersStore.Clone(deck)
        Dim translatedSuperstructure As BridgeSuperstructureParameters =
            BridgeSuperstructureParametersStore.Clone(superstructure)
        translatedDeck.StartStation = AddFinite(
            translatedDeck.StartStation, stationDelta)
        translatedDeck.EndStation = AddFinite(
            translatedDeck.EndStation, stationDelta)
        ' Width points carry their own stations, so they are shifted together with the deck ends
        ' and each width keeps its position relative to the deck.
        For Each element As BridgeDeckElement In translatedDeck.Elements
            For Each width As BridgeDeckWidthPoint In element.Widths
                width.Station = AddFinite(width.Station, stationDelta)
            Next
        Next
        TranslatePlanPoints(translatedDeck.ClipContour, planDelta)
        If translatedSuperstructure IsNot Nothing Then
            For Each slab As BridgeMonolithicSlabParameters In translatedSuperstructure.Slabs
                slab.StartStation = AddFinite(slab.StartStation, stationDelta)
                slab.EndStation = AddFinite(slab.EndStation, stationDelta)
                TranslatePlanPoints(slab.SkewClipContour, planDelta)
            Next
            For Each zone As BridgeDeckZoneParameters In translatedSuperstructure.ZoneLayers
                ' Unset zone bounds stay Nothing, leaving that side of the zone open; only bounds
                ' that have a value are shifted.
                If zone.StartStation.HasValue Then
                    zone.StartStation =
                        AddFinite(zone.StartStation.Value, stationDelta)
                End If
                If zone.EndStation.HasValue Then
                    zone.EndStation = AddFinite(zone.EndStation.Value, stationDelta)
                End If
            Next
        End If
        BridgeDeckGeometry.Validate(translatedDeck)
        Return Tuple.Create(translatedDeck, translatedSuperstructure)
    End Function

    ''' <summary>
    ''' First step reached by each public entry point: checks the arguments and returns, through
    ''' ByRef parameters, the bridge parameters, the element map grouped by type, and the defining
    ''' support with its axis line. Throws when any piece is missing or the defining axis has no
    ''' positive length, so callers can use all four outputs directly.
    ''' </summary>
    Private Shared Sub ReadTransformContext(
        root As MirobexBridgesModel,
        bridgeAxis As StructureElement,
        alignment As Topomatic.Alg.Alignment,
        ByRef bridge As Bridges,
        ByRef objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
        ByRef definingData As StructureElement,
        ByRef definingAxis As DwgLine)
        If root Is Nothing OrElse root.Drawing Is Nothing Then
            Throw New ArgumentNullException("root")
        End If
        If bridgeAxis Is Nothing OrElse bridgeAxis.DWGEntity Is Nothing Then
            Throw New ArgumentNullException("bridgeAxis")
        End If
        If alignment Is Nothing Then Throw New ArgumentNullException("alignment")
        bridge = bridgeAxis.getBridge()
        If bridge Is Nothing Then
            Throw New InvalidOperationException(
                "Не удалось прочитать параметры сооружения.")
        End If
        ' getBridgeObjects groups the structure's elements by typeObject; the rest of this class
        ' indexes this map by element type.
        objects = bridge.getBridgeObjects(bridgeAxis.DWGEntity)
        If objects Is Nothing Then
            Throw New InvalidOperationException(
                "Не удалось прочитать состав сооружения.")
        End If
        definingData = Pillar.GetDefiningAxis(objects)
        definingAxis = If(
            definingData Is Nothing, Nothing, TryCast(definingData.DWGEntity, DwgLine))
        If definingAxis Is Nothing OrElse definingAxis.Length <= 0 Then
            Throw New InvalidOperationException(
                "Определяющая опора сооружения не найдена.")
        End If
    End Sub

    ''' <summary>
    ''' Chooses the HorizontalOffset written before the rebuild. When the base station is kept and
    ''' the transform targets the defining support, or no support number was given, the offset is
    ''' set so startPlacementPosition plus offset equals the new centerline station; example: start
    ''' 1200 and new station 1218.4 give 18.4. Otherwise the current offset is kept.
    ''' </summary>
    Friend Shared Function ResolveTransformHorizontalOffset(
        bridge As Bridges,
        definingData As StructureElement,
        targetData As StructureElement,
        newAxisStation As Double,
        preserveBaseStation As Boolean,
        selectedSupportNumber As Integer) As Double
        If Not preserveBaseStation OrElse
                (selectedSupportNumber > 0 AndAlso
                 Not String.Equals(targetData.IdElement,
                                   definingData.IdElement,
                                   StringComparison.Ordinal)) Then
            Return bridge.HorizontalOffset
        End If
        Return newAxisStation - bridge.startPlacementPosition
    End Function

    ''' <summary>
    ''' Core transaction behind rotate, move and reset. It locates the target axis's old and new
    ''' pivots on the offset structure axis and their centerline crossings, derives the shifts,
    ''' chooses which other supports move and captures data for validation and reset. Then, guarded
    ''' by a full in-memory model snapshot, it rewrites axes and placement records and rebuilds the
    ''' structure. objects is ByRef because the map is re-read from the drawing after each builder
    ''' that changes elements.
    ''' </summary>
    Private Shared Sub TransformAndRebuild(
        root As MirobexBridgesModel,
        bridgeAxis As StructureElement,
        alignment As Topomatic.Alg.Alignment,
        bridge As Bridges,
        ByRef objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
        definingData As StructureElement,
        definingAxis As DwgLine,
        targetData As StructureElement,
        targetAxis As DwgLine,
        replacement As DwgLine,
        sourceTransverseOffset As Double,
        targetTransverseOffset As Double,
        preserveBaseStation As Boolean,
        targetReferenceStation As Double,
        templateXml As String,
        parameterTranslator As Func(Of BridgeDeckParameters,
            BridgeSuperstructureParameters, Double,
            Tuple(Of BridgeDeckParameters, BridgeSuperstructureParameters)),
        movePlanDelta As Vector2D?,
        resetBaseline As BridgeTransformBaseline,
        selectedSupportNumber As Integer)
        ' The old pivot is searched from the bridge's current anchor station on the axis at the
        ' source transverse offset.
        Dim startStation As Double =
            bridge.startPlacementPosition + bridge.HorizontalOffset
        Dim referenceStation As Double = 0
        Dim referencePivot As Vector3D = Nothing
        If Not BridgeRotationGeometry.TryGetDefiningPivotAtOffset(
            alignment, targetAxis, startStation, sourceTransverseOffset,
            referenceStation, referencePivot) Then
            Throw New InvalidOperationException(
                "Выбранная опора не пересекает смещённую ось сооружения.")
        End If
        Dim targetReferencePivotStation As Double = 0
        Dim targetReferencePivot As Vector3D = Nothing
        ' The new pivot uses the caller's station hint and the target transverse offset, which
        ' differs from the source only for moves and resets.
        If Not BridgeRotationGeometry.TryGetDefiningPivotAtOffset(
            alignment, replacement, targetReferenceStation, targetTransverseOffset,
            targetReferencePivotStation, targetReferencePivot) Then
            Throw New InvalidOperationException(
                "Новое положение определяющей опоры не пересекает смещённую ось сооружения.")
        End If
        Dim referenceSupportStation As Double = 0
        Dim referenceSupportPivot As Vector3D = Nothing
        ' Centerline station of the old axis: TryGetDefiningPivot is tried first and
        ' TryGetSupportLineStation is the fallback, so an axis that reaches the alignment only
        ' through its extension is still accepted.
        If Not BridgeRotationGeometry.TryGetDefiningPivot(
            alignment, targetAxis, referenceStation,
            referenceSupportStation, referenceSupportPivot) AndAlso
           Not BridgeRotationGeometry.TryGetSupportLineStation(
            alignment, targetAxis, referenceStation,
            referenceSupportStation, referenceSupportPivot) Then
            Throw New InvalidOperationException(
                "Продолжение выбранной опоры не пересекает ось трассы.")
        End If
        Dim targetSupportStation As Double = 0
        Dim targetSupportPivot As Vector3D = Nothing
        If Not BridgeRotationGeometry.TryGetDefiningPivot(
            alignment, replacement, targetReferencePivotStation,
            targetSupportStation, targetSupportPivot) AndAlso
           Not BridgeRotationGeometry.TryGetSupportLineStation(
            alignment, replacement, targetReferencePivotStation,
            targetSupportStation, targetSupportPivot) Then
            Throw New InvalidOperationException(
                "Продолжение нового положения определяющей опоры не пересекает ось трассы.")
        End If
        ' Shift along the alignment centerline between the old and new support crossings. Example:
        ' crossings at 1250.0 and 1253.5 give 3.5, which PreparePillarReplacements applies to the
        ' other supports.
        Dim stationDelta As Double =
            targetSupportStation - referenceSupportStation
        ' Shift between the old and new pivot stations on the offset structure axis; the parameter
        ' translator, the transition slab geometry and the move accumulator all receive this
        ' value.
        Dim transverseDelta As Double =
            targetReferencePivotStation - referenceStation
        ' True only for calls that name a support and carry no baseline, translator or move
        ' vector, which is how RotateAndRebuild calls arrive, since it always passes a positive
        ' number and none of the others. Moves pass 0 and resets pass a baseline, so both take the
        ' full path.
        Dim transverseOnly As Boolean =
            selectedSupportNumber > 0 AndAlso resetBaseline Is Nothing AndAlso
            parameterTranslator Is Nothing AndAlso Not movePlanDelta.HasValue
        Dim selectedTransverseSupportNumber As Integer = 0
        If transverseOnly Then
            ' definingData is the support currently flagged as defining; its number is kept so the
            ' flag can be handed back after the selected support has been made defining for beam
            ' placement.
            Dim selectedPillar As Pillar = definingData.getPillar()
            If selectedPillar Is Nothing Then
                Throw New IO.InvalidDataException(
                    "Параметры определяющей опоры повреждены.")
            End If
            selectedTransverseSupportNumber = selectedPillar.Number
        End If
        ' For float-type bridges a transverse-only rotation turns every other support by the same
        ' angle about its own centerline crossing instead of leaving them where they are.
        Dim preservesFloatCenterline As Boolean =
            transverseOnly AndAlso
            bridge.TypeBridge = Bridges.typePlacementBeam.float
        ' Which other supports move: a reset restores all from snapshots, a float rotation turns
        ' them together, other rotations move none, a move that keeps the base station slides them
        ' along the centerline by stationDelta, and any other call moves none.
        Dim replacements As List(Of PillarAxisReplacement)
        If resetBaseline IsNot Nothing Then
            replacements =
                PrepareResetPillarReplacements(objects, definingData, resetBaseline)
        ElseIf preservesFloatCenterline Then
            replacements =
                PrepareCoordinatedFloatPillarReplacements(
                    objects, targetData, targetAxis, replacement, alignment)
        ElseIf transverseOnly Then
            replacements = New List(Of PillarAxisReplacement)
        ElseIf preserveBaseStation Then
            replacements =
                PreparePillarReplacements(
                    objects, definingData, alignment, referenceSupportStation,
                    sourceTransverseOffset, stationDelta)
        Else
            replacements =
                New List(Of PillarAxisReplacement)
        End If
        ' Id-keyed map of every axis that must keep exact coordinates through the rebuild. The
        ' target is added first and the others are written with the indexer, so a later entry for
        ' the same id overwrites instead of throwing.
        Dim replacementMap As New Dictionary(Of String, DwgLine)(
            StringComparer.Ordinal) From {
            {targetData.IdElement, replacement}
        }
        For Each replacementInfo As PillarAxisReplacement In replacements
            replacementMap(replacementInfo.Data.IdElement) = replacementInfo.Replacement
        Next
        Dim structureAxis As DwgEntity = bridgeAxis.DWGEntity
        ' Preflight runs before the snapshot and before any change, so an exception from it leaves
        ' the model as it was.
        BridgeEdgeConsoleBuilder.Preflight(
            structureAxis, objects.Values.SelectMany(Function(v) v))
        ' Beams are grouped under two integer keys; an empty result means beams have not been laid
        ' out yet, and the transform is refused.
        Dim beams As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement)) =
            bridge.getBeams(objects)
        If beams Is Nothing OrElse beams.Count = 0 Then
            Throw New InvalidOperationException(
                "Для изменения сооружения сначала выполните раскладку балок.")
        End If
        ' Skews of the other supports are recorded only for non-transverse calls with a selected
        ' support, so ValidateSupportSkews can confirm afterwards that only the selected support
        ' changed direction.
        Dim supportSkews As Dictionary(Of String, Double) =
            If(selectedSupportNumber > 0 AndAlso Not transverseOnly,
               CaptureSupportSkews(objects, targetData, alignment),
               Nothing)
        ' Fixed beam lengths are captured per bridge mode, held by the preservation scope during
        ' placement and checked by Validate at the end; transverse-only calls skip them.
        Dim preservedFixedLengths As Dictionary(Of String, BridgeFixedBeamLengthSnapshot) =
            If(transverseOnly, Nothing,
                BridgeFixedBeamLengthPreservationScope.CaptureForMode(
                    bridge.TypeBridge, beams, selectedSupportNumber))
        ' Element 0 of each row array is the value stored as AxisOffset in the baseline and the
        ' one adjusted below; CaptureTransformBaseline requires at least two elements per array.
        Dim rowOffsets As Dictionary(Of Integer, Double()) =
            BridgeRebuildService.CaptureRowOffsets(bridge, beams)
        ' Built from the state before this transform. It is handed to SaveInitialIfMissing inside
        ' the Try, and that call is skipped on reset.
        Dim transformBaseline As BridgeTransformBaseline =
            CaptureTransformBaseline(
                bridgeAxis.IdStructure, bridge, objects, rowOffsets)
        If resetBaseline IsNot Nothing Then
            ApplyResetRowOffsets(rowOffsets, resetBaseline)
        Else
            ' Rows follow the change in transverse offset. Example: offset going from 2.0 to 3.5
            ' adds 1.5, so a row offset of 0.75 becomes 2.25; changes of 1e-9 or less are ignored.
            Dim transverseDeltaForRows As Double =
                targetTransverseOffset - bridge.TransverseOffset
            If Math.Abs(transverseDeltaForRows) > 0.000000001 Then
                For Each offsets As Double() In rowOffsets.Values
                    offsets(0) += transverseDeltaForRows
                Next
            End If
        End If
        ' Trajectories are resolved from the already adjusted offsets, so beam rows are placed on
        ' their new lines.
        Dim placementTrajectories As Dictionary(Of Integer, StructureElement) =
            BridgeRebuildService.ResolvePlacementTrajectories(
                bridgeAxis.IdStructure, alignment, objects, rowOffsets)
        ' Built with the replacement axis before anything is written, then opened as a scope
        ' around beam placement and again around the support rebuild.
        Dim supportRotationState As BridgeSupportRotationState =
            If(selectedSupportNumber > 0 AndAlso Not transverseOnly,
               BridgeSupportRotationRebuildScope.Capture(
                    beams, placementTrajectories, selectedSupportNumber,
                    targetData.getPillar(), alignment, replacement), Nothing)
        ' Support pillars keyed by number; fewer than two axes cannot form a span, so the
        ' transform is refused.
        Dim supportPillars As Dictionary(Of Integer, List(Of StructureElement)) =
            bridge.getPillars(objects, "")
        If supportPillars Is Nothing OrElse supportPillars.Count < 2 Then
            Throw New InvalidOperationException(
                "Для изменения требуется не менее двух осей опор.")
        End If
        Dim rigelMetadata As Dictionary(Of String, BridgeRigelMetadataSnapshot) =
            If(transverseOnly, CaptureRigelMetadata(objects), Nothing)
        Dim deckParameters As BridgeDeckParameters = Nothing
        Dim deckError As String = Nothing
        ' TryLoadFromAxis returns False both when nothing is stored and when stored data is
        ' broken; only a non-empty error text is treated as broken, so a bridge without a deck
        ' goes on.
        Dim hasDeck As Boolean = BridgeDeckParametersStore.TryLoadFromAxis(
            bridgeAxis.DWGEntity, deckParameters, deckError)
        If Not hasDeck AndAlso Not String.IsNullOrWhiteSpace(deckError) Then
            Throw New IO.InvalidDataException(deckError)
        End If
        Dim superstructureParameters As BridgeSuperstructureParameters = Nothing
        Dim superstructureError As String = Nothing
        If Not BridgeSuperstructureParametersStore.TryLoadFromAxis(
            bridgeAxis.DWGEntity, superstructureParameters, superstructureError) AndAlso
           Not String.IsNullOrWhiteSpace(superstructureError) Then
            Throw New IO.InvalidDataException(superstructureError)
        End If
        ' The translator runs only when a deck exists, and the superstructure is then validated
        ' against the translated deck.
        If parameterTranslator IsNot Nothing AndAlso hasDeck Then
            Dim translated As Tuple(Of BridgeDeckParameters, BridgeSuperstructureParameters) =
                parameterTranslator(
                    deckParameters, superstructureParameters, transverseDelta)
            deckParameters = translated.Item1
            superstructureParameters = translated.Item2
            If superstructureParameters IsNot Nothing Then
                BridgeSuperstructureGeometry.Validate(
                    deckParameters, superstructureParameters)
            End If
        End If
        ' Deck is rebuilt in the final pass when deck parameters are stored and either deck layer
        ' elements exist or the superstructure has slabs or zone layers to draw. AndAlso binds
        ' tighter than OrElse, so the three layer checks form one group.
        Dim deckPresent As Boolean = hasDeck AndAlso
            (objects.ContainsKey(StructureElement.typeObject.bridgeDeckLayerModel) AndAlso
             objects(StructureElement.typeObject.bridgeDeckLayerModel) IsNot Nothing AndAlso
             objects(StructureElement.typeObject.bridgeDeckLayerModel).Count > 0 OrElse
             HasRenderableSuperstructure(superstructureParameters))
        ' Analyze records which dependent parts the structure has, and ValidateSupportDependencies
        ' runs on it before any change.
        Dim rebuildPlan As BridgeRebuildPlan =
            BridgeRebuildPlan.Analyze(bridgeAxis, objects)
        rebuildPlan.ValidateSupportDependencies()
        Dim monolithParameters As BridgeMonolithParameters = Nothing
        Dim monolithError As String = Nothing
        Dim hasMonolithParameters As Boolean =
            BridgeMonolithParametersStore.TryLoadFromAxis(
                bridgeAxis.DWGEntity, monolithParameters, monolithError)
        If Not hasMonolithParameters AndAlso
           Not String.IsNullOrWhiteSpace(monolithError) Then
            Throw New IO.InvalidDataException(monolithError)
        End If
        ' The monolith is rebuilt when the plan found one or parameters are stored;
        ' ReadMonolithMode is asked to infer the mode only when a monolith exists without stored
        ' parameters.
        Dim rebuildMonolith As Boolean =
            If(rebuildPlan.HasBeamMonolith,
               True,
               hasMonolithParameters)
        Dim monolithMode As Boolean? =
            BridgeRebuildService.ReadMonolithMode(
                objects, rebuildPlan.HasBeamMonolith AndAlso
                    Not hasMonolithParameters)
        Dim transitionParameters As BridgeTransitionSlabParameters = Nothing
        Dim transitionError As String = Nothing
        Dim hasTransitionParameters As Boolean =
            BridgeTransitionSlabParametersStore.TryLoadFromAxis(
                bridgeAxis.DWGEntity, transitionParameters, transitionError)
        If Not hasTransitionParameters AndAlso
           Not String.IsNullOrWhiteSpace(transitionError) Then
            Throw New IO.InvalidDataException(transitionError)
        End If
        ' Transition slab elements without stored parameters could not be rebuilt, so the whole
        ' transform is refused.
        If rebuildPlan.HasTransitionSlabs AndAlso Not hasTransitionParameters Then
            Throw New IO.InvalidDataException(
                "Элементы переходных плит найдены без сохранённых параметров.")
        End If
        Dim rebuildTransitionSlabs As Boolean =
            rebuildPlan.HasTransitionSlabs OrElse
            hasTransitionParameters
        ' Evaluated before the snapshot with the pending pivot station shift and target offset, so
        ' an exception here ends the call before the model is touched.
        If hasTransitionParameters Then
            BridgeTransitionSlabGeometry.BuildAtCurrentFrame(
                bridgeAxis.DWGEntity, bridge, objects, transitionParameters,
                alignment, transverseDelta, targetTransverseOffset)
        End If
        Dim fenceParameters As BridgeFenceParameters = Nothing
        Dim fenceError As String = Nothing
        Dim hasFenceParameters As Boolean =
            BridgeFenceParametersStore.TryLoadFromAxis(
                bridgeAxis.DWGEntity, fenceParameters, fenceError)
        If Not hasFenceParameters AndAlso
           Not String.IsNullOrWhiteSpace(fenceError) Then
            Throw New IO.InvalidDataException(fenceError)
        End If
        If rebuildPlan.HasFences AndAlso Not hasFenceParameters Then
            Throw New IO.InvalidDataException(
                "Элементы ограждений найдены без сохранённых параметров.")
        End If
        Dim rebuildFences As Boolean =
            rebuildPlan.HasFences OrElse
            hasFenceParameters
        ' Fence geometry is evaluated against the deck parameters as translated above and the
        ' target offset, also before the snapshot.
        If hasFenceParameters Then
            BridgeFenceGeometry.Build(
                root.Arrangement, bridge, alignment, deckParameters,
                fenceParameters, targetTransverseOffset)
        End If
        ' Carrier for the model, document and alignment used by all placement and drawing calls;
        ' surfaces are attached later by ConfigureSupportSurfaces.
        Dim projectBridge As New ProjectBridge With {
            .BridgeModel = root.Arrangement,
            .ActivDocument = root.Drawing,
            .ProjectAlignment = alignment
        }
        BridgeRebuildService.PreflightSurfaces(
            root, bridgeAxis.IdStructure, bridge, rebuildPlan, deckParameters)
        BridgeRebuildService.PreflightCones(root, bridgeAxis, bridge)
        ' Start station written before the rebuild: a reset takes the baseline value, a preserved
        ' base keeps the current start, and otherwise ResolveRotationBaseStation derives it from
        ' the new centerline station and the current horizontal offset.
        Dim optimisticStartStation As Double =
            If(resetBaseline Is Nothing,
               If(preserveBaseStation,
                  bridge.startPlacementPosition,
                  BridgeRotationGeometry.ResolveRotationBaseStation(
                        targetSupportStation, bridge.HorizontalOffset)),
               resetBaseline.StartPlacementPosition)
        Dim optimisticHorizontalOffset As Double =
            If(resetBaseline Is Nothing,
               ResolveTransformHorizontalOffset(
                    bridge, definingData, targetData, targetSupportStation,
                    preserveBaseStation, selectedSupportNumber),
               resetBaseline.HorizontalOffset)

        ' The whole model is serialized here so the Catch below can reload it exactly; every
        ' mutating step that follows lies inside this Try.
        Using snapshot As New MemoryStream()
            root.NativeSaveToStream(snapshot)
            Try
                If resetBaseline Is Nothing Then
                    ' Skipped on reset, so a reset does not store the current state as a new
                    ' return point.
                    BridgeTransformBaselineStore.SaveInitialIfMissing(
                        bridgeAxis.DWGEntity, transformBaseline)
                End If
                ' Plan geometry handled by the appearance scope is moved by the same vector as the
                ' supports; rotations pass no vector and skip this.
                Using appearanceScope As BridgeAppearanceRebuildScope =
                        BridgeAppearanceRebuildScope.Begin(bridgeAxis.DWGEntity)
                    If movePlanDelta.HasValue Then
                        appearanceScope.TranslatePlanGeometry(
                            movePlanDelta.Value)
                    End If
                    ' Target axis first, then the others; each call rewrites the drawing line, the
                    ' pillar's stored axis points and its XRecord.
                    ApplyPillarAxis(targetData, targetAxis, replacement)
                    For Each replacementInfo As PillarAxisReplacement In replacements
                        ApplyPillarAxis(replacementInfo.Data, replacementInfo.Axis,
                                        replacementInfo.Replacement)
                    Next
                    ' Anchor, offsets and transverse offset are serialized into the axis element's
                    ' KeyParameter and written to the PROJECT_STRUCTURES XRecord, so the stored
                    ' record already holds the new placement when the rebuild steps start.
                    bridge.startPlacementPosition = optimisticStartStation
                    bridge.HorizontalOffset = optimisticHorizontalOffset
                    bridge.TransverseOffset = targetTransverseOffset
                    bridgeAxis.KeyParameter = JsonConvert.SerializeObject(bridge)
                    If Not FuncXRecords.setXRecords(
                        bridgeAxis.DWGEntity,
                        StructureElement.tableXRecords.PROJECT_STRUCTURES,
                        bridgeAxis, "") Then
                        Throw New InvalidOperationException(
                            "Не удалось сохранить положение сооружения.")
                    End If
                    ' Trajectories resolved earlier are applied now, after the axis and bridge
                    ' records have been written.
                    BridgeRebuildService.ApplyResolvedPlacementTrajectories(
                        objects, placementTrajectories)
                    Using strictRebuild As BridgeStrictRebuildScope =
                            BridgeStrictRebuildScope.Begin()
                        ' First deck pass with False; the final pass near the end uses True. The
                        ' map is re-read afterwards because the builder changes drawing elements.
                        If hasDeck Then
                            BridgeDeckBuilder.Build(
                                root, bridgeAxis.DWGEntity, alignment, deckParameters,
                                objects, False, superstructureParameters)
                            objects = bridge.getBridgeObjects(bridgeAxis.DWGEntity)
                        End If
                        ' The earth surface is resolved only when the plan found physical
                        ' supports.
                        ConfigureSupportSurfaces(
                            projectBridge, bridgeAxis.IdStructure, bridge,
                            rebuildPlan.HasPhysicalSupports)
                        ' Nested scopes around beam placement: pinned axis coordinates (with the
                        ' reset flag and skews), support rotation state, fixed beam lengths and
                        ' row offsets. They close in reverse order after PlacementStructureBeams.
                        Using pillarAxisScope As BridgePillarAxisPreservationScope =
                                BridgePillarAxisPreservationScope.Begin(
                                replacementMap, resetBaseline IsNot Nothing,
                                alignment, supportSkews)
                            Using supportScope As BridgeSupportRotationRebuildScope =
                                    BridgeSupportRotationRebuildScope.Begin(
                                    supportRotationState)
                                Using fixedLengthScope As BridgeFixedBeamLengthPreservationScope =
                                    BridgeFixedBeamLengthPreservationScope.Begin(
                                    If(transverseOnly, Nothing, preservedFixedLengths))
                                    Using rowOffsetScope As BridgeBeamOffsetPreservationScope =
                                    BridgeBeamOffsetPreservationScope.Begin(rowOffsets)
                                        ' Transverse-only: the selected support is made defining
                                        ' and the anchor is set to its new centerline station for
                                        ' the duration of placement, so beams are laid out from
                                        ' it; the original defining support is restored after the
                                        ' scopes close.
                                        If transverseOnly Then
                                            SetDefiningPillar(
                                                supportPillars, selectedSupportNumber)
                                            bridge.HorizontalOffset =
                                                targetSupportStation - bridge.startPlacementPosition
                                            bridgeAxis.KeyParameter =
                                            JsonConvert.SerializeObject(bridge)
                                            If Not FuncXRecords.setXRecords(
                                                bridgeAxis.DWGEntity,
                                                StructureElement.tableXRecords.PROJECT_STRUCTURES,
                                                bridgeAxis, String.Empty) Then
                                                Throw New InvalidOperationException(
                                                "Не удалось временно сохранить выбранную определяющую опору.")
                                            End If
                                        End If
                                        ' In the transverse-only case the free-standing
                                        ' replacement line is passed as the defining axis;
                                        ' otherwise definingAxis is passed, which ApplyPillarAxis
                                        ' has already rewritten when it is also the target.
                                        projectBridge.PlacementStructureBeams(
                                        bridgeAxis,
                                        beams,
                                        If(transverseOnly, replacement, definingAxis),
                                        supportPillars,
                                        placementTrajectories,
                                        objects,
                                        String.Empty,
                                        templateXml)
                                    End Using
                                End Using
                            End Using
                        End Using
                        ' Map re-read after placement. For transverse-only calls the defining flag
                        ' goes back to the original support, and the anchor is recomputed from
                        ' that support's new centerline crossing.
                        objects = bridge.getBridgeObjects(bridgeAxis.DWGEntity)
                        If transverseOnly Then
                            SetDefiningPillar(
                                bridge.getPillars(objects, ""),
                                selectedTransverseSupportNumber)
                            objects = bridge.getBridgeObjects(bridgeAxis.DWGEntity)
                            SynchronizeDefiningPlacementOrigin(
                                bridgeAxis, bridge, objects,
                                definingData.IdElement, alignment)
                            objects = bridge.getBridgeObjects(bridgeAxis.DWGEntity)
                        ElseIf selectedSupportNumber > 0 Then
                            UpdateRequiredRigelWidths(objects)
                            objects = bridge.getBridgeObjects(
                                bridgeAxis.DWGEntity)
                        End If
                        ' When rotation state was captured, supports are rebuilt with that scope
                        ' open, and the measured gaps at the terminal supports are then applied
                        ' using the freshly read map.
                        If supportRotationState Is Nothing Then
                            RebuildExistingSupports(
                                projectBridge, bridge, objects, templateXml)
                            objects = bridge.getBridgeObjects(bridgeAxis.DWGEntity)
                        Else
                            Using supportScope As BridgeSupportRotationRebuildScope =
                                    BridgeSupportRotationRebuildScope.Begin(
                                    supportRotationState)
                                RebuildExistingSupports(
                                    projectBridge, bridge, objects, templateXml)
                                objects = bridge.getBridgeObjects(
                                    bridgeAxis.DWGEntity)
                                BridgeSupportRotationRebuildScope. _
                                    ApplyFinalTerminalMeasuredGaps(
                                        objects,
                                        bridge.getPillars(objects, ""))
                            End Using
                        End If
                        ' Transition slabs are built with station shift 0 and the bridge's updated
                        ' TransverseOffset, because the bridge record already holds the final
                        ' placement.
                        If rebuildTransitionSlabs Then
                            BridgeTransitionSlabBuilder.BuildAtCurrentFrame(
                                root.Drawing, bridgeAxis.IdStructure,
                                bridgeAxis.DWGEntity, bridge, objects, transitionParameters,
                                alignment,
                                0, bridge.TransverseOffset)
                            objects = bridge.getBridgeObjects(
                                bridgeAxis.DWGEntity)
                        End If
                        ' If(monolithMode, False) passes False when no mode could be read.
                        If rebuildMonolith Then
                            BridgeRebuildService.RebuildBeamMonolith(
                                root, bridgeAxis, bridge, objects,
                                If(monolithMode, False), templateXml)
                            objects = bridge.getBridgeObjects(
                                bridgeAxis.DWGEntity)
                        End If
                        BridgeConeDesignBuilder.RebuildExisting(
                            root, bridgeAxis, bridge, objects)
                        ' Second deck pass with True, on a freshly read map so it sees the rebuilt
                        ' supports, monolith and cones.
                        If deckPresent Then
                            objects = bridge.getBridgeObjects(bridgeAxis.DWGEntity)
                            BridgeDeckBuilder.Build(
                                root, bridgeAxis.DWGEntity, alignment, deckParameters,
                                objects, True, superstructureParameters)
                        End If
                        If rebuildFences Then
                            objects = bridge.getBridgeObjects(bridgeAxis.DWGEntity)
                            BridgeFenceBuilder.Build(
                                root, bridgeAxis.IdStructure, bridgeAxis.DWGEntity,
                                bridge, alignment, objects, deckParameters,
                                fenceParameters, bridge.TransverseOffset)
                        End If
                        ' Edge consoles are rebuilt here only for non-transverse calls;
                        ' transverse-only calls get the full RebuildAll after the scopes close.
                        If Not transverseOnly Then
                            BridgeEdgeConsoleBuilder.RebuildIfPresent(
                                root, bridgeAxis)
                        End If
                        ' Post-checks for selected-support calls: the selected axis must still
                        ' match the replacement within 1e-6 in plan. Transverse-only calls then
                        ' require unchanged rigel widths and offsets; other calls require
                        ' unchanged skews of the remaining supports and fixed beam lengths.
                        If selectedSupportNumber > 0 Then
                            objects = bridge.getBridgeObjects(bridgeAxis.DWGEntity)
                            ValidateSelectedAxis(
                                objects, selectedSupportNumber, replacement)
                            If transverseOnly Then
                                ValidateRigelMetadata(
                                    objects, rigelMetadata)
                            Else
                                ValidateSupportSkews(
                                    objects, alignment, supportSkews)
                                If preservedFixedLengths IsNot Nothing Then
                                    BridgeFixedBeamLengthPreservationScope.Validate(
                                        bridge.getBeams(objects),
                                        preservedFixedLengths)
                                End If
                            End If
                        End If
                    End Using
                End Using
                ' The full RebuildAll for transverse-only calls runs outside the scopes but still
                ' inside the Try, so a failure there is rolled back too.
                If transverseOnly Then
                    BridgeRebuildService.RebuildAll(
                        root, bridgeAxis, alignment, templateXml)
                    objects = bridge.getBridgeObjects(bridgeAxis.DWGEntity)
                End If
                ' A reset clears the stored progress; a move records its pivot station shift and
                ' plan vector so a later reset can reverse them; rotations record neither.
                If resetBaseline IsNot Nothing Then
                    BridgeTransformBaselineStore.ClearProgress(
                        bridgeAxis.DWGEntity)
                ElseIf movePlanDelta.HasValue Then
                    BridgeTransformBaselineStore.AccumulateMove(
                        bridgeAxis.DWGEntity, transverseDelta, movePlanDelta.Value)
                End If
                root.Modified = True
                Return
            Catch ex As Exception
                ' Rollback: the stream is rewound and loaded, then the plan layer is rebound to
                ' the reloaded model. If loading fails, both errors surface in an
                ' AggregateException; otherwise the original exception is tagged with the
                ' Mirobex.ModelRollbackCompleted data entry and rethrown by Throw, which keeps its
                ' stack trace.
                Dim restoreError As Exception = Nothing
                Try
                    snapshot.Position = 0
                    root.NativeLoadFromStream(snapshot)
                    BridgePlanCompoundLayer.RebindModel(root)
                Catch failure As Exception
                    restoreError = failure
                End Try
                If restoreError IsNot Nothing Then
                    Throw New AggregateException(ex, restoreError)
                End If
                ex.Data("Mirobex.ModelRollbackCompleted") = True
                Throw
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Builds the reset record from the current state: bridge id, alignment name, anchor,
    ''' horizontal and transverse offsets, both end points of every support axis with its number,
    ''' and element 0 of each beam row offset in ascending row order. A support that cannot be fully
    ''' described, or a row array shorter than two, aborts the transform.
    ''' </summary>
    Private Shared Function CaptureTransformBaseline(
        bridgeId As String,
        bridge As Bridges,
        objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
        rowOffsets As Dictionary(Of Integer, Double())) _
        As BridgeTransformBaseline
        Dim baseline As New BridgeTransformBaseline With {
            .BridgeId = bridgeId,
            .AlignmentName = bridge.AlignmentName,
            .StartPlacementPosition = bridge.startPlacementPosition,
            .HorizontalOffset = bridge.HorizontalOffset,
            .TransverseOffset = bridge.TransverseOffset
        }
        If objects Is Nothing OrElse Not objects.ContainsKey(
            StructureElement.typeObject.axisPillar) OrElse
           objects(StructureElement.typeObject.axisPillar) Is Nothing Then
            Throw New InvalidOperationException(
                "Не найдены оси опор для сохранения исходного положения.")
        End If
        For Each item As StructureElement In objects(
            StructureElement.typeObject.axisPillar)
            Dim axis As DwgLine =
                If(item Is Nothing, Nothing, TryCast(item.DWGEntity, DwgLine))
            Dim number As Integer = GetSupportNumber(item)
            If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.IdElement) OrElse
               axis Is Nothing OrElse axis.Length <= 0 OrElse number <= 0 Then
                Throw New IO.InvalidDataException(
                    "Ось опоры не может быть сохранена в исходном положении.")
            End If
            baseline.Supports.Add(New BridgeTransformSupportSnapshot With {
                .IdElement = item.IdElement,
                .NumberPillar = number,
                .StartX = axis.StartPoint.X,
                .StartY = axis.StartPoint.Y,
                .StartZ = axis.StartPoint.Z,
                .EndX = axis.EndPoint.X,
                .EndY = axis.EndPoint.Y,
                .EndZ = axis.EndPoint.Z
            })
        Next
        For Each item As KeyValuePair(Of Integer, Double()) In rowOffsets.OrderBy(
            Function(entry) entry.Key)
            If item.Value Is Nothing OrElse item.Value.Length < 2 Then
                Throw New IO.InvalidDataException(
                    "Смещение ряда балок №" & item.Key.ToString() &
                    " повреждено.")
            End If
            baseline.Rows.Add(New BridgeTransformRowSnapshot With {
                .NumberRow = item.Key,
                .AxisOffset = item.Value(0)
            })
        Next
        Return baseline
    End Function

    ''' <summary>
    ''' Reset is refused when the baseline belongs to another structure id or the bridge now names
    ''' another alignment; ordinal comparison means a difference in letter case also counts.
    ''' </summary>
    Private Shared Sub ValidateResetIdentity(
        bridgeAxis As StructureElement,
        bridge As Bridges,
        baseline As BridgeTransformBaseline)
        If Not String.Equals(baseline.BridgeId, bridgeAxis.IdStructure,
                             StringComparison.Ordinal) Then
            Throw New InvalidOperationException(
                "Сохранённое исходное положение относится к другому сооружению.")
        End If
        If Not String.Equals(baseline.AlignmentName, bridge.AlignmentName,
                             StringComparison.Ordinal) Then
            Throw New InvalidOperationException(
                "Ось трассы сооружения изменилась после сохранения исходного положения; сброс невозможен.")
        End If
    End Sub

    ''' <summary>
    ''' Matches current axis pillars to baseline snapshots by IdElement and returns replacements for
    ''' every support except the defining one, which the caller restores itself. It requires unique,
    ''' non-empty ids, the same id set as the baseline and unchanged support numbers. Baseline ids
    ''' go into a HashSet, so the count is compared against distinct baseline ids.
    ''' </summary>
    Private Shared Function PrepareResetPillarReplacements(
        objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
        definingData As StructureElement,
        baseline As BridgeTransformBaseline) As List(Of PillarAxisReplacement)
        Dim pillars As List(Of StructureElement) =
            If(objects Is Nothing OrElse Not objects.ContainsKey(
                StructureElement.typeObject.axisPillar),
               Nothing, objects(StructureElement.typeObject.axisPillar))
        If pillars Is Nothing Then
            Throw New InvalidOperationException(
                "Текущие оси опор не найдены.")
        End If
        Dim currentById As New Dictionary(Of String, StructureElement)(
            StringComparer.Ordinal)
        For Each item As StructureElement In pillars
            If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.IdElement) OrElse
                currentById.ContainsKey(item.IdElement) Then
                Throw New IO.InvalidDataException(
                    "Состав текущих осей опор повреждён.")
            End If
            currentById.Add(item.IdElement, item)
        Next
        Dim baselineIds As New HashSet(Of String)(
            baseline.Supports.Select(Function(item) item.IdElement), StringComparer.Ordinal)
        If currentById.Count <> baselineIds.Count OrElse
            currentById.Keys.Any(Function(id) Not baselineIds.Contains(id)) Then
            Throw New InvalidOperationException(
                "Состав опор изменился после сохранения исходного положения; сброс невозможен.")
        End If
        Dim replacements As New List(Of PillarAxisReplacement)()
        For Each item As BridgeTransformSupportSnapshot In baseline.Supports
            Dim data As StructureElement = currentById(item.IdElement)
            If GetSupportNumber(data) <> item.NumberPillar Then
                Throw New InvalidOperationException(
                    "Нумерация опор изменилась после сохранения исходного положения; сброс невозможен.")
            End If
            If Not String.Equals(data.IdElement, definingData.IdElement,
                StringComparison.Ordinal) Then
                Dim currentAxis As DwgLine =
                    TryCast(data.DWGEntity, DwgLine)
                If currentAxis Is Nothing OrElse currentAxis.Length <= 0 Then
                    Throw New IO.InvalidDataException(
                        "Текущая ось опоры №" & item.NumberPillar.ToString() &
                        " повреждена.")
                End If
                replacements.Add(New PillarAxisReplacement With {
                    .Data = data,
                    .Axis = currentAxis,
                    .Replacement = CreateSnapshotAxis(item)
                })
            End If
        Next
        Return replacements
    End Function

    ''' <summary>
    ''' Writes the stored AxisOffset into element 0 of every row array. Row numbers must match
    ''' exactly; a repeated row number in the baseline makes Dictionary.Add throw.
    ''' </summary>
    Private Shared Sub ApplyResetRowOffsets(
        targetRowOffsets As Dictionary(Of Integer, Double()),
        baseline As BridgeTransformBaseline)
        Dim baselineRows As New Dictionary(Of Integer, BridgeTransformRowSnapshot)()
        For Each item As BridgeTransformRowSnapshot In baseline.Rows
            baselineRows.Add(item.NumberRow, item)
        Next
        If targetRowOffsets.Count <> baselineRows.Count OrElse
            targetRowOffsets.Keys.Any(
                Function(number) Not baselineRows.ContainsKey(number)) Then
            Throw New InvalidOperationException(
                "Состав рядов балок изменился после сохранения исходного положения; сброс невозможен.")
        End If
        For Each item As KeyValuePair(Of Integer, Double()) In targetRowOffsets
            item.Value(0) = baselineRows(item.Key).AxisOffset
        Next
    End Sub

    ''' <summary>
    ''' Free-standing line rebuilt from stored coordinates, used only as a coordinate source for
    ''' ApplyPillarAxis.
    ''' </summary>
    Private Shared Function CreateSnapshotAxis(
        snapshot As BridgeTransformSupportSnapshot) As DwgLine
        Return New DwgLine With {
            .StartPoint = New Vector3D(
                snapshot.StartX, snapshot.StartY, snapshot.StartZ),
            .EndPoint = New Vector3D(
                snapshot.EndX, snapshot.EndY, snapshot.EndZ)
        }
    End Function

    ''' <summary>
    ''' Renderable means at least one slab, or a zone with at least one layer; Nothing lists and
    ''' zones count as empty.
    ''' </summary>
    Private Shared Function HasRenderableSuperstructure(
        parameters As BridgeSuperstructureParameters) As Boolean
        If parameters Is Nothing Then Return False
        Return If(parameters.Slabs IsNot Nothing AndAlso
                  parameters.Slabs.Count > 0, True,
                  parameters.ZoneLayers IsNot Nothing AndAlso
                      parameters.ZoneLayers.Any(
                          Function(zone) zone IsNot Nothing AndAlso
                              zone.Layers IsNot Nothing AndAlso
                              zone.Layers.Count > 0))
    End Function

    ''' <summary>
    ''' Slides every support other than the defining one along the alignment by stationDelta. Each
    ''' support's pivot on the offset axis is found from the reference station, then its centerline
    ''' crossing; the axis is translated by the vector from that crossing to the centerline point at
    ''' crossing station plus stationDelta. Example: a crossing at 1250 with delta 3.5 moves to the
    ''' point at 1253.5. A delta of 1e-7 or less returns no replacements.
    ''' </summary>
    Private Shared Function PreparePillarReplacements(
        objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
        definingData As StructureElement,
        alignment As Alignment,
        referenceStation As Double,
        sourceTransverseOffset As Double,
        stationDelta As Double) As List(Of PillarAxisReplacement)
        Dim result As New List(Of PillarAxisReplacement)()
        If Math.Abs(stationDelta) <= 0.0000001 OrElse
           objects Is Nothing OrElse
           Not objects.ContainsKey(StructureElement.typeObject.axisPillar) OrElse
           objects(StructureElement.typeObject.axisPillar) Is Nothing Then
            Return result
        End If
        For Each pillarData As StructureElement In objects(
            StructureElement.typeObject.axisPillar)
            ' The defining support already has its own replacement, so it is skipped whether
            ' matched by reference or by id.
            If pillarData Is Nothing OrElse
               Object.ReferenceEquals(pillarData, definingData) OrElse
               String.Equals(
                   pillarData.IdElement, definingData.IdElement,
                   StringComparison.Ordinal) Then Continue For
            Dim axis As DwgLine = TryCast(pillarData.DWGEntity, DwgLine)
            Dim supportPillar As Pillar = pillarData.getPillar()
            If axis Is Nothing OrElse axis.Length <= 0 OrElse supportPillar Is Nothing Then
                Throw New IO.InvalidDataException(
                    "Параметры оси опоры повреждены: " & pillarData.IdElement)
            End If
            Dim pillarLocal As Vector3D = Nothing
            Dim pillarStation As Double = 0
            If Not BridgeRotationGeometry.TryGetDefiningPivotAtOffset(
                alignment, axis, referenceStation, sourceTransverseOffset,
                pillarStation, pillarLocal) Then
                Throw New InvalidOperationException(
                    "Ось опоры №" & supportPillar.Number.ToString() &
                    " не пересекает смещённую ось сооружения.")
            End If
            Dim globalStation As Double = 0
            Dim pivot As Vector3D = Nothing
            If Not BridgeRotationGeometry.TryGetDefiningPivot(
                alignment, axis, pillarStation, globalStation, pivot) AndAlso
               Not BridgeRotationGeometry.TryGetSupportLineStation(
                    alignment, axis, pillarStation, globalStation, pivot) Then
                Throw New InvalidOperationException(
                    "Продолжение оси опоры №" & supportPillar.Number.ToString() &
                    " не пересекает трассу.")
            End If
            Dim destination As New Vector2D()
            ' Offset 0 places the destination on the centerline itself; False from StaOffsetToPos
            ' means the shifted station falls outside the alignment.
            If Not alignment.Plan.CompoundLine.StaOffsetToPos(
                globalStation + stationDelta, 0, destination) Then
                Throw New InvalidOperationException(
                    "Новое положение опоры №" & supportPillar.Number.ToString() &
                    " выходит за пределы трассы.")
            End If
            result.Add(New PillarAxisReplacement With {
                .Data = pillarData,
                .Axis = axis,
                .Replacement = BridgeRotationGeometry.CreateTranslatedSupportAxis(
                    axis, New Vector2D(destination.X - pivot.X,
                                       destination.Y - pivot.Y))
            })
        Next
        Return result
    End Function

    ''' <summary>
    ''' Turns every support except the target by the target's signed turn, each about its own
    ''' centerline crossing. The angle is atan2 of the cross and dot products of the old and new
    ''' target directions; example: old (1, 0) and new (0, 1) give atan2(1, 0), a counter-clockwise
    ''' quarter turn. Each pivot comes from projecting the axis midpoint onto the alignment and
    ''' intersecting the axis extension with the centerline near that station.
    ''' </summary>
    Private Shared Function PrepareCoordinatedFloatPillarReplacements(
        objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
        targetData As StructureElement,
        targetAxis As DwgLine,
        replacement As DwgLine,
        alignment As Alignment) As List(Of PillarAxisReplacement)
        Dim result As New List(Of PillarAxisReplacement)()
        If targetAxis Is Nothing OrElse replacement Is Nothing OrElse
           alignment Is Nothing Then
            Throw New ArgumentNullException(
                "Не заданы данные согласованного поворота опор.")
        End If
        Dim sourceX As Double = targetAxis.EndPoint.X - targetAxis.StartPoint.X
        Dim sourceY As Double = targetAxis.EndPoint.Y - targetAxis.StartPoint.Y
        Dim targetX As Double = replacement.EndPoint.X -
                                replacement.StartPoint.X
        Dim targetY As Double = replacement.EndPoint.Y -
                                replacement.StartPoint.Y
        Dim sourceLength As Double = Math.Sqrt(
            sourceX * sourceX + sourceY * sourceY)
        Dim targetLength As Double = Math.Sqrt(
            targetX * targetX + targetY * targetY)
        ' A direction of near-zero plan length on either line leaves the angle undefined, so it is
        ' rejected.
        If sourceLength <= 0.000000001 OrElse
           targetLength <= 0.000000001 Then
            Throw New IO.InvalidDataException(
                "Направление выбранной опоры повреждено.")
        End If
        Dim angle As Double = Math.Atan2(
            sourceX * targetY - sourceY * targetX,
            sourceX * targetX + sourceY * targetY)
        Dim pillars As List(Of StructureElement) =
            If(objects Is Nothing OrElse
               Not objects.ContainsKey(
                   StructureElement.typeObject.axisPillar),
               Nothing, objects(StructureElement.typeObject.axisPillar))
        If pillars Is Nothing Then
            Throw New InvalidOperationException(
                "Оси опор не найдены.")
        End If
        For Each pillarData As StructureElement In pillars
            If pillarData Is Nothing OrElse
               String.Equals(
                   pillarData.IdElement, targetData.IdElement,
                   StringComparison.Ordinal) Then Continue For
            Dim axis As DwgLine = TryCast(pillarData.DWGEntity, DwgLine)
            If axis Is Nothing OrElse axis.Length <= 0 Then
                Throw New IO.InvalidDataException(
                    "Ось опоры повреждена: " & pillarData.IdElement)
            End If
            Dim center As New Vector2D(
                (axis.StartPoint.X + axis.EndPoint.X) / 2,
                (axis.StartPoint.Y + axis.EndPoint.Y) / 2)
            Dim centerStation As Double = 0
            Dim centerOffset As Double = 0
            If Not BridgeRotationGeometry.TryProjectPlanPoint(
                alignment, center, centerStation, centerOffset) Then
                Throw New InvalidOperationException(
                    "Не удалось определить положение оси опоры на трассе.")
            End If
            Dim pivotStation As Double = 0
            Dim pivot As Vector3D = Nothing
            If Not BridgeRotationGeometry.TryGetSupportLineStation(
                alignment, axis, centerStation, pivotStation, pivot) Then
                Throw New InvalidOperationException(
                    "Продолжение оси опоры не пересекает трассу.")
            End If
            result.Add(New PillarAxisReplacement With {
                .Data = pillarData,
                .Axis = axis,
                .Replacement = RotateAxisAroundPivot(axis, pivot, angle)
            })
        Next
        Return result
    End Function

    ''' <summary>
    ''' Rotates both end points with one precomputed cosine and sine; Z is kept.
    ''' </summary>
    Private Shared Function RotateAxisAroundPivot(
        axis As DwgLine, pivot As Vector3D,
        angle As Double) As DwgLine
        Dim cosine As Double = Math.Cos(angle)
        Dim sine As Double = Math.Sin(angle)
        Return New DwgLine With {
            .StartPoint = RotatePointAroundPivot(
                axis.StartPoint, pivot, cosine, sine),
            .EndPoint = RotatePointAroundPivot(
                axis.EndPoint, pivot, cosine, sine)
        }
    End Function

    ''' <summary>
    ''' Plan rotation about the pivot. Example: a point one unit east of the pivot turned by a
    ''' quarter turn ends one unit north of it.
    ''' </summary>
    Private Shared Function RotatePointAroundPivot(
        point As Vector3D, pivot As Vector3D,
        cosine As Double, sine As Double) As Vector3D
        Dim dx As Double = point.X - pivot.X
        Dim dy As Double = point.Y - pivot.Y
        Return New Vector3D(pivot.X + dx * cosine - dy * sine,
                            pivot.Y + dx * sine + dy * cosine, point.Z)
    End Function

    ''' <summary>
    ''' Recomputes HorizontalOffset so startPlacementPosition plus the offset lands on the
    ''' centerline crossing of the defining support, found by id in the freshly read map, and saves
    ''' the bridge record. Used after a transverse-only rebuild, where the anchor had been set from
    ''' the selected support. Example: start 1200 and crossing 1231.2 give 31.2.
    ''' </summary>
    Private Shared Sub SynchronizeDefiningPlacementOrigin(
        bridgeAxis As StructureElement,
        bridge As Bridges,
        objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
        definingId As String,
        alignment As Topomatic.Alg.Alignment)
        Dim definingData As StructureElement = Nothing
        If objects IsNot Nothing AndAlso
           objects.ContainsKey(StructureElement.typeObject.axisPillar) AndAlso
           objects(StructureElement.typeObject.axisPillar) IsNot Nothing Then
            definingData = objects(StructureElement.typeObject.axisPillar).
                FirstOrDefault(Function(item) item IsNot Nothing AndAlso
                                    String.Equals(
                                        item.IdElement, definingId,
                                        StringComparison.Ordinal))
        End If
        Dim axis As DwgLine =
            If(definingData Is Nothing, Nothing,
               TryCast(definingData.DWGEntity, DwgLine))
        If axis Is Nothing OrElse axis.Length <= 0 Then
            Throw New InvalidOperationException(
                "Не удалось найти сохранённую определяющую опору после поворота.")
        End If
        Dim center As New Vector2D(
            (axis.StartPoint.X + axis.EndPoint.X) / 2,
            (axis.StartPoint.Y + axis.EndPoint.Y) / 2)
        Dim centerStation As Double = 0
        Dim centerOffset As Double = 0
        If Not BridgeRotationGeometry.TryProjectPlanPoint(
            alignment, center, centerStation, centerOffset) Then
            Throw New InvalidOperationException(
                "Не удалось определить пикет определяющей опоры после поворота.")
        End If
        Dim pivotStation As Double = 0
        Dim pivot As Vector3D = Nothing
        If Not BridgeRotationGeometry.TryGetSupportLineStation(
            alignment, axis, centerStation, pivotStation, pivot) Then
            Throw New InvalidOperationException(
                "Определяющая опора не пересекает трассу после поворота.")
        End If
        bridge.HorizontalOffset = pivotStation - bridge.startPlacementPosition
        bridgeAxis.KeyParameter = JsonConvert.SerializeObject(bridge)
        If Not FuncXRecords.setXRecords(
            bridgeAxis.DWGEntity,
            StructureElement.tableXRecords.PROJECT_STRUCTURES,
            bridgeAxis, "") Then
            Throw New InvalidOperationException(
                "Не удалось сохранить пикет определяющей опоры после поворота.")
        End If
    End Sub

    Private Shared Function CapturePillarMetadata(
        pillars As Dictionary(Of Integer, List(Of StructureElement))) _
        As Dictionary(Of Integer, BridgePillarMetadataSnapshot)
        Dim result As New Dictionary(Of Integer, BridgePillarMetadataSnapshot)()
        For Each item As KeyValuePair(Of Integer, List(Of StructureElement)) In pillars
            If item.Value Is Nothing OrElse item.Value.Count < 2 OrElse
               item.Value(1) Is Nothing Then
                Throw New IO.InvalidDataException(
                    "Параметры опоры №" & item.Key.ToString() &
                    " повреждены.")
            End If
            Dim supportPillar As Pillar = item.Value(1).getPillar()
            If supportPillar Is Nothing Then
                Throw New IO.InvalidDataException(
                    "Параметры опоры повреждены.")
            End If
            result.Add(item.Key, New BridgePillarMetadataSnapshot With {
                .Clearence = supportPillar.Clearence,
                .RightClearence = supportPillar.RightClearence,
                .MinClearence = supportPillar.MinClearence,
                .Defining = supportPillar.Defining
            })
        Next
        Return result
    End Function

    Private Shared Sub ValidatePillarMetadata(
        pillars As Dictionary(Of Integer, List(Of StructureElement)),
        expected As Dictionary(Of Integer, BridgePillarMetadataSnapshot))
        If expected Is Nothing Then Return
        If pillars Is Nothing OrElse pillars.Count <> expected.Count Then
            Throw New InvalidOperationException(
                "Состав опор изменился при повороте.")
        End If
        For Each item As KeyValuePair(Of Integer, BridgePillarMetadataSnapshot) In expected
            If Not pillars.ContainsKey(item.Key) OrElse
               pillars(item.Key) Is Nothing OrElse
               pillars(item.Key).Count < 2 OrElse
               pillars(item.Key)(1) Is Nothing Then
                Throw New InvalidOperationException(
                    "Опора №" & item.Key.ToString() &
                    " не найдена после поворота.")
            End If
            Dim supportPillar As Pillar = pillars(item.Key)(1).getPillar()
            If supportPillar Is Nothing OrElse
               Math.Abs(supportPillar.Clearence - item.Value.Clearence) > 0.000000001 OrElse
               Math.Abs(supportPillar.RightClearence - item.Value.RightClearence) > 0.000000001 OrElse
               Math.Abs(supportPillar.MinClearence - item.Value.MinClearence) > 0.000000001 OrElse
               supportPillar.Defining <> item.Value.Defining Then
                Throw New InvalidOperationException(
                    "Параметры зазоров или определяющая опора изменились при повороте.")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Width and axis offset of every rigel, keyed by number and sub-number text such as 3:1; two
    ''' rigels with the same key make Dictionary.Add throw.
    ''' </summary>
    Private Shared Function CaptureRigelMetadata(
        objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement))) _
        As Dictionary(Of String, BridgeRigelMetadataSnapshot)
        Dim result As New Dictionary(Of String, BridgeRigelMetadataSnapshot)(
            StringComparer.Ordinal)
        If objects Is Nothing OrElse Not objects.ContainsKey(
            StructureElement.typeObject.axisRigel) OrElse
           objects(StructureElement.typeObject.axisRigel) Is Nothing Then
            Return result
        End If
        For Each rigelData As StructureElement In objects(
            StructureElement.typeObject.axisRigel)
            Dim rigel As RigelPillar =
                If(rigelData Is Nothing, Nothing, rigelData.getRigelPillar())
            If rigel Is Nothing Then
                Throw New IO.InvalidDataException(
                    "Параметры ригеля повреждены.")
            End If
            Dim key As String = GetSupportNumber(rigelData).ToString() & ":" &
                                GetSupportSubNumber(rigelData).ToString()
            result.Add(key, New BridgeRigelMetadataSnapshot With {
                .Width = rigel.Width,
                .AxisOffset = rigel.AxisOffset
            })
        Next
        Return result
    End Function

    ''' <summary>
    ''' Fails when rigels appear or disappear, or when any width or axis offset moved by more than
    ''' 1e-9.
    ''' </summary>
    Private Shared Sub ValidateRigelMetadata(
        objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
        expected As Dictionary(Of String, BridgeRigelMetadataSnapshot))
        If expected Is Nothing Then Return
        Dim current As Dictionary(Of String, BridgeRigelMetadataSnapshot) =
            CaptureRigelMetadata(objects)
        If current.Count <> expected.Count OrElse
           expected.Keys.Any(Function(key) Not current.ContainsKey(key)) Then
            Throw New InvalidOperationException(
                "Состав ригелей изменился при повороте.")
        End If
        For Each item As KeyValuePair(Of String, BridgeRigelMetadataSnapshot) In expected
            If Math.Abs(current(item.Key).Width - item.Value.Width) > 0.000000001 OrElse
               Math.Abs(current(item.Key).AxisOffset -
                        item.Value.AxisOffset) > 0.000000001 Then
                Throw New InvalidOperationException(
                    "Ширина или смещение ригеля изменились при повороте.")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Flags exactly the support with the given number as defining and clears the flag on all
    ''' others, writing each pillar's record; element 1 of each per-number list is taken as the
    ''' pillar data. Records are written inside the loop, so when no number matches every flag has
    ''' already been cleared before the exception, and TransformAndRebuild's rollback restores them.
    ''' </summary>
    Private Shared Sub SetDefiningPillar(
        pillars As Dictionary(Of Integer, List(Of StructureElement)),
        definingNumber As Integer)
        If pillars Is Nothing Then
            Throw New IO.InvalidDataException(
                "Оси опор не найдены.")
        End If
        Dim found As Boolean = False
        For Each item As KeyValuePair(Of Integer, List(Of StructureElement)) In pillars
            If item.Value Is Nothing OrElse item.Value.Count < 2 OrElse
               item.Value(1) Is Nothing Then
                Throw New IO.InvalidDataException(
                    "Параметры опоры №" & item.Key.ToString() &
                    " повреждены.")
            End If
            Dim element As StructureElement = item.Value(1)
            Dim supportPillar As Pillar = element.getPillar()
            If supportPillar Is Nothing Then
                Throw New IO.InvalidDataException(
                    "Параметры опоры повреждены.")
            End If
            ' Assigns the result of a comparison, so Defining is True only for the matching
            ' number.
            supportPillar.Defining = supportPillar.Number = definingNumber
            found = found OrElse supportPillar.Defining
            element.KeyParameter = JsonConvert.SerializeObject(supportPillar)
            If Not FuncXRecords.setXRecords(
                element.DWGEntity,
                StructureElement.tableXRecords.PROJECT_STRUCTURES,
                element, "") Then
                Throw New InvalidOperationException(
                    "Не удалось сохранить определяющую опору №" & definingNumber.ToString() & ".")
            End If
        Next
        If Not found Then
            Throw New InvalidOperationException(
                "Определяющая опора №" & definingNumber.ToString() & " не найдена.")
        End If
    End Sub

    ''' <summary>
    ''' Moves an existing axis line in place and mirrors its new end points into the pillar's
    ''' _elementBridgePoint, creating that collection if absent. It then re-serializes the pillar
    ''' into KeyParameter and writes it to the axis XRecord, so the drawing and the stored
    ''' parameters agree.
    ''' </summary>
    Private Shared Sub ApplyPillarAxis(
        data As StructureElement,
        axis As DwgLine,
        replacement As DwgLine)
        axis.StartPoint = replacement.StartPoint
        axis.EndPoint = replacement.EndPoint
        Dim supportPillar As Pillar = data.getPillar()
        If supportPillar Is Nothing Then
            Throw New IO.InvalidDataException(
                "Параметры оси опоры повреждены: " & data.IdElement)
        End If
        If supportPillar._elementBridgePoint Is Nothing Then
            supportPillar._elementBridgePoint = New PointsCollections()
        End If
        supportPillar._elementBridgePoint.StartAxisPoint = replacement.StartPoint
        supportPillar._elementBridgePoint.EndAxisPoint = replacement.EndPoint
        data.KeyParameter = JsonConvert.SerializeObject(supportPillar)
        If Not FuncXRecords.setXRecords(
            axis, StructureElement.tableXRecords.PROJECT_STRUCTURES, data, "") Then
            Throw New InvalidOperationException(
                "Не удалось сохранить ось опоры №" & supportPillar.Number.ToString() & ".")
        End If
    End Sub

    ''' <summary>
    ''' Attaches the project and earth surfaces used by support placement. resolveEarthSurface False
    ''' or a blank EarthSurfaceName leaves EgSurface Nothing; otherwise the named surface is looked
    ''' up with requireSurface and a label for its messages.
    ''' </summary>
    Friend Shared Sub ConfigureSupportSurfaces(
        projectBridge As ProjectBridge,
        bridgeId As String,
        bridge As Bridges,
        Optional resolveEarthSurface As Boolean = True)
        Dim beamSurfaceName As String =
            FuncSurface.getBeamSurfaceReference(bridgeId, bridge)
        ' Пустая ссылка на поверхность означает проектную поверхность трассы.
        If String.IsNullOrWhiteSpace(beamSurfaceName) Then
            projectBridge.ProjectSurface =
                FuncAlignment.getSurfaceToAlignment(bridge.AlignmentName)
        Else
            projectBridge.ProjectSurface =
                FuncSurface.requireSurface(
                    projectBridge.BridgeModel, beamSurfaceName,
                    "Проектная поверхность")
        End If
        If Not resolveEarthSurface OrElse
           String.IsNullOrWhiteSpace(bridge.EarthSurfaceName) Then
            projectBridge.EgSurface = Nothing
            Return
        End If
        projectBridge.EgSurface =
            FuncSurface.requireSurface(
                projectBridge.BridgeModel, bridge.EarthSurfaceName,
                "Поверхность земли")
    End Sub

    ''' <summary>
    ''' Checks support composition: each nozzle or rigel root has a unique number:sub-number key, a
    ''' matching axis and enough adjacent beams, and no key has both a nozzle and a rigel. Every
    ''' support component element must belong to a known root key. Example: a component with number
    ''' 3 and sub-number 0 maps to key 3:1 and needs a nozzle or rigel with that key.
    ''' </summary>
    Friend Shared Sub ValidateSupportGraphs(
        objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)))
        If objects Is Nothing Then
            Throw New InvalidOperationException(
                "Не удалось прочитать состав сооружения.")
        End If
        Dim nozzleNumbers As New HashSet(Of String)(
            StringComparer.Ordinal)
        Dim rigelNumbers As New HashSet(Of String)(
            StringComparer.Ordinal)
        AddSupportRoots(
            objects, StructureElement.typeObject.axisNozzle,
            nozzleNumbers, "крайней")
        AddSupportRoots(
            objects, StructureElement.typeObject.axisRigel,
            rigelNumbers, "промежуточной")
        For Each numberAxis As String In nozzleNumbers
            If rigelNumbers.Contains(numberAxis) Then
                Throw New InvalidOperationException(
                    "Для подопоры " & numberAxis &
                    " одновременно заданы насадка и ригель.")
            End If
        Next
        For Each item As KeyValuePair(Of StructureElement.typeObject, List(Of StructureElement)) In objects
            If Not IsSupportComponent(item.Key) OrElse item.Value Is Nothing Then Continue For
            For Each element As StructureElement In item.Value
                If element Is Nothing Then
                    Throw New InvalidOperationException(
                        "Состав опоры содержит пустой элемент.")
                End If
                Dim number As Integer = GetSupportNumber(element)
                Dim subNumber As Integer = GetSupportSubNumber(element)
                If number <= 0 Then
                    Throw New InvalidOperationException(
                        "Не удалось определить номер элемента опоры «" &
                        item.Key.ToString() & "».")
                End If
                Dim numberAxis As String = SupportKey(number, subNumber)
                If Not nozzleNumbers.Contains(numberAxis) AndAlso
                   Not rigelNumbers.Contains(numberAxis) Then
                    Throw New InvalidOperationException(
                        "Элемент подопоры " &
                        numberAxis &
                        " не связан с насадкой или ригелем.")
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Adds each root of one type to numbers, failing on Nothing elements, non-positive numbers or
    ''' repeated keys. Nozzle roots need adjacent beams in one span and rigel roots in two.
    ''' </summary>
    Private Shared Sub AddSupportRoots(
        objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
        [type] As StructureElement.typeObject,
        numbers As HashSet(Of String),
        description As String)
        If Not objects.ContainsKey([type]) OrElse objects([type]) Is Nothing Then Return
        For Each element As StructureElement In objects([type])
            If element Is Nothing Then
                Throw New InvalidOperationException(
                    "Состав " & description & " опоры содержит пустой элемент.")
            End If
            Dim number As Integer = GetSupportNumber(element)
            Dim subNumber As Integer = GetSupportSubNumber(element)
            If number <= 0 Then
                Throw New InvalidOperationException(
                    "Не удалось определить номер " & description & " опоры.")
            End If
            Dim numberAxis As String = SupportKey(number, subNumber)
            ' HashSet.Add returns False for a key already present, which here means two roots for
            ' one sub-support.
            If Not numbers.Add(numberAxis) Then
                Throw New InvalidOperationException(
                    "Найдено несколько осей " & description & " подопоры " &
                    numberAxis & ".")
            End If
            RequireAxis(objects, number)
            ValidateSupportBeams(
                objects, number, element,
                If([type] = StructureElement.typeObject.axisNozzle, 1, 2))
        Next
    End Sub

    ''' <summary>
    ''' Filters the beams at this support number by the root's BeamFrom, BeamTo and BeamRows and
    ''' requires the given span count. When the root's parameters cannot be read, the bounds stay 0
    ''' and the rows Nothing and are passed on as such.
    ''' </summary>
    Private Shared Sub ValidateSupportBeams(
        objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
        number As Integer,
        root As StructureElement,
        requiredSpanCount As Integer)
        Dim beams As List(Of Dictionary(Of Integer, StructureElement)) =
            Pillar.getBeamsPillarByNumber(number, objects)
        Dim beamFrom As Integer
        Dim beamTo As Integer
        Dim rows As IEnumerable(Of Integer) = Nothing
        ' root.Name holds the element kind, so one routine reads either nozzle or rigel bounds.
        If root.Name = StructureElement.typeObject.axisNozzle Then
            Dim nozzle As NozzlePillar = root.getNozzlePillar()
            If nozzle IsNot Nothing Then
                beamFrom = nozzle.BeamFrom
                beamTo = nozzle.BeamTo
                rows = nozzle.BeamRows
            End If
        Else
            Dim rigel As RigelPillar = root.getRigelPillar()
            If rigel IsNot Nothing Then
                beamFrom = rigel.BeamFrom
                beamTo = rigel.BeamTo
                rows = rigel.BeamRows
            End If
        End If
        If Not SupportBeamSelection.HasSpanCount(
            SupportBeamSelection.Filter(beams, beamFrom, beamTo, rows), requiredSpanCount) Then
            Throw New InvalidOperationException(
                "Для опоры №" & number.ToString() & " не найдены смежные балки.")
        End If
    End Sub

    ''' <summary>
    ''' Invariant culture keeps keys independent of the current culture; sub-numbers below 1 are
    ''' raised to 1, so 0 and 1 share a key.
    ''' </summary>
    Private Shared Function SupportKey(
        number As Integer, subNumber As Integer) As String
        Return number.ToString(CultureInfo.InvariantCulture) & ":" &
               Math.Max(1, subNumber).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Reads the sub-number from JSON key NumberSubPillars, then NumberSubPillar, then Number,
    ''' taking the first positive integer; missing data or no positive value yields 1.
    ''' </summary>
    Private Shared Function GetSupportSubNumber(
        data As StructureElement) As Integer
        If data Is Nothing OrElse String.IsNullOrWhiteSpace(data.KeyParameter) Then
            Return 1
        End If
        Dim value As Integer
        If Integer.TryParse(FuncJson.getValue(
            data.KeyParameter, "NumberSubPillars"), value) AndAlso value > 0 Then
            Return value
        End If
        If Integer.TryParse(FuncJson.getValue(
            data.KeyParameter, "NumberSubPillar"), value) AndAlso value > 0 Then
            Return value
        End If
        If Integer.TryParse(FuncJson.getValue(
            data.KeyParameter, "Number"), value) AndAlso value > 0 Then
            Return value
        End If
        Return 1
    End Function

    ''' <summary>
    ''' Reads NumberPillar, then Number, from the element's JSON. Unlike the sub-number reader it
    ''' accepts zero or negative values, and it returns 0 when neither parses or there is no data;
    ''' callers test for values of 0 or less.
    ''' </summary>
    Private Shared Function GetSupportNumber(
        data As StructureElement) As Integer
        If data Is Nothing OrElse String.IsNullOrWhiteSpace(data.KeyParameter) Then
            Return 0
        End If
        Dim value As Integer
        If Integer.TryParse(FuncJson.getValue(
            data.KeyParameter, "NumberPillar"), value) Then
            Return value
        End If
        If Integer.TryParse(FuncJson.getValue(
            data.KeyParameter, "Number"), value) Then
            Return value
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Classifies element kinds by the integer value of typeObject against fixed ranges, so
    ''' renumbering the enumeration changes which kinds count as support components.
    ''' </summary>
    Friend Shared Function IsSupportComponent(
        [type] As StructureElement.typeObject) As Boolean
        Select Case CInt([type])
            Case 105 To 117, 120 To 154, 164 To 179, 183, 200 To 203
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Validates, before any rebuild, that every nozzle and rigel root has readable parameters and
    ''' that the parts its support definition requires are present and parse. Nozzles always need a
    ''' cabinet wall; grillage and preparation are needed when flagged. At most one HandPillar and
    ''' one PostcardPillar element per side is allowed, and SubFermenters, rack and pile arrays may
    ''' hold no Nothing entries.
    ''' </summary>
    Friend Shared Sub PreflightSupportData(
        objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)))
        If objects Is Nothing Then
            Throw New InvalidOperationException(
                "Не удалось прочитать состав опор.")
        End If
        If objects.ContainsKey(StructureElement.typeObject.axisNozzle) AndAlso
           objects(StructureElement.typeObject.axisNozzle) _
               IsNot Nothing Then
            For Each root As StructureElement In objects(
                StructureElement.typeObject.axisNozzle)
                Dim number As Integer = GetSupportNumber(root)
                Dim subNumber As Integer = GetSupportSubNumber(root)
                If number <= 0 OrElse root.getNozzlePillar() Is Nothing Then
                    Throw New InvalidOperationException(
                        "Параметры крайней опоры повреждены.")
                End If
                Dim definition As SupportInstanceDefinition =
                    ResolveSupportDefinition(objects, number, subNumber)
                Dim cabinet As StructureElement =
                    RequireSingleSupportData(
                        CabinetWallPillar.getAxis(
                            objects, number, subNumber),
                        "шкафной стенки", number, subNumber, True)
                Dim grillage As StructureElement =
                    GrillagePillar.getGrillagePillar(objects, number, subNumber)
                Dim preparation As StructureElement =
                    PreparationPillar.getPreparationPillar(objects, number, subNumber)
                RequireSupportData(cabinet, "шкафной стенки", number)
                ' GetValueOrDefault treats an unset presence flag as False, which makes that part
                ' optional.
                If definition.PresenceGrillage.GetValueOrDefault() Then RequireSupportData(grillage, "ростверка", number)
                If definition.PresencePreparation.GetValueOrDefault() Then RequireSupportData(preparation, "подготовки", number)
                If cabinet.getCabinetWallPillar() Is Nothing OrElse
                   (definition.PresenceGrillage.GetValueOrDefault() AndAlso
                    grillage.getGrillagePillar() Is Nothing) OrElse
                   (definition.PresencePreparation.GetValueOrDefault() AndAlso
                    preparation.getPreparationPillar() Is Nothing) Then
                    Throw New InvalidOperationException(
                        "Параметры крайней опоры №" &
                        number.ToString() & " повреждены.")
                End If
                ValidateOptionalSupportData(
                    HandPillar.getHandPillar(
                        objects, number, Pillar.SidePillarElement.Left, subNumber),
                    "левого откосного крыла", number, subNumber, True)
                ValidateOptionalSupportData(
                    HandPillar.getHandPillar(
                        objects, number, Pillar.SidePillarElement.Right,
                        subNumber),
                    "правого откосного крыла", number, subNumber, True)
                ValidateOptionalSupportData(
                    PostcardPillar.getPostcardPillar(
                        objects, number, Pillar.SidePillarElement.Left, subNumber),
                    "левого открылка", number, subNumber, False)
                ValidateOptionalSupportData(
                    PostcardPillar.getPostcardPillar(
                        objects, number, Pillar.SidePillarElement.Right, subNumber),
                    "правого открылка", number, subNumber, False)
                ValidateSupportArrays(objects, number, subNumber)
            Next
        End If
        If objects.ContainsKey(StructureElement.typeObject.axisRigel) AndAlso
           objects(StructureElement.typeObject.axisRigel) _
               IsNot Nothing Then
            For Each root As StructureElement In objects(
                StructureElement.typeObject.axisRigel)
                Dim number As Integer = GetSupportNumber(root)
                Dim subNumber As Integer = GetSupportSubNumber(root)
                If number <= 0 OrElse root.getRigelPillar() Is Nothing Then
                    Throw New InvalidOperationException(
                        "Параметры промежуточной опоры повреждены.")
                End If
                Dim definition As SupportInstanceDefinition =
                    ResolveSupportDefinition(objects, number, subNumber)
                Dim grillage As StructureElement =
                    GrillagePillar.getGrillagePillar(objects, number, subNumber)
                Dim preparation As StructureElement =
                    PreparationPillar.getPreparationPillar(objects, number, subNumber)
                If definition.PresenceGrillage.GetValueOrDefault() Then RequireSupportData(grillage, "ростверка", number)
                If definition.PresencePreparation.GetValueOrDefault() Then RequireSupportData(preparation, "подготовки", number)
                If (definition.PresenceGrillage.GetValueOrDefault() AndAlso
                    grillage.getGrillagePillar() Is Nothing) OrElse
                   (definition.PresencePreparation.GetValueOrDefault() AndAlso
                    preparation.getPreparationPillar() Is Nothing) Then
                    Throw New InvalidOperationException(
                        "Параметры промежуточной опоры №" &
                        number.ToString() & " повреждены.")
                End If
                ValidateSupportArrays(objects, number, subNumber)
            Next
        End If
    End Sub

    ''' <summary>
    ''' An element whose KeyParameter is blank is treated the same as a missing element.
    ''' </summary>
    Private Shared Sub RequireSupportData(
        data As StructureElement, description As String, number As Integer)
        If data Is Nothing OrElse String.IsNullOrWhiteSpace(data.KeyParameter) Then
            Throw New InvalidOperationException(
                "Не найдены параметры " & description &
                " опоры №" & number.ToString() & ".")
        End If
    End Sub

    ''' <summary>
    ''' The definition comes from the numbered axis pillar resolved for the sub-number; its
    ''' PresenceGrillage and PresencePreparation flags decide which parts are mandatory.
    ''' </summary>
    Private Shared Function ResolveSupportDefinition(
        objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
        number As Integer, subNumber As Integer) As SupportInstanceDefinition
        Dim axis As StructureElement = Pillar.getAxisPillar(objects, number, False)
        Dim supportPillar As Pillar = If(axis Is Nothing, Nothing, axis.getPillar())
        If supportPillar Is Nothing Then
            Throw New InvalidOperationException(
                "Не найдены параметры опоры №" & number.ToString() & ".")
        End If
        Return supportPillar.ResolveSupportInstance(subNumber)
    End Function

    ''' <summary>
    ''' Returns the stored grillage, or, when none is stored and it is not required, a placeholder
    ''' carrying only the support number and sub-number. Stored data that does not parse throws.
    ''' </summary>
    Private Shared Function LoadGrillage(
        objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
        number As Integer, subNumber As Integer, required As Boolean) As GrillagePillar
        Dim data As StructureElement =
            GrillagePillar.getGrillagePillar(objects, number, subNumber)
        If data Is Nothing OrElse String.IsNullOrWhiteSpace(data.KeyParameter) Then
            If required Then RequireSupportData(data, "ростверка", number)
            Return New GrillagePillar With {.NumberPillar = number, .Number = subNumber}
        End If
        Dim grillage As GrillagePillar = data.getGrillagePillar()
        If grillage Is Nothing Then
            Throw New InvalidOperationException(
                "Параметры ростверка опоры №" & number.ToString() & " повреждены.")
        End If
        Return grillage
    End Function

    ''' <summary>
    ''' Same rules as LoadGrillage, applied to the preparation layer.
    ''' </summary>
    Private Shared Function LoadPreparation(
        objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
        number As Integer, subNumber As Integer, required As Boolean) As PreparationPillar
        Dim data As StructureElement =
            PreparationPillar.getPreparationPillar(objects, number, subNumber)
        If data Is Nothing OrElse String.IsNullOrWhiteSpace(data.KeyParameter) Then
            If required Then RequireSupportData(data, "подготовки", number)
            Return New PreparationPillar With {.NumberPillar = number, .Number = subNumber}
        End If
        Dim preparation As PreparationPillar = data.getPreparationPillar()
        If preparation Is Nothing Then
            Throw New InvalidOperationException(
                "Параметры подготовки опоры №" & number.ToString() & " повреждены.")
        End If
        Return preparation
    End Function

    ''' <summary>
    ''' Optional parts: none is fine, exactly one must have parameters that parse as the expected
    ''' type, and more than one is rejected by RequireSingleSupportData.
    ''' </summary>
    Private Shared Sub ValidateOptionalSupportData(
        items As List(Of StructureElement),
        description As String,
        number As Integer,
        subNumber As Integer,
        isHand As Boolean)
        If items Is Nothing OrElse items.Count = 0 Then Return
        Dim data As StructureElement =
            RequireSingleSupportData(
                items, description, number, subNumber, False)
        RequireSupportData(data, description, number)
        If (isHand AndAlso data.getHandPillar() Is Nothing) OrElse
           (Not isHand AndAlso data.getPostcardPillar() Is Nothing) Then
            Throw New InvalidOperationException(
                "Параметры " & description & " опоры №" &
                number.ToString() & " повреждены.")
        End If
    End Sub

    ''' <summary>
    ''' Nothing entries are dropped before counting. None left throws only when required and
    ''' otherwise returns Nothing; two or more throw.
    ''' </summary>
    Private Shared Function RequireSingleSupportData(
        items As List(Of StructureElement),
        description As String,
        number As Integer,
        subNumber As Integer,
        required As Boolean) As StructureElement
        Dim filtered As List(Of StructureElement) =
            If(items, New List(Of StructureElement)()). _
            Where(Function(item) item IsNot Nothing).ToList()
        If filtered.Count = 0 Then
            If required Then
                Throw New InvalidOperationException(
                    "Не найдены параметры " & description &
                    " подопоры " & SupportKey(number, subNumber) &
                    ".")
            End If
            Return Nothing
        End If
        If filtered.Count <> 1 Then
            Throw New InvalidOperationException(
                "Найдено несколько элементов " & description &
                " подопоры " & SupportKey(number, subNumber) & ".")
        End If
        Return filtered(0)
    End Function

    ''' <summary>
    ''' Nothing entries in the SubFermenters, rack or pile arrays mean a part whose data did not
    ''' parse; custom racks also have their geometry validated.
    ''' </summary>
    Private Shared Sub ValidateSupportArrays(
        objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
        number As Integer,
        subNumber As Integer)
        Dim fermenters() As SubFermenters =
            SubFermenters.getSubFermentersPillar(objects, number, subNumber)
        If fermenters IsNot Nothing AndAlso
           fermenters.Any(Function(value) value Is Nothing) Then
            Throw New InvalidOperationException(
                "Параметры подферменников опоры №" &
                number.ToString() & " повреждены.")
        End If
        Dim racks() As RackPillar =
            RackPillar.getRackPillarToArray(objects, number, subNumber)
        If racks IsNot Nothing AndAlso
           racks.Any(Function(value) value Is Nothing) Then
            Throw New InvalidOperationException(
                "Параметры стоек опоры №" & number.ToString() &
                " повреждены.")
        End If
        If racks IsNot Nothing Then
            For Each rack As RackPillar In racks
                If rack IsNot Nothing AndAlso
                   rack.RackType = RackPillar.TypeRack.Custom Then
                    BridgeCustomRackGeometry.Validate(
                        rack.CustomGeometry)
                End If
            Next
        End If
        Dim piles() As PilePillar =
            PilePillar.getPilePillarToArray(objects, number, subNumber)
        If piles IsNot Nothing AndAlso
           piles.Any(Function(value) value Is Nothing) Then
            Throw New InvalidOperationException(
                "Параметры свай опоры №" & number.ToString() &
                " повреждены.")
        End If
    End Sub

    ''' <summary>
    ''' Re-places and redraws every nozzle support with a positive NumberPillar, then every such
    ''' rigel support, from stored parameters. Each loop walks a ToList copy of the roots, because
    ''' objects is replaced with a fresh map after each support is drawn and later lookups must see
    ''' the new elements. objects is passed by value, so callers re-read the map afterwards.
    ''' </summary>
    Friend Shared Sub RebuildExistingSupports(
        projectBridge As ProjectBridge,
        bridge As Bridges,
        objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
        templateXml As String)
        If objects Is Nothing Then Return
        If objects.ContainsKey(StructureElement.typeObject.axisNozzle) Then
            For Each root As StructureElement In objects(
                StructureElement.typeObject.axisNozzle).ToList()
                Dim number As Integer = CInt(FuncJson.getValue(
                    root.KeyParameter, "NumberPillar"))
                If number <= 0 Then Continue For
                Dim subNumber As Integer = GetSupportSubNumber(root)
                Dim axis As StructureElement =
                    RequireAxis(objects, number)
                Dim definition As SupportInstanceDefinition =
                    ResolveSupportDefinition(objects, number, subNumber)
                Dim nozzle As NozzlePillar = root.getNozzlePillar()
                Dim fermenters() As SubFermenters =
                    SubFermenters.getSubFermentersPillar(objects, number, subNumber)
                Dim cabinetData As StructureElement =
                    RequireSingleSupportData(
                        CabinetWallPillar.getAxis(
                            objects, number, subNumber),
                        "шкафной стенки", number, subNumber, True)
                Dim cabinet As CabinetWallPillar =
                    If(cabinetData Is Nothing, Nothing,
                       cabinetData.getCabinetWallPillar())
                Dim leftHandData As StructureElement =
                    RequireSingleSupportData(
                        HandPillar.getHandPillar(
                            objects, number, Pillar.SidePillarElement.Left,
                            subNumber), "левого откосного крыла",
                        number, subNumber, False)
                Dim rightHandData As StructureElement =
                    RequireSingleSupportData(
                        HandPillar.getHandPillar(
                            objects, number, Pillar.SidePillarElement.Right,
                            subNumber), "правого откосного крыла",
                        number, subNumber, False)
                Dim leftPostcardData As StructureElement =
                    RequireSingleSupportData(
                        PostcardPillar.getPostcardPillar(
                            objects, number,
                            Pillar.SidePillarElement.Left, subNumber),
                        "левого открылка", number, subNumber, False)
                Dim rightPostcardData As StructureElement =
                    RequireSingleSupportData(
                        PostcardPillar.getPostcardPillar(
                            objects, number,
                            Pillar.SidePillarElement.Right, subNumber),
                        "правого открылка", number, subNumber, False)
                Dim racks() As RackPillar =
                    RackPillar.getRackPillarToArray(objects, number, subNumber)
                Dim piles() As PilePillar =
                    PilePillar.getPilePillarToArray(objects, number, subNumber)
                If nozzle Is Nothing OrElse cabinet Is Nothing Then
                    Throw New InvalidOperationException(
                        "Неполные параметры крайней опоры №" &
                        number.ToString() & ".")
                End If
                Dim leftHand As HandPillar =
                    If(leftHandData Is Nothing, Nothing,
                       leftHandData.getHandPillar())
                Dim rightHand As HandPillar =
                    If(rightHandData Is Nothing, Nothing,
                       rightHandData.getHandPillar())
                Dim leftPostcard As PostcardPillar =
                    If(leftPostcardData Is Nothing, Nothing,
                       leftPostcardData.getPostcardPillar())
                Dim rightPostcard As PostcardPillar =
                    If(rightPostcardData Is Nothing, Nothing,
                       rightPostcardData.getPostcardPillar())
                Dim grillage As GrillagePillar =
                    LoadGrillage(
                        objects, number, subNumber,
                        definition.PresenceGrillage.GetValueOrDefault())
                Dim preparation As PreparationPillar =
                    LoadPreparation(
                        objects, number, subNumber,
                        definition.PresencePreparation.GetValueOrDefault())
                projectBridge.PlacementLastPillar(
                    axis, nozzle, fermenters, cabinet,
                    leftHand, rightHand, leftPostcard, rightPostcard,
                    racks, grillage, preparation, piles, objects,
                    projectBridge.ProjectSurface, projectBridge.EgSurface,
                    projectBridge.ProjectAlignment)
                projectBridge.DrawingLastPillar(
                    axis, nozzle, fermenters,
                    cabinet, leftHand, rightHand, leftPostcard, rightPostcard,
                    racks, grillage, preparation, piles, objects,
                    projectBridge.ProjectSurface, projectBridge.EgSurface,
                    Nothing, templateXml)
                ' A new Bridges instance is used only to re-read the element map attached to the
                ' axis entity.
                objects = New Bridges().getBridgeObjects(axis.DWGEntity)
            Next
        End If
        If objects.ContainsKey(StructureElement.typeObject.axisRigel) Then
            For Each root As StructureElement In objects(
                StructureElement.typeObject.axisRigel).ToList()
                Dim number As Integer = CInt(FuncJson.getValue(
                    root.KeyParameter, "NumberPillar"))
                If number <= 0 Then Continue For
                Dim subNumber As Integer = GetSupportSubNumber(root)
                Dim axis As StructureElement =
                    RequireAxis(objects, number)
                Dim definition As SupportInstanceDefinition =
                    ResolveSupportDefinition(objects, number, subNumber)
                Dim rigel As RigelPillar = root.getRigelPillar()
                Dim fermenters() As SubFermenters =
                    SubFermenters.getSubFermentersPillar(objects, number, subNumber)
                Dim racks() As RackPillar =
                    RackPillar.getRackPillarToArray(objects, number, subNumber)
                Dim piles() As PilePillar =
                    PilePillar.getPilePillarToArray(objects, number, subNumber)
                If rigel Is Nothing Then
                    Throw New InvalidOperationException(
                        "Неполные параметры промежуточной опоры №" &
                        number.ToString() & ".")
                End If
                Dim grillage As GrillagePillar =
                    LoadGrillage(
                        objects, number, subNumber,
                        definition.PresenceGrillage.GetValueOrDefault())
                Dim preparation As PreparationPillar =
                    LoadPreparation(
                        objects, number, subNumber,
                        definition.PresencePreparation.GetValueOrDefault())
                projectBridge.PlacementMiddlePillar(
                    axis, rigel, fermenters, racks, grillage, preparation,
                    piles, objects, projectBridge.ProjectSurface,
                    projectBridge.EgSurface, projectBridge.ProjectAlignment)
                projectBridge.DrawingMiddlePillar(
                    axis, rigel, fermenters, racks, grillage, preparation,
                    piles, objects, projectBridge.ProjectSurface,
                    projectBridge.EgSurface, Nothing, templateXml)
                objects = New Bridges().getBridgeObjects(axis.DWGEntity)
            Next
        End If
    End Sub

    Private Shared Function RequireAxis(
        objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
        number As Integer) As StructureElement
        Dim axis As StructureElement =
            Pillar.getAxisPillar(objects, number, False)
        If axis Is Nothing Then
            Throw New InvalidOperationException(
                "Не найдена ось опоры №" & number.ToString() & ".")
        End If
        Return axis
    End Function

    ''' <summary>
    ''' Records, per support id except the selected one, the skew measured from the centerline
    ''' crossing to the axis end point against the tangent there; the crossing search starts at the
    ''' projected station of the axis midpoint. Missing inputs return an empty map, for which
    ''' ValidateSupportSkews returns without checking.
    ''' </summary>
    Friend Shared Function CaptureSupportSkews(
        objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
        selectedData As StructureElement,
        alignment As Alignment) As Dictionary(Of String, Double)
        Dim result As New Dictionary(Of String, Double)(
            StringComparer.Ordinal)
        If objects Is Nothing OrElse selectedData Is Nothing OrElse
           alignment Is Nothing OrElse
           Not objects.ContainsKey(
               StructureElement.typeObject.axisPillar) OrElse
           objects(StructureElement.typeObject.axisPillar) Is Nothing Then
            Return result
        End If
        For Each pillarData As StructureElement In objects(
            StructureElement.typeObject.axisPillar)
            If pillarData Is Nothing OrElse
               String.IsNullOrWhiteSpace(pillarData.IdElement) OrElse
               String.Equals(pillarData.IdElement, selectedData.IdElement,
                             StringComparison.Ordinal) Then
                Continue For
            End If
            Dim axis As DwgLine = TryCast(
                pillarData.DWGEntity, DwgLine)
            If axis Is Nothing OrElse axis.Length <= 0 Then
                Throw New IO.InvalidDataException(
                    "Ось опоры повреждена: " & pillarData. _
                    IdElement)
            End If
            Dim referenceStation As Double = 0
            Dim referenceOffset As Double = 0
            Dim center As New Vector2D(
                (axis.StartPoint.X + axis.EndPoint.X) / 2,
                (axis.StartPoint.Y + axis.EndPoint.Y) / 2)
            If Not BridgeRotationGeometry.TryProjectPlanPoint(
                alignment, center, referenceStation,
                referenceOffset) Then
                Throw New InvalidOperationException(
                    "Не удалось определить пикет опоры №" &
                    GetSupportNumber(pillarData).ToString() &
                    ".")
            End If
            Dim pivotStation As Double = 0
            Dim pivot As Vector3D = Nothing
            If Not BridgeRotationGeometry.TryGetSupportLineStation(
                alignment, axis, referenceStation, pivotStation, pivot) Then
                Throw New InvalidOperationException(
                    "Продолжение оси опоры №" &
                    GetSupportNumber(pillarData).ToString() &
                    " не пересекает трассу.")
            End If
            result.Add(
                pillarData.IdElement,
                BridgeRotationGeometry.ResolveControlPointSkewDegrees(
                    pivot.Pos,
                    axis.EndPoint.Pos,
                    BridgeRotationGeometry.GetTangentAngle(
                        alignment, pivotStation)))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Confirms the selected support's axis survived the rebuild: all coordinates must be finite
    ''' and both end points within 1e-6 of the replacement in plan. Z is only checked for being
    ''' finite.
    ''' </summary>
    Private Shared Sub ValidateSelectedAxis(
        objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
        supportNumber As Integer,
        expected As DwgLine)
        Dim data As StructureElement =
            Pillar.getAxisPillar(objects, supportNumber, False)
        Dim axis As DwgLine =
            If(data Is Nothing, Nothing, TryCast(data.DWGEntity, DwgLine))
        If axis Is Nothing OrElse expected Is Nothing OrElse
           Not IsFinite(axis.StartPoint.X) OrElse
           Not IsFinite(axis.StartPoint.Y) OrElse
           Not IsFinite(axis.StartPoint.Z) OrElse
           Not IsFinite(axis.EndPoint.X) OrElse
           Not IsFinite(axis.EndPoint.Y) OrElse
           Not IsFinite(axis.EndPoint.Z) OrElse
           Not IsFinite(expected.StartPoint.X) OrElse
           Not IsFinite(expected.StartPoint.Y) OrElse
           Not IsFinite(expected.StartPoint.Z) OrElse
           Not IsFinite(expected.EndPoint.X) OrElse
           Not IsFinite(expected.EndPoint.Y) OrElse
           Not IsFinite(expected.EndPoint.Z) OrElse
           Distance2D(axis.StartPoint, expected.StartPoint) > 0.000001 OrElse
           Distance2D(axis.EndPoint, expected.EndPoint) > 0.000001 Then
            Throw New InvalidOperationException(
                "Точная ось выбранной опоры не сохранилась после перестроения.")
        End If
    End Sub

    ''' <summary>
    ''' Re-measures each support listed in expected the same way as CaptureSupportSkews and fails
    ''' when a skew differs by more than 1e-6; supports not listed, including the selected one, are
    ''' skipped.
    ''' </summary>
    Private Shared Sub ValidateSupportSkews(
        objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
        alignment As Alignment,
        expected As Dictionary(Of String, Double))
        If expected Is Nothing OrElse expected.Count = 0 Then Return
        If objects Is Nothing OrElse
           Not objects.ContainsKey(
               StructureElement.typeObject.axisPillar) Then
            Throw New InvalidOperationException(
                "Оси опор не найдены после перестроения.")
        End If
        For Each pillarData As StructureElement In objects(
            StructureElement.typeObject.axisPillar)
            If pillarData Is Nothing OrElse
               Not expected.ContainsKey(pillarData.IdElement) Then
                Continue For
            End If
            Dim axis As DwgLine = TryCast(
                pillarData.DWGEntity, DwgLine)
            If axis Is Nothing OrElse axis.Length <= 0 Then
                Throw New InvalidOperationException(
                    "Не удалось проверить направление опоры после перестроения.")
            End If
            Dim supportStation As Double = 0
            Dim supportOffset As Double = 0
            Dim center As New Vector2D(
                (axis.StartPoint.X + axis.EndPoint.X) / 2,
                (axis.StartPoint.Y + axis.EndPoint.Y) / 2)
            If Not BridgeRotationGeometry.TryProjectPlanPoint(
                alignment, center, supportStation,
                supportOffset) Then
                Throw New InvalidOperationException(
                    "Не удалось проверить направление опоры после перестроения.")
            End If
            Dim pivotStation As Double = 0
            Dim pivot As Vector3D = Nothing
            If Not BridgeRotationGeometry.TryGetSupportLineStation(
                alignment, axis, supportStation, pivotStation, pivot) Then
                Throw New InvalidOperationException(
                    "Не удалось проверить направление опоры после перестроения.")
            End If
            Dim actual As Double =
                BridgeRotationGeometry.ResolveControlPointSkewDegrees(
                    pivot.Pos, axis.EndPoint.Pos,
                    BridgeRotationGeometry.GetTangentAngle(
                        alignment, pivotStation))
            If Math.Abs(actual - expected(pillarData.IdElement)) > 0.000001 Then
                Throw New InvalidOperationException(
                    "Направление одной из остальных опор изменилось при повороте.")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Recomputes rigel widths for every axis pillar with a positive number;
    ''' UpdateSelectedRigelWidths throws for a support with no bearing beams or SubFermenters, so
    ''' every numbered support must have some.
    ''' </summary>
    Friend Shared Sub UpdateRequiredRigelWidths(
        objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)))
        If objects Is Nothing OrElse
           Not objects.ContainsKey(
               StructureElement.typeObject.axisPillar) OrElse
           objects(StructureElement.typeObject.axisPillar) Is Nothing Then
            Return
        End If
        For Each pillarData As StructureElement In objects(
            StructureElement.typeObject.axisPillar)
            Dim number As Integer = GetSupportNumber(pillarData)
            If number > 0 Then
                UpdateSelectedRigelWidths(objects, number)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Measures how far bearing points reach to each side of the support axis and updates every
    ''' rigel of that support. The axis midpoint is the pivot and (-dy, dx)/length the left unit
    ''' normal. Example: axis (0,0)-(0,10) gives normal (-1,0) and pivot (0,5); bearing point (2,7)
    ''' projects to -2, so requiredRight becomes at least 2.
    ''' </summary>
    Friend Shared Sub UpdateSelectedRigelWidths(
        objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
        supportNumber As Integer)
        If objects Is Nothing OrElse supportNumber <= 0 Then Return
        Dim axisData As StructureElement =
            Pillar.getAxisPillar(objects, supportNumber, False)
        Dim axis As DwgLine =
            If(axisData Is Nothing, Nothing, TryCast(axisData.DWGEntity, DwgLine))
        If axis Is Nothing OrElse axis.Length <= 0 Then
            Throw New InvalidOperationException(
                "Ось выбранной опоры не найдена для расчёта ригеля.")
        End If
        Dim deltaX As Double = axis.EndPoint.X - axis.StartPoint.X
        Dim deltaY As Double = axis.EndPoint.Y - axis.StartPoint.Y
        Dim length As Double = Math.Sqrt(deltaX * deltaX + deltaY * deltaY)
        If length <= 0.000000001 Then
            Throw New InvalidOperationException(
                "Ось выбранной опоры имеет нулевую длину.")
        End If
        Dim normalX As Double = -deltaY / length
        Dim normalY As Double = deltaX / length
        Dim pivotX As Double = (axis.StartPoint.X + axis.EndPoint.X) / 2
        Dim pivotY As Double = (axis.StartPoint.Y + axis.EndPoint.Y) / 2
        Dim requiredLeft As Double = 0
        Dim requiredRight As Double = 0
        Dim beamFound As Boolean = False
        If objects.ContainsKey(
            StructureElement.typeObject.axisBeam) AndAlso
           objects(StructureElement.typeObject.axisBeam) _
               IsNot Nothing Then
            For Each beamData As StructureElement In objects(
                StructureElement.typeObject.axisBeam)
                Dim beam As BeamI = If(
                    beamData Is Nothing, Nothing, beamData.getBeamI())
                Dim beamAxis As DwgLine =
                    If(beamData Is Nothing, Nothing,
                       TryCast(beamData.DWGEntity, DwgLine))
                If beam Is Nothing OrElse beamAxis Is Nothing OrElse
                   beamAxis.Length <= 0 Then Continue For
                Dim bearingPoint As Vector3D
                ' Span numbering relative to supports: for support 3, beams of span 2 bear with
                ' their end point and beams of span 3 with their start point; other spans are
                ' ignored.
                If beam.numberProlet = supportNumber - 1 Then
                    bearingPoint = beamAxis.EndPoint
                ElseIf beam.numberProlet = supportNumber Then
                    bearingPoint = beamAxis.StartPoint
                Else
                    Continue For
                End If
                Dim projection As Double =
                    (bearingPoint.X - pivotX) * normalX +
                    (bearingPoint.Y - pivotY) * normalY
                ' A projection of exactly 0 counts as left; both reaches start at 0, so they never
                ' become negative.
                If projection >= 0 Then
                    requiredLeft = Math.Max(requiredLeft, projection)
                Else
                    requiredRight = Math.Max(requiredRight, -projection)
                End If
                beamFound = True
            Next
        End If
        IncludeSubFermenterFootprints(
            objects, supportNumber, axis, pivotX, pivotY, normalX,
            normalY, requiredLeft, requiredRight, beamFound)
        If Not beamFound Then
            Throw New InvalidOperationException(
                "Не найдены балки, опирающиеся на выбранную опору.")
        End If
        If objects.ContainsKey(
            StructureElement.typeObject.axisRigel) AndAlso
           objects(StructureElement.typeObject.axisRigel) _
               IsNot Nothing Then
            For Each rigelData As StructureElement In objects(
                StructureElement.typeObject.axisRigel)
                If GetSupportNumber(rigelData) <> supportNumber Then
                    Continue For
                End If
                Dim rigel As RigelPillar = rigelData.getRigelPillar()
                If rigel Is Nothing OrElse rigelData.DWGEntity Is Nothing Then
                    Throw New IO.InvalidDataException(
                        "Параметры ригеля выбранной опоры повреждены.")
                End If
                ' ResolveRequiredRigelWidth combines the current width, the rigel's axis offset
                ' and both reaches; the result is stored in KeyParameter and written to the
                ' rigel's XRecord.
                rigel.Width = BridgeRotationGeometry.ResolveRequiredRigelWidth(
                    rigel.Width, rigel.AxisOffset, requiredLeft,
                    requiredRight)
                rigelData.KeyParameter = JsonConvert.SerializeObject(rigel)
                If Not FuncXRecords.setXRecords(
                    rigelData.DWGEntity,
                    StructureElement.tableXRecords.PROJECT_STRUCTURES,
                    rigelData, "") Then
                    Throw New InvalidOperationException(
                        "Не удалось сохранить ширину ригеля выбранной опоры.")
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Adds the plan corners of this support's SubFermenters to the left and right reach. A shared
    ''' physical block is built from the previous span's end and the following span's start. Any
    ''' other block sits at its own beam's bearing end, offset by OffsetX along the support and
    ''' OffsetY along the beam, and turned with the beam. found is set for each block processed.
    ''' </summary>
    Private Shared Sub IncludeSubFermenterFootprints(
        objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
        supportNumber As Integer,
        supportAxis As DwgLine,
        pivotX As Double,
        pivotY As Double,
        normalX As Double,
        normalY As Double,
        ByRef requiredLeft As Double,
        ByRef requiredRight As Double,
        ByRef found As Boolean)
        If objects Is Nothing OrElse supportAxis Is Nothing OrElse
           Not objects.ContainsKey(
               StructureElement.typeObject.axisSubFermenters) OrElse
           objects(StructureElement.typeObject.axisSubFermenters) Is Nothing Then
            Return
        End If
        For Each fermenterData As StructureElement In objects(
            StructureElement.typeObject.axisSubFermenters)
            Dim fermenters As SubFermenters =
                If(fermenterData Is Nothing, Nothing,
                   fermenterData.getSubFermenters())
            If fermenters Is Nothing OrElse
               fermenters.NumberPillar <> supportNumber Then
                Continue For
            End If
            ' A shared block needs beams of both adjacent spans in the same row; a missing or
            ' zero-length beam on either side is a data error.
            If fermenters.SharedPhysical Then
                Dim previous As StructureElement =
                    CalculationBeams.getAxisBeam(
                        objects, supportNumber - 1,
                        fermenters.NumberRow)
                Dim following As StructureElement =
                    CalculationBeams.getAxisBeam(objects, supportNumber,
                                                 fermenters.NumberRow)
                Dim previousAxis As DwgLine =
                    If(previous Is Nothing, Nothing,
                       TryCast(previous.DWGEntity, DwgLine))
                Dim followingAxis As DwgLine =
                    If(following Is Nothing, Nothing,
                       TryCast(following.DWGEntity, DwgLine))
                If previousAxis Is Nothing OrElse
                   followingAxis Is Nothing OrElse
                   previousAxis.Length <= 0 OrElse
                   followingAxis.Length <= 0 Then
                    Throw New IO.InvalidDataException(
                        "Для общего подферменника опоры №" &
                        supportNumber.ToString() &
                        " нужны балки обоих смежных пролётов.")
                End If
                Dim sharedFootprint As List(Of Vector2D) =
                    SubFermenters.CreateSharedPhysicalFootprint(
                        previousAxis.EndPoint.Pos,
                        followingAxis.StartPoint.Pos,
                        supportAxis.StartPoint.Pos,
                        supportAxis.EndPoint.Pos,
                        fermenters.Lenght,
                        fermenters.Width,
                        fermenters.OffsetX,
                        fermenters.OffsetY)
                For Each point As Vector2D In sharedFootprint
                    IncludeRigelEnvelopePoint(
                        point, pivotX, pivotY, normalX, normalY,
                        requiredLeft, requiredRight)
                Next
                found = True
                Continue For
            End If
            Dim beamData As StructureElement =
                CalculationBeams.getAxisBeam(
                    objects, fermenters.NumberProlet, fermenters.NumberRow)
            Dim beamAxis As DwgLine =
                If(beamData Is Nothing, Nothing,
                   TryCast(beamData.DWGEntity, DwgLine))
            If beamAxis Is Nothing OrElse beamAxis.Length <= 0 Then
                Throw New IO.InvalidDataException(
                    "Не найдена балка подферменника опоры №" &
                    supportNumber.ToString() & ".")
            End If
            Dim bearingPoint As Vector2D
            ' The span numbered like the support starts here, the span numbered one less ends
            ' here, and any other span is a data error.
            If fermenters.NumberProlet = supportNumber Then
                bearingPoint = beamAxis.StartPoint.Pos
            ElseIf fermenters.NumberProlet + 1 = supportNumber Then
                bearingPoint = beamAxis.EndPoint.Pos
            Else
                Throw New IO.InvalidDataException(
                    "Подферменник не связан со смежным пролётом опоры №" &
                    supportNumber.ToString() & ".")
            End If
            Dim beamX As Double = beamAxis.EndPoint.X -
                                  beamAxis.StartPoint.X
            Dim beamY As Double = beamAxis.EndPoint.Y -
                                  beamAxis.StartPoint.Y
            Dim beamLength As Double = Math.Sqrt(
                beamX * beamX + beamY * beamY)
            If beamLength <= 0.000000001 Then
                Throw New IO.InvalidDataException(
                    "Балка подферменника имеет нулевую длину в плане.")
            End If
            Dim supportX As Double = supportAxis.EndPoint.X -
                                     supportAxis.StartPoint.X
            Dim supportY As Double = supportAxis.EndPoint.Y -
                                     supportAxis.StartPoint.Y
            Dim supportLength As Double = Math.Sqrt(
                supportX * supportX + supportY * supportY)
            ' A zero Lenght falls back to Width, giving a square block; example: Lenght 0 and
            ' Width 0.6 give a 0.6 by 0.6 footprint.
            Dim fermenterLength As Double =
                If(fermenters.Lenght = 0,
                   fermenters.Width, fermenters.Lenght)
            If supportLength <= 0.000000001 OrElse
               Not IsFinite(fermenterLength) OrElse
               Not IsFinite(fermenters.Width) OrElse
               Not IsFinite(fermenters.OffsetX) OrElse
               Not IsFinite(fermenters.OffsetY) OrElse
               fermenterLength < 0 OrElse fermenters.Width < 0 Then
                Throw New IO.InvalidDataException(
                    "Размеры подферменника некорректны.")
            End If
            ' Example: bearing (10, 0), support direction (0, 1), beam direction (1, 0), OffsetX
            ' 0.2 and OffsetY -0.3 put the centre at (9.7, 0.2).
            Dim fermenterCenter As New Vector2D(
                bearingPoint.X + supportX / supportLength *
                fermenters.OffsetX + beamX / beamLength *
                fermenters.OffsetY,
                bearingPoint.Y + supportY / supportLength *
                fermenters.OffsetX + beamY / beamLength *
                fermenters.OffsetY)
            ' The rotated rectangle must come back as exactly four corners, because the widening
            ' step below indexes corners 0 to 3.
            Dim footprint As List(Of Vector2D) =
                BridgeGeometry.createRotatedRectangle(
                    fermenterCenter, fermenterLength, fermenters.Width,
                    beamAxis.Rotation)
            If footprint Is Nothing OrElse footprint.Count <> 4 Then
                Throw New InvalidOperationException(
                    "Не удалось определить отпечаток подферменника.")
            End If
            For Each point As Vector2D In footprint
                IncludeRigelEnvelopePoint(
                    point, pivotX, pivotY, normalX, normalY,
                    requiredLeft, requiredRight)
            Next
            ' With positive DeltaHeight and TopWidthU, two more points are added along a pair of
            ' opposite edges at distance TopWidthU plus BottomWidthU from the first corner; the
            ' corner order flips for negative row numbers or single blocks. Example: 0.1 plus 0.05
            ' places both points 0.15 along their edges.
            If fermenters.DeltaHeight > 0 AndAlso
               fermenters.TopWidthU > 0 Then
                Dim firstTop As Vector2D
                Dim secondTop As Vector2D
                Dim firstBottom As Vector2D
                Dim secondBottom As Vector2D
                If fermenters.NumberRow < 0 OrElse
                   fermenters.SingleSubFarmer Then
                    firstTop = footprint(1)
                    secondTop = footprint(2)
                    firstBottom = footprint(0)
                    secondBottom = footprint(3)
                Else
                    firstTop = footprint(2)
                    secondTop = footprint(1)
                    firstBottom = footprint(3)
                    secondBottom = footprint(0)
                End If
                Dim widenedTopLength As Double =
                    fermenters.TopWidthU + fermenters.BottomWidthU
                If Not IsFinite(widenedTopLength) OrElse
                   widenedTopLength < 0 Then
                    Throw New IO.InvalidDataException(
                        "Размер уширения подферменника некорректен.")
                End If
                IncludeRigelEnvelopePoint(
                    PointAlong(firstTop, secondTop, widenedTopLength),
                    pivotX, pivotY, normalX, normalY, requiredLeft, requiredRight)
                IncludeRigelEnvelopePoint(
                    PointAlong(firstBottom, secondBottom,
                               widenedTopLength),
                    pivotX, pivotY, normalX, normalY, requiredLeft, requiredRight)
            End If
            found = True
        Next
    End Sub

    ''' <summary>
    ''' Point at the given distance from first toward second; the distance is not limited to the
    ''' edge, so the point may lie beyond second. Example: (0,0), (2,0) and distance 3 give (3,0).
    ''' </summary>
    Private Shared Function PointAlong(
        first As Vector2D, second As Vector2D,
        distance As Double) As Vector2D
        Dim deltaX As Double = second.X - first.X
        Dim deltaY As Double = second.Y - first.Y
        Dim length As Double = Math.Sqrt(
            deltaX * deltaX + deltaY * deltaY)
        If length <= 0.000000001 Then
            Throw New IO.InvalidDataException(
                "Граница подферменника имеет нулевую длину.")
        End If
        Return New Vector2D(first.X + deltaX / length * distance,
                            first.Y + deltaY / length * distance)
    End Function

    ''' <summary>
    ''' Same signed projection rule as for beam bearing points: non-negative values widen the left
    ''' reach and negative ones the right.
    ''' </summary>
    Private Shared Sub IncludeRigelEnvelopePoint(
        point As Vector2D,
        pivotX As Double,
        pivotY As Double,
        normalX As Double,
        normalY As Double,
        ByRef requiredLeft As Double,
        ByRef requiredRight As Double)
        Dim projection As Double =
            (point.X - pivotX) * normalX +
            (point.Y - pivotY) * normalY
        If projection >= 0 Then
            requiredLeft = Math.Max(requiredLeft, projection)
        Else
            requiredRight = Math.Max(requiredRight,
                                     -projection)
        End If
    End Sub

    ''' <summary>
    ''' Moves contour points in place; a Nothing contour is left as it is.
    ''' </summary>
    Private Shared Sub TranslatePlanPoints(
        points As IEnumerable(Of BridgeDeckPlanPoint),
        delta As Vector2D)
        If points Is Nothing Then Return
        For Each point As BridgeDeckPlanPoint In points
            point.X = AddFinite(point.X, delta.X)
            point.Y = AddFinite(point.Y, delta.Y)
        Next
    End Sub

    ''' <summary>
    ''' Rejects non-finite inputs and a sum that overflows to infinity; example: 1e308 plus 1e308
    ''' throws instead of storing infinity.
    ''' </summary>
    Private Shared Function AddFinite(
        value As Double, delta As Double) As Double
        If Not IsFinite(value) OrElse Not IsFinite(delta) Then
            Throw New ArgumentOutOfRangeException(
                "Координаты и пикеты перемещения должны быть конечными.")
        End If
        Dim result As Double = value + delta
        If Not IsFinite(value + delta) Then
            Throw New ArgumentOutOfRangeException(
                "Результат перемещения вышел за допустимый диапазон.")
        End If
        Return result
    End Function

    ''' <summary>
    ''' Finite means neither NaN nor positive or negative infinity.
    ''' </summary>
    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    ''' <summary>
    ''' Plan distance; Z is ignored, so points that differ only in height are 0 apart.
    ''' </summary>
    Private Shared Function Distance2D(
        first As Vector3D, second As Vector3D) As Double
        Dim deltaX As Double = second.X - first.X
        Dim deltaY As Double = second.Y - first.Y
        Return Math.Sqrt(deltaX * deltaX + deltaY * deltaY)
    End Function

    Private Shared Function Distance3D(
        first As Vector3D, second As Vector3D) As Double
        Return (second - first).Length
    End Function

End Class
