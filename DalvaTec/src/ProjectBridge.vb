Imports Newtonsoft.Json
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities
Imports Topomatic.Visualization
Imports Topomatic.Visualization.Runtime
Imports Brep = Topomatic.Cad.Foundation.Brep

''' <summary>
''' The bridge construction engine. PlacementStructureBeams lays the beams of every span and row
''' along their row trajectories between the support axes, keeping the support gaps and the
''' overhangs of the beams, puts them on the project surface and writes their axes, contours,
''' plan outlines and 3D models as tagged records, together with the support axes and the
''' bearing axes. The pier and abutment methods compute the points of the support parts from
''' the support axis, the beams resting on it and the surfaces (Placement…), and draw them as
''' tagged axes, contours and bodies (Drawing…).
''' </summary>
Public Class ProjectBridge

    Private Const Tolerance As Double = 0.000000001
    Private Const DefaultGap As Double = 0.05
    Private Const AxisMargin As Double = 1.5
    Private Const LineExtension As Double = 1000.0
    Private Const RecordLabel As String = "Мосты и путепроводы"
    Private Const StyleCollection As String = "Искусственные сооружения"
    Private Const BeamStyleGroup As String = "Балки мостовых сооружений"
    Private Const SupportStyleGroup As String = "Опоры мостовых сооружений"

    ''' <summary>The arrangement that owns the bridges model (surface lookups).</summary>
    Public Property BridgeModel As Topomatic.Alg.Arrangement
    ''' <summary>The bridges drawing new entities go into.</summary>
    Public Property ActivDocument As Drawing
    Public Property ProjectAlignment As Topomatic.Alg.Alignment
    ''' <summary>The surface beams follow (beam top lies the row's surface offset below it).</summary>
    Public Property ProjectSurface As Topomatic.Sfc.Surface
    ''' <summary>The existing ground; Nothing when the bridge names none.</summary>
    Public Property EgSurface As Topomatic.Sfc.Surface

#Region "Beams"

    ''' <summary>
    ''' Lays out and draws the beams. beams holds, per span and row, the beam to place: an
    ''' existing beam axis record (its id and album data are kept) or a new record whose
    ''' KeyParameter carries the album beam. definingAxis is the axis of the defining support;
    ''' pillars the support axis records by number (their gaps and flags are kept; a support
    ''' without a record gets a new one); trajectories the row trajectories by row number.
    ''' With a fixed beam length the supports follow from the beams; with floating beams the
    ''' beams fill the space between the given support axes.
    ''' </summary>
    Public Sub PlacementStructureBeams(bridgeAxis As StructureElement,
                                       beams As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement)),
                                       definingAxis As DwgLine,
                                       pillars As Dictionary(Of Integer, List(Of StructureElement)),
                                       trajectories As Dictionary(Of Integer, StructureElement),
                                       objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                                       note As String,
                                       templateXml As String)
        If bridgeAxis Is Nothing OrElse bridgeAxis.DWGEntity Is Nothing Then Throw New ArgumentNullException(NameOf(bridgeAxis))
        If beams Is Nothing OrElse beams.Count = 0 Then Throw New InvalidOperationException("Не заданы балки для раскладки.")
        Dim bridge As Bridges = bridgeAxis.getBridge()
        If bridge Is Nothing Then Throw New InvalidOperationException("Не удалось прочитать параметры сооружения.")
        Dim drawing As Drawing = If(ActivDocument, bridgeAxis.DWGEntity.Drawing)
        If drawing Is Nothing Then Throw New InvalidOperationException("Чертёж сооружения не найден.")
        Dim surface As Topomatic.Sfc.Surface = ProjectSurface
        If surface Is Nothing Then surface = FuncAlignment.getSurfaceToAlignment(bridge.AlignmentName)
        If surface Is Nothing Then Throw New InvalidOperationException("Проектная поверхность для раскладки балок не найдена.")
        If objects Is Nothing Then objects = New Dictionary(Of StructureElement.typeObject, List(Of StructureElement))()
        If pillars Is Nothing Then pillars = New Dictionary(Of Integer, List(Of StructureElement))()

        ' Spans must run 1..N; rows are those of the first span, and every span holds them all.
        Dim spanNumbers As List(Of Integer) = beams.Keys.OrderBy(Function(value) value).ToList()
        For index As Integer = 0 To spanNumbers.Count - 1
            If spanNumbers(index) <> index + 1 Then Throw New InvalidOperationException("Пролёты должны идти подряд, начиная с первого.")
        Next
        Dim rowNumbers As List(Of Integer) = beams(spanNumbers(0)).Keys.OrderBy(Function(value) value).ToList()
        If rowNumbers.Count = 0 Then Throw New InvalidOperationException("Не заданы ряды балок.")
        Dim spanCount As Integer = spanNumbers.Count
        Dim supportCount As Integer = spanCount + 1

        ' The beam of every span and row, read from its record.
        Dim data As New Dictionary(Of Integer, Dictionary(Of Integer, BeamI))()
        For Each span In spanNumbers
            data.Add(span, New Dictionary(Of Integer, BeamI)())
            For Each row In rowNumbers
                Dim element As StructureElement = Nothing
                If Not beams(span).TryGetValue(row, element) OrElse element Is Nothing Then
                    Throw New InvalidOperationException("Не назначена балка для пролета №" & span.ToString() & ", ряда №" & row.ToString() & ".")
                End If
                Dim beam As BeamI = element.getBeamI()
                If beam Is Nothing OrElse Not (beam.lenght > 0.0) OrElse beam.a < 0.0 OrElse beam.b < 0.0 OrElse beam.a + beam.b >= beam.lenght Then
                    Throw New InvalidOperationException("Параметры балки пролета №" & span.ToString() & ", ряда №" & row.ToString() & " неполны.")
                End If
                beam.numberProlet = span
                beam.numberRow = row
                data(span).Add(row, beam)
            Next
        Next

        ' Row offsets: a preserved value first, then the trajectory, the bridge rows and the beam.
        Dim offsets As New Dictionary(Of Integer, Double())()
        For Each row In rowNumbers
            offsets.Add(row, ResolveRowOffsets(row, bridge, trajectories, data(spanNumbers(0))(row)))
        Next

        ' Row paths in plan, all running toward increasing station.
        Dim paths As New Dictionary(Of Integer, RowPath)()
        For Each row In rowNumbers
            paths.Add(row, ResolveRowPath(row, offsets(row)(0), trajectories))
        Next

        ' Support records: kept from the input, else new.
        Dim supports As New Dictionary(Of Integer, StructureElement)()
        For number As Integer = 1 To supportCount
            supports.Add(number, ResolveSupportRecord(number, supportCount, pillars, bridge, bridgeAxis.IdStructure))
        Next
        Dim definingNumber As Integer = supports.Where(Function(pair) ReadPillar(pair.Value).Defining).Select(Function(pair) pair.Key).DefaultIfEmpty(0).Min()
        If definingNumber <= 0 Then
            definingNumber = 1
            Dim first As Pillar = ReadPillar(supports(1))
            first.Defining = True
            supports(1).KeyParameter = JsonConvert.SerializeObject(first)
        End If

        Dim layout As Layout = ComputeLayout(bridge, data, rowNumbers, spanCount, paths, supports, definingNumber, definingAxis)
        ' A rotation of one support turns its movement into gaps (TryApply); the layout is then
        ' made again with those gaps.
        If BridgeSupportRotationRebuildScope.IsActive Then
            Dim probe As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement)) = CreateProbeBeams(layout, beams, data, rowNumbers, spanNumbers)
            BridgeSupportRotationRebuildScope.ApplyInitialTargetGaps(probe, PairedSupports(supports))
            layout = ComputeLayout(bridge, data, rowNumbers, spanCount, paths, supports, definingNumber, definingAxis)
        End If

        ' Old beam parts of the bridge go; the beam axes and support axes are reused in place.
        Dim reusedAxes As New HashSet(Of DwgEntity)()
        For Each span In spanNumbers
            For Each row In rowNumbers
                Dim element = beams(span)(row)
                If TypeOf element.DWGEntity Is DwgLine Then reusedAxes.Add(element.DWGEntity)
            Next
        Next
        For Each support In supports.Values
            If TypeOf support.DWGEntity Is DwgLine Then reusedAxes.Add(support.DWGEntity)
        Next
        RemoveRoles(drawing, objects, reusedAxes,
                    StructureElement.typeObject.axisBeam, StructureElement.typeObject.counterTopBeam,
                    StructureElement.typeObject.counterBottomBeam, StructureElement.typeObject.modelBeam,
                    StructureElement.typeObject.beamPlanContour, StructureElement.typeObject.axisPillarBeams,
                    StructureElement.typeObject.axisPillar)

        ' Trajectories that reach placement only through the map are added to the drawing; a row
        ' whose trajectory the drawing holds already (same element id) keeps it. One along the
        ' alignment is drawn from the first support to the last, where the bridge reads it.
        If trajectories IsNot Nothing Then
            Dim drawn As List(Of StructureElement) = Nothing
            If objects Is Nothing OrElse Not objects.TryGetValue(StructureElement.typeObject.axisTrajectoryPlacementBeams, drawn) Then drawn = New List(Of StructureElement)()
            For Each row In rowNumbers
                Dim trajectory As StructureElement = Nothing
                If Not trajectories.TryGetValue(row, trajectory) OrElse trajectory Is Nothing OrElse trajectory.DWGEntity Is Nothing Then Continue For
                Dim shown As StructureElement = drawn.FirstOrDefault(Function(item) item IsNot Nothing AndAlso item.IdElement = trajectory.IdElement)
                If shown Is Nothing Then
                    shown = trajectory
                    If Not drawing.ActiveSpace.Entities.Contains(trajectory.DWGEntity) Then
                        drawing.ActiveSpace.Add(trajectory.DWGEntity)
                        WriteRecord(trajectory, "траектории ряда №" & row.ToString())
                    End If
                End If
                Dim parameters As TrajectoryPlacementBeams = trajectory.getAxisPlacementBeams()
                If parameters IsNot Nothing AndAlso parameters.TypeTrajectory = TrajectoryPlacementBeams.TypeTrajectoryPlacementBeams.ProjectAlignment AndAlso TypeOf shown.DWGEntity Is DwgPolyline Then
                    paths(row).CopyTo(DirectCast(shown.DWGEntity, DwgPolyline), layout.Crossings(1)(row), layout.Crossings(supportCount)(row))
                End If
            Next
        End If

        ' Beam axes on the project surface.
        Dim strict As Boolean = BridgeStrictRebuildScope.IsEnabled
        Dim placed As New Dictionary(Of Integer, Dictionary(Of Integer, StructureElement))()
        For Each span In spanNumbers
            placed.Add(span, New Dictionary(Of Integer, StructureElement)())
            For Each row In rowNumbers
                Dim source = beams(span)(row)
                Dim beam = data(span)(row)
                Dim ends = layout.BeamAxes(span)(row)
                Dim line As DwgLine = TryCast(source.DWGEntity, DwgLine)
                If line Is Nothing Then line = New DwgLine()
                line.StartPoint = New Vector3D(ends.Item1, 0.0)
                line.EndPoint = New Vector3D(ends.Item2, 0.0)
                If Not CalculationBeams.correctElevation(line, beam, surface, offsets(row)(1)) Then
                    If strict Then
                        Throw New InvalidOperationException("Проектная поверхность не покрывает балку пролета №" & span.ToString() & ", ряда №" & row.ToString() & ".")
                    End If
                    Trace.WriteLine("Mirobex: балка пролета №" & span.ToString() & ", ряда №" & row.ToString() & " вне проектной поверхности.")
                    Continue For
                End If
                ' On a grade the beam length runs along the axis, as the beam frame and the published
                ' top read it: a floating beam takes the length of its raised axis; a fixed one keeps
                ' its length, and the end away from the defining support gives up what the rise added.
                If bridge.TypeBridge = Bridges.typePlacementBeam.float Then
                    beam.lenght = line.Length + beam.a + beam.b
                Else
                    Dim excess As Vector3D = (line.EndPoint - line.StartPoint) * (1.0 - (beam.lenght - beam.a - beam.b) / line.Length)
                    If span >= definingNumber Then line.EndPoint = line.EndPoint - excess Else line.StartPoint = line.StartPoint + excess
                End If
                beam.offsetAlignment = offsets(row)(0)
                beam.offsetSurface = offsets(row)(1)
                If beam._elementBridgePoint Is Nothing Then beam._elementBridgePoint = New PointsCollections()
                beam._elementBridgePoint.StartAxisPoint = line.StartPoint
                beam._elementBridgePoint.EndAxisPoint = line.EndPoint
                Dim record As New StructureElement(RecordLabel, StructureElement.classStructure.BeamI, StructureElement.typeObject.axisBeam,
                                                   StructureElement.GetDescription(StructureElement.typeObject.axisBeam),
                                                   JsonConvert.SerializeObject(beam), bridgeAxis.IdStructure,
                                                   If(String.IsNullOrWhiteSpace(source.IdElement), NewId(), source.IdElement), String.Empty, String.Empty)
                record.DWGEntity = line
                If Not drawing.ActiveSpace.Entities.Contains(line) Then drawing.ActiveSpace.Add(line)
                WriteRecord(record, "оси балки", note)
                placed(span).Add(row, record)
            Next
        Next

        ' Fixed lengths kept through a support rotation, checked against the surface.
        BridgeFixedBeamLengthPreservationScope.Restore(placed)
        BridgeFixedBeamLengthPreservationScope.ValidateSurfaceCompatibility(placed, surface)

        ' Beam parts from the final axes.
        Dim beamStyles As Dictionary(Of StructureElement.typeObject, ProjectCivilStructuresStyle) = LoadBeamStyles(drawing, templateXml)
        For Each span In spanNumbers
            For Each row In rowNumbers
                Dim record As StructureElement = Nothing
                If Not placed(span).TryGetValue(row, record) Then Continue For
                DrawBeamParts(drawing, record, bridgeAxis.IdStructure, span, row, beamStyles)
            Next
        Next

        ' Support axes and bearing axes.
        For number As Integer = 1 To supportCount
            Dim support = supports(number)
            Dim axisEnds = layout.SupportAxes(number)
            Dim elevation As Double = SupportElevation(placed, number, spanCount)
            Dim line As DwgLine = TryCast(support.DWGEntity, DwgLine)
            If line Is Nothing Then line = New DwgLine()
            line.StartPoint = New Vector3D(axisEnds.Item1, elevation)
            line.EndPoint = New Vector3D(axisEnds.Item2, elevation)
            Dim pillar As Pillar = ReadPillar(support)
            pillar.Number = number
            pillar.NumberPillar = number
            If pillar._elementBridgePoint Is Nothing Then pillar._elementBridgePoint = New PointsCollections()
            pillar._elementBridgePoint.StartAxisPoint = line.StartPoint
            pillar._elementBridgePoint.EndAxisPoint = line.EndPoint
            support.KeyParameter = JsonConvert.SerializeObject(pillar)
            support.ClassObject = If(number = 1 OrElse number = supportCount, StructureElement.classStructure.LastPillar, StructureElement.classStructure.MiddlePillar)
            support.Name = StructureElement.typeObject.axisPillar
            support.IdStructure = bridgeAxis.IdStructure
            If String.IsNullOrWhiteSpace(support.IdElement) Then support.IdElement = NewId()
            support.DWGEntity = line
            If Not drawing.ActiveSpace.Entities.Contains(line) Then drawing.ActiveSpace.Add(line)
            WriteRecord(support, "оси опоры №" & number.ToString())
            DrawBearingAxes(drawing, placed, number, spanCount, rowNumbers, bridgeAxis.IdStructure)
        Next

        ' Gaps measured after a rotation, then the minimum gaps.
        BridgeSupportRotationRebuildScope.ApplyFinalMeasuredGaps(placed, PairedSupports(supports))
        BridgeSupportRotationRebuildScope.ValidateMinimumClearances(placed, PairedSupports(supports))

        ' The bridge keeps its span count and rows.
        bridge.ProletCount = spanCount
        bridge.ConditionalRows = rowNumbers.ToDictionary(Function(row) row, Function(row) New Double() {offsets(row)(0), offsets(row)(1)})
        Dim definingStation As Double
        If TryGetStation(layout.SupportAxes(definingNumber), definingStation) AndAlso Not BridgePillarAxisPreservationScope.IsActive Then
            bridge.HorizontalOffset = definingStation - bridge.startPlacementPosition
        End If
        bridgeAxis.KeyParameter = JsonConvert.SerializeObject(bridge)
        WriteRecord(bridgeAxis, "сооружения")
    End Sub

    ''' <summary>Plan layout: the bearing-to-bearing axis of every beam and every support axis.</summary>
    Private NotInheritable Class Layout
        Friend ReadOnly BeamAxes As New Dictionary(Of Integer, Dictionary(Of Integer, Tuple(Of Vector2D, Vector2D)))()
        Friend ReadOnly SupportAxes As New Dictionary(Of Integer, Tuple(Of Vector2D, Vector2D))()
        Friend ReadOnly Crossings As New Dictionary(Of Integer, Dictionary(Of Integer, Double))()
    End Class

    ''' <summary>
    ''' Positions along the row paths: the defining support crosses every row where its axis does;
    ''' from there each beam starts half the support's gap past the support and, with a fixed
    ''' length, ends at its length, the next support lying half its gap beyond. With floating
    ''' beams, or a support axis that is kept, the support crosses the rows where its axis does
    ''' and the beams fill the space between.
    ''' </summary>
    Private Function ComputeLayout(bridge As Bridges,
                                   data As Dictionary(Of Integer, Dictionary(Of Integer, BeamI)),
                                   rowNumbers As List(Of Integer),
                                   spanCount As Integer,
                                   paths As Dictionary(Of Integer, RowPath),
                                   supports As Dictionary(Of Integer, StructureElement),
                                   definingNumber As Integer,
                                   definingAxis As DwgLine) As Layout
        Dim result As New Layout()
        Dim supportCount As Integer = spanCount + 1
        Dim floating As Boolean = bridge.TypeBridge = Bridges.typePlacementBeam.float
        Dim crossings As Dictionary(Of Integer, Dictionary(Of Integer, Double)) = result.Crossings
        Dim gaps As New Dictionary(Of Integer, Dictionary(Of Integer, Double))()
        For number As Integer = 1 To supportCount
            gaps.Add(number, RowGaps(number, ReadPillar(supports(number)), rowNumbers))
        Next

        ' The defining support.
        Dim defining As Tuple(Of Vector2D, Vector2D) = Nothing
        If definingAxis IsNot Nothing AndAlso definingAxis.Length > Tolerance Then
            defining = Tuple.Create(definingAxis.StartPoint.Pos, definingAxis.EndPoint.Pos)
        Else
            defining = StoredAxis(supports(definingNumber))
        End If
        If defining Is Nothing Then defining = DefaultDefiningAxis(bridge, paths, rowNumbers)
        defining = PreservedAxis(supports(definingNumber), defining)
        crossings.Add(definingNumber, CrossRows(defining, paths, rowNumbers, Nothing, definingNumber))

        ' Supports after and before the defining one.
        For number As Integer = definingNumber + 1 To supportCount
            crossings.Add(number, NextCrossings(number, number - 1, +1, floating, data(number - 1), supports, crossings(number - 1), gaps, paths, rowNumbers))
        Next
        For number As Integer = definingNumber - 1 To 1 Step -1
            crossings.Add(number, NextCrossings(number, number + 1, -1, floating, data(number), supports, crossings(number + 1), gaps, paths, rowNumbers))
        Next

        ' Support axes through the outer rows, extended past them; an axis a preservation scope
        ' keeps is drawn as kept.
        For number As Integer = 1 To supportCount
            If number = definingNumber Then
                result.SupportAxes.Add(number, PreservedAxis(supports(number), ExtendAcross(defining, paths, rowNumbers, crossings(number), bridge)))
            Else
                result.SupportAxes.Add(number, PreservedAxis(supports(number), SupportAxisThrough(paths, rowNumbers, crossings(number), defining, bridge)))
            End If
        Next

        ' Beam axes between the supports.
        For span As Integer = 1 To spanCount
            Dim rows As New Dictionary(Of Integer, Tuple(Of Vector2D, Vector2D))()
            For Each row In rowNumbers
                Dim beam = data(span)(row)
                Dim path = paths(row)
                Dim fullStart As Vector2D = path.PointAt(crossings(span)(row) + gaps(span)(row) / 2.0)
                Dim fullEndTarget As Vector2D = path.PointAt(crossings(span + 1)(row) - gaps(span + 1)(row) / 2.0)
                Dim direction As Vector2D = fullEndTarget - fullStart
                If direction.Length <= Tolerance Then
                    Throw New InvalidOperationException("Балка пролета №" & span.ToString() & ", ряда №" & row.ToString() & " не помещается между опорами.")
                End If
                Dim available As Double = direction.Length
                direction = direction / available
                Dim fullLength As Double = If(floating, available, beam.lenght)
                rows.Add(row, Tuple.Create(fullStart + direction * beam.a, fullStart + direction * (fullLength - beam.b)))
                If floating Then beam.lenght = available
            Next
            result.BeamAxes.Add(span, rows)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Row crossings of support number, reached from its neighbour: along the beam lengths, or
    ''' where its own (kept or floating) axis crosses the rows.
    ''' </summary>
    Private Function NextCrossings(number As Integer, neighbour As Integer, direction As Integer, floating As Boolean,
                                   spanBeams As Dictionary(Of Integer, BeamI),
                                   supports As Dictionary(Of Integer, StructureElement),
                                   neighbourCrossings As Dictionary(Of Integer, Double),
                                   gaps As Dictionary(Of Integer, Dictionary(Of Integer, Double)),
                                   paths As Dictionary(Of Integer, RowPath),
                                   rowNumbers As List(Of Integer)) As Dictionary(Of Integer, Double)
        Dim stored As Tuple(Of Vector2D, Vector2D) = StoredAxis(supports(number))
        Dim result As New Dictionary(Of Integer, Double)()
        For Each row In rowNumbers
            Dim beam = spanBeams(row)
            result.Add(row, neighbourCrossings(row) + direction * (gaps(neighbour)(row) / 2.0 + beam.lenght + gaps(number)(row) / 2.0))
        Next
        If floating AndAlso stored IsNot Nothing Then
            Return CrossRows(PreservedAxis(supports(number), stored), paths, rowNumbers, result, number)
        End If
        ' A kept axis replaces the one that follows from the beams.
        Dim computed As Tuple(Of Vector2D, Vector2D) = AxisThroughRows(paths, rowNumbers, result)
        If computed IsNot Nothing Then
            Dim preserved As Tuple(Of Vector2D, Vector2D) = PreservedAxis(supports(number), computed)
            If Not ReferenceEquals(preserved, computed) Then Return CrossRows(preserved, paths, rowNumbers, result, number)
        End If
        Return result
    End Function

    ''' <summary>The line through the crossings of the first and last rows (Nothing with one row).</summary>
    Private Shared Function AxisThroughRows(paths As Dictionary(Of Integer, RowPath), rowNumbers As List(Of Integer),
                                            crossings As Dictionary(Of Integer, Double)) As Tuple(Of Vector2D, Vector2D)
        If rowNumbers.Count < 2 Then Return Nothing
        Dim first = paths(rowNumbers.First()).PointAt(crossings(rowNumbers.First()))
        Dim last = paths(rowNumbers.Last()).PointAt(crossings(rowNumbers.Last()))
        If (last - first).Length <= Tolerance Then Return Nothing
        Return Tuple.Create(first, last)
    End Function

    ''' <summary>The axis drawn for a support: through its outer rows, past them by the margin.</summary>
    Private Shared Function SupportAxisThrough(paths As Dictionary(Of Integer, RowPath), rowNumbers As List(Of Integer),
                                               crossings As Dictionary(Of Integer, Double),
                                               defining As Tuple(Of Vector2D, Vector2D), bridge As Bridges) As Tuple(Of Vector2D, Vector2D)
        Dim through = AxisThroughRows(paths, rowNumbers, crossings)
        If through Is Nothing Then
            ' One row: parallel to the defining axis through its crossing.
            Dim center = paths(rowNumbers(0)).PointAt(crossings(rowNumbers(0)))
            Dim direction = defining.Item2 - defining.Item1
            direction = direction / direction.Length
            through = Tuple.Create(center - direction * 0.5, center + direction * 0.5)
        End If
        Return ExtendAcross(through, paths, rowNumbers, crossings, bridge)
    End Function

    ''' <summary>
    ''' The segment of the axis line between the outer rows, extended past each by the margin
    ''' (at least to the structure widths measured from the middle).
    ''' </summary>
    Private Shared Function ExtendAcross(axis As Tuple(Of Vector2D, Vector2D), paths As Dictionary(Of Integer, RowPath),
                                         rowNumbers As List(Of Integer), crossings As Dictionary(Of Integer, Double),
                                         bridge As Bridges) As Tuple(Of Vector2D, Vector2D)
        Dim direction = axis.Item2 - axis.Item1
        direction = direction / direction.Length
        Dim origin = axis.Item1
        Dim values = rowNumbers.Select(Function(row) Vector2D.Dot(paths(row).PointAt(crossings(row)) - origin, direction)).ToList()
        Dim low = values.Min()
        Dim high = values.Max()
        Dim middle = (low + high) / 2.0
        Dim halfWidth = Math.Max((high - low) / 2.0 + AxisMargin, Math.Max(bridge.LeftStructureWidth, bridge.RightStructureWidth))
        Return Tuple.Create(origin + direction * (middle - halfWidth), origin + direction * (middle + halfWidth))
    End Function

    ''' <summary>Where the axis line crosses each row, the nearest to the hint when given.</summary>
    Private Shared Function CrossRows(axis As Tuple(Of Vector2D, Vector2D), paths As Dictionary(Of Integer, RowPath),
                                      rowNumbers As List(Of Integer), hints As Dictionary(Of Integer, Double),
                                      number As Integer) As Dictionary(Of Integer, Double)
        Dim result As New Dictionary(Of Integer, Double)()
        For Each row In rowNumbers
            Dim hint As Double? = If(hints Is Nothing, CType(Nothing, Double?), hints(row))
            Dim value As Double
            If Not paths(row).Cross(axis.Item1, axis.Item2, hint, value) Then
                Throw New InvalidOperationException("Ось опоры №" & number.ToString() & " не пересекает траекторию ряда №" & row.ToString() & ".")
            End If
            result.Add(row, value)
        Next
        Return result
    End Function

    ''' <summary>A support axis across the alignment at the bridge's defining station.</summary>
    Private Function DefaultDefiningAxis(bridge As Bridges, paths As Dictionary(Of Integer, RowPath),
                                         rowNumbers As List(Of Integer)) As Tuple(Of Vector2D, Vector2D)
        If ProjectAlignment Is Nothing Then Throw New InvalidOperationException("Определяющая ось опоры не задана.")
        Dim station As Double = bridge.startPlacementPosition + bridge.HorizontalOffset
        Dim line = ProjectAlignment.Plan.CompoundLine
        Dim left As Vector2D, right As Vector2D
        If Not line.StaOffsetToPos(station, -10.0, left) OrElse Not line.StaOffsetToPos(station, 10.0, right) Then
            Throw New InvalidOperationException("Станция определяющей опоры вне трассы.")
        End If
        Return Tuple.Create(left, right)
    End Function

    Private Function TryGetStation(axis As Tuple(Of Vector2D, Vector2D), ByRef station As Double) As Boolean
        If ProjectAlignment Is Nothing OrElse axis Is Nothing Then Return False
        Dim offset As Double
        Return ProjectAlignment.Plan.CompoundLine.PosToStaOffset((axis.Item1 + axis.Item2) / 2.0, station, offset)
    End Function

    ''' <summary>The stored plan axis of a support record, or Nothing.</summary>
    Private Shared Function StoredAxis(support As StructureElement) As Tuple(Of Vector2D, Vector2D)
        Dim line = If(support Is Nothing, Nothing, TryCast(support.DWGEntity, DwgLine))
        If line Is Nothing OrElse line.Length <= Tolerance Then Return Nothing
        Return Tuple.Create(line.StartPoint.Pos, line.EndPoint.Pos)
    End Function

    ''' <summary>The axis a preservation scope keeps for the support, else the given one.</summary>
    Private Shared Function PreservedAxis(support As StructureElement, axis As Tuple(Of Vector2D, Vector2D)) As Tuple(Of Vector2D, Vector2D)
        If support Is Nothing OrElse String.IsNullOrWhiteSpace(support.IdElement) Then Return axis
        Dim startPoint As New Vector3D(axis.Item1, 0.0)
        Dim endPoint As New Vector3D(axis.Item2, 0.0)
        If Not BridgePillarAxisPreservationScope.TryGet(support.IdElement, startPoint, endPoint) Then Return axis
        Return Tuple.Create(startPoint.Pos, endPoint.Pos)
    End Function

    ''' <summary>
    ''' Gap of every row at a support: the left gap at the first row, the right gap at the last,
    ''' in between by row order. A coordinated rotation's gap of a row wins.
    ''' </summary>
    Private Shared Function RowGaps(number As Integer, pillar As Pillar, rowNumbers As List(Of Integer)) As Dictionary(Of Integer, Double)
        Dim left As Double = If(pillar.Clearence > 0.0, pillar.Clearence, DefaultGap)
        Dim right As Double = If(pillar.RightClearence > 0.0, pillar.RightClearence, left)
        Dim result As New Dictionary(Of Integer, Double)()
        For index As Integer = 0 To rowNumbers.Count - 1
            Dim value As Double = If(rowNumbers.Count = 1, left, left + (right - left) * index / (rowNumbers.Count - 1))
            Dim coordinated As Double
            If BridgeCoordinatedRotationScope.TryGetClearance(number, rowNumbers(index), coordinated) Then value = coordinated
            result.Add(rowNumbers(index), value)
        Next
        Return result
    End Function

    ''' <summary>{alignment offset, surface offset} of a row.</summary>
    Private Shared Function ResolveRowOffsets(row As Integer, bridge As Bridges,
                                              trajectories As Dictionary(Of Integer, StructureElement),
                                              beam As BeamI) As Double()
        Dim values As Double() = Nothing
        If BridgeBeamOffsetPreservationScope.TryGet(row, values) Then Return New Double() {values(0), values(1)}
        Dim trajectory As StructureElement = Nothing
        If trajectories IsNot Nothing AndAlso trajectories.TryGetValue(row, trajectory) AndAlso trajectory IsNot Nothing Then
            Dim parameters = trajectory.getAxisPlacementBeams()
            If parameters IsNot Nothing Then Return New Double() {parameters.OffsetProjectAlignment, parameters.OffsetProjectSurface}
        End If
        Dim rows = bridge.getConditionalRows()
        If rows.TryGetValue(row, values) AndAlso values IsNot Nothing AndAlso values.Length >= 2 Then Return New Double() {values(0), values(1)}
        Return New Double() {beam.offsetAlignment, beam.offsetSurface}
    End Function

    ''' <summary>The plan path of a row: its trajectory polyline, else the alignment at the offset.</summary>
    Private Function ResolveRowPath(row As Integer, alignmentOffset As Double,
                                    trajectories As Dictionary(Of Integer, StructureElement)) As RowPath
        Dim points As New List(Of Vector2D)()
        Dim trajectory As StructureElement = Nothing
        If trajectories IsNot Nothing AndAlso trajectories.TryGetValue(row, trajectory) AndAlso trajectory IsNot Nothing Then
            Dim polyline = TryCast(trajectory.DWGEntity, DwgPolyline)
            If polyline IsNot Nothing Then
                For Each vertex In polyline
                    points.Add(vertex.Vertex)
                Next
            End If
        End If
        If points.Count < 2 Then
            Dim polyline = FuncAlignment.getPolylineOffsetByAlignment(ProjectAlignment, alignmentOffset)
            If polyline Is Nothing Then Throw New InvalidOperationException("Не удалось построить траекторию ряда №" & row.ToString() & ".")
            points = polyline.Select(Function(vertex) vertex.Vertex).ToList()
        End If
        ' Paths run toward increasing station.
        If ProjectAlignment IsNot Nothing Then
            Dim firstStation, lastStation, offset As Double
            If ProjectAlignment.Plan.CompoundLine.PosToStaOffset(points.First(), firstStation, offset) AndAlso
               ProjectAlignment.Plan.CompoundLine.PosToStaOffset(points.Last(), lastStation, offset) AndAlso
               lastStation < firstStation Then
                points.Reverse()
            End If
        End If
        Return New RowPath(points)
    End Function

    ''' <summary>The record of a support: the given one (its last entry), else a new axis record.</summary>
    Private Shared Function ResolveSupportRecord(number As Integer, supportCount As Integer,
                                                 pillars As Dictionary(Of Integer, List(Of StructureElement)),
                                                 bridge As Bridges, bridgeId As String) As StructureElement
        Dim list As List(Of StructureElement) = Nothing
        If pillars.TryGetValue(number, list) AndAlso list IsNot Nothing Then
            Dim found = list.LastOrDefault(Function(item) item IsNot Nothing)
            If found IsNot Nothing Then
                If found.getPillar() Is Nothing Then Throw New IO.InvalidDataException("Параметры опоры №" & number.ToString() & " повреждены.")
                Return found
            End If
        End If
        Dim pillar As New Pillar With {.Number = number, .NumberPillar = number, .Clearence = DefaultGap, .RightClearence = DefaultGap, .MinClearence = DefaultGap}
        Return New StructureElement(RecordLabel,
                                    If(number = 1 OrElse number = supportCount, StructureElement.classStructure.LastPillar, StructureElement.classStructure.MiddlePillar),
                                    StructureElement.typeObject.axisPillar, StructureElement.GetDescription(StructureElement.typeObject.axisPillar),
                                    JsonConvert.SerializeObject(pillar), bridgeId, NewId(), String.Empty, String.Empty)
    End Function

    Private Shared Function ReadPillar(support As StructureElement) As Pillar
        Dim pillar = If(support Is Nothing, Nothing, support.getPillar())
        If pillar Is Nothing Then Throw New IO.InvalidDataException("Параметры опоры повреждены.")
        Return pillar
    End Function

    ''' <summary>Support number → {record, record}: the list form the gap scopes read at index 1.</summary>
    Private Shared Function PairedSupports(supports As Dictionary(Of Integer, StructureElement)) As Dictionary(Of Integer, List(Of StructureElement))
        Return supports.ToDictionary(Function(pair) pair.Key, Function(pair) New List(Of StructureElement) From {pair.Value, pair.Value})
    End Function

    ''' <summary>Beam axis records (not in the drawing) of a layout, for the gap measurement.</summary>
    Private Shared Function CreateProbeBeams(layout As Layout,
                                             beams As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement)),
                                             data As Dictionary(Of Integer, Dictionary(Of Integer, BeamI)),
                                             rowNumbers As List(Of Integer), spanNumbers As List(Of Integer)) As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement))
        Dim result As New Dictionary(Of Integer, Dictionary(Of Integer, StructureElement))()
        For Each span In spanNumbers
            result.Add(span, New Dictionary(Of Integer, StructureElement)())
            For Each row In rowNumbers
                Dim ends = layout.BeamAxes(span)(row)
                Dim beam = data(span)(row)
                If beam._elementBridgePoint Is Nothing Then beam._elementBridgePoint = New PointsCollections()
                beam._elementBridgePoint.StartAxisPoint = New Vector3D(ends.Item1, 0.0)
                beam._elementBridgePoint.EndAxisPoint = New Vector3D(ends.Item2, 0.0)
                result(span).Add(row, New StructureElement With {
                    .Name = StructureElement.typeObject.axisBeam,
                    .IdElement = If(String.IsNullOrWhiteSpace(beams(span)(row).IdElement), span.ToString() & ":" & row.ToString(), beams(span)(row).IdElement),
                    .KeyParameter = JsonConvert.SerializeObject(beam),
                    .DWGEntity = New DwgLine With {.StartPoint = beam._elementBridgePoint.StartAxisPoint, .EndPoint = beam._elementBridgePoint.EndAxisPoint}})
            Next
        Next
        Return result
    End Function

    ''' <summary>Top contour, bottom contour, 3D model and plan outline of a placed beam.</summary>
    Private Shared Sub DrawBeamParts(drawing As Drawing, axisRecord As StructureElement, bridgeId As String,
                                     span As Integer, row As Integer,
                                     styles As Dictionary(Of StructureElement.typeObject, ProjectCivilStructuresStyle))
        Dim line = DirectCast(axisRecord.DWGEntity, DwgLine)
        Dim beam As BeamI = axisRecord.getBeamI()
        Dim key As String = JsonConvert.SerializeObject(New ModelBeam(span, row))
        Dim topStart As List(Of Vector3D) = Nothing, topEnd As List(Of Vector3D) = Nothing
        Dim bodyStart As List(Of Vector3D) = Nothing, bodyEnd As List(Of Vector3D) = Nothing
        If Not CalculationBeams.restoreElementsBeam(line, beam, topStart, topEnd, CalculationBeams.rectoreBeam.siteMonolit) OrElse
           Not CalculationBeams.restoreElementsBeam(line, beam, bodyStart, bodyEnd, CalculationBeams.rectoreBeam.fullBeam) Then
            Throw New InvalidOperationException("Не удалось построить контуры балки пролета №" & span.ToString() & ", ряда №" & row.ToString() & ".")
        End If

        Dim top As New DwgPolyline3D() With {.Closed = True}
        For Each point In {topStart(0), topEnd(0), topEnd(1), topStart(1)}
            top.Add(point)
        Next
        AddTagged(drawing, top, StructureElement.typeObject.counterTopBeam, StructureElement.classStructure.BeamI, key, bridgeId, styles)

        Dim bottom As New DwgPolyline3D() With {.Closed = True}
        For Each point In {bodyStart(3), bodyEnd(3), bodyEnd(2), bodyStart(2)}
            bottom.Add(point)
        Next
        AddTagged(drawing, bottom, StructureElement.typeObject.counterBottomBeam, StructureElement.classStructure.BeamI, key, bridgeId, styles)

        ' The body: a custom section along the axis, else the album section (body and top plate).
        Dim shell As Brep.Shell
        If beam.CustomGeometry IsNot Nothing Then
            shell = BridgeCustomBeamGeometry.CreateShell(BridgeCustomBeamRuntimeGeometry.CreateWorldMesh(beam, line.StartPoint, line.EndPoint))
        Else
            Dim startSection As New List(Of Vector3D) From {topStart(0), topStart(1), bodyStart(1), bodyStart(2), bodyStart(3), bodyStart(0)}
            Dim endSection As New List(Of Vector3D) From {topEnd(0), topEnd(1), bodyEnd(1), bodyEnd(2), bodyEnd(3), bodyEnd(0)}
            shell = CreateDwgObject.CreateLoftShell(Distinct(startSection), Distinct(endSection))
        End If
        If shell Is Nothing Then Throw New InvalidOperationException("Не удалось построить 3D-модель балки пролета №" & span.ToString() & ", ряда №" & row.ToString() & ".")
        Dim model As New DwgModel3DElement() With {.Position = bodyStart(3)}
        model.Element = New StaticSolidElement("beam", "SmdxElement", New ImProperties(), shell, New ImDocuments()) With {.Origin = bodyStart(3)}
        AddTagged(drawing, model, StructureElement.typeObject.modelBeam, StructureElement.classStructure.BeamI, key, bridgeId, styles)

        Dim outline As IEnumerable(Of Vector2D)
        Try
            If beam.CustomGeometry IsNot Nothing Then
                outline = BridgeCustomBeamPlacementGeometry.CreatePlanOutline(beam, line.StartPoint, line.EndPoint)
            Else
                outline = {topStart(0).Pos, topEnd(0).Pos, topEnd(1).Pos, topStart(1).Pos, topStart(0).Pos}
            End If
            Dim plan As New BridgeBeamPlanEntity()
            plan.SetOutline(outline)
            AddTagged(drawing, plan, StructureElement.typeObject.beamPlanContour, StructureElement.classStructure.BeamI, key, bridgeId, styles)
        Catch ex As Exception When Not TypeOf ex Is BridgeBeamPlanException
            Throw New BridgeBeamPlanException(span, row, ex)
        End Try
    End Sub

    ''' <summary>
    ''' The bearing axes at a support: through the bearing points of the beams ending on it and of
    ''' those starting on it, one line per side.
    ''' </summary>
    Private Shared Sub DrawBearingAxes(drawing As Drawing, placed As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement)),
                                       number As Integer, spanCount As Integer, rowNumbers As List(Of Integer), bridgeId As String)
        For Each side In {number - 1, number}
            If side < 1 OrElse side > spanCount OrElse Not placed.ContainsKey(side) Then Continue For
            Dim points As New List(Of Vector3D)()
            For Each row In rowNumbers
                Dim record As StructureElement = Nothing
                If Not placed(side).TryGetValue(row, record) Then Continue For
                Dim line = DirectCast(record.DWGEntity, DwgLine)
                points.Add(If(side = number, line.StartPoint, line.EndPoint))
            Next
            If points.Count = 0 Then Continue For
            Dim first = points.First()
            Dim last = points.Last()
            If (last.Pos - first.Pos).Length <= Tolerance Then
                ' One row: a short line across the beam.
                Dim beamLine = DirectCast(placed(side)(rowNumbers(0)).DWGEntity, DwgLine)
                Dim along = beamLine.EndPoint.Pos - beamLine.StartPoint.Pos
                along = along / along.Length
                Dim across As New Vector2D(-along.Y, along.X)
                first = New Vector3D(first.Pos - across * 0.5, first.Z)
                last = New Vector3D(last.Pos + across * 0.5, last.Z)
            End If
            Dim axis As New DwgLine() With {.StartPoint = first, .EndPoint = last}
            AddTagged(drawing, axis, StructureElement.typeObject.axisPillarBeams, StructureElement.classStructure.BeamI,
                      JsonConvert.SerializeObject(New AxisBeamsPillar With {.numberPillar = number, .numberProlet = side}), bridgeId, Nothing)
        Next
    End Sub

    ''' <summary>Elevation of a support axis: the lowest bearing point of the beams on it.</summary>
    Private Shared Function SupportElevation(placed As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement)),
                                             number As Integer, spanCount As Integer) As Double
        Dim values As New List(Of Double)()
        For Each side In {number - 1, number}
            If side < 1 OrElse side > spanCount OrElse Not placed.ContainsKey(side) Then Continue For
            For Each record In placed(side).Values
                Dim line = DirectCast(record.DWGEntity, DwgLine)
                values.Add(If(side = number, line.StartPoint.Z, line.EndPoint.Z))
            Next
        Next
        Return If(values.Count = 0, 0.0, values.Min())
    End Function

    Private Shared Function LoadBeamStyles(drawing As Drawing, templateXml As String) As Dictionary(Of StructureElement.typeObject, ProjectCivilStructuresStyle)
        If String.IsNullOrWhiteSpace(templateXml) OrElse Not IO.File.Exists(templateXml) Then Return Nothing
        Dim result As New Dictionary(Of StructureElement.typeObject, ProjectCivilStructuresStyle)()
        For Each item In {Tuple.Create(StructureElement.typeObject.counterTopBeam, ProjectCivilStructuresStyle.typeEntity.Полилиния, "Балка (верх контура)"),
                          Tuple.Create(StructureElement.typeObject.counterBottomBeam, ProjectCivilStructuresStyle.typeEntity.Полилиния, "Балка (низ контура)"),
                          Tuple.Create(StructureElement.typeObject.modelBeam, ProjectCivilStructuresStyle.typeEntity.Модель, "Балка (модель)")}
            Dim style As New ProjectCivilStructuresStyle(drawing)
            style.setObjectStyle(templateXml, StyleCollection, BeamStyleGroup, item.Item2, item.Item3)
            result.Add(item.Item1, style)
        Next
        Return result
    End Function

#End Region

#Region "Supports"

    ''' <summary>
    ''' Computes the parts of an intermediate pier from its axis, the beams resting on it and the
    ''' surfaces: bearing blocks under every beam end, the crossbeam (rigel) under them, the
    ''' racks down to the grillage or the ground, the grillage, its preparation and the piles.
    ''' The points go into the parts' _elementBridgePoint.
    ''' </summary>
    Public Sub PlacementMiddlePillar(axis As StructureElement, rigel As RigelPillar, fermenters() As SubFermenters,
                                     racks() As RackPillar, grillage As GrillagePillar, preparation As PreparationPillar,
                                     piles() As PilePillar,
                                     objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                                     projectSurface As Topomatic.Sfc.Surface, egSurface As Topomatic.Sfc.Surface,
                                     alignment As Topomatic.Alg.Alignment)
        If rigel Is Nothing Then Throw New ArgumentNullException(NameOf(rigel))
        Dim frame As SupportFrame = SupportFrame.Create(axis, objects, projectSurface, egSurface)
        Dim capBottom As Double = PlaceFermenters(frame, fermenters)
        Dim width As Double = If(rigel.Width > 0.0, rigel.Width, 1.6)
        Dim height As Double = If(rigel.Height > 0.0, rigel.Height, 1.0)
        Dim low As Double = frame.LowAlong - If(rigel.OutletLeftBeam > 0.0, rigel.OutletLeftBeam, 0.75)
        Dim high As Double = frame.HighAlong + If(rigel.OutletRightBeam > 0.0, rigel.OutletRightBeam, 0.75)
        PlaceBox(rigel, frame, low, high, -width / 2.0 + rigel.AxisOffset, width / 2.0 + rigel.AxisOffset, capBottom, capBottom - height, frame.Number)
        KeepStoredFoundation(axis, rigel.Number, grillage, preparation)
        ' Its foundation stands under the rigel, however far that is offset from the support axis.
        PlaceFoundation(frame, capBottom - height, low + Math.Max(0.0, rigel.OffsetLeftRack), high - Math.Max(0.0, rigel.OffsetRightRack), width, rigel.AxisOffset, racks, grillage, preparation, piles)
        PlacePileScheme(axis, rigel, frame, racks, grillage, piles)
    End Sub

    ''' <summary>Draws the parts PlacementMiddlePillar computed (replacing the support's old ones).</summary>
    Public Sub DrawingMiddlePillar(axis As StructureElement, rigel As RigelPillar, fermenters() As SubFermenters,
                                   racks() As RackPillar, grillage As GrillagePillar, preparation As PreparationPillar,
                                   piles() As PilePillar,
                                   objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                                   projectSurface As Topomatic.Sfc.Surface, egSurface As Topomatic.Sfc.Surface,
                                   target As Drawing, templateXml As String)
        Dim drawing As Drawing = ResolveDrawing(target, axis)
        Dim bridgeId As String = axis.IdStructure
        DrawPart(drawing, objects, rigel, bridgeId, StructureElement.classStructure.RigelPillar, StructureElement.typeObject.axisRigel,
                 StructureElement.typeObject.counterRigelTop, StructureElement.typeObject.counterRigelBottom, StructureElement.typeObject.modelRigel)
        DrawCommonParts(drawing, objects, bridgeId, fermenters, racks, grillage, preparation, piles)
        ResendPierWindow(axis, projectSurface, egSurface)
    End Sub

    ''' <summary>
    ''' Computes the parts of an abutment: bearing blocks, the cap (nozzle), the back wall behind
    ''' the beam ends, the wing walls and return wings at the sides, racks, grillage, preparation
    ''' and piles.
    ''' </summary>
    Public Sub PlacementLastPillar(axis As StructureElement, nozzle As NozzlePillar, fermenters() As SubFermenters,
                                   cabinet As CabinetWallPillar, leftHand As HandPillar, rightHand As HandPillar,
                                   leftPostcard As PostcardPillar, rightPostcard As PostcardPillar,
                                   racks() As RackPillar, grillage As GrillagePillar, preparation As PreparationPillar,
                                   piles() As PilePillar,
                                   objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                                   projectSurface As Topomatic.Sfc.Surface, egSurface As Topomatic.Sfc.Surface,
                                   alignment As Topomatic.Alg.Alignment)
        If nozzle Is Nothing Then Throw New ArgumentNullException(NameOf(nozzle))
        Dim frame As SupportFrame = SupportFrame.Create(axis, objects, projectSurface, egSurface)
        Dim capBottom As Double = PlaceFermenters(frame, fermenters)
        Dim width As Double = If(nozzle.Width > 0.0, nozzle.Width, 1.6)
        Dim height As Double = If(nozzle.Height > 0.0, nozzle.Height, 1.0)
        ' The back wall stands on the outer side of the cap: away from the span.
        Dim outward As Double = frame.Outward
        Dim low As Double = frame.LowAlong - If(nozzle.OutletLeftBeam > 0.0, nozzle.OutletLeftBeam, 0.75)
        Dim high As Double = frame.HighAlong + If(nozzle.OutletRightBeam > 0.0, nozzle.OutletRightBeam, 0.75)
        ' The cap's right side faces the span; its middle line is where the back wall stands on it.
        Dim thickness As Double = If(cabinet IsNot Nothing AndAlso cabinet.Width > 0.0, cabinet.Width, 0.4)
        ' The back faces of the cap and wall: the wall's near face stands the support's least gap
        ' beyond the farthest beam-end corner, as the rotation places and measures it
        ' (BridgeSupportRotationRebuildScope.TryResolveTerminalWallOffset).
        Dim support As Pillar = axis.getPillar()
        Dim leastGap As Double = If(support.MinClearence > 0.0, support.MinClearence, Math.Min(support.Clearence, If(support.RightClearence > 0.0, support.RightClearence, support.Clearence)))
        Dim back As Double = If(Double.IsNaN(frame.EndFace), width / 2.0, frame.EndFace + leastGap + thickness)
        PlaceBox(nozzle, frame, low, high, outward * back, outward * (back - width), capBottom, capBottom - height, frame.Number,
                 middleSide:=outward * (back - If(nozzle.CabinetWidth > 0.0, nozzle.CabinetWidth, thickness)))
        If cabinet IsNot Nothing Then
            ' WidthPl is the width of the wall's plate (зуб), not its thickness. The right side faces
            ' the beam ends; the plate's left side runs along the wall's back face, HeightTopPl (an
            ' approach slab, 0.3 m) under its top, and carries the slab.
            Dim wallTop As Double = If(cabinet.Height > 0.0, capBottom + cabinet.Height, frame.TopElevation - cabinet.OffsetProjectSurface)
            Dim inner As Double = outward * (back - thickness)
            Dim outer As Double = outward * back
            PlaceBox(cabinet, frame, low, high, outer, inner, wallTop, capBottom, frame.Number)
            If cabinet.WidthPl > 0.0 Then
                Dim plate As New PillarElement()
                Dim plateTop As Double = wallTop - If(cabinet.HeightTopPl > 0.0, cabinet.HeightTopPl, 0.3)
                PlaceBox(plate, frame, low, high, outer, outer + outward * cabinet.WidthPl, plateTop, plateTop - If(cabinet.HeightPl > 0.0, cabinet.HeightPl, 0.3), frame.Number,
                         middleSide:=outer + outward * cabinet.WidthPl / 2.0)
                cabinet._elementBridgePoint.ListPointSecondModel = plate._elementBridgePoint.ListPointModel
            End If
        End If
        ' A wing wall runs from the cap (its first end) toward the approach; its left side is the
        ' outer face, flush with the cap's end. A return wing goes on past its side's wing wall.
        Dim wingLength As Func(Of HandPillar, Double) = Function(hand) If(hand IsNot Nothing AndAlso hand.Length > 0.0, hand.Length, 3.0)
        For Each item In {Tuple.Create(leftHand, low, -1.0), Tuple.Create(rightHand, high, 1.0)}
            If item.Item1 Is Nothing Then Continue For
            Dim near As Double = outward * back
            Dim far As Double = outward * (back + wingLength(item.Item1))
            PlaceBox(item.Item1, frame, near, far, item.Item2, item.Item2 - item.Item3 * If(item.Item1.Width > 0.0, item.Item1.Width, 0.4), frame.TopElevation,
                     If(item.Item1.Height > 0.0, frame.TopElevation - item.Item1.Height, capBottom - height), frame.Number, True)
        Next
        For Each item In {Tuple.Create(leftPostcard, low, leftHand), Tuple.Create(rightPostcard, high, rightHand)}
            If item.Item1 Is Nothing Then Continue For
            Dim near As Double = outward * (back + wingLength(item.Item3))
            Dim far As Double = near + outward * If(item.Item1.Length > 0.0, item.Item1.Length, 1.5)
            Dim half As Double = If(item.Item1.Thickness > 0.0, item.Item1.Thickness, 0.3) / 2.0
            PlaceBox(item.Item1, frame, item.Item2 - half, item.Item2 + half, Math.Min(near, far), Math.Max(near, far), frame.TopElevation,
                     frame.TopElevation - If(item.Item1.HeightC > 0.0, item.Item1.HeightC, 1.5), frame.Number)
        Next
        KeepStoredFoundation(axis, nozzle.Number, grillage, preparation)
        ' Its foundation stands under the cap, not under the support axis.
        PlaceFoundation(frame, capBottom - height, low + Math.Max(0.0, nozzle.OffsetLeftRack), high - Math.Max(0.0, nozzle.OffsetRightRack), width, outward * (back - width / 2.0), racks, grillage, preparation, piles)
        PlacePileScheme(axis, nozzle, frame, racks, grillage, piles)
    End Sub

    ''' <summary>Draws the parts PlacementLastPillar computed (replacing the support's old ones).</summary>
    Public Sub DrawingLastPillar(axis As StructureElement, nozzle As NozzlePillar, fermenters() As SubFermenters,
                                 cabinet As CabinetWallPillar, leftHand As HandPillar, rightHand As HandPillar,
                                 leftPostcard As PostcardPillar, rightPostcard As PostcardPillar,
                                 racks() As RackPillar, grillage As GrillagePillar, preparation As PreparationPillar,
                                 piles() As PilePillar,
                                 objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                                 projectSurface As Topomatic.Sfc.Surface, egSurface As Topomatic.Sfc.Surface,
                                 target As Drawing, templateXml As String)
        Dim drawing As Drawing = ResolveDrawing(target, axis)
        Dim bridgeId As String = axis.IdStructure
        DrawPart(drawing, objects, nozzle, bridgeId, StructureElement.classStructure.NozzlePillar, StructureElement.typeObject.axisNozzle,
                 StructureElement.typeObject.contourNozzleTop, StructureElement.typeObject.contourNozzleBottom, StructureElement.typeObject.modelNozzle)
        If nozzle IsNot Nothing AndAlso nozzle._elementBridgePoint IsNot Nothing AndAlso nozzle._elementBridgePoint.ListPointModel.Values.Any(Function(point) point.Code = "middlePt1") Then
            ReplacePart(drawing, objects, New CreateDwgObject(drawing).createPolyline3D({"middlePt1", "middlePt2", "leftPt2", "leftPt1"}.Select(Function(code) nozzle.getPointByCode(code)).ToList(), True),
                        StructureElement.typeObject.contourNozzleCabinetWall, StructureElement.classStructure.NozzlePillar, JsonConvert.SerializeObject(nozzle), bridgeId)
        End If
        DrawPart(drawing, objects, cabinet, bridgeId, StructureElement.classStructure.CabinetWallPillar, StructureElement.typeObject.axisCabinetWall,
                 StructureElement.typeObject.contourCabinetWallTop, StructureElement.typeObject.contourCabinetWallBottom, StructureElement.typeObject.modelCabinetWall)
        DrawPart(drawing, objects, cabinet, bridgeId, StructureElement.classStructure.CabinetWallPillar, StructureElement.typeObject.lineCabinetWallPlate,
                 StructureElement.typeObject.contourCabinetWallPlateTop, StructureElement.typeObject.contourCabinetWallPlateBottom, StructureElement.typeObject.modelCabinetWallPlate, True)
        DrawPart(drawing, objects, leftHand, bridgeId, StructureElement.classStructure.HandLeftPillar, StructureElement.typeObject.axisLeftHand,
                 StructureElement.typeObject.counterLeftHandTop, StructureElement.typeObject.counterLeftHandBottom, StructureElement.typeObject.modelLeftHand)
        DrawPart(drawing, objects, rightHand, bridgeId, StructureElement.classStructure.HandRightPillar, StructureElement.typeObject.axisRightHand,
                 StructureElement.typeObject.counterRightHandTop, StructureElement.typeObject.counterRightHandBottom, StructureElement.typeObject.modelRightHand)
        DrawPart(drawing, objects, leftPostcard, bridgeId, StructureElement.classStructure.PostcardLeftPillar, StructureElement.typeObject.axisLeftPostcard,
                 StructureElement.typeObject.counterLeftPostcardTop, StructureElement.typeObject.counterLeftPostcardBottom, StructureElement.typeObject.modelLeftPostcard)
        DrawPart(drawing, objects, rightPostcard, bridgeId, StructureElement.classStructure.PostcardRightPillar, StructureElement.typeObject.axisRightPostcard,
                 StructureElement.typeObject.counterRightPostcardTop, StructureElement.typeObject.counterRightPostcardBottom, StructureElement.typeObject.modelRightPostcard)
        DrawCommonParts(drawing, objects, bridgeId, fermenters, racks, grillage, preparation, piles)
        ResendPierWindow(axis, projectSurface, egSurface)
    End Sub

    ''' <summary>
    ''' The support's open pier window («Редактор опоры № N») gets the support's models as drawn now,
    ''' its old ones having left the drawing, as the palette re-sends its open pier windows.
    ''' </summary>
    Friend Shared Sub ResendPierWindow(axis As StructureElement, projectSurface As Topomatic.Sfc.Surface, egSurface As Topomatic.Sfc.Surface)
        Dim host = Topomatic.ApplicationPlatform.ApplicationHost.Current
        Dim number As Integer = Pillar.AxisNumber(axis)
        Dim pierId As String = number.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim window As Topomatic.ApplicationPlatform.IDocumentWindow = Nothing
        If host Is Nothing OrElse host.ActiveProject Is Nothing OrElse Not host.ActiveProject.TryGetWindow(pierId, window) Then Return
        Dim models = New Bridges().getBridgeObjects(axis.DWGEntity).Values.SelectMany(Function(items) items).
            Where(Function(item) TypeOf item.DWGEntity Is DwgModel3DElement AndAlso PillarElement.ReadInteger(item.KeyParameter, "NumberPillar") = number).
            Select(Function(item) DirectCast(item.DWGEntity, DwgModel3DElement))
        BridgeSectionMenu.Messaging.SectionMessageBus.RaiseShowOnWindowAllSectionModels(pierId, DirectCast(axis.DWGEntity, DwgLine), models, projectSurface, egSurface)
    End Sub

    ''' <summary>The support axis in plan with the beams resting on it and the surfaces.</summary>
    Private NotInheritable Class SupportFrame
        Friend Number As Integer
        Friend Origin As Vector2D
        ''' <summary>Unit vector along the support axis, to the right looking along the beams.</summary>
        Friend Along As Vector2D
        ''' <summary>Unit vector across it (Along turned left).</summary>
        Friend Across As Vector2D
        Friend Bearings As New List(Of Tuple(Of BeamI, Vector3D, Integer))()
        Friend LowAlong As Double
        Friend HighAlong As Double
        Friend TopElevation As Double
        Friend BearingElevation As Double
        ''' <summary>+1 or -1: the side across the axis that holds no span (abutments).</summary>
        Friend Outward As Double = 1.0
        ''' <summary>How far outward of the axis the farthest corner of the beam ends lies (NaN without beams).</summary>
        Friend EndFace As Double = Double.NaN
        Friend Ground As Topomatic.Sfc.Surface

        Friend Shared Function Create(axis As StructureElement,
                                      objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                                      projectSurface As Topomatic.Sfc.Surface, egSurface As Topomatic.Sfc.Surface) As SupportFrame
            Dim line = If(axis Is Nothing, Nothing, TryCast(axis.DWGEntity, DwgLine))
            If line Is Nothing OrElse line.Length <= Tolerance Then Throw New InvalidOperationException("Ось опоры не найдена.")
            Dim result As New SupportFrame With {.Number = Pillar.AxisNumber(axis), .Origin = line.StartPoint.Pos, .Ground = egSurface}
            Dim along = line.EndPoint.Pos - line.StartPoint.Pos
            result.Along = along / along.Length
            result.Across = New Vector2D(-result.Along.Y, result.Along.X)
            Dim sides = Pillar.getBeamsPillarByNumber(result.Number, objects)
            Dim spanSide As Double = 0.0
            Dim run As New Vector2D(0.0, 0.0)
            Dim corners As New List(Of Vector3D)()
            For index As Integer = 0 To 1
                For Each element In sides(index).Values
                    Dim beam = element.getBeamI()
                    Dim beamLine = TryCast(element.DWGEntity, DwgLine)
                    If beam Is Nothing OrElse beamLine Is Nothing Then Continue For
                    Dim point As Vector3D = If(index = 0, beamLine.EndPoint, beamLine.StartPoint)
                    Dim other As Vector3D = If(index = 0, beamLine.StartPoint, beamLine.EndPoint)
                    result.Bearings.Add(Tuple.Create(beam, point, index))
                    spanSide += Vector2D.Dot(other.Pos - point.Pos, result.Across)
                    run += beamLine.EndPoint.Pos - beamLine.StartPoint.Pos
                    Dim starts As List(Of Vector3D) = Nothing, ends As List(Of Vector3D) = Nothing
                    If CalculationBeams.restoreElementsBeam(beamLine, beam, starts, ends, CalculationBeams.rectoreBeam.fullBeam) Then corners.AddRange(If(index = 0, ends, starts))
                Next
            Next
            ' Across runs the way the beams do, however the axis line was drawn: the low end of the
            ' support (its left parts) lies on the left looking along the bridge.
            If Vector2D.Dot(run, result.Across) < 0.0 Then
                result.Origin = line.EndPoint.Pos
                result.Along = -result.Along
                result.Across = -result.Across
                spanSide = -spanSide
            End If
            If spanSide > 0.0 Then result.Outward = -1.0
            If corners.Count > 0 Then result.EndFace = corners.Max(Function(corner) result.Outward * Vector2D.Dot(corner.Pos - result.Origin, result.Across))
            If result.Bearings.Count > 0 Then
                result.LowAlong = result.Bearings.Min(Function(item) result.AlongOf(item.Item2.Pos))
                result.HighAlong = result.Bearings.Max(Function(item) result.AlongOf(item.Item2.Pos))
                result.BearingElevation = result.Bearings.Min(Function(item) item.Item2.Z)
                result.TopElevation = result.Bearings.Max(Function(item) item.Item2.Z + item.Item1.height + item.Item1.heightTopPlate)
            Else
                result.LowAlong = AxisMargin
                result.HighAlong = Math.Max(AxisMargin, line.Length - AxisMargin)
                Dim elevation As Double
                Dim middle = (line.StartPoint.Pos + line.EndPoint.Pos) / 2.0
                If Not FuncSurface.getElevationToSurface(projectSurface, middle, elevation) Then elevation = line.StartPoint.Z
                result.TopElevation = elevation
                result.BearingElevation = elevation - 1.5
            End If
            Return result
        End Function

        Friend Function AlongOf(point As Vector2D) As Double
            Return Vector2D.Dot(point - Origin, Along)
        End Function

        Friend Function ToWorld(along As Double, across As Double, z As Double) As Vector3D
            Return New Vector3D(Origin + Me.Along * along + Me.Across * across, z)
        End Function

        ''' <summary>Ground elevation under the plan point (the bearing level less 6 m without ground).</summary>
        Friend Function GroundAt(along As Double, across As Double) As Double
            Dim elevation As Double
            If FuncSurface.getElevationToSurface(Ground, Origin + Me.Along * along + Me.Across * across, elevation) Then Return elevation
            Return BearingElevation - 6.0
        End Function
    End Class

    ''' <summary>Bearing blocks under every beam end; returns the level of their bottoms.</summary>
    Private Shared Function PlaceFermenters(frame As SupportFrame, fermenters() As SubFermenters) As Double
        Dim bottom As Double = frame.BearingElevation - 0.15
        If fermenters Is Nothing OrElse fermenters.Length = 0 Then Return bottom
        Dim index As Integer = 0
        For Each item In fermenters
            If item Is Nothing Then Continue For
            Dim bearing = frame.Bearings.FirstOrDefault(Function(value) value.Item1.numberProlet = item.NumberProlet AndAlso value.Item1.numberRow = item.NumberRow)
            If bearing Is Nothing AndAlso index < frame.Bearings.Count Then bearing = frame.Bearings(index)
            index += 1
            If bearing Is Nothing Then Continue For
            ' DeltaHeight is the height of the widening, not of the pad.
            Dim height As Double = If(item.Height > 0.0, item.Height, 0.15)
            Dim width As Double = If(item.Width > 0.0, item.Width, 0.6)
            Dim length As Double = If(item.Lenght > 0.0, item.Lenght, 0.5)
            Dim along = frame.AlongOf(bearing.Item2.Pos) + item.OffsetX
            Dim across = Vector2D.Dot(bearing.Item2.Pos - frame.Origin, frame.Across) + item.OffsetY
            item.TopElevation = bearing.Item2.Z - Math.Max(0.0, item.DeltaHeightBeam)
            PlaceBox(item, frame, along - width / 2.0, along + width / 2.0, across - length / 2.0, across + length / 2.0, item.TopElevation, item.TopElevation - height, frame.Number)
            bottom = Math.Min(bottom, item.TopElevation - height)
        Next
        Return bottom
    End Function

    ''' <summary>
    ''' Leaves out a grillage or preparation the sub-support's stored options (its axis record) do not have:
    ''' the rebuild hands an empty part for an absent one.
    ''' </summary>
    Private Shared Sub KeepStoredFoundation(axis As StructureElement, number As Integer, ByRef grillage As GrillagePillar, ByRef preparation As PreparationPillar)
        Dim instance = axis.getPillar().ResolveSupportInstance(number)
        If Not instance.PresenceGrillage.GetValueOrDefault() Then grillage = Nothing
        If Not instance.PresencePreparation.GetValueOrDefault() Then preparation = Nothing
    End Sub

    ''' <summary>
    ''' Racks under the cap between low and high along it (its ends less the gaps to the outer racks),
    ''' then the grillage, its preparation and the piles, centred on the cap's middle (middle: its
    ''' offset across the support axis). The grillage and the preparation take the sizes their form
    ''' gives, else defaults.
    ''' </summary>
    Private Shared Sub PlaceFoundation(frame As SupportFrame, capBottom As Double, low As Double, high As Double, capWidth As Double, middle As Double,
                                       racks() As RackPillar, grillage As GrillagePillar, preparation As PreparationPillar, piles() As PilePillar)
        Dim ground As Double = frame.GroundAt((low + high) / 2.0, middle)
        Dim given As GrillagePillar = If(grillage, New GrillagePillar())
        Dim grillageTop As Double = Math.Min(capBottom - 0.5, ground - If(given.Laying > 0.0, given.Laying, 0.5))
        Dim grillageHeight As Double = If(given.Height > 0.0, given.Height, 1.5)
        Dim faces As New List(Of Double)()
        Dim rackList = If(racks, New RackPillar() {}).Where(Function(item) item IsNot Nothing).ToList()
        For index As Integer = 0 To rackList.Count - 1
            Dim rack = rackList(index)
            Dim along As Double = If(rackList.Count = 1, (low + high) / 2.0, low + 0.6 + (high - low - 1.2) * index / (rackList.Count - 1)) + rack.OffsetAxisX
            ' The section's side or diameter («Диаметр / сторона»); a trapezoid (and a custom rack's box) runs
            ' WidthTop along the cap at its top, a trapezoid WidthBottom at its foot.
            Dim width As Double = If(rack.Diameter > 0.0, rack.Diameter, 1.0)
            Dim size As Double = If(rack.RackType = RackPillar.TypeRack.Trapezoidal OrElse rack.RackType = RackPillar.TypeRack.Custom, If(rack.WidthTop > 0.0, rack.WidthTop, 1.0), width)
            Dim sizeBottom As Double = If(rack.RackType = RackPillar.TypeRack.Trapezoidal AndAlso rack.WidthBottom > 0.0, rack.WidthBottom, size)
            Dim bottom As Double = If(grillage IsNot Nothing, grillageTop, frame.GroundAt(along, middle) - Math.Max(0.0, rack.TopSeal))
            If rack.FixedHeight AndAlso rack.Height > 0.0 Then bottom = capBottom - rack.Height
            rack.Height = capBottom - bottom
            rack.Diameter = width
            PlaceBox(rack, frame, along - size / 2.0, along + size / 2.0, middle - width / 2.0, middle + width / 2.0, capBottom, bottom, frame.Number)
            If rack.RackType = RackPillar.TypeRack.Circle OrElse rack.RackType = RackPillar.TypeRack.Octagonal Then
                ' A round (20 sides, as the capture's cylinder) or eight-sided rack stands on its upright axis;
                ' its outline is the ring RackFootprint lays around the axis start.
                Dim points = rack._elementBridgePoint
                points.StartAxisPoint = points.CenterTopPoint
                points.EndAxisPoint = points.CenterBottomPoint
                Dim ring = BridgeGeometry.calculateVertexPolygon(points.StartAxisPoint, width / 2.0, If(rack.RackType = RackPillar.TypeRack.Octagonal, 8, 20), rack.Rotation)
                points.ListPointModel.Clear()
                For point As Integer = 0 To ring.Count - 1
                    points.ListPointModel.Add(point + 1, New PointStructure(ring(point).X, ring(point).Y, ring(point).Z, 0.0, 0.0, points.CenterBottomPoint.Z - ring(point).Z, 0.0, String.Empty))
                Next
            ElseIf rack.RackType = RackPillar.TypeRack.Trapezoidal Then
                ' The foot narrows or widens to WidthBottom along the cap: each end's corners drop by half the difference.
                Dim shift = frame.Along * ((size - sizeBottom) / 2.0)
                For Each point In rack._elementBridgePoint.ListPointModel.Values
                    Dim sign As Double = If(point.Code.EndsWith("1"), -1.0, 1.0)
                    point.dx = sign * shift.X
                    point.dy = sign * shift.Y
                Next
            ElseIf rack.RackType = RackPillar.TypeRack.Custom AndAlso rack.CustomGeometry IsNot Nothing Then
                ' A custom rack's outline is its definition's top ring, dropping to its bottom ring.
                Dim points = rack._elementBridgePoint
                Dim rings = {True, False}.Select(Function(useTop) BridgeCustomRackGeometry.EndRing(rack.CustomGeometry, points.CenterBottomPoint, points.CenterTopPoint, rack.Rotation * 180.0 / Math.PI, useTop)).ToArray()
                points.ListPointModel.Clear()
                For point As Integer = 0 To rings(0).Count - 1
                    Dim top = rings(0)(point), foot = rings(1)(point)
                    points.ListPointModel.Add(point + 1, New PointStructure(top.X, top.Y, top.Z, top.X - foot.X, top.Y - foot.Y, foot.Z - top.Z, 0.0, String.Empty))
                Next
            End If
            faces.AddRange({along - Math.Max(size, sizeBottom) / 2.0, along + Math.Max(size, sizeBottom) / 2.0})
        Next
        If grillage Is Nothing Then Return
        Dim grillageWidth As Double = If(grillage.Width > 0.0, grillage.Width, Math.Max(capWidth + 1.0, 3.0))
        Dim firstEnd As Double = If(faces.Count > 0 AndAlso grillage.OffsetLeftRack > 0.0, faces.Min() - grillage.OffsetLeftRack, low - 0.5)
        Dim secondEnd As Double = If(faces.Count > 0 AndAlso grillage.OffsetRightRack > 0.0, faces.Max() + grillage.OffsetRightRack, high + 0.5)
        PlaceBox(grillage, frame, firstEnd, secondEnd, middle - grillageWidth / 2.0, middle + grillageWidth / 2.0, grillageTop, grillageTop - grillageHeight, frame.Number)
        grillage.BottomElevation = grillageTop - grillageHeight
        If preparation IsNot Nothing Then
            Dim margin As Double = If(preparation.Offset > 0.0, preparation.Offset, 0.1)
            PlaceBox(preparation, frame, firstEnd - margin, secondEnd + margin, middle - grillageWidth / 2.0 - margin, middle + grillageWidth / 2.0 + margin,
                     grillage.BottomElevation, grillage.BottomElevation - If(preparation.Height > 0.0, preparation.Height, 0.1), frame.Number)
        End If
        Dim pileList = If(piles, New PilePillar() {}).Where(Function(item) item IsNot Nothing).ToList()
        If pileList.Count = 0 Then Return
        Dim columns As Integer = Math.Max(1, pileList.Max(Function(item) item.NumberColumn))
        Dim rows As Integer = Math.Max(1, pileList.Max(Function(item) item.NumberRow))
        For index As Integer = 0 To pileList.Count - 1
            Dim pile = pileList(index)
            Dim column As Integer = If(pile.NumberColumn > 0, pile.NumberColumn, index + 1)
            Dim row As Integer = If(pile.NumberRow > 0, pile.NumberRow, 1)
            Dim along As Double = If(columns = 1, (low + high) / 2.0, low + (high - low) * (column - 1) / (columns - 1)) + pile.OffsetX
            Dim across As Double = middle + If(rows = 1, 0.0, -grillageWidth / 2.0 + 0.75 + (grillageWidth - 1.5) * (row - 1) / (rows - 1)) + pile.OffsetY
            Dim height As Double = If(pile.Height > 0.0, pile.Height, 12.0)
            pile.TopElevation = grillage.BottomElevation + Math.Max(0.0, pile.TopSeal)
            pile.BottomElevation = pile.TopElevation - height
            pile.Height = height
            Dim size As Double = If(pile.Type = PilePillar.TypePile.Drilling, If(pile.Diameter > 0.0, pile.Diameter, 1.0), If(pile.Width > 0.0, pile.Width, 0.35))
            If pile.Type = PilePillar.TypePile.Drilling Then pile.Diameter = size Else pile.Width = size
            PlaceBox(pile, frame, along - size / 2.0, along + size / 2.0, across - size / 2.0, across + size / 2.0, pile.TopElevation, pile.BottomElevation, frame.Number)
            pile.Rotation = Math.Atan2(frame.Along.Y, frame.Along.X)
        Next
    End Sub

    ''' <summary>
    ''' Piles of the support's active scheme (by intervals or under the racks) stand where
    ''' PileLayoutCalculator puts them on the grillage or the cap, with their offsets from its edges;
    ''' each pile's outline is laid around its calculated head.
    ''' </summary>
    Private Shared Sub PlacePileScheme(axis As StructureElement, cap As PillarElement, frame As SupportFrame, racks() As RackPillar,
                                       grillage As GrillagePillar, piles() As PilePillar)
        Dim support As Pillar = axis.getPillar()
        Dim pileList = If(piles, New PilePillar() {}).Where(Function(item) item IsNot Nothing).ToArray()
        If support Is Nothing OrElse pileList.Length = 0 OrElse Not PileTemplateResolver.IsActiveV1(support.PileLayout) Then Return
        Dim rackMap = If(racks, New RackPillar() {}).Where(Function(item) item IsNot Nothing).ToDictionary(Function(item) item.Number)
        PileLayoutCalculator.Calculate(support.PileLayout, cap._elementBridgePoint, grillage, grillage IsNot Nothing, rackMap, support.PileInRack, pileList)
        For Each pile In pileList
            Dim axisPoints = pile._elementBridgePoint
            Dim along As Double = frame.AlongOf(axisPoints.CenterTopPoint.Pos)
            Dim across As Double = Vector2D.Dot(axisPoints.CenterTopPoint.Pos - frame.Origin, frame.Across)
            Dim half As Double = If(pile.Type = PilePillar.TypePile.Drilling, pile.Diameter, pile.Width) / 2.0
            PlaceBox(pile, frame, along - half, along + half, across - half, across + half, pile.TopElevation, pile.BottomElevation, frame.Number)
            pile._elementBridgePoint.StartAxisPoint = axisPoints.StartAxisPoint
            pile._elementBridgePoint.EndAxisPoint = axisPoints.EndAxisPoint
            pile._elementBridgePoint.CenterBottomPoint = axisPoints.CenterBottomPoint
            ' An inclined pile's bottom outline lies around its foot.
            For Each point In pile._elementBridgePoint.ListPointModel.Values
                point.dx = axisPoints.CenterTopPoint.X - axisPoints.CenterBottomPoint.X
                point.dy = axisPoints.CenterTopPoint.Y - axisPoints.CenterBottomPoint.Y
            Next
        Next
    End Sub

    ''' <summary>
    ''' Fills a part's points as a box in the support frame: the axis along the part's centre
    ''' line, the centre top and bottom, and the outline leftPt1, leftPt2, rightPt2, rightPt1 with
    ''' its drop to the bottom (bottom point = X - dx, Y - dy, Z + dz). The left side runs from the
    ''' first end to the second at leftSide, the right side at rightSide; the ends lie along the
    ''' support axis, or across it for a part that runs away from the axis (acrossWise, the wing
    ''' walls). A middle side adds middlePt2 and middlePt1 to the ends, a line parallel to the sides.
    ''' </summary>
    Private Shared Sub PlaceBox(part As PillarElement, frame As SupportFrame, firstEnd As Double, secondEnd As Double,
                                leftSide As Double, rightSide As Double, top As Double, bottom As Double, number As Integer,
                                Optional acrossWise As Boolean = False, Optional middleSide As Double = Double.NaN)
        If part Is Nothing Then Return
        If bottom >= top Then bottom = top - 0.1
        part.NumberPillar = number
        Dim toWorld As Func(Of Double, Double, Double, Vector3D) = Function(atEnd, atSide, z) If(acrossWise, frame.ToWorld(atSide, atEnd, z), frame.ToWorld(atEnd, atSide, z))
        Dim points As New PointsCollections()
        Dim sideMiddle As Double = (leftSide + rightSide) / 2.0
        Dim endMiddle As Double = (firstEnd + secondEnd) / 2.0
        points.StartAxisPoint = toWorld(firstEnd, sideMiddle, top)
        points.EndAxisPoint = toWorld(secondEnd, sideMiddle, top)
        points.CenterTopPoint = toWorld(endMiddle, sideMiddle, top)
        points.CenterBottomPoint = toWorld(endMiddle, sideMiddle, bottom)
        Dim corners As New List(Of Tuple(Of Double, Double, String)) From {
            Tuple.Create(firstEnd, leftSide, "leftPt1"), Tuple.Create(secondEnd, leftSide, "leftPt2"),
            Tuple.Create(secondEnd, rightSide, "rightPt2"), Tuple.Create(firstEnd, rightSide, "rightPt1")}
        If Not Double.IsNaN(middleSide) Then
            corners.Insert(2, Tuple.Create(secondEnd, middleSide, "middlePt2"))
            corners.Add(Tuple.Create(firstEnd, middleSide, "middlePt1"))
        End If
        For index As Integer = 0 To corners.Count - 1
            Dim corner = toWorld(corners(index).Item1, corners(index).Item2, top)
            points.ListPointModel.Add(index + 1, New PointStructure(corner.X, corner.Y, top, 0.0, 0.0, bottom - top, 0.0, corners(index).Item3))
        Next
        part._elementBridgePoint = points
    End Sub

    ''' <summary>The parts every support has below the cap.</summary>
    Private Shared Sub DrawCommonParts(drawing As Drawing, objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)), bridgeId As String, fermenters() As SubFermenters, racks() As RackPillar,
                                       grillage As GrillagePillar, preparation As PreparationPillar, piles() As PilePillar)
        For Each item In If(fermenters, New SubFermenters() {})
            DrawPart(drawing, objects, item, bridgeId, StructureElement.classStructure.SubFermenters, StructureElement.typeObject.axisSubFermenters,
                     StructureElement.typeObject.counterSubFermentersTop, StructureElement.typeObject.counterSubFermentersBottom, StructureElement.typeObject.modelSubFermenters)
        Next
        For Each item In If(racks, New RackPillar() {})
            DrawPart(drawing, objects, item, bridgeId, StructureElement.classStructure.RackPillar, StructureElement.typeObject.axisRack,
                     StructureElement.typeObject.counterRackTop, StructureElement.typeObject.counterRackBottom, StructureElement.typeObject.modelRack)
        Next
        DrawPart(drawing, objects, grillage, bridgeId, StructureElement.classStructure.GrillagePillar, StructureElement.typeObject.axisGrillage,
                 StructureElement.typeObject.counterGrillageTop, StructureElement.typeObject.counterGrillageBottom, StructureElement.typeObject.modelGrillage)
        DrawPart(drawing, objects, preparation, bridgeId, StructureElement.classStructure.PreparationPillar, StructureElement.typeObject.axisPreparation,
                 StructureElement.typeObject.counterPreparationTop, StructureElement.typeObject.counterPreparationBottom, StructureElement.typeObject.modelPreparation)
        For Each item In If(piles, New PilePillar() {})
            DrawPart(drawing, objects, item, bridgeId, StructureElement.classStructure.PilePillar, StructureElement.typeObject.axisPile,
                     StructureElement.typeObject.counterPileTop, StructureElement.typeObject.counterPileBottom, StructureElement.typeObject.modelPile)
        Next
    End Sub

    ''' <summary>
    ''' A part's axis, top and bottom outlines and body, each tagged with the part's parameters; with
    ''' second, those of its second outline (the axis from middlePt1 to middlePt2).
    ''' </summary>
    Private Shared Sub DrawPart(drawing As Drawing, objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)), part As PillarElement, bridgeId As String, classObject As StructureElement.classStructure,
                                axisRole As StructureElement.typeObject, topRole As StructureElement.typeObject,
                                bottomRole As StructureElement.typeObject, modelRole As StructureElement.typeObject,
                                Optional second As Boolean = False)
        If part Is Nothing OrElse part._elementBridgePoint Is Nothing Then Return
        Dim points = part._elementBridgePoint
        Dim outline = If(second, points.ListPointSecondModel, points.ListPointModel)
        If outline Is Nothing OrElse outline.Count < 3 Then Return
        Dim key As String = JsonConvert.SerializeObject(part)
        ReplacePart(drawing, objects, If(second, New DwgLine() With {.StartPoint = part.getPointByCodeSecond("middlePt1"), .EndPoint = part.getPointByCodeSecond("middlePt2")},
                                         New DwgLine() With {.StartPoint = points.StartAxisPoint, .EndPoint = points.EndAxisPoint}),
                  axisRole, classObject, key, bridgeId)
        Dim topPoints = outline.OrderBy(Function(pair) pair.Key).Select(Function(pair) New Vector3D(pair.Value.X, pair.Value.Y, pair.Value.Z)).ToList()
        Dim bottomPoints = outline.OrderBy(Function(pair) pair.Key).Select(Function(pair) New Vector3D(pair.Value.X - pair.Value.dx, pair.Value.Y - pair.Value.dy, pair.Value.Z + pair.Value.dz)).ToList()
        Dim creator As New CreateDwgObject(drawing)
        ReplacePart(drawing, objects, creator.createPolyline3D(topPoints, True), topRole, classObject, key, bridgeId)
        ReplacePart(drawing, objects, creator.createPolyline3D(bottomPoints, True), bottomRole, classObject, key, bridgeId)
        Dim model As DwgModel3DElement
        Dim pile = TryCast(part, PilePillar)
        Dim rack = TryCast(part, RackPillar)
        If pile IsNot Nothing Then
            ' Along the pile's axis: its head to its (calculated) foot.
            model = PileModel.CreatePreviewModel(pile, Nothing, Nothing)
        ElseIf rack IsNot Nothing AndAlso rack.RackType = RackPillar.TypeRack.Custom AndAlso rack.CustomGeometry IsNot Nothing Then
            model = New DwgModel3DElement()
            RackModel.ApplyCustomRackGeometry(model, rack.CustomGeometry, points.CenterBottomPoint, points.CenterTopPoint, rack.Rotation * 180.0 / Math.PI)
        ElseIf rack IsNot Nothing AndAlso (rack.RackType = RackPillar.TypeRack.Circle OrElse rack.RackType = RackPillar.TypeRack.Octagonal) Then
            ' Built as the pier form's capture builds it (SupportFrontCaptureBuilder.AddRacks), turned as its ring.
            model = New DwgModel3DElement() With {.Position = points.CenterBottomPoint, .Rotation = rack.Rotation}
            model.Element = New StaticSolidElement(modelRole.ToString(), "SmdxElement", New ImProperties(),
                                                   Brep.Tools.Cylinder(rack.Diameter / 2.0, rack.Diameter / 2.0, rack.Height + rack.TopSeal, outline.Count), New ImDocuments())
        Else
            Dim shell = CreateDwgObject.CreateLoftShell(topPoints, bottomPoints)
            If shell Is Nothing Then Throw New InvalidOperationException("Не удалось построить 3D-модель элемента опоры.")
            model = New DwgModel3DElement() With {.Position = bottomPoints(0)}
            model.Element = New StaticSolidElement(modelRole.ToString(), "SmdxElement", New ImProperties(), shell, New ImDocuments()) With {.Origin = bottomPoints(0)}
        End If
        ReplacePart(drawing, objects, model, modelRole, classObject, key, bridgeId)
    End Sub

    ''' <summary>
    ''' Adds a part's entity with its record. An earlier entity of the same logical part (same
    ''' support, sub-support, role and member) leaves the drawing and the map, and the new record
    ''' takes its element id.
    ''' </summary>
    Private Shared Sub ReplacePart(drawing As Drawing, objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                                   entity As DwgEntity, role As StructureElement.typeObject, classObject As StructureElement.classStructure,
                                   keyParameter As String, bridgeId As String)
        Dim record As New StructureElement(RecordLabel, classObject, role, StructureElement.GetDescription(role), keyParameter,
                                           bridgeId, NewId(), String.Empty, String.Empty) With {.ClassBridgeObject = StructureElement.classBridge.Pillars}
        Dim identity As String = Nothing
        Dim items As List(Of StructureElement) = Nothing
        If objects IsNot Nothing AndAlso objects.TryGetValue(role, items) AndAlso items IsNot Nothing AndAlso
           SupportRelayoutReconciler.TryGetLogicalIdentity(record, identity) Then
            For Each item In items.ToList()
                Dim other As String = Nothing
                If item Is Nothing OrElse Not String.Equals(item.IdStructure, bridgeId, StringComparison.Ordinal) OrElse
                   Not SupportRelayoutReconciler.TryGetLogicalIdentity(item, other) OrElse
                   Not String.Equals(other, identity, StringComparison.Ordinal) Then Continue For
                If Not String.IsNullOrWhiteSpace(item.IdElement) Then record.IdElement = item.IdElement
                If item.DWGEntity IsNot Nothing AndAlso drawing.ActiveSpace.Entities.Contains(item.DWGEntity) Then drawing.ActiveSpace.Entities.Remove(item.DWGEntity)
                items.Remove(item)
            Next
        End If
        drawing.ActiveSpace.Add(entity)
        record.DWGEntity = entity
        WriteRecord(record, StructureElement.GetDescription(role))
    End Sub

    Private Function ResolveDrawing(target As Drawing, axis As StructureElement) As Drawing
        If target IsNot Nothing Then Return target
        If ActivDocument IsNot Nothing Then Return ActivDocument
        If axis IsNot Nothing AndAlso axis.DWGEntity IsNot Nothing AndAlso axis.DWGEntity.Drawing IsNot Nothing Then Return axis.DWGEntity.Drawing
        Throw New InvalidOperationException("Чертёж сооружения не найден.")
    End Function

#End Region

#Region "Records"

    ''' <summary>Adds the entity to the drawing with its record (and style when loaded).</summary>
    Private Shared Sub AddTagged(drawing As Drawing, entity As DwgEntity, role As StructureElement.typeObject,
                                 classObject As StructureElement.classStructure, keyParameter As String, bridgeId As String,
                                 styles As Dictionary(Of StructureElement.typeObject, ProjectCivilStructuresStyle))
        drawing.ActiveSpace.Add(entity)
        Dim record As New StructureElement(RecordLabel, classObject, role, StructureElement.GetDescription(role), keyParameter,
                                           bridgeId, NewId(), String.Empty, String.Empty)
        record.DWGEntity = entity
        WriteRecord(record, StructureElement.GetDescription(role))
        Dim style As ProjectCivilStructuresStyle = Nothing
        If styles IsNot Nothing AndAlso styles.TryGetValue(role, style) Then style.setObjectStyle(entity)
    End Sub

    Private Shared Sub WriteRecord(record As StructureElement, what As String, Optional note As String = "")
        If Not FuncXRecords.setXRecords(record.DWGEntity, StructureElement.tableXRecords.PROJECT_STRUCTURES, record, note) Then
            Throw New InvalidOperationException("Не удалось сохранить данные " & what & ".")
        End If
    End Sub

    ''' <summary>
    ''' Removes the records of the roles from the drawing and the map, except the entities kept
    ''' for reuse (those stay in the drawing and leave the map).
    ''' </summary>
    Private Shared Sub RemoveRoles(drawing As Drawing, objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                                   keep As HashSet(Of DwgEntity), ParamArray roles As StructureElement.typeObject())
        For Each role In roles
            Dim items As List(Of StructureElement) = Nothing
            If Not objects.TryGetValue(role, items) Then Continue For
            If items IsNot Nothing Then
                For Each item In items
                    If item Is Nothing OrElse item.DWGEntity Is Nothing OrElse keep.Contains(item.DWGEntity) Then Continue For
                    If drawing.ActiveSpace.Entities.Contains(item.DWGEntity) Then drawing.ActiveSpace.Entities.Remove(item.DWGEntity)
                Next
            End If
            objects.Remove(role)
        Next
    End Sub

    Private Shared Function NewId() As String
        Return Guid.NewGuid().ToString()
    End Function

    Private Shared Function Distinct(points As List(Of Vector3D)) As List(Of Vector3D)
        Dim result As New List(Of Vector3D)()
        For Each point In points
            If result.Count > 0 AndAlso (result(result.Count - 1) - point).Length <= 0.000001 Then Continue For
            If result.Count > 0 AndAlso (result(0) - point).Length <= 0.000001 Then Continue For
            result.Add(point)
        Next
        Return result
    End Function

#End Region

    ''' <summary>A row path in plan measured by its length from the first vertex.</summary>
    Private NotInheritable Class RowPath
        Private ReadOnly _points As List(Of Vector2D)
        Private ReadOnly _measures As New List(Of Double)()

        Friend Sub New(points As List(Of Vector2D))
            _points = New List(Of Vector2D)()
            For Each point In points
                If _points.Count > 0 AndAlso (_points(_points.Count - 1) - point).Length <= Tolerance Then Continue For
                _points.Add(point)
            Next
            If _points.Count < 2 Then Throw New InvalidOperationException("Траектория ряда вырождена.")
            _measures.Add(0.0)
            For index As Integer = 1 To _points.Count - 1
                _measures.Add(_measures(index - 1) + (_points(index) - _points(index - 1)).Length)
            Next
        End Sub

        ''' <summary>The point at a measure; beyond the ends the end segments are extended.</summary>
        Friend Function PointAt(measure As Double) As Vector2D
            Dim segment As Integer = _points.Count - 2
            For index As Integer = 1 To _points.Count - 1
                If measure <= _measures(index) Then
                    segment = index - 1
                    Exit For
                End If
            Next
            Dim direction = _points(segment + 1) - _points(segment)
            Dim length = direction.Length
            Return _points(segment) + direction * ((measure - _measures(segment)) / length)
        End Function

        ''' <summary>Sets the vertices of polyline to the path between two measures.</summary>
        Friend Sub CopyTo(polyline As DwgPolyline, low As Double, high As Double)
            polyline.Clear()
            polyline.Add(New BugleVector2D(PointAt(low), 0.0))
            For index As Integer = 0 To _points.Count - 1
                If _measures(index) > low AndAlso _measures(index) < high Then polyline.Add(New BugleVector2D(_points(index), 0.0))
            Next
            polyline.Add(New BugleVector2D(PointAt(high), 0.0))
        End Sub

        ''' <summary>
        ''' Measure where the infinite line through a and b crosses the path (its end segments
        ''' extended), the nearest to the hint, or the first when none is given.
        ''' </summary>
        Friend Function Cross(a As Vector2D, b As Vector2D, hint As Double?, ByRef measure As Double) As Boolean
            Dim lineDirection = b - a
            If lineDirection.Length <= Tolerance Then Return False
            Dim found As Boolean = False
            For index As Integer = 0 To _points.Count - 2
                Dim p = _points(index)
                Dim d = _points(index + 1) - p
                Dim denominator As Double = d.X * lineDirection.Y - d.Y * lineDirection.X
                If Math.Abs(denominator) <= Tolerance Then Continue For
                Dim w = a - p
                Dim t As Double = (w.X * lineDirection.Y - w.Y * lineDirection.X) / denominator
                Dim lowLimit As Double = If(index = 0, -LineExtension / d.Length, 0.0)
                Dim highLimit As Double = If(index = _points.Count - 2, 1.0 + LineExtension / d.Length, 1.0)
                If t < lowLimit - Tolerance OrElse t > highLimit + Tolerance Then Continue For
                Dim candidate As Double = _measures(index) + t * d.Length
                If Not found OrElse (hint.HasValue AndAlso Math.Abs(candidate - hint.Value) < Math.Abs(measure - hint.Value)) Then
                    measure = candidate
                    found = True
                    If Not hint.HasValue Then Exit For
                End If
            Next
            Return found
        End Function
    End Class

End Class
