Imports NetTopologySuite.Geometries
Imports NetTopologySuite.Operation.Union
Imports Topomatic.Cad.Foundation

Friend NotInheritable Class BridgeCustomBeamPlacementGeometry

  Private Shared ReadOnly Factory As New GeometryFactory()

  Private Sub New()

  End Sub

  Friend Shared Function CreateWorldTopMesh(beam As BeamI, startSupport As Vector3D, endSupport As Vector3D) As BridgeCustomBeamMesh

    Return BridgeCustomBeamRuntimeGeometry.GetUpperSurface(BridgeCustomBeamRuntimeGeometry.CreateWorldMesh(beam, startSupport, endSupport))

  End Function

  Friend Shared Function CreatePlanOutline(beam As BeamI, startSupport As Vector3D, endSupport As Vector3D) As Vector2D()

    ' The footprints of the whole beam's faces meet on shared vertices, so their union is the plan
    ' without the slits that the upper surface's separately clipped pieces leave between them.
    Dim mesh As BridgeCustomBeamMesh = BridgeCustomBeamRuntimeGeometry.CreateWorldMesh(beam, startSupport, endSupport)
    ' Shift to the mesh's lowest X and Y so the union works on small coordinates; the offset is
    ' added back on return. An empty mesh throws here from Min.
    Dim originX As Double = mesh.Vertices.Min(Function(point) point.X)
    Dim originY As Double = mesh.Vertices.Min(Function(point) point.Y)
    Dim triangles As New List(Of Geometry)()

    For Each triangle In mesh.Triangles
      Dim a = mesh.Vertices(triangle.A)
      Dim b = mesh.Vertices(triangle.B)
      Dim c = mesh.Vertices(triangle.C)
      Dim trianglePolygon = Factory.CreatePolygon(New Coordinate() {
        New Coordinate(a.X - originX, a.Y - originY),
        New Coordinate(b.X - originX, b.Y - originY),
        New Coordinate(c.X - originX, c.Y - originY),
        New Coordinate(a.X - originX, a.Y - originY)})
      ' Skips degenerate triangles, such as faces standing vertical in plan, which add no area to
      ' the outline.
      If trianglePolygon.Area > 0.000000000001 Then triangles.Add(trianglePolygon)
    Next

    ' A union falling into separate pieces is not a Polygon, so the cast gives Nothing and it
    ' throws, as it does for holes; a hole of no more area than a dropped triangle is a rounding slit.
    Dim outline = TryCast(UnaryUnionOp.Union(triangles), Polygon)
    If outline Is Nothing OrElse outline.Holes.Any(Function(hole) Factory.CreatePolygon(hole).Area > 0.000000000001) Then
      Throw New System.InvalidOperationException("Проекция пользовательской балки должна образовывать один замкнутый контур.")
    End If

    ' The exterior ring is closed, so its first point repeats at the end.
    Return outline.ExteriorRing.Coordinates _
      .Select(Function(point) New Vector2D(point.X + originX, point.Y + originY)) _
      .ToArray()

  End Function

End Class
