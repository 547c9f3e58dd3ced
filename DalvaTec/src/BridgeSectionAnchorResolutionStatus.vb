''' <summary>
''' Three possible outcomes of resolving an anchor: calculated, deleted, or unavailable.
''' </summary>
Friend Enum BridgeSectionAnchorResolutionStatus
    Calculated
    Deleted
    Unavailable
End Enum
