' Validates edge-console items and turns each one into a triangle mesh or a placed solid along the
' beam it attaches to. Validate checks modes, offsets and length, builds the cross-section through
' Profile, and requires a root face on Y=0 through ValidateRoot. Interval turns offsets and length
' into start and end stations on the beam. CreateMesh sweeps the interpolated profile over that
' interval and moves it into world coordinates, and CreateEntity wraps the mesh as a solid.
' CreateMesh and CreateEntity both reach Validate through Interval, so an invalid item fails
' before any mesh is built.
Imports Topomatic.Cad.Foundation
Imports Topomatic.Visualization
Imports Topomatic.Visualization.Runtime

Friend NotInheritable Class BridgeEdgeConsoleGeometry
    Friend Shared Sub Finite(ByVal value As Double, ByVal name As String)
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then Throw New ArgumentException(name & ": требуется конечное число.")
    End Sub
    Friend Shared Sub Positive(ByVal value As Double, ByVal name As String)
        Finite(value, name)
        If value <= 0.0 Then Throw New ArgumentException(name & ": требуется положительное значение.")
    End Sub
    Friend Shared Sub Validate(ByVal item As BridgeEdgeConsoleItem)
        If item Is Nothing Then Throw New ArgumentNullException(NameOf(item))
        If Not [Enum].IsDefined(GetType(BridgeEdgeConsoleSide), item.Side) OrElse Not [Enum].IsDefined(GetType(BridgeEdgeConsoleLengthMode), item.LengthMode) OrElse Not [Enum].IsDefined(GetType(BridgeEdgeConsoleShapeMode), item.ShapeMode) Then Throw New ArgumentException("Неизвестный режим консоли.")
        For Each value In {item.StartOffsetM, item.EndOffsetM}
            Finite(value, "Отступ")
            If value < 0.0 Then Throw New ArgumentException("Отступы от торцов не могут быть отрицательными.")
        Next
        Finite(item.TopOffsetM, "Смещение верха")
        ' LengthM is checked only in FixedLength mode; in the other mode it is ignored, because
        ' the end comes from the beam's available end.
        If item.LengthMode = BridgeEdgeConsoleLengthMode.FixedLength Then Positive(item.LengthM, "Длина")
        ' Building the profile here means a custom-shape item with no CustomProfile already fails
        ' validation.
        ValidateRoot(Profile(item))
    End Sub
    Friend Shared Function Profile(ByVal item As BridgeEdgeConsoleItem) As BridgeCustomBeamDefinition
        If item.ShapeMode = BridgeEdgeConsoleShapeMode.Parametric Then Return BridgeEdgeConsoleProfileFactory.CreateParametric(item.WidthM, item.RootDepthM, item.TipDepthM, item.CrossSlopeRatio)
        If item.CustomProfile Is Nothing Then Throw New ArgumentException("Задайте пользовательский профиль консоли.")
        Return BridgeCustomBeamGeometry.Canonicalize(item.CustomProfile)
    End Function
    ''' <summary>
    ''' Every station must lie at Y &gt;= 0 within 1e-8. Each must also have an outer edge on Y=0
    ''' that runs from Z=0 down below zero. Intersecting the edge keys across stations requires the
    ''' same vertex-index pair to form that edge in every station. A definition with no stations
    ''' leaves rootVertices Nothing and is rejected.
    ''' </summary>
    Friend Shared Sub ValidateRoot(ByVal definition As BridgeCustomBeamDefinition)
        Dim canonical = BridgeCustomBeamGeometry.Canonicalize(definition), rootVertices As HashSet(Of Integer) = Nothing
        For Each station In canonical.Stations
            If station.Outer.Any(Function(p) p.Y < -0.00000001) Then Throw New ArgumentException("Профиль должен целиком находиться с наружной стороны корня Y=0.")
            Dim verticalVertices As New HashSet(Of Integer)
            For index = 0 To station.Outer.Count - 1
                Dim p1 = station.Outer(index), p2 = station.Outer((index + 1) Mod station.Outer.Count)
                If Math.Abs(p1.Y) < 0.00000001 AndAlso Math.Abs(p2.Y) < 0.00000001 AndAlso Math.Abs(Math.Max(p1.Z, p2.Z)) < 0.00000001 AndAlso Math.Min(p1.Z, p2.Z) < -0.00000001 Then
                    Dim upperVertex = If(p1.Z > p2.Z, index, (index + 1) Mod station.Outer.Count), lowerVertex = If(p1.Z > p2.Z, (index + 1) Mod station.Outer.Count, index)
                    ' Packs the ordered pair into one integer; vertices 3 (upper) and 4 (lower)
                    ' give 3*512+4 = 1540. Pairs stay distinct while indices are below 512.
                    verticalVertices.Add(upperVertex * 512 + lowerVertex)
                End If
            Next
            If verticalVertices.Count = 0 Then Throw New ArgumentException("В каждом сечении необходима вертикальная грань примыкания Y=0 от Z=0 вниз.")
            If rootVertices Is Nothing Then rootVertices = verticalVertices Else rootVertices.IntersectWith(verticalVertices)
        Next
        If rootVertices Is Nothing OrElse rootVertices.Count = 0 Then Throw New ArgumentException("Грань корня должна сохранять соответствующие вершины во всех подсечениях, чтобы примыкание не исчезало между ними.")
    End Sub
    ''' <summary>
    ''' Example with available 0..30 m and offsets 1 and 2: start is 1. A fixed length of 25 ends at
    ''' 26, which passes because 26 &lt;= 28. A length of 28 ends at 29 and throws. In the other
    ''' mode the end is 28.
    ''' </summary>
    Friend Shared Function Interval(ByVal item As BridgeEdgeConsoleItem, ByVal attachment As BridgeEdgeConsoleAttachment) As Double()
        Validate(item)
        If attachment Is Nothing Then Throw New ArgumentException("Не найдена балка примыкания.")
        Dim start = attachment.AvailableStartM + item.StartOffsetM
        Dim [end] = If(item.LengthMode = BridgeEdgeConsoleLengthMode.FixedLength, start + item.LengthM, attachment.AvailableEndM - item.EndOffsetM)
        If [end] <= start OrElse [end] > attachment.AvailableEndM - item.EndOffsetM + 0.00000001 Then Throw New ArgumentException("Длина и отступы выходят за фактические торцы балки.")
        Return {start, [end]}
    End Function
    Friend Shared Function CreateMesh(ByVal item As BridgeEdgeConsoleItem, ByVal attachment As BridgeEdgeConsoleAttachment) As BridgeCustomBeamMesh
        ' Knots strictly inside the interval join the profile's stations as fractions of the
        ' length; a knot at 11 m in 1..26 m becomes 0.4. The SortedSet keeps positions ascending
        ' and drops duplicates.
        Dim bounds = Interval(item, attachment), length = bounds(1) - bounds(0), consoleProfile = Profile(item), positions As New SortedSet(Of Double)(consoleProfile.Stations.Select(Function(s) s.Position))
        For Each knot In attachment.RootKnots
            If knot.StationM > bounds(0) AndAlso knot.StationM < bounds(1) Then positions.Add((knot.StationM - bounds(0)) / length)
        Next
        ' The limit counts positions after knots are merged, so knots alone can push a profile
        ' over 64.
        If positions.Count > 64 Then Throw New ArgumentException("Слишком много изменений продольного профиля консоли (не более 64 сечений).")
        Dim mesh = BridgeCustomBeamGeometry.CreateMesh(New BridgeCustomBeamDefinition With {.Stations = positions.Select(Function(p) BridgeCustomBeamGeometry.Interpolate(consoleProfile, p)).ToList()}, length)
        For index = 0 To mesh.Vertices.Count - 1
            ' Local X is a distance in metres from the interval start, and local Y runs along the
            ' outward direction, whose Z part is unused. Local Z adds to the reference height plus
            ' TopOffsetM.
            Dim local = mesh.Vertices(index), reference = attachment.At(bounds(0) + local.X)
            mesh.Vertices(index) = New Vector3D(reference.X + attachment.Outward.X * local.Y, reference.Y + attachment.Outward.Y * local.Y, reference.Z + item.TopOffsetM + local.Z)
        Next
        ' Only right-side attachments get B and C swapped, which reverses every triangle's
        ' winding.
        If attachment.Side = BridgeEdgeConsoleSide.Right Then
            For Each triangle In mesh.Triangles
                Dim second = triangle.B : triangle.B = triangle.C : triangle.C = second
            Next
        End If
        Return mesh
    End Function
    Friend Shared Function CreateEntity(ByVal item As BridgeEdgeConsoleItem, ByVal attachment As BridgeEdgeConsoleAttachment) As DwgModel3DElement
        ' The solid is stored relative to the first vertex, and Position carries that vertex back
        ' to world coordinates.
        Dim mesh = CreateMesh(item, attachment), origin = mesh.Vertices(0)
        mesh.Vertices = mesh.Vertices.Select(Function(p) p - origin).ToList()
        Dim solid As New StaticSolidElement(item.Name, "SmdxElement", New ImProperties(), BridgeCustomBeamGeometry.CreateShell(mesh), New ImDocuments()) With {.Origin = Vector3D.Empty}
        Return New DwgModel3DElement With {.Position = origin, .Element = solid}
    End Function
End Class
