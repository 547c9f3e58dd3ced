' Stores monolith interval settings as JSON in a named sub-dictionary of a drawing entity's
' extension dictionary, with the same layout as the deck store but its own key and a Payload
' entry. Saving serializes, checks the JSON contract and writes Payload then Version with
' rollback; loading checks the stored version string and the contract, then deserializes. No
' geometry validation runs on either path, so the contract check (integer version, an Intervals
' array, unique non-blank interval Ids) is the only gate.
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Topomatic.Dwg

Public NotInheritable Class BridgeMonolithParametersStore

    Public Const DictionaryName As String = "INFRA_BRIDGE_MONOLITH_V1"

    Private Const PayloadKey As String = "Payload"

    Private Const VersionKey As String = "Version"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' A Nothing parameters object serializes to JSON null, which fails the contract parse and
    ''' throws InvalidDataException.
    ''' </summary>
    Public Shared Sub SaveToAxis(axisEntity As Topomatic.Dwg.Entities.DwgEntity, parameters As BridgeMonolithParameters)
        If axisEntity Is Nothing Then
            Throw New ArgumentNullException(NameOf(axisEntity))
        End If

        Dim payload As String = JsonConvert.SerializeObject(parameters)
        ValidateSerializedContract(payload)

        Dim extDict As DwgDictionary = axisEntity.GetExtensionDictionary()
        If extDict Is Nothing Then
            axisEntity.CreateExtensionDictionary()
            extDict = axisEntity.GetExtensionDictionary()
        End If

        If extDict Is Nothing Then
            Throw New InvalidOperationException("Не удалось создать хранилище параметров омоноличивания.")
        End If

        ' Remembered so a failed write can remove a sub-dictionary this call made instead of
        ' restoring entries in it.
        Dim storeDict As DwgDictionary = FindDictionary(extDict, DictionaryName)
        Dim createdStoreDict As Boolean = storeDict Is Nothing
        If createdStoreDict Then
            storeDict = extDict.AddDictionary(DictionaryName)
        End If

        Dim hadVersion As Boolean = storeDict.ContainsKey(VersionKey)
        Dim hadPayload As Boolean = storeDict.ContainsKey(PayloadKey)
        ' Snapshot taken before writing for the rollback; a non-string old value is captured as
        ' Nothing.
        Dim previousVersion As String = If(hadVersion, ReadString(storeDict, VersionKey), Nothing)
        Dim previousPayload As String = If(hadPayload, ReadString(storeDict, PayloadKey), Nothing)

        Try
            storeDict.SetString(PayloadKey, payload)
            storeDict.SetString(VersionKey, "1")
        Catch
            ' A fresh sub-dictionary is dropped whole, otherwise each key is restored or deleted,
            ' and the exception is rethrown.
            If createdStoreDict Then
                extDict.Remove(DictionaryName)
            Else
                RestoreString(storeDict, PayloadKey, hadPayload, previousPayload)
                RestoreString(storeDict, VersionKey, hadVersion, previousVersion)
            End If
            Throw
        End Try
    End Sub

    Public Shared Function LoadFromAxis(axisEntity As Topomatic.Dwg.Entities.DwgEntity) As BridgeMonolithParameters
        If axisEntity Is Nothing Then
            Throw New ArgumentNullException(NameOf(axisEntity))
        End If

        Dim storeDict As DwgDictionary = FindDictionary(axisEntity.GetExtensionDictionary(), DictionaryName)
        If storeDict Is Nothing Then
            Return Nothing
        End If

        Dim version As String = ReadString(storeDict, VersionKey)
        ' Nothing compares equal to the empty string in VB, so a missing Version entry fails here
        ' too.
        If version <> "1" Then
            Throw New InvalidDataException("Неподдерживаемая версия параметров омоноличивания: " & version)
        End If

        Dim payload As String = ReadString(storeDict, PayloadKey)
        If String.IsNullOrWhiteSpace(payload) Then
            Throw New InvalidDataException("Параметры омоноличивания пусты.")
        End If

        ' Contract errors and deserialization errors are wrapped in the same corruption message,
        ' with the original kept as inner exception.
        Try
            ValidateSerializedContract(payload)
            Return JsonConvert.DeserializeObject(Of BridgeMonolithParameters)(payload)
        Catch ex As InvalidDataException
            Throw New InvalidDataException("Параметры омоноличивания повреждены.", ex)
        Catch ex As Exception
            Throw New InvalidDataException("Параметры омоноличивания повреждены.", ex)
        End Try
    End Function

    ''' <summary>
    ''' False with no message means nothing is stored; False with a message means loading threw.
    ''' </summary>
    Public Shared Function TryLoadFromAxis(axisEntity As Topomatic.Dwg.Entities.DwgEntity,
                                           ByRef parameters As BridgeMonolithParameters,
                                           ByRef errorMessage As String) As Boolean
        parameters = Nothing
        errorMessage = Nothing

        Try
            parameters = LoadFromAxis(axisEntity)
            Return parameters IsNot Nothing
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks only that the sub-dictionary exists; it can return True for data that LoadFromAxis
    ''' would reject.
    ''' </summary>
    Public Shared Function HasParameters(axisEntity As Topomatic.Dwg.Entities.DwgEntity) As Boolean
        If axisEntity Is Nothing Then
            Return False
        End If

        Return FindDictionary(axisEntity.GetExtensionDictionary(), DictionaryName) IsNot Nothing
    End Function

    ''' <summary>
    ''' Does nothing when the entity is Nothing, has no extension dictionary or lacks the entry.
    ''' </summary>
    Friend Shared Sub RemoveFromAxis(axisEntity As Topomatic.Dwg.Entities.DwgEntity)
        If axisEntity Is Nothing OrElse Not axisEntity.HasExtensionDictionary Then
            Return
        End If

        Dim extDict As DwgDictionary = axisEntity.GetExtensionDictionary()
        If extDict IsNot Nothing AndAlso extDict.ContainsKey(DictionaryName) Then
            extDict.Remove(DictionaryName)
        End If
    End Sub

    ''' <summary>
    ''' Deep copy by JSON round trip, subject to the same contract check as saving.
    ''' </summary>
    Public Shared Function Clone(parameters As BridgeMonolithParameters) As BridgeMonolithParameters
        If parameters Is Nothing Then
            Return Nothing
        End If

        Dim payload As String = JsonConvert.SerializeObject(parameters)
        ValidateSerializedContract(payload)
        Return JsonConvert.DeserializeObject(Of BridgeMonolithParameters)(payload)
    End Function

    ''' <summary>
    ''' Accepts an empty Intervals array; Ids are compared ordinally, so "a" and "A" count as
    ''' distinct.
    ''' </summary>
    Public Shared Sub ValidateSerializedContract(payload As String)
        Dim json As JObject
        Try
            json = JObject.Parse(payload)
        Catch ex As Exception
            Throw New InvalidDataException("Параметры омоноличивания не являются корректным JSON.", ex)
        End Try

        Dim versionToken As JToken = json(VersionKey)
        If versionToken Is Nothing OrElse versionToken.Type <> JTokenType.Integer OrElse versionToken.Value(Of Integer)() <> 1 Then
            Throw New InvalidDataException("Отсутствует или не поддерживается версия параметров омоноличивания.")
        End If

        Dim intervals As JArray = TryCast(json("Intervals"), JArray)
        If intervals Is Nothing Then
            Throw New InvalidDataException("В параметрах отсутствует список промежутков между рядами.")
        End If

        Dim ids As New HashSet(Of String)(StringComparer.Ordinal)
        For Each token As JToken In intervals
            Dim item As JObject = TryCast(token, JObject)
            Dim intervalId As String = If(item Is Nothing, Nothing, CType(item("Id"), String))
            ' HashSet.Add returns False for a repeat, so a second interval with Id "x" fails just
            ' as a missing Id does.
            If String.IsNullOrWhiteSpace(intervalId) OrElse Not ids.Add(intervalId) Then
                Throw New InvalidDataException("Промежутки омоноличивания должны иметь непустые уникальные идентификаторы.")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Ordinal scan; Nothing when the key is absent or its value is not a dictionary.
    ''' </summary>
    Private Shared Function FindDictionary(owner As DwgDictionary,
                                           name As String) As DwgDictionary
        If owner Is Nothing Then
            Return Nothing
        End If

        For Each item In owner
            If String.Equals(item.Key, name, StringComparison.Ordinal) Then
                Return TryCast(item.Value, DwgDictionary)
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Nothing for an absent key or a non-string value.
    ''' </summary>
    Private Shared Function ReadString(dictionary As DwgDictionary, key As String) As String
        If dictionary Is Nothing Then
            Return Nothing
        End If

        For Each item In dictionary
            If String.Equals(item.Key, key, StringComparison.Ordinal) Then
                Return TryCast(item.Value, String)
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Writes back the old value if the key existed, otherwise removes the key the failed write may
    ''' have added.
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
