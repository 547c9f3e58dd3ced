''' <summary>Удаляемая с модели мировая геометрия и ее относительная топология.</summary>
Friend NotInheritable Class WorldModelGeometry

    ''' <summary>
    ''' Both arguments are required, and Nothing throws ArgumentNullException before any state is
    ''' stored.
    ''' </summary>
    Friend Sub New(triangles As IEnumerable(Of DrawingCore.ModelTriangle), topology As DrawingCore.ModelTopologySnapshot)

        If triangles Is Nothing Then

            Throw New ArgumentNullException(NameOf(triangles))

        End If

        If topology Is Nothing Then

            Throw New ArgumentNullException(NameOf(topology))

        End If

        ' ToArray takes a snapshot, so later changes to the input sequence do not affect
        ' Triangles; the topology is kept as the given reference.
        _Triangles = triangles.ToArray()
        _Topology = topology

    End Sub

    Friend ReadOnly Property Triangles As IReadOnlyList(Of DrawingCore.ModelTriangle)
    Friend ReadOnly Property Topology As DrawingCore.ModelTopologySnapshot

End Class
