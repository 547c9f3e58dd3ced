' Validates a JSON turn plan returned by a language model against a fixed shape and allow-lists
' before any of it is used. TryCreatePlan first scans the raw text for repeated property names and
' then parses it. It then checks, in order, the root fields and version, each step through
' ValidateStep, the negation rule for window actions, and the reply with its source keys. Every
' failure, whether a FormatException thrown here or a parser exception, ends in one catch that
' returns False with a message and leaves plan as Nothing.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Friend NotInheritable Class BridgeVoiceTurnPlanner
    ''' <summary>
    ''' Window names that an open step may target; matching is ordinal, so the case must match
    ''' exactly.
    ''' </summary>
    Friend Shared ReadOnly OpenTargets As New HashSet(Of String)(StringComparer.Ordinal) From {
        "BridgeStructureParameters", "PlacementFixedBeams", "BridgeFences", "BridgeRoadPavement",
        "BridgeTransitionSlabs", "BridgeCreateMonolithicSlab", "CreateMonolitSetesBeams",
        "CreateMiddlePillarsBridge", "CreateLastPillarsBridge", "CreateConesPillars",
        "CreateBridgeStructure", "BridgeDeckClipStructure", "BridgeRotateStructure",
        "EditMirobexBridgeAppearance", "BridgeElementDesigner", "BridgeRackDesigner",
        "BridgeDrawingPlan", "BridgeDrawingGeneral", "BridgeDrawingDeckCrossSection",
        "CheckMirobexUpdates", "ActivateModule", "LoadMirobex", "BridgeDrawings",
        "BridgeSection", "BridgeHelp"
    }
    ''' <summary>
    ''' Close accepts every open target except LoadMirobex, plus the "*current*" name.
    ''' </summary>
    Friend Shared ReadOnly CloseTargets As HashSet(Of String) =
        New HashSet(Of String)(OpenTargets.
            Where(Function(value) value <> "LoadMirobex").
            Concat({"*current*"}),
                               StringComparer.Ordinal)
    ''' <summary>
    ''' Queries a plan may request; only beam_count_by_span takes an argument, and ValidateStep
    ''' checks it.
    ''' </summary>
    Friend Shared ReadOnly QueryTargets As New HashSet(Of String)(StringComparer.Ordinal) From {
        "bridge_summary", "beam_count_total", "beam_count_by_span"
    }
    ''' <summary>
    ''' Matches не only as a separate word: "не открывай" matches, while "нет" does not, because a
    ''' letter follows.
    ''' </summary>
    Private Shared ReadOnly SideEffectNegation As New Regex("\bне\b",
                                                            RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns True with a plan only when every check passes; when it returns False, errorMessage
    ''' holds the reason. availableSourceKeys lists the keys the reply may cite.
    ''' </summary>
    Friend Shared Function TryCreatePlan(userText As String,
                                         modelJson As String,
                                         availableSourceKeys As IEnumerable(Of String),
                                         ByRef plan As BridgeVoiceTurnPlan,
                                         ByRef errorMessage As String) As Boolean
        plan = Nothing
        errorMessage = String.Empty

        Try
            If String.IsNullOrWhiteSpace(modelJson) Then Throw New FormatException("Модель не вернула план.")
            ' Runs on the raw text because a parsed JObject holds one property per name, so a
            ' repeated key could no longer be seen after parsing.
            EnsureNoDuplicateProperties(modelJson)
            Dim root = JObject.Parse(modelJson)
            RequireExactProperties(root, New String() {"version", "steps", "reply"})
            ' The version must be the JSON integer 1. A value of 1.0 or "1" fails the type check,
            ' and an integer beyond the Int32 range makes CInt throw, which the catch also turns
            ' into False.
            If root("version") Is Nothing OrElse root("version").Type <> JTokenType.Integer OrElse CInt(root("version")) <> 1 Then Throw New FormatException("Неподдерживаемая версия плана.")
            Dim stepArray = TryCast(root("steps"), JArray)
            ' An empty steps array is allowed; more than eight steps rejects the whole plan.
            If stepArray Is Nothing OrElse stepArray.Count > 8 Then Throw New FormatException("Недопустимое число шагов.")
            Dim steps As New List(Of BridgeVoiceTurnStep)()
            For Each stepNode As JToken In stepArray
                Dim stepObject = TryCast(stepNode, JObject)
                If stepObject Is Nothing Then Throw New FormatException("Неверный шаг плана.")
                RequireExactProperties(stepObject, New String() {"kind", "target", "argument"})
                Dim kind = RequiredString(stepObject, "kind")
                Dim target = RequiredString(stepObject, "target")
                Dim argument = RequiredString(stepObject, "argument")
                ValidateStep(kind, target, argument)
                steps.Add(New BridgeVoiceTurnStep(kind, target, argument))
            Next
            ' This check covers the whole user text, not a single step. If any open or close step
            ' is present and the word appears anywhere, the plan is refused, while plans with only
            ' query, help or stop steps pass.
            If steps.Any(Function(value) value.Kind = "open" OrElse value.Kind = "close") AndAlso SideEffectNegation.IsMatch(If(userText, String.Empty)) Then
                Throw New FormatException("Отрицание запрещает действие с окном.")
            End If
            Dim replyObject = TryCast(root("reply"), JObject)
            If replyObject Is Nothing Then Throw New FormatException("Нет ответа помощника.")
            RequireExactProperties(replyObject, New String() {"text", "sourceKeys", "missingData"})
            Dim replyText = RequiredString(replyObject, "text")
            Dim missingDataValue = replyObject("missingData")
            If missingDataValue Is Nothing OrElse missingDataValue.Type <> JTokenType.Boolean Then Throw New FormatException("Неверный признак missingData.")
            Dim sourceArray = TryCast(replyObject("sourceKeys"), JArray)
            If sourceArray Is Nothing Then Throw New FormatException("Неверный список источников.")
            Dim sourceKeys As New List(Of String)()
            For Each valueNode As JToken In sourceArray
                If valueNode.Type <> JTokenType.String OrElse String.IsNullOrWhiteSpace(CStr(valueNode)) Then Throw New FormatException("Неверный источник.")
                sourceKeys.Add(CStr(valueNode))
            Next
            Dim missingData = CBool(missingDataValue)
            ' A null key list becomes an empty set, so any key the reply cites then fails the
            ' check below.
            Dim availableKeys = New HashSet(Of String)(If(availableSourceKeys, Enumerable.Empty(Of String)()), StringComparer.Ordinal)
            ' A reply that does not declare missing data must cite at least one key. When
            ' missingData is true, an empty list is allowed, but any keys given are still checked.
            If Not missingData AndAlso sourceKeys.Count = 0 Then Throw New FormatException("Ответ не привязан к данным.")
            If sourceKeys.Any(Function(value) Not availableKeys.Contains(value)) Then Throw New FormatException("Ответ ссылается на недоступные данные.")
            plan = New BridgeVoiceTurnPlan(
                steps,
                New BridgeVoiceGroundedReply(replyText, sourceKeys, missingData))
            Return True
        Catch ex As Exception
            errorMessage = If(String.IsNullOrWhiteSpace(ex.Message), "Неверный план помощника.", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Throws FormatException for any step outside the allow-lists; kinds and targets compare
    ''' ordinally. A help step checks only its target, so its argument is not limited.
    ''' </summary>
    Private Shared Sub ValidateStep(kind As String, target As String, argument As String)
        Select Case kind
            Case "open"
                If Not OpenTargets.Contains(target) OrElse argument.Length <> 0 Then Throw New FormatException("Запрещена команда открытия.")
            Case "close"
                If Not CloseTargets.Contains(target) OrElse argument.Length <> 0 Then Throw New FormatException("Запрещена команда закрытия.")
            Case "query"
                If Not QueryTargets.Contains(target) Then Throw New FormatException("Запрещён запрос к модели.")
                If target = "beam_count_by_span" Then
                    Dim spanNumber As Integer
                    ' The argument must parse as an integer above zero: "3" passes, while "0",
                    ' "-1" and "abc" are refused.
                    If Not Integer.TryParse(argument, spanNumber) OrElse spanNumber <= 0 Then
                        Throw New FormatException("Неверный номер пролёта.")
                    End If
                ElseIf argument.Length <> 0 Then
                    Throw New FormatException("Запрос не принимает аргумент.")
                End If
            Case "help"
                If target <> "catalog" Then Throw New FormatException("Запрещён раздел справки.")
            Case "stop"
                If target.Length <> 0 OrElse argument.Length <> 0 Then Throw New FormatException("Неверная команда остановки.")
            Case Else
                Throw New FormatException("Неизвестный тип шага.")
        End Select
    End Sub

    ''' <summary>
    ''' Requires a JSON string token, so a number or null in the field is refused rather than
    ''' converted; an empty string is accepted.
    ''' </summary>
    Private Shared Function RequiredString(value As JObject, name As String) As String
        Dim item = value(name)
        If item Is Nothing OrElse item.Type <> JTokenType.String Then Throw New FormatException("Неверное поле " & name & ".")
        Return CStr(item)
    End Function

    ''' <summary>
    ''' Duplicates were already rejected, so equal counts plus every actual name being expected
    ''' means the names match exactly. An object with only kind and target fails because 2 differs
    ''' from 3.
    ''' </summary>
    Private Shared Sub RequireExactProperties(value As JObject, names As IEnumerable(Of String))
        Dim expected = New HashSet(Of String)(names, StringComparer.Ordinal)
        Dim actual = value.Properties().Select(Function(item) item.Name).ToArray()
        If actual.Length <> expected.Count OrElse actual.Any(Function(name) Not expected.Contains(name)) Then Throw New FormatException("Объект JSON содержит недопустимые поля.")
    End Sub

    ''' <summary>
    ''' Keeps one name set per open object on a stack, so a name may repeat in sibling or nested
    ''' objects but not within one object. Arrays push nothing, so each object inside an array gets
    ''' its own set. Malformed JSON makes JsonTextReader throw, and the exception reaches the
    ''' caller's catch.
    ''' </summary>
    Friend Shared Sub EnsureNoDuplicateProperties(json As String)
        Using reader As New JsonTextReader(New StringReader(json))
            Dim objects As New Stack(Of HashSet(Of String))()
            While reader.Read()
                If reader.TokenType = JsonToken.StartObject Then
                    objects.Push(New HashSet(Of String)(StringComparer.Ordinal))
                ElseIf reader.TokenType = JsonToken.EndObject Then
                    If objects.Count = 0 Then Throw New FormatException("Неверный JSON.")
                    objects.Pop()
                ElseIf reader.TokenType = JsonToken.PropertyName Then
                    If objects.Count = 0 OrElse Not objects.Peek().Add(CStr(reader.Value)) Then Throw New FormatException("В JSON повторяется имя поля.")
                End If
            End While
            If objects.Count <> 0 Then Throw New FormatException("Незакрытый JSON объект.")
        End Using
    End Sub
End Class
