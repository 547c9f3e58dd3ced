' Builds beam meshes from a custom cross-section, extracts the beam's visible top shell and
' measures its vertical clearance to a design surface. CreateWorldMesh calls CreateLocalMesh, then
' places the local vertices in a frame spanning the two supports. GetUpperSurface and
' CalculateClearanceDelta share one pipeline: upward faces are projected to plan relative to a
' shared minimum-XY origin, indexed in an STR tree, intersected pairwise and compared through each
' face's plane equation. Plan overlays in GetUpperSurface snap to the CoordinateTolerance grid.
' Counters and caps stop both passes on inputs that are too large.
Option Explicit On
Option Strict On
Option Infer Off

Imports NetTopologySuite.Geometries
Imports NetTopologySuite.Index.Strtree
Imports NetTopologySuite.Operation.Overlay
Imports NetTopologySuite.Operation.OverlayNG
Imports NetTopologySuite.Operation.Union
Imports NetTopologySuite.Triangulate.Polygon
Imports Topomatic.Cad.Foundation

''' <summary>
''' Создает локальные и мировые сетки пользовательских балок и вычисляет зазоры до проектной поверхности.
''' </summary>
Public NotInheritable Class BridgeCustomBeamRuntimeGeometry

    ''' <summary>
    ''' Distance under which points are treated as equal. It also sets the snap grid and the minimum
    ''' length for the cross product used to build the beam frame.
    ''' </summary>
    Private Const CoordinateTolerance As Double = 0.000000001R
    ''' <summary>
    ''' Plan areas at or below this are treated as empty, both for overlaps and for degenerate
    ''' footprints or triangles.
    ''' </summary>
    Private Const AreaTolerance As Double = 0.0000000001R
    ''' <summary>
    ''' Width of the inward buffer used to ignore thin uncovered slivers in the surface coverage
    ''' check. Any part narrower than about twice this vanishes.
    ''' </summary>
    Private Const PlanCoverageTolerance As Double = 0.0000001R
    ''' <summary>
    ''' Cap on triangles emitted by GetUpperSurface. It is checked after each owner face is
    ''' processed, so the result may slightly exceed it before the throw.
    ''' </summary>
    Private Const MaximumOutputTriangles As Integer = 500000
    ''' <summary>
    ''' Cap on face pairs examined. It is counted across the whole call, not per face.
    ''' </summary>
    Private Const MaximumCandidatePairs As Integer = 2000000

    ''' <summary>
    ''' Default factory with floating precision, used for footprints and for rebuilding clipped
    ''' polygons.
    ''' </summary>
    Private Shared ReadOnly Factory As New GeometryFactory()
    ''' <summary>
    ''' Fixed precision model with scale 1e9, so snapping overlays round coordinates to multiples of
    ''' 1e-9 in the local plan frame.
    ''' </summary>
    Private Shared ReadOnly Grid As New PrecisionModel(1.0R / CoordinateTolerance)

    ''' <summary>
    ''' One mesh triangle seen in plan: its footprint in local XY, plus its plane written as z = a·x
    ''' + b·y + c in the same local XY. Only faces with a clearly non-zero normal Z are built, so
    ''' the division by normal.Z is defined.
    ''' </summary>
    Private NotInheritable Class ProjectedTriangle

        Public ReadOnly Index As Integer
        Public ReadOnly Footprint As Polygon
        Public ReadOnly Origin As Coordinate
        ''' <summary>
        ''' Copied onto every triangle lifted from this face, so the upper shell keeps the source
        ''' patch of each piece.
        ''' </summary>
        Public ReadOnly SurfacePatchIdentity As Object

        Private ReadOnly _xCoefficient As Double
        Private ReadOnly _yCoefficient As Double
        Private ReadOnly _constant As Double

        Public Sub New(triangleIndex As Integer, first As Vector3D, second As Vector3D, third As Vector3D,
                       projection As Polygon, planOrigin As Coordinate, patchIdentity As Object)
            Me.Index = triangleIndex
            Me.Footprint = projection
            Me.Origin = planOrigin
            Me.SurfacePatchIdentity = patchIdentity

            ' XY is shifted by the plan origin so the plane coefficients work on small numbers.
            ' Elevation must then be called with local coordinates, never world ones.
            Dim firstLocal As New Vector3D(first.X - planOrigin.X, first.Y - planOrigin.Y, first.Z)
            Dim secondLocal As New Vector3D(second.X - planOrigin.X, second.Y - planOrigin.Y, second.Z)
            Dim thirdLocal As New Vector3D(third.X - planOrigin.X, third.Y - planOrigin.Y, third.Z)
            ' From n·(p − p1) = 0 we get z = z1 − (nx/nz)(x − x1) − (ny/nz)(y − y1). For a level
            ' face the normal is (0,0,k), so both coefficients are 0 and the constant is the face
            ' height.
            Dim normal As Vector3D = Vector3D.Cross(secondLocal - firstLocal, thirdLocal - firstLocal)
            _xCoefficient = -normal.X / normal.Z
            _yCoefficient = -normal.Y / normal.Z
            _constant = firstLocal.Z - (_xCoefficient * firstLocal.X) - (_yCoefficient * firstLocal.Y)
        End Sub

        Public Function Elevation(x As Double, y As Double) As Double
            Return (_xCoefficient * x) + (_yCoefficient * y) + _constant
        End Function

        ''' <summary>
        ''' Coefficients are compared exactly. Coplanar faces whose coefficients differ in the last
        ''' bits are treated as different planes and go through the height comparison instead.
        ''' </summary>
        Public Function IsSamePlane(other As ProjectedTriangle) As Boolean
            Return other IsNot Nothing AndAlso
                   _xCoefficient = other._xCoefficient AndAlso
                   _yCoefficient = other._yCoefficient AndAlso
                   _constant = other._constant
        End Function

    End Class

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds the section mesh for the given length, then shifts it so its lowest vertex has Z = 0.
    ''' For example, Z from −0.3 to 1.2 becomes 0 to 1.5.
    ''' </summary>
    Public Shared Function CreateLocalMesh(beam As BeamI, actualLength As Double) As BridgeCustomBeamMesh
        If beam Is Nothing Then
            Throw New ArgumentNullException(NameOf(beam))
        End If
        If beam.CustomGeometry Is Nothing Then
            Throw New ArgumentException("Для балки не задана пользовательская геометрия.", NameOf(beam))
        End If

        Dim rawMesh As BridgeCustomBeamMesh =
            BridgeCustomBeamGeometry.CreateMesh(beam.CustomGeometry, actualLength)
        If rawMesh.Vertices.Count = 0 Then
            Throw New InvalidOperationException("Сетка балки не содержит вершин.")
        End If

        ' Vertex order is kept, so the copied triangle indices remain valid for the shifted vertex
        ' list.
        Dim lowestElevation As Double = rawMesh.Vertices.Min(Function(vertex) vertex.Z)
        Dim result As New BridgeCustomBeamMesh()
        For Each vertex As Vector3D In rawMesh.Vertices
            result.Vertices.Add(New Vector3D(vertex.X, vertex.Y, vertex.Z - lowestElevation))
        Next
        CopyTriangles(rawMesh, result)
        Return result
    End Function

    ''' <summary>
    ''' Places the local mesh between two supports. Local X runs along the support line starting a
    ''' before the start support, local Y is horizontal across it, and local Z = 0 (the lowest
    ''' section point) lies on the support line.
    ''' </summary>
    Public Shared Function CreateWorldMesh(beam As BeamI, startSupport As Vector3D,
                                           endSupport As Vector3D) As BridgeCustomBeamMesh
        If beam Is Nothing Then
            Throw New ArgumentNullException(NameOf(beam))
        End If

        RequireFinite(beam.a, NameOf(beam.a))
        RequireFinite(beam.b, NameOf(beam.b))
        If beam.a < 0.0R OrElse beam.b < 0.0R Then
            Throw New ArgumentException("Консоли балки не могут быть отрицательными.", NameOf(beam))
        End If
        RequireFinite(startSupport, NameOf(startSupport))
        RequireFinite(endSupport, NameOf(endSupport))

        ' With supports (0,0,0) and (10,0,0): xAxis becomes UnitX, yAxis = Z×X = UnitY, zAxis =
        ' X×Y = UnitZ.
        Dim xAxis As Vector3D = endSupport - startSupport
        Dim supportDistance As Double = xAxis.Length
        If supportDistance <= CoordinateTolerance Then
            Throw New ArgumentException("Точки опирания балки совпадают.")
        End If

        xAxis.Normalize()
        Dim globalUp As Vector3D = Vector3D.UnitZ
        ' For a nearly vertical support line, crossing with UnitZ would give an almost-zero
        ' vector, so UnitY serves as the reference instead.
        If Math.Abs(Vector3D.Dot(globalUp, xAxis)) > 0.999R Then
            globalUp = Vector3D.UnitY
        End If
        Dim yAxis As Vector3D = Vector3D.Cross(globalUp, xAxis)
        If yAxis.Length <= CoordinateTolerance Then
            Throw New InvalidOperationException("Не удалось построить систему координат балки.")
        End If
        yAxis.Normalize()
        Dim zAxis As Vector3D = Vector3D.Cross(xAxis, yAxis)
        zAxis.Normalize()

        ' Overall length is the span plus both cantilevers. With a span of 10 and a = b = 0.5 the
        ' mesh is 11 long, and its origin sits 0.5 before the start support.
        Dim actualLength As Double = supportDistance + beam.a + beam.b
        Dim localMesh As BridgeCustomBeamMesh = CreateLocalMesh(beam, actualLength)
        Dim origin As Vector3D = startSupport - (xAxis * beam.a)
        Dim result As New BridgeCustomBeamMesh()

        For Each local As Vector3D In localMesh.Vertices
            result.Vertices.Add(origin + (xAxis * local.X) + (yAxis * local.Y) + (zAxis * local.Z))
        Next

        CopyTriangles(localMesh, result)
        Return result
    End Function

    ''' <summary>
    ''' Keeps, for every upward face, only the plan region where no other upward face is higher,
    ''' then triangulates that region on the face's own plane. Output triangles share no vertices.
    ''' </summary>
    Public Shared Function GetUpperSurface(mesh As BridgeCustomBeamMesh) As BridgeCustomBeamMesh
        ValidateMesh(mesh, NameOf(mesh))

        Dim origin As Coordinate = LocalOrigin(mesh.Vertices)
        Dim upperFaces As List(Of ProjectedTriangle) = CreateProjectedTriangles(mesh, origin, True)
        If upperFaces.Count = 0 Then
            Throw New InvalidOperationException("Сетка не содержит верхних граней.")
        End If

        Dim faceIndex As STRtree(Of ProjectedTriangle) = BuildIndex(upperFaces)
        Dim result As New BridgeCustomBeamMesh()
        Dim candidatePairs As Integer = 0

        ' Owners and candidates are processed in mesh index order so that tie-breaking between
        ' coplanar faces in CreateHigherRegion is deterministic.
        For Each owner As ProjectedTriangle In upperFaces.OrderBy(Function(item) item.Index)
            Dim visible As Geometry = owner.Footprint.Copy()
            Dim candidates As List(Of ProjectedTriangle) =
                faceIndex.Query(owner.Footprint.EnvelopeInternal).OrderBy(Function(item) item.Index).ToList()

            For Each candidate As ProjectedTriangle In candidates
                ' Once nothing of the owner remains visible, further candidates cannot change the
                ' result and are skipped.
                If candidate.Index = owner.Index OrElse visible.IsEmpty Then
                    Continue For
                End If

                candidatePairs += 1
                If candidatePairs > MaximumCandidatePairs Then
                    Throw New InvalidOperationException("Верхняя оболочка балки содержит слишком много пересекающихся граней.")
                End If

                ' The overlays snap-round to the CoordinateTolerance grid. On a grade the footprints of
                ' stacked faces, such as an I-beam's lower flange under its top, share edges that
                ' nearly but not exactly coincide in plan, which floating overlay cannot node.
                Dim overlap As Geometry = Polygonal(OverlayNG.Overlay(owner.Footprint, candidate.Footprint, SpatialFunction.Intersection, Grid))
                If overlap.IsEmpty OrElse overlap.Area <= AreaTolerance Then
                    Continue For
                End If

                ' Removes from the owner only the part of the overlap where the candidate is
                ' strictly higher. Where the two are equal, the owner keeps the area unless the
                ' faces share a plane and the candidate has the lower index.
                Dim higherRegion As Geometry = CreateHigherRegion(owner, candidate, overlap)
                If higherRegion IsNot Nothing AndAlso Not higherRegion.IsEmpty Then
                    visible = Polygonal(OverlayNG.Overlay(visible, higherRegion, SpatialFunction.Difference, Grid))
                End If
            Next

            AddLiftedGeometry(result, visible, owner)
            If result.Triangles.Count > MaximumOutputTriangles Then
                Throw New InvalidOperationException("Верхняя оболочка балки слишком сложна.")
            End If
        Next

        If result.Triangles.Count = 0 Then
            Throw New InvalidOperationException("Верхняя оболочка балки пуста.")
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns the minimum over the beam's upward faces of (surface height − offset − beam height)
    ''' at the same plan point. For example, a surface at 10.0, an offset of 0.2 and a beam top at
    ''' 9.5 give 0.3. A negative result means the gap is smaller than the offset.
    ''' </summary>
    Public Shared Function CalculateClearanceDelta(beamMesh As BridgeCustomBeamMesh,
                                                   surfaceMesh As BridgeCustomBeamMesh,
                                                   offset As Double) As Double
        RequireFinite(offset, NameOf(offset))
        ValidateMesh(beamMesh, NameOf(beamMesh))
        ValidateMesh(surfaceMesh, NameOf(surfaceMesh))

        Dim origin As Coordinate = LocalOrigin(beamMesh.Vertices)
        ' The plan origin comes from the beam alone, and the surface is projected into that same
        ' local frame so both plane equations share one coordinate system.
        Dim beamFaces As List(Of ProjectedTriangle) = CreateProjectedTriangles(beamMesh, origin, True)
        If beamFaces.Count = 0 Then
            Throw New InvalidOperationException("Сетка балки не содержит верхних граней.")
        End If

        Dim beamFootprint As Geometry = UnaryUnionOp.Union(beamFaces.Select(Function(face) face.Footprint).ToList())
        ' Surface faces of either orientation are kept, but vertical ones are dropped because
        ' their plane cannot be written as z = f(x, y).
        Dim surfaceFaces As List(Of ProjectedTriangle) = CreateProjectedTriangles(surfaceMesh, origin, False)
        If surfaceFaces.Count = 0 Then
            Throw New InvalidOperationException("Поверхность не содержит проекционных граней.")
        End If

        ' This cap is checked on envelope hits before exact filtering, so a large surface can fail
        ' here even when few faces truly touch the beam.
        Dim candidateRows As IList(Of ProjectedTriangle) = BuildIndex(surfaceFaces).Query(beamFootprint.EnvelopeInternal)
        If candidateRows.Count > MaximumCandidatePairs Then
            Throw New InvalidOperationException("В область балки попадает слишком много граней проектной поверхности.")
        End If
        Dim relevantSurfaceFaces As List(Of ProjectedTriangle) =
            candidateRows.Where(Function(face) face.Footprint.Intersects(beamFootprint)).ToList()
        If relevantSurfaceFaces.Count = 0 Then
            Throw New InvalidOperationException("Проектная поверхность не покрывает балку.")
        End If

        Dim surfaceFootprint As Geometry = UnaryUnionOp.Union(
            relevantSurfaceFaces.Select(Function(face) face.Footprint).ToList())
        Dim uncovered As Geometry = beamFootprint.Difference(surfaceFootprint)
        ' A non-empty difference only fails if something survives shrinking by
        ' PlanCoverageTolerance. Hairline gaps left by union rounding are accepted.
        If Not uncovered.IsEmpty AndAlso Not uncovered.Buffer(-PlanCoverageTolerance).IsEmpty Then
            Throw New InvalidOperationException("Проектная поверхность не покрывает всю верхнюю область балки.")
        End If

        Dim surfaceIndex As STRtree(Of ProjectedTriangle) = BuildIndex(relevantSurfaceFaces)
        Dim minimum As Double = Double.PositiveInfinity
        Dim candidatePairs As Integer = 0

        For Each beamFace As ProjectedTriangle In beamFaces
            For Each surfaceFace As ProjectedTriangle In surfaceIndex.Query(beamFace.Footprint.EnvelopeInternal)
                candidatePairs += 1
                If candidatePairs > MaximumCandidatePairs Then
                    Throw New InvalidOperationException("Расчет зазора требует слишком много пар треугольников.")
                End If
                Dim overlap As Geometry = beamFace.Footprint.Intersection(surfaceFace.Footprint)
                If overlap.IsEmpty OrElse overlap.Area <= AreaTolerance Then
                    Continue For
                End If

                ' The overlap of two triangles is convex, and the clearance is a difference of two
                ' linear functions, so its minimum over the overlap lies at a vertex. Checking
                ' only vertices is therefore enough.
                For Each vertex As Coordinate In overlap.Coordinates
                    Dim clearance As Double =
                        surfaceFace.Elevation(vertex.X, vertex.Y) - offset -
                        beamFace.Elevation(vertex.X, vertex.Y)
                    If clearance < minimum Then
                        minimum = clearance
                    End If
                Next
            Next
        Next

        ' Reached when every candidate pair overlapped by no more than AreaTolerance.
        If Double.IsPositiveInfinity(minimum) Then
            Throw New InvalidOperationException("Не найдено пересечение балки с проектной поверхностью.")
        End If
        Return minimum
    End Function

    ''' <summary>
    ''' Returns the part of the overlap where the candidate lies strictly above the owner, or
    ''' Nothing. For coplanar faces, the whole overlap goes to the lower-indexed face, so each
    ''' shared region is kept by exactly one of them.
    ''' </summary>
    Private Shared Function CreateHigherRegion(owner As ProjectedTriangle, candidate As ProjectedTriangle,
                                               overlap As Geometry) As Geometry
        If candidate.IsSamePlane(owner) Then
            Return If(candidate.Index < owner.Index, overlap, Nothing)
        End If

        ' On a convex overlap the height difference is linear. If all vertex differences share a
        ' sign, the whole region does too, and clipping is not needed.
        Dim differences As Double() = overlap.Coordinates.
            Select(Function(vertex) candidate.Elevation(vertex.X, vertex.Y) -
                                    owner.Elevation(vertex.X, vertex.Y)).ToArray()
        If differences.Length = 0 Then
            Return Nothing
        End If
        If differences.All(Function(value) value <= 0.0R) Then
            Return Nothing
        End If
        If differences.All(Function(value) value > 0.0R) Then
            Return overlap
        End If

        Dim higherPolygons As New List(Of Geometry)()
        ' Only exterior rings are clipped. Polygons produced by intersecting two triangles have no
        ' holes.
        For Each part As Polygon In EnumeratePolygons(overlap)
            Dim points As List(Of Coordinate) = ClipByHeightDifference(
                part.ExteriorRing.Coordinates.Take(part.ExteriorRing.NumPoints - 1).
                Select(Function(vertex) New Coordinate(vertex)).ToList(), owner, candidate)
            If points.Count < 3 Then
                Continue For
            End If

            ' The clipped ring is open, so the first point is repeated to close it before a
            ' polygon is built.
            points.Add(New Coordinate(points(0)))
            Dim highPart As Polygon = Factory.CreatePolygon(points.ToArray())
            If highPart.Area > AreaTolerance Then
                higherPolygons.Add(highPart)
            End If
        Next

        If higherPolygons.Count = 0 Then
            Return Nothing
        End If
        Return UnaryUnionOp.Union(higherPolygons)
    End Function

    ''' <summary>
    ''' Clips a closed ring, given without its repeated end point, to the half-plane where the
    ''' candidate is above the owner (a single-boundary Sutherland–Hodgman pass). A difference of
    ''' exactly zero counts as not higher.
    ''' </summary>
    Private Shared Function ClipByHeightDifference(points As List(Of Coordinate),
                                                   owner As ProjectedTriangle,
                                                   candidate As ProjectedTriangle) As List(Of Coordinate)
        Dim result As New List(Of Coordinate)()
        If points.Count = 0 Then
            Return result
        End If

        ' Starting from the last point makes the first loop pass handle the closing edge.
        Dim previous As Coordinate = points(points.Count - 1)
        Dim previousDelta As Double = candidate.Elevation(previous.X, previous.Y) -
                                      owner.Elevation(previous.X, previous.Y)

        For Each current As Coordinate In points
            Dim currentDelta As Double = candidate.Elevation(current.X, current.Y) -
                                         owner.Elevation(current.X, current.Y)
            Dim previousIsHigh As Boolean = previousDelta > 0.0R
            Dim currentIsHigh As Boolean = currentDelta > 0.0R

            ' When the sign changes along an edge, the zero of the linear difference is inserted.
            ' For example, deltas of 0.2 and −0.6 give ratio 0.2 / 0.8 = 0.25, a quarter of the
            ' way from previous to current.
            If previousIsHigh <> currentIsHigh Then
                Dim denominator As Double = previousDelta - currentDelta
                If denominator <> 0.0R Then
                    Dim ratio As Double = previousDelta / denominator
                    result.Add(New Coordinate(
                        previous.X + ((current.X - previous.X) * ratio),
                        previous.Y + ((current.Y - previous.Y) * ratio)))
                End If
            End If
            If currentIsHigh Then
                result.Add(New Coordinate(current))
            End If
            previous = current
            previousDelta = currentDelta
        Next

        ' Crossings that land on a kept vertex would duplicate it, so repeated points are removed
        ' before the ring is used.
        Return RemoveAdjacentDuplicates(result)
    End Function

    ''' <summary>
    ''' Triangulates each polygon of the visible region, including holes, and lifts every triangle
    ''' onto the source face's plane. Local XY is turned back into world XY by adding the origin.
    ''' </summary>
    Private Shared Sub AddLiftedGeometry(result As BridgeCustomBeamMesh, region As Geometry,
                                         source As ProjectedTriangle)
        For Each part As Polygon In EnumeratePolygons(region)
            If part.Area <= AreaTolerance Then
                Continue For
            End If

            Dim triangles As Geometry = ConstrainedDelaunayTriangulator.Triangulate(part)
            For index As Integer = 0 To triangles.NumGeometries - 1
                Dim face As Polygon = TryCast(triangles.GetGeometryN(index), Polygon)
                If face Is Nothing OrElse face.Area <= AreaTolerance Then
                    Continue For
                End If

                Dim coordinates As Coordinate() = face.ExteriorRing.Coordinates
                Dim first As New Vector3D(coordinates(0).X + source.Origin.X,
                                          coordinates(0).Y + source.Origin.Y,
                                          source.Elevation(coordinates(0).X, coordinates(0).Y))
                Dim second As New Vector3D(coordinates(1).X + source.Origin.X,
                                           coordinates(1).Y + source.Origin.Y,
                                           source.Elevation(coordinates(1).X, coordinates(1).Y))
                Dim third As New Vector3D(coordinates(2).X + source.Origin.X,
                                          coordinates(2).Y + source.Origin.Y,
                                          source.Elevation(coordinates(2).X, coordinates(2).Y))
                ' Triangles are made counterclockwise in plan, so each lifted triangle's normal
                ' has positive Z and it faces upward, like its source face.
                If Cross2D(first, second, third) < 0.0R Then
                    Dim changed As Vector3D = second
                    second = third
                    third = changed
                End If

                AddTriangle(result, first, second, third, source.SurfacePatchIdentity)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Projects mesh triangles to plan relative to origin. With upwardOnly it keeps faces whose
    ''' normal Z exceeds the tolerance; otherwise it keeps any face that is not vertical. Each kept
    ''' face keeps its original mesh triangle index.
    ''' </summary>
    Private Shared Function CreateProjectedTriangles(mesh As BridgeCustomBeamMesh, origin As Coordinate,
                                                     upwardOnly As Boolean) As List(Of ProjectedTriangle)
        Dim result As New List(Of ProjectedTriangle)()
        For index As Integer = 0 To mesh.Triangles.Count - 1
            Dim meshTriangle As BridgeCustomBeamTriangle = mesh.Triangles(index)
            Dim first As Vector3D = mesh.Vertices(meshTriangle.A)
            Dim second As Vector3D = mesh.Vertices(meshTriangle.B)
            Dim third As Vector3D = mesh.Vertices(meshTriangle.C)
            Dim triangleNormal As Vector3D = Vector3D.Cross(second - first, third - first)
            ' AndAlso binds tighter than OrElse, so the two mode-specific tests are evaluated as
            ' separate alternatives.
            If upwardOnly AndAlso triangleNormal.Z <= CoordinateTolerance OrElse
               Not upwardOnly AndAlso Math.Abs(triangleNormal.Z) <= CoordinateTolerance Then
                Continue For
            End If

            Dim coordinates As Coordinate() = {
                New Coordinate(first.X - origin.X, first.Y - origin.Y),
                New Coordinate(second.X - origin.X, second.Y - origin.Y),
                New Coordinate(third.X - origin.X, third.Y - origin.Y),
                New Coordinate(first.X - origin.X, first.Y - origin.Y)
            }
            Dim footprint As Polygon = Factory.CreatePolygon(coordinates)
            ' Footprint area is unsigned, so clockwise triangles pass this check. It only removes
            ' faces that collapse to a line in plan.
            If footprint.Area <= AreaTolerance Then
                Continue For
            End If
            result.Add(New ProjectedTriangle(index, first, second, third, footprint, origin,
                                             meshTriangle.SurfacePatchIdentity))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Indexes faces by plan envelope. Build is called once after all inserts, because the STR tree
    ''' allows queries only after it is built and takes no inserts after that.
    ''' </summary>
    Private Shared Function BuildIndex(
                                    faces As IEnumerable(Of ProjectedTriangle)) As STRtree(Of ProjectedTriangle)
        Dim result As New STRtree(Of ProjectedTriangle)()
        For Each face As ProjectedTriangle In faces
            result.Insert(face.Footprint.EnvelopeInternal, face)
        Next
        result.Build()
        Return result
    End Function

    ''' <summary>
    ''' Drops consecutive points within CoordinateTolerance of each other, then drops a last point
    ''' that repeats the first, so the ring stays open for the caller to close.
    ''' </summary>
    Private Shared Function RemoveAdjacentDuplicates(points As List(Of Coordinate)) As List(Of Coordinate)
        Dim result As New List(Of Coordinate)()
        For Each vertex As Coordinate In points
            If result.Count = 0 OrElse
               result(result.Count - 1).Distance(vertex) > CoordinateTolerance Then
                result.Add(vertex)
            End If
        Next
        If result.Count > 1 AndAlso
           result(0).Distance(result(result.Count - 1)) <= CoordinateTolerance Then
            result.RemoveAt(result.Count - 1)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Appends three fresh vertices for each triangle instead of reusing existing ones. The mesh
    ''' therefore grows by three vertices per triangle and has no shared edges.
    ''' </summary>
    Private Shared Sub AddTriangle(mesh As BridgeCustomBeamMesh, first As Vector3D, second As Vector3D,
                                   third As Vector3D, surfacePatchIdentity As Object)
        Dim offset As Integer = mesh.Vertices.Count
        mesh.Vertices.Add(first)
        mesh.Vertices.Add(second)
        mesh.Vertices.Add(third)
        Dim surfaceTriangle As New BridgeCustomBeamTriangle(
            offset, offset + 1, offset + 2, BridgeCustomBeamTriangleKind.Outer)
        surfaceTriangle.SurfacePatchIdentity = surfacePatchIdentity
        mesh.Triangles.Add(surfaceTriangle)
    End Sub

    ''' <summary>
    ''' Copies triangle indices unchanged. The target's vertices must already be in the same order
    ''' as the source's.
    ''' </summary>
    Private Shared Sub CopyTriangles(source As BridgeCustomBeamMesh, target As BridgeCustomBeamMesh)
        For Each sourceTriangle As BridgeCustomBeamTriangle In source.Triangles
            Dim copy As New BridgeCustomBeamTriangle(sourceTriangle.A, sourceTriangle.B, sourceTriangle.C, sourceTriangle.Kind)
            copy.SurfacePatchIdentity = sourceTriangle.SurfacePatchIdentity
            target.Triangles.Add(copy)
        Next
    End Sub

    ''' <summary>
    ''' Twice the signed plan area of the triangle. It is positive when the three points run
    ''' counterclockwise in XY.
    ''' </summary>
    Private Shared Function Cross2D(first As Vector3D, second As Vector3D, third As Vector3D) As Double
        Return ((second.X - first.X) * (third.Y - first.Y)) -
            ((second.Y - first.Y) * (third.X - first.X))
    End Function

    ''' <summary>
    ''' The minimum X and Y over all vertices, so every local plan coordinate is non-negative and
    ''' stays small relative to the 1e-9 snap grid.
    ''' </summary>
    Private Shared Function LocalOrigin(points As IEnumerable(Of Vector3D)) As Coordinate
        Dim values As List(Of Vector3D) = points.ToList()
        If values.Count = 0 Then
            Throw New ArgumentException("Сетка не содержит вершин.")
        End If
        Return New Coordinate(values.Min(Function(vertex) vertex.X),
                              values.Min(Function(vertex) vertex.Y))
    End Function

    ''' <summary>
    ''' Rejects a missing or empty mesh, non-finite vertices, and triangles that are missing or have
    ''' indices outside the vertex list. Both public surface methods call this first.
    ''' </summary>
    Private Shared Sub ValidateMesh(mesh As BridgeCustomBeamMesh, parameterName As String)
        If mesh Is Nothing Then
            Throw New ArgumentNullException(parameterName)
        End If
        If mesh.Vertices Is Nothing OrElse mesh.Triangles Is Nothing OrElse
           mesh.Vertices.Count = 0 OrElse mesh.Triangles.Count = 0 Then
            Throw New ArgumentException("Сетка не содержит геометрии.", parameterName)
        End If
        For Each vertex As Vector3D In mesh.Vertices
            RequireFinite(vertex, parameterName)
        Next
        For Each meshTriangle As BridgeCustomBeamTriangle In mesh.Triangles
            If meshTriangle Is Nothing OrElse
               meshTriangle.A < 0 OrElse meshTriangle.B < 0 OrElse meshTriangle.C < 0 OrElse
               meshTriangle.A >= mesh.Vertices.Count OrElse
               meshTriangle.B >= mesh.Vertices.Count OrElse
               meshTriangle.C >= mesh.Vertices.Count Then
                Throw New ArgumentException("Сетка содержит некорректные индексы.", parameterName)
            End If
        Next
    End Sub

    Private Shared Sub RequireFinite(vector As Vector3D, parameterName As String)
        RequireFinite(vector.X, parameterName)
        RequireFinite(vector.Y, parameterName)
        RequireFinite(vector.Z, parameterName)
    End Sub

    Private Shared Sub RequireFinite(value As Double, parameterName As String)
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
            Throw New ArgumentOutOfRangeException(parameterName, "Значение должно быть конечным.")
        End If
    End Sub

    ''' <summary>
    ''' The areal part of an overlay result. The overlay keeps lines and points where edges touch
    ''' or collapse on the grid, and it takes no mixed-dimension input in the next step.
    ''' </summary>
    Private Shared Function Polygonal(shape As Geometry) As Geometry
        Return Factory.BuildGeometry(EnumeratePolygons(shape).Cast(Of Geometry)().ToList())
    End Function

    ''' <summary>
    ''' Yields every polygon in a geometry, flattening nested collections (including multipolygons)
    ''' and skipping lines and points. Returns nothing for Nothing or empty input.
    ''' </summary>
    Private Shared Iterator Function EnumeratePolygons(shape As Geometry) As IEnumerable(Of Polygon)
        If shape Is Nothing OrElse shape.IsEmpty Then
            Return
        End If

        Dim singlePolygon As Polygon = TryCast(shape, Polygon)
        If singlePolygon IsNot Nothing Then
            Yield singlePolygon
            Return
        End If
        If TypeOf shape IsNot GeometryCollection Then
            Return
        End If

        For index As Integer = 0 To shape.NumGeometries - 1
            For Each nestedPolygon As Polygon In EnumeratePolygons(shape.GetGeometryN(index))
                Yield nestedPolygon
            Next
        Next
    End Function

End Class
