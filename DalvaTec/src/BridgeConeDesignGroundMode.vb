''' <summary>
''' Values are the ground combo index plus one (Постоянная отметка, ЦМР без экстраполяции).
''' </summary>
Public Enum BridgeConeDesignGroundMode
    ConstantElevation = 1
    TerrainSurface = 2
    ExplicitElevation = 1
    Project = 1
    Existing = 2
End Enum
