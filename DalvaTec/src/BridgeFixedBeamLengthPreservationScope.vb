' Keeps bridge beams at their recorded drawn length while supports are rotated. Capture (or
' CaptureForMode) records each beam's lengths keyed by IdElement. Begin installs that set as the
' current thread's active snapshots until the returned scope is disposed, and disposal reinstates
' whatever set was active before, so scopes nest. Restore and ValidateSurfaceCompatibility only
' act while a set is active. Validate and ValidateCoordinated instead check the beams against a
' set passed in explicitly. All beam walks go through the nested per-line dictionaries, and for a
' repeated IdElement only the first beam found is used.
Option Strict On
Option Explicit On

Imports System.Collections.Generic

''' <summary>
''' Values recorded for one beam before a rotation. PhysicalLength is the length of the drawn line,
''' and ScalarLength is the length stored in the beam data. Restore compares NumberProlet with
''' SelectedSupportNumber to decide which end of the line moves.
''' </summary>
Friend NotInheritable Class BridgeFixedBeamLengthSnapshot
    Friend Property IdElement As String
    Friend Property PhysicalLength As Double
    Friend Property ScalarLength As Double
    Friend Property NumberProlet As Integer
    Friend Property SelectedSupportNumber As Integer
End Class

'''<summary>Сохраняет и проверяет физическую длину балок при поворотах опор.</summary>
Friend NotInheritable Class BridgeFixedBeamLengthPreservationScope
    Implements IDisposable

    ''' <summary>
    ''' Each thread has its own active set, which is Nothing until Begin runs. On a thread with no
    ''' open scope, Restore and ValidateSurfaceCompatibility return at once.
    ''' </summary>
    <ThreadStatic>
    Private Shared ActiveSnapshots As Dictionary(Of String, BridgeFixedBeamLengthSnapshot)
    ''' <summary>
    ''' The set that was active when this scope opened. Dispose puts it back, so closing an inner
    ''' scope reactivates the outer scope's snapshots.
    ''' </summary>
    Private ReadOnly _previous As Dictionary(Of String, BridgeFixedBeamLengthSnapshot)
    Private _disposed As Boolean

    ''' <summary>
    ''' Private, so scopes can only be opened through Begin, which always pairs the swap with a
    ''' disposable owner.
    ''' </summary>
    Private Sub New(ByVal snapshots As Dictionary(Of String, BridgeFixedBeamLengthSnapshot))
        _previous = BridgeFixedBeamLengthPreservationScope.ActiveSnapshots
        BridgeFixedBeamLengthPreservationScope.ActiveSnapshots = snapshots
    End Sub
    '''<summary>Сохраняет исходные физические длины всех балок моста.</summary>
    Friend Shared Function Capture(ByVal beams As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement)), ByVal selectedSupportNumber As Integer) As Dictionary(Of String, BridgeFixedBeamLengthSnapshot)
        ' A non-positive support number is rejected here, while CaptureForMode quietly returns
        ' Nothing for the same input.
        If beams Is Nothing OrElse selectedSupportNumber <= 0 Then Throw New ArgumentException("Не заданы балки и номер выбранной опоры.")
        Dim snapshots As New Dictionary(Of String, BridgeFixedBeamLengthSnapshot)(StringComparer.Ordinal)
        For Each lineBeams As Dictionary(Of Integer, StructureElement) In beams.Values
            If lineBeams Is Nothing Then Continue For
            For Each beam As StructureElement In lineBeams.Values
                ' Beams with a blank or already recorded IdElement are skipped, so the first beam
                ' with a given id defines its snapshot.
                If beam Is Nothing OrElse String.IsNullOrWhiteSpace(beam.IdElement) OrElse snapshots.ContainsKey(beam.IdElement) Then Continue For
                Dim line = TryCast(beam.DWGEntity, Topomatic.Dwg.Entities.DwgLine)
                Dim beamData As BeamI = beam.getBeamI()
                ' A damaged beam aborts the whole capture instead of producing a partial set that
                ' would leave that beam unprotected.
                If line Is Nothing OrElse line.Length <= 0.0 OrElse beamData Is Nothing Then Throw New IO.InvalidDataException("Параметры балки повреждены: " & beam.IdElement)
                snapshots.Add(beam.IdElement, New BridgeFixedBeamLengthSnapshot() With {
                    .IdElement = beam.IdElement,
                    .PhysicalLength = line.Length,
                    .ScalarLength = beamData.lenght,
                    .NumberProlet = beamData.numberProlet,
                    .SelectedSupportNumber = selectedSupportNumber
                })
            Next
        Next
        ' An empty result is treated as an error, so a successful Capture never returns an empty
        ' dictionary.
        If snapshots.Count = 0 Then Throw New InvalidOperationException("Не найдены балки для сохранения длины.")
        Return snapshots
    End Function

    '''<summary>Создает снимки только для режима фиксированной длины балки.</summary>
    Friend Shared Function CaptureForMode(ByVal placementType As Bridges.typePlacementBeam, ByVal beams As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement)), ByVal selectedSupportNumber As Integer) As Dictionary(Of String, BridgeFixedBeamLengthSnapshot)
        ' Any other placement mode yields Nothing. Validate and ValidateCoordinated skip a Nothing
        ' set, and Begin(Nothing) leaves Restore inactive, so callers need no separate mode check.
        If selectedSupportNumber <= 0 OrElse placementType <> Bridges.typePlacementBeam.fixedBeamLenght Then Return Nothing
        Return Capture(beams, selectedSupportNumber)
    End Function

    '''<summary>Включает защиту длины на время пересчета.</summary>
    Friend Shared Function Begin(ByVal snapshots As Dictionary(Of String, BridgeFixedBeamLengthSnapshot)) As IDisposable
        Return New BridgeFixedBeamLengthPreservationScope(snapshots)
    End Function

    '''<summary>Возвращает всем балкам моста исходную физическую длину.</summary>
    Friend Shared Sub Restore(ByVal beams As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement)))
        If BridgeFixedBeamLengthPreservationScope.ActiveSnapshots Is Nothing Then Return
        For Each beam As StructureElement In EnumerateBeams(beams)
            Dim snapshot As BridgeFixedBeamLengthSnapshot = Nothing
            ' Beams that have no snapshot keep whatever geometry the recalculation gave them.
            If beam Is Nothing OrElse beam.IdElement Is Nothing OrElse Not BridgeFixedBeamLengthPreservationScope.ActiveSnapshots.TryGetValue(beam.IdElement, snapshot) Then Continue For
            Dim line = TryCast(beam.DWGEntity, Topomatic.Dwg.Entities.DwgLine)
            Dim data As BeamI = beam.getBeamI()
            ' The 1e-9 floor keeps the division that follows away from a zero or near-zero length.
            If line Is Nothing OrElse line.Length <= 0.000000001 OrElse data Is Nothing Then Throw New IO.InvalidDataException("Балка не может сохранить исходную физическую длину: " & snapshot.IdElement)
            Dim direction As Topomatic.Cad.Foundation.Vector3D = line.EndPoint - line.StartPoint
            ' The direction is rescaled to the recorded length. For example, a line now 10 long
            ' with a snapshot of 12 gives factor 1.2, so the direction becomes 12 long.
            Dim factor As Double = snapshot.PhysicalLength / direction.Length
            direction = New Topomatic.Cad.Foundation.Vector3D(direction.X * factor, direction.Y * factor, direction.Z * factor)
            ' A beam in span N-1 of selected support N keeps its start and moves its end. A beam
            ' in span N keeps its end and moves its start. Other beams grow or shrink evenly about
            ' their midpoint: a line from (0,0,0) to (10,0,0) restored to 12 becomes (-1,0,0) to
            ' (11,0,0).
            If snapshot.NumberProlet = snapshot.SelectedSupportNumber - 1 Then
                line.EndPoint = line.StartPoint + direction
            ElseIf snapshot.NumberProlet = snapshot.SelectedSupportNumber Then
                line.StartPoint = line.EndPoint - direction
            Else
                Dim center As New Topomatic.Cad.Foundation.Vector3D((line.StartPoint.X + line.EndPoint.X) / 2.0, (line.StartPoint.Y + line.EndPoint.Y) / 2.0, (line.StartPoint.Z + line.EndPoint.Z) / 2.0)
                line.StartPoint = center - New Topomatic.Cad.Foundation.Vector3D(direction.X / 2.0, direction.Y / 2.0, direction.Z / 2.0)
                line.EndPoint = center + New Topomatic.Cad.Foundation.Vector3D(direction.X / 2.0, direction.Y / 2.0, direction.Z / 2.0)
            End If
            ' The beam data is brought in line with the moved line: axis points and scalar length
            ' are set, serialized into KeyParameter, and written to the entity's XRecords. A
            ' failed write throws, so geometry and stored data are not left silently out of step.
            If data._elementBridgePoint Is Nothing Then data._elementBridgePoint = New PointsCollections()
            data._elementBridgePoint.StartAxisPoint = line.StartPoint
            data._elementBridgePoint.EndAxisPoint = line.EndPoint
            data.lenght = snapshot.ScalarLength
            beam.KeyParameter = Newtonsoft.Json.JsonConvert.SerializeObject(data)
            If Not FuncXRecords.setXRecords(line, StructureElement.tableXRecords.PROJECT_STRUCTURES, beam, "") Then Throw New InvalidOperationException("Не удалось сохранить физическую длину балки.")
        Next
    End Sub

    '''<summary>Проверяет сохранение исходного состава и физических длин балок.</summary>
    Friend Shared Sub Validate(ByVal beams As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement)), ByVal snapshots As Dictionary(Of String, BridgeFixedBeamLengthSnapshot))
        If snapshots Is Nothing Then Return
        ' Builds an id-to-beam map of the current beams, taking the first beam for each id, so
        ' each snapshot can be looked up directly.
        Dim current = EnumerateBeams(beams).Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.IdElement)).GroupBy(Function(item) item.IdElement, StringComparer.Ordinal).ToDictionary(Function(group) group.Key, Function(group) group.First(), StringComparer.Ordinal)
        For Each snapshot In snapshots
            ' A snapshot whose beam has disappeared fails the check. Beams with no snapshot are
            ' not checked at all.
            If Not current.ContainsKey(snapshot.Key) Then Throw New InvalidOperationException("Состав балок изменился при повороте опоры.")
            Dim line = TryCast(current(snapshot.Key).DWGEntity, Topomatic.Dwg.Entities.DwgLine)
            ' Lengths must match within 1e-6.
            If line Is Nothing OrElse Math.Abs(line.Length - snapshot.Value.PhysicalLength) > 0.000001 Then Throw New InvalidOperationException("Физическая длина балки изменилась при повороте опоры.")
        Next
    End Sub

    '''<summary>Проверяет восстановление состава, физических и скалярных длин фиксированных балок.</summary>
    Friend Shared Sub ValidateCoordinated(ByVal beams As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement)), ByVal snapshots As Dictionary(Of String, BridgeFixedBeamLengthSnapshot))
        If snapshots Is Nothing Then Return
        Dim current = EnumerateBeams(beams).Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.IdElement)).GroupBy(Function(item) item.IdElement, StringComparer.Ordinal).ToDictionary(Function(group) group.Key, Function(group) group.First(), StringComparer.Ordinal)
        For Each snapshot In snapshots
            If Not current.ContainsKey(snapshot.Key) Then Throw New InvalidOperationException("Состав балок изменился при согласованном повороте опор.")
            Dim line = TryCast(current(snapshot.Key).DWGEntity, Topomatic.Dwg.Entities.DwgLine)
            Dim beam As BeamI = current(snapshot.Key).getBeamI()
            ' The drawn length is allowed a looser 0.001, but the scalar length must match within
            ' 1e-9, because Restore copies it back exactly.
            If line Is Nothing OrElse beam Is Nothing OrElse Math.Abs(line.Length - snapshot.Value.PhysicalLength) > 0.001 OrElse Math.Abs(beam.lenght - snapshot.Value.ScalarLength) > 0.000000001 Then Throw New InvalidOperationException("Длина фиксированной балки изменилась при согласованном повороте опор.")
        Next
    End Sub

    '''<summary>Проверяет бесшовное соответствие фиксированных балок проектной поверхности после общего смещения станций.</summary>
    Friend Shared Sub ValidateSurfaceCompatibility(ByVal beams As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement)), ByVal surface As Topomatic.Sfc.Surface)
        If BridgeFixedBeamLengthPreservationScope.ActiveSnapshots Is Nothing Then Return
        If surface Is Nothing Then Throw New InvalidOperationException("Проектная поверхность не найдена.")
        For Each beam As StructureElement In EnumerateBeams(beams)
            If beam Is Nothing OrElse beam.IdElement Is Nothing OrElse Not BridgeFixedBeamLengthPreservationScope.ActiveSnapshots.ContainsKey(beam.IdElement) Then Continue For
            Dim line = TryCast(beam.DWGEntity, Topomatic.Dwg.Entities.DwgLine)
            Dim data As BeamI = beam.getBeamI()
            If line Is Nothing OrElse data Is Nothing Then Throw New IO.InvalidDataException("Балка повреждена после восстановления фиксированной длины.")
            ' The elevation correction is applied to a copy of the endpoints, so anything
            ' correctElevation writes changes the probe and not the real line.
            Dim probe = New Topomatic.Dwg.Entities.DwgLine() With {.StartPoint = line.StartPoint, .EndPoint = line.EndPoint}
            ' If the correction fails, or it would move either end vertically by more than 0.002,
            ' the restored length does not fit the design surface.
            If Not CalculationBeams.correctElevation(probe, data, surface, data.offsetSurface) OrElse Math.Abs(probe.StartPoint.Z - line.StartPoint.Z) > 0.002 OrElse Math.Abs(probe.EndPoint.Z - line.EndPoint.Z) > 0.002 Then Throw New InvalidOperationException("Фиксированная длина балки несовместима с проектной поверхностью после поворота опоры.")
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Repeated Dispose calls do nothing, so the previous set is reinstated only once.
        If _disposed Then Return
        _disposed = True
        BridgeFixedBeamLengthPreservationScope.ActiveSnapshots = _previous
    End Sub

    Private Shared Iterator Function EnumerateBeams(ByVal beams As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement))) As IEnumerable(Of StructureElement)
        ' A Nothing input yields an empty sequence rather than throwing.
        If beams Is Nothing Then Return
        Dim processed As New HashSet(Of String)(StringComparer.Ordinal)
        For Each lineBeams As Dictionary(Of Integer, StructureElement) In beams.Values
            If lineBeams Is Nothing Then Continue For
            For Each beam As StructureElement In lineBeams.Values
                ' A Nothing IdElement is counted as an empty string, so at most one beam without
                ' an id is yielded.
                If beam Is Nothing OrElse Not processed.Add(If(beam.IdElement, String.Empty)) Then Continue For
                Yield beam
            Next
        Next
    End Function
End Class
