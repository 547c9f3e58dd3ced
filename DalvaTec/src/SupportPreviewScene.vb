''' <summary>
''' Collects a 2D preview scene of line segments, dimensions and text labels in document
''' coordinates, and draws it with GDI+ fitted into a client rectangle. The Add methods silently
''' drop NaN or infinite coordinates, so Draw only ever sees finite points. Draw fits the drawing to
''' the client in steps, because label and dimension text keeps a fixed pixel size while the
''' geometry scales. It then applies the caller's zoom and pan offset. The shared ActiveKind and
''' ActiveOwner settings choose which segments are highlighted or greyed.
''' SupportFrontElementMetadata separately validates the binding data that ties a front-projection
''' element to an owner and role.
''' </summary>
Structure SupportPreviewPoint
    Friend ReadOnly X As Double
    Friend ReadOnly Y As Double

    Friend Sub New(ByVal x As Double, ByVal y As Double)
        Me.X = x
        Me.Y = y
    End Sub
End Structure

''' <summary>
''' Immutable dimension record: StartPoint and EndPoint are the dimension line, and the witness
''' points are where extension lines start; ValueMm is only used to build Text.
''' </summary>
Friend NotInheritable Class SupportPreviewDimension
    ''' <summary>
    ''' Simple form: the witness points equal the line ends, the label is centred, and MeasureKind
    ''' stays Nothing, so Draw draws no extension lines for it.
    ''' </summary>
    Friend Sub New(ByVal a As SupportPreviewPoint, ByVal b As SupportPreviewPoint, ByVal value As Double, ByVal ownerValue As Integer)
        StartPoint = a
        EndPoint = b
        ValueMm = value
        Owner = ownerValue
        WitnessStart = a
        WitnessEnd = b
        LabelAlignment = StringAlignment.Center
        ' Rounds to three decimals and drops trailing zeros in the current culture, e.g. 1234.5678
        ' gives "1234.568" and 3.0 gives "3".
        Text = Math.Round(value, 3).ToString("0.###", Globalization.CultureInfo.CurrentCulture)
    End Sub

    ''' <summary>
    ''' Measured form: the dimension line is horizontal at lineElevation and spans the witnesses' X
    ''' values, and the original witness points are kept as the extension-line starts.
    ''' </summary>
    Friend Sub New(ByVal witnessA As SupportPreviewPoint, ByVal witnessB As SupportPreviewPoint,
                   ByVal lineElevation As Double, ByVal value As Double, ByVal ownerValue As Integer,
                   ByVal kind As String, ByVal alignment As StringAlignment)
        ' With witnesses (0,0) and (500,2) and elevation 10, the line runs from (0,10) to
        ' (500,10); the Y values of the witnesses only affect the extension lines.
        Me.New(New SupportPreviewPoint(witnessA.X, lineElevation), New SupportPreviewPoint(witnessB.X, lineElevation), value, ownerValue)
        WitnessStart = witnessA
        WitnessEnd = witnessB
        MeasureKind = kind
        LabelAlignment = alignment
    End Sub

    Friend ReadOnly Property StartPoint As SupportPreviewPoint
    Friend ReadOnly Property EndPoint As SupportPreviewPoint
    Friend ReadOnly Property ValueMm As Double
    Friend ReadOnly Property Text As String
    Friend ReadOnly Property Owner As Integer
    Friend ReadOnly Property WitnessStart As SupportPreviewPoint
    Friend ReadOnly Property WitnessEnd As SupportPreviewPoint
    Friend ReadOnly Property MeasureKind As String
    Friend ReadOnly Property LabelAlignment As StringAlignment
End Class

