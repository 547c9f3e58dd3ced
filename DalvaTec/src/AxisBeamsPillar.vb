''' <summary>
''' KeyParameter of a bearing axis record (axisPillarBeams): the support the beams rest on and the
''' span they belong to.
''' </summary>
<Serializable()>
Public Class AxisBeamsPillar
    Public Property numberPillar As Integer
    Public Property numberProlet As Integer
End Class
