' Builds a map from composite keys "ownerId:layerId" to labels "owner — layer". Load reads deck
' element layers and then superstructure zone layers from parameters stored on a bridge axis
' entity. ResolveLayerId then maps a saved layer id onto a key of that map. This includes ids that
' carry an extra positive numeric suffix.
Option Strict On

Imports System.Globalization

''' <summary>Читает идентификаторы и имена слоев моста.</summary>
Friend NotInheritable Class BridgePavementLayerCatalog
  Private Sub New()
  End Sub

  ''' <summary>Возвращает имена слоев элементов проезжей части и слоев зон пролетного строения.</summary>
  Friend Shared Function Load(axis As Topomatic.Dwg.Entities.DwgEntity) As Dictionary(Of String, String)
    ' Ordinal keys are case-sensitive, matching the ordinal prefix test in ResolveLayerId.
    Dim result As New Dictionary(Of String, String)(StringComparer.Ordinal)
    If axis Is Nothing Then Return result

    ' Слои элементов проезжей части.
    Dim deck As BridgeDeckParameters = Nothing
    Dim documentPath As String = Nothing
    ' If loading fails or there are no elements, only this section is skipped, and zone layers are
    ' still added below.
    If DalvaTec.BridgeDeckParametersStore.TryLoadFromAxis(axis, deck, documentPath) AndAlso deck IsNot Nothing AndAlso deck.Elements IsNot Nothing Then
      For Each element In deck.Elements
        If element Is Nothing OrElse String.IsNullOrWhiteSpace(element.Id) OrElse element.Layers Is Nothing Then Continue For
        For Each layer In element.Layers
          AddLayer(result, element.Id, element.Name, layer)
        Next
      Next
    End If

    ' Слои зон пролетного строения хранятся под синтетическим ключом "<ZoneId>:<LayerId>".
    Dim superstructure As BridgeSuperstructureParameters = Nothing
    documentPath = Nothing
    If DalvaTec.BridgeSuperstructureParametersStore.TryLoadFromAxis(axis, superstructure, documentPath) AndAlso
       superstructure IsNot Nothing AndAlso superstructure.ZoneLayers IsNot Nothing Then
      For Each zone In superstructure.ZoneLayers
        If zone Is Nothing OrElse String.IsNullOrWhiteSpace(zone.Id) OrElse zone.Layers Is Nothing Then Continue For
        For Each layer In zone.Layers
          AddLayer(result, zone.Id, zone.Name, layer)
        Next
      Next
    End If

    Return result
  End Function

  Private Shared Sub AddLayer(result As Dictionary(Of String, String), ownerId As String, ownerName As String, layer As DalvaTec.BridgeDeckLayer)
    If layer Is Nothing OrElse String.IsNullOrWhiteSpace(layer.Id) Then Return

    ' Blank names fall back to the untrimmed id, e.g. owner name "" with id "E1" and layer name "
    ' Asphalt " gives "E1 — Asphalt".
    Dim ownerLabel = If(String.IsNullOrWhiteSpace(ownerName), ownerId, ownerName.Trim())
    Dim layerName = If(String.IsNullOrWhiteSpace(layer.Name), layer.Id, layer.Name.Trim())
    ' Indexer assignment replaces an earlier label for the same key instead of throwing, so a zone
    ' key equal to a deck key keeps the zone label.
    result(ownerId & ":" & layer.Id) = ownerLabel & " — " & layerName
  End Sub

  ''' <summary>Приводит сохраненный идентификатор слоя к ключу каталога.</summary>
  Friend Shared Function ResolveLayerId(id As String, labels As Dictionary(Of String, String)) As String
    ' A blank id or an empty catalog yields Nothing without searching.
    If String.IsNullOrWhiteSpace(id) OrElse labels Is Nothing OrElse labels.Count = 0 Then Return Nothing
    If labels.ContainsKey(id) Then Return id

    ' Идентификатор вида "<ключ>:<номер>" сводится к самому длинному подходящему ключу каталога.
    For Each key In labels.Keys.OrderByDescending(Function(value) value.Length)
      If Not id.StartsWith(key & ":", StringComparison.Ordinal) Then Continue For
      Dim suffix = id.Substring(key.Length + 1)
      Dim index As Integer
      ' NumberStyles.None rejects signs, spaces and separators, and index > 0 excludes "0", so
      ' "E1:L1:0" and "E1:L1:-1" do not match.
      If Integer.TryParse(suffix, NumberStyles.None, CultureInfo.InvariantCulture, index) AndAlso index > 0 Then Return key
    Next
    ' No exact key and no key plus positive number suffix matched.
    Return Nothing
  End Function

End Class
