' Builds a closed, shaded 3D model from two matching grids of nodes: the top and bottom surfaces,
' side walls along the first and last columns, and end caps across the first and last rows. The
' mesh encloses the volume between the grids. CreateGridEntity collects triangles through AddQuad
' and AddTriangle. AddTriangle turns each face to point away from the average of all nodes. The
' triangles are then packed into single-precision meshes placed relative to the first top node, so
' CreateGridEntity needs nothing from the caller beyond the two grids.
Imports Topomatic.Cad.Foundation
Imports Topomatic.Visualization
Imports Topomatic.Visualization.Geometry
Imports Topomatic.Visualization.Runtime

''' <summary>
''' Построение Static3D-модели конуса у подошвы моста по сеткам узлов.
''' </summary>
Friend NotInheritable Class BridgeConeDesignMaterialFactory
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Создаёт замкнутую Static3D-модель между верхней и нижней сетками узлов.
    ''' </summary>
    Friend Shared Function CreateGridEntity(name As String, top As List(Of List(Of Vector3D)), bottom As List(Of List(Of Vector3D)), color As System.Drawing.Color) As DwgModel3DElement
        ' Both grids must be rectangular and the same size, with at least two rows and two
        ' columns, so that every index used below exists.
        If top Is Nothing OrElse bottom Is Nothing OrElse top.Count < 2 OrElse top.Count <> bottom.Count OrElse
           top(0).Count < 2 OrElse top.Any(Function(row) row.Count <> top(0).Count) OrElse bottom.Any(Function(row) row.Count <> top(0).Count) Then
            Throw New InvalidOperationException($"Недостаточно узлов для модели «{name}».")
        End If

        ' The average of all top and bottom nodes serves as an inside reference point, and
        ' AddTriangle orients every face away from it.
        Dim center As Vector3D = Vector3D.Empty
        Dim sampleCount As Integer
        For row As Integer = 0 To top.Count - 1
            For column As Integer = 0 To top(row).Count - 1
                center += top(row)(column)
                center += bottom(row)(column)
                sampleCount += 2
            Next
        Next
        center /= CDbl(sampleCount)

        Dim triangles As List(Of Vector3D()) = New List(Of Vector3D())()
        ' For a 3-row, 4-column grid this adds 2×3 quads on top, 2×3 on the bottom and 2×2 on the
        ' two side walls; the caps below add 2×3 more. That makes 22 quads, or at most 44
        ' triangles.
        For ring As Integer = 0 To top.Count - 2
            For column As Integer = 0 To top(ring).Count - 2
                AddQuad(triangles, top(ring)(column), top(ring + 1)(column), top(ring + 1)(column + 1), top(ring)(column + 1), center)
                AddQuad(triangles, bottom(ring)(column), bottom(ring)(column + 1), bottom(ring + 1)(column + 1), bottom(ring + 1)(column), center)
            Next
            AddQuad(triangles, top(ring)(0), bottom(ring)(0), bottom(ring + 1)(0), top(ring + 1)(0), center)
            Dim lastColumn = top(ring).Count - 1
            AddQuad(triangles, top(ring)(lastColumn), top(ring + 1)(lastColumn), bottom(ring + 1)(lastColumn), bottom(ring)(lastColumn), center)
        Next

        Dim lastRing = top.Count - 1
        For column As Integer = 0 To top(0).Count - 2
            AddQuad(triangles, top(0)(column), top(0)(column + 1), bottom(0)(column + 1), bottom(0)(column), center)
            AddQuad(triangles, top(lastRing)(column), bottom(lastRing)(column), bottom(lastRing)(column + 1), top(lastRing)(column + 1), center)
        Next

        ' Reached only when every quad was degenerate, for example when the top and bottom grids
        ' coincide.
        If triangles.Count = 0 Then
            Throw New InvalidOperationException($"Модель «{name}» не содержит граней.")
        End If

        Dim origin = top(0)(0)
        Dim model = New GeometryModel3D()
        ' The ambient term is a quarter of the diffuse colour, so a channel of 255 gives 0.25
        ' ambient and 1.0 diffuse.
        model.Materials.Add("cone", New PhongMaterial() With {
            .Ambient = New Vector3F(color.R / 1020.0F, color.G / 1020.0F, color.B / 1020.0F),
            .Diffuse = New Vector3F(color.R / 255.0F, color.G / 255.0F, color.B / 255.0F),
            .Specular = New Vector3F(0.1F, 0.1F, 0.1F),
            .SpecularLevel = 0.12F,
            .Shininess = 0.08F,
            .Transparency = 0.0F,
            .Shading = ShadeType.Phong
        })

        ' Triangles are split into meshes of at most 20000, named cone:0, cone:1 and so on. This
        ' keeps every group index below the UShort limit used at AddIndex.
        For first = 0 To triangles.Count - 1 Step 20000
            Dim count = Math.Min(20000, triangles.Count - first)
            Dim mesh = New MeshGeometry3D()
            Dim group = New MaterialGroup() With {.Material = "cone"}
            For offset = 0 To count - 1
                Dim triangle = triangles(first + offset)
                Dim normal = FaceNormal(triangle(0), triangle(1), triangle(2))
                ' Each triangle gets its own three vertices that share its face normal, which
                ' gives flat shading with no smoothing across edges.
                Dim firstVertex = mesh.Positions.Count
                For Each vertex In triangle
                    ' Vertices are stored relative to origin before narrowing to Single, which
                    ' keeps precision for large world coordinates. The same origin is set as the
                    ' element Position.
                    Dim local = vertex - origin
                    mesh.Positions.Add(New Vector3F(CSng(local.X), CSng(local.Y), CSng(local.Z)))
                    mesh.Normals.Add(New Vector3F(CSng(normal.X), CSng(normal.Y), CSng(normal.Z)))
                    mesh.TextureCoordinates.Add(New Vector2F(CSng(local.X), CSng(local.Y)))
                Next
                mesh.TriangleIndices.Add(New Face(firstVertex, firstVertex + 1, firstVertex + 2))
                group.AddIndex(CType(offset, UShort))
            Next
            mesh.Groups.Add(group)
            model.Meshes.Add("cone:" & (first \ 20000).ToString(), mesh)
        Next

        Dim element = New Static3DElement(name, "SmdxElement", New ImProperties(), model, New ImDocuments())
        Return New DwgModel3DElement With {
            .Position = origin,
            .Element = element
        }
    End Function

    Private Shared Sub AddQuad(triangles As List(Of Vector3D()), first As Vector3D, second As Vector3D, third As Vector3D, fourth As Vector3D, center As Vector3D)
        AddTriangle(triangles, first, second, third, center)
        AddTriangle(triangles, first, third, fourth, center)
    End Sub

    ''' <summary>
    ''' Faces with a cross-product length below 1e-7 are dropped. Otherwise the winding is swapped
    ''' when the normal points toward center, so the order of corners passed by AddQuad does not fix
    ''' the face direction.
    ''' </summary>
    Private Shared Sub AddTriangle(triangles As List(Of Vector3D()), first As Vector3D, second As Vector3D, third As Vector3D, center As Vector3D)
        Dim normal = Vector3D.Cross(second - first, third - first)
        If normal.Length < 1.0E-7 Then Return
        Dim centroid = (first + second + third) / 3.0
        If Vector3D.Dot(normal, centroid - center) < 0 Then
            triangles.Add(New Vector3D() {first, third, second})
        Else
            triangles.Add(New Vector3D() {first, second, third})
        End If
    End Sub

    Private Shared Function FaceNormal(first As Vector3D, second As Vector3D, third As Vector3D) As Vector3D
        Dim normal = Vector3D.Cross(second - first, third - first)
        ' A degenerate face falls back to an upward normal instead of dividing by a near-zero
        ' length.
        If normal.Length < 1.0E-7 Then Return New Vector3D(0, 0, 1)
        Return normal / normal.Length
    End Function
End Class
