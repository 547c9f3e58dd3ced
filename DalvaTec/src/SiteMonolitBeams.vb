''' <summary>
''' KeyParameter of the axis record of a monolith joint between two neighbouring beams of a span
''' (участок омоноличивания).
''' </summary>
<Serializable()>
Public Class SiteMonolitBeams
    Public Property numberProlet As Integer
    ''' <summary>Index of the joint in the span, from 1.</summary>
    Public Property numberRow As Integer
    Public Property numberLeftBeam As Integer
    Public Property numberRightBeam As Integer
    Public Property thickness As Double
    ''' <summary>The joint follows the beam ends instead of being squared off.</summary>
    Public Property FullMonolit As Boolean
    ''' <summary>False in records written before FullMonolit was stored.</summary>
    Public Property FullMonolitRecorded As Boolean
    Public _elementBridgePoint As New PointsCollections()

    ''' <summary>A new, unsaved axis record of a monolith joint of the bridge.</summary>
    Public Shared Function createAxis(idBridge As String) As StructureElement
        Return CreateRecord(idBridge, StructureElement.typeObject.axisSiteMonolitBeams)
    End Function

    Friend Shared Function CreateRecord(idBridge As String, type As StructureElement.typeObject) As StructureElement
        Return New StructureElement With {
            .Label = "Мосты и путепроводы",
            .ClassBridgeObject = StructureElement.classBridge.BridgeDesk,
            .ClassObject = StructureElement.classStructure.BeamI,
            .Name = type,
            .Description = StructureElement.GetDescription(type),
            .KeyParameter = String.Empty,
            .IdElement = Guid.NewGuid().ToString(),
            .IdStructure = idBridge,
            .Note = String.Empty}
    End Function
End Class
