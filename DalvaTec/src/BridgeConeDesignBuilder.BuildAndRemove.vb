' Builds, rebuilds and removes the cone-designer output for one bridge axis: drawing entities
' tagged with project-structure XRecords, structure lines on the surface, and a parameter payload
' on the axis entity that records which element IDs and line UIDs it owns. RebuildExisting,
' Preflight and Remove first load that payload. A load that fails with a reason aborts, while one
' that fails without a reason means there is no design payload, and control falls back to the
' legacy cone store and BridgeConeRebuilder. Preflight checks that drawing elements, saved
' ownership and surface lines agree before anything changes. ValidateForeignOwnership rejects line
' UIDs that another bridge axis also claims. Build adds new content before deleting old content
' and writes the payload last.
Imports System.IO
Imports System.Security.Cryptography
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities
Imports Topomatic.Sfc

Partial Public NotInheritable Class BridgeConeDesignBuilder

    ''' <summary>
    ''' Produces the parameters a build actually uses: the Clone result of source, with each enabled
    ''' cone's SupportNumber resolved from the bridge ends and, for support-contour crests, its
    ''' boundary dimensions measured from the support objects. Disabled cones are skipped untouched,
    ''' and the whole set is validated only after every cone has been resolved.
    ''' </summary>
    Private Shared Function PrepareCurrentParameters(
            bridge As Bridges,
            objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
            source As BridgeConeDesignParameters) As BridgeConeDesignParameters
        ' The support numbers and boundaries written below go onto the Clone result rather than
        ' onto source, and a Nothing result is reported against source.
        Dim parameters = BridgeConeDesignParameters.Clone(source)

        If parameters Is Nothing Then
            Throw New ArgumentNullException(NameOf(source))
        End If

        If parameters.Cones Is Nothing Then
            Throw New InvalidDataException("Список крайних конусов отсутствует.")
        End If

        ' A Nothing entry is rejected even when the other cones are valid, because each cone is
        ' dereferenced below.
        For Each cone In parameters.Cones
            If cone Is Nothing Then
                Throw New InvalidDataException("Параметры крайнего конуса отсутствуют.")
            End If

            If Not cone.Enabled Then
                Continue For
            End If

            cone.SupportNumber = ResolveTerminalSupportNumber(objects, bridge, cone.EndPosition)

            ' SupportNumber has already been set at this point, so standard-geometry cones and
            ' non-contour cones that leave here still carry their terminal support.
            If BridgeConeDesignGeometry.UsesStandardGeometry(cone) Then
                Continue For
            End If

            If cone.CrestMode <> BridgeConeDesignCrestMode.SupportContour Then
                Continue For
            End If

            Dim frame = ResolveFrame(objects, cone.SupportNumber, cone.EndPosition)
            Dim boundary As BridgeConeDesignCrestBoundary

            ' With a nasadka connection, the crest's first and last corners come from the
            ' attachment's TopLeft and TopRight, while its middle corners keep the support wing
            ' top's FarLeft and FarRight.
            If cone.NasadkaConnection IsNot Nothing AndAlso cone.NasadkaConnection.Enabled Then
                boundary = ResolveSupportWingTopBoundary(objects, cone.SupportNumber, frame)

                Dim attachment = ResolveNasadkaAttachment(objects, cone.SupportNumber, frame)
                boundary = New BridgeConeDesignCrestBoundary(
                    attachment.TopLeft,
                    boundary.FarLeft,
                    boundary.FarRight,
                    attachment.TopRight)
            Else
                ' Otherwise the crest boundary is chosen from the support according to
                ' CrestElevationMode.
                boundary = ResolveSelectedCrestBoundary(
                    objects,
                    cone.SupportNumber,
                    frame,
                    cone.CrestElevationMode)
            End If

            ApplyBoundaryDimensions(cone, boundary)
        Next

        BridgeConeDesignGeometry.ValidateParameters(parameters)
        Return parameters
    End Function

    ''' <summary>
    ''' Replaces one bridge's cone-designer output with geometry computed from parameters.
    ''' replaceLegacyV1 must be True when the axis still carries legacy cone parameters, or the call
    ''' refuses. Preflight, the legacy preflight and the legacy ownership check all run before the
    ''' first change to the drawing or surface.
    ''' </summary>
    Friend Shared Sub Build(
            root As MirobexBridgesModel,
            bridgeAxis As StructureElement,
            bridge As Bridges,
            objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
            parameters As BridgeConeDesignParameters,
            Optional replaceLegacyV1 As Boolean = False)
        If root Is Nothing OrElse root.Drawing Is Nothing OrElse root.Surface Is Nothing Then
            Throw New ArgumentNullException(NameOf(root))
        End If

        If bridgeAxis Is Nothing OrElse bridgeAxis.DWGEntity Is Nothing Then
            Throw New ArgumentNullException(NameOf(bridgeAxis))
        End If

        If BridgeConeParametersStore.HasAny(bridgeAxis.DWGEntity) AndAlso
           Not replaceLegacyV1 Then
            Throw New InvalidOperationException("Подтвердите замену ранее созданных конусов.")
        End If

        Preflight(root, bridgeAxis, objects)
        ' When replacing, the legacy rebuilder must also accept the current state, and the legacy
        ' line UIDs must not belong to another axis, since the legacy cones are removed at the
        ' end.
        If replaceLegacyV1 Then BridgeConeRebuilder.Preflight(root, bridgeAxis)
        If replaceLegacyV1 Then
            ValidateForeignOwnership(root, bridgeAxis, LoadLegacyOwnedLineUids(bridgeAxis.DWGEntity))
        End If

        Dim currentParameters = PrepareCurrentParameters(bridge, objects, parameters)
        Dim geometries = CalculateCurrent(
            root,
            objects,
            currentParameters,
            bridgeAxis.IdStructure)
        Dim staged As New List(Of StagedElement)()
        Dim breaklines As New List(Of DwgPolyline3D)()
        ' Layers are only ensured when there is something to build, so an empty cone set adds no
        ' layers. With zero geometries the staging loop does not run and breaklines stays empty,
        ' so the Nothing lineLayer is never dereferenced below.
        Dim planLayer As DwgLayer = If(
            geometries.Count = 0,
            Nothing,
            EnsurePlanLayer(root.Drawing))
        Dim lineLayer As DwgLayer = If(
            geometries.Count = 0,
            Nothing,
            BridgeConeStructureLineLayer.Ensure(root.Drawing))
        ' One fingerprint over the whole geometry set is shared by every staged element, unlike
        ' the single-geometry StageGeometry overload.
        Dim fingerprint = CalculateFingerprint(geometries)

        For Each geometry In geometries
            StageGeometry(
                bridgeAxis.IdStructure,
                geometry,
                fingerprint,
                planLayer,
                staged,
                breaklines)
        Next

        ' Old elements are taken from objects, which the adds below do not update, so the newly
        ' added entities are not in this list and survive the removal pass.
        Dim existing = CollectExisting(objects)
        Dim newEntities As New List(Of DwgEntity)()
        ' Each staged entity is added to the active space, then tagged with its element data. A
        ' failed XRecord write aborts before any old element or line is removed.
        For Each item In staged
            root.Drawing.ActiveSpace.Add(item.Data.DWGEntity)
            newEntities.Add(item.Data.DWGEntity)

            If Not FuncXRecords.setXRecords(item.Data.DWGEntity,
                                            StructureElement.tableXRecords.PROJECT_STRUCTURES,
                                            item.Data,
                                            "") Then
                Throw New InvalidOperationException(
                    "Не удалось записать данные элемента: " & item.Data.Description)
            End If

            item.Data.DWGEntity.Color = New Topomatic.Cad.Foundation.CadColor(item.ColorIndex)
        Next

        Dim positionLines As New List(Of StructureLine)()
        ' Line creation and removal share one surface update. EndUpdate sits in Finally so the
        ' update is closed even when creating a line throws.
        CType(root.Surface, Topomatic.FoundationClasses.UndoObject).BeginUpdate("Построение структурных линий конструктора конусов")
        Try
            For Each polyline In breaklines
                Dim line = StructuresLines.RequireStructureLineByPolyline3d(
                    root.Surface,
                    polyline,
                    0,
                    "Конус · конструктор",
                    0)
                ' A missing line or a non-positive Uid counts as failure, because the Uid is what
                ' the payload stores to find the line later.
                If line Is Nothing OrElse line.Uid <= 0 Then
                    Throw New InvalidOperationException(
                        "Не удалось создать структурную линию конструктора конусов.")
                End If

                line.Layer = lineLayer.ObjectID
                positionLines.Add(line)
            Next

            ' Old lines are removed only after every new line exists.
            ' currentParameters.StructureLineUids still holds the incoming UIDs here (on a
            ' rebuild, those saved by the previous build), since it is overwritten only further
            ' down.
            RemoveOwnedLines(root.Surface, currentParameters.StructureLineUids)
            root.Surface.Invalidate()
        Finally
            CType(root.Surface, Topomatic.FoundationClasses.UndoObject).EndUpdate()
        End Try

        ' Previous elements are removed after the new ones are in place. Items that are Nothing,
        ' or are already gone from the active space, are skipped.
        For Each item In existing
            If item IsNot Nothing AndAlso
               item.DWGEntity IsNot Nothing AndAlso
               root.Drawing.ActiveSpace.Entities.Contains(item.DWGEntity) Then
                DirectCast(root.Drawing.ActiveSpace.Entities, DwgCollection(Of DwgEntity)).Remove(item.DWGEntity)
            End If
        Next

        ' Legacy cones are removed last, and only if legacy parameters are still present on the
        ' axis.
        If replaceLegacyV1 AndAlso
           BridgeConeParametersStore.HasAny(bridgeAxis.DWGEntity) Then
            BridgeConeRebuilder.Remove(root, bridgeAxis)
        End If

        ' The payload now records exactly what this build created: the new line UIDs and the
        ' distinct staged element IDs, compared ordinally as Preflight does. It is saved last, so
        ' a failure earlier leaves the previous payload in place.
        currentParameters.StructureLineUids =
            positionLines.Select(Function(line) line.Uid).ToList()
        currentParameters.OwnedElementIds =
            staged.Select(Function(item) item.Data.IdElement).Distinct(
                StringComparer.Ordinal).ToList()

        BridgeConeDesignParametersStore.SaveToAxis(
            bridgeAxis.DWGEntity,
            currentParameters)
        root.Modified = True
    End Sub

    ''' <summary>
    ''' Re-runs whichever builder last wrote to this axis. Without a design payload, meaning the
    ''' load failed with no reason, the legacy rebuilder runs after its line UIDs pass the
    ''' foreign-ownership check. With a payload, Build runs with the saved parameters and
    ''' replaceLegacyV1 left False.
    ''' </summary>
    Friend Shared Sub RebuildExisting(
            root As MirobexBridgesModel,
            bridgeAxis As StructureElement,
            bridge As Bridges,
            objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)))
        Dim parameters As BridgeConeDesignParameters = Nothing
        Dim reason As String = Nothing

        If Not BridgeConeDesignParametersStore.TryLoadFromAxis(
                bridgeAxis.DWGEntity,
                parameters,
                reason) Then
            If Not String.IsNullOrWhiteSpace(reason) Then
                Throw New InvalidDataException(reason)
            End If

            ValidateForeignOwnership(
                root,
                bridgeAxis,
                LoadLegacyOwnedLineUids(bridgeAxis.DWGEntity))
            BridgeConeRebuilder.RebuildExisting(
                root,
                bridgeAxis,
                Nothing,
                objects)
            Return
        End If

        ' A design payload and legacy parameters on the same axis are treated as inconsistent.
        ' Otherwise Build below would stop with the replacement-confirmation error.
        If BridgeConeParametersStore.HasAny(bridgeAxis.DWGEntity) Then
            Throw New InvalidDataException(
                "У сооружения одновременно найдены несовместимые наборы параметров конусов.")
        End If

        Build(root, bridgeAxis, bridge, objects, parameters)
    End Sub

    ''' <summary>
    ''' Checks that the saved design state still matches the drawing before anything is changed.
    ''' Without a payload, design elements found in objects are rejected as unowned, unless
    ''' allowMissingPayload lets them pass.
    ''' </summary>
    Friend Shared Sub Preflight(
            root As MirobexBridgesModel,
            bridgeAxis As StructureElement,
            objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
            Optional allowMissingPayload As Boolean = False)
        Dim parameters As BridgeConeDesignParameters = Nothing
        Dim reason As String = Nothing
        If Not BridgeConeDesignParametersStore.TryLoadFromAxis(
                bridgeAxis.DWGEntity,
                parameters,
                reason) Then
            If Not String.IsNullOrWhiteSpace(reason) Then
                Throw New InvalidDataException(reason)
            End If

            If Not allowMissingPayload AndAlso
               CollectExisting(objects).Count > 0 Then
                Throw New InvalidDataException(
                    "Элементы конструктора конусов найдены без сохранённых параметров.")
            End If

            ValidateForeignOwnership(
                root,
                bridgeAxis,
                LoadLegacyOwnedLineUids(bridgeAxis.DWGEntity))
            Return
        End If

        Dim existing = CollectExisting(objects)
        ' Ownership is tracked by element ID alone, compared ordinally, so two elements sharing
        ' one IdElement could not be told apart and are rejected.
        Dim duplicateIds = existing.
            GroupBy(Function(item) item.IdElement, StringComparer.Ordinal).
            Where(Function(group) group.Count() > 1)
        If duplicateIds.Any() Then
            Throw New InvalidDataException(
                "Идентификатор элемента конструктора конусов назначен нескольким объектам.")
        End If

        Dim existingIds = New HashSet(Of String)(
            existing.Select(Function(item) item.IdElement),
            StringComparer.Ordinal)
        Dim ownedIds = New HashSet(Of String)(
            parameters.OwnedElementIds,
            StringComparer.Ordinal)
        ' The IDs found in the drawing must equal the saved OwnedElementIds exactly. An extra
        ' element fails as much as a missing one: saved {A, B} against found {A, B, C} differ, so
        ' the call throws.
        If Not existingIds.SetEquals(ownedIds) Then
            Throw New InvalidDataException(
                "Набор элементов конструктора конусов не совпадает с сохранённым владением.")
        End If

        ' Every saved line UID must still exist on the surface. Surface lines that are not in the
        ' payload are not checked here.
        Dim currentUids = New HashSet(Of Integer)(
            root.Surface.StructureLines.Select(Function(line) line.Uid))
        If parameters.StructureLineUids.Any(
           Function(uid) Not currentUids.Contains(uid)) Then
            Throw New InvalidDataException(
                "Не найдена сохранённая структурная линия конструктора конусов.")
        End If

        ValidateForeignOwnership(
            root,
            bridgeAxis,
            parameters.StructureLineUids)
    End Sub

    ''' <summary>
    ''' Throws when any requested line UID is also recorded by another bridge axis, either in its
    ''' design payload or in one of the two legacy cone payloads. An empty request returns without
    ''' scanning. A payload on another axis that fails to load with a reason also stops the
    ''' operation.
    ''' </summary>
    Private Shared Sub ValidateForeignOwnership(
            root As MirobexBridgesModel,
            bridgeAxis As StructureElement,
            requestedUids As IEnumerable(Of Integer))
        Dim requested = New HashSet(Of Integer)(requestedUids)
        If requested.Count = 0 Then
            Return
        End If

        For Each entity In root.Drawing.ActiveSpace.Entities
            ' The axis being worked on is skipped, since it is expected to own the requested UIDs.
            If ReferenceEquals(entity, bridgeAxis.DWGEntity) Then
                Continue For
            End If

            Dim owner As New StructureElement()
            ' Only entities whose project-structure XRecord reads as a bridge axis are inspected;
            ' everything else is passed over.
            If Not FuncXRecords.getXRecords(
                    entity,
                    owner,
                    StructureElement.tableXRecords.PROJECT_STRUCTURES) OrElse
               owner.Name <> StructureElement.typeObject.axisBridge Then
                Continue For
            End If

            Dim designParameters As BridgeConeDesignParameters = Nothing
            Dim designReason As String = Nothing
            If BridgeConeDesignParametersStore.TryLoadFromAxis(
                    entity,
                    designParameters,
                    designReason) Then
                If designParameters.StructureLineUids.Any(AddressOf requested.Contains) Then
                    Throw New InvalidDataException(
                        "Структурная линия конструктора конусов принадлежит другому сооружению.")
                End If
            ElseIf Not String.IsNullOrWhiteSpace(designReason) Then
                Throw New InvalidDataException(designReason)
            End If

            For Each classStructure In {
                StructureElement.classStructure.ConeFirstPillars,
                StructureElement.classStructure.ConeLastPillars}
                Dim parameters As BridgeConeParameters = Nothing
                Dim reason As String = Nothing
                If BridgeConeParametersStore.TryLoad(
                        entity,
                        classStructure,
                        parameters,
                        reason) Then
                    If parameters.StructureLineUids.Any(AddressOf requested.Contains) Then
                        Throw New InvalidDataException(
                            "Структурная линия конуса принадлежит другому сооружению.")
                    End If
                ElseIf Not String.IsNullOrWhiteSpace(reason) Then
                    Throw New InvalidDataException(reason)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Gathers the line UIDs from both legacy cone classes on the axis. A class with no payload
    ''' adds nothing, and an unreadable one throws. The list may hold repeats, which
    ''' ValidateForeignOwnership collapses into a set.
    ''' </summary>
    Private Shared Function LoadLegacyOwnedLineUids(axisEntity As DwgEntity) As IEnumerable(Of Integer)
        Dim uids As New List(Of Integer)()
        For Each classStructure In {
            StructureElement.classStructure.ConeFirstPillars,
            StructureElement.classStructure.ConeLastPillars}
            Dim parameters As BridgeConeParameters = Nothing
            Dim reason As String = Nothing
            If BridgeConeParametersStore.TryLoad(
                    axisEntity,
                    classStructure,
                    parameters,
                    reason) Then
                uids.AddRange(parameters.StructureLineUids)
            ElseIf Not String.IsNullOrWhiteSpace(reason) Then
                Throw New InvalidDataException(reason)
            End If
        Next

        Return uids
    End Function

    ''' <summary>
    ''' Deletes the design's structure lines, then its payload on the axis. The drawing elements are
    ''' not touched in this method. Without a design payload, only the legacy ownership check runs
    ''' and nothing is deleted.
    ''' </summary>
    Friend Shared Sub Remove(
            root As MirobexBridgesModel,
            bridgeAxis As StructureElement,
            objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)))
        Dim parameters As BridgeConeDesignParameters = Nothing
        Dim reason As String = Nothing
        If Not BridgeConeDesignParametersStore.TryLoadFromAxis(
                bridgeAxis.DWGEntity,
                parameters,
                reason) Then
            If Not String.IsNullOrWhiteSpace(reason) Then
                Throw New InvalidDataException(reason)
            End If

            ValidateForeignOwnership(
                root,
                bridgeAxis,
                LoadLegacyOwnedLineUids(bridgeAxis.DWGEntity))
            Return
        End If

        Preflight(root, bridgeAxis, objects)
        CType(root.Surface, Topomatic.FoundationClasses.UndoObject).BeginUpdate("Удаление структурных линий конструктора конусов")
        Try
            RemoveOwnedLines(root.Surface, parameters.StructureLineUids)
            root.Surface.Invalidate()
        Finally
            CType(root.Surface, Topomatic.FoundationClasses.UndoObject).EndUpdate()
        End Try

        ' The payload is removed only after the lines. If line removal throws, the payload that
        ' identifies those lines stays on the axis.
        BridgeConeDesignParametersStore.RemoveFromAxis(bridgeAxis.DWGEntity)
    End Sub

    ''' <summary>
    ''' Returns a new list of every element whose type is in ConeDesignTypes. A Nothing dictionary,
    ''' or a Nothing list under a type, contributes no entries, so callers always get a list to
    ''' count or scan.
    ''' </summary>
    Friend Shared Function CollectExisting(
            objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement))) _
        As List(Of StructureElement)
        Dim result As New List(Of StructureElement)()
        If objects Is Nothing Then
            Return result
        End If

        For Each type In ConeDesignTypes
            Dim collection As List(Of StructureElement) = Nothing
            If objects.TryGetValue(type, collection) AndAlso collection IsNot Nothing Then
                result.AddRange(collection)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Stages a single geometry. Its fingerprint is computed from a one-element array holding only
    ''' that geometry, rather than the set-wide fingerprint that Build computes.
    ''' </summary>
    Private Shared Sub StageGeometry(
            bridgeId As String,
            geometry As BridgeConeWorldGeometry,
            planLayer As DwgLayer,
            staged As List(Of StagedElement),
            breaklines As List(Of DwgPolyline3D))
        StageGeometry(
            bridgeId,
            geometry,
            CalculateFingerprint(New BridgeConeWorldGeometry() {geometry}),
            planLayer,
            staged,
            breaklines)
    End Sub

End Class
