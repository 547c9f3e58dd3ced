''' <summary>
''' Serializable named rack: preset shape, design height defaulting to 5.0 and a beam definition.
''' </summary>
Public Class BridgeCustomRackDefinition
    Public Property Version As Integer = 1
    Public Property Name As String = "Стойка"
    Public Property Preset As BridgeCustomRackPreset = BridgeCustomRackPreset.Rectangle
    Public Property DesignHeight As Double = 5.0R
    Public Property Definition As BridgeCustomBeamDefinition
End Class
