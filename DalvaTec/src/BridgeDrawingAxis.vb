''' <summary>
''' Plain holder for a point array with its start and end stations.
''' </summary>
Friend NotInheritable Class BridgeDrawingAxis
    Friend Property Points As Double()
    Friend Property StartStation As Double
    Friend Property EndStation As Double
End Class
