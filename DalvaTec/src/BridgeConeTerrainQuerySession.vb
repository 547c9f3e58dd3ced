' Answers elevation queries on a triangulated surface, one point at a time. TryGetElevation
' collects the triangles found around a tiny box at the point, reads and validates their vertices,
' rejects degenerate ones, and evaluates each candidate that contains the point. When several
' triangles contain the point, as on a shared edge or vertex, they must agree within
' QueryElevationTolerance; the first one in index order is returned. Inconsistent or broken
' surface data throws InvalidDataException instead of returning False. False with NaN means only
' that no triangle contains the point.
Imports Topomatic.Cad.Foundation
Imports Topomatic.Sfc

Friend NotInheritable Class BridgeConeTerrainQuerySession

    ''' <summary>
    ''' Half-size added on each side of the zero-size query box, so the search box has positive
    ''' extent around the point.
    ''' </summary>
    Private Const QueryBoundsTolerance As Double = 1.0E-09
    ''' <summary>
    ''' Relative threshold for degenerate triangles in ValidateCandidateTriangle.
    ''' </summary>
    Private Const CandidateGeometryTolerance As Double = 1.0E-12
    ''' <summary>
    ''' Floor of QueryElevationTolerance, used whenever eight ULP of the elevations is smaller.
    ''' </summary>
    Private Const ElevationAbsoluteTolerance As Double = 1.0E-08

    Private ReadOnly surfaceValue As Surface

    Friend Sub New(ByVal surface As Surface)

        If surface Is Nothing Then

            Throw New ArgumentNullException("surface")
        End If

        surfaceValue = surface
    End Sub

    Friend Function TryGetElevation(ByVal point As Vector2D, ByRef elevation As Double) As Boolean

        If Not QueryIsFinite(point.X) OrElse Not QueryIsFinite(point.Y) Then

            Throw New IO.InvalidDataException("Координаты запроса ЦМР должны быть конечными числами.")
        End If

        ' A box built from one point has zero size; inflating it gives a width of 2e-9 on each
        ' axis.
        Dim requestBounds As BoundingBox2D = BoundingBox2D.CreateFromPoints(New List(Of Vector2D)() From {point})
        requestBounds.Inflate(QueryBoundsTolerance, QueryBoundsTolerance)

        Dim triangleIndexes As New List(Of Integer)()

        surfaceValue.FindTriangles(requestBounds, triangleIndexes)

        Dim triangles As SurfaceTriangleArray = surfaceValue.Triangles
        Dim points As SurfacePointArray = surfaceValue.Points

        If triangles Is Nothing OrElse points Is Nothing Then

            Throw New IO.InvalidDataException("Триангуляция ЦМР недоступна.")
        End If

        Dim candidates As New List(Of Vector3D())()

        ' Duplicates are dropped and indexes sorted, so each triangle is checked once and the
        ' returned elevation does not depend on the order the search returns.
        For Each index As Integer In triangleIndexes.Distinct().OrderBy(Function(value) value)

            If index < 0 OrElse index >= triangles.Count Then

                Throw New IO.InvalidDataException("Индекс треугольника ЦМР выходит за допустимый диапазон.")
            End If

            Dim triangle As SurfaceTriangle = triangles(index)

            ' Removed triangles are skipped, but a live triangle that refers to a removed vertex
            ' is an error.
            If triangle.IsRemoved Then

                Continue For
            End If

            Dim vertices(2) As Vector3D
            Dim vertexIndexes() As Integer = {triangle.A, triangle.B, triangle.C}

            For vertexPosition As Integer = 0 To vertexIndexes.Length - 1

                Dim vertexIndex As Integer = vertexIndexes(vertexPosition)

                If vertexIndex < 0 OrElse vertexIndex >= points.Count Then

                    Throw New IO.InvalidDataException("Треугольник ЦМР ссылается на отсутствующую вершину.")
                End If

                Dim surfacePoint As SurfacePoint = points(vertexIndex)

                If surfacePoint.IsRemoved Then

                    Throw New IO.InvalidDataException("Треугольник ЦМР ссылается на удалённую вершину.")
                End If

                Dim vertex As Vector3D = surfacePoint.Vertex

                If Not QueryIsFinite(vertex.X) OrElse Not QueryIsFinite(vertex.Y) OrElse Not QueryIsFinite(vertex.Z) Then

                    Throw New IO.InvalidDataException("Треугольник ЦМР содержит недопустимую вершину.")
                End If

                vertices(vertexPosition) = vertex
            Next

            ' Degenerate triangles throw before any elevation is computed.
            ValidateCandidateTriangle(vertices)
            candidates.Add(vertices)
        Next

        Dim hasElevation As Boolean = False
        Dim firstElevation As Double = 0.0
        Dim candidateElevation As Double
        Dim slope As Double

        For Each candidate In candidates

            If Not SurfaceElevationGeometry.TryGetElevationOnTriangle(
                    point,
                    candidate(0),
                    candidate(1),
                    candidate(2),
                    False,
                    candidateElevation,
                    slope) Then

                Continue For
            End If

            ' Each candidate is compared only with the first accepted elevation.
            If hasElevation AndAlso Math.Abs(candidateElevation - firstElevation) > QueryElevationTolerance(candidateElevation, firstElevation) Then

                Throw New IO.InvalidDataException("Содержащие точку треугольники ЦМР задают разные отметки.")
            End If

            If Not hasElevation Then

                firstElevation = candidateElevation
                hasElevation = True
            End If
        Next

        If hasElevation Then

            elevation = firstElevation
            ' Assigning the function name sets the return value; the function ends after this If.
            TryGetElevation = True
        Else

            elevation = Double.NaN
            TryGetElevation = False
        End If
    End Function

    ''' <summary>
    ''' Computes twice the signed XY area from the cross product of two edges and compares it with
    ''' the longest squared edge, so the test does not depend on scale. Edges (1,0) and (0,1) give 1
    ''' against 2e-12 and pass; edges (1,0) and (2,1e-13) give 1e-13 against 4e-12 and throw. Z is
    ''' not used.
    ''' </summary>
    Private Shared Sub ValidateCandidateTriangle(ByVal vertices() As Vector3D)

        Dim firstX As Double = vertices(1).X - vertices(0).X
        Dim firstY As Double = vertices(1).Y - vertices(0).Y
        Dim secondX As Double = vertices(2).X - vertices(0).X
        Dim secondY As Double = vertices(2).Y - vertices(0).Y
        Dim thirdX As Double = vertices(2).X - vertices(1).X
        Dim thirdY As Double = vertices(2).Y - vertices(1).Y
        Dim doubleArea As Double = firstX * secondY - firstY * secondX
        Dim lengthSquareScale As Double = Math.Max(firstX * firstX + firstY * firstY, Math.Max(secondX * secondX + secondY * secondY, thirdX * thirdX + thirdY * thirdY))

        If Not QueryIsFinite(doubleArea) OrElse Not QueryIsFinite(lengthSquareScale) OrElse lengthSquareScale <= 0.0 OrElse Math.Abs(doubleArea) <= lengthSquareScale * CandidateGeometryTolerance Then

            Throw New IO.InvalidDataException("ЦМР содержит вырожденный треугольник.")
        End If
    End Sub

    ''' <summary>
    ''' The larger of 1e-8 and eight ULP of the larger-magnitude elevation. Near 100, eight ULP is
    ''' about 1.1e-13, so 1e-8 applies until magnitudes reach 2^23.
    ''' </summary>
    Private Shared Function QueryElevationTolerance(ByVal first As Double, ByVal second As Double) As Double

        Dim ulpScale As Double = Math.Max(QueryUlp(first), QueryUlp(second))

        Return Math.Max(ElevationAbsoluteTolerance, ulpScale * 8.0)
    End Function

    Private Shared Function QueryUlp(ByVal value As Double) As Double

        Dim magnitude As Double = Math.Abs(value)

        If magnitude = 0.0 Then

            ' For zero, the smallest positive double is taken as one ULP.
            Return Double.Epsilon
        End If

        ' For a positive finite double, adding 1 to its bit pattern gives the next representable
        ' value, so the difference is one ULP.
        Dim nextValue As Double = BitConverter.Int64BitsToDouble(BitConverter.DoubleToInt64Bits(magnitude) + 1L)
        Dim difference As Double = nextValue - magnitude
        ' At Double.MaxValue the next bit pattern is infinity, so the ULP is reported as 0 and the
        ' absolute floor decides.
        If Not QueryIsFinite(difference) OrElse difference <= 0.0 Then
            Return 0.0
        End If
        Return difference
    End Function

    Private Shared Function QueryIsFinite(ByVal value As Double) As Boolean

        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function
End Class
