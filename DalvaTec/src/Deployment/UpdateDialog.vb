' Runs a modal dialog that checks for a newer release, downloads its installer and launches it
' only after checking the file again. The steps depend on each other: a check fills _release,
' which enables downloading; a download stores _installerPath, which enables launching. All three
' handlers share one cancellation source, which is cancelled when the form closes. SetBusy keeps
' the buttons and the _isBusy flag in step while an awaited call runs. A checkbox saves the
' automatic-check preference to the deployment settings as soon as it is toggled.
Option Strict On
Option Explicit On

Namespace Deployment
    Partial Friend NotInheritable Class UpdateDialog
        Inherits Form

        Private ReadOnly _client As New UpdateClient()
        ''' <summary>
        ''' One source serves the whole dialog and is cancelled only in OnFormClosing, so handlers
        ''' use IsCancellationRequested to tell a closing form apart from a cancellation raised
        ''' inside the client.
        ''' </summary>
        Private ReadOnly _cancellation As New Threading.CancellationTokenSource()
        Private ReadOnly _currentVersion As Version
        ''' <summary>
        ''' Stays Nothing until a check succeeds, and each new check clears it first so a stale
        ''' release cannot be downloaded.
        ''' </summary>
        Private _release As UpdateRelease
        ''' <summary>
        ''' Set only after a successful download; LaunchUpdate does nothing while it is empty.
        ''' </summary>
        Private _installerPath As String
        Private _isBusy As Boolean

        Friend Sub New()
            MirobexWindowIcon.Apply(Me)
            ' Read once at construction; every release is compared against this value.
            _currentVersion = CurrentFileVersion()
            Font = New Font("Segoe UI", 9.5F, FontStyle.Regular, GraphicsUnit.Point)
            BackColor = Color.FromArgb(243, 246, 250)
            ForeColor = Color.FromArgb(32, 50, 77)
            Text = "Обновления Mirobex"
            StartPosition = FormStartPosition.CenterParent
            AutoScaleMode = AutoScaleMode.Dpi
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            ClientSize = New Size(650, 430)

            ' The strip is added before the layout, and BringToFront on the layout makes it dock
            ' last, so the Fill area starts below the strip instead of covering it.
            Controls.Add(New Panel() With {
                .Dock = DockStyle.Top,
                .Height = 5,
                .BackColor = Color.FromArgb(37, 99, 235)
            })

            Dim layout As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .Padding = New Padding(20),
                .RowCount = 7,
                .ColumnCount = 1
            }
            ' Row styles apply by index to controls in the order they are added: title, version,
            ' card, progress, status, checkbox, actions. Only the card row takes a percentage, so
            ' it absorbs all spare height.
            layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            Controls.Add(layout)
            layout.BringToFront()

            Dim title As New Label() With {.AutoSize = True, .Font = New Font("Segoe UI Semibold", 17.0F, FontStyle.Bold), .Text = "Обновления", .Margin = New Padding(0, 0, 0, 12)}
            Dim currentVersion As New Label() With {.AutoSize = True, .Text = "Текущая версия: " & DisplayVersion(_currentVersion), .Margin = New Padding(0, 0, 0, 12)}
            layout.Controls.Add(title)
            layout.Controls.Add(currentVersion)

            Dim card = CreateCard()
            _releaseNotes = New TextBox() With {
                .Dock = DockStyle.Fill,
                .Multiline = True,
                .ReadOnly = True,
                .BorderStyle = BorderStyle.None,
                .BackColor = Color.White,
                .Text = "Нажмите «Проверить», чтобы получить сведения о стабильном выпуске.",
                .ScrollBars = ScrollBars.Vertical
            }
            card.Controls.Add(_releaseNotes)
            layout.Controls.Add(card)

            _progress = New ProgressBar() With {.Dock = DockStyle.Top, .Height = 8, .Visible = False, .Margin = New Padding(0, 12, 0, 4)}
            layout.Controls.Add(_progress)
            _status = New Label() With {.AutoSize = True, .ForeColor = Color.FromArgb(93, 109, 133), .Text = "Готово к проверке.", .Margin = New Padding(0, 6, 0, 10)}
            layout.Controls.Add(_status)
            ' The checked state is set in the initializer before the handler is attached, so
            ' opening the dialog does not trigger a save.
            _automaticCheck = New CheckBox() With {.AutoSize = True, .Text = "Автоматически проверять обновления каждый час", .Checked = DeploymentSettings.Default.AutoCheckUpdates, .Margin = New Padding(0, 0, 0, 12)}
            AddHandler _automaticCheck.CheckedChanged, AddressOf SaveAutomaticCheck
            layout.Controls.Add(_automaticCheck)

            ' Right-to-left flow puts the first control added at the far right, so Close ends up
            ' rightmost and Check leftmost.
            Dim actions As New FlowLayoutPanel() With {.AutoSize = True, .Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False}
            Dim closeButton = CreateButton("Закрыть")
            closeButton.DialogResult = DialogResult.Cancel
            _launchButton = CreateButton("Запустить установщик")
            ' Download and launch start disabled because each needs the previous step to have
            ' succeeded.
            _launchButton.Enabled = False
            _downloadButton = CreateButton("Загрузить")
            _downloadButton.Enabled = False
            _checkButton = CreateButton("Проверить", True)
            AddHandler _checkButton.Click, AddressOf CheckForUpdates
            AddHandler _downloadButton.Click, AddressOf DownloadUpdate
            AddHandler _launchButton.Click, AddressOf LaunchUpdate
            actions.Controls.Add(closeButton)
            actions.Controls.Add(_launchButton)
            actions.Controls.Add(_downloadButton)
            actions.Controls.Add(_checkButton)
            layout.Controls.Add(actions)

            ' With CancelButton set, Escape triggers the Close button, whose Cancel result closes
            ' the modal dialog.
            CancelButton = closeButton
        End Sub

        ''' <summary>
        ''' Lets other code start a check. The call is ignored once the form is disposed or while
        ''' another operation is running.
        ''' </summary>
        Friend Sub CheckNow()
            If Not IsDisposed AndAlso Not _isBusy Then
                CheckForUpdates(_checkButton, EventArgs.Empty)
            End If
        End Sub

        ''' <summary>
        ''' Cancelling here makes pending awaits end with OperationCanceledException. The catch
        ''' blocks then leave the status unchanged because the token is cancelled.
        ''' </summary>
        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            _cancellation.Cancel()
            MyBase.OnFormClosing(e)
        End Sub

        ''' <summary>
        ''' Saves on every toggle. Turning the option on also calls UpdateStartup.CheckIfDue. Only
        ''' configuration errors are caught; anything else propagates.
        ''' </summary>
        Private Sub SaveAutomaticCheck(sender As Object, e As EventArgs)
            Try
                DeploymentSettings.Default.AutoCheckUpdates = _automaticCheck.Checked
                DeploymentSettings.Default.Save()
                If _automaticCheck.Checked Then UpdateStartup.CheckIfDue()
            Catch ex As Configuration.ConfigurationErrorsException
                _status.Text = "Не удалось сохранить настройку автоматической проверки."
            End Try
        End Sub

        ''' <summary>
        ''' Download is enabled only when idle and a newer release is known. Launch is only ever
        ''' disabled here, so handlers must enable it explicitly. A null statusText keeps the
        ''' message a handler has just written.
        ''' </summary>
        Private Sub SetBusy(busy As Boolean, statusText As String)
            _isBusy = busy
            _checkButton.Enabled = Not busy
            _downloadButton.Enabled = Not busy AndAlso _release IsNot Nothing AndAlso _release.IsNewerThan(_currentVersion)
            If busy Then _launchButton.Enabled = False
            If statusText IsNot Nothing Then _status.Text = statusText
            UseWaitCursor = busy
        End Sub

        ''' <summary>
        ''' The file-version resource is preferred. If that string does not parse as a Version, the
        ''' assembly version is used instead.
        ''' </summary>
        Private Shared Function CurrentFileVersion() As Version
            Dim fileVersion = System.Diagnostics.FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly().Location).FileVersion
            Dim parsed As Version = Nothing
            If Version.TryParse(fileVersion, parsed) Then Return parsed
            Return Reflection.Assembly.GetExecutingAssembly().GetName().Version
        End Function

        Private Shared Function DisplayVersion(value As Version) As String
            If value.Revision = 0 Then Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0}.{1}.{2}", value.Major, value.Minor, value.Build)
            Return value.ToString()
        End Function

        Private Shared Function CreateCard() As Panel
            Return New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(16), .BackColor = Color.White, .Margin = New Padding(0)}
        End Function

        Private Shared Function CreateButton(text As String, Optional primary As Boolean = False) As Button
            Dim result As New Button() With {.AutoSize = True, .Text = text, .FlatStyle = FlatStyle.Flat, .Padding = New Padding(10, 5, 10, 5), .Margin = New Padding(8, 0, 0, 0), .BackColor = If(primary, Color.FromArgb(37, 99, 235), Color.White), .ForeColor = If(primary, Color.White, Color.FromArgb(32, 50, 77))}
            result.FlatAppearance.BorderColor = If(primary, Color.FromArgb(37, 99, 235), Color.FromArgb(203, 213, 225))
            Return result
        End Function

        ''' <summary>
        ''' Clears the release and disables both follow-up buttons before awaiting, so nothing from
        ''' an earlier check stays actionable if this one fails.
        ''' </summary>
        Private Async Sub CheckForUpdates(sender As Object, e As EventArgs)
            SetBusy(True, "Проверка обновлений…")
            _release = Nothing
            _downloadButton.Enabled = False
            _launchButton.Enabled = False
            Try
                _release = Await _client.CheckAsync(_cancellation.Token)
                ' The summary is shown whether or not the release is newer.
                _releaseNotes.Text = _release.Summary
                If _release.IsNewerThan(_currentVersion) Then
                    _status.Text = "Доступна версия " & DisplayVersion(_release.Version) & "."
                    _downloadButton.Enabled = True
                Else
                    _status.Text = "Установлена актуальная версия."
                End If
            Catch ex As OperationCanceledException
                If Not _cancellation.IsCancellationRequested Then _status.Text = "Проверка прервана по тайм-ауту."
            Catch ex As Exception
                _status.Text = "Не удалось проверить обновления: " & ex.Message
            Finally
                ' Runs after every outcome. SetBusy recomputes the download button from _release,
                ' which stays Nothing if the check threw.
                SetBusy(False, Nothing)
            End Try
        End Sub

        Private Async Sub DownloadUpdate(sender As Object, e As EventArgs)
            If _release Is Nothing Then Return
            SetBusy(True, "Загрузка установщика…")
            _progress.Visible = True
            ' Resets the bar for each attempt; it stays visible after the download ends.
            _progress.Value = 0
            Try
                ' Each Windows user gets their own folder under local application data.
                Dim targetDirectory = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Mirobex", "Road16", "Updates")
                ' Progress(Of T) created on the UI thread posts its callbacks back to that thread,
                ' so ReportDownloadProgress can update the bar directly.
                Dim progress As New Progress(Of UpdateDownloadProgress)(AddressOf ReportDownloadProgress)
                _installerPath = Await _client.DownloadInstallerAsync(_release, targetDirectory, progress, _cancellation.Token)
                _status.Text = "Установщик загружен и проверен. Запустите его отдельной кнопкой."
                _launchButton.Enabled = True
            Catch ex As OperationCanceledException
                If Not _cancellation.IsCancellationRequested Then _status.Text = "Загрузка прервана по тайм-ауту."
            Catch ex As Exception
                _status.Text = "Не удалось загрузить обновление: " & ex.Message
            Finally
                SetBusy(False, Nothing)
            End Try
        End Sub

        Private Sub ReportDownloadProgress(value As UpdateDownloadProgress)
            ' Long arithmetic keeps the multiply by 100 from overflowing. For example, 512000 of
            ' 2048000 bytes gives 51200000 \ 2048000 = 25. Min caps the value at 100, and a total
            ' of zero or less leaves the bar unchanged.
            If value.TotalBytes > 0 Then _progress.Value = CInt(Math.Min(100L, value.BytesReceived * 100L \ value.TotalBytes))
        End Sub

        Private Async Sub LaunchUpdate(sender As Object, e As EventArgs)
            ' The file is checked again just before launching, because it may have changed on disk
            ' since the download.
            If _release Is Nothing OrElse String.IsNullOrEmpty(_installerPath) Then Return
            SetBusy(True, "Повторная проверка установщика…")
            Try
                ' A local copy ensures that the path that was verified is the same one launched,
                ' even if the field changes during the await.
                Dim installerPath = _installerPath
                Dim verified = Await _release.VerifyInstallerAsync(installerPath, _cancellation.Token)
                ' If the dialog closed while verification ran, this stops the installer from
                ' starting.
                _cancellation.Token.ThrowIfCancellationRequested()
                If Not verified Then Throw New IO.InvalidDataException("Установщик повреждён или изменён после загрузки.")
                UpdateClient.LaunchVerifiedInstaller(installerPath)
                _status.Text = "Установщик запущен." & Environment.NewLine & "Сохраните работу, закройте Robur и нажмите «Повторить», если появится запрос."
            Catch ex As OperationCanceledException
                If Not _cancellation.IsCancellationRequested Then _status.Text = "Проверка установщика отменена."
            Catch ex As Exception
                _status.Text = "Не удалось запустить установщик: " & ex.Message
                ' SetBusy never re-enables launch, so after a failure or a successful start the
                ' button stays disabled until another download succeeds.
                _launchButton.Enabled = False
            Finally
                SetBusy(False, Nothing)
            End Try
        End Sub
    End Class
End Namespace
