' Holds one monolith interval between two neighbouring beams of a span, built only inside this
' assembly. Its public limits are derived on each read from the current values of both beams, so
' each limit is set by the more restrictive beam.
Imports Topomatic.Dwg.Entities

Public NotInheritable Class BridgeMonolithIntervalGeometry

  ''' <summary>
  ''' Arguments are stored exactly as given, with no checks, so a Nothing beam only fails later when
  ''' a derived property reads it.
  ''' </summary>
  Friend Sub New(id As String, spanNumber As Integer, leftIndex As Integer, rightIndex As Integer, beamCount As Integer, leftData As StructureElement, rightData As StructureElement, leftBeam As BeamI, rightBeam As BeamI, leftAxis As DwgLine, rightAxis As DwgLine)

    Me.Id = id
    Me.SpanNumber = spanNumber
    Me.LeftIndex = leftIndex
    Me.RightIndex = rightIndex
    Me.BeamCount = beamCount
    Me.LeftData = leftData
    Me.RightData = rightData
    Me.LeftBeam = leftBeam
    Me.RightBeam = rightBeam
    Me.LeftAxis = leftAxis
    Me.RightAxis = rightAxis

  End Sub

  Public ReadOnly Property Id As String
  Public ReadOnly Property SpanNumber As Integer
  Public ReadOnly Property LeftRowNumber As Integer
    Get
      Return LeftBeam.numberRow
    End Get
  End Property

  Public ReadOnly Property RightRowNumber As Integer
    Get
      Return RightBeam.numberRow
    End Get
  End Property

  ''' <summary>
  ''' Negative lengths count as zero, and the smaller beam wins: left 0.5 and right -0.2 give
  ''' Min(0.5, 0) = 0.
  ''' </summary>
  Public ReadOnly Property MaximumStartLength As Double
    Get
      Return Math.Min(Math.Max(0.0, LeftBeam.startLenghtMonolith), Math.Max(0.0, RightBeam.startLenghtMonolith))
    End Get
  End Property

  Public ReadOnly Property MaximumEndLength As Double
    Get
      Return Math.Min(Math.Max(0.0, LeftBeam.endLenghtMonolith), Math.Max(0.0, RightBeam.endLenghtMonolith))
    End Get
  End Property

  ''' <summary>
  ''' One beam above the tolerance is enough, so left 0.4 with right 0 makes this True while
  ''' MaximumStartLength is 0.
  ''' </summary>
  Public ReadOnly Property HasAutomaticStartGeometry As Boolean
    Get
      Return LeftBeam.startLenghtMonolith > 0.000001 OrElse RightBeam.startLenghtMonolith > 0.000001
    End Get
  End Property

  Public ReadOnly Property HasAutomaticEndGeometry As Boolean
    Get
      Return LeftBeam.endLenghtMonolith > 0.000001 OrElse RightBeam.endLenghtMonolith > 0.000001
    End Get
  End Property

  ''' <summary>
  ''' Unlike the lengths, plate heights are not clamped, so a negative height passes through.
  ''' </summary>
  Public ReadOnly Property MaximumThickness As Double
    Get
      Return Math.Min(LeftBeam.heightTopPlate, RightBeam.heightTopPlate)
    End Get
  End Property
  Friend ReadOnly Property LeftIndex As Integer
  Friend ReadOnly Property RightIndex As Integer
  Friend ReadOnly Property BeamCount As Integer
  Friend ReadOnly Property LeftData As StructureElement
  Friend ReadOnly Property RightData As StructureElement
  Friend ReadOnly Property LeftBeam As BeamI
  Friend ReadOnly Property RightBeam As BeamI
  Friend ReadOnly Property LeftAxis As DwgLine
  Friend ReadOnly Property RightAxis As DwgLine

End Class
