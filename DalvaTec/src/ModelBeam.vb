''' <summary>
''' KeyParameter of a beam model or beam contour record: the span and row of the beam.
''' </summary>
<Serializable()>
Public Class ModelBeam
    Public Property numberProlet As Integer
    Public Property numberRow As Integer

    Public Sub New()
    End Sub

    Public Sub New(numberProlet As Integer, numberRow As Integer)
        Me.numberProlet = numberProlet
        Me.numberRow = numberRow
    End Sub
End Class
