' Turns transition slab panel geometry into drawing entities for a bridge and swaps them in for
' the previous transition slab entities. Geometry for all panels is computed and every panel is
' staged into a closed plan polyline plus solids for the slab and, when enabled, bedding and
' sleeper, each wrapped in a StructureElement carrying the panel as JSON. Only after all staging
' succeeds does Commit touch the drawing: it adds and tags the new entities first, then removes
' the old ones. On failure it undoes exactly the additions and removals it made, so the active
' space returns to its previous contents unless compensation itself fails.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities
Imports Topomatic.Visualization.Runtime

Public NotInheritable Class BridgeTransitionSlabBuilder
  ''' <summary>
  ''' The object kinds that CollectExisting treats as earlier transition slab output, and therefore
  ''' what a rebuild replaces.
  ''' </summary>
  Friend Shared ReadOnly TransitionTypes() As StructureElement.typeObject = {
    StructureElement.typeObject.transitionSlabPlan,
    StructureElement.typeObject.transitionSlabModel,
    StructureElement.typeObject.transitionSlabBeddingModel,
    StructureElement.typeObject.transitionSlabSleeperModel
  }

  Private Sub New()
  End Sub

  ''' <summary>
  ''' Public entry without an alignment frame: no pending station shift and the bridge's own
  ''' transverse offset.
  ''' </summary>
  Public Shared Sub Build(drawing As Drawing, bridgeId As String, axisEntity As DwgEntity, bridge As Bridges, objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)), parameters As BridgeTransitionSlabParameters)
    BuildAtCurrentFrame(drawing, bridgeId, axisEntity, bridge, objects, parameters, Nothing, 0R, bridge.TransverseOffset)
  End Sub

  Friend Shared Sub BuildAtCurrentFrame(
    drawing As Drawing,
    bridgeId As String,
    axisEntity As DwgEntity,
    bridge As Bridges,
    objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
    parameters As BridgeTransitionSlabParameters,
    currentAlignment As Topomatic.Alg.Alignment,
    pendingStationDelta As Double,
    frameTransverseOffset As Double)

    ' A drawing without an active space is reported as a null drawing argument.
    If drawing Is Nothing OrElse drawing.ActiveSpace Is Nothing Then Throw New ArgumentNullException(NameOf(drawing))
    If String.IsNullOrWhiteSpace(bridgeId) Then Throw New ArgumentException("Идентификатор сооружения не задан.", NameOf(bridgeId))

    ' Геодезическая проверка должна закончиться до сокрытия старого 3D:
    ' ошибка пикетажа или контура не должна уничтожать текущую сборную плиту.
    Dim geometries = BridgeTransitionSlabGeometry.BuildAtCurrentFrame(axisEntity, bridge, objects, parameters, currentAlignment, pendingStationDelta, frameTransverseOffset)
    ' Staging every panel before Commit means a failing solid build for any panel leaves the
    ' drawing unchanged.
    Dim staged As New List(Of StagedElement)()
    For Each geometry In geometries
      staged.AddRange(StagePanel(bridgeId, geometry))
    Next
    Commit(drawing, staged, CollectExisting(objects))
  End Sub

  ''' <summary>
  ''' Yields two to four elements per panel in the order plan, slab, bedding, sleeper, with colour
  ''' indices 4, 4, 6 and 2.
  ''' </summary>
  Private Shared Function StagePanel(bridgeId As String, geometry As BridgeTransitionSlabPanelGeometry) As List(Of StagedElement)
    Dim panel = geometry.Panel
    Dim caption = PanelCaption(panel)
    Dim staged As New List(Of StagedElement)()

    Dim planEntity = CreatePolyline(geometry.PlanBoundary)
    Dim planData = CreateData(bridgeId, panel, "plan", StructureElement.typeObject.transitionSlabPlan, caption & " · контур", planEntity)
    staged.Add(New StagedElement(planData, 4))

    Dim slabEntity = BridgeDeckBuilder.CreateValidatedSolidFromGrids(caption, geometry.TopGrid, geometry.BottomGrid)
    Dim slabData = CreateData(bridgeId, panel, "slab", StructureElement.typeObject.transitionSlabModel, caption & " · модель", slabEntity)
    staged.Add(New StagedElement(slabData, 4))

    If panel.BeddingEnabled Then
      Dim beddingEntity = BridgeDeckBuilder.CreateValidatedSolidFromGrids(caption & " · бетонная подготовка", geometry.BeddingTopGrid, geometry.BeddingBottomGrid)
      Dim beddingData = CreateData(bridgeId, panel, "bedding", StructureElement.typeObject.transitionSlabBeddingModel, caption & " · бетонная подготовка", beddingEntity)
      staged.Add(New StagedElement(beddingData, 6))
    End If

    If panel.SleeperEnabled Then
      Dim sleeperEntity = BridgeDeckBuilder.CreateValidatedSolidFromGrids(caption & " · лежень", geometry.SleeperTopGrid, geometry.SleeperBottomGrid)
      Dim sleeperData = CreateData(bridgeId, panel, "sleeper", StructureElement.typeObject.transitionSlabSleeperModel, caption & " · лежень", sleeperEntity)
      staged.Add(New StagedElement(sleeperData, 2))
    End If

    Return staged
  End Function

  ''' <summary>
  ''' IdElement is built from the panel id and part, e.g. panel "P1" bedding gives
  ''' "transition:P1:bedding", so parts stay distinct as long as panel ids are unique.
  ''' </summary>
  Private Shared Function CreateData(bridgeId As String, panel As BridgeTransitionSlabPanelParameters, part As String, objectType As StructureElement.typeObject, description As String, entity As DwgEntity) As StructureElement
    ' The whole panel is serialised, then the four keys are set, replacing any same-named
    ' property.
    Dim payload = JObject.FromObject(panel)
    payload("PanelId") = panel.Id
    payload("PanelName") = panel.Name
    ' Stores the numeric enum value, not its name.
    payload("EndPosition") = CInt(panel.EndPosition)
    payload("Part") = part

    Dim data As New StructureElement()
    data.Label = description
    data.ClassBridgeObject = StructureElement.classBridge.BridgeDesk
    data.ClassObject = StructureElement.classStructure.TransitionSlab
    data.Name = objectType
    data.Description = description
    data.KeyParameter = payload.ToString(Formatting.None)
    data.IdStructure = bridgeId
    data.IdElement = "transition:" & panel.Id & ":" & part
    data.DWGEntity = entity
    Return data
  End Function

  ''' <summary>
  ''' The added and removed lists record only what this call actually changed, so rollback touches
  ''' nothing else.
  ''' </summary>
  Private Shared Sub Commit(drawing As Drawing, staged As List(Of StagedElement), oldElements As List(Of StructureElement))
    Dim added As New List(Of DwgEntity)()
    Dim removed As New List(Of DwgEntity)()

    Try
      ' Записи и цвета готовятся до изменения витрины: ошибка сериализации
      ' не должна оставлять старую 3D-конструкцию уже скрытой от пользователя.
      For Each item In staged
        ' An entity is listed only after Add returns, so a throwing Add is not undone by removal.
        drawing.ActiveSpace.Add(item.Data.DWGEntity)
        added.Add(item.Data.DWGEntity)
        ' A False result is turned into an exception so the rollback below runs.
        If Not FuncXRecords.setXRecords(item.Data.DWGEntity, StructureElement.tableXRecords.PROJECT_STRUCTURES, item.Data, "") Then
          Throw New InvalidOperationException("Не удалось записать данные элемента: " & item.Data.Description)
        End If
        item.Data.DWGEntity.Color = New CadColor(item.ColorIndex)
      Next

      For Each oldElement In oldElements
        ' Null entries and entities no longer in the active space are skipped, so duplicates in
        ' oldElements are removed once.
        If oldElement IsNot Nothing AndAlso oldElement.DWGEntity IsNot Nothing AndAlso System.Linq.Enumerable.Contains(Of DwgEntity)(drawing.ActiveSpace.Entities, oldElement.DWGEntity) Then
          drawing.ActiveSpace.Entities.Remove(oldElement.DWGEntity)
          removed.Add(oldElement.DWGEntity)
        End If
      Next
    Catch ex As Exception
      Dim compensationErrors As New List(Of Exception)()
      ' Undo additions newest first; the Contains checks make each undo step a no-op if the entity
      ' is already gone or back.
      For Each entity In System.Linq.Enumerable.Reverse(System.Linq.Enumerable.AsEnumerable(added))
        Try
          If System.Linq.Enumerable.Contains(Of DwgEntity)(drawing.ActiveSpace.Entities, entity) Then
            drawing.ActiveSpace.Entities.Remove(entity)
          End If
        Catch compensationException As Exception
          compensationErrors.Add(compensationException)
        End Try
      Next
      For Each oldEntity In removed
        Try
          If Not System.Linq.Enumerable.Contains(Of DwgEntity)(drawing.ActiveSpace.Entities, oldEntity) Then
            drawing.ActiveSpace.Add(oldEntity)
          End If
        Catch compensationException As Exception
          compensationErrors.Add(compensationException)
        End Try
      Next
      ' When any undo step failed, the original exception is placed first in the
      ' AggregateException, followed by each compensation error; otherwise Throw rethrows the
      ' original with its stack trace.
      If compensationErrors.Count > 0 Then
        compensationErrors.Insert(0, ex)
        Throw New AggregateException("Не удалось построить переходные плиты и полностью восстановить прежние элементы.", compensationErrors)
      End If
      Throw
    End Try
  End Sub

  ''' <summary>
  ''' A null dictionary, missing keys and null lists all contribute nothing; the result follows
  ''' TransitionTypes order.
  ''' </summary>
  Friend Shared Function CollectExisting(objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement))) As List(Of StructureElement)
    Dim result As New List(Of StructureElement)()
    If objects Is Nothing Then Return result
    For Each objectType In TransitionTypes
      Dim values As List(Of StructureElement) = Nothing
      If objects.TryGetValue(objectType, values) AndAlso values IsNot Nothing Then result.AddRange(values)
    Next
    Return result
  End Function

  ''' <summary>
  ''' Points keep their input order and the polyline is closed back to the first point.
  ''' </summary>
  Private Shared Function CreatePolyline(points As IEnumerable(Of Vector3D)) As DwgPolyline3D
    Dim result As New DwgPolyline3D()
    For Each point In points
      result.Add(point)
    Next
    result.Closed = True
    Return result
  End Function

  ''' <summary>
  ''' The trimmed name is used, or the id when the name is blank; any EndPosition other than Start
  ''' is captioned as the end.
  ''' </summary>
  Private Shared Function PanelCaption(panel As BridgeTransitionSlabPanelParameters) As String
    Dim name = If(String.IsNullOrWhiteSpace(panel.Name), panel.Id, panel.Name.Trim())
    Dim end_position = If(panel.EndPosition = BridgeTransitionSlabEndPosition.Start, "начало", "конец")
    Return "Переходная плита · " & end_position & " · " & name
  End Function

  ''' <summary>
  ''' Pairs a staged element with the colour index Commit applies after its XRecord is written.
  ''' </summary>
  Private NotInheritable Class StagedElement
    Friend Sub New(data As StructureElement, colorIndex As Integer)
      Me.Data = data
      Me.ColorIndex = colorIndex
    End Sub

    Friend ReadOnly Property Data As StructureElement
    Friend ReadOnly Property ColorIndex As Integer
  End Class
End Class
