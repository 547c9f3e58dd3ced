' Keeps fence parameters as JSON text under a named sub-dictionary of an axis entity's extension
' dictionary, with a separate version string beside it. Saving validates the object contract and
' then the serialized JSON structure before writing, and rolls back on a failed write. Loading
' reverses the path: it checks the version string, checks the JSON structure, deserializes, and
' validates the object contract. Any failure in that last stage becomes InvalidDataException.
' Clone runs the same serialize-check-deserialize-check round trip without touching the drawing.
Imports System.IO
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

'''<summary>Stores bridge fence parameters in axis extension dictionaries.</summary>
Public NotInheritable Class BridgeFenceParametersStore

    Private Const PayloadKey As String = "Payload"
    Private Const VersionKey As String = "Version"
    ''' <summary>
    ''' Entries are matched by exact, case-sensitive ordinal comparison of this name.
    ''' </summary>
    Public Const DictionaryName As String = "INFRA_BRIDGE_FENCE_V1"

    ''' <summary>
    ''' The private constructor blocks instances, because all members are shared.
    ''' </summary>
    Private Sub New()
    End Sub

    '''<summary>Saves bridge fence parameters to an axis entity extension dictionary.</summary>
    Public Shared Sub SaveToAxis(axisEntity As DwgEntity, parameters As BridgeFenceParameters)
        If axisEntity Is Nothing Then
            Throw New ArgumentNullException(NameOf(axisEntity))
        End If

        ' Both checks run before any write, so rejected parameters never reach the drawing. The
        ' JSON check makes sure a save cannot store text that LoadFromAxis would reject.
        BridgeFenceGeometry.ValidateStoredContract(parameters)
        Dim payload = JsonConvert.SerializeObject(parameters)
        ValidateSerializedContract(payload)
        ' A missing extension dictionary is created and then read again. If it is still missing
        ' afterwards, the save fails.
        Dim extensions = DirectCast(axisEntity, DwgObject).GetExtensionDictionary()
        If extensions Is Nothing Then
            DirectCast(axisEntity, DwgObject).CreateExtensionDictionary()
            extensions = DirectCast(axisEntity, DwgObject).GetExtensionDictionary()
        End If
        If extensions Is Nothing Then
            Throw New InvalidOperationException("Не удалось создать хранилище параметров ограждений.")
        End If

        Dim store = FindDictionary(extensions, DictionaryName)
        Dim created = store Is Nothing

        If created Then
            store = extensions.AddDictionary(DictionaryName)
        End If
        ' The previous strings are captured before writing so the catch block can restore the
        ' exact earlier state.
        Dim hadVersion = store.ContainsKey(VersionKey)
        Dim hadPayload = store.ContainsKey(PayloadKey)
        Dim oldVersion = If(hadVersion, ReadString(store, VersionKey), Nothing)
        Dim oldPayload = If(hadPayload, ReadString(store, PayloadKey), Nothing)
        Try
            ' Payload is written before Version. If either write fails, both keys are returned to
            ' their earlier values.
            store.SetString(PayloadKey, payload)
            store.SetString(VersionKey, "1")
        Catch
            ' A dictionary created by this call is removed entirely. An existing one gets its old
            ' strings back, or loses keys that were absent before. The original exception is then
            ' rethrown.
            If created Then
                extensions.Remove(DictionaryName)
            Else
                RestoreString(store, PayloadKey, hadPayload, oldPayload)
                RestoreString(store, VersionKey, hadVersion, oldVersion)
            End If
            Throw
        End Try
    End Sub

    '''<summary>Loads fence parameters stored on an axis entity.</summary>
    Public Shared Function LoadFromAxis(axisEntity As DwgEntity) As BridgeFenceParameters
        If axisEntity Is Nothing Then
            Throw New ArgumentNullException(NameOf(axisEntity))
        End If

        ' A missing extension dictionary or store returns Nothing, meaning nothing was saved.
        ' Corrupt data throws instead.
        Dim store = FindDictionary(DirectCast(axisEntity, DwgObject).GetExtensionDictionary(), DictionaryName)
        If store Is Nothing Then
            Return Nothing
        End If

        ' A missing key or a non-string value reads as Nothing, which VB compares as an empty
        ' string. That case therefore fails the "1" check, and the message shows an empty version.
        Dim version = ReadString(store, VersionKey)
        If version <> "1" Then
            Throw New InvalidDataException("Неподдерживаемая версия параметров ограждений: " & version)
        End If

        Dim payload = ReadString(store, PayloadKey)
        If String.IsNullOrWhiteSpace(payload) Then
            Throw New InvalidDataException("Параметры ограждений пусты.")
        End If

        ' Both handlers wrap the error under one "corrupted" message, keeping the original as the
        ' inner exception. This includes the InvalidDataException thrown by the validators.
        Try
            ValidateSerializedContract(payload)
            Dim result = JsonConvert.DeserializeObject(Of BridgeFenceParameters)(payload)
            BridgeFenceGeometry.ValidateStoredContract(result)
            Return result
        Catch ex As InvalidDataException
            Throw New InvalidDataException("Параметры ограждений повреждены.", ex)
        Catch ex As Exception
            Throw New InvalidDataException("Параметры ограждений повреждены.", ex)
        End Try
    End Function

    '''<summary>Tries to load fence parameters without hiding storage corruption.</summary>
    Public Shared Function TryLoadFromAxis(axisEntity As DwgEntity, ByRef parameters As BridgeFenceParameters, ByRef errorMessage As String) As Boolean
        ' Outputs are reset first. False with errorMessage still Nothing means nothing is stored.
        ' False with a message means a load error.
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

    '''<summary>Checks whether fence parameters are stored for the axis entity.</summary>
    Public Shared Function HasParameters(axisEntity As DwgEntity) As Boolean
        ' Only the presence of the named sub-dictionary is checked, not whether its contents are
        ' valid.
        Return axisEntity IsNot Nothing AndAlso FindDictionary(DirectCast(axisEntity, DwgObject).GetExtensionDictionary(), DictionaryName) IsNot Nothing
    End Function

    Friend Shared Sub RemoveFromAxis(axisEntity As DwgEntity)
        ' This does nothing when there is no extension dictionary or no entry. ContainsKey removes
        ' the name even if its value is not a dictionary.
        If axisEntity Is Nothing OrElse Not DirectCast(axisEntity, DwgObject).HasExtensionDictionary Then
            Return
        End If
        Dim extensions = DirectCast(axisEntity, DwgObject).GetExtensionDictionary()
        If extensions IsNot Nothing AndAlso extensions.ContainsKey(DictionaryName) Then
            extensions.Remove(DictionaryName)
        End If
    End Sub

    '''<summary>Creates a detached copy of fence parameters.</summary>
    Public Shared Function Clone(parameters As BridgeFenceParameters) As BridgeFenceParameters
        ' The JSON round trip gives an object graph that shares no references with the input.
        ' Errors are not wrapped here, unlike in LoadFromAxis.
        If parameters Is Nothing Then
            Return Nothing
        End If
        Dim payload = JsonConvert.SerializeObject(parameters)
        ValidateSerializedContract(payload)
        Dim result = JsonConvert.DeserializeObject(Of BridgeFenceParameters)(payload)
        BridgeFenceGeometry.ValidateStoredContract(result)
        Return result
    End Function

    ''' <summary>
    ''' Checks the raw JSON shape before deserialization, so missing fields or wrong token types are
    ''' rejected instead of silently taking defaults. Version must be an integer token equal to 1;
    ''' the string "1" fails.
    ''' </summary>
    Public Shared Sub ValidateSerializedContract(payload As String)
        Dim root As JObject
        Try
            root = FuncJson.ParseObjectKeepingStrings(payload)
        Catch ex As Exception
            Throw New InvalidDataException("Параметры ограждений не являются корректным JSON.", ex)
        End Try
        Dim versionToken = root(VersionKey)
        If versionToken Is Nothing OrElse versionToken.Type <> JTokenType.Integer OrElse versionToken.Value(Of Integer)() <> 1 Then
            Throw New InvalidDataException("Отсутствует или не поддерживается версия параметров ограждений.")
        End If
        Dim elements = TryCast(root("Elements"), JArray)
        If elements Is Nothing Then
            Throw New InvalidDataException("В параметрах отсутствует список ограждений.")
        End If
        ' Element identifiers must be unique and are case-sensitive, so "a" and "A" are different.
        ' Blank identifiers are rejected.
        Dim elementIdentifiers = New HashSet(Of String)(StringComparer.Ordinal)
        For Each token In elements
            ' A non-object array entry makes item Nothing. RequireType then reports the missing
            ' "Id" field.
            Dim item = TryCast(token, JObject)
            RequireType(item, "Id", JTokenType.String)
            RequireType(item, "Name", JTokenType.String)
            Dim identifier = item("Id").Value(Of String)()
            If String.IsNullOrWhiteSpace(identifier) OrElse Not elementIdentifiers.Add(identifier) Then
                Throw New InvalidDataException("Ограждения должны иметь непустые уникальные идентификаторы.")
            End If
            For Each name In {"Enabled", "KeepShortRemainder", "AutomaticRailProfile"}
                RequireType(item, name, JTokenType.Boolean)
            Next
            ' These enum-like fields and the colour value must be JSON integers. A float such as
            ' 1.0 fails.
            For Each name In {"Kind", "Side", "AnchorLine", "ReferenceLine", "PlacementMode", "DetailLevel",
                              "MaterialPreset", "PlacementContext", "WalkwayContext", "SectionRole", "CustomColorArgb"}
                RequireType(item, name, JTokenType.Integer)
            Next
            ' This field may be absent. If present, it must be an integer, so an explicit null is
            ' rejected.
            RequireOptionalType(item, "PostSectionKind", JTokenType.Integer)
            For Each name In {"DeckElementId", "ProductModel", "Manufacturer", "TestProtocol"}
                RequireType(item, name, JTokenType.String)
            Next
            ' Integer and float tokens both count as numbers here, so 20 and 20.0 both pass.
            For Each name In {"StartOffset", "EndOffset", "LateralOffset", "VerticalOffset", "BlockLength",
                              "BlockGap", "TextureScale", "CurbStepBefore", "CurbStepTop", "PostSpacing",
                              "PostHeight", "PostWidth", "PostDepth", "RailHeight", "RailDepth",
                              "RailThickness", "ConsoleLength", "ConsoleHeight", "BoltDiameter",
                              "ReflectorSpacing", "EndTerminalLength", "SafetyStripWidth", "PlateEdgeToPost",
                              "TransitionLength", "TransitionTopSlope", "TransitionPlanSlope"}
                RequireNumber(item, name)
            Next
            ' These may be absent, but an explicit null fails.
            For Each name In {"PostEmbedment", "PostWebThickness", "PostFlangeThickness", "RailCenterHeight"}
                RequireOptionalNumber(item, name)
            Next
            ' These must be present but may be null, the reverse of the optional numbers above.
            For Each name In {"ClaimedU", "ClaimedW", "ClaimedD", "ClaimedHeight", "ClaimedStep"}
                RequireNullableNumber(item, name)
            Next
            Dim profile = TryCast(item("Profile"), JArray)
            ' A profile needs at least three points, each an object with numeric Y and Z.
            If profile Is Nothing OrElse profile.Count < 3 Then
                Throw New InvalidDataException("Поперечный профиль ограждения отсутствует или неполон.")
            End If
            For Each point In profile
                Dim pointObject = TryCast(point, JObject)
                If pointObject Is Nothing Then
                    Throw New InvalidDataException("Точка поперечного профиля имеет неверный формат.")
                End If
                For Each name In {"Y", "Z"}
                    RequireNumber(pointObject, name)
                Next
            Next
            ' The list must exist but may be empty. Whether StartOffset comes before EndOffset is
            ' not checked here.
            Dim skipIntervals = TryCast(item("SkipIntervals"), JArray)
            If skipIntervals Is Nothing Then
                Throw New InvalidDataException("В параметрах ограждения отсутствует список разрывов.")
            End If
            ' A new set is built for each element. Skip identifiers are therefore unique only
            ' within one element and may repeat across elements.
            Dim skipIdentifiers = New HashSet(Of String)(StringComparer.Ordinal)
            For Each skipToken In skipIntervals
                Dim skip = TryCast(skipToken, JObject)
                RequireType(skip, "Id", JTokenType.String)
                RequireType(skip, "Name", JTokenType.String)
                RequireNumber(skip, "StartOffset")
                RequireNumber(skip, "EndOffset")
                Dim skipIdentifier = skip("Id").Value(Of String)()
                If String.IsNullOrWhiteSpace(skipIdentifier) OrElse Not skipIdentifiers.Add(skipIdentifier) Then
                    Throw New InvalidDataException("Разрывы ограждения должны иметь непустые уникальные идентификаторы.")
                End If
            Next
        Next
    End Sub

    Private Shared Sub RequireType(item As JObject, name As String, expected As JTokenType)
        ' A missing object, such as a non-object array entry, is reported the same way as a
        ' missing field.
        Dim token = If(item Is Nothing, Nothing, item(name))
        If token Is Nothing OrElse token.Type <> expected Then
            Throw New InvalidDataException("В параметрах ограждения отсутствует обязательное поле «" & name & "».")
        End If
    End Sub

    Private Shared Sub RequireNumber(item As JObject, name As String)
        Dim token = If(item Is Nothing, Nothing, item(name))
        If token Is Nothing OrElse (token.Type <> JTokenType.Integer AndAlso token.Type <> JTokenType.Float) Then
            Throw New InvalidDataException("В параметрах ограждения отсутствует обязательное числовое поле «" & name & "».")
        End If
    End Sub

    Private Shared Sub RequireOptionalType(item As JObject, name As String, expected As JTokenType)
        Dim token = If(item Is Nothing, Nothing, item(name))
        If token IsNot Nothing AndAlso token.Type <> expected Then
            Throw New InvalidDataException("Поле «" & name & "» в параметрах ограждения имеет неверный тип.")
        End If
    End Sub

    Private Shared Sub RequireOptionalNumber(item As JObject, name As String)
        Dim token = If(item Is Nothing, Nothing, item(name))
        If token IsNot Nothing AndAlso token.Type <> JTokenType.Integer AndAlso token.Type <> JTokenType.Float Then
            Throw New InvalidDataException("Числовое поле «" & name & "» в параметрах ограждения имеет неверный тип.")
        End If
    End Sub

    Private Shared Sub RequireNullableNumber(item As JObject, name As String)
        Dim token = If(item Is Nothing, Nothing, item(name))
        ' Only an absent key fails here; a JSON null passes.
        If token Is Nothing OrElse
            (token.Type <> JTokenType.Null AndAlso token.Type <> JTokenType.Integer AndAlso token.Type <> JTokenType.Float) Then
            Throw New InvalidDataException("В параметрах ограждения отсутствует обязательное поле «" & name & "».")
        End If
    End Sub

    ''' <summary>
    ''' Scans entries linearly with an ordinal match. It returns Nothing when the owner is missing,
    ''' the name is absent, or the entry is not a DwgDictionary.
    ''' </summary>
    Private Shared Function FindDictionary(owner As DwgDictionary, name As String) As DwgDictionary
        If owner Is Nothing Then
            Return Nothing
        End If
        For Each entry In owner
            If String.Equals(entry.Key, name, StringComparison.Ordinal) Then
                Return TryCast(entry.Value, DwgDictionary)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing for a missing dictionary, an absent key, or a value that is not a string.
    ''' </summary>
    Private Shared Function ReadString(dictionary As DwgDictionary, key As String) As String
        If dictionary Is Nothing Then
            Return Nothing
        End If
        For Each entry In dictionary
            If String.Equals(entry.Key, key, StringComparison.Ordinal) Then
                Return TryCast(entry.Value, String)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A key that existed gets its captured value back. A key the failed save added is removed.
    ''' </summary>
    Private Shared Sub RestoreString(dictionary As DwgDictionary, key As String, existed As Boolean, value As String)
        If existed Then
            dictionary.SetString(key, value)
            Return
        End If
        If dictionary.ContainsKey(key) Then
            dictionary.Remove(key)
        End If
    End Sub

End Class
