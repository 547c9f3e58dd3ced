''' <summary>
''' Back wall of an end support (шкафная стенка), stored as the KeyParameter of the
''' axisCabinetWall record; its plate is the second outline of the points.
''' </summary>
<Serializable()>
Public Class CabinetWallPillar
    Inherits PillarElement

    ''' <summary>Width of the plate, metres.</summary>
    Public Property WidthPl As Double

    ''' <summary>The cabinet wall axis records of a sub-support (0: every sub-support).</summary>
    Public Shared Function getAxis(objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                                   numberPillar As Integer, numberSubPillar As Integer) As List(Of StructureElement)
        Return FindElements(objects, numberPillar, numberSubPillar, {"Number", "NumberSubPillar", "NumberSubPillars"},
                            StructureElement.typeObject.axisCabinetWall)
    End Function
End Class
