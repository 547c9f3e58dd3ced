' Turns support triangle meshes into 2D drawing outlines, either as a projected front view or as
' contours cut at a section plane. Triangles arrive as nine-value coordinate arrays. Before
' slicing, RemoveProvenInternalInterfaces indexes them by exact vertex bits, finds pairs of
' identical triangles with opposite normals, groups coplanar neighbouring pairs into patches, and
' drops a patch only when every boundary edge has other material on both sides of it. The nested
' key structures make vertex, edge and triangle matching exact and independent of vertex order.
' Size and work caps make the filter fall back to the unmodified triangles instead of filtering
' part of them.
Option Strict On
Option Explicit On

Friend NotInheritable Class SupportDrawingGeometry
    ''' <summary>
    ''' Holds the coordinates together with their exact key, computed once at construction, so
    ''' matching later compares bits rather than distances within a tolerance.
    ''' </summary>
    Private Structure Point3
        Friend ReadOnly X As Double
        Friend ReadOnly Y As Double
        Friend ReadOnly Z As Double
        Friend ReadOnly Key As ExactPointKey

        Friend Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
            Key = New ExactPointKey(x, y, z)
        End Sub
    End Structure

    ''' <summary>
    ''' One parsed input triangle; SourceIndex is its position in the caller's list and is what the
    ''' removal set records, so the filter can drop it from the original list.
    ''' </summary>
    Private NotInheritable Class TriangleData
        Friend ReadOnly SourceIndex As Integer
        Friend ReadOnly Points() As Point3
        Friend ReadOnly Key As ExactTriangleKey
        Friend ReadOnly Edges() As ExactEdgeKey
        Friend ReadOnly IsNonDegenerate As Boolean
        Friend ReadOnly NormalX As Double
        Friend ReadOnly NormalY As Double
        Friend ReadOnly NormalZ As Double

        Friend Sub New(sourceIndex As Integer, first As Point3, second As Point3, third As Point3)
            Me.SourceIndex = sourceIndex
            Me.Points = New Point3() {first, second, third}
            Me.Key = New ExactTriangleKey(first.Key, second.Key, third.Key)
            Me.Edges = New ExactEdgeKey() {
                New ExactEdgeKey(first.Key, second.Key),
                New ExactEdgeKey(second.Key, third.Key),
                New ExactEdgeKey(third.Key, first.Key)}

            ' The unit normal comes from the cross product of the two edges leaving the first
            ' vertex; e.g. (0,0,0), (1,0,0), (0,1,0) gives u=(1,0,0), v=(0,1,0), cross (0,0,1),
            ' length 1, normal (0,0,1). Reversing the winding flips the normal's sign.
            Dim ux As Double = second.X - first.X
            Dim uy As Double = second.Y - first.Y
            Dim uz As Double = second.Z - first.Z
            Dim vx As Double = third.X - first.X
            Dim vy As Double = third.Y - first.Y
            Dim vz As Double = third.Z - first.Z
            Dim cx As Double = uy * vz - uz * vy
            Dim cy As Double = uz * vx - ux * vz
            Dim cz As Double = ux * vy - uy * vx
            Dim length As Double = Math.Sqrt(cx * cx + cy * cy + cz * cz)
            ' Collinear or repeated vertices give length zero; such triangles leave the normal at
            ' zero and are kept out of candidate pairs and side tests.
            Me.IsNonDegenerate = length > 0.0# AndAlso Not Double.IsNaN(length) AndAlso Not Double.IsInfinity(length)
            If Me.IsNonDegenerate Then
                Me.NormalX = cx / length
                Me.NormalY = cy / length
                Me.NormalZ = cz / length
            End If
        End Sub

        ''' <summary>
        ''' Returns the first vertex that matches neither edge end exactly; a triangle with repeated
        ''' vertices may have none, and the caller then skips it.
        ''' </summary>
        Friend Function TryGetThirdPoint(edge As ExactEdgeKey, ByRef third As Point3) As Boolean
            For Each point As Point3 In Me.Points
                If Not point.Key.Equals(edge.First) AndAlso Not point.Key.Equals(edge.Second) Then
                    third = point
                    Return True
                End If
            Next

            Return False
        End Function
    End Class

    Private Sub New()
    End Sub

    ''' <summary>
    ''' ContourTolerance joins slice segments and detects a repeated closing point;
    ''' InterfaceTolerance is the plane-distance band used for coplanarity and for deciding which
    ''' side a vertex lies on.
    ''' </summary>
    Private Const ContourTolerance As Double = 0.000001
    Private Const InterfaceTolerance As Double = 0.00000001
    ''' <summary>
    ''' These are work caps for the interface filter: exceeding any of them returns the input
    ''' unchanged rather than a partly filtered list.
    ''' </summary>
    Private Const MaximumInterfaceTriangles As Integer = 500000
    Private Const MaximumInterfaceEdges As Integer = 1000000
    Private Const MaximumInterfaceNeighborInspections As Long = 5000000

    ''' <summary>
    ''' Hands the triangles to BridgeDrawingGeometry.ProjectLongitudinalContours with fixed
    ''' parameters; ProjectSection reads each returned array as a flat run of x, y pairs.
    ''' </summary>
    Friend Shared Function ProjectFront(triangles As IEnumerable(Of Double())) As List(Of Double())
        If triangles Is Nothing Then Throw New ArgumentNullException(NameOf(triangles))
        Return BridgeDrawingGeometry.ProjectLongitudinalContours(
            {0.0, 0.0, 1.0, 0.0}, triangles, 0.0)
    End Function

    Friend Shared Function Slice(triangles As IEnumerable(Of Double()),
                                 sectionYMetres As Double) As List(Of BridgeSectionContour)
        If triangles Is Nothing Then Throw New ArgumentNullException(NameOf(triangles))
        ' Copied into a list so the filter can index triangles by position and the caller's
        ' sequence is enumerated only once.
        Dim sourceTriangles As New List(Of Double())
        For Each triangle In triangles
            sourceTriangles.Add(triangle)
        Next

        Dim frame As New BridgeSectionFrame(0.0, sectionYMetres, 0.0, -1.0, 0.0)
        Dim segments = BridgeSectionGeometry.SliceTriangles(
            RemoveProvenInternalInterfaces(sourceTriangles), frame, "support")
        Return BridgeSectionGeometry.BuildContours(segments, ContourTolerance)
    End Function

    Private Shared Function RemoveProvenInternalInterfaces(sourceTriangles As List(Of Double())) _
                                                          As IEnumerable(Of Double())
        ' An empty list has nothing to filter and an oversized one skips the work entirely; either
        ' way the same list object is returned.
        If sourceTriangles.Count = 0 OrElse sourceTriangles.Count > MaximumInterfaceTriangles Then
            Return sourceTriangles
        End If

        ' triangleCopies groups triangles with the same three exact vertices in any order;
        ' edgeTriangles lists every triangle touching each undirected edge and is later used to
        ' look for material beside a patch.
        Dim triangleCopies As New Dictionary(Of ExactTriangleKey, List(Of TriangleData))
        Dim edgeTriangles As New Dictionary(Of ExactEdgeKey, List(Of TriangleData))
        Dim edgeReferenceCount As Long = 0
        Dim neighborInspectionCount As Long = 0
        For index As Integer = 0 To sourceTriangles.Count - 1
            Dim triangle As TriangleData = Nothing
            ' Null, short or non-finite arrays are left out of the indexes but never enter the
            ' removal set, so they pass through to the output.
            If Not TryCreateTriangle(sourceTriangles(index), index, triangle) Then Continue For
            Dim sameTriangle As List(Of TriangleData) = Nothing
            If Not triangleCopies.TryGetValue(triangle.Key, sameTriangle) Then
                sameTriangle = New List(Of TriangleData)
                triangleCopies.Add(triangle.Key, sameTriangle)
            End If
            sameTriangle.Add(triangle)
            For Each edge In triangle.Edges
                Dim triangles As List(Of TriangleData) = Nothing
                If Not edgeTriangles.TryGetValue(edge, triangles) Then
                    ' Both the number of distinct edges and the total edge references (three per
                    ' triangle) are capped by MaximumInterfaceEdges.
                    If edgeTriangles.Count >= MaximumInterfaceEdges Then Return sourceTriangles
                    triangles = New List(Of TriangleData)
                    edgeTriangles.Add(edge, triangles)
                End If
                If edgeReferenceCount >= MaximumInterfaceEdges Then
                    Return sourceTriangles
                End If
                triangles.Add(triangle)
                edgeReferenceCount += 1
            Next
        Next

        Dim candidates As New List(Of InterfaceCandidate)
        Dim candidatesByEdge As New Dictionary(Of ExactEdgeKey, List(Of Integer))
        For Each duplicate In triangleCopies
            ' Only exact pairs are candidates; a single triangle, or three or more copies, is left
            ' alone.
            If duplicate.Value.Count <> 2 Then Continue For
            Dim first = duplicate.Value(0)
            Dim second = duplicate.Value(1)
            If Not first.IsNonDegenerate OrElse Not second.IsNonDegenerate Then Continue For
            ' The copies must face opposite ways; e.g. normals (0,0,1) and (0,0,-1) give -1 and
            ' pass, while identical windings give 1 and are skipped.
            If NormalDot(first, second) >= 0.0 Then Continue For

            Dim candidateIndex As Integer = candidates.Count
            candidates.Add(New InterfaceCandidate(duplicate.Key, first, second))
            ' Indexed by the edges of First only; Second has the same three vertices, so its edges
            ' are identical.
            For Each edge In first.Edges
                Dim edgeCandidates As List(Of Integer) = Nothing
                If Not candidatesByEdge.TryGetValue(edge, edgeCandidates) Then
                    edgeCandidates = New List(Of Integer)
                    candidatesByEdge.Add(edge, edgeCandidates)
                End If
                edgeCandidates.Add(candidateIndex)
            Next
        Next

        If candidates.Count = 0 Then Return sourceTriangles
        Dim removedTriangles As New HashSet(Of Integer)
        Dim visited(candidates.Count - 1) As Boolean
        Dim inspectionBudgetExceededDuringComponent As Boolean
        ' Groups candidates into patches: neighbours sharing an edge are gathered breadth-first,
        ' and each finished patch is tested; if it is proven internal, both copies of every member
        ' are marked for removal.
        For index As Integer = 0 To candidates.Count - 1
            If visited(index) Then Continue For

            Dim component As New List(Of Integer)
            Dim stack As New Queue(Of Integer)
            visited(index) = True
            stack.Enqueue(index)
            While stack.Count > 0
                Dim currentIndex = stack.Dequeue()
                component.Add(currentIndex)
                For Each edge In candidates(currentIndex).First.Edges
                    ' Every edge of a candidate's First was registered in candidatesByEdge above,
                    ' so this lookup always finds a list, and that list includes the current
                    ' candidate itself.
                    For Each neighborIndex In candidatesByEdge(edge)
                        If neighborInspectionCount >= MaximumInterfaceNeighborInspections Then
                            Return sourceTriangles
                        End If
                        neighborInspectionCount += 1
                        ' Coplanarity is checked against the patch's seed candidate (index), not
                        ' the one it was reached from, so the whole patch lies in one plane within
                        ' the tolerances.
                        If Not visited(neighborIndex) AndAlso AreCoplanar(candidates(index).First,
                                                                          candidates(neighborIndex).First) Then
                            visited(neighborIndex) = True
                            stack.Enqueue(neighborIndex)
                        End If
                    Next
                Next
            End While

            If ComponentIsProvenInternal(component, candidates, edgeTriangles,
                                         neighborInspectionCount, inspectionBudgetExceededDuringComponent) Then
                For Each candidateIndex In component
                    removedTriangles.Add(candidates(candidateIndex).First.SourceIndex)
                    removedTriangles.Add(candidates(candidateIndex).Second.SourceIndex)
                Next
            End If
            ' A budget breach inside the boundary test abandons all removals, including patches
            ' already accepted, and returns the input unchanged.
            If inspectionBudgetExceededDuringComponent Then
                Return sourceTriangles
            End If
        Next

        If removedTriangles.Count = 0 Then Return sourceTriangles
        ' Sized to the exact result count, since each removed entry is a distinct valid index;
        ' kept triangles stay in their original order.
        Dim filteredTriangles As New List(Of Double())(sourceTriangles.Count - removedTriangles.Count)
        For index As Integer = 0 To sourceTriangles.Count - 1
            If Not removedTriangles.Contains(index) Then filteredTriangles.Add(sourceTriangles(index))
        Next
        Return filteredTriangles
    End Function

    ''' <summary>
    ''' A patch is proven internal when no edge is used by more than two of its triangles, it has at
    ''' least one boundary edge, and every boundary edge has non-patch material on both sides of the
    ''' patch plane. Edges are counted over First only, so each pair counts once.
    ''' </summary>
    Private Shared Function ComponentIsProvenInternal(component As IEnumerable(Of Integer),
                                                      candidates As IReadOnlyList(Of InterfaceCandidate),
                                                      edgeTriangles As IDictionary(Of ExactEdgeKey,
                                                                                     List(Of TriangleData)),
                                                      ByRef neighborInspectionCount As Long,
                                                      ByRef inspectionBudgetExceeded As Boolean) _
                                                     As Boolean
        Dim mergedTriangles As New HashSet(Of ExactTriangleKey)
        Dim mergedEdgeCounts As New Dictionary(Of ExactEdgeKey, Integer)
        Dim firstTrianglePlane As TriangleData = Nothing
        For Each candidateIndex In component
            Dim candidate = candidates(candidateIndex)
            If firstTrianglePlane Is Nothing Then firstTrianglePlane = candidate.First
            mergedTriangles.Add(candidate.Key)
            For Each edge In candidate.First.Edges
                Dim edgeCount As Integer = 0
                mergedEdgeCounts.TryGetValue(edge, edgeCount)
                edgeCount += 1
                ' A third use of one edge rejects the patch at once.
                If edgeCount > 2 Then Return False
                mergedEdgeCounts(edge) = edgeCount
            Next
        Next

        Dim boundaryEdgeCount As Integer = 0
        ' An edge used once lies on the patch boundary; edges used twice are interior and need no
        ' test.
        For Each edge In mergedEdgeCounts
            If edge.Value <> 1 Then Continue For
            boundaryEdgeCount += 1
            ' edgeTriangles always has this edge, because it came from an indexed triangle; the
            ' first candidate's plane stands for the whole patch.
            If Not EdgeHasMaterialOnBothSides(edge.Key, firstTrianglePlane, mergedTriangles,
                                              edgeTriangles(edge.Key), neighborInspectionCount,
                                              inspectionBudgetExceeded) Then
                Return False
            End If
        Next

        ' A patch with no boundary edge, such as a closed shell, is never removed.
        Return boundaryEdgeCount > 0
    End Function

    ''' <summary>
    ''' Looks at each triangle on the edge outside the patch and returns True once one has its
    ''' opposite vertex above the plane by more than InterfaceTolerance and another has it below by
    ''' more than that; each triangle looked at spends one unit of the shared inspection budget.
    ''' </summary>
    Private Shared Function EdgeHasMaterialOnBothSides(edge As ExactEdgeKey,
                                                       plane As TriangleData,
                                                       componentKeys As ISet(Of ExactTriangleKey),
                                                       adjacentTriangles As IEnumerable(Of TriangleData),
                                                       ByRef neighborInspectionCount As Long,
                                                       ByRef inspectionBudgetExceeded As Boolean) _
                                                      As Boolean
        Dim hasPositive As Boolean = False
        Dim hasNegative As Boolean = False
        For Each triangle In adjacentTriangles
            If neighborInspectionCount >= MaximumInterfaceNeighborInspections Then
                inspectionBudgetExceeded = True
                Return False
            End If
            neighborInspectionCount += 1
            ' Both copies of each patch triangle share its key, so this skips the patch itself;
            ' degenerate neighbours give no side.
            If componentKeys.Contains(triangle.Key) OrElse Not triangle.IsNonDegenerate Then Continue For
            Dim third As Point3 = Nothing
            If Not triangle.TryGetThirdPoint(edge, third) Then Continue For
            Dim distance As Double = SignedDistance(plane, third)
            ' Vertices within the band count for neither side, so a neighbour lying in the plane
            ' never proves material.
            If distance > InterfaceTolerance Then
                hasPositive = True
            ElseIf distance < -InterfaceTolerance Then
                hasNegative = True
            End If
            If hasPositive AndAlso hasNegative Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Normals must be parallel or opposite (absolute dot at least 0.99999999), and every vertex of
    ''' second must lie within InterfaceTolerance of first's plane.
    ''' </summary>
    Private Shared Function AreCoplanar(first As TriangleData, second As TriangleData) As Boolean
        If Math.Abs(NormalDot(first, second)) < 0.99999999 Then Return False
        For Each point As Point3 In second.Points
            If Math.Abs(SignedDistance(first, point)) > InterfaceTolerance Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Gives the distance from the plane through the first vertex, a true distance because the
    ''' normal has unit length; e.g. normal (0,0,1) with origin (0,0,0) gives 2 for point (3,4,2).
    ''' </summary>
    Private Shared Function SignedDistance(plane As TriangleData, point As Point3) As Double
        Dim origin = plane.Points(0)
        Return plane.NormalX * (point.X - origin.X) +
               plane.NormalY * (point.Y - origin.Y) +
               plane.NormalZ * (point.Z - origin.Z)
    End Function

    Private Shared Function NormalDot(first As TriangleData, second As TriangleData) As Double
        Return first.NormalX * second.NormalX +
               first.NormalY * second.NormalY +
               first.NormalZ * second.NormalZ
    End Function

    ''' <summary>
    ''' Accepts arrays of at least nine finite values, reading them as three x, y, z vertices; extra
    ''' values are ignored.
    ''' </summary>
    Private Shared Function TryCreateTriangle(coordinates As Double(), sourceIndex As Integer,
                                              ByRef result As TriangleData) As Boolean
        If coordinates Is Nothing OrElse coordinates.Length < 9 Then Return False
        For index As Integer = 0 To 8
            If Double.IsNaN(coordinates(index)) OrElse Double.IsInfinity(coordinates(index)) Then Return False
        Next
        result = New TriangleData(
            sourceIndex,
            New Point3(coordinates(0), coordinates(1), coordinates(2)),
            New Point3(coordinates(3), coordinates(4), coordinates(5)),
            New Point3(coordinates(6), coordinates(7), coordinates(8)))
        Return True
    End Function

    ''' <summary>
    ''' Returns nothing when the support is excluded, the sliced contours when cutting is allowed,
    ''' and otherwise the projected outlines as 2D point lists.
    ''' </summary>
    Friend Shared Function ProjectSection(localTriangles As IEnumerable(Of Double()),
                                          sectionYMetres As Double,
                                          includeInSection As Boolean,
                                          allowCut As Boolean) As List(Of BridgeSectionContour)
        If localTriangles Is Nothing Then Throw New ArgumentNullException(NameOf(localTriangles))
        If Not includeInSection Then Return New List(Of BridgeSectionContour)
        If allowCut Then Return Slice(localTriangles, sectionYMetres)

        Dim contours As New List(Of BridgeSectionContour)
        For Each projected In ProjectFront(localTriangles)
            Dim points As New List(Of Double())
            ' Steps through x, y pairs; with an odd length the lone last value is not read.
            For index As Integer = 0 To projected.Length - 2 Step 2
                ' Drops the last pair when it repeats the first within ContourTolerance; e.g.
                ' {0,0, 1,0, 1,1, 0,0} keeps three points: (0,0), (1,0) and (1,1).
                If index = projected.Length - 2 AndAlso points.Count > 0 AndAlso
                   Math.Abs(points(0)(0) - projected(index)) <= ContourTolerance AndAlso
                   Math.Abs(points(0)(1) - projected(index + 1)) <= ContourTolerance Then Continue For
                points.Add({projected(index), projected(index + 1)})
            Next
            If points.Count >= 3 Then
                contours.Add(New BridgeSectionContour(points, True, "support-projection"))
            End If
        Next
        Return contours
    End Function

    ''' <summary>
    ''' Gives exact vertex identity from the raw bits of each coordinate, so only coordinates with
    ''' identical values match and no tolerance is applied.
    ''' </summary>
    Private Structure ExactPointKey
        Implements IComparable(Of ExactPointKey), IEquatable(Of ExactPointKey)

        Private ReadOnly XBits As Long
        Private ReadOnly YBits As Long
        Private ReadOnly ZBits As Long

        Friend Sub New(x As Double, y As Double, z As Double)
            XBits = CanonicalBits(x)
            YBits = CanonicalBits(y)
            ZBits = CanonicalBits(z)
        End Sub

        ''' <summary>
        ''' Orders by raw bit patterns: a consistent total order, though not numeric order for
        ''' negative values, which is all the edge and triangle keys need to put vertices in a
        ''' canonical order.
        ''' </summary>
        Public Function CompareTo(other As ExactPointKey) As Integer Implements IComparable(Of ExactPointKey).CompareTo
            Dim result As Integer = XBits.CompareTo(other.XBits)
            If result <> 0 Then Return result
            result = YBits.CompareTo(other.YBits)
            If result <> 0 Then Return result
            Return ZBits.CompareTo(other.ZBits)
        End Function

        Public Overloads Function Equals(other As ExactPointKey) As Boolean _
                                         Implements IEquatable(Of ExactPointKey).Equals
            Return XBits = other.XBits AndAlso YBits = other.YBits AndAlso ZBits = other.ZBits
        End Function

        Public Overrides Function Equals(value As Object) As Boolean
            Return TypeOf value Is ExactPointKey AndAlso Equals(CType(value, ExactPointKey))
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return CombineHash(CombineHash(BitsHash(XBits), BitsHash(YBits)), BitsHash(ZBits))
        End Function

        Private Shared Function CanonicalBits(value As Double) As Long
            ' Treat -0.0 and +0.0 as one vertex coordinate.
            If value = 0.0 Then value = 0.0
            Return BitConverter.DoubleToInt64Bits(value)
        End Function
    End Structure

    ''' <summary>
    ''' An undirected edge: endpoints are stored in key order, so A-B and B-A compare equal.
    ''' </summary>
    Private Structure ExactEdgeKey
        Implements IEquatable(Of ExactEdgeKey)

        Friend ReadOnly First As ExactPointKey
        Friend ReadOnly Second As ExactPointKey

        Friend Sub New(first As ExactPointKey, second As ExactPointKey)
            If first.CompareTo(second) <= 0 Then
                Me.First = first
                Me.Second = second
            Else
                Me.First = second
                Me.Second = first
            End If
        End Sub

        Public Overloads Function Equals(other As ExactEdgeKey) As Boolean _
                                         Implements IEquatable(Of ExactEdgeKey).Equals
            Return First.Equals(other.First) AndAlso Second.Equals(other.Second)
        End Function

        Public Overrides Function Equals(value As Object) As Boolean
            Return TypeOf value Is ExactEdgeKey AndAlso Equals(CType(value, ExactEdgeKey))
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return CombineHash(First.GetHashCode(), Second.GetHashCode())
        End Function
    End Structure

    Private Structure ExactTriangleKey
        Implements IEquatable(Of ExactTriangleKey)

        Private ReadOnly First As ExactPointKey
        Private ReadOnly Second As ExactPointKey
        Private ReadOnly Third As ExactPointKey

        Friend Sub New(first As ExactPointKey, second As ExactPointKey, third As ExactPointKey)
            ' Three compare-and-swap steps sort the vertices, so every ordering and winding of the
            ' same triangle gives one key; e.g. 3,1,2 becomes 1,3,2, then 1,2,3.
            If first.CompareTo(second) > 0 Then Swap(first, second)
            If second.CompareTo(third) > 0 Then Swap(second, third)
            If first.CompareTo(second) > 0 Then Swap(first, second)
            Me.First = first
            Me.Second = second
            Me.Third = third
        End Sub

        Public Overloads Function Equals(other As ExactTriangleKey) As Boolean _
                                         Implements IEquatable(Of ExactTriangleKey).Equals
            Return First.Equals(other.First) AndAlso Second.Equals(other.Second) AndAlso
                   Third.Equals(other.Third)
        End Function

        Public Overrides Function Equals(value As Object) As Boolean
            Return TypeOf value Is ExactTriangleKey AndAlso Equals(CType(value, ExactTriangleKey))
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return CombineHash(CombineHash(First.GetHashCode(), Second.GetHashCode()), Third.GetHashCode())
        End Function

        Private Shared Sub Swap(ByRef first As ExactPointKey, ByRef second As ExactPointKey)
            Dim value = first
            first = second
            second = value
        End Sub
    End Structure

    ''' <summary>
    ''' A pair of identical, opposite-facing triangles; First supplies the plane and edges, and
    ''' Second is only removed alongside it.
    ''' </summary>
    Private NotInheritable Class InterfaceCandidate
        Friend ReadOnly Key As ExactTriangleKey
        Friend ReadOnly First As TriangleData
        Friend ReadOnly Second As TriangleData

        Friend Sub New(key As ExactTriangleKey, first As TriangleData, second As TriangleData)
            Me.Key = key
            Me.First = first
            Me.Second = second
        End Sub
    End Class

    ''' <summary>
    ''' Folds the high 32 bits into the low ones and clears the sign bit, giving a non-negative
    ''' Integer.
    ''' </summary>
    Private Shared Function BitsHash(value As Long) As Integer
        Return CInt((value Xor (value >> 32)) And &H7FFFFFFF)
    End Function

    ''' <summary>
    ''' Multiplies in Long so it cannot overflow, then masks to a non-negative Integer; e.g. first 1
    ''' and second 2 give 397 Xor 2 = 399.
    ''' </summary>
    Private Shared Function CombineHash(first As Integer, second As Integer) As Integer
        Return CInt(((CLng(first) * 397) Xor second) And &H7FFFFFFF)
    End Function
End Class
