' Turns one fence component's triangle mesh into a placed CAD 3D element with Phong materials and
' an optional embedded texture. CreateEntity takes the mesh's first vertex as the origin, and
' CreateModel builds every material before it splits the triangles into chunks through
' CreateMeshChunk. Each triangle gets three fresh vertices sharing a flat face normal, so no
' vertex is shared between triangles. Material keys, colours and texture names all branch the same
' way: first on whether Part is "reflectors", then on the element's preset and whether its kind
' counts as metal. Texture bytes are loaded once per name and kept in a shared cache guarded by a
' lock.
Imports Topomatic.Cad.Foundation
Imports Topomatic.FoundationClasses
Imports Topomatic.Visualization
Imports Topomatic.Visualization.Geometry
Imports Topomatic.Visualization.Runtime

Public NotInheritable Class BridgeFenceMaterialFactory
    ''' <summary>
    ''' Holds the finished JPEG bytes, keyed by texture name without regard to case, and shared by
    ''' all calls; it is read and written only inside TextureLock.
    ''' </summary>
    Private Shared ReadOnly TextureCache As New Dictionary(Of String, Byte())(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly TextureLock As New Object()

    ''' <summary>
    ''' Only shared members are used, so no instance is ever created.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Needs a non-null mesh that has at least one vertex; all positions in the model are stored
    ''' relative to that vertex, and the element itself is placed at it.
    ''' </summary>
    Public Shared Function CreateEntity(component As BridgeFenceComponentGeometry) As DwgModel3DElement
        If component Is Nothing OrElse component.Mesh Is Nothing Then Throw New ArgumentNullException(NameOf(component))
        Dim origin = component.Mesh.Vertices(0)
        Dim model = CreateModel(component, origin)
        Dim element As New Static3DElement(component.Element.Name & " · " & component.Part, "SmdxElement", New ImProperties(), model, New ImDocuments())
        Return New DwgModel3DElement() With {
            .Position = origin,
            .Element = element
        }
    End Function

    Private Shared Function CreateModel(component As BridgeFenceComponentGeometry, origin As Vector3D) As GeometryModel3D
        Dim mesh = component.Mesh
        ' Reflectors use a fixed scale of 0.05. Other parts clamp TextureScale to at least 0.001
        ' so the UV division never divides by zero; a scale of 0 becomes 0.001 and turns a UV of
        ' 2.0 into 2000.
        Dim scale = If(String.Equals(component.Part, "reflectors", StringComparison.Ordinal), 0.05, Math.Max(0.001, component.Element.TextureScale))
        Dim model As New GeometryModel3D()
        ' A local copy is kept so the texture bytes can be attached to these same material objects
        ' once the meshes exist.
        Dim materials As New Dictionary(Of String, PhongMaterial)(StringComparer.Ordinal)
        For Each key In ResolveMaterialKeys(component)
            Dim material = CreateMaterial(component, key)
            materials.Add(key, material)
            model.Materials.Add(key, material)
        Next
        ' 21845 is 65535 / 3, so a chunk holds at most 65535 unshared vertices and its local
        ' triangle index fits CUShort. For example, 50000 triangles give chunks starting at 0,
        ' 21845 and 43690, holding 21845, 21845 and 6310 triangles, with mesh key suffixes 0, 1
        ' and 2.
        For chunkStart = 0 To mesh.Triangles.Count - 1 Step 21845
            Dim chunkCount = Math.Min(21845, mesh.Triangles.Count - chunkStart)
            Dim chunk = CreateMeshChunk(component, scale, origin, chunkStart, chunkCount)
            model.Meshes.Add($"{component.Element.Id}:{component.Part}:{chunkStart \ 21845}", chunk)
        Next
        ' The same name drives CreateMaterial, so a TextureMap exists exactly when this branch
        ' runs; the custom preset yields an empty name and no texture.
        Dim textureName = ResolveTextureName(component)
        If Not String.IsNullOrWhiteSpace(textureName) Then
            Dim texture = GetTexture(textureName)
            model.Textures.Add(textureName, texture)
            For Each material In materials.Values
                material.TextureMap.Bitmap = texture
            Next
        End If
        Return model
    End Function

    Private Shared Function CreateMeshChunk(component As BridgeFenceComponentGeometry, scale As Double,
                                            origin As Vector3D, startIndex As Integer, count As Integer) As MeshGeometry3D
        Dim mesh = component.Mesh
        Dim visualMesh As New MeshGeometry3D()
        Dim groups As New Dictionary(Of String, MaterialGroup)(StringComparer.Ordinal)
        ' i is the chunk-local triangle index, and startIndex + i is its index in the source mesh.
        For i = 0 To count - 1
            Dim triangle = mesh.Triangles(startIndex + i)
            ' This array first holds the source vertex ids and is overwritten in place with the
            ' new vertex indices.
            Dim ids = {triangle.A, triangle.B, triangle.C}
            ' Computed from the original double-precision vertices, before shifting and conversion
            ' to Single.
            Dim normal = FaceNormal(mesh.Vertices(ids(0)), mesh.Vertices(ids(1)), mesh.Vertices(ids(2)))
            For corner = 0 To 2
                ' Subtracting the origin keeps the coordinates small, so less precision is lost in
                ' the conversion to Single.
                Dim point = mesh.Vertices(ids(corner)) - origin
                visualMesh.Positions.Add(New Vector3F(CSng(point.X), CSng(point.Y), CSng(point.Z)))
                visualMesh.Normals.Add(New Vector3F(CSng(normal.X), CSng(normal.Y), CSng(normal.Z)))
                Dim uv As Vector2D
                ' A list with three entries per triangle wins; here triangle 4, corner 2 reads
                ' entry 14. A list with one entry per vertex comes next. Otherwise a planar
                ' projection of local X and Z is used. If both counts match, the per-corner
                ' reading is used.
                If component.TextureCoordinates IsNot Nothing AndAlso component.TextureCoordinates.Count = mesh.Triangles.Count * 3 Then
                    uv = component.TextureCoordinates(((startIndex + i) * 3) + corner)
                ElseIf component.TextureCoordinates IsNot Nothing AndAlso component.TextureCoordinates.Count = mesh.Vertices.Count Then
                    uv = component.TextureCoordinates(ids(corner))
                Else
                    uv = New Vector2D(point.X, point.Z)
                End If
                ' UVs are divided by the scale; (1.5, 0.3) at scale 0.5 becomes (3, 0.6).
                visualMesh.TextureCoordinates.Add(New Vector2F(CSng(uv.X / scale), CSng(uv.Y / scale)))
                ' Vertices are appended in order, so the newest one always has index Count - 1.
                ids(corner) = visualMesh.Positions.Count - 1
            Next
            visualMesh.TriangleIndices.Add(New Face(ids(0), ids(1), ids(2)))
            ' Within reflectors, each triangle's kind selects its own material; every other part
            ' puts all triangles in one group.
            Dim materialKey = ResolveTriangleMaterialKey(component, triangle.Kind)
            Dim materialGroup As MaterialGroup = Nothing
            If Not groups.TryGetValue(materialKey, materialGroup) Then
                materialGroup = New MaterialGroup() With {.Material = materialKey}
                groups.Add(materialKey, materialGroup)
            End If
            materialGroup.AddIndex(CUShort(i))
        Next
        For Each group In groups.Values
            visualMesh.Groups.Add(group)
        Next
        Return visualMesh
    End Function

    ''' <summary>
    ''' Colour is chosen in this order: the reflector keys, then the Custom preset's stored ARGB,
    ''' then the concrete grey for the precast preset or a non-metal kind, then metal grey. This
    ''' order differs from ResolveMaterialKey, which tests non-metal before Custom.
    ''' </summary>
    Private Shared Function CreateMaterial(component As BridgeFenceComponentGeometry, materialKey As String) As PhongMaterial
        Dim color As Drawing.Color
        If String.Equals(materialKey, "reflector-red", StringComparison.Ordinal) Then
            color = Drawing.Color.FromArgb(255, 205, 34, 34)
        ElseIf String.Equals(materialKey, "reflector-amber", StringComparison.Ordinal) Then
            color = Drawing.Color.FromArgb(255, 244, 178, 35)
        ElseIf component.Element.MaterialPreset = BridgeFenceMaterialPreset.Custom Then
            color = Drawing.Color.FromArgb(component.Element.CustomColorArgb)
        ElseIf component.Element.MaterialPreset = BridgeFenceMaterialPreset.PrecastConcrete OrElse Not IsMetalFence(component.Element) Then
            color = Drawing.Color.FromArgb(255, 175, 178, 176)
        Else
            color = Drawing.Color.FromArgb(255, 155, 166, 170)
        End If
        ' Ambient is a quarter of diffuse (1020 = 4 × 255); a red of 175 gives 0.686 diffuse and
        ' 0.172 ambient. Metal kinds get stronger, tighter highlights.
        Dim material As New PhongMaterial() With {
            .Ambient = New Vector3F(color.R / 1020.0F, color.G / 1020.0F, color.B / 1020.0F),
            .Diffuse = New Vector3F(color.R / 255.0F, color.G / 255.0F, color.B / 255.0F),
            .Specular = If(IsMetalFence(component.Element), New Vector3F(0.75F, 0.78F, 0.8F), New Vector3F(0.18F, 0.18F, 0.18F)),
            .SpecularLevel = If(IsMetalFence(component.Element), 0.7F, 0.18F),
            .Shininess = If(IsMetalFence(component.Element), 0.55F, 0.12F),
            .Transparency = 0.0F,
            .Shading = ShadeType.Phong
        }
        Dim textureName = ResolveTextureName(component)
        If Not String.IsNullOrWhiteSpace(textureName) Then
            ' Only the sampling settings are set here; CreateModel assigns the bitmap bytes later.
            material.TextureMap = New BitmapTexture() With {
                .Name = textureName,
                .UScale = 1.0F,
                .VScale = 1.0F,
                .Tiling = TileType.Repeat,
                .Filter = FilterType.Color,
                .IgnoreAlpha = True
            }
        End If
        If String.Equals(component.Part, "reflectors", StringComparison.Ordinal) Then
            material.SelfIlluminationMap = Nothing
            material.IlluminationPercentage = 0.05F
        End If
        Return material
    End Function

    ''' <summary>
    ''' Reflectors always get both materials because their triangles may use either one; every other
    ''' part gets exactly one.
    ''' </summary>
    Private Shared Function ResolveMaterialKeys(component As BridgeFenceComponentGeometry) As IEnumerable(Of String)
        If String.Equals(component.Part, "reflectors", StringComparison.Ordinal) Then
            Return {"reflector-red", "reflector-amber"}
        End If
        Return {ResolveMaterialKey(component)}
    End Function

    Private Shared Function ResolveMaterialKey(component As BridgeFenceComponentGeometry) As String
        If String.Equals(component.Part, "reflectors", StringComparison.Ordinal) Then Return "reflector-red"
        If component.Element.MaterialPreset = BridgeFenceMaterialPreset.PrecastConcrete OrElse Not IsMetalFence(component.Element) Then Return "concrete"
        If component.Element.MaterialPreset = BridgeFenceMaterialPreset.Custom Then Return "custom"
        Return "galvanized"
    End Function

    Private Shared Function ResolveTriangleMaterialKey(component As BridgeFenceComponentGeometry, kind As BridgeCustomBeamTriangleKind) As String
        If Not String.Equals(component.Part, "reflectors", StringComparison.Ordinal) Then Return ResolveMaterialKey(component)
        ' Triangles whose kind is Hole become amber, and all others become red.
        Return If(kind = BridgeCustomBeamTriangleKind.Hole, "reflector-amber", "reflector-red")
    End Function

    ''' <summary>
    ''' Returns the microprism texture for reflectors, none for Custom, precast concrete for the
    ''' concrete preset or a non-metal kind, and galvanized steel otherwise.
    ''' </summary>
    Private Shared Function ResolveTextureName(component As BridgeFenceComponentGeometry) As String
        If String.Equals(component.Part, "reflectors", StringComparison.Ordinal) Then Return "retroreflective-microprism"
        If component.Element.MaterialPreset = BridgeFenceMaterialPreset.Custom Then Return String.Empty
        Return If(component.Element.MaterialPreset = BridgeFenceMaterialPreset.PrecastConcrete OrElse Not IsMetalFence(component.Element), "precast-concrete", "galvanized-steel")
    End Function

    ''' <summary>
    ''' The lookup, decode and encode all run under the lock, so each name is processed at most
    ''' once. Later calls get the same array instance from the cache.
    ''' </summary>
    Private Shared Function GetTexture(name As String) As Byte()
        SyncLock TextureLock
            Dim cached As Byte() = Nothing
            If TextureCache.TryGetValue(name, cached) Then Return cached
            ' Matches resource names ending in ".<name>.png" without regard to case; zero matches
            ' or more than one match both throw.
            Dim suffix = "." & name & ".png"
            Dim [assembly] = GetType(BridgeFenceMaterialFactory).Assembly
            Dim candidates = [assembly].GetManifestResourceNames().Where(Function(candidate) candidate.EndsWith(suffix, StringComparison.OrdinalIgnoreCase)).ToList()
            If candidates.Count = 0 Then Throw New InvalidOperationException("Встроенная текстура ограждения не найдена: " & name)
            If candidates.Count > 1 Then Throw New InvalidOperationException("Имя встроенной текстуры ограждения неоднозначно: " & name)
            Dim resourceName = candidates(0)
            Using resource = [assembly].GetManifestResourceStream(resourceName)
                If resource Is Nothing Then Throw New InvalidOperationException("Встроенная текстура ограждения недоступна: " & name)
                Using source = Drawing.Image.FromStream(resource)
                    ' Caps the longest side at 2048 and never enlarges. A 4096×1024 image scales
                    ' by 0.5 to 2048×512, and each side stays at least 1.
                    Dim scale = Math.Min(1.0R, 2048.0R / Math.Max(source.Width, source.Height))
                    Dim width = Math.Max(1, CInt(source.Width * scale))
                    Dim height = Math.Max(1, CInt(source.Height * scale))
                    ' The target has no alpha channel, so clearing it to white makes transparent
                    ' source pixels render white.
                    Using bitmap As New Drawing.Bitmap(width, height, Drawing.Imaging.PixelFormat.Format24bppRgb)
                        Using graphics = Drawing.Graphics.FromImage(bitmap)
                            graphics.Clear(Drawing.Color.White)
                            graphics.InterpolationMode = Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
                            graphics.DrawImage(source, New Drawing.Rectangle(0, 0, width, height))
                        End Using
                        Using memory As New IO.MemoryStream()
                            ' Re-encodes as JPEG at quality 95.
                            Dim jpeg = Drawing.Imaging.ImageCodecInfo.GetImageEncoders().First(Function(candidate) candidate.FormatID = Drawing.Imaging.ImageFormat.Jpeg.Guid)
                            Using parameters As New Drawing.Imaging.EncoderParameters(1)
                                parameters.Param(0) = New Drawing.Imaging.EncoderParameter(Drawing.Imaging.Encoder.Quality, 95L)
                                bitmap.Save(memory, jpeg, parameters)
                            End Using
                            Dim value = memory.ToArray()
                            ' The cache is filled only after encoding succeeds, so a failure
                            ' throws and the next call retries.
                            TextureCache.Add(name, value)
                            Return value
                        End Using
                    End Using
                End Using
            End Using
        End SyncLock
    End Function

    ''' <summary>
    ''' Normalises the cross product AB × AC, so the winding of A, B and C sets the direction. A
    ''' degenerate triangle whose normal length is 1e-9 or less gets +Z instead.
    ''' </summary>
    Private Shared Function FaceNormal(a As Vector3D, b As Vector3D, c As Vector3D) As Vector3D
        Dim ab = b - a
        Dim ac = c - a
        Dim normal As New Vector3D(ab.Y * ac.Z - ab.Z * ac.Y, ab.Z * ac.X - ab.X * ac.Z, ab.X * ac.Y - ab.Y * ac.X)
        If normal.Length > 0.000000001 Then Return normal / normal.Length
        Return New Vector3D(0, 0, 1)
    End Function

    ''' <summary>
    ''' Only Barrier and Railing count as metal; every other kind takes the concrete colour, key and
    ''' texture.
    ''' </summary>
    Private Shared Function IsMetalFence(item As BridgeFenceElementParameters) As Boolean
        Return item.Kind = BridgeFenceKind.Barrier OrElse item.Kind = BridgeFenceKind.Railing
    End Function
End Class
