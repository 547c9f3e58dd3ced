' Keeps bridge transition slab settings as JSON inside a named dictionary in a DWG axis entity's
' extension dictionary. It also loads, clones and removes those settings. Every path in and out
' validates twice. BridgeTransitionSlabGeometry.ValidateStoredContract checks the object graph.
' ValidateSerializedContract checks the JSON text, so a field that is missing or mistyped fails
' before it can deserialize silently to a default. The outer BridgeTransitionSlabParameters holds
' a version and a list of panels, and each panel holds a list of cross-section profile points.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.IO
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities

#Region "  Панель переходной плиты  "

''' <summary>
''' One cross-section profile station. Offset places it across the slab, and the four values give
''' top and bottom levels at the near and far ends.
''' </summary>
Public NotInheritable Class BridgeTransitionSlabProfilePoint

    ''' <summary>
    ''' Json.NET builds points through this public parameterless constructor and then sets the
    ''' properties.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(offset As Double, topNear As Double, topFar As Double, bottomNear As Double, bottomFar As Double)
        Me.Offset = offset
        Me.TopNear = topNear
        Me.TopFar = topFar
        Me.BottomNear = bottomNear
        Me.BottomFar = bottomFar
    End Sub

    Public Property Offset As Double
    Public Property TopNear As Double
    Public Property TopFar As Double
    Public Property BottomNear As Double
    Public Property BottomFar As Double

End Class

''' <summary>
''' Settings for one slab panel. The constructor fills defaults, so a new panel already passes
''' validation: it has a unique Id, numbers in every field and two profile points.
''' </summary>
Public NotInheritable Class BridgeTransitionSlabPanelParameters

    Public Sub New()
        ' The "N" format gives 32 hex digits without hyphens, which keeps the Id non-empty and
        ' unique within the list as the validator requires.
        Me.Id = Guid.NewGuid().ToString("N")
        Me.Name = "Переходная плита"
        Me.Enabled = True
        Me.EndPosition = BridgeTransitionSlabEndPosition.Start
        Me.AnchorMode = BridgeTransitionSlabAnchorMode.AutomaticTooth
        Me.Width = 12.0R
        Me.LeftLength = 8.0R
        Me.RightLength = 8.0R
        Me.ProfileOffsetMode = BridgeTransitionSlabProfileOffsetMode.Normalized
        Me.ElevationMode = BridgeTransitionSlabElevationMode.RelativeToAnchor
        ' Two identical points at offsets 0 and 1 meet the minimum of two profile points that
        ' ValidateSerializedContract demands.
        Me.ProfilePoints = New List(Of BridgeTransitionSlabProfilePoint) From {
            New BridgeTransitionSlabProfilePoint(0.0R, 0.3R, 0.06R, 0.0R, -0.24R),
            New BridgeTransitionSlabProfilePoint(1.0R, 0.3R, 0.06R, 0.0R, -0.24R)
            }
        Me.BeddingThickness = 0.1R
        Me.SleeperDistance = 1.0R
        Me.SleeperWidth = 0.6R
        Me.SleeperHeight = 0.3R
    End Sub

    Public Property Id As String
    Public Property Name As String
    Public Property Enabled As Boolean
    Public Property EndPosition As BridgeTransitionSlabEndPosition
    Public Property AnchorMode As BridgeTransitionSlabAnchorMode
    Public Property Width As Double
    Public Property TransverseOffset As Double
    Public Property Gap As Double
    Public Property SkewDegrees As Double
    Public Property LeftLength As Double
    Public Property RightLength As Double
    Public Property ProfileOffsetMode As BridgeTransitionSlabProfileOffsetMode
    Public Property ElevationMode As BridgeTransitionSlabElevationMode

    ''' <summary>
    ''' Json.NET reuses an existing list by default and would append loaded points to the two
    ''' defaults, so a saved 2-point profile would come back with 4 points. Replace discards the
    ''' defaults instead.
    ''' </summary>
    <JsonProperty(ObjectCreationHandling:=ObjectCreationHandling.Replace)>
    Public Property ProfilePoints As List(Of BridgeTransitionSlabProfilePoint)
    Public Property ManualStationOffset As Double
    Public Property ManualNearBottomLeft As Double
    Public Property ManualNearBottomRight As Double
    Public Property BeddingEnabled As Boolean
    Public Property BeddingThickness As Double
    Public Property SleeperEnabled As Boolean
    Public Property SleeperDistance As Double
    Public Property SleeperWidth As Double
    Public Property SleeperHeight As Double

