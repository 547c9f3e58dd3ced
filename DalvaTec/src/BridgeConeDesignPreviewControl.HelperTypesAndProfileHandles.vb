' Holds the small data types and the profile-handle logic that a bridge-cone preview control uses
' for its stair views. Plan and profile drag previews are carried as ghost-state objects. Plan
' width changes are carried as width events and station spans. Drawable polylines are held both as
' screen points and as design points. StairProfileHandles rebuilds the editable handle list from
' stairGeometryValue on every call, and both HitStairProfileHandle and DrawStairProfileHandles use
' it, so hit-testing and painting always see the same handles. The remaining drawing routines
' render the profile polyline, header, drag ghost and scale bar by mapping station/elevation pairs
' into a plot area.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.Windows.Forms

Partial Public NotInheritable Class BridgeConeDesignPreviewControl
    Inherits Control

    ''' <summary>
    ''' Immutable snapshot of what a plan drag preview draws. Outline keeps the caller's list object
    ''' itself, so later changes to that list show up here.
    ''' </summary>
    Private NotInheritable Class PlanDragGhostState

        Friend Sub New(
            outline As List(Of BridgeConeDesignPoint),
            axisStart As BridgeConeDesignPoint?,
            axisEnd As BridgeConeDesignPoint?,
            marker As BridgeConeDesignPoint?,
            color As Color,
            Optional markerKind As Integer = 0,
            Optional caption As String = vbNullString,
            Optional angleRadians As Double = 0.0,
            Optional directionUpper As BridgeConeDesignPoint? = Nothing,
            Optional directionLower As BridgeConeDesignPoint? = Nothing)
            _Outline = outline
            _AxisStart = axisStart
            _AxisEnd = axisEnd
            _Marker = marker
            _Color = color
            _MarkerKind = markerKind
            ' vbNullString is Nothing, so an omitted caption becomes an empty string and Caption
            ' is never Nothing.
            _Caption = If(caption, String.Empty)
            _AngleRadians = angleRadians
            _DirectionUpper = directionUpper
            _DirectionLower = directionLower
        End Sub

        Friend ReadOnly Property Outline As List(Of BridgeConeDesignPoint)

        Friend ReadOnly Property AxisStart As BridgeConeDesignPoint?

        Friend ReadOnly Property AxisEnd As BridgeConeDesignPoint?

        Friend ReadOnly Property Marker As BridgeConeDesignPoint?

        Friend ReadOnly Property Color As Color

        Friend ReadOnly Property MarkerKind As Integer

        Friend ReadOnly Property Caption As String

        Friend ReadOnly Property AngleRadians As Double

        Friend ReadOnly Property DirectionUpper As BridgeConeDesignPoint?

        Friend ReadOnly Property DirectionLower As BridgeConeDesignPoint?

    End Class


    Private NotInheritable Class StairPlanWidthEvent
        Public ReadOnly Width As Double
        Public ReadOnly Add As Boolean

        Public Sub New(width As Double, add As Boolean)
            Me.Width = width
            Me.Add = add
        End Sub
    End Class

    ''' <summary>
    ''' Only EndStation is writable, so a span's start and half-width are fixed once created while
    ''' its end can still be moved.
    ''' </summary>
    Private NotInheritable Class StairPlanWidthSpan
        Public ReadOnly StartStation As Double
        Public Property EndStation As Double
        Public ReadOnly HalfWidth As Double

        Public Sub New(startStation As Double, endStation As Double, halfWidth As Double)
            Me.StartStation = startStation
            Me.EndStation = endStation
            Me.HalfWidth = halfWidth
        End Sub
    End Class

    Private NotInheritable Class ProjectedLine
        Public Sub New(points As List(Of PointF), color As Color, width As Single)
            _Points = points
            _Color = color
            _Width = width
        End Sub

        Public ReadOnly Property Points As List(Of PointF)

        Public ReadOnly Property Color As Color

        Public ReadOnly Property Width As Single

    End Class

    Private NotInheritable Class Preview3DLine
        Friend Sub New(points As IEnumerable(Of BridgeConeDesignPoint), color As Color, width As Single)
            ' The points are copied into a read-only list, so changing the source sequence later
            ' does not alter this line, unlike ProjectedLine, which keeps the list it is given.
            _Points = points.ToList().AsReadOnly()
            _Color = color
            _Width = width
        End Sub

        Friend ReadOnly Property Points As IReadOnlyList(Of BridgeConeDesignPoint)
        Friend ReadOnly Property Color As Color
        Friend ReadOnly Property Width As Single
    End Class

    ''' <summary>
    ''' Value key for a stair axis section, compared through Matches rather than a custom equality
    ''' override.
    ''' </summary>
    Private Structure StairAxisSectionKey
        Private ReadOnly AnchorX As Double
        Private ReadOnly AnchorY As Double
        Private ReadOnly DirectionX As Double
        Private ReadOnly DirectionY As Double
        Private ReadOnly StartSetback As Double
        Private ReadOnly BuiltLength As Double

        Friend Sub New(anchorX As Double, anchorY As Double, directionX As Double, directionY As Double, startSetback As Double, builtLength As Double)
            Me.AnchorX = anchorX
            Me.AnchorY = anchorY
            Me.DirectionX = directionX
            Me.DirectionY = directionY
            Me.StartSetback = startSetback
            Me.BuiltLength = builtLength
        End Sub

        ''' <summary>
        ''' Uses Double.Equals, which compares exactly with no tolerance and treats NaN as equal to
        ''' NaN, so 0.1 + 0.2 and 0.3 count as different keys.
        ''' </summary>
        Friend Function Matches(other As StairAxisSectionKey) As Boolean
            Return Me.AnchorX.Equals(other.AnchorX) AndAlso
                   Me.AnchorY.Equals(other.AnchorY) AndAlso
                   Me.DirectionX.Equals(other.DirectionX) AndAlso
                   Me.DirectionY.Equals(other.DirectionY) AndAlso
                   Me.StartSetback.Equals(other.StartSetback) AndAlso
                   Me.BuiltLength.Equals(other.BuiltLength)
        End Function
    End Structure

    Private NotInheritable Class StairProfileHandle
        Friend Sub New(kind As BridgeConeStairProfileHandleKind, id As String, station As Double, elevation As Double, Optional fixedElevation As Boolean = False)
            _Kind = kind
            ' A Nothing id is stored as an empty string, so Id is never Nothing for handles built
            ' here.
            _Id = If(id, String.Empty)
            _Station = station
            _Elevation = elevation
            _FixedElevation = fixedElevation
        End Sub

        Friend ReadOnly Property Kind As BridgeConeStairProfileHandleKind
        Friend ReadOnly Property Id As String
        Friend ReadOnly Property Station As Double
        Friend ReadOnly Property Elevation As Double
        Friend ReadOnly Property FixedElevation As Boolean
    End Class

    Private NotInheritable Class StairProfileFlightHit
        Friend Sub New(flightId As String, station As Double, elevation As Double)
            _FlightId = flightId
            _Station = station
            _Elevation = elevation
        End Sub

        Friend ReadOnly Property FlightId As String
        Friend ReadOnly Property Station As Double
        Friend ReadOnly Property Elevation As Double
    End Class

    Private NotInheritable Class ProfileDragGhostState
        Friend Sub New(points As List(Of BridgeConeDesignPoint))
            _Points = points
        End Sub

        Friend ReadOnly Property Points As List(Of BridgeConeDesignPoint)
    End Class

    ''' <summary>
    ''' Kinds are tried in priority order, and the first kind with any handle in range wins, even
    ''' when a later kind has a closer handle. A node 11 px away is chosen over an upper endpoint 2
    ''' px away. Returns Nothing when no handle of any kind is within range.
    ''' </summary>
    Private Function HitStairProfileHandle(screenPoint As Point) As StairProfileHandle
        Dim candidates As List(Of StairProfileHandle) = StairProfileHandles()
        Dim kinds As BridgeConeStairProfileHandleKind() = New BridgeConeStairProfileHandleKind() {
            BridgeConeStairProfileHandleKind.Node,
            BridgeConeStairProfileHandleKind.UpperEndpoint,
            BridgeConeStairProfileHandleKind.LowerEndpoint,
            BridgeConeStairProfileHandleKind.LandingChain}

        For Each kind In kinds
            Dim bestHandle As StairProfileHandle = Nothing
            ' Pick radius in pixels; a handle exactly 12 px away still qualifies, because only
            ' larger distances are skipped.
            Dim bestDistance As Double = 12.0
            For Each handle As StairProfileHandle In candidates.Where(Function(item) item.Kind = kind)
                Dim mapped As Point
                ' Handles whose position cannot be mapped to the screen are ignored rather than
                ' failing the whole hit test.
                If Not TryMapStairProfilePoint(handle.Station, handle.Elevation, mapped) Then
                    Continue For
                End If

                Dim distance As Double = Math.Sqrt(Math.Pow(CDbl(mapped.X - screenPoint.X), 2.0) + Math.Pow(CDbl(mapped.Y - screenPoint.Y), 2.0))
                If distance > bestDistance Then
                    Continue For
                End If

                ' Distance is already at most bestDistance here, so this replaces the best when
                ' strictly closer or, at an equal distance, when the Id sorts ordinally lower;
                ' that makes ties deterministic.
                If bestHandle Is Nothing OrElse distance < bestDistance OrElse String.CompareOrdinal(handle.Id, bestHandle.Id) < 0 Then
                    bestHandle = handle
                    bestDistance = distance
                End If
            Next

            If bestHandle IsNot Nothing Then
                Return bestHandle
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Output order is upper endpoint, lower endpoint, interior nodes, then landing chains. Without
    ''' a resolved profile the list is empty. Without internal editing or a compiled profile, only
    ''' the two endpoints are returned.
    ''' </summary>
    Private Function StairProfileHandles() As List(Of StairProfileHandle)
        Dim [handles] As New List(Of StairProfileHandle)()
        If stairGeometryValue Is Nothing OrElse stairGeometryValue.DesignedResolvedProfile Is Nothing Then
            Return [handles]
        End If

        Dim profile = stairGeometryValue.DesignedResolvedProfile
        ' The upper endpoint sits at station 0 and the lower one at the run length, each at its
        ' walking elevation; both get an empty Id.
        [handles].Add(New StairProfileHandle(BridgeConeStairProfileHandleKind.UpperEndpoint, String.Empty, 0.0, profile.UpperWalkingElevation))
        [handles].Add(New StairProfileHandle(BridgeConeStairProfileHandleKind.LowerEndpoint, String.Empty, profile.RunLength, profile.EndWalkingElevation))

        If Not StairProfileInternalHandlesEnabled Then
            Return [handles]
        End If

        Dim compiledProfile = stairGeometryValue.DesignedCompiledProfile
        If compiledProfile Is Nothing Then
            Return [handles]
        End If

        ' Consecutive landing segments are grouped into one run. A run touching the first or last
        ' node marks all its nodes as fixed-elevation and gets no chain handle. Any other run gets
        ' one LandingChain handle with the first segment's Id.
        Dim invariantNodes As New HashSet(Of Integer)()
        Dim landingHandles As New List(Of StairProfileHandle)()
        Dim index As Integer = 0
        Do While index < compiledProfile.Segments.Count
            Dim segment = compiledProfile.Segments(index)
            If segment.Kind <> BridgeConeStairDesignedSegmentKind.Landing Then
                index += 1
                Continue Do
            End If

            Dim lastLanding = segment
            Dim nextIndex = index + 1
            ' Extends the run while the following segments are also landings; lastLanding ends as
            ' the final landing of the run.
            Do While nextIndex < compiledProfile.Segments.Count AndAlso compiledProfile.Segments(nextIndex).Kind = BridgeConeStairDesignedSegmentKind.Landing
                lastLanding = compiledProfile.Segments(nextIndex)
                nextIndex += 1
            Loop

            If segment.StartNodeIndex = 0 OrElse lastLanding.EndNodeIndex = compiledProfile.Nodes.Count - 1 Then
                For i = segment.StartNodeIndex To lastLanding.EndNodeIndex
                    invariantNodes.Add(i)
                Next
            Else
                Dim startNode = compiledProfile.Nodes(segment.StartNodeIndex)
                Dim endNode = compiledProfile.Nodes(segment.EndNodeIndex)
                ' The chain handle is placed at the midpoint of the run's first segment's start
                ' and end nodes, in both station and elevation.
                landingHandles.Add(New StairProfileHandle(
                    BridgeConeStairProfileHandleKind.LandingChain,
                    segment.Id,
                    (startNode.Station + endNode.Station) * 0.5,
                    (startNode.WalkingElevation + endNode.WalkingElevation) * 0.5))
            End If

            ' Jumps past the whole landing run so each run produces at most one chain handle and
            ' its later segments are not revisited.
            index = nextIndex
        Loop

        For i = 0 To compiledProfile.Nodes.Count - 1
            Dim node = compiledProfile.Nodes(i)
            If node.IsEndpoint Then
                ' Endpoint nodes are skipped because the endpoint handles were already added from
                ' the resolved profile above.
                Continue For
            End If

            [handles].Add(New StairProfileHandle(
                BridgeConeStairProfileHandleKind.Node,
                node.Id,
                node.Station,
                node.WalkingElevation,
                invariantNodes.Contains(i)))
        Next

        [handles].AddRange(landingHandles)
        Return [handles]
    End Function

    Private Sub DrawStairProfileLine(
        graphics As Graphics,
        points As IEnumerable(Of BridgeConeDesignPoint),
        bounds As RectangleF,
        plotArea As RectangleF,
        pen As Pen)
        ' Maps every design point with the given bounds and plot area, so callers choose which
        ' frame the line is drawn in.
        Dim mapped = points.
            Select(Function(point) MapStairProfilePoint(point.X, point.Y, bounds, plotArea)).
            ToArray()

        ' Graphics.DrawLines needs at least two points, so empty or single-point input draws
        ' nothing.
        If mapped.Length <= 1 Then
            Return
        End If

        graphics.DrawLines(pen, mapped)
    End Sub

    ''' <summary>
    ''' The title text depends on whether the stair has components. A colour legend follows at y 52,
    ''' and the axis-section warning is drawn below it at y 67 only when one is set.
    ''' </summary>
    Private Sub DrawStairProfileHeader(graphics As Graphics, stair As BridgeConeStairGeometryResult)
        Dim title As String = If(stair.Components.Count > 0,
            "Вид сбоку лестницы · внешний перепад показан отдельно в ведомости",
            "Сечение по оси лестницы · внешний перепад показан отдельно в ведомости")

        TextRenderer.DrawText(
            graphics,
            title,
            Font,
            New Rectangle(14, 7, Math.Max(20, Width - 28), 38),
            BridgeModernDialogStyle.MutedTextColor,
            TextFormatFlags.WordBreak)
        DrawColorLegendRow(
            graphics,
            52,
            New Tuple(Of String, Color)() {
                Tuple.Create("Готовая поверхность", Color.FromArgb(37, 99, 235)),
                Tuple.Create("Земля", Color.FromArgb(120, 113, 108))})
        If Not String.IsNullOrWhiteSpace(stairAxisSectionWarningValue) Then
            TextRenderer.DrawText(
                graphics,
                stairAxisSectionWarningValue,
                Font,
                New Rectangle(14, 67, Math.Max(20, Width - 28), 38),
                Color.FromArgb(180, 83, 9),
                TextFormatFlags.WordBreak)
        End If
    End Sub

    Private Sub DrawStairProfileHandles(graphics As Graphics, bounds As RectangleF, plotArea As RectangleF)
        ' Handles are drawn only while profile editing is enabled, even though hit-testing itself
        ' does not check this flag.
        If Not StairProfileEditingEnabled Then
            Return
        End If

        For Each handle As StairProfileHandle In StairProfileHandles()
            Dim point = MapStairProfilePoint(handle.Station, handle.Elevation, bounds, plotArea)
            Dim fillColor As Color
            ' Upper endpoint is blue and lower endpoint is orange. Nodes and landing chains share
            ' green, but landing chains are told apart by a diamond instead of a circle.
            If handle.Kind = BridgeConeStairProfileHandleKind.UpperEndpoint Then
                fillColor = Color.FromArgb(37, 99, 235)
            ElseIf handle.Kind = BridgeConeStairProfileHandleKind.LowerEndpoint Then
                fillColor = Color.FromArgb(234, 88, 12)
            Else
                fillColor = Color.FromArgb(5, 150, 105)
            End If

            Using brush = New SolidBrush(fillColor)
                Using pen = New Pen(Color.White, 1.4F)
                    If handle.Kind = BridgeConeStairProfileHandleKind.LandingChain Then
                        ' Diamond with a 5 px half-diagonal, matching the 10 px circles used for
                        ' the other handle kinds.
                        Dim diamond As PointF() = New PointF() {New PointF(point.X, point.Y - 5.0F), New PointF(point.X + 5.0F, point.Y), New PointF(point.X, point.Y + 5.0F), New PointF(point.X - 5.0F, point.Y)}
                        graphics.FillPolygon(brush, diamond)
                        graphics.DrawPolygon(pen, diamond)
                    Else
                        graphics.FillEllipse(brush, point.X - 5.0F, point.Y - 5.0F, 10.0F, 10.0F)
                        graphics.DrawEllipse(pen, point.X - 5.0F, point.Y - 5.0F, 10.0F, 10.0F)
                    End If
                End Using
            End Using
        Next
    End Sub

    Private Sub DrawProfileDragGhost(graphics As Graphics)
        ' Draws only while a section drag is active and both frozen mapping values exist.
        ' Otherwise there is no stable frame for the ghost.
        If profileDragGhost Is Nothing OrElse Not sectionDragging OrElse
            Not sectionFrozenBounds.HasValue OrElse Not sectionFrozenPlotArea.HasValue Then
            Return
        End If

        ' The ghost is mapped with the frozen bounds and plot area rather than current ones, so it
        ' is drawn in the same frame as those frozen values.
        Dim ghostBounds As RectangleF = sectionFrozenBounds.Value
        Dim ghostPlotArea As RectangleF = sectionFrozenPlotArea.Value

        Using pen = New Pen(Color.FromArgb(5, 150, 105), 2.0F) With {.DashStyle = DashStyle.Dash}
            Using brush = New SolidBrush(Color.FromArgb(5, 150, 105))
                DrawStairProfileLine(graphics, profileDragGhost.Points, ghostBounds, ghostPlotArea, pen)

                For Each point In profileDragGhost.Points
                    Dim mapped = MapStairProfilePoint(point.X, point.Y, ghostBounds, ghostPlotArea)
                    graphics.FillEllipse(brush, mapped.X - 3.5F, mapped.Y - 3.5F, 7.0F, 7.0F)
                Next
            End Using
        End Using
    End Sub

    Private Sub DrawStairProfileScaleBar(graphics As Graphics, bounds As RectangleF, plotArea As RectangleF)
        ' Pixels per metre is the smaller of the two axis ratios. The 0.001 floor stops a
        ' zero-sized bounds from dividing by zero.
        Dim scale As Double = Math.Min(plotArea.Width / Math.Max(0.001, bounds.Width), plotArea.Height / Math.Max(0.001, bounds.Height))
        ' Aims for a bar about a fifth of the drawing's width, never below 0.1 m, then rounds down
        ' to 1, 2 or 5 times a power of ten. A 37 m width gives target 7.4, magnitude 1,
        ' normalised 7.4, so the bar is 5 m. An 8 m width gives 1.6, so the bar is 1 m.
        Dim targetLength As Double = Math.Max(0.1, bounds.Width / 5.0)
        Dim magnitude As Double = Math.Pow(10.0, Math.Floor(Math.Log10(targetLength)))
        Dim normalized As Double = targetLength / magnitude
        Dim niceLength As Double
        If normalized < 2.0 Then
            niceLength = 1.0 * magnitude
        ElseIf normalized < 5.0 Then
            niceLength = 2.0 * magnitude
        Else
            niceLength = 5.0 * magnitude
        End If

        Dim barPixels As Single = CSng(niceLength * scale)
        Dim barX As Single = plotArea.Left
        ' The bar sits 18 px above the bottom edge, starting at the plot area's left edge, with 4
        ' px end ticks.
        Dim barY As Single = ClientSize.Height - 18.0F
        Using pen = New Pen(Color.FromArgb(71, 85, 105), 1.2F)
            graphics.DrawLine(pen, barX, barY, barX + barPixels, barY)
            graphics.DrawLine(pen, barX, barY - 4.0F, barX, barY + 4.0F)
            graphics.DrawLine(pen, barX + barPixels, barY - 4.0F, barX + barPixels, barY + 4.0F)
        End Using

        TextRenderer.DrawText(
            graphics,
            niceLength.ToString("0.##", CultureInfo.InvariantCulture) & " м",
            Font,
            New Point(CInt(barX + barPixels + 6.0F), CInt(barY - 9.0F)),
            BridgeModernDialogStyle.MutedTextColor)
    End Sub

End Class
