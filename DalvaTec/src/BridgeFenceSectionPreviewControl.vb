''' <summary>
''' Draws a scaled cross-section of a bridge fence element, showing the barrier or railing profile,
''' rails, optional post and consoles, a ground line and captions. SetElement stores the element and
''' the section mode, then requests a repaint. OnPaint builds every shape in model coordinates (Y
''' horizontal, Z vertical, in metres) and uses the private helpers to make rectangles and find
''' profile edges. It then fits all shapes into the client area with one uniform scale and draws
''' them. The fence geometry itself comes from BridgeFenceGeometry.GetEffectiveProfile.
''' </summary>
Public NotInheritable Class BridgeFenceSectionPreviewControl
    Inherits Control

    Private _item As BridgeFenceElementParameters
    Private _throughPost As Boolean

    Public Sub New()
        ' Double buffering stops flicker, because each paint clears the control and redraws
        ' everything. ResizeRedraw is needed because the drawing scale depends on the client size.
        DoubleBuffered = True
        ResizeRedraw = True
        BackColor = Color.White
        Dock = DockStyle.Fill
    End Sub

    ''' <summary>
    ''' throughPost picks between a section cut through a post (the post and consoles are drawn) and
    ''' a section cut between posts. Invalidate makes the change show on the next paint.
    ''' </summary>
    Public Sub SetElement(item As BridgeFenceElementParameters, throughPost As Boolean)
        _item = item
        _throughPost = throughPost
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        e.Graphics.Clear(BackColor)
        Dim source = BridgeFenceGeometry.GetEffectiveProfile(_item)
        ' A polygon needs at least three points, so a shorter profile shows the placeholder prompt
        ' instead of a drawing.
        If source.Count < 3 Then
            DrawCentered(e.Graphics, "Выберите ограждение", ClientRectangle, SystemColors.GrayText)
            Return
        End If
        ' With the traffic-face reference line, the profile's smallest Y is later subtracted from
        ' every point, which moves that face to X = 0.
        Dim offsetY = If(_item.ReferenceLine = BridgeFenceReferenceLine.TrafficFace, CDbl(source.Min(Function(point) point.Y)), 0.0R)
        Dim layers As New List(Of List(Of BridgeFenceProfilePoint))()
        If _item.Kind <> BridgeFenceKind.Railing Then layers.Add(source)
        If _item.Kind = BridgeFenceKind.Barrier AndAlso _item.SecondaryRailEnabled Then
            ' The secondary rail is a copy of the main profile. It is then moved vertically so the
            ' middle of its Z range sits at SecondaryRailCenterHeight.
            Dim rail = source.Select(Function(point) New BridgeFenceProfilePoint(point.Y, point.Z)).ToList()
            Dim railCenter = (rail.Min(Function(point) point.Z) + rail.Max(Function(point) point.Z)) / 2.0R
            For Each point In rail : point.Z += _item.SecondaryRailCenterHeight - railCenter : Next
            layers.Add(rail)
        End If
        If _item.Kind = BridgeFenceKind.Railing OrElse _item.RailingEnabled Then
            ' For a barrier, the railing is placed past the profile's right-hand edge, measured at
            ' its mid-height, plus the console length. A pure railing is placed so that its bars
            ' are centred on the origin after the offset is removed.
            Dim railingShift = -_item.RailingBarSize / 2.0R - offsetY
            If _item.Kind = BridgeFenceKind.Barrier Then
                Dim mainCenter = (source.Min(Function(point) point.Z) + source.Max(Function(point) point.Z)) / 2.0R
                railingShift = HorizontalProfileRange(source, mainCenter).Item2 - offsetY + _item.ConsoleLength
            End If
            Dim heights As New List(Of Double)()
            If _item.RailingStyle = BridgeFenceRailingStyle.HorizontalRails Then
                For i = 1 To _item.RailingRailCount
                    ' One rail goes at the top only. With more rails, the centres are spread
                    ' evenly from half a bar above the base to half a bar below the railing
                    ' height. For example, height 1.1, bar 0.1 and three rails give centres at
                    ' 0.05, 0.55 and 1.05.
                    If _item.RailingRailCount = 1 Then
                        heights.Add(_item.RailingHeight - _item.RailingBarSize / 2.0R)
                    Else
                        heights.Add(_item.RailingBarSize / 2.0R + (_item.RailingHeight - _item.RailingBarSize) * (i - 1) / (_item.RailingRailCount - 1))
                    End If
                Next
            Else
                heights.Add(_item.RailingBarSize / 2.0R)
                heights.Add(_item.RailingHeight - _item.RailingBarSize / 2.0R)
            End If
            ' Distinct drops repeated heights, for example when the railing height equals the bar
            ' size and the bottom and top centres coincide.
            For Each railHeight In heights.Distinct()
                layers.Add(SquareProfile(railHeight, _item.RailingBarSize, offsetY + railingShift + _item.RailingBarSize / 2.0R))
            Next
            If _item.RailingStyle = BridgeFenceRailingStyle.VerticalBars Then
                ' The vertical-bar infill is one rectangle, one bar wide, running between the
                ' bottom and top rail centres.
                layers.Add(RectangleProfile(offsetY + railingShift, offsetY + railingShift + _item.RailingBarSize, _item.RailingBarSize / 2.0R, _item.RailingHeight - _item.RailingBarSize / 2.0R))
            ElseIf _item.RailingStyle = BridgeFenceRailingStyle.Crossed Then
                layers.Add(SquareProfile(_item.RailingHeight / 2.0R, _item.RailingBarSize, offsetY + railingShift + _item.RailingBarSize / 2.0R))
            End If
        End If
        ' Each layer's Y minus offsetY becomes X, and Z becomes Y. All later geometry is expressed
        ' in these drawing coordinates.
        Dim polygons = layers.Select(Function(profile) profile.Select(Function(point) New PointF(CSng(point.Y - offsetY), CSng(point.Z))).ToList()).ToList()
        Dim postMinimum As Double? = Nothing, postMaximum As Double? = Nothing, ownerYNullable As Double? = Nothing, dimensionX As Double? = Nothing
        If _throughPost AndAlso (_item.Kind = BridgeFenceKind.Barrier OrElse _item.Kind = BridgeFenceKind.Railing) Then
            Dim postY = 0.0R, postMaxZ As Double
            Dim postMinZ = 0.0R
            If _item.Kind = BridgeFenceKind.Barrier Then
                Dim mainCenter = (source.Min(Function(point) point.Z) + source.Max(Function(point) point.Z)) / 2.0R
                ' The barrier post starts just beyond the console and is centred half a post width
                ' further out. It rises to the post height or the railing height, whichever is
                ' greater, and goes below ground by the embedment depth.
                postY = HorizontalProfileRange(source, mainCenter).Item2 - offsetY + _item.ConsoleLength + _item.PostWidth / 2.0R
                postMaxZ = Math.Max(_item.PostHeight, If(_item.RailingEnabled, _item.RailingHeight, 0.0R))
                postMinZ = -_item.PostEmbedment
                If _item.DetailLevel >= BridgeFenceDetailLevel.Standard Then
                    ' The first layer is the main profile and the second is the secondary rail
                    ' when that rail is enabled. Each one gets a console rectangle that extends to
                    ' the right from its outer edge and is centred on its mid-height.
                    For Each layer In layers.Take(If(_item.SecondaryRailEnabled, 2, 1))
                        Dim railCenter = (layer.Min(Function(point) point.Z) + layer.Max(Function(point) point.Z)) / 2.0R
                        Dim railY = HorizontalProfileRange(layer, railCenter).Item2 - offsetY
                        polygons.Add(RectanglePoints(railY, railY + _item.ConsoleLength, railCenter - _item.ConsoleHeight / 2.0R, railCenter + _item.ConsoleHeight / 2.0R))
                    Next
                End If
            Else
                ' A railing post stands on the ground at Z = 0 and reaches the top rail centre.
                postY = _item.RailingBarSize / 2.0R - offsetY + _item.PostWidth / 2.0R
                postMaxZ = _item.RailingHeight - _item.RailingBarSize / 2.0R
            End If
            polygons.Add(RectanglePoints(postY - _item.PostWidth / 2.0R, postY + _item.PostWidth / 2.0R, postMinZ, postMaxZ))
            postMinimum = postMinZ
            postMaximum = postMaxZ
            ownerYNullable = postY + _item.PostWidth / 2.0R
        End If

        Dim allPoints = polygons.SelectMany(Function(polygon) polygon).ToList()
        Dim minimumX = allPoints.Min(Function(point) point.X)
        Dim maximumX = allPoints.Max(Function(point) point.X)
        Dim minimumY = allPoints.Min(Function(point) point.Y)
        Dim maximumY = allPoints.Max(Function(point) point.Y)
        ' The dimension line sits 0.055 m to the left of the leftmost shape, so the ground extent
        ' must also reach that far.
        If postMinimum.HasValue Then dimensionX = minimumX - 0.055R
        ' The minimum extents (±0.6 m horizontally, −0.05 to 1.0 m vertically) keep a small
        ' profile from filling the whole frame.
        Dim groundLeft = Math.Min(-0.6F, If(dimensionX.HasValue, CSng(dimensionX.Value), minimumX))
        Dim groundRight = Math.Max(0.6F, maximumX)
        Dim groundBottom = Math.Min(-0.05F, minimumY)
        Dim groundTop = Math.Max(1.0F, maximumY)
        Dim frameMargin = 44.0F
        ' The scale is the same on both axes, so the section keeps its proportions. Math.Max
        ' prevents division by zero. For example, a 400×300 client area with a 1.2 m by 1.05 m
        ' extent gives min(312/1.2, 212/1.05), which is about 201.9 pixels per metre.
        Dim drawScale = Math.Min((ClientSize.Width - frameMargin * 2.0F) / Math.Max(0.001F, groundRight - groundLeft), (ClientSize.Height - frameMargin * 2.0F) / Math.Max(0.001F, groundTop - groundBottom))
        ' Screen Y grows downward, so model heights are subtracted from the bottom margin.
        Dim map = New Func(Of Double, Double, PointF)(Function(x, y) New PointF(frameMargin + CSng(x - groundLeft) * drawScale, ClientSize.Height - frameMargin - CSng(y - groundBottom) * drawScale))
        Using groundPen As New Pen(Color.FromArgb(90, 100, 110), 2.0F)
            e.Graphics.DrawLine(groundPen, map(CDbl(groundLeft), 0.0R), map(CDbl(groundRight), 0.0R))
        End Using
        Dim levelText = "уровень основания"
        Dim levelSize = e.Graphics.MeasureString(levelText, Font)
        Dim levelPoint = map(CDbl(maximumX), 0.0R)
        ' The label goes just right of the widest shape, clamped so it stays at least 6 pixels
        ' inside the control.
        levelPoint.X = Math.Max(6.0F, Math.Min(ClientSize.Width - levelSize.Width - 6.0F, levelPoint.X + 10.0F))
        levelPoint.Y += 4.0F
        e.Graphics.DrawString(levelText, Font, Brushes.DimGray, levelPoint)
        Dim fillColor As Color
        If _item.Kind = BridgeFenceKind.Barrier Then
            ' Both fill colours are semi-transparent, so overlapping layers such as the rails,
            ' consoles and post remain visible through each other.
            fillColor = Color.FromArgb(170, 164, 178, 182)
        Else
            fillColor = Color.FromArgb(180, 188, 188, 184)
        End If
        Using fillBrush As New SolidBrush(fillColor), linePen As New Pen(Color.FromArgb(44, 72, 84), 2.0F)
            For Each polygon In polygons
                Dim screen = polygon.Select(Function(point) map(CDbl(point.X), CDbl(point.Y))).ToArray()
                e.Graphics.FillPolygon(fillBrush, screen)
                e.Graphics.DrawPolygon(linePen, screen)
            Next
        End Using
        If postMinimum.HasValue AndAlso postMaximum.HasValue AndAlso dimensionX.HasValue Then
            Dim postX = dimensionX.Value
            Dim actualPostMaximum = postMaximum.Value
            ' The label is the full post length, above and below ground. For example, a post
            ' reaching 1.2 with 0.5 m embedment reads "L=1.7 м".
            DrawVerticalDimension(e.Graphics, map, postX, postMinimum.Value, actualPostMaximum, "L=" & (actualPostMaximum - postMinimum.Value).ToString("0.###") & " м")
            If _item.Kind = BridgeFenceKind.Barrier AndAlso _item.PostEmbedment > 0.0R AndAlso ownerYNullable.HasValue Then
                Dim screenOwnerY = ownerYNullable.Value
                Dim embedText = "заглубление " & _item.PostEmbedment.ToString("0.###") & " м"
                Dim embedSize = e.Graphics.MeasureString(embedText, Font)
                ' The label is placed beside the post's outer face at half the embedment depth,
                ' offset slightly right and up.
                Dim embedPoint = map(screenOwnerY, -_item.PostEmbedment / 2.0R) + New SizeF(8.0F, -7.0F)
                embedPoint.X = Math.Max(6.0F, Math.Min(ClientSize.Width - embedSize.Width - 6.0F, embedPoint.X))
                e.Graphics.DrawString(embedText, Font, Brushes.DimGray, embedPoint)
            End If
        End If
        If _throughPost AndAlso _item.Kind = BridgeFenceKind.Barrier AndAlso _item.PostSectionKind = BridgeFencePostSectionKind.Channel Then
            ' The thumbnail box is anchored to the top-right corner and held at least 8 pixels
            ' from the left edge.
            DrawChannelThumbnail(e.Graphics, New Rectangle(Math.Max(8, ClientSize.Width - 150), 38, 132, 104), _item)
        End If
        Using titleFont As New Font(Font.FontFamily, 9.0F)
            Dim title = If(_item.Kind = BridgeFenceKind.Barrier OrElse _item.Kind = BridgeFenceKind.Railing, If(_throughPost, "Сечение через стойку", "Сечение между стойками"), "Профиль")
            e.Graphics.DrawString(title, titleFont, Brushes.Black, New PointF(12.0F, 12.0F))
            ' Width and height are measured from the drawn shapes, post included, not from the
            ' enlarged ground extent.
            Dim widthValue = CDbl(maximumX - minimumX), heightValue = CDbl(maximumY - minimumY)
            e.Graphics.DrawString("Ширина " & widthValue.ToString("0.###") & " м · высота " & heightValue.ToString("0.###") & " м", titleFont, Brushes.DimGray, New PointF(12.0F, ClientSize.Height - 28.0F))
        End Using
    End Sub

    ''' <summary>
    ''' Returns the four corners of an axis-aligned square with the given side, centred at (centerY,
    ''' centerHeight) in profile coordinates.
    ''' </summary>
    Private Shared Function SquareProfile(centerHeight As Double, side As Double, Optional centerY As Double = 0.0R) As List(Of BridgeFenceProfilePoint)
        Dim radius = side / 2.0R
        Return New List(Of BridgeFenceProfilePoint) From {
            New BridgeFenceProfilePoint(centerY - radius, centerHeight - radius),
            New BridgeFenceProfilePoint(centerY + radius, centerHeight - radius),
            New BridgeFenceProfilePoint(centerY + radius, centerHeight + radius),
            New BridgeFenceProfilePoint(centerY - radius, centerHeight + radius)}
    End Function

    Private Shared Function RectangleProfile(minimumY As Double, maximumY As Double, minimumZ As Double, maximumZ As Double) As List(Of BridgeFenceProfilePoint)
        Return New List(Of BridgeFenceProfilePoint) From {
            New BridgeFenceProfilePoint(minimumY, minimumZ),
            New BridgeFenceProfilePoint(maximumY, minimumZ),
            New BridgeFenceProfilePoint(maximumY, maximumZ),
            New BridgeFenceProfilePoint(minimumY, maximumZ)}
    End Function

    ''' <summary>
    ''' Like RectangleProfile, but produces PointF in drawing coordinates, for shapes added after
    ''' the layers are converted.
    ''' </summary>
    Private Shared Function RectanglePoints(minimumX As Double, maximumX As Double, minimumY As Double, maximumY As Double) As List(Of PointF)
        Return New List(Of PointF) From {
            New PointF(CSng(minimumX), CSng(minimumY)),
            New PointF(CSng(maximumX), CSng(minimumY)),
            New PointF(CSng(maximumX), CSng(maximumY)),
            New PointF(CSng(minimumX), CSng(maximumY))}
    End Function

    ''' <summary>
    ''' Treats the profile as a closed polygon, with the last point joined to the first. It collects
    ''' the Y values where the edges cross the horizontal line Z = level, using a 1e-6 tolerance. A
    ''' flat edge lying on the line contributes both of its ends. For example, a rectangle with Y
    ''' from 0 to 0.4 at level 0.5 returns (0, 0.4). Item2 is therefore the outermost crossing on
    ''' the right.
    ''' </summary>
    Private Shared Function HorizontalProfileRange(profile As IList(Of BridgeFenceProfilePoint), level As Double) As Tuple(Of Double, Double)
        Dim values As New List(Of Double)
        For i = 0 To profile.Count - 1
            Dim first = profile(i), second = profile(CInt((CLng(i) + 1L) Mod profile.Count))
            If Math.Abs(first.Z - second.Z) <= 0.000001R Then
                If Math.Abs(level - first.Z) <= 0.000001R Then values.AddRange(New Double() {first.Y, second.Y})
            ElseIf level >= Math.Min(first.Z, second.Z) - 0.000001R AndAlso level <= Math.Max(first.Z, second.Z) + 0.000001R Then
                Dim parameter = (level - first.Z) / (second.Z - first.Z)
                values.Add(first.Y + (second.Y - first.Y) * parameter)
            End If
        Next
        ' When nothing crosses the level, the whole Y extent of the profile is returned instead.
        If values.Count = 0 Then Return Tuple.Create(profile.Min(Function(point) point.Y), profile.Max(Function(point) point.Y))
        Return Tuple.Create(values.Min(), values.Max())
    End Function

    Private Sub DrawVerticalDimension(graphics As Graphics, map As Func(Of Double, Double, PointF), x As Double, minimum As Double, maximum As Double, caption As String)
        Dim first = map(x, minimum), second = map(x, maximum)
        Using pen As New Pen(Color.FromArgb(65, 80, 90), 1.0F)
            ' Arrow caps on both ends mark the line as a dimension between two heights.
            pen.CustomStartCap = New Drawing2D.AdjustableArrowCap(3.0F, 4.0F)
            pen.CustomEndCap = New Drawing2D.AdjustableArrowCap(3.0F, 4.0F)
            graphics.DrawLine(pen, first, second)
        End Using
        ' The caption is placed to the left of the line, clamped to at least 4 pixels from the
        ' edge, and vertically centred on the line.
        graphics.DrawString(caption, Font, Brushes.DimGray, New PointF(Math.Max(4.0F, first.X - graphics.MeasureString(caption, Font).Width - 6.0F), (first.Y + second.Y) / 2.0F - 8.0F))
    End Sub

    Private Sub DrawChannelThumbnail(graphics As Graphics, area As Rectangle, item As BridgeFenceElementParameters)
        graphics.DrawString("Сечение стойки", Font, Brushes.DimGray, CSng(area.Left), CSng(area.Top - 18))
        ' PostDepth is fitted across the box and PostWidth down it, with padding, using one factor
        ' for both so the section is not distorted.
        Dim factor = Math.Min((area.Width - 24.0R) / item.PostDepth, (area.Height - 22.0R) / item.PostWidth)
        Dim sectionWidth = CSng(item.PostDepth * factor), sectionHeight = CSng(item.PostWidth * factor), flange = CSng(item.PostFlangeThickness * factor), web = CSng(item.PostWebThickness * factor)
        Dim originX = area.Left + (area.Width - sectionWidth) / 2.0F, originY = area.Top + (area.Height - sectionHeight) / 2.0F
        ' The outline is a channel drawn with the web along the top, one web-thickness deep. Two
        ' flange-thickness legs hang down from it, which leaves the open side at the bottom.
        Dim points() As PointF = {
            New PointF(originX, originY), New PointF(originX + sectionWidth, originY), New PointF(originX + sectionWidth, originY + sectionHeight),
            New PointF(originX + sectionWidth - flange, originY + sectionHeight), New PointF(originX + sectionWidth - flange, originY + web),
            New PointF(originX + flange, originY + web), New PointF(originX + flange, originY + sectionHeight), New PointF(originX, originY + sectionHeight)}
        Using fill As New SolidBrush(Color.FromArgb(175, 164, 178, 182)), pen As New Pen(Color.FromArgb(44, 72, 84), 1.5F)
            graphics.FillPolygon(fill, points)
            graphics.DrawPolygon(pen, points)
        End Using
        graphics.DrawString("консоль ↑", Font, Brushes.DimGray, CSng(area.Left + 34), CSng(area.Bottom - 16))
    End Sub

    Private Sub DrawCentered(graphics As Graphics, message As String, area As Rectangle, color As Color)
        ' The text is centred both horizontally and vertically within the given area.
        Using brush As New SolidBrush(color), format As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
            graphics.DrawString(message, Font, brush, area, format)
        End Using
    End Sub
End Class
