''' <summary>
''' Names the options for bridge supports, from bearing height and length references and layout mode
''' to the element kinds in a support preview and the measurements taken in its section.
''' </summary>
Friend Enum BridgeSupportGapSide
    Left = 0
    Right = 1
End Enum

Friend Enum BridgeSupportRotationRequestAction
    ShowDialog = 0
    PickByMouse = 1
End Enum

Friend Enum SupportBearingHeightBasis
    Edge = 0
    Crown = 1
End Enum

Friend Enum SupportBearingLengthAnchor
    Center = 0
    SupportEdge = 1
    SpanEdge = 2
End Enum

Public Enum SupportLayoutMode
    SingleFullWidth = 0
    DualIndependent = 1
End Enum

''' <summary>
''' Other is 0, so an element given no kind falls into Other.
''' </summary>
Friend Enum SupportPreviewElementKind
    Other = 0
    MainBeam = 1
    Bearing = 2
    Rack = 3
    Wall = 4
    Wing = 5
    Grillage = 6
    Preparation = 7
    Pile = 8
    ProjectSurface = 9
    EarthSurface = 10
    SectionCut = 11
    PlacementAxis = 12
End Enum

Friend Enum SupportSectionMeasureKind
    BetweenFaces = 0
    CapLeft = 1
    CapRight = 2
    GrillageLeft = 3
    GrillageRight = 4
    CapAxisLeft = 5
    CapAxisRight = 6
End Enum
