' Produces SHA-256 hex fingerprints for drawing geometry, element content, beam axes and source
' captures, so that equal inputs give equal strings regardless of input order or the sign of zero.
' Each entry point builds canonical values (sorted triangle vertices, direction-free topology
' edges, ordinally sorted parameter keys, sorted element snapshots) and hands a payload-writing
' lambda to Compute, which serializes it with a BinaryWriter and hashes the bytes. Every payload
' opens with its own format tag, so the same data hashed as different kinds yields different byte
' streams. Several methods take an earlier hash as input, which lets revisions be chained, as
' ElementContentWithTopBoundary and ElementContentWithBeamAxis do.
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace DrawingCore
    Friend NotInheritable Class StableContractHash
        ''' <summary>
        ''' Holds a copy of a point with negative zero folded to positive zero, so sorting and
        ''' serialization treat -0.0 and 0.0 alike.
        ''' </summary>
        Private Structure CanonicalPoint
            Friend ReadOnly X As Double
            Friend ReadOnly Y As Double
            Friend ReadOnly Z As Double

            Friend Sub New(ByVal point As ModelPoint3)
                X = NormalizeZero(point.X)
                Y = NormalizeZero(point.Y)
                Z = NormalizeZero(point.Z)
            End Sub
        End Structure

        Private Structure CanonicalTriangle
            Friend ReadOnly Points As CanonicalPoint()

            ''' <summary>
            ''' Sorting the vertices makes the triangle independent of A/B/C order and winding. For
            ''' example, A=(1,0,0), B=(0,0,0), C=(0,1,0) is stored as (0,0,0),(0,1,0),(1,0,0), as is
            ''' any rotation or reversal of those vertices.
            ''' </summary>
            Friend Sub New(ByVal triangle As ModelTriangle)
                Dim values As New List(Of CanonicalPoint) From {
                    New CanonicalPoint(triangle.A),
                    New CanonicalPoint(triangle.B),
                    New CanonicalPoint(triangle.C)
                }
                values.Sort(AddressOf ComparePoints)
                Points = values.ToArray()
            End Sub
        End Structure

        Private Structure CanonicalTopologyEdge
            Friend ReadOnly First As CanonicalPoint
            Friend ReadOnly Second As CanonicalPoint
            Friend ReadOnly Flags As ModelTopologyEdgeFlags

            ''' <summary>
            ''' The lower endpoint by ComparePoints goes first, so an edge from P to Q and one from
            ''' Q to P canonicalize identically. Flags are kept as given.
            ''' </summary>
            Friend Sub New(ByVal edge As ModelTopologyEdge)
                Dim firstPoint = New CanonicalPoint(edge.A)
                Dim secondPoint = New CanonicalPoint(edge.B)
                If ComparePoints(firstPoint, secondPoint) <= 0 Then
                    First = firstPoint
                    Second = secondPoint
                Else
                    First = secondPoint
                    Second = firstPoint
                End If
                Flags = edge.Flags
            End Sub
        End Structure

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Each triangle is canonicalized and the list is then sorted by CompareTriangles, so the
        ''' hash ignores both triangle order and vertex order within a triangle.
        ''' </summary>
        Friend Shared Function Geometry(ByVal triangles As IEnumerable(Of ModelTriangle)) As String
            Dim values As New List(Of CanonicalTriangle)
            For Each triangle In triangles
                values.Add(New CanonicalTriangle(triangle))
            Next

            values.Sort(AddressOf CompareTriangles)
            Return Compute(
                Sub(writer)
                    writer.Write("drawing-geometry-v1")
                    ' The count precedes the points so that streams of different lengths cannot
                    ' share a prefix layout.
                    writer.Write(values.Count)
                    For Each triangle In values
                        For Each point In triangle.Points
                            WriteNumber(writer, point.X)
                            WriteNumber(writer, point.Y)
                            WriteNumber(writer, point.Z)
                        Next
                    Next
                End Sub)
        End Function

        ''' <summary>
        ''' Keys are sorted ordinally so that dictionary enumeration order cannot change the hash.
        ''' Each key is written right before its value, which binds each name to its number.
        ''' </summary>
        Friend Shared Function ElementContent(ByVal geometryHash As String, ByVal parameters As IDictionary(Of String, Double)) As String
            Dim keys As New List(Of String)(parameters.Keys)
            keys.Sort(StringComparer.Ordinal)
            Return Compute(
                Sub(writer)
                    writer.Write("drawing-element-content-v1")
                    writer.Write(geometryHash)
                    writer.Write(keys.Count)
                    For Each key In keys
                        writer.Write(key)
                        WriteNumber(writer, parameters(key))
                    Next
                End Sub)
        End Function

        ''' <summary>
        ''' The sorted keys and boundary edges are built once and then either written here as the v2
        ''' layout or passed to the v3 layout when interior edges exist.
        ''' </summary>
        Friend Shared Function ElementContentWithTopology(ByVal geometryHash As String, ByVal parameters As IDictionary(Of String, Double), ByVal topology As ModelTopologySnapshot) As String
            Dim keys As New List(Of String)(parameters.Keys)
            keys.Sort(StringComparer.Ordinal)
            Dim edges As New List(Of CanonicalTopologyEdge)
            For Each edge In topology.Edges
                edges.Add(New CanonicalTopologyEdge(edge))
            Next

            edges.Sort(AddressOf CompareTopologyEdges)

            ' An empty interior list keeps the v2 format, so element content without interior
            ' edges hashes the same as it would without that feature.
            If topology.InteriorEdges.Count <> 0 Then
                Return ElementContentWithInteriorTopology(
                    geometryHash,
                    parameters,
                    topology.Kind,
                    keys,
                    edges,
                    topology.InteriorEdges)
            End If

            Return Compute(
                Sub(writer)
                    writer.Write("drawing-element-content-v2")
                    writer.Write(geometryHash)
                    writer.Write(keys.Count)
                    For Each key In keys
                        writer.Write(key)
                        WriteNumber(writer, parameters(key))
                    Next

                    ' Kind and flags are written as integers, so renumbering either enum changes
                    ' every hash that contains them.
                    writer.Write(CInt(topology.Kind))
                    writer.Write(edges.Count)
                    For Each edge In edges
                        WriteCanonicalPoint(writer, edge.First)
                        WriteCanonicalPoint(writer, edge.Second)
                        writer.Write(CInt(edge.Flags))
                    Next
                End Sub)
        End Function

        ''' <summary>
        ''' The mask points are not sorted, so the hash depends on their sequence. The earlier
        ''' revision is chained in ahead of them.
        ''' </summary>
        Friend Shared Function ElementContentWithTopBoundary(
            ByVal previousRevision As String,
            ByVal topBoundaryMask As IEnumerable(Of ViewPoint2)) As String

            ' Materializes the sequence once so that the count written and the points enumerated
            ' come from the same pass.
            Dim points As New List(Of ViewPoint2)(topBoundaryMask)
            Return Compute(
                Sub(writer)
                    writer.Write("drawing-element-content-v4-top-boundary-mask")
                    writer.Write(previousRevision)
                    writer.Write(points.Count)
                    For Each point In points
                        WriteNumber(writer, point.U)
                        WriteNumber(writer, point.V)
                    Next
                End Sub)
        End Function

        ''' <summary>
        ''' All arguments are written in a fixed order with no sorting. Points go through
        ''' WritePoint, which folds negative zero at write time instead of via CanonicalPoint.
        ''' </summary>
        Friend Shared Function BeamAxis(
            ByVal spanNumber As Integer,
            ByVal rowNumber As Integer,
            ByVal axisRawId As String,
            ByVal bearingStart As ModelPoint3,
            ByVal bearingEnd As ModelPoint3,
            ByVal physicalStart As ModelPoint3,
            ByVal physicalEnd As ModelPoint3) As String

            Return Compute(
                Sub(writer)
                    writer.Write("drawing-source-beam-axis-v1")
                    writer.Write(spanNumber)
                    writer.Write(rowNumber)
                    writer.Write(axisRawId)
                    WritePoint(writer, bearingStart)
                    WritePoint(writer, bearingEnd)
                    WritePoint(writer, physicalStart)
                    WritePoint(writer, physicalEnd)
                End Sub)
        End Function

        ''' <summary>
        ''' Combines two existing hashes in order; swapping the arguments gives a different result.
        ''' </summary>
        Friend Shared Function ElementContentWithBeamAxis(
            ByVal previousRevision As String,
            ByVal beamAxisRevision As String) As String

            Return Compute(
                Sub(writer)
                    writer.Write("drawing-element-content-v5-beam-axis")
                    writer.Write(previousRevision)
                    writer.Write(beamAxisRevision)
                End Sub)
        End Function

        ''' <summary>
        ''' The v3 payload matches v2 through the boundary edges, then appends the sorted interior
        ''' edges as endpoint pairs only. Their flags affect sort order but are not written.
        ''' </summary>
        Private Shared Function ElementContentWithInteriorTopology(
            ByVal geometryHash As String,
            ByVal parameters As IDictionary(Of String, Double),
            ByVal kind As ModelTopologyKind,
            ByVal keys As IList(Of String),
            ByVal edges As IList(Of CanonicalTopologyEdge),
            ByVal interiorSource As IEnumerable(Of ModelTopologyEdge)) As String

            Dim interiorEdges As New List(Of CanonicalTopologyEdge)
            For Each edge In interiorSource
                interiorEdges.Add(New CanonicalTopologyEdge(edge))
            Next
            interiorEdges.Sort(AddressOf CompareTopologyEdges)

            Return Compute(
                Sub(writer)
                    writer.Write("drawing-element-content-v3")
                    writer.Write(geometryHash)
                    writer.Write(keys.Count)
                    For Each key In keys
                        writer.Write(key)
                        WriteNumber(writer, parameters(key))
                    Next
                    writer.Write(CInt(kind))
                    writer.Write(edges.Count)
                    For Each edge In edges
                        WriteCanonicalPoint(writer, edge.First)
                        WriteCanonicalPoint(writer, edge.Second)
                        writer.Write(CInt(edge.Flags))
                    Next
                    writer.Write(interiorEdges.Count)
                    For Each edge In interiorEdges
                        WriteCanonicalPoint(writer, edge.First)
                        WriteCanonicalPoint(writer, edge.Second)
                    Next
                End Sub)
        End Function

        ''' <summary>
        ''' Snapshots are sorted by CompareElements over exactly the five fields written per
        ''' element, so input order does not affect the hash. The frame's origin and its three axes
        ''' are written as plain points.
        ''' </summary>
        Friend Shared Function Capture(ByVal scope As SupportScope, ByVal frame As SourceFrame, ByVal elements As IEnumerable(Of SourceElementSnapshot)) As String
            Dim values As New List(Of SourceElementSnapshot)(elements)
            values.Sort(AddressOf CompareElements)
            Return Compute(
                Sub(writer)
                    writer.Write("drawing-capture-v1")
                    writer.Write(scope.BridgeId)
                    writer.Write(scope.SupportAxisRawId)
                    WritePoint(writer, frame.Origin)
                    WritePoint(writer, frame.XAxis)
                    WritePoint(writer, frame.YAxis)
                    WritePoint(writer, frame.ZAxis)
                    writer.Write(values.Count)
                    For Each element In values
                        writer.Write(element.Reference.RawElementId)
                        writer.Write(element.Reference.SemanticKey)
                        writer.Write(element.Reference.LogicalKind)
                        writer.Write(CInt(element.Reference.Representation))
                        writer.Write(element.SourceRevision)
                    Next
                End Sub)
        End Function

        ''' <summary>
        ''' Chains a capture hash with a plan-geometry hash under its own tag.
        ''' </summary>
        Friend Shared Function CaptureWithPlanGeometry(ByVal captureRevision As String, ByVal planGeometryRevision As String) As String
            Return Compute(
                Sub(writer)
                    writer.Write("drawing-capture-plan-geometry-v1")
                    writer.Write(captureRevision)
                    writer.Write(planGeometryRevision)
                End Sub)
        End Function

        ''' <summary>
        ''' Strings are length-prefixed by BinaryWriter, so adjacent fields cannot run together. The
        ''' writer leaves the stream open and is flushed before disposal, so every buffered byte is
        ''' in the MemoryStream before ToArray. The 32-byte digest becomes 64 lowercase hex
        ''' characters.
        ''' </summary>
        Private Shared Function Compute(ByVal writePayload As Action(Of BinaryWriter)) As String
            Using memory As New MemoryStream()
                Using writer As New BinaryWriter(memory, Encoding.UTF8, True)
                    writePayload(writer)
                    writer.Flush()
                End Using

                Using sha = SHA256.Create()
                    Dim bytes = sha.ComputeHash(memory.ToArray())
                    Dim text As New StringBuilder(bytes.Length * 2)
                    For Each value In bytes
                        text.Append(value.ToString("x2", CultureInfo.InvariantCulture))
                    Next
                    Return text.ToString()
                End Using
            End Using
        End Function

        Private Shared Sub WritePoint(ByVal writer As BinaryWriter, ByVal point As ModelPoint3)
            WriteNumber(writer, point.X)
            WriteNumber(writer, point.Y)
            WriteNumber(writer, point.Z)
        End Sub

        Private Shared Sub WriteCanonicalPoint(ByVal writer As BinaryWriter, ByVal point As CanonicalPoint)
            WriteNumber(writer, point.X)
            WriteNumber(writer, point.Y)
            WriteNumber(writer, point.Z)
        End Sub

        ''' <summary>
        ''' Numbers are written as invariant round-trip text, so the current culture's decimal
        ''' separator cannot change the bytes. The test is true for -0.0 as well as 0.0, and
        ''' assigning the literal turns -0.0 into +0.0, so both format identically.
        ''' </summary>
        Private Shared Sub WriteNumber(ByVal writer As BinaryWriter, ByVal value As Double)
            If value = 0.0 Then value = 0.0
            writer.Write(value.ToString("R", CultureInfo.InvariantCulture))
        End Sub

        ''' <summary>
        ''' The tie-break runs through raw ID, semantic key, logical kind, representation and source
        ''' revision. Snapshots that compare equal therefore write identical bytes, and their
        ''' relative order cannot affect the hash.
        ''' </summary>
        Private Shared Function CompareElements(ByVal left As SourceElementSnapshot, ByVal right As SourceElementSnapshot) As Integer
            Dim value = StringComparer.Ordinal.Compare(left.Reference.RawElementId, right.Reference.RawElementId)
            If value <> 0 Then Return value
            value = StringComparer.Ordinal.Compare(left.Reference.SemanticKey, right.Reference.SemanticKey)
            If value <> 0 Then Return value
            value = StringComparer.Ordinal.Compare(left.Reference.LogicalKind, right.Reference.LogicalKind)
            If value <> 0 Then Return value
            value = CInt(left.Reference.Representation).CompareTo(CInt(right.Reference.Representation))
            If value <> 0 Then Return value
            Return StringComparer.Ordinal.Compare(left.SourceRevision, right.SourceRevision)
        End Function

        ''' <summary>
        ''' Lexicographic over the three already-sorted vertices, so the first differing vertex
        ''' decides the order.
        ''' </summary>
        Private Shared Function CompareTriangles(ByVal left As CanonicalTriangle, ByVal right As CanonicalTriangle) As Integer
            For index = 0 To 2
                Dim value = ComparePoints(left.Points(index), right.Points(index))
                If value <> 0 Then Return value
            Next

            Return 0
        End Function

        ''' <summary>
        ''' Flags are the last tie-breaker, so coincident edges with different flags still get a
        ''' fixed order.
        ''' </summary>
        Private Shared Function CompareTopologyEdges(ByVal left As CanonicalTopologyEdge, ByVal right As CanonicalTopologyEdge) As Integer
            Dim value = ComparePoints(left.First, right.First)
            If value <> 0 Then Return value
            value = ComparePoints(left.Second, right.Second)
            If value <> 0 Then Return value
            Return CInt(left.Flags).CompareTo(CInt(right.Flags))
        End Function

        ''' <summary>
        ''' Lexicographic by X, then Y, then Z, using Double.CompareTo.
        ''' </summary>
        Private Shared Function ComparePoints(ByVal left As CanonicalPoint, ByVal right As CanonicalPoint) As Integer
            Dim value = left.X.CompareTo(right.X)
            If value <> 0 Then Return value
            value = left.Y.CompareTo(right.Y)
            If value <> 0 Then Return value
            Return left.Z.CompareTo(right.Z)
        End Function

        ''' <summary>
        ''' The equality also holds for -0.0, which is replaced by the +0.0 literal; all other
        ''' values pass through unchanged.
        ''' </summary>
        Private Shared Function NormalizeZero(ByVal value As Double) As Double
            Return If(value = 0.0, 0.0, value)
        End Function
    End Class
End Namespace
