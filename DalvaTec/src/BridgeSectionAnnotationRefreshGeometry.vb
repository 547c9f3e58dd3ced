''' <summary>
''' Provides geometry calculations used during bridge section refresh.
''' </summary>
Friend NotInheritable Class BridgeSectionAnnotationRefreshGeometry
    ''' <summary>
    ''' Line lengths at or below this count as degenerate, which sends the remap to the midpoint
    ''' shift.
    ''' </summary>
    Private Const Tolerance As Double = 0.0000001

    ''' <summary>
    ''' The private constructor leaves the class with only its shared helpers.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Re-maps an annotation point between two aligned lines.
    ''' </summary>
    Friend Shared Function RemapAlignedPoint(oldFirst As Double(),
                                             oldSecond As Double(),
                                             newFirst As Double(),
                                             newSecond As Double(),
                                             point As Double()) As Double()

        ' Every input must be a two-element array of finite numbers; otherwise an
        ' ArgumentException names the offending parameter.
        ValidatePoint(oldFirst, NameOf(oldFirst))
        ValidatePoint(oldSecond, NameOf(oldSecond))
        ValidatePoint(newFirst, NameOf(newFirst))
        ValidatePoint(newSecond, NameOf(newSecond))
        ValidatePoint(point, NameOf(point))

        Dim oldDx As Double = oldSecond(0) - oldFirst(0)
        Dim oldDy As Double = oldSecond(1) - oldFirst(1)
        Dim newDx As Double = newSecond(0) - newFirst(0)
        Dim newDy As Double = newSecond(1) - newFirst(1)

        Dim oldLength As Double = Math.Sqrt(oldDx * oldDx + oldDy * oldDy)
        Dim newLength As Double = Math.Sqrt(newDx * newDx + newDy * newDy)
        ' A zero-length old or new line has no direction, so the point is only translated.
        If oldLength <= Tolerance OrElse newLength <= Tolerance Then
            Return MidpointShift(oldFirst, oldSecond, newFirst, newSecond, point)
        End If

        Dim oldUx As Double = oldDx / oldLength
        Dim oldUy As Double = oldDy / oldLength
        Dim relativeX As Double = point(0) - oldFirst(0)
        Dim relativeY As Double = point(1) - oldFirst(1)
        ' along is the projection as a fraction of the old length, and normal is the signed
        ' perpendicular distance; for example, old (0,0)-(2,0) and point (1,1) give along 0.5 and
        ' normal 1.
        Dim along As Double = (relativeX * oldUx + relativeY * oldUy) / oldLength
        Dim normal As Double = -relativeX * oldUy + relativeY * oldUx

        Dim newUx As Double = newDx / newLength
        Dim newUy As Double = newDy / newLength

        ' The fraction is scaled to the new length while normal keeps its absolute size, so a new
        ' line (0,0)-(0,4) maps that point to (-1,2).
        Return {
            newFirst(0) + newUx * along * newLength - newUy * normal,
            newFirst(1) + newUy * along * newLength + newUx * normal}

    End Function

    Private Shared Function MidpointShift(oldFirst As Double(),
                                          oldSecond As Double(),
                                          newFirst As Double(),
                                          newSecond As Double(),
                                          point As Double()) As Double()

        ' Moves the point by the displacement of the line midpoint; for example, old (0,0)-(0,0)
        ' to new (2,2)-(4,2) shifts it by (3,2).
        Return {
            point(0) + (newFirst(0) + newSecond(0) - (oldFirst(0) + oldSecond(0))) * 0.5,
            point(1) + (newFirst(1) + newSecond(1) - (oldFirst(1) + oldSecond(1))) * 0.5}

    End Function

    Private Shared Sub ValidatePoint(point As Double(), parameterName As String)
        ' Rejects null, a wrong length, NaN or infinity before any arithmetic reads indices 0 and
        ' 1.
        If point Is Nothing OrElse point.Length <> 2 OrElse
           point.Any(Function(value As Double) Double.IsNaN(value) OrElse Double.IsInfinity(value)) Then
            Throw New ArgumentException("Точка должна содержать две конечные координаты.", parameterName)
        End If
    End Sub

End Class
