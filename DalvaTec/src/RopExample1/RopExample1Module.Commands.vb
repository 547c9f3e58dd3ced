Imports System.IO
Imports Newtonsoft.Json
Imports Topomatic.ApplicationPlatform
Imports Topomatic.ApplicationPlatform.Core
Imports Topomatic.ApplicationPlatform.Plugins
Imports Topomatic.Cad.Foundation
Imports Topomatic.Cad.View
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities

Namespace RopExample1
    Partial Public Class RopExample1Module

#Region "Bridges model"

        ''' <summary>Opens the bridges model of the named sub-object, made when missing, and shows it on the plan.</summary>
        Public Sub CreateBridgeStructure()
            ' Every step runs inside one Try, so any failure in the dialog, in the model lookup or
            ' in the plan attach is reported through ShowError rather than propagating out of the
            ' command.
            Try
                ' The project is read through ApplicationHost.Current, which may be Nothing when
                ' no host is running. A missing host and a host without an open project both end
                ' in the same message, and nothing is created.
                Dim project = If(ApplicationHost.Current Is Nothing, Nothing, ApplicationHost.Current.ActiveProject)
                If project Is Nothing Then
                    ShowMessage("Откройте проект.")
                    Return
                End If
                Dim name As String
                ' The dialog is disposed at the end of the Using block, so ModelName is copied
                ' into a local first. Any result other than OK leaves the command before a folder
                ' or model is touched.
                Using dialog As New BridgeCreateStructureDialog()
                    If dialog.ShowDialog(Owner) <> DialogResult.OK Then Return
                    name = dialog.ModelName
                End Using
                ' OpenBridgesModel both finds and creates, so repeating the command with the same
                ' name reopens the existing model instead of adding a second one.
                Dim root = OpenBridgesModel(project, name)
                ' The model root is attached to the plan view only when a plan view exists.
                ' Without one the model is still created or opened, and the views are refreshed.
                If PlanView IsNot Nothing Then BridgePlanContextResolver.Attach(PlanView, root)
                RefreshViews()
            Catch ex As Exception
                ShowError(ex)
            End Try
        End Sub

        ''' <summary>
        ''' The bridges model of the named sub-object (a project folder holding the model): the
        ''' model it holds already, where the new structure is stored, else a new one.
        ''' </summary>
        Friend Shared Function OpenBridgesModel(project As Project, name As String) As MirobexBridgesModel
            ' A blank or missing name falls back to the default sub-object name. Surrounding
            ' spaces are trimmed, so "  Мосты " and "Мосты" resolve to the same folder and model
            ' file.
            If String.IsNullOrWhiteSpace(name) Then name = "Мосты"
            name = name.Trim()
            ' The folder lookup compares file names case-insensitively, so an existing folder
            ' named "мосты" is reused for the name "Мосты" rather than duplicated.
            Dim folder = project.Root.GetChilds().FirstOrDefault(Function(item) String.Equals(PluginCoreOps.GetFileName(item), name, StringComparison.OrdinalIgnoreCase))
            If folder Is Nothing Then folder = PluginCoreOps.CreateFolder(project.Root, name)
            ' The model file is named after its folder plus the model extension. A sub-object
            ' "Мосты" therefore holds a model named "Мосты" followed by ModelExtension, and the
            ' same rule finds it again on the next call.
            Dim fileName = name & BridgePlanContextResolver.ModelExtension
            Dim model = folder.GetChilds().FirstOrDefault(Function(item) String.Equals(PluginCoreOps.GetFileName(item), fileName, StringComparison.OrdinalIgnoreCase))
            ' A new model is created only when the folder holds no file of that name. An existing
            ' file is reused whatever it contains, and GetRoot decides whether it yields a bridges
            ' root.
            If model Is Nothing Then model = PluginCoreOps.CreateModel(folder, BridgePlanContextResolver.ModelType, fileName)
            Dim root = BridgePlanContextResolver.GetRoot(model)
            ' GetRoot returning Nothing means the project environment did not produce a bridges
            ' model from the file. The exception is caught by the calling command and shown to the
            ' user.
            If root Is Nothing Then Throw New InvalidOperationException("Среда проекта не создала модель мостов.")
            Return root
        End Function

#End Region

#Region "Deck, clip, pavement, slab"

        ''' <summary>
        ''' Selects which of the four deck dialogs RunDeckCommand opens and how its OK result is
        ''' applied. Parameters is the only kind allowed to start without an existing structure.
        ''' </summary>
        Private Enum DeckCommand
            Parameters
            Clip
            Pavement
            Slab
        End Enum

        ''' <summary>
        ''' Each of the four public deck commands is only an entry point into RunDeckCommand with
        ''' its own kind, so all of them share the same request loop.
        ''' </summary>
        Public Sub BridgeStructureParameters()
            RunDeckCommand(DeckCommand.Parameters)
        End Sub

        Public Sub BridgeDeckClipStructure()
            RunDeckCommand(DeckCommand.Clip)
        End Sub

        Public Sub BridgeRoadPavement()
            RunDeckCommand(DeckCommand.Pavement)
        End Sub

        Public Sub BridgeCreateMonolithicSlab()
            RunDeckCommand(DeckCommand.Slab)
        End Sub

        ''' <summary>
        ''' The request loop of the deck dialogs: a dialog closed with a request (a pick on the plan,
        ''' another model or structure) is reopened with its draft after the request is served; OK
        ''' saves the parameters on the bridge axis and rebuilds the deck.
        ''' </summary>
        Private Sub RunDeckCommand(kind As DeckCommand)
            Try
                ' ResolveEntry returns Nothing when no bridges model is available, and the command
                ' then stops silently here. The structure is resolved next, without a requested
                ' id.
                Dim entry = ResolveEntry()
                If entry Is Nothing Then Return
                Dim structureId = ResolveStructureId(entry.Root.Drawing, Nothing)
                ' A model without a structure can only be used to create one. The Parameters
                ' dialog continues on the new-structure id, while clip, pavement and slab stop
                ' with a message because they need an existing axis to build on.
                If structureId Is Nothing Then
                    If kind <> DeckCommand.Parameters Then
                        ShowMessage("В модели нет сооружения. Создайте его командой «Параметры сооружения».")
                        Return
                    End If
                    structureId = NewStructureId
                End If
                ' These three locals carry the state across the loop's passes. draft and
                ' draftSuper hold the parameters edited before a plan pick, and selectedPart holds
                ' the zone or slab chosen at that moment. All are Nothing on the first pass, so
                ' data is loaded from the axis.
                Dim draft As BridgeDeckParameters = Nothing
                Dim draftSuper As BridgeSuperstructureParameters = Nothing
                Dim selectedPart As String = Nothing
                Do
                    Dim drawing As Drawing = entry.Root.Drawing
                    ' The axis is looked up again on every pass because a switch of sub-object or
                    ' structure changes the drawing or the id. For the new-structure id
                    ' FindStructureAxis returns Nothing, so the dialog opens on defaults.
                    Dim axis = FindStructureAxis(drawing, structureId)
                    Dim bridge = If(axis Is Nothing, Nothing, axis.getBridge())
                    ' A draft kept from a plan pick wins over the stored parameters, so the
                    ' reopened dialog shows the values the user had typed before the pick rather
                    ' than the saved ones.
                    Dim deck = If(draft, LoadDeck(axis, bridge))
                    ' Only the pavement and slab dialogs take the superstructure; a deck draft may be mid-edit.
                    Dim superstructure = If(draftSuper, If(kind = DeckCommand.Parameters OrElse kind = DeckCommand.Clip, Nothing, LoadSuperstructure(axis, deck)))
                    ' The dialog is held as Object so that the shared members called below
                    ' (SetSubobjectChoices, Request, DraftParameters and the others) are bound
                    ' late at run time. A dialog type lacking one of them raises
                    ' MissingMemberException, which ends in ShowError.
                    Dim dialog As Object
                    Select Case kind
                        Case DeckCommand.Parameters
                            Dim form As New BridgeStructureParametersDialog(deck, DeckSchemesDirectory)
                            form.SetAlignmentChoices(AlignmentNames())
                            ' The alignment is locked once the structure has an axis, because that
                            ' axis was built along the alignment. A new structure can still pick
                            ' one.
                            form.SetAlignmentLocked(axis IsNot Nothing)
                            form.SetSurfaceChoices(SurfaceChoices(structureId), "DisplayName", "RelativePath")
                            ' The preview receives the bridge's transverse offset, or zero for a
                            ' structure not yet created.
                            form.SetPreviewContext(If(bridge Is Nothing, 0.0, bridge.TransverseOffset))
                            dialog = form
                        Case DeckCommand.Clip
                            dialog = New BridgeDeckClipDialog(deck)
                        Case DeckCommand.Pavement
                            Dim form As New BridgeRoadPavementDialog(deck, superstructure, PavementSchemesDirectory)
                            form.SetBeamThicknessRows(BeamThicknessRows(axis, bridge))
                            ' After a pick the zone that asked for it is selected again, so the
                            ' user returns to the same row. selectedPart is Nothing on the first
                            ' pass and nothing is selected then.
                            If selectedPart IsNot Nothing Then form.SetSelectedZoneId(selectedPart)
                            dialog = form
                        Case Else
                            Dim form As New BridgeMonolithicSlabDialog(deck, superstructure)
                            If selectedPart IsNot Nothing Then form.SetSelectedSlabId(selectedPart)
                            dialog = form
                    End Select
                    ' The Using disposes the dialog at the end of every pass, including on
                    ' Continue Do. Each request therefore closes the dialog, and the next pass
                    ' builds a fresh one from the draft.
                    Using DirectCast(dialog, Form)
                        dialog.SetSubobjectChoices(SubobjectChoices(), entry.Id)
                        ' Only the Parameters dialog lists a «Новое сооружение» choice, because
                        ' includeNew is True only for that kind. The other dialogs list existing
                        ' bridges alone.
                        dialog.SetStructureChoices(GetStructureChoices(drawing, kind = DeckCommand.Parameters), structureId)
                        Dim result As DialogResult = DirectCast(dialog, Form).ShowDialog(Owner)
                        ' The request is read after ShowDialog returns, whatever the DialogResult
                        ' is. A dialog closed for a pick is handled here before the OK check
                        ' below.
                        Dim request As BridgeDeckDialogRequest = dialog.Request
                        Select Case request
                            Case BridgeDeckDialogRequest.SwitchSubobject
                                ' A sub-object id that does not resolve keeps the current entry.
                                ' The structure is chosen afresh in the new drawing, falling back
                                ' to the new-structure id when it holds none, and the drafts are
                                ' dropped because they belong to the old structure.
                                entry = If(ResolveEntry(dialog.RequestedSubobjectId), entry)
                                structureId = If(ResolveStructureId(entry.Root.Drawing, Nothing), NewStructureId)
                                draft = Nothing
                                draftSuper = Nothing
                                Continue Do
                            Case BridgeDeckDialogRequest.SwitchStructure
                                ' An empty requested id stands for the new-structure choice.
                                ' Otherwise the late-bound value is converted to a string before
                                ' it is used as the key for the next FindStructureAxis.
                                structureId = If(String.IsNullOrWhiteSpace(dialog.RequestedStructureId), NewStructureId, CStr(dialog.RequestedStructureId))
                                draft = Nothing
                                draftSuper = Nothing
                                Continue Do
                            Case BridgeDeckDialogRequest.PickStartStation, BridgeDeckDialogRequest.PickEndStation,
                                 BridgeDeckDialogRequest.SelectClipContour, BridgeDeckDialogRequest.DrawClipContour
                                ' The slab dialog edits only the superstructure. Its deck draft is
                                ' therefore the deck loaded on this pass, which keeps the
                                ' alignment reference available for the station pick.
                                If kind = DeckCommand.Slab Then
                                    draft = deck
                                    draftSuper = dialog.DraftSuperstructureParameters
                                    selectedPart = dialog.SelectedSlabId
                                    ServeSlabRequest(request, draftSuper, selectedPart, deck)
                                ElseIf kind = DeckCommand.Pavement Then
                                    ' The pavement dialog edits both the deck and the
                                    ' superstructure, so both drafts are taken from it before the
                                    ' zone pick changes the superstructure draft in place.
                                    draft = dialog.DraftParameters
                                    draftSuper = dialog.DraftSuperstructureParameters
                                    selectedPart = dialog.SelectedZoneId
                                    ServeZoneRequest(request, draftSuper, selectedPart, draft)
                                Else
                                    draft = dialog.DraftParameters
                                    ' The deck and clip dialogs hand back only a deck draft.
                                    ' ServeDeckRequest writes the picked stations or contour into
                                    ' that same object, which becomes the draft of the next pass.
                                    ServeDeckRequest(request, draft)
                                End If
                                Continue Do
                        End Select
                        ' This point is reached only for requests the Select does not continue on,
                        ' such as none. Cancel or close then ends the command without saving or
                        ' building anything.
                        If result <> DialogResult.OK Then Return
                        Select Case kind
                            Case DeckCommand.Parameters
                                Dim form = DirectCast(dialog, BridgeStructureParametersDialog)
                                ' The Parameters dialog is the only one that may create the axis.
                                ' ApplyStructureParameters creates it when axis is Nothing and
                                ' then builds the deck on it.
                                ApplyStructureParameters(entry, axis, form.Parameters, form.SelectedStructureName, form.SelectedSurfaceReference, form.BuildLayers)
                            Case DeckCommand.Clip
                                ' The clip dialog always rebuilds with layers and passes no
                                ' superstructure to the builder.
                                BuildDeck(entry, axis, DirectCast(dialog, BridgeDeckClipDialog).Parameters, True, Nothing)
                            Case DeckCommand.Pavement
                                Dim form = DirectCast(dialog, BridgeRoadPavementDialog)
                                BuildDeck(entry, axis, form.Parameters, form.BuildLayers, form.SuperstructureParameters)
                            Case Else
                                ' The slab result builds with the deck as loaded on this pass and
                                ' only the dialog's superstructure, since the slab dialog has no
                                ' deck parameters of its own.
                                BuildDeck(entry, axis, deck, True, DirectCast(dialog, BridgeMonolithicSlabDialog).SuperstructureParameters)
                        End Select
                        ' Refresh and Return follow a successful build only. Exceptions from
                        ' building skip them and reach the outer Catch.
                        RefreshViews()
                        Return
                    End Using
                Loop
            Catch ex As Exception
                ShowError(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Stored parameters are used when the axis carries them and they load without failure. The
        ''' load message is discarded, so a failed load silently falls back to defaults.
        ''' </summary>
        Private Shared Function LoadDeck(axis As StructureElement, bridge As Bridges) As BridgeDeckParameters
            Dim deck As BridgeDeckParameters = Nothing
            Dim message As String = Nothing
            If axis IsNot Nothing AndAlso BridgeDeckParametersStore.TryLoadFromAxis(axis.DWGEntity, deck, message) AndAlso deck IsNot Nothing Then Return deck
            ' Defaults are seeded from the bridge when there is one: for example
            ' startPlacementPosition 100 and HorizontalOffset 5 give a deck start station of 105.
            ' Without a bridge, the first known alignment is taken, if any exists.
            deck = BridgeDeckParameters.CreateDefault()
            If bridge IsNot Nothing Then
                deck.AlignmentReference = bridge.AlignmentName
                deck.StartStation = bridge.startPlacementPosition + bridge.HorizontalOffset
            ElseIf AlignmentNames().Length > 0 Then
                deck.AlignmentReference = AlignmentNames()(0)
            End If
            Return deck
        End Function

        ''' <summary>
        ''' The cover over each laid beam (span, row): its offset below the road surface in mm. The
        ''' bridge has no vertical offset of its own, so the offset is taken as it is.
        ''' </summary>
        Private Shared Function BeamThicknessRows(axis As StructureElement, bridge As Bridges) As List(Of BridgeBeamThicknessRow)
            ' Without an axis or a bridge an empty list is returned, so the pavement dialog opens
            ' with no beam rows rather than failing.
            Dim result As New List(Of BridgeBeamThicknessRow)()
            If axis Is Nothing OrElse bridge Is Nothing Then Return result
            ' getBeams groups beams by span, and each span holds rows keyed by row. Every (span,
            ' row) pair gives one entry, with offsetSurface converted from metres to millimetres:
            ' 0.12 m becomes 120 mm.
            For Each span In bridge.getBeams(bridge.getBridgeObjects(axis.DWGEntity))
                For Each row In span.Value
                    result.Add(New BridgeBeamThicknessRow(span.Key, row.Key, row.Value.getBeamI().offsetSurface * 1000.0))
                Next
            Next
            Return result
        End Function

        Private Shared Function LoadSuperstructure(axis As StructureElement, deck As BridgeDeckParameters) As BridgeSuperstructureParameters
            Dim value As BridgeSuperstructureParameters = Nothing
            Dim message As String = Nothing
            ' The stored superstructure is preferred. Otherwise one is derived from the deck
            ' through CreateFromLegacy, so a bridge saved before superstructures existed still
            ' opens with zones and slabs.
            If axis IsNot Nothing AndAlso BridgeSuperstructureParametersStore.TryLoadFromAxis(axis.DWGEntity, value, message) AndAlso value IsNot Nothing Then Return value
            Return BridgeSuperstructureParameters.CreateFromLegacy(deck)
        End Function

        ''' <summary>A start or end station picked on the alignment, or a clip contour picked or drawn.</summary>
        Private Shared Sub ServeDeckRequest(request As BridgeDeckDialogRequest, deck As BridgeDeckParameters)
            Select Case request
                Case BridgeDeckDialogRequest.PickStartStation, BridgeDeckDialogRequest.PickEndStation
                    ' The station is picked on the deck's alignment, and RequireAlignment is
                    ' called before the pick, so a missing alignment fails before the user is
                    ' asked for a point.
                    Dim station = PickStation(RequireAlignment(deck.AlignmentReference), If(request = BridgeDeckDialogRequest.PickStartStation, "Укажите начало", "Укажите конец"))
                    ' A cancelled pick returns with the deck unchanged, and the dialog reopens
                    ' with the draft exactly as it was.
                    If Not station.HasValue Then Return
                    If request = BridgeDeckDialogRequest.PickStartStation Then deck.StartStation = station.Value Else deck.EndStation = station.Value
                Case Else
                    ' Any request other than the two station picks is treated as a contour
                    ' request. PickContour chooses between selecting a polyline and drawing points
                    ' from the request value.
                    Dim contour = PickContour(request)
                    If contour IsNot Nothing Then deck.ClipContour = contour
            End Select
        End Sub

        Private Shared Sub ServeZoneRequest(request As BridgeDeckDialogRequest, superstructure As BridgeSuperstructureParameters, zoneId As String, deck As BridgeDeckParameters)
            ' The zone is found by the id selected in the dialog. A missing superstructure, zone
            ' list or selection sends the request to the deck instead, so the deck stations or
            ' clip contour are edited.
            Dim zone = If(superstructure Is Nothing OrElse superstructure.ZoneLayers Is Nothing, Nothing, superstructure.ZoneLayers.FirstOrDefault(Function(item) item.Id = zoneId))
            If zone Is Nothing Then
                ServeDeckRequest(request, deck)
                Return
            End If
            ' With a zone found the pick goes to the zone's stations. PickStartStation sets its
            ' start and every other request its end, and the values are kept in the superstructure
            ' draft.
            Dim station = PickStation(RequireAlignment(deck.AlignmentReference), If(request = BridgeDeckDialogRequest.PickStartStation, "Укажите начало зоны", "Укажите конец зоны"))
            If Not station.HasValue Then Return
            If request = BridgeDeckDialogRequest.PickStartStation Then zone.StartStation = station.Value Else zone.EndStation = station.Value
        End Sub

        Private Shared Sub ServeSlabRequest(request As BridgeDeckDialogRequest, superstructure As BridgeSuperstructureParameters, slabId As String, deck As BridgeDeckParameters)
            ' Without a selected slab the request is dropped and nothing is picked. The slab
            ' dialog then reopens unchanged.
            Dim slab = If(superstructure Is Nothing OrElse superstructure.Slabs Is Nothing, Nothing, superstructure.Slabs.FirstOrDefault(Function(item) item.Id = slabId))
            If slab Is Nothing Then Return
            Select Case request
                Case BridgeDeckDialogRequest.PickStartStation, BridgeDeckDialogRequest.PickEndStation
                    Dim station = PickStation(RequireAlignment(deck.AlignmentReference), If(request = BridgeDeckDialogRequest.PickStartStation, "Укажите начало плиты", "Укажите конец плиты"))
                    If Not station.HasValue Then Return
                    If request = BridgeDeckDialogRequest.PickStartStation Then slab.StartStation = station.Value Else slab.EndStation = station.Value
                Case Else
                    Dim contour = PickContour(request)
                    ' A contour request on a slab sets its skew clip contour rather than the
                    ' deck's clip contour.
                    If contour IsNot Nothing Then slab.SkewClipContour = contour
            End Select
        End Sub

        Private Shared Function PickContour(request As BridgeDeckDialogRequest) As List(Of BridgeDeckPlanPoint)
            Dim points As IEnumerable(Of Vector2D)
            ' SelectClipContour takes the vertices of a closed polyline picked on the plan. The
            ' picker keeps asking until the user clicks one or presses Esc, and it only accepts
            ' closed polylines of at least three vertices.
            If request = BridgeDeckDialogRequest.SelectClipContour Then
                Dim polyline = BridgePlanPicker.PickClosedPolyline(PlanView, "Выберите замкнутую полилинию контура")
                If polyline Is Nothing Then Return Nothing
                ' The vertices are copied into a list by index, so the contour does not keep a
                ' reference to the polyline.
                points = Enumerable.Range(0, polyline.Count).Select(Function(index) polyline(index).Vertex).ToList()
            Else
                ' Drawing a contour returns Nothing when fewer than three points were picked
                ' before Esc, and the request then leaves the contour unchanged.
                points = BridgePlanPicker.DrawContour(PlanView, "Укажите вершины контура")
                If points Is Nothing Then Return Nothing
            End If
            ' Plan points become deck plan points with the same X and Y; nothing is transformed or
            ' projected.
            Return points.Select(Function(point) New BridgeDeckPlanPoint(point.X, point.Y)).ToList()
        End Function

        ''' <summary>
        ''' On OK: a new structure gets its main axis (the alignment between the deck's
        ''' stations, tagged axisBridge with the bridge parameters); then the deck is built.
        ''' </summary>
        Private Shared Sub ApplyStructureParameters(entry As BridgeModelEntry, axis As StructureElement, deck As BridgeDeckParameters,
                                                    structureName As String, surfaceReference As String, buildLayers As Boolean)
            ' A missing deck ends without any change. RequireAlignment runs before the axis is
            ' touched, so a missing alignment fails before a new axis is added to the drawing.
            If deck Is Nothing Then Return
            Dim alignment = RequireAlignment(deck.AlignmentReference)
            ' A chosen surface reference is written into the deck before the build, so the deck
            ' built below uses it.
            If Not String.IsNullOrWhiteSpace(surfaceReference) Then deck.SurfaceReference = surfaceReference
            ' A new structure gets its axis built from the deck's stations. An existing one is
            ' renamed only when a non-blank name differs from the stored bridge name.
            If axis Is Nothing Then
                axis = CreateStructureAxis(entry.Root.Drawing, alignment, deck, structureName)
            ElseIf Not String.IsNullOrWhiteSpace(structureName) Then
                Dim bridge = axis.getBridge()
                If bridge IsNot Nothing AndAlso bridge.NameBridge <> structureName Then
                    bridge.NameBridge = structureName
                    ' The bridge is serialised back to JSON in KeyParameter and the record is
                    ' written again to the axis entity's xrecords. Without that step the new name
                    ' would not reach the drawing.
                    axis.KeyParameter = JsonConvert.SerializeObject(bridge)
                    FuncXRecords.setXRecords(axis.DWGEntity, StructureElement.tableXRecords.PROJECT_STRUCTURES, axis, "")
                End If
            End If
            ' A reference that the builder does not treat as a surface reference is also kept as
            ' the project surface path in the model settings. A blank reference changes nothing.
            If Not String.IsNullOrWhiteSpace(surfaceReference) AndAlso Not BridgeDeckBuilder.IsSurfaceReference(surfaceReference) Then
                Dim settings = BridgeModelSettingsStore.GetSettings(entry.Root.Arrangement)
                If settings IsNot Nothing Then settings.ProjectSurfaceRelativePath = surfaceReference
            End If
            BuildDeck(entry, axis, deck, buildLayers, Nothing)
        End Sub

        Private Shared Function CreateStructureAxis(drawing As Drawing, alignment As Topomatic.Alg.Alignment, deck As BridgeDeckParameters, structureName As String) As StructureElement
            Dim line = alignment.Plan.CompoundLine
            ' The stations are ordered and clamped to the alignment. For example start 50 and end
            ' 20 on a 40 m line give 20 to 40, and a start of -5 is raised to 0.
            Dim startStation = Math.Max(0.0, Math.Min(deck.StartStation, deck.EndStation))
            Dim endStation = Math.Min(line.Length, Math.Max(deck.StartStation, deck.EndStation))
            ' After clamping, a span of 0.01 m or less is rejected, which also covers a deck lying
            ' wholly beyond the alignment's end.
            If endStation - startStation <= 0.01 Then Throw New InvalidOperationException("Начало и конец сооружения совпадают.")
            Dim polyline As New DwgPolyline()
            ' The axis is sampled about once per metre, with at least one segment. For example 20
            ' to 45.5 m gives ceil(25.5) = 26 segments and 27 points about 0.98 m apart.
            Dim count = Math.Max(1, CInt(Math.Ceiling(endStation - startStation)))
            For index = 0 To count
                Dim station = startStation + (endStation - startStation) * index / count
                Dim point As Vector2D
                ' A station the alignment cannot place is skipped, so the polyline has only the
                ' points StaOffsetToPos produced, at offset zero and with zero bulge.
                If line.StaOffsetToPos(station, 0.0, point) Then polyline.Add(New BugleVector2D(point, 0.0))
            Next
            ' The structure id is a new GUID in "N" form: 32 hex digits without hyphens.
            Dim id = Guid.NewGuid().ToString("N")
            ' A blank name or the new-structure label becomes "Мост" plus the number of existing
            ' bridges plus one. With two bridges present the new one is "Мост 3"; any other name
            ' is trimmed.
            Dim name = If(String.IsNullOrWhiteSpace(structureName) OrElse structureName = "Новое сооружение", "Мост " & (GetStructureChoices(drawing, False).Count + 1).ToString(), structureName.Trim())
            Dim bridge As New Bridges() With {.NameBridge = name, .AlignmentName = deck.AlignmentReference, .startPlacementPosition = startStation}
            Dim data As New StructureElement("Ось сооружения", StructureElement.classStructure.OtherObject, StructureElement.typeObject.axisBridge,
                                             name, JsonConvert.SerializeObject(bridge), id, Guid.NewGuid().ToString("N"), String.Empty, String.Empty)
            ' The polyline is added first because the xrecords are attached to it. If tagging
            ' fails it is removed again, so no untagged axis stays in the drawing.
            drawing.ActiveSpace.Add(polyline)
            If Not FuncXRecords.setXRecords(polyline, StructureElement.tableXRecords.PROJECT_STRUCTURES, data, "") Then
                drawing.ActiveSpace.Entities.Remove(polyline)
                Throw New InvalidOperationException("Не удалось сохранить ось сооружения.")
            End If
            Return data
        End Function

        Private Shared Sub BuildDeck(entry As BridgeModelEntry, axis As StructureElement, deck As BridgeDeckParameters, buildLayers As Boolean, superstructure As BridgeSuperstructureParameters)
            ' Nothing is built without an axis or a deck. For the Parameters command a new
            ' structure already has its axis at this point, from ApplyStructureParameters.
            If axis Is Nothing OrElse deck Is Nothing Then Return
            Dim bridge = axis.getBridge()
            ' The deck's own alignment reference wins, and the bridge's alignment is used only
            ' when the deck has none.
            Dim alignment = RequireAlignment(If(String.IsNullOrWhiteSpace(deck.AlignmentReference), bridge.AlignmentName, deck.AlignmentReference))
            Dim objects = If(bridge Is Nothing, Nothing, bridge.getBridgeObjects(axis.DWGEntity))
            ' The deck is built inside the scope that Begin returns for the axis entity. The Using
            ' ends that scope even when Build throws.
            Using BridgeAppearanceRebuildScope.Begin(axis.DWGEntity)
                BridgeDeckBuilder.Build(entry.Root, axis.DWGEntity, alignment, deck, objects, buildLayers, superstructure)
            End Using
            ' Modified is set only after a successful build, so a failed build does not mark the
            ' model as changed.
            entry.Root.Modified = True
        End Sub

#End Region

#Region "Position, skew and gaps"

        ''' <summary>
        ''' Rotate, move or reset a bridge. A request queued by a support grip is taken first: its
        ''' support becomes the target, and «Ввести мышью» starts with the direction pick.
        ''' </summary>
        Public Sub BridgeRotateStructure()
            Try
                ' A grip request is looked for among the drawings of all loaded bridge models.
                ' When one is returned, its own drawing picks the model, replacing ResolveEntry.
                Dim entries = BridgePlanContextResolver.GetModels()
                Dim gripRequest = BridgeSupportRotationRequestBroker.Take(entries.Select(Function(item) CType(item.Root.Drawing, Drawing)))
                ' First throws when no loaded model owns the request's drawing, and the outer
                ' Catch reports it.
                Dim entry = If(gripRequest Is Nothing, ResolveEntry(), entries.First(Function(item) ReferenceEquals(item.Root.Drawing, gripRequest.Drawing)))
                If entry Is Nothing Then Return
                ' Every bridge in the model is listed. Only the bridge named by the grip request
                ' gets that request's support number; the others use their defining support.
                Dim choices = RotationChoices(entry, gripRequest)
                If choices.Count = 0 Then
                    ShowMessage("В модели нет сооружения.")
                    Return
                End If
                ' With a grip request the dialog starts on its bridge. Otherwise target stays
                ' Nothing, and the start angle is taken from the first choice.
                Dim target = If(gripRequest Is Nothing, Nothing, choices.FirstOrDefault(Function(item) item.BridgeId = gripRequest.BridgeId))
                Dim mode = BridgeStructureTransformMode.Rotate
                Dim degrees = If(target Is Nothing, choices(0).CurrentSkewDegrees, target.CurrentSkewDegrees)
                Dim hasMove = False
                Dim source As Vector2D
                Dim destination As Vector2D
                ' «Ввести мышью» on a grip queues the direction pick, which is served on the first
                ' pass before the dialog is shown. Other grip actions open the dialog directly.
                Dim pending = If(gripRequest IsNot Nothing AndAlso gripRequest.Action = BridgeSupportRotationRequestAction.PickByMouse, BridgeStructureTransformRequest.PickRotationDirection, BridgeStructureTransformRequest.None)
                Do
                    Using dialog As New BridgeRotateStructureDialog(choices)
                        ' The dialog is rebuilt on every pass. RestoreDraft gives it the target,
                        ' mode, angle and move points kept from the previous pass; on the first
                        ' pass hasMove is False and the points are zero vectors.
                        dialog.RestoreDraft(target, mode, degrees, hasMove, source, destination)
                        If pending <> BridgeStructureTransformRequest.None Then
                            ' The pending plan pick is served against the fresh dialog before it
                            ' is shown, so its result appears in the dialog, and it is cleared so
                            ' it runs once.
                            ServeRotationRequest(dialog, entry, pending)
                            pending = BridgeStructureTransformRequest.None
                        End If
                        Dim result = dialog.ShowDialog(Owner)
                        ' Target, mode and angle are saved after every close. The move points are
                        ' saved only on a request, since only then is the dialog reopened with
                        ' them.
                        target = dialog.SelectedTarget
                        mode = dialog.TransformMode
                        degrees = dialog.SkewDegrees
                        If dialog.Request <> BridgeStructureTransformRequest.None Then
                            pending = dialog.Request
                            hasMove = dialog.HasMovePoints
                            source = dialog.MoveSourcePoint
                            destination = dialog.MoveTargetPoint
                            Continue Do
                        End If
                        ' Without OK or without a selected bridge the command ends unchanged.
                        If result <> DialogResult.OK OrElse target Is Nothing Then Return
                        Dim axis = FindStructureAxis(entry.Root.Drawing, target.BridgeId)
                        If axis Is Nothing Then Throw New InvalidOperationException("Ось сооружения не найдена.")
                        Dim alignment = RequireAlignment(axis.getBridge().AlignmentName)
                        ' A reset wins over the mode. Rotate applies the angle at the target's
                        ' support. Move with points moves the support to the target point, and any
                        ' other mode with points shifts the bridge by the vector from the source
                        ' point to the target point. Without points nothing is applied, but the
                        ' views are still refreshed.
                        If dialog.ResetRequested Then
                            BridgeRotationService.ResetAndRebuild(entry.Root, axis, alignment, TemplateXml)
                        ElseIf mode = BridgeStructureTransformMode.Rotate Then
                            BridgeRotationService.RotateAndRebuild(entry.Root, axis, alignment, degrees, TemplateXml, target.SupportNumber)
                        ElseIf mode = BridgeStructureTransformMode.Move AndAlso dialog.HasMovePoints Then
                            BridgeRotationService.MovePivotToAndRebuild(entry.Root, axis, alignment, dialog.MoveTargetPoint, TemplateXml)
                        ElseIf dialog.HasMovePoints Then
                            BridgeRotationService.MoveAndRebuild(entry.Root, axis, alignment, dialog.MoveSourcePoint, dialog.MoveTargetPoint, TemplateXml)
                        End If
                        RefreshViews()
                        Return
                    End Using
                Loop
            Catch ex As Exception
                ShowError(ex)
            End Try
        End Sub

        ''' <summary>The rotation targets: each bridge with its defining (or the requested) support.</summary>
        Friend Shared Function RotationChoices(entry As BridgeModelEntry, request As BridgeSupportRotationRequest) As List(Of BridgeRotationTargetChoice)
            ' One choice per bridge of the model, in the order GetStructureChoices sorts them,
            ' that is by display name.
            Dim result As New List(Of BridgeRotationTargetChoice)()
            For Each choice In GetStructureChoices(entry.Root.Drawing, False)
                Dim bridge = choice.AxisData.getBridge()
                Dim objects = If(bridge Is Nothing, Nothing, bridge.getBridgeObjects(choice.AxisData.DWGEntity))
                Dim supportNumber = 0
                If request IsNot Nothing AndAlso request.BridgeId = choice.Id Then supportNumber = request.SupportNumber
                ' A positive support number picks that support. Zero picks the defining support,
                ' so every bridge without a grip request shows its defining support's skew.
                Dim support = If(supportNumber > 0, Pillar.getAxisPillar(objects, supportNumber, False), Pillar.GetDefiningAxis(objects))
                Dim skew = 0.0
                Dim axis = If(support Is Nothing, Nothing, TryCast(support.DWGEntity, DwgLine))
                Dim alignment As Topomatic.Alg.Alignment = Nothing
                If axis IsNot Nothing AndAlso bridge IsNot Nothing AndAlso FuncAlignment.getAlignmentByName(bridge.AlignmentName, alignment) Then
                    Dim station As Double
                    Dim offset As Double
                    Dim position As Vector2D
                    Dim direction As Vector2D
                    ' The skew is measured at the midpoint of the support's axis line. That point
                    ' is projected onto the alignment, and the tangent there is compared with the
                    ' line.
                    Dim center = (axis.StartPoint.Pos + axis.EndPoint.Pos) / 2.0
                    ' GetTangentPosition gives a point and a second point along the tangent, so
                    ' direction minus position is the tangent vector. When the projection or the
                    ' alignment lookup fails, the skew stays 0.
                    If alignment.Plan.CompoundLine.PosToStaOffset(center, station, offset) AndAlso alignment.Plan.CompoundLine.GetTangentPosition(station, position, direction) Then
                        skew = BridgePlanCompoundLayer.SkewDegrees(direction - position, axis)
                    End If
                End If
                ' Reset is offered only when a transform baseline is stored on the axis, meaning
                ' the bridge has been transformed before.
                Dim canReset = BridgeTransformBaselineStore.LoadFromAxis(choice.AxisData.DWGEntity) IsNot Nothing
                ' The third flag tells the dialog whether the support was found. The support
                ' number stays 0 unless it came from the grip request.
                result.Add(New BridgeRotationTargetChoice(entry.Id, choice.Id, choice.DisplayName, support IsNot Nothing, skew, canReset, supportNumber))
            Next
            Return result
        End Function

        ''' <summary>Plan picks of the rotate dialog: a direction point, two move points or a move target.</summary>
        Private Shared Sub ServeRotationRequest(dialog As BridgeRotateStructureDialog, entry As BridgeModelEntry, request As BridgeStructureTransformRequest)
            Dim target = dialog.SelectedTarget
            ' Without a selected bridge or its axis the request is dropped and the dialog reopens
            ' unchanged.
            If target Is Nothing Then Return
            Dim axis = FindStructureAxis(entry.Root.Drawing, target.BridgeId)
            If axis Is Nothing Then Return
            Dim bridge = axis.getBridge()
            Dim objects = bridge.getBridgeObjects(axis.DWGEntity)
            Dim support = If(target.SupportNumber > 0, Pillar.getAxisPillar(objects, target.SupportNumber, False), Pillar.GetDefiningAxis(objects))
            Dim supportAxis = If(support Is Nothing, Nothing, TryCast(support.DWGEntity, DwgLine))
            ' The pivot is the midpoint of the support's axis line. Without such a line it is the
            ' origin.
            Dim pivot = If(supportAxis Is Nothing, New Vector2D(0, 0), (supportAxis.StartPoint.Pos + supportAxis.EndPoint.Pos) / 2.0)
            Select Case request
                Case BridgeStructureTransformRequest.PickRotationDirection
                    Dim alignment = RequireAlignment(bridge.AlignmentName)
                    Dim station As Double
                    Dim offset As Double
                    Dim position As Vector2D
                    Dim direction As Vector2D
                    ' The alignment tangent at the pivot's station gives the reference angle. If
                    ' the pivot cannot be projected, the pick is not offered at all.
                    If Not alignment.Plan.CompoundLine.PosToStaOffset(pivot, station, offset) OrElse
                       Not alignment.Plan.CompoundLine.GetTangentPosition(station, position, direction) Then Return
                    Dim point = BridgePlanPicker.PickPoint(PlanView, "Укажите направление оси опоры")
                    ' The angle of the tangent is passed in radians with the pivot and the picked
                    ' point: a tangent running along (1, 1) gives Atan2(1, 1) = π/4.
                    If point.HasValue Then dialog.ApplyRotationDirection(pivot, point.Value, Math.Atan2(direction.Y - position.Y, direction.X - position.X))
                Case BridgeStructureTransformRequest.PickMovePoints
                    ' A move needs two picks in order. Esc on the first skips the second, and Esc
                    ' on the second leaves the dialog's move points unchanged.
                    Dim first = BridgePlanPicker.PickPoint(PlanView, "Укажите базовую точку")
                    If Not first.HasValue Then Return
                    Dim second = BridgePlanPicker.PickPoint(PlanView, "Укажите новое положение базовой точки")
                    If second.HasValue Then dialog.ApplyMovePoints(first.Value, second.Value)
                Case BridgeStructureTransformRequest.PickMoveTarget
                    Dim point = BridgePlanPicker.PickPoint(PlanView, "Укажите новое положение опоры")
                    ' The move target is passed with the current pivot, so the dialog can show how
                    ' far the support moves.
                    If point.HasValue Then dialog.ApplyMoveTarget(pivot, point.Value)
            End Select
        End Sub

        ''' <summary>Edits the gap a support grip asked for.</summary>
        Public Sub BridgeEditSupportGap()
            Try
                Dim entries = BridgePlanContextResolver.GetModels()
                ' The command works only from a queued grip request. Without one it does nothing
                ' and shows no message.
                Dim request = BridgeSupportGapRequestBroker.Take(entries.Select(Function(item) CType(item.Root.Drawing, Drawing)))
                If request Is Nothing Then Return
                Dim entry = entries.First(Function(item) ReferenceEquals(item.Root.Drawing, request.Drawing))
                Dim axis = FindStructureAxis(entry.Root.Drawing, request.BridgeId)
                If axis Is Nothing Then Throw New InvalidOperationException("Ось сооружения не найдена.")
                Dim bridge = axis.getBridge()
                ' The support is looked up by the request's number, including non-defining
                ' supports.
                Dim support = Pillar.getAxisPillar(bridge.getBridgeObjects(axis.DWGEntity), request.SupportNumber, False)
                Dim pillarData = If(support Is Nothing, Nothing, support.getPillar())
                If pillarData Is Nothing Then Throw New InvalidOperationException("Параметры опоры не найдены.")
                ' The left side shows Clearence and the right side RightClearence, in metres
                ' converted to millimetres: 0.05 becomes 50. A negative value is shown as 0.
                Dim current = If(request.Side = BridgeSupportGapSide.Left, pillarData.Clearence, pillarData.RightClearence) * 1000.0
                Using dialog As New BridgeSupportGapDialog(request.SupportNumber, request.Side, Math.Max(0.0, current))
                    If dialog.ShowDialog(Owner) <> DialogResult.OK Then Return
                    ' The entered gap is passed in millimetres together with the side and support
                    ' number; the rebuild service applies it and rebuilds the bridge.
                    BridgeRebuildService.ApplySupportGapAndRebuild(entry.Root, axis, request.SupportNumber, request.Side, dialog.GapMillimeters,
                                                                   RequireAlignment(bridge.AlignmentName), TemplateXml)
                End Using
                RefreshViews()
            Catch ex As Exception
                ShowError(ex)
            End Try
        End Sub

