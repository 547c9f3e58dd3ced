''' <summary>
''' Входной источник данных подготовки тел вычитания в координатную систему конуса.
''' </summary>
Friend NotInheritable Class BridgeConeSupportSubtractionSource

	''' <summary>
	''' Snapshot of the obstacles taken at construction.
	''' </summary>
	Private ReadOnly obstaclesValue As ObjectModel.ReadOnlyCollection(Of BridgeConeSupportObstacle)
	Friend Sub New(
  							ByVal obstacles As IEnumerable(Of BridgeConeSupportObstacle),
  							ByVal fingerprint As String)

		' ToList copies the sequence, so later changes to the argument do not reach Obstacles; a
		' null sequence throws here.
		obstaclesValue = New ObjectModel.ReadOnlyCollection(Of BridgeConeSupportObstacle)(obstacles.ToList())

		Me.Fingerprint = fingerprint
	End Sub

	Public ReadOnly Property Obstacles As IReadOnlyList(Of BridgeConeSupportObstacle)
		Get
			Return obstaclesValue
		End Get
	End Property

	Public ReadOnly Property Fingerprint As String

End Class
