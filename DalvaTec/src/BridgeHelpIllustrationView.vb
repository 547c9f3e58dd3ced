' Displays a help illustration loaded from an embedded resource. The image is scaled to fit,
' centred in the control, and overlaid with the illustration's hotspots as translucent blue
' rectangles. The public constructor makes the view clickable. A click opens a modal window
' holding a second, non-clickable view with its own copy of the bitmap. ShowIllustration replaces
' and disposes the current image, and OnPaint relies on FitBounds so the image and hotspots share
' the same scaled rectangle.
Imports System.Drawing.Drawing2D
Imports System.IO

Partial Public NotInheritable Class BridgeHelpIllustrationView
    Inherits Control

    ''' <summary>
    ''' Bitmap owned by this control; ShowIllustration disposes the one it replaces, and the
    ''' enlarged view gets a separate copy through SetImageCopy.
    ''' </summary>
    Private _image As Image
    Private _illustration As BridgeHelpIllustration
    ''' <summary>
    ''' False only for the enlarged view created in OnClick, so clicking inside that window cannot
    ''' open further windows.
    ''' </summary>
    Private ReadOnly _allowEnlarge As Boolean

    Public Sub New()
        Me.New(True)
    End Sub

    Private Sub New(allowEnlarge As Boolean)
        _allowEnlarge = allowEnlarge
        Name = "HelpIllustration"
        BackColor = Color.FromArgb(243, 246, 250)
        Cursor = If(allowEnlarge, Cursors.Hand, Cursors.Default)
        DoubleBuffered = True
        MinimumSize = New Size(240, 180)
        Size = New Size(720, 390)
        AccessibleName = If(allowEnlarge,
            "Иллюстрация к статье; щёлкните для увеличения",
            "Увеличенная иллюстрация к статье")
    End Sub

    Public Sub ShowIllustration(illustration As BridgeHelpIllustration)
        ' The new image is loaded before the old one is disposed, so the field never points at a
        ' disposed bitmap. A null illustration or a missing resource yields Nothing and hides the
        ' control.
        Dim nextImage = LoadResourceImage(illustration)
        Dim previousImage = _image
        _image = nextImage
        _illustration = illustration

        If previousImage IsNot Nothing Then
            previousImage.Dispose()
        End If

        Visible = _image IsNot Nothing
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.Clear(BackColor)

        If _image IsNot Nothing Then
            Dim bounds = FitBounds(_image.Size, ClientRectangle)
            e.Graphics.InterpolationMode = InterpolationMode.HighQualityBicubic
            e.Graphics.DrawImage(_image, bounds)

            If _illustration IsNot Nothing Then
                Using fill As New SolidBrush(Color.FromArgb(42, 37, 99, 235))
                    Using pen As New Pen(Color.FromArgb(37, 99, 235), 3.0F)
                        For Each relativeHotspot In _illustration.Hotspots
                            ' Hotspots are scaled against the fitted image bounds rather than the
                            ' client area, so they stay on the image when it is letterboxed.
                            Dim hotspot = BridgeHelpIllustrationCatalog.ScaleHotspot(relativeHotspot, bounds)
                            e.Graphics.FillRectangle(fill, hotspot)
                            e.Graphics.DrawRectangle(pen, hotspot.X, hotspot.Y, hotspot.Width, hotspot.Height)
                        Next
                    End Using
                End Using
            End If
        End If
    End Sub

    Protected Overrides Sub OnClick(e As EventArgs)
        MyBase.OnClick(e)

        If Not _allowEnlarge OrElse _image Is Nothing Then
            Return
        End If

        ' The Using block disposes the form after ShowDialog returns, and disposing the form also
        ' disposes this child view.
        Dim fullView As New BridgeHelpIllustrationView(False) With {.Dock = DockStyle.Fill}
        fullView.SetImageCopy(_image, _illustration)

        Using form As New Form With {
            .Text = "Иллюстрация справки",
            .StartPosition = FormStartPosition.CenterParent,
            .Size = New Size(1200, 820),
            .MinimumSize = New Size(720, 520),
            .ShowInTaskbar = False
        }
            MirobexWindowIcon.Apply(form)
            form.Controls.Add(fullView)
            form.ShowDialog(FindForm())
        End Using
    End Sub

    Private Sub SetImageCopy(source As Image, illustration As BridgeHelpIllustration)
        _image = New Bitmap(source)
        _illustration = illustration
        Visible = True
    End Sub

    Private Shared Function LoadResourceImage(illustration As BridgeHelpIllustration) As Image
        If illustration Is Nothing OrElse String.IsNullOrWhiteSpace(illustration.ResourceName) Then
            Return Nothing
        End If

        ' Image.FromStream needs its stream open for the image's lifetime, so a detached Bitmap
        ' copy is returned before the stream and source are disposed.
        Using stream = GetType(BridgeHelpIllustrationView).Assembly.GetManifestResourceStream(illustration.ResourceName)
            If stream Is Nothing Then
                Return Nothing
            End If

            Using source = Image.FromStream(stream)
                Return New Bitmap(source)
            End Using
        End Using
    End Function

    Private Shared Function FitBounds(imageSize As Size, available As Rectangle) As RectangleF
        ' A zero-size image or client area returns an empty rectangle, which avoids dividing by
        ' zero and draws nothing.
        If imageSize.Width <= 0 OrElse imageSize.Height <= 0 OrElse available.Width <= 0 OrElse available.Height <= 0 Then
            Return RectangleF.Empty
        End If

        ' The scale comes from the tighter axis: a 1000×500 image in a 720×390 area gives
        ' min(0.72, 0.78) = 0.72, so it is drawn 720×360 with a vertical offset of 15.
        Dim ratio = Math.Min(CSng(available.Width) / CSng(imageSize.Width), CSng(available.Height) / CSng(imageSize.Height))
        Dim width = imageSize.Width * ratio
        Dim height = imageSize.Height * ratio
        Return New RectangleF(available.X + (available.Width - width) / 2.0F,
                              available.Y + (available.Height - height) / 2.0F,
                              width,
                              height)
    End Function

End Class
