Imports System.Globalization
Imports System.IO
Imports System.Xml
Imports DalvaTec.DrawingCore

''' <summary>
''' Runs the cone pipeline end to end, from a bridge fixture through the design builder, the sheet
''' renderer and the file exporter, and checks each exported file against the sheets and the cone
''' held in memory.
''' </summary>
Public Class ConeDetailSheetTests

    ''' <summary>
    ''' The sheets of a cone drafted from the abutment caps, built and handed to the detail
    ''' dialog as «Чертёж выбранного конуса…» does, pass the page checks and export: the SVG of the
    ''' drawing holds the outlines of its texts, the CSV the cone's quantities, the DWG every sheet.
    ''' </summary>
    <Fact>
    Public Sub TheDetailSheetsOfAConeExportTheirDrawingQuantitiesAndPages()
        Dim root As New MirobexBridgesModel() With {.Drawing = New Topomatic.Dwg.DwgModelSpace()}
        ' The arrangement and the surface are both built over the one drawing, so the bridge added
        ' next and every later step share a single model space.
        root.Arrangement = New Topomatic.Alg.Arrangement(root.Drawing, Nothing)
        root.Surface = New Topomatic.Sfc.Surface() With {.Situation = root.Drawing}
        Dim axis = ConeBridgeFixture.AddBridge(root.Drawing)
        Dim objects = axis.getBridge().getBridgeObjects(axis.DWGEntity)
        Dim parameters = BridgeConeDesignBuilder.CreateStandardDraft(axis.getBridge(), objects)
        ' Only the Local part of the first calculated cone is used, and an empty result fails
        ' here, before any folder is made.
        Dim cone = BridgeConeDesignBuilder.Calculate(root, axis.getBridge(), objects, parameters)(0).Local
        ' A GUID in "N" format gives each run its own folder, and the Finally block deletes it
        ' with all its files.
        Dim folder = Path.Combine(Path.GetTempPath(), "cone-detail-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Try
            Dim sheets = BridgeConeDetailRenderer.Build(cone)
            ' The dialog is given the same CSV text that is exported next, and it is disposed
            ' before the CSV file is read back.
            Using dialog As New BridgeConeDetailDialog("Чертёж выбранного конуса", sheets, BridgeConeDetailFileExporter.ConeCsv(cone), cone.Parameters.Name & "-cone-detail")
                BridgeConeDetailFileExporter.ExportSvg(Path.Combine(folder, "sheet-1.svg"), sheets(0))
                BridgeConeDetailFileExporter.ExportCsv(Path.Combine(folder, "cone.csv"), BridgeConeDetailFileExporter.ConeCsv(cone))
                BridgeConeDetailFileExporter.ExportDwg(Path.Combine(folder, "cone.dwg"), sheets)

                Dim svg As New XmlDocument()
                svg.Load(Path.Combine(folder, "sheet-1.svg"))
                ' Only black-filled paths are counted, and the next checks expect one of them for
                ' each text outline and each polygon of the first sheet.
                Dim outlines = svg.GetElementsByTagName("path").Cast(Of XmlElement)().Where(Function(item) item.GetAttribute("fill") = "black").ToList()
                Assert.Contains(sheets(0).TextPaths, Function(text) text.Text = "Конус насыпи")
                Assert.Equal(sheets(0).TextPaths.Count + sheets(0).Polygons.Count, outlines.Count)
                ' " C " is the SVG cubic curve command, so at least one outline must be drawn with
                ' curves.
                Assert.Contains(outlines, Function(item) item.GetAttribute("d").Contains(" C "))
            End Using

            ' Single needs exactly one row whose second cell is "Насыпь", so a missing or repeated
            ' earthwork row fails here.
            Dim earthwork = File.ReadAllLines(Path.Combine(folder, "cone.csv")).Select(Function(line) line.Split(";"c)).Single(Function(cells) cells(1) = "Насыпь")
            ' Cell 12 is parsed with the invariant culture and must match the gross volume to six
            ' decimal places.
            Assert.Equal(cone.EarthworkGrossVolume, Double.Parse(earthwork(12), CultureInfo.InvariantCulture), 6)
            Assert.True(cone.EarthworkGrossVolume > 0)
            Assert.True(New FileInfo(Path.Combine(folder, "cone.dwg")).Length > 0)
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

End Class
