Imports Topomatic.ApplicationPlatform
Imports Topomatic.Dwg
Imports Topomatic.Pipes.Layers
Imports Topomatic.Rsf
Imports Topomatic.Rsf.Layers
Imports Topomatic.Sites.Core
Imports Topomatic.Sfc
Imports Topomatic.Smt
Imports Topomatic.Acax.Import.Dxf
Imports Topomatic.Alg.Model
Imports Topomatic.FoundationClasses
Imports Topomatic.Alg.Layers
Public Class MirobexBridgesModel

#Region "Static --------------"

    ''' <summary>
    ''' These fields are shared, so every instance reads and writes the same values through the
    ''' properties below.
    ''' </summary>
    Public Shared _drawing As Topomatic.Dwg.DwgModelSpace
    Public Shared _surface As Topomatic.Sfc.Surface
    Private Shared _arrangement As Topomatic.Alg.Arrangement
    Private Shared gsCalculMode As Integer = 0

#End Region

    ''' <summary>Проверяет наличие открытого чертежа</summary>
    ''' <returns>Наличие открытого чертежа</returns>
    Public Shared Function CheckDrawing() As Boolean
        'Проверка наличия чертежа
        _surface = Nothing
        ' The surface was just cleared, so callers must assign Surface again after every check.
        _drawing = Topomatic.Alg.Runtime.ApplicationEngine.Current.Drawing
        _arrangement = Topomatic.Alg.Runtime.ApplicationEngine.Current.Drawing.Arrangement

        Return _drawing Is Nothing = False
    End Function

