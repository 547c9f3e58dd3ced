' Draws two preview panels for a transition slab geometry: a plan view and a cross or longitudinal
' section. The shared base panel holds either a geometry or an error message; setting one clears
' the other and requests a repaint. OnPaint draws the frame, then either the message or the
' subclass's DrawGeometry. Subclasses turn model points into local 2D coordinates, take their
' extent with BoundsOf and map them to pixels with Transform. The section panel needs its mode and
' profile index set before the geometry, because assigning Geometry triggers the repaint that
' reads them.
Imports System.Drawing.Drawing2D
Imports Topomatic.Cad.Foundation

Friend MustInherit Class TransitionPreviewBase : Inherits Panel

    ''' <summary>
    ''' Protected so subclasses can read the model directly; when it is Nothing, OnPaint shows the
    ''' error or placeholder text instead of calling DrawGeometry.
    ''' </summary>
    Protected GeometryValue As BridgeTransitionSlabPanelGeometry
    Private errorValue As String

    Public Property Geometry As BridgeTransitionSlabPanelGeometry
        Get
            Return GeometryValue
        End Get
        Set(value As BridgeTransitionSlabPanelGeometry)
            GeometryValue = value
            ' A new geometry discards any earlier error, so assigning Nothing here shows the fixed
            ' placeholder text rather than a stale message.
            errorValue = Nothing
            Invalidate()
        End Set
    End Property

    Public Sub SetError(message As String)
        ' Dropping the geometry sends OnPaint down the message branch.
        GeometryValue = Nothing
        errorValue = message
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.Clear(Color.White)
        Using pen = New Pen(BridgeModernDialogStyle.BorderColor)
            e.Graphics.DrawRectangle(pen, 0, 0, Math.Max(0, Width - 1), Math.Max(0, Height - 1))
        End Using
        If GeometryValue Is Nothing Then
            ' An empty or whitespace message falls back to the fixed placeholder. The text box is
            ' inset 12 px on each side, and Math.Max keeps its size positive on very small panels.
            TextRenderer.DrawText(e.Graphics, If(String.IsNullOrWhiteSpace(errorValue), "Нет данных для предпросмотра", errorValue), Font, New Rectangle(12, 12, Math.Max(1, Width - 24), Math.Max(1, Height - 24)), BridgeModernDialogStyle.MutedTextColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak)
            Return
        End If
        DrawGeometry(e.Graphics)
    End Sub

    ''' <summary>
    ''' Takes the axis-aligned extent of the points, with Top as the smallest Y. The input is
    ''' materialised once because it is enumerated four times. Empty input makes Min throw.
    ''' </summary>
    Protected Shared Function BoundsOf(points As IEnumerable(Of PointF)) As RectangleF
        Dim source = points.ToList()
        Return RectangleF.FromLTRB(source.Min(Function(p) p.X), source.Min(Function(p) p.Y), source.Max(Function(p) p.X), source.Max(Function(p) p.Y))
    End Function

    Protected Function Transform(points As IEnumerable(Of PointF), bounds As RectangleF) As PointF()
        Dim margin = 28.0F
        ' A single scale, the smaller of the two axis ratios, fits both axes without distortion.
        ' For example, a 400x300 panel and 10x2 bounds give min(344/10, 244/2) = 34.4. The 0.001
        ' floor avoids dividing by zero when the bounds are flat.
        Dim scale = Math.Min((Width - 2 * margin) / Math.Max(0.001F, bounds.Width), (Height - 2 * margin) / Math.Max(0.001F, bounds.Height))
        ' Y is flipped, so the smallest model Y lands at Height - margin and larger values rise.
        ' The drawing is anchored to the lower-left margin, not centred.
        Return points.Select(Function(p) New PointF(margin + (p.X - bounds.Left) * scale, Height - margin - (p.Y - bounds.Top) * scale)).ToArray()
    End Function

    Protected MustOverride Sub DrawGeometry(graphics As Graphics)

End Class

