' Adds the frame, title block and per-view annotations of a bridge drawing sheet to a Topomatic
' DWG drawing. AddSheet is the only entry point: it creates or reuses three named layers and
' passes them to private helpers, each of which adds entities to drawing.ActiveSpace. A view's
' Placement is read as left, bottom, width and height on paper, since Placement(0)+Placement(2)
' and Placement(1)+Placement(3) serve as its right and top edges. Dimensions measure paper
' lengths, and StyleDimension multiplies them by the view's scale denominator so the text shows
' the model value.
Imports System.Globalization
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg

Friend NotInheritable Class BridgeDrawingAnnotations
    Private Sub New()
    End Sub

    Friend Shared Sub AddSheet(
            drawing As Topomatic.Dwg.Drawing,
            context As BridgeSectionContext,
            kind As BridgeDrawingKind,
            options As BridgeDrawingOptions,
            axis As BridgeDrawingAxis,
            views As IList(Of BridgeDrawingViewData),
            sheet As BridgeDrawingSheetSpec)

        ' The frame layer gets lineweight 35; the dimension and elevation layers use EnsureLayer's
        ' default of 18.
        Dim frameLayer = EnsureLayer(drawing, "ИССО-Ч_Оформление", New Topomatic.Cad.Foundation.CadColor(Color.FromArgb(31, 41, 55)), 35)
        Dim dimensionLayer = EnsureLayer(drawing, "ИССО-Ч_Размеры", New Topomatic.Cad.Foundation.CadColor(Color.FromArgb(30, 64, 175)))
        Dim levelLayer = EnsureLayer(drawing, "ИССО-Ч_Отметки", New Topomatic.Cad.Foundation.CadColor(Color.FromArgb(30, 64, 175)))

        ' The frame is inset 5 units from every sheet edge, so its width and height are each 10
        ' less than the sheet's.
        AddRectangle(drawing, frameLayer, 5, 5, sheet.SheetWidth - 10, sheet.SheetHeight - 10)
        AddTitleBlock(drawing, frameLayer, context, kind, options, sheet)

        For i = 0 To views.Count - 1
            Dim view = views(i)
            ' The caption sits 2 units right of the view's left edge and 4.5 below its top edge;
            ' the denominator is printed as an integer in invariant culture, so 100 gives "М
            ' 1:100".
            AddText(drawing, frameLayer, view.Caption & "  М 1:" & view.ScaleDenominator.ToString("0", CultureInfo.InvariantCulture),
                    view.Placement(0) + 2, view.Placement(1) + view.Placement(3) - 4.5, 3.5)
            If Not String.IsNullOrWhiteSpace(view.Subtitle) Then
                ' The subtitle goes 3 units below the caption in smaller text; the note from
                ' AddWarnings sits a further 3 units lower.
                AddText(drawing, frameLayer, view.Subtitle, view.Placement(0) + 2, view.Placement(1) + view.Placement(3) - 7.5, 2.0)
            End If

            AddBasicDimensions(drawing, dimensionLayer, view)
            ' General drawings get span dimensions on every view; other kinds get them only on the
            ' first two views (i = 0 and 1).
            If view.SupportStations.Count >= 2 AndAlso (kind = BridgeDrawingKind.General OrElse i < 2) Then
                AddSpanDimensions(drawing, dimensionLayer, view, axis)
            End If
            If view.FeaturePaperX.Count >= 2 Then
                AddFeatureDimensions(drawing, dimensionLayer, view)
            End If
            ' Plans never get elevation marks; deck cross-sections get them on every view; other
            ' kinds skip the first view.
            If kind <> BridgeDrawingKind.Plan AndAlso (kind = BridgeDrawingKind.DeckCrossSection OrElse i > 0) Then
                AddElevationMarks(drawing, levelLayer, view)
            End If
            AddWarnings(drawing, frameLayer, view)
        Next
    End Sub

    ''' <summary>
    ''' Adds up to three dimensions: horizontal along the bottom of DimensionBounds, aligned along
    ''' WidthPaperPoints (x1, y1, x2, y2), and vertical along the left edge. It returns early when
    ''' the bounds are infinite or NaN, which covers a view with nothing to measure.
    ''' </summary>
    Private Shared Sub AddBasicDimensions(drawing As Topomatic.Dwg.Drawing, layer As DwgLayer, view As BridgeDrawingViewData)
        Dim bounds = view.DimensionBounds
        If bounds.IsInfinity OrElse bounds.IsNan Then Return

        If view.AddHorizontalDimension Then
            Dim level = view.Placement(1) + 8
            Dim dimension = drawing.ActiveSpace.AddDimRotated(
                New Vector2D(bounds.Left, bounds.Bottom),
                New Vector2D(bounds.Right, bounds.Bottom),
                New Vector2D(bounds.Left, level),
                0)
            StyleDimension(dimension, layer, view.ScaleDenominator)
        End If
        If view.WidthPaperPoints IsNot Nothing Then
            Dim point = view.WidthPaperPoints
            ' The text position is offset 8 units from the segment midpoint along its left-hand
            ' normal; for a horizontal segment the angle is 0, so the text lands 8 units above the
            ' midpoint.
            Dim angle = Math.Atan2(point(3) - point(1), point(2) - point(0))
            Dim textPosition = New Vector2D(
                (point(0) + point(2)) / 2 - 8 * Math.Sin(angle),
                (point(1) + point(3)) / 2 + 8 * Math.Cos(angle))
            Dim dimension = drawing.ActiveSpace.AddDimRotated(
                New Vector2D(point(0), point(1)), New Vector2D(point(2), point(3)), textPosition, angle)
            StyleDimension(dimension, layer, view.ScaleDenominator)
        End If
        If view.AddVerticalDimension Then
            Dim level = view.Placement(0) + 8
            Dim dimension = drawing.ActiveSpace.AddDimRotated(
                New Vector2D(bounds.Left, bounds.Bottom),
                New Vector2D(bounds.Left, bounds.Top),
                New Vector2D(level, bounds.Bottom),
                Math.PI / 2)
            StyleDimension(dimension, layer, view.ScaleDenominator)
        End If
    End Sub

    ''' <summary>
    ''' Chains one dimension per pair of neighbouring supports. It is skipped unless station and
    ''' paper-X counts match, there are at least two supports, and the axis has positive length.
    ''' </summary>
    Private Shared Sub AddSpanDimensions(drawing As Topomatic.Dwg.Drawing, layer As DwgLayer, view As BridgeDrawingViewData, axis As BridgeDrawingAxis)
        If view.SupportStations.Count <> view.SupportPaperX.Count OrElse view.SupportStations.Count < 2 OrElse axis.EndStation <= axis.StartStation Then
            Return
        End If

        Dim level = view.Placement(1) + 3
        For i = 0 To view.SupportStations.Count - 2
            Dim x1 = view.SupportPaperX(i)
            Dim x2 = view.SupportPaperX(i + 1)
            ' Paper Y positions are used only when there is one per support; otherwise both ends
            ' fall on the bottom of the view bounds.
            Dim y1 = If(view.SupportPaperY.Count = view.SupportPaperX.Count, view.SupportPaperY(i), view.Bounds.Bottom)
            Dim y2 = If(view.SupportPaperY.Count = view.SupportPaperX.Count, view.SupportPaperY(i + 1), view.Bounds.Bottom)
            ' Supports less than 1 paper unit apart get no dimension, because it would be
            ' unreadable.
            If Math.Abs(x2 - x1) < 1.0 Then Continue For
            Dim dimension = drawing.ActiveSpace.AddDimRotated(
                New Vector2D(x1, y1),
                New Vector2D(x2, y2),
                New Vector2D(x1, level),
                If(view.IsPlan, Math.Atan2(y2 - y1, x2 - x1), 0.0))
            StyleDimension(dimension, layer, view.ScaleDenominator)
            If Not view.IsPlan Then
                Dim span = view.SupportStations(i + 1) - view.SupportStations(i)
                ' The measured paper length is replaced by the station difference in metres with
                ' three decimals in the current culture, so stations 10 and 52 give 42.000 (42,000
                ' under a comma-decimal culture), matching the title block's rule that spans are
                ' in metres.
                dimension.TextOverride = span.ToString("0.000", CultureInfo.CurrentCulture) & " м"
            End If
        Next
    End Sub

    ''' <summary>
    ''' Chains horizontal dimensions between neighbouring feature X positions on the bottom of
    ''' DimensionBounds, on the same line as the span chain. FeatureModelX is used only to check the
    ''' counts, and gaps under 2 paper units are skipped.
    ''' </summary>
    Private Shared Sub AddFeatureDimensions(drawing As Topomatic.Dwg.Drawing, layer As DwgLayer, view As BridgeDrawingViewData)
        If view.FeatureModelX.Count <> view.FeaturePaperX.Count OrElse view.FeaturePaperX.Count < 2 Then Return
        Dim baseline = view.DimensionBounds.Bottom
        Dim level = view.Placement(1) + 3
        For i = 0 To view.FeaturePaperX.Count - 2
            Dim x1 = view.FeaturePaperX(i)
            Dim x2 = view.FeaturePaperX(i + 1)
            If Math.Abs(x2 - x1) < 2.0 Then Continue For
            Dim dimension = drawing.ActiveSpace.AddDimRotated(
                New Vector2D(x1, baseline), New Vector2D(x2, baseline), New Vector2D(x1, level), 0)
            StyleDimension(dimension, layer, view.ScaleDenominator)
        Next
    End Sub

    Private Shared Sub AddElevationMarks(drawing As Topomatic.Dwg.Drawing, layer As DwgLayer, view As BridgeDrawingViewData)
        If view.ElevationPaperPoints.Count = 0 Then Return
        ' Each point is read as paper X, paper Y, true elevation and an optional group key in
        ' element 3, which counts as 0 when absent. The first point of each of the first four
        ' groups is kept, and the result is sorted bottom to top so that labels stack in order.
        Dim points = view.ElevationPaperPoints _
            .GroupBy(Function(item) If(item.Length > 3, CInt(item(3)), 0)) _
            .Select(Function(group) group.First()) _
            .Take(4) _
            .OrderBy(Function(item) item(1)) _
            .ToList()
        Dim labelStart = view.Placement(1) + 12
        Dim labelEnd = view.Placement(1) + view.Placement(3) - 10
        For i = 0 To points.Count - 1
            Dim point = points(i)
            ' Label i may not go below labelStart + 4i or above labelEnd - 4(n-i-1), which leaves
            ' room for the labels under and over it. For example, with Placement(1)=20,
            ' Placement(3)=100 and three points, label 0 is limited to 32..102, so a point at Y 10
            ' puts its label at 32.
            Dim minimumY = labelStart + i * 4
            Dim maximumY = labelEnd - (points.Count - i - 1) * 4
            Dim labelY = Math.Max(minimumY, Math.Min(point(1) + 3, maximumY))
            ' Labels sit 4 units right of the point, kept between 8 units inside the left edge and
            ' 22 units inside the right edge so the text stays within the view.
            Dim labelX = Math.Max(view.Placement(0) + 8, Math.Min(point(0) + 4, view.Placement(0) + view.Placement(2) - 22))
            AddElevationMark(drawing, layer, point(0), point(1), labelX, labelY, point(2))
        Next
    End Sub

    Private Shared Sub AddElevationMark(
            drawing As Topomatic.Dwg.Drawing,
            layer As DwgLayer,
            anchorX As Double,
            anchorY As Double,
            labelX As Double,
            labelY As Double,
            trueElevation As Double)

        ' The text is placed at the label position, and the single vertex added below is the arrow
        ' point. The format always shows a sign: 12.5 gives "+12.500 м", -3 gives "-3.000 м" and
        ' zero gives "0.000 м".
        Dim leader = New Topomatic.Dwg.Entities.DwgLeader With {
            .Position = New Vector2D(labelX, labelY),
            .Content = trueElevation.ToString("+0.000;-0.000;0.000", CultureInfo.CurrentCulture) & " м",
            .ArrowheadType = Topomatic.Dwg.AcDimArrowheadType.Closed,
            .Height = 2.5,
            .ArrowheadSize = 2.0,
            .Annotative = False,
            .AnnotationScale = 1.0,
            .Layer = layer,
            .Color = New Topomatic.Cad.Foundation.CadColor(Color.FromArgb(30, 64, 175)),
            .Lineweight = Topomatic.Dwg.Lineweight.Weight018}
        With leader
            .Add(New Vector2D(anchorX, anchorY))
        End With
        drawing.ActiveSpace.Add(leader)
    End Sub

    Private Shared Sub AddWarnings(drawing As Topomatic.Dwg.Drawing, layer As DwgLayer, view As BridgeDrawingViewData)
        ' At most one note is shown per view: the first warning that is not blank.
        Dim warnings = view.Warnings.Where(Function(value) Not String.IsNullOrWhiteSpace(value)).Take(1).ToArray()
        Dim y = view.Placement(1) + view.Placement(3) - 10.5
        For Each warning In warnings
            AddText(drawing, layer, "Примечание: " & warning, view.Placement(0), y, 1.8)
        Next
    End Sub

    Private Shared Sub AddTitleBlock(
            drawing As Topomatic.Dwg.Drawing,
            layer As DwgLayer,
            context As BridgeSectionContext,
            kind As BridgeDrawingKind,
            options As BridgeDrawingOptions,
            sheet As BridgeDrawingSheetSpec)

        ' The block is up to 150 units wide and right-aligned to the frame's inner edge at
        ' SheetWidth - 5. A 420-wide sheet gives width 150 and left 265; a 100-wide sheet gives
        ' width 88 and left 7.
        Dim blockWidth = Math.Min(150.0, sheet.SheetWidth - 12)
        Dim left = sheet.SheetWidth - 5 - blockWidth
        AddRectangle(drawing, layer, left, 5, blockWidth, 8)
        ' The two-argument If falls back to "Мост" only when NameBridge is Nothing; an empty name
        ' is printed as empty.
        AddText(drawing, layer, DrawingName(kind) & "  |  " & If(context.Bridge.NameBridge, "Мост"), left + 2, 9, 2.2)
        AddText(drawing, layer, options.SheetName & "  |  размеры — мм; пролёты и отметки — м", left + 2, 6.3, 1.8)
    End Sub

    ''' <summary>
    ''' Any kind other than Plan or General, including values added later, maps to the deck
    ''' cross-section title.
    ''' </summary>
    Private Shared Function DrawingName(kind As BridgeDrawingKind) As String
        Select Case kind
            Case BridgeDrawingKind.Plan : Return "План моста"
            Case BridgeDrawingKind.General : Return "Общий вид моста"
            Case Else : Return "Поперечник мостового полотна"
        End Select
    End Function

    ''' <summary>
    ''' LinearScaleFactor turns paper lengths into model values, so 50 paper units at 1:100 read
    ''' 5000; precision 0 prints whole numbers only.
    ''' </summary>
    Private Shared Sub StyleDimension(dimensionValue As Topomatic.Dwg.Entities.DwgDimensionRotated, layer As DwgLayer, denominator As Double)
        dimensionValue.Layer = layer
        dimensionValue.TextHeight = 2.5
        dimensionValue.ArrowheadSize = 2.0
        dimensionValue.TextGap = 0.8
        dimensionValue.ExtensionLineOffset = 1.0
        dimensionValue.ExtensionLineExtend = 1.0
        dimensionValue.Annotative = False
        dimensionValue.AnnotationScale = 1.0
        dimensionValue.ScaleFactor = 1.0
        dimensionValue.LinearScaleFactor = denominator
        dimensionValue.ArrowheadType = Topomatic.Dwg.AcDimArrowheadType.ArchTick
        dimensionValue.Arrowhead1Type = Topomatic.Dwg.AcDimArrowheadType.ArchTick
        dimensionValue.Arrowhead2Type = Topomatic.Dwg.AcDimArrowheadType.ArchTick
        dimensionValue.VerticalTextPosition = Topomatic.Dwg.AcDimVerticalJustification.Above
        dimensionValue.HorizontalTextPosition = Topomatic.Dwg.AcDimHorizontalJustification.Centered
        dimensionValue.Fit = Topomatic.Dwg.AcDimFit.BestFit
        dimensionValue.ForceLineInside = True
        dimensionValue.PrimaryUnitsPrecision = Topomatic.Dwg.AcDimPrecision.Precision0
        dimensionValue.SuppressEndZeroFeet = False
        dimensionValue.SuppressStartZeroFeet = False
        dimensionValue.Color = New Topomatic.Cad.Foundation.CadColor(Color.FromArgb(30, 64, 175))
        dimensionValue.Lineweight = Topomatic.Dwg.Lineweight.Weight018
    End Sub

    Private Shared Sub AddRectangle(drawing As Topomatic.Dwg.Drawing, layer As DwgLayer, left As Double, bottom As Double, width As Double, height As Double)
        ' The first vertex is repeated at the end so that the outline closes.
        Dim rectangle = drawing.ActiveSpace.AddPolyline({
            New Vector2D(left, bottom),
            New Vector2D(left + width, bottom),
            New Vector2D(left + width, bottom + height),
            New Vector2D(left, bottom + height),
            New Vector2D(left, bottom)})
        rectangle.Layer = layer
        rectangle.Lineweight = Topomatic.Dwg.Lineweight.Weight035
    End Sub

    Private Shared Sub AddText(drawing As Topomatic.Dwg.Drawing, layer As DwgLayer, content As String, x As Double, y As Double, height As Double)
        Dim text = New Topomatic.Dwg.Entities.DwgText With {
            .Content = content,
            .Position = New Vector3D(x, y, 0),
            .Height = height,
            .Layer = layer}
        drawing.ActiveSpace.Add(text)
    End Sub

    ''' <summary>
    ''' An existing layer is reused, but its visibility, enabled state, plot flag, colour and
    ''' lineweight are overwritten on every call. The integer weight is cast straight to the
    ''' Lineweight enum.
    ''' </summary>
    Private Shared Function EnsureLayer(drawing As Topomatic.Dwg.Drawing, name As String, color As Topomatic.Cad.Foundation.CadColor, Optional weight As Integer = 18) As DwgLayer
        Dim layer As DwgLayer
        If drawing.Layers.Names.ContainsKey(name) Then
            layer = drawing.Layers(name)
        Else
            layer = drawing.Layers.Add(name)
        End If
        layer.Visible = True
        layer.Enable = True
        layer.Plottable = True
        layer.Color = color
        layer.Lineweight = CType(weight, Lineweight)
        Return layer
    End Function
End Class
