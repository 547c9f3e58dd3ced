''' <summary>
''' Parameter holders for one side's toe treatment, which defaults to the left side with no
''' treatment, and for a protection layer, which starts with its own identifier, material name and
''' thickness.
''' </summary>
Public NotInheritable Class BridgeConeToeSideTreatmentParameters
    Public Property Side As BridgeConeDesignToeSide = BridgeConeDesignToeSide.Left
    Public Property Mode As BridgeConeDesignToeMode = BridgeConeDesignToeMode.None
    Public Property ConcreteTopWidth As Double
    Public Property ConcreteBottomWidth As Double
    Public Property ConcreteDepth As Double
    Public Property ConcreteBottomAlignment As BridgeConeDesignToeBottomAlignment = BridgeConeDesignToeBottomAlignment.Centered
    Public Property RiprapWidth As Double
    Public Property RiprapThickness As Double
End Class

Public NotInheritable Class BridgeConeProtectionLayerParameters
    ''' <summary>
    ''' Each new layer gets a fresh identifier of 32 hex digits with no hyphens, and an Id read from
    ''' JSON replaces it.
    ''' </summary>
    Public Property Id As String = Guid.NewGuid().ToString("N")
    Public Property Material As String = "Укрепление откоса"
    Public Property Thickness As Double = 0.1R
End Class
