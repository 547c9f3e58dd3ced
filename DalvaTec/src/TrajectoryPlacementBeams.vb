''' <summary>
''' KeyParameter of a beam placement trajectory record: the row it guides and where the row lies,
''' either along a polyline the user drew or along the alignment at an offset.
''' </summary>
<Serializable()>
Public Class TrajectoryPlacementBeams

    Public Enum TypeTrajectoryPlacementBeams
        ProjectAlignment = 0
        UserPolyline = 1
    End Enum

    Public Property NumberRows As Integer
    Public Property OffsetProjectSurface As Double
    Public Property OffsetProjectAlignment As Double
    Public Property TypeTrajectory As TypeTrajectoryPlacementBeams = TypeTrajectoryPlacementBeams.ProjectAlignment

    Public Sub New()
    End Sub

    Public Sub New(numberRows As Integer, offsetProjectSurface As Double, offsetProjectAlignment As Double,
                   typeTrajectory As TypeTrajectoryPlacementBeams)
        Me.NumberRows = numberRows
        Me.OffsetProjectSurface = offsetProjectSurface
        Me.OffsetProjectAlignment = offsetProjectAlignment
        Me.TypeTrajectory = typeTrajectory
    End Sub

    ''' <summary>A new, unsaved trajectory record of the bridge with a fresh element id.</summary>
    Public Shared Function createTrajectoryPlacementBeams(idBridge As String) As StructureElement
        Return New StructureElement With {
            .Label = "Мосты и путепроводы",
            .ClassBridgeObject = StructureElement.classBridge.None,
            .ClassObject = StructureElement.classStructure.BeamI,
            .Name = StructureElement.typeObject.axisTrajectoryPlacementBeams,
            .Description = StructureElement.GetDescription(StructureElement.typeObject.axisTrajectoryPlacementBeams),
            .KeyParameter = String.Empty,
            .IdElement = Guid.NewGuid().ToString(),
            .IdStructure = idBridge,
            .Note = String.Empty}
    End Function

    ''' <summary>The trajectory record of the given row, or Nothing.</summary>
    Public Shared Function getTrajectoryPlacementBeams(objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                                                       numberRow As Integer) As StructureElement
        Dim items As List(Of StructureElement) = Nothing
        If objects Is Nothing OrElse Not objects.TryGetValue(StructureElement.typeObject.axisTrajectoryPlacementBeams, items) OrElse items Is Nothing Then Return Nothing
        For Each item In items
            Dim data As TrajectoryPlacementBeams = If(item Is Nothing, Nothing, item.getAxisPlacementBeams())
            If data IsNot Nothing AndAlso data.NumberRows = numberRow Then Return item
        Next
        Return Nothing
    End Function
End Class
