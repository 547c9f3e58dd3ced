''' <summary>
''' Describes one subtracted part, identified by a string key and a kind, with its face point lists
''' and its gross, net and removed volumes.
''' </summary>
Public NotInheritable Class BridgeConeSubtractedPartGeometry
    Friend Sub New()
    End Sub

    Public Property PartKey As String

    Public Property Kind As BridgeConeSubtractedPartKind

    Public ReadOnly Property FaceTriangles As New List(Of List(Of BridgeConeDesignPoint))

    Public Property GrossVolume As Double

    Public Property NetVolume As Double

    Public Property RemovedVolume As Double
End Class
