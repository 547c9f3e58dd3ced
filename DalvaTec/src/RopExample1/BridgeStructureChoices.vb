Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities

Namespace RopExample1
    ''' <summary>The structure (bridge) choices of a bridges drawing, as the structure dialogs list them.</summary>
    Friend Module BridgeStructureChoices

        Friend Const NewStructureId As String = "__new__"

        ''' <summary>
        ''' One choice per bridge main axis (id, bridge name or id, axis record), by name; with
        ''' includeNew a last «Новое сооружение» choice.
        ''' </summary>
        Friend Function GetStructureChoices(drawing As Drawing, includeNew As Boolean) As List(Of BridgeDeckStructureChoice)
            Dim result As New List(Of BridgeDeckStructureChoice)()
            If drawing IsNot Nothing Then
                Dim seen As New HashSet(Of String)(StringComparer.Ordinal)
                For Each entity In drawing.ActiveSpace.Entities.OfType(Of DwgEntity)().ToList()
                    Dim data As StructureElement = Nothing
                    If Not BridgeTaggedEntityIndex.TryReadStructureData(entity, data) Then Continue For
                    If data.Name <> StructureElement.typeObject.axisBridge Then Continue For
                    Dim id = BridgeDrawingGroupManager.GetGroupName(data.IdStructure)
                    If id.Length = 0 OrElse Not seen.Add(id) Then Continue For
                    Dim bridge As Bridges = Nothing
                    Try
                        bridge = data.getBridge()
                    Catch
                    End Try
                    Dim name = If(bridge Is Nothing OrElse String.IsNullOrWhiteSpace(bridge.NameBridge), id, bridge.NameBridge)
                    result.Add(New BridgeDeckStructureChoice(id, name, False, data))
                Next
                result.Sort(Function(a, b) StringComparer.CurrentCultureIgnoreCase.Compare(a.DisplayName, b.DisplayName))
            End If
            If includeNew Then result.Add(New BridgeDeckStructureChoice(NewStructureId, "Новое сооружение", True))
            Return result
        End Function

        ''' <summary>The main axis record of the bridge with this id, or Nothing.</summary>
        Friend Function FindStructureAxis(drawing As Drawing, structureId As String) As StructureElement
            Dim key = BridgeDrawingGroupManager.GetGroupName(structureId)
            If key.Length = 0 OrElse key = NewStructureId Then Return Nothing
            Return GetStructureChoices(drawing, False).Where(Function(item) item.Id = key).Select(Function(item) item.AxisData).FirstOrDefault()
        End Function

    End Module
End Namespace
