' Builds the line where an edge console meets the top of a beam as a list of knots ordered by
' station along the structure axis, together with the outward horizontal normal and a SHA-256
' fingerprint of the inputs. A standard beam supplies a four-vertex top contour whose outer
' longitudinal edge is picked directly. A triangle mesh is flattened by FromTopMeshCore into an
' edge list that FromEdges scans section by section. Both paths turn the axis to agree with the
' travel direction, flip the normal for the right side, and measure station along the axis and
' offset along the normal, ignoring Z for both.
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json
Imports Topomatic.Cad.Foundation

''' <summary>
''' Точное построение примыкания консоли к верхней поверхности балки.
''' </summary>
Friend NotInheritable Class BridgeEdgeConsoleSourceGeometry

    ''' <summary>
    ''' Формирует примыкание к готовой единой верхней линии стандартной балки.
    ''' </summary>
    Friend Shared Function FromStandardTopContour(
            axisStart As Vector3D,
            axisEnd As Vector3D,
            topContour As IEnumerable(Of Vector3D),
            side As BridgeEdgeConsoleSide,
            travelDirection As Vector2D) As BridgeEdgeConsoleAttachment

        Dim top = topContour.ToList()
        ' A closed ring that repeats its first vertex at the end, giving five points, is trimmed
        ' back to the four real corners.
        If top.Count > 1 AndAlso (top(0) - top.Last()).Length < 0.00000001 Then top.RemoveAt(top.Count - 1)
        If top.Count <> 4 Then Throw New ArgumentException("Верх стандартной балки должен иметь четыре вершины.")
        ' Enum.IsDefined rejects integers cast to the enum that have no named member.
        If Not [Enum].IsDefined(GetType(BridgeEdgeConsoleSide), side) Then Throw New ArgumentException("Неизвестная сторона.")

        Dim axisVector = axisEnd.Pos - axisStart.Pos
        BridgeEdgeConsoleGeometry.Positive(axisVector.Length, "Длина оси")
        BridgeEdgeConsoleGeometry.Positive(travelDirection.Length, "Направление движения")
        axisVector = axisVector / axisVector.Length
        ' Unit axis dotted with travel, divided by the travel length, gives the cosine between
        ' them; magnitudes below 0.1 (angles beyond about 84°) are rejected as ambiguous.
        Dim forwardSign = (axisVector.X * travelDirection.X + axisVector.Y * travelDirection.Y) / travelDirection.Length
        If Math.Abs(forwardSign) < 0.1 Then Throw New ArgumentException("Направление пролёта противоречит направлению оси сооружения.")
        ' When travel points backward, the endpoints swap and the axis reverses so stations grow
        ' along travel; the swapped start becomes the origin and is what gets hashed.
        If forwardSign < 0 Then
            Dim swap = axisStart
            axisStart = axisEnd
            axisEnd = swap
            axisVector = axisVector * -1.0
        End If
        ' The axis rotated +90° serves the left side and is negated for the right: axis (1,0)
        ' gives (0,1) on the left and (0,-1) on the right.
        Dim horizontalNormal = New Vector2D(-axisVector.Y, axisVector.X)
        If side = BridgeEdgeConsoleSide.Right Then horizontalNormal = horizontalNormal * -1.0
        Dim origin = axisStart
        Dim crossStation = Function(v As Vector3D) (v.X - origin.X) * axisVector.X + (v.Y - origin.Y) * axisVector.Y
        ' The "elevation" here is the horizontal offset along the side normal, so a larger value
        ' lies further toward the console side.
        Dim elevation = Function(v As Vector3D) (v.X - origin.X) * horizontalNormal.X + (v.Y - origin.Y) * horizontalNormal.Y

        ' Opposite sides form two pairs: pair 0 is edges 0-1 and 2-3, pair 1 is 1-2 and 3-0. Each
        ' pair scores the summed lateral change per unit station, so sides running along the axis
        ' score low. For corners (0,0),(10,0),(10,2),(0,2) with the axis along X, pair 0 scores 0
        ' and pair 1 scores infinity because its station change is zero.
        Dim pairScores As New List(Of Double)()
        For i = 0 To 1
            Dim score = 0.0
            For Each c In {i, i + 2}
                Dim ia = c, ib = (c + 1) Mod 4
                Dim deltaCross = Math.Abs(crossStation(top(ib)) - crossStation(top(ia)))
                score += If(deltaCross <= 0.00000001, Double.PositiveInfinity, Math.Abs(elevation(top(ib)) - elevation(top(ia))) / deltaCross)
            Next
            pairScores.Add(score)
        Next
        ' Fails when both pairs contain a side square to the axis or when the scores tie.
        If Double.IsInfinity(pairScores.Min()) OrElse Math.Abs(pairScores(0) - pairScores(1)) < 0.00000001 Then
            Throw New ArgumentException("Продольные грани стандартной балки не определены однозначно.")
        End If
        Dim pair = If(pairScores(0) < pairScores(1), 0, 1)
        Dim edgeA = {top(pair), top((pair + 1) Mod 4)}
        Dim edgeB = {top((pair + 2) Mod 4), top((pair + 3) Mod 4)}
        ' Of the two longitudinal sides, the one with the larger mean offset is the outer one;
        ' sorting by station puts its lower-station vertex first.
        Dim edge = If(edgeA.Average(elevation) > edgeB.Average(elevation), edgeA, edgeB).OrderBy(crossStation).ToArray()
        If crossStation(edge(1)) - crossStation(edge(0)) <= 0.00000001 Then Throw New ArgumentException("Продольная грань балки имеет нулевую длину.")

        For Each p In top
            BridgeEdgeConsoleGeometry.Finite(p.X, "Верх балки")
            BridgeEdgeConsoleGeometry.Finite(p.Y, "Верх балки")
            BridgeEdgeConsoleGeometry.Finite(p.Z, "Верх балки")
        Next

        ' Each knot keeps the actual 3D vertex, so Z comes from the contour.
        Dim roots = {
            New BridgeEdgeConsoleRootKnot(crossStation(edge(0)), edge(0)),
            New BridgeEdgeConsoleRootKnot(crossStation(edge(1)), edge(1))
        }
        Return New BridgeEdgeConsoleAttachment(roots, horizontalNormal, side,
            Hash(JsonConvert.SerializeObject(New With {Key .Start = axisStart, Key .Finish = axisEnd, Key .Contour = top, Key .Travel = travelDirection, Key .Side = side})), "", 0, 0)
    End Function

    ''' <summary>
    ''' Формирует примыкание к произвольной треугольной верхней поверхности.
    ''' </summary>
    Friend Shared Function FromTopMesh(
            axisStart As Vector3D,
            axisEnd As Vector3D,
            mesh As BridgeCustomBeamMesh,
            side As BridgeEdgeConsoleSide,
            travelDirection As Vector2D) As BridgeEdgeConsoleAttachment

        ' Uses a fixed tolerance of 1e-7 in model units for merging stations and matching points.
        Return FromTopMeshCore(axisStart, axisEnd, mesh, side, travelDirection, 0.0000001)
    End Function

    ''' <summary>
    ''' Разбивает треугольную верхнюю сетку на рёбра и формирует по ним примыкание.
    ''' </summary>
    Friend Shared Function FromTopMeshCore(
            axisStart As Vector3D,
            axisEnd As Vector3D,
            mesh As BridgeCustomBeamMesh,
            side As BridgeEdgeConsoleSide,
            travelDirection As Vector2D,
            tolerance As Double) As BridgeEdgeConsoleAttachment

        ' The 500 000 triangle cap bounds the edge list at 1.5 million entries.
        If mesh Is Nothing OrElse mesh.Triangles.Count = 0 OrElse mesh.Triangles.Count > 500000 Then
            Throw New ArgumentException("Верхняя поверхность балки отсутствует или превышает допустимую сложность.")
        End If
        ' Each triangle adds its three sides cyclically, so every vertex appears as the first
        ' point of some edge; shared sides are added twice.
        Dim edges As New List(Of Vector3D())()
        For Each triangle In mesh.Triangles
            Dim indices = {triangle.A, triangle.B, triangle.C}
            For edgeIndex = 0 To 2
                edges.Add({mesh.Vertices(indices(edgeIndex)), mesh.Vertices(indices((edgeIndex + 1) Mod 3))})
            Next
        Next
        Return FromEdges(axisStart, axisEnd, edges, side, travelDirection, tolerance)
    End Function

    Private Shared Function FromEdges(
            axisStart As Vector3D,
            axisEnd As Vector3D,
            edges As List(Of Vector3D()),
            side As BridgeEdgeConsoleSide,
            travel As Vector2D,
            tolerance As Double) As BridgeEdgeConsoleAttachment

        ' maxRootChecks bounds the stations-times-edges scan; maxBreaks caps the knot count left
        ' after collinear knots are removed.
        Const maxRootChecks As Integer = 2000000
        Const maxBreaks As Integer = 64

        If Not [Enum].IsDefined(GetType(BridgeEdgeConsoleSide), side) Then Throw New ArgumentException("Неизвестная сторона.")
        Dim egaHorizontal = axisEnd.Pos - axisStart.Pos
        BridgeEdgeConsoleGeometry.Positive(egaHorizontal.Length, "Длина оси")
        BridgeEdgeConsoleGeometry.Positive(travel.Length, "Направление движения")
        egaHorizontal = egaHorizontal / egaHorizontal.Length
        ' With both vectors unit length, forwardSign is the cosine directly.
        travel = travel / travel.Length
        Dim forwardSign = egaHorizontal.X * travel.X + egaHorizontal.Y * travel.Y
        If Math.Abs(forwardSign) < 0.1 Then Throw New ArgumentException("Направление пролёта противоречит направлению оси сооружения. Требуется однозначный продольный участок.")
        If forwardSign < 0 Then
            Dim swap = axisStart
            axisStart = axisEnd
            axisEnd = swap
            egaHorizontal = egaHorizontal * -1.0
        End If
        Dim normal = New Vector2D(-egaHorizontal.Y, egaHorizontal.X)
        If side = BridgeEdgeConsoleSide.Right Then normal = normal * -1.0

        ' This list keeps every edge endpoint, repeats included, and is also what gets hashed.
        Dim vertices = edges.SelectMany(Function(edge) edge).ToList()
        For Each p In vertices
            BridgeEdgeConsoleGeometry.Finite(p.X, "Верх балки")
            BridgeEdgeConsoleGeometry.Finite(p.Y, "Верх балки")
            BridgeEdgeConsoleGeometry.Finite(p.Z, "Верх балки")
        Next

        Dim origin = axisStart
        Dim stationOf = Function(v As Vector3D) (v.X - origin.X) * egaHorizontal.X + (v.Y - origin.Y) * egaHorizontal.Y
        Dim elevationOf = Function(v As Vector3D) (v.X - origin.X) * normal.X + (v.Y - origin.Y) * normal.Y
        ' Sorted stations are merged against the last kept value. With tolerance 1e-7, the values
        ' 0, 0.5e-7 and 3 become 0 and 3.
        Dim stations = vertices.Select(stationOf).OrderBy(Function(v) v).Aggregate(New List(Of Double)(),
            Function(list, v)
                If list.Count = 0 OrElse v - list.Last() > tolerance Then list.Add(v)
                Return list
            End Function)
        ' The product is taken in Long so the count check cannot overflow Integer.
        If stations.Count < 2 OrElse stations.Count * CLng(edges.Count) > maxRootChecks Then Throw New ArgumentException("Слишком сложная верхняя поверхность для непрерывного примыкания (лимит 2 000 000 проверок).")

        Dim roots As New List(Of BridgeEdgeConsoleRootKnot)()
        ' For each section, candidates are edge start points lying on the station plus
        ' interpolated crossings of edges that straddle it. Testing only edge(0) as an endpoint
        ' still covers every vertex because triangle sides are cyclic.
        For Each stationOfSection In stations
            Dim elevation As Double
            Dim candidates As New List(Of Vector3D)()
            For Each edge In edges
                Dim eb = edge(0), ea = edge(1)
                Dim sb = stationOf(eb), sa = stationOf(ea)
                If Math.Abs(sb - stationOfSection) <= tolerance Then candidates.Add(eb)
                If (sb < stationOfSection AndAlso sa > stationOfSection) OrElse (sa < stationOfSection AndAlso sb > stationOfSection) Then
                    candidates.Add(eb + (ea - eb) * ((stationOfSection - sb) / (sa - sb)))
                End If
            Next
            If candidates.Count < 1 Then Throw New ArgumentException("Граница балки не задаёт непрерывное примыкание.")
            ' The outermost candidate wins. Any others within tolerance of that offset must
            ' coincide within 2×tolerance; a vertical outer face, for example, has equal offsets
            ' at different Z and is rejected.
            elevation = candidates.Max(elevationOf)
            Dim top = candidates.Where(Function(p) Math.Abs(elevationOf(p) - elevation) <= tolerance).ToList()
            If top.Any(Function(p) (p - top(0)).Length > tolerance * 2.0) Then Throw New ArgumentException("Высота наружной границы неоднозначна.")
            roots.Add(New BridgeEdgeConsoleRootKnot(stationOfSection, top(0)))
        Next
        ' Each pair of neighbouring knots must lie on one source edge that spans both stations.
        ' Otherwise the outer boundary has a gap or a step.
        For index = 1 To roots.Count - 1
            Dim previous = roots(index - 1)
            Dim current = roots(index)
            Dim supported = False
            For Each edge In edges
                Dim eb = edge(0), ea = edge(1)
                Dim sb = stationOf(eb), sa = stationOf(ea)
                ' Edges square to the axis, or edges not covering the interval between the two
                ' stations, are skipped.
                If Math.Abs(sa - sb) < 0.00000001 OrElse Math.Min(sb, sa) > previous.StationM + tolerance OrElse Math.Max(sb, sa) < current.StationM - tolerance Then Continue For
                Dim bot = eb + (ea - eb) * ((previous.StationM - sb) / (sa - sb))
                Dim top = eb + (ea - eb) * ((current.StationM - sb) / (sa - sb))
                If (bot - previous.Point).Length <= tolerance * 2.0 AndAlso (top - current.Point).Length <= tolerance * 2.0 Then supported = True : Exit For
            Next
            If Not supported Then Throw New ArgumentException("Наружная грань имеет разрыв или уступ. Нельзя соединять её вымышленным участком примыкания.")
        Next
        ' Walking backward keeps RemoveAt from shifting knots not yet visited. A knot within
        ' tolerance of the chord between its neighbours is dropped: stations 0, 5 and 10 with Z 0,
        ' 1 and 2 lose the middle knot.
        For index = roots.Count - 2 To 1 Step -1
            Dim previous = roots(index - 1)
            Dim current = roots(index)
            Dim nextRoot = roots(index + 1)
            Dim linear = previous.Point + (nextRoot.Point - previous.Point) * ((current.StationM - previous.StationM) / (nextRoot.StationM - previous.StationM))
            If (current.Point - linear).Length <= tolerance Then roots.RemoveAt(index)
        Next
        If roots.Count > maxBreaks Then Throw New ArgumentException("Наружная грань содержит более 64 продольных переломов.")
        ' The hash input includes the reoriented axis, the normalized travel direction and all
        ' edge endpoints with duplicates, so equal geometry given in another vertex order hashes
        ' differently.
        Dim sourceHash = JsonConvert.SerializeObject(New With {Key .Start = axisStart, Key .Finish = axisEnd, Key .Boundary = vertices, Key .Travel = travel, Key .Side = side})
        Return New BridgeEdgeConsoleAttachment(roots, normal, side, Hash(sourceHash), "", 0, 0)
    End Function

    ''' <summary>
    ''' Вычисляет SHA-256 строки в шестнадцатеричном виде.
    ''' </summary>
    Friend Shared Function Hash(value As String) As String
        ' BitConverter gives dash-separated uppercase pairs; removing the dashes leaves 64
        ' uppercase hex characters.
        Using sha = SHA256.Create()
            Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(value))).Replace("-", "")
        End Using
    End Function

End Class
