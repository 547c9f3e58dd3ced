''' <summary>
''' Surface outcome of missing, available, or failed, as chosen by the refresh policy.
''' </summary>
Friend Enum BridgeSectionSurfaceResolutionStatus
    Missing
    Available
    Failed
End Enum
