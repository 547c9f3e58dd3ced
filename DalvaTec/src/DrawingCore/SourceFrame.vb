' Builds local frames oriented in plan. X is the horizontal unit direction of a segment or vector,
' Y is X turned 90° counterclockwise, and Z is world up. Because X×Y equals Z, the axes are
' orthonormal and right-handed. Create places the origin at the segment midpoint, while
' CreateFromOriginAndDirection uses the origin as given. Both factories can flip the direction to
' match a previous frame, which keeps frames built in sequence consistently oriented. The
' constructor is private, so frames come only from the factories, and ToLocal then expresses world
' points in a frame.
Namespace DrawingCore
Public NotInheritable Class SourceFrame

    ''' <summary>
    ''' The threshold applies to the larger plan component, so a purely vertical axis is rejected.
    ''' </summary>
    Private Const MinimumPlanLength As Double = 0.000000000001R

    Private Sub New(origin As ModelPoint3, xAxis As ModelPoint3, yAxis As ModelPoint3, zAxis As ModelPoint3)
        Me.Origin = origin
        Me.XAxis = xAxis
        Me.YAxis = yAxis
        Me.ZAxis = zAxis
    End Sub

    Public ReadOnly Property Origin As ModelPoint3
    Public ReadOnly Property XAxis As ModelPoint3
    Public ReadOnly Property YAxis As ModelPoint3
    Public ReadOnly Property ZAxis As ModelPoint3

    Public Shared Function Create(axisStart As ModelPoint3, axisEnd As ModelPoint3, Optional previous As SourceFrame = Nothing) As SourceFrame
        If axisStart Is Nothing Then Throw New ArgumentNullException(NameOf(axisStart))
        If axisEnd Is Nothing Then Throw New ArgumentNullException(NameOf(axisEnd))

        ' Only X and Y are used. For example, (0,0,0)→(3,4,10) gives an X axis of (0.6,0.8,0).
        Dim dx As Double = axisEnd.X - axisStart.X, dy As Double = axisEnd.Y - axisStart.Y
        ContractValidation.Finite(dx, NameOf(axisEnd))
        ContractValidation.Finite(dy, NameOf(axisEnd))
        Dim scale As Double = Math.Max(Math.Abs(dx), Math.Abs(dy))
        If scale <= MinimumPlanLength Then
            Throw New ArgumentException("Ось опоры должна иметь ненулевую длину в плане.", NameOf(axisEnd))
        End If

        Dim ux As Double = dx / scale, uy As Double = dy / scale, length As Double = Math.Sqrt(ux * ux + uy * uy)
        ux /= length
        uy /= length
        ' A negative dot product with the previous X reverses the direction. With previous X
        ' (1,0,0), the direction (−0.6,0.8) gives a dot product of −0.6 and becomes (0.6,−0.8). An
        ' exactly perpendicular direction, with a dot product of 0, is kept as it is.
        If previous IsNot Nothing AndAlso ux * previous.XAxis.X + uy * previous.XAxis.Y < 0.0R Then
            ux = -ux
            uy = -uy
        End If

        ' Each coordinate is halved before adding, so very large coordinates do not overflow in
        ' the sum.
        Dim origin As New ModelPoint3(axisStart.X * 0.5R + axisEnd.X * 0.5R,
                                      axisStart.Y * 0.5R + axisEnd.Y * 0.5R,
                                      axisStart.Z * 0.5R + axisEnd.Z * 0.5R)
        Dim xAxis As New ModelPoint3(ux, uy, 0.0R)
        Dim zAxis As New ModelPoint3(0.0R, 0.0R, 1.0R)
        Dim yAxis As New ModelPoint3(-uy, ux, 0.0R)
        Return New SourceFrame(origin, xAxis, yAxis, zAxis)
    End Function

    Public Shared Function CreateFromOriginAndDirection(origin As ModelPoint3, direction As ModelPoint3,
                                                        Optional previous As SourceFrame = Nothing) As SourceFrame
        If origin Is Nothing Then Throw New ArgumentNullException(NameOf(origin))
        If direction Is Nothing Then Throw New ArgumentNullException(NameOf(direction))

        ' The direction does not need to be unit length, and only its plan part counts. For
        ' example, (0,5,7) gives an X axis of (0,1,0).
        Dim scale As Double = Math.Max(Math.Abs(direction.X), Math.Abs(direction.Y))
        If scale <= MinimumPlanLength Then Throw New ArgumentException("Направление локальной оси должно иметь ненулевую длину в плане.", NameOf(direction))

        Dim ux As Double = direction.X / scale, uy As Double = direction.Y / scale, length As Double = Math.Sqrt(ux * ux + uy * uy)
        ux /= length
        uy /= length
        If previous IsNot Nothing AndAlso ux * previous.XAxis.X + uy * previous.XAxis.Y < 0.0R Then
            ux = -ux
            uy = -uy
        End If

        Return New SourceFrame(origin,
                               xAxis:=New ModelPoint3(ux, uy, 0.0R),
                               yAxis:=New ModelPoint3(-uy, ux, 0.0R),
                               zAxis:=New ModelPoint3(0.0R, 0.0R, 1.0R))
    End Function

    ''' <summary>
    ''' Because the axes are orthonormal, a dot product with each axis gives the local coordinate.
    ''' With origin (1,1,0), X (0,1,0) and Y (−1,0,0), the world point (1,3,2) has offset (0,2,2)
    ''' and maps to local (2,0,2).
    ''' </summary>
    Public Function ToLocal(worldPoint As ModelPoint3) As ModelPoint3
        If worldPoint Is Nothing Then Throw New ArgumentNullException(NameOf(worldPoint))
        Dim dx As Double = worldPoint.X - Origin.X, dy As Double = worldPoint.Y - Origin.Y, dz As Double = worldPoint.Z - Origin.Z
        Return New ModelPoint3(dx * XAxis.X + dy * XAxis.Y + dz * XAxis.Z,
                               dx * YAxis.X + dy * YAxis.Y + dz * YAxis.Z,
                               dx * ZAxis.X + dy * ZAxis.Y + dz * ZAxis.Z)
    End Function

End Class
End Namespace
