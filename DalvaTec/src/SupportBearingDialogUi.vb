' Shared form-building and number helpers support a dialog that edits a bearing height measured
' either from the beam edge or from the raised crest, which sits d (drain) above the edge. The
' dialog keeps the height in edge form (canonical) and converts typed text through
' SupportBearingInputGeometry. Switching the basis rewrites the text in the new basis. Every text
' change recalculates both readings and repaints a scaled sketch. Apply converts the text once
' more and sets DialogResult to OK only when that conversion succeeds, so the caller reads the
' result from EdgeHeight.
Imports System.Drawing
Imports System.Windows.Forms

Friend NotInheritable Class SupportBearingDialogUi
    Friend Shared Function Number(ByVal text As String) As Double
        ' Blank text is rejected with a message before parsing, so callers that catch the
        ' exception can show it directly. Parsing is left to SupportNumericInput.TryReadOptional,
        ' which writes into value.
        If SupportNumericInput.IsBlank(text) Then Throw New ArgumentException("Введите число.")
        Dim value As Double = Nothing
        SupportNumericInput.TryReadOptional(text, "размер", value)
        Return value
    End Function

    Friend Shared Function Format(ByVal value As Double) As String
        ' Shows up to nine decimals in the user's culture and drops trailing zeros: 1.5 gives
        ' "1.5" (or "1,5"), and 2.0 gives "2".
        Return value.ToString("0.#########", Globalization.CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' Prepares the form as a centred, fixed-ratio dialog and returns an empty single-column
    ''' layout; the caller must fill it and add it to form.Controls itself.
    ''' </summary>
    Friend Shared Function Body(ByVal form As Form, ByVal title As String, ByVal size As Size) As TableLayoutPanel
        form.Text = title
        form.Font = New Font("Segoe UI", 10.0F)
        form.StartPosition = FormStartPosition.CenterParent
        form.Size = size
        ' Using the design size as the minimum stops the dialog from shrinking below its layout.
        form.MinimumSize = size
        form.MinimizeBox = False
        form.MaximizeBox = False
        Return New TableLayoutPanel() With {.Dock = DockStyle.Fill, .Padding = New Padding(14), .ColumnCount = 1}
    End Function

    Friend Shared Function Buttons(ByVal form As Form, ByVal apply As Button) As FlowLayoutPanel
        ' Because Cancel carries DialogResult.Cancel, clicking it or pressing Esc closes the form
        ' with no handler. Apply has no DialogResult, so its click handler must set one.
        Dim cancel As New Button() With {.Text = "Отмена", .DialogResult = DialogResult.Cancel, .AutoSize = True}
        form.CancelButton = cancel
        form.AcceptButton = apply
        ' With right-to-left flow, the first control added (Cancel) sits at the right edge and
        ' Apply sits to its left.
        Dim panel As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft}
        panel.Controls.Add(cancel)
        panel.Controls.Add(apply)
        Return panel
    End Function

    ''' <summary>
    ''' Gives the label 60% of the width and the input 40%. The passed control's Dock is overwritten
    ''' to Fill.
    ''' </summary>
    Friend Shared Function InputRow(ByVal label As String, ByVal control As Control) As TableLayoutPanel
        Dim row As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2}
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 60.0F))
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 40.0F))
        row.Controls.Add(New Label() With {.Text = label, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 0)
        control.Dock = DockStyle.Fill
        row.Controls.Add(control, 1, 0)
        Return row
    End Function
End Class

Friend NotInheritable Class SupportBearingHeightDialog
    Inherits Form

    Private ReadOnly basis As New ComboBox() With {.Name = "HeightBasis", .DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly value As New TextBox() With {.Name = "HeightValue"}
    Private ReadOnly result As New Label() With {.Dock = DockStyle.Fill}
    Private ReadOnly sketch As New PictureBox() With {.Dock = DockStyle.Fill, .BackColor = Color.White}
    ''' <summary>
    ''' Rise of the crest above the edge (d), fixed for the dialog's lifetime and used for every
    ''' conversion.
    ''' </summary>
    Private ReadOnly drain As Double
    ''' <summary>
    ''' Last valid height expressed from the edge. It survives basis switches, so an invalid entry
    ''' does not lose the value.
    ''' </summary>
    Private canonical As Double
    ''' <summary>
    ''' Basis in which value.Text is currently written. SwitchBasis needs it because the combo box
    ''' already shows the new basis when the event fires.
    ''' </summary>
    Private priorBasis As SupportBearingHeightBasis
    Private updating As Boolean

    Friend ReadOnly Property EdgeHeight As Double
        Get
            ' Throws for blank, non-finite or negative text. Example: crest basis (index 1), text
            ' 1.2 and drain 0.3 give 1.5.
            Return SupportBearingInputGeometry.ToEdgeHeight(SupportBearingDialogUi.Number(value.Text), drain, CType(basis.SelectedIndex, SupportBearingHeightBasis))
        End Get
    End Property

    Friend Sub New(ByVal edge As Double, ByVal drainValue As Double)
        drain = drainValue
        canonical = edge
        Name = "SupportBearingHeightDialog"
        Dim layout = SupportBearingDialogUi.Body(Me, "Высота подферменника", New Size(640, 480))
        layout.RowCount = 6
        ' Three 42 px rows hold the inputs and the d label. The 56 px row leaves room for the
        ' two-line result message.
        For Each height As Single In {42, 42, 42, 56} : layout.RowStyles.Add(New RowStyle(SizeType.Absolute, height)) : Next
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 42.0F))
        basis.Items.AddRange({"От ребра ригеля", "От гребня ригеля"})
        basis.SelectedIndex = 0
        value.Text = SupportBearingDialogUi.Format(edge)
        layout.Controls.Add(SupportBearingDialogUi.InputRow("Начало отсчёта", basis), 0, 0)
        layout.Controls.Add(SupportBearingDialogUi.InputRow("Высота, м", value), 0, 1)
        layout.Controls.Add(New Label() With {.Text = "Подъём гребня d = " & SupportBearingDialogUi.Format(drain) & " м", .Dock = DockStyle.Fill}, 0, 2)
        layout.Controls.Add(result, 0, 3)
        layout.Controls.Add(sketch, 0, 4)
        Dim apply As New Button() With {.Text = "Применить", .AutoSize = True}
        layout.Controls.Add(SupportBearingDialogUi.Buttons(Me, apply), 0, 5)
        Controls.Add(layout)
        ' Handlers are attached only after SelectedIndex and Text are initialised, so those
        ' assignments do not fire SwitchBasis or RefreshValue early. The explicit RefreshValue
        ' call at the end produces the first readout.
        AddHandler basis.SelectedIndexChanged, Sub() SwitchBasis()
        AddHandler value.TextChanged, Sub() RefreshValue()
        AddHandler apply.Click, Sub() ApplyValue()
        AddHandler sketch.Paint, AddressOf DrawHeight
        RefreshValue()
    End Sub

    Private Sub RefreshValue()
        Try
            Dim displayed = SupportBearingDialogUi.Number(value.Text)
            ' Index 0 is read as the edge basis. Unlike ToEdgeHeight, this does not reject
            ' negatives, so the user sees a warning instead of an error while typing.
            Dim edge = If(basis.SelectedIndex = 0, displayed, displayed + drain)
            ' Warns when the top would sit below the crest. Example: edge basis, text 0.1 and d
            ' 0.3 give a crest height of −0.2.
            result.Text = "От ребра: " & SupportBearingDialogUi.Format(edge) & " м; от гребня: " & SupportBearingDialogUi.Format(edge - drain) & " м." & If(displayed < 0 OrElse edge - drain < 0, Environment.NewLine & "Верх ниже гребня: измените высоту перед применением.", "")
        Catch ex As Exception
            ' Parse errors from Number, such as the blank-input message, replace the readout.
            result.Text = ex.Message
        End Try
        sketch.Invalidate()
    End Sub

    Private Sub DrawHeight(ByVal sender As Object, ByVal e As PaintEventArgs)
        Dim top As Double
        Try
            Dim displayed = SupportBearingDialogUi.Number(value.Text)
            top = If(basis.SelectedIndex = 0, displayed, displayed + drain)
        Catch
            ' When the text cannot be parsed, the sketch is left blank.
            Return
        End Try
        ' Fits the larger of |top| and d into the picture height minus 65 px of margin; the 0.1
        ' floor prevents division by zero. Example: height 465, top 1.5 and d 0.3 give a scale of
        ' 400/1.5 ≈ 266.7, bottom 437, deck 357 and apex 37.
        Dim scale = (sketch.Height - 65) / Math.Max(.1, Math.Max(Math.Abs(top), drain))
        Dim bottom = sketch.Height - 28
        Dim deck = CSng(bottom - drain * scale)
        Dim apex = CSng(bottom - top * scale)
        Using ink As New Pen(Color.DimGray, 2.0F), scaleInk As New Pen(Color.FromArgb(55, 105, 155), 1.0F), fill As New SolidBrush(Color.FromArgb(55, 105, 155))
            ' The beam section is drawn as a gable: from the bottom corners up to the crest at
            ' mid-width, d above the bottom.
            e.Graphics.DrawLines(ink, {New PointF(110.0F, bottom), New PointF(CSng(sketch.Width / 2), deck), New PointF(sketch.Width - 110.0F, bottom)})
            e.Graphics.DrawLine(ink, 105.0F, apex, sketch.Width - 105.0F, apex)
            e.Graphics.DrawLine(scaleInk, 80.0F, bottom, 80.0F, apex)
            e.Graphics.DrawString("h ребро", Font, fill, 5.0F, (bottom + apex) / 2)
            e.Graphics.DrawLine(scaleInk, sketch.Width - 80.0F, deck, sketch.Width - 80.0F, apex)
            Dim upperHeight = e.Graphics.MeasureString("h гребень", Font)
            e.Graphics.DrawString("h гребень", Font, fill, sketch.Width - 88.0F - upperHeight.Width, (deck + apex - upperHeight.Height) / 2)
            For Each track In {bottom, apex}
                e.Graphics.DrawLine(scaleInk, 76.0F, CSng(track), 84.0F, CSng(track))
            Next
            For Each track In {deck, apex}
                e.Graphics.DrawLine(scaleInk, sketch.Width - 84.0F, CSng(track), sketch.Width - 76.0F, CSng(track))
            Next
            e.Graphics.DrawString("Сечение · d = " & SupportBearingDialogUi.Format(drain) & " м", Font, fill, 140.0F, bottom + 4.0F)
        End Using
    End Sub

    Private Sub SwitchBasis()
        If updating Then Return
        ' Reads the text in the old basis. If it does not parse or is negative, the previous
        ' canonical value is kept.
        Try : canonical = SupportBearingInputGeometry.ToEdgeHeight(SupportBearingDialogUi.Number(value.Text), drain, priorBasis) : Catch : End Try
        priorBasis = CType(basis.SelectedIndex, SupportBearingHeightBasis)
        updating = True
        ' Rewrites the same height in the newly selected basis. Example: d 0.3 and canonical 1.5
        ' show "1.2" for crest and "1.5" for edge.
        value.Text = SupportBearingDialogUi.Format(SupportBearingInputGeometry.DisplayedHeight(canonical, drain, priorBasis))
        updating = False
        RefreshValue()
    End Sub

    Private Sub ApplyValue()
        ' Accepts any non-negative displayed value. Setting DialogResult closes the form; on
        ' failure the message appears in the result label and the dialog stays open.
        Try : canonical = EdgeHeight : DialogResult = DialogResult.OK : Catch ex As Exception : result.Text = ex.Message : End Try
    End Sub
End Class
