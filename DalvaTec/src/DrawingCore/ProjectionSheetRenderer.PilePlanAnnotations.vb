' Adds pile-plan annotations to the top view of a projection sheet and checks that the sheet's
' view list has a supported layout. AddPilePlanAnnotations always labels pile axes; when
' dimensions are requested it groups pile models by support and block and matches each pile to one
' straight axis feature. It then picks a grillage or nozzle contour as the block boundary and asks
' PilePlanDimensionTopology for dimension chains. Each chain is placed as angled dimensions that
' avoid an obstacle catalog. The catalog is built from the current sheet, minus a detected frame,
' and from a separate throwaway render of the top view. Foundation polygons become GDI+ paths that
' are disposed in a Finally block once placement ends.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.Linq

Namespace DrawingCore

    Partial Public NotInheritable Class ProjectionSheetRenderer
        Implements IDisposable

        ''' <summary>
        ''' Only Front, Top and Left are accepted; any other projection kind throws
        ''' ArgumentOutOfRangeException.
        ''' </summary>
        Private Shared Sub ValidateOrthographicView(view As ProjectionKind)
            If view <> ProjectionKind.Front AndAlso
               view <> ProjectionKind.Top AndAlso
               view <> ProjectionKind.Left Then
                Throw New ArgumentOutOfRangeException(NameOf(view))
            End If
        End Sub

        ''' <summary>
        ''' Requires exactly three views in the fixed order Front, Top, Left, each carrying its
        ''' canonical id under ordinal comparison; any other count, order or id throws
        ''' NotSupportedException.
        ''' </summary>
        Private Shared Sub ValidateCanonicalRuntimeViews(settings As ProjectionDrawingSettings)

            If settings.Views.Count <> 3 OrElse
               settings.Views(0).View <> ProjectionKind.Front OrElse
               Not String.Equals(settings.Views(0).ViewId, SheetViewIdentity.CanonicalId(ProjectionKind.Front), StringComparison.Ordinal) OrElse
               settings.Views(1).View <> ProjectionKind.Top OrElse
               Not String.Equals(settings.Views(1).ViewId, SheetViewIdentity.CanonicalId(ProjectionKind.Top), StringComparison.Ordinal) OrElse
               settings.Views(2).View <> ProjectionKind.Left OrElse
               Not String.Equals(settings.Views(2).ViewId, SheetViewIdentity.CanonicalId(ProjectionKind.Left), StringComparison.Ordinal) Then
                Throw New NotSupportedException("Этот рендерер поддерживает только три канонических вида: спереди, сверху и слева.")
            End If
        End Sub

        ''' <summary>
        ''' Looser than ValidateCanonicalRuntimeViews: the first three views must still be canonical
        ''' Front, Top, Left, but more views may follow.
        ''' </summary>
        Private Shared Sub ValidateRuntimeViews(settings As ProjectionDrawingSettings)
            If settings.Views.Count < 3 OrElse
               settings.Views(0).View <> ProjectionKind.Front OrElse
               Not String.Equals(settings.Views(0).ViewId, SheetViewIdentity.CanonicalId(ProjectionKind.Front), StringComparison.Ordinal) OrElse
               settings.Views(1).View <> ProjectionKind.Top OrElse
               Not String.Equals(settings.Views(1).ViewId, SheetViewIdentity.CanonicalId(ProjectionKind.Top), StringComparison.Ordinal) OrElse
               settings.Views(2).View <> ProjectionKind.Left OrElse
               Not String.Equals(settings.Views(2).ViewId, SheetViewIdentity.CanonicalId(ProjectionKind.Left), StringComparison.Ordinal) Then
                Throw New NotSupportedException("Этот рендерер поддерживает канонические виды спереди, сверху и слева с дополнительными обычными видами слева.")
            End If
            ' Extra views are allowed only on an ElementOrthographic sheet, and only when each is
            ' a Left view with SectionMode None or SectionOnly. For example, a fourth Left view
            ' with SectionOnly passes on ElementOrthographic, but the same list on any other kind
            ' throws.
            If settings.Views.Count <> 3 AndAlso
               (settings.Kind <> ProjectionDrawingKind.ElementOrthographic OrElse
               settings.Views.Skip(3).Any(
                   Function(view) view.View <> ProjectionKind.Left OrElse
                       (view.SectionMode <> ProjectionSectionMode.None AndAlso
                        view.SectionMode <> ProjectionSectionMode.SectionOnly))) Then
                Throw New NotSupportedException("Этот рендерер поддерживает дополнительные обычные виды и сечения слева только для ортогонального листа.")
            End If
        End Sub

        ''' <summary>
        ''' Draws pile annotations on the top view, using scale and layout.TopOrigin for every
        ''' placement so labels, foundation paths and chains share one paper transform.
        ''' </summary>
        Private Sub AddPilePlanAnnotations(document As SheetDocument, capture As SourceCapture, settings As ProjectionDrawingSettings,
                                           layout As ProjectionLayout, topGeometry As ProjectionViewGeometry,
                                           includeDimensions As Boolean)
            ' Missing document, capture, top geometry or plan composition ends the call quietly;
            ' settings and layout are dereferenced later without a check.
            If document Is Nothing OrElse capture Is Nothing OrElse topGeometry Is Nothing OrElse
                    topGeometry.PlanComposition Is Nothing Then Return
            Dim features = topGeometry.PlanComposition.Features
            Dim scale = EffectiveViewScale(settings, ProjectionKind.Top)
            AddPileAxisLabels(document, features, layout.TopOrigin, scale)
            ' Axis labels above are drawn even when dimensions are off.
            If Not includeDimensions Then Return
            ' Only "modelPile" elements with a full numeric identity take part; see
            ' HasPileIdentity.
            Dim model = capture.Elements.Where(Function(item) _
                                       String.Equals(item.Reference.LogicalKind, "modelPile", StringComparison.Ordinal) AndAlso HasPileIdentity(item) _
                                       ).ToArray()
            Dim blocks = New List(Of PilePlanBlockDimensions)()
            ' Blocks are keyed "pillar:subpillar" and ordered as strings, so "10:0" is processed
            ' before "2:0".
            For Each group In model.GroupBy(Function(item) IntegerParameter(item, "NumberPillar").ToString(CultureInfo.InvariantCulture) &
                    ":" & IntegerParameter(item, "NumberSubPillar").ToString(CultureInfo.InvariantCulture),
                    StringComparer.Ordinal).OrderBy(Function(item) item.Key, StringComparer.Ordinal)
                Dim support = IntegerParameter(group.First(), "NumberPillar")
                Dim block = IntegerParameter(group.First(), "NumberSubPillar")
                Dim heads = New List(Of PilePlanHead)()
                Dim complete = True
                For Each item In group
                    ' A pile is tied to its axis through the axis feature's owner semantic keys;
                    ' zero or several matches both count as failure.
                    Dim items = features.Where(Function(feature) IsPileAxis(feature) AndAlso feature.OwnerSemanticKeys.Contains(item.Reference.SemanticKey)).ToArray()
                    ' One unmatched or non-straight axis drops the whole block, so no partial
                    ' chains are produced for it.
                    If items.Length <> 1 OrElse Not UsablePileAxis(items(0)) Then
                        complete = False
                        Exit For
                    End If
                    ' A head position is the start of its axis path in local plan coordinates, not
                    ' paper coordinates.
                    Dim start = PlanPathStart(items(0))
                    heads.Add(New PilePlanHead(IntegerParameter(item, "NumberRow"), IntegerParameter(item, "NumberColumn"),
                                               New PilePlanPoint(start.U, start.V),
                                               OptionalMillimetres(item, "OffsetX"), OptionalMillimetres(item, "OffsetY")))
                Next
                If Not complete Then Continue For
                ' The single boundary goes into the grillage slot or the nozzle slot according to
                ' its SourceKind; the other slot and the last argument are Nothing.
                Dim boundary = SelectedFoundationBoundary(capture.Elements, features, support, block)
                Dim chains = PilePlanDimensionTopology.Create(New PilePlanBlockInput(support, block, heads,
                    If(boundary IsNot Nothing AndAlso
                        boundary.SourceKind = PilePlanBoundarySourceKind.Grillage, boundary, Nothing),
                    If(boundary IsNot Nothing AndAlso
                        boundary.SourceKind = PilePlanBoundarySourceKind.Nozzle, boundary, Nothing), Nothing))
                ' Blocks whose topology yields no chains are left out of the placement pass.
                If chains.Length > 0 Then blocks.Add(New PilePlanBlockDimensions(support, block, chains))
            Next
            ' Returning here avoids building the obstacle render when nothing will be dimensioned.
            If blocks.Count = 0 Then Return
            ' Foundation areas cover every foundation group with an accepted boundary, including
            ' groups whose piles produced no chains.
            Dim foundations = SelectedFoundationAreas(capture.Elements, features)
            Dim foundationPaths = CreateFoundationPaths(foundations, layout.TopOrigin, scale)
            ' The Finally disposes every foundation path even when rendering or placement throws.
            Try
                ' The obstacle document is a temporary render of the top view; it and the catalog
                ' are disposed after all chains are placed.
                Using obstacles = CreatePileSourceObstacleDocument(document, capture, settings,
                        layout, topGeometry)
                    Using catalog = CreatePileDimensionObstacleCatalog(document, obstacles)
                        For Each block In blocks
                            For Each chain In block.Chains
                                AddPileDimensionChain(document, catalog, foundationPaths,
                                                      layout.TopOrigin, scale, block.Support,
                                                      block.Block, chain)
                            Next
                        Next
                        ' Trimming runs once, after all chains exist, so it sees every dimension's
                        ' text.
                        TrimPileDimensionLinesAroundText(document)
                    End Using
                End Using
            Finally
                For Each path In foundationPaths
                    path.Dispose()
                Next
            End Try
        End Sub

        ''' <summary>
        ''' A pile qualifies only if all four parameters parse, with pillar, row and column above
        ''' zero and subpillar zero or more. For example, subpillar 0 is accepted, while row 0
        ''' rejects the pile.
        ''' </summary>
        Private Shared Function HasPileIdentity(item As SourceElementSnapshot) As Boolean
            Dim pillar As Integer
            Dim subPillar As Integer
            Dim row As Integer
            Dim column As Integer
            Return TryIntegerParameter(item, "NumberPillar", pillar) AndAlso pillar > 0 AndAlso
                   TryIntegerParameter(item, "NumberSubPillar", subPillar) AndAlso subPillar >= 0 AndAlso
                   TryIntegerParameter(item, "NumberRow", row) AndAlso row > 0 AndAlso
                   TryIntegerParameter(item, "NumberColumn", column) AndAlso column > 0
        End Function

        ''' <summary>
        ''' Only grillage and nozzle models qualify, with pillar above zero and subpillar zero or
        ''' more; row and column are not needed.
        ''' </summary>
        Private Shared Function HasFoundationIdentity(item As SourceElementSnapshot) As Boolean
            If item Is Nothing Then Return False
            If Not String.Equals(item.Reference.LogicalKind, "modelGrillage", StringComparison.Ordinal) AndAlso
                Not String.Equals(item.Reference.LogicalKind, "modelNozzle", StringComparison.Ordinal) Then Return False
            Dim pillar As Integer
            Dim subPillar As Integer
            Return TryIntegerParameter(item, "NumberPillar", pillar) AndAlso pillar > 0 AndAlso
                   TryIntegerParameter(item, "NumberSubPillar", subPillar) AndAlso subPillar >= 0
        End Function

        ''' <summary>
        ''' Prefers the grillage contour, using FoundationBoundary's state: 1 means valid, -1 means
        ''' a model exists but its contour is unusable, 0 means no model. The nozzle is tried only
        ''' when no grillage model exists at all; a broken grillage yields Nothing instead of
        ''' falling back.
        ''' </summary>
        Private Shared Function SelectedFoundationBoundary(models As IEnumerable(Of SourceElementSnapshot),
                                                           features As IEnumerable(Of ProjectionPlanRenderFeature),
                                                           support As Integer, block As Integer) As PilePlanBoundary
            Dim grillageState = 0I
            Dim grillage = FoundationBoundary(models, features, support, block,
                "modelGrillage", "counterGrillageTop", PilePlanBoundarySourceKind.Grillage, grillageState)
            If grillageState = 1 Then Return grillage
            If grillageState <> 0 Then Return Nothing
            Dim nozzleState = 0I
            Dim nozzle = FoundationBoundary(models, features, support, block, "modelNozzle",
                "contourNozzleTop", PilePlanBoundarySourceKind.Nozzle, nozzleState)
            Return If(nozzleState = 1, nozzle, Nothing)
        End Function

        ''' <summary>
        ''' Yields one polygon per pillar:subpillar foundation group, reusing the same boundary
        ''' selection as the dimension pass so both agree on each block's outline. A block with both
        ''' a grillage and a nozzle forms one group; groups with no accepted vertices are skipped.
        ''' </summary>
        Private Shared Function SelectedFoundationAreas(models As IEnumerable(Of SourceElementSnapshot),
                                                        features As IEnumerable(Of ProjectionPlanRenderFeature)
                                                        ) As PilePlanPoint()()
            Dim result = New List(Of PilePlanPoint())()
            For Each group In models.Where(AddressOf HasFoundationIdentity).
                    GroupBy(Function(item) IntegerParameter(item, "NumberPillar").ToString(CultureInfo.InvariantCulture) &
                        ":" & IntegerParameter(item, "NumberSubPillar").ToString(CultureInfo.InvariantCulture),
                        StringComparer.Ordinal).OrderBy(Function(item) item.Key, StringComparer.Ordinal)
                Dim first = group.First()
                Dim points = PilePlanDimensionTopology.AcceptedBoundaryVertices(
                    SelectedFoundationBoundary(models, features,
                        IntegerParameter(first, "NumberPillar"), IntegerParameter(first, "NumberSubPillar")))
                If points.Length > 0 Then result.Add(points)
            Next
            Return result.ToArray()
        End Function

        ''' <summary>
        ''' Renders the top view into a new document sharing the sheet's style, title fields and
        ''' render spec, while the pick lists are discarded. The caller owns the result; on failure
        ''' it is disposed before the exception propagates.
        ''' </summary>
        Private Function CreatePileSourceObstacleDocument(document As SheetDocument, capture As SourceCapture, settings As ProjectionDrawingSettings,
                                                          layout As ProjectionLayout, topGeometry As ProjectionViewGeometry) As SheetDocument
            Dim result = New SheetDocument(document.Style, document.TitleFields, document.RenderSpec)
            Try
                AddNormalView(result, settings, topGeometry, capture, layout.TopOrigin, New List(Of String)(),
                              New List(Of ProjectionPickSegment)(), New List(Of ProjectionPickPoint)(),
                              New List(Of ProjectionPickCurve)(),
                              New Dictionary(Of String, ProjectionPickElement)(StringComparer.Ordinal),
                              New HashSet(Of String)(StringComparer.Ordinal))
                Return result
            Catch
                result.Dispose()
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Converts foundation polygons to paper-space paths; polygons that are null or have fewer
        ''' than three vertices are skipped.
        ''' </summary>
        Private Function CreateFoundationPaths(foundations As IEnumerable(Of PilePlanPoint()),
                                               origin As PaperPoint2, scale As Double) As List(Of GraphicsPath)
            Dim result = New List(Of GraphicsPath)()
            Try
                For Each points In foundations
                    If points Is Nothing OrElse points.Length < 3 Then Continue For
                    ' Each local U,V vertex goes through ToPaper and is then narrowed to single
                    ' precision for GDI+.
                    Dim pointsF = points.Select(Function(point) As PointF
                                                    Dim paper = ToPaper(point.U, point.V, origin, scale)
                                                    Return New PointF(CSng(paper.X), CSng(paper.Y))
                                                End Function).ToArray()
                    Dim path As GraphicsPath = Nothing
                    Try
                        path = New GraphicsPath()
                        path.AddPolygon(pointsF)
                        result.Add(path)
                        ' Clearing the local after adding hands ownership to the list, so the
                        ' inner Finally only disposes a path that never reached it.
                        path = Nothing
                    Finally
                        If path IsNot Nothing Then path.Dispose()
                    End Try
                Next
                Return result
            Catch
                ' On any failure, paths already built are disposed before rethrowing, so the
                ' caller never receives a partial list.
                For Each path In result
                    path.Dispose()
                Next
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Combines ink from the current sheet, skipping its frame lines when LeadingFrameLineCount
        ''' detects them, with ink from the throwaway top-view render, which has no frame skipped.
        ''' </summary>
        Private Shared Function CreatePileDimensionObstacleCatalog(
            document As SheetDocument, sourceObstacles As SheetDocument) _
            As PileDimensionObstacleCatalog
            Dim result As New PileDimensionObstacleCatalog()
            Try
                AddPileDimensionObstaclePaths(result, document,
                    LeadingFrameLineCount(document))
                AddPileDimensionObstaclePaths(result, sourceObstacles, 0)
                Return result
            Catch
                result.Dispose()
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Ink whose DimensionId IsPileDimensionInk accepts is excluded. Lines and polygons count
        ''' as both ink and geometry, text only as ink, and curves are copied into Curves as they
        ''' are.
        ''' </summary>
        Private Shared Sub AddPileDimensionObstaclePaths(
            result As PileDimensionObstacleCatalog,
            source As SheetDocument, skippedLineCount As Integer)
            For Each line In source.Lines.Skip(skippedLineCount)
                If Not IsPileDimensionInk(line.DimensionId) Then _
                    AddObstaclePath(result, CreateLineStrokePath(
                        line.A, line.B, line.Thickness), True)
            Next
            For Each polygon In source.Polygons
                If Not IsPileDimensionInk(polygon.DimensionId) AndAlso
                    polygon.Points IsNot Nothing AndAlso polygon.Points.Length >= 3 Then _
                    AddObstaclePath(result, CreatePolygonPath(polygon.Points), True)
            Next
            For Each obstacle In source.Curves
                If Not IsPileDimensionInk(obstacle.DimensionId) Then _
                    result.Curves.Add(obstacle)
            Next
            For Each text As SheetGlyphPath In source.TextPaths
                If Not IsPileDimensionInk(text.DimensionId) Then _
                    AddObstaclePath(result, DirectCast(text.Path.Clone(), GraphicsPath), False)
            Next
        End Sub

        ''' <summary>
        ''' Returns 4 only when the first four lines are exactly the frame rectangle's top, right,
        ''' bottom and left edges, in that order. Each edge must be unhidden, untagged, without a
        ''' stroke colour and at the visible line width within 1e-7. Otherwise it returns 0, so no
        ''' line is skipped; fewer than four lines also gives 0.
        ''' </summary>
        Private Shared Function LeadingFrameLineCount(
            document As SheetDocument) As Integer
            If document Is Nothing OrElse document.Lines.Count < 4 Then Return 0
            Dim frame = document.RenderSpec.PageFormat.FrameBounds
            Dim expected = New PaperPoint2()() {
                New PaperPoint2() {New PaperPoint2(frame.Left, frame.Top),
                    New PaperPoint2(frame.Right, frame.Top)},
                New PaperPoint2() {New PaperPoint2(frame.Right, frame.Top),
                    New PaperPoint2(frame.Right, frame.Bottom)},
                New PaperPoint2() {New PaperPoint2(frame.Right, frame.Bottom),
                    New PaperPoint2(frame.Left, frame.Bottom)},
                New PaperPoint2() {New PaperPoint2(frame.Left, frame.Bottom),
                    New PaperPoint2(frame.Left, frame.Top)}}
            Dim lines = document.Lines.Take(4).ToArray()
            For i = 0 To 3
                Dim line = lines(i)
                If line Is Nothing OrElse line.IsHidden OrElse
                    Not String.IsNullOrEmpty(line.DimensionId) OrElse
                    line.StrokeRgb.HasValue OrElse
                    Math.Abs(line.Thickness - document.Style.VisibleLineWidthMm) > 0.0000001 OrElse
                    Not SamePileFramePoint(line.A, expected(i)(0)) OrElse
                    Not SamePileFramePoint(line.B, expected(i)(1)) Then
                    Return 0
                End If
            Next
            Return 4
        End Function

        ''' <summary>
        ''' Points match when both are present and each coordinate differs by at most 1e-7.
        ''' </summary>
        Private Shared Function SamePileFramePoint(
            first As PaperPoint2, second As PaperPoint2) As Boolean
            Return first IsNot Nothing AndAlso second IsNot Nothing AndAlso
                Math.Abs(first.X - second.X) <= 0.0000001 AndAlso
                Math.Abs(first.Y - second.Y) <= 0.0000001
        End Function

        ''' <summary>
        ''' The geometry flag decides whether the path also joins GeometryPaths; text passes False,
        ''' so it is only ink.
        ''' </summary>
        Private Shared Sub AddObstaclePath(
            result As PileDimensionObstacleCatalog,
            path As GraphicsPath, geometry As Boolean)
            result.InkPaths.Add(path)
            If geometry Then result.GeometryPaths.Add(path)
        End Sub

        ''' <summary>
        ''' Builds a closed polygon path in single precision and disposes it if AddPolygon throws.
        ''' </summary>
        Private Shared Function CreatePolygonPath(
            points As IEnumerable(Of PaperPoint2)) As GraphicsPath
            Dim path As New GraphicsPath()
            Try
                path.AddPolygon(points.Select(Function(point) _
                    New PointF(CSng(point.X), CSng(point.Y))).ToArray())
                Return path
            Catch
                path.Dispose()
                Throw
            End Try
        End Function

        ''' <summary>
        ''' A usable axis has exactly one path holding exactly one straight local line; arcs or
        ''' multi-segment paths are rejected.
        ''' </summary>
        Private Shared Function UsablePileAxis(feature As ProjectionPlanRenderFeature) As Boolean
            Return feature.Paths.Count = 1 AndAlso feature.Paths(0).Primitives.Count = 1 AndAlso
                   TypeOf feature.Paths(0).Primitives(0) Is ProjectionPlanLocalLine
        End Function

        ''' <summary>
        ''' Reads one contour role of one foundation model as a closed straight-edged polygon and
        ''' reports the outcome through state.
        ''' </summary>
        Private Shared Function FoundationBoundary(models As IEnumerable(Of SourceElementSnapshot),
                                                   features As IEnumerable(Of ProjectionPlanRenderFeature),
                                                   support As Integer, block As Integer,
                                                   modelRole As String, contourRole As String,
                                                   sourceKind As PilePlanBoundarySourceKind, ByRef state As Integer) _
                                                   As PilePlanBoundary
            ' State starts at 0 and becomes -1 once a candidate model exists; it reaches 1 only on
            ' success.
            state = 0
            Dim candidates = models.Where(Function(item) HasFoundationIdentity(item) AndAlso IntegerParameter(item, "NumberPillar") = support AndAlso
                                              IntegerParameter(item, "NumberSubPillar") = block AndAlso
                                              String.Equals(item.Reference.LogicalKind, modelRole, StringComparison.Ordinal)).ToArray()
            If candidates.Length = 0 Then Return Nothing
            state = -1
            If candidates.Length <> 1 Then Return Nothing
            ' Exactly one feature owned by the model may carry the contour role, and it must have
            ' a single closed path.
            Dim selected = features.Where(Function(feature) feature.OwnerSemanticKeys.Contains(candidates(0).Reference.SemanticKey) AndAlso
                String.Equals(feature.SourceRole, contourRole, StringComparison.Ordinal)).ToArray()
            If selected.Length <> 1 OrElse selected(0).Paths.Count <> 1 OrElse
               Not selected(0).Paths(0).Closed Then Return Nothing
            Dim path = selected(0).Paths(0)
            If path.Primitives.Count < 3 OrElse
               path.Primitives.Any(Function(item) TypeOf item IsNot ProjectionPlanLocalLine) Then Return Nothing
            Dim points As New List(Of PilePlanPoint)()
            Dim start As LocalViewPoint2 = Nothing
            Dim current As LocalViewPoint2 = Nothing
            ' Each line must start where the previous one ended, within 1e-7; a gap rejects the
            ' contour.
            For Each line As ProjectionPlanLocalLine In path.Primitives
                If current IsNot Nothing AndAlso Not SameLocalPoint(current, line.A) Then Return Nothing
                If points.Count = 0 Then
                    start = line.A
                    points.Add(New PilePlanPoint(line.A.U, line.A.V))
                End If
                ' The list holds the first start plus every end, so the closing vertex repeats the
                ' first: a square of four lines yields five points, the last equal to the first.
                points.Add(New PilePlanPoint(line.B.U, line.B.V))
                current = line.B
            Next
            ' The final end must return to the first start; otherwise the contour is treated as
            ' open.
            If Not SameLocalPoint(current, start) Then Return Nothing
            state = 1
            Return New PilePlanBoundary(sourceKind, points)
        End Function

        Private Shared Function SameLocalPoint(first As LocalViewPoint2, second As LocalViewPoint2) As Boolean
            Return first IsNot Nothing AndAlso second IsNot Nothing AndAlso Math.Abs(first.U - second.U) <= 0.0000001 AndAlso Math.Abs(first.V - second.V) <= 0.0000001
        End Function

        ''' <summary>
        ''' Places each group of a chain as one angled dimension offset along the chain's outward
        ''' normal.
        ''' </summary>
        Private Sub AddPileDimensionChain(document As SheetDocument,
                                          ordinaryObstacles As PileDimensionObstacleCatalog,
                                          foundationPaths As IEnumerable(Of GraphicsPath),
                                          origin As PaperPoint2,
                                          scale As Double,
                                          support As Integer,
                                          block As Integer,
                                          chain As PilePlanDimensionChain)
            ' The offset is max(5, text height + 2·gap) mm plus the foundation's outward extent,
            ' with metres converted by ×1000/scale. For example, height 3.5 and gap 1 give 5.5; an
            ' extent of 0.3 m at scale 100 adds 3, for 8.5 mm.
            Dim offset = Math.Max(5R, document.Style.DimensionTextHeightMm + document.Style.TextGapMm * 2R) +
                chain.FoundationOutwardExtentMetres * 1000R / scale
            Dim dx = chain.OutwardNormal.U
            Dim dy = chain.OutwardNormal.V
            Dim direction = If(chain.Direction = PilePlanDimensionDirection.Columns, "columns", "rows")
            For index = 0 To chain.Groups.Count - 1
                Dim group = chain.Groups(index)
                Dim first = ToPaper(
                    chain.Stations(group.FirstSegmentIndex).U,
                    chain.Stations(group.FirstSegmentIndex).V,
                    origin, scale)
                ' A group spans stations FirstSegmentIndex through FirstSegmentIndex +
                ' SegmentCount. For example, first 2 with count 3 measures from station 2 to
                ' station 5.
                Dim lastIndex = group.FirstSegmentIndex + group.SegmentCount
                Dim last = ToPaper(
                    chain.Stations(lastIndex).U,
                    chain.Stations(lastIndex).V,
                    origin, scale)
                ' The id is unique per support, block, direction and group, for example
                ' "pile-chain:3:0:rows:1".
                Dim dimensionId =
                    "pile-chain:" & support.ToString(CultureInfo.InvariantCulture) & ":" &
                    block.ToString(CultureInfo.InvariantCulture) & ":" & direction & ":" &
                    index.ToString(CultureInfo.InvariantCulture)
                AddAngledPileDimension(document, ordinaryObstacles, foundationPaths,
                    first, last, dx, dy, offset, group.Text, dimensionId)
            Next
        End Sub

    End Class

End Namespace
