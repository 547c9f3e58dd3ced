''' <summary>
''' Side wall of an end support (открылок), stored as the KeyParameter of the axisLeftPostcard or
''' axisRightPostcard record.
''' </summary>
<Serializable()>
Public Class PostcardPillar
    Inherits PillarElement

    Public Property SidePostcard As Pillar.SidePillarElement = Pillar.SidePillarElement.None
    Public Property NumberSubPillar As Integer

    ''' <summary>The side wall axis records of one side of a sub-support (0: every sub-support).</summary>
    Public Shared Function getPoctcardPillar(objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                                             numberPillar As Integer, side As Pillar.SidePillarElement,
                                             numberSubPillar As Integer) As List(Of StructureElement)
        Return FindSideElements(objects, numberPillar, side, numberSubPillar, StructureElement.typeObject.axisLeftPostcard, StructureElement.typeObject.axisRightPostcard)
    End Function
End Class
