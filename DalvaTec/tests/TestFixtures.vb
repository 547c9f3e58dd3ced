Imports System.IO
Imports Newtonsoft.Json
Imports Topomatic.Alg
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities
Imports Topomatic.Sfc

''' <summary>The road, bridges model, bridge axis, deck and beams the bridge tests build on.</summary>
Friend Module TestFixtures

    ''' <summary>A straight road «Ось» from the origin to its end point, its red profile from 100 m at station 0.</summary>
    Friend Function StraightRoad(endPoint As Vector2D, profileEndStation As Double, profileEndElevation As Double) As Alignment
        Dim alignment = New Alignment(New CompoundLine(New BugleVector2D() {New BugleVector2D(New Vector2D(0, 0)), New BugleVector2D(endPoint)})) With {.Name = "Ось"}
        Dim profile As New ProjectProfile()
        profile.Add(0, 100)
        profile.Add(profileEndStation, profileEndElevation)
        alignment.Transitions.Add(New Transition(profile))
        Return alignment
    End Function

    ''' <summary>A bridges model as the plan context makes it (drawing, arrangement, own surface, registered).</summary>
    Friend Function NewBridgesModel() As MirobexBridgesModel
        Dim drawing As New DwgModelSpace()
        Dim root As New MirobexBridgesModel() With {.Drawing = drawing, .Arrangement = New Arrangement(drawing, Nothing)}
        root.Surface = New Surface() With {.Name = "Мосты.arr", .Situation = drawing}
        BridgeModelRuntime.Register(root, root.Arrangement)
        Return root
    End Function

    ''' <summary>A flat project surface at 100 m over x -10…210, y -30…30.</summary>
    Friend Function FlatSurface() As Surface
        Dim points As New List(Of Vector3D)()
        For x = -10 To 210 Step 20
            For y = -30 To 30 Step 15
                points.Add(New Vector3D(x, y, 100))
            Next
        Next
        Return Surface.FromPoints(points)
    End Function

    ''' <summary>
    ''' The axis of «Мост 1» (bridge-1) on road «Ось» from station 40, drawn through the points and
    ''' tagged with its record (the rows where given), as «Параметры сооружения» makes it.
    ''' </summary>
    Friend Function AddBridgeAxis(drawing As Drawing, halfWidth As Double, useStructureParametersSurface As Boolean?,
                                  rows As Dictionary(Of Integer, Double()), ParamArray points As Vector2D()) As StructureElement
        Dim axisLine As New DwgPolyline()
        For Each point In points
            axisLine.Add(New BugleVector2D(point, 0.0))
        Next
        drawing.ActiveSpace.Add(axisLine)
        Dim bridge As New Bridges() With {.NameBridge = "Мост 1", .AlignmentName = "Ось", .startPlacementPosition = 40.0,
                                          .LeftStructureWidth = halfWidth, .RightStructureWidth = halfWidth, .UseStructureParametersSurface = useStructureParametersSurface,
                                          .ConditionalRows = If(rows, New Dictionary(Of Integer, Double())())}
        Dim axis As New StructureElement("Ось сооружения", StructureElement.classStructure.OtherObject, StructureElement.typeObject.axisBridge,
                                         "Мост 1", JsonConvert.SerializeObject(bridge), "bridge-1", "axis-1", String.Empty, String.Empty)
        Assert.True(FuncXRecords.setXRecords(axisLine, StructureElement.tableXRecords.PROJECT_STRUCTURES, axis, ""))
        axis.DWGEntity = axisLine
        Return axis
    End Function

    ''' <summary>The default deck between stations 30 and 90 on the red profile, as the parameters dialog gives it.</summary>
    Friend Function DefaultDeck() As BridgeDeckParameters
        Dim deck = BridgeDeckParameters.CreateDefault()
        deck.AlignmentReference = "Ось"
        deck.StartStation = 30.0
        deck.EndStation = 90.0
        Return deck
    End Function

    ''' <summary>The first mark of the stock album the build ships.</summary>
    Friend Function StockBeam() As BeamI
        Dim stock = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MirobexToolsUtility", "TopomaticRobur", "DesignBridge", "Beams")
        Dim album = BridgeCustomBeamAlbumCatalog.Discover(stock, Nothing).First()
        Return BridgeCustomBeamAlbumStore.ReadAlbum(album.XmlPath).First()
    End Function

    ''' <summary>Two rows of beams, 1 m left and right of the axis, 0.1 under the surface.</summary>
    Friend Function TwoRows() As Dictionary(Of Integer, Double())
        Return New Dictionary(Of Integer, Double()) From {{1, {-1.0, 0.1}}, {2, {1.0, 0.1}}}
    End Function

    ''' <summary>
    ''' Two spans of the given rows (by default two, 1 m left and right) of the given mark (the first
    ''' stock mark by default), laid in the placement transaction as the beam form does it; along
    ''' trajectories resolved and stored first where asked.
    ''' </summary>
    Friend Function PlaceBeams(root As MirobexBridgesModel, axis As StructureElement, alignment As Alignment, surface As Surface, alongTrajectories As Boolean,
                               Optional beam As BeamI = Nothing, Optional rows As Dictionary(Of Integer, Double()) = Nothing) As ProjectBridge
        Dim mark = JsonConvert.SerializeObject(If(beam, StockBeam()))
        Dim projectBridge As New ProjectBridge With {.BridgeModel = root.Arrangement, .ActivDocument = root.Drawing, .ProjectAlignment = alignment, .ProjectSurface = surface}
        Dim bridge = axis.getBridge()
        bridge.ConditionalRows = If(rows, TwoRows())
        axis.KeyParameter = JsonConvert.SerializeObject(bridge)
        Dim beams As New Dictionary(Of Integer, Dictionary(Of Integer, StructureElement))()
        For span = 1 To 2
            beams.Add(span, New Dictionary(Of Integer, StructureElement)())
            For Each row In bridge.ConditionalRows.Keys
                beams(span).Add(row, New StructureElement With {.Name = StructureElement.typeObject.axisBeam, .IdStructure = "bridge-1",
                                                                 .IdElement = Guid.NewGuid().ToString(), .KeyParameter = mark})
            Next
        Next
        Dim objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)) = Nothing
        Dim trajectories As Dictionary(Of Integer, StructureElement) = Nothing
        If alongTrajectories Then
            objects = bridge.getBridgeObjects(axis.DWGEntity)
            trajectories = BridgeRebuildService.ResolvePlacementTrajectories("bridge-1", alignment, objects, bridge.ConditionalRows)
            BridgeRebuildService.ApplyResolvedPlacementTrajectories(objects, trajectories)
        End If
        BridgeRebuildService.ExecuteBeamPlacementTransaction(
            root,
            axis.DWGEntity,
            Sub() projectBridge.PlacementStructureBeams(axis, beams, Nothing, Nothing, trajectories, If(objects, bridge.getBridgeObjects(axis.DWGEntity)), String.Empty, String.Empty),
            Sub() BridgeRotationService.RebuildExistingSupports(projectBridge, bridge, bridge.getBridgeObjects(axis.DWGEntity), String.Empty))
        Return projectBridge
    End Function

    ''' <summary>A polyline in a drawing of its own, for the stores that keep records on an axis.</summary>
    Friend Function NewAxis() As DwgPolyline
        Dim drawing As New Drawing()
        Dim axis As New DwgPolyline()
        drawing.ActiveSpace.Add(axis)
        Return axis
    End Function

    ''' <summary>
    ''' Two spans of beams on the road; the pier (support 2) takes racks on a grillage and 2 × 2 piles by
    ''' intervals from the grillage's edges, as its form reads them. Returns the pier's options.
    ''' </summary>
    Friend Function PierWithPileScheme(alignment As Alignment, ByRef root As MirobexBridgesModel, ByRef pb As ProjectBridge,
                                       ByRef objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement))) As Pillar
        root = NewBridgesModel()
        Dim axis = AddBridgeAxis(root.Drawing, 6.0, Nothing, TwoRows(), New Vector2D(40, 0), New Vector2D(80, 0))
        pb = PlaceBeams(root, axis, alignment, FlatSurface(), False)
        objects = axis.getBridge().getBridgeObjects(axis.DWGEntity)
        Dim pier = Pillar.getAxisPillar(objects, 2).getPillar()
        pier.PresenceRacks = True
        pier.PresencGrillage = True
        pier.PileLayout = New PileLayoutDefinition With {.Mode = PileLayoutMode.ByIntervals, .PlanReference = PilePlanReference.Grillage,
            .AlongAxis = New PileLayoutAxisDefinition With {.DiagramMm = "1000+2000+1000"}, .AcrossAxis = New PileLayoutAxisDefinition With {.DiagramMm = "750+1500+750"}}
        Return pier
    End Function

    ''' <summary>Every control of type T under the parent, at any depth.</summary>
    Friend Function FindAll(Of T As Windows.Forms.Control)(parent As Windows.Forms.Control) As List(Of T)
        Dim result As New List(Of T)()
        For Each child As Windows.Forms.Control In parent.Controls
            If TypeOf child Is T Then result.Add(DirectCast(child, T))
            result.AddRange(FindAll(Of T)(child))
        Next
        Return result
    End Function

End Module
