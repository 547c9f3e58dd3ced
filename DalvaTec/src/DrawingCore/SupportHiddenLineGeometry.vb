' Computes hidden-line segments for orthogonal front, top or left views of triangulated support
' models. Every model point is moved into the frame's local system and permuted so that X and Z
' form the drawing plane and Y is depth. Each element is welded and deduplicated into faces with
' ids and unit normals, then reduced to candidate edges: mesh boundaries and creases, or, for
' complete BRep topology, explicit edges that are sharp or silhouettes. The projected faces of all
' elements go into one STRtree over X–Z, and each candidate edge is clipped against overlapping
' faces, depth-tested toward the observer and split into visible and hidden parts. The face-id
' counter and the shared face and edge lists carry state across elements. Hard caps throw instead
' of truncating, and sorting at each stage keeps face ids and output order deterministic.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.Index.Strtree

Namespace DrawingCore
    ''' <summary>
    ''' Every member is Shared and the constructor is private, so the class is never instantiated;
    ''' each call builds its own lists and returns a new result, with no state kept between calls.
    ''' </summary>
    Public NotInheritable Class SupportHiddenLineGeometry
        ''' <summary>
        ''' Work limits for one projection call. Exceeding any of them throws
        ''' InvalidOperationException and returns no partial result. The triangle cap is checked on
        ''' the running total over all model elements before any geometry is transformed.
        ''' </summary>
        Private Const MaximumTriangles As Integer = 500000
        ''' <summary>
        ''' Checked before each append in the topology builders and again after each element, so the
        ''' shared edge list can never grow past this count.
        ''' </summary>
        Private Const MaximumCandidateEdges As Integer = 1000000
        ''' <summary>
        ''' Used in three places: on the summed BRep edge and interior-edge counts of all elements,
        ''' on each element's face adjacency dictionary, and to size the budget for edges of
        ''' collapsed faces.
        ''' </summary>
        Private Const MaximumAdjacencyEdges As Integer = 1000000
        ''' <summary>
        ''' Default budgets for the public overloads. The private pipeline takes them as parameters,
        ''' and the matching counters are passed ByRef through every ProjectEdge call, so the limits
        ''' apply to the whole call, not to one edge.
        ''' </summary>
        Private Const MaximumCandidatePairs As Long = 5000000
        Private Const MaximumBroadPhaseVisits As Long = 50000000
        Private Const MaximumOutputSegments As Integer = 2000000
        ''' <summary>
        ''' The weld and degeneracy tolerance is the model extent times RelativeCoordinateTolerance,
        ''' clamped between this minimum and MaximumCoordinateTolerance. For example, extent 10
        ''' gives 1e-8, extent 1000 gives 1e-6 and is lowered to 1e-7, and extent 0.05 gives 5e-11
        ''' and is raised to 1e-10. MaximumCoordinateTolerance is also the smallest weld grid cell
        ''' and the radius for snapping topology edges onto welded vertices.
        ''' </summary>
        Private Const MinimumCoordinateTolerance As Double = 0.0000000001
        'Сварка и проверка деградации не должны превращать ортогональную
        ' ширину в целую CAD-единицу для очень мелких моделей.
        Private Const MaximumCoordinateTolerance As Double = 0.0000001
        Private Const RelativeCoordinateTolerance As Double = 0.000000001
        ''' <summary>
        ''' Unit-normal tolerance. Two faces count as coplanar when the absolute dot product of
        ''' their normals is at least 1 minus this value, and a face with depth component within
        ''' this value of zero is treated as edge-on in the silhouette test.
        ''' </summary>
        Private Const NormalTolerance As Double = 0.0000000001

        ''' <summary>
        ''' Tracks agreement among the source traces merged into one ExplicitEdgeInfo. It stays None
        ''' until a trace arrives, becomes Unique on the first one, and becomes Ambiguous on any
        ''' differing trace; Ambiguous is never left.
        ''' </summary>
        Private Enum ExplicitEdgeTraceState
            None
            Unique
            Ambiguous
        End Enum

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Convenience form that runs the detailed front projection and drops the quality notes.
        ''' </summary>
        Public Shared Function ProjectFront(capture As SourceCapture,
                                            Optional observerSide As Integer = 1) As IReadOnlyList(Of SupportHiddenLineSegment)
            Return ProjectFrontDetailed(capture, observerSide).Segments
        End Function

        Public Shared Function ProjectFrontDetailed(capture As SourceCapture,
                                                    Optional observerSide As Integer = 1) As SupportHiddenLineProjectionResult
            Return ProjectDetailed(capture, ProjectionKind.Front, observerSide)
        End Function

        ''' <summary>
        ''' Public entry point. Collapsed unknown faces are not tolerated, so any degenerate
        ''' triangle throws. The accelerated pass is also off, so every broad-phase hit is tested
        ''' and the hidden intervals are merged after the loop.
        ''' </summary>
        Public Shared Function ProjectDetailed(capture As SourceCapture,
                                               projection As ProjectionKind,
                                               Optional observerSide As Integer = 1) As SupportHiddenLineProjectionResult
            Return ProjectDetailedWithLimits(capture, projection, observerSide, False, False,
                                             MaximumCandidatePairs, MaximumBroadPhaseVisits)
        End Function

        ''' <summary>
        ''' The single flag enables both tolerance of zero-area faces in elements with unknown
        ''' topology and the accelerated depth-sorted occlusion pass.
        ''' </summary>
        Friend Shared Function ProjectDetailed(capture As SourceCapture,
                                               projection As ProjectionKind,
                                               observerSide As Integer,
                                               allowCollapsedUnknownFaces As Boolean) As SupportHiddenLineProjectionResult
            Return ProjectDetailedWithLimits(capture, projection, observerSide,
                                             allowCollapsedUnknownFaces, allowCollapsedUnknownFaces,
                                             MaximumCandidatePairs, MaximumBroadPhaseVisits)
        End Function

        ''' <summary>
        ''' Same as the flag overload above, but takes the frame and element snapshots directly
        ''' instead of a capture.
        ''' </summary>
        Friend Shared Function ProjectDetailed(frame As SourceFrame,
                                               models As IEnumerable(Of SourceElementSnapshot),
                                               projection As ProjectionKind,
                                               observerSide As Integer,
                                               allowCollapsedUnknownFaces As Boolean) As SupportHiddenLineProjectionResult
            Return ProjectDetailedWithModelLimits(frame, models, projection, observerSide,
                                                  allowCollapsedUnknownFaces, allowCollapsedUnknownFaces,
                                                  MaximumCandidatePairs, MaximumBroadPhaseVisits)
        End Function

        'Пустой результат нужен только для предзаполнения статического паспорта: индексы,
        ' сетка и нормали не создаются.
        Friend Shared Function CreateEmptyProjectionWithStaticQualityNotes(models As IEnumerable(Of SourceElementSnapshot)) As SupportHiddenLineProjectionResult
            If models Is Nothing Then
                Throw New ArgumentNullException(NameOf(models))
            End If

            ' The sequence is materialized once, so the null check and CreateQualityNotes see the
            ' same elements even if the enumerable is lazy.
            Dim modelList = models.ToArray()
            If modelList.Any(Function(item) item Is Nothing) Then
                Throw New ArgumentException("Состав моделей содержит пустое значение.", NameOf(models))
            End If

            ' The notes come from topology metadata alone, so they match what a full projection of
            ' the same models would report before any per-element collapse notes are added.
            Return New SupportHiddenLineProjectionResult(Array.Empty(Of SupportHiddenLineSegment)(),
                                                         CreateQualityNotes(modelList))
        End Function

        ''' <summary>
        ''' Unpacks the capture into its frame and elements. The null check is needed because the
        ''' model-level method dereferences both parts.
        ''' </summary>
        Private Shared Function ProjectDetailedWithLimits(capture As SourceCapture,
                                                          projection As ProjectionKind,
                                                          observerSide As Integer,
                                                          allowCollapsedUnknownFaces As Boolean,
                                                          enableProjectionAcceleration As Boolean,
                                                          maximumCandidatePairsValue As Long,
                                                          maximumBroadPhaseVisitsValue As Long) As SupportHiddenLineProjectionResult
            If capture Is Nothing Then
                Throw New ArgumentNullException(NameOf(capture))
            End If

            Return ProjectDetailedWithModelLimits(capture.Frame, capture.Elements, projection, observerSide,
                                                  allowCollapsedUnknownFaces, enableProjectionAcceleration,
                                                  maximumCandidatePairsValue, maximumBroadPhaseVisitsValue)
        End Function

        ''' <summary>
        ''' Main pipeline. It validates arguments, checks global limits, transforms all model
        ''' elements into view space, derives the tolerances, and builds faces and candidate edges
        ''' per element. It then indexes all non-degenerate projected faces and splits each edge
        ''' into visible and hidden segments. Any limit breach throws, so the caller gets either a
        ''' complete result or an exception.
        ''' </summary>
        Private Shared Function ProjectDetailedWithModelLimits(frame As SourceFrame,
                                                               models As IEnumerable(Of SourceElementSnapshot),
                                                               projection As ProjectionKind,
                                                               observerSide As Integer,
                                                               allowCollapsedUnknownFaces As Boolean,
                                                               enableProjectionAcceleration As Boolean,
                                                               maximumCandidatePairsValue As Long,
                                                               maximumBroadPhaseVisitsValue As Long) As SupportHiddenLineProjectionResult
            If frame Is Nothing Then
                Throw New ArgumentNullException(NameOf(frame))
            End If
            If models Is Nothing Then
                Throw New ArgumentNullException(NameOf(models))
            End If

            ' Materialized once because the elements are enumerated several times: counted, turned
            ' into notes, and transformed.
            Dim modelList = models.ToArray()
            If modelList.Any(Function(model) model Is Nothing) Then
                Throw New ArgumentException("Состав моделей содержит пустое значение.", NameOf(models))
            End If

            ' TransformProjectionPoint only has axis permutations for these three kinds, so any
            ' other kind is rejected before work starts.
            If projection <> ProjectionKind.Front AndAlso
               projection <> ProjectionKind.Top AndAlso
               projection <> ProjectionKind.Left Then
                Throw New ArgumentOutOfRangeException(NameOf(projection),
                                                      "Для HLR поддерживаются только ортогональные виды.")
            End If

            ' The side multiplies every depth comparison. With +1, larger local Y is nearer the
            ' observer; with -1, smaller Y is. Any other value would scale the depth tolerance, so
            ' it is rejected.
            If observerSide <> 1 AndAlso observerSide <> -1 Then
                Throw New ArgumentOutOfRangeException(NameOf(observerSide),
                                                      "Сторона наблюдателя должна быть +1 или -1.")
            End If
            ' Negative budgets are rejected. Zero is allowed and makes the first counted pair or
            ' any non-empty index query throw.
            If maximumCandidatePairsValue < 0 Then
                Throw New ArgumentOutOfRangeException(NameOf(maximumCandidatePairsValue))
            End If
            If maximumBroadPhaseVisitsValue < 0 Then
                Throw New ArgumentOutOfRangeException(NameOf(maximumBroadPhaseVisitsValue))
            End If

            ' Counting runs before any transformation, so oversized input fails before allocation.
            ' When no model element has triangles, the call returns only the static notes and
            ' skips the index entirely.
            Dim triangleCount = CountModelTriangles(modelList)
            ' Copied into a mutable list so that per-element collapse notes can follow the static
            ' topology notes in element order.
            Dim qualityNotes = New List(Of String)(CreateQualityNotes(modelList))
            If triangleCount = 0 Then
                Return New SupportHiddenLineProjectionResult(Array.Empty(Of SupportHiddenLineSegment)(), qualityNotes)
            End If

            Dim inputs = CreateLocalInputs(frame, modelList, projection)
            ' The extent spans triangle vertices of all elements. Topology edges do not widen it,
            ' so tolerance depends only on the mesh.
            Dim extent = CoordinateExtent(inputs)
            Dim coordinateTolerance = Math.Max(MinimumCoordinateTolerance,
                                               Math.Min(MaximumCoordinateTolerance,
                                                        extent * RelativeCoordinateTolerance))
            ' Depth is compared with four times the coordinate tolerance. For example, a tolerance
            ' of 1e-8 gives 4e-8. A face must be at least that far in front of an edge to hide it,
            ' so coplanar or touching geometry does not hide itself.
            Dim depthTolerance = coordinateTolerance * 4
            Dim faces = New List(Of LocalTriangle)()
            Dim edges = New List(Of CandidateEdge)()
            ' The counter is shared by all elements, so face ids are unique across the whole call.
            ' CandidateEdge.IncidentFaceIds and ProjectedTriangle.FaceId compare against these ids
            ' to skip an edge's own faces.
            Dim nextFaceId = 0

            For Each input As ElementInput In inputs
                Dim collapsedFaces As Integer = 0
                Dim orphanEdges As Integer = 0
                ' Zero-area faces are tolerated only for elements whose topology is Unknown.
                ' Elements with BRep topology still pass through strict validation and throw on a
                ' degenerate triangle.
                Dim allowElementCollapse = allowCollapsedUnknownFaces AndAlso
                                           input.TopologyKind = ModelTopologyKind.Unknown
                ' Welding must come first because BuildTopology builds face and edge keys from
                ' exact coordinates. Without it, near-coincident vertices from adjacent triangles
                ' would produce separate boundary edges.
                BuildTopology(WeldVertices(input, coordinateTolerance, allowElementCollapse),
                              coordinateTolerance, observerSide, nextFaceId, faces, edges,
                              allowElementCollapse, collapsedFaces, orphanEdges)
                ' The counts are local to this element, so each note reports one element only, and
                ' nothing is added when none of its faces collapsed.
                If collapsedFaces > 0 Then
                    qualityNotes.Add("Элемент «" & input.BindingId & "»: исключены вырожденные грани без площади: " &
                                     collapsedFaces.ToString(CultureInfo.InvariantCulture) &
                                     "; сохранены ненулевые ребра: " &
                                     orphanEdges.ToString(CultureInfo.InvariantCulture) & ".")
                End If
                ' A second check after each element catches growth from any builder path before
                ' the next element adds more.
                If edges.Count > MaximumCandidateEdges Then
                    Throw New InvalidOperationException("Сетка опоры содержит больше " &
                                                        MaximumCandidateEdges.ToString(CultureInfo.InvariantCulture) &
                                                        " ребер; HLR не выполнен.")
                End If
            Next

            ' The index is built only after every element is processed, so an edge of one element
            ' can be hidden by faces of any other. Faces that are edge-on in X–Z are left out
            ' because they cannot cover any part of an edge.
            Dim index = BuildIndex(CreateProjectedFaces(faces, coordinateTolerance))
            Dim result = New List(Of SupportHiddenLineSegment)()
            Dim candidatePairCount As Long
            Dim broadPhaseVisitCount As Long
            ' Edges are processed in a fixed order by binding id and endpoints, so counters reach
            ' a limit at the same edge on every run and output is generated reproducibly.
            For Each edge In edges.OrderBy(Function(item) item, CandidateEdgeComparer.Instance)
                ProjectEdge(edge, observerSide, coordinateTolerance, depthTolerance, index,
                            candidatePairCount, broadPhaseVisitCount,
                            maximumCandidatePairsValue, maximumBroadPhaseVisitsValue,
                            enableProjectionAcceleration, result)
            Next

            ' Final order is by binding id, endpoints and hidden flag. Segments from all elements
            ' therefore come out interleaved in a stable order regardless of processing order.
            result.Sort(SupportHiddenLineSegmentComparer.Instance)
            Return New SupportHiddenLineProjectionResult(result, qualityNotes)
        End Function

        ''' <summary>
        ''' Only Model-representation elements count. Totals are kept in Long and checked after each
        ''' element, so the throw happens as soon as the running sum passes a cap. Because the total
        ''' is at most MaximumTriangles when the loop finishes, the final CInt cannot overflow.
        ''' </summary>
        Private Shared Function CountModelTriangles(models As IEnumerable(Of SourceElementSnapshot)) As Integer
            Dim total As Long
            Dim edgeTotal As Long
            For Each model In models
                If model.Reference.Representation = SourceRepresentation.Model Then
                    total += model.Triangles.Count
                    If total > MaximumTriangles Then
                        Throw New InvalidOperationException("Сетка опоры содержит больше " &
                                                            MaximumTriangles.ToString(CultureInfo.InvariantCulture) &
                                                            " треугольников; HLR не выполнен.")
                    End If

                    'Топология остается ресурсом опоры даже при сломанной расчетной сетке;
                    ' иначе дефектный файл обходит лимит сравнения ребер.
                    edgeTotal += model.Topology.Edges.Count
                    ' Interior edges count toward the same budget as boundary topology edges,
                    ' because AddCompleteTopologyEdges looks up both kinds in the mesh adjacency.
                    edgeTotal += model.Topology.InteriorEdges.Count
                    If edgeTotal > MaximumAdjacencyEdges Then
                        Throw New InvalidOperationException("Топология опоры содержит больше " &
                                                            MaximumAdjacencyEdges.ToString(CultureInfo.InvariantCulture) &
                                                            " ребер; HLR не выполнен.")
                    End If
                End If
            Next
            Return CInt(total)
        End Function

        ''' <summary>
        ''' Produces at most one note per distinct text for Model elements. Unknown topology always
        ''' yields a note, with a fixed code when the diagnostic is blank. Other topology kinds
        ''' yield a note only when they carry a non-blank diagnostic.
        ''' </summary>
        Private Shared Function CreateQualityNotes(models As IEnumerable(Of SourceElementSnapshot)) As IReadOnlyList(Of String)
            Dim notes = New List(Of String)()
            For Each model In models
                If model.Reference.Representation = SourceRepresentation.Model Then
                    Dim diagnostic = model.Topology.DiagnosticCode
                    Dim note As String
                    If model.Topology.Kind = ModelTopologyKind.Unknown Then
                        If String.IsNullOrWhiteSpace(diagnostic) Then
                            diagnostic = "topology-unavailable"
                        End If
                        note = "Элемент «" & model.Reference.RawElementId &
                               "»: точная BRep-топология недоступна (" &
                               diagnostic & "); использованы границы триангуляции."
                    ElseIf String.IsNullOrWhiteSpace(diagnostic) Then
                        Continue For
                    Else
                        note = "Элемент «" & model.Reference.RawElementId &
                               "»: BRep-топология нормализована (" &
                               diagnostic & ")."
                    End If

                    ' List.Contains keeps the first-seen order and drops repeats, for example two
                    ' elements with the same id and the same diagnostic.
                    If Not notes.Contains(note) Then
                        notes.Add(note)
                    End If
                End If
            Next
            ' Wrapped read-only. Callers that extend the notes copy them first, as the main
            ' pipeline does.
            Return New ReadOnlyCollection(Of String)(notes)
        End Function

        ''' <summary>
        ''' Converts each Model element into view space: every triangle corner and topology-edge
        ''' endpoint goes through frame.ToLocal, then the axis permutation of the chosen view.
        ''' Elements of other representations are dropped here, so they neither occlude nor produce
        ''' edges.
        ''' </summary>
        Private Shared Function CreateLocalInputs(frame As SourceFrame,
                                      models As IEnumerable(Of SourceElementSnapshot),
                                                  projection As ProjectionKind) As List(Of ElementInput)
            Dim result = New List(Of ElementInput)()
            For Each model In models
                If model.Reference.Representation = SourceRepresentation.Model Then
                    Dim triangles = New List(Of LocalTriangle)()
                    ' Each LocalTriangle keeps the untouched source triangle.
                    ' ResolveUnknownSourceTrace later uses it to map welded sides back to world
                    ' coordinates.
                    For Each triangle In model.Triangles
                        triangles.Add(New LocalTriangle(
                            TransformProjectionPoint(frame.ToLocal(triangle.A), projection),
                            TransformProjectionPoint(frame.ToLocal(triangle.B), projection),
                            TransformProjectionPoint(frame.ToLocal(triangle.C), projection),
                            triangle))
                    Next

                    Dim topologyEdges = New List(Of LocalTopologyEdge)()
                    For Each edge In model.Topology.Edges
                        Dim sourceTrace As SupportHiddenLineSourceTrace = Nothing
                        ' Source traces are attached only for complete BRep topology, with world
                        ' endpoints in BRep order and parameters 0 and 1. For other kinds, traces
                        ' are reconstructed from triangle provenance later.
                        If model.Topology.Kind = ModelTopologyKind.CompleteBrep Then
                            sourceTrace = New SupportHiddenLineSourceTrace(model.Reference, model.SourceRevision,
                                                                          edge.A, edge.B, 0R, 1R)
                        End If
                        topologyEdges.Add(New LocalTopologyEdge(
                            TransformProjectionPoint(frame.ToLocal(edge.A), projection),
                            TransformProjectionPoint(frame.ToLocal(edge.B), projection),
                            edge.Flags, sourceTrace))
                    Next

                    Dim interiorEdges = New List(Of LocalTopologyEdge)()
                    ' Interior edges carry no flags and no trace. They are only checked against
                    ' the mesh and used to exclude face-internal mesh edges.
                    For Each edge In model.Topology.InteriorEdges
                        interiorEdges.Add(New LocalTopologyEdge(
                            TransformProjectionPoint(frame.ToLocal(edge.A), projection),
                            TransformProjectionPoint(frame.ToLocal(edge.B), projection),
                            ModelTopologyEdgeFlags.None, Nothing))
                    Next

                    result.Add(New ElementInput(model.Reference.RawElementId, model.Reference,
                                                 model.SourceRevision, triangles, model.Topology.Kind,
                                                 topologyEdges, interiorEdges))
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Reorders axes so the drawing plane is always local X–Z and local Y is view depth. For
        ''' Top, the point (1,2,3) becomes (1,3,2): Z is drawn horizontally-adjacent as the vertical
        ''' axis and Y becomes depth. For Left, it becomes (-2,-1,3): negated Y is drawn
        ''' horizontally, Z vertically, and negated X is depth.
        ''' </summary>
        Private Shared Function TransformProjectionPoint(point As ModelPoint3,
                                                          projection As ProjectionKind) As ModelPoint3
            Select Case projection
                Case ProjectionKind.Front
                    Return point
                Case ProjectionKind.Top
                    Return New ModelPoint3(point.X, point.Z, point.Y)
                Case ProjectionKind.Left
                    Return New ModelPoint3(-point.Y, -point.X, point.Z)
                Case Else
                    Throw New ArgumentOutOfRangeException(NameOf(projection))
            End Select
        End Function

        ''' <summary>
        ''' Returns the largest axis span over all triangle corners. It is only called after at
        ''' least one triangle is known to exist, so the infinite seeds are always replaced. A model
        ''' whose corners all coincide gives 0, which makes the tolerance clamp to its minimum.
        ''' </summary>
        Private Shared Function CoordinateExtent(inputs As IEnumerable(Of ElementInput)) As Double
            Dim minX = Double.PositiveInfinity
            Dim maxX = Double.NegativeInfinity
            Dim minY = Double.PositiveInfinity
            Dim maxY = Double.NegativeInfinity
            Dim minZ = Double.PositiveInfinity
            Dim maxZ = Double.NegativeInfinity

            For Each triangle In inputs.SelectMany(Function(item) item.Triangles)
                For Each point In triangle.Points
                    minX = Math.Min(minX, point.X)
                    maxX = Math.Max(maxX, point.X)
                    minY = Math.Min(minY, point.Y)
                    maxY = Math.Max(maxY, point.Y)
                    minZ = Math.Min(minZ, point.Z)
                    maxZ = Math.Max(maxZ, point.Z)
                Next
            Next

            Return Math.Max(maxX - minX, Math.Max(maxY - minY, maxZ - minZ))
        End Function

        ''' <summary>
        ''' Snaps vertices closer than coordinateTolerance onto one representative. Exact duplicates
        ''' are collapsed through PointKey first, and the distinct points are sorted
        ''' lexicographically so the result does not depend on triangle order. Each point takes the
        ''' lexicographically smallest stored representative within tolerance. Points that match
        ''' nothing become new representatives. Because matched points are never stored, snapping
        ''' does not chain across several tolerance steps.
        ''' </summary>
        Private Shared Function WeldVertices(input As ElementInput, coordinateTolerance As Double,
                                             preserveSourceArea As Boolean) As ElementInput
            Dim representatives = New Dictionary(Of PointKey, ModelPoint3)()
            Dim minX = Double.PositiveInfinity
            Dim minY = Double.PositiveInfinity
            Dim minZ = Double.PositiveInfinity
            Dim maxX = Double.NegativeInfinity
            Dim maxY = Double.NegativeInfinity
            Dim maxZ = Double.NegativeInfinity
            For Each triangle In input.Triangles
                For Each point In triangle.Points
                    Dim key = New PointKey(point)
                    If Not representatives.ContainsKey(key) Then
                        representatives.Add(key, point)
                        minX = Math.Min(minX, point.X)
                        minY = Math.Min(minY, point.Y)
                        minZ = Math.Min(minZ, point.Z)
                        maxX = Math.Max(maxX, point.X)
                        maxY = Math.Max(maxY, point.Y)
                        maxZ = Math.Max(maxZ, point.Z)
                    End If
                Next
            Next
            ' With no triangles there is nothing to snap to, so the element is returned as is and
            ' its topology edges stay unsnapped.
            If representatives.Count = 0 Then
                Return input
            End If

            Dim orderedPoints = representatives.Values.ToList()
            orderedPoints.Sort(AddressOf ComparePoints)
            ' This extent is per element and counts only distinct corners. It can be smaller than
            ' the global extent used for the tolerance.
            Dim extent = Math.Max(maxX - minX, Math.Max(maxY - minY, maxZ - minZ))
            ' The cell is never smaller than MaximumCoordinateTolerance, which is at least
            ' coordinateTolerance and the topology snap radius. Any match therefore lies in the
            ' same or an adjacent cell. For example, an extent of 2 gives 2e-15, so the cell is
            ' 1e-7; an extent of 1e9 gives 1e-6. Dividing by 1e15 keeps the cell index range
            ' within Long.
            Dim cellSize = Math.Max(MaximumCoordinateTolerance, extent / 1000000000000000.0R)
            Dim cells = New Dictionary(Of VertexCellKey, List(Of ModelPoint3))()
            Dim canonicalPoints = New Dictionary(Of PointKey, ModelPoint3)()
            Dim toleranceSquared = coordinateTolerance * coordinateTolerance
            For Each point In orderedPoints
                Dim cell = New VertexCellKey(
                    CellCoordinate(point.X, minX, cellSize),
                    CellCoordinate(point.Y, minY, cellSize),
                    CellCoordinate(point.Z, minZ, cellSize))
                Dim representative As ModelPoint3 = Nothing
                ' The 27 neighbour cells are searched because a point near a cell border can be
                ' within tolerance of a representative stored across it.
                For xOffset = -1L To 1L
                    For yOffset = -1L To 1L
                        For zOffset = -1L To 1L
                            Dim neighbors As List(Of ModelPoint3) = Nothing
                            If cells.TryGetValue(New VertexCellKey(
                                    cell.X + xOffset, cell.Y + yOffset, cell.Z + zOffset),
                                    neighbors) Then
                                For Each candidate In neighbors
                                    Dim deltaX = point.X - candidate.X
                                    Dim deltaY = point.Y - candidate.Y
                                    Dim deltaZ = point.Z - candidate.Z
                                    If deltaX * deltaX + deltaY * deltaY + deltaZ * deltaZ <= toleranceSquared Then
                                        ' Among several representatives within tolerance, the
                                        ' lexicographically smallest wins, so the choice does not
                                        ' depend on dictionary or list order.
                                        If representative Is Nothing OrElse
                                           ComparePoints(candidate, representative) < 0 Then
                                            representative = candidate
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    Next
                Next
                If representative Is Nothing Then
                    representative = point
                    Dim cellPoints As List(Of ModelPoint3) = Nothing
                    If Not cells.TryGetValue(cell, cellPoints) Then
                        cellPoints = New List(Of ModelPoint3)()
                        cells.Add(cell, cellPoints)
                    End If
                    cellPoints.Add(point)
                End If
                ' Every distinct input point receives a mapping, so the three lookups below can
                ' never miss.
                canonicalPoints.Add(New PointKey(point), representative)
            Next

            Dim welded = New List(Of LocalTriangle)(input.Triangles.Count)
            For Each triangle In input.Triangles
                Dim weldedTriangle = New LocalTriangle(
                    canonicalPoints(New PointKey(triangle.A)),
                    canonicalPoints(New PointKey(triangle.B)),
                    canonicalPoints(New PointKey(triangle.C)),
                    triangle.OriginalTriangle)
                ' The ambiguity flag is carried over so that welding never clears provenance state
                ' set before this point.
                weldedTriangle.ProvenanceAmbiguous = triangle.ProvenanceAmbiguous

                'Исходный треугольник с площадью сохраняется, если сварка
                ' сделала его вырожденным.
                If preserveSourceArea AndAlso HasExactArea(triangle) AndAlso
                   Not HasExactArea(weldedTriangle) Then
                    ' The unwelded triangle keeps its own corners, so its sides are keyed by raw
                    ' coordinates and may not join its neighbours' welded sides.
                    welded.Add(triangle)
                Else
                    welded.Add(weldedTriangle)
                End If
            Next

            Dim weldedTopologyEdges = New List(Of LocalTopologyEdge)(input.TopologyEdges.Count)
            ' Topology edges snap with the fixed MaximumCoordinateTolerance radius, not the
            ' model-relative tolerance. Endpoints with no representative in reach keep their
            ' coordinates. For complete BRep elements, such edges then fail the adjacency lookup
            ' in AddCompleteTopologyEdges.
            Dim topologyToleranceSquared = MaximumCoordinateTolerance * MaximumCoordinateTolerance
            For Each edge In input.TopologyEdges
                weldedTopologyEdges.Add(New LocalTopologyEdge(
                    FindWeldedVertex(edge.A, minX, minY, minZ, cellSize, topologyToleranceSquared, cells),
                    FindWeldedVertex(edge.B, minX, minY, minZ, cellSize, topologyToleranceSquared, cells),
                    edge.Flags, edge.SourceTrace))
            Next
            Dim weldedInteriorEdges = New List(Of LocalTopologyEdge)(input.InteriorEdges.Count)
            For Each edge In input.InteriorEdges
                weldedInteriorEdges.Add(New LocalTopologyEdge(
                    FindWeldedVertex(edge.A, minX, minY, minZ, cellSize, topologyToleranceSquared, cells),
                    FindWeldedVertex(edge.B, minX, minY, minZ, cellSize, topologyToleranceSquared, cells),
                    ModelTopologyEdgeFlags.None, Nothing))
            Next
            Return New ElementInput(input.BindingId, input.OwnerReference, input.OwnerSourceRevision,
                                    welded, input.TopologyKind, weldedTopologyEdges, weldedInteriorEdges)
        End Function

        ''' <summary>
        ''' Same 27-cell search as the welding loop, but read-only. It returns the smallest stored
        ''' representative within the given squared radius, or the point itself when none is near.
        ''' </summary>
        Private Shared Function FindWeldedVertex(point As ModelPoint3,
                                                 minimumX As Double,
                                                 minimumY As Double,
                                                 minimumZ As Double,
                                                 cellSize As Double,
                                                 toleranceSquared As Double,
                                                 cells As IDictionary(Of VertexCellKey, List(Of ModelPoint3))) As ModelPoint3
            Dim cell = New VertexCellKey(
                CellCoordinate(point.X, minimumX, cellSize),
                CellCoordinate(point.Y, minimumY, cellSize),
                CellCoordinate(point.Z, minimumZ, cellSize))
            Dim representative As ModelPoint3 = Nothing
            For xOffset = -1L To 1L
                For yOffset = -1L To 1L
                    For zOffset = -1L To 1L
                        Dim neighbors As List(Of ModelPoint3) = Nothing
                        If cells.TryGetValue(New VertexCellKey(
                                cell.X + xOffset, cell.Y + yOffset, cell.Z + zOffset),
                                neighbors) Then
                            For Each candidate In neighbors
                                Dim deltaX = point.X - candidate.X
                                Dim deltaY = point.Y - candidate.Y
                                Dim deltaZ = point.Z - candidate.Z
                                If deltaX * deltaX + deltaY * deltaY + deltaZ * deltaZ <= toleranceSquared Then
                                    If representative Is Nothing OrElse
                                       ComparePoints(candidate, representative) < 0 Then
                                        representative = candidate
                                    End If
                                End If
                            Next
                        End If
                    Next
                Next
            Next

            Return If(representative, point)
        End Function

        ''' <summary>
        ''' Floors the offset from the grid origin in cell units. For example, value 0.35, origin
        ''' 0.1 and cell 0.1 give floor(2.5) = 2. Flooring rather than truncating keeps negative
        ''' offsets in distinct cells.
        ''' </summary>
        Private Shared Function CellCoordinate(value As Double, origin As Double,
                                               cellSize As Double) As Long
            Return CLng(Math.Floor((value - origin) / cellSize))
        End Function

        ''' <summary>
        ''' Turns one welded element into faces and candidate edges. It validates triangles or sets
        ''' collapsed ones aside, deduplicates faces by vertex set, and gives ids in key order from
        ''' the shared counter. It then builds edge-to-face adjacency and appends candidate edges to
        ''' the shared list. Faces and edges of earlier elements are never modified.
        ''' </summary>
        Private Shared Sub BuildTopology(input As ElementInput,
                                         coordinateTolerance As Double,
                                         observerSide As Integer,
                                         ByRef nextFaceId As Integer,
                                         faces As List(Of LocalTriangle),
                                         edges As List(Of CandidateEdge),
                                         allowCollapsedUnknownFaces As Boolean,
                                         ByRef collapsedFaceCount As Integer,
                                         ByRef orphanEdgeCount As Integer)
            Dim uniqueFaces = New Dictionary(Of FaceKey, LocalTriangle)()
            Dim adjacency = New Dictionary(Of EdgeKey, EdgeAdjacency)()
            ' Collapsed sides get only the part of the adjacency budget not yet used by earlier
            ' elements' edges. For example, 200000 collected edges leave 800000, and the Math.Max
            ' guard stops that from going negative.
            Dim collapsedEdgeCapacity = Math.Min(MaximumAdjacencyEdges,
                                                     Math.Max(0, MaximumAdjacencyEdges - edges.Count))
            For Each triangle In input.Triangles
                If allowCollapsedUnknownFaces Then
                    ' The normal is set here for faces that pass. A face whose cross product is
                    ' zero or non-finite is counted and its three sides are recorded as possible
                    ' orphan edges instead.
                    If Not TrySetExactNormal(triangle) Then
                        collapsedFaceCount += 1
                        AddCollapsedSide(adjacency, triangle.A, triangle.B, collapsedEdgeCapacity)
                        AddCollapsedSide(adjacency, triangle.B, triangle.C, collapsedEdgeCapacity)
                        AddCollapsedSide(adjacency, triangle.C, triangle.A, collapsedEdgeCapacity)
                        Continue For
                    End If
                Else
                    ' The strict path throws on any triangle that is too short or too thin, and
                    ' sets the unit normal of each triangle that passes.
                    ValidateTriangle(triangle, coordinateTolerance, input.BindingId)
                End If

                ' FaceKey ignores corner order and winding, so a triangle repeated with rotated or
                ' reversed corners maps to the first stored copy. That copy's normal and winding
                ' are the ones kept.
                Dim key = New FaceKey(triangle.A, triangle.B, triangle.C)
                Dim existing As LocalTriangle = Nothing
                If Not uniqueFaces.TryGetValue(key, existing) Then
                    uniqueFaces.Add(key, triangle)
                Else
                    ' A duplicate from a different source triangle makes the kept face's
                    ' provenance unclear, so trace reconstruction later refuses any edge touching
                    ' it. Repeats of the same source triangle do not set the flag.
                    If Not SameOriginalTriangle(existing.OriginalTriangle, triangle.OriginalTriangle) Then
                        existing.ProvenanceAmbiguous = True
                    End If
                End If
            Next

            Dim uniqueFrontFaces = uniqueFaces.ToList()
            ' Ids follow sorted geometry, not input order. The same mesh therefore gets the same
            ' ids, and face-id tie-breaking in ProjectEdge stays stable.
            uniqueFrontFaces.Sort(Function(left, right) CompareFaceKeys(left.Key, right.Key))
            For Each item In uniqueFrontFaces
                item.Value.Id = nextFaceId
                nextFaceId += 1
                faces.Add(item.Value)
            Next

            ' Adjacency of valid faces is kept apart from the collapsed-side dictionary. Orphan
            ' candidates are only the collapsed sides that no valid face shares.
            Dim facesByEdge = New Dictionary(Of EdgeKey, EdgeAdjacency)()
            For Each item In uniqueFrontFaces
                AddAdjacency(facesByEdge, item.Value.A, item.Value.B, item.Value)
                AddAdjacency(facesByEdge, item.Value.B, item.Value.C, item.Value)
                AddAdjacency(facesByEdge, item.Value.C, item.Value.A, item.Value)
            Next
            Dim orderedEdgeAdjacency = facesByEdge.ToList()
            ' Sorted so that edges are appended in a reproducible order.
            orderedEdgeAdjacency.Sort(Function(left, right) CompareEdgeKeys(left.Key, right.Key))

            If allowCollapsedUnknownFaces Then
                Dim orderedCollapsedEdges = adjacency.ToList()
                orderedCollapsedEdges.Sort(
                    Function(left, right) CompareEdgeKeys(left.Key, right.Key))
                For Each item In orderedCollapsedEdges
                    ' A collapsed side that coincides with a real face side is already represented
                    ' through facesByEdge, so it is not added twice.
                    If facesByEdge.ContainsKey(item.Key) Then
                        Continue For
                    End If
                    If edges.Count >= MaximumCandidateEdges Then
                        Throw New InvalidOperationException("Сетка опоры содержит больше " &
                                                            MaximumCandidateEdges.ToString(CultureInfo.InvariantCulture) &
                                                            " ребер; HLR не выполнен.")
                    End If
                    ' Orphan edges have no incident faces, so no face is skipped for them during
                    ' occlusion, and they carry no source trace.
                    edges.Add(New CandidateEdge(input.BindingId, item.Value.A, item.Value.B,
                                               Array.Empty(Of Integer)()))
                    orphanEdgeCount += 1
                Next
            End If

            ' Complete BRep elements draw only edges named by the BRep. Other elements draw mesh
            ' boundaries and creases, with traces rebuilt from the triangles where unambiguous.
            If input.TopologyKind = ModelTopologyKind.CompleteBrep Then
                AddCompleteTopologyEdges(input, facesByEdge, orderedEdgeAdjacency,
                                         observerSide, coordinateTolerance, edges)
            Else
                For Each item In orderedEdgeAdjacency
                    If IsDrawingEdge(item.Value) Then
                        If edges.Count >= MaximumCandidateEdges Then
                            Throw New InvalidOperationException("Сетка опоры содержит больше " &
                                                                MaximumCandidateEdges.ToString(CultureInfo.InvariantCulture) &
                                                                " ребер; HLR не выполнен.")
                        End If
                        edges.Add(New CandidateEdge(input.BindingId, item.Value.A, item.Value.B,
                                                    item.Value.Faces.Select(Function(value) value.Id),
                                                    ResolveUnknownSourceTrace(input, item.Value)))
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds a world-space trace for a mesh edge from triangle provenance. Every adjacent
        ''' face must be unambiguous, must contain both welded endpoints, and must map them to the
        ''' same pair of original world points. Otherwise Nothing is returned, and so it is when
        ''' there are no faces or the original segment has zero length. The trace runs from the
        ''' original point matching adjacency.A to the one matching adjacency.B, so its 0–1
        ''' parameter follows the candidate edge direction.
        ''' </summary>
        Private Shared Function ResolveUnknownSourceTrace(input As ElementInput,
                                                          adjacency As EdgeAdjacency) As SupportHiddenLineSourceTrace
            Dim worldA As ModelPoint3 = Nothing
            Dim worldB As ModelPoint3 = Nothing
            Dim worldProjectionA As ModelPoint3 = Nothing
            Dim worldProjectionB As ModelPoint3 = Nothing

            For Each face In adjacency.Faces
                If face.ProvenanceAmbiguous Then
                    Return Nothing
                End If

                Dim originalA As ModelPoint3 = Nothing
                Dim originalB As ModelPoint3 = Nothing
                If Not TryGetOriginalSide(face, adjacency.A, adjacency.B, originalA, originalB) Then
                    Return Nothing
                End If

                ' The uncanonicalized pair is kept for the trace because its order matches
                ' adjacency.A to adjacency.B. The canonical pair is used only to compare faces
                ' that list the side in opposite directions.
                Dim projectionA = originalA
                Dim projectionB = originalB
                CanonicalizePoints(originalA, originalB)
                If worldA Is Nothing Then
                    worldA = originalA
                    worldB = originalB
                    worldProjectionA = projectionA
                    worldProjectionB = projectionB
                ElseIf Not SamePoint(worldA, originalA) OrElse
                       Not SamePoint(worldB, originalB) Then
                    Return Nothing
                End If
            Next

            If worldA Is Nothing OrElse SamePoint(worldA, worldB) Then
                Return Nothing
            End If
            Return New SupportHiddenLineSourceTrace(input.OwnerReference, input.OwnerSourceRevision,
                                                   worldProjectionA, worldProjectionB, 0R, 1R)
        End Function

        ''' <summary>
        ''' Finds the positions of the two welded endpoints among the face's corners and returns the
        ''' source triangle's corners at the same positions. This relies on Points and
        ''' OriginalTriangle listing corners in the same A, B, C order. It returns False when an
        ''' endpoint is missing or both match the same corner.
        ''' </summary>
        Private Shared Function TryGetOriginalSide(face As LocalTriangle,
                                                   edgeA As ModelPoint3,
                                                   edgeB As ModelPoint3,
                                                   ByRef worldA As ModelPoint3,
                                                   ByRef worldB As ModelPoint3) As Boolean
            Dim localPoints = face.Points
            Dim originalPoints = New ModelPoint3() {
                face.OriginalTriangle.A,
                face.OriginalTriangle.B,
                face.OriginalTriangle.C}
            Dim localA = -1
            Dim localB = -1
            For index = 0 To localPoints.Length - 1
                If SamePoint(localPoints(index), edgeA) Then
                    localA = index
                End If
                If SamePoint(localPoints(index), edgeB) Then
                    localB = index
                End If
            Next
            If localA < 0 OrElse localB < 0 OrElse localA = localB Then
                Return False
            End If

            worldA = originalPoints(localA)
            worldB = originalPoints(localB)
            Return True
        End Function

        ''' <summary>
        ''' Orders the pair lexicographically, so the same segment compares equal whichever way it
        ''' was listed.
        ''' </summary>
        Private Shared Sub CanonicalizePoints(ByRef first As ModelPoint3,
                                              ByRef second As ModelPoint3)
            If ComparePoints(first, second) > 0 Then
                Dim swap = first
                first = second
                second = swap
            End If
        End Sub

        ''' <summary>
        ''' Treats two source triangles as the same when every corner of the first occurs exactly in
        ''' the second, in any order. It returns False when either side is Nothing.
        ''' </summary>
        Private Shared Function SameOriginalTriangle(first As ModelTriangle,
                                                     second As ModelTriangle) As Boolean
            Return first IsNot Nothing AndAlso second IsNot Nothing AndAlso
                   TriangleContainsPoint(second, first.A) AndAlso
                   TriangleContainsPoint(second, first.B) AndAlso
                   TriangleContainsPoint(second, first.C)
        End Function

        Private Shared Function TriangleContainsPoint(triangle As ModelTriangle,
                                                      point As ModelPoint3) As Boolean
            Return SamePoint(triangle.A, point) OrElse
                   SamePoint(triangle.B, point) OrElse
                   SamePoint(triangle.C, point)
        End Function

        ''' <summary>
        ''' Records one side of a collapsed face, keyed without direction and stored
        ''' lexicographically ordered. Zero-length sides and repeats are skipped before the budget
        ''' check, so they never count toward the capacity.
        ''' </summary>
        Private Shared Sub AddCollapsedSide(edges As IDictionary(Of EdgeKey, EdgeAdjacency),
                                            first As ModelPoint3,
                                            second As ModelPoint3,
                                            remainingEdgeCapacity As Integer)
            If ComparePoints(first, second) = 0 Then
                Return
            End If

            Dim key = New EdgeKey(first, second)
            If edges.ContainsKey(key) Then
                Return
            End If

            If edges.Count >= remainingEdgeCapacity Then
                Throw New InvalidOperationException("Сетка опоры содержит больше " &
                                                    MaximumAdjacencyEdges.ToString(CultureInfo.InvariantCulture) &
                                                    " ребер; HLR не выполнен.")
            End If
            If ComparePoints(first, second) <= 0 Then
                edges.Add(key, New EdgeAdjacency(first, second))
            Else
                edges.Add(key, New EdgeAdjacency(second, first))
            End If
        End Sub

        ''' <summary>
        ''' Selects drawing edges for a complete BRep element. Every BRep edge and interior edge
        ''' must exist in the mesh adjacency, and every mesh boundary or crease must be a BRep edge,
        ''' or the method throws. BRep edges are emitted when any copy is sharp, or when their faces
        ''' form a silhouette for this observer side. Interior edges not named by the BRep are
        ''' skipped silently.
        ''' </summary>
        Private Shared Sub AddCompleteTopologyEdges(input As ElementInput,
                                                    adjacency As IDictionary(Of EdgeKey, EdgeAdjacency),
                                                    bodyEdges As IEnumerable(Of KeyValuePair(Of EdgeKey, EdgeAdjacency)),
                                                    observerSide As Integer,
                                                    coordinateTolerance As Double,
                                                    edges As List(Of CandidateEdge))
            Dim explicitEdges = New Dictionary(Of EdgeKey, ExplicitEdgeInfo)()
            For Each edge In input.TopologyEdges
                Dim key = New EdgeKey(edge.A, edge.B)
                Dim adjacencyEntry As EdgeAdjacency = Nothing
                If Not adjacency.TryGetValue(key, adjacencyEntry) Then
                    Throw TopologyBindingFailure(input.BindingId,
                                                 "ребро BRep не найдено в графе треугольной сетки")
                End If

                Dim info As ExplicitEdgeInfo = Nothing
                If Not explicitEdges.TryGetValue(key, info) Then
                    info = New ExplicitEdgeInfo()
                    explicitEdges.Add(key, info)
                End If
                ' An edge counts as sharp if at least one BRep entry for this key carries neither
                ' SmoothSeam nor AuthorHidden. One sharp entry is enough even if others are
                ' flagged.
                If (edge.Flags And (ModelTopologyEdgeFlags.SmoothSeam Or
                                    ModelTopologyEdgeFlags.AuthorHidden)) = ModelTopologyEdgeFlags.None Then
                    info.HasSharp = True
                End If
                Dim sourceTrace = edge.SourceTrace
                ' When the BRep edge runs opposite to the adjacency order, the trace parameters
                ' are passed swapped so its first parameter belongs to adjacency.A, matching the
                ' candidate edge's A to B direction used when slicing.
                If sourceTrace IsNot Nothing AndAlso
                   ComparePoints(edge.A, adjacencyEntry.A) <> 0 Then
                    sourceTrace = sourceTrace.WithEndpointParameters(
                        sourceTrace.SourceTAtB, sourceTrace.SourceTAtA)
                End If
                info.MergeTrace(sourceTrace)
            Next

            Dim interiorKeys = New HashSet(Of EdgeKey)()
            For Each edge In input.InteriorEdges
                Dim key = New EdgeKey(edge.A, edge.B)
                Dim adjacencyEntry As EdgeAdjacency = Nothing
                ' An interior edge must be shared by at least two faces. A one-sided interior edge
                ' would actually be a mesh boundary, so the binding fails.
                If Not adjacency.TryGetValue(key, adjacencyEntry) OrElse
                   adjacencyEntry.Faces.Count < 2 Then
                    Throw TopologyBindingFailure(input.BindingId,
                                                 "внутреннее ребро грани не найдено в графе треугольной сетки")
                End If
                interiorKeys.Add(key)
            Next

            For Each item In bodyEdges
                Dim explicitInfo As ExplicitEdgeInfo = Nothing
                Dim explicitEdge = explicitEdges.TryGetValue(item.Key, explicitInfo)
                ' BRep edges are always considered. Other mesh edges are considered only when not
                ' interior, and then only to check that none of them is a boundary or crease
                ' missing from the BRep.
                If explicitEdge OrElse Not interiorKeys.Contains(item.Key) Then
                    ' Smooth, non-interior mesh edges without a BRep entry pass without error and
                    ' are not drawn.
                    If IsDrawingEdge(item.Value) AndAlso Not explicitEdge Then
                        Throw TopologyBindingFailure(input.BindingId,
                                                     "физическое ребро треугольной сетки отсутствует в полном BRep-графе")
                    End If
                    If explicitEdge Then
                        ' Smooth seams and author-hidden edges are drawn only where they form an
                        ' outline in this view, for example the side outline of a cylinder.
                        If explicitInfo.HasSharp OrElse
                           IsSilhouetteEdge(item.Value, observerSide, coordinateTolerance) Then
                            If edges.Count >= MaximumCandidateEdges Then
                                Throw New InvalidOperationException("Сетка опоры содержит больше " &
                                                                    MaximumCandidateEdges.ToString(CultureInfo.InvariantCulture) &
                                                                    " ребер; HLR не выполнен.")
                            End If
                            edges.Add(New CandidateEdge(input.BindingId, item.Value.A, item.Value.B,
                                                        item.Value.Faces.Select(Function(value) value.Id),
                                                        explicitInfo.SourceTrace))
                        End If
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Classifies each adjacent face by observerSide times its normal's depth component: front
        ''' when above NormalTolerance, back when below its negative, and collapsed when within it
        ''' or when edge-on in X–Z. The edge is a silhouette when it has both front and back faces,
        ''' or a collapsed face together with a front or back one. For example, facing values 0.7
        ''' and -0.2 give True, 0.7 and 0 give True, 0.7 and 0.5 give False, and only collapsed
        ''' faces give False.
        ''' </summary>
        Private Shared Function IsSilhouetteEdge(adjacency As EdgeAdjacency,
                                                 observerSide As Integer,
                                                 coordinateTolerance As Double) As Boolean
            Dim hasFront As Boolean
            Dim hasBack As Boolean
            Dim hasCollapsed As Boolean
            For Each face In adjacency.Faces
                Dim observerFacing = observerSide * face.NormalY
                If IsProjectedFaceCollapsed(face, coordinateTolerance) Then
                    hasCollapsed = True
                ElseIf observerFacing > NormalTolerance Then
                    hasFront = True
                ElseIf observerFacing < -NormalTolerance Then
                    hasBack = True
                Else
                    hasCollapsed = True
                End If
            Next
            If Not hasFront OrElse Not hasBack Then
                Return hasCollapsed AndAlso (hasFront OrElse hasBack)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Returns the exception rather than throwing it, so callers write Throw at the call site.
        ''' </summary>
        Private Shared Function TopologyBindingFailure(bindingId As String,
                                                       detail As String) As InvalidOperationException
            Return New InvalidOperationException(
                "Элемент '" & bindingId & "': " & detail & ".")
        End Function

        ''' <summary>
        ''' Rejects a triangle whose longest side is within tolerance, or whose height above that
        ''' longest side is within tolerance, because the cross-product length equals longest side
        ''' times height. For example, with tolerance 1e-8, a unit base with apex height 1e-9 gives
        ''' a cross length of 1e-9, below 1e-8, so it throws. Passing triangles get the unit normal
        ''' of B−A × C−A, so winding fixes its sign.
        ''' </summary>
        Private Shared Sub ValidateTriangle(triangle As LocalTriangle,
                                            coordinateTolerance As Double,
                                            bindingId As String)
            Dim firstX = triangle.B.X - triangle.A.X
            Dim firstY = triangle.B.Y - triangle.A.Y
            Dim firstZ = triangle.B.Z - triangle.A.Z
            Dim secondX = triangle.C.X - triangle.A.X
            Dim secondY = triangle.C.Y - triangle.A.Y
            Dim secondZ = triangle.C.Z - triangle.A.Z
            Dim firstLength = Length(firstX, firstY, firstZ)
            Dim secondLength = Length(secondX, secondY, secondZ)
            Dim thirdLength = Length(triangle.C.X - triangle.B.X,
                                     triangle.C.Y - triangle.B.Y,
                                     triangle.C.Z - triangle.B.Z)
            Dim maxLength = Math.Max(firstLength, Math.Max(secondLength, thirdLength))
            If maxLength <= coordinateTolerance Then
                Throw New ArgumentException("Элемент '" & bindingId & "' содержит вырожденный треугольник.",
                                            NameOf(triangle))
            End If

            Dim normalX = firstY * secondZ - firstZ * secondY
            Dim normalY = firstZ * secondX - firstX * secondZ
            Dim normalZ = firstX * secondY - firstY * secondX
            Dim normalLength = Length(normalX, normalY, normalZ)
            If normalLength <= coordinateTolerance * maxLength Then
                Throw New ArgumentException("Элемент '" & bindingId & "' содержит вырожденный треугольник.",
                                            NameOf(triangle))
            End If
            triangle.SetNormal(normalX / normalLength, normalY / normalLength, normalZ / normalLength)
        End Sub

        ''' <summary>
        ''' Reports only whether a finite, non-zero unit normal exists. Unlike ValidateTriangle it
        ''' uses no tolerance, so a very thin but exact sliver still has area.
        ''' </summary>
        Private Shared Function HasExactArea(triangle As LocalTriangle) As Boolean
            Dim normalX As Double
            Dim normalY As Double
            Dim normalZ As Double
            Return TryUnitNormal(triangle, normalX, normalY, normalZ)
        End Function

        ''' <summary>
        ''' Sets the normal only on success, so a collapsed triangle keeps its default zero normal.
        ''' </summary>
        Private Shared Function TrySetExactNormal(triangle As LocalTriangle) As Boolean
            Dim normalX As Double
            Dim normalY As Double
            Dim normalZ As Double
            If Not TryUnitNormal(triangle, normalX, normalY, normalZ) Then
                Return False
            End If
            triangle.SetNormal(normalX, normalY, normalZ)
            Return True
        End Function

        ''' <summary>
        ''' Both edge vectors are divided by their largest absolute component before the cross
        ''' product, and the cross product is scaled again before the square root. Tiny or huge
        ''' coordinates therefore neither underflow to zero nor overflow to infinity. For example,
        ''' components near 1e-200 would give a cross product near 1e-400 and become zero without
        ''' the first scaling. The method fails only for an exactly zero or non-finite result.
        ''' </summary>
        Private Shared Function TryUnitNormal(triangle As LocalTriangle,
                                              ByRef normalX As Double,
                                              ByRef normalY As Double,
                                              ByRef normalZ As Double) As Boolean
            Dim firstX = triangle.B.X - triangle.A.X
            Dim firstY = triangle.B.Y - triangle.A.Y
            Dim firstZ = triangle.B.Z - triangle.A.Z
            Dim secondX = triangle.C.X - triangle.A.X
            Dim secondY = triangle.C.Y - triangle.A.Y
            Dim secondZ = triangle.C.Z - triangle.A.Z

            Dim scale = Math.Max(Math.Max(Math.Abs(firstX), Math.Abs(firstY)),
                                 Math.Max(Math.Abs(firstZ),
                                          Math.Max(Math.Abs(secondX),
                                                   Math.Max(Math.Abs(secondY),
                                                            Math.Abs(secondZ)))))
            If scale = 0 OrElse Double.IsNaN(scale) OrElse Double.IsInfinity(scale) Then
                Return False
            End If
            firstX /= scale
            firstY /= scale
            firstZ /= scale
            secondX /= scale
            secondY /= scale
            secondZ /= scale

            Dim crossX = firstY * secondZ - firstZ * secondY
            Dim crossY = firstZ * secondX - firstX * secondZ
            Dim crossZ = firstX * secondY - firstY * secondX
            Dim normalScale = Math.Max(Math.Abs(crossX), Math.Max(Math.Abs(crossY), Math.Abs(crossZ)))
            If normalScale = 0 OrElse Double.IsNaN(normalScale) OrElse Double.IsInfinity(normalScale) Then
                Return False
            End If
            crossX /= normalScale
            crossY /= normalScale
            crossZ /= normalScale
            Dim normalLength = Math.Sqrt(crossX * crossX + crossY * crossY + crossZ * crossZ)
            If normalLength = 0 OrElse Double.IsNaN(normalLength) OrElse Double.IsInfinity(normalLength) Then
                Return False
            End If
            normalX = crossX / normalLength
            normalY = crossY / normalLength
            normalZ = crossZ / normalLength

            Return Not Double.IsNaN(normalX) AndAlso Not Double.IsInfinity(normalX) AndAlso
                   Not Double.IsNaN(normalY) AndAlso Not Double.IsInfinity(normalY) AndAlso
                   Not Double.IsNaN(normalZ) AndAlso Not Double.IsInfinity(normalZ)
        End Function

        ''' <summary>
        ''' Keys the side without direction and appends the face to its entry. The stored endpoints
        ''' are ordered lexicographically, so every edge later built from the entry has a canonical
        ''' direction. The budget counts distinct sides of this element only.
        ''' </summary>
        Private Shared Sub AddAdjacency(adjacency As Dictionary(Of EdgeKey, EdgeAdjacency),
                                        first As ModelPoint3,
                                        second As ModelPoint3,
                                        face As LocalTriangle)
            Dim key = New EdgeKey(first, second)
            Dim entry As EdgeAdjacency = Nothing
            If Not adjacency.TryGetValue(key, entry) Then
                If adjacency.Count >= MaximumAdjacencyEdges Then
                    Throw New InvalidOperationException("Сетка опоры содержит больше " &
                                                        MaximumAdjacencyEdges.ToString(CultureInfo.InvariantCulture) &
                                                        " уникальных ребер смежности; HLR не выполнен.")
                End If
                If ComparePoints(first, second) <= 0 Then
                    entry = New EdgeAdjacency(first, second)
                Else
                    entry = New EdgeAdjacency(second, first)
                End If
                adjacency.Add(key, entry)
            End If
            entry.Faces.Add(face)
        End Sub

        ''' <summary>
        ''' An edge is drawn when it bounds a single face, or when any pair of its faces is not
        ''' coplanar. An entry whose faces are all coplanar is a flat interior edge and returns
        ''' False.
        ''' </summary>
        Private Shared Function IsDrawingEdge(adjacency As EdgeAdjacency) As Boolean
            If adjacency.Faces.Count = 1 Then
                Return True
            End If

            For first = 0 To adjacency.Faces.Count - 2
                For second As Integer = first + 1 To adjacency.Faces.Count - 1
                    If Not AreCoplanar(adjacency.Faces(first), adjacency.Faces(second)) Then
                        Return True
                    End If
                Next
            Next
            Return False
        End Function

        ''' <summary>
        ''' Uses the absolute dot product, so opposite normals count as coplanar. A sheet folded
        ''' back on itself or a two-sided face therefore produces no crease.
        ''' </summary>
        Private Shared Function AreCoplanar(first As LocalTriangle,
                                            second As LocalTriangle) As Boolean
            Return Math.Abs(first.NormalX * second.NormalX +
                            first.NormalY * second.NormalY +
                            first.NormalZ * second.NormalZ) >= 1.0R - NormalTolerance
        End Function

        ''' <summary>
        ''' Measures the face in the X–Z drawing plane. It is collapsed when the signed double area
        ''' or longest side is non-finite, when the longest projected side is within tolerance, or
        ''' when the projected height over that side is within tolerance. For example, a wall seen
        ''' exactly edge-on has area near zero and is collapsed.
        ''' </summary>
        Private Shared Function IsProjectedFaceCollapsed(face As LocalTriangle,
                                                         coordinateTolerance As Double) As Boolean
            Dim area2 = CrossXZ(face.A, face.B, face.C)
            If Double.IsNaN(area2) OrElse Double.IsInfinity(area2) Then
                Return True
            End If
            Dim maximumDistance = Math.Max(ProjectedDistance(face.A, face.B),
                                           Math.Max(ProjectedDistance(face.B, face.C),
                                                    ProjectedDistance(face.C, face.A)))
            If Double.IsNaN(maximumDistance) OrElse Double.IsInfinity(maximumDistance) Then
                Return True
            End If
            Return maximumDistance <= coordinateTolerance OrElse
                   Math.Abs(area2) <= coordinateTolerance * maximumDistance
        End Function

        ''' <summary>
        ''' Only faces with a usable projected area are kept. This also guarantees a non-zero
        ''' denominator for the depth plane solved in ProjectedTriangle.
        ''' </summary>
        Private Shared Function CreateProjectedFaces(faces As IEnumerable(Of LocalTriangle),
                                                     coordinateTolerance As Double) As List(Of ProjectedTriangle)
            Dim result = New List(Of ProjectedTriangle)()
            For Each triangle In faces
                If Not IsProjectedFaceCollapsed(triangle, coordinateTolerance) Then
                    Dim area2 = CrossXZ(triangle.A, triangle.B, triangle.C)
                    result.Add(New ProjectedTriangle(triangle, area2))
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Envelopes are in X–Z. Build is called once after all inserts so that the index is
        ''' complete before the first query.
        ''' </summary>
        Private Shared Function BuildIndex(faces As IEnumerable(Of ProjectedTriangle)) As STRtree(Of ProjectedTriangle)
            Dim index = New STRtree(Of ProjectedTriangle)()
            For Each triangle In faces
                index.Insert(triangle.Bounds, triangle)
            Next
            index.Build()
            Return index
        End Function

        ''' <summary>
        ''' Splits one candidate edge into visible and hidden parts. Faces whose X–Z bounds overlap
        ''' the edge are clipped against it, and the parts where the face plane lies in front by
        ''' more than the depth tolerance are collected as parameter intervals on 0–1. The gaps
        ''' between merged intervals become visible segments.
        ''' </summary>
        Private Shared Sub ProjectEdge(edge As CandidateEdge,
                                       observerSide As Integer,
                                       coordinateTolerance As Double,
                                       depthTolerance As Double,
                                       index As STRtree(Of ProjectedTriangle),
                                       ByRef candidatePairCount As Long,
                                       ByRef broadPhaseVisitCount As Long,
                                       maximumCandidatePairsValue As Long,
                                       maximumBroadPhaseVisitsValue As Long,
                                       enableProjectionAcceleration As Boolean,
                                       result As List(Of SupportHiddenLineSegment))
            Dim projectedDeltaX = edge.B.X - edge.A.X
            Dim projectedDeltaZ = edge.B.Z - edge.A.Z
            Dim projectedLength = Math.Sqrt(projectedDeltaX * projectedDeltaX + projectedDeltaZ * projectedDeltaZ)
            ' An edge whose projection is within tolerance, such as one parallel to the view
            ' direction, would be drawn as a point, so it is skipped before any pair is counted.
            If projectedLength <= coordinateTolerance Then
                Return
            End If

            Dim edgeBounds = New Envelope(Math.Min(edge.A.X, edge.B.X), Math.Max(edge.A.X, edge.B.X),
                                          Math.Min(edge.A.Z, edge.B.Z), Math.Max(edge.A.Z, edge.B.Z))
            ' Expanded so faces that only touch the edge within tolerance are still returned by
            ' the query.
            edgeBounds.ExpandBy(coordinateTolerance)

            Dim intervals = New List(Of ParameterInterval)()
            ' Converts the coordinate tolerance into edge parameter units. For example, a
            ' projected length of 2 with tolerance 1e-8 gives 5e-9. The merge tolerance is capped
            ' at 0.25: an edge of length 2 tolerances would otherwise get 0.5 and could swallow
            ' half of itself.
            Dim parameterTolerance = coordinateTolerance / projectedLength
            Dim mergeParameterTolerance = Math.Min(0.25R, parameterTolerance)
            Dim triangles = index.Query(edgeBounds)
            If enableProjectionAcceleration Then
                CountBroadPhaseVisits(triangles.Count, broadPhaseVisitCount,
                                      maximumBroadPhaseVisitsValue)

                'Ближайшая точка ребра нужна только для отсечения явно дальних граней.
                Dim nearestModelY = Math.Min(observerSide * edge.A.Y, observerSide * edge.B.Y)
                Dim candidateTriangles = New List(Of ProjectedTriangle)(triangles.Count)
                For Each triangle In triangles
                    ' The edge's own faces are skipped so an edge is never hidden by the faces
                    ' that form it.
                    If edge.IncidentFaceIds.Contains(triangle.FaceId) OrElse
                       triangle.FrontMaximum(observerSide) - nearestModelY <= depthTolerance Then
                        Continue For
                    End If
                    candidateTriangles.Add(triangle)
                Next

                'Ближние грани проверяются первыми; перебор завершается,
                ' когда ребро скрыто целиком.
                candidateTriangles.Sort(Function(first, second) As Integer
                                               ' Sorted by FrontMaximum descending, so the faces
                                               ' reaching nearest the observer are tested first,
                                               ' with face id breaking ties. This makes full
                                               ' coverage, and the early exit, likely to arrive
                                               ' sooner.
                                               Dim farnessComparison = second.FrontMaximum(observerSide).CompareTo(first.FrontMaximum(observerSide))
                                               If farnessComparison <> 0 Then
                                                   Return farnessComparison
                                               End If
                                               Return first.FaceId.CompareTo(second.FaceId)
                                           End Function)
                For Each triangle In candidateTriangles
                    CountCandidatePair(candidatePairCount, maximumCandidatePairsValue)
                    ' In this path, intervals stay merged and sorted after each insert. Clamping
                    ' and merging keep exact 0 and 1 endpoints, so comparing to 0.0 and 1.0
                    ' exactly detects an edge that is wholly hidden.
                    If AddFaceOcclusion(edge, triangle, observerSide,
                                        coordinateTolerance, depthTolerance, projectedLength,
                                        parameterTolerance, mergeParameterTolerance,
                                        intervals, True) AndAlso
                       intervals.Count = 1 AndAlso
                       intervals(0).Start = 0.0R AndAlso intervals(0).End = 1.0R Then
                        Exit For
                    End If
                Next
            Else
                For Each triangle In triangles
                    ' Every broad-phase hit counts as a pair in this path, including the edge's
                    ' own faces, so its pair count can be higher than in the accelerated path for
                    ' the same input.
                    CountCandidatePair(candidatePairCount, maximumCandidatePairsValue)
                    If edge.IncidentFaceIds.Contains(triangle.FaceId) Then
                        Continue For
                    End If
                    AddFaceOcclusion(edge, triangle, observerSide, coordinateTolerance,
                                     depthTolerance, projectedLength, parameterTolerance,
                                     mergeParameterTolerance, intervals, False)
                Next
            End If

            ' The accelerated list was merged on each insert. The other path collected raw
            ' intervals and merges them once here.
            Dim finalIntervals = If(enableProjectionAcceleration,
                                    intervals, MergeIntervals(intervals, mergeParameterTolerance))
            Dim currentParameter = 0.0R
            For Each interval In finalIntervals
                ' A visible gap is emitted only if it is longer than the merge tolerance. Shorter
                ' gaps are dropped, not added to the hidden part. For example, intervals 0.2–0.5
                ' and 0.7–1.0 give visible 0–0.2, hidden 0.2–0.5, visible 0.5–0.7 and hidden
                ' 0.7–1.
                If interval.Start > currentParameter + mergeParameterTolerance Then
                    AddOutputSegment(edge, currentParameter, interval.Start, False, result)
                End If
                If interval.End > interval.Start + mergeParameterTolerance Then
                    AddOutputSegment(edge, interval.Start, interval.End, True, result)
                End If
                ' The maximum guards against an interval that ends before the current parameter,
                ' so the cursor never moves backwards.
                currentParameter = Math.Max(currentParameter, interval.End)
            Next
            If 1.0R > currentParameter + mergeParameterTolerance Then
                AddOutputSegment(edge, currentParameter, 1.0R, False, result)
            End If
        End Sub

        ''' <summary>
        ''' Compares against the remaining budget instead of adding first, so the Long sum cannot
        ''' overflow. For example, with limit 50000000, total 49999990 and count 20, 20 exceeds the
        ''' remaining 10 and the call throws.
        ''' </summary>
        Private Shared Sub CountBroadPhaseVisits(count As Integer,
                                                 ByRef total As Long,
                                                 maximumValue As Long)
            If count > maximumValue - total Then
                Throw New InvalidOperationException(
                    "HLR опоры требует больше " & maximumValue.ToString(CultureInfo.InvariantCulture) &
                    " результатов пространственного поиска; операция остановлена.")
            End If
            total += count
        End Sub

        ''' <summary>
        ''' Throws when the next pair would exceed the limit. With limit 0 the first pair throws,
        ''' and with limit 3 the fourth does.
        ''' </summary>
        Private Shared Sub CountCandidatePair(ByRef total As Long,
                                              maximumValue As Long)
            If total >= maximumValue Then
                Throw New InvalidOperationException(
                    "HLR опоры требует больше " & maximumValue.ToString(CultureInfo.InvariantCulture) &
                    " проверок пар 'ребро-грань'; операция остановлена.")
            End If
            total += 1
        End Sub

        ''' <summary>
        ''' Adds at most one hidden interval for one edge–face pair and reports whether one was
        ''' added. The edge is clipped to the face in X–Z, overlaps whose projected length is within
        ''' tolerance are ignored, and the clipped part is depth-tested. With keepMerged, the new
        ''' interval is merged into the list at once so it stays sorted and disjoint.
        ''' </summary>
        Private Shared Function AddFaceOcclusion(edge As CandidateEdge,
                                                 face As ProjectedTriangle,
                                                 observerSide As Integer,
                                                 coordinateTolerance As Double,
                                                 depthTolerance As Double,
                                                 projectedLength As Double,
                                                 occlusionParameterTolerance As Double,
                                                 mergeParameterTolerance As Double,
                                                 hiddenIntervals As List(Of ParameterInterval),
                                                 keepMerged As Boolean) As Boolean
            Dim intervalStart = 0.0R
            Dim intervalEnd = 1.0R
            If Not ClipToTriangle(edge, face, coordinateTolerance, intervalStart, intervalEnd) Then
                Return False
            End If
            ' Ignores contacts such as an edge only grazing a triangle corner, whose overlap is
            ' within tolerance in projected length.
            If (intervalEnd - intervalStart) * projectedLength <= coordinateTolerance Then
                Return False
            End If

            Dim intervalCount = hiddenIntervals.Count
            AddOccludedInterval(edge, face, observerSide, depthTolerance,
                                occlusionParameterTolerance, intervalStart, intervalEnd,
                                hiddenIntervals)
            ' An unchanged count means the face is behind the edge over the whole overlap, or the
            ' hidden part was too short to record.
            If hiddenIntervals.Count = intervalCount Then
                Return False
            End If
            If keepMerged Then
                Dim changed = hiddenIntervals(hiddenIntervals.Count - 1)
                hiddenIntervals.RemoveAt(hiddenIntervals.Count - 1)
                InsertMergedInterval(hiddenIntervals, changed, mergeParameterTolerance)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Inserts one interval into a list that is already sorted and disjoint, absorbing every
        ''' interval that overlaps or lies within the tolerance of it. For example, with list 0–0.3
        ''' and 0.6–0.8, tolerance 0 and new interval 0.25–0.65, both are absorbed and the list
        ''' becomes 0–0.8.
        ''' </summary>
        Private Shared Sub InsertMergedInterval(intervals As List(Of ParameterInterval),
                                                value As ParameterInterval,
                                                parameterTolerance As Double)
            Dim index As Integer
            While index < intervals.Count AndAlso intervals(index).End + parameterTolerance < value.Start
                index += 1
            End While

            Dim startValue = value.Start
            Dim endValue = value.End
            While index < intervals.Count AndAlso intervals(index).Start <= endValue + parameterTolerance
                startValue = Math.Min(startValue, intervals(index).Start)
                endValue = Math.Max(endValue, intervals(index).End)
                intervals.RemoveAt(index)
            End While
            intervals.Insert(index, New ParameterInterval(startValue, endValue))
        End Sub

        ''' <summary>
        ''' Clips the edge's parameter range to the triangle in X–Z, one triangle side at a time.
        ''' The sign of Area2 normalizes winding so that inside is always positive. When an endpoint
        ''' lies outside a side, the range is cut at the parameter where the signed area crosses
        ''' zero. For example, side values -2 at the start and 6 at the end give 2/8, so the start
        ''' rises to 0.25.
        ''' </summary>
        Private Shared Function ClipToTriangle(edge As CandidateEdge,
                                               face As ProjectedTriangle,
                                               coordinateTolerance As Double,
                                               ByRef intervalStart As Double,
                                               ByRef intervalEnd As Double) As Boolean
            Dim direction = If(face.Area2 > 0.0R, 1.0R, -1.0R)
            Dim triangle = New ModelPoint3() {face.A, face.B, face.C}
            For index = 0 To 2
                Dim first = triangle(index)
                Dim second = triangle((index + 1) Mod 3)
                Dim startSide = direction * CrossXZ(first, second, edge.A)
                Dim endSide = direction * CrossXZ(first, second, edge.B)
                If startSide < 0.0R AndAlso endSide < 0.0R Then
                    Dim edgeLength = Math.Sqrt((second.X - first.X) * (second.X - first.X) +
                                               (second.Z - first.Z) * (second.Z - first.Z))
                    'Cross в координатах суммируется с абсолютной координатной
                    ' ошибкой обоих аргументов; иначе угол сетки теряется как силуэт.
                    Dim sideTolerance = coordinateTolerance * edgeLength
                    ' When both endpoints are outside by no more than the tolerance, this side is
                    ' ignored instead of rejecting the face, so an edge lying along a face's
                    ' border can still be clipped by the other two sides.
                    If Not (startSide < -sideTolerance) AndAlso Not (endSide < -sideTolerance) Then
                        Continue For
                    End If
                    Return False
                End If
                If startSide < 0.0R AndAlso endSide >= 0.0R Then
                    Dim ratio = startSide / (startSide - endSide)
                    intervalStart = Math.Max(intervalStart, ratio)
                ElseIf startSide >= 0.0R AndAlso endSide < 0.0R Then
                    Dim ratio = startSide / (startSide - endSide)
                    intervalEnd = Math.Min(intervalEnd, ratio)
                End If
                ' A range that has become empty means the edge's line crosses the triangle's sides
                ' outside the segment, so the face cannot cover it.
                If intervalEnd < intervalStart Then
                    Return False
                End If
            Next

            Return True
        End Function

        ''' <summary>
        ''' The depth difference is linear in the edge parameter because both the edge and the face
        ''' plane are linear. The hidden part is therefore found from the two ends of the clipped
        ''' range alone, cut where the difference crosses zero. For example, differences 3 and -1
        ''' give ratio 0.75: the edge is hidden from the clipped start to three quarters of the
        ''' clipped range.
        ''' </summary>
        Private Shared Sub AddOccludedInterval(edge As CandidateEdge,
                                               face As ProjectedTriangle,
                                               observerSide As Integer,
                                               depthTolerance As Double,
                                               parameterTolerance As Double,
                                               intervalStart As Double,
                                               intervalEnd As Double,
                                               result As List(Of ParameterInterval))
            Dim startDifference = DepthDifference(edge, face, observerSide, depthTolerance, intervalStart)
            Dim endDifference = DepthDifference(edge, face, observerSide, depthTolerance, intervalEnd)
            Dim hiddenStart As Double
            Dim hiddenEnd As Double
            If startDifference > 0.0R AndAlso endDifference > 0.0R Then
                hiddenStart = intervalStart
                hiddenEnd = intervalEnd
            ElseIf startDifference <= 0.0R AndAlso endDifference <= 0.0R Then
                Return
            Else
                Dim ratio = startDifference / (startDifference - endDifference)
                Dim crossing = intervalStart + (intervalEnd - intervalStart) * ratio
                If startDifference > 0.0R Then
                    hiddenStart = intervalStart
                    hiddenEnd = crossing
                Else
                    hiddenStart = crossing
                    hiddenEnd = intervalEnd
                End If
            End If

            ' Parts no longer than the parameter tolerance are dropped. The clamp keeps stored
            ' intervals inside 0–1 even when clipping ratios drift slightly outside.
            If hiddenEnd > hiddenStart + parameterTolerance Then
                result.Add(New ParameterInterval(Math.Max(0.0R, hiddenStart), Math.Min(1.0R, hiddenEnd)))
            End If
        End Sub

        ''' <summary>
        ''' Positive when the face plane at the edge's X–Z position lies toward the observer by more
        ''' than the depth tolerance. For example, with side +1, plane depth 5 and edge depth 3, the
        ''' result is about 2, so that point is hidden. With side −1 the same geometry gives a
        ''' negative value.
        ''' </summary>
        Private Shared Function DepthDifference(edge As CandidateEdge,
                                                face As ProjectedTriangle,
                                                observerSide As Integer,
                                                depthTolerance As Double,
                                                parameter As Double) As Double
            Dim x = edge.A.X + (edge.B.X - edge.A.X) * parameter
            Dim z = edge.A.Z + (edge.B.Z - edge.A.Z) * parameter
            Dim modelY = edge.A.Y + (edge.B.Y - edge.A.Y) * parameter
            Return observerSide * (face.DepthAt(x, z) - modelY) - depthTolerance
        End Function

        ''' <summary>
        ''' Sorts the given list in place by start and then end, then sweeps once, merging each
        ''' interval into the current run when it starts within the tolerance of the run's end.
        ''' </summary>
        Private Shared Function MergeIntervals(intervals As List(Of ParameterInterval),
                                               parameterTolerance As Double) As List(Of ParameterInterval)
            If intervals.Count = 0 Then
                Return New List(Of ParameterInterval)()
            End If

            intervals.Sort(ParameterIntervalComparer.Instance)
            Dim result = New List(Of ParameterInterval)()
            Dim current = intervals(0)
            For index = 1 To intervals.Count - 1
                Dim item = intervals(index)
                If item.Start <= current.End + parameterTolerance Then
                    current = New ParameterInterval(current.Start, Math.Max(current.End, item.End))
                Else
                    result.Add(current)
                    current = item
                End If
            Next
            result.Add(current)
            Return result
        End Function

        ''' <summary>
        ''' Throws before appending when the output cap is reached, so the result is never silently
        ''' cut short. Endpoints are interpolated on the edge's view-space endpoints. The source
        ''' trace is sliced with the same parameters, which is why traces are oriented to the edge's
        ''' A to B direction.
        ''' </summary>
        Private Shared Sub AddOutputSegment(edge As CandidateEdge,
                                            startParameter As Double,
                                            endParameter As Double,
                                            isHidden As Boolean,
                                            result As List(Of SupportHiddenLineSegment))
            If result.Count >= MaximumOutputSegments Then
                Throw New InvalidOperationException("HLR опоры создает больше " &
                                                    MaximumOutputSegments.ToString(CultureInfo.InvariantCulture) &
                                                    " отрезков; результат не усечен и операция остановлена.")
            End If
            result.Add(New SupportHiddenLineSegment(edge.BindingId,
                                                    Interpolate(edge.A, edge.B, startParameter),
                                                    Interpolate(edge.A, edge.B, endParameter),
                                                    isHidden,
                                                    If(edge.SourceTrace Is Nothing, Nothing,
                                                       edge.SourceTrace.Slice(startParameter, endParameter))))
        End Sub

        Private Shared Function Interpolate(first As ModelPoint3,
                                            second As ModelPoint3,
                                            parameter As Double) As ModelPoint3
            Return New ModelPoint3(first.X + (second.X - first.X) * parameter,
                                   first.Y + (second.Y - first.Y) * parameter,
                                   first.Z + (second.Z - first.Z) * parameter)
        End Function

        ''' <summary>
        ''' Twice the signed area of the X–Z triangle (first, second, point). It is positive when
        ''' point is counter-clockwise from first to second. For example, first (0,0), second (1,0)
        ''' and point (0,1) in X–Z give 1.
        ''' </summary>
        Private Shared Function CrossXZ(first As ModelPoint3,
                                        second As ModelPoint3,
                                        point As ModelPoint3) As Double
            Return (second.X - first.X) * (point.Z - first.Z) -
                   (second.Z - first.Z) * (point.X - first.X)
        End Function

        Private Shared Function Length(x As Double, y As Double, z As Double) As Double
            Return Math.Sqrt(x * x + y * y + z * z)
        End Function

        Private Shared Function ProjectedDistance(first As ModelPoint3, second As ModelPoint3) As Double
            Dim deltaX = second.X - first.X
            Dim deltaZ = second.Z - first.Z
            Return Math.Sqrt(deltaX * deltaX + deltaZ * deltaZ)
        End Function

        ''' <summary>
        ''' Lexicographic order by X, then Y, then Z with Double.CompareTo. It gives the canonical
        ''' ordering used for welding representatives, edge directions and sorting.
        ''' </summary>
        Private Shared Function ComparePoints(first As ModelPoint3, second As ModelPoint3) As Integer
            Dim comparison = first.X.CompareTo(second.X)
            If comparison <> 0 Then
                Return comparison
            End If
            comparison = first.Y.CompareTo(second.Y)
            If comparison <> 0 Then
                Return comparison
            End If
            Return first.Z.CompareTo(second.Z)
        End Function

        ''' <summary>
        ''' Exact coordinate equality with no tolerance. It is False when either point is Nothing,
        ''' so missing provenance never matches.
        ''' </summary>
        Private Shared Function SamePoint(first As ModelPoint3, second As ModelPoint3) As Boolean
            Return first IsNot Nothing AndAlso second IsNot Nothing AndAlso
                   first.X = second.X AndAlso first.Y = second.Y AndAlso first.Z = second.Z
        End Function

        Private Shared Function ComparePointKeys(first As PointKey, second As PointKey) As Integer
            Dim comparison = first.X.CompareTo(second.X)
            If comparison <> 0 Then
                Return comparison
            End If
            comparison = first.Y.CompareTo(second.Y)
            If comparison <> 0 Then
                Return comparison
            End If
            Return first.Z.CompareTo(second.Z)
        End Function

        ''' <summary>
        ''' Edge and face keys store their points already sorted, so comparing fields in order is a
        ''' full lexicographic order on the sorted point tuples.
        ''' </summary>
        Private Shared Function CompareEdgeKeys(first As EdgeKey, second As EdgeKey) As Integer
            Dim comparison = ComparePointKeys(first.First, second.First)
            If comparison <> 0 Then
                Return comparison
            End If
            Return ComparePointKeys(first.Second, second.Second)
        End Function

        Private Shared Function CompareFaceKeys(first As FaceKey, second As FaceKey) As Integer
            Dim comparison = ComparePointKeys(first.First, second.First)
            If comparison <> 0 Then
                Return comparison
            End If
            comparison = ComparePointKeys(first.Second, second.Second)
            If comparison <> 0 Then
                Return comparison
            End If
            Return ComparePointKeys(first.Third, second.Third)
        End Function

        ''' <summary>
        ''' Returns positive zero for either signed zero, so points at +0.0 and -0.0 build identical
        ''' keys with identical hash codes.
        ''' </summary>
        Private Shared Function NormalizeZero(value As Double) As Double
            If value = 0 Then
                Return 0
            End If
            Return value
        End Function

        ''' <summary>
        ''' Combines in Long and reduces modulo 2147483647, so the result always fits Integer
        ''' without overflow checks. For example, 10 and 3 give 3973.
        ''' </summary>
        Private Shared Function CombineHash(first As Integer, second As Integer) As Integer
            Return CInt((first * 397L + second) Mod 2147483647L)
        End Function

        ''' <summary>
        ''' Per-element bundle of view-space triangles, topology edges and provenance. WeldVertices
        ''' returns a new instance with the welded lists and leaves the original unchanged.
        ''' </summary>
        Private NotInheritable Class ElementInput
            Friend ReadOnly BindingId As String
            Friend ReadOnly OwnerReference As SourceElementReference
            Friend ReadOnly OwnerSourceRevision As String
            Friend ReadOnly Triangles As List(Of LocalTriangle)
            Friend ReadOnly TopologyKind As ModelTopologyKind
            Friend ReadOnly TopologyEdges As List(Of LocalTopologyEdge)
            Friend ReadOnly InteriorEdges As List(Of LocalTopologyEdge)

            Friend Sub New(bindingId As String, ownerReference As SourceElementReference,
                           ownerSourceRevision As String, triangles As List(Of LocalTriangle),
                           topologyKind As ModelTopologyKind,
                           topologyEdges As List(Of LocalTopologyEdge),
                           interiorEdges As List(Of LocalTopologyEdge))
                Me.BindingId = bindingId
                Me.OwnerReference = ownerReference
                Me.OwnerSourceRevision = ownerSourceRevision
                Me.Triangles = triangles
                Me.TopologyKind = topologyKind
                Me.TopologyEdges = topologyEdges
                Me.InteriorEdges = interiorEdges
            End Sub
        End Class

        Private NotInheritable Class LocalTopologyEdge
            Friend ReadOnly A As ModelPoint3
            Friend ReadOnly B As ModelPoint3
            Friend ReadOnly Flags As ModelTopologyEdgeFlags
            'В BRep-проекционном слое хранится исходная параметризация ребра,
            ' а не локальная параметризация triangle-соседних сегментов.
            Friend ReadOnly SourceTrace As SupportHiddenLineSourceTrace

            Friend Sub New(a As ModelPoint3, b As ModelPoint3,
                           flags As ModelTopologyEdgeFlags,
                           sourceTrace As SupportHiddenLineSourceTrace)
                Me.A = a
                Me.B = b
                Me.Flags = flags
                Me.SourceTrace = sourceTrace
            End Sub
        End Class

        ''' <summary>
        ''' A view-space triangle with its world-space source. Id and normal are filled by
        ''' BuildTopology, and the ambiguity flag is set when a duplicate from another source
        ''' triangle is merged into it.
        ''' </summary>
        Private NotInheritable Class LocalTriangle
            Friend ReadOnly A As ModelPoint3
            Friend ReadOnly B As ModelPoint3
            Friend ReadOnly C As ModelPoint3
            Friend ReadOnly Points As ModelPoint3()
            Friend ReadOnly OriginalTriangle As ModelTriangle
            Friend Property ProvenanceAmbiguous As Boolean
            Friend Property Id As Integer
            Friend Property NormalX As Double
            Friend Property NormalY As Double
            Friend Property NormalZ As Double

            Friend Sub New(a As ModelPoint3, b As ModelPoint3, c As ModelPoint3)
                ' Without a separate source, the view-space corners also serve as the original
                ' triangle.
                Me.New(a, b, c, New ModelTriangle(a, b, c))
            End Sub

            Friend Sub New(a As ModelPoint3, b As ModelPoint3, c As ModelPoint3,
                           originalTriangle As ModelTriangle)
                Me.A = a
                Me.B = b
                Me.C = c
                Me.OriginalTriangle = originalTriangle
                ' Points keeps the corners in A, B, C order, the same order as the source
                ' triangle's corners, which TryGetOriginalSide relies on.
                Points = New ModelPoint3() {a, b, c}
            End Sub

            Friend Sub SetNormal(x As Double, y As Double, z As Double)
                NormalX = x
                NormalY = y
                NormalZ = z
            End Sub
        End Class

        ''' <summary>
        ''' Endpoints are stored in lexicographic order, and Faces lists every face sharing this
        ''' side within one element.
        ''' </summary>
        Private NotInheritable Class EdgeAdjacency
            Friend ReadOnly A As ModelPoint3
            Friend ReadOnly B As ModelPoint3
            Friend ReadOnly Faces As List(Of LocalTriangle)

            Friend Sub New(a As ModelPoint3, b As ModelPoint3)
                Me.A = a
                Me.B = b
                Faces = New List(Of LocalTriangle)()
            End Sub
        End Class

        ''' <summary>
        ''' Gathers every BRep edge that maps to the same mesh side. HasSharp is set if any of them
        ''' is sharp, and the trace is kept only while all non-null traces agree.
        ''' </summary>
        Private NotInheritable Class ExplicitEdgeInfo
            Friend Property HasSharp As Boolean
            Private traceState As ExplicitEdgeTraceState
            Private traceValue As SupportHiddenLineSourceTrace

            Friend Sub MergeTrace(sourceTrace As SupportHiddenLineSourceTrace)
                ' A null trace leaves the state unchanged, so an edge without a trace cannot make
                ' another edge's trace ambiguous.
                If traceState = ExplicitEdgeTraceState.Ambiguous OrElse sourceTrace Is Nothing Then
                    Return
                End If
                If traceState = ExplicitEdgeTraceState.None Then
                    traceValue = sourceTrace
                    traceState = ExplicitEdgeTraceState.Unique
                ElseIf Not traceValue.HasSameSourceEdge(sourceTrace) OrElse
                       traceValue.SourceTAtA <> sourceTrace.SourceTAtA OrElse
                       traceValue.SourceTAtB <> sourceTrace.SourceTAtB Then
                    traceValue = Nothing
                    traceState = ExplicitEdgeTraceState.Ambiguous
                End If
            End Sub

            Friend ReadOnly Property SourceTrace As SupportHiddenLineSourceTrace
                Get
                    Return If(traceState = ExplicitEdgeTraceState.Unique, traceValue, Nothing)
                End Get
            End Property
        End Class

        ''' <summary>
        ''' An edge ready for occlusion testing. Its face ids are copied into a HashSet for fast
        ''' Contains checks against every face in the broad phase.
        ''' </summary>
        Private NotInheritable Class CandidateEdge
            Friend ReadOnly BindingId As String
            Friend ReadOnly A As ModelPoint3
            Friend ReadOnly B As ModelPoint3
            Friend ReadOnly IncidentFaceIds As HashSet(Of Integer)
            Friend ReadOnly SourceTrace As SupportHiddenLineSourceTrace

            Friend Sub New(bindingId As String, a As ModelPoint3, b As ModelPoint3,
                           incidentFaceIds As IEnumerable(Of Integer))
                Me.New(bindingId, a, b, incidentFaceIds, Nothing)
            End Sub

            Friend Sub New(bindingId As String, a As ModelPoint3, b As ModelPoint3,
                           incidentFaceIds As IEnumerable(Of Integer),
                           sourceTrace As SupportHiddenLineSourceTrace)
                Me.BindingId = bindingId
                Me.A = a
                Me.B = b
                Me.IncidentFaceIds = New HashSet(Of Integer)(incidentFaceIds)
                Me.SourceTrace = sourceTrace
            End Sub
        End Class

        Private NotInheritable Class CandidateEdgeComparer
            Implements IComparer(Of CandidateEdge)

            Friend Shared ReadOnly Instance As New CandidateEdgeComparer()

            Public Function Compare(first As CandidateEdge, second As CandidateEdge) As Integer _
                Implements IComparer(Of CandidateEdge).Compare
                ' Ordinal comparison keeps the order independent of the current culture.
                Dim comparison = StringComparer.Ordinal.Compare(first.BindingId, second.BindingId)
                If comparison <> 0 Then
                    Return comparison
                End If
                comparison = ComparePoints(first.A, second.A)
                If comparison <> 0 Then
                    Return comparison
                End If
                Return ComparePoints(first.B, second.B)
            End Function
        End Class

        ''' <summary>
        ''' A face prepared for occlusion tests. It holds its X–Z bounds, Y range and the plane Y =
        ''' xCoefficient·x + zCoefficient·z + constantValue, solved from the three corners.
        ''' </summary>
        Private NotInheritable Class ProjectedTriangle
            Private ReadOnly xCoefficient As Double
            Private ReadOnly zCoefficient As Double
            Private ReadOnly constantValue As Double
            Friend ReadOnly A As ModelPoint3
            Friend ReadOnly B As ModelPoint3
            Friend ReadOnly C As ModelPoint3
            Friend ReadOnly FaceId As Integer
            Friend ReadOnly Area2 As Double
            Friend ReadOnly Bounds As Envelope
            Friend ReadOnly MinimumY As Double
            Friend ReadOnly MaximumY As Double

            Friend Sub New(face As LocalTriangle, area2 As Double)
                A = face.A
                B = face.B
                C = face.C
                FaceId = face.Id
                Me.Area2 = area2
                MinimumY = Math.Min(A.Y, Math.Min(B.Y, C.Y))
                MaximumY = Math.Max(A.Y, Math.Max(B.Y, C.Y))
                Bounds = New Envelope(Math.Min(A.X, Math.Min(B.X, C.X)), Math.Max(A.X, Math.Max(B.X, C.X)),
                                      Math.Min(A.Z, Math.Min(B.Z, C.Z)), Math.Max(A.Z, Math.Max(B.Z, C.Z)))

                ' Equals CrossXZ of the corners, which is non-zero because collapsed faces never
                ' reach this constructor. For example, corners (0,0,0), (1,2,0) and (0,0,1) give
                ' denominator 1, xCoefficient 2 and zCoefficient 0, so the plane is Y = 2x.
                Dim denominator = (B.X - A.X) * (C.Z - A.Z) - (B.Z - A.Z) * (C.X - A.X)
                xCoefficient = ((B.Y - A.Y) * (C.Z - A.Z) - (B.Z - A.Z) * (C.Y - A.Y)) / denominator
                zCoefficient = ((B.X - A.X) * (C.Y - A.Y) - (B.Y - A.Y) * (C.X - A.X)) / denominator
                constantValue = A.Y - xCoefficient * A.X - zCoefficient * A.Z
            End Sub

            ''' <summary>
            ''' Largest observerSide × Y over the corners. For example, with Y from -3 to 5, side +1
            ''' gives 5 and side −1 gives 3.
            ''' </summary>
            Friend Function FrontMaximum(observerSide As Integer) As Double
                Return If(observerSide <= 0, -MinimumY, MaximumY)
            End Function

            Friend Function DepthAt(x As Double, z As Double) As Double
                ' Extrapolates outside the triangle, so callers pass only points inside the
                ' clipped range.
                Return xCoefficient * x + zCoefficient * z + constantValue
            End Function
        End Class

        ''' <summary>
        ''' A closed range of the edge parameter from 0 at A to 1 at B.
        ''' </summary>
        Private Structure ParameterInterval
            Friend ReadOnly Start As Double
            Friend ReadOnly [End] As Double

            Friend Sub New(startValue As Double, endValue As Double)
                Start = startValue
                [End] = endValue
            End Sub
        End Structure

        Private NotInheritable Class ParameterIntervalComparer
            Implements IComparer(Of ParameterInterval)

            Friend Shared ReadOnly Instance As New ParameterIntervalComparer()

            Public Function Compare(first As ParameterInterval, second As ParameterInterval) As Integer _
                Implements IComparer(Of ParameterInterval).Compare
                Dim comparison = first.Start.CompareTo(second.Start)
                If comparison <> 0 Then
                    Return comparison
                End If
                Return first.[End].CompareTo(second.[End])
            End Function
        End Class

        Private NotInheritable Class SupportHiddenLineSegmentComparer
            Implements IComparer(Of SupportHiddenLineSegment)

            Friend Shared ReadOnly Instance As New SupportHiddenLineSegmentComparer()

            Public Function Compare(first As SupportHiddenLineSegment,
                                    second As SupportHiddenLineSegment) As Integer _
                Implements IComparer(Of SupportHiddenLineSegment).Compare
                Dim comparison = StringComparer.Ordinal.Compare(first.BindingId, second.BindingId)
                If comparison <> 0 Then
                    Return comparison
                End If
                comparison = ComparePoints(first.A, second.A)
                If comparison <> 0 Then
                    Return comparison
                End If
                comparison = ComparePoints(first.B, second.B)
                If comparison <> 0 Then
                    Return comparison
                End If
                ' Last tie-breaker: a visible segment sorts before a hidden one with the same
                ' endpoints.
                Return first.IsHidden.CompareTo(second.IsHidden)
            End Function
        End Class

        ''' <summary>
        ''' Exact-coordinate key with signed zeros normalized. It provides dictionary identity for
        ''' points, with no tolerance.
        ''' </summary>
        Private Structure PointKey
            Implements IEquatable(Of PointKey)

            Friend ReadOnly X As Double
            Friend ReadOnly Y As Double
            Friend ReadOnly Z As Double

            Friend Sub New(point As ModelPoint3)
                X = NormalizeZero(point.X)
                Y = NormalizeZero(point.Y)
                Z = NormalizeZero(point.Z)
            End Sub

            Public Overloads Function Equals(other As PointKey) As Boolean Implements IEquatable(Of PointKey).Equals
                Return X.Equals(other.X) AndAlso Y.Equals(other.Y) AndAlso Z.Equals(other.Z)
            End Function

            Public Overrides Function Equals(value As Object) As Boolean
                Return TypeOf value Is PointKey AndAlso Equals(CType(value, PointKey))
            End Function

            Public Overrides Function GetHashCode() As Integer
                Return CombineHash(CombineHash(X.GetHashCode(), Y.GetHashCode()), Z.GetHashCode())
            End Function
        End Structure

        ''' <summary>
        ''' Integer grid cell used for neighbour search during welding.
        ''' </summary>
        Private Structure VertexCellKey
            Implements IEquatable(Of VertexCellKey)

            Friend ReadOnly X As Long
            Friend ReadOnly Y As Long
            Friend ReadOnly Z As Long

            Friend Sub New(x As Long, y As Long, z As Long)
                Me.X = x
                Me.Y = y
                Me.Z = z
            End Sub

            Public Overloads Function Equals(other As VertexCellKey) As Boolean _
                Implements IEquatable(Of VertexCellKey).Equals
                Return X = other.X AndAlso Y = other.Y AndAlso Z = other.Z
            End Function

            Public Overrides Function Equals(value As Object) As Boolean
                Return TypeOf value Is VertexCellKey AndAlso Equals(CType(value, VertexCellKey))
            End Function

            Public Overrides Function GetHashCode() As Integer
                Return CombineHash(CombineHash(X.GetHashCode(), Y.GetHashCode()), Z.GetHashCode())
            End Function
        End Structure

        ''' <summary>
        ''' Direction-free key: the two point keys are stored in sorted order, so A–B and B–A give
        ''' the same key.
        ''' </summary>
        Private Structure EdgeKey
            Implements IEquatable(Of EdgeKey)

            Friend ReadOnly First As PointKey
            Friend ReadOnly Second As PointKey

            Friend Sub New(a As ModelPoint3, b As ModelPoint3)
                Dim keyA = New PointKey(a)
                Dim keyB = New PointKey(b)
                If ComparePointKeys(keyA, keyB) <= 0 Then
                    First = keyA
                    Second = keyB
                Else
                    First = keyB
                    Second = keyA
                End If
            End Sub

            Public Overloads Function Equals(other As EdgeKey) As Boolean Implements IEquatable(Of EdgeKey).Equals
                Return First.Equals(other.First) AndAlso Second.Equals(other.Second)
            End Function

            Public Overrides Function Equals(value As Object) As Boolean
                Return TypeOf value Is EdgeKey AndAlso Equals(CType(value, EdgeKey))
            End Function

            Public Overrides Function GetHashCode() As Integer
                Return CombineHash(First.GetHashCode(), Second.GetHashCode())
            End Function
        End Structure

        ''' <summary>
        ''' Order-free key: the three point keys are sorted, so any rotation or reversal of the same
        ''' corners gives the same key.
        ''' </summary>
        Private Structure FaceKey
            Implements IEquatable(Of FaceKey)

            Friend ReadOnly First As PointKey
            Friend ReadOnly Second As PointKey
            Friend ReadOnly Third As PointKey

            Friend Sub New(a As ModelPoint3, b As ModelPoint3, c As ModelPoint3)
                Dim keys = New PointKey() {New PointKey(a), New PointKey(b), New PointKey(c)}
                Array.Sort(keys, PointKeyComparer.Instance)
                First = keys(0)
                Second = keys(1)
                Third = keys(2)
            End Sub

            Public Overloads Function Equals(other As FaceKey) As Boolean Implements IEquatable(Of FaceKey).Equals
                Return First.Equals(other.First) AndAlso
                       Second.Equals(other.Second) AndAlso
                       Third.Equals(other.Third)
            End Function

            Public Overrides Function Equals(value As Object) As Boolean
                Return TypeOf value Is FaceKey AndAlso Equals(CType(value, FaceKey))
            End Function

            Public Overrides Function GetHashCode() As Integer
                Return CombineHash(CombineHash(First.GetHashCode(), Second.GetHashCode()),
                                   Third.GetHashCode())
            End Function
        End Structure

        ''' <summary>
        ''' Adapts ComparePointKeys for Array.Sort in FaceKey.
        ''' </summary>
        Private NotInheritable Class PointKeyComparer
            Implements IComparer(Of PointKey)

            Friend Shared ReadOnly Instance As New PointKeyComparer()

            Public Function Compare(first As PointKey, second As PointKey) As Integer _
                Implements IComparer(Of PointKey).Compare
                Return ComparePointKeys(first, second)
            End Function
        End Class

    End Class
End Namespace
