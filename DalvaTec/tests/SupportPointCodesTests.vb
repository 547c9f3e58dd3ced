Imports Topomatic.Cad.Foundation

''' <summary>
''' The abutments ProjectBridge places carry the point codes their readers ask
''' for, so the cones are drafted from their caps and wing walls and the approach slab finds the tooth.
''' </summary>
<Collection("Bridges model")>
Public Class SupportPointCodesTests

    <Fact>
    Public Sub ConesAndTheApproachSlabToothAreTakenFromTheAbutmentsProjectBridgePlaces()
        Dim root = NewBridgesModel()
        Dim alignment = StraightRoad(New Vector2D(200, 0), 200, 100)
        Dim surface = FlatSurface()
        Dim axis = AddBridgeAxis(root.Drawing, 6.0, Nothing, Nothing, New Vector2D(40, 0), New Vector2D(80, 0))
        ' The beams are placed first, and the abutments placed below are taken from the bridge
        ' objects that exist after this.
        Dim pb = PlaceBeams(root, axis, alignment, surface, False)
        Dim bridge = axis.getBridge()
        ' Supports 1 and 3 each get a cap, a wall with WidthPl 0.5 and a left and a right wing,
        ' placed and then drawn.
        For Each number In {1, 3}
            ' The objects are read again on each pass, so the second support sees what was drawn
            ' for the first.
            Dim objects = bridge.getBridgeObjects(axis.DWGEntity)
            Dim supportAxis = Pillar.getAxisPillar(objects, number)
            Dim nozzle As New NozzlePillar With {.NumberPillar = number, .Number = 1}
            Dim wall As New CabinetWallPillar With {.NumberPillar = number, .Number = 1, .WidthPl = 0.5}
            Dim leftHand As New HandPillar With {.NumberPillar = number, .Number = 1, .NumberSubPillar = 1, .SideHand = Pillar.SidePillarElement.Left}
            Dim rightHand As New HandPillar With {.NumberPillar = number, .Number = 1, .NumberSubPillar = 1, .SideHand = Pillar.SidePillarElement.Right}
            pb.PlacementLastPillar(supportAxis, nozzle, Nothing, wall, leftHand, rightHand, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, objects, surface, Nothing, alignment)
            pb.DrawingLastPillar(supportAxis, nozzle, Nothing, wall, leftHand, rightHand, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, objects, surface, Nothing, Nothing, String.Empty)
        Next
        ' Read after both supports are drawn, so the tooth and cone readers see the new abutment
        ' entities.
        Dim placed = bridge.getBridgeObjects(axis.DWGEntity)

        Dim toothWidth As Double
        ' The approach slab's automatic anchor width is found at the start end from the placed
        ' abutments.
        Assert.True(BridgeTransitionSlabGeometry.TryGetAutomaticAnchorWidth(BridgeTransitionSlabEndPosition.Start, bridge, placed, toothWidth))
        BridgeConeDesignBuilder.Build(root, axis, bridge, placed, BridgeConeDesignBuilder.CreateStandardDraft(bridge, placed))

        ' Building from the standard draft must leave exactly two cone plan entities in the
        ' drawing.
        Assert.Equal(2, root.Drawing.ActiveSpace.Entities.OfType(Of BridgeConePlanEntity)().Count())
    End Sub

End Class
