''' <summary>
''' Distinguishes the two guide sides, with explicit values 0 and 1.
''' </summary>
Public Enum BridgeConeRoadTransitionGuideSide
    Left = 0
    Right = 1
End Enum
