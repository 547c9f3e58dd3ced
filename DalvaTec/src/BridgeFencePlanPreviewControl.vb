' Draws a plan preview of one bridge fence element in a control that fills its parent. SetElement
' shows a schematic strip built from the element's offsets and skip intervals. SetGeometry also
' supplies boundary polygons, and when any remain after filtering, OnPaint draws those scaled to
' fit instead. Both setters replace the stored state and call Invalidate, so painting happens only
' in OnPaint.
Imports Topomatic.Cad.Foundation

Public NotInheritable Class BridgeFencePlanPreviewControl
    Inherits Control

    Private _item As BridgeFenceElementParameters
    Private _boundaries As List(Of List(Of Vector3D))

    Public Sub New()
        DoubleBuffered = True
        ResizeRedraw = True
        BackColor = Color.White
        Dock = DockStyle.Fill
    End Sub

    Public Sub SetElement(item As BridgeFenceElementParameters)
        _item = item
        ' Clearing the polygons makes the next paint use the schematic view.
        _boundaries = Nothing
        Invalidate()
    End Sub

    Public Sub SetGeometry(item As BridgeFenceElementParameters, boundaries As IEnumerable(Of List(Of Vector3D)))
        _item = item
        ' A null input becomes an empty list, and polygons with fewer than three points are
        ' dropped. Each kept list is copied, so later changes to the caller's lists do not alter
        ' the preview.
        _boundaries = If(boundaries, Enumerable.Empty(Of List(Of Vector3D))()).
            Where(Function(value) value IsNot Nothing AndAlso value.Count >= 3).
            Select(Function(value) value.ToList()).
            ToList()

        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        e.Graphics.Clear(BackColor)

        If _item Is Nothing Then
            Return
        End If

        ' Real geometry takes priority over the schematic.
        If _boundaries IsNot Nothing AndAlso _boundaries.Count > 0 Then
            DrawActualPlan(e.Graphics)
            Return
        End If

        Dim leftMargin As Single = 50
        ' Keeps the strip at least one pixel wide on very narrow controls.
        Dim rightMargin As Single = Math.Max(leftMargin + 1, CSng(ClientSize.Width - 30))
        Dim centerY As Single = CSng(ClientSize.Height / 2)
        ' The 0.001 floor prevents division by zero when both offsets are equal.
        Dim totalLength As Double = Math.Max(0.001, _item.EndOffset - _item.StartOffset)

        Using backgroundBrush As New SolidBrush(Color.FromArgb(235, 238, 241))
            e.Graphics.FillRectangle(backgroundBrush, leftMargin, centerY - 60, rightMargin - leftMargin, 120)
        End Using

        ' Screen Y grows downward, so the left side is drawn above the centre line and the right
        ' side below it.
        Dim sideOffset = If(_item.Side = BridgeFenceSide.Left, -42, 42)
        Dim y = centerY + sideOffset

        Using railPen As New Pen(If(_item.Kind = BridgeFenceKind.Barrier, Color.Teal, Color.SlateGray), 7)
            e.Graphics.DrawLine(railPen, leftMargin, y, rightMargin, y)
        End Using

        ' Gaps are painted over the rail in the background colour, with a pen wider than the rail
        ' (9 against 7) so no edge is left showing.
        Using skipPen As New Pen(BackColor, 9)
            For Each skipInterval In _item.SkipIntervals
                ' Example: offsets 0 to 5 and a strip from x 50 to 450 put a skip from 1 to 2 at x
                ' 130 to 210.
                Dim x1 = leftMargin + CSng((skipInterval.StartOffset - _item.StartOffset) / totalLength) * (rightMargin - leftMargin)
                Dim x2 = leftMargin + CSng((skipInterval.EndOffset - _item.StartOffset) / totalLength) * (rightMargin - leftMargin)
                e.Graphics.DrawLine(skipPen, x1, y, x2, y)
            Next
        End Using

        e.Graphics.DrawString("Начало " & _item.StartOffset.ToString("0.###") & " м", Font, Brushes.DimGray, leftMargin, 18)
        Dim endLabel = "Конец " & _item.EndOffset.ToString("0.###") & " м"
        Dim endLabelSize = e.Graphics.MeasureString(endLabel, Font)
        e.Graphics.DrawString(endLabel, Font, Brushes.DimGray, CSng(rightMargin - endLabelSize.Width), 18)
        e.Graphics.DrawString("Разрывы: " & _item.SkipIntervals.Count.ToString(), Font, Brushes.DimGray, leftMargin, CSng(ClientSize.Height - 30))
    End Sub

    Private Sub DrawActualPlan(graphics As Drawing.Graphics)
        ' Shifting everything by the first point in Double before converting to Single keeps
        ' precision for large world coordinates.
        Dim origin = _boundaries(0)(0)
        Dim polygons = _boundaries.Select(Function(boundary) boundary.Select(Function(point) New PointF(CSng(point.X - origin.X), CSng(point.Y - origin.Y))).ToList()).ToList()
        Dim points = polygons.SelectMany(Function(polygon) polygon).ToList()
        Dim minX = points.Min(Function(point) point.X)
        Dim maxX = points.Max(Function(point) point.X)
        Dim minY = points.Min(Function(point) point.Y)
        Dim maxY = points.Max(Function(point) point.Y)
        Dim padding = 36.0F
        ' One scale for both axes keeps the aspect ratio, and the smaller fit wins so the whole
        ' shape stays inside the padding.
        Dim scale = Math.Min((ClientSize.Width - padding * 2) / Math.Max(0.001F, maxX - minX), (ClientSize.Height - padding * 2) / Math.Max(0.001F, maxY - minY))

        Dim transform As Func(Of PointF, PointF) =
        Function(point As PointF) As PointF
            Return New PointF(
            CSng(padding + (point.X - minX) * scale),
            CSng(ClientSize.Height - padding - (point.Y - minY) * scale))
        End Function

        ' The fill is translucent (alpha 95), so overlapping polygons stay visible.
        Using fillBrush As New SolidBrush(Color.FromArgb(95, 63, 157, 166)), outlinePen As New Pen(Color.FromArgb(40, 111, 120), 2)
            For Each polygon In polygons
                Dim transformed = polygon.Select(transform).ToArray()
                graphics.FillPolygon(fillBrush, transformed)
                graphics.DrawPolygon(outlinePen, transformed)
            Next
        End Using

        graphics.DrawString("Фактические участки: " & _boundaries.Count.ToString() & " · разрывы: " & _item.SkipIntervals.Count.ToString(), Font, Brushes.DimGray, New PointF(12, 12))
    End Sub
End Class
