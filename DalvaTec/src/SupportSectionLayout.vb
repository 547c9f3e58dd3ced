''' <summary>
''' Describes one rack by its station, side-face offset and longitudinal extent.
''' </summary>
Friend NotInheritable Class SupportSectionRackStation
    ''' <summary>
    ''' Stores the values as given without checking them. CreateStepped rejects a rack unless all
    ''' four numbers are finite and MinimumStationM ≤ StationM ≤ MaximumStationM.
    ''' </summary>
    Friend Sub New(number As Integer, stationM As Double, offsetM As Double, minimumStationM As Double, maximumStationM As Double)
        Me.Number = number
        Me.StationM = stationM
        Me.OffsetM = offsetM
        Me.MinimumStationM = minimumStationM
        Me.MaximumStationM = maximumStationM
    End Sub

    Friend ReadOnly Property Number As Integer
    Friend ReadOnly Property StationM As Double
    Friend ReadOnly Property OffsetM As Double
    Friend ReadOnly Property MinimumStationM As Double
    Friend ReadOnly Property MaximumStationM As Double
End Class

''' <summary>
''' Describes one stepped sectional-view level by side-face offset.
''' </summary>
Friend NotInheritable Class SupportSectionStrip
    Friend Sub New(minimum As Double, maximum As Double, offset As Double)
        MinimumStationM = minimum
        MaximumStationM = maximum
        OffsetM = offset
    End Sub

    Friend ReadOnly Property MinimumStationM As Double
    Friend ReadOnly Property MaximumStationM As Double
    Friend ReadOnly Property OffsetM As Double
End Class

