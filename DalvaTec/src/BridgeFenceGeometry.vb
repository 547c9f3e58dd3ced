' Validates bridge fence parameters against the deck and a triangle budget, then turns each
' enabled fence element into closed triangle meshes and plan outlines. Each element's station
' interval is cut by its skip intervals into runs and, in block mode, further chopped into blocks.
' Every run is swept by sampling station offsets, resolving an anchor on the chosen deck lane and
' mapping profile points to world coordinates through the alignment plan. Barriers add posts,
' consoles, bolts and reflectors at repeat offsets in a local tangent/outward frame, and railings
' add rails, bars or crossed diagonals. Build and BuildPlanBoundaries both run ValidateForBuild
' first, so the geometry helpers work on checked input; finished components are oriented to
' positive volume and then receive per-triangle texture coordinates.
Imports NetTopologySuite.Operation.Valid
Imports NetTopologySuite.Triangulate.Polygon
Imports Topomatic.Cad.Foundation
Imports Topomatic.Alg
Imports Topomatic.Arrangements
Imports Topomatic.Sfc

''' <summary>
''' Проверяет контракт параметров сложного ограждения, разрывы и строит
''' трёхмерные детали ограждений и их контуры в плане.
''' </summary>
Public NotInheritable Class BridgeFenceGeometry
    ''' <summary>
    ''' Shared absolute tolerance for comparing station offsets, lengths and projections, and for
    ''' rejecting degenerate vectors, throughout the class.
    ''' </summary>
    Private Const Tolerance As Double = 0.000001
    ''' <summary>
    ''' Upper bound on fence elements accepted by ValidateStoredContract.
    ''' </summary>
    Private Const MaximumElements As Integer = 100
    ''' <summary>
    ''' Upper bound on profile points per element; the matching error text states the accepted range
    ''' of 3 to 128 points.
    ''' </summary>
    Private Const MaximumProfilePoints As Integer = 128
    ''' <summary>
    ''' Upper bound on skip intervals per element, checked in ValidateElement.
    ''' </summary>
    Private Const MaximumSkipIntervals As Integer = 100
    ''' <summary>
    ''' Cap on the running triangle total of one Build call; it is also reused as a ceiling on block
    ''' counts in CreateRuns and on repeat counts in RepeatOffsets.
    ''' </summary>
    Private Const MaximumGeneratedTriangles As Integer = 500000
    ''' <summary>
    ''' Longitudinal spacing for sweep samples: SampleOffsets splits a run into ceil(length / 2)
    ''' equal pieces, so a 5 m run gives 3 pieces of about 1.667 m.
    ''' </summary>
    Private Const SampleStep As Double = 2.0
    ''' <summary>
    ''' Shared factory for the polygons built for profile validation and for constrained
    ''' triangulation of sweep caps.
    ''' </summary>
    Private Shared ReadOnly Factory As New NetTopologySuite.Geometries.GeometryFactory()

    ''' <summary>
    ''' Station-offset interval measured from deck.StartStation; one continuous piece of fence left
    ''' after skip intervals and, in block mode, one block.
    ''' </summary>
    Private NotInheritable Class FenceRun
        Public Sub New(startOffset As Double, endOffset As Double)
            Me.StartOffset = startOffset
            Me.EndOffset = endOffset
        End Sub

        Public ReadOnly Property StartOffset As Double
        Public ReadOnly Property EndOffset As Double
    End Class

    ''' <summary>
    ''' Point of the chosen deck lane resolved at one station: absolute station, transverse offset
    ''' of the anchor line, its elevation and the lane's deck side, which ToProfileWorld uses to
    ''' place profile points.
    ''' </summary>
    Private NotInheritable Class FenceAnchor
        Public Sub New(station As Double, offset As Double, elevation As Double, side As BridgeDeckSide)
            Me.Station = station
            Me.Offset = offset
            Me.Elevation = elevation
            Me.Side = side
        End Sub

        Public ReadOnly Property Station As Double
        Public ReadOnly Property Offset As Double
        Public ReadOnly Property Elevation As Double
        Public ReadOnly Property Side As BridgeDeckSide
    End Class

    ''' <summary>
    ''' Local placement frame at one station: Base is the world point of the profile reference line
    ''' at zero profile height, Tangent is the horizontal unit direction along the fence and Outward
    ''' is the horizontal unit direction of increasing profile Y.
    ''' </summary>
    Private NotInheritable Class FenceFrame
        Public Sub New(base As Vector3D, tangent As Vector3D, outward As Vector3D)
            Me.Base = base
            Me.Tangent = tangent
            Me.Outward = outward
        End Sub

        Public ReadOnly Property Base As Vector3D
        Public ReadOnly Property Tangent As Vector3D
        Public ReadOnly Property Outward As Vector3D
    End Class

    ''' <summary>
    ''' Private constructor: the class exposes only shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Проверяет структуру и ссылки до сохранения проекта.</summary>
    Public Shared Sub ValidateStoredContract(parameters As BridgeFenceParameters)
        If parameters Is Nothing Then Throw New ArgumentNullException(NameOf(parameters))
        ' Only version 1 of the parameter contract is accepted.
        If parameters.Version <> 1 Then Throw New ArgumentException("Неподдерживаемая версия параметров ограждений.")
        If parameters.Elements Is Nothing Then Throw New ArgumentException("Список ограждений отсутствует.")
        If parameters.Elements.Count > MaximumElements Then Throw New ArgumentException("Число ограждений превышает допустимый предел.")

        ' Ordinal comparison makes identifiers case-sensitive, so "A" and "a" count as different
        ' elements.
        Dim identifiers As New HashSet(Of String)(StringComparer.Ordinal)
        For Each item In parameters.Elements
            ' Passing Nothing as deck length skips the deck-bound check, so stored data can be
            ' checked without a deck; the element is validated before its Id is read, so a null
            ' item raises the ArgumentException from ValidateElement instead of a null reference
            ' on item.Id.
            ValidateElement(item, Nothing)
            If String.IsNullOrWhiteSpace(item.Id) OrElse Not identifiers.Add(item.Id) Then
                Throw New ArgumentException("Идентификаторы ограждений должны быть непустыми и уникальными.")
            End If
        Next
    End Sub

    ''' <summary>Проверяет модель перед построением с учётом полотна и вычислительного бюджета.</summary>
    Public Shared Sub ValidateForBuild(parameters As BridgeFenceParameters, deck As BridgeDeckParameters)
        ' Repeats the stored-contract checks first, so every later step can rely on non-null
        ' elements, valid profiles and well-formed skip intervals.
        ValidateStoredContract(parameters)
        If deck Is Nothing Then Throw New InvalidOperationException("Сначала настройте мостовое полотно.")
        BridgeDeckGeometry.ValidateForBuild(deck)
        ' Deck length in station units; ValidateElement uses it as the upper limit for an enabled
        ' element's EndOffset.
        Dim deckLength As Double = deck.EndStation - deck.StartStation

        For Each item In parameters.Elements
            ' Each element is validated again, now against the deck length; disabled elements
            ' still pass the structural checks, while the deck bound applies only to enabled ones.
            ValidateElement(item, deckLength)
            ' Disabled elements need no lane, no budget and take no part in the overlap check.
            If Not item.Enabled Then Continue For

            ' Lane lookup considers only enabled deck elements with an exact ordinal Id match, so
            ' a fence bound to a disabled lane is rejected.
            Dim deckElement = deck.Elements.FirstOrDefault(Function(candidate) candidate.Enabled AndAlso String.Equals(candidate.Id, item.DeckElementId, StringComparison.Ordinal))
            If String.IsNullOrWhiteSpace(item.DeckElementId) OrElse deckElement Is Nothing Then
                Throw New ArgumentException(DisplayName(item) & ": выбранная полоса мостового полотна не найдена.")
            End If
            ' A median fence needs a lane of median kind and its side is not compared; left and
            ' right fences must match the lane's deck side instead.
            If item.Side = BridgeFenceSide.Median Then
                If deckElement.Kind <> BridgeDeckElementKind.Median Then
                    Throw New ArgumentException(DisplayName(item) & ": для разделительного ограждения выберите полосу типа «Разделительная». ")
                End If
            ElseIf deckElement.Side <> If(item.Side = BridgeFenceSide.Left, BridgeDeckSide.Left, BridgeDeckSide.Right) Then
                Throw New ArgumentException(DisplayName(item) & ": сторона ограждения не совпадает со стороной выбранной полосы полотна.")
            End If

            ' The budget is estimated on the actual runs after skips and blocks; CreateRuns can
            ' itself throw here when block length and gap would produce too many blocks.
            Dim runs = CreateRuns(item)
            ValidateGenerationBudget(item, deck, runs)
        Next

        ' Runs after every enabled element passed its own checks, because TransverseEnvelope looks
        ' up the lane with First and relies on it existing.
        ValidateEnabledOverlap(parameters, deck)
    End Sub

    ''' <summary>Возвращает предупреждения по применимости ГОСТ для одного пролёта.</summary>
    Public Shared Function GetGostAdvisories(item As BridgeFenceElementParameters) As List(Of String)
        ' Produces advisory texts only and never throws; a null item yields an empty list and the
        ' input is not validated here.
        Dim result As New List(Of String)()
        If item Is Nothing Then Return result

        ' A single advisory covers any missing one of the three product text fields.
        If String.IsNullOrWhiteSpace(item.ProductModel) OrElse String.IsNullOrWhiteSpace(item.Manufacturer) OrElse String.IsNullOrWhiteSpace(item.TestProtocol) Then
            result.Add("ГОСТ Р 52289-2019, п. 8.1.1: укажите изделие, изготовителя и протокол испытаний; геометрия сама по себе не подтверждает соответствие.")
        End If
        If item.WalkwayContext = BridgeFenceWalkwayContext.None AndAlso item.Kind = BridgeFenceKind.Barrier Then
            ' The claimed D is compared by absolute value, so a stored -1.2 triggers the advisory
            ' just like 1.2.
            If item.ClaimedD.HasValue AndAlso Math.Abs(item.ClaimedD.Value) > 1.0 Then result.Add("ГОСТ Р 52289-2019, п. 8.1.14: без тротуара заявленное D должно быть не более 1,0 м.")
            If item.PlateEdgeToPost < 0.4 Then result.Add("ГОСТ Р 52289-2019, п. 8.1.14: расстояние от края плиты до тыльной грани стойки принято менее 0,4 м.")
        End If
        ' Transition checks apply when either the placement context or the section role marks a
        ' transition; slopes are compared as absolute ratios, so 0.1 is the 1:10 limit and 0.05
        ' the 1:20 limit.
        If item.PlacementContext = BridgeFencePlacementContext.TransitionSlab OrElse item.SectionRole = BridgeFenceSectionRole.Transition Then
            If item.TransitionLength < 12.0 Then result.Add("ГОСТ Р 52289-2019, п. 8.1.19: длина переходного участка принята менее 12 м.")
            If Math.Abs(item.TransitionTopSlope) > 0.1 Then result.Add("ГОСТ Р 52289-2019, п. 8.1.19: уклон верха переходного участка круче 1:10.")
            If Math.Abs(item.TransitionPlanSlope) > 0.05 Then result.Add("ГОСТ Р 52289-2019, п. 8.1.19: отгон в плане круче 1:20.")
            result.Add("ГОСТ Р 52289-2019, п. 8.1.20: над переходной плитой применяйте ту же систему ограждения.")
        End If
        ' Only block-placed parapets with a gap larger than the tolerance get the joint advisory;
        ' gapless blocks do not.
        If item.Kind = BridgeFenceKind.Parapet AndAlso item.PlacementMode = BridgeFencePlacementMode.Blocks AndAlso item.BlockGap > Tolerance Then
            result.Add("ГОСТ Р 52289-2019, п. 8.1.22: проверьте проектное соединение соседних парапетных блоков.")
        End If
        ' Added unconditionally, so the list is never empty for a non-null item.
        result.Add("ГОСТ Р 52289-2019, п. 8.1.23: проверьте отвод воды у ограждения и разрывов.")
        Return result
    End Function

    ''' <summary>
    ''' Unshares vertices so each triangle owns three fresh vertices, then gives each triangle a
    ''' planar UV mapping in its own plane; the component's vertex and triangle lists are replaced,
    ''' so any vertex sharing is gone afterwards.
    ''' </summary>
    Private Shared Sub AssignTextureCoordinates(components As IEnumerable(Of BridgeFenceComponentGeometry), alignment As Alignment, deckStartStation As Double)
        For Each component In components
            Dim vertices As List(Of Vector3D) = component.Mesh.Vertices
            Dim triangles As List(Of BridgeCustomBeamTriangle) = component.Mesh.Triangles
            ' В собранной детали каждый треугольник получает собственные вершины;
            ' это предотвращает непрерывную растяжку текстуры через рёбра.
            Dim flatVertices As New List(Of Vector3D)(triangles.Count * 3)
            Dim flatTriangles As New List(Of BridgeCustomBeamTriangle)(triangles.Count)
            Dim textureCoordinates As New List(Of Vector2D)(triangles.Count * 3)
            ' Начало координат не влияет на UV-развёртку; локальный сдвиг
            ' сохраняет точность вдали от начала мировых координат.
            Dim localOrigin As Vector3D = vertices(0)

            For Each triangle In triangles
                Dim first = vertices(triangle.A)
                Dim second = vertices(triangle.B)
                Dim third = vertices(triangle.C)
                Dim ab = second - first
                Dim ac = third - first
                ' The cross product's length is twice the triangle's area; it serves both as the
                ' degeneracy test and as the divisor that makes the normal unit length.
                Dim normal = Vector3D.Cross(ab, ac)
                Dim normalLength = normal.Length
                Dim vertexIndex = flatVertices.Count
                flatVertices.Add(first)
                flatVertices.Add(second)
                flatVertices.Add(third)
                ' The new triangle points at the three vertices just appended and keeps the
                ' original triangle kind.
                flatTriangles.Add(New BridgeCustomBeamTriangle(vertexIndex, vertexIndex + 1, vertexIndex + 2, triangle.Kind))

                ' Вырожденный треугольник не имеет базиса развёртки;
                ' его вершины получают нулевые UV-координаты.
                If normalLength <= Tolerance Then
                    textureCoordinates.Add(New Vector2D())
                    textureCoordinates.Add(New Vector2D())
                    textureCoordinates.Add(New Vector2D())
                    Continue For
                End If

                ' The normal is flipped so its largest-magnitude component is positive; faces in
                ' one plane get the same basis whichever way they are wound, e.g. a normal of (0,
                ' -1, 0) becomes (0, 1, 0).
                normal /= normalLength
                Dim support As Double = normal.X
                If Math.Abs(normal.Y) > Math.Abs(support) Then support = normal.Y
                If Math.Abs(normal.Z) > Math.Abs(support) Then support = normal.Z
                If support < 0.0 Then normal *= -1.0
                ' World up projected into the face plane becomes the U axis; for near-horizontal
                ' faces (|dot| above 0.9) that projection is too short, so world X is projected
                ' instead.
                Dim helper As Vector3D = Vector3D.UnitZ
                If Math.Abs(Vector3D.Dot(helper, normal)) > 0.9 Then helper = Vector3D.UnitX
                Dim xAxis As Vector3D = helper - normal * Vector3D.Dot(helper, normal)
                xAxis /= xAxis.Length
                ' For a vertical face with normal (0, 1, 0) the U axis is (0, 0, 1) and the V axis
                ' is (1, 0, 0), so U follows height and V follows world X.
                Dim yAxis As Vector3D = Vector3D.Cross(normal, xAxis)

                ' UV values are metric distances from the local origin along the two axes;
                ' TextureScale is not applied at this step.
                For Each point In {first, second, third}
                    Dim relative As Vector3D = point - localOrigin
                    textureCoordinates.Add(New Vector2D(Vector3D.Dot(relative, xAxis), Vector3D.Dot(relative, yAxis)))
                Next
            Next

            component.Mesh.Vertices = flatVertices
            component.Mesh.Triangles = flatTriangles
            component.TextureCoordinates = textureCoordinates
        Next
    End Sub

    ''' <summary>Создаёт однородный внешний контур ограждения в плане.</summary>
    Friend Shared Function BuildPlanBoundaries(ownerModel As ArrangementModel, bridge As Bridges, alignment As Alignment, deck As BridgeDeckParameters, parameters As BridgeFenceParameters, Optional frameTransverseOffset As Double? = Nothing) As List(Of List(Of Vector3D))
        ' Uses the same validation and elevation source as Build, so the outlines match the meshes
        ' Build would produce for the same input.
        If bridge Is Nothing Then Throw New ArgumentNullException(NameOf(bridge))
        If alignment Is Nothing Then Throw New ArgumentNullException(NameOf(alignment))
        ValidateForBuild(parameters, deck)
        ' A surface is resolved only when the deck takes elevations from a road surface; otherwise
        ' Nothing is handed on to the elevation lookup.
        Dim sourceSurface = If(deck.ElevationSource = BridgeDeckElevationSource.RoadSurface, FuncSurface.requireSurface(ownerModel, deck.SurfaceReference, "Поверхность отметок полотна"), Nothing)
        ' An explicit frame offset overrides the bridge's own transverse offset; the value is
        ' added to every absolute offset in ToProfileWorld.
        Dim transverseOffset As Double = If(frameTransverseOffset.HasValue, frameTransverseOffset.Value, bridge.TransverseOffset)
        Dim boundaries As New List(Of List(Of Vector3D))()

        For Each item In parameters.Elements
            If Not item.Enabled Then Continue For
            For Each run In CreateRuns(item)
                ' One closed outline per run, so an element with skip intervals or blocks yields
                ' several outlines.
                boundaries.Add(CreatePlanBoundary(alignment, transverseOffset, deck, sourceSurface, item, run.StartOffset, run.EndOffset))
            Next
        Next
        Return boundaries
    End Function

    ''' <summary>Строит трёхмерные детали ограждений.</summary>
    Public Shared Function Build(ownerModel As ArrangementModel, bridge As Bridges, alignment As Alignment, deck As BridgeDeckParameters, parameters As BridgeFenceParameters, Optional frameTransverseOffset As Double? = Nothing) As List(Of BridgeFenceComponentGeometry)
        If bridge Is Nothing Then Throw New ArgumentNullException(NameOf(bridge))
        If alignment Is Nothing Then Throw New ArgumentNullException(NameOf(alignment))
        ValidateForBuild(parameters, deck)
        Dim sourceSurface = If(deck.ElevationSource = BridgeDeckElevationSource.RoadSurface, FuncSurface.requireSurface(ownerModel, deck.SurfaceReference, "Поверхность отметок полотна"), Nothing)
        Dim transverseOffset As Double = If(frameTransverseOffset.HasValue, frameTransverseOffset.Value, bridge.TransverseOffset)
        Dim result As New List(Of BridgeFenceComponentGeometry)()
        ' Running triangle total shared across all elements and passed by reference to
        ' AddComponent, which throws as soon as it exceeds the cap.
        Dim triangleCount As Long = 0

        For Each item In parameters.Elements
            If Not item.Enabled Then Continue For
            Dim runs = CreateRuns(item)
            ' Outlines are attached only to the rail or body component; posts and other parts get
            ' Nothing.
            Dim boundaries = runs.Select(Function(run) CreatePlanBoundary(alignment, transverseOffset, deck, sourceSurface, item, run.StartOffset, run.EndOffset)).ToList()
            ' A barrier collects five part meshes across all its runs, so each part becomes at
            ' most one component per element.
            If item.Kind = BridgeFenceKind.Barrier Then
                Dim railMesh As New BridgeCustomBeamMesh()
                Dim postMesh As New BridgeCustomBeamMesh()
                Dim consoleMesh As New BridgeCustomBeamMesh()
                Dim fittingMesh As New BridgeCustomBeamMesh()
                Dim reflectorMesh As New BridgeCustomBeamMesh()
                For Each run In runs
                    AppendMesh(railMesh, CreateSweepMesh(alignment, transverseOffset, deck, sourceSurface, item, run.StartOffset, run.EndOffset, BarrierRailProfile(item)))
                    If item.SecondaryRailEnabled Then
                        ' The secondary rail is a vertically shifted copy of the main rail
                        ' profile, swept over the same run.
                        AppendMesh(railMesh, CreateSweepMesh(alignment, transverseOffset, deck, sourceSurface, item, run.StartOffset, run.EndOffset, SecondaryRailProfile(item)))
                    End If
                    AddBarrierRepeats(alignment, transverseOffset, deck, sourceSurface, item, run, postMesh, consoleMesh, fittingMesh, reflectorMesh)
                    ' Railing on a barrier is built without its own posts, because
                    ' AddBarrierRepeats already raises barrier posts to the railing height.
                    If item.RailingEnabled Then AddRailingGeometry(alignment, transverseOffset, deck, sourceSurface, item, run, railMesh, postMesh, False)
                Next
                AddComponent(result, item, "rail", railMesh, boundaries, triangleCount)
                AddComponent(result, item, "posts", postMesh, Nothing, triangleCount)
                ' Consoles are emitted only at Standard detail or above and fittings and
                ' reflectors only at Detailed; AddBarrierRepeats fills those meshes under the same
                ' conditions.
                If item.DetailLevel >= BridgeFenceDetailLevel.Standard Then AddComponent(result, item, "consoles", consoleMesh, Nothing, triangleCount)
                If item.DetailLevel = BridgeFenceDetailLevel.Detailed Then
                    AddComponent(result, item, "fittings", fittingMesh, Nothing, triangleCount)
                    AddComponent(result, item, "reflectors", reflectorMesh, Nothing, triangleCount)
                End If
            ElseIf item.Kind = BridgeFenceKind.Railing Then
                Dim railingMesh As New BridgeCustomBeamMesh()
                Dim postMesh As New BridgeCustomBeamMesh()
                For Each run In runs
                    ' A standalone railing builds its own posts, hence the final argument True.
                    AddRailingGeometry(alignment, transverseOffset, deck, sourceSurface, item, run, railingMesh, postMesh, True)
                Next
                AddComponent(result, item, "rail", railingMesh, boundaries, triangleCount)
                AddComponent(result, item, "posts", postMesh, Nothing, triangleCount)
            Else
                Dim mesh As New BridgeCustomBeamMesh()
                For Each run In runs
                    ' Any other kind sweeps the element's own profile without repeated parts.
                    AppendMesh(mesh, CreateSweepMesh(alignment, transverseOffset, deck, sourceSurface, item, run.StartOffset, run.EndOffset, item.Profile))
                Next
                AddComponent(result, item, "body", mesh, boundaries, triangleCount)
            End If
        Next
        ' Texture assignment comes last, after AddComponent has checked volume and orientation on
        ' the still-indexed meshes.
        AssignTextureCoordinates(result, alignment, deck.StartStation)
        Return result
    End Function

    Private Shared Sub AddComponent(result As List(Of BridgeFenceComponentGeometry), item As BridgeFenceElementParameters, part As String, mesh As BridgeCustomBeamMesh, planBoundaries As List(Of List(Of Vector3D)), ByRef triangleCount As Long)
        ' Empty meshes are dropped silently and do not count toward the triangle total.
        If mesh Is Nothing OrElse mesh.Triangles.Count = 0 Then Return
        triangleCount += mesh.Triangles.Count
        If triangleCount > MaximumGeneratedTriangles Then
            Throw New InvalidOperationException("Детализация ограждений создаёт слишком плотную модель. Увеличьте шаг стоек/отражателей или снизьте уровень детализации.")
        End If
        ' Orientation of the whole combined mesh is checked after each primitive was oriented
        ' separately; a total signed volume near zero throws.
        EnsurePositiveVolume(mesh)
        result.Add(New BridgeFenceComponentGeometry(item, part, mesh, planBoundaries))
    End Sub

    ''' <summary>
    ''' Starts from the element's full interval and subtracts each skip in order of start; a skip
    ''' that only touches a run within tolerance leaves it intact. Example: run 0–30 with skip 10–12
    ''' gives 0–10 and 12–30; skip 0–5 on 0–30 leaves only 5–30.
    ''' </summary>
    Private Shared Function CreateRuns(item As BridgeFenceElementParameters) As List(Of FenceRun)
        Dim runs As New List(Of FenceRun) From {New FenceRun(item.StartOffset, item.EndOffset)}
        For Each skip In item.SkipIntervals.OrderBy(Function(candidate) candidate.StartOffset)
            Dim nextRuns As New List(Of FenceRun)
            For Each run In runs
                If skip.EndOffset <= run.StartOffset + Tolerance OrElse skip.StartOffset >= run.EndOffset - Tolerance Then
                    nextRuns.Add(run)
                Else
                    If skip.StartOffset > run.StartOffset + Tolerance Then nextRuns.Add(New FenceRun(run.StartOffset, skip.StartOffset))
                    If skip.EndOffset < run.EndOffset - Tolerance Then nextRuns.Add(New FenceRun(skip.EndOffset, run.EndOffset))
                End If
            Next
            runs = nextRuns
        Next
        ' Continuous placement returns the runs as they are; block mode chops them further.
        If item.PlacementMode = BridgeFencePlacementMode.Continuous Then Return runs

        Dim blocks As New List(Of FenceRun)()
        For Each run In runs
            ' Block period is block length plus gap; validation guarantees a positive block length
            ' and a non-negative gap, so the period is positive.
            Dim period As Double = item.BlockLength + item.BlockGap
            ' The triangle cap doubles as a ceiling on the number of blocks per run.
            If Math.Ceiling((run.EndOffset - run.StartOffset) / period) > CDbl(MaximumGeneratedTriangles) Then
                Throw New InvalidOperationException(DisplayName(item) & ": длина блока и зазор создают слишком много элементов. Увеличьте длину блока или зазор.")
            End If
            ' Blocks start at the run start, e.g. run 0–10 with block 3 and gap 0.5 gives 0–3,
            ' 3.5–6.5 and 7–10.
            Dim cursor As Double = run.StartOffset
            Do While cursor < run.EndOffset - Tolerance
                Dim rawLength As Double = run.EndOffset - cursor
                Dim length As Double = Math.Min(item.BlockLength, rawLength)
                ' A short tail is dropped unless KeepShortRemainder is set: run 0–9 with block 3
                ' and gap 0.5 stops at cursor 7, or adds 7–9 when the remainder is kept.
                If length < item.BlockLength - Tolerance AndAlso Not item.KeepShortRemainder Then Exit Do
                If length > Tolerance Then blocks.Add(New FenceRun(cursor, cursor + length))
                ' The gap is skipped after each block, so the cursor can land past the run end and
                ' end the loop.
                cursor += length + item.BlockGap
            Loop
        Next
        Return blocks
    End Function

    ''' <summary>
    ''' Builds a closed tube: one ring of profile vertices per sample station, two triangles per
    ''' profile edge between neighbouring rings, triangulated caps at the first and last ring, then
    ''' a positive-volume fix; each ring occupies a contiguous block of vertices.
    ''' </summary>
    Private Shared Function CreateSweepMesh(alignment As Alignment, transverseOffset As Double, deck As BridgeDeckParameters, sourceSurface As Surface, item As BridgeFenceElementParameters, startOffset As Double, endOffset As Double, profile As IList(Of BridgeFenceProfilePoint), Optional requiredOffsets As IEnumerable(Of Double) = Nothing) As BridgeCustomBeamMesh
        ' The profile is copied and made counterclockwise, so ring sides and caps get consistent
        ' winding before the final volume check.
        Dim normalizedProfile = NormalizeProfile(profile)
        Dim mesh As New BridgeCustomBeamMesh()
        Dim rings As New List(Of Integer())()
        ' Extra required stations, post positions for crossed railings, are merged in so the rails
        ' have vertices exactly where the diagonals meet them.
        Dim offsets As IList(Of Double) = SweepOffsets(deck, startOffset, endOffset, requiredOffsets)
        For Each stationOffset In offsets
            Dim anchor = ResolveAnchor(alignment, transverseOffset, deck, sourceSurface, item, stationOffset)
            Dim ring(normalizedProfile.Count - 1) As Integer
            For profileIndex = 0 To normalizedProfile.Count - 1
                Dim point = normalizedProfile(profileIndex)
                ring(profileIndex) = mesh.Vertices.Count
                mesh.Vertices.Add(ToProfileWorld(alignment, item, anchor, transverseOffset, point))
            Next
            rings.Add(ring)
        Next
        For ringIndex = 0 To rings.Count - 2
            AddRingSides(mesh, rings(ringIndex), rings(ringIndex + 1))
        Next
        AddCap(mesh, normalizedProfile, rings(0), False)
        AddCap(mesh, normalizedProfile, rings(rings.Count - 1), True)
        EnsurePositiveVolume(mesh)
        Return mesh
    End Function

    Private Shared Function SweepOffsets(deck As BridgeDeckParameters, startOffset As Double, endOffset As Double, requiredOffsets As IEnumerable(Of Double)) As List(Of Double)
        ' Uniform samples plus stations where lane widths change inside the run.
        Dim offsets As List(Of Double) = SampleOffsets(deck, startOffset, endOffset)
        If requiredOffsets Is Nothing Then Return offsets
        ' SortedSet keeps the result ascending and removes exact duplicates; nearly equal values
        ' are both kept.
        Dim union As New SortedSet(Of Double)(offsets)
        ' Required stations outside the run are dropped, so a post offset from a neighbouring run
        ' cannot extend this sweep.
        union.UnionWith(requiredOffsets.Where(Function(value) value >= startOffset AndAlso value <= endOffset))
        Return union.ToList()
    End Function

    Private Shared Function ToProfileWorld(alignment As Alignment, item As BridgeFenceElementParameters, anchor As FenceAnchor, transverseOffset As Double, point As BridgeFenceProfilePoint) As Vector3D
        ' Profile Y is a transverse distance from the reference line and profile Z a height above
        ' the anchor elevation.
        Dim referenceShift As Double = 0.0
        If item.ReferenceLine = BridgeFenceReferenceLine.TrafficFace Then
            ' With the traffic-face reference the smallest profile Y lands on the anchor line,
            ' e.g. a profile spanning Y -0.1 to 0.3 maps Y 0.3 to 0.4 plus LateralOffset.
            referenceShift = EffectiveProfile(item).Min(Function(candidate) candidate.Y)
        End If
        Dim offsetFromFace As Double = point.Y - referenceShift + item.LateralOffset
        ' PlacementSign makes positive Y increase the absolute offset on the right and decrease it
        ' on the left; the frame transverse offset is added last.
        Dim absoluteOffset As Double = anchor.Offset + PlacementSign(item, anchor.Side) * offsetFromFace + transverseOffset
        Dim planPoint As Vector2D = Nothing
        ' The plan position comes from the station and absolute offset; a failed lookup throws
        ' rather than producing a misplaced vertex.
        If Not alignment.Plan.CompoundLine.StaOffsetToPos(anchor.Station, absoluteOffset, planPoint) Then
            Throw New InvalidOperationException(DisplayName(item) & ": точку профиля не удалось разместить на плане трассы.")
        End If
        ' Elevation is anchor elevation plus the element's vertical offset plus the profile
        ' height.
        Return New Vector3D(planPoint, anchor.Elevation + item.VerticalOffset + point.Z)
    End Function

    Private Shared Function ResolveAnchor(alignment As Alignment, transverseOffset As Double, deck As BridgeDeckParameters, sourceSurface As Surface, item As BridgeFenceElementParameters, stationOffset As Double) As FenceAnchor
        ' Offsets are measured from the deck start, so the absolute station is the deck start plus
        ' the offset.
        Dim station As Double = deck.StartStation + stationOffset
        Dim axisElevation As Double
        If Not BridgeDeckBuilder.TryGetAxisElevation(alignment, deck.ElevationSource, sourceSurface, station, axisElevation, transverseOffset) Then
            Throw New InvalidOperationException(DisplayName(item) & ": не удалось получить отметку полотна на пикете " & station.ToString("0.###") & ".")
        End If
        ' The section is rebuilt at this station, so lane width changes along the deck move the
        ' anchor; the lane is matched by exact ordinal Id.
        Dim section = BridgeDeckGeometry.BuildSection(deck, station, axisElevation).FirstOrDefault(Function(candidate) String.Equals(candidate.ElementId, item.DeckElementId, StringComparison.Ordinal))
        If section Is Nothing Then Throw New InvalidOperationException(DisplayName(item) & ": полоса привязки отсутствует в сечении.")
        Dim anchorOffset As Double
        Dim anchorElevation As Double
        Select Case item.AnchorLine
            Case BridgeFenceAnchorLine.Inner
                anchorOffset = section.InnerOffset
                anchorElevation = section.InnerElevation
            Case BridgeFenceAnchorLine.Center
                anchorOffset = (section.InnerOffset + section.OuterOffset) / 2.0
                ' The centre line has no stored elevation, so it is interpolated across the lane,
                ' following a reverse-slope break when present.
                anchorElevation = InterpolateSectionElevation(section, anchorOffset)
            Case BridgeFenceAnchorLine.Outer
                anchorOffset = section.OuterOffset
                anchorElevation = section.OuterElevation
            Case Else
                Throw New InvalidOperationException(DisplayName(item) & ": неизвестная линия привязки.")
        End Select
        Return New FenceAnchor(station, anchorOffset, anchorElevation, section.Side)
    End Function

    Private Shared Function InterpolateSectionElevation(section As BridgeDeckSectionElement, offset As Double) As Double
        ' With a reverse slope the lane is two linear pieces; the orientation test picks the
        ' inner-to-break or break-to-outer piece whether the outer offset is larger or smaller
        ' than the inner one. Example: inner 2, outer 5, break 3, offset 3.5 uses break to outer.
        If section.HasReverseSlope Then
            If If(section.OuterOffset >= section.InnerOffset, offset <= section.BreakOffset, offset >= section.BreakOffset) Then
                Return Interpolate(section.InnerOffset, section.InnerElevation, section.BreakOffset, section.BreakElevation, offset)
            Else
                Return Interpolate(section.BreakOffset, section.BreakElevation, section.OuterOffset, section.OuterElevation, offset)
            End If
        End If
        Return Interpolate(section.InnerOffset, section.InnerElevation, section.OuterOffset, section.OuterElevation, offset)
    End Function

    Private Shared Function Interpolate(x1 As Double, y1 As Double, x2 As Double, y2 As Double, x As Double) As Double
        ' Coincident offsets would divide by zero, so the mean of both elevations is returned.
        If Math.Abs(x2 - x1) <= Tolerance Then Return (y1 + y2) / 2.0
        ' Plain linear interpolation, e.g. points (0, 10) and (4, 12) give 10.5 at offset 1.
        Return y1 + (y2 - y1) * (x - x1) / (x2 - x1)
    End Function

    Private Shared Sub AddBarrierRepeats(alignment As Alignment, transverseOffset As Double, deck As BridgeDeckParameters, sourceSurface As Surface, item As BridgeFenceElementParameters, runFence As FenceRun, postMesh As BridgeCustomBeamMesh, consoleMesh As BridgeCustomBeamMesh, fittingMesh As BridgeCustomBeamMesh, reflectorMesh As BridgeCustomBeamMesh)
        ' Post stations keep half the post footprint clear of each run end.
        Dim postOffsets = RepeatOffsets(runFence.StartOffset, runFence.EndOffset, item.PostSpacing, BarrierPostFootprintLength(item))
        Dim profiles As New List(Of List(Of BridgeFenceProfilePoint))() From {BarrierRailProfile(item)}
        If item.SecondaryRailEnabled Then profiles.Add(SecondaryRailProfile(item))
        Dim referenceShift As Double = ProfileReferenceShift(item)
        ' Holds the mid-height between the rail profile's lowest and highest Z; it is the level
        ' for measuring the rail's horizontal extent and the height of the reflectors.
        Dim baseProfileMinimum As Double = (BarrierRailProfile(item).Min(Function(point) point.Z) + BarrierRailProfile(item).Max(Function(point) point.Z)) / 2.0
        ' Outer face of the rail at mid-height, relative to the reference line; posts start one
        ' console length beyond it.
        Dim faceOffset As Double = HorizontalProfileRange(BarrierRailProfile(item), baseProfileMinimum).Item2 - referenceShift
        For Each stationOffset In postOffsets
            Dim frame = ResolveFrame(alignment, transverseOffset, deck, sourceSurface, item, stationOffset)
            Dim outward As Vector3D = frame.Outward
            ' Post centre lies a console length plus half a post width beyond the rail face, e.g.
            ' face 0.35, console 0.2 and width 0.1 give 0.6.
            Dim postCenter As Double = faceOffset + item.ConsoleLength + item.PostWidth / 2.0
            Dim postTop As Double = item.PostHeight
            ' With railing enabled the post reaches at least railing height, which is why
            ' AddRailingGeometry builds no extra posts for barriers.
            If item.RailingEnabled Then postTop = Math.Max(postTop, item.RailingHeight)
            ' The post bottom is the negative embedment, so the post extends below the frame base.
            AppendBarrierPost(postMesh, frame, outward, postCenter, -item.PostEmbedment, postTop, item)
            For Each profile In profiles
                Dim profileMinimum As Double = (profile.Min(Function(point) point.Z) + profile.Max(Function(point) point.Z)) / 2.0
                Dim profileRange = HorizontalProfileRange(profile, profileMinimum)
                Dim profileOffset As Double = profileRange.Item2 - referenceShift
                If item.DetailLevel >= BridgeFenceDetailLevel.Standard Then
                    ' Each console is centred at the profile's mid-height and halfway along its
                    ' length beyond the rail face; its length along the fence is 1.5 post depths.
                    Dim center As Vector3D = frame.Base + New Vector3D(0.0, 0.0, profileMinimum) + outward * (profileOffset + item.ConsoleLength / 2.0)
                    AppendBox(consoleMesh, center, frame.Tangent, outward, item.PostDepth * 1.5, item.ConsoleLength, item.ConsoleHeight)
                End If
                If item.DetailLevel = BridgeFenceDetailLevel.Detailed Then
                    Dim consoleOuter As Double = profileRange.Item1 - referenceShift
                    Dim postIsChannel As Boolean = item.PostSectionKind = BridgeFencePostSectionKind.Channel
                    ' For a channel post the bolt reaches the inner face of the web; for other
                    ' sections it reaches the far face of the post.
                    Dim postFace As Double = If(postIsChannel, postCenter - item.PostWidth / 2.0 + item.PostWebThickness, postCenter + item.PostWidth / 2.0)
                    Dim boltHead As Double = Math.Max(item.RailThickness * 2.0, item.BoltDiameter * 0.35)
                    Dim boltShoulder As Double = Math.Max(item.RailThickness * 2.5, item.BoltDiameter * 0.6)
                    ' The bolt spans from one head thickness inside the rail's innermost Y to one
                    ' shoulder length past the post face.
                    Dim boltFrom As Double = consoleOuter - boltHead
                    Dim boltTo As Double = postFace + boltShoulder
                    Dim boltCenter As Vector3D = frame.Base + New Vector3D(0.0, 0.0, profileMinimum) + outward * ((boltFrom + boltTo) / 2.0)
                    ' Shank, head and shoulder are separate cylinders with 12, 16 and 6 sides; the
                    ' head radius equals the bolt diameter, twice the shank radius.
                    AppendCylinder(fittingMesh, boltCenter, outward, item.BoltDiameter / 2.0, boltTo - boltFrom, 12)
                    AppendCylinder(fittingMesh, frame.Base + New Vector3D(0.0, 0.0, profileMinimum) + outward * (consoleOuter - boltHead / 2.0), outward, item.BoltDiameter, boltHead, 16)
                    AppendCylinder(fittingMesh, frame.Base + New Vector3D(0.0, 0.0, profileMinimum) + outward * (postFace + boltShoulder / 2.0), outward, item.BoltDiameter * 0.9, boltShoulder, 6)
                End If
            Next
        Next

        If item.DetailLevel = BridgeFenceDetailLevel.Detailed Then
            ' Reflectors use their own spacing and the fixed reflector footprint of 0.17.
            For Each stationOffset In RepeatOffsets(runFence.StartOffset, runFence.EndOffset, item.ReflectorSpacing, ReflectorFootprintLength())
                Dim frame = ResolveFrame(alignment, transverseOffset, deck, sourceSurface, item, stationOffset)
                Dim profileTop As Double = baseProfileMinimum
                Dim bodyOffset As Double = HorizontalProfileRange(BarrierRailProfile(item), profileTop).Item1 - referenceShift
                ' Innermost profile Y over a band of ±0.0525 around the reflector height, the same
                ' half-height the reflector wing plates use at their near edge.
                Dim profileClearance As Double = ProfileMinimumOverHeightRange(BarrierRailProfile(item), profileTop - 0.0525, profileTop + 0.0525) - referenceShift
                For Each direction In {-0.025, 0.025}
                    ' The rods run from that clearance plane to the profile's inner face at
                    ' reflector height; when the profile does not recede there the length is not
                    ' positive and no rod is added.
                    Dim length As Double = bodyOffset - profileClearance
                    If length > Tolerance Then
                        AppendCylinder(fittingMesh, frame.Base + New Vector3D(0.0, 0.0, profileTop + direction) + frame.Outward * ((bodyOffset + profileClearance) / 2.0), frame.Outward, 0.004, length, 10)
                    End If
                Next
                ' The assembly is mounted on the clearance plane, so it sits inside the innermost
                ' part of the rail within its own height.
                AppendReflectorAssembly(fittingMesh, reflectorMesh, frame, profileClearance, profileTop)
            Next
        End If
    End Sub

    Private Shared Sub AppendBarrierPost(mesh As BridgeCustomBeamMesh, frame As FenceFrame, supportDirection As Vector3D, centerSupport As Double, bottom As Double, top As Double, item As BridgeFenceElementParameters)
        ' The post centre is measured from the frame base along the support direction, which Build
        ' passes as the frame's outward axis.
        Dim center As Vector3D = frame.Base + supportDirection * centerSupport
        If item.PostSectionKind = BridgeFencePostSectionKind.SolidRectangle Then
            AppendBox(mesh, center + New Vector3D(0.0, 0.0, (bottom + top) / 2.0), frame.Tangent, frame.Outward, item.PostDepth, item.PostWidth, top - bottom)
            Return
        End If

        ' Channel section: half depth runs along the fence and half width across it; the web
        ' occupies the inner width from -b to -b + tw and flanges of thickness tf run at both
        ' depth ends to +b, so the open side faces outward.
        Dim h As Double = item.PostDepth / 2.0
        Dim b As Double = item.PostWidth / 2.0
        Dim tf As Double = item.PostFlangeThickness
        Dim tw As Double = item.PostWebThickness
        Dim section As New List(Of BridgeFenceProfilePoint) From {
            New BridgeFenceProfilePoint(-h, -b),
            New BridgeFenceProfilePoint(h, -b),
            New BridgeFenceProfilePoint(h, b),
            New BridgeFenceProfilePoint(h - tf, b),
            New BridgeFenceProfilePoint(h - tf, -b + tw),
            New BridgeFenceProfilePoint(-h + tf, -b + tw),
            New BridgeFenceProfilePoint(-h + tf, b),
            New BridgeFenceProfilePoint(-h, b)
        }
        ' Validation keeps tw below the width and 2·tf below the depth, so this eight-point
        ' section stays a simple polygon.
        AppendVerticalPrism(mesh, center, frame.Tangent, supportDirection, section, bottom, top)
    End Sub

    Private Shared Sub AppendVerticalPrism(mesh As BridgeCustomBeamMesh, center As Vector3D, along As Vector3D, across As Vector3D, section As List(Of BridgeFenceProfilePoint), bottom As Double, top As Double)
        ' Start indices let the orientation check cover only this prism when the mesh already
        ' holds other parts.
        Dim vertexStart As Integer = mesh.Vertices.Count
        Dim triangleStart As Integer = mesh.Triangles.Count
        Dim normalizedSection As List(Of BridgeFenceProfilePoint) = NormalizeProfile(section)
        Dim bottomRing(normalizedSection.Count - 1) As Integer
        Dim topRing(normalizedSection.Count - 1) As Integer
        For index = 0 To normalizedSection.Count - 1
            Dim point = normalizedSection(index)
            bottomRing(index) = mesh.Vertices.Count
            ' Section Y runs along the fence and section Z across it; bottom and top vertices are
            ' interleaved, so the two rings use alternate indices.
            mesh.Vertices.Add(center + along * point.Y + across * point.Z + New Vector3D(0.0, 0.0, bottom))
            topRing(index) = mesh.Vertices.Count
            mesh.Vertices.Add(center + along * point.Y + across * point.Z + New Vector3D(0.0, 0.0, top))
        Next
        AddRingSides(mesh, bottomRing, topRing)
        AddCap(mesh, normalizedSection, bottomRing, False)
        AddCap(mesh, normalizedSection, topRing, True)
        EnsurePrimitivePositiveVolume(mesh, vertexStart, triangleStart)
    End Sub

    Private Shared Function HorizontalProfileRange(profile As IList(Of BridgeFenceProfilePoint), height As Double) As Tuple(Of Double, Double)
        ' Treats the profile as a closed polygon and collects the Y of every edge crossing the
        ' horizontal line at the given height.
        Dim values As New List(Of Double)()
        For index = 0 To profile.Count - 1
            Dim first = profile(index)
            Dim second = profile((index + 1) Mod profile.Count)
            ' A horizontal edge lying on the line contributes both endpoints; other horizontal
            ' edges are skipped to avoid dividing by zero.
            If Math.Abs(first.Z - second.Z) <= Tolerance Then
                If Math.Abs(height - first.Z) <= Tolerance Then
                    values.Add(first.Y)
                    values.Add(second.Y)
                End If
            ElseIf Not (height < Math.Min(first.Z, second.Z) - Tolerance OrElse height > Math.Max(first.Z, second.Z) + Tolerance) Then
                Dim parameter As Double = (height - first.Z) / (second.Z - first.Z)
                values.Add(first.Y + (second.Y - first.Y) * parameter)
            End If
        Next
        ' When the line misses the profile, the full Y extent is the fallback. Example: a
        ' rectangle Y 0–0.3, Z 0–0.5 at height 0.25 yields 0 and 0.3 from its vertical edges.
        If values.Count = 0 Then Return Tuple.Create(profile.Min(Function(point) point.Y), profile.Max(Function(point) point.Y))
        Return Tuple.Create(values.Min(), values.Max())
    End Function

    Private Shared Function ProfileMinimumOverHeightRange(profile As IList(Of BridgeFenceProfilePoint), minimumHeight As Double, maximumHeight As Double) As Double
        ' The inner boundary is piecewise linear between vertex heights, so its minimum over the
        ' band occurs at the band ends or at a vertex height inside it; only those heights are
        ' sampled.
        Dim criticalHeights As New List(Of Double)() From {minimumHeight, maximumHeight}
        criticalHeights.AddRange(profile.Where(Function(point) point.Z > minimumHeight + Tolerance AndAlso point.Z < maximumHeight - Tolerance).Select(Function(point) point.Z))
        Return criticalHeights.Min(Function(height) HorizontalProfileRange(profile, height).Item1)
    End Function

    Private Shared Sub AppendReflectorAssembly(fittingMesh As BridgeCustomBeamMesh, reflectorMesh As BridgeCustomBeamMesh, frame As FenceFrame, mountPlane As Double, centerHeight As Double)
        Dim center As Vector3D = frame.Base + New Vector3D(0.0, 0.0, centerHeight)
        Dim outward As Vector3D = frame.Outward

        ' Опорная пластина расположена у плоскости крепления, а пластины
        ' отражателя лежат в наклонных плоскостях по обе стороны от неё.
        AppendBox(fittingMesh, center + outward * (mountPlane - 0.007), frame.Tangent, outward, 0.038, 0.014, 0.082)
        ' Two wing plates mirror each other across the fence direction, running from 0.004 to
        ' 0.084 along the fence and receding from 0.003 to 0.045 inside the mount plane; their
        ' total spread of 0.168 fits the 0.17 reflector footprint.
        For Each side In {-1, 1}
            Dim lateral As Double = CDbl(side)
            Dim nearLateral As Double = lateral * 0.004
            Dim farLateral As Double = lateral * 0.084
            Dim nearCross As Double = mountPlane - 0.003
            Dim farCross As Double = mountPlane - 0.045
            ' The wing normal is horizontal, perpendicular to the wing line, and is turned to
            ' point against the outward axis.
            Dim plateNormal As Vector3D = Vector3D.Cross(frame.Tangent * (farLateral - nearLateral) + outward * (farCross - nearCross), Vector3D.UnitZ)
            plateNormal /= plateNormal.Length
            If Vector3D.Dot(plateNormal, outward) > 0.0 Then plateNormal *= -1.0
            ' Each wing is 0.105 high at its near edge and tapers to 0.061 at its far edge.
            AppendTrapezoidPlate(fittingMesh, center + frame.Tangent * nearLateral + outward * nearCross - New Vector3D(0.0, 0.0, 0.0525), center + frame.Tangent * farLateral + outward * farCross - New Vector3D(0.0, 0.0, 0.0305), center + frame.Tangent * farLateral + outward * farCross + New Vector3D(0.0, 0.0, 0.0305), center + frame.Tangent * nearLateral + outward * nearCross + New Vector3D(0.0, 0.0, 0.0525), plateNormal, 0.003, BridgeCustomBeamTriangleKind.Outer)
            ' The two reflector faces are tagged with different triangle kinds, Hole on the side
            ' -1 wing and Outer on the side +1 wing.
            Dim reflectorKind As BridgeCustomBeamTriangleKind = If(side < 0, BridgeCustomBeamTriangleKind.Hole, BridgeCustomBeamTriangleKind.Outer)
            Dim nearReflector As Double = lateral * 0.01
            Dim farReflector As Double = lateral * 0.077
            ' The reflector's lateral limits are converted into parameters along the wing line,
            ' 0.075 and 0.9125 here, so its inward positions follow the wing.
            Dim nearParameter As Double = (Math.Abs(nearReflector) - Math.Abs(nearLateral)) / (Math.Abs(farLateral) - Math.Abs(nearLateral))
            Dim farParameter As Double = (Math.Abs(farReflector) - Math.Abs(nearLateral)) / (Math.Abs(farLateral) - Math.Abs(nearLateral))
            Dim nearCrossReflector As Double = nearCross + (farCross - nearCross) * nearParameter
            Dim farCrossReflector As Double = nearCross + (farCross - nearCross) * farParameter
            ' The reflector is lifted off the wing by 1.5 times its own thickness along the wing
            ' normal.
            Dim offset As Vector3D = plateNormal * (0.0015 * 1.5)
            AppendTrapezoidPlate(reflectorMesh, center + frame.Tangent * nearReflector + outward * nearCrossReflector - New Vector3D(0.0, 0.0, 0.045) + offset, center + frame.Tangent * farReflector + outward * farCrossReflector - New Vector3D(0.0, 0.0, 0.025) + offset, center + frame.Tangent * farReflector + outward * farCrossReflector + New Vector3D(0.0, 0.0, 0.025) + offset, center + frame.Tangent * nearReflector + outward * nearCrossReflector + New Vector3D(0.0, 0.0, 0.045) + offset, plateNormal, 0.0015, reflectorKind)
        Next
    End Sub

    Private Shared Sub AppendTrapezoidPlate(mesh As BridgeCustomBeamMesh, first As Vector3D, second As Vector3D, third As Vector3D, fourth As Vector3D, normal As Vector3D, thickness As Double, kind As BridgeCustomBeamTriangleKind)
        Dim triangleStart As Integer = mesh.Triangles.Count
        ' The normal is normalised here, so only its direction matters; the two faces sit half a
        ' thickness on either side of the given corners.
        Dim half As Vector3D = normal / normal.Length * (thickness / 2.0)
        Dim firstVertex As Integer = mesh.Vertices.Count
        mesh.Vertices.AddRange(New Vector3D() {first - half, second - half, third - half, fourth - half, first + half, second + half, third + half, fourth + half})
        ' Six quadrilateral faces, two triangles each: eight vertices and twelve triangles; the
        ' winding is corrected afterwards, so the corners may be given in either order.
        For Each triangle In {New Integer() {0, 2, 1}, New Integer() {0, 3, 2}, New Integer() {4, 5, 6}, New Integer() {4, 6, 7}, New Integer() {0, 1, 5}, New Integer() {0, 5, 4}, New Integer() {1, 2, 6}, New Integer() {1, 6, 5}, New Integer() {2, 3, 7}, New Integer() {2, 7, 6}, New Integer() {3, 0, 4}, New Integer() {3, 4, 7}}
            mesh.Triangles.Add(New BridgeCustomBeamTriangle(firstVertex + triangle(0), firstVertex + triangle(1), firstVertex + triangle(2), kind))
        Next
        EnsurePrimitivePositiveVolume(mesh, firstVertex, triangleStart)
    End Sub

    Private Shared Sub AddRailingGeometry(alignment As Alignment, transverseOffset As Double, deck As BridgeDeckParameters, sourceSurface As Surface, item As BridgeFenceElementParameters, run As FenceRun, railMesh As BridgeCustomBeamMesh, postMesh As BridgeCustomBeamMesh, includePosts As Boolean)
        Dim barSize As Double = item.RailingBarSize
        ' Transverse position of the rail bars' inner face relative to the frame base; bars,
        ' diagonals and posts are all offset from it.
        Dim contactBehind As Double = RailingContactBehind(item)
        Dim postOffsets = RepeatOffsets(run.StartOffset, run.EndOffset, item.PostSpacing, BarrierPostFootprintLength(item))
        Dim crossPostOffsets As List(Of Double) = Nothing
        Dim crossOffsets As IEnumerable(Of Double) = Nothing
        ' Crossed style merges the post stations into the rail sweeps, so diagonal ends meet rail
        ' vertices.
        If item.RailingStyle = BridgeFenceRailingStyle.Crossed Then
            crossPostOffsets = postOffsets
            crossOffsets = postOffsets
        End If
        Dim centerHeights As New List(Of Double)()
        If item.RailingStyle = BridgeFenceRailingStyle.HorizontalRails Then
            ' Horizontal rails are evenly spaced between centre heights barSize/2 and height -
            ' barSize/2, e.g. height 1.1, bar 0.1 and three rails give 0.05, 0.55 and 1.05; one
            ' rail sits at the top.
            For index = 1 To item.RailingRailCount
                If item.RailingRailCount = 1 Then
                    centerHeights.Add(item.RailingHeight - barSize / 2.0)
                Else
                    centerHeights.Add(barSize / 2.0 + (item.RailingHeight - barSize) * CDbl(index - 1) / CDbl(item.RailingRailCount - 1))
                End If
            Next
        Else
            ' Other styles get one bottom and one top rail for bars or diagonals to attach to.
            centerHeights.Add(barSize / 2.0)
            centerHeights.Add(item.RailingHeight - barSize / 2.0)
        End If
        ' Distinct prevents sweeping the same rail twice when two computed heights coincide
        ' exactly.
        For Each centerHeight In centerHeights.Distinct()
            AppendMesh(railMesh, CreateSweepMesh(alignment, transverseOffset, deck, sourceSurface, item, run.StartOffset, run.EndOffset, RailingRailProfile(item, centerHeight, contactBehind), crossOffsets))
        Next
        If item.RailingStyle = BridgeFenceRailingStyle.VerticalBars Then
            For Each stationOffset In RepeatOffsets(run.StartOffset, run.EndOffset, item.RailingBarSpacing, barSize)
                Dim frame = ResolveFrame(alignment, transverseOffset, deck, sourceSurface, item, stationOffset)
                Dim outward As Vector3D = frame.Outward
                ' Each bar is centred at half the railing height and as tall as height minus
                ' barSize, so it spans between the bottom and top rail centre lines.
                AppendBox(railMesh, frame.Base + outward * (contactBehind + barSize / 2.0) + New Vector3D(0.0, 0.0, item.RailingHeight / 2.0), frame.Tangent, frame.Outward, barSize, barSize, Math.Max(barSize, item.RailingHeight - barSize))
            Next
        ElseIf item.RailingStyle = BridgeFenceRailingStyle.Crossed Then
            ' Ветви креста соединяют верхнюю и нижнюю трубы поручня
            ' между соседними стойками.
            For index = 0 To crossPostOffsets.Count - 2
                Dim firstFrame = ResolveFrame(alignment, transverseOffset, deck, sourceSurface, item, crossPostOffsets(index))
                Dim secondFrame = ResolveFrame(alignment, transverseOffset, deck, sourceSurface, item, crossPostOffsets(index + 1))
                Dim firstOutward As Vector3D = firstFrame.Outward
                Dim secondOutward As Vector3D = secondFrame.Outward
                ' End points are computed in each post's own frame, so on curves the diagonals
                ' follow the changing outward direction.
                Dim firstLower As Vector3D = firstFrame.Base + firstOutward * (contactBehind + barSize / 2.0) + New Vector3D(0.0, 0.0, barSize / 2.0)
                Dim firstUpper As Vector3D = firstFrame.Base + firstOutward * (contactBehind + barSize / 2.0) + New Vector3D(0.0, 0.0, item.RailingHeight - barSize / 2.0)
                Dim secondLower As Vector3D = secondFrame.Base + secondOutward * (contactBehind + barSize / 2.0) + New Vector3D(0.0, 0.0, barSize / 2.0)
                Dim secondUpper As Vector3D = secondFrame.Base + secondOutward * (contactBehind + barSize / 2.0) + New Vector3D(0.0, 0.0, item.RailingHeight - barSize / 2.0)
                ' Two diagonals per bay, lower-to-upper each way, form an X between adjacent
                ' posts.
                AppendRailingDiagonal(railMesh, firstLower, secondUpper, firstFrame.Outward, secondFrame.Outward, barSize)
                AppendRailingDiagonal(railMesh, firstUpper, secondLower, firstFrame.Outward, secondFrame.Outward, barSize)
            Next
        End If
        ' Only standalone railings add posts; on barriers they come from AddBarrierRepeats.
        If includePosts Then
            For Each stationOffset In postOffsets
                Dim frame = ResolveFrame(alignment, transverseOffset, deck, sourceSurface, item, stationOffset)
                Dim outward As Vector3D = frame.Outward
                Dim readableTop As Double = item.RailingHeight - barSize / 2.0
                ' The post stands directly behind the bars and rises from the frame base to the
                ' centre line of the top rail.
                AppendBox(postMesh, frame.Base + outward * (contactBehind + barSize + item.PostWidth / 2.0) + New Vector3D(0.0, 0.0, readableTop / 2.0), frame.Tangent, frame.Outward, item.PostDepth, item.PostWidth, readableTop)
            Next
        End If
    End Sub

    Private Shared Function RailingPanelOffsets(startOffset As Double, endOffset As Double, spacing As Double) As List(Of Double)
        ' Inset at both ends is a quarter of the interval but at most 0.05; interior stations step
        ' by spacing and the inset end is always added. Example: 0–1 with spacing 0.3 gives 0.05,
        ' 0.35, 0.65, 0.95.
        Dim overlap As Double = Math.Min((endOffset - startOffset) / 4.0, 0.05)
        Dim result As New List(Of Double) From {startOffset + overlap}
        Dim cursor As Double = startOffset + overlap + spacing
        Do While cursor < endOffset - overlap - Tolerance
            result.Add(cursor)
            cursor += spacing
        Loop
        result.Add(endOffset - overlap)
        Return result
    End Function

    Private Shared Function ResolveFrame(alignment As Alignment, transverseOffset As Double, deck As BridgeDeckParameters, sourceSurface As Surface, item As BridgeFenceElementParameters, stationOffset As Double) As FenceFrame
        Dim anchor = ResolveAnchor(alignment, transverseOffset, deck, sourceSurface, item, stationOffset)
        ' A profile point at the reference shift maps to the reference line plus LateralOffset, at
        ' anchor elevation plus VerticalOffset.
        Dim profilePoint As New BridgeFenceProfilePoint(ProfileReferenceShift(item), 0.0)
        Dim basePoint As Vector3D = ToProfileWorld(alignment, item, anchor, transverseOffset, profilePoint)
        ' Probe half-length is deck length / 10000 clamped to 0.005–0.05, e.g. 0.03 for a 300 m
        ' deck.
        Dim probe As Double = Math.Min(0.05, Math.Max(0.005, (deck.EndStation - deck.StartStation) / 10000.0))
        Dim deckLength As Double = deck.EndStation - deck.StartStation
        ' Probes are clamped to the deck, so at deck ends the tangent is a one-sided difference;
        ' equal probes would give no direction and throw.
        Dim probeStart As Double = Math.Max(0.0, stationOffset - probe)
        Dim probeEnd As Double = Math.Min(deckLength, stationOffset + probe)
        If probeStart = probeEnd Then
            Throw New InvalidOperationException(DisplayName(item) & ": не удалось определить направление ограждения.")
        End If
        Dim startAnchor = ResolveAnchor(alignment, transverseOffset, deck, sourceSurface, item, probeStart)
        Dim endAnchor = ResolveAnchor(alignment, transverseOffset, deck, sourceSurface, item, probeEnd)
        Dim startPoint As Vector3D = ToProfileWorld(alignment, item, startAnchor, transverseOffset, profilePoint)
        Dim endPoint As Vector3D = ToProfileWorld(alignment, item, endAnchor, transverseOffset, profilePoint)
        ' Tangent comes from a central difference of the reference line and is flattened to
        ' horizontal.
        Dim tangent As New Vector3D(endPoint.X - startPoint.X, endPoint.Y - startPoint.Y, 0.0)
        If tangent.Length <= Tolerance Then
            Throw New InvalidOperationException(DisplayName(item) & ": не удалось определить направление ограждения.")
        End If
        tangent /= tangent.Length

        ' Mapping a point one unit further in profile Y gives the outward axis in world terms,
        ' already including the side sign, flattened to horizontal.
        Dim outwardPoint As New BridgeFenceProfilePoint(profilePoint.Y + 1.0, profilePoint.Z)
        Dim outwardPointWorld As Vector3D = ToProfileWorld(alignment, item, anchor, transverseOffset, outwardPoint)
        Dim outward As New Vector3D(outwardPointWorld.X - basePoint.X, outwardPointWorld.Y - basePoint.Y, 0.0)
        If outward.Length <= Tolerance Then
            Throw New InvalidOperationException(DisplayName(item) & ": не удалось определить поперечное направление ограждения.")
        End If
        outward /= outward.Length
        Return New FenceFrame(basePoint, tangent, outward)
    End Function

    ''' <summary>
    ''' Length runs along the tangent, width along outward and height along world Z; tangent and
    ''' outward are expected to be unit vectors, as ResolveFrame returns them.
    ''' </summary>
    Private Shared Sub AppendBox(mesh As BridgeCustomBeamMesh, center As Vector3D, tangent As Vector3D, outward As Vector3D, length As Double, width As Double, height As Double)
        Dim triangleStart As Integer = mesh.Triangles.Count
        Dim longitudinal As Vector3D = tangent * (length / 2.0)
        Dim lateral As Vector3D = outward * (width / 2.0)
        Dim upward As New Vector3D(0.0, 0.0, height / 2.0)
        Dim a As Integer = mesh.Vertices.Count
        mesh.Vertices.AddRange(New Vector3D() {center - longitudinal - lateral - upward, center + longitudinal - lateral - upward, center + longitudinal + lateral - upward, center - longitudinal + lateral - upward, center - longitudinal - lateral + upward, center + longitudinal - lateral + upward, center + longitudinal + lateral + upward, center - longitudinal + lateral + upward})
        ' Bottom vertices use indices 0–3 and top 4–7; twelve triangles close the box, and the
        ' orientation check fixes the winding for mirrored left and right frames.
        For Each triangle In {New Integer() {0, 2, 1}, New Integer() {0, 3, 2}, New Integer() {4, 5, 6}, New Integer() {4, 6, 7}, New Integer() {0, 1, 5}, New Integer() {0, 5, 4}, New Integer() {1, 2, 6}, New Integer() {1, 6, 5}, New Integer() {2, 3, 7}, New Integer() {2, 7, 6}, New Integer() {3, 0, 4}, New Integer() {3, 4, 7}}
            mesh.Triangles.Add(New BridgeCustomBeamTriangle(a + triangle(0), a + triangle(1), a + triangle(2), BridgeCustomBeamTriangleKind.Outer))
        Next
        EnsurePrimitivePositiveVolume(mesh, a, triangleStart)
    End Sub

    ''' <summary>
    ''' Unlike AppendBox both directions are normalised here and the third axis is their cross
    ''' product, so the box can tilt; AppendRailingDiagonal uses it for sloped bars.
    ''' </summary>
    Private Shared Sub AppendOrientedBox(mesh As BridgeCustomBeamMesh, center As Vector3D, alongDirection As Vector3D, outward As Vector3D, length As Double, width As Double, thickness As Double)
        Dim triangleStart As Integer = mesh.Triangles.Count
        Dim longitudinal As Vector3D = alongDirection / alongDirection.Length * (length / 2.0)
        Dim lateral As Vector3D = outward / outward.Length * (width / 2.0)
        Dim vertical As Vector3D = Vector3D.Cross(alongDirection, outward)
        vertical /= vertical.Length
        vertical *= thickness / 2.0
        Dim firstVertex As Integer = mesh.Vertices.Count
        mesh.Vertices.AddRange(New Vector3D() {center - longitudinal - lateral - vertical, center + longitudinal - lateral - vertical, center + longitudinal + lateral - vertical, center - longitudinal + lateral - vertical, center - longitudinal - lateral + vertical, center + longitudinal - lateral + vertical, center + longitudinal + lateral + vertical, center - longitudinal + lateral + vertical})
        For Each triangle In {New Integer() {0, 2, 1}, New Integer() {0, 3, 2}, New Integer() {4, 5, 6}, New Integer() {4, 6, 7}, New Integer() {0, 1, 5}, New Integer() {0, 5, 4}, New Integer() {1, 2, 6}, New Integer() {1, 6, 5}, New Integer() {2, 3, 7}, New Integer() {2, 7, 6}, New Integer() {3, 0, 4}, New Integer() {3, 4, 7}}
            mesh.Triangles.Add(New BridgeCustomBeamTriangle(firstVertex + triangle(0), firstVertex + triangle(1), firstVertex + triangle(2), BridgeCustomBeamTriangleKind.Outer))
        Next
        EnsurePrimitivePositiveVolume(mesh, firstVertex, triangleStart)
    End Sub

    Private Shared Sub AppendCylinder(mesh As BridgeCustomBeamMesh, center As Vector3D, axis As Vector3D, radius As Double, length As Double, sides As Integer)
        Dim triangleStart As Integer = mesh.Triangles.Count
        Dim longitudinal As Vector3D = axis / axis.Length
        ' The first radial axis is horizontal and perpendicular to the axis; for a vertical axis
        ' it would vanish, so world X is used instead.
        Dim radial As New Vector3D(-longitudinal.Y, longitudinal.X, 0.0)
        If radial.Length <= Tolerance Then radial = New Vector3D(1.0, 0.0, 0.0)
        radial /= radial.Length
        ' The binormal is the axis crossed with the radial axis, completing a right-handed basis
        ' around the cylinder.
        Dim binormal As New Vector3D(longitudinal.Y * radial.Z - longitudinal.Z * radial.Y, longitudinal.Z * radial.X - longitudinal.X * radial.Z, longitudinal.X * radial.Y - longitudinal.Y * radial.X)
        Dim startPoint As Vector3D = center - longitudinal * (length / 2.0)
        Dim endPoint As Vector3D = center + longitudinal * (length / 2.0)
        Dim firstRingStart As Integer = mesh.Vertices.Count
        ' Two rings of sides vertices come first, then the two cap centres: 2·sides + 2 vertices
        ' and 4·sides triangles, e.g. 26 vertices and 48 triangles for 12 sides.
        For endIndex = 0 To 1
            Dim endCenter As Vector3D = If(endIndex = 0, startPoint, endPoint)
            For side = 0 To sides - 1
                Dim angle As Double = 2.0 * Math.PI * side / CDbl(sides)
                mesh.Vertices.Add(endCenter + radial * (Math.Cos(angle) * radius) + binormal * (Math.Sin(angle) * radius))
            Next
        Next
        Dim startCap As Integer = mesh.Vertices.Count
        mesh.Vertices.Add(startPoint)
        Dim endCap As Integer = mesh.Vertices.Count
        mesh.Vertices.Add(endPoint)
        For side = 0 To sides - 1
            Dim nextSide As Integer = (side + 1) Mod sides
            ' Two side triangles per segment, then one fan triangle on each cap, tagged with the
            ' cap-start or cap-end kind.
            mesh.Triangles.Add(New BridgeCustomBeamTriangle(firstRingStart + side, firstRingStart + sides + nextSide, firstRingStart + sides + side, BridgeCustomBeamTriangleKind.Outer))
            mesh.Triangles.Add(New BridgeCustomBeamTriangle(firstRingStart + side, firstRingStart + nextSide, firstRingStart + sides + nextSide, BridgeCustomBeamTriangleKind.Outer))
            mesh.Triangles.Add(New BridgeCustomBeamTriangle(startCap, firstRingStart + nextSide, firstRingStart + side, BridgeCustomBeamTriangleKind.CapStart))
            mesh.Triangles.Add(New BridgeCustomBeamTriangle(endCap, firstRingStart + sides + side, firstRingStart + sides + nextSide, BridgeCustomBeamTriangleKind.CapEnd))
        Next
        EnsurePrimitivePositiveVolume(mesh, firstRingStart, triangleStart)
    End Sub

    ''' <summary>
    ''' Places repeated parts so half a footprint stays inside each run end. Example: run 0–10,
    ''' spacing 2, footprint 0.4 gives 0.2, 2.2, 4.2, 6.2, 8.2 and 9.8.
    ''' </summary>
    Private Shared Function RepeatOffsets(startOffset As Double, endOffset As Double, spacing As Double, footprintLength As Double) As List(Of Double)
        Dim result As New List(Of Double)()
        Dim half As Double = footprintLength / 2.0
        Dim firstOffset As Double = startOffset + half
        Dim lastOffset As Double = endOffset - half
        ' A run shorter than one footprint cannot hold a part and throws.
        If lastOffset < firstOffset - Tolerance Then
            Throw New InvalidOperationException("Участок ограждения короче продольного размера повторяемой детали.")
        End If
        Dim available As Double = Math.Max(0.0, lastOffset - firstOffset)
        ' The triangle cap doubles as a ceiling on the number of repeated parts.
        If Math.Ceiling(available / spacing) + 1.0 > CDbl(MaximumGeneratedTriangles) Then
            Throw New InvalidOperationException("Шаг повторяемых деталей создаёт слишком плотную модель. Увеличьте шаг.")
        End If
        ' When the free length is under one footprint a single part is centred in the run, e.g.
        ' run 0–0.6 with footprint 0.4 gives one part at 0.3.
        If available < footprintLength - Tolerance Then
            result.Add((startOffset + endOffset) / 2.0)
            Return result
        End If
        result.Add(firstOffset)
        Dim cursor As Double = firstOffset + spacing
        Do While cursor <= lastOffset + Tolerance
            ' Min pulls a cursor that overshoots the last station within tolerance back onto it.
            result.Add(Math.Min(cursor, lastOffset))
            cursor += spacing
        Loop
        ' The end station is added only when it lies at least one footprint past the previous
        ' part, so the last two parts never overlap.
        If lastOffset - result(result.Count - 1) >= footprintLength - Tolerance Then result.Add(lastOffset)
        Return result
    End Function

    Private Shared Function SampleOffsets(deck As BridgeDeckParameters, startOffset As Double, endOffset As Double) As List(Of Double)
        ' Run ends are always sampled, so even a very short run gives at least two distinct
        ' stations.
        Dim offsets As New SortedSet(Of Double) From {startOffset, endOffset}
        ' Example: run 0–5 splits into three pieces at 1.667 and 3.333; a lane width point at
        ' offset 2 adds one more sample.
        Dim count As Integer = Math.Max(1, CInt(Math.Ceiling((endOffset - startOffset) / SampleStep)))
        For index = 1 To count - 1
            offsets.Add(startOffset + (endOffset - startOffset) * index / count)
        Next
        For Each element In deck.Elements
            ' Width points of enabled lanes strictly inside the run are added, so sweeps get
            ' vertices where lane edges change direction.
            If element.Enabled AndAlso element.Widths IsNot Nothing Then
                For Each widthPoint In element.Widths
                    Dim offset As Double = widthPoint.Station - deck.StartStation
                    If offset > startOffset + Tolerance AndAlso offset < endOffset - Tolerance Then offsets.Add(offset)
                Next
            End If
        Next
        Return offsets.ToList()
    End Function

    ''' <summary>
    ''' Transverse extent in raw profile Y of everything built for the element; plan outlines and
    ''' the overlap check both use it, with the reference shift applied later.
    ''' </summary>
    Private Shared Function PhysicalProfileRange(item As BridgeFenceElementParameters) As Tuple(Of Double, Double)
        Dim profile As IList(Of BridgeFenceProfilePoint) = EffectiveProfile(item)
        Dim left As Double = profile.Min(Function(point) point.Y)
        Dim right As Double = profile.Max(Function(point) point.Y)
        If item.Kind <> BridgeFenceKind.Barrier AndAlso item.Kind <> BridgeFenceKind.Railing Then Return Tuple.Create(left, right)
        If item.Kind = BridgeFenceKind.Railing Then
            ' A railing spans from half a bar inside its centre line to the outer face of its
            ' posts.
            Dim halfSpan As Double = item.RailingBarSize / 2.0
            Return Tuple.Create(-halfSpan, halfSpan + item.PostWidth)
        End If

        Dim centerHeight As Double = (profile.Min(Function(point) point.Z) + profile.Max(Function(point) point.Z)) / 2.0
        Dim horizontal As Tuple(Of Double, Double) = HorizontalProfileRange(profile, centerHeight)
        ' For barriers the outer limit reaches the post's outer face, measured like
        ' AddBarrierRepeats does: rail face at mid-height plus console length plus post width.
        Dim postOuter As Double = horizontal.Item2 + item.ConsoleLength + item.PostWidth
        right = Math.Max(right, postOuter)
        If item.RailingEnabled Then right = Math.Max(right, horizontal.Item2 + item.ConsoleLength + item.RailingBarSize)
        ' At Detailed level the bolt extends the outside by one diameter and the reflector
        ' assembly extends the inside 0.055 beyond the clearance plane.
        If item.DetailLevel = BridgeFenceDetailLevel.Detailed Then
            right = Math.Max(right, postOuter + item.BoltDiameter)
            Dim reflectorMinimum As Double = ProfileMinimumOverHeightRange(profile, centerHeight - 0.0525, centerHeight + 0.0525)
            left = Math.Min(left, reflectorMinimum - 0.055)
        End If
        Return Tuple.Create(left, right)
    End Function

    Private Shared Function BarrierPostFootprintLength(item As BridgeFenceElementParameters) As Double
        ' The diagonal of the post's plan rectangle bounds its extent along any horizontal
        ' direction; e.g. depth 0.1 and width 0.2 give about 0.224.
        Dim base As Double = Math.Sqrt(item.PostDepth * item.PostDepth + item.PostWidth * item.PostWidth)
        If item.DetailLevel >= BridgeFenceDetailLevel.Standard Then
            ' At Standard level the console's plan diagonal is also covered, and at Detailed level
            ' a bolt-assembly diagonal.
            base = Math.Max(base, Math.Sqrt((item.PostDepth * 1.5) ^ 2 + item.ConsoleLength ^ 2))
        End If
        If item.DetailLevel = BridgeFenceDetailLevel.Detailed Then
            Dim verticalProjection As Double = Math.Max(item.BoltDiameter * 2.0, item.RailThickness * 2.5)
            Dim horizontalProjection As Double = item.RailDepth + item.PostWidth + item.BoltDiameter * 2.0
            base = Math.Max(base, Math.Sqrt(verticalProjection * verticalProjection + horizontalProjection * horizontalProjection))
        End If
        Return base
    End Function

    Private Shared Function ReflectorFootprintLength() As Double
        ' Fixed reflector footprint; it covers the 0.168 spread of the reflector wings and is the
        ' minimum reflector spacing ValidateElement accepts.
        Return 0.17
    End Function

    Private Shared Function CreatePlanBoundary(alignment As Alignment, transverseOffset As Double, deck As BridgeDeckParameters, sourceSurface As Surface, item As BridgeFenceElementParameters, startOffset As Double, endOffset As Double) As List(Of Vector3D)
        Dim physicalRange As Tuple(Of Double, Double) = PhysicalProfileRange(item)
        Dim minimumY As Double = physicalRange.Item1
        Dim profileWidth As Double = physicalRange.Item2
        Dim boundary As New List(Of Vector3D)()
        Dim reverse As New List(Of Vector3D)()
        ' Inner and outer extents are sampled at the same stations as the sweeps, at zero profile
        ' height.
        For Each stationOffset In SampleOffsets(deck, startOffset, endOffset)
            Dim anchor = ResolveAnchor(alignment, transverseOffset, deck, sourceSurface, item, stationOffset)
            boundary.Add(ToProfileWorld(alignment, item, anchor, transverseOffset, New BridgeFenceProfilePoint(minimumY, 0.0)))
            reverse.Add(ToProfileWorld(alignment, item, anchor, transverseOffset, New BridgeFenceProfilePoint(profileWidth, 0.0)))
        Next
        ' Outer points are appended in reverse, so the list walks out along one side and back
        ' along the other; the first point is not repeated at the end.
        reverse.Reverse()
        boundary.AddRange(reverse)
        Return boundary
    End Function

    Private Shared Function BarrierRailProfile(item As BridgeFenceElementParameters) As List(Of BridgeFenceProfilePoint)
        ' A user profile with at least three points is used when automatic rail profiling is off;
        ' the list is returned without copying.
        If Not item.AutomaticRailProfile AndAlso item.Profile IsNot Nothing AndAlso item.Profile.Count >= 3 Then Return item.Profile
        Return BridgeFenceElementParameters.CreateBarrierProfile(item.RailCenterHeight, item.RailHeight, item.RailDepth, item.RailThickness)
    End Function

    Private Shared Function SecondaryRailProfile(item As BridgeFenceElementParameters) As List(Of BridgeFenceProfilePoint)
        ' Дополнительная балка повторяет профиль основной и смещена по высоте
        ' к заданной отметке своего центра.
        Dim result As List(Of BridgeFenceProfilePoint) = BarrierRailProfile(item).Select(Function(point) New BridgeFenceProfilePoint(point.Y, point.Z)).ToList()
        Dim profileCenter As Double = (result.Min(Function(point) point.Z) + result.Max(Function(point) point.Z)) / 2.0
        Dim shift As Double = item.SecondaryRailCenterHeight - profileCenter
        ' The points are fresh copies, so shifting Z does not alter the primary profile, which may
        ' be the element's own list. Example: primary Z 0.5–0.8 has centre 0.65, and a secondary
        ' centre of 1.0 shifts every point by 0.35.
        For Each point In result
            point.Z += shift
        Next
        Return result
    End Function

    Private Shared Function RailingRailProfile(item As BridgeFenceElementParameters, centerHeight As Double, Optional contactBehind As Double = 0.0) As List(Of BridgeFenceProfilePoint)
        Dim halfBar As Double = item.RailingBarSize / 2.0
        ' On barriers the square bar is centred half a bar beyond the contact line, so after
        ' ToProfileWorld subtracts the reference shift its inner face sits exactly at
        ' contactBehind; for other kinds it is centred at profile Y 0.
        Dim profileCenter As Double = If(item.Kind = BridgeFenceKind.Barrier, ProfileReferenceShift(item) + contactBehind + halfBar, 0.0)
        Return New List(Of BridgeFenceProfilePoint) From {
            New BridgeFenceProfilePoint(profileCenter - halfBar, centerHeight - halfBar),
            New BridgeFenceProfilePoint(profileCenter + halfBar, centerHeight - halfBar),
            New BridgeFenceProfilePoint(profileCenter + halfBar, centerHeight + halfBar),
            New BridgeFenceProfilePoint(profileCenter - halfBar, centerHeight + halfBar)
        }
    End Function

    Private Shared Function RailingContactBehind(item As BridgeFenceElementParameters) As Double
        ' For railings and other kinds this puts the bar centre at profile Y 0 relative to the
        ' frame base, matching the swept rails.
        If item.Kind <> BridgeFenceKind.Barrier Then Return -item.RailingBarSize / 2.0 - ProfileReferenceShift(item)
        ' На барьерном ограждении поручень примыкает к стойке за консолью.
        Dim profile = BarrierRailProfile(item)
        Dim referenceShift As Double = ProfileReferenceShift(item)
        Dim profileCenter As Double = (profile.Min(Function(point) point.Z) + profile.Max(Function(point) point.Z)) / 2.0
        Dim range As Tuple(Of Double, Double) = HorizontalProfileRange(profile, profileCenter)
        ' On barriers the contact line is the rail face at mid-height plus console length, the
        ' same line as the inner face of the barrier post.
        Return range.Item2 - referenceShift + item.ConsoleLength
    End Function

    Private Shared Sub AppendRailingDiagonal(mesh As BridgeCustomBeamMesh, startPoint As Vector3D, endPoint As Vector3D, startOutward As Vector3D, endOutward As Vector3D, size As Double)
        Dim direction As Vector3D = endPoint - startPoint
        ' Coincident end points yield no box.
        If direction.Length <= Tolerance Then Return
        ' The box's width direction averages the outward directions at both ends; if they cancel
        ' out, the start direction is used.
        Dim profileNormal As Vector3D = startOutward + endOutward
        If profileNormal.Length <= Tolerance Then profileNormal = startOutward
        profileNormal /= profileNormal.Length
        AppendOrientedBox(mesh, (startPoint + endPoint) / 2.0, direction, profileNormal, direction.Length, size, size)
    End Sub

    Private Shared Function ProfileReferenceShift(item As BridgeFenceElementParameters) As Double
        ' Zero unless the element uses the traffic-face reference line, where the profile's
        ' smallest Y becomes the reference.
        If item.ReferenceLine <> BridgeFenceReferenceLine.TrafficFace Then Return 0.0
        Return EffectiveProfile(item).Min(Function(point) point.Y)
    End Function

    Private Shared Function EffectiveProfile(item As BridgeFenceElementParameters) As IList(Of BridgeFenceProfilePoint)
        ' Barriers use their rail profile, railings a square bar at railing height centred at Y 0,
        ' and other kinds their stored profile.
        If item.Kind = BridgeFenceKind.Barrier Then Return BarrierRailProfile(item)
        If item.Kind = BridgeFenceKind.Railing Then Return RailingRailProfile(item, item.RailingHeight)
        Return item.Profile
    End Function

    Friend Shared Function GetEffectiveProfile(item As BridgeFenceElementParameters) As List(Of BridgeFenceProfilePoint)
        ' Returns copied points, so callers outside this class cannot change the profile through
        ' the result.
        If item Is Nothing Then Return New List(Of BridgeFenceProfilePoint)()
        Return EffectiveProfile(item).Select(Function(point) New BridgeFenceProfilePoint(point.Y, point.Z)).ToList()
    End Function

    Private Shared Function NormalizeProfile(source As IEnumerable(Of BridgeFenceProfilePoint)) As List(Of BridgeFenceProfilePoint)
        Dim result As List(Of BridgeFenceProfilePoint) = source.Select(Function(point) New BridgeFenceProfilePoint(point.Y, point.Z)).ToList()
        ' Clockwise profiles have negative shoelace area and are reversed; e.g. (0,0), (0,1),
        ' (1,0) has area -0.5 and becomes counterclockwise.
        If SignedArea(result) < 0.0 Then result.Reverse()
        Return result
    End Function

    Private Shared Sub AddRingSides(mesh As BridgeCustomBeamMesh, first As Integer(), second As Integer())
        ' Two triangles per profile edge connect matching vertices of consecutive rings, wrapping
        ' from the last vertex to the first; the final volume check corrects the overall winding.
        For index = 0 To first.Length - 1
            Dim nextIndex As Integer = (index + 1) Mod first.Length
            mesh.Triangles.Add(New BridgeCustomBeamTriangle(first(index), first(nextIndex), second(nextIndex), BridgeCustomBeamTriangleKind.Outer))
            mesh.Triangles.Add(New BridgeCustomBeamTriangle(first(index), second(nextIndex), second(index), BridgeCustomBeamTriangleKind.Outer))
        Next
    End Sub

    Private Shared Sub AddCap(mesh As BridgeCustomBeamMesh, profile As List(Of BridgeFenceProfilePoint), ring As Integer(), isEnd As Boolean)
        Dim coordinates As List(Of NetTopologySuite.Geometries.Coordinate) = profile.Select(Function(point) New NetTopologySuite.Geometries.Coordinate(point.Y, point.Z)).ToList()
        ' A linear ring must be closed, so the first coordinate is repeated at the end.
        coordinates.Add(coordinates(0).Copy())
        Dim triangulation As NetTopologySuite.Geometries.Geometry = ConstrainedDelaunayTriangulator.Triangulate(Factory.CreatePolygon(Factory.CreateLinearRing(coordinates.ToArray())))
        For index = 0 To triangulation.NumGeometries - 1
            Dim polygon = TryCast(triangulation.GetGeometryN(index), NetTopologySuite.Geometries.Polygon)
            ' Non-polygon parts and slivers with area up to 1e-12 are skipped.
            If polygon Is Nothing OrElse polygon.Area <= 0.000000000001 Then Continue For
            Dim cap = polygon.ExteriorRing.Coordinates
            ' Each triangle corner is mapped back to its ring vertex by matching it to a profile
            ' point.
            Dim indices As Integer() = {FindProfilePoint(profile, ring, cap(0)), FindProfilePoint(profile, ring, cap(1)), FindProfilePoint(profile, ring, cap(2))}
            Dim upwardNormal As Double = (cap(1).X - cap(0).X) * (cap(2).Y - cap(0).Y) - (cap(1).Y - cap(0).Y) * (cap(2).X - cap(0).X)
            ' Start caps end up clockwise and end caps counterclockwise in the profile plane,
            ' swapping two corners where needed.
            If (upwardNormal > 0.0) <> isEnd Then
                Dim swap = indices(1)
                indices(1) = indices(2)
                indices(2) = swap
            End If
            mesh.Triangles.Add(New BridgeCustomBeamTriangle(indices(0), indices(1), indices(2), If(isEnd, BridgeCustomBeamTriangleKind.CapEnd, BridgeCustomBeamTriangleKind.CapStart)))
        Next
    End Sub

    Private Shared Function FindProfilePoint(profile As IList(Of BridgeFenceProfilePoint), ring As Integer(), coordinate As NetTopologySuite.Geometries.Coordinate) As Integer
        Dim index As Integer = -1
        Dim dx As Double = Double.MaxValue
        For candidate = 0 To profile.Count - 1
            ' Squared distance to each profile point; the strict comparison keeps the first of
            ' equally near points.
            Dim currentDx = (profile(candidate).Y - coordinate.X) * (profile(candidate).Y - coordinate.X) + (profile(candidate).Z - coordinate.Y) * (profile(candidate).Z - coordinate.Y)
            If currentDx < dx Then
                dx = currentDx
                index = candidate
            End If
        Next
        ' A triangulation vertex further than 1e-6 from every profile point cannot be mapped to
        ' the ring and throws.
        If index < 0 OrElse dx > 0.000000000001 Then Throw New InvalidOperationException("Триангуляция профиля создала неизвестную вершину.")
        Return ring(index)
    End Function

    Private Shared Sub AppendMesh(target As BridgeCustomBeamMesh, source As BridgeCustomBeamMesh)
        If source Is Nothing OrElse source.Vertices.Count = 0 Then Return
        ' Source indices are shifted by the target's prior vertex count, e.g. with 10 target
        ' vertices a source triangle (0, 1, 2) becomes (10, 11, 12).
        Dim offset As Integer = target.Vertices.Count
        target.Vertices.AddRange(source.Vertices)
        For Each triangle In source.Triangles
            target.Triangles.Add(New BridgeCustomBeamTriangle(triangle.A + offset, triangle.B + offset, triangle.C + offset, triangle.Kind))
        Next
    End Sub

    Private Shared Sub EnsurePrimitivePositiveVolume(mesh As BridgeCustomBeamMesh, firstVertex As Integer, firstTriangle As Integer)
        ' Signed volume is summed from tetrahedra relative to the primitive's first vertex,
        ' covering only triangles added since firstTriangle.
        Dim origin As Vector3D = mesh.Vertices(firstVertex)
        Dim volume As Double
        For index = firstTriangle To mesh.Triangles.Count - 1
            Dim triangle = mesh.Triangles(index)
            Dim first = mesh.Vertices(triangle.A) - origin
            Dim second = mesh.Vertices(triangle.B) - origin
            Dim third = mesh.Vertices(triangle.C) - origin
            volume += (first.X * (second.Y * third.Z - second.Z * third.Y) + first.Y * (second.Z * third.X - second.X * third.Z) + first.Z * (second.X * third.Y - second.Y * third.X)) / 6.0
        Next
        ' A primitive with volume near zero is rejected instead of being added as a flat part.
        If Math.Abs(volume) <= 9.999999999999999E-19 Then
            Throw New InvalidOperationException("Деталь ограждения имеет нулевой объём.")
        End If
        ' A negative volume means inward-facing winding, so every new triangle swaps two corners.
        If Not (volume >= 0.0) Then
            For index = firstTriangle To mesh.Triangles.Count - 1
                Dim triangle = mesh.Triangles(index)
                Dim swap = triangle.B
                triangle.B = triangle.C
                triangle.C = swap
            Next
        End If
    End Sub

    Private Shared Sub EnsurePositiveVolume(mesh As BridgeCustomBeamMesh)
        If mesh Is Nothing OrElse mesh.Vertices.Count = 0 OrElse mesh.Triangles.Count = 0 Then Return
        ' Measuring from the first vertex keeps coordinates small when the mesh lies far from the
        ' world origin.
        Dim origin As Vector3D = mesh.Vertices(0)
        Dim signedVolume As Double
        Dim compensation As Double
        For Each triangle In mesh.Triangles
            Dim first = mesh.Vertices(triangle.A) - origin
            Dim second = mesh.Vertices(triangle.B) - origin
            Dim third = mesh.Vertices(triangle.C) - origin
            ' Compensated summation carries the lost low-order part of each addition, keeping the
            ' total accurate over many thousand triangles.
            Dim contribution As Double = (first.X * (second.Y * third.Z - second.Z * third.Y) + first.Y * (second.Z * third.X - second.X * third.Z) + first.Z * (second.X * third.Y - second.Y * third.X)) / 6.0 - compensation
            Dim nextVolume As Double = signedVolume + contribution
            compensation = nextVolume - signedVolume - contribution
            signedVolume = nextVolume
        Next
        ' A total volume near zero means a flat or self-cancelling body and throws.
        If Math.Abs(signedVolume) <= 9.999999999999999E-19 Then Throw New InvalidOperationException("Тело ограждения имеет нулевой объём.")
        ' A negative total flips the winding of every triangle in the mesh.
        If signedVolume < 0.0 Then
            For Each triangle In mesh.Triangles
                Dim swap = triangle.B
                triangle.B = triangle.C
                triangle.C = swap
            Next
        End If
    End Sub

    Private Shared Sub ValidateElement(item As BridgeFenceElementParameters, deckLength As Double?)
        ' Checks apply in order: null item, finite numbers, defined enum values, profile shape,
        ' skip intervals, claimed values, then enabled-only consistency.
        If item Is Nothing Then Throw New ArgumentException("Список ограждений содержит пустой элемент.")
        Dim caption As String = DisplayName(item)

        ' Every numeric field is collected so NaN or infinity is rejected before any arithmetic
        ' uses it.
        Dim numbers = {item.StartOffset, item.EndOffset, item.LateralOffset, item.VerticalOffset, item.BlockLength, item.BlockGap, item.TextureScale, item.CurbStepBefore, item.CurbStepTop,
                       item.PostSpacing, item.PostHeight, item.PostEmbedment, item.PostWidth, item.PostDepth, item.PostWebThickness, item.PostFlangeThickness, item.RailCenterHeight, item.RailHeight, item.RailDepth, item.RailThickness,
                       item.ConsoleLength, item.ConsoleHeight, item.BoltDiameter, item.ReflectorSpacing, item.EndTerminalLength, item.SafetyStripWidth, item.PlateEdgeToPost,
                       item.TransitionLength, item.TransitionTopSlope, item.TransitionPlanSlope, item.SecondaryRailCenterHeight, item.RailingHeight, item.RailingBarSpacing, item.RailingBarSize}
        For Each value In numbers
            RequireFinite(value, caption)
        Next

        For Each rule In {Tuple.Create(Of Type, Object)(GetType(BridgeFenceKind), item.Kind), Tuple.Create(Of Type, Object)(GetType(BridgeFenceSide), item.Side),
                          Tuple.Create(Of Type, Object)(GetType(BridgeFenceAnchorLine), item.AnchorLine), Tuple.Create(Of Type, Object)(GetType(BridgeFenceReferenceLine), item.ReferenceLine),
                          Tuple.Create(Of Type, Object)(GetType(BridgeFencePlacementMode), item.PlacementMode), Tuple.Create(Of Type, Object)(GetType(BridgeFenceDetailLevel), item.DetailLevel),
                          Tuple.Create(Of Type, Object)(GetType(BridgeFenceMaterialPreset), item.MaterialPreset), Tuple.Create(Of Type, Object)(GetType(BridgeFencePostSectionKind), item.PostSectionKind),
                          Tuple.Create(Of Type, Object)(GetType(BridgeFenceRailingStyle), item.RailingStyle), Tuple.Create(Of Type, Object)(GetType(BridgeFencePlacementContext), item.PlacementContext),
                          Tuple.Create(Of Type, Object)(GetType(BridgeFenceWalkwayContext), item.WalkwayContext), Tuple.Create(Of Type, Object)(GetType(BridgeFenceSectionRole), item.SectionRole)}
            ' Enum.IsDefined rejects integer values cast into an enum that are not declared
            ' members.
            If Not [Enum].IsDefined(rule.Item1, rule.Item2) Then
                Throw New ArgumentException(caption & ": выбран неизвестный режим.")
            End If
        Next

        If item.Profile Is Nothing OrElse item.Profile.Count < 3 OrElse item.Profile.Count > MaximumProfilePoints Then
            Throw New ArgumentException(caption & ": профиль должен содержать от 3 до 128 точек.")
        End If
        For Each point In item.Profile
            If point Is Nothing Then Throw New ArgumentException(caption & ": профиль содержит пустую точку.")
            RequireFinite(point.Y, caption)
            RequireFinite(point.Z, caption)
        Next
        ' The profile must form a polygon with area above 1e-12 that the topology validity test
        ' accepts, which rejects self-intersections.
        Dim polygon As NetTopologySuite.Geometries.Polygon = CreateProfilePolygon(item.Profile)
        If polygon.Area <= 0.000000000001 OrElse Not New IsValidOp(polygon).IsValid Then
            Throw New ArgumentException(caption & ": профиль самопересекается или имеет нулевую площадь.")
        End If

        If item.SkipIntervals Is Nothing OrElse item.SkipIntervals.Count > MaximumSkipIntervals Then
            Throw New ArgumentException(caption & ": список разрывов отсутствует или слишком велик.")
        End If
        Dim groupIds As New HashSet(Of String)(StringComparer.Ordinal)
        Dim previousSkipEnd As Double = Double.NegativeInfinity
        ' Skips are checked in order of start, so overlap needs only the previous end: 2–5 then
        ' 4–6 throws, while 2–5 then 5–7 is accepted.
        For Each skip In item.SkipIntervals.OrderBy(Function(candidate) candidate.StartOffset)
            If skip Is Nothing OrElse String.IsNullOrWhiteSpace(skip.Id) OrElse Not groupIds.Add(skip.Id) Then
                Throw New ArgumentException(caption & ": разрывы должны иметь уникальные идентификаторы.")
            End If
            RequireFinite(skip.StartOffset, caption)
            RequireFinite(skip.EndOffset, caption)
            ' Each skip needs positive length and must lie inside the element's own interval.
            If skip.EndOffset <= skip.StartOffset OrElse skip.StartOffset < item.StartOffset OrElse skip.EndOffset > item.EndOffset Then
                Throw New ArgumentException(caption & ": границы разрыва выходят за участок ограждения.")
            End If
            If skip.StartOffset < previousSkipEnd - Tolerance Then
                Throw New ArgumentException(caption & ": разрывы ограждения перекрываются.")
            End If
            previousSkipEnd = skip.EndOffset
        Next

        ' Claimed product values are optional, but when present they must be finite and
        ' non-negative.
        For Each claimed In {item.ClaimedU, item.ClaimedW, item.ClaimedD, item.ClaimedHeight, item.ClaimedStep}
            If claimed.HasValue Then
                RequireFinite(claimed.Value, caption)
                If claimed.Value < 0.0 Then Throw New ArgumentException(caption & ": заявленные характеристики изделия не могут быть отрицательными.")
            End If
        Next
        If item.EndTerminalLength < 0.0 OrElse item.SafetyStripWidth < 0.0 OrElse item.PlateEdgeToPost < 0.0 OrElse item.TransitionLength < 0.0 OrElse item.PostEmbedment < 0.0 Then
            Throw New ArgumentException(caption & ": длины и расстояния не могут быть отрицательными.")
        End If

        ' The remaining rules apply only to enabled elements, so disabled ones may hold incomplete
        ' dimensions.
        If item.Enabled Then
            If item.StartOffset < 0.0 OrElse item.EndOffset <= item.StartOffset Then
                Throw New ArgumentException(caption & ": начало и конец заданы неверно.")
            End If
            ' The tolerance lets an element end marginally past the deck length.
            If deckLength.HasValue AndAlso item.EndOffset > deckLength.Value + Tolerance Then
                Throw New ArgumentException(caption & ": участок выходит за длину мостового полотна.")
            End If
            If item.PlacementMode = BridgeFencePlacementMode.Blocks Then
                If item.BlockLength <= Tolerance OrElse item.BlockGap < 0.0 Then
                    Throw New ArgumentException(caption & ": длина блока должна быть положительной, зазор — неотрицательным.")
                End If
            End If
            If item.TextureScale <= 0.0 Then Throw New ArgumentException(caption & ": масштаб текстуры должен быть положительным.")
            If item.Kind = BridgeFenceKind.Barrier OrElse item.Kind = BridgeFenceKind.Railing Then
                ' Post rules shared by barriers and railings, since both place posts by spacing.
                If item.PostSpacing <= Tolerance OrElse item.PostHeight <= Tolerance OrElse item.PostWidth <= Tolerance OrElse item.PostDepth <= Tolerance Then
                    Throw New ArgumentException(caption & ": размеры и шаг стоек должны быть положительными.")
                End If
            End If
            If item.Kind = BridgeFenceKind.Barrier Then
                ' Rail thickness must stay below rail depth, in addition to the positive barrier
                ' dimensions.
                If item.PostSpacing <= Tolerance OrElse item.PostHeight <= Tolerance OrElse item.PostWidth <= Tolerance OrElse item.PostDepth <= Tolerance OrElse
                   item.RailHeight <= Tolerance OrElse item.RailDepth <= Tolerance OrElse item.RailThickness <= Tolerance OrElse item.RailThickness >= item.RailDepth OrElse
                   item.ConsoleLength <= Tolerance OrElse item.ConsoleHeight <= Tolerance OrElse item.BoltDiameter <= Tolerance OrElse item.ReflectorSpacing <= Tolerance Then
                    Throw New ArgumentException(caption & ": размеры барьерного ограждения должны быть положительными и согласованными.")
                End If
                If item.PostSectionKind = BridgeFencePostSectionKind.Channel Then
                    ' These limits keep the channel section in AppendBarrierPost a simple polygon:
                    ' web thinner than the width, two flanges thinner than the depth.
                    If item.PostWebThickness <= Tolerance OrElse
                       item.PostWebThickness >= item.PostWidth OrElse
                       item.PostFlangeThickness <= Tolerance OrElse
                       item.PostFlangeThickness * 2.0 >= item.PostDepth Then
                        Throw New ArgumentException(caption & ": толщины стенки и полок швеллерной стойки не согласованы с её габаритами.")
                    End If
                End If
                Dim postRepeatLength As Double = BarrierPostFootprintLength(item)
                ' Spacing no smaller than the footprint keeps neighbouring posts' clearance zones
                ' from overlapping.
                If item.PostSpacing < postRepeatLength - Tolerance Then
                    Throw New ArgumentException(caption & ": шаг стоек меньше продольного габарита повторяемых деталей " & postRepeatLength.ToString("0.###") & " м.")
                End If
                If item.DetailLevel = BridgeFenceDetailLevel.Detailed AndAlso
                   item.ReflectorSpacing < ReflectorFootprintLength() - Tolerance Then
                    Throw New ArgumentException(caption & ": шаг отражателей меньше их продольного габарита.")
                End If
                ' The shifted secondary rail must lie between zero height and the top of the
                ' shared post.
                If item.SecondaryRailEnabled Then
                    Dim secondaryProfile = SecondaryRailProfile(item)
                    Dim primaryPostTop As Double = If(item.RailingEnabled, Math.Max(item.PostHeight, item.RailingHeight), item.PostHeight)
                    If secondaryProfile.Min(Function(point) point.Z) < -Tolerance OrElse secondaryProfile.Max(Function(point) point.Z) > primaryPostTop + Tolerance Then
                        Throw New ArgumentException(caption & ": дополнительная балка должна находиться в пределах высоты общей стойки.")
                    End If
                End If
            End If
            ' Railing rules also apply to barriers with railing enabled; horizontal rails allow 1
            ' to 20 rails.
            If item.Kind = BridgeFenceKind.Railing OrElse item.RailingEnabled Then
                If item.RailingHeight <= Tolerance OrElse item.RailingBarSize <= Tolerance OrElse item.RailingBarSize >= item.RailingHeight OrElse
                   (item.RailingStyle = BridgeFenceRailingStyle.VerticalBars AndAlso item.RailingBarSpacing <= Tolerance) OrElse
                   (item.RailingStyle = BridgeFenceRailingStyle.HorizontalRails AndAlso (item.RailingRailCount < 1 OrElse item.RailingRailCount > 20)) Then
                    Throw New ArgumentException(caption & ": размеры перильного ограждения должны быть положительными и согласованными.")
                End If
            End If
        End If
    End Sub

    Private Shared Sub ValidateGenerationBudget(item As BridgeFenceElementParameters, deck As BridgeDeckParameters, runs As IList(Of FenceRun))
        ' Counts are estimated before any geometry is built, so an oversized model fails before
        ' the expensive work.
        Dim totalLength As Double = item.EndOffset - item.StartOffset
        ' One part per run boundary plus, in block mode, the block count pads each repeated-part
        ' count below.
        Dim estimatedParts As Double = item.SkipIntervals.Count + 1.0
        If item.PlacementMode = BridgeFencePlacementMode.Blocks Then estimatedParts += Math.Ceiling(totalLength / (item.BlockLength + item.BlockGap))

        Dim triangleEstimate As Long
        For Each run In runs
            Dim sections As Long = SampleOffsets(deck, run.StartOffset, run.EndOffset).Count
            Dim railingPanels As Long = sections
            If item.RailingStyle = BridgeFenceRailingStyle.Crossed AndAlso (item.Kind = BridgeFenceKind.Railing OrElse item.RailingEnabled) Then
                railingPanels = SweepOffsets(deck, run.StartOffset, run.EndOffset, RepeatOffsets(run.StartOffset, run.EndOffset, item.PostSpacing, BarrierPostFootprintLength(item))).Count
            End If
            If item.Kind = BridgeFenceKind.Barrier Then
                Dim railSegments As Integer = Math.Max(3, BarrierRailProfile(item).Count)
                ' Sweep sides cost two triangles per profile edge per sample; caps are not
                ' counted.
                triangleEstimate += sections * railSegments * 2L
                If item.SecondaryRailEnabled Then triangleEstimate += sections * railSegments * 2L
                If item.RailingEnabled Then
                    Dim rails As Integer = If(item.RailingStyle = BridgeFenceRailingStyle.HorizontalRails, item.RailingRailCount, 2)
                    ' Railing bars are four-sided, so each panel costs four edges times two
                    ' triangles per rail.
                    triangleEstimate += railingPanels * 4L * rails * 2L
                End If
            ElseIf item.Kind = BridgeFenceKind.Railing Then
                Dim rails As Integer = If(item.RailingStyle = BridgeFenceRailingStyle.HorizontalRails, item.RailingRailCount, 2)
                triangleEstimate += railingPanels * 4L * rails * 2L
            Else
                triangleEstimate += sections * Math.Max(3, EffectiveProfile(item).Count) * 2L
            End If
            ' The cumulative sweep estimate is checked after each run, so failure is reported
            ' before the repeated parts are added.
            If triangleEstimate > MaximumGeneratedTriangles Then
                Throw New InvalidOperationException(DisplayName(item) & ": точки уширения и профиль создают более " & MaximumGeneratedTriangles.ToString() & " треугольников. Уменьшите число точек или сложность профиля.")
            End If
        Next

        Dim repeatedEstimate As Double = 0.0
        If item.Kind = BridgeFenceKind.Barrier OrElse item.Kind = BridgeFenceKind.Railing Then
            ' Per-post allowances are 30, 60 or 340 triangles by detail level, e.g. a Standard
            ' barrier 100 m long with 2 m spacing and no skips gives (50 + 1) · 60 = 3060.
            repeatedEstimate = (Math.Ceiling(totalLength / item.PostSpacing) + estimatedParts) * If(item.DetailLevel = BridgeFenceDetailLevel.Detailed, 340.0, If(item.DetailLevel = BridgeFenceDetailLevel.Standard, 60.0, 30.0))
            If item.Kind = BridgeFenceKind.Barrier AndAlso item.DetailLevel = BridgeFenceDetailLevel.Detailed Then
                ' Reflector assemblies add 160 triangles each, and vertical bars or crosses 24
                ' each.
                repeatedEstimate += (Math.Ceiling(totalLength / item.ReflectorSpacing) + estimatedParts) * 160.0
            End If
            If item.Kind = BridgeFenceKind.Railing OrElse item.RailingEnabled Then
                If item.RailingStyle = BridgeFenceRailingStyle.VerticalBars Then
                    repeatedEstimate += (Math.Ceiling(totalLength / item.RailingBarSpacing) + estimatedParts) * 24.0
                ElseIf item.RailingStyle = BridgeFenceRailingStyle.Crossed Then
                    repeatedEstimate += (Math.Ceiling(totalLength / item.PostSpacing) + estimatedParts) * 24.0
                End If
            End If
        End If
        If triangleEstimate + repeatedEstimate > MaximumGeneratedTriangles Then
            Throw New InvalidOperationException(DisplayName(item) & ": параметры создают более " & MaximumGeneratedTriangles.ToString() & " треугольников. Увеличьте длину блоков/шаг деталей или снизьте детализацию.")
        End If
    End Sub

    Private Shared Sub ValidateEnabledOverlap(parameters As BridgeFenceParameters, deck As BridgeDeckParameters)
        ' Every pair of enabled elements is compared run by run, so the cost grows with the square
        ' of the element count.
        Dim enabled = parameters.Elements.Where(Function(item) item.Enabled).ToList()
        For leftIndex = 0 To enabled.Count - 2
            For rightIndex = leftIndex + 1 To enabled.Count - 1
                Dim left = enabled(leftIndex)
                Dim right = enabled(rightIndex)
                Dim leftRuns = CreateRuns(left)
                Dim rightRuns = CreateRuns(right)
                For Each leftRun In leftRuns
                    For Each rightRun In rightRuns
                        Dim overlapStart As Double = Math.Max(leftRun.StartOffset, rightRun.StartOffset)
                        Dim overlapEnd As Double = Math.Min(leftRun.EndOffset, rightRun.EndOffset)
                        ' Runs that meet only within tolerance along the deck are skipped.
                        If overlapEnd - overlapStart <= Tolerance Then Continue For
                        For Each stationOffset In EnvelopeStations(deck, overlapStart, overlapEnd)
                            Dim leftEnvelope = TransverseEnvelope(left, deck, stationOffset)
                            Dim rightEnvelope = TransverseEnvelope(right, deck, stationOffset)
                            ' Transverse envelopes that only touch are accepted; a shared width
                            ' beyond tolerance at any sample station throws.
                            If Math.Min(leftEnvelope.Item2, rightEnvelope.Item2) - Math.Max(leftEnvelope.Item1, rightEnvelope.Item1) > Tolerance Then
                                Throw New ArgumentException("Ограждения «" & DisplayName(left) & "» и «" & DisplayName(right) & "» перекрываются в плане.")
                            End If
                        Next
                    Next
                Next
            Next
        Next
    End Sub

    Private Shared Function EnvelopeStations(deck As BridgeDeckParameters, startOffset As Double, endOffset As Double) As List(Of Double)
        ' Overlap ends, its midpoint and width points inside it are sampled; width points are
        ' taken from every lane, disabled ones included.
        Dim offsets As New SortedSet(Of Double) From {startOffset, endOffset, (startOffset + endOffset) / 2.0}
        For Each element In deck.Elements
            If element.Widths IsNot Nothing Then
                For Each widthPoint In element.Widths
                    Dim offset = widthPoint.Station - deck.StartStation
                    If offset > startOffset + Tolerance AndAlso offset < endOffset - Tolerance Then offsets.Add(offset)
                Next
            End If
        Next
        Return offsets.ToList()
    End Function

    Private Shared Function TransverseEnvelope(item As BridgeFenceElementParameters, deck As BridgeDeckParameters, stationOffset As Double) As Tuple(Of Double, Double)
        ' Elevation 0 is passed because only offsets are used; the frame transverse offset is also
        ' omitted, since it shifts both fences equally.
        Dim section = BridgeDeckGeometry.BuildSection(deck, deck.StartStation + stationOffset, 0.0).First(Function(candidate) String.Equals(candidate.ElementId, item.DeckElementId, StringComparison.Ordinal))
        Dim anchorOffset As Double
        Select Case item.AnchorLine
            Case BridgeFenceAnchorLine.Inner
                anchorOffset = section.InnerOffset
            Case BridgeFenceAnchorLine.Center
                anchorOffset = (section.InnerOffset + section.OuterOffset) / 2.0
            Case BridgeFenceAnchorLine.Outer
                anchorOffset = section.OuterOffset
            Case Else
                Throw New ArgumentException(DisplayName(item) & ": неизвестная линия привязки.")
        End Select
        Dim physicalRange = PhysicalProfileRange(item)
        Dim minimumY As Double = physicalRange.Item1
        Dim maximumY As Double = physicalRange.Item2
        ' Same placement rule as ToProfileWorld, but in deck offsets without the alignment.
        Dim referenceShift As Double = If(item.ReferenceLine = BridgeFenceReferenceLine.TrafficFace, EffectiveProfile(item).Min(Function(point) point.Y), 0.0)
        Dim sign As Double = PlacementSign(item, section.Side)
        Dim firstOffset As Double = anchorOffset + sign * (minimumY - referenceShift + item.LateralOffset)
        Dim secondOffset As Double = anchorOffset + sign * (maximumY - referenceShift + item.LateralOffset)
        ' Min and Max order the ends for both sides. Example: anchor 5, sign +1, extents 0 and 0.5
        ' give 5.0–5.5; anchor -5 with sign -1 gives -5.5 to -5.0.
        Return Tuple.Create(Math.Min(firstOffset, secondOffset), Math.Max(firstOffset, secondOffset))
    End Function

    Private Shared Function CreateProfilePolygon(points As IEnumerable(Of BridgeFenceProfilePoint)) As NetTopologySuite.Geometries.Polygon
        ' Profile Y becomes polygon X and profile Z polygon Y, matching the coordinates AddCap
        ' uses.
        Dim coordinates As List(Of NetTopologySuite.Geometries.Coordinate) = points.Select(Function(point) New NetTopologySuite.Geometries.Coordinate(point.Y, point.Z)).ToList()
        coordinates.Add(coordinates(0).Copy())
        Return Factory.CreatePolygon(Factory.CreateLinearRing(coordinates.ToArray()))
    End Function

    Private Shared Function SignedArea(points As IList(Of BridgeFenceProfilePoint)) As Double
        Dim sum As Double
        For index = 0 To points.Count - 1
            Dim nextIndex As Integer = (index + 1) Mod points.Count
            ' Shoelace sum: the area is positive when the points run counterclockwise in the Y–Z
            ' plane.
            sum += points(index).Y * points(nextIndex).Z - points(nextIndex).Y * points(index).Z
        Next
        Return sum / 2.0
    End Function

    Private Shared Function SideSign(side As BridgeFenceSide) As Double
        ' Left maps to -1 and every other value to +1; PlacementSign calls it only for non-median
        ' sides.
        Return If(side = BridgeFenceSide.Left, -1.0, 1.0)
    End Function

    Private Shared Function PlacementSign(item As BridgeFenceElementParameters, deckSide As BridgeDeckSide) As Double
        If item.Side <> BridgeFenceSide.Median Then Return SideSign(item.Side)
        ' Median fences take their sign from the deck side of the lane section they anchor to.
        Return If(deckSide = BridgeDeckSide.Left, -1.0, 1.0)
    End Function

    Private Shared Function DisplayName(item As BridgeFenceElementParameters) As String
        ' The trimmed element name, or a generic caption when the name is blank, prefixes error
        ' messages.
        If Not String.IsNullOrWhiteSpace(item.Name) Then Return item.Name.Trim()
        Return "Ограждение"
    End Function

    Private Shared Sub RequireFinite(value As Double, caption As String)
        ' NaN and both infinities are rejected, with the element caption in the message.
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then Throw New ArgumentException(caption & ": параметр должен быть конечным числом.")
    End Sub
End Class
