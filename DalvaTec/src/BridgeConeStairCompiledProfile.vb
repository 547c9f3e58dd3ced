' Turns a resolved stair run and its design parameters into a compiled walking profile: ordered
' nodes from the upper end at station 0 to the lower end at the run length, with one flight or
' landing segment between each pair of neighbouring nodes. Compile picks the automatic
' single-flight path when no layout is given, and otherwise takes the authored path. The authored
' path validates nodes and segment ids, snaps landing chains to one elevation, and then resolves
' step counts and landing material pieces. It allocates the output lists only after every check
' has passed. All failures raise InvalidDataException, apart from null top-level arguments.
Imports System.Collections.ObjectModel
Imports System.IO

''' <summary>
''' A profile node: the station along the run and the walking elevation there. The two endpoint
''' nodes are created with a Nothing id, and only they are flagged as endpoints.
''' </summary>
Friend NotInheritable Class BridgeConeStairCompiledProfileNode
    Private ReadOnly nodeId As String
    Private ReadOnly endpoint As Boolean
    Private ReadOnly nodeStation As Double
    Private ReadOnly elevation As Double

    Friend Sub New(ByVal id As String, ByVal station As Double, ByVal walkingElevation As Double, ByVal isEndpoint As Boolean)
        nodeId = id
        nodeStation = station
        elevation = walkingElevation
        endpoint = isEndpoint
    End Sub

    Friend ReadOnly Property Id As String
        Get
            Return nodeId
        End Get
    End Property

    Friend ReadOnly Property IsEndpoint As Boolean
        Get
            Return endpoint
        End Get
    End Property

    Friend ReadOnly Property Station As Double
        Get
            Return nodeStation
        End Get
    End Property

    Friend ReadOnly Property WalkingElevation As Double
        Get
            Return elevation
        End Get
    End Property
End Class

''' <summary>
''' A material piece of a landing, placed by an offset from the landing's start and a length. The
''' compiler accepts a piece only if it lies within 0 and the landing length, within tolerance.
''' </summary>
Friend NotInheritable Class BridgeConeStairCompiledLandingMaterialPiece
    Private ReadOnly pieceId As String
    Private ReadOnly pieceStartOffset As Double
    Private ReadOnly pieceLength As Double
    Private ReadOnly pieceMark As String

    Friend Sub New(ByVal id As String, ByVal startOffset As Double, ByVal length As Double, ByVal mark As String)
        pieceId = id
        pieceStartOffset = startOffset
        pieceLength = length
        ' A Nothing mark is stored as an empty string, so Mark never returns Nothing.
        pieceMark = If(mark, String.Empty)
    End Sub

    Friend ReadOnly Property Id As String
        Get
            Return pieceId
        End Get
    End Property

    Friend ReadOnly Property StartOffset As Double
        Get
            Return pieceStartOffset
        End Get
    End Property

    Friend ReadOnly Property Length As Double
        Get
            Return pieceLength
        End Get
    End Property

    Friend ReadOnly Property Mark As String
        Get
            Return pieceMark
        End Get
    End Property
End Class

