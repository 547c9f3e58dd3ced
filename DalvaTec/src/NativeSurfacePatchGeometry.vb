' Adds a four-point surface patch to a shell as two triangles and sets flag value 16 on edges that
' lie between faces of the same patch. AddTriangulatedSurfacePatch records each edge's face count
' before the first triangle and uses the snapshot to find the edges that triangle touched. It then
' adds the second triangle and flags the one edge whose count rose again. MarkSmoothPatchEdges
' applies the same marking in bulk from a face-to-patch map. All helpers walk the shell's
' enumerations and compare edges and faces by reference.
Imports Topomatic.Cad.Foundation.Brep

Friend NotInheritable Class NativeSurfacePatchGeometry
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The triangles are first-second-third and third-fourth-first, so the third-first diagonal is
    ''' the expected shared edge. Flagging needs each AddFace to raise the face count by exactly one
    ''' and the first triangle to touch exactly three edges. Otherwise the faces stay in the shell
    ''' with no flag set.
    ''' </summary>
    Friend Shared Sub AddTriangulatedSurfacePatch(shellValue As Shell, first As Topomatic.Cad.Foundation.Vector3D, second As Topomatic.Cad.Foundation.Vector3D, third As Topomatic.Cad.Foundation.Vector3D, fourth As Topomatic.Cad.Foundation.Vector3D)
        Dim firstFaceCount As Integer = FaceCount(shellValue)
        Dim firstIncidences As List(Of EdgeIncidence) = CaptureIncidences(shellValue)
        Tools.AddFace(shellValue, New List(Of Topomatic.Cad.Foundation.Vector3D) From {first, second, third})
        Dim firstFaceCreated As Boolean = FaceCount(shellValue) = firstFaceCount + 1

        ' After the first triangle the diagonal has a face count of 1, and after the second
        ' triangle it should have 2. Re-snapshotting these edges here lets the loop below detect
        ' that second increase.
        Dim changedEdges As List(Of Edge) = IncreasedIncidences(shellValue, firstIncidences)
        Dim changedIncidences As List(Of EdgeIncidence) = CaptureIncidences(changedEdges)
        Dim secondFaceCount As Integer = FaceCount(shellValue)
        Tools.AddFace(shellValue, New List(Of Topomatic.Cad.Foundation.Vector3D) From {third, fourth, first})
        Dim secondFaceCreated As Boolean = FaceCount(shellValue) = secondFaceCount + 1

        If Not firstFaceCreated OrElse Not secondFaceCreated OrElse changedEdges.Count <> 3 Then Return

        Dim sharedEdge As Edge = Nothing
        Dim sharedEdgeCount As Integer
        For Each incidence As EdgeIncidence In changedIncidences
            ' A candidate edge had one face after the first triangle, now has two distinct faces,
            ' and is still enumerated by the shell, so edges that AddFace removed are ignored.
            If incidence.FacesCount <> 1 OrElse incidence.Edge.FacesCount <> 2 OrElse Not IsCurrentShellEdge(shellValue, incidence.Edge) OrElse Not ReferencesTwoDistinctFaces(incidence.Edge) Then Continue For
            sharedEdge = incidence.Edge
            sharedEdgeCount += 1
        Next

        ' Zero or several candidates make the shared edge ambiguous, so nothing is flagged.
        If sharedEdgeCount = 1 Then sharedEdge.Flags = sharedEdge.Flags Or 16
    End Sub

    Friend Shared Sub MarkSmoothPatchEdges(shellValue As Shell, facePatches As IEnumerable(Of KeyValuePair(Of Face, Object)))
        If shellValue Is Nothing OrElse facePatches Is Nothing Then Return
        ' Reference comparison keeps distinct faces apart even if Face overrides Equals. Null keys
        ' are skipped, and a repeated face keeps the last value supplied.
        Dim patchesByFace As New Dictionary(Of Face, Object)(ReferenceEqualityComparer(Of Face).Instance)
        For Each entry As KeyValuePair(Of Face, Object) In facePatches
            If entry.Key IsNot Nothing Then patchesByFace(entry.Key) = entry.Value
        Next

        For Each edgeValue As Edge In shellValue.Edges
            If edgeValue.FacesCount <> 2 Then Continue For
            Dim referencedFaces As New List(Of Face)()
            For Each faceValue As Face In edgeValue.Faces
                referencedFaces.Add(faceValue)
            Next

            ' Edges whose enumeration disagrees with FacesCount, or whose two slots hold the same
            ' face, are skipped.
            If referencedFaces.Count <> 2 OrElse ReferenceEquals(referencedFaces(0), referencedFaces(1)) Then Continue For
            Dim patchA As Object = Nothing
            Dim patchB As Object = Nothing
            If Not patchesByFace.TryGetValue(referencedFaces(0), patchA) Then Continue For
            If Not patchesByFace.TryGetValue(referencedFaces(1), patchB) Then Continue For
            ' Both faces must map to the same non-null patch object by reference. Faces missing
            ' from the map leave the edge unflagged.
            If patchA Is Nothing OrElse Not ReferenceEquals(patchA, patchB) Then Continue For
            edgeValue.Flags = edgeValue.Flags Or 16
        Next
    End Sub

    ''' <summary>
    ''' The implicit return variable starts at 0, so an empty shell yields 0.
    ''' </summary>
    Private Shared Function FaceCount(shellValue As Shell) As Integer
        For Each faceValue As Face In shellValue.Faces
            FaceCount += 1
        Next
    End Function

    Private Shared Function CaptureIncidences(shellValue As Shell) As List(Of EdgeIncidence)
        Dim edges As New List(Of Edge)()
        For Each edgeValue As Edge In shellValue.Edges
            edges.Add(edgeValue)
        Next
        Return CaptureIncidences(edges)
    End Function

    Private Shared Function CaptureIncidences(edges As IEnumerable(Of Edge)) As List(Of EdgeIncidence)
        Dim values As New List(Of EdgeIncidence)()
        For Each edgeValue As Edge In edges
            values.Add(New EdgeIncidence(edgeValue, edgeValue.FacesCount))
        Next
        Return values
    End Function

    ''' <summary>
    ''' An edge absent from the snapshot counts as changed only if it now has exactly one face,
    ''' meaning it was created by the face just added.
    ''' </summary>
    Private Shared Function IncreasedIncidences(shellValue As Shell, previous As List(Of EdgeIncidence)) As List(Of Edge)
        Dim values As New List(Of Edge)()
        For Each edgeValue As Edge In shellValue.Edges
            Dim previousIncidence As EdgeIncidence = FindIncidence(previous, edgeValue)
            If (previousIncidence Is Nothing AndAlso edgeValue.FacesCount = 1) OrElse (previousIncidence IsNot Nothing AndAlso edgeValue.FacesCount = previousIncidence.FacesCount + 1) Then values.Add(edgeValue)
        Next
        Return values
    End Function

    ''' <summary>
    ''' Linear scan per lookup, so IncreasedIncidences is quadratic in the number of edges.
    ''' </summary>
    Private Shared Function FindIncidence(values As IEnumerable(Of EdgeIncidence), expected As Edge) As EdgeIncidence
        For Each incidence As EdgeIncidence In values
            If ReferenceEquals(incidence.Edge, expected) Then
                Return incidence
            End If
        Next
        Return Nothing
    End Function

    Private Shared Function IsCurrentShellEdge(shellValue As Shell, expected As Edge) As Boolean
        For Each edgeValue As Edge In shellValue.Edges
            If ReferenceEquals(edgeValue, expected) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Also requires the enumeration to yield exactly two entries, matching FacesCount.
    ''' </summary>
    Private Shared Function ReferencesTwoDistinctFaces(edgeValue As Edge) As Boolean
        If edgeValue.FacesCount <> 2 Then Return False
        Dim first As Face = Nothing
        Dim referenceCount As Integer
        For Each faceValue As Face In edgeValue.Faces
            referenceCount += 1
            If first Is Nothing Then
                first = faceValue
            ElseIf ReferenceEquals(first, faceValue) Then
                Return False
            End If
        Next
        Return referenceCount = 2
    End Function

    Private NotInheritable Class ReferenceEqualityComparer(Of T As Class)
        Implements IEqualityComparer(Of T)

        Friend Shared ReadOnly Instance As New ReferenceEqualityComparer(Of T)

        Private Sub New()
        End Sub

        Private Function Equals_Reference(first As T, second As T) As Boolean Implements IEqualityComparer(Of T).Equals
            Return ReferenceEquals(first, second)
        End Function

        ''' <summary>
        ''' Uses the identity hash, which stays consistent with Equals_Reference even when T
        ''' overrides GetHashCode.
        ''' </summary>
        Private Function GetHashCodeAsReference(value As T) As Integer Implements IEqualityComparer(Of T).GetHashCode
            If value Is Nothing Then Return 0
            Return System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(value)
        End Function
    End Class

    ''' <summary>
    ''' Holds an edge's face count at capture time, since Edge.FacesCount changes as faces are
    ''' added.
    ''' </summary>
    Private NotInheritable Class EdgeIncidence
        Friend ReadOnly Edge As Edge
        Friend ReadOnly FacesCount As Integer

        Friend Sub New(edgeValue As Edge, facesCountValue As Integer)
            Edge = edgeValue
            FacesCount = facesCountValue
        End Sub
    End Class
End Class
