''' <summary>
''' Mutable data for one support rotation: drawing, bridge group name, support number, action and
''' the broker's generation stamp.
''' </summary>
Friend NotInheritable Class BridgeSupportRotationRequest
    Friend Property Drawing As Topomatic.Dwg.Drawing
    Friend Property BridgeId As String
    Friend Property SupportNumber As Integer
    Friend Property Action As BridgeSupportRotationRequestAction
    Friend Property Generation As Long
End Class
