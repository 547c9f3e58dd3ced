' Builds bridge superstructure geometry that depends on support axes, mainly the leveling-layer
' surfaces and the clipping of support surfaces to zones.
' StageSuperstructureEntitiesWithSupportAxes checks and normalizes caller data and hands it to
' CreateSuperstructureEntities, which collects entities in a DeckBuildData. Leveling surfaces come
' from CreateLevelingTopTriangles. With fewer than two support axes it triangulates a station
' range. Otherwise it triangulates the whole region and clips it by a four-point contour built
' from the outermost axes, which are shifted, oriented and extended past the surface.
' MergeLongitudinalStations snaps stations to exact boundary values so range limits match
' calculated stations.
Imports Topomatic.Cad.Foundation
Imports Topomatic.Alg
Imports Topomatic.Dwg.Entities

Partial Public NotInheritable Class BridgeDeckBuilder

  ''' <summary>
  ''' Entry point for staged building. It checks the inputs, converts the beam top faces into
  ''' triangles, copies each support axis pair into a new two-point array and returns the plan
  ''' entities followed by the layer entities as plain DwgEntity objects.
  ''' </summary>
  Friend Shared Function StageSuperstructureEntitiesWithSupportAxes(alignment As Alignment, deck As BridgeDeckParameters, parameters As BridgeSuperstructureParameters, stations As IEnumerable(Of Double), axisElevations As IDictionary(Of Double, Double), beamTopFaces As IEnumerable(Of Vector3D()), supportAxes As IEnumerable(Of Vector3D()), Optional transverseOffset As Double = 0.0R) As List(Of DwgEntity)
    If supportAxes Is Nothing Then Throw New ArgumentNullException("supportAxes")
    If alignment Is Nothing Then Throw New ArgumentNullException("alignment")
    If stations Is Nothing Then Throw New ArgumentNullException("stations")
    If axisElevations Is Nothing Then Throw New ArgumentNullException("axisElevations")
    BridgeSuperstructureGeometry.Validate(deck, parameters)
    ' Duplicate stations collapse and the list is sorted ascending. Elevations are looked up by
    ' exact Double key, so a station such as 12.5 needs the key 12.5 exactly, not 12.5000001.
    Dim modelStations As List(Of Double) = stations.Distinct().OrderBy(Function(value) value).ToList()
    Dim surfaceElevations As New Dictionary(Of Double, Double)()
    For Each station As Double In modelStations
      Dim elevation As Double
      If Not axisElevations.TryGetValue(station, elevation) Then Throw New ArgumentException("Для расчетного пикета не задана отметка оси.", "axisElevations")
      surfaceElevations.Add(station, elevation)
    Next

    Dim beamTopTriangles As New List(Of BeamTopTriangle)()
    ' A null beamTopFaces yields an empty triangle list rather than an error, while any face
    ' present must have exactly three points.
    If beamTopFaces IsNot Nothing Then
      For Each face As Vector3D() In beamTopFaces
        If face Is Nothing OrElse face.Length <> 3 Then Throw New ArgumentException("Грань верха балки должна содержать три точки.", "beamTopFaces")
        beamTopTriangles.Add(New BeamTopTriangle(face(0), face(1), face(2)))
      Next
    End If

    ' ToList runs the lambda at once, so a malformed axis throws here before any geometry is
    ' built.
    Dim persistedSupportAxes As List(Of Vector3D()) = supportAxes.Select(Function(axis)
                                                                           If axis Is Nothing OrElse axis.Length <> 2 Then Throw New ArgumentException("Ось опоры должна содержать две точки.", "supportAxes")
                                                                           Return New Vector3D() {axis(0), axis(1)}
                                                                         End Function).ToList()
    Dim data As New DeckBuildData("staged-superstructure")
    CreateSuperstructureEntities(data, alignment, deck, parameters, modelStations, surfaceElevations, beamTopTriangles, beamTopTriangles, transverseOffset, persistedSupportAxes)
    Return data.PlanEntities.Concat(data.LayerEntities).Select(Function(item) item.Entity).ToList()
  End Function

  ''' <summary>
  ''' Resolves a cross-section at each station, either structural or regular, and shifts every
  ''' point's offset by transverseOffset before converting it to world coordinates.
  ''' CreateGridTriangles then joins consecutive section rows. Every station must be a key of
  ''' stationElevations, or the indexer throws.
  ''' </summary>
  Private Shared Function CreateRegionTopTriangles(alignment As Alignment, deck As BridgeDeckParameters, region As BridgeDeckRegionParameters, stations As IEnumerable(Of Double), stationElevations As Dictionary(Of Double, Double), transverseOffset As Double, Optional structuralSection As Boolean = False) As List(Of BeamTopTriangle)
    Dim sectionStations As New List(Of List(Of Vector3D))()
    For Each station As Double In stations
      Dim stationElevation As Double = stationElevations(station)
      Dim section As List(Of BridgeDeckRegionSectionPoint) = If(structuralSection, BridgeSuperstructureGeometry.ResolveStructuralRegionSection(deck, region, station, stationElevation), BridgeSuperstructureGeometry.ResolveRegionSection(deck, region, station, stationElevation))
      sectionStations.Add(section.Select(Function(point) ToWorldPoint(alignment, station, point.Offset + transverseOffset, point.Elevation)).ToList())
    Next

    Return CreateGridTriangles(sectionStations)
  End Function

  ''' <summary>
  ''' Keeps the stations within [startStation, endStation] and passes both bounds as anchors, so a
  ''' station just inside a bound snaps onto it. Example: stations {10, 20, 29.9995} with range
  ''' 10..30 give 10, 20 and 30. The check throws when the first or last result is not exactly a
  ''' bound, for example when no station lies near 30.
  ''' </summary>
  Private Shared Function StationsInRange(stations As IEnumerable(Of Double), startStation As Double, endStation As Double) As List(Of Double)
    Dim result As List(Of Double) = MergeLongitudinalStations(stations.Where(Function(value) value >= startStation AndAlso value <= endStation), {startStation, endStation})
    If result.Count = 0 OrElse result.First() <> startStation OrElse result.Last() <> endStation Then Throw New InvalidOperationException("Расчетные пикеты не содержат точные продольные границы зоны слоев.")
    Return result
  End Function

  Private Shared Function MergeLongitudinalStations(values As IEnumerable(Of Double), anchors As IEnumerable(Of Double)) As List(Of Double)
    ' Anchors are filtered to finite values, deduplicated and sorted. A null anchors or values
    ' argument acts as an empty sequence.
    Dim anchorValues As List(Of Double) = If(anchors, Enumerable.Empty(Of Double)()).Where(AddressOf IsFinite).Distinct().OrderBy(Function(value) value).ToList()
    Dim normalizedValues As New List(Of Double)()
    For Each value As Double In If(values, Enumerable.Empty(Of Double)())
      ' NaN and infinite stations are dropped silently.
      If Not IsFinite(value) Then Continue For
      Dim normalized As Double = value
      Dim bestDistance As Double = Double.PositiveInfinity
      For Each anchor As Double In anchorValues
        Dim distance As Double = Math.Abs(value - anchor)
        ' Each value snaps to the nearest anchor within 0.001000001. Strict less-than means that,
        ' on a tie, the first anchor in ascending order wins.
        If distance <= 0.001000001 AndAlso distance < bestDistance Then
          normalized = anchor
          bestDistance = distance
        End If
      Next

      normalizedValues.Add(normalized)
    Next

    ' After sorting, each value is compared only with the last kept value. Exact repeats are
    ' dropped. Within tolerance, two anchors are both kept, an anchor replaces a preceding
    ' non-anchor, and any other value is dropped. Example: 0, 0.0008, 0.0016 (no anchors) keeps 0
    ' and 0.0016, because 0.0016 is measured against 0.
    normalizedValues.Sort()
    Dim result As New List(Of Double)()
    For Each value As Double In normalizedValues
      If result.Count = 0 Then
        result.Add(value)
        Continue For
      End If

      Dim previous As Double = result(result.Count - 1)
      If value = previous Then Continue For
      If value - previous <= 0.001000001 Then
        Dim previousIsAnchor As Boolean = anchorValues.Contains(previous)
        Dim valueIsAnchor As Boolean = anchorValues.Contains(value)
        If previousIsAnchor AndAlso valueIsAnchor Then
          result.Add(value)
        ElseIf valueIsAnchor Then
          result(result.Count - 1) = value
        End If
      Else
        result.Add(value)
      End If
    Next

    Return result
  End Function

  ''' <summary>
  ''' Positive startOffset and endOffset widen the layer, since startOffset is subtracted from the
  ''' start and endOffset is added to the end.
  ''' </summary>
  Private Shared Function CreateLevelingTopTriangles(alignment As Alignment, deck As BridgeDeckParameters, region As BridgeDeckRegionParameters, stations As IEnumerable(Of Double), stationElevations As Dictionary(Of Double, Double), transverseOffset As Double, supportAxes As IEnumerable(Of Vector3D()), zoneStartStation As Double, zoneEndStation As Double, startOffset As Double, endOffset As Double, structuralSection As Boolean) As List(Of BeamTopTriangle)
    Dim axes As List(Of Vector3D()) = If(supportAxes, Enumerable.Empty(Of Vector3D())()).ToList()
    ' With fewer than two axes there is no skewed strip, so the layer is a plain station range.
    ' StationsInRange throws if the stations do not reach both ends.
    If axes.Count < 2 Then
      Dim startStation As Double = zoneStartStation - startOffset
      Dim endStation As Double = zoneEndStation + endOffset
      If endStation - startStation <= GeometryTolerance Then Throw New InvalidOperationException("Продольные границы выравнивающего слоя заданы в обратном порядке.")
      Return CreateRegionTopTriangles(alignment, deck, region, StationsInRange(stations, startStation, endStation), stationElevations, transverseOffset, structuralSection)
    End If

    ' The full-length surface is built first so the strip contour can be extended past all of it
    ' before clipping.
    Dim supportSurface As List(Of BeamTopTriangle) = CreateRegionTopTriangles(alignment, deck, region, stations, stationElevations, transverseOffset, structuralSection)
    Dim boundary As List(Of BridgeDeckPlanPoint) = CreateSupportAxisStripContour(alignment, axes, transverseOffset, startOffset, endOffset, supportSurface)
    Return ClipDeckTriangles(supportSurface, boundary)
  End Function

  Private Shared Function CreateSupportAxisStripContour(alignment As Alignment, supportAxes As IEnumerable(Of Vector3D()), transverseOffset As Double, startOffset As Double, endOffset As Double, zoneSurface As IEnumerable(Of BeamTopTriangle)) As List(Of BridgeDeckPlanPoint)
    ' Axes come back sorted by station, so First and Last are the outermost supports.
    Dim axisStations As List(Of SupportAxisStation) = ResolveSupportAxisStations(alignment, supportAxes, transverseOffset)
    If axisStations.Count < 2 Then Throw New InvalidOperationException("Не удалось определить крайние оси опор для выравнивающего слоя.")

    Dim startStation As Double = axisStations.First().Station - startOffset
    Dim endStation As Double = axisStations.Last().Station + endOffset
    If endStation - startStation <= GeometryTolerance Then Throw New InvalidOperationException("Продольные границы выравнивающего слоя заданы в обратном порядке.")

    ' Each outermost axis is moved so its pivot lands on the alignment at the shifted boundary
    ' station and at transverseOffset.
    Dim first As DwgLine = TranslateSupportAxis(alignment, axisStations.First(), startStation, transverseOffset)
    Dim last As DwgLine = TranslateSupportAxis(alignment, axisStations.Last(), endStation, transverseOffset)
    ' Ordering the endpoints by lateral offset makes both lines run in the same side-to-side
    ' direction. Otherwise the four-point contour below could cross itself.
    Dim firstEndpoints As Vector3D() = OrderSupportAxisEndpoints(alignment, first)
    Dim lastEndpoints As Vector3D() = OrderSupportAxisEndpoints(alignment, last)
    first = New DwgLine() With {
      .StartPoint = firstEndpoints(0),
      .EndPoint = firstEndpoints(1)
    }
    last = New DwgLine() With {
      .StartPoint = lastEndpoints(0),
      .EndPoint = lastEndpoints(1)
    }
    ' Extension makes the strip's sides longer than the surface is wide, so the clip removes
    ' surface only along the station direction.
    first = ExtendSupportAxis(first, zoneSurface)
    last = ExtendSupportAxis(last, zoneSurface)
    ' Points go start of first, start of last, end of last, end of first, which traces a closed
    ' loop around the strip.
    Return New List(Of BridgeDeckPlanPoint)() From {
      New BridgeDeckPlanPoint(first.StartPoint.X, first.StartPoint.Y),
      New BridgeDeckPlanPoint(last.StartPoint.X, last.StartPoint.Y),
      New BridgeDeckPlanPoint(last.EndPoint.X, last.EndPoint.Y),
      New BridgeDeckPlanPoint(first.EndPoint.X, first.EndPoint.Y)
    }
  End Function

  Private Shared Function ResolveSupportAxisStations(alignment As Alignment, supportAxes As IEnumerable(Of Vector3D()), transverseOffset As Double) As List(Of SupportAxisStation)
    Dim result As New List(Of SupportAxisStation)()
    For Each axis As Vector3D() In If(supportAxes, Enumerable.Empty(Of Vector3D())())
      ' Malformed or near-zero-length axes are skipped rather than rejected. An axis is also
      ' skipped when its midpoint cannot be projected or no pivot is found.
      If axis Is Nothing OrElse axis.Length <> 2 Then Continue For
      Dim line As New DwgLine() With {
        .StartPoint = axis(0),
        .EndPoint = axis(1)
      }
      If line.Length <= GeometryTolerance Then Continue For
      ' The midpoint in plan gives the longitudinal position that BridgeRotationGeometry uses to
      ' find the axis station and pivot.
      Dim axisPoint As New Vector2D((axis(0).X + axis(1).X) / 2.0R, (axis(0).Y + axis(1).Y) / 2.0R)
      Dim longitudinal As Double = 0.0R
      Dim lateral As Double = 0.0R
      If alignment.Plan.CompoundLine.PosToStaOffset(axisPoint, longitudinal, lateral) Then
        Dim station As Double = 0.0R
        Dim pivot As Vector3D
        If BridgeRotationGeometry.TryGetDefiningPivotAtOffset(alignment, line, longitudinal, transverseOffset, station, pivot) Then result.Add(New SupportAxisStation(station, line, pivot))
      End If
    Next

    Return result.OrderBy(Function(item) item.Station).ToList()
  End Function

  Private Shared Function ExtendSupportAxis(axis As DwgLine, zoneSurface As IEnumerable(Of BeamTopTriangle)) As DwgLine
    ' Only X and Y form the direction. The Z values of the original endpoints are carried over
    ' unchanged.
    Dim direction As Vector2D = axis.EndPoint.Pos - axis.StartPoint.Pos
    Dim axisLength As Double = direction.Length
    If axisLength <= GeometryTolerance Then Return axis
    direction = New Vector2D(direction.X / axisLength, direction.Y / axisLength)
    Dim center As New Vector2D((axis.StartPoint.X + axis.EndPoint.X) / 2.0R, (axis.StartPoint.Y + axis.EndPoint.Y) / 2.0R)
    Dim extension As Double = axisLength / 2.0R
    For Each point As Vector3D In zoneSurface.SelectMany(Function(triangle) {triangle.A, triangle.B, triangle.C})
      extension = Math.Max(extension, (point.Pos - center).Length)
    Next

    extension = extension * 2.0R + 1.0R
    Return New DwgLine() With {
      .StartPoint = New Vector3D(center.X - direction.X * extension, center.Y - direction.Y * extension, axis.StartPoint.Z),
      .EndPoint = New Vector3D(center.X + direction.X * extension, center.Y + direction.Y * extension, axis.EndPoint.Z)
    }
  End Function

  Private Shared Function TranslateSupportAxis(alignment As Alignment, source As SupportAxisStation, targetStation As Double, transverseOffset As Double) As DwgLine
    ' Throws if the target station and offset cannot be placed on the plan line. The shift vector
    ' is target point minus pivot.
    Dim target As New Vector2D()
    If Not alignment.Plan.CompoundLine.StaOffsetToPos(targetStation, transverseOffset, target) Then Throw New InvalidOperationException("Не удалось перенести ось опоры на границу выравнивающего слоя.")
    Return BridgeRotationGeometry.CreateTranslatedSupportAxis(source.Axis, New Vector2D(target.X - source.Pivot.X, target.Y - source.Pivot.Y))
  End Function

  Private Shared Function OrderSupportAxisEndpoints(alignment As Alignment, axis As DwgLine) As Vector3D()
    Dim startLongitudinal As Double = 0.0R
    Dim startLateral As Double = 0.0R
    Dim endLongitudinal As Double = 0.0R
    Dim endLateral As Double = 0.0R
    If Not alignment.Plan.CompoundLine.PosToStaOffset(axis.StartPoint.Pos, startLongitudinal, startLateral) OrElse Not alignment.Plan.CompoundLine.PosToStaOffset(axis.EndPoint.Pos, endLongitudinal, endLateral) Then Throw New InvalidOperationException("Не удалось определить направление оси опоры.")
    ' A smaller or equal lateral offset at the start keeps the original order, so equal offsets
    ' leave the line as given.
    If startLateral <= endLateral Then Return New Vector3D() {axis.StartPoint, axis.EndPoint}
    Return New Vector3D() {axis.EndPoint, axis.StartPoint}
  End Function

  Private Shared Function ClipSupportToZoneSurface(support As List(Of BeamTopTriangle), zoneSurface As List(Of BeamTopTriangle), zoneName As String, Optional splitEdgesOnly As Boolean = False) As List(Of BeamTopTriangle)
    ' A missing support surface is an error, but an empty zone surface simply yields no triangles.
    If support Is Nothing OrElse support.Count = 0 Then Throw New InvalidOperationException("Для зоны «" & zoneName & "» отсутствует выбранная опорная поверхность.")
    If zoneSurface Is Nothing OrElse zoneSurface.Count = 0 Then Return New List(Of BeamTopTriangle)()

    Dim holes As List(Of List(Of Vector3D)) = GetBoundaryLoops(zoneSurface)
    ' The zone's triangles must form exactly one boundary loop. That loop becomes the clipping
    ' contour in plan, with Z dropped.
    If holes.Count <> 1 Then Throw New InvalidOperationException("План зоны «" & zoneName & "» должен иметь один замкнутый внешний контур.")
    Dim boundary As List(Of BridgeDeckPlanPoint) = holes(0).Select(Function(point) New BridgeDeckPlanPoint(point.X, point.Y)).ToList()
    Return ClipDeckTriangles(support, boundary, False, splitEdgesOnly)
  End Function
End Class
