''' <summary>
''' Cap beam of an end support (насадка), stored as the KeyParameter of the axisNozzle record.
''' Number is the sub-support it belongs to.
''' </summary>
<Serializable()>
Public Class NozzlePillar
    Inherits PillarElement

    ''' <summary>First and last span whose beams rest on the nozzle, and the beam rows it carries.</summary>
    Public Property BeamFrom As Integer
    Public Property BeamTo As Integer
    Public Property BeamRows As List(Of Integer)
    ''' <summary>Height, width across the axis and width of the strip the back wall stands on, metres (0: 1, 1.6 and the wall's thickness).</summary>
    Public Property Height As Double
    Public Property Width As Double
    Public Property CabinetWidth As Double
    ''' <summary>How far it runs past the outer bearings on the left and on the right, metres (0: 0.75 m).</summary>
    Public Property OutletLeftBeam As Double
    Public Property OutletRightBeam As Double
    ''' <summary>Least clearance from the left and right faces to the outer racks, metres.</summary>
    Public Property OffsetLeftRack As Double
    Public Property OffsetRightRack As Double

    ''' <summary>The nozzle axis records of a sub-support (0: every sub-support).</summary>
    Public Shared Function getAxis(objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                                   numberPillar As Integer, numberSubPillar As Integer) As List(Of StructureElement)
        Return FindElements(objects, numberPillar, numberSubPillar, {"Number", "NumberSubPillar", "NumberSubPillars"},
                            StructureElement.typeObject.axisNozzle)
    End Function
End Class
