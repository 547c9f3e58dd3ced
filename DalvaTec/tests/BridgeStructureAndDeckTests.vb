Imports System.IO
Imports Topomatic.Alg
Imports Topomatic.ApplicationPlatform
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg.Entities

''' <summary>
''' The bridges model, the structure parameters and deck, the clip contour, the
''' rotation of the bridge, the skew of one support and a support gap, each through the store,
''' builder or service its command calls.
''' </summary>
<Collection("Bridges model")>
Public Class BridgeStructureAndDeckTests

    ''' <summary>An active host project with the bridges model type the host knows, and a terrain model.</summary>
    Private Shared Function NewProject() As Project
        If ApplicationHost.Current Is Nothing Then ApplicationHost.Start(New Windows.Forms.Form())
        ProjectModel.RegisterFactory(BridgePlanContextResolver.ModelType, Function(model) New Arrangement())
        Dim project As New Project("Проект", Path.Combine(Path.GetTempPath(), "bridge-structure.json"))
        Dim surfaces = project.Root.Add(New ProjectModel(project, "Поверхности", ProjectModel.FolderType))
        surfaces.Add(New ProjectModel(project, "EG.dtm", "dtm", New Topomatic.Dtm.TerrainModel()))
        ApplicationHost.Current.ActiveProject = project
        Return project
    End Function

    ''' <summary>
    ''' A bridges model as the plan context makes it over a straight road (x = station) whose red
    ''' profile lies at 100 m, with a bridge axis between stations 40 and 80.
    ''' </summary>
    Private Shared Function NewBridge(ByRef root As MirobexBridgesModel, ByRef alignment As Alignment) As StructureElement
        alignment = StraightRoad(New Vector2D(200, 0), 200, 100)
        root = NewBridgesModel()
        Return AddBridgeAxis(root.Drawing, 1.0, True, Nothing, New Vector2D(40, 0), New Vector2D(80, 0))
    End Function

    ''' <summary>A bridge with its deck built and two spans of beams laid on the deck surface.</summary>
    Private Shared Function NewBridgeWithBeams(ByRef root As MirobexBridgesModel, ByRef alignment As Alignment) As StructureElement
        Dim axis = NewBridge(root, alignment)
        Assert.True(BridgeDeckBuilder.Build(root, axis.DWGEntity, alignment, DefaultDeck(), Nothing, True, Nothing))
        PlaceBeams(root, axis, alignment, BridgeDeckBuilder.ResolveSurface(root.Arrangement, "bridge-1"), True)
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

    ''' <summary>Two bridges models of one project: each shows only its own bridges, whichever was opened last.</summary>
    <Fact>
    Public Sub EachBridgesModelOfAProjectKeepsItsOwnDrawingAndSurface()
        Dim project = NewProject()
        Try
            Dim first = RopExample1.RopExample1Module.OpenBridgesModel(project, "Мосты")
            AddBridgeAxis(first.Drawing, 1.0, True, Nothing, New Vector2D(40, 0), New Vector2D(80, 0))
            Dim second = RopExample1.RopExample1Module.OpenBridgesModel(project, "Bridges2")

            Assert.Equal({True, False}, BridgePlanContextResolver.GetModels().Select(Function(item) item.Root.Drawing.ActiveSpace.Entities.Count > 0).ToArray())
            Assert.NotSame(first.Surface, second.Surface)
            Assert.Same(first.Drawing, first.Arrangement.Drawing)
        Finally
            ApplicationHost.Current.ActiveProject = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub TheParametersDialogBindsAndSelectsTheSurfacesTheModuleLists()
        NewProject()
        Try
            Dim deck = DefaultDeck()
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
        Dim root As MirobexBridgesModel = Nothing, alignment As Alignment = Nothing
        Dim axis = NewBridge(root, alignment)

        Assert.True(BridgeDeckBuilder.Build(root, axis.DWGEntity, alignment, DefaultDeck(), Nothing, True, Nothing))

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
        Dim root As MirobexBridgesModel = Nothing, alignment As Alignment = Nothing
        Dim axis = NewBridge(root, alignment)
        Dim deck = DefaultDeck()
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

    ''' <summary>
    ''' An abutment placed as its form does turns with the bridge, its back wall standing where the
    ''' rotation puts the wall: the support's least gap beyond the turned beam ends, and its left
    ''' wing wall stays on the left of the road.
    ''' </summary>
    <Fact>
    Public Sub RotatingTheBridgeTurnsItsAbutmentWithTheBackWallTheLeastGapBeyondTheBeamEnds()
        Dim root As MirobexBridgesModel = Nothing, alignment As Alignment = Nothing
        Dim axis = NewBridgeWithBeams(root, alignment)
        Dim surface = BridgeDeckBuilder.ResolveSurface(root.Arrangement, "bridge-1")
        Dim objects = axis.getBridge().getBridgeObjects(axis.DWGEntity)
        Dim nozzle As New NozzlePillar With {.NumberPillar = 1, .Number = 1}
        Dim wall As New CabinetWallPillar With {.NumberPillar = 1, .Number = 1}
        Dim leftHand As New HandPillar With {.NumberPillar = 1, .Number = 1, .NumberSubPillar = 1, .SideHand = Pillar.SidePillarElement.Left}
        Dim rightHand As New HandPillar With {.NumberPillar = 1, .Number = 1, .NumberSubPillar = 1, .SideHand = Pillar.SidePillarElement.Right}
        Dim pb As New ProjectBridge With {.BridgeModel = root.Arrangement, .ActivDocument = root.Drawing, .ProjectAlignment = alignment, .ProjectSurface = surface}
        pb.PlacementLastPillar(Pillar.getAxisPillar(objects, 1), nozzle, Nothing, wall, leftHand, rightHand, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, objects, surface, Nothing, alignment)
        pb.DrawingLastPillar(Pillar.getAxisPillar(objects, 1), nozzle, Nothing, wall, leftHand, rightHand, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, objects, surface, Nothing, Nothing, String.Empty)

        BridgeRotationService.RotateAndRebuild(root, axis, alignment, 20.0, String.Empty, 1)

        objects = axis.getBridge().getBridgeObjects(axis.DWGEntity)
        Dim turnedAxis = SupportAxis(axis, 1)
        Dim face As Double
        Assert.True(BridgeSupportRotationRebuildScope.TryResolveTerminalWallOffset(turnedAxis, Pillar.getBeamsPillarByNumber(1, objects), 1, Pillar.getAxisPillar(objects, 1).getPillar(), face))
        ' The first support's outer side lies to the left of its turned axis.
        Dim along = (turnedAxis.EndPoint.Pos - turnedAxis.StartPoint.Pos) / turnedAxis.Length
        Dim turnedWall = objects(StructureElement.typeObject.axisCabinetWall).Single().getCabinetWallPillar()
        For Each code In {"rightPt1", "rightPt2"}
            Assert.Equal(face, Vector2D.Dot(turnedWall.getPointByCode(code).Pos - turnedAxis.StartPoint.Pos, New Vector2D(-along.Y, along.X)), 3)
        Next
        ' Looking along the beams (+X), the left is +Y.
        Dim wingY = Function(role As StructureElement.typeObject) objects(role).Single().getHandPillar()._elementBridgePoint.CenterTopPoint.Y
        Assert.True(wingY(StructureElement.typeObject.axisLeftHand) > wingY(StructureElement.typeObject.axisRightHand))
    End Sub

    ''' <summary>
    ''' Without a grip request the command targets a bridge by its defining support (number 0), so
    ''' the dialog keeps a move mode; a move by two points carries the supports, beams and deck, and
    ''' the reset brings them back.
    ''' </summary>
    <Fact>
    Public Sub ABridgeChosenWithoutAGripMovesByTwoPointsAndTheResetBringsItBack()
        Dim project = NewProject()
        Try
            Dim root As MirobexBridgesModel = Nothing, alignment As Alignment = Nothing
            Dim axis = NewBridgeWithBeams(root, alignment)
            project.Root.Add(New ProjectModel(project, "Ось", "alg", alignment))
            Dim choices = RopExample1.RopExample1Module.RotationChoices(New BridgeModelEntry(Nothing, root), Nothing)
            Using dialog As New BridgeRotateStructureDialog(choices)
                dialog.RestoreDraft(choices.Single(), BridgeStructureTransformMode.MoveVector, 0.0, True, New Vector2D(50, 0), New Vector2D(53, 0))

                Assert.Equal(BridgeStructureTransformMode.MoveVector, dialog.TransformMode)
            End Using
            ' The first support, the first beam of span 2 and the start of the deck, along the road.
            Dim positions = Function() New Double() {
                SupportAxis(axis, 1).StartPoint.X,
                DirectCast(CalculationBeams.getAxisBeam(axis.getBridge().getBridgeObjects(axis.DWGEntity), 2, 1).DWGEntity, DwgLine).StartPoint.X,
                root.Surface.Points.Where(Function(point) Not point.IsRemoved).Min(Function(point) point.Vertex.X)}
            Dim before = positions()

            BridgeRotationService.MoveAndRebuild(root, axis, alignment, New Vector2D(50, 0), New Vector2D(53, 0), String.Empty)
            Dim moved = positions()
            BridgeRotationService.ResetAndRebuild(root, axis, alignment, String.Empty)
            Dim reset = positions()

            For index = 0 To before.Length - 1
                Assert.Equal(before(index) + 3.0, moved(index), 3)
                Assert.Equal(before(index), reset(index), 3)
            Next
        Finally
            ApplicationHost.Current.ActiveProject = Nothing
        End Try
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

    ''' <summary>«Ввести мышью…» serves the direction pick before the dialog shows, on the target the grip restored.</summary>
    <Fact>
    Public Sub TheRotateDialogHoldsTheRestoredGripTargetBeforeItShows()
        Dim choices = {New BridgeRotationTargetChoice("m", "bridge-1", "Мост 1", True, 0.0, False, 0),
                       New BridgeRotationTargetChoice("m", "bridge-2", "Мост 2", True, 0.0, False, 2)}
        Using dialog As New BridgeRotateStructureDialog(choices)
            dialog.RestoreDraft(choices(1), BridgeStructureTransformMode.Rotate, 0.0, False, Nothing, Nothing)

            Assert.Same(choices(1), dialog.SelectedTarget)
        End Using
    End Sub

End Class
