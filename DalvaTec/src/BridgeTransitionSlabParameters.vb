' Defines the JSON-persisted input for transition slabs and the computed result per panel.
' BridgeTransitionSlabParameters holds a versioned list of BridgeTransitionSlabPanelParameters,
' each with its own profile points. BridgeTransitionSlabGeometry validates and reads these and
' returns one BridgeTransitionSlabPanelGeometry per enabled panel. With opt-in serialization, only
' members marked JsonProperty are written, under the given lower-camel names.
Imports NetTopologySuite.Geometries
Imports Newtonsoft.Json
Imports Topomatic.Alg
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg.Entities

''' <summary>
''' Start selects the first polyline vertex and pillar 1; Finish selects the last vertex and pillar
''' ProletCount + 1.
''' </summary>
Public Enum BridgeTransitionSlabEndPosition
  Start
  Finish
End Enum

''' <summary>
''' AutomaticTooth places the near edge on the cabinet-wall tooth edge, while ManualAxis places it
''' from the axis end using the manual offsets and elevations.
''' </summary>
Public Enum BridgeTransitionSlabAnchorMode
  AutomaticTooth
  ManualAxis
End Enum

''' <summary>
''' Normalized offsets run from 0 to 1 across the panel; Absolute offsets run from 0 to Width.
''' </summary>
Public Enum BridgeTransitionSlabProfileOffsetMode
  Normalized
  Absolute
End Enum

''' <summary>
''' RelativeToAnchor adds the anchor's Z to profile elevations, while Absolute uses them as given.
''' </summary>
Public Enum BridgeTransitionSlabElevationMode
  RelativeToAnchor
  Absolute
End Enum

''' <summary>
''' One transverse profile station: near values apply on the anchor line and far values at the far
''' end of the slab.
''' </summary>
<JsonObject(MemberSerialization.[OptIn])>
Public Class BridgeTransitionSlabProfilePoint
  <JsonProperty("offset")>
  Public Property Offset As Double
  <JsonProperty("topNear")>
  Public Property TopNear As Double
  <JsonProperty("topFar")>
  Public Property TopFar As Double
  <JsonProperty("bottomNear")>
  Public Property BottomNear As Double
  <JsonProperty("bottomFar")>
  Public Property BottomFar As Double
End Class

