' Builds the world-space geometry of every enabled bridge cone and, where requested, cuts the
' existing end support out of the cone's earth core, concrete toe and riprap. CalculateCurrent
' gathers the shared inputs once: the drawing entities and the terrain surface. For each enabled
' cone it then resolves the frame, crest boundary, crest elevation sampler and Nasadka attachment
' before calling BuildConeTerrainGeometry. Terrain queries go through samplers that map local cone
' coordinates (x, y) to world points through the frame and query the surface there. Support
' subtraction turns each part's grids into shells and subtracts overlapping support obstacle
' shells. It stores per-part volumes and triangles on the local geometry and a snapshot on the
' world geometry, then reconciles quantities.
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg.Entities
Imports Topomatic.Sfc

Partial Public NotInheritable Class BridgeConeDesignBuilder

    ''' <summary>
    ''' Returns one world geometry per enabled cone, in the order of parameters.Cones; disabled
    ''' cones contribute nothing. Shared inputs are prepared before the loop so every cone reuses
    ''' the same entity snapshot and terrain surface. A failure in any cone's geometry build aborts
    ''' the whole calculation rather than skipping that cone.
    ''' </summary>
    Private Shared Function CalculateCurrent(root As MirobexBridgesModel, objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)), parameters As BridgeConeDesignParameters, bridgeId As String) As List(Of BridgeConeWorldGeometry)

        ' Stays Nothing unless some enabled cone asks for support subtraction. The loop below
        ' calls ApplySupportSubtraction only for enabled cones in that mode, so it never receives
        ' Nothing through this path.
        Dim supportEntities As IEnumerable(Of DwgEntity) = Nothing
        If parameters.Cones.Any(
               Function(item)
                   Return item.Enabled AndAlso
                          item.SupportSubtractionMode = BridgeConeSupportSubtractionMode.SupportedTerminalSupport
               End Function) Then
            ' The drawing is demanded only in this case, so a model without an open drawing can
            ' still build cones that do not subtract the support.
            If root Is Nothing OrElse root.Drawing Is Nothing Then
                Throw New InvalidOperationException("Для вычитания существующей опоры требуется открытый чертёж.")
            End If
            If root.Drawing.ActiveSpace Is Nothing OrElse root.Drawing.ActiveSpace.Entities Is Nothing Then
                Throw New InvalidOperationException("В открытом чертеже отсутствует активное пространство.")
            End If
            ' ToArray takes one snapshot of the active space, so every cone filters the same
            ' entity set even though Capture runs once per cone.
            supportEntities = root.Drawing.ActiveSpace.Entities.Cast(Of DwgEntity)().ToArray()
        End If

        Dim terrainSurface As Surface = Nothing
        ' The surface is loaded if any enabled cone grounds on terrain or has an enabled
        ' monolithic free-plan stair in strict terrain mode. Once loaded it is passed to every
        ' cone, including cones in other ground modes.
        If parameters.Cones.Any(
               Function(item)
                   Return item.Enabled AndAlso
                          (item.GroundMode = BridgeConeDesignGroundMode.TerrainSurface OrElse
                           item.Stairs.Any(
                              Function(stair)
                                  Return stair.Enabled AndAlso
                                         stair.PlacementMode = BridgeConeStairPlacementMode.FreePlan AndAlso
                                         stair.ConstructionType = BridgeConeStairConstructionType.Monolithic AndAlso
                                         stair.VerticalMode = BridgeConeStairVerticalMode.StrictTerrainSurface
                              End Function))
               End Function) Then
            If String.IsNullOrWhiteSpace(parameters.TerrainSurfaceReference) Then
                Throw New InvalidOperationException("Для строгого режима ЦМР не выбрана поверхность земли.")
            End If
            ' requireSurface resolves the reference inside root.Arrangement; the last argument is
            ' the caption for this lookup.
            terrainSurface = FuncSurface.requireSurface(root.Arrangement, parameters.TerrainSurfaceReference, "ЦМР основания конусов")
        End If

        Dim worlds As New List(Of BridgeConeWorldGeometry)()
        For Each cone In parameters.Cones.Where(Function(item) item.Enabled)
            Dim usesStandardGeometry As Boolean = BridgeConeDesignGeometry.UsesStandardGeometry(cone)
            ' The frame fixes this cone's local coordinate system from its support number and end,
            ' and every later local-to-world conversion for the cone uses it.
            Dim frame As BridgeConeWorldFrame = ResolveFrame(objects, cone.SupportNumber, cone.EndPosition)
            Dim crestBoundary As BridgeConeDesignCrestBoundary = Nothing
            ' A crest boundary is resolved only for non-standard geometry with a support-contour
            ' crest. With an enabled Nasadka connection the support wing top is used; otherwise
            ' the boundary is picked by crest elevation mode. In every other case it stays
            ' Nothing.
            If Not usesStandardGeometry AndAlso cone.CrestMode = BridgeConeDesignCrestMode.SupportContour Then
                If cone.NasadkaConnection IsNot Nothing AndAlso cone.NasadkaConnection.Enabled Then
                    crestBoundary = ResolveSupportWingTopBoundary(objects, cone.SupportNumber, frame)
                Else
                    crestBoundary = ResolveSelectedCrestBoundary(objects, cone.SupportNumber, frame, cone.CrestElevationMode)
                End If
            End If

            Dim crestElevationSampler As BridgeConeTerrainSampler = Nothing
            ' Road-based crest elevation modes need a sampler over the road data. Standard
            ' geometry never gets one, so the sampler stays Nothing there.
            If Not usesStandardGeometry Then
                If cone.CrestElevationMode = BridgeConeDesignCrestElevationMode.RoadRedProfileWithExplicitCrossSlope _
                OrElse cone.CrestElevationMode = BridgeConeDesignCrestElevationMode.RoadDesignSurface Then
                    crestElevationSampler = BridgeConeRoadElevationSource.CreateSampler(root.Arrangement, frame, cone)
                End If
            End If

            Dim nativeAttachment As BridgeConeNasadkaAttachment = Nothing
            ' The attachment is resolved only when the connection exists and is enabled, the same
            ' condition that selected the wing-top crest boundary above.
            If cone.NasadkaConnection IsNot Nothing AndAlso cone.NasadkaConnection.Enabled Then
                nativeAttachment = ResolveNasadkaAttachment(objects, cone.SupportNumber, frame)
            End If

            Dim geometry As BridgeConeDesignGeometryResult
            ' Each handler rethrows the same exception type with the cone caption prefixed to the
            ' message, so a failure names the cone and support. The coverage exception keeps its
            ' Reason, and the other two keep the original as the inner exception. Other exception
            ' types pass through unchanged.
            Try
                geometry = BuildConeTerrainGeometry(parameters, cone, frame, terrainSurface, nativeAttachment, crestBoundary, crestElevationSampler)
            Catch raised As BridgeConeTerrainCoverageException
                Throw New BridgeConeTerrainCoverageException(raised.Reason, ConeBuildCaption(cone) & raised.Message)
            Catch raised As IO.InvalidDataException
                Throw New IO.InvalidDataException(ConeBuildCaption(cone) & raised.Message, raised)
            Catch raised As InvalidOperationException
                Throw New InvalidOperationException(ConeBuildCaption(cone) & raised.Message, raised)
            End Try
            Dim world As New BridgeConeWorldGeometry(frame, geometry)
            ' Subtraction changes world in place before it is added to the result list.
            If cone.SupportSubtractionMode = BridgeConeSupportSubtractionMode.SupportedTerminalSupport Then
                ApplySupportSubtraction(world, supportEntities, bridgeId)
            End If
            worlds.Add(world)
        Next
        Return worlds
    End Function

    ''' <summary>
    ''' Builds the prefix for error messages. For example, a cone with a blank name on support 3
    ''' yields "Конус, опора 3: ". The number is formatted with the invariant culture, so it never
    ''' gains culture-specific separators.
    ''' </summary>
    Private Shared Function ConeBuildCaption(cone As BridgeConeEndDesignParameters) As String
        Return (If(String.IsNullOrWhiteSpace(cone.Name), "Конус", cone.Name) &
                ", опора " & cone.SupportNumber.ToString(Globalization.CultureInfo.InvariantCulture) & ": ")
    End Function

    ''' <summary>
    ''' Builds a terrain sampler for road transition work on one cone. Constant-elevation cones get
    ''' a sampler from a parameterless lambda returning 0.0 and need neither a model nor a surface.
    ''' Otherwise both the model arrangement and a surface reference are required, and the sampler
    ''' works in this cone's frame.
    ''' </summary>
    Friend Shared Function CreateLocalTerrainSampler(root As MirobexBridgesModel, objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)), parameters As BridgeConeDesignParameters, cone As BridgeConeEndDesignParameters) As BridgeConeTerrainSampler
        If parameters Is Nothing Then Throw New ArgumentNullException(NameOf(parameters))
        If cone Is Nothing Then Throw New ArgumentNullException(NameOf(cone))
        If cone.GroundMode = BridgeConeDesignGroundMode.ConstantElevation Then
            Return New BridgeConeTerrainSampler(Function() 0.0R)
        End If
        If root Is Nothing OrElse root.Arrangement Is Nothing Then
            Throw New InvalidOperationException("Для привязки сопряжения к ЦМР нужна открытая модель.")
        End If
        If String.IsNullOrWhiteSpace(parameters.TerrainSurfaceReference) Then
            Throw New InvalidOperationException("Для привязки сопряжения не выбрана поверхность земли.")
        End If
        Dim globalFrame As BridgeConeWorldFrame = ResolveFrame(objects, cone.SupportNumber, cone.EndPosition)
        Return CreateLocalTerrainSampler(FuncSurface.requireSurface(root.Arrangement, parameters.TerrainSurfaceReference, "ЦМР для дорожного сопряжения"), globalFrame)
    End Function

    ''' <summary>
    ''' Validates the inputs and returns the same frame CalculateCurrent resolves for this cone, so
    ''' road transitions and cone geometry share one coordinate system.
    ''' </summary>
    Friend Shared Function ResolveRoadTransitionFrame(root As MirobexBridgesModel, objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)), cone As BridgeConeEndDesignParameters) As BridgeConeWorldFrame
        If root Is Nothing Then Throw New ArgumentNullException(NameOf(root))
        If objects Is Nothing Then Throw New ArgumentNullException(NameOf(objects))
        If cone Is Nothing Then Throw New ArgumentNullException(NameOf(cone))
        Return ResolveFrame(objects, cone.SupportNumber, cone.EndPosition)
    End Function

    ''' <summary>
    ''' The session is created once and captured by the lambda, so all queries through the returned
    ''' sampler share it. A local point (x, y) is converted with frame.ToWorld at zero height, and
    ''' TryGetElevation writes the ground height into z and reports success.
    ''' </summary>
    Friend Shared Function CreateLocalTerrainSampler(terrainSurface As Surface, frame As BridgeConeWorldFrame) As BridgeConeTerrainSampler
        If terrainSurface Is Nothing Then Throw New ArgumentNullException(NameOf(terrainSurface))
        If frame Is Nothing Then Throw New ArgumentNullException(NameOf(frame))
        Dim session As New BridgeConeTerrainQuerySession(terrainSurface)
        Return New BridgeConeTerrainSampler(Function(x As Double, y As Double, ByRef z As Double) session.TryGetElevation(frame.ToWorld(x, y, 0R).Pos, z))
    End Function

    ''' <summary>
    ''' Builds one cone's local geometry. Terrain mode requires a surface; any other mode accepts
    ''' Nothing, and then no point sampler is created.
    ''' </summary>
    Friend Shared Function BuildConeTerrainGeometry(parameters As BridgeConeDesignParameters, cone As BridgeConeEndDesignParameters, frame As BridgeConeWorldFrame, terrainSurface As Surface, attachment As BridgeConeNasadkaAttachment, boundary As BridgeConeDesignCrestBoundary, crestElevationSampler As BridgeConeTerrainSampler) As BridgeConeDesignGeometryResult
        If parameters Is Nothing Then Throw New ArgumentNullException(NameOf(parameters))
        If cone Is Nothing Then Throw New ArgumentNullException(NameOf(cone))
        If frame Is Nothing Then Throw New ArgumentNullException(NameOf(frame))
        If cone.GroundMode = BridgeConeDesignGroundMode.TerrainSurface AndAlso terrainSurface Is Nothing Then
            Throw New InvalidOperationException("Для режима ЦМР не передана поверхность земли.")
        End If
        ' The point sampler exists whenever a surface was passed, even if the cone itself is not
        ' in terrain mode. CalculateCurrent also loads the surface for strict-terrain stairs.
        Dim terrainSession As BridgeConeTerrainQuerySession =
            If(terrainSurface Is Nothing, Nothing, New BridgeConeTerrainQuerySession(terrainSurface))
        Dim terrainSampler As BridgeConeTerrainSampler =
            If(terrainSession Is Nothing, Nothing,
               New BridgeConeTerrainSampler(Function(x As Double, y As Double, ByRef z As Double) terrainSession.TryGetElevation(frame.ToWorld(x, y, 0R).Pos, z)))

        Dim profileSampler As BridgeConeTerrainProfileSampler = Nothing
        ' Profiles are sampled only in terrain mode. The lambda turns a local ray into world start
        ' and end points. Example: start (2, 0), direction (0, 1) and maximumLength 15 give the
        ' local end (2, 15), and both points are mapped through the frame at zero height.
        If cone.GroundMode = BridgeConeDesignGroundMode.TerrainSurface Then
            Dim session As BridgeConeTerrainQuerySession = terrainSession
            profileSampler = Function(xStart, yStart, directionX, directionY, maximumLength)
                                 Return BridgeConeTerrainSurfaceAdapter.CreateProfile(terrainSurface,
                                                                     frame.ToWorld(xStart, yStart, 0R).Pos,
                                                                     frame.ToWorld(xStart + directionX * maximumLength, yStart + directionY * maximumLength, 0R).Pos,
                                                                     maximumLength)
                             End Function
        End If

        ' Run receives the cone and a builder. Every geometry it requests is built from the
        ' candidate parameters it supplies, while the samplers, attachment, boundary and crest
        ' sampler stay the same for all candidates.
        Return BridgeConeTerrainFallback.Run(cone,
            Function(candidate) BuildLocalGeometry(parameters, candidate, attachment, terrainSampler, profileSampler, boundary, crestElevationSampler))
    End Function

    ''' <summary>
    ''' Replaces the toe and riprap facets with strips that follow the terrain triangles exactly and
    ''' recomputes their volumes. With no per-side geometries the whole-cone grids are used.
    ''' Otherwise each side is processed and the totals become sums of the side volumes; for
    ''' example, side concrete volumes 1.2 and 0.8 give a ConcreteToeVolume of 2.0.
    ''' </summary>
    Private Shared Sub ApplyExactTerrainFacets(geometry As BridgeConeDesignGeometryResult, terrainSurface As Surface, frame As BridgeConeWorldFrame)
        If geometry Is Nothing Then Throw New ArgumentNullException(NameOf(geometry))
        If terrainSurface Is Nothing Then
            Throw New InvalidOperationException("Для точного сопряжения конструкции у подошвы требуется доступная ЦМР.")
        End If
        If geometry.ToeSideGeometries.Count = 0 Then
            geometry.ConcreteToeVolume = ApplyExactStrip(terrainSurface, frame, geometry.ToeTopGrid, geometry.ToeBottomGrid, geometry.ToeFacets, 0.00000001)
            geometry.RiprapVolume = ApplyExactStrip(terrainSurface, frame, geometry.RiprapTopGrid, geometry.RiprapBottomGrid, geometry.RiprapFacets, 0.00000001)
            Return
        End If
        ' Totals are reset first so the loop sum does not add onto volumes left from the earlier
        ' grid-based calculation.
        geometry.ConcreteToeVolume = 0R
        geometry.RiprapVolume = 0R
        For Each side In geometry.ToeSideGeometries
            side.ConcreteVolume = ApplyExactStrip(terrainSurface, frame, side.ToeTopGrid, side.ToeBottomGrid, side.ToeFacets, 0.00000001)
            side.RiprapVolume = ApplyExactStrip(terrainSurface, frame, side.RiprapTopGrid, side.RiprapBottomGrid, side.RiprapFacets, 0.00000001)
            geometry.ConcreteToeVolume += side.ConcreteVolume
            geometry.RiprapVolume += side.RiprapVolume
        Next
    End Sub

    ''' <summary>
    ''' Clears target first, so an empty or missing top grid leaves no facets and returns zero
    ''' volume. Otherwise it finds the terrain triangles under the top grid within tolerance and
    ''' builds a conforming strip between the top and bottom grids over them. It then appends the
    ''' strip's cells and returns its volume.
    ''' </summary>
    Private Shared Function ApplyExactStrip(terrainSurface As Surface, frame As BridgeConeWorldFrame, topGrid As List(Of List(Of BridgeConeDesignPoint)), bottomGrid As List(Of List(Of BridgeConeDesignPoint)), target As List(Of BridgeConeTerrainConformingCell), tolerance As Double) As Double
        target.Clear()
        If topGrid Is Nothing OrElse topGrid.Count = 0 Then
            Return 0R
        End If
        Dim triangles As List(Of BridgeConeTerrainTriangle) =
            BridgeConeTerrainSurfaceAdapter.FindTriangles(terrainSurface, frame, topGrid, tolerance)
        Dim result As BridgeConeTerrainConformingStripResult =
            BridgeConeTerrainConformingStrip.Build(topGrid, bottomGrid, triangles, tolerance)
        target.AddRange(result.Cells)
        Return result.Volume
    End Function

    ''' <summary>
    ''' Cuts the existing end support out of this cone's solid parts and records the results on
    ''' world.
    ''' </summary>
    Private Shared Sub ApplySupportSubtraction(world As BridgeConeWorldGeometry,
                                               entities As IEnumerable(Of DwgEntity),
                                               bridgeId As String)
        If entities Is Nothing Then Throw New ArgumentNullException(NameOf(entities))
        Dim parameters As BridgeConeEndDesignParameters = world.Local.Parameters
        ' Capture collects the support geometry for this bridge and support number in the cone
        ' frame. SelectCandidates then keeps the obstacle shells relevant to the whole cone bounds
        ' and the effective crest boundary.
        Dim source As BridgeConeSupportSubtractionSource =
            BridgeConeSupportSubtractionAdapter.Capture(entities, bridgeId, parameters.SupportNumber, world.Frame)
        Dim obstacles As IReadOnlyList(Of BridgeConeSupportObstacleShell) =
            BridgeConeSupportSubtractionAdapter.SelectCandidates(
                source,
                CalculateWholeConeBounds(world.Local),
                world.Local.EffectiveCrestBoundary,
                0.00000001)

        ' Part keys start with the end, such as "start:earthwork:core" or "finish:toe:" followed
        ' by the side key. They identify parts in both the snapshot and the geometry lists.
        Dim endKey As String = If(parameters.EndPosition = BridgeConeDesignEndPosition.Start, "start", "finish")
        Dim subjects As New List(Of SupportSubject)()
        ' The core becomes a subject only when IsOmittedCoreVolume does not exclude it for this
        ' computed volume.
        Dim coreVolume As Double =
            CalculateVerticalGridVolume(world.Local.CoreDesignGrid, world.Local.CoreGroundGrid)
        If Not IsOmittedCoreVolume(world.Local, coreVolume) Then
            subjects.Add(New SupportSubject(endKey & ":earthwork:core",
                                            BridgeConeSubtractedPartKind.EarthworkCore,
                                            CreateGridShells(world.Local.CoreDesignGrid, world.Local.CoreGroundGrid, "Внутреннее земляное тело")))
        End If
        ' Without side geometries, the whole toe and the whole riprap each become one subject.
        ' With sides, each side contributes its own toe subject and riprap subject. A part with an
        ' empty top grid adds nothing.
        If world.Local.ToeSideGeometries.Count = 0 Then
            AddSupportSubject(subjects, endKey & ":toe",
                              BridgeConeSubtractedPartKind.ConcreteToe,
                              world.Local.ToeTopGrid,
                              world.Local.ToeBottomGrid,
                              world.Local.ToeFacets,
                              parameters.ToeTerrainConformanceMode,
                              "Бетонный упор")
            AddSupportSubject(subjects, endKey & ":riprap",
                              BridgeConeSubtractedPartKind.Riprap,
                              world.Local.RiprapTopGrid,
                              world.Local.RiprapBottomGrid,
                              world.Local.RiprapFacets,
                              parameters.ToeTerrainConformanceMode,
                              "Рисберма")
        Else
            For Each side In world.Local.ToeSideGeometries
                Dim sideKey As String = ToeSideKey(side.Side)
                AddSupportSubject(subjects, endKey & ":toe:" & sideKey,
                                  BridgeConeSubtractedPartKind.ConcreteToe,
                                  side.ToeTopGrid,
                                  side.ToeBottomGrid,
                                  side.ToeFacets,
                                  parameters.ToeTerrainConformanceMode,
                                  "Бетонный упор")
                AddSupportSubject(subjects, endKey & ":riprap:" & sideKey,
                                  BridgeConeSubtractedPartKind.Riprap,
                                  side.RiprapTopGrid,
                                  side.RiprapBottomGrid,
                                  side.RiprapFacets,
                                  parameters.ToeTerrainConformanceMode,
                                  "Рисберма")
            Next
        End If
        ' Shell counts are summed as Long so the product below cannot overflow Integer. Example:
        ' 250 subject shells against 5000 obstacles make 1,250,000 pairs, above the limit, so the
        ' subtraction is refused before any solid work.
        Dim subjectShellCount As Long = subjects.Sum(Function(item) CLng(item.Shells.Count))
        Dim obstacleShells As List(Of Topomatic.Cad.Foundation.Brep.Shell) =
            obstacles.Select(Function(item) item.Shell).ToList()
        If subjectShellCount * obstacleShells.Count > 1000000L Then
            Throw New InvalidOperationException("Вычитание опоры из конуса превышает допустимую сложность.")
        End If

        Dim parts As New List(Of BridgeConeNativeSubtractedPart)()
        ' The list is cleared before refilling so that repeated subtraction on the same geometry
        ' does not duplicate parts.
        world.Local.SupportSubtractedParts.Clear()
        Dim triangulationBudget As Integer = 500000
        For Each subject In subjects
            Dim subtractedShells As New List(Of Topomatic.Cad.Foundation.Brep.Shell)()
            Dim grossVolume As Double = 0R
            Dim netVolume As Double = 0R
            For Each originalShell In subject.Shells
                ' Only obstacles whose bounds overlap this shell with positive extent are passed
                ' to Apply. Volumes are summed even when nothing of the shell remains; a Nothing
                ' remaining shell is just not stored.
                Dim subtracted As BridgeConeSolidSubtractionResult =
                    BridgeConeSolidSubtraction.Apply(originalShell, obstacleShells.Where(Function(item) BridgeConeSolidSubtraction.HasPositiveBoundsOverlap(originalShell, item)).ToList())
                grossVolume += subtracted.GrossVolume
                netVolume += subtracted.NetVolume
                If subtracted.RemainingShell IsNot Nothing Then
                    ' The stored shell is the clone, and both the native part and the triangulated
                    ' geometry are built from it.
                    subtractedShells.Add(BridgeConeSupportSubtractionAdapter.CloneShell(subtracted.RemainingShell))
                End If
            Next
            ' The removed volume is derived; for example, gross 12.5 and net 10.0 give 2.5.
            Dim removedVolume As Double = grossVolume - netVolume
            parts.Add(New BridgeConeNativeSubtractedPart(subject.PartKey, subject.Kind, subtractedShells, grossVolume, netVolume, removedVolume))
            Dim geometryPart As New BridgeConeSubtractedPartGeometry() With {
                .PartKey = subject.PartKey,
                .Kind = subject.Kind,
                .GrossVolume = grossVolume,
                .NetVolume = netVolume,
                .RemovedVolume = removedVolume
            }
            For Each shell As Brep.Shell In subtractedShells
                ' Each shell's triangles are appended to the part, and TriangulateShell is given
                ' the budget value of 500000.
                geometryPart.FaceTriangles.AddRange(TriangulateShell(shell, triangulationBudget))
            Next
            world.Local.SupportSubtractedParts.Add(geometryPart)
        Next

        ' The snapshot pairs the source fingerprint with the native parts. Quantities are
        ' reconciled only after all parts exist, and then a note is appended to the discretization
        ' text.
        world.SupportSubtractionSnapshot = New BridgeConeSupportSubtractionSnapshot(source.Fingerprint, parts)
        ReconcileSupportSubtractionQuantities(world.Local)
        world.Local.DiscretizationNote &= " Существующая крайняя опора вычтена из внутреннего земляного тела, бетонного упора и рисбермы."
    End Sub

    ''' <summary>
    ''' Adds one subject for a toe or riprap strip, or nothing when the top grid is empty. In
    ''' ExactTinFacets mode each facet becomes its own shell. Its top and bottom triangles are laid
    ''' out as 2×2 grids whose second row repeats the third vertex, so each quad collapses to the
    ''' triangle, and the single shell from CreateGridShells is taken. Other modes build shells from
    ''' the full grids.
    ''' </summary>
    Private Shared Sub AddSupportSubject(subjects As List(Of SupportSubject),
                                         partKey As String,
                                         kind As BridgeConeSubtractedPartKind,
                                         top As List(Of List(Of BridgeConeDesignPoint)),
                                         bottom As List(Of List(Of BridgeConeDesignPoint)),
                                         facets As IList(Of BridgeConeTerrainConformingCell),
                                         mode As BridgeConeToeTerrainConformanceMode,
                                         name As String)
        If top Is Nothing OrElse top.Count = 0 Then Return
        Dim shells As List(Of Topomatic.Cad.Foundation.Brep.Shell)
        If mode = BridgeConeToeTerrainConformanceMode.ExactTinFacets Then
            shells = facets.Select(Function(facet) CreateGridShells(New List(Of List(Of BridgeConeDesignPoint)) From {
                                                                   New List(Of BridgeConeDesignPoint) From {facet.TopTriangle(0), facet.TopTriangle(1)}, New List(Of BridgeConeDesignPoint) From {facet.TopTriangle(2), facet.TopTriangle(2)}
                                                               },
                                                               New List(Of List(Of BridgeConeDesignPoint)) From {
                                                                   New List(Of BridgeConeDesignPoint) From {facet.BottomTriangle(0), facet.BottomTriangle(1)}, New List(Of BridgeConeDesignPoint) From {facet.BottomTriangle(2), facet.BottomTriangle(2)}
                                                               },
                                                               name)(0)).ToList()
        Else
            shells = CreateGridShells(top, bottom, name)
        End If
        subjects.Add(New SupportSubject(partKey, kind, shells))
    End Sub

    ''' <summary>
    ''' Builds one validated solid from a top and a bottom point grid and returns its boundary as a
    ''' one-shell list, the form AddSupportSubject and the core subject expect.
    ''' </summary>
    Private Shared Function CreateGridShells(top As List(Of List(Of BridgeConeDesignPoint)), bottom As List(Of List(Of BridgeConeDesignPoint)), name As String) As List(Of Topomatic.Cad.Foundation.Brep.Shell)
        Dim validatedModel = BridgeDeckBuilder.CreateValidatedSolidFromGrids(name,
            top.Select(Function(row) row.Select(Function(point) New Vector3D(point.X, point.Y, point.Z)).ToList()).ToList(),
            bottom.Select(Function(row) row.Select(Function(point) New Vector3D(point.X, point.Y, point.Z)).ToList()).ToList())
        ' Only a static solid element with a BRep is accepted; anything else throws with the body
        ' name in the message.
        Dim solid As Topomatic.Visualization.StaticSolidElement = TryCast(validatedModel.Element, Topomatic.Visualization.StaticSolidElement)
        If solid Is Nothing OrElse solid.GetBrep() Is Nothing Then
            Throw New InvalidOperationException("Не удалось получить BRep тела «" & name & "».")
        End If
        ' The model matrix is applied to the cloned shell, so the returned shell carries the
        ' validated model's placement.
        Dim shell As Topomatic.Cad.Foundation.Brep.Shell = BridgeConeSupportSubtractionAdapter.CloneShell(solid.GetBrep())
        Topomatic.Cad.Foundation.Brep.Tools.Multmatrix(validatedModel.Matrix, shell)
        Return New List(Of Topomatic.Cad.Foundation.Brep.Shell) From {shell}
    End Function

End Class
