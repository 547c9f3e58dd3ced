' Keeps pillar axis data on the current thread while a scope is open, so code that rebuilds
' support lines can call TryGet to replace the endpoints it computed. The data is either stored
' axis endpoints or target skew angles measured against an alignment. Begin validates the input,
' and the constructor stacks the new scope over any scope already open on the thread, saving the
' values that Dispose restores, so nested scopes must be disposed in reverse order.
' CapturePersistedSkews reads the angles of existing supports before any scope opens, and
' BeginPersistedAnglePreservation opens a scope that holds only those angles.
Imports Topomatic.Alg
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg.Entities

''' <summary>
''' Время жизни сохраненных осей опор. Живет строго внутри операции пересчета нижнего пояса,
''' не меняя общий API и не оставляя глобального состояния после завершения операции.
''' </summary>
Friend NotInheritable Class BridgePillarAxisPreservationScope
    Implements IDisposable

    ''' <summary>
    ''' Stored endpoints keyed by element id with ordinal comparison. Every constructor call assigns
    ''' a dictionary here, so it is non-null exactly while some scope is open on this thread.
    ''' </summary>
    <ThreadStatic>
    Private Shared ActiveAxes As Dictionary(Of String, Tuple(Of Vector3D, Vector3D))

    ''' <summary>
    ''' When true, TryGet returns the stored Z values; when false, it keeps the Z values the caller
    ''' passed in.
    ''' </summary>
    <ThreadStatic>
    Private Shared ActivePreserveElevation As Boolean

    <ThreadStatic>
    Private Shared ActiveAlignment As Alignment

    ''' <summary>
    ''' Target skews in degrees keyed by element id, used only when the id has no stored axis. The
    ''' dictionary is kept as passed, not copied.
    ''' </summary>
    <ThreadStatic>
    Private Shared ActiveSkews As Dictionary(Of String, Double)

    ''' <summary>
    ''' The values that were active before this scope opened; Dispose puts them back.
    ''' </summary>
    Private ReadOnly _previous As Dictionary(Of String, Tuple(Of Vector3D, Vector3D))
    Private ReadOnly _previousPreserveElevation As Boolean
    Private ReadOnly _previousAlignment As Alignment
    Private ReadOnly _previousSkews As Dictionary(Of String, Double)
    ''' <summary>
    ''' Guards against a second Dispose restoring the outer state again and wiping out a scope
    ''' opened after the first Dispose.
    ''' </summary>
    Private _disposed As Boolean

    ''' <summary>
    ''' Also true for angle-only scopes, because BeginPersistedAnglePreservation passes an empty
    ''' axes dictionary rather than Nothing.
    ''' </summary>
    Friend Shared ReadOnly Property IsActive As Boolean
        Get
            Return ActiveAxes IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Only the start and end points are stored, read at this moment, so later changes to the
    ''' DwgLine objects do not affect the scope.
    ''' </summary>
    Private Sub New(axes As Dictionary(Of String, DwgLine), preserveElevation As Boolean, alignment As Alignment, skews As Dictionary(Of String, Double))
        _previous = ActiveAxes
        _previousPreserveElevation = ActivePreserveElevation
        _previousAlignment = ActiveAlignment
        _previousSkews = ActiveSkews
        ActiveAxes = axes.ToDictionary(Function(pair) pair.Key, Function(pair) Tuple.Create(pair.Value.StartPoint, pair.Value.EndPoint), StringComparer.Ordinal)
        ActivePreserveElevation = preserveElevation
        ActiveAlignment = alignment
        ActiveSkews = skews
    End Sub

    ''' <summary>
    ''' Opens a scope that overrides axes only, with no skew fallback.
    ''' </summary>
    Friend Shared Function Begin(axes As Dictionary(Of String, DwgLine), preserveElevation As Boolean) As IDisposable
        Return Begin(axes, preserveElevation, Nothing, Nothing)
    End Function

    Friend Shared Function Begin(axes As Dictionary(Of String, DwgLine), preserveElevation As Boolean, alignment As Alignment, skews As Dictionary(Of String, Double)) As IDisposable
        If axes Is Nothing OrElse axes.Any(Function(pair) String.IsNullOrWhiteSpace(pair.Key) OrElse pair.Value Is Nothing) Then
            Throw New ArgumentException("Не заданы целевые оси опор.", NameOf(axes))
        End If
        ' An empty axes dictionary is accepted only when skews supply the data.
        If axes.Count = 0 AndAlso (skews Is Nothing OrElse skews.Count = 0) Then
            Throw New ArgumentException("Не заданы направления осей опор.", NameOf(skews))
        End If
        ' Skews cannot be measured without an alignment.
        If skews IsNot Nothing AndAlso skews.Count > 0 AndAlso alignment Is Nothing Then
            Throw New ArgumentNullException(NameOf(alignment))
        End If
        Return New BridgePillarAxisPreservationScope(axes, preserveElevation, alignment, skews)
    End Function

    ''' <summary>
    ''' Сохраняет направление реальной опоры, а не проектной оси.
    ''' </summary>
    Friend Shared Function CapturePersistedSkews(pillars As Dictionary(Of Integer, List(Of StructureElement)), alignment As Alignment) As Dictionary(Of String, Double)
        ' Returns Nothing while a scope is open, so no capture happens inside a rebuild. If no row
        ' qualifies, it returns an empty dictionary.
        If IsActive OrElse pillars Is Nothing OrElse alignment Is Nothing Then Return Nothing
        Dim result As New Dictionary(Of String, Double)(StringComparer.Ordinal)
        For Each row In pillars.Values
            If row Is Nothing OrElse row.Count < 2 Then Continue For
            ' Only the element at index 1 of each row is examined, so rows with fewer than two
            ' entries are skipped.
            Dim element = row(1)
            Dim line = TryCast(If(element Is Nothing, Nothing, element.DWGEntity), DwgLine)
            Dim pillar = If(element Is Nothing, Nothing, element.getPillar())
            If element Is Nothing OrElse String.IsNullOrWhiteSpace(element.IdElement) OrElse line Is Nothing OrElse line.Length <= 0.0 OrElse pillar Is Nothing Then Continue For
            Dim source As StructureElement = Nothing
            ' The support is kept only if it links through its XRecords to a project structure
            ' whose three clearances match its own.
            If Not FuncXRecords.getXRecords(line, source, StructureElement.tableXRecords.PROJECT_STRUCTURES) Then Continue For
            Dim sourcePillar = If(source Is Nothing, Nothing, source.getPillar())
            If sourcePillar Is Nothing OrElse
               Not SameGap(pillar.Clearence, sourcePillar.Clearence) OrElse
               Not SameGap(pillar.RightClearence, sourcePillar.RightClearence) OrElse
               Not SameGap(pillar.MinClearence, sourcePillar.MinClearence) Then Continue For
            Dim programmaticStation As Double = 0.0
            Dim programmaticLateral As Double = 0.0
            Dim pillarPoint As New Vector2D((line.StartPoint.X + line.EndPoint.X) / 2.0, (line.StartPoint.Y + line.EndPoint.Y) / 2.0)
            If Not BridgeRotationGeometry.TryProjectPlanPoint(alignment, pillarPoint, programmaticStation, programmaticLateral) Then Continue For
            Dim centerStation As Double = 0.0
            Dim centerPoint As New Vector3D()
            ' The midpoint station seeds the search for the station where the support line meets
            ' the alignment.
            If Not BridgeRotationGeometry.TryGetSupportLineStation(alignment, line, programmaticStation, centerStation, centerPoint) Then Continue For
            Dim skew = BridgeRotationGeometry.ResolveControlPointSkewDegrees(centerPoint.Pos, line.EndPoint.Pos, BridgeRotationGeometry.GetTangentAngle(alignment, centerStation))
            ' Non-finite angles are dropped, and a repeated id overwrites the earlier angle.
            If Not Double.IsNaN(skew) AndAlso Not Double.IsInfinity(skew) Then result(element.IdElement) = skew
        Next
        Return result
    End Function

    ''' <summary>
    ''' Преобразующая пересборка проектных линий должна переносить существующие опоры,
    ''' сохраняя только их направление поперек трассы.
    ''' </summary>
    Friend Shared Function BeginPersistedAnglePreservation(alignment As Alignment, skews As Dictionary(Of String, Double)) As IDisposable
        ' Returns Nothing instead of a scope; a VB Using block accepts Nothing and simply skips
        ' Dispose.
        If IsActive OrElse alignment Is Nothing OrElse skews Is Nothing OrElse skews.Count = 0 Then Return Nothing
        Return Begin(New Dictionary(Of String, DwgLine)(StringComparer.Ordinal), False, alignment, skews)
    End Function

    ''' <summary>
    ''' NaN or infinite values never compare equal, so a support with such a clearance is never
    ''' captured.
    ''' </summary>
    Private Shared Function SameGap(first As Double, second As Double) As Boolean
        Return Not Double.IsNaN(first) AndAlso Not Double.IsInfinity(first) AndAlso
               Not Double.IsNaN(second) AndAlso Not Double.IsInfinity(second) AndAlso
               Math.Abs(first - second) <= 0.000000001
    End Function

    ''' <summary>
    ''' startPoint and endPoint carry the caller's computed line in and the replacement out. When
    ''' the method returns False, both are left unchanged.
    ''' </summary>
    Friend Shared Function TryGet(idElement As String, ByRef startPoint As Vector3D, ByRef endPoint As Vector3D) As Boolean
        If String.IsNullOrWhiteSpace(idElement) OrElse (ActiveAxes Is Nothing AndAlso ActiveSkews Is Nothing) Then Return False
        Dim value As Tuple(Of Vector3D, Vector3D) = Nothing
        If ActiveAxes IsNot Nothing AndAlso ActiveAxes.TryGetValue(idElement, value) Then
            If ActivePreserveElevation Then
                startPoint = value.Item1
                endPoint = value.Item2
            Else
                ' Only the plan position comes from the stored axis.
                startPoint = New Vector3D(value.Item1.X, value.Item1.Y, startPoint.Z)
                endPoint = New Vector3D(value.Item2.X, value.Item2.Y, endPoint.Z)
            End If
            Return True
        End If
        ' Returns False when the id is in neither the axes nor the skews.
        If ActiveAlignment Is Nothing OrElse ActiveSkews Is Nothing OrElse Not ActiveSkews.ContainsKey(idElement) Then Return False

        Dim midPoint As New Vector2D((startPoint.X + endPoint.X) / 2.0, (startPoint.Y + endPoint.Y) / 2.0)
        Dim programmaticStation As Double = 0.0
        Dim programmaticLateral As Double = 0.0
        ' With a skew set for this id, a failed projection throws instead of returning False,
        ' which aborts the whole operation.
        If Not BridgeRotationGeometry.TryProjectPlanPoint(ActiveAlignment, midPoint, programmaticStation, programmaticLateral) Then
            Throw New InvalidOperationException("Не удалось определить новое положение оси опоры на трассе.")
        End If
        Dim desiredSkew = ActiveSkews(idElement)
        ' Line direction is the tangent plus 90° plus the skew. Example: tangent 0 and skew 0 give
        ' 90°, so with midpoint (0,0) and half-lengths of 5 the line runs from (0,-5) to (0,5).
        Dim centerAngle = BridgeRotationGeometry.GetTangentAngle(ActiveAlignment, programmaticStation) + Math.PI / 2.0 + desiredSkew * Math.PI / 180.0
        ' The midpoint and the distance to each end are kept, so only the direction of the line
        ' changes.
        Dim halfLengthStart = Math.Sqrt(Math.Pow(startPoint.X - midPoint.X, 2) + Math.Pow(startPoint.Y - midPoint.Y, 2))
        Dim halfLengthEnd = Math.Sqrt(Math.Pow(endPoint.X - midPoint.X, 2) + Math.Pow(endPoint.Y - midPoint.Y, 2))
        If halfLengthStart <= 0.000000001 OrElse halfLengthEnd <= 0.000000001 Then
            Throw New InvalidOperationException("Новая ось опоры имеет нулевую длину.")
        End If
        ' Rotating the line moves its crossing with the alignment, and on a curve that changes the
        ' tangent. Each pass re-reads the tangent at the new crossing until the measured skew
        ' matches, for at most 32 passes.
        For attempt As Integer = 0 To 31
            Dim candidateStart As New Vector3D(midPoint.X - Math.Cos(centerAngle) * halfLengthStart, midPoint.Y - Math.Sin(centerAngle) * halfLengthStart, startPoint.Z)
            Dim candidateEnd As New Vector3D(midPoint.X + Math.Cos(centerAngle) * halfLengthEnd, midPoint.Y + Math.Sin(centerAngle) * halfLengthEnd, endPoint.Z)
            Using candidateLine As New DwgLine() With {
                .StartPoint = candidateStart,
                .EndPoint = candidateEnd}
                Dim centerStation As Double = 0.0
                Dim centerPoint As New Vector3D()
                If Not BridgeRotationGeometry.TryGetSupportLineStation(ActiveAlignment, candidateLine, programmaticStation, centerStation, centerPoint) Then
                    Throw New InvalidOperationException("Продолжение новой оси опоры не пересекает трассу.")
                End If
                Dim actualTangentAngle = BridgeRotationGeometry.GetTangentAngle(ActiveAlignment, centerStation)
                Dim actualSkew = BridgeRotationGeometry.ResolveControlPointSkewDegrees(candidateStart.Pos, candidateEnd.Pos, actualTangentAngle)
                ' The tolerance is 1e-8 degrees.
                If Math.Abs(actualSkew - desiredSkew) <= 0.00000001 Then
                    startPoint = candidateStart
                    endPoint = candidateEnd
                    Return True
                End If
                ' The next pass uses the tangent at the crossing just found, not at the original
                ' midpoint station.
                centerAngle = actualTangentAngle + Math.PI / 2.0 + desiredSkew * Math.PI / 180.0
            End Using
        Next attempt
        Throw New InvalidOperationException("Не удалось сохранить направление оси опоры на кривой трассе.")
    End Function

    ''' <summary>
    ''' All four previous values are restored together, so a scope disposed out of nesting order
    ''' would bring back stale state.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
        ActiveAxes = _previous
        ActivePreserveElevation = _previousPreserveElevation
        ActiveAlignment = _previousAlignment
        ActiveSkews = _previousSkews
    End Sub
End Class
