' Keeps the cone structure lines of one bridge axis on the bridges surface in step with the cone
' parameter records stored on the axis entity. LoadRecords reads the records for the first-pillar
' and last-pillar cones, and ValidateOwnedLines checks that every saved line uid still exists and
' that no other bridge axis claims it. RebuildExisting recalculates the polylines of each record
' through Calculate and passes them to Publish. Publish creates the new lines, deletes the old
' owned ones and saves the record with the new uids, all inside one surface update. Remove deletes
' every owned line, the surface points left unused and the stored records, while Preflight only
' runs the validation.
Imports System.IO
Imports Topomatic.Alg
Imports Topomatic.Alg.Road.Core
Imports Topomatic.Dwg.Entities
Imports Topomatic.Sfc

Friend NotInheritable Class BridgeConeRebuilder

    ''' <summary>
    ''' Every member is Shared, so the private constructor keeps the class from being instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Runs the same loading and ownership checks as a rebuild but changes nothing. A missing root,
    ''' axis or axis entity, or an axis with no stored records, returns quietly, while corrupt or
    ''' conflicting data throws InvalidDataException.
    ''' </summary>
    Friend Shared Sub Preflight(ByVal root As MirobexBridgesModel,
                                ByVal bridgeAxis As StructureElement)
        If root Is Nothing OrElse
           bridgeAxis Is Nothing OrElse
           bridgeAxis.DWGEntity Is Nothing Then Exit Sub

        Dim records As List(Of BridgeConeParameters) = LoadRecords(bridgeAxis.DWGEntity)
        If records.Count = 0 Then Exit Sub
        ValidateOwnedLines(root, bridgeAxis, records)

    End Sub

    ''' <summary>
    ''' All records are validated before any is recalculated, so bad data stops the run before the
    ''' surface changes. Each record is then published in its own surface update, so an exception on
    ''' the second cone leaves the first cone already rebuilt and saved.
    ''' </summary>
    Friend Shared Sub RebuildExisting(ByVal root As MirobexBridgesModel,
                                      ByVal bridgeAxis As StructureElement,
                                      ByVal alignment As Alignment,
                                      ByVal objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)))
        If root Is Nothing OrElse
           bridgeAxis Is Nothing OrElse
           bridgeAxis.DWGEntity Is Nothing Then Exit Sub

        Dim records As List(Of BridgeConeParameters) = LoadRecords(bridgeAxis.DWGEntity)
        If records.Count = 0 Then Exit Sub
        ValidateOwnedLines(root, bridgeAxis, records)

        For Each value As BridgeConeParameters In records
            Dim polylines As List(Of DwgPolyline3D) = Calculate(root,
                                                                bridgeAxis,
                                                                alignment,
                                                                objects,
                                                                value)
            Publish(root,
                    bridgeAxis,
                    value,
                    polylines)
        Next
    End Sub

    ''' <summary>
    ''' Replaces the lines of the single cone identified by value.SupportClass with lines built from
    ''' the polylines. At least two polylines are needed, the same minimum that Calculate enforces.
    ''' </summary>
    Friend Shared Sub Publish(ByVal root As MirobexBridgesModel,
                              ByVal bridgeAxis As StructureElement,
                              ByVal value As BridgeConeParameters,
                              ByVal polylines As IList(Of DwgPolyline3D))
        If root Is Nothing OrElse
           root.Surface Is Nothing Then
            Throw New InvalidOperationException("Поверхность модели мостов недоступна.")
        End If

        If bridgeAxis Is Nothing OrElse
           bridgeAxis.DWGEntity Is Nothing Then
            Throw New InvalidOperationException("Ось сооружения не найдена.")
        End If

        If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
        If polylines Is Nothing OrElse polylines.Count < 2 Then
            Throw New InvalidOperationException("Линии конусов не рассчитаны.")
        End If

        Dim oldValue As BridgeConeParameters = Nothing
        Dim loadErrorMessage As String = Nothing
        ' A failed load that reports a message aborts before any edit. No record and no message
        ' means this cone is being published for the first time, so there are no old lines to
        ' remove.
        Dim hasExisting As Boolean = BridgeConeParametersStore.TryLoad(bridgeAxis.DWGEntity,
                                                                       value.SupportClass,
                                                                       oldValue,
                                                                       loadErrorMessage)
        If Not hasExisting AndAlso Not String.IsNullOrWhiteSpace(loadErrorMessage) Then
            Throw New InvalidDataException(loadErrorMessage)
        End If
        ' The old uids are checked first, so the later removal can only delete lines that exist
        ' and belong to no other axis.
        If hasExisting Then ValidateOwnedLines(root, bridgeAxis, New List(Of BridgeConeParameters) From {oldValue})

        ' Every new line gets this text as its description. HasLegacyUnownedLines(root, bridge)
        ' rebuilds the same text to find lines: a bridge named "M1" gives "Конус — M1", and a
        ' blank name gives the default text.
        Dim description As String = "Конус мостового сооружения"
        Dim bridge As Bridges = bridgeAxis.getBridge()

        If bridge IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(bridge.NameBridge) Then
            description = "Конус — " & bridge.NameBridge
        End If

        Dim structureLines As New List(Of StructureLine)
        Dim layer As Topomatic.Dwg.DwgLayer = BridgeConeStructureLineLayer.Ensure(root.Drawing)
        ' EndUpdate sits in Finally, so it runs even when line creation or saving throws.
        root.Surface.BeginUpdate("Создание конусов мостового сооружения")
        Try

            For Each polyline As DwgPolyline3D In polylines
                Dim structureLine As StructureLine = StructuresLines.RequireStructureLineByPolyline3d(root.Surface,
                                                                                               polyline,
                                                                                               0,
                                                                                               description,
                                                                                               0)

                ' A uid of zero or less counts as a failure, because the saved uid list is the
                ' only link from a record to its lines.
                If structureLine Is Nothing OrElse structureLine.Uid <= 0 Then
                    Throw New InvalidOperationException("Не удалось создать структурную линию конуса.")
                End If
                structureLine.Layer = layer.ObjectID
                structureLines.Add(structureLine)

            Next

            ' Old lines are removed only after every new line has been created, so an exception
            ' during creation skips both this removal and the save below.
            If hasExisting Then
                RemoveOwnedLines(root.Surface,
                                 oldValue.StructureLineUids)
            End If

            ' The record is saved from a clone, so the caller's value receives the new uids only
            ' after Save has returned. ToList gives the caller its own list rather than the saved
            ' one.
            Dim savedValue As BridgeConeParameters =
                BridgeConeParametersStore.Clone(value)
            savedValue.StructureLineUids =
                structureLines.Select(Function(line As StructureLine) line.Uid).ToList()
            BridgeConeParametersStore.Save(bridgeAxis.DWGEntity,
                                           savedValue)
            value.StructureLineUids = savedValue.StructureLineUids.ToList()
            root.Surface.Invalidate()
        Finally
            root.Surface.EndUpdate()
        End Try

        ' Not reached when an exception escapes, so a failed publish does not mark the model as
        ' modified.
        root.Modified = True

    End Sub

    ''' <summary>
    ''' Unlike Preflight, a missing surface or axis throws here. Records are validated before the
    ''' update begins, so a bad uid stops the removal before any line is touched.
    ''' </summary>
    Friend Shared Sub Remove(ByVal root As MirobexBridgesModel,
                             ByVal bridgeAxis As StructureElement)
        If root Is Nothing OrElse
           root.Surface Is Nothing Then
            Throw New InvalidOperationException("Поверхность модели мостов недоступна.")
        End If

        If bridgeAxis Is Nothing OrElse
           bridgeAxis.DWGEntity Is Nothing Then
            Throw New InvalidOperationException("Ось сооружения не найдена.")
        End If

        Dim records As List(Of BridgeConeParameters) = LoadRecords(bridgeAxis.DWGEntity)
        If records.Count = 0 Then Exit Sub

        ValidateOwnedLines(root, bridgeAxis, records)

        Dim uids As Integer() =
            records.SelectMany(Function(value As BridgeConeParameters) value.StructureLineUids) _
                   .Distinct() _
                   .ToArray()

        root.Surface.BeginUpdate("Удаление конусов мостового сооружения")
        Try
            RemoveOwnedLines(root.Surface,
                             uids)
            ' The records are cleared in the same update as the lines, after the lines are gone.
            BridgeConeParametersStore.RemoveAll(bridgeAxis.DWGEntity)
            root.Surface.Invalidate()
        Finally
            root.Surface.EndUpdate()
        End Try

        root.Modified = True

    End Sub

    ''' <summary>
    ''' Returns True for any line whose description starts with "Конус", ignoring case. Records are
    ''' not consulted, so lines owned by current records also match.
    ''' </summary>
    Friend Shared Function HasLegacyUnownedLines(ByVal root As MirobexBridgesModel) As Boolean
        If root Is Nothing OrElse
           root.Surface Is Nothing Then Return False

        Return root.Surface.StructureLines.Any(
            Function(line As StructureLine)
                Return line IsNot Nothing AndAlso
                       Not String.IsNullOrWhiteSpace(line.Description) AndAlso
                       line.Description.StartsWith("Конус", StringComparison.CurrentCultureIgnoreCase)
            End Function)

    End Function

    ''' <summary>
    ''' Matches lines whose description equals exactly the text Publish writes for this bridge,
    ''' using a culture-sensitive, case-sensitive comparison.
    ''' </summary>
    Friend Shared Function HasLegacyUnownedLines(ByVal root As MirobexBridgesModel,
                                                 ByVal bridge As Bridges) As Boolean
        If root Is Nothing OrElse
           root.Surface Is Nothing OrElse
           bridge Is Nothing Then Return False

        Dim description As String =
            If(String.IsNullOrWhiteSpace(bridge.NameBridge),
               "Конус мостового сооружения",
               "Конус — " & bridge.NameBridge)

        Return root.Surface.StructureLines.Any(
            Function(line As StructureLine)
                Return line IsNot Nothing AndAlso
                       String.Equals(line.Description,
                                     description,
                                     StringComparison.CurrentCulture)
            End Function)

    End Function

    ''' <summary>
    ''' Returns zero, one or two records, one for each cone class that has data. A class with no
    ''' record and no error message is skipped, and an error message throws.
    ''' </summary>
    Private Shared Function LoadRecords(ByVal axisEntity As DwgEntity) As List(Of BridgeConeParameters)
        Dim records As New List(Of BridgeConeParameters)
        For Each classStructure As StructureElement.classStructure In
            {StructureElement.classStructure.ConeFirstPillars,
             StructureElement.classStructure.ConeLastPillars}
            Dim value As BridgeConeParameters = Nothing
            Dim errorMessage As String = Nothing

            If BridgeConeParametersStore.TryLoad(axisEntity,
                                                 classStructure,
                                                 value,
                                                 errorMessage) Then
                records.Add(value)
            ElseIf Not String.IsNullOrWhiteSpace(errorMessage) Then
                Throw New InvalidDataException(errorMessage)
            End If

        Next

        ' Groups all uids across the records, including repeats within one record. For example,
        ' [5, 7] and [7, 9] yield 7 and throw. FirstOrDefault gives 0 when there is no repeat,
        ' which is why only a positive result counts.
        Dim duplicatedUid As Integer =
            records.SelectMany(Function(value As BridgeConeParameters) value.StructureLineUids) _
                   .GroupBy(Function(uid As Integer) uid) _
                   .Where(Function(group) group.Count() > 1) _
                   .Select(Function(group) group.Key) _
                   .FirstOrDefault()
        If duplicatedUid > 0 Then
            Throw New InvalidDataException("Одна структурная линия назначена нескольким конусам.")
        End If
        Return records

    End Function

    ''' <summary>
    ''' Applies three checks in order: each record lists at least one uid, each uid exists on the
    ''' surface, and no other bridge axis in the active space references any of them.
    ''' </summary>
    Private Shared Sub ValidateOwnedLines(ByVal root As MirobexBridgesModel,
                                          ByVal bridgeAxis As StructureElement,
                                          ByVal records As IEnumerable(Of BridgeConeParameters))
        Dim parameters As List(Of BridgeConeParameters) = records.ToList()
        If parameters.Any(Function(item As BridgeConeParameters)
                              Return item.StructureLineUids Is Nothing OrElse
                                     item.StructureLineUids.Count = 0
                          End Function) Then
            Throw New InvalidDataException(
                "В параметрах конусов не сохранены структурные линии. " &
                "Пересоздайте конусы один раз.")
        End If

        Dim ownedUids As New HashSet(Of Integer)(
            parameters.SelectMany(Function(value As BridgeConeParameters) value.StructureLineUids))
        Dim existingUids As New HashSet(Of Integer)(
            root.Surface.StructureLines.Select(Function(line As StructureLine) line.Uid))
        For Each uid As Integer In ownedUids
            If Not existingUids.Contains(uid) Then
                Throw New InvalidDataException(
                    "Сохраненная структурная линия конуса не найдена: " &
                    uid.ToString() &
                    ".")
            End If
        Next
        ' The ownership check scans every entity in the active space, so its cost grows with the
        ' size of the drawing.
        For Each entity As DwgEntity In root.Drawing.ActiveSpace.Entities

            ' The axis being checked is skipped by reference, so its own records never count as a
            ' conflict.
            If ReferenceEquals(entity, bridgeAxis.DWGEntity) Then Continue For

            ' A fresh descriptor for each entity, so nothing read from a previous entity carries
            ' over.
            Dim descriptor As New StructureElement()

            If Not FuncXRecords.getXRecords(entity,
                                            descriptor,
                                            StructureElement.tableXRecords.PROJECT_STRUCTURES) Then
                Continue For

            End If

            If descriptor.Name <> StructureElement.typeObject.axisBridge Then
                Continue For

            End If

            ' LoadRecords on another axis can throw for that axis's own corrupt or duplicated
            ' data, which also stops the operation on this axis.
            For Each otherValue As BridgeConeParameters In LoadRecords(entity)
                If otherValue.StructureLineUids.Any(Function(uid As Integer) ownedUids.Contains(uid)) Then Throw New InvalidDataException(
                    "Структурная линия конуса принадлежит другому сооружению.")

            Next

        Next

    End Sub

    ''' <summary>
    ''' Deletes the lines whose uid is in the set, then hands the point indexes those lines used to
    ''' RemoveUnusedSurfacePoints.
    ''' </summary>
    Private Shared Sub RemoveOwnedLines(ByVal surface As Topomatic.Sfc.Surface,
                                        ByVal uids As IEnumerable(Of Integer))
        Dim ownedUids As New HashSet(Of Integer)(uids)
        Dim pointIndexes As New HashSet(Of Integer)
        ' Walks backwards so RemoveAt(i) shifts only entries already visited. With 5 lines,
        ' removing index 3 leaves indexes 0 to 2 unchanged.
        For i As Integer = surface.StructureLines.Count - 1 To 0 Step -1
            Dim structureLine As StructureLine = surface.StructureLines(i)

            If Not ownedUids.Contains(structureLine.Uid) Then
                Continue For

            End If

            ' Point indexes are collected before the line is removed, while it can still be read.
            For pointIndex As Integer = 0 To structureLine.Count - 1
                pointIndexes.Add(structureLine(pointIndex).Index)
            Next

            surface.StructureLines.RemoveAt(i)

        Next

        ' Runs after every owned line is gone, so the removed lines no longer count as users of
        ' their points.
        RemoveUnusedSurfacePoints(surface,
                                  pointIndexes)

    End Sub

    ''' <summary>
    ''' A candidate point is kept if any triangle vertex or any remaining structure line uses it.
    ''' For example, with candidates {4, 9} and a triangle on point 4, only point 9 is removed.
    ''' </summary>
    Private Shared Sub RemoveUnusedSurfacePoints(ByVal surface As Topomatic.Sfc.Surface,
                                                 ByVal candidates As IEnumerable(Of Integer))
        If surface Is Nothing OrElse candidates Is Nothing Then Exit Sub
        Dim usedIndexes As New HashSet(Of Integer)
        For triangleIndex As Integer = 0 To surface.Triangles.Count - 1
            Dim triangle As SurfaceTriangle = surface.Triangles(triangleIndex)

            usedIndexes.Add(triangle.A)
            usedIndexes.Add(triangle.B)
            usedIndexes.Add(triangle.C)

        Next

        For Each structureLine As Topomatic.Sfc.StructureLine In surface.StructureLines
            For pointIndex As Integer = 0 To structureLine.Count - 1
                usedIndexes.Add(structureLine(pointIndex).Index)

            Next

        Next
        ' Duplicate candidates are collapsed, and indexes outside 0 to Points.Count-1 are dropped.
        Dim unusedIndexes As Integer() =
            candidates.Distinct() _
                      .Where(Function(index As Integer)
                                 Return index >= 0 AndAlso
                                        index < surface.Points.Count AndAlso
                                        Not usedIndexes.Contains(index)
                             End Function) _
                      .ToArray()
        If unusedIndexes.Length = 0 Then Exit Sub
        Dim editor As New Topomatic.Sfc.PointEditor(surface)

        For Each index As Integer In unusedIndexes
            editor.Remove(index)
            ' An index still inside the point list must report IsRemoved after Remove, or the
            ' operation throws. An index past the end is not checked.
            If index < surface.Points.Count Then
                If Not surface.Points(index).IsRemoved Then
                    Throw New InvalidOperationException(
                        "Не удалось удалить неиспользуемую точку конуса.")
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Finds the nozzle and the left and right wing elements for the cone's pillar number, and
    ''' throws if any of the three is missing or invalid.
    ''' </summary>
    Private Shared Function Calculate(ByVal root As MirobexBridgesModel,
                                      ByVal bridgeAxis As StructureElement,
                                      ByVal alignment As Alignment,
                                      ByVal objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                                      ByVal value As BridgeConeParameters) As List(Of DwgPolyline3D)
        Dim pillarNumber As Integer = value.Cone.NumberPillar
        Dim nozzleNumber As StructureElement =
            StructureElement.isValidateDataStructure(NozzlePillar.getAxis(objects,
                                                                          pillarNumber,
                                                                          0))
        Dim leftHand As StructureElement =
            StructureElement.isValidateDataStructure(HandPillar.getHandPillar(objects,
                                                                              pillarNumber,
                                                                              Pillar.SidePillarElement.Left,
                                                                              0))
        Dim rightHand As StructureElement =
            StructureElement.isValidateDataStructure(HandPillar.getHandPillar(objects,
                                                                              pillarNumber,
                                                                              Pillar.SidePillarElement.Right,
                                                                              0))
        If nozzleNumber Is Nothing OrElse
           leftHand Is Nothing OrElse
           rightHand Is Nothing Then Throw New InvalidOperationException("Для конусов опоры №" &
                pillarNumber.ToString() &
                " не найдены насадка и откосные крылья.")

        Dim projectSurface As Topomatic.Sfc.Surface = Nothing

        ' Picks the project surface in this order: the alignment surface of the bridge's alignment
        ' when UseAlignmentSurface is set, otherwise a named surface reference, otherwise none.
        ' With none, Nothing is passed to the line calculation.
        If value.UseAlignmentSurface Then
            Dim bridge As Bridges = bridgeAxis.getBridge()
            If bridge Is Nothing Then
                Throw New InvalidOperationException(
                    "Не удалось прочитать параметры сооружения для конусов.")
            End If

            projectSurface = FuncAlignment.getSurfaceToAlignment(bridge.AlignmentName)
            If projectSurface Is Nothing Then
                Throw New InvalidOperationException(
                    "Продольный профиль трассы для конусов не найден.")
            End If

        ElseIf Not String.IsNullOrWhiteSpace(value.ProjectSurfaceReference) Then
            projectSurface = FuncSurface.requireSurface(root.Arrangement,
                                                        value.ProjectSurfaceReference,
                                                        "Проектная поверхность конусов")

        End If

        Dim resultPolylines As List(Of DwgPolyline3D) = value.Cone.calulateFirstLine(nozzleNumber.getNozzlePillar(),
                                                             leftHand.getHandPillar(),
                                                             rightHand.getHandPillar(),
                                                             value.ArcSegmentCount,
                                                             projectSurface,
                                                             Nothing)
        ' Fewer than two polylines is treated as a failed calculation, the same minimum Publish
        ' requires.
        If resultPolylines Is Nothing OrElse resultPolylines.Count < 2 Then
            Throw New InvalidOperationException(
                "Не удалось пересчитать линии конусов опоры №" & pillarNumber.ToString() & ".")
        End If

        Return resultPolylines
    End Function

End Class
