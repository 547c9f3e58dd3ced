' Builds an automatic stair layout from the finished cone surface traced along the stair axis, and
' also shifts resolved and compiled stair profiles vertically and holds the quantity-result data
' classes. TryCreate splits the axis at every traced segment boundary and reads one elevation for
' each interval. It then checks that the surface covers the axis, is unambiguous and is
' continuous, and merges collinear pieces. Nearly level pieces are snapped to one elevation, and
' each piece becomes a landing or a flight, with interior nodes at the joints. The quantity
' classes only carry values and have Friend constructors, so only this assembly creates them.
Imports System.Globalization
Imports System.IO

''' <summary>
''' Has only shared members, and the private constructor blocks instances.
''' </summary>
Friend NotInheritable Class BridgeConeStairAutomaticSurfaceProfile

    ''' <summary>
    ''' A single tolerance is used for stations, elevations and slope drift alike, so all of them
    ''' are compared in the same length unit.
    ''' </summary>
    Private Const Tolerance As Double = 0.00000001

    ''' <summary>
    ''' A straight piece of the walking profile between two stations. It is immutable, so every
    ''' adjustment replaces the list element with a new value.
    ''' </summary>
    Private Structure ProfilePiece
        Friend Sub New(startStationValue As Double, startZValue As Double, endStationValue As Double, endZValue As Double)
            StartStation = startStationValue
            StartZ = startZValue
            EndStation = endStationValue
            EndZ = endZValue
        End Sub

        Friend ReadOnly StartStation As Double
        Friend ReadOnly StartZ As Double
        Friend ReadOnly EndStation As Double
        Friend ReadOnly EndZ As Double
    End Structure

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns False with a failure note for coverage, ambiguity, gap or ascent problems.
    ''' ElevationAt can instead throw InvalidDataException. The outputs are reset first so a failed
    ''' call never leaves stale values, and resolved is used without a null check.
    ''' </summary>
    Friend Shared Function TryCreate(stair As BridgeConeStairDesignParameters, resolved As BridgeConeStairResolvedProfile,
                                     coneGeometry As BridgeConeDesignGeometryResult, ByRef effectiveResolved As BridgeConeStairResolvedProfile,
                                     ByRef layout As BridgeConeStairDesignedLayoutParameters, ByRef failureNote As String) As Boolean
        effectiveResolved = Nothing
        layout = Nothing
        failureNote = String.Empty

        If coneGeometry Is Nothing OrElse coneGeometry.FinishedSurfaceGrid Is Nothing OrElse coneGeometry.FinishedSurfaceGrid.Count = 0 Then
            failureNote = "Готовая поверхность конуса не задана."
            Return False
        End If

        Dim segments = BridgeConeStairAxisSectionGeometry.TraceFinishedSurface(
            coneGeometry, resolved.Anchor, resolved.DirectionX, resolved.DirectionY, resolved.RunLength)
        If segments.Count = 0 Then
            failureNote = "Ось лестницы не покрыта готовой поверхностью конуса."
            Return False
        End If

        ' Station 0 and RunLength are always break points, and segment ends are clamped into that
        ' range. For example, segments 0–3 and 3–7.5 with RunLength 6 give 0, 6, 0, 3, 3, 6, which
        ' sort and collapse to 0, 3, 6.
        Dim breakStations As New List(Of Double) From {0.0R, resolved.RunLength}
        For Each segment As BridgeConeStairAxisSectionSegment In segments
            If segment.EndStation > Tolerance AndAlso segment.StartStation < resolved.RunLength - Tolerance Then
                breakStations.Add(Math.Max(0.0R, Math.Min(resolved.RunLength, segment.StartStation)))
                breakStations.Add(Math.Max(0.0R, Math.Min(resolved.RunLength, segment.EndStation)))
            End If
        Next
        breakStations.Sort()
        ' DistinctStations relies on the list already being sorted.
        breakStations = DistinctStations(breakStations)

        Dim pieces As New List(Of ProfilePiece)()
        For index As Integer = 0 To breakStations.Count - 2
            Dim startStation = breakStations(index)
            Dim endStation = breakStations(index + 1)
            If endStation - startStation <= Tolerance Then
                Continue For
            End If

            ' No segment endpoint lies strictly inside an interval, so any segment covering the
            ' midpoint covers the whole interval. One sample per interval is therefore enough to
            ' pick the candidates.
            Dim sampleStation = startStation + (endStation - startStation) * 0.5R
            Dim candidates As New List(Of BridgeConeStairAxisSectionSegment)()
            For Each segment As BridgeConeStairAxisSectionSegment In segments
                If segment.StartStation <= sampleStation + Tolerance AndAlso
                   segment.EndStation >= sampleStation - Tolerance Then
                    candidates.Add(segment)
                End If
            Next

            If candidates.Count = 0 Then
                failureNote = "Готовая поверхность конуса не покрывает всю ось лестницы."
                Return False
            End If

            ' Both interval ends are evaluated on the first candidate's line. Any other candidate
            ' must agree within Tolerance at both ends, or the surface is rejected as ambiguous,
            ' for example where two surfaces overlap at different heights.
            Dim startZ = ElevationAt(candidates(0), startStation)
            Dim endZ = ElevationAt(candidates(0), endStation)
            For candidateIndex As Integer = 1 To candidates.Count - 1
                Dim candidateStartZ = ElevationAt(candidates(candidateIndex), startStation)
                Dim candidateEndZ = ElevationAt(candidates(candidateIndex), endStation)
                If Math.Abs(candidateStartZ - startZ) > Tolerance OrElse Math.Abs(candidateEndZ - endZ) > Tolerance Then
                    failureNote = "Готовая поверхность конуса неоднозначна вдоль оси лестницы."
                    Return False
                End If
            Next

            pieces.Add(New ProfilePiece(startStation, startZ, endStation, endZ))
        Next

        ' This catches an empty piece list, which happens when RunLength is within Tolerance of
        ' zero so no interval is wide enough. It also catches a profile that does not start at
        ' station 0 or reach RunLength.
        If pieces.Count = 0 OrElse pieces(0).StartStation > Tolerance OrElse
           resolved.RunLength - pieces(pieces.Count - 1).EndStation > Tolerance Then
            failureNote = "Готовая поверхность конуса не покрывает всю ось лестницы."
            Return False
        End If

        Dim collinearPieces As New List(Of ProfilePiece)()
        For Each piece As ProfilePiece In pieces
            If collinearPieces.Count = 0 Then
                collinearPieces.Add(piece)
                Continue For
            End If

            Dim previous = collinearPieces(collinearPieces.Count - 1)
            ' Adjacent pieces must share their joint in both station and elevation. A vertical
            ' step between two traced segments is reported as a break in the surface.
            If Math.Abs(previous.EndStation - piece.StartStation) > Tolerance OrElse
               Math.Abs(previous.EndZ - piece.StartZ) > Tolerance Then
                failureNote = "Готовая поверхность конуса имеет разрыв вдоль оси лестницы."
                Return False
            End If

            ' A collinear neighbour extends the last kept piece from its start to the new end, so
            ' a straight run made of several traced segments becomes one piece.
            If AreCollinear(previous, piece) Then
                collinearPieces(collinearPieces.Count - 1) = New ProfilePiece(
                    previous.StartStation, previous.StartZ, piece.EndStation, piece.EndZ)
            Else
                collinearPieces.Add(piece)
            End If
        Next

        For index As Integer = 0 To collinearPieces.Count - 1
            Dim piece = collinearPieces(index)
            ' A nearly level piece is set to the mean of its two ends, for example 10.000000004
            ' and 9.999999998 both become 10.000000001. The neighbours' shared ends are moved to
            ' the same value so the joints stay continuous and the landing is exactly level.
            If Math.Abs(piece.EndZ - piece.StartZ) <= Tolerance Then
                Dim sharedZ = (piece.StartZ + piece.EndZ) * 0.5R
                collinearPieces(index) = New ProfilePiece(piece.StartStation, sharedZ, piece.EndStation, sharedZ)
                If index > 0 Then
                    Dim previous = collinearPieces(index - 1)
                    collinearPieces(index - 1) = New ProfilePiece(previous.StartStation, previous.StartZ, previous.EndStation, sharedZ)
                End If
                If index + 1 < collinearPieces.Count Then
                    Dim nextPiece = collinearPieces(index + 1)
                    collinearPieces(index + 1) = New ProfilePiece(nextPiece.StartStation, sharedZ, nextPiece.EndStation, nextPiece.EndZ)
                End If
            End If
        Next

        Dim derivedLayout As New BridgeConeStairDesignedLayoutParameters()
        Dim flightThickness = BridgeConeStairConstructionConverter.DefaultDesignedFlightThickness(stair)
        Dim landingThickness = DefaultLandingThickness(stair)
        For index As Integer = 0 To collinearPieces.Count - 1
            Dim piece = collinearPieces(index)
            ' The profile must not rise from station 0 to RunLength. Any piece ending more than
            ' Tolerance above its start fails the whole layout.
            If piece.EndZ > piece.StartZ + Tolerance Then
                failureNote = "Готовая поверхность конуса имеет восходящий участок."
                Return False
            End If

            Dim kind As BridgeConeStairDesignedSegmentKind
            ' This uses the same tolerance as the snapping step, so every snapped piece becomes a
            ' landing.
            If Math.Abs(piece.EndZ - piece.StartZ) <= Tolerance Then
                kind = BridgeConeStairDesignedSegmentKind.Landing
            Else
                kind = BridgeConeStairDesignedSegmentKind.Flight
            End If
            ' N pieces give N segments and N−1 interior nodes. Ids are numbered from 1, and each
            ' node sits at the end of the piece before it.
            derivedLayout.Segments.Add(New BridgeConeStairDesignedLayoutSegmentParameters() With {
                .Id = "automatic-segment-" & (index + 1).ToString(CultureInfo.InvariantCulture),
                .Kind = kind,
                .Mark = String.Empty,
                .StepCount = 0,
                .Thickness = If(kind = BridgeConeStairDesignedSegmentKind.Landing, landingThickness, flightThickness)
            })
            If index < collinearPieces.Count - 1 Then
                derivedLayout.InteriorNodes.Add(New BridgeConeStairDesignedLayoutNodeParameters() With {
                    .Id = "automatic-node-" & (index + 1).ToString(CultureInfo.InvariantCulture),
                    .Station = piece.EndStation,
                    .WalkingElevation = piece.EndZ
                })
            End If
        Next

        ' The returned resolved profile keeps the original plan geometry. Its upper and end
        ' walking elevations are taken from the first and last profile pieces.
        effectiveResolved = WithWalkingElevations(
            resolved, collinearPieces(0).StartZ, collinearPieces(collinearPieces.Count - 1).EndZ)
        layout = derivedLayout
        Return True
    End Function

    ''' <summary>
    ''' Moves both walking elevations, and with them the Z of the anchor and end point, by deltaZ.
    ''' </summary>
    Friend Shared Function ShiftResolved(source As BridgeConeStairResolvedProfile, deltaZ As Double) As BridgeConeStairResolvedProfile
        Return WithWalkingElevations(
            source,
            source.UpperWalkingElevation + deltaZ,
            source.EndWalkingElevation + deltaZ)
    End Function

    ''' <summary>
    ''' Rebuilds every node with its elevation raised by deltaZ, keeping its id, station and
    ''' endpoint flag. The segment entries are placed unchanged into a new list.
    ''' </summary>
    Friend Shared Function ShiftCompiled(source As BridgeConeStairCompiledProfile, deltaZ As Double) As BridgeConeStairCompiledProfile
        Dim nodes As New List(Of BridgeConeStairCompiledProfileNode)(source.Nodes.Count)
        For Each node As BridgeConeStairCompiledProfileNode In source.Nodes
            nodes.Add(New BridgeConeStairCompiledProfileNode(
                node.Id, node.Station, node.WalkingElevation + deltaZ, node.IsEndpoint))
        Next

        Return New BridgeConeStairCompiledProfile(
            nodes,
            New List(Of BridgeConeStairCompiledProfileSegment)(source.Segments))
    End Function

    ''' <summary>
    ''' Copies source into a new resolved profile with the anchor Z set to upper and the end point Z
    ''' set to lower. The crest path is placed in a new list.
    ''' </summary>
    Private Shared Function WithWalkingElevations(source As BridgeConeStairResolvedProfile, upper As Double, lower As Double) As BridgeConeStairResolvedProfile
        Dim anchor As New BridgeConeDesignPoint(source.Anchor.X, source.Anchor.Y, upper)
        Dim endPoint As New BridgeConeDesignPoint(source.EndPoint.X, source.EndPoint.Y, lower)
        Return New BridgeConeStairResolvedProfile(
            anchor, source.DirectionX, source.DirectionY, source.RunLength, endPoint,
            source.GroundContact, upper, lower, New List(Of BridgeConeDesignPoint)(source.CrestPath),
            source.CrestStation, Nothing, source.ResolvedConeFootContact, source.EndSupportContact,
            source.UsedSourceSurfaceFallback)
    End Function

    ''' <summary>
    ''' A monolithic stair uses slab thickness plus maximum riser height for landings. Any other
    ''' construction type takes the step thickness of its designed assembly configuration.
    ''' </summary>
    Private Shared Function DefaultLandingThickness(stair As BridgeConeStairDesignParameters) As Double
        If stair.ConstructionType = BridgeConeStairConstructionType.Monolithic Then
            Return stair.SlabThickness + stair.MaximumRiserHeight
        End If

        Return BridgeConeStairConstructionConverter.CreateDesignedAssemblyConfiguration(stair).StepThickness
    End Function

    ''' <summary>
    ''' A station is kept only when it is more than Tolerance above the last kept one, so 0, 3,
    ''' 3.000000005, 6 becomes 0, 3, 6. Because it compares with the last kept value, a chain of
    ''' near-equal values collapses to the first of them.
    ''' </summary>
    Private Shared Function DistinctStations(source As List(Of Double)) As List(Of Double)
        Dim result As New List(Of Double)(source.Count)
        For Each station As Double In source
            If result.Count = 0 OrElse station - result(result.Count - 1) > Tolerance Then
                result.Add(station)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Linear interpolation on the segment's line, and extrapolation for stations just outside it.
    ''' For a segment from 2 to 6 with Z from 10 to 8, station 3 gives a ratio of 0.25 and an
    ''' elevation of 9.5. A zero-length segment produces NaN or Infinity and throws.
    ''' </summary>
    Private Shared Function ElevationAt(segment As BridgeConeStairAxisSectionSegment, station As Double) As Double
        Dim number = (station - segment.StartStation) / (segment.EndStation - segment.StartStation)
        Dim elevation = segment.StartZ + (segment.EndZ - segment.StartZ) * number
        If Double.IsNaN(elevation) OrElse Double.IsInfinity(elevation) Then
            Throw New InvalidDataException("Отметка готовой поверхности вдоль оси лестницы недопустима.")
        End If
        Return elevation
    End Function

    ''' <summary>
    ''' The slope difference is multiplied by the longer piece length, so the test limits the
    ''' vertical drift over that length. For example, slopes −0.5 and −0.5000000001 over 4 give
    ''' 4E-10, which is within Tolerance and counts as collinear.
    ''' </summary>
    Private Shared Function AreCollinear(first As ProfilePiece, second As ProfilePiece) As Boolean
        Dim firstSlope = (first.EndZ - first.StartZ) / (first.EndStation - first.StartStation)
        Dim secondSlope = (second.EndZ - second.StartZ) / (second.EndStation - second.StartStation)
        Dim scale = Math.Max(first.EndStation - first.StartStation, second.EndStation - second.StartStation)
        Return Math.Abs(firstSlope - secondSlope) * scale <= Tolerance
    End Function

