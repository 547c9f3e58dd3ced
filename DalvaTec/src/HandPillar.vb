''' <summary>
''' Wing wall of an end support (откосное крыло), stored as the KeyParameter of the axisLeftHand
''' or axisRightHand record; its cornice is the second outline of the points.
''' </summary>
<Serializable()>
Public Class HandPillar
    Inherits PillarElement

    Public Property SideHand As Pillar.SidePillarElement = Pillar.SidePillarElement.None
    Public Property NumberSubPillar As Integer
    ''' <summary>Length from the cap, thickness and height from the top, metres (0: 3 m, 0.4 m, down to the cap's bottom).</summary>
    Public Property Length As Double
    Public Property Width As Double
    Public Property Height As Double
    Public Property WidthCornice As Double
    Public Property HeightCornice As Double

    ''' <summary>The wing axis records of one side of a sub-support (0: every sub-support).</summary>
    Public Shared Function getHandPillar(objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                                         numberPillar As Integer, side As Pillar.SidePillarElement,
                                         numberSubPillar As Integer) As List(Of StructureElement)
        Return FindSideElements(objects, numberPillar, side, numberSubPillar, StructureElement.typeObject.axisLeftHand, StructureElement.typeObject.axisRightHand)
    End Function
End Class
