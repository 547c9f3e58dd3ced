Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg.Entities
Imports Topomatic.Sfc

''' <summary>
''' Structure lines (breaklines) of a TIN surface built from drawing polylines.
''' </summary>
Public NotInheritable Class StructuresLines

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Adds a structure line through the polyline's vertices to the surface and returns it with
    ''' the Uid the surface gave it. A vertex within pointTolerance of a live surface point uses
    ''' that point (0: only a point at the very same position); any other vertex becomes a new
    ''' surface point. Repeated consecutive vertices make one node. Throws when the polyline has
    ''' fewer than two distinct vertices or a vertex is not finite.
    ''' </summary>
    Public Shared Function RequireStructureLineByPolyline3d(surface As Surface,
                                                            polyline As DwgPolyline3D,
                                                            pointTolerance As Double,
                                                            description As String,
                                                            layer As Long) As StructureLine
        If surface Is Nothing Then Throw New ArgumentNullException(NameOf(surface))
        If polyline Is Nothing Then Throw New ArgumentNullException(NameOf(polyline))

        Dim indexes As New List(Of Integer)()
        For vertexIndex As Integer = 0 To polyline.Count - 1
            Dim vertex As Vector3D = polyline(vertexIndex)
            If Not IsFinite(vertex.X) OrElse Not IsFinite(vertex.Y) OrElse Not IsFinite(vertex.Z) Then
                Throw New InvalidOperationException("Вершина структурной линии задана некорректно.")
            End If
            Dim pointIndex As Integer = FindPoint(surface, vertex, Math.Max(0.0, pointTolerance))
            If pointIndex < 0 Then
                surface.Points.Add(New SurfacePoint(vertex))
                pointIndex = surface.Points.Count - 1
            End If
            If indexes.Count = 0 OrElse indexes(indexes.Count - 1) <> pointIndex Then indexes.Add(pointIndex)
        Next
        If polyline.Closed AndAlso indexes.Count > 2 AndAlso indexes(0) <> indexes(indexes.Count - 1) Then indexes.Add(indexes(0))
        If indexes.Count < 2 Then Throw New InvalidOperationException("Структурная линия должна иметь не менее двух вершин.")

        Dim line As New StructureLine() With {.Description = If(description, String.Empty), .Layer = layer}
        For Each pointIndex In indexes
            line.Add(New StructureLineNode(pointIndex))
        Next
        surface.StructureLines.Add(line)
        Return line
    End Function

    Private Shared Function FindPoint(surface As Surface, vertex As Vector3D, tolerance As Double) As Integer
        For index As Integer = 0 To surface.Points.Count - 1
            Dim point As SurfacePoint = surface.Points(index)
            If point Is Nothing OrElse point.IsRemoved Then Continue For
            If (point.Vertex - vertex).Length <= tolerance Then Return index
        Next
        Return -1
    End Function

    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

End Class
