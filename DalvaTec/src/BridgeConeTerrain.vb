''' <summary>
''' Terrain coverage types. The exception carries a coverage reason that catching code can switch
''' on. The profile is a list of distance/elevation points tagged with a diagnostic kind and
''' message. The resolution record compares the requested and effective ground and toe modes and
''' adds any fallback details.
''' </summary>
Public NotInheritable Class BridgeConeTerrainCoverageException
    Inherits InvalidOperationException

    Public Sub New(reason As BridgeConeTerrainCoverageReason, message As String)
        MyBase.New(message)
        _Reason = reason
    End Sub

    Public ReadOnly Property Reason As BridgeConeTerrainCoverageReason

End Class

Friend NotInheritable Class BridgeConeTerrainProfile
    Inherits List(Of BridgeConeTerrainProfilePoint)

    Friend Sub New(kind As BridgeConeTerrainProfileDiagnosticKind, message As String)
        DiagnosticKind = kind
        ' A null message is stored as an empty string, so readers need no null check.
        DiagnosticMessage = If(message, String.Empty)
    End Sub

    Friend Property DiagnosticKind As BridgeConeTerrainProfileDiagnosticKind

    Friend Property DiagnosticMessage As String

End Class

Public NotInheritable Class BridgeConeTerrainResolution

    Public Sub New()
        ' Warning starts empty rather than Nothing, matching ApplyResolution, which also maps a
        ' null warning to empty.
        Warning = String.Empty
    End Sub

    Public Property RequestedGroundMode As BridgeConeDesignGroundMode

    Public Property EffectiveGroundMode As BridgeConeDesignGroundMode

    Public Property RequestedToeMode As BridgeConeToeTerrainConformanceMode

    Public Property EffectiveToeMode As BridgeConeToeTerrainConformanceMode

    Public Property UsedFallback As Boolean

    ''' <summary>
    ''' ApplyResolution sets Reason and FallbackElevation together, and only when a fallback build
    ''' was used.
    ''' </summary>
    Public Property Reason As BridgeConeTerrainCoverageReason?

    Public Property FallbackElevation As Double?

    Public Property Warning As String

End Class

Public Structure BridgeConeTerrainProfilePoint

    Public Sub New(distance As Double, elevation As Double)
        _Distance = distance
        _Elevation = elevation
    End Sub

    Public ReadOnly Property Distance As Double

    Public ReadOnly Property Elevation As Double

End Structure
