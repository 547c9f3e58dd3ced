''' <summary>
''' Public model for the design geometry result.
''' </summary>
Public NotInheritable Class BridgeConeDesignGeometryResult
    ''' <summary>
    ''' The constructor is Friend, so only code in this assembly creates results; outside callers
    ''' receive populated instances and cannot construct their own.
    ''' </summary>
    Friend Sub New()
    End Sub

    Public Property Parameters As BridgeConeEndDesignParameters
    Public Property TerrainResolution As BridgeConeTerrainResolution
    Public Property StandardCalculation As BridgeConeStandardCalculationResult
    Public Property RoadTransition As BridgeConeRoadTransitionResult
    Public Property StandardSideExtension As BridgeConeStandardSideExtensionResult

    ''' <summary>
    ''' Read-only list properties are created along with the object, so they are never Nothing;
    ''' builders fill them with Add rather than replacing them.
    ''' </summary>
    Public ReadOnly Property Crest As New List(Of BridgeConeDesignPoint)

    Public ReadOnly Property FinishedCrest As New List(Of BridgeConeDesignPoint)
    Public ReadOnly Property FinishedShelfOuter As New List(Of BridgeConeDesignPoint)
    ''' <summary>
    ''' Each inner list holds its own run of points, kept apart from the others rather than joined
    ''' into one list.
    ''' </summary>
    Public ReadOnly Property FinishedShelfOuterFragments As New List(Of List(Of BridgeConeDesignPoint))
    Public ReadOnly Property Daylight As New List(Of BridgeConeDesignPoint)
    Public ReadOnly Property TierBreaklines As New List(Of List(Of BridgeConeDesignPoint))
    Public ReadOnly Property BermBreaklines As New List(Of List(Of BridgeConeDesignPoint))
    ''' <summary>
    ''' Each grid is a list of rows, and each row is its own list of points; nothing here requires
    ''' rows to have the same length.
    ''' </summary>
    Public ReadOnly Property DesignGrid As New List(Of List(Of BridgeConeDesignPoint))
    Public ReadOnly Property GroundGrid As New List(Of List(Of BridgeConeDesignPoint))
    Public ReadOnly Property CoreDesignGrid As New List(Of List(Of BridgeConeDesignPoint))
    Public ReadOnly Property CoreGroundGrid As New List(Of List(Of BridgeConeDesignPoint))
    Public ReadOnly Property ToeTopGrid As New List(Of List(Of BridgeConeDesignPoint))
    Public ReadOnly Property ToeBottomGrid As New List(Of List(Of BridgeConeDesignPoint))
    Public ReadOnly Property RiprapTopGrid As New List(Of List(Of BridgeConeDesignPoint))
    Public ReadOnly Property RiprapBottomGrid As New List(Of List(Of BridgeConeDesignPoint))
    Public ReadOnly Property ToeSideGeometries As New List(Of BridgeConeToeSideGeometry)
    Public ReadOnly Property ToeFacets As New List(Of BridgeConeTerrainConformingCell)
    Public ReadOnly Property RiprapFacets As New List(Of BridgeConeTerrainConformingCell)
    Public Property ProtectionGeometry As BridgeConeProtectionGeometryResult
    ''' <summary>
    ''' Returns Nothing when no protection geometry has been set, and otherwise its GeometricVolume,
    ''' so callers can tell an absent value from zero. ProtectionVolumeEstimate below is a plain
    ''' Double that reads 0 when unset.
    ''' </summary>
    Public ReadOnly Property ProtectionGeometricVolume As Double?
        Get
            Dim volume As Double?
            If ProtectionGeometry Is Nothing Then
                volume = Nothing
            Else
                volume = ProtectionGeometry.GeometricVolume
            End If
            Return volume
        End Get
    End Property
    ''' <summary>
    ''' Unlike the grids above, this one is settable and has no initializer, so it stays Nothing
    ''' until it is assigned.
    ''' </summary>
    Public Property FinishedSurfaceGrid As List(Of List(Of BridgeConeDesignPoint))
    Public ReadOnly Property StairGeometries As New List(Of BridgeConeStairGeometryResult)
    Public ReadOnly Property SupportSubtractedParts As New List(Of BridgeConeSubtractedPartGeometry)
    Public Property EffectiveCrestBoundary As BridgeConeDesignCrestBoundary
    Public ReadOnly Property EffectiveLeftCrestPath As New List(Of BridgeConeDesignPoint)
    Public ReadOnly Property EffectiveRightCrestPath As New List(Of BridgeConeDesignPoint)
    ''' <summary>
    ''' Maps each section role to a row index. The indexer throws KeyNotFoundException for a role
    ''' that was never added, so use TryGetValue to check for a role.
    ''' </summary>
    Public ReadOnly Property SectionRowIndices As New Dictionary(Of BridgeConeDesignSectionRole, Integer)
    Public Property SlopeArea As Double
    Public Property EarthworkGrossVolume As Double
    Public Property ProtectionVolumeEstimate As Double
    Public Property ConcreteToeVolume As Double
    Public Property RiprapVolume As Double
    Public Property EarthworkRemovedVolume As Double
    Public Property EarthworkNetVolume As Double
    Public Property ConcreteToeRemovedVolume As Double
    Public Property ConcreteToeNetVolume As Double
    Public Property RiprapRemovedVolume As Double
    Public Property RiprapNetVolume As Double
    Public Property DiscretizationNote As String
    Public Property DaylightTolerance As Double
End Class
