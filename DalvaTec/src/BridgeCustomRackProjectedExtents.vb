''' <summary>
''' Plain minimum and maximum pair of doubles; their order is not enforced.
''' </summary>
Public NotInheritable Class BridgeCustomRackProjectedExtents
    Public Property Minimum As Double
    Public Property Maximum As Double
End Class
