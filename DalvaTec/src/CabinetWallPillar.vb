''' <summary>
''' Back wall of an end support (шкафная стенка), stored as the KeyParameter of the
''' axisCabinetWall record; its plate is the second outline of the points.
''' </summary>
<Serializable()>
Public Class CabinetWallPillar
    Inherits PillarElement

    ''' <summary>Thickness, metres (0: 0.4 m).</summary>
    Public Property Width As Double
    ''' <summary>Height above the cap, metres (0: up to the project surface less OffsetProjectSurface).</summary>
    Public Property Height As Double
    Public Property OffsetProjectSurface As Double
    ''' <summary>Width of the plate, its height and its depth under the wall's top, metres (0 height and depth: 0.3 m).</summary>
    Public Property WidthPl As Double
    Public Property HeightPl As Double
    Public Property HeightTopPl As Double

    ''' <summary>The cabinet wall axis records of a sub-support (0: every sub-support).</summary>
    Public Shared Function getAxis(objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                                   numberPillar As Integer, numberSubPillar As Integer) As List(Of StructureElement)
        Return FindElements(objects, numberPillar, numberSubPillar, {"Number", "NumberSubPillar", "NumberSubPillars"},
                            StructureElement.typeObject.axisCabinetWall)
    End Function
End Class
