' Builds a bridge deck as one patch of the bridge model's own surface, together with its drawing
' entities, and can also copy that patch out or remove it. Build checks its inputs first. It then
' computes every station, section, grid and plan entity into a DeckBuildData before it touches the
' model. Next it snapshots the surface points, triangles, structure line nodes, style and the old
' generated entities. It publishes the new patch, retires the old patch's triangles and saves the
' parameters to the axis, and on any exception it puts every snapshot back and rethrows. Patch
' ownership is tracked by a registration keyed by bridge id in the surface's situation drawing,
' which ResolveSurface, Build and Remove all consult.
Imports Topomatic.Acax.Export
Imports Topomatic.Alg
Imports Topomatic.Alg.Prf
Imports Topomatic.Alg.Layers.Base
Imports Topomatic.Arrangements
Imports Topomatic.Cad.Foundation
Imports Topomatic.Controls
Imports Topomatic.Dwg.Entities
Imports Topomatic.Dwg.Smt
Imports Topomatic.Sfc
Imports Surfaces = Topomatic.Sfc

''' <summary>
''' Собирает мостовое полотно в собственную поверхность и чертежные сущности моста.
''' </summary>
Partial Public NotInheritable Class BridgeDeckBuilder

#Region "Параметры заполнения поверхности и слоев"

    ''' <summary>
    ''' A reference is this prefix plus the trimmed bridge id, so " B1 " becomes
    ''' "INFRA_BRIDGE_DECK_V1:B1". CreateBuildData refuses any such reference as an elevation
    ''' source.
    ''' </summary>
    Public Const SurfaceReferencePrefix As String = "INFRA_BRIDGE_DECK_V1:"
    Private Const PatchMapDictionaryName As String = "INFRA_BRIDGE_DECK_PATCH_MAP_V1"
    ''' <summary>
    ''' GetStations divides the deck range into Ceiling(length / SampleStep) equal intervals, so the
    ''' actual spacing is at most this value and usually a little less.
    ''' </summary>
    Private Const SampleStep As Double = 2.0
    ''' <summary>
    ''' Enforced twice in GetStations: once on length / SampleStep before sampling, and again on the
    ''' full station set after width, validation and profile stations are added.
    ''' </summary>
    Private Const MaximumSampleCount As Integer = 50000
    Private Const MaximumLevelingCandidatePairs As Long = 5000000L
    Private Const MaximumLevelingTriangles As Integer = 250000
    Private Const GeometryTolerance As Double = 0.000001
    Private Const LongitudinalStationMergeTolerance As Double = 0.001
    Private Const ExtensionSectorTolerance As Double = 1.0E-09

#End Region

    ''' <summary>
    ''' Every member is Shared, and the private constructor keeps the class from being instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

