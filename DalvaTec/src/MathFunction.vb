Imports Topomatic.Cad.Foundation

''' <summary>
''' Plane and line primitives shared by the beam, monolith and section builders. Where a digits
''' argument is taken, results are rounded to that many decimals.
''' </summary>
Public NotInheritable Class MathFunction

    Private Const Tolerance As Double = 0.000000001

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Moves startPoint back by a and endPoint on by b along the line between them, so a beam axis
    ''' between bearings becomes the full beam. Example: (0,0,0)-(30,0,0) with a = b = 0.5 gives
    ''' (-0.5,0,0)-(30.5,0,0). A degenerate line is left as it is.
    ''' </summary>
    Public Shared Sub FuncExtendPos(ByRef startPoint As Vector3D, ByRef endPoint As Vector3D,
                                    a As Double, b As Double, digits As Integer)
        Dim direction As Vector3D = endPoint - startPoint
        Dim length As Double = direction.Length
        If length <= Tolerance Then Return
        direction = direction / length
        startPoint = RoundPoint(startPoint - direction * a, digits)
        endPoint = RoundPoint(endPoint + direction * b, digits)
    End Sub

    ''' <summary>
    ''' Intersection of the plan segments p1-p2 and p3-p4, ends included. Parallel or
    ''' non-touching segments return False and leave crossing unchanged.
    ''' </summary>
    Public Shared Function FuncIntersectionTwoSegments(p1 As Vector2D, p2 As Vector2D,
                                                       p3 As Vector2D, p4 As Vector2D,
                                                       ByRef crossing As Vector2D) As Boolean
        Dim first As Vector2D = p2 - p1
        Dim second As Vector2D = p4 - p3
        Dim denominator As Double = Vector2D.Cross(first, second)
        If Math.Abs(denominator) <= Tolerance * Math.Max(1.0, first.Length * second.Length) Then Return False
        Dim offset As Vector2D = p3 - p1
        Dim t As Double = Vector2D.Cross(offset, second) / denominator
        Dim u As Double = Vector2D.Cross(offset, first) / denominator
        If t < -Tolerance OrElse t > 1.0 + Tolerance OrElse u < -Tolerance OrElse u > 1.0 + Tolerance Then Return False
        crossing = p1 + first * t
        Return True
    End Function

    ''' <summary>
    ''' Elevation at the plan point on the 3D line p1-p2, found from the point's projection on the
    ''' line in plan. Example: (0,0,10)-(10,0,20) at (2.5, 1) gives 12.5.
    ''' </summary>
    Public Shared Function FuncCalcElevationByLine(p1 As Vector3D, p2 As Vector3D, point As Vector2D, digits As Integer) As Double
        Dim plan As Vector2D = p2.Pos - p1.Pos
        Dim lengthSquared As Double = plan.LengthSquared
        If lengthSquared <= Tolerance Then Return Math.Round(p1.Z, digits)
        Dim t As Double = Vector2D.Dot(point - p1.Pos, plan) / lengthSquared
        Return Math.Round(p1.Z + (p2.Z - p1.Z) * t, digits)
    End Function

    ''' <summary>
    ''' Plan point at the given distance from p1 towards p2. Example: (0,0)-(3,4) at 2.5 gives
    ''' (1.5, 2).
    ''' </summary>
    Public Shared Function FuncCalcPoint2DInLine(p1 As Vector2D, p2 As Vector2D, distance As Double, digits As Integer) As Vector2D
        Dim direction As Vector2D = p2 - p1
        Dim length As Double = direction.Length
        If length <= Tolerance Then Return New Vector2D(Math.Round(p1.X, digits), Math.Round(p1.Y, digits))
        Dim point As Vector2D = p1 + direction * (distance / length)
        Return New Vector2D(Math.Round(point.X, digits), Math.Round(point.Y, digits))
    End Function

    ''' <summary>
    ''' Distance along the 3D segment segmentStart-segmentEnd from its start back to the vertical
    ''' plane through the plan line planeStart-planeEnd. It is positive when the plane lies behind
    ''' the start (the segment runs away from the plane) and negative when the segment has to go
    ''' forward to reach it. Example: plane x = 0 and segment (0.1,0,0)-(10,0,0) give 0.1. A
    ''' segment parallel to the plane, or a degenerate plane line, gives NaN.
    ''' </summary>
    Public Shared Function SignedDistanceFromSegmentStartToVerticalPlane(planeStart As Vector2D, planeEnd As Vector2D,
                                                                         segmentStart As Vector3D, segmentEnd As Vector3D) As Double
        Dim planeDirection As Vector2D = planeEnd - planeStart
        If planeDirection.Length <= Tolerance Then Return Double.NaN
        planeDirection.Normalize()
        Dim normal As New Vector2D(-planeDirection.Y, planeDirection.X)
        Dim startSide As Double = Vector2D.Dot(segmentStart.Pos - planeStart, normal)
        Dim endSide As Double = Vector2D.Dot(segmentEnd.Pos - planeStart, normal)
        Dim change As Double = endSide - startSide
        If Math.Abs(change) <= Tolerance Then Return Double.NaN
        ' t is the segment parameter where the plane is met; the plane lies behind the start when
        ' t is negative.
        Dim t As Double = -startSide / change
        Return -t * (segmentEnd - segmentStart).Length
    End Function

    Private Shared Function RoundPoint(point As Vector3D, digits As Integer) As Vector3D
        Return New Vector3D(Math.Round(point.X, digits), Math.Round(point.Y, digits), Math.Round(point.Z, digits))
    End Function

End Class
