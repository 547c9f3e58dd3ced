Imports System.ComponentModel
Imports System.Windows.Forms
Imports Newtonsoft.Json

Public NotInheritable Class BridgeConeEndDesignParameters
    ''' <summary>
    ''' Format "N" gives 32 hex digits with no hyphens; deserializing replaces this generated value
    ''' with the stored Id.
    ''' </summary>
    Public Property Id As String = Guid.NewGuid().ToString("N")
    Public Property Name As String = "Конус"
    Public Property Enabled As Boolean = True
    Public Property EndPosition As BridgeConeDesignEndPosition = BridgeConeDesignEndPosition.Start
    Public Property SupportNumber As Integer = 1
    Public Property CrestMode As BridgeConeDesignCrestMode = BridgeConeDesignCrestMode.ManualDimensions
    Public Property CrestElevationMode As BridgeConeDesignCrestElevationMode = BridgeConeDesignCrestElevationMode.ManualPlane
    Public Property CrestLongitudinalGradientPermille As Double = 0.0
    Public Property CrestTransverseGradientPermille As Double = 0.0
    Public Property SupportWingTopOffset As Double = 0.0
    Public Property RoadElevationModelReference As String = String.Empty
    Public Property RoadProfileVerticalOffset As Double = 0.0
    Public Property NegativeOffsetGradientPermille As Double = 0.0
    Public Property PositiveOffsetGradientPermille As Double = 0.0
    Public Property ApproachLength As Double = 8.0
    Public Property LeftCrestWidth As Double = 5.0
    Public Property RightCrestWidth As Double = 5.0
    Public Property LeftApproachWidening As Double = 1.5
    Public Property RightApproachWidening As Double = 1.5
    Public Property AbutmentBermWidth As Double = 0.8
    Public Property CrestElevation As Double = 100.0
    Public Property GroundMode As BridgeConeDesignGroundMode = BridgeConeDesignGroundMode.ConstantElevation
    Public Property GroundElevation As Double = 95.0
    ''' <summary>
    ''' DefaultValue(True) matches the initializer, so True is not written, and a file without this
    ''' property reads back as True.
    ''' </summary>
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.Ignore)> <DefaultValue(True)> Public Property AllowTerrainFallback As Boolean = True
    Public Property FrontSlopeRatio As Double = 1.5
    Public Property LeftSlopeRatio As Double = 1.5
    Public Property RightSlopeRatio As Double = 1.5
    Public Property TierCount As Integer = 1
    Public Property TierHeight As Double = 3.0
    Public Property IntermediateBermWidth As Double = 1.0
    Public Property ToeMode As BridgeConeDesignToeMode = BridgeConeDesignToeMode.ConcreteStop
    Public Property ToeWidth As Double = 0.5
    ''' <summary>
    ''' Nothing means no bottom width was given, which is distinct from a width of 0.
    ''' </summary>
    Public Property ToeBottomWidth As Double? = Nothing
    Public Property ToeBottomAlignment As BridgeConeDesignToeBottomAlignment = BridgeConeDesignToeBottomAlignment.Centered
    ''' <summary>
    ''' Json.NET skips writing the value when it equals the attribute's 0; when the property is
    ''' absent on read, the initializer's value stays in place.
    ''' </summary>
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.Ignore)> <DefaultValue(0)> Public Property ToeTerrainConformanceMode As BridgeConeToeTerrainConformanceMode = BridgeConeToeTerrainConformanceMode.SampledGrid
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.Ignore)> <DefaultValue(0)> Public Property SupportSubtractionMode As BridgeConeSupportSubtractionMode = BridgeConeSupportSubtractionMode.NoSubtraction
    Public Property ToeDepth As Double = 0.5
    Public Property RiprapWidth As Double = 1.5
    Public Property RiprapThickness As Double = 0.2
    ''' <summary>
    ''' Starts as an empty list rather than Nothing, so callers can add or iterate on a new instance
    ''' without a null check.
    ''' </summary>
    Public Property ToeSideTreatments As New List(Of BridgeConeToeSideTreatmentParameters)
    ''' <summary>
    ''' Both joint spacings are left out of the JSON at 2.0, and an absent entry reads back as 2.0
    ''' from the initializer.
    ''' </summary>
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.Ignore)> <DefaultValue(2.0)> Public Property ProtectionLongitudinalJointSpacing As Double = 2.0
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.Ignore)> <DefaultValue(2.0)> Public Property ProtectionTransverseJointSpacing As Double = 2.0
    ''' <summary>
    ''' Starts with one default layer, so a new cone has a protection layer before any is added.
    ''' </summary>
    Public Property ProtectionLayers As New List(Of BridgeConeProtectionLayerParameters) From {New BridgeConeProtectionLayerParameters()}
    Public Property TierOverrides As New List(Of BridgeConeTierDesignParameters)
    Public Property Stairs As New List(Of BridgeConeStairDesignParameters)
    ''' <summary>
    ''' These nested objects have no initializer, so they are Nothing on a new instance and stay out
    ''' of the JSON until assigned; code reading them must allow for Nothing.
    ''' </summary>
    <JsonProperty(NullValueHandling:=NullValueHandling.Ignore)> Public Property StandardDesign As BridgeConeStandardParameters
    <JsonProperty(NullValueHandling:=NullValueHandling.Ignore)> Public Property StandardReference As BridgeConeStandardReferenceParameters
    <JsonProperty(NullValueHandling:=NullValueHandling.Ignore)> Public Property StandardRoadTransition As BridgeConeStandardRoadTransitionParameters
    <JsonProperty(NullValueHandling:=NullValueHandling.Ignore)> Public Property StandardSideExtension As BridgeConeStandardSideExtensionParameters
    <JsonProperty(NullValueHandling:=NullValueHandling.Ignore)> Public Property NasadkaConnection As BridgeConeNasadkaConnectionParameters
    <JsonProperty(NullValueHandling:=NullValueHandling.Ignore)> Public Property CrestPath As BridgeConeCrestPathParameters
End Class
