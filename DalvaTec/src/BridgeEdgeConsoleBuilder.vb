' Generates the edge consoles of one bridge and puts them in the drawing in place of the consoles
' it already owns. Build works through each enabled parameter item in order: it resolves the
' source beam, checks the series preset claim, builds a mesh, and turns it into one body entity
' plus plan outline polylines. Each entity is tagged with an ownership xrecord. In the drawing,
' Build adds the new entities, then saves the parameters to the axis, then removes the old
' consoles; if any step fails, all three are undone. Preflight links existing consoles to their
' saved parameters, and RebuildIfPresent and ValidateBeamDeletion both depend on it.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.Operation.Union
Imports System.Text.RegularExpressions
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg.Entities

Friend NotInheritable Class BridgeEdgeConsoleBuilder
    ''' <summary>
    ''' The two element names that mark an entity as a console owned by a bridge; ReadOwned and
    ''' Preflight filter by exactly these.
    ''' </summary>
    Friend Shared ReadOnly Roles() As StructureElement.typeObject = {StructureElement.typeObject.bridgeEdgeConsolePlan, StructureElement.typeObject.bridgeEdgeConsoleModel}

    Friend Shared Sub Build(root As MirobexBridgesModel, bridgeId As String, axisEntity As DwgEntity,
                            objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                            parameters As BridgeEdgeConsoleParameters,
                            travelDirection As Vector2D, Optional checkpoint As Action(Of String) = Nothing)
        If root Is Nothing OrElse root.Drawing Is Nothing Then Throw New ArgumentNullException(NameOf(root))
        If String.IsNullOrWhiteSpace(bridgeId) OrElse axisEntity Is Nothing Then Throw New ArgumentException("Не задано сооружение для консолей.")
        ' Runs before anything is built, so consoles found without saved parameters on the axis
        ' stop the rebuild early.
        Dim current = ReadOwned(root.Drawing, bridgeId)
        Preflight(axisEntity, current)
        ' Keeps every key but only this bridge's elements, so the source adapter never sees beams
        ' of another structure.
        Dim bridge = objects.ToDictionary(Function(pair) pair.Key, Function(pair) pair.Value.Where(Function(d) d.IdStructure = bridgeId).ToList())
        ' Works on a clone, so the resolved beam links and series normalization below do not
        ' change the caller's object; the clone is what gets saved to the axis.
        Dim normalized = BridgeEdgeConsoleParametersStore.Clone(parameters)
        Dim records As New List(Of StructureElement)
        Dim triangleCount As Long
        For Each item In normalized.Items.Where(Function(i) i.Enabled)
            Dim source = BridgeEdgeConsoleSourceAdapter.Resolve(bridge, item, travelDirection)
            ' Stores the resolved beam identity in the saved parameters, which is what
            ' ValidateBeamDeletion later matches against.
            item.SourceBeamAxisId = source.SourceBeamAxisId
            item.SourceBeamRow = source.RowNumber
            NormalizeSeriesClaim(item, source)
            Dim mesh = BridgeEdgeConsoleGeometry.CreateMesh(item, source)
            triangleCount += mesh.Triangles.Count
            ' The total runs across all items; for example, two items of 600000 triangles fail on
            ' the second one, before the drawing is touched.
            If triangleCount > 1000000L Then Throw New ArgumentException("Суммарная сложность консолей превышает 1 000 000 треугольников.")
            records.Add(Record(bridgeId, item, "body", source.Fingerprint, StructureElement.typeObject.bridgeEdgeConsoleModel,
                               BridgeEdgeConsoleGeometry.CreateEntity(item, source)))
            ' Numbers the outlines of this item as plan:0, plan:1 and so on, which keeps each
            ' IdElement unique.
            Dim index = 0
            For Each boundary In PlanBoundaries(mesh)
                Dim polyline As New DwgPolyline3D
                For Each p In boundary : polyline.Add(p) : Next
                polyline.Closed = True
                records.Add(Record(bridgeId, item, $"plan:{index}", source.Fingerprint, StructureElement.typeObject.bridgeEdgeConsolePlan, polyline))
                index += 1
            Next
        Next
        Dim drawing = root.Drawing
        ' Read again just before editing; these entities are removed only after all new ones are
        ' in place.
        Dim old = ReadOwned(drawing, bridgeId)
        Dim addedEntities As New List(Of DwgEntity)
        Dim removedEntities As New List(Of DwgEntity)
        ' Taken before SaveToAxis, so the rollback can put back the axis data exactly as it was.
        Dim axisSnapshot = New BridgeEdgeConsoleParametersStore.Snapshot(axisEntity)
        Using BridgeAppearanceRebuildScope.Begin(drawing, bridgeId)
            Try
                ' The order is add and tag each new entity, then save the parameters, then remove
                ' the old ones; a failure at any point leaves the old consoles recoverable.
                For Each element In records
                    drawing.ActiveSpace.Add(element.DWGEntity)
                    addedEntities.Add(element.DWGEntity)
                    ' Checkpoint labels let a caller observe or interrupt each stage, including a
                    ' failure between adding and tagging.
                    checkpoint?.Invoke("entity-added")
                    If Not FuncXRecords.setXRecords(element.DWGEntity, StructureElement.tableXRecords.PROJECT_STRUCTURES, element, "") Then
                        Throw New InvalidOperationException("Не удалось записать принадлежность консоли.")
                    End If
                    checkpoint?.Invoke("entity-tagged")
                    element.DWGEntity.Color = New Topomatic.Cad.Foundation.CadColor(8)
                Next
                BridgeEdgeConsoleParametersStore.SaveToAxis(axisEntity, normalized)
                checkpoint?.Invoke("parameters-saved")
                For Each element In old
                    drawing.ActiveSpace.Entities.Remove(element.DWGEntity)
                    removedEntities.Add(element.DWGEntity)
                    checkpoint?.Invoke("old-entity-removed")
                Next
            Catch ex As Exception
                Dim oldException As Exception = ex
                ' The original exception is always first, so it leads any AggregateException
                ' thrown below.
                Dim failures = New List(Of Exception) From {oldException}
                ' Undoes additions newest first; the Contains check skips entities that were never
                ' added or are already gone.
                For Each entity In addedEntities.AsEnumerable().Reverse()
                    Try
                        If drawing.ActiveSpace.Entities.Contains(entity) Then drawing.ActiveSpace.Entities.Remove(entity)
                    Catch removeError As Exception
                        Dim failure As Exception = removeError
                        failures.Add(failure)
                    End Try
                Next
                ' Only entities this call actually removed are put back.
                For Each entity In removedEntities
                    Try
                        If Not drawing.ActiveSpace.Entities.Contains(entity) Then drawing.ActiveSpace.Add(entity)
                    Catch addError As Exception
                        Dim failure As Exception = addError
                        failures.Add(failure)
                    End Try
                Next
                Try
                    axisSnapshot.Restore(axisEntity)
                Catch restoreError As Exception
                    Dim failure As Exception = restoreError
                    failures.Add(failure)
                End Try
                ' If every undo step succeeded, the bare Throw rethrows the original exception
                ' with its stack intact.
                If failures.Count > 1 Then Throw New AggregateException("Не удалось полностью восстановить крайние консоли.", failures)
                Throw
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Keeps a preset id of the form УМК&lt;n&gt;.&lt;m&gt; only for a parametric shape whose
    ''' width, root depth and tip depth equal the preset within 1e-8, whose cross slope is zero, and
    ''' whose generated length matches. For example, "УМК3.12" calls CreateSeriesUmk(120, 3). An
    ''' ArgumentException from the factory or from Interval counts as a mismatch. On a mismatch the
    ''' claim is dropped, a note is appended, and a name starting with УМК gets a prefix.
    ''' </summary>
    Private Shared Sub NormalizeSeriesClaim(item As BridgeEdgeConsoleItem, source As BridgeEdgeConsoleAttachment)
        If String.IsNullOrEmpty(item.SeriesPresetId) Then Exit Sub
        Dim valid = False
        Dim match = Regex.Match(item.SeriesPresetId, "^УМК([0-9]+)\.([0-9]+)$")
        If match.Success AndAlso item.ShapeMode = BridgeEdgeConsoleShapeMode.Parametric Then
            Try
                Dim preset = BridgeEdgeConsoleProfileFactory.CreateSeriesUmk(
                    Integer.Parse(match.Groups(2).Value) * 10, Integer.Parse(match.Groups(1).Value))
                Dim generated = BridgeEdgeConsoleGeometry.Interval(item, source)
                valid = Math.Abs(item.WidthM - preset.WidthM) < 0.00000001 AndAlso
                        Math.Abs(item.RootDepthM - preset.RootDepthM) < 0.00000001 AndAlso
                        Math.Abs(item.TipDepthM - preset.TipDepthM) < 0.00000001 AndAlso
                        Math.Abs(item.CrossSlopeRatio) < 0.00000001 AndAlso
                        Math.Abs(generated(1) - generated(0) - preset.LengthM) < 0.00000001
            Catch e As ArgumentException
                valid = False
            End Try
        End If
        If Not valid Then
            item.SourceNote &= " Произвольная консоль на основе " & item.SeriesPresetId & "; размеры изменены."
            item.SeriesPresetId = ""
            If item.Name.StartsWith("УМК") Then item.Name = "Консоль на основе " & item.Name
        End If
    End Sub

    ''' <summary>
    ''' Reads the PROJECT_STRUCTURES xrecord of every entity in the active space into a fresh
    ''' element, and keeps it only if both the bridge id and the console role match.
    ''' </summary>
    Friend Shared Function ReadOwned(drawing As Topomatic.Dwg.Drawing, bridgeId As String) As List(Of StructureElement)
        Dim result As New List(Of StructureElement)
        For Each dwgEntity In drawing.ActiveSpace.Entities
            Dim element As New StructureElement
            If FuncXRecords.getXRecords(dwgEntity, element, StructureElement.tableXRecords.PROJECT_STRUCTURES) AndAlso
               element.IdStructure = bridgeId AndAlso Roles.Contains(element.Name) Then
                element.DWGEntity = dwgEntity
                result.Add(element)
            End If
        Next
        Return result
    End Function

    Private Shared Function Record(bridgeId As String, item As BridgeEdgeConsoleItem, part As String,
                                   fingerprint As String, role As StructureElement.typeObject,
                                   entity As DwgEntity) As StructureElement
        ' KeyParameter holds the whole item as compact JSON, plus its console id, part name and
        ' source fingerprint.
        Dim own As JObject = JObject.FromObject(item)
        own("ConsoleId") = item.Id : own("Part") = part : own("SourceFingerprint") = fingerprint
        ' IdElement combines item id and part, for example "edge-console:7:plan:0" for the first
        ' outline of item 7.
        Dim element As New StructureElement With {
            .IdStructure = bridgeId, .IdElement = $"edge-console:{item.Id}:{part}", .ClassObject = StructureElement.classStructure.BridgeEdgeConsole,
            .ClassBridgeObject = StructureElement.classBridge.BridgeDesk, .Name = role, .Label = item.Name,
            .Description = $"{item.Name} · {part}", .KeyParameter = own.ToString(Formatting.None), .DWGEntity = entity
        }
        Return element
    End Function

    ''' <summary>
    ''' Projects each mesh triangle onto XY relative to the first vertex, unions them, and returns
    ''' the exterior ring and each hole as separate loops at the first vertex's Z. An empty vertex
    ''' list fails at the origin lookup.
    ''' </summary>
    Friend Shared Function PlanBoundaries(mesh As BridgeCustomBeamMesh) As List(Of List(Of Vector3D))
        Dim factory As New GeometryFactory()
        Dim origin = mesh.Vertices(0)
        Dim polygons As New List(Of Geometry)
        For Each t In mesh.Triangles
            Dim p = {mesh.Vertices(t.A) - origin, mesh.Vertices(t.B) - origin, mesh.Vertices(t.C) - origin}
            ' The cross product is twice the triangle's area in plan; faces seen edge-on, such as
            ' vertical walls, fall below 1e-12 and are left out of the union.
            If Math.Abs((p(1).X - p(0).X) * (p(2).Y - p(0).Y) - (p(1).Y - p(0).Y) * (p(2).X - p(0).X)) < 0.000000000001 Then Continue For
            polygons.Add(factory.CreatePolygon({New Coordinate(p(0).X, p(0).Y), New Coordinate(p(1).X, p(1).Y), New Coordinate(p(2).X, p(2).Y), New Coordinate(p(0).X, p(0).Y)}))
        Next
        Dim union = UnaryUnionOp.Union(polygons)
        Dim result As New List(Of List(Of Vector3D))
        For index = 0 To union.NumGeometries - 1
            Dim shape = TryCast(union.GetGeometryN(index), Polygon)
            ' Union parts that are not polygons produce no outline.
            If shape Is Nothing Then Continue For
            Dim rings As New List(Of LineString) From {shape.ExteriorRing}
            For hole = 0 To shape.NumInteriorRings - 1 : rings.Add(shape.GetInteriorRingN(hole)) : Next
            For Each ring In rings
                ' A closed ring repeats its first coordinate at the end; it is dropped here
                ' because the polyline is marked Closed instead.
                result.Add(ring.Coordinates.Take(ring.NumPoints - 1).Select(Function(p) New Vector3D(origin.X + p.X, origin.Y + p.Y, origin.Z)).ToList())
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Uses only the first and last vertices, so bends in between are ignored; for example, a first
    ''' vertex at (0,0) and a last at (30,40) give (0.6,0.8).
    ''' </summary>
    Friend Shared Function TravelDirection(axis As DwgEntity) As Vector2D
        Dim line = TryCast(axis, DwgPolyline)
        If line Is Nothing OrElse line.Count < 2 Then Throw New ArgumentException("Для консолей требуется упорядоченная полилиния оси сооружения.")
        Dim value As Vector2D = line(line.Count - 1).Vertex - line(0).Vertex
        Dim direction = New Vector2D(value.X, value.Y)
        ' Validates the chord length through Positive before the division below.
        BridgeEdgeConsoleGeometry.Positive(direction.Length, "Длина оси сооружения")
        Return direction / direction.Length
    End Function

    ''' <summary>
    ''' Returns whether the axis has saved parameters. It throws only when a candidate carries a
    ''' console role and no parameters exist. A null candidate list is treated as empty.
    ''' </summary>
    Friend Shared Function Preflight(axis As DwgEntity, candidates As IEnumerable(Of StructureElement)) As Boolean
        Dim parameters = BridgeEdgeConsoleParametersStore.LoadFromAxis(axis)
        If If(candidates, Enumerable.Empty(Of StructureElement)()).Any(Function(d) d IsNot Nothing AndAlso Roles.Contains(d.Name)) AndAlso parameters Is Nothing Then
            Throw New IO.InvalidDataException("Крайние консоли найдены без сохранённых параметров. Восстановите параметры перед изменением балок.")
        End If
        Return parameters IsNot Nothing
    End Function

    ''' <summary>
    ''' Rebuilds only when the axis has saved parameters, and uses the bridge's full object set with
    ''' the direction derived from the axis polyline.
    ''' </summary>
    Friend Shared Sub RebuildIfPresent(root As MirobexBridgesModel, bridgeAxis As StructureElement)
        Dim objects = bridgeAxis.getBridge().getBridgeObjects(bridgeAxis.DWGEntity)
        If Preflight(bridgeAxis.DWGEntity, objects.Values.SelectMany(Function(v) v)) Then
            Build(root, bridgeAxis.IdStructure, bridgeAxis.DWGEntity, objects, BridgeEdgeConsoleParametersStore.LoadFromAxis(bridgeAxis.DWGEntity), TravelDirection(bridgeAxis.DWGEntity))
        End If
    End Sub

    ''' <summary>
    ''' With no selected beam, any enabled console blocks deletion. With a beam selected, a console
    ''' blocks it if it points to the beam by axis id, or by span and row read from the beam's
    ''' KeyParameter JSON.
    ''' </summary>
    Friend Shared Sub ValidateBeamDeletion(axis As DwgEntity, candidates As IEnumerable(Of StructureElement), Optional selected As StructureElement = Nothing)
        If Not Preflight(axis, candidates) Then Exit Sub
        Dim parameters = BridgeEdgeConsoleParametersStore.LoadFromAxis(axis)
        Dim selectedBeam = If(selected Is Nothing, Nothing, JsonConvert.DeserializeObject(Of BeamI)(selected.KeyParameter))
        If parameters.Items.Any(Function(i) i.Enabled AndAlso (selected Is Nothing OrElse
            i.SourceBeamAxisId = selected.IdElement OrElse (i.SpanNumber = selectedBeam.numberProlet AndAlso i.SourceBeamRow = selectedBeam.numberRow))) Then
            Throw New InvalidOperationException("Сначала удалите или отключите крайние консоли, привязанные к этой балке.")
        End If
    End Sub

End Class
