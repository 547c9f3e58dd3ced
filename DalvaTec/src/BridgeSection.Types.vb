''' <summary>
''' Names the options and outcomes for bridge section and structure commands: deletion scope,
''' drawing kind, anchor and surface resolution, annotation and dimension choices, snapping, and
''' structure transforms with the picks they wait for.
''' </summary>
Friend Enum BridgeDeletionScope
    EntireBridge = 0
    Beams = 1
    Supports = 2
    BeamMonolith = 3
End Enum

Friend Enum BridgeDrawingKind
    Plan = 0
    General = 1
    DeckCrossSection = 2
End Enum

Friend Enum BridgeSectionAnchorResolutionStatus
    Resolved = 0
    Missing = 1
    Ambiguous = 2
    [Error] = 3
End Enum

Friend Enum BridgeSectionAnnotationMode
    None = 0
    Measure = 1
    Elevation = 2
End Enum

Friend Enum BridgeSectionAnnotationRefreshAction
    Keep = 0
    Update = 1
    Delete = 2
    Rollback = 3
End Enum

Friend Enum BridgeSectionDimensionKind
    Parallel = 0
    Linear = 1
End Enum

Friend Enum BridgeSectionSnapKind
    None = 0
    Endpoint = 1
    Nearest = 2
    Intersection = 3
End Enum

''' <summary>
''' Modes combine bitwise, and All = 7 = Endpoint (1) Or Nearest (2) Or Intersection (4); test one
''' with (value And Endpoint) &lt;&gt; 0, while BridgeSectionSnapKind above names a single snap.
''' </summary>
<Flags>
Friend Enum BridgeSectionSnapModes
    None = 0
    Endpoint = 1
    Nearest = 2
    Intersection = 4
    All = 7
End Enum

''' <summary>
''' Missing is 0, so an unset status reads as Missing rather than Available.
''' </summary>
Friend Enum BridgeSectionSurfaceResolutionStatus
    Missing = 0
    Available = 1
    Failed = 2
End Enum

Public Enum BridgeStructureTransformMode
    Rotate = 0
    Move = 1
    MoveVector = 2
End Enum

Public Enum BridgeStructureTransformRequest
    None = 0
    PickRotationDirection = 1
    PickMovePoints = 2
    PickMoveTarget = 3
End Enum
