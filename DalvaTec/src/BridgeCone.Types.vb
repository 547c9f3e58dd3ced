''' <summary>
''' Names the cases and callbacks that bridge cone design code switches on: patch and side classes,
''' taper positions, vertex and subtraction cases, and terrain coverage diagnostics. Three delegate
''' signatures let callers plug in a road transition preview builder and two terrain samplers, one
''' for single elevations and one for profiles along a direction.
''' </summary>
Friend Enum BridgeConeStandardPatchKind
    Slope = 0
    HorizontalWedge = 1
End Enum

Public Delegate Function BridgeConeStandardRoadTransitionPreviewBuilder(parameters As BridgeConeStandardRoadTransitionParameters) As BridgeConeDesignGeometryResult

Friend Enum BridgeConeStandardSideExtensionSide
    Left = 0
    Right = 1
End Enum

Friend Enum BridgeConeStandardTaperPosition
    Unspecified = 0
    Interior = 1
    Start = 2
    ''' <summary>
    ''' [End] is bracketed because End is a Visual Basic keyword; qualified uses such as
    ''' BridgeConeStandardTaperPosition.End need no brackets.
    ''' </summary>
    [End] = 3
End Enum

''' <summary>
''' Starts at 1, as do BridgeConeSubtractedPartKind and BridgeConeTerrainCoverageReason, so a
''' default-initialised value of these types is 0 and names no member.
''' </summary>
Public Enum BridgeConeStandardVertexCase
    Above = 1
    Coincident = 2
    Below = 3
End Enum

Public Enum BridgeConeSubtractedPartKind
    EarthworkCore = 1
    ConcreteToe = 2
    Riprap = 3
End Enum

Public Enum BridgeConeSupportSubtractionMode
    NoSubtraction = 0
    SupportedTerminalSupport = 1
End Enum

Public Enum BridgeConeTerrainCoverageReason
    PointOutsideSurface = 1
    ProfileMissing = 2
    ProfileStartNotCovered = 3
    ProfileEndsBeforeContact = 4
    ExactFacetCoverageMissing = 5
End Enum

Public Enum BridgeConeTerrainProfileDiagnosticKind
    Complete = 0
    NoCoverage = 1
    StartNotCovered = 2
    CoverageEnded = 3
    DisconnectedGap = 4
    InvalidNativeData = 5
End Enum

''' <summary>
''' Takes a plan start point, a plan direction and a length limit, and returns the sampled points as
''' a list.
''' </summary>
Public Delegate Function BridgeConeTerrainProfileSampler(startX As Double, startY As Double, directionX As Double, directionY As Double, maximumLength As Double) As List(Of BridgeConeTerrainProfilePoint)

''' <summary>
''' Gives two outputs per call: the Boolean result, and the elevation for (x, y) written back
''' through the ByRef argument.
''' </summary>
Public Delegate Function BridgeConeTerrainSampler(x As Double, y As Double, ByRef elevation As Double) As Boolean

Public Enum BridgeConeToeTerrainConformanceMode
    SampledGrid = 0
    ExactTinFacets = 1
End Enum
