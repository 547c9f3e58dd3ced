Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities

''' <summary>
''' A bridge along y = 8 with two abutments, at x = 170 (start) and x = 240 (finish): each has its
''' support axis, its cap (outer face and back wall) and two wing walls running toward the approach,
''' recorded as the abutment command records them. The ground surface is named by the bridge (none:
''' the cones stand on a constant level).
''' </summary>
Friend Module ConeBridgeFixture

    Friend Const BridgeId As String = "bridge-cones"

    Friend Function AddBridge(drawing As Drawing, Optional groundSurface As String = "") As StructureElement
        Dim axisLine As New DwgPolyline()
        axisLine.Add(New BugleVector2D(New Vector2D(160, 8), 0.0))
        axisLine.Add(New BugleVector2D(New Vector2D(250, 8), 0.0))
        Dim bridge As New Bridges() With {.NameBridge = "Мост 1", .AlignmentName = "Ось дороги", .EarthSurfaceName = groundSurface, .startPlacementPosition = 160, .ProletCount = 1}
        Dim axis = Tag(drawing, axisLine, StructureElement.typeObject.axisBridge, JsonConvert.SerializeObject(bridge))
        AddAbutment(drawing, 1, 170.0, -1.0)
        AddAbutment(drawing, 2, 240.0, 1.0)
        Return axis
    End Function

    ''' <summary>One abutment at x; toward is -1 or +1, the direction of its approach.</summary>
    Private Sub AddAbutment(drawing As Drawing, number As Integer, x As Double, toward As Double)
        Tag(drawing, New DwgLine() With {.StartPoint = New Vector3D(x, 1, 100.5), .EndPoint = New Vector3D(x, 15, 100.5)},
            StructureElement.typeObject.axisPillar, JsonConvert.SerializeObject(New Pillar() With {.Number = number, .NumberPillar = number}))
        Dim cap As New NozzlePillar() With {.Number = 1, .NumberPillar = number}
        AddPoint(cap, "rightPt1", x, 2, 100.5)
        AddPoint(cap, "rightPt2", x, 14, 100.5)
        AddPoint(cap, "middlePt1", x + 1.5 * toward, 2, 101.2)
        AddPoint(cap, "middlePt2", x + 1.5 * toward, 14, 101.2)
        Tag(drawing, New DwgLine() With {.StartPoint = New Vector3D(x, 2, 100.5), .EndPoint = New Vector3D(x, 14, 100.5)},
            StructureElement.typeObject.axisNozzle, JsonConvert.SerializeObject(cap))
        For Each side In {Pillar.SidePillarElement.Left, Pillar.SidePillarElement.Right}
            Dim y = If(side = Pillar.SidePillarElement.Left, 14.0, 2.0)
            Dim wing As New HandPillar() With {.Number = 1, .NumberPillar = number, .SideHand = side}
            AddPoint(wing, "leftPt1", x + 1.5 * toward, y, 101.2)
            AddPoint(wing, "leftPt2", x + 7.5 * toward, y, 101.2)
            Tag(drawing, New DwgLine() With {.StartPoint = New Vector3D(x + 1.5 * toward, y, 101.2), .EndPoint = New Vector3D(x + 7.5 * toward, y, 101.2)},
                If(side = Pillar.SidePillarElement.Left, StructureElement.typeObject.axisLeftHand, StructureElement.typeObject.axisRightHand),
                JsonConvert.SerializeObject(wing))
        Next
    End Sub

    Private Sub AddPoint(element As PillarElement, code As String, x As Double, y As Double, z As Double)
        Dim points = element._elementBridgePoint.ListPointModel
        points.Add(points.Count, New PointStructure(x, y, z, 0, 0, 0, 0, code))
    End Sub

    Private Function Tag(drawing As Drawing, entity As DwgEntity, role As StructureElement.typeObject, keyParameter As String) As StructureElement
        drawing.ActiveSpace.Add(entity)
        Dim data As New StructureElement(role.ToString(), StructureElement.classStructure.OtherObject, role, role.ToString(), keyParameter,
                                         BridgeId, Guid.NewGuid().ToString("N"), String.Empty, String.Empty)
        FuncXRecords.setXRecords(entity, StructureElement.tableXRecords.PROJECT_STRUCTURES, data, "")
        data.DWGEntity = entity
        Return data
    End Function

End Module

Public Class BridgeConeTests

    Private Shared Function NewRoot() As MirobexBridgesModel
        Dim drawing As New DwgModelSpace()
        Dim arrangement As New Topomatic.Alg.Arrangement(drawing, New Topomatic.Arrangements.ModelFinder(IO.Path.GetTempPath()))
        drawing.Arrangement = arrangement
        Dim root As New MirobexBridgesModel() With {.Arrangement = arrangement, .Drawing = drawing}
        root.Surface = New Topomatic.Sfc.Surface() With {.Situation = drawing}
        Return root
    End Function

    Private Shared Function Objects(axis As StructureElement) As Dictionary(Of StructureElement.typeObject, List(Of StructureElement))
        Return axis.getBridge().getBridgeObjects(axis.DWGEntity)
    End Function

    ''' <summary>Standard cones drafted from the abutment caps are built, tagged and saved on the axis.</summary>
    <Fact>
    Public Sub StandardConesDraftedFromTheCapsAreBuiltAndSavedOnTheAxis()
        Dim root = NewRoot()
        Dim axis = ConeBridgeFixture.AddBridge(root.Drawing)
        Dim parameters = BridgeConeDesignBuilder.CreateStandardDraft(axis.getBridge(), Objects(axis))

        BridgeConeDesignBuilder.Build(root, axis, axis.getBridge(), Objects(axis), parameters)

        Dim plans = root.Drawing.ActiveSpace.Entities.OfType(Of BridgeConePlanEntity)().ToList()
        Assert.Equal(2, plans.Count)
        Dim saved As BridgeConeDesignParameters = Nothing
        Dim message As String = Nothing
        Assert.True(BridgeConeDesignParametersStore.TryLoadFromAxis(axis.DWGEntity, saved, message), message)
        Assert.Equal({1, 2}, saved.Cones.Select(Function(cone) cone.SupportNumber).ToArray())
        Assert.NotEmpty(saved.OwnedElementIds)
        Assert.Equal(saved.OwnedElementIds.Count, Objects(axis).Where(Function(pair) BridgeConeDesignBuilder.ConeDesignTypes.Contains(pair.Key)).Sum(Function(pair) pair.Value.Count))
    End Sub

    ''' <summary>
    ''' A standard cone joined to its cap (the shelf connection on, tapers of 2 m on both sides) is
    ''' built, and its crest edge runs the same way on the left and the right arc.
    ''' </summary>
    <Fact>
    Public Sub AStandardConeJoinedToItsCapIsBuiltWithBothTapers()
        Dim root = NewRoot()
        Dim axis = ConeBridgeFixture.AddBridge(root.Drawing)
        Dim bridge = axis.getBridge()
        Dim parameters = BridgeConeDesignBuilder.CreateStandardDraft(bridge, Objects(axis))
        Dim cone = parameters.Cones(0)
        cone.NasadkaConnection = New BridgeConeNasadkaConnectionParameters() With {.Enabled = True, .FinishedDrop = 0.2, .ShelfWidth = cone.AbutmentBermWidth,
                                                                                 .LeftTaperLength = 2.0, .RightTaperLength = 2.0}

        Dim grid = BridgeConeDesignBuilder.Calculate(root, bridge, Objects(axis), parameters)(0).Local.DesignGrid

        For index = 0 To grid.Count - 1
            Assert.Equal(-grid(index)(0).Y, grid(grid.Count - 1 - index)(0).Y, 6)
        Next
    End Sub

    ''' <summary>
    ''' A monolithic stair made as the designer makes it, placed by a
    ''' plan point on the crest as the command places it, is built with its concrete body.
    ''' </summary>
    <Fact>
    Public Sub AMonolithicStairPlacedOnThePlanIsBuiltWithItsBody()
        Dim root = NewRoot()
        Dim axis = ConeBridgeFixture.AddBridge(root.Drawing)
        Dim bridge = axis.getBridge()
        Dim parameters = BridgeConeDesignBuilder.CreateStandardDraft(bridge, Objects(axis))
        Dim geometry = BridgeConeDesignBuilder.Calculate(root, bridge, Objects(axis), parameters)(0)
        Dim stair As New BridgeConeStairDesignParameters() With {.Name = "Лестница 1", .Assembly = Nothing,
            .DesignedProfile = New BridgeConeStairDesignedProfileParameters() With {.GenerationMode = BridgeConeStairDesignedGenerationMode.FollowFinishedSurface}}
        Dim front = geometry.Local.FinishedSurfaceGrid(geometry.Local.SectionRowIndices(BridgeConeDesignSectionRole.Front))(0)
        Dim picked = geometry.Frame.ToWorld(front.X, front.Y, 0.0)
        parameters.Cones(0).Stairs.Add(BridgeConeStairCadPlacement.Apply(stair, geometry.Local, geometry.Frame.ToLocal(New Vector3D(picked.X, picked.Y, 0.0)), Nothing))

        BridgeConeDesignBuilder.Build(root, axis, bridge, Objects(axis), parameters)

        Dim built = BridgeConeDesignBuilder.Calculate(root, bridge, Objects(axis), parameters)(0).Local.StairGeometries.Single()
        Assert.NotEmpty(built.BodyWedges)
        Assert.True(built.BodyWedges.Sum(Function(wedge) wedge.Volume) > 0)
        Assert.NotEmpty(Objects(axis)(StructureElement.typeObject.bridgeConeDesignStairBodyModel))
    End Sub

    ''' <summary>
    ''' The stair designer, shown: a stair added there is listed by its name (the list keeps its
    ''' display member when rebound), its designed editor loads (its tab pages are laid out before
    ''' their windows are made) and «Применить лестницы» commits it.
    ''' </summary>
    <Fact>
    Public Sub AStairAddedInTheDesignerIsListedByItsNameAndCommitted()
        Dim root = NewRoot()
        Dim axis = ConeBridgeFixture.AddBridge(root.Drawing)
        Dim parameters = BridgeConeDesignBuilder.CreateStandardDraft(axis.getBridge(), Objects(axis))
        Dim geometry = BridgeConeDesignBuilder.Calculate(root, axis.getBridge(), Objects(axis), parameters)(0)
        Using dialog As New BridgeConeStairDesignerDialog(parameters.Cones(0), geometry.Local, True)
            dialog.Show()
            FindAll(Of Button)(dialog).First(Function(item) item.Text = "Добавить").PerformClick()

            Dim list = FindAll(Of ListBox)(dialog).Single(Function(item) item.Items.Count > 0)
            Assert.Equal("Лестница 1", list.GetItemText(list.Items(0)))
            FindAll(Of Button)(dialog).First(Function(item) item.Text = "Применить лестницы").PerformClick()
            Assert.Equal(DialogResult.OK, dialog.DialogResult)
            Assert.NotNull(dialog.Parameters.Stairs.Single().DesignedProfile)
        End Using
    End Sub

    ''' <summary>
    ''' A precast stair opened in the designer, its initial step thickness then typed twice in the
    ''' construction tab: the landing thickness of the profile tab, which nobody typed, follows it.
    ''' </summary>
    <Fact>
    Public Sub TheLandingThicknessNobodyTypedFollowsTheStepThicknessOfAPrecastStair()
        Dim root = NewRoot()
        Dim axis = ConeBridgeFixture.AddBridge(root.Drawing)
        Dim parameters = BridgeConeDesignBuilder.CreateStandardDraft(axis.getBridge(), Objects(axis))
        Dim geometry = BridgeConeDesignBuilder.Calculate(root, axis.getBridge(), Objects(axis), parameters)(0)
        Dim stair As New BridgeConeStairDesignParameters() With {.Name = "Лестница 1", .Assembly = Nothing, .ConstructionType = BridgeConeStairConstructionType.PrecastConcrete,
            .DesignedProfile = New BridgeConeStairDesignedProfileParameters() With {.GenerationMode = BridgeConeStairDesignedGenerationMode.FollowFinishedSurface}}
        Dim front = geometry.Local.FinishedSurfaceGrid(geometry.Local.SectionRowIndices(BridgeConeDesignSectionRole.Front))(0)
        Dim picked = geometry.Frame.ToWorld(front.X, front.Y, 0.0)
        parameters.Cones(0).Stairs.Add(BridgeConeStairCadPlacement.Apply(stair, geometry.Local, geometry.Frame.ToLocal(New Vector3D(picked.X, picked.Y, 0.0)), Nothing))
        Using dialog As New BridgeConeStairDesignerDialog(parameters.Cones(0), geometry.Local, True)
            dialog.Show()
            Dim stepThickness = FindAll(Of TextBox)(dialog).Single(Function(item) item.Name = "BridgeConeStairConstructionStepThicknessText")
            Dim landingThickness = FindAll(Of TextBox)(dialog).Single(Function(item) item.Name = "BridgeConeStairDesignedLandingThicknessText")

            stepThickness.Text = "0.15"
            Assert.Equal("0.15", landingThickness.Text)
            stepThickness.Text = "0.18"
            Assert.Equal("0.18", landingThickness.Text)
        End Using
    End Sub

    ''' <summary>
    ''' A monolithic stair railed on both sides and placed on the crest: the quantity rows of its
    ''' flights and landings hold the handrails of both sides.
    ''' </summary>
    <Fact>
    Public Sub TheQuantityRowsOfAStairRailedOnBothSidesHoldTheHandrailsOfBothSides()
        Dim root = NewRoot()
        Dim axis = ConeBridgeFixture.AddBridge(root.Drawing)
        Dim bridge = axis.getBridge()
        Dim parameters = BridgeConeDesignBuilder.CreateStandardDraft(bridge, Objects(axis))
        Dim geometry = BridgeConeDesignBuilder.Calculate(root, bridge, Objects(axis), parameters)(0)
        Dim stair As New BridgeConeStairDesignParameters() With {.Name = "Лестница 1", .Assembly = Nothing, .HandrailSide = BridgeConeStairHandrailSide.Both,
            .DesignedProfile = New BridgeConeStairDesignedProfileParameters() With {.GenerationMode = BridgeConeStairDesignedGenerationMode.FollowFinishedSurface}}
        Dim front = geometry.Local.FinishedSurfaceGrid(geometry.Local.SectionRowIndices(BridgeConeDesignSectionRole.Front))(0)
        Dim picked = geometry.Frame.ToWorld(front.X, front.Y, 0.0)
        stair = BridgeConeStairCadPlacement.Apply(stair, geometry.Local, geometry.Frame.ToLocal(New Vector3D(picked.X, picked.Y, 0.0)), Nothing)

        Dim quantities = BridgeConeStairQuantities.Calculate(BridgeConeStairGeometry.Build(stair, geometry.Local, Nothing))

        Assert.True(quantities.HandrailLength > 0)
        Assert.Equal(quantities.HandrailLength, quantities.Rows.Sum(Function(row) row.HandrailLength), 6)
    End Sub

    ''' <summary>A side extension end dragged on the plan lengthens that side of the cone.</summary>
    <Fact>
    Public Sub ASideExtensionEndDraggedOnThePlanLengthensThatSide()
        Dim root = NewRoot()
        Dim axis = ConeBridgeFixture.AddBridge(root.Drawing)
        Dim bridge = axis.getBridge()
        BridgeConeDesignBuilder.Build(root, axis, bridge, Objects(axis), BridgeConeDesignBuilder.CreateStandardDraft(bridge, Objects(axis)))
        Dim saved As BridgeConeDesignParameters = Nothing
        BridgeConeDesignParametersStore.TryLoadFromAxis(axis.DWGEntity, saved, Nothing)
        Dim plan = root.Drawing.ActiveSpace.Entities.OfType(Of BridgeConePlanEntity)().First(Function(item) item.ConeId = saved.Cones(0).Id)
        Dim locator = plan.StandardSideExtensionLocators.First()
        Dim guide = locator.WorldFullGuide
        Dim request As New BridgeConeStandardSideExtensionPlanHandleRequest(root.Drawing, ConeBridgeFixture.BridgeId, plan.ConeId, locator.Side,
                                                                             guide(guide.Length - 1), plan.SourceFingerprint, locator.WorldEndpoint)

        Dim candidate = BridgeConeStandardSideExtensionPlanHandleEdit.CreateCandidate(saved, BridgeConeDesignBuilder.Calculate(root, bridge, Objects(axis), saved), request)

        Dim before = saved.Cones(0).StandardSideExtension
        Dim after = candidate.Cones(0).StandardSideExtension
        Assert.True(Math.Max(after.LeftExtent, after.RightExtent) > Math.Max(before.LeftExtent, before.RightExtent))
    End Sub

    ''' <summary>
    ''' A road transition, applied in its editor with the cone's own preview: the editor
    ''' closes with the transition switched on and without a GDI+ error (its grids, whose row removal
    ''' lays out the status text, go before its fonts).
    ''' </summary>
    <Fact>
    Public Sub ARoadTransitionAppliedInItsEditorClosesWithoutAnError()
        Dim root = NewRoot()
        Dim axis = ConeBridgeFixture.AddBridge(root.Drawing)
        Dim bridge = axis.getBridge()
        Dim parameters = BridgeConeDesignBuilder.CreateStandardDraft(bridge, Objects(axis))
        parameters.Cones(0).StandardSideExtension = Nothing
        Dim preview As BridgeConeStandardRoadTransitionPreviewBuilder =
            Function(transition)
                parameters.Cones(0).StandardRoadTransition = transition
                Return BridgeConeDesignBuilder.Calculate(root, bridge, Objects(axis), parameters)(0).Local
            End Function
        Dim dialog As New BridgeConeStandardRoadTransitionDialog(BridgeConeDesignBuilder.Calculate(root, bridge, Objects(axis), parameters)(0).Local, Nothing, preview)
        AddHandler dialog.Shown, Sub() FindAll(Of Button)(dialog).First(Function(item) item.Text = "Применить и включить").PerformClick()

        dialog.ShowDialog()
        dialog.Dispose()

        Assert.Equal(DialogResult.OK, dialog.DialogResult)
        Assert.True(dialog.Parameters.Enabled)
    End Sub

End Class
