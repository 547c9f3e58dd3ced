' Turns a millimetre dimension chain into rack axis positions in metres. It then builds a rack
' layout plan along the axis of a rigel or a nozzle. Every object the planner changes is a JSON
' deep copy, so the caller's cap, racks and grillage keep their values. Plan checks that the chain
' length matches the axis length. It runs RackPillar.CalculateLayoutRacks once with zero offsets
' to find raw rack centres, derives OffsetAxisX so each centre lands on its chain position, runs
' the layout again and checks the projected result. The plan then exposes racks, offsets,
' stations, centres and chain segments.
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Text.RegularExpressions
Imports Topomatic.Cad.Foundation
Imports Topomatic.Sites.Core
Imports Newtonsoft.Json

''' <summary>Цепочка пролётов раскладки стоек между измеренными гранями анализа.</summary>
Friend NotInheritable Class SupportRackLayoutChain
    ''' <summary>
    ''' The positions are materialised once into a read-only array, so later changes to the source
    ''' sequence do not reach the chain.
    ''' </summary>
    Friend Sub New(positions As IEnumerable(Of Double), span As Double)
        Me._PositionsM = Array.AsReadOnly(positions.ToArray())
        Me._RequiredSpanM = span
    End Sub
    ''' <summary>Оси стоек по порядку слева направо, м от левой измеренной грани.</summary>
    Friend ReadOnly Property PositionsM As IReadOnlyList(Of Double)
    ''' <summary>Полная длина цепочки, м.</summary>
    Friend ReadOnly Property RequiredSpanM As Double
End Class

''' <summary>Расчётный план раскладки стоек для ригеля или насадки.</summary>
Friend NotInheritable Class SupportRackLayoutPlan
    Friend Sub New(racksValue As RackPillar(), stations As Double(), centers As Vector2D(), span As Double, left As Double?, right As Double?)
        Me._Racks = Array.AsReadOnly(racksValue)
        Me._OffsetsX = Array.AsReadOnly(racksValue.Select(Function(r) r.OffsetAxisX).ToArray())
        Me._RawStationsM = Array.AsReadOnly(stations)
        Me._RawCenters = Array.AsReadOnly(centers)
        ' The chain runs from the left face (0) through every rack station to the full span. For
        ' example, stations 1.2 and 3.0 with a span of 4.5 give segments of 1200, 1800 and 1500
        ' mm, which is one more segment than there are stations.
        Dim chain = (New Double() {0}).Concat(stations).Concat(New Double() {span}).ToArray()
        Me._DimensionsMm = Array.AsReadOnly(Enumerable.Range(0, chain.Length - 1).Select(Function(i) (chain(i + 1) - chain(i)) * 1000).ToArray())
        Me._LeftFaceClearance = left
        Me._RightFaceClearance = right
    End Sub
    ''' <summary>Расчётные стойки.</summary>
    Friend ReadOnly Property Racks As IReadOnlyList(Of RackPillar)
    ''' <summary>Смещения стоек вдоль ригеля или насадки по их расчётным положениям, м.</summary>
    Friend ReadOnly Property OffsetsX As IReadOnlyList(Of Double)
    ''' <summary>Сырые расстояния осей стоек от левой грани, м.</summary>
    Friend ReadOnly Property RawStationsM As IReadOnlyList(Of Double)
    ''' <summary>Сырые центры стоек в плоских координатах чертежа.</summary>
    Friend ReadOnly Property RawCenters As IReadOnlyList(Of Vector2D)
    ''' <summary>Длины участков размерной цепочки между гранями и осями стоек, мм.</summary>
    Friend ReadOnly Property DimensionsMm As IReadOnlyList(Of Double)
    ''' <summary>Минимальный зазор до левой грани, если он задан.</summary>
    Friend ReadOnly Property LeftFaceClearance As Double?
    ''' <summary>Минимальный зазор до правой грани, если он задан.</summary>
    Friend ReadOnly Property RightFaceClearance As Double?
End Class

''' <summary>Расчёт плана раскладки стоек по размерной цепочке.</summary>
Friend NotInheritable Class SupportRackLayoutCalculator
    ''' <summary>
    ''' A JSON round trip copies only what Newtonsoft serialises. The result shares no serialised
    ''' objects with the input, so edits made during planning stay off the caller's objects.
    ''' </summary>
    Friend Shared Function DeepClone(Of T)(value As T) As T
        Return JsonConvert.DeserializeObject(Of T)(JsonConvert.SerializeObject(value))
    End Function

    ''' <summary>
    ''' Whitespace is removed first. Exactly two "+"-separated parts are read as two edge distances
    ''' with a single rack between them. Any other form goes to the pile diagram parser in Intervals
    ''' mode.
    ''' </summary>
    Friend Shared Function ParseChain(text As String) As SupportRackLayoutChain
        Dim compact = Regex.Replace(If(text, String.Empty), "\s+", String.Empty)
        Dim parts = compact.Split("+"c)
        Try
            If parts.Length = 2 Then
                Dim edge(1) As Double
                For i As Integer = 0 To 1
                    ' Each edge must be plain unsigned digits with an optional "." or ","
                    ' fraction, such as "12", "12.", "12,5" or ".5". It must also parse as a
                    ' finite, non-negative value.
                    If Not Regex.IsMatch(parts(i), "^(?:[0-9]+(?:[.,][0-9]*)?|[.,][0-9]+)$") OrElse
                   Not SupportNumericInput.TryParseFinite(parts(i), edge(i)) OrElse edge(i) < 0 Then Throw New ArgumentException("Краевые размеры должны быть конечными неотрицательными числами.")
                Next

                ' The values are in millimetres. For example, "1500+2500" puts one rack at 1.5 m
                ' in a 4.0 m span, and "0+0" is rejected because its span is zero.
                Dim span As Double = (edge(0) + edge(1)) / 1000
                If Not Finite(span) OrElse span <= 0 Then Throw New ArgumentException("Сумма размеров должна быть больше нуля.")
                Return New SupportRackLayoutChain(New Double() {edge(0) / 1000}, span)
            End If

            Dim layout = PileLayoutDiagramParser.Parse(New PileLayoutAxisDefinition() With {
            .Mode = PileLayoutAxisMode.Intervals,
            .DiagramMm = compact
        })
            ' If the parser gives no RequiredSpanM, .Value throws InvalidOperationException, which
            ' the handler below rewraps like the parser's own errors.
            Return New SupportRackLayoutChain(layout.PositionsM, layout.RequiredSpanM.Value)
        Catch ex As InvalidOperationException
            Throw New ArgumentException(ex.Message.Replace("свай", "стоек").Replace("сваи", "стойки"),
                                        NameOf(text), ex)
        End Try
    End Function


    ''' <summary>
    ''' The cap is cloned because Plan writes the face clearances onto it.
    ''' </summary>
    Friend Shared Function CreatePlan(cap As RigelPillar, racks As RackPillar(), grillage As GrillagePillar, chain As SupportRackLayoutChain, Optional leftFaceClearance As Double? = Nothing, Optional rightFaceClearance As Double? = Nothing) As SupportRackLayoutPlan
        If cap Is Nothing Then Throw New ArgumentNullException(NameOf(cap))
        Return Plan(Nothing, DeepClone(cap), racks, grillage, chain, leftFaceClearance, rightFaceClearance)
    End Function

    Friend Shared Function CreatePlan(cap As NozzlePillar, racks As RackPillar(), grillage As GrillagePillar, chain As SupportRackLayoutChain, Optional leftFaceClearance As Double? = Nothing, Optional rightFaceClearance As Double? = Nothing) As SupportRackLayoutPlan
        If cap Is Nothing Then Throw New ArgumentNullException(NameOf(cap))
        Return Plan(DeepClone(cap), Nothing, racks, grillage, chain, leftFaceClearance, rightFaceClearance)
    End Function

    ''' <summary>
    ''' Exactly one of nozzle and rigel is expected to be non-Nothing, as the two CreatePlan
    ''' overloads ensure.
    ''' </summary>
    Private Shared Function Plan(nozzle As NozzlePillar, rigel As RigelPillar, racks As RackPillar(), grillage As GrillagePillar, chain As SupportRackLayoutChain, left As Double?, right As Double?) As SupportRackLayoutPlan
        If chain Is Nothing Then Throw New ArgumentNullException(NameOf(chain))
        If racks Is Nothing OrElse racks.Length = 0 OrElse racks.Any(Function(r) r Is Nothing) Then Throw New ArgumentException("Сначала рассчитайте хотя бы одну стойку.")
        ' A clearance that is Nothing is skipped. A given one must be finite and at least zero.
        For Each clearance In New Double?() {left, right}
            If clearance.HasValue AndAlso (Not Finite(clearance.Value) OrElse clearance.Value < 0) Then Throw New ArgumentException("Минимальный зазор до грани не может быть отрицательным.")
        Next

        Dim axis = If(rigel IsNot Nothing, rigel._elementBridgePoint, nozzle._elementBridgePoint)
        Dim start = axis.StartAxisPoint.Pos
        Dim delta = axis.EndAxisPoint.Pos - start
        Dim length = delta.Length
        If Not Finite(length) OrElse length <= 0 Then Throw New ArgumentException("Не рассчитана ось ригеля или насадки.")
        ' The tolerance is 1e-6 m, which is 0.001 mm. For example, a 4.5 m chain on a 4.4995 m
        ' axis is rejected with a difference of 0.5 mm.
        If Math.Abs(chain.RequiredSpanM - length) > 0.000001 Then Throw New ArgumentException(String.Format(CultureInfo.CurrentCulture, "Сумма цепочки {0:0.###} мм; длина оси {1:0.###} мм; разница {2:0.###} мм.", chain.RequiredSpanM * 1000, length * 1000, (chain.RequiredSpanM - length) * 1000))
        ' The unit vector along the axis turns any point into a station through a dot product with
        ' (point − start).
        Dim unit = delta / length

        ' The clearances go onto the cloned cap that both layout runs receive.
        If rigel IsNot Nothing Then
            If left.HasValue Then rigel.OffsetLeftRack = left.Value
            If right.HasValue Then rigel.OffsetRightRack = right.Value
        Else
            If left.HasValue Then nozzle.OffsetLeftRack = left.Value
            If right.HasValue Then nozzle.OffsetRightRack = right.Value
        End If

        ' Копии стоек и высоты приводятся к расчётным значениям, а фактические позиции существующих объектов не меняются.
        Dim work(chain.PositionsM.Count - 1) As RackPillar
        ' The original FixedHeight of each copy is saved here and restored after the second run,
        ' while it is forced to True during layout.
        Dim lockedHeights(work.Length - 1) As Boolean
        For i As Integer = 0 To work.Length - 1
            work(i) = DeepClone(If(i < racks.Length, racks(i), racks(0)))
            If Not Finite(work(i).Height) OrElse work(i).Height <= 0 Then Throw New ArgumentException("Сначала рассчитайте высоту стоек.")
            work(i).Number = i + 1
            lockedHeights(i) = work(i).FixedHeight
            work(i).FixedHeight = True
            ' A zero offset makes the first run report each rack's unshifted raw centre.
            work(i).OffsetAxisX = 0
        Next

        ' Сначала получаем сырые позиции выбранных стоек, затем задаем размерные оси и пересчитываем только их фактические зазоры.
        Dim currentGrillage As GrillagePillar = If(grillage Is Nothing, New GrillagePillar(), DeepClone(grillage))
        If RackPillar.CalculateLayoutRacks(nozzle, rigel, currentGrillage, work, False).Count <> work.Length Then Throw New ArgumentException("Не удалось определить исходные позиции всех стоек.")
        For i As Integer = 0 To work.Length - 1
            If work(i).LayoutRawCenter Is Nothing OrElse work(i).LayoutPlacementDirection Is Nothing Then Throw New ArgumentException("Не получена точная позиция стойки №" & (i + 1).ToString())
            Dim relative = work(i).LayoutRawCenter.Value - start
            ' currentS is the raw centre's station along the axis.
            Dim currentS = relative.X * unit.X + relative.Y * unit.Y
            Dim direction = work(i).LayoutPlacementDirection.Value
            ' unitStep is how far one unit of OffsetAxisX moves along the axis, taken from the
            ' placement direction. It must be positive so the offset below has a defined sign and
            ' does not divide by zero.
            Dim unitStep = direction.X * unit.X + direction.Y * unit.Y
            If Not Finite(unitStep) OrElse unitStep <= 0.000001 Then Throw New ArgumentException("Направление расстановки стоек не совпадает с осью ригеля.")
            ' The offset is chosen so that currentS + offset × unitStep equals the chain position.
            ' For example, a chain position of 1.5 with currentS 1.2 gives 0.3 when unitStep is 1,
            ' and 0.6 when unitStep is 0.5.
            work(i).OffsetAxisX = (chain.PositionsM(i) - currentS) / unitStep
        Next
        If RackPillar.CalculateLayoutRacks(nozzle, rigel, currentGrillage, work, True).Count <> work.Length Then Throw New ArgumentException("Не удалось разместить все стойки с заданными зазорами.")

        ' Stations are measured again from the second run's centres. Each must match the chain
        ' within 1e-6 m and be strictly greater than the one before.
        Dim stations(work.Length - 1) As Double
        Dim centers(work.Length - 1) As Vector2D
        For i As Integer = 0 To work.Length - 1
            centers(i) = work(i).LayoutRawCenter.Value
            stations(i) = (centers(i) - start).X * unit.X + (centers(i) - start).Y * unit.Y
            If Not Finite(stations(i)) OrElse Math.Abs(stations(i) - chain.PositionsM(i)) > 0.000001 Then Throw New ArgumentException("Полученные позиции не совпадают с размерной цепочкой.")
            If i > 0 AndAlso stations(i) <= stations(i - 1) Then Throw New ArgumentException("Оси стоек должны следовать по порядку.")
            work(i).FixedHeight = lockedHeights(i)
        Next
        ' The axis length is passed as the span; it equals the chain span within the tolerance
        ' checked above.
        Return New SupportRackLayoutPlan(work, stations, centers, length, left, right)
    End Function

    ''' <summary>
    ''' Returns False for NaN, positive infinity and negative infinity, and True for every other
    ''' value.
    ''' </summary>
    Friend Shared Function Finite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function
End Class
