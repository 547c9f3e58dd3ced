''' <summary>
''' KeyParameter of a nozzle or grillage contour record: the support and element number it
''' outlines (the same fields as GrillageContour).
''' </summary>
<Serializable()>
Public Class NozzleContour
    Public Property NumberPillar As Integer
    Public Property NumberSubPillar As Integer

    Public Sub New()
    End Sub

    Public Sub New(numberPillar As Integer, numberSubPillar As Integer)
        Me.NumberPillar = numberPillar
        Me.NumberSubPillar = numberSubPillar
    End Sub
End Class
