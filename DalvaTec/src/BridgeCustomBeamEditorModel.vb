''' <summary>
''' Holds an editable beam definition (stations along the beam, each with an outer ring and hole
''' rings) together with a length, and applies every edit as a unit with bounded undo and redo. Each
''' editing method passes a lambda to ApplyDefinitionChange. That method runs the lambda on a deep
''' clone and accepts the result only if BridgeCustomBeamGeometry.CreateMesh succeeds for it; Commit
''' then canonicalizes it, pushes the previous state onto the undo list and clears redo. Any
''' exception from the lambda or from validation leaves the current definition and both histories
''' untouched. Vertex, hole and fillet edits change the same ring index in every station, whereas
''' SetPoint moves one vertex in one station. The shared CreatePreset builds two-station sections,
''' and the Definition property hands out clones so callers cannot change the stored state.
''' </summary>
Public NotInheritable Class BridgeCustomBeamEditorModel
    ''' <summary>
    ''' A snapshot that pairs a definition with its length. CaptureState stores a clone here, so
    ''' later edits to the live definition do not reach history.
    ''' </summary>
    Private NotInheritable Class EditorState
        Public ReadOnly Definition As BridgeCustomBeamDefinition
        Public ReadOnly Length As Double

        Public Sub New(definition As BridgeCustomBeamDefinition, length As Double)
            Me.Definition = definition
            Me.Length = length
        End Sub
    End Class

    ''' <summary>
    ''' Geometry for rounding one corner: the arc center, the start angle, the signed sweep and the
    ''' two tangent points where the arc meets the neighbouring edges.
    ''' </summary>
    Private NotInheritable Class FilletCorner
        Public ReadOnly CenterY As Double
        Public ReadOnly CenterZ As Double
        Public ReadOnly StartAngle As Double
        Public ReadOnly Sweep As Double
        Public ReadOnly TangentStart As BridgeCustomBeamPoint
        Public ReadOnly TangentEnd As BridgeCustomBeamPoint
        Public ReadOnly Radius As Double

        Public Sub New(centerY As Double, centerZ As Double, startAngle As Double,
            sweep As Double, tangentStart As BridgeCustomBeamPoint, tangentEnd As BridgeCustomBeamPoint)
            Me.CenterY = centerY
            Me.CenterZ = centerZ
            Me.StartAngle = startAngle
            Me.Sweep = sweep
            Me.TangentStart = tangentStart
            Me.TangentEnd = tangentEnd
            ' Radius is recomputed as the distance from the center to the start tangent point.
            ' Because the center sits one radius along the first edge's normal, this equals the
            ' requested radius up to rounding.
            Me.Radius = Math.Sqrt(
                (tangentStart.Y - centerY) * (tangentStart.Y - centerY) +
                (tangentStart.Z - centerZ) * (tangentStart.Z - centerZ))
        End Sub
    End Class

    ''' <summary>
    ''' Each of the undo and redo lists keeps at most this many states; older ones are dropped.
    ''' </summary>
    Private Const HistoryLimit As Integer = 100
    ''' <summary>
    ''' Used both as the vertex cap after a fillet and as the cap on the segment count a fillet may
    ''' request.
    ''' </summary>
    Private Const MaximumVertices As Integer = 512
    ''' <summary>
    ''' Largest allowed gap (sagitta) between the true arc and each chord that approximates a
    ''' fillet, in the units of the radius.
    ''' </summary>
    Private Const FilletSagittaTolerance As Double = 0.0001
    ''' <summary>
    ''' Threshold below which edge lengths, the turn cross product or the tangent distance count as
    ''' zero.
    ''' </summary>
    Private Const FilletGeometryTolerance As Double = 0.00000001

    ''' <summary>
    ''' Current definition. It is only ever assigned from Canonicalize output or from clones of
    ''' earlier snapshots, and it is never handed out directly.
    ''' </summary>
    Private _definition As BridgeCustomBeamDefinition
    Private _length As Double
    ''' <summary>
    ''' Newest entry is last in both lists. Commit clears _redo, so redo entries exist only after a
    ''' run of undos with no new edit.
    ''' </summary>
    Private ReadOnly _undo As New List(Of EditorState)()
    Private ReadOnly _redo As New List(Of EditorState)()

    ''' <summary>
    ''' Canonicalizes and validates the starting definition against the length. No undo entry is
    ''' made, so this state is the floor of the undo chain.
    ''' </summary>
    Public Sub New(definition As BridgeCustomBeamDefinition, length As Double)
        Dim canonical As BridgeCustomBeamDefinition = BridgeCustomBeamGeometry.Canonicalize(definition)
        ValidateCandidate(canonical, length)
        _definition = canonical
        _length = length
    End Sub

    Public ReadOnly Property Definition As BridgeCustomBeamDefinition
        Get
            ' Returns a deep clone, so callers who edit the result cannot bypass validation or
            ' history.
            Return CloneDefinition(_definition)
        End Get
    End Property

    Public ReadOnly Property Length As Double
        Get
            Return _length
        End Get
    End Property

    Public ReadOnly Property CanUndo As Boolean
        Get
            Return _undo.Count > 0
        End Get
    End Property

    Public ReadOnly Property CanRedo As Boolean
        Get
            Return _redo.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Moves a single vertex in one station only. Unlike the vertex insert and remove methods,
    ''' other stations keep their coordinates, and the change must still pass mesh validation.
    ''' </summary>
    Public Sub SetPoint(stationIndex As Integer, ringIndex As Integer, vertexIndex As Integer, y As Double, z As Double)
        ApplyDefinitionChange(Sub(candidate)
                                  Dim ring As List(Of BridgeCustomBeamPoint) =
                                      GetRing(candidate.Stations, stationIndex, ringIndex)
                                  RequireIndex(vertexIndex, ring.Count, "vertexIndex")
                                  ring(vertexIndex) = New BridgeCustomBeamPoint(y, z)
                              End Sub)
    End Sub

    ''' <summary>
    ''' Adds a station at a relative position in (0, 1) whose rings come from
    ''' BridgeCustomBeamGeometry.Interpolate at that position.
    ''' </summary>
    Public Sub InsertStation(position As Double)
        ApplyDefinitionChange(Sub(candidate)
                                  If Not IsFinite(position) OrElse position <= 0 OrElse position >= 1 Then
                                      Throw New ArgumentOutOfRangeException(
                                          "position",
                                          "Положение нового сечения должно находиться строго между 0 и 1.")
                                  End If

                                  ' This is an exact Double equality, so a position that differs
                                  ' from an existing one only by rounding passes this check and is
                                  ' left to validation.
                                  If candidate.Stations.Any(Function(item) item.Position = position) Then
                                      Throw New ArgumentException(
                                          "Сечение в указанном положении уже существует.",
                                          "position")
                                  End If

                                  Dim station As BridgeCustomBeamStation =
                                      BridgeCustomBeamGeometry.Interpolate(candidate, position)
                                  ' Inserts before the first station with a greater position. For
                                  ' example, positions 0, 0.5, 1 and a new position of 0.3 give
                                  ' index 1 and the list 0, 0.3, 0.5, 1.
                                  Dim index As Integer =
                                      candidate.Stations.FindIndex(Function(item) item.Position > position)
                                  candidate.Stations.Insert(index, station)
                              End Sub)
    End Sub

    ''' <summary>
    ''' RequireIndex runs first, so an out-of-range index gets ArgumentOutOfRangeException before
    ''' the end-station check. Only interior stations can ever be removed.
    ''' </summary>
    Public Sub RemoveStation(index As Integer)
        ApplyDefinitionChange(Sub(candidate)
                                  RequireIndex(index, candidate.Stations.Count, "index")
                                  If index = 0 OrElse index = candidate.Stations.Count - 1 Then
                                      Throw New ArgumentException(
                                          "Начальное и конечное сечения удалить нельзя.",
                                          "index")
                                  End If

                                  candidate.Stations.RemoveAt(index)
                              End Sub)
    End Sub

    ''' <summary>
    ''' Splits edge edgeIndex (from vertex edgeIndex to the next, wrapping from the last vertex to
    ''' vertex 0) in every station at the same fraction, so each ring gains one vertex at the same
    ''' index.
    ''' </summary>
    Public Sub InsertVertex(ringIndex As Integer, edgeIndex As Integer, fraction As Double)
        ApplyDefinitionChange(Sub(candidate)
                                  If Not IsFinite(fraction) OrElse fraction <= 0 OrElse fraction >= 1 Then
                                      Throw New ArgumentOutOfRangeException(
                                          "fraction",
                                          "Доля должна находиться строго между 0 и 1.")
                                  End If

                                  For i = 0 To candidate.Stations.Count - 1
                                      Dim ring As List(Of BridgeCustomBeamPoint) =
                                          GetRing(candidate.Stations, i, ringIndex)
                                      RequireIndex(edgeIndex, ring.Count, "edgeIndex")
                                      ' Wraparound example: in a 4-vertex ring, edgeIndex 3 pairs
                                      ' vertex 3 with vertex 0, and the new point is appended at
                                      ' index 4.
                                      Dim nextIndex As Integer = (edgeIndex + 1) Mod ring.Count
                                      Dim first As BridgeCustomBeamPoint = ring(edgeIndex)
                                      Dim second As BridgeCustomBeamPoint = ring(nextIndex)
                                      ' Interpolates linearly along each station's own edge. For
                                      ' example, fraction 0.25 on (0,0)–(4,0) gives (1,0); the
                                      ' fraction bounds keep the point off both endpoints.
                                      Dim inserted As New BridgeCustomBeamPoint(first.Y + (second.Y - first.Y) * fraction, first.Z + (second.Z - first.Z) * fraction)
                                      ring.Insert(edgeIndex + 1, inserted)
                                  Next
                              End Sub)
    End Sub

    ''' <summary>
    ''' Removes the same vertex index from the chosen ring in every station. Whether the smaller
    ''' rings are still acceptable is decided by mesh validation.
    ''' </summary>
    Public Sub RemoveVertex(ringIndex As Integer, vertexIndex As Integer)
        ApplyDefinitionChange(Sub(candidate)
                                  For i = 0 To candidate.Stations.Count - 1
                                      Dim ring As List(Of BridgeCustomBeamPoint) =
                                          GetRing(candidate.Stations, i, ringIndex)
                                      RequireIndex(vertexIndex, ring.Count, "vertexIndex")
                                      ring.RemoveAt(vertexIndex)
                                  Next
                              End Sub)
    End Sub

    ''' <summary>
    ''' Replaces one vertex of the chosen ring in every station with a circular arc of the given
    ''' radius. The radius is checked before any clone is made.
    ''' </summary>
    Public Sub ApplyFillet(ringIndex As Integer, vertexIndex As Integer, radius As Double)
        If Not IsFinite(radius) OrElse radius <= 0 Then
            Throw New ArgumentOutOfRangeException(
                "radius",
                "Радиус скругления должен быть положительным конечным числом.")
        End If

        ApplyDefinitionChange(Sub(candidate)
                                  ' First pass: builds a corner for every station, requires the
                                  ' same turn direction everywhere and records the largest
                                  ' absolute sweep.
                                  Dim corners As New List(Of FilletCorner)()
                                  Dim sweepDirection As Integer = 0
                                  Dim maximumSweep As Double = 0

                                  For i = 0 To candidate.Stations.Count - 1
                                      Dim ring As List(Of BridgeCustomBeamPoint) =
                                          GetRing(candidate.Stations, i, ringIndex)
                                      RequireIndex(vertexIndex, ring.Count, "vertexIndex")
                                      Dim corner As FilletCorner =
                                          CreateFilletCorner(ring, vertexIndex, radius)
                                      Dim direction As Integer = Math.Sign(corner.Sweep)

                                      If sweepDirection = 0 Then
                                          sweepDirection = direction
                                      ElseIf direction <> sweepDirection Then
                                          Throw New ArgumentException(
                                              "Направление поворота выбранной вершины должно совпадать во всех сечениях.")
                                      End If

                                      maximumSweep = Math.Max(maximumSweep, Math.Abs(corner.Sweep))
                                      corners.Add(corner)
                                  Next

                                  ' Uses one segment count for all stations, taken from the
                                  ' largest sweep, so the widest corner still meets the sagitta
                                  ' tolerance and every station gains the same number of vertices.
                                  Dim segmentCount As Integer = FilletSegmentCount(radius, maximumSweep)
                                  For i = 0 To candidate.Stations.Count - 1
                                      Dim ring As List(Of BridgeCustomBeamPoint) =
                                          GetRing(candidate.Stations, i, ringIndex)
                                      ' Replacing one vertex with segmentCount + 1 arc points adds
                                      ' segmentCount vertices. Both the edited ring and the
                                      ' station's total over outer and hole rings must stay within
                                      ' 512.
                                      Dim outerAfter As Integer =
                                          ring.Count + segmentCount
                                      Dim holesAfter As Integer =
                                          candidate.Stations(i).Outer.Count +
                                          candidate.Stations(i).Holes.Sum(
                                              Function(hole) hole.Count) + segmentCount
                                      If outerAfter > MaximumVertices OrElse holesAfter > MaximumVertices Then
                                          Throw New ArgumentException(
                                              "После скругления число вершин контура превысит допустимое значение 512.")
                                      End If
                                      ' corners(i) was computed from this station's ring before
                                      ' any replacement, and different stations hold separate
                                      ' lists, so earlier replacements do not shift it.
                                      Dim replacement As List(Of BridgeCustomBeamPoint) =
                                          CreateFilletPoints(corners(i), segmentCount)
                                      ' Removing and then inserting at the same index puts the arc
                                      ' where the vertex was. The arc starts at the tangent point
                                      ' on the incoming edge and ends on the outgoing edge.
                                      ring.RemoveAt(vertexIndex)
                                      ring.InsertRange(vertexIndex, replacement)
                                  Next
                              End Sub)
    End Sub

    ''' <summary>
    ''' Appends the same axis-aligned rectangle as the last hole of every station; the bounds must
    ''' be finite and strictly increasing in both Y and Z.
    ''' </summary>
    Public Sub AddRectangularHole(yMin As Double, zMin As Double, yMax As Double, zMax As Double)
        ApplyDefinitionChange(Sub(candidate)
                                  If Not IsFinite(yMin) OrElse
                                      Not IsFinite(zMin) OrElse
                                      Not IsFinite(yMax) OrElse
                                      Not IsFinite(zMax) OrElse
                                      yMin >= yMax OrElse zMin >= zMax Then
                                      Throw New ArgumentException(
                                          "Для отверстия должны быть заданы конечные возрастающие границы.")
                                  End If
                                  For Each station As BridgeCustomBeamStation In candidate.Stations
                                      ' Corners are listed min-min, min-max, max-max, max-min,
                                      ' which is the opposite winding to the outer rings made by
                                      ' RectangleRing.
                                      station.Holes.Add(New List(Of BridgeCustomBeamPoint) From {
                                          New BridgeCustomBeamPoint(yMin, zMin),
                                          New BridgeCustomBeamPoint(yMin, zMax),
                                          New BridgeCustomBeamPoint(yMax, zMax),
                                          New BridgeCustomBeamPoint(yMax, zMin)})
                                  Next
                              End Sub)
    End Sub

    ''' <summary>
    ''' Removes the hole at this index (zero-based within Holes, so ring index minus one) from every
    ''' station. If any station lacks it, the exception discards the whole edit.
    ''' </summary>
    Public Sub RemoveHole(index As Integer)
        ApplyDefinitionChange(Sub(candidate)
                                  For Each station As BridgeCustomBeamStation In candidate.Stations
                                      RequireIndex(index, station.Holes.Count, "index")
                                      station.Holes.RemoveAt(index)
                                  Next
                              End Sub)
    End Sub

    ''' <summary>
    ''' Sends a whole new definition through the same canonicalize, validate and commit path,
    ''' keeping the current length and making one undo entry.
    ''' </summary>
    Public Sub ReplaceDefinition(definition As BridgeCustomBeamDefinition)
        Dim canonical As BridgeCustomBeamDefinition = BridgeCustomBeamGeometry.Canonicalize(definition)
        ValidateCandidate(canonical, _length)
        Commit(canonical, _length)
    End Sub

    ''' <summary>
    ''' Validates the current definition against the new length, then commits only when the length
    ''' really changes, so repeated calls with the same value add no undo entry.
    ''' </summary>
    Public Sub SetLength(length As Double)
        ValidateCandidate(_definition, length)
        If length <> _length Then
            Commit(CloneDefinition(_definition), length)
        End If
    End Sub

    ''' <summary>
    ''' Saves the present state on the redo list, then pops and restores the newest undo entry.
    ''' Returns False without any change when the undo list is empty.
    ''' </summary>
    Public Function Undo() As Boolean
        If Not CanUndo Then Return False

        ' This push also goes through PushBounded, so at most 100 redo states survive.
        PushBounded(_redo, CaptureState())
        Dim state As EditorState = _undo(_undo.Count - 1)
        _undo.RemoveAt(_undo.Count - 1)
        Restore(state)
        Return True
    End Function

    ''' <summary>
    ''' Mirrors Undo: the present state goes to the undo list and the newest redo entry becomes
    ''' current. Unlike Commit, this push does not clear redo.
    ''' </summary>
    Public Function Redo() As Boolean
        If Not CanRedo Then Return False

        PushBounded(_undo, CaptureState())
        Dim state As EditorState = _redo(_redo.Count - 1)
        _redo.RemoveAt(_redo.Count - 1)
        Restore(state)
        Return True
    End Function

    ''' <summary>
    ''' Builds a validated two-station definition for a named section type. Kind is matched after
    ''' trimming and upper-casing, so " box " selects BOX. Sections are centred on Y = 0 with the
    ''' bottom at Z = 0.
    ''' </summary>
    Public Shared Function CreatePreset(kind As String, width As Double, height As Double,
                                         wallThickness As Double) As BridgeCustomBeamDefinition
        If String.IsNullOrWhiteSpace(kind) Then
            Throw New ArgumentException("Не задан тип сечения.", "kind")
        End If
        RequirePositive(width, "width")
        RequirePositive(height, "height")
        ' Only finiteness is checked here because RECTANGLE ignores the thickness; the other types
        ' demand a positive thickness through RequireSectionThickness.
        If Not IsFinite(wallThickness) Then
            Throw New ArgumentException("Толщина стенки должна быть конечным числом.", "wallThickness")
        End If

        Dim ring As List(Of BridgeCustomBeamPoint)
        Dim holes As New List(Of List(Of BridgeCustomBeamPoint))()
        Select Case kind.Trim().ToUpperInvariant()
            Case "RECTANGLE"
                ring = RectangleRing(width, height)
            Case "I"
                ' Factors 1 and 2 mean the web thickness must be under the width and two flanges
                ' must fit under the height; for example, height 1 needs a thickness below 0.5.
                RequireSectionThickness(width, height, wallThickness, 1, 2)
                Dim halfWidth As Double = width / 2
                Dim halfWall As Double = wallThickness / 2
                ' Twelve vertices run counterclockwise from the bottom-left corner: the bottom
                ' flange, the right side of the web, the top flange and back down the left side.
                ring = New List(Of BridgeCustomBeamPoint) From {
                    New BridgeCustomBeamPoint(-halfWidth, 0),
                    New BridgeCustomBeamPoint(halfWidth, 0),
                    New BridgeCustomBeamPoint(halfWidth, wallThickness),
                    New BridgeCustomBeamPoint(halfWall, wallThickness),
                    New BridgeCustomBeamPoint(halfWall, height - wallThickness),
                    New BridgeCustomBeamPoint(halfWidth, height - wallThickness),
                    New BridgeCustomBeamPoint(halfWidth, height),
                    New BridgeCustomBeamPoint(-halfWidth, height),
                    New BridgeCustomBeamPoint(-halfWidth, height - wallThickness),
                    New BridgeCustomBeamPoint(-halfWall, height - wallThickness),
                    New BridgeCustomBeamPoint(-halfWall, wallThickness),
                    New BridgeCustomBeamPoint(-halfWidth, wallThickness)}
            Case "T"
                ' One web across the width and one flange in the height, so each thickness only
                ' has to be smaller than that dimension.
                RequireSectionThickness(width, height, wallThickness, 1, 1)
                Dim halfWidth As Double = width / 2
                Dim halfWall As Double = wallThickness / 2
                ' Eight vertices run counterclockwise from the foot of the web, up its right side,
                ' around the top flange and down its left side.
                ring = New List(Of BridgeCustomBeamPoint) From {
                    New BridgeCustomBeamPoint(-halfWall, 0),
                    New BridgeCustomBeamPoint(halfWall, 0),
                    New BridgeCustomBeamPoint(halfWall, height - wallThickness),
                    New BridgeCustomBeamPoint(halfWidth, height - wallThickness),
                    New BridgeCustomBeamPoint(halfWidth, height),
                    New BridgeCustomBeamPoint(-halfWidth, height),
                    New BridgeCustomBeamPoint(-halfWidth, height - wallThickness),
                    New BridgeCustomBeamPoint(-halfWall, height - wallThickness)}
            Case "BOX"
                ' Two walls must fit in each direction. For example, width 2, height 1 and
                ' thickness 0.1 pass and leave an inner void 1.8 wide from Z 0.1 to 0.9.
                RequireSectionThickness(width, height, wallThickness, 2, 2)
                ring = RectangleRing(width, height)
                Dim innerHalfWidth As Double = width / 2 - wallThickness
                holes.Add(New List(Of BridgeCustomBeamPoint) From {
                    New BridgeCustomBeamPoint(-innerHalfWidth, wallThickness),
                    New BridgeCustomBeamPoint(-innerHalfWidth, height - wallThickness),
                    New BridgeCustomBeamPoint(innerHalfWidth, height - wallThickness),
                    New BridgeCustomBeamPoint(innerHalfWidth, wallThickness)})
            Case Else
                Throw New ArgumentException("Неизвестный тип сечения пользовательской балки.", "kind")
        End Select

        Dim definition As New BridgeCustomBeamDefinition()
        ' Both ends get the same ring and holes, but CreateStation deep-copies each time, so the
        ' two stations never share lists.
        definition.Stations.Add(CreateStation(0.0, ring, holes))
        definition.Stations.Add(CreateStation(1.0, ring, holes))
        ' Validates the preset geometry without a length, since no mesh is built here.
        BridgeCustomBeamGeometry.Validate(definition)
        Return definition
    End Function

    ''' <summary>
    ''' Core edit path: the change runs on a deep clone, so an exception from the change or from
    ''' validation abandons the clone and leaves state and history untouched.
    ''' </summary>
    Private Sub ApplyDefinitionChange(change As Action(Of BridgeCustomBeamDefinition))
        If change Is Nothing Then
            Throw New ArgumentNullException("change")
        End If

        Dim candidate As BridgeCustomBeamDefinition = CloneDefinition(_definition)
        change(candidate)
        ' Validation runs after the change but before Commit, so only accepted edits reach history
        ' and clear redo.
        ValidateCandidate(candidate, _length)
        Commit(candidate, _length)
    End Sub

    ''' <summary>
    ''' Canonicalizes before touching any state, then snapshots the old state onto undo and clears
    ''' redo, because a new edit ends the redo chain.
    ''' </summary>
    Private Sub Commit(definition As BridgeCustomBeamDefinition, length As Double)
        Dim canonical As BridgeCustomBeamDefinition = BridgeCustomBeamGeometry.Canonicalize(definition)
        PushBounded(_undo, CaptureState())
        _redo.Clear()
        _definition = canonical
        _length = length
    End Sub

    ''' <summary>
    ''' The snapshot is a clone, so later edits to the live definition cannot alter history.
    ''' </summary>
    Private Function CaptureState() As EditorState
        Return New EditorState(CloneDefinition(_definition), _length)
    End Function

    ''' <summary>
    ''' Restores from a fresh clone, so the live definition and a stored snapshot never share lists.
    ''' </summary>
    Private Sub Restore(state As EditorState)
        _definition = CloneDefinition(state.Definition)
        _length = state.Length
    End Sub

    ''' <summary>
    ''' Appends the state and, once past HistoryLimit, drops the oldest entry at index 0; for
    ''' example, the 101st push discards the first state.
    ''' </summary>
    Private Shared Sub PushBounded(history As List(Of EditorState), state As EditorState)
        history.Add(state)
        If history.Count > HistoryLimit Then
            history.RemoveAt(0)
        End If
    End Sub

    ''' <summary>
    ''' A definition is accepted exactly when BridgeCustomBeamGeometry.CreateMesh completes for it
    ''' and the length. The mesh is discarded, and any exception it throws rejects the edit.
    ''' </summary>
    Private Shared Sub ValidateCandidate(definition As BridgeCustomBeamDefinition, length As Double)
        BridgeCustomBeamGeometry.CreateMesh(definition, length)
    End Sub

    ''' <summary>
    ''' Computes the arc tangent to both edges at a vertex. Previous and following wrap around the
    ''' ring, so vertex 0 uses the last vertex as its predecessor.
    ''' </summary>
    Private Shared Function CreateFilletCorner(ring As List(Of BridgeCustomBeamPoint),
        vertexIndex As Integer, radius As Double) As FilletCorner
        Dim previous As BridgeCustomBeamPoint = ring((vertexIndex - 1 + ring.Count) Mod ring.Count)
        Dim current As BridgeCustomBeamPoint = ring(vertexIndex)
        Dim following As BridgeCustomBeamPoint = ring((vertexIndex + 1) Mod ring.Count)
        Dim firstY As Double = current.Y - previous.Y
        Dim firstZ As Double = current.Z - previous.Z
        Dim secondY As Double = following.Y - current.Y
        Dim secondZ As Double = following.Z - current.Z
        Dim firstLength As Double = Math.Sqrt(firstY * firstY + firstZ * firstZ)
        Dim secondLength As Double = Math.Sqrt(secondY * secondY + secondZ * secondZ)

        If firstLength <= FilletGeometryTolerance OrElse
            secondLength <= FilletGeometryTolerance Then
            Throw New ArgumentException(
                "Скругление невозможно: соседнее ребро имеет нулевую длину.")
        End If

        ' Normalizes both edge directions so that cross and dot become the sine and cosine of the
        ' turn angle.
        firstY /= firstLength
        firstZ /= firstLength
        secondY /= secondLength
        secondZ /= secondLength

        ' cross is positive for a left (counterclockwise) turn and negative for a right turn. Near
        ' zero, the edges are collinear or fold back, and no tangent arc exists.
        Dim cross As Double = firstY * secondZ - firstZ * secondY
        Dim dot As Double = firstY * secondY + firstZ * secondZ
        If Math.Abs(cross) <= FilletGeometryTolerance Then
            Throw New ArgumentException(
                "Скругление невозможно для прямой или разворачивающейся вершины.")
        End If

        ' Signed turn angle in (-π, π]. The tangent points lie r·tan(|sweep|/2) from the vertex,
        ' so a right-angle turn with radius 0.25 puts them 0.25 from the corner.
        Dim sweep As Double = Math.Atan2(cross, dot)
        Dim tangentDistance As Double = radius * Math.Tan(Math.Abs(sweep) / 2)
        ' Both tangent points must fall strictly inside their edges, short of the neighbouring
        ' vertices by more than the tolerance.
        If Not IsFinite(tangentDistance) OrElse
            tangentDistance <= FilletGeometryTolerance OrElse
            tangentDistance >= firstLength - FilletGeometryTolerance OrElse
            tangentDistance >= secondLength - FilletGeometryTolerance Then
            Throw New ArgumentException(
                "Радиус скругления не помещается на соседних рёбрах.")
        End If

        Dim tangentStart As New BridgeCustomBeamPoint(
            current.Y - firstY * tangentDistance,
            current.Z - firstZ * tangentDistance)
        Dim tangentEnd As New BridgeCustomBeamPoint(
            current.Y + secondY * tangentDistance,
            current.Z + secondZ * tangentDistance)
        ' The center lies one radius from the start tangent point along the first edge's normal,
        ' rotated toward the turn. Worked example: (0,0), (1,0), (1,1) with radius 0.25 give sweep
        ' π/2, tangent points (0.75,0) and (1,0.25), center (0.75,0.25) and start angle -π/2.
        Dim turnSign As Double = Math.Sign(sweep)
        Dim centerY As Double = tangentStart.Y - firstZ * turnSign * radius
        Dim centerZ As Double = tangentStart.Z + firstY * turnSign * radius
        Dim startAngle As Double = Math.Atan2(tangentStart.Z - centerZ, tangentStart.Y - centerY)
        Return New FilletCorner(centerY, centerZ, startAngle, sweep, tangentStart, tangentEnd)
    End Function

    ''' <summary>
    ''' Chooses how many chords approximate an arc. A chord spanning angle 2θ on radius r deviates
    ''' r(1 − cos θ) from the arc, so θ may be at most acos(1 − tolerance/r).
    ''' </summary>
    Private Shared Function FilletSegmentCount(radius As Double, angle As Double) As Integer
        Dim cosine As Double = 1 - FilletSagittaTolerance / radius
        Dim maximumStep As Double
        ' Radii below half the tolerance push cosine to -1 or lower, where any half-step up to π
        ' already meets the tolerance.
        If cosine <= -1 Then
            maximumStep = Math.PI
        Else
            maximumStep = Math.Acos(Math.Min(1, cosine))
        End If
        If maximumStep <= 0 OrElse Not IsFinite(maximumStep) Then
            Throw New ArgumentException(
                "Не удалось определить точность аппроксимации скругления.")
        End If

        ' Worked example: radius 1 gives θ ≈ 0.01414, so a π/2 sweep needs ceil(1.5708 / 0.02828)
        ' = 56 segments. Counts above 512 are rejected.
        Dim requested As Double = Math.Ceiling(angle / (2 * maximumStep))
        If Not IsFinite(requested) OrElse requested > MaximumVertices Then
            Throw New ArgumentException(
                "Для допуска 0,1 мм скруглению требуется больше 512 сегментов.")
        End If

        ' Uses at least two segments, so the arc always contributes at least one interior point
        ' between the tangent points.
        Return Math.Max(2, CInt(requested))
    End Function

    ''' <summary>
    ''' Returns segmentCount + 1 points from TangentStart to TangentEnd at evenly spaced angles
    ''' along the sweep.
    ''' </summary>
    Private Shared Function CreateFilletPoints(corner As FilletCorner,
        segmentCount As Integer) As List(Of BridgeCustomBeamPoint)
        Dim result As New List(Of BridgeCustomBeamPoint)(segmentCount + 1)
        For i = 0 To segmentCount
            ' The endpoints copy the stored tangent points rather than recomputing them with
            ' trigonometry, so the arc joins the neighbouring edges exactly.
            If i = 0 Then
                result.Add(New BridgeCustomBeamPoint(corner.TangentStart.Y, corner.TangentStart.Z))
            ElseIf i = segmentCount Then
                result.Add(New BridgeCustomBeamPoint(corner.TangentEnd.Y, corner.TangentEnd.Z))
            Else
                Dim angle As Double = corner.StartAngle + corner.Sweep * i / segmentCount
                result.Add(New BridgeCustomBeamPoint(
                    corner.CenterY + Math.Cos(angle) * corner.Radius,
                    corner.CenterZ + Math.Sin(angle) * corner.Radius))
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Ring index 0 is the outer ring and index k ≥ 1 is hole k − 1. A negative ringIndex fails the
    ''' hole check and is reported as ringIndex.
    ''' </summary>
    Private Shared Function GetRing(stations As List(Of BridgeCustomBeamStation), stationIndex As Integer,
                                    ringIndex As Integer) As List(Of BridgeCustomBeamPoint)
        RequireIndex(stationIndex, stations.Count, "stationIndex")
        Dim station As BridgeCustomBeamStation = stations(stationIndex)
        If ringIndex = 0 Then
            Return station.Outer
        End If

        RequireIndex(ringIndex - 1, station.Holes.Count, "ringIndex")
        Return station.Holes(ringIndex - 1)
    End Function

    ''' <summary>
    ''' The valid range is 0 to count − 1, so an empty list rejects every index.
    ''' </summary>
    Private Shared Sub RequireIndex(index As Integer, count As Integer, parameterName As String)
        If index < 0 OrElse index >= count Then
            Throw New ArgumentOutOfRangeException(parameterName)
        End If
    End Sub

    ''' <summary>
    ''' Deep copy that keeps nulls at every level (stations, outer ring, hole lists, single holes
    ''' and points) instead of rejecting them. Only Version, Position and point coordinates are
    ''' carried over.
    ''' </summary>
    Private Shared Function CloneDefinition(source As BridgeCustomBeamDefinition) As BridgeCustomBeamDefinition
        If source Is Nothing Then
            Throw New ArgumentNullException("source")
        End If

        Dim result As New BridgeCustomBeamDefinition() With {.Version = source.Version}
        If source.Stations Is Nothing Then
            Return result
        End If

        For Each station As BridgeCustomBeamStation In source.Stations
            If station Is Nothing Then
                result.Stations.Add(Nothing)
                Continue For
            End If

            Dim clonedStation As New BridgeCustomBeamStation() With {.Position = station.Position}
            If station.Outer IsNot Nothing Then
                clonedStation.Outer = station.Outer.Select(
                    Function(point) ClonePoint(point)).ToList()
            Else
                clonedStation.Outer = Nothing
            End If

            If station.Holes Is Nothing Then
                clonedStation.Holes = Nothing
            Else
                clonedStation.Holes = station.Holes.Select(
                    Function(hole)
                        If hole Is Nothing Then
                            Return Nothing
                        End If
                        Return hole.Select(
                            Function(point) ClonePoint(point)).ToList()
                    End Function).ToList()
            End If
            result.Stations.Add(clonedStation)
        Next
        Return result
    End Function

    Private Shared Function ClonePoint(source As BridgeCustomBeamPoint) As BridgeCustomBeamPoint
        If source Is Nothing Then
            Return Nothing
        End If
        Return New BridgeCustomBeamPoint(source.Y, source.Z)
    End Function

    Private Shared Function RectangleRing(width As Double,
        height As Double) As List(Of BridgeCustomBeamPoint)
        Dim halfWidth As Double = width / 2
        Return New List(Of BridgeCustomBeamPoint) From {
            New BridgeCustomBeamPoint(-halfWidth, 0),
            New BridgeCustomBeamPoint(halfWidth, 0),
            New BridgeCustomBeamPoint(halfWidth, height),
            New BridgeCustomBeamPoint(-halfWidth, height)}
    End Function

    ''' <summary>
    ''' Wraps the station in a temporary definition just to reuse CloneDefinition, so the returned
    ''' station owns fresh copies of the outer and hole lists.
    ''' </summary>
    Private Shared Function CreateStation(position As Double,
        outer As List(Of BridgeCustomBeamPoint),
        holes As List(Of List(Of BridgeCustomBeamPoint))) As BridgeCustomBeamStation
        Dim station As New BridgeCustomBeamStation() With {
            .Position = position,
            .Outer = outer,
            .Holes = holes}
        Dim definition As New BridgeCustomBeamDefinition()
        definition.Stations.Add(station)
        Return CloneDefinition(definition).Stations(0)
    End Function

    ''' <summary>
    ''' Rejects NaN, both infinities, zero and negative values.
    ''' </summary>
    Private Shared Sub RequirePositive(value As Double, parameterName As String)
        If Not IsFinite(value) OrElse value <= 0 Then
            Throw New ArgumentOutOfRangeException(
                parameterName, "Размер должен быть положительным конечным числом.")
        End If
    End Sub

    ''' <summary>
    ''' Requires thickness times each factor to stay below the matching dimension; for example,
    ''' factors 2 and 2 with width 1 need a thickness under 0.5.
    ''' </summary>
    Private Shared Sub RequireSectionThickness(width As Double, height As Double, thickness As Double,
                                                widthFactor As Double, heightFactor As Double)
        RequirePositive(thickness, "thickness")
        If thickness * widthFactor >= width OrElse thickness * heightFactor >= height Then
            Throw New ArgumentException(
                "Толщина стенки слишком велика для заданных размеров сечения.",
                "thickness")
        End If
    End Sub

    ''' <summary>
    ''' True for any value except NaN and positive or negative infinity.
    ''' </summary>
    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function
End Class