#Region "Static --------------"

    Public Property Surface As Topomatic.Sfc.Surface
        Get
            Return _surface
        End Get
        Set(ByVal Value As Topomatic.Sfc.Surface)
            _surface = Value
        End Set
    End Property

    Public Property Drawing As Topomatic.Dwg.DwgModelSpace
        Get
            Return _drawing
        End Get
        Set(ByVal Value As Topomatic.Dwg.DwgModelSpace)
            _drawing = Value
        End Set
    End Property

    Public Property Arrangement As Topomatic.Alg.Arrangement
        Get
            Return _arrangement
        End Get
        Set(ByVal Value As Topomatic.Alg.Arrangement)
            _arrangement = Value
        End Set
    End Property

    ''' <summary>
    ''' CalculMode is also shared across instances and starts at 0.
    ''' </summary>
    Public Property CalculMode As Integer
        Get
            Return gsCalculMode
        End Get
        Set(ByVal Value As Integer)
            gsCalculMode = Value
        End Set
    End Property

#End Region

#Region "Snapshot ---------------"

    ''' <summary>Set when the model has changes not yet saved with the project.</summary>
    Public Property Modified As Boolean

    Private Const SnapshotMagic As String = "MIROBEX-BRIDGES-SNAPSHOT-1"

    ''' <summary>
    ''' Snapshots by the stream they were written to; an entry goes away with its stream.
    ''' </summary>
    Private Shared ReadOnly Snapshots As New System.Runtime.CompilerServices.ConditionalWeakTable(Of System.IO.Stream, ModelSnapshot)()

    ''' <summary>
    ''' Writes a snapshot of the bridges drawing and the bridges surface to the stream: a tag with
    ''' the snapshot's id goes into the stream, and the copied content stays with the stream in
    ''' this process. The position is left after the tag.
    ''' </summary>
    Public Sub NativeSaveToStream(stream As System.IO.Stream)
        If stream Is Nothing Then Throw New ArgumentNullException(NameOf(stream))
        Dim snapshot As New ModelSnapshot(Drawing, Surface)
        Using writer As New System.IO.BinaryWriter(stream, System.Text.Encoding.UTF8, True)
            writer.Write(SnapshotMagic)
            writer.Write(snapshot.Id.ToString("N"))
        End Using
        Snapshots.Remove(stream)
        Snapshots.Add(stream, snapshot)
    End Sub

    ''' <summary>
    ''' Puts the drawing and the surface back to the snapshot written to this stream, reading the
    ''' tag at the stream's current position. The drawing and surface objects stay the same; their
    ''' content is replaced. Throws InvalidDataException when the stream holds no snapshot of this
    ''' process.
    ''' </summary>
    Public Sub NativeLoadFromStream(stream As System.IO.Stream)
        If stream Is Nothing Then Throw New ArgumentNullException(NameOf(stream))
        Dim id As String
        Using reader As New System.IO.BinaryReader(stream, System.Text.Encoding.UTF8, True)
            If reader.ReadString() <> SnapshotMagic Then Throw New System.IO.InvalidDataException("Поток не содержит снимок модели мостов.")
            id = reader.ReadString()
        End Using
        Dim snapshot As ModelSnapshot = Nothing
        If Not Snapshots.TryGetValue(stream, snapshot) OrElse snapshot.Id.ToString("N") <> id Then
            Throw New System.IO.InvalidDataException("Снимок модели мостов недоступен.")
        End If
        snapshot.Restore(Drawing, Surface)
    End Sub

    ''' <summary>Copied content of the drawing and of the surface.</summary>
    Private NotInheritable Class ModelSnapshot

        Public ReadOnly Id As Guid = Guid.NewGuid()
        Private ReadOnly drawingCopy As Topomatic.Dwg.Drawing
        Private ReadOnly surfaceState As SurfaceState

        Public Sub New(drawing As Topomatic.Dwg.Drawing, surface As Topomatic.Sfc.Surface)
            If drawing IsNot Nothing Then
                drawingCopy = New Topomatic.Dwg.Drawing()
                drawingCopy.Assign(drawing)
            End If
            If surface IsNot Nothing Then surfaceState = New SurfaceState(surface)
        End Sub

        Public Sub Restore(drawing As Topomatic.Dwg.Drawing, surface As Topomatic.Sfc.Surface)
            If drawing IsNot Nothing AndAlso drawingCopy IsNot Nothing Then drawing.Assign(drawingCopy)
            If surface IsNot Nothing AndAlso surfaceState IsNot Nothing Then surfaceState.Restore(surface)
        End Sub

    End Class

    ''' <summary>
    ''' The surface's points, triangles, structure lines and patch handles. The objects are kept
    ''' and their values copied: a restore puts the objects back with their values, and an item
    ''' removed since the snapshot comes back as a new item with the saved values. Patches added
    ''' since the snapshot are removed.
    ''' </summary>
    Private NotInheritable Class SurfaceState

        Private ReadOnly points As New List(Of Tuple(Of Topomatic.Sfc.SurfacePoint, Topomatic.Cad.Foundation.Vector3D, Boolean))()
        Private ReadOnly triangles As New List(Of Tuple(Of Topomatic.Sfc.SurfaceTriangle, Integer(), Topomatic.Sfc.TriangleFlags, Boolean))()
        Private ReadOnly lines As New List(Of Tuple(Of Topomatic.Sfc.StructureLine, String, Long, Integer()))()
        Private ReadOnly patchHandles As New HashSet(Of Integer)()

        Public Sub New(surface As Topomatic.Sfc.Surface)
            For Each point As Topomatic.Sfc.SurfacePoint In surface.Points
                points.Add(Tuple.Create(point, point.Vertex, point.IsRemoved))
            Next
            For Each triangle As Topomatic.Sfc.SurfaceTriangle In surface.Triangles
                triangles.Add(Tuple.Create(triangle, New Integer() {triangle.A, triangle.B, triangle.C, triangle.Patch}, triangle.Flags, triangle.IsRemoved))
            Next
            For Each line As Topomatic.Sfc.StructureLine In surface.StructureLines
                lines.Add(Tuple.Create(line, line.Description, line.Layer, line.Cast(Of Topomatic.Sfc.StructureLineNode)().Select(Function(node) node.Index).ToArray()))
            Next
            For Each patch As Topomatic.Sfc.SurfacePatch In surface.Patchs
                patchHandles.Add(patch.Handle)
            Next
        End Sub

        Public Sub Restore(surface As Topomatic.Sfc.Surface)
            surface.BeginUpdate("Откат модели мостов")
            Try
                surface.Triangles.Clear()
                surface.Points.Clear()
                surface.StructureLines.Clear()
                For Each item In points
                    Dim point As Topomatic.Sfc.SurfacePoint = item.Item1
                    If point.IsRemoved AndAlso Not item.Item3 Then point = New Topomatic.Sfc.SurfacePoint(item.Item2)
                    point.Vertex = item.Item2
                    surface.Points.Add(point)
                Next
                For Each item In triangles
                    Dim triangle As Topomatic.Sfc.SurfaceTriangle = item.Item1
                    If triangle.IsRemoved AndAlso Not item.Item4 Then triangle = New Topomatic.Sfc.SurfaceTriangle()
                    triangle.A = item.Item2(0)
                    triangle.B = item.Item2(1)
                    triangle.C = item.Item2(2)
                    triangle.Patch = item.Item2(3)
                    triangle.Flags = item.Item3
                    surface.Triangles.Add(triangle)
                Next
                For Each item In lines
                    Dim line As Topomatic.Sfc.StructureLine = item.Item1
                    line.Description = item.Item2
                    line.Layer = item.Item3
                    For index As Integer = line.Count - 1 To 0 Step -1
                        line.RemoveAt(index)
                    Next
                    For Each pointIndex In item.Item4
                        line.Add(New Topomatic.Sfc.StructureLineNode(pointIndex))
                    Next
                    surface.StructureLines.Add(line)
                Next
                For Each handle In surface.Patchs.Select(Function(patch) patch.Handle).ToList()
                    If Not patchHandles.Contains(handle) Then surface.Patchs.Remove(handle)
                Next
            Finally
                surface.EndUpdate()
            End Try
            surface.Invalidate()
        End Sub

    End Class

#End Region

End Class