Friend NotInheritable Class TransitionPlanPreviewPanel : Inherits TransitionPreviewBase

    Protected Overrides Sub DrawGeometry(graphics As Graphics)
        ' Plan points are shifted by the first boundary point before conversion to Single, which
        ' keeps the coordinates small and their precision intact.
        Dim origin = GeometryValue.PlanBoundary(0)
        Dim boundary = GeometryValue.PlanBoundary.[Select](Function(point) New PointF(CSng(point.X - origin.X), CSng(point.Y - origin.Y))).ToArray()
        Dim boundaryTransformed = Transform(boundary, BoundsOf(boundary))
        Using fill = New SolidBrush(Color.FromArgb(85, 32, 153, 202)), edge = New Pen(Color.FromArgb(0, 112, 140), 2.0F)
            graphics.FillPolygon(fill, boundaryTransformed)
            graphics.DrawPolygon(edge, boundaryTransformed)
        End Using

        ' Each TopGrid row gives two polylines: column 0 is green and column 1 is red. The header
        ' text identifies the green line as the support edge.
        Dim top = GeometryValue.TopGrid.[Select](Function(row) New PointF(CSng(row(0).X - origin.X), CSng(row(0).Y - origin.Y))).ToArray()
        Dim bottom = GeometryValue.TopGrid.[Select](Function(row) New PointF(CSng(row(1).X - origin.X), CSng(row(1).Y - origin.Y))).ToArray()
        ' The same bounds as the outline are reused so the lines stay aligned with the filled
        ' polygon. DrawLines needs at least two rows.
        Dim boundsPlan = BoundsOf(boundary)
        Using topPen = New Pen(Color.FromArgb(39, 174, 96), 3.0F), bottomPen = New Pen(Color.FromArgb(231, 76, 60), 2.0F)
            graphics.DrawLines(topPen, Transform(top, boundsPlan))
            graphics.DrawLines(bottomPen, Transform(bottom, boundsPlan))
        End Using
        TextRenderer.DrawText(graphics, "ПЛАН   зелёный — опирание", Font, New Point(10, 8), BridgeModernDialogStyle.TextColor)
        Dim panel = GeometryValue.Panel
        ' Gap is shown in millimetres, so 0.02 prints as 20.
        Dim info = "Ширина " & panel.Width.ToString("0.###") & " м   Длины " & panel.LeftLength.ToString("0.###") & "/" & panel.RightLength.ToString("0.###") & " м   Косина " & panel.SkewDegrees.ToString("0.##") & "°   Зазор " & (panel.Gap * 1000.0R).ToString("0") & " мм"
        TextRenderer.DrawText(graphics, info, Font, New Rectangle(10, Height - 24, Math.Max(1, Width - 20), 18), BridgeModernDialogStyle.MutedTextColor, TextFormatFlags.EndEllipsis)
    End Sub

End Class

