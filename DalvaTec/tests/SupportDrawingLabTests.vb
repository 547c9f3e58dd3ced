Imports System.IO
Imports System.Xml.Linq
Imports DalvaTec.DrawingCore
Imports Newtonsoft.Json
Imports Topomatic.Cad.Foundation
Imports Topomatic.Cad.View

''' <summary>
''' The support-linked drawing lab («Опора — связанный чертёж») over a bridge with a pier,
''' through the code the lab joins: the plan's source lists the supports, the controller captures
''' the pier into its study, the settings go through an .ibsupport file and the sheet is published
''' as SVG.
''' </summary>
<Collection("Bridges model")>
Public Class SupportDrawingLabTests

    ''' <summary>
    ''' Pier 2 of «Мост 1» placed the way its form does it: a rigel 1.6 m wide on two 1 m racks and a
    ''' grillage, with a 0.9 m pad under row 1 of each span.
    ''' </summary>
    Private Shared Sub PlacePier(root As MirobexBridgesModel, axis As StructureElement, pb As ProjectBridge)
        Dim bridge = axis.getBridge()
        Dim objects = bridge.getBridgeObjects(axis.DWGEntity)
        Dim pier = Pillar.getAxisPillar(objects, 2).getPillar()
        pier.PresenceRacks = True
        pier.PresencGrillage = True
        Dim bearings = {New SubFermenters With {.NumberPillar = 2, .Number = 1, .NumberSubPillar = 1, .NumberProlet = 1, .NumberRow = 1, .Width = 0.9, .Lenght = 0.6, .DeltaHeightBeam = 0.05},
                        New SubFermenters With {.NumberPillar = 2, .Number = 2, .NumberSubPillar = 1, .NumberProlet = 2, .NumberRow = 1, .Width = 0.9, .Lenght = 0.6, .DeltaHeightBeam = 0.05}}
        Dim rigel As New RigelPillar With {.NumberPillar = 2, .Number = 1, .Width = 1.6}
        Dim racks = {New RackPillar With {.NumberPillar = 2, .Number = 1, .NumberSubPillars = 1, .Diameter = 1.0},
                     New RackPillar With {.NumberPillar = 2, .Number = 2, .NumberSubPillars = 1, .Diameter = 1.0}}
        Dim grillage As New GrillagePillar With {.NumberPillar = 2, .Number = 1}
        Dim pierAxis = SupportFormState.CloneElementForCalculation(Pillar.getAxisPillar(objects, 2), JsonConvert.SerializeObject(pier))
        pb.PlacementMiddlePillar(pierAxis, rigel, bearings, racks, grillage, Nothing, Nothing, objects, pb.ProjectSurface, Nothing, pb.ProjectAlignment)
        Dim plan = SupportRelayoutReconciler.BuildMiddlePlan("bridge-1", 2, pier, rigel, bearings, racks, grillage, Nothing, Nothing)
        pb.DrawingMiddlePillar(pierAxis, rigel, bearings, racks, grillage, Nothing, Nothing,
                               SupportRelayoutReconciler.CreateWorkingDictionary(objects, plan, SupportRelayoutReconciler.SupportKind.Middle),
                               pb.ProjectSurface, Nothing, Nothing, String.Empty)
        Dim failure As String = Nothing
        Assert.True(SupportRelayoutReconciler.Reconcile(root.Drawing, objects, bridge.getBridgeObjects(axis.DWGEntity), plan, SupportRelayoutReconciler.SupportKind.Middle, failure), failure)
    End Sub

    <Fact>
    Public Sub PierSheetKeepsItsSettingsInAnIbsupportAndIsPublishedAsSvgWithItsOutlineAndTitle()
        Dim alignment = StraightRoad(New Vector2D(200, 0), 200, 100)
        Dim root = NewBridgesModel()
        Dim axis = AddBridgeAxis(root.Drawing, 6.0, Nothing, Nothing, New Vector2D(40, 0), New Vector2D(80, 0))
        PlacePier(root, axis, PlaceBeams(root, axis, alignment, FlatSurface(), False))
        Dim settingsPath = Path.Combine(Path.GetTempPath(), "support-" & Guid.NewGuid().ToString("N") & ".ibsupport")
        Dim svgPath = Path.ChangeExtension(settingsPath, ".svg")

        Using view As New CadView()
            BridgePlanContextResolver.Attach(view, root)
            ' The lab's factory: one source lists the supports, each opened support gets its own.
            Dim factory As Func(Of ISupportDrawingSource) = Function() New SupportDrawingSourceAdapter(view)
            Dim selection As SupportDrawingSelection
            Using listing = factory()
                selection = listing.GetSupports().Single(Function(item) item.Caption.StartsWith("Опора №2"))
            End Using
            Using controller As New SupportDrawingController(factory(), selection, CubeDrawingStyle.CreateDefault()),
                  renderer As New SupportSheetRenderer()
                Dim study = controller.Study
                Try
                    study.ShowHiddenLines = True
                    SupportDrawingFileStore.Save(settingsPath, study.CaptureSettings())
                    study.ShowHiddenLines = False
                    study.ApplySettings(SupportDrawingFileStore.Load(settingsPath))
                    Assert.True(study.ShowHiddenLines)

                    Using sheet = renderer.Build(study)
                        ' The release check passes (GOST text measured and drawn right) and the file is written.
                        Assert.True(sheet.CanPublish(study), String.Join(" ", sheet.Document.Warnings))
                        renderer.ExportSvg(svgPath, study, sheet)
                        Dim svg = XDocument.Load(svgPath)
                        Assert.Equal("svg", svg.Root.Name.LocalName)
                        Assert.True(svg.Descendants().Count(Function(item) item.Name.LocalName = "path") >= sheet.Document.Lines.Count + sheet.Document.TextPaths.Count)
                        Assert.DoesNotContain("Layout warnings", File.ReadAllText(svgPath))

                        ' The title and the front view's caption at its scale.
                        Dim scale = study.FrontView.ScaleDenominator
                        Dim texts = sheet.Document.TextPaths.Select(Function(glyph) glyph.Text).ToList()
                        Assert.Contains("Чертёж опоры", texts)
                        Assert.Contains("Главный вид 1:" & scale.ToString(Globalization.CultureInfo.InvariantCulture), texts)
                        ' The front view (inside the frame's left edge at 20 mm, left of the middle) draws the
                        ' 0.9 m pad and the sides of the two 1 m racks in paper millimetres; the loaded
                        ' settings show the hidden lines dashed.
                        Dim mm = Function(metres As Double) metres * 1000.0 / scale
                        Dim front = sheet.Document.Lines.Where(Function(line) Math.Min(line.A.X, line.B.X) > 20 AndAlso Math.Max(line.A.X, line.B.X) < 200).ToList()
                        Assert.Contains(front, Function(line) Not line.IsHidden AndAlso Math.Abs(line.A.Y - line.B.Y) < 0.001 AndAlso Math.Abs(Math.Abs(line.B.X - line.A.X) - mm(0.9)) < 0.001)
                        Dim rackSides = front.Where(Function(line) Not line.IsHidden AndAlso Math.Abs(line.A.X - line.B.X) < 0.001 AndAlso Math.Abs(line.B.Y - line.A.Y) > mm(2.0)).
                            Select(Function(line) Math.Round(line.A.X, 3)).Distinct().OrderBy(Function(x) x).ToArray()
                        Assert.Equal(4, rackSides.Length)
                        Assert.Equal(mm(1.0), rackSides(1) - rackSides(0), 3)
                        Assert.Equal(mm(1.0), rackSides(3) - rackSides(2), 3)
                        Assert.Contains(front, Function(line) line.IsHidden)
                    End Using
                Finally
                    File.Delete(settingsPath)
                    File.Delete(svgPath)
                End Try
            End Using
        End Using
    End Sub

End Class
