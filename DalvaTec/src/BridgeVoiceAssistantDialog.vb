' Modal dialog that records one spoken command, shows the recognised text in an editable box and
' turns it into a command string that callers read from SelectedCommand after DialogResult.OK.
' Each Listen click ends any earlier session, creates a fresh recognition client and subscribes to
' its Ready, Recognized and Failed events. Those events reach the controls through PostToUi, which
' drops callbacks from a session or client that is no longer current. Stop, a new Listen and
' closing the form all go through EndCurrentSession, which disposes the client and re-enables
' Listen.
Partial Friend NotInheritable Class BridgeVoiceAssistantDialog
    Private _client As BridgeVoiceRecognitionClient
    ''' <summary>
    ''' Generation counter raised on every start and every end; callbacks capture it so late events
    ''' from an ended session are ignored.
    ''' </summary>
    Private _session As Integer
    Private _recording As Boolean

    ''' <summary>
    ''' Set only by ExecuteSelectedCommand through its backing field; stays Nothing when the dialog
    ''' is closed any other way.
    ''' </summary>
    Friend ReadOnly Property SelectedCommand As String

    Friend Sub New()
        Text = "Голосовой помощник"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(520, 380)
        AutoScaleMode = AutoScaleMode.Dpi
        Font = New Font("Segoe UI", 9.0F)

        Dim hint As New Label With {
            .AutoSize = False,
            .Location = New Point(18, 16),
            .Size = New Size(484, 98),
            .Text = "Нажмите «Слушать» и произнесите одну команду. Запись длится около 7 секунд." & Environment.NewLine &
                    "Примеры:" & Environment.NewLine &
                    "• открой параметры моста" & Environment.NewLine &
                    "• открой балки" & Environment.NewLine &
                    "• открой ограждения"
        }
        Dim resultLabel As New Label With {
            .AutoSize = True,
            .Location = New Point(18, 124),
            .Text = "Распознанный текст"
        }
        ' Editable so the user can correct a recognition result or type a command without
        ' recording.
        _resultBox = New TextBox With {
            .Name = "VoiceText",
            .Location = New Point(18, 147),
            .Size = New Size(484, 74),
            .Multiline = True,
            .ScrollBars = ScrollBars.Vertical
        }
        _statusLabel = New Label With {
            .Name = "VoiceStatusLabel",
            .AutoEllipsis = True,
            .Location = New Point(18, 231),
            .Size = New Size(484, 42),
            .Text = "Готово к записи."
        }

        _listenButton = CreateButton("Слушать", 18)
        _stopButton = CreateButton("Остановить", 118)
        _executeButton = CreateButton("Выполнить", 282)
        Dim closeButton = CreateButton("Закрыть", 382)
        _listenButton.Name = "VoiceListen"
        _stopButton.Name = "VoiceStop"
        _executeButton.Name = "VoiceExecute"
        closeButton.Name = "VoiceClose"
        ' Closes the modal dialog with Cancel and leaves SelectedCommand unset; OnFormClosing
        ' still ends the session.
        closeButton.DialogResult = DialogResult.Cancel
        _stopButton.Enabled = False
        _executeButton.Enabled = False

        ' The multiline box does not accept Return by default, so Enter there triggers Execute.
        AcceptButton = _executeButton
        CancelButton = closeButton

        AddHandler _listenButton.Click, AddressOf StartListening
        AddHandler _stopButton.Click, AddressOf StopListening
        AddHandler _executeButton.Click, AddressOf ExecuteSelectedCommand
        AddHandler _resultBox.TextChanged, AddressOf UpdateExecuteState

        Controls.AddRange(New Control() {hint, resultLabel, _resultBox, _statusLabel, _listenButton, _stopButton, _executeButton, closeButton})
    End Sub

    Private Shared Function CreateButton(caption As String, left As Integer) As Button
        Return New Button With {
            .Text = caption,
            .Location = New Point(left, 307),
            .Size = New Size(92, 32)
        }
    End Function

    Private Sub StartListening(sender As Object, e As EventArgs)
        ' Ending first disposes any previous client; the extra increment below gives this session
        ' its own number, e.g. 0 becomes 1 on end and 2 here, and a later Stop makes it 3 so posts
        ' tagged 2 are dropped.
        EndCurrentSession()
        _session += 1
        Dim currentSession = _session
        Dim client As New BridgeVoiceRecognitionClient(Nothing)
        _client = client
        _recording = True
        _listenButton.Enabled = False
        _stopButton.Enabled = True
        _executeButton.Enabled = False
        _statusLabel.Text = "Загрузка русской модели…"
        _resultBox.Clear()

        ' Every handler defers its work to PostToUi, so controls are touched on the UI thread and
        ' only while this session and client are still current.
        AddHandler client.Ready, Sub(readySender As Object, readyArgs As EventArgs)
                                     PostToUi(currentSession, client, Sub()
                                                                          _statusLabel.Text = "Идёт запись… Говорите команду."
                                                                      End Sub)
                                 End Sub
        AddHandler client.Recognized, Sub(recognizedSender As Object, recognizedArgs As BridgeVoiceRecognitionEventArgs)
                                          PostToUi(currentSession, client, Sub()
                                                                               ' Recording is cleared before the text is assigned
                                                                               ' so the TextChanged handler already sees the final
                                                                               ' state; the explicit call below covers unchanged
                                                                               ' text, where TextChanged does not fire.
                                                                               _recording = False
                                                                               _listenButton.Enabled = True
                                                                               _stopButton.Enabled = False
                                                                               _resultBox.Text = recognizedArgs.Text
                                                                               If String.IsNullOrWhiteSpace(recognizedArgs.Text) Then
                                                                                   _statusLabel.Text = "Речь не распознана. Можно повторить запись или ввести команду вручную."
                                                                               Else
                                                                                   _statusLabel.Text = "Проверьте текст и нажмите «Выполнить»."
                                                                               End If
                                                                               UpdateExecuteState(Nothing, EventArgs.Empty)
                                                                           End Sub)
                                      End Sub
        ' On failure the event text becomes the status and the cleared result box is left as it
        ' is.
        AddHandler client.Failed, Sub(failedSender As Object, failedArgs As BridgeVoiceRecognitionEventArgs)
                                      PostToUi(currentSession, client, Sub()
                                                                           _recording = False
                                                                           _listenButton.Enabled = True
                                                                           _stopButton.Enabled = False
                                                                           _statusLabel.Text = failedArgs.Text
                                                                           UpdateExecuteState(Nothing, EventArgs.Empty)
                                                                       End Sub)
                                  End Sub
        ' Started only after all handlers are attached, so no event raised during start-up is
        ' missed.
        client.Start()
    End Sub

    Private Sub StopListening(sender As Object, e As EventArgs)
        EndCurrentSession()
        _statusLabel.Text = "Запись остановлена."
        UpdateExecuteState(Nothing, EventArgs.Empty)
    End Sub

    Private Sub ExecuteSelectedCommand(sender As Object, e As EventArgs)
        ' Guards against resolving text while a recording is still in progress.
        If _recording Then Return
        Dim command = BridgeVoiceCommands.Resolve(_resultBox.Text)
        ' Unrecognised text keeps the dialog open so the user can edit or record again.
        If String.IsNullOrEmpty(command) Then
            _statusLabel.Text = "Команда не распознана. Используйте один из трёх примеров."
            Return
        End If
        _SelectedCommand = command
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub UpdateExecuteState(sender As Object, e As EventArgs)
        ' Needs both an idle recorder and non-blank text, whether typed or recognised.
        _executeButton.Enabled = Not _recording AndAlso Not String.IsNullOrWhiteSpace(_resultBox.Text)
    End Sub

    Private Sub EndCurrentSession()
        ' Raising the counter before disposal invalidates callbacks already queued for the old
        ' client.
        _session += 1
        _recording = False
        _listenButton.Enabled = True
        _stopButton.Enabled = False
        ' The field is cleared before disposal so the reference check in PostToUi fails for that
        ' client too.
        Dim client = _client
        _client = Nothing
        If client IsNot Nothing Then client.Dispose()
    End Sub

    Private Sub PostToUi(session As Integer, client As BridgeVoiceRecognitionClient, action As Action)
        ' BeginInvoke needs a live window handle; without one the update is silently dropped.
        If IsDisposed OrElse Disposing OrElse Not IsHandleCreated Then Return
        ' If the handle goes away between the check and the call, BeginInvoke throws
        ' InvalidOperationException, which is swallowed and the update is lost.
        Try
            BeginInvoke(New MethodInvoker(Sub()
                                              ' Re-checked on the UI thread because the session
                                              ' may have ended between posting and running.
                                              If Not IsDisposed AndAlso Not Disposing AndAlso session = _session AndAlso ReferenceEquals(_client, client) Then
                                                  action()
                                              End If
                                          End Sub))
        Catch ex As InvalidOperationException
        End Try
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Runs on every close path, including Execute, Close and the title-bar button, so the
        ' client is always disposed and pending callbacks are discarded.
        EndCurrentSession()
        MyBase.OnFormClosing(e)
    End Sub
End Class
