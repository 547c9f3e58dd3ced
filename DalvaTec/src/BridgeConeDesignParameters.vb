' Plain data classes hold the settings for a bridge cone design: crest paths, side extensions,
' road transitions, the Nasadka connection, the tiers and the stairs. They have no logic of their
' own. The Newtonsoft.Json attributes control which values are written. Several flags and optional
' values are left out of the JSON when they hold their default, so files stay short and older
' files without those keys still load with the initializer values.
Imports Topomatic.FoundationClasses
Imports Topomatic.Dwg.EntityModel

''' <summary>
''' A single plan point with X and Y coordinates; the crest path and guide node lists are built from
''' it.
''' </summary>
Public NotInheritable Class BridgeConeCrestPathPoint
    Public Sub New()
    End Sub

    Public Property X As Double
    Public Property Y As Double
End Class

Public NotInheritable Class BridgeConeCrestPathParameters
    ''' <summary>
    ''' With Ignore plus DefaultValue(True), Enabled is written only when False. When the key is
    ''' missing on load, the initializer leaves it True, so older data counts as enabled.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.Ignore)>
    <System.ComponentModel.DefaultValue(True)>
    Public Property Enabled As Boolean = True
    ''' <summary>
    ''' Null means no extent was given; null values are left out of the JSON entirely.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty(NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
    Public Property LeftExtent As Double?
    ''' <summary>
    ''' The node lists start empty rather than Nothing, so callers can add to them without a null
    ''' check.
    ''' </summary>
    Public Property LeftNodes As New List(Of BridgeConeCrestPathPoint)
    <Newtonsoft.Json.JsonProperty(NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
    Public Property RightExtent As Double?
    Public Property RightNodes As New List(Of BridgeConeCrestPathPoint)
End Class

Public NotInheritable Class BridgeConeStandardSideExtensionParameters
    Public Property LeftReserveLength As Double
    Public Property RightReserveLength As Double
    Public Property LeftExtent As Double
    Public Property RightExtent As Double
End Class

''' <summary>
''' Unlike the crest path, this transition is off by default, and its Enabled flag is always
''' written.
''' </summary>
Public NotInheritable Class BridgeConeStandardRoadTransitionParameters
    Public Sub New()
    End Sub

    Public Property Enabled As Boolean = False
    Public Property TargetSection As New List(Of BridgeConeRoadTransitionPoint)
    Public Property TargetLeftCrestIndex As Integer
    Public Property TargetRightCrestIndex As Integer
    Public Property LeftGuideNodes As New List(Of BridgeConeCrestPathPoint)
    Public Property RightGuideNodes As New List(Of BridgeConeCrestPathPoint)
    ''' <summary>
    ''' These nullable extents have no NullValueHandling attribute, so an unset value is written as
    ''' an explicit null.
    ''' </summary>
    Public Property LeftExtent As Double?
    Public Property RightExtent As Double?
End Class

Public NotInheritable Class BridgeConeRoadTransitionPoint
    Public Sub New()
    End Sub

    Public Property X As Double
    Public Property Y As Double
    Public Property Z As Double
End Class

Public NotInheritable Class BridgeConeNasadkaConnectionParameters
    ''' <summary>
    ''' Same pattern as the crest path Enabled: it is written only when False and defaults to True
    ''' when the key is missing.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.Ignore)>
    <System.ComponentModel.DefaultValue(True)>
    Public Property Enabled As Boolean = True
    Public Property FinishedDrop As Double
    Public Property ShelfWidth As Double
    Public Property ShelfCrossfallPermille As Double
    Public Property LeftTaperLength As Double
    Public Property RightTaperLength As Double
End Class

Public NotInheritable Class BridgeConeTierDesignParameters
Public Sub New()
    ' Each new tier gets a 32-digit hex Guid with no hyphens. When loading, a stored Id replaces
    ' this generated one.
    Id = System.Guid.NewGuid().ToString("N")
    ' Defaults for a new tier: 3 high, slope ratio 1.5 on the front and both sides, and a berm
    ' width of 1 after it.
    Height = 3
    FrontSlopeRatio = 1.5
    LeftSlopeRatio = 1.5
    RightSlopeRatio = 1.5
    BermWidthAfter = 1
End Sub