#Region "Ссылка на поверхность моста"

    ' Вычисляет значение ссылки мостового полотна на собственную поверхность моста.
    Public Shared Function GetSurfaceReference(ByVal bridgeId As String) As String
        ' A blank id gives an empty string, which IsSurfaceReference rejects, so no reference is
        ' ever made for a missing id.
        If String.IsNullOrWhiteSpace(bridgeId) Then Return String.Empty
        ' The id is trimmed here but GetBridgeId does not trim, so a round trip returns the
        ' trimmed id.
        Return SurfaceReferencePrefix + bridgeId.Trim()
    End Function

    ' Проверяет, является ли строка ссылкой мостового полотна на собственную поверхность.
    Public Shared Function IsSurfaceReference(ByVal value As String) As Boolean
        ' The prefix match is ordinal and case-sensitive; a value that differs only in letter case
        ' is not treated as a deck reference.
        Return Not String.IsNullOrWhiteSpace(value) AndAlso
               value.StartsWith(SurfaceReferencePrefix, StringComparison.Ordinal)
    End Function

    ' Извлекает идентификатор сооружения из ссылки мостового полотна на собственную поверхность.
    Public Shared Function GetBridgeId(ByVal value As String) As String
        If Not IsSurfaceReference(value) Then Return String.Empty
        ' The prefix on its own yields an empty id. Whatever follows the prefix is returned
        ' unchanged.
        Return value.Substring(SurfaceReferencePrefix.Length)
    End Function

    ' Разрешает геометрию участка поверхности по реестру моделируемых сооружений активной модели мостов.
    Public Shared Function ResolveSurface(ByVal ownerModel As ArrangementModel, ByVal bridgeId As String) As Surfaces.Surface
        ' Every missing piece gives Nothing instead of an exception, so callers must treat Nothing
        ' as "no deck surface available".
        If ownerModel Is Nothing OrElse String.IsNullOrWhiteSpace(bridgeId) Then Return Nothing

        Dim runtime As MirobexBridgesModel = BridgeModelRuntime.GetRoot(ownerModel)
        If runtime Is Nothing OrElse runtime.Surface Is Nothing OrElse runtime.Drawing Is Nothing Then
            Return Nothing
        End If

        Dim modelSurface As Surfaces.Surface = runtime.Surface
        If modelSurface.Situation Is Nothing Then Return Nothing

        ' The handle must pass three checks: it is registered for this id, the patch still exists
        ' on the model surface, and ownership is confirmed. If any check fails, nothing is copied.
        Dim patchHandle As Integer = GetRegisteredPatchHandle(modelSurface.Situation, bridgeId)
        If patchHandle <= 0 OrElse Not modelSurface.Patchs.ContainsKey(patchHandle) OrElse
           Not IsPatchOwnedBy(modelSurface.Situation, patchHandle, bridgeId) Then
            Return Nothing
        End If

        ' The result is a new standalone surface with a single patch, so edits to it never reach
        ' the model surface.
        Dim surface As New Surfaces.Surface()
        Dim patch As Surfaces.SurfacePatch = surface.Patchs.Add()
        ' Maps model point indexes to copy indexes, so a vertex shared by several triangles is
        ' copied only once.
        Dim copiedPoints As New Dictionary(Of Integer, Integer)

        For triangleIndex = 0 To modelSurface.Triangles.Count - 1
            Dim sourceTriangle As Surfaces.SurfaceTriangle = modelSurface.Triangles(triangleIndex)
            ' Only live triangles of the registered patch are copied; triangles of other bridges
            ' and removed triangles are skipped.
            If sourceTriangle.IsRemoved OrElse sourceTriangle.Patch <> patchHandle Then Continue For

            Dim pointA As Integer = CopySurfacePoint(modelSurface, surface, sourceTriangle.A, copiedPoints)
            Dim pointB As Integer = CopySurfacePoint(modelSurface, surface, sourceTriangle.B, copiedPoints)
            Dim pointC As Integer = CopySurfacePoint(modelSurface, surface, sourceTriangle.C, copiedPoints)
            ' A triangle with any unusable corner is dropped whole. Corners already copied for it
            ' stay in the copy as points.
            If pointA < 0 OrElse pointB < 0 OrElse pointC < 0 Then Continue For

            surface.Triangles.Add(New Surfaces.SurfaceTriangle() With {
                .A = pointA,
                .B = pointB,
                .C = pointC,
                .Patch = patch.Handle,
                .Flags = sourceTriangle.Flags
            })
        Next

        ' A patch that produced no triangles is reported as Nothing rather than as an empty
        ' surface.
        If surface.Triangles.Count = 0 Then Return Nothing
        BridgeDeckScopedSurfaceRegistry.Mark(surface)
        Return surface
    End Function

    ''' <summary>
    ''' Returns the copy's index for a model point, or -1 when the index is out of range or the
    ''' point is removed. Failures are not cached, so each later lookup checks again. For example,
    ''' triangles (5,9,12) and then (9,12,20) produce copy points 0, 1 and 2, then 3 for model point
    ''' 20.
    ''' </summary>
    Private Shared Function CopySurfacePoint(ByVal source As Surfaces.Surface, ByVal target As Surfaces.Surface,
                                              ByVal sourceIndex As Integer, ByVal pointMap As Dictionary(Of Integer, Integer)) As Integer
        Dim targetIndex As Integer
        If pointMap.TryGetValue(sourceIndex, targetIndex) Then Return targetIndex
        If sourceIndex < 0 OrElse sourceIndex >= source.Points.Count OrElse source.Points(sourceIndex).IsRemoved Then
            Return -1
        End If

        ' The new point goes at the end, so its index is the count taken just before Add.
        targetIndex = target.Points.Count
        target.Points.Add(New Surfaces.SurfacePoint(source.Points(sourceIndex).Vertex))
        pointMap.Add(sourceIndex, targetIndex)
        Return targetIndex
    End Function

#End Region

