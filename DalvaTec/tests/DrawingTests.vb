Imports System.IO
Imports System.Windows.Forms
Imports DalvaTec.DrawingCore
Imports DalvaTec.RopExample1
Imports Topomatic.Alg
Imports Topomatic.Cad.Foundation
Imports Topomatic.Cad.View
Imports Topomatic.Dwg.Entities

''' <summary>
''' The drawing menu, the standard bridge sheets, the projection lab and the
''' working-drawing book, the cube and section labs with their style, and the bridge cross-section
''' window with its DWG export, each through the code its command or window runs.
''' </summary>
<Collection("Bridges model")>
Public Class DrawingTests

    ''' <summary>
    ''' A bridges model over a straight road (x = station, red profile at 100 m) with its axis
    ''' between stations 40 and 80 and two spans of two rows of the first stock beam.
    ''' </summary>
    Private Shared Function NewBridgeWithBeams(ByRef alignment As Alignment) As MirobexBridgesModel
        ' The alignment is handed back through ByRef, so callers get the same road the beams were
        ' placed on, and NewContext needs it for the section context.
        alignment = StraightRoad(New Vector2D(200, 0), 200, 100)
        Dim root = NewBridgesModel()
        Dim axis = AddBridgeAxis(root.Drawing, 6.0, Nothing, TwoRows(), New Vector2D(40, 0), New Vector2D(80, 0))
        PlaceBeams(root, axis, alignment, FlatSurface(), False)
        Return root
    End Function

    ''' <summary>The section context of the bridge as the resolver fills it for the chosen record.</summary>
    Private Shared Function NewContext(root As MirobexBridgesModel, alignment As Alignment) As BridgeSectionContext
        ' The index is built from the entities of every block, and the record is looked up by the
        ' group name of "bridge-1".
        Dim index = BridgeTaggedEntityIndex.Build(root.Drawing.Blocks.SelectMany(Function(block) block.Entities))
        Dim context As New BridgeSectionContext With {.Arrangement = root.Arrangement, .Drawing = root.Drawing, .Alignment = alignment,
                                                      .Record = index(BridgeDrawingGroupManager.GetGroupName("bridge-1")), .TrackedBridgeId = "bridge-1"}
        ' Entities of the record whose structure data can't be read are skipped. The rest are
        ' grouped by element name, and a name seen again adds to the list it already has.
        For Each entity As DwgEntity In context.Record.Entities
            Dim element As StructureElement = Nothing
            If Not BridgeTaggedEntityIndex.TryReadStructureData(entity, element) Then Continue For
            If Not context.StructureData.ContainsKey(element.Name) Then context.StructureData.Add(element.Name, New List(Of StructureElement)())
            context.StructureData(element.Name).Add(element)
        Next
        Return context
    End Function

    <Fact>
    Public Sub DrawingMenuItemsCallTheirDrawingLabAndProjectionKindsAndTheRegistryClosesOnlyItsMenu()
        Dim calls As New List(Of String)()
        ' Each callback records its own token, so the order of the list shows which item ran which
        ' action.
        Using menu = BridgeDrawingMenu.CreateWithProjection(Sub(kind) calls.Add(kind.ToString()), Sub() calls.Add("cube"),
                                                            Sub() calls.Add("support"), Sub(kind) calls.Add("projection " & kind.ToString()))
            For Each item In menu.Items.OfType(Of ToolStripMenuItem)()
                ' Only top-level items with no submenu are clicked themselves; an item with a
                ' submenu is reached through its submenu items alone.
                If item.DropDownItems.Count = 0 Then item.PerformClick()
                For Each subItem In item.DropDownItems.OfType(Of ToolStripMenuItem)()
                    subItem.PerformClick()
                Next
            Next
            ' The expected order follows the menu: the three drawing kinds, then the cube and
            ' support labs, then the two projection kinds.
            Assert.Equal({"Plan", "General", "DeckCrossSection", "cube", "support", "projection BridgePlan", "projection ElementOrthographic"}, calls.ToArray())

            BridgeVoiceWindowRegistry.SetDrawingMenu(menu)
            menu.Show(New System.Drawing.Point(10, 10))
            Using older As New ContextMenuStrip()
                ' Clearing with a strip that isn't the registered one leaves the registered menu
                ' in place, so the close below still finds it.
                BridgeVoiceWindowRegistry.ClearDrawingMenu(older)
            End Using
            ' CloseDrawingMenu returns True when it hides a registered menu that is showing.
            Assert.True(BridgeVoiceWindowRegistry.CloseDrawingMenu())
            Assert.False(menu.Visible)
            BridgeVoiceWindowRegistry.ClearDrawingMenu(menu)
            ' Once the menu itself has been cleared, there is nothing to close and the call
            ' returns False.
            Assert.False(BridgeVoiceWindowRegistry.CloseDrawingMenu())
        End Using
    End Sub

    <Fact>
    Public Sub PlanSheetClonesTheBridgePlanOntoAFramedSheetOfTheChosenFormat()
        Dim alignment As Alignment = Nothing
        Dim root = NewBridgeWithBeams(alignment)
        Dim context = NewContext(root, alignment)
        ' Station 60 lies inside the axis, which runs from station 40 to 80.
        Dim options As New BridgeDrawingOptions With {.SheetName = "A3", .SheetWidth = 420, .SheetHeight = 297, .Landscape = True, .AutomaticScale = True, .ScaleDenominator = 100, .Station = 60}

        Using sheet = BridgeDrawingBuilder.Build(context, BridgeDrawingKind.Plan, options, New BuildOperationContext("Чертёж моста", "Проверьте исходные данные моста.", "Построение чертежа"))
            Dim entities = sheet.ActiveSpace.Entities.ToList()
            Assert.Contains(entities, Function(entity) entity.Layer IsNot Nothing AndAlso entity.Layer.Name = "ИССО-Ч_Оформление")
            Assert.Contains(entities, Function(entity) TypeOf entity Is DwgText AndAlso CType(entity, DwgText).Content.StartsWith("План моста  М 1:"))
            ' The frame is the A3 landscape sheet inset by 5 mm.
            Dim frames = entities.OfType(Of DwgPolyline)().Where(Function(polyline) polyline.Layer.Name = "ИССО-Ч_Оформление").Select(Function(polyline) polyline.Bounds).ToList()
            ' A frame inset by 5 mm has its corners at (5, 5) and (420 − 5, 297 − 5) = (415, 292),
            ' checked to within 0.001.
            Assert.Contains(frames, Function(frame) Math.Abs(frame.Min.X - 5) < 0.001 AndAlso Math.Abs(frame.Max.X - 415) < 0.001 AndAlso
                                                      Math.Abs(frame.Min.Y - 5) < 0.001 AndAlso Math.Abs(frame.Max.Y - 292) < 0.001)
            ' The plan's beam contours are cloned onto the sheet.
            Assert.True(entities.OfType(Of DwgPolyline)().Count(Function(polyline) polyline.Layer.Name <> "ИССО-Ч_Оформление") >= 4)
        End Using
        ' Outside the bridge's stations the cross-section is refused.
        options.Station = 120
        ' The options object is reused with only the station moved to 120, past the axis end at
        ' 80. This Build call also passes no operation context.
        Assert.ThrowsAny(Of Exception)(Function() BridgeDrawingBuilder.Build(context, BridgeDrawingKind.DeckCrossSection, options))
    End Sub

    <Fact>
    Public Sub SectionAcrossTheFirstSpanCutsBothBeamRowsAndIsExportedAsAWellFormedDxf()
        Dim alignment As Alignment = Nothing
        Dim root = NewBridgeWithBeams(alignment)
        Dim context = NewContext(root, alignment)
        ' Station 50 lies between the axis ends at 40 and 80. The result owns its drawing and is
        ' disposed in the outer Finally, even when an assertion fails.
        Dim result = BridgeSectionBuilder.Build(New BridgeSectionDefinition(context, 50.0, New Vector2D(50, 0), New Vector2D(1, 0), 0.0, 11.0, "По пикету", 1))
        Try
            ' No source element may have failed while the section was being built.
            Assert.Empty(result.FailedSourceKeys)
            ' Only the two rows of span 1 lie under station 50; span 2 is registered but not drawn.
            Dim drawnBeams = result.EntitySources.Values.Where(Function(source) source.Data IsNot Nothing AndAlso source.Data.Name = StructureElement.typeObject.modelBeam).
                Select(Function(source) source.Key).Distinct().OrderBy(Function(key) key).ToList()
            ' The keys are sorted before comparing and differ only in the last part, the row, so
            ' the expected order is row 1 then row 2.
            Assert.Equal({"bridge-1|beami|beam|1|1", "bridge-1|beami|beam|1|2"}, drawnBeams.ToArray())

            ' The file gets a .dwg name, yet it is read back below as text lines of group codes
            ' and values.
            Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "section-" & Guid.NewGuid().ToString("N") & ".dwg")
            Try
                Topomatic.Acax.Export.DrawingExportProvider.GetProvider("DWG").SaveToFile(path, result.Drawing)
                Dim lines = File.ReadAllLines(path)
                ' Group codes and values alternate, the sections close, and the file ends with EOF.
                Assert.Equal(0, lines.Length Mod 2)
                ' Every even-indexed line must parse as an integer group code, and the line itself
                ' is the failure message.
                For index = 0 To lines.Length - 1 Step 2
                    Assert.True(Integer.TryParse(lines(index).Trim(), Nothing), lines(index))
                Next
                Assert.Equal("EOF", lines(lines.Length - 1))
                Assert.Equal(lines.Count(Function(line) line = "SECTION"), lines.Count(Function(line) line = "ENDSEC"))
                ' The section must hold at least two POLYLINE entities.
                Assert.True(lines.Count(Function(line) line = "POLYLINE") >= 2)
            Finally
                File.Delete(path)
            End Try
        Finally
            result.Dispose()
        End Try
    End Sub

    ''' <summary>The projection source over the plan view that shows the bridges model, as the drawing menu opens it.</summary>
    Private Shared Function NewProjectionSource(root As MirobexBridgesModel, view As CadView) As BridgeProjectionSourceAdapter
        ' The resolver is attached to the view before the adapter is built, and the adapter is
        ' given only the view.
        BridgePlanContextResolver.Attach(view, root)
        Return New BridgeProjectionSourceAdapter(view)
    End Function

    ''' <summary>The lab's «Применить выбор» for the plan of all models of the bridge.</summary>
    Private Shared Function NewPlanSession(source As IProjectionDrawingSource) As ProjectionDrawingSession
        ' Single needs the source to list exactly one bridge.
        Dim scope = source.GetBridges().Single().Scope
        ' An empty reference list with ProjectionSelectionMode.All captures the plan of everything
        ' in the bridge's scope.
        Dim capture = source.Capture(scope, Nothing, ProjectionDrawingKind.BridgePlan, Array.Empty(Of SourceElementReference)())
        Return New ProjectionDrawingSession(capture, ProjectionDrawingKind.BridgePlan, ProjectionSelectionMode.All,
                                            Array.Empty(Of SourceElementReference)(), CubeDrawingStyle.CreateDefault())
    End Function

    <Fact>
    Public Sub ProjectionLabListsTheBridgeAndItsBeamsAndKeepsThePlanSettingsInAnIbdrawing()
        Dim alignment As Alignment = Nothing
        Dim root = NewBridgeWithBeams(alignment)
        Using view As New CadView()
            Using source = NewProjectionSource(root, view)
                Dim bridge = source.GetBridges().Single()
                ' Four entries fall in the beam group, matching two spans of two beam rows each.
                Assert.Equal(4, source.GetElements(bridge.Scope).Where(Function(item) item.GroupCaption = "Балки и омоноличивание").Count())
                Dim session = NewPlanSession(source)
                Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "plan-" & Guid.NewGuid().ToString("N") & ".ibdrawing")
                Try
                    ' The settings are saved, loaded back and compared semantically, and the
                    ' reloaded scope must match the bridge's scope.
                    WorkingDrawingFileStore.Save(path, session.CaptureSettings())
                    Dim reopened = WorkingDrawingFileStore.Load(path)
                    Assert.True(reopened.SemanticallyEquals(session.CaptureSettings()))
                    Assert.True(reopened.Scope.Matches(bridge.Scope))
                Finally
                    File.Delete(path)
                End Try
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ProjectionLabExportsTheFittedPlanSheetAsAnSvgOfThePageSize()
        Dim alignment As Alignment = Nothing
        Dim root = NewBridgeWithBeams(alignment)
        Using view As New CadView()
            Dim session = NewPlanSession(NewProjectionSource(root, view))
            ' A new bridge plan shows its axes, the bearing axes with their labels among them.
            session.SetPlanAnnotationOptions(ProjectionPlanAnnotationOptions.DefaultNewBridgePlan)
            Using renderer As New ProjectionSheetRenderer()
                ' «Применить выбор» fits the format, builds the sheet, and «Экспорт SVG…» writes it.
                Dim fitted = renderer.CreateAutoSizedSettings(session, New SheetRenderSpec(SheetPageFormat.LegacyA3Landscape, SheetTitleProfile.Legacy, 1, 1, Nothing))
                session.ApplySettings(fitted.Settings)
                Using result = renderer.Build(session, New SheetRenderSpec(fitted.PageFormat, SheetTitleProfile.Legacy, 1, 1, Nothing))
                    Assert.Contains(result.Document.TextPaths, Function(text) text.Text = "Ось опирания балок")
                    Assert.Empty(result.Document.Warnings)
                    Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "plan-" & Guid.NewGuid().ToString("N") & ".svg")
                    Try
                        renderer.ExportSvg(path, session, result)
                        Dim svg = XDocument.Load(path).Root
                        ' The root width is the fitted format's width in millimetres, written with
                        ' the invariant culture and the suffix "mm".
                        Assert.Equal(fitted.PageFormat.WidthMm.ToString(Globalization.CultureInfo.InvariantCulture) & "mm", svg.Attribute("width").Value)
                        ' More than 100 path elements are expected anywhere in the document.
                        Assert.True(svg.Descendants().Count(Function(item) item.Name.LocalName = "path") > 100)
                    Finally
                        File.Delete(path)
                    End Try
                End Using
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub APierPlacedWithAPileSchemeHasItsPileChainsOnThePlanSheet()
        ' Support 2 with racks on a grillage and 2 × 2 piles by intervals from the grillage's edges, placed as its form does it.
        Dim alignment = StraightRoad(New Vector2D(200, 0), 200, 100)
        ' PierWithPileScheme fills root, pb and objects through ByRef, and the alignment is
        ' created here rather than by NewBridgeWithBeams.
        Dim root As MirobexBridgesModel = Nothing, pb As ProjectBridge = Nothing, objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)) = Nothing
        Dim pier = PierWithPileScheme(alignment, root, pb, objects)
        Dim rigel As New RigelPillar With {.NumberPillar = 2, .Number = 1, .Width = 1.6}
        Dim racks = {New RackPillar With {.NumberPillar = 2, .Number = 1, .NumberSubPillars = 1, .Diameter = 1.0},
                     New RackPillar With {.NumberPillar = 2, .Number = 2, .NumberSubPillars = 1, .Diameter = 1.0}}
        Dim grillage As New GrillagePillar With {.NumberPillar = 2, .Number = 1}
        ' The query yields four piles on support 2 in the order (1,1), (1,2), (2,1), (2,2) of row
        ' and column, all with the same size and angles.
        Dim piles = (From row In {1, 2} From column In {1, 2} Select New PilePillar With {.NumberPillar = 2, .NumberSubPillars = 1, .NumberRow = row,
                     .NumberColumn = column, .Height = 12.0, .Diameter = 1.2, .TopSeal = 0.1, .AngleX = 90.0, .AngleY = 90.0}).ToArray()
        ' The support's axis is cloned with the pier serialized to JSON, and the clone is used in
        ' place of the original axis.
        Dim pierAxis = SupportFormState.CloneElementForCalculation(Pillar.getAxisPillar(objects, 2), Newtonsoft.Json.JsonConvert.SerializeObject(pier))
        ' Placement comes first. Next the relayout plan is built and checked, and only then is the
        ' support drawn.
        pb.PlacementMiddlePillar(pierAxis, rigel, Nothing, racks, grillage, Nothing, piles, objects, FlatSurface(), Nothing, alignment)
        Dim plan = SupportRelayoutReconciler.BuildMiddlePlan("bridge-1", 2, pier, rigel, Nothing, racks, grillage, Nothing, piles)
        Assert.True(plan.IsValid, plan.Failure)
        ' The support is drawn into a working dictionary built from the objects and the checked
        ' plan.
        pb.DrawingMiddlePillar(pierAxis, rigel, Nothing, racks, grillage, Nothing, piles,
                               SupportRelayoutReconciler.CreateWorkingDictionary(objects, plan, SupportRelayoutReconciler.SupportKind.Middle),
                               FlatSurface(), Nothing, Nothing, String.Empty)

        Using view As New CadView()
            Dim session = NewPlanSession(NewProjectionSource(root, view))
            session.SetPlanAnnotationOptions(ProjectionPlanAnnotationOptions.DefaultNewBridgePlan)
            Using renderer As New ProjectionSheetRenderer()
                Dim fitted = renderer.CreateAutoSizedSettings(session, New SheetRenderSpec(SheetPageFormat.LegacyA3Landscape, SheetTitleProfile.Legacy, 1, 1, Nothing))
                session.ApplySettings(fitted.Settings)
                Using result = renderer.Build(session, New SheetRenderSpec(fitted.PageFormat, SheetTitleProfile.Legacy, 1, 1, Nothing))
                    ' Along the support 1 m from the grillage's end, 2 m, 1.5 m to the other end; across 0.75, 1.5, 0.75 m.
                    Assert.Equal({"1000", "2000", "1500", "750", "1500", "750"},
                                 result.Document.TextPaths.Where(Function(text) If(text.DimensionId, "").StartsWith("pile-chain:")).Select(Function(text) text.Text).ToArray())
                    ' The chains stand among the piles, inside the plan, where the sheet check lets them.
                    Assert.DoesNotContain(result.Document.Warnings, Function(warning) warning.Contains("перекрывает вид"))
                End Using
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub WorkingDrawingBookOfThePlanIsExportedAsADxfWithThePageInPaperSpace()
        Dim alignment As Alignment = Nothing
        Dim root = NewBridgeWithBeams(alignment)
        Using view As New CadView()
            Dim settings = NewPlanSession(NewProjectionSource(root, view)).CaptureSettings()
            ' The book gets a second projection source over the same view and is seeded from the
            ' captured plan settings.
            Using book As New WorkingDrawingBookSession(NewProjectionSource(root, view), WorkingDrawingBookForm.CreateSeedDefinition(settings))
                ' RefreshAll runs before CanExport is read.
                book.RefreshAll()
                Assert.True(book.CanExport)
                Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "book-" & Guid.NewGuid().ToString("N") & ".dxf")
                Try
                    ' The snapshot is disposed as soon as the export has written it.
                    Using snapshot = book.CaptureExportSnapshot()
                        WorkingDrawingDxfExporter.Export(path, snapshot)
                    End Using
                    Dim lines = File.ReadAllLines(path)
                    Assert.Equal(0, lines.Length Mod 2)
                    Assert.Equal("EOF", lines(lines.Length - 1))
                    ' Every entity of the sheet is written to paper space (group 67 = 1).
                    Dim entityCount = 0
                    Dim paperSpaceCount = 0
                    Dim inEntities = False
                    ' Stepping by two up to Length − 2 keeps index + 1 a valid value line for each
                    ' code.
                    For index = 0 To lines.Length - 2 Step 2
                        Dim code = Integer.Parse(lines(index).Trim())
                        Dim value = lines(index + 1)
                        ' A group 2 ENTITIES value opens the counting region, and the next code 0
                        ' ENDSEC closes it.
                        If code = 2 AndAlso value = "ENTITIES" Then inEntities = True
                        If code = 0 AndAlso value = "ENDSEC" Then inEntities = False
                        ' Each code 0 record is counted as an entity except VERTEX and SEQEND,
                        ' which belong to a polyline and don't count on their own.
                        If inEntities AndAlso code = 0 AndAlso value <> "VERTEX" AndAlso value <> "SEQEND" Then entityCount += 1
                        If inEntities AndAlso code = 67 AndAlso value.Trim() = "1" Then paperSpaceCount += 1
                    Next
                    Assert.True(entityCount > 100)
                    ' At least one group 67 value of 1 must be found for each counted entity.
                    Assert.True(paperSpaceCount >= entityCount)
                Finally
                    File.Delete(path)
                End Try
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub WorkingDrawingBookOfThePlanIsExportedAsAPdfMarkedAsBinary()
        Dim alignment As Alignment = Nothing
        Dim root = NewBridgeWithBeams(alignment)
        Using view As New CadView()
            Dim settings = NewPlanSession(NewProjectionSource(root, view)).CaptureSettings()
            Using book As New WorkingDrawingBookSession(NewProjectionSource(root, view), WorkingDrawingBookForm.CreateSeedDefinition(settings))
                book.RefreshAll()
                Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "book-" & Guid.NewGuid().ToString("N") & ".pdf")
                Try
                    Using snapshot = book.CaptureExportSnapshot()
                        WorkingDrawingPdfExporter.Export(path, snapshot)
                    End Using
                    ' The header's comment line holds four bytes above 127, so readers take the file as binary.
                    Dim header = File.ReadAllBytes(path).Take(15).ToArray()
                    Assert.Equal(New Byte() {&H25, &H50, &H44, &H46, &H2D, &H31, &H2E, &H34, &HA, &H25, &HE2, &HE3, &HCF, &HD3, &HA}, header)
                Finally
                    File.Delete(path)
                End Try
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub BeamRowSheetOfTheChosenBeamsDimensionsEachBeamAndTheGapOnTheCrossSection()
        Dim alignment As Alignment = Nothing
        Dim root = NewBridgeWithBeams(alignment)
        Using view As New CadView()
            Dim source = NewProjectionSource(root, view)
            Dim scope = source.GetBridges().Single().Scope
            ' The selection is every reference in the beam group, which the session below uses as
            ' its selected elements.
            Dim beams = source.GetElements(scope).Where(Function(item) item.GroupCaption = "Балки и омоноличивание").Select(Function(item) item.Reference).ToArray()
            Dim session As New ProjectionDrawingSession(source.Capture(scope, Nothing, ProjectionDrawingKind.ElementOrthographic, beams), ProjectionDrawingKind.ElementOrthographic,
                                                        ProjectionSelectionMode.Selected, beams, CubeDrawingStyle.CreateDefault())
            Using renderer As New ProjectionSheetRenderer()
                ' Two or more beams get the plan, the section along row 1 and the cross-section, fitted to a format.
                Dim spec As New SheetRenderSpec(SheetPageFormat.LegacyA3Landscape, SheetTitleProfile.Legacy, 1, 1, Nothing)
                ' The beam-row and section settings for row 1 are applied before fitting, so the
                ' fitted format has room for every view they add.
                session.ApplySettings(renderer.CreateBeamRowAndSectionsSettings(session, 1, spec))
                Dim fitted = renderer.CreateAutoSizedSettings(session, spec)
                session.ApplySettings(fitted.Settings)
                Using result = renderer.Build(session, New SheetRenderSpec(fitted.PageFormat, SheetTitleProfile.Legacy, 1, 1, Nothing))
                    ' The cross-section cuts the two 1.8 m beams of span 1, 0.2 m apart: each beam's width and the gap between them.
                    Assert.Equal({"1800", "200", "1800"},
                                 result.Document.TextPaths.Where(Function(text) If(text.DimensionId, "").StartsWith("section-left-component-")).Select(Function(text) text.Text).ToArray())
                End Using
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub CubeSheetWithMovedDimensionAndAppliedStyleComesBackFromItsIbsheetAndIbstyleFiles()
        Dim session As New CubeDrawingSession(New CuboidModel(1.0, 0.8, 1.2))
        session.SetScales(20, 25)
        ' The width dimension is moved by (5, −3) on paper, and only its X is checked after
        ' reloading.
        session.SetDimensionOffset(CubeDimensionIds.Width, New PaperPoint2(5, -3))
        Dim style As New CubeDrawingStyle(name:="Тест", visibleLineWidthMm:=0.7, dimensionTextHeightMm:=5.0)
        session.SetStyle(style)
        Dim sheetPath = Path.Combine(Path.GetTempPath(), "cube-" & Guid.NewGuid().ToString("N") & ".ibsheet")
        ' The style file shares the sheet file's name with an .ibstyle extension, and the Finally
        ' block deletes both.
        Dim stylePath = Path.ChangeExtension(sheetPath, ".ibstyle")
        Try
            CubeDrawingFileStore.Save(sheetPath, session.CaptureSnapshot())
            CubeDrawingFileStore.SaveStyle(stylePath, style)

            Dim reopened As New CubeDrawingSession(CubeDrawingFileStore.Load(sheetPath))
            Assert.True(reopened.CaptureSnapshot().SemanticallyEquals(session.CaptureSnapshot()))
            Assert.Equal(5.0, reopened.GetDimensionOffset(CubeDimensionIds.Width).X)
            ' The depth dimension must read 1200, the cuboid's 1.2 in millimetres, to six decimal
            ' places.
            Assert.Equal(1200.0, reopened.GetDimensionValue(CubeDimensionIds.Depth), 6)
            Assert.True(CubeDrawingFileStore.LoadStyle(stylePath).SemanticallyEquals(style))
        Finally
            File.Delete(sheetPath)
            File.Delete(stylePath)
        End Try
    End Sub

    <Fact>
    Public Sub SectionStudyPlaneSavedToIbsectionCutsTheThreeBodiesItCrosses()
        Dim session As New SectionStudySession(SectionStudyDocument.CreateDefault(CubeDrawingStyle.CreateDefault()))
        ' The plane is perpendicular to Y at 0.1, with the positive direction.
        session.SetPlane(New OrthogonalSectionPlane(SectionAxis.Y, 0.1, SectionDirection.Positive))
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "study-" & Guid.NewGuid().ToString("N") & ".ibsection")
        Try
            SectionStudyFileStore.Save(path, session.Document)
            Dim reopened = SectionStudyFileStore.Load(path)

            Assert.True(reopened.SemanticallyEquals(session.Document))
            Dim cut = OrthogonalSectionBuilder.Build(reopened)
            ' Exactly three regions of the reloaded document's cut must have the CutSurface role.
            Assert.Equal(3, cut.Regions.Where(Function(region) region.Role = SectionElementRole.CutSurface).Count())
        Finally
            File.Delete(path)
        End Try
        ' A plane past every body cuts none of them.
        session.SetPlane(New OrthogonalSectionPlane(SectionAxis.Y, 5.0, SectionDirection.Positive))
        ' The same session is reused after the save, with only the plane moved to 5.0 on Y.
        Assert.DoesNotContain(OrthogonalSectionBuilder.Build(session.Document).Regions, Function(region) region.Role = SectionElementRole.CutSurface)
    End Sub

    <Fact>
    Public Sub ASectionDimensionEndAtABeamEdgeFindsItsPointAgainAfterTheContourIsDrawnTheOtherWay()
        ' A beam contour 1 × 2 m whose right edge leans by 1e-12 m, as rounding leaves it, and the
        ' next beam's bottom edge crossing it at mid-height.
        Dim beam = "bridge-1|beami|beam|1|1"
        Dim neighbour As New BridgeSectionSegment(0.5, 1.0, 2.0, 1.0, "bridge-1|beami|beam|1|2")
        ' The edge runs from (1, 0) to (1 − 1e-12, 2), so at y = 1 its x is about 1 − 5e-13, which
        ' is where the neighbour's edge at y = 1 crosses it.
        Dim rightEdge As New BridgeSectionSegment(1.0, 0.0, 1.0 - 0.000000000001, 2.0, beam)
        Dim drawn = {New BridgeSectionSegment(0.0, 0.0, 1.0, 0.0, beam), rightEdge,
                     New BridgeSectionSegment(1.0 - 0.000000000001, 2.0, 0.0, 2.0, beam), New BridgeSectionSegment(0.0, 2.0, 0.0, 0.0, beam), neighbour}
        ' The anchor is made at (1, 1) from the two crossing segments and the contour as it was
        ' first drawn.
        Dim anchor = BridgeSectionAssociationGeometry.CreateIntersectionAnchor({1.0, 1.0}, rightEdge, neighbour, drawn)

        ' The rebuilt section walks the same contour the other way round.
        Dim redrawn = {New BridgeSectionSegment(0.0, 0.0, 0.0, 2.0, beam), New BridgeSectionSegment(0.0, 2.0, 1.0 - 0.000000000001, 2.0, beam),
                       New BridgeSectionSegment(1.0 - 0.000000000001, 2.0, 1.0, 0.0, beam), New BridgeSectionSegment(1.0, 0.0, 0.0, 0.0, beam), neighbour}
        ' In the redrawn contour the right edge runs from (1 − 1e-12, 2) down to (1, 0), so the
        ' anchor has to find its edge again with the ends swapped.
        Dim resolution = BridgeSectionAssociationGeometry.Resolve(anchor, redrawn)

        Assert.Equal(BridgeSectionAnchorResolutionStatus.Resolved, resolution.Status)
        ' The resolved point must come back as (1, 1) to six decimal places.
        Assert.Equal(1.0, resolution.Point(0), 6)
        Assert.Equal(1.0, resolution.Point(1), 6)
    End Sub

End Class
