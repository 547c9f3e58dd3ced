' Converts a legacy deck description into a layered superstructure model, and stores that model as
' a JSON string in a named sub-dictionary of a bridge axis entity's extension dictionary. Saving,
' loading and cloning all pass the JSON through ValidateSerializedContract. It checks the raw JSON
' shape first: an integer version, three arrays, and a non-blank Id on every item and layer. It
' then deserializes the JSON and checks the object graph: unique ids, finite numbers, valid
' ranges, and links from slabs and zones to existing regions and slabs. A failed save puts the
' stored keys back as they were and rethrows, and loading wraps deserialization errors in
' InvalidDataException.
Option Strict On
Option Explicit On

Imports System.IO

''' <summary>
''' Корневая сериализуемая модель типовой конструкции мостового полотна.
''' </summary>
Public Class BridgeSuperstructureParameters
    ''' <summary>
    ''' The constructor sets this to 1, and the contract check rejects any JSON whose Version token
    ''' is not the integer 1.
    ''' </summary>
    Public Property Version As Integer
    ''' <summary>
    ''' Slabs and zones refer to regions by Id, so each region Id must be unique under ordinal
    ''' comparison.
    ''' </summary>
    Public Property Regions As List(Of BridgeDeckRegionParameters)
    Public Property ZoneLayers As List(Of BridgeDeckZoneParameters)
    Public Property Slabs As List(Of BridgeMonolithicSlabParameters)

    ''' <summary>
    ''' The lists start empty, not Nothing, because ValidateObjectGraph rejects a model with any
    ''' null list.
    ''' </summary>
    Public Sub New()
        Version = 1
        Regions = New List(Of BridgeDeckRegionParameters)()
        ZoneLayers = New List(Of BridgeDeckZoneParameters)()
        Slabs = New List(Of BridgeMonolithicSlabParameters)()
    End Sub

    ''' <summary>
    ''' Each enabled element that is not a curb and has at least one layer becomes one region plus
    ''' one beam-supported zone, and both reuse the element's Id. For example, a deck with an
    ''' enabled roadway that has two layers, a curb and a disabled sidewalk yields one region and
    ''' one zone, both with the roadway's Id. The result is not validated here, and it may contain
    ''' no regions if no element qualifies.
    ''' </summary>
    Public Shared Function CreateFromLegacy(deck As BridgeDeckParameters) As BridgeSuperstructureParameters
        If deck Is Nothing Then Throw New ArgumentNullException(NameOf(deck))
        ' The legacy deck is checked before any region is built.
        BridgeDeckGeometry.Validate(deck)

        Dim result As New BridgeSuperstructureParameters()
        For Each element In deck.Elements
            ' Curbs, disabled elements and elements with a null or empty layer list get neither a
            ' region nor a zone.
            If Not element.Enabled OrElse element.Kind = BridgeDeckElementKind.Curb OrElse
               element.Layers Is Nothing OrElse element.Layers.Count = 0 Then Continue For
            ' Naming the same element as both the inner and the outer boundary, with zero trims,
            ' makes the region cover exactly that element.
            result.Regions.Add(New BridgeDeckRegionParameters() With {
                .Id = element.Id,
                .Name = element.Name,
                .Side = element.Side,
                .InnerElementId = element.Id,
                .OuterElementId = element.Id,
                .TrimFromInner = 0.0,
                .TrimFromOuter = 0.0
            })
            ' BeamTop support with an empty SlabId meets the graph rule that a beam-supported zone
            ' must not reference a slab. The zone spans the deck's whole station range, and its
            ' layers are rebuilt as new BridgeDeckLayer objects, so the new model does not share
            ' layer instances with the legacy deck.
            result.ZoneLayers.Add(New BridgeDeckZoneParameters() With {
                .Id = element.Id,
                .Name = element.Name,
                .RegionId = element.Id,
                .Support = BridgeDeckLayerSupport.BeamTop,
                .SlabId = String.Empty,
                .StartStation = deck.StartStation,
                .EndStation = deck.EndStation,
                .Layers = element.Layers.Select(Function(layer) New BridgeDeckLayer(
                    layer.Id, layer.Name, layer.Thickness, layer.IsLeveling)).ToList()
            })
        Next

        Return result
    End Function
End Class

