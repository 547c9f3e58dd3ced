' Builds custom rack outlines from presets and turns them into triangle meshes in either a local
' frame or a world frame between two points. CreatePreset produces cross-section stations at
' normalized positions along the rack and checks them with BridgeCustomBeamGeometry.Validate. The
' mesh methods validate the definition, have BridgeCustomBeamGeometry.CreateMesh build a mesh
' whose X runs along the rack and whose Y and Z lie in the section plane, then remap each vertex
' and copy the triangles unchanged. EndRing and ProjectedExtents reuse the same frame logic to
' return one end outline or a span measured along a plan direction.
Imports Topomatic.Cad.Foundation

Public NotInheritable Class BridgeCustomRackGeometry

    ''' <summary>
    ''' Lengths at or below this count as zero, both for the rack axis and projection direction and
    ''' for a radial vector that collapses after projection.
    ''' </summary>
    Private Const Tolerance As Double = 0.000000001

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Width, depth and height must be positive. A topWidth of zero or less means "same as width",
    ''' and inclination is read only by the Inclined preset. The returned definition always starts
    ''' at position 0 and ends at position 1.
    ''' </summary>
    Public Shared Function CreatePreset(preset As BridgeCustomRackPreset, width As Double, depth As Double, height As Double,
                                        Optional topWidth As Double = 0.0, Optional inclination As Double = 0.0) As BridgeCustomRackDefinition
        If width <= 0.0 Then Throw New ArgumentOutOfRangeException(NameOf(width))
        If depth <= 0.0 Then Throw New ArgumentOutOfRangeException(NameOf(depth))
        If height <= 0.0 Then Throw New ArgumentOutOfRangeException(NameOf(height))
        If topWidth <= 0.0 Then topWidth = width

        Dim bottom As List(Of BridgeCustomBeamPoint)
        Dim top As List(Of BridgeCustomBeamPoint)
        Select Case preset
            Case BridgeCustomRackPreset.Circle
                ' Circle uses half the width as both radii, so depth has no effect; 24 points
                ' approximate the circle.
                bottom = RegularRing(width / 2.0, width / 2.0, 24)
                top = CloneRing(bottom)
            Case BridgeCustomRackPreset.Octagon
                ' Eight points on an ellipse with half-width and half-depth radii, starting at
                ' (width/2, 0), so the octagon has a vertex rather than a flat side on the Y axis.
                bottom = RegularRing(width / 2.0, depth / 2.0, 8)
                top = CloneRing(bottom)
            Case BridgeCustomRackPreset.Tapered
                bottom = RectangleRing(width, depth)
                ' Top depth follows the width ratio but never drops below 35% of the bottom depth.
                ' Example: width 2, depth 1, topWidth 1 gives 0.5; topWidth 0.5 would give 0.25,
                ' which is raised to 0.35.
                top = RectangleRing(topWidth, Math.Max(depth * topWidth / width, depth * 0.35))
            Case BridgeCustomRackPreset.Flared
                bottom = RectangleRing(width, depth)
                ' The top is at least 1.8 times the bottom width, so a flare appears even when
                ' topWidth is left at its default.
                top = RectangleRing(Math.Max(topWidth, width * 1.8), depth)
            Case BridgeCustomRackPreset.Inclined
                bottom = RectangleRing(width, depth)
                ' The top is shifted along section Y by inclination times height, for example 0.1
                ' × 5 = 0.5. Y later maps to the rotated radial direction, so the lean follows the
                ' rotation.
                top = OffsetRing(RectangleRing(topWidth, depth), inclination * height, 0.0)
            Case Else
                bottom = RectangleRing(width, depth)
                top = RectangleRing(topWidth, depth)
        End Select

        Dim definition = New BridgeCustomBeamDefinition()
        definition.Stations.Add(New BridgeCustomBeamStation With {.Position = 0.0, .Outer = bottom})
        ' The extra station repeats the bottom rectangle so the shaft stays straight up to 72% of
        ' the height and widens only between there and the top.
        If preset = BridgeCustomRackPreset.Flared Then
            definition.Stations.Add(New BridgeCustomBeamStation With {.Position = 0.72, .Outer = RectangleRing(width, depth)})
        End If
        definition.Stations.Add(New BridgeCustomBeamStation With {.Position = 1.0, .Outer = top})
        BridgeCustomBeamGeometry.Validate(definition)
        Return New BridgeCustomRackDefinition With {
            .Version = 1,
            .Name = PresetName(preset),
            .Preset = preset,
            .DesignHeight = height,
            .Definition = definition
        }
    End Function

    Public Shared Function CreateLocalMesh(definition As BridgeCustomRackDefinition,
                                           actualHeight As Double,
                                           rotationDegrees As Double) As BridgeCustomBeamMesh
        Validate(definition)
        RequireFinite(actualHeight, NameOf(actualHeight))
        RequireFinite(rotationDegrees, NameOf(rotationDegrees))
        ' The beam mesh runs along its own X axis for actualHeight, which may differ from
        ' DesignHeight.
        Dim mesh = BridgeCustomBeamGeometry.CreateMesh(definition.Definition, actualHeight)
        Dim angle = rotationDegrees * Math.PI / 180.0
        Dim cosine = Math.Cos(angle)
        Dim sine = Math.Sin(angle)
        Dim result = New BridgeCustomBeamMesh()
        For Each item In mesh.Vertices
            ' Beam X becomes local Z, the vertical, and the section Y/Z is rotated about that
            ' vertical. Example: at 90° a point (x, 1, 0) maps to (-0, 1, x); at 0° it maps to (0,
            ' 1, x) unchanged.
            result.Vertices.Add(New Vector3D(item.Y * cosine - item.Z * sine, item.Y * sine + item.Z * cosine, item.X))
        Next
        CopyTriangles(mesh, result)
        Return result
    End Function

    Public Shared Function CreateWorldMesh(definition As BridgeCustomRackDefinition,
                                           bottom As Vector3D,
                                           top As Vector3D,
                                           rotationDegrees As Double) As BridgeCustomBeamMesh
        RequireFinite(bottom, NameOf(bottom))
        RequireFinite(top, NameOf(top))
        RequireFinite(rotationDegrees, NameOf(rotationDegrees))
        Dim axis = top - bottom
        Dim length = axis.Length
        If length <= Tolerance Then Throw New ArgumentException("Ось стойки имеет нулевую длину.")
        axis.Normalize()

        Dim angle = rotationDegrees * Math.PI / 180.0
        Dim radial = New Vector3D(Math.Cos(angle), Math.Sin(angle), 0.0)
        ' Removes the axis component from the heading so radial is perpendicular to the axis. For
        ' a vertical axis this leaves the heading unchanged.
        radial -= axis * Vector3D.Dot(radial, axis)
        ' The heading collapses when the axis lies along it. The fallback crosses UnitZ with the
        ' axis, or UnitY when the axis is nearly vertical, to avoid a second zero cross product.
        If radial.Length <= Tolerance Then radial = Vector3D.Cross(If(Math.Abs(axis.Z) < 0.99, Vector3D.UnitZ, Vector3D.UnitY), axis)
        radial.Normalize()
        ' Axis, radial and tangent form a right-handed orthonormal frame. Section Y maps to radial
        ' and section Z maps to tangent.
        Dim tangent = Vector3D.Cross(axis, radial)
        tangent.Normalize()

        Validate(definition)
        ' The mesh is stretched to the actual distance between the two points; DesignHeight plays
        ' no part here.
        Dim mesh = BridgeCustomBeamGeometry.CreateMesh(definition.Definition, length)
        Dim result = New BridgeCustomBeamMesh()
        For Each item In mesh.Vertices
            ' Each beam vertex is placed at bottom, moved along the axis by its X and across the
            ' section by its Y and Z.
            result.Vertices.Add(bottom + axis * item.X + radial * item.Y + tangent * item.Z)
        Next
        CopyTriangles(mesh, result)
        Return result
    End Function

    Public Shared Function EndRing(definition As BridgeCustomRackDefinition,
                                   bottom As Vector3D,
                                   top As Vector3D,
                                   rotationDegrees As Double,
                                   useTop As Boolean) As List(Of Vector3D)
        ' Builds the same frame as CreateWorldMesh, so the returned ring matches the end vertices
        ' of that mesh for equal arguments.
        Validate(definition)
        RequireFinite(bottom, NameOf(bottom))
        RequireFinite(top, NameOf(top))
        RequireFinite(rotationDegrees, NameOf(rotationDegrees))
        Dim axis = top - bottom
        Dim length = axis.Length
        If length <= Tolerance Then Throw New ArgumentException("Ось стойки имеет нулевую длину.")
        axis.Normalize()

        Dim angle = rotationDegrees * Math.PI / 180.0
        Dim radial = New Vector3D(Math.Cos(angle), Math.Sin(angle), 0.0)
        radial -= axis * Vector3D.Dot(radial, axis)
        If radial.Length <= Tolerance Then radial = Vector3D.Cross(If(Math.Abs(axis.Z) < 0.99, Vector3D.UnitZ, Vector3D.UnitY), axis)
        radial.Normalize()
        Dim tangent = Vector3D.Cross(axis, radial)
        tangent.Normalize()

        ' The first or last station is taken, and its Position is treated as a fraction of the
        ' axis length.
        Dim station = If(
            useTop,
            definition.Definition.Stations(definition.Definition.Stations.Count - 1),
            definition.Definition.Stations(0))
        ' For presets the positions are 0 and 1, so the origin lands exactly on bottom or top.
        Dim origin = bottom + axis * (station.Position * length)
        Return station.Outer.Select(Function(point) origin + radial * point.Y + tangent * point.Z).ToList()
    End Function

    Public Shared Function ProjectedExtents(definition As BridgeCustomRackDefinition,
                                            rotationDegrees As Double,
                                            directionX As Double,
                                            directionY As Double) As BridgeCustomRackProjectedExtents
        RequireFinite(rotationDegrees, NameOf(rotationDegrees))
        RequireFinite(directionX, NameOf(directionX))
        RequireFinite(directionY, NameOf(directionY))
        ' Normalizes the plan direction. Example: (3, 4) becomes (0.6, 0.8).
        Dim length = Math.Sqrt(directionX * directionX + directionY * directionY)
        If length <= Tolerance Then Throw New ArgumentException("Направление проекции имеет нулевую длину.")
        directionX /= length
        directionY /= length
        ' Extents are measured on the local mesh at the design height with the given rotation.
        Dim mesh = CreateLocalMesh(definition, definition.DesignHeight, rotationDegrees)
        ' Each vertex is projected onto the horizontal direction, and its vertical Z is ignored.
        ' Min and max then give the span along that direction.
        Dim values = mesh.Vertices.Select(Function(point) point.X * directionX + point.Y * directionY)
        Return New BridgeCustomRackProjectedExtents With {.Minimum = values.Min(), .Maximum = values.Max()}
    End Function

    ''' <summary>
    ''' Checks run in order: not null, version 1, a defined preset, a finite positive design height,
    ''' outlines present, beam-level validation, and finally no station with holes.
    ''' </summary>
    Public Shared Sub Validate(definition As BridgeCustomRackDefinition)
        If definition Is Nothing Then Throw New ArgumentNullException(NameOf(definition))
        If definition.Version <> 1 Then Throw New ArgumentException("Версия описания стойки не поддерживается.", NameOf(definition))
        If Not [Enum].IsDefined(GetType(BridgeCustomRackPreset), definition.Preset) Then Throw New ArgumentException("Шаблон стойки не поддерживается.", NameOf(definition))
        RequireFinite(definition.DesignHeight, NameOf(definition.DesignHeight))
        If definition.DesignHeight <= 0.0 Then Throw New ArgumentException("Высота стойки должна быть положительной.", NameOf(definition))
        If definition.Definition Is Nothing Then Throw New ArgumentException("Контуры стойки не заданы.", NameOf(definition))
        BridgeCustomBeamGeometry.Validate(definition.Definition)
        If definition.Definition.Stations.Any(Function(station) station.Holes IsNot Nothing AndAlso station.Holes.Count > 0) Then
            Throw New ArgumentException("Внутренние отверстия в пользовательской стойке пока не поддерживаются.", NameOf(definition))
        End If
    End Sub

    ''' <summary>
    ''' Corners run counterclockwise in the Y-Z plane from (-w/2, -d/2), with the rectangle centred
    ''' on the origin.
    ''' </summary>
    Private Shared Function RectangleRing(width As Double, depth As Double) As List(Of BridgeCustomBeamPoint)
        Dim halfWidth = width / 2.0
        Dim halfDepth = depth / 2.0
        Return New List(Of BridgeCustomBeamPoint) From {
            New BridgeCustomBeamPoint(-halfWidth, -halfDepth),
            New BridgeCustomBeamPoint(halfWidth, -halfDepth),
            New BridgeCustomBeamPoint(halfWidth, halfDepth),
            New BridgeCustomBeamPoint(-halfWidth, halfDepth)
        }
    End Function

    Private Shared Function RegularRing(radiusY As Double, radiusZ As Double, count As Integer) As List(Of BridgeCustomBeamPoint)
        Dim result = New List(Of BridgeCustomBeamPoint)()
        For i = 0 To count - 1
            ' Angles are evenly spaced, for example 45° steps when count is 8.
            Dim angle = 2.0 * Math.PI * i / count
            result.Add(New BridgeCustomBeamPoint(radiusY * Math.Cos(angle), radiusZ * Math.Sin(angle)))
        Next
        Return result
    End Function

    Private Shared Function CloneRing(source As IEnumerable(Of BridgeCustomBeamPoint)) As List(Of BridgeCustomBeamPoint)
        ' Creates new point instances so the top and bottom stations do not share point objects.
        Return source.Select(Function(point) New BridgeCustomBeamPoint(point.Y, point.Z)).ToList()
    End Function

    Private Shared Function OffsetRing(source As IEnumerable(Of BridgeCustomBeamPoint), offsetY As Double, offsetZ As Double) As List(Of BridgeCustomBeamPoint)
        Return source.Select(Function(point) New BridgeCustomBeamPoint(point.Y + offsetY, point.Z + offsetZ)).ToList()
    End Function

    ''' <summary>
    ''' Display name stored in the definition. Any value not listed, including the plain rectangle,
    ''' gets the rectangular name.
    ''' </summary>
    Private Shared Function PresetName(preset As BridgeCustomRackPreset) As String
        Select Case preset
            Case BridgeCustomRackPreset.Circle
                Return "Круглая"
            Case BridgeCustomRackPreset.Octagon
                Return "Восьмигранная"
            Case BridgeCustomRackPreset.Tapered
                Return "Уширенная"
            Case BridgeCustomRackPreset.Flared
                Return "Молотковая"
            Case BridgeCustomRackPreset.Inclined
                Return "Наклонная"
            Case Else
                Return "Прямоугольная"
        End Select
    End Function

    ''' <summary>
    ''' Vertex order is preserved by both mesh methods, so the triangle indices stay valid; kind and
    ''' surface patch identity are carried over as well.
    ''' </summary>
    Private Shared Sub CopyTriangles(source As BridgeCustomBeamMesh, target As BridgeCustomBeamMesh)
        For Each item In source.Triangles
            Dim triangle = New BridgeCustomBeamTriangle(item.A, item.B, item.C, item.Kind)
            triangle.SurfacePatchIdentity = item.SurfacePatchIdentity
            target.Triangles.Add(triangle)
        Next
    End Sub

    ''' <summary>
    ''' Every component is checked, and any failure reports the vector's parameter name.
    ''' </summary>
    Private Shared Sub RequireFinite(point As Vector3D, parameterName As String)
        RequireFinite(point.X, parameterName)
        RequireFinite(point.Y, parameterName)
        RequireFinite(point.Z, parameterName)
    End Sub

    Private Shared Sub RequireFinite(value As Double, parameterName As String)
        ' Both NaN and either infinity are rejected. Zero and negative values pass here and are
        ' range-checked by callers where needed.
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
            Throw New ArgumentOutOfRangeException(parameterName, "Значение должно быть конечным.")
        End If
    End Sub

End Class