#Region "Построение мостового полотна"

    ''' <summary>
    ''' Returns True on success and reports every failure as an exception. By the time an exception
    ''' leaves, the surface, entities, patch registration and axis parameters have been rolled back.
    ''' </summary>
    Public Shared Function Build(ByVal root As MirobexBridgesModel, ByVal axisEntity As DwgEntity, ByVal alignment As Alignment,
                                 ByVal parameters As BridgeDeckParameters,
                                 Optional ByVal bridgeObjects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)) = Nothing,
                                 Optional ByVal buildLayers As Boolean = True,
                                 Optional ByVal superstructure As BridgeSuperstructureParameters = Nothing) As Boolean
        If root Is Nothing Then
            Throw New ArgumentNullException(NameOf(root))
        End If
        If axisEntity Is Nothing Then
            Throw New ArgumentNullException(NameOf(axisEntity))
        End If
        If alignment Is Nothing Then
            Throw New ArgumentNullException(NameOf(alignment))
        End If
        BridgeDeckGeometry.ValidateForBuild(parameters)

        Dim [structure] As New StructureElement()
        ' The axis must carry a structure record with a non-blank id, because that id keys the
        ' patch registration and the generated entities.
        If Not FuncXRecords.getXRecords(axisEntity, [structure], StructureElement.tableXRecords.PROJECT_STRUCTURES) OrElse
           String.IsNullOrWhiteSpace([structure].IdStructure) Then
            Throw New InvalidOperationException("Ось сооружения не содержит идентификатор моста.")
        End If

        Dim bridgeRecord As Bridges = [structure].getBridge()
        ' A missing bridge record means no lateral shift. A NaN or infinite shift is rejected,
        ' because it would flow into every world point.
        Dim transverseOffset As Double = If(bridgeRecord Is Nothing, 0.0, bridgeRecord.TransverseOffset)
        If Not IsFinite(transverseOffset) Then
            Throw New InvalidOperationException("Поперечное смещение оси сооружения некорректно.")
        End If
        Dim loadedSuperstructure As BridgeSuperstructureParameters = Nothing
        Dim superstructureLoadError As String = Nothing
        Dim hasLoadedSuperstructure As Boolean =
            BridgeSuperstructureParametersStore.TryLoadFromAxis(axisEntity, loadedSuperstructure, superstructureLoadError)
        ' A load failure that comes with a message aborts the build. A failure with no message is
        ' treated as "nothing stored".
        If Not hasLoadedSuperstructure AndAlso Not String.IsNullOrWhiteSpace(superstructureLoadError) Then
            Throw New InvalidOperationException("Не удалось прочитать параметры конструкции мостового полотна. " + superstructureLoadError)
        End If
        ' An explicit argument wins over the stored value. Nothing selects the plain path, where
        ' CreateBuildData builds layers from the deck grid instead of the superstructure.
        Dim actualSuperstructure As BridgeSuperstructureParameters = If(superstructure, If(hasLoadedSuperstructure, loadedSuperstructure, Nothing))
        If actualSuperstructure IsNot Nothing Then
            BridgeSuperstructureGeometry.Validate(parameters, actualSuperstructure)
        End If

        Dim modelSurface As Surfaces.Surface = root.Surface
        Dim drawing As Topomatic.Dwg.Drawing = root.Drawing
        If modelSurface Is Nothing OrElse drawing Is Nothing OrElse modelSurface.Situation Is Nothing Then
            Throw New InvalidOperationException("Собственная модель мостов недоступна.")
        End If
        Dim modelSituation As Topomatic.Dwg.Drawing = modelSurface.Situation

        ' All geometry is computed here, before any update begins, so bad input fails while the
        ' model is still untouched.
        Dim supportAxes As List(Of Vector3D()) = GetSupportAxes(bridgeObjects)
        Dim stations As List(Of Double) = GetStations(parameters, alignment, actualSuperstructure)
        AddLevelingBoundaryStations(stations, parameters, alignment, actualSuperstructure, supportAxes, transverseOffset)
        Dim beamSurface As List(Of BeamTopTriangle) = GetBeamTopSurface(bridgeObjects, True)
        Dim actualBeamSurface As List(Of BeamTopTriangle) = GetBeamTopSurface(bridgeObjects, False)
        Dim data As DeckBuildData = CreateBuildData(root.Arrangement, [structure].IdStructure, alignment, parameters, stations,
                                                    beamSurface, buildLayers, transverseOffset, actualSuperstructure,
                                                    actualBeamSurface, supportAxes)

        Dim previousParameters As BridgeDeckParameters = Nothing
        Dim previousParametersError As String = Nothing
        ' Previous parameters are kept only for rollback. Their load error is ignored, and having
        ' none makes the rollback remove the saved parameters instead.
        BridgeDeckParametersStore.TryLoadFromAxis(axisEntity, previousParameters, previousParametersError)

        ' The raw registration is kept so rollback can restore it exactly. The old patch is only
        ' retired when it is confirmed as this bridge's; otherwise -1 leaves a foreign patch's
        ' triangles alone.
        Dim previousPatch As Integer = GetRegisteredPatchHandle(modelSituation, [structure].IdStructure)
        Dim removedPatch As Integer = previousPatch
        If removedPatch > 0 AndAlso Not IsPatchOwnedBy(modelSituation, removedPatch, [structure].IdStructure) Then
            removedPatch = -1
        End If
        Dim oldEntities As List(Of DwgEntity) = FindGeneratedEntities(drawing, [structure].IdStructure)
        ' These snapshots are the rollback state. They are taken before BeginUpdate, so they
        ' describe the model exactly as it was.
        Dim oldTriangles As List(Of Surfaces.SurfaceTriangle) = SnapshotTriangles(modelSurface)
        Dim oldPoints As List(Of Surfaces.SurfacePoint) = SnapshotPoints(modelSurface)
        Dim oldStructureLineNodes As List(Of Integer()) = SnapshotStructureLineNodes(modelSurface)
        Dim oldSurfaceStyle As New SurfaceStyleSnapshot(modelSurface)
        ' A completely empty surface receives the default style configuration once; a surface that
        ' already has content keeps its style.
        Dim surfaceWasEmpty As Boolean = oldTriangles.Count = 0 AndAlso oldPoints.Count = 0

        Dim generated As New List(Of DwgEntity)()
        ' These flags record which side effects have happened, so the catch block undoes only
        ' those.
        Dim patchAllocated As Boolean = False
        Dim parametersSaved As Boolean = False
        Dim superstructureSaved As Boolean = False

        drawing.BeginUpdate("Параметры сооружения")
        Try
            modelSurface.BeginUpdate("Поверхность мостового полотна")
            Try
                ' A handle that differs from removedPatch means a new patch was created, and the
                ' catch block must delete it.
                parameters.SurfacePatchHandle = EnsureSurfacePatch(modelSurface, removedPatch, [structure].IdStructure)
                patchAllocated = parameters.SurfacePatchHandle <> removedPatch
                data.PatchHandle = parameters.SurfacePatchHandle
                ' The new points are added alongside the old ones. The start index and count saved
                ' in parameters describe where they were placed.
                parameters.SurfacePointStart = PublishSurface(modelSurface, data)
                parameters.SurfacePointCount = data.SurfacePoints.Count
                PublishEntities(drawing, [structure].IdStructure, data, generated)
                If surfaceWasEmpty Then ConfigureSurfaceStyle(modelSurface)
                DisableSurfacePointAnnotations(modelSurface)
                ' Indexes of the old patch's points are read from the snapshot before its
                ' triangles are removed, so compaction can consider exactly those points.
                Dim retiredPointIndexes As HashSet(Of Integer) = GetTrianglePointIndexes(oldTriangles, removedPatch)
                RemoveTrianglesFromSnapshot(modelSurface, oldTriangles, removedPatch)
                CompactUnreferencedPoints(modelSurface, retiredPointIndexes, parameters)
                BridgeDeckParametersStore.SaveToAxis(axisEntity, parameters)
                parametersSaved = True
                If actualSuperstructure IsNot Nothing Then
                    BridgeSuperstructureParametersStore.SaveToAxis(axisEntity, actualSuperstructure)
                    superstructureSaved = True
                End If
                ' Old entities are removed only after everything else has succeeded, so a failure
                ' earlier on leaves them in the drawing.
                For Each oldEntity As DwgEntity In oldEntities
                    drawing.ActiveSpace.Entities.Remove(oldEntity)
                Next
                modelSurface.Invalidate()
            Catch
                For Each generatedEntity As DwgEntity In generated
                    If drawing.ActiveSpace.Entities.Contains(generatedEntity) Then
                        drawing.ActiveSpace.Entities.Remove(generatedEntity)
                    End If
                Next
                For Each oldEntity As DwgEntity In oldEntities
                    If Not drawing.ActiveSpace.Entities.Contains(oldEntity) Then
                        drawing.ActiveSpace.Add(oldEntity)
                    End If
                Next
                RestoreSurface(modelSurface, oldPoints, oldTriangles)
                RestoreStructureLineNodes(modelSurface, oldStructureLineNodes)
                oldSurfaceStyle.Restore(modelSurface)
                If patchAllocated AndAlso parameters.SurfacePatchHandle > 0 Then modelSurface.Patchs.Remove(parameters.SurfacePatchHandle)
                RestorePatchRegistration(modelSituation, [structure].IdStructure, previousPatch)
                ' Try/Finally ensures the superstructure rollback still runs if restoring the deck
                ' parameters throws.
                Try
                    If parametersSaved Then
                        If previousParameters IsNot Nothing Then
                            BridgeDeckParametersStore.SaveToAxis(axisEntity, previousParameters)
                        Else
                            BridgeDeckParametersStore.RemoveFromAxis(axisEntity)
                        End If
                    End If
                Finally
                    If superstructureSaved Then
                        If hasLoadedSuperstructure Then
                            BridgeSuperstructureParametersStore.SaveToAxis(axisEntity, loadedSuperstructure)
                        Else
                            BridgeSuperstructureParametersStore.RemoveFromAxis(axisEntity)
                        End If
                    End If
                End Try
                ' The handle goes back to the retired patch, or -1 when none was owned, before the
                ' original exception is rethrown.
                parameters.SurfacePatchHandle = removedPatch
                Throw
            Finally
                ' EndUpdate runs on both success and failure, so each BeginUpdate is always
                ' closed.
                modelSurface.EndUpdate()
            End Try
        Finally
            drawing.EndUpdate()
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Runs the same validation and station generation as Build without touching any model, so an
    ''' oversized station range is reported early. Superstructure stations are not counted here, so
    ''' Build can still add more.
    ''' </summary>
    Public Shared Sub ValidateStationBudget(ByVal parameters As BridgeDeckParameters,
                                            ByVal alignment As Alignment)
        If parameters Is Nothing Then Throw New ArgumentNullException(NameOf(parameters))
        If alignment Is Nothing Then
            Throw New ArgumentNullException(NameOf(alignment))
        End If
        BridgeDeckGeometry.ValidateForBuild(parameters)
        GetStations(parameters, alignment, Nothing)
    End Sub

#End Region

#Region "Removal"

    ' Lifts one bridge's patch without touching ordinary triangles of other bridges.
    Public Shared Sub Remove(ByVal root As MirobexBridgesModel, ByVal bridgeId As String)
        ' Missing inputs end the call quietly here; PreflightRemoval then throws on the stricter
        ' ownership conditions.
        If root Is Nothing OrElse String.IsNullOrWhiteSpace(bridgeId) Then Return

        Dim drawing As Topomatic.Dwg.Drawing = root.Drawing
        Dim modelSurface As Surfaces.Surface = root.Surface
        If drawing Is Nothing OrElse modelSurface Is Nothing OrElse modelSurface.Situation Is Nothing Then Return
        Dim modelSituation As Topomatic.Dwg.Drawing = modelSurface.Situation
        ' Returns -1 when the bridge has no registration and owns nothing, in which case no patch
        ' is removed.
        Dim patchHandle As Integer = PreflightRemoval(root, bridgeId)

        Dim generatedEntities As List(Of DwgEntity) = FindGeneratedEntities(drawing, bridgeId)
        Dim oldTriangles As List(Of Surfaces.SurfaceTriangle) = SnapshotTriangles(modelSurface)
        Dim oldPoints As List(Of Surfaces.SurfacePoint) = SnapshotPoints(modelSurface)
        Dim oldStructureLineNodes As List(Of Integer()) = SnapshotStructureLineNodes(modelSurface)
        Dim removedPatch As Integer = patchHandle

        drawing.BeginUpdate("Удаление мостового полотна")
        Try
            modelSurface.BeginUpdate("Удаление поверхности мостового полотна")
            Try
                Dim retiredPointIndexes As HashSet(Of Integer) = GetTrianglePointIndexes(oldTriangles, patchHandle)
                RemoveOwnedTriangles(modelSurface, patchHandle)
                CompactUnreferencedPoints(modelSurface, retiredPointIndexes, Nothing)
                For Each entity As DwgEntity In generatedEntities
                    drawing.ActiveSpace.Entities.Remove(entity)
                Next
                ' The registration is cleared before the patch itself is deleted, and the patch is
                ' deleted last, only if it still exists.
                RemovePatchRegistration(modelSituation, bridgeId)
                modelSurface.Invalidate()
                If patchHandle > 0 AndAlso modelSurface.Patchs.ContainsKey(patchHandle) Then modelSurface.Patchs.Remove(patchHandle)
            Catch
                ' The catch block restores surface geometry, structure line nodes, registration
                ' and entities. It does not touch surface style, which this method does not
                ' change.
                RestoreSurface(modelSurface, oldPoints, oldTriangles)
                RestoreStructureLineNodes(modelSurface, oldStructureLineNodes)
                RestorePatchRegistration(modelSituation, bridgeId, removedPatch)
                For Each entity As DwgEntity In generatedEntities
                    If Not drawing.ActiveSpace.Entities.Contains(entity) Then drawing.ActiveSpace.Add(entity)
                Next
                Throw
            Finally
                modelSurface.EndUpdate()
            End Try
        Finally
            drawing.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' The surface's situation must be the very same drawing object as the model drawing; otherwise
    ''' the registration being read would belong to another model.
    ''' </summary>
    Friend Shared Function PreflightRemoval(ByVal root As MirobexBridgesModel, ByVal bridgeId As String) As Integer
        If root Is Nothing OrElse root.Drawing Is Nothing OrElse root.Surface Is Nothing OrElse
           root.Surface.Situation Is Nothing OrElse
           Not ReferenceEquals(root.Surface.Situation, root.Drawing) Then
            Throw New InvalidOperationException("Поверхность мостового полотна не принадлежит активной модели мостов.")
        End If
        If String.IsNullOrWhiteSpace(bridgeId) Then
            Throw New ArgumentException("Идентификатор сооружения не задан.", NameOf(bridgeId))
        End If

        ' Generated entities or stored deck parameters show the bridge was built. In that case a
        ' missing registration is an error, not "nothing to remove".
        Dim hasOwnedTopology As Boolean = FindGeneratedEntities(root.Drawing, bridgeId).Count > 0 OrElse
            HasStoredDeckParameters(root.Drawing, bridgeId)
        Return ValidateRemovalPatchRegistration(bridgeId, GetPatchRegistrations(root.Surface.Situation), hasOwnedTopology)
    End Function

    ''' <summary>
    ''' Takes a copy with ordinal keys and skips null keys. For "A": {"A":3,"B":4} returns 3;
    ''' {"A":3,"B":3} throws; {} returns -1 unless an owned patch is required.
    ''' </summary>
    Friend Shared Function ValidateRemovalPatchRegistration(ByVal bridgeId As String,
        ByVal registrations As IDictionary(Of String, Integer), ByVal requiresOwnedPatch As Boolean) As Integer
        If String.IsNullOrWhiteSpace(bridgeId) Then Throw New ArgumentException("Идентификатор сооружения не задан.", NameOf(bridgeId))
        Dim normalized As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        If registrations IsNot Nothing Then
            For Each item As KeyValuePair(Of String, Integer) In registrations
                If item.Key IsNot Nothing Then normalized(item.Key) = item.Value
            Next
        End If
        Dim patchHandle As Integer
        If Not normalized.TryGetValue(bridgeId, patchHandle) Then
            If requiresOwnedPatch Then Throw New InvalidOperationException("Не найдена точная регистрация участка поверхности удаляемого сооружения.")
            Return -1
        End If
        ' A registered handle of zero or less cannot name a real patch, so it is reported as a
        ' damaged registration.
        If patchHandle <= 0 Then Throw New InvalidOperationException("Регистрация участка поверхности удаляемого сооружения повреждена.")
        ' A handle shared by two ids is refused, because removing it would delete another bridge's
        ' triangles.
        If normalized.Any(Function(item As KeyValuePair(Of String, Integer))
                              Return item.Key <> bridgeId AndAlso item.Value = patchHandle
                          End Function) Then
            Throw New InvalidOperationException("Участок поверхности зарегистрирован одновременно для нескольких сооружений.")
        End If
        Return patchHandle
    End Function

#End Region

#Region "Получение отметок оси"

    Public Shared Function TryGetAxisElevation(ByVal alignment As Alignment,
                                               ByVal source As BridgeDeckElevationSource,
                                               ByVal sourceSurface As Surfaces.Surface,
                                               ByVal station As Double,
                                               ByRef elevation As Double,
                                               Optional ByVal transverseOffset As Double = 0.0) As Boolean
        ' The elevation is reset first, so every False result leaves it at 0.
        elevation = 0.0
        If alignment Is Nothing Then Return False

        ' The road-surface path maps station and offset to a plan point and samples the surface
        ' there. The profile path below ignores the offset.
        If source = BridgeDeckElevationSource.RoadSurface Then
            If sourceSurface Is Nothing Then Return False
            Dim axisPoint As New Vector2D()
            If Not alignment.Plan.CompoundLine.StaOffsetToPos(station, transverseOffset, axisPoint) Then Return False
            Return FuncSurface.getElevationToSurface(sourceSurface, axisPoint, elevation)
        End If

        ' Transitions are tried in order, and the first red profile that gives a finite value
        ' wins, so an earlier transition hides later ones at the same station.
        For Each transition As Transition In alignment.Transitions
            Dim profile As ProjectProfile = transition.RedProfile
            If profile IsNot Nothing AndAlso profile.GetY(station, elevation) AndAlso IsFinite(elevation) Then
                Return True
            End If
        Next

        Return False
    End Function

#End Region

#Region "Расчет данных построения"

    Private Shared Function CreateBuildData(ByVal ownerModel As ArrangementModel, ByVal bridgeId As String, ByVal alignment As Alignment,
                                            ByVal parameters As BridgeDeckParameters, ByVal stations As List(Of Double),
                                            ByVal beamSurface As List(Of BeamTopTriangle), ByVal buildLayers As Boolean,
                                            ByVal transverseOffset As Double, ByVal superstructure As BridgeSuperstructureParameters,
                                            ByVal actualBeamSurface As List(Of BeamTopTriangle),
                                            ByVal supportAxes As List(Of Vector3D())) As DeckBuildData
        Dim elevation As Double
        Dim sourceSurface As Surfaces.Surface = Nothing
        ' The elevation source may be neither a deck reference nor the bridge model's own surface,
        ' since that surface is the one being rebuilt.
        If parameters.ElevationSource = BridgeDeckElevationSource.RoadSurface Then
            If IsSurfaceReference(parameters.SurfaceReference) Then
                Throw New InvalidOperationException("Поверхность мостового полотна нельзя использовать как источник собственных отметок.")
            End If
            sourceSurface = FuncSurface.requireSurface(ownerModel, parameters.SurfaceReference, "Поверхность отметок полотна")
            Dim bridgesRoot As MirobexBridgesModel = BridgeModelRuntime.GetRoot(ownerModel)
            If bridgesRoot IsNot Nothing AndAlso ReferenceEquals(sourceSurface, bridgesRoot.Surface) Then
                Throw New InvalidOperationException("Собственную поверхность мостов нельзя использовать как источник отметок полотна.")
            End If
        End If

        Dim data As New DeckBuildData(bridgeId)
        Dim sections As New List(Of Dictionary(Of String, BridgeDeckSectionElement))()
        Dim axisElevations As New Dictionary(Of Double, Double)()

        ' Every station must have an elevation. A single gap aborts the whole build and reports
        ' that station to three decimals.
        For Each station As Double In stations
            If Not TryGetAxisElevation(alignment, parameters.ElevationSource, sourceSurface, station, elevation, transverseOffset) Then
                Throw New InvalidOperationException("Не удалось получить отметку оси на пикете " + station.ToString("0.###") + ".")
            End If
            axisElevations(station) = elevation
            ' Each station's section is indexed by element id, so each element can be looked up
            ' across all stations.
            sections.Add(BridgeDeckGeometry.BuildSection(parameters, station, elevation).ToDictionary(
                Function(section As BridgeDeckSectionElement) section.ElementId, StringComparer.Ordinal))
        Next

        For Each element As BridgeDeckElement In parameters.Elements
            If element.Enabled Then
                Dim elementSections As New List(Of BridgeDeckSectionElement)()
                For Each section As Dictionary(Of String, BridgeDeckSectionElement) In sections
                    Dim sectionElement As BridgeDeckSectionElement = Nothing
                    ' Collection stops at the first station that lacks the element. The count
                    ' check below then drops the element, so only elements present at every
                    ' station are built.
                    If Not section.TryGetValue(element.Id, sectionElement) Then Exit For
                    elementSections.Add(sectionElement)
                Next

                If elementSections.Count = stations.Count Then
                    Dim innerPoints As New List(Of Vector3D)()
                    Dim outerPoints As New List(Of Vector3D)()
                    ' A break line is traced only for elements with a reverse slope; otherwise
                    ' Nothing gives a grid without the middle row.
                    Dim breakPoints As List(Of Vector3D) = If(element.ReverseSlopeEnabled, New List(Of Vector3D)(), Nothing)
                    For index = 0 To stations.Count - 1
                        innerPoints.Add(ToWorldPoint(alignment, stations(index), elementSections(index).InnerOffset + transverseOffset, elementSections(index).InnerElevation))
                        If breakPoints IsNot Nothing Then
                            breakPoints.Add(ToWorldPoint(alignment, stations(index), elementSections(index).BreakOffset + transverseOffset, elementSections(index).BreakElevation))
                        End If
                        outerPoints.Add(ToWorldPoint(alignment, stations(index), elementSections(index).OuterOffset + transverseOffset, elementSections(index).OuterElevation))
                    Next

                    ' Curbs never add surface triangles, only plan outlines. Other elements
                    ' contribute surface only when they have width at some station.
                    If element.Kind <> BridgeDeckElementKind.Curb AndAlso WidthAtAnyStation(innerPoints, outerPoints) Then
                        Dim grid As List(Of List(Of Vector3D)) = CreateSectionGrid(innerPoints, breakPoints, outerPoints)
                        If parameters.ClipContour.Count = 0 Then
                            data.AddSurfaceGrid(grid)
                            data.PlanEntities.Add(CreatePlanEntity(element, innerPoints, outerPoints))
                            ' Layers are built from the deck geometry here only when there is no
                            ' superstructure; otherwise CreateSuperstructureEntities builds them
                            ' after the loop.
                            If buildLayers AndAlso superstructure Is Nothing Then
                                CreateLayerEntitiesFromGrid(data, element, grid, beamSurface)
                            End If
                        Else
                            ' With a clip contour, the grid is triangulated and clipped. An
                            ' element clipped away completely adds nothing at all.
                            Dim clippedTriangles As List(Of BeamTopTriangle) = ClipDeckTriangles(CreateGridTriangles(grid), parameters.ClipContour)
                            If clippedTriangles.Count <> 0 Then
                                data.AddSurfaceTriangles(clippedTriangles)
                                data.PlanEntities.AddRange(CreatePlanEntitiesFromTriangles(element, clippedTriangles, element.Id, element.Name))
                                If buildLayers AndAlso superstructure Is Nothing Then
                                    CreateLayerEntitiesFromTriangles(data, element, clippedTriangles, beamSurface)
                                End If
                            End If
                        End If
                    ElseIf element.Kind = BridgeDeckElementKind.Curb Then
                        If parameters.ClipContour.Count = 0 Then
                            data.PlanEntities.Add(CreatePlanEntity(element, innerPoints, outerPoints))
                        Else
                            data.PlanEntities.AddRange(CreateClippedCurbPlanEntities(element, outerPoints, parameters.ClipContour))
                        End If
                    End If
                End If
            End If
        Next

        ' The raw plan entities are replaced by the list that ResolvePlanBoundaryOwnership
        ' returns, so later steps see only that list.
        Dim ownedPlanEntities As List(Of StagedEntity) = ResolvePlanBoundaryOwnership(data.PlanEntities, parameters)
        data.PlanEntities.Clear()
        data.PlanEntities.AddRange(ownedPlanEntities)
        If buildLayers AndAlso superstructure IsNot Nothing Then
            CreateSuperstructureEntities(data, alignment, parameters, superstructure, stations, axisElevations,
                                         beamSurface, actualBeamSurface, transverseOffset, supportAxes)
        End If
        Return data
    End Function

    Private Shared Function GetStations(ByVal parameters As BridgeDeckParameters, ByVal alignment As Alignment,
                                        ByVal superstructure As BridgeSuperstructureParameters) As List(Of Double)
        ' The SortedSet keeps stations ascending and collapses exact duplicates. The start and end
        ' stations are always present.
        Dim stations As New SortedSet(Of Double)() From {parameters.StartStation, parameters.EndStation}
        Dim anchors As List(Of Double) = GetSemanticStationAnchors(parameters, superstructure)
        Dim length As Double = parameters.EndStation - parameters.StartStation
        ' Checked before sampling, so a huge range fails without creating any stations.
        If length / SampleStep > MaximumSampleCount Then
            Throw New InvalidOperationException("Диапазон пикетов слишком велик для построения мостового полотна.")
        End If
        ' For a range from 100 to 107, length 7 gives Ceiling(3.5) = 4 intervals, adding stations
        ' 101.75, 103.5 and 105.25. A zero-length range gives one interval and adds nothing.
        Dim intervalCount As Integer = Math.Max(1, CInt(Math.Ceiling(length / SampleStep)))
        For index As Integer = 1 To intervalCount - 1
            stations.Add(parameters.StartStation + length * index / intervalCount)
        Next

        For Each element As BridgeDeckElement In parameters.Elements
            If element.Widths IsNot Nothing Then
                For Each widthPoint As BridgeDeckWidthPoint In element.Widths
                    ' Width change points are added only strictly inside the range, because the
                    ' ends are already present.
                    If widthPoint.Station > parameters.StartStation AndAlso widthPoint.Station < parameters.EndStation Then
                        stations.Add(widthPoint.Station)
                    End If
                Next
            End If
        Next

        If superstructure IsNot Nothing Then
            For Each validationStation As Double In BridgeSuperstructureGeometry.GetValidationStations(parameters, superstructure)
                ' Validation stations are accepted including the range ends; the set absorbs any
                ' exact duplicates.
                If validationStation >= parameters.StartStation AndAlso validationStation <= parameters.EndStation Then
                    stations.Add(validationStation)
                End If
            Next
        End If

        ' Profile breakpoints are added only when elevations come from the profile, so grade
        ' changes fall on a section.
        If parameters.ElevationSource = BridgeDeckElevationSource.LongitudinalProfile Then
            For Each transition As Transition In alignment.Transitions
                Dim profile As ProjectProfile = transition.RedProfile
                If profile IsNot Nothing Then
                    For Each profileStation As Double In profile.GetStations(False)
                        If profileStation > parameters.StartStation AndAlso profileStation < parameters.EndStation Then
                            stations.Add(profileStation)
                        End If
                    Next
                End If
            Next
        End If

        ' The final count is checked after every extra station is added and before merging.
        If stations.Count > MaximumSampleCount Then
            Throw New InvalidOperationException("Слишком много расчетных пикетов для построения мостового полотна.")
        End If
        Return MergeLongitudinalStations(stations, anchors)
    End Function

    ''' <summary>
    ''' Overload without a superstructure, equivalent to passing Nothing for it.
    ''' </summary>
    Private Shared Function GetStations(ByVal parameters As BridgeDeckParameters, ByVal alignment As Alignment) As List(Of Double)
        Return GetStations(parameters, alignment, Nothing)
    End Function

#End Region

End Class
