''' <summary>
''' Values are the indexes of the anchor combo items (На бровке, Свободно на плане). The other
''' names are crest anchoring under older names.
''' </summary>
Public Enum BridgeConeStairAnchorMode
    FinishedCrest = 0
    FreePoint = 1
    FinishedSideCrest = 0
    CrestStatic = 0
    MergeCrestWithPreviousComponent = 0
End Enum
