''' <summary>
''' Side wall of an end support (открылок), stored as the KeyParameter of the axisLeftPostcard or
''' axisRightPostcard record.
''' </summary>
<Serializable()>
Public Class PostcardPillar
    Inherits PillarElement

    Public Property SidePostcard As Pillar.SidePillarElement = Pillar.SidePillarElement.None
    Public Property NumberSubPillar As Integer
    ''' <summary>Length past the wing wall, thickness and height at the wall, metres (0: 1.5 m, 0.3 m, 1.5 m).</summary>
    Public Property Length As Double
    Public Property Thickness As Double
    Public Property HeightC As Double

    ''' <summary>The side wall axis records of one side of a sub-support (0: every sub-support).</summary>
    Public Shared Function getPostcardPillar(objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                                             numberPillar As Integer, side As Pillar.SidePillarElement,
                                             numberSubPillar As Integer) As List(Of StructureElement)
        Return FindSideElements(objects, numberPillar, side, numberSubPillar, StructureElement.typeObject.axisLeftPostcard, StructureElement.typeObject.axisRightPostcard)
    End Function
End Class
