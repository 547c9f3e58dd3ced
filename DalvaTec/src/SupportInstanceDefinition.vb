' Describes one support: its number, the beam row range or explicit row list it covers, and
' optional overrides of presence flags and pile layout. Null overrides are left out of the JSON.
' Resolve fills them from a legacy Pillar to give a fully specified copy.
Imports Newtonsoft.Json

Public Class SupportInstanceDefinition
    Public Property Number As Integer = 1
    Public Property BeamFrom As Integer
    Public Property BeamTo As Integer
    <JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
    Public Property BeamRows As List(Of Integer)
    <JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
    Public Property PresenceRacks As Boolean?
    <JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
    Public Property PresenceGrillage As Boolean?
    <JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
    Public Property PresencePreparation As Boolean?
    <JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
    Public Property PileInRack As Boolean?
    <JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
    Public Property PileLayout As PileLayoutDefinition

    ''' <summary>
    ''' Returns a new instance and leaves this one unchanged. Number is raised to at least 1, so 0
    ''' or -3 become 1. The row list is copied. Each nullable flag takes the legacy value only when
    ''' its own value is null.
    ''' </summary>
    Public Function Resolve(legacy As Pillar) As SupportInstanceDefinition
        If legacy Is Nothing Then Throw New ArgumentNullException(NameOf(legacy))
        Return New SupportInstanceDefinition With {
            .Number = Math.Max(1, Number),
            .BeamFrom = BeamFrom,
            .BeamTo = BeamTo,
            .BeamRows = If(BeamRows Is Nothing, Nothing, New List(Of Integer)(BeamRows)),
            .PresenceRacks = If(PresenceRacks, legacy.PresenceRacks),
            .PresenceGrillage = If(PresenceGrillage, legacy.PresencGrillage),
            .PresencePreparation = If(PresencePreparation, legacy.PresencPreparation),
            .PileInRack = If(PileInRack, legacy.PileInRack),
            .PileLayout = If(PileLayout Is Nothing, If(legacy.PileLayout Is Nothing, Nothing, legacy.PileLayout.DeepClone()), PileLayout.DeepClone())
        }
    End Function
End Class
