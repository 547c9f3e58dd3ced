''' <summary>
''' Offset with top and bottom elevations of one slab section point.
''' </summary>
Public Class BridgeSlabSectionPoint

    Public Property Offset As Double

    Public Property TopElevation As Double

    Public Property BottomElevation As Double

End Class
