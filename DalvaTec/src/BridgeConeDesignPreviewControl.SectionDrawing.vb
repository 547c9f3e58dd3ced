' Draws the section, plan and 3D views of the bridge cone preview from the shared geometry state
' (geometryValue, sectionRoleValue, stairGeometryValue). DrawSection chooses between a stair-axis
' profile and a cross-section through one row of the design grid. For a grid row, it turns each 3D
' point into a (horizontal distance from the row's first point, elevation) pair, fits one set of
' bounds around every line and then draws with MapPoint. The grid helpers supply the same toe and
' riprap grids to both the plan and section drawing.
Imports System.Drawing.Drawing2D
Imports System.Globalization

Partial Public NotInheritable Class BridgeConeDesignPreviewControl
    Inherits Control

#Region "Геометрия макетов"

    ''' <summary>
    ''' Draws the stair-axis profile when a stair has a usable profile or components. Otherwise it
    ''' cuts a section along one design-grid row and overlays the ground, concrete toe, riprap and
    ''' earthwork traces, using the same distance-from-origin convention for all of them.
    ''' </summary>
    Private Sub DrawSection(graphics As Graphics)

        ' The explicitly set stair geometry takes priority; if there is none, the first preview
        ' stair is used, and it may be Nothing.
        Dim stair = If(
            stairGeometryValue,
            PreviewStairs().FirstOrDefault())

        ' A stair with only one walking-profile point and no components has nothing to draw along
        ' its axis, so the grid section is used instead.
        If stair IsNot Nothing AndAlso
           (stair.WalkingProfile.Count > 1 OrElse
            stair.Components.Count > 0) Then
            DrawStairSection(graphics, stair)
            Return
        End If

        Dim rowIndex As Integer
        ' If the current role has no mapped row, the middle row is used: with 7 design rows, 7 \ 2
        ' gives row 3.
        If Not geometryValue.SectionRowIndices.TryGetValue(sectionRoleValue, rowIndex) Then
            rowIndex = geometryValue.DesignGrid.Count \ 2
        End If

        Dim designLine = geometryValue.DesignGrid(rowIndex)
        Dim groundLine = geometryValue.GroundGrid(rowIndex)
        ' Distances are measured in plan only (X and Y), so Z stays the vertical axis. For
        ' example, a point at (3, 4) from the origin plots at distance 5. The ground row is read
        ' with the same index, so it needs at least as many points as the design row.
        Dim origin = designLine(0)
        Dim designPoints As New List(Of BridgeConeDesignPoint)()
        Dim groundPoints As New List(Of BridgeConeDesignPoint)()
        For index = 0 To designLine.Count - 1
            Dim distance = Math.Sqrt(
                (designLine(index).X - origin.X) ^ 2 +
                (designLine(index).Y - origin.Y) ^ 2)
            designPoints.Add(
                New BridgeConeDesignPoint(
                    distance, designLine(index).Z, 0))
            groundPoints.Add(
                New BridgeConeDesignPoint(
                    distance, groundLine(index).Z, 0))
        Next
        ' These are fallback outlines taken directly from the toe and riprap grids. They are
        ' cleared below whenever a more exact source of section segments exists.
        Dim concreteTopSection =
            SectionGridLine(True, True, rowIndex, origin)
        Dim concreteBottomSection =
            SectionGridLine(True, False, rowIndex, origin)
        Dim riprapTopSection =
            SectionGridLine(False, True, rowIndex, origin)
        Dim riprapBottomSection =
            SectionGridLine(False, False, rowIndex, origin)

        Dim hasConcreteToe = AllFacets(True).Count > 0
        Dim hasRiprap = AllFacets(False).Count > 0
        Dim concreteSegments As List(Of List(Of BridgeConeDesignPoint))
        Dim riprapSegments As List(Of List(Of BridgeConeDesignPoint))
        Dim earthworkSegments As New List(Of List(Of BridgeConeDesignPoint))()

        ' When support-subtraction results exist, every part is cut from its subtracted triangle
        ' faces along the line from the origin to the row's last design point. Earthwork segments
        ' are produced only in this branch.
        If HasSupportSubtractionResults() Then
            earthworkSegments = TriangleSectionSegments(
                SubtractedFaces(BridgeConeSubtractedPartKind.EarthworkCore),
                origin,
                designLine(designLine.Count - 1),
                False)
            concreteSegments = TriangleSectionSegments(
                SubtractedFaces(BridgeConeSubtractedPartKind.ConcreteToe),
                origin,
                designLine(designLine.Count - 1),
                True)
            riprapSegments = TriangleSectionSegments(
                SubtractedFaces(BridgeConeSubtractedPartKind.Riprap),
                origin,
                designLine(designLine.Count - 1),
                True)
            ' The grid outlines are dropped here so that the subtracted-face segments are the only
            ' toe and riprap traces.
            concreteTopSection.Clear()
            concreteBottomSection.Clear()
            riprapTopSection.Clear()
            riprapBottomSection.Clear()
        Else
            ' Without subtraction results, concrete and riprap segments come from their facets
            ' along the same origin-to-end line, and the earthwork list stays empty.
            concreteSegments = FacetSectionSegments(
                True,
                origin,
                designLine(designLine.Count - 1))
            riprapSegments = FacetSectionSegments(
                False,
                origin,
                designLine(designLine.Count - 1))
        End If

        ' Facet or subtracted segments and grid outlines are never drawn together for the same
        ' material, which avoids a doubled trace.
        If hasConcreteToe Then
            concreteTopSection.Clear()
            concreteBottomSection.Clear()
        End If
        If hasRiprap Then
            riprapTopSection.Clear()
            riprapBottomSection.Clear()
        End If
        ' Every drawn point goes into one bounds calculation so that all lines share a single
        ' scale and none fall outside the view.
        Dim allPoints =
            designPoints.Concat(groundPoints).
            Concat(concreteTopSection).Concat(concreteBottomSection).
            Concat(riprapTopSection).Concat(riprapBottomSection).
            Concat(concreteSegments.SelectMany(Function(line) line)).
            Concat(riprapSegments.SelectMany(Function(line) line)).
            Concat(earthworkSegments.SelectMany(Function(line) line))
        Dim bounds = Bounds2D(allPoints, False)

        ' Each material has its own color. Its top trace is solid and its bottom trace is dashed;
        ' the design line is solid blue and the ground line is dashed grey.
        Using designPen As New Pen(Color.FromArgb(37, 99, 235), 2.3F),
              groundPen As New Pen(Color.FromArgb(120, 113, 108), 1.7F) With {
                  .DashStyle = DashStyle.Dash},
              concretePen As New Pen(Color.FromArgb(124, 58, 237), 2.0F),
              concreteFillPen As New Pen(Color.FromArgb(124, 58, 237), 1.3F) With {
                  .DashStyle = DashStyle.Dash},
              riprapPen As New Pen(Color.FromArgb(14, 116, 144), 2.0F),
              riprapFillPen As New Pen(Color.FromArgb(14, 116, 144), 1.3F) With {
                  .DashStyle = DashStyle.Dash},
              earthworkPen As New Pen(Color.FromArgb(146, 101, 57), 1.7F)
            ' Drawing order sets what lies on top: the design and ground lines go first, so the
            ' material segments are painted over them.
            DrawLine(graphics, designPoints, bounds, designPen, False)
            DrawLine(graphics, groundPoints, bounds, groundPen, False)
            DrawLine(
                graphics, concreteTopSection, bounds, concretePen, False)
            DrawLine(
                graphics, concreteBottomSection, bounds, concreteFillPen, False)
            DrawLine(
                graphics, riprapTopSection, bounds, riprapPen, False)
            DrawLine(
                graphics, riprapBottomSection, bounds, riprapFillPen, False)
            For Each segment In concreteSegments
                DrawLine(graphics, segment, bounds, concretePen, False)
            Next
            For Each segment In riprapSegments
                DrawLine(graphics, segment, bounds, riprapPen, False)
            Next
            For Each segment In earthworkSegments
                DrawLine(graphics, segment, bounds, earthworkPen, False)
            Next
        End Using
        ' The labels sit at the middle profile point. For example, 9 points give index 4, and the
        ' ground label uses the same index so both labels line up vertically.
        Dim elevationIndex = Math.Max(0, designPoints.Count \ 2)
        Dim topPoint = MapPoint(designPoints(elevationIndex), bounds, False)
        Dim groundPoint = MapPoint(groundPoints(elevationIndex), bounds, False)
        ' The label box starts 5 px right of the point. It is placed 22 px above the design point,
        ' while the ground label is placed 2 px below its point, so the two labels do not overlap.
        TextRenderer.DrawText(
            graphics,
            "Проектный верх",
            Font,
            New Rectangle(
                CInt(topPoint.X) + 5, CInt(topPoint.Y) - 22, 120, 20),
            Color.FromArgb(37, 99, 235))
        TextRenderer.DrawText(
            graphics,
            "Земля",
            Font,
            New Rectangle(
                CInt(groundPoint.X) + 5, CInt(groundPoint.Y) + 2, 80, 20),
            Color.FromArgb(120, 113, 108))
        DrawLegend(
            graphics,
            "Сечение " & SectionCaption(sectionRoleValue) &
            " · отметки и расстояния в метрах")
        DrawScaleBar(graphics, bounds)
    End Sub

    ''' <summary>
    ''' Draws the stair profile in its own transform, clipped to a plot rectangle. The axis-offset
    ''' lines, riprap top, walking profile, bearing profile and generated component lines all share
    ''' that transform.
    ''' </summary>
    Private Sub DrawStairSection(
        graphics As Graphics,
        stair As BridgeConeStairGeometryResult)

        Dim directionX As Double
        Dim directionY As Double
        ' Without a normalized axis direction the component lines cannot be projected, so only an
        ' explanatory legend is drawn.
        If Not TryNormalizeStairAxisDirection(stair, directionX, directionY) Then
            DrawLegend(
                graphics,
                "Сечение по оси лестницы недоступно: направление не задано.")
            Return
        End If

        ' Both profiles pass through the same point conversion as the generated component lines,
        ' so they share one coordinate frame.
        Dim walkingProfile = stair.WalkingProfile.Select(
            Function(point) GeneratedStairProfilePoint(
                point, stair)).ToList()
        Dim bearingProfile = stair.BearingProfile.Select(
            Function(point) GeneratedStairProfilePoint(
                point, stair)).ToList()
        Dim generatedLines =
            StairComponentSectionLines(stair, directionX, directionY)

        Dim stairAxisOffsets = StairAxisSectionLines(True)
        Dim riprapTop = StairAxisSectionLines(False)
        Dim profileBounds As RectangleF
        Dim clipRectangle As RectangleF
        ' If no profile transform is available, the method stops before any clip is set, so the
        ' graphics state is left as it was.
        If Not TryGetStairProfileTransform(profileBounds, clipRectangle) Then
            DrawLegend(graphics, "Сечение по оси лестницы недоступно.")
            Return
        End If

        ' The state is saved before clipping so that Restore at the end removes the clip. The
        ' header and scale bar are drawn afterward so that they are not cut off.
        Dim previousState = graphics.Save()
        graphics.SetClip(clipRectangle)
        Using riprapPen As New Pen(
                Color.FromArgb(37, 99, 235), 1.5F),
              riprapTopPen As New Pen(
                  Color.FromArgb(120, 113, 108), 1.4F) With {
                      .DashStyle = DashStyle.Dash},
              riprapBottomPen As New Pen(
                  Color.FromArgb(220, 38, 38), 2.4F),
              generatedPen As New Pen(
                  Color.FromArgb(124, 58, 237), 1.5F) With {
                      .DashStyle = DashStyle.Dash}
            ' The axis-offset and riprap-top lines are drawn first, so the walking profile, the
            ' bearing profile and the generated components are painted over them.
            For Each line In stairAxisOffsets
                DrawStairProfileLine(
                    graphics, line, profileBounds, clipRectangle,
                    riprapPen)
            Next
            For Each line In riprapTop
                DrawStairProfileLine(
                    graphics, line, profileBounds, clipRectangle,
                    riprapTopPen)
            Next
            DrawStairProfileLine(
                graphics, walkingProfile, profileBounds, clipRectangle,
                riprapBottomPen)
            DrawStairProfileLine(
                graphics, bearingProfile, profileBounds, clipRectangle,
                generatedPen)
            For Each line In generatedLines
                DrawStairProfileLine(
                    graphics, line, profileBounds, clipRectangle,
                    generatedPen)
            Next
        End Using
        ' The drag ghost and the handles are drawn inside the clip and after all the lines, so
        ' they stay visible on top.
        DrawProfileDragGhost(graphics)
        DrawStairProfileHandles(
            graphics, profileBounds, clipRectangle)
        graphics.Restore(previousState)
        DrawStairProfileHeader(graphics, stair)
        DrawStairProfileScaleBar(
            graphics, profileBounds, clipRectangle)
    End Sub

    ''' <summary>
    ''' Collects the non-empty top grids for either concrete toe or riprap. The main grid comes
    ''' first, followed by each side geometry in its stored order, and empty grids are skipped so
    ''' callers can index rows safely.
    ''' </summary>
    Private Function ToeTopGrids(
        concrete As Boolean) As List(Of List(Of List(Of BridgeConeDesignPoint)))

        Dim result As New List(Of List(Of List(Of BridgeConeDesignPoint)))()
        Dim endLines = If(
            concrete,
            geometryValue.ToeTopGrid,
            geometryValue.RiprapTopGrid)

        If endLines.Count > 0 Then
            result.Add(endLines)
        End If

        For Each toeSide In geometryValue.ToeSideGeometries
            Dim grid = If(
                concrete,
                toeSide.ToeTopGrid,
                toeSide.RiprapTopGrid)

            If grid.Count > 0 Then
                result.Add(grid)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' This mirrors ToeTopGrids for bottom grids, with the same ordering and the same skipping of
    ''' empty grids.
    ''' </summary>
    Private Function ToeBottomGrids(
        concrete As Boolean) As List(Of List(Of List(Of BridgeConeDesignPoint)))

        Dim result As New List(Of List(Of List(Of BridgeConeDesignPoint)))()
        Dim endLines = If(
            concrete,
            geometryValue.ToeBottomGrid,
            geometryValue.RiprapBottomGrid)

        If endLines.Count > 0 Then
            result.Add(endLines)
        End If

        For Each toeSide In geometryValue.ToeSideGeometries
            Dim grid = If(
                concrete,
                toeSide.ToeBottomGrid,
                toeSide.RiprapBottomGrid)
            If grid.Count > 0 Then
                result.Add(grid)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Adds a grid's outline as four lines: columns 0 and 1, then the first and last rows. The grid
    ''' must have at least one row, and every row needs at least two points.
    ''' </summary>
    Private Shared Sub AddPlanGridLines(
        lines As List(Of IEnumerable(Of BridgeConeDesignPoint)),
        grid As List(Of List(Of BridgeConeDesignPoint)))
        lines.Add(GridColumn(grid, 0))
        lines.Add(GridColumn(grid, 1))
        lines.Add(grid(0))
        lines.Add(grid(grid.Count - 1))
    End Sub

    ''' <summary>
    ''' Draws the same four outline lines as AddPlanGridLines, with the same requirements on the
    ''' grid's shape.
    ''' </summary>
    Private Sub DrawPlanGrid(
        graphics As Graphics,
        grid As List(Of List(Of BridgeConeDesignPoint)),
        bounds As RectangleF,
        plotArea As RectangleF,
        pen As Pen)
        DrawPlanLine(graphics, GridColumn(grid, 0), bounds, plotArea, pen)
        DrawPlanLine(graphics, GridColumn(grid, 1), bounds, plotArea, pen)
        DrawPlanLine(graphics, grid(0), bounds, plotArea, pen)
        DrawPlanLine(
            graphics, grid(grid.Count - 1), bounds, plotArea, pen)
    End Sub

    ''' <summary>
    ''' Each cell's top and bottom triangles are closed into loops and drawn with separate pens, so
    ''' the two surfaces can be told apart in plan.
    ''' </summary>
    Private Sub DrawPlanFacets(
        graphics As Graphics,
        cells As IEnumerable(Of BridgeConeTerrainConformingCell),
        bounds As RectangleF,
        plotArea As RectangleF,
        topPen As Pen,
        bottomPen As Pen)
        For Each cell In cells
            DrawPlanLine(
                graphics,
                ClosedTriangle(cell.TopTriangle),
                bounds,
                plotArea,
                topPen)
            DrawPlanLine(
                graphics,
                ClosedTriangle(cell.BottomTriangle),
                bounds,
                plotArea,
                bottomPen)
        Next
    End Sub

    ''' <summary>
    ''' Builds a column by taking the point at that index from every row. Each row must be longer
    ''' than the column index.
    ''' </summary>
    Private Shared Function GridColumn(
        grid As List(Of List(Of BridgeConeDesignPoint)),
        column As Integer) As List(Of BridgeConeDesignPoint)

        Return grid.Select(Function(row) row(column)).ToList()
    End Function

    ''' <summary>
    ''' Returns one row of a toe or riprap grid as a section line. It prefers the main grid and
    ''' falls back to the side geometry that matches the current section role; it returns an empty
    ''' list when neither has data.
    ''' </summary>
    Private Function SectionGridLine(
        concrete As Boolean,
        top As Boolean,
        globalRowIndex As Integer,
        origin As BridgeConeDesignPoint) _
    As List(Of BridgeConeDesignPoint)

        Dim mainGrid = If(
            concrete,
            If(
                top,
                geometryValue.ToeTopGrid,
                geometryValue.ToeBottomGrid),
            If(
                top,
                geometryValue.RiprapTopGrid,
                geometryValue.RiprapBottomGrid))

        ' The row index is clamped into range. With 5 rows, a requested row of 8 becomes 4, and a
        ' row of -1 becomes 0.
        If mainGrid.Count > 0 Then
            Return ToSectionLine(
                mainGrid(
                    Math.Max(
                        0,
                        Math.Min(mainGrid.Count - 1, globalRowIndex))),
                origin)
        End If

        ' The role's numeric value plus one is cast to a toe side, so this relies on the numeric
        ' order of the two enums matching.
        Dim expectedSide = CType(sectionRoleValue + 1, BridgeConeDesignToeSide)
        Dim toeSide =
            geometryValue.ToeSideGeometries.
            FirstOrDefault(
                Function(geometry) geometry.Side = expectedSide)

        If toeSide Is Nothing Then
            Return New List(Of BridgeConeDesignPoint)()
        End If

        Dim sideGrid = If(
            concrete,
            If(
                top,
                toeSide.ToeTopGrid,
                toeSide.ToeBottomGrid),
            If(
                top,
                toeSide.RiprapTopGrid,
                toeSide.RiprapBottomGrid))

        If sideGrid.Count = 0 Then
            Return New List(Of BridgeConeDesignPoint)()
        End If

        ' Side grids are indexed from their first boundary row and then clamped. For example, with
        ' FirstBoundaryRowIndex 10 and 5 rows, global row 12 maps to 2 and global row 20 maps to
        ' 4.
        Dim localRowIndex = Math.Max(
            0,
            Math.Min(
                sideGrid.Count - 1,
                globalRowIndex - toeSide.FirstBoundaryRowIndex))

        Return ToSectionLine(sideGrid(localRowIndex), origin)
    End Function

    ''' <summary>
    ''' Uses the same plan-distance conversion as DrawSection, so grid lines line up with the design
    ''' and ground traces. Z becomes the vertical value, and the third coordinate is 0.
    ''' </summary>
    Private Shared Function ToSectionLine(
        row As List(Of BridgeConeDesignPoint),
        origin As BridgeConeDesignPoint) As List(Of BridgeConeDesignPoint)

        Return row.Select(
            Function(point)
                Return New BridgeConeDesignPoint(
                    Math.Sqrt(
                        (point.X - origin.X) ^ 2 +
                        (point.Y - origin.Y) ^ 2),
                    point.Z, 0.0)
            End Function).ToList()
    End Function

    ''' <summary>
    ''' Marks the four crest-boundary corners with circles numbered 1 to 4. The numbering order
    ''' matches the labels listed in DrawPlanInfo.
    ''' </summary>
    Private Sub DrawCrestElevationMarkers(
        graphics As Graphics,
        bounds As RectangleF,
        plotArea As RectangleF)
        Dim boundary = geometryValue.EffectiveCrestBoundary
        If boundary Is Nothing Then Return

        Dim points = {
            boundary.NearLeft,
            boundary.FarLeft,
            boundary.FarRight,
            boundary.NearRight}
        For index = 0 To points.Length - 1
            Dim location = MapPlanPoint(
                points(index), bounds, plotArea)
            ' The 17 px circle starts 8 px up and left of the mapped point, so it is centered on
            ' that point.
            Dim marker = New Rectangle(
                CInt(location.X) - 8,
                CInt(location.Y) - 8,
                17, 17)
            Using fill As New SolidBrush(Color.FromArgb(37, 99, 235))
                graphics.FillEllipse(fill, marker)
            End Using
            TextRenderer.DrawText(
                graphics,
                (index + 1).ToString(),
                Font,
                marker,
                Color.White,
                TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
        Next
    End Sub

    ''' <summary>
    ''' Draws a panel at the top-left of the given area listing each crest corner's elevation, plus
    ''' a legend entry for the dashed axis line. The panel's height is capped at 166 px.
    ''' </summary>
    Private Sub DrawPlanInfo(
        graphics As Graphics,
        area As RectangleF)
        Dim boundary = geometryValue.EffectiveCrestBoundary
        If boundary Is Nothing Then Return

        Dim panel = New Rectangle(
            CInt(area.Left), CInt(area.Top),
            CInt(area.Width), Math.Min(166, CInt(area.Height)))
        Using fill As New SolidBrush(Color.FromArgb(248, 250, 252)),
              border As New Pen(BridgeModernDialogStyle.BorderColor)
            graphics.FillRectangle(fill, panel)
            graphics.DrawRectangle(border, panel)
        End Using

        Dim labels = {
            "1. У устоя слева",
            "2. У подхода слева",
            "3. У подхода справа",
            "4. У устоя справа"}
        Dim points = {
            boundary.NearLeft,
            boundary.FarLeft,
            boundary.FarRight,
            boundary.NearRight}
        Dim y = panel.Top + 5
        For index = 0 To points.Length - 1
            TextRenderer.DrawText(
                graphics, labels(index), Font,
                New Rectangle(
                    panel.Left + 7, y,
                    panel.Width - 14, 16),
                Color.FromArgb(51, 65, 85),
                TextFormatFlags.EndEllipsis)
            ' Z is formatted with invariant culture and up to three decimals. For example, 12.5
            ' shows as "12.5" and 3.14159 shows as "3.142".
            TextRenderer.DrawText(
                graphics,
                "Z = " & points(index).Z.ToString(
                    "0.###", CultureInfo.InvariantCulture) & " м",
                Font,
                New Rectangle(
                    panel.Left + 18, y + 14,
                    panel.Width - 25, 16),
                Color.FromArgb(30, 64, 175),
                TextFormatFlags.EndEllipsis)
            y += 31
        Next

        Dim axisY = y + 5
        Using dashed As New Pen(
            Color.FromArgb(100, 116, 139), 1.0F) With {
                .DashStyle = DashStyle.Dash}
            graphics.DrawLine(
                dashed, panel.Left + 8, axisY + 7,
                panel.Left + 31, axisY + 7)
        End Using
        TextRenderer.DrawText(
            graphics,
            "Ось сооружения",
            Font,
            New Rectangle(
                panel.Left + 36, axisY,
                panel.Width - 43, 18),
            Color.FromArgb(100, 116, 139),
            TextFormatFlags.EndEllipsis)
    End Sub

    ''' <summary>
    ''' Only Left and Right have their own captions; every other role value is described as the end
    ''' slope.
    ''' </summary>
    Private Shared Function SectionCaption(
        role As BridgeConeDesignSectionRole) As String

        Select Case role
            Case BridgeConeDesignSectionRole.Left
                Return "слева"
            Case BridgeConeDesignSectionRole.Right
                Return "справа"
            Case Else
                Return "по торцевому откосу"
        End Select
    End Function

#End Region

    ''' <summary>
    ''' The legend is drawn only when the 3D scene reports that it was drawn, so a failed scene
    ''' leaves no misleading legend.
    ''' </summary>
    Private Sub DrawThreeDimensional(graphics As Graphics)

        If Not DrawStableThreeDimensionalScene(graphics) Then
            Return
        End If
        DrawLegend(
            graphics,
            "3D · сетка в метрах · ЛКМ — вращение, колесо — масштаб")
    End Sub
End Class
