' Clips plan-view triangles and polylines against a closed contour polygon with NetTopologySuite
' and returns the pieces inside it. Each public entry point first rejects null, NaN or infinite
' points, then builds the contour polygon, which also rejects zero-area and self-intersecting
' contours. It then intersects the input with that polygon and walks the result recursively.
' Polygon pieces are re-triangulated by constrained Delaunay triangulation, and line pieces become
' point lists. One shared factory builds the geometry, and one tolerance filters both slivers and
' zero-length segments.
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.Triangulate.Polygon

Public Class BridgeDeckPlanTriangle
    Public Property A As BridgeDeckPlanPoint
    Public Property B As BridgeDeckPlanPoint
    Public Property C As BridgeDeckPlanPoint

    ''' <summary>
    ''' Leaves all three corners as Nothing until they are assigned.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal pointA As BridgeDeckPlanPoint, ByVal pointB As BridgeDeckPlanPoint, ByVal pointC As BridgeDeckPlanPoint)
        A = pointA
        B = pointB
        C = pointC
    End Sub
End Class

Public NotInheritable Class BridgeDeckContourGeometry
    ''' <summary>
    ''' Threshold for degenerate results, used for polygon area and also for line length in
    ''' AppendLineStrings.
    ''' </summary>
    Private Const AreaTolerance As Double = 1.0E-12
    Private Shared ReadOnly Factory As New GeometryFactory()

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Throws the same ArgumentException or ArgumentNullException that clipping would, then
    ''' discards the built polygon.
    ''' </summary>
    Public Shared Sub Validate(ByVal contour As IEnumerable(Of BridgeDeckPlanPoint))
        CreateContourPolygon(contour)
    End Sub

    Public Shared Function ClipTriangle(ByVal first As BridgeDeckPlanPoint, ByVal second As BridgeDeckPlanPoint, ByVal third As BridgeDeckPlanPoint, ByVal contour As IEnumerable(Of BridgeDeckPlanPoint)) As List(Of BridgeDeckPlanTriangle)
        RequirePoint(first, "first")
        RequirePoint(second, "second")
        RequirePoint(third, "third")

        ' The ring gets four coordinates because the first point is repeated to close it.
        Dim triangle = Factory.CreatePolygon(CloseCoordinates({first, second, third}))
        ' Collinear or coincident corners give an area of 0, so they are rejected before any
        ' intersection.
        If triangle.Area <= AreaTolerance Then
            Throw New ArgumentException("Исходный треугольник вырожден.")
        End If

        ' The intersection may be a Polygon, a MultiPolygon, or a collection holding points or
        ' lines where the triangle only touches the contour.
        Dim intersection = triangle.Intersection(CreateContourPolygon(contour))
        Dim result As New List(Of BridgeDeckPlanTriangle)()
        ' A triangle lying wholly outside the contour yields an empty list rather than an error.
        AppendTriangles(intersection, result)
        Return result
    End Function

    Public Shared Function ClipLineString(ByVal points As IEnumerable(Of BridgeDeckPlanPoint), ByVal contour As IEnumerable(Of BridgeDeckPlanPoint)) As List(Of List(Of BridgeDeckPlanPoint))
        If points Is Nothing Then
            Throw New ArgumentNullException("points")
        End If

        ' Materialized once so the sequence is enumerated only one time across the count check,
        ' validation and coordinate building.
        Dim pointList = points.ToList()
        If pointList.Count < 2 Then
            Throw New ArgumentException("Линия должна содержать не менее двух точек.", "points")
        End If

        For Each point In pointList
            RequirePoint(point, "points")
        Next

        ' Unlike contours, the line is not closed, so its first and last points stay distinct.
        Dim line = Factory.CreateLineString(pointList.Select(Function(point) New Coordinate(point.X, point.Y)).ToArray())
        Dim intersection = line.Intersection(CreateContourPolygon(contour))
        Dim result As New List(Of List(Of BridgeDeckPlanPoint))()
        ' A line that leaves and re-enters the contour comes back as a MultiLineString, giving two
        ' separate point lists.
        AppendLineStrings(intersection, result)
        Return result
    End Function

    Private Shared Function CreateContourPolygon(ByVal contour As IEnumerable(Of BridgeDeckPlanPoint)) As Polygon
        If contour Is Nothing Then
            Throw New ArgumentNullException("contour")
        End If

        Dim pointList = contour.ToList()
        If pointList.Count < 3 Then
            Throw New ArgumentException("Контур должен содержать не менее трех точек.", "contour")
        End If

        For Each point In pointList
            RequirePoint(point, "contour")
        Next

        ' A contour passed already closed keeps its count, and an open one gains its first point
        ' again.
        Dim contourPolygon = Factory.CreatePolygon(CloseCoordinates(pointList))
        ' IsValidOp rejects shapes such as a bow-tie whose edges cross, which intersection would
        ' otherwise mishandle.
        If contourPolygon.Area <= AreaTolerance OrElse Not (New NetTopologySuite.Operation.Valid.IsValidOp(contourPolygon)).IsValid Then
            Throw New ArgumentException("Контур обрезки самопересекается или имеет нулевую площадь.", "contour")
        End If

        Return contourPolygon
    End Function

    Private Shared Function CloseCoordinates(ByVal points As IEnumerable(Of BridgeDeckPlanPoint)) As Coordinate()
        Dim coordinates = points.Select(Function(point) New Coordinate(point.X, point.Y)).ToList()
        ' Callers always pass at least three points, so indexing the first and last coordinates
        ' cannot fail here.
        If Not coordinates(0).Equals2D(coordinates(coordinates.Count - 1)) Then
            coordinates.Add(coordinates(0).Copy())
        End If

        Return coordinates.ToArray()
    End Function

    Private Shared Sub AppendTriangles(ByVal geometry As Geometry, ByVal result As List(Of BridgeDeckPlanTriangle))
        If geometry Is Nothing OrElse geometry.IsEmpty Then
            Return
        End If

        If TypeOf geometry Is Polygon Then
            ' Clipped pieces can be non-convex, so the triangulation splits them into triangles
            ' that stay inside the piece.
            Dim triangulation = ConstrainedDelaunayTriangulator.Triangulate(geometry)
            For index As Integer = 0 To triangulation.NumGeometries - 1
                Dim triangle = TryCast(triangulation.GetGeometryN(index), Polygon)
                ' Skips near-zero-area slivers the triangulation can produce.
                If triangle Is Nothing OrElse triangle.Area <= AreaTolerance Then
                    Continue For
                End If

                ' Each triangle ring holds four coordinates, and the fourth repeats the first, so
                ' the first three suffice.
                Dim coordinates = triangle.ExteriorRing.Coordinates
                result.Add(New BridgeDeckPlanTriangle(ToPoint(coordinates(0)), ToPoint(coordinates(1)), ToPoint(coordinates(2))))
            Next
            Return
        End If

        ' MultiPolygon and other collections recurse here, while stray points and lines are
        ' dropped.
        Dim collection = TryCast(geometry, GeometryCollection)
        If collection IsNot Nothing Then
            For index As Integer = 0 To collection.NumGeometries - 1
                AppendTriangles(collection.GetGeometryN(index), result)
            Next
        End If
    End Sub

    Private Shared Sub AppendLineStrings(ByVal geometry As Geometry, ByVal result As List(Of List(Of BridgeDeckPlanPoint)))
        If geometry Is Nothing OrElse geometry.IsEmpty Then
            Return
        End If

        Dim line = TryCast(geometry, LineString)
        If line IsNot Nothing Then
            ' Drops zero-length fragments where the line only touches the contour.
            If line.Length <= AreaTolerance Then
                Return
            End If

            result.Add(line.Coordinates.Select(Function(coordinate) ToPoint(coordinate)).ToList())
            Return
        End If

        Dim collection = TryCast(geometry, GeometryCollection)
        If collection IsNot Nothing Then
            For index As Integer = 0 To collection.NumGeometries - 1
                AppendLineStrings(collection.GetGeometryN(index), result)
            Next
        End If
    End Sub

    Private Shared Function ToPoint(ByVal coordinate As Coordinate) As BridgeDeckPlanPoint
        Return New BridgeDeckPlanPoint(coordinate.X, coordinate.Y)
    End Function

    Private Shared Sub RequirePoint(ByVal point As BridgeDeckPlanPoint, ByVal parameterName As String)
        If point Is Nothing OrElse Double.IsNaN(point.X) OrElse Double.IsInfinity(point.X) OrElse Double.IsNaN(point.Y) OrElse Double.IsInfinity(point.Y) Then
            Throw New ArgumentException("Контур содержит некорректную точку.", parameterName)
        End If
    End Sub
End Class
