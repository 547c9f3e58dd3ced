' Runs a local voice assistant for the module. Toggling it on checks and starts a local runtime,
' then loops: record from the microphone, transcribe, ask a local model for a JSON plan of steps,
' run those steps against module windows and the current bridge snapshot, and speak the reply.
' Every asynchronous continuation re-checks a generation counter and the session token, so work
' left over from a stopped or restarted session drops out without effect. SpeakAsync ends by
' calling BeginListening, which closes the loop; StopAssistant breaks it by cancelling, disposing
' the runtime objects and bumping the generation. A bridge-choice dialogue keeps a pending
' question and context stamps across turns.
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports Newtonsoft.Json.Linq

Namespace RopExample1
    ''' <summary>
    ''' Links the module toggle button to the local parsing, listening, and speaking pipeline.
    ''' </summary>
    Friend NotInheritable Class BridgeVoiceLocalController
        Implements IDisposable

        Private ReadOnly _owner As RopExample1Module
        ''' <summary>
        ''' Hidden control whose handle is created in the constructor; BeginInvoke on it posts work
        ''' to the thread that built this controller, and destroying its handle stops the assistant.
        ''' </summary>
        Private ReadOnly _ui As New Control()
        Private ReadOnly _runtimeManager As New BridgeVoiceRuntimeManager()
        Private ReadOnly _history As New BridgeVoiceConversationHistory(12, 6000)
        Private ReadOnly _microphone As New BridgeVoiceMicrophone()
        ''' <summary>
        ''' Allows one synthesis and playback at a time, so two replies spoken close together play
        ''' one after the other rather than overlapping.
        ''' </summary>
        Private ReadOnly _speechGate As New SemaphoreSlim(1, 1)
        Private _host As BridgeVoiceLocalRuntimeHost
        Private _inference As BridgeVoiceLocalInference
        Private _speech As BridgeVoiceSileroClient
        Private _cancellation As CancellationTokenSource
        Private _recordingCancellation As CancellationTokenSource
        Private _recordingTask As Task(Of String)
        ''' <summary>
        ''' Player of the reply now sounding, kept so StopAssistant can stop playback from outside
        ''' the playback thread.
        ''' </summary>
        Private _currentPlayer As System.Media.SoundPlayer
        Private _enabled As Boolean
        ''' <summary>
        ''' Session counter, raised on every start and stop; async work captures it and IsCurrent
        ''' rejects the work once the counter has moved on.
        ''' </summary>
        Private _generation As Integer
        ''' <summary>
        ''' True while a record-and-transcribe task is running; BeginListening checks it so only one
        ''' recording runs at a time.
        ''' </summary>
        Private _listening As Boolean
        ''' <summary>
        ''' True while a plugin command launched by an open step is executing; open steps of other
        ''' plans handled in the meantime are queued instead of run.
        ''' </summary>
        Private _commandRunning As Boolean
        Private _selectedBridgeId As String
        ''' <summary>
        ''' Question held back while the user is asked which bridge to use; _pendingBridgeStamp is
        ''' the context stamp of the bridge list that question was asked against.
        ''' </summary>
        Private _pendingBridgeQuestion As String
        Private _pendingBridgeStamp As String
        Private _contextStamp As String
        ''' <summary>
        ''' Rest of a plan whose open step arrived while another command was running; the running
        ''' open step executes it once its command returns.
        ''' </summary>
        Private _queuedPlan As BridgeVoiceTurnPlan
        Private _disposed As Boolean

        Friend Sub New(owner As RopExample1Module)
            _owner = owner
            ' The handle has to exist before BeginInvoke or HandleDestroyed can work.
            _ui.CreateControl()
            AddHandler _ui.HandleDestroyed, AddressOf UiDestroyed
            ' Process exit and domain unload dispose the controller, so the runtime host and other
            ' owned objects are released even without an explicit Dispose.
            AddHandler System.AppDomain.CurrentDomain.ProcessExit, AddressOf DomainStopping
            AddHandler System.AppDomain.CurrentDomain.DomainUnload, AddressOf DomainStopping
        End Sub

        Friend Sub StopAssistant()
            ' Clearing _enabled and raising _generation first makes IsCurrent false for every task
            ' still in flight, so none of them acts on objects released below.
            _enabled = False
            _generation += 1
            _listening = False
            _commandRunning = False
            _queuedPlan = Nothing
            ' Cancelling the recording token first ends the microphone task; the session token
            ' below also reaches it through the linked source.
            CancelAndDispose(_recordingCancellation)
            _recordingCancellation = Nothing
            _recordingTask = Nothing
            CancelAndDispose(_cancellation)
            _cancellation = Nothing
            Try
                ' Stop may be called from this thread while PlaySync runs on a pool thread; errors
                ' from stopping are ignored because the session is ending anyway.
                If _currentPlayer IsNot Nothing Then _currentPlayer.Stop()
            Catch ex As Exception
            End Try
            _currentPlayer = Nothing
            _inference?.Dispose()
            _inference = Nothing
            _speech?.Dispose()
            _speech = Nothing
            _host?.Dispose()
            _host = Nothing
            ' The microphone is a read-only field, so it is disposed here but the same instance is
            ' used by the next session.
            _microphone.Dispose()
            _history.Clear()
            ' Forgets the chosen bridge and any pending choice, so a new session starts without a
            ' selection.
            ResetBridgeChoice()
        End Sub

        Private Sub BeginListening()
            ' Does nothing if the assistant is off, a recording is already running, or the runtime
            ' has not finished starting (no inference object or no session token yet).
            If _enabled AndAlso Not _listening AndAlso _inference IsNot Nothing AndAlso _cancellation IsNot Nothing Then
                _listening = True
                Dim expectedGeneration = _generation
                Dim sessionToken = _cancellation.Token
                ' Linked to the session token, so either StopRecordingAsync (cancels this source)
                ' or StopAssistant (cancels the session) ends the recording.
                Dim recordingSource = CancellationTokenSource.CreateLinkedTokenSource(sessionToken)
                _recordingCancellation = recordingSource
                _recordingTask = RecordAndTranscribeAsync(_runtimeManager.LoadRoot(), recordingSource.Token)
                ' Not awaited: the continuation reports failures itself and decides whether to
                ' listen again or handle the recognised text.
                CompleteListeningAsync(_recordingTask, recordingSource, expectedGeneration, sessionToken)
            End If
        End Sub

        ''' <summary>
        ''' Fallback reply used when executing the plan set no text; the checks are tried in order,
        ''' so missing data wins over everything, and a plan needing fresh facts is answered with
        ''' the bridge summary of the snapshot passed in.
        ''' </summary>
        Private Function GroundedReply(plan As BridgeVoiceTurnPlan, snapshot As BridgeVoiceContextSnapshot) As String
            If plan.Reply.MissingData Then Return "Для ответа недостаточно данных в текущей модели моста."
            If BridgeVoiceReplyPolicy.RequiresFreshBridgeFacts(plan) Then Return QueryAnswer(New BridgeVoiceTurnStep("query", "bridge_summary", String.Empty), snapshot)
            If plan.Steps.Any(Function(item) item.Kind = "open" OrElse item.Kind = "close") Then Return "Команда выполнена."
            If plan.Reply.SourceKeys.Contains("help.catalog") Then Return "Я могу найти раздел локальной справки, открыть или закрыть окно модуля и ответить по данным текущего моста."
            If plan.Reply.SourceKeys.Contains("assistant.capabilities") Then Return "Я могу открывать и закрывать окна модуля, читать фактические балки и находить разделы локальной справки."
            Return "Запрос обработан."
        End Function

        Private Function RefreshExecutionSnapshot(previous As BridgeVoiceContextSnapshot) As BridgeVoiceContextSnapshot
            Dim snapshot = _owner.CreateVoiceSnapshot()
            ' When the bridge model changed between snapshots, the selected bridge id may name a
            ' bridge that no longer exists or is different, so the choice is dropped.
            If previous IsNot Nothing AndAlso Not String.Equals(previous.ContextStamp, snapshot.ContextStamp, StringComparison.Ordinal) Then ResetBridgeChoice()
            Return snapshot
        End Function

        ''' <summary>
        ''' Picks the selected bridge by id (case-insensitive); with no selection but exactly one
        ''' bridge, that bridge is used; with several and no selection, the user is asked to choose.
        ''' </summary>
        Private Function QueryAnswer(stepValue As BridgeVoiceTurnStep, snapshot As BridgeVoiceContextSnapshot) As String
            Dim bridge = snapshot.Bridges.FirstOrDefault(Function(item) String.Equals(item.Id, _selectedBridgeId, StringComparison.OrdinalIgnoreCase))
            If bridge Is Nothing AndAlso snapshot.Bridges.Count = 1 Then bridge = snapshot.Bridges(0)
            If bridge Is Nothing Then Return "Выберите мост, чтобы прочитать его данные."
            If stepValue.Target = "beam_count_total" Then Return "В мосту " & bridge.Name & " количество построенных 3D-балок: " & bridge.Beams.Total.ToString(System.Globalization.CultureInfo.CurrentCulture) & "."
            If stepValue.Target = "beam_count_by_span" Then
                ' Integer.Parse throws on an argument that is not a plain integer; the exception
                ' reaches HandleTextAsync, which speaks a diagnostic. Example: argument "2" gives
                ' span 2; if BySpan has no entry for span 2 the reply reports 0 beams.
                Dim spanNumber = Integer.Parse(stepValue.Argument, System.Globalization.CultureInfo.InvariantCulture)
                Dim span = bridge.Beams.BySpan.FirstOrDefault(Function(item) item.SpanNumber = spanNumber)
                Return "В пролёте " & spanNumber.ToString(System.Globalization.CultureInfo.CurrentCulture) & " построено 3D-балок: " & If(span Is Nothing, 0, span.Count).ToString(System.Globalization.CultureInfo.CurrentCulture) & "."
            End If
            ' bridge_summary and any other target fall through to this summary of span count and
            ' total beam count.
            Return "Мост " & bridge.Name & ": пролётов по сохранённым параметрам — " & bridge.SpanCount.ToString(System.Globalization.CultureInfo.CurrentCulture) & ", построенных 3D-балок — " & bridge.Beams.Total.ToString(System.Globalization.CultureInfo.CurrentCulture) & "."
        End Function

        ''' <summary>
        ''' Returns a task that completes once the UI thread reaches a callback posted now, i.e.
        ''' after messages already queued there have run; it is cancelled if the session is stale or
        ''' the token fires, either before posting or when the callback runs.
        ''' </summary>
        Private Function ContinueOnUiQueueAsync(generation As Integer, token As CancellationToken) As Task
            Dim completion = New TaskCompletionSource(Of Boolean)()
            If Not IsCurrent(generation, token) Then
                completion.SetCanceled()
                Return completion.Task
            End If
            ' The registration ends the wait on cancellation even if the posted callback never
            ' runs; the continuation below disposes it once the task finishes either way.
            Dim registration = token.Register(Sub() completion.TrySetCanceled())
            completion.Task.ContinueWith(Sub(ignored) registration.Dispose(), TaskScheduler.Default)
            Try
                _ui.BeginInvoke(New Action(Sub()
                                               If IsCurrent(generation, token) Then
                                                   completion.TrySetResult(True)
                                               Else
                                                   completion.TrySetCanceled()
                                               End If
                                           End Sub))
            Catch ex As Exception
                completion.TrySetException(ex)
            End Try
            Return completion.Task
        End Function

        ''' <summary>
        ''' Keeps steps from startIndex onward, including the step at startIndex, with the original
        ''' reply. Example: a plan with steps open A, open B, query and startIndex 1 gives open B,
        ''' query.
        ''' </summary>
        Private Shared Function RemainingPlan(plan As BridgeVoiceTurnPlan, startIndex As Integer) As BridgeVoiceTurnPlan
            Return New BridgeVoiceTurnPlan(plan.Steps.Skip(startIndex), plan.Reply)
        End Function

        Private Function IsCurrent(generation As Integer, token As CancellationToken) As Boolean
            ' The disposed check comes first, so nothing continues after Dispose even though
            ' Dispose itself runs StopAssistant.
            Return Not _disposed AndAlso BridgeVoiceSessionPolicy.IsCurrent(_enabled, _generation, generation, token.IsCancellationRequested)
        End Function

        Private Sub ResetChoiceWhenContextChanges(snapshot As BridgeVoiceContextSnapshot)
            ' On the first snapshot there is no stamp to compare, so this only records the stamp.
            ' A pending choice is left for HandleTextAsync, which compares its own stamp and tells
            ' the user the list changed.
            If _pendingBridgeQuestion Is Nothing AndAlso _contextStamp IsNot Nothing AndAlso Not String.Equals(_contextStamp, snapshot.ContextStamp, StringComparison.Ordinal) Then ResetBridgeChoice()
            ' ResetBridgeChoice clears _contextStamp as well, so this line records the new stamp
            ' after a reset.
            _contextStamp = snapshot.ContextStamp
        End Sub

        Private Sub ResetBridgeChoice()
            _selectedBridgeId = Nothing
            _pendingBridgeQuestion = Nothing
            _pendingBridgeStamp = Nothing
            _contextStamp = Nothing
        End Sub

        ''' <summary>
        ''' Cancel throws ObjectDisposedException if the source was already disposed, as
        ''' CompleteListeningAsync and StopRecordingAsync do with the recording source; that case is
        ''' ignored.
        ''' </summary>
        Private Shared Sub CancelAndDispose(source As CancellationTokenSource)
            If source Is Nothing Then Return
            Try
                source.Cancel()
            Catch ex As ObjectDisposedException
            End Try
            source.Dispose()
        End Sub

        Private Sub UiDestroyed(sender As Object, e As EventArgs)
            ' Only stops the session; the controller stays usable and can be toggled on again.
            StopAssistant()
        End Sub

        Private Sub DomainStopping(sender As Object, e As EventArgs)
            Dispose()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Repeat calls return here, so the handlers registered in the constructor are removed
            ' only once.
            If _disposed Then Return
            StopAssistant()
            ' Set after StopAssistant, so StopAssistant runs while IsCurrent still checks
            ' normally; from here on IsCurrent is always false.
            _disposed = True
            RemoveHandler System.AppDomain.CurrentDomain.ProcessExit, AddressOf DomainStopping
            RemoveHandler System.AppDomain.CurrentDomain.DomainUnload, AddressOf DomainStopping
            RemoveHandler _ui.HandleDestroyed, AddressOf UiDestroyed
            _ui.Dispose()
            ' Disposing the gate makes a later WaitAsync or Release throw ObjectDisposedException,
            ' which SpeakAsync catches.
            _speechGate.Dispose()
        End Sub

        ''' <summary>
        ''' Turns the user's answer into a zero-based index into choices, or a negative value when
        ''' it can't. Trimming, lowercasing and replacing ё with е let spoken variants match.
        ''' Example with three bridges: "2" gives 1; "второй" gives 1; "5" fails the number and word
        ''' checks and falls back to the name search.
        ''' </summary>
        Private Shared Function ChoiceIndex(text As String, choices As IList(Of BridgeVoiceBridgeSnapshot)) As Integer
            Dim value = If(text, String.Empty).Trim().ToLowerInvariant().Replace("ё"c, "е"c)
            Dim number As Integer
            If Integer.TryParse(value, number) AndAlso number > 0 AndAlso number <= choices.Count Then Return number - 1
            ' Ordinal words for one to ten, written with е, to match the normalised text; an index
            ' beyond the number of choices falls through to the name search.
            Dim ordinary = Array.IndexOf({"первый", "второй", "третий", "четвертый", "пятый", "шестой", "седьмой", "восьмой", "девятый", "десятый"}, value)
            If ordinary >= 0 AndAlso ordinary < choices.Count Then Return ordinary
            Return BridgeVoiceModelQuery.FindUniqueNameIndex(choices.Select(Function(item) item.Name), value)
        End Function

        ''' <summary>
        ''' Substring tests on word stems, so inflected forms such as plurals or case endings also
        ''' match; both spellings of the span stem are checked.
        ''' </summary>
        Private Shared Function LooksLikeBridgeQuestion(text As String) As Boolean
            Dim value = If(text, String.Empty).ToLowerInvariant()
            Return value.Contains("мост") OrElse value.Contains("бал") OrElse value.Contains("пролет") OrElse value.Contains("пролёт")
        End Function

        ''' <summary>
        ''' Instructions to the local model, in Russian. They fix the JSON shape that TryCreatePlan
        ''' expects, list the command ids that open and close steps pass to the plugin host, and
        ''' name the query targets and source keys that QueryAnswer and GroundedReply check. Step
        ''' kinds listed here match the cases in ExecutePlanAsync.
        ''' </summary>
        Private Shared Function SystemPrompt() As String
            Return "Ты локальный голосовой помощник Mirobex для проектирования мостов. " &
                   "Преобразуй последнюю текущую реплику в упорядоченные шаги JSON; предыдущие реплики используй только как историю. " & ChrW(10) &
                   "Форма результата: {""version"":1,""steps"":[{""kind"":""open|close|query|help|stop"",""target"":""id из каталога"",""argument"":""строка""}],""reply"":{""text"":""ответ"",""sourceKeys"":[""ключ""],""missingData"":false}}. " &
                   "Не используй поля commandId, description или response. " & ChrW(10) &
                   "Поле argument всегда строка. Для open, close, bridge_summary и beam_count_total это пустая строка. Для beam_count_by_span это строка с положительным номером пролёта. " & ChrW(10) &
                   "Русский каталог окон и command id:" & ChrW(10) &
                   "BridgeStructureParameters — параметры моста, параметры сооружения;" & ChrW(10) &
                   "PlacementFixedBeams — балки, расстановка балок, создать балки;" & ChrW(10) &
                   "BridgeFences — ограждения, ограждение;" & ChrW(10) &
                   "BridgeRoadPavement — дорожная одежда, покрытие;" & ChrW(10) &
                   "BridgeTransitionSlabs — переходные плиты;" & ChrW(10) &
                   "BridgeCreateMonolithicSlab — монолитная плита;" & ChrW(10) &
                   "CreateMonolitSetesBeams — участки омоноличивания, омоноличивание, омоналичивание;" & ChrW(10) &
                   "CreateMiddlePillarsBridge — промежуточные опоры, промежуточная опора;" & ChrW(10) &
                   "CreateLastPillarsBridge — крайние опоры, крайняя опора, устои;" & ChrW(10) &
                   "CreateConesPillars — конусы;" & ChrW(10) &
                   "CreateBridgeStructure — создать сооружение, построить мост;" & ChrW(10) &
                   "BridgeDeckClipStructure — обрезка сооружения, обрезать мост;" & ChrW(10) &
                   "BridgeRotateStructure — поворот сооружения, повернуть мост;" & ChrW(10) &
                   "EditMirobexBridgeAppearance — оформление моста, оформление плана, внешний вид;" & ChrW(10) &
                   "BridgeElementDesigner — конструктор балок, конструктор элемента;" & ChrW(10) &
                   "BridgeRackDesigner — конструктор стоек;" & ChrW(10) &
                   "BridgeDrawingPlan — чертёж плана моста, план моста;" & ChrW(10) &
                   "BridgeDrawingGeneral — чертёж общего вида, общий вид;" & ChrW(10) &
                   "BridgeDrawingDeckCrossSection — чертёж поперечного сечения полотна, поперечник полотна;" & ChrW(10) &
                   "CheckMirobexUpdates — обновления, проверить обновления;" & ChrW(10) &
                   "ActivateModule — активация лицензии, активировать лицензию;" & ChrW(10) &
                   "LoadMirobex — настройка программы, загрузить настройки;" & ChrW(10) &
                   "BridgeDrawings — чертежи, меню чертежей;" & ChrW(10) &
                   "BridgeSection — сечение моста, разместить сечение;" & ChrW(10) &
                   "BridgeHelp — справка, помощь." & ChrW(10) &
                   "Фраза 'оформление плана' всегда означает только EditMirobexBridgeAppearance, а не чертёж плана и не конструктор балок. " &
                   "Например, 'открою оформление плана' даёт один шаг open EditMirobexBridgeAppearance. " & ChrW(10) &
                   "Для close используй тот же id окна; 'закрой окно' или 'закрой текущее окно' означает *current*. LoadMirobex закрывать нельзя. " & ChrW(10) &
                   "Запрос общего описания моста: query bridge_summary. Любой вопрос 'сколько балок' без конкретного пролёта, включая 'сколько балок внутри', даёт query beam_count_total. " &
                   "'Сколько балок в первом пролёте': query beam_count_by_span с argument '1'. Слова первый, второй и далее преобразуй в цифру. " & ChrW(10) &
                   "Вопрос о возможностях использует assistant.capabilities; сведения о мосте bridge.summary; фактические 3D-балки bridge.beams; справка help.catalog. " &
                   "sourceKeys — массив отдельных строк, никогда не соединяй ключи символом |. " & ChrW(10) &
                   "Сохраняй порядок составной команды: 'закрой балки и открой ограждения' даёт close PlacementFixedBeams, затем open BridgeFences. " &
                   "Для справочного поиска используй help catalog и текст запроса в argument. Для остановки помощника используй stop с пустыми target и argument. " & ChrW(10) &
                   "Не выдумывай id, не передавай id моста в argument, не создавай команды удаления. " &
                   "При любом запрете с 'не' не добавляй open или close. Пользуйся только свежим снимком; actualBeam* — только фактические уникальные 3D-балки. Если данных нет, missingData=true."
        End Function

        ''' <summary>
        ''' Async Sub so it can be called from a button handler; it catches its own exceptions
        ''' because nothing awaits it. A second call while the assistant is on turns it off.
        ''' </summary>
        Friend Async Sub Toggle()
            Dim startedGeneration = -1
            Try
                If _enabled Then
                    StopAssistant()
                    Return
                End If
                Dim root = _runtimeManager.LoadRoot()
                Dim reason As String = Nothing
                ' When the runtime is not ready, the setup dialog gets one chance to prepare it;
                ' after that the reason is shown and the assistant stays off.
                If Not _runtimeManager.IsReady(root, reason) Then
                    Using setup As New BridgeVoiceSetupDialog(_runtimeManager)
                        setup.ShowDialog()
                    End Using
                    root = _runtimeManager.LoadRoot()
                    If Not _runtimeManager.IsReady(root, reason) Then
                        MessageBox.Show(reason & Environment.NewLine & "Остальные команды Mirobex продолжают работать.", "Голосовой помощник", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Return
                    End If
                End If

                _enabled = True
                ' A new generation and a new token source mark a new session; each await below is
                ' followed by IsCurrent because the user can toggle off while the runtime is
                ' starting.
                _generation += 1
                _cancellation = New CancellationTokenSource()
                Dim generation = _generation
                Dim token = _cancellation.Token
                ' Records which session this call started, so the Catch below can tell a failure
                ' of this session from one left over after a later stop or restart.
                startedGeneration = generation
                Await _runtimeManager.VerifyPreparedRuntimeAsync(root, Nothing, token)
                If Not IsCurrent(generation, token) Then Return
                _host = New BridgeVoiceLocalRuntimeHost(root)
                Await _host.StartAsync(token)
                If Not IsCurrent(generation, token) Then Return
                _inference = New BridgeVoiceLocalInference(_host)
                _speech = New BridgeVoiceSileroClient(root)
                ' SpeakAsync ends by calling BeginListening, so the greeting also starts the first
                ' recording.
                Await SpeakAsync("Голосовой помощник включён.", generation, token)
            Catch ex As OperationCanceledException
            Catch ex As Exception
                ' A newer generation means the session was stopped or replaced while this call was
                ' waiting; its failure is dropped so it does not stop the new session. -1 means
                ' the failure came before the session began, so the assistant is stopped and the
                ' error shown.
                If startedGeneration >= 0 AndAlso startedGeneration <> _generation Then
                    Return
                End If
                StopAssistant()
                MessageBox.Show("Локальный голосовой помощник недоступен: " & ex.Message & Environment.NewLine & "Остальные команды Mirobex продолжают работать.", "Голосовой помощник", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Try
        End Sub

        Private Async Function RecordAndTranscribeAsync(root As String, cancellationToken As CancellationToken) As Task(Of String)
            Dim recorded As String = Nothing
            Try
                ' The microphone returns a path to a recorded file; null or empty means nothing
                ' was recorded, which yields an empty transcription and makes
                ' CompleteListeningAsync listen again.
                recorded = Await _microphone.RecordAsync(root, cancellationToken)
                cancellationToken.ThrowIfCancellationRequested()
                If String.IsNullOrEmpty(recorded) Then Return String.Empty
                Dim transcription = Await _inference.TranscribeAsync(recorded, cancellationToken)
                cancellationToken.ThrowIfCancellationRequested()
                Return transcription
            Finally
                ' The recording file is deleted whatever the outcome (success, cancellation or
                ' failure); errors while deleting are ignored.
                If Not String.IsNullOrWhiteSpace(recorded) Then
                    Try
                        If File.Exists(recorded) Then File.Delete(recorded)
                    Catch ex As Exception
                    End Try
                End If
            End Try
        End Function

        ''' <summary>
        ''' Continuation of a recording started by BeginListening. It clears the listening state,
        ''' then either stops the session on failure, listens again after silence, or passes the
        ''' text on to HandleTextAsync.
        ''' </summary>
        Private Async Function CompleteListeningAsync(task As Task(Of String), source As CancellationTokenSource, generation As Integer, sessionToken As CancellationToken) As Task
            Dim text As String = Nothing
            Dim failure As Exception = Nothing
            Try
                text = Await task
            Catch ex As OperationCanceledException
                ' A cancelled recording comes from StopRecordingAsync or StopAssistant, whichever
                ' owns the next step; the Finally block still runs before returning.
                Return
            Catch ex As Exception
                failure = ex
            Finally
                ' Fields are cleared only if no newer recording has replaced this one, so a
                ' recording started in the meantime is left alone.
                If _recordingTask Is task Then
                    _recordingTask = Nothing
                    _recordingCancellation = Nothing
                    _listening = False
                End If
                ' This source is disposed here even if StopRecordingAsync disposes it too; the
                ' callers catch ObjectDisposedException for that case.
                source.Dispose()
            End Try
            ' Results arriving after a stop or restart are discarded.
            If Not IsCurrent(generation, sessionToken) Then Return
            Try
                If failure IsNot Nothing Then
                    StopAssistant()
                    MessageBox.Show("Ошибка локального распознавания речи: " & failure.Message, "Голосовой помощник", MessageBoxButtons.OK, MessageBoxIcon.Information)
                ElseIf text.Length = 0 Then
                    ' An empty transcription means nothing was heard, so the next recording starts
                    ' at once.
                    BeginListening()
                Else
                    Await HandleTextAsync(text, generation, sessionToken)
                End If
            Catch ex As OperationCanceledException
            Catch ex As Exception
                If IsCurrent(generation, sessionToken) Then
                    StopAssistant()
                    MessageBox.Show("Ошибка голосового помощника: " & ex.Message, "Голосовой помощник", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End Try
        End Function

        ''' <summary>
        ''' Handles one recognised utterance: stop phrases, the bridge-choice dialogue, a plan from
        ''' the local model built with a fresh bridge snapshot, and execution of that plan.
        ''' </summary>
        Private Async Function HandleTextAsync(text As String, generation As Integer, token As CancellationToken) As Task
            Dim diagnostic As String = Nothing
            Try
                If Not IsCurrent(generation, token) Then Return
                ' Stop phrases are recognised before the model is asked, so the assistant can be
                ' stopped by voice without a model round trip.
                If BridgeVoiceCommands.IsStopRequest(text) Then
                    StopAssistant()
                    Return
                End If
                Dim snapshot = _owner.CreateVoiceSnapshot()
                ResetChoiceWhenContextChanges(snapshot)
                If _pendingBridgeQuestion IsNot Nothing Then
                    ' The answer refers to the numbered list read out earlier; if the bridge list
                    ' has changed since, the numbers may point to other bridges, so the question
                    ' is dropped.
                    If Not String.Equals(_pendingBridgeStamp, snapshot.ContextStamp, StringComparison.Ordinal) Then
                        ResetBridgeChoice()
                        Await SpeakAsync("Список мостов изменился. Повторите вопрос.", generation, token)
                        Return
                    End If
                    Dim chosenIndex = ChoiceIndex(text, snapshot.Bridges)
                    If chosenIndex < 0 Then
                        Await SpeakAsync("Не понял, какой мост выбрать. Назовите номер или точное имя.", generation, token)
                        Return
                    End If
                    _selectedBridgeId = snapshot.Bridges(chosenIndex).Id
                    ' The chosen bridge is stored, and the held-back question replaces the user's
                    ' answer, so the model plans the original question.
                    text = _pendingBridgeQuestion
                    _pendingBridgeQuestion = Nothing
                    _pendingBridgeStamp = Nothing
                End If
                ' Several bridges, none chosen, and a question that mentions bridges, beams or
                ' spans: the question is held back and the user is asked to choose.
                If String.IsNullOrEmpty(_selectedBridgeId) AndAlso snapshot.Bridges.Count > 1 AndAlso LooksLikeBridgeQuestion(text) Then
                    _pendingBridgeQuestion = text
                    _pendingBridgeStamp = snapshot.ContextStamp
                    ' Reads the bridges out numbered from 1, e.g. bridges A and B give "1 — A; 2 —
                    ' B"; ChoiceIndex maps a spoken "2" back to index 1.
                    Dim choices = String.Join("; ", snapshot.Bridges.Select(Function(item, index) (index + 1).ToString(System.Globalization.CultureInfo.InvariantCulture) & " — " & item.Name))
                    Await SpeakAsync("Какой мост выбрать? " & choices, generation, token)
                    Return
                End If

                _history.AddUser(text)
                Dim messages = New JArray()
                Dim history = _history.Snapshot()
                ' The loop leaves out the final history entry; the current utterance is sent
                ' instead in the message below, together with the fresh snapshot JSON.
                For index = 0 To history.Length - 2
                    messages.Add(New JObject() From {{"role", history(index).Role}, {"content", history(index).Text}})
                Next
                messages.Add(New JObject() From {{"role", "user"}, {"content", "Текущая реплика пользователя: " & text & ChrW(10) & "Свежий снимок мостов (только факты): " & snapshot.ToPromptJson(_selectedBridgeId)}})
                Dim modelOutput = Await _inference.CompletePlanAsync(SystemPrompt(), messages, token)
                If Not IsCurrent(generation, token) Then Return
                Dim executionSnapshot = _owner.CreateVoiceSnapshot()
                ' The plan was made from the first snapshot; if the bridge model changed while the
                ' model was running, the plan may refer to stale facts, so the turn is dropped and
                ' the user asked to repeat.
                If Not String.Equals(snapshot.ContextStamp, executionSnapshot.ContextStamp, StringComparison.Ordinal) Then
                    ResetBridgeChoice()
                    Await SpeakAsync("Модель моста изменилась во время запроса. Повторите вопрос.", generation, token)
                    Return
                End If
                ' A selected bridge that no longer exists in the snapshot is forgotten, so
                ' QueryAnswer falls back to a single bridge or asks for a choice.
                If Not String.IsNullOrEmpty(_selectedBridgeId) AndAlso Not executionSnapshot.Bridges.Any(Function(item) String.Equals(item.Id, _selectedBridgeId, StringComparison.OrdinalIgnoreCase)) Then ResetBridgeChoice()
                Dim plan As BridgeVoiceTurnPlan = Nothing
                Dim planDiagnostic As String = Nothing
                ' The model output is checked against the utterance and the source keys of the
                ' current snapshot; output that doesn't pass is refused and nothing runs.
                If Not BridgeVoiceTurnPlanner.TryCreatePlan(text, modelOutput, executionSnapshot.SourceKeys, plan, planDiagnostic) Then
                    Await SpeakAsync("Не могу безопасно выполнить ответ локальной модели. Переформулируйте запрос.", generation, token)
                    Return
                End If
                Await ExecutePlanAsync(plan, executionSnapshot, generation, token)
            Catch ex As OperationCanceledException
                Return
            Catch ex As Exception
                If Not IsCurrent(generation, token) Then Return
                diagnostic = "Не удалось обработать голосовой запрос: " & ex.Message
            End Try
            If diagnostic IsNot Nothing Then Await SpeakAsync(diagnostic, generation, token)
        End Function

        ''' <summary>
        ''' Runs the steps in order and keeps the last reply text set by a step. A stop step ends
        ''' the session without speaking; a failing close or open skips the remaining steps but
        ''' still speaks the failure.
        ''' </summary>
        Private Async Function ExecutePlanAsync(plan As BridgeVoiceTurnPlan, snapshot As BridgeVoiceContextSnapshot, generation As Integer, token As CancellationToken) As Task
            Dim replyText As String = Nothing
            Dim stepIndex = 0
            While stepIndex < plan.Steps.Length
                If Not IsCurrent(generation, token) Then Return
                Dim stepValue = plan.Steps(stepIndex)
                Select Case stepValue.Kind
                    Case "stop"
                        StopAssistant()
                        Return
                    Case "close"
                        If Not BridgeVoiceWindowCloser.TryCloseCommand(stepValue.Target) Then
                            replyText = "Окно не найдено или отказалось закрываться."
                            ' Moving the index to the end ends the loop after the increment below,
                            ' so later steps are skipped.
                            stepIndex = plan.Steps.Length
                        Else
                            snapshot = RefreshExecutionSnapshot(snapshot)
                        End If
                    Case "open"
                        ' While another open step's command is still executing, this step and the
                        ' ones after it are stored and this call returns; the running open step
                        ' picks them up after its command returns.
                        If BridgeVoiceSessionPolicy.ShouldQueueOpen(_commandRunning, stepValue.Kind) Then
                            _queuedPlan = RemainingPlan(plan, stepIndex)
                            Return
                        End If
                        ' Listening starts before the command runs, so speech can still be heard
                        ' and handled while the command's window is busy.
                        BeginListening()
                        _commandRunning = True
                        Try
                            ' Runs the module command named by the step's target; the Finally
                            ' below clears _commandRunning even when Exit While leaves the loop.
                            Topomatic.ApplicationPlatform.ApplicationHost.Current.Plugins.Execute(stepValue.Target)
                        Catch ex As Exception
                            replyText = "Не удалось открыть окно: " & ex.Message
                            Exit While
                        Finally
                            _commandRunning = False
                        End Try
                        If Not IsCurrent(generation, token) Then Return
                        snapshot = RefreshExecutionSnapshot(snapshot)
                        ' Ends the recording started before the command, so nothing is still
                        ' recording when the queued plan or the reply is handled.
                        Await StopRecordingAsync()
                        If Not IsCurrent(generation, token) Then Return
                        ' Lets the UI thread process messages already queued after the command
                        ' before the queued plan runs.
                        Await ContinueOnUiQueueAsync(generation, token)
                        If Not IsCurrent(generation, token) Then Return
                        If _queuedPlan IsNot Nothing Then
                            Dim remaining = _queuedPlan
                            _queuedPlan = Nothing
                            ' The queued plan was made against an older snapshot, so it runs
                            ' against a new one.
                            Await ExecutePlanAsync(remaining, _owner.CreateVoiceSnapshot(), generation, token)
                            If Not IsCurrent(generation, token) Then Return
                        End If
                    Case "query"
                        snapshot = RefreshExecutionSnapshot(snapshot)
                        replyText = QueryAnswer(stepValue, snapshot)
                    Case "help"
                        Dim topics = BridgeHelpCatalog.Search(stepValue.Argument).Take(2).ToArray()
                        ' Speaks at most the first two matching help topics, each as title then
                        ' text.
                        replyText = If(topics.Length = 0, "В локальной справке нет подходящего раздела.", String.Join(" ", topics.Select(Function(item) item.Title & ". " & item.Text)))
                End Select
                stepIndex += 1
            End While
            ' A plan whose reply depends on current bridge facts is answered from a snapshot taken
            ' after all steps ran.
            If BridgeVoiceReplyPolicy.RequiresFreshBridgeFacts(plan) Then snapshot = RefreshExecutionSnapshot(snapshot)
            If String.IsNullOrWhiteSpace(replyText) Then replyText = GroundedReply(plan, snapshot)
            If Not IsCurrent(generation, token) Then Return
            _history.AddAssistant(replyText)
            Await SpeakAsync(replyText, generation, token)
        End Function

        ''' <summary>
        ''' Speaks a reply, then starts the next recording if the session is still current. Errors
        ''' during synthesis or playback are shown as a message box containing the reply text.
        ''' </summary>
        Private Async Function SpeakAsync(text As String, generation As Integer, token As CancellationToken) As Task
            If Not IsCurrent(generation, token) Then Return
            ' The recording is stopped before playback, so the microphone is not recording while
            ' the reply plays.
            Await StopRecordingAsync()
            If Not IsCurrent(generation, token) Then Return
            Try
                Await _speechGate.WaitAsync(token)
            Catch ex As ObjectDisposedException
                Return
            End Try
            Dim physicalPath As String = Nothing
            Try
                If Not IsCurrent(generation, token) Then Return
                physicalPath = Await _speech.SynthesizeAsync(text, token)
                If Not IsCurrent(generation, token) Then Return
                ' PlaySync blocks, so playback runs on a pool thread; the token registration stops
                ' the player on cancellation, and StopAssistant can also stop it through
                ' _currentPlayer.
                Await Task.Run(Sub()
                                   Using player As New System.Media.SoundPlayer(physicalPath)
                                       _currentPlayer = player
                                       Using registration = token.Register(Sub() player.Stop())
                                           player.PlaySync()
                                       End Using
                                   End Using
                                   _currentPlayer = Nothing
                               End Sub, token)
            Catch ex As OperationCanceledException
                Return
            Catch ex As Exception
                If IsCurrent(generation, token) Then MessageBox.Show(text & Environment.NewLine & Environment.NewLine & "Озвучивание недоступно: " & ex.Message, "Голосовой помощник", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Finally
                _currentPlayer = Nothing
                ' The synthesised file is deleted whatever the outcome; errors while deleting are
                ' ignored.
                If Not String.IsNullOrWhiteSpace(physicalPath) Then
                    Try
                        If File.Exists(physicalPath) Then File.Delete(physicalPath)
                    Catch ex As Exception
                    End Try
                End If
                Try
                    ' Release can throw after Dispose has disposed the gate; that case is ignored.
                    _speechGate.Release()
                Catch ex As ObjectDisposedException
                End Try
            End Try
            ' Starting to listen again here is what keeps the listen, handle, speak loop running.
            If IsCurrent(generation, token) Then BeginListening()
        End Function

        ''' <summary>
        ''' Cancels the current recording and waits for it to finish, ignoring its result and
        ''' errors. Does nothing when no recording is running.
        ''' </summary>
        Private Async Function StopRecordingAsync() As Task
            Dim source = _recordingCancellation
            Dim task = _recordingTask
            If source IsNot Nothing Then
                Try
                    source.Cancel()
                Catch ex As ObjectDisposedException
                End Try
            End If
            If task IsNot Nothing Then
                Try
                    Await task
                Catch ex As Exception
                End Try
            End If
            ' The fields are cleared only if no newer recording started while this method was
            ' waiting.
            If ReferenceEquals(_recordingTask, task) Then
                _recordingTask = Nothing
                _recordingCancellation = Nothing
                _listening = False
            End If
            If source IsNot Nothing Then
                Try
                    source.Dispose()
                Catch ex As ObjectDisposedException
                End Try
            End If
        End Function
    End Class
End Namespace
