' Talks to two local HTTP inference servers through clients made by the runtime host. One server
' turns a WAV file into text. The other turns a system prompt plus chat history into a JSON turn
' plan. BuildPlanRequest builds a chat-completion body whose response_format carries a JSON
' schema, so the model's output is held to a versioned object with up to eight typed steps and a
' reply. CompletePlanAsync sends that body and returns the message content with any Markdown code
' fence removed. Both calls throw on a non-success status, putting the server's body in the
' message.
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports Newtonsoft.Json.Linq

Friend NotInheritable Class BridgeVoiceLocalInference
    Implements IDisposable

    Private ReadOnly _llama As HttpClient
    Private ReadOnly _whisper As HttpClient

    ''' <summary>
    ''' The relative paths posted to later resolve against these clients' base addresses, so each
    ''' client must already have one. This instance owns both clients and releases them in Dispose.
    ''' </summary>
    Friend Sub New(host As BridgeVoiceLocalRuntimeHost)
        _llama = host.CreateLlamaClient()
        _whisper = host.CreateWhisperClient()
    End Sub

    Friend Shared Function BuildPlanRequest(systemPrompt As String,
                                            messages As JArray) As JObject
        ' The system message always comes first. A null prompt is sent as empty content. Null
        ' messages send only the system message. Each caller message is deep-cloned before it is
        ' added, so the caller's array is not changed.
        Dim chatMessages = New JArray From {
            New JObject From {
                {"role", "system"},
                {"content", If(systemPrompt, String.Empty)}
            }
        }
        If messages IsNot Nothing Then
            For Each message In messages
                chatMessages.Add(message.DeepClone())
            Next
        End If

        ' Each branch fixes kind to one constant and limits target to an enum. Under oneOf, a step
        ' must match exactly one branch. The three query branches differ only by target and
        ' argument rule. The help branch takes any string argument, and the stop branch's target
        ' must be the empty string.
        Dim branches = New JArray
        ' OrderBy gives the enum a fixed order, whatever order the target collection yields.
        branches.Add(StepBranch("open", BridgeVoiceTurnPlanner.OpenTargets.OrderBy(Function(value) value), EmptyArgumentSchema()))
        branches.Add(StepBranch("close", BridgeVoiceTurnPlanner.CloseTargets.OrderBy(Function(value) value), EmptyArgumentSchema()))
        branches.Add(StepBranch("query", {"bridge_summary"}, EmptyArgumentSchema()))
        branches.Add(StepBranch("query", {"beam_count_total"}, EmptyArgumentSchema()))
        ' Only this query takes a real argument: a positive integer string with no leading zero.
        ' For example, "3" and "12" match, while "0" and "03" are rejected.
        branches.Add(StepBranch("query", {"beam_count_by_span"}, New JObject From {
            {"type", "string"},
            {"pattern", "^[1-9][0-9]*$"}
        }))
        branches.Add(StepBranch("help", {"catalog"}, New JObject From {{"type", "string"}}))
        branches.Add(StepBranch("stop", {String.Empty}, EmptyArgumentSchema()))

        ' maxItems equals the key count (4), and uniqueItems is true, so a reply can cite each key
        ' at most once.
        Dim sourceKeys = New JArray("assistant.capabilities", "bridge.summary", "bridge.beams", "help.catalog")
        Dim replySchema = New JObject From {
            {"type", "object"},
            {"additionalProperties", False},
            {"required", New JArray("text", "sourceKeys", "missingData")},
            {"properties", New JObject From {
                {"text", New JObject From {
                    {"type", "string"},
                    {"minLength", 1}
                }},
                {"sourceKeys", New JObject From {
                    {"type", "array"},
                    {"maxItems", sourceKeys.Count},
                    {"items", New JObject From {
                        {"type", "string"},
                        {"enum", sourceKeys}
                    }},
                    {"uniqueItems", True}
                }},
                {"missingData", New JObject From {{"type", "boolean"}}}
            }}
        }
        ' version must be exactly the integer 1.
        Dim responseSchema = New JObject From {
            {"type", "object"},
            {"additionalProperties", False},
            {"required", New JArray("version", "steps", "reply")},
            {"properties", New JObject From {
                {"version", New JObject From {
                    {"type", "integer"},
                    {"const", 1}
                }},
                {"steps", New JObject From {
                    {"type", "array"},
                    {"maxItems", 8},
                    {"items", New JObject From {
                        {"oneOf", branches}
                    }}
                }},
                {"reply", replySchema}
            }}
        }

        ' Streaming is off, so the whole completion arrives in one JSON body that
        ' CompletePlanAsync can parse. The low temperature keeps plans close to deterministic.
        Return New JObject From {
            {"model", "Qwen3-4B-Q4_K_M.gguf"},
            {"messages", chatMessages},
            {"temperature", 0.1},
            {"max_tokens", 1200},
            {"stream", False},
            {"response_format", New JObject From {
                {"type", "json_object"},
                {"schema", responseSchema}
            }}
        }
    End Function

    Private Shared Function StepBranch(kind As String,
                                       targets As IEnumerable(Of String),
                                       argumentSchema As JObject) As JObject
        Return New JObject From {
            {"type", "object"},
            {"additionalProperties", False},
            {"required", New JArray("kind", "target", "argument")},
            {"properties", New JObject From {
                {"kind", New JObject From {
                    {"type", "string"},
                    {"const", kind}
                }},
                {"target", New JObject From {
                    {"type", "string"},
                    {"enum", New JArray(CObj(targets))}
                }},
                {"argument", argumentSchema}
            }}
        }
    End Function

    ''' <summary>
    ''' The only allowed argument value is the empty string.
    ''' </summary>
    Private Shared Function EmptyArgumentSchema() As JObject
        Return New JObject From {
            {"type", "string"},
            {"enum", New JArray(CObj(String.Empty))}
        }
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _llama.Dispose()
        _whisper.Dispose()
    End Sub

    Friend Async Function TranscribeAsync(wavPath As String,
                                          Optional cancellationToken As Threading.CancellationToken = Nothing) As Task(Of String)
        ' The form has three parts: the audio under "file", a request for a JSON response, and a
        ' fixed Russian language code.
        Using content As New MultipartFormDataContent()
            Using stream = File.OpenRead(wavPath)
                Using audio As New StreamContent(stream)
                    audio.Headers.ContentType = New MediaTypeHeaderValue("audio/wav")
                    content.Add(audio, "file", "speech.wav")
                    content.Add(New StringContent("json"), "response_format")
                    content.Add(New StringContent("ru"), "language")

                    Using response = Await _whisper.PostAsync("inference", content, cancellationToken)
                        ' The body is read before the status is checked, so the server's error
                        ' text ends up in the exception.
                        Dim json = Await response.Content.ReadAsStringAsync()
                        cancellationToken.ThrowIfCancellationRequested()
                        If Not response.IsSuccessStatusCode Then
                            Throw New InvalidOperationException("Распознавание речи: " & json)
                        End If

                        ' If the text field is missing, this returns an empty string rather than
                        ' Nothing.
                        Return If(JObject.Parse(json).Value(Of String)("text"), String.Empty).Trim()
                    End Using
                End Using
            End Using
        End Using
    End Function

    Friend Async Function CompletePlanAsync(systemPrompt As String,
                                            messages As JArray,
                                            Optional cancellationToken As Threading.CancellationToken = Nothing) As Task(Of String)
        Dim request = BuildPlanRequest(systemPrompt, messages)
        Using content As New StringContent(request.ToString(Newtonsoft.Json.Formatting.None), Encoding.UTF8, "application/json")
            Using response = Await _llama.PostAsync("v1/chat/completions", content, cancellationToken)
                Dim json = Await response.Content.ReadAsStringAsync()
                cancellationToken.ThrowIfCancellationRequested()
                If Not response.IsSuccessStatusCode Then
                    Throw New InvalidOperationException("Локальная языковая модель: " & json)
                End If

                ' A missing or JSON-null content field counts as no answer at all.
                Dim contentToken = JObject.Parse(json).SelectToken("choices[0].message.content")
                If contentToken Is Nothing OrElse contentToken.Type = JTokenType.Null Then
                    Throw New InvalidDataException("Локальная модель не вернула ответ.")
                End If

                Dim result = CStr(contentToken).Trim()
                ' Removes a fence the model may add despite the schema. Example:
                ' "```json\n{…}\n```" loses everything up to the first newline, giving "{…}\n```".
                ' It is then cut at the last fence, giving "{…}\n", and trimmed. If there is no
                ' newline, IndexOf gives -1, so the Substring keeps the whole string. The last
                ' fence is then the opening one, at position 0.
                If result.StartsWith("```", StringComparison.Ordinal) Then
                    result = result.Substring(result.IndexOf(ChrW(10)) + 1)
                    Dim index = result.LastIndexOf("```", StringComparison.Ordinal)
                    If index >= 0 Then
                        result = result.Substring(0, index)
                    End If
                End If
                Return result.Trim()
            End Using
        End Using
    End Function
End Class