<JsonObject(MemberSerialization.[OptIn])>
Public Class BridgeTransitionSlabParameters
  ''' <summary>
  ''' Geometry validation accepts only 1.
  ''' </summary>
  <JsonProperty("version")>
  Public Property Version As Integer = 1
  <JsonProperty("panels")>
  Public Property Panels As List(Of BridgeTransitionSlabPanelParameters) = New List(Of BridgeTransitionSlabPanelParameters)()
End Class

<JsonObject(MemberSerialization.[OptIn])>
Public Class BridgeTransitionSlabPanelParameters
  ''' <summary>
  ''' Each new instance gets a fresh random hex id, and ids must stay unique within a parameter set.
  ''' </summary>
  <JsonProperty("id")>
  Public Property Id As String = Guid.NewGuid().ToString("N")
  <JsonProperty("name")>
  Public Property Name As String
  <JsonProperty("enabled")>
  Public Property Enabled As Boolean = True
  <JsonProperty("endPosition")>
  Public Property EndPosition As BridgeTransitionSlabEndPosition = BridgeTransitionSlabEndPosition.Start
  <JsonProperty("anchorMode")>
  Public Property AnchorMode As BridgeTransitionSlabAnchorMode = BridgeTransitionSlabAnchorMode.ManualAxis
  <JsonProperty("width")>
  Public Property Width As Double = 4.0R
  <JsonProperty("transverseOffset")>
  Public Property TransverseOffset As Double
  <JsonProperty("gap")>
  Public Property Gap As Double
  <JsonProperty("skewDegrees")>
  Public Property SkewDegrees As Double
  <JsonProperty("leftLength")>
  Public Property LeftLength As Double = 4.0R
  <JsonProperty("rightLength")>
  Public Property RightLength As Double = 4.0R
  <JsonProperty("manualStationOffset")>
  Public Property ManualStationOffset As Double
  <JsonProperty("manualNearBottomLeft")>
  Public Property ManualNearBottomLeft As Double
  <JsonProperty("manualNearBottomRight")>
  Public Property ManualNearBottomRight As Double
  <JsonProperty("profileOffsetMode")>
  Public Property ProfileOffsetMode As BridgeTransitionSlabProfileOffsetMode = BridgeTransitionSlabProfileOffsetMode.Normalized
  <JsonProperty("elevationMode")>
  Public Property ElevationMode As BridgeTransitionSlabElevationMode = BridgeTransitionSlabElevationMode.RelativeToAnchor
  ''' <summary>
  ''' The default profile spans the normalized width with a constant 0.12 thickness, and both top
  ''' and underside drop 0.25 from the near end to the far end.
  ''' </summary>
  <JsonProperty("profilePoints")>
  Public Property ProfilePoints As New List(Of BridgeTransitionSlabProfilePoint) From {
    New BridgeTransitionSlabProfilePoint() With {.Offset = 0.0R, .TopNear = 0.12R, .TopFar = 0.37R, .BottomNear = 0.0R, .BottomFar = 0.25R},
    New BridgeTransitionSlabProfilePoint() With {.Offset = 1.0R, .TopNear = 0.12R, .TopFar = 0.37R, .BottomNear = 0.0R, .BottomFar = 0.25R}
  }
  <JsonProperty("beddingEnabled")>
  Public Property BeddingEnabled As Boolean
  <JsonProperty("beddingThickness")>
  Public Property BeddingThickness As Double
  <JsonProperty("highBeddingEnabled")>
  Public Property HighBeddingEnabled As Boolean
  <JsonProperty("highBeddingDistance")>
  Public Property HighBeddingDistance As Double
  <JsonProperty("highBeddingWidth")>
  Public Property HighBeddingWidth As Double
  <JsonProperty("highBeddingHeight")>
  Public Property HighBeddingHeight As Double
  <JsonProperty("sleeperEnabled")>
  Public Property SleeperEnabled As Boolean
  <JsonProperty("sleeperDistance")>
  Public Property SleeperDistance As Double
  <JsonProperty("sleeperWidth")>
  Public Property SleeperWidth As Double
  <JsonProperty("sleeperHeight")>
  Public Property SleeperHeight As Double
End Class

''' <summary>
''' Result for one panel, where each grid is a list of near/far rows. Bedding and sleeper grids stay
''' Nothing when those layers are off.
''' </summary>
Public NotInheritable Class BridgeTransitionSlabPanelGeometry
  Public Sub New(panel As BridgeTransitionSlabPanelParameters, top As List(Of List(Of Vector3D)), bottom As List(Of List(Of Vector3D)),
                 boundary As List(Of Vector3D), footprint As Polygon,
                 beddingTop As List(Of List(Of Vector3D)), beddingBottom As List(Of List(Of Vector3D)),
                 sleeperTop As List(Of List(Of Vector3D)), sleeperBottom As List(Of List(Of Vector3D)))
    Me.Panel = panel
    Me.Top = top
    Me.Bottom = bottom
    Me.Boundary = boundary
    Me.Footprint = footprint
    Me.BeddingTop = beddingTop
    Me.BeddingBottom = beddingBottom
    Me.SleeperTop = sleeperTop
    Me.SleeperBottom = sleeperBottom
  End Sub

  Public ReadOnly Property Panel As BridgeTransitionSlabPanelParameters
  Public ReadOnly Property Top As List(Of List(Of Vector3D))
  Public ReadOnly Property Bottom As List(Of List(Of Vector3D))
  Public ReadOnly Property Boundary As List(Of Vector3D)
  Public ReadOnly Property Footprint As Polygon
  Public ReadOnly Property BeddingTop As List(Of List(Of Vector3D))
  Public ReadOnly Property BeddingBottom As List(Of List(Of Vector3D))
  Public ReadOnly Property SleeperTop As List(Of List(Of Vector3D))
  Public ReadOnly Property SleeperBottom As List(Of List(Of Vector3D))
End Class
