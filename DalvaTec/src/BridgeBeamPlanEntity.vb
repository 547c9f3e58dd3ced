Imports System.ComponentModel

''' <summary>
''' Persistent DWG plan of a bridge beam: its outline filled with a hatch. Painted by
''' BridgeBeamPlanEntityController.
''' </summary>
<Global.Topomatic.ComponentModel.DesignAlias(BridgeBeamPlanEntity.EntityAlias)>
<Global.Topomatic.Dwg.Design.EntityController(GetType(BridgeBeamPlanEntityController))>
Public NotInheritable Class BridgeBeamPlanEntity
    Inherits BridgePlanOutlineEntity

    Public Const EntityAlias As String = "INFRA_BRIDGE_BEAM_PLAN"
    Public Const DefaultFillColorIndex As Integer = 253
    Public Const DefaultPerimeterColorIndex As Integer = 7

    Public Overloads Shared Sub RegisterActivator()
        RegisterActivator(EntityAlias, Function() New BridgeBeamPlanEntity())
    End Sub

    Public Sub New()
        MyBase.New(EntityAlias, DefaultFillColorIndex, DefaultPerimeterColorIndex)
    End Sub

End Class
