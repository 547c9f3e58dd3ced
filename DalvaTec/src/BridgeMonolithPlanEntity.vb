''' <summary>
''' Persistent DWG plan of a cast-in-place joint between beams: its outline filled with a hatch.
''' </summary>
<Global.Topomatic.ComponentModel.DesignAlias(BridgeMonolithPlanEntity.EntityAlias)>
Public NotInheritable Class BridgeMonolithPlanEntity
    Inherits BridgePlanOutlineEntity

    Public Const EntityAlias As String = "INFRA_BRIDGE_MONOLITH_PLAN"
    Public Const DefaultColorIndex As Integer = 3

    Public Overloads Shared Sub RegisterActivator()
        RegisterActivator(EntityAlias, Function() New BridgeMonolithPlanEntity())
    End Sub

    Public Sub New()
        MyBase.New(EntityAlias, DefaultColorIndex, DefaultColorIndex)
    End Sub

End Class
