' Builds the stored list of bridge guardrail, parapet and curb elements, which is serialized with
' Newtonsoft.Json attributes. CreateDefault derives a shared length and deck links from an
' optional deck description, then adds three disabled starter elements.
Imports Newtonsoft

'''<summary>Persistent set of bridge guardrail and parapet elements.</summary>
Public Class BridgeFenceParameters

    '''<summary>Serialization version; the unsupported value is rejected on load.</summary>
    <Json.JsonProperty(Required:=Json.Required.Always)>
    Public Property Version As Integer = 1

    '''<summary>Guardrail and parapet elements attached to the bridge axis.</summary>
    <Json.JsonProperty(Required:=Json.Required.Always, ObjectCreationHandling:=Json.ObjectCreationHandling.Replace)>
    Public Property Elements As List(Of BridgeFenceElementParameters) = New List(Of BridgeFenceElementParameters)()

    '''<summary>Creates initial fence contracts from bridge deck elements.</summary>
    Public Shared Function CreateDefault(deck As BridgeDeckParameters) As BridgeFenceParameters
        Dim item = New BridgeFenceParameters()
        ' Every default element spans the deck length, with a floor of 1. For example, stations
        ' 100 and 100.5 give 0.5, which is raised to 1.0. A reversed range also gives 1.0, and a
        ' missing deck gives 20.
        Dim endOffset = If(deck Is Nothing, 20.0R, Math.Max(1.0R, deck.EndStation - deck.StartStation))
        ' The last enabled deck element on each side is the link target. DeckElementId becomes an
        ' empty string when the deck, its element list or a matching element is missing.
        Dim rightDeck = If(
            deck Is Nothing OrElse deck.Elements Is Nothing,
            Nothing,
            deck.Elements.LastOrDefault(Function(candidate) candidate.Enabled AndAlso candidate.Side = BridgeDeckSide.Right))
        Dim leftDeck = If(
            deck Is Nothing OrElse deck.Elements Is Nothing,
            Nothing,
            deck.Elements.LastOrDefault(Function(candidate) candidate.Enabled AndAlso candidate.Side = BridgeDeckSide.Left))
        ' All three starters are created with Enabled = False, so they become active only when
        ' switched on. This element sets no Kind, so it keeps the class default.
        Dim rightFence = New BridgeFenceElementParameters() With {
            .Name = "Барьерное ограждение справа",
            .Enabled = False,
            .Side = BridgeFenceSide.Right,
            .StartOffset = 0.0R,
            .EndOffset = endOffset,
            .DeckElementId = If(rightDeck Is Nothing, String.Empty, rightDeck.Id)
        }
        Dim leftParapet = New BridgeFenceElementParameters() With {
            .Name = "Парапет слева",
            .Enabled = False,
            .Kind = BridgeFenceKind.Parapet,
            .Side = BridgeFenceSide.Left,
            .StartOffset = 0.0R,
            .EndOffset = endOffset,
            .DeckElementId = If(leftDeck Is Nothing, String.Empty, leftDeck.Id),
            .Profile = BridgeFenceElementParameters.DefaultParapetProfile(),
            .MaterialPreset = BridgeFenceMaterialPreset.PrecastConcrete
        }
        Dim rightCurb = New BridgeFenceElementParameters() With {
            .Name = "Бордюр справа",
            .Enabled = False,
            .Kind = BridgeFenceKind.Curb,
            .Side = BridgeFenceSide.Right,
            .StartOffset = 0.0R,
            .EndOffset = endOffset,
            .DeckElementId = If(rightDeck Is Nothing, String.Empty, rightDeck.Id),
            .Profile = BridgeFenceElementParameters.DefaultCurbProfile(),
            .MaterialPreset = BridgeFenceMaterialPreset.PrecastConcrete
        }
        ' The list order is right fence, left parapet, right curb. Both right-side elements share
        ' the same right deck link.
        item.Elements.Add(rightFence)
        item.Elements.Add(leftParapet)
        item.Elements.Add(rightCurb)
        Return item
    End Function

End Class
