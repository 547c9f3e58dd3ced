''' <summary>
''' Coded point of an element outline. X, Y, Z is the top point; the bottom point is
''' (X - dx, Y - dy, Z + dz), as GrillageContour and the preview builders read it. dz2 is the
''' extra drop of a second outline; Xproj, Yproj, Zproj keep the projected position.
''' </summary>
<Serializable()>
Public Class PointStructure
    Public Property X As Double
    Public Property Y As Double
    Public Property Z As Double
    Public Property dx As Double
    Public Property dy As Double
    Public Property dz As Double
    Public Property dz2 As Double
    Public Property Code As String = String.Empty
    Public Property Xproj As Double
    Public Property Yproj As Double
    Public Property Zproj As Double

    Public Sub New()
    End Sub

    Public Sub New(x As Double, y As Double, z As Double, dx As Double, dy As Double, dz As Double,
                   dz2 As Double, code As String)
        Me.X = x
        Me.Y = y
        Me.Z = z
        Me.dx = dx
        Me.dy = dy
        Me.dz = dz
        Me.dz2 = dz2
        Me.Code = code
    End Sub
End Class