End Class

#End Region

#Region "  Хранилище параметров  "

''' <summary>
''' Root object that is serialized. The JSON Version must be the integer 1 and Panels must be an
''' array.
''' </summary>
Public NotInheritable Class BridgeTransitionSlabParameters

    Public Sub New()
        Me.Version = 1
        Me.Panels = New List(Of BridgeTransitionSlabPanelParameters)
    End Sub

    Public Property Version As Integer

    ''' <summary>
    ''' Replace stops loaded panels from being merged into the list the constructor created.
    ''' </summary>
    <JsonProperty(ObjectCreationHandling:=ObjectCreationHandling.Replace)>
    Public Property Panels As List(Of BridgeTransitionSlabPanelParameters)
End Class

''' <summary>
''' Static helpers only, since the private constructor blocks instances. All storage goes through
''' one sub-dictionary, which holds a Payload string and a Version string.
''' </summary>
Public NotInheritable Class BridgeTransitionSlabParametersStore
    ''' <summary>
    ''' The sub-dictionary is matched by ordinal, case-sensitive comparison.
    ''' </summary>
    Public Const DictionaryName As String = "INFRA_BRIDGE_TRANSITION_SLAB_V1"
    Private Const PayloadKey As String = "Payload"
    Private Const VersionKey As String = "Version"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Validates first, then writes, so invalid settings never reach the drawing. If a write fails,
    ''' storage is rolled back to its earlier state and the exception is rethrown.
    ''' </summary>
    Public Shared Sub SaveToAxis(axisEntity As DwgEntity, parameters As BridgeTransitionSlabParameters)
        If axisEntity Is Nothing Then Throw New ArgumentNullException(NameOf(axisEntity))

        ' The serialized text is checked as well, so anything this method saves can also pass
        ' LoadFromAxis.
        BridgeTransitionSlabGeometry.ValidateStoredContract(parameters)
        Dim payload = JsonConvert.SerializeObject(parameters)
        ValidateSerializedContract(payload)
        ' The extension dictionary is created only when the entity has none.
        Dim dictionary = axisEntity.GetExtensionDictionary()
        If dictionary Is Nothing Then
            axisEntity.CreateExtensionDictionary()
            dictionary = axisEntity.GetExtensionDictionary()
        End If
        If dictionary Is Nothing Then Throw New InvalidOperationException("Не удалось создать хранилище параметров переходных плит.")

        ' Remembers whether the sub-dictionary is new, so rollback can drop it entirely instead of
        ' restoring keys.
        Dim storage = FindDictionary(dictionary, DictionaryName)
        Dim created = storage Is Nothing
        If created Then storage = dictionary.AddDictionary(DictionaryName)

        ' Takes a snapshot of earlier values before writing. Payload can then be put back even if
        ' only the Version write failed.
        Dim hadVersion = storage.ContainsKey(VersionKey)
        Dim hadPayload = storage.ContainsKey(PayloadKey)
        Dim previousVersion = If(hadVersion, ReadString(storage, VersionKey), Nothing)
        Dim previousPayload = If(hadPayload, ReadString(storage, PayloadKey), Nothing)

        Try
            storage.SetString(PayloadKey, payload)
            storage.SetString(VersionKey, "1")
        Catch
            If created Then
                dictionary.Remove(DictionaryName)
            Else
                RestoreString(storage, PayloadKey, hadPayload, previousPayload)
                RestoreString(storage, VersionKey, hadVersion, previousVersion)
            End If
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when the entity has no stored settings. Any stored data that fails the
    ''' version, empty-payload or validation checks raises InvalidDataException.
    ''' </summary>
    Public Shared Function LoadFromAxis(axisEntity As DwgEntity) As BridgeTransitionSlabParameters
        If axisEntity Is Nothing Then Throw New ArgumentNullException(NameOf(axisEntity))

        Dim storage = FindDictionary(axisEntity.GetExtensionDictionary(), DictionaryName)
        If storage Is Nothing Then Return Nothing

        ' A missing or non-string Version entry reads as Nothing, which differs from "1" and is
        ' rejected.
        Dim version = ReadString(storage, VersionKey)
        If version <> "1" Then Throw New InvalidDataException("Неподдерживаемая версия параметров переходных плит: " & version)

        Dim payload = ReadString(storage, PayloadKey)
        If String.IsNullOrWhiteSpace(payload) Then Throw New InvalidDataException("Параметры переходных плит пусты.")

        ' JSON, deserialization and contract errors are all wrapped in one "damaged"
        ' InvalidDataException that keeps the cause as its inner exception.
        Try
            ValidateSerializedContract(payload)
            Dim parameters = JsonConvert.DeserializeObject(Of BridgeTransitionSlabParameters)(payload)
            BridgeTransitionSlabGeometry.ValidateStoredContract(parameters)
            Return parameters
        Catch ex As InvalidDataException
            Throw New InvalidDataException("Параметры переходных плит повреждены.", ex)
        Catch ex As Exception
            Throw New InvalidDataException("Параметры переходных плит повреждены.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Never throws. It returns False with errorMessage left as Nothing when no settings exist, and
    ''' False with the exception text when loading failed.
    ''' </summary>
    Public Shared Function TryLoadFromAxis(axisEntity As DwgEntity, ByRef parameters As BridgeTransitionSlabParameters, ByRef errorMessage As String) As Boolean
        parameters = Nothing
        errorMessage = Nothing

        Try
            parameters = LoadFromAxis(axisEntity)
            ' This is False for the no-storage case, because LoadFromAxis then returns Nothing.
            Return parameters IsNot Nothing
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks only that the storage sub-dictionary exists, not that its content is valid.
    ''' </summary>
    Public Shared Function HasParameters(axisEntity As DwgEntity) As Boolean
        Return axisEntity IsNot Nothing AndAlso FindDictionary(axisEntity.GetExtensionDictionary(), DictionaryName) IsNot Nothing
    End Function

    ''' <summary>
    ''' Returns without changes when there is no extension dictionary or storage entry.
    ''' </summary>
    Friend Shared Sub RemoveFromAxis(axisEntity As DwgEntity)
        If axisEntity Is Nothing OrElse Not axisEntity.HasExtensionDictionary Then Return
        Dim dictionary = axisEntity.GetExtensionDictionary()
        If dictionary IsNot Nothing AndAlso dictionary.ContainsKey(DictionaryName) Then dictionary.Remove(DictionaryName)
    End Sub

    ''' <summary>
    ''' Makes a deep copy by a JSON round trip under the same validation as saving, so the copy
    ''' shares no panel or point objects with the source. Nothing in gives Nothing out.
    ''' </summary>
    Public Shared Function Clone(parameters As BridgeTransitionSlabParameters) As BridgeTransitionSlabParameters
        If parameters Is Nothing Then Return Nothing

        Dim payload = JsonConvert.SerializeObject(parameters)
        ValidateSerializedContract(payload)
        Dim cloned = JsonConvert.DeserializeObject(Of BridgeTransitionSlabParameters)(payload)
        BridgeTransitionSlabGeometry.ValidateStoredContract(cloned)
        Return cloned
    End Function

    ''' <summary>
    ''' Checks the raw JSON rather than the deserialized object, because Json.NET leaves absent or
    ''' null fields at their defaults. Every panel field must be present with the right token type.
    ''' </summary>
    Public Shared Sub ValidateSerializedContract(payload As String)
        Dim root As JObject
        Try
            root = FuncJson.ParseObjectKeepingStrings(payload)
        Catch ex As Exception
            Throw New InvalidDataException("Параметры переходных плит не являются корректным JSON.", ex)
        End Try

        Dim version = root(VersionKey)
        ' Json.NET writes enum properties as integers by default, and this check also requires the
        ' root Version to be exactly integer 1.
        If version Is Nothing OrElse version.Type <> JTokenType.Integer OrElse version.Value(Of Integer)() <> 1 Then
            Throw New InvalidDataException("Отсутствует или не поддерживается версия параметров переходных плит.")
        End If

        Dim panels = TryCast(root("Panels"), JArray)
        If panels Is Nothing Then Throw New InvalidDataException("В параметрах отсутствует список переходных плит.")

        ' Ordinal comparison means "a" and "A" count as different Ids. A blank or repeated Id
        ' fails.
        Dim identifiers As New HashSet(Of String)(StringComparer.Ordinal)
        For Each entry In panels
            ' A non-object entry becomes Nothing, and the next RequireType call then reports "Id"
            ' as missing.
            Dim panel = TryCast(entry, JObject)
            RequireType(panel, "Id", JTokenType.String)
            RequireType(panel, "Name", JTokenType.String)

            Dim id = panel("Id").Value(Of String)()
            If String.IsNullOrWhiteSpace(id) OrElse Not identifiers.Add(id) Then
                Throw New InvalidDataException("Переходные плиты должны иметь непустые уникальные идентификаторы.")
            End If

            RequireType(panel, "Enabled", JTokenType.Boolean)
            RequireType(panel, "EndPosition", JTokenType.Integer)
            RequireType(panel, "AnchorMode", JTokenType.Integer)
            RequireNumber(panel, "Width")
            RequireNumber(panel, "TransverseOffset")
            RequireNumber(panel, "Gap")
            RequireNumber(panel, "SkewDegrees")
            RequireNumber(panel, "LeftLength")
            RequireNumber(panel, "RightLength")
            RequireType(panel, "ProfileOffsetMode", JTokenType.Integer)
            RequireType(panel, "ElevationMode", JTokenType.Integer)
            RequireNumber(panel, "ManualStationOffset")
            RequireNumber(panel, "ManualNearBottomLeft")
            RequireNumber(panel, "ManualNearBottomRight")
            RequireType(panel, "BeddingEnabled", JTokenType.Boolean)
            RequireNumber(panel, "BeddingThickness")
            RequireType(panel, "SleeperEnabled", JTokenType.Boolean)
            RequireNumber(panel, "SleeperDistance")
            RequireNumber(panel, "SleeperWidth")
            RequireNumber(panel, "SleeperHeight")

            ' Each panel needs an array of at least two profile points. Every point must be an
            ' object with all five numeric fields.
            Dim profilePoints = TryCast(panel("ProfilePoints"), JArray)
            If profilePoints Is Nothing OrElse profilePoints.Count < 2 Then
                Throw New InvalidDataException("Поперечный профиль переходной плиты отсутствует или неполон.")
            End If

            For Each profileEntry In profilePoints
                Dim profilePoint = TryCast(profileEntry, JObject)
                If profilePoint Is Nothing Then Throw New InvalidDataException("Точка поперечного профиля имеет неверный формат.")
                For Each propertyName In {"Offset", "TopNear", "TopFar", "BottomNear", "BottomFar"}
                    RequireNumber(profilePoint, propertyName)
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' A null item is treated as missing the field, so callers may pass the result of TryCast
    ''' directly.
    ''' </summary>
    Private Shared Sub RequireType(item As JObject, name As String, expected As JTokenType)
        Dim value = If(item Is Nothing, Nothing, item(name))
        If value Is Nothing OrElse value.Type <> expected Then
            Throw New InvalidDataException("В параметрах переходной плиты отсутствует обязательное поле «" & name & "».")
        End If
    End Sub

    ''' <summary>
    ''' Accepts Integer as well as Float tokens, so a value written as 8 passes just like 8.0.
    ''' </summary>
    Private Shared Sub RequireNumber(item As JObject, name As String)
        Dim value = If(item Is Nothing, Nothing, item(name))
        If value Is Nothing OrElse (value.Type <> JTokenType.Integer AndAlso value.Type <> JTokenType.Float) Then
            Throw New InvalidDataException("В параметрах переходной плиты отсутствует обязательное числовое поле «" & name & "».")
        End If
    End Sub

    ''' <summary>
    ''' Scans the entries by ordinal key. It returns Nothing when the owner is missing, the name is
    ''' absent, or the entry is not a dictionary.
    ''' </summary>
    Private Shared Function FindDictionary(owner As DwgDictionary, name As String) As DwgDictionary
        If owner Is Nothing Then Return Nothing
        For Each entry As KeyValuePair(Of String, Object) In owner
            If String.Equals(entry.Key, name, StringComparison.Ordinal) Then Return TryCast(entry.Value, DwgDictionary)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing for an absent key or for a value that is not a string.
    ''' </summary>
    Private Shared Function ReadString(dictionary As DwgDictionary, key As String) As String
        If dictionary Is Nothing Then Return Nothing
        For Each entry As KeyValuePair(Of String, Object) In dictionary
            If String.Equals(entry.Key, key, StringComparison.Ordinal) Then Return TryCast(entry.Value, String)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Undoes one key for SaveToAxis's rollback. It writes back the old value if the key existed,
    ''' or removes the key if the failed save added it.
    ''' </summary>
    Private Shared Sub RestoreString(dictionary As DwgDictionary, key As String, existed As Boolean, value As String)
        If existed Then
            dictionary.SetString(key, value)
        ElseIf dictionary.ContainsKey(key) Then
            dictionary.Remove(key)
        End If
    End Sub

End Class

#End Region
