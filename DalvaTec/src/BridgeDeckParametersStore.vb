' Persists bridge deck parameters as JSON in a named sub-dictionary of a drawing entity's
' extension dictionary and reads them back. Writing and reading both pass the payload through
' ValidateSerializedContract and also run BridgeDeckGeometry.Validate on the object. SaveToAxis
' snapshots the existing Payload and Version entries and restores them if a write fails.
' LoadFromAxis returns Nothing when nothing is stored and throws InvalidDataException for bad
' data; TryLoadFromAxis folds both outcomes into a Boolean.
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Topomatic.Dwg

Public NotInheritable Class BridgeDeckParametersStore

    Public Const DictionaryName As String = "INFRA_BRIDGE_DECK_V1"

    Private Const PayloadKey As String = "Parameters"

    ''' <summary>
    ''' Stored as the string "1", separate from the integer Version field that the contract check
    ''' demands inside the JSON itself.
    ''' </summary>
    Private Const VersionKey As String = "Version"

    Private Sub New()
    End Sub

    Public Shared Sub SaveToAxis(axisEntity As Topomatic.Dwg.Entities.DwgEntity, parameters As BridgeDeckParameters)
        If axisEntity Is Nothing Then
            Throw New ArgumentNullException(NameOf(axisEntity))
        End If

        ' Validation runs twice, on the caller's object and on a copy rebuilt from the JSON, so
        ' only a payload that LoadFromAxis would accept gets written.
        BridgeDeckGeometry.Validate(parameters)
        Dim payload As String = JsonConvert.SerializeObject(parameters)
        ValidateSerializedContract(payload)
        BridgeDeckGeometry.Validate(JsonConvert.DeserializeObject(Of BridgeDeckParameters)(payload))

        ' A missing extension dictionary is created on demand; the second null check covers a
        ' create call that still yields none.
        Dim extDict As DwgDictionary = axisEntity.GetExtensionDictionary()
        If extDict Is Nothing Then
            axisEntity.CreateExtensionDictionary()
            extDict = axisEntity.GetExtensionDictionary()
        End If

        If extDict Is Nothing Then
            Throw New InvalidOperationException("Не удалось создать хранилище параметров мостового полотна.")
        End If

        Dim storeDict As DwgDictionary = FindDictionary(extDict, DictionaryName)
        ' Remembered so the rollback can remove a sub-dictionary made by this call instead of
        ' restoring entries in it.
        Dim createdStoreDict As Boolean = storeDict Is Nothing
        If createdStoreDict Then
            storeDict = extDict.AddDictionary(DictionaryName)
        End If

        ' Snapshot of both entries before writing; ReadString yields Nothing for a value that is
        ' not a string.
        Dim hadVersion As Boolean = storeDict.ContainsKey(VersionKey)
        Dim hadPayload As Boolean = storeDict.ContainsKey(PayloadKey)
        Dim previousVersion As String = If(hadVersion, ReadString(storeDict, VersionKey), Nothing)
        Dim previousPayload As String = If(hadPayload, ReadString(storeDict, PayloadKey), Nothing)

        Try
            storeDict.SetString(PayloadKey, payload)
            storeDict.SetString(VersionKey, "1")
        Catch
            ' A fresh sub-dictionary is removed whole; in an existing one each key is reset to its
            ' old value or deleted if it was absent before. The original exception is then
            ' rethrown.
            If createdStoreDict Then
                extDict.Remove(DictionaryName)
            Else
                RestoreString(storeDict, PayloadKey, hadPayload, previousPayload)
                RestoreString(storeDict, VersionKey, hadVersion, previousVersion)
            End If
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when the entity has no deck sub-dictionary, and throws InvalidDataException
    ''' when one exists but its version, payload or geometry fails.
    ''' </summary>
    Public Shared Function LoadFromAxis(axisEntity As Topomatic.Dwg.Entities.DwgEntity) As BridgeDeckParameters
        If axisEntity Is Nothing Then
            Throw New ArgumentNullException(NameOf(axisEntity))
        End If

        Dim storeDict As DwgDictionary = FindDictionary(axisEntity.GetExtensionDictionary(), DictionaryName)
        If storeDict Is Nothing Then
            Return Nothing
        End If

        Dim version As String = ReadString(storeDict, VersionKey)
        ' VB string comparison treats Nothing as empty, so a missing Version entry also fails here
        ' and the message ends with an empty version.
        If version <> "1" Then
            Throw New InvalidDataException("Неподдерживаемая версия параметров мостового полотна: " & version)
        End If

        Dim payload As String = ReadString(storeDict, PayloadKey)
        If String.IsNullOrWhiteSpace(payload) Then
            Throw New InvalidDataException("Параметры мостового полотна пусты.")
        End If

        ' Every failure here, including the contract check's own InvalidDataException, is wrapped
        ' in one corruption error that keeps the specific cause as inner exception.
        Try
            ValidateSerializedContract(payload)
            Dim parameters As BridgeDeckParameters = JsonConvert.DeserializeObject(Of BridgeDeckParameters)(payload)
            BridgeDeckGeometry.Validate(parameters)
            Return parameters
        Catch ex As Exception
            Throw New InvalidDataException("Параметры мостового полотна повреждены.", ex)
        End Try
    End Function

    ''' <summary>
    ''' False with errorMessage Nothing means nothing is stored; False with a message means loading
    ''' threw, including the ArgumentNullException for a Nothing entity.
    ''' </summary>
    Public Shared Function TryLoadFromAxis(axisEntity As Topomatic.Dwg.Entities.DwgEntity,
                                           ByRef parameters As BridgeDeckParameters,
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
    ''' Deletes the whole deck sub-dictionary; does nothing when the entity is Nothing, has no
    ''' extension dictionary, or lacks the entry.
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
    ''' Deep copy by JSON round trip; it checks the contract but not the geometry, so a structurally
    ''' sound but geometrically invalid object still clones.
    ''' </summary>
    Public Shared Function Clone(parameters As BridgeDeckParameters) As BridgeDeckParameters
        If parameters Is Nothing Then
            Return Nothing
        End If

        Dim payload As String = JsonConvert.SerializeObject(parameters)
        ValidateSerializedContract(payload)
        Return JsonConvert.DeserializeObject(Of BridgeDeckParameters)(payload)
    End Function

    ''' <summary>
    ''' Checks only JSON shape, before any deserialization: an integer Version of 1, an Elements
    ''' array, and per element a non-blank Id plus Widths and Layers arrays, with a non-blank Id on
    ''' each layer. An empty Elements array passes, and Ids are not checked for uniqueness.
    ''' </summary>
    Public Shared Sub ValidateSerializedContract(payload As String)
        Dim json As JObject
        Try
            json = JObject.Parse(payload)
        Catch ex As Exception
            Throw New InvalidDataException("Параметры мостового полотна не являются корректным JSON.", ex)
        End Try

        Dim versionToken As JToken = json(VersionKey)
        ' The token type must be Integer, so "1" as a string or 1.0 as a float is rejected.
        If versionToken Is Nothing OrElse versionToken.Type <> JTokenType.Integer OrElse versionToken.Value(Of Integer)() <> 1 Then
            Throw New InvalidDataException("Отсутствует или не поддерживается версия параметров мостового полотна.")
        End If

        Dim elements As JArray = TryCast(json("Elements"), JArray)
        If elements Is Nothing Then
            Throw New InvalidDataException("В параметрах отсутствует список элементов мостового полотна.")
        End If

        For Each elementToken As JToken In elements
            Dim element As JObject = TryCast(elementToken, JObject)
            If element Is Nothing OrElse String.IsNullOrWhiteSpace(CStr(element("Id"))) Then
                Throw New InvalidDataException("Элемент мостового полотна не содержит стабильный идентификатор.")
            End If

            If Not TypeOf element("Widths") Is JArray OrElse Not TypeOf element("Layers") Is JArray Then
                Throw New InvalidDataException("Элемент мостового полотна не содержит списки уширений или слоев.")
            End If

            For Each layerToken As JToken In CType(element("Layers"), JArray)
                Dim layer As JObject = TryCast(layerToken, JObject)
                If layer Is Nothing OrElse String.IsNullOrWhiteSpace(CStr(layer("Id"))) Then
                    Throw New InvalidDataException("Слой мостового полотна не содержит стабильный идентификатор.")
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Linear scan with ordinal key match; returns Nothing when the key is absent or its value is
    ''' not a dictionary.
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
    ''' Undoes one key after a failed write: writes back the old value if the key existed, otherwise
    ''' removes what the failed write may have added.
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