Public Property Id As String
Public Property Height As Double
Public Property FrontSlopeRatio As Double
Public Property LeftSlopeRatio As Double
Public Property RightSlopeRatio As Double
Public Property BermWidthAfter As Double
End Class

Public NotInheritable Class BridgeConeStairFlightOverrideParameters
    ''' <summary>
    ''' FlightIndex selects the stair flight, and RiserCount is the override value for that flight.
    ''' </summary>
    Public Property FlightIndex As Integer
    Public Property RiserCount As Integer
End Class

Public NotInheritable Class BridgeConeStairDesignParameters
    Public Sub New()
        ' The constructor sets the starting values for a new stair, including a fresh hex Guid Id
        ' and a default display name.
        Id = System.Guid.NewGuid().ToString("N")
        Name = "Лестничный сход"
        Enabled = True
        CrestSide = BridgeConeDesignSectionRole.Front
        DirectionMode = BridgeConeStairDirectionMode.OutwardNormal
        Width = 1.0
        SlabThickness = 0.12
        ' The riser height default range is 0.15 to 0.2, and the tread depth range is 0.15 to
        ' 0.35.
        MinimumRiserHeight = 0.15
        MaximumRiserHeight = 0.2
        MinimumTreadDepth = 0.15
        MaximumTreadDepth = 0.35
        MinimumLandingLength = 0.8
        HandrailSide = BridgeConeStairHandrailSide.Both
        HandrailHeight = 1.1
        PostSpacing = 1.5
        BarSize = 0.04
        FlightOverrides = New List(Of BridgeConeStairFlightOverrideParameters)
    End Sub

    Public Property Id As String
    Public Property Name As String
''' <summary>
''' DefaultValue(0) marks the zero enum value as the one to skip when writing. The property
''' initializer sets the value a new or loaded object starts with.
''' </summary>
<Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.Ignore)>
<System.ComponentModel.DefaultValue(0)>
Public Property PlacementMode As BridgeConeStairPlacementMode = BridgeConeStairPlacementMode.LegacyCrest
''' <summary>
''' The anchor, run-length and elevation values carry no DefaultValue, so each is written only when
''' it is non-zero.
''' </summary>
<Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.Ignore)>
Public Property LocalAnchorX As Double
<Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.Ignore)>
Public Property LocalAnchorY As Double
<Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.Ignore)>
Public Property PlanRunLength As Double
<Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.Ignore)>
<System.ComponentModel.DefaultValue(0)>
Public Property VerticalMode As BridgeConeStairVerticalMode = BridgeConeStairVerticalMode.LegacyConeSurface
<Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.Ignore)>
Public Property ProfileUpperElevation As Double
<Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.Ignore)>
Public Property ProfileLowerElevation As Double
<Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.Ignore)>
<System.ComponentModel.DefaultValue(0)>
Public Property ConstructionType As BridgeConeStairConstructionType = BridgeConeStairConstructionType.Monolithic
''' <summary>
''' Assembly and DesignedProfile have no initializer and stay Nothing unless they are set. When
''' Nothing, they are left out of the JSON.
''' </summary>
<Newtonsoft.Json.JsonProperty(NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
Public Property Assembly As BridgeConeStairAssemblyParameters
<Newtonsoft.Json.JsonProperty(NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
Public Property DesignedProfile As BridgeConeStairDesignedProfileParameters
    ''' <summary>
    ''' The constructor sets Enabled to True, but it has no JSON attribute, so it is always written.
    ''' </summary>
    Public Property Enabled As Boolean
    Public Property CrestSide As BridgeConeDesignSectionRole
    Public Property OffsetAlongCrest As Double
    Public Property DirectionMode As BridgeConeStairDirectionMode
    Public Property PlanAzimuthDegrees As Double
    Public Property Width As Double
    Public Property SlabThickness As Double
    Public Property MinimumRiserHeight As Double
    Public Property MaximumRiserHeight As Double
    Public Property MinimumTreadDepth As Double
    Public Property MaximumTreadDepth As Double
    Public Property MinimumLandingLength As Double
    Public Property HandrailSide As BridgeConeStairHandrailSide
    Public Property HandrailHeight As Double
    Public Property PostSpacing As Double
    Public Property BarSize As Double
    ''' <summary>
    ''' The constructor creates this list empty, so a new stair has no per-flight overrides.
    ''' </summary>
    Public Property FlightOverrides As List(Of BridgeConeStairFlightOverrideParameters)
End Class
