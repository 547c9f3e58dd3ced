' Holds two immutable records for stair supports in the bridge cone design: a per-support outcome
' that exposes its values through read-only properties, and a build record that exposes them as
' public read-only fields. Both take every value in their constructor and store it unchanged, with
' no validation, derivation or defaulting, so the code that computes the values owns their
' consistency. The two share the center point and the reference, footing bottom, footing top and
' post top elevations. The build record also keeps the source parameters, the profile segment and
' the station and lateral values. The outcome instead adds a host component id, a contact status
' and the contact measurements. The partial declaration of the geometry class adds no members
' here.
Partial Public NotInheritable Class BridgeConeStairGeometry

End Class

''' <summary>
''' Instances cannot change after construction, because every backing field is ReadOnly and only the
''' constructor assigns them; each property returns its field without computation.
''' </summary>
Friend NotInheritable Class BridgeConeStairDesignedSupportResult
    Private ReadOnly supportId As String
    Private ReadOnly centerPoint As BridgeConeDesignPoint
    Private ReadOnly referenceZ As Double
    Private ReadOnly footingBottomZ As Double
    Private ReadOnly footingTopZ As Double
    Private ReadOnly postTopZ As Double
    Private ReadOnly hostId As String
    ''' <summary>
    ''' The status is stored separately from the numeric contact fields below, so nothing in this
    ''' class keeps it consistent with the area, gap, penetration or ratio values.
    ''' </summary>
    Private ReadOnly status As BridgeConeStairDesignedSupportContactStatus
    Private ReadOnly contactAreaValue As Double
    Private ReadOnly minimumGapValue As Double
    Private ReadOnly maximumPenetrationValue As Double
    Private ReadOnly materialTopAreaValue As Double
    Private ReadOnly contactRatioValue As Double

    ''' <summary>
    ''' Arguments arrive in the same order as the fields and are assigned one to one. No check
    ''' requires the footing bottom to lie below the footing top or the contact ratio to fall in any
    ''' range, so callers must pass numbers that already agree.
    ''' </summary>
    Friend Sub New(ByVal idInput As String,
                   ByVal centerInput As BridgeConeDesignPoint,
                   ByVal referenceElevationInput As Double,
                   ByVal footingBottomElevationInput As Double,
                   ByVal footingTopElevationInput As Double,
                   ByVal postTopElevationInput As Double,
                   ByVal hostComponentIdInput As String,
                   ByVal contactStatusInput As BridgeConeStairDesignedSupportContactStatus,
                   ByVal contactAreaInput As Double,
                   ByVal minimumGapInput As Double,
                   ByVal maximumPenetrationInput As Double,
                   ByVal materialTopAreaInput As Double,
                   ByVal contactRatioInput As Double)
        supportId = idInput
        centerPoint = centerInput
        referenceZ = referenceElevationInput
        footingBottomZ = footingBottomElevationInput
        footingTopZ = footingTopElevationInput
        postTopZ = postTopElevationInput
        hostId = hostComponentIdInput
        status = contactStatusInput
        contactAreaValue = contactAreaInput
        minimumGapValue = minimumGapInput
        maximumPenetrationValue = maximumPenetrationInput
        materialTopAreaValue = materialTopAreaInput
        contactRatioValue = contactRatioInput
    End Sub

    Friend ReadOnly Property Id As String
        Get
            Return supportId
        End Get
    End Property

    Friend ReadOnly Property Center As BridgeConeDesignPoint
        Get
            Return centerPoint
        End Get
    End Property

    Friend ReadOnly Property ReferenceElevation As Double
        Get
            Return referenceZ
        End Get
    End Property

    Friend ReadOnly Property FootingBottomElevation As Double
        Get
            Return footingBottomZ
        End Get
    End Property

    Friend ReadOnly Property FootingTopElevation As Double
        Get
            Return footingTopZ
        End Get
    End Property

    Friend ReadOnly Property PostTopElevation As Double
        Get
            Return postTopZ
        End Get
    End Property

    ''' <summary>
    ''' This returns exactly the string the constructor received, including Nothing or an empty
    ''' string, because no test is made on it.
    ''' </summary>
    Friend ReadOnly Property HostComponentId As String
        Get
            Return hostId
        End Get
    End Property

    Friend ReadOnly Property ContactStatus As BridgeConeStairDesignedSupportContactStatus
        Get
            Return status
        End Get
    End Property

    Friend ReadOnly Property ContactArea As Double
        Get
            Return contactAreaValue
        End Get
    End Property

    Friend ReadOnly Property MinimumGap As Double
        Get
            Return minimumGapValue
        End Get
    End Property

    Friend ReadOnly Property MaximumPenetration As Double
        Get
            Return maximumPenetrationValue
        End Get
    End Property

    Friend ReadOnly Property MaterialTopArea As Double
        Get
            Return materialTopAreaValue
        End Get
    End Property

    Friend ReadOnly Property ContactRatio As Double
        Get
            Return contactRatioValue
        End Get
    End Property
End Class

''' <summary>
''' Unlike the outcome class, this exposes its values as public ReadOnly fields rather than
''' properties; they are still fixed once the constructor returns.
''' </summary>
Friend NotInheritable Class BridgeConeStairDesignedSupportBuildRecord
    Friend ReadOnly Source As BridgeConeStairDesignedSupportParameters
    Friend ReadOnly Segment As BridgeConeStairCompiledProfileSegment
    ''' <summary>
    ''' Station and Lateral are stored beside Center, but nothing here derives one from the other,
    ''' so the caller must compute them together for them to agree.
    ''' </summary>
    Friend ReadOnly Station As Double
    Friend ReadOnly Lateral As Double
    Friend ReadOnly Center As BridgeConeDesignPoint
    Friend ReadOnly ReferenceElevation As Double
    Friend ReadOnly FootingBottomElevation As Double
    Friend ReadOnly FootingTopElevation As Double
    Friend ReadOnly PostTopElevation As Double

    ''' <summary>
    ''' Parameters are assigned one to one in field order with no argument checks, so any source or
    ''' segment value is kept exactly as given.
    ''' </summary>
    Friend Sub New(ByVal sourceInput As BridgeConeStairDesignedSupportParameters,
                   ByVal segmentInput As BridgeConeStairCompiledProfileSegment,
                   ByVal stationInput As Double,
                   ByVal lateralInput As Double,
                   ByVal centerInput As BridgeConeDesignPoint,
                   ByVal referenceElevationInput As Double,
                   ByVal footingBottomElevationInput As Double,
                   ByVal footingTopElevationInput As Double,
                   ByVal postTopElevationInput As Double)
        Source = sourceInput
        Segment = segmentInput
        Station = stationInput
        Lateral = lateralInput
        Center = centerInput
        ReferenceElevation = referenceElevationInput
        FootingBottomElevation = footingBottomElevationInput
        FootingTopElevation = footingTopElevationInput
        PostTopElevation = postTopElevationInput
    End Sub
End Class
