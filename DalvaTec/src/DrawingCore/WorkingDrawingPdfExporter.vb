' Turns a working-drawing book snapshot into a PDF file. Each page's SheetDocument becomes an
' ASCII content stream of PDF path operators, with coordinates in millimetres. BuildPdf wraps
' those streams in a minimal PDF 1.4 file: a catalog, a page tree, a page object and a content
' object per page, then a cross-reference table and a trailer. Export writes the bytes to a
' uniquely named temporary file next to the target and passes it to the snapshot owner's
' CommitExportSnapshotFile. Around every step the snapshot is revalidated through its owner, and
' an optional callback is told each phase by name.
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.IO
Imports System.Text

Namespace DrawingCore
Public NotInheritable Class WorkingDrawingPdfExporter

    ''' <summary>
    ''' There are 72 points per inch and 25.4 millimetres per inch, so 72 / 25.4 points per
    ''' millimetre; for example, a 210 mm width becomes about 595.28 points.
    ''' </summary>
    Private Const PointsPerMillimetre As Double = 2.834645669291339

    Private Sub New()
    End Sub

    Public Shared Sub Export(path As String, snapshot As WorkingDrawingBookPublishSnapshot)
        Export(path, snapshot, Nothing)
    End Sub

    ''' <summary>
    ''' The checkpoint receives "before-start", then "after-page:N" with N counted from 1, then
    ''' "before-replace" and "before-commit". Validate runs before the path checks, so a null
    ''' snapshot reports ArgumentNullException even when the path is also bad. It runs again around
    ''' each checkpoint so that work done by the callback cannot carry on with a snapshot its owner
    ''' now rejects.
    ''' </summary>
    Friend Shared Sub Export(path As String, snapshot As WorkingDrawingBookPublishSnapshot, checkpoint As Action(Of String))
        Validate(snapshot)

        If String.IsNullOrWhiteSpace(path) Then
            Throw New ArgumentException("Не указан путь PDF.", NameOf(path))
        End If

        ' Relative paths resolve against the current directory; the directory must already exist,
        ' because nothing here creates it.
        Dim finalPath = IO.Path.GetFullPath(path)
        Dim directory = IO.Path.GetDirectoryName(finalPath)
        If String.IsNullOrEmpty(directory) OrElse Not IO.Directory.Exists(directory) Then
            Throw New DirectoryNotFoundException("Каталог для PDF не найден.")
        End If

        InvokeCheckpoint(checkpoint, "before-start")
        Validate(snapshot)
        ' The name is the final file name plus "." plus a 32-digit hex Guid plus ".tmp", placed in
        ' the same directory as the final file.
        Dim temporaryPath = IO.Path.Combine(directory,
            IO.Path.GetFileName(finalPath) & "." & Guid.NewGuid().ToString("N") & ".tmp")
        Try
            Dim contents As New List(Of Byte())()
            For pageIndex = 0 To snapshot.Pages.Count - 1
                Validate(snapshot)
                ' ASCII encoding is enough because PageContent emits only invariant-culture
                ' numbers and operator letters.
                contents.Add(Encoding.ASCII.GetBytes(PageContent(snapshot.Pages(pageIndex).Document)))
                InvokeCheckpoint(checkpoint, "after-page:" & (pageIndex + 1).ToString(CultureInfo.InvariantCulture))
                Validate(snapshot)
            Next

            Dim pdf = BuildPdf(snapshot, contents)
            ' CreateNew fails rather than overwrite if the name already exists, and Flush(True)
            ' pushes the bytes to disk before the owner commits the file.
            Using stream As New FileStream(temporaryPath, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                stream.Write(pdf, 0, pdf.Length)
                stream.Flush(True)
            End Using
            Validate(snapshot)
            InvokeCheckpoint(checkpoint, "before-replace")

            Validate(snapshot)
            InvokeCheckpoint(checkpoint, "before-commit")
            snapshot.Owner.CommitExportSnapshotFile(snapshot, temporaryPath, finalPath)
        Finally
            ' Runs on success and on failure, so a temporary file that the commit did not consume,
            ' or that was written before an exception, is removed.
            If File.Exists(temporaryPath) Then
                File.Delete(temporaryPath)
            End If
        End Try
    End Sub

    Private Shared Function BuildPdf(snapshot As WorkingDrawingBookPublishSnapshot, contents As IReadOnlyList(Of Byte())) As Byte()
        ' Object 1 is the catalog and object 2 the page tree; the page at zero-based index i is
        ' object 3+2i and its content is 4+2i. With two pages, objectCount is 6, the pages are 3
        ' and 5, and the contents are 4 and 6.
        Dim objectCount = 2 + snapshot.Pages.Count * 2
        ' Slot 0 stays Nothing, so list indexes equal PDF object numbers.
        Dim objects As New List(Of Byte())(objectCount + 1)
        For index = 0 To objectCount
            objects.Add(Nothing)
        Next

        objects(1) = Ascii("<< /Type /Catalog /Pages 2 0 R >>")
        Dim pageKids As String =
            String.Join(" ", Enumerable.Range(0, snapshot.Pages.Count).Select(
                Function(index) (3 + index * 2).ToString(CultureInfo.InvariantCulture) & " 0 R"))
        objects(2) = Ascii("<< /Type /Pages /Count " & snapshot.Pages.Count.ToString(CultureInfo.InvariantCulture) &
            " /Kids [ " & pageKids & " ] >>")

        For pageIndex = 0 To snapshot.Pages.Count - 1
            Dim pageObjectNumber = 3 + pageIndex * 2
            Dim contentObjectNumber = pageObjectNumber + 1
            Dim format = snapshot.Pages(pageIndex).RenderSpec.PageFormat
            objects(pageObjectNumber) = Ascii("<< /Type /Page /Parent 2 0 R " &
                "/MediaBox [0 0 " & Number(format.WidthMm * PointsPerMillimetre) & " " &
                Number(format.HeightMm * PointsPerMillimetre) & "] " &
                "/Resources << >> /Contents " & contentObjectNumber.ToString(CultureInfo.InvariantCulture) & " 0 R >>")

            ' /Length counts only the content bytes, not the line feed written before "endstream".
            Dim streamPrefix = Ascii("<< /Length " & contents(pageIndex).Length.ToString(CultureInfo.InvariantCulture) & " >>" & vbLf & "stream" & vbLf)
            Dim streamSuffix = Ascii(vbLf & "endstream")
            objects(contentObjectNumber) = Combine(streamPrefix, contents(pageIndex), streamSuffix)
        Next

        Using output As New MemoryStream()
            Write(output, "%PDF-1.4" & vbLf & "%")
            ' A comment line of bytes above 127 that follows the header and marks the file as
            ' containing binary data.
            output.Write(New Byte() {&HE2, &HE3, &HCF, &HD3, &HA}, 0, 5)
            ' offsets(0) is never set, because object 0 is the free-list head written literally
            ' below.
            Dim offsets(objectCount) As Long
            For objectNumber = 1 To objectCount
                ' The offset recorded is where the "N 0 obj" header starts, which is what each
                ' xref entry must point at.
                offsets(objectNumber) = output.Position
                Write(output, objectNumber.ToString(CultureInfo.InvariantCulture) & " 0 obj" & vbLf)
                output.Write(objects(objectNumber), 0, objects(objectNumber).Length)
                Write(output, vbLf & "endobj" & vbLf)
            Next

            Dim startXref = output.Position
            Write(output, "xref" & vbLf & "0 " & (objectCount + 1).ToString(CultureInfo.InvariantCulture) & vbLf)
            ' Each xref entry is exactly 20 bytes: a 10-digit offset, a 5-digit generation, a type
            ' letter, and a space plus line feed ending.
            Write(output, "0000000000 65535 f " & vbLf)
            For objectNumber = 1 To objectCount
                Write(output, offsets(objectNumber).ToString("0000000000", CultureInfo.InvariantCulture) & " 00000 n " & vbLf)
            Next

            ' /Size counts object 0 too, and startxref gives the byte offset of the "xref"
            ' keyword.
            Write(output, "trailer" & vbLf &
                "<< /Size " & (objectCount + 1).ToString(CultureInfo.InvariantCulture) & " /Root 1 0 R >>" & vbLf &
                "startxref" & vbLf & startXref.ToString(CultureInfo.InvariantCulture) & vbLf & "%%EOF" & vbLf)
            Return output.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Paints in a fixed order, so later items cover earlier ones: curves, lines, filled polygons,
    ''' white patches under text, and then text glyphs. Curve thicknesses are formatted first, so a
    ''' non-finite thickness throws before any GraphicsPath is created. Every path created is
    ''' disposed in the Finally.
    ''' </summary>
    Private Shared Function PageContent(document As SheetDocument) As String
        Dim curvePaths As New List(Of GraphicsPath)(document.Curves.Count)
        Dim curveThicknesses As New List(Of String)(document.Curves.Count)
        Try
            For Each curve In document.Curves
                curveThicknesses.Add(PrecisePdfNumber(curve.Thickness))
            Next

            For Each curve In document.Curves
                Dim curvePath = SheetCurveOutputGeometry.CreatePath(curve, 0.005)
                Try
                    curvePaths.Add(curvePath)
                Catch
                    curvePath.Dispose()
                    Throw
                End Try
            Next

            Dim builder As New StringBuilder()
            ' "q" saves the graphics state and the cm matrix scales by points per millimetre, so
            ' every later coordinate, width and dash length is in millimetres; the closing "Q"
            ' restores the state.
            builder.Append("q ").Append(Number(PointsPerMillimetre)).Append(" 0 0 ").
                Append(Number(PointsPerMillimetre)).Append(" 0 0 cm").AppendLine()
            ' The defaults are black stroke and fill, butt line caps and mitre joins.
            builder.AppendLine("0 G 0 g 0 J 0 j")
            For index = 0 To document.Curves.Count - 1
                Dim curve = document.Curves(index)
                AppendStrokeColor(builder, curve.StrokeRgb)
                ' "[] 0 d" resets the dash, so a dash left by an earlier hidden line does not
                ' carry over to this curve.
                builder.Append(curveThicknesses(index)).Append(" w [] 0 d ")
                AppendPath(builder, curvePaths(index))
                builder.AppendLine("S")
                ' After a coloured stroke, black is restored so that later items with no colour of
                ' their own draw in black.
                If curve.StrokeRgb.HasValue Then
                    builder.AppendLine("0 G")
                End If
            Next

            For Each line In document.Lines
                AppendStrokeColor(builder, line.StrokeRgb)
                builder.Append(Number(line.Thickness)).Append(" w ")
                ' Hidden lines get a dash pattern from the document style, in millimetres; for
                ' example, a 3 mm dash and 1.5 mm gap become "[3 1.5] 0 d".
                If line.IsHidden Then
                    builder.Append("[").Append(Number(document.Style.HiddenDashLengthMm)).Append(" ").
                        Append(Number(document.Style.HiddenGapLengthMm)).Append("] 0 d ")
                Else
                    builder.Append("[] 0 d ")
                End If
                builder.Append(Number(line.A.X)).Append(" ").Append(Number(line.A.Y)).Append(" m ").
                    Append(Number(line.B.X)).Append(" ").Append(Number(line.B.Y)).AppendLine(" l S")
                If line.StrokeRgb.HasValue Then
                    builder.AppendLine("0 G")
                End If
            Next

            For Each polygon In document.Polygons
                AppendPolygon(builder, polygon.Points)
                ' Fills use the current fill colour, which is black at this point, with the
                ' non-zero winding rule.
                builder.AppendLine("f")
            Next

            ' White rectangles go down before any glyph, so text sits on a paper-coloured patch
            ' over the lines under it; "re" takes x, y, width and height, and bounds.Top supplies
            ' the y value.
            If document.TextPaths.Any(Function(glyph) glyph.HasPaperBackground) Then
                builder.AppendLine("1 g")
                For Each glyph In document.TextPaths
                    If glyph.HasPaperBackground Then
                        Dim bounds = glyph.PaperBackgroundBounds
                        builder.Append(Number(bounds.Left)).Append(" ").Append(Number(bounds.Top)).Append(" ").
                            Append(Number(bounds.Width)).Append(" ").Append(Number(bounds.Height)).AppendLine(" re f")
                    End If
                Next
                builder.AppendLine("0 g")
            End If

            For Each glyph In document.TextPaths
                AppendPath(builder, glyph.Path)
                ' FillMode.Alternate maps to the even-odd fill "f*"; any other mode uses non-zero
                ' winding "f".
                builder.AppendLine(If(glyph.Path.FillMode = FillMode.Alternate, "f*", "f"))
            Next
            builder.AppendLine("Q")
            Return builder.ToString()
        Finally
            For Each curvePath In curvePaths
                curvePath.Dispose()
            Next
        End Try
    End Function

    ''' <summary>
    ''' The value is packed as 0xRRGGBB, and each channel is divided by 255; for example,
    ''' &amp;HFF8000 becomes "1 0.501961 0 RG". Nothing leaves the current stroke colour unchanged.
    ''' </summary>
    Private Shared Sub AppendStrokeColor(builder As StringBuilder, strokeRgb As Integer?)
        If strokeRgb Is Nothing Then
            Return
        End If

        Dim color = strokeRgb.Value
        builder.Append(Number(((color >> 16) And 255) / 255.0)).Append(" ").
            Append(Number(((color >> 8) And 255) / 255.0)).Append(" ").
            Append(Number((color And 255) / 255.0)).AppendLine(" RG")
    End Sub

    Private Shared Sub AppendPolygon(builder As StringBuilder, points As PaperPoint2())
        ' Fewer than three points cannot enclose an area, so such a polygon is rejected.
        If points Is Nothing OrElse points.Length < 3 Then
            Throw New InvalidDataException("PDF не может экспортировать пустой многоугольник.")
        End If
        builder.Append(Number(points(0).X)).Append(" ").Append(Number(points(0).Y)).Append(" m ")
        For index = 1 To points.Length - 1
            builder.Append(Number(points(index).X)).Append(" ").Append(Number(points(index).Y)).Append(" l ")
        Next
        builder.AppendLine("h")
    End Sub

    ''' <summary>
    ''' Walks GDI+ path data: the low three bits of each type byte give the point kind (0 start, 1
    ''' line, 3 Bézier), and bit 128 marks the end of a closed subpath.
    ''' </summary>
    Private Shared Sub AppendPath(builder As StringBuilder, path As GraphicsPath)
        Dim data = path.PathData
        Dim index As Integer
        Do While index < data.Points.Length
            Dim pathPointType = CByte(data.Types(index) And 7)
            Dim closesSegment = (data.Types(index) And 128) <> 0
            If pathPointType = 0 Then
                builder.Append(Number(data.Points(index).X)).Append(" ").
                        Append(Number(data.Points(index).Y)).Append(" m ")
            ElseIf pathPointType = 1 Then
                builder.Append(Number(data.Points(index).X)).Append(" ").
                        Append(Number(data.Points(index).Y)).Append(" l ")
            ElseIf pathPointType = 3 AndAlso index + 2 < data.Points.Length Then
                builder.Append(Number(data.Points(index).X)).Append(" ").
                        Append(Number(data.Points(index).Y)).Append(" ").
                        Append(Number(data.Points(index + 1).X)).Append(" ").
                        Append(Number(data.Points(index + 1).Y)).Append(" ").
                        Append(Number(data.Points(index + 2).X)).Append(" ").
                        Append(Number(data.Points(index + 2).Y)).Append(" c ")
                closesSegment = (data.Types(index + 2) And 128) <> 0
                index += 2
            Else
                Throw New InvalidDataException("PDF встретил неподдерживаемый сегмент векторного контура.")
            End If
            If closesSegment Then
                builder.Append("h ")
            End If
            index += 1
        Loop
    End Sub

    ''' <summary>
    ''' A null snapshot or one with no owner fails here; any further checks belong to the owner's
    ''' ValidateExportSnapshot.
    ''' </summary>
    Private Shared Sub Validate(snapshot As WorkingDrawingBookPublishSnapshot)
        If snapshot Is Nothing Then
            Throw New ArgumentNullException(NameOf(snapshot))
        End If
        If snapshot.Owner Is Nothing Then
            Throw New InvalidOperationException("Снимок публикации не связан с комплектом.")
        End If
        snapshot.Owner.ValidateExportSnapshot(snapshot)
    End Sub

    Private Shared Sub InvokeCheckpoint(checkpoint As Action(Of String), phase As String)
        If checkpoint IsNot Nothing Then
            checkpoint(phase)
        End If
    End Sub

    ''' <summary>
    ''' Gives at most six decimals with no trailing zeros and a dot separator; for example,
    ''' 2.834645669291339 becomes "2.834646" and 1.5 becomes "1.5".
    ''' </summary>
    Private Shared Function Number(value As Double) As String
        Return value.ToString("0.######", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' PDF numbers cannot use exponent notation, so when the round-trip "G17" text has an exponent
    ''' it is expanded into plain decimal digits with full precision.
    ''' </summary>
    Private Shared Function PrecisePdfNumber(value As Double) As String
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
            Throw New InvalidDataException("PDF не может записать неконечное число.")
        End If

        Dim invariantValue = value.ToString("G17", CultureInfo.InvariantCulture)
        Dim exponentIndex = invariantValue.IndexOfAny(New Char() {"E"c, "e"c})
        If exponentIndex < 0 Then
            Return invariantValue
        End If

        Dim mantissa = invariantValue.Substring(0, exponentIndex)
        Dim exponent = Integer.Parse(
            invariantValue.Substring(exponentIndex + 1), NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture)
        Dim sign = String.Empty
        If mantissa.StartsWith("-", StringComparison.Ordinal) OrElse
                mantissa.StartsWith("+", StringComparison.Ordinal) Then
            sign = If(mantissa(0) = "-"c, "-", String.Empty)
            mantissa = mantissa.Substring(1)
        End If

        Dim separatorIndex = mantissa.IndexOf("."c)
        Dim integerDigitCount = If(separatorIndex < 0, mantissa.Length, separatorIndex)
        Dim digits = mantissa.Replace(".", String.Empty)
        ' decimalPointIndex is where the point falls within the exponent-free digits. For mantissa
        ' "1.25" with exponent -3, the digits are "125" and the index is 1-3 = -2, giving
        ' "0.00125". For "1.5" with exponent 20, the index is 21, giving "15" followed by 19
        ' zeros.
        Dim decimalPointIndex = integerDigitCount + exponent

        If decimalPointIndex <= 0 Then
            Return sign & "0." & New String("0"c, -decimalPointIndex) & digits
        End If
        If decimalPointIndex >= digits.Length Then
            Return sign & digits & New String("0"c, decimalPointIndex - digits.Length)
        End If

        Return sign & digits.Insert(decimalPointIndex, ".")
    End Function

    Private Shared Function Ascii(value As String) As Byte()
        Return Encoding.ASCII.GetBytes(value)
    End Function

    Private Shared Sub Write(stream As Stream, value As String)
        Dim data = Ascii(value)
        stream.Write(data, 0, data.Length)
    End Sub

    ''' <summary>
    ''' Joins the arrays in argument order into one buffer sized to their total length.
    ''' </summary>
    Private Shared Function Combine(ParamArray values As Byte()()) As Byte()
        Dim total = values.Sum(Function(value) value.Length)
        Dim result(total - 1) As Byte
        Dim offset As Integer
        For Each value In values
            Buffer.BlockCopy(value, 0, result, offset, value.Length)
            offset += value.Length
        Next
        Return result
    End Function

End Class
End Namespace
