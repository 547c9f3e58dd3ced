''' <summary>
''' Values are the indexes of the section-role combo items (Слева, Торец, Справа). The *Slope and
''' FrontAlignment names are the same sides under the names BuildSectionRowIndices uses.
''' </summary>
Public Enum BridgeConeDesignSectionRole
    Left = 0
    Front = 1
    Right = 2
    LeftSlope = 0
    FrontAlignment = 1
    RightSlope = 2
End Enum
