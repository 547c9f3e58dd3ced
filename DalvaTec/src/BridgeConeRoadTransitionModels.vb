' Holds the inputs and outputs of a transition between a bridge cone and a road section. The
' request is a mutable settings object that callers fill in. The two result types can only be
' constructed inside the same assembly, because their constructors are Friend, and they expose
' every value through ReadOnly properties. The plan result carries only the sections and guides.
' The full result adds design and ground grids, crest column indices, earthwork volume and surface
' area.
Option Explicit On
Option Strict On

''' <summary>
''' Each instance gets its own new empty list for every list property, so callers can Add points
''' directly. Numeric properties start at zero.
''' </summary>
Public NotInheritable Class BridgeConeRoadTransitionRequest
    Public Property SourceSection As New List(Of BridgeConeDesignPoint)

    Public Property TargetSection As New List(Of BridgeConeDesignPoint)

    ''' <summary>
    ''' The crest indices are plain integers that nothing here checks, and they default to 0 when
    ''' unset.
    ''' </summary>
    Public Property SourceLeftCrestIndex As Integer

    Public Property SourceRightCrestIndex As Integer

    Public Property TargetLeftCrestIndex As Integer

    Public Property TargetRightCrestIndex As Integer

    Public Property LeftGuide As New List(Of BridgeConeDesignPoint)

    Public Property RightGuide As New List(Of BridgeConeDesignPoint)

    ''' <summary>
    ''' Being nullable, the extents can tell an unset value (Nothing) apart from an explicit zero.
    ''' </summary>
    Public Property LeftExtent As Double?

    Public Property RightExtent As Double?

    Public Property LongitudinalStep As Double

    Public Property TransverseSegmentCount As Integer

    Public Property Tolerance As Double
End Class

Public NotInheritable Class BridgeConeRoadTransitionResult
    ''' <summary>
    ''' Arguments are assigned to properties in the same order they are declared. Many of them share
    ''' the same list type, so swapping two would compile without error; callers must keep the
    ''' argument order matched. The list references are stored as passed, not copied, so later edits
    ''' to those lists show through the ReadOnly properties.
    ''' </summary>
    Friend Sub New(designGridValue As List(Of List(Of BridgeConeDesignPoint)), groundGridValue As List(Of List(Of BridgeConeDesignPoint)), effectiveTargetValue As List(Of BridgeConeDesignPoint), activeLeftValue As List(Of BridgeConeDesignPoint), activeRightValue As List(Of BridgeConeDesignPoint), fullLeftValue As List(Of BridgeConeDesignPoint), fullRightValue As List(Of BridgeConeDesignPoint), outerBoundaryValue As List(Of BridgeConeDesignPoint), leftCrestColumnValue As Integer, rightCrestColumnValue As Integer, earthworkVolumeValue As Double, surfaceAreaValue As Double)
        DesignGrid = designGridValue
        GroundGrid = groundGridValue
        EffectiveTargetSection = effectiveTargetValue
        ActiveLeftGuide = activeLeftValue
        ActiveRightGuide = activeRightValue
        FullLeftGuide = fullLeftValue
        FullRightGuide = fullRightValue
        OuterBoundary = outerBoundaryValue
        LeftCrestColumnIndex = leftCrestColumnValue
        RightCrestColumnIndex = rightCrestColumnValue
        EarthworkVolume = earthworkVolumeValue
        SurfaceArea = surfaceAreaValue
    End Sub

    ''' <summary>
    ''' The grids are lists of lists of points. ReadOnly only blocks replacing the outer reference,
    ''' not changing its contents.
    ''' </summary>
    Public ReadOnly Property DesignGrid As List(Of List(Of BridgeConeDesignPoint))

    Public ReadOnly Property GroundGrid As List(Of List(Of BridgeConeDesignPoint))

    Public ReadOnly Property EffectiveTargetSection As List(Of BridgeConeDesignPoint)

    Public ReadOnly Property ActiveLeftGuide As List(Of BridgeConeDesignPoint)

    Public ReadOnly Property ActiveRightGuide As List(Of BridgeConeDesignPoint)

    Public ReadOnly Property FullLeftGuide As List(Of BridgeConeDesignPoint)

    Public ReadOnly Property FullRightGuide As List(Of BridgeConeDesignPoint)

    Public ReadOnly Property OuterBoundary As List(Of BridgeConeDesignPoint)

    Public ReadOnly Property LeftCrestColumnIndex As Integer

    Public ReadOnly Property RightCrestColumnIndex As Integer

    Public ReadOnly Property EarthworkVolume As Double

    Public ReadOnly Property SurfaceArea As Double
End Class

Public NotInheritable Class BridgeConeRoadTransitionPlanResult
    ''' <summary>
    ''' As in the full result, each list is stored by reference with no copy or validation.
    ''' </summary>
    Friend Sub New(sourceValue As List(Of BridgeConeDesignPoint), targetValue As List(Of BridgeConeDesignPoint), effectiveTargetValue As List(Of BridgeConeDesignPoint), activeLeftValue As List(Of BridgeConeDesignPoint), activeRightValue As List(Of BridgeConeDesignPoint), fullLeftValue As List(Of BridgeConeDesignPoint), fullRightValue As List(Of BridgeConeDesignPoint))
        SourceSection = sourceValue
        TargetSection = targetValue
        EffectiveTargetSection = effectiveTargetValue
        ActiveLeftGuide = activeLeftValue
        ActiveRightGuide = activeRightValue
        FullLeftGuide = fullLeftValue
        FullRightGuide = fullRightValue
    End Sub

    Public ReadOnly Property SourceSection As List(Of BridgeConeDesignPoint)

    Public ReadOnly Property TargetSection As List(Of BridgeConeDesignPoint)

    Public ReadOnly Property EffectiveTargetSection As List(Of BridgeConeDesignPoint)

    Public ReadOnly Property ActiveLeftGuide As List(Of BridgeConeDesignPoint)

    Public ReadOnly Property ActiveRightGuide As List(Of BridgeConeDesignPoint)

    Public ReadOnly Property FullLeftGuide As List(Of BridgeConeDesignPoint)

    Public ReadOnly Property FullRightGuide As List(Of BridgeConeDesignPoint)
End Class
