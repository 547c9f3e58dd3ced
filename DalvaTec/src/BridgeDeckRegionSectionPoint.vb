''' <summary>
''' Offset and elevation of one bridge deck region section point.
''' </summary>
Public Class BridgeDeckRegionSectionPoint

    Public Property Offset As Double

    Public Property Elevation As Double

End Class
