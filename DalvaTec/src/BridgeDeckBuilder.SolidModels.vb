Imports Topomatic.Cad.Foundation
Imports Topomatic.Visualization
Imports Topomatic.Visualization.Runtime
Imports NetTopologySuite.Geometries
Imports System.Math

Partial Public NotInheritable Class BridgeDeckBuilder

	''' <summary>
	'''   Создает статическое 3D-тело из верхней сетки и равномерной постоянной толщины.
	''' </summary>
	''' <param name="name">Имя элемента.</param>
	''' <param name="top">Верхние треугольники с локальными координатами.</param>
	''' <param name="thickness">Толщина тела.</param>
	''' <returns>3D-тело слоя.</returns>
	Private Shared Function CreateSolidEntityFromTriangles(
		name As String,
		top As List(Of BeamTopTriangle),
		thickness As Double
	) As DwgModel3DElement

		If (top Is Nothing) OrElse (top.Count = 0) Then
			Throw New InvalidOperationException(
				"Недостаточно сечений для построения слоя «" & name & "».")
		End If
		' NaN fails the <= test, so the IsFinite check is what rejects it.
		If (thickness <= 0.0) OrElse (Not IsFinite(thickness)) Then
			Throw New InvalidOperationException(
				"Толщина слоя «" & name & "» должна быть положительной.")
		End If
		ValidateTriangleTopology(top, Nothing)

		' All vertices are stored relative to the first top vertex, and CreateIndexedSolidModel
		' places the element back at this point through Position.
		Dim origin As Vector3D = top(0).A
		Dim triangles As New List(Of Vector3D())
		' The bottom is the top moved straight down, so thickness is measured vertically, not
		' along the surface normal.
		Dim bottomOffset As New Vector3D(0.0, 0.0, thickness)

		For Each topTriangle As BeamTopTriangle In top
			Dim firstTop As Vector3D = topTriangle.A - origin
			Dim secondTop As Vector3D = topTriangle.B - origin
			Dim thirdTop As Vector3D = topTriangle.C - origin
			triangles.Add(New Vector3D() {firstTop, secondTop, thirdTop})
			' The reversed vertex order makes the bottom face point away from the top, outward of
			' the body.
			triangles.Add(New Vector3D() {
				thirdTop - bottomOffset,
				secondTop - bottomOffset,
				firstTop - bottomOffset})
		Next

		' Walls are built only on edges used by a single triangle, because interior edges are
		' shared and need none.
		For Each boundaryEdge As MeshBoundaryEdge In GetBoundaryEdges(top)
			Dim firstTop As Vector3D = boundaryEdge.First - origin
			Dim secondTop As Vector3D = boundaryEdge.Second - origin
			' The top triangle runs from First to Second, so the wall runs from Second to First.
			' Each shared edge is then traversed in opposite directions by its two faces, as a
			' closed shell needs. The quad between the edge and its lowered copy is split into two
			' triangles.
			triangles.Add(New Vector3D() {secondTop, firstTop, firstTop - bottomOffset})
			triangles.Add(New Vector3D() {
				firstTop - bottomOffset,
				secondTop - bottomOffset,
				secondTop})
		Next

		Return CreateIndexedSolidModel(name, origin, triangles)
	End Function

	''' <summary>
	'''   Находит граничные ребра и проверяет, что проекция сетки не имеет неманифольдных ребер.
	''' </summary>
	''' <param name="triangles">Верхние треугольники с абсолютными координатами.</param>
	''' <returns>Граничные ребра верхней поверхности.</returns>
	Private Shared Function GetBoundaryEdges(triangles As IEnumerable(Of BeamTopTriangle)) _
	As List(Of MeshBoundaryEdge)

		' Edges are keyed by plan X and Y only, so vertices that differ only in Z count as one.
		Dim edges As New Dictionary(Of MeshEdgeKey, MeshBoundaryEdge)()

		For Each triangle As BeamTopTriangle In triangles
			RegisterMeshBoundaryEdge(edges, triangle.A, triangle.B)
			RegisterMeshBoundaryEdge(edges, triangle.B, triangle.C)
			RegisterMeshBoundaryEdge(edges, triangle.C, triangle.A)
		Next

		' Three or more triangles on one plan edge cannot be closed by vertical walls.
		If edges.Values.Any(Function(edge As MeshBoundaryEdge) _
			edge.Count > 2) Then

			Throw New InvalidOperationException(
				"Сетка слоя имеет неманифольдную границу.")
		End If
		Return edges.Values.Where(Function(edge As MeshBoundaryEdge) _
			edge.Count = 1).ToList()
	End Function

	''' <summary>
	'''   Регистрирует ребро в проекции сетки верхней поверхности.
	''' </summary>
	''' <param name="edges">Словарь ребер по вершинам в плане.</param>
	''' <param name="first">Первая вершина ребра.</param>
	''' <param name="second">Вторая вершина ребра.</param>
	Private Shared Sub RegisterMeshBoundaryEdge(
		edges As Dictionary(Of MeshEdgeKey, MeshBoundaryEdge),
		first As Vector3D,
		second As Vector3D
	)

		Dim key As New MeshEdgeKey(
			New MeshVertexKey(first.X, first.Y),
			New MeshVertexKey(second.X, second.Y))
		Dim edge As MeshBoundaryEdge = Nothing
		If edges.TryGetValue(key, edge) Then
			edge.Count += 1
		Else
			' The stored edge keeps the direction of the first triangle that registers it. For a
			' boundary edge that is its only triangle.
			edges.Add(key, New MeshBoundaryEdge(first, second))
		End If
	End Sub

	''' <summary>
	'''   Возвращает замкнутые контуры верхней поверхности.
	''' </summary>
	''' <param name="triangles">Верхние треугольники.</param>
	''' <returns>Контуры в абсолютных 3D-координатах.</returns>
	Private Shared Function GetBoundaryLoops(
		triangles As List(Of BeamTopTriangle)
	) As List(Of List(Of Vector3D))

		Dim edges As List(Of MeshBoundaryEdge) = GetBoundaryEdges(triangles)
		Dim result As New List(Of List(Of Vector3D))()
		Do While edges.Count > 0
			Dim firstEdge As MeshBoundaryEdge = edges(0)
			edges.RemoveAt(0)
			Dim [loop] As New List(Of Vector3D) From {
				firstEdge.First,
				firstEdge.Second
			}
			Dim start As New MeshVertexKey(
				firstEdge.First.X,
				firstEdge.First.Y)
			Dim current As New MeshVertexKey(
				firstEdge.Second.X,
				firstEdge.Second.Y)
			' Boundary edges are chained head to tail by plan position, and the first matching
			' edge in list order is taken.
			Do While Not current.Equals(start)
				Dim index As Integer = edges.FindIndex(
					Function(candidate As MeshBoundaryEdge) _
						New MeshVertexKey(
							candidate.First.X,
							candidate.First.Y).Equals(current))
				' No remaining edge starts at the current end point, so the chain cannot close.
				If index < 0 Then
					Throw New InvalidOperationException(
						"Граница обрезанной сетки не замкнута.")
				End If
				Dim edge As MeshBoundaryEdge = edges(index)
				edges.RemoveAt(index)
				current = New MeshVertexKey(
					edge.Second.X,
					edge.Second.Y)
				' The start vertex is already first in the loop, so it is not added again.
				If Not current.Equals(start) Then
					[loop].Add(edge.Second)
				End If
			Loop
			result.Add([loop])
		Loop
		Return result
	End Function

	''' <summary>
	'''   Добавляет невырожденный треугольник ленточного диапазона.
	''' </summary>
	''' <param name="result">Список треугольников.</param>
	''' <param name="first">Первая вершина.</param>
	''' <param name="second">Вторая вершина.</param>
	''' <param name="third">Третья вершина.</param>
	Private Shared Sub AddStripTriangle(
		result As List(Of BeamTopTriangle),
		first As Vector3D,
		second As Vector3D,
		third As Vector3D
	)

		Dim area As Double = SignedArea(first.Pos, second.Pos, third.Pos)
		If Not IsFinite(area) Then
			Throw New InvalidOperationException(
				"Поверхность содержит некорректный треугольник.")
		End If
		' Triangles collinear in plan are skipped.
		If area = 0.0 Then
			Return
		End If
		' A negative area means clockwise, so two vertices are swapped to make every triangle
		' counterclockwise in plan.
		If area < 0.0 Then
			Dim temp As Vector3D = second
			second = third
			third = temp
		End If
		result.Add(New BeamTopTriangle(first, second, third))
	End Sub

	''' <summary>
	'''   Создает проекционный полигон верхнего треугольника.
	''' </summary>
	''' <param name="factory">Фабрика геометрии.</param>
	''' <param name="triangle">Треугольник в абсолютных координатах.</param>
	''' <returns>Треугольный полигон.</returns>
	Private Shared Function CreateTrianglePolygon(
		factory As GeometryFactory,
		triangle As BeamTopTriangle
	) As Polygon

		' The ring repeats the first coordinate to close it, as NetTopologySuite requires. Z is
		' dropped.
		Return factory.CreatePolygon(factory.CreateLinearRing(New Coordinate() {
			New Coordinate(triangle.A.X, triangle.A.Y),
			New Coordinate(triangle.B.X, triangle.B.Y),
			New Coordinate(triangle.C.X, triangle.C.Y),
			New Coordinate(triangle.A.X, triangle.A.Y)}))
	End Function

	''' <summary>
	'''   Scale of the fixed precision model the zone overlays run in: one micrometre, as the other
	'''   overlays of the deck builder.
	''' </summary>
	Private Const FixedPrecisionScale As Double = 1000000.0R

	''' <summary>
	'''   Offsets closer than one grid step of the fixed precision model count as equal.
	''' </summary>
	Private Const FixedAssemblyExtensionTolerance As Double = 1.0R / FixedPrecisionScale

	Private Shared Function ToPolygon(triangle As BeamTopTriangle) As Polygon
		Return CreateTrianglePolygon(New GeometryFactory(), triangle)
	End Function

	''' <summary>
	'''   The gap between |value| and the next larger Double, so tolerances grow with the size of
	'''   the coordinates.
	''' </summary>
	Private Shared Function CoordinateUlp(value As Double) As Double
		Dim magnitude As Double = Abs(value)
		Return BitConverter.Int64BitsToDouble(BitConverter.DoubleToInt64Bits(magnitude) + 1L) - magnitude
	End Function

	''' <summary>
	'''   Разворачивает результат NTS в полигоны.
	''' </summary>
	''' <param name="geometry">Геометрия NTS.</param>
	''' <returns>Полигоны геометрии.</returns>
	Private Shared Function GetPolygons(geometry As Geometry) As List(Of Polygon)

		Dim result As New List(Of Polygon)()
		CollectPolygons(geometry, result)
		Return result
	End Function

	''' <summary>
	'''   Рекурсивно добавляет полигоны геометрии NTS.
	''' </summary>
	''' <param name="geometry">Геометрия NTS.</param>
	''' <param name="result">Накапливаемые полигоны.</param>
	Private Shared Sub CollectPolygons(
		geometry As Geometry,
		result As List(Of Polygon)
	)

		If (geometry Is Nothing) OrElse geometry.IsEmpty Then
			Return
		End If
		Dim polygon As Polygon = TryCast(geometry, Polygon)
		If polygon IsNot Nothing Then
			result.Add(polygon)
			Return
		End If
		For index As Integer = 0 To geometry.NumGeometries - 1
			Dim child As Geometry = geometry.GetGeometryN(index)
			' In NetTopologySuite, GetGeometryN returns the geometry itself for a single geometry.
			' Without this guard a point or line would recurse forever. Non-polygonal parts are
			' dropped.
			If Not ReferenceEquals(child, geometry) Then
				CollectPolygons(child, result)
			End If
		Next
	End Sub

	''' <summary>
	'''   Возвращает вершину выравнивающего слоя, сохраняя совпавшие колонки сетки.
	''' </summary>
	''' <param name="coordinate">Координата на сетке отметки верха.</param>
	''' <param name="deckTriangle">Треугольник верха моста.</param>
	''' <param name="beamTriangle">Треугольник верха балки.</param>
	''' <param name="vertices">Накопленные вершины выравнивающего слоя.</param>
	''' <param name="element">Обрабатываемый элемент.</param>
	''' <returns>Вершина локальной поверхности выравнивающего слоя.</returns>
	Private Shared Function GetLevelingVertex(
		coordinate As Coordinate,
		deckTriangle As BeamTopTriangle,
		beamTriangle As BeamTopTriangle,
		vertices As Dictionary(Of LevelingVertexKey, LevelingVertex),
		element As BridgeDeckElement
	) As LevelingVertex

		Dim position As New Vector2D(coordinate.X, coordinate.Y)
		Dim deckElevation As Double = InterpolateTriangleElevation(
			position,
			deckTriangle)
		Dim beamElevation As Double = InterpolateTriangleElevation(
			position,
			beamTriangle)
		Dim thickness As Double = deckElevation - beamElevation
		If (Not IsFinite(thickness)) OrElse thickness < -GeometryTolerance Then
			Throw New InvalidOperationException(
				"Вычисленная толщина выравнивающего слоя элемента «" &
					element.Name & "» отрицательна.")
		End If

		' A thickness that is negative by no more than the tolerance is accepted, and Min puts the
		' bottom at the deck elevation. Example: deck 10.0 and beam 10.0000005 give thickness
		' -0.0000005, bottom 10.0, zero height.
		Dim bottomElevation As Double = Min(deckElevation, beamElevation)
		' The key holds the plan point and both elevations, so neighbouring faces reuse the same
		' vertex and their shared edges are counted together.
		Dim key As New LevelingVertexKey(
			position,
			deckElevation,
			bottomElevation)
		Dim result As LevelingVertex = Nothing
		If vertices.TryGetValue(key, result) Then
			Return result
		End If
		result = New LevelingVertex(
			key,
			New Vector3D(position, deckElevation),
			New Vector3D(position, bottomElevation))
		vertices.Add(key, result)
		Return result
	End Function

	''' <summary>
	'''   Интерполирует отметку поверхности в треугольнике барицентрическими координатами.
	''' </summary>
	''' <param name="position">Проверяемая точка в плане.</param>
	''' <param name="triangle">Треугольник в абсолютных координатах.</param>
	''' <returns>Абсолютная отметка поверхности.</returns>
	Private Shared Function InterpolateTriangleElevation(
		position As Vector2D,
		triangle As BeamTopTriangle
	) As Double

		' This equals twice the signed plan area of A, B, C. Zero means the triangle is degenerate
		' in plan.
		Dim denominator As Double =
			(triangle.B.Y - triangle.C.Y) *
			(triangle.A.X - triangle.C.X) +
			(triangle.C.X - triangle.B.X) *
			(triangle.A.Y - triangle.C.Y)
		If (Not IsFinite(denominator)) OrElse denominator = 0.0 Then
			Throw New InvalidOperationException(
				"Поверхность содержит вырожденный треугольник.")
		End If

		Dim first As Double =
			((triangle.B.Y - triangle.C.Y) *
				(position.X - triangle.C.X) +
			(triangle.C.X - triangle.B.X) *
				(position.Y - triangle.C.Y)) /
			denominator
		Dim second As Double =
			((triangle.C.Y - triangle.A.Y) *
				(position.X - triangle.C.X) +
			(triangle.A.X - triangle.C.X) *
				(position.Y - triangle.C.Y)) /
			denominator
		' Example: A(0,0,1), B(1,0,2), C(0,1,3) at (0.25,0.25) gives denominator 1, weights 0.5,
		' 0.25 and 0.25, and elevation 1.75. A point outside the triangle gets a negative weight
		' and is extrapolated.
		Dim third As Double = 1.0 - first - second
		Dim result As Double =
			first * triangle.A.Z +
			second * triangle.B.Z +
			third * triangle.C.Z
		If Not IsFinite(result) Then
			Throw New InvalidOperationException(
				"Отметка поверхности слоя некорректна.")
		End If
		Return result
	End Function

	''' <summary>
	'''   Добавляет треугольник выравнивающего слоя.
	''' </summary>
	''' <param name="first">Первая вершина треугольника.</param>
	''' <param name="second">Вторая вершина треугольника.</param>
	''' <param name="third">Третья вершина треугольника.</param>
	''' <param name="faces">Накопленные треугольники слоя.</param>
	''' <param name="edges">Накопленные ребра границы.</param>
	''' <returns>True, если треугольник добавлен.</returns>
	Private Shared Function AddLevelingFace(
		first As LevelingVertex,
		second As LevelingVertex,
		third As LevelingVertex,
		faces As List(Of LevelingFace),
		edges As Dictionary(Of LevelingEdgeKey, LevelingBoundaryEdge)
	) As Boolean

		' A face whose three vertices all have thickness within tolerance is dropped, since its
		' top and bottom would coincide.
		If Max(
			first.Top.Z - first.Bottom.Z,
			Max(
				second.Top.Z - second.Bottom.Z,
				third.Top.Z - third.Bottom.Z)) <= GeometryTolerance Then

			Return False
		End If

		Dim area As Double = SignedArea(
			first.Top.Pos,
			second.Top.Pos,
			third.Top.Pos)
		If Not IsFinite(area) Then
			Throw New InvalidOperationException(
				"Поверхность содержит некорректный треугольник.")
		End If
		If area = 0.0 Then
			Return False
		End If
		If area < 0.0 Then
			Dim buffer As LevelingVertex = second
			second = third
			third = buffer
		End If

		' Edges are registered after the swap, so a boundary edge keeps the counterclockwise
		' direction of its only face. The wall winding in CreateLevelingModel relies on this.
		Dim face As New LevelingFace(first, second, third)
		faces.Add(face)
		RegisterLevelingEdge(first, second, face.Center, edges)
		RegisterLevelingEdge(second, third, face.Center, edges)
		RegisterLevelingEdge(third, first, face.Center, edges)
		Return True
	End Function

	''' <summary>
	'''   Регистрирует ребро в границе выравнивающего слоя.
	''' </summary>
	''' <param name="first">Первая вершина ребра.</param>
	''' <param name="second">Вторая вершина ребра.</param>
	''' <param name="center">Центральная вершина треугольника.</param>
	''' <param name="edges">Словарь ребер.</param>
	Private Shared Sub RegisterLevelingEdge(
		first As LevelingVertex,
		second As LevelingVertex,
		center As Vector3D,
		edges As Dictionary(Of LevelingEdgeKey, LevelingBoundaryEdge)
	)

		Dim key As New LevelingEdgeKey(first.Key, second.Key)
		Dim edge As LevelingBoundaryEdge = Nothing
		If edges.TryGetValue(key, edge) Then
			edge.Count += 1
		Else
			edges.Add(key, New LevelingBoundaryEdge(first, second, center))
		End If
	End Sub

	''' <summary>
	'''   Строит проверенное замкнутое тело по грани отметки верха и грани балки.
	''' </summary>
	''' <param name="name">Имя элемента.</param>
	''' <param name="faces">Треугольники верха выравнивающего слоя.</param>
	''' <param name="edges">Граничные ребра сетки.</param>
	''' <returns>Тело выравнивающего слоя.</returns>
	Private Shared Function CreateLevelingModel(
		name As String,
		faces As List(Of LevelingFace),
		edges As Dictionary(Of LevelingEdgeKey, LevelingBoundaryEdge)
	) As DwgModel3DElement

		' faces must not be empty, otherwise faces(0) fails.
		Dim origin As Vector3D = faces(0).First.Top
		Dim triangles As New List(Of Vector3D())
		For Each face As LevelingFace In faces
			triangles.Add(New Vector3D() {
				face.First.Top - origin,
				face.Second.Top - origin,
				face.Third.Top - origin})
			triangles.Add(New Vector3D() {
				face.Third.Bottom - origin,
				face.Second.Bottom - origin,
				face.First.Bottom - origin})
		Next

		' An interior edge is counted twice and needs no wall. More than two faces on one edge
		' cannot be closed.
		For Each edge As LevelingBoundaryEdge In edges.Values
			If edge.Count = 2 Then
				Continue For
			End If
			If edge.Count <> 1 Then
				Throw New InvalidOperationException(
					"Сетка выравнивающего слоя имеет неманифольдную границу.")
			End If
			Dim firstTop As Vector3D = edge.First.Top - origin
			Dim secondTop As Vector3D = edge.Second.Top - origin
			Dim firstBottom As Vector3D = edge.First.Bottom - origin
			Dim secondBottom As Vector3D = edge.Second.Bottom - origin
			' Where an endpoint has zero thickness, its top and bottom coincide. If they map to
			' the same indexed vertex, one wall triangle has a repeated vertex and
			' AddIndexedSolidFace skips it.
			triangles.Add(New Vector3D() {
				secondTop,
				firstTop,
				firstBottom})
			triangles.Add(New Vector3D() {
				firstBottom,
				secondBottom,
				secondTop})
		Next

		Return CreateIndexedSolidModel(name, origin, triangles)
	End Function

	''' <summary>
	'''   Создает замкнутое тело и связывает одинаковые точки общими B-Rep-ребрами.
	''' </summary>
	''' <param name="name">Имя элемента.</param>
	''' <param name="origin">Локальное начало координат.</param>
	''' <param name="triangles">Треугольные грани тела.</param>
	''' <returns>Проверенное 3D-тело.</returns>
	Private Shared Function CreateIndexedSolidModel(
		name As String,
		origin As Vector3D,
		triangles As IEnumerable(Of Vector3D())
	) As DwgModel3DElement

		Dim shell As New Brep.Shell()
		Dim vertices As New Dictionary(Of SolidVertexKey, IndexedSolidVertex)()
		Dim edges As New Dictionary(Of IndexedSolidEdgeKey, Brep.Edge)()
		For Each points As Vector3D() In triangles
			AddIndexedSolidFace(shell, vertices, edges, points)
		Next

		' Every edge must bound exactly two faces. No edges at all means every face was skipped.
		If (edges.Count = 0) OrElse
			(edges.Values.Any(Function(edge As Brep.Edge) _
			edge.FacesCount <> 2)) OrElse
			(Not Brep.Tools.IsSolid(shell)) Then

			Throw New InvalidOperationException(
				"Не удалось создать замкнутое тело слоя «" &
					name & "».")
		End If
		Dim volume As Double
		Dim centroid As Vector3D
		Dim first As Vector3D
		Dim second As Vector3D
		Brep.Tools.MassProperties(
			shell,
			volume,
			centroid,
			first,
			second)
		' A volume that is zero, negative or not finite rejects the body.
		If (Not IsFinite(volume)) OrElse volume <= 0.0 Then
			Throw New InvalidOperationException(
				"Не удалось создать тело слоя «" & name &
					"» с положительным объемом.")
		End If
		Dim solid As New StaticSolidElement(
			name,
			"SmdxElement",
			New ImProperties(),
			shell,
			New ImDocuments()) With {
			.Origin = Vector3D.Empty}

		Return New DwgModel3DElement() With {
			.Position = origin,
			.Element = solid}
	End Function

	''' <summary>
	'''   Добавляет треугольную грань, повторно используя общие вершины B-Rep.
	''' </summary>
	''' <param name="shell">Оболочка B-Rep.</param>
	''' <param name="vertices">Словарь индексированных вершин.</param>
	''' <param name="edges">Словарь B-Rep-ребер по идентификаторам вершин.</param>
	''' <param name="points">Локальные координаты треугольника.</param>
	Private Shared Sub AddIndexedSolidFace(
		shell As Brep.Shell,
		vertices As Dictionary(Of SolidVertexKey, IndexedSolidVertex),
		edges As Dictionary(Of IndexedSolidEdgeKey, Brep.Edge),
		points As Vector3D()
	)

		If (points Is Nothing) OrElse (points.Length <> 3) Then
			Throw New InvalidOperationException(
				"Грань тела слоя должна иметь три вершины.")
		End If
		Dim indexed() As IndexedSolidVertex = points.Select(
			Function(point As Vector3D) _
			GetIndexedSolidVertex(shell, vertices, point)).ToArray()
		' Triangles with a repeated vertex or collinear vertices are skipped silently. If that
		' leaves a gap, the closure check in CreateIndexedSolidModel rejects the body.
		If (indexed(0).Id = indexed(1).Id) OrElse
			(indexed(1).Id = indexed(2).Id) OrElse
			(indexed(2).Id = indexed(0).Id) Then

			Return
		End If
		Dim firstDirection As Vector3D =
			indexed(1).Position - indexed(0).Position
		Dim secondDirection As Vector3D =
			indexed(2).Position - indexed(0).Position
		Dim crossX As Double =
			firstDirection.Y * secondDirection.Z -
			firstDirection.Z * secondDirection.Y
		Dim crossY As Double =
			firstDirection.Z * secondDirection.X -
			firstDirection.X * secondDirection.Z
		Dim crossZ As Double =
			firstDirection.X * secondDirection.Y -
			firstDirection.Y * secondDirection.X
		Dim squaredCross As Double =
			crossX * crossX + crossY * crossY + crossZ * crossZ
		If (Not IsFinite(squaredCross)) Then
			Throw New InvalidOperationException(
				"Грань тела слоя содержит некорректные координаты.")
		End If
		If squaredCross = 0.0 Then
			Return
		End If
		Dim normal As Vector3D = Vector3D.Normalize(firstDirection)
		Dim xAxis As Vector3D = Vector3D.Normalize(
			Vector3D.Cross(
				Vector3D.Normalize(Vector3D.Cross(
					firstDirection,
					secondDirection)),
				normal))
		Dim face As New Brep.Face() With {
			.Plane = New Brep.Plane(
				indexed(0).Position,
				normal,
				xAxis)}
		Dim [loop] As Brep.Loop = face.Loops.Add()
		For index As Integer = 0 To 2
			Dim first As IndexedSolidVertex = indexed(index)
			Dim second As IndexedSolidVertex = indexed(
				(index + 1) Mod 3)
			Dim edgeKey As New IndexedSolidEdgeKey(
				first.Id,
				second.Id)
			Dim edge As Brep.Edge = Nothing
			Dim inverted As Boolean
			' A second face on the same vertex pair reuses the stored Brep edge. If this face runs
			' it from end to start, the edge is added inverted.
			If edges.TryGetValue(edgeKey, edge) Then
				If Object.ReferenceEquals(edge.Start, first.Vertex) AndAlso
					Object.ReferenceEquals(edge.End, second.Vertex) Then

					inverted = False
				ElseIf Object.ReferenceEquals(edge.Start, second.Vertex) AndAlso
					Object.ReferenceEquals(edge.End, first.Vertex) Then

					inverted = True
				Else
					Throw New InvalidOperationException(
						"Ребро тела слоя ссылается на другие вершины.")
				End If
			Else
				edge = shell.Edges.Add(first.Vertex, second.Vertex)
				edges.Add(edgeKey, edge)
				inverted = False
			End If
			[loop].Add(edge, inverted)
		Next
		If Not [loop].IsValid() Then
			Throw New InvalidOperationException(
				"Контур грани тела слоя некорректен.")
		End If
		shell.Faces.Add(face)
	End Sub

	''' <summary>
	'''   Возвращает индексированную вершину B-Rep.
	''' </summary>
	''' <param name="shell">Оболочка B-Rep.</param>
	''' <param name="vertices">Словарь вершин.</param>
	''' <param name="position">Локальная позиция.</param>
	''' <returns>Индексированная вершина.</returns>
	Private Shared Function GetIndexedSolidVertex(
		shell As Brep.Shell,
		vertices As Dictionary(Of SolidVertexKey, IndexedSolidVertex),
		position As Vector3D
	) As IndexedSolidVertex

		Dim key As New SolidVertexKey(position)
		Dim vertex As IndexedSolidVertex = Nothing
		If vertices.TryGetValue(key, vertex) Then
			Return vertex
		End If
		' Ids follow insertion order 0, 1, 2 and so on. They are unique within one body because
		' the dictionary is created per body.
		vertex = New IndexedSolidVertex(
			vertices.Count,
			shell.Vertices.Add(position),
			position)
		vertices.Add(key, vertex)
		Return vertex
	End Function

	''' <summary>
	'''   Возвращает удвоенную ориентированную площадь треугольника в плане.
	''' </summary>
	''' <param name="first">Первая точка.</param>
	''' <param name="second">Вторая точка.</param>
	''' <param name="third">Третья точка.</param>
	''' <returns>Удвоенная площадь.</returns>
	Private Shared Function SignedArea(
		first As Vector2D,
		second As Vector2D,
		third As Vector2D
	) As Double

		' Example: (0,0), (1,0), (0,1) gives 1*1 - 0*0 = 1, twice the area 0.5. A positive value
		' means counterclockwise.
		Return (second.X - first.X) * (third.Y - first.Y) -
			(second.Y - first.Y) * (third.X - first.X)
	End Function

#Region "Грид"

	''' <summary>
	'''   Строит сеточные линии между двумя кривыми.
	''' </summary>
	''' <param name="inner">Внутренняя кривая.</param>
	''' <param name="outer">Наружная кривая.</param>
	''' <returns>Набор колонок по две-три вершины.</returns>
	Private Shared Function CreateTwoColumnGrid(
		inner As List(Of Vector3D),
		outer As List(Of Vector3D)
	) As List(Of List(Of Vector3D))

		Return CreateSectionGrid(inner, Nothing, outer)
	End Function

	''' <summary>
	'''   Строит сеточные линии секции с необязательной точкой перелома.
	''' </summary>
	''' <param name="inner">Внутренняя кривая.</param>
	''' <param name="breakPoints">Точки перелома или Nothing.</param>
	''' <param name="outer">Наружная кривая.</param>
	''' <returns>Набор колонок по две-три вершины.</returns>
	Private Shared Function CreateSectionGrid(
		inner As List(Of Vector3D),
		breakPoints As List(Of Vector3D),
		outer As List(Of Vector3D)
	) As List(Of List(Of Vector3D))

		Dim result As New List(Of List(Of Vector3D))()
		' breakPoints and outer are read by inner's index, so they need at least inner.Count
		' entries. An empty inner gives no columns.
		For index As Integer = 0 To inner.Count - 1

			Dim column As New List(Of Vector3D) From {inner(index)}
			If breakPoints IsNot Nothing Then
				column.Add(breakPoints(index))
			End If
			column.Add(outer(index))
			result.Add(column)
		Next
		Return result
	End Function

#End Region

End Class