#End Region

#Region "Monolith joints, transition slabs, fences"

        Public Sub CreateMonolitSetesBeams()
            ' The dialog starts from the draft kept after a request, else from the stored
            ' parameters, else from new empty parameters. It is given the bridge's beams grouped
            ' by span.
            RunBridgeCommand(
                Function(state)
                    Dim parameters As BridgeMonolithParameters = state.Draft
                    If parameters Is Nothing Then
                        Dim message As String = Nothing
                        If Not BridgeMonolithParametersStore.TryLoadFromAxis(state.Axis.DWGEntity, parameters, message) OrElse parameters Is Nothing Then parameters = New BridgeMonolithParameters()
                    End If
                    Return New BridgeMonolithDialog(parameters, state.Bridge.getBeams(state.Objects))
                End Function,
                Sub(state, dialog)
                    Dim parameters As BridgeMonolithParameters = dialog.Parameters
                    ' The parameters are saved on the axis before the build, so they are kept even
                    ' if the build then fails.
                    BridgeMonolithParametersStore.SaveToAxis(state.Axis.DWGEntity, parameters)
                    BridgeMonolithBuilder.Build(state.Entry.Root.Drawing, state.Axis.IdStructure, state.Bridge.getBeams(state.Objects), state.Objects, parameters, TemplateXml)
                End Sub,
                Nothing)
        End Sub

        Public Sub BridgeTransitionSlabs()
            ' Neither this command nor the monolith command passes a pick handler, so a plan
            ' request only keeps the dialog's draft and reopens it.
            RunBridgeCommand(
                Function(state)
                    Dim parameters As BridgeTransitionSlabParameters = state.Draft
                    If parameters Is Nothing Then
                        Dim message As String = Nothing
                        If Not BridgeTransitionSlabParametersStore.TryLoadFromAxis(state.Axis.DWGEntity, parameters, message) OrElse parameters Is Nothing Then parameters = New BridgeTransitionSlabParameters()
                    End If
                    Return New BridgeTransitionSlabDialog(parameters, state.Axis.DWGEntity, state.Bridge, state.Objects)
                End Function,
                Sub(state, dialog)
                    Dim parameters As BridgeTransitionSlabParameters = dialog.Parameters
                    BridgeTransitionSlabParametersStore.SaveToAxis(state.Axis.DWGEntity, parameters)
                    BridgeTransitionSlabBuilder.Build(state.Entry.Root.Drawing, state.Axis.IdStructure, state.Axis.DWGEntity, state.Bridge, state.Objects, parameters)
                End Sub,
                Nothing)
        End Sub

        Public Sub BridgeFences()
            RunBridgeCommand(
                Function(state)
                    ' The deck is loaded for both the default fence layout and the dialog, and
                    ' again on OK and on a pick, so each use sees the deck stored on the axis at
                    ' that time.
                    Dim deck = LoadDeck(state.Axis, state.Bridge)
                    Dim parameters As BridgeFenceParameters = state.Draft
                    If parameters Is Nothing Then
                        Dim message As String = Nothing
                        If Not BridgeFenceParametersStore.TryLoadFromAxis(state.Axis.DWGEntity, parameters, message) OrElse parameters Is Nothing Then parameters = BridgeFenceParameters.CreateDefault(deck)
                    End If
                    Return New BridgeFenceDialog(parameters, state.Entry.Root.Arrangement, state.Bridge, RequireAlignment(state.Bridge.AlignmentName), deck)
                End Function,
                Sub(state, dialog)
                    Dim parameters As BridgeFenceParameters = dialog.Parameters
                    BridgeFenceParametersStore.SaveToAxis(state.Axis.DWGEntity, parameters)
                    BridgeFenceBuilder.Build(state.Entry.Root, state.Axis.IdStructure, state.Axis.DWGEntity, state.Bridge, RequireAlignment(state.Bridge.AlignmentName),
                                             state.Objects, LoadDeck(state.Axis, state.Bridge), parameters)
                End Sub,
                Sub(state, dialog, request)
                    ' A fence station pick sets the fence's offset from the deck start.
                    Dim parameters As BridgeFenceParameters = dialog.DraftParameters
                    state.Draft = parameters
                    Dim fence = parameters.Elements.FirstOrDefault(Function(item) item.Id = CStr(dialog.RequestFenceId))
                    Dim deck = LoadDeck(state.Axis, state.Bridge)
                    ' The pick runs before the fence check. Esc, or a fence id not found in the
                    ' draft, leaves the draft unchanged.
                    Dim station = PickStation(RequireAlignment(state.Bridge.AlignmentName), If(request = BridgeDeckDialogRequest.PickStartStation, "Укажите начало ограждения", "Укажите конец ограждения"))
                    If fence Is Nothing OrElse Not station.HasValue Then Return
                    ' Fence positions are offsets from the deck start: a station of 130 with the
                    ' deck starting at 105 stores 25.
                    If request = BridgeDeckDialogRequest.PickStartStation Then fence.StartOffset = station.Value - deck.StartStation Else fence.EndOffset = station.Value - deck.StartStation
                End Sub)
        End Sub

        ''' <summary>What a bridge command works on while its dialog loop runs.</summary>
        Private NotInheritable Class BridgeCommandState
            ''' <summary>
            ''' The entry and the axis data are replaced on every pass of the loop. Draft carries a
            ''' dialog's parameters across reopens and is cleared when the model or the structure
            ''' changes.
            ''' </summary>
            Public Entry As BridgeModelEntry
            Public Axis As StructureElement
            Public Bridge As Bridges
            Public Objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement))
            Public Draft As Object
        End Class

        ''' <summary>
        ''' The request loop of the bridge dialogs: switching model or structure reopens the dialog for
        ''' it, a plan request is served by pick and the dialog reopens with its draft, OK saves and
        ''' builds.
        ''' </summary>
        Private Sub RunBridgeCommand(createDialog As Func(Of BridgeCommandState, Form),
                                     accept As Action(Of BridgeCommandState, Object),
                                     servePick As Action(Of BridgeCommandState, Object, BridgeDeckDialogRequest))
            Try
                ' The command needs an existing structure. Unlike the deck dialogs, these dialogs
                ' never create one.
                Dim state As New BridgeCommandState With {.Entry = ResolveEntry()}
                If state.Entry Is Nothing Then Return
                Dim structureId = ResolveStructureId(state.Entry.Root.Drawing, Nothing)
                If structureId Is Nothing Then
                    ShowMessage("В модели нет сооружения. Создайте его командой «Параметры сооружения».")
                    Return
                End If
                Do
                    ' The axis, bridge and bridge objects are read again on every pass, so a
                    ' dialog reopened after a switch or a pick works on the current drawing.
                    state.Axis = FindStructureAxis(state.Entry.Root.Drawing, structureId)
                    If state.Axis Is Nothing Then Throw New InvalidOperationException("Ось сооружения не найдена.")
                    state.Bridge = state.Axis.getBridge()
                    If state.Bridge Is Nothing Then Throw New InvalidOperationException("Не удалось прочитать параметры сооружения.")
                    state.Objects = state.Bridge.getBridgeObjects(state.Axis.DWGEntity)
                    ' createDialog reads state.Draft, so whatever a pick handler or a draft left
                    ' there is what the reopened dialog starts from.
                    Dim dialog As Object = createDialog(state)
                    Using DirectCast(dialog, Form)
                        Try
                            dialog.SetSubobjectChoices(SubobjectChoices(), state.Entry.Id)
                            dialog.SetStructureChoices(GetStructureChoices(state.Entry.Root.Drawing, False), structureId)
                        Catch ex As MissingMemberException
                            ' A dialog without model and structure choices works on the current one.
                        End Try
                        Dim result = DirectCast(dialog, Form).ShowDialog(Owner)
                        Dim request As BridgeDeckDialogRequest = dialog.Request
                        Select Case request
                            Case BridgeDeckDialogRequest.SwitchSubobject
                                state.Entry = If(ResolveEntry(dialog.RequestedSubobjectId), state.Entry)
                                structureId = ResolveStructureId(state.Entry.Root.Drawing, Nothing)
                                ' A switch to a model without a structure ends the command,
                                ' because there is nothing for these dialogs to edit.
                                If structureId Is Nothing Then Return
                                state.Draft = Nothing
                                Continue Do
                            Case BridgeDeckDialogRequest.SwitchStructure
                                structureId = ResolveStructureId(state.Entry.Root.Drawing, dialog.RequestedStructureId)
                                state.Draft = Nothing
                                Continue Do
                            ' No request falls out of the Select to the OK check below.
                            Case BridgeDeckDialogRequest.None
                            ' Any other request is a plan request. With a handler the pick is
                            ' served; without one only the draft is kept and the dialog reopens.
                            Case Else
                                If servePick IsNot Nothing Then
                                    servePick(state, dialog, request)
                                Else
                                    state.Draft = dialog.DraftParameters
                                End If
                                Continue Do
                        End Select
                        If result <> DialogResult.OK Then Return
                        ' accept saves and builds. Modified and the refresh follow only when it
                        ' returns without throwing.
                        accept(state, dialog)
                        state.Entry.Root.Modified = True
                        RefreshViews()
                        Return
                    End Using
                Loop
            Catch ex As Exception
                ShowError(ex)
            End Try
        End Sub

#End Region

#Region "Cones"

        Public Sub CreateConesPillars()
            Try
                ' The entry is resolved quietly, because without a bridge the designer still opens
                ' standalone.
                Dim entry = ResolveEntry(quiet:=True)
                Dim structureId = If(entry Is Nothing, Nothing, ResolveStructureId(entry.Root.Drawing, Nothing))
                If structureId Is Nothing Then
                    ' Without a bridge of the project the designer runs standalone, on its demonstration ground.
                    Using dialog As New BridgeConeDesignDialog(BridgeConeDesignParameters.CreateDefaults(), ConeContext(BridgeConeDesignDialogContext.CreateStandalone()))
                        dialog.ShowDialog(Owner)
                    End Using
                    Return
                End If
                ' parameters being Nothing means the stored design must be loaded for the current
                ' structure. It is reset to Nothing on a switch, while a request keeps the draft.
                Dim parameters As BridgeConeDesignParameters = Nothing
                Dim standard = False
                Dim note As String = Nothing
                Dim editorState As BridgeConeStandardEditorState = Nothing
                Dim reopen As Action(Of BridgeConeDesignDialog) = Nothing
                Do
                    Dim axis = FindStructureAxis(entry.Root.Drawing, structureId)
                    If axis Is Nothing Then Throw New InvalidOperationException("Ось сооружения не найдена.")
                    Dim bridge = axis.getBridge()
                    Dim objects = bridge.getBridgeObjects(axis.DWGEntity)
                    If parameters Is Nothing Then
                        Dim message As String = Nothing
                        ' Editor state and note are cleared with each fresh load, so nothing from
                        ' a previous structure carries over.
                        editorState = Nothing
                        note = Nothing
                        If BridgeConeDesignParametersStore.TryLoadFromAxis(axis.DWGEntity, parameters, message) AndAlso parameters IsNot Nothing Then
                            ' A stored design counts as standard when any cone uses standard
                            ' geometry, and this decides whether the standard workflow is offered.
                            standard = parameters.Cones.Any(Function(cone) cone IsNot Nothing AndAlso BridgeConeDesignGeometry.UsesStandardGeometry(cone))
                        ElseIf Not String.IsNullOrWhiteSpace(message) Then
                            Throw New InvalidDataException(message)
                        Else
                            ' A new design starts as standard cones fitted to the caps of the end supports.
                            Try
                                parameters = BridgeConeDesignBuilder.CreateStandardDraft(bridge, objects)
                                standard = True
                                note = "Начальные значения заданы по насадкам крайних опор."
                            Catch ex As InvalidOperationException
                                parameters = BridgeConeDesignParameters.CreateDefaults()
                                standard = False
                            End Try
                        End If
                    End If
                    ' The preview builds the cones in the bridge's world frame, as the build will.
                    Dim previewBuilder As New BridgeConeDesignPreviewBuilder(
                        Function(edited) BridgeConeDesignBuilder.Calculate(entry.Root, bridge, objects, edited).Select(Function(item) item.Local).ToList())
                    ' HasAny tells the context whether cone parameters are already stored on the
                    ' axis in the store it checks.
                    Dim context = ConeContext(New BridgeConeDesignDialogContext(previewBuilder, False, BridgeConeParametersStore.HasAny(axis.DWGEntity), entry.Root.Arrangement))
                    context.IsStandardWorkflow = standard
                    context.StandardInitializationNote = note
                    context.AllowRoadTransitionCad = True
                    ' The terrain sampler is created per request from the edited parameters and
                    ' the cone, so road transition editing samples the ground around that cone.
                    context.RoadTransitionTerrainSamplerFactory = Function(edited, cone) BridgeConeDesignBuilder.CreateLocalTerrainSampler(entry.Root, objects, edited, cone)
                    ' Editor state is kept only through a standard-workflow request, so the
                    ' standard editor reopens where it was.
                    If editorState IsNot Nothing Then context.EditorState = editorState
                    Using dialog As New BridgeConeDesignDialog(parameters, context)
                        dialog.SetSubobjectChoices(SubobjectChoices(), entry.Id)
                        dialog.SetStructureChoices(GetStructureChoices(entry.Root.Drawing, False), structureId)
                        ' reopen is used once: it reopens the sub-dialog that asked for the pick
                        ' on the new dialog and is then cleared.
                        If reopen IsNot Nothing Then reopen(dialog)
                        reopen = Nothing
                        Dim result = dialog.ShowDialog(Owner)
                        ' Retry marks a plan request or a switch. Any Retry not matched below only
                        ' reopens the dialog with its draft.
                        If result = DialogResult.Retry Then
                            ' A plan request: the pick is served and the dialog reopens with its draft
                            ' and the sub-dialog that asked for it.
                            parameters = dialog.DraftParameters
                            If standard Then editorState = dialog.EditorState
                            If dialog.RequestedStairPlacement Then
                                Dim coneId As String = dialog.RequestedStairConeId
                                Dim stairId As String = dialog.RequestedStairPlacementId
                                ' The stair is placed on the current draft, and the stair designer
                                ' reopens on the same cone and stair.
                                parameters = PlaceConeStair(entry, bridge, objects, parameters, coneId, stairId)
                                reopen = Sub(again) again.ReopenStairDesigner(coneId, stairId)
                            ElseIf dialog.RequestedRoadTransitionCad Then
                                Dim coneId = dialog.RequestedRoadTransitionConeId
                                ' The road transition request is served with the draft and the
                                ' editor state the dialog handed back, and the returned state goes
                                ' to the reopened editor.
                                Dim state = ServeRoadTransitionRequest(entry, objects, parameters, coneId, dialog.RequestedRoadTransitionRequest, dialog.RequestedRoadTransitionEditorState)
                                reopen = Sub(again) again.ReopenRoadTransitionEditor(coneId, state)
                            ElseIf dialog.Request = BridgeDeckDialogRequest.SwitchSubobject Then
                                entry = If(ResolveEntry(dialog.RequestedSubobjectId), entry)
                                structureId = ResolveStructureId(entry.Root.Drawing, Nothing)
                                ' A switch to a model without a structure ends the command.
                                If structureId Is Nothing Then Return
                                parameters = Nothing
                            ElseIf dialog.Request = BridgeDeckDialogRequest.SwitchStructure Then
                                structureId = ResolveStructureId(entry.Root.Drawing, dialog.RequestedStructureId)
                                ' A structure switch clears the parameters so the next pass loads
                                ' the design of the new structure.
                                parameters = Nothing
                            End If
                            Continue Do
                        End If
                        If result <> DialogResult.OK Then Return
                        ' The cones are built inside the rebuild scope of the axis entity.
                        ' ReplaceLegacyV1 passes the dialog's choice about the older cone
                        ' parameters to the builder.
                        Using BridgeAppearanceRebuildScope.Begin(axis.DWGEntity)
                            BridgeConeDesignBuilder.Build(entry.Root, axis, bridge, objects, dialog.Parameters, dialog.ReplaceLegacyV1)
                        End Using
                        entry.Root.Modified = True
                        RefreshViews()
                        Return
                    End Using
                Loop
            Catch ex As Exception
                ShowError(ex)
            End Try
        End Sub

        ''' <summary>
        ''' The dialog's window state is kept per user. It is measured in the screen's DPI, which a
        ''' WinForms without Control.DeviceDpi (Mono's) can't give: there it is not kept.
        ''' </summary>
        Private Shared Function ConeContext(context As BridgeConeDesignDialogContext) As BridgeConeDesignDialogContext
            ' The path is set only where Control has a DeviceDpi property. Elsewhere ViewStatePath
            ' stays as the context had it.
            If GetType(Control).GetProperty("DeviceDpi") Is Nothing Then Return context
            ' The state file sits in the user's local application data folder under a fixed
            ' subfolder for this dialog.
            context.ViewStatePath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Mirobex", "BridgeConeDesignDialog", "view-state-v1.json")
            Return context
        End Function

        ''' <summary>
        ''' The stair the designer asked to place: its start picked on the plan (on the finished crest,
        ''' or free with a second point for its direction), in the cone's local frame.
        ''' </summary>
        Private Shared Function PlaceConeStair(entry As BridgeModelEntry, bridge As Bridges, objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                                               draft As BridgeConeDesignParameters, coneId As String, stairId As String) As BridgeConeDesignParameters
            ' First throws when the cone is missing from the draft, and a missing stair raises its
            ' own error. Both reach the outer Catch of the command.
            Dim cone = draft.Cones.First(Function(item) item IsNot Nothing AndAlso item.Id = coneId)
            Dim index = cone.Stairs.FindIndex(Function(item) item IsNot Nothing AndAlso item.Id = stairId)
            If index < 0 Then Throw New InvalidOperationException("Лестница для размещения не найдена.")
            Dim stair = cone.Stairs(index)
            ' The cones are laid out without stairs; the stair is placed on that geometry.
            Dim bare = BridgeConeDesignParameters.Clone(draft)
            For Each item In bare.Cones
                item.Stairs.Clear()
            Next
            ' Only the geometry of the cone that owns the stair is kept; its frame converts the
            ' plan picks to local coordinates.
            Dim geometry = BridgeConeDesignBuilder.Calculate(entry.Root, bridge, objects, bare).First(Function(item) item.Local.Parameters.Id = coneId)
            Dim first = BridgePlanPicker.PickPoint(PlanView, "Укажите начало лестницы")
            ' Esc on either pick returns the draft unchanged, and the stair designer still
            ' reopens.
            If Not first.HasValue Then Return draft
            Dim second As BridgeConeDesignPoint? = Nothing
            ' Only a free-point anchor asks for a second point, which sets the stair's direction.
            ' Otherwise second stays Nothing and placement goes by the crest.
            If stair.DesignedProfile IsNot Nothing AndAlso stair.DesignedProfile.AnchorMode = BridgeConeStairAnchorMode.FreePoint Then
                Dim point = BridgePlanPicker.PickPoint(PlanView, "Укажите направление лестницы")
                If Not point.HasValue Then Return draft
                second = geometry.Frame.ToLocal(New Vector3D(point.Value.X, point.Value.Y, 0.0))
            End If
            ' The placed stair replaces the old one at the same index in the draft's list, so the
            ' stair order is kept.
            cone.Stairs(index) = BridgeConeStairCadPlacement.Apply(stair, geometry.Local, geometry.Frame.ToLocal(New Vector3D(first.Value.X, first.Value.Y, 0.0)), second)
            Return draft
        End Function

        ''' <summary>
        ''' A road transition editor's plan request: a road profile point, a crest guide point or the
        ''' transition length picked on the plan, or a road cross-section imported at the picked
        ''' station. The editor reopens with the edited state.
        ''' </summary>
        Private Shared Function ServeRoadTransitionRequest(entry As BridgeModelEntry, objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                                                           draft As BridgeConeDesignParameters, coneId As String,
                                                           request As BridgeConeRoadTransitionCadRequest, state As BridgeConeRoadTransitionEditorState) As BridgeConeRoadTransitionEditorState
            ' The transition frame of the cone converts plan picks to its local coordinates. The
            ' pick prompt depends on whether a road section is imported.
            Dim cone = draft.Cones.First(Function(item) item IsNot Nothing AndAlso item.Id = coneId)
            Dim frame = BridgeConeDesignBuilder.ResolveRoadTransitionFrame(entry.Root, objects, cone)
            Dim point = BridgePlanPicker.PickPoint(PlanView, If(request.Kind = BridgeConeRoadTransitionCadRequestKind.ImportRoadSection, "Укажите сечение дороги", "Укажите точку сопряжения"))
            ' Esc returns the editor state unchanged.
            If Not point.HasValue Then Return state
            If request.Kind = BridgeConeRoadTransitionCadRequestKind.ImportRoadSection Then
                ' An import reads the road section at the picked plan point from the cone's road
                ' elevation model, using the cone's standard road transition settings.
                Dim imported = BridgeConeRoadElevationSource.ImportRoadSection(entry.Root.Arrangement, frame, cone.RoadElevationModelReference,
                                                                               New Vector3D(point.Value.X, point.Value.Y, 0.0), cone.StandardRoadTransition)
                Return BridgeConeRoadTransitionCadGeometry.ApplyEditorImport(state, imported)
            End If
            ' Other picks are converted to the transition's local frame, and only their X and Y go
            ' to the editor.
            Dim local = frame.ToLocal(New Vector3D(point.Value.X, point.Value.Y, 0.0))
            Return BridgeConeRoadTransitionCadGeometry.ApplyEditorPick(state, request, local.X, local.Y, 0.002)
        End Function

        Public Sub BridgeMoveConeStairHandle()
            ' The three handle commands share ApplyConeHandle; only the request broker and the
            ' edit that turns a drag into new parameters differ.
            ApplyConeHandle(Function(drawing) BridgeConeStairPlanHandleRequestBroker.Take(drawing), Function(request) request.Drawing, Function(request) request.BridgeId,
                            Function(parameters, geometries, request) BridgeConeStairPlanHandleEdit.CreateCandidate(parameters, geometries, request))
        End Sub

        Public Sub BridgeMoveConeRoadTransitionHandle()
            ApplyConeHandle(Function(drawing) BridgeConeRoadTransitionPlanHandleRequestBroker.Take(drawing), Function(request) request.Drawing, Function(request) request.BridgeId,
                            Function(parameters, geometries, request) BridgeConeRoadTransitionPlanHandleEdit.CreateCandidate(parameters, geometries, request))
        End Sub

        Public Sub BridgeMoveConeStandardSideExtensionHandle()
            ApplyConeHandle(Function(drawing) BridgeConeStandardSideExtensionPlanHandleRequestBroker.Take(drawing), Function(request) request.Drawing, Function(request) request.BridgeId,
                            Function(parameters, geometries, request) BridgeConeStandardSideExtensionPlanHandleEdit.CreateCandidate(parameters, geometries, request))
        End Sub

        ''' <summary>A handle drag (the request its broker holds for a model): the edited cone parameters are saved and the cones rebuilt.</summary>
        Private Shared Sub ApplyConeHandle(Of TRequest As Class)(take As Func(Of Drawing, TRequest), drawingOf As Func(Of TRequest, Drawing), bridgeIdOf As Func(Of TRequest, String),
                                                                 createCandidate As Func(Of BridgeConeDesignParameters, List(Of BridgeConeWorldGeometry), TRequest, BridgeConeDesignParameters))
            Try
                Dim entries = BridgePlanContextResolver.GetModels()
                ' Each model's drawing is asked for a request in turn, and the first request found
                ' is used.
                Dim request = entries.Select(Function(item) take(item.Root.Drawing)).FirstOrDefault(Function(item) item IsNot Nothing)
                If request Is Nothing Then Return
                Dim drawing = drawingOf(request)
                Dim entry = entries.First(Function(item) ReferenceEquals(item.Root.Drawing, drawing))
                Dim axis = FindStructureAxis(drawing, bridgeIdOf(request))
                If axis Is Nothing Then Throw New InvalidOperationException("Ось сооружения не найдена.")
                Dim parameters As BridgeConeDesignParameters = Nothing
                Dim message As String = Nothing
                ' A handle can only edit a stored design, so missing parameters are an error
                ' reported with the store's message when it gives one.
                If Not BridgeConeDesignParametersStore.TryLoadFromAxis(axis.DWGEntity, parameters, message) OrElse parameters Is Nothing Then
                    Throw New InvalidOperationException(If(message, "Параметры конусов не найдены."))
                End If
                Dim bridge = axis.getBridge()
                Dim objects = bridge.getBridgeObjects(axis.DWGEntity)
                ' The current geometry is computed from the stored parameters, so the edit starts
                ' from the cones as they are built.
                Dim geometries = BridgeConeDesignBuilder.Calculate(entry.Root, bridge, objects, parameters)
                Dim candidate = createCandidate(parameters, geometries, request)
                ' A Nothing candidate means the drag changed nothing, and the design is neither
                ' saved nor rebuilt.
                If candidate Is Nothing Then Return
                ' The candidate is saved before the rebuild, so the stored design follows the
                ' handle even if the build fails.
                BridgeConeDesignParametersStore.SaveToAxis(axis.DWGEntity, candidate)
                Using BridgeAppearanceRebuildScope.Begin(axis.DWGEntity)
                    BridgeConeDesignBuilder.Build(entry.Root, axis, bridge, objects, candidate)
                End Using
                entry.Root.Modified = True
                RefreshViews()
            Catch ex As Exception
                ShowError(ex)
            End Try
        End Sub

#End Region

#Region "Edge consoles"

        ''' <summary>The edge consoles of a bridge («Крайние консоли»).</summary>
        Public Sub BridgeEdgeConsoles()
            Try
                Dim entry = ResolveEntry()
                If entry Is Nothing Then Return
                ' The axis of the resolved structure is looked up; without one the user is told to
                ' create the structure first.
                Dim axis = FindStructureAxis(entry.Root.Drawing, ResolveStructureId(entry.Root.Drawing, Nothing))
                If axis Is Nothing Then
                    ShowMessage("В модели нет сооружения. Создайте его командой «Параметры сооружения».")
                    Return
                End If
                Dim bridge = axis.getBridge()
                Dim parameters As BridgeEdgeConsoleParameters = Nothing
                Dim message As String = Nothing
                ' Stored console parameters are used when they load; otherwise the dialog starts
                ' from new parameters.
                If Not BridgeEdgeConsoleParametersStore.TryLoadFromAxis(axis.DWGEntity, parameters, message) OrElse parameters Is Nothing Then parameters = New BridgeEdgeConsoleParameters()
                ' The travel direction is computed once before the dialog opens and is shared by
                ' its source resolving and its builds.
                Dim travel = TravelDirection(bridge)
                Using dialog As New BridgeEdgeConsoleDialog(parameters,
                                                            Function(item) BridgeEdgeConsoleSourceAdapter.Resolve(bridge.getBridgeObjects(axis.DWGEntity), item, travel),
                                                            Function(edited)
                                                                ' Each apply saves the parameters on the axis,
                                                                ' rebuilds the consoles and refreshes the views
                                                                ' while the dialog stays open, and reports success
                                                                ' by returning True.
                                                                BridgeEdgeConsoleParametersStore.SaveToAxis(axis.DWGEntity, edited)
                                                                BridgeEdgeConsoleBuilder.Build(entry.Root, axis.IdStructure, axis.DWGEntity, bridge.getBridgeObjects(axis.DWGEntity), edited, travel)
                                                                entry.Root.Modified = True
                                                                RefreshViews()
                                                                Return True
                                                            End Function,
                                                            CreateBeamServices())
                    dialog.ShowDialog(Owner)
                End Using
            Catch ex As Exception
                ShowError(ex)
            End Try
        End Sub

        ''' <summary>The direction of the alignment at the bridge start (the bridge's travel direction).</summary>
        Private Shared Function TravelDirection(bridge As Bridges) As Vector2D
            Dim alignment = RequireAlignment(bridge.AlignmentName)
            Dim position As Vector2D
            Dim direction As Vector2D
            ' The tangent is taken at the same station LoadDeck uses as the default deck start,
            ' the start placement position plus the horizontal offset.
            If Not alignment.Plan.CompoundLine.GetTangentPosition(bridge.startPlacementPosition + bridge.HorizontalOffset, position, direction) Then
                Throw New InvalidOperationException("Не удалось определить направление трассы у начала моста.")
            End If
            ' direction minus position is the tangent vector, not a point; it is not normalised.
            Return direction - position
        End Function

#End Region

#Region "Appearance"

        Public Sub EditMirobexBridgeAppearance()
            Try
                Dim entry = ResolveEntry()
                If entry Is Nothing Then Return
                Dim drawing As Drawing = entry.Root.Drawing
                Dim targets As New List(Of BridgeAppearanceNativeTarget)()
                ' The index groups the tagged entities of the active space by bridge, and one
                ' record holds one bridge's entities.
                Dim index = BridgeTaggedEntityIndex.Build(drawing.ActiveSpace.Entities.OfType(Of DwgEntity)())
                For Each record In index.Values
                    ' Bridges without a name are labelled by their structure id.
                    Dim bridgeLabel = If(record.Bridge Is Nothing OrElse String.IsNullOrWhiteSpace(record.Bridge.NameBridge), record.IdStructure, record.Bridge.NameBridge)
                    Dim number = 0
                    For Each entity In record.Entities
                        Dim data As StructureElement = Nothing
                        If Not BridgeTaggedEntityIndex.TryReadStructureData(entity, data) Then Continue For
                        ' The counter restarts for each bridge and counts only entities whose
                        ' structure data reads, so the labels run "#1", "#2" within each bridge.
                        number += 1
                        ' 3D model elements are marked «3D» and all others «План», and the model
                        ' flag fills two options of the item.
                        Dim isModel = TypeOf entity Is Topomatic.Visualization.Runtime.DwgModel3DElement
                        Dim supportsFill = TypeOf entity Is BridgePlanOutlineEntity OrElse TypeOf entity Is BridgeConePlanEntity
                        Dim item As New BridgeAppearanceItem(entity.ObjectID.ToString(), record.IdStructure, bridgeLabel,
                                                             If(isModel, "3D", "План"), StructureElement.GetDescription(data.Name),
                                                             If(String.IsNullOrWhiteSpace(data.Label), data.Name.ToString(), data.Label) & " #" & number.ToString(),
                                                             BridgeAppearanceValues.FromEntity(entity), TypeOf entity Is DwgPolyline, isModel, isModel, supportsFill)
                        ' Each target keeps the item shown in the dialog together with its entity
                        ' and data. ApplyAppearance finds the target again by reference to the
                        ' item.
                        targets.Add(New BridgeAppearanceNativeTarget() With {.Info = item, .Data = data, .Entity = entity})
                    Next
                Next
                If targets.Count = 0 Then
                    ShowMessage("В модели нет элементов мостов.")
                    Return
                End If
                Using dialog As New BridgeAppearanceDialog(targets.Select(Function(item) item.Info),
                                                           Function(items, values) ApplyAppearance(drawing, targets, items, values))
                    dialog.ShowDialog(Owner)
                End Using
                RefreshViews()
            Catch ex As Exception
                ShowError(ex)
            End Try
        End Sub

        ''' <summary>Lays the values over each checked element's stored patch and applies it.</summary>
        Private Shared Function ApplyAppearance(drawing As Drawing, targets As List(Of BridgeAppearanceNativeTarget),
                                                items As IList(Of BridgeAppearanceItem), values As BridgeAppearanceValues) As BridgeAppearanceApplyResult
            Dim applied = 0
            Dim skipped As New List(Of String)()
            ' All changes of one apply are made between BeginUpdate and EndUpdate. The Finally
            ' closes the update even when an entity fails to apply.
            drawing.BeginUpdate("Оформление моста")
            Try
                For Each item In items
                    Dim target = targets.FirstOrDefault(Function(candidate) ReferenceEquals(candidate.Info, item))
                    If target Is Nothing OrElse target.Entity Is Nothing Then Continue For
                    ' A stored patch is extended by the new values, or a new one is started, so
                    ' earlier appearance edits not touched by these values are kept.
                    Dim patch = If(BridgeAppearancePatch.Read(target.Entity), New BridgeAppearancePatch()).Merge(values)
                    patch.ApplyAndStore(target.Entity, drawing)
                    ' The item's values are read back from the entity, so the dialog shows what
                    ' was actually applied.
                    item.Values = BridgeAppearanceValues.FromEntity(target.Entity)
                    applied += 1
                Next
            Finally
                drawing.EndUpdate()
            End Try
            RefreshViews()
            Return New BridgeAppearanceApplyResult(applied, skipped)
        End Function

