' Modal dialog that asks for a name, prefilled with "Мосты", and builds its header, card and
' footer through one shared style object, which is disposed along with the form. The footer's
' button is handed AcceptChanges. That method trims the text. A blank result clears ModelName,
' shows the validation label, refocuses the box and leaves the dialog open. Otherwise it stores
' the trimmed name and sets DialogResult to OK, which closes the modal form. Typing hides the
' label again, and the whole text is selected when the dialog is shown. ModelName is therefore
' empty unless a non-blank name was accepted.
Partial Public Class BridgeCreateStructureDialog
    Inherits Form

    Private ReadOnly modernStyle As New BridgeModernDialogStyle()
    Private acceptedModelName As String = String.Empty

    Public ReadOnly Property ModelName As String
        Get
            Return acceptedModelName
        End Get
    End Property

    Public Sub New()
        InitializeDialog()
    End Sub

    Private Sub InitializeDialog()
        Text = "Создать сооружение"
        modernStyle.ConfigureForm(Me, New Size(580, 390), New Size(500, 370))

        Dim content As New Panel With {
            .Dock = DockStyle.Fill,
            .BackColor = BridgeModernDialogStyle.CanvasColor,
            .Padding = New Padding(18, 14, 18, 14)
        }
        Dim card = modernStyle.CreateCard(14)
        Dim layout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Margin = Padding.Empty
        }
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 38.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        layout.Controls.Add(New Label With {
            .AutoSize = True,
            .Text = "Имя подобъекта",
            .Font = modernStyle.BoldFont,
            .ForeColor = BridgeModernDialogStyle.TextColor,
            .Margin = New Padding(0, 0, 0, 6)
        }, 0, 0)

        modelNameTextBox.Dock = DockStyle.Fill
        modelNameTextBox.Text = "Мосты"
        modelNameTextBox.Margin = Padding.Empty
        layout.Controls.Add(modelNameTextBox, 0, 1)

        validationLabel.Dock = DockStyle.Fill
        validationLabel.Text = "Введите имя подобъекта."
        validationLabel.ForeColor = Color.FromArgb(185, 28, 28)
        validationLabel.Visible = False
        validationLabel.Margin = New Padding(0, 6, 0, 0)
        validationLabel.TextAlign = ContentAlignment.TopLeft
        layout.Controls.Add(validationLabel, 0, 2)

        card.Controls.Add(layout)
        content.Controls.Add(card)

        Dim footer = modernStyle.CreateFooter("Создать", AddressOf AcceptChanges, Me, True)
        Controls.Add(modernStyle.CreateRoot(
            modernStyle.CreateHeader("Создать сооружение", "Задайте имя подобъекта «Мосты» для нового сооружения."),
            content,
            footer))

        AddHandler modelNameTextBox.TextChanged, Sub()
                                                     validationLabel.Visible = False
                                                 End Sub
        AddHandler Shown, Sub() modelNameTextBox.SelectAll()
        AddHandler Disposed, Sub() modernStyle.Dispose()
    End Sub

    Private Sub AcceptChanges(sender As Object, e As EventArgs)
        Dim nextModelName = modelNameTextBox.Text.Trim()
        If String.IsNullOrWhiteSpace(nextModelName) Then
            acceptedModelName = String.Empty
            validationLabel.Visible = True
            modelNameTextBox.Focus()
            Return
        End If

        acceptedModelName = nextModelName
        DialogResult = DialogResult.OK
    End Sub
End Class
