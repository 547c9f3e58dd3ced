' Keeps working copies of support definitions, form drafts, custom racks and preview snapshots,
' each in its own dictionary keyed by an integer, together with the selected group number. The
' constructor stores the dictionaries it is given by reference, so the caller and this object
' share them. The shared clone helpers are how detached copies of definitions are made.
Imports System.Collections.Generic

''' <summary>Хранит только рабочие копии; каталог остается источником истины до применения.</summary>
Friend NotInheritable Class SupportLayoutWorkingState
    Friend Sub New(definitions As Dictionary(Of Integer, SupportInstanceDefinition), drafts As Dictionary(Of Integer, SupportFormState), customRacks As Dictionary(Of Integer, BridgeCustomRackDefinition), previewSnapshots As Dictionary(Of Integer, SupportPreviewSnapshot), selectedGroup As Integer)
        Me._Definitions = definitions
        Me._Drafts = drafts
        Me._CustomRacks = customRacks
        Me._PreviewSnapshots = previewSnapshots
        ' Group numbers start at 1. A passed 0 or -5 becomes 1, while 4 stays 4.
        Me.SelectedGroup = Math.Max(1, selectedGroup)
    End Sub
    Friend ReadOnly Property Definitions As Dictionary(Of Integer, SupportInstanceDefinition)
    Friend ReadOnly Property Drafts As Dictionary(Of Integer, SupportFormState)
    Friend ReadOnly Property CustomRacks As Dictionary(Of Integer, BridgeCustomRackDefinition)
    Friend ReadOnly Property PreviewSnapshots As Dictionary(Of Integer, SupportPreviewSnapshot)
    ''' <summary>Номер выбранной группы.</summary>
    Friend Property SelectedGroup As Integer
    ''' <summary>
    ''' Returns Nothing for Nothing. BeamRows is copied into a new list, so adding or removing rows
    ''' on the copy leaves the source list alone. PileLayout is copied through its own DeepClone.
    ''' The other members are assigned directly.
    ''' </summary>
    Friend Shared Function CloneDefinition(source As SupportInstanceDefinition) As SupportInstanceDefinition
        If source Is Nothing Then Return Nothing
        Return New SupportInstanceDefinition() With {
            .Number = source.Number,
            .BeamFrom = source.BeamFrom,
            .BeamTo = source.BeamTo,
            .BeamRows = If(source.BeamRows Is Nothing, Nothing, New List(Of Integer)(source.BeamRows)),
            .PresenceRacks = source.PresenceRacks,
            .PresenceGrillage = source.PresenceGrillage,
            .PresencePreparation = source.PresencePreparation,
            .PileInRack = source.PileInRack,
            .PileLayout = If(source.PileLayout Is Nothing, Nothing, source.PileLayout.DeepClone())}
    End Function
    ''' <summary>
    ''' Each key is kept and each value is passed through CloneDefinition, so a Nothing value stays
    ''' Nothing. An empty source gives an empty dictionary, and source itself must not be Nothing.
    ''' </summary>
    Friend Shared Function CloneDefinitions(source As Dictionary(Of Integer, SupportInstanceDefinition)) As Dictionary(Of Integer, SupportInstanceDefinition)
        Dim copy As New Dictionary(Of Integer, SupportInstanceDefinition)()
        For Each pair In source
            copy(pair.Key) = CloneDefinition(pair.Value)
        Next
        Return copy
    End Function
End Class
