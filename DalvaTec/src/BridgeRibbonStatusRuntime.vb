' Keeps a ribbon status display up to date with how many bridge elements are built for one bridge,
' refreshing on a WinForms timer every 900 ms. Start creates at most one instance, on the WPF
' dispatcher thread when there is one, and keeps it in a lock-guarded shared field. On each tick,
' it finds the bridge model of the active plan window and subscribes to that model's drawing and
' surface events so that edits mark a snapshot dirty. When the snapshot is dirty, it rescans the
' active space into facts and axis records. It then picks the target axis from the bridges palette
' selection, or the only axis present, and pushes per-topic counts to the presentation adapter.
' Dispose is also triggered by application or process exit, and it unhooks every handler and
' releases the shared slot.
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Windows
Imports System.Windows.Threading
Imports Topomatic.ApplicationPlatform
Imports Topomatic.Cad.View
Imports Topomatic.Dwg.Entities
Imports Topomatic.FoundationClasses
Imports Topomatic.Sfc
Imports Topomatic.Visualization.Runtime

Friend NotInheritable Class BridgeRibbonStatusRuntime
    Implements System.IDisposable

    Private Const RefreshIntervalMilliseconds As Integer = 900
    ''' <summary>
    ''' The single running instance, set and cleared only under StartLock, so Start never creates a
    ''' second one and Dispose clears it only while it still points at this instance.
    ''' </summary>
    Private Shared current As BridgeRibbonStatusRuntime
    Private Shared ReadOnly StartLock As New Object()

    Private ReadOnly cadViewProvider As Func(Of CadView)
    Private ReadOnly paletteProvider As Func(Of PanelProjectBridge)
    Private ReadOnly timer As System.Windows.Forms.Timer
    Private ReadOnly presentation As New BridgeRibbonPresentationAdapter()

    ''' <summary>
    ''' Drawing, surface and model captured by SetContext; Refresh compares them by reference with
    ''' the active model so a replaced drawing or surface also causes resubscription.
    ''' </summary>
    Private drawing As Topomatic.Dwg.Drawing
    Private surface As Topomatic.Sfc.Surface
    Private root As MirobexBridgesModel
    ''' <summary>
    ''' Snapshot from the last RebuildSnapshot; both lists are replaced as a whole and are otherwise
    ''' only emptied by SetContext.
    ''' </summary>
    Private facts As New List(Of BridgeRibbonBuildFact)()
    Private axes As New List(Of AxisRecord)()
    ''' <summary>
    ''' Last status dictionary built; pushed again on every tick until the snapshot, the target
    ''' bridge id or the context changes.
    ''' </summary>
    Private cachedStatus As IDictionary(Of String, BridgeRibbonTopicPresentation)
    Private selectedBridgeId As String = String.Empty
    ''' <summary>
    ''' Set by drawing and surface events; starts True so the first tick with a model builds a
    ''' snapshot.
    ''' </summary>
    Private dirty As Boolean = True
    ''' <summary>
    ''' Postpones the rebuild by one tick after a BeforeRemoveEntity notice, when the entity being
    ''' removed is still in the drawing.
    ''' </summary>
    Private deferSnapshot As Boolean
    ''' <summary>
    ''' Blocks a tick from entering Refresh while a previous one is still inside it.
    ''' </summary>
    Private busy As Boolean
    Private disposed As Boolean
    ''' <summary>
    ''' Limits tracing to the first failure in a run of failing ticks; a successful refresh resets
    ''' it.
    ''' </summary>
    Private errorReported As Boolean

    ''' <summary>
    ''' Hooks the timer, help-selection, process-exit and WPF exit handlers and then starts the
    ''' timer; Dispose removes exactly this set.
    ''' </summary>
    Private Sub New(cadViewProvider As Func(Of CadView), paletteProvider As Func(Of PanelProjectBridge))
        Me.cadViewProvider = cadViewProvider
        Me.paletteProvider = paletteProvider
        timer = New System.Windows.Forms.Timer() With {.Interval = RefreshIntervalMilliseconds}
        AddHandler timer.Tick, AddressOf OnTimerTick
        AddHandler BridgeHelpSelection.SelectedTargetChanged, AddressOf OnHelpSelectionChanged
        AddHandler AppDomain.CurrentDomain.ProcessExit, AddressOf OnProcessExit
        If System.Windows.Application.Current IsNot Nothing Then
            AddHandler System.Windows.Application.Current.Exit, AddressOf OnApplicationExit
        End If
        timer.Start()
    End Sub

    ''' <summary>
    ''' Null providers are ignored. Called off the dispatcher thread, it reposts itself there and
    ''' returns, so construction and the WinForms timer end up on that thread. A call while an
    ''' instance exists does nothing. A constructor failure is only traced and leaves current
    ''' Nothing, so a later call can retry.
    ''' </summary>
    Friend Shared Sub Start(cadViewProvider As Func(Of CadView), paletteProvider As Func(Of PanelProjectBridge))
        If cadViewProvider Is Nothing OrElse paletteProvider Is Nothing Then
            Return
        End If

        Dim dispatcher = If(System.Windows.Application.Current Is Nothing, Nothing, System.Windows.Application.Current.Dispatcher)
        If dispatcher IsNot Nothing AndAlso Not dispatcher.CheckAccess() Then
            dispatcher.BeginInvoke(DispatcherPriority.Normal, New Action(Sub() Start(cadViewProvider, paletteProvider)))
            Return
        End If

        SyncLock StartLock
            If current IsNot Nothing Then
                Return
            End If

            Try
                current = New BridgeRibbonStatusRuntime(cadViewProvider, paletteProvider)
            Catch ex As Exception
                Trace.WriteLine("Bridge ribbon status was not started: " & ex.Message)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Any exception from Refresh clears the ribbon instead of leaving stale counts, and the busy
    ''' flag is released in Finally so the next tick can run.
    ''' </summary>
    Private Sub OnTimerTick(sender As Object, e As EventArgs)
        If disposed OrElse busy Then
            Return
        End If

        busy = True
        Try
            Refresh()
            errorReported = False
        Catch ex As Exception
            presentation.Clear()
            If Not errorReported Then
                Trace.WriteLine("Bridge ribbon status is unavailable: " & ex.Message)
                errorReported = True
            End If
        Finally
            busy = False
        End Try
    End Sub

    ''' <summary>
    ''' The order matters: the context is synced first, which sets dirty; the snapshot is then
    ''' rebuilt if dirty; only after that are the target axis and status resolved against the fresh
    ''' axes and facts.
    ''' </summary>
    Private Sub Refresh()
        ' Until the host is ready, ticks leave whatever is shown untouched.
        If ApplicationHost.Current Is Nothing OrElse
           Not ApplicationHost.Current.ReadyForAsyncWork Then
            Return
        End If

        Dim activeRoot = ResolveActiveRoot()
        ' With no usable model, the old drawing is unhooked and the display emptied.
        If activeRoot Is Nothing OrElse activeRoot.Drawing Is Nothing OrElse activeRoot.Surface Is Nothing Then
            SetContext(Nothing)
            presentation.Clear()
            Return
        End If

        If Not ReferenceEquals(activeRoot, root) OrElse
           Not ReferenceEquals(activeRoot.Drawing, drawing) OrElse
           Not ReferenceEquals(activeRoot.Surface, surface) Then
            SetContext(activeRoot)
        End If

        Dim snapshotChanged = False
        If dirty Then
            ' After a removal notice the whole tick is skipped; dirty stays True, so the following
            ' tick rebuilds.
            If deferSnapshot Then
                deferSnapshot = False
                Return
            End If
            RebuildSnapshot()
            snapshotChanged = True
        End If

        Dim ambiguous As Boolean
        ' A null target with ambiguous True means several axes and no usable palette selection, so
        ' every topic shows the instruction to pick a structure; with no axes the display is
        ' simply cleared.
        Dim target = ResolveTargetAxis(ambiguous)
        If target Is Nothing Then
            selectedBridgeId = String.Empty
            If ambiguous Then
                cachedStatus = CreateInstructionStatus("Выберите сооружение в палитре «Мосты», чтобы показать статус построения.")
                presentation.Update(cachedStatus)
            Else
                cachedStatus = Nothing
                presentation.Clear()
            End If
            Return
        End If

        ' An axis whose IdStructure is not a GUID gives an empty id, and the display is cleared
        ' rather than counting against an empty id.
        Dim bridgeId = CanonicalBridgeId(target.Data.IdStructure)
        If bridgeId.Length = 0 Then
            selectedBridgeId = String.Empty
            cachedStatus = Nothing
            presentation.Clear()
            Return
        End If

        ' The status is recomputed only when the snapshot was rebuilt this tick, the target bridge
        ' switched or nothing is cached.
        If snapshotChanged OrElse
           Not String.Equals(selectedBridgeId, bridgeId, StringComparison.Ordinal) OrElse
           cachedStatus Is Nothing Then
            selectedBridgeId = bridgeId
            cachedStatus = CreateBuildStatus(target, bridgeId)
        End If

        dirty = False
        presentation.Update(cachedStatus)
    End Sub

    ''' <summary>
    ''' Returns a model only when the active document of the active project is a plan window that
    ''' belongs to that project. For a framed window, the active frame must host a CadView, which
    ''' then replaces the provider's view. Any exception counts as no model.
    ''' </summary>
    Private Function ResolveActiveRoot() As MirobexBridgesModel
        Try
            If ApplicationHost.Current Is Nothing Then
                Return Nothing
            End If

            Dim project = ApplicationHost.Current.ActiveProject
            If project Is Nothing Then
                Return Nothing
            End If

            Dim window = project.ActiveDocument
            If window Is Nothing OrElse
               window.UID <> Consts.PlanWindow OrElse
               Not ReferenceEquals(window.Project, project) Then
                Return Nothing
            End If

            Dim cadView = cadViewProvider()
            Dim framable = TryCast(window, IFramableDocumentWindow)
            If framable IsNot Nothing AndAlso framable.ActiveFrame IsNot Nothing Then
                Dim frameView = TryCast(framable.ActiveFrame.Control, CadView)
                If frameView Is Nothing Then
                    Return Nothing
                End If
                cadView = frameView
            End If

            Dim compoundLayer = BridgePlanContextResolver.Resolve(cadView)
            Return If(compoundLayer Is Nothing, Nothing, compoundLayer.BridgeModel)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Detaches first, so handlers never stack on the same drawing, then resets the snapshot and
    ''' cache and sets dirty so Refresh rebuilds for the new model; passing Nothing only unhooks and
    ''' clears.
    ''' </summary>
    Private Sub SetContext(value As MirobexBridgesModel)
        DetachContext()
        root = value
        If root IsNot Nothing Then
            drawing = root.Drawing
            surface = root.Surface
            AddHandler drawing.AfterAddEntity, AddressOf OnDrawingChanged
            AddHandler drawing.ModifyEntity, AddressOf OnDrawingChanged
            AddHandler drawing.BeforeRemoveEntity, AddressOf OnBeforeRemoveEntity
            AddHandler drawing.AfterUpdate, AddressOf OnDrawingChanged
            AddHandler surface.Changed, AddressOf OnSurfaceChanged
            AddHandler surface.Undo, AddressOf OnSurfaceChanged
        End If
        facts.Clear()
        axes.Clear()
        selectedBridgeId = String.Empty
        cachedStatus = Nothing
        dirty = True
        deferSnapshot = False
    End Sub

    ''' <summary>
    ''' Removes the handlers SetContext added; each group is null-checked, so it can run when
    ''' nothing is attached.
    ''' </summary>
    Private Sub DetachContext()
        If drawing IsNot Nothing Then
            RemoveHandler drawing.AfterAddEntity, AddressOf OnDrawingChanged
            RemoveHandler drawing.ModifyEntity, AddressOf OnDrawingChanged
            RemoveHandler drawing.BeforeRemoveEntity, AddressOf OnBeforeRemoveEntity
            RemoveHandler drawing.AfterUpdate, AddressOf OnDrawingChanged
        End If

        If surface IsNot Nothing Then
            RemoveHandler surface.Changed, AddressOf OnSurfaceChanged
            RemoveHandler surface.Undo, AddressOf OnSurfaceChanged
        End If

        drawing = Nothing
        surface = Nothing
        root = Nothing
    End Sub

    ''' <summary>
    ''' Scans every entity in the active space and keeps only those that carry structure data. Each
    ''' kept entity becomes a fact, and bridge axes are also collected into their own list for
    ''' ResolveTargetAxis.
    ''' </summary>
    Private Sub RebuildSnapshot()
        Dim nextFacts As New List(Of BridgeRibbonBuildFact)()
        Dim nextAxes As New List(Of AxisRecord)()

        For Each entity In drawing.ActiveSpace.Entities
            Dim data As StructureElement = Nothing
            If Not BridgeTaggedEntityIndex.TryReadStructureData(entity, data) Then
                Continue For
            End If

            If data.Name = StructureElement.typeObject.axisBridge Then
                nextAxes.Add(New AxisRecord(entity, data))
            End If

            ' Type 104 and the physical support types carry a support number; a failed read falls
            ' back to 0, and every other type keeps 0.
            Dim typeCode = CInt(data.Name)
            Dim supportId = 0
            If typeCode = 104 OrElse IsSupportPhysicalType(typeCode) Then
                Try
                    supportId = SupportDrawingSourceAdapter.ReadSupportNumber(data, typeCode = 104)
                Catch
                    supportId = 0
                End Try
            End If

            nextFacts.Add(New BridgeRibbonBuildFact(
                entity.ObjectID.ToString(),
                data.IdStructure,
                typeCode,
                TypeOf entity Is DwgModel3DElement,
                supportId,
                CInt(data.ClassObject)))
        Next

        ' The new lists are assigned only after the scan completes, so an exception mid-scan
        ' leaves the previous snapshot in place.
        facts = nextFacts
        axes = nextAxes
        dirty = False
    End Sub

    ''' <summary>
    ''' Looks for the bridges palette among the main form's common windows, then falls back to
    ''' paletteProvider. A palette selection counts only if its entity belongs to the current
    ''' drawing's active space and is one of the snapshot axes. Otherwise a lone axis is picked
    ''' automatically. For example, three axes and no selection return Nothing with ambiguous True,
    ''' and zero axes return Nothing with ambiguous False.
    ''' </summary>
    Private Function ResolveTargetAxis(ByRef ambiguous As Boolean) As AxisRecord
        ambiguous = False
        Dim palette As PanelProjectBridge = Nothing
        Try
            Dim paletteWindow As ICommonWindow = Nothing
            If ApplicationHost.Current IsNot Nothing AndAlso
               ApplicationHost.Current.MainForm IsNot Nothing AndAlso
               ApplicationHost.Current.MainForm.CommonWindows.TryGetValue(RopExample1.RopExample1Module.PaletteWindowId, paletteWindow) AndAlso
               paletteWindow IsNot Nothing Then
                palette = TryCast(paletteWindow.UserControl, PanelProjectBridge)
            End If
        Catch
            palette = Nothing
        End Try

        If palette Is Nothing Then
            Try
                palette = paletteProvider()
            Catch
                palette = Nothing
            End Try
        End If

        If palette IsNot Nothing Then
            Try
                Dim selectedAxis As StructureElement = Nothing
                If palette.TryGetSelectedBridgeAxis(selectedAxis) AndAlso
                   selectedAxis IsNot Nothing AndAlso
                   selectedAxis.DWGEntity IsNot Nothing AndAlso
                   ReferenceEquals(selectedAxis.DWGEntity.Drawing, drawing) AndAlso
                   drawing.ActiveSpace.Entities.Contains(selectedAxis.DWGEntity) Then
                    Dim match = axes.FirstOrDefault(Function(item) ReferenceEquals(item.Entity, selectedAxis.DWGEntity))
                    If match IsNot Nothing Then
                        Return match
                    End If
                End If
            Catch
            End Try
        End If

        ' Palette lookup errors and unmatched selections fall through to this axis-count rule.
        If axes.Count = 1 Then
            Return axes(0)
        End If
        ambiguous = axes.Count > 1
        Return Nothing
    End Function

    ''' <summary>
    ''' Eight topics are counted from snapshot facts for this bridge id. Cones are counted from
    ''' stored cone parameters against the surface's structure lines, and when that fails the topic
    ''' shows an error text flagged False instead of a count.
    ''' </summary>
    Private Function CreateBuildStatus(axis As AxisRecord, bridgeId As String) As IDictionary(Of String, BridgeRibbonTopicPresentation)
        Dim result = New Dictionary(Of String, BridgeRibbonTopicPresentation)(StringComparer.Ordinal)
        AddCount(result, "beams", "Балок", BridgeRibbonBuildStatus.Count(facts, bridgeId, "beams"))
        AddCount(result, "pavement", "Объектов дорожной одежды", BridgeRibbonBuildStatus.Count(facts, bridgeId, "pavement"))
        AddCount(result, "middle", "Промежуточных опор с построенными элементами", BridgeRibbonBuildStatus.Count(facts, bridgeId, "middle"))
        AddCount(result, "end", "Крайних опор с построенными элементами", BridgeRibbonBuildStatus.Count(facts, bridgeId, "end"))
        AddCount(result, "monolith", "Участков омоноличивания", BridgeRibbonBuildStatus.Count(facts, bridgeId, "monolith"))
        AddCount(result, "slab", "Монолитных плит", BridgeRibbonBuildStatus.Count(facts, bridgeId, "slab"))
        AddCount(result, "transition", "Переходных плит", BridgeRibbonBuildStatus.Count(facts, bridgeId, "transition"))
        AddCount(result, "fence", "Элементов ограждения", BridgeRibbonBuildStatus.Count(facts, bridgeId, "fence"))

        Dim coneCount As Integer
        If TryCountCones(axis, coneCount) Then
            AddCount(result, "cones", "Конусов", coneCount)
        Else
            result("cones") = New BridgeRibbonTopicPresentation("Статус конусов недоступен: параметры или структурные линии повреждены.", False)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Tries the first-pillar and last-pillar cone classes. A class that fails to load with a blank
    ''' reason is treated as absent and skipped, while a non-blank reason fails the whole count. For
    ''' example, if only the first class is stored, one uid set is passed to CountCones.
    ''' </summary>
    Private Function TryCountCones(axis As AxisRecord, ByRef count As Integer) As Boolean
        count = 0
        If axis Is Nothing OrElse axis.Entity Is Nothing OrElse surface Is Nothing Then
            Return False
        End If

        Dim uids As New List(Of IEnumerable(Of Integer))()
        For Each coneClass In {StructureElement.classStructure.ConeFirstPillars, StructureElement.classStructure.ConeLastPillars}
            Dim parameters As BridgeConeParameters = Nothing
            Dim reason As String = Nothing
            If BridgeConeParametersStore.TryLoad(axis.Entity, coneClass, parameters, reason) Then
                uids.Add(parameters.StructureLineUids)
            ElseIf Not String.IsNullOrWhiteSpace(reason) Then
                Return False
            End If
        Next

        Try
            ' Surface edits mark the snapshot dirty, which makes Refresh rebuild the status and so
            ' recount cones against the current structure lines.
            count = BridgeRibbonBuildStatus.CountCones(uids, surface.StructureLines.Select(Function(line) line.Uid))
            Return True
        Catch
            count = 0
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The text is the label, a colon and the count in the current culture, and the flag is True
    ''' only for positive counts: 3 beams gives "Балок: 3" flagged True, while 0 gives a flag of
    ''' False.
    ''' </summary>
    Private Shared Sub AddCount(target As IDictionary(Of String, BridgeRibbonTopicPresentation),
                                topic As String,
                                label As String,
                                count As Integer)
        target(topic) = New BridgeRibbonTopicPresentation(
            label & ": " & count.ToString(CultureInfo.CurrentCulture),
            count > 0)
    End Sub

    ''' <summary>
    ''' Covers the same nine topic keys that CreateBuildStatus fills, each with the same message and
    ''' flag False, so every ribbon item shows the instruction.
    ''' </summary>
    Private Shared Function CreateInstructionStatus(message As String) As IDictionary(Of String, BridgeRibbonTopicPresentation)
        Dim result = New Dictionary(Of String, BridgeRibbonTopicPresentation)(StringComparer.Ordinal)
        For Each topic In New String() {
            "beams",
            "pavement",
            "middle",
            "end",
            "cones",
            "monolith",
            "slab",
            "transition",
            "fence"}
            result(topic) = New BridgeRibbonTopicPresentation(message, False)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Null becomes empty and surrounding whitespace is trimmed. Any GUID text that TryParse
    ''' accepts is rewritten in lowercase hyphenated "D" form, for example
    ''' "{0A1B2C3D-0000-0000-0000-000000000001}" becomes "0a1b2c3d-0000-0000-0000-000000000001".
    ''' Non-GUID text returns empty.
    ''' </summary>
    Private Shared Function CanonicalBridgeId(value As String) As String
        Dim id As Guid
        If Not Guid.TryParse((If(value, String.Empty)).Trim(), id) Then
            Return String.Empty
        End If
        Return id.ToString("D")
    End Function

    ''' <summary>
    ''' The range 164 to 179 is inclusive, plus 203: 164, 179 and 203 are True, and 180 is False.
    ''' </summary>
    Private Shared Function IsSupportPhysicalType(objectType As Integer) As Boolean
        Return (objectType >= 164 AndAlso objectType <= 179) OrElse objectType = 203
    End Function

    Private Sub OnDrawingChanged(sender As Object, e As EventArgs)
        dirty = True
    End Sub

    Private Sub OnBeforeRemoveEntity(sender As Object, e As EventArgs)
        dirty = True
        deferSnapshot = True
    End Sub

    Private Sub OnSurfaceChanged(sender As Object, e As EventArgs)
        dirty = True
    End Sub

    ''' <summary>
    ''' Pushes the cached status again, unchanged, when the help target changes; nothing is sent if
    ''' no status is cached.
    ''' </summary>
    Private Sub OnHelpSelectionChanged(sender As Object, e As EventArgs)
        If cachedStatus IsNot Nothing Then
            presentation.Update(cachedStatus)
        End If
    End Sub

    Private Sub OnApplicationExit(sender As Object, e As ExitEventArgs)
        Dispose()
    End Sub

    Private Sub OnProcessExit(sender As Object, e As EventArgs)
        Dispose()
    End Sub

    ''' <summary>
    ''' The disposed flag makes repeat calls return at once. It unhooks everything the constructor
    ''' and SetContext attached and clears the display. It then releases current under the lock, so
    ''' Start can create a fresh instance later.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If disposed Then
            Return
        End If

        disposed = True
        timer.Stop()
        RemoveHandler timer.Tick, AddressOf OnTimerTick
        timer.Dispose()
        RemoveHandler BridgeHelpSelection.SelectedTargetChanged, AddressOf OnHelpSelectionChanged
        RemoveHandler AppDomain.CurrentDomain.ProcessExit, AddressOf OnProcessExit
        If System.Windows.Application.Current IsNot Nothing Then
            RemoveHandler System.Windows.Application.Current.Exit, AddressOf OnApplicationExit
        End If
        DetachContext()
        presentation.Clear()

        SyncLock StartLock
            If ReferenceEquals(current, Me) Then
                current = Nothing
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Pairs an axis entity with its structure data; ResolveTargetAxis matches the palette
    ''' selection to it by entity reference.
    ''' </summary>
    Private NotInheritable Class AxisRecord
        Friend Sub New(entity As Topomatic.Dwg.Entities.DwgEntity, data As StructureElement)
            Me.Entity = entity
            Me.Data = data
        End Sub

        Friend ReadOnly Property Entity As Topomatic.Dwg.Entities.DwgEntity
        Friend ReadOnly Property Data As StructureElement
    End Class
End Class
