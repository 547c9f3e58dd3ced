' Builds a 320×200 mm sheet for an orthogonal section study and renders it either to a GDI+
' Graphics (screen or PNG) or to SVG text. Build runs OrthogonalSectionBuilder, turns each overlap
' into a warning and fits the region rectangles into a fixed drawing area. It also prepares the
' title, caption, note and legend text as glyph paths through the CubeSheetRenderer that the
' renderer owns. Draw and ExportSvg both work in paper millimetres with Y pointing up: Draw
' through a flipped matrix, SVG through a flipped group. The styles, legend swatches and hatching
' are coded separately for each output, so a visual change must be made in both. Each export
' disposes the sheet it builds, and the renderer itself must be disposed to release its text
' renderer.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Globalization

Namespace DrawingCore
''' <summary>Строит проверяемый и масштабируемый лист ортогонального сечения без скрытия перекрывающихся линий.</summary>
Public NotInheritable Class SectionSheetRenderer
    Implements IDisposable

    ''' <summary>
    ''' Sheet size in millimetres. All region, text and legend coordinates are paper millimetres
    ''' inside this rectangle, with the origin at the bottom-left.
    ''' </summary>
    Public Const PaperWidth As Double = 320.0
    Public Const PaperHeight As Double = 200.0

    ''' <summary>
    ''' Perpendicular gap between the 45° hatch lines, not their step along an axis.
    ''' </summary>
    Private Const HatchSpacingMm As Single = 3.0F

    ''' <summary>
    ''' Reused by every Build call through TextPath, and disposed in Dispose.
    ''' </summary>
    Private ReadOnly textRenderer As CubeSheetRenderer

    Public Sub New()
        textRenderer = New CubeSheetRenderer()
    End Sub

    Public Function Build(ByVal document As SectionStudyDocument) As SectionSheetDocument
        If document Is Nothing Then Throw New ArgumentNullException(NameOf(document))

        ' Overlaps are only reported. Every region is still placed and drawn, so overlapping
        ' outlines appear on top of each other.
        Dim section = OrthogonalSectionBuilder.Build(document)
        Dim warnings = New List(Of String)()

        For Each overlap In section.Overlaps
            warnings.Add("Проекции элементов «" & overlap.FirstElementId & "» и «" & overlap.SecondElementId & "» перекрываются; скрытие линий не выполняется.")
        Next

        Dim regions = New List(Of SectionSheetRegion)()
        Dim textPaths = New List(Of Drawing2D.GraphicsPath)()

        ' Positions are paper millimetres with Y up: the title at 184 sits near the top edge, and
        ' the note at 8 sits near the bottom.
        textPaths.Add(TextPath("Ортогональное сечение — исследовательский прототип", 20.0, 184.0, document.Style.TitleTextHeightMm, "left", document.Style.FontKey))
        textPaths.Add(TextPath(PlaneCaption(document), 20.0, 174.0, document.Style.NoteTextHeightMm, "left", document.Style.FontKey))
        textPaths.Add(TextPath("Без скрытия линий. Перекрытия проекций требуют ручной проверки.", 20.0, 8.0, document.Style.SmallTextHeightMm, "left", document.Style.FontKey))

        ' With no regions, the sheet still gets its title, caption, note and legend, but no
        ' geometry.
        If section.Regions.Count > 0 Then
            Dim minU = Double.PositiveInfinity
            Dim minV = Double.PositiveInfinity
            Dim maxU = Double.NegativeInfinity
            Dim maxV = Double.NegativeInfinity
            For Each region In section.Regions
                minU = Math.Min(minU, region.MinU)
                minV = Math.Min(minV, region.MinV)
                maxU = Math.Max(maxU, region.MaxU)
                maxV = Math.Max(maxV, region.MaxV)
            Next

            Dim availableLeft = 20.0
            Dim availableTop = 24.0
            Dim availableWidth = 220.0
            Dim availableHeight = 136.0
            ' Uniform scale that fits the section's bounding box into the 220×136 mm area.
            ' Example: an extent of 2×1 gives min(220/2, 136/1) = 110, so the drawing is 220×110
            ' mm. The extra 26 mm of height is split evenly above and below by the offsets that
            ' follow.
            Dim scale = Math.Min(availableWidth / (maxU - minU), availableHeight / (maxV - minV))
            Dim drawWidth = (maxU - minU) * scale
            Dim drawHeight = (maxV - minV) * scale
            Dim offsetU = availableLeft + (availableWidth - drawWidth) / 2.0 - minU * scale
            Dim offsetV = availableTop + (availableHeight - drawHeight) / 2.0 - minV * scale

            ' Each rectangle's Y is its minimum V, so in the Y-up paper space the rectangle
            ' extends upward from there.
            For Each region In section.Regions
                regions.Add(New SectionSheetRegion(
                    region.ElementId,
                    region.Role,
                    New RectangleF(
                        CSng(offsetU + region.MinU * scale),
                        CSng(offsetV + region.MinV * scale),
                        CSng((region.MaxU - region.MinU) * scale),
                        CSng((region.MaxV - region.MinV) * scale))))
            Next
        End If

        ' The legend labels are added after the title paths. DrawLegend and AppendSvgLegend draw
        ' the matching swatches at render time.
        AddLegend(textPaths, document.Style)
        Return New SectionSheetDocument(document, section, regions, textPaths, warnings)
    End Function

    Public Sub Draw(
        ByVal graphics As Drawing.Graphics,
        ByVal document As SectionSheetDocument,
        ByVal target As RectangleF,
        ByVal drawPaper As Boolean,
        Optional ByVal zoomMultiplier As Single = 1.0F)

        If graphics Is Nothing Then Throw New ArgumentNullException(NameOf(graphics))
        If document Is Nothing Then Throw New ArgumentNullException(NameOf(document))

        ' Fits the sheet into the target while keeping the 320:200 aspect, then centres it.
        ' Example: a 1600×1000 target gives a scale of 5 pixels per millimetre, with left and top
        ' both 0.
        Dim scale = Math.Min(target.Width / 320.0F, target.Height / 200.0F) * zoomMultiplier
        Dim width = 320.0F * scale
        Dim height = 200.0F * scale
        Dim left = target.Left + (target.Width - width) / 2.0F
        Dim top = target.Top + (target.Height - height) / 2.0F

        ' ExportPng passes False because it has already cleared the bitmap to white.
        If drawPaper Then
            graphics.FillRectangle(Drawing.Brushes.White, left, top, width, height)
            graphics.DrawRectangle(Drawing.Pens.LightSlateGray, left, top, width, height)
        End If

        ' Save and Restore put the caller's transform and smoothing mode back after the paper
        ' content is drawn.
        Dim state = graphics.Save()
        graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        ' Maps paper (x, y) to (left + x·scale, top + height − y·scale), which flips Y. With the
        ' 1600×1000 example, paper (20, 8) lands at pixel (100, 960).
        Using matrix As New Drawing2D.Matrix(scale, 0.0F, 0.0F, -scale, left, top + height)
            graphics.Transform = matrix
        End Using

        DrawPaperContent(graphics, document)
        graphics.Restore(state)
    End Sub

    ''' <summary>
    ''' The bitmap keeps the paper's aspect ratio: the default width of 1600 gives
    ''' CInt(1600·200/320) = 1000 pixels of height. Build rejects a null document.
    ''' </summary>
    Public Sub ExportPng(ByVal path As String, ByVal document As SectionStudyDocument, Optional ByVal widthPixels As Integer = 1600)
        If String.IsNullOrWhiteSpace(path) Then
            Throw New ArgumentException("Не указан путь PNG.", NameOf(path))
        End If

        Dim heightPixels = CInt(widthPixels * PaperHeight / PaperWidth)
        Using sheet = Build(document)
            Using bitmap As New Drawing.Bitmap(widthPixels, heightPixels, Drawing.Imaging.PixelFormat.Format32bppArgb)
                Using graphics = Drawing.Graphics.FromImage(bitmap)
                    graphics.Clear(Drawing.Color.White)
                    Draw(graphics, sheet, New RectangleF(0.0F, 0.0F, widthPixels, heightPixels), False, 1.0F)
                    ' Only sets the DPI stored in the file after drawing; the pixel content does
                    ' not change.
                    bitmap.SetResolution(96.0F, 96.0F)
                    bitmap.Save(path, Imaging.ImageFormat.Png)
                End Using
            End Using
        End Using
    End Sub

    Public Sub ExportSvg(ByVal path As String, ByVal document As SectionStudyDocument)
        If String.IsNullOrWhiteSpace(path) Then
            Throw New ArgumentException("Не указан путь SVG.", NameOf(path))
        End If

        Using sheet = Build(document)
            ' Export is refused when the sheet reports itself invalid. The warnings are joined
            ' into the exception message, and no file is written.
            If Not sheet.IsValid Then
                Throw New InvalidOperationException("Экспорт SVG отменён: " & String.Join(" ", sheet.Warnings))
            End If

            Dim svg = New System.Text.StringBuilder()
            svg.AppendLine("<?xml version=""1.0"" encoding=""utf-8""?>")
            ' A width of 320mm with viewBox 0 0 320 200 makes one user unit equal one millimetre,
            ' so paper coordinates are written as they are.
            svg.AppendLine("<svg xmlns=""http://www.w3.org/2000/svg"" width=""320mm"" height=""200mm"" viewBox=""0 0 320 200"">")
            svg.AppendLine("  <metadata>MIROBEX orthogonal section study; no hidden-line removal; font-key: " & EscapeXml(document.Style.FontKey) & "</metadata>")
            svg.AppendLine("  <rect x=""0"" y=""0"" width=""320"" height=""200"" fill=""white""/>")
            ' The same Y flip as Draw's matrix, so regions, hatching and glyph paths use their
            ' Y-up paper coordinates unchanged.
            svg.AppendLine("  <g transform=""translate(0 200) scale(1 -1)"">")

            For Each region In sheet.Regions
                AppendSvgRegion(svg, region, document.Style)
            Next

            AppendSvgLegend(svg, document.Style)

            For Each glyphPath In sheet.TextPaths
                svg.Append("    <path d=""").Append(ToSvgPathData(glyphPath)).AppendLine(""" fill=""#20324d"" stroke=""none""/>")
            Next

            svg.AppendLine("  </g>")
            svg.AppendLine("</svg>")
            ' UTF8Encoding(False) writes no byte-order mark ahead of the XML declaration.
            IO.File.WriteAllText(path, svg.ToString(), New System.Text.UTF8Encoding(False))
        End Using
    End Sub

    ''' <summary>
    ''' Any role other than CutSurface or VisibleBeyondPlane falls into Case Else and gets a dashed
    ''' outline.
    ''' </summary>
    Private Sub DrawPaperContent(ByVal graphics As Drawing.Graphics, ByVal document As SectionSheetDocument)
        For Each region In document.Regions
            Dim bounds = region.Bounds
            Select Case region.Role
                Case SectionElementRole.CutSurface
                    Using fill As New Drawing.SolidBrush(Drawing.Color.FromArgb(219, 232, 255))
                        ' Pen widths are given in millimetres because the paper transform also
                        ' scales pens.
                        Using stroke As New Drawing.Pen(Drawing.Color.FromArgb(37, 99, 235), CSng(document.Source.Style.VisibleLineWidthMm))
                            graphics.FillRectangle(fill, bounds)
                            graphics.DrawRectangle(stroke, bounds.X, bounds.Y, bounds.Width, bounds.Height)
                        End Using
                    End Using
                    DrawHatch(graphics, bounds, document.Source.Style)
                Case SectionElementRole.VisibleBeyondPlane
                    Using pen As New Drawing.Pen(Drawing.Color.FromArgb(93, 109, 133), CSng(document.Source.Style.ThinLineWidthMm))
                        graphics.DrawRectangle(pen, bounds.X, bounds.Y, bounds.Width, bounds.Height)
                    End Using
                Case Else
                    Using pen As New Drawing.Pen(Drawing.Color.FromArgb(32, 50, 77), CSng(document.Source.Style.ThinLineWidthMm))
                        ' GDI+ dash lengths are multiples of the pen width, so each millimetre
                        ' length is divided by the thin line width. The SVG path writes the
                        ' millimetres directly.
                        pen.DashPattern = New Single() {
                            CSng(document.Source.Style.HiddenDashLengthMm / document.Source.Style.ThinLineWidthMm),
                            CSng(document.Source.Style.HiddenGapLengthMm / document.Source.Style.ThinLineWidthMm)}
                        graphics.DrawRectangle(pen, bounds.X, bounds.Y, bounds.Width, bounds.Height)
                    End Using
            End Select
        Next

        ' The legend is drawn after the regions, and the text is filled last so it sits on top of
        ' the geometry.
        DrawLegend(graphics, document.Source.Style)

        For Each glyphPath In document.TextPaths
            Using brush As New Drawing.SolidBrush(Drawing.Color.FromArgb(32, 50, 77))
                graphics.FillPath(brush, glyphPath)
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Each label at x 264 pairs with a swatch at x 252 in the same row, as drawn by DrawLegend and
    ''' AppendSvgLegend. A row moved here must be moved there too.
    ''' </summary>
    Private Sub AddLegend(ByVal paths As List(Of Drawing2D.GraphicsPath), ByVal style As CubeDrawingStyle)
        paths.Add(TextPath("Условные обозначения", 252.0, 148.0, style.NoteTextHeightMm, "left", style.FontKey))
        paths.Add(TextPath("Сечено плоскостью", 264.0, 132.0, style.SmallTextHeightMm, "left", style.FontKey))
        paths.Add(TextPath("За плоскостью", 264.0, 114.0, style.SmallTextHeightMm, "left", style.FontKey))
        paths.Add(TextPath("Показано без рассечения", 264.0, 96.0, style.SmallTextHeightMm, "left", style.FontKey))
    End Sub

    Private Shared Sub DrawLegend(ByVal graphics As Drawing.Graphics, ByVal style As CubeDrawingStyle)
        Dim cutSwatch = New RectangleF(252.0F, 128.0F, 8.0F, 5.0F)
        Using fill As New Drawing.SolidBrush(Drawing.Color.FromArgb(219, 232, 255))
            Using stroke As New Drawing.Pen(Drawing.Color.FromArgb(37, 99, 235), CSng(style.VisibleLineWidthMm))
                graphics.FillRectangle(fill, cutSwatch)
                graphics.DrawRectangle(stroke, cutSwatch.X, cutSwatch.Y, cutSwatch.Width, cutSwatch.Height)
            End Using
        End Using
        DrawHatch(graphics, cutSwatch, style)

        Using pen As New Drawing.Pen(Drawing.Color.FromArgb(93, 109, 133), CSng(style.ThinLineWidthMm))
            graphics.DrawRectangle(pen, 252.0F, 110.0F, 8.0F, 5.0F)
        End Using
        Using pen As New Drawing.Pen(Drawing.Color.FromArgb(32, 50, 77), CSng(style.ThinLineWidthMm))
            pen.DashPattern = New Single() {CSng(style.HiddenDashLengthMm / style.ThinLineWidthMm), CSng(style.HiddenGapLengthMm / style.ThinLineWidthMm)}
            graphics.DrawRectangle(pen, 252.0F, 92.0F, 8.0F, 5.0F)
        End Using
    End Sub

    Private Function TextPath(
        ByVal text As String,
        ByVal x As Double,
        ByVal y As Double,
        ByVal height As Double,
        ByVal alignment As String,
        ByVal fontKey As String) As Drawing2D.GraphicsPath

        Return textRenderer.CreateTextPath(text, x, y, height, alignment, 0.0, fontKey)
    End Function

    ''' <summary>
    ''' Example: axis X, coordinate 1.25, a Positive direction and SectionOnly give "Плоскость X =
    ''' 1250 мм; наблюдатель +X; Сечение". The coordinate is multiplied by 1000 and shown with up to
    ''' three decimals in invariant format. Any other direction gives "−", and any other view mode
    ''' gives "Разрез".
    ''' </summary>
    Private Shared Function PlaneCaption(ByVal document As SectionStudyDocument) As String
        Dim sign = If(document.Plane.Direction = SectionDirection.Positive, "+", "−")
        Dim kind = If(document.ViewMode = SectionViewMode.SectionOnly, "Сечение", "Разрез")
        Return "Плоскость " & document.Plane.Axis.ToString() & " = " &
               (document.Plane.Coordinate * 1000.0).ToString("0.###", CultureInfo.InvariantCulture) &
               " мм; наблюдатель " & sign & document.Plane.Axis.ToString() & "; " & kind
    End Function

    ''' <summary>
    ''' Roles other than CutSurface and ShownUncut keep the thin solid outline with no fill. Dash
    ''' lengths are written in millimetres because SVG user units are millimetres here.
    ''' </summary>
    Private Shared Sub AppendSvgRegion(ByVal builder As System.Text.StringBuilder, ByVal region As SectionSheetRegion, ByVal style As CubeDrawingStyle)
        Dim fill = "none"
        Dim stroke = "#5d6d85"
        Dim strokeWidth = style.ThinLineWidthMm
        Dim dash As String = Nothing

        If region.Role = SectionElementRole.CutSurface Then
            fill = "#dbe8ff"
            stroke = "#2563eb"
            strokeWidth = style.VisibleLineWidthMm
        ElseIf region.Role = SectionElementRole.ShownUncut Then
            stroke = "#20324d"
            dash = Number(style.HiddenDashLengthMm) & " " & Number(style.HiddenGapLengthMm)
        End If

        builder.Append("    <rect x=""").Append(Number(region.Bounds.X)).
            Append(""" y=""").Append(Number(region.Bounds.Y)).
            Append(""" width=""").Append(Number(region.Bounds.Width)).
            Append(""" height=""").Append(Number(region.Bounds.Height)).
            Append(""" fill=""").Append(fill).
            Append(""" stroke=""").Append(stroke).
            Append(""" stroke-width=""").Append(Number(strokeWidth)).Append(""""c)
        If dash IsNot Nothing Then
            builder.Append(" stroke-dasharray=""").Append(dash).Append(""""c)
        End If
        builder.AppendLine("/>")

        ' The hatch is appended after its rectangle, so it paints over the fill.
        If region.Role = SectionElementRole.CutSurface Then
            AppendSvgHatch(builder, region.Bounds, style)
        End If
    End Sub

    ''' <summary>
    ''' Repeats DrawLegend's three swatches at the same positions and in the same colours, for the
    ''' SVG output.
    ''' </summary>
    Private Shared Sub AppendSvgLegend(ByVal builder As System.Text.StringBuilder, ByVal style As CubeDrawingStyle)
        builder.Append("    <rect x=""252"" y=""128"" width=""8"" height=""5"" fill=""#dbe8ff"" stroke=""#2563eb"" stroke-width=""").Append(Number(style.VisibleLineWidthMm)).AppendLine("""/>")
        AppendSvgHatch(builder, New RectangleF(252.0F, 128.0F, 8.0F, 5.0F), style)
        builder.Append("    <rect x=""252"" y=""110"" width=""8"" height=""5"" fill=""none"" stroke=""#5d6d85"" stroke-width=""").Append(Number(style.ThinLineWidthMm)).AppendLine("""/>")
        builder.Append("    <rect x=""252"" y=""92"" width=""8"" height=""5"" fill=""none"" stroke=""#20324d"" stroke-width=""").Append(Number(style.ThinLineWidthMm)).
            Append(""" stroke-dasharray=""").Append(Number(style.HiddenDashLengthMm)).Append(" ").Append(Number(style.HiddenGapLengthMm)).AppendLine("""/>")
    End Sub

    Private Shared Sub DrawHatch(ByVal graphics As Drawing.Graphics, ByVal bounds As RectangleF, ByVal style As CubeDrawingStyle)
        Using pen As New Drawing.Pen(Drawing.Color.FromArgb(37, 99, 235), CSng(style.ThinLineWidthMm))
            For Each segment In CreateHatchLines(bounds)
                graphics.DrawLine(pen, segment.A, segment.B)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Each hatch segment becomes its own path element, using the same lines as the GDI+ hatch.
    ''' </summary>
    Private Shared Sub AppendSvgHatch(ByVal builder As System.Text.StringBuilder, ByVal bounds As RectangleF, ByVal style As CubeDrawingStyle)
        For Each segment In CreateHatchLines(bounds)
            builder.Append("    <path d=""M ").Append(Number(segment.A.X)).Append(" ").Append(Number(segment.A.Y)).
                Append(" L ").Append(Number(segment.B.X)).Append(" ").Append(Number(segment.B.Y)).
                Append(""" fill=""none"" stroke=""#2563eb"" stroke-width=""").Append(Number(style.ThinLineWidthMm)).AppendLine("""/>")
        Next
    End Sub

    ''' <summary>
    ''' Lines follow y = x + offset at 45°. A step of 3·√2 in offset gives the 3 mm perpendicular
    ''' gap. The first offset is floored to a multiple of the step, so hatches in every region line
    ''' up on one paper-wide grid. The range runs from the line through the bottom-right corner to
    ''' the line through the top-left corner. Example: the swatch 252..260 × 128..133 starts at −32
    ''' steps (≈ −135.76), which touches no edge and is skipped. The next offset, ≈ −131.52, meets x
    ''' = 260 at y ≈ 128.48 and y = 128 at x ≈ 259.52, giving one short segment.
    ''' </summary>
    Private Shared Function CreateHatchLines(ByVal bounds As RectangleF) As List(Of HatchLine)
        Dim result = New List(Of HatchLine)()
        Dim minX = bounds.X
        Dim maxX = bounds.X + bounds.Width
        Dim minY = bounds.Y
        Dim maxY = bounds.Y + bounds.Height
        Dim spacing = HatchSpacingMm * CSng(Math.Sqrt(2.0))
        Dim startOffset = CSng(Math.Floor((minY - maxX) / spacing) * spacing)
        Dim endOffset = maxY - minX

        Dim offset = startOffset
        While offset <= endOffset + 0.0001F
            Dim points = New List(Of PointF)(4)
            AddHatchPoint(points, New PointF(minX, minX + offset), minX, minY, maxX, maxY)
            AddHatchPoint(points, New PointF(maxX, maxX + offset), minX, minY, maxX, maxY)
            AddHatchPoint(points, New PointF(minY - offset, minY), minX, minY, maxX, maxY)
            AddHatchPoint(points, New PointF(maxY - offset, maxY), minX, minY, maxX, maxY)
            ' A line that meets the rectangle at only one corner yields a single point and is
            ' dropped.
            If points.Count >= 2 Then
                result.Add(New HatchLine(points(0), points(1)))
            End If
            offset += spacing
        End While

        Return result
    End Function

    ''' <summary>
    ''' Points outside the rectangle by more than 1e-4 are discarded. A point within 1e-4 of one
    ''' already kept is also skipped, which happens when a line passes through a corner and hits two
    ''' edges there.
    ''' </summary>
    Private Shared Sub AddHatchPoint(
        ByVal points As List(Of PointF),
        ByVal point As PointF,
        ByVal minX As Single,
        ByVal minY As Single,
        ByVal maxX As Single,
        ByVal maxY As Single)

        If point.X < minX - 0.0001F OrElse point.X > maxX + 0.0001F OrElse
           point.Y < minY - 0.0001F OrElse point.Y > maxY + 0.0001F Then
            Exit Sub
        End If

        For Each existing In points
            If Math.Abs(existing.X - point.X) <= 0.0001F AndAlso Math.Abs(existing.Y - point.Y) <= 0.0001F Then
                Exit Sub
            End If
        Next

        points.Add(point)
    End Sub

    ''' <summary>
    ''' GDI+ point types are read from the low three bits: 0 starts a figure, 1 is a line, and 3 is
    ''' a Bézier that uses three points. Bit 0x80 marks the end of a closed subpath. Other bits,
    ''' such as markers, are masked off.
    ''' </summary>
    Private Shared Function ToSvgPathData(ByVal path As Drawing2D.GraphicsPath) As String
        Dim data = path.PathData
        Dim result = New System.Text.StringBuilder()
        Dim index = 0

        While index < data.Points.Length
            Dim pointType = CByte(data.Types(index) And &H7)
            Dim closesSubpath = (data.Types(index) And &H80) <> 0

            Select Case pointType
                Case 0
                    result.Append("M ").Append(Number(data.Points(index).X)).Append(" ").Append(Number(data.Points(index).Y)).Append(" ")
                Case 1
                    result.Append("L ").Append(Number(data.Points(index).X)).Append(" ").Append(Number(data.Points(index).Y)).Append(" ")
                Case 3
                    If index + 2 >= data.Points.Length Then
                        Throw New IO.InvalidDataException("Недопустимый контур текста.")
                    End If

                    result.Append("C ").Append(Number(data.Points(index).X)).Append(" ").Append(Number(data.Points(index).Y)).
                        Append(" ").Append(Number(data.Points(index + 1).X)).Append(" ").Append(Number(data.Points(index + 1).Y)).
                        Append(" ").Append(Number(data.Points(index + 2).X)).Append(" ").Append(Number(data.Points(index + 2).Y)).Append(" ")
                    ' For a Bézier, the close flag sits on its last point, so it is read from
                    ' index + 2, and those two extra points are skipped.
                    closesSubpath = (data.Types(index + 2) And &H80) <> 0
                    index += 2
            End Select

            If closesSubpath Then
                result.Append("Z ")
            End If

            index += 1
        End While

        Return result.ToString().Trim()
    End Function

    ''' <summary>
    ''' &amp; is replaced first so the entities added afterwards are not escaped twice. This is used
    ''' only for the font key in the metadata text.
    ''' </summary>
    Private Shared Function EscapeXml(ByVal value As String) As String
        Return value.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;")
    End Function

    ''' <summary>
    ''' Invariant culture guarantees a '.' decimal separator, and trailing zeros are dropped. Single
    ''' values arrive widened to Double, so 0.1F prints as 0.100000001490116.
    ''' </summary>
    Private Shared Function Number(ByVal value As Double) As String
        Return value.ToString("0.###############", CultureInfo.InvariantCulture)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        textRenderer.Dispose()
    End Sub

    ''' <summary>
    ''' One hatch segment between two points where the line crosses the rectangle's edges.
    ''' </summary>
    Private Structure HatchLine
        Public Sub New(ByVal startPoint As PointF, ByVal endPoint As PointF)
            Me.A = startPoint
            Me.B = endPoint
        End Sub

        Public ReadOnly A As PointF
        Public ReadOnly B As PointF
    End Structure
End Class
End Namespace
