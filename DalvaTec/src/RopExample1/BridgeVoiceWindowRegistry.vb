' Tracks the drawing context menu and keeps at most one support lab window and one projection lab
' window open. It also remembers the context object each lab was opened for. The Show methods
' bring an existing lab forward when it is undisposed, visible and opened for the same context
' reference; the projection lab must also show the same kind. Otherwise they replace the lab and
' return True only when a new form was shown. Each FormClosed handler and failure path clears the
' shared fields only while they still point to its own form. This way, an older form closing
' cannot wipe the record of a newer one.
Option Strict On

Imports System.Windows.Forms
Imports DalvaTec.DrawingCore

Namespace RopExample1
    Friend NotInheritable Class BridgeVoiceWindowRegistry
        Private Shared _drawingMenu As ContextMenuStrip
        Private Shared _supportDrawingLab As SupportDrawingLabForm
        Private Shared _supportDrawingContext As Object
        Private Shared _projectionDrawingLab As ProjectionDrawingLabForm
        Private Shared _projectionDrawingContext As Object

        Private Sub New()
        End Sub

        Friend Shared Sub SetDrawingMenu(menu As ContextMenuStrip)
            _drawingMenu = menu
        End Sub

        ''' <summary>
        ''' The menu is cleared only if it is still the registered one, so a menu registered later
        ''' is not dropped.
        ''' </summary>
        Friend Shared Sub ClearDrawingMenu(menu As ContextMenuStrip)
            If ReferenceEquals(_drawingMenu, menu) Then _drawingMenu = Nothing
        End Sub

        ''' <summary>
        ''' Returns False when there is no menu, or it is disposed or hidden; otherwise returns
        ''' whether Close actually hid it.
        ''' </summary>
        Friend Shared Function CloseDrawingMenu() As Boolean
            Dim currentMenu = _drawingMenu
            If currentMenu Is Nothing OrElse currentMenu.IsDisposed OrElse Not currentMenu.Visible Then Return False
            currentMenu.Close(ToolStripDropDownCloseReason.CloseCalled)
            Return Not currentMenu.Visible
        End Function

        Friend Shared Function ShowSupportDrawingLab(factory As Func(Of ISupportDrawingSource), owner As IWin32Window) As Boolean
            ' The owner doubles as the context, so reuse needs the same owner reference.
            Return ShowSupportDrawingLab(factory, owner, owner)
        End Function

        Friend Shared Function ShowSupportDrawingLab(factory As Func(Of ISupportDrawingSource), context As Object, owner As IWin32Window) As Boolean
            If CanReuseSupportDrawingLab(_supportDrawingLab, _supportDrawingContext, context) Then
                _supportDrawingLab.Show()
                _supportDrawingLab.Activate()
                ' False means an existing window was reused rather than created.
                Return False
            End If

            ' A lab that cannot be reused is disposed before its replacement, whether it is
            ' hidden, disposed or tied to another context.
            If _supportDrawingLab IsNot Nothing Then
                _supportDrawingLab.Dispose()
                _supportDrawingLab = Nothing
                _supportDrawingContext = Nothing
            End If

            Dim lab As SupportDrawingLabForm = Nothing
            Try
                lab = New SupportDrawingLabForm(factory)
                _supportDrawingLab = lab
                _supportDrawingContext = context
                ' The identity check keeps a late close of this lab from clearing a newer lab that
                ' has replaced it.
                AddHandler lab.FormClosed, Sub(sender As Object, e As FormClosedEventArgs)
                                               If ReferenceEquals(_supportDrawingLab, lab) Then
                                                   _supportDrawingLab = Nothing
                                                   _supportDrawingContext = Nothing
                                               End If
                                               lab.Dispose()
                                           End Sub
                If owner Is Nothing Then
                    lab.Show()
                Else
                    lab.Show(owner)
                End If
                Return True
            Catch
                If ReferenceEquals(_supportDrawingLab, lab) Then
                    _supportDrawingLab = Nothing
                    _supportDrawingContext = Nothing
                End If
                If lab IsNot Nothing Then lab.Dispose()
                Throw
            End Try
        End Function

        Friend Shared Function CanReuseSupportDrawingLab(existing As Form, existingContext As Object, requestedContext As Object) As Boolean
            ' Contexts are compared by reference, so two Nothing contexts match while equal but
            ' distinct objects do not.
            Return existing IsNot Nothing AndAlso Not existing.IsDisposed AndAlso existing.Visible AndAlso ReferenceEquals(existingContext, requestedContext)
        End Function

        Friend Shared Function ShowProjectionDrawingLab(factory As Func(Of IProjectionDrawingSource), kind As ProjectionDrawingKind, context As Object, owner As IWin32Window) As Boolean
            ' The open lab's CurrentKind is compared, not the kind it was created with: a lab
            ' opened as X and switched to Y is reused for Y and replaced for X.
            Dim effectiveKind As ProjectionDrawingKind = If(_projectionDrawingLab Is Nothing, kind, _projectionDrawingLab.CurrentKind)
            If CanReuseProjectionDrawingLab(_projectionDrawingLab, _projectionDrawingContext, effectiveKind, context, kind) Then
                _projectionDrawingLab.Show()
                _projectionDrawingLab.Activate()
                Return False
            End If

            If _projectionDrawingLab IsNot Nothing Then
                Dim staleLab = _projectionDrawingLab
                ' Close, unlike Dispose, lets the form cancel closing in FormClosing; if it stays
                ' open and visible, it is activated and no new lab is created.
                staleLab.Close()
                If Not staleLab.IsDisposed AndAlso staleLab.Visible Then
                    staleLab.Activate()
                    Return False
                End If
                ' The FormClosed handler has normally cleared these already; this covers a close
                ' that left them set.
                If ReferenceEquals(_projectionDrawingLab, staleLab) Then
                    _projectionDrawingLab = Nothing
                    _projectionDrawingContext = Nothing
                End If
            End If

            Dim lab As ProjectionDrawingLabForm = Nothing
            Try
                lab = New ProjectionDrawingLabForm(factory, kind)
                _projectionDrawingLab = lab
                _projectionDrawingContext = context
                AddHandler lab.FormClosed, Sub(sender As Object, e As FormClosedEventArgs)
                                               If ReferenceEquals(_projectionDrawingLab, lab) Then
                                                   _projectionDrawingLab = Nothing
                                                   _projectionDrawingContext = Nothing
                                               End If
                                               lab.Dispose()
                                           End Sub
                If owner Is Nothing Then
                    lab.Show()
                Else
                    lab.Show(owner)
                End If
                Return True
            Catch
                If ReferenceEquals(_projectionDrawingLab, lab) Then
                    _projectionDrawingLab = Nothing
                    _projectionDrawingContext = Nothing
                End If
                If lab IsNot Nothing Then lab.Dispose()
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Adds kind equality to the support-lab reuse rules.
        ''' </summary>
        Friend Shared Function CanReuseProjectionDrawingLab(existing As Form, existingContext As Object, existingKind As ProjectionDrawingKind, requestedContext As Object, requestedKind As ProjectionDrawingKind) As Boolean
            Return CanReuseSupportDrawingLab(existing, existingContext, requestedContext) AndAlso existingKind = requestedKind
        End Function
    End Class
End Namespace
