Imports System.IO
Imports Newtonsoft.Json
Imports Topomatic.Alg
Imports Topomatic.ApplicationPlatform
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

    ''' <summary>An active host project with the bridges model type the host knows, and a terrain model.</summary>
    Private Shared Function NewProject() As Project
        If ApplicationHost.Current Is Nothing Then ApplicationHost.Start(New Windows.Forms.Form())
        ProjectModel.RegisterFactory(BridgePlanContextResolver.ModelType, Function(model) New Arrangement())
        Dim project As New Project("Проект", Path.Combine(Path.GetTempPath(), "bridge-jobs.json"))
        Dim surfaces = project.Root.Add(New ProjectModel(project, "Поверхности", ProjectModel.FolderType))
        surfaces.Add(New ProjectModel(project, "EG.dtm", "dtm", New Topomatic.Dtm.TerrainModel()))
        ApplicationHost.Current.ActiveProject = project
        Return project
    End Function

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
                                          .LeftStructureWidth = 1.0, .RightStructureWidth = 1.0, .UseStructureParametersSurface = True}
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
    Public Sub AStructureNamedAfterAnExistingSubobjectGoesIntoItsModelAndANewNameMakesOne()
        Dim project = NewProject()
        Try
            Dim first = RopExample1.RopExample1Module.OpenBridgesModel(project, "Мосты")

            Assert.Same(first, RopExample1.RopExample1Module.OpenBridgesModel(project, " Мосты "))
            Dim second = RopExample1.RopExample1Module.OpenBridgesModel(project, "Мосты 2")
            Assert.NotSame(first, second)
            Assert.Equal({"Мосты", "Мосты 2"}, BridgePlanContextResolver.GetModels().Select(Function(item) item.DisplayName).ToArray())
        Finally
            ApplicationHost.Current.ActiveProject = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub TheParametersDialogBindsAndSelectsTheSurfacesTheModuleLists()
        NewProject()
        Try
            Dim deck = NewDeck()
            deck.SurfaceReference = "EG.dtm"
            Using dialog As New BridgeStructureParametersDialog(deck, Path.GetTempPath())
                dialog.SetSurfaceChoices(RopExample1.RopExample1Module.SurfaceChoices("bridge-1"), "DisplayName", "RelativePath")

                Assert.Equal("EG.dtm", dialog.SelectedSurfaceReference)
            End Using
        Finally
            ApplicationHost.Current.ActiveProject = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub TheDeckIsBuiltIntoTheModelSurfaceAndItsParametersAreStoredOnTheAxis()
        Dim alignment As Alignment = Nothing
        Dim root = NewModel(alignment)
        Dim axis = NewBridge(root)

        Assert.True(BridgeDeckBuilder.Build(root, axis.DWGEntity, alignment, NewDeck(), Nothing, True, Nothing))

        Assert.True(root.Surface.Triangles.Count > 0)
        Dim points = root.Surface.Points.Where(Function(point) Not point.IsRemoved).Select(Function(point) point.Vertex).ToList()
        Assert.Equal(30.0, points.Min(Function(point) point.X), 3)
        Assert.Equal(90.0, points.Max(Function(point) point.X), 3)
        Assert.Equal(100.0, points.Max(Function(point) point.Z), 0)
        Dim stored As BridgeDeckParameters = Nothing
        Dim message As String = Nothing
        Assert.True(BridgeDeckParametersStore.TryLoadFromAxis(axis.DWGEntity, stored, message), message)
        Assert.Equal(90.0, stored.EndStation)
    End Sub

    <Fact>
    Public Sub ClippingTheDeckByAContourKeepsItsSurfaceInsideTheContour()
        Dim alignment As Alignment = Nothing
        Dim root = NewModel(alignment)
        Dim axis = NewBridge(root)
        Dim deck = NewDeck()
        deck.ClipContour = New List(Of BridgeDeckPlanPoint) From {
            New BridgeDeckPlanPoint(45, -25), New BridgeDeckPlanPoint(75, -25), New BridgeDeckPlanPoint(70, 25), New BridgeDeckPlanPoint(50, 25)}

        Assert.True(BridgeDeckBuilder.Build(root, axis.DWGEntity, alignment, deck, Nothing, True, Nothing))

        Dim points = root.Surface.Points.Where(Function(point) Not point.IsRemoved).Select(Function(point) point.Vertex).ToList()
        Assert.NotEmpty(points)
        Assert.All(points, Sub(point) Assert.InRange(point.X, 44.999, 75.001))
        Assert.Contains(points, Function(point) point.X < 46.0)
    End Sub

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

    <Fact>
    Public Sub ASupportGripSkewTurnsThatSupportAndRebuildsTheBridge()
        Dim root As MirobexBridgesModel = Nothing, alignment As Alignment = Nothing
        Dim axis = NewBridgeWithBeams(root, alignment)

        BridgeRotationService.RotateAndRebuild(root, axis, alignment, -15.0, String.Empty, 2)

        Assert.Equal(-15.0, BridgePlanCompoundLayer.SkewDegrees(New Vector2D(1, 0), SupportAxis(axis, 2)), 3)
        Assert.Equal(4, axis.getBridge().getBridgeObjects(axis.DWGEntity)(StructureElement.typeObject.modelBeam).Count)
    End Sub

    <Fact>
    Public Sub ASupportGapIsStoredOnItsPillarAndTheNextSpanMovesByItsGrowth()
        Dim root As MirobexBridgesModel = Nothing, alignment As Alignment = Nothing
        Dim axis = NewBridgeWithBeams(root, alignment)
        Dim before = DirectCast(CalculationBeams.getAxisBeam(axis.getBridge().getBridgeObjects(axis.DWGEntity), 2, 1).DWGEntity, DwgLine).StartPoint.X

        Assert.True(BridgeRebuildService.ApplySupportGapAndRebuild(root, axis, 2, BridgeSupportGapSide.Left, 150.0, alignment, String.Empty))

        Dim objects = axis.getBridge().getBridgeObjects(axis.DWGEntity)
        ' The services read a support's parameters at index 1 of its list.
        Assert.Equal(0.15, axis.getBridge().getPillars(objects, "")(2)(1).getPillar().Clearence, 6)
        Dim after = DirectCast(CalculationBeams.getAxisBeam(objects, 2, 1).DWGEntity, DwgLine).StartPoint.X
        ' Row 1 takes the left gap: 50 mm grow to 150, and span 2 starts 0.1 further.
        Assert.Equal(before + 0.1, after, 3)
    End Sub

End Class
