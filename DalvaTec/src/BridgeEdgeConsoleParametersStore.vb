' Stores a structure's edge-console parameters as JSON in a named subdictionary of an axis
' entity's extension dictionary, next to a Version string "1". Saving, loading and cloning all
' pass through ValidateSerializedContract, which applies the same rules on every path. It checks
' the raw JSON field by field and then runs Validate on the deserialized object. Before writing,
' SaveToAxis confirms that any stored data still loads. It then writes under a Snapshot, which
' puts the previous keys back if a write throws.
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities

Friend NotInheritable Class BridgeEdgeConsoleParametersStore
    ''' <summary>
    ''' Key of the subdictionary that holds the "Parameters" and "Version" strings.
    ''' </summary>
    Public Const DictionaryName As String = "INFRA_BRIDGE_EDGE_CONSOLES_V1"

    ''' <summary>
    ''' Ids are compared ordinally, so "A" and "a" count as different.
    ''' </summary>
    Friend Shared Sub Validate(ByVal parameters As BridgeEdgeConsoleParameters)
        If parameters Is Nothing OrElse parameters.Version <> 1 OrElse parameters.Items Is Nothing Then Throw New InvalidDataException("Неверная версия или состав крайних консолей.")
        If parameters.Items.Count > 100 Then Throw New ArgumentException("Допускается не более 100 консолей в одном сооружении.")
        Dim ids As New HashSet(Of String)(StringComparer.Ordinal)
        For Each item In parameters.Items
            If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.Id) OrElse Not ids.Add(item.Id) Then Throw New InvalidDataException("Идентификаторы консолей должны быть непустыми и уникальными.")
            If item.SpanNumber <= 0 Then Throw New ArgumentException("Номер пролёта должен быть положительным.")
            BridgeEdgeConsoleGeometry.Validate(item)
        Next
    End Sub

    ''' <summary>
    ''' Each expected field must be present with the right JSON type before deserializing, so a
    ''' missing field cannot silently become a default value.
    ''' </summary>
    Public Shared Sub ValidateSerializedContract(ByVal payload As String)
        Try
            Dim token = FuncJson.ParseObjectKeepingStrings(payload)
            If token("Version") Is Nothing OrElse token("Version").Type <> JTokenType.Integer OrElse CInt(token("Version")) <> 1 Then Throw New InvalidDataException("Неизвестная версия крайних консолей.")
            Dim itemTokens = TryCast(token("Items"), JArray)
            If itemTokens Is Nothing Then Throw New InvalidDataException("Отсутствует список консолей.")
            For Each itemToken In itemTokens
                Dim item = TryCast(itemToken, JObject)
                If item Is Nothing Then Throw New InvalidDataException("Неверная запись консоли.")
                For Each name In {"Id", "Name", "SourceBeamAxisId", "SourceNote", "SeriesPresetId"}
                    ' AndAlso binds tighter than OrElse, so the field fails when it is missing or
                    ' is neither a string nor null.
                    If item(name) Is Nothing OrElse item(name).Type <> JTokenType.String AndAlso item(name).Type <> JTokenType.Null Then Throw New InvalidDataException("Отсутствует поле " & name)
                Next
                For Each name In {"SpanNumber", "Side", "SourceBeamRow", "ShapeMode", "LengthMode"}
                    If item(name) Is Nothing OrElse item(name).Type <> JTokenType.Integer Then Throw New InvalidDataException("Отсутствует целочисленное поле " & name)
                Next
                If item("Enabled") Is Nothing OrElse item("Enabled").Type <> JTokenType.Boolean Then Throw New InvalidDataException("Отсутствует признак включения консоли.")
                For Each name In {"WidthM", "RootDepthM", "TipDepthM", "CrossSlopeRatio", "TopOffsetM", "StartOffsetM", "EndOffsetM", "LengthM"}
                    ' Sizes may be integer or float tokens, and each must convert to a finite
                    ' double.
                    If item(name) Is Nothing OrElse item(name).Type <> JTokenType.Float AndAlso item(name).Type <> JTokenType.Integer Then Throw New InvalidDataException("Отсутствует размер " & name)
                    BridgeEdgeConsoleGeometry.Finite(CDbl(item(name)), name)
                Next
            Next
            Validate(token.ToObject(Of BridgeEdgeConsoleParameters)())
        Catch ex As InvalidDataException
            Throw
        Catch ex As Exception
            Throw New InvalidDataException("Параметры крайних консолей повреждены.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Deep copy through a JSON round trip. An object whose serialized form breaks the contract
    ''' cannot be cloned, and Nothing returns Nothing.
    ''' </summary>
    Public Shared Function Clone(ByVal value As BridgeEdgeConsoleParameters) As BridgeEdgeConsoleParameters
        If value Is Nothing Then Return Nothing
        Dim payload = JsonConvert.SerializeObject(value)
        ValidateSerializedContract(payload)
        Return JsonConvert.DeserializeObject(Of BridgeEdgeConsoleParameters)(payload)
    End Function

    Friend Shared Function Dictionary(ByVal axis As DwgEntity) As DwgDictionary
        If axis Is Nothing OrElse Not axis.HasExtensionDictionary Then Return Nothing
        Dim root = axis.GetExtensionDictionary()
        If root Is Nothing OrElse Not root.ContainsKey(DictionaryName) Then Return Nothing
        Return TryCast(root(DictionaryName), DwgDictionary)
    End Function

    ''' <summary>
    ''' Tests only that the key exists, not that its entry is a dictionary; LoadFromAxis and
    ''' Snapshot treat that mismatch as corruption.
    ''' </summary>
    Public Shared Function HasParameters(ByVal axisEntity As DwgEntity) As Boolean
        Return axisEntity IsNot Nothing AndAlso axisEntity.HasExtensionDictionary AndAlso axisEntity.GetExtensionDictionary().ContainsKey(DictionaryName)
    End Function

    Friend Shared Function Raw(ByVal axis As DwgEntity, ByVal key As String) As String
        Dim subdictionary = Dictionary(axis)
        If subdictionary IsNot Nothing Then Return subdictionary.GetString(key, Nothing)
        Return Nothing
    End Function

    ''' <summary>
    ''' An absent key returns Nothing. A non-dictionary entry, a Version other than "1", or a
    ''' payload that fails the contract all throw.
    ''' </summary>
    Public Shared Function LoadFromAxis(ByVal axisEntity As DwgEntity) As BridgeEdgeConsoleParameters
        If axisEntity Is Nothing Then Throw New ArgumentNullException(NameOf(axisEntity))
        If Not HasParameters(axisEntity) Then Return Nothing
        If Dictionary(axisEntity) Is Nothing OrElse Raw(axisEntity, "Version") <> "1" Then Throw New InvalidDataException("Неподдерживаемая версия крайних консолей.")
        Dim payload = Raw(axisEntity, "Parameters")
        ValidateSerializedContract(payload)
        Return JsonConvert.DeserializeObject(Of BridgeEdgeConsoleParameters)(payload)
    End Function

    ''' <summary>
    ''' False covers two cases: no stored parameters leaves errorMessage Nothing, while a failed
    ''' load puts the exception message there.
    ''' </summary>
    Public Shared Function TryLoadFromAxis(ByVal axisEntity As DwgEntity, ByRef parameters As BridgeEdgeConsoleParameters, ByRef errorMessage As String) As Boolean
        parameters = Nothing : errorMessage = Nothing
        Try
            parameters = LoadFromAxis(axisEntity)
            Return parameters IsNot Nothing
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    Public Shared Sub SaveToAxis(ByVal axisEntity As DwgEntity, ByVal parameters As BridgeEdgeConsoleParameters)
        Validate(parameters)
        Dim payload = JsonConvert.SerializeObject(parameters)
        ValidateSerializedContract(payload)
        ' A stored payload that no longer loads makes the save throw rather than overwrite it; the
        ' loaded value is discarded.
        If HasParameters(axisEntity) Then LoadFromAxis(axisEntity)
        Dim snapshot As New Snapshot(axisEntity)
        Try
            If Not axisEntity.HasExtensionDictionary Then axisEntity.CreateExtensionDictionary()
            Dim subdictionary = Dictionary(axisEntity)
            If subdictionary Is Nothing Then subdictionary = axisEntity.GetExtensionDictionary().AddDictionary(DictionaryName)
            ' Parameters is written before Version; if either write throws, the snapshot is
            ' restored and the exception rethrown.
            subdictionary.SetString("Parameters", payload)
            subdictionary.SetString("Version", "1")
        Catch
            snapshot.Restore(axisEntity)
            Throw
        End Try
    End Sub

    Friend Shared Sub RemoveFromAxis(ByVal axisEntity As DwgEntity)
        If HasParameters(axisEntity) Then axisEntity.GetExtensionDictionary().Remove(DictionaryName)
    End Sub

    ''' <summary>
    ''' Records whether the entry and each of its keys existed, along with their values. The flags
    ''' are needed because Raw returns Nothing for a missing key as well. Restore uses them to
    ''' decide between setting and removing.
    ''' </summary>
    Friend Class Snapshot
        Private ReadOnly existed As Boolean
        Private ReadOnly versionExists As Boolean
        Private ReadOnly payloadExists As Boolean
        Private ReadOnly version As String
        Private ReadOnly payload As String
        Friend Sub New(ByVal axis As DwgEntity)
            existed = HasParameters(axis)
            Dim subdictionary = Dictionary(axis)
            If existed AndAlso subdictionary Is Nothing Then Throw New InvalidDataException("Хранилище крайних консолей повреждено.")
            versionExists = subdictionary IsNot Nothing AndAlso subdictionary.ContainsKey("Version")
            payloadExists = subdictionary IsNot Nothing AndAlso subdictionary.ContainsKey("Parameters")
            version = Raw(axis, "Version") : payload = Raw(axis, "Parameters")
        End Sub
        ''' <summary>
        ''' Compares current storage with the recorded presence flags and both strings, using
        ''' ordinal comparison.
        ''' </summary>
        Friend Function Matches(ByVal axis As DwgEntity) As Boolean
            Dim subdictionary = Dictionary(axis)
            Return existed = HasParameters(axis) AndAlso versionExists = (subdictionary IsNot Nothing AndAlso subdictionary.ContainsKey("Version")) AndAlso payloadExists = (subdictionary IsNot Nothing AndAlso subdictionary.ContainsKey("Parameters")) AndAlso String.Equals(version, Raw(axis, "Version"), StringComparison.Ordinal) AndAlso String.Equals(payload, Raw(axis, "Parameters"), StringComparison.Ordinal)
        End Function
        Friend Sub Restore(ByVal axis As DwgEntity)
            ' If nothing was stored before, removing the whole entry restores that state.
            If Not existed Then RemoveFromAxis(axis) : Return
            If Not axis.HasExtensionDictionary Then axis.CreateExtensionDictionary()
            Dim subdictionary = Dictionary(axis)
            If subdictionary Is Nothing Then subdictionary = axis.GetExtensionDictionary().AddDictionary(DictionaryName)
            ' Each key gets its recorded value back, or is removed if it was absent, which undoes
            ' a partial write.
            If versionExists Then subdictionary.SetString("Version", version) Else If subdictionary.ContainsKey("Version") Then subdictionary.Remove("Version")
            If payloadExists Then subdictionary.SetString("Parameters", payload) Else If subdictionary.ContainsKey("Parameters") Then subdictionary.Remove("Parameters")
        End Sub
    End Class
End Class
