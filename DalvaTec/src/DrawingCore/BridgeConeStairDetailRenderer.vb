' Produces the multi-sheet detail drawing for a bridge-cone stair: one geometry sheet with a plan,
' a side section and a quantity summary, then as many schedule sheets as the quantity table needs.
' Build computes the quantities once and chooses between a flight/landing table and a component
' table. It paginates the rows and only then creates sheets, so every sheet is given the final
' page count. All drawing works in a stair-local frame from PlanPoint, where X is distance along
' the stair direction from its anchor and Y is lateral offset; the section view replaces Y with
' elevation. Each sheet builder disposes its own sheet on failure, and Build disposes every sheet
' already created before rethrowing.
Imports System.Drawing
Imports System.Globalization

Namespace DrawingCore
    Public NotInheritable Class BridgeConeStairDetailRenderer
        ''' <summary>
        ''' Maximum data rows per schedule sheet, handed to PaginateTableRows.
        ''' </summary>
        Private Const RowsPerPage As Integer = 20
        ''' <summary>
        ''' Threshold used to discard degenerate edges and rails, to skip posts too small to draw on
        ''' paper, to detect vertices on the stair axis and to merge coincident section points.
        ''' </summary>
        Private Const Tolerance As Double = 0.00000001

        ''' <summary>
        ''' Only shared members exist, so the private constructor keeps callers from creating
        ''' instances.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns the sheets in page order; on success they pass to the caller, who must dispose
        ''' each one.
        ''' </summary>
        Public Shared Function Build(stair As BridgeConeStairGeometryResult) As IReadOnlyList(Of SheetDocument)
            If stair Is Nothing Then Throw New ArgumentNullException(NameOf(stair))
            ' A stair needs at least one flight, because DrawSection reads Flights(0), and some
            ' solid geometry, either body wedges or components.
            If (stair.BodyWedges.Count = 0 AndAlso stair.Components.Count = 0) OrElse stair.Flights.Count = 0 Then
                Throw New InvalidOperationException("Лестница не содержит фактической геометрии для деталировки.")
            End If

            ' Quantities are computed once and shared by the summary, the table rows and the
            ' totals, so every sheet reports the same figures.
            Dim quantities = BridgeConeStairQuantities.Calculate(stair)
            ' Collects finished sheets so the Catch block can dispose them if a later step fails.
            Dim result As New List(Of SheetDocument)()
            Try
                ' The renderer is disposed when the Using block ends, after every sheet has been
                ' built with it.
                Using renderer As New CubeSheetRenderer()
                    ' These bounds and the nine column weights must stay identical to those passed
                    ' to AddTable in BuildQuantityPage, because the rows are split into pages
                    ' using them; every row builder returns nine cells to match.
                    Dim tableBounds = RectangleF.FromLTRB(25F, 72F, 410F, 282F)
                    Dim weights = New Double() {65R, 31R, 41R, 52R, 61R, 42R, 48R, 30R, 40R}
                    Dim quantityRows As List(Of IReadOnlyList(Of String))
                    ' Without component rows the table lists flights and landings with step data;
                    ' with component rows it lists one row per component, preceded by a single row
                    ' for the monolithic body when body wedges exist.
                    If quantities.ComponentRows.Count = 0 Then
                        quantityRows = quantities.Rows.Select(AddressOf TableRow).ToList()
                    Else
                        quantityRows = New List(Of IReadOnlyList(Of String))()
                        If stair.BodyWedges.Count > 0 Then quantityRows.Add(BodyComponentTableRow(stair))
                        quantityRows.AddRange(quantities.ComponentRows.Select(AddressOf ComponentTableRow))
                    End If
                    ' The totals row follows the same choice of table mode, so its columns line up
                    ' with the rows above it.
                    Dim totals = If(quantities.ComponentRows.Count = 0,
                        TotalRow(stair, quantities),
                        ComponentTotalRow(quantities, stair.BodyWedges.Count > 0))
                    Dim quantityPages = BridgeConeDetailDrawingSupport.PaginateTableRows(
                        renderer, quantityRows, totals, tableBounds, weights, True, RowsPerPage)
                    ' Page 1 is always the geometry sheet, so schedule sheets are numbered from 2;
                    ' the page limit is checked before any sheet is created.
                    Dim totalPages = 1 + quantityPages.Count
                    If totalPages > BridgeConeDetailDrawingSupport.MaximumPages Then
                        Throw New InvalidOperationException("Деталировка лестницы превышает ограничение 50 листов.")
                    End If
                    ' Sheets are created only after totalPages is known, because CreateDocument
                    ' receives the page number and the total.
                    result.Add(BuildGeometryPage(renderer, stair, quantities, 1, totalPages))
                    For i = 0 To quantityPages.Count - 1
                        ' Only the last schedule sheet gets includeTotals, which decides whether
                        ' the unclassified-rail note is printed.
                        result.Add(BuildQuantityPage(renderer, stair, quantities, quantityPages(i),
                            i + 2, totalPages, i = quantityPages.Count - 1))
                    Next
                End Using
                Return result.AsReadOnly()
            Catch
                ' Disposing the sheets already added keeps a partial result from leaking before
                ' the exception propagates.
                For Each page In result
                    page.Dispose()
                Next
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Builds sheet 1: the plan in the left half and the section in the right half of one band,
        ''' the boxed summary in a separate band, and the designation caption at y 65.
        ''' </summary>
        Private Shared Function BuildGeometryPage(renderer As CubeSheetRenderer, stair As BridgeConeStairGeometryResult, quantities As BridgeConeStairQuantityResult, pageNumber As Integer, totalPages As Integer) As SheetDocument
            ' A blank stair name falls back to the same text that is passed as the sheet title.
            Dim name = If(String.IsNullOrWhiteSpace(stair.Name), "Лестничный сход", stair.Name)
            ' The subtitle depends on which geometry is present: no components, components only,
            ' or components plus body wedges.
            Dim document = BridgeConeDetailDrawingSupport.CreateDocument(renderer, pageNumber, totalPages, "Лестничный сход",
                If(stair.Components.Count = 0, "Монолитный бетон; перила □", If(stair.BodyWedges.Count = 0, "Сборные компоненты; фактические сечения", "Монолитное тело и дополнительные компоненты")))
            Try
                DrawPlan(renderer, document, stair, RectangleF.FromLTRB(25F, 148F, 210F, 282F))
                DrawSection(renderer, document, stair, RectangleF.FromLTRB(220F, 148F, 410F, 282F))
                DrawSummary(renderer, document, stair, quantities, RectangleF.FromLTRB(25F, 68F, 410F, 137F))
                BridgeConeDetailDrawingSupport.AddText(renderer, document,
                    "Обозначение: " & BridgeConeDetailDrawingSupport.Caption(name, 72), 25R, 65R, 2.5R, "left", 0R)
                Return document
            Catch
                document.Dispose()
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Draws the plan in stair-local coordinates: flight and landing outlines span the full
        ''' width centred on the axis, each flight gets one cross line per riser station, and
        ''' component edges and rail members are overlaid.
        ''' </summary>
        Private Shared Sub DrawPlan(renderer As CubeSheetRenderer, document As SheetDocument, stair As BridgeConeStairGeometryResult, bounds As RectangleF)
            BridgeConeDetailDrawingSupport.AddText(renderer, document, "План лестницы", bounds.Left, bounds.Bottom + 1R, 4R, "left", 0R)
            Dim edges As New List(Of List(Of PointF))()
            For Each flight In stair.Flights
                AddPlanRectangle(edges, flight.StartDistance, flight.EndDistance, stair.Width)
                ' RiserCount + 1 stations include both flight ends; for example, StartDistance 2,
                ' EndDistance 5 and RiserCount 3 give stations 2, 3, 4 and 5.
                For i = 0 To flight.RiserCount
                    Dim station = flight.StartDistance + (flight.EndDistance - flight.StartDistance) * i / flight.RiserCount
                    edges.Add(New List(Of PointF) From {
                        New PointF(CSng(station), CSng(-stair.Width * 0.5)),
                        New PointF(CSng(station), CSng(stair.Width * 0.5))
                    })
                Next
            Next
            For Each landing In stair.Landings
                AddPlanRectangle(edges, landing.StartDistance, landing.EndDistance, stair.Width)
            Next
            If stair.Components.Count > 0 Then edges.AddRange(ComponentPlanEdges(stair))
            ' Rail end points are added to the outline points so Fit sees every point that will be
            ' drawn, and one map serves outlines and rails alike.
            Dim allPoints = edges.SelectMany(Function(line) line).Concat(stair.RailSegments.SelectMany(
                Function(rail) {PlanPoint(stair, rail.First), PlanPoint(stair, rail.Last)}))
            Dim map = BridgeConeDetailDrawingSupport.Fit(allPoints, bounds)
            For Each edge In edges
                BridgeConeDetailDrawingSupport.AddPolyline(document, edge.Select(
                    Function(p) map.Point(p.X, p.Y)), False, False)
            Next
            For Each rail In stair.RailSegments
                Dim first = PlanPoint(stair, rail.First)
                Dim last = PlanPoint(stair, rail.Last)
                Dim paperFirst = map.Point(first.X, first.Y)
                Dim paperLast = map.Point(last.X, last.Y)
                If rail.MemberKind = BridgeConeStairRailMemberKind.Post Then
                    ' The section size is converted to paper units through the map scale; for
                    ' example, a section of 0.08 at a scale of 50 gives a 4-unit filled square
                    ' centred on the post's first point.
                    Dim size = rail.SectionSize * map.Scale
                    If size > Tolerance Then
                        Dim half = size * 0.5
                        BridgeConeDetailDrawingSupport.AddRectangle(document,
                            RectangleF.FromLTRB(CSng(paperFirst.X - half), CSng(paperFirst.Y - half), CSng(paperFirst.X + half), CSng(paperFirst.Y + half)), True)
                    End If
                ElseIf Math.Abs(first.X - last.X) > Tolerance OrElse Math.Abs(first.Y - last.Y) > Tolerance Then
                    BridgeConeDetailDrawingSupport.AddLine(document, paperFirst.X, paperFirst.Y, paperLast.X, paperLast.Y,
                        rail.MemberKind = BridgeConeStairRailMemberKind.Handrail, False)
                End If
            Next
            ' The length dimension runs from StartSetback over BuiltLength along the edge at
            ' -Width/2, offset by -8.
            BridgeConeDetailDrawingSupport.AddHorizontalDimension(renderer, document, map,
                stair.StartSetback, stair.StartSetback + stair.BuiltLength,
                -stair.Width * 0.5, -8R, "L=" & BridgeConeDetailDrawingSupport.Number(stair.BuiltLength, "0.###") & " м")
            ' The width marker crosses the stair at the middle of the built length, and its label
            ' sits 2 units past the +Width/2 end, halfway along the marker.
            Dim centerX = stair.StartSetback + stair.BuiltLength * 0.5
            Dim up = map.Point(centerX, -stair.Width * 0.5)
            Dim down = map.Point(centerX, stair.Width * 0.5)
            BridgeConeDetailDrawingSupport.AddLine(document, up.X, up.Y, down.X, down.Y, False, False)
            BridgeConeDetailDrawingSupport.AddText(renderer, document,
                "B=" & BridgeConeDetailDrawingSupport.Number(stair.Width, "0.###") & " м",
                down.X + 2R, (up.Y + down.Y) * 0.5, 3R, "left", 0R)
        End Sub

        ''' <summary>
        ''' Draws the side view in (station, elevation) coordinates: walking profiles of flights,
        ''' flat landing tops, the soffit cut from body wedges, component edges and rails, all
        ''' mapped through one fitted map.
        ''' </summary>
        Private Shared Sub DrawSection(renderer As CubeSheetRenderer, document As SheetDocument, stair As BridgeConeStairGeometryResult, bounds As RectangleF)
            BridgeConeDetailDrawingSupport.AddText(renderer, document, If(stair.Components.Count > 0, "Вид сбоку", "Сечение по фактической оси"), bounds.Left, bounds.Bottom + 1R, 4R, "left", 0R)
            Dim topLines As New List(Of List(Of PointF))()
            For Each flight In stair.Flights
                topLines.Add(flight.WalkingProfile.Select(
                    Function(p) SectionPoint(stair, p)).ToList())
            Next
            For Each landing In stair.Landings
                ' A landing with body wedges takes its top from the highest Z of the wedges' top
                ' vertices; otherwise it uses TopElevation.
                Dim top = If(landing.BodyWedges.Count <> 0, landing.BodyWedges.SelectMany(
                    Function(item) item.TopVertices).Max(Function(point) point.Z), landing.TopElevation)
                topLines.Add(New List(Of PointF) From {
                    New PointF(CSng(landing.StartDistance), CSng(top)),
                    New PointF(CSng(landing.EndDistance), CSng(top))
                })
            Next
            ' BottomSection only walks body wedges, so a components-only stair has no soffit line
            ' here.
            Dim bottomLines = BottomSection(stair)
            Dim componentLines = ComponentSectionEdges(stair)
            Dim railLines As New List(Of List(Of PointF))()
            For Each rail In stair.RailSegments
                railLines.Add(New List(Of PointF) From {SectionPoint(stair, rail.First), SectionPoint(stair, rail.Last)})
            Next
            Dim allPoints = topLines.SelectMany(Function(line) line).Concat(
                bottomLines.SelectMany(Function(line) line)).Concat(
                componentLines.SelectMany(Function(line) line)).Concat(
                railLines.SelectMany(Function(line) line))
            Dim map = BridgeConeDetailDrawingSupport.Fit(allPoints, bounds)
            ' The drawing order is soffit, top lines, component edges, then rails; only top lines
            ' and handrails pass True as the third argument.
            For Each line In bottomLines
                BridgeConeDetailDrawingSupport.AddPolyline(document,
                    line.Select(Function(p) map.Point(p.X, p.Y)), False, False)
            Next
            For Each line In topLines
                BridgeConeDetailDrawingSupport.AddPolyline(document,
                    line.Select(Function(p) map.Point(p.X, p.Y)), True, False)
            Next
            For Each line In componentLines
                BridgeConeDetailDrawingSupport.AddPolyline(document,
                    line.Select(Function(p) map.Point(p.X, p.Y)), False, False)
            Next
            ' railLines was filled in RailSegments order, so index i pairs each segment with its
            ' projected line.
            For i = 0 To stair.RailSegments.Count - 1
                Dim rail = stair.RailSegments(i)
                Dim line = railLines(i)
                BridgeConeDetailDrawingSupport.AddPolyline(document,
                    line.Select(Function(p) map.Point(p.X, p.Y)), rail.MemberKind = BridgeConeStairRailMemberKind.Handrail, False)
            Next
            ' Step sizes come from the first flight only, converted to millimetres; for example,
            ' Rise 0.15 and TreadDepth 0.3 print 150 and 300.
            Dim flight0 = stair.Flights(0)
            BridgeConeDetailDrawingSupport.AddText(renderer, document,
                "h=" & BridgeConeDetailDrawingSupport.Number(flight0.Rise * 1000R, "0") &
                " мм; b=" & BridgeConeDetailDrawingSupport.Number(flight0.TreadDepth * 1000R, "0") & " мм",
                bounds.Left + 3R, bounds.Top + 3R, 3R, "left", 0R)
            ' The terminal drop note is added only when the geometry says the stair end needs a
            ' connection.
            If stair.RequiresEndConnection Then
                BridgeConeDetailDrawingSupport.AddText(renderer, document,
                    "Внешний перепад " & BridgeConeDetailDrawingSupport.Number(stair.TerminalDrop, "0.###") &
                    " м — требуется сопряжение", bounds.Left + 3R, bounds.Top + 9R, 3R, "left", 0R)
            End If
        End Sub

        Private Shared Sub DrawSummary(renderer As CubeSheetRenderer, document As SheetDocument, stair As BridgeConeStairGeometryResult, quantities As BridgeConeStairQuantityResult, bounds As RectangleF)
            BridgeConeDetailDrawingSupport.AddRectangle(document, bounds, True)
            ' With no rails the maximum section is 0, and the section text is left out of the rail
            ' line.
            Dim maxRail = If(stair.RailSegments.Count = 0, 0R, stair.RailSegments.Max(Function(item) item.SectionSize))
            Dim items As New List(Of String) From {
                "Маршей: " & quantities.FlightCount & "; площадок: " & quantities.LandingCount & "; проступей: " & quantities.TreadCount,
                "Внутренние перепады: " & quantities.InternalRiserCount & "; переходы на площадки: " & quantities.LandingTransitionCount,
                "Бетон: " & BridgeConeDetailDrawingSupport.Number(quantities.ConcreteVolume, "0.###") & " м³",
                "Поручни: " & BridgeConeDetailDrawingSupport.Number(quantities.HandrailLength, "0.###") & " м; стоек: " & quantities.PostCount &
                If(maxRail > 0R, "; сечение □" & BridgeConeDetailDrawingSupport.Number(maxRail * 1000R, "0") & " мм", String.Empty)
            }
            If quantities.ComponentRows.Count > 0 Then
                Dim hasBody = stair.BodyWedges.Count > 0
                Dim componentSolids = quantities.ComponentRows.Sum(Function(item) item.SolidCount)
                If hasBody Then
                    items.Add("Монолитное тело и дополнительные компоненты")
                    items.Add("Компонентов: " & quantities.ComponentRows.Count & "; замкнутых тел: " &
                        (quantities.BodyWedgeCount + componentSolids))
                    items.Add("Монолитное тело: " & quantities.BodyWedgeCount & "; бетон: " &
                        BridgeConeDetailDrawingSupport.Number(stair.BodyWedges.Sum(Function(item) item.Volume), "0.###") & " м³")
                    items.Add("Сталь: " & BridgeConeDetailDrawingSupport.Number(quantities.SteelVolume, "0.###") &
                        " м³; масса стали: " & BridgeConeDetailDrawingSupport.Number(quantities.SteelMass, "0.###") & " кг")
                Else
                    ' Indices 1 to 3 replace the riser, concrete and rail lines with component
                    ' count, concrete and steel, so this mode shows no rail summary.
                    items(1) = "Компонентов: " & quantities.ComponentRows.Count & "; замкнутых тел: " & componentSolids
                    items(2) = "Бетон: " & BridgeConeDetailDrawingSupport.Number(quantities.ConcreteVolume, "0.###") & " м³"
                    items(3) = "Сталь: " & BridgeConeDetailDrawingSupport.Number(quantities.SteelVolume, "0.###") &
                        " м³; масса стали: " & BridgeConeDetailDrawingSupport.Number(quantities.SteelMass, "0.###") & " кг"
                End If
                ' The note is printed only in component mode.
                If Not String.IsNullOrWhiteSpace(stair.Note) Then
                    items.Add("Примечание: " & BridgeConeDetailDrawingSupport.Caption(stair.Note, 135))
                End If
            End If
            If quantities.UnknownRailSegmentCount > 0 Then
                items.Add("Неклассифицированные элементы перил: " & quantities.UnknownRailSegmentCount &
                    "; длина " & BridgeConeDetailDrawingSupport.Number(quantities.UnknownRailLength, "0.###") & " м")
            End If
            ' Body plus components is the mode with the most lines, so it uses size 2.5 and step =
            ' min(7, (Height - 10) / (count - 1)); with this box of height 69 and 10 lines the
            ' step is 59 / 9 ≈ 6.56, and with 8 lines it is capped at 7. Other modes keep step 9
            ' at size 3.2, and their at most six lines end 50 units from the top. Math.Max avoids
            ' a division by zero.
            Dim hasSolidComponents = stair.BodyWedges.Count > 0 AndAlso quantities.ComponentRows.Count > 0
            Dim [step] = If(hasSolidComponents, Math.Min(7R, (bounds.Height - 10R) / Math.Max(1, items.Count - 1)), 9R)
            Dim size = If(hasSolidComponents, 2.5R, 3.2R)
            For i = 0 To items.Count - 1
                BridgeConeDetailDrawingSupport.AddText(renderer, document, items(i),
                    bounds.Left + 4R, bounds.Top + 5R + i * [step], size, "left", 0R)
            Next
        End Sub

        ''' <summary>
        ''' Builds one schedule sheet for the given slice of rows; the header set follows the same
        ''' table mode as Build, and both sets have nine columns, the last two blank in component
        ''' mode.
        ''' </summary>
        Private Shared Function BuildQuantityPage(renderer As CubeSheetRenderer, stair As BridgeConeStairGeometryResult, quantities As BridgeConeStairQuantityResult, tableRows As IReadOnlyList(Of IReadOnlyList(Of String)), pageNumber As Integer, totalPages As Integer, includeTotals As Boolean) As SheetDocument
            Dim document = BridgeConeDetailDrawingSupport.CreateDocument(renderer, pageNumber, totalPages, "Ведомость лестницы",
                If(quantities.ComponentRows.Count = 0, "Монолитный бетон; перила □", If(stair.BodyWedges.Count = 0, "Сборные компоненты; фактические объёмы", "Монолитное тело и дополнительные компоненты")))
            Try
                Dim headers As String()
                If quantities.ComponentRows.Count = 0 Then
                    headers = New String() {"Элемент", "Проступи", "Внутр. переп.",
                        "h/b, мм; L×B, м", "L/Δ, м; S, м²", "Бетон, м³",
                        "Поручень, м", "Стойки", "Сечение, мм"}
                Else
                    headers = New String() {"Марка", "Роль", "Материал", "Тела", "Объём, м³", "Масса стали, кг", "ID", "", ""}
                End If
                BridgeConeDetailDrawingSupport.AddTable(renderer, document,
                    RectangleF.FromLTRB(25F, 72F, 410F, 282F),
                    headers, tableRows,
                    New Double() {65R, 31R, 41R, 52R, 61R, 42R, 48R, 30R, 40R}, "Ведомость фактических размеров и объёмов")
                ' The unclassified-rail note is printed only on the last sheet, at y 68, outside
                ' the table bounds that start at 72.
                If includeTotals AndAlso quantities.UnknownRailSegmentCount > 0 Then
                    BridgeConeDetailDrawingSupport.AddText(renderer, document,
                        "Неклассифицированные элементы перил: " & quantities.UnknownRailSegmentCount & ", длина " &
                        BridgeConeDetailDrawingSupport.Number(quantities.UnknownRailLength, "0.###") & " м.", 25R, 68R, 2.5R, "left", 0R)
                End If
                Return document
            Catch
                document.Dispose()
                Throw
            End Try
        End Function

        ''' <summary>
        ''' A blank mark prints as a dash, and the mass cell holds a number only when Material
        ''' equals "Steel"; other materials get a dash.
        ''' </summary>
        Private Shared Function ComponentTableRow(row As BridgeConeStairComponentQuantityRow) As IReadOnlyList(Of String)
            Return {
                If(String.IsNullOrWhiteSpace(row.Mark), "—", row.Mark),
                BridgeConeStairComponentPresentation.RoleCaption(row.Role),
                BridgeConeStairComponentPresentation.MaterialCaption(row.Material),
                row.SolidCount.ToString(CultureInfo.InvariantCulture),
                BridgeConeDetailDrawingSupport.Number(row.Volume, "0.###"),
                If(row.Material = "Steel", BridgeConeDetailDrawingSupport.Number(row.Mass, "0.###"), "—"),
                row.Id,
                String.Empty,
                String.Empty
            }
        End Function

        ''' <summary>
        ''' Summarises all body wedges as one concrete row: the wedge count as solids and the sum of
        ''' wedge volumes.
        ''' </summary>
        Private Shared Function BodyComponentTableRow(stair As BridgeConeStairGeometryResult) As IReadOnlyList(Of String)
            Return {
                "—", "Монолитное тело", "Бетон", stair.BodyWedges.Count.ToString(CultureInfo.InvariantCulture),
                BridgeConeDetailDrawingSupport.Number(stair.BodyWedges.Sum(Function(item) item.Volume), "0.###"),
                "—", String.Empty, String.Empty, String.Empty
            }
        End Function

        ''' <summary>
        ''' Solids are the component solid counts plus BodyWedgeCount when the body row is shown;
        ''' the volume cell adds concrete and steel, so 2.5 and 0.125 give 2.625.
        ''' </summary>
        Private Shared Function ComponentTotalRow(quantities As BridgeConeStairQuantityResult, includeBody As Boolean) As IReadOnlyList(Of String)
            Dim solidCount = quantities.ComponentRows.Sum(Function(item) item.SolidCount)
            If includeBody Then solidCount += quantities.BodyWedgeCount
            Return {
                "Итого", String.Empty, String.Empty, solidCount.ToString(CultureInfo.InvariantCulture),
                BridgeConeDetailDrawingSupport.Number(quantities.ConcreteVolume + quantities.SteelVolume, "0.###"),
                BridgeConeDetailDrawingSupport.Number(quantities.SteelMass, "0.###"), String.Empty, String.Empty, String.Empty
            }
        End Function

        ''' <summary>
        ''' Flight rows show rise/tread in millimetres and horizontal/vertical run; other rows reuse
        ''' the same columns for length×width and area.
        ''' </summary>
        Private Shared Function TableRow(row As BridgeConeStairQuantityRow) As IReadOnlyList(Of String)
            Return {
                row.Name,
                row.TreadCount.ToString(CultureInfo.InvariantCulture),
                row.InternalRiserCount.ToString(CultureInfo.InvariantCulture),
                If(row.OwnerKind = BridgeConeStairQuantityOwnerKind.Flight,
                    BridgeConeDetailDrawingSupport.Number(row.Rise * 1000R, "0.###") & "/" &
                    BridgeConeDetailDrawingSupport.Number(row.TreadDepth * 1000R, "0.###"),
                    BridgeConeDetailDrawingSupport.Number(row.Length, "0.###") & "×" &
                    BridgeConeDetailDrawingSupport.Number(row.Width, "0.###")),
                If(row.OwnerKind = BridgeConeStairQuantityOwnerKind.Flight,
                    BridgeConeDetailDrawingSupport.Number(row.HorizontalRun, "0.###") & "/" &
                    BridgeConeDetailDrawingSupport.Number(row.VerticalRun, "0.###"),
                    BridgeConeDetailDrawingSupport.Number(row.Area, "0.###")),
                BridgeConeDetailDrawingSupport.Number(row.ConcreteVolume, "0.###"),
                BridgeConeDetailDrawingSupport.Number(row.HandrailLength, "0.###"),
                row.PostCount.ToString(CultureInfo.InvariantCulture),
                If(row.SectionSize > 0R, "□" & BridgeConeDetailDrawingSupport.Number(row.SectionSize * 1000R, "0.###"), "—")
            }
        End Function

        ''' <summary>
        ''' In the totals row, the fourth column holds the landing transition count and the fifth
        ''' the built length, in place of per-row sizes.
        ''' </summary>
        Private Shared Function TotalRow(stair As BridgeConeStairGeometryResult, quantities As BridgeConeStairQuantityResult) As IReadOnlyList(Of String)
            Return {
                "Итого",
                quantities.TreadCount.ToString(CultureInfo.InvariantCulture),
                quantities.InternalRiserCount.ToString(CultureInfo.InvariantCulture),
                "переходов " & quantities.LandingTransitionCount.ToString(CultureInfo.InvariantCulture),
                "L=" & BridgeConeDetailDrawingSupport.Number(stair.BuiltLength, "0.###"),
                BridgeConeDetailDrawingSupport.Number(quantities.ConcreteVolume, "0.###"),
                BridgeConeDetailDrawingSupport.Number(quantities.HandrailLength, "0.###"),
                quantities.PostCount.ToString(CultureInfo.InvariantCulture),
                If(stair.RailSegments.Count = 0, "—", "□" & BridgeConeDetailDrawingSupport.Number(stair.RailSegments.Max(Function(item) item.SectionSize) * 1000R, "0.###"))
            }
        End Function

        ''' <summary>
        ''' The fifth point repeats the first, so the list is a closed outline from first to last
        ''' distance across the full width.
        ''' </summary>
        Private Shared Sub AddPlanRectangle(target As List(Of List(Of PointF)), first As Double, last As Double, width As Double)
            target.Add(New List(Of PointF) From {
                New PointF(CSng(first), CSng(-width * 0.5)),
                New PointF(CSng(last), CSng(-width * 0.5)),
                New PointF(CSng(last), CSng(width * 0.5)),
                New PointF(CSng(first), CSng(width * 0.5)),
                New PointF(CSng(first), CSng(-width * 0.5))
            })
        End Sub

        ''' <summary>
        ''' Translates by the anchor and rotates onto the stair direction: X is the component along
        ''' (DirectionX, DirectionY) and Y is the component along its left normal. For example,
        ''' anchor (0,0), direction (0,1) and point (1,2) give (2,-1). Distances keep their units
        ''' only if the direction has unit length.
        ''' </summary>
        Private Shared Function PlanPoint(stair As BridgeConeStairGeometryResult, point As BridgeConeDesignPoint) As PointF
            Dim dx = point.X - stair.Anchor.X
            Dim dy = point.Y - stair.Anchor.Y
            Return New PointF(CSng(dx * stair.DirectionX + dy * stair.DirectionY),
                CSng(-dx * stair.DirectionY + dy * stair.DirectionX))
        End Function

        ''' <summary>
        ''' Keeps the along-stair station and replaces the lateral offset with elevation Z.
        ''' </summary>
        Private Shared Function SectionPoint(stair As BridgeConeStairGeometryResult, point As BridgeConeDesignPoint) As PointF
            Return New PointF(PlanPoint(stair, point).X, CSng(point.Z))
        End Function

        Private Shared Function ComponentPlanEdges(stair As BridgeConeStairGeometryResult) As List(Of List(Of PointF))
            Return ComponentEdges(stair, False)
        End Function

        Private Shared Function ComponentSectionEdges(stair As BridgeConeStairGeometryResult) As List(Of List(Of PointF))
            Return ComponentEdges(stair, True)
        End Function

        ''' <summary>
        ''' Collects every distinct edge of every component solid, projected to plan or section;
        ''' faces are vertex index lists, closed by wrapping the last index back to the first.
        ''' </summary>
        Private Shared Function ComponentEdges(stair As BridgeConeStairGeometryResult, section As Boolean) As List(Of List(Of PointF))
            Dim edges As New List(Of List(Of PointF))()
            Dim seen As New HashSet(Of String)(StringComparer.Ordinal)
            For Each component In stair.Components
                For solidIndex = 0 To component.Solids.Count - 1
                    Dim solid = component.Solids(solidIndex)
                    For Each face In solid.Faces
                        For i = 0 To face.Length - 1
                            Dim left = face(i)
                            Dim right = face(CInt((i + 1) Mod face.Length))
                            ' The key orders the two indices and adds the component Id and solid
                            ' index, so an edge shared by two faces of one solid is drawn once,
                            ' while equal indices in different solids stay separate; for example,
                            ' 7→3 and 3→7 in solid 0 of component "A" both give "3:7:A:0".
                            Dim key = Math.Min(left, right).ToString(CultureInfo.InvariantCulture) & ":" & Math.Max(left, right).ToString(CultureInfo.InvariantCulture) & ":" & component.Id & ":" & solidIndex.ToString(CultureInfo.InvariantCulture)
                            If seen.Add(key) Then
                                Dim first = If(section, SectionPoint(stair, solid.Vertices(left)), PlanPoint(stair, solid.Vertices(left)))
                                Dim last = If(section, SectionPoint(stair, solid.Vertices(right)), PlanPoint(stair, solid.Vertices(right)))
                                ' Edges that project to a point, such as vertical edges in plan,
                                ' are dropped.
                                If Math.Abs(first.X - last.X) > Tolerance OrElse Math.Abs(first.Y - last.Y) > Tolerance Then
                                    edges.Add(New List(Of PointF) From {first, last})
                                End If
                            End If
                        Next
                    Next
                Next
            Next
            Return edges
        End Function

        ''' <summary>
        ''' Builds the section soffit by cutting each body wedge's bottom triangle with the stair
        ''' axis (local Y = 0); only cuts with exactly two points become segments, so a triangle
        ''' that touches the axis at a single vertex adds nothing.
        ''' </summary>
        Private Shared Function BottomSection(stair As BridgeConeStairGeometryResult) As List(Of List(Of PointF))
            Dim result As New List(Of List(Of PointF))()
            Dim seen As New HashSet(Of String)(StringComparer.Ordinal)
            For Each wedge In stair.BodyWedges
                Dim points = IntersectTriangleAtCenter(stair, wedge.BottomVertices)
                If points.Count <> 2 Then Continue For
                ' Ordering the endpoints makes the same segment, found from two neighbouring
                ' triangles, produce one key, so it is drawn once.
                Dim ordered = points.OrderBy(Function(item) item.X).ThenBy(Function(item) item.Y).ToList()
                Dim key = PointKey(ordered(0)) & "|" & PointKey(ordered(1))
                If seen.Add(key) Then result.Add(ordered)
            Next
            Return result
        End Function

        ''' <summary>
        ''' Walks the three edges: a start vertex on the axis is added as it is, and an edge whose
        ''' ends lie strictly on opposite sides adds the interpolated crossing. For example, p1.Y =
        ''' -1 and p2.Y = 3 give t = 0.25, so X from 0 to 4 yields 1 and Z from 10 to 14 yields 11.
        ''' </summary>
        Private Shared Function IntersectTriangleAtCenter(stair As BridgeConeStairGeometryResult, triangle As IList(Of BridgeConeDesignPoint)) As List(Of PointF)
            Dim result As New List(Of PointF)()
            For i = 0 To 2
                Dim first = triangle(i)
                Dim second = triangle(CInt((i + 1) Mod 3))
                Dim p1 = PlanPoint(stair, first)
                Dim p2 = PlanPoint(stair, second)
                If Math.Abs(p1.Y) <= Tolerance Then AddUnique(result, New PointF(p1.X, CSng(first.Z)))
                ' A negative product means the ends lie on opposite sides; the small negative
                ' threshold keeps products of near-zero offsets from counting as crossings.
                If CDbl(p1.Y) * CDbl(p2.Y) < -1.0000000000000001E-16 Then
                    Dim t = CDbl(-p1.Y) / (p2.Y - p1.Y)
                    AddUnique(result, New PointF(CSng(p1.X + (p2.X - p1.X) * t), CSng(first.Z + (second.Z - first.Z) * t)))
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Linear scan: a point within Tolerance of an existing one on both axes is not added
        ''' again, so a crossing found from adjacent edges counts once.
        ''' </summary>
        Private Shared Sub AddUnique(target As List(Of PointF), value As PointF)
            If Not target.Any(Function(item) Math.Abs(item.X - value.X) <= Tolerance AndAlso Math.Abs(item.Y - value.Y) <= Tolerance) Then target.Add(value)
        End Sub

        ''' <summary>
        ''' Rounding to 8 decimals before formatting lets endpoints that differ only by
        ''' floating-point noise share a key.
        ''' </summary>
        Private Shared Function PointKey(point As PointF) As String
            Return Math.Round(CDbl(point.X), 8).ToString("R", CultureInfo.InvariantCulture) & ":" &
                   Math.Round(CDbl(point.Y), 8).ToString("R", CultureInfo.InvariantCulture)
        End Function

    End Class
End Namespace
