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

    ''' <summary>Lets drawings create the entity by its alias when they are read.</summary>
    Public Shared Sub RegisterActivator()
        Global.Topomatic.Dwg.Drawing.RegisterActivator(EntityAlias, Function() New BridgeBeamPlanEntity())
    End Sub

    Public Sub New()
        MyBase.New(DefaultFillColorIndex, DefaultPerimeterColorIndex)
    End Sub

    Public Overrides ReadOnly Property EntityName As String
        Get
            Return EntityAlias
        End Get
    End Property

End Class
