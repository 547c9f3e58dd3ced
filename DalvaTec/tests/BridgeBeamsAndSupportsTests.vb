Imports Newtonsoft.Json
Imports System.IO
Imports Topomatic.Alg
Imports Topomatic.ApplicationPlatform
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities
Imports Topomatic.Sfc

''' <summary>
''' Beams laid out from the stock album by ProjectBridge in the placement
''' transaction, then a pier and an abutment placed on them the way their forms do it.
''' </summary>
<Collection("Bridges model")>
Public Class BridgeBeamsAndSupportsTests

    ''' <summary>A bridges model over a straight road (x = station) on a flat project surface at 100 m.</summary>
    Private Shared Function NewBridge(ByRef root As MirobexBridgesModel, ByRef alignment As Alignment, ByRef surface As Surface) As StructureElement
        ' The model, alignment and surface come back through ByRef so each test builds its own
        ' drawing and arrangement and shares none with another. The alignment is a two-vertex line
        ' from (0,0) to (200,0), so a plan X coordinate equals the station along the road.
        root = New MirobexBridgesModel() With {.Drawing = New DwgModelSpace(), .Arrangement = New Arrangement()}
        alignment = New Alignment(New CompoundLine(New BugleVector2D() {New BugleVector2D(New Vector2D(0, 0)), New BugleVector2D(New Vector2D(200, 0))}))
        surface = FlatSurface()
        ' The bridge axis spans stations 40 to 80 on the road's centreline, and the returned
        ' record is what the tests later open with getBridge and DWGEntity.
        Return AddBridgeAxis(root.Drawing, 6.0, Nothing, Nothing, New Vector2D(40, 0), New Vector2D(80, 0))
    End Function

    <Fact>
    Public Sub BeamsOfTwoSpansLieFromTheDefiningSupportWithTheGapsAndTheirBodies()
        Dim root As MirobexBridgesModel = Nothing, alignment As Alignment = Nothing, surface As Surface = Nothing
        ' The three variables are declared as Nothing first because NewBridge fills them through
        ' ByRef.
        Dim axis = NewBridge(root, alignment, surface)

        PlaceBeams(root, axis, alignment, surface, False)

        Dim objects = axis.getBridge().getBridgeObjects(axis.DWGEntity)
        ' Three supports bound two spans, so four beam models mean two beams per span. Each beam
        ' also gets its own plan contour.
        Assert.Equal(4, objects(StructureElement.typeObject.modelBeam).Count)
        ' The beam bodies must be 3D model elements. The beam axis lines read below through
        ' getAxisBeam are separate records.
        Assert.All(objects(StructureElement.typeObject.modelBeam), Sub(item) Assert.IsType(Of Topomatic.Visualization.Runtime.DwgModel3DElement)(item.DWGEntity))
        Assert.Equal(4, objects(StructureElement.typeObject.beamPlanContour).Count)
        Assert.Equal(3, axis.getBridge().getPillars(objects, "").Count)
        ' Row 1 (offset 1 m left): the beam of span 1 rests 0.3 past support 1 (station 40 + half the
        ' 0.05 gap), the beam of span 2 starts the album length plus the gap later; the top lies 0.1
        ' under the surface.
        Dim first = DirectCast(CalculationBeams.getAxisBeam(objects, 1, 1).DWGEntity, DwgLine)
        Dim second = DirectCast(CalculationBeams.getAxisBeam(objects, 2, 1).DWGEntity, DwgLine)
        Dim beam = StockBeam()
        ' Worked number: the start X is 40 + 0.025 + beam.a, where 0.025 is half the 0.05 gap. The
        ' third argument compares to 6 decimal places.
        Assert.Equal(40.025 + beam.a, first.StartPoint.X, 6)
        Assert.Equal(1.0, first.StartPoint.Y, 6)
        ' The next span's beam starts one beam length plus one full gap later. With beam length L
        ' that is 40.025 + a + L + 0.05.
        Assert.Equal(first.StartPoint.X + beam.lenght + 0.05, second.StartPoint.X, 6)
        ' The axis start sits at 100 − 0.1 − height − heightTopPlate. The beam top is 0.1 under
        ' the surface at 99.9, and subtracting the full depth with the top plate puts the axis
        ' point at the beam's underside.
        Assert.Equal(100.0 - 0.1 - beam.height - beam.heightTopPlate, first.StartPoint.Z, 6)
        ' Placement must leave the model flagged as modified.
        Assert.True(root.Modified)
    End Sub

    ''' <summary>The support axis record as the pier forms hand it to placement: with the form's options.</summary>
    Private Shared Function AsTheFormPlaces(supportAxis As StructureElement, options As Pillar) As StructureElement
        ' The clone carries the options as JSON in the form the pier and abutment forms pass to
        ' placement, so placement reads the form's flags rather than whatever the stored record
        ' holds.
        Return SupportFormState.CloneElementForCalculation(supportAxis, JsonConvert.SerializeObject(options))
    End Function

    ''' <summary>The form keeps the options it placed with on the support axis record.</summary>
    Private Shared Sub StoreOptions(bridgeAxis As StructureElement, options As Pillar)
        ' The support record is looked up by options.Number in a fresh read of the bridge objects,
        ' so a record added by an earlier drawing step is found.
        Dim record = Pillar.getAxisPillar(bridgeAxis.getBridge().getBridgeObjects(bridgeAxis.DWGEntity), options.Number)
        record.KeyParameter = JsonConvert.SerializeObject(options)
        ' Writing the record back to the entity's XRecords makes the new KeyParameter visible to
        ' later reads, including the rebuild at the end of the test.
        FuncXRecords.setXRecords(record.DWGEntity, StructureElement.tableXRecords.PROJECT_STRUCTURES, record, Nothing)
    End Sub

    <Fact>
    Public Sub APierAndAnAbutmentArePlacedOnTheBeamsAndDrawnAsTheirPlansAskAndARebuildKeepsThem()
        ' A bridge with its deck (the rebuild reads its surface) and two spans of beams on it.
        Dim alignment = StraightRoad(New Vector2D(200, 0), 200, 100)
        Dim root = NewBridgesModel()
        Dim axis = AddBridgeAxis(root.Drawing, 1.0, True, Nothing, New Vector2D(40, 0), New Vector2D(80, 0))
        ' The deck must be built first: the rebuild reads its surface, and the same surface is
        ' resolved by the name "bridge-1" for every placement below.
        Assert.True(BridgeDeckBuilder.Build(root, axis.DWGEntity, alignment, DefaultDeck(), Nothing, True, Nothing))
        Dim surface = BridgeDeckBuilder.ResolveSurface(root.Arrangement, "bridge-1")
        ' The returned placer is kept, and every support placement and drawing below goes through
        ' it.
        Dim pb = PlaceBeams(root, axis, alignment, surface, True)
        Dim bridge = axis.getBridge()

        ' The pier (support 2) with a bearing under every beam end, two racks and a grillage.
        Dim objects = bridge.getBridgeObjects(axis.DWGEntity)
        ' The options as the form reads them: the stored ones with the form's flags.
        Dim pier = Pillar.getAxisPillar(objects, 2).getPillar()
        ' The flags are set on the options read from the stored record before it is cloned at the
        ' pier axis step, so the clone carries them.
        pier.PresenceRacks = True
        pier.PresencGrillage = True
        ' There is one bearing per beam end resting on support 2: span 1 and span 2, both row 1.
        ' DeltaHeightBeam 0.05 is the clearance checked against the beam end further down.
        Dim bearings = {New SubFermenters With {.NumberPillar = 2, .Number = 1, .NumberSubPillar = 1, .NumberProlet = 1, .NumberRow = 1, .Width = 0.9, .Lenght = 0.6, .DeltaHeightBeam = 0.05},
                        New SubFermenters With {.NumberPillar = 2, .Number = 2, .NumberSubPillar = 1, .NumberProlet = 2, .NumberRow = 1, .Width = 0.9, .Lenght = 0.6, .DeltaHeightBeam = 0.05}}
        Dim rigel As New RigelPillar With {.NumberPillar = 2, .Number = 1, .Width = 1.6}
        ' Two round racks of diameter 1.0 on the same support. The ring check below expects half
        ' of that, 0.5, as the radius.
        Dim racks = {New RackPillar With {.NumberPillar = 2, .Number = 1, .NumberSubPillars = 1, .Diameter = 1.0},
                     New RackPillar With {.NumberPillar = 2, .Number = 2, .NumberSubPillars = 1, .Diameter = 1.0}}
        Dim grillage As New GrillagePillar With {.NumberPillar = 2, .Number = 1}
        Dim pierAxis = AsTheFormPlaces(Pillar.getAxisPillar(objects, 2), pier)
        ' Placement fills the positions of the passed part objects. Later asserts read those
        ' positions through TopElevation and _elementBridgePoint.
        pb.PlacementMiddlePillar(pierAxis, rigel, bearings, racks, grillage, Nothing, Nothing, objects, surface, Nothing, alignment)
        ' The plan is built from the same options and parts that were placed, and it must be valid
        ' before drawing.
        Dim plan = SupportRelayoutReconciler.BuildMiddlePlan("bridge-1", 2, pier, rigel, bearings, racks, grillage, Nothing, Nothing)
        Assert.True(plan.IsValid, plan.Failure)
        ' Drawing goes into a working dictionary derived from objects and the plan, not into
        ' objects itself.
        pb.DrawingMiddlePillar(pierAxis, rigel, bearings, racks, grillage, Nothing, Nothing,
                               SupportRelayoutReconciler.CreateWorkingDictionary(objects, plan, SupportRelayoutReconciler.SupportKind.Middle),
                               surface, Nothing, Nothing, String.Empty)
        Dim failure As String = Nothing
        ' Reconcile gets the dictionary read before drawing and a fresh read after it. Its failure
        ' text becomes the assertion message.
        Assert.True(SupportRelayoutReconciler.Reconcile(root.Drawing, objects, bridge.getBridgeObjects(axis.DWGEntity), plan, SupportRelayoutReconciler.SupportKind.Middle, failure), failure)
        ' The options are stored only after reconciling, so the rebuild at the end finds the pier
        ' as it was placed.
        StoreOptions(axis, pier)

        ' The abutment (support 1): a cap, its back wall, wing walls and return wings.
        objects = bridge.getBridgeObjects(axis.DWGEntity)
        Dim nozzle As New NozzlePillar With {.NumberPillar = 1, .Number = 1}
        Dim wall As New CabinetWallPillar With {.NumberPillar = 1, .Number = 1}
        ' The wing walls and return wings come in left and right pairs, all on support 1 and
        ' numbered 1.
        Dim leftHand As New HandPillar With {.NumberPillar = 1, .Number = 1, .NumberSubPillar = 1, .SideHand = Pillar.SidePillarElement.Left}
        Dim rightHand As New HandPillar With {.NumberPillar = 1, .Number = 1, .NumberSubPillar = 1, .SideHand = Pillar.SidePillarElement.Right}
        Dim leftPostcard As New PostcardPillar With {.NumberPillar = 1, .Number = 1, .NumberSubPillar = 1, .SidePostcard = Pillar.SidePillarElement.Left}
        Dim rightPostcard As New PostcardPillar With {.NumberPillar = 1, .Number = 1, .NumberSubPillar = 1, .SidePostcard = Pillar.SidePillarElement.Right}
        Dim abutment = Pillar.getAxisPillar(objects, 1).getPillar()
        Dim abutmentAxis = AsTheFormPlaces(Pillar.getAxisPillar(objects, 1), abutment)
        ' The unused part slots of the abutment are passed as Nothing.
        pb.PlacementLastPillar(abutmentAxis, nozzle, Nothing, wall, leftHand, rightHand, leftPostcard, rightPostcard, Nothing, Nothing, Nothing, Nothing, objects, surface, Nothing, alignment)
        Dim lastPlan = SupportRelayoutReconciler.BuildLastPlan("bridge-1", 1, abutment, nozzle, Nothing, wall,
                                                               leftHand, rightHand, leftPostcard, rightPostcard, Nothing, Nothing, Nothing, Nothing)
        Assert.True(lastPlan.IsValid, lastPlan.Failure)
        pb.DrawingLastPillar(abutmentAxis, nozzle, Nothing, wall, leftHand, rightHand, leftPostcard, rightPostcard, Nothing, Nothing, Nothing, Nothing,
                             SupportRelayoutReconciler.CreateWorkingDictionary(objects, lastPlan, SupportRelayoutReconciler.SupportKind.Last),
                             surface, Nothing, Nothing, String.Empty)
        StoreOptions(axis, abutment)

        ' This fresh read now holds both supports' parts for the counts below.
        objects = bridge.getBridgeObjects(axis.DWGEntity)
        Assert.Single(objects(StructureElement.typeObject.modelRigel))
        Assert.Equal(2, objects(StructureElement.typeObject.modelRack).Count)
        ' The two bearings and two racks are the pier's. The single grillage is also the pier's,
        ' since the abutment was given none.
        Assert.Equal(2, objects(StructureElement.typeObject.modelSubFermenters).Count)
        Assert.Single(objects(StructureElement.typeObject.modelGrillage))
        Assert.Single(objects(StructureElement.typeObject.modelNozzle))
        Assert.Single(objects(StructureElement.typeObject.modelCabinetWall))
        Assert.Single(objects(StructureElement.typeObject.modelLeftHand))
        Assert.Single(objects(StructureElement.typeObject.modelRightPostcard))
        ' The pads stand the clearance under the beam ends with the default height, the rigel under them.
        Dim padTop = bearings(0).TopElevation
        Dim beamEnd = DirectCast(CalculationBeams.getAxisBeam(objects, 1, 1).DWGEntity, DwgLine).EndPoint.Z
        ' Worked number: if the beam end lies at 98.80, the pad top is at 98.75 and the rigel top
        ' centre is at 98.60. The beam of span 1, row 1 ends over support 2.
        Assert.Equal(beamEnd - 0.05, padTop, 6)
        Assert.Equal(padTop - 0.15, rigel._elementBridgePoint.CenterTopPoint.Z, 6)
        ' A round rack (section 1, diameter 1.0) stands round: a ring of that diameter around its centre on the plan, a cylinder on its foot.
        Dim rack = racks(0)._elementBridgePoint
        ' Each ring is matched by its first vertex lying within 0.6 of this rack's top centre,
        ' just over the 0.5 radius. Single fails if the other rack's ring matched as well or if no
        ' ring matched.
        Dim ring = objects(StructureElement.typeObject.counterRackTop).Select(Function(item) DirectCast(item.DWGEntity, DwgPolyline3D).ToList()).Single(Function(points) (points(0) - rack.CenterTopPoint).Length < 0.6)
        Assert.Equal(20, ring.Count)
        Assert.All(ring, Sub(point) Assert.Equal(0.5, (point - rack.CenterTopPoint).Length, 6))
        ' The body is matched by its model position coinciding with the rack's foot within 1e-6.
        Dim body = objects(StructureElement.typeObject.modelRack).Select(Function(item) DirectCast(item.DWGEntity, Topomatic.Visualization.Runtime.DwgModel3DElement)).Single(Function(model) (model.Position - rack.CenterBottomPoint).Length < 0.000001)
        ' The Brep vertices are measured from the model's own origin, so a plan length of 0.5 for
        ' each of them means a cylinder about the vertical axis through the foot.
        Assert.All(body.Element.GetBrep().Vertices, Sub(vertex) Assert.Equal(0.5, vertex.Position.Pos.Length, 6))

        ' «Пересчёт» brings every part back as placed: no grillage for the abutment, no preparation.
        Dim placed = Counts(objects)
        BridgeRebuildService.RebuildAll(root, axis, alignment, String.Empty)

        ' xUnit compares the two dictionaries by keys and values. A part type lost or newly
        ' produced by the rebuild fails the assert.
        Assert.Equal(placed, Counts(bridge.getBridgeObjects(axis.DWGEntity)))
    End Sub

    Private Shared Function Counts(objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement))) As Dictionary(Of StructureElement.typeObject, Integer)
        ' Empty lists are skipped, so a type that maps to an empty list on one side and is absent
        ' on the other still compares equal.
        Return objects.Where(Function(pair) pair.Value.Count > 0).ToDictionary(Function(pair) pair.Key, Function(pair) pair.Value.Count)
    End Function

    <Fact>
    Public Sub TheGroundChosenInThePierFormIsKeptInTheBridgeRecordAndReachesTheSupports()
        ' The host is started only once per process. The project is then made active so the form's
        ' surface list can see its terrain models.
        If ApplicationHost.Current Is Nothing Then ApplicationHost.Start(New Windows.Forms.Form())
        Dim project As New Project("Проект", Path.Combine(Path.GetTempPath(), "bridge-ground.json"))
        Dim ground = FlatSurface()
        ' The terrain model wraps the same ground instance that the final Assert.Same compares
        ' against. It is registered as "EG.dtm" and listed in the combo as "EG".
        project.Root.Add(New ProjectModel(project, "EG.dtm", "dtm", New Topomatic.Dtm.TerrainModel(ground)))
        ApplicationHost.Current.ActiveProject = project
        ' Finally clears the active project, so a later test does not see this one even when an
        ' assert fails.
        Try
            Dim root = NewBridgesModel()
            Dim axis = AddBridgeAxis(root.Drawing, 6.0, Nothing, Nothing, New Vector2D(40, 0), New Vector2D(80, 0))
            Dim bridge = axis.getBridge()
            ' The form lists the project's terrain models and keeps the pick in the bridge; placing saves the record.
            Using form As New FormCreateMiddlePillars()
                ' Find searches nested containers by control name. Single fails if the name is
                ' missing or appears twice.
                Dim combo = DirectCast(form.Controls.Find("CB_EarthSurface", True).Single(), Windows.Forms.ComboBox)
                FuncSurface.ConfigureSurfaceCombo(combo, root.Arrangement, bridge.EarthSurfaceName)
                combo.SelectedItem = combo.Items.Cast(Of BridgeConeRoadModelChoice)().Single(Function(item) item.ModelName = "EG")
                ' The bridge keeps the reference built from the selected item, not the item
                ' itself.
                bridge.EarthSurfaceName = FuncSurface.getSelectedSurfaceReference(combo)
            End Using
            axis.KeyParameter = JsonConvert.SerializeObject(bridge)
            ' The bridge is serialized into the axis record and saved. The surface must then
            ' survive this round trip to reach the supports.
            Assert.True(FuncXRecords.setXRecords(axis.DWGEntity, StructureElement.tableXRecords.PROJECT_STRUCTURES, axis, ""))

            ' The bridge is read back from the stored records, not reused from the in-memory
            ' object, so persistence is what gets checked.
            Dim stored = bridge.getBridgeObjects(axis.DWGEntity)(StructureElement.typeObject.axisBridge).Single().getBridge()
            Dim pb As New ProjectBridge With {.BridgeModel = root.Arrangement, .ActivDocument = root.Drawing}
            BridgeRotationService.ConfigureSupportSurfaces(pb, "bridge-1", stored, True)

            ' Assert.Same demands the very ground instance, not an equal copy.
            Assert.Same(ground, pb.EgSurface)
        Finally
            ApplicationHost.Current.ActiveProject = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub ThePierFormRefusesANonNumericCell()
        Using form As New FormCreateMiddlePillars()
            Dim grid = DirectCast(form.Controls.Find("DGV_Rigel", True).Single(), Windows.Forms.DataGridView)
            ' A text value is put into the numeric rigel width row, column 1.
            SupportParameterGrid.SetValue(grid, "bridge_rigel_width", 1, "широкий")

            ' Validation must throw ArgumentException and name the offending row key in ParamName.
            Dim refused = Assert.Throws(Of ArgumentException)(Sub() SupportNumericInput.ValidateGrid(grid))
            Assert.Equal("bridge_rigel_width", refused.ParamName)
        End Using
    End Sub

    <Fact>
    Public Sub ThePierFormNumbersItsRacksOneToCount()
        Using form As New FormCreateMiddlePillars()
            Dim grid = DirectCast(form.Controls.Find("DGV_Rack", True).Single(), Windows.Forms.DataGridView)
            Dim numbers As IEnumerable(Of Integer) = Nothing
            Dim errorText As String = Nothing

            ' The last column index is passed, and the form's default rack columns must read as
            ' the numbers 1 and 2.
            Assert.True(PileLayoutGridAdapter.TryReadRackNumbers(grid, grid.ColumnCount - 1, numbers, errorText), errorText)
            Assert.Equal({1, 2}, numbers)
        End Using
    End Sub

    <Fact>
    Public Sub ThePierFormsPileColumnStandsInAnIntervalSchemeAndItsModelsShippedAxisTemplateDrawsThePiles()
        ' Support 2 on a grillage with 2 × 2 piles by intervals; the form's untouched pile column, spread by
        ' «Применить к таблице» and read as the form reads it, is placed as the form places it.
        Dim alignment = StraightRoad(New Vector2D(200, 0), 200, 100)
        Dim root As MirobexBridgesModel = Nothing, pb As ProjectBridge = Nothing, objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)) = Nothing
        ' The helper fills the model, placer and objects through ByRef and returns the pier
        ' options carrying the pile layout.
        Dim pier = PierWithPileScheme(alignment, root, pb, objects)
        Dim racks = {New RackPillar With {.NumberPillar = 2, .Number = 1, .NumberSubPillars = 1, .Diameter = 1.0},
                     New RackPillar With {.NumberPillar = 2, .Number = 2, .NumberSubPillars = 1, .Diameter = 1.0}}
        Using form As New FormCreateMiddlePillars()
            Dim grid = DirectCast(form.Controls.Find("DGV_Piles", True).Single(), Windows.Forms.DataGridView)
            Dim errorText As String = Nothing
            ' TryApply spreads the pier's pile layout into the grid's columns, as the form's apply
            ' button does.
            Assert.True(PileLayoutGridAdapter.TryApply(grid, pier.PileLayout, Nothing, errorText), errorText)
            ' The private shared PileRows field is read by reflection so the piles are read with
            ' the same row definitions the form uses.
            Dim rows = DirectCast(GetType(SupportPillarFormBase).GetField("PileRows", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), SupportParameterRow())
            ' One pile is built per grid column from 1 to ColumnCount − 1, each numbered by its
            ' column.
            Dim piles = Enumerable.Range(1, grid.ColumnCount - 1).Select(Function(column)
                                                                             Dim pile As New PilePillar With {.NumberPillar = 2, .Number = column, .NumberSubPillars = 1}
                                                                             SupportParameterGrid.ReadInto(grid, column, rows, pile)
                                                                             Return pile
                                                                         End Function).ToArray()
            ' The cloned axis carries the pier options with their pile layout into placement.
            Dim pierAxis = SupportFormState.CloneElementForCalculation(Pillar.getAxisPillar(objects, 2), JsonConvert.SerializeObject(pier))
            pb.PlacementMiddlePillar(pierAxis, New RigelPillar With {.NumberPillar = 2, .Number = 1, .Width = 1.6}, Nothing, racks,
                                     New GrillagePillar With {.NumberPillar = 2, .Number = 1}, Nothing, piles, objects, FlatSurface(), Nothing, alignment)

            ' The preview takes the axis template of the model the form offers from the utility folder the build ships.
            Dim models = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MirobexToolsUtility", "TopomaticRobur", "DesignBridge", "Models")
            Dim model = DirectCast(form.Controls.Find("CB_ModelPile", True).Single(), Windows.Forms.ComboBox).Text
            ' The template is resolved from the pile layout, the model name shown in the combo,
            ' and that folder.
            Dim template = PileTemplateResolver.Resolve(pier.PileLayout, model, models, Nothing)
            ' A 2 × 2 scheme must yield four piles, one per grid column.
            Assert.Equal(4, piles.Length)
            For Each pile In piles
                ' Each preview is disposed after it is checked.
                Using preview = PileModel.CreatePreviewModel(pile, template, pier.PileLayout)
                    Dim element = Assert.IsType(Of Topomatic.Visualization.Constructions.ConstructedModel3dElement)(preview.Element)
                    ' The tagged pile length property must read 12.0.
                    Assert.Equal(12.0, CDbl(element.GetProperties().Single(Function(item) item.Tag = "bridge_piles_length").Value), 6)
                    ' The strict world geometry must produce at least one triangle, so the
                    ' template really draws a body.
                    Assert.NotEmpty(BridgeSectionBuilder.GetWorldGeometryStrict(preview, preview.Position, True, True).Triangles)
                End Using
            Next
        End Using
    End Sub

    <Fact>
    Public Sub APierSchemeWithASmallPileTopElevationIsSavedLoadedAndShownAgain()
        ' Piles by intervals, one pile on each axis, their top at 0.00005 m.
        Dim layout As New PileLayoutDefinition() With {
            .Mode = PileLayoutMode.ByIntervals, .FixedTopElevationM = 0.00005,
            .AlongAxis = New PileLayoutAxisDefinition() With {.Mode = PileLayoutAxisMode.Single},
            .AcrossAxis = New PileLayoutAxisDefinition() With {.Mode = PileLayoutAxisMode.Single}}
        ' A GUID in "N" format keeps the temporary file name unique between runs.
        Dim file = Path.Combine(Path.GetTempPath(), "pier-scheme-" & Guid.NewGuid().ToString("N") & ".xml")
        Try
            Using tabs As New Windows.Forms.Panel(), editor As New PileLayoutEditorControl("Насадка")
                SupportSchemeFile.Save(file, tabs, layout)
                ' The scheme is loaded through the same tabs panel it was saved with.
                editor.LoadDefinition(SupportSchemeFile.Load(file, tabs))

                ' FixedTopElevationM is nullable; .Value throws if loading lost it.
                Assert.Equal(0.00005, editor.CaptureDefinition().FixedTopElevationM.Value)
            End Using
        Finally
            ' The file is deleted even when the assert fails.
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub AnAbutmentTakesTheCapWidthAndWingLengthItsFormReads()
        Dim root = NewBridgesModel()
        Dim alignment = StraightRoad(New Vector2D(200, 0), 200, 100)
        Dim axis = AddBridgeAxis(root.Drawing, 6.0, Nothing, Nothing, New Vector2D(40, 0), New Vector2D(80, 0))
        Dim pb = PlaceBeams(root, axis, alignment, FlatSurface(), False)
        Dim objects = axis.getBridge().getBridgeObjects(axis.DWGEntity)
        Dim nozzle As New NozzlePillar With {.NumberPillar = 1, .Number = 1}
        Dim leftHand As New HandPillar With {.NumberPillar = 1, .Number = 1, .NumberSubPillar = 1, .SideHand = Pillar.SidePillarElement.Left}
        Using form As New FormCreateLastPillars()
            ' The cells as the user changes them, read into the parts as the form reads them.
            Dim capGrid = DirectCast(form.Controls.Find("DGV_Nozzle", True).Single(), Windows.Forms.DataGridView)
            Dim wingGrid = DirectCast(form.Controls.Find("DGV_LeftHand", True).Single(), Windows.Forms.DataGridView)
            ' The new values go into column 1 of each grid, the only cap and the only left wing.
            SupportParameterGrid.SetValue(capGrid, "bridge_nozzle_width", 1, 2.2)
            SupportParameterGrid.SetValue(wingGrid, "bridge_lefthand_length", 1, 4.5)
            Dim flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static
            ' NozzleRows is a private shared field, while HandRows is a private shared method that
            ' takes the side "left". Both are reached by reflection.
            SupportParameterGrid.ReadInto(capGrid, 1, DirectCast(GetType(FormCreateLastPillars).GetField("NozzleRows", flags).GetValue(Nothing), SupportParameterRow()), nozzle)
            SupportParameterGrid.ReadInto(wingGrid, 1, DirectCast(GetType(FormCreateLastPillars).GetMethod("HandRows", flags).Invoke(Nothing, {"left"}), SupportParameterRow()), leftHand)
        End Using
        ' This abutment is placed from the stored axis record directly, not from a clone.
        pb.PlacementLastPillar(Pillar.getAxisPillar(objects, 1), nozzle, Nothing, New CabinetWallPillar With {.NumberPillar = 1, .Number = 1}, leftHand, Nothing,
                               Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, objects, FlatSurface(), Nothing, alignment)

        ' The cap width is measured as the distance between its points leftPt1 and rightPt1, and
        ' it must equal the 2.2 typed into the cell.
        Assert.Equal(2.2, (nozzle.getPointByCode("leftPt1") - nozzle.getPointByCode("rightPt1")).Length, 6)
        ' The wing length is the distance from leftPt1 to leftPt2, and it must equal 4.5.
        Assert.Equal(4.5, (leftHand.getPointByCode("leftPt1") - leftHand.getPointByCode("leftPt2")).Length, 6)
    End Sub

    <Fact>
    Public Sub APiersCustomRackIsDrawnWithItsOwnOutlineAndBody()
        ' Support 2 with one rack of the rack designer's octagon (1.1 × 0.9), as the pier form hands it from the library.
        Dim alignment = StraightRoad(New Vector2D(200, 0), 200, 100)
        Dim root As MirobexBridgesModel = Nothing, pb As ProjectBridge = Nothing, objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)) = Nothing
        ' Only the ByRef outputs are used; the returned pier options are ignored.
        PierWithPileScheme(alignment, root, pb, objects)
        Dim rigel As New RigelPillar With {.NumberPillar = 2, .Number = 1, .Width = 1.6}
        Dim rack As New RackPillar With {.NumberPillar = 2, .Number = 1, .NumberSubPillars = 1, .RackType = RackPillar.TypeRack.Custom,
                                         .CustomGeometry = BridgeCustomRackGeometry.CreatePreset(BridgeCustomRackPreset.Octagon, 1.1, 0.9, 5.0)}
        Dim pierAxis = Pillar.getAxisPillar(objects, 2)
        pb.PlacementMiddlePillar(pierAxis, rigel, Nothing, {rack}, Nothing, Nothing, Nothing, objects, FlatSurface(), Nothing, alignment)
        ' Here drawing writes straight into objects, with no reconcile step.
        pb.DrawingMiddlePillar(pierAxis, rigel, Nothing, {rack}, Nothing, Nothing, Nothing, objects, FlatSurface(), Nothing, Nothing, String.Empty)

        ' Its plan outline is the octagon's top ring, its body the octagon's solid: 1.1 along X, 0.9 along Y.
        Dim bridgeAxis = objects(StructureElement.typeObject.axisBridge).Single()
        objects = bridgeAxis.getBridge().getBridgeObjects(bridgeAxis.DWGEntity)
        Dim outline = DirectCast(objects(StructureElement.typeObject.counterRackTop).Single().DWGEntity, DwgPolyline3D).ToList()
        ' The expected ring is built from the rack's own bottom and top centres. Comparing by
        ' index means the vertex order and start point must match too, not just the shape.
        Dim ring = BridgeCustomRackGeometry.EndRing(rack.CustomGeometry, rack._elementBridgePoint.CenterBottomPoint, rack._elementBridgePoint.CenterTopPoint, 0.0, True)
        Assert.Equal(8, outline.Count)
        Assert.All(Enumerable.Range(0, 8), Sub(index) Assert.True((outline(index) - ring(index)).Length < 0.000001))
        Dim model = DirectCast(objects(StructureElement.typeObject.modelRack).Single().DWGEntity, Topomatic.Visualization.Runtime.DwgModel3DElement)
        Dim body = model.Element.GetBrep().Vertices.Select(Function(vertex) vertex.Position).ToList()
        ' The body's extents must be 1.1 along X and 0.9 along Y.
        Assert.Equal(1.1, body.Max(Function(point) point.X) - body.Min(Function(point) point.X), 6)
        Assert.Equal(0.9, body.Max(Function(point) point.Y) - body.Min(Function(point) point.Y), 6)
    End Sub

    <Fact>
    Public Sub ThePierFormsFrontViewDrawsTheRigelAcrossItsPane()
        ' The 10.2 m rigel of support 2, captured and cut as the form's preview does, drawn in the form's «Вид спереди» pane:
        ' a pane cut to a fifth of the window leaves the section's caption no room and the fit shrinks the rigel to a stub.
        Dim alignment = StraightRoad(New Vector2D(200, 0), 200, 100)
        Dim root = NewBridgesModel()
        Dim axis = AddBridgeAxis(root.Drawing, 6.0, Nothing, Nothing, New Vector2D(40, 0), New Vector2D(80, 0))
        Dim pb = PlaceBeams(root, axis, alignment, FlatSurface(), False)
        Dim objects = axis.getBridge().getBridgeObjects(axis.DWGEntity)
        Dim rigel As New RigelPillar With {.NumberPillar = 2, .Number = 1, .Width = 1.6}
        pb.PlacementMiddlePillar(Pillar.getAxisPillar(objects, 2), rigel, Nothing, Nothing, Nothing, Nothing, Nothing, objects, FlatSurface(), Nothing, alignment)
        ' The cap ends come from the rigel's placed axis points and frame the capture and the cut.
        Dim capStart = rigel._elementBridgePoint.StartAxisPoint, capEnd = rigel._elementBridgePoint.EndAxisPoint
        Dim source = SupportFrontCaptureBuilder.BuildMiddle(New DrawingCore.SupportScope("bridge-1", "support-2"), 1, SupportFrontCaptureBuilder.CreateFrame(New DwgLine() With {.StartPoint = capStart, .EndPoint = capEnd}), rigel, Nothing, Nothing, Nothing, Nothing)
        ' The snapshot's front view is what the form's front pane draws.
        Dim front = SupportSectionPreviewState.Create(source, capStart.Pos, capEnd.Pos, Nothing, Nothing).Snapshot(Nothing).Front
        Using form As New FormCreateMiddlePillars()
            ' The panel of the preview tabs as the window lays it out; the front pane fills it.
            Dim pane = DirectCast(form.Controls.Find("TC_Preview", True).Single(), Windows.Forms.TabControl).Parent
            Using image As New System.Drawing.Bitmap(pane.Width, pane.Height)
                Using graphics = System.Drawing.Graphics.FromImage(image)
                    ' Drawing at scale 1.0 with no offset into a bitmap the size of the pane
                    ' mirrors what the window shows.
                    front.Draw(graphics, New System.Drawing.Rectangle(0, 0, pane.Width, pane.Height), 1.0, System.Drawing.PointF.Empty)
                End Using
                ' Only pixels of exactly this outline colour count as rigel.
                Dim outline = System.Drawing.Color.FromArgb(31, 41, 55).ToArgb()
                ' These are the x positions of pixel columns holding at least one outline pixel.
                ' If none exist, First at the next step throws.
                Dim columns = Enumerable.Range(0, image.Width).Where(Function(x) Enumerable.Range(0, image.Height).Any(Function(y) image.GetPixel(x, y).ToArgb() = outline)).ToArray()
                ' The outline must span more than a third of the form's width. The message reports
                ' the drawn width and the pane width.
                Assert.True(columns.Last() - columns.First() > form.Width / 3, "rigel drawn " & (columns.Last() - columns.First()) & " px wide in a " & image.Width & " px pane")
            End Using
        End Using
    End Sub

End Class