''' <summary>
''' A compiled flight or landing between two nodes, given by their indexes in the profile's Nodes
''' list. The compiler always passes the consecutive indexes i and i + 1. Landings carry a step
''' count, rise and tread of zero.
''' </summary>
Friend NotInheritable Class BridgeConeStairCompiledProfileSegment
    Private ReadOnly segmentId As String
    Private ReadOnly segmentKind As BridgeConeStairDesignedSegmentKind
    Private ReadOnly startIndex As Integer
    Private ReadOnly finishIndex As Integer
    Private ReadOnly segmentLength As Double
    Private ReadOnly segmentHeight As Double
    Private ReadOnly count As Integer
    Private ReadOnly riser As Double
    Private ReadOnly tread As Double
    Private ReadOnly bodyThickness As Double
    Private ReadOnly segmentWidth As Double
    Private ReadOnly segmentMark As String
    Private ReadOnly landingMaterialPieces As ReadOnlyCollection(Of BridgeConeStairCompiledLandingMaterialPiece)

    Friend Sub New(ByVal id As String, ByVal kind As BridgeConeStairDesignedSegmentKind, ByVal startNodeIndex As Integer, ByVal endNodeIndex As Integer, ByVal length As Double, ByVal height As Double, ByVal stepCount As Integer, ByVal rise As Double, ByVal treadDepth As Double, ByVal thickness As Double, ByVal width As Double, ByVal mark As String, Optional ByVal materialPieces As List(Of BridgeConeStairCompiledLandingMaterialPiece) = Nothing)
        segmentId = id
        segmentKind = kind
        startIndex = startNodeIndex
        finishIndex = endNodeIndex
        segmentLength = length
        segmentHeight = height
        count = stepCount
        riser = rise
        tread = treadDepth
        bodyThickness = thickness
        segmentWidth = width
        segmentMark = mark
        ' AsReadOnly wraps the list without copying it. MaterialPieces stays Nothing when no
        ' pieces are given, which happens for flights and for construction types without a
        ' material layout.
        landingMaterialPieces = If(materialPieces Is Nothing, Nothing, materialPieces.AsReadOnly())
    End Sub

    Friend ReadOnly Property EndNodeIndex As Integer
        Get
            Return finishIndex
        End Get
    End Property

    Friend ReadOnly Property Height As Double
        Get
            Return segmentHeight
        End Get
    End Property

    Friend ReadOnly Property Id As String
        Get
            Return segmentId
        End Get
    End Property

    Friend ReadOnly Property Kind As BridgeConeStairDesignedSegmentKind
        Get
            Return segmentKind
        End Get
    End Property

    Friend ReadOnly Property Length As Double
        Get
            Return segmentLength
        End Get
    End Property

    Friend ReadOnly Property Mark As String
        Get
            Return segmentMark
        End Get
    End Property

    Friend ReadOnly Property MaterialPieces As IReadOnlyList(Of BridgeConeStairCompiledLandingMaterialPiece)
        Get
            Return landingMaterialPieces
        End Get
    End Property

    Friend ReadOnly Property Rise As Double
        Get
            Return riser
        End Get
    End Property

    Friend ReadOnly Property StartNodeIndex As Integer
        Get
            Return startIndex
        End Get
    End Property

    Friend ReadOnly Property StepCount As Integer
        Get
            Return count
        End Get
    End Property

    Friend ReadOnly Property Thickness As Double
        Get
            Return bodyThickness
        End Get
    End Property

    Friend ReadOnly Property TreadDepth As Double
        Get
            Return tread
        End Get
    End Property

    Friend ReadOnly Property Width As Double
        Get
            Return segmentWidth
        End Get
    End Property
End Class

''' <summary>
''' The compiled result: the node list and the segment list, in which segment k joins nodes k and k
''' + 1.
''' </summary>
Friend NotInheritable Class BridgeConeStairCompiledProfile
    Private ReadOnly compiledNodes As ReadOnlyCollection(Of BridgeConeStairCompiledProfileNode)
    Private ReadOnly compiledSegments As ReadOnlyCollection(Of BridgeConeStairCompiledProfileSegment)

    Friend Sub New(ByVal nodes As List(Of BridgeConeStairCompiledProfileNode), ByVal segments As List(Of BridgeConeStairCompiledProfileSegment))
        ' AsReadOnly wraps the compiler's lists without copying them. The compiler builds fresh
        ' lists for each profile, so no other code holds them.
        compiledNodes = nodes.AsReadOnly()
        compiledSegments = segments.AsReadOnly()
    End Sub

    Friend ReadOnly Property Nodes As IReadOnlyList(Of BridgeConeStairCompiledProfileNode)
        Get
            Return compiledNodes
        End Get
    End Property

    Friend ReadOnly Property Segments As IReadOnlyList(Of BridgeConeStairCompiledProfileSegment)
        Get
            Return compiledSegments
        End Get
    End Property
End Class

''' <summary>
''' A static class of shared functions. The constants cap the size of the profile so that oversized
''' input fails early instead of being allocated.
''' </summary>
Friend NotInheritable Class BridgeConeStairDesignedProfileCompiler
    ''' <summary>
    ''' The tolerance used for comparisons of length, riser and tread, and for landing-chain spread.
    ''' The values appear to be in metres, so 1e-8 absorbs only floating-point noise.
    ''' </summary>
    Private Const ComparisonTolerance As Double = 0.00000001
    ''' <summary>
    ''' A layout may hold at most 4096 nodes, interior nodes plus the two endpoints, and therefore
    ''' at most 4095 segments. The step and landing-piece totals are summed across the whole
    ''' profile.
    ''' </summary>
    Private Const MaximumNodeCount As Integer = 4096
    Private Const MaximumSegmentCount As Integer = 4095
    Private Const MaximumAggregateStepCount As Long = 10000
    Private Const MaximumLandingMaterialPieceCount As Integer = 20000
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Entry point. The resolver's designed-profile validation and the common range checks run
    ''' first. A missing layout gives the automatic single-flight profile. An authored layout cannot
    ''' be combined with flight overrides.
    ''' </summary>
    Friend Shared Function Compile(ByVal stair As BridgeConeStairDesignParameters, ByVal resolved As BridgeConeStairResolvedProfile, ByVal coneGeometry As BridgeConeDesignGeometryResult, ByVal terrain As BridgeConeTerrainSampler) As BridgeConeStairCompiledProfile
        If stair Is Nothing Then
            Throw New ArgumentNullException("stair")
        End If
        If resolved Is Nothing Then
            Throw New ArgumentNullException("resolved")
        End If
        BridgeConeStairResolver.ValidateDesignedProfile(stair)
        ' The authored and automatic paths both rely on this: a positive finite run length, finite
        ' end elevations, and riser and tread bounds in which the minimum does not exceed the
        ' maximum.
        ValidateCommonInputs(stair, resolved)
        Dim layout As BridgeConeStairDesignedLayoutParameters = stair.DesignedProfile.Layout
        If layout Is Nothing Then
            Return CompileAutomaticProfile(stair, resolved)
        End If
        If stair.FlightOverrides IsNot Nothing AndAlso stair.FlightOverrides.Count > 0 Then
            Throw New InvalidDataException("Для составного проектного профиля нельзя одновременно задавать переопределения маршей.")
        End If
        Return CompileAuthoredProfile(stair, resolved, layout)
    End Function

    ''' <summary>
    ''' Same checks as Compile, but the caller supplies the layout directly, so the layout must not
    ''' be Nothing and the automatic path is never taken.
    ''' </summary>
    Friend Shared Function CompileGeneratedLayout(ByVal stair As BridgeConeStairDesignParameters, ByVal resolved As BridgeConeStairResolvedProfile, ByVal layout As BridgeConeStairDesignedLayoutParameters) As BridgeConeStairCompiledProfile
        If stair Is Nothing Then
            Throw New ArgumentNullException("stair")
        End If
        If resolved Is Nothing Then
            Throw New ArgumentNullException("resolved")
        End If
        If layout Is Nothing Then
            Throw New ArgumentNullException("layout")
        End If
        BridgeConeStairResolver.ValidateDesignedProfile(stair)
        ValidateCommonInputs(stair, resolved)
        If stair.FlightOverrides IsNot Nothing AndAlso stair.FlightOverrides.Count > 0 Then
            Throw New InvalidDataException("Для составного проектного профиля нельзя одновременно задавать переопределения маршей.")
        End If
        Return CompileAuthoredProfile(stair, resolved, layout)
    End Function

    ''' <summary>
    ''' Builds a single flight from the upper node to the lower node. The converter chooses the step
    ''' count for the full run length and height, and rise and tread are divided evenly from it.
    ''' </summary>
    Private Shared Function CompileAutomaticProfile(ByVal stair As BridgeConeStairDesignParameters, ByVal resolved As BridgeConeStairResolvedProfile) As BridgeConeStairCompiledProfile
        RequireFinitePositive(stair.SlabThickness, "Толщина лестницы")
        ' Positive when the run descends. For example, an upper elevation of 12.0 and an end
        ' elevation of 10.5 give a height of 1.5.
        Dim totalHeight As Double = resolved.UpperWalkingElevation - resolved.EndWalkingElevation
        Dim stepCount As Integer = BridgeConeStairConstructionConverter.ResolveSingleFlightStepCount(stair, resolved.RunLength, totalHeight)
        If stepCount > MaximumAggregateStepCount Then
            Throw BudgetException()
        End If
        ' Both nodes are endpoints with no id: station 0 at the upper elevation and the run length
        ' at the end elevation.
        Dim nodes As New List(Of BridgeConeStairCompiledProfileNode)(2) From {
            New BridgeConeStairCompiledProfileNode(Nothing, 0.0, resolved.UpperWalkingElevation, True),
            New BridgeConeStairCompiledProfileNode(Nothing, resolved.RunLength, resolved.EndWalkingElevation, True)}
        ' For example, a run length of 3.0, a height of 1.5 and 10 steps give a rise of 0.15 and a
        ' tread of 0.3. The segment uses the stair's slab thickness and width, and an empty mark.
        Dim segments As New List(Of BridgeConeStairCompiledProfileSegment)(1) From {
            New BridgeConeStairCompiledProfileSegment(Nothing, BridgeConeStairDesignedSegmentKind.Flight, 0, 1, resolved.RunLength, totalHeight, stepCount, totalHeight / stepCount, resolved.RunLength / stepCount, stair.SlabThickness, stair.Width, String.Empty)}
        Return New BridgeConeStairCompiledProfile(nodes, segments)
    End Function

    ''' <summary>
    ''' The layout lists only the interior nodes. The endpoints come from the resolved profile, so
    ''' the first and last elevations can never be authored. Segments are matched to node pairs by
    ''' position in the list.
    ''' </summary>
    Private Shared Function CompileAuthoredProfile(ByVal stair As BridgeConeStairDesignParameters, ByVal resolved As BridgeConeStairResolvedProfile, ByVal layout As BridgeConeStairDesignedLayoutParameters) As BridgeConeStairCompiledProfile
        If layout.InteriorNodes Is Nothing OrElse layout.Segments Is Nothing Then
            Throw New InvalidDataException("Узлы и участки составного проектного профиля должны быть заданы.")
        End If
        ' Adding 2 in Long avoids Integer overflow if the interior count is near Integer.MaxValue.
        Dim totalNodeCount As Long = CLng(layout.InteriorNodes.Count) + 2
        Dim segmentCount As Long = CLng(layout.Segments.Count)
        ' There must be exactly one fewer segment than nodes. For example, 3 interior nodes give 5
        ' nodes and require 4 segments. Zero interior nodes give 2 nodes and 1 segment.
        If totalNodeCount < 2 OrElse totalNodeCount > MaximumNodeCount OrElse segmentCount < 1 OrElse segmentCount > MaximumSegmentCount OrElse segmentCount <> totalNodeCount - 1 Then
            Throw New InvalidDataException("Размер составного проектного профиля недопустим.")
        End If

        Dim nodeCount As Integer = CInt(totalNodeCount)
        ' Parallel arrays indexed by node. Slot 0 and the last slot are the endpoints, and their
        ' identifiers stay Nothing.
        Dim stations(nodeCount - 1) As Double
        Dim elevations(nodeCount - 1) As Double
        Dim identifiers(nodeCount - 1) As String
        stations(0) = 0.0
        elevations(0) = resolved.UpperWalkingElevation
        stations(nodeCount - 1) = resolved.RunLength
        elevations(nodeCount - 1) = resolved.EndWalkingElevation

        ' Nodes and segments share one set of ids, so a segment cannot reuse a node's id. Ordinal
        ' comparison makes the check case-sensitive.
        Dim usedIds As New HashSet(Of String)(StringComparer.Ordinal)
        For i As Integer = 0 To layout.InteriorNodes.Count - 1
            Dim node As BridgeConeStairDesignedLayoutNodeParameters = layout.InteriorNodes(i)
            If node Is Nothing Then
                Throw New InvalidDataException("Узел составного проектного профиля не задан.")
            End If
            ValidateAuthoredId(node.Id, usedIds)
            RequireFinite(node.Station, "Положение узла проектного профиля")
            RequireFinite(node.WalkingElevation, "Отметка узла проектного профиля")
            ' Interior node i goes into slot i + 1 and is compared with slot i, which holds the
            ' previous node's station, or 0.0 for the first one. Stations must therefore rise
            ' strictly, stay above 0 and stay below the run length, so every segment length is
            ' positive.
            If node.Station <= stations(i) OrElse node.Station >= resolved.RunLength Then
                Throw New InvalidDataException("Положения узлов проектного профиля должны строго возрастать внутри длины лестницы.")
            End If
            identifiers(i + 1) = node.Id
            stations(i + 1) = node.Station
            elevations(i + 1) = node.WalkingElevation
        Next
        ' Checks the last gap. With no interior nodes this compares the run length with 0.0.
        If stations(nodeCount - 1) <= stations(nodeCount - 2) Then
            Throw New InvalidDataException("Положения узлов проектного профиля должны строго возрастать.")
        End If

        ' Segment entries are checked here for nulls and kinds. CanonicalizeLandings relies on
        ' this, because it reads Kind without a null check.
        For Each segment As BridgeConeStairDesignedLayoutSegmentParameters In layout.Segments
            If segment Is Nothing Then
                Throw New InvalidDataException("Участок составного проектного профиля не задан.")
            End If
            ValidateAuthoredId(segment.Id, usedIds)
            If Not [Enum].IsDefined(GetType(BridgeConeStairDesignedSegmentKind), segment.Kind) Then
                Throw New InvalidDataException("Тип участка проектного профиля не задан.")
            End If
            RequireFinitePositive(segment.Thickness, "Толщина участка проектного профиля")
            ' A landing width may only widen a landing. A width less than the stair width is
            ' rejected.
            If segment.LandingWidth.HasValue Then
                If segment.Kind <> BridgeConeStairDesignedSegmentKind.Landing Then
                    Throw New InvalidDataException("Ширину площадки можно задавать только для площадки.")
                End If
                RequireFinitePositive(segment.LandingWidth.Value, "Ширина площадки")
                If segment.LandingWidth.Value < stair.Width Then
                    Throw New InvalidDataException("Ширина площадки не может быть меньше ширины лестницы.")
                End If
            End If
        Next

        ' Must run after the null and kind checks and before the height checks below. It rewrites
        ' interior elevations so that the exact-zero landing test can pass, and flights next to a
        ' landing then use the rewritten node elevations.
        CanonicalizeLandings(layout.Segments, elevations)

        ' Явные решения всех участков валидируются и разрешаются до выделения итоговых списков профиля.
        Dim stepCounts(layout.Segments.Count - 1) As Integer
        Dim landingPieces(layout.Segments.Count - 1) As List(Of BridgeConeStairCompiledLandingMaterialPiece)
        Dim landingMaterialIds As New HashSet(Of String)(StringComparer.Ordinal)
        ' Material pieces are read only for precast concrete and steel. For any other type they
        ' are ignored, and the segments get Nothing for MaterialPieces.
        Dim constructionHasMaterialLayout As Boolean = stair.ConstructionType = BridgeConeStairConstructionType.PrecastConcrete OrElse stair.ConstructionType = BridgeConeStairConstructionType.Steel
        If constructionHasMaterialLayout Then
            Dim totalLandingPieceCount As Long = 0
            ' Counts pieces on every segment, flights included, before any piece is compiled, so
            ' the 20000 limit for the whole profile fails fast. The total is held in a Long.
            For Each source As BridgeConeStairDesignedLayoutSegmentParameters In layout.Segments
                If source.MaterialPieces IsNot Nothing Then
                    totalLandingPieceCount += source.MaterialPieces.Count
                    If totalLandingPieceCount > MaximumLandingMaterialPieceCount Then
                        Throw New InvalidDataException("Общее число материальных элементов площадок превышает предел 20000.")
                    End If
                End If
            Next
        End If
        Dim expandedStepCount As Long = 0
        ' Resolves each segment against its own node pair: segment index spans nodes index and
        ' index + 1.
        For index As Integer = 0 To layout.Segments.Count - 1
            Dim segment As BridgeConeStairDesignedLayoutSegmentParameters = layout.Segments(index)
            Dim localLength As Double = stations(index + 1) - stations(index)
            ' Start minus end elevation, so a descending flight gives a positive value.
            Dim localHeight As Double = elevations(index) - elevations(index + 1)
            If segment.Kind = BridgeConeStairDesignedSegmentKind.Flight Then
                ' The difference of two finite elevations can still overflow to infinity, hence
                ' the finiteness check next to the direction check.
                If localHeight <= 0.0 OrElse Not IsFinite(localHeight) Then
                    Throw New InvalidDataException("Марш проектного профиля должен идти вниз от начала к концу.")
                End If
                Dim requestedStepCount As Integer = segment.StepCount
                If requestedStepCount < 0 Then
                    Throw New InvalidDataException("Число ступеней не может быть отрицательным.")
                End If
                ' A step count of zero asks the converter to choose one. A nonzero count must keep
                ' riser and tread within the stair's bounds.
                If requestedStepCount = 0 Then
                    requestedStepCount = BridgeConeStairConstructionConverter.ResolveSingleFlightStepCount(stair, localLength, localHeight)
                Else
                    ValidateExplicitStepCount(stair, localLength, localHeight, requestedStepCount)
                End If
                ' The running total in Long is checked after each flight, so the step budget fails
                ' at the first flight that exceeds it.
                expandedStepCount += requestedStepCount
                If expandedStepCount > MaximumAggregateStepCount Then
                    Throw BudgetException()
                End If
                stepCounts(index) = requestedStepCount
            Else
                If segment.StepCount <> 0 Then
                    Throw New InvalidDataException("Для площадки число ступеней должно быть равно нулю.")
                End If
                ' Exact comparison with zero is sound because landing chains now share a single
                ' elevation value after canonicalization.
                If localHeight <> 0.0 Then
                    Throw New InvalidDataException("Площадка проектного профиля должна быть горизонтальной.")
                End If
                ' The tolerance lets a landing 1e-8 shorter than the minimum pass. A minimum of 0
                ' accepts any positive length.
                If localLength + ComparisonTolerance < stair.MinimumLandingLength Then
                    Throw New InvalidDataException("Длина площадки меньше минимально допустимой.")
                End If
            End If
            ' A landing's pieces are checked against its own length. The id set is shared across
            ' all landings, so piece ids are unique across the whole profile.
            If constructionHasMaterialLayout AndAlso segment.MaterialPieces IsNot Nothing Then
                If segment.Kind <> BridgeConeStairDesignedSegmentKind.Landing Then
                    Throw New InvalidDataException("Материальные элементы можно задавать только для площадки.")
                End If
                landingPieces(index) = CompileLandingMaterialPieces(segment.MaterialPieces, localLength, landingMaterialIds)
            End If
        Next

        ' Only the first and last nodes are flagged as endpoints.
        Dim nodes As New List(Of BridgeConeStairCompiledProfileNode)(nodeCount)
        For i As Integer = 0 To nodeCount - 1
            nodes.Add(New BridgeConeStairCompiledProfileNode(identifiers(i), stations(i), elevations(i), i = 0 OrElse i = nodeCount - 1))
        Next
        Dim segments As New List(Of BridgeConeStairCompiledProfileSegment)(layout.Segments.Count)
        For i As Integer = 0 To layout.Segments.Count - 1
            Dim source As BridgeConeStairDesignedLayoutSegmentParameters = layout.Segments(i)
            Dim localLength As Double = stations(i + 1) - stations(i)
            Dim localHeight As Double = elevations(i) - elevations(i + 1)
            Dim localStepCount As Integer = stepCounts(i)
            ' Landings keep a step count of zero, so their rise, tread and height are stored as
            ' zero. A flight with length 2.4, height 1.2 and 8 steps gets a rise of 0.15 and a
            ' tread of 0.3.
            Dim rise As Double = If(localStepCount = 0, 0.0, localHeight / localStepCount)
            Dim tread As Double = If(localStepCount = 0, 0.0, localLength / localStepCount)
            ' The authored landing width applies only to landings. Flights always use the stair
            ' width.
            Dim width As Double = If(source.Kind = BridgeConeStairDesignedSegmentKind.Landing AndAlso source.LandingWidth.HasValue, source.LandingWidth.Value, stair.Width)
            segments.Add(New BridgeConeStairCompiledProfileSegment(source.Id, source.Kind, i, i + 1, localLength, If(localStepCount = 0, 0.0, localHeight), localStepCount, rise, tread, source.Thickness, width, If(source.Mark, String.Empty), landingPieces(i)))
        Next
        Return New BridgeConeStairCompiledProfile(nodes, segments)
    End Function

    ''' <summary>
    ''' Validates one landing's pieces, checking ids, finite offsets, containment within the landing
    ''' and overlap. It returns them sorted by start offset. An empty list is an error, while a
    ''' Nothing list never reaches this point.
    ''' </summary>
    Private Shared Function CompileLandingMaterialPieces(ByVal source As List(Of BridgeConeStairDesignedLandingMaterialPieceParameters), ByVal landingLength As Double, ByVal usedIds As HashSet(Of String)) As List(Of BridgeConeStairCompiledLandingMaterialPiece)
        If source.Count = 0 Then
            Throw New InvalidDataException("Список материальных элементов площадки не может быть пустым.")
        End If
        If source.Count > MaximumLandingMaterialPieceCount Then
            Throw New InvalidDataException("Число материальных элементов одной площадки превышает предел 20000.")
        End If
        Dim result As New List(Of BridgeConeStairCompiledLandingMaterialPiece)(source.Count)
        For Each piece As BridgeConeStairDesignedLandingMaterialPieceParameters In source
            If piece Is Nothing Then
                Throw New InvalidDataException("Материальный элемент площадки не задан.")
            End If
            ' The set comes from the caller and persists across landings, so an id used on an
            ' earlier landing is rejected here too.
            If String.IsNullOrWhiteSpace(piece.Id) OrElse Not usedIds.Add(piece.Id) Then
                Throw New InvalidDataException("Идентификаторы материальных элементов площадок должны быть непустыми и уникальными.")
            End If
            RequireFinite(piece.StartOffset, "Начало материального элемента площадки")
            RequireFinitePositive(piece.Length, "Длина материального элемента площадки")
            If piece.StartOffset < 0.0 Then
                Throw New InvalidDataException("Начало материального элемента площадки не может быть отрицательным.")
            End If
            ' The end must also be greater than the start, because a length too small for the
            ' magnitude of the start is lost when they are added. For example, 1e20 + 1 equals
            ' 1e20.
            Dim finishOffset As Double = piece.StartOffset + piece.Length
            If Not IsFinite(finishOffset) OrElse finishOffset <= piece.StartOffset OrElse finishOffset > landingLength + ComparisonTolerance Then
                Throw New InvalidDataException("Материальный элемент выходит за длину площадки или не представим численно.")
            End If
            result.Add(New BridgeConeStairCompiledLandingMaterialPiece(piece.Id, piece.StartOffset, piece.Length, piece.Mark))
        Next
        ' OrderBy is stable, so the result is in offset order and pieces with equal starts keep
        ' their input order.
        result = result.OrderBy(Function(item) item.StartOffset).ToList()
        Dim previousFinish As Double = -1.0
        For Each piece As BridgeConeStairCompiledLandingMaterialPiece In result
            ' A previous finish of -1 makes the check skip the first piece. Pieces may touch or
            ' leave gaps. For example, [0, 1.2] followed by a piece starting at 1.2 passes, while
            ' a piece starting at 1.1 fails as an overlap.
            If previousFinish >= 0.0 AndAlso piece.StartOffset < previousFinish - ComparisonTolerance Then
                Throw New InvalidDataException("Материальные элементы площадки перекрываются.")
            End If
            previousFinish = piece.StartOffset + piece.Length
        Next
        Return result
    End Function

    ''' <summary>
    ''' Walks through runs of consecutive landings. A run from segment chainStart to chainEnd spans
    ''' nodes chainStart to chainEnd + 1. Their elevations must agree within tolerance, and then one
    ''' value is written into every interior node of the run. The endpoint elevations are never
    ''' rewritten. This also moves the start or end of any flight next to the run.
    ''' </summary>
    Private Shared Sub CanonicalizeLandings(ByVal segments As List(Of BridgeConeStairDesignedLayoutSegmentParameters), ByVal elevations As Double())
        Dim index As Integer = 0
        While index < segments.Count
            If segments(index).Kind <> BridgeConeStairDesignedSegmentKind.Landing Then
                index += 1
                Continue While
            End If
            Dim chainStart As Integer = index
            ' Extends the run while the next segment is also a landing.
            While index + 1 < segments.Count AndAlso segments(index + 1).Kind = BridgeConeStairDesignedSegmentKind.Landing
                index += 1
            End While
            Dim chainEnd As Integer = index
            Dim lowest As Double = elevations(chainStart)
            Dim highest As Double = lowest
            For nodeIndex As Integer = chainStart + 1 To chainEnd + 1
                lowest = Math.Min(lowest, elevations(nodeIndex))
                highest = Math.Max(highest, elevations(nodeIndex))
            Next
            ' The spread is measured across all nodes of the run, so several small steps that add
            ' up to more than 1e-8 are rejected.
            If highest - lowest > ComparisonTolerance Then
                Throw New InvalidDataException("Отметки связанной цепочки площадок расходятся больше допустимого.")
            End If
            ' A run touches the upper end when it starts at segment 0, and touches the lower end
            ' when its last node is the final node.
            Dim touchesUpper As Boolean = chainStart = 0
            Dim touchesLower As Boolean = chainEnd + 1 = elevations.Length - 1
            Dim finalElevation As Double
            ' A run that touches both ends would need the fixed endpoints to be one level, so here
            ' they must be exactly equal and not merely within tolerance.
            If touchesUpper AndAlso touchesLower Then
                If elevations(0) <> elevations(elevations.Length - 1) Then
                    Throw New InvalidDataException("Конечные отметки цепочки площадок должны точно совпадать.")
                End If
                finalElevation = elevations(0)
            ElseIf touchesUpper Then
                finalElevation = elevations(0)
            ElseIf touchesLower Then
                finalElevation = elevations(elevations.Length - 1)
            Else
                ' An interior run takes its first node's elevation. For example, 5.0, 5.000000004
                ' and 4.999999998 spread 6e-9, so all three become 5.0.
                finalElevation = elevations(chainStart)
            End If
            ' Node 0 and the last node are skipped, so the elevations from the resolved profile
            ' stay untouched.
            For nodeIndex As Integer = chainStart To chainEnd + 1
                If nodeIndex > 0 AndAlso nodeIndex < elevations.Length - 1 Then
                    elevations(nodeIndex) = finalElevation
                End If
            Next
            ' Moves past chainEnd to the segment after the run, which is not a landing.
            index += 1
        End While
    End Sub

    ''' <summary>
    ''' Range checks shared by both compile paths: positive lengths and riser and tread bounds,
    ''' finite elevations, a non-negative minimum landing length, and a minimum no greater than its
    ''' maximum.
    ''' </summary>
    Private Shared Sub ValidateCommonInputs(ByVal stair As BridgeConeStairDesignParameters, ByVal resolved As BridgeConeStairResolvedProfile)
        RequireFinitePositive(resolved.RunLength, "Длина проектного профиля")
        RequireFinite(resolved.UpperWalkingElevation, "Верхняя отметка проектного профиля")
        RequireFinite(resolved.EndWalkingElevation, "Нижняя отметка проектного профиля")
        RequireFinitePositive(stair.MinimumRiserHeight, "Минимальная высота подступенка")
        RequireFinitePositive(stair.MaximumRiserHeight, "Максимальная высота подступенка")
        RequireFinitePositive(stair.MinimumTreadDepth, "Минимальная глубина проступи")
        RequireFinitePositive(stair.MaximumTreadDepth, "Максимальная глубина проступи")
        RequireFinite(stair.MinimumLandingLength, "Минимальная длина площадки")
        If stair.MinimumLandingLength < 0.0 Then
            Throw New InvalidDataException("Минимальная длина площадки не может быть отрицательной.")
        End If
        If stair.MinimumRiserHeight > stair.MaximumRiserHeight OrElse stair.MinimumTreadDepth > stair.MaximumTreadDepth Then
            Throw New InvalidDataException("Минимальные размеры ступеней превышают максимальные.")
        End If
    End Sub

    ''' <summary>
    ''' Divides height and length evenly by the count and checks that both lie within the stair's
    ''' bounds, widened by the tolerance. For example, length 3.0 and height 1.5 with 10 steps give
    ''' a riser of 0.15 and a tread of 0.3. With 5 steps the riser is 0.3, which a maximum riser of
    ''' 0.18 rejects.
    ''' </summary>
    Private Shared Sub ValidateExplicitStepCount(ByVal stair As BridgeConeStairDesignParameters, ByVal length As Double, ByVal height As Double, ByVal count As Integer)
        If count <= 0 Then
            Throw New InvalidDataException("Число ступеней должно быть положительным.")
        End If
        Dim riser As Double = height / count
        Dim tread As Double = length / count
        If riser < stair.MinimumRiserHeight - ComparisonTolerance OrElse riser > stair.MaximumRiserHeight + ComparisonTolerance OrElse tread < stair.MinimumTreadDepth - ComparisonTolerance OrElse tread > stair.MaximumTreadDepth + ComparisonTolerance Then
            Throw New InvalidDataException("Явное число ступеней не соответствует допустимым размерам.")
        End If
    End Sub

    Private Shared Sub ValidateAuthoredId(ByVal id As String, ByVal used As HashSet(Of String))
        ' HashSet.Add returns False for a duplicate, so a single call both checks and records the
        ' id. Ids that are blank or only whitespace are rejected.
        If String.IsNullOrWhiteSpace(id) OrElse Not used.Add(id) Then
            Throw New InvalidDataException("Идентификаторы узлов и участков должны быть непустыми и уникальными.")
        End If
    End Sub

    ''' <summary>
    ''' Returns the exception and does not throw it. Callers throw it, so both step-budget checks
    ''' share one message.
    ''' </summary>
    Private Shared Function BudgetException() As InvalidDataException
        Return New InvalidDataException("Суммарное число ступеней превышает допустимый предел.")
    End Function

    Private Shared Sub RequireFinitePositive(ByVal value As Double, ByVal caption As String)
        If Not IsFinite(value) OrElse value <= 0.0 Then
            Throw New InvalidDataException(caption & " должна быть положительным числом.")
        End If
    End Sub

    Private Shared Sub RequireFinite(ByVal value As Double, ByVal caption As String)
        If Not IsFinite(value) Then
            Throw New InvalidDataException(caption & " содержит недопустимое число.")
        End If
    End Sub

    ''' <summary>
    ''' Rejects NaN and positive or negative infinity.
    ''' </summary>
    Private Shared Function IsFinite(ByVal value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function
End Class
