' Models a cross-section plane that contains the z direction and passes through a point on a plan
' route. The frame is an origin plus a unit axis, made by turning the route's left normal by a
' given angle. Points project to (offset along that axis, unchanged z). Their signed distance from
' the plane is measured along the axis turned back by 90 degrees. A separate plain class carries a
' 2D segment with a source key and a role.
Option Strict On
Option Explicit On

Friend NotInheritable Class BridgeSectionFrame
    Private ReadOnly _normalX As Double
    Private ReadOnly _normalY As Double
    ''' <summary>
    ''' Rejects non-finite input and a zero tangent, so the axis computed below is always a finite
    ''' unit vector.
    ''' </summary>
    Public Sub New(originX As Double, originY As Double, tangentX As Double, tangentY As Double, angleDegrees As Double)
        If Not IsFinite(originX) OrElse Not IsFinite(originY) OrElse
           Not IsFinite(tangentX) OrElse Not IsFinite(tangentY) OrElse
           Not IsFinite(angleDegrees) Then
            Throw New ArgumentException("Координаты и угол сечения должны быть конечными числами.")
        End If

        Dim tangentLength = StableHypot(tangentX, tangentY)
        If tangentLength <= 0R Then
            Throw New ArgumentException("Касательная к трассе не должна быть нулевой.")
        End If

        Me.OriginX = originX
        Me.OriginY = originY

        ' Нормаль в right-handed координатах.
        Dim normalX = -tangentY / tangentLength
        Dim normalY = tangentX / tangentLength
        ' Turns the normal counter-clockwise by the angle. Example: tangent (3, 4) with angle 0
        ' gives axis (-0.8, 0.6) and plane normal (0.6, 0.8), which is the tangent direction.
        Dim radians = angleDegrees * Math.PI / 180R
        Dim cos = Math.Cos(radians)
        Dim sin = Math.Sin(radians)
        AxisX = normalX * cos - normalY * sin
        AxisY = normalX * sin + normalY * cos
        _normalX = AxisY
        _normalY = -AxisX
    End Sub

    Public ReadOnly Property OriginX As Double
    Public ReadOnly Property OriginY As Double
    Public ReadOnly Property AxisX As Double
    Public ReadOnly Property AxisY As Double

    Public Function ProjectPoint(x As Double, y As Double, z As Double) As Double()
        Return New Double() {(x - OriginX) * AxisX + (y - OriginY) * AxisY, z}
    End Function

    ''' <summary>
    ''' Ignores z. In the example frame, a point at origin plus (3, 4) gives 5.
    ''' </summary>
    Public Function SignedDistance(x As Double, y As Double, z As Double) As Double
        Return (x - OriginX) * _normalX + (y - OriginY) * _normalY
    End Function

    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    Private Shared Function StableHypot(first As Double, second As Double) As Double
        ' Scaling by the larger magnitude before squaring avoids overflow: (3e200, 4e200) becomes
        ' (0.75, 1), giving 1.25 × 4e200 = 5e200.
        Dim scale = Math.Max(Math.Abs(first), Math.Abs(second))
        If scale = 0R Then Return 0R
        Dim normalizedFirst = first / scale
        Dim normalizedSecond = second / scale
        Return scale * Math.Sqrt(normalizedFirst * normalizedFirst +
                                 normalizedSecond * normalizedSecond)
    End Function
End Class

Friend NotInheritable Class BridgeSectionSegment
    Public Property StartX As Double
    Public Property StartY As Double
    Public Property EndX As Double
    Public Property EndY As Double
    Public Property SourceKey As String

    ''' <summary> Семантическая роль сегмента. </summary>
    Public Property GeometryRole As String

    Public Sub New()
    End Sub

    Friend Sub New(startX As Double, startY As Double, endX As Double, endY As Double, sourceKey As String)
        Me.StartX = startX
        Me.StartY = startY
        Me.EndX = endX
        Me.EndY = endY
        Me.SourceKey = sourceKey
    End Sub

End Class
