' Checks that a sheet page can be exported before handing out a copy of it. Each public entry
' point clones the page first, validates only the clone, and disposes the clone if validation
' throws, so callers receive either fully checked copies or an exception. Validate checks every
' line, curve span, polygon and text path against the page's millimetre extents. It also requires
' at least one element with real extent. Batch cloning is all-or-nothing, and DisposeAll releases
' whatever was already cloned.
Imports System.Drawing
Imports System.IO

Namespace DrawingCore
Friend NotInheritable Class BridgeConeDetailPageValidator
    ''' <summary>
    ''' Slack in millimetres allowed past each page edge. For example, on a 210 mm wide page a right
    ''' edge of 210.015 passes and 210.03 fails.
    ''' </summary>
    Private Const BoundsToleranceMm As Double = 0.02

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The input page is never disposed here. On success, ownership of the returned clone passes to
    ''' the caller.
    ''' </summary>
    Friend Shared Function CloneValidated(page As SheetDocument) As SheetDocument
        If page Is Nothing Then
            Throw New ArgumentNullException(NameOf(page))
        End If

        Dim clonedPage = CubeSheetRenderer.CloneDocument(page)
        Try
            Validate(clonedPage)
            Return clonedPage
        Catch
            clonedPage.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Pages are cloned in input order. If any page fails, the earlier clones in result are
    ''' disposed before rethrowing, so a partial list never escapes.
    ''' </summary>
    Friend Shared Function CloneValidated(pages As IReadOnlyList(Of SheetDocument)) As List(Of SheetDocument)
        If pages Is Nothing Then
            Throw New ArgumentNullException(NameOf(pages))
        End If

        If pages.Count = 0 OrElse pages.Count > 50 Then
            Throw New InvalidDataException("Комплект должен содержать от 1 до 50 листов.")
        End If

        Dim result As New List(Of SheetDocument)(pages.Count)
        Try
            For Each page In pages
                result.Add(CloneValidated(page))
            Next

            Return result
        Catch
            DisposeAll(result)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Checks run in a fixed order: null check, the page's own IsValid flag (its warnings become
    ''' the message), page size, then each element kind. The first problem found throws.
    ''' </summary>
    Friend Shared Sub Validate(page As SheetDocument)
        If page Is Nothing Then
            Throw New ArgumentNullException(NameOf(page))
        End If

        If Not page.IsValid Then
            Throw New InvalidOperationException("Экспорт листа отменён: " & String.Join(" ", page.Warnings))
        End If

        Dim pageWidth = page.RenderSpec.PageFormat.WidthMm
        Dim pageHeight = page.RenderSpec.PageFormat.HeightMm
        If Not Finite(pageWidth) OrElse Not Finite(pageHeight) OrElse
           pageWidth <= 0 OrElse pageHeight <= 0 Then
            Throw New InvalidDataException("Физические границы листа заданы неверно.")
        End If

        Dim hasAnyGeometry = False

        For Each line In page.Lines
            If line Is Nothing OrElse line.A Is Nothing OrElse line.B Is Nothing OrElse
               Not PointIsFinite(line.A) OrElse Not PointIsFinite(line.B) OrElse
               Not Finite(line.Thickness) OrElse line.Thickness <= 0 Then
                Throw New InvalidDataException("Линия листа содержит некорректную геометрию.")
            End If

            ' A stroke spreads half its thickness on every side. For example, a line from (10,10)
            ' to (20,10) with thickness 0.5 must fit inside 9.75..20.25 by 9.75..10.25.
            Dim extent = line.Thickness * 0.5
            ValidateBounds(Math.Min(line.A.X, line.B.X) - extent,
                           Math.Min(line.A.Y, line.B.Y) - extent,
                           Math.Max(line.A.X, line.B.X) + extent,
                           Math.Max(line.A.Y, line.B.Y) + extent,
                           pageWidth,
                           pageHeight)

            ' A zero-length line is still bounds-checked but does not count as drawable content.
            If line.A.X <> line.B.X OrElse line.A.Y <> line.B.Y Then
                hasAnyGeometry = True
            End If
        Next

        For Each curve In page.Curves
            If curve Is Nothing OrElse Not curve.IsStructurallyValid() Then
                Throw New InvalidDataException("Кривая листа содержит некорректную геометрию.")
            End If

            ' Only the painted spans of a curve are checked. A span whose path has no points is
            ' skipped and does not count as content.
            For Each span In SheetCurveOutputGeometry.PaintedSpans(curve)
                Using path = SheetCurveOutputGeometry.CreatePath(span, 0.005)
                    If path.PointCount = 0 Then
                        Continue For
                    End If

                    Dim bounds = path.GetBounds()
                    Dim extent = span.Thickness * 0.5
                    ValidateBounds(bounds.Left - extent,
                                   bounds.Top - extent,
                                   bounds.Right + extent,
                                   bounds.Bottom + extent,
                                   pageWidth,
                                   pageHeight)
                    hasAnyGeometry = True
                End Using
            Next
        Next

        For Each polygon In page.Polygons
            If polygon Is Nothing OrElse polygon.Points Is Nothing OrElse polygon.Points.Length < 3 Then
                Throw New InvalidDataException("Многоугольник листа не содержит корректного контура.")
            End If

            Dim area = 0.0
            ' This is the shoelace sum, and the Mod wraps the last vertex back to index 0. For
            ' example, (0,0),(10,0),(0,10) gives 0+100+0 = 100, which is twice the area.
            For index = 0 To polygon.Points.Length - 1
                Dim first = polygon.Points(index)
                Dim second = polygon.Points((index + 1) Mod polygon.Points.Length)
                If first Is Nothing OrElse Not PointIsFinite(first) Then
                    Throw New InvalidDataException("Многоугольник листа содержит некорректную точку.")
                End If

                ' Each vertex is checked as a zero-size rectangle, so only the vertices themselves
                ' must lie on the page.
                ValidateBounds(first.X, first.Y, first.X, first.Y, pageWidth, pageHeight)
                area += first.X * second.Y - first.Y * second.X
            Next

            ' Abs accepts either winding direction. Collinear or repeated points give a sum near
            ' zero and are rejected.
            If Not Finite(area) OrElse Math.Abs(area) <= 0.000000000001 Then
                Throw New InvalidDataException("Многоугольник листа имеет нулевую площадь.")
            End If

            hasAnyGeometry = True
        Next

        For Each text As SheetGlyphPath In page.TextPaths
            If text Is Nothing OrElse text.Path Is Nothing Then
                Throw New InvalidDataException("Текст листа содержит некорректный контур.")
            End If

            ' An empty glyph path is allowed but does not count as content. A valid paper
            ' background alone does count.
            If text.Path.PointCount > 0 Then
                ValidateRectangle(text.Path.GetBounds(), pageWidth, pageHeight)
                hasAnyGeometry = True
            End If

            If text.HasPaperBackground Then
                If Not text.PaperBackgroundIsValidForCurrentPath() Then
                    Throw New InvalidDataException("Фон текста выходит за корректные границы листа.")
                End If

                ValidateRectangle(text.PaperBackgroundBounds, pageWidth, pageHeight)
                hasAnyGeometry = True
            End If
        Next

        ' Rejects pages whose only elements are zero-length lines or empty paths.
        If Not hasAnyGeometry Then
            Throw New InvalidDataException("Лист не содержит векторной геометрии.")
        End If
    End Sub

    ''' <summary>
    ''' The RectangleF edges are Singles widened to Double. An infinite or NaN edge gets its own
    ''' message here before the shared range check.
    ''' </summary>
    Private Shared Sub ValidateRectangle(bounds As RectangleF, width As Double, height As Double)
        If Not Finite(bounds.Left) OrElse Not Finite(bounds.Top) OrElse
           Not Finite(bounds.Right) OrElse Not Finite(bounds.Bottom) Then
            Throw New InvalidDataException("Границы элемента листа не являются конечными.")
        End If

        ValidateBounds(bounds.Left, bounds.Top, bounds.Right, bounds.Bottom, width, height)
    End Sub

    Private Shared Sub ValidateBounds(left As Double,
                                      top As Double,
                                      right As Double,
                                      bottom As Double,
                                      pageWidth As Double,
                                      pageHeight As Double)
        ' Also rejects inverted boxes, where right is less than left or bottom is less than top.
        ' Coordinates are measured from the top-left corner, with Y growing downward to
        ' pageHeight.
        If Not Finite(left) OrElse Not Finite(top) OrElse
           Not Finite(right) OrElse Not Finite(bottom) OrElse
           right < left OrElse
           bottom < top OrElse
           left < -BoundsToleranceMm OrElse
           top < -BoundsToleranceMm OrElse
           right > pageWidth + BoundsToleranceMm OrElse
           bottom > pageHeight + BoundsToleranceMm Then
            Throw New InvalidDataException("Геометрия выходит за физические границы листа.")
        End If
    End Sub

    Private Shared Function PointIsFinite(point As PaperPoint2) As Boolean
        Return Finite(point.X) AndAlso Finite(point.Y)
    End Function

    ''' <summary>
    ''' Treats NaN and both infinities as invalid.
    ''' </summary>
    Private Shared Function Finite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    ''' <summary>
    ''' Does nothing for a null collection and skips null entries, so it can take a partly filled
    ''' list after a failure.
    ''' </summary>
    Friend Shared Sub DisposeAll(pages As IEnumerable(Of SheetDocument))
        If pages Is Nothing Then
            Return
        End If

        For Each page In pages
            If page IsNot Nothing Then
                page.Dispose()
            End If
        Next
    End Sub
End Class
End Namespace