''' <summary>
''' Contains stepped sectional-view strips in station order.
''' </summary>
Friend NotInheritable Class SupportSectionLayout
    ''' <summary>
    ''' Each strip adds two plan points, (minimum, offset) and (maximum, offset). Consecutive strips
    ''' share a station at each step, so the point list traces a stepped polyline that jumps in
    ''' offset where the level changes.
    ''' </summary>
    Private Sub New(values As List(Of SupportSectionStrip))
        Strips = values.AsReadOnly()
        Dim points As New List(Of SupportPreviewPoint)()
        For Each value In values
            points.Add(New SupportPreviewPoint(value.MinimumStationM, value.OffsetM))
            points.Add(New SupportPreviewPoint(value.MaximumStationM, value.OffsetM))
        Next
        PlanPoints = points.AsReadOnly()
    End Sub

    Friend ReadOnly Property Strips As IReadOnlyList(Of SupportSectionStrip)
    Friend ReadOnly Property PlanPoints As IReadOnlyList(Of SupportPreviewPoint)

    ''' <summary>
    ''' Creates a stepped sectional view through the longitudinal midpoint between adjacent level pairs.
    ''' </summary>
    Friend Shared Function CreateStepped(racks As IEnumerable(Of SupportSectionRackStation), minimumStationM As Double, maximumStationM As Double) As SupportSectionLayout
        If Not SupportRackLayoutCalculator.Finite(minimumStationM) OrElse Not SupportRackLayoutCalculator.Finite(maximumStationM) OrElse maximumStationM <= minimumStationM Then Throw New ArgumentException("Некорректные границы ступенчатого сечения.")
        ' A Nothing rack sequence is treated as empty. Racks are sorted by station so that the
        ' envelope arrays and the step search run from left to right.
        Dim ordered = If(racks, Enumerable.Empty(Of SupportSectionRackStation)()).OrderBy(Function(r) r.StationM).ToArray()
        If ordered.Length > 10000 Then Throw New ArgumentException("В сечении допускается не более 10000 стоек.")
        For Each rack In ordered
            If rack Is Nothing OrElse Not {rack.StationM, rack.OffsetM, rack.MinimumStationM, rack.MaximumStationM}.All(AddressOf SupportRackLayoutCalculator.Finite) OrElse rack.MinimumStationM > rack.StationM OrElse rack.MaximumStationM < rack.StationM Then Throw New ArgumentException("Некорректные границы стойки для сечения.")
        Next

        Dim strips As New List(Of SupportSectionStrip)()
        Dim currentMinimum = minimumStationM
        ' With no racks the layout is one strip at offset zero. Otherwise it starts at the first
        ' rack's offset.
        Dim currentOffset = If(ordered.Length = 0, 0.0, ordered(0).OffsetM)
        ' VB array bounds are upper indices, so both arrays hold one entry per rack. With no racks
        ' the bound is -1 and the arrays are empty.
        Dim currentMaximumEnvelope(ordered.Length - 1), currentMinimumEnvelope(ordered.Length - 1) As Double
        For index = 0 To ordered.Length - 1
            ' Prefix maximum: the furthest MaximumStationM reached by any rack up to this index.
            currentMaximumEnvelope(index) = If(index = 0, ordered(index).MaximumStationM, Math.Max(currentMaximumEnvelope(index - 1), ordered(index).MaximumStationM))
        Next
        For index = ordered.Length - 1 To 0 Step -1
            ' Suffix minimum: the nearest MinimumStationM of any rack from this index onward.
            ' Together with the prefix maximum, it tests whether all earlier racks end before all
            ' later racks begin.
            currentMinimumEnvelope(index) = If(index = ordered.Length - 1, ordered(index).MinimumStationM, Math.Min(currentMinimumEnvelope(index + 1), ordered(index).MinimumStationM))
        Next
        For index = 1 To ordered.Length - 1
            ' Offsets within 1e-8 count as the same level, so no step is placed between those
            ' racks.
            If Math.Abs(ordered(index).OffsetM - currentOffset) <= 0.00000001 Then Continue For
            Dim previous = ordered(index - 1)
            ' A step needs a clear gap of more than 1e-6 between the earlier racks' extents and
            ' the later racks' extents. Overlapping or touching extents, or equal stations, fail
            ' with both rack numbers in the message.
            If currentMinimumEnvelope(index) - currentMaximumEnvelope(index - 1) <= 0.000001 OrElse ordered(index).StationM <= previous.StationM Then Throw New ArgumentException("Нет свободного промежутка для ступени между стойками №" & previous.Number & " и №" & ordered(index).Number & ".")
            ' Example: rack A at 2 spans [1.5, 2.5] with offset 0, and rack B at 5 spans [4, 6]
            ' with offset 0.3. The gap runs from 2.5 to 4, so middle = 3.25. With bounds 0..10,
            ' this gives strips [0, 3.25] at offset 0 and [3.25, 10] at offset 0.3.
            Dim middle = (currentMaximumEnvelope(index - 1) + currentMinimumEnvelope(index)) / 2.0
            ' Middle must lie strictly between the current strip start and the section end. This
            ' keeps every strip non-empty and the strip starts increasing.
            If middle <= currentMinimum OrElse middle >= maximumStationM Then Throw New ArgumentException("Ступень сечения выходит за границы опоры.")
            strips.Add(New SupportSectionStrip(currentMinimum, middle, currentOffset))
            currentMinimum = middle
            currentOffset = ordered(index).OffsetM
        Next
        ' The last strip always closes at maximumStationM, so the strips cover the whole range
        ' without gaps.
        strips.Add(New SupportSectionStrip(currentMinimum, maximumStationM, currentOffset))
        Return New SupportSectionLayout(strips)
    End Function
End Class

''' <summary>
''' Describes one line segment of a stepped sectional view with its element metadata.
''' </summary>
Friend NotInheritable Class SupportSectionSegment
    ''' <summary>
    ''' Values smaller than 1e-8 in magnitude are snapped to exactly zero, removing rounding noise
    ''' near the axes.
    ''' </summary>
    Private Shared Function Clean(value As Double) As Double
        Return If(Math.Abs(value) < 0.00000001, 0.0, value)
    End Function

    Friend Sub New(x1 As Double, z1 As Double, x2 As Double, z2 As Double, metadata As SupportFrontElementMetadata)
        Me.X1 = Clean(x1)
        Me.Z1 = Clean(z1)
        Me.X2 = Clean(x2)
        Me.Z2 = Clean(z2)
        Me.BindingId = metadata.BindingId
        Me.Owner = metadata.Owner
        Me.Kind = metadata.Kind
    End Sub

    Friend ReadOnly Property X1 As Double
    Friend ReadOnly Property Z1 As Double
    Friend ReadOnly Property X2 As Double
    Friend ReadOnly Property Z2 As Double
    Friend ReadOnly Property BindingId As String
    Friend ReadOnly Property Owner As Integer
    Friend ReadOnly Property Kind As SupportPreviewElementKind
End Class

''' <summary>
''' Separates successful and unsuccessful stepped sectional-view draws.
''' </summary>
Friend NotInheritable Class SupportSectionResult
    Friend Sub New(segmentsValue As IEnumerable(Of SupportSectionSegment), Optional failure As String = "")
        FailureMessage = failure
        ' A Nothing or empty failure means success. Any non-empty message discards the given
        ' segments, leaving Segments empty.
        IsReady = String.IsNullOrEmpty(failure)
        ' On success the segment sequence is enumerated once and copied into an array, so later
        ' changes to the source do not affect this result.
        Segments = Array.AsReadOnly(If(IsReady, segmentsValue.ToArray(), Array.Empty(Of SupportSectionSegment)()))
    End Sub

    Friend ReadOnly Property IsReady As Boolean
    Friend ReadOnly Property FailureMessage As String
    Friend ReadOnly Property Segments As IReadOnlyList(Of SupportSectionSegment)
    ''' <summary>
    ''' Mirroring negates only the X coordinates. Z, kind and owner pass through unchanged.
    ''' </summary>
    Friend Function ToScene(Optional mirror As Boolean = False) As SupportPreviewScene
        Dim scene As New SupportPreviewScene()
        For Each segment In Segments
            scene.AddLine(If(mirror, -segment.X1, segment.X1), segment.Z1, If(mirror, -segment.X2, segment.X2), segment.Z2, segment.Kind, segment.Owner)
        Next
        Return scene
    End Function
End Class
