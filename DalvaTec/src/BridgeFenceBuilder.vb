' Turns the fence parameters of one bridge into drawing entities that replace any fence entities
' drawn before. BridgeFenceGeometry supplies components; each becomes one model element plus one
' closed plan contour per usable boundary, all staged with a colour index. Commit adds every
' staged entity and writes its structure data before removing the old fence elements found through
' CollectExisting. If any step fails, Commit removes what it added and restores what it removed,
' then rethrows.
Imports Topomatic.Dwg.Entities
Imports Topomatic.Visualization.Runtime

Public NotInheritable Class BridgeFenceBuilder
    ''' <summary>
    ''' Lists the object kinds this builder produces; CollectExisting looks up exactly these keys to
    ''' find earlier fence elements that should be replaced.
    ''' </summary>
    Friend Shared ReadOnly FenceTypes As StructureElement.typeObject() = {
        StructureElement.typeObject.bridgeFencePlan,
        StructureElement.typeObject.bridgeFenceBodyModel,
        StructureElement.typeObject.bridgeFenceRailModel,
        StructureElement.typeObject.bridgeFencePostModel,
        StructureElement.typeObject.bridgeFenceConsoleModel,
        StructureElement.typeObject.bridgeFenceFittingModel,
        StructureElement.typeObject.bridgeFenceReflectorModel
    }

    Private Sub New()
    End Sub

    Public Shared Sub Build(
            root As MirobexBridgesModel,
            bridgeId As String,
            axisEntity As DwgEntity,
            bridge As Bridges,
            alignment As Topomatic.Alg.Alignment,
            objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
            deck As BridgeDeckParameters,
            parameters As BridgeFenceParameters,
            Optional frameTransverseOffset As Double? = Nothing)

        If root Is Nothing OrElse root.Drawing Is Nothing Then Throw New ArgumentNullException(NameOf(root))
        Dim components = BridgeFenceGeometry.Build(root.Arrangement, bridge, alignment, deck, parameters, frameTransverseOffset)
        Dim staged As New List(Of StagedElement)
        For Each component In components
            ' A boundary needs at least three points to form a closed contour. The index still
            ' counts skipped boundaries, so ids such as "plan:0" and "plan:2" can leave gaps, and
            ' the caption numbers contours from 1.
            If component.PlanBoundaries IsNot Nothing Then
                For index = 0 To component.PlanBoundaries.Count - 1
                    Dim boundary = component.PlanBoundaries(index)
                    If boundary IsNot Nothing AndAlso boundary.Count >= 3 Then
                        Dim polyline = CreatePolyline(boundary)
                        staged.Add(New StagedElement(CreateData(bridgeId, component.Element, "plan:" & index.ToString(), StructureElement.typeObject.bridgeFencePlan, Caption(component.Element) & " · контур " & (index + 1).ToString(), polyline), 3))
                    End If
                Next
            End If

            ' TypeForPart throws for an unknown part name while elements are still only staged, so
            ' the drawing is not touched in that case.
            Dim partType = TypeForPart(component.Part)
            Dim entity = BridgeFenceMaterialFactory.CreateEntity(component)
            staged.Add(New StagedElement(CreateData(bridgeId, component.Element, component.Part, partType, Caption(component.Element) & " · " & PartCaption(component.Part), entity), ColorForPart(component.Part)))
        Next
        ' Every element is built before Commit runs, so a failure during geometry or entity
        ' creation leaves the drawing as it was.
        Commit(root.Drawing, staged, CollectExisting(objects))
    End Sub

    Friend Shared Function CollectExisting(objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement))) As List(Of StructureElement)
        Dim result As New List(Of StructureElement)
        ' With no dictionary there is nothing to replace, and the new elements are simply added.
        If objects Is Nothing Then Return result
        For Each type In FenceTypes
            Dim items As List(Of StructureElement) = Nothing
            If objects.TryGetValue(type, items) AndAlso items IsNot Nothing Then result.AddRange(items)
        Next
        Return result
    End Function

    Private Shared Function CreateData(bridgeId As String, item As BridgeFenceElementParameters, part As String, objectType As StructureElement.typeObject, description As String, entity As DwgEntity) As StructureElement
        ' The payload serializes the whole parameter object, then adds flat fields for fence id,
        ' name, part, and kind and side as integers, so readers can filter without the full model.
        Dim payload = Newtonsoft.Json.Linq.JObject.FromObject(item)
        payload("FenceId") = item.Id
        payload("FenceName") = item.Name
        payload("Part") = part
        payload("FenceKind") = CInt(item.Kind)
        payload("FenceSide") = CInt(item.Side)
        Return New StructureElement With {
            .Label = description,
            .ClassBridgeObject = StructureElement.classBridge.BridgeDesk,
            .ClassObject = StructureElement.classStructure.BridgeFence,
            .Name = objectType,
            .Description = description,
            .KeyParameter = payload.ToString(Newtonsoft.Json.Formatting.None),
            .IdStructure = bridgeId,
            .IdElement = "fence:" & item.Id & ":" & part,
            .DWGEntity = entity
        }
    End Function

    ''' <summary>
    ''' New entities go in first and old ones come out afterwards, so a failure partway leaves both
    ''' sets recorded in the created and removed lists. Rollback works from those lists.
    ''' </summary>
    Private Shared Sub Commit(drawing As Topomatic.Dwg.Drawing, staged As List(Of StagedElement), oldElements As List(Of StructureElement))
        Dim created As New List(Of DwgEntity)
        Dim removed As New List(Of DwgEntity)
        Try
            For Each item In staged
                drawing.ActiveSpace.Add(item.Data.DWGEntity)
                created.Add(item.Data.DWGEntity)
                ' A False result is turned into an exception so the same rollback path handles it.
                If Not FuncXRecords.setXRecords(item.Data.DWGEntity, StructureElement.tableXRecords.PROJECT_STRUCTURES, item.Data, "") Then
                    Throw New InvalidOperationException("Не удалось записать данные элемента: " & item.Data.Description)
                End If
                item.Data.DWGEntity.Color = New Topomatic.Cad.Foundation.CadColor(item.ColorIndex)
            Next
            For Each item In oldElements
                ' Elements that are already missing from the active space are skipped, so they are
                ' neither removed nor restored later.
                If item IsNot Nothing AndAlso item.DWGEntity IsNot Nothing AndAlso drawing.ActiveSpace.Entities.Contains(item.DWGEntity) Then
                    drawing.ActiveSpace.Entities.Remove(item.DWGEntity)
                    removed.Add(item.DWGEntity)
                End If
            Next
        Catch ex As Exception
            Dim failures As New List(Of Exception)
            ' Created entities are removed in reverse order of addition. Each removal has its own
            ' Try, so one failure does not stop the rest of the rollback.
            For index = created.Count - 1 To 0 Step -1
                Try
                    If drawing.ActiveSpace.Entities.Contains(created(index)) Then drawing.ActiveSpace.Entities.Remove(created(index))
                Catch rollbackError As Exception
                    failures.Add(rollbackError)
                End Try
            Next
            For Each entity In removed
                Try
                    ' A removed entity is re-added only if it is not already present, which avoids
                    ' duplicates.
                    If Not drawing.ActiveSpace.Entities.Contains(entity) Then drawing.ActiveSpace.Add(entity)
                Catch restoreError As Exception
                    failures.Add(restoreError)
                End Try
            Next
            If failures.Count > 0 Then
                failures.Insert(0, ex)
                ' If rollback itself failed, the original error comes first among the inner
                ' exceptions, followed by each rollback failure.
                Throw New AggregateException("Не удалось построить ограждения и полностью восстановить прежние элементы.", failures)
            End If
            ' Rethrowing with a bare Throw keeps the original exception and its stack trace when
            ' rollback succeeded completely.
            Throw
        End Try
    End Sub

    Private Shared Function CreatePolyline(points As IEnumerable(Of Topomatic.Cad.Foundation.Vector3D)) As DwgPolyline3D
        Dim result As New DwgPolyline3D()
        For Each point In points
            result.Add(point)
        Next
        ' Closed makes the last point join the first, so a boundary does not need to repeat its
        ' start point.
        result.Closed = True
        Return result
    End Function

    Private Shared Function TypeForPart(part As String) As StructureElement.typeObject
        Select Case part
            Case "body" : Return StructureElement.typeObject.bridgeFenceBodyModel
            Case "rail" : Return StructureElement.typeObject.bridgeFenceRailModel
            Case "posts" : Return StructureElement.typeObject.bridgeFencePostModel
            Case "consoles" : Return StructureElement.typeObject.bridgeFenceConsoleModel
            Case "fittings" : Return StructureElement.typeObject.bridgeFenceFittingModel
            Case "reflectors" : Return StructureElement.typeObject.bridgeFenceReflectorModel
            Case Else : Throw New InvalidOperationException("Неизвестная часть ограждения: " & part)
        End Select
    End Function

    Private Shared Function PartCaption(part As String) As String
        Select Case part
            Case "body" : Return "тело"
            Case "rail" : Return "профилированная балка"
            Case "posts" : Return "стойки"
            Case "consoles" : Return "консоли"
            Case "fittings" : Return "крепёж"
            Case "reflectors" : Return "световозвращатели"
            Case Else : Return part
        End Select
    End Function

    ''' <summary>
    ''' Reflectors use colour index 30 and the body uses 8; every other part uses 9. Plan contours
    ''' do not come through here; they are staged with index 3.
    ''' </summary>
    Private Shared Function ColorForPart(part As String) As Integer
        If part = "reflectors" Then Return 30
        If part = "body" Then Return 8
        Return 9
    End Function

    Private Shared Function Caption(item As BridgeFenceElementParameters) As String
        ' A blank or whitespace-only name falls back to the fence id, so every caption has some
        ' identifier.
        Return "Ограждение · " & If(String.IsNullOrWhiteSpace(item.Name), item.Id, item.Name.Trim())
    End Function

    ''' <summary>
    ''' Keeps each element paired with its colour index, because Commit applies the colour only
    ''' after the entity has been added and its data written.
    ''' </summary>
    Private NotInheritable Class StagedElement
        Sub New(data As StructureElement, colorIndex As Integer)
            Me.Data = data
            Me.ColorIndex = colorIndex
        End Sub

        Public ReadOnly Property Data As StructureElement
        Public ReadOnly Property ColorIndex As Integer
    End Class
End Class
