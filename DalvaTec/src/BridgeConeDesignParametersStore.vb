' Stores cone design parameters as a JSON string in a named sub-dictionary of an axis entity's
' extension dictionary, next to a version string. SaveToAxis validates and serializes the value,
' writes both keys, and rolls the sub-dictionary back if a write throws. TryLoadFromAxis reverses
' this, checking the version, the payload and its required root fields, then geometry, before
' handing the object out. HasAny and RemoveFromAxis only look up or drop the sub-dictionary. Every
' read goes through FindDictionary, FindNamedDictionary and ReadString, which match keys
' ordinally.
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Единственное место, где параметры конусов сериализуются в XDATA оси.
''' </summary>
Friend NotInheritable Class BridgeConeDesignParametersStore
    ''' <summary>
    ''' Key of the sub-dictionary inside the axis extension dictionary; data already saved in
    ''' drawings is found only under this exact name, compared ordinally.
    ''' </summary>
    Friend Const DictionaryName As String = "INFRA_BRIDGE_CONE_DESIGN_V1"
    Private Const PayloadKey As String = "Parameters"
    Private Const VersionKey As String = "Version"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' True as soon as the sub-dictionary exists, even when its contents would be rejected by
    ''' TryLoadFromAxis.
    ''' </summary>
    Friend Shared Function HasAny(axisEntity As Topomatic.Dwg.Entities.DwgEntity) As Boolean
        Return FindDictionary(axisEntity) IsNot Nothing
    End Function

    ''' <summary>
    ''' Returns False with errorMessage left Nothing when nothing is stored, but False with a
    ''' message when stored data is rejected, so callers can tell an absent design from a broken
    ''' one.
    ''' </summary>
    Friend Shared Function TryLoadFromAxis(axisEntity As Topomatic.Dwg.Entities.DwgEntity,
                                           ByRef value As BridgeConeDesignParameters,
                                           ByRef errorMessage As String) As Boolean
        value = Nothing
        errorMessage = Nothing
        Try
            Dim dictionary As Topomatic.Dwg.DwgDictionary = FindDictionary(axisEntity)
            If dictionary Is Nothing Then
                Return False
            End If
            ' Неизвестная схема отбрасывается целиком, чтобы старые поля не отображались как актуальное проектное состояние.
            If ReadString(dictionary, VersionKey) <> "1" Then
                Throw New InvalidDataException("Неподдерживаемая версия параметров конструктора конусов.")
            End If
            Dim json As String = ReadString(dictionary, PayloadKey)
            If String.IsNullOrWhiteSpace(json) Then
                Throw New InvalidDataException("Параметры конструктора конусов пусты.")
            End If
            ' Проверяем явные корневые поля до десериализации, иначе обязательные массивы будут незаметно восстановлены.
            Dim document As JObject = JObject.Parse(json)
            If document(VersionKey) Is Nothing OrElse document("Cones") Is Nothing OrElse
                document("StructureLineUids") Is Nothing OrElse document("OwnedElementIds") Is Nothing Then
                Throw New InvalidDataException("Параметры конструктора конусов имеют неполную структуру.")
            End If
            ' Geometry validation also runs on load, so parameters that deserialize but fail
            ' ValidateParameters are reported as a failed load through the Catch below rather than
            ' thrown to the caller.
            value = BridgeConeDesignParameters.Deserialize(json)
            BridgeConeDesignGeometry.ValidateParameters(value)
            Return True
        Catch ex As Exception
            value = Nothing
            ' InvalidDataException messages pass through unchanged; anything else, for example a
            ' JSON reader error from JObject.Parse on malformed text, gets the "corrupted" prefix
            ' in front of its own message.
            errorMessage = If(TypeOf ex Is InvalidDataException, ex.Message, "Параметры конструктора конусов повреждены. " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Validation runs before the drawing is touched, so invalid parameters throw without creating
    ''' or changing any dictionary.
    ''' </summary>
    Friend Shared Sub SaveToAxis(axisEntity As Topomatic.Dwg.Entities.DwgEntity,
                                 value As BridgeConeDesignParameters)
        If axisEntity Is Nothing Then
            Throw New ArgumentNullException(NameOf(axisEntity))
        End If
        BridgeConeDesignGeometry.ValidateParameters(value)
        ' TryLoadFromAxis rejects JSON without the Version, Cones, StructureLineUids and
        ' OwnedElementIds root properties, so the serialized type must keep emitting all four.
        Dim json As String = JsonConvert.SerializeObject(value)
        Dim extension As Topomatic.Dwg.DwgDictionary = Nothing
        ' An existing extension dictionary is reused; one is created only when the entity has none
        ' or returns Nothing.
        If axisEntity.HasExtensionDictionary Then
            extension = axisEntity.GetExtensionDictionary()
        End If
        If extension Is Nothing Then
            axisEntity.CreateExtensionDictionary()
            extension = axisEntity.GetExtensionDictionary()
        End If
        If extension Is Nothing Then
            Throw New InvalidOperationException("Не удалось создать хранилище конструктора конусов.")
        End If
        Dim dictionary As Topomatic.Dwg.DwgDictionary = FindNamedDictionary(extension, DictionaryName)
        ' Decides the rollback strategy: a sub-dictionary created by this call is removed whole,
        ' while an existing one gets its previous keys back.
        Dim dictionaryCreated As Boolean = dictionary Is Nothing
        If dictionaryCreated Then
            dictionary = extension.AddDictionary(DictionaryName)
        End If
        ' Prior values are captured before any write so the Catch can put back exactly what was
        ' there, including the absence of a key.
        Dim versionExisted As Boolean = dictionary.ContainsKey(VersionKey)
        Dim payloadExisted As Boolean = dictionary.ContainsKey(PayloadKey)
        Dim previousVersion As String = If(versionExisted, ReadString(dictionary, VersionKey), Nothing)
        Dim previousPayload As String = If(payloadExisted, ReadString(dictionary, PayloadKey), Nothing)
        Try
            ' The payload is written before the version. If the version write fails, rollback
            ' still restores both keys.
            dictionary.SetString(PayloadKey, json)
            dictionary.SetString(VersionKey, "1")
        Catch
            If dictionaryCreated Then
                extension.Remove(DictionaryName)
            Else
                RestoreString(dictionary, VersionKey, versionExisted, previousVersion)
                RestoreString(dictionary, PayloadKey, payloadExisted, previousPayload)
            End If
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing for a null entity or one without an extension dictionary. Only the named
    ''' sub-dictionary is removed; the extension dictionary itself stays.
    ''' </summary>
    Friend Shared Sub RemoveFromAxis(axisEntity As Topomatic.Dwg.Entities.DwgEntity)
        If axisEntity Is Nothing OrElse Not axisEntity.HasExtensionDictionary Then
            Return
        End If
        Dim extension As Topomatic.Dwg.DwgDictionary = axisEntity.GetExtensionDictionary()
        If extension IsNot Nothing AndAlso extension.ContainsKey(DictionaryName) Then
            extension.Remove(DictionaryName)
        End If
    End Sub

    Private Shared Function FindDictionary(axisEntity As Topomatic.Dwg.Entities.DwgEntity) As Topomatic.Dwg.DwgDictionary
        If axisEntity Is Nothing OrElse Not axisEntity.HasExtensionDictionary Then
            Return Nothing
        Else
            Return FindNamedDictionary(axisEntity.GetExtensionDictionary(), DictionaryName)
        End If
    End Function

    ''' <summary>
    ''' Scans the entries for an ordinal key match. A missing key and a key holding something other
    ''' than a dictionary both yield Nothing.
    ''' </summary>
    Private Shared Function FindNamedDictionary(owner As Topomatic.Dwg.DwgDictionary,
                                                name As String) As Topomatic.Dwg.DwgDictionary
        If owner Is Nothing Then
            Return Nothing
        End If
        For Each item As KeyValuePair(Of String, Object) In owner
            If String.Equals(item.Key, name, StringComparison.Ordinal) Then
                Return TryCast(item.Value, Topomatic.Dwg.DwgDictionary)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A non-string value under the key reads as Nothing, which load then treats as a wrong version
    ''' or an empty payload.
    ''' </summary>
    Private Shared Function ReadString(dictionary As Topomatic.Dwg.DwgDictionary,
                                       key As String) As String
        If dictionary Is Nothing Then
            Return Nothing
        End If
        For Each item As KeyValuePair(Of String, Object) In dictionary
            If String.Equals(item.Key, key, StringComparison.Ordinal) Then
                Return TryCast(item.Value, String)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes the saved value back if the key existed before the save. Otherwise it removes any key
    ''' the failed save may have added.
    ''' </summary>
    Private Shared Sub RestoreString(dictionary As Topomatic.Dwg.DwgDictionary,
                                     key As String,
                                     existed As Boolean,
                                     value As String)
        If existed Then
            dictionary.SetString(key, value)
            Return
        End If
        If dictionary.ContainsKey(key) Then
            dictionary.Remove(key)
        End If
    End Sub

End Class
