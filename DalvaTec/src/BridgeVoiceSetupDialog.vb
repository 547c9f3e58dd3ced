' A dialog lets the user choose a folder for a local voice runtime, then verify or install that
' runtime through the shared manager. The install handler first tries to verify the folder when
' the manager reports it ready or when the folder merely exists. It falls back to a full install
' only if that verification fails, and checks readiness again afterwards. One
' CancellationTokenSource field both blocks a second concurrent run and lets closing the form
' cancel the running work. Progress text reaches the status label through SetStatus.
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms

Friend NotInheritable Partial Class BridgeVoiceSetupDialog

    Private ReadOnly _manager As BridgeVoiceRuntimeManager
    Private _operationCancellation As CancellationTokenSource

    Friend Sub New(manager As BridgeVoiceRuntimeManager)
        _manager = manager
        Text = "Локальный голосовой помощник"
        StartPosition = FormStartPosition.CenterParent
        Width = 680
        Height = 230
        MinimizeBox = False
        MaximizeBox = False
        Dim label As New Label With {.Text = "Папка моделей и локальных программ:", .Left = 16, .Top = 18, .Width = 620}
        ' The initial folder comes from the manager's saved root.
        _path = New TextBox With {.Left = 16, .Top = 44, .Width = 540, .Text = manager.LoadRoot()}
        _choose = New Button With {.Text = "Выбрать…", .Left = 565, .Top = 42, .Width = 90}
        _status = New Label With {.Left = 16, .Top = 82, .Width = 630, .Height = 42,
                     .Text = "Все вычисления выполняются локально. Интернет нужен только для первоначальной загрузки."}
        _install = New Button With {.Text = "Проверить и установить", .Left = 410, .Top = 140, .Width = 165}
        ' With DialogResult Cancel and CancelButton set, this button and the Esc key both close
        ' the dialog.
        Dim closeButton As New Button With {.Text = "Закрыть", .Left = 585, .Top = 140, .Width = 70, .DialogResult = DialogResult.Cancel}
        Controls.AddRange({label, _path, _choose, _status, _install, closeButton})
        AddHandler _choose.Click, AddressOf ChooseFolder
        AddHandler _install.Click, AddressOf InstallRuntime
        ' Closing the form while an operation runs cancels it through the shared token.
        AddHandler FormClosing, AddressOf CancelOperation
        AcceptButton = _install
        CancelButton = closeButton
    End Sub

    Private Sub ChooseFolder(sender As Object, e As EventArgs)
        Using dialog As New FolderBrowserDialog With {.Description = "Папка локального голосового runtime",
                                                      .SelectedPath = _path.Text, .ShowNewFolderButton = True}
            If dialog.ShowDialog(Me) = DialogResult.OK Then _path.Text = dialog.SelectedPath
        End Using
    End Sub

    Private Sub CancelOperation(sender As Object, e As FormClosingEventArgs)
        ' Only requests cancellation. Disposal is left to InstallRuntime's Finally block, so the
        ' token is not disposed while awaits still use it.
        If _operationCancellation IsNot Nothing Then _operationCancellation.Cancel()
    End Sub

    Private Sub SetStatus(value As String)
        ' Progress reports can arrive after the form is closed, so the label is touched only while
        ' the form and its handle still exist.
        If Not IsDisposed AndAlso IsHandleCreated Then _status.Text = value
    End Sub

    Private Async Sub InstallRuntime(sender As Object, e As EventArgs)
        ' A non-null source means an operation is already running. A second click, or Enter
        ' through AcceptButton, is ignored.
        If _operationCancellation IsNot Nothing Then Return
        _operationCancellation = New CancellationTokenSource()
        Dim cancellationToken As CancellationToken = _operationCancellation.Token
        Dim rootPath As String = _path.Text
        _install.Enabled = False
        _path.Enabled = False
        _choose.Enabled = False
        Try
            Dim reason As String = Nothing
            If _manager.IsReady(rootPath, reason) Then
                Try
                    Await _manager.VerifyPreparedRuntimeAsync(rootPath, New Progress(Of String)(AddressOf SetStatus), cancellationToken)
                    _status.Text = "Готовая папка локального runtime подключена."
                    Return
                Catch ex As OperationCanceledException
                    Throw
                Catch ex As Exception
                    SetStatus("Готовая папка не прошла проверку; восстановление компонентов…")
                End Try
            ElseIf Directory.Exists(rootPath) Then
                Try
                    Await _manager.VerifyPreparedRuntimeAsync(rootPath, New Progress(Of String)(AddressOf SetStatus), cancellationToken)
                    If Not IsDisposed Then _status.Text = "Готовая папка локального runtime подключена."
                    Return
                Catch ex As OperationCanceledException
                    Throw
                Catch ex As Exception
                    SetStatus("Готовая папка не прошла проверку; восстановление компонентов…")
                End Try
            End If
            Await _manager.InstallAsync(rootPath, New Progress(Of String)(AddressOf SetStatus), cancellationToken)
            Dim unavailable As String = Nothing
            ' After installing, readiness is checked again. If it fails, the reason becomes the
            ' exception message shown by the outer Catch.
            If Not _manager.IsReady(rootPath, unavailable) Then Throw New InvalidOperationException(unavailable)
            If Not IsDisposed Then _status.Text = "Локальный голосовой помощник готов."
        Catch ex As OperationCanceledException
            If Not IsDisposed Then _status.Text = "Операция отменена."
        Catch ex As Exception
            If Not IsDisposed Then _status.Text = "Установка не завершена: " & ex.Message
        Finally
            ' The field is cleared before Dispose so the re-entry guard opens again. The inputs
            ' are re-enabled only if the form still exists.
            Dim operation As CancellationTokenSource = _operationCancellation
            _operationCancellation = Nothing
            operation?.Dispose()
            If Not IsDisposed Then
                _install.Enabled = True
                _path.Enabled = True
                _choose.Enabled = True
            End If
        End Try
    End Sub

End Class
