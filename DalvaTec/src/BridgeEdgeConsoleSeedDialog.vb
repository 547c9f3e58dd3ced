' Dialog that picks an edge console's starting section in one of two modes fixed at construction.
' In reference mode the user picks a series reference section and an outer attachment face, either
' from the list, on the preview sketch or by typing Y, Z and direction. In series mode the user
' picks a width and a length mark for a series UMK. RenderSeed rebuilds the preview and ApplyFace
' copies the chosen face into the fields. ValidateSelection checks the result through the profile
' factory and toggles the accept button.
Imports System.Globalization
Imports System.Windows.Forms
Imports System.Drawing

Friend Partial Class BridgeEdgeConsoleSeedDialog

    Private ReadOnly style As New BridgeModernDialogStyle()
    Private ReadOnly referenceMode As Boolean
    ''' <summary>
    ''' True while code itself changes controls. Handlers, RenderSeed and ValidateSelection return
    ''' early, so programmatic changes don't re-render, re-validate or bounce the selection between
    ''' list and preview.
    ''' </summary>
    Private updating As Boolean

    Friend Sub New(ByVal isReference As Boolean)
        referenceMode = isReference
        Text = If(isReference, "Справочное сечение — грань примыкания", "УМК — исходные размеры по серии")
        style.ConfigureForm(Me, New Size(840, 720), New Size(740, 620)) : AddHandler Disposed, Sub() style.Dispose()
        Dim card As Panel = style.CreateCard(14) : card.Margin = New Padding(16, 10, 16, 10)
        Dim rows As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 6}
        rows.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        rows.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        rows.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        ' Row 2 holds the advanced toggle and has height only in reference mode. Row 3 holds the
        ' advanced panel and stays at zero height until the toggle is checked.
        rows.RowStyles.Add(New RowStyle(SizeType.Absolute, If(isReference, 30, 0)))
        rows.RowStyles.Add(New RowStyle(SizeType.Absolute, 0))
        rows.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        rows.RowStyles.Add(New RowStyle(SizeType.Absolute, 56)) : card.Controls.Add(rows)
        choice.Items.AddRange(If(isReference,
            New Object() {"T75.15", "T150.15", "T75.35", "T150.35", "T75.60", "T150.60", "OB15", "OB60"},
            New Object() {350, 380, 390, 400, 580, 590, 600, 650, 780, 800, 850, 880, 1000, 1080, 1130,
                          1140, 1150, 1250, 1330, 1340, 1350, 1450}))
        length.Items.AddRange(New Object() {1200, 1500, 1800, 2100, 2400, 3300})
        sign.Items.AddRange(New Object() {"По исходной Y (+1)", "Против исходной Y (−1)"})
        For Each combo As ComboBox In {choice, length, sign, faceChoice}
            style.ConfigureCombo(combo, False)
        Next
        rows.Controls.Add(SupportBearingDialogUi.InputRow(If(isReference, "Справочное сечение", "Ширина f, мм"), choice), 0, 0)
        rows.Controls.Add(SupportBearingDialogUi.InputRow(If(isReference, "Грань со стороны балки", "Марка длины, см"),
                                                          If(isReference, faceChoice, length)), 0, 1)
        advancedToggle.Visible = isReference : rows.Controls.Add(advancedToggle, 0, 2)
        Dim index As Integer
        For index = 0 To 2
            advancedPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100 / 3))
        Next
        advancedPanel.Controls.Add(CoordinateField("Y грани, мм", y), 0, 0)
        advancedPanel.Controls.Add(CoordinateField("Z верха грани, мм", z), 1, 0)
        advancedPanel.Controls.Add(CoordinateField("Направление исходной оси", sign), 2, 0)
        advancedPanel.Visible = False : rows.Controls.Add(advancedPanel, 0, 3)
        rows.Controls.Add(preview, 0, 4) : rows.Controls.Add(feedback, 0, 5)
        Dim footer As FlowLayoutPanel = style.CreateFooter("Принять сечение", AddressOf OnAccept, Me, True)
        Dim hint As String = If(isReference,
            "Выберите наружную грань на эскизе или в списке. Это основное сечение, не полное армированное изделие.",
            "Размеры серии — отправная точка. Сечение и длину можно изменить в конструкторе.")
        Controls.Add(style.CreateRoot(style.CreateHeader(If(isReference, "Примыкание к балке", "Консоль УМК"), hint), card, footer))
        AddHandler advancedToggle.CheckedChanged, Sub()
                                                      ' Unchecking restores the fields to the selected
                                                      ' face, dropping typed coordinates.
                                                      advancedPanel.Visible = advancedToggle.Checked : rows.RowStyles(3).Height = If(advancedToggle.Checked, 62, 0)
                                                      If Not advancedToggle.Checked Then ApplyFace()
                                                      rows.PerformLayout()
                                                  End Sub
        AddHandler faceChoice.SelectedIndexChanged, AddressOf SelectFaceFromChoice
        ' This handler has no updating guard, so a user commit always re-applies the selected
        ' face.
        AddHandler faceChoice.SelectionChangeCommitted, Sub() ApplyFace()
        AddHandler preview.SelectedFaceChanged, AddressOf SelectFaceFromPreview
        AddHandler choice.SelectedIndexChanged, Sub() RenderSeed()
        AddHandler length.SelectedIndexChanged, Sub() If Not updating AndAlso Not referenceMode AndAlso choice.SelectedIndex >= 0 Then RenderSeed()
        AddHandler y.TextChanged, Sub() If Not updating Then ValidateSelection()
        AddHandler z.TextChanged, Sub() If Not updating Then ValidateSelection()
        AddHandler sign.SelectedIndexChanged, Sub() If Not updating Then ValidateSelection()
        ' Length and sign are set with handlers muted. Setting choice last, unmuted, triggers the
        ' first RenderSeed.
        updating = True : length.SelectedIndex = 0 : sign.SelectedIndex = 0 : updating = False : choice.SelectedIndex = 0
    End Sub

    Private Shared Function CoordinateField(ByVal caption As String, ByVal control As Control) As Control
        Dim panel As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2}
        panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 24))
        panel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        panel.Controls.Add(New Label() With {.Text = caption, .Dock = DockStyle.Fill, .AutoEllipsis = True}, 0, 0)
        panel.Controls.Add(control, 0, 1)
        Return panel
    End Function

    Private Sub ApplyFace()
        Dim face As BridgeEdgeConsoleAttachmentFace = preview.SelectedFace
        If Not referenceMode OrElse face Is Nothing Then
            ValidateSelection()
        Else
            updating = True
            ' Faces are stored in metres and shown in millimetres. For example, RootY 0.125
            ' displays as 125, and the RootY property reads it back as 0.125.
            y.Text = (face.RootY * 1000).ToString("0.#########", CultureInfo.CurrentCulture)
            z.Text = (face.RootZ * 1000).ToString("0.#########", CultureInfo.CurrentCulture)
            ' All three fields are written while muted, so their handlers skip half-updated
            ' values; one validation runs afterwards.
            sign.SelectedIndex = If(face.OutwardSign = 1, 0, 1) : updating = False : ValidateSelection()
        End If
    End Sub

    Private Function ValidateSelection() As Boolean
        ' Returns False without touching feedback while muted, before an accept button exists, or
        ' with no section chosen.
        If updating OrElse AcceptButton Is Nothing OrElse choice.SelectedIndex < 0 Then
            Return False
        End If
        Try
            If referenceMode Then
                If preview.Faces.Count = 0 Then Throw New ArgumentException("В этом сечении нет подходящей наружной грани примыкания.")
                ' Called only to see whether it throws. Each read of Reference builds the section
                ' again from the selected name.
                BridgeEdgeConsoleProfileFactory.AttachReference(Reference, RootY, RootZ, OutwardSign)
                preview.SetAttachment(RootY, RootZ, OutwardSign, True)
                updating = True
                Try
                    ' Syncs the list to the face the preview matched for the current coordinates.
                    ' With no match the list is cleared, muted so SelectFaceFromChoice does not
                    ' fire.
                    faceChoice.SelectedItem = preview.SelectedFace
                    If preview.SelectedFace Is Nothing Then
                        faceChoice.SelectedIndex = -1
                    End If
                Finally
                    updating = False
                End Try
                feedback.Text = Reference.SourceNote & If(preview.SelectedFace Is Nothing,
                    " Точная привязка вне списка граней принята.",
                    " Грань примыкания выбрана; размеры исходного сечения сохранены.")
            Else
                ' Built only to check the width and length pair; the result is discarded.
                BridgeEdgeConsoleProfileFactory.CreateSeriesUmk(WidthMm, LengthCm)
                feedback.Text = "После принятия профиль можно отредактировать. Размещение на балке проверяется в основном окне."
            End If
            feedback.ForeColor = BridgeModernDialogStyle.MutedTextColor : CType(AcceptButton, Button).Enabled = True : Return True
        Catch ex As Exception
            ' Any failure disables accept and marks the preview invalid, so OnAccept cannot close
            ' on a rejected selection.
            feedback.Text = "Привязка недопустима: " & ex.Message : feedback.ForeColor = Color.Firebrick
            preview.ShowInvalidAttachment() : CType(AcceptButton, Button).Enabled = False : Return False
        End Try
    End Function

    Private Sub OnAccept(ByVal sender As Object, ByVal e As EventArgs)
        ' Checks again, so the dialog only closes with OK on a selection the factory accepts.
        If ValidateSelection() Then
            Me.DialogResult = DialogResult.OK : Me.Close()
        End If
    End Sub

    Friend ReadOnly Property Reference As BridgeEdgeConsoleReferenceProfile
        Get
            Return BridgeEdgeConsoleProfileFactory.CreateSeriesReference(CStr(choice.SelectedItem))
        End Get
    End Property

    Friend ReadOnly Property RootY As Double
        Get
            ' Converts the millimetre text to metres.
            Return SupportBearingDialogUi.Number(y.Text) / 1000.0
        End Get
    End Property

    Friend ReadOnly Property RootZ As Double
        Get
            Return SupportBearingDialogUi.Number(z.Text) / 1000.0
        End Get
    End Property

    Friend ReadOnly Property OutwardSign As Integer
        Get
            Return If(sign.SelectedIndex = 0, 1, -1)
        End Get
    End Property

    Friend ReadOnly Property WidthMm As Integer
        Get
            ' Meaningful only in series mode, where choice items are integer widths.
            Return CInt(choice.SelectedItem)
        End Get
    End Property

    Friend ReadOnly Property LengthCm As Integer
        Get
            Return CInt(length.SelectedItem)
        End Get
    End Property

    Private Sub RenderSeed()
        If updating OrElse choice.SelectedIndex < 0 Then
            Exit Sub
        End If
        updating = True
        Try
            If referenceMode Then
                ' DataSource is cleared before DisplayMember is set and the new face list is
                ' bound, so the list shows face labels.
                preview.SetReference(Reference) : faceChoice.DataSource = Nothing : faceChoice.DisplayMember = "Label"
                faceChoice.DataSource = preview.Faces.ToList() : faceChoice.SelectedItem = preview.SelectedFace
            Else
                ' In series mode the UMK profile is wrapped in a reference so the same preview can
                ' draw it, with face picking off.
                preview.SetReference(New BridgeEdgeConsoleReferenceProfile() With {.Definition = BridgeEdgeConsoleGeometry.Profile(BridgeEdgeConsoleProfileFactory.CreateSeriesUmk(WidthMm, LengthCm))})
                preview.AllowFaceSelection = False
            End If
        Catch ex As Exception
            preview.SetReference(Nothing) : feedback.Text = "Сечение недоступно: " & ex.Message : feedback.ForeColor = Color.Firebrick
            ' Exits before the final validation, so accept stays disabled for a section that
            ' cannot be built; Finally still clears updating.
            CType(AcceptButton, Button).Enabled = False : Exit Sub
        Finally
            updating = False
        End Try
        ' Runs after updating is cleared, since ApplyFace and ValidateSelection both stop early
        ' while it is set.
        If referenceMode Then ApplyFace() Else ValidateSelection()
    End Sub

    Private Sub SelectFaceFromChoice(ByVal sender As Object, ByVal e As EventArgs)
        If updating Then
            Exit Sub
        End If
        Dim item As BridgeEdgeConsoleAttachmentFace = TryCast(faceChoice.SelectedItem, BridgeEdgeConsoleAttachmentFace)
        If Not item Is Nothing Then
            ' Moves the preview's selection to the picked face by Id before copying it into the
            ' fields.
            preview.SelectFace(item.Id)
        End If
        ApplyFace()
    End Sub

    Private Sub SelectFaceFromPreview(ByVal sender As Object, ByVal e As EventArgs)
        If updating OrElse Not referenceMode Then
            Exit Sub
        End If
        ' The list is set muted so SelectFaceFromChoice does not re-select in the preview; the
        ' face is then applied.
        updating = True : faceChoice.SelectedItem = preview.SelectedFace : updating = False : ApplyFace()
    End Sub
End Class
