Imports Topomatic.Cad.Foundation

''' <summary>
''' Elevation on a single TIN triangle and ordering of surface section nodes.
''' </summary>
Public NotInheritable Class SurfaceElevationGeometry

    Private Const Tolerance As Double = 0.000000001

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Elevation of the triangle's plane at the plan point. Without allowOutside the point must
    ''' lie in the triangle in plan (edges included within 1e-9 of the triangle's size); distance
    ''' is then 0. With allowOutside a point outside still gets the plane's elevation, and
    ''' distance is its plan distance to the triangle, so callers can pick the nearest candidate.
    ''' A triangle without plan area returns False.
    ''' </summary>
    Public Shared Function TryGetElevationOnTriangle(point As Vector2D,
                                                     a As Vector3D, b As Vector3D, c As Vector3D,
                                                     allowOutside As Boolean,
                                                     ByRef elevation As Double,
                                                     ByRef distance As Double) As Boolean
        Dim ab As Vector2D = b.Pos - a.Pos
        Dim ac As Vector2D = c.Pos - a.Pos
        Dim doubleArea As Double = Vector2D.Cross(ab, ac)
        Dim scale As Double = Math.Max(ab.LengthSquared, Math.Max(ac.LengthSquared, (c.Pos - b.Pos).LengthSquared))
        If scale <= 0.0 OrElse Math.Abs(doubleArea) <= scale * Tolerance Then Return False

        ' Barycentric weights of the point; all three lie in [0, 1] inside the triangle.
        Dim ap As Vector2D = point - a.Pos
        Dim wb As Double = Vector2D.Cross(ap, ac) / doubleArea
        Dim wc As Double = Vector2D.Cross(ab, ap) / doubleArea
        Dim wa As Double = 1.0 - wb - wc
        Dim edgeTolerance As Double = Tolerance * Math.Sqrt(scale)
        Dim inside As Boolean = wa >= -Tolerance AndAlso wb >= -Tolerance AndAlso wc >= -Tolerance
        Dim planDistance As Double = 0.0
        If Not inside Then
            planDistance = Math.Min(SegmentDistance(point, a.Pos, b.Pos),
                                    Math.Min(SegmentDistance(point, b.Pos, c.Pos), SegmentDistance(point, c.Pos, a.Pos)))
            If planDistance <= edgeTolerance Then
                planDistance = 0.0
                inside = True
            End If
        End If
        If Not inside AndAlso Not allowOutside Then Return False

        elevation = wa * a.Z + wb * b.Z + wc * c.Z
        distance = planDistance
        Return True
    End Function

    ''' <summary>
    ''' Orders section nodes (X = distance along the section, Y = elevation) by distance and drops
    ''' repeated distances. A node without a finite elevation takes elevationAt(distance).
    ''' </summary>
    Public Shared Function OrderSectionVertices(vertices As IEnumerable(Of Vector2D),
                                                elevationAt As Func(Of Double, Double)) As List(Of Vector2D)
        Dim result As New List(Of Vector2D)()
        If vertices Is Nothing Then Return result
        For Each vertex In vertices.Where(Function(item) Not Double.IsNaN(item.X) AndAlso Not Double.IsInfinity(item.X)).OrderBy(Function(item) item.X)
            If result.Count > 0 AndAlso Math.Abs(result(result.Count - 1).X - vertex.X) <= Tolerance Then Continue For
            Dim y As Double = vertex.Y
            If (Double.IsNaN(y) OrElse Double.IsInfinity(y)) AndAlso elevationAt IsNot Nothing Then y = elevationAt(vertex.X)
            result.Add(New Vector2D(vertex.X, y))
        Next
        Return result
    End Function

    Private Shared Function SegmentDistance(point As Vector2D, first As Vector2D, second As Vector2D) As Double
        Dim segment As Vector2D = second - first
        Dim lengthSquared As Double = segment.LengthSquared
        Dim t As Double = If(lengthSquared <= 0.0, 0.0, Math.Max(0.0, Math.Min(1.0, Vector2D.Dot(point - first, segment) / lengthSquared)))
        Return (point - (first + segment * t)).Length
    End Function

End Class
