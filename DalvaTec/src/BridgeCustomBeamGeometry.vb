' Turns a beam description made of cross-section stations along a normalized length into a
' validated closed triangle mesh, and then into a B-Rep shell. Every public entry first runs
' NormalizeAndValidate, which copies the stations, fixes ring winding, requires all stations to
' share one ring and vertex layout, and probes the linear morph between neighbouring stations at
' critical fractions for self-intersection. CreateMesh picks subdivisions from edge twist and
' proves that the contours leave enough room for that approximation. It then lofts side strips
' between refined sections and triangulates both end caps. CreateShell expects a mesh with
' positive volume, such as CreateMesh returns, and rebuilds it as faces that share edges. Section
' points use Y and Z, and the beam axis becomes X only in the mesh.
Imports NetTopologySuite
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.Operation.Valid
Imports NetTopologySuite.Precision
Imports NetTopologySuite.Triangulate.Polygon
Imports Topomatic.Cad.Foundation
Imports Topomatic.Cad.Foundation.Brep

Public NotInheritable Class BridgeCustomBeamGeometry
    ''' <summary>
    ''' Two section coordinates closer than this on each axis count as equal; the same value merges
    ''' nearby critical fractions and sets the shortest edge length allowed during a morph.
    ''' </summary>
    Private Const CoordinateTolerance As Double = 0.000000001R
    ''' <summary>
    ''' Threshold below which ring areas, quadratic coefficients, mesh volumes and loft errors are
    ''' treated as zero.
    ''' </summary>
    Private Const AreaTolerance As Double = 0.000000000001R
    ''' <summary>
    ''' Largest allowed deviation of the flat side triangles, measured through edge warp;
    ''' CreateLoftSubdivisions sizes the subdivisions from it.
    ''' </summary>
    Private Const LoftTolerance As Double = 0.0001R
    ''' <summary>
    ''' Size limits make oversized input fail with an exception; the mesh limits are checked against
    ''' a prediction before any mesh vertex is created.
    ''' </summary>
    Private Const MaximumCoordinate As Double = 1000000.0R
    Private Const MaximumLength As Double = 10000000.0R
    Private Const MaximumStations As Integer = 64
    ''' <summary>
    ''' One outer ring plus at most sixteen holes.
    ''' </summary>
    Private Const MaximumRingsPerStation As Integer = 17
    Private Const MaximumVerticesPerRing As Integer = 512
    Private Const MaximumVerticesPerStation As Integer = 512
    ''' <summary>
    ''' Caps both the number of critical fractions per station pair and the number of evaluations in
    ''' one ProveLoftClearance run.
    ''' </summary>
    Private Const MaximumCriticalFractions As Integer = 4096
    Private Const MaximumLoftSubdivisions As Integer = 4096
    Private Const MaximumMeshVertices As Integer = 250000
    Private Const MaximumMeshTriangles As Integer = 500000
    ''' <summary>
    ''' Default factory shared by every polygon built from a section for validation, clearance
    ''' measurement and cap triangulation.
    ''' </summary>
    Private Shared ReadOnly Factory As New GeometryFactory()

    ''' <summary>
    ''' Private constructor, since the class exposes only Shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Проверяет, что описание пользовательской балки корректно и может быть превращено в замкнутое тело.</summary>
    Public Shared Sub Validate(ByVal definition As BridgeCustomBeamDefinition)
        ' The canonical copy is discarded; only the exceptions matter here.
        NormalizeAndValidate(definition)
    End Sub

    ''' <summary>Возвращает нормализованную копию описания без мутации входного объекта.</summary>
    Friend Shared Function Canonicalize(ByVal definition As BridgeCustomBeamDefinition) As BridgeCustomBeamDefinition
        ' The result is built from new objects, so later changes to it never reach the caller's
        ' definition.
        Return NormalizeAndValidate(definition)
    End Function

    ''' <summary>Интерполирует сечение в нормализованном положении от 0 до 1.</summary>
    Public Shared Function Interpolate(ByVal definition As BridgeCustomBeamDefinition, ByVal normalizedPosition As Double) As BridgeCustomBeamStation
        RequireFinite(normalizedPosition, "normalizedPosition")
        If normalizedPosition < 0R OrElse normalizedPosition > 1R Then
            Throw New ArgumentOutOfRangeException(NameOf(normalizedPosition), "Положение сечения должно находиться в диапазоне от 0 до 1.")
        End If
        ' The whole definition is normalized and validated on every call, so each interpolation
        ' repeats the intermediate-section checks.
        Dim normalized As BridgeCustomBeamDefinition = NormalizeAndValidate(definition)
        ' Finds the first interval whose end is at or beyond the target. With stations at 0, 0.4
        ' and 1, position 0.7 gives interval 1, span 0.6 and local fraction 0.5; position 0 lands
        ' in interval 0 with fraction 0.
        For index As Integer = 0 To normalized.Stations.Count - 2
            Dim firstStation As BridgeCustomBeamStation = normalized.Stations(index)
            Dim secondStation As BridgeCustomBeamStation = normalized.Stations(index + 1)
            If normalizedPosition <= secondStation.Position Then
                ' Span cannot be zero because normalization requires strictly increasing
                ' positions.
                Dim span As Double = secondStation.Position - firstStation.Position
                Dim localFraction As Double = (normalizedPosition - firstStation.Position) / span
                Dim interpolated As BridgeCustomBeamStation = InterpolateStations(firstStation, secondStation, localFraction, normalizedPosition)
                ' The interpolated section is checked again, so a caller never receives a
                ' collapsed or self-intersecting section.
                ValidateStationGeometry(interpolated)
                Return interpolated
            End If
        Next
        Return CloneStation(normalized.Stations(normalized.Stations.Count - 1))
    End Function

    ''' <summary>Создает адаптивно оптимизированную mesh-модель по всей длине балки.</summary>
    Public Shared Function CreateMesh(ByVal definition As BridgeCustomBeamDefinition, ByVal actualLength As Double) As BridgeCustomBeamMesh
        RequireFinite(actualLength, "actualLength")
        If actualLength <= 0R OrElse actualLength > MaximumLength Then
            Throw New ArgumentOutOfRangeException(NameOf(actualLength), "Длина балки должна быть положительной и находиться в допустимом диапазоне.")
        End If
        Dim normalized As BridgeCustomBeamDefinition = NormalizeAndValidate(definition)
        Dim intervalSubdivisions() As Integer = Nothing
        ' Returns per-ring, per-edge subdivision counts shared by every section and fills
        ' intervalSubdivisions through ByRef with the number of sections per station interval.
        Dim edgeSubdivisions As List(Of Integer()) = CreateLoftSubdivisions(normalized, intervalSubdivisions, LoftTolerance)
        ' Runs before any mesh is built: it proves that, for the chosen subdivisions, the contours
        ' stay far enough apart for the flat triangles.
        ValidateLoftClearance(normalized, edgeSubdivisions, intervalSubdivisions)

        ' Refined vertex count of one section, summed over all rings and edges; every section gets
        ' this same count.
        Dim ringVertexCount As Integer = edgeSubdivisions.Sum(Function(ring As Integer()) ring.Sum())
        ' Number of sections along the beam: each interval contributes its subdivisions, and the
        ' final station adds one.
        Dim circumferentialSubdivisions As Integer = 1 + intervalSubdivisions.Sum()
        Dim predictedVertices As Long = CType(ringVertexCount, Long) * CType(circumferentialSubdivisions, Long)
        ' Two triangles per refined edge between consecutive sections, plus four per section
        ' vertex as room for the two caps. Example: 100 section vertices and interval subdivisions
        ' 3 and 2 give 6 sections, 600 vertices and 100·5·2 + 400 = 1400 triangles.
        Dim sideTriangles As Long = CType(ringVertexCount, Long) * CType(circumferentialSubdivisions - 1, Long) * 2L + CType(ringVertexCount, Long) * 4L
        If predictedVertices > MaximumMeshVertices OrElse sideTriangles > MaximumMeshTriangles Then
            Throw New ArgumentException("Для допуска 0,1 мм требуется слишком плотная сетка пользовательской балки.", NameOf(definition))
        End If

        Dim mesh As New BridgeCustomBeamMesh()
        Dim surfacePatchIdentities As New List(Of List(Of Object())) 'каждая пара соседних сечений образует непрерывный боковой патч; торцы не добавляются
        ' One Object per original edge and interval, repeated once per sub-edge, so the array
        ' index equals the refined edge index that AddRingSides passes on.
        For intervalIndex As Integer = 0 To normalized.Stations.Count - 2
            Dim ringPatchIdentities As New List(Of Object())
            For ringIndex As Integer = 0 To edgeSubdivisions.Count - 1
                Dim ringEdgePatchIdentities As New List(Of Object)
                For edgeIndex As Integer = 0 To edgeSubdivisions(ringIndex).Length - 1
                    ' A fresh Object serves only as an identity token compared by reference.
                    Dim patchIdentity As New Object()
                    For subdivisionIndex As Integer = 0 To edgeSubdivisions(ringIndex)(edgeIndex) - 1
                        ringEdgePatchIdentities.Add(patchIdentity)
                    Next
                Next
                ringPatchIdentities.Add(ringEdgePatchIdentities.ToArray())
            Next
            surfacePatchIdentities.Add(ringPatchIdentities)
        Next

        Dim rings As New List(Of BridgeCustomBeamStation)
        Dim ringIntervals As New List(Of Integer)
        ' Sections at fractions k/n for k = 0..n-1 include each interval's start station and
        ' exclude its end, which is the next interval's start; the last station is added after the
        ' loop.
        For stationIndex As Integer = 0 To normalized.Stations.Count - 2
            Dim firstStation As BridgeCustomBeamStation = normalized.Stations(stationIndex)
            Dim secondStation As BridgeCustomBeamStation = normalized.Stations(stationIndex + 1)
            For subdivision As Integer = 0 To intervalSubdivisions(stationIndex) - 1
                ' With 3 subdivisions the fractions are 0, 1/3 and 2/3.
                Dim localFraction As Double = subdivision / intervalSubdivisions(stationIndex)
                Dim position As Double = firstStation.Position + (secondStation.Position - firstStation.Position) * localFraction
                Dim interpolated As BridgeCustomBeamStation = InterpolateStations(firstStation, secondStation, localFraction, position)
                ValidateStationGeometry(interpolated)
                ' Refining with the shared edgeSubdivisions gives every section the same vertex
                ' count and order, which AddRingSides needs to pair vertex i with vertex i.
                rings.Add(RefineStation(interpolated, edgeSubdivisions))
                ' Records which interval this section starts, used to pick patch identities for
                ' the strip to the next section.
                ringIntervals.Add(stationIndex)
            Next
        Next
        ' The end station is used as normalized; NormalizeAndValidate has already checked it.
        rings.Add(RefineStation(normalized.Stations(normalized.Stations.Count - 1), edgeSubdivisions))

        Dim vertexIndices As New List(Of List(Of Integer())) 'для каждого кольца храним индексы вершин в общем массиве
        ' Each section appends its own vertices, so no vertex is shared between sections. Entry 0
        ' of each list is the outer ring, followed by the holes in order.
        For Each currentStation As BridgeCustomBeamStation In rings
            Dim ringIndices As New List(Of Integer()) From {AddRingVertices(mesh, currentStation.Position * actualLength, currentStation.Outer)} 'на данный момент перед нами точка во всем участке от 0 до 1, переводим ее в участок нашей длины коэффициентом
            For Each hole As List(Of BridgeCustomBeamPoint) In currentStation.Holes
                ringIndices.Add(AddRingVertices(mesh, currentStation.Position * actualLength, hole))
            Next
            vertexIndices.Add(ringIndices)
        Next

        ' Joins each section to the next with a strip of two triangles per refined edge: outer
        ' ring first, then each hole with the same index.
        For ringBoundary As Integer = 0 To rings.Count - 2
            Dim intervalIndex As Integer = ringIntervals(ringBoundary) 'номер боковой непрерывной поверхности равен номеру соседнего сечения
            AddRingSides(mesh, vertexIndices(ringBoundary)(0), vertexIndices(ringBoundary + 1)(0), BridgeCustomBeamTriangleKind.Outer, surfacePatchIdentities(intervalIndex)(0))
            For holeIndex As Integer = 1 To vertexIndices(ringBoundary).Count - 1
                AddRingSides(mesh, vertexIndices(ringBoundary)(holeIndex), vertexIndices(ringBoundary + 1)(holeIndex), BridgeCustomBeamTriangleKind.Hole, surfacePatchIdentities(intervalIndex)(holeIndex))
            Next
        Next

        ' Each cap gets its own identity token, separate from every side patch. The start cap is
        ' wound clockwise and the end cap counterclockwise in Y-Z, consistent with the side strips
        ' of a counterclockwise outer ring.
        AddCap(mesh, rings(0), vertexIndices(0), False, New Object())
        Dim endRingIndex As Integer = rings.Count - 1
        AddCap(mesh, rings(endRingIndex), vertexIndices(endRingIndex), True, New Object())
        ' Every undirected edge must be used by exactly two triangles in opposite directions
        ' before the volume is computed.
        ValidateClosedMesh(mesh)

        Dim volume As Double = SignedVolume(mesh)
        If Not IsFinite(volume) OrElse Math.Abs(volume) <= AreaTolerance Then
            Throw New InvalidOperationException("Сетка пользовательской балки имеет нулевой объем.")
        End If
        ' A negative volume means the consistent winding faces inward; swapping B and C in every
        ' triangle reverses it and gives the positive volume that CreateShell requires.
        If volume < 0R Then
            For Each triangle As BridgeCustomBeamTriangle In mesh.Triangles
                Dim second As Integer = triangle.B
                triangle.B = triangle.C
                triangle.C = second
            Next
        End If
        Return mesh
    End Function

    ''' <summary>Создает замкнутую B-Rep оболочку из треугольной сетки балки.</summary>
    Public Shared Function CreateShell(ByVal mesh As BridgeCustomBeamMesh) As Shell
        ' Any mesh may be passed, so closure is checked again here; unlike CreateMesh, an
        ' inward-wound mesh is rejected rather than flipped.
        ValidateClosedMesh(mesh)
        If SignedVolume(mesh) <= AreaTolerance Then
            Throw New InvalidOperationException("Сетка пользовательской балки должна иметь положительный объем.")
        End If

        Dim resultShell As New Shell()
        Dim shellVertices As New List(Of Vertex)()
        ' Shell vertices keep mesh order, so mesh indices address shellVertices directly.
        For Each meshVertex As Vector3D In mesh.Vertices
            shellVertices.Add(resultShell.Vertices.Add(meshVertex))
        Next

        ' Maps the order-independent EdgeKey to the first Edge created for it, so the second
        ' triangle using that edge reuses the same object.
        Dim edgeMap As New Dictionary(Of String, Edge)(StringComparer.Ordinal)
        Dim patchedFaces As New List(Of KeyValuePair(Of Face, Object))
        For Each triangle As BridgeCustomBeamTriangle In mesh.Triangles
            Dim indices() As Integer = {triangle.A, triangle.B, triangle.C}
            ' The face plane takes the first vertex, the unit direction of edge A-B and a unit
            ' direction perpendicular to that edge inside the triangle, obtained by crossing the
            ' triangle's unit normal with the edge direction.
            Dim xTangent As Vector3D = mesh.Vertices(indices(1)) - mesh.Vertices(indices(0))
            Dim initialPlanarDirection As Vector3D = mesh.Vertices(indices(2)) - mesh.Vertices(indices(0))
            Dim normal As Vector3D = Vector3D.Normalize(xTangent)
            Dim tangent As Vector3D = Vector3D.Normalize(Vector3D.Cross(Vector3D.Normalize(Vector3D.Cross(xTangent, initialPlanarDirection)), normal))
            Dim triangleFace As New Face() With {.Plane = New Plane(mesh.Vertices(indices(0)), normal, tangent)}
            Dim faceLoop As [Loop] = triangleFace.Loops.Add()
            For index As Integer = 0 To 2
                Dim startIndex As Integer = indices(index)
                Dim endIndex As Integer = indices((index + 1) Mod 3)
                Dim key As String = EdgeKey(startIndex, endIndex)
                Dim sharedEdge As Edge = Nothing
                Dim reversed As Boolean
                ' The first triangle creates the edge from its start to its end vertex; a later
                ' triangle walking it the other way adds it reversed. ValidateClosedMesh
                ' guarantees the two uses run opposite.
                If edgeMap.TryGetValue(key, sharedEdge) Then
                    reversed = ReferenceEquals(sharedEdge.Start, shellVertices(endIndex)) AndAlso ReferenceEquals(sharedEdge.End, shellVertices(startIndex))
                Else
                    sharedEdge = resultShell.Edges.Add(shellVertices(startIndex), shellVertices(endIndex))
                    edgeMap.Add(key, sharedEdge)
                    reversed = False
                End If
                faceLoop.Add(sharedEdge, reversed)
            Next
            ' Each face loop is checked as soon as its three edges are added.
            If Not faceLoop.IsValid() Then
                Throw New InvalidOperationException("Контур грани пользовательской балки некорректен.")
            End If
            resultShell.Faces.Add(triangleFace)
            patchedFaces.Add(New KeyValuePair(Of Face, Object)(triangleFace, triangle.SurfacePatchIdentity))
        Next

        ' As in the mesh check, every shell edge must have exactly two faces, and the library's
        ' solidity test must pass.
        If edgeMap.Count = 0 OrElse edgeMap.Values.Any(Function(shellEdge As Edge) shellEdge.FacesCount <> 2) OrElse Not Tools.IsSolid(resultShell) Then
            Throw New InvalidOperationException("Не удалось создать замкнутое тело пользовательской балки.")
        End If
        ' Passes every face with its triangle's patch identity: side faces carry one token per
        ' original edge and station interval, and each cap carries one token.
        NativeSurfacePatchGeometry.MarkSmoothPatchEdges(resultShell, patchedFaces)

        Dim vol As Double
        Dim cx As Vector3D, cy As Vector3D, cz As Vector3D
        ' Volume is recomputed from the built shell by the library and must be finite and
        ' positive.
        Tools.MassProperties(resultShell, vol, cx, cy, cz)
        If Not IsFinite(vol) OrElse vol <= 0R Then
            Throw New InvalidOperationException("Тело пользовательской балки не имеет положительного объема.")
        End If
        Return resultShell
    End Function

    ''' <summary>
    ''' Builds a new canonical definition and throws at the first broken rule; the input object is
    ''' only read.
    ''' </summary>
    Private Shared Function NormalizeAndValidate(ByVal definition As BridgeCustomBeamDefinition) As BridgeCustomBeamDefinition
        If definition Is Nothing Then
            Throw New ArgumentNullException(NameOf(definition))
        End If
        If definition.Version <> 1 Then
            Throw New ArgumentException("Версия описания пользовательской балки не поддерживается.", NameOf(definition))
        End If
        If definition.Stations Is Nothing OrElse definition.Stations.Count < 2 OrElse definition.Stations.Count > MaximumStations Then
            Throw New ArgumentException("Пользовательская балка должна содержать от 2 до 64 сечений.", NameOf(definition))
        End If

        Dim canonical As New BridgeCustomBeamDefinition() With {.Version = definition.Version}
        ' Starting below 0 lets the first station, at position 0, pass the strictly-increasing
        ' test.
        Dim previousPosition As Double = -1.0R
        For index As Integer = 0 To definition.Stations.Count - 1
            Dim sourceStation As BridgeCustomBeamStation = definition.Stations(index)
            If sourceStation Is Nothing Then
                Throw New ArgumentException("Описание балки содержит пустое сечение.", NameOf(definition))
            End If
            RequireFinite(sourceStation.Position, "Position")
            If sourceStation.Position < 0R OrElse sourceStation.Position > 1R OrElse sourceStation.Position <= previousPosition Then
                Throw New ArgumentException("Положения сечений должны строго возрастать от 0 до 1.", NameOf(definition))
            End If
            If index = 0 AndAlso sourceStation.Position <> 0R Then
                Throw New ArgumentException("Первое сечение должно находиться в положении 0.", NameOf(definition))
            End If
            If index = definition.Stations.Count - 1 AndAlso sourceStation.Position <> 1R Then
                Throw New ArgumentException("Последнее сечение должно находиться в положении 1.", NameOf(definition))
            End If

            Dim station As BridgeCustomBeamStation = NormalizeStation(sourceStation)
            ' Each station is compared with the first, so all share its ring count and per-ring
            ' vertex counts; vertices then correspond by index across stations.
            If canonical.Stations.Count > 0 Then
                ValidateCompatibleTopology(canonical.Stations(0), station)
            End If
            ValidateStationGeometry(station)
            canonical.Stations.Add(station)
            previousPosition = sourceStation.Position
        Next
        ' The morphs between neighbours can be checked only after every station is normalized.
        ValidateIntermediateSections(canonical)
        Return canonical
    End Function

    ''' <summary>
    ''' Copies one station with the outer ring made counterclockwise and every hole clockwise in the
    ''' Y-Z plane.
    ''' </summary>
    Private Shared Function NormalizeStation(ByVal source As BridgeCustomBeamStation) As BridgeCustomBeamStation
        Dim station As New BridgeCustomBeamStation() With {.Position = source.Position}
        station.Outer = NormalizeRing(source.Outer, True, NameOf(BridgeCustomBeamStation.Outer))
        Dim sourceHoles As IEnumerable(Of List(Of BridgeCustomBeamPoint)) = source.Holes
        ' A missing hole list counts as no holes.
        If sourceHoles Is Nothing Then
            sourceHoles = Enumerable.Empty(Of List(Of BridgeCustomBeamPoint))()
        End If
        ' Adding one for the outer ring lets up to sixteen holes pass.
        If sourceHoles.Count() + 1 > MaximumRingsPerStation Then
            Throw New ArgumentException("Сечение содержит слишком много отверстий.")
        End If
        For Each hole As List(Of BridgeCustomBeamPoint) In sourceHoles
            station.Holes.Add(NormalizeRing(hole, False, NameOf(BridgeCustomBeamStation.Holes)))
        Next
        If station.Outer.Count + station.Holes.Sum(Function(hole As List(Of BridgeCustomBeamPoint)) hole.Count) > MaximumVerticesPerStation Then
            Throw New ArgumentException("Сечение содержит слишком много вершин.")
        End If
        Return station
    End Function

    ''' <summary>
    ''' Copies and checks each point, drops an explicit closing point, rejects repeated neighbours
    ''' and zero area, then applies the requested winding.
    ''' </summary>
    Private Shared Function NormalizeRing(ByVal source As IEnumerable(Of BridgeCustomBeamPoint), ByVal counterClockwise As Boolean, ByVal parameterName As String) As List(Of BridgeCustomBeamPoint)
        If source Is Nothing Then
            Throw New ArgumentNullException(parameterName)
        End If
        Dim points As List(Of BridgeCustomBeamPoint) = source.Select(Function(point As BridgeCustomBeamPoint) ClonePoint(point, parameterName)).ToList()
        ' This limit is checked before a repeated closing point is removed, so 512 entries
        ' including that point are accepted.
        If points.Count < 3 OrElse points.Count > MaximumVerticesPerRing Then
            Throw New ArgumentException("Контур должен содержать от 3 до 512 вершин.", parameterName)
        End If
        ' A ring may be given closed; the duplicate closing point is removed, so rings are stored
        ' open.
        If SamePoint(points(0), points(points.Count - 1)) Then
            points.RemoveAt(points.Count - 1)
        End If
        If points.Count < 3 Then
            Throw New ArgumentException("Контур должен содержать не менее трех различных вершин.", parameterName)
        End If
        For index As Integer = 0 To points.Count - 1
            ' Mod wraps around, so the last-to-first edge is checked too.
            If SamePoint(points(index), points((index + 1) Mod points.Count)) Then
                Throw New ArgumentException("Контур содержит совпадающие соседние вершины.", parameterName)
            End If
        Next
        Dim area As Double = SignedArea(points)
        If Math.Abs(area) <= AreaTolerance Then
            Throw New ArgumentException("Контур имеет нулевую площадь.", parameterName)
        End If
        ' Reverses everything after the first point, so index 0 keeps the same vertex: p0, p1, p2,
        ' p3 becomes p0, p3, p2, p1, and index correspondence between stations stays anchored at
        ' the given first point.
        If (area > 0R) <> counterClockwise Then
            Dim first As BridgeCustomBeamPoint = points(0)
            Dim reversed As List(Of BridgeCustomBeamPoint) = points.Skip(1).Reverse().ToList()
            reversed.Insert(0, first)
            points = reversed
        End If
        Return points
    End Function

    ''' <summary>
    ''' Only ring counts and per-ring vertex counts are compared; coordinates may differ freely.
    ''' </summary>
    Private Shared Sub ValidateCompatibleTopology(ByVal reference As BridgeCustomBeamStation, ByVal candidate As BridgeCustomBeamStation)
        If reference.Outer.Count <> candidate.Outer.Count OrElse reference.Holes.Count <> candidate.Holes.Count Then
            Throw New ArgumentException("Все сечения балки должны иметь одинаковую топологию.")
        End If
        For holeIndex As Integer = 0 To reference.Holes.Count - 1
            If reference.Holes(holeIndex).Count <> candidate.Holes(holeIndex).Count Then
                Throw New ArgumentException("Соответствующие отверстия должны иметь одинаковое число вершин.")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Serves given stations and interpolated sections alike: per-ring collapse and area checks
    ''' come first, then a NetTopologySuite validity test of the polygon with holes, which rejects
    ''' crossing rings and holes outside the outer ring.
    ''' </summary>
    Private Shared Sub ValidateStationGeometry(ByVal station As BridgeCustomBeamStation)
        For Each ring As List(Of BridgeCustomBeamPoint) In GetRings(station)
            For index As Integer = 0 To ring.Count - 1
                If SamePoint(ring(index), ring((index + 1) Mod ring.Count)) Then
                    Throw New ArgumentException("Контур промежуточного сечения схлопывается.")
                End If
            Next
            If Math.Abs(SignedArea(ring)) <= AreaTolerance Then
                Throw New ArgumentException("Контур промежуточного сечения имеет нулевую площадь.")
            End If
        Next
        Dim sectionPolygon As NetTopologySuite.Geometries.Polygon = CreatePolygon(station)
        If sectionPolygon.Area <= AreaTolerance OrElse Not New IsValidOp(sectionPolygon).IsValid Then
            Throw New ArgumentException("Контуры сечения пересекаются, выходят друг из друга или имеют нулевую площадь.")
        End If
    End Sub

    ''' <summary>
    ''' For each station pair, checks the morphed section at every critical fraction and at the
    ''' midpoint between consecutive ones. Position 0 is passed because only the geometry is
    ''' examined.
    ''' </summary>
    Private Shared Sub ValidateIntermediateSections(ByVal definition As BridgeCustomBeamDefinition)
        For index As Integer = 0 To definition.Stations.Count - 2
            Dim first As BridgeCustomBeamStation = definition.Stations(index)
            Dim second As BridgeCustomBeamStation = definition.Stations(index + 1)
            Dim fractions As List(Of Double) = FindCriticalFractions(first, second)
            For fractionIndex As Integer = 0 To fractions.Count - 1
                ValidateStationGeometry(InterpolateStations(first, second, fractions(fractionIndex), 0.0R))
                If fractionIndex < fractions.Count - 1 Then
                    ValidateStationGeometry(InterpolateStations(first, second, (fractions(fractionIndex) + fractions(fractionIndex + 1)) / 2.0R, 0.0R))
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Collects fractions where the morphing section may change its shape class: 16 uniform
    ''' samples, moments when an edge shrinks to a point, when a vertex becomes collinear with its
    ''' neighbours, and when an endpoint of one edge crosses the line of a non-adjacent edge.
    ''' </summary>
    Private Shared Function FindCriticalFractions(ByVal first As BridgeCustomBeamStation, ByVal second As BridgeCustomBeamStation) As List(Of Double)
        Dim result As New List(Of Double) From {0.0R, 1.0R}
        ' Index 16 yields 1.0 a second time; merging after the sort removes the duplicate.
        For index As Integer = 1 To 16
            result.Add(index / 16.0R)
        Next
        Dim firstRings As List(Of List(Of BridgeCustomBeamPoint)) = GetRings(first)
        Dim secondRings As List(Of List(Of BridgeCustomBeamPoint)) = GetRings(second)
        Dim movingEdges As New List(Of MovingEdge)
        For ringIndex As Integer = 0 To firstRings.Count - 1
            For vertexIndex As Integer = 0 To firstRings(ringIndex).Count - 1
                Dim previousIndex As Integer = (vertexIndex - 1 + firstRings(ringIndex).Count) Mod firstRings(ringIndex).Count
                Dim nextIndex As Integer = (vertexIndex + 1) Mod firstRings(ringIndex).Count
                AddCoincidenceRoot(result, firstRings(ringIndex)(vertexIndex), secondRings(ringIndex)(vertexIndex), firstRings(ringIndex)(nextIndex), secondRings(ringIndex)(nextIndex))
                AddOrientationRoots(result, firstRings(ringIndex)(previousIndex), secondRings(ringIndex)(previousIndex), firstRings(ringIndex)(vertexIndex), secondRings(ringIndex)(vertexIndex), firstRings(ringIndex)(nextIndex), secondRings(ringIndex)(nextIndex))
                ' FirstStart and FirstEnd are the edge's start vertex at both stations;
                ' SecondStart and SecondEnd are its end vertex at both stations.
                movingEdges.Add(New MovingEdge() With {.FirstStart = firstRings(ringIndex)(vertexIndex), .FirstEnd = secondRings(ringIndex)(vertexIndex), .SecondStart = firstRings(ringIndex)(nextIndex), .SecondEnd = secondRings(ringIndex)(nextIndex), .RingIndex = ringIndex, .EdgeIndex = vertexIndex, .RingCount = firstRings(ringIndex).Count})
            Next
        Next
        ' Pairs span all rings, so holes are tested against the outer ring and against each other.
        ' The loop is quadratic: 512 edges give 130816 pairs, each adding up to eight roots before
        ' the 4096 limit stops it.
        For firstEdge As Integer = 0 To movingEdges.Count - 2
            For secondEdge As Integer = firstEdge + 1 To movingEdges.Count - 1
                ' Adjacent edges share a vertex, so their collinearity events are already covered
                ' by the per-vertex test above.
                If Not AreAdjacent(movingEdges(firstEdge), movingEdges(secondEdge)) Then
                    AddOrientationRoots(result, movingEdges(firstEdge).FirstStart, movingEdges(firstEdge).FirstEnd, movingEdges(firstEdge).SecondStart, movingEdges(firstEdge).SecondEnd, movingEdges(secondEdge).FirstStart, movingEdges(secondEdge).FirstEnd)
                    AddOrientationRoots(result, movingEdges(firstEdge).FirstStart, movingEdges(firstEdge).FirstEnd, movingEdges(firstEdge).SecondStart, movingEdges(firstEdge).SecondEnd, movingEdges(secondEdge).SecondStart, movingEdges(secondEdge).SecondEnd)
                    AddOrientationRoots(result, movingEdges(secondEdge).FirstStart, movingEdges(secondEdge).FirstEnd, movingEdges(secondEdge).SecondStart, movingEdges(secondEdge).SecondEnd, movingEdges(firstEdge).FirstStart, movingEdges(firstEdge).FirstEnd)
                    AddOrientationRoots(result, movingEdges(secondEdge).FirstStart, movingEdges(secondEdge).FirstEnd, movingEdges(secondEdge).SecondStart, movingEdges(secondEdge).SecondEnd, movingEdges(firstEdge).SecondStart, movingEdges(firstEdge).SecondEnd)
                End If
            Next
        Next
        ' Sorting and then merging values closer than CoordinateTolerance leaves strictly
        ' increasing fractions, which ValidateIntermediateSections needs for its midpoints.
        result.Sort()
        Dim unique As New List(Of Double)
        For Each value As Double In result
            If unique.Count = 0 OrElse Math.Abs(value - unique(unique.Count - 1)) > CoordinateTolerance Then
                unique.Add(value)
            End If
        Next
        Return unique
    End Function

    ''' <summary>
    ''' Each point moves linearly from its first value at fraction 0 to its second at 1. With v and
    ''' w the vectors from a to b and to c at fraction 0, and u and z their changes, cross(b-a, c-a)
    ''' at fraction t is a + b·t + c·t². Its roots are the moments the three points are collinear.
    ''' </summary>
    Private Shared Sub AddOrientationRoots(ByVal result As List(Of Double), ByVal a0 As BridgeCustomBeamPoint, ByVal a1 As BridgeCustomBeamPoint, ByVal b0 As BridgeCustomBeamPoint, ByVal b1 As BridgeCustomBeamPoint, ByVal c0 As BridgeCustomBeamPoint, ByVal c1 As BridgeCustomBeamPoint)
        Dim vy As Double = b0.Y - a0.Y, vz As Double = b0.Z - a0.Z
        Dim wy As Double = c0.Y - a0.Y, wz As Double = c0.Z - a0.Z
        Dim uy As Double = (b1.Y - a1.Y) - vy, uz As Double = (b1.Z - a1.Z) - vz
        Dim zy As Double = (c1.Y - a1.Y) - wy, zz As Double = (c1.Z - a1.Z) - wz
        Dim a As Double = Cross(vy, vz, wy, wz)
        Dim b As Double = Cross(uy, uz, wy, wz) + Cross(vy, vz, zy, zz)
        Dim c As Double = Cross(uy, uz, zy, zz)
        ' When the quadratic coefficient is negligible, the equation is solved as linear; a
        ' constant expression adds no root.
        If Math.Abs(c) <= AreaTolerance Then
            If Math.Abs(b) > AreaTolerance Then
                AddRoot(result, -a / b)
            End If
            Return
        End If
        Dim discriminant As Double = b * b - 4.0R * c * a
        ' Slightly negative discriminants from rounding are treated as a double root.
        If discriminant < -0.000000000001R Then
            Return
        End If
        discriminant = Math.Max(0.0R, discriminant)
        Dim sqrt As Double = Math.Sqrt(discriminant)
        ' Both roots are offered; AddRoot discards any outside the open range 0 to 1.
        AddRoot(result, (-b - sqrt) / (2.0R * c))
        AddRoot(result, (-b + sqrt) / (2.0R * c))
    End Sub

    ''' <summary>
    ''' The edge vector at fraction t is v + u·t, and its squared length is least at t =
    ''' -(v·u)/(u·u). A root is added only when that t lies strictly inside 0 to 1 and the edge
    ''' there is at most 1e-9 long. Example: v = (1, 0) and u = (-2, 0) give t = 0.5 and length 0.
    ''' </summary>
    Private Shared Sub AddCoincidenceRoot(ByVal result As List(Of Double), ByVal firstStart As BridgeCustomBeamPoint, ByVal firstEnd As BridgeCustomBeamPoint, ByVal secondStart As BridgeCustomBeamPoint, ByVal secondEnd As BridgeCustomBeamPoint)
        Dim vy As Double = secondStart.Y - firstStart.Y, vz As Double = secondStart.Z - firstStart.Z
        Dim uy As Double = (secondEnd.Y - firstEnd.Y) - vy, uz As Double = (secondEnd.Z - firstEnd.Z) - vz
        Dim denominator As Double = uy * uy + uz * uz
        If denominator <= AreaTolerance Then
            Return
        End If
        Dim t As Double = -(vy * uy + vz * uz) / denominator
        If t <= 0.0R OrElse t >= 1.0R Then
            Return
        End If
        Dim sy As Double = vy + uy * t, sz As Double = vz + uz * t
        If sy * sy + sz * sz <= 0.000000000000000001R Then
            AddRoot(result, t)
        End If
    End Sub

    ''' <summary>
    ''' Keeps only finite values strictly between 0 and 1 that are not within CoordinateTolerance of
    ''' a stored value; the endpoints are already in the list.
    ''' </summary>
    Private Shared Sub AddRoot(ByVal result As List(Of Double), ByVal value As Double)
        If Not IsFinite(value) OrElse value <= 0.0R OrElse value >= 1.0R OrElse result.Any(Function(existing As Double) Math.Abs(existing - value) <= CoordinateTolerance) Then
            Return
        End If
        ' Once the list reaches the limit, further fractions raise an exception instead of being
        ' dropped.
        If result.Count >= MaximumCriticalFractions Then
            Throw New ArgumentException("Геометрия промежуточных сечений слишком сложна.")
        End If
        result.Add(value)
    End Sub

    ''' <summary>
    ''' Two edges are adjacent when they lie on the same ring and their indices differ by one or
    ''' wrap around; in a ring of 5, edges 0 and 4 count as adjacent.
    ''' </summary>
    Private Shared Function AreAdjacent(ByVal first As MovingEdge, ByVal second As MovingEdge) As Boolean
        If first.RingIndex <> second.RingIndex Then
            Return False
        End If
        Dim difference As Integer = Math.Abs(first.EdgeIndex - second.EdgeIndex)
        Return difference = 1 OrElse difference = first.RingCount - 1
    End Function

    ''' <summary>
    ''' Interpolates each corresponding vertex linearly and matches holes by index, so both stations
    ''' must share topology; the result is not validated here.
    ''' </summary>
    Private Shared Function InterpolateStations(ByVal first As BridgeCustomBeamStation, ByVal second As BridgeCustomBeamStation, ByVal fraction As Double, ByVal position As Double) As BridgeCustomBeamStation
        Dim station As New BridgeCustomBeamStation() With {.Position = position, .Outer = InterpolateRing(first.Outer, second.Outer, fraction)}
        For holeIndex As Integer = 0 To first.Holes.Count - 1
            station.Holes.Add(InterpolateRing(first.Holes(holeIndex), second.Holes(holeIndex), fraction))
        Next
        Return station
    End Function

    Private Shared Function InterpolateRing(ByVal first As List(Of BridgeCustomBeamPoint), ByVal second As List(Of BridgeCustomBeamPoint), ByVal fraction As Double) As List(Of BridgeCustomBeamPoint)
        Dim result As New List(Of BridgeCustomBeamPoint)
        For index As Integer = 0 To first.Count - 1
            result.Add(New BridgeCustomBeamPoint(first(index).Y + (second(index).Y - first(index).Y) * fraction, first(index).Z + (second(index).Z - first(index).Z) * fraction))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Starts every edge at one subdivision and, for each interval, raises it to
    ''' ceil(sqrt(warp/tolerance)). Edge counts take the maximum over all intervals because all
    ''' sections share one vertex layout; an interval's count is the maximum over its edges.
    ''' </summary>
    Private Shared Function CreateLoftSubdivisions(ByVal definition As BridgeCustomBeamDefinition, ByRef intervalSubdivisions As Integer(), ByVal tolerance As Double) As List(Of Integer())
        Dim rings As List(Of List(Of BridgeCustomBeamPoint)) = GetRings(definition.Stations(0))
        Dim result As New List(Of Integer())
        For Each ring As List(Of BridgeCustomBeamPoint) In rings
            result.Add(Enumerable.Repeat(1, ring.Count).ToArray())
        Next
        ReDim intervalSubdivisions(definition.Stations.Count - 2)
        For intervalIndex As Integer = 0 To intervalSubdivisions.Length - 1
            intervalSubdivisions(intervalIndex) = 1
            Dim firstRings As List(Of List(Of BridgeCustomBeamPoint)) = GetRings(definition.Stations(intervalIndex))
            Dim secondRings As List(Of List(Of BridgeCustomBeamPoint)) = GetRings(definition.Stations(intervalIndex + 1))
            For ringIndex As Integer = 0 To firstRings.Count - 1
                For index As Integer = 0 To firstRings(ringIndex).Count - 1
                    Dim nextIndex As Integer = (index + 1) Mod firstRings(ringIndex).Count
                    Dim warp As Double = CalculateEdgeWarp(firstRings(ringIndex)(index), firstRings(ringIndex)(nextIndex), secondRings(ringIndex)(index), secondRings(ringIndex)(nextIndex))
                    ' Example: warp 0.25 with tolerance 0.0001 gives sqrt(2500) = 50. Because
                    ' ValidateLoftClearance divides warp by the product of edge and interval
                    ' subdivisions, 50 × 50 brings 0.25 down to 0.0001.
                    Dim edgeSubdivisions As Integer = Math.Max(1, CType(Math.Ceiling(Math.Sqrt(warp / tolerance)), Integer))
                    If edgeSubdivisions > MaximumLoftSubdivisions Then
                        Throw New ArgumentException("Для допуска 0,1 мм требуется чрезмерное число разбиений боковой поверхности.")
                    End If
                    result(ringIndex)(index) = Math.Max(result(ringIndex)(index), edgeSubdivisions)
                    intervalSubdivisions(intervalIndex) = Math.Max(intervalSubdivisions(intervalIndex), edgeSubdivisions)
                Next
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' The edge vector at fraction t is u + v·t; clamping the minimizer to 0..1 finds the shortest
    ''' edge, which must stay longer than CoordinateTolerance. Example: u = (1, 0) turning to (1,
    ''' 1), so v = (0, 1), gives t = 0, length 1, |cross| = 1 and warp 0.25.
    ''' </summary>
    Private Shared Function CalculateEdgeWarp(ByVal firstStart As BridgeCustomBeamPoint, ByVal firstEnd As BridgeCustomBeamPoint, ByVal secondStart As BridgeCustomBeamPoint, ByVal secondEnd As BridgeCustomBeamPoint) As Double
        Dim uy As Double = firstEnd.Y - firstStart.Y, uz As Double = firstEnd.Z - firstStart.Z
        Dim vy As Double = (secondEnd.Y - secondStart.Y) - uy, vz As Double = (secondEnd.Z - secondStart.Z) - uz
        Dim denominator As Double = vy * vy + vz * vz
        Dim t As Double = 0.0R
        ' An edge that only translates has a zero denominator, so t stays 0.
        If denominator > 0.0R Then
            t = Math.Max(0.0R, Math.Min(1.0R, -(uy * vy + uz * vz) / denominator))
        End If
        Dim sy As Double = uy + vy * t, sz As Double = uz + vz * t
        Dim length As Double = Math.Sqrt(sy * sy + sz * sz)
        If length <= CoordinateTolerance Then
            Throw New ArgumentException("Ребро сечения схлопывается между заданными сечениями.")
        End If
        Return Math.Abs(Cross(vy, vz, uy, uz)) / (4.0R * length)
    End Function

    ''' <summary>
    ''' For each interval, takes the worst warp after subdivision as the loft error and, unless it
    ''' is negligible, proves that the contours stay more than twice that error apart at every
    ''' fraction.
    ''' </summary>
    Private Shared Sub ValidateLoftClearance(ByVal definition As BridgeCustomBeamDefinition, ByVal edgeSubdivisions As List(Of Integer()), ByVal intervalSubdivisions As Integer())
        For intervalIndex As Integer = 0 To definition.Stations.Count - 2
            Dim firstStation As BridgeCustomBeamStation = definition.Stations(intervalIndex)
            Dim secondStation As BridgeCustomBeamStation = definition.Stations(intervalIndex + 1)
            Dim firstRings As List(Of List(Of BridgeCustomBeamPoint)) = GetRings(firstStation)
            Dim secondRings As List(Of List(Of BridgeCustomBeamPoint)) = GetRings(secondStation)
            Dim maximumError As Double = 0.0R
            For ringIndex As Integer = 0 To firstRings.Count - 1
                For index As Integer = 0 To firstRings(ringIndex).Count - 1
                    Dim nextIndex As Integer = (index + 1) Mod firstRings(ringIndex).Count
                    Dim warp As Double = CalculateEdgeWarp(firstRings(ringIndex)(index), firstRings(ringIndex)(nextIndex), secondRings(ringIndex)(index), secondRings(ringIndex)(nextIndex))
                    ' Example: warp 0.25 with 50 edge and 50 interval subdivisions gives 0.0001.
                    maximumError = Math.Max(maximumError, warp / (edgeSubdivisions(ringIndex)(index) * intervalSubdivisions(intervalIndex)))
                Next
            Next
            If maximumError <= AreaTolerance Then
                Continue For
            End If
            Dim maximumSpeed As Double = 0.0R
            For ringIndex As Integer = 0 To firstRings.Count - 1
                For index As Integer = 0 To firstRings(ringIndex).Count - 1
                    ' Vertices move linearly, so this is the largest distance any vertex travels
                    ' per unit of fraction.
                    Dim dy As Double = secondRings(ringIndex)(index).Y - firstRings(ringIndex)(index).Y
                    Dim dz As Double = secondRings(ringIndex)(index).Z - firstRings(ringIndex)(index).Z
                    maximumSpeed = Math.Max(maximumSpeed, Math.Sqrt(dy * dy + dz * dz))
                Next
            Next
            ' Passed ByRef to every recursive call, so one budget covers the whole interval.
            Dim evaluations As Integer = 0
            ProveLoftClearance(firstStation, secondStation, maximumError, maximumSpeed, 0.0R, 1.0R, evaluations, 0)
        Next
    End Sub

    ''' <summary>
    ''' Bisects the fraction range. The NetTopologySuite minimum clearance at the middle must exceed
    ''' twice the error plus tolerance. If the clearance minus speed times the whole width still
    ''' exceeds it, the range is accepted; otherwise both halves are checked. Depth is capped at 40
    ''' and evaluations at MaximumCriticalFractions.
    ''' </summary>
    Private Shared Sub ProveLoftClearance(ByVal first As BridgeCustomBeamStation, ByVal second As BridgeCustomBeamStation, ByVal maximumError As Double, ByVal maximumSpeed As Double, ByVal intervalStart As Double, ByVal intervalEnd As Double, ByRef evaluations As Integer, ByVal depth As Integer)
        If evaluations >= MaximumCriticalFractions OrElse depth >= 40 Then
            Throw New ArgumentException("Не удалось доказать безопасный зазор адаптивной сетки балки в допустимом бюдже сложности.")
        End If
        evaluations += 1
        Dim middle As Double = (intervalStart + intervalEnd) / 2.0R
        Dim clearance As Double = MinimumClearance.GetDistance(CreatePolygon(InterpolateStations(first, second, middle, middle)))
        Dim requiredClearance As Double = 2.0R * maximumError + CoordinateTolerance
        If Not IsFinite(clearance) OrElse clearance <= requiredClearance Then
            Throw New ArgumentException("Зазор между контурами сечения мал для безопасной аппроксимации боковой поверхности.")
        End If
        ' Example: clearance 0.01, speed 0.5 and width 0.25 leave 0.01 - 0.125, so the range is
        ' split; at width 0.01 the remaining 0.005 is accepted when the requirement is below that.
        If clearance - maximumSpeed * (intervalEnd - intervalStart) <= requiredClearance Then
            ProveLoftClearance(first, second, maximumError, maximumSpeed, intervalStart, middle, evaluations, depth + 1)
            ProveLoftClearance(first, second, maximumError, maximumSpeed, middle, intervalEnd, evaluations, depth + 1)
        End If
    End Sub

    ''' <summary>
    ''' Applies each ring's per-edge subdivisions; ring 0 is the outer ring, as in GetRings.
    ''' </summary>
    Private Shared Function RefineStation(ByVal station As BridgeCustomBeamStation, ByVal edgeSubdivisions As List(Of Integer())) As BridgeCustomBeamStation
        Dim rings As List(Of List(Of BridgeCustomBeamPoint)) = GetRings(station)
        Dim result As New BridgeCustomBeamStation() With {.Position = station.Position, .Outer = RefineRing(rings(0), edgeSubdivisions(0))}
        For ringIndex As Integer = 1 To rings.Count - 1
            result.Holes.Add(RefineRing(rings(ringIndex), edgeSubdivisions(ringIndex)))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Each original edge contributes its start vertex and interior points at k/n; its end vertex
    ''' comes from the next edge, so the ring stays open. Example: an edge from (0,0) to (3,0) with
    ''' 3 subdivisions adds (0,0), (1,0) and (2,0).
    ''' </summary>
    Private Shared Function RefineRing(ByVal ring As List(Of BridgeCustomBeamPoint), ByVal subdivisions As Integer()) As List(Of BridgeCustomBeamPoint)
        Dim result As New List(Of BridgeCustomBeamPoint)
        For index As Integer = 0 To ring.Count - 1
            Dim nextIndex As Integer = (index + 1) Mod ring.Count
            For subdivision As Integer = 0 To subdivisions(index) - 1
                Dim fraction As Double = subdivision / subdivisions(index)
                result.Add(New BridgeCustomBeamPoint(ring(index).Y + (ring(nextIndex).Y - ring(index).Y) * fraction, ring(index).Z + (ring(nextIndex).Z - ring(index).Z) * fraction))
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Appends the ring's points at beam coordinate x and returns their new mesh indices in ring
    ''' order.
    ''' </summary>
    Private Shared Function AddRingVertices(ByVal mesh As BridgeCustomBeamMesh, ByVal x As Double, ByVal ring As List(Of BridgeCustomBeamPoint)) As Integer()
        Dim indices(ring.Count - 1) As Integer
        For index As Integer = 0 To ring.Count - 1
            indices(index) = mesh.Vertices.Count
            mesh.Vertices.Add(New Vector3D(x, ring(index).Y, ring(index).Z))
        Next
        Return indices
    End Function

    ''' <summary>
    ''' Pairs vertex i of one section with vertex i of the next. Both triangles of each quad keep
    ''' one winding, so every shared edge is walked in opposite directions, as ValidateClosedMesh
    ''' requires. patchIdentities is indexed by refined edge.
    ''' </summary>
    Private Shared Sub AddRingSides(ByVal mesh As BridgeCustomBeamMesh, ByVal first As Integer(), ByVal second As Integer(), ByVal kind As BridgeCustomBeamTriangleKind, ByVal patchIdentities As Object())
        For index As Integer = 0 To first.Length - 1
            Dim nextIndex As Integer = (index + 1) Mod first.Length
            AddTriangle(mesh, first(index), first(nextIndex), second(nextIndex), kind, patchIdentities(index))
            AddTriangle(mesh, second(nextIndex), second(index), first(index), kind, patchIdentities(index))
        Next
    End Sub

    ''' <summary>
    ''' Triangulates the section polygon with its holes and maps each triangle corner back to an
    ''' existing section vertex. The end cap is wound counterclockwise in Y-Z and the start cap
    ''' clockwise.
    ''' </summary>
    Private Shared Sub AddCap(ByVal mesh As BridgeCustomBeamMesh, ByVal station As BridgeCustomBeamStation, ByVal ringIndices As List(Of Integer()), ByVal isEnd As Boolean, ByVal surfacePatchIdentity As Object)
        Dim triangulation As Geometry = ConstrainedDelaunayTriangulator.Triangulate(CreatePolygon(station))
        For geometryIndex As Integer = 0 To triangulation.NumGeometries - 1
            Dim piece As NetTopologySuite.Geometries.Polygon = TryCast(triangulation.GetGeometryN(geometryIndex), NetTopologySuite.Geometries.Polygon)
            If piece Is Nothing OrElse piece.Area <= AreaTolerance Then
                Continue For
            End If
            ' The exterior ring is closed, so its first three coordinates are the triangle's
            ' corners.
            Dim coordinates As Coordinate() = piece.ExteriorRing.Coordinates
            Dim indices(2) As Integer
            indices(0) = FindCapVertex(mesh, ringIndices, coordinates(0))
            indices(1) = FindCapVertex(mesh, ringIndices, coordinates(1))
            indices(2) = FindCapVertex(mesh, ringIndices, coordinates(2))
            Dim shouldBeCounterClockwise As Boolean = isEnd
            ' The sign of CoordinateArea gives the triangulator's winding; swapping the last two
            ' indices reverses it.
            If (CoordinateArea(coordinates(0), coordinates(1), coordinates(2)) > 0.0R) <> shouldBeCounterClockwise Then
                Dim swap As Integer = indices(1)
                indices(1) = indices(2)
                indices(2) = swap
            End If
            AddTriangle(mesh, indices(0), indices(1), indices(2), If(isEnd, BridgeCustomBeamTriangleKind.CapEnd, BridgeCustomBeamTriangleKind.CapStart), surfacePatchIdentity)
        Next
    End Sub

    ''' <summary>
    ''' Searches all rings linearly for the nearest section vertex by squared Y-Z distance. The
    ''' match must lie within 1e-9, so every triangulation corner has to be an original vertex.
    ''' </summary>
    Private Shared Function FindCapVertex(ByVal mesh As BridgeCustomBeamMesh, ByVal ringIndices As List(Of Integer()), ByVal target As Coordinate) As Integer
        Dim result As Integer = -1
        Dim bestDistance As Double = Double.MaxValue
        For Each ring As Integer() In ringIndices
            For index As Integer = 0 To ring.Length - 1
                Dim vertexIndex As Integer = ring(index)
                Dim vertex As Vector3D = mesh.Vertices(vertexIndex)
                ' Coordinate X holds the section's Y and Coordinate Y holds its Z, as set in
                ' ToCoordinates.
                Dim distance As Double = (vertex.Y - target.X) * (vertex.Y - target.X) + (vertex.Z - target.Y) * (vertex.Z - target.Y)
                If distance < bestDistance Then
                    bestDistance = distance
                    result = vertexIndex
                End If
            Next
        Next
        If result < 0 OrElse bestDistance > 0.000000000000000001R Then
            Throw New InvalidOperationException("Триангуляция торца создала вершину вне исходного контура.")
        End If
        Return result
    End Function

    ''' <summary>
    ''' Rejects repeated indices and triangles whose cross product has squared length at most 1e-24,
    ''' which means an area of at most 5e-13.
    ''' </summary>
    Private Shared Sub AddTriangle(ByVal mesh As BridgeCustomBeamMesh, ByVal a As Integer, ByVal b As Integer, ByVal c As Integer, ByVal kind As BridgeCustomBeamTriangleKind, ByVal surfacePatchIdentity As Object)
        If a = b OrElse b = c OrElse c = a Then
            Throw New InvalidOperationException("Сетка содержит вырожденную грань.")
        End If
        Dim ab As Vector3D = mesh.Vertices(b) - mesh.Vertices(a)
        Dim ac As Vector3D = mesh.Vertices(c) - mesh.Vertices(a)
        Dim nx As Double = ab.Y * ac.Z - ab.Z * ac.Y
        Dim ny As Double = ab.Z * ac.X - ab.X * ac.Z
        Dim nz As Double = ab.X * ac.Y - ab.Y * ac.X
        If nx * nx + ny * ny + nz * nz <= 0.000000000000000000000001R Then
            Throw New InvalidOperationException("Сетка содержит грань нулевой площади.")
        End If
        Dim triangle As New BridgeCustomBeamTriangle(a, b, c, kind)
        triangle.SurfacePatchIdentity = surfacePatchIdentity
        mesh.Triangles.Add(triangle)
    End Sub

    ''' <summary>
    ''' Meshes may come from outside, so nulls, finite coordinates and index ranges are checked
    ''' before edges.
    ''' </summary>
    Private Shared Sub ValidateClosedMesh(ByVal mesh As BridgeCustomBeamMesh)
        If mesh Is Nothing OrElse mesh.Vertices Is Nothing OrElse mesh.Triangles Is Nothing OrElse mesh.Vertices.Count = 0 OrElse mesh.Triangles.Count = 0 Then
            Throw New ArgumentException("Сетка пользовательской балки пуста.", NameOf(mesh))
        End If
        If mesh.Vertices.Any(Function(point As Vector3D) Not IsFinite(point.X) OrElse Not IsFinite(point.Y) OrElse Not IsFinite(point.Z)) Then
            Throw New ArgumentException("Сетка пользовательской балки содержит некорректные координаты.", NameOf(mesh))
        End If
        Dim counts As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        ' For each undirected edge, adds +1 when a triangle walks it from the smaller index to the
        ' larger and -1 otherwise. Example: 3→7 and 7→3 give a balance of 0, meaning opposite
        ' directions.
        Dim directedBalance As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        For Each triangle As BridgeCustomBeamTriangle In mesh.Triangles
            Dim indices() As Integer = {triangle.A, triangle.B, triangle.C}
            If indices.Any(Function(vertexIndex As Integer) vertexIndex < 0 OrElse vertexIndex >= mesh.Vertices.Count) OrElse indices.Distinct().Count() <> 3 Then
                Throw New ArgumentException("Сетка содержит некорректные индексы граней.", NameOf(mesh))
            End If
            For index As Integer = 0 To 2
                Dim key As String = EdgeKey(indices(index), indices((index + 1) Mod 3))
                If Not counts.ContainsKey(key) Then
                    counts.Add(key, 0)
                    directedBalance.Add(key, 0)
                End If
                counts(key) += 1
                directedBalance(key) += If(indices(index) < indices((index + 1) Mod 3), 1, -1)
            Next
        Next
        ' An edge used once leaves an open boundary, and one used three or more times is
        ' non-manifold; both fail, as does a nonzero balance.
        If counts.Count = 0 OrElse counts.Values.Any(Function(count As Integer) count <> 2) OrElse directedBalance.Values.Any(Function(balance As Integer) balance <> 0) Then
            Throw New InvalidOperationException("Сетка пользовательской балки не замкнута.")
        End If
    End Sub

    ''' <summary>
    ''' Sums the signed volumes of tetrahedra formed by each triangle and the origin, a·(b×c)/6. For
    ''' a closed mesh the sum does not depend on the origin and is positive when windings face
    ''' outward.
    ''' </summary>
    Private Shared Function SignedVolume(ByVal mesh As BridgeCustomBeamMesh) As Double
        Dim result As Double
        For Each triangle As BridgeCustomBeamTriangle In mesh.Triangles
            Dim a As Vector3D = mesh.Vertices(triangle.A), b As Vector3D = mesh.Vertices(triangle.B), c As Vector3D = mesh.Vertices(triangle.C)
            result += (a.X * (b.Y * c.Z - b.Z * c.Y) + a.Y * (b.Z * c.X - b.X * c.Z) + a.Z * (b.X * c.Y - b.Y * c.X)) / 6.0R
        Next
        Return result
    End Function

    ''' <summary>
    ''' Builds a NetTopologySuite polygon in the Y-Z plane, with holes kept in order.
    ''' </summary>
    Private Shared Function CreatePolygon(ByVal station As BridgeCustomBeamStation) As NetTopologySuite.Geometries.Polygon
        Dim outer As LinearRing = Factory.CreateLinearRing(ToCoordinates(station.Outer))
        Dim holes() As LinearRing = station.Holes.Select(Function(hole As List(Of BridgeCustomBeamPoint)) Factory.CreateLinearRing(ToCoordinates(hole))).ToArray()
        Return Factory.CreatePolygon(outer, holes)
    End Function

    Private Shared Function ToCoordinates(ByVal points As List(Of BridgeCustomBeamPoint)) As Coordinate()
        Dim result As List(Of Coordinate) = points.Select(Function(point As BridgeCustomBeamPoint) New Coordinate(point.Y, point.Z)).ToList()
        ' NetTopologySuite rings must be closed, so the first coordinate is repeated at the end.
        result.Add(result(0).Copy())
        Return result.ToArray()
    End Function

    ''' <summary>
    ''' Deep copy of a station, so Interpolate's caller cannot alter the normalized data.
    ''' </summary>
    Private Shared Function CloneStation(ByVal source As BridgeCustomBeamStation) As BridgeCustomBeamStation
        Dim result As New BridgeCustomBeamStation() With {.Position = source.Position}
        With result
            .Outer = source.Outer.Select(Function(point As BridgeCustomBeamPoint) New BridgeCustomBeamPoint(point.Y, point.Z)).ToList()
            For Each hole As List(Of BridgeCustomBeamPoint) In source.Holes
                .Holes.Add(hole.Select(Function(point As BridgeCustomBeamPoint) New BridgeCustomBeamPoint(point.Y, point.Z)).ToList())
            Next
        End With
        Return result
    End Function

    ''' <summary>
    ''' Rejects null points, non-finite values and any coordinate beyond ±1,000,000.
    ''' </summary>
    Private Shared Function ClonePoint(ByVal point As BridgeCustomBeamPoint, ByVal parameterName As String) As BridgeCustomBeamPoint
        If point Is Nothing Then
            Throw New ArgumentException("Контур содержит пустую вершину.", parameterName)
        End If
        RequireFinite(point.Y, parameterName)
        RequireFinite(point.Z, parameterName)
        If Math.Abs(point.Y) > MaximumCoordinate OrElse Math.Abs(point.Z) > MaximumCoordinate Then
            Throw New ArgumentException("Координата вершины находится вне допустимого диапазона.", parameterName)
        End If
        Return New BridgeCustomBeamPoint(point.Y, point.Z)
    End Function

    ''' <summary>
    ''' Outer ring first, then holes in order; every ring index in this class follows that
    ''' convention. The inner lists are the station's own, not copies.
    ''' </summary>
    Private Shared Function GetRings(ByVal station As BridgeCustomBeamStation) As List(Of List(Of BridgeCustomBeamPoint))
        Dim result As New List(Of List(Of BridgeCustomBeamPoint)) From {station.Outer}
        result.AddRange(station.Holes)
        Return result
    End Function

    ''' <summary>
    ''' A section edge whose two endpoints move linearly between two stations, together with its
    ''' ring position for adjacency tests.
    ''' </summary>
    Private NotInheritable Class MovingEdge
        Public FirstStart As BridgeCustomBeamPoint
        Public FirstEnd As BridgeCustomBeamPoint
        Public SecondStart As BridgeCustomBeamPoint
        Public SecondEnd As BridgeCustomBeamPoint
        Public RingIndex As Integer
        Public EdgeIndex As Integer
        Public RingCount As Integer
    End Class

    ''' <summary>
    ''' Shoelace formula in the Y-Z plane, positive for counterclockwise rings. Example: (0,0),
    ''' (1,0), (1,1), (0,1) gives 1.
    ''' </summary>
    Private Shared Function SignedArea(ByVal points As List(Of BridgeCustomBeamPoint)) As Double
        Dim result As Double
        For index As Integer = 0 To points.Count - 1
            Dim nextIndex As Integer = (index + 1) Mod points.Count
            result += points(index).Y * points(nextIndex).Z - points(nextIndex).Y * points(index).Z
        Next
        Return result / 2.0R
    End Function

    ''' <summary>
    ''' Twice the signed area of triangle abc; only its sign is used.
    ''' </summary>
    Private Shared Function CoordinateArea(ByVal a As Coordinate, ByVal b As Coordinate, ByVal c As Coordinate) As Double
        Return (b.X - a.X) * (c.Y - a.Y) - (b.Y - a.Y) * (c.X - a.X)
    End Function

    ''' <summary>
    ''' 2D cross product, positive when the second vector turns counterclockwise from the first.
    ''' </summary>
    Private Shared Function Cross(ByVal firstY As Double, ByVal firstZ As Double, ByVal secondY As Double, ByVal secondZ As Double) As Double
        Return firstY * secondZ - firstZ * secondY
    End Function

    ''' <summary>
    ''' Compares each axis within CoordinateTolerance rather than using Euclidean distance.
    ''' </summary>
    Private Shared Function SamePoint(ByVal first As BridgeCustomBeamPoint, ByVal second As BridgeCustomBeamPoint) As Boolean
        Return Math.Abs(first.Y - second.Y) <= CoordinateTolerance AndAlso Math.Abs(first.Z - second.Z) <= CoordinateTolerance
    End Function

    ''' <summary>
    ''' Gives both directions of an edge the same key, with invariant culture keeping the text
    ''' stable. Example: (7, 3) and (3, 7) both give "3:7".
    ''' </summary>
    Private Shared Function EdgeKey(ByVal first As Integer, ByVal second As Integer) As String
        Return Math.Min(first, second).ToString(Globalization.CultureInfo.InvariantCulture) & ":" & Math.Max(first, second).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Sub RequireFinite(ByVal value As Double, ByVal parameterName As String)
        If Not IsFinite(value) Then
            Throw New ArgumentException("Значение должно быть конечным числом.", parameterName)
        End If
    End Sub

    ''' <summary>
    ''' NaN and both infinities fail.
    ''' </summary>
    Private Shared Function IsFinite(ByVal value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function
End Class
