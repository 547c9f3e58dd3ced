''' <summary>
''' Holds one resolved stair profile as an immutable result: every value is passed once to the
''' constructor and exposed only through read-only properties. Four members are nullable, so
''' consumers must check HasValue before reading them.
''' </summary>
Friend NotInheritable Class BridgeConeStairResolvedProfile
    ''' <summary>
    ''' Stores the arguments as given with no validation, so DirectionX and DirectionY are not
    ''' normalized and RunLength is not range-checked here; callers own those guarantees.
    ''' </summary>
    Friend Sub New(anchor As BridgeConeDesignPoint,
            directionX As Double,
            directionY As Double,
            runLength As Double,
            endPoint As BridgeConeDesignPoint,
            groundContact As BridgeConeDesignPoint?,
            upperWalkingElevation As Double,
            endWalkingElevation As Double,
            crestPath As List(Of BridgeConeDesignPoint),
            crestStation As Double,
            terminalClearance As Double?,
            resolvedConeFootContact As BridgeConeDesignPoint?,
            endSupportContact As BridgeConeDesignPoint?,
            usedSourceSurfaceFallback As Boolean)

        Me.Anchor = anchor
        Me.DirectionX = directionX
        Me.DirectionY = directionY
        Me.RunLength = runLength
        Me.EndPoint = endPoint
        Me.GroundContact = groundContact
        Me.UpperWalkingElevation = upperWalkingElevation
        Me.EndWalkingElevation = endWalkingElevation
        ' Copies crestPath into a new list before wrapping it read-only, so later changes to the
        ' caller's list do not reach this profile.
        Me.CrestPath = New List(Of BridgeConeDesignPoint)(crestPath).AsReadOnly()
        Me.CrestStation = crestStation
        Me.TerminalClearance = terminalClearance
        Me.ResolvedConeFootContact = resolvedConeFootContact
        Me.EndSupportContact = endSupportContact
        Me.UsedSourceSurfaceFallback = usedSourceSurfaceFallback
    End Sub

    Friend ReadOnly Property Anchor As BridgeConeDesignPoint
    Friend ReadOnly Property DirectionX As Double
    Friend ReadOnly Property DirectionY As Double
    Friend ReadOnly Property RunLength As Double
    Friend ReadOnly Property EndPoint As BridgeConeDesignPoint
    Friend ReadOnly Property GroundContact As BridgeConeDesignPoint?
    Friend ReadOnly Property UpperWalkingElevation As Double
    Friend ReadOnly Property EndWalkingElevation As Double
    Friend ReadOnly Property CrestPath As IReadOnlyList(Of BridgeConeDesignPoint)
    Friend ReadOnly Property CrestStation As Double
    ''' <summary>
    ''' Nothing when no clearance was supplied, unlike the non-nullable elevations above, which
    ''' always hold a value.
    ''' </summary>
    Friend ReadOnly Property TerminalClearance As Double?
    Friend ReadOnly Property ResolvedConeFootContact As BridgeConeDesignPoint?
    Friend ReadOnly Property EndSupportContact As BridgeConeDesignPoint?
    ''' <summary>
    ''' Set only by the caller; this class does not derive it from the other values.
    ''' </summary>
    Friend ReadOnly Property UsedSourceSurfaceFallback As Boolean

End Class
