''' <summary>
''' A vertex of a custom beam or rack cross-section: Y across, Z up, in metres.
''' </summary>
Public Class BridgeCustomBeamPoint
    Public Property Y As Double
    Public Property Z As Double

    ''' <summary>
    ''' Lets Json.NET create instances without using the parameterized constructor.
    ''' </summary>
    Sub New()
    End Sub

    Sub New(ByVal y As Double, ByVal z As Double)
        Me.Y = y
        Me.Z = z
    End Sub
End Class
