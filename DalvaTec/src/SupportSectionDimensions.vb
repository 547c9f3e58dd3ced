' Derives dimension annotations for a support cross-section: rack axis lines, clear openings
' between neighbouring racks, and offsets from the outermost racks to the cap and grillage edges.
' Each dimension comes from scan-line sampling. Intervals cuts one element's outline with a
' horizontal or vertical line and returns the covered stretches. Outlines whose vertices have odd
' degree are first rebuilt into closed boundaries by ClosedCycles, which polygonizes them and
' caches the result in shared state. Build groups segments by owner and rack number, finds each
' rack's contacts with cap and grillage, and then measures between consecutive racks in station
' order.
Option Explicit On
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.Operation.Polygonize
Imports NetTopologySuite.Operation.Union
Friend NotInheritable Class SupportSectionDimensions
    Public Sub New()
    End Sub
    Private Const Tolerance As Double = 0.000001
    ''' <summary>
    ''' Shared across all calls and threads, so every access is under SyncLock. Keys are the sorted
    ''' edge serialization, so the same edge set in any order hits the same entry.
    ''' </summary>
    Private Shared ReadOnly cycleCache As New Dictionary(Of String, Double()())(StringComparer.Ordinal)
    ''' <summary>
    ''' Samples one element at elevation elevationM and returns covered X ranges. A Nothing segment
    ''' sequence yields an empty result.
    ''' </summary>
    Friend Shared Function HorizontalIntervals(segments As IEnumerable(Of SupportSectionSegment), bindingId As String, elevationM As Double) As IReadOnlyList(Of SupportSectionInterval)
        Return Intervals((If(segments, Enumerable.Empty(Of SupportSectionSegment))).Where(Function(e As SupportSectionSegment) e.BindingId = bindingId), elevationM, False)
    End Function
    ''' <summary>
    ''' When vertical is False, points are (X, Z) and the scan line is Z = level, giving X ranges.
    ''' When True, points are swapped to (Z, X), so level is an X station and the ranges run along
    ''' Z.
    ''' </summary>
    Private Shared Function Intervals(edges As IEnumerable(Of SupportSectionSegment), level As Double, vertical As Boolean) As IReadOnlyList(Of SupportSectionInterval)
        ' unique drops repeated edges regardless of direction; vertexDegree counts distinct edges
        ' per snapped vertex to tell whether the outline is a set of closed loops.
        Dim unique As New Dictionary(Of String, Double())(StringComparer.Ordinal), vertexDegree As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        For Each edge In edges
            Dim a As Double() = New Double() {If(vertical, edge.Z1, edge.X1), If(vertical, edge.X1, edge.Z1)}, b As Double() = New Double() {If(vertical, edge.Z2, edge.X2), If(vertical, edge.X2, edge.Z2)}
            ' Near-zero-length edges are ignored so they neither add a vertex degree nor produce a
            ' spurious crossing.
            If Math.Abs(a(0) - b(0)) + Math.Abs(a(1) - b(1)) <= 0.0000001 Then Continue For
            ' The key orders the two endpoint keys, so A→B and B→A collapse to one entry.
            Dim ka = PointKey(a(0), a(1)), kb = PointKey(b(0), b(1)), edgeKey = If(StringComparer.Ordinal.Compare(ka, kb) <= 0, ka & ";" & kb, kb & ";" & ka)
            If Not unique.ContainsKey(edgeKey) Then
                unique.Add(edgeKey, New Double() {a(0), a(1), b(0), b(1)})
                If Not vertexDegree.ContainsKey(ka) Then vertexDegree(ka) = 0
                If Not vertexDegree.ContainsKey(kb) Then vertexDegree(kb) = 0
                vertexDegree(ka) += 1 : vertexDegree(kb) += 1
            End If
        Next
        If vertexDegree.Count = 0 Then Return Array.Empty(Of SupportSectionInterval)()
        Dim cycles As IEnumerable(Of Double()) = unique.Values
        ' In a closed loop every vertex has even degree. An odd degree means dangling or
        ' overlapping edges, so the crossing-parity count below would be unreliable without
        ' rebuilding the boundary first.
        If vertexDegree.Values.Any(Function(n As Integer) n Mod 2 <> 0) Then cycles = ClosedCycles(unique.Values)
        Dim hits As New List(Of Double), direct As New List(Of SupportSectionInterval)
        For Each edge In cycles
            ' Endpoints within Tolerance of the line are snapped onto it, so near-touching
            ' vertices are classified consistently.
            Dim y1 As Double = If(Math.Abs(edge(1) - level) <= Tolerance, level, edge(1)), y2 As Double = If(Math.Abs(edge(3) - level) <= Tolerance, level, edge(3))
            If y1 = y2 Then
                ' An edge lying on the scan line contributes its own span directly, because it
                ' yields no crossing. For a 0..2 by 0..1 square sampled at 0, the bottom edge
                ' gives [0,2].
                If y1 = level AndAlso Math.Abs(edge(2) - edge(0)) > Tolerance Then direct.Add(New SupportSectionInterval(Math.Min(edge(0), edge(2)), Math.Max(edge(0), edge(2))))
            ElseIf (y1 <= level AndAlso level < y2) OrElse (y2 <= level AndAlso level < y1) Then
                ' Linear interpolation of the crossing. For the edge (0,0)-(2,1) at level 0.5,
                ' this gives 0 + 2 × 0.5 / 1 = 1.
                hits.Add(edge(0) + (edge(2) - edge(0)) * (level - y1) / (y2 - y1))
            End If
        Next
        hits.Sort()
        Dim odd As New List(Of Double), i As Integer = 0
        While i < hits.Count
            ' Crossings within Tolerance are grouped. An even-sized group, such as two coincident
            ' boundaries, cancels out; an odd one keeps a single crossing.
            Dim j As Integer = i + 1 : While j < hits.Count AndAlso Math.Abs(hits(j) - hits(i)) <= Tolerance : j += 1 : End While
            If (j - i) Mod 2 = 1 Then odd.Add(hits(i))
            i = j
        End While
        ' An odd number of crossings cannot be paired into inside/outside spans, so the sample is
        ' discarded entirely.
        If odd.Count Mod 2 <> 0 Then Return Array.Empty(Of SupportSectionInterval)()
        ' Consecutive crossings pair up as entry and exit. For the 0..2 square at 0.5, the
        ' crossings [0,2] give a single interval 0..2.
        For index = 0 To odd.Count - 2 Step 2
            If odd(index + 1) - odd(index) > Tolerance Then direct.Add(New SupportSectionInterval(odd(index), odd(index + 1)))
        Next
        Return Union(direct)
    End Function
    ''' <summary>
    ''' Turns an arbitrary edge soup into the boundary segments of its filled regions. Each segment
    ''' is returned as {x1, y1, x2, y2}.
    ''' </summary>
    Private Shared Function ClosedCycles(edges As IEnumerable(Of Double())) As Double()()
        Dim data As Double()() = edges.ToArray()
        ' Both this limit and the polygon limit below bound the cost of polygonizing and of the
        ' quadratic depth test.
        If data.Length > 1024 Then Throw New InvalidOperationException("Слишком сложный контур для размеров граней (более 1024 рёбер).")
        ' "R" with the invariant culture gives a round-trippable, culture-independent text.
        ' Ordinal sorting makes the key independent of edge order.
        Dim dataKey = String.Join(";", data.Select(Function(v As Double()) String.Join(",", v.Select(Function(x As Double) x.ToString("R", CultureInfo.InvariantCulture)))).OrderBy(Function(v) v, StringComparer.Ordinal))
        Dim cachedCycles As Double()() = Nothing
        SyncLock cycleCache
            If cycleCache.TryGetValue(dataKey, cachedCycles) Then Return cachedCycles
        End SyncLock
        ' A scale of 1e6 snaps coordinates to a 1e-6 grid, matching Tolerance, so nearly equal
        ' endpoints coincide before noding.
        Dim factory As New GeometryFactory(New PrecisionModel(1000000.0)), lines As New List(Of Geometry)()
        For Each edge In data
            Dim a As New Coordinate(edge(0), edge(1)), b As New Coordinate(edge(2), edge(3)) : factory.PrecisionModel.MakePrecise(a) : factory.PrecisionModel.MakePrecise(b)
            If Not a.Equals2D(b) Then lines.Add(factory.CreateLineString(New Coordinate() {a, b}))
        Next
        ' Unioning the lines nodes them at every intersection. The polygonizer needs noded input
        ' to find the enclosed faces.
        Dim polygonizer As New Polygonizer() : polygonizer.Add(UnaryUnionOp.Union(lines))
        Dim polygons As Polygon() = polygonizer.GetPolygons().Cast(Of Polygon)().ToArray()
        If polygons.Length > 128 Then Throw New InvalidOperationException("Слишком много замкнутых областей для размеров граней.")
        ' Shell-only copies fill each face's holes, so Covers tests whether a face lies anywhere
        ' inside another face's outline.
        Dim polygonCopies As Polygon() = polygons.Select(Function(p As Polygon) factory.CreatePolygon(p.ExteriorRing.Coordinates)).ToArray()
        Dim selected As New List(Of Geometry)()
        For index = 0 To polygons.Length - 1
            Dim depth As Integer = 0
            For other = 0 To polygons.Length - 1
                ' depth counts the larger shells that enclose this face's interior point, which
                ' tells whether the face is nested an odd or even number of times.
                If other <> index AndAlso polygonCopies(other).Area > polygonCopies(index).Area AndAlso polygonCopies(other).Covers(polygons(index).InteriorPoint) Then depth += 1
            Next
            'Odd polygonization depth means a hole and even depth means an outer ring.
            If depth Mod 2 = 0 Then selected.Add(polygons(index))
        Next
        Dim normalized As New List(Of Double())()
        If selected.Count > 0 Then
            ' The union merges adjacent kept faces, and its Boundary gives the outer and inner
            ' rings as line parts.
            Dim boundary = UnaryUnionOp.Union(selected).Boundary
            For part = 0 To boundary.NumGeometries - 1
                Dim coords = boundary.GetGeometryN(part).Coordinates
                ' Each ring's coordinate sequence is split into consecutive two-point segments.
                For index = 1 To coords.Length - 1 : normalized.Add(New Double() {coords(index - 1).X, coords(index - 1).Y, coords(index).X, coords(index).Y}) : Next
            Next
        End If
        Dim result As Double()() = normalized.ToArray()
        SyncLock cycleCache
            ' The whole cache is dropped once it reaches 64 entries, which bounds memory without
            ' per-entry bookkeeping.
            If cycleCache.Count >= 64 Then cycleCache.Clear()
            cycleCache(dataKey) = result
        End SyncLock
        Return result
    End Function
    ''' <summary>
    ''' Rounds to units of Tolerance; for example x = 1.2345674 becomes 1234567. Points closer than
    ''' that share a key.
    ''' </summary>
    Private Shared Function PointKey(x As Double, z As Double) As String
        Return (Math.Round(x / Tolerance)).ToString("0", CultureInfo.InvariantCulture) & "," & (Math.Round(z / Tolerance)).ToString("0", CultureInfo.InvariantCulture)
    End Function
    ''' <summary>
    ''' Sorts by start and merges intervals that overlap or are separated by at most Tolerance. For
    ''' example, [0,1] and [1.0000005,2] become [0,2].
    ''' </summary>
    Private Shared Function Union(values As IEnumerable(Of SupportSectionInterval)) As IReadOnlyList(Of SupportSectionInterval)
        Dim result As New List(Of SupportSectionInterval)()
        For Each current In values.OrderBy(Function(v As SupportSectionInterval) v.MinimumM)
            If result.Count = 0 OrElse current.MinimumM > result.Last().MaximumM + Tolerance Then
                result.Add(current)
            Else
                result(result.Count - 1) = New SupportSectionInterval(result.Last().MinimumM, Math.Max(result.Last().MaximumM, current.MaximumM))
            End If
        Next
        Return result.AsReadOnly()
    End Function
    ''' <summary>
    ''' Each BindingId is sampled separately, so different elements' outlines never combine into
    ''' false crossing pairs. Only the resulting ranges are merged.
    ''' </summary>
    Private Shared Function Material(edges As IEnumerable(Of SupportSectionSegment), level As Double, Optional vertical As Boolean = False) As IReadOnlyList(Of SupportSectionInterval)
        Return Union(edges.GroupBy(Function(e As SupportSectionSegment) e.BindingId).SelectMany(Function(group As IGrouping(Of String, SupportSectionSegment)) Intervals(group, level, vertical)))
    End Function
    ''' <summary>
    ''' Per-rack working state. FreeBottom/FreeTop begin as the rack's own Z extent and are trimmed
    ''' to the grillage top and cap bottom when contacts exist. CapContact and GrillageContact stay
    ''' Nothing when no contact is found.
    ''' </summary>
    Private NotInheritable Class RackCut : Friend Station As SupportSectionRackStation : Friend Owner As Integer : Friend Edges, Cap, Grillage As SupportSectionSegment() : Friend FreeBottom, FreeTop As Double : Friend CapContact, GrillageContact As Double? : End Class
    ''' <summary>
    ''' Nothing or not-ready input returns empty annotations rather than failing. Problems found
    ''' during measurement are reported as diagnostics strings, not exceptions.
    ''' </summary>
    Friend Shared Function Build(cut As SupportSectionResult, racks As IReadOnlyList(Of SupportSectionRackStation), metadata As IReadOnlyDictionary(Of String, SupportFrontElementMetadata), referenceCuts As IReadOnlyDictionary(Of Integer, SupportSectionEndReference)) As SupportSectionAnnotations
        Dim axes As New List(Of SupportSectionAxis), measures As New List(Of SupportSectionMeasure), diagnostics As New List(Of String)()
        If cut Is Nothing OrElse Not cut.IsReady OrElse racks Is Nothing OrElse racks.Count = 0 OrElse metadata Is Nothing Then Return New SupportSectionAnnotations(axes, measures, diagnostics)
        ' Keeps roles "rack-<digits>" optionally followed by "-suffix". ToDictionary throws if two
        ' such metadata entries share a BindingId.
        Dim rackMeta As Dictionary(Of String, SupportFrontElementMetadata) = metadata.Values.Where(Function(m As SupportFrontElementMetadata) Regex.IsMatch(m.Role, "^rack-[0-9]+(?:-|$)")).ToDictionary(Function(m As SupportFrontElementMetadata) m.BindingId, Function(m As SupportFrontElementMetadata) m)
        Dim byRack As New Dictionary(Of Tuple(Of Integer, Integer), List(Of SupportSectionSegment))()
        For Each e As SupportSectionSegment In cut.Segments
            Dim m As SupportFrontElementMetadata = Nothing, key As Tuple(Of Integer, Integer)
            ' A segment is kept only if its own Owner matches the rack metadata's owner.
            If rackMeta.TryGetValue(e.BindingId, m) AndAlso e.Owner = m.Owner Then
                key = Tuple.Create(m.Owner, RackNumber(m.Role))
                If Not byRack.ContainsKey(key) Then byRack(key) = New List(Of SupportSectionSegment)()
                byRack(key).Add(e)
            End If
        Next
        For Each owner In byRack.Keys.Select(Function(k) k.Item1).Distinct().OrderBy(Function(n) n)
            Dim twin As New List(Of RackCut)
            For Each rack In racks.OrderBy(Function(r) r.StationM)
                Dim owned As List(Of SupportSectionSegment) = Nothing
                If byRack.TryGetValue(Tuple.Create(owner, rack.Number), owned) Then
                    ' The rack's vertical extent comes from the lowest and highest segment
                    ' endpoints.
                    Dim own = owned.ToArray(), freeBottom = own.Min(Function(e As SupportSectionSegment) Math.Min(e.Z1, e.Z2)), freeTop = own.Max(Function(e As SupportSectionSegment) Math.Max(e.Z1, e.Z2))
                    Dim ref As SupportSectionEndReference = Nothing : If referenceCuts IsNot Nothing Then referenceCuts.TryGetValue(rack.Number, ref)
                    ' Cap and grillage come from the reference cut for this rack number and are
                    ' filtered to the same owner.
                    Dim cap = If(ref Is Nothing, Array.Empty(Of SupportSectionSegment)(), SemanticEdges(ref.CapSegments, metadata, owner, True)), grillage = If(ref Is Nothing, Array.Empty(Of SupportSectionSegment)(), SemanticEdges(ref.GrillageSegments, metadata, owner, False))
                    Dim entry As New RackCut() With {.Station = rack, .Owner = owner, .Edges = own, .Cap = cap, .Grillage = grillage, .FreeBottom = freeBottom, .FreeTop = freeTop}
                    ' Vertical sampling at the rack's station X gives the Z ranges that cap and
                    ' grillage occupy on the rack axis.
                    Dim capIntervals = Material(cap, rack.StationM, True), grillageIntervals = Material(grillage, rack.StationM, True)
                    ' The cap contact is the cap range whose bottom lies within the rack's height,
                    ' choosing the one nearest the rack top. The grillage rule below mirrors this
                    ' using the grillage top and the rack bottom.
                    Dim capContact = capIntervals.Where(Function(v As SupportSectionInterval) v.MinimumM >= freeBottom - Tolerance AndAlso v.MinimumM <= freeTop + Tolerance).OrderBy(Function(v As SupportSectionInterval) Math.Abs(freeTop - v.MinimumM)).FirstOrDefault()
                    Dim grillageContact = grillageIntervals.Where(Function(v As SupportSectionInterval) v.MaximumM >= freeBottom - Tolerance AndAlso v.MaximumM <= freeTop + Tolerance).OrderBy(Function(v As SupportSectionInterval) Math.Abs(freeBottom - v.MaximumM)).FirstOrDefault()
                    If capContact IsNot Nothing Then entry.CapContact = capContact.MinimumM : entry.FreeTop = capContact.MinimumM
                    If grillageContact IsNot Nothing Then entry.GrillageContact = grillageContact.MaximumM : entry.FreeBottom = grillageContact.MaximumM
                    ' The axis line extends through the whole contacting cap and grillage ranges,
                    ' not only the rack's own height.
                    Dim axisBottom As Double = If(grillageContact Is Nothing, freeBottom, Math.Min(freeBottom, grillageContact.MinimumM)), axisTop As Double = If(capContact Is Nothing, freeTop, Math.Max(freeTop, capContact.MaximumM))
                    axes.Add(New SupportSectionAxis(rack, axisBottom, axisTop, owner)) : twin.Add(entry)
                End If
            Next
            'A free opening between neighbouring rack faces is rejected when a rigel
            'or grillage crosses it at the measured level.
            If twin.Count > 0 Then
                ' The common free band is the highest bottom and lowest top across all racks of
                ' this owner. For racks free over 0..5 and 1..4, the band is 1..4.
                Dim bottom As Double = twin.Max(Function(r As RackCut) r.FreeBottom), top As Double = twin.Min(Function(r As RackCut) r.FreeTop)
                For index = 1 To twin.Count - 1
                    Dim levelM, leftFaceM, rightFaceM As Double, left = twin(index - 1), right = twin(index)
                    ' If the racks share no common band, each pair falls back to its own overlap.
                    Dim low As Double = If(top - bottom > Tolerance, bottom, Math.Max(left.FreeBottom, right.FreeBottom)), high As Double = If(top - bottom > Tolerance, top, Math.Min(left.FreeTop, right.FreeTop))
                    If high - low <= Tolerance Then diagnostics.Add("Нет общей свободной высоты между стойками №" & left.Station.Number & " и №" & right.Station.Number & ".") : Continue For
                    ' The band midpoint is the measuring level. In the 1..4 example it is 2.5.
                    levelM = (high + low) / 2.0
                    Dim leftValues = Material(left.Edges, levelM), rightValues = Material(right.Edges, levelM)
                    If leftValues.Count = 0 OrElse rightValues.Count = 0 Then diagnostics.Add("Не определены грани стоек №" & left.Station.Number & "/" & right.Station.Number & " на выбранной отметке.") : Continue For
                    ' The opening runs from the right face of the left rack to the left face of
                    ' the right rack.
                    leftFaceM = leftValues.Last().MaximumM : rightFaceM = rightValues.First().MinimumM
                    ' Cap or grillage material from either rack that overlaps the opening by more
                    ' than Tolerance at this level invalidates the measurement.
                    If {left, right}.Any(Function(r As RackCut) Material(r.Cap.Concat(r.Grillage), levelM).Any(Function(v As SupportSectionInterval) Math.Min(v.MaximumM, rightFaceM) - Math.Max(v.MinimumM, leftFaceM) > Tolerance)) Then diagnostics.Add("Просвет №" & left.Station.Number & "/" & right.Station.Number & " пересекает ригель или ростверк.") : Continue For
                    measures.Add(New SupportSectionMeasure(SupportSectionMeasureKind.BetweenFaces, owner, left.Station.Number, right.Station.Number, levelM, leftFaceM, rightFaceM))
                    ' Overlapping faces still record the measure, with its negative span, and add
                    ' a warning.
                    If rightFaceM < leftFaceM - Tolerance Then diagnostics.Add("Пересечение граней стоек №" & left.Station.Number & " и №" & right.Station.Number & ".")
                Next
                ' CapToFaceLeft/Right и GrillageToFaceLeft/Right всегда отсчитываются от
                ' соответствующей крайней грани стойки.
                AddEnd(twin.First(), True, True, measures, diagnostics) : AddEnd(twin.Last(), False, True, measures, diagnostics) : AddEnd(twin.First(), True, False, measures, diagnostics) : AddEnd(twin.Last(), False, False, measures, diagnostics)
                AddCapAxisEnd(twin.First(), True, measures) : AddCapAxisEnd(twin.Last(), False, measures)
            End If
        Next
        Return New SupportSectionAnnotations(axes, measures, diagnostics)
    End Function
    Private Shared Function RackNumber(role As String) As Integer
        ' The text after "rack-" up to the next dash is parsed. A number that does not fit an
        ' Integer leaves 0.
        Dim number As Integer = 0 : Integer.TryParse(role.Substring(5).Split("-"c)(0), number) : Return number
    End Function
    ''' <summary>
    ''' cap = True keeps "rigel" and "nozzle" roles, and False keeps "grillage". Segments of other
    ''' owners or without metadata are dropped.
    ''' </summary>
    Private Shared Function SemanticEdges(edges As IEnumerable(Of SupportSectionSegment), metadata As IReadOnlyDictionary(Of String, SupportFrontElementMetadata), owner As Integer, cap As Boolean) As SupportSectionSegment()
        Return edges.Where(Function(e As SupportSectionSegment)
                               Dim meta As SupportFrontElementMetadata = Nothing
                               If e.Owner <> owner OrElse Not metadata.TryGetValue(e.BindingId, meta) Then Return False
                               Return If(cap, meta.Role = "rigel" OrElse meta.Role = "nozzle", meta.Role = "grillage")
                           End Function).ToArray()
    End Function
    Private Shared Sub AddCapAxisEnd(rack As RackCut, left As Boolean, measures As List(Of SupportSectionMeasure))
        If rack.Cap.Length = 0 Then Return
        ' ClosedCycles is applied unconditionally here, so the cap is always reduced to its filled
        ' boundary before its extreme points are taken.
        Dim capCycles = ClosedCycles(rack.Cap.Select(Function(e As SupportSectionSegment) New Double() {e.X1, e.Z1, e.X2, e.Z2}))
        If capCycles.Length = 0 Then Return
        Dim capPoints = capCycles.SelectMany(Function(e As Double()) New SupportPreviewPoint() {New SupportPreviewPoint(e(0), e(1)), New SupportPreviewPoint(e(2), e(3))}).ToArray()
        ' The station is the extreme cap X on the requested side. The level is the highest
        ' boundary point at that X, which places the dimension at the top corner.
        Dim station = If(left, capPoints.Min(Function(p As SupportPreviewPoint) p.X), capPoints.Max(Function(p As SupportPreviewPoint) p.X))
        Dim level = capPoints.Where(Function(p As SupportPreviewPoint) Math.Abs(p.X - station) <= Tolerance).Max(Function(p As SupportPreviewPoint) p.Y)
        ' The measure spans from the cap's extreme X to the rack's station, ordered left to right.
        measures.Add(New SupportSectionMeasure(If(left, SupportSectionMeasureKind.CapAxisLeft, SupportSectionMeasureKind.CapAxisRight), rack.Owner, rack.Station.Number, Nothing, level, If(left, station, rack.Station.StationM), If(left, rack.Station.StationM, station)))
    End Sub
    Private Shared Sub AddEnd(rack As RackCut, left As Boolean, cap As Boolean, measures As List(Of SupportSectionMeasure), diagnostics As List(Of String))
        ' A rack with no contact on the requested side gets a diagnostic instead of a measure.
        Dim level As Double? = If(cap, rack.CapContact, rack.GrillageContact), target = If(cap, "ригеля/насадки", "ростверка") : If level Is Nothing Then diagnostics.Add("Не определено примыкание стойки №" & rack.Station.Number & " к грани " & target & ".") : Return
        ' Horizontal sampling happens exactly at the contact elevation. A cap bottom or grillage
        ' top lying on that line still yields its span through the on-line edge rule in Intervals.
        Dim t = Material(If(cap, rack.Cap, rack.Grillage), level.Value), rackValues = Material(rack.Edges, level.Value)
        If t.Count = 0 OrElse rackValues.Count = 0 Then diagnostics.Add("Не определён отступ стойки №" & rack.Station.Number & " до " & target & ".") : Return
        ' On the left, the span runs from the outermost left cap/grillage edge to the rack's left
        ' face. On the right, it runs from the rack's right face to the outermost right edge.
        Dim first = If(left, t.First().MinimumM, rackValues.Last().MaximumM), last = If(left, rackValues.First().MinimumM, t.Last().MaximumM), kind = If(cap, If(left, SupportSectionMeasureKind.CapLeft, SupportSectionMeasureKind.CapRight), If(left, SupportSectionMeasureKind.GrillageLeft, SupportSectionMeasureKind.GrillageRight))
        ' A negative offset is still recorded as a measure, with a diagnostic added alongside it.
        measures.Add(New SupportSectionMeasure(kind, rack.Owner, rack.Station.Number, Nothing, level.Value, first, last)) : If last < first - Tolerance Then diagnostics.Add("Отрицательный отступ стойки №" & rack.Station.Number & " до " & target & ".")
    End Sub
End Class
