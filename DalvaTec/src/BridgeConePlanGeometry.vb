''' <summary>Обязательный контур и декоративная сетка плана готового конуса.</summary>
Public NotInheritable Class BridgeConePlanGeometry
  Private Const PanelStep As Double = 2.0
  ''' <summary>
  ''' Absolute tolerance in plan units. SamePoint, the length and span checks, the guide and area
  ''' tests and the hull turn test all use it, so points closer than this on both X and Y are
  ''' treated as one.
  ''' </summary>
  Private Const Tolerance As Double = 1.0E-09
  ''' <summary>
  ''' Cap on the total number of points in Outline plus DetailLines. The mandatory geometry must fit
  ''' under it, and the decorative grid only gets what is left.
  ''' </summary>
  Private Const MaximumPointCount As Long = 500000

  ''' <summary>
  ''' Every member is Shared, so a private constructor keeps the class from being instantiated.
  ''' </summary>
  Private Sub New()
  End Sub

  ''' <summary>Формирует обязательный контур и декоративную сетку готового конуса.</summary>
  Public Shared Function Build(source As BridgeConeDesignGeometryResult) As BridgeConePlanGeometryResult
    If source Is Nothing Then Throw New ArgumentNullException(NameOf(source))

    ' The finished-surface grid is used only when it has at least one row; otherwise the design
    ' grid is the source. Either way, later steps work on a validated copy with consecutive
    ' duplicates removed.
    Dim grid = ValidateAndCloneGrid(If(source.FinishedSurfaceGrid IsNot Nothing AndAlso source.FinishedSurfaceGrid.Count > 0, source.FinishedSurfaceGrid, source.DesignGrid))
    Dim result = New BridgeConePlanGeometryResult()
    ' The outline is built first because it also checks that the grid encloses a non-zero area. A
    ' degenerate grid therefore fails before any detail lines are collected.
    result.Outline.AddRange(BuildOutline(grid))
    AddMandatoryLine(result.DetailLines, source.FinishedCrest)
    ' Outer shelf fragments, when present, replace the single outer shelf line, so both are never
    ' added together.
    If source.FinishedShelfOuterFragments IsNot Nothing AndAlso source.FinishedShelfOuterFragments.Count > 0 Then
      AddMandatoryLines(result.DetailLines, source.FinishedShelfOuterFragments)
    Else
      AddMandatoryLine(result.DetailLines, source.FinishedShelfOuter)
    End If
    ' Tier and berm breaklines go through AddMandatoryLines, which does not deduplicate. Single
    ' lines and perimeters go through AddUniqueLine instead.
    AddMandatoryLines(result.DetailLines, source.TierBreaklines)
    AddMandatoryLines(result.DetailLines, source.BermBreaklines)
    AddTopGridPerimeter(result.DetailLines, source.ToeTopGrid)
    AddTopGridPerimeter(result.DetailLines, source.RiprapTopGrid)
    For Each toeSide In source.ToeSideGeometries
      ' Null side entries are skipped. Each remaining side adds its toe and riprap top perimeters
      ' the same way as the shared grids above.
      If toeSide IsNot Nothing Then AddTopGridPerimeter(result.DetailLines, toeSide.ToeTopGrid) : AddTopGridPerimeter(result.DetailLines, toeSide.RiprapTopGrid)
    Next
    AddStairDetails(result.DetailLines, source.StairGeometries)
    If source.RoadTransition IsNot Nothing Then
      AddMandatoryLine(result.DetailLines, source.RoadTransition.ActiveLeftGuide)
      AddMandatoryLine(result.DetailLines, source.RoadTransition.ActiveRightGuide)
      AddMandatoryLine(result.DetailLines, source.RoadTransition.EffectiveTargetSection)
      AddMandatoryLine(result.DetailLines, source.RoadTransition.OuterBoundary)
    End If
    ' Mandatory geometry is counted before any decoration is generated. If it alone exceeds the
    ' cap, the build fails instead of dropping lines.
    Dim mandatoryPointCount = CLng(result.Outline.Count) + DetailPointCount(result.DetailLines)
    If mandatoryPointCount > MaximumPointCount Then Throw New InvalidOperationException("Обязательная геометрия плана конуса превышает 500 000 точек.")
    Dim longitudinalStep = If(source.Parameters IsNot Nothing, source.Parameters.ProtectionLongitudinalJointSpacing, 2.0)
    Dim transverseStep = If(source.Parameters IsNot Nothing, source.Parameters.ProtectionTransverseJointSpacing, 2.0)
    ValidateJointSpacing(longitudinalStep, "Продольный шаг сетки оформления")
    ValidateJointSpacing(transverseStep, "Поперечный шаг сетки оформления")
    ' Non-negative here because the check above has already thrown when mandatory points exceed
    ' the cap.
    Dim availablePoints = MaximumPointCount - mandatoryPointCount
    ' When both steps are exactly 2.0, one square step is chosen by doubling from 2.0 until the
    ' estimate fits the remaining budget. Explicit steps are never adjusted: if their estimate is
    ' too large, the build throws.
    If longitudinalStep = 2.0 AndAlso transverseStep = 2.0 Then
      longitudinalStep = ResolveDecorativeStep(grid, availablePoints)
      transverseStep = longitudinalStep
    ElseIf EstimateDecorationPointCount(grid, longitudinalStep, transverseStep) > availablePoints Then
      Throw New InvalidOperationException("Заданные шаги сетки оформления превышают допустимую сложность плана.")
    End If
    ' Longitudinal and transverse lines are written into their own result lists here and also
    ' returned, so the same list objects appear in both places.
    Dim decoration = BuildDecoration(grid, longitudinalStep, transverseStep, result.ProtectionLongitudinalJointLines, result.ProtectionTransverseJointLines)
    ' The actual decoration size is checked again because the generated lines are produced
    ' separately from EstimateDecorationPointCount's figure.
    If mandatoryPointCount + DetailPointCount(decoration) > MaximumPointCount Then Throw New InvalidOperationException("Декоративная сетка плана конуса превышает допустимую сложность.")
    result.DetailLines.AddRange(decoration)
    Return result
  End Function

  ''' <summary>
  ''' Builds new row lists. Each point must be finite, consecutive points closer than Tolerance
  ''' collapse into one, and every row must keep at least two points. A null grid, fewer than two
  ''' rows or a null row throws.
  ''' </summary>
  Private Shared Function ValidateAndCloneGrid(source As List(Of List(Of BridgeConeDesignPoint))) As List(Of List(Of BridgeConeDesignPoint))
    If source Is Nothing OrElse source.Count < 2 Then Throw New InvalidOperationException("Сетка готовой поверхности конуса должна содержать не менее двух рядов.")
    Dim grid As New List(Of List(Of BridgeConeDesignPoint))()
    For Each row In source
      If row Is Nothing Then Throw New InvalidOperationException("Сетка готовой поверхности конуса содержит пустой ряд.")
      Dim cleaned As New List(Of BridgeConeDesignPoint)()
      For Each pointValue In row
        RequireFinite(pointValue, "Сетка готовой поверхности конуса")
        AddDistinctPoint(cleaned, pointValue)
      Next
      If cleaned.Count < 2 Then Throw New InvalidOperationException("Каждый ряд сетки готовой поверхности конуса должен содержать не менее двух разных точек.")
      grid.Add(cleaned)
    Next
    Return grid
  End Function

  ''' <summary>
  ''' Walks down the first point of every row, then back up the last point of every row, and closes
  ''' the ring. For rows [A,B] and [C,D] the result is A,C,D,B,A.
  ''' </summary>
  Private Shared Function BuildOutline(grid As IList(Of List(Of BridgeConeDesignPoint))) As List(Of BridgeConeDesignPoint)
    Dim outline As New List(Of BridgeConeDesignPoint)()
    For Each row In grid
      AddDistinctPoint(outline, row(0))
    Next
    For rowIndex = grid.Count - 1 To 0 Step -1
      Dim row = grid(rowIndex)
      AddDistinctPoint(outline, row(row.Count - 1))
    Next
    CloseLine(outline)
    ' Requires at least four points including the closing one, three exactly distinct XY keys, and
    ' an absolute shoelace area above Tolerance. Otherwise the grid collapses to a line or point
    ' in plan.
    If outline.Count < 4 OrElse outline.Take(outline.Count - 1).Select(Function(pointValue) PointKey(pointValue)).Distinct(StringComparer.Ordinal).Count() < 3 OrElse Math.Abs(SignedArea(outline)) <= Tolerance Then
      Throw New InvalidOperationException("Контур плана конуса должен быть замкнутым и иметь ненулевую площадь.")
    End If
    Return outline
  End Function

  ''' <summary>
  ''' Null or empty entries are skipped silently. Any other line must keep two distinct points after
  ''' cleaning, and is appended even if an identical line is already present.
  ''' </summary>
  Private Shared Sub AddMandatoryLines(target As List(Of List(Of BridgeConeDesignPoint)), lines As IEnumerable(Of List(Of BridgeConeDesignPoint)))
    If lines Is Nothing Then Return
    For Each line In lines
      If line IsNot Nothing AndAlso line.Count <> 0 Then
        Dim cleaned = ValidatedLine(line, close:=False)
        If cleaned.Count < 2 Then Throw New InvalidOperationException("Обязательная линия плана конуса содержит менее двух разных точек.")
        target.Add(cleaned)
      End If
    Next
  End Sub

  Private Shared Sub AddMandatoryLine(target As List(Of List(Of BridgeConeDesignPoint)), source As IEnumerable(Of BridgeConeDesignPoint))
    If source Is Nothing Then Return
    Dim cleaned = ValidatedLine(source, close:=False)
    ' An empty source adds nothing, but a line whose points all collapse into a single point
    ' throws.
    If cleaned.Count = 0 Then Return
    If cleaned.Count < 2 Then Throw New InvalidOperationException("Обязательная линия плана конуса содержит менее двух разных точек.")
    AddUniqueLine(target, cleaned)
  End Sub

  ''' <summary>
  ''' Turns an optional top grid into one plan line. A single row is used as an open polyline.
  ''' Several rows give a closed perimeter traced like BuildOutline.
  ''' </summary>
  Private Shared Sub AddTopGridPerimeter(target As List(Of List(Of BridgeConeDesignPoint)), grid As List(Of List(Of BridgeConeDesignPoint)))
    If grid Is Nothing OrElse grid.Count = 0 Then Return
    If grid.Count = 1 Then
      Dim greasedField = ValidatedLine(grid(0), close:=False)
      If greasedField.Count >= 2 Then AddUniqueLine(target, greasedField)
      Return
    End If
    ' Unlike the main grid, each row here is cleaned by ValidatedLine, and a row with fewer than
    ' two distinct points throws.
    Dim validated = ValidateOptionalGrid(grid, "Периметр верхней поверхности конуса")
    Dim outline As New List(Of BridgeConeDesignPoint)()
    For Each row In validated
      AddDistinctPoint(outline, row(0))
    Next
    For line = validated.Count - 1 To 0 Step -1
      Dim row = validated(line)
      AddDistinctPoint(outline, row(row.Count - 1))
    Next
    CloseLine(outline)
    ' A perimeter with non-zero area is added and the method returns. A perimeter that collapsed
    ' to zero area is still added below as a line when it has at least two points.
    If outline.Count >= 4 AndAlso Math.Abs(SignedArea(outline)) > Tolerance Then AddUniqueLine(target, outline) : Return
    If outline.Count >= 2 Then AddUniqueLine(target, outline)
  End Sub

  Private Shared Function ValidateOptionalGrid(source As List(Of List(Of BridgeConeDesignPoint)), caption As String) As List(Of List(Of BridgeConeDesignPoint))
    Dim grid As New List(Of List(Of BridgeConeDesignPoint))()
    For Each row In source
      If row Is Nothing Then Throw New InvalidOperationException($"{caption} содержит пустой ряд.")
      Dim cleaned = ValidatedLine(row, close:=False)
      If cleaned.Count < 2 Then Throw New InvalidOperationException($"{caption} содержит недопустимый ряд.")
      grid.Add(cleaned)
    Next
    Return grid
  End Function

  ''' <summary>
  ''' Adds stair footprints in plan. Flights and landings become rectangles along the normalised
  ''' stair direction, and each component solid becomes the convex hull of its projected vertices.
  ''' Null stairs, flights, landings, components and solids are skipped.
  ''' </summary>
  Private Shared Sub AddStairDetails(target As List(Of List(Of BridgeConeDesignPoint)), stairs As IEnumerable(Of BridgeConeStairGeometryResult))
    If stairs Is Nothing Then Return
    For Each stair In stairs
      If stair Is Nothing Then Continue For
      RequireFinite(stair.Anchor, "Точка привязки лестницы")
      If Not IsFinite(stair.DirectionX) OrElse Not IsFinite(stair.DirectionY) OrElse Not IsFinite(stair.Width) OrElse stair.Width <= 0.0 Then Throw New InvalidOperationException("Параметры планового контура лестницы недопустимы.")
      ' The direction is normalised so that StartDistance and EndDistance are measured in plan
      ' units along the stair axis.
      Dim directionLength = Math.Sqrt(stair.DirectionX * stair.DirectionX + stair.DirectionY * stair.DirectionY)
      If directionLength <= Tolerance Then Throw New InvalidOperationException("Направление лестницы не задано.")
      Dim dirX = stair.DirectionX / directionLength
      Dim dirY = stair.DirectionY / directionLength
      For Each flight In stair.Flights
        ' Flights use the stair's overall width, while landings use their own Width.
        If flight IsNot Nothing Then AddUniqueLine(target, StairRectangle(stair, dirX, dirY, flight.StartDistance, flight.EndDistance, stair.Width))
      Next
      For Each landing In stair.Landings
        If landing IsNot Nothing Then AddUniqueLine(target, StairRectangle(stair, dirX, dirY, landing.StartDistance, landing.EndDistance, landing.Width))
      Next
      For Each component In stair.Components
        If component Is Nothing Then Continue For
        For Each solid In component.Solids
          If solid Is Nothing OrElse solid.Vertices Is Nothing Then Continue For
          Dim outerRing = ProjectedOuterRing(solid.Vertices)
          ' Fewer than two hull points means the solid had no vertices or all of them coincide in
          ' plan.
          If outerRing.Count < 2 Then Throw New InvalidOperationException("Тело лестницы не образует планового контура.")
          AddUniqueLine(target, outerRing)
        Next
      Next
    Next
  End Sub

  ''' <summary>
  ''' Returns a closed five-point rectangle centred on the stair axis, with every point at the
  ''' anchor's Z. Start and end may come in either order, but they must differ by more than
  ''' Tolerance. For example, anchor (0,0), direction (1,0), distances 1 to 3 and width 2 give
  ''' (1,-1),(3,-1),(3,1),(1,1),(1,-1).
  ''' </summary>
  Private Shared Function StairRectangle(stair As BridgeConeStairGeometryResult, directionX As Double, directionY As Double, startDistance As Double, endDistance As Double, width As Double) As List(Of BridgeConeDesignPoint)
    If Not IsFinite(startDistance) OrElse Not IsFinite(endDistance) OrElse Math.Abs(endDistance - startDistance) <= Tolerance OrElse Not IsFinite(width) OrElse width <= 0.0 Then Throw New InvalidOperationException("Участок лестницы имеет недопустимую длину.")
    ' Rotating the unit direction by 90 degrees and scaling it by half the width gives the offset
    ' from the axis to each long side.
    Dim normalX = -directionY * width * 0.5
    Dim normalY = directionX * width * 0.5
    Dim ax = stair.Anchor.X + directionX * startDistance, ay = stair.Anchor.Y + directionY * startDistance
    Dim bx = stair.Anchor.X + directionX * endDistance, by = stair.Anchor.Y + directionY * endDistance
    Return New List(Of BridgeConeDesignPoint)() From {New BridgeConeDesignPoint(ax - normalX, ay - normalY, stair.Anchor.Z), New BridgeConeDesignPoint(bx - normalX, by - normalY, stair.Anchor.Z), New BridgeConeDesignPoint(bx + normalX, by + normalY, stair.Anchor.Z), New BridgeConeDesignPoint(ax + normalX, ay + normalY, stair.Anchor.Z), New BridgeConeDesignPoint(ax - normalX, ay - normalY, stair.Anchor.Z)}
  End Function

  ''' <summary>
  ''' Computes a monotone-chain convex hull of the vertices projected onto XY. Duplicates within
  ''' Tolerance are removed against all kept points, not just the last one. Two distinct points are
  ''' returned as an open segment; three or more give a closed counter-clockwise ring.
  ''' </summary>
  Private Shared Function ProjectedOuterRing(vertices As IEnumerable(Of BridgeConeDesignPoint)) As List(Of BridgeConeDesignPoint)
    Dim points As New List(Of BridgeConeDesignPoint)()
    For Each valueItem In vertices
      RequireFinite(valueItem, "Тело лестницы")
      If Not points.Any(Function(existing) SamePoint(existing, valueItem)) Then points.Add(valueItem)
    Next
    If points.Count < 2 Then
      Return points
    End If
    ' The hull scan needs the points sorted by X, with ties broken by Y.
    points.Sort(Function(first, second) If(first.X.CompareTo(second.X) <> 0, first.X.CompareTo(second.X), first.Y.CompareTo(second.Y)))
    If points.Count = 2 Then Return points
    Dim lower As New List(Of BridgeConeDesignPoint)()
    For Each pointValue In points
      ' A cross product at or below Tolerance means a right turn or collinear points, so the
      ' middle point is dropped. This keeps only left turns and leaves no collinear vertices.
      While lower.Count >= 2 AndAlso Cross(lower(lower.Count - 2), lower(lower.Count - 1), pointValue) <= Tolerance
        lower.RemoveAt(lower.Count - 1)
      End While
      lower.Add(pointValue)
    Next
    Dim upper As New List(Of BridgeConeDesignPoint)()
    For line = points.Count - 1 To 0 Step -1
      Dim pointValue = points(line)
      While upper.Count >= 2 AndAlso Cross(upper(upper.Count - 2), upper(upper.Count - 1), pointValue) <= Tolerance
        upper.RemoveAt(upper.Count - 1)
      End While
      upper.Add(pointValue)
    Next
    ' The last point of each chain is the first point of the other, so it is removed before
    ' joining to avoid a repeated vertex.
    lower.RemoveAt(lower.Count - 1)
    upper.RemoveAt(upper.Count - 1)
    lower.AddRange(upper)
    CloseLine(lower)
    Return lower
  End Function

  ''' <summary>
  ''' Tries steps of 2, 4, 8 and so on until EstimateDecorationPointCount fits the budget. Positive
  ''' infinity means no step fits or no budget remains, and BuildDecoration then returns no lines.
  ''' </summary>
  Private Shared Function ResolveDecorativeStep(grid As IList(Of List(Of BridgeConeDesignPoint)), availablePoints As Long) As Double
    If availablePoints <= 0 Then Return Double.PositiveInfinity
    Dim candidate = 2.0
    Do
      If EstimateDecorationPointCount(grid, candidate, candidate) <= availablePoints Then Return candidate
      candidate *= 2.0
    Loop While Not Double.IsInfinity(candidate)
    Return Double.PositiveInfinity
  End Function

  ''' <summary>
  ''' Longitudinal lines are rows interpolated between grid rows at fixed guide distances.
  ''' Transverse lines join points lying at the same arc length along each row.
  ''' </summary>
  Private Shared Function BuildDecoration(grid As IList(Of List(Of BridgeConeDesignPoint)), longitudinalStep As Double, transverseStep As Double, longitudinalLines As List(Of List(Of BridgeConeDesignPoint)), transverseLines As List(Of List(Of BridgeConeDesignPoint))) As List(Of List(Of BridgeConeDesignPoint))
    Dim detail As New List(Of List(Of BridgeConeDesignPoint))()
    If Double.IsInfinity(longitudinalStep) OrElse Double.IsInfinity(transverseStep) Then Return detail
    Dim guide = BuildGuide(grid)
    Dim totalLength = guide(guide.Length - 1)
    Dim longitudinal = longitudinalStep
    ' Stations start one step in and stop short of the total, so the end rows, which the outline
    ' already shows, are not repeated. With a total of 10 and step 2, the stations are 2, 4, 6 and
    ' 8.
    While longitudinal < totalLength - Tolerance
      Dim segment = GuideSegment(guide, longitudinal)
      Dim segmentLength = guide(segment + 1) - guide(segment)
      If segmentLength > Tolerance Then
        Dim fraction = (longitudinal - guide(segment)) / segmentLength
        ' The fraction places the station between the two bracketing rows. For example, a station
        ' of 5 in a segment from 4 to 8 gives 0.25.
        Dim row = InterpolateRowsNormalized(grid(segment), grid(segment + 1), fraction)
        If row.Count >= 2 Then longitudinalLines.Add(row) : detail.Add(row)
      End If
      longitudinal += longitudinalStep
    End While
    Dim transverse = transverseStep
    Dim maxRowLength = grid.Max(Function(row) RowLength(row))
    ' A row shorter than the transverse distance has no point there and splits the line into
    ' separate fragments. Only fragments with at least two points are kept.
    While transverse < maxRowLength - Tolerance
      Dim greasedField = New List(Of BridgeConeDesignPoint)()
      For Each row In grid
        Dim pointValue As BridgeConeDesignPoint = Nothing
        If TryPointAtDistance(row, transverse, pointValue) Then
          AddDistinctPoint(greasedField, pointValue)
        Else
          FlushFragment(detail, transverseLines, greasedField)
          greasedField = New List(Of BridgeConeDesignPoint)()
        End If
      Next
      FlushFragment(detail, transverseLines, greasedField)
      transverse += transverseStep
    End While
    Return detail
  End Function

  ''' <summary>
  ''' Estimates the points BuildDecoration would add. An interpolated row has at most as many points
  ''' as its two source rows combined, and each transverse distance contributes at most one point
  ''' per row. For three five-point rows, a guide of 10, a longest row of 7 and step 2, the estimate
  ''' is 4*10 + 3*3 = 49.
  ''' </summary>
  Private Shared Function EstimateDecorationPointCount(grid As IList(Of List(Of BridgeConeDesignPoint)), longitudinalStep As Double, transverseStep As Double) As Long
    Dim guide = BuildGuide(grid)
    Dim maxRowLength = grid.Max(Function(row) RowLength(row))
    Dim longitudinalRowCapacity = 2
    For line = 1 To grid.Count - 1
      longitudinalRowCapacity = Math.Max(longitudinalRowCapacity, grid(line - 1).Count + grid(line).Count)
    Next
    ' Saturating arithmetic keeps very small steps from overflowing Long; they yield
    ' Long.MaxValue, which always exceeds the budget.
    Return SaturatingAdd(
      SaturatingMultiply(InteriorStationCount(guide(guide.Length - 1), longitudinalStep), longitudinalRowCapacity),
      SaturatingMultiply(InteriorStationCount(maxRowLength, transverseStep), grid.Count))
  End Function

  ''' <summary>
  ''' Assigns each row a cumulative distance. Each step is the larger of the gap between the rows'
  ''' first points and the gap between their last points. For first-point gaps of 3 and last-point
  ''' gaps of 4, the guide grows by 4.
  ''' </summary>
  Private Shared Function BuildGuide(grid As IList(Of List(Of BridgeConeDesignPoint))) As Double()
    Dim guide(grid.Count - 1) As Double
    For line = 1 To grid.Count - 1
      Dim top = Distance2D(grid(line - 1)(0), grid(line)(0))
      Dim left = grid(line - 1)(grid(line - 1).Count - 1)
      Dim right = grid(line)(grid(line).Count - 1)
      Dim bottom = Distance2D(left, right)
      guide(line) = guide(line - 1) + Math.Max(top, bottom)
    Next
    ' A total at or below Tolerance means every row starts and ends at the same plan points, which
    ' leaves no span to place longitudinal lines on.
    If guide(guide.Length - 1) <= Tolerance Then Throw New InvalidOperationException("Сетка плана конуса не образует протяжённой границы.")
    Return guide
  End Function

  ''' <summary>
  ''' Samples both rows at the union of their normalised stations, then blends X, Y and Z by the
  ''' fraction. Stations {0,0.25,1} and {0,0.5,1} give the samples {0,0.25,0.5,1}.
  ''' </summary>
  Private Shared Function InterpolateRowsNormalized(first As IList(Of BridgeConeDesignPoint), second As IList(Of BridgeConeDesignPoint), fraction As Double) As List(Of BridgeConeDesignPoint)
    Dim firstStations = NormalizedStations(first)
    Dim secondStations = NormalizedStations(second)
    Dim stations As New SortedSet(Of Double)(firstStations.Concat(secondStations))
    Dim row As New List(Of BridgeConeDesignPoint)()
    For Each station In stations
      Dim firstPoint = PointAtNormalizedStation(first, firstStations, station)
      Dim secondPoint = PointAtNormalizedStation(second, secondStations, station)
      AddDistinctPoint(row, New BridgeConeDesignPoint(firstPoint.X + (secondPoint.X - firstPoint.X) * fraction, firstPoint.Y + (secondPoint.Y - firstPoint.Y) * fraction, firstPoint.Z + (secondPoint.Z - firstPoint.Z) * fraction))
    Next
    Return row
  End Function

  ''' <summary>
  ''' Cumulative planar length divided by the total. Segments of 1 and 3 give stations 0, 0.25 and
  ''' 1.
  ''' </summary>
  Private Shared Function NormalizedStations(row As IList(Of BridgeConeDesignPoint)) As Double()
    Dim length = RowLength(row)
    If length <= Tolerance Then Throw New InvalidOperationException("Ряд сетки плана конуса имеет нулевую длину.")
    Dim stations(row.Count - 1) As Double
    For i = 1 To row.Count - 1
      stations(i) = stations(i - 1) + Distance2D(row(i - 1), row(i))
    Next
    For i = 1 To stations.Length - 1
      stations(i) /= length
    Next
    ' The last station is forced to exactly 1.0 so that rounding cannot leave the row end slightly
    ' below the union's maximum.
    stations(stations.Length - 1) = 1.0
    Return stations
  End Function

  Private Shared Function PointAtNormalizedStation(row As IList(Of BridgeConeDesignPoint), stations() As Double, station As Double) As BridgeConeDesignPoint
    If station <= 0.0 Then Return row(0)
    If station >= 1.0 Then Return row(row.Count - 1)
    For index = 1 To stations.Length - 1
      ' The first station at or past the query, within Tolerance, brackets it. Zero-length spans
      ' are passed over, and the search continues to the next index.
      If stations(index) + Tolerance >= station Then
        Dim span = stations(index) - stations(index - 1)
        If span > Tolerance Then
          Dim fraction = (station - stations(index - 1)) / span
          Return Interpolate(row(index - 1), row(index), fraction)
        End If
      End If
    Next
    Return row(row.Count - 1)
  End Function

  ''' <summary>
  ''' Walks the segments, accumulating planar length, and interpolates inside the segment that
  ''' contains the distance. It returns False when the distance lies beyond the row's end by more
  ''' than Tolerance.
  ''' </summary>
  Private Shared Function TryPointAtDistance(row As IList(Of BridgeConeDesignPoint), station As Double, ByRef result As BridgeConeDesignPoint) As Boolean
    Dim length As Double
    For i = 1 To row.Count - 1
      Dim segment = Distance2D(row(i - 1), row(i))
      If station <= length + segment + Tolerance Then
        If segment <= Tolerance Then Continue For
        ' The fraction is clamped to 0..1 because the Tolerance slack can put the station just
        ' past the segment end.
        Dim fraction = Math.Max(0.0, Math.Min(1.0, (station - length) / segment))
        result = Interpolate(row(i - 1), row(i), fraction)
        Return True
      End If
      length += segment
    Next
    Return False
  End Function

  Private Shared Function Interpolate(first As BridgeConeDesignPoint, second As BridgeConeDesignPoint, fraction As Double) As BridgeConeDesignPoint
    Return New BridgeConeDesignPoint(
             first.X + (second.X - first.X) * fraction,
             first.Y + (second.Y - first.Y) * fraction,
             first.Z + (second.Z - first.Z) * fraction)
  End Function

  Private Shared Sub FlushFragment(target As List(Of List(Of BridgeConeDesignPoint)), family As List(Of List(Of BridgeConeDesignPoint)), fragment As List(Of BridgeConeDesignPoint))
    If fragment Is Nothing OrElse fragment.Count < 2 Then Return
    ' The same fragment object goes into both the transverse family and the detail list.
    family.Add(fragment)
    target.Add(fragment)
  End Sub

  ''' <summary>
  ''' Rejects null sources and non-finite points, and collapses consecutive near-duplicates. It does
  ''' not enforce a minimum count; callers check that themselves.
  ''' </summary>
  Private Shared Function ValidatedLine(source As IEnumerable(Of BridgeConeDesignPoint), close As Boolean) As List(Of BridgeConeDesignPoint)
    If source Is Nothing Then Throw New InvalidOperationException("Линия плана конуса отсутствует.")
    Dim result As New List(Of BridgeConeDesignPoint)()
    For Each pointValue In source
      RequireFinite(pointValue, "Линия плана конуса")
      AddDistinctPoint(result, pointValue)
    Next
    If close Then CloseLine(result)
    Return result
  End Function

  Private Shared Sub AddUniqueLine(target As List(Of List(Of BridgeConeDesignPoint)), line As List(Of BridgeConeDesignPoint))
    If line Is Nothing OrElse line.Count < 2 Then Return
    Dim key = CanonicalFootprintKey(line)
    ' Lines are duplicates when they have the same set of exact XY coordinates. Order, direction,
    ' the closing point and Z are ignored, so a reversed or reclosed ring is not added twice.
    If target.Any(Function(existing) String.Equals(CanonicalFootprintKey(existing), key, StringComparison.Ordinal)) Then Return
    target.Add(line)
  End Sub

  Private Shared Function CanonicalFootprintKey(line As IEnumerable(Of BridgeConeDesignPoint)) As String
    Return String.Join("|", line.Select(Function(pointValue) PointKey(pointValue)).Distinct(StringComparer.Ordinal).OrderBy(Function(value) value, StringComparer.Ordinal))
  End Function

  ''' <summary>
  ''' The round-trip "R" format with the invariant culture makes the key exact and independent of
  ''' locale. Z is not part of the key.
  ''' </summary>
  Private Shared Function PointKey(pointValue As BridgeConeDesignPoint) As String
    Return pointValue.X.ToString("R", System.Globalization.CultureInfo.InvariantCulture) & "," &
           pointValue.Y.ToString("R", System.Globalization.CultureInfo.InvariantCulture)
  End Function

  ''' <summary>
  ''' Compares only with the last kept point, so non-adjacent repeats such as a ring's start are
  ''' preserved.
  ''' </summary>
  Private Shared Sub AddDistinctPoint(target As List(Of BridgeConeDesignPoint), pointValue As BridgeConeDesignPoint)
    If target.Count = 0 OrElse Not SamePoint(target(target.Count - 1), pointValue) Then target.Add(pointValue)
  End Sub

  ''' <summary>
  ''' Appends the first point unless the last one already matches it within Tolerance. An empty list
  ''' is left unchanged.
  ''' </summary>
  Private Shared Sub CloseLine(target As List(Of BridgeConeDesignPoint))
    If target.Count > 0 AndAlso Not SamePoint(target(0), target(target.Count - 1)) Then target.Add(target(0))
  End Sub

  Private Shared Function DetailPointCount(lines As IEnumerable(Of List(Of BridgeConeDesignPoint))) As Long
    Return If(lines Is Nothing, 0L, lines.Sum(Function(line) If(line Is Nothing, 0L, CLng(line.Count))))
  End Function

  ''' <summary>
  ''' Counts multiples of the step that fall strictly inside the length, minus Tolerance. Lengths
  ''' that are non-finite or no longer than one step give 0, and so does an infinite step.
  ''' </summary>
  Private Shared Function InteriorStationCount(length As Double, stepValue As Double) As Long
    If Not IsFinite(length) OrElse length <= stepValue + Tolerance Then Return 0
    Dim result = Math.Floor((length - Tolerance) / stepValue)
    If result >= Long.MaxValue Then Return Long.MaxValue
    Return CLng(result)
  End Function

  Private Shared Function SaturatingMultiply(first As Long, second As Long) As Long
    If first <= 0 OrElse second <= 0 Then Return 0
    If first > Long.MaxValue \ second Then Return Long.MaxValue
    Return first * second
  End Function

  Private Shared Function SaturatingAdd(first As Long, second As Long) As Long
    ' Clamps at Long.MaxValue instead of overflowing. The inputs here are never negative.
    If first >= Long.MaxValue - second Then Return Long.MaxValue
    Return first + second
  End Function

  ''' <summary>
  ''' Returns the first segment whose end is at or past the station, within Tolerance. Stations
  ''' beyond the guide fall back to the last segment.
  ''' </summary>
  Private Shared Function GuideSegment(guide() As Double, station As Double) As Integer
    For i = 0 To guide.Length - 2
      If station <= guide(i + 1) + Tolerance Then Return i
    Next
    Return guide.Length - 2
  End Function

  ''' <summary>
  ''' Planar polyline length, accumulated in the function's implicit return variable. Z does not
  ''' contribute.
  ''' </summary>
  Private Shared Function RowLength(row As IList(Of BridgeConeDesignPoint)) As Double
    For i = 1 To row.Count - 1
      RowLength += Distance2D(row(i - 1), row(i))
    Next
  End Function

  Private Shared Function Distance2D(first As BridgeConeDesignPoint, second As BridgeConeDesignPoint) As Double
    Dim dx = second.X - first.X
    Dim dy = second.Y - first.Y
    Return Math.Sqrt(dx * dx + dy * dy)
  End Function

  ''' <summary>
  ''' Shoelace sum over consecutive pairs, which gives the true area only for a closed list. A
  ''' counter-clockwise ring is positive, for example the unit square (0,0),(1,0),(1,1),(0,1),(0,0)
  ''' gives 1.
  ''' </summary>
  Private Shared Function SignedArea(points As IList(Of BridgeConeDesignPoint)) As Double
    For i = 1 To points.Count - 1
      SignedArea += points(i - 1).X * points(i).Y - points(i).X * points(i - 1).Y
    Next
    Return SignedArea * 0.5
  End Function

  ''' <summary>
  ''' Z component of (second-first) × (third-first). It is positive when third lies left of the
  ''' direction from first to second.
  ''' </summary>
  Private Shared Function Cross(first As BridgeConeDesignPoint, second As BridgeConeDesignPoint, third As BridgeConeDesignPoint) As Double
    Return (second.X - first.X) * (third.Y - first.Y) - (second.Y - first.Y) * (third.X - first.X)
  End Function

  ''' <summary>
  ''' Both X and Y must match within Tolerance; Z is ignored, so points stacked vertically count as
  ''' the same.
  ''' </summary>
  Private Shared Function SamePoint(first As BridgeConeDesignPoint, second As BridgeConeDesignPoint) As Boolean
    Return Math.Abs(first.X - second.X) <= Tolerance AndAlso Math.Abs(first.Y - second.Y) <= Tolerance
  End Function

  Private Shared Sub RequireFinite(pointValue As BridgeConeDesignPoint, caption As String)
    If Not IsFinite(pointValue.X) OrElse Not IsFinite(pointValue.Y) OrElse Not IsFinite(pointValue.Z) Then Throw New InvalidOperationException($"{caption} содержит недопустимые координаты.")
  End Sub

  ''' <summary>
  ''' Throws InvalidDataException rather than InvalidOperationException, so callers can tell bad
  ''' spacing parameters apart from bad geometry.
  ''' </summary>
  Private Shared Sub ValidateJointSpacing(value As Double, caption As String)
    If Not IsFinite(value) OrElse value <= 0.0 Then Throw New IO.InvalidDataException($"{caption} должен быть конечным положительным числом.")
  End Sub

  Private Shared Function IsFinite(value As Double) As Boolean
    Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
  End Function
End Class
