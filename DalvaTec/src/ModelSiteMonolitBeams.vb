''' <summary>KeyParameter of the 3D model record of a monolith joint: the span and row, as a beam's.</summary>
<Serializable()>
Public Class ModelSiteMonolitBeams
    Inherits ModelBeam

    Public Sub New()
    End Sub

    Public Sub New(numberProlet As Integer, numberRow As Integer)
        MyBase.New(numberProlet, numberRow)
    End Sub

    ''' <summary>A new, unsaved model record of a monolith joint.</summary>
    Public Shared Function createModel(idBridge As String) As StructureElement
        Return SiteMonolitBeams.CreateRecord(idBridge, StructureElement.typeObject.modelSiteMonolitBeams)
    End Function
End Class
