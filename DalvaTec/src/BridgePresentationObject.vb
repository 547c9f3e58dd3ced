Imports Topomatic.Dwg.Entities

''' <summary>
''' An object that stands for a whole bridge in a selection (for example a palette node shown on
''' the plan): the bridge id and, when known, its main axis entity.
''' </summary>
Public NotInheritable Class BridgePresentationObject

    Public Sub New(idStructure As String, Optional axisEntity As DwgEntity = Nothing)
        Me.IdStructure = BridgeDrawingGroupManager.GetGroupName(idStructure)
        Me.AxisEntity = axisEntity
    End Sub

    Public ReadOnly Property IdStructure As String
    Public ReadOnly Property AxisEntity As DwgEntity

    Public Overrides Function ToString() As String
        Return IdStructure
    End Function

End Class
