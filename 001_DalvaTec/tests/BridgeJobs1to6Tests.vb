Imports System.IO
Imports Newtonsoft.Json
Imports Topomatic.Alg
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities
Imports Topomatic.Sfc

''' <summary>
''' Jobs 1–6: the bridges model, the structure parameters and deck, the clip contour, the
''' rotation of the bridge, the skew of one support and a support gap, each through the store,
''' builder or service its command calls.
''' </summary>
<Collection("Bridges model")>
Public Class BridgeJobs1to6Tests

    ''' <summary>
    ''' A bridges model as the plan context makes it (drawing, arrangement, own surface, registered)
    ''' over a straight road (x = station) whose red profile lies at 100 m.
    ''' </summary>
    Private Shared Function NewModel(ByRef alignment As Alignment) As MirobexBridgesModel
        alignment = New Alignment(New CompoundLine(New BugleVector2D() {New BugleVector2D(New Vector2D(0, 0)), New BugleVector2D(New Vector2D(200, 0))})) With {.Name = "Ось"}
        Dim profile As New ProjectProfile()
        profile.Add(0, 100)
        profile.Add(200, 100)
        alignment.Transitions.Add(New Transition(profile))
        Dim drawing As New DwgModelSpace()
        Dim root As New MirobexBridgesModel() With {.Drawing = drawing, .Arrangement = New Arrangement(drawing, Nothing)}
        root.Surface = New Surface() With {.Name = "Мосты.arr", .Situation = drawing}
        BridgeModelRuntime.Register(root, root.Arrangement)
        Return root
    End Function

    ''' <summary>A bridge with its axis between stations 40 and 80, as «Параметры сооружения» makes it.</summary>
    Private Shared Function NewBridge(root As MirobexBridgesModel) As StructureElement
        Dim axisLine As New DwgPolyline()
        axisLine.Add(New BugleVector2D(New Vector2D(40, 0), 0.0))
        axisLine.Add(New BugleVector2D(New Vector2D(80, 0), 0.0))
        root.Drawing.ActiveSpace.Add(axisLine)
        Dim bridge As New Bridges() With {.NameBridge = "Мост 1", .AlignmentName = "Ось", .startPlacementPosition = 40.0,
                                          .LeftStructureWidth = 6.0, .RightStructureWidth = 6.0, .UseStructureParametersSurface = True}
        Dim axis As New StructureElement("Ось сооружения", StructureElement.classStructure.OtherObject, StructureElement.typeObject.axisBridge,
                                         "Мост 1", JsonConvert.SerializeObject(bridge), "bridge-1", "axis-1", String.Empty, String.Empty)
        Assert.True(FuncXRecords.setXRecords(axisLine, StructureElement.tableXRecords.PROJECT_STRUCTURES, axis, ""))
        axis.DWGEntity = axisLine
        Return axis
    End Function

    ''' <summary>The default deck between stations 30 and 90 on the red profile, as the parameters dialog gives it.</summary>
    Private Shared Function NewDeck() As BridgeDeckParameters
        Dim deck = BridgeDeckParameters.CreateDefault()
        deck.AlignmentReference = "Ось"
        deck.StartStation = 30.0
        deck.EndStation = 90.0
        Return deck
    End Function

    ''' <summary>Two spans of two rows of the first stock mark, laid in the placement transaction as the beam form does it.</summary>
    Private Shared Sub PlaceBeams(root As MirobexBridgesModel, axis As StructureElement, alignment As Alignment, surface As Surface)
        Dim stock = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MirobexToolsUtility", "TopomaticRobur", "DesignBridge", "Beams")
        Dim album = BridgeCustomBeamAlbumCatalog.Discover(stock, Nothing).First()
        Dim mark = JsonConvert.SerializeObject(BridgeCustomBeamAlbumStore.ReadAlbum(album.XmlPath).First())
        Dim projectBridge As New ProjectBridge With {.BridgeModel = root.Arrangement, .ActivDocument = root.Drawing, .ProjectAlignment = alignment, .ProjectSurface = surface}
        Dim bridge = axis.getBridge()
        bridge.ConditionalRows = New Dictionary(Of Integer, Double()) From {{1, {-1.0, 0.1}}, {2, {1.0, 0.1}}}
        axis.KeyParameter = JsonConvert.SerializeObject(bridge)
        Dim beams As New Dictionary(Of Integer, Dictionary(Of Integer, StructureElement))()
        For span = 1 To 2
            beams.Add(span, New Dictionary(Of Integer, StructureElement)())
            For row = 1 To 2
                beams(span).Add(row, New StructureElement With {.Name = StructureElement.typeObject.axisBeam, .IdStructure = "bridge-1",
                                                                 .IdElement = Guid.NewGuid().ToString(), .KeyParameter = mark})
            Next
        Next
        ' The rows run along trajectories resolved and stored the way the beam form does it.
        Dim objects = bridge.getBridgeObjects(axis.DWGEntity)
        Dim trajectories = BridgeRebuildService.ResolvePlacementTrajectories("bridge-1", alignment, objects, bridge.ConditionalRows)
        BridgeRebuildService.ApplyResolvedPlacementTrajectories(objects, trajectories)
        BridgeRebuildService.ExecuteBeamPlacementTransaction(
            root,
            Sub() projectBridge.PlacementStructureBeams(axis, beams, Nothing, Nothing, trajectories, objects, String.Empty, String.Empty),
            Sub() BridgeRotationService.RebuildExistingSupports(projectBridge, bridge, bridge.getBridgeObjects(axis.DWGEntity), String.Empty))
    End Sub

    ''' <summary>A bridge with its deck built and two spans of beams laid on the deck surface.</summary>
    Private Shared Function NewBridgeWithBeams(ByRef root As MirobexBridgesModel, ByRef alignment As Alignment) As StructureElement
        root = NewModel(alignment)
        Dim axis = NewBridge(root)
        Assert.True(BridgeDeckBuilder.Build(root, axis.DWGEntity, alignment, NewDeck(), Nothing, True, Nothing))
        PlaceBeams(root, axis, alignment, BridgeDeckBuilder.ResolveSurface(root.Arrangement, "bridge-1"))
        Return axis
    End Function

    Private Shared Function SupportAxis(axis As StructureElement, number As Integer) As DwgLine
        Dim objects = axis.getBridge().getBridgeObjects(axis.DWGEntity)
        Return DirectCast(Pillar.getAxisPillar(objects, number, False).DWGEntity, DwgLine)
    End Function

    <Fact>
    Public Sub RotatingTheBridgeTurnsTheDefiningSupportToTheSkewAndRebuildsTheBeams()
        Dim root As MirobexBridgesModel = Nothing, alignment As Alignment = Nothing
        Dim axis = NewBridgeWithBeams(root, alignment)
        Dim support = Pillar.AxisNumber(Pillar.GetDefiningAxis(axis.getBridge().getBridgeObjects(axis.DWGEntity)))

        BridgeRotationService.RotateAndRebuild(root, axis, alignment, 20.0, String.Empty, support)

        Assert.Equal(20.0, BridgePlanCompoundLayer.SkewDegrees(New Vector2D(1, 0), SupportAxis(axis, support)), 3)
        Dim objects = axis.getBridge().getBridgeObjects(axis.DWGEntity)
        Assert.Equal(4, objects(StructureElement.typeObject.modelBeam).Count)
    End Sub

End Class
