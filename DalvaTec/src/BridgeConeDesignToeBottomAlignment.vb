''' <summary>
''' Values are the alignment combo index plus one.
''' </summary>
Public Enum BridgeConeDesignToeBottomAlignment
    Centered = 1
    InnerFaceFixed = 2
    OuterFaceFixed = 3
End Enum
