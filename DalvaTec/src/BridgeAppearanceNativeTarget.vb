Option Strict On

''' <summary>Связывает выбираемый мостовой объект с его элементом сооружения и DWG-сущностью.</summary>
Friend NotInheritable Class BridgeAppearanceNativeTarget
  Public Sub New()
  End Sub

  Public Property Info As DalvaTec.BridgeAppearanceItem
  Public Property Data As DalvaTec.StructureElement
  Public Property Entity As Topomatic.Dwg.Entities.DwgEntity
  Public Property DeckKind As System.Nullable(Of BridgeDeckElementKind)
  Public Property PavementLayerId As String
End Class

''' <summary>Итог пакетного применения: количество обновленных целей и пропущенных тел.</summary>
Friend NotInheritable Class BridgeAppearanceApplyResult
  ''' <summary>
  ''' A Nothing skippedBodyLabels gives an empty list rather than Nothing.
  ''' </summary>
  Public Sub New(appliedCount As Integer, skippedBodyLabels As IEnumerable(Of String))
    Me.AppliedCount = appliedCount
    ' ToArray takes a snapshot, so later changes to the passed sequence do not alter the result.
    Me.SkippedBodyLabels = If(skippedBodyLabels, Enumerable.Empty(Of String)()).ToArray()
  End Sub

  Public ReadOnly Property AppliedCount As Integer
  Public ReadOnly Property SkippedBodyLabels As IReadOnlyList(Of String)
End Class