''' <summary>
''' Stores segments, dimensions and labels in three lists, and Draw reads all three together for
''' fitting and painting.
''' </summary>
Friend NotInheritable Class SupportPreviewScene
    Implements IPreviewVectorScene

    ''' <summary>
    ''' Mutable holder for one drawn line; Owner and Kind drive the highlight ordering and colour in
    ''' Draw.
    ''' </summary>
    Private NotInheritable Class SceneSegment
        Friend StartPoint As SupportPreviewPoint
        Friend EndPoint As SupportPreviewPoint
        Friend Kind As SupportPreviewElementKind
        Friend Owner As Integer
    End Class

    Private ReadOnly segments As New List(Of SceneSegment)
    Private ReadOnly dimensionValues As New List(Of SupportPreviewDimension)
    ''' <summary>
    ''' Label tuple: anchor point, text, owner, horizontal alignment, colour and a vertical pixel
    ''' offset (see LabelBounds).
    ''' </summary>
    Private ReadOnly labels As New List(Of Tuple(Of SupportPreviewPoint, String, Integer, StringAlignment, Color, Single))

    Friend ReadOnly Property Dimensions As IReadOnlyList(Of SupportPreviewDimension)
        Get
            Return dimensionValues.AsReadOnly()
        End Get
    End Property

    ''' <summary>
    ''' Only the coordinates and the value are checked for finiteness; any non-finite input drops
    ''' the whole dimension without an error.
    ''' </summary>
    Friend Sub AddDimension(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double,
                            ByVal valueMm As Double, Optional ByVal owner As Integer = 0)
        If IsFinite(x1) AndAlso IsFinite(y1) AndAlso IsFinite(x2) AndAlso IsFinite(y2) AndAlso IsFinite(valueMm) Then
            dimensionValues.Add(New SupportPreviewDimension(
                                     New SupportPreviewPoint(x1, y1),
                                     New SupportPreviewPoint(x2, y2),
                                     valueMm,
                                     owner))
        End If
    End Sub

    ''' <summary>
    ''' Checks only the elevation and the value here; the witness points are passed through as
    ''' given.
    ''' </summary>
    Friend Sub AddMeasuredDimension(ByVal witnessA As SupportPreviewPoint, ByVal witnessB As SupportPreviewPoint,
                                    ByVal lineElevation As Double, ByVal value As Double, ByVal owner As Integer,
                                    ByVal kind As String, ByVal alignment As StringAlignment)
        If IsFinite(lineElevation) AndAlso IsFinite(value) Then
            dimensionValues.Add(New SupportPreviewDimension(witnessA, witnessB, lineElevation, value, owner, kind, alignment))
        End If
    End Sub

    ''' <summary>
    ''' Each label overload narrows to AddPlacedLabel, with defaults of Near alignment, dark blue
    ''' text and zero pixel offset.
    ''' </summary>
    Friend Sub AddLabel(ByVal x As Double, ByVal y As Double, ByVal text As String, Optional ByVal owner As Integer = 0)
        AddAnchoredLabel(x, y, text, owner, StringAlignment.Near)
    End Sub

    Friend Sub AddAnchoredLabel(ByVal x As Double, ByVal y As Double, ByVal text As String, ByVal owner As Integer,
                                ByVal alignment As StringAlignment)
        AddColoredLabel(x, y, text, owner, alignment, Color.FromArgb(25, 70, 120))
    End Sub

    Friend Sub AddColoredLabel(ByVal x As Double, ByVal y As Double, ByVal text As String, ByVal owner As Integer,
                               ByVal alignment As StringAlignment, ByVal color As Color)
        AddPlacedLabel(x, y, text, owner, alignment, color, 0F)
    End Sub

    Friend Sub AddPlacedLabel(ByVal x As Double, ByVal y As Double, ByVal text As String, ByVal owner As Integer,
                              ByVal alignment As StringAlignment, ByVal color As Color, ByVal pixelOffsetY As Single)
        If IsFinite(x) AndAlso IsFinite(y) Then
            ' A Nothing text is stored as an empty string, so MeasureString and DrawString in Draw
            ' always get a string.
            labels.Add(Tuple.Create(New SupportPreviewPoint(x, y), If(text, String.Empty), owner, alignment, color, pixelOffsetY))
        End If
    End Sub

    ''' <summary>
    ''' Shared highlight state read only by Draw: segments matching both values are drawn
    ''' emphasised, and a positive ActiveOwner greys out other owners.
    ''' </summary>
    Friend Property ActiveKind As SupportPreviewElementKind = SupportPreviewElementKind.Other
    Friend Property ActiveOwner As Integer = 0

    ''' <summary>
    ''' Draw relies on this check, because with no points the Min and Max calls on the point list
    ''' would throw.
    ''' </summary>
    Friend ReadOnly Property IsEmpty As Boolean
        Get
            Return segments.Count = 0 AndAlso dimensionValues.Count = 0 AndAlso labels.Count = 0
        End Get
    End Property

    Friend Sub AddLine(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double,
                       ByVal kind As SupportPreviewElementKind, Optional ByVal owner As Integer = 0)
        If Not IsFinite(x1) OrElse Not IsFinite(y1) OrElse Not IsFinite(x2) OrElse Not IsFinite(y2) Then
            Return
        End If

        segments.Add(New SceneSegment() With {
            .StartPoint = New SupportPreviewPoint(x1, y1),
            .EndPoint = New SupportPreviewPoint(x2, y2),
            .Kind = kind,
            .Owner = owner
        })
    End Sub

    ''' <summary>
    ''' Dimensions are added as the same instances, which works because SupportPreviewDimension is
    ''' immutable; labels and lines go back through the Add methods, so their finiteness checks run
    ''' again.
    ''' </summary>
    Friend Sub AppendFrom(ByVal source As SupportPreviewScene)
        Dim item As SupportPreviewDimension
        Dim label As Tuple(Of SupportPreviewPoint, String, Integer, StringAlignment, Color, Single)
        Dim segment As SceneSegment

        If source IsNot Nothing Then
            For Each item In source.dimensionValues
                dimensionValues.Add(item)
            Next item

            For Each label In source.labels
                AddPlacedLabel(label.Item1.X, label.Item1.Y, label.Item2, label.Item3, label.Item4, label.Item5, label.Item6)
            Next label

            For Each segment In source.segments
                AddLine(segment.StartPoint.X, segment.StartPoint.Y, segment.EndPoint.X, segment.EndPoint.Y, segment.Kind, segment.Owner)
            Next segment
        End If
    End Sub

    ''' <summary>
    ''' Fits the scene, then draws in three layers: segments, then dimensions, then labels, so text
    ''' stays on top of geometry.
    ''' </summary>
    Friend Sub Draw(ByVal graphics As Graphics, ByVal client As Rectangle, ByVal zoom As Double, ByVal offset As PointF) Implements IPreviewVectorScene.Draw
        If IsEmpty OrElse client.Width <= 0 OrElse client.Height <= 0 Then
            Return
        End If

        ' The document bounding box includes dimension witness points, so extension lines are not
        ' clipped.
        Dim points As New List(Of SupportPreviewPoint)()
        For Each segment As SceneSegment In segments
            points.Add(segment.StartPoint)
            points.Add(segment.EndPoint)
        Next segment
        For Each item As SupportPreviewDimension In dimensionValues
            points.Add(item.StartPoint)
            points.Add(item.EndPoint)
            points.Add(item.WitnessStart)
            points.Add(item.WitnessEnd)
        Next item
        points.AddRange(labels.Select(Function(item) item.Item1))

        Dim minX As Double = points.Min(Function(item) item.X)
        Dim maxX As Double = points.Max(Function(item) item.X)
        Dim minY As Double = points.Min(Function(item) item.Y)
        Dim maxY As Double = points.Max(Function(item) item.Y)
        ' A floor of 0.001 keeps a single point or a perfectly flat scene from dividing by zero.
        Dim width As Double = Math.Max(0.001, maxX - minX)
        Dim height As Double = Math.Max(0.001, maxY - minY)
        ' Initial guess with a 35-pixel margin per side, e.g. a 670x470 client and a 100x50 scene
        ' give min(600/100, 400/50) = 6 pixels per unit; a client of 70 pixels or less yields a
        ' non-positive scale and returns.
        Dim baseScale As Double = Math.Min((client.Width - 70) / width, (client.Height - 70) / height)
        If Not IsFinite(baseScale) OrElse baseScale <= 0 OrElse Not IsFinite(zoom) OrElse zoom <= 0 Then
            Return
        End If

        Dim centerX As Double = (minX + maxX) / 2.0
        Dim centerY As Double = (minY + maxY) / 2.0
        Dim font As Font
        Dim labelSizes As SizeF()
        Dim dimensionSizes As SizeF()
        ' Text is measured once with the same family and pixel size used for drawing below;
        ' labelSizes and dimensionSizes are indexed in parallel with labels and dimensionValues.
        font = New Font("Segoe UI", 12, FontStyle.Regular, GraphicsUnit.Pixel)
        Try
            labelSizes = labels.Select(Function(item) graphics.MeasureString(item.Item2, font)).ToArray()
            dimensionSizes = DimensionValues.Select(Function(item) graphics.MeasureString(item.Text, font)).ToArray()
        Finally
            font.Dispose()
        End Try
        Dim documentToScreen As Func(Of SupportPreviewPoint, PointF)
        Dim bounds As RectangleF
        ' Fixed-size text does not shrink with baseScale, so one rescale cannot fit it; the loop
        ' recomputes the screen-space bounds and rescales up to 25 times.
        For iteration As Integer = 0 To 24
            documentToScreen = Function(point As SupportPreviewPoint) New PointF(
                                     CSng((point.X - centerX) * baseScale),
                                     CSng(-(point.Y - centerY) * baseScale))
            ' Geometry bounds in unzoomed screen space around the scene centre, padded by 4 pixels
            ' and with Y flipped so document up is screen up.
            bounds = RectangleF.FromLTRB(
                         CSng((minX - centerX) * baseScale - 4),
                         CSng(-(maxY - centerY) * baseScale - 4),
                         CSng((maxX - centerX) * baseScale + 4),
                         CSng(-(minY - centerY) * baseScale + 4))
            For index As Integer = 0 To labels.Count - 1
                bounds = RectangleF.Union(bounds, LabelBounds(documentToScreen(labels(index).Item1),
                                                              labelSizes(index),
                                                              labels(index).Item4,
                                                              labels(index).Item6))
            Next index
            For index As Integer = 0 To dimensionValues.Count - 1
                bounds = RectangleF.Union(bounds, DimensionBounds(documentToScreen(dimensionValues(index).StartPoint),
                                                                  documentToScreen(dimensionValues(index).EndPoint),
                                                                  dimensionSizes(index),
                                                                  dimensionValues(index).LabelAlignment))
            Next index

            ' A 12-pixel margin per side; e.g. bounds 700 wide in a 670 client give fit = 646/700
            ' ≈ 0.923, and baseScale shrinks by that factor for the next pass.
            Dim fit As Double = Math.Min((client.Width - 24) / bounds.Width, (client.Height - 24) / bounds.Height)
            ' The loop stops once the content fits, even if it leaves spare room, because fit is
            ' only applied to shrink.
            If fit >= 0.99999 OrElse iteration = 24 Then
                Exit For
            End If
            If fit <= 0 Then
                Return
            End If
            baseScale *= fit
        Next iteration
        ' Centre of the fitted bounds, text included, so the labels sit inside the centred picture
        ' and not just the geometry.
        Dim screenCenterX As Double = bounds.Left + bounds.Width / 2.0
        Dim screenCenterY As Double = bounds.Top + bounds.Height / 2.0

        ' Places the fitted bounds' centre at the client centre, scales about that centre by zoom,
        ' and then pans by offset in pixels.
        Dim toScreen As Func(Of SupportPreviewPoint, PointF) =
            Function(point) New PointF(
                CSng(client.Left + client.Width / 2.0 + ((point.X - centerX) * baseScale - screenCenterX) * zoom + offset.X),
                CSng(client.Top + client.Height / 2.0 + ((-(point.Y - centerY) * baseScale) - screenCenterY) * zoom + offset.Y))

        graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        ' OrderBy is stable and ascending, so segments of the active owner and kind (key 2) paint
        ' last and on top, and ties keep insertion order.
        For Each segment As SceneSegment In segments.OrderBy(Function(item)
                                                                 Return If(item.Owner = ActiveOwner AndAlso item.Kind = ActiveKind, 2,
                                                                           If(item.Owner = ActiveOwner, 1, 0))
                                                             End Function)
            ' A non-positive ActiveOwner or segment owner turns off owner filtering for that
            ' segment.
            Dim ownerMatches As Boolean = ActiveOwner <= 0 OrElse segment.Owner <= 0 OrElse segment.Owner = ActiveOwner
            ' Highlighting also needs a nonzero ActiveKind, so a zero kind highlights nothing.
            Dim active As Boolean = ownerMatches AndAlso segment.Kind = ActiveKind AndAlso ActiveKind <> 0
            Dim color As Color = If(active, Color.FromArgb(32, 105, 210), KindColor(segment.Kind))
            ' Segments of another owner override any colour with translucent grey (alpha 150).
            If Not ownerMatches Then
                color = Color.FromArgb(150, 145, 151, 160)
            End If
            ' Placement axes always stay 1 pixel wide, even when active.
            Dim penWidth As Single = If(segment.Kind = SupportPreviewElementKind.PlacementAxis, 1F,
                                        If(active, 3.2F, If(ownerMatches, 1.35F, 1F)))
            Using pen As New Pen(color, penWidth)
                pen.LineJoin = Drawing2D.LineJoin.Round
                If segment.Kind = SupportPreviewElementKind.SectionCut OrElse
                   segment.Kind = SupportPreviewElementKind.PlacementAxis Then
                    pen.DashStyle = Drawing2D.DashStyle.DashDot
                End If
                graphics.DrawLine(pen, toScreen(segment.StartPoint), toScreen(segment.EndPoint))
            End Using
        Next segment
        Using textFont As New Font("Segoe UI", 12, FontStyle.Regular, GraphicsUnit.Pixel), brush As New SolidBrush(Color.FromArgb(25, 70, 120)), pen As New Pen(Color.FromArgb(55, 105, 155), 1.0F)
            For index As Integer = 0 To dimensionValues.Count - 1
                Dim item As SupportPreviewDimension = dimensionValues(index)
                Dim a As PointF = toScreen(item.StartPoint)
                Dim b As PointF = toScreen(item.EndPoint)
                pen.Color = Color.FromArgb(55, 105, 155)
                brush.Color = pen.Color
                ' Extension lines are drawn only for dimensions built with a MeasureKind, that is
                ' through AddMeasuredDimension.
                If Not String.IsNullOrEmpty(item.MeasureKind) Then
                    graphics.DrawLine(pen, toScreen(item.WitnessStart), a)
                    graphics.DrawLine(pen, toScreen(item.WitnessEnd), b)
                End If
                graphics.DrawLine(pen, a, b)
                ' Short diagonal ticks, 6 by 8 pixels, mark both ends of the dimension line.
                graphics.DrawLine(pen, a.X - 3, a.Y + 4, a.X + 3, a.Y - 4)
                graphics.DrawLine(pen, b.X - 3, b.Y + 4, b.X + 3, b.Y - 4)
                ' Recomputes the same rectangle used during fitting, so the drawn text lands where
                ' the fit reserved room for it.
                Dim text As RectangleF = DimensionBounds(a, b, dimensionSizes(index), item.LabelAlignment)
                ' For side-placed labels, a leader runs along the dimension line's height from the
                ' text box to the nearer end of the line.
                If item.LabelAlignment = StringAlignment.Far Then
                    graphics.DrawLine(pen, text.Left, a.Y, Math.Min(a.X, b.X), a.Y)
                End If
                If item.LabelAlignment = StringAlignment.Near Then
                    graphics.DrawLine(pen, Math.Max(a.X, b.X), a.Y, text.Right, a.Y)
                End If
                ' The white fill after the lines masks any line passing under the text so the
                ' value stays readable.
                graphics.FillRectangle(Brushes.White, text)
                graphics.DrawString(item.Text, textFont, brush, text.Location)
            Next index
            For index As Integer = 0 To labels.Count - 1
                Dim item As Tuple(Of SupportPreviewPoint, String, Integer, StringAlignment, Color, Single) = labels(index)
                brush.Color = item.Item5
                ' Label positions come from LabelBounds with the same sizes used in fitting, so
                ' labels stay inside the fitted area at zoom 1.
                graphics.DrawString(item.Item2, textFont, brush, LabelBounds(toScreen(item.Item1), labelSizes(index), item.Item4, item.Item6).Location)
            Next index
        End Using
    End Sub

    ''' <summary>
    ''' Horizontal placement: Far puts the text 4 pixels left of the anchor, Center centres it, and
    ''' Near or anything else puts it 4 pixels right.
    ''' </summary>
    Private Shared Function LabelBounds(ByVal at As PointF, ByVal size As SizeF, ByVal alignment As StringAlignment,
                                        ByVal pixelOffsetY As Single) As RectangleF
        Dim x As Single = If(alignment = StringAlignment.Far, at.X - size.Width - 4F,
                             If(alignment = StringAlignment.Center, at.X - size.Width / 2F, at.X + 4F))
        ' A positive offset puts the text top that many pixels below the anchor; zero or negative
        ' puts the text bottom 2 pixels above the anchor, moved by the offset; e.g. anchor Y 100,
        ' height 16 and offset 0 give a top of 82.
        Dim y As Single = If(pixelOffsetY > 0F, at.Y + pixelOffsetY, at.Y + pixelOffsetY - size.Height - 2F)
        Return New RectangleF(x, y, size.Width, size.Height)
    End Function

    ''' <summary>
    ''' The dimension value sits 3 pixels above the midpoint height of the line; Far and Near place
    ''' it 10 pixels beyond the left or right end, and Center centres it.
    ''' </summary>
    Private Shared Function DimensionBounds(ByVal a As PointF, ByVal b As PointF, ByVal size As SizeF,
                                            ByVal alignment As StringAlignment) As RectangleF
        Dim x As Single = If(alignment = StringAlignment.Far, Math.Min(a.X, b.X) - size.Width - 10F,
                             If(alignment = StringAlignment.Near, Math.Max(a.X, b.X) + 10F, (a.X + b.X - size.Width) / 2F))
        ' e.g. ends at X 50 and 150 with 40-pixel text and Center alignment give a left edge of
        ' (200 - 40) / 2 = 80.
        Return New RectangleF(x, (a.Y + b.Y) / 2F - size.Height - 3F, size.Width, size.Height)
    End Function

    ''' <summary>
    ''' Fallback colour for inactive segments; any kind not listed, Other included, gets the dark
    ''' default.
    ''' </summary>
    Private Shared Function KindColor(ByVal kind As SupportPreviewElementKind) As Color
        Select Case kind
            Case SupportPreviewElementKind.PlacementAxis
                Return Color.FromArgb(35, 135, 75)
            Case SupportPreviewElementKind.SectionCut
                Return Color.FromArgb(25, 90, 170)
            Case SupportPreviewElementKind.ProjectSurface
                Return Color.FromArgb(215, 58, 58)
            Case SupportPreviewElementKind.EarthSurface
                Return Color.FromArgb(42, 145, 76)
            Case SupportPreviewElementKind.Pile
                Return Color.FromArgb(92, 99, 110)
            Case Else
                Return Color.FromArgb(31, 41, 55)
        End Select
    End Function

    ''' <summary>
    ''' Shared guard for every Add method and the scale check in Draw, rejecting NaN and both
    ''' infinities.
    ''' </summary>
    Private Shared Function IsFinite(ByVal value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function
End Class

''' <summary>
''' Validated binding record for a front-projection element: a non-blank id and role and a positive
''' owner are required, while Kind is not checked.
''' </summary>
Friend NotInheritable Class SupportFrontElementMetadata
    Friend Sub New(ByVal bindingId As String, ByVal owner As Integer, ByVal role As String,
                   ByVal kind As SupportPreviewElementKind)
        If String.IsNullOrWhiteSpace(bindingId) Then
            Throw New ArgumentException("Идентификатор элемента фронтальной проекции не задан.", NameOf(bindingId))
        End If
        ' Owner must be positive here, whereas the scene treats an owner of zero or less as "no
        ' owner".
        If owner <= 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(owner))
        End If
        If String.IsNullOrWhiteSpace(role) Then
            Throw New ArgumentException("Роль элемента фронтальной проекции не задана.", NameOf(role))
        End If

        Me.BindingId = bindingId
        Me.Owner = owner
        Me.Role = role
        Me.Kind = kind
    End Sub

    Friend ReadOnly Property BindingId As String
    Friend ReadOnly Property Owner As Integer
    Friend ReadOnly Property Role As String
    Friend ReadOnly Property Kind As SupportPreviewElementKind
End Class
