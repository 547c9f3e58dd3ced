' Builds concrete infill cells for bridge beams and swaps them into the drawing in place of the
' elements from the previous build. Type 1 cells fill the gap between the facing top plate edges
' of two neighbouring beams; type 2 cells cover the beam ends over a support. Build stages type 1
' cells per interval and collects end cells, which StageEndRuns chains across each support into
' aggregated contours. Every cell becomes five linked StructureElement records: an axis line, top
' and bottom contours, a validated solid and a plan entity. All geometry is computed in memory
' first; Commit alone changes the drawing, adding new entities before detaching old ones and
' compensating if any step throws.
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities
Imports Newtonsoft.Json.Linq

''' <summary>
''' Строит участки омоноличивания между плитами верха балок в рамках
''' существующей транзакции кнопки. Не управляет транзакцией и не делает
''' CorrectTransaction.
''' </summary>
Public NotInheritable Class BridgeMonolithBuilder

    ''' <summary>
    ''' The constructor is private because every member is Shared and the type is never
    ''' instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' ApplySemanticLayer creates this layer with color index 5 if it is missing and keeps it
    ''' hidden.
    ''' </summary>
    Private Const AxisLayerName As String = "ИССО-П_Участок омоноличивания балок (ось)"
    ''' <summary>
    ''' The top and bottom contour polylines share this layer, which is also kept hidden.
    ''' </summary>
    Private Const AuxiliaryLayerName As String = "ИССО-П_Участок омоноличивания балок"

    ''' <summary>
    ''' These are the five element kinds each cell produces. CollectExisting gathers every previous
    ''' element of these kinds, so a rebuild replaces all of them, including cells whose interval is
    ''' now disabled.
    ''' </summary>
    Private Shared ReadOnly MonolithTypes As StructureElement.typeObject() = {StructureElement.typeObject.axisSiteMonolitBeams,
        StructureElement.typeObject.counterSiteMonolitBeamsTop,
        StructureElement.typeObject.counterSiteMonolitBeamsBottom,
        StructureElement.typeObject.hatchSiteMonolitBeams,
        StructureElement.typeObject.modelSiteMonolitBeams}

    ''' <summary>
    ''' Полностью проверяет геометрию и наборы данных, затем заменяет
    ''' предыдущий результат. Исключение означает отсутствие каких-либо
    ''' изменений.
    ''' </summary>
    Public Shared Sub Build(
        drawing As Topomatic.Dwg.Drawing,
        bridgeId As String,
        beams As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement)),
        objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
        parameters As BridgeMonolithParameters,
        Optional templateXml As String = "")

        ' The guards run before any staging, so invalid arguments fail without touching the
        ' drawing.
        If drawing Is Nothing OrElse drawing.ActiveSpace Is Nothing Then _
            Throw New ArgumentNullException(NameOf(drawing))
        If String.IsNullOrWhiteSpace(bridgeId) Then _
            Throw New ArgumentException("Идентификатор сооружения не задан.", NameOf(bridgeId))

        ' Validation and all the staging below produce only in-memory objects. An exception
        ' anywhere before Commit therefore leaves the drawing unchanged.
        BridgeMonolithGeometry.Validate(parameters, beams)

        Dim layouts As List(Of BridgeMonolithIntervalGeometry) = BridgeMonolithGeometry.GetIntervals(beams)
        ' ToDictionary throws on a duplicate interval Id. The lookup inside the loop throws
        ' KeyNotFoundException if a parameter set names an Id that GetIntervals did not produce.
        ' Both cases abort before Commit.
        Dim layoutsById As Dictionary(Of String, BridgeMonolithIntervalGeometry) =
            layouts.ToDictionary(Function(item) item.Id, StringComparer.Ordinal)
        Dim staged As New List(Of StagedElement)()
        Dim endCells As New List(Of EndCellGeometry)()

        ' Intervals are processed by span, then by left row number, so the staged type 1 cells and
        ' the collected end cells follow that order. End cells are only collected here, because
        ' cells of neighbouring intervals and of both sides of a support may still merge.
        For Each settings As BridgeMonolithIntervalParameters In parameters.Intervals.OrderBy(Function(value) value.SpanNumber).ThenBy(Function(value) value.LeftRowNumber)
            Dim layout As BridgeMonolithIntervalGeometry = layoutsById(settings.Id)
            ' A disabled type produces nothing, so an interval with all three flags off
            ' contributes no elements.
            If settings.Type1Enabled Then staged.AddRange(StageType1(bridgeId, layout, settings))
            If settings.StartEnabled Then endCells.Add(CreateEndCellGeometry(layout, settings, BridgeMonolithEndPosition.Start))
            If settings.EndEnabled Then endCells.Add(CreateEndCellGeometry(layout, settings, BridgeMonolithEndPosition.Finish))
        Next
        ' StageEndRuns needs the complete set of end cells, so it runs after the loop.
        staged.AddRange(StageEndRuns(bridgeId, endCells))
        ' Axis and contour entities are hidden while still detached from the drawing;
        ' ApplySemanticLayer repeats this after they are added.
        HideAuxiliaryPlanEntities(staged)

        ' Old elements are only collected here; Commit removes them after every new element has
        ' been added.
        Dim existing As List(Of StructureElement) = CollectExisting(objects)
        Commit(drawing, staged, existing, templateXml)
    End Sub

    ''' <summary>
    ''' Builds the type 1 cell over the length where both beams carry a top plate. Row 0 of each
    ''' grid lies at the start station and row 1 at the end station. Each row holds the left beam's
    ''' gap edge point followed by the right beam's gap edge point.
    ''' </summary>
    Private Shared Function StageType1(
        bridgeId As String,
        layout As BridgeMonolithIntervalGeometry,
        settings As BridgeMonolithIntervalParameters) As List(Of StagedElement)

        Dim leftBeamFrame As BeamFrame = BeamFrame.Create(layout.LeftBeam, layout.LeftAxis)
        Dim rightBeamFrame As BeamFrame = BeamFrame.Create(layout.RightBeam, layout.RightAxis)
        ' Flipping Oy makes each frame's positive lateral direction point from the left beam
        ' toward the right beam. The left beam's PositiveSideWidth and the right beam's
        ' NegativeSideWidth are then the plate edges that face the gap.
        OrientFramesTowardOrderedNeighbour(layout, leftBeamFrame, rightBeamFrame)
        ' Steel beams of a set may expose different top plate thicknesses;
        ' the fixed thickness is kept on the beam's upwards normal instead.
        Dim leftFixedThickness As Double = If(settings.Type1AutomaticThickness, layout.LeftBeam.heightTopPlate, settings.Type1Thickness)
        Dim rightFixedThickness As Double = If(settings.Type1AutomaticThickness, layout.RightBeam.heightTopPlate, settings.Type1Thickness)

        ' Stations are startLenghtMonolith from the beam start and Length minus endLenghtMonolith
        ' from the far end; for example, Length 30 with 0.5 and 0.7 gives stations 0.5 and 29.3.
        ' The right beam's width is negated because its edge lies on its negative Oy side.
        ' TopPoint clamps stations to 0..Length.
        Dim top As New List(Of List(Of Vector3D)) From {
            New List(Of Vector3D) From {
                leftBeamFrame.TopPoint(layout.LeftBeam.startLenghtMonolith,
                    leftBeamFrame.PositiveSideWidth(layout.LeftBeam)),
                rightBeamFrame.TopPoint(layout.RightBeam.startLenghtMonolith,
                    -rightBeamFrame.NegativeSideWidth(layout.RightBeam))
            },
            New List(Of Vector3D) From {
                leftBeamFrame.TopPoint(leftBeamFrame.Length - layout.LeftBeam.endLenghtMonolith,
                    leftBeamFrame.PositiveSideWidth(layout.LeftBeam)),
                rightBeamFrame.TopPoint(rightBeamFrame.Length - layout.RightBeam.endLenghtMonolith,
                    -rightBeamFrame.NegativeSideWidth(layout.RightBeam))
            }
        }
        ' With Type1FollowBeamEnds off, each end of the gap is squared to the plate edges instead
        ' of following the two beams' own end stations.
        If Not settings.Type1FollowBeamEnds Then AlignGapEndsPerpendicular(top)
        ' This check runs after alignment, because squaring can move a corner past the plate zone
        ' or reverse a side. In that case it throws rather than produce a twisted solid.
        ValidateType1PlateBounds(top, leftBeamFrame, rightBeamFrame,
                                 layout.LeftBeam.startLenghtMonolith, layout.LeftBeam.endLenghtMonolith,
                                 layout.RightBeam.startLenghtMonolith, layout.RightBeam.endLenghtMonolith,
                                 layout)
        ' Each bottom corner lies below its top corner along that beam's Oz, lowered by that
        ' beam's thickness. For example, a top point at height 1.2 with thickness 0.2 gives a
        ' bottom point at 1.0 when Oz is vertical.
        Dim bottom As New List(Of List(Of Vector3D)) From {
            New List(Of Vector3D) From {top(0)(0) - leftBeamFrame.Oz * leftFixedThickness,
                top(0)(1) - rightBeamFrame.Oz * rightFixedThickness},
            New List(Of Vector3D) From {top(1)(0) - leftBeamFrame.Oz * leftFixedThickness,
                top(1)(1) - rightBeamFrame.Oz * rightFixedThickness}
        }
        ' The default strip flags do not matter here, because type 1 cells persist their points in
        ' the four-corner layout.
        Return StageCell(bridgeId, layout, settings, BridgeMonolithSectionType.BetweenBeamPlates,
            BridgeMonolithEndPosition.None, top, bottom)
    End Function

    Private Shared Function StageEnd(
        bridgeId As String,
        layout As BridgeMonolithIntervalGeometry,
        settings As BridgeMonolithIntervalParameters,
        position As BridgeMonolithEndPosition) As List(Of StagedElement)

        Dim cell As EndCellGeometry = CreateEndCellGeometry(layout, settings, position)
        Return StageCell(bridgeId, layout, settings, BridgeMonolithSectionType.BeamEnd, position,
                         cell.Top, cell.Bottom, cell.HasLeftStrip, cell.HasRightStrip)
    End Function

    ''' <summary>
    ''' Computes the type 2 cell at the start or finish of an interval as two rows across the
    ''' bridge. Row 0 lies at the smaller station and row 1 at the larger. Each row runs from the
    ''' left beam's strip point, over both gap edges, to the right beam's strip point. The bottom
    ''' rows hang below by each beam's own thickness. The result stays geometry-only, so that runs
    ''' can be aggregated before staging.
    ''' </summary>
    Private Shared Function CreateEndCellGeometry(
        layout As BridgeMonolithIntervalGeometry,
        settings As BridgeMonolithIntervalParameters,
        position As BridgeMonolithEndPosition) As EndCellGeometry

        Dim leftFrame As BeamFrame = BeamFrame.Create(layout.LeftBeam, layout.LeftAxis)
        Dim rightFrame As BeamFrame = BeamFrame.Create(layout.RightBeam, layout.RightAxis)
        OrientFramesTowardOrderedNeighbour(layout, leftFrame, rightFrame)
        Dim isStart As Boolean = position = BridgeMonolithEndPosition.Start
        Dim automaticLength As Boolean = If(isStart, settings.StartAutomaticLength, settings.EndAutomaticLength)
        Dim fixedLength As Double = If(isStart, settings.StartLength, settings.EndLength)
        Dim automaticThickness As Boolean = If(isStart, settings.StartAutomaticThickness, settings.EndAutomaticThickness)
        Dim fixedThickness As Double = If(isStart, settings.StartThickness, settings.EndThickness)
        ' Negative end-zone lengths are treated as zero. With automatic length each beam uses its
        ' own end zone, so left 0.6 and right 0.8 give runs of different length. A fixed length is
        ' shared by both beams.
        Dim leftLimit As Double = Math.Max(0.0, If(isStart, layout.LeftBeam.startLenghtMonolith, layout.LeftBeam.endLenghtMonolith))
        Dim rightLimit As Double = Math.Max(0.0, If(isStart, layout.RightBeam.startLenghtMonolith, layout.RightBeam.endLenghtMonolith))
        Dim leftRunLength As Double = If(automaticLength, leftLimit, fixedLength)
        Dim rightRunLength As Double = If(automaticLength, rightLimit, fixedLength)
        ' Beams ending in one support do not share a common top plate. Their
        ' keyway thickness is therefore taken from each beam independently.
        Dim leftThickness As Double = If(automaticThickness, layout.LeftBeam.heightTopPlate, fixedThickness)
        Dim rightThickness As Double = If(automaticThickness, layout.RightBeam.heightTopPlate, fixedThickness)
        ' Only the outermost beams of the set extend the cell across their whole plate to the far
        ' plate edge. Inner beams stop on their axis (offset 0), where the neighbouring interval's
        ' cell continues; CanAppendEndCell later matches that shared axis point.
        Dim leftStripWidth As Double = If(layout.LeftIndex = 0, -leftFrame.NegativeSideWidth(layout.LeftBeam), 0.0)
        Dim rightStripWidth As Double = If(layout.RightIndex = layout.BeamCount - 1, rightFrame.PositiveSideWidth(layout.RightBeam), 0.0)
        Dim leftOutsideWidth As Double = leftFrame.PositiveSideWidth(layout.LeftBeam)
        Dim rightOutsideWidth As Double = -rightFrame.NegativeSideWidth(layout.RightBeam)
        ' Start cells run from station 0 up to the run length; finish cells run from Length minus
        ' the run length to Length. For example, Length 24 and run 1.5 give 22.5..24 for a finish
        ' cell.
        Dim leftStart As Double = If(isStart, 0.0, leftFrame.Length - leftRunLength)
        Dim rightStart As Double = If(isStart, 0.0, rightFrame.Length - rightRunLength)
        Dim leftEnd As Double = If(isStart, leftRunLength, leftFrame.Length)
        Dim rightEnd As Double = If(isStart, rightRunLength, rightFrame.Length)
        ' A side whose run is no longer than 1e-6 loses its strip point, so rows shrink from four
        ' points to three. That side's gap edge point is still kept, even though its two rows then
        ' coincide there.
        Dim hasLeftPlate As Boolean = leftRunLength > 0.000001
        Dim hasRightPlate As Boolean = rightRunLength > 0.000001
        If Not hasLeftPlate AndAlso Not hasRightPlate Then _
            Throw New InvalidOperationException("Концевой участок омоноличивания типа 2 имеет нулевую длину с обеих сторон.")
        ' topOutline collects the row at the first station and bottomOutline the row at the second
        ' station. Both lie on the top surface at beam height.
        Dim topOutline As New List(Of Vector3D)()
        Dim bottomOutline As New List(Of Vector3D)()
        If hasLeftPlate Then
            topOutline.Add(leftFrame.TopPoint(leftStart, leftStripWidth))
            bottomOutline.Add(leftFrame.TopPoint(leftEnd, leftStripWidth))
        End If
        topOutline.Add(leftFrame.TopPoint(leftStart, leftOutsideWidth))
        bottomOutline.Add(leftFrame.TopPoint(leftEnd, leftOutsideWidth))
        topOutline.Add(rightFrame.TopPoint(rightStart, rightOutsideWidth))
        bottomOutline.Add(rightFrame.TopPoint(rightEnd, rightOutsideWidth))
        If hasRightPlate Then
            topOutline.Add(rightFrame.TopPoint(rightStart, rightStripWidth))
            bottomOutline.Add(rightFrame.TopPoint(rightEnd, rightStripWidth))
        End If
        Dim topRows As New List(Of List(Of Vector3D)) From {topOutline, bottomOutline}
        ' Points before insideIndex belong to the left beam (its strip point, if present, and its
        ' gap edge); the rest belong to the right beam. Each point is lowered along its own beam's
        ' Oz by that beam's thickness.
        Dim insideIndex As Integer = If(hasLeftPlate, 2, 1)
        Dim bottomRows As New List(Of List(Of Vector3D))()
        For Each sourceRow As List(Of Vector3D) In topRows
            Dim bottomRow As New List(Of Vector3D)()
            For index As Integer = 0 To sourceRow.Count - 1
                Dim directionFrame As BeamFrame = If(index < insideIndex, leftFrame, rightFrame)
                Dim thickness As Double = If(index < insideIndex, leftThickness, rightThickness)
                bottomRow.Add(sourceRow(index) - directionFrame.Oz * thickness)
            Next
            bottomRows.Add(bottomRow)
        Next
        ' HasLeftStrip and HasRightStrip receive the plate presence flags, which later decide the
        ' row layout and the persisted point codes.
        Return New EndCellGeometry(layout, settings, position, topRows, bottomRows, hasLeftPlate, hasRightPlate)
    End Function

    ''' <summary>
    ''' Groups end cells by support, since the finish of span k and the start of span k+1 share
    ''' support k+1, then walks each support's row pairs across the bridge. Neighbouring cells whose
    ''' shared beam points coincide are chained into one run. When continuity or the finish/start
    ''' presence pattern breaks, the current run is staged and a new one begins. Each run, or each
    ''' pair of runs on both sides of a support, becomes one aggregated cell.
    ''' </summary>
    Private Shared Function StageEndRuns(
        bridgeId As String,
        cells As List(Of EndCellGeometry)) As List(Of StagedElement)

        Dim staged As New List(Of StagedElement)()
        If cells Is Nothing OrElse cells.Count = 0 Then Return staged

        For Each supportNumber As Integer In cells.Select(Function(cell) cell.SupportNumber).Distinct().OrderBy(Function(value) value)
            ' ToDictionary throws if two intervals at one support and position share the same
            ' left/right row numbers.
            Dim finishByRow As Dictionary(Of String, EndCellGeometry) =
                cells.Where(Function(cell) cell.SupportNumber = supportNumber AndAlso cell.Position = BridgeMonolithEndPosition.Finish).ToDictionary(Function(cell) RowPairKey(cell.Layout), StringComparer.Ordinal)
            Dim startByRow As Dictionary(Of String, EndCellGeometry) =
                cells.Where(Function(cell) cell.SupportNumber = supportNumber AndAlso cell.Position = BridgeMonolithEndPosition.Start).ToDictionary(Function(cell) RowPairKey(cell.Layout), StringComparer.Ordinal)
            ' Rows are ordered by left beam index, then by row number, using the finish cell's
            ' layout when both sides exist. The walk therefore goes from one side of the bridge to
            ' the other.
            Dim rowKeys As List(Of String) = finishByRow.Keys.Concat(startByRow.Keys).Distinct(StringComparer.Ordinal) _
                .OrderBy(Function(key As String)
                             Dim candidate As EndCellGeometry = Nothing
                             If Not finishByRow.TryGetValue(key, candidate) Then candidate = startByRow(key)
                             Return candidate.Layout.LeftIndex
                         End Function) _
                .ThenBy(Function(key As String)
                             Dim candidate As EndCellGeometry = Nothing
                             If Not finishByRow.TryGetValue(key, candidate) Then candidate = startByRow(key)
                             Return candidate.Layout.LeftRowNumber
                         End Function) _
                .ToList()
            Dim currentFinish As EndRun = Nothing
            Dim currentStart As EndRun = Nothing
            For Each rowKey As String In rowKeys
                Dim finishCell As EndCellGeometry = Nothing
                Dim startCell As EndCellGeometry = Nothing
                finishByRow.TryGetValue(rowKey, finishCell)
                startByRow.TryGetValue(rowKey, startCell)
                ' On the first row both runs are still Nothing, so CanAppendEndPair returns False,
                ' StageEndSegment returns an empty list, and fresh runs are created. A run is
                ' created only for a position that has a cell in this row.
                If Not CanAppendEndPair(currentFinish, currentStart, finishCell, startCell) Then
                    ' The finished segment is staged before the next one starts, which keeps
                    ' segments in cross order within the support.
                    staged.AddRange(StageEndSegment(bridgeId, currentFinish, currentStart))
                    currentFinish = If(finishCell Is Nothing, Nothing, New EndRun())
                    currentStart = If(startCell Is Nothing, Nothing, New EndRun())
                End If
                ' The run is never Nothing when its cell exists. CanAppendEndPair returns True
                ' only when presence matches, and otherwise fresh runs were just created for the
                ' present cells.
                If finishCell IsNot Nothing Then currentFinish.Cells.Add(finishCell)
                If startCell IsNot Nothing Then currentStart.Cells.Add(startCell)
            Next
            ' A contiguous support side must become one protected edge contour.
            ' Interval parameters remain separate; only the plan/axis support
            ' contour is aggregated for start/finish runs.
            staged.AddRange(StageEndSegment(bridgeId, currentFinish, currentStart))
        Next

        Return staged
    End Function

    ''' <summary>
    ''' Invariant culture makes rows 3 and 4 always give "3:4", so cells of the finish and start
    ''' sides match by key.
    ''' </summary>
    Private Shared Function RowPairKey(layout As BridgeMonolithIntervalGeometry) As String
        Return layout.LeftRowNumber.ToString(Globalization.CultureInfo.InvariantCulture) & ":" & layout.RightRowNumber.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' A row joins the current segment only if a segment exists, the same positions (finish, start
    ''' or both) are present as before, and each present cell continues its run. This keeps paired
    ''' runs aligned cell for cell, which ValidatePairedRuns relies on.
    ''' </summary>
    Private Shared Function CanAppendEndPair(
        currentFinish As EndRun,
        currentStart As EndRun,
        finishCell As EndCellGeometry,
        startCell As EndCellGeometry) As Boolean

        If currentFinish Is Nothing AndAlso currentStart Is Nothing Then Return False
        If (currentFinish Is Nothing) <> (finishCell Is Nothing) OrElse
           (currentStart Is Nothing) <> (startCell Is Nothing) Then _
            Return False
        Return CanAppendEndCell(currentFinish, finishCell) AndAlso CanAppendEndCell(currentStart, startCell)
    End Function

    ''' <summary>
    ''' Two cells chain only if the new cell's left beam is the previous cell's right beam. In
    ''' addition, on both rows the previous cell's last top and bottom points must coincide within
    ''' 1e-6 with the new cell's first points, which holds when both end on the shared beam axis. A
    ''' Nothing run accepts only a Nothing cell.
    ''' </summary>
    Private Shared Function CanAppendEndCell(run As EndRun, cell As EndCellGeometry) As Boolean
        If run Is Nothing Then Return cell Is Nothing
        If cell Is Nothing OrElse run.Cells.Count = 0 Then Return False
        Dim previous As EndCellGeometry = run.Cells(run.Cells.Count - 1)
        Dim previousLayout As BridgeMonolithIntervalGeometry = previous.Layout
        If previousLayout.RightIndex <> cell.Layout.LeftIndex OrElse
           previousLayout.RightRowNumber <> cell.Layout.LeftRowNumber OrElse
           previous.Top.Count <> 2 OrElse previous.Bottom.Count <> 2 OrElse
           cell.Top.Count <> 2 OrElse cell.Bottom.Count <> 2 Then _
            Return False

        For side As Integer = 0 To 1
            If previous.Top(side).Count = 0 OrElse previous.Bottom(side).Count = 0 OrElse
               cell.Top(side).Count = 0 OrElse cell.Bottom(side).Count = 0 Then _
                Return False
            If (previous.Top(side).Last - cell.Top(side).First).Length > 0.000001 OrElse
               (previous.Bottom(side).Last - cell.Bottom(side).First).Length > 0.000001 Then _
                Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' When both sides of a support form runs, they are checked and staged as one cell spanning the
    ''' support; otherwise the single run is staged alone. With both runs present, the finish run is
    ''' always passed first.
    ''' </summary>
    Private Shared Function StageEndSegment(
        bridgeId As String,
        finishRun As EndRun,
        startRun As EndRun) As List(Of StagedElement)

        If finishRun Is Nothing AndAlso startRun Is Nothing Then Return New List(Of StagedElement)()
        If finishRun IsNot Nothing AndAlso startRun IsNot Nothing Then
            ValidatePairedRuns(finishRun, startRun)
            Return StageEndRun(bridgeId, finishRun, startRun)
        End If
        Return StageEndRun(bridgeId, If(finishRun, startRun), Nothing)
    End Function

    ''' <summary>
    ''' Both runs have equal length here, because CanAppendEndPair adds to both together. Each pair
    ''' of cells must cover the same beams and rows with the same strip layout. The two spans' beams
    ''' must also point the same way, otherwise their rows could not be stacked into one grid.
    ''' </summary>
    Private Shared Sub ValidatePairedRuns(finishRun As EndRun, startRun As EndRun)
        For index As Integer = 0 To finishRun.Cells.Count - 1
            Dim finishCell As EndCellGeometry = finishRun.Cells(index)
            Dim startCell As EndCellGeometry = startRun.Cells(index)
            If finishCell.Layout.LeftIndex <> startCell.Layout.LeftIndex OrElse
               finishCell.Layout.RightIndex <> startCell.Layout.RightIndex OrElse
               finishCell.Layout.LeftRowNumber <> startCell.Layout.LeftRowNumber OrElse
               finishCell.Layout.RightRowNumber <> startCell.Layout.RightRowNumber OrElse
               finishCell.HasLeftStrip <> startCell.HasLeftStrip OrElse
               finishCell.HasRightStrip <> startCell.HasRightStrip Then _
                Throw New InvalidOperationException(
                    "Нельзя объединить стороны опоры: состав полос омоноличивания соседних пролётов различается.")
        Next

        Dim finishCell0 As EndCellGeometry = finishRun.Cells(0)
        Dim startCell0 As EndCellGeometry = startRun.Cells(0)
        Dim finishLeftFrame As BeamFrame = BeamFrame.Create(finishCell0.Layout.LeftBeam, finishCell0.Layout.LeftAxis)
        Dim startLeftFrame As BeamFrame = BeamFrame.Create(startCell0.Layout.LeftBeam, startCell0.Layout.LeftAxis)
        ' Only the left beams of the first pair are compared. A non-positive dot product means the
        ' two spans' beams point against each other or at right angles.
        If Dot(finishLeftFrame.Ox, startLeftFrame.Ox) <= 0.0 Then _
            Throw New InvalidOperationException(
                "Нельзя объединить стороны опоры: направления балок соседних пролётов несовместимы.")
    End Sub

    ''' <summary>
    ''' A single run is flattened at its support edge. A pair is stacked as finish rows followed by
    ''' start rows, giving a four-row grid from the finish span's inner row, over the support, to
    ''' the start span's inner row. Finish row 1 and start row 0 are the rows at the beam ends, so
    ''' their across directions must agree for the grid to stay untwisted.
    ''' </summary>
    Private Shared Function StageEndRun(
        bridgeId As String,
        firstRun As EndRun,
        secondRun As EndRun) As List(Of StagedElement)

        Dim firstGrid As AggregatedEndGrid = AggregateEndRun(firstRun, secondRun Is Nothing)
        Dim representative As EndCellGeometry = firstRun.Cells(0)
        Dim topRows As New List(Of List(Of Vector3D))()
        Dim bottomRows As New List(Of List(Of Vector3D))()

        If secondRun Is Nothing Then
            topRows.AddRange(firstGrid.Top)
            bottomRows.AddRange(firstGrid.Bottom)
        Else
            Dim secondGrid As AggregatedEndGrid = AggregateEndRun(secondRun, False)
            If firstGrid.Top(0).Count <> secondGrid.Top(0).Count Then _
                Throw New InvalidOperationException(
                    "Нельзя объединить стороны опоры: топология рядов соседних пролётов различается.")
            Dim finishGrid As AggregatedEndGrid = If(firstRun.Cells(0).Position = BridgeMonolithEndPosition.Finish,
                firstGrid, secondGrid)
            Dim startGrid As AggregatedEndGrid = If(firstRun.Cells(0).Position = BridgeMonolithEndPosition.Start,
                firstGrid, secondGrid)
            ' Each direction runs from the first to the last point of the row at the beam ends
            ' over the support.
            Dim finishDirection As Vector3D = finishGrid.Top(1).Last - finishGrid.Top(1).First
            Dim startDirection As Vector3D = startGrid.Top(0).Last - startGrid.Top(0).First
            If finishDirection.Length <= 0.000001 OrElse startDirection.Length <= 0.000001 OrElse
               Dot(finishDirection, startDirection) <= 0.0 Then _
                Throw New InvalidOperationException(
                    "Нельзя объединить стороны опоры: поперечные направления рядов несовместимы.")
            topRows.AddRange(finishGrid.Top)
            topRows.AddRange(startGrid.Top)
            bottomRows.AddRange(finishGrid.Bottom)
            bottomRows.AddRange(startGrid.Bottom)
            ' The combined cell takes its metadata and ids from the first finish cell, so the
            ' whole support contour is identified by that interval's Id and the "type2-end" role.
            representative = If(firstRun.Cells(0).Position = BridgeMonolithEndPosition.Finish,
                firstRun.Cells(0),
                secondRun.Cells(0))
        End If

        ' isAggregate True makes StageCell simplify the paired contours before they are persisted.
        Return StageCell(bridgeId, representative.Layout, representative.Settings,
            BridgeMonolithSectionType.BeamEnd, representative.Position, topRows, bottomRows,
            representative.HasLeftStrip, representative.HasRightStrip, True)
    End Function

    ''' <summary>
    ''' Concatenates the rows of the run's cells from left to right. The first point of each later
    ''' cell is dropped because it repeats the previous cell's last point, so two cells with four
    ''' points per row give a seven-point row. With flattenOutside set, the support-side rows are
    ''' then straightened by FlattenRow, using one column direction per point.
    ''' </summary>
    Private Shared Function AggregateEndRun(
        run As EndRun,
        flattenOutside As Boolean) As AggregatedEndGrid

        If run Is Nothing OrElse run.Cells.Count = 0 Then _
            Throw New ArgumentException("Участок омоноличивания опоры не задан.", NameOf(run))
        Dim grid As New AggregatedEndGrid()
        Dim columnDirections As New List(Of Vector3D)()
        For index As Integer = 0 To run.Cells.Count - 1
            Dim cell As EndCellGeometry = run.Cells(index)
            If cell.Top.Count <> 2 OrElse cell.Bottom.Count <> 2 Then _
                Throw New InvalidOperationException("Топология концевого участка омоноличивания повреждена.")
            If index = 0 Then
                For side As Integer = 0 To 1
                    grid.Top.Add(New List(Of Vector3D)(cell.Top(side)))
                    grid.Bottom.Add(New List(Of Vector3D)(cell.Bottom(side)))
                Next
                If flattenOutside Then
                    columnDirections.AddRange(CreateEndColumnDirections(cell))
                End If
            Else
                For side As Integer = 0 To 1
                    Dim previousEnd As Vector3D = grid.Top(side)(grid.Top(side).Count - 1)
                    Dim previousNearEnd As Vector3D = grid.Bottom(side)(grid.Bottom(side).Count - 1)
                    ' This repeats the continuity test of CanAppendEndCell, so the aggregate
                    ' throws if the run's cells do not meet.
                    If (previousEnd - cell.Top(side)(0)).Length > 0.000001 OrElse
                       (previousNearEnd - cell.Bottom(side)(0)).Length > 0.000001 Then _
                        Throw New InvalidOperationException(
                            "Нельзя объединить соседние промежутки опоры: их границы на общей балке не совпадают.")
                    For pointIndex As Integer = 1 To cell.Top(side).Count - 1
                        ' The shared point of two intervals must not appear
                        ' twice in the aggregate contour.
                        grid.Top(side).Add(cell.Top(side)(pointIndex))
                        grid.Bottom(side).Add(cell.Bottom(side)(pointIndex))
                    Next
                Next
                If flattenOutside Then
                    Dim cellColumnDirections As List(Of Vector3D) = CreateEndColumnDirections(cell)
                    ' Column directions are also appended from index 1, which keeps exactly one
                    ' direction per aggregated point.
                    For columnIndex As Integer = 1 To cellColumnDirections.Count - 1
                        columnDirections.Add(cellColumnDirections(columnIndex))
                    Next
                End If
            End If
        Next
        If flattenOutside Then
            ' The support-side row is row 0 for start cells (station 0) and row 1 for finish cells
            ' (station Length); the other row is the inner one toward the span.
            Dim startSide As Integer = If(run.Cells(0).Position = BridgeMonolithEndPosition.Start, 0, 1)
            Dim nearSide As Integer = 1 - startSide
            FlattenRow(grid.Top(startSide), grid.Top(nearSide), columnDirections)
            FlattenRow(grid.Bottom(startSide), grid.Bottom(nearSide), columnDirections)
        End If
        Return grid
    End Function

    ''' <summary>
    ''' Gives each point of a cell row the beam direction that leads from the support row to the
    ''' inner row: +Ox for start cells and -Ox for finish cells. FlattenRow uses these only where
    ''' the two rows coincide in plan, i.e. on a side with zero run length.
    ''' </summary>
    Private Shared Function CreateEndColumnDirections(cell As EndCellGeometry) As List(Of Vector3D)
        Dim leftDirection As Vector3D = BeamFrame.Create(cell.Layout.LeftBeam, cell.Layout.LeftAxis).Ox
        Dim rightDirection As Vector3D = BeamFrame.Create(cell.Layout.RightBeam, cell.Layout.RightAxis).Ox
        Dim outward As Double = If(cell.Position = BridgeMonolithEndPosition.Start, 1.0, -1.0)
        Dim insideIndex As Integer = If(cell.HasLeftStrip, 2, 1)
        Dim result As New List(Of Vector3D)()
        For index As Integer = 0 To cell.Top(0).Count - 1
            result.Add(If(index < insideIndex, leftDirection, rightDirection) * outward)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Moves each point of the support-side row along its column, so that the whole row lies on one
    ''' plan line parallel to the chord from its first to its last point. That line passes through
    ''' the point lying farthest toward the support. Example: first (0,0), last (10,0), middle
    ''' (5,-0.3), columns (0,1). Offsets along the perpendicular (0,10) are 0, -3 and 0, the
    ''' boundary is -3 and the rate is 10, so both end points move by -0.3 to y = -0.3.
    ''' </summary>
    Private Shared Sub FlattenRow(
        points As List(Of Vector3D),
        insidePoints As List(Of Vector3D),
        columnDirections As IList(Of Vector3D))

        ' Two points already define the line, so the row is left as is.
        If points Is Nothing OrElse points.Count <= 2 Then Return
        ' All three lists must be index-aligned; a mismatch means the run's rows and columns do
        ' not correspond.
        If insidePoints Is Nothing OrElse insidePoints.Count <> points.Count OrElse
           columnDirections Is Nothing OrElse columnDirections.Count <> points.Count Then _
            Throw New InvalidOperationException("Топология концевого участка омоноличивания повреждена.")
        Dim origin As Vector3D = points(0)
        Dim lineDirection As Vector2D = points(points.Count - 1).Pos - origin.Pos
        If lineDirection.Length <= 0.000001 Then Return
        Dim crossDirections As New List(Of Vector3D)(points.Count)
        ' The perpendicular is not normalized. Offsets and rates share its scale, so their ratio
        ' in the scale computation is unaffected.
        Dim outwardDirection As New Vector2D(-lineDirection.Y, lineDirection.X)
        For index As Integer = 0 To points.Count - 1
            Dim direction As Vector3D = insidePoints(index) - points(index)
            ' Where the row point and its inner point coincide in plan, the beam direction stands
            ' in for the missing column.
            If direction.Pos.Length <= 0.000001 Then direction = columnDirections(index)
            Dim directionLength As Double = direction.Pos.Length
            If directionLength <= 0.000001 Then _
                Throw New InvalidOperationException(
                    "Продольное направление балки не позволяет выровнять край омоноличивания.")
            Dim signedOutside As Double = outwardDirection.X * direction.X +
                outwardDirection.Y * direction.Y
            ' The parallel test is relative to both vector lengths, i.e. a sine below 1e-6. A
            ' column running along the chord could never reach the boundary line.
            If Math.Abs(signedOutside) <= 0.000001 * lineDirection.Length * directionLength Then _
                Throw New InvalidOperationException(
                    "Продольная линия балки параллельна краю омоноличивания.")
            ' The first column fixes which side of the chord is the inner side; every later column
            ' must point to the same side.
            If index = 0 AndAlso signedOutside < 0 Then
                outwardDirection = New Vector2D(-outwardDirection.X, -outwardDirection.Y)
                signedOutside = -signedOutside
            End If
            If signedOutside < 0 Then _
                Throw New InvalidOperationException(
                    "Продольные направления балок направлены к разным сторонам края омоноличивания.")
            crossDirections.Add(direction)
        Next

        ' Starting at 0 covers the first point, whose offset is 0. The minimum is therefore never
        ' positive and marks the outermost point.
        Dim boundaryStation As Double = 0.0
        For index As Integer = 1 To points.Count - 1
            Dim rel As Vector2D = points(index).Pos - origin.Pos
            boundaryStation = Math.Min(boundaryStation, outwardDirection.X * rel.X + outwardDirection.Y * rel.Y)
        Next
        For index As Integer = 0 To points.Count - 1
            Dim rel As Vector2D = points(index).Pos - origin.Pos
            Dim direction As Vector3D = crossDirections(index)
            Dim rate As Double = outwardDirection.X * direction.X + outwardDirection.Y * direction.Y
            ' rate is positive after the checks above and the boundary is the minimum offset, so
            ' scale is never positive and points only move away from the inner row. The move uses
            ' the full 3D column, so elevation follows the beam slope.
            Dim scale As Double = (boundaryStation - outwardDirection.X * rel.X - outwardDirection.Y * rel.Y) / rate
            points(index) = points(index) + direction * scale
        Next
    End Sub

    ''' <summary>
    ''' Only axis and contour entities are hidden; the model and plan entities stay visible.
    ''' </summary>
    Private Shared Sub HideAuxiliaryPlanEntities(staged As IEnumerable(Of StagedElement))
        For Each item As StagedElement In staged
            If item.Data.Name = StructureElement.typeObject.axisSiteMonolitBeams OrElse
               item.Data.Name = StructureElement.typeObject.counterSiteMonolitBeamsTop OrElse
               item.Data.Name = StructureElement.typeObject.counterSiteMonolitBeamsBottom Then
                item.Data.DWGEntity.IsVisible = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Turns one cell grid into five linked elements. These are an axis line between the midpoints
    ''' of rows 0 and 1, closed top and bottom contours traced around the grid, a solid validated
    ''' from the full grids, and a plan entity filled from the top contour. Each element carries a
    ''' JSON payload with CellId, section type and end position, plus an id built from the interval
    ''' Id and roles, so repeated builds yield the same ids.
    ''' </summary>
    Private Shared Function StageCell(
        bridgeId As String,
        layout As BridgeMonolithIntervalGeometry,
        settings As BridgeMonolithIntervalParameters,
        sectionType As BridgeMonolithSectionType,
        endPosition As BridgeMonolithEndPosition,
        top As List(Of List(Of Vector3D)),
        bottom As List(Of List(Of Vector3D)),
        Optional hasLeftEndStrip As Boolean = True,
        Optional hasRightEndStrip As Boolean = True,
        Optional isAggregate As Boolean = False) As List(Of StagedElement)

        Dim role As String = RoleKey(sectionType, endPosition)
        Dim caption As String = CellCaption(layout, sectionType, endPosition)
        ' maximum is the last column index of row 0; the corner picks below rely on every row
        ' having this length.
        Dim maximum As Integer = top(0).Count - 1

        ' These are the corners of rows 0 and 1, in the order used by the four persisted type 1
        ' codes.
        Dim outlineVertices As Vector3D() = {top(0)(0), top(1)(0), top(1)(maximum), top(0)(maximum)}
        Dim lowerVertices As Vector3D() = {bottom(0)(0), bottom(1)(0), bottom(1)(maximum), bottom(0)(maximum)}

        ' CreateGridOutline walks the grid perimeter, so a two-row grid with n columns yields 2n
        ' vertices. Both contours list corresponding vertices at the same index.
        Dim topOutline As List(Of Vector3D) = CreateGridOutline(top)
        Dim bottomOutline As List(Of Vector3D) = CreateGridOutline(bottom)
        ' Paired DWG contours must have identical vertex counts, so
        ' simplification is applied as a topological pair to the persisted
        ' plan/axis entities; the solid below still uses the full validated
        ' elevation grids.
        If isAggregate Then SimplifyPairedBoundaries(topOutline, bottomOutline)
        Dim normalizedTopOutline As List(Of Vector3D) = NormalizeBoundary(topOutline)
        ' For a stacked four-row grid the axis still spans only rows 0 and 1, i.e. the finish
        ' side.
        Dim axisMidpoint As Vector3D = Midpoint(top(0)(0), top(0)(maximum))
        Dim leadingMidpoint As Vector3D = Midpoint(top(1)(0), top(1)(maximum))
        Dim axis As New DwgLine() With {.StartPoint = axisMidpoint, .EndPoint = leadingMidpoint}
        Dim topPolyline As DwgPolyline3D = CreatePolyline(normalizedTopOutline)
        Dim bottomPolyline As DwgPolyline3D = CreatePolyline(NormalizeBoundary(bottomOutline))
        Dim solid As Topomatic.Visualization.Runtime.DwgModel3DElement =
            BridgeDeckBuilder.CreateValidatedSolidFromGrids(caption, top, bottom)
        Dim plan As New BridgeMonolithPlanEntity()
        ' The plan outline is closed explicitly by repeating its first vertex.
        Dim outline As List(Of Vector2D) = normalizedTopOutline.Select(Function(point) point.Pos).ToList()
        outline.Add(outline(0))
        plan.SetOutline(outline)
        plan.Color = New CadColor(If(sectionType = BridgeMonolithSectionType.BetweenBeamPlates, 94, 3))
        plan.FillColor = New CadColor(If(sectionType = BridgeMonolithSectionType.BetweenBeamPlates, 94, 3))

        ' numberRow is the one-based index of the left beam. The stored thickness is a single
        ' value even when the two beams differ.
        Dim persisted As New SiteMonolitBeams() With {
            .numberProlet = layout.SpanNumber,
            .numberRow = layout.LeftIndex + 1,
            .numberLeftBeam = layout.LeftRowNumber,
            .numberRightBeam = layout.RightRowNumber,
            .thickness = ResolveStoredThickness(settings, sectionType, endPosition, layout),
            .FullMonolit = settings.Type1FollowBeamEnds,
            .FullMonolitRecorded = True
        }
        persisted._elementBridgePoint.StartAxisPoint = axisMidpoint
        persisted._elementBridgePoint.EndAxisPoint = leadingMidpoint
        If sectionType = BridgeMonolithSectionType.BeamEnd Then
            ' End cells store their contour vertices under named codes when the count fits a known
            ' layout, and under generic boundary codes otherwise. Type 1 cells store their four
            ' corners.
            persisted._elementBridgePoint.ListPointModel = CreateEndPersistedPoints(topOutline.ToArray(),
                bottomOutline.ToArray(), hasLeftEndStrip, hasRightEndStrip)
        Else
            persisted._elementBridgePoint.ListPointModel = CreatePersistedPoints(outlineVertices, lowerVertices)
        End If
        ' Metadata is written into the serialized JSON, so the same three keys appear on the axis,
        ' counter, model and plan payloads.
        Dim persistedJson As JObject = JObject.FromObject(persisted)
        AddMetadata(persistedJson, settings.Id, sectionType, endPosition)

        Dim counterTop As StructureElement = CounterSiteMonolitBeams.createAxis(
            bridgeId, StructureElement.typeObject.counterSiteMonolitBeamsTop)
        Dim counterBottom As StructureElement = CounterSiteMonolitBeams.createAxis(
            bridgeId, StructureElement.typeObject.counterSiteMonolitBeamsBottom)
        Dim model As StructureElement = ModelSiteMonolitBeams.createModel(bridgeId)
        Dim axisElement As StructureElement = SiteMonolitBeams.createAxis(bridgeId)
        Dim planElement As StructureElement = HatchSiteMonolitBeams.createAxis(bridgeId)
        Dim planJson As JObject = JObject.FromObject(New HatchSiteMonolitBeams() With {
            .numberProlet = layout.SpanNumber,
            .numberRow = layout.LeftIndex + 1})
        AddMetadata(planJson, settings.Id, sectionType, endPosition)
        ' Each ConfigureData call fills the id, description, JSON payload and entity of one
        ' element. The suffixes after the caption distinguish top, bottom, model and plan.
        ConfigureData(axisElement, StableId(settings.Id, role, "axis"), caption, persistedJson, axis)
        ConfigureData(counterTop, StableId(settings.Id, role, "top"), caption & " · верх",
                      CounterPayload(layout, settings.Id, sectionType, endPosition,
                                     StructureElement.typeObject.counterSiteMonolitBeamsTop), topPolyline)
        ConfigureData(counterBottom, StableId(settings.Id, role, "bottom"), caption & " · низ",
                      CounterPayload(layout, settings.Id, sectionType, endPosition,
                                     StructureElement.typeObject.counterSiteMonolitBeamsBottom), bottomPolyline)
        ConfigureData(model, StableId(settings.Id, role, "model"), caption & " · модель",
                      ModelPayload(layout, settings.Id, sectionType, endPosition), solid)
        ConfigureData(planElement, StableId(settings.Id, role, "plan"), caption & " · план", planJson, plan)

        ' The order of this list fixes the order in which Commit adds the entities.
        Return New List(Of StagedElement) From {
            New StagedElement(axisElement, sectionType),
            New StagedElement(counterTop, sectionType),
            New StagedElement(counterBottom, sectionType),
            New StagedElement(model, sectionType),
            New StagedElement(planElement, sectionType)
        }
    End Function

    ''' <summary>
    ''' Adds every new entity and writes its XRecords before any old element is detached, so a
    ''' failure while adding leaves the old model in place. Any exception triggers compensation: new
    ''' entities are removed, detached old ones are re-added, and touched layers get their recorded
    ''' visibility back. If compensation itself fails, an AggregateException is thrown whose first
    ''' inner exception is the original; otherwise the original is rethrown.
    ''' </summary>
    Private Shared Sub Commit(
        drawing As Topomatic.Dwg.Drawing,
        staged As List(Of StagedElement),
        oldElements As List(Of StructureElement),
        templateXml As String)

        Dim newEntities As New List(Of DwgEntity)()
        Dim oldEntities As New List(Of DwgEntity)()
        Dim layerVisibility As New Dictionary(Of DwgLayer, Boolean)()
        Dim axisStyle As ProjectCivilStructuresStyle = Nothing
        Dim topStyle As ProjectCivilStructuresStyle = Nothing
        Dim bottomStyle As ProjectCivilStructuresStyle = Nothing
        Dim modelStyle As ProjectCivilStructuresStyle = Nothing
        ' Styles are loaded only when templateXml names an existing file. Otherwise the entities
        ' get only the colors and layers set below.
        If Not String.IsNullOrWhiteSpace(templateXml) AndAlso IO.File.Exists(templateXml) Then _
            constStyles(drawing, templateXml, axisStyle, topStyle, bottomStyle, modelStyle)

        Try
            For Each item As StagedElement In staged
                drawing.ActiveSpace.Add(item.Data.DWGEntity)
                newEntities.Add(item.Data.DWGEntity)
                ' XRecords are written after the entity is added to the space, and a False result
                ' aborts the whole commit.
                If Not FuncXRecords.setXRecords(item.Data.DWGEntity,
                                               StructureElement.tableXRecords.PROJECT_STRUCTURES,
                                               item.Data, "") Then _
                    Throw New InvalidOperationException("Не удалось записать данные элемента: " & item.Data.Description)
                ApplyStyle(item, axisStyle, topStyle, bottomStyle, modelStyle)
                ApplySemanticLayer(drawing, item, layerVisibility)
            Next

            ' Old elements that are not in the active space are skipped and are not recorded for
            ' rollback.
            For Each oldElement As StructureElement In oldElements
                If oldElement IsNot Nothing AndAlso oldElement.DWGEntity IsNot Nothing AndAlso
                   drawing.ActiveSpace.Entities.Contains(oldElement.DWGEntity) Then
                    drawing.ActiveSpace.Entities.Remove(oldElement.DWGEntity)
                    oldEntities.Add(oldElement.DWGEntity)
                End If
            Next
        Catch ex As Exception
            ' Rollback failures are collected, so every compensation step runs even if an earlier
            ' one throws.
            Dim compensationFailures As New List(Of Exception)()
            ' A failed rebuild must leave the previous model intact or report
            ' that it is impossible to recover completely.  New entities are
            ' removed in reverse order; already detached old entities return to
            ' the same space.
            For Each entity As DwgEntity In newEntities.AsEnumerable().Reverse()
                Try
                    If drawing.ActiveSpace.Entities.Contains(entity) Then drawing.ActiveSpace.Entities.Remove(entity)
                Catch rollbackEx As Exception
                    compensationFailures.Add(rollbackEx)
                End Try
            Next
            For Each entity As DwgEntity In oldEntities
                Try
                    If Not drawing.ActiveSpace.Entities.Contains(entity) Then drawing.ActiveSpace.Add(entity)
                Catch rollbackEx As Exception
                    compensationFailures.Add(rollbackEx)
                End Try
            Next
            For Each layerVisibilityPair As KeyValuePair(Of DwgLayer, Boolean) In layerVisibility
                Try
                    layerVisibilityPair.Key.Visible = layerVisibilityPair.Value
                Catch rollbackEx As Exception
                    compensationFailures.Add(rollbackEx)
                End Try
            Next
            If compensationFailures.Count > 0 Then
                compensationFailures.Insert(0, ex)
                Throw New AggregateException("Не удалось построить омоноличивание и полностью восстановить прежние элементы.",
                                             compensationFailures)
            End If
            ' Throw without an argument keeps the original exception and its stack trace.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Creates the four styles from the template. Each is selected by category, group, entity type
    ''' and style name and returned through its ByRef argument.
    ''' </summary>
    Private Shared Sub constStyles(
        drawing As Topomatic.Dwg.Drawing,
        templateXml As String,
        ByRef axisStyle As ProjectCivilStructuresStyle,
        ByRef topStyle As ProjectCivilStructuresStyle,
        ByRef bottomStyle As ProjectCivilStructuresStyle,
        ByRef modelStyle As ProjectCivilStructuresStyle)

        axisStyle = New ProjectCivilStructuresStyle(drawing)
        axisStyle.setObjectStyle(templateXml, "Искусственные сооружения", "Балки мостовых сооружений",
                                 ProjectCivilStructuresStyle.typeEntity.Линия,
                                 "Учасок омоноличивания балок (ось)")

        topStyle = New ProjectCivilStructuresStyle(drawing)
        topStyle.setObjectStyle(templateXml, "Искусственные сооружения", "Балки мостовых сооружений",
                                ProjectCivilStructuresStyle.typeEntity.Полилиния,
                                "Участок омоноличивания балок (верх контура)")

        bottomStyle = New ProjectCivilStructuresStyle(drawing)
        bottomStyle.setObjectStyle(templateXml, "Искусственные сооружения", "Балки мостовых сооружений",
                                   ProjectCivilStructuresStyle.typeEntity.Полилиния,
                                   "Участок омоноличивания балок (низ контура)")

        modelStyle = New ProjectCivilStructuresStyle(drawing)
        modelStyle.setObjectStyle(templateXml, "Искусственные сооружения", "Балки мостовых сооружений",
                                  ProjectCivilStructuresStyle.typeEntity.Модель,
                                  "Участок омоноличивания балок (модель)")
    End Sub

    ''' <summary>
    ''' The color set after setObjectStyle overrides whatever the style assigned. The plan entity,
    ''' which gets no style, then receives the same line and fill color StageCell gave it.
    ''' </summary>
    Private Shared Sub ApplyStyle(
        item As StagedElement,
        axisStyle As ProjectCivilStructuresStyle,
        topStyle As ProjectCivilStructuresStyle,
        bottomStyle As ProjectCivilStructuresStyle,
        modelStyle As ProjectCivilStructuresStyle)

        Select Case item.Data.Name
            Case StructureElement.typeObject.axisSiteMonolitBeams
                If axisStyle IsNot Nothing Then axisStyle.setObjectStyle(item.Data.DWGEntity)
            Case StructureElement.typeObject.counterSiteMonolitBeamsTop
                If topStyle IsNot Nothing Then topStyle.setObjectStyle(item.Data.DWGEntity)
            Case StructureElement.typeObject.counterSiteMonolitBeamsBottom
                If bottomStyle IsNot Nothing Then bottomStyle.setObjectStyle(item.Data.DWGEntity)
            Case StructureElement.typeObject.modelSiteMonolitBeams
                If modelStyle IsNot Nothing Then modelStyle.setObjectStyle(item.Data.DWGEntity)
        End Select
        item.Data.DWGEntity.Color = New CadColor(If(item.SectionType = BridgeMonolithSectionType.BetweenBeamPlates,
                                                    1, 3))
        Dim plan As BridgeMonolithPlanEntity = TryCast(item.Data.DWGEntity, BridgeMonolithPlanEntity)
        If plan IsNot Nothing Then
            plan.Color = New CadColor(If(item.SectionType = BridgeMonolithSectionType.BetweenBeamPlates, 94, 3))
            plan.FillColor = New CadColor(If(item.SectionType = BridgeMonolithSectionType.BetweenBeamPlates, 94, 3))
        End If
    End Sub

    ''' <summary>
    ''' Axis and contour entities go to hidden layers and are hidden themselves, while plan entities
    ''' go to a visible plan layer. Model entities get no layer here.
    ''' </summary>
    Private Shared Sub ApplySemanticLayer(
        drawing As Topomatic.Dwg.Drawing,
        item As StagedElement,
        layerVisibility As Dictionary(Of DwgLayer, Boolean))

        Select Case item.Data.Name
            Case StructureElement.typeObject.axisSiteMonolitBeams
                item.Data.DWGEntity.Layer = EnsureSemanticLayer(drawing, AxisLayerName, 5, False, layerVisibility)
                item.Data.DWGEntity.IsVisible = False
            Case StructureElement.typeObject.counterSiteMonolitBeamsTop,
                 StructureElement.typeObject.counterSiteMonolitBeamsBottom
                item.Data.DWGEntity.Layer = EnsureSemanticLayer(drawing, AuxiliaryLayerName, 3, False, layerVisibility)
                item.Data.DWGEntity.IsVisible = False
            Case StructureElement.typeObject.hatchSiteMonolitBeams
                item.Data.DWGEntity.Layer = EnsureSemanticLayer(drawing, "ИССО-П_Участок омоноличивания балок (план)", 1, True, layerVisibility)
                item.Data.DWGEntity.IsVisible = True
        End Select
    End Sub

    ''' <summary>
    ''' Finds or creates the layer and remembers its visibility the first time it is touched during
    ''' this commit. It then forces the requested visibility, also on a layer that already existed.
    ''' The remembered value is what rollback restores.
    ''' </summary>
    Private Shared Function EnsureSemanticLayer(
        drawing As Topomatic.Dwg.Drawing,
        layerName As String,
        colorIndex As Integer,
        visible As Boolean,
        layerVisibility As Dictionary(Of DwgLayer, Boolean)) As DwgLayer

        Dim layer As DwgLayer = FuncStyles.getLayerDwgByName(drawing, layerName)
        If layer Is Nothing Then layer = FuncStyles.CreateLayerDwg(drawing, layerName, colorIndex, "Continuous", 20, visible)
        If layer Is Nothing Then _
            Throw New InvalidOperationException("Не удалось создать слой «" & layerName & "».")
        ' Only the first visibility seen is stored, so when several items share one layer,
        ' rollback still restores the value from before this commit.
        If Not layerVisibility.ContainsKey(layer) Then layerVisibility.Add(layer, layer.Visible)
        layer.Visible = visible
        Return layer
    End Function

    ''' <summary>
    ''' A Nothing map yields an empty list. A kind missing from the map, or mapped to Nothing,
    ''' contributes nothing.
    ''' </summary>
    Private Shared Function CollectExisting(objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement))) As List(Of StructureElement)
        Dim result As New List(Of StructureElement)()
        If objects Is Nothing Then Return result
        For Each elementType As StructureElement.typeObject In MonolithTypes
            Dim values As List(Of StructureElement) = Nothing
            If objects.TryGetValue(elementType, values) AndAlso values IsNot Nothing Then result.AddRange(values)
        Next
        Return result
    End Function

    ''' <summary>
    ''' The polyline is closed, so the boundary lists need no repeated closing vertex.
    ''' </summary>
    Private Shared Function CreatePolyline(points As IEnumerable(Of Vector3D)) As DwgPolyline3D
        Dim polyline As New DwgPolyline3D()
        For Each point As Vector3D In points
            polyline.Add(point)
        Next
        polyline.Closed = True
        Return polyline
    End Function

    ''' <summary>
    ''' Walks down column 0 through all rows, along the last row, back up the last column, then
    ''' along row 0 toward its start, stopping before the first vertex. For rows [A0 A1 A2] and [B0
    ''' B1 B2] this gives A0, B0, B1, B2, A2, A1.
    ''' </summary>
    Private Shared Function CreateGridOutline(grid As List(Of List(Of Vector3D))) As List(Of Vector3D)
        Dim leadingRow As Integer = grid.Count - 1
        Dim lastStation As Integer = grid(0).Count - 1
        Dim result As New List(Of Vector3D)() From {grid(0)(0)}
        For index As Integer = 1 To leadingRow
            result.Add(grid(index)(0))
        Next
        For index As Integer = 1 To lastStation
            result.Add(grid(leadingRow)(index))
        Next
        For index As Integer = leadingRow - 1 To 0 Step -1
            result.Add(grid(index)(lastStation))
        Next
        For index As Integer = lastStation - 1 To 1 Step -1
            result.Add(grid(0)(index))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Drops vertices closer than 1e-6 to their predecessor, and a last vertex that repeats the
    ''' first. Degenerate zero-length sides of an end cell thus vanish from the drawn contour.
    ''' </summary>
    Private Shared Function NormalizeBoundary(points As List(Of Vector3D)) As List(Of Vector3D)
        Dim result As New List(Of Vector3D)()
        For Each point As Vector3D In points
            If result.Count = 0 OrElse (point - result(result.Count - 1)).Length > 0.000001 Then _
                result.Add(point)
        Next
        If result.Count > 1 AndAlso (result(0) - result(result.Count - 1)).Length <= 0.000001 Then
            result.RemoveAt(result.Count - 1)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Keeps the top and bottom contours index-aligned: a vertex is dropped only when it duplicates
    ''' its predecessor in both, or is a straight-through point in both. The scan restarts after
    ''' every deletion. ByRef lets the caller's lists be replaced by the simplified ones.
    ''' </summary>
    Private Shared Sub SimplifyPairedBoundaries(ByRef top As List(Of Vector3D), ByRef bottom As List(Of Vector3D))
        If top Is Nothing OrElse bottom Is Nothing OrElse top.Count <> bottom.Count Then _
            Throw New InvalidOperationException("Граница омоноличивания повреждена.")
        Dim topResult As New List(Of Vector3D)()
        Dim bottomResult As New List(Of Vector3D)()
        For index As Integer = 0 To top.Count - 1
            ' The Count = 0 check also guards the bottomResult lookup, since both lists always
            ' grow together.
            If topResult.Count = 0 OrElse (top(index) - topResult(topResult.Count - 1)).Length > 0.000001 OrElse
               (bottom(index) - bottomResult(bottomResult.Count - 1)).Length > 0.000001 Then
                topResult.Add(top(index))
                bottomResult.Add(bottom(index))
            End If
        Next
        ' The closing duplicate is dropped only if both contours close on themselves at that
        ' index.
        If topResult.Count > 1 AndAlso (topResult(0) - topResult(topResult.Count - 1)).Length <= 0.000001 AndAlso
           (bottomResult(0) - bottomResult(bottomResult.Count - 1)).Length <= 0.000001 Then
            topResult.RemoveAt(topResult.Count - 1)
            bottomResult.RemoveAt(bottomResult.Count - 1)
        End If
        top = topResult
        bottom = bottomResult
        Dim changed As Boolean = True
        ' Removal stops once three vertices remain, so a contour keeps at least three.
        While changed AndAlso top.Count > 3
            changed = False
            For index As Integer = 0 To top.Count - 1
                ' A removable vertex must be redundant in both paired contours.
                If IsRedundantBoundaryPoint(top, index) AndAlso
                   IsRedundantBoundaryPoint(bottom, index) Then
                    top.RemoveAt(index)
                    bottom.RemoveAt(index)
                    changed = True
                    Exit For
                End If
            Next
        End While
    End Sub

    ''' <summary>
    ''' Neighbours wrap around the closed contour. A point is redundant when its distance to the
    ''' chord between its neighbours is within 1e-6 and it does not turn back. Prev (0,0,0), point
    ''' (1,0,0), next (3,0,0) is redundant; point (4,0,0) lies on the line but reverses direction
    ''' and is kept.
    ''' </summary>
    Private Shared Function IsRedundantBoundaryPoint(points As List(Of Vector3D), index As Integer) As Boolean
        Dim previous As Vector3D = points((index - 1 + points.Count) Mod points.Count)
        Dim current As Vector3D = points(index)
        Dim nextPoint As Vector3D = points((index + 1) Mod points.Count)
        Dim chord As Vector3D = nextPoint - previous
        ' A zero chord means the two neighbours coincide, as at a spike, so the point stays.
        If chord.Length <= 0.000001 Then Return False
        Dim beforeVector As Vector3D = current - previous
        Dim afterVector As Vector3D = nextPoint - current
        Dim distance As Double = Vector3D.Cross(beforeVector, chord).Length / chord.Length
        Return distance <= 0.000001 AndAlso Dot(beforeVector, afterVector) >= -0.000001
    End Function

    ''' <summary>
    ''' Type 1 cells store their four corners under fixed codes with keys 1 to 4, in the order of
    ''' the corner picks in StageCell.
    ''' </summary>
    Private Shared Function CreatePersistedPoints(
        outline As Vector3D(),
        lower As Vector3D()) As Dictionary(Of Integer, PointStructure)

        Dim codes As String() = {"leftPt1", "leftPt2", "rightPt2", "rightPt1"}
        Dim keys As Integer() = {1, 2, 3, 4}
        Return CreatePersistedPoints(outline, lower, codes, keys)
    End Function

    ''' <summary>
    ''' The codes follow the CreateGridOutline order for a two-row end cell: eight vertices with
    ''' both strips, six with one. Points coded leftPt/rightPt keep keys 1 to 4, and plate edge
    ''' points get 5 and up. Any other count, as after aggregation or simplification, falls back to
    ''' generic boundary codes.
    ''' </summary>
    Private Shared Function CreateEndPersistedPoints(
        outline As Vector3D(),
        lower As Vector3D(),
        hasLeftStrip As Boolean,
        hasRightStrip As Boolean) As Dictionary(Of Integer, PointStructure)

        Dim codes As String()
        Dim keys As Integer()
        If hasLeftStrip AndAlso hasRightStrip Then
            codes = {"leftPt1", "leftPt2", "leftPlateEdgeFar", "rightPlateEdgeFar", "rightPt2", "rightPt1",
                "rightPlateEdgeNear", "leftPlateEdgeNear"}
            keys = {1, 2, 5, 6, 3, 4, 7, 8}
        ElseIf hasRightStrip Then
            codes = {"leftPt1", "leftPt2", "rightPlateEdgeFar", "rightPt2", "rightPt1", "rightPlateEdgeNear"}
            keys = {1, 2, 5, 3, 4, 6}
        Else
            codes = {"leftPt1", "leftPt2", "leftPlateEdgeFar", "rightPt2", "rightPt1", "leftPlateEdgeNear"}
            keys = {1, 2, 5, 3, 4, 6}
        End If
        ' A Nothing or mismatched pair of arrays also reaches CreateBoundaryPersistedPoints, which
        ' throws for it.
        If outline Is Nothing OrElse lower Is Nothing OrElse outline.Length <> lower.Length OrElse outline.Length <> codes.Length Then _
            Return CreateBoundaryPersistedPoints(outline, lower)
        Return CreatePersistedPoints(outline, lower, codes, keys)
    End Function

    ''' <summary>
    ''' Assigns numbered codes "boundaryPt1", "boundaryPt2" and so on, with matching keys. Fewer
    ''' than four vertices is treated as a broken boundary.
    ''' </summary>
    Private Shared Function CreateBoundaryPersistedPoints(
        outline As Vector3D(),
        lower As Vector3D()) As Dictionary(Of Integer, PointStructure)

        If outline Is Nothing OrElse lower Is Nothing OrElse outline.Length <> lower.Length OrElse outline.Length < 4 Then _
            Throw New InvalidOperationException("Граница омоноличивания повреждена.")
        Dim codes(outline.Length - 1) As String
        Dim keys(outline.Length - 1) As Integer
        For index As Integer = 0 To outline.Length - 1
            codes(index) = "boundaryPt" & (index + 1).ToString(Globalization.CultureInfo.InvariantCulture)
            keys(index) = index + 1
        Next
        Return CreatePersistedPoints(outline, lower, codes, keys)
    End Function

    ''' <summary>
    ''' Each point stores its top position, then the top-to-bottom vector with its plan components
    ''' negated and its vertical component unchanged, followed by a zero and the code. A duplicate
    ''' key would make Dictionary.Add throw.
    ''' </summary>
    Private Shared Function CreatePersistedPoints(
        outline As Vector3D(),
        lower As Vector3D(),
        codes As String(),
        keys As Integer()) As Dictionary(Of Integer, PointStructure)

        Dim result As New Dictionary(Of Integer, PointStructure)()
        For index As Integer = 0 To outline.Length - 1
            Dim direction As Vector3D = lower(index) - outline(index)
            result.Add(keys(index), New PointStructure(outline(index).X, outline(index).Y, outline(index).Z,
                                                     -direction.X, -direction.Y, direction.Z, 0.0, codes(index)))
        Next
        Return result
    End Function

    Private Shared Function CounterPayload(
        layout As BridgeMonolithIntervalGeometry,
        cellId As String,
        sectionType As BridgeMonolithSectionType,
        endPosition As BridgeMonolithEndPosition,
        counterType As StructureElement.typeObject) As JObject

        Dim json As JObject = JObject.FromObject(New CounterSiteMonolitBeams() With {
            .numberProlet = layout.SpanNumber,
            .numberRow = layout.LeftIndex + 1,
            .TypeCounter = counterType})
        AddMetadata(json, cellId, sectionType, endPosition)
        Return json
    End Function

    Private Shared Function ModelPayload(
        layout As BridgeMonolithIntervalGeometry,
        cellId As String,
        sectionType As BridgeMonolithSectionType,
        endPosition As BridgeMonolithEndPosition) As JObject

        Dim json As JObject = JObject.FromObject(New ModelSiteMonolitBeams(layout.SpanNumber, layout.LeftIndex + 1))
        AddMetadata(json, cellId, sectionType, endPosition)
        Return json
    End Function

    ''' <summary>
    ''' Enums are stored as integers, so their numeric values become part of the stored payload.
    ''' </summary>
    Private Shared Sub AddMetadata(
        json As JObject,
        cellId As String,
        sectionType As BridgeMonolithSectionType,
        endPosition As BridgeMonolithEndPosition)

        json("CellId") = cellId
        json("MonolithType") = CInt(sectionType)
        json("EndPosition") = CInt(endPosition)
    End Sub

    ''' <summary>
    ''' The payload is stored as compact single-line JSON text.
    ''' </summary>
    Private Shared Sub ConfigureData(
        data As StructureElement,
        id As String,
        description As String,
        payload As JObject,
        entity As DwgEntity)

        data.IdElement = id
        data.Description = description
        data.KeyParameter = payload.ToString(Newtonsoft.Json.Formatting.None)
        data.DWGEntity = entity
    End Sub

    ''' <summary>
    ''' For example, Id "s1-r2" with role "type1" and entity role "top" gives
    ''' "monolith:s1-r2:type1:top". The same interval and roles always reproduce the id.
    ''' </summary>
    Private Shared Function StableId(cellId As String, role As String, entityRole As String) As String
        Return "monolith:" & cellId & ":" & role & ":" & entityRole
    End Function

    ''' <summary>
    ''' Any position other than Start maps to "type2-end" for end sections.
    ''' </summary>
    Private Shared Function RoleKey(sectionType As BridgeMonolithSectionType, endPosition As BridgeMonolithEndPosition) As String
        If sectionType = BridgeMonolithSectionType.BetweenBeamPlates Then Return "type1"
        Return If(endPosition = BridgeMonolithEndPosition.Start, "type2-start", "type2-end")
    End Function

    ''' <summary>
    ''' Integers are formatted with the current culture; the end-cell variant adds the side word.
    ''' </summary>
    Private Shared Function CellCaption(
        layout As BridgeMonolithIntervalGeometry,
        sectionType As BridgeMonolithSectionType,
        endPosition As BridgeMonolithEndPosition) As String

        Dim rows As String = "ряды " & layout.LeftRowNumber.ToString() & "–" & layout.RightRowNumber.ToString()
        If sectionType = BridgeMonolithSectionType.BetweenBeamPlates Then Return "Омоноличивание тип 1 · пролёт " & layout.SpanNumber.ToString() & " · " & rows
        Dim side As String = If(endPosition = BridgeMonolithEndPosition.Start, "начало", "конец")
        Return "Омоноличивание тип 2 · " & side & " · пролёт " & layout.SpanNumber.ToString() & " · " & rows
    End Function

    ''' <summary>
    ''' Automatic type 1 thickness stores the mean of both plate heights, so 0.20 and 0.25 give
    ''' 0.225. Automatic end thickness stores the layout's MaximumThickness.
    ''' </summary>
    Private Shared Function ResolveStoredThickness(
        settings As BridgeMonolithIntervalParameters,
        sectionType As BridgeMonolithSectionType,
        endPosition As BridgeMonolithEndPosition,
        layout As BridgeMonolithIntervalGeometry) As Double

        If sectionType = BridgeMonolithSectionType.BetweenBeamPlates Then Return If(settings.Type1AutomaticThickness, (layout.LeftBeam.heightTopPlate + layout.RightBeam.heightTopPlate) / 2.0, settings.Type1Thickness)
        If endPosition = BridgeMonolithEndPosition.Start Then Return If(settings.StartAutomaticThickness, layout.MaximumThickness, settings.StartThickness)
        Return If(settings.EndAutomaticThickness, layout.MaximumThickness, settings.EndThickness)
    End Function

    Private Shared Function Midpoint(first As Vector3D, second As Vector3D) As Vector3D
        Return New Vector3D((first.X + second.X) / 2.0, (first.Y + second.Y) / 2.0, (first.Z + second.Z) / 2.0)
    End Function

    ''' <summary>
    ''' Row 0 is aligned first and row 1 second. The second call reads corners the first may have
    ''' moved, but those stay on the same edge lines.
    ''' </summary>
    Private Shared Sub AlignGapEndsPerpendicular(top As List(Of List(Of Vector3D)))
        AlignGapEnd(top, 0, 1)
        AlignGapEnd(top, 1, 0)
    End Sub


    ''' <summary>
    ''' Stations are unclamped projections on each beam's Ox, so a corner that alignment moved
    ''' beyond the plate zone is caught. Each side must also keep a positive length, with a
    ''' tolerance of 1e-6 throughout.
    ''' </summary>
    Private Shared Sub ValidateType1PlateBounds(
        top As List(Of List(Of Vector3D)),
        leftFrame As BeamFrame,
        rightFrame As BeamFrame,
        leftStart As Double,
        leftEnd As Double,
        rightStart As Double,
        rightEnd As Double,
        layout As BridgeMonolithIntervalGeometry)

        Dim leftFirst As Double = leftFrame.Station(top(0)(0))
        Dim leftSecond As Double = leftFrame.Station(top(1)(0))
        Dim rightFirst As Double = rightFrame.Station(top(0)(1))
        Dim rightSecond As Double = rightFrame.Station(top(1)(1))
        If leftFirst < leftStart - 0.000001 OrElse
           leftSecond > (leftFrame.Length - leftEnd) + 0.000001 OrElse
           rightFirst < rightStart - 0.000001 OrElse
           rightSecond > (rightFrame.Length - rightEnd) + 0.000001 OrElse
           leftFirst >= leftSecond - 0.000001 OrElse
           rightFirst >= rightSecond - 0.000001 Then _
            Throw New InvalidOperationException(
                "Торцы омоноличивания типа 1 выходят за границы верхних плит: пролёт " &
                layout.SpanNumber.ToString() & ", ряды " & layout.LeftRowNumber.ToString() & "–" &
                layout.RightRowNumber.ToString() & ".")
    End Sub
    ''' <summary>
    ''' Squares one end of the gap. It first drops a perpendicular from the left corner onto the
    ''' right edge line (through the right corners of rows 0 and 1) and moves the right corner to
    ''' the crossing. If the intersection helper reports no crossing for that probe, it drops a
    ''' perpendicular from the right corner onto the left edge line and moves the left corner
    ''' instead. The probe is a segment of length 10 along the normal.
    ''' </summary>
    Private Shared Sub AlignGapEnd(top As List(Of List(Of Vector3D)), endIndex As Integer, otherIndex As Integer)
        Dim otherTop As Vector3D = top(endIndex)(0)
        Dim otherBottom As Vector3D = top(endIndex)(1)
        Dim leading1 As Vector3D = top(0)(1)
        Dim leading2 As Vector3D = top(1)(1)

        Dim lineDirection As Vector2D = leading2.Pos - leading1.Pos
        If lineDirection.Length > 0.000001 Then
            lineDirection.Normalize()
            Dim normal As New Vector2D(lineDirection.Y, -lineDirection.X)
            Dim otherDirection As Vector2D = otherTop.Pos + normal * 10.0
            Dim crossing As Vector2D
            If MathFunction.FuncIntersectionTwoSegments(leading1.Pos, leading2.Pos, otherTop.Pos,
                    otherDirection, crossing) Then
                ' The new corner's elevation is interpolated along the right edge between its row
                ' 0 and row 1 corners.
                Dim z As Double = MathFunction.FuncCalcElevationByLine(leading1, leading2, crossing, 3)
                top(endIndex)(1) = New Vector3D(crossing, z)
                Return
            End If
        End If

        ' The fallback edge runs through the left corners of rows 0 and 1.
        Dim secondLeading1 As Vector3D = top(0)(0)
        Dim secondLeading2 As Vector3D = top(1)(0)
        Dim secondDirection As Vector2D = secondLeading2.Pos - secondLeading1.Pos
        If secondDirection.Length <= 0.000001 Then Return
        secondDirection.Normalize()
        Dim secondNormal As New Vector2D(-secondDirection.Y, secondDirection.X)
        Dim secondOtherDirection As Vector2D = otherBottom.Pos + secondNormal * 10.0
        Dim secondCrossing As Vector2D
        If Not MathFunction.FuncIntersectionTwoSegments(secondLeading1.Pos, secondLeading2.Pos,
                otherBottom.Pos, secondOtherDirection, secondCrossing) Then Return
        Dim secondZ As Double = MathFunction.FuncCalcElevationByLine(secondLeading1, secondLeading2,
                                                                    secondCrossing, 3)
        top(endIndex)(0) = New Vector3D(secondCrossing, secondZ)
    End Sub

    ''' <summary>
    ''' Flips Oy of either frame when it points away from the right beam's axis start, as seen from
    ''' the left beam's axis start, so both frames share one lateral sense across the gap. ByRef is
    ''' needed because frames are immutable and flipping returns a new frame.
    ''' </summary>
    Private Shared Sub OrientFramesTowardOrderedNeighbour(
        layout As BridgeMonolithIntervalGeometry,
        ByRef leftFrame As BeamFrame,
        ByRef rightFrame As BeamFrame)

        Dim neighbour As Vector3D = layout.RightAxis.StartPoint - layout.LeftAxis.StartPoint
        ' Coincident axis starts give no reference direction, so the frames are left as built.
        If neighbour.Length <= 0.000001 Then Return
        neighbour.Normalize()

        If Dot(leftFrame.Oy, neighbour) < 0.0 Then leftFrame = leftFrame.WithReversedOy()
        If Dot(rightFrame.Oy, neighbour) < 0.0 Then rightFrame = rightFrame.WithReversedOy()
    End Sub

    Private Shared Function Dot(left As Vector3D, right As Vector3D) As Double
        Return left.X * right.X + left.Y * right.Y + left.Z * right.Z
    End Function

    ''' <summary>
    ''' Pairs a configured element with its section type, which ApplyStyle uses for colors.
    ''' </summary>
    Private NotInheritable Class StagedElement
        Public Sub New(data As StructureElement, sectionType As BridgeMonolithSectionType)
            _Data = data
            _SectionType = sectionType
        End Sub

        Friend ReadOnly Property Data As StructureElement
        Friend ReadOnly Property SectionType As BridgeMonolithSectionType
    End Class

    ''' <summary>
    ''' Holds an end cell's rows until StageEndRuns decides how the cell is grouped.
    ''' </summary>
    Private NotInheritable Class EndCellGeometry
        Public Sub New(
            layout As BridgeMonolithIntervalGeometry,
            settings As BridgeMonolithIntervalParameters,
            position As BridgeMonolithEndPosition,
            top As List(Of List(Of Vector3D)),
            bottom As List(Of List(Of Vector3D)),
            hasLeftStrip As Boolean,
            hasRightStrip As Boolean)

            _Layout = layout
            _Settings = settings
            _Position = position
            _Top = top
            _Bottom = bottom
            _HasLeftStrip = hasLeftStrip
            _HasRightStrip = hasRightStrip
        End Sub

        ''' <summary>
        ''' Start cells belong to the support numbered like their span, and finish cells to the next
        ''' support. For example, span 2's finish and span 3's start both give support 3.
        ''' </summary>
        Friend ReadOnly Property SupportNumber As Integer
            Get
                Return If(Position = BridgeMonolithEndPosition.Start, Layout.SpanNumber, Layout.SpanNumber + 1)
            End Get
        End Property

        Friend ReadOnly Property Layout As BridgeMonolithIntervalGeometry
        Friend ReadOnly Property Settings As BridgeMonolithIntervalParameters
        Friend ReadOnly Property Position As BridgeMonolithEndPosition
        Friend ReadOnly Property Top As List(Of List(Of Vector3D))
        Friend ReadOnly Property Bottom As List(Of List(Of Vector3D))
        Friend ReadOnly Property HasLeftStrip As Boolean
        Friend ReadOnly Property HasRightStrip As Boolean
    End Class

    ''' <summary>
    ''' Holds cells chained from left to right across one side of a support.
    ''' </summary>
    Private NotInheritable Class EndRun
        Friend ReadOnly Property Cells As New List(Of EndCellGeometry)()
    End Class

    ''' <summary>
    ''' Holds two rows, indexed as in the cells, built from a run's concatenated cells.
    ''' </summary>
    Private NotInheritable Class AggregatedEndGrid
        Friend ReadOnly Property Top As New List(Of List(Of Vector3D))()
        Friend ReadOnly Property Bottom As New List(Of List(Of Vector3D))()
    End Class

    ''' <summary>
    ''' Local frame of one beam: Ox runs along the axis, Oy across it (horizontal unless the axis is
    ''' nearly vertical), and Oz is perpendicular to both. Origin is station 0, and TopPoint places
    ''' points Height along Oz. ReversedOy records that Oy was flipped, so plate widths stay tied to
    ''' their side.
    ''' </summary>
    Private NotInheritable Class BeamFrame
        Private Sub New(
            origin As Vector3D,
            ox As Vector3D,
            oy As Vector3D,
            oz As Vector3D,
            length As Double,
            height As Double,
            Optional reversedOy As Boolean = False)

            _Origin = origin
            _Ox = ox
            _Oy = oy
            _Oz = oz
            _Length = length
            _Height = height
            _ReversedOy = reversedOy
        End Sub

        Friend Shared Function Create(beam As BeamI, axis As DwgLine) As BeamFrame
            If beam Is Nothing OrElse axis Is Nothing Then _
                Throw New ArgumentNullException(NameOf(beam))

            ' The frame direction follows the drawn axis line from StartPoint to EndPoint.
            Dim direction As Vector3D = axis.EndPoint - axis.StartPoint
            If direction.Length <= 0.000001 Then _
                Throw New InvalidOperationException("Ось балки имеет нулевую длину.")
            direction.Normalize()

            ' Origin sits beam.a before the axis start; for example, a = 0.3 moves station 0 back
            ' by 0.3 along the axis.
            Dim origin As Vector3D = axis.StartPoint - direction * beam.a
            Dim length As Double = beam.lenght
            If Double.IsNaN(length) OrElse Double.IsInfinity(length) OrElse
               length <= 0.000001 Then _
                Throw New InvalidOperationException("Фактическая длина балки должна быть положительным конечным числом.")
            ' End zone lengths must be finite and non-negative, and together must fit within the
            ' beam length, with a tolerance of 1e-6.
            If Double.IsNaN(beam.startLenghtMonolith) OrElse
               Double.IsInfinity(beam.startLenghtMonolith) OrElse
               Double.IsNaN(beam.endLenghtMonolith) OrElse
               Double.IsInfinity(beam.endLenghtMonolith) OrElse
               beam.startLenghtMonolith < 0.0 OrElse
               beam.endLenghtMonolith < 0.0 OrElse
               beam.startLenghtMonolith > length + 0.000001 OrElse
               beam.endLenghtMonolith > length + 0.000001 OrElse
               beam.startLenghtMonolith + beam.endLenghtMonolith > length + 0.000001 Then _
                Throw New InvalidOperationException("Концевые участки балки без верхней плиты должны находиться внутри её фактической длины.")

            ' Near-vertical axes (cosine above 0.999 against Z) switch the reference to Y, so the
            ' cross product does not degenerate.
            Dim verticalReference As Vector3D = Vector3D.UnitZ
            If Math.Abs(verticalReference.X * direction.X + verticalReference.Y * direction.Y +
                        verticalReference.Z * direction.Z) > 0.999 Then verticalReference = Vector3D.UnitY
            ' For an axis along +X, Oy = Z × X = +Y and Oz = X × Y = +Z.
            Dim oy As Vector3D = Vector3D.Cross(verticalReference, direction)
            oy.Normalize()
            Dim oz As Vector3D = Vector3D.Cross(direction, oy)
            oz.Normalize()
            Return New BeamFrame(origin, direction, oy, oz, length, beam.height)
        End Function

        ''' <summary>
        ''' Only Oy and the flag change; Oz is kept, so the points still lie at the same height.
        ''' </summary>
        Friend Function WithReversedOy() As BeamFrame
            Return New BeamFrame(Origin, Ox, -Oy, Oz, Length, Height, Not ReversedOy)
        End Function

        ''' <summary>
        ''' Returns the plate width lying on the +Oy side: widthTopPlateRight for an unflipped frame
        ''' and widthTopPlateLeft after a flip.
        ''' </summary>
        Friend Function PositiveSideWidth(beam As BeamI) As Double
            Return If(ReversedOy, beam.widthTopPlateLeft, beam.widthTopPlateRight)
        End Function

        Friend Function NegativeSideWidth(beam As BeamI) As Double
            Return If(ReversedOy, beam.widthTopPlateRight, beam.widthTopPlateLeft)
        End Function

        ''' <summary>
        ''' Stations outside 0..Length are clamped, so -0.2 gives station 0; the lateral offset is
        ''' not limited.
        ''' </summary>
        Friend Function TopPoint(station As Double, lateralOffset As Double) As Vector3D
            Dim value As Double = Math.Max(0.0, Math.Min(Length, station))
            Return Origin + Ox * value + Oy * lateralOffset + Oz * Height
        End Function

        ''' <summary>
        ''' Returns the unclamped signed projection on Ox, which inverts the station part of
        ''' TopPoint for points built by this frame.
        ''' </summary>
        Friend Function Station(point As Vector3D) As Double
            Dim rel As Vector3D = point - Origin
            Return rel.X * Ox.X + rel.Y * Ox.Y + rel.Z * Ox.Z
        End Function

        Friend ReadOnly Property Origin As Vector3D
        Friend ReadOnly Property Ox As Vector3D
        Friend ReadOnly Property Oy As Vector3D
        Friend ReadOnly Property Oz As Vector3D
        Friend ReadOnly Property Length As Double
        Friend ReadOnly Property Height As Double
        Friend ReadOnly Property ReversedOy As Boolean
    End Class
End Class
