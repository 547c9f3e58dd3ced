' Precomputes two lookups for a bridge deck: one from each deck element Id to the sorted raw plan
' Ids of its owners, and one from raw plan Ids to a category subtype key. Create first validates a
' shallow copy of the deck, and the superstructure if one is given. It then gives every element an
' empty owner set. It fills these sets either from the element's own layers (the legacy mode, with
' no superstructure) or from zone layers spread over each region's element range. Finally it wraps
' each set in a BridgeDeckPlanOwnerLookup. A graph made by Unavailable answers every Resolve call
' with a Missing lookup that carries its reason, and every subtype query with Nothing. All keys
' are compared ordinally.
Imports System.Collections.ObjectModel
Imports System.Collections.Generic
Imports System.Linq

''' <summary>
''' Сопоставляет rawEntity.Id графического плана мостового полотна со стабильными ID параметров.
''' </summary>
Friend NotInheritable Class BridgeDeckPlanOwnerLookup
    ''' <summary>
    ''' This is a read-only wrapper over a fresh array copy, so later changes to the caller's
    ''' sequence don't show through OwnerRawIds.
    ''' </summary>
    Private ReadOnly ownerIds As ReadOnlyCollection(Of String)

    Private Sub New(kind As BridgeDeckPlanOwnerLookupKind, ownerRawIds As IEnumerable(Of String), issueMessage As String)
        Me.Kind = kind
        ownerIds = Array.AsReadOnly(ownerRawIds.ToArray())
        Me.IssueMessage = issueMessage
    End Sub

    ''' <summary>
    ''' An empty input gives KnownEmpty instead of Mapped. This separates "element known but has no
    ''' owners" from Unavailable, which only Missing produces. Here IssueMessage stays Nothing.
    ''' </summary>
    Friend Shared Function Available(ownerRawIds As IEnumerable(Of String)) As BridgeDeckPlanOwnerLookup
        Dim values As String() = ownerRawIds.ToArray()
        Dim status = If(values.Length = 0, BridgeDeckPlanOwnerLookupKind.KnownEmpty, BridgeDeckPlanOwnerLookupKind.Mapped)
        Return New BridgeDeckPlanOwnerLookup(status, values, Nothing)
    End Function

    Friend Shared Function Missing(message As String) As BridgeDeckPlanOwnerLookup
        Return New BridgeDeckPlanOwnerLookup(BridgeDeckPlanOwnerLookupKind.Unavailable, Array.Empty(Of String)(), message)
    End Function

    Public ReadOnly Property Kind As BridgeDeckPlanOwnerLookupKind

    Public ReadOnly Property OwnerRawIds As IReadOnlyList(Of String)
        Get
            Return ownerIds
        End Get
    End Property

    Public ReadOnly Property IssueMessage As String
End Class

''' <summary>
''' Исчерпывающий граф планового сопоставления без обращения к Topomatic objectModel:
''' полосы владеют подтипами категории, зоны владеют слоями подтипов категории.
''' </summary>
Friend NotInheritable Class BridgeDeckPlanOwnerGraph
    ''' <summary>
    ''' Keyed by deck element Id. Every element of the validated deck has an entry, including
    ''' elements that have no owners.
    ''' </summary>
    Private ReadOnly lookups As Dictionary(Of String, BridgeDeckPlanOwnerLookup)
    ''' <summary>
    ''' Keyed by raw plan Id. That is the element Id, plus "elementId:layerId" in legacy mode. Ids
    ''' that occur more than once are left out entirely.
    ''' </summary>
    Private ReadOnly categorySubtypeKeys As Dictionary(Of String, String)
    Private ReadOnly expectedOwnerIds As ReadOnlyCollection(Of String)

    ''' <summary>
    ''' The dictionaries are copied with ordinal comparers, so changes that Create or callers make
    ''' to the arguments afterwards don't reach the graph.
    ''' </summary>
    Private Sub New(isAvailable As Boolean, issueMessage As String, usesLegacyLayers As Boolean, values As Dictionary(Of String, BridgeDeckPlanOwnerLookup), subtypeValues As Dictionary(Of String, String), expectedRawOwnerIds As IEnumerable(Of String))
        Me.IsAvailable = isAvailable
        Me.IssueMessage = issueMessage
        Me.UsesLegacyLayers = usesLegacyLayers
        lookups = New Dictionary(Of String, BridgeDeckPlanOwnerLookup)(values, StringComparer.Ordinal)
        categorySubtypeKeys = New Dictionary(Of String, String)(subtypeValues, StringComparer.Ordinal)
        expectedOwnerIds = Array.AsReadOnly(expectedRawOwnerIds.ToArray())
    End Sub

    Friend Shared Function Create(deck As BridgeDeckParameters, superstructure As BridgeSuperstructureParameters) As BridgeDeckPlanOwnerGraph
        ' The copy shares the source's Elements list, so validation and all the later steps see
        ' the caller's live element objects.
        Dim validationDeck = CreateValidationDeck(deck)
        BridgeDeckGeometry.Validate(validationDeck)

        If superstructure IsNot Nothing Then
            BridgeSuperstructureGeometry.Validate(validationDeck, superstructure)
        End If

        ' Seeding every element first means elements that no layer or zone covers still resolve,
        ' as KnownEmpty. A duplicate element Id makes Dictionary.Add throw, which aborts Create.
        Dim ownersByElement As New Dictionary(Of String, SortedSet(Of String))(StringComparer.Ordinal)
        For Each element In validationDeck.Elements
            ownersByElement.Add(element.Id, New SortedSet(Of String)(StringComparer.Ordinal))
        Next

        Dim isLegacy As Boolean = superstructure Is Nothing
        If isLegacy Then
            AddLegacyOwners(validationDeck, ownersByElement)
        Else
            AddSuperstructureOwners(validationDeck, superstructure, ownersByElement)
        End If

        ' Each raw Id may map to one subtype only. For example, an element with Id "x:y" and an
        ' element "x" with layer "y" both produce "x:y". That key is dropped and marked ambiguous,
        ' and any third occurrence is ignored.
        Dim subtypeKeys As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Dim ambiguous As New HashSet(Of String)(StringComparer.Ordinal)
        For Each element In validationDeck.Elements
            Dim subtypeKey = DeckSubtypeKey(element.Kind)
            AddSubtypeCandidate(subtypeKeys, ambiguous, element.Id, subtypeKey)
            ' Layer-level keys are registered only in legacy mode. With a superstructure, only
            ' element Ids get subtype keys.
            If isLegacy Then
                For Each layer In element.Layers
                    AddSubtypeCandidate(subtypeKeys, ambiguous, element.Id & ":" & layer.Id, subtypeKey)
                Next
            End If
        Next

        Dim values As New Dictionary(Of String, BridgeDeckPlanOwnerLookup)(StringComparer.Ordinal)
        Dim expectedOwners As New SortedSet(Of String)(StringComparer.Ordinal)
        For Each entry In ownersByElement
            ' SortedSet.ToArray returns the owners in ordinal order, so each lookup lists its
            ' owners sorted. expectedOwners collects the distinct union over all elements.
            Dim ownerIds = entry.Value.ToArray()
            values.Add(entry.Key, BridgeDeckPlanOwnerLookup.Available(ownerIds))
            expectedOwners.UnionWith(ownerIds)
        Next

        Return New BridgeDeckPlanOwnerGraph(True, Nothing, isLegacy, values, subtypeKeys, expectedOwners)
    End Function

    Friend Shared Function Unavailable(reason As String) As BridgeDeckPlanOwnerGraph
        ' A reason is required because Resolve builds its Missing message from IssueMessage.
        If String.IsNullOrWhiteSpace(reason) Then Throw New ArgumentException("Необходимо указать причину недоступности сопоставления.", NameOf(reason))
        Return New BridgeDeckPlanOwnerGraph(False, reason, False, New Dictionary(Of String, BridgeDeckPlanOwnerLookup)(StringComparer.Ordinal), New Dictionary(Of String, String)(StringComparer.Ordinal), Array.Empty(Of String)())
    End Function

    Friend Function Resolve(baseElementId As String) As BridgeDeckPlanOwnerLookup
        If Not IsAvailable Then Return BridgeDeckPlanOwnerLookup.Missing("Сопоставление владельцев плана недоступно: " & IssueMessage)

        Dim result As BridgeDeckPlanOwnerLookup = Nothing
        ' The null check comes first because Dictionary.TryGetValue throws on a null key. Unknown
        ' and null Ids both become Missing lookups rather than exceptions.
        If baseElementId IsNot Nothing AndAlso lookups.TryGetValue(baseElementId, result) Then Return result
        Return BridgeDeckPlanOwnerLookup.Missing("Элемент мостового полотна не найден в сопоставлении: " & If(baseElementId, "<null>"))
    End Function

    Friend Function ResolveCategorySubtypeKey(rawPlanId As String) As String
        ' Returns Nothing for an unavailable graph, a blank Id, an unknown Id or an ambiguous Id,
        ' so callers can't tell these cases apart.
        If Not IsAvailable OrElse String.IsNullOrWhiteSpace(rawPlanId) Then Return Nothing
        Dim subtypeKey As String = Nothing
        If categorySubtypeKeys.TryGetValue(rawPlanId, subtypeKey) Then Return subtypeKey
        Return Nothing
    End Function

    Public ReadOnly Property IsAvailable As Boolean
    Public ReadOnly Property IssueMessage As String
    Public ReadOnly Property ExpectedRawOwnerIds As IReadOnlyList(Of String)
        Get
            Return expectedOwnerIds
        End Get
    End Property

    Friend ReadOnly Property UsesLegacyLayers As Boolean

    ''' <summary>
    ''' The first occurrence is stored and a second one removes it permanently. The values are not
    ''' compared, so two sources with the same subtype key still count as ambiguous.
    ''' </summary>
    Private Shared Sub AddSubtypeCandidate(subtypes As Dictionary(Of String, String), ambiguousKeys As HashSet(Of String), rawPlanId As String, subtypeKey As String)
        If ambiguousKeys.Contains(rawPlanId) Then Return
        If subtypes.ContainsKey(rawPlanId) Then
            subtypes.Remove(rawPlanId)
            ambiguousKeys.Add(rawPlanId)
            Return
        End If
        subtypes.Add(rawPlanId, subtypeKey)
    End Sub

    ''' <summary>
    ''' Gives one fixed string per element kind. An unlisted kind throws, which would abort Create.
    ''' </summary>
    Private Shared Function DeckSubtypeKey(kind As BridgeDeckElementKind) As String
        Select Case kind
            Case BridgeDeckElementKind.Median : Return "deck-kind/median"
            Case BridgeDeckElementKind.Safety : Return "deck-kind/safety"
            Case BridgeDeckElementKind.Lane : Return "deck-kind/lane"
            Case BridgeDeckElementKind.Sidewalk : Return "deck-kind/sidewalk"
            Case BridgeDeckElementKind.Curb : Return "deck-kind/curb"
            Case BridgeDeckElementKind.Custom : Return "deck-kind/custom"
            Case Else : Throw New ArgumentOutOfRangeException(NameOf(kind))
        End Select
    End Function

    ''' <summary>
    ''' Returns a shallow copy. Only ClipContour is substituted when it is Nothing, and every other
    ''' value, Elements included, is taken from the source as is.
    ''' </summary>
    Private Shared Function CreateValidationDeck(source As BridgeDeckParameters) As BridgeDeckParameters
        If source Is Nothing Then Return Nothing
        Return New BridgeDeckParameters() With {
            .Version = source.Version,
            .Name = source.Name,
            .AlignmentReference = source.AlignmentReference,
            .ElevationSource = source.ElevationSource,
            .SurfaceReference = source.SurfaceReference,
            .StartStation = source.StartStation,
            .EndStation = source.EndStation,
            .SurfacePatchHandle = source.SurfacePatchHandle,
            .SurfacePointStart = source.SurfacePointStart,
            .SurfacePointCount = source.SurfacePointCount,
            .ClipContour = If(source.ClipContour, New List(Of BridgeDeckPlanPoint)()),
            .Elements = source.Elements
        }
    End Function

    ''' <summary>
    ''' The owner Id is "elementId:layerId". For example, element "E1" with layers "L1" and "L2" is
    ''' owned by {"E1:L1", "E1:L2"}.
    ''' </summary>
    Private Shared Sub AddLegacyOwners(deck As BridgeDeckParameters, ownersByElement As Dictionary(Of String, SortedSet(Of String)))
        For Each element In deck.Elements
            For Each layer In element.Layers
                ownersByElement(element.Id).Add(element.Id & ":" & layer.Id)
            Next
        Next
    End Sub

    ''' <summary>
    ''' GroupBy keeps the deck's list order inside each side. Each zone's owners ("zoneId:layerId")
    ''' are then added to every element from the region's inner element through its outer element,
    ''' inclusive. For example, with inner at index 1 and outer at index 3, the elements at indices
    ''' 1, 2 and 3 receive them. If innerIndex is greater than outerIndex, the loop adds nothing.
    ''' Because UnionWith is used, overlapping zones accumulate their owners on shared elements.
    ''' </summary>
    Private Shared Sub AddSuperstructureOwners(deck As BridgeDeckParameters, superstructure As BridgeSuperstructureParameters, ownersByElement As Dictionary(Of String, SortedSet(Of String)))
        Dim regionsById = superstructure.Regions.ToDictionary(Function(region) region.Id, StringComparer.Ordinal)
        Dim elementsBySide = deck.Elements.GroupBy(Function(element) element.Side).ToDictionary(Function(group) group.Key, Function(group) group.ToList())

        For Each zone In superstructure.ZoneLayers
            Dim region = regionsById(zone.RegionId)
            Dim sideElements = elementsBySide(region.Side)
            Dim innerIndex = sideElements.FindIndex(Function(element) String.Equals(element.Id, region.InnerElementId, StringComparison.Ordinal))
            Dim outerIndex = sideElements.FindIndex(Function(element) String.Equals(element.Id, region.OuterElementId, StringComparison.Ordinal))
            Dim zoneOwners = zone.Layers.Select(Function(layer) zone.Id & ":" & layer.Id).OrderBy(Function(value) value, StringComparer.Ordinal).ToArray()

            For index = innerIndex To outerIndex
                ownersByElement(sideElements(index).Id).UnionWith(zoneOwners)
            Next
        Next
    End Sub
End Class
