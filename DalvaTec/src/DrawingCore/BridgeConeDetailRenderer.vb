' Turns a cone design geometry result into printable sheets and a semicolon-separated CSV. Build
' makes one geometry page: a plan, three sections and a summary box. It then adds table pages,
' paginated from the rows built by CreateQuantityRows, and CreateCsv writes those same rows with
' more columns. The plan and the sections use subtracted support parts when any exist, and
' otherwise fall back to terrain-conforming facets, then to top and bottom grids. One
' CubeSheetRenderer is shared by every page of a single Build call, and documents already built
' are disposed if a later page fails.
Imports System.Drawing
Imports System.Globalization
Imports System.Text
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.Operation.Union

Namespace DrawingCore

    ''' <summary>
    ''' Not inheritable, and its constructor is private, so it is used only through its shared
    ''' members.
    ''' </summary>
    Public NotInheritable Class BridgeConeDetailRenderer
        ''' <summary>
        ''' Passed to the pagination helper as the upper limit of table rows on one quantity page.
        ''' </summary>
        Private Const RowsPerPage As Integer = 20
        ''' <summary>
        ''' Absolute threshold in model units, used as zero for distances, direction lengths,
        ''' doubled triangle areas and collinearity tests, so its effect depends on the scale of the
        ''' coordinates.
        ''' </summary>
        Private Const Tolerance As Double = 0.00000001

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Builds the rows once and splits them into table pages. It then creates page 1 (geometry)
        ''' and pages 2..N (quantities), so the total page count is known before any page is made.
        ''' For example, 3 table pages give totalPages = 4, and page numbers 1, 2, 3, 4.
        ''' </summary>
        Public Shared Function Build(cone As BridgeConeDesignGeometryResult) As IReadOnlyList(Of SheetDocument)
            If cone Is Nothing Then Throw New ArgumentNullException(NameOf(cone))
            ' DrawSection indexes GroundGrid with a row index that is clamped only to DesignGrid's
            ' size, so this check guards just the empty case and not a mismatch in row counts.
            If cone.DesignGrid.Count = 0 OrElse cone.GroundGrid.Count = 0 Then Throw New InvalidOperationException("Конус не содержит фактической геометрии для деталировки.")

            Dim quantityRows As List(Of ConeQuantityRow) = CreateQuantityRows(cone)
            Dim documents As New List(Of SheetDocument)()
            Try
                Using renderer As New CubeSheetRenderer()
                    ' These bounds and eight column widths must match the ones BuildQuantityPage
                    ' draws with, because pagination measures the rows against them. If they drift
                    ' apart, rows could overflow a page.
                    Dim tableBounds As RectangleF = RectangleF.FromLTRB(25.0F, 72.0F, 410.0F, 282.0F)
                    Dim widths As Double() = {85.0R, 45.0R, 25.0R, 80.0R, 45.0R, 45.0R, 40.0R, 45.0R}
                    Dim tableRows As List(Of IReadOnlyList(Of String)) = quantityRows.Select(AddressOf TableRow).ToList()
                    ' Has eight cells like each TableRow. The fifth cell holds the protection
                    ' volume from the grid plus every stair's concrete volume, or "н/д" when the
                    ' protection volume is unavailable.
                    Dim totalRow As IReadOnlyList(Of String) = {"Итого лестницы и укрепление", "Материалы", "", "", TotalProtectionAndStairs(cone, True), "", "", ""}
                    Dim pages As List(Of List(Of IReadOnlyList(Of String))) = BridgeConeDetailDrawingSupport.PaginateTableRows(renderer, tableRows, totalRow, tableBounds, widths, True, RowsPerPage)
                    Dim totalPages As Integer = 1 + pages.Count
                    ' Checked before any page is created, so an oversized result throws without
                    ' building documents.
                    If totalPages > BridgeConeDetailDrawingSupport.MaximumPages Then Throw New InvalidOperationException("Деталировка конуса превышает ограничение 50 листов.")

                    ' The geometry page is always page 1, and quantity pages are numbered from 2
                    ' in pagination order.
                    documents.Add(BuildGeometryPage(renderer, cone, 1, totalPages))
                    For pageIndex = 0 To pages.Count - 1
                        documents.Add(BuildQuantityPage(renderer, cone, pages(pageIndex), pageIndex + 2, totalPages))
                    Next
                End Using
                Return documents.AsReadOnly()
            Catch
                ' A page that fails disposes its own document inside its builder, so this loop
                ' only releases pages that were already added before the failure.
                For Each document In documents
                    document.Dispose()
                Next

                Throw
            End Try
        End Function

        ''' <summary>
        ''' Writes one header line and then one line per quantity row. There are 29 fields, and the
        ''' value order must follow the header exactly. Only free-text fields go through Csv;
        ''' numeric fields are written with the invariant culture, so they never contain the ';'
        ''' separator. The export uses Dimensions (metres, full precision), not DrawingDimensions.
        ''' </summary>
        Friend Shared Function CreateCsv(cone As BridgeConeDesignGeometryResult) As String
            If cone Is Nothing Then Throw New ArgumentNullException(NameOf(cone))

            Dim builder As New StringBuilder()
            builder.AppendLine("Конус;Элемент;Тип;Номер;Размеры;Проступи;Внутренние перепады;Переходы на площадки;Бетон или материал, м3;Поручень, м;Стойки;Сечение, мм;Валовый объём, м3;Вычтено, м3;Остаток, м3;Требуется внешнее сопряжение;Внешний перепад, м;Неклассифицированные элементы;Неклассифицированная длина, м;ID слоя;Материал слоя;Номер слоя;Номинальная толщина, м;Эквивалентная толщина, м;Площадь основания, м2;Площадь верха, м2;Оценка слоя S×t, м3;Объём слоя по сетке, м3;Причина недоступности объёма слоя")
            For Each row In CreateQuantityRows(cone)
                ' The cone name is repeated on every line so that rows from several cones can be
                ' concatenated. Dimensions is quoted here because its text contains semicolons.
                builder.AppendLine(String.Join(";", {
                    Csv(cone.Parameters.Name), Csv(row.Name), Csv(row.Kind), row.Number, Csv(row.Dimensions), row.Treads, row.InternalRisers, row.LandingTransitions, row.MaterialVolume, row.HandrailLength, row.PostCount,
                    row.SectionSize, row.GrossVolume, row.RemovedVolume, row.NetVolume, row.RequiresEndConnection, row.TerminalDrop, row.UnknownCount, row.UnknownLength, Csv(row.LayerId),
                    Csv(row.LayerMaterial), row.LayerOrdinal, row.LayerNominalThickness, row.LayerEquivalentThickness, row.LayerBaseArea, row.LayerTopArea, row.LayerEstimatedVolume,
                    row.LayerGeometricVolume, Csv(row.LayerGeometricVolumeUnavailableReason)
                }))
            Next
            Return builder.ToString()
        End Function

        ''' <summary>
        ''' Lays out page 1 in fixed sheet coordinates: the plan on the left, three stacked sections
        ''' on the right, and the summary box below the plan. The designation caption sits just
        ''' under the summary.
        ''' </summary>
        Private Shared Function BuildGeometryPage(renderer As CubeSheetRenderer, cone As BridgeConeDesignGeometryResult, pageNumber As Integer, totalPages As Integer) As SheetDocument
            ' The fallback name is used only in the caption; CreateQuantityRows and CreateCsv use
            ' the raw parameter name.
            Dim name As String = If(String.IsNullOrWhiteSpace(cone.Parameters.Name), "Крайний конус", cone.Parameters.Name)
            Dim document As SheetDocument = BridgeConeDetailDrawingSupport.CreateDocument(renderer, pageNumber, totalPages, "Конус насыпи", "Грунт; укрепление; бетон")
            Try
                DrawPlan(renderer, document, cone, RectangleF.FromLTRB(25.0F, 145.0F, 205.0F, 282.0F))
                DrawSection(renderer, document, cone, BridgeConeDesignSectionRole.Left, RectangleF.FromLTRB(215.0F, 218.0F, 410.0F, 282.0F))
                DrawSection(renderer, document, cone, BridgeConeDesignSectionRole.Front, RectangleF.FromLTRB(215.0F, 145.0F, 410.0F, 209.0F))
                DrawSection(renderer, document, cone, BridgeConeDesignSectionRole.Right, RectangleF.FromLTRB(215.0F, 72.0F, 410.0F, 136.0F))
                DrawSummary(renderer, document, cone, RectangleF.FromLTRB(25.0F, 68.0F, 205.0F, 136.0F))
                BridgeConeDetailDrawingSupport.AddText(renderer, document, "Обозначение: " & BridgeConeDetailDrawingSupport.Caption(name, 72), 25.0R, 65.0R, 2.5R, "left", 0.0R)
                Return document
            Catch
                document.Dispose()
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Collects every polyline first, so that one Fit call gives a single map for all layers
        ''' and they share one scale and origin. Only then does it draw, in this order: crest and
        ''' daylight (closed, thick), tier and berm breaklines, protection joints, earthwork outline
        ''' (hidden), concrete toe outline (thick) and riprap outline.
        ''' </summary>
        Private Shared Sub DrawPlan(renderer As CubeSheetRenderer, document As SheetDocument, cone As BridgeConeDesignGeometryResult, bounds As RectangleF)
            BridgeConeDetailDrawingSupport.AddText(renderer, document, "План конуса", bounds.Left, bounds.Bottom + 1.0R, 4.0R, "left", 0.0R)
            Dim planModel As BridgeConePlanGeometryResult = BridgeConePlanGeometry.Build(cone)
            ' Crest and daylight are closed into rings; breaklines stay open.
            Dim allLines As New List(Of List(Of PointF)) From {ToPlan(cone.Crest, True), ToPlan(cone.Daylight, True)}
            allLines.AddRange(cone.TierBreaklines.Select(Function(line) ToPlan(line, False)))
            allLines.AddRange(cone.BermBreaklines.Select(Function(line) ToPlan(line, False)))

            Dim protectionJointLines As IEnumerable(Of List(Of BridgeConeDesignPoint)) =
                planModel.ProtectionLongitudinalJointLines.Concat(planModel.ProtectionTransverseJointLines)
            Dim protectionJointPlanLines As List(Of List(Of PointF)) = protectionJointLines.Select(Function(line) ToPlan(line, False)).ToList()

            ' Earthwork outlines come only from subtracted parts; with none, this list is empty
            ' and nothing is drawn for it.
            Dim earthworkPlanBoundaries As List(Of List(Of PointF)) =
                ActualPlanBoundaries(cone, BridgeConeSubtractedPartKind.EarthworkCore)
            ' True selects the concrete toe and False the riprap in MaterialPlanBoundaries, even
            ' though the variable names say protection and toe.
            Dim protectionPlanBoundaries As List(Of List(Of PointF)) = MaterialPlanBoundaries(cone, True)
            Dim toePlanBoundaries As List(Of List(Of PointF)) = MaterialPlanBoundaries(cone, False)

            ' Every point, including joints and boundaries, is given to Fit, so nothing drawn
            ' afterwards falls outside the fitted bounds.
            Dim allPoints As IEnumerable(Of PointF) = allLines.Concat(protectionJointPlanLines).Concat(earthworkPlanBoundaries).Concat(protectionPlanBoundaries).Concat(toePlanBoundaries).Where(Function(line) line IsNot Nothing).SelectMany(Function(line) line)
            Dim map As DetailMap = BridgeConeDetailDrawingSupport.Fit(allPoints, bounds)

            ' Lines with fewer than two points cannot form a polyline and are skipped.
            For Each line In allLines.Where(Function(item) item IsNot Nothing AndAlso item.Count > 1)
                BridgeConeDetailDrawingSupport.AddPolyline(document, line.Select(Function(point) map.Point(point.X, point.Y)), True, False)
            Next
            For Each line In protectionJointPlanLines.Where(Function(item) item.Count > 1)
                BridgeConeDetailDrawingSupport.AddPolyline(document, line.Select(Function(point) map.Point(point.X, point.Y)), False, False)
            Next
            For Each line In earthworkPlanBoundaries
                BridgeConeDetailDrawingSupport.AddPolyline(document, line.Select(Function(point) map.Point(point.X, point.Y)), False, True)
            Next
            For Each line In protectionPlanBoundaries
                BridgeConeDetailDrawingSupport.AddPolyline(document, line.Select(Function(point) map.Point(point.X, point.Y)), True, False)
            Next
            For Each line In toePlanBoundaries
                BridgeConeDetailDrawingSupport.AddPolyline(document, line.Select(Function(point) map.Point(point.X, point.Y)), False, False)
            Next
            BridgeConeDetailDrawingSupport.AddText(renderer, document, "Бровка · подошва · бермы · упор · рисберма · фактические вырезы", bounds.Left, bounds.Top + 2.0R, 2.5R, "left", 0.0R)
        End Sub

        ''' <summary>
        ''' Picks one grid row for the role and projects its design and ground profiles onto
        ''' horizontal distance from the row's first design point, with Z as height. It then adds
        ''' cuts through the material solids along the same line. Each section calls Fit on its own
        ''' points, so the three sections can have different scales.
        ''' </summary>
        Private Shared Sub DrawSection(
            renderer As CubeSheetRenderer,
            document As SheetDocument,
            cone As BridgeConeDesignGeometryResult,
            role As BridgeConeDesignSectionRole,
            bounds As RectangleF)
            Dim rowIndex As Integer
            ' A role without a recorded row falls back to the middle row. For example, 7 design
            ' rows give index 3.
            If Not cone.SectionRowIndices.TryGetValue(role, rowIndex) Then rowIndex = cone.DesignGrid.Count \ 2
            ' Clamps a stored index into range. For example, index 9 with 7 rows becomes 6, and -2
            ' becomes 0.
            rowIndex = Math.Max(0, Math.Min(cone.DesignGrid.Count - 1, rowIndex))
            Dim designRow As List(Of BridgeConeDesignPoint) = cone.DesignGrid(rowIndex)
            Dim groundRow As List(Of BridgeConeDesignPoint) = cone.GroundGrid(rowIndex)
            ' The first and last design points of the row set both the zero of the horizontal axis
            ' and the direction of the cutting plane used by TriangleSections.
            Dim origin As BridgeConeDesignPoint = designRow.FirstOrDefault()
            Dim farPoint As BridgeConeDesignPoint = designRow.LastOrDefault()
            ' The design profile is drawn thick and the ground profile hidden, matching the thick
            ' and hidden flags of SectionLine.
            Dim lines As New List(Of SectionLine) From {
                New SectionLine(ProjectRow(designRow, origin), True, False),
                New SectionLine(ProjectRow(groundRow, origin), False, True)
            }
            ' When subtracted parts exist, they alone are cut. Earthwork is cut on both sides of
            ' the origin and drawn thin. The concrete toe (thick) and riprap (thin) keep only the
            ' part ahead of the origin.
            If cone.SupportSubtractedParts.Count > 0 Then
                AddTriangleSections(lines, Faces(cone, BridgeConeSubtractedPartKind.EarthworkCore), origin, farPoint, False, False, False)
                AddTriangleSections(lines, Faces(cone, BridgeConeSubtractedPartKind.ConcreteToe), origin, farPoint, True, True, False)
                AddTriangleSections(lines, Faces(cone, BridgeConeSubtractedPartKind.Riprap), origin, farPoint, True, False, False)
            Else
                ' Without subtracted parts, each material uses facets when it has any, and
                ' otherwise falls back to the grid rows at the same row index.
                Dim protectionFacets As List(Of BridgeConeTerrainConformingCell) = AllFacets(cone, True)
                Dim toeFacets As List(Of BridgeConeTerrainConformingCell) = AllFacets(cone, False)
                If protectionFacets.Count > 0 Then
                    AddTriangleSections(lines, protectionFacets.SelectMany(Function(item) item.FaceTriangles), origin, farPoint, True, True, False)
                Else
                    AddGridSection(lines, cone, rowIndex, origin, True)
                End If
                If toeFacets.Count > 0 Then
                    AddTriangleSections(lines, toeFacets.SelectMany(Function(item) item.FaceTriangles), origin, farPoint, True, False, False)
                Else
                    AddGridSection(lines, cone, rowIndex, origin, False)
                End If
            End If

            ' Fitting all section lines together keeps the profiles and the material cuts at one
            ' scale inside this box.
            Dim map As DetailMap = BridgeConeDetailDrawingSupport.Fit(lines.SelectMany(Function(line) line.Points), bounds)
            For Each line In lines
                If line.Points.Count > 1 Then BridgeConeDetailDrawingSupport.AddPolyline(document, line.Points.Select(Function(point) map.Point(point.X, point.Y)), line.Thick, line.Hidden)
            Next
            BridgeConeDetailDrawingSupport.AddText(renderer, document, "Сечение " & RoleName(role), bounds.Left, bounds.Bottom + 1.0R, 3.2R, "left", 0.0R)
        End Sub

        ''' <summary>
        ''' Draws a framed box of seven text lines. Each line is 9 units below the previous one,
        ''' starting 5 units below the top edge, so line index 2 sits at Top + 23.
        ''' </summary>
        Private Shared Sub DrawSummary(renderer As CubeSheetRenderer, document As SheetDocument, cone As BridgeConeDesignGeometryResult, bounds As RectangleF)
            BridgeConeDetailDrawingSupport.AddRectangle(document, bounds, True)
            ' The balance strings show gross, removed and net volumes as stored on the cone; the
            ' net is not recomputed here.
            Dim lines As String() = {
                "Площадь откосов: " & BridgeConeDetailDrawingSupport.Number(cone.SlopeArea, "0.###") & " м²",
                "Насыпь: " & Balance(cone.EarthworkGrossVolume, cone.EarthworkRemovedVolume, cone.EarthworkNetVolume),
                "Укрепление по сетке: " & ProtectionGeometricText(cone, True),
                "Укрепление, оценка S×t: " & BridgeConeDetailDrawingSupport.Number(cone.ProtectionVolumeEstimate, "0.###") & " м³",
                "Упор: " & Balance(cone.ConcreteToeVolume, cone.ConcreteToeRemovedVolume, cone.ConcreteToeNetVolume),
                "Рисберма: " & Balance(cone.RiprapVolume, cone.RiprapRemovedVolume, cone.RiprapNetVolume),
                "Лестниц: " & cone.StairGeometries.Count.ToString(CultureInfo.InvariantCulture)
            }
            For i = 0 To lines.Length - 1
                BridgeConeDetailDrawingSupport.AddText(renderer, document, lines(i), bounds.Left + 4.0R, bounds.Top + 5.0R + i * 9.0R, 3.0R, "left", 0.0R)
            Next
        End Sub

        ''' <summary>
        ''' Draws one pre-split chunk of rows under eight column headers. The bounds and widths
        ''' repeat the ones Build used for pagination.
        ''' </summary>
        Private Shared Function BuildQuantityPage(renderer As CubeSheetRenderer, cone As BridgeConeDesignGeometryResult, rows As IReadOnlyList(Of IReadOnlyList(Of String)), pageNumber As Integer, totalPages As Integer) As SheetDocument
            Dim document As SheetDocument = BridgeConeDetailDrawingSupport.CreateDocument(renderer, pageNumber, totalPages, "Ведомость конуса", "Грунт; укрепление; бетон")
            Try
                BridgeConeDetailDrawingSupport.AddTable(renderer, document, RectangleF.FromLTRB(25.0F, 72.0F, 410.0F, 282.0F),
                    {"Элемент", "Тип", "№", "Размеры, м/мм/м²; количество", "Материал, м³", "Без вычета, м³", "Вычтено, м³", "Остаток, м³"},
                    rows, {85.0R, 45.0R, 25.0R, 80.0R, 45.0R, 45.0R, 40.0R, 45.0R}, "Подробная ведомость")
                Return document
            Catch
                document.Dispose()
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Produces the single row list shared by the table and the CSV. The order is: three
        ''' material balance rows; one row per protection layer if protection geometry exists; then,
        ''' for each stair, a total row followed by its detail rows. Dimensions holds metre values
        ''' at full precision for the CSV, while DrawingDimensions holds rounded,
        ''' millimetre-converted text for the sheet.
        ''' </summary>
        Private Shared Function CreateQuantityRows(cone As BridgeConeDesignGeometryResult) As List(Of ConeQuantityRow)
            Dim rows As New List(Of ConeQuantityRow) From {
                MaterialRow("Насыпь", cone.EarthworkGrossVolume, cone.EarthworkRemovedVolume, cone.EarthworkNetVolume),
                MaterialRow("Бетонный упор", cone.ConcreteToeVolume, cone.ConcreteToeRemovedVolume, cone.ConcreteToeNetVolume),
                MaterialRow("Рисберма", cone.RiprapVolume, cone.RiprapRemovedVolume, cone.RiprapNetVolume)
            }
            ' With no protection geometry, no layer rows are added, and the total and summary
            ' lines show "н/д".
            If cone.ProtectionGeometry IsNot Nothing Then
                For Each layerGeometry In cone.ProtectionGeometry.LayerGeometries
                    Dim quantity As BridgeConeProtectionLayerQuantity = layerGeometry.Quantity
                    ' In the Dimensions text a missing equivalent thickness becomes "н/д", while
                    ' the dedicated CSV column gets an empty string.
                    Dim equivalentThicknessText As String =
                        If(Not quantity.EquivalentThickness.HasValue, "н/д", Number(quantity.EquivalentThickness.Value) & " м")
                    ' Metres are converted to millimetres for the sheet. For example, 0.012
                    ' becomes "12 мм".
                    Dim drawingEquivalentThicknessText As String =
                        If(Not quantity.EquivalentThickness.HasValue, "н/д",
                            BridgeConeDetailDrawingSupport.Number(quantity.EquivalentThickness.Value * 1000.0R, "0.###") & " мм")
                    ' The unavailability reason is appended to the dimensions only when there is
                    ' no geometric volume. In that case MaterialVolume is "н/д", which
                    ' DrawingValue cannot parse and therefore passes through unchanged.
                    rows.Add(New ConeQuantityRow() With {
                        .Name = "Укрепление",
                        .Kind = quantity.Material,
                        .Number = quantity.Ordinal.ToString(CultureInfo.InvariantCulture),
                        .Dimensions = "tном=" & Number(quantity.NominalThickness) & " м; tэкв (эквивалентная)=" & equivalentThicknessText & "; Sосн=" & Number(quantity.BaseArea) & " м²; Sверх=" & Number(quantity.TopArea) & " м²; оценка S×t=" & Number(quantity.EstimatedVolume) & " м³" & (If(quantity.HasGeometricVolume, "", "; причина: " & quantity.GeometricVolumeUnavailableReason)),
                        .DrawingDimensions = "tном=" & BridgeConeDetailDrawingSupport.Number(quantity.NominalThickness * 1000.0R, "0.###") & " мм; tэкв (эквивалентная)=" & drawingEquivalentThicknessText & "; Sосн=" & BridgeConeDetailDrawingSupport.Number(quantity.BaseArea, "0.###") & " м²; Sверх=" & BridgeConeDetailDrawingSupport.Number(quantity.TopArea, "0.###") & " м²; S×t=" & BridgeConeDetailDrawingSupport.Number(quantity.EstimatedVolume, "0.###") & " м³" & (If(quantity.HasGeometricVolume, "", "; причина: " & quantity.GeometricVolumeUnavailableReason)),
                        .MaterialVolume = If(Not quantity.HasGeometricVolume, "н/д", RoundTripNumber(quantity.GeometricVolume.Value)),
                        .LayerId = quantity.LayerId,
                        .LayerMaterial = quantity.Material,
                        .LayerOrdinal = quantity.Ordinal.ToString(CultureInfo.InvariantCulture),
                        .LayerNominalThickness = RoundTripNumber(quantity.NominalThickness),
                        .LayerEquivalentThickness = If(Not quantity.EquivalentThickness.HasValue, String.Empty, RoundTripNumber(quantity.EquivalentThickness.Value)),
                        .LayerBaseArea = RoundTripNumber(quantity.BaseArea),
                        .LayerTopArea = RoundTripNumber(quantity.TopArea),
                        .LayerEstimatedVolume = RoundTripNumber(quantity.EstimatedVolume),
                        .LayerGeometricVolume = If(Not quantity.HasGeometricVolume, String.Empty, RoundTripNumber(quantity.GeometricVolume.Value)),
                        .LayerGeometricVolumeUnavailableReason = quantity.GeometricVolumeUnavailableReason
                    })
                Next
            End If
            ' Stairs are numbered from 1 by their position in StairGeometries. The total row and
            ' its detail rows all carry the same number.
            For stairIndex = 0 To cone.StairGeometries.Count - 1
                Dim stair As BridgeConeStairGeometryResult = cone.StairGeometries(stairIndex)
                ' The quantities are calculated here and again, for each stair, in
                ' TotalProtectionAndStairs during Build.
                Dim quantity As BridgeConeStairQuantityResult = BridgeConeStairQuantities.Calculate(stair)
                ' Takes the largest rail section in metres, shown in millimetres. For example,
                ' 0.05 gives "50". With no rail segments the value is 0, so the cell stays empty.
                Dim maxSectionSize As Double = If(stair.RailSegments.Count = 0, 0.0R, stair.RailSegments.Max(Function(item) item.SectionSize))
                ' The stair total row leaves the gross, removed and net volumes empty; its
                ' concrete goes to MaterialVolume.
                rows.Add(New ConeQuantityRow() With {
                    .Name = If(String.IsNullOrWhiteSpace(stair.Name), "Лестница", stair.Name),
                    .Kind = "Итого лестница",
                    .Number = (stairIndex + 1).ToString(CultureInfo.InvariantCulture),
                    .Dimensions = "Проступей=" & quantity.TreadCount.ToString(CultureInfo.InvariantCulture) & "; внутр.=" & quantity.InternalRiserCount.ToString(CultureInfo.InvariantCulture) & "; перех.=" & quantity.LandingTransitionCount.ToString(CultureInfo.InvariantCulture) & If(quantity.RequiresEndConnection, "; внешний Δ=" & Number(quantity.TerminalDrop), String.Empty) & If(quantity.UnknownRailSegmentCount > 0, "; неизвестных перил=" & quantity.UnknownRailSegmentCount.ToString(CultureInfo.InvariantCulture) & "/" & Number(quantity.UnknownRailLength) & " м", String.Empty),
                    .DrawingDimensions = "Проступей=" & quantity.TreadCount.ToString(CultureInfo.InvariantCulture) & "; внутр.=" & quantity.InternalRiserCount.ToString(CultureInfo.InvariantCulture) & "; перех.=" & quantity.LandingTransitionCount.ToString(CultureInfo.InvariantCulture) & If(quantity.RequiresEndConnection, "; внешний Δ=" & BridgeConeDetailDrawingSupport.Number(quantity.TerminalDrop, "0.###") & " м", String.Empty) & If(quantity.UnknownRailSegmentCount > 0, "; неизвестных перил=" & quantity.UnknownRailSegmentCount.ToString(CultureInfo.InvariantCulture) & "/" & BridgeConeDetailDrawingSupport.Number(quantity.UnknownRailLength, "0.###") & " м", String.Empty),
                    .MaterialVolume = Number(quantity.ConcreteVolume),
                    .HandrailLength = Number(quantity.HandrailLength),
                    .PostCount = quantity.PostCount.ToString(CultureInfo.InvariantCulture),
                    .SectionSize = If(maxSectionSize > 0, Number(maxSectionSize * 1000.0R), ""),
                    .RequiresEndConnection = If(quantity.RequiresEndConnection, "да", "нет"),
                    .TerminalDrop = Number(quantity.TerminalDrop),
                    .UnknownCount = quantity.UnknownRailSegmentCount.ToString(CultureInfo.InvariantCulture),
                    .UnknownLength = Number(quantity.UnknownRailLength),
                    .Treads = quantity.TreadCount.ToString(CultureInfo.InvariantCulture),
                    .InternalRisers = quantity.InternalRiserCount.ToString(CultureInfo.InvariantCulture),
                    .LandingTransitions = quantity.LandingTransitionCount.ToString(CultureInfo.InvariantCulture)
                })
                ' Flight rows describe tread geometry: width, rise and tread depth, run, and tread
                ' counts. Every other owner kind is shown as length × width and area.
                For Each details In quantity.Rows
                    rows.Add(New ConeQuantityRow() With {
                        .Name = If(String.IsNullOrWhiteSpace(stair.Name), "Лестница", stair.Name),
                        .Kind = details.Name,
                        .Number = (stairIndex + 1).ToString(CultureInfo.InvariantCulture),
                        .Dimensions = If(details.OwnerKind = BridgeConeStairQuantityOwnerKind.Flight,
                            "B=" & Number(details.Width) & "; h/b=" & Number(details.Rise) & "/" & Number(details.TreadDepth) & "; L/Δ=" & Number(details.HorizontalRun) & "/" & Number(details.VerticalRun) & "; N=" & details.TreadCount.ToString(CultureInfo.InvariantCulture) & "; внутр.=" & details.InternalRiserCount.ToString(CultureInfo.InvariantCulture) & "; перех.=" & details.LandingTransitionCount.ToString(CultureInfo.InvariantCulture),
                            "L×B=" & Number(details.Length) & "×" & Number(details.Width) & "; S=" & Number(details.Area)),
                        .DrawingDimensions = If(details.OwnerKind = BridgeConeStairQuantityOwnerKind.Flight,
                            "B=" & BridgeConeDetailDrawingSupport.Number(details.Width, "0.###") & " м; h/b=" & BridgeConeDetailDrawingSupport.Number(details.Rise * 1000.0R, "0.###") & "/" & BridgeConeDetailDrawingSupport.Number(details.TreadDepth * 1000.0R, "0.###") & " мм; L/Δ=" & BridgeConeDetailDrawingSupport.Number(details.HorizontalRun, "0.###") & "/" & BridgeConeDetailDrawingSupport.Number(details.VerticalRun, "0.###") & " м; N=" & details.TreadCount.ToString(CultureInfo.InvariantCulture) & "; внутр.=" & details.InternalRiserCount.ToString(CultureInfo.InvariantCulture) & "; перех.=" & details.LandingTransitionCount.ToString(CultureInfo.InvariantCulture),
                            "L×B=" & BridgeConeDetailDrawingSupport.Number(details.Length, "0.###") & "×" & BridgeConeDetailDrawingSupport.Number(details.Width, "0.###") & " м; S=" & BridgeConeDetailDrawingSupport.Number(details.Area, "0.###") & " м²"),
                        .MaterialVolume = Number(details.ConcreteVolume),
                        .HandrailLength = Number(details.HandrailLength),
                        .PostCount = details.PostCount.ToString(CultureInfo.InvariantCulture),
                        .SectionSize = If(details.SectionSize > 0, Number(details.SectionSize * 1000.0R), ""),
                        .Treads = details.TreadCount.ToString(CultureInfo.InvariantCulture),
                        .InternalRisers = details.InternalRiserCount.ToString(CultureInfo.InvariantCulture),
                        .LandingTransitions = details.LandingTransitionCount.ToString(CultureInfo.InvariantCulture)
                    })
                Next
            Next
            Return rows
        End Function

        ''' <summary>
        ''' Sets only the balance columns and leaves MaterialVolume and the dimensions empty, so
        ''' those table cells are blank.
        ''' </summary>
        Private Shared Function MaterialRow(name As String, gross As Double, removed As Double, net As Double) As ConeQuantityRow
            Return New ConeQuantityRow() With {.Name = name, .Kind = "Материал", .GrossVolume = Number(gross), .RemovedVolume = Number(removed), .NetVolume = Number(net)}
        End Function

        ''' <summary>
        ''' Maps a row to the eight table columns. DrawingDimensions is preferred, with a fallback
        ''' to Dimensions when it is empty. The four numeric columns are reformatted by
        ''' DrawingValue.
        ''' </summary>
        Private Shared Function TableRow(row As ConeQuantityRow) As IReadOnlyList(Of String)
            Return {
                row.Name, row.Kind, row.Number,
                If(String.IsNullOrEmpty(row.DrawingDimensions), row.Dimensions, row.DrawingDimensions),
                DrawingValue(row.MaterialVolume),
                DrawingValue(row.GrossVolume),
                DrawingValue(row.RemovedVolume),
                DrawingValue(row.NetVolume)
            }
        End Function

        ''' <summary>
        ''' Reformats a stored invariant-culture number to the sheet format "0.###". Blank input
        ''' gives an empty cell, and any text that does not parse as a number, such as "н/д", is
        ''' returned as it is.
        ''' </summary>
        Private Shared Function DrawingValue(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then Return String.Empty
            Dim parsed As Double
            If Double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, parsed) Then
                Return BridgeConeDetailDrawingSupport.Number(parsed, "0.###")
            End If

            Return value
        End Function

        ''' <summary>
        ''' Takes outlines from the first source that applies. Subtracted parts, when any exist, are
        ''' unioned even if none has this kind. Otherwise facets give their top triangles' free
        ''' edges. Failing both, the top grids are outlined.
        ''' </summary>
        Private Shared Function MaterialPlanBoundaries(cone As BridgeConeDesignGeometryResult, concrete As Boolean) As List(Of List(Of PointF))
            If cone.SupportSubtractedParts.Count > 0 Then
                Return ActualPlanBoundaries(
                    cone,
                    If(concrete, BridgeConeSubtractedPartKind.ConcreteToe, BridgeConeSubtractedPartKind.Riprap))
            End If

            Dim facets As List(Of BridgeConeTerrainConformingCell) = AllFacets(cone, concrete)
            ' This branch returns separate two-point segments, not closed rings; they still draw
            ' correctly as polylines.
            If facets.Count > 0 Then Return BoundaryFromTriangles(facets.Select(Function(item) item.TopTriangle))
            Dim lines As New List(Of List(Of PointF))()
            ' The cone-level grid is used only when there are no side geometries. Once side
            ' geometries exist, only their grids are outlined.
            If cone.ToeSideGeometries.Count = 0 Then
                Dim fallback As List(Of List(Of BridgeConeDesignPoint)) = If(concrete, cone.ToeTopGrid, cone.RiprapTopGrid)
                If fallback.Count > 0 Then lines.Add(GridBoundary(fallback))

                Return lines
            End If

            For Each item In cone.ToeSideGeometries
                Dim grid As List(Of List(Of BridgeConeDesignPoint)) = If(concrete, item.ToeTopGrid, item.RiprapTopGrid)
                If grid.Count > 0 Then lines.Add(GridBoundary(grid))
            Next

            Return lines
        End Function

        ''' <summary>
        ''' Projects the triangles of one part kind onto the plan. It drops triangles that are
        ''' degenerate in plan, unions the rest, and returns the exterior and hole rings of each
        ''' resulting polygon as closed point lists.
        ''' </summary>
        Private Shared Function ActualPlanBoundaries(cone As BridgeConeDesignGeometryResult, kind As BridgeConeSubtractedPartKind) As List(Of List(Of PointF))
            Dim factory As New NetTopologySuite.Geometries.GeometryFactory()
            Dim polygons As New List(Of Geometry)()
            For Each triangle In Faces(cone, kind)
                If triangle.Count <> 3 Then Continue For
                ' This is the 2D cross product, twice the signed triangle area. For (0,0), (1,0),
                ' (0,1) it is 1. Vertical faces give about 0 and are skipped.
                Dim cross As Double =
                    (triangle(1).X - triangle(0).X) * (triangle(2).Y - triangle(0).Y) -
                    (triangle(1).Y - triangle(0).Y) * (triangle(2).X - triangle(0).X)
                If Math.Abs(cross) <= Tolerance Then Continue For

                ' The first coordinate is repeated at the end because a polygon shell must be a
                ' closed ring.
                Dim coordinates(3) As Coordinate
                coordinates(0) = New Coordinate(triangle(0).X, triangle(0).Y)
                coordinates(1) = New Coordinate(triangle(1).X, triangle(1).Y)
                coordinates(2) = New Coordinate(triangle(2).X, triangle(2).Y)
                coordinates(3) = New Coordinate(triangle(0).X, triangle(0).Y)
                polygons.Add(factory.CreatePolygon(coordinates))
            Next

            If polygons.Count = 0 Then Return New List(Of List(Of PointF))()
            ' Merging the triangles removes their shared inner edges, leaving only the outline of
            ' the combined footprint.
            Dim union As Geometry = UnaryUnionOp.Union(polygons)
            If union Is Nothing OrElse union.IsEmpty Then Return New List(Of List(Of PointF))()

            Dim lines As New List(Of List(Of PointF))()
            ' The union may be a single Polygon or a multi-part geometry. Iterating NumGeometries
            ' covers both, and any part that is not a polygon is skipped.
            For geometryIndex = 0 To union.NumGeometries - 1
                Dim polygon As Polygon = TryCast(union.GetGeometryN(geometryIndex), Polygon)
                If polygon Is Nothing Then Continue For

                AddPlanRing(lines, polygon.ExteriorRing)
                For holeIndex = 0 To polygon.NumInteriorRings - 1
                    AddPlanRing(lines, polygon.GetInteriorRingN(holeIndex))
                Next
            Next

            Return lines
        End Function

        ''' <summary>
        ''' Converts a ring to single precision and removes redundant vertices. It is kept only if
        ''' at least 4 points remain, which means a closed ring with three or more distinct corners.
        ''' </summary>
        Private Shared Sub AddPlanRing(target As List(Of List(Of PointF)), ring As LineString)
            If ring Is Nothing OrElse ring.IsEmpty Then Return
            Dim line As List(Of PointF) = ring.Coordinates.Select(Function(point) New PointF(CSng(point.X), CSng(point.Y))).ToList()
            line = SimplifyPlanRing(line)
            If line.Count >= 4 Then target.Add(line)
        End Sub

        ''' <summary>
        ''' Removes zero-length and collinear vertices from a closed ring, repeating until a full
        ''' pass changes nothing or only 3 vertices remain, and then closes the ring again. For
        ''' example, the ring (0,0) (1,0) (2,0) (2,2) (0,2) (0,0) loses (1,0) and becomes (0,0)
        ''' (2,0) (2,2) (0,2) (0,0).
        ''' </summary>
        Private Shared Function SimplifyPlanRing(points As List(Of PointF)) As List(Of PointF)
            If points.Count < 4 Then Return points
            ' Expects the last point to repeat the first, as NTS ring coordinates do, and drops it
            ' so that the wrap-around neighbours are correct.
            Dim result As List(Of PointF) = points.Take(points.Count - 1).ToList()
            Dim changed As Boolean = True
            While changed AndAlso result.Count > 3
                changed = False
                ' Walking backwards means RemoveAt never shifts a vertex that this pass has yet to
                ' visit.
                For index = result.Count - 1 To 0 Step -1
                    Dim previous As PointF = result((index + result.Count - 1) Mod result.Count)
                    Dim current As PointF = result(index)
                    Dim [next] As PointF = result((index + 1) Mod result.Count)
                    Dim inX As Double = current.X - previous.X
                    Dim inY As Double = current.Y - previous.Y
                    Dim outX As Double = [next].X - current.X
                    Dim outY As Double = [next].Y - current.Y
                    Dim scale = Math.Sqrt(inX * inX + inY * inY) + Math.Sqrt(outX * outX + outY * outY)
                    ' The cross product of the incoming and outgoing edges is compared with
                    ' Tolerance times their summed length, so the collinearity test does not
                    ' depend on edge length.
                    If scale <= Tolerance OrElse Math.Abs(inX * outY - inY * outX) <= Tolerance * scale Then
                        result.RemoveAt(index)
                        changed = True
                    End If
                Next
            End While
            ' Closes the simplified ring again by repeating its first vertex.
            If result.Count > 0 Then result.Add(result(0))
            Return result
        End Function

        ''' <summary>
        ''' Counts each undirected 3D edge across all triangles. Edges used by exactly one triangle
        ''' lie on the outline, and each is returned as its own two-point segment. Keys include Z,
        ''' so edges that coincide in plan but differ in height are counted apart. They are then
        ''' deduplicated by their 2D key.
        ''' </summary>
        Private Shared Function BoundaryFromTriangles(triangles As IEnumerable(Of List(Of BridgeConeDesignPoint))) As List(Of List(Of PointF))
            Dim edges As New Dictionary(Of String, EdgeValue)(StringComparer.Ordinal)
            For Each triangle In triangles
                If triangle Is Nothing OrElse triangle.Count <> 3 Then Continue For
                For edgeIndex = 0 To 2
                    Dim first As BridgeConeDesignPoint = triangle(edgeIndex)
                    Dim last As BridgeConeDesignPoint = triangle((edgeIndex + 1) Mod 3)
                    Dim key As String = EdgeKey3(first, last)
                    Dim value As EdgeValue = Nothing
                    ' EdgeValue is a reference type, so incrementing Count changes the entry
                    ' stored in the dictionary.
                    If edges.TryGetValue(key, value) Then value.Count += 1 Else edges.Add(key, New EdgeValue(first, last))
                Next
            Next

            Dim result As New List(Of List(Of PointF))()
            Dim usedEdges As New HashSet(Of String)(StringComparer.Ordinal)
            ' For example, two triangles forming a square share their diagonal (Count = 2), which
            ' leaves four outer edges with Count = 1.
            For Each edge In edges.Values.Where(Function(item) item.Count = 1)
                Dim first As New PointF(CSng(edge.First.X), CSng(edge.First.Y))
                Dim last As New PointF(CSng(edge.Last.X), CSng(edge.Last.Y))
                If Distance(first, last) <= Tolerance Then Continue For

                Dim key = EdgeKey2(first, last)
                If usedEdges.Add(key) Then result.Add(New List(Of PointF) From {first, last})
            Next

            Return result
        End Function

        ''' <summary>
        ''' Walks the grid perimeter: the first row forward, the last point of each later row, the
        ''' last row reversed, and then the first point of each row back up to the start. For a 3×3
        ''' grid this gives 10 points that end on the starting point, with the far corner listed
        ''' twice. A single-row grid returns just that row. The callers guarantee that the grid has
        ''' at least one row.
        ''' </summary>
        Private Shared Function GridBoundary(grid As List(Of List(Of BridgeConeDesignPoint))) As List(Of PointF)
            Dim points As New List(Of BridgeConeDesignPoint)()
            points.AddRange(grid(0))
            For rowIndex = 1 To grid.Count - 1
                points.Add(grid(rowIndex)(grid(rowIndex).Count - 1))
            Next

            If grid.Count > 1 Then points.AddRange(grid(grid.Count - 1).AsEnumerable().Reverse())
            For rowIndex = grid.Count - 2 To 0 Step -1
                points.Add(grid(rowIndex)(0))
            Next

            Return ToPlan(points, False)
        End Function

        ''' <summary>
        ''' Drops Z. Nothing gives an empty list. A line is closed only when asked, when it has more
        ''' than 2 points, and when its ends differ.
        ''' </summary>
        Private Shared Function ToPlan(points As IEnumerable(Of BridgeConeDesignPoint), close As Boolean) As List(Of PointF)
            If points Is Nothing Then Return New List(Of PointF)()

            Dim result As List(Of PointF) = points.Select(Function(point) New PointF(CSng(point.X), CSng(point.Y))).ToList()
            If close AndAlso result.Count > 2 AndAlso Distance(result(0), result(result.Count - 1)) > Tolerance Then result.Add(result(0))

            Return result
        End Function

        ''' <summary>
        ''' Combines the cone-level facets with those of every side geometry. True picks toe facets
        ''' and False riprap facets.
        ''' </summary>
        Private Shared Function AllFacets(cone As BridgeConeDesignGeometryResult, concrete As Boolean) As List(Of BridgeConeTerrainConformingCell)
            Dim result As New List(Of BridgeConeTerrainConformingCell)()
            result.AddRange(If(concrete, cone.ToeFacets, cone.RiprapFacets))
            For Each item In cone.ToeSideGeometries
                result.AddRange(If(concrete, item.ToeFacets, item.RiprapFacets))
            Next

            Return result
        End Function

        ''' <summary>
        ''' Returns a lazy query, so each caller enumerates SupportSubtractedParts again.
        ''' </summary>
        Private Shared Function Faces(cone As BridgeConeDesignGeometryResult, kind As BridgeConeSubtractedPartKind) As IEnumerable(Of List(Of BridgeConeDesignPoint))
            Return cone.SupportSubtractedParts.
                Where(Function(item) item.Kind = kind).
                SelectMany(Function(item) item.FaceTriangles)
        End Function

        ''' <summary>
        ''' The horizontal axis is the unsigned plan distance from the origin. For example, a point
        ''' at (3,4) from an origin at (0,0) maps to X = 5. Points behind the origin therefore fold
        ''' onto positive X.
        ''' </summary>
        Private Shared Function ProjectRow(row As IEnumerable(Of BridgeConeDesignPoint), origin As BridgeConeDesignPoint) As List(Of PointF)
            Return row.Select(Function(point) New PointF(
                CSng(Math.Sqrt((point.X - origin.X) ^ 2 + (point.Y - origin.Y) ^ 2)),
                CSng(point.Z))).ToList()
        End Function

        ''' <summary>
        ''' Wraps each cut segment in a SectionLine with the given drawing flags.
        ''' </summary>
        Private Shared Sub AddTriangleSections(
            target As List(Of SectionLine),
            faces As IEnumerable(Of List(Of BridgeConeDesignPoint)),
            origin As BridgeConeDesignPoint,
            directionPoint As BridgeConeDesignPoint,
            outwardOnly As Boolean,
            thick As Boolean,
            hidden As Boolean)
            For Each line In TriangleSections(faces, origin, directionPoint, outwardOnly)
                target.Add(New SectionLine(line, thick, hidden))
            Next
        End Sub

        ''' <summary>
        ''' Cuts each triangle with the vertical plane through the origin along the unit direction
        ''' toward directionPoint. It collects vertices lying on the plane and strict edge
        ''' crossings, keeps only triangles that yield exactly two distinct points, and maps them to
        ''' (signed distance along the direction, Z).
        ''' </summary>
        Private Shared Function TriangleSections(
            faces As IEnumerable(Of List(Of BridgeConeDesignPoint)),
            origin As BridgeConeDesignPoint,
            directionPoint As BridgeConeDesignPoint,
            outwardOnly As Boolean) As List(Of List(Of PointF))
            Dim directionX As Double = directionPoint.X - origin.X
            Dim directionY As Double = directionPoint.Y - origin.Y
            Dim length = Math.Sqrt(directionX * directionX + directionY * directionY)
            ' Coincident origin and direction points, for example a one-point row, give no
            ' direction and so no cuts.
            If length <= Tolerance Then Return New List(Of List(Of PointF))()

            directionX /= length
            directionY /= length
            Dim result As New List(Of List(Of PointF))()
            Dim keys As New HashSet(Of String)(StringComparer.Ordinal)
            For Each triangle In faces
                If triangle Is Nothing OrElse triangle.Count <> 3 Then Continue For

                Dim points As New List(Of PointF)()
                For edgeIndex = 0 To 2
                    Dim first As BridgeConeDesignPoint = triangle(edgeIndex)
                    Dim last As BridgeConeDesignPoint = triangle((edgeIndex + 1) Mod 3)
                    ' This is the signed perpendicular distance of a vertex from the cutting
                    ' plane: positive on one side, negative on the other, and near zero on the
                    ' plane.
                    Dim firstValue As Double = directionX * (first.Y - origin.Y) - directionY * (first.X - origin.X)
                    Dim lastValue As Double = directionX * (last.Y - origin.Y) - directionY * (last.X - origin.X)
                    If Math.Abs(firstValue) <= Tolerance Then AddUnique(points, SectionPoint(first, origin, directionX, directionY))
                    ' A crossing needs strictly opposite signs. With values 2 and -1 the ratio is
                    ' 2/(2+1) = 2/3 of the way along the edge.
                    If firstValue * lastValue < -0.0000000000000001 Then
                        Dim ratio As Double = firstValue / (firstValue - lastValue)
                        AddUnique(points, SectionPoint(New BridgeConeDesignPoint(
                                          first.X + (last.X - first.X) * ratio,
                                          first.Y + (last.Y - first.Y) * ratio,
                                          first.Z + (last.Z - first.Z) * ratio), origin, directionX, directionY))
                    End If
                Next
                ' Triangles that touch the plane at one vertex, or lie in it (three points),
                ' produce no segment.
                If points.Count <> 2 Then Continue For

                points = points.OrderBy(Function(item) item.X).ToList()
                ' Outward-only cuts drop segments entirely behind the origin and clip those that
                ' straddle it. For example, (-1, 10) to (3, 14) has span 4 and ratio 0.25, and is
                ' clipped to (0, 11) to (3, 14).
                If outwardOnly Then
                    If points(1).X < -0.00000001 Then Continue For
                    If points(0).X < 0.0F Then
                        Dim span As Double = points(1).X - points(0).X
                        If span <= Tolerance Then Continue For

                        Dim ratio As Double = (-points(0).X) / span
                        points(0) = New PointF(0.0F, CSng(points(0).Y + (points(1).Y - points(0).Y) * ratio))
                    End If
                End If

                ' Adjacent triangles can yield the same segment, and the 2D key keeps only one
                ' copy.
                Dim key = EdgeKey2(points(0), points(1))
                If keys.Add(key) Then result.Add(points)
            Next

            Return result
        End Function

        ''' <summary>
        ''' Takes the top and bottom rows at rowIndex from the cone-level grids. Failing that, it
        ''' uses the first side geometry whose boundary row range contains rowIndex and converts the
        ''' index to that geometry's local numbering. For example, first boundary row 4 and rowIndex
        ''' 6 give local row 2. The top is drawn thick only for concrete, and the bottom is always
        ''' hidden.
        ''' </summary>
        Private Shared Sub AddGridSection(target As List(Of SectionLine), cone As BridgeConeDesignGeometryResult, rowIndex As Integer, origin As BridgeConeDesignPoint, concrete As Boolean)
            Dim topRow As List(Of BridgeConeDesignPoint) =
                If(concrete, cone.ToeTopGrid, cone.RiprapTopGrid).ElementAtOrDefault(rowIndex)
            Dim bottomRow As List(Of BridgeConeDesignPoint) =
                If(concrete, cone.ToeBottomGrid, cone.RiprapBottomGrid).ElementAtOrDefault(rowIndex)
            If topRow Is Nothing Then
                Dim item As BridgeConeToeSideGeometry =
                    cone.ToeSideGeometries.FirstOrDefault(Function(value) rowIndex >= value.FirstBoundaryRowIndex AndAlso rowIndex <= value.LastBoundaryRowIndex)
                If item IsNot Nothing Then
                    Dim localRowIndex As Integer = rowIndex - item.FirstBoundaryRowIndex
                    topRow = If(concrete, item.ToeTopGrid, item.RiprapTopGrid).ElementAtOrDefault(localRowIndex)
                    bottomRow = If(concrete, item.ToeBottomGrid, item.RiprapBottomGrid).ElementAtOrDefault(localRowIndex)
                End If
            End If
            If topRow IsNot Nothing AndAlso topRow.Count > 0 Then target.Add(New SectionLine(ProjectRow(topRow, origin), concrete, False))
            If bottomRow IsNot Nothing AndAlso bottomRow.Count > 0 Then target.Add(New SectionLine(ProjectRow(bottomRow, origin), False, True))
        End Sub

        ''' <summary>
        ''' The dot product with the unit direction gives a signed distance, unlike ProjectRow's
        ''' unsigned one. The two agree for points ahead of the origin.
        ''' </summary>
        Private Shared Function SectionPoint(point As BridgeConeDesignPoint, origin As BridgeConeDesignPoint, dx As Double, dy As Double) As PointF
            Return New PointF(CSng((point.X - origin.X) * dx + (point.Y - origin.Y) * dy), CSng(point.Z))
        End Function

        ''' <summary>
        ''' Points within Tolerance of one already in the list count as the same point.
        ''' </summary>
        Private Shared Sub AddUnique(target As List(Of PointF), point As PointF)
            If Not target.Any(Function(item) Distance(item, point) <= Tolerance) Then target.Add(point)
        End Sub

        Private Shared Function Distance(first As PointF, last As PointF) As Double
            Dim dx As Double = last.X - first.X
            Dim dy As Double = last.Y - first.Y
            Return Math.Sqrt(dx * dx + dy * dy)
        End Function

        ''' <summary>
        ''' Orders the two point keys so that both directions of an edge give one key.
        ''' </summary>
        Private Shared Function EdgeKey3(first As BridgeConeDesignPoint, last As BridgeConeDesignPoint) As String
            Dim a As String = PointKey3(first)
            Dim b As String = PointKey3(last)
            Return If(StringComparer.Ordinal.Compare(a, b) <= 0, a & "|" & b, b & "|" & a)
        End Function

        ''' <summary>
        ''' Rounding to 8 decimals before the round-trip format lets coordinates with tiny floating
        ''' differences share a key.
        ''' </summary>
        Private Shared Function PointKey3(point As BridgeConeDesignPoint) As String
            Return Math.Round(point.X, 8).ToString("R", CultureInfo.InvariantCulture) & ":" & Math.Round(point.Y, 8).ToString("R", CultureInfo.InvariantCulture) & ":" & Math.Round(point.Z, 8).ToString("R", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Plan-only key rounded to 6 decimals, coarser than EdgeKey3 because the values are
        ''' already single precision. Like EdgeKey3, it does not depend on direction.
        ''' </summary>
        Private Shared Function EdgeKey2(first As PointF, last As PointF) As String
            Dim a As String = Math.Round(CDbl(first.X), 6).ToString("R", CultureInfo.InvariantCulture) & ":" & Math.Round(CDbl(first.Y), 6).ToString("R", CultureInfo.InvariantCulture)
            Dim b As String = Math.Round(CDbl(last.X), 6).ToString("R", CultureInfo.InvariantCulture) & ":" & Math.Round(CDbl(last.Y), 6).ToString("R", CultureInfo.InvariantCulture)
            Return If(StringComparer.Ordinal.Compare(a, b) <= 0, a & "|" & b, b & "|" & a)
        End Function

        ''' <summary>
        ''' Roles without a caption fall back to the enum member name.
        ''' </summary>
        Private Shared Function RoleName(role As BridgeConeDesignSectionRole) As String
            Select Case role
                Case BridgeConeDesignSectionRole.Left
                    Return "слева"
                Case BridgeConeDesignSectionRole.Front
                    Return "по фасаду"
                Case BridgeConeDesignSectionRole.Right
                    Return "справа"
                Case Else
                    Return role.ToString()
            End Select
        End Function

        ''' <summary>
        ''' Formats "gross − removed = net м³" from the three stored values, each rounded to the
        ''' "0.###" format.
        ''' </summary>
        Private Shared Function Balance(gross As Double, removed As Double, net As Double) As String
            Return BridgeConeDetailDrawingSupport.Number(gross, "0.###") & " − " & BridgeConeDetailDrawingSupport.Number(removed, "0.###") & " = " & BridgeConeDetailDrawingSupport.Number(net, "0.###") & " м³"
        End Function

        ''' <summary>
        ''' Gives "н/д" when there is no protection geometry or no grid volume. The drawing flag
        ''' chooses rounded sheet text or round-trip text.
        ''' </summary>
        Private Shared Function ProtectionGeometricText(cone As BridgeConeDesignGeometryResult, drawing As Boolean) As String
            If cone.ProtectionGeometry Is Nothing OrElse Not cone.ProtectionGeometry.HasGeometricVolume Then Return "н/д"
            Dim value As Double = cone.ProtectionGeometry.GeometricVolume.Value
            Return (If(drawing, BridgeConeDetailDrawingSupport.Number(value, "0.###"), RoundTripNumber(value))) & " м³"
        End Function

        ''' <summary>
        ''' Stair concrete is added only when the protection grid volume exists; otherwise the whole
        ''' total is "н/д", even if stairs have volume.
        ''' </summary>
        Private Shared Function TotalProtectionAndStairs(cone As BridgeConeDesignGeometryResult, drawing As Boolean) As String
            If cone.ProtectionGeometry Is Nothing OrElse Not cone.ProtectionGeometry.HasGeometricVolume Then Return "н/д"
            Dim total As Double = cone.ProtectionGeometry.GeometricVolume.Value + cone.StairGeometries.Sum(Function(item) BridgeConeStairQuantities.Calculate(item).ConcreteVolume)
            Return If(drawing, BridgeConeDetailDrawingSupport.Number(total, "0.###"), RoundTripNumber(total))
        End Function

        ''' <summary>
        ''' Writes invariant-culture text with up to 15 fractional digits and no trailing zeros. For
        ''' example, 2.5 gives "2.5" and 3.0 gives "3".
        ''' </summary>
        Private Shared Function Number(value As Double) As String
            Return value.ToString("0.###############", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' The "R" format writes a double that parses back to the same value.
        ''' </summary>
        Private Shared Function RoundTripNumber(value As Double) As String
            Return value.ToString("R", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Quotes a field only when it contains ';', a quote, CR or LF, doubling any inner quotes.
        ''' For example, a;"b becomes "a;""b". Nothing becomes an empty field.
        ''' </summary>
        Private Shared Function Csv(value As String) As String
            Dim text As String = If(value, String.Empty)
            Return If(text.IndexOfAny({";"c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0, text, """" & text.Replace("""", New String(""""c, 2)) & """")
        End Function

        ''' <summary>
        ''' One polyline in section coordinates, with X as distance along the cut and Y as height,
        ''' plus the drawing flags passed to AddPolyline.
        ''' </summary>
        Private NotInheritable Class SectionLine
            Public Sub New(points As List(Of PointF), thick As Boolean, hidden As Boolean)
                Me.Points = points
                Me.Thick = thick
                Me.Hidden = hidden
            End Sub

            Public ReadOnly Property Points As List(Of PointF)
            Public ReadOnly Property Thick As Boolean
            Public ReadOnly Property Hidden As Boolean
        End Class

        ''' <summary>
        ''' Holds an edge's endpoints as first seen and a mutable count of how many triangles use
        ''' it.
        ''' </summary>
        Private NotInheritable Class EdgeValue
            Public Sub New(first As BridgeConeDesignPoint, last As BridgeConeDesignPoint)
                Me.First = first
                Me.Last = last
                Count = 1
            End Sub

            Public ReadOnly Property First As BridgeConeDesignPoint
            Public ReadOnly Property Last As BridgeConeDesignPoint
            Public Property Count As Integer
        End Class

        ''' <summary>
        ''' All values are stored as pre-formatted strings that default to empty, so columns that do
        ''' not apply to a row kind stay blank in both the table and the CSV.
        ''' </summary>
        Private NotInheritable Class ConeQuantityRow
            Public Property Name As String = String.Empty
            Public Property Kind As String = String.Empty
            Public Property Number As String = String.Empty
            Public Property Dimensions As String = String.Empty
            Public Property DrawingDimensions As String = String.Empty
            Public Property MaterialVolume As String = String.Empty
            Public Property HandrailLength As String = String.Empty
            Public Property PostCount As String = String.Empty
            Public Property SectionSize As String = String.Empty
            Public Property GrossVolume As String = String.Empty
            Public Property RemovedVolume As String = String.Empty
            Public Property NetVolume As String = String.Empty
            Public Property RequiresEndConnection As String = String.Empty
            Public Property TerminalDrop As String = String.Empty
            Public Property UnknownCount As String = String.Empty
            Public Property UnknownLength As String = String.Empty
            Public Property Treads As String = String.Empty
            Public Property InternalRisers As String = String.Empty
            Public Property LandingTransitions As String = String.Empty
            Public Property LayerId As String = String.Empty
            Public Property LayerMaterial As String = String.Empty
            Public Property LayerOrdinal As String = String.Empty
            Public Property LayerNominalThickness As String = String.Empty
            Public Property LayerEquivalentThickness As String = String.Empty
            Public Property LayerBaseArea As String = String.Empty
            Public Property LayerTopArea As String = String.Empty
            Public Property LayerEstimatedVolume As String = String.Empty
            Public Property LayerGeometricVolume As String = String.Empty
            Public Property LayerGeometricVolumeUnavailableReason As String = String.Empty
        End Class

    End Class

End Namespace
