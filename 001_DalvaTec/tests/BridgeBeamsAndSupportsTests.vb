Imports Topomatic.Alg
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities
Imports Topomatic.Sfc

''' <summary>
''' Jobs 7, 13 and 14: beams laid out from the stock album by ProjectBridge in the placement
''' transaction, then a pier and an abutment placed on them the way their forms do it.
''' </summary>
<Collection("Bridges model")>
Public Class BridgeBeamsAndSupportsTests

    ''' <summary>A bridges model over a straight road (x = station) on a flat project surface at 100 m.</summary>
    Private Shared Function NewBridge(ByRef root As MirobexBridgesModel, ByRef alignment As Alignment, ByRef surface As Surface) As StructureElement
        root = New MirobexBridgesModel() With {.Drawing = New DwgModelSpace(), .Arrangement = New Arrangement()}
        alignment = New Alignment(New CompoundLine(New BugleVector2D() {New BugleVector2D(New Vector2D(0, 0)), New BugleVector2D(New Vector2D(200, 0))}))
        surface = FlatSurface()
        Return AddBridgeAxis(root.Drawing, 6.0, Nothing, Nothing, New Vector2D(40, 0), New Vector2D(80, 0))
    End Function

    <Fact>
    Public Sub BeamsOfTwoSpansLieFromTheDefiningSupportWithTheGapsAndTheirBodies()
        Dim root As MirobexBridgesModel = Nothing, alignment As Alignment = Nothing, surface As Surface = Nothing
        Dim axis = NewBridge(root, alignment, surface)

        PlaceBeams(root, axis, alignment, surface, False)

        Dim objects = axis.getBridge().getBridgeObjects(axis.DWGEntity)
        Assert.Equal(4, objects(StructureElement.typeObject.modelBeam).Count)
        Assert.All(objects(StructureElement.typeObject.modelBeam), Sub(item) Assert.IsType(Of Topomatic.Visualization.Runtime.DwgModel3DElement)(item.DWGEntity))
        Assert.Equal(4, objects(StructureElement.typeObject.beamPlanContour).Count)
        Assert.Equal(3, axis.getBridge().getPillars(objects, "").Count)
        ' Row 1 (offset 1 m left): the beam of span 1 rests 0.3 past support 1 (station 40 + half the
        ' 0.05 gap), the beam of span 2 starts the album length plus the gap later; the top lies 0.1
        ' under the surface.
        Dim first = DirectCast(CalculationBeams.getAxisBeam(objects, 1, 1).DWGEntity, DwgLine)
        Dim second = DirectCast(CalculationBeams.getAxisBeam(objects, 2, 1).DWGEntity, DwgLine)
        Dim beam = StockBeam()
        Assert.Equal(40.025 + beam.a, first.StartPoint.X, 6)
        Assert.Equal(1.0, first.StartPoint.Y, 6)
        Assert.Equal(first.StartPoint.X + beam.lenght + 0.05, second.StartPoint.X, 6)
        Assert.Equal(100.0 - 0.1 - beam.height - beam.heightTopPlate, first.StartPoint.Z, 6)
        Assert.True(root.Modified)
    End Sub

    <Fact>
    Public Sub APierAndAnAbutmentArePlacedOnTheBeamsAndDrawnAsTheirPlansAsk()
        Dim root As MirobexBridgesModel = Nothing, alignment As Alignment = Nothing, surface As Surface = Nothing
        Dim axis = NewBridge(root, alignment, surface)
        Dim pb = PlaceBeams(root, axis, alignment, surface, False)
        Dim bridge = axis.getBridge()

        ' The pier (support 2) with a bearing under every beam end, two racks and a grillage.
        Dim objects = bridge.getBridgeObjects(axis.DWGEntity)
        Dim pillar As New Pillar With {.Number = 2, .NumberPillar = 2, .PresenceRacks = True, .PresencGrillage = True}
        Dim bearings = {New SubFermenters With {.NumberPillar = 2, .Number = 1, .NumberProlet = 1, .NumberRow = 1, .Width = 0.9, .Lenght = 0.6, .DeltaHeightBeam = 0.05},
                        New SubFermenters With {.NumberPillar = 2, .Number = 2, .NumberProlet = 2, .NumberRow = 1, .Width = 0.9, .Lenght = 0.6, .DeltaHeightBeam = 0.05}}
        Dim rigel As New RigelPillar With {.NumberPillar = 2, .Number = 1, .Width = 1.6}
        Dim racks = {New RackPillar With {.NumberPillar = 2, .Number = 1, .NumberSubPillars = 1, .Diameter = 1.0},
                     New RackPillar With {.NumberPillar = 2, .Number = 2, .NumberSubPillars = 1, .Diameter = 1.0}}
        Dim grillage As New GrillagePillar With {.NumberPillar = 2, .Number = 1}
        Dim pierAxis = Pillar.getAxisPillar(objects, 2)
        pb.PlacementMiddlePillar(pierAxis, rigel, bearings, racks, grillage, Nothing, Nothing, objects, surface, Nothing, alignment)
        Dim plan = SupportRelayoutReconciler.BuildMiddlePlan("bridge-1", 2, pillar, rigel, bearings, racks, grillage, Nothing, Nothing)
        Assert.True(plan.IsValid, plan.Failure)
        pb.DrawingMiddlePillar(pierAxis, rigel, bearings, racks, grillage, Nothing, Nothing,
                               SupportRelayoutReconciler.CreateWorkingDictionary(objects, plan, SupportRelayoutReconciler.SupportKind.Middle),
                               surface, Nothing, Nothing, String.Empty)
        Dim failure As String = Nothing
        Assert.True(SupportRelayoutReconciler.Reconcile(root.Drawing, objects, bridge.getBridgeObjects(axis.DWGEntity), plan, SupportRelayoutReconciler.SupportKind.Middle, failure), failure)

        ' The abutment (support 1): a cap, its back wall, wing walls and return wings.
        objects = bridge.getBridgeObjects(axis.DWGEntity)
        Dim nozzle As New NozzlePillar With {.NumberPillar = 1, .Number = 1}
        Dim wall As New CabinetWallPillar With {.NumberPillar = 1, .Number = 1}
        Dim leftHand As New HandPillar With {.NumberPillar = 1, .Number = 1, .NumberSubPillar = 1, .SideHand = Pillar.SidePillarElement.Left}
        Dim rightHand As New HandPillar With {.NumberPillar = 1, .Number = 1, .NumberSubPillar = 1, .SideHand = Pillar.SidePillarElement.Right}
        Dim leftPostcard As New PostcardPillar With {.NumberPillar = 1, .Number = 1, .NumberSubPillar = 1, .SidePostcard = Pillar.SidePillarElement.Left}
        Dim rightPostcard As New PostcardPillar With {.NumberPillar = 1, .Number = 1, .NumberSubPillar = 1, .SidePostcard = Pillar.SidePillarElement.Right}
        Dim abutmentAxis = Pillar.getAxisPillar(objects, 1)
        pb.PlacementLastPillar(abutmentAxis, nozzle, Nothing, wall, leftHand, rightHand, leftPostcard, rightPostcard, Nothing, Nothing, Nothing, Nothing, objects, surface, Nothing, alignment)
        Dim lastPlan = SupportRelayoutReconciler.BuildLastPlan("bridge-1", 1, New Pillar With {.Number = 1, .NumberPillar = 1}, nozzle, Nothing, wall,
                                                               leftHand, rightHand, leftPostcard, rightPostcard, Nothing, Nothing, Nothing, Nothing)
        Assert.True(lastPlan.IsValid, lastPlan.Failure)
        pb.DrawingLastPillar(abutmentAxis, nozzle, Nothing, wall, leftHand, rightHand, leftPostcard, rightPostcard, Nothing, Nothing, Nothing, Nothing,
                             SupportRelayoutReconciler.CreateWorkingDictionary(objects, lastPlan, SupportRelayoutReconciler.SupportKind.Last),
                             surface, Nothing, Nothing, String.Empty)

        objects = bridge.getBridgeObjects(axis.DWGEntity)
        Assert.Single(objects(StructureElement.typeObject.modelRigel))
        Assert.Equal(2, objects(StructureElement.typeObject.modelRack).Count)
        Assert.Equal(2, objects(StructureElement.typeObject.modelSubFermenters).Count)
        Assert.Single(objects(StructureElement.typeObject.modelGrillage))
        Assert.Single(objects(StructureElement.typeObject.modelNozzle))
        Assert.Single(objects(StructureElement.typeObject.modelCabinetWall))
        Assert.Single(objects(StructureElement.typeObject.modelLeftHand))
        Assert.Single(objects(StructureElement.typeObject.modelRightPostcard))
        ' The pads stand the clearance under the beam ends with the default height, the rigel under them.
        Dim padTop = bearings(0).TopElevation
        Dim beamEnd = DirectCast(CalculationBeams.getAxisBeam(objects, 1, 1).DWGEntity, DwgLine).EndPoint.Z
        Assert.Equal(beamEnd - 0.05, padTop, 6)
        Assert.Equal(padTop - 0.15, rigel._elementBridgePoint.CenterTopPoint.Z, 6)
    End Sub

    <Fact>
    Public Sub ThePierFormRefusesANonNumericCell()
        Using form As New FormCreateMiddlePillars()
            Dim grid = DirectCast(form.Controls.Find("DGV_Rigel", True).Single(), Windows.Forms.DataGridView)
            SupportParameterGrid.SetValue(grid, "bridge_rigel_width", 1, "широкий")

            Dim refused = Assert.Throws(Of ArgumentException)(Sub() SupportNumericInput.ValidateGrid(grid))
            Assert.Equal("bridge_rigel_width", refused.ParamName)
        End Using
    End Sub

End Class
