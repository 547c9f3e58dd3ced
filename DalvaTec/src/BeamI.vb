Imports Newtonsoft.Json

''' <summary>
''' Beam (span girder) parameters, stored as the KeyParameter of the beam records. The size
''' fields mirror the beam album attributes; the names keep their spelling (lenght) because the
''' stored JSON uses them. Lengths in metres.
''' </summary>
<Serializable()>
Public Class BeamI
    ''' <summary>Album macro of the beam.</summary>
    Public Property model As String = String.Empty
    Public Property nameAlbum As String = String.Empty
    Public Property modelTLS As String = String.Empty

    ''' <summary>Full length of the beam.</summary>
    Public Property lenght As Double
    Public Property height As Double
    Public Property WidthTop As Double
    Public Property widthBottom As Double
    Public Property heightTopPlate As Double
    Public Property widthTopPlateLeft As Double
    Public Property widthTopPlateRight As Double
    Public Property radiusTop As Double
    Public Property radiusBottom As Double
    Public Property gWidth As Double
    Public Property mass As Double
    Public Property volume As Double
    Public Property VerticalOffsetRibZone As Double
    Public Property HorizontalOffsetRibZone As Double
    Public Property DeltaRib As Double

    ''' <summary>Overhang of the beam beyond the support axis at its start (a) and end (b).</summary>
    Public Property a As Double
    Public Property b As Double

    ''' <summary>Span the beam covers.</summary>
    Public Property numberProlet As Integer
    ''' <summary>Conditional row the beam lies in.</summary>
    Public Property numberRow As Integer
    ''' <summary>Offset of the beam row from the alignment and from the project surface.</summary>
    Public Property offsetAlignment As Double
    Public Property offsetSurface As Double
    ''' <summary>Length of the monolith joint at the start and at the end of the beam.</summary>
    Public Property startLenghtMonolith As Double
    Public Property endLenghtMonolith As Double

    ''' <summary>Custom cross-section; Nothing for an album beam.</summary>
    <JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
    Public Property CustomGeometry As BridgeCustomBeamDefinition

    Public _elementBridgePoint As New PointsCollections()

    ''' <summary>
    ''' Removes every beam record of the bridge (axes, contours, models, plan outlines and the
    ''' bearing axes) from the drawing and from the objects map, so that placement draws them again.
    ''' </summary>
    Public Shared Sub removeBeamsFromBridge(bridge As Bridges,
                                            objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)))
        Bridges.RemoveElements(objects,
                               StructureElement.typeObject.axisBeam,
                               StructureElement.typeObject.counterTopBeam,
                               StructureElement.typeObject.counterBottomBeam,
                               StructureElement.typeObject.modelBeam,
                               StructureElement.typeObject.beamPlanContour,
                               StructureElement.typeObject.axisPillarBeams)
    End Sub
End Class