#End Region

#Region "Constructors"

        Public Sub BridgeElementDesigner()
            Try
                ' A new beam starts from the dialog's default preset (I, 1200 × 900 mm, wall 120 mm), 12 m long.
                Dim draft As New BridgeCustomBeamDraft() With {.Definition = BridgeCustomBeamEditorModel.CreatePreset("I", 1.2, 0.9, 0.12), .Length = 12.0}
                Using dialog As New BridgeCustomBeamConstructorDialog(draft, CreateBeamServices())
                    dialog.ShowDialog(Owner)
                End Using
            Catch ex As Exception
                ShowError(ex)
            End Try
        End Sub

        ''' <summary>Open and save of custom beams in the user album library, and the 3D preview.</summary>
        Private Shared Function CreateBeamServices() As BridgeCustomBeamDialogServices
            ' The user album folder is captured once and used by both the open and the save
            ' callbacks.
            Dim userRoot = BridgeCustomBeamAlbumCatalog.DefaultUserRoot
            Return New BridgeCustomBeamDialogServices() With {
                .OpenDraft = Function() OpenBeamDraft(userRoot),
                .SaveDraft = Function(draft, mode) SaveBeamDraft(userRoot, draft, mode),
                .PreviewFactory = Function() New BridgeCustomBeamPreview3d()
            }
        End Function

        Private Shared Function OpenBeamDraft(userRoot As String) As BridgeCustomBeamOpenResult
            ' The open dialog starts in the user album folder when it exists, else in the stock
            ' beams folder.
            Using dialog As New OpenFileDialog() With {.Filter = "Альбом балок (*.xml)|*.xml", .InitialDirectory = If(Directory.Exists(userRoot), userRoot, StockBeamsDirectory)}
                If dialog.ShowDialog(Owner) <> DialogResult.OK Then Return New BridgeCustomBeamOpenResult() With {.Status = BridgeCustomBeamDraftStatus.Cancelled}
                Try
                    Dim album = BridgeCustomBeamAlbumStore.ReadAlbum(dialog.FileName)
                    ' The draft is read under the model of the album's first beam, or an empty
                    ' mark when the album has no beams.
                    Dim mark = If(album.Count = 0, String.Empty, album(0).Model)
                    Return New BridgeCustomBeamOpenResult() With {.Status = BridgeCustomBeamDraftStatus.Success, .Draft = BridgeCustomBeamAlbumStore.ReadDraft(dialog.FileName, mark), .Identity = dialog.FileName}
                Catch ex As Exception
                    Return New BridgeCustomBeamOpenResult() With {.Status = BridgeCustomBeamDraftStatus.Failed, .ErrorMessage = ex.Message}
                End Try
            End Using
        End Function

        Private Shared Function SaveBeamDraft(userRoot As String, draft As BridgeCustomBeamDraft, mode As BridgeCustomBeamSaveMode) As BridgeCustomBeamSaveResult
            Try
                ' The flag passed to Save is True only for the Save mode. The returned path
                ' becomes the draft's identity.
                Dim path = BridgeCustomBeamAlbumStore.Save(userRoot, draft, mode = BridgeCustomBeamSaveMode.Save)
                Return New BridgeCustomBeamSaveResult() With {.Status = BridgeCustomBeamDraftStatus.Success, .Draft = draft, .Identity = path}
            Catch ex As Exception
                Return New BridgeCustomBeamSaveResult() With {.Status = BridgeCustomBeamDraftStatus.Failed, .Draft = draft, .ErrorMessage = ex.Message}
            End Try
        End Function

        Public Sub BridgeRackDesigner()
            Try
                Using dialog As New BridgeCustomRackConstructorDialog()
                    ' The rack is saved to the library only on OK and only when the dialog
                    ' produced a definition.
                    If dialog.ShowDialog(Owner) = DialogResult.OK AndAlso dialog.Definition IsNot Nothing Then BridgeCustomRackLibrary.Save(dialog.Definition)
                End Using
            Catch ex As Exception
                ShowError(ex)
            End Try
        End Sub

#End Region

#Region "Drawings and sections"

        Private _drawingMenu As ContextMenuStrip

        ''' <summary>The drawing menu, shown at the cursor over the plan; the voice assistant can close it.</summary>
        Public Sub BridgeDrawings()
            Try
                ' The previous menu is removed from the registry before a new one replaces it.
                If _drawingMenu IsNot Nothing Then BridgeVoiceWindowRegistry.ClearDrawingMenu(_drawingMenu)
                Dim menu = BridgeDrawingMenu.CreateWithProjection(
                    Sub(kind) RunDrawing(kind),
                    Sub() ShowCubeLab(),
                    Sub() ShowSupportLab(),
                    Sub(kind) ShowProjectionLab(kind))
                _drawingMenu = menu
                BridgeVoiceWindowRegistry.SetDrawingMenu(menu)
                ' The registry forgets the menu when it closes, however it was closed.
                AddHandler menu.Closed, Sub(sender, e) BridgeVoiceWindowRegistry.ClearDrawingMenu(menu)
                Dim view = PlanView
                If view IsNot Nothing Then
                    ' Over the plan, the menu opens at the cursor in the view's client
                    ' coordinates. Without a plan view it opens at the cursor's screen position.
                    menu.Show(view, view.PointToClient(Cursor.Position))
                Else
                    menu.Show(Cursor.Position)
                End If
            Catch ex As Exception
                ShowError(ex)
            End Try
        End Sub

        Public Sub BridgeDrawingPlan()
            RunDrawing(BridgeDrawingKind.Plan)
        End Sub

        Public Sub BridgeDrawingGeneral()
            RunDrawing(BridgeDrawingKind.General)
        End Sub

        Public Sub BridgeDrawingDeckCrossSection()
            RunDrawing(BridgeDrawingKind.DeckCrossSection)
        End Sub

        ''' <summary>A standard bridge sheet: the dialog previews it, OK stores it as a DWG model and opens it.</summary>
        Private Shared Sub RunDrawing(kind As BridgeDrawingKind)
            Try
                Dim view = PlanView
                ResolveEntry()
                ' The bridge, its alignment and its tagged entities come from the section context.
                ' Nothing from the resolver ends the command silently.
                Dim context = BridgeSectionContextResolver.Resolve(view, Owner)
                If context Is Nothing Then Return
                Dim range = StationRange(context)
                Dim operation As New BuildOperationContext("Чертёж моста", "Проверьте исходные данные моста.", "Построение чертежа")
                ' The dialog gets the bridge name, or its id when there is no name, the station
                ' range and its midpoint as the initial station. The builder callback lets the
                ' dialog preview the sheet.
                Dim draft = BridgeDrawingDialog.Request(kind, If(context.Bridge.NameBridge, context.BridgeId), range.Item1, range.Item2, (range.Item1 + range.Item2) / 2.0,
                                                        Function(options) BridgeDrawingBuilder.Build(context, kind, options, operation),
                                                        Sub(failure) ShowError(failure), Owner)
                If draft Is Nothing Then Return
                ' The stored sheet is named after the bridge, or «Мост», and the kind: for example
                ' "Мост — план".
                Dim fileName = If(context.Bridge.NameBridge, "Мост") & " — " & If(kind = BridgeDrawingKind.Plan, "план", If(kind = BridgeDrawingKind.General, "общий вид", "поперечный разрез"))
                BridgeDrawingPersistence.Store(context, draft, fileName, operation)
            Catch ex As Exception
                ShowError(ex)
            End Try
        End Sub

        ''' <summary>The stations the bridge's tagged entities cover on its alignment.</summary>
        Private Shared Function StationRange(context As BridgeSectionContext) As Tuple(Of Double, Double)
            Dim line = context.Alignment.Plan.CompoundLine
            ' The range starts inverted so that the first projected corner sets both bounds.
            Dim minimum = Double.MaxValue
            Dim maximum = Double.MinValue
            For Each entity In context.Record.Entities
                Dim bounds = entity.Bounds
                ' Entities with NaN or infinite bounds are skipped. Every corner of the remaining
                ' bounds is projected, and corners that cannot be projected are skipped as well.
                If bounds.IsNan OrElse bounds.IsInfinity Then Continue For
                For Each corner In bounds.GetCorners()
                    Dim station As Double
                    Dim offset As Double
                    If line.PosToStaOffset(corner, station, offset) Then
                        minimum = Math.Min(minimum, station)
                        maximum = Math.Max(maximum, station)
                    End If
                Next
            Next
            ' When no corner projects, the range becomes the bridge start and one metre past it: a
            ' start of 100 gives 100 to 101.
            If minimum > maximum Then
                minimum = context.Bridge.startPlacementPosition
                maximum = minimum + 1.0
            End If
            Return Tuple.Create(minimum, maximum)
        End Function

        Private Shared Sub ShowCubeLab()
            Try
                Dim lab As New CubeDrawingLabForm()
                lab.Show(Owner)
            Catch ex As Exception
                ShowError(ex)
            End Try
        End Sub

        Private Shared Sub ShowSupportLab()
            Try
                Dim view = PlanView
                ResolveEntry()
                ' The support lab receives a factory that builds its source from the current plan
                ' view.
                BridgeVoiceWindowRegistry.ShowSupportDrawingLab(Function() New SupportDrawingSourceAdapter(view), view, Owner)
            Catch ex As Exception
                ShowError(ex)
            End Try
        End Sub

        Private Shared Sub ShowProjectionLab(kind As DalvaTec.DrawingCore.ProjectionDrawingKind)
            Try
                Dim view = PlanView
                ResolveEntry()
                BridgeVoiceWindowRegistry.ShowProjectionDrawingLab(Function() New BridgeProjectionSourceAdapter(view), kind, view, Owner)
            Catch ex As Exception
                ShowError(ex)
            End Try
        End Sub

        Private _sectionController As BridgeSectionPlacementController

        ''' <summary>The bridge cross-section tool window (one at a time).</summary>
        Public Sub BridgeSection()
            Try
                ' One section window is kept. A second command only activates the open one.
                If _sectionController IsNot Nothing AndAlso Not _sectionController.IsDisposed Then
                    _sectionController.Activate()
                    Return
                End If
                ResolveEntry()
                Dim context = BridgeSectionContextResolver.Resolve(PlanView, Owner)
                If context Is Nothing Then Return
                ' The close callback clears the field only when it is still this controller, so an
                ' older controller closing cannot clear a newer one.
                _sectionController = New BridgeSectionPlacementController(context, Sub(controller) If ReferenceEquals(_sectionController, controller) Then _sectionController = Nothing)
                _sectionController.Show()
            Catch ex As Exception
                ShowError(ex)
            End Try
        End Sub

#End Region

#Region "Updates, settings, help"

        Public Sub BridgeHelp()
            Try
                Dim dialog As New BridgeHelpDialog()
                dialog.Show(Owner)
            Catch ex As Exception
                ShowError(ex)
            End Try
        End Sub

        Public Sub CheckMirobexUpdates()
            Try
                Using dialog As New Deployment.UpdateDialog()
                    ' The update check starts once the dialog is shown, so its progress is visible
                    ' in the open dialog.
                    AddHandler dialog.Shown, Sub() dialog.CheckNow()
                    dialog.ShowDialog(Owner)
                End Using
            Catch ex As Exception
                ShowError(ex)
            End Try
        End Sub

        ''' <summary>Program settings: the MirobexToolsUtility root folder.</summary>
        Public Sub LoadMirobex()
            Try
                Using dialog As New FolderBrowserDialog() With {.Description = "Выберите папку MirobexToolsUtility", .ShowNewFolderButton = False}
                    Dim current = Deployment.DeploymentSettings.Default.UtilityRoot
                    ' The current root folder is preselected only when it is set and still exists.
                    If Not String.IsNullOrWhiteSpace(current) AndAlso Directory.Exists(current) Then dialog.SelectedPath = current
                    If dialog.ShowDialog(Owner) <> DialogResult.OK Then Return
                    ' Configure accepts the folder only when it matches the layout named in the
                    ' failure message; otherwise the folder is not saved.
                    If Deployment.UtilityConfiguration.Configure(dialog.SelectedPath) Then
                        ShowMessage("Папка программы сохранена: " & dialog.SelectedPath)
                    Else
                        ShowMessage("Папка должна называться MirobexToolsUtility и содержать FileResources\Sample, FileResources\SHPForms и TopomaticRobur\DesignBridge.")
                    End If
                End Using
            Catch ex As Exception
                ShowError(ex)
            End Try
        End Sub

#End Region

    End Class
End Namespace
