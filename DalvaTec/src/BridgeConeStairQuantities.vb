' Turns a bridge cone stair's computed geometry into quantity take-offs and renders them as
' semicolon-separated text. Calculate builds one row per flight, ordered by flight index, and one
' per landing. It also copies component rows and sums counts, concrete volume, steel totals and
' rail lengths by member kind. CreateCsv calls Calculate first and then picks one of two layouts:
' a component table when any components exist, otherwise a flight/landing table closed by a totals
' row. Every rail length is the straight distance between a segment's end points, and every number
' is written with the invariant culture.
Option Strict On
Option Explicit On
Option Infer On

''' <summary>
''' Holds only shared functions; the private constructor keeps it from being instantiated.
''' </summary>
Public NotInheritable Class BridgeConeStairQuantities
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Throws ArgumentNullException for a null stair. Flight rows come first and landing rows after
    ''' them, so callers see rows in that fixed order.
    ''' </summary>
    Public Shared Function Calculate(stair As BridgeConeStairGeometryResult) As BridgeConeStairQuantityResult
        If stair Is Nothing Then Throw New ArgumentNullException(NameOf(stair))
        Dim rows As New List(Of BridgeConeStairQuantityRow)
        For Each flight As BridgeConeStairFlightGeometry In stair.Flights.OrderBy(Function(item) item.FlightIndex)
            rows.Add(CreateFlightRow(stair, flight))
        Next
        ' A landing has no index of its own here, so its position in Landings becomes its owner
        ' index and is also the key AddOwnedRails uses to match rail segments.
        For index As Integer = 0 To stair.Landings.Count - 1
            rows.Add(CreateLandingRow(stair, stair.Landings(index), index))
        Next
        Dim componentRows As List(Of BridgeConeStairComponentQuantityRow) = stair.Components _
            .Select(Function(component) New BridgeConeStairComponentQuantityRow With {
                .Id = component.Id,
                .Mark = component.Mark,
                .Role = component.Role,
                .Material = component.Material,
                .SolidCount = component.Solids.Count,
                .Volume = component.Volume,
                .Mass = component.Mass}).ToList()
        ' TreadCount is the sum of each flight's RiserCount, the same value the per-flight rows
        ' report as their tread count.
        Dim result As New BridgeConeStairQuantityResult(rows, componentRows) With {
            .FlightCount = stair.Flights.Count,
            .LandingCount = stair.Landings.Count,
            .TreadCount = stair.Flights.Sum(Function(item) item.RiserCount),
            .InternalRiserCount = stair.Flights.Sum(Function(item) item.InternalRiserCount),
            .LandingTransitionCount = stair.Flights.Sum(Function(item) item.LandingTransitionCount),
            .BodyWedgeCount = stair.BodyWedges.Count,
            .ConcreteVolume = stair.BodyWedges.Sum(Function(item) item.Volume),
            .TerminalDrop = stair.TerminalDrop,
            .RequiresEndConnection = stair.RequiresEndConnection}
        ' Component totals are selected by string equality with the literals Concrete and Steel,
        ' so a component with any other material enters neither total. Concrete components add to
        ' the wedge volume: 2.5 m3 of wedges and 1.2 m3 of concrete components give 3.7.
        If stair.Components.Count > 0 Then
            result.ConcreteVolume += stair.Components.Where(Function(item) item.Material = "Concrete").Sum(Function(item) item.Volume)
            result.ConcreteMass = stair.Components.Where(Function(item) item.Material = "Concrete").Sum(Function(item) item.Mass)
            result.SteelVolume = stair.Components.Where(Function(item) item.Material = "Steel").Sum(Function(item) item.Volume)
            result.SteelMass = stair.Components.Where(Function(item) item.Material = "Steel").Sum(Function(item) item.Mass)
        End If
        ' These stair-wide rail totals walk every segment whatever its owner, so a segment whose
        ' owner matches no row still counts here. Member kinds other than Handrail and Post are
        ' tallied in the Unknown counters.
        For Each rail As BridgeConeStairRailGeometry In stair.RailSegments
            Dim length As Double = SegmentLength(rail)
            Select Case rail.MemberKind
                Case BridgeConeStairRailMemberKind.Handrail
                    result.HandrailSegmentCount += 1
                    result.HandrailLength += length
                Case BridgeConeStairRailMemberKind.Post
                    result.PostCount += 1
                    result.PostLength += length
                Case Else
                    result.UnknownRailSegmentCount += 1
                    result.UnknownRailLength += length
            End Select
        Next
        Return result
    End Function

    ''' <summary>
    ''' Calculate runs before stair is read, so a null stair throws there. When any component row
    ''' exists the method returns the component table alone and skips the flight/landing layout.
    ''' </summary>
    Friend Shared Function CreateCsv(stair As BridgeConeStairGeometryResult) As String
        Dim result As BridgeConeStairQuantityResult = Calculate(stair)
        Dim sb As New System.Text.StringBuilder
        If result.ComponentRows.Count > 0 Then
            sb.AppendLine("Лестница;Идентификатор;Марка;Роль;Материал;Тела;Объём, м3;Масса стали, кг")
            ' The wedge summary row appears only when wedges exist, and its volume is wedge
            ' concrete only. The later concrete total row uses result.ConcreteVolume, which also
            ' includes concrete components.
            If stair.BodyWedges.Count > 0 Then
                sb.AppendLine(String.Join(";", New String() {
                    Csv(stair.Name), String.Empty, String.Empty, "Монолитное тело", "Бетон",
                    stair.BodyWedges.Count.ToString(Globalization.CultureInfo.InvariantCulture),
                    Number(stair.BodyWedges.Sum(Function(item) item.Volume), "0.###############"), String.Empty}))
            End If
            For Each component As BridgeConeStairComponentQuantityRow In result.ComponentRows
                sb.AppendLine(String.Join(";", New String() {
                    Csv(stair.Name), Csv(component.Id), Csv(component.Mark),
                    Csv(BridgeConeStairComponentPresentation.RoleCaption(component.Role)),
                    Csv(BridgeConeStairComponentPresentation.MaterialCaption(component.Material)),
                    component.SolidCount.ToString(Globalization.CultureInfo.InvariantCulture),
                    Number(component.Volume, "0.###############"),
                    BridgeConeStairComponentPresentation.SteelMass(component.Material, component.Mass)}))
            Next
            sb.AppendLine(String.Join(";", New String() {Csv(stair.Name), String.Empty, String.Empty, "Итого бетон", "Бетон",
                String.Empty, Number(result.ConcreteVolume, "0.###############"), String.Empty}))
            sb.AppendLine(String.Join(";", New String() {Csv(stair.Name), String.Empty, String.Empty, "Итого сталь", "Сталь",
                String.Empty, Number(result.SteelVolume, "0.###############"), Number(result.SteelMass, "0.###############")}))
            Return sb.ToString()
        End If
        ' Data rows leave the last four columns empty; only the totals row fills the
        ' end-connection, external drop and unclassified columns.
        sb.AppendLine("Лестница;Тип;Номер;Ширина, м;Проступи;Подъём, м;Проступь, м;Длина в плане, м;Перепад, м;Длина площадки, м;Площадь, м2;Внутренние перепады;Переходы на площадки;Бетон, м3;Поручень, м;Стойки;Стойки, м;Сечение, мм;Требуется внешнее сопряжение;Внешний перепад, м;Неклассифицированные элементы;Неклассифицированная длина, м")
        For Each row As BridgeConeStairQuantityRow In result.Rows
            ' OwnerIndex is zero-based, so it is shown plus one. SectionSize is scaled by 1000 for
            ' the millimetre column with at most three decimals, so 0.0425 prints as 42.5.
            sb.AppendLine(String.Join(";", New String() {
                Csv(stair.Name),
                If(row.OwnerKind = BridgeConeStairQuantityOwnerKind.Flight, "Марш", "Площадка"),
                (row.OwnerIndex + 1).ToString(Globalization.CultureInfo.InvariantCulture),
                Number(row.Width), row.TreadCount.ToString(Globalization.CultureInfo.InvariantCulture),
                Number(row.Rise), Number(row.TreadDepth), Number(row.HorizontalRun), Number(row.VerticalRun), Number(row.Length),
                Number(row.Area), row.InternalRiserCount.ToString(Globalization.CultureInfo.InvariantCulture),
                row.LandingTransitionCount.ToString(Globalization.CultureInfo.InvariantCulture),
                Number(row.ConcreteVolume), Number(row.HandrailLength), row.PostCount.ToString(Globalization.CultureInfo.InvariantCulture),
                Number(row.PostLength), Number(row.SectionSize * 1000R, "0.###"), String.Empty, String.Empty, String.Empty, String.Empty}))
        Next
        ' Width and built length come straight from the stair, not from the rows. The section
        ' column is the largest section over all rail segments, or 0 when there are none.
        sb.AppendLine(String.Join(";", New String() {
            Csv(stair.Name), "Итого", String.Empty, Number(stair.Width), result.TreadCount.ToString(Globalization.CultureInfo.InvariantCulture),
            String.Empty, String.Empty, Number(stair.BuiltLength), String.Empty, String.Empty, String.Empty,
            result.InternalRiserCount.ToString(Globalization.CultureInfo.InvariantCulture),
            result.LandingTransitionCount.ToString(Globalization.CultureInfo.InvariantCulture), Number(result.ConcreteVolume),
            Number(result.HandrailLength), result.PostCount.ToString(Globalization.CultureInfo.InvariantCulture),
            Number(result.PostLength), Number(If(stair.RailSegments.Count = 0, 0R, stair.RailSegments.Max(Function(item) item.SectionSize)) * 1000R, "0.###"),
            If(result.RequiresEndConnection, "да", "нет"), Number(result.TerminalDrop),
            result.UnknownRailSegmentCount.ToString(Globalization.CultureInfo.InvariantCulture), Number(result.UnknownRailLength)}))
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Tread and riser counts and the wedge volume come from the flight itself. Rails are matched
    ''' by flight kind and FlightIndex.
    ''' </summary>
    Private Shared Function CreateFlightRow(stair As BridgeConeStairGeometryResult, flight As BridgeConeStairFlightGeometry) As BridgeConeStairQuantityRow
        Dim row As New BridgeConeStairQuantityRow With {.OwnerKind = BridgeConeStairQuantityOwnerKind.Flight, .OwnerIndex = flight.FlightIndex}
        row.Name = $"Марш {(flight.FlightIndex + 1).ToString(Globalization.CultureInfo.InvariantCulture)}"
        row.TreadCount = flight.RiserCount
        row.InternalRiserCount = flight.InternalRiserCount
        row.LandingTransitionCount = flight.LandingTransitionCount
        row.BodyWedgeCount = flight.BodyWedges.Count
        row.ConcreteVolume = flight.BodyWedges.Sum(Function(item) item.Volume)
        row.Width = stair.Width
        row.Rise = flight.Rise
        row.TreadDepth = flight.TreadDepth
        ' Horizontal run is the difference of the two distances: a flight from 3.0 to 7.5 gives
        ' 4.5.
        row.HorizontalRun = flight.EndDistance - flight.StartDistance
        ' The first profile point's Z minus the last point's Z, so the value is positive when the
        ' walking profile descends. A profile with fewer than two points yields 0.
        row.VerticalRun = If(flight.WalkingProfile.Count < 2, 0R, flight.WalkingProfile(0).Z - flight.WalkingProfile(flight.WalkingProfile.Count - 1).Z)
        AddOwnedRails(row, stair.RailSegments, BridgeConeStairRailOwnerKind.Flight, flight.FlightIndex)
        Return row
    End Function

    ''' <summary>
    ''' Landings carry no tread or run values. Area is length times width, so 1.5 by 2.0 gives 3.0.
    ''' </summary>
    Private Shared Function CreateLandingRow(stair As BridgeConeStairGeometryResult, landing As BridgeConeStairLandingGeometry, index As Integer) As BridgeConeStairQuantityRow
        Dim row As New BridgeConeStairQuantityRow With {.OwnerKind = BridgeConeStairQuantityOwnerKind.Landing, .OwnerIndex = index}
        row.Name = $"Площадка {(index + 1).ToString(Globalization.CultureInfo.InvariantCulture)}"
        row.BodyWedgeCount = landing.BodyWedges.Count
        row.ConcreteVolume = landing.BodyWedges.Sum(Function(item) item.Volume)
        row.Width = landing.Width
        row.Length = landing.Length
        row.Area = landing.Length * landing.Width
        AddOwnedRails(row, stair.RailSegments, BridgeConeStairRailOwnerKind.Landing, index)
        Return row
    End Function

    ''' <summary>
    ''' Only segments whose owner kind and index both match are added. SectionSize takes the maximum
    ''' over every matched segment, including those that are neither handrail nor post, even though
    ''' such segments add no length or count here.
    ''' </summary>
    Private Shared Sub AddOwnedRails(row As BridgeConeStairQuantityRow, rails As IEnumerable(Of BridgeConeStairRailGeometry), ownerKind As BridgeConeStairRailOwnerKind, ownerIndex As Integer)
        For Each rail As BridgeConeStairRailGeometry In rails.Where(Function(item) item.OwnerKind = ownerKind AndAlso item.OwnerIndex = ownerIndex)
            Dim length As Double = SegmentLength(rail)
            If rail.MemberKind = BridgeConeStairRailMemberKind.Handrail Then
                row.HandrailSegmentCount += 1 : row.HandrailLength += length
            ElseIf rail.MemberKind = BridgeConeStairRailMemberKind.Post Then
                row.PostCount += 1 : row.PostLength += length
            End If
            row.SectionSize = Math.Max(row.SectionSize, rail.SectionSize)
        Next
    End Sub

    ''' <summary>
    ''' Measures the straight chord between the first and last points in three dimensions: from
    ''' (0,0,0) to (3,0,4) gives 5. Any curvature between the end points is not measured.
    ''' </summary>
    Private Shared Function SegmentLength(rail As BridgeConeStairRailGeometry) As Double
        Dim dx As Double = rail.Last.X - rail.First.X
        Dim dy As Double = rail.Last.Y - rail.First.Y
        Dim dz As Double = rail.Last.Z - rail.First.Z
        Return Math.Sqrt(dx * dx + dy * dy + dz * dz)
    End Function

    ''' <summary>
    ''' The invariant culture always writes a dot as the decimal separator, whatever the machine's
    ''' locale. The default format keeps up to 15 fractional digits and drops trailing zeros, so
    ''' 2.50 prints as 2.5.
    ''' </summary>
    Private Shared Function Number(value As Double, Optional format As String = "0.###############") As String
        Return value.ToString(format, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Null becomes empty text. Text is quoted only when it holds the separator, a quote, CR or LF,
    ''' and inner quotes are doubled, so a"b becomes "a""b".
    ''' </summary>
    Private Shared Function Csv(value As String) As String
        Dim text As String = If(value, String.Empty)
        If text.IndexOfAny(New Char() {";"c, ControlChars.Quote, ControlChars.Cr, ControlChars.Lf}) < 0 Then Return text
        Return $"""{text.Replace("""", New String(""""c, 2))}"""
    End Function
End Class
