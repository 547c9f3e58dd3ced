''' <summary>
''' Stores cone parameters for the first or last bridge support as JSON strings in named
''' sub-dictionaries of an axis entity's extension dictionary. BridgeConeParameters is the
''' serialized shape. Save validates the value and refuses structure line uids that the opposite
''' support already stores. It then writes the payload and version, and undoes a partial write on
''' failure. Load reverses this and rejects unknown versions, incomplete JSON or a mismatched
''' support. Validate guards both directions, and Clone copies through the same JSON round trip.
''' </summary>
Public NotInheritable Class BridgeConeParameters
    Public Property Version As Integer = 1
    Public Property SupportClass As StructureElement.classStructure
    Public Property Cone As New ConesPillar
    Public Property ArcSegmentCount As Integer = 5
    Public Property UseAlignmentSurface As Boolean
    Public Property ProjectSurfaceReference As String = String.Empty
    Public Property StructureLineUids As New List(Of Integer)
End Class

Friend NotInheritable Class BridgeConeParametersStore
    ''' <summary>
    ''' These two names are the only sub-dictionary keys the store reads or writes;
    ''' GetDictionaryName maps a support class onto one of them.
    ''' </summary>
    Friend Const FirstDictionaryName As String = "INFRA_BRIDGE_CONE_FIRST_V1"
    Friend Const LastDictionaryName As String = "INFRA_BRIDGE_CONE_LAST_V1"

    Private Const PayloadKey As String = "Parameters"
    Private Const VersionKey As String = "Version"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Only checks that a sub-dictionary with either name exists; the contents are not parsed, so a
    ''' corrupt entry still counts.
    ''' </summary>
    Friend Shared Function HasAny(axisEntity As Topomatic.Dwg.Entities.DwgEntity) As Boolean
        If axisEntity Is Nothing OrElse Not axisEntity.HasExtensionDictionary Then Return False

        Dim dictionary = axisEntity.GetExtensionDictionary()
        Return FindDictionary(dictionary, FirstDictionaryName) IsNot Nothing OrElse
               FindDictionary(dictionary, LastDictionaryName) IsNot Nothing
    End Function

    ''' <summary>
    ''' Turns Load's exceptions into False plus a message. A False return with errorMessage left as
    ''' Nothing means nothing is stored for that support class.
    ''' </summary>
    Friend Shared Function TryLoad(axisEntity As Topomatic.Dwg.Entities.DwgEntity,
                                   supportClass As StructureElement.classStructure,
                                   ByRef value As BridgeConeParameters,
                                   ByRef errorMessage As String) As Boolean
        value = Nothing
        errorMessage = Nothing
        Try
            value = Load(axisEntity, supportClass)
            Return value IsNot Nothing
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    Friend Shared Sub Save(axisEntity As Topomatic.Dwg.Entities.DwgEntity,
                           value As BridgeConeParameters)
        If axisEntity Is Nothing Then Throw New ArgumentNullException(NameOf(axisEntity))
        Validate(value)

        ' Picks the opposite end support: ConeFirstPillars is checked against ConeLastPillars
        ' data, and anything else against ConeFirstPillars, because Validate has already limited
        ' the class to those two. If the opposite data is corrupt, Load throws here and blocks the
        ' save.
        Dim expectedClass = If(value.SupportClass = StructureElement.classStructure.ConeFirstPillars,
            StructureElement.classStructure.ConeLastPillars,
            StructureElement.classStructure.ConeFirstPillars)
        Dim existing = Load(axisEntity, expectedClass)
        ' Example: the last support stores uids {3, 7} and the value for the first support lists
        ' {7, 9}; uid 7 overlaps, so the save is refused before anything is written.
        If existing IsNot Nothing AndAlso
           existing.StructureLineUids.Any(Function(uid) value.StructureLineUids.Contains(uid)) Then
            Throw New IO.InvalidDataException(
                "Одна структурная линия назначена конусам обеих крайних опор.")
        End If
        Dim json = Newtonsoft.Json.JsonConvert.SerializeObject(value)
        ' Round-trips the JSON and validates the result, so the text written is known to pass
        ' Validate when Load reads it back.
        Validate(Newtonsoft.Json.JsonConvert.DeserializeObject(Of BridgeConeParameters)(json))

        Dim dictionary As Topomatic.Dwg.DwgDictionary = Nothing
        If axisEntity.HasExtensionDictionary Then
            dictionary = axisEntity.GetExtensionDictionary()
        End If
        ' Covers both an entity without an extension dictionary and one that reports having one
        ' but returns Nothing.
        If dictionary Is Nothing Then
            axisEntity.CreateExtensionDictionary()
            dictionary = axisEntity.GetExtensionDictionary()
        End If
        If dictionary Is Nothing Then
            Throw New InvalidOperationException("Не удалось создать хранилище параметров конусов.")
        End If

        Dim dictionaryName = GetDictionaryName(value.SupportClass)
        Dim supportDictionary = FindDictionary(dictionary, dictionaryName)
        Dim createdDictionary = supportDictionary Is Nothing
        If createdDictionary Then supportDictionary = dictionary.AddDictionary(dictionaryName)

        ' Snapshots the keys and their values before writing, so the catch block can undo a write
        ' that only partly succeeded.
        Dim versionExisted = supportDictionary.ContainsKey(VersionKey)
        Dim payloadExisted = supportDictionary.ContainsKey(PayloadKey)
        Dim oldVersion = If(versionExisted, ReadString(supportDictionary, VersionKey), Nothing)
        Dim oldPayload = If(payloadExisted, ReadString(supportDictionary, PayloadKey), Nothing)
        Try
            supportDictionary.SetString(PayloadKey, json)
            supportDictionary.SetString(VersionKey, "1")
        Catch
            ' A sub-dictionary created by this call is removed entirely. In a pre-existing one,
            ' each key gets its old value back or is removed if it was absent.
            If createdDictionary Then
                dictionary.Remove(dictionaryName)
            Else
                RestoreString(supportDictionary, VersionKey, versionExisted, oldVersion)
                RestoreString(supportDictionary, PayloadKey, payloadExisted, oldPayload)
            End If
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Deep copy through JSON. Validate throws on invalid data, so a non-Nothing result always
    ''' passes validation; Nothing in gives Nothing out.
    ''' </summary>
    Friend Shared Function Clone(value As BridgeConeParameters) As BridgeConeParameters
        If value Is Nothing Then Return Nothing

        Dim json = Newtonsoft.Json.JsonConvert.SerializeObject(value)
        Dim result = Newtonsoft.Json.JsonConvert.DeserializeObject(Of BridgeConeParameters)(json)
        Validate(result)

        Return result
    End Function

    ''' <summary>
    ''' Removes the stored cone parameters of both supports at once; a missing sub-dictionary is
    ''' ignored.
    ''' </summary>
    Friend Shared Sub RemoveAll(axisEntity As Topomatic.Dwg.Entities.DwgEntity)
        If axisEntity Is Nothing OrElse Not axisEntity.HasExtensionDictionary Then Return

        Dim dictionary = axisEntity.GetExtensionDictionary()
        If dictionary Is Nothing Then Return

        If dictionary.ContainsKey(FirstDictionaryName) Then dictionary.Remove(FirstDictionaryName)
        If dictionary.ContainsKey(LastDictionaryName) Then dictionary.Remove(LastDictionaryName)
    End Sub

    Private Shared Function Load(axisEntity As Topomatic.Dwg.Entities.DwgEntity,
                                 supportClass As StructureElement.classStructure) As BridgeConeParameters
        If axisEntity Is Nothing OrElse Not axisEntity.HasExtensionDictionary Then Return Nothing

        Dim dictionary = FindDictionary(axisEntity.GetExtensionDictionary(),
                                        GetDictionaryName(supportClass))
        If dictionary Is Nothing Then Return Nothing

        ' A missing Version key reads as Nothing, which is not "1", so it is rejected as an
        ' unsupported version.
        Dim version = ReadString(dictionary, VersionKey)
        If version <> "1" Then
            Throw New IO.InvalidDataException("Неподдерживаемая версия параметров конусов: " & version)
        End If
        Dim json = ReadString(dictionary, PayloadKey)
        If String.IsNullOrWhiteSpace(json) Then
            Throw New IO.InvalidDataException("Параметры конусов пусты.")
        End If

        Try
            ' Deserialization alone would silently fill missing members with class defaults
            ' (Version 1, a new ConesPillar, an empty uid list). This check requires the raw JSON
            ' to name Version, Cone and StructureLineUids explicitly.
            Dim root = Newtonsoft.Json.Linq.JObject.Parse(json)
            If root(VersionKey) Is Nothing OrElse
               root("Cone") Is Nothing OrElse
               root("StructureLineUids") Is Nothing Then
                Throw New IO.InvalidDataException("Параметры конусов имеют неполную структуру.")
            End If

            Dim result = Newtonsoft.Json.JsonConvert.
                DeserializeObject(Of BridgeConeParameters)(json)
            Validate(result)
            ' Rejects a payload whose own SupportClass does not match the named sub-dictionary it
            ' was read from.
            If result.SupportClass <> supportClass Then
                Throw New IO.InvalidDataException("Параметры конусов сохранены для другой опоры.")
            End If

            Return result
        Catch ex As IO.InvalidDataException
            Throw
        Catch ex As Exception
            Throw New IO.InvalidDataException("Параметры конусов повреждены.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Throws InvalidDataException, or ArgumentOutOfRangeException through GetDictionaryName. As a
    ''' side effect it replaces a Nothing ProjectSurfaceReference with an empty string, changing its
    ''' argument.
    ''' </summary>
    Private Shared Sub Validate(value As BridgeConeParameters)
        If value Is Nothing Then
            Throw New IO.InvalidDataException("Параметры конусов отсутствуют.")
        End If
        If value.Version <> 1 Then
            Throw New IO.InvalidDataException("Неподдерживаемая версия параметров конусов.")
        End If
        ' Called only for its exception: any SupportClass other than the first or last cone is
        ' rejected.
        GetDictionaryName(value.SupportClass)
        If value.Cone Is Nothing Then
            Throw New IO.InvalidDataException("Геометрические параметры конусов отсутствуют.")
        End If
        If value.Cone.NumberPillar <= 0 Then
            Throw New IO.InvalidDataException("Номер опоры для конусов не задан.")
        End If
        ' Reflects over every public Double instance property of the cone, so a newly added
        ' geometry field is also checked for NaN and infinity without editing this method.
        For Each prop In value.Cone.GetType().GetProperties(
            Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
            If prop.PropertyType Is GetType(Double) AndAlso prop.CanRead Then
                Dim numberValue = CDbl(prop.GetValue(value.Cone, Nothing))
                If Double.IsNaN(numberValue) OrElse Double.IsInfinity(numberValue) Then
                    Throw New IO.InvalidDataException(
                        "Числовые параметры конусов содержат недопустимое значение.")
                End If
            End If
        Next
        ' Allowed range is 1 to 10000 inclusive.
        If value.ArcSegmentCount < 1 OrElse value.ArcSegmentCount > 10000 Then
            Throw New IO.InvalidDataException("Число сегментов дуги конуса недопустимо.")
        End If
        If value.StructureLineUids Is Nothing Then
            Throw New IO.InvalidDataException("Список линий конусов отсутствует.")
        End If
        ' Every uid must be positive and unique. For example, {4, 4} fails the count check (1
        ' distinct against 2 items), and {0} fails the sign check.
        If value.StructureLineUids.Any(Function(uid) uid <= 0) OrElse
           value.StructureLineUids.Distinct().Count() <> value.StructureLineUids.Count Then
            Throw New IO.InvalidDataException("Список линий конусов поврежден.")
        End If
        If value.ProjectSurfaceReference Is Nothing Then
            value.ProjectSurfaceReference = String.Empty
        End If
    End Sub

    Private Shared Function GetDictionaryName(supportClass As StructureElement.classStructure) As String
        Select Case supportClass
            Case StructureElement.classStructure.ConeFirstPillars
                Return FirstDictionaryName
            Case StructureElement.classStructure.ConeLastPillars
                Return LastDictionaryName
            Case Else
                Throw New ArgumentOutOfRangeException(
                    NameOf(supportClass),
                    "Параметры можно сохранить только для конусов первой или последней опоры.")
        End Select
    End Function

    Private Shared Function FindDictionary(owner As Topomatic.Dwg.DwgDictionary,
                                           name As String) As Topomatic.Dwg.DwgDictionary
        If owner Is Nothing Then Return Nothing

        ' Ordinal, case-sensitive linear scan. A matching entry whose value is not a dictionary
        ' yields Nothing.
        For Each item In owner
            If String.Equals(item.Key, name, StringComparison.Ordinal) Then
                Return TryCast(item.Value, Topomatic.Dwg.DwgDictionary)
            End If
        Next
        Return Nothing
    End Function

    Private Shared Function ReadString(dictionary As Topomatic.Dwg.DwgDictionary,
                                       key As String) As String
        If dictionary Is Nothing Then Return Nothing

        ' Yields Nothing when the key is absent or its value is not a string.
        For Each item In dictionary
            If String.Equals(item.Key, key, StringComparison.Ordinal) Then
                Return TryCast(item.Value, String)
            End If
        Next
        Return Nothing
    End Function

    Private Shared Sub RestoreString(dictionary As Topomatic.Dwg.DwgDictionary,
                                     key As String,
                                     existed As Boolean,
                                     value As String)
        ' Writes the previous value back if the key existed before; otherwise deletes any key the
        ' failed write added.
        If existed Then
            dictionary.SetString(key, value)
        ElseIf dictionary.ContainsKey(key) Then
            dictionary.Remove(key)
        End If
    End Sub
End Class
