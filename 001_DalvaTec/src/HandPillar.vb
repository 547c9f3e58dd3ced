''' <summary>
''' Wing wall of an end support (откосное крыло), stored as the KeyParameter of the axisLeftHand
''' or axisRightHand record; its cornice is the second outline of the points.
''' </summary>
<Serializable()>
Public Class HandPillar
    Inherits PillarElement

    Public Property SideHand As Pillar.SidePillarElement = Pillar.SidePillarElement.None
    Public Property NumberSubPillar As Integer
    Public Property WidthCornice As Double
    Public Property HeightCornice As Double

    ''' <summary>The wing axis records of one side of a sub-support (0: every sub-support).</summary>
    Public Shared Function getHandPillar(objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                                         numberPillar As Integer, side As Pillar.SidePillarElement,
                                         numberSubPillar As Integer) As List(Of StructureElement)
        Dim roles As StructureElement.typeObject()
        Select Case side
            Case Pillar.SidePillarElement.Left : roles = {StructureElement.typeObject.axisLeftHand}
            Case Pillar.SidePillarElement.Right : roles = {StructureElement.typeObject.axisRightHand}
            Case Else : roles = {StructureElement.typeObject.axisLeftHand, StructureElement.typeObject.axisRightHand}
        End Select
        Return FindElements(objects, numberPillar, numberSubPillar, {"NumberSubPillar", "NumberSubPillars", "Number"}, roles)
    End Function
End Class
