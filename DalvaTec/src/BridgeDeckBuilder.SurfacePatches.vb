' Keeps a per-bridge record of surface patch handles and supports rebuilding a deck patch on a
' triangulated surface, with a way back if the rebuild fails. The bridge-to-handle map is a
' sub-dictionary of the model space's extension dictionary; GetPatchMap is the single way in, and
' only SetPatchRegistration asks it to create anything. The snapshot and restore helpers copy the
' surface's points, triangles and structure-line node indices so they can be put back later. The
' removal helpers drop a patch's triangles by handle, then remove the points nothing references
' any more and renumber every remaining index. DeckBuildData gathers new points and triangles with
' deduplicated indices, and TriangleSTRtreeIndex answers envelope queries over beam-top triangles.
Imports System.Collections.Concurrent
Imports Topomatic.Cad.Foundation
Imports Topomatic.Cad.Foundation.BasicGeometry
Imports Topomatic.Cad.Foundation.Extensions
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities
Imports Topomatic.Dwg.Strict
Imports Topomatic.Sfc

Partial Public NotInheritable Class BridgeDeckBuilder

    ''' <summary>
    ''' Returns True only when the map stores exactly this handle under bridgeId and no other key
    ''' holds the same handle, so a shared handle is never reported as owned. For example, with the
    ''' map {A:7, B:7}, asking about handle 7 for "A" returns False.
    ''' </summary>
    Private Shared Function IsPatchOwnedBy(drawing As Topomatic.Dwg.Drawing, patchHandle As Integer, bridgeId As String) As Boolean
        If patchHandle <= 0 OrElse String.IsNullOrWhiteSpace(bridgeId) Then
            Return False
        End If

        ' Passing create False means that checking ownership never adds a dictionary to the
        ' drawing.
        Dim patchMap As DwgDictionary = GetPatchMap(drawing, False)
        If patchMap Is Nothing OrElse patchMap.GetInteger(bridgeId, -1) <> patchHandle Then
            Return False
        End If

        ' Keys are compared ordinally, so ids that differ only in letter case count as different
        ' bridges that hold the handle.
        For Each key As String In patchMap.Keys
            If Not String.Equals(key, bridgeId, StringComparison.Ordinal) AndAlso patchMap.GetInteger(key, -1) = patchHandle Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Returns the patch sub-dictionary under the model space's extension dictionary. When create
    ''' is False it returns Nothing and does not create either level. When create is True it may
    ''' create both levels. A missing drawing, block table or model space gives Nothing even when
    ''' create is True.
    ''' </summary>
    Private Shared Function GetPatchMap(drawing As Topomatic.Dwg.Drawing, create As Boolean) As DwgDictionary
        If drawing Is Nothing OrElse drawing.Blocks Is Nothing OrElse drawing.Blocks.ModelSpace Is Nothing Then
            Return Nothing
        End If

        Dim modelSpace As DwgBlock = drawing.Blocks.ModelSpace
        If Not modelSpace.HasExtensionDictionary Then
            If Not create Then
                Return Nothing
            End If

            modelSpace.CreateExtensionDictionary()
        End If

        Dim extensionDictionary As DwgDictionary = modelSpace.GetExtensionDictionary()
        If extensionDictionary Is Nothing Then
            Return Nothing
        End If

        ' An existing entry is reused, so repeated calls with create True do not add a second
        ' dictionary.
        If extensionDictionary.ContainsKey(PatchMapDictionaryName) Then
            Return extensionDictionary.GetDictionary(PatchMapDictionaryName)
        End If

        If Not create Then
            Return Nothing
        End If

        Return extensionDictionary.AddDictionary(PatchMapDictionaryName)
    End Function

    ''' <summary>
    ''' Copies the map into an ordinal Dictionary so callers can work with it apart from the
    ''' drawing. A missing map gives an empty result, and -1 is the fallback value passed to
    ''' GetInteger for each key.
    ''' </summary>
    Private Shared Function GetPatchRegistrations(drawing As Topomatic.Dwg.Drawing) As Dictionary(Of String, Integer)
        Dim registrations As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        Dim patchMap As DwgDictionary = GetPatchMap(drawing, False)

        If patchMap Is Nothing Then
            Return registrations
        End If

        For Each key As String In patchMap.Keys
            registrations(key) = patchMap.GetInteger(key, -1)
        Next

        Return registrations
    End Function

    ''' <summary>
    ''' Returns True at the first active-space entity whose PROJECT_STRUCTURES xrecord reads as an
    ''' axisBridge element with this id and whose extension dictionary has an entry keyed by
    ''' BridgeDeckParametersStore.DictionaryName. It searches the active space, while the patch map
    ''' is kept on the model space.
    ''' </summary>
    Private Shared Function HasStoredDeckParameters(drawing As Topomatic.Dwg.Drawing, bridgeId As String) As Boolean
        If drawing Is Nothing OrElse drawing.ActiveSpace Is Nothing Then
            Return False
        End If

        For Each entity As DwgEntity In drawing.ActiveSpace.Entities
            ' A new element is created for each entity, so fields read from an earlier entity
            ' cannot match the current one.
            Dim element As New StructureElement()
            ' AndAlso short-circuits, so the extension dictionary is only opened for an
            ' axis-bridge entity with a matching id.
            If FuncXRecords.getXRecords(entity, element, StructureElement.tableXRecords.PROJECT_STRUCTURES) AndAlso element.Name = StructureElement.typeObject.axisBridge AndAlso String.Equals(element.IdStructure, bridgeId, StringComparison.Ordinal) AndAlso entity.HasExtensionDictionary Then
                Dim extensionDictionary As DwgDictionary = entity.GetExtensionDictionary()
                If extensionDictionary IsNot Nothing Then
                    For Each entry As KeyValuePair(Of String, Object) In extensionDictionary
                        If String.Equals(entry.Key, BridgeDeckParametersStore.DictionaryName, StringComparison.Ordinal) Then
                            Return True
                        End If
                    Next
                End If
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' -1 means there is no registration. A blank id or a missing map returns -1 without creating
    ''' anything in the drawing.
    ''' </summary>
    Private Shared Function GetRegisteredPatchHandle(drawing As Topomatic.Dwg.Drawing, bridgeId As String) As Integer
        If String.IsNullOrWhiteSpace(bridgeId) Then
            Return -1
        End If

        Dim patchMap As DwgDictionary = GetPatchMap(drawing, False)
        If patchMap Is Nothing Then
            Return -1
        End If

        Return patchMap.GetInteger(bridgeId, -1)
    End Function

    ''' <summary>
    ''' Overwrites any earlier handle for the id and creates the map if needed. Throws
    ''' InvalidOperationException when no map can be obtained, for example when the drawing has no
    ''' model space.
    ''' </summary>
    Private Shared Sub SetPatchRegistration(drawing As Topomatic.Dwg.Drawing, bridgeId As String, patchHandle As Integer)
        Dim patchMap As DwgDictionary = GetPatchMap(drawing, True)
        If patchMap Is Nothing Then
            Throw New InvalidOperationException("Не удалось создать карту участков мостового полотна.")
        End If

        patchMap.SetInteger(bridgeId, patchHandle)
    End Sub

    ''' <summary>
    ''' Does nothing when the map or the key is missing, so it can be called for a bridge that was
    ''' never registered.
    ''' </summary>
    Private Shared Sub RemovePatchRegistration(drawing As Topomatic.Dwg.Drawing, bridgeId As String)
        Dim patchMap As DwgDictionary = GetPatchMap(drawing, False)
        If patchMap IsNot Nothing AndAlso patchMap.ContainsKey(bridgeId) Then
            patchMap.Remove(bridgeId)
        End If
    End Sub

    ''' <summary>
    ''' Puts back a value read earlier with GetRegisteredPatchHandle. A positive handle is
    ''' registered again. Zero or -1 deletes the entry, so a bridge that had no registration ends
    ''' without one.
    ''' </summary>
    Private Shared Sub RestorePatchRegistration(drawing As Topomatic.Dwg.Drawing, bridgeId As String, patchHandle As Integer)
        If patchHandle > 0 Then
            SetPatchRegistration(drawing, bridgeId, patchHandle)
            Return
        End If

        RemovePatchRegistration(drawing, bridgeId)
    End Sub

    ''' <summary>
    ''' Builds the list in index order, so each list position equals that triangle's index in
    ''' surface.Triangles at the moment of the snapshot. RemoveTrianglesFromSnapshot depends on that
    ''' match.
    ''' </summary>
    Private Shared Function SnapshotTriangles(surface As Surface) As List(Of SurfaceTriangle)
        Dim triangles As New List(Of SurfaceTriangle)()
        For triangleIndex As Integer = 0 To surface.Triangles.Count - 1
            triangles.Add(surface.Triangles(triangleIndex))
        Next

        Return triangles
    End Function

    ''' <summary>
    ''' Points are taken in index order so that RestoreSurface can rebuild them with the same
    ''' indices.
    ''' </summary>
    Private Shared Function SnapshotPoints(surface As Surface) As List(Of SurfacePoint)
        Dim points As New List(Of SurfacePoint)()
        For pointIndex As Integer = 0 To surface.Points.Count - 1
            points.Add(surface.Points(pointIndex))
        Next

        Return points
    End Function

    ''' <summary>
    ''' Uses the snapshot to choose which triangles to remove and removes them from the live list by
    ''' the same index, so surface.Triangles must not have changed since the snapshot. Walking
    ''' backwards keeps the indices still to be visited valid. With snapshot patches [5,3,5] and
    ''' handle 5, it removes index 2 and then index 0. A non-positive handle removes nothing.
    ''' </summary>
    Private Shared Sub RemoveTrianglesFromSnapshot(surface As Surface, oldTriangles As List(Of SurfaceTriangle), patchHandle As Integer)
        If patchHandle <= 0 Then
            Return
        End If

        For triangleIndex As Integer = oldTriangles.Count - 1 To 0 Step -1
            If oldTriangles(triangleIndex).Patch = patchHandle Then
                surface.Triangles.RemoveAt(triangleIndex)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Collects every vertex index used by the patch's triangles, to serve as compaction
    ''' candidates. A non-positive handle gives an empty set.
    ''' </summary>
    Private Shared Function GetTrianglePointIndexes(triangles As IEnumerable(Of SurfaceTriangle), patchHandle As Integer) As HashSet(Of Integer)
        Dim pointIndexes As New HashSet(Of Integer)()
        If patchHandle <= 0 Then
            Return pointIndexes
        End If

        For Each triangle As SurfaceTriangle In triangles
            If triangle.Patch = patchHandle Then
                pointIndexes.Add(triangle.A)
                pointIndexes.Add(triangle.B)
                pointIndexes.Add(triangle.C)
            End If
        Next

        Return pointIndexes
    End Function

    ''' <summary>
    ''' Deletes candidate points that no remaining triangle or structure-line node uses, then
    ''' renumbers everything that points into surface.Points. It must run after the patch triangles
    ''' are removed, or no candidate will be unreferenced.
    ''' </summary>
    Private Shared Sub CompactUnreferencedPoints(surface As Surface, candidates As HashSet(Of Integer), newParameters As BridgeDeckParameters)
        If candidates Is Nothing OrElse candidates.Count = 0 Then
            Return
        End If

        ' Structure-line nodes count as references, so a point used only by a structure line is
        ' kept.
        Dim referencedIndexes As New HashSet(Of Integer)()
        For triangleIndex As Integer = 0 To surface.Triangles.Count - 1
            Dim triangle As SurfaceTriangle = surface.Triangles(triangleIndex)
            referencedIndexes.Add(triangle.A)
            referencedIndexes.Add(triangle.B)
            referencedIndexes.Add(triangle.C)
        Next

        For Each line As StructureLine In surface.StructureLines
            For nodeIndex As Integer = 0 To line.Count - 1
                referencedIndexes.Add(line(nodeIndex).Index)
            Next
        Next

        ' Candidates outside the current point range are dropped here, and the rest are sorted.
        Dim removedIndexes As List(Of Integer) = candidates.Where(Function(index) index >= 0 AndAlso index < surface.Points.Count AndAlso Not referencedIndexes.Contains(index)).OrderBy(Function(index) index).ToList()
        If removedIndexes.Count = 0 Then
            Return
        End If

        Dim removedSet As New HashSet(Of Integer)(removedIndexes)
        ' VB sizes the array to Count+1 slots. shifts(i) is the number of removed points below
        ' index i. With 5 points and {1,3} removed, shifts is [0,0,1,1,2,2], so index 2 becomes 1
        ' and index 4 becomes 2.
        Dim shifts(surface.Points.Count) As Integer
        Dim removedCount As Integer = 0
        For pointIndex As Integer = 0 To surface.Points.Count - 1
            shifts(pointIndex) = removedCount
            If removedSet.Contains(pointIndex) Then
                removedCount += 1
            End If
        Next
        ' The extra slot holds the total removed, so an index equal to the old point count can
        ' still be shifted.
        shifts(surface.Points.Count) = removedCount

        ' Triangles are remapped before the lists are cleared, while the old indices can still be
        ' looked up in shifts.
        Dim remappedTriangles As New List(Of SurfaceTriangle)()
        For triangleIndex As Integer = 0 To surface.Triangles.Count - 1
            Dim triangle As SurfaceTriangle = surface.Triangles(triangleIndex)
            triangle.A -= shifts(triangle.A)
            triangle.B -= shifts(triangle.B)
            triangle.C -= shifts(triangle.C)
            remappedTriangles.Add(triangle)
        Next

        Dim keptPoints As New List(Of SurfacePoint)(surface.Points.Count - removedIndexes.Count)
        For pointIndex As Integer = 0 To surface.Points.Count - 1
            If Not removedSet.Contains(pointIndex) Then
                keptPoints.Add(surface.Points(pointIndex))
            End If
        Next

        ' Triangles are cleared before points and added back after them, so the triangle list is
        ' empty while the point list is rebuilt.
        For triangleIndex As Integer = surface.Triangles.Count - 1 To 0 Step -1
            surface.Triangles.RemoveAt(triangleIndex)
        Next

        For pointIndex As Integer = surface.Points.Count - 1 To 0 Step -1
            surface.Points.RemoveAt(pointIndex)
        Next

        For Each point As SurfacePoint In keptPoints
            surface.Points.Add(point)
        Next

        For Each remappedTriangle As SurfaceTriangle In remappedTriangles
            surface.Triangles.Add(remappedTriangle)
        Next

        ' Each node is adjusted and written back through the line's indexer.
        For Each line As StructureLine In surface.StructureLines
            For nodeIndex As Integer = 0 To line.Count - 1
                Dim node As StructureLineNode = line(nodeIndex)
                node.Index -= shifts(node.Index)
                line(nodeIndex) = node
            Next
        Next

        ' SurfacePointStart is shifted with the same table, so it moves together with the points
        ' that follow it.
        If newParameters IsNot Nothing Then
            newParameters.SurfacePointStart -= shifts(newParameters.SurfacePointStart)
        End If
    End Sub

    ''' <summary>
    ''' Replaces the surface contents with snapshot lists, clearing triangles before points and
    ''' adding points before triangles. Structure lines are left alone; RestoreStructureLineNodes
    ''' puts back their indices.
    ''' </summary>
    Private Shared Sub RestoreSurface(surface As Surface, points As List(Of SurfacePoint), triangles As List(Of SurfaceTriangle))
        For triangleIndex As Integer = surface.Triangles.Count - 1 To 0 Step -1
            surface.Triangles.RemoveAt(triangleIndex)
        Next

        For pointIndex As Integer = surface.Points.Count - 1 To 0 Step -1
            surface.Points.RemoveAt(pointIndex)
        Next

        For Each point As SurfacePoint In points
            surface.Points.Add(point)
        Next

        For Each triangle As SurfaceTriangle In triangles
            surface.Triangles.Add(triangle)
        Next
    End Sub

    ''' <summary>
    ''' Stores one array per structure line, holding the node indices in line order.
    ''' </summary>
    Private Shared Function SnapshotStructureLineNodes(surface As Surface) As List(Of Integer())
        Dim snapshots As New List(Of Integer())()
        For Each line As StructureLine In surface.StructureLines
            Dim nodeIndexes(line.Count - 1) As Integer
            For nodeIndex As Integer = 0 To line.Count - 1
                nodeIndexes(nodeIndex) = line(nodeIndex).Index
            Next
            snapshots.Add(nodeIndexes)
        Next

        Return snapshots
    End Function

    ''' <summary>
    ''' Restores nothing if the number of lines has changed, and skips any single line whose node
    ''' count differs. Only the Index of each node is restored.
    ''' </summary>
    Private Shared Sub RestoreStructureLineNodes(surface As Surface, snapshots As List(Of Integer()))
        If snapshots Is Nothing OrElse surface.StructureLines.Count <> snapshots.Count Then
            Return
        End If

        For lineIndex As Integer = 0 To snapshots.Count - 1
            Dim line As StructureLine = surface.StructureLines(lineIndex)
            If line.Count = snapshots(lineIndex).Length Then
                For nodeIndex As Integer = 0 To line.Count - 1
                    Dim node As StructureLineNode = line(nodeIndex)
                    node.Index = snapshots(lineIndex)(nodeIndex)
                    line(nodeIndex) = node
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Makes triangles, ribs and contour lines visible and enabled, with contours every 0.1 in
    ''' elevation.
    ''' </summary>
    Private Shared Sub ConfigureSurfaceStyle(surface As Surface)
        Dim triangleStyle As Topomatic.Sfc.Style.TrianglesStyle = surface.Style.TrianglesStyle
        triangleStyle.TrianglesVisible = True
        triangleStyle.TrianglesEnable = True
        triangleStyle.RibsVisible = True
        triangleStyle.RibsEnable = True
        triangleStyle.Transparency = 128

        Dim horizontalStyle As Topomatic.Sfc.Style.HorizontalsStyle = surface.Style.HorizontalsStyle
        horizontalStyle.Visible = True
        horizontalStyle.Enable = True
        horizontalStyle.ThickVisible = True
        horizontalStyle.ThinVisible = True
        horizontalStyle.Step = 0.1
        horizontalStyle.ThickDivider = 5
    End Sub

    ''' <summary>
    ''' Hides point markers and their elevation labels.
    ''' </summary>
    Private Shared Sub DisableSurfacePointAnnotations(surface As Surface)
        surface.Style.PointsStyle.Visible = False
        surface.Style.PointsStyle.ElevationVisible = False
    End Sub

    ''' <summary>
    ''' Rejects NaN as well as both infinities.
    ''' </summary>
    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    ''' <summary>
    ''' Divides by GeometryTolerance and rounds half away from zero to a Long, so coordinates that
    ''' fall in the same tolerance step give equal keys. For example, a value of 2.5 times the
    ''' tolerance becomes 3.
    ''' </summary>
    Private Shared Function QuantizeCoordinate(value As Double) As Long
        Dim scaled As Double = value / GeometryTolerance
        ' The range check stops CLng from overflowing on huge or non-finite values and reports it
        ' as InvalidOperationException instead.
        If Not IsFinite(scaled) OrElse scaled < -9.223372036854776E+18 OrElse scaled > 9.223372036854776E+18 Then
            Throw New InvalidOperationException("Координаты слоя находятся вне допустимого диапазона.")
        End If

        Return CLng(Math.Round(scaled, MidpointRounding.AwayFromZero))
    End Function

    ''' <summary>
    ''' Pairs a beam-top triangle with its polygon, so each query result carries both the source
    ''' triangle and its geometry.
    ''' </summary>
    Private NotInheritable Class IndexedTriangle

        Public ReadOnly Triangle As BeamTopTriangle

        Public ReadOnly Polygon As NetTopologySuite.Geometries.Polygon

        Public Sub New(triangle As BeamTopTriangle, polygon As NetTopologySuite.Geometries.Polygon)
            Me.Triangle = triangle
            Me.Polygon = polygon
        End Sub

    End Class

    ''' <summary>
    ''' Fills the STRtree in the constructor and calls Build once after all inserts, because an NTS
    ''' STRtree accepts no inserts after it is built. The overall envelope lets a query that misses
    ''' every triangle return at once.
    ''' </summary>
    Private NotInheritable Class TriangleSTRtreeIndex

        Private ReadOnly _index As New NetTopologySuite.Index.Strtree.STRtree(Of IndexedTriangle)
        Private ReadOnly _overallEnvelope As New NetTopologySuite.Geometries.Envelope()

        Public Sub New(triangles As IEnumerable(Of BeamTopTriangle), factory As NetTopologySuite.Geometries.GeometryFactory)
            For Each triangle In triangles
                Dim polygon As NetTopologySuite.Geometries.Polygon = CreateTrianglePolygon(factory, triangle)
                Dim item = New IndexedTriangle(triangle, polygon)
                _index.Insert(polygon.EnvelopeInternal, item)
                _overallEnvelope.ExpandToInclude(polygon.EnvelopeInternal)
            Next

            _index.Build()
        End Sub

        Public ReadOnly Property OverallEnvelope As NetTopologySuite.Geometries.Envelope
            Get
                Return _overallEnvelope
            End Get
        End Property

        ''' <summary>
        ''' Returns the triangles whose envelopes intersect the query envelope, which are candidates
        ''' only and still need an exact geometric test. An index built from no triangles keeps a
        ''' null overall envelope, which intersects nothing, so it returns an empty list.
        ''' </summary>
        Public Function Query(envelope As NetTopologySuite.Geometries.Envelope) As IList(Of IndexedTriangle)
            If Not _overallEnvelope.Intersects(envelope) Then
                Return New List(Of IndexedTriangle)()
            End If

            Return _index.Query(envelope)
        End Function

    End Class

    ''' <summary>
    ''' Holds plan display settings that are all set once in the constructor and cannot change
    ''' afterwards.
    ''' </summary>
    Private NotInheritable Class PlanAppearanceProfile

        Public ReadOnly Property LayerName As String

        Public ReadOnly Property CadColorValue As Integer

        Public ReadOnly Property LinetypeScale As Double

        Public ReadOnly Property Lineweight As Integer

        Public Sub New(layerName As String, cadColorValue As Integer, linetypeScale As Double, lineweight As Integer)
            Me.LayerName = layerName
            Me.CadColorValue = cadColorValue
            Me.LinetypeScale = linetypeScale
            Me.Lineweight = lineweight
        End Sub

    End Class

    ''' <summary>
    ''' Collects a patch's points and triangles before they are written to a surface. Both lookup
    ''' dictionaries map keys to positions in the shared SurfacePoints list, so triangle indices
    ''' refer to that list.
    ''' </summary>
    Private NotInheritable Class DeckBuildData
        Private ReadOnly pointIndexes As New Dictionary(Of SurfacePointKey, Integer)
        Private ReadOnly clippedPointIndexes As New Dictionary(Of ClippedSurfacePointKey, Integer)

        Public Sub New(bridgeId As String)
        End Sub

        Public Property PatchHandle As Integer
        Public ReadOnly SurfacePoints As New List(Of Vector3D)
        Public ReadOnly SurfaceTriangles As New List(Of SurfaceTriangle)
        Public ReadOnly PlanEntities As New List(Of StagedEntity)
        Public ReadOnly LayerEntities As New List(Of StagedEntity)

        Public Sub AddSurfaceStrip(innerPoints As List(Of Vector3D), outerPoints As List(Of Vector3D))
            AddSurfaceGrid(CreateTwoColumnGrid(innerPoints, outerPoints))
        End Sub

        ''' <summary>
        ''' Requires at least two rows, at least two columns and equal row lengths; otherwise it
        ''' adds nothing. Each cell is split along its v00–v11 diagonal, so a 3×2 grid gives up to 4
        ''' triangles over 6 points.
        ''' </summary>
        Public Sub AddSurfaceGrid(grid As List(Of List(Of Vector3D)))
            If grid Is Nothing OrElse grid.Count < 2 OrElse grid(0).Count < 2 OrElse grid.Any(Function(row) row Is Nothing OrElse row.Count <> grid(0).Count) Then
                Return
            End If

            For rowIndex As Integer = 0 To grid.Count - 2
                For columnIndex As Integer = 0 To grid(0).Count - 2
                    Dim v00 As Integer = AddPoint(grid(rowIndex)(columnIndex))
                    Dim v01 As Integer = AddPoint(grid(rowIndex)(columnIndex + 1))
                    Dim v11 As Integer = AddPoint(grid(rowIndex + 1)(columnIndex + 1))
                    Dim v10 As Integer = AddPoint(grid(rowIndex + 1)(columnIndex))
                    AddSurfaceTriangle(v00, v01, v11)
                    AddSurfaceTriangle(v11, v10, v00)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Points are deduplicated through ClippedSurfacePointKey, and each triangle passes through
        ''' the fixed 1e-12 area check.
        ''' </summary>
        Public Sub AddSurfaceTriangles(triangles As IEnumerable(Of BeamTopTriangle))
            If triangles Is Nothing Then
                Return
            End If

            For Each triangle In triangles
                Dim indexA As Integer = AddClippedPoint(triangle.A)
                Dim indexB As Integer = AddClippedPoint(triangle.B)
                Dim indexC As Integer = AddClippedPoint(triangle.C)
                AddClippedSurfaceTriangle(indexA, indexB, indexC)
            Next
        End Sub

        ''' <summary>
        ''' doubledArea is the plan (XY) cross product, twice the signed area. Near-zero triangles
        ''' are dropped, and clockwise ones have two vertices swapped so every stored triangle is
        ''' counter-clockwise. For (0,0),(0,1),(1,0) the value is -1, so B and C are swapped.
        ''' </summary>
        Private Sub AddClippedSurfaceTriangle(first As Integer, second As Integer, third As Integer)
            Dim p0 As Vector3D = SurfacePoints(first)
            Dim p1 As Vector3D = SurfacePoints(second)
            Dim p2 As Vector3D = SurfacePoints(third)
            Dim doubledArea As Double = (p1.X - p0.X) * (p2.Y - p0.Y) - (p1.Y - p0.Y) * (p2.X - p0.X)

            If Math.Abs(doubledArea) <= 0.000000000001 Then
                Return
            End If

            If doubledArea < 0 Then
                Dim swap As Integer = second
                second = third
                third = swap
            End If

            SurfaceTriangles.Add(New SurfaceTriangle() With {.A = first, .B = second, .C = third, .Flags = TriangleFlags.None})
        End Sub

        ''' <summary>
        ''' Same as AddClippedSurfaceTriangle, except that the doubled area is compared against
        ''' GeometryTolerance.
        ''' </summary>
        Private Sub AddSurfaceTriangle(first As Integer, second As Integer, third As Integer)
            Dim p0 As Vector3D = SurfacePoints(first)
            Dim p1 As Vector3D = SurfacePoints(second)
            Dim p2 As Vector3D = SurfacePoints(third)
            Dim doubledArea As Double = (p1.X - p0.X) * (p2.Y - p0.Y) - (p1.Y - p0.Y) * (p2.X - p0.X)

            If Math.Abs(doubledArea) <= BridgeDeckBuilder.GeometryTolerance Then
                Return
            End If

            If doubledArea < 0 Then
                Dim swap As Integer = second
                second = third
                third = swap
            End If

            SurfaceTriangles.Add(New SurfaceTriangle() With {.A = first, .B = second, .C = third, .Flags = TriangleFlags.None})
        End Sub

        ''' <summary>
        ''' Returns the existing index when a point with an equal key was added before, so
        ''' neighbouring grid cells share corner points. The coordinates kept are those of the first
        ''' point added with that key.
        ''' </summary>
        Private Function AddPoint(point As Vector3D) As Integer
            Dim key As New SurfacePointKey(point)
            Dim pointIndex As Integer

            If pointIndexes.TryGetValue(key, pointIndex) Then
                Return pointIndex
            End If

            SurfacePoints.Add(point)
            pointIndex = SurfacePoints.Count - 1
            pointIndexes.Add(key, pointIndex)
            Return pointIndex
        End Function

        ''' <summary>
        ''' This lookup is separate from AddPoint's, so equal points added through the two paths get
        ''' different indices.
        ''' </summary>
        Private Function AddClippedPoint(point As Vector3D) As Integer
            Dim key As New ClippedSurfacePointKey(point)
            Dim pointIndex As Integer

            If clippedPointIndexes.TryGetValue(key, pointIndex) Then
                Return pointIndex
            End If

            SurfacePoints.Add(point)
            pointIndex = SurfacePoints.Count - 1
            clippedPointIndexes.Add(key, pointIndex)
            Return pointIndex
        End Function

    End Class

    ''' <summary>
    ''' Key made from the three quantized coordinates; two keys are equal exactly when all three
    ''' Long values match.
    ''' </summary>
    Private Structure ClippedSurfacePointKey
        Implements IEquatable(Of ClippedSurfacePointKey)

        Private ReadOnly x As Long
        Private ReadOnly y As Long
        Private ReadOnly z As Long

        Public Sub New(point As Vector3D)
            x = QuantizeCoordinate(point.X)
            y = QuantizeCoordinate(point.Y)
            z = QuantizeCoordinate(point.Z)
        End Sub

        Public Overloads Function Equals(other As ClippedSurfacePointKey) As Boolean Implements IEquatable(Of ClippedSurfacePointKey).Equals
            Return x = other.x AndAlso y = other.y AndAlso z = other.z
        End Function

        Public Overrides Function Equals(value As Object) As Boolean
            Return TypeOf value Is ClippedSurfacePointKey AndAlso Equals(DirectCast(value, ClippedSurfacePointKey))
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' The three hashes are combined with XOR. Equality alone decides matches, so colliding
            ' hashes only slow the lookup.
            Return x.GetHashCode() Xor y.GetHashCode() Xor z.GetHashCode()
        End Function

    End Structure

    Partial Private Structure SurfacePointKey
        Implements IEquatable(Of SurfacePointKey)

        ''' <summary>
        ''' Same three-Long layout as ClippedSurfacePointKey; AddPoint uses this type as its
        ''' dictionary key.
        ''' </summary>
        Private ReadOnly x As Long
        Private ReadOnly y As Long
        Private ReadOnly z As Long

    End Structure
End Class
