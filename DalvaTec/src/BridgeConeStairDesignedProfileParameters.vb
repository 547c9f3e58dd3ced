' Holds the inputs for one designed stair profile: where it is anchored, which way it runs, how
' its lower end and end elevation are found, and how it is generated. It also holds optional
' construction, layout and support data. Each mode property starts at a fixed default, which stays
' whenever the JSON leaves it out.
Imports Newtonsoft.Json

Public NotInheritable Class BridgeConeStairDesignedProfileParameters
    Public Property AnchorMode As BridgeConeStairAnchorMode = BridgeConeStairAnchorMode.FinishedCrest
    Public Property CrestStation As Double
    Public Property AnchorX As Double
    Public Property AnchorY As Double
    Public Property UpperWalkingElevation As Double
    Public Property DirectionMode As BridgeConeStairDirectionMode = BridgeConeStairDirectionMode.OutwardNormal
    Public Property PlanAzimuthDegrees As Double
    Public Property EndMode As BridgeConeStairEndMode = BridgeConeStairEndMode.AutoConeFoot
    Public Property RiseAboveFoot As Double
    Public Property RunLength As Double
    Public Property EndElevationMode As BridgeConeStairEndElevationMode = BridgeConeStairEndElevationMode.GroundPlusClearance
    ''' <summary>
    ''' Clearance and vertical offset are zero unless supplied.
    ''' </summary>
    Public Property EndClearance As Double = 0.0R
    Public Property EndWalkingElevation As Double
    Public Property GenerationMode As BridgeConeStairDesignedGenerationMode = BridgeConeStairDesignedGenerationMode.ExplicitEndpointChord
    Public Property AutomaticVerticalOffset As Double = 0.0R
    ''' <summary>
    ''' The three nested sections are written only when set, and they stay Nothing when the JSON
    ''' lacks them.
    ''' </summary>
    <JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
    Public Property ConstructionConfigurations As BridgeConeStairDesignedConstructionConfigurations
    <JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
    Public Property Layout As BridgeConeStairDesignedLayoutParameters
    <JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
    Public Property Supports As List(Of BridgeConeStairDesignedSupportParameters)
End Class