Friend NotInheritable Class TransitionSectionPreviewPanel : Inherits TransitionPreviewBase

    ''' <summary>
    ''' A mode of 0 shows the longitudinal profile of row profileIndex, 1 shows a transverse cut
    ''' along column 0, and any other value uses column 1.
    ''' </summary>
    Private mode, profileIndex As Integer

    ''' <summary>
    ''' Mode and index are stored first because the Geometry setter invalidates the panel.
    ''' </summary>
    Friend Sub SetGeometry(value As BridgeTransitionSlabPanelGeometry, modeValue As Integer, profileIndexValue As Integer)
        mode = modeValue
        profileIndex = profileIndexValue
        Geometry = value
    End Sub

    Protected Overrides Sub DrawGeometry(graphics As Graphics)
        Dim topProjected As List(Of PointF)
        Dim bottomProjected As List(Of PointF)
        Dim beddingTopProjected As List(Of PointF) = Nothing
        Dim beddingBottomProjected As List(Of PointF) = Nothing
        Dim sleeperTopProjected As List(Of PointF) = Nothing
        Dim sleeperBottomProjected As List(Of PointF) = Nothing
        If mode = 0 Then
            ' Clamps the requested row into range: with 5 rows an index of 7 becomes 4, and a
            ' negative index becomes 0.
            Dim index = Math.Max(0, Math.Min(profileIndex, GeometryValue.TopGrid.Count - 1))
            Dim origin = GeometryValue.TopGrid(index)(0)
            ' The plan direction runs from the row's first point to its second. It is normalised
            ' so that the dot products in Longitudinal yield true distances along the row.
            Dim direction = GeometryValue.TopGrid(index)(1).Pos - origin.Pos
            direction.Normalize()
            topProjected = Longitudinal(GeometryValue.TopGrid(index), origin, direction)
            bottomProjected = Longitudinal(GeometryValue.BottomGrid(index), origin, direction)
            If GeometryValue.BeddingTopGrid IsNot Nothing Then
                beddingTopProjected = Longitudinal(GeometryValue.BeddingTopGrid(index), origin, direction)
                beddingBottomProjected = Longitudinal(GeometryValue.BeddingBottomGrid(index), origin, direction)
            End If
            If GeometryValue.SleeperTopGrid IsNot Nothing Then
                ' Sleepers are drawn only in the longitudinal view, using the sleeper row nearest
                ' to this profile.
                Dim sleeperIndex = FindSleeperRow(GeometryValue, index, direction)
                sleeperTopProjected = Longitudinal(GeometryValue.SleeperTopGrid(sleeperIndex), origin, direction)
                sleeperBottomProjected = Longitudinal(GeometryValue.SleeperBottomGrid(sleeperIndex), origin, direction)
            End If
        Else
            Dim column = If(mode = 1, 0, 1)
            topProjected = Transverse(GeometryValue.TopGrid, column)
            bottomProjected = Transverse(GeometryValue.BottomGrid, column)
            If GeometryValue.BeddingTopGrid IsNot Nothing Then
                beddingTopProjected = Transverse(GeometryValue.BeddingTopGrid, column)
                beddingBottomProjected = Transverse(GeometryValue.BeddingBottomGrid, column)
            End If
        End If
        ' The shared bounds for every band are built from these points, so all layers use one
        ' scale.
        Dim allPoints = New List(Of PointF)(topProjected)
        allPoints.AddRange(bottomProjected)
        If beddingBottomProjected IsNot Nothing Then allPoints.AddRange(beddingBottomProjected)
        If sleeperBottomProjected IsNot Nothing Then allPoints.AddRange(sleeperBottomProjected)
        Dim supportPoints As List(Of PointF) = Nothing
        If mode = 0 Then
            ' Builds a conventional support block 0.7 wide and 0.35 high, centred on the first top
            ' point's X, with its upper edge at the slab bottom. For example, top X 0 and bottom Y
            ' 10 give X from -0.35 to 0.35 and Y from 9.65 to 10.
            supportPoints = New List(Of PointF) From {
                New PointF(topProjected(0).X - 0.35F, bottomProjected(0).Y - 0.35F),
                New PointF(topProjected(0).X + 0.35F, bottomProjected(0).Y - 0.35F),
                New PointF(topProjected(0).X + 0.35F, bottomProjected(0).Y),
                New PointF(topProjected(0).X - 0.35F, bottomProjected(0).Y)
            }
            allPoints.AddRange(supportPoints)
        End If
        Dim bounds = BoundsOf(allPoints)
        ' Layers are drawn in order slab, bedding, sleeper, so each later band overlays the
        ' earlier ones.
        DrawBand(graphics, topProjected, bottomProjected, bounds, Color.FromArgb(90, 32, 153, 202), Color.FromArgb(0, 112, 140))
        If beddingTopProjected IsNot Nothing Then DrawBand(graphics, beddingTopProjected, beddingBottomProjected, bounds, Color.FromArgb(95, 155, 89, 182), Color.FromArgb(125, 60, 152))
        If sleeperTopProjected IsNot Nothing Then DrawBand(graphics, sleeperTopProjected, sleeperBottomProjected, bounds, Color.FromArgb(100, 241, 196, 15), Color.FromArgb(180, 140, 0))

        If mode = 0 Then
            Dim supportTransformed = Transform(supportPoints, bounds)
            Using supportFill = New SolidBrush(Color.FromArgb(95, 46, 204, 113)), supportPen = New Pen(Color.FromArgb(39, 174, 96))
                graphics.FillPolygon(supportFill, supportTransformed)
                graphics.DrawPolygon(supportPen, supportTransformed)
            End Using
            ' Because Y is flipped, the largest screen Y is the block's lower edge; the label sits
            ' 2 px below it at its left side.
            TextRenderer.DrawText(graphics, "условная опора", Font, New Point(CInt(supportTransformed.Min(Function(p) p.X)), CInt(supportTransformed.Max(Function(p) p.Y)) + 2), BridgeModernDialogStyle.MutedTextColor)
        End If
        TextRenderer.DrawText(graphics, If(mode = 0, "ПРОДОЛЬНОЕ СЕЧЕНИЕ", "ПОПЕРЕЧНОЕ СЕЧЕНИЕ"), Font, New Point(10, 8), BridgeModernDialogStyle.TextColor)

        Dim details As String
        If mode = 0 Then
            Dim index = Math.Max(0, Math.Min(profileIndex, GeometryValue.TopGrid.Count - 1))
            ' Thickness at each end of the profile is top elevation minus bottom elevation.
            Dim leftThickness = GeometryValue.TopGrid(index)(0).Z - GeometryValue.BottomGrid(index)(0).Z
            Dim rightThickness = GeometryValue.TopGrid(index)(1).Z - GeometryValue.BottomGrid(index)(1).Z
            details = "Отметки у опоры: " & GeometryValue.TopGrid(index)(0).Z.ToString("0.###") & "/" & GeometryValue.BottomGrid(index)(0).Z.ToString("0.###") & " м   Толщина: " & leftThickness.ToString("0.###") & " → " & rightThickness.ToString("0.###") & " м"
        Else
            Dim column = If(mode = 1, 0, 1)
            ' The transverse summary compares the first and last rows of the chosen column.
            Dim leftThickness = GeometryValue.TopGrid(0)(column).Z - GeometryValue.BottomGrid(0)(column).Z
            Dim rightThickness = GeometryValue.TopGrid(GeometryValue.TopGrid.Count - 1)(column).Z - GeometryValue.BottomGrid(GeometryValue.TopGrid.Count - 1)(column).Z
            Dim edge = If(column = 0, "у опоры", "на дальнем торце")
            details = "Отметки " & edge & " слева: " & GeometryValue.TopGrid(0)(column).Z.ToString("0.###") & "/" & GeometryValue.BottomGrid(0)(column).Z.ToString("0.###") & " м   Толщина слева/справа: " & leftThickness.ToString("0.###") & "/" & rightThickness.ToString("0.###") & " м"
        End If
        TextRenderer.DrawText(graphics, details, Font, New Rectangle(10, Height - 24, Math.Max(1, Width - 20), 18), BridgeModernDialogStyle.MutedTextColor, TextFormatFlags.EndEllipsis)
    End Sub

    ''' <summary>
    ''' Each point becomes (distance along direction from origin, elevation). The distance is a dot
    ''' product of the plan offset, so the origin maps to 0.
    ''' </summary>
    Private Shared Function Longitudinal(row As List(Of Vector3D), origin As Vector3D, direction As Vector2D) As List(Of PointF)
        Return row.[Select](Function(point)
                                Dim delta = point.Pos - origin.Pos
                                Return New PointF(CSng(delta.X * direction.X + delta.Y * direction.Y), CSng(point.Z))
                            End Function).ToList()
    End Function

    ''' <summary>
    ''' Predicts where the sleeper should start, which is the support point moved SleeperDistance
    ''' along the profile direction. It returns the row whose first top point is closest to that
    ''' spot in plan. The strict comparison keeps the earlier row on ties, and an empty sleeper grid
    ''' returns 0.
    ''' </summary>
    Private Shared Function FindSleeperRow(geometry As BridgeTransitionSlabPanelGeometry, profileIndex As Integer, direction As Vector2D) As Integer
        Dim support = geometry.BottomGrid(profileIndex)(0).Pos
        Dim distance = geometry.Panel.SleeperDistance
        Dim bestIndex As Integer
        Dim bestDifference = Double.MaxValue
        For index = 0 To geometry.SleeperTopGrid.Count - 1
            Dim difference = (geometry.SleeperTopGrid(index)(0).Pos - direction * distance - support).Length
            If difference < bestDifference Then
                bestDifference = difference
                bestIndex = index
            End If
        Next
        Return bestIndex
    End Function

    ''' <summary>
    ''' The horizontal coordinate is the straight plan distance from the first row's point in the
    ''' same column, and the vertical coordinate is elevation.
    ''' </summary>
    Private Shared Function Transverse(grid As List(Of List(Of Vector3D)), column As Integer) As List(Of PointF)
        Dim origin = grid(0)(column)
        Return grid.[Select](Function(row) New PointF(CSng((row(column).Pos - origin.Pos).Length), CSng(row(column).Z))).ToList()
    End Function

    Private Sub DrawBand(graphics As Graphics, top As List(Of PointF), bottom As List(Of PointF), bounds As RectangleF, fillColor As Color, lineColor As Color)
        ' Walking the top line forward and the bottom line backward closes the band as one outline
        ' without crossing edges.
        Dim polygon = New List(Of PointF)(top)
        polygon.AddRange(bottom.AsEnumerable().Reverse())
        Dim transformed = Transform(polygon, bounds)
        Using fill = New SolidBrush(fillColor), line = New Pen(lineColor, 1.7F)
            graphics.FillPolygon(fill, transformed)
            graphics.DrawPolygon(line, transformed)
        End Using
    End Sub

End Class