''' <summary>
''' Хранилище JSON-параметров конструкции мостового полотна на оси моста.
''' </summary>
Public NotInheritable Class BridgeSuperstructureParametersStore
    ''' <summary>
    ''' This is the name of the sub-dictionary inside the axis extension dictionary; data saved
    ''' under any other name is not found by LoadFromAxis.
    ''' </summary>
    Public Const DictionaryName As String = "INFRA_BRIDGE_SUPERSTRUCTURE_V1"
    Private Const PayloadKey As String = "Payload"
    Private Const VersionKey As String = "Version"

    ''' <summary>
    ''' The private constructor means the class is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The payload is fully validated before the drawing is touched. The previous Payload and
    ''' Version values are then recorded so that a failed write can be undone.
    ''' </summary>
    Public Shared Sub SaveToAxis(axisEntity As Topomatic.Dwg.Entities.DwgEntity, parameters As BridgeSuperstructureParameters)
        If axisEntity Is Nothing Then Throw New ArgumentNullException(NameOf(axisEntity))
        If parameters Is Nothing Then Throw New ArgumentNullException(NameOf(parameters))

        Dim payload = Newtonsoft.Json.JsonConvert.SerializeObject(parameters)
        ' An invalid model throws here, so it never reaches the drawing.
        ValidateSerializedContract(payload)

        Dim extensionDictionary = axisEntity.GetExtensionDictionary()
        ' The extension dictionary is created on demand; the second null check covers creation not
        ' producing one.
        If extensionDictionary Is Nothing Then
            axisEntity.CreateExtensionDictionary()
            extensionDictionary = axisEntity.GetExtensionDictionary()
        End If
        If extensionDictionary Is Nothing Then
            Throw New InvalidOperationException("Не удалось создать хранилище параметров конструкции мостового полотна.")
        End If

        ' If the named entry is missing, or exists but is not a dictionary, FindDictionary returns
        ' Nothing and a new sub-dictionary is added.
        Dim storeDictionary = FindDictionary(extensionDictionary, DictionaryName)
        Dim createdStoreDictionary = storeDictionary Is Nothing
        If createdStoreDictionary Then storeDictionary = extensionDictionary.AddDictionary(DictionaryName)
        Dim hasVersion = storeDictionary.ContainsKey(VersionKey)
        Dim hasPayload = storeDictionary.ContainsKey(PayloadKey)
        ' The prior values are read only when their keys exist, so RestoreString can tell "was
        ' absent" apart from "held a value".
        Dim previousVersion = If(hasVersion, ReadString(storeDictionary, VersionKey), Nothing)
        Dim previousPayload = If(hasPayload, ReadString(storeDictionary, PayloadKey), Nothing)

        Try
            ' Payload is written before Version; if either write fails, the handler below rolls
            ' back both.
            storeDictionary.SetString(PayloadKey, payload)
            storeDictionary.SetString(VersionKey, "1")
        Catch
            ' A sub-dictionary created by this call is removed entirely; an existing one has each
            ' key restored or removed, according to its earlier presence.
            If createdStoreDictionary Then
                extensionDictionary.Remove(DictionaryName)
            Else
                RestoreString(storeDictionary, PayloadKey, hasPayload, previousPayload)
                RestoreString(storeDictionary, VersionKey, hasVersion, previousVersion)
            End If
            ' The original exception is rethrown after the rollback.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when the axis has no store sub-dictionary, and throws InvalidDataException
    ''' for stored data that cannot be used.
    ''' </summary>
    Public Shared Function LoadFromAxis(axisEntity As Topomatic.Dwg.Entities.DwgEntity) As BridgeSuperstructureParameters
        If axisEntity Is Nothing Then Throw New ArgumentNullException(NameOf(axisEntity))

        Dim storeDictionary = FindDictionary(axisEntity.GetExtensionDictionary(), DictionaryName)
        If storeDictionary Is Nothing Then Return Nothing

        Dim version = ReadString(storeDictionary, VersionKey)
        ' A missing or non-string Version reads as Nothing, which compares as unequal to "1", so
        ' it is rejected here.
        If version <> "1" Then
            Throw New InvalidDataException("Неподдерживаемая версия параметров конструкции мостового полотна: " & version)
        End If

        Dim payload = ReadString(storeDictionary, PayloadKey)
        If String.IsNullOrWhiteSpace(payload) Then
            Throw New InvalidDataException("Параметры конструкции мостового полотна пусты.")
        End If

        ' Errors already raised as InvalidDataException pass through unchanged; any other failure
        ' during validation or deserialization is wrapped in InvalidDataException.
        Try
            ValidateSerializedContract(payload)
            Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of BridgeSuperstructureParameters)(payload)
        Catch ex As InvalidDataException
            Throw
        Catch ex As Exception
            Throw New InvalidDataException("Параметры конструкции мостового полотна повреждены.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns False in two cases. If nothing is stored, parameters and errorMessage both stay
    ''' Nothing; if loading fails, errorMessage holds the exception text. Callers check errorMessage
    ''' to tell these cases apart.
    ''' </summary>
    Public Shared Function TryLoadFromAxis(axisEntity As Topomatic.Dwg.Entities.DwgEntity,
                                           ByRef parameters As BridgeSuperstructureParameters,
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
    ''' Does nothing for a null entity, an entity without an extension dictionary, or a dictionary
    ''' without the store entry.
    ''' </summary>
    Friend Shared Sub RemoveFromAxis(axisEntity As Topomatic.Dwg.Entities.DwgEntity)
        If axisEntity Is Nothing OrElse Not axisEntity.HasExtensionDictionary Then Return
        Dim extensionDictionary = axisEntity.GetExtensionDictionary()
        If extensionDictionary IsNot Nothing AndAlso extensionDictionary.ContainsKey(DictionaryName) Then
            extensionDictionary.Remove(DictionaryName)
        End If
    End Sub

    ''' <summary>
    ''' Makes a deep copy through a JSON round-trip. Because the JSON is validated first, an invalid
    ''' model throws instead of being copied.
    ''' </summary>
    Public Shared Function Clone(parameters As BridgeSuperstructureParameters) As BridgeSuperstructureParameters
        If parameters Is Nothing Then Return Nothing
        Dim serializedParameters = Newtonsoft.Json.JsonConvert.SerializeObject(parameters)
        ValidateSerializedContract(serializedParameters)
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of BridgeSuperstructureParameters)(serializedParameters)
    End Function

    ''' <summary>
    ''' Runs in two stages. Structural checks on the parsed JObject come first, then semantic checks
    ''' on the deserialized object graph. Ids are checked on the raw JSON because
    ''' BridgeMonolithicSlabParameters gives itself a new Guid Id in its constructor; a slab with no
    ''' Id in the JSON would otherwise gain one silently when deserialized.
    ''' </summary>
    Public Shared Sub ValidateSerializedContract(payload As String)
        Dim json As Newtonsoft.Json.Linq.JObject
        Try
            json = Newtonsoft.Json.Linq.JObject.Parse(payload)
        Catch ex As Exception
            Throw New InvalidDataException("Параметры конструкции мостового полотна не являются корректным JSON.", ex)
        End Try

        Dim versionToken = json(VersionKey)
        ' Requiring the Integer token type rejects a string "1" or a float 1.0 even though both
        ' would convert to 1.
        If versionToken Is Nothing OrElse versionToken.Type <> Newtonsoft.Json.Linq.JTokenType.Integer OrElse
           versionToken.ToObject(Of Integer)() <> 1 Then
            Throw New InvalidDataException("Отсутствует или не поддерживается версия параметров конструкции мостового полотна.")
        End If

        Dim regions = RequireArray(json, "Regions")
        Dim zones = RequireArray(json, "ZoneLayers")
        Dim slabs = RequireArray(json, "Slabs")
        ValidateIds(regions, "область мостового полотна")
        ValidateIds(slabs, "монолитная плита")
        ValidateIds(zones, "зона слоев")
        ' The cast to JObject cannot fail here, because ValidateIds has already rejected any zone
        ' that is not an object.
        For Each zone As Newtonsoft.Json.Linq.JObject In zones
            Dim layers = TryCast(zone("Layers"), Newtonsoft.Json.Linq.JArray)
            If layers Is Nothing Then
                Throw New InvalidDataException("Зона слоев не содержит список слоев.")
            End If
            ValidateIds(layers, "слой мостового полотна")
        Next

        Try
            ' Deserialization errors become InvalidDataException, so callers handle a single
            ' exception type.
            ValidateObjectGraph(Newtonsoft.Json.JsonConvert.DeserializeObject(Of BridgeSuperstructureParameters)(payload))
        Catch ex As InvalidDataException
            Throw
        Catch ex As Exception
            Throw New InvalidDataException("Параметры конструкции мостового полотна повреждены.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Regions are checked first, then slabs, then zones, because slabs refer to region ids, and
    ''' zones refer to both region and slab ids that earlier loops have collected.
    ''' </summary>
    Private Shared Sub ValidateObjectGraph(parameters As BridgeSuperstructureParameters)
        If parameters Is Nothing OrElse parameters.Version <> 1 OrElse
           parameters.Regions Is Nothing OrElse parameters.ZoneLayers Is Nothing OrElse
           parameters.Slabs Is Nothing Then
            Throw New InvalidDataException("Структура параметров конструкции мостового полотна неполна.")
        End If

        Dim regionIds As New HashSet(Of String)(StringComparer.Ordinal)
        For Each region In parameters.Regions
            ' HashSet.Add returns False for an Id already seen, so one check covers both a null
            ' entry and a duplicate.
            If region Is Nothing OrElse Not regionIds.Add(region.Id) Then
                Throw New InvalidDataException("Идентификаторы областей должны быть уникальными.")
            End If
            RequireFinite(region.TrimFromInner)
            RequireFinite(region.TrimFromOuter)
            ' TrimFromInner must be non-negative, both element references must be non-blank, and
            ' Side must be a defined BridgeDeckSide value.
            If region.TrimFromInner < 0.0 OrElse
               String.IsNullOrWhiteSpace(region.InnerElementId) OrElse
               String.IsNullOrWhiteSpace(region.OuterElementId) OrElse
               Not [Enum].IsDefined(GetType(BridgeDeckSide), region.Side) Then
                Throw New InvalidDataException("Параметры области мостового полотна некорректны.")
            End If
        Next

        Dim slabIds As New HashSet(Of String)(StringComparer.Ordinal)
        For Each slab In parameters.Slabs
            If slab Is Nothing OrElse Not slabIds.Add(slab.Id) Then
                Throw New InvalidDataException("Идентификаторы плит должны быть уникальными.")
            End If
            If slab.SkewClipContour Is Nothing Then
                Throw New InvalidDataException("Список контура плиты отсутствует.")
            End If
            RequireFinite(slab.StartStation)
            RequireFinite(slab.EndStation)
            RequireFinite(slab.Thickness)
            RequireFinite(slab.TopOffsetFromFinishedDeck)
            ' A slab must belong to a known region, cover a non-empty station range, have positive
            ' thickness and have a non-negative top offset. For example, StartStation 10 with
            ' EndStation 10 is rejected, while thickness 0.18 with offset 0 passes.
            If Not regionIds.Contains(slab.RegionId) OrElse
               slab.EndStation <= slab.StartStation OrElse
               slab.Thickness <= 0.0 OrElse slab.TopOffsetFromFinishedDeck < 0.0 Then
                Throw New InvalidDataException("Параметры монолитной плиты некорректны.")
            End If
            For Each point In slab.SkewClipContour
                If point Is Nothing Then Throw New InvalidDataException("Контур плиты содержит пустую точку.")
                RequireFinite(point.X)
                RequireFinite(point.Y)
            Next
            ' An empty contour is allowed and skips the geometric contour check; a non-empty one
            ' must first have only finite, non-null points.
            If slab.SkewClipContour.Count > 0 Then
                BridgeDeckContourGeometry.Validate(slab.SkewClipContour)
            End If
        Next

        Dim zoneIds As New HashSet(Of String)(StringComparer.Ordinal)
        For Each zone In parameters.ZoneLayers
            If zone Is Nothing OrElse Not zoneIds.Add(zone.Id) Then
                Throw New InvalidDataException("Идентификаторы зон должны быть уникальными.")
            End If
            If zone.Layers Is Nothing Then
                Throw New InvalidDataException("Список слоев зоны отсутствует.")
            End If
            ' Support must be a defined BridgeDeckLayerSupport value, and RegionId must name a
            ' region collected above.
            If Not regionIds.Contains(zone.RegionId) OrElse
               Not [Enum].IsDefined(GetType(BridgeDeckLayerSupport), zone.Support) Then
                Throw New InvalidDataException("Параметры зоны слоев некорректны.")
            End If
            ' A station left unset is skipped. The end-after-start rule applies only when both
            ' stations are set.
            If zone.StartStation.HasValue Then RequireFinite(zone.StartStation.Value)
            If zone.EndStation.HasValue Then RequireFinite(zone.EndStation.Value)
            RequireFinite(zone.LevelingStartOffset)
            RequireFinite(zone.LevelingEndOffset)
            If zone.StartStation.HasValue AndAlso zone.EndStation.HasValue AndAlso
               zone.EndStation.Value <= zone.StartStation.Value Then
                Throw New InvalidDataException("Диапазон зоны слоев некорректен.")
            End If
            ' A SlabTop zone must name an existing slab, and any other support type must leave
            ' SlabId blank.
            If zone.Support = BridgeDeckLayerSupport.SlabTop Then
                If String.IsNullOrWhiteSpace(zone.SlabId) OrElse Not slabIds.Contains(zone.SlabId) Then
                    Throw New InvalidDataException("Зона слоев ссылается на неизвестную монолитную плиту.")
                End If
            ElseIf Not String.IsNullOrWhiteSpace(zone.SlabId) Then
                Throw New InvalidDataException("Зона по балкам не должна ссылаться на монолитную плиту.")
            End If
            Dim layerIds As New HashSet(Of String)(StringComparer.Ordinal)
            Dim levelingCount = 0
            ' Fixed layers need a positive thickness, while the leveling layer may have zero
            ' thickness but must come last. For example, layers [fixed 0.05, leveling 0] pass,
            ' while [leveling 0, fixed 0.05] fail at index 0 because 0 is not Count-1.
            For index = 0 To zone.Layers.Count - 1
                Dim layer = zone.Layers(index)
                If layer Is Nothing OrElse Not layerIds.Add(layer.Id) Then
                    Throw New InvalidDataException("Идентификаторы слоев зоны должны быть уникальными.")
                End If
                RequireFinite(layer.Thickness)
                If layer.IsLeveling Then
                    levelingCount += 1
                    If layer.Thickness < 0.0 OrElse index <> zone.Layers.Count - 1 Then
                        Throw New InvalidDataException("Выравнивающий слой должен быть последним.")
                    End If
                ElseIf layer.Thickness <= 0.0 Then
                    Throw New InvalidDataException("Толщина фиксированного слоя должна быть положительной.")
                End If
            Next
            If levelingCount > 1 Then
                Throw New InvalidDataException("Допускается только один выравнивающий слой.")
            End If
        Next
    End Sub

    Private Shared Function RequireArray(root As Newtonsoft.Json.Linq.JObject, propertyName As String) As Newtonsoft.Json.Linq.JArray
        ' A property that is missing, or is present but not an array, throws, so later loops never
        ' see Nothing.
        Dim value = TryCast(root(propertyName), Newtonsoft.Json.Linq.JArray)
        If value Is Nothing Then
            Throw New InvalidDataException("В параметрах отсутствует список " & propertyName & ".")
        End If
        Return value
    End Function

    Private Shared Sub ValidateIds(items As Newtonsoft.Json.Linq.JArray, description As String)
        For Each item In items
            Dim objectItem = TryCast(item, Newtonsoft.Json.Linq.JObject)
            ' An item that is not a JSON object, or whose Id is missing, null or whitespace, is
            ' rejected with the given description in the message.
            If objectItem Is Nothing OrElse String.IsNullOrWhiteSpace(CStr(objectItem("Id"))) Then
                Throw New InvalidDataException(description & " не содержит стабильный идентификатор.")
            End If
        Next
    End Sub

    Private Shared Sub RequireFinite(value As Double)
        ' Both NaN and positive or negative infinity are rejected; a NaN would otherwise pass
        ' every later comparison such as "< 0.0".
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
            Throw New InvalidDataException("Числовое значение должно быть конечным.")
        End If
    End Sub

    ''' <summary>
    ''' Scans the entries in order with an ordinal key match. An entry that is not a dictionary
    ''' gives Nothing, the same as a missing entry.
    ''' </summary>
    Private Shared Function FindDictionary(owner As Topomatic.Dwg.DwgDictionary,
                                           name As String) As Topomatic.Dwg.DwgDictionary
        If owner Is Nothing Then Return Nothing
        For Each item In owner
            If String.Equals(item.Key, name, StringComparison.Ordinal) Then Return TryCast(item.Value, Topomatic.Dwg.DwgDictionary)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the same ordinal scan as FindDictionary. A value that is not a string gives Nothing.
    ''' </summary>
    Private Shared Function ReadString(dictionary As Topomatic.Dwg.DwgDictionary,
                                       key As String) As String
        If dictionary Is Nothing Then Return Nothing
        For Each item In dictionary
            If String.Equals(item.Key, key, StringComparison.Ordinal) Then Return TryCast(item.Value, String)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Undoes a failed write. A key that existed gets its earlier value back; a key that did not
    ''' exist is removed, since the failed write may have added it.
    ''' </summary>
    Private Shared Sub RestoreString(dictionary As Topomatic.Dwg.DwgDictionary,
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
