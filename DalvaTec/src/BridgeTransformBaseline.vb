''' <summary>
''' Data classes with settable properties and no behaviour. BridgeTransformBaseline groups a
''' bridge's identifiers, placement and offsets, its accumulated station and plan shifts, and lists
''' of per-support endpoint coordinates and per-row axis offsets. Version defaults to 1, strings
''' default to empty, and both lists start empty rather than Nothing, so callers can add items
''' directly.
''' </summary>
Public NotInheritable Class BridgeTransformSupportSnapshot
    Public Property IdElement As String = String.Empty
    Public Property NumberPillar As Integer
    Public Property StartX As Double
    Public Property StartY As Double
    Public Property StartZ As Double
    Public Property EndX As Double
    Public Property EndY As Double
    Public Property EndZ As Double
End Class

Public NotInheritable Class BridgeTransformRowSnapshot
    Public Property NumberRow As Integer
    Public Property AxisOffset As Double
End Class

Public NotInheritable Class BridgeTransformBaseline
    Public Property Version As Integer = 1
    Public Property BridgeId As String = String.Empty
    Public Property AlignmentName As String = String.Empty
    Public Property StartPlacementPosition As Double
    Public Property HorizontalOffset As Double
    Public Property TransverseOffset As Double
    Public Property AccumulatedStationDelta As Double
    Public Property AccumulatedPlanX As Double
    Public Property AccumulatedPlanY As Double
    Public Property Supports As New List(Of BridgeTransformSupportSnapshot)
    Public Property Rows As New List(Of BridgeTransformRowSnapshot)
End Class
