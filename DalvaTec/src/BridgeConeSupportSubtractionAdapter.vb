' Gathers the 3D models of a bridge's terminal support, copies their closed BRep solids into
' coordinates relative to a cone frame, fingerprints them, and later picks the shells that a cone
' subtraction must account for. Capture filters the tagged entities and calls
' CloneStaticSolidElements, which walks each model's element tree through CollectShells, applying
' the accumulated reference matrices and validating every solid. Each shell is classified as
' linear-planar or not and hashed. The obstacles are then sorted and the whole source is signed
' with a canonical fingerprint. SelectCandidates runs on that result and rejects overlapping
' shells that it cannot place safely inside the crest contour.
Option Strict On

Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Topomatic.Cad.Foundation
Imports Topomatic.Cad.Foundation.Brep
Imports Topomatic.Visualization
Imports Topomatic.Visualization.Runtime

Friend NotInheritable Class BridgeConeSupportSubtractionAdapter

    ''' <summary>
    ''' Caps on the work done per call; exceeding any of them throws ComplexityFailure. This one
    ''' limits how many matching models one Capture call accepts.
    ''' </summary>
    Private Const MaximumRelevantModels As Integer = 256
    ''' <summary>
    ''' Deepest nesting of wrappers and references allowed below one model's root element, which
    ''' starts at depth 0.
    ''' </summary>
    Private Const MaximumReferenceDepth As Integer = 64
    ''' <summary>
    ''' Total references followed while walking one model; the counter is passed ByRef, so the limit
    ''' spans all branches of that model.
    ''' </summary>
    Private Const MaximumVisitedReferences As Integer = 4096
    ''' <summary>
    ''' Most shells one model may yield, checked against the result list before each new shell is
    ''' added.
    ''' </summary>
    Private Const MaximumShells As Integer = 4096
    ''' <summary>
    ''' Ceiling on the running sum of vertices, edges and faces over all shells of one model.
    ''' </summary>
    Private Const MaximumTopologyItems As Integer = 250000

    ''' <summary>
    ''' Only shared members exist, so the private constructor keeps the class from being
    ''' instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Entities that have no record, or whose bridge id, role or support number differ, are skipped
    ''' silently. A matching entity that is malformed throws instead of being dropped. Bridge ids
    ''' are compared after trimming, with ordinal case-sensitive rules.
    ''' </summary>
    Friend Shared Function Capture(entities As IEnumerable(Of Topomatic.Dwg.Entities.DwgEntity),
                                   bridgeId As String,
                                   terminalSupportNumber As Integer,
                                   frame As BridgeConeWorldFrame) As BridgeConeSupportSubtractionSource

        If entities Is Nothing Then Throw New ArgumentNullException(NameOf(entities))
        If String.IsNullOrWhiteSpace(bridgeId) Then Throw New InvalidDataException("Не задан идентификатор моста для существующей опоры.")
        If terminalSupportNumber <= 0 Then Throw New InvalidDataException("Не задан номер крайней опоры.")
        If frame Is Nothing Then Throw New ArgumentNullException(NameOf(frame))

        Dim obstacles As New List(Of BridgeConeSupportObstacle)
        Dim elementIds As New HashSet(Of String)(StringComparer.Ordinal)

        For Each entity In entities
            If entity Is Nothing Then Throw New InvalidDataException("Список элементов опоры содержит пустую запись.")
            Dim record = SupportDrawingSourceAdapter.ReadTaggedRecordStrict(entity)
            ' A Nothing record means the entity carries no tag and is not part of any support.
            If record Is Nothing Then Continue For
            If Not String.Equals((If(record.IdStructure, String.Empty)).Trim(), bridgeId.Trim(), StringComparison.Ordinal) Then Continue For
            If Not SupportDrawingSourceAdapter.IsSupportedRole(record.Name) Then Continue For
            If SupportDrawingSourceAdapter.ReadSupportNumber(record, axisRecord:=False) <> terminalSupportNumber Then Continue For
            ' The check comes before the add, so up to 256 obstacles are kept and the 257th
            ' matching model throws.
            If obstacles.Count >= MaximumRelevantModels Then Throw ComplexityFailure()

            Dim idElement = (If(record.IdElement, String.Empty)).Trim()
            If idElement.Length = 0 Then Throw New InvalidDataException("У модели существующей опоры отсутствует идентификатор элемента.")
            ' HashSet.Add returns False for a repeat, so two models sharing a trimmed element id
            ' reject the whole capture.
            If Not elementIds.Add(idElement) Then Throw New InvalidDataException("Идентификатор модели существующей опоры должен быть уникальным.")

            Dim model = TryCast(entity, DwgModel3DElement)
            ' The record checks run before the type test, so a tagged non-3D entity only fails
            ' once it is known to belong to this support.
            If TypeOf entity IsNot DwgModel3DElement Then Throw New InvalidDataException("Запись существующей опоры не связана с 3D-моделью.")

            Dim shells = CloneStaticSolidElements(model, frame)
            Dim wrappedShells As New List(Of BridgeConeSupportObstacleShell)()
            For Each shell In shells
                Dim linear = IsLinearPlanar(shell)
                ' Linear shells get an order-independent hash of their coordinates. Other shells
                ' are hashed from their binary STG serialization.
                Dim geometryFingerprint = If(linear, CalculateLinearFingerprint(shell), CalculateSerializedFingerprint(shell))
                wrappedShells.Add(New BridgeConeSupportObstacleShell(shell, linear, geometryFingerprint))
            Next

            ' Every tag field takes part in the identity, so editing any label, description, key
            ' parameter or note changes the obstacle fingerprint even when the geometry is
            ' unchanged.
            Dim obstacleIdentity = String.Join("|",
                                               {idElement,
                                                CInt(record.Name).ToString(CultureInfo.InvariantCulture),
                                                CInt(record.ClassObject).ToString(CultureInfo.InvariantCulture),
                                                If(record.Label, String.Empty),
                                                If(record.Description, String.Empty),
                                                If(record.KeyParameter, String.Empty),
                                                If(record.Note, String.Empty)})
            ' Shell fingerprints are sorted before joining, so the order in which the tree walk
            ' produced the shells does not affect the obstacle hash.
            Dim geometryIdentity = String.Join("|", wrappedShells.Select(Function(item) item.GeometryFingerprint).OrderBy(Function(value) value, StringComparer.Ordinal))
            obstacles.Add(New BridgeConeSupportObstacle(idElement,
                                                        record.Name,
                                                        wrappedShells,
                                                        HashText(obstacleIdentity & "|" & geometryIdentity)))
        Next

        If obstacles.Count = 0 Then Throw New InvalidOperationException("Для крайней опоры не найдены поддерживаемые 3D-модели.")
        ' Ordinal sorting by element id makes the obstacle order independent of the drawing's
        ' entity order.
        obstacles.Sort(Function(left, right) StringComparer.Ordinal.Compare(left.IdElement, right.IdElement))
        ' CalculateCanonicalFingerprint reads only the obstacles, so a temporary source with an
        ' empty fingerprint is enough to compute the signature for the final instance.
        Dim unsigned = New BridgeConeSupportSubtractionSource(obstacles, String.Empty)
        Return New BridgeConeSupportSubtractionSource(obstacles, CalculateCanonicalFingerprint(unsigned))
    End Function

    ''' <summary>
    ''' Each call starts a fresh ancestor path and fresh counters at depth 0, seeded with the
    ''' model's own matrix, so the complexity limits apply per model. A model that yields no solid
    ''' throws.
    ''' </summary>
    Friend Shared Function CloneStaticSolidElements(model As DwgModel3DElement,
                                                    frame As BridgeConeWorldFrame) As List(Of Brep.Shell)

        If model Is Nothing OrElse model.Element Is Nothing Then Throw New InvalidDataException("3D-модель опоры не содержит геометрию.")
        If frame Is Nothing Then Throw New ArgumentNullException(NameOf(frame))

        Dim result As New List(Of Brep.Shell)()
        Dim visitedReferences As Integer
        Dim topologyItems As Integer
        CollectShells(model.Element, model.Matrix, frame, New List(Of ImElement)(), 0, visitedReferences, topologyItems, result)

        If result.Count = 0 Then Throw New InvalidDataException("3D-модель опоры не содержит замкнутых BRep-тел.")
        Return result
    End Function

    ''' <summary>
    ''' Each obstacle becomes "id:role:fingerprint"; these strings are sorted, joined with "|" and
    ''' hashed. For example, entries "A:3:ab" and "B:1:cd" hash the text "A:3:ab|B:1:cd", whatever
    ''' order the list holds.
    ''' </summary>
    Friend Shared Function CalculateCanonicalFingerprint(source As BridgeConeSupportSubtractionSource) As String
        If source Is Nothing Then Throw New ArgumentNullException(NameOf(source))

        Return HashText(String.Join("|",
                                    source.Obstacles.
                        Select(Function(item) item.IdElement & ":" & CInt(item.Role).ToString(CultureInfo.InvariantCulture) & ":" & item.Fingerprint).
                        OrderBy(Function(value) value, StringComparer.Ordinal)))
    End Function

    ''' <summary>
    ''' Shells whose boxes miss the cone bounds are ignored whatever their shape. Any overlapping
    ''' shell must be linear-planar and lie wholly inside the crest in plan, or the call throws
    ''' rather than returning a partial list.
    ''' </summary>
    Friend Shared Function SelectCandidates(source As BridgeConeSupportSubtractionSource,
                                           wholeConeBounds As BoundingBox3D,
                                           crest As BridgeConeDesignCrestBoundary,
                                           tolerance As Double) As IReadOnlyList(Of BridgeConeSupportObstacleShell)

        If source Is Nothing Then Throw New ArgumentNullException(NameOf(source))
        If crest Is Nothing Then Throw New ArgumentNullException(NameOf(crest))
        If Not IsFinite(tolerance) OrElse tolerance <= 0.0R Then Throw New ArgumentOutOfRangeException(NameOf(tolerance))

        Dim result As New List(Of BridgeConeSupportObstacleShell)()

        For Each obstacle In source.Obstacles
            For Each shell In obstacle.Shells
                If IsDisjoint(shell.OwnedBounds, wholeConeBounds, tolerance) Then Continue For
                If Not shell.IsLinearPlanar Then Throw New InvalidOperationException("Криволинейная модель существующей опоры пересекает область конуса; поддерживаются только линейные плоские BRep-тела.")

                ' For a polyhedral shell every point is a blend of its vertices, so all vertices
                ' lying inside the convex crest in plan puts the whole shell inside it.
                For Each point In shell.OwnedShell.Vertices
                    If Not PointInsideConvexCrest(point.Position, crest, tolerance) Then
                        Throw New InvalidOperationException("Модель существующей опоры может пересекать откос, укрепление или лестницу за контуром бровки.")
                    End If
                Next
                result.Add(shell)
            Next
        Next

        Return New ObjectModel.ReadOnlyCollection(Of BridgeConeSupportObstacleShell)(result)
    End Function

    ''' <summary>
    ''' Boxes count as disjoint only when they are separated on some axis by more than the
    ''' tolerance. For example, Right 10 against Left 10.005 with tolerance 0.01 gives 10 &lt;
    ''' 9.995, which is false, so touching boxes still overlap.
    ''' </summary>
    Friend Shared Function IsDisjoint(first As BoundingBox3D,
                                      second As BoundingBox3D,
                                      tolerance As Double) As Boolean

        Return first.Right < second.Left - tolerance OrElse first.Left > second.Right + tolerance OrElse
               first.Top < second.Bottom - tolerance OrElse first.Bottom > second.Top + tolerance OrElse
               first.Far < second.Near - tolerance OrElse first.Near > second.Far + tolerance
    End Function

    ''' <summary>
    ''' The transform and any flip are applied to the new shell built here, not to the one the model
    ''' returned.
    ''' </summary>
    Friend Shared Function CloneShell(source As Shell) As Shell
        If source Is Nothing Then Throw New ArgumentNullException(NameOf(source))

        Dim result As New Shell()
        Tools.Copy(source, result)
        Return result
    End Function

    ''' <summary>
    ''' The recursion unwraps wrappers, collects static solids, rejects mesh elements and descends
    ''' through references, multiplying each reference matrix onto the accumulated one.
    ''' </summary>
    Private Shared Sub CollectShells(element As ImElement,
                                     accumulatedMatrix As Matrix,
                                     frame As BridgeConeWorldFrame,
                                     path As IList(Of ImElement),
                                     depth As Integer,
                                     ByRef visitedReferences As Integer,
                                     ByRef topologyItems As Integer,
                                     result As List(Of Shell))

        If element Is Nothing Then Throw New InvalidDataException("Структура 3D-модели опоры содержит пустую ссылку.")
        If depth > MaximumReferenceDepth Then Throw ComplexityFailure()
        ' The path holds only the current chain of ancestors, compared by reference. A shared
        ' child reached through two separate branches is allowed, while an element that contains
        ' itself is rejected.
        If path.Any(Function(item) ReferenceEquals(item, element)) Then Throw New InvalidDataException("Структура 3D-модели опоры содержит циклическую ссылку.")

        path.Add(element)
        Try
            Dim wrapper = TryCast(element, ImElementWrapper)
            If wrapper IsNot Nothing Then
                ' A wrapper adds no transform of its own: its inner element keeps the same matrix
                ' but still counts one level of depth.
                CollectShells(wrapper.Element, accumulatedMatrix, frame, path, depth + 1, visitedReferences, topologyItems, result)
                Return
            End If

            Dim staticElement = TryCast(element, StaticSolidElement)
            If staticElement IsNot Nothing Then
                If result.Count >= MaximumShells Then Throw ComplexityFailure()

                Dim sourceShell = staticElement.GetBrep()
                If sourceShell Is Nothing Then Throw New InvalidDataException("Твёрдое тело опоры не предоставляет BRep.")

                Dim cloned = CloneShell(sourceShell)
                ' The shell is moved from the element's own origin, through the accumulated
                ' reference matrices, into coordinates relative to the frame placement.
                Dim elementMatrix = Matrix.CreateTranslation(-staticElement.Origin.X, -staticElement.Origin.Y, -staticElement.Origin.Z)
                ' Only the horizontal parts of the frame are used, with origin Z at zero and UnitZ
                ' as the third axis, so the inverse placement does not shift heights.
                Dim framePlacement = Matrix.CreateUCS(New Vector3D(frame.Origin.X, frame.Origin.Y, 0.0R),
                                                      New Vector3D(frame.OutwardX, frame.OutwardY, 0.0R),
                                                      New Vector3D(frame.RightX, frame.RightY, 0.0R),
                                                      Vector3D.UnitZ)
                Tools.Multmatrix(elementMatrix * accumulatedMatrix * Matrix.Invert(framePlacement), cloned)
                ValidateShell(cloned)

                ' The counter runs across every shell of the model, so many small solids can reach
                ' the limit together.
                topologyItems += cloned.Vertices.Count() + cloned.Edges.Count() + cloned.Faces.Count()
                If topologyItems > MaximumTopologyItems Then Throw ComplexityFailure()
                result.Add(cloned)
                Return
            End If

            If TypeOf element Is Static3DElement Then
                Throw New InvalidDataException("Сеточная 3D-модель опоры не поддерживается для вычитания.")
            End If

            Dim references = element.GetReferences()
            If references Is Nothing Then Throw New InvalidDataException("3D-модель опоры содержит неподдерживаемую геометрию.")

            ' The flag is set by any reference at all, so an element with an empty reference list
            ' throws. A child that fails deeper throws its own error.
            Dim hasSupportedChild = False
            For Each reference In references
                hasSupportedChild = True
                ' The counter is bumped before the null check, so every reference listed counts
                ' toward the limit.
                visitedReferences += 1
                If visitedReferences > MaximumVisitedReferences Then Throw ComplexityFailure()
                If reference Is Nothing OrElse reference.Element Is Nothing Then Throw New InvalidDataException("Структура 3D-модели опоры содержит пустую ссылку.")

                CollectShells(reference.Element,
                              ImElementExtentions.GetMatrix(reference) * accumulatedMatrix,
                              frame,
                              path,
                              depth + 1,
                              visitedReferences,
                              topologyItems,
                              result)
            Next

            If Not hasSupportedChild Then Throw New InvalidDataException("3D-модель опоры не содержит поддерживаемых BRep-тел.")
        Finally
            ' The pop runs on the early Returns and on exceptions alike, keeping the path equal to
            ' the ancestor chain of the current call.
            path.RemoveAt(path.Count - 1)
        End Try
    End Sub

    ''' <summary>
    ''' Closure requires every edge to border exactly two faces and Tools.IsSolid to agree. A
    ''' negative volume is treated as inward orientation and flipped in place, so kept shells have
    ''' positive volume.
    ''' </summary>
    Private Shared Sub ValidateShell(shell As Shell)
        If shell Is Nothing OrElse shell.Vertices.Count() = 0 OrElse shell.Edges.Count() = 0 OrElse shell.Faces.Count() = 0 OrElse
           shell.Edges.Cast(Of Edge)().Any(Function(edge) edge.FacesCount <> 2) OrElse
           Not Tools.IsSolid(shell) Then
            Throw New InvalidDataException("BRep модели существующей опоры не является замкнутым телом.")
        End If

        Dim volume As Double
        Dim centroid, firstMoments, secondMoments As Vector3D
        Tools.MassProperties(shell, volume, centroid, firstMoments, secondMoments)
        If Not IsFinite(volume) OrElse volume = 0.0R Then Throw New InvalidDataException("BRep модели существующей опоры имеет нулевой объём.")
        If volume < 0.0R Then Tools.Flip(shell)
        If Not BoundsFinite(Tools.GetBounds(shell)) Then Throw New InvalidDataException("BRep модели существующей опоры имеет недопустимые границы.")
    End Sub

    ''' <summary>
    ''' Linear-planar means every edge has an empty curve type and every face carries a plane. One
    ''' curved edge or one surface without a plane sends the shell to the serialized fingerprint.
    ''' </summary>
    Private Shared Function IsLinearPlanar(shell As Shell) As Boolean
        Return shell.Edges.Cast(Of Edge)().All(Function(edge) edge.Curve = CurveTypes.Empty) AndAlso
               shell.Faces.Cast(Of Face)().All(Function(face) face.Plane IsNot Nothing)
    End Function

    ''' <summary>
    ''' The hash is built from sets rather than sequences: distinct vertex keys, undirected edge
    ''' keys and per-face sorted loop start points. Enumeration order and edge direction therefore
    ''' do not matter. For example, an edge from 1,0,0 to 0,0,0 keys as "0,0,0&gt;1,0,0". All loops
    ''' of a face merge into one point set, and face keys are not deduplicated.
    ''' </summary>
    Private Shared Function CalculateLinearFingerprint(shell As Shell) As String
        Dim vertices = shell.Vertices.Cast(Of Vertex)().Select(Function(vertex) PointKey(vertex.Position)).Distinct(StringComparer.Ordinal).OrderBy(Function(value) value, StringComparer.Ordinal)
        Dim edges = shell.Edges.Cast(Of Edge)().Select(Function(edge)
                                                           Dim first = PointKey(edge.Start.Position)
                                                           Dim second = PointKey(edge.End.Position)
                                                           Return If(StringComparer.Ordinal.Compare(first, second) <= 0, first & ">" & second, second & ">" & first)
                                                       End Function).Distinct(StringComparer.Ordinal).OrderBy(Function(value) value, StringComparer.Ordinal)
        Dim faces = shell.Faces.Cast(Of Face)().Select(Function(face)
                                                           Dim loopText = face.Loops.Cast(Of [Loop])().SelectMany(Function(loopValue) loopValue.Cast(Of LoopEdge)()).Select(Function(loopEdge) PointKey(loopEdge.Start.Position)).Distinct(StringComparer.Ordinal).OrderBy(Function(value) value, StringComparer.Ordinal)
                                                           Return String.Join(",", loopText)
                                                       End Function).OrderBy(Function(value) value, StringComparer.Ordinal)

        Return HashText("v:" & String.Join(";", vertices) & "|e:" & String.Join(";", edges) & "|f:" & String.Join(";", faces))
    End Function

    ''' <summary>
    ''' The hash covers the exact bytes of the binary STG document, returned as uppercase hex.
    ''' </summary>
    Private Shared Function CalculateSerializedFingerprint(shell As Shell) As String
        Dim document As New Topomatic.Stg.StgDocument()
        Tools.SaveToStg(shell, document.Body)
        Using stream As New MemoryStream()
            document.SaveToStreamAsBinary(stream)
            Using hashProvider = SHA256.Create()
                Return BitConverter.ToString(hashProvider.ComputeHash(stream.ToArray())).Replace("-", String.Empty)
            End Using
        End Using
    End Function

    Private Shared Function PointKey(point As Vector3D) As String
        Return NumberKey(point.X) & "," & NumberKey(point.Y) & "," & NumberKey(point.Z)
    End Function

    ''' <summary>
    ''' The "R" format round-trips the double, so distinct coordinates give distinct text. The
    ''' assignment swaps negative zero, which compares equal to 0.0, for positive zero so both
    ''' produce the same key.
    ''' </summary>
    Private Shared Function NumberKey(value As Double) As String
        If value = 0.0R Then value = 0.0R
        Return value.ToString("R", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' SHA-256 of the UTF-8 text, returned as 64 uppercase hex characters without dashes.
    ''' </summary>
    Private Shared Function HashText(value As String) As String
        Using hashProvider = SHA256.Create()
            Return BitConverter.ToString(hashProvider.ComputeHash(Encoding.UTF8.GetBytes(value))).Replace("-", String.Empty)
        End Using
    End Function

    ''' <summary>
    ''' Walks the crest as NearLeft, FarLeft, FarRight, NearRight and uses only X and Y. Points
    ''' whose distance to an edge line, cross divided by length, is within tolerance are ignored for
    ''' that edge. All other signs must agree, which accepts either winding of a convex contour. For
    ''' example, with square (0,0),(0,10),(10,10),(10,0), point (12,5) gives -120 on the first edge
    ''' and +20 on the third, so it returns False.
    ''' </summary>
    Private Shared Function PointInsideConvexCrest(point As Vector3D,
                                                   crest As BridgeConeDesignCrestBoundary,
                                                   tolerance As Double) As Boolean
        Dim expectedSign = 0
        Dim vertices = New BridgeConeDesignPoint() {crest.NearLeft, crest.FarLeft, crest.FarRight, crest.NearRight}

        For index = 0 To vertices.Length - 1
            Dim first = vertices(index)
            Dim second = vertices((index + 1) Mod vertices.Length)
            Dim edgeHorizontalLength = Math.Sqrt(((second.X - first.X) * (second.X - first.X)) + ((second.Y - first.Y) * (second.Y - first.Y)))
            ' A near-zero edge would make the distance test meaningless, so the contour is
            ' rejected.
            If edgeHorizontalLength <= tolerance Then Throw New InvalidDataException("Контур бровки опоры содержит участок нулевой длины.")

            Dim cross = ((second.X - first.X) * (point.Y - first.Y)) - ((second.Y - first.Y) * (point.X - first.X))
            If Math.Abs(cross) <= tolerance * edgeHorizontalLength Then Continue For

            Dim sign = Math.Sign(cross)
            If expectedSign <> 0 AndAlso expectedSign <> sign Then Return False
            expectedSign = sign
        Next

        ' A point within tolerance of every edge line also returns True, since no sign is ever
        ' fixed.
        Return True
    End Function

    ''' <summary>
    ''' Besides finiteness, each minimum must not exceed its maximum.
    ''' </summary>
    Private Shared Function BoundsFinite(bounds As BoundingBox3D) As Boolean
        Return IsFinite(bounds.Left) AndAlso IsFinite(bounds.Right) AndAlso IsFinite(bounds.Bottom) AndAlso
               IsFinite(bounds.Top) AndAlso IsFinite(bounds.Near) AndAlso IsFinite(bounds.Far) AndAlso
               bounds.Left <= bounds.Right AndAlso bounds.Bottom <= bounds.Top AndAlso bounds.Near <= bounds.Far
    End Function

    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    ''' <summary>
    ''' The exception is returned rather than thrown, so callers write Throw ComplexityFailure() and
    ''' all limits share one message.
    ''' </summary>
    Private Shared Function ComplexityFailure() As InvalidDataException
        Return New InvalidDataException("Модель существующей опоры слишком сложна для интерактивного вычитания.")
    End Function

End Class
