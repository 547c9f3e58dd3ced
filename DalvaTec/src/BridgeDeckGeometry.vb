''' <summary>
''' Builds the cross-section of a bridge deck at a station and checks the parameters that describe
''' it. BuildSection validates the parameters and then lays out enabled elements outward from the
''' axis, first on the left side and then on the right. On each side, every element starts at the
''' offset and elevation where the previous enabled element ended. WidthAt gives each element's
''' width at the station, and every check path runs each element through ValidateElement.
''' GetLevelingThickness stands alone and derives a leveling-layer thickness from three elevations.
''' Validate may replace a null ClipContour with an empty list, so it can change the object it
''' checks.
''' </summary>
Public NotInheritable Class BridgeDeckGeometry

    Private Const MaximumStationMagnitude As Double = 10000000.0R
    ''' <summary>
    ''' Also used in AppendSide as the divisor of 1000 that turns a permille slope into rise per
    ''' unit of width.
    ''' </summary>
    Private Const MaximumWidth As Double = 1000.0R
    Private Const MaximumSlopePermille As Double = 100000.0R
    Private Const MaximumCurbHeight As Double = 100.0R

    ''' <summary>
    ''' Private so the class cannot be instantiated; every member is Shared and no state is kept
    ''' between calls.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' With no widening points, the element's fixed Width is returned. Otherwise the width is
    ''' clamped to the first or last point's width outside their station range and is interpolated
    ''' linearly between neighbouring points inside it. For example, with points at stations 100
    ''' (width 3) and 200 (width 5), station 150 gives a ratio of 0.5 and a width of 4.
    ''' </summary>
    Public Shared Function WidthAt(ByVal element As BridgeDeckElement, ByVal station As Double) As Double
        If element Is Nothing Then
            Throw New ArgumentNullException(NameOf(element))
        End If

        RequireFinite(station, NameOf(station))
        ' ValidateElement rejects duplicate point stations, so neighbouring sorted stations always
        ' differ and delta below is never zero.
        ValidateElement(element)

        If element.Widths Is Nothing OrElse element.Widths.Count = 0 Then
            Return element.Width
        End If

        ' Sorts a copy, so the caller's Widths list can be in any order.
        Dim ordered = element.Widths.OrderBy(Function(point) point.Station).ToList()

        ' The two clamps leave only stations strictly inside the point range, so the loop below
        ' always finds an enclosing segment.
        If station <= ordered(0).Station Then
            Return ordered(0).Width
        End If

        If station >= ordered(ordered.Count - 1).Station Then
            Return ordered(ordered.Count - 1).Width
        End If

        For index = 1 To ordered.Count - 1
            Dim point = ordered(index)
            If station <= point.Station Then
                Dim previous = ordered(index - 1)
                Dim delta = point.Station - previous.Station
                Dim ratio = (station - previous.Station) / delta
                Dim interpolated = previous.Width * (1.0R - ratio) + point.Width * ratio

                ' Guards against a non-finite result even though every input has already been
                ' checked as finite.
                If Not IsFinite(interpolated) Then
                    Throw New ArgumentException("Расчетная ширина элемента некорректна.", NameOf(element))
                End If

                Return interpolated
            End If
        Next

        Return ordered(ordered.Count - 1).Width
    End Function

    ''' <summary>
    ''' Left elements come first in the result and right elements follow, each group in the order of
    ''' parameters.Elements. Left offsets are negative and right offsets are positive.
    ''' </summary>
    Public Shared Function BuildSection(ByVal parameters As BridgeDeckParameters, ByVal station As Double, ByVal axisElevation As Double) As List(Of BridgeDeckSectionElement)
        Validate(parameters)
        RequireFinite(station, NameOf(station))
        RequireFinite(axisElevation, NameOf(axisElevation))

        Dim result = New List(Of BridgeDeckSectionElement)()

        ' Each side restarts at offset 0 and at the axis elevation.
        AppendSide(result, parameters.Elements, BridgeDeckSide.Left, station, axisElevation)
        AppendSide(result, parameters.Elements, BridgeDeckSide.Right, station, axisElevation)

        Return result
    End Function

    ''' <summary>
    ''' The leveling thickness is whatever height remains between the beam top and the deck surface
    ''' after the upper layers are taken away. For example, deck 10.50, upper 0.30 and beam top
    ''' 10.05 give 0.15. A negative result means the upper layers do not fit and raises an
    ''' exception.
    ''' </summary>
    Public Shared Function GetLevelingThickness(ByVal deckElevation As Double, ByVal upperThickness As Double, ByVal beamTopElevation As Double) As Double
        RequireFinite(deckElevation, NameOf(deckElevation))
        RequireFinite(upperThickness, NameOf(upperThickness))
        RequireFinite(beamTopElevation, NameOf(beamTopElevation))

        If upperThickness < 0.0R Then
            Throw New ArgumentException("Толщина верхних слоев не может быть отрицательной.", NameOf(upperThickness))
        End If

        Dim result = deckElevation - upperThickness - beamTopElevation

        ' Subtracting finite values can still overflow to infinity, so the result is checked
        ' again.
        If Not IsFinite(result) OrElse result < 0.0R Then
            Throw New ArgumentException("Вычисленная толщина выравнивающего слоя отрицательна или некорректна.")
        End If

        Return result
    End Function

    Public Shared Sub Validate(ByVal parameters As BridgeDeckParameters)
        If parameters Is Nothing Then
            Throw New ArgumentNullException(NameOf(parameters))
        End If

        ' Only version 1 of the parameter format is accepted.
        If parameters.Version <> 1 Then
            Throw New ArgumentException("Неподдерживаемая версия параметров мостового полотна.", NameOf(parameters))
        End If

        If parameters.Elements Is Nothing Then
            Throw New ArgumentException("Список элементов мостового полотна отсутствует.", NameOf(parameters))
        End If

        ' An empty contour means no clipping, so contour validation runs only when points exist.
        If parameters.ClipContour Is Nothing Then
            parameters.ClipContour = New List(Of BridgeDeckPlanPoint)()
        End If

        If parameters.ClipContour.Count > 0 Then
            BridgeDeckContourGeometry.Validate(parameters.ClipContour)
        End If

        RequireFinite(parameters.StartStation, NameOf(parameters.StartStation))
        RequireFinite(parameters.EndStation, NameOf(parameters.EndStation))

        ' The magnitude check runs only after both stations are known to be finite.
        If Math.Abs(parameters.StartStation) > MaximumStationMagnitude OrElse Math.Abs(parameters.EndStation) > MaximumStationMagnitude Then
            Throw New ArgumentException("Пикет выходит за допустимый инженерный диапазон.", NameOf(parameters))
        End If

        If parameters.EndStation <= parameters.StartStation Then
            Throw New ArgumentException("Конечный пикет должен быть больше начального.", NameOf(parameters))
        End If

        ' A road-surface elevation source cannot be used without a named surface.
        If parameters.ElevationSource = BridgeDeckElevationSource.RoadSurface AndAlso String.IsNullOrWhiteSpace(parameters.SurfaceReference) Then
            Throw New ArgumentException("Для отметок по поверхности необходимо выбрать поверхность.", NameOf(parameters))
        End If

        ' Element ids are compared ordinally, so ids that differ only in letter case count as
        ' distinct.
        Dim identifiers As New HashSet(Of String)(StringComparer.Ordinal)

        For Each element In parameters.Elements
            ValidateElement(element)

            If String.IsNullOrWhiteSpace(element.Id) OrElse Not identifiers.Add(element.Id) Then
                Throw New ArgumentException("Идентификаторы элементов мостового полотна должны быть непустыми и уникальными.", NameOf(parameters))
            End If
        Next
    End Sub

    ''' <summary>
    ''' A stricter check before building. It adds the alignment requirement and the enum check on
    ''' ElevationSource, which Validate does not do, and it requires at least one enabled element.
    ''' </summary>
    Public Shared Sub ValidateForBuild(ByVal parameters As BridgeDeckParameters)
        Validate(parameters)

        If String.IsNullOrWhiteSpace(parameters.AlignmentReference) Then
            Throw New ArgumentException("Необходимо выбрать ось трассы.", NameOf(parameters))
        End If

        If Not [Enum].IsDefined(GetType(BridgeDeckElevationSource), parameters.ElevationSource) Then
            Throw New ArgumentException("Неизвестный источник отметок оси.", NameOf(parameters))
        End If

        If parameters.Elements.Count = 0 OrElse Not parameters.Elements.Any(Function(element) element.Enabled) Then
            Throw New ArgumentException("Необходимо добавить и включить хотя бы один элемент мостового полотна.", NameOf(parameters))
        End If
    End Sub

    ''' <summary>
    ''' Elements are chained. Each enabled element's inner offset and elevation are the outer values
    ''' of the previous one, and disabled elements are skipped without using up any width. The
    ''' direction sign affects only offsets. A slope's sign changes elevation in the same way on
    ''' both sides, so width 3.5 at -20‰ drops 0.07 on either side.
    ''' </summary>
    Private Shared Sub AppendSide(ByVal result As List(Of BridgeDeckSectionElement), ByVal elements As IEnumerable(Of BridgeDeckElement), ByVal side As BridgeDeckSide, ByVal station As Double, ByVal axisElevation As Double)
        Dim direction = If(side = BridgeDeckSide.Left, -1.0R, 1.0R)
        Dim inner = 0.0R
        Dim innerElevation = axisElevation

        For Each element In elements.Where(Function(candidate) candidate.Side = side)
            If Not element.Enabled Then
                Continue For
            End If

            Dim width = WidthAt(element, station)
            Dim outer = inner + direction * width
            Dim outerElevation As Double
            Dim hasReverseSlope = element.ReverseSlopeEnabled
            ' Without a reverse slope, the break point is the outer point itself.
            Dim breakOffset = outer
            Dim breakElevation As Double

            ' A curb rises vertically by CurbHeight at its outer edge while its offset still
            ' advances by its full width.
            If element.Kind = BridgeDeckElementKind.Curb Then
                outerElevation = innerElevation + element.CurbHeight
                breakElevation = outerElevation
            ElseIf hasReverseSlope Then
                ' The break lies ReverseSlopeWidth short of the outer edge. For example, width 3,
                ' reverse width 0.5, slope 20‰ and reverse slope -30‰ give a break 2.5 from the
                ' inner edge at +0.05, and the outer edge ends at +0.035. ValidateElement keeps
                ' the reverse width below every width this can use, so the break distance stays
                ' positive.
                Dim reverseBreakDistance = width - element.ReverseSlopeWidth
                breakOffset = inner + direction * reverseBreakDistance
                breakElevation = innerElevation + reverseBreakDistance * element.SlopePermille / MaximumWidth
                outerElevation = breakElevation + element.ReverseSlopeWidth * element.ReverseSlopePermille / MaximumWidth
            Else
                outerElevation = innerElevation + width * element.SlopePermille / MaximumWidth
                breakElevation = outerElevation
            End If

            ' Offsets and elevations add up along the chain, so every computed coordinate is
            ' checked before it is stored.
            If Not IsFinite(outer) OrElse Not IsFinite(outerElevation) OrElse Not IsFinite(breakOffset) OrElse Not IsFinite(breakElevation) Then
                Throw New ArgumentException("Расчетное поперечное сечение содержит некорректные координаты.")
            End If

            result.Add(New BridgeDeckSectionElement() With {
                .ElementId = element.Id,
                .Side = side,
                .InnerOffset = inner,
                .OuterOffset = outer,
                .InnerElevation = innerElevation,
                .OuterElevation = outerElevation,
                .HasReverseSlope = hasReverseSlope,
                .BreakOffset = breakOffset,
                .BreakElevation = breakElevation
            })

            ' The outer edge becomes the next element's inner edge; this is what makes the
            ' chaining work.
            inner = outer
            innerElevation = outerElevation
        Next
    End Sub

    ''' <summary>
    ''' Throws ArgumentException at the first broken rule and returns nothing.
    ''' </summary>
    Private Shared Sub ValidateElement(ByVal element As BridgeDeckElement)
        If element Is Nothing Then
            Throw New ArgumentException("Список содержит пустой элемент мостового полотна.")
        End If

        If Not [Enum].IsDefined(GetType(BridgeDeckSide), element.Side) Then
            Throw New ArgumentException("Неизвестная сторона элемента мостового полотна.", NameOf(element.Side))
        End If

        If Not [Enum].IsDefined(GetType(BridgeDeckElementKind), element.Kind) Then
            Throw New ArgumentException("Неизвестный тип элемента мостового полотна.", NameOf(element.Kind))
        End If

        RequireFinite(element.Width, NameOf(element.Width))
        RequireFinite(element.SlopePermille, NameOf(element.SlopePermille))
        RequireFinite(element.CurbHeight, NameOf(element.CurbHeight))
        RequireFinite(element.ReverseSlopeWidth, NameOf(element.ReverseSlopeWidth))
        RequireFinite(element.ReverseSlopePermille, NameOf(element.ReverseSlopePermille))

        If element.Width < 0.0R Then
            Throw New ArgumentException("Ширина элемента не может быть отрицательной.", NameOf(element.Width))
        End If

        If element.Width > MaximumWidth Then
            Throw New ArgumentException("Ширина элемента превышает допустимый диапазон.", NameOf(element.Width))
        End If

        If Math.Abs(element.SlopePermille) > MaximumSlopePermille Then
            Throw New ArgumentException("Уклон элемента превышает допустимый диапазон.", NameOf(element.SlopePermille))
        End If

        If element.CurbHeight < 0.0R Then
            Throw New ArgumentException("Высота бортового камня не может быть отрицательной.", NameOf(element.CurbHeight))
        End If

        If element.CurbHeight > MaximumCurbHeight Then
            Throw New ArgumentException("Высота бортового камня превышает допустимый диапазон.", NameOf(element.CurbHeight))
        End If

        If Math.Abs(element.ReverseSlopePermille) > MaximumSlopePermille Then
            Throw New ArgumentException("Обратный уклон превышает допустимый диапазон.", NameOf(element.ReverseSlopePermille))
        End If

        ' A reverse slope is not allowed on a curb, and its width must lie strictly between zero
        ' and the element's Width.
        If element.ReverseSlopeEnabled Then
            If element.Kind = BridgeDeckElementKind.Curb Then
                Throw New ArgumentException("Для бортового камня нельзя включить обратный уклон.", NameOf(element.ReverseSlopeEnabled))
            End If

            If element.ReverseSlopeWidth <= 0.0R OrElse element.ReverseSlopeWidth >= element.Width Then
                Throw New ArgumentException("Ширина обратного уклона должна быть положительной и меньше полной ширины элемента.", NameOf(element.ReverseSlopeWidth))
            End If
        End If

        If element.Widths Is Nothing Then
            Throw New ArgumentException("Список уширений отсутствует.", NameOf(element.Widths))
        End If

        ' Stations are compared for exact equality, so only identical values count as duplicates.
        Dim widthStations = New HashSet(Of Double)()
        For Each point In element.Widths
            If point Is Nothing Then
                Throw New ArgumentException("Список уширений содержит пустую точку.", NameOf(element.Widths))
            End If

            RequireFinite(point.Station, NameOf(point.Station))
            RequireFinite(point.Width, NameOf(point.Width))

            If Math.Abs(point.Station) > MaximumStationMagnitude Then
                Throw New ArgumentException("Пикет точки уширения выходит за допустимый диапазон.", NameOf(point.Station))
            End If

            If point.Width < 0.0R Then
                Throw New ArgumentException("Ширина в точке уширения не может быть отрицательной.", NameOf(point.Width))
            End If

            If point.Width > MaximumWidth Then
                Throw New ArgumentException("Ширина в точке уширения превышает допустимый диапазон.", NameOf(point.Width))
            End If

            ' The reverse width must also be below the width at every widening point, which keeps
            ' it below any width interpolated between them.
            If element.ReverseSlopeEnabled AndAlso element.ReverseSlopeWidth >= point.Width Then
                Throw New ArgumentException("Ширина обратного уклона должна быть меньше ширины элемента в каждой точке уширения.", NameOf(element.ReverseSlopeWidth))
            End If

            If Not widthStations.Add(point.Station) Then
                Throw New ArgumentException("Пикеты точек уширения не должны повторяться.", NameOf(element.Widths))
            End If
        Next

        If element.Layers Is Nothing Then
            Throw New ArgumentException("Список слоев отсутствует.", NameOf(element.Layers))
        End If

        ' Layer ids must be unique only within this element, using ordinal comparison.
        Dim layerIdentifiers = New HashSet(Of String)(StringComparer.Ordinal)
        Dim levelingCount = 0

        For index = 0 To element.Layers.Count - 1
            Dim layer = element.Layers(index)

            If layer Is Nothing Then
                Throw New ArgumentException("Список слоев содержит пустой слой.", NameOf(element.Layers))
            End If

            If String.IsNullOrWhiteSpace(layer.Id) OrElse Not layerIdentifiers.Add(layer.Id) Then
                Throw New ArgumentException("Идентификаторы слоев должны быть непустыми и уникальными.", NameOf(element.Layers))
            End If

            RequireFinite(layer.Thickness, NameOf(layer.Thickness))

            ' Only a leveling layer may have zero thickness; fixed layers must be strictly
            ' positive.
            If layer.Thickness < 0.0R OrElse (Not layer.IsLeveling AndAlso layer.Thickness <= 0.0R) Then
                Throw New ArgumentException("Толщина фиксированного слоя должна быть положительной.", NameOf(layer.Thickness))
            End If

            If layer.IsLeveling Then
                levelingCount += 1
                ' A leveling layer is allowed only at the last index of the layer list.
                If index <> element.Layers.Count - 1 Then
                    Throw New ArgumentException("Выравнивающий слой должен быть последним.", NameOf(element.Layers))
                End If
            End If
        Next

        If levelingCount > 1 Then
            Throw New ArgumentException("Допускается только один выравнивающий слой.", NameOf(element.Layers))
        End If
    End Sub

    Private Shared Sub RequireFinite(ByVal value As Double, ByVal parameterName As String)
        If Not IsFinite(value) Then
            Throw New ArgumentException("Значение должно быть конечным числом.", parameterName)
        End If
    End Sub

    ''' <summary>
    ''' Treats NaN and both infinities as not finite.
    ''' </summary>
    Private Shared Function IsFinite(ByVal value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

End Class
