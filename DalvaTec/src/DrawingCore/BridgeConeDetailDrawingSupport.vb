' Builds detail drawing sheets in paper millimetres. It creates a framed, titled A3 landscape
' document, then adds lines, polylines, text, dimensions and ruled tables to it. Model geometry
' reaches the paper through a DetailMap from Fit, which centres the points' bounding box in a
' target rectangle at one uniform scale. Table cells are word-wrapped by measuring rendered text
' paths, and each row's height follows its tallest cell. PaginateTableRows splits rows into pages
' by the same wrapping and height rules that AddTable checks, and puts an optional total row on
' the last page.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Globalization

Namespace DrawingCore
    Friend NotInheritable Class BridgeConeDetailDrawingSupport
        ''' <summary>
        ''' Drawable band in paper millimetres; SafeBottom is below SafeTop, so paper Y grows upward
        ''' here, as AddTable and AddHorizontalDimension also assume.
        ''' </summary>
        Friend Const SafeLeft As Double = 25.0
        Friend Const SafeRight As Double = 410.0
        Friend Const SafeBottom As Double = 65.0
        Friend Const SafeTop As Double = 287.0
        Friend Const MaximumPages As Integer = 50

        ''' <summary>
        ''' The private constructor means the class is used only through its shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The frame is added before the title block, so both are in the document before any caller
        ''' content. A null renderer throws before anything is built.
        ''' </summary>
        Friend Shared Function CreateDocument(renderer As CubeSheetRenderer, sheetNumber As Integer, totalSheets As Integer, drawingName As String, material As String) As SheetDocument
            If renderer Is Nothing Then Throw New ArgumentNullException(NameOf(renderer))
            Dim document As New SheetDocument(CubeDrawingStyle.CreateDefault(), New CubeDrawingTitleFields("", drawingName, material, "MIROBEX"), New SheetRenderSpec(SheetPageFormat.LegacyA3Landscape, SheetTitleProfile.Spds, sheetNumber, totalSheets, SheetTitleMetadata.Empty))
            renderer.AddFrame(document)
            renderer.AddPageTitleBlock(document, drawingName, "По листу", False)
            Return document
        End Function

        ''' <summary>
        ''' The thick flag picks the style's visible-line width and otherwise its thin-line width;
        ''' the hidden flag is passed through unchanged.
        ''' </summary>
        Friend Shared Sub AddLine(document As SheetDocument, x1 As Double, y1 As Double, x2 As Double, y2 As Double, Optional thick As Boolean = False, Optional hidden As Boolean = False)
            document.Lines.Add(New SheetLine(New PaperPoint2(x1, y1), New PaperPoint2(x2, y2), If(thick, document.Style.VisibleLineWidthMm, document.Style.ThinLineWidthMm), hidden))
        End Sub

        ''' <summary>
        ''' Draws the four edges as separate segments: top, right, bottom, left. They are never
        ''' hidden.
        ''' </summary>
        Friend Shared Sub AddRectangle(document As SheetDocument, bounds As RectangleF, Optional thick As Boolean = False)
            AddLine(document, bounds.Left, bounds.Top, bounds.Right, bounds.Top, thick, False)
            AddLine(document, bounds.Right, bounds.Top, bounds.Right, bounds.Bottom, thick, False)
            AddLine(document, bounds.Right, bounds.Bottom, bounds.Left, bounds.Bottom, thick, False)
            AddLine(document, bounds.Left, bounds.Bottom, bounds.Left, bounds.Top, thick, False)
        End Sub

        ''' <summary>
        ''' N points give N-1 segments and the outline is not closed. A null sequence or one with
        ''' fewer than two points draws nothing.
        ''' </summary>
        Friend Shared Sub AddPolyline(document As SheetDocument, points As IEnumerable(Of PaperPoint2), Optional thick As Boolean = False, Optional hidden As Boolean = False)
            If points IsNot Nothing Then
                Dim list = points.ToList()
                For index = 0 To list.Count - 2
                    AddLine(document, list(index).X, list(index).Y, list(index + 1).X, list(index + 1).Y, thick, hidden)
                Next
            End If
        End Sub

        ''' <summary>
        ''' A null text becomes an empty string. Font, style and remaining renderer options are left
        ''' at their defaults.
        ''' </summary>
        Friend Shared Sub AddText(renderer As CubeSheetRenderer, document As SheetDocument, text As String, x As Double, y As Double, Optional height As Double = 3.5, Optional alignment As String = "left", Optional angle As Double = 0.0)
            renderer.AddText(document, If(text, String.Empty), x, y, height, alignment, angle, Nothing, False, Nothing, False)
        End Sub

        ''' <summary>
        ''' No points are treated as one origin point, and a zero extent is widened to 1e-6, so the
        ''' divisions never divide by zero. Example: points (0,0) and (100,50) in a target at
        ''' (10,10) sized 200 by 100 give scale min(190/100, 90/50) = 1.8, and centre (50,25) maps
        ''' to paper (110,60). A target narrower or shorter than 10 mm makes the scale negative, and
        ''' it is then reset to 1. Y is not flipped.
        ''' </summary>
        Friend Shared Function Fit(points As IEnumerable(Of PointF), target As RectangleF) As DetailMap
            Dim list = If(points, Enumerable.Empty(Of PointF)()).ToList()
            If list.Count = 0 Then list.Add(New PointF(0.0F, 0.0F))
            Dim minX As Double = list.Min(Function(item) CDbl(item.X))
            Dim maxX As Double = list.Max(Function(item) CDbl(item.X))
            Dim minY As Double = list.Min(Function(item) CDbl(item.Y))
            Dim maxY As Double = list.Max(Function(item) CDbl(item.Y))
            Dim width = Math.Max(0.000001, maxX - minX)
            Dim height = Math.Max(0.000001, maxY - minY)
            Dim margin = 5.0
            Dim scale = Math.Min((target.Width - 2.0 * margin) / width, (target.Height - 2.0 * margin) / height)
            If Double.IsNaN(scale) OrElse Double.IsInfinity(scale) OrElse scale <= 0.0 Then scale = 1.0
            Dim centerX = (minX + maxX) * 0.5
            Dim centerY = (minY + maxY) * 0.5
            Return New DetailMap(centerX, centerY, scale, target.Left + target.Width * 0.5, target.Top + target.Height * 0.5)
        End Function

        ''' <summary>
        ''' Both extension lines run from the mapped points to a common dimension line, offset from
        ''' the first point's Y. That line is clamped to 67..285, 2 mm inside the safe band; for
        ''' example, first.Y 280 with offset 10 gives 285. The label is centred above the line by
        ''' the style's text gap.
        ''' </summary>
        Friend Shared Sub AddHorizontalDimension(renderer As CubeSheetRenderer, document As SheetDocument, map As DetailMap, firstX As Double, lastX As Double, modelY As Double, paperOffset As Double, label As String)
            Dim first = map.Point(firstX, modelY)
            Dim last = map.Point(lastX, modelY)
            Dim lineY = Math.Max(67.0, Math.Min(285.0, first.Y + paperOffset))
            AddLine(document, first.X, first.Y, first.X, lineY, False, False)
            AddLine(document, last.X, last.Y, last.X, lineY, False, False)
            AddLine(document, first.X, lineY, last.X, lineY, False, False)
            AddText(renderer, document, label, (first.X + last.X) * 0.5, lineY + document.Style.TextGapMm, document.Style.DimensionTextHeightMm, "center", 0.0)
        End Sub

        ''' <summary>
        ''' Every row is wrapped and measured before anything is drawn, so an overflow throws with
        ''' the document untouched. The header band is 8 mm high, and a non-blank title adds another
        ''' 8 mm. Example: a title plus three single-line rows needs 8 + 8 + 3 × 8 = 40 mm of bounds
        ''' height.
        ''' </summary>
        Friend Shared Sub AddTable(renderer As CubeSheetRenderer, document As SheetDocument, bounds As RectangleF, headers As IReadOnlyList(Of String), rows As IReadOnlyList(Of IReadOnlyList(Of String)), columnWidths As IReadOnlyList(Of Double), Optional title As String = Nothing)
            If headers Is Nothing OrElse rows Is Nothing OrElse columnWidths Is Nothing OrElse headers.Count <> columnWidths.Count Then Throw New ArgumentException("Таблица деталировки задана неверно.")
            Dim titleHeight = If(String.IsNullOrWhiteSpace(title), 0.0, 8.0)
            Dim paperWidths = PaperColumnWidths(columnWidths, bounds.Width)
            Dim preparedRows As New List(Of List(Of List(Of String)))()
            Dim rowHeights As New List(Of Double)()
            For Each row In rows
                Dim prepared = PrepareRow(renderer, row, paperWidths)
                preparedRows.Add(prepared)
                rowHeights.Add(MeasuredRowHeight(prepared))
            Next
            If titleHeight + 8.0 + rowHeights.Sum() > bounds.Height + 0.000001 Then Throw New InvalidOperationException("Строки ведомости не помещаются на листе.")
            If titleHeight > 0.0 Then AddText(renderer, document, title, bounds.Left, bounds.Bottom - 5.0, 4.0, "left", 0.0)
            ' The table hangs down from bounds.Bottom, which is the upper edge on this upward-Y
            ' paper.
            Dim tableTop = bounds.Bottom - titleHeight
            Dim columnX As New List(Of Double) From {bounds.Left}
            For Each width In paperWidths
                columnX.Add(columnX(columnX.Count - 1) + width)
            Next
            AddLine(document, bounds.Left, tableTop, bounds.Right, tableTop, True, False)
            Dim headerBottom = tableTop - 8.0
            AddLine(document, bounds.Left, headerBottom, bounds.Right, headerBottom, False, False)
            Dim tableBottom = headerBottom - rowHeights.Sum()
            ' columnX holds one more entry than there are columns, so both outer edges get thick
            ' verticals.
            For Each x In columnX
                AddLine(document, x, tableTop, x, tableBottom, True, False)
            Next
            For column = 0 To headers.Count - 1
                AddText(renderer, document, headers(column), (columnX(column) + columnX(column + 1)) * 0.5, headerBottom + 2.2, 2.5, "center", 0.0)
            Next
            Dim currentTop = headerBottom
            For rowIndex = 0 To rows.Count - 1
                Dim rowBottom = currentTop - rowHeights(rowIndex)
                ' Only the last row's bottom rule is thick, which closes the table outline.
                AddLine(document, bounds.Left, rowBottom, bounds.Right, rowBottom, rowIndex = rows.Count - 1, False)
                For column = 0 To headers.Count - 1
                    Dim lines = preparedRows(rowIndex)(column)
                    ' The last wrapped line sits 2.2 mm above the row bottom, and earlier lines
                    ' are stacked 3.2 mm apart above it. With three lines, the first is at
                    ' rowBottom + 8.6.
                    Dim textY = rowBottom + 2.2 + (lines.Count - 1) * 3.2
                    For Each line In lines
                        AddText(renderer, document, line, (columnX(column) + columnX(column + 1)) * 0.5, textY, 2.5, "center", 0.0)
                        textY -= 3.2
                    Next
                Next
                currentTop = rowBottom
            Next
        End Sub

        ''' <summary>
        ''' Greedy pagination. Each page takes rows until the next one would exceed the available
        ''' height or maximumSourceRows is reached. A row that alone exceeds the height throws. The
        ''' first row on a page is always accepted, so every pass makes progress. Empty input yields
        ''' one empty page.
        ''' </summary>
        Friend Shared Function PaginateTableRows(renderer As CubeSheetRenderer, rows As IReadOnlyList(Of IReadOnlyList(Of String)), totalRow As IReadOnlyList(Of String), bounds As RectangleF, columnWidths As IReadOnlyList(Of Double), hasTitle As Boolean, maximumSourceRows As Integer) As List(Of List(Of IReadOnlyList(Of String)))
            If renderer Is Nothing Then Throw New ArgumentNullException(NameOf(renderer))
            If rows Is Nothing Then Throw New ArgumentNullException(NameOf(rows))
            If columnWidths Is Nothing Then Throw New ArgumentNullException(NameOf(columnWidths))
            If maximumSourceRows <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(maximumSourceRows))
            Dim paperWidths = PaperColumnWidths(columnWidths, bounds.Width)
            ' Subtracts the same 8 mm title and 8 mm header bands that AddTable reserves.
            Dim availableHeight = bounds.Height - If(hasTitle, 8.0, 0.0) - 8.0
            Dim pages As New List(Of List(Of IReadOnlyList(Of String)))()
            Dim index As Integer
            While index < rows.Count
                Dim page As New List(Of IReadOnlyList(Of String))()
                Dim usedHeight As Double = 0.0
                While index < rows.Count AndAlso page.Count < maximumSourceRows
                    Dim rowHeight = MeasuredRowHeight(PrepareRow(renderer, rows(index), paperWidths))
                    If rowHeight > availableHeight + 0.000001 Then Throw New InvalidOperationException("Строка ведомости не помещается на листе.")
                    If page.Count > 0 AndAlso usedHeight + rowHeight > availableHeight + 0.000001 Then Exit While
                    page.Add(rows(index))
                    usedHeight += rowHeight
                    index += 1
                End While
                pages.Add(page)
            End While
            If pages.Count = 0 Then pages.Add(New List(Of IReadOnlyList(Of String))())
            ' The total row is not counted against maximumSourceRows. If it does not fit under the
            ' last page's rows, it goes alone onto a new page.
            If totalRow IsNot Nothing Then
                Dim totalHeight = MeasuredRowHeight(PrepareRow(renderer, totalRow, paperWidths))
                Dim lastPage = pages(pages.Count - 1)
                If lastPage.Sum(Function(row) MeasuredRowHeight(PrepareRow(renderer, row, paperWidths))) + totalHeight > availableHeight + 0.000001 Then
                    lastPage = New List(Of IReadOnlyList(Of String))()
                    pages.Add(lastPage)
                End If
                lastPage.Add(totalRow)
            End If
            Return pages
        End Function

        ''' <summary>
        ''' Scales the relative widths to fill the paper width. For example, 1, 2 and 1 on 100 mm
        ''' give 25, 50 and 25. An empty list or any non-positive width throws.
        ''' </summary>
        Private Shared Function PaperColumnWidths(columnWidths As IReadOnlyList(Of Double), paperWidth As Double) As List(Of Double)
            If columnWidths.Count = 0 OrElse columnWidths.Any(Function(value) value <= 0.0) Then Throw New ArgumentException("Ширина столбцов ведомости задана неверно.")
            Dim factor = paperWidth / columnWidths.Sum()
            Return columnWidths.Select(Function(value) value * factor).ToList()
        End Function

        ''' <summary>
        ''' The row must have exactly one cell per column. Each cell wraps to its column width minus
        ''' 2 mm of padding, never below 1 mm, and null cells are treated as empty.
        ''' </summary>
        Private Shared Function PrepareRow(renderer As CubeSheetRenderer, row As IReadOnlyList(Of String), paperWidths As IReadOnlyList(Of Double)) As List(Of List(Of String))
            If row Is Nothing OrElse row.Count <> paperWidths.Count Then Throw New ArgumentException("Строка ведомости задана неверно.")
            Dim cells As New List(Of List(Of String))()
            For column = 0 To row.Count - 1
                cells.Add(WrapText(renderer, If(row(column), String.Empty), Math.Max(1.0, paperWidths(column) - 2.0)))
            Next
            Return cells
        End Function

        ''' <summary>
        ''' One line gives 8 mm, two lines give max(8, 9.0) = 9.0 mm, and three lines give 12.2 mm.
        ''' Every cell holds at least one line because WrapText never returns an empty list.
        ''' </summary>
        Private Shared Function MeasuredRowHeight(row As List(Of List(Of String))) As Double
            Dim lineCount = Math.Max(1, row.Max(Function(cell) cell.Count))
            Return Math.Max(8.0, 5.8 + (lineCount - 1) * 3.2)
        End Function

        ''' <summary>
        ''' Line breaks become spaces, and a space is inserted after each semicolon so lines can
        ''' break there. Words are packed greedily, and a word wider than the limit is split by
        ''' characters. Blank input returns one empty line.
        ''' </summary>
        Private Shared Function WrapText(renderer As CubeSheetRenderer, value As String, maximumWidth As Double) As List(Of String)
            Dim words = value.Replace(vbCr, " ").Replace(vbLf, " ").Replace(";", "; ").Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If words.Length = 0 Then Return New List(Of String) From {String.Empty}
            Dim lines As New List(Of String)()
            Dim current = String.Empty
            For Each word In words
                Dim candidate = If(current.Length = 0, word, current & " " & word)
                If TextWidth(renderer, candidate) <= maximumWidth Then
                    current = candidate
                Else
                    If current.Length > 0 Then lines.Add(current)
                    current = word
                    If TextWidth(renderer, current) > maximumWidth Then current = SplitLongToken(renderer, current, maximumWidth, lines)
                End If
            Next
            If current.Length > 0 Then lines.Add(current)
            If lines.Count = 0 Then lines.Add(String.Empty)
            Return lines
        End Function

        ''' <summary>
        ''' Full-width pieces are appended to output, and the remainder is returned as the current
        ''' line so following words can join it. The first character is always taken, even if it
        ''' alone is wider than the limit.
        ''' </summary>
        Private Shared Function SplitLongToken(renderer As CubeSheetRenderer, token As String, maximumWidth As Double, output As List(Of String)) As String
            Dim current = String.Empty
            For Each character In token
                Dim candidate = current & character
                If current.Length > 0 AndAlso TextWidth(renderer, candidate) > maximumWidth Then
                    output.Add(current)
                    current = character.ToString()
                Else
                    current = candidate
                End If
            Next
            Return current
        End Function

        ''' <summary>
        ''' Measures at a 2.5 mm height, the same height AddTable uses for cell text. The width
        ''' comes from the path's bounding box, and the path is disposed after measuring.
        ''' </summary>
        Private Shared Function TextWidth(renderer As CubeSheetRenderer, value As String) As Double
            If value.Length = 0 Then Return 0.0
            Using path As GraphicsPath = renderer.CreateTextPath(value, 0.0, 0.0, 2.5, "left", 0.0, "gost-common-italic")
                Return path.GetBounds().Width
            End Using
        End Function

        ''' <summary>
        ''' Uses the invariant culture so the decimal separator is always a dot; with the default
        ''' format, 3.14159 becomes "3.142" and 12.0 becomes "12".
        ''' </summary>
        Friend Shared Function Number(value As Double, Optional digits As String = "0.###") As String
            Return value.ToString(digits, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Line breaks become spaces before trimming. Longer text is cut to maximumLength - 1
        ''' characters, trailing spaces are trimmed, and an ellipsis is appended; for example,
        ''' "abcdef" with 4 gives "abc…". At least one character is kept, so a limit of 1 still
        ''' gives two characters.
        ''' </summary>
        Friend Shared Function Caption(value As String, maximumLength As Integer) As String
            Dim text = If(value, String.Empty).Replace(vbCr, " ").Replace(vbLf, " ").Trim()
            If text.Length <= maximumLength Then Return text
            Return text.Substring(0, Math.Max(1, maximumLength - 1)).TrimEnd() & "…"
        End Function
    End Class

    ''' <summary>
    ''' An immutable uniform-scale mapping: the model centre lands on the paper point, and offsets
    ''' from it are multiplied by Scale on both axes.
    ''' </summary>
    Friend NotInheritable Class DetailMap
        Private _CenterX As Double
        Private _CenterY As Double
        Private _Scale As Double
        Private _PaperX As Double
        Private _PaperY As Double

        Friend Sub New(centerX As Double, centerY As Double, scale As Double, paperX As Double, paperY As Double)
            _CenterX = centerX
            _CenterY = centerY
            _Scale = scale
            _PaperX = paperX
            _PaperY = paperY
        End Sub

        Friend ReadOnly Property CenterX As Double
            Get
                Return _CenterX
            End Get
        End Property

        Friend ReadOnly Property CenterY As Double
            Get
                Return _CenterY
            End Get
        End Property

        Friend ReadOnly Property Scale As Double
            Get
                Return _Scale
            End Get
        End Property

        Friend ReadOnly Property PaperX As Double
            Get
                Return _PaperX
            End Get
        End Property

        Friend ReadOnly Property PaperY As Double
            Get
                Return _PaperY
            End Get
        End Property

        ''' <summary>
        ''' With centre (50,25), scale 1.8 and paper point (110,60), model (100,50) maps to (110 +
        ''' 90, 60 + 45) = (200,105).
        ''' </summary>
        Friend Function Point(x As Double, y As Double) As PaperPoint2
            Return New PaperPoint2(PaperX + (x - CenterX) * Scale, PaperY + (y - CenterY) * Scale)
        End Function
    End Class
End Namespace
