''' <summary>
''' A WinForms control fills its parent and paints one page of a working drawing book session, inset
''' 16 pixels from each edge. SelectPage stores the page id and invalidates the control, so OnPaint
''' redraws it. If no page is selected, or drawing throws InvalidOperationException, a text message
''' is painted instead. The session is required at construction and never replaced.
''' </summary>
Friend NotInheritable Class WorkingDrawingBookPreviewControl
    Inherits Control

    Private ReadOnly book As DrawingCore.WorkingDrawingBookSession
    Private pageIdValue As String

    Friend Sub New(session As DrawingCore.WorkingDrawingBookSession)
        If session Is Nothing Then
            Throw New ArgumentNullException(NameOf(session))
        End If
        book = session
        DoubleBuffered = True
        Dock = DockStyle.Fill
        BackColor = BridgeModernDialogStyle.CanvasColor
        MinimumSize = New Size(420, 320)
    End Sub

    Friend ReadOnly Property PageId As String
        Get
            Return pageIdValue
        End Get
    End Property

    Friend Sub SelectPage(pageId As String)
        pageIdValue = pageId
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.Clear(BackColor)
        If String.IsNullOrEmpty(pageIdValue) Then
            DrawMessage(e.Graphics, "Выберите лист.")
            Return
        End If
        Try
            ' Math.Max keeps the target size at least 1, so a 20-pixel-wide control gets width 1
            ' rather than -12.
            book.DrawPage(pageIdValue, e.Graphics, New RectangleF(16, 16, Math.Max(1, ClientSize.Width - 32), Math.Max(1, ClientSize.Height - 32)), True, 1, 0, 0)
        Catch ex As InvalidOperationException
            DrawMessage(e.Graphics, ex.Message)
        End Try
    End Sub

    Private Sub DrawMessage(graphics As Graphics, message As String)
        Using brush As New SolidBrush(BridgeModernDialogStyle.MutedTextColor)
            graphics.DrawString(message, Font, brush, New RectangleF(20, 20, Math.Max(1, ClientSize.Width - 40), 80))
        End Using
    End Sub
End Class
