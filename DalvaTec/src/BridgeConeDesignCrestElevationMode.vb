''' <summary>
''' Values are the crest-elevation combo index plus one. SystemSurface and DesignSurface are the
''' two road sources under older names.
''' </summary>
Public Enum BridgeConeDesignCrestElevationMode
    ManualPlane = 1
    SupportWingTop = 2
    RoadRedProfileWithExplicitCrossSlope = 3
    RoadDesignSurface = 4
    SystemSurface = 3
    DesignSurface = 4
End Enum
