''' <summary>
''' Pile cap (ростверк), stored as the KeyParameter of the axisGrillage record. Number is the
''' sub-support it belongs to.
''' </summary>
<Serializable()>
Public Class GrillagePillar
    Inherits PillarElement

    Public Property BottomElevation As Double
    ''' <summary>Height, and width across the support axis, metres (0: the default sizes).</summary>
    Public Property Height As Double
    Public Property Width As Double
    ''' <summary>How far it runs past the outer racks on the left and on the right, metres.</summary>
    Public Property OffsetLeftRack As Double
    Public Property OffsetRightRack As Double
    ''' <summary>Depth of its top under the ground, metres.</summary>
    Public Property Laying As Double
    ''' <summary>Height of the drain layer on top, metres (0: none).</summary>
    Public Property HeightDrain As Double
    ''' <summary>Pile layout diagrams across and along the cap, in millimetres ("1200+3x1500+1200").</summary>
    Public Property PileRowsFieldDiagram As String = String.Empty
    Public Property PileColumnFieldDiagram As String = String.Empty

    ''' <summary>The grillage axis record of a sub-support, or Nothing (the first when several).</summary>
    Public Shared Function getGrillagePillar(objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                                             numberPillar As Integer, numberSubPillar As Integer) As StructureElement
        Return FindElements(objects, numberPillar, numberSubPillar, {"Number", "NumberSubPillar", "NumberSubPillars"},
                            StructureElement.typeObject.axisGrillage).FirstOrDefault()
    End Function
End Class
