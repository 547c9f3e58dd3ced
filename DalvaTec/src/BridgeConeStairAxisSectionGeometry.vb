' Cuts a bridge cone's triangulated surface grids with a vertical plane along a stair axis and
' returns the cut as station/elevation segments. Build validates the axis and both grids and
' normalizes the direction. It then sends each grid through BuildGridSection, which splits every
' cell into two triangles and clips the axis line against each one in AddTriangleSection. The raw
' pieces pass through CanonicalizeSegments, which orients, filters and sorts them, then drops
' near-duplicates using quantized bucket keys hashed with a MurmurHash3-style mix.
' TraceFinishedSurface runs the same pipeline on the finished surface only, and no state is kept
' between calls.
Imports System.IO

Friend NotInheritable Class BridgeConeStairAxisSectionGeometry

	''' <summary>
	''' Shared absolute tolerance for degenerate triangles, parallel edges, empty clip intervals,
	''' minimum segment length and the per-value duplicate test.
	''' </summary>
	Private Const Tolerance As Double = 1.0E-08
	Private Const MaximumTriangleCountPerGrid As Long = 200000L
	Private Const MaximumTriangleCountTotal As Long = 400000L
	Private Const MaximumCanonicalSegmentCount As Integer = 200000
	''' <summary>
	''' Values below SmallCoordinateLimit in magnitude are quantized as Floor(value *
	''' QuantizationScale), giving cells about 1.49e-8 wide. Because that width exceeds Tolerance,
	''' two values within Tolerance fall in the same or an adjacent cell, which HasEquivalent's
	''' -1..+1 probing relies on.
	''' </summary>
	Private Const SmallCoordinateLimit As Double = 134217728.0
	Private Const QuantizationScale As Double = 67108864.0

	Private Sub New()
	End Sub

	''' <summary>
	''' Returns finished-surface segments first, then ground segments. Stations are measured along
	''' the unit axis from the anchor and limited to [StartSetback, StartSetback + BuiltLength].
	''' Null inputs or a zero built length give an empty result, but ValidateAxis runs first, so bad
	''' axis data throws even when the length is zero.
	''' </summary>
	Friend Shared Function Build(coneGeometry As BridgeConeDesignGeometryResult, stairGeometry As BridgeConeStairGeometryResult) As BridgeConeStairAxisSectionResult
		If coneGeometry Is Nothing OrElse stairGeometry Is Nothing Then Return EmptyResult()
		ValidateAxis(stairGeometry)
		If stairGeometry.BuiltLength = 0.0 Then Return EmptyResult()
		Dim finished As GridInfo = ValidateGrid(coneGeometry.FinishedSurfaceGrid, "Готовая поверхность конуса")
		Dim ground As GridInfo = ValidateGrid(coneGeometry.GroundGrid, "Поверхность земли конуса")
		If finished.TriangleCount + ground.TriangleCount > MaximumTriangleCountTotal Then Throw GridBudgetException()
		' Dividing by the larger absolute component before squaring avoids overflow or underflow.
		' For example, (3e200, 4e200) scales to (0.75, 1), with length 1.25 and unit vector (0.6,
		' 0.8); ValidateAxis has already ensured the scale is finite and positive.
		Dim scale As Double = Math.Max(Math.Abs(stairGeometry.DirectionX), Math.Abs(stairGeometry.DirectionY))
		Dim scaledX As Double = stairGeometry.DirectionX / scale
		Dim scaledY As Double = stairGeometry.DirectionY / scale
		Dim scaledLength As Double = Math.Sqrt(scaledX * scaledX + scaledY * scaledY)
		Dim unitX As Double = scaledX / scaledLength
		Dim unitY As Double = scaledY / scaledLength
		Dim windowStart As Double = stairGeometry.StartSetback
		Dim windowEnd As Double = windowStart + stairGeometry.BuiltLength
		' Both grids use the same anchor, unit direction and window, so their stations are
		' directly comparable.
		Dim finishedSegments As IReadOnlyList(Of BridgeConeStairAxisSectionSegment) = BuildGridSection(coneGeometry.FinishedSurfaceGrid, finished, stairGeometry.Anchor, unitX, unitY, windowStart, windowEnd)
		Dim groundSegments As IReadOnlyList(Of BridgeConeStairAxisSectionSegment) = BuildGridSection(coneGeometry.GroundGrid, ground, stairGeometry.Anchor, unitX, unitY, windowStart, windowEnd)
		Return New BridgeConeStairAxisSectionResult(New List(Of BridgeConeStairAxisSectionSegment)(finishedSegments), New List(Of BridgeConeStairAxisSectionSegment)(groundSegments))
	End Function

	''' <summary>
	''' Gives the same section as Build for the finished surface only, but over the window [0,
	''' runLength] from the anchor, and without checking anchor Z. Null geometry gives an empty
	''' list; a non-positive length or zero direction throws.
	''' </summary>
	Friend Shared Function TraceFinishedSurface(coneGeometry As BridgeConeDesignGeometryResult, anchor As BridgeConeDesignPoint, directionX As Double, directionY As Double, runLength As Double) As IReadOnlyList(Of BridgeConeStairAxisSectionSegment)
		If coneGeometry Is Nothing Then Return New List(Of BridgeConeStairAxisSectionSegment)().AsReadOnly()
		RequireFinite(anchor.X, "Координата X начала лестницы")
		RequireFinite(anchor.Y, "Координата Y начала лестницы")
		RequireFinite(directionX, "Направление лестницы по X")
		RequireFinite(directionY, "Направление лестницы по Y")
		RequireFinite(runLength, "Длина лестницы")
		If runLength <= 0.0 Then Throw New InvalidDataException("Длина лестницы должна быть положительной.")
		Dim scale As Double = Math.Max(Math.Abs(directionX), Math.Abs(directionY))
		If Not IsFinite(scale) OrElse scale <= 0.0 Then Throw New InvalidDataException("Направление лестницы должно быть ненулевым.")
		Dim scaledX As Double = directionX / scale
		Dim scaledY As Double = directionY / scale
		Dim scaledLength As Double = Math.Sqrt(scaledX * scaledX + scaledY * scaledY)
		Dim unitX As Double = scaledX / scaledLength
		Dim unitY As Double = scaledY / scaledLength
		Dim finished As GridInfo = ValidateGrid(coneGeometry.FinishedSurfaceGrid, "Готовая поверхность конуса")
		Return BuildGridSection(coneGeometry.FinishedSurfaceGrid, finished, anchor, unitX, unitY, 0.0, runLength)
	End Function

	''' <summary>
	''' Reorients each segment so StartStation &lt;= EndStation and drops pieces no longer than
	''' Tolerance in station. It then sorts the rest by start station, start Z, end station and end
	''' Z, and discards any segment whose four values each lie within Tolerance of a kept one. A
	''' null source gives an empty list; a null element, a non-finite value or more than
	''' MaximumCanonicalSegmentCount elements throws, and that count includes segments later
	''' dropped.
	''' </summary>
	Friend Shared Function CanonicalizeSegments(source As IEnumerable(Of BridgeConeStairAxisSectionSegment)) As IReadOnlyList(Of BridgeConeStairAxisSectionSegment)
		Dim result As New List(Of BridgeConeStairAxisSectionSegment)()
		If source Is Nothing Then Return result.AsReadOnly()
		Dim count As Integer
		For Each sourceSegment As BridgeConeStairAxisSectionSegment In source
			count += 1
			If count > MaximumCanonicalSegmentCount Then Throw New InvalidDataException("Число отрезков осевого разреза превышает допустимый предел.")
			If sourceSegment Is Nothing Then Throw New InvalidDataException("Отрезок осевого разреза не задан.")
			RequireFinite(sourceSegment.StartStation, "Начальная станция осевого разреза")
			RequireFinite(sourceSegment.StartZ, "Начальная отметка осевого разреза")
			RequireFinite(sourceSegment.EndStation, "Конечная станция осевого разреза")
			RequireFinite(sourceSegment.EndZ, "Конечная отметка осевого разреза")
			Dim startStation As Double = sourceSegment.StartStation
			Dim startZ As Double = sourceSegment.StartZ
			Dim endStation As Double = sourceSegment.EndStation
			Dim endZ As Double = sourceSegment.EndZ
			' Swapping station and Z together keeps each elevation attached to its own station.
			If endStation < startStation Then
				Swap(startStation, endStation)
				Swap(startZ, endZ)
			End If
			If endStation - startStation > Tolerance Then result.Add(New BridgeConeStairAxisSectionSegment(startStation, startZ, endStation, endZ))
		Next
		' Sorting first makes the output depend only on the segment values, not on the input
		' order, because the kept member of each duplicate group is the earliest in this order.
		result.Sort(AddressOf CompareSegments)
		Dim unique As New List(Of BridgeConeStairAxisSectionSegment)(result.Count)
		' Maps each kept segment's quantized key to the kept segments sharing it, so the duplicate
		' test probes a few buckets instead of scanning every kept segment.
		Dim buckets As New Dictionary(Of SegmentBucketKey, List(Of BridgeConeStairAxisSectionSegment))()
		For Each segment As BridgeConeStairAxisSectionSegment In result
			If HasEquivalent(segment, buckets) Then Continue For
			unique.Add(segment)
			Dim key As SegmentBucketKey = CreateBucketKey(segment)
			Dim items As List(Of BridgeConeStairAxisSectionSegment) = Nothing
			If Not buckets.TryGetValue(key, items) Then
				items = New List(Of BridgeConeStairAxisSectionSegment)()
				buckets.Add(key, items)
			End If
			items.Add(segment)
		Next
		Return unique.AsReadOnly()
	End Function

	''' <summary>
	''' Splits each cell along the diagonal from (r,c) to (r+1,c+1) into two triangles; a 3 by 4
	''' grid gives 2*2*3 = 12 triangles. Expects the info returned by ValidateGrid for this same
	''' grid, which ensures it is rectangular and finite. Neighbouring triangles share edges, so
	''' their pieces meet at common stations, and canonicalization then removes repeats and slivers.
	''' </summary>
	Private Shared Function BuildGridSection(grid As List(Of List(Of BridgeConeDesignPoint)), info As GridInfo, anchor As BridgeConeDesignPoint, directionX As Double, directionY As Double, windowStart As Double, windowEnd As Double) As IReadOnlyList(Of BridgeConeStairAxisSectionSegment)
		If info.TriangleCount = 0L Then Return New List(Of BridgeConeStairAxisSectionSegment)().AsReadOnly()
		' Capacity is at most MaximumTriangleCountPerGrid, so CInt cannot overflow, and each
		' triangle adds at most one segment.
		Dim raw As New List(Of BridgeConeStairAxisSectionSegment)(CInt(info.TriangleCount))
		For rowIndex As Integer = 0 To info.RowCount - 2
			For columnIndex As Integer = 0 To info.ColumnCount - 2
				Dim current As BridgeConeDesignPoint = grid(rowIndex)(columnIndex)
				Dim nextRow As BridgeConeDesignPoint = grid(rowIndex + 1)(columnIndex)
				Dim nextBoth As BridgeConeDesignPoint = grid(rowIndex + 1)(columnIndex + 1)
				Dim nextColumn As BridgeConeDesignPoint = grid(rowIndex)(columnIndex + 1)
				AddTriangleSection(raw, anchor, directionX, directionY, windowStart, windowEnd, current, nextRow, nextBoth)
				AddTriangleSection(raw, anchor, directionX, directionY, windowStart, windowEnd, current, nextBoth, nextColumn)
			Next
		Next
		Return CanonicalizeSegments(raw)
	End Function

	''' <summary>
	''' Clips the plan line anchor + t*direction to the triangle, starting from the window and
	''' narrowing it by one half-plane per edge. For edge first→second, orientation*Cross(edge,
	''' P(t)-first) equals valueAtAnchor + t*valueSlope and is non-negative inside. The orientation
	''' factor makes this hold for clockwise triangles too.
	''' </summary>
	Private Shared Sub AddTriangleSection(target As List(Of BridgeConeStairAxisSectionSegment), anchor As BridgeConeDesignPoint, directionX As Double, directionY As Double, windowStart As Double, windowEnd As Double, a As BridgeConeDesignPoint, b As BridgeConeDesignPoint, c As BridgeConeDesignPoint)
		Dim determinant As Double = Cross(b.X - a.X, b.Y - a.Y, c.X - a.X, c.Y - a.Y)
		If Not IsFinite(determinant) Then Throw New InvalidDataException("Определитель поверхности осевого разреза выходит за допустимый числовой диапазон.")
		' Skipping near-zero plan area also keeps ElevationAt from dividing by a tiny determinant.
		If Math.Abs(determinant) <= Tolerance Then Return
		Dim orientation As Double = If(determinant > 0.0, 1.0, -1.0)
		Dim intervalStart As Double = windowStart
		Dim intervalEnd As Double = windowEnd
		Dim vertices As BridgeConeDesignPoint() = {a, b, c}
		For vertexIndex As Integer = 0 To 2
			Dim first As BridgeConeDesignPoint = vertices(vertexIndex)
			Dim second As BridgeConeDesignPoint = vertices((vertexIndex + 1) Mod 3)
			Dim edgeX As Double = second.X - first.X
			Dim edgeY As Double = second.Y - first.Y
			Dim valueAtAnchor As Double = orientation * Cross(edgeX, edgeY, anchor.X - first.X, anchor.Y - first.Y)
			Dim valueSlope As Double = orientation * Cross(edgeX, edgeY, directionX, directionY)
			If Not IsFinite(valueAtAnchor) OrElse Not IsFinite(valueSlope) Then Throw New InvalidDataException("Не удалось вычислить пересечение оси с поверхностью конуса.")
			' An edge parallel to the axis sets no bound: if the anchor lies outside it the line
			' misses the triangle entirely, otherwise the edge is ignored.
			If Math.Abs(valueSlope) <= Tolerance Then
				If valueAtAnchor < -Tolerance Then Return
				Continue For
			End If
			' Example: triangle (0,0),(1,0),(0,1), anchor (-1,0.25), direction (1,0), window
			' 0..10. Edge a→b is parallel with value 0.25, so it is ignored. Edge b→c has value
			' 1.75 and slope -1, so the end becomes 1.75; edge c→a has value -1 and slope 1, so
			' the start becomes 1. That gives x from 0 to 0.75 along y = 0.25.
			Dim station As Double = -valueAtAnchor / valueSlope
			If Not IsFinite(station) Then Throw New InvalidDataException("Не удалось вычислить границу осевого разреза.")
			' A positive slope means the line enters the half-plane at this station, so the lower
			' bound rises; a negative slope means it leaves there, so the upper bound falls.
			If valueSlope > 0.0 Then
				If station > intervalStart Then intervalStart = station
			Else
				If station < intervalEnd Then intervalEnd = station
			End If
			If intervalEnd - intervalStart <= Tolerance Then Return
		Next
		' Still needed after the loop because parallel edges skip the in-loop check, for example
		' when the window itself is no longer than Tolerance.
		If intervalEnd - intervalStart <= Tolerance Then Return
		Dim z1 As Double = ElevationAt(anchor, directionX, directionY, intervalStart, a, b, c, determinant)
		Dim z2 As Double = ElevationAt(anchor, directionX, directionY, intervalEnd, a, b, c, determinant)
		target.Add(New BridgeConeStairAxisSectionSegment(intervalStart, z1, intervalEnd, z2))
	End Sub

	''' <summary>
	''' Solves the barycentric coordinates of the axis point by Cramer's rule, reusing the
	''' triangle's determinant, then blends the vertex elevations along the triangle's plane. In the
	''' example above, station 1 is the point (0,0.25), where B = 0, C = 0.25 and A = 0.75, so z =
	''' 0.75*a.Z + 0.25*c.Z.
	''' </summary>
	Private Shared Function ElevationAt(anchor As BridgeConeDesignPoint, directionX As Double, directionY As Double, station As Double, a As BridgeConeDesignPoint, b As BridgeConeDesignPoint, c As BridgeConeDesignPoint, determinant As Double) As Double
		Dim x As Double = anchor.X + directionX * station
		Dim y As Double = anchor.Y + directionY * station
		If Not IsFinite(x) OrElse Not IsFinite(y) Then Throw New InvalidDataException("Координаты осевого разреза выходят за допустимый числовой диапазон.")
		Dim edge1X As Double = b.X - a.X
		Dim edge1Y As Double = b.Y - a.Y
		Dim edge2X As Double = c.X - a.X
		Dim edge2Y As Double = c.Y - a.Y
		Dim relativeX As Double = x - a.X
		Dim relativeY As Double = y - a.Y
		Dim barycentricB As Double = (relativeX * edge2Y - relativeY * edge2X) / determinant
		Dim barycentricC As Double = (edge1X * relativeY - edge1Y * relativeX) / determinant
		Dim barycentricA As Double = 1.0 - barycentricB - barycentricC
		Dim z As Double = a.Z * barycentricA + b.Z * barycentricB + c.Z * barycentricC
		If Not IsFinite(z) Then Throw New InvalidDataException("Отметка осевого разреза выходит за допустимый числовой диапазон.")
		Return z
	End Function

	''' <summary>
	''' A null or empty grid counts as absent and yields zero triangles. A present grid needs at
	''' least two rows and two columns, every row as wide as the first, and finite X, Y and Z
	''' throughout. The triangle budget is checked before the point scan, so oversized grids fail
	''' without being walked.
	''' </summary>
	Private Shared Function ValidateGrid(grid As List(Of List(Of BridgeConeDesignPoint)), caption As String) As GridInfo
		If grid Is Nothing OrElse grid.Count = 0 Then Return New GridInfo(0, 0, 0L)
		If grid.Count < 2 OrElse grid(0) Is Nothing OrElse grid(0).Count < 2 Then Throw New InvalidDataException(caption & " недостаточна для осевого разреза.")
		Dim columns As Integer = grid(0).Count
		' Starting with 2L makes the whole product Long.
		Dim triangleCount As Long = 2L * (grid.Count - 1) * (columns - 1)
		If triangleCount > MaximumTriangleCountPerGrid Then Throw GridBudgetException()
		For Each row As List(Of BridgeConeDesignPoint) In grid
			If row Is Nothing OrElse row.Count <> columns Then Throw New InvalidDataException(caption & " должна быть прямоугольной сеткой.")
			For Each point As BridgeConeDesignPoint In row
				If Not IsFinite(point.X) OrElse Not IsFinite(point.Y) OrElse Not IsFinite(point.Z) Then Throw New InvalidDataException(caption & " содержит недопустимые координаты.")
			Next
		Next
		Return New GridInfo(grid.Count, columns, triangleCount)
	End Function

	''' <summary>
	''' Requires a finite anchor, direction, setback and length, a non-negative length and a
	''' non-zero direction. The end station must also be finite and, for a positive length, still
	''' past the start after rounding.
	''' </summary>
	Private Shared Sub ValidateAxis(stair As BridgeConeStairGeometryResult)
		RequireFinite(stair.Anchor.X, "Координата X начала лестницы")
		RequireFinite(stair.Anchor.Y, "Координата Y начала лестницы")
		RequireFinite(stair.Anchor.Z, "Отметка начала лестницы")
		RequireFinite(stair.DirectionX, "Направление лестницы по X")
		RequireFinite(stair.DirectionY, "Направление лестницы по Y")
		RequireFinite(stair.StartSetback, "Начальная станция лестницы")
		RequireFinite(stair.BuiltLength, "Построенная длина лестницы")
		If stair.BuiltLength < 0.0 Then Throw New InvalidDataException("Построенная длина лестницы не может быть отрицательной.")
		Dim scale As Double = Math.Max(Math.Abs(stair.DirectionX), Math.Abs(stair.DirectionY))
		If Not IsFinite(scale) OrElse scale <= 0.0 Then Throw New InvalidDataException("Направление лестницы должно быть ненулевым.")
		Dim endStation As Double = stair.StartSetback + stair.BuiltLength
		If Not IsFinite(endStation) Then Throw New InvalidDataException("Конечная станция лестницы выходит за допустимый числовой диапазон.")
		' For example, a setback of 1e20 plus a length of 1 rounds back to 1e20 and would collapse
		' the window, so it is rejected here rather than yielding nothing.
		If stair.BuiltLength > 0.0 AndAlso endStation <= stair.StartSetback Then Throw New InvalidDataException("Положительная длина лестницы не различима в масштабе заданных станций.")
	End Sub

	''' <summary>
	''' Probes every key an equivalent segment could be stored under: cells -1, 0 and +1 for each
	''' small value, and only the exact bits for each large one, for up to 3^4 = 81 lookups. The
	''' mode mask is part of each key, and AreEquivalent confirms each candidate found in a bucket.
	''' </summary>
	Private Shared Function HasEquivalent(candidate As BridgeConeStairAxisSectionSegment, buckets As Dictionary(Of SegmentBucketKey, List(Of BridgeConeStairAxisSectionSegment))) As Boolean
		Dim values As Double() = SegmentValues(candidate)
		Dim keys As CoordinateBucket() = {CoordinateBucket.Create(values(0)), CoordinateBucket.Create(values(1)), CoordinateBucket.Create(values(2)), CoordinateBucket.Create(values(3))}
		Dim firstStart As Integer = If(keys(0).IsLarge, 0, -1)
		Dim firstEnd As Integer = If(keys(0).IsLarge, 0, 1)
		Dim secondStart As Integer = If(keys(1).IsLarge, 0, -1)
		Dim secondEnd As Integer = If(keys(1).IsLarge, 0, 1)
		Dim thirdStart As Integer = If(keys(2).IsLarge, 0, -1)
		Dim thirdEnd As Integer = If(keys(2).IsLarge, 0, 1)
		Dim fourthStart As Integer = If(keys(3).IsLarge, 0, -1)
		Dim fourthEnd As Integer = If(keys(3).IsLarge, 0, 1)
		For firstOffset As Integer = firstStart To firstEnd
			For secondOffset As Integer = secondStart To secondEnd
				For thirdOffset As Integer = thirdStart To thirdEnd
					For fourthOffset As Integer = fourthStart To fourthEnd
						Dim key As New SegmentBucketKey(keys(0).Value + firstOffset, keys(1).Value + secondOffset, keys(2).Value + thirdOffset, keys(3).Value + fourthOffset, ModeMask(keys))
						Dim bucket As List(Of BridgeConeStairAxisSectionSegment) = Nothing
						If Not buckets.TryGetValue(key, bucket) Then Continue For
						For Each source As BridgeConeStairAxisSectionSegment In bucket
							If AreEquivalent(candidate, source) Then Return True
						Next
					Next
				Next
			Next
		Next
		Return False
	End Function

	''' <summary>
	''' Storage key for a kept segment; it matches the zero-offset probe in HasEquivalent.
	''' </summary>
	Private Shared Function CreateBucketKey(segment As BridgeConeStairAxisSectionSegment) As SegmentBucketKey
		Dim values As Double() = SegmentValues(segment)
		Dim keys As CoordinateBucket() = {CoordinateBucket.Create(values(0)), CoordinateBucket.Create(values(1)), CoordinateBucket.Create(values(2)), CoordinateBucket.Create(values(3))}
		Return New SegmentBucketKey(keys(0).Value, keys(1).Value, keys(2).Value, keys(3).Value, ModeMask(keys))
	End Function

	''' <summary>
	''' Bit i is set when value i uses the raw-bits encoding; for example, only EndZ large gives 8.
	''' </summary>
	Private Shared Function ModeMask(keys As CoordinateBucket()) As Integer
		Dim result As Integer
		For index As Integer = 0 To keys.Length - 1
			If keys(index).IsLarge Then result = result Or (1 << index)
		Next
		Return result
	End Function

	''' <summary>
	''' Both segments are already oriented, so only start-to-start and end-to-end are compared.
	''' </summary>
	Private Shared Function AreEquivalent(first As BridgeConeStairAxisSectionSegment, second As BridgeConeStairAxisSectionSegment) As Boolean
		Return WithinTolerance(first.StartStation, second.StartStation) AndAlso WithinTolerance(first.StartZ, second.StartZ) AndAlso WithinTolerance(first.EndStation, second.EndStation) AndAlso WithinTolerance(first.EndZ, second.EndZ)
	End Function

	Private Shared Function WithinTolerance(first As Double, second As Double) As Boolean
		Return Math.Abs(first - second) <= Tolerance
	End Function

	Private Shared Function SegmentValues(segment As BridgeConeStairAxisSectionSegment) As Double()
		Return New Double() {segment.StartStation, segment.StartZ, segment.EndStation, segment.EndZ}
	End Function

	''' <summary>
	''' Lexicographic order over the four values; they are all finite here, so CompareTo gives a
	''' total order.
	''' </summary>
	Private Shared Function CompareSegments(first As BridgeConeStairAxisSectionSegment, second As BridgeConeStairAxisSectionSegment) As Integer
		Dim compare As Integer = first.StartStation.CompareTo(second.StartStation)
		If compare <> 0 Then Return compare
		compare = first.StartZ.CompareTo(second.StartZ)
		If compare <> 0 Then Return compare
		compare = first.EndStation.CompareTo(second.EndStation)
		If compare <> 0 Then Return compare
		Return first.EndZ.CompareTo(second.EndZ)
	End Function

	''' <summary>
	''' Feeds the low and high 32-bit halves of each key, then the mask, through MurmurHash3-style
	''' rounds. The Xor with 36 is the input length in bytes (nine 4-byte words), applied before the
	''' final avalanche.
	''' </summary>
	Private Shared Function ComputeBucketHash(first As Long, second As Long, third As Long, fourth As Long, mask As Integer) As Integer
		Dim hash As UInt32 = &H9747B28CUI
		hash = MurmurRound(hash, LowBits(first))
		hash = MurmurRound(hash, HighBits(first))
		hash = MurmurRound(hash, LowBits(second))
		hash = MurmurRound(hash, HighBits(second))
		hash = MurmurRound(hash, LowBits(third))
		hash = MurmurRound(hash, HighBits(third))
		hash = MurmurRound(hash, LowBits(fourth))
		hash = MurmurRound(hash, HighBits(fourth))
		hash = MurmurRound(hash, UnsignedBits(mask))
		hash = hash Xor 36UI
		hash = FinalizeMurmur(hash)
		' Values above Integer.MaxValue map to their two's-complement negative (&HFFFFFFFF becomes
		' -1), so CInt cannot overflow.
		If hash <= Integer.MaxValue Then Return CInt(hash)
		Return CInt(CLng(hash) - 4294967296L)
	End Function

	Private Shared Function MurmurRound(hash As UInt32, value As UInt32) As UInt32
		Dim k As UInt32 = Multiply32(value, &HCC9E2D51UI)
		k = RotateLeft(k, 15)
		k = Multiply32(k, &H1B873593UI)
		hash = hash Xor k
		hash = RotateLeft(hash, 13)
		Return Add32(Multiply32(hash, 5UI), &HE6546B64UI)
	End Function

	Private Shared Function FinalizeMurmur(value As UInt32) As UInt32
		value = value Xor (value >> 16)
		value = Multiply32(value, &H85EBCA6BUI)
		value = value Xor (value >> 13)
		value = Multiply32(value, &HC2B2AE35UI)
		Return value Xor (value >> 16)
	End Function

	''' <summary>
	''' Goes through ULong and masks to 32 bits to get wrap-around arithmetic, because VB integer
	''' arithmetic checks for overflow.
	''' </summary>
	Private Shared Function Multiply32(first As UInt32, second As UInt32) As UInt32
		Return CUInt((CULng(first) * second) And &HFFFFFFFFUL)
	End Function

	Private Shared Function Add32(first As UInt32, second As UInt32) As UInt32
		Return CUInt((CULng(first) + second) And &HFFFFFFFFUL)
	End Function

	''' <summary>
	''' Called only with 13 and 15; bits shifted out on the left re-enter on the right.
	''' </summary>
	Private Shared Function RotateLeft(value As UInt32, count As Integer) As UInt32
		Return (value << count) Or (value >> (32 - count))
	End Function

	Private Shared Function LowBits(value As Long) As UInt32
		Return CUInt(LongBits(value) And &HFFFFFFFFUL)
	End Function

	Private Shared Function HighBits(value As Long) As UInt32
		Return CUInt((LongBits(value) >> 32) And &HFFFFFFFFUL)
	End Function

	''' <summary>
	''' Reinterprets a Long as its two's-complement bits without overflow. For -1, -1 -
	''' Long.MinValue is 2^63 - 1, and adding 2^63 gives 2^64 - 1, with all bits set.
	''' </summary>
	Private Shared Function LongBits(value As Long) As ULong
		If value >= 0L Then Return CULng(value)
		Return CULng(value - Long.MinValue) + 9223372036854775808UL
	End Function

	''' <summary>
	''' Same reinterpretation for Integer; the subtraction is done in Long so it cannot overflow.
	''' </summary>
	Private Shared Function UnsignedBits(value As Integer) As UInt32
		If value >= 0 Then Return CUInt(value)
		Return CUInt(value - CLng(Integer.MinValue)) + &H80000000UI
	End Function

	Private Shared Sub Swap(ByRef first As Double, ByRef second As Double)
		Dim temporary As Double = first
		first = second
		second = temporary
	End Sub

	Private Shared Function Cross(firstX As Double, firstY As Double, secondX As Double, secondY As Double) As Double
		Return firstX * secondY - firstY * secondX
	End Function

	Private Shared Function EmptyResult() As BridgeConeStairAxisSectionResult
		Return New BridgeConeStairAxisSectionResult(New List(Of BridgeConeStairAxisSectionSegment)(), New List(Of BridgeConeStairAxisSectionSegment)())
	End Function

	Private Shared Function GridBudgetException() As InvalidDataException
		Return New InvalidDataException("Поверхность осевого разреза превышает допустимый размер.")
	End Function

	''' <summary>
	''' Every validation failure is an InvalidDataException whose message starts with the given
	''' caption.
	''' </summary>
	Private Shared Sub RequireFinite(value As Double, caption As String)
		If Not IsFinite(value) Then Throw New InvalidDataException(caption & " содержит недопустимое число.")
	End Sub

	Private Shared Function IsFinite(value As Double) As Boolean
		Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
	End Function

	''' <summary>
	''' Dimensions and triangle count from ValidateGrid; an absent grid is stored as 0, 0, 0, which
	''' BuildGridSection treats as empty.
	''' </summary>
	Private NotInheritable Class GridInfo
		Private _RowCount As Integer
		Private _ColumnCount As Integer
		Private _TriangleCount As Long

		Friend Sub New(rows As Integer, columns As Integer, triangles As Long)
			_RowCount = rows
			_ColumnCount = columns
			_TriangleCount = triangles
		End Sub

		Friend ReadOnly Property RowCount As Integer
			Get
				Return _RowCount
			End Get
		End Property

		Friend ReadOnly Property ColumnCount As Integer
			Get
				Return _ColumnCount
			End Get
		End Property

		Friend ReadOnly Property TriangleCount As Long
			Get
				Return _TriangleCount
			End Get
		End Property
	End Class

	''' <summary>
	''' Small values store their cell index with IsLarge False; other values store their raw IEEE
	''' bits with IsLarge True. Adjacent bit patterns are not adjacent cells, which is why
	''' HasEquivalent probes no offsets for large values.
	''' </summary>
	Private Structure CoordinateBucket
		Friend ReadOnly Value As Long
		Friend ReadOnly IsLarge As Boolean

		Private Sub New(bucketValue As Long, isLargeCoordinate As Boolean)
			Me.Value = bucketValue
			Me.IsLarge = isLargeCoordinate
		End Sub

		Friend Shared Function Create(coordinate As Double) As CoordinateBucket
			' Example: 1.0 maps to cell 67108864, and 1.0 + 1e-8 stays in that cell (67108864.67
			' floored). 0.99999999 lands in the adjacent cell 67108863.
			If Math.Abs(coordinate) < SmallCoordinateLimit Then Return New CoordinateBucket(CLng(Math.Floor(coordinate * QuantizationScale)), False)
			Return New CoordinateBucket(BitConverter.DoubleToInt64Bits(coordinate), True)
		End Function
	End Structure

	''' <summary>
	''' Dictionary key made of four bucket values and the mode mask; Equals and GetHashCode use the
	''' same five fields, so equal keys always hash alike.
	''' </summary>
	Private Structure SegmentBucketKey
		Implements IEquatable(Of SegmentBucketKey)

		Private ReadOnly first As Long
		Private ReadOnly second As Long
		Private ReadOnly third As Long
		Private ReadOnly fourth As Long
		Private ReadOnly mask As Integer

		Friend Sub New(firstValue As Long, secondValue As Long, thirdValue As Long, fourthValue As Long, modeMask As Integer)
			first = firstValue
			second = secondValue
			third = thirdValue
			fourth = fourthValue
			mask = modeMask
		End Sub

		Public Overloads Function Equals(other As SegmentBucketKey) As Boolean Implements IEquatable(Of SegmentBucketKey).Equals
			Return first = other.first AndAlso second = other.second AndAlso third = other.third AndAlso fourth = other.fourth AndAlso mask = other.mask
		End Function

		Public Overrides Function Equals(value As Object) As Boolean
			Return TypeOf value Is SegmentBucketKey AndAlso Equals(CType(value, SegmentBucketKey))
		End Function

		Public Overrides Function GetHashCode() As Integer
			Return ComputeBucketHash(first, second, third, fourth, mask)
		End Function
	End Structure

End Class
