' Turns a recognized Russian phrase into bridge command ids, as open or close actions, and runs a
' one-question clarification when a phrase names only a generic group. Entry points that parse
' text normalize it and, apart from IsStopRequest, check it with IsSafeRequest. SplitActions then
' cuts the text into chunks at commas and joining words. Each chunk is tried first as a close
' request, then against CommandAliases after its wrapper words are stripped. One unresolvable
' chunk empties the whole result, so callers get all actions or none. For "опоры", "плиты" or
' "конструктор", GetClarification builds the question and ResolveClarificationActions rebuilds the
' list with the answer's command in that chunk's place.
Option Strict On
Option Explicit On
Imports System.Text.RegularExpressions

Friend NotInheritable Class BridgeVoiceCommands
    ''' <summary>
    ''' Sentinel that ParseCloseChunk returns when a close request names no specific window (empty
    ''' target, "текущее", "это" and similar), so callers can tell it apart from a real command id.
    ''' </summary>
    Private Const CurrentWindowTarget As String = "*current*"
    ''' <summary>
    ''' Keys must be in the form StripWrappers produces: lowercase, ё already folded to е, single
    ''' spaces, no leading wrapper words. Several inflected forms map to one id because lookup is an
    ''' exact ordinal match, not stemming.
    ''' </summary>
    Private Shared ReadOnly CommandAliases As New Dictionary(Of String, String)(StringComparer.Ordinal) From {
        {"параметры моста", "BridgeStructureParameters"},
        {"параметры мост", "BridgeStructureParameters"},
        {"настройки моста", "BridgeStructureParameters"},
        {"балки", "PlacementFixedBeams"},
        {"раскладка балок", "PlacementFixedBeams"},
        {"ограждения", "BridgeFences"},
        {"ограждение", "BridgeFences"},
        {"дорожная одежда", "BridgeRoadPavement"},
        {"дорожную одежду", "BridgeRoadPavement"},
        {"переходные плиты", "BridgeTransitionSlabs"},
        {"переходные плиты моста", "BridgeTransitionSlabs"},
        {"монолитная плита", "BridgeCreateMonolithicSlab"},
        {"монолитную плиту", "BridgeCreateMonolithicSlab"},
        {"участки омоноличивания", "CreateMonolitSetesBeams"},
        {"участки омоноличивания балок", "CreateMonolitSetesBeams"},
        {"промежуточные опоры", "CreateMiddlePillarsBridge"},
        {"настройки промежуточных опор", "CreateMiddlePillarsBridge"},
        {"крайние опоры", "CreateLastPillarsBridge"},
        {"настройки крайних опор", "CreateLastPillarsBridge"},
        {"конусы", "CreateConesPillars"},
        {"конусы опор", "CreateConesPillars"},
        {"создание сооружения", "CreateBridgeStructure"},
        {"создание моста", "CreateBridgeStructure"},
        {"создания сооружения", "CreateBridgeStructure"},
        {"создания моста", "CreateBridgeStructure"},
        {"обрезка сооружения", "BridgeDeckClipStructure"},
        {"обрезка моста", "BridgeDeckClipStructure"},
        {"обрезки сооружения", "BridgeDeckClipStructure"},
        {"обрезки моста", "BridgeDeckClipStructure"},
        {"поворот сооружения", "BridgeRotateStructure"},
        {"поворот моста", "BridgeRotateStructure"},
        {"поворота сооружения", "BridgeRotateStructure"},
        {"поворота моста", "BridgeRotateStructure"},
        {"оформление моста", "EditMirobexBridgeAppearance"},
        {"конструктор балок", "BridgeElementDesigner"},
        {"конструктор балки", "BridgeElementDesigner"},
        {"конструктор стоек", "BridgeRackDesigner"},
        {"конструктор стойки", "BridgeRackDesigner"},
        {"чертеж плана моста", "BridgeDrawingPlan"},
        {"план моста", "BridgeDrawingPlan"},
        {"чертеж общего вида", "BridgeDrawingGeneral"},
        {"общий вид моста", "BridgeDrawingGeneral"},
        {"чертеж поперечного сечения полотна", "BridgeDrawingDeckCrossSection"},
        {"поперечное сечение полотна", "BridgeDrawingDeckCrossSection"},
        {"обновления", "CheckMirobexUpdates"},
        {"проверка обновлений", "CheckMirobexUpdates"},
        {"активация лицензии", "ActivateModule"},
        {"лицензия", "ActivateModule"},
        {"настройка программы", "LoadMirobex"},
        {"настройки программы", "LoadMirobex"},
        {"чертежи", "BridgeDrawings"},
        {"чертежи моста", "BridgeDrawings"},
        {"сечение моста", "BridgeSection"},
        {"сечение", "BridgeSection"},
        {"справка", "BridgeHelp"},
        {"справку", "BridgeHelp"},
        {"помощь", "BridgeHelp"}
    }
    ''' <summary>
    ''' These commands may appear only as the last action: ResolveActions and
    ''' ResolveClarificationActions refuse any sequence in which one of them is opened before
    ''' another step.
    ''' </summary>
    Private Shared ReadOnly NonModalCommands As New HashSet(Of String)(StringComparer.Ordinal) From {
        "BridgeDrawings",
        "BridgeSection",
        "BridgeHelp"
    }
    ''' <summary>
    ''' Dropped from the front of a chunk by StripWrappers, which also drops "сейчас" and
    ''' "пожалуйста" from the end. Open verbs are included, so "открой балки" reduces to the alias
    ''' "балки".
    ''' </summary>
    Private Shared ReadOnly WrapperWords As New HashSet(Of String)(StringComparer.Ordinal) From {
        "открой",
        "открыть",
        "покажи",
        "показать",
        "запусти",
        "запустить",
        "вызови",
        "можешь",
        "можете",
        "можно",
        "мне",
        "пожалуйста",
        "сейчас",
        "сначала",
        "окно"
    }

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the id only when the phrase resolves to exactly one open action; a multi-step phrase
    ''' or any close action yields an empty string.
    ''' </summary>
    Friend Shared Function Resolve(text As String) As String
        Dim actions = ResolveAll(text)
        If actions.Length = 1 Then Return actions(0)
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns ids only for pure open sequences; if any chunk is a close request the result is
    ''' empty, because bare ids cannot carry the close flag.
    ''' </summary>
    Friend Shared Function ResolveAll(text As String) As String()
        Dim actions = ResolveActions(text)
        If actions.Length <> 0 AndAlso Not actions.Any(Function(item) item.IsClose) Then Return actions.Select(Function(item) item.CommandId).ToArray()
        Return Array.Empty(Of String)()
    End Function

    ''' <summary>
    ''' Example: "открой балки и ограждения" splits into "открой балки" and "ограждения", giving
    ''' open PlacementFixedBeams then open BridgeFences. Close parsing comes first because a chunk
    ''' such as "закрой балки" keeps its verb after StripWrappers and would fail the alias lookup.
    ''' </summary>
    Friend Shared Function ResolveActions(text As String) As BridgeVoiceAction()
        Dim normalized = Normalize(text)
        If Not IsSafeRequest(normalized) Then Return Array.Empty(Of BridgeVoiceAction)()

        Dim parts = SplitActions(normalized)
        If parts.Length = 0 Then Return Array.Empty(Of BridgeVoiceAction)()

        Dim actions As New List(Of BridgeVoiceAction)()
        For Each part In parts
            Dim closeTarget = ParseCloseChunk(part)
            If closeTarget.Length > 0 Then
                actions.Add(New BridgeVoiceAction(True, closeTarget))
            Else
                Dim commandId = ParseOpenChunk(part)
                ' One unknown chunk discards everything already parsed, so a partly understood
                ' phrase never runs part of its commands.
                If commandId.Length = 0 Then Return Array.Empty(Of BridgeVoiceAction)()
                actions.Add(New BridgeVoiceAction(False, commandId))
            End If
        Next

        ' Checks every action except the last. "открой справку и балки" is refused because
        ' BridgeHelp precedes another step, while "открой балки и справку" passes.
        For i As Integer = 0 To actions.Count - 2
            If Not actions(i).IsClose AndAlso NonModalCommands.Contains(actions(i).CommandId) Then Return Array.Empty(Of BridgeVoiceAction)()
        Next

        Return actions.ToArray()
    End Function

    ''' <summary>
    ''' While a command runs, a lone close request is placed in front of the queued actions, so the
    ''' open window closes and the queue then continues. In every other case the incoming actions
    ''' replace the pending ones, which are dropped. Nothing arguments count as empty.
    ''' </summary>
    Friend Shared Function MergeActions(pending As IEnumerable(Of BridgeVoiceAction), incoming As IEnumerable(Of BridgeVoiceAction), commandRunning As Boolean) As BridgeVoiceAction()
        Dim pendingItems = If(pending, Enumerable.Empty(Of BridgeVoiceAction)()).ToArray()
        Dim incomingItems = If(incoming, Enumerable.Empty(Of BridgeVoiceAction)()).ToArray()
        If commandRunning AndAlso incomingItems.Length = 1 AndAlso incomingItems(0).IsClose Then
            Return incomingItems.Concat(pendingItems).ToArray()
        End If

        Return incomingItems
    End Function

    ''' <summary>
    ''' Only a single-chunk phrase qualifies; the result is the current-window sentinel, a command
    ''' id or empty.
    ''' </summary>
    Friend Shared Function ResolveCloseTarget(text As String) As String
        Dim normalized = Normalize(text)
        If Not IsSafeRequest(normalized) Then Return String.Empty
        Dim parts = SplitActions(normalized)
        If parts.Length <> 1 Then Return String.Empty
        Return ParseCloseChunk(parts(0))
    End Function

    ''' <summary>
    ''' Compares the whole normalized phrase, so case and trailing punctuation are ignored ("Стоп!"
    ''' matches), but any extra word makes it not a stop request.
    ''' </summary>
    Friend Shared Function IsStopRequest(text As String) As Boolean
        Dim normalized = Normalize(text)
        Return normalized = "стоп" OrElse
               normalized = "остановись" OrElse
               normalized = "останови помощника" OrElse
               normalized = "выключи голос" OrElse
               normalized = "выключить голос" OrElse
               normalized = "отмена"
    End Function

    Friend Shared Function IsBeamCountQuestion(text As String) As Boolean
        Dim normalized = Normalize(text)
        ' Any " и " rejects the question, so a count question cannot be combined with another
        ' request.
        If Not IsSafeRequest(normalized) OrElse normalized.Contains(" и ") Then Return False
        ' Strips an optional "скажи/подскажи [мне] [пожалуйста]" prefix before the full-string
        ' match, so "скажи мне сколько балок на выбранном мосту" returns True. A comma after the
        ' verb stays in the text and makes the prefix regex miss.
        normalized = Regex.Replace(normalized, "^(?:скажи|подскажи)\s+(?:мне\s+)?(?:пожалуйста\s+)?", String.Empty)
        Return Regex.IsMatch(normalized, "^(?:сколько\s+балок\s+(?:в|на)\s+(?:выбранном\s+)?мосту|посчитай\s+балки\s+(?:в|на)\s+(?:выбранном\s+)?мосту)$", RegexOptions.CultureInvariant)
    End Function

    ''' <summary>
    ''' Returns empty unless the phrase has exactly one ambiguous chunk. The verb in the question
    ''' follows the first chunk naming that target: "закрой опоры" gives "Какие опоры закрыть: ...".
    ''' With no target, the loop may set closeRequested from an unrelated chunk, but Case Else still
    ''' returns empty.
    ''' </summary>
    Friend Shared Function GetClarification(text As String) As String
        Dim normalized = Normalize(text)
        Dim target = FindAmbiguousTarget(normalized)
        Dim closeRequested = False
        Dim parts = SplitActions(normalized)
        For Each part In parts
            If ParseAmbiguousChunk(part) = target Then
                closeRequested = IsCloseChunk(part)
                Exit For
            End If
        Next
        Dim action = If(closeRequested, "закрыть", "открыть")
        Select Case target
            Case "опоры"
                Return "Какие опоры " & action & ": крайние или промежуточные?"
            Case "плиты"
                Return "Какие плиты " & action & ": переходные или монолитную?"
            Case "конструктор"
                Return "Какой конструктор " & action & ": балок или стоек?"
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Like ResolveAll, ids come back only when every resulting action is an open.
    ''' </summary>
    Friend Shared Function ResolveClarification(originalText As String, answer As String) As String()
        Dim actions = ResolveClarificationActions(originalText, answer)
        If actions.Length <> 0 AndAlso Not actions.Any(Function(item) item.IsClose) Then Return actions.Select(Function(item) item.CommandId).ToArray()
        Return Array.Empty(Of String)()
    End Function

    ''' <summary>
    ''' Example: original "открой опоры и балки" with answer "крайние" gives open
    ''' CreateLastPillarsBridge then open PlacementFixedBeams. The answer is normalized and
    ''' wrapper-stripped, so "крайние опоры пожалуйста" also works.
    ''' </summary>
    Friend Shared Function ResolveClarificationActions(originalText As String, answer As String) As BridgeVoiceAction()
        Dim normalized = Normalize(originalText)
        If Not IsSafeRequest(normalized) Then Return Array.Empty(Of BridgeVoiceAction)()
        Dim target = FindAmbiguousTarget(normalized)
        If target.Length = 0 Then Return Array.Empty(Of BridgeVoiceAction)()
        Dim commandId = ResolveClarificationAnswer(target, Normalize(answer))
        If commandId.Length = 0 Then Return Array.Empty(Of BridgeVoiceAction)()
        Dim actions As New List(Of BridgeVoiceAction)()
        Dim clarificationHandled = False
        For Each part In SplitActions(normalized)
            ' Only the first chunk naming the target is replaced, and it keeps its own close flag.
            ' FindAmbiguousTarget has already refused phrases with two ambiguous chunks.
            If Not clarificationHandled AndAlso ParseAmbiguousChunk(part) = target Then
                actions.Add(New BridgeVoiceAction(IsCloseChunk(part), commandId))
                clarificationHandled = True
                Continue For
            End If
            Dim closeTarget = ParseCloseChunk(part)
            If closeTarget.Length > 0 Then
                actions.Add(New BridgeVoiceAction(True, closeTarget))
                Continue For
            End If
            Dim openCommand = ParseOpenChunk(part)
            If openCommand.Length = 0 Then Return Array.Empty(Of BridgeVoiceAction)()
            actions.Add(New BridgeVoiceAction(False, openCommand))
        Next
        If Not clarificationHandled Then Return Array.Empty(Of BridgeVoiceAction)()
        ' Applies the same non-modal ordering rule as ResolveActions, after the answer has filled
        ' in its command.
        For i As Integer = 0 To actions.Count - 2
            If Not actions(i).IsClose AndAlso NonModalCommands.Contains(actions(i).CommandId) Then Return Array.Empty(Of BridgeVoiceAction)()
        Next
        Return actions.ToArray()
    End Function

    Private Shared Function ParseOpenChunk(chunk As String) As String
        Dim commandId As String = Nothing
        ' Exact lookup after stripping wrappers. Close verbs are not wrapper words, so a close
        ' chunk never matches here.
        If CommandAliases.TryGetValue(StripWrappers(chunk), commandId) Then Return commandId
        Return String.Empty
    End Function

    Private Shared Function ParseCloseChunk(chunk As String) As String
        chunk = StripLeadingPoliteWrappers(chunk)
        ' Needs at least one character after the verb. A bare "закрой" fails because Normalize has
        ' already trimmed trailing spaces.
        Dim match = Regex.Match(chunk, "^(?:закрой|закрыть|закрывай)\s+(.+)$")
        If Not match.Success Then Return String.Empty
        ' StripWrappers removes "окно", so "закрой окно" leaves an empty target and maps to the
        ' current-window sentinel.
        Dim target = StripWrappers(match.Groups(1).Value)
        If target = "" OrElse target = "текущее" OrElse target = "текущее окно" OrElse _
           target = "это" OrElse target = "это окно" Then
            Return CurrentWindowTarget
        End If
        Dim commandId As String = Nothing
        If CommandAliases.TryGetValue(target, commandId) Then Return commandId
        Return String.Empty
    End Function

    Private Shared Function StripWrappers(value As String) As String
        ' Splits on spaces only; Normalize has already collapsed other whitespace to single
        ' spaces.
        Dim items As New List(Of String)(value.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries))
        Do While items.Count > 0 AndAlso WrapperWords.Contains(items(0))
            items.RemoveAt(0)
        Loop
        ' Only these two words are trimmed from the end. Other wrapper words left at the end stay,
        ' and the alias lookup then fails.
        Do While items.Count > 0 AndAlso _
           (items(items.Count - 1) = "сейчас" OrElse items(items.Count - 1) = "пожалуйста")
            items.RemoveAt(items.Count - 1)
        Loop
        Return String.Join(" ", items)
    End Function

    ''' <summary>
    ''' Gives a target only when exactly one chunk is ambiguous; two such chunks, even naming the
    ''' same group, give empty. Other chunks are not checked here.
    ''' </summary>
    Private Shared Function FindAmbiguousTarget(text As String) As String
        Dim normalized = Normalize(text)
        If Not IsSafeRequest(normalized) Then Return String.Empty
        Dim ambiguousTarget = String.Empty
        Dim parts = SplitActions(normalized)
        For Each part In parts
            Dim target = ParseAmbiguousChunk(part)
            If target.Length = 0 Then Continue For
            If ambiguousTarget.Length > 0 Then Return String.Empty
            ambiguousTarget = target
        Next
        Return ambiguousTarget
    End Function

    ''' <summary>
    ''' Accepts the chunk with or without a close verb, so both "закрой опоры" and "открой опоры"
    ''' give "опоры". These three words are not CommandAliases keys, so ParseOpenChunk alone would
    ''' reject them.
    ''' </summary>
    Private Shared Function ParseAmbiguousChunk(chunk As String) As String
        chunk = StripLeadingPoliteWrappers(chunk)
        Dim closeMatch = Regex.Match(chunk, "^(?:закрой|закрыть|закрывай)\s+(.+)$")
        If closeMatch.Success Then chunk = closeMatch.Groups(1).Value
        Dim target = StripWrappers(chunk)
        If target = "опоры" OrElse target = "плиты" OrElse target = "конструктор" Then Return target
        Return String.Empty
    End Function

    Private Shared Function IsCloseChunk(chunk As String) As Boolean
        chunk = StripLeadingPoliteWrappers(chunk)
        Return Regex.IsMatch(chunk, "^(?:закрой|закрыть|закрывай)\s+")
    End Function

    ''' <summary>
    ''' Drops only filler words, not verbs or "окно", so a following close verb stays at the start
    ''' for the close regex.
    ''' </summary>
    Private Shared Function StripLeadingPoliteWrappers(value As String) As String
        Dim items As New List(Of String)(value.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries))
        Do While items.Count > 0 AndAlso _
           (items(0) = "можешь" OrElse items(0) = "можете" OrElse items(0) = "можно" OrElse _
            items(0) = "мне" OrElse items(0) = "пожалуйста" OrElse items(0) = "сейчас" OrElse _
            items(0) = "сначала")
            items.RemoveAt(0)
        Loop
        Return String.Join(" ", items)
    End Function

    ''' <summary>
    ''' Accepts the short answer or the full phrase. An answer that belongs to another group, such
    ''' as "балок" when the target is "опоры", returns empty.
    ''' </summary>
    Private Shared Function ResolveClarificationAnswer(target As String, answer As String) As String
        answer = StripWrappers(answer)
        Select Case target
            Case "опоры"
                If answer = "крайние" OrElse answer = "крайние опоры" Then Return "CreateLastPillarsBridge"
                If answer = "промежуточные" OrElse answer = "промежуточные опоры" Then Return "CreateMiddlePillarsBridge"
            Case "плиты"
                If answer = "переходные" OrElse answer = "переходные плиты" Then Return "BridgeTransitionSlabs"
                If answer = "монолитная" OrElse answer = "монолитную" OrElse answer = "монолитная плита" Then Return "BridgeCreateMonolithicSlab"
            Case "конструктор"
                If answer = "балок" OrElse answer = "конструктор балок" Then Return "BridgeElementDesigner"
                If answer = "стоек" OrElse answer = "конструктор стоек" Then Return "BridgeRackDesigner"
        End Select
        Return String.Empty
    End Function

    Private Shared Function SplitActions(normalized As String) As String()
        If normalized.Length = 0 Then Return Array.Empty(Of String)()
        ' Folds a comma that precedes a connector into a space. Otherwise the split would cut at
        ' both the comma and the connector, leave an empty chunk, and the phrase would be refused.
        normalized = Regex.Replace(normalized, ",\s*(?=(?:а\s+потом|а\s+затем|затем|потом)\b)", " ")
        ' Cuts at commas and at the whole words "а потом", "а затем", "затем", "потом" and "и".
        ' Any empty chunk, for example from a trailing "и", refuses the phrase.
        Dim parts = Regex.Split(normalized, "\s*(?:,|\bа\s+потом\b|\bа\s+затем\b|\bзатем\b|\bпотом\b|\bи\b)\s*", RegexOptions.CultureInvariant)
        If parts.Any(Function(item) String.IsNullOrWhiteSpace(item)) Then Return Array.Empty(Of String)()
        Return parts
    End Function

    Private Shared Function Normalize(text As String) As String
        If String.IsNullOrWhiteSpace(text) Then Return String.Empty
        ' Lowercasing and folding ё to е let one alias spelling cover both letters.
        Dim normalized = text.Trim().ToLowerInvariant().Replace("ё"c, "е"c)
        ' Removes only a trailing run of punctuation; commas and inner stops stay for
        ' SplitActions.
        normalized = Regex.Replace(normalized, "[.!?]+$", String.Empty)
        normalized = normalized.TrimEnd()
        ' "открой, пожалуйста, балки" becomes "открой пожалуйста балки". Without this step the
        ' commas would split off a lone "пожалуйста" chunk that matches no alias.
        normalized = Regex.Replace(normalized, ",\s*пожалуйста\s*,", " пожалуйста ")
        Return Regex.Replace(normalized, "\s+", " ")
    End Function

    Private Shared Function IsSafeRequest(normalized As String) As Boolean
        ' Refuses empty text, any digit, ';' or ':', and any phrase containing a negation or
        ' delete word as a separate word. For example, "не открывай балки" never resolves to an
        ' open.
        If normalized.Length = 0 OrElse Regex.IsMatch(normalized, "\d") OrElse Regex.IsMatch(normalized, "[;:]") Then Return False
        Return Not Regex.IsMatch(normalized, "(^|\s)(?:не|нет|удали|удалить|снеси|очисти)(\s|$)")
    End Function
End Class
