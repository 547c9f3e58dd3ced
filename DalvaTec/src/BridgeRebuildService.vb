' Rebuilds or removes parts of a bridge structure in the drawing model as all-or-nothing edits.
' The model is first saved into a memory stream, and on any exception Rollback reloads it from
' that stream and rethrows. RebuildAll reads and checks every stored parameter set and the beam
' layout before changing anything. It then rebuilds deck, beams, supports, transition slabs,
' monolith, cones, superstructure, fences and edge consoles in a fixed order, re-reading the
' bridge object dictionary after stages that replace entities. ApplySupportGapAndRebuild and
' RemoveBridgeComponents use the same snapshot-and-rollback pattern around a support edit or a
' scoped deletion.
Imports System.IO
Imports System.Runtime.ExceptionServices
Imports System.Linq
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Topomatic.Alg
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities

Friend NotInheritable Class BridgeRebuildService

  ''' <summary>
  ''' The private constructor blocks instantiation, so the class is used only through its Shared
  ''' members.
  ''' </summary>
  Private Sub New()
  End Sub

  ''' <summary>
  ''' Runs both actions under a strict rebuild scope, inside the appearance scope of the bridge (its
  ''' main axis given), against a snapshot. On failure the snapshot is
  ''' reloaded and the earlier Modified value is restored even if the reload fails. The exception is
  ''' rethrown carrying the rollback-completed tag.
  ''' </summary>
  Friend Shared Sub ExecuteBeamPlacementTransaction(
      root As MirobexBridgesModel,
      bridgeAxis As DwgEntity,
      placeBeams As Action,
      refreshSupports As Action)
    If root Is Nothing Then Throw New ArgumentNullException(NameOf(root))
    If placeBeams Is Nothing Then Throw New ArgumentNullException(NameOf(placeBeams))
    If refreshSupports Is Nothing Then Throw New ArgumentNullException(NameOf(refreshSupports))
    ' The snapshot holds the whole model as it was before either action ran, and Rollback reloads
    ' it if anything below throws.
    Using snapshot As New MemoryStream()
      ' Captured before saving so the failure path can put the dirty flag back exactly as the
      ' caller had it.
      Dim previousModified As Boolean = root.Modified
      root.NativeSaveToStream(snapshot)
      Try
        ' The appearance scope is opened outside the strict scope, so the strict scope is disposed
        ' first, and both are disposed before Modified is set.
        Using BridgeAppearanceRebuildScope.Begin(bridgeAxis)
          Using BridgeStrictRebuildScope.Begin()
            ' Beams are placed before supports are refreshed, so the refresh sees the new beam
            ' entities.
            placeBeams()
            refreshSupports()
          End Using
        End Using
        ' Set only after both actions finish and the scopes have closed.
        root.Modified = True
      Catch ex As Exception
        Try
          ' Passing True makes Rollback tag the exception after a successful reload; Rollback
          ' always ends by throwing, either the original exception or an AggregateException.
          Rollback(root, snapshot, ex, True)
        Finally
          ' This Finally runs while Rollback's exception is propagating, so the reloaded model
          ' keeps the caller's original Modified value.
          root.Modified = previousModified
        End Try
        Throw
      End Try
    End Using
  End Sub

  ''' <summary>
  ''' Rebuilds every component of one bridge in two phases. The first phase only reads and checks,
  ''' and any exception there leaves the model untouched with no snapshot. The second phase runs
  ''' under a snapshot and rebuild scopes and rolls back on failure. The rollback here does not add
  ''' the completion tag.
  ''' </summary>
  Friend Shared Sub RebuildAll(
      root As MirobexBridgesModel,
      bridgeAxis As StructureElement,
      alignment As Topomatic.Alg.Alignment,
      templateXml As String)
    ' Drawing and Arrangement are both required: Arrangement feeds fence geometry and
    ' ProjectBridge, and Drawing feeds ProjectBridge and the builders.
    If root Is Nothing OrElse root.Drawing Is Nothing OrElse root.Arrangement Is Nothing Then
      Throw New ArgumentNullException(NameOf(root))
    End If
    If bridgeAxis Is Nothing OrElse bridgeAxis.DWGEntity Is Nothing Then
      Throw New ArgumentNullException(NameOf(bridgeAxis))
    End If
    If alignment Is Nothing Then Throw New ArgumentNullException(NameOf(alignment))
    ' Only a polyline axis is accepted; a non-polyline axis stops the rebuild before any
    ' parameters are read.
    If TypeOf bridgeAxis.DWGEntity IsNot DwgPolyline Then
      Throw New InvalidOperationException("Ось сооружения не является полилинией.")
    End If

    Dim bridge As Bridges = bridgeAxis.getBridge()
    If bridge Is Nothing Then
      Throw New InvalidOperationException("Не удалось прочитать параметры сооружения.")
    End If

    ' Objects are grouped by element type, and this dictionary is passed to nearly every later
    ' stage.
    Dim objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)) =
      bridge.getBridgeObjects(bridgeAxis.DWGEntity)
    If objects Is Nothing Then
      Throw New InvalidOperationException("Не удалось прочитать состав сооружения.")
    End If

    ' The Boolean result is used only in the early-return test below. A True value keeps the
    ' method running so that RebuildIfPresent can still rebuild edge consoles when nothing else
    ' exists.
    Dim preflightPreview = BridgeEdgeConsoleBuilder.Preflight(
      bridgeAxis.DWGEntity,
      objects.Values.SelectMany(Function(v) v)
    )

    ' The plan records which component kinds exist. ValidateSupportDependencies throws on an
    ' inconsistent layout before anything is changed.
    Dim plan As BridgeRebuildPlan = BridgeRebuildPlan.Analyze(bridgeAxis, objects)
    plan.ValidateSupportDependencies()
    ' Deck parameters are mandatory only when the plan reports deck parameters. Otherwise they may
    ' come back as Nothing, and fence and surface checks then receive Nothing.
    Dim deckParameters As BridgeDeckParameters = LoadDeckParameters(bridgeAxis, plan.HasDeckParameters)
    Dim superstructureParameters As BridgeSuperstructureParameters = Nothing
    Dim superstructureParametersError As String = Nothing
    ' Each TryLoadFromAxis follows the same contract: True means loaded, False with a blank error
    ' means absent, and False with an error means stored data is damaged and the method throws.
    ' Missing superstructure parameters are allowed.
    If Not BridgeSuperstructureParametersStore.TryLoadFromAxis(
        bridgeAxis.DWGEntity,
        superstructureParameters,
        superstructureParametersError) AndAlso
        Not String.IsNullOrWhiteSpace(superstructureParametersError) Then
      Throw New InvalidDataException(superstructureParametersError)
    End If
    ' The superstructure pass runs if the plan has deck layers, or if the stored superstructure
    ' has any slab or any zone with layers.
    Dim shouldBuildSuperstructure As Boolean =
      plan.HasDeckLayers OrElse HasRenderableSuperstructure(superstructureParameters)

    Dim monolithParameters As BridgeMonolithParameters = Nothing
    Dim monolithError As String = Nothing
    Dim hasMonolithParameters As Boolean =
      BridgeMonolithParametersStore.TryLoadFromAxis(bridgeAxis.DWGEntity, monolithParameters, monolithError)
    If Not hasMonolithParameters AndAlso Not String.IsNullOrWhiteSpace(monolithError) Then
      Throw New InvalidDataException(monolithError)
    End If
    ' The monolith is rebuilt if the plan contains monolith elements or stored monolith parameters
    ' exist; either alone is enough.
    Dim shouldBuildMonolith As Boolean = plan.HasBeamMonolith OrElse hasMonolithParameters
    ' The mode is read from element JSON only when monolith elements exist without stored
    ' parameters. That is the legacy path in RebuildBeamMonolith. Otherwise the value is Nothing.
    Dim fullMonolith As Boolean? = ReadMonolithMode(objects,
                                                    plan.HasBeamMonolith AndAlso Not hasMonolithParameters)

    Dim transitionParameters As BridgeTransitionSlabParameters = Nothing
    Dim transitionError As String = Nothing
    Dim hasTransitionParameters As Boolean =
      BridgeTransitionSlabParametersStore.TryLoadFromAxis(bridgeAxis.DWGEntity,
                                                          transitionParameters,
                                                          transitionError)
    If Not hasTransitionParameters AndAlso Not String.IsNullOrWhiteSpace(transitionError) Then
      Throw New InvalidDataException(transitionError)
    End If
    ' Transition slab elements in the drawing without saved parameters are treated as damaged data
    ' rather than skipped.
    If plan.HasTransitionSlabs AndAlso Not hasTransitionParameters Then
      Throw New InvalidDataException("Элементы переходных плит найдены без сохранённых параметров.")
    End If
    Dim shouldBuildTransitionSlabs As Boolean = plan.HasTransitionSlabs OrElse hasTransitionParameters
    ' This geometry build runs before the snapshot is taken, so an exception from it propagates
    ' without any rollback.
    If hasTransitionParameters Then
      BridgeTransitionSlabGeometry.Build(bridgeAxis.DWGEntity, bridge, objects, transitionParameters)
    End If

    Dim fenceParameters As BridgeFenceParameters = Nothing
    Dim fenceError As String = Nothing
    Dim hasFenceParameters As Boolean =
      BridgeFenceParametersStore.TryLoadFromAxis(bridgeAxis.DWGEntity, fenceParameters, fenceError)
    If Not hasFenceParameters AndAlso Not String.IsNullOrWhiteSpace(fenceError) Then
      Throw New InvalidDataException(fenceError)
    End If
    ' As with transition slabs, fences already in the drawing require saved fence parameters.
    If plan.HasFences AndAlso Not hasFenceParameters Then
      Throw New InvalidDataException("Элементы ограждений найдены без сохранённых параметров.")
    End If
    Dim shouldBuildFences As Boolean = plan.HasFences OrElse hasFenceParameters
    If hasFenceParameters Then
      ' Fence geometry is computed before the snapshot, with the final argument left as Nothing,
      ' so its failures also surface before any rollback point.
      BridgeFenceGeometry.Build(
          root.Arrangement,
          bridge,
          alignment,
          deckParameters,
          fenceParameters,
          Nothing)
    End If

    Dim beamRows As BeamRows = Nothing
    ' All beam preparation happens here, before mutation. The code captures offsets from the
    ' current beams, resolves trajectories in memory, and builds the row tables consumed later by
    ' RebuildBeams.
    If plan.HasBeams Then
      Dim rowOffsets = CaptureRowOffsets(
          bridge,
          bridge.getBeams(objects))
      Dim resolvedTrajectories = ResolvePlacementTrajectories(
          bridgeAxis.IdStructure,
          alignment,
          objects,
          rowOffsets)
      beamRows = PrepareBeamRows(bridge, objects, resolvedTrajectories, rowOffsets)
    End If

    ' Cones count as present if either the metadata store or the design store has entries on the
    ' axis; PreflightCones rejects the case where both do.
    Dim hasConeParameters As Boolean =
      BridgeConeParametersStore.HasAny(bridgeAxis.DWGEntity) OrElse
      BridgeConeDesignParametersStore.HasAny(bridgeAxis.DWGEntity)
    PreflightCones(root, bridgeAxis, bridge)

    ' When nothing exists to rebuild, the method returns before taking a snapshot, and Modified is
    ' left unchanged.
    If Not plan.HasDeckParameters AndAlso Not plan.HasBeams AndAlso Not plan.HasPhysicalSupports AndAlso
       Not shouldBuildMonolith AndAlso Not shouldBuildTransitionSlabs AndAlso
       Not shouldBuildFences AndAlso Not hasConeParameters AndAlso Not preflightPreview Then
      Return
    End If

    ' ProjectBridge bundles arrangement, drawing and alignment for support surface configuration,
    ' support rebuilding and beam placement.
    Dim projectBridge As New ProjectBridge With {
      .BridgeModel = root.Arrangement,
      .ActivDocument = root.Drawing,
      .ProjectAlignment = alignment
    }

    ' Surface checks run last in the read-only phase because they depend on the plan and the
    ' loaded deck parameters.
    PreflightSurfaces(root, bridgeAxis.IdStructure, bridge, plan, deckParameters)

    Using snapshot As New MemoryStream()
      ' From here on, any exception is routed to Rollback, which reloads this stream.
      root.NativeSaveToStream(snapshot)
      Try
        Using BridgeAppearanceRebuildScope.Begin(bridgeAxis.DWGEntity)
          Using BridgeStrictRebuildScope.Begin()
            ' The deck is built twice: first here with the flag False, and again near the end with
            ' True once other components exist. Objects are re-read after each pass because the
            ' build replaces entities.
            If plan.HasDeckParameters Then
              BridgeDeckBuilder.Build(root,
                                      bridgeAxis.DWGEntity,
                                      alignment,
                                      deckParameters,
                                      objects,
                                      False,
                                      superstructureParameters)
              objects = bridge.getBridgeObjects(bridgeAxis.DWGEntity)
            End If

            ' Support surfaces are configured once, before both the beam rebuild and the support
            ' rebuild that depend on them.
            If plan.HasBeams OrElse plan.HasPhysicalSupports Then
              BridgeRotationService.ConfigureSupportSurfaces(
                  projectBridge,
                  bridgeAxis.IdStructure,
                  bridge,
                  plan.HasPhysicalSupports)
            End If

            If plan.HasBeams Then
              ' Resolved offsets and user polylines are written into the existing trajectory
              ' entities before beams are placed, so placement reads the updated trajectories.
              ApplyResolvedPlacementTrajectories(objects, beamRows.Trajectories)
              RebuildBeams(projectBridge, bridge, bridgeAxis, beamRows, objects, templateXml)
              objects = bridge.getBridgeObjects(bridgeAxis.DWGEntity)
            End If

            ' Supports are rebuilt after beams, using the object dictionary re-read after the beam
            ' rebuild.
            If plan.HasPhysicalSupports Then
              BridgeRotationService.RebuildExistingSupports(projectBridge, bridge, objects, templateXml)
              objects = bridge.getBridgeObjects(bridgeAxis.DWGEntity)
            End If

            If shouldBuildTransitionSlabs Then
              BridgeTransitionSlabBuilder.Build(root.Drawing,
                                                bridgeAxis.IdStructure,
                                                bridgeAxis.DWGEntity,
                                                bridge,
                                                objects,
                                                transitionParameters)
              objects = bridge.getBridgeObjects(bridgeAxis.DWGEntity)
            End If

            If shouldBuildMonolith Then
              ' A Nothing mode is passed as False. It is Nothing exactly when stored monolith
              ' parameters exist, and RebuildBeamMonolith then ignores this flag.
              RebuildBeamMonolith(root, bridgeAxis, bridge, objects, fullMonolith.HasValue AndAlso fullMonolith.Value, templateXml)
              objects = bridge.getBridgeObjects(bridgeAxis.DWGEntity)
            End If

            ' The cone rebuild runs unconditionally; the preflight above has already checked that
            ' cone data is consistent.
            BridgeConeDesignBuilder.RebuildExisting(root, bridgeAxis, bridge, objects)

            ' The second deck pass needs both deck parameters and something renderable in the
            ' superstructure.
            If plan.HasDeckParameters Then
              If shouldBuildSuperstructure Then
                objects = bridge.getBridgeObjects(bridgeAxis.DWGEntity)
                BridgeDeckBuilder.Build(root,
                                        bridgeAxis.DWGEntity,
                                        alignment,
                                        deckParameters,
                                        objects,
                                        True,
                                        superstructureParameters)
              End If
            End If

            ' Fences are rebuilt after the final deck pass on freshly read objects, with the same
            ' parameters checked in the first phase.
            If shouldBuildFences Then
              objects = bridge.getBridgeObjects(bridgeAxis.DWGEntity)
              BridgeFenceBuilder.Build(root,
                                       bridgeAxis.IdStructure,
                                       bridgeAxis.DWGEntity,
                                       bridge,
                                       alignment,
                                       objects,
                                       deckParameters,
                                       fenceParameters,
                                       Nothing)
            End If

            BridgeEdgeConsoleBuilder.RebuildIfPresent(root, bridgeAxis)
          End Using
        End Using
        ' The model is marked modified only when every stage has finished and both scopes have
        ' closed.
        root.Modified = True
      Catch ex As Exception
        ' Rollback rethrows, so a failed rebuild never reaches the end of this method normally;
        ' Modified is not reset here.
        Rollback(root, snapshot, ex, False)
      End Try
    End Using
  End Sub

  ''' <summary>
  ''' Applies a gap to one intermediate support, stores it on the support entity, then rebuilds the
  ''' whole bridge. Returns False without changing anything when ApplyGap reports no change, and
  ''' True after a successful rebuild. On failure the model is restored from this method's own
  ''' snapshot, taken before the gap was written.
  ''' </summary>
  Friend Shared Function ApplySupportGapAndRebuild(
      root As MirobexBridgesModel,
      bridgeAxis As StructureElement,
      supportNumber As Integer,
      side As BridgeSupportGapSide,
      millimeters As Double,
      alignment As Topomatic.Alg.Alignment,
      templateXml As String) As Boolean
    If root Is Nothing OrElse root.Drawing Is Nothing Then Throw New ArgumentNullException(NameOf(root))
    If bridgeAxis Is Nothing OrElse bridgeAxis.DWGEntity Is Nothing Then Throw New ArgumentNullException(NameOf(bridgeAxis))
    If alignment Is Nothing Then Throw New ArgumentNullException(NameOf(alignment))

    Dim bridge As Bridges = bridgeAxis.getBridge()
    If bridge Is Nothing Then Throw New InvalidOperationException("Не удалось прочитать параметры сооружения.")
    ' Only supports between the first and last are accepted, as judged against the span count.
    If Not BridgeSupportGapEditing.IsIntermediateSupport(supportNumber, bridge.ProletCount) Then
      Throw New InvalidOperationException("Зазоры доступны только для промежуточных опор.")
    End If

    Dim objects = bridge.getBridgeObjects(bridgeAxis.DWGEntity)
    ' The support is located by number in the current objects before the snapshot, so a missing or
    ' unreadable support fails with no model change.
    Dim support = Pillar.getAxisPillar(objects, supportNumber, False)
    Dim pillarData = If(support Is Nothing, Nothing, support.getPillar)
    If support Is Nothing OrElse support.DWGEntity Is Nothing OrElse pillarData Is Nothing Then
      Throw New InvalidOperationException("Параметры выбранной опоры не найдены.")
    End If

    Using snapshot As New MemoryStream()
      Dim previousModified As Boolean = root.Modified
      root.NativeSaveToStream(snapshot)
      Try
        ' Returning from inside the Try disposes the snapshot without reloading it, because
        ' nothing has been modified yet.
        If Not BridgeSupportGapEditing.ApplyGap(pillarData, side, millimeters) Then Return False
        ' The edited pillar data is serialized to JSON into KeyParameter and written to the
        ' support's xrecords, where the rebuild reads it.
        support.KeyParameter = Newtonsoft.Json.JsonConvert.SerializeObject(pillarData)
        If Not FuncXRecords.setXRecords(support.DWGEntity,
                                        StructureElement.tableXRecords.PROJECT_STRUCTURES,
                                        support,
                                        "") Then
          Throw New InvalidOperationException("Не удалось сохранить зазоры выбранной опоры.")
        End If
        ' RebuildAll takes a second snapshot after the gap write. If it fails, it reloads that
        ' inner state and rethrows, and the Catch below then reloads the outer snapshot, removing
        ' the gap as well.
        RebuildAll(root, bridgeAxis, alignment, templateXml)
        root.Modified = True
      Catch ex As Exception
        Try
          ' The completion tag is set here even after an inner RebuildAll rollback, because this
          ' outer reload restores the pre-edit model.
          Rollback(root, snapshot, ex, True)
        Finally
          root.Modified = previousModified
        End Try
        Throw
      End Try
    End Using
    Return True
  End Function

  ''' <summary>
  ''' Example: no slabs, and ZoneLayers holding Nothing, a zone with zero layers and a zone with two
  ''' layers, returns True because of the last zone.
  ''' </summary>
  Private Shared Function HasRenderableSuperstructure(parameters As BridgeSuperstructureParameters) As Boolean
    If parameters Is Nothing Then Return False
    If parameters.Slabs IsNot Nothing AndAlso parameters.Slabs.Count > 0 Then Return True
    Return parameters.ZoneLayers IsNot Nothing AndAlso
        parameters.ZoneLayers.Any(Function(zone) zone IsNot Nothing AndAlso
            zone.Layers IsNot Nothing AndAlso zone.Layers.Count > 0)
  End Function

  ''' <summary>
  ''' Finds the single axis carrying the identifier among all owned entities in the active space,
  ''' then removes the entire bridge through that axis with no mutation callback.
  ''' </summary>
  Friend Shared Sub RemoveBridge(root As MirobexBridgesModel, bridgeId As String)
    If root Is Nothing OrElse root.Drawing Is Nothing Then Throw New ArgumentNullException(NameOf(root))
    If String.IsNullOrWhiteSpace(bridgeId) Then Throw New ArgumentException("Идентификатор сооружения не задан.", NameOf(bridgeId))
    Dim entire = BridgeDeletionPolicy.RequireSingleAxis(CollectOwnedEntities(root.Drawing), bridgeId)
    RemoveBridgeComponents(root, entire.DWGEntity, BridgeDeletionScope.EntireBridge, Nothing)
  End Sub

  ''' <summary>
  ''' Deletes the entities of the bridge owning selectedEntity, limited by scope. Scope-specific
  ''' checks run before the snapshot. Removal then runs inside one drawing update, and any failure,
  ''' including one from EndUpdate, triggers a rollback that restores Modified and rethrows.
  ''' </summary>
  Friend Shared Sub RemoveBridgeComponents(
      root As MirobexBridgesModel,
      selectedEntity As DwgEntity,
      scope As BridgeDeletionScope,
      Optional mutationStarted As Action = Nothing)
    If root Is Nothing OrElse root.Drawing Is Nothing OrElse root.Surface Is Nothing Then
      Throw New ArgumentNullException(NameOf(root))
    End If
    If selectedEntity Is Nothing Then Throw New ArgumentNullException(NameOf(selectedEntity))
    ' The selected entity must be the same drawing instance as the model and still sit in its
    ' active space, which keeps deletions inside this model.
    If Not Object.ReferenceEquals(selectedEntity.Drawing, root.Drawing) OrElse
        Not root.Drawing.ActiveSpace.Entities.Contains(selectedEntity) Then
      Throw New InvalidOperationException("Выбранный объект не принадлежит активной модели мостов.")
    End If

    Dim selectedStructure As New StructureElement()
    If Not FuncXRecords.getXRecords(selectedEntity,
                                    selectedStructure,
                                    StructureElement.tableXRecords.PROJECT_STRUCTURES) OrElse
        String.IsNullOrWhiteSpace(selectedStructure.IdStructure) Then
      Throw New InvalidOperationException("Выбранный объект не содержит данных мостового сооружения.")
    End If

    ' The selected object must belong to the same structure identifier as the resolved axis.
    Dim bridgeId = selectedStructure.IdStructure
    ' The full ownership list is needed for the single-axis check and the beam dependency check.
    ' selectedOwned holds only the entities the chosen scope will delete.
    Dim owned = BridgeDeletionPolicy.SelectOwnedEntities(CollectOwnedEntities(root.Drawing),
                                                         bridgeId,
                                                         BridgeDeletionScope.EntireBridge)
    Dim axis = BridgeDeletionPolicy.RequireSingleAxis(owned, bridgeId)
    Dim selectedOwned = BridgeDeletionPolicy.SelectOwnedEntities(owned, bridgeId, scope)
    If axis.DWGEntity Is Nothing OrElse
        Not root.Drawing.ActiveSpace.Entities.Contains(axis.DWGEntity) Then
      Throw New InvalidOperationException("Ось выбранного сооружения отсутствует в активном пространстве модели.")
    End If

    Dim bridge As Bridges = axis.getBridge()
    ' Checks differ by scope: whole-bridge removal checks cones and deck removal, support removal
    ' checks cones, beam removal checks dependencies, and BeamMonolith has no extra check.
    Select Case scope
      Case BridgeDeletionScope.EntireBridge
        PreflightCones(root, axis, bridge)
        BridgeDeckBuilder.PreflightRemoval(root, bridgeId)

      Case BridgeDeletionScope.Supports
        PreflightCones(root, axis, bridge)

      Case BridgeDeletionScope.Beams
        BridgeDeletionPolicy.ValidateBeamDependencies(axis.DWGEntity, owned)
    End Select

    Using snapshot As New MemoryStream()
      Dim previousModified As Boolean = root.Modified
      root.NativeSaveToStream(snapshot)
      Dim failure As Exception = Nothing
      Dim updateStarted As Boolean = False

      Try
        ' The callback runs inside the Try after the snapshot, so an exception it raises is rolled
        ' back. It runs before BeginUpdate, so EndUpdate is not called in that case.
        If mutationStarted IsNot Nothing Then mutationStarted()
        root.Drawing.BeginUpdate(GetRemovalUpdateName(scope))
        updateStarted = True

        If scope = BridgeDeletionScope.EntireBridge OrElse scope = BridgeDeletionScope.Supports Then
          Dim objects As Dictionary(Of StructureElement.typeObject,
                                     List(Of StructureElement)) =
              If(bridge Is Nothing, Nothing, bridge.getBridgeObjects(axis.DWGEntity))
          BridgeConeDesignBuilder.Remove(root, axis, objects)
          BridgeConeRebuilder.Remove(root, axis)
          ' The flag is reset to its value at entry after cone removal; on success it is set True
          ' at the end.
          root.Modified = previousModified
        End If
        If scope = BridgeDeletionScope.EntireBridge Then BridgeDeckBuilder.Remove(root, bridgeId)
        ' Stored monolith parameters are dropped whenever beams or the monolith are removed, as
        ' well as for the whole bridge.
        If scope = BridgeDeletionScope.EntireBridge OrElse
           scope = BridgeDeletionScope.Beams OrElse
           scope = BridgeDeletionScope.BeamMonolith Then
          BridgeMonolithParametersStore.RemoveFromAxis(axis.DWGEntity)
        End If
        ' Transition slab parameters go with the supports or the whole bridge.
        If scope = BridgeDeletionScope.EntireBridge OrElse
           scope = BridgeDeletionScope.Supports Then
          BridgeTransitionSlabParametersStore.RemoveFromAxis(axis.DWGEntity)
        End If
        If scope = BridgeDeletionScope.EntireBridge Then
          BridgeFenceParametersStore.RemoveFromAxis(axis.DWGEntity)
          BridgeEdgeConsoleParametersStore.RemoveFromAxis(axis.DWGEntity)
        End If

        ' Entities are removed last, after the stored parameter records on the axis have been
        ' cleared.
        For Each item In selectedOwned
          Dim entity = item.DWGEntity
          ' An entity no longer in the active space is skipped instead of being removed a second
          ' time.
          If entity IsNot Nothing AndAlso root.Drawing.ActiveSpace.Entities.Contains(entity) Then
            root.Drawing.ActiveSpace.Entities.Remove(entity)
          End If
        Next
      Catch ex As Exception
        failure = ex
      Finally
        If updateStarted Then
          Try
            root.Drawing.EndUpdate()
          Catch ex As Exception
            ' When both the removal and EndUpdate fail, both exceptions are kept in one
            ' AggregateException, with the removal failure first.
            If failure Is Nothing Then failure = ex Else failure = New AggregateException(failure, ex)
          End Try
        End If
      End Try
      ' Rollback always throws, so the line setting Modified to True is reached only after a clean
      ' removal.
      If failure IsNot Nothing Then
        Try
          Rollback(root, snapshot, failure, False)
        Finally
          root.Modified = previousModified
        End Try
      End If
      root.Modified = True
    End Using
  End Sub

  ''' <summary>
  ''' Works on a copy of the entity list. An entity counts as owned only when its structure xrecord
  ''' can be read and carries a non-blank structure identifier, and the returned element is bound
  ''' back to that entity. A missing drawing or active space yields an empty list.
  ''' </summary>
  Private Shared Function CollectOwnedEntities(drawing As Topomatic.Dwg.Drawing) As List(Of StructureElement)
    Dim owned As New List(Of StructureElement)()
    If drawing Is Nothing OrElse drawing.ActiveSpace Is Nothing Then Return owned
    For Each entity In drawing.ActiveSpace.Entities.ToList()
      Dim item As New StructureElement()
      If FuncXRecords.getXRecords(entity, item, StructureElement.tableXRecords.PROJECT_STRUCTURES) AndAlso
        Not String.IsNullOrWhiteSpace(item.IdStructure) Then
        item.DWGEntity = entity
        owned.Add(item)
      End If
    Next
    Return owned
  End Function

  ''' <summary>
  ''' The returned text names the drawing update; EntireBridge and any unlisted scope use the
  ''' whole-structure wording.
  ''' </summary>
  Private Shared Function GetRemovalUpdateName(scope As BridgeDeletionScope) As String
    Select Case scope
      Case BridgeDeletionScope.Beams : Return "Удаление балок мостового сооружения"
      Case BridgeDeletionScope.Supports : Return "Удаление опор мостового сооружения"
      Case BridgeDeletionScope.BeamMonolith : Return "Удаление омоноличивания балок"
      Case Else : Return "Удаление мостового сооружения"
    End Select
  End Function

  ''' <summary>
  ''' Checks that cones can be rebuilt or removed without changing anything. Having both cone
  ''' metadata and cone designs on one axis is rejected. Without designs, legacy cone lines that
  ''' carry no metadata must be recreated before a rebuild is accepted. A Nothing bridge yields
  ''' Nothing objects and the bridge-free legacy check.
  ''' </summary>
  Friend Shared Sub PreflightCones(
      root As MirobexBridgesModel,
      bridgeAxis As StructureElement,
      bridge As Bridges)
    If root Is Nothing OrElse bridgeAxis Is Nothing OrElse bridgeAxis.DWGEntity Is Nothing Then
      Throw New ArgumentNullException(NameOf(bridgeAxis))
    End If

    Dim hasMetadata As Boolean = BridgeConeParametersStore.HasAny(bridgeAxis.DWGEntity)
    Dim hasDesigns As Boolean = BridgeConeDesignParametersStore.HasAny(bridgeAxis.DWGEntity)
    Dim objects As Dictionary(Of StructureElement.typeObject,
                                   List(Of StructureElement)) =
        If(bridge Is Nothing, Nothing, bridge.getBridgeObjects(bridgeAxis.DWGEntity))
    ' The incompatibility check comes after reading objects but before any builder preflight, so
    ' mixed data fails first.
    If hasMetadata AndAlso hasDesigns Then
      Throw New InvalidDataException("У сооружения одновременно найдены несовместимые наборы параметров конусов.")
    End If
    If hasDesigns Then
      BridgeConeDesignBuilder.Preflight(root, bridgeAxis, objects, False)
    Else
      BridgeConeDesignBuilder.Preflight(root, bridgeAxis, objects, False)
      ' Legacy unowned lines are searched with the bridge when it is known and model-wide
      ' otherwise.
      If Not hasMetadata AndAlso
          If(bridge Is Nothing,
             BridgeConeRebuilder.HasLegacyUnownedLines(root),
             BridgeConeRebuilder.HasLegacyUnownedLines(root, bridge)) Then
        Throw New InvalidOperationException("Ранее созданные конусы не содержат данных для пересчета. Пересоздайте конусы один раз.")
      End If
      BridgeConeRebuilder.Preflight(root, bridgeAxis)
    End If
  End Sub

  ''' <summary>
  ''' Rebuilds monolith sections in one of two ways. With stored parameters, it reconciles them
  ''' against the current beams, builds, and saves the reconciled set back to the axis. Without
  ''' them, it falls back to CreateMonolithingBeams using fullMonolith. A damaged parameter record
  ''' throws instead of falling back.
  ''' </summary>
  Friend Shared Sub RebuildBeamMonolith(
      root As MirobexBridgesModel,
      bridgeAxis As StructureElement,
      bridge As Bridges,
      objects As Dictionary(Of StructureElement.typeObject,
                                   List(Of StructureElement)),
      fullMonolith As Boolean,
      templateXml As String)
    Dim beams As Dictionary(Of Integer,
                                Dictionary(Of Integer,
                                               StructureElement)) =
        bridge.getBeams(objects)
    ' The monolith depends on beams, so an empty beam map is an error and nothing is built.
    If beams Is Nothing OrElse beams.Count = 0 Then
      Throw New InvalidOperationException("Нельзя перестроить омоноличивание: балки сооружения не найдены.")
    End If

    Dim meta As BridgeMonolithParameters = Nothing
    Dim errorText As String = Nothing
    If BridgeMonolithParametersStore.TryLoadFromAxis(bridgeAxis.DWGEntity, meta, errorText) Then
      meta = BridgeMonolithGeometry.Reconcile(meta, beams)
      BridgeMonolithBuilder.Build(root.Drawing, bridgeAxis.IdStructure, beams, objects, meta, templateXml)
      ' The reconciled parameters are saved after a successful build, so the axis matches the
      ' geometry just produced.
      BridgeMonolithParametersStore.SaveToAxis(bridgeAxis.DWGEntity, meta)
      Return
    End If
    If Not String.IsNullOrWhiteSpace(errorText) Then
      Throw New InvalidDataException(errorText)
    End If
    If Not bridge.CreateMonolithingBeams(root.Drawing, beams, bridgeAxis.IdStructure, objects,
                                         True, templateXml, fullMonolith, 0) Then
      Throw New InvalidOperationException("Не удалось перестроить участки омоноличивания балок.")
    End If
  End Sub

  ''' <summary>
  ''' Reads the placement offsets of each conditional row from the beam in the lowest-numbered span.
  ''' Element 0 is later used as the alignment offset and element 1 as the surface offset. Example:
  ''' rows 1 and 2, and span 1's row-1 beam giving -3.5 and 0.12, stores offsets(1) = {-3.5, 0.12}.
  ''' </summary>
  Friend Shared Function CaptureRowOffsets(
      bridge As Bridges,
      beams As Dictionary(Of Integer,
                                    Dictionary(Of Integer,
                                                    StructureElement))) _
      As Dictionary(Of Integer, Double())
    ValidateBridgeBeams(bridge, beams)
    ' Only the span with the smallest key is read; ValidateBridgeBeams has already checked that
    ' every span has every row.
    Dim firstRow As Dictionary(Of Integer,
                                    StructureElement) =
        beams.OrderBy(Function(pair) pair.Key).First().Value
    Dim offsets As New Dictionary(Of Integer, Double())()
    For Each rowNumber In bridge.getConditionalRows().Keys
      If Not firstRow.ContainsKey(rowNumber) OrElse firstRow(rowNumber) Is Nothing Then
        Throw New InvalidOperationException(
            "Не найдена исходная балка ряда №" & rowNumber.ToString() & ".")
      End If
      Dim beam = firstRow(rowNumber).getBeamI()
      If beam Is Nothing Then
        Throw New InvalidOperationException(
            "Параметры исходной балки ряда №" & rowNumber.ToString() & " повреждены.")
      End If
      Dim values() As Double = Bridges.GetRebuildRowOffsets(beam)
      ' At least two finite values are required. Extra elements are dropped, and a fresh
      ' two-element array is stored so later code does not share the source array.
      If values Is Nothing OrElse values.Length < 2 OrElse
          Not IsFinite(values(0)) OrElse Not IsFinite(values(1)) Then
        Throw New InvalidOperationException(
            "Смещения балки ряда №" & rowNumber.ToString() & " некорректны.")
      End If
      offsets.Add(rowNumber, New Double() {values(0), values(1)})
    Next
    Return offsets
  End Function

  ''' <summary>
  ''' Produces one trajectory element per row without writing xrecords. An existing user-drawn
  ''' polyline is cloned and kept. Any other existing trajectory, or a missing one, is regenerated
  ''' as an offset of the alignment by the row's alignment offset and typed ProjectAlignment. Each
  ''' result's KeyParameter holds the row's offsets serialized as JSON.
  ''' </summary>
  Friend Shared Function ResolvePlacementTrajectories(
      bridgeId As String,
      alignment As Topomatic.Alg.Alignment,
      objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
      targetRowOffsets As Dictionary(Of Integer, Double())) _
      As Dictionary(Of Integer, StructureElement)
    If String.IsNullOrWhiteSpace(bridgeId) Then
      Throw New ArgumentException("Идентификатор сооружения не задан.", NameOf(bridgeId))
    End If
    If alignment Is Nothing Then Throw New ArgumentNullException(NameOf(alignment))
    If targetRowOffsets Is Nothing OrElse targetRowOffsets.Count = 0 Then
      Throw New ArgumentException("Не заданы смещения рядов балок.", NameOf(targetRowOffsets))
    End If

    Dim previousTrajectories As Dictionary(Of Integer,
                                                     StructureElement) =
        (New Bridges()).getTrajectoryPlacementBeams(objects)
    Dim resolved As New Dictionary(Of Integer,
                                         StructureElement)()
    For Each item In targetRowOffsets
      Dim rowNumber = item.Key
      Dim values = item.Value
      If values Is Nothing OrElse values.Length < 2 OrElse
          Not IsFinite(values(0)) OrElse Not IsFinite(values(1)) Then
        Throw New InvalidDataException(
            "Смещения траектории ряда №" & rowNumber.ToString() & " повреждены.")
      End If

      Dim previous As StructureElement = Nothing
      Dim parameters As TrajectoryPlacementBeams = Nothing
      Dim geometry As DwgPolyline = Nothing
      If previousTrajectories.TryGetValue(rowNumber, previous) Then
        parameters = previous.getAxisPlacementBeams()
        ' A stored row number that differs from the dictionary key means the trajectory data is
        ' damaged.
        If parameters Is Nothing OrElse parameters.NumberRows <> rowNumber Then
          Throw New InvalidDataException(
              "Параметры траектории ряда №" & rowNumber.ToString() & " повреждены.")
        End If
        If parameters.TypeTrajectory = TrajectoryPlacementBeams.TypeTrajectoryPlacementBeams.UserPolyline Then
          Dim polyline = TryCast(previous.DWGEntity, DwgPolyline)
          If polyline Is Nothing OrElse polyline.Count < 2 Then
            Throw New InvalidDataException(
                "Геометрия траектории ряда №" & rowNumber.ToString() & " повреждена.")
          End If
          ' The clone lets the resolved element carry geometry without touching the drawing
          ' entity, which is updated later by ApplyResolvedPlacementTrajectories.
          geometry = DirectCast(polyline.Clone(), DwgPolyline)
        Else
          geometry = CreateAlignmentTrajectory(alignment, values(0), rowNumber)
          parameters.TypeTrajectory = TrajectoryPlacementBeams.TypeTrajectoryPlacementBeams.ProjectAlignment
        End If
        ' A new element receives the copied metadata and the new geometry, so the existing
        ' trajectory element stays unchanged until it is applied.
        previous = CloneTrajectoryData(previous, geometry)
      Else
        ' Rows with no existing trajectory get a newly created element holding the alignment
        ' offset polyline.
        previous = TrajectoryPlacementBeams.createTrajectoryPlacementBeams(bridgeId)
        geometry = CreateAlignmentTrajectory(alignment, values(0), rowNumber)
        previous.DWGEntity = geometry
        parameters = New TrajectoryPlacementBeams(
            rowNumber,
            values(1),
            values(0),
            TrajectoryPlacementBeams.TypeTrajectoryPlacementBeams.ProjectAlignment)
      End If

      ' Whatever was read or built above, the row's captured offsets overwrite the stored ones, so
      ' the serialized parameters always match the captured offsets.
      parameters.NumberRows = rowNumber
      parameters.OffsetProjectAlignment = values(0)
      parameters.OffsetProjectSurface = values(1)
      previous.KeyParameter = Newtonsoft.Json.JsonConvert.SerializeObject(parameters)
      resolved.Add(rowNumber, previous)
    Next
    Return resolved
  End Function

  ''' <summary>
  ''' Writes resolved trajectories into the trajectory entities already in the drawing. Rows missing
  ''' from the drawing are skipped here and reach placement only through BeamRows.Trajectories. For
  ''' user polylines the vertices are copied into the existing entity; for alignment-based rows only
  ''' the parameters are replaced.
  ''' </summary>
  Friend Shared Sub ApplyResolvedPlacementTrajectories(
      objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
      resolved As Dictionary(Of Integer, StructureElement))
    If resolved Is Nothing OrElse resolved.Count = 0 Then Return
    Dim previousTrajectories = (New Bridges()).getTrajectoryPlacementBeams(objects)
    For Each pair In previousTrajectories
      Dim previous As StructureElement = Nothing
      If Not resolved.TryGetValue(pair.Key, previous) Then Continue For
      Dim trajectory = pair.Value
      Dim parameters As TrajectoryPlacementBeams = previous.getAxisPlacementBeams()
      If parameters Is Nothing Then
        Throw New InvalidDataException(
            "Параметры траектории ряда №" & pair.Key.ToString() & " повреждены.")
      End If
      If parameters.TypeTrajectory = TrajectoryPlacementBeams.TypeTrajectoryPlacementBeams.UserPolyline Then
        CopyPolyline(TryCast(previous.DWGEntity, DwgPolyline),
                     TryCast(trajectory.DWGEntity, DwgPolyline),
                     pair.Key)
      End If
      trajectory.KeyParameter = previous.KeyParameter
      ' A trajectory without an entity or with a failed xrecord write throws, which inside
      ' RebuildAll leads to rollback.
      If trajectory.DWGEntity Is Nothing OrElse
         Not FuncXRecords.setXRecords(trajectory.DWGEntity,
                                      StructureElement.tableXRecords.PROJECT_STRUCTURES,
                                      trajectory,
                                      "") Then
        Throw New InvalidOperationException("Не удалось сохранить траекторию ряда №" & pair.Key.ToString() & ".")
      End If
    Next
  End Sub

  ''' <summary>
  ''' Offsets the alignment by the given distance. The result must have at least two vertices and
  ''' positive length, otherwise the row cannot be placed and the method throws.
  ''' </summary>
  Private Shared Function CreateAlignmentTrajectory(
      alignment As Topomatic.Alg.Alignment,
      offset As Double,
      rowNumber As Integer) As DwgPolyline
    Dim result As DwgPolyline = FuncAlignment.getPolylineOffsetByAlignment(alignment, offset)
    If result Is Nothing OrElse result.Count < 2 OrElse result.Length <= 0 Then
      Throw New InvalidOperationException(
          "Не удалось построить траекторию ряда №" & rowNumber.ToString() & " по оси трассы.")
    End If
    Return result
  End Function

  ''' <summary>
  ''' Copies the listed metadata fields into a new element bound to the given polyline; the source
  ''' element and its entity are not modified.
  ''' </summary>
  Private Shared Function CloneTrajectoryData(
      source As StructureElement,
      entity As DwgPolyline) As StructureElement
    Return New StructureElement With {
      .Label = source.Label,
      .ClassBridgeObject = source.ClassBridgeObject,
      .ClassObject = source.ClassObject,
      .Name = source.Name,
      .Description = source.Description,
      .KeyParameter = source.KeyParameter,
      .IdStructure = source.IdStructure,
      .IdElement = source.IdElement,
      .Note = source.Note,
      .DWGEntity = entity
    }
  End Function

  ''' <summary>
  ''' Replaces the target's vertices with the source's, keeping their order, and copies the closed
  ''' state and elevation. The target entity is reused, not replaced, so its identity in the drawing
  ''' is preserved.
  ''' </summary>
  Private Shared Sub CopyPolyline(
      source As DwgPolyline,
      target As DwgPolyline,
      rowNumber As Integer)
    If source Is Nothing OrElse source.Count < 2 OrElse target Is Nothing Then
      Throw New InvalidDataException(
          "Геометрия траектории ряда №" & rowNumber.ToString() & " повреждена.")
    End If
    target.Clear()
    For Each vertex In source
      target.Add(vertex)
    Next
    target.Closed = source.Closed
    target.Elevation = source.Elevation
  End Sub

  ''' <summary>
  ''' Returns Nothing when no mode is needed. Otherwise every monolith axis element must carry JSON
  ''' with a Boolean FullMonolit and a FullMonolitRecorded equal to true. All FullMonolit values
  ''' must agree. Example: true, true returns True; true, false throws.
  ''' </summary>
  Friend Shared Function ReadMonolithMode(
      objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
      required As Boolean) As Boolean?
    If Not required Then Return Nothing
    If objects Is Nothing OrElse Not objects.ContainsKey(StructureElement.typeObject.axisSiteMonolitBeams) OrElse
        objects(StructureElement.typeObject.axisSiteMonolitBeams) Is Nothing OrElse
        objects(StructureElement.typeObject.axisSiteMonolitBeams).Count = 0 Then
      Throw New InvalidOperationException("Не найдены сохраненные параметры омоноличивания балок.")
    End If

    Dim mode As Boolean? = Nothing
    For Each item In objects(StructureElement.typeObject.axisSiteMonolitBeams)
      If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.KeyParameter) Then
        Throw New InvalidOperationException("Параметры омоноличивания балок повреждены.")
      End If

      Dim json As JObject
      Try
        json = JObject.Parse(item.KeyParameter)
      Catch ex As Exception
        Throw New InvalidDataException("Параметры омоноличивания балок повреждены.", ex)
      End Try

      ' Property names are matched without regard to case.
      Dim fullMonolit As JToken = json.GetValue("FullMonolit", StringComparison.OrdinalIgnoreCase)
      Dim recorded As JToken = json.GetValue("FullMonolitRecorded", StringComparison.OrdinalIgnoreCase)
      ' A missing or non-Boolean value, or a recorded flag that is false, marks data saved without
      ' a mode, and the user must recreate the monolith.
      If fullMonolit Is Nothing OrElse fullMonolit.Type <> JTokenType.Boolean OrElse
          recorded Is Nothing OrElse recorded.Type <> JTokenType.Boolean OrElse
          Not recorded.Value(Of Boolean)() Then
        Throw New InvalidOperationException(
            "Для старых участков омоноличивания не сохранен режим построения. Пересоздайте омоноличивание один раз.")
      End If

      Dim value As Boolean = fullMonolit.Value(Of Boolean)()
      If mode.HasValue AndAlso mode.Value <> value Then
        Throw New InvalidOperationException("У участков омоноличивания сохранены разные режимы построения.")
      End If
      mode = value
    Next

    If mode.HasValue Then Return mode
    Throw New InvalidOperationException("Не найдены параметры омоноличивания балок.")
  End Function

  ''' <summary>
  ''' Returns Nothing only when the parameters are absent and not required. A load error always
  ''' throws, and absence throws when required is True.
  ''' </summary>
  Private Shared Function LoadDeckParameters(axis As StructureElement, required As Boolean) As BridgeDeckParameters
    Dim parameters As BridgeDeckParameters = Nothing
    Dim errorText As String = Nothing
    If Not BridgeDeckParametersStore.TryLoadFromAxis(axis.DWGEntity, parameters, errorText) Then
      If Not String.IsNullOrWhiteSpace(errorText) Then Throw New InvalidDataException(errorText)
      If required Then Throw New InvalidDataException("Параметры мостового полотна не найдены.")
      Return Nothing
    End If
    Return parameters
  End Function

  Friend Shared Sub PreflightSurfaces(
      root As MirobexBridgesModel,
      bridgeId As String,
      bridge As Bridges,
      plan As BridgeRebuildPlan,
      deckParameters As BridgeDeckParameters)
    ' Deck parameters are checked whenever present, even if no beams or supports will be rebuilt.
    If deckParameters IsNot Nothing Then BridgeDeckGeometry.ValidateForBuild(deckParameters)
    ' The surface checks below matter only for beams and supports, so any other layout returns
    ' here.
    If Not plan.HasBeams AndAlso Not plan.HasPhysicalSupports Then Return

    Dim surfaceReference As String = FuncSurface.getBeamSurfaceReference(bridgeId, bridge)
    ' A blank reference means the alignment's longitudinal profile is used, so that profile must
    ' exist.
    If String.IsNullOrWhiteSpace(surfaceReference) Then
      If FuncAlignment.getSurfaceToAlignment(bridge.AlignmentName) Is Nothing Then
        Throw New InvalidOperationException("Продольный профиль трассы для проектной поверхности не найден.")
      End If
    ElseIf BridgeDeckBuilder.IsSurfaceReference(surfaceReference) AndAlso
        BridgeDeckBuilder.ResolveSurface(root.Arrangement, bridgeId) Is Nothing Then
      ' A deck-surface reference that does not resolve yet is accepted when deck parameters exist,
      ' because the first deck pass in RebuildAll runs before beams and supports.
      If deckParameters Is Nothing Then Throw New InvalidOperationException("Поверхность полотна сооружения не построена.")
    Else
      ' Any other reference must name an existing surface in the arrangement.
      FuncSurface.requireSurface(root.Arrangement, surfaceReference, "Проектная поверхность")
    End If
    ' Supports also need the ground surface, but only when a name for it is set.
    If plan.HasPhysicalSupports AndAlso Not String.IsNullOrWhiteSpace(bridge.EarthSurfaceName) Then
      FuncSurface.requireSurface(root.Arrangement, bridge.EarthSurfaceName, "Поверхность земли")
    End If
  End Sub

  ''' <summary>
  ''' Replaces all beams and support axes with newly placed ones. It requires a defining support
  ''' axis drawn as a line with positive length, removes the old support axes and beams, and places
  ''' new ones under a scope that keeps the captured row offsets. It then validates the rebuilt
  ''' beams.
  ''' </summary>
  Private Shared Sub RebuildBeams(
      projectBridge As ProjectBridge,
      bridge As Bridges,
      bridgeAxis As StructureElement,
      rows As BeamRows,
      objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
      templateXml As String)
    If rows Is Nothing OrElse rows.Beams Is Nothing OrElse rows.Beams.Count = 0 Then
      Throw New InvalidOperationException("Балки сооружения не найдены.")
    End If

    Dim pillarAxis = Pillar.GetDefiningAxis(objects)
    Dim pillarLine = If(pillarAxis Is Nothing, Nothing, TryCast(pillarAxis.DWGEntity, DwgLine))
    If pillarLine Is Nothing OrElse pillarLine.Length <= 0 Then
      Throw New InvalidOperationException("Определяющая ось опоры не найдена.")
    End If

    ' The defining axis line is read before old support axes are removed, since the removal may
    ' delete that entity.
    Pillar.removeAxisPillarFromBridge(bridge, objects)
    BeamI.removeBeamsFromBridge(bridge, objects)
    ' The scope covers only the placement call, so the captured offsets apply to the new beams and
    ' nowhere else.
    Using BridgeBeamOffsetPreservationScope.Begin(rows.RowOffsets)
      projectBridge.PlacementStructureBeams(bridgeAxis,
                                            rows.Beams,
                                            pillarLine,
                                            rows.Pillars,
                                            rows.Trajectories,
                                            objects,
                                            "",
                                            templateXml)
    End Using
    ' Objects are re-read because placement created new entities; the rebuilt layout must pass the
    ' same checks as the original.
    Dim rebuiltObjects = bridge.getBridgeObjects(bridgeAxis.DWGEntity)
    Dim rebuiltBeams = bridge.getBeams(rebuiltObjects)
    ValidateBridgeBeams(bridge, rebuiltBeams)
  End Sub

  ''' <summary>
  ''' Builds the tables for beam placement from the lowest-numbered span, with rows sorted by row
  ''' number. LastRows holds the first and last rows in columns 0 and 1. MiddleRows holds the rows
  ''' between them, and stays Nothing when there are only two rows. At least two rows and two
  ''' support axes are required.
  ''' </summary>
  Private Shared Function PrepareBeamRows(
      bridge As Bridges,
      objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
      trajectories As Dictionary(Of Integer, StructureElement),
      rowOffsets As Dictionary(Of Integer, Double())) As BeamRows
    Dim beams As Dictionary(Of Integer,
                                   Dictionary(Of Integer,
                                                   StructureElement)) =
        bridge.getBeams(objects)
    ValidateBridgeBeams(bridge, beams)

    Dim rowBeams = beams.OrderBy(Function(pair) pair.Key).First().Value
    Dim sortedBeams As List(Of KeyValuePair(Of Integer,
                                               StructureElement)) =
        rowBeams.OrderBy(Function(pair) pair.Key).ToList()
    If sortedBeams.Count < 2 Then
      Throw New InvalidOperationException("Для перестроения нужны как минимум два ряда балок.")
    End If

    Dim rows As BeamRows = New BeamRows With {
      .LastRows = New String(4, 1) {},
      .Beams = beams,
      .Pillars = bridge.getPillars(objects, ""),
      .RowOffsets = rowOffsets,
      .Trajectories = trajectories
    }

    If rows.Pillars Is Nothing OrElse rows.Pillars.Count < 2 Then
      Throw New InvalidOperationException("Для перестроения требуется не менее двух осей опор.")
    End If

    FillRow(rows.LastRows, 0, sortedBeams.First().Value, objects, trajectories)
    FillRow(rows.LastRows, 1, sortedBeams.Last().Value, objects, trajectories)

    If sortedBeams.Count > 2 Then
      ' VB array bounds are inclusive, so upper bound Count - 3 gives Count - 2 columns. Example:
      ' four rows (1, 2, 3, 4) give LastRows columns for rows 1 and 4, and a two-column MiddleRows
      ' for rows 2 and 3.
      rows.MiddleRows = New String(4, sortedBeams.Count - 3) {}
      For rowIndex As Integer = 1 To sortedBeams.Count - 2
        FillRow(rows.MiddleRows, rowIndex - 1, sortedBeams(rowIndex).Value, objects, trajectories)
      Next
    End If

    Return rows
  End Function

  ''' <summary>
  ''' Fills one column of a 5-row table. Row 0 holds the row number, rows 1 and 2 hold the alignment
  ''' and surface offsets from the resolved trajectory, and rows 3 and 4 hold the object ID and
  ''' element ID of a polyline trajectory in the drawing, or blanks when there is none.
  ''' </summary>
  Private Shared Sub FillRow(
      target As String(,),
      column As Integer,
      data As StructureElement,
      objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
      trajectories As Dictionary(Of Integer, StructureElement))
    If data Is Nothing Then Throw New InvalidOperationException("Параметры ряда балок не найдены.")
    Dim beam As BeamI = data.getBeamI()
    If beam Is Nothing Then Throw New InvalidOperationException("Параметры ряда балок повреждены.")

    Dim trajectory As StructureElement = Nothing
    If trajectories Is Nothing OrElse Not trajectories.TryGetValue(beam.numberRow, trajectory) OrElse
       trajectory Is Nothing Then
      Throw New InvalidOperationException("Не найдена траектория ряда №" & beam.numberRow.ToString() & ".")
    End If
    Dim parameters As TrajectoryPlacementBeams = trajectory.getAxisPlacementBeams()
    If parameters Is Nothing Then
      Throw New InvalidDataException(
          "Параметры траектории ряда №" & beam.numberRow.ToString() & " повреждены.")
    End If

    ' The invariant culture keeps the decimal point independent of locale, and "R" formatting lets
    ' the offsets parse back to the same Double values.
    target(0, column) = beam.numberRow.ToString(Globalization.CultureInfo.InvariantCulture)
    target(1, column) = parameters.OffsetProjectAlignment.ToString(
        "R", Globalization.CultureInfo.InvariantCulture)
    target(2, column) = parameters.OffsetProjectSurface.ToString(
        "R", Globalization.CultureInfo.InvariantCulture)
    target(3, column) = String.Empty
    target(4, column) = String.Empty

    ' The IDs come from the drawing objects, not from the resolved trajectories, so a row whose
    ' trajectory has no drawing entity keeps both cells blank.
    Dim polylineTrajectory = TrajectoryPlacementBeams.getTrajectoryPlacementBeams(objects, beam.numberRow)
    If polylineTrajectory IsNot Nothing AndAlso TypeOf polylineTrajectory.DWGEntity Is DwgPolyline Then
      target(3, column) = CStr(polylineTrajectory.DWGEntity.ObjectID)
      target(4, column) = polylineTrajectory.IdElement
    End If
  End Sub

  ''' <summary>
  ''' Throws unless the bridge has finite placement values, positive left and right widths and at
  ''' least one conditional row. Every span from 1 to ProletCount must also have a beam for every
  ''' row, each with a model and an album name. Example: three spans and rows {1, 2} give six beam
  ''' checks; zero spans skip the loop.
  ''' </summary>
  Private Shared Sub ValidateBridgeBeams(
      bridge As Bridges,
      beams As Dictionary(Of Integer,
                                    Dictionary(Of Integer,
                                                    StructureElement)))
    If bridge Is Nothing Then Throw New InvalidOperationException("Свойства мостового сооружения не найдены.")
    Bridges.EnsureFinitePlacementValues(bridge)
    If bridge.LeftStructureWidth <= 0 OrElse bridge.RightStructureWidth <= 0 Then
      Throw New InvalidOperationException("Ширина мостового сооружения не задана.")
    End If
    Dim rows = bridge.getConditionalRows()
    If rows Is Nothing OrElse rows.Count = 0 Then Throw New InvalidOperationException("Не заданы ряды балок.")
    If beams Is Nothing Then Throw New InvalidOperationException("Балки сооружения не найдены.")

    Dim propCount As Integer = bridge.ProletCount
    For propNumber = 1 To propCount
      If Not beams.ContainsKey(propNumber) OrElse beams(propNumber) Is Nothing Then
        Throw New InvalidOperationException("Не назначены балки для пролета №" & propNumber.ToString() & ".")
      End If
      For Each rowNumber In rows.Keys
        If Not beams(propNumber).ContainsKey(rowNumber) OrElse beams(propNumber)(rowNumber) Is Nothing Then
          Throw New InvalidOperationException(
              "Не назначена балка для пролета №" & propNumber.ToString() &
              ", ряда №" & rowNumber.ToString() & ".")
        End If
        Dim beam = beams(propNumber)(rowNumber).getBeamI()
        If beam Is Nothing OrElse
            String.IsNullOrWhiteSpace(beam.model) OrElse
            String.IsNullOrWhiteSpace(beam.nameAlbum) Then
          Throw New InvalidOperationException(
              "Параметры балки пролета №" & propNumber.ToString() &
              ", ряда №" & rowNumber.ToString() & " неполны.")
        End If
      Next
    Next
  End Sub

  ''' <summary>
  ''' Reloads the model from the start of the snapshot and rebinds the plan compound layer. If that
  ''' fails, throws an AggregateException holding the build failure and the rollback failure,
  ''' without the tag. If it succeeds, optionally tags the build exception and rethrows it with its
  ''' original stack trace. It never returns normally.
  ''' </summary>
  Private Shared Sub Rollback(root As MirobexBridgesModel, snapshot As MemoryStream, buildFailure As Exception,
                              Optional markCompleted As Boolean = False)
    Dim rollbackFailure As Exception = Nothing
    Try
      snapshot.Position = 0
      root.NativeLoadFromStream(snapshot)
      BridgePlanCompoundLayer.RebindModel(root)
    Catch ex As Exception
      rollbackFailure = ex
    End Try
    If rollbackFailure IsNot Nothing Then
      Throw New AggregateException(buildFailure, rollbackFailure)
    End If
    If markCompleted Then
      buildFailure.Data("Mirobex.ModelRollbackCompleted") = True
    End If
    ExceptionDispatchInfo.Capture(buildFailure).Throw()
  End Sub

  ''' <summary>
  ''' True only for ordinary numbers; NaN and both infinities return False.
  ''' </summary>
  Private Shared Function IsFinite(value As Double) As Boolean
    Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
  End Function

  ''' <summary>
  ''' Carries the prepared beam data from PrepareBeamRows, during the read-only phase, to
  ''' RebuildBeams in the mutation phase.
  ''' </summary>
  Private NotInheritable Class BeamRows
    ''' <summary>
    ''' Five rows by two columns, holding the first and last beam rows in the layout FillRow writes.
    ''' </summary>
    Friend LastRows As String(,)
    ''' <summary>
    ''' Five rows by one column per middle beam row; Nothing when the bridge has exactly two rows.
    ''' </summary>
    Friend MiddleRows As String(,)
    Friend Beams As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement))
    Friend Pillars As Dictionary(Of Integer, List(Of StructureElement))
    Friend RowOffsets As Dictionary(Of Integer, Double())
    Friend Trajectories As Dictionary(Of Integer, StructureElement)
  End Class

End Class
