' Stores one BridgeTransformBaseline per axis entity as JSON text under a named child of the
' entity's extension dictionary, next to a version string. SaveInitialIfMissing writes the
' baseline only when none is stored. AccumulateMove and ClearProgress then load it, change the
' accumulated offsets and save it back. Every load and save passes through Validate, and callers
' get JSON clones, so editing a returned object changes nothing stored until it is saved. Save
' writes both keys and on failure restores the previous values or removes a dictionary it just
' created.
Imports System.IO
Imports Newtonsoft.Json
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities
Public NotInheritable Class BridgeTransformBaselineStore
    Public Const DictionaryName As String = "INFRA_BRIDGE_TRANSFORM_BASELINE_V1"
    Private Const PayloadKey As String = "Parameters"
    Private Const VersionKey As String = "Version"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns Nothing when no extension dictionary or no named child exists. A stored but bad
    ''' baseline throws InvalidDataException instead of being treated as absent.
    ''' </summary>
    Public Shared Function LoadFromAxis(axisEntity As DwgEntity) As BridgeTransformBaseline
        If axisEntity Is Nothing Then Throw New ArgumentNullException(NameOf(axisEntity))
        If Not axisEntity.HasExtensionDictionary Then Return Nothing
        Dim dictionary = FindDictionary(axisEntity.GetExtensionDictionary(), DictionaryName)
        If dictionary Is Nothing Then Return Nothing
        Dim version = ReadString(dictionary, VersionKey)
        ' A missing Version key reads as Nothing, which is not equal to "1", so it also throws
        ' here.
        If version <> "1" Then Throw New InvalidDataException("Неподдерживаемая версия исходного положения сооружения: " & version)
        Dim payload = ReadString(dictionary, PayloadKey)
        If String.IsNullOrWhiteSpace(payload) Then Throw New InvalidDataException("Исходное положение сооружения не содержит данных.")
        Try
            Dim parsed = JsonConvert.DeserializeObject(Of BridgeTransformBaseline)(payload)
            Validate(parsed)
            Return Clone(parsed)
        Catch ex As InvalidDataException
            Throw
        Catch ex As Exception
            Throw New InvalidDataException("Данные исходного положения сооружения повреждены.", ex)
        End Try
    End Function

    ''' <summary>
    ''' The argument is validated even when a baseline already exists. An existing baseline wins and
    ''' the new one is ignored, so the first saved origin stays fixed.
    ''' </summary>
    Public Shared Function SaveInitialIfMissing(axisEntity As DwgEntity, baseline As BridgeTransformBaseline) As BridgeTransformBaseline
        If axisEntity Is Nothing Then Throw New ArgumentNullException(NameOf(axisEntity))
        Validate(baseline)
        Dim existing = LoadFromAxis(axisEntity)
        If existing IsNot Nothing Then Return existing
        Save(axisEntity, Clone(baseline))
        Return Clone(baseline)
    End Function

    Public Shared Sub AccumulateMove(axisEntity As DwgEntity, stationDelta As Double, planDelta As Vector2D)
        ' The exception names stationDelta when that value is not finite, and planDelta otherwise.
        If Not IsFinite(stationDelta) OrElse Not IsFinite(planDelta.X) OrElse Not IsFinite(planDelta.Y) Then
            Throw New ArgumentOutOfRangeException(If(IsFinite(stationDelta), NameOf(planDelta), NameOf(stationDelta)), "Смещение сооружения должно быть конечным.")
        End If
        Dim baseline = LoadRequired(axisEntity)
        ' Example: a stored total of 10.5 with a delta of -2.0 becomes 8.5. An overflow throws
        ' before Save, leaving the stored totals untouched.
        baseline.AccumulatedStationDelta = AddFinite(baseline.AccumulatedStationDelta, stationDelta)
        baseline.AccumulatedPlanX = AddFinite(baseline.AccumulatedPlanX, planDelta.X)
        baseline.AccumulatedPlanY = AddFinite(baseline.AccumulatedPlanY, planDelta.Y)
        Save(axisEntity, baseline)
    End Sub

    ''' <summary>
    ''' Only the three totals are reset; the origin fields stay, and a baseline must already be
    ''' stored.
    ''' </summary>
    Public Shared Sub ClearProgress(axisEntity As DwgEntity)
        Dim baseline = LoadRequired(axisEntity)
        baseline.AccumulatedStationDelta = 0.0
        baseline.AccumulatedPlanX = 0.0
        baseline.AccumulatedPlanY = 0.0
        Save(axisEntity, baseline)
    End Sub

    Private Shared Function LoadRequired(axisEntity As DwgEntity) As BridgeTransformBaseline
        Dim baseline = LoadFromAxis(axisEntity)
        If baseline Is Nothing Then Throw New InvalidOperationException("Исходное положение сооружения не сохранено.")
        Return baseline
    End Function

    ''' <summary>
    ''' Validating both before and after a JSON round trip rejects values that would not reload
    ''' cleanly, before anything in the drawing is changed.
    ''' </summary>
    Private Shared Sub Save(axisEntity As DwgEntity, baseline As BridgeTransformBaseline)
        Validate(baseline)
        Dim payload = JsonConvert.SerializeObject(baseline)
        Validate(JsonConvert.DeserializeObject(Of BridgeTransformBaseline)(payload))
        Dim extension = axisEntity.GetExtensionDictionary()
        ' The extension dictionary is created on first save, and fetched again because the create
        ' call returns nothing here.
        If extension Is Nothing Then
            axisEntity.CreateExtensionDictionary()
            extension = axisEntity.GetExtensionDictionary()
        End If
        If extension Is Nothing Then Throw New InvalidOperationException("Не удалось создать хранилище исходного положения сооружения.")
        Dim dictionary = FindDictionary(extension, DictionaryName)
        Dim dictionaryCreated = dictionary Is Nothing
        If dictionaryCreated Then dictionary = extension.AddDictionary(DictionaryName)
        ' Previous presence and values are captured so a failed write can put both keys back
        ' exactly as they were.
        Dim payloadExisted = dictionary.ContainsKey(PayloadKey)
        Dim versionExisted = dictionary.ContainsKey(VersionKey)
        Dim previousPayload = If(payloadExisted, ReadString(dictionary, PayloadKey), Nothing)
        Dim previousVersion = If(versionExisted, ReadString(dictionary, VersionKey), Nothing)
        Try
            dictionary.SetString(PayloadKey, payload)
            dictionary.SetString(VersionKey, "1")
        Catch
            If dictionaryCreated Then
                extension.Remove(DictionaryName)
            Else
                RestoreString(dictionary, PayloadKey, payloadExisted, previousPayload)
                RestoreString(dictionary, VersionKey, versionExisted, previousVersion)
            End If
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Requires version 1, bridge and alignment names, finite numbers, and at least one support and
    ''' one row. Support ids and pillar numbers must be unique, pillar numbers positive, and row
    ''' numbers unique.
    ''' </summary>
    Private Shared Sub Validate(value As BridgeTransformBaseline)
        If value Is Nothing Then Throw New InvalidDataException("Исходное положение сооружения отсутствует.")
        If value.Version <> 1 Then Throw New InvalidDataException("Версия исходного положения сооружения не поддерживается.")
        If String.IsNullOrWhiteSpace(value.BridgeId) OrElse
           String.IsNullOrWhiteSpace(value.AlignmentName) Then Throw New InvalidDataException("Исходное положение не привязано к сооружению и трассе.")
        ValidateFinite(value.StartPlacementPosition)
        ValidateFinite(value.HorizontalOffset)
        ValidateFinite(value.TransverseOffset)
        ValidateFinite(value.AccumulatedStationDelta)
        ValidateFinite(value.AccumulatedPlanX)
        ValidateFinite(value.AccumulatedPlanY)
        If value.Supports Is Nothing OrElse value.Supports.Count = 0 Then Throw New InvalidDataException("В исходном положении отсутствуют оси опор.")
        If value.Rows Is Nothing OrElse value.Rows.Count = 0 Then Throw New InvalidDataException("В исходном положении отсутствуют ряды балок.")
        Dim supportIds As New HashSet(Of String)(StringComparer.Ordinal), pillarNumbers As New HashSet(Of Integer)
        For Each support In value.Supports
            If support Is Nothing OrElse String.IsNullOrWhiteSpace(support.IdElement) OrElse support.NumberPillar <= 0 OrElse
               Not supportIds.Add(support.IdElement) OrElse Not pillarNumbers.Add(support.NumberPillar) Then
                Throw New InvalidDataException("Состав исходных осей опор повреждён.")
            End If
            ValidateFinite(support.StartX) : ValidateFinite(support.StartY) : ValidateFinite(support.StartZ)
            ValidateFinite(support.EndX) : ValidateFinite(support.EndY) : ValidateFinite(support.EndZ)
            Dim dx = support.EndX - support.StartX, dy = support.EndY - support.StartY
            ' The squared plan length is compared with 1e-12, so supports shorter than 1e-6 in
            ' plan are rejected. Example: dx 0.0000005, dy 0 gives 2.5e-13.
            If dx * dx + dy * dy <= 0.000000000001 Then Throw New InvalidDataException("Исходная ось опоры имеет нулевую длину.")
        Next
        Dim rowNumbers As New HashSet(Of Integer)
        For Each row In value.Rows
            If row Is Nothing OrElse Not rowNumbers.Add(row.NumberRow) Then Throw New InvalidDataException("Состав исходных рядов балок повреждён.")
            ValidateFinite(row.AxisOffset)
        Next
    End Sub

    ''' <summary>
    ''' A serialize and deserialize round trip gives an independent copy with no references shared
    ''' with the input.
    ''' </summary>
    Private Shared Function Clone(value As BridgeTransformBaseline) As BridgeTransformBaseline
        Return JsonConvert.DeserializeObject(Of BridgeTransformBaseline)(JsonConvert.SerializeObject(value))
    End Function

    Private Shared Function AddFinite(value As Double, delta As Double) As Double
        Dim result = value + delta
        If Not IsFinite(result) Then Throw New ArgumentOutOfRangeException(NameOf(delta), "Суммарное смещение сооружения вышло за допустимый диапазон.")
        Return result
    End Function

    Private Shared Sub ValidateFinite(value As Double)
        If Not IsFinite(value) Then Throw New InvalidDataException("Исходное положение содержит некорректное число.")
    End Sub

    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    ''' <summary>
    ''' Keys are compared ordinally and case-sensitively; a matching entry that is not a dictionary
    ''' yields Nothing.
    ''' </summary>
    Private Shared Function FindDictionary(owner As DwgDictionary, name As String) As DwgDictionary
        If owner Is Nothing Then Return Nothing
        For Each item In owner
            If String.Equals(item.Key, name, StringComparison.Ordinal) Then Return TryCast(item.Value, DwgDictionary)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A matching key whose value is not a string reads as Nothing, the same as a missing key.
    ''' </summary>
    Private Shared Function ReadString(dictionary As DwgDictionary, key As String) As String
        If dictionary Is Nothing Then Return Nothing
        For Each item In dictionary
            If String.Equals(item.Key, key, StringComparison.Ordinal) Then Return TryCast(item.Value, String)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Puts back the previous value, or removes a key the failed write added where none existed
    ''' before.
    ''' </summary>
    Private Shared Sub RestoreString(dictionary As DwgDictionary,
                                     key As String,
                                     existed As Boolean,
                                     value As String)
        If existed Then
            dictionary.SetString(key, value)
        ElseIf dictionary.ContainsKey(key) Then
            dictionary.Remove(key)
        End If
    End Sub
End Class
