''' <summary>
''' Names seven accessory kinds with explicit, contiguous values 7 through 13.
''' </summary>
Public Enum FenceAccessoryKind
    RailEnd = 7
    TerminalSeriesMk1 = 8
    TerminalSeriesMk2 = 9
    RailEndSeriesMp = 10
    ReflectorPost = 11
    SafetyStrip = 12
    TrafficSignPost = 13
End Enum
