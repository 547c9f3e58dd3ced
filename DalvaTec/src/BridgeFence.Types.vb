''' <summary>
''' Names the choices that describe a bridge fence, from its kind, material and detail level to
''' where and how it is placed along the bridge, which line it is measured from, and the role of
''' each section.
''' </summary>
Public Enum BridgeFenceAnchorLine
    Inner = 0
    Center = 1
    Outer = 2
End Enum

Public Enum BridgeFenceDetailLevel
    Schematic = 0
    Standard = 1
    Detailed = 2
End Enum

Public Enum BridgeFenceKind
    Curb = 0
    Parapet = 1
    Barrier = 2
    Railing = 3
End Enum

Public Enum BridgeFenceMaterialPreset
    GalvanizedSteel = 0
    PrecastConcrete = 1
    Custom = 2
End Enum

Public Enum BridgeFencePlacementContext
    BridgeEdge = 0
    Median = 1
    TransitionSlab = 2
End Enum

Public Enum BridgeFencePlacementMode
    Continuous = 0
    Blocks = 1
End Enum

Public Enum BridgeFencePostSectionKind
    SolidRectangle = 0
    Channel = 1
End Enum

Public Enum BridgeFenceRailingStyle
    HorizontalRails = 0
    VerticalBars = 1
    Crossed = 2
End Enum

Public Enum BridgeFenceReferenceLine
    ProfileOrigin = 0
    TrafficFace = 1
End Enum

''' <summary>
''' All five roles are numbered from 0, so Working is the value a new field defaults to.
''' </summary>
Public Enum BridgeFenceSectionRole
    Working = 0
    Transition = 1
    Initial = 2
    Final = 3
    Terminal = 4
End Enum

''' <summary>
''' Unlike BridgeDeckSide, this adds Median = 2 beside Left and Right.
''' </summary>
Public Enum BridgeFenceSide
    Left = 0
    Right = 1
    Median = 2
End Enum

Public Enum BridgeFenceWalkwayContext
    None = 0
    Sidewalk = 1
    ServicePassage = 2
End Enum
