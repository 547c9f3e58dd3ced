''' <summary>
''' Preparation layer under the footing (подготовка), stored as the KeyParameter of the
''' axisPreparation record. Number is the sub-support it belongs to.
''' </summary>
<Serializable()>
Public Class PreparationPillar
    Inherits PillarElement

    ''' <summary>Thickness, and how far it runs past the grillage, metres (0: 0.1 m).</summary>
    Public Property Height As Double
    Public Property Offset As Double

    ''' <summary>The preparation axis record of a sub-support, or Nothing (the first when several).</summary>
    Public Shared Function getPreparationPillar(objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                                                numberPillar As Integer, numberSubPillar As Integer) As StructureElement
        Return FindElements(objects, numberPillar, numberSubPillar, {"Number", "NumberSubPillar", "NumberSubPillars"},
                            StructureElement.typeObject.axisPreparation).FirstOrDefault()
    End Function
End Class
