' Builds positioned 3D entities for stair parts: a triangular wedge with vertical edges as a
' closed B-rep solid, a square-section bar as a Phong-shaded triangle mesh, and components given
' as vertex and face lists as a compound of solids, optionally rotated by a world frame. Every
' path first checks that points are finite and within single-precision range. Faces are then built
' by AddTriangle and AddQuad, which turn each triangle to face away from a center point. For
' solids, the code checks that the shell is closed, flips it if its volume is negative, and
' compares that volume with an independently computed value. Each result is a DwgModel3DElement
' whose Position is an origin point, with the geometry stored relative to that point.
Imports Topomatic.Cad.Foundation
Imports Topomatic.Cad.Foundation.Brep
Imports Topomatic.Visualization
Imports Topomatic.Visualization.Geometry
Imports Topomatic.Visualization.Runtime

Friend NotInheritable Class BridgeConeStairMaterialFactory
    ''' <summary>
    ''' Coordinates are capped at the largest Single value so they stay representable when mesh
    ''' positions and normals are narrowed with CSng.
    ''' </summary>
    Private Shared ReadOnly NativeFloatLimit As Double = Single.MaxValue

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Expects exactly three top and three bottom points paired by index, each pair sharing X and Y
    ''' with the top strictly higher. The result is a six-vertex prism whose top may be tilted.
    ''' </summary>
    Friend Shared Function CreateWedgeEntity(name As String, top As List(Of Vector3D), bottom As List(Of Vector3D), color As Color) As DwgModel3DElement
        If top Is Nothing OrElse bottom Is Nothing OrElse top.Count <> 3 OrElse bottom.Count <> 3 Then Throw New InvalidOperationException("Треугольный элемент тела лестницы повреждён.")
        For Each point In top.Concat(bottom)
            RequireFinitePoint(point, NativeFloatLimit, "Точка тела лестницы")
        Next
        Dim origin = top(0)
        Dim bottomLocal As New List(Of Vector3D)()
        Dim topLocal As New List(Of Vector3D)()
        Dim heights As New List(Of Double)()
        For index = 0 To 2
            ' Vertical edges are tested by exact equality of X and Y, so even a rounding
            ' difference in a pair is rejected.
            If Not top(index).X = bottom(index).X OrElse Not top(index).Y = bottom(index).Y Then Throw New InvalidOperationException("Парные точки тела лестницы не образуют вертикальные рёбра.")
            Dim height = top(index).Z - bottom(index).Z
            If Not IsFinite(height) OrElse height <= 0.0 Then Throw New InvalidOperationException("Толщина тела лестницы должна быть положительной.")
            ' Both rings are shifted so that top(0) lands at zero, and that point becomes the
            ' entity Position. AddTriangle turns each face against the center, so which ring is
            ' capped first does not decide the outward direction.
            Dim localBottom = top(index) - origin
            Dim localTop = bottom(index) - origin
            RequireFinitePoint(localBottom, Double.MaxValue, "Локальная точка тела лестницы")
            RequireFinitePoint(localTop, Double.MaxValue, "Локальная точка тела лестницы")
            bottomLocal.Add(localBottom)
            topLocal.Add(localTop)
            heights.Add(height)
        Next

        Dim points = New List(Of Vector3D)()
        points.AddRange(bottomLocal)
        points.AddRange(topLocal)
        Dim triangles As New List(Of Vector3D())()
        ' The average of the six vertices of a convex prism lies inside it, so "away from center"
        ' means outward for every face.
        Dim center = points.Aggregate(Vector3D.Empty, Function(value, point) value + point) / CDbl(points.Count)
        AddTriangle(triangles, bottomLocal(0), bottomLocal(1), bottomLocal(2), center)
        AddTriangle(triangles, topLocal(0), topLocal(2), topLocal(1), center)
        For index = 0 To 2
            Dim nextIndex = (index + 1) Mod 3
            AddQuad(triangles, bottomLocal(index), topLocal(index), topLocal(nextIndex), bottomLocal(nextIndex), center)
        Next

        Dim solidShell As New Topomatic.Cad.Foundation.Brep.Shell()
        For Each triangle In triangles
            Topomatic.Cad.Foundation.Brep.Tools.AddFace(solidShell, triangle.ToList())
        Next
        ' Two caps plus three quads split in two give 8 triangles. Three ring edges per cap, three
        ' vertical edges and three quad diagonals give 12 edges over 6 vertices (6 − 12 + 8 = 2).
        ' Requiring every edge to touch exactly two faces proves that the shell is closed.
        If solidShell.Faces.Count() <> 8 OrElse solidShell.Edges.Count() <> 12 OrElse solidShell.Vertices.Count() <> 6 OrElse solidShell.Edges.Any(Function(edge) edge.FacesCount <> 2) OrElse Not Topomatic.Cad.Foundation.Brep.Tools.IsSolid(solidShell) Then Throw New InvalidOperationException("Не удалось создать замкнутое тело лестницы.")

        Dim volume As Double
        Dim centerOfVolume, inertiaTensor, centerOfArea As Vector3D
        ' The sign of the volume follows the shell's face orientation. A negative result means the
        ' faces point inward, so the shell is flipped and measured again.
        Topomatic.Cad.Foundation.Brep.Tools.MassProperties(solidShell, volume, centerOfVolume, inertiaTensor, centerOfArea)
        If Not IsFinite(volume) OrElse volume = 0.0 Then Throw New InvalidOperationException("Тело лестницы имеет нулевой объём.")
        If volume < 0.0 Then
            Topomatic.Cad.Foundation.Brep.Tools.Flip(solidShell)
            Topomatic.Cad.Foundation.Brep.Tools.MassProperties(solidShell, volume, centerOfVolume, inertiaTensor, centerOfArea)
        End If
        If Not IsFinite(volume) OrElse volume <= 0.0 Then Throw New InvalidOperationException("Не удалось ориентировать тело лестницы.")

        ' This is the 2D cross product of two base edges, which is twice the signed triangle area.
        ' For example, (0,0), (2,0) and (0,3) give 2·3 − 0·0 = 6, so the area is 3.
        Dim baseArea = (bottomLocal(1).X - bottomLocal(0).X) * (bottomLocal(2).Y - bottomLocal(0).Y) - (bottomLocal(1).Y - bottomLocal(0).Y) * (bottomLocal(2).X - bottomLocal(0).X)
        ' A triangular prism cut by a plane has volume equal to its base area times the mean of
        ' its three edge heights. Dividing each height before adding them keeps the sum from
        ' overflowing.
        Dim averageHeight = heights(0) / 3.0 + heights(1) / 3.0 + heights(2) / 3.0
        Dim expectedVolume = Math.Abs(baseArea) * 0.5 * averageHeight
        ' The B-rep volume must match the formula within a relative tolerance of 1e-7 of the
        ' larger value.
        If Not IsFinite(expectedVolume) OrElse expectedVolume <= 0.0 OrElse Math.Abs(volume - expectedVolume) > Math.Max(volume, expectedVolume) * 0.0000001 Then Throw New InvalidOperationException("Объём тела лестницы не совпадает с расчётным.")
        Dim element As New StaticSolidElement(name, "SmdxElement", New ImProperties(), solidShell, New ImDocuments()) With {.Origin = Vector3D.Empty}
        element.Color = color
        Return New DwgModel3DElement() With {.Position = origin, .Element = element}
    End Function

    ''' <summary>
    ''' Builds a bar of square cross-section with side size, running from first to last, as a mesh
    ''' rather than a B-rep solid.
    ''' </summary>
    Friend Shared Function CreateBarEntity(name As String, first As Vector3D, last As Vector3D, size As Double, color As Color) As DwgModel3DElement
        RequireFinitePoint(first, NativeFloatLimit, "Начало стержня перил")
        RequireFinitePoint(last, NativeFloatLimit, "Конец стержня перил")
        If Not IsFinite(size) OrElse size <= 0.0 OrElse size > NativeFloatLimit Then Throw New InvalidOperationException("Размер стержня перил выходит за допустимый диапазон.")

        Dim axis = last - first
        Dim length = axis.Length
        If Not IsFinite(length) OrElse length <= 0.000001 Then Throw New InvalidOperationException("Стержень перил вырожден.")
        axis /= length
        ' The helper axis must not be near-parallel to the bar axis. For a vertical bar, axis
        ' (0,0,1) has |Z| = 1 ≥ 0.9, so the X axis is chosen instead.
        Dim helper = If(Math.Abs(axis.Z) < 0.9, New Vector3D(0.0, 0.0, 1.0), New Vector3D(1.0, 0.0, 0.0))
        Dim lateral = Vector3D.Cross(axis, helper)
        Dim lateralLength = lateral.Length
        If Not IsFinite(lateralLength) OrElse lateralLength <= 0.000001 Then Throw New InvalidOperationException("Не удалось определить поперечную ось перил.")
        lateral /= lateralLength
        ' Lateral and axis are unit and perpendicular, so their cross product is already nearly
        ' unit. Normalizing it again only removes rounding error.
        Dim vertical = Vector3D.Cross(lateral, axis)
        Dim verticalLength = vertical.Length
        If Not IsFinite(verticalLength) OrElse verticalLength <= 0.000001 Then Throw New InvalidOperationException("Не удалось определить вертикальную ось перил.")
        vertical /= verticalLength
        ' Half-size offsets on each side make the cross-section exactly size by size.
        lateral *= size * 0.5
        vertical *= size * 0.5

        ' Corners 0–3 circle the first end and corners 4–7 circle the last end in the same order,
        ' so index i and index i+4 form a lengthwise edge.
        Dim corners = {first - lateral - vertical, first + lateral - vertical, first + lateral + vertical, first - lateral + vertical, last - lateral - vertical, last + lateral - vertical, last + lateral + vertical, last - lateral + vertical}
        Dim center = (first + last) * 0.5
        Dim triangles As New List(Of Vector3D())()
        ' The two end caps are followed by four side faces. The midpoint of the bar is the
        ' interior reference point that AddTriangle uses to orient each face outward.
        AddQuad(triangles, corners(0), corners(3), corners(2), corners(1), center)
        AddQuad(triangles, corners(4), corners(5), corners(6), corners(7), center)
        AddQuad(triangles, corners(0), corners(1), corners(5), corners(4), center)
        AddQuad(triangles, corners(1), corners(2), corners(6), corners(5), center)
        AddQuad(triangles, corners(2), corners(3), corners(7), corners(6), center)
        AddQuad(triangles, corners(3), corners(0), corners(4), corners(7), center)
        Return CreateEntity(name, triangles, color)
    End Function

    ''' <summary>
    ''' Without a frame, vertices are stored relative to the first vertex of the first solid, and
    ''' the entity is placed at that same point. The geometry therefore keeps its input coordinates.
    ''' </summary>
    Friend Shared Function CreateComponentEntity(name As String, component As BridgeConeStairComponentGeometry, color As Color) As DwgModel3DElement
        Dim basePoint = RequireComponentBase(component, name)
        Return CreateComponentEntity(name, component, basePoint, basePoint, Nothing, color)
    End Function

    ''' <summary>
    ''' With a frame, the base point is mapped to world coordinates for placement, and each vertex
    ''' is rotated in plan by the frame axes with Z unchanged.
    ''' </summary>
    Friend Shared Function CreateComponentEntity(name As String, component As BridgeConeStairComponentGeometry, frame As BridgeConeWorldFrame, color As Color) As DwgModel3DElement
        Dim basePoint = RequireComponentBase(component, name)
        RequireFiniteFrame(frame)
        Dim worldPoint = frame.ToWorld(basePoint.X, basePoint.Y, basePoint.Z)
        RequireFinitePoint(worldPoint, NativeFloatLimit, "Мировая базовая точка компонента лестницы")
        Return CreateComponentEntity(name, component, basePoint, worldPoint, frame, color)
    End Function

    ''' <summary>
    ''' The base point is always the first vertex of the first solid, so the component needs at
    ''' least one solid with at least one vertex.
    ''' </summary>
    Private Shared Function RequireComponentBase(component As BridgeConeStairComponentGeometry, name As String) As Vector3D
        If component Is Nothing Then Throw New ArgumentNullException(NameOf(component))
        If component.Solids Is Nothing OrElse component.Solids.Count = 0 Then Throw New InvalidOperationException("Компонент лестницы «" & name & "» не содержит тел.")
        If component.Solids(0) Is Nothing OrElse component.Solids(0).Vertices Is Nothing OrElse component.Solids(0).Vertices.Count = 0 Then Throw New InvalidOperationException("Компонент лестницы «" & name & "» содержит повреждённое тело.")
        Dim vertex = component.Solids(0).Vertices(0)
        Dim basePoint = New Vector3D(vertex.X, vertex.Y, vertex.Z)
        RequireFinitePoint(basePoint, NativeFloatLimit, "Базовая точка компонента лестницы")
        Return basePoint
    End Function

    ''' <summary>
    ''' Each solid becomes its own StaticSolidElement with a 1-based display number, stored under a
    ''' 0-based "solid:" key at zero offset within the compound.
    ''' </summary>
    Private Shared Function CreateComponentEntity(name As String, component As BridgeConeStairComponentGeometry, basePoint As Vector3D, origin As Vector3D, frame As BridgeConeWorldFrame, color As Color) As DwgModel3DElement
        Dim result As New Compound3DElement(name, "SmdxElement", New ImProperties(), New ImDocuments())
        For solidIndex = 0 To component.Solids.Count - 1
            Dim componentShell = CreateValidatedComponentShell(component.Solids(solidIndex), basePoint, name, frame)
            Dim element As New StaticSolidElement(name & " · " & (solidIndex + 1).ToString(), "SmdxElement", New ImProperties(), componentShell, New ImDocuments()) With {.Origin = Vector3D.Empty}
            element.Color = color
            result.Add("solid:" & solidIndex.ToString(), element, Vector3D.Empty)
        Next
        Return New DwgModel3DElement() With {.Position = origin, .Element = result}
    End Function

    Private Shared Function CreateValidatedComponentShell(solid As BridgeConeStairSolidGeometry, origin As Vector3D, name As String, Optional frame As BridgeConeWorldFrame = Nothing) As Topomatic.Cad.Foundation.Brep.Shell
        If solid Is Nothing OrElse solid.Vertices Is Nothing OrElse solid.Vertices.Count < 4 OrElse solid.Faces Is Nothing OrElse solid.Faces.Count < 4 Then Throw New InvalidOperationException("Тело компонента лестницы «" & name & "» повреждено.")
        Dim points = New List(Of Vector3D)()
        For Each point In solid.Vertices
            Dim localX = point.X - origin.X
            Dim localY = point.Y - origin.Y
            Dim localZ = point.Z - origin.Z
            Dim local As Vector3D
            If frame Is Nothing Then
                local = New Vector3D(localX, localY, localZ)
            Else
                ' Local X is taken along the outward axis and local Y along the right axis, mixed
                ' into plan coordinates. Only the frame axes are used here; placement comes from
                ' the caller's origin.
                local = New Vector3D(frame.OutwardX * localX + frame.RightX * localY, frame.OutwardY * localX + frame.RightY * localY, localZ)
            End If
            RequireFinitePoint(local, NativeFloatLimit, "Локальная точка компонента лестницы")
            points.Add(local)
        Next
        Dim solidShell As New Topomatic.Cad.Foundation.Brep.Shell()
        For Each facePoints In solid.Faces
            ' A face needs at least three distinct vertex indices, all within the vertex list.
            If facePoints Is Nothing OrElse facePoints.Length < 3 OrElse facePoints.Distinct().Count() <> facePoints.Length OrElse facePoints.Any(Function(index) index < 0 OrElse index >= points.Count) Then Throw New InvalidOperationException("Грань компонента лестницы «" & name & "» повреждена.")
            Dim faceGeometry = facePoints.Select(Function(index) points(index)).ToList()
            ' Only the first three points of each face are tested for collinearity.
            If FaceNormal(faceGeometry(0), faceGeometry(1), faceGeometry(2)).Length <= 0.000000001 Then Throw New InvalidOperationException("Грань компонента лестницы «" & name & "» вырождена.")
            Topomatic.Cad.Foundation.Brep.Tools.AddFace(solidShell, faceGeometry)
        Next
        ' The shell is accepted only if it has edges and every edge is shared by exactly two
        ' faces.
        If solidShell.Edges.Count() = 0 OrElse solidShell.Edges.Any(Function(edge) edge.FacesCount <> 2) OrElse Not Topomatic.Cad.Foundation.Brep.Tools.IsSolid(solidShell) Then Throw New InvalidOperationException("Не удалось создать замкнутое тело компонента лестницы «" & name & "».")
        Dim volume As Double
        Dim centerOfVolume, inertiaTensor, centerOfArea As Vector3D
        Topomatic.Cad.Foundation.Brep.Tools.MassProperties(solidShell, volume, centerOfVolume, inertiaTensor, centerOfArea)
        If Not IsFinite(volume) OrElse volume = 0.0 Then Throw New InvalidOperationException("Тело компонента лестницы «" & name & "» имеет нулевой объём.")
        If volume < 0.0 Then
            Topomatic.Cad.Foundation.Brep.Tools.Flip(solidShell)
            Topomatic.Cad.Foundation.Brep.Tools.MassProperties(solidShell, volume, centerOfVolume, inertiaTensor, centerOfArea)
        End If
        ' The expected volume comes from the input solid, and the tolerance here is looser than
        ' the wedge's, at 1e-6 relative. For example, 2.0 against 2.000001 differs by 1e-6, which
        ' is within 2.000001e-6 and passes.
        If Not IsFinite(volume) OrElse volume <= 0.0 OrElse Not IsFinite(solid.Volume) OrElse solid.Volume <= 0.0 OrElse Math.Abs(volume - solid.Volume) > Math.Max(volume, solid.Volume) * 0.000001 Then
            ' G17 with the invariant culture writes all digits with a dot decimal separator, so
            ' the exact values can be read back from the message.
            Dim relativeError = Math.Abs(volume - solid.Volume) / Math.Max(volume, solid.Volume)
            Throw New InvalidOperationException("Объём компонента лестницы «" & name & "» не совпадает с расчётным: actual=" & volume.ToString("G17", Globalization.CultureInfo.InvariantCulture) & "; expected=" & solid.Volume.ToString("G17", Globalization.CultureInfo.InvariantCulture) & "; relativeError=" & relativeError.ToString("G17", Globalization.CultureInfo.InvariantCulture) & ".")
        End If
        Return solidShell
    End Function

    ''' <summary>
    ''' The frame origin is tested against the Double range, which in practice only rejects NaN and
    ''' infinity. Only the four plan axis components are tested for the axes.
    ''' </summary>
    Private Shared Sub RequireFiniteFrame(frame As BridgeConeWorldFrame)
        If frame Is Nothing Then Throw New ArgumentNullException(NameOf(frame))
        RequireFinitePoint(frame.Origin, Double.MaxValue, "Начало системы координат компонента лестницы")
        If Not IsFinite(frame.OutwardX) OrElse Not IsFinite(frame.OutwardY) OrElse Not IsFinite(frame.RightX) OrElse Not IsFinite(frame.RightY) Then
            Throw New InvalidOperationException("Оси системы координат компонента лестницы содержат недопустимые значения.")
        End If
    End Sub

    ''' <summary>
    ''' The mesh is drawn flat-shaded: each triangle gets three unshared vertices carrying its own
    ''' face normal. Positions are stored relative to the first point of the first triangle, which
    ''' also becomes the entity Position.
    ''' </summary>
    Private Shared Function CreateEntity(name As String, triangles As List(Of Vector3D()), color As Color) As DwgModel3DElement
        If triangles.Count = 0 Then Throw New InvalidOperationException("Модель «" & name & "» не содержит граней.")
        Dim origin = triangles(0)(0)
        Dim model As New GeometryModel3D()
        ' Ambient is the color divided by 1020, a quarter of the diffuse strength; specular is
        ' fixed and low.
        model.Materials.Add("stair", New PhongMaterial() With {.Ambient = New Topomatic.Cad.Foundation.Vector3F(color.R / 1020.0F, color.G / 1020.0F, color.B / 1020.0F), .Diffuse = New Topomatic.Cad.Foundation.Vector3F(color.R / 255.0F, color.G / 255.0F, color.B / 255.0F), .Specular = New Topomatic.Cad.Foundation.Vector3F(0.12F, 0.12F, 0.12F), .SpecularLevel = 0.15F, .Shininess = 0.1F, .Transparency = 0.0F, .Shading = ShadeType.Phong})
        Dim mesh As New MeshGeometry3D()
        Dim group As New MaterialGroup() With {.Material = "stair"}
        For triangleIndex = 0 To triangles.Count - 1
            Dim triangle = triangles(triangleIndex)
            Dim normal = FaceNormal(triangle(0), triangle(1), triangle(2))
            Dim triangleOffset = mesh.Positions.Count
            For Each point In triangle
                Dim p = point - origin
                RequireFinitePoint(p, NativeFloatLimit, "Локальная координата лестницы")
                mesh.Positions.Add(New Topomatic.Cad.Foundation.Vector3F(CSng(p.X), CSng(p.Y), CSng(p.Z)))
                mesh.Normals.Add(New Topomatic.Cad.Foundation.Vector3F(CSng(normal.X), CSng(normal.Y), CSng(normal.Z)))
                ' Texture coordinates are the plain XY projection of each local point.
                mesh.TextureCoordinates.Add(New Topomatic.Cad.Foundation.Vector2F(CSng(p.X), CSng(p.Y)))
            Next
            mesh.TriangleIndices.Add(New Topomatic.Visualization.Geometry.Face(triangleOffset, triangleOffset + 1, triangleOffset + 2))
            ' Group indices are 16-bit, so more than 65536 triangles would overflow CUShort. A bar
            ' uses 12.
            group.AddIndex(CUShort(triangleIndex))
        Next
        mesh.Groups.Add(group)
        model.Meshes.Add("stair", mesh)
        Dim element As New Static3DElement(name, "SmdxElement", New ImProperties(), model, New ImDocuments())
        Return New DwgModel3DElement() With {.Position = origin, .Element = element}
    End Function

    ''' <summary>
    ''' Splits the quad along the first-to-third diagonal into two triangles.
    ''' </summary>
    Private Shared Sub AddQuad(target As List(Of Vector3D()), first As Vector3D, second As Vector3D, third As Vector3D, fourth As Vector3D, center As Vector3D)
        AddTriangle(target, first, second, third, center)
        AddTriangle(target, first, third, fourth, center)
    End Sub

    ''' <summary>
    ''' Rejects degenerate triangles, then keeps the given winding if the normal points away from
    ''' center and swaps the last two points otherwise.
    ''' </summary>
    Private Shared Sub AddTriangle(target As List(Of Vector3D()), first As Vector3D, second As Vector3D, third As Vector3D, center As Vector3D)
        Dim normal = Vector3D.Cross(second - first, third - first)
        If Not IsFinite(normal.Length) OrElse normal.Length <= 0.000000001 Then Throw New InvalidOperationException("Обязательная грань лестницы вырождена.")
        Dim faceCenter = (first + second + third) / 3.0
        If Vector3D.Dot(normal, faceCenter - center) < 0.0 Then
            target.Add(New Vector3D() {first, third, second})
        Else
            target.Add(New Vector3D() {first, second, third})
        End If
    End Sub

    ''' <summary>
    ''' Returns the unit normal of a triangle, rejecting cross products of length 1e-9 or less.
    ''' </summary>
    Private Shared Function FaceNormal(first As Vector3D, second As Vector3D, third As Vector3D) As Vector3D
        Dim normal = Vector3D.Cross(second - first, third - first)
        If Not IsFinite(normal.Length) OrElse normal.Length <= 0.000000001 Then Throw New InvalidOperationException("Нормаль грани лестницы вырождена.")
        Return normal / normal.Length
    End Function

    ''' <summary>
    ''' Rejects any point with a NaN or infinite coordinate, or a coordinate whose magnitude exceeds
    ''' the given limit.
    ''' </summary>
    Private Shared Sub RequireFinitePoint(point As Vector3D, maximumMagnitude As Double, caption As String)
        If Not IsFinite(point.X) OrElse Not IsFinite(point.Y) OrElse Not IsFinite(point.Z) OrElse Math.Abs(point.X) > maximumMagnitude OrElse Math.Abs(point.Y) > maximumMagnitude OrElse Math.Abs(point.Z) > maximumMagnitude Then Throw New InvalidOperationException(caption & " выходит за допустимый диапазон.")
    End Sub

    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

End Class
