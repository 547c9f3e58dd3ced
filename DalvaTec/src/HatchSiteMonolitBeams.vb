''' <summary>KeyParameter of the plan hatch record of a monolith joint.</summary>
<Serializable()>
Public Class HatchSiteMonolitBeams
    Public Property numberProlet As Integer
    Public Property numberRow As Integer

    ''' <summary>A new, unsaved plan hatch record of a monolith joint.</summary>
    Public Shared Function createAxis(idBridge As String) As StructureElement
        Return SiteMonolitBeams.CreateRecord(idBridge, StructureElement.typeObject.hatchSiteMonolitBeams)
    End Function
End Class
