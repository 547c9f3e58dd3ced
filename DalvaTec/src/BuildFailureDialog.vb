''' <summary>
''' Shows a build failure report: the stage, the reason, the advice and the exception details.
''' </summary>
Friend NotInheritable Class BuildFailureDialog
    Inherits Form

    ''' <summary>
    ''' Throws at once on Nothing; the window caption comes from the report, and the text box shows
    ''' the report's full ToString text.
    ''' </summary>
    Friend Sub New(report As BuildFailureReport)
        If report Is Nothing Then Throw New ArgumentNullException(NameOf(report))
        Text = report.Caption
        AutoScaleMode = AutoScaleMode.Dpi
        Font = SystemFonts.MessageBoxFont
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(640, 420)
        MirobexWindowIcon.Apply(Me)

        ' Line breaks are brought to CRLF, which a multiline TextBox needs: each LF becomes CRLF,
        ' then the CR CR LF this makes from an existing CRLF is folded back, so "a\r\nb" stays
        ' "a\r\nb".
        Dim details As New TextBox() With {
            .Dock = DockStyle.Fill,
            .Multiline = True,
            .ReadOnly = True,
            .ScrollBars = ScrollBars.Both,
            .WordWrap = False,
            .Text = report.ToString().Replace(vbLf, vbCrLf).Replace(vbCr & vbCrLf, vbCrLf)
        }
        Dim closeButton As New Button() With {
            .Text = "Закрыть",
            .DialogResult = DialogResult.OK,
            .Dock = DockStyle.Right,
            .Width = 110
        }
        Dim buttons As New Panel() With {.Dock = DockStyle.Bottom, .Height = 36, .Padding = New Padding(6)}
        buttons.Controls.Add(closeButton)
        ' The text box is added before the panel, so the panel is docked first at the bottom and
        ' the filling text box takes only the space above it.
        Controls.Add(details)
        Controls.Add(buttons)
        ' Both Enter and Esc close the dialog through the one button.
        AcceptButton = closeButton
        CancelButton = closeButton
    End Sub
End Class
