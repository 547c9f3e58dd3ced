' Helpers for a stair's bearing check and its profile, where a profile is a run of
' distance/elevation nodes grouped into segments. Stair and finished cone surface triangles become
' ClearancePlaneTriangle values, each holding an XY footprint and a plane z = a·x + b·y + c.
' EvaluateClearanceExtrema indexes the surface triangles in an STR tree and queries it with each
' lower-envelope triangle's bounding box. It intersects the footprints exactly through the overlay
' helpers and samples the elevation difference at the vertices of each intersection. Geometry
' engine failures are rethrown as ClearanceDiagnosticException so callers handle one exception
' type.
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.Index.Strtree
Imports NetTopologySuite.Operation.Overlay
Imports NetTopologySuite.Operation.OverlayNG

Partial Public NotInheritable Class BridgeConeStairGeometry

    ''' <summary>
    ''' Copies distance and elevation from two nodes; Length is EndDistance minus StartDistance with
    ''' no order check, so nodes at 2.0 and 5.5 give 3.5, and swapping them gives -3.5.
    ''' </summary>
    Private NotInheritable Class ProfileSegment
        Public ReadOnly Property StartDistance As Double
        Public ReadOnly Property EndDistance As Double
        Public ReadOnly Property StartElevation As Double
        Public ReadOnly Property EndElevation As Double
        Public ReadOnly Property IsLanding As Boolean
        Public ReadOnly Property Length As Double
            Get
                Return EndDistance - StartDistance
            End Get
        End Property

        Public Sub New(first As ProfileNode, last As ProfileNode, landing As Boolean)
            StartDistance = first.Distance
            EndDistance = last.Distance
            StartElevation = first.Elevation
            EndElevation = last.Elevation
            IsLanding = landing
        End Sub
    End Class

    Private NotInheritable Class ProfileNode
        Public ReadOnly Property Distance As Double
        Public ReadOnly Property Elevation As Double

        Public Sub New(distance As Double, elevation As Double)
            Me.Distance = distance
            Me.Elevation = elevation
        End Sub
    End Class

