''' <summary>
''' Each value is the matching BridgeConeDesignSectionRole value plus one (0 is unset).
''' </summary>
Public Enum BridgeConeDesignToeSide
    Left = 1
    Front = 2
    Right = 3
End Enum
