''' <summary>KeyParameter of a top or bottom contour record of a monolith joint.</summary>
<Serializable()>
Public Class CounterSiteMonolitBeams
    Public Property numberProlet As Integer
    Public Property numberRow As Integer
    Public Property TypeCounter As StructureElement.typeObject

    ''' <summary>A new, unsaved contour record (counterSiteMonolitBeamsTop or …Bottom).</summary>
    Public Shared Function createAxis(idBridge As String, type As StructureElement.typeObject) As StructureElement
        Return SiteMonolitBeams.CreateRecord(idBridge, type)
    End Function
End Class
