Imports Newtonsoft.Json
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities

''' <summary>
''' A user appearance override of a bridge entity. It is kept in the entity's extension dictionary
''' (INFRA_BRIDGE_APPEARANCE_V1, JSON), so a rebuild can carry it over to the new entity.
''' </summary>
Public NotInheritable Class BridgeAppearancePatch
    Inherits BridgeAppearanceValues

    Public Const DictionaryKey As String = "INFRA_BRIDGE_APPEARANCE_V1"

    ''' <summary>The patch stored on the entity, or Nothing.</summary>
    Public Shared Function Read(entity As DwgEntity) As BridgeAppearancePatch
        If entity Is Nothing OrElse Not entity.HasExtensionDictionary Then Return Nothing
        Try
            Dim dictionary = entity.GetExtensionDictionary()
            If dictionary Is Nothing OrElse Not dictionary.ContainsKey(DictionaryKey) Then Return Nothing
            Dim payload = dictionary.GetString(DictionaryKey, String.Empty)
            If String.IsNullOrWhiteSpace(payload) Then Return Nothing
            Return JsonConvert.DeserializeObject(Of BridgeAppearancePatch)(payload)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>Stores the patch on the entity (an empty patch removes it).</summary>
    Public Sub Store(entity As DwgEntity)
        If entity Is Nothing Then Return
        If Not entity.HasExtensionDictionary Then entity.CreateExtensionDictionary()
        Dim dictionary = entity.GetExtensionDictionary()
        If IsEmpty Then
            dictionary.Remove(DictionaryKey)
        Else
            dictionary.SetString(DictionaryKey, JsonConvert.SerializeObject(Me))
        End If
    End Sub

    ''' <summary>This patch with the set values of the other one laid over it.</summary>
    Public Function Merge(other As BridgeAppearanceValues) As BridgeAppearancePatch
        Dim result = DirectCast(MemberwiseClone(), BridgeAppearancePatch)
        If other Is Nothing Then Return result
        If other.CadColorValue.HasValue Then result.CadColorValue = other.CadColorValue
        If Not String.IsNullOrWhiteSpace(other.LayerName) Then result.LayerName = other.LayerName
        If Not String.IsNullOrWhiteSpace(other.LinetypeName) Then result.LinetypeName = other.LinetypeName
        If other.LinetypeScale.HasValue Then result.LinetypeScale = other.LinetypeScale
        If other.Lineweight.HasValue Then result.Lineweight = other.Lineweight
        If other.Width.HasValue Then result.Width = other.Width
        If other.FillColorValue.HasValue Then result.FillColorValue = other.FillColorValue
        If Not String.IsNullOrWhiteSpace(other.HatchPatternName) Then result.HatchPatternName = other.HatchPatternName
        Return result
    End Function

    ''' <summary>Applies the patch to the entity and stores it there.</summary>
    Public Sub ApplyAndStore(entity As DwgEntity, drawing As Drawing)
        ApplyTo(entity, drawing)
        Store(entity)
    End Sub

End Class
