''' <summary>
''' Cross-beam of an intermediate support (ригель), stored as the KeyParameter of the axisRigel
''' record. Number is the sub-support it belongs to.
''' </summary>
<Serializable()>
Public Class RigelPillar
    Inherits PillarElement

    ''' <summary>Height and width, metres (0 height: 1 m).</summary>
    Public Property Height As Double
    Public Property Width As Double
    ''' <summary>Offset of the rigel from the support axis, metres.</summary>
    Public Property AxisOffset As Double
    Public Property BeamFrom As Integer
    Public Property BeamTo As Integer
    Public Property BeamRows As List(Of Integer)
    Public Property OffsetLeftRack As Double
    Public Property OffsetRightRack As Double
    ''' <summary>How far it runs past the outer bearings on the left and on the right, metres (0: 0.75 m).</summary>
    Public Property OutletLeftBeam As Double
    Public Property OutletRightBeam As Double
End Class
