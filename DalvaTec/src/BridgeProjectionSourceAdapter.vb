' Adapts a bridge model on a CAD plan to the projection drawing source contract. It lists bridges,
' one per main axis, and the supported 3D models of a chosen bridge. It then captures model
' geometry in a frame for bridge plan drawings or single-element drawings. Every public call
' checks disposal, copies all block entities into an array and passes them through ReadTagged into
' the shared builders, so the static methods also work on any entity list. The constructor
' subscribes to drawing events that raise a generation counter, which Capture embeds in the
' snapshot generation string, and Dispose removes those handlers. Invalid records throw, while
' plan annotations, deck owners, beam axes, top masks and pile offsets degrade to issues, an
' unavailable graph or Nothing.
Imports System.Globalization
Imports System.Collections.ObjectModel
Imports DalvaTec.DrawingCore
Imports Newtonsoft.Json.Linq
Imports Topomatic.Cad.Foundation
Imports Topomatic.Cad.View
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities
Imports Topomatic.Visualization.Runtime

''' <summary>
''' Instances hold event subscriptions on the resolved drawing, so each one must be disposed; the
''' Shared builders take entity lists directly and need no instance.
''' </summary>
Friend NotInheritable Class BridgeProjectionSourceAdapter
    Implements IProjectionDrawingSource

    ''' <summary>
    ''' Absolute tolerance in drawing units: a chord or beam axis whose planar extent is at or below
    ''' it counts as zero length, and two supports closer than it along the frame or along the
    ''' station are treated as coinciding.
    ''' </summary>
    Private Const FrameTolerance As Double = 0.000000001R

    ''' <summary>
    ''' Instances are created only in ReadTagged and only after the strict record read returned a
    ''' value, so Data is never Nothing for any item the filters below receive.
    ''' </summary>
    Private NotInheritable Class TaggedEntity
        ' Связывает примитив активного слоя с его типизированной записью.
        Private _Entity As DwgEntity
        Private _Data As StructureElement
        Friend Sub New(ByVal entityValue As DwgEntity, ByVal dataValue As StructureElement)
            _Entity = entityValue
            _Data = dataValue
        End Sub
        Friend ReadOnly Property Entity As DwgEntity
            Get
                Return _Entity
            End Get
        End Property
        Friend ReadOnly Property Data As StructureElement
            Get
                Return _Data
            End Get
        End Property
    End Class

    Private ReadOnly planView As CadView
    Private ReadOnly drawing As Topomatic.Dwg.Drawing
    ''' <summary>
    ''' Set once by Dispose; every public member checks it through ThrowIfDisposed before touching
    ''' the drawing.
    ''' </summary>
    Private disposedValue As Boolean
    ''' <summary>
    ''' Raised by entity add, modify and remove events and after each drawing update; Capture embeds
    ''' its current value in the generation string, so two captures separated by any such event
    ''' carry different strings.
    ''' </summary>
    Private generationValue As Long

    ''' <summary>
    ''' The plan context is resolved and checked before any field is set or handler attached, so a
    ''' failed construction leaves no subscriptions on the drawing.
    ''' </summary>
    Friend Sub New(ByVal sourceView As CadView)
        If (sourceView Is Nothing) Then Throw New ArgumentNullException(NameOf(sourceView))
        Dim plan = BridgePlanContextResolver.Resolve(sourceView)
        If (plan Is Nothing OrElse plan.Drawing Is Nothing) Then
            Throw New InvalidOperationException("Активируйте модель мостов на плане.")
        End If
        planView = sourceView
        drawing = plan.Drawing
        ' Add, modify and pre-remove events all share one handler; Dispose removes exactly these
        ' five subscriptions with the same handler addresses, so a new subscription here needs a
        ' matching removal there.
        AddHandler drawing.AfterAddEntity, AddressOf OnDrawingChanged
        AddHandler drawing.ModifyEntity, AddressOf OnDrawingChanged
        AddHandler drawing.BeforeRemoveEntity, AddressOf OnDrawingChanged
        AddHandler drawing.BeforeUpdate, AddressOf OnBeforeUpdate
        AddHandler drawing.AfterUpdate, AddressOf OnAfterUpdate
    End Sub

    Public Event Changed As EventHandler Implements IProjectionDrawingSource.Changed
    Public Event UpdateStarted As EventHandler Implements IProjectionDrawingSource.UpdateStarted
    Public Event UpdateFinished As EventHandler Implements IProjectionDrawingSource.UpdateFinished

    ''' <summary>
    ''' Reads the whole drawing on each call, so the list reflects the entities present at the
    ''' moment of the call rather than any cached state.
    ''' </summary>
    Public Function GetBridges() As IReadOnlyList(Of SupportDrawingSelection) _
    Implements IProjectionDrawingSource.GetBridges
        ThrowIfDisposed()
        Return BuildBridgeSelections(SnapshotEntities())
    End Function

    ''' <summary>
    ''' Lists only the supported 3D models of the bridge in scope; an unknown bridge id or a
    ''' mismatched axis id throws from FindBridgeAxis instead of returning an empty list.
    ''' </summary>
    Public Function GetElements(ByVal scope As SupportScope) _
    As IReadOnlyList(Of ProjectionElementChoice) _
    Implements IProjectionDrawingSource.GetElements
        ThrowIfDisposed()
        Return BuildElementChoices(scope, SnapshotEntities())
    End Function

    Public Function Capture(ByVal scope As SupportScope,
                            ByVal previousFrame As SourceFrame,
                            ByVal kind As ProjectionDrawingKind,
                            ByVal references As IEnumerable(Of SourceElementReference)) _
    As SourceCapture Implements IProjectionDrawingSource.Capture
        ' Один экземпляр адаптера фиксирует один стабильный снимок модели при создании чертежа.
        ThrowIfDisposed()
        ' For example, a bridge id of A after five change events gives A:5; invariant culture
        ' keeps the digits free of locale-specific formatting.
        Dim generation = scope.BridgeId & ":" & generationValue.ToString(CultureInfo.InvariantCulture)
        ' Геометрия плана берётся из пространства модели.
        Return CaptureEntities(scope, previousFrame, SnapshotEntities(), generation, kind, references,
            drawing.Blocks.ModelSpace.Entities.ToArray(), 1R)
    End Function

    ''' <summary>
    ''' Turns each main bridge axis record into a selection whose scope pairs the trimmed structure
    ''' id with the trimmed axis id. A missing id, an invalid axis polyline, a second axis for the
    ''' same structure or a repeated axis id throws, so one bad record blocks the whole list rather
    ''' than hiding one bridge.
    ''' </summary>
    Friend Shared Function BuildBridgeSelections(ByVal entities As IEnumerable(Of DwgEntity)) _
    As IReadOnlyList(Of SupportDrawingSelection)
        ' Каждое сооружение представляет ровно одна главная ось моста.
        Dim tagged = ReadTagged(entities)
        Dim selections = New List(Of SupportDrawingSelection)()
        Dim structures = New HashSet(Of String)(StringComparer.Ordinal)
        Dim identities = New HashSet(Of String)(StringComparer.Ordinal)
        For Each candidate In tagged
            If (candidate.Data.Name <> StructureElement.typeObject.axisBridge) Then Continue For
            Dim structureIdentity = RequiredIdentity(candidate.Data.IdStructure, "сооружение")
            Dim axisIdentity = RequiredIdentity(candidate.Data.IdElement, "ось моста")
            ' The axis is checked with the same rules FindBridgeAxis applies later, so a bridge is
            ' not offered unless its axis shape passes them.
            ValidateBridgeAxis(TryCast(candidate.Entity, DwgPolyline))
            If (Not structures.Add(structureIdentity)) Then
                Throw InvalidRecord(candidate.Data, "Для сооружения найдены несколько главных осей.")
            End If
            If (Not identities.Add(axisIdentity)) Then
                Throw InvalidRecord(candidate.Data, "Идентификатор главной оси должен быть уникальным.")
            End If
            Dim bridge = candidate.Data.getBridge()
            Dim caption = If(bridge IsNot Nothing, bridge.NameBridge, Nothing)
            ' When the bridge record or its name is empty, the caption falls back to the shortened
            ' structure id; an id of 0123456789abcdef gives the caption 01234567….
            If (String.IsNullOrWhiteSpace(caption)) Then caption = ShortIdentity(structureIdentity)
            selections.Add(New SupportDrawingSelection(New SupportScope(structureIdentity, axisIdentity), caption.Trim()))
        Next
        ' Sorting uses the current culture, so the order follows the user's locale, while the
        ' identity checks above stay ordinal.
        selections.Sort(Function(left, right) StringComparer.CurrentCulture.Compare(left.Caption, right.Caption))
        Return New ReadOnlyCollection(Of SupportDrawingSelection)(selections)
    End Function

    ''' <summary>
    ''' Validates the bridge axis, then walks the tagged records of the scope's structure and offers
    ''' one choice per supported model, using the same filters, role checks and uniqueness rules as
    ''' the capture loop, so listed choices and captured snapshots come from the same set of
    ''' records.
    ''' </summary>
    Friend Shared Function BuildElementChoices(ByVal scope As SupportScope, ByVal entities As IEnumerable(Of DwgEntity)) _
    As IReadOnlyList(Of ProjectionElementChoice)
        ' Для выбора предлагаются только поддерживаемые 3D-модели выбранного моста.
        If (scope Is Nothing) Then Throw New ArgumentNullException(NameOf(scope))
        Dim tagged = ReadTagged(entities)
        ' The returned axis is not needed here; the call only makes a missing, duplicated or
        ' mismatched main axis fail before any choice is built.
        FindBridgeAxis(scope, tagged)
        Dim choices = New List(Of ProjectionElementChoice)()
        Dim identities = New HashSet(Of String)(StringComparer.Ordinal)
        For Each candidate In tagged
            ' Structure ids are trimmed before the ordinal comparison, matching the trimmed
            ' BridgeId that BuildBridgeSelections puts into the scope.
            If (Not String.Equals(candidate.Data.IdStructure.Trim(), scope.BridgeId, StringComparison.Ordinal)) Then Continue For
            ' Конусы откосов в проекционный чертёж не входят.
            If (IsDeferredBridgeConeRole(candidate.Data.Name)) Then Continue For
            ' A record whose role is not a projection model is skipped when it sits on an ordinary
            ' entity, but throws when it sits on a 3D model, so an unsupported model type never
            ' silently drops out of the list.
            If (Not IsProjectionModelRole(candidate.Data.Name)) Then
                If (TypeOf candidate.Entity Is DwgModel3DElement) Then
                    Throw InvalidRecord(candidate.Data, "Тип 3D-модели не поддерживается проекционным чертежом.")
                End If
                Continue For
            End If
            Dim model = TryCast(candidate.Entity, DwgModel3DElement)
            If (model Is Nothing) Then Throw InvalidRecord(candidate.Data, "Запись модели не связана с 3D-элементом.")
            Dim identity = RequiredIdentity(candidate.Data.IdElement, "модель")
            ' Model ids must be unique within the bridge because CreateReference uses the trimmed
            ' id as the raw element id that ValidateRequestedReferences and ResolvePartFrame match
            ' on.
            If (Not identities.Add(identity)) Then
                Throw InvalidRecord(candidate.Data, "Идентификатор модели должен быть уникальным.")
            End If
            Dim reference = CreateReference(scope, candidate.Data)
            Dim groupKey As String = Nothing
            Dim groupCaption As String = Nothing
            ' ResolveGroup fills the key and caption through its ByRef parameters.
            ResolveGroup(candidate.Data, groupKey, groupCaption)
            ' The caption pairs the role description with the shortened id, which keeps ids of up
            ' to twelve characters whole and cuts longer ones to eight characters plus an
            ' ellipsis.
            choices.Add(New ProjectionElementChoice(reference, groupKey, groupCaption,
                StructureElement.GetDescription(candidate.Data.Name) & " · " & ShortIdentity(identity)))
        Next
        ' Choices are ordered by group caption first and then by caption, both in the current
        ' culture, so members of one group stay together.
        choices.Sort(Function(left, right)
                         Dim comparison = StringComparer.CurrentCulture.Compare(left.GroupCaption, right.GroupCaption)
                         If (comparison <> 0) Then Return comparison
                         Return StringComparer.CurrentCulture.Compare(left.Caption, right.Caption)
                     End Function)
        Return New ReadOnlyCollection(Of ProjectionElementChoice)(choices)
    End Function

    ''' <summary>
    ''' Overload for callers with a single entity list: the same materialized list serves both as
    ''' the tagged source and as the plan geometry, and the global linetype scale is fixed at 1.
    ''' </summary>
    Friend Shared Function CaptureEntities(ByVal scope As SupportScope,
                                           ByVal previousFrame As SourceFrame,
                                           ByVal entities As IEnumerable(Of DwgEntity),
                                           ByVal snapshotGeneration As String,
                                           ByVal kind As ProjectionDrawingKind,
                                           ByVal references As IEnumerable(Of SourceElementReference)) _
    As SourceCapture
        If (scope Is Nothing) Then Throw New ArgumentNullException(NameOf(scope))
        If (references Is Nothing) Then Throw New ArgumentNullException(NameOf(references))
        If (String.IsNullOrWhiteSpace(snapshotGeneration)) Then Throw New ArgumentException("Поколение снимка не задано.", NameOf(snapshotGeneration))
        If (Not [Enum].IsDefined(GetType(ProjectionDrawingKind), kind)) Then Throw New ArgumentOutOfRangeException(NameOf(kind))
        Dim requested = references.ToList()
        ValidateRequestedReferences(scope, requested)
        If (entities Is Nothing) Then Throw New ArgumentNullException(NameOf(entities))
        ' Materializing once means a lazily produced sequence is enumerated a single time; the
        ' inner overload repeats all argument checks on the already validated values.
        Dim visible = entities.ToList()
        ' Один и тот же видимый снимок используется и для подписи, и для геометрии плана.
        Return CaptureEntities(scope, previousFrame, visible, snapshotGeneration, kind, requested, visible, 1R)
    End Function

    ''' <summary>
    ''' Validates arguments and the selection, finds the unique main axis and builds a chord frame.
    ''' For bridge plans it also builds annotations and the deck owner graph, and for element
    ''' drawings it swaps in a part frame. It then snapshots every supported model of the bridge and
    ''' adds plan geometry when the kind and selection call for it. Record errors throw; annotation
    ''' problems become issues and deck-owner problems become an unavailable graph.
    ''' </summary>
    Friend Shared Function CaptureEntities(ByVal scope As SupportScope,
                                           ByVal previousFrame As SourceFrame,
                                           ByVal entities As IEnumerable(Of DwgEntity),
                                           ByVal snapshotGeneration As String,
                                           ByVal kind As ProjectionDrawingKind,
                                           ByVal references As IEnumerable(Of SourceElementReference),
                                           ByVal planEntities As IEnumerable(Of DwgEntity),
                                           ByVal globalLinetypeScale As Double) _
    As SourceCapture
        If (scope Is Nothing) Then Throw New ArgumentNullException(NameOf(scope))
        If (entities Is Nothing) Then Throw New ArgumentNullException(NameOf(entities))
        If (references Is Nothing) Then Throw New ArgumentNullException(NameOf(references))
        If (planEntities Is Nothing) Then Throw New ArgumentNullException(NameOf(planEntities))
        If (String.IsNullOrWhiteSpace(snapshotGeneration)) Then Throw New ArgumentException("Поколение снимка не задано.", NameOf(snapshotGeneration))
        If (Not [Enum].IsDefined(GetType(ProjectionDrawingKind), kind)) Then Throw New ArgumentOutOfRangeException(NameOf(kind))
        Dim requested = references.ToList()
        ValidateRequestedReferences(scope, requested)
        ' ReadTagged drops untagged entities and throws on Nothing items, so every later filter
        ' works on records only.
        Dim tagged = ReadTagged(entities.ToList())
        ' План читается вместе с владельцами контуров мостового полотна.
        Dim planElements = planEntities.ToList()
        Dim bridgeAxis = FindBridgeAxis(scope, tagged)
        Dim deckPlanGraph As BridgeDeckPlanOwnerGraph = Nothing
        ' The deck owner graph is loaded only for bridge plans; for other kinds it stays Nothing
        ' and is never passed on.
        If (kind = ProjectionDrawingKind.BridgePlan) Then deckPlanGraph = LoadDeckPlanOwnerGraph(bridgeAxis.Entity)
        ' FindBridgeAxis has already validated the entity as an open polyline, so this cast yields
        ' a usable axis.
        Dim frame = CreateBridgeFrame(TryCast(bridgeAxis.Entity, DwgPolyline))
        ' Подпись плана использует ту же рамку, что и геометрия.
        Dim annotations As BridgePlanAnnotationSnapshot = Nothing
        ' Annotations are built with the chord frame before any part frame replaces it, and only
        ' for bridge plans; other kinds pass Nothing to SourceCapture.
        If (kind = ProjectionDrawingKind.BridgePlan) Then annotations = BuildPlanAnnotations(scope, bridgeAxis, tagged, frame)
        If (kind = ProjectionDrawingKind.ElementOrthographic) Then
            ' An empty selection passes ValidateRequestedReferences, so this check is what makes
            ' an element drawing require at least one model.
            If (requested.Count = 0) Then
                Throw New ArgumentException("Для отдельной детали требуется выбранная модель.", NameOf(references))
            End If
            ' Деталь вращается вокруг фактической оси опоры, поэтому общая нормализованная рамка не подходит.
            frame = ResolvePartFrame(scope, requested, tagged, frame)
        End If
        Dim snapshots = New List(Of SourceElementSnapshot)()
        Dim identities = New HashSet(Of String)(StringComparer.Ordinal)
        ' Built once from the final frame, after any part-frame replacement, so every model's
        ' geometry request receives the same origin as the frame stored in the capture.
        Dim translation = New Vector3D(frame.Origin.X, frame.Origin.Y, frame.Origin.Z)
        ' Every supported model of the bridge is snapshotted, not only the requested ones; the
        ' selection influences only the frame and the plan geometry below.
        For Each candidate In tagged
            If (Not String.Equals(candidate.Data.IdStructure.Trim(), scope.BridgeId, StringComparison.Ordinal)) Then Continue For
            ' Конусы откосов остаются вне проекции.
            If (IsDeferredBridgeConeRole(candidate.Data.Name)) Then Continue For
            If (Not IsProjectionModelRole(candidate.Data.Name)) Then
                ' Неподдерживаемый тип 3D-модели недопустим.
                If (TypeOf candidate.Entity Is DwgModel3DElement) Then
                    Throw InvalidRecord(candidate.Data, "Тип 3D-модели не поддерживается проекционным чертежом.")
                End If
                Continue For
            End If
            Dim model = TryCast(candidate.Entity, DwgModel3DElement)
            If (model Is Nothing) Then Throw InvalidRecord(candidate.Data, "Запись модели не связана с 3D-элементом.")
            Dim identity = RequiredIdentity(candidate.Data.IdElement, "модель")
            If (Not identities.Add(identity)) Then
                Throw InvalidRecord(candidate.Data, "Идентификатор модели должен быть уникальным.")
            End If
            ' The triangles returned here feed both the snapshot and the beam top mask, and the
            ' topology is stored with the snapshot as is.
            Dim geometry = BridgeSectionBuilder.GetWorldGeometryStrict(model, translation, True, True)
            ' Балка дополнительно получает замкнутый след верхней поверхности для штриховки.
            Dim topBoundary = TryBuildBeamTopBoundaryMask(candidate, geometry.Triangles, tagged)
            ' Both beam helpers return Nothing for non-beam models and for any ambiguity, so
            ' snapshots of other roles simply carry no mask or axis.
            Dim beamAxis = TryBuildBeamAxisSnapshot(candidate, tagged)
            snapshots.Add(New SourceElementSnapshot(CreateReference(scope, candidate.Data), geometry.Triangles,
                BuildModelTypedParameters(candidate, tagged), geometry.Topology, topBoundary, beamAxis))
        Next
        ' Reached when the bridge has no supported models at all, so a capture with no snapshots
        ' is never returned.
        If (snapshots.Count = 0) Then
            Throw New InvalidOperationException("Для моста не найдены поддерживаемые 3D-модели.")
        End If
        ' Kinds other than bridge plan and element orthographic, and element drawings whose
        ' selection is not purely beams, keep the empty geometry snapshot.
        Dim annotatedGeometry As ProjectionPlanGeometrySnapshot = ProjectionPlanGeometrySnapshot.Empty
        If (kind = ProjectionDrawingKind.BridgePlan) Then
            annotatedGeometry = BridgePlanGeometryProducer.CaptureWithDeckOwners(
                scope, snapshots, planElements, deckPlanGraph, 1R)
        ElseIf (kind = ProjectionDrawingKind.ElementOrthographic) Then
            ' All runs over the validated, non-empty selection, so plan geometry is produced only
            ' when every selected reference is a beam or monolithic beam model; any other role in
            ' the selection leaves the geometry empty.
            If (requested.All(Function(reference) reference.Representation = SourceRepresentation.Model _
                AndAlso (String.Equals(reference.LogicalKind, "modelBeam", StringComparison.Ordinal) _
                OrElse String.Equals(reference.LogicalKind, "modelSiteMonolitBeams", StringComparison.Ordinal)))) Then
                ' Для выбранных балок строится план по их геометрии.
                annotatedGeometry = BridgePlanGeometryProducer.Capture(scope, snapshots, planElements, 1R)
            End If
        End If
        Return New SourceCapture(scope, snapshotGeneration, frame, snapshots, annotations, annotatedGeometry)
    End Function

    ''' <summary>
    ''' Turns each failure reported by the parameter stores, and any exception from Create, into an
    ''' unavailable graph carrying a message, so a bridge plan can still be captured without deck
    ''' owners.
    ''' </summary>
    Private Shared Function LoadDeckPlanOwnerGraph(ByVal axisEntity As DwgEntity) As BridgeDeckPlanOwnerGraph
        Dim parameters As BridgeDeckParameters = Nothing
        Dim loadError As String = Nothing
        If (Not BridgeDeckParametersStore.TryLoadFromAxis(axisEntity, parameters, loadError)) Then
            ' An empty error from the parameter store is replaced by a fixed message, so the
            ' unavailable graph carries an explanation.
            Return BridgeDeckPlanOwnerGraph.Unavailable(If(String.IsNullOrWhiteSpace(loadError),
                "На главной оси отсутствуют параметры мостового полотна.", loadError))
        End If
        Dim superstructure As BridgeSuperstructureParameters = Nothing
        Dim superstructureError As String = Nothing
        Dim hasSuperstructure = BridgeSuperstructureParametersStore.TryLoadFromAxis(
            axisEntity, superstructure, superstructureError)
        ' Superstructure parameters are optional: a failed load with no message means they are
        ' absent and Create receives Nothing, while a failed load with a message makes the whole
        ' graph unavailable.
        If (Not hasSuperstructure AndAlso Not String.IsNullOrWhiteSpace(superstructureError)) Then
            Return BridgeDeckPlanOwnerGraph.Unavailable(superstructureError)
        End If
        Try
            Return BridgeDeckPlanOwnerGraph.Create(parameters, If(hasSuperstructure, superstructure, Nothing))
        Catch ex As Exception
            Return BridgeDeckPlanOwnerGraph.Unavailable(
                "Не удалось сопоставить владельцев контуров мостового полотна: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Builds the axis geometry and one anchor per support axis for plan dimensioning. Main axis
    ''' problems throw, because the plan frame depends on the axis, while support axis problems
    ''' become issues so the plan geometry is still captured.
    ''' </summary>
    Private Shared Function BuildPlanAnnotations(ByVal scope As SupportScope,
                                                 ByVal bridgeAxis As TaggedEntity,
                                                 ByVal tagged As IReadOnlyList(Of TaggedEntity),
                                                 ByVal frame As SourceFrame) _
    As BridgePlanAnnotationSnapshot
        ' Ось моста задает продольное направление и стационирование для всех размерных цепочек.
        Dim axis = TryCast(bridgeAxis.Entity, DwgPolyline)
        ValidateBridgeAxis(axis)
        Dim path = New Polyline3D()
        ' GetPolyline fills the path from the entity; the path's plan length must then be finite
        ' and positive.
        axis.GetPolyline(path)
        Dim axisLength = path.Length2D
        If (Double.IsNaN(axisLength) OrElse Double.IsInfinity(axisLength) OrElse axisLength <= 0.0R) Then
            Throw InvalidRecord(bridgeAxis.Data, "Не удалось определить длину главной оси моста.")
        End If
        ' Вершины сохраняют реальные отрезки полилинии, если ось моста криволинейна.
        If (path.Count <> axis.Count) Then
            Throw InvalidRecord(bridgeAxis.Data, "Не удалось согласовать вершины главной оси моста.")
        End If
        Dim vertices = New List(Of BridgePlanAxisVertex)(path.Count)
        For index = 0 To path.Count - 1
            Dim source = path(index).Vertex
            ' Each vertex keeps its Z and takes the bulge of the entity vertex at the same index.
            vertices.Add(New BridgePlanAxisVertex(
                New ModelPoint3(source.X, source.Y, source.Z), axis(index).Bugle))
        Next
        Dim axisSnapshot = New BridgePlanAxisSnapshot(
            RequiredIdentity(bridgeAxis.Data.IdElement, "ось моста"), vertices, axisLength)
        ' Anchors and issues are filled together below; each issue names the annotation group it
        ' disables.
        Dim supports = New List(Of BridgePlanSupportAnchor)()
        Dim issues = New List(Of BridgePlanAnnotationIssue)()
        ' Support axes are the pillar axis records of the same structure, matched by trimmed
        ' structure id.
        Dim supportAxes = tagged.
            Where(Function(item) item.Data.Name = StructureElement.typeObject.axisPillar _
                AndAlso String.Equals(item.Data.IdStructure.Trim(), scope.BridgeId, StringComparison.Ordinal)).
            ToList()
        ' With no support axes every support-dependent group gets the same issue, and no
        ' span-chain check follows because the anchor list stays empty.
        If (supportAxes.Count = 0) Then
            AddSupportIssues(issues, "support-axes-missing", "Для моста не найдены оси опор.")
        Else
            ' Any exception inside the loop, including those from ReadSupportNumber, discards all
            ' anchors gathered so far, so the annotations never hold a partial set of supports.
            Try
                Dim identities = New HashSet(Of String)(StringComparer.Ordinal)
                Dim numbers = New HashSet(Of Integer)()
                For Each stored In supportAxes
                    Dim identity = RequiredIdentity(stored.Data.IdElement, "ось опоры")
                    ' Ids and support numbers must both be unique across the bridge's support
                    ' axes.
                    Dim number = SupportDrawingSourceAdapter.ReadSupportNumber(stored.Data, True)
                    If (Not identities.Add(identity)) Then
                        Throw InvalidRecord(stored.Data, "Идентификатор оси опоры повторяется.")
                    End If
                    If (Not numbers.Add(number)) Then
                        Throw InvalidRecord(stored.Data, "Номер опоры повторяется.")
                    End If
                    Dim line = TryCast(stored.Entity, DwgLine)
                    If (line Is Nothing) Then Throw InvalidRecord(stored.Data, "Ось опоры не является отрезком.")
                    Dim directionX = line.EndPoint.X - line.StartPoint.X
                    Dim directionY = line.EndPoint.Y - line.StartPoint.Y
                    Dim squaredLength = directionX * directionX + directionY * directionY
                    ' The limit 1e-18 on the squared length means a planar length of at most 1e-9
                    ' counts as zero.
                    If (squaredLength <= 0.000000000000000001R) Then
                        Throw InvalidRecord(stored.Data, "Ось опоры имеет нулевую длину в плане.")
                    End If
                    ' Exactly one distinct crossing is required: zero means the support misses the
                    ' axis, and two or more would give no single station.
                    Dim intersections = DistinctIntersections(
                        path.GetIntersections(line.StartPoint.Pos, line.EndPoint.Pos))
                    If (intersections.Count <> 1) Then
                        Throw InvalidRecord(stored.Data, "Ось опоры должна иметь одно пересечение с осью моста.")
                    End If
                    Dim distance As Double
                    Dim sideOffset As Double
                    ' PosToStaOffset converts the crossing point into a station along the axis,
                    ' stored as the anchor's distance; only the station is kept.
                    If (Not path.PosToStaOffset(intersections(0), distance, sideOffset) _
                        OrElse Double.IsNaN(distance) OrElse Double.IsInfinity(distance)) Then
                        Throw InvalidRecord(stored.Data, "Не удалось определить пикет оси опоры.")
                    End If
                    ' The crossing is projected onto the support line to interpolate its
                    ' elevation: for a line from (0,0,10) to (4,0,14) crossing at (1,0),
                    ' directionX is 4, squaredLength 16, lineParameter 0.25 and intersectionZ 11.
                    Dim lineParameter = ((intersections(0).X - line.StartPoint.X) * directionX +
                        (intersections(0).Y - line.StartPoint.Y) * directionY) / squaredLength
                    Dim intersectionZ = line.StartPoint.Z + (line.EndPoint.Z - line.StartPoint.Z) * lineParameter
                    If (Double.IsNaN(intersectionZ) OrElse Double.IsInfinity(intersectionZ)) Then
                        Throw InvalidRecord(stored.Data, "Не удалось определить отметку оси опоры.")
                    End If
                    ' Each anchor stores both line ends, the crossing with its interpolated Z, the
                    ' station and the elevation.
                    supports.Add(New BridgePlanSupportAnchor(
                        identity, number,
                        New ModelPoint3(line.StartPoint.X, line.StartPoint.Y, line.StartPoint.Z),
                        New ModelPoint3(line.EndPoint.X, line.EndPoint.Y, line.EndPoint.Z),
                        New ModelPoint3(intersections(0).X, intersections(0).Y, intersectionZ),
                        distance, intersectionZ))
                Next
            Catch ex As Exception
                ' Некорректная ось опоры отключает три группы подписей, не затрагивая геометрию плана.
                supports.Clear()
                AddSupportIssues(issues, "support-axis-invalid", ex.Message)
            End Try
        End If
        ' With two or more anchors, a station order that disagrees with the frame order is
        ' reported only for the span chain; support axes and elevations remain usable.
        If (supports.Count > 1 AndAlso Not HasUsableStationOrder(supports, frame)) Then
            issues.Add(New BridgePlanAnnotationIssue(
                BridgePlanAnnotationGroup.SpanChain, "ambiguous-station-order",
                "Порядок осей опор вдоль главной оси неоднозначен."))
        ElseIf (supports.Count = 1) Then
            ' A single anchor cannot form a span; the check keeps a second span-chain issue from
            ' being added.
            If Not issues.Any(Function(item) item.Group = BridgePlanAnnotationGroup.SpanChain) Then
                issues.Add(New BridgePlanAnnotationIssue(
                    BridgePlanAnnotationGroup.SpanChain, "span-chain-unavailable",
                    "Для цепочки пролётов требуется не менее двух осей опор."))
            End If
        End If
        Return New BridgePlanAnnotationSnapshot(axisSnapshot, supports, issues)
    End Function

    ''' <summary>
    ''' Drops points with any NaN or infinite coordinate and treats a point within 1e-7 of a kept
    ''' point on both X and Y as the same crossing. A Nothing input yields an empty list, which the
    ''' caller rejects as zero crossings.
    ''' </summary>
    Private Shared Function DistinctIntersections(ByVal intersections As IEnumerable(Of Vector2D)) As List(Of Vector2D)
        ' Пересечение в вершине полилинии может быть найдено соседними сегментами.
        Dim result = New List(Of Vector2D)()
        If (intersections Is Nothing) Then Return result
        For Each candidate In intersections
            If (Double.IsNaN(candidate.X) OrElse Double.IsInfinity(candidate.X) _
                OrElse Double.IsNaN(candidate.Y) OrElse Double.IsInfinity(candidate.Y)) Then Continue For
            If (Not result.Any(Function(existing) Math.Abs(existing.X - candidate.X) <= 0.0000001R AndAlso
                Math.Abs(existing.Y - candidate.Y) <= 0.0000001R)) Then result.Add(candidate)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Sorts anchors by frame X, then requires each next anchor to lie more than FrameTolerance
    ''' further along the frame and to move the station in the same direction as the first step.
    ''' Frame X 0, 30, 60 with stations 100, 70, 40 stays negative and passes; stations 100, 130,
    ''' 120 flip sign and give False.
    ''' </summary>
    Private Shared Function HasUsableStationOrder(ByVal supports As IEnumerable(Of BridgePlanSupportAnchor),
                                                  ByVal frame As SourceFrame) As Boolean
        ' Порядок вдоль оси должен полностью соответствовать порядку вдоль рамки чертежа.
        Dim ordered = supports.OrderBy(Function(item) frame.ToLocal(item.Intersection).X).ToArray()
        ' Fewer than two anchors give no order at all.
        If (ordered.Length < 2) Then Return False
        Dim direction = 0
        For index = 1 To ordered.Length - 1
            Dim firstFrameX = frame.ToLocal(ordered(index - 1).Intersection).X
            Dim secondFrameX = frame.ToLocal(ordered(index).Intersection).X
            ' Two anchors at the same frame position, or at the same station, make the order
            ' ambiguous.
            If (Math.Abs(secondFrameX - firstFrameX) <= FrameTolerance) Then Return False
            Dim axisDelta = ordered(index).AxisStationMetres - ordered(index - 1).AxisStationMetres
            If (Math.Abs(axisDelta) <= FrameTolerance) Then Return False
            Dim currentDirection = Math.Sign(axisDelta)
            If (direction = 0) Then
                direction = currentDirection
            ElseIf (direction <> currentDirection) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Puts one issue with the same code and message into each of the three support-dependent
    ''' groups: support axes, span chain and support axis elevations.
    ''' </summary>
    Private Shared Sub AddSupportIssues(ByVal issues As ICollection(Of BridgePlanAnnotationIssue),
                                        ByVal code As String, ByVal message As String)
        issues.Add(New BridgePlanAnnotationIssue(BridgePlanAnnotationGroup.SupportAxes, code, message))
        issues.Add(New BridgePlanAnnotationIssue(BridgePlanAnnotationGroup.SpanChain, code, message))
        issues.Add(New BridgePlanAnnotationIssue(BridgePlanAnnotationGroup.SupportAxisElevations, code, message))
    End Sub

    ''' <summary>
    ''' Picks the frame for an element drawing. Each reference must resolve to exactly one record by
    ''' trimmed structure id, trimmed element id and role name. A lone beam gets its own axis frame,
    ''' a selection without support parts keeps the bridge frame, and support parts must all belong
    ''' to one support and use that support's pillar axis.
    ''' </summary>
    Private Shared Function ResolvePartFrame(ByVal scope As SupportScope,
                                             ByVal requested As IReadOnlyList(Of SourceElementReference),
                                             ByVal tagged As IReadOnlyList(Of TaggedEntity),
                                             ByVal bridgeFrame As SourceFrame) As SourceFrame
        ' Деталь опоры строится относительно оси своей опоры.
        Dim selected = New List(Of TaggedEntity)()
        For Each reference In requested
            Dim matches = tagged.Where(Function(item) String.Equals(item.Data.IdStructure.Trim(), scope.BridgeId, StringComparison.Ordinal) _
                AndAlso String.Equals(item.Data.IdElement.Trim(), reference.RawElementId, StringComparison.Ordinal) _
                AndAlso String.Equals(item.Data.Name.ToString(), reference.LogicalKind, StringComparison.Ordinal)).ToList()
            If (matches.Count <> 1) Then
                Throw New InvalidOperationException("Выбранная модель не найдена по точному идентификатору и роли.")
            End If
            ' A found record with a skipped role, or on an entity that is not a 3D model, is still
            ' rejected.
            If (Not IsProjectionModelRole(matches(0).Data.Name) OrElse TypeOf matches(0).Entity IsNot DwgModel3DElement) Then
                Throw InvalidRecord(matches(0).Data, "Выбранный элемент не является поддерживаемой 3D-моделью.")
            End If
            selected.Add(matches(0))
        Next
        ' Одиночная балка строится в рамке своей оси, детали одной опоры - в рамке оси опоры.
        If (selected.Count = 1 AndAlso selected(0).Data.Name = StructureElement.typeObject.modelBeam) Then
            Return ResolveBeamFrame(selected(0), tagged)
        End If
        Dim partStates = selected.Select(Function(item) IsSupportPartRole(item.Data.Name)).ToArray()
        ' When no selected model is a support part, the drawing keeps the chord frame of the
        ' bridge.
        If (partStates.All(Function(value) Not value)) Then Return bridgeFrame
        ' Support parts mixed with any other selected model throw.
        If (partStates.Any(Function(value) Not value)) Then
            Throw New InvalidOperationException("Детали опоры нельзя объединять на одном листе с элементами пролётного строения.")
        End If
        ' Distinct lets several parts of one support pass: numbers 3, 3, 3 give one value, while 3
        ' and 4 give two and throw.
        Dim supportNumbers = selected.Select(Function(item) SupportDrawingSourceAdapter.ReadSupportNumber(item.Data, False)).Distinct().ToArray()
        If (supportNumbers.Length <> 1) Then
            Throw New InvalidOperationException("Выберите детали только одной опоры.")
        End If
        Dim axes = tagged.Where(Function(item) item.Data.Name = StructureElement.typeObject.axisPillar _
            AndAlso String.Equals(item.Data.IdStructure.Trim(), scope.BridgeId, StringComparison.Ordinal) _
            AndAlso SupportDrawingSourceAdapter.ReadSupportNumber(item.Data, True) = supportNumbers(0)).ToList()
        ' Exactly one pillar axis of the bridge must carry that support number.
        If (axes.Count <> 1) Then Throw New InvalidOperationException("Ось выбранной опоры отсутствует или неоднозначна.")
        Dim axis = TryCast(axes(0).Entity, DwgLine)
        If (axis Is Nothing) Then Throw InvalidRecord(axes(0).Data, "Ось опоры не является отрезком.")
        Return SupportFrontProjectionFrame.Create(axis)
    End Function

    ''' <summary>
    ''' Finds the unique beam axis record with the model's structure id, compared as stored without
    ''' trimming, and the same canonical key, then checks its end coordinates before building the
    ''' frame.
    ''' </summary>
    Private Shared Function ResolveBeamFrame(ByVal model As TaggedEntity,
                                             ByVal tagged As IReadOnlyList(Of TaggedEntity)) As SourceFrame
        ' Рамка балки проходит через середину её оси вдоль направления оси в плане.
        Dim canonicalKey = BridgeSectionSourceIdentity.BuildCanonicalKey(model.Data)
        ' An empty canonical key would match every axis whose key is also empty, so it is rejected
        ' up front.
        If (canonicalKey.Length = 0) Then Throw InvalidRecord(model.Data, "Не удалось определить семантический ключ балки.")
        Dim axes = tagged.Where(Function(item) item.Data.Name = StructureElement.typeObject.axisBeam _
            AndAlso String.Equals(item.Data.IdStructure, model.Data.IdStructure, StringComparison.Ordinal) _
            AndAlso String.Equals(BridgeSectionSourceIdentity.BuildCanonicalKey(item.Data), canonicalKey, StringComparison.Ordinal)).ToList()
        If (axes.Count <> 1) Then Throw New InvalidOperationException("Ось выбранной балки отсутствует или неоднозначна.")
        Dim line = TryCast(axes(0).Entity, DwgLine)
        If (line Is Nothing) Then Throw InvalidRecord(axes(0).Data, "Ось балки не является отрезком.")
        Dim firstSource = line.StartPoint
        Dim lastSource = line.EndPoint
        If (Double.IsNaN(firstSource.X) OrElse Double.IsInfinity(firstSource.X) _
            OrElse Double.IsNaN(firstSource.Y) OrElse Double.IsInfinity(firstSource.Y) _
            OrElse Double.IsNaN(firstSource.Z) OrElse Double.IsInfinity(firstSource.Z) _
            OrElse Double.IsNaN(lastSource.X) OrElse Double.IsInfinity(lastSource.X) _
            OrElse Double.IsNaN(lastSource.Y) OrElse Double.IsInfinity(lastSource.Y) _
            OrElse Double.IsNaN(lastSource.Z) OrElse Double.IsInfinity(lastSource.Z)) Then
            Throw InvalidRecord(axes(0).Data, "Ось балки содержит некорректные координаты.")
        End If
        Dim firstPoint = New ModelPoint3(firstSource.X, firstSource.Y, firstSource.Z)
        Dim lastPoint = New ModelPoint3(lastSource.X, lastSource.Y, lastSource.Z)
        ' Упорядочение концов делает направление рамки независимым от направления отрисовки оси.
        OrderEndpoints(firstPoint, lastPoint)
        Dim deltaX = lastPoint.X - firstPoint.X
        Dim deltaY = lastPoint.Y - firstPoint.Y
        ' Only the planar extent is tested, so an axis whose ends share X and Y throws even when
        ' it differs in Z.
        If (Double.IsNaN(deltaX) OrElse Double.IsInfinity(deltaX) _
            OrElse Double.IsNaN(deltaY) OrElse Double.IsInfinity(deltaY) _
            OrElse Math.Max(Math.Abs(deltaX), Math.Abs(deltaY)) <= FrameTolerance) Then
            Throw InvalidRecord(axes(0).Data, "Ось балки имеет нулевую длину в плане.")
        End If
        ' Halving each coordinate before adding keeps the midpoint finite for any finite
        ' endpoints; the direction vector has no Z component.
        Return SourceFrame.CreateFromOriginAndDirection(
            New ModelPoint3(firstPoint.X * 0.5R + lastPoint.X * 0.5R,
                            firstPoint.Y * 0.5R + lastPoint.Y * 0.5R,
                            firstPoint.Z * 0.5R + lastPoint.Z * 0.5R),
            New ModelPoint3(deltaX, deltaY, 0.0R), Nothing)
    End Function

    ''' <summary>
    ''' Builds the beam's span axis: only an I-beam model that is alone under its canonical key,
    ''' paired with exactly one I-beam axis of that key whose id is unique in the structure, gets a
    ''' result. Any failed check or exception yields Nothing, so this optional data never makes a
    ''' capture fail.
    ''' </summary>
    Private Shared Function TryBuildBeamAxisSnapshot(ByVal model As TaggedEntity,
                                                     ByVal tagged As IReadOnlyList(Of TaggedEntity)) _
    As SourceBeamAxisSnapshot
        ' Балка получает номер пролёта и ось из записи с тем же семантическим ключом;
        ' при любой неоднозначности снимок оси не создаётся.
        Try
            If (model Is Nothing _
                OrElse model.Data.Name <> StructureElement.typeObject.modelBeam _
                OrElse model.Data.ClassObject <> StructureElement.classStructure.BeamI _
                OrElse model.Data.getBeamI() Is Nothing) Then Return Nothing
            Dim canonicalKey = BridgeSectionSourceIdentity.BuildCanonicalKey(model.Data)
            If (canonicalKey.Length = 0) Then Return Nothing
            Dim modelIdentity = model.Data.IdStructure
            Dim modelsWithSameSemantic = tagged.
                Where(Function(item) item.Data.Name = StructureElement.typeObject.modelBeam _
                    AndAlso item.Data.ClassObject = StructureElement.classStructure.BeamI _
                    AndAlso String.Equals(item.Data.IdStructure, modelIdentity, StringComparison.Ordinal) _
                    AndAlso String.Equals(BridgeSectionSourceIdentity.BuildCanonicalKey(item.Data), canonicalKey,
                        StringComparison.Ordinal)).ToList()
            ' ReferenceEquals confirms that the single match is this very entity, not another
            ' record that happens to share the key.
            If (modelsWithSameSemantic.Count <> 1 OrElse Not Object.ReferenceEquals(modelsWithSameSemantic(0).Entity, model.Entity)) Then Return Nothing
            Dim axes = tagged.
                Where(Function(item) item.Data.Name = StructureElement.typeObject.axisBeam _
                    AndAlso item.Data.ClassObject = StructureElement.classStructure.BeamI _
                    AndAlso String.Equals(item.Data.IdStructure, modelIdentity, StringComparison.Ordinal) _
                    AndAlso String.Equals(BridgeSectionSourceIdentity.BuildCanonicalKey(item.Data), canonicalKey,
                        StringComparison.Ordinal)).ToList()
            If (axes.Count <> 1) Then Return Nothing
            Dim stored = axes(0)
            Dim axisIdentity = RequiredIdentity(stored.Data.IdElement, "ось балки")
            ' Besides the key match, the axis id itself must occur on only one beam axis of the
            ' structure, compared after trimming.
            If (tagged.AsEnumerable().Count(Function(item) item.Data.Name = StructureElement.typeObject.axisBeam _
                AndAlso String.Equals(item.Data.IdStructure, modelIdentity, StringComparison.Ordinal) _
                AndAlso Not String.IsNullOrWhiteSpace(item.Data.IdElement) _
                AndAlso String.Equals(item.Data.IdElement.Trim(), axisIdentity, StringComparison.Ordinal)) <> 1) Then Return Nothing
            Dim beam = stored.Data.getBeamI()
            Dim line = TryCast(stored.Entity, DwgLine)
            ' Span numbers start at 1; a shifts the span start back along the axis, and b adds to
            ' the span length for custom geometry, so both must be finite and non-negative.
            If (beam Is Nothing OrElse line Is Nothing OrElse beam.numberProlet < 1) Then Return Nothing
            If (Not Finite(beam.a) OrElse beam.a < 0R OrElse Not Finite(beam.b) OrElse beam.b < 0R) Then Return Nothing
            Dim firstSource = line.StartPoint
            Dim secondSource = line.EndPoint
            If (Not Finite(firstSource.X) OrElse Not Finite(firstSource.Y) OrElse Not Finite(firstSource.Z) _
                OrElse Not Finite(secondSource.X) OrElse Not Finite(secondSource.Y) OrElse Not Finite(secondSource.Z)) Then Return Nothing
            Dim direction As Double() = Nothing
            Dim axisLength As Double
            If (Not TryNormalizeBeamAxis(firstSource, secondSource, direction, axisLength)) Then Return Nothing
            Dim spanLength As Double
            ' Custom-geometry beams derive their span from the drawn axis length plus a and b;
            ' standard beams use beam.lenght whatever the drawn axis length is.
            If (beam.CustomGeometry IsNot Nothing) Then
                spanLength = axisLength + beam.a + beam.b
            Else
                spanLength = beam.lenght
            End If
            If (Not Finite(spanLength) OrElse spanLength <= 0.0R) Then Return Nothing
            ' Example: axis from (0,0,0) to (20,0,0), a = 0.3, b = 0.5, custom geometry: direction
            ' (1,0,0), spanLength 20.8, first point (-0.3,0,0), second point (20.5,0,0).
            Dim firstAxisPoint = New ModelPoint3(firstSource.X - direction(0) * beam.a,
                                                 firstSource.Y - direction(1) * beam.a,
                                                 firstSource.Z - direction(2) * beam.a)
            Dim secondAxisPoint = New ModelPoint3(firstAxisPoint.X + direction(0) * spanLength,
                                                  firstAxisPoint.Y + direction(1) * spanLength,
                                                  firstAxisPoint.Z + direction(2) * spanLength)
            ' The snapshot keeps the drawn axis ends as well as the span ends derived from them.
            Return New SourceBeamAxisSnapshot(beam.numberProlet, beam.numberRow, axisIdentity,
                New ModelPoint3(firstSource.X, firstSource.Y, firstSource.Z), New ModelPoint3(secondSource.X, secondSource.Y, secondSource.Z),
                firstAxisPoint, secondAxisPoint)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the unit direction and 3D length of the segment, or False for non-finite or
    ''' near-zero input. For deltas (3, 4, 0) the scale is 4, the scaled components (0.75, 1, 0),
    ''' the scaled length 1.25, so length 5 and direction (0.6, 0.8, 0).
    ''' </summary>
    Private Shared Function TryNormalizeBeamAxis(ByVal startPoint As Vector3D, ByVal endPoint As Vector3D,
                                                 ByRef direction As Double(), ByRef length As Double) As Boolean
        ' Масштабирование исключает переполнение при вычислении нормы без искажения направления оси.
        Dim deltaX = endPoint.X - startPoint.X
        Dim deltaY = endPoint.Y - startPoint.Y
        Dim deltaZ = endPoint.Z - startPoint.Z
        If (Not Finite(deltaX) OrElse Not Finite(deltaY) OrElse Not Finite(deltaZ)) Then Return False
        Dim scale = Math.Max(Math.Abs(deltaX), Math.Max(Math.Abs(deltaY), Math.Abs(deltaZ)))
        ' A largest component at or below 1e-12 is treated as a zero-length axis.
        If (Not Finite(scale) OrElse scale <= 0.000000000001R) Then Return False
        Dim scaledX = deltaX / scale
        Dim scaledY = deltaY / scale
        Dim scaledZ = deltaZ / scale
        Dim scaledLength = Math.Sqrt(scaledX * scaledX + scaledY * scaledY + scaledZ * scaledZ)
        If (Not Finite(scaledLength) OrElse scaledLength <= 0.0R) Then Return False
        length = scale * scaledLength
        If (Not Finite(length) OrElse length <= 0.0R) Then Return False
        direction = {scaledX / scaledLength, scaledY / scaledLength, scaledZ / scaledLength}
        Return Finite(direction(0)) AndAlso Finite(direction(1)) AndAlso Finite(direction(2))
    End Function

    ''' <summary>
    ''' Returns the planar outline of the beam's triangles. It requires a standard I-beam model
    ''' alone under its canonical key, one matching I-beam axis with valid coordinates and no custom
    ''' geometry, and one matching plan contour with a valid closed outline. The contour only gates
    ''' the result; the returned points come from the triangles.
    ''' </summary>
    Private Shared Function TryBuildBeamTopBoundaryMask(ByVal model As TaggedEntity,
                                                        ByVal triangles As IEnumerable(Of ModelTriangle),
                                                        ByVal tagged As IReadOnlyList(Of TaggedEntity)) _
    As IReadOnlyList(Of ViewPoint2)
        ' Контур строится только для типовой балки с однозначными осью и планом;
        ' в остальных случаях маска не создаётся.
        Try
            If (model Is Nothing _
                OrElse model.Data.Name <> StructureElement.typeObject.modelBeam _
                OrElse model.Data.ClassObject <> StructureElement.classStructure.BeamI) Then Return Nothing
            Dim modelBeam = model.Data.getBeamI()
            ' Custom geometry on either the model record or its axis record disables the mask.
            If (modelBeam Is Nothing OrElse modelBeam.CustomGeometry IsNot Nothing) Then Return Nothing
            Dim canonicalKey = BridgeSectionSourceIdentity.BuildCanonicalKey(model.Data)
            If (canonicalKey.Length = 0) Then Return Nothing
            Dim models = tagged.
                Where(Function(item) item.Data.Name = StructureElement.typeObject.modelBeam _
                    AndAlso item.Data.ClassObject = StructureElement.classStructure.BeamI _
                    AndAlso String.Equals(item.Data.IdStructure, model.Data.IdStructure, StringComparison.Ordinal) _
                    AndAlso String.Equals(BridgeSectionSourceIdentity.BuildCanonicalKey(item.Data), canonicalKey,
                        StringComparison.Ordinal)).ToList()
            If (models.Count <> 1 OrElse Not Object.ReferenceEquals(models(0).Entity, model.Entity)) Then Return Nothing
            Dim axes = tagged.
                Where(Function(item) item.Data.Name = StructureElement.typeObject.axisBeam _
                    AndAlso item.Data.ClassObject = StructureElement.classStructure.BeamI _
                    AndAlso String.Equals(item.Data.IdStructure, model.Data.IdStructure, StringComparison.Ordinal) _
                    AndAlso String.Equals(BridgeSectionSourceIdentity.BuildCanonicalKey(item.Data), canonicalKey,
                        StringComparison.Ordinal)).ToList()
            If (axes.Count <> 1) Then Return Nothing
            Dim beam = axes(0).Data.getBeamI()
            If (beam Is Nothing OrElse beam.CustomGeometry IsNot Nothing OrElse Not ValidBeamAxis(TryCast(axes(0).Entity, DwgLine))) Then Return Nothing
            Dim bodies = tagged.
                Where(Function(item) item.Data.Name = StructureElement.typeObject.beamPlanContour _
                    AndAlso item.Data.ClassObject = StructureElement.classStructure.BeamI _
                    AndAlso String.Equals(item.Data.IdStructure, model.Data.IdStructure, StringComparison.Ordinal) _
                    AndAlso String.Equals(BridgeSectionSourceIdentity.BuildCanonicalKey(item.Data), canonicalKey,
                        StringComparison.Ordinal)).ToList()
            If (bodies.Count <> 1) Then Return Nothing
            ' The plan contour must be a BridgeBeamPlanEntity; any other entity type under that
            ' role gives no mask.
            Dim plan = TryCast(bodies(0).Entity, BridgeBeamPlanEntity)
            If (plan Is Nothing OrElse Not ValidClosedPlanOutline(plan.Outline)) Then Return Nothing
            Return UnionTriangleFootprint(triangles)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike TryNormalizeBeamAxis it ignores Z, so an axis whose ends differ only in elevation is
    ''' rejected.
    ''' </summary>
    Private Shared Function ValidBeamAxis(ByVal axis As DwgLine) As Boolean
        ' Ось балки должна иметь конечные координаты и ненулевую длину в плане.
        If (axis Is Nothing) Then Return False
        Dim start = axis.StartPoint, finish = axis.EndPoint
        If (Not Finite(start.X) OrElse Not Finite(start.Y) OrElse Not Finite(start.Z) _
            OrElse Not Finite(finish.X) OrElse Not Finite(finish.Y) OrElse Not Finite(finish.Z)) Then Return False
        Dim deltaX = finish.X - start.X, deltaY = finish.Y - start.Y
        Return Finite(deltaX) AndAlso Finite(deltaY) AndAlso Math.Max(Math.Abs(deltaX), Math.Abs(deltaY)) > FrameTolerance
    End Function

    ''' <summary>
    ''' Accepts a closed ring of 4 to 10001 points, all finite, whose last point exactly repeats the
    ''' first, with at least three distinct vertices and forming a valid polygon of positive area. A
    ''' square given as five points, the fifth repeating the first, has four distinct vertices and
    ''' passes.
    ''' </summary>
    Private Shared Function ValidClosedPlanOutline(ByVal points As IReadOnlyList(Of Vector2D)) As Boolean
        ' Контур переносится к первой точке, чтобы сохранить точность проверки.
        If (points Is Nothing OrElse points.Count < 4 OrElse points.Count > 10001) Then Return False
        If (Not SamePoint(points(0), points(points.Count - 1))) Then Return False
        Dim reference = points(0)
        ' In Visual Basic the bound is the upper index, so the array holds points.Count elements,
        ' one per input point including the closing one.
        Dim coordinates = New NetTopologySuite.Geometries.Coordinate(points.Count - 1) {}
        Dim distinct = New HashSet(Of String)(StringComparer.Ordinal)
        For index = 0 To points.Count - 1
            Dim source = points(index)
            If (Not Finite(source.X) OrElse Not Finite(source.Y)) Then Return False
            coordinates(index) = New NetTopologySuite.Geometries.Coordinate(
                source.X - reference.X, source.Y - reference.Y)
            If (index < points.Count - 1) Then
                ' Distinct vertices are keyed by round-trip text of the original coordinates,
                ' skipping the closing point so it is not counted twice.
                distinct.Add(source.X.ToString("R", CultureInfo.InvariantCulture) & "|" & source.Y.ToString("R", CultureInfo.InvariantCulture))
            End If
        Next
        If (distinct.Count < 3) Then Return False
        Dim factory = New NetTopologySuite.Geometries.GeometryFactory()
        ' Equal first and last points stay equal after subtracting the same reference, so the
        ' shifted ring is closed as CreateLinearRing needs.
        Dim polygon = factory.CreatePolygon(factory.CreateLinearRing(coordinates))
        ' IsValid rejects self-intersecting rings, which the distinct-vertex count alone cannot
        ' catch.
        Return Not polygon.IsEmpty AndAlso polygon.IsValid AndAlso polygon.Area > 0.0R
    End Function

    ''' <summary>
    ''' Projects each triangle onto XY relative to the first vertex of the first triangle, skips
    ''' degenerate ones, unions the rest and shifts the exterior ring back to drawing coordinates.
    ''' It returns Nothing for no triangles, any non-finite coordinate, a union that is not one
    ''' polygon, real holes or a ring outside 4 to 10001 points.
    ''' </summary>
    Private Shared Function UnionTriangleFootprint(ByVal triangles As IEnumerable(Of ModelTriangle)) As IReadOnlyList(Of ViewPoint2)
        ' Проекции треугольников на план объединяются в один контур.
        If (triangles Is Nothing) Then Return Nothing
        Dim source = triangles.ToList()
        If (source.Count = 0) Then Return Nothing
        Dim reference = source(0).A
        Dim factory = New NetTopologySuite.Geometries.GeometryFactory()
        Dim polygons = New List(Of NetTopologySuite.Geometries.Geometry)()
        For Each triangle In source
            Dim coordinates = {
                New NetTopologySuite.Geometries.Coordinate(triangle.A.X - reference.X, triangle.A.Y - reference.Y),
                New NetTopologySuite.Geometries.Coordinate(triangle.B.X - reference.X, triangle.B.Y - reference.Y),
                New NetTopologySuite.Geometries.Coordinate(triangle.C.X - reference.X, triangle.C.Y - reference.Y),
                New NetTopologySuite.Geometries.Coordinate(triangle.A.X - reference.X, triangle.A.Y - reference.Y)}
            If (coordinates.Any(Function(point) Not Finite(point.X) OrElse Not Finite(point.Y))) Then Return Nothing
            ' Twice the signed area by the cross product: triangle (0,0), (1,0), (0,1) gives 1·1 −
            ' 0·0 = 1; faces standing vertically project to near-zero area and are skipped at
            ' 1e-18.
            Dim twiceArea = (coordinates(1).X - coordinates(0).X) * (coordinates(2).Y - coordinates(0).Y) _
                - (coordinates(1).Y - coordinates(0).Y) * (coordinates(2).X - coordinates(0).X)
            If (Math.Abs(twiceArea) <= 0.000000000000000001R) Then Continue For
            Dim polygon = factory.CreatePolygon(factory.CreateLinearRing(coordinates))
            If (polygon.IsValid AndAlso Not polygon.IsEmpty AndAlso polygon.Area > 0.0R) Then polygons.Add(polygon)
        Next
        If (polygons.Count = 0) Then Return Nothing
        ' TryCast to Polygon fails for a MultiPolygon, so a footprint that splits into separate
        ' parts returns Nothing.
        Dim combined = TryCast(NetTopologySuite.Operation.Union.UnaryUnionOp.Union(polygons),
            NetTopologySuite.Geometries.Polygon)
        If (combined Is Nothing OrElse combined.IsEmpty OrElse Not combined.IsValid OrElse combined.Area <= 0.0R) Then
            Return Nothing
        End If
        ' Допускаются только вырожденные внутренние кольца - дефекты триангуляции.
        If (combined.NumInteriorRings > 0) Then
            Dim holeArea = 0.0R
            For index = 0 To combined.NumInteriorRings - 1
                Dim hole = combined.GetInteriorRingN(index)
                Dim envelope = hole.EnvelopeInternal
                ' Each hole must fit in a 1e-7 box, and all holes together may cover at most
                ' 1e-12.
                If (envelope.Width > 0.0000001R OrElse envelope.Height > 0.0000001R) Then Return Nothing
                holeArea += NetTopologySuite.Algorithm.Area.OfRing(hole.Coordinates)
            Next
            If (holeArea > 0.000000000001R) Then Return Nothing
        End If
        ' A linear ring's coordinates are closed, so the returned list ends with a repeat of its
        ' first point.
        Dim exterior = combined.ExteriorRing.Coordinates
        If (exterior.Length < 4 OrElse exterior.Length > 10001) Then Return Nothing
        Dim result = New List(Of ViewPoint2)()
        For Each point In exterior
            result.Add(New ViewPoint2(point.X + reference.X, point.Y + reference.Y))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Exact comparison: a ring counts as closed only when the last point has exactly the same
    ''' coordinates as the first.
    ''' </summary>
    Private Shared Function SamePoint(ByVal first As Vector2D, ByVal second As Vector2D) As Boolean
        Return first.X = second.X AndAlso first.Y = second.Y
    End Function

    Private Shared Function Finite(ByVal value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    ''' <summary>
    ''' Uses only the first and last vertices in plan, with Z set to 0, so a curved axis still gets
    ''' a straight frame along its chord. An axis drawn from (100,0) to (0,0) is reordered to start
    ''' at (0,0), giving origin (50,0,0) and direction (100,0,0), the same as when drawn the other
    ''' way.
    ''' </summary>
    Private Shared Function CreateBridgeFrame(ByVal axis As DwgPolyline) As SourceFrame
        ' Рамка листа проходит через первую и последнюю вершины полилинии,
        ' сохраняя отдельное стационирование пикетов.
        ValidateBridgeAxis(axis)
        Dim firstSource = axis(0).Vertex
        Dim lastSource = axis(axis.Count - 1).Vertex
        Dim first = New ModelPoint3(firstSource.X, firstSource.Y, 0.0R)
        Dim last = New ModelPoint3(lastSource.X, lastSource.Y, 0.0R)
        OrderEndpoints(first, last)
        Dim deltaX = last.X - first.X
        Dim deltaY = last.Y - first.Y
        ' An open axis whose ends meet in plan has no chord and throws.
        If (Math.Sqrt(deltaX * deltaX + deltaY * deltaY) <= FrameTolerance) Then
            Throw New InvalidOperationException("Хорда главной оси моста имеет нулевую длину.")
        End If
        Return SourceFrame.CreateFromOriginAndDirection(
            New ModelPoint3(first.X * 0.5R + last.X * 0.5R, first.Y * 0.5R + last.Y * 0.5R, 0.0R),
            New ModelPoint3(deltaX, deltaY, 0.0R), Nothing)
    End Function

    ''' <summary>
    ''' Requires exactly one main axis for the scope's structure, and its trimmed id must equal the
    ''' scope's axis id, so a scope whose axis id no longer matches the drawing fails.
    ''' </summary>
    Private Shared Function FindBridgeAxis(ByVal scope As SupportScope,
                                           ByVal tagged As IEnumerable(Of TaggedEntity)) As TaggedEntity
        Dim axes = tagged.Where(Function(candidate) candidate.Data.Name = StructureElement.typeObject.axisBridge _
            AndAlso String.Equals(candidate.Data.IdStructure.Trim(), scope.BridgeId, StringComparison.Ordinal)).ToList()
        If (axes.Count <> 1) Then
            Throw New InvalidOperationException("Главная ось выбранного моста отсутствует или неоднозначна.")
        End If
        Dim stored = axes(0)
        If (Not String.Equals(stored.Data.IdElement.Trim(), scope.SupportAxisRawId, StringComparison.Ordinal)) Then
            Throw New InvalidOperationException("Связанная главная ось выбранного моста не найдена.")
        End If
        ValidateBridgeAxis(TryCast(stored.Entity, DwgPolyline))
        Return stored
    End Function

    ''' <summary>
    ''' Shared checks for a main axis, an open polyline with at least two vertices; the callers
    ''' index the first and last vertices only after these pass.
    ''' </summary>
    Private Shared Sub ValidateBridgeAxis(ByVal axis As DwgPolyline)
        If (axis Is Nothing) Then Throw New InvalidOperationException("Главная ось моста не является полилинией.")
        If (axis.Closed) Then Throw New InvalidOperationException("Главная ось моста не должна быть замкнута.")
        If (axis.Count < 2) Then Throw New InvalidOperationException("Главная ось моста должна содержать не менее двух вершин.")
    End Sub

    ''' <summary>
    ''' Orders two points by X, then Y, then Z, so the same segment yields the same pair whichever
    ''' way it was drawn; equal points stay as given.
    ''' </summary>
    Private Shared Sub OrderEndpoints(ByRef first As ModelPoint3, ByRef last As ModelPoint3)
        If (first.X > last.X OrElse (first.X = last.X AndAlso first.Y > last.Y) _
            OrElse (first.X = last.X AndAlso first.Y = last.Y AndAlso first.Z > last.Z)) Then
            Dim swap = first
            first = last
            last = swap
        End If
    End Sub

    ''' <summary>
    ''' Rejects Nothing items, non-model references, references of another scope and repeated raw
    ''' ids; an empty sequence passes here, which bridge plans accept.
    ''' </summary>
    Private Shared Sub ValidateRequestedReferences(ByVal scope As SupportScope,
                                                   ByVal references As IEnumerable(Of SourceElementReference))
        Dim identities = New HashSet(Of String)(StringComparer.Ordinal)
        For Each reference In references
            If (reference Is Nothing _
                OrElse reference.Representation <> SourceRepresentation.Model _
                OrElse Not scope.Matches(reference.Scope) _
                OrElse Not identities.Add(reference.RawElementId)) Then
                Throw New ArgumentException("Выбор должен содержать уникальные ссылки на модели этого моста.", NameOf(references))
            End If
        Next
    End Sub

    ''' <summary>
    ''' The semantic key joins the canonical key and the lower-cased role, e.g. K|role=modelbeam for
    ''' key K and role modelBeam, while LogicalKind keeps the role's original spelling for the exact
    ''' matches in ResolvePartFrame and CaptureEntities.
    ''' </summary>
    Private Shared Function CreateReference(ByVal scope As SupportScope, ByVal data As StructureElement) _
    As SourceElementReference
        Dim logicalKind = data.Name.ToString()
        Dim canonicalKey = BridgeSectionSourceIdentity.BuildCanonicalKey(data)
        If (canonicalKey.Length = 0) Then Throw InvalidRecord(data, "Не удалось построить семантический ключ модели.")
        Return New SourceElementReference(scope, RequiredIdentity(data.IdElement, "модель"),
            canonicalKey & "|role=" & logicalKind.ToLowerInvariant(), logicalKind, SourceRepresentation.Model)
    End Function

    ''' <summary>
    ''' Checked before IsProjectionModelRole in both listing and capture, so roles in this numeric
    ''' range are skipped even when their entity is a 3D model, instead of raising the
    ''' unsupported-type error.
    ''' </summary>
    Private Shared Function IsDeferredBridgeConeRole(ByVal role As StructureElement.typeObject) _
    As Boolean
        Select Case CInt(role)
            Case 220 To 225
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Roles offered and captured. Adding a role here makes its records listable and requires them
    ''' to sit on DwgModel3DElement; removing one makes any 3D model with that role throw during
    ''' listing and capture.
    ''' </summary>
    Private Shared Function IsProjectionModelRole(ByVal role As StructureElement.typeObject) As Boolean
        Select Case role
            Case StructureElement.typeObject.modelBeam, StructureElement.typeObject.modelNozzle,
                 StructureElement.typeObject.modelRigel, StructureElement.typeObject.modelCabinetWall,
                 StructureElement.typeObject.modelCabinetWallPlate, StructureElement.typeObject.modelGrillage,
                 StructureElement.typeObject.modelPile, StructureElement.typeObject.modelRack,
                 StructureElement.typeObject.modelLeftHand, StructureElement.typeObject.modelLeftHandCornice,
                 StructureElement.typeObject.modelRightHand, StructureElement.typeObject.modelRightHandCornice,
                 StructureElement.typeObject.modelLeftPostcard, StructureElement.typeObject.modelRightPostcard,
                 StructureElement.typeObject.modelSubFermenters, StructureElement.typeObject.modelPreparation,
                 StructureElement.typeObject.modelIcecutter, StructureElement.typeObject.modelSiteMonolitBeams,
                 StructureElement.typeObject.modelSiteMonolitPillar, StructureElement.typeObject.modelUSubFermenters,
                 StructureElement.typeObject.bridgeDeckLayerModel, StructureElement.typeObject.bridgeDeckSlabModel,
                 StructureElement.typeObject.transitionSlabModel, StructureElement.typeObject.transitionSlabBeddingModel,
                 StructureElement.typeObject.transitionSlabSleeperModel, StructureElement.typeObject.bridgeFenceBodyModel,
                 StructureElement.typeObject.bridgeFenceRailModel, StructureElement.typeObject.bridgeFencePostModel,
                 StructureElement.typeObject.bridgeFenceConsoleModel, StructureElement.typeObject.bridgeFenceFittingModel,
                 StructureElement.typeObject.bridgeFenceReflectorModel,
                 StructureElement.typeObject.bridgeEdgeConsoleModel
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Relies on the numeric order of the enumeration: every role between peremychkaModel and
    ''' pilotageModel counts as a support part, so inserting or moving enumeration members changes
    ''' this result.
    ''' </summary>
    Private Shared Function IsSupportPartRole(ByVal role As StructureElement.typeObject) As Boolean
        Return (role >= StructureElement.typeObject.peremychkaModel _
            AndAlso role <= StructureElement.typeObject.pilotageModel) _
            OrElse role = StructureElement.typeObject.modelSiteMonolitPillar _
            OrElse role = StructureElement.typeObject.modelUSubFermenters
    End Function

    ''' <summary>
    ''' Support parts are grouped per support and role: support 3 gives a key of support:3/ plus the
    ''' role name, with an invariant number in the key and a locale-formatted one in the caption.
    ''' Beams share one group, roles named with the bridgeFence prefix form the fence group and all
    ''' others fall into the deck group.
    ''' </summary>
    Private Shared Sub ResolveGroup(ByVal data As StructureElement, ByRef key As String, ByRef caption As String)
        If (IsSupportPartRole(data.Name)) Then
            Dim number = SupportDrawingSourceAdapter.ReadSupportNumber(data, False)
            key = "support:" & number.ToString(CultureInfo.InvariantCulture) & "/" & data.Name.ToString()
            caption = "Опора №" & number.ToString(CultureInfo.CurrentCulture) & " · " & StructureElement.GetDescription(data.Name)
        ElseIf (data.Name = StructureElement.typeObject.modelBeam _
            OrElse data.Name = StructureElement.typeObject.modelSiteMonolitBeams) Then
            key = "beams"
            caption = "Балки и омоноличивание"
        ElseIf (data.Name.ToString().StartsWith("bridgeFence", StringComparison.Ordinal)) Then
            key = "fences"
            caption = "Ограждения"
        Else
            key = "deck"
            caption = "Мостовое полотно"
        End If
    End Sub

    ''' <summary>
    ''' Keeps only entities for which the strict reader returns a record, preserving the input order
    ''' that all later scans and duplicate checks follow.
    ''' </summary>
    Private Shared Function ReadTagged(ByVal entities As IEnumerable(Of DwgEntity)) As List(Of TaggedEntity)
        ' Неполный тип на активном слое прерывает создание, а не становится пропущенной деталью.
        If (entities Is Nothing) Then Throw New ArgumentNullException(NameOf(entities))
        Dim result = New List(Of TaggedEntity)()
        For Each entity In entities
            If (entity Is Nothing) Then Throw New InvalidOperationException("Список примитивов содержит пустой элемент.")
            Dim data = SupportDrawingSourceAdapter.ReadTaggedRecordStrict(entity)
            If (data IsNot Nothing) Then result.Add(New TaggedEntity(entity, data))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Gathers entities from every block into an array, so later scans work on a fixed list even if
    ''' the drawing changes during the call; Distinct drops an entity reached through more than one
    ''' block.
    ''' </summary>
    Private Function SnapshotEntities() As DwgEntity()
        Return drawing.Blocks.SelectMany(Function(block) block.Entities).Distinct().ToArray()
    End Function

    ''' <summary>
    ''' Returns the trimmed value; the caption only names the missing id in the error message.
    ''' </summary>
    Private Shared Function RequiredIdentity(ByVal value As String, ByVal caption As String) As String
        If (String.IsNullOrWhiteSpace(value)) Then
            Throw New InvalidOperationException("Не задан идентификатор: " & caption & ".")
        End If
        Return value.Trim()
    End Function

    ''' <summary>
    ''' Ids of up to 12 characters are kept whole; a 13-character id becomes its first 8 characters
    ''' followed by an ellipsis.
    ''' </summary>
    Private Shared Function ShortIdentity(ByVal value As String) As String
        Dim result = RequiredIdentity(value, "элемент")
        Return If(result.Length <= 12, result, result.Substring(0, 8) & "…")
    End Function

    Private Shared Function EmptyParameters() As IReadOnlyDictionary(Of String, Double)
        Return New ReadOnlyDictionary(Of String, Double)(New Dictionary(Of String, Double)(StringComparer.Ordinal))
    End Function

    ''' <summary>
    ''' Only nozzle, grillage and pile models get parameters; any other role, or a key parameter
    ''' that TryReadSupportIdentity rejects, yields an empty dictionary. Pillar 2 with sub-pillar 0
    ''' gives NumberPillar 2 and NumberSubPillar 0 as doubles.
    ''' </summary>
    Private Shared Function BuildModelTypedParameters(ByVal model As TaggedEntity,
                                                      ByVal tagged As IReadOnlyList(Of TaggedEntity)) _
    As IDictionary(Of String, Double)
        ' Номера опоры передаются для насадок, ростверков и свай; для свай - также ряд, столбец и смещения оси.
        Dim result = New Dictionary(Of String, Double)(StringComparer.Ordinal)
        If (model Is Nothing) Then Return result
        Dim includePileCoordinates As Boolean
        Select Case model.Data.Name
            Case StructureElement.typeObject.modelNozzle, StructureElement.typeObject.modelGrillage
                includePileCoordinates = False
            Case StructureElement.typeObject.modelPile
                includePileCoordinates = True
            Case Else
                Return result
        End Select
        Dim identity As Integer() = Nothing
        If (Not TryReadSupportIdentity(model.Data, includePileCoordinates, identity)) Then Return result
        result.Add("NumberPillar", CDbl(identity(0)))
        result.Add("NumberSubPillar", CDbl(identity(1)))
        If (includePileCoordinates) Then
            result.Add("NumberColumn", CDbl(identity(2)))
            result.Add("NumberRow", CDbl(identity(3)))
            ' Смещения берутся только из единственной оси сваи с тем же идентификатором.
            Dim offsets = TryReadUniquePileAxisOffsets(model, tagged, identity)
            ' Missing or ambiguous offsets leave only the four identity numbers in the dictionary.
            If (offsets IsNot Nothing) Then
                result.Add("OffsetX", offsets(0))
                result.Add("OffsetY", offsets(1))
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Looks for pile axis records of the same class and structure whose four-part identity equals
    ''' the model's; only a single match is read, and a parse failure or a missing, repeated,
    ''' negative or non-finite offset gives Nothing.
    ''' </summary>
    Private Shared Function TryReadUniquePileAxisOffsets(ByVal model As TaggedEntity,
                                                         ByVal tagged As IReadOnlyList(Of TaggedEntity),
                                                         ByVal identity As Integer()) _
    As Double()
        Dim candidates = New List(Of TaggedEntity)()
        For Each piece In tagged
            If (piece.Data.Name = StructureElement.typeObject.axisPile _
                AndAlso piece.Data.ClassObject = model.Data.ClassObject _
                AndAlso String.Equals(piece.Data.IdStructure, model.Data.IdStructure, StringComparison.Ordinal)) Then
                Dim candidateIdentity As Integer() = Nothing
                If (TryReadSupportIdentity(piece.Data, True, candidateIdentity) _
                    AndAlso candidateIdentity.SequenceEqual(identity)) Then candidates.Add(piece)
            End If
        Next
        If (candidates.Count <> 1) Then Return Nothing
        Try
            Dim axis = JObject.Parse(candidates(0).Data.KeyParameter)
            Dim offsetX As Double, offsetY As Double
            If (Not TryReadFiniteNonNegative(axis, "OffsetX", offsetX) _
                OrElse Not TryReadFiniteNonNegative(axis, "OffsetY", offsetY)) Then Return Nothing
            Return {offsetX, offsetY}
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Parses the key parameter JSON into pillar and sub-pillar numbers, plus column and row for
    ''' piles; pillar, column and row must be positive and sub-pillar non-negative. Non-pile records
    ''' also accept Number as a sub-pillar alias, so NumberPillar 2 with Number 1 gives {2, 1}.
    ''' </summary>
    Private Shared Function TryReadSupportIdentity(ByVal data As StructureElement,
                                                   ByVal includePileCoordinates As Boolean,
                                                   ByRef identity As Integer()) As Boolean
        identity = Nothing
        ' A blank key parameter and any JSON parse error both give False with identity left
        ' Nothing.
        If (data Is Nothing OrElse String.IsNullOrWhiteSpace(data.KeyParameter)) Then Return False
        Try
            Dim parameters = JObject.Parse(data.KeyParameter)
            Dim pillar As Integer
            Dim subPillar As Integer
            Dim includeAliases = If(includePileCoordinates,
                New String() {"NumberSubPillar", "NumberSubPillars"},
                New String() {"NumberSubPillar", "NumberSubPillars", "Number"})
            If (Not TryReadAgreeingInteger(parameters, {"NumberPillar"}, pillar) _
                OrElse Not TryReadAgreeingInteger(parameters, includeAliases, subPillar) _
                OrElse pillar <= 0 OrElse subPillar < 0) Then Return False
            If (Not includePileCoordinates) Then
                identity = {pillar, subPillar}
                Return True
            End If
            Dim column As Integer, row As Integer
            If (Not TryReadAgreeingInteger(parameters, {"NumberColumn"}, column) _
                OrElse Not TryReadAgreeingInteger(parameters, {"NumberRow"}, row) _
                OrElse column <= 0 OrElse row <= 0) Then Return False
            identity = {pillar, subPillar, column, row}
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Property names are matched case-insensitively across all aliases: NumberSubPillar 2 with
    ''' NumberSubPillars 2 gives 2, 2 with 3 gives False, and no match at all gives False.
    ''' </summary>
    Private Shared Function TryReadAgreeingInteger(ByVal parameters As JObject,
                                                   ByVal aliases As IEnumerable(Of String),
                                                   ByRef value As Integer) As Boolean
        ' Все найденные синонимы параметра должны содержать одно и то же значение.
        Dim seen As Boolean
        For Each aliasName In aliases
            For Each item In parameters.Properties().Where(Function(candidate) String.Equals(candidate.Name, aliasName, StringComparison.OrdinalIgnoreCase))
                Dim current As Integer
                If (Not TryReadStrictInteger(item.Value, current)) Then Return False
                If (seen AndAlso current <> value) Then Return False
                value = current
                seen = True
            Next
        Next
        Return seen
    End Function

    ''' <summary>
    ''' Accepts JSON integers within the Int32 range and strings that parse as invariant integers;
    ''' floats such as 2.0 and other token types are rejected.
    ''' </summary>
    Private Shared Function TryReadStrictInteger(ByVal token As JToken, ByRef value As Integer) As Boolean
        If (token Is Nothing) Then Return False
        If (token.Type = JTokenType.Integer) Then
            Dim number As Long
            Try
                number = token.Value(Of Long)()
            Catch
                Return False
            End Try
            If (number < Int32.MinValue OrElse number > Int32.MaxValue) Then Return False
            value = CInt(number)
            Return True
        End If
        Return token.Type = JTokenType.String _
            AndAlso Integer.TryParse(token.Value(Of String)(), NumberStyles.Integer, CultureInfo.InvariantCulture, value)
    End Function

    ''' <summary>
    ''' Accepts integer, float or invariant-parsed string values; names match case-insensitively, so
    ''' offsetx next to OffsetX counts as two matches and fails.
    ''' </summary>
    Private Shared Function TryReadFiniteNonNegative(ByVal parameters As JObject,
                                                     ByVal name As String,
                                                     ByRef value As Double) As Boolean
        ' Смещение должно быть задано ровно один раз числом или строкой.
        Dim matches = parameters.Properties().
            Where(Function(item) String.Equals(item.Name, name, StringComparison.OrdinalIgnoreCase)).ToArray()
        If (matches.Length <> 1) Then Return False
        Dim token = matches(0).Value
        If (token.Type = JTokenType.Integer OrElse token.Type = JTokenType.Float) Then
            Try
                value = token.Value(Of Double)()
            Catch
                Return False
            End Try
        ElseIf (token.Type = JTokenType.String) Then
            If (Not Double.TryParse(token.Value(Of String)(), NumberStyles.Float, CultureInfo.InvariantCulture, value)) Then Return False
        Else
            Return False
        End If
        ' Negative, NaN and infinite results are rejected after parsing, so the string -0.5 parses
        ' but still fails here.
        Return Finite(value) AndAlso value >= 0.0R
    End Function

    ''' <summary>
    ''' Appends the trimmed element id in brackets when the record has one, so message M for id E7
    ''' becomes M [E7]; the exception is returned for callers to throw.
    ''' </summary>
    Private Shared Function InvalidRecord(ByVal data As StructureElement, ByVal message As String) As InvalidOperationException
        Dim identity = If(data Is Nothing, String.Empty, data.IdElement)
        Return New InvalidOperationException(message & If(String.IsNullOrWhiteSpace(identity), String.Empty, " [" & identity.Trim() & "]"))
    End Function

    ''' <summary>
    ''' Any entity change raises the generation before notifying, so a listener that captures in
    ''' response already sees the new value.
    ''' </summary>
    Private Sub OnDrawingChanged(ByVal sender As Object, ByVal e As EventArgs)
        generationValue += 1
        RaiseEvent Changed(Me, EventArgs.Empty)
    End Sub

    Private Sub OnBeforeUpdate(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent UpdateStarted(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The end of an update also raises the generation, so a capture after an update never reuses
    ''' the generation string of one taken before it; the start only notifies.
    ''' </summary>
    Private Sub OnAfterUpdate(ByVal sender As Object, ByVal e As EventArgs)
        generationValue += 1
        RaiseEvent UpdateFinished(Me, EventArgs.Empty)
    End Sub

    Private Sub ThrowIfDisposed()
        If (disposedValue) Then Throw New ObjectDisposedException(NameOf(BridgeProjectionSourceAdapter))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Адаптер отписывается от событий чертежа один раз.
        If (disposedValue) Then Return
        ' The flag is set before unsubscribing, so later public calls throw
        ' ObjectDisposedException even though the drawing itself stays alive.
        disposedValue = True
        RemoveHandler drawing.AfterAddEntity, AddressOf OnDrawingChanged
        RemoveHandler drawing.ModifyEntity, AddressOf OnDrawingChanged
        RemoveHandler drawing.BeforeRemoveEntity, AddressOf OnDrawingChanged
        RemoveHandler drawing.BeforeUpdate, AddressOf OnBeforeUpdate
        RemoveHandler drawing.AfterUpdate, AddressOf OnAfterUpdate
    End Sub

End Class
