''' <summary>
''' Names four kinds of CAD request, each with a fixed value from 0 to 3.
''' </summary>
Public Enum BridgeConeRoadTransitionCadRequestKind
    MoveTargetPoint = 0
    AppendGuidePoint = 1
    SetExtent = 2
    ImportRoadSection = 3
End Enum
