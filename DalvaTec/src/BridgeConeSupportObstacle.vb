''' <summary>
''' Препятствие опоры, вычитаемое из тела конуса.
''' </summary>
Friend NotInheritable Class BridgeConeSupportObstacle

	Private ReadOnly shellsValue As ObjectModel.ReadOnlyCollection(Of BridgeConeSupportObstacleShell)
	Friend Sub New(
  							ByVal idElement As String,
  							ByVal role As StructureElement.typeObject,
  							ByVal shells As IEnumerable(Of BridgeConeSupportObstacleShell),
  							ByVal fingerprint As String)

		Me.IdElement = idElement
		Me.Role = role
		' Takes a snapshot of the shells. Later changes to the source sequence are not seen,
		' and a Nothing sequence throws.
		shellsValue = New ObjectModel.ReadOnlyCollection(Of BridgeConeSupportObstacleShell)(shells.ToList())

		Me.Fingerprint = fingerprint
	End Sub

	''' <summary>
	''' Возвращает идентификатор элемента.
	''' </summary>
	Public ReadOnly Property IdElement As String

	''' <summary>
	''' Возвращает роль элемента.
	''' </summary>
	Public ReadOnly Property Role As StructureElement.typeObject

	''' <summary>
	''' Возвращает оболочки препятствия.
	''' </summary>
	Public ReadOnly Property Shells As IReadOnlyList(Of BridgeConeSupportObstacleShell)
		Get
			Return shellsValue
		End Get
	End Property

	''' <summary>
	''' Возвращает отпечаток.
	''' </summary>
	Public ReadOnly Property Fingerprint As String

End Class