End Class

''' <summary>
''' Per-owner rows and per-component rows are exposed read-only, and the totals are plain settable
''' properties.
''' </summary>
Public NotInheritable Class BridgeConeStairQuantityResult
    Public ReadOnly Property Rows As IReadOnlyList(Of BridgeConeStairQuantityRow)

    Public ReadOnly Property ComponentRows As IReadOnlyList(Of BridgeConeStairComponentQuantityRow)

    ''' <summary>
    ''' Used when no component rows exist; it supplies an empty component list.
    ''' </summary>
    Friend Sub New(rows As List(Of BridgeConeStairQuantityRow))
        Me.New(rows, New List(Of BridgeConeStairComponentQuantityRow)())
    End Sub

    Friend Sub New(rows As List(Of BridgeConeStairQuantityRow), componentRows As List(Of BridgeConeStairComponentQuantityRow))
        ' The lists are wrapped rather than copied, so later changes to the caller's lists show
        ' through these properties.
        _Rows = rows.AsReadOnly()
        _ComponentRows = componentRows.AsReadOnly()
    End Sub

    Public Property FlightCount As Integer
    Public Property LandingCount As Integer
    Public Property TreadCount As Integer
    Public Property InternalRiserCount As Integer
    Public Property LandingTransitionCount As Integer
    Public Property BodyWedgeCount As Integer
    Public Property ConcreteVolume As Double
    Public Property ConcreteMass As Double
    Public Property SteelVolume As Double
    Public Property SteelMass As Double
    Public Property HandrailSegmentCount As Integer
    Public Property HandrailLength As Double
    Public Property PostCount As Integer
    Public Property PostLength As Double
    Public Property UnknownRailSegmentCount As Integer
    Public Property UnknownRailLength As Double
    Public Property TerminalDrop As Double
    Public Property RequiresEndConnection As Boolean
End Class

''' <summary>
''' One quantity row per owner, identified by kind and index, with the counts, dimensions and
''' handrail figures for that owner.
''' </summary>
Public NotInheritable Class BridgeConeStairQuantityRow
    Friend Sub New()
    End Sub

    Public Property OwnerKind As BridgeConeStairQuantityOwnerKind
    Public Property OwnerIndex As Integer
    Public Property Name As String
    Public Property TreadCount As Integer
    Public Property InternalRiserCount As Integer
    Public Property LandingTransitionCount As Integer
    Public Property BodyWedgeCount As Integer
    Public Property ConcreteVolume As Double
    Public Property Width As Double
    Public Property Rise As Double
    Public Property TreadDepth As Double
    Public Property HorizontalRun As Double
    Public Property VerticalRun As Double
    Public Property Length As Double
    Public Property Area As Double
    Public Property SectionSize As Double
    Public Property HandrailSegmentCount As Integer
    Public Property HandrailLength As Double
    Public Property PostCount As Integer
    Public Property PostLength As Double
End Class

''' <summary>
''' One row per component, giving its identification, role, material, solid count, volume and mass.
''' </summary>
Public NotInheritable Class BridgeConeStairComponentQuantityRow
    Friend Sub New()
    End Sub

    Public Property Id As String
    Public Property Mark As String
    Public Property Role As String
    Public Property Material As String
    Public Property SolidCount As Integer
    Public Property Volume As Double
    Public Property Mass As Double
End Class
