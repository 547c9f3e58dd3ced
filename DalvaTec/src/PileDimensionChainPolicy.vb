' Groups dimension-chain segments for labelling. Boundary segments stay single, and interior runs
' of two or more segments within 0.5 mm of a shared rounded step become one "N×step=total" label,
' while the measured total is kept separately. The file also defines the immutable plan data these
' chains are built from: points limited to finite coordinates, pile heads, outlines, per-block
' inputs, and finished chains holding stations, groups and the foundation outline. Each container
' copies its input sequences into read-only collections when it is constructed, so later changes
' to the caller's collections do not reach it.
Option Strict On
Option Explicit On

Imports System.Globalization

''' <summary>
''' Детерминированная классификация размерной цепи: одинаковые номинальные учётные интервалы
''' получают формулу N×шаг=сумма; фактические разрывы не подменяются номинальными значениями.
''' </summary>
Friend NotInheritable Class PileDimensionChainPolicy

    ''' <summary>
    ''' One label on the chain. FirstSegmentIndex and SegmentCount address the segment arrays. For a
    ''' group the nominal is the rounded step; for a single segment it is the raw label value.
    ''' ActualTotalMillimetres sums the actual segments.
    ''' </summary>
    Friend NotInheritable Class SegmentGroup
        Friend Sub New(
            firstSegmentIndex As Integer,
            segmentCount As Integer,
            nominalIntervalMillimetres As Double,
            actualTotalMillimetres As Double,
            text As String)
            Me.FirstSegmentIndex = firstSegmentIndex
            Me.SegmentCount = segmentCount
            Me.NominalIntervalMillimetres = nominalIntervalMillimetres
            Me.ActualTotalMillimetres = actualTotalMillimetres
            Me.Text = text
        End Sub

        Friend ReadOnly Property FirstSegmentIndex As Integer
        Friend ReadOnly Property SegmentCount As Integer
        Friend ReadOnly Property NominalIntervalMillimetres As Double
        Friend ReadOnly Property ActualTotalMillimetres As Double
        Friend ReadOnly Property Text As String
    End Class

    ''' <summary>
    ''' With this tolerance, labels 1499.6 and 1500.4 both match the nominal 1500.
    ''' </summary>
    Private Const NominalToleranceMillimetres As Double = 0.5R

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Labels double as actual lengths, and both ends are treated as boundary segments.
    ''' </summary>
    Friend Shared Function GroupSegments(segmentsMillimetres As Double()) As SegmentGroup()
        Return GroupSegments(segmentsMillimetres, segmentsMillimetres, True, True)
    End Function

    Friend Shared Function GroupSegments(
        labelSegmentsMillimetres As Double(),
        actualSegmentsMillimetres As Double()) As SegmentGroup()

        Return GroupSegments(labelSegmentsMillimetres, actualSegmentsMillimetres, True, True)
    End Function

    ''' <summary>
    ''' When a boundary flag is set, the first or last segment always becomes its own label. Trace:
    ''' labels [300, 1500, 1500.2, 1499.8, 1200, 450] with both flags give "300", then
    ''' "3×1500=4500", then "1200", then "450".
    ''' </summary>
    Friend Shared Function GroupSegments(
        labelSegmentsMillimetres As Double(),
        actualSegmentsMillimetres As Double(),
        firstBoundaryPresent As Boolean,
        lastBoundaryPresent As Boolean) As SegmentGroup()

        If labelSegmentsMillimetres Is Nothing OrElse labelSegmentsMillimetres.Length = 0 Then
            Return Array.Empty(Of SegmentGroup)()
        End If
        ' Missing or mismatched actual lengths fall back to the labels, so totals then equal label
        ' sums.
        If actualSegmentsMillimetres Is Nothing OrElse actualSegmentsMillimetres.Length <> labelSegmentsMillimetres.Length Then
            actualSegmentsMillimetres = labelSegmentsMillimetres
        End If

        Dim result As New List(Of SegmentGroup)()
        If firstBoundaryPresent Then
            AddSingle(result, 0, labelSegmentsMillimetres, actualSegmentsMillimetres)
        End If
        ' interiorLast leaves out a trailing boundary segment. With one segment and both flags it
        ' is -1, so the loop is skipped.
        Dim interiorLast As Integer = labelSegmentsMillimetres.Length - If(lastBoundaryPresent, 2, 1)
        Dim index As Integer = If(firstBoundaryPresent, 1, 0)
        While index <= interiorLast
            ' Values are rounded to whole millimetres with midpoints away from zero, so 1499.5
            ' becomes 1500. Later labels are compared with this first nominal, not with a running
            ' mean. A finite value is always within 0.5 of its own rounding, so only NaN or
            ' infinity stays single here.
            Dim nominal As Double = Math.Round(labelSegmentsMillimetres(index), MidpointRounding.AwayFromZero)
            Dim length As Integer = 1
            If IsNominalInterval(labelSegmentsMillimetres(index), nominal) Then
                While index + length <= interiorLast AndAlso
                    IsNominalInterval(labelSegmentsMillimetres(index + length), nominal)
                    length += 1
                End While
            End If

            If length >= 2 Then
                ' The label shows nominal × count, while ActualTotal keeps the real sum of the
                ' actual segments, which may differ slightly.
                Dim actualTotal As Double = SumSegments(actualSegmentsMillimetres, index, length)
                Dim groupedTotal As Double = nominal * CDbl(length)
                result.Add(New SegmentGroup(
                    index, length, nominal, actualTotal,
                    length.ToString(CultureInfo.InvariantCulture) & "×" &
                    FormatMillimetres(nominal) & "=" & FormatMillimetres(groupedTotal)))
            Else
                AddSingle(result, index, labelSegmentsMillimetres, actualSegmentsMillimetres)
            End If
            index += length
        End While

        ' This check avoids adding index 0 twice: with one segment and the first flag set, that
        ' segment was already added as the first boundary.
        If lastBoundaryPresent AndAlso (labelSegmentsMillimetres.Length > 1 OrElse Not firstBoundaryPresent) Then
            AddSingle(result, labelSegmentsMillimetres.Length - 1, labelSegmentsMillimetres, actualSegmentsMillimetres)
        End If
        Return result.ToArray()
    End Function

    Private Shared Sub AddSingle(
        result As List(Of SegmentGroup),
        index As Integer,
        labelSegmentsMillimetres As Double(),
        actualSegmentsMillimetres As Double())

        ' Single labels keep the unrounded label value, formatted to at most three decimals.
        Dim labelValue As Double = labelSegmentsMillimetres(index)
        result.Add(New SegmentGroup(
            index, 1, labelValue, actualSegmentsMillimetres(index), FormatMillimetres(labelValue)))
    End Sub

    Private Shared Function IsNominalInterval(value As Double, nominal As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso
            Not Double.IsInfinity(value) AndAlso
            Math.Abs(value - nominal) <= NominalToleranceMillimetres
    End Function

    Private Shared Function SumSegments(
        segmentsMillimetres As Double(),
        first As Integer,
        count As Integer) As Double

        Dim result As Double = 0R
        For index As Integer = first To first + count - 1
            result += segmentsMillimetres(index)
        Next
        Return result
    End Function

    ''' <summary>
    ''' The invariant culture gives a dot as the decimal separator and no grouping, so 1500.25 gives
    ''' "1500.25" and 1200.0004 gives "1200".
    ''' </summary>
    Private Shared Function FormatMillimetres(value As Double) As String
        Return value.ToString("0.###", CultureInfo.InvariantCulture)
    End Function

End Class

''' <summary>Точка в мировой XY-плоскости плана.</summary>
Friend NotInheritable Class PilePlanPoint
    ''' <summary>
    ''' Non-finite coordinates are rejected here, so any PilePlanPoint can be used in geometry
    ''' without further checks.
    ''' </summary>
    Friend Sub New(u As Double, v As Double)
        If Not Finite(u) OrElse Not Finite(v) Then
            Throw New ArgumentException("Координаты точки должны быть конечными.")
        End If
        Me.U = u
        Me.V = v
    End Sub

    Friend ReadOnly Property U As Double
    Friend ReadOnly Property V As Double

    Private Shared Function Finite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function
End Class

''' <summary>Проекция верхнего торца сваи в мировую XY-плоскость.</summary>
Friend NotInheritable Class PilePlanHead
    ''' <summary>
    ''' Arguments are stored as given; Position is not checked for Nothing, and either offset may be
    ''' absent.
    ''' </summary>
    Friend Sub New(
        row As Integer,
        column As Integer,
        position As PilePlanPoint,
        offsetXMillimetres As Double?,
        offsetYMillimetres As Double?)
        Me.Row = row
        Me.Column = column
        Me.Position = position
        Me.OffsetXMillimetres = offsetXMillimetres
        Me.OffsetYMillimetres = offsetYMillimetres
    End Sub

    Friend ReadOnly Property Row As Integer
    Friend ReadOnly Property Column As Integer
    Friend ReadOnly Property Position As PilePlanPoint
    Friend ReadOnly Property OffsetXMillimetres As Double?
    Friend ReadOnly Property OffsetYMillimetres As Double?
End Class

''' <summary>Граница плана.</summary>
Friend NotInheritable Class PilePlanBoundary
    ''' <summary>
    ''' Vertices are copied; no minimum count is enforced.
    ''' </summary>
    Friend Sub New(sourceKind As PilePlanBoundarySourceKind, vertices As IEnumerable(Of PilePlanPoint))
        If vertices Is Nothing Then
            Throw New ArgumentNullException(NameOf(vertices))
        End If
        Me.SourceKind = sourceKind
        verticesValue = New System.Collections.ObjectModel.ReadOnlyCollection(Of PilePlanPoint)(vertices.ToArray())
    End Sub

    Private ReadOnly verticesValue As System.Collections.ObjectModel.ReadOnlyCollection(Of PilePlanPoint)

    Friend ReadOnly Property SourceKind As PilePlanBoundarySourceKind
    Friend ReadOnly Property Vertices As IReadOnlyList(Of PilePlanPoint)
        Get
            Return verticesValue
        End Get
    End Property
End Class

''' <summary>
''' Heads are required and copied. The outlines and the axis direction are optional and stay Nothing
''' when omitted.
''' </summary>
Friend NotInheritable Class PilePlanBlockInput
    Friend Sub New(
        support As Integer,
        block As Integer,
        heads As IEnumerable(Of PilePlanHead),
        Optional grillageBoundary As PilePlanBoundary = Nothing,
        Optional nozzleBoundary As PilePlanBoundary = Nothing,
        Optional grillageAxisDirection As PilePlanPoint = Nothing)
        If heads Is Nothing Then
            Throw New ArgumentNullException(NameOf(heads))
        End If
        Me.Support = support
        Me.Block = block
        headsValue = New System.Collections.ObjectModel.ReadOnlyCollection(Of PilePlanHead)(heads.ToArray())
        Me.GrillageBoundary = grillageBoundary
        Me.NozzleBoundary = nozzleBoundary
        Me.GrillageAxisDirection = grillageAxisDirection
    End Sub

    Private ReadOnly headsValue As System.Collections.ObjectModel.ReadOnlyCollection(Of PilePlanHead)

    Friend ReadOnly Property Support As Integer
    Friend ReadOnly Property Block As Integer
    Friend ReadOnly Property Heads As IReadOnlyList(Of PilePlanHead)
        Get
            Return headsValue
        End Get
    End Property
    Friend ReadOnly Property GrillageBoundary As PilePlanBoundary
    Friend ReadOnly Property NozzleBoundary As PilePlanBoundary
    ''' <summary>Локальная ось подошвы в мировой XY-плоскости.</summary>
    Friend ReadOnly Property GrillageAxisDirection As PilePlanPoint
End Class

''' <summary>Готовая сеть станций и учётных интервалов для одного направления плана.</summary>
Friend NotInheritable Class PilePlanDimensionChain
    ''' <summary>
    ''' stations and groups must not be Nothing, because ToArray fails on them. A missing foundation
    ''' outline becomes an empty list.
    ''' </summary>
    Friend Sub New(
        direction As PilePlanDimensionDirection,
        stations As IEnumerable(Of PilePlanPoint),
        groups As IEnumerable(Of PileDimensionChainPolicy.SegmentGroup),
        firstBoundaryPresent As Boolean,
        lastBoundaryPresent As Boolean,
        outwardNormal As PilePlanPoint,
        foundationVertices As IEnumerable(Of PilePlanPoint),
        foundationOutwardExtentMetres As Double)
        Me.Direction = direction
        stationsValue = New System.Collections.ObjectModel.ReadOnlyCollection(Of PilePlanPoint)(stations.ToArray())
        groupsValue = New System.Collections.ObjectModel.ReadOnlyCollection(Of PileDimensionChainPolicy.SegmentGroup)(groups.ToArray())
        foundationVerticesValue = New System.Collections.ObjectModel.ReadOnlyCollection(Of PilePlanPoint)(
            If(foundationVertices, Enumerable.Empty(Of PilePlanPoint)()).ToArray())
        Me.FirstBoundaryPresent = firstBoundaryPresent
        Me.LastBoundaryPresent = lastBoundaryPresent
        Me.OutwardNormal = outwardNormal
        ' A negative extent is clamped, so -0.2 is stored as 0.
        Me.FoundationOutwardExtentMetres = Math.Max(0.0R, foundationOutwardExtentMetres)
    End Sub

    Private ReadOnly stationsValue As System.Collections.ObjectModel.ReadOnlyCollection(Of PilePlanPoint)
    Private ReadOnly groupsValue As System.Collections.ObjectModel.ReadOnlyCollection(Of PileDimensionChainPolicy.SegmentGroup)
    Private ReadOnly foundationVerticesValue As System.Collections.ObjectModel.ReadOnlyCollection(Of PilePlanPoint)

    Friend ReadOnly Property Direction As PilePlanDimensionDirection
    Friend ReadOnly Property Stations As IReadOnlyList(Of PilePlanPoint)
        Get
            Return stationsValue
        End Get
    End Property
    Friend ReadOnly Property Groups As IReadOnlyList(Of PileDimensionChainPolicy.SegmentGroup)
        Get
            Return groupsValue
        End Get
    End Property
    Friend ReadOnly Property FirstBoundaryPresent As Boolean
    Friend ReadOnly Property LastBoundaryPresent As Boolean
    Friend ReadOnly Property OutwardNormal As PilePlanPoint
    Friend ReadOnly Property FoundationVertices As IReadOnlyList(Of PilePlanPoint)
        Get
            Return foundationVerticesValue
        End Get
    End Property
    Friend ReadOnly Property FoundationOutwardExtentMetres As Double
End Class
