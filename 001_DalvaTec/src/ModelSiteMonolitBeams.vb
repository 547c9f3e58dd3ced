''' <summary>KeyParameter of the 3D model record of a monolith joint.</summary>
<Serializable()>
Public Class ModelSiteMonolitBeams
    Public Property numberProlet As Integer
    Public Property numberRow As Integer

    Public Sub New()
    End Sub

    Public Sub New(numberProlet As Integer, numberRow As Integer)
        Me.numberProlet = numberProlet
        Me.numberRow = numberRow
    End Sub

    ''' <summary>A new, unsaved model record of a monolith joint.</summary>
    Public Shared Function createModel(idBridge As String) As StructureElement
        Return SiteMonolitBeams.CreateRecord(idBridge, StructureElement.typeObject.modelSiteMonolitBeams)
    End Function
End Class
