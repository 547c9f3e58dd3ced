' Builds a wireframe 3D preview scene from the current bridge cone geometry and keeps a cached
' stair-axis section result beside it. EnsureThreeDimensionalScene rebuilds the scene only when
' its generation stamp falls behind `threeDimensionalGeneration`. BuildThreeDimensionalScene turns
' design grids, rails, the road transition, either the subtraction results or the terrain facets
' and toe grids, and the stair solids into Preview3DLine polylines through AddPreview helpers that
' all end in AddPreviewLine. The stair-axis section is rebuilt at most once per pair of geometry
' generation and key; the key comes from validated, normalized stair anchor, direction and station
' values, and failures become a warning string. FocusSelectedStair fits the plan reference bounds
' to the selected stair.
Option Strict On

Imports System.IO

Partial Public NotInheritable Class BridgeConeDesignPreviewControl
    Inherits Control

    ''' <summary>
    ''' Lines and points come from the same built list, so they stay consistent with each other. The
    ''' generation stamp is written last, so if the build throws, the old stamp remains and the next
    ''' call tries again.
    ''' </summary>
    Private Sub EnsureThreeDimensionalScene()
        If threeDimensionalSceneGeneration = threeDimensionalGeneration Then
            Return
        End If

        Dim builtScene As List(Of Preview3DLine) = BuildThreeDimensionalScene()
        threeDimensionalLines = builtScene.AsReadOnly()
        ' Each line contributes all of its points, so closed outlines contribute their repeated
        ' first point twice.
        threeDimensionalPoints = builtScene.SelectMany(Function(line As Preview3DLine) line.Points).ToList().AsReadOnly()
        threeDimensionalSceneGeneration = threeDimensionalGeneration
    End Sub

    ''' <summary>
    ''' Returns an empty list when there is no geometry. Otherwise it appends parts in a fixed
    ''' order: design grid rows, sampled rails, road transition, cone surfaces, then stairs.
    ''' </summary>
    Private Function BuildThreeDimensionalScene() As List(Of Preview3DLine)
        Dim result As New List(Of Preview3DLine)()
        If geometryValue Is Nothing Then
            Return result
        End If

        ' Only the design grid rows are added here; the column direction is sampled more sparsely
        ' by the rail loop below.
        AddPreviewGridRows(result, geometryValue.DesignGrid, Color.FromArgb(99, 102, 241), 1.0F)
        If geometryValue.DesignGrid IsNot Nothing AndAlso geometryValue.DesignGrid.Count > 0 AndAlso
                geometryValue.DesignGrid(0) IsNot Nothing AndAlso geometryValue.DesignGrid(0).Count > 0 Then
            ' Integer division aims for about eight rails. For example, 20 columns give a step of
            ' 2, so rails are drawn at columns 0, 2, …, 18 (ten rails). With 5 columns, 5 \ 8 = 0
            ' is raised to 1, so every column gets a rail.
            Dim railStep As Integer = Math.Max(1, geometryValue.DesignGrid(0).Count \ 8)
            For column As Integer = 0 To geometryValue.DesignGrid(0).Count - 1 Step railStep
                Dim railPoints As New List(Of BridgeConeDesignPoint)()
                For Each row As List(Of BridgeConeDesignPoint) In geometryValue.DesignGrid
                    ' Rows shorter than the column index are skipped, so a ragged grid gives a
                    ' shorter rail instead of an index error.
                    If row IsNot Nothing AndAlso row.Count > column Then
                        railPoints.Add(row(column))
                    End If
                Next
                AddPreviewLine(result, railPoints, Color.FromArgb(16, 185, 129), 1.0F)
            Next
        End If

        If geometryValue.RoadTransition IsNot Nothing Then
            AddPreviewGrid(result, geometryValue.RoadTransition.DesignGrid, Color.FromArgb(146, 101, 57), 1.4F)
        End If

        ' Subtraction results take precedence over everything else. Without them, each side (True
        ' and False) uses its terrain-conforming facets if there are any. A side falls back to its
        ' toe top and bottom grids only when it has no facets.
        If HasSupportSubtractionResults() Then
            AddPreviewTriangles(result, SubtractedFaces(BridgeConeSubtractedPartKind.EarthworkCore), Color.FromArgb(146, 101, 57), 1.2F)
            AddPreviewTriangles(result, SubtractedFaces(BridgeConeSubtractedPartKind.ConcreteToe), Color.FromArgb(124, 58, 237), 1.2F)
            AddPreviewTriangles(result, SubtractedFaces(BridgeConeSubtractedPartKind.Riprap), Color.FromArgb(14, 116, 144), 1.2F)
        Else
            Dim southFacets As List(Of BridgeConeTerrainConformingCell) = AllFacets(True)
            Dim northFacets As List(Of BridgeConeTerrainConformingCell) = AllFacets(False)
            If southFacets.Count > 0 Then
                AddPreviewFacets(result, southFacets, Color.FromArgb(124, 58, 237))
            Else
                For Each grid As List(Of List(Of BridgeConeDesignPoint)) In ToeTopGrids(True)
                    AddPreviewGrid(result, grid, Color.FromArgb(124, 58, 237), 1.4F)
                Next
                For Each grid As List(Of List(Of BridgeConeDesignPoint)) In ToeBottomGrids(True)
                    AddPreviewGrid(result, grid, Color.FromArgb(139, 92, 246), 1.4F)
                Next
            End If
            If northFacets.Count > 0 Then
                AddPreviewFacets(result, northFacets, Color.FromArgb(14, 116, 144))
            Else
                For Each grid As List(Of List(Of BridgeConeDesignPoint)) In ToeTopGrids(False)
                    AddPreviewGrid(result, grid, Color.FromArgb(14, 116, 144), 1.4F)
                Next
                For Each grid As List(Of List(Of BridgeConeDesignPoint)) In ToeBottomGrids(False)
                    AddPreviewGrid(result, grid, Color.FromArgb(8, 145, 178), 1.4F)
                Next
            End If
        End If

        For Each stair As BridgeConeStairGeometryResult In PreviewStairs()
            For Each component As BridgeConeStairComponentGeometry In stair.Components
                ' The comparison is an exact string match. Any other material value, including
                ' Nothing, is drawn in red.
                Dim componentColor As Color = If(component.Material = "Steel", Color.FromArgb(30, 41, 59), Color.FromArgb(220, 38, 38))
                For Each solid As BridgeConeStairSolidGeometry In component.Solids
                    For Each face As Integer() In solid.Faces
                        AddPreviewLine(result, ClosedSolidFace(solid, face), componentColor, 1.2F)
                    Next
                Next
            Next
            For Each bodyWedge As BridgeConeStairBodyWedge In stair.BodyWedges
                AddPreviewClosedLine(result, bodyWedge.TopVertices, Color.FromArgb(220, 38, 38), 1.8F)
                AddPreviewClosedLine(result, bodyWedge.BottomVertices, Color.FromArgb(124, 58, 237), 1.0F)
            Next
            For Each rail As BridgeConeStairRailGeometry In stair.RailSegments
                ' Each rail segment is drawn as one straight two-point line from First to Last;
                ' any intermediate geometry is ignored.
                AddPreviewLine(result, New BridgeConeDesignPoint() {rail.First, rail.Last}, Color.FromArgb(30, 41, 59), 2.0F)
            Next
        Next

        Return result
    End Function

    ''' <summary>
    ''' Draws rows, then columns. The column count is taken from the first row only, so columns
    ''' beyond the first row's length are never drawn. If the first row is Nothing, only the rows
    ''' are drawn.
    ''' </summary>
    Private Shared Sub AddPreviewGrid(target As List(Of Preview3DLine),
                                      grid As List(Of List(Of BridgeConeDesignPoint)),
                                      color As Color,
                                      width As Single)
        If grid Is Nothing OrElse grid.Count = 0 Then
            Return
        End If

        AddPreviewGridRows(target, grid, color, width)
        If grid(0) Is Nothing Then
            Return
        End If

        For column As Integer = 0 To grid(0).Count - 1
            Dim columnPoints As New List(Of BridgeConeDesignPoint)()
            For Each row As List(Of BridgeConeDesignPoint) In grid
                If row IsNot Nothing AndAlso row.Count > column Then
                    columnPoints.Add(row(column))
                End If
            Next
            AddPreviewLine(target, columnPoints, color, width)
        Next
    End Sub

    ''' <summary>
    ''' Rows that are Nothing are skipped; every other row becomes one polyline, even a single-point
    ''' row.
    ''' </summary>
    Private Shared Sub AddPreviewGridRows(target As List(Of Preview3DLine),
                                          grid As List(Of List(Of BridgeConeDesignPoint)),
                                          color As Color,
                                          width As Single)
        If grid Is Nothing Then
            Return
        End If

        For Each row As List(Of BridgeConeDesignPoint) In grid
            If row IsNot Nothing Then
                AddPreviewLine(target, row, color, width)
            End If
        Next
    End Sub

    Private Shared Sub AddPreviewTriangles(target As List(Of Preview3DLine),
                                           triangles As IEnumerable(Of List(Of BridgeConeDesignPoint)),
                                           color As Color,
                                           width As Single)
        If triangles Is Nothing Then
            Return
        End If

        For Each triangle As List(Of BridgeConeDesignPoint) In triangles
            AddPreviewClosedLine(target, triangle, color, width)
        Next
    End Sub

    Private Shared Sub AddPreviewFacets(target As List(Of Preview3DLine),
                                        facets As IEnumerable(Of BridgeConeTerrainConformingCell),
                                        color As Color)
        If facets Is Nothing Then
            Return
        End If

        For Each facet As BridgeConeTerrainConformingCell In facets
            AddPreviewClosedLine(target, facet.TopTriangle, color, 1.2F)
            AddPreviewClosedLine(target, facet.BottomTriangle, color, 0.9F)
        Next
    End Sub

    ''' <summary>
    ''' Closes the outline by appending the first point again; three triangle vertices become four
    ''' points. An empty input adds nothing, because AddPreviewLine drops empty lists.
    ''' </summary>
    Private Shared Sub AddPreviewClosedLine(target As List(Of Preview3DLine),
                                            points As IEnumerable(Of BridgeConeDesignPoint),
                                            color As Color,
                                            width As Single)
        If points Is Nothing Then
            Return
        End If

        Dim closedPoints As List(Of BridgeConeDesignPoint) = points.ToList()
        If closedPoints.Count > 0 Then
            closedPoints.Add(closedPoints(0))
        End If
        AddPreviewLine(target, closedPoints, color, width)
    End Sub

    ''' <summary>
    ''' Copies the points into a new list so the stored line does not depend on a lazy enumerable.
    ''' Empty inputs are dropped, but single-point lines are kept.
    ''' </summary>
    Private Shared Sub AddPreviewLine(target As List(Of Preview3DLine),
                                      points As IEnumerable(Of BridgeConeDesignPoint),
                                      color As Color,
                                      width As Single)
        If points Is Nothing Then
            Return
        End If

        Dim pointList As List(Of BridgeConeDesignPoint) = points.ToList()
        If pointList.Count > 0 Then
            target.Add(New Preview3DLine(pointList, color, width))
        End If
    End Sub

    ''' <summary>
    ''' Leaves 25-pixel side margins and 35-pixel top and bottom margins. A control narrower than 50
    ''' or shorter than 70 pixels gives a negative size.
    ''' </summary>
    Private Function ThreeDimensionalViewport() As RectangleF
        Return RectangleF.FromLTRB(25.0F, 35.0F, Width - 25.0F, Height - 35.0F)
    End Function

    Friend ReadOnly Property StairAxisSectionResult As BridgeConeStairAxisSectionResult
        Get
            Return stairAxisSectionResultValue
        End Get
    End Property

    Friend ReadOnly Property StairAxisSectionWarning As String
        Get
            Return stairAxisSectionWarningValue
        End Get
    End Property

    Friend ReadOnly Property StairAxisSectionBuildCount As Integer
        Get
            Return stairAxisSectionBuildCountValue
        End Get
    End Property

    ''' <summary>
    ''' Bumping the generation invalidates any cached section, even when the stair key is unchanged.
    ''' The build counter is deliberately left untouched.
    ''' </summary>
    Private Sub BeginStairAxisSectionGeometryGeneration()
        stairAxisSectionGeometryGeneration += 1L
        stairAxisSectionHasCache = False
        stairAxisSectionResultValue = Nothing
        stairAxisSectionWarningValue = String.Empty
    End Sub

    ''' <summary>
    ''' Missing geometry or stair clears the cache. An invalid stair is recorded without caching, so
    ''' it is retried on every call. A valid key reuses the cache only while both the generation and
    ''' the key match.
    ''' </summary>
    Private Sub RefreshStairAxisSectionCache()
        If geometryValue Is Nothing OrElse stairGeometryValue Is Nothing Then
            stairAxisSectionHasCache = False
            stairAxisSectionResultValue = Nothing
            stairAxisSectionWarningValue = String.Empty
            Return
        End If

        Dim key As StairAxisSectionKey
        Try
            key = CreateStairAxisSectionKey(stairGeometryValue)
        Catch ex As Exception
            RecordInvalidStairAxis(ex)
            Return
        End Try

        If stairAxisSectionHasCache AndAlso
           stairAxisSectionCachedGeneration = stairAxisSectionGeometryGeneration AndAlso
           stairAxisSectionCachedKey.Matches(key) Then
            Return
        End If

        ' The cache stamp is set before Build runs, so a failed build is cached too. Repeated
        ' calls with the same generation and key return early and keep the warning instead of
        ' retrying.
        stairAxisSectionHasCache = True
        stairAxisSectionCachedGeneration = stairAxisSectionGeometryGeneration
        stairAxisSectionCachedKey = key
        stairAxisSectionResultValue = Nothing
        stairAxisSectionWarningValue = String.Empty
        ' Counts build attempts, including ones that throw.
        stairAxisSectionBuildCountValue += 1
        Try
            stairAxisSectionResultValue = BridgeConeStairAxisSectionGeometry.Build(geometryValue, stairGeometryValue)
        Catch ex As Exception
            stairAxisSectionWarningValue = "Фон поверхностей в сечении недоступен: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Leaves the cache invalid so the next refresh re-validates the stair. This still counts as a
    ''' build attempt.
    ''' </summary>
    Private Sub RecordInvalidStairAxis(exception As Exception)
        stairAxisSectionHasCache = False
        stairAxisSectionResultValue = Nothing
        stairAxisSectionWarningValue = "Фон поверхностей в сечении недоступен: " & exception.Message
        stairAxisSectionBuildCountValue += 1
    End Sub

    ''' <summary>
    ''' Validates every input before building the key; the first invalid value throws
    ''' InvalidDataException with its caption. Anchor.Z is checked but left out of the key. The
    ''' direction is stored normalized, so (2, 0) and (5, 0) produce the same key.
    ''' </summary>
    Private Shared Function CreateStairAxisSectionKey(stair As BridgeConeStairGeometryResult) As StairAxisSectionKey
        RequireFiniteAxisValue(stair.Anchor.X, "Координата X начала лестницы")
        RequireFiniteAxisValue(stair.Anchor.Y, "Координата Y начала лестницы")
        RequireFiniteAxisValue(stair.Anchor.Z, "Отметка начала лестницы")
        RequireFiniteAxisValue(stair.DirectionX, "Направление лестницы по X")
        RequireFiniteAxisValue(stair.DirectionY, "Направление лестницы по Y")
        RequireFiniteAxisValue(stair.StartSetback, "Начальная станция лестницы")
        RequireFiniteAxisValue(stair.BuiltLength, "Построенная длина лестницы")
        If stair.BuiltLength < 0R Then
            Throw New InvalidDataException("Построенная длина лестницы не может быть отрицательной.")
        End If

        ' The sum can overflow to infinity even when both parts are finite, for example two values
        ' near Double.MaxValue.
        Dim finishedStation As Double = stair.StartSetback + stair.BuiltLength
        If Not IsFiniteAxisValue(finishedStation) Then
            Throw New InvalidDataException("Конечная станция лестницы выходит за допустимый числовой диапазон.")
        End If
        ' Catches precision loss. For example, StartSetback = 1e17 and BuiltLength = 1 sum back to
        ' exactly 1e17, so the stair would have no visible length.
        If stair.BuiltLength > 0R AndAlso finishedStation <= stair.StartSetback Then
            Throw New InvalidDataException("Положительная длина лестницы не различима в масштабе заданных станций.")
        End If

        Dim directionX As Double
        Dim directionY As Double
        If Not TryNormalizeStairAxisDirection(stair, directionX, directionY) Then
            Throw New InvalidDataException("Направление осевого разреза лестницы повреждено.")
        End If

        Return New StairAxisSectionKey(stair.Anchor.X, stair.Anchor.Y, directionX, directionY,
                                       stair.StartSetback, stair.BuiltLength)
    End Function

    ''' <summary>
    ''' Divides by the larger absolute component before squaring, so huge components cannot
    ''' overflow. (1e200, 1e200) becomes (1, 1), length √2, result (0.7071, 0.7071). For (3, 4): the
    ''' scale is 4, giving (0.75, 1), length 1.25, result (0.6, 0.8).
    ''' </summary>
    Private Shared Function TryNormalizeStairAxisDirection(stair As BridgeConeStairGeometryResult,
                                                           ByRef directionX As Double,
                                                           ByRef directionY As Double) As Boolean
        Dim scale As Double = Math.Max(Math.Abs(stair.DirectionX), Math.Abs(stair.DirectionY))
        ' A zero vector has scale 0 and is rejected here, avoiding a division by zero.
        If Not IsFiniteAxisValue(scale) OrElse scale <= 0R Then
            Return False
        End If

        Dim scaledX As Double = stair.DirectionX / scale
        Dim scaledY As Double = stair.DirectionY / scale
        Dim length As Double = Math.Sqrt(scaledX * scaledX + scaledY * scaledY)
        If Not IsFiniteAxisValue(length) OrElse length <= 0R Then
            Return False
        End If

        directionX = scaledX / length
        directionY = scaledY / length
        Return IsFiniteAxisValue(directionX) AndAlso IsFiniteAxisValue(directionY)
    End Function

    Private Shared Sub RequireFiniteAxisValue(value As Double, caption As String)
        If Not IsFiniteAxisValue(value) Then
            Throw New InvalidDataException(caption & " должна быть конечным числом.")
        End If
    End Sub

    ''' <summary>
    ''' Rejects NaN and both infinities; every other double, including subnormals, counts as finite.
    ''' </summary>
    Private Shared Function IsFiniteAxisValue(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    ''' <summary>
    ''' Maps section segments into a 2D plane: station becomes X, elevation becomes Y, and Z is
    ''' always 0. A True argument picks the finished segments, False the ground segments. With no
    ''' section result, an empty list is returned.
    ''' </summary>
    Private Function StairAxisSectionLines(finished As Boolean) As List(Of List(Of BridgeConeDesignPoint))
        Dim lines As New List(Of List(Of BridgeConeDesignPoint))()
        If stairAxisSectionResultValue Is Nothing Then
            Return lines
        End If
        Dim segments As IReadOnlyList(Of BridgeConeStairAxisSectionSegment) =
            If(finished, stairAxisSectionResultValue.FinishedSegments, stairAxisSectionResultValue.GroundSegments)
        For Each segment As BridgeConeStairAxisSectionSegment In segments
            lines.Add(New List(Of BridgeConeDesignPoint) From {
                New BridgeConeDesignPoint(segment.StartStation, segment.StartZ, 0R),
                New BridgeConeDesignPoint(segment.EndStation, segment.EndZ, 0R)})
        Next
        Return lines
    End Function

    ''' <summary>
    ''' Collects the plan outline and all solid vertices of the selected stair, then frames them
    ''' with a margin. Placement bounds and pan are reset so this framing replaces any earlier view
    ''' state.
    ''' </summary>
    Friend Sub FocusSelectedStair()
        If stairGeometryValue Is Nothing Then
            Return
        End If
        Dim stairPoints As New List(Of BridgeConeDesignPoint)()
        stairPoints.AddRange(StairPlanOutline(stairGeometryValue))
        For Each component As BridgeConeStairComponentGeometry In stairGeometryValue.Components
            For Each solid As BridgeConeStairSolidGeometry In component.Solids
                stairPoints.AddRange(solid.Vertices)
            Next
        Next
        If stairPoints.Count = 0 Then
            Return
        End If

        Dim reference As RectangleF = Bounds2D(stairPoints, False)
        Dim extent As Single = Math.Max(reference.Width, reference.Height)
        ' A degenerate extent (a single point or a collinear set) falls back to the stair width,
        ' but never less than 1.
        If extent <= 0.000001F Then
            extent = CSng(Math.Max(1R, stairGeometryValue.Width))
        End If
        ' The margin is 4% of the extent, with a minimum of 0.1. An extent of 10 gives 0.4 on each
        ' side; an extent of 1 gives the 0.1 floor.
        Dim inflation As Single = Math.Max(0.1F, extent * 0.04F)
        reference.Inflate(inflation, inflation)
        planReferenceBounds = reference
        planPlacementPreviousBounds = Nothing
        planPlacementBoundsActive = False
        planPan = PointF.Empty
        Invalidate()
    End Sub

    Friend Event SectionDragStarted As SectionDragStartedEventHandler
    Friend Event SectionDragMoved As SectionDragMovedEventHandler
    Friend Event SectionDragFinished As SectionDragFinishedEventHandler
    Friend Event SectionDragCancelled As SectionDragCancelledEventHandler
    Friend Event SectionHandleClicked As SectionHandleClickedEventHandler

End Class
