' Draws a scaled cross-section of a bridge deck at one station by turning section rows into
' straight links, then painting them with dimension lines, slope labels and curb-height labels.
' Each property setter stores its value and invalidates the control, so every paint rebuilds the
' links from the current fields through BuildPreviewLinks. OnPaint measures all label text first
' and derives horizontal margins and one offset-to-pixel mapping from it. It then packs labels
' into rows with PackLabelRows and trims them to the available height with SelectVisibleLabelRows,
' and only after that fixes the vertical scale. Links of the selected element use a different pen
' and get priority when connection labels have to be dropped.
Imports System.Drawing.Drawing2D
Imports System.Globalization

Public Class BridgeDeckSectionPreviewControl
    Inherits Control

    ''' <summary>
    ''' Nothing until the Parameters property is set, and OnPaint draws nothing while it is Nothing.
    ''' </summary>
    Private previewParameters As BridgeDeckParameters
    ''' <summary>
    ''' Compared ordinally with element ids; never Nothing because the setter maps Nothing to an
    ''' empty string.
    ''' </summary>
    Private selectedId As String = String.Empty
    Private previewStation As Double
    ''' <summary>
    ''' Added to every link offset in BuildPreviewLinks, which shifts the whole section sideways
    ''' against the axis at offset zero; elevations are not affected.
    ''' </summary>
    Private previewTransverseOffset As Double

    Public Sub New()
        ' Double buffering stops the full repaint that follows every property change from
        ' flickering.
        DoubleBuffered = True
        BackColor = Color.White
        MinimumSize = New Size(200, 120)
    End Sub

    Public Property Parameters As BridgeDeckParameters
        Get
            Return previewParameters
        End Get
        Set(value As BridgeDeckParameters)
            previewParameters = value
            RequestRepaint()
        End Set
    End Property

    Public Property SelectedElementId As String
        Get
            Return selectedId
        End Get
        Set(value As String)
            selectedId = If(value, String.Empty)
            RequestRepaint()
        End Set
    End Property

    Public Property Station As Double
        Get
            Return previewStation
        End Get
        Set(value As Double)
            previewStation = value
            RequestRepaint()
        End Set
    End Property

    Public Property TransverseOffset As Double
        Get
            Return previewTransverseOffset
        End Get
        Set(value As Double)
            previewTransverseOffset = value
            RequestRepaint()
        End Set
    End Property

    ''' <summary>
    ''' Every setter routes here, so a repaint is queued rather than drawn at once, and several
    ''' changes in a row lead to one OnPaint.
    ''' </summary>
    Private Sub RequestRepaint()
        Invalidate()
    End Sub

    ''' <summary>
    ''' Turns the section rows for a station into display links, one per row, except that a row with
    ''' a reverse slope yields two links meeting at its break point. Curb rows carry slope 0 and a
    ''' label with the curb height in metres. Other links carry the element's permille slope,
    ''' formatted by FormatSlope. The section is built with a zero transverse offset and the offset
    ''' is added here, so only horizontal positions move.
    ''' </summary>
    Public Shared Function BuildPreviewLinks(
        parameters As BridgeDeckParameters,
        station As Double,
        transverseOffset As Double) As List(Of BridgeDeckPreviewLink)
        Dim sectionRows = BridgeDeckGeometry.BuildSection(parameters, station, 0.0)
        ' ToDictionary throws on duplicate element ids, and the lookup below throws if a row names
        ' an unknown id; OnPaint catches either and paints nothing.
        Dim elementsById = parameters.Elements.ToDictionary(Function(item) item.Id, StringComparer.Ordinal)
        Dim links = New List(Of BridgeDeckPreviewLink)()

        For Each sectionRow In sectionRows
            Dim element = elementsById(sectionRow.ElementId)
            If element.Kind = BridgeDeckElementKind.Curb Then
                links.Add(CreateLink(
                    element,
                    sectionRow.Side,
                    sectionRow.InnerOffset + transverseOffset,
                    sectionRow.InnerElevation,
                    sectionRow.OuterOffset + transverseOffset,
                    sectionRow.OuterElevation,
                    0.0,
                    False,
                    element.CurbHeight.ToString("0.###", CultureInfo.CurrentCulture) & " м"))
            ElseIf sectionRow.HasReverseSlope Then
                ' The first half runs from the inner edge to the break with the main slope; the
                ' second continues from the break to the outer edge with the reverse slope and is
                ' flagged as reverse.
                links.Add(CreateLink(
                    element,
                    sectionRow.Side,
                    sectionRow.InnerOffset + transverseOffset,
                    sectionRow.InnerElevation,
                    sectionRow.BreakOffset + transverseOffset,
                    sectionRow.BreakElevation,
                    element.SlopePermille,
                    False,
                    FormatSlope(element.SlopePermille)))
                links.Add(CreateLink(
                    element,
                    sectionRow.Side,
                    sectionRow.BreakOffset + transverseOffset,
                    sectionRow.BreakElevation,
                    sectionRow.OuterOffset + transverseOffset,
                    sectionRow.OuterElevation,
                    element.ReverseSlopePermille,
                    True,
                    FormatSlope(element.ReverseSlopePermille)))
            Else
                links.Add(CreateLink(
                    element,
                    sectionRow.Side,
                    sectionRow.InnerOffset + transverseOffset,
                    sectionRow.InnerElevation,
                    sectionRow.OuterOffset + transverseOffset,
                    sectionRow.OuterElevation,
                    element.SlopePermille,
                    False,
                    FormatSlope(element.SlopePermille)))
            End If
        Next

        Return links
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        If previewParameters Is Nothing Then Return

        Dim links As List(Of BridgeDeckPreviewLink)
        ' Any exception while building links is swallowed, so a bad parameter set leaves the
        ' control blank instead of failing the paint.
        Try
            links = BuildPreviewLinks(previewParameters, previewStation, previewTransverseOffset)
        Catch ex As Exception
            Return
        End Try

        If links.Count = 0 Then Return

        ' The horizontal range always includes offset zero, which keeps the axis line inside the
        ' drawing even when every element lies on one side.
        Dim originX = Math.Min(0.0, links.Min(Function(item) Math.Min(item.StartOffset, item.EndOffset)))
        Dim maximumX = Math.Max(0.0, links.Max(Function(item) Math.Max(item.StartOffset, item.EndOffset)))
        Dim baseZ = links.Min(Function(item) Math.Min(item.StartElevation, item.EndElevation))
        Dim maximumZ = links.Max(Function(item) Math.Max(item.StartElevation, item.EndElevation))
        ' The floors on both spans keep the scale divisions finite for a single point or a
        ' perfectly flat section.
        Dim spanX = Math.Max(1.0, maximumX - originX)
        Dim spanZ = Math.Max(0.5, maximumZ - baseZ)

        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        Using mutedPen As New Pen(Color.FromArgb(107, 127, 132), 1.0F)
            Using outlinePen As New Pen(Color.FromArgb(48, 123, 142), 2.0F)
                Using armaturePen As New Pen(Color.FromArgb(132, 185, 191), 2.0F)
                    Using axisPen As New Pen(Color.FromArgb(107, 127, 132), 1.0F)
                        Using inkBrush As New SolidBrush(Color.FromArgb(54, 72, 78))
                        Dim measuredLabels As New Dictionary(Of BridgeDeckPreviewLink, SizeF)()
                        Dim maximumSingleLineLabelWidth = 0.0F

                        ' Links with no horizontal length are vertical steps whose labels are
                        ' drawn beside them, so the widest such label decides how much side margin
                        ' to reserve.
                        For Each link In links
                            Dim measuredLabel = e.Graphics.MeasureString(link.Label, Font)
                            measuredLabels(link) = measuredLabel
                            If Math.Abs(link.EndOffset - link.StartOffset) <= 0.000000001 Then
                                maximumSingleLineLabelWidth = Math.Max(maximumSingleLineLabelWidth, measuredLabel.Width)
                            End If
                        Next

                        ' Clearance is the label width plus the 4 px label gap and 2 px spare. For
                        ' example, a 30 px label gives 36 px, so on a 400 px wide control
                        ' projectionX is 36, projectionRight is 364, and a 20 m span gets 16.4 px
                        ' per metre.
                        Dim labelClearance = maximumSingleLineLabelWidth + 4.0F + 2.0F
                        Dim projectionX = Math.Max(34.0F, labelClearance)
                        ' Keeping projectionRight at least one pixel right of projectionX keeps
                        ' projectionScaleX positive on very narrow controls.
                        Dim projectionRight = Math.Max(projectionX + 1.0F, ClientSize.Width - Math.Max(24.0F, labelClearance))
                        Dim projectionScaleX As Double = (projectionRight - projectionX) / spanX
                        Dim screenXForOffset As Func(Of Double, Single) =
                            Function(x) CSng(projectionX + (x - originX) * projectionScaleX)
                        ' Shifts a label's left edge so its whole width stays inside the client
                        ' area, pinning it at 0 when the label is wider than the control.
                        Dim clampX As Func(Of Single, Single, Single) =
                            Function(x, width) Math.Max(0.0F, Math.Min(x, Math.Max(0.0F, ClientSize.Width - width)))
                        ' One dimension per element: all links of an element merge into their
                        ' overall offset range, ordered left to right, and elements with zero
                        ' width (pure vertical steps) get no dimension.
                        Dim projectionPairs = links.GroupBy(Function(item) item.ElementId).
                            OrderBy(Function(group) group.Min(Function(item) Math.Min(item.StartOffset, item.EndOffset))).
                            Where(Function(group) group.Max(Function(item) Math.Max(item.StartOffset, item.EndOffset)) - group.Min(Function(item) Math.Min(item.StartOffset, item.EndOffset)) > 0.000000001).
                            ToList()
                        Dim projectionStarts As New List(Of Single)()
                        Dim projectionEnds As New List(Of Single)()
                        Dim projectionTexts As New List(Of String)()
                        Dim projectionBounds As New List(Of RectangleF)()

                        For Each group In projectionPairs
                            Dim minimumOffset = group.Min(Function(item) Math.Min(item.StartOffset, item.EndOffset))
                            Dim maximumOffset = group.Max(Function(item) Math.Max(item.StartOffset, item.EndOffset))
                            Dim startX = screenXForOffset(minimumOffset)
                            Dim endX = screenXForOffset(maximumOffset)
                            Dim projectionWidth = (maximumOffset - minimumOffset).ToString("0.###", CultureInfo.CurrentCulture)
                            Dim measuredLabel = e.Graphics.MeasureString(projectionWidth, Font)
                            Dim projectionX2Text = clampX((startX + endX - measuredLabel.Width) / 2.0F, measuredLabel.Width)
                            projectionStarts.Add(startX)
                            projectionEnds.Add(endX)
                            projectionTexts.Add(projectionWidth)
                            ' Y is a placeholder because only the horizontal extent matters for
                            ' row packing; the real Y is set from the packed row when drawing.
                            projectionBounds.Add(New RectangleF(projectionX2Text, 0.0F, measuredLabel.Width, measuredLabel.Height))
                        Next

                        Dim unitLabel = "м"
                        Dim unitLabelSize = e.Graphics.MeasureString(unitLabel, Font)
                        ' The unit label is appended last, right-aligned at projectionRight, so it
                        ' is packed together with the width labels; its index is
                        ' projectionBounds.Count - 1, one past the projection lists.
                        projectionBounds.Add(New RectangleF(clampX(projectionRight - unitLabelSize.Width, unitLabelSize.Width), 0.0F, unitLabelSize.Width, unitLabelSize.Height))
                        Dim projectionRows = PackLabelRows(projectionBounds, 4.0F)
                        Dim projectionRowCount = If(projectionRows.Length = 0, 0, projectionRows.Max() + 1)
                        Dim projectionRowHeight = If(projectionBounds.Count = 0, Font.Height + 2.0F, projectionBounds.Max(Function(bounds) bounds.Height) + 2.0F)
                        ' Connection labels belong to links with horizontal length, each centred
                        ' over its own link, and labels of the selected element are marked as
                        ' priority for SelectVisibleLabelRows.
                        Dim projectionLabelPairs = links.Where(Function(link) Math.Abs(link.EndOffset - link.StartOffset) > 0.000000001).ToList()
                        Dim reservedConnectionBounds As New List(Of RectangleF)()
                        Dim reservedConnectionVisibility As New List(Of Boolean)()

                        For Each link In projectionLabelPairs
                            Dim labelSize = measuredLabels(link)
                            Dim centerX As Single = (screenXForOffset(link.StartOffset) + screenXForOffset(link.EndOffset)) / 2.0F
                            Dim left As Single = clampX(centerX - labelSize.Width / 2.0F, labelSize.Width)
                            reservedConnectionBounds.Add(New RectangleF(left, 0.0F, labelSize.Width, labelSize.Height))
                            reservedConnectionVisibility.Add(String.Equals(link.ElementId, selectedId, StringComparison.Ordinal))
                        Next

                        Dim connectionRows = PackLabelRows(reservedConnectionBounds, 4.0F)
                        Dim connectionRowCount = If(connectionRows.Length = 0, 0, connectionRows.Max() + 1)
                        Dim connectionRowHeight = If(reservedConnectionBounds.Count = 0, Font.Height + 2.0F, reservedConnectionBounds.Max(Function(bounds) bounds.Height) + 2.0F)
                        ' The bottom band of at least 42 px holds the axis caption, and 24 px of
                        ' what remains is kept for the section itself. For a 200 px tall control
                        ' with a 15 px font, diagramBottom is 158 and centerAreaHeight is 134. One
                        ' reserved 17 px connection row then leaves 104 px, so at most six 17 px
                        ' projection rows are shown.
                        Dim diagramBottom = Math.Max(1.0F, ClientSize.Height - CSng(Math.Max(42.0F, e.Graphics.MeasureString("Ось трассы", Font).Height + 8.0F)))
                        Dim centerAreaHeight = Math.Max(2.0F, diagramBottom - 24.0F)
                        Dim connectionAreaHeight = If(connectionRowCount > 0, connectionRowHeight, 0.0F)
                        ' The 2 px top padding and 11 px for the dimension line and its spacing
                        ' come off before projection rows are counted, and one connection row is
                        ' reserved whenever any connection label exists.
                        Dim availableRowHeight = Math.Max(0.0F, centerAreaHeight - 2.0F - 11.0F - connectionAreaHeight)
                        Dim visibleProjectionRows = Math.Min(projectionRowCount, Math.Max(0, CInt(Math.Floor(availableRowHeight / Math.Max(1.0F, projectionRowHeight)))))
                        ' The dimension line sits 5 px under the last visible projection row, and
                        ' connection labels start 6 px below it.
                        Dim projectionDimensionY = 2.0F + visibleProjectionRows * projectionRowHeight + 5.0F
                        Dim connectionY = projectionDimensionY + 6.0F
                        Dim visibleConnectionRows = Math.Min(connectionRowCount, Math.Max(0, CInt(Math.Floor((centerAreaHeight - connectionY) / Math.Max(1.0F, connectionRowHeight)))))
                        ' When the packed rows do not fit, the labels are repacked into the
                        ' allowed rows, and any that get -1 are not drawn.
                        Dim visibleConnectionRows2 = SelectVisibleLabelRows(
                            reservedConnectionBounds,
                            connectionRows,
                            visibleConnectionRows,
                            reservedConnectionVisibility,
                            4.0F)
                        ' The top of the section may come no higher than just below the label
                        ' area, and this limit never goes past diagramBottom - 1 px.
                        Dim sectionBottomY = Math.Min(diagramBottom - 1.0F, Math.Max(projectionDimensionY + 6.0F, connectionY + visibleConnectionRows * connectionRowHeight + 2.0F))
                        ' Vertical exaggeration is capped at five times the horizontal scale. For
                        ' example, with 16.4 px per metre horizontally, 60 px of height and a 0.5
                        ' m elevation span, fitting would give 120 px per metre, but the cap gives
                        ' 82.
                        Dim scaleZ As Double = Math.Min(projectionScaleX * 5.0, Math.Max(1.0F, diagramBottom - sectionBottomY) / spanZ)
                        ' Maps an offset and an elevation to a screen point, with baseZ at
                        ' diagramBottom and higher elevations drawn further up.
                        Dim pointForDatum As Func(Of Double, Double, PointF) =
                            Function(x, z) New PointF(screenXForOffset(x), CSng(diagramBottom - (z - baseZ) * scaleZ))
                        Dim axisPoint = pointForDatum(0.0, baseZ)
                        Dim axisX = axisPoint.X
                        ' The axis is drawn at offset zero from the label area down to the datum;
                        ' its caption goes under diagramBottom and is kept inside the right edge.
                        e.Graphics.DrawLine(mutedPen, axisX, sectionBottomY, axisX, diagramBottom)
                        Dim axisLabelX = Math.Max(0.0F, Math.Min(axisX + 4.0F, CSng(ClientSize.Width - e.Graphics.MeasureString("Ось трассы", Font).Width - 2.0F)))
                        e.Graphics.DrawString("Ось трассы", Font, inkBrush, axisLabelX, diagramBottom + 4.0F)

                        For Each link In links
                            Dim startPoint = pointForDatum(link.StartOffset, link.StartElevation)
                            Dim endPoint = pointForDatum(link.EndOffset, link.EndElevation)
                            ' Links of the selected element use the lighter armaturePen; all
                            ' others use outlinePen.
                            e.Graphics.DrawLine(If(String.Equals(link.ElementId, selectedId, StringComparison.Ordinal), armaturePen, outlinePen), startPoint, endPoint)
                        Next

                        For index = 0 To projectionStarts.Count - 1
                            Dim startX = projectionStarts(index)
                            Dim endX = projectionEnds(index)
                            ' Dimension lines and their ±4 px end ticks are always drawn; only the
                            ' width text is skipped when its row did not fit.
                            e.Graphics.DrawLine(axisPen, startX, projectionDimensionY, endX, projectionDimensionY)
                            e.Graphics.DrawLine(axisPen, startX, projectionDimensionY - 4.0F, startX, projectionDimensionY + 4.0F)
                            e.Graphics.DrawLine(axisPen, endX, projectionDimensionY - 4.0F, endX, projectionDimensionY + 4.0F)
                            If projectionRows(index) >= visibleProjectionRows Then Continue For
                            Dim bounds = projectionBounds(index)
                            bounds.Y = 2.0F + projectionRows(index) * projectionRowHeight
                            e.Graphics.DrawString(projectionTexts(index), Font, inkBrush, bounds.Location)
                        Next

                        Dim unitIndex = projectionBounds.Count - 1
                        ' unitIndex is never negative because the unit label is always added, and
                        ' the label is drawn only if its packed row is visible.
                        If unitIndex >= 0 AndAlso projectionRows(unitIndex) < visibleProjectionRows Then
                            Dim unitBounds = projectionBounds(unitIndex)
                            unitBounds.Y = 2.0F + projectionRows(unitIndex) * projectionRowHeight
                            e.Graphics.DrawString(unitLabel, Font, inkBrush, unitBounds.Location)
                        End If

                        For index = 0 To projectionLabelPairs.Count - 1
                            ' -1 marks a label that SelectVisibleLabelRows could not place.
                            If visibleConnectionRows2(index) < 0 Then Continue For
                            Dim labelBounds = reservedConnectionBounds(index)
                            labelBounds.Y = connectionY + visibleConnectionRows2(index) * connectionRowHeight
                            e.Graphics.DrawString(projectionLabelPairs(index).Label, Font, inkBrush, labelBounds.Location)
                        Next

                        For Each link In links
                            ' Only vertical steps with a real height change get a label here,
                            ' using the same threshold as the margin measurement that reserved
                            ' room for them.
                            If Math.Abs(link.EndOffset - link.StartOffset) > 0.000000001 OrElse Math.Abs(link.EndElevation - link.StartElevation) <= 0.000000001 Then Continue For
                            Dim stepStart = pointForDatum(link.StartOffset, link.StartElevation)
                            Dim stepEnd = pointForDatum(link.EndOffset, link.EndElevation)
                            Dim labelSize = measuredLabels(link)
                            ' The label hangs below the lower end of the step (the larger screen
                            ' Y), beside it on the side the step belongs to.
                            Dim preferredLabelBounds = PreferredCurbLabelBounds(link.Side, stepStart.X, Math.Max(stepStart.Y, stepEnd.Y), labelSize, 4.0F)
                            preferredLabelBounds.X = clampX(preferredLabelBounds.X, preferredLabelBounds.Width)
                            ' A label that would reach into the label area above the section, or
                            ' past the control's bottom, is dropped rather than moved.
                            If preferredLabelBounds.Top < sectionBottomY OrElse preferredLabelBounds.Bottom > ClientSize.Height Then Continue For
                            e.Graphics.DrawString(link.Label, Font, inkBrush, preferredLabelBounds.Location)
                        Next
                        End Using
                    End Using
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Greedy first-fit packing: intervals are taken left to right, ties by original index. Each
    ''' goes into the first row whose last right edge plus the gap does not pass its left edge, or
    ''' else into a new row. Rows come back in input order. For example, spans 0–30, 20–50 and 40–70
    ''' with gap 4 get rows 0, 1, 0, since 40 is at least 30 + 4.
    ''' </summary>
    Friend Shared Function PackLabelRows(
        intervals As IList(Of RectangleF),
        horizontalGap As Single) As Integer()
        If intervals Is Nothing OrElse intervals.Count = 0 Then Return Array.Empty(Of Integer)()

        Dim gap = Math.Max(0.0F, horizontalGap)
        Dim rows(intervals.Count - 1) As Integer
        ' Holds only the right edge of the last interval in each row, which is enough because
        ' intervals arrive sorted by left edge.
        Dim rowRights As New List(Of Single)()

        For Each index In Enumerable.Range(0, intervals.Count).OrderBy(Function(value) intervals(value).Left).ThenBy(Function(value) value)
            Dim selectedRow = -1
            For row = 0 To rowRights.Count - 1
                If intervals(index).Left >= rowRights(row) + gap Then
                    selectedRow = row
                    Exit For
                End If
            Next
            If selectedRow < 0 Then
                selectedRow = rowRights.Count
                rowRights.Add(intervals(index).Right)
            Else
                rowRights(selectedRow) = intervals(index).Right
            End If
            rows(index) = selectedRow
        Next

        Return rows
    End Function

    ''' <summary>
    ''' Places a label outside a step. On the left side its right edge sits gap pixels left of
    ''' stepX; on any other side its left edge sits gap pixels right of it. Vertically it starts gap
    ''' pixels below stepBottomY, and a negative gap counts as zero.
    ''' </summary>
    Friend Shared Function PreferredCurbLabelBounds(
        side As BridgeDeckSide,
        stepX As Single,
        stepBottomY As Single,
        labelSize As SizeF,
        gap As Single) As RectangleF
        Dim horizontalGap = Math.Max(0.0F, gap)
        Dim verticalGap = Math.Max(0.0F, gap)
        Dim left = If(side = BridgeDeckSide.Left,
                      stepX - horizontalGap - labelSize.Width,
                      stepX + horizontalGap)
        Return New RectangleF(left, stepBottomY + verticalGap, labelSize.Width, labelSize.Height)
    End Function

    ''' <summary>
    ''' Returns a row for each interval within maximumRows, or -1 for an interval that cannot be
    ''' shown. If the packed rows already fit, they are copied unchanged. Otherwise intervals are
    ''' placed first-fit again, priority ones first and then by left edge and index, checking
    ''' overlap against every interval already in a row.
    ''' </summary>
    Private Shared Function SelectVisibleLabelRows(
        intervals As IList(Of RectangleF),
        packedRows As Integer(),
        maximumRows As Integer,
        priorities As IList(Of Boolean),
        horizontalGap As Single) As Integer()
        Dim rows = Enumerable.Repeat(-1, intervals.Count).ToArray()
        If intervals.Count = 0 OrElse maximumRows <= 0 Then Return rows
        ' The fast path also requires packedRows to have exactly one entry per interval.
        If packedRows.Length = intervals.Count AndAlso packedRows.All(Function(row) row >= 0 AndAlso row < maximumRows) Then
            Array.Copy(packedRows, rows, packedRows.Length)
            Return rows
        End If

        Dim gap = Math.Max(0.0F, horizontalGap)
        Dim rowIntervals As New List(Of List(Of RectangleF))()
        For row = 0 To maximumRows - 1
            rowIntervals.Add(New List(Of RectangleF)())
        Next

        For Each index In Enumerable.Range(0, intervals.Count).
            OrderByDescending(Function(item) priorities IsNot Nothing AndAlso item < priorities.Count AndAlso priorities(item)).
            ThenBy(Function(item) intervals(item).Left).
            ThenBy(Function(value) value)
            Dim bounds = intervals(index)
            For row = 0 To rowIntervals.Count - 1
                ' Two intervals conflict unless one ends at least gap pixels before the other
                ' starts.
                If rowIntervals(row).Any(Function(existing) Not (existing.Right + gap <= bounds.Left OrElse bounds.Right + gap <= existing.Left)) Then Continue For
                rowIntervals(row).Add(bounds)
                rows(index) = row
                Exit For
            Next
        Next

        Return rows
    End Function

    Private Shared Function CreateLink(
        element As BridgeDeckElement,
        side As BridgeDeckSide,
        startOffset As Double,
        startElevation As Double,
        endOffset As Double,
        endElevation As Double,
        slope As Double,
        isReverse As Boolean,
        label As String) As BridgeDeckPreviewLink
        Return New BridgeDeckPreviewLink(
            element.Id,
            side,
            startOffset,
            startElevation,
            endOffset,
            endElevation,
            slope,
            isReverse,
            label)
    End Function

    ''' <summary>
    ''' Formats with up to three decimals in the current culture and appends a per-mille sign, so 20
    ''' gives "20 ‰" and 2.5 gives "2.5 ‰" or "2,5 ‰" depending on the decimal separator.
    ''' </summary>
    Private Shared Function FormatSlope(value As Double) As String
        Return value.ToString("0.###", CultureInfo.CurrentCulture) & " ‰"
    End Function
End Class
