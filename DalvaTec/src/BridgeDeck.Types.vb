''' <summary>
''' Names the options for bridge decks, edge consoles, monoliths and transition slabs, including the
''' requests a deck dialog raises for station picks, clip contours and switching.
''' </summary>
Public Enum BridgeDeckDialogRequest
    None = 0
    PickStartStation = 1
    PickEndStation = 2
    SelectClipContour = 3
    DrawClipContour = 4
    SwitchSubobject = 5
    SwitchStructure = 6
End Enum

Public Enum BridgeDeckElementKind
    Median = 0
    Safety = 1
    Lane = 2
    Sidewalk = 3
    Curb = 4
    Custom = 5
End Enum

Public Enum BridgeDeckElevationSource
    LongitudinalProfile = 0
    RoadSurface = 1
End Enum

Public Enum BridgeDeckLayerSupport
    BeamTop = 0
    SlabTop = 1
End Enum

''' <summary>
''' KnownEmpty and Unavailable are separate values, so an empty lookup and one that could not be
''' made can be told apart.
''' </summary>
Friend Enum BridgeDeckPlanOwnerLookupKind
    Mapped = 0
    KnownEmpty = 1
    Unavailable = 2
End Enum

Public Enum BridgeDeckSide
    Left = 0
    Right = 1
End Enum

Public Enum BridgeEdgeConsoleLengthMode
    BeamEnds = 0
    FixedLength = 1
End Enum

Public Enum BridgeEdgeConsoleShapeMode
    Parametric = 0
    CustomProfile = 1
End Enum

Public Enum BridgeEdgeConsoleSide
    Left = 0
    Right = 1
End Enum

''' <summary>
''' None is 0, so an unset end position reads as None; Start and Finish carry 1 and 2.
''' </summary>
Public Enum BridgeMonolithEndPosition
    None = 0
    Start = 1
    Finish = 2
End Enum

''' <summary>
''' This and the four transition slab enums below start at 1, so a default-initialised value is 0
''' and names no member.
''' </summary>
Public Enum BridgeMonolithSectionType
    BetweenBeamPlates = 1
    BeamEnd = 2
End Enum

Public Enum BridgeTransitionSlabAnchorMode
    AutomaticTooth = 1
    ManualAxis = 2
End Enum

Public Enum BridgeTransitionSlabElevationMode
    RelativeToAnchor = 1
    Absolute = 2
End Enum

Public Enum BridgeTransitionSlabEndPosition
    Start = 1
    Finish = 2
End Enum

Public Enum BridgeTransitionSlabProfileOffsetMode
    Normalized = 1
    Metres = 2
End Enum