#Region "Проверка опирания лестницы"

    ''' <summary>
    ''' Keeps three corners exactly as given, with no degeneracy check, unlike
    ''' ClearancePlaneTriangle.
    ''' </summary>
    Private NotInheritable Class ClearanceRawTriangle
        Public ReadOnly A, B, C As BridgeConeDesignPoint
        Public Sub New(a As BridgeConeDesignPoint, b As BridgeConeDesignPoint, c As BridgeConeDesignPoint)
            Me.A = a : Me.B = b : Me.C = c
        End Sub
    End Class

    ''' <summary>
    ''' Stores a triangle as its XY footprint plus the plane through its corners, so Elevation can
    ''' be read anywhere over the footprint without the corner points.
    ''' </summary>
    Private NotInheritable Class ClearancePlaneTriangle
        Public ReadOnly Index As Integer
        Public ReadOnly Footprint As Polygon
        Private ReadOnly _xCoefficient As Double
        Private ReadOnly _yCoefficient As Double
        Private ReadOnly _constant As Double
        Public Sub New(index As Integer, first As BridgeConeDesignPoint, second As BridgeConeDesignPoint, third As BridgeConeDesignPoint)
            Me.Index = index
            ' Twice the signed XY area; zero means the corners are collinear in plan, as with a
            ' vertical face, and no z = f(x, y) plane exists.
            Dim doubledArea = ClearanceCross2D(first, second, third)
            If doubledArea = 0.0 Then Throw New ClearanceDiagnosticException("Проекция треугольника проверки опирания вырождена.")
            Dim ring = {
                New Coordinate(first.X, first.Y),
                New Coordinate(second.X, second.Y),
                New Coordinate(third.X, third.Y),
                New Coordinate(first.X, first.Y)}
            Footprint = ClearanceFactory.CreatePolygon(ring)
            ' Solves for the plane coefficients by Cramer's rule over the XY determinant; for
            ' corners (0,0,0), (1,0,1), (0,1,2) the area is 1, so a = 1, b = 2 and c = 0, and
            ' Elevation(1,0) = 1 while Elevation(0,1) = 2.
            _xCoefficient = ((second.Z - first.Z) * (third.Y - first.Y) - (third.Z - first.Z) * (second.Y - first.Y)) / doubledArea
            _yCoefficient = ((second.X - first.X) * (third.Z - first.Z) - (third.X - first.X) * (second.Z - first.Z)) / doubledArea
            _constant = first.Z - _xCoefficient * first.X - _yCoefficient * first.Y
            ' A nearly collinear footprint or NaN coordinates can still produce infinite or NaN
            ' coefficients, which this rejects.
            If Not IsFinite(_xCoefficient) OrElse Not IsFinite(_yCoefficient) OrElse Not IsFinite(_constant) Then Throw New ClearanceDiagnosticException("Плоскость треугольника проверки опирания недопустима.")
        End Sub

        Public Function Elevation(x As Double, y As Double) As Double
            Return _xCoefficient * x + _yCoefficient * y + _constant
        End Function

        Public Function IsSamePlane(other As ClearancePlaneTriangle) As Boolean
            ' Compares coefficients exactly with no tolerance, so planes that agree only after
            ' rounding count as different.
            Return other IsNot Nothing AndAlso _xCoefficient = other._xCoefficient AndAlso _yCoefficient = other._yCoefficient AndAlso _constant = other._constant
        End Function
    End Class

    Private NotInheritable Class ClearanceDiagnosticException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(message As String, innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class

    ''' <summary>
    ''' Reports the deepest cut (surface above stair), the widest gap (stair above surface) and the
    ''' smallest stair-minus-surface clearance. The difference of two planes is linear and two
    ''' triangles overlap in a convex polygon, so the extremes lie at the overlay's vertices. The
    ''' outputs are set only on success and are left untouched when an exception is thrown.
    ''' </summary>
    Private Shared Sub EvaluateClearanceExtrema(lowerEnvelope As IList(Of ClearancePlaneTriangle), surfaceTriangles As IList(Of ClearancePlaneTriangle), areaTolerance As Double,
                                                ByRef maximumCut As Double?, ByRef maximumGap As Double?, ByRef minimumSignedClearance As Double?)
        Dim tree = BuildClearanceIndex(surfaceTriangles)
        Dim pairCount As Integer
        Dim hasPositiveOverlay As Boolean
        Dim cut, gap As Double
        Dim minimum = Double.PositiveInfinity
        ' Sorting by Index fixes the visiting order, so the pair limit trips at the same point on
        ' every run.
        For Each lowerTriangle In lowerEnvelope.OrderBy(Function(item) item.Index)
            For Each surfaceTriangle In tree.Query(lowerTriangle.Footprint.EnvelopeInternal).OrderBy(Function(item) item.Index).ToList()
                pairCount += 1
                ' Counts every bounding-box candidate, including ones whose footprints turn out
                ' not to overlap.
                If pairCount > MaximumClearanceCandidatePairs Then Throw New ClearanceDiagnosticException("Точная проверка опирания превышает лимит 2 000 000 пар треугольников.")

                Dim overlay = ClearanceOverlay(lowerTriangle.Footprint, surfaceTriangle.Footprint, SpatialFunction.Intersection)
                ' Slivers with area at or below the tolerance are skipped so that edge-touching
                ' neighbours do not add values.
                If overlay.IsEmpty OrElse overlay.Area <= areaTolerance Then Continue For

                hasPositiveOverlay = True
                For Each point In overlay.Coordinates
                    Dim delta = surfaceTriangle.Elevation(point.X, point.Y) - lowerTriangle.Elevation(point.X, point.Y)
                    If Not IsFinite(delta) Then Throw New ClearanceDiagnosticException("Разность отметок готовой поверхности конуса и лестницы недопустима.")
                    ' cut and gap start at zero and are clamped, so they are never negative;
                    ' minimum keeps the sign.
                    cut = Math.Max(cut, Math.Max(0.0, delta))
                    gap = Math.Max(gap, Math.Max(0.0, -delta))
                    minimum = Math.Min(minimum, -delta)
                Next
            Next
        Next
        ' Fails when every candidate overlap was empty or a sliver, instead of returning zero
        ' extremes.
        If Not hasPositiveOverlay OrElse Double.IsPositiveInfinity(minimum) Then Throw New ClearanceDiagnosticException("Не найдено положительной площади пересечения лестницы с готовой поверхностью конуса.")
        maximumCut = cut : maximumGap = gap : minimumSignedClearance = minimum
    End Sub

    ''' <summary>
    ''' Recursively flattens nested collections and yields only polygons; lines and points are
    ''' dropped.
    ''' </summary>
    Private Shared Iterator Function EnumerateClearancePolygons(geometry As Geometry) As IEnumerable(Of Polygon)
        If geometry Is Nothing OrElse geometry.IsEmpty Then Exit Function
        Dim polygon = TryCast(geometry, Polygon)
        If polygon IsNot Nothing Then
            Yield polygon
            Exit Function
        End If
        Dim collection = TryCast(geometry, GeometryCollection)
        If collection Is Nothing Then Exit Function
        For index = 0 To collection.NumGeometries - 1
            For Each item In EnumerateClearancePolygons(collection.GetGeometryN(index))
                Yield item
            Next
        Next
    End Function

    Private Shared Function ClearanceUnion(values As IEnumerable(Of Geometry)) As Geometry
        Dim polygons As New List(Of Geometry)()
        For Each value In values
            If value Is Nothing OrElse value.IsEmpty Then Continue For
            For Each polygon In EnumerateClearancePolygons(value)
                If Not polygon.IsEmpty Then polygons.Add(polygon)
            Next
        Next
        ' An empty input yields an empty polygon, and a single polygon is copied without running
        ' the overlay engine.
        If polygons.Count = 0 Then Return ClearanceFactory.CreatePolygon()
        If polygons.Count = 1 Then Return polygons(0).Copy()
        Try
            Return ClearancePolygonalGeometry(OverlayNGRobust.Union(polygons))
        Catch ex As ArgumentException
            Throw New ClearanceDiagnosticException("Не удалось объединить полигоны точной проверки опирания.", ex)
        Catch ex As AggregateException When IsKnownClearanceGeometryAggregate(ex)
            Throw New ClearanceDiagnosticException("Не удалось объединить полигоны точной проверки опирания.", ex)
        End Try
    End Function

    Private Shared Function ClearanceOverlay(first As Geometry, second As Geometry, operation As SpatialFunction) As Geometry
        Dim nodedFirst = ClearancePolygonalGeometry(first)
        Dim nodedSecond = ClearancePolygonalGeometry(second)
        ' Empty operands are handled here without calling the overlay engine.
        If nodedFirst.IsEmpty Then Return ClearanceFactory.CreatePolygon()
        If nodedSecond.IsEmpty Then Return If(operation = SpatialFunction.Difference, nodedFirst.Copy(), ClearanceFactory.CreatePolygon())
        Try
            Return ClearancePolygonalGeometry(OverlayNGRobust.Overlay(nodedFirst, nodedSecond, operation))
        Catch ex As ArgumentException
            Throw New ClearanceDiagnosticException("Не удалось пересечь полигоны точной проверки опирания.", ex)
        Catch ex As AggregateException When IsKnownClearanceGeometryAggregate(ex)
            Throw New ClearanceDiagnosticException("Не удалось пересечь полигоны точной проверки опирания.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Normalizes any result to Polygon or MultiPolygon; mixed collections are flattened and
    ''' multiple pieces are unioned.
    ''' </summary>
    Private Shared Function ClearancePolygonalGeometry(geometry As Geometry) As Geometry
        If geometry Is Nothing OrElse geometry.IsEmpty Then Return ClearanceFactory.CreatePolygon()
        If TypeOf geometry Is Polygon OrElse TypeOf geometry Is MultiPolygon Then Return geometry
        Dim polygons = EnumerateClearancePolygons(geometry).Select(Function(item) CType(item, Geometry)).ToList()
        If polygons.Count = 0 Then Return ClearanceFactory.CreatePolygon()
        If polygons.Count = 1 Then Return polygons(0).Copy()
        Return OverlayNGRobust.Union(polygons)
    End Function

    ''' <summary>
    ''' Every flattened inner exception must be an argument, invalid-operation or topology error. An
    ''' aggregate with no inner exceptions also matches, because All is true on an empty sequence.
    ''' </summary>
    Private Shared Function IsKnownClearanceGeometryAggregate(exception As AggregateException) As Boolean
        Return exception IsNot Nothing AndAlso
               exception.Flatten().InnerExceptions.All(
                   Function(item)
                       Return TypeOf item Is ArgumentException OrElse
                              TypeOf item Is InvalidOperationException OrElse
                              TypeOf item Is TopologyException
                   End Function)
    End Function

    Private Shared Function BuildClearanceIndex(triangles As IEnumerable(Of ClearancePlaneTriangle)) As STRtree(Of ClearancePlaneTriangle)
        Dim tree As New STRtree(Of ClearancePlaneTriangle)()
        For Each triangle In triangles
            tree.Insert(triangle.Footprint.EnvelopeInternal, triangle)
        Next
        ' The tree is built once, after all inserts, because an STRtree accepts no inserts after
        ' it is built.
        tree.Build()
        Return tree
    End Function

    ''' <summary>
    ''' Drops consecutive points that share X and Y, ignoring Z, and then removes a closing point
    ''' equal to the first, so A, A, B, C, A becomes A, B, C.
    ''' </summary>
    Private Shared Function RemoveClearanceAdjacentDuplicates(points As IList(Of Coordinate)) As List(Of Coordinate)
        Dim result As New List(Of Coordinate)()
        For Each point In points
            If result.Count = 0 OrElse result(result.Count - 1).X <> point.X OrElse result(result.Count - 1).Y <> point.Y Then result.Add(point)
        Next
        If result.Count > 1 AndAlso result(0).X = result(result.Count - 1).X AndAlso result(0).Y = result(result.Count - 1).Y Then result.RemoveAt(result.Count - 1)
        Return result
    End Function

    ''' <summary>
    ''' The z component of the cross product of the two edges from first: positive for
    ''' counterclockwise corners in plan, negative for clockwise, zero for collinear.
    ''' </summary>
    Private Shared Function ClearanceCross2D(first As BridgeConeDesignPoint, second As BridgeConeDesignPoint, third As BridgeConeDesignPoint) As Double
        Return (second.X - first.X) * (third.Y - first.Y) - (second.Y - first.Y) * (third.X - first.X)
    End Function

#End Region

End Class
