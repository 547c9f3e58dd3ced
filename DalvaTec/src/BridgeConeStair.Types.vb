''' <summary>
''' Names the choices and states used in designing bridge cone stairs: how a stair is generated,
''' placed and directed, how its end and elevations are fixed, its segments, handrails, sections and
''' treads, the handles used to edit it in plan and profile, and the outcome of support checks. A
''' delegate signature turns a full stair parameter set into a geometry result for previews.
''' </summary>
Public Enum BridgeConeStairDesignedGenerationMode
    ExplicitEndpointChord = 0
    FollowFinishedSurface = 1
End Enum

Public Enum BridgeConeStairDesignedSegmentKind
    Flight = 0
    Landing = 1
End Enum

Friend Enum BridgeConeStairDesignedSupportContactStatus
    PositiveAreaContact = 0
    Gap = 1
    InterferenceOrNonCoplanar = 2
    NoOverlappingHostFace = 3
End Enum

Public Enum BridgeConeStairDesignedSupportDatum
    FinishedSurface = 0
    GroundSurface = 1
    AbsoluteElevation = 2
End Enum

''' <summary>
''' Starts at 1, like BridgeConeStairQuantityOwnerKind, so a default-initialised value is 0 and
''' matches neither mode.
''' </summary>
Public Enum BridgeConeStairDirectionMode
    OutwardNormal = 1
    PlanAzimuth = 2
End Enum

Public Enum BridgeConeStairEndElevationMode
    GroundPlusClearance = 0
    ExplicitWalkingElevation = 1
End Enum

Public Enum BridgeConeStairEndMode
    AutoConeFoot = 0
    FixedRun = 1
    ElevationAboveConeFoot = 2
End Enum

Public Enum BridgeConeStairHandrailSide
    None = 0
    Left = 1
    Right = 2
    Both = 3
End Enum

Friend Enum BridgeConeStairLandingInsertionSide
    Before = 0
    After = 1
End Enum

Public Enum BridgeConeStairPlacementMode
    LegacyCrest = 0
    FreePlan = 1
End Enum

''' <summary>
''' Lower and LowerExtent both equal 1, so they compare equal, a Case for one also matches the
''' other, and ToString on the value 1 may return either name.
''' </summary>
Friend Enum BridgeConeStairPlanHandleKind
    Upper = 0
    LowerExtent = 1
    Lower = 1
    Direction = 2
End Enum

''' <summary>
''' Receives the whole stair parameter set and returns its geometry result.
''' </summary>
Public Delegate Function BridgeConeStairPreviewBuilder(stair As BridgeConeStairDesignParameters) As BridgeConeStairGeometryResult

Friend Enum BridgeConeStairProfileHandleKind
    Node = 0
    LandingChain = 1
    UpperEndpoint = 2
    LowerEndpoint = 3
End Enum

Public Enum BridgeConeStairQuantityOwnerKind
    Flight = 1
    Landing = 2
End Enum

Public Enum BridgeConeStairRailMemberKind
    Unknown = 0
    Handrail = 1
    Post = 2
End Enum

Public Enum BridgeConeStairRailOwnerKind
    Unknown = 0
    Flight = 1
    Landing = 2
End Enum

Public Enum BridgeConeStairSectionKind
    RectangularHollow = 0
    Channel = 1
    SolidRectangle = 2
End Enum

''' <summary>
''' NotEvaluated is 0, so a new field starts as NotEvaluated rather than Unavailable.
''' </summary>
Public Enum BridgeConeStairSupportCheckStatus
    NotEvaluated = 0
    Unavailable = 1
    ''' <summary>
    ''' [Partial] is bracketed because Partial is a Visual Basic keyword.
    ''' </summary>
    [Partial] = 2
    Complete = 3
End Enum

Public Enum BridgeConeStairTreadKind
    SolidPlate = 0
    Grating = 1
End Enum

Public Enum BridgeConeStairVerticalMode
    LegacyConeSurface = 0
    ExplicitStraightProfile = 1
    StrictTerrainSurface = 2
End Enum
