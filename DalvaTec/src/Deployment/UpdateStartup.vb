' Runs a settings-gated update check at most hourly and shows a tray balloon when the found
' release beats both the running file version and the last notified one. CheckIfDue builds, once,
' a hidden control that marshals work to the thread that created it, plus a repeating timer.
' CheckOnUiThread starts a background fetch, and CompleteCheck returns to that thread to notify
' and save the attempt time. Clicking the balloon opens or refocuses one update dialog and asks it
' to check. Shared flags and a cancellation source gate each step, and application exit disposes
' everything.
#Region "Imports statements..."

Imports System
Imports System.Drawing
Imports System.Globalization
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms

#End Region

Namespace Deployment

    Friend NotInheritable Class UpdateStartup

        ''' <summary>
        ''' One hour: 60 × 60 × 1000 = 3,600,000 ms between timer ticks.
        ''' </summary>
        Private Const TimerIntervalMilliseconds As Integer = 60 * 60 * 1000

        Private Shared _dispatcher As Control
        Private Shared _timer As System.Windows.Forms.Timer
        Private Shared _notificationCleanup As System.Windows.Forms.Timer
        Private Shared _notification As NotifyIcon
        Private Shared _dialog As UpdateDialog
        Private Shared _shutdown As CancellationTokenSource
        Private Shared _initialized As Boolean
        ''' <summary>
        ''' Prevents overlapping checks; set before the background fetch starts and cleared in
        ''' CompleteCheck, when starting the check throws, or on exit.
        ''' </summary>
        Private Shared _isChecking As Boolean
        Private Shared ReadOnly InitializationLock As New Object()

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Safe to call repeatedly: the first call does the setup, and every call requests a check
        ''' that still runs only if the policy says one is due. All errors are swallowed so callers
        ''' are not interrupted.
        ''' </summary>
        Friend Shared Sub CheckIfDue()
            Try
                EnsureInitialized()
                DispatchToUi(AddressOf CheckOnUiThread)
            Catch
            End Try
        End Sub

        Private Shared Sub EnsureInitialized()
            SyncLock InitializationLock
                If _initialized Then
                    Return
                End If

                _dispatcher = New Control
                _dispatcher.CreateControl()
                ' Reading Handle forces the window handle to exist now, binding the control to the
                ' calling thread; DispatchToUi refuses to marshal through a control without a
                ' handle.
                Dim handle = _dispatcher.Handle

                _shutdown = New CancellationTokenSource
                _timer = New System.Windows.Forms.Timer With {
                    .Interval = TimerIntervalMilliseconds
                }

                ' The timer and CheckIfDue share one gated path and one in-progress flag.
                AddHandler _timer.Tick, AddressOf CheckOnUiThread
                ' Hooked once here so ApplicationExiting can cancel pending work and dispose the
                ' shared objects.
                AddHandler Application.ApplicationExit, AddressOf ApplicationExiting
                _timer.Start()
                _initialized = True
            End SyncLock
        End Sub

        Private Shared Sub CheckOnUiThread()
            ' Returns early after shutdown or while a previous check is still waiting for its
            ' result.
            If Not _initialized OrElse _shutdown Is Nothing OrElse _shutdown.IsCancellationRequested OrElse _isChecking Then
                Return
            End If

            Try
                ' The setting and the due-time policy are read on each call, so changing them
                ' takes effect at the next tick.
                If Not DeploymentSettings.Default.AutoCheckUpdates OrElse
                        Not UpdateNotificationPolicy.IsDue(DeploymentSettings.Default.LastUpdateCheckUtc, DateTime.UtcNow) Then
                    Return
                End If

                _isChecking = True
                ' Taken before the network call, so the saved check time is when the attempt
                ' began, not when it finished.
                Dim attemptUtc = DateTime.UtcNow
                ' Restarting resets the countdown, so the next tick comes a full hour after this
                ' attempt.
                _timer.Stop()
                _timer.Start()
                ' Returns at its first await; the result arrives later through CompleteCheck.
                CheckInBackground(attemptUtc, _shutdown.Token)
            Catch
                _isChecking = False
            End Try
        End Sub

        ''' <summary>
        ''' Runs on the dispatcher thread. The flag is cleared first so a later check can start even
        ''' if this one returns below.
        ''' </summary>
        Private Shared Sub CompleteCheck(attemptUtc As DateTime, release As UpdateRelease)
            _isChecking = False
            If _shutdown Is Nothing OrElse _shutdown.IsCancellationRequested Then
                Return
            End If

            Try
                Dim settings = DeploymentSettings.Default
                ' AutoCheckUpdates is tested again because it may have been turned off during the
                ' fetch. A null release means nothing was found or the fetch failed, so only the
                ' timestamp is saved.
                If settings.AutoCheckUpdates AndAlso release IsNot Nothing AndAlso
                        UpdateNotificationPolicy.ShouldNotify(
                            release.Version,
                            CurrentFileVersion(),
                            settings.LastNotifiedVersion) Then
                    ShowNotification(release)
                    ' Recording the version stops ShouldNotify from repeating the balloon for the
                    ' same release.
                    settings.LastNotifiedVersion = release.Version.ToString()
                End If

                ' Saved in the round-trip "O" format with invariant culture even when nothing was
                ' shown, so IsDue measures from this attempt.
                settings.LastUpdateCheckUtc = attemptUtc.ToString("O", CultureInfo.InvariantCulture)
                settings.Save()
            Catch
            End Try
        End Sub

        Private Shared Sub ShowNotification(release As UpdateRelease)
            If _notification Is Nothing Then
                _notification = New NotifyIcon With {
                    .Icon = SystemIcons.Information,
                    .Text = "Mirobex: доступно обновление",
                    .BalloonTipIcon = ToolTipIcon.Info,
                    .BalloonTipTitle = "Доступно обновление Mirobex"
                }
                AddHandler _notification.BalloonTipClicked, AddressOf NotificationClicked

                ' Fires 15 s after showing, 5 s after the 10 s balloon, to hide the tray icon
                ' again.
                _notificationCleanup = New System.Windows.Forms.Timer With {
                    .Interval = 15000
                }
                AddHandler _notificationCleanup.Tick,
                    Sub(sender As Object, args As EventArgs)
                        _notificationCleanup.Stop()
                        If _notification IsNot Nothing Then
                            _notification.Visible = False
                        End If
                    End Sub
            End If

            ' Stopping first restarts the 15 s countdown, so a hide scheduled by an earlier
            ' balloon cannot cut this one short.
            _notificationCleanup.Stop()
            _notification.BalloonTipText = "Доступна версия " & DisplayVersion(release.Version) &
                ". Нажмите, чтобы открыть сведения и загрузку."
            _notification.Visible = True
            _notification.ShowBalloonTip(10000)
            _notificationCleanup.Start()
        End Sub

        Private Shared Sub NotificationClicked(sender As Object, e As EventArgs)
            If _notification IsNot Nothing Then
                _notification.Visible = False
            End If

            ' Only one dialog exists at a time; the FormClosed handler clears the reference so the
            ' next click builds a fresh one, while an existing dialog is restored and focused
            ' instead.
            If _dialog Is Nothing OrElse _dialog.IsDisposed Then
                _dialog = New UpdateDialog
                AddHandler _dialog.FormClosed,
                    Sub(closedSender As Object, args As FormClosedEventArgs)
                        _dialog = Nothing
                    End Sub
                _dialog.Show()
            Else
                If _dialog.WindowState = FormWindowState.Minimized Then
                    _dialog.WindowState = FormWindowState.Normal
                End If

                _dialog.Show()
                _dialog.BringToFront()
                _dialog.Activate()
            End If

            ' Copied to a local because closing the dialog sets _dialog to Nothing; BeginInvoke
            ' queues CheckNow to run after this handler returns.
            Dim dialog = _dialog
            If dialog IsNot Nothing AndAlso Not dialog.IsDisposed Then
                dialog.BeginInvoke(CType(Sub() dialog.CheckNow(), MethodInvoker))
            End If
        End Sub

        ''' <summary>
        ''' Runs the action on the dispatcher's thread, queued with BeginInvoke from other threads
        ''' or run inline when already there. It does nothing once the dispatcher is gone, and an
        ''' InvalidOperationException from a handle destroyed in between drops the action.
        ''' </summary>
        Private Shared Sub DispatchToUi(action As Action)
            Dim uiControl = _dispatcher
            If uiControl Is Nothing OrElse uiControl.IsDisposed OrElse Not uiControl.IsHandleCreated Then
                Return
            End If

            Try
                If uiControl.InvokeRequired Then
                    uiControl.BeginInvoke(CType(Sub() action(), MethodInvoker))
                Else
                    action()
                End If
            Catch ex As InvalidOperationException
            End Try
        End Sub

        ''' <summary>
        ''' Cancels first so an in-flight fetch stops and any already queued CheckOnUiThread or
        ''' CompleteCheck returns without acting.
        ''' </summary>
        Private Shared Sub ApplicationExiting(sender As Object, e As EventArgs)
            SyncLock InitializationLock
                If Not _initialized Then
                    Return
                End If

                _shutdown.Cancel()

                _timer.Stop()
                _timer.Dispose()
                If _notificationCleanup IsNot Nothing Then
                    _notificationCleanup.Stop()
                    _notificationCleanup.Dispose()
                    _notificationCleanup = Nothing
                End If
                If _notification IsNot Nothing Then
                    _notification.Visible = False
                    _notification.Dispose()
                    _notification = Nothing
                End If
                If _dialog IsNot Nothing AndAlso Not _dialog.IsDisposed Then
                    _dialog.Dispose()
                End If
                _dialog = Nothing
                _dispatcher.Dispose()
                _shutdown.Dispose()
                ' Clearing both flags lets a later CheckIfDue rebuild everything from scratch.
                _initialized = False
                _isChecking = False
            End SyncLock
        End Sub

        ''' <summary>
        ''' Prefers the version stamped on the assembly's file, falling back to the assembly version
        ''' when that text is missing or does not parse.
        ''' </summary>
        Private Shared Function CurrentFileVersion() As Version
            Dim versionText = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileVersion
            Dim parsed As Version = Nothing
            If Version.TryParse(versionText, parsed) Then
                Return parsed
            End If
            Return Assembly.GetExecutingAssembly().GetName().Version
        End Function

        Private Shared Function DisplayVersion(value As Version) As String
            Return If(value.Revision = 0,
                String.Format(CultureInfo.InvariantCulture, "{0}.{1}.{2}", value.Major, value.Minor, value.Build),
                value.ToString())
        End Function

        ''' <summary>
        ''' An Async Sub, so the caller does not wait and nothing propagates out; a failed fetch
        ''' still reaches CompleteCheck with a null release.
        ''' </summary>
        Private Shared Async Sub CheckInBackground(attemptUtc As DateTime, cancellationToken As CancellationToken)
            Dim release As UpdateRelease = Nothing
            Try
                Using client = New UpdateClient
                    ' ConfigureAwait(False) lets the continuation run on any thread, which is why
                    ' the result goes through DispatchToUi.
                    release = Await client.CheckAsync(cancellationToken).ConfigureAwait(False)
                End Using
            Catch ex As OperationCanceledException When cancellationToken.IsCancellationRequested
                Return
            Catch
            End Try

            DispatchToUi(Sub() CompleteCheck(attemptUtc, release))
        End Sub

    End Class

End Namespace
