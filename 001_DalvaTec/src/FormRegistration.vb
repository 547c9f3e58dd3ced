Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Licence activation (command ActivateModule): the user name and the activation key are sent to
''' the licence server, whose address is the setting <see cref="ServerSetting"/>; the form shows the
''' server's answer. The form makes no key and grants nothing itself.
''' </summary>
Partial Public Class FormRegistration
    Inherits Form

    ''' <summary>Environment variable holding the address of the licence activation server.</summary>
    Public Const ServerSetting As String = "MIROBEX_LICENCE_SERVER"

    ''' <summary>
    ''' Legacy flag: True only once the server has confirmed the activation. The voice closer resets
    ''' it before closing the form.
    ''' </summary>
    Public boolShow As Boolean

    Private ReadOnly modernStyle As New BridgeModernDialogStyle()
    Private activateButton As Button
    Private busy As Boolean

    Public Sub New()
        InitializeDialog()
    End Sub

    ''' <summary>The address of the licence server, or an empty string when it is not set.</summary>
    Public Shared ReadOnly Property ServerAddress As String
        Get
            Return If(Environment.GetEnvironmentVariable(ServerSetting), String.Empty).Trim()
        End Get
    End Property

    Private Sub InitializeDialog()
        Text = "Активация лицензии"
        modernStyle.ConfigureForm(Me, New Size(600, 440), New Size(520, 420))

        Dim content As New Panel With {
            .Dock = DockStyle.Fill,
            .BackColor = BridgeModernDialogStyle.CanvasColor,
            .Padding = New Padding(18, 14, 18, 14)
        }
        Dim card = modernStyle.CreateCard(14)
        Dim layout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 4,
            .Margin = Padding.Empty
        }
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 170.0F))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 38.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 38.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 30.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        layout.Controls.Add(CaptionLabel("Имя пользователя"), 0, 0)
        userNameTextBox.Dock = DockStyle.Fill
        userNameTextBox.Text = Environment.UserName
        layout.Controls.Add(userNameTextBox, 1, 0)
        layout.Controls.Add(CaptionLabel("Ключ активации"), 0, 1)
        keyTextBox.Dock = DockStyle.Fill
        layout.Controls.Add(keyTextBox, 1, 1)

        serverLabel.Dock = DockStyle.Fill
        serverLabel.ForeColor = BridgeModernDialogStyle.MutedTextColor
        serverLabel.AutoEllipsis = True
        serverLabel.Text = If(ServerAddress.Length = 0,
                              "Адрес сервера лицензий не задан (" & ServerSetting & ").",
                              "Сервер лицензий: " & ServerAddress)
        layout.Controls.Add(serverLabel, 0, 2)
        layout.SetColumnSpan(serverLabel, 2)

        statusLabel.Dock = DockStyle.Fill
        statusLabel.ForeColor = BridgeModernDialogStyle.TextColor
        statusLabel.TextAlign = ContentAlignment.TopLeft
        statusLabel.Margin = New Padding(0, 8, 0, 0)
        layout.Controls.Add(statusLabel, 0, 3)
        layout.SetColumnSpan(statusLabel, 2)

        card.Controls.Add(layout)
        content.Controls.Add(card)

        Dim footer = modernStyle.CreateFooter("Активировать", AddressOf ActivateClicked, Me, True)
        activateButton = footer.Controls.OfType(Of Button)().FirstOrDefault(Function(item) item.Name = "PrimaryActionButton")
        Controls.Add(modernStyle.CreateRoot(
            modernStyle.CreateHeader("Активация лицензии", "Введите имя пользователя и ключ активации; нужно подключение к сети."),
            content,
            footer))

        AddHandler keyTextBox.TextChanged, Sub() statusLabel.Text = String.Empty
        AddHandler Shown, Sub() keyTextBox.Focus()
        AddHandler Disposed, Sub() modernStyle.Dispose()
    End Sub

    Private Function CaptionLabel(text As String) As Label
        Return New Label With {
            .Dock = DockStyle.Fill,
            .Text = text,
            .Font = modernStyle.BoldFont,
            .ForeColor = BridgeModernDialogStyle.TextColor,
            .TextAlign = ContentAlignment.MiddleLeft
        }
    End Function

    Private Async Sub ActivateClicked(sender As Object, e As EventArgs)
        If busy Then Return
        Dim userName = userNameTextBox.Text.Trim()
        Dim key = keyTextBox.Text.Trim()
        If userName.Length = 0 Then
            ShowStatus("Введите имя пользователя.", True)
            userNameTextBox.Focus()
            Return
        End If
        If key.Length = 0 Then
            ShowStatus("Введите ключ активации.", True)
            keyTextBox.Focus()
            Return
        End If
        Dim address = ServerAddress
        If address.Length = 0 Then
            ShowStatus("Адрес сервера лицензий не задан: укажите его в переменной окружения " & ServerSetting & ".", True)
            Return
        End If

        busy = True
        If activateButton IsNot Nothing Then activateButton.Enabled = False
        ShowStatus("Обращение к серверу лицензий…", False)
        Try
            Dim answer = Await RequestActivationAsync(address, userName, key)
            boolShow = answer.Item1
            ShowStatus(answer.Item2, Not answer.Item1)
            If answer.Item1 Then DialogResult = DialogResult.OK
        Catch ex As Exception
            boolShow = False
            ShowStatus("Сервер лицензий недоступен: " & ex.Message, True)
        Finally
            busy = False
            If activateButton IsNot Nothing AndAlso Not activateButton.IsDisposed Then activateButton.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Posts {"userName", "key"} as JSON and reads {"activated", "status", "message"} from the answer,
    ''' whatever its HTTP status. Returns whether the server confirmed the activation and the text to
    ''' show.
    ''' </summary>
    Private Shared Async Function RequestActivationAsync(address As String, userName As String, key As String) As Task(Of Tuple(Of Boolean, String))
        Dim payload = JsonConvert.SerializeObject(New Dictionary(Of String, String) From {{"userName", userName}, {"key", key}})
        Using client As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(20)}
            Using content As New StringContent(payload, Encoding.UTF8, "application/json")
                Using response = Await client.PostAsync(address, content)
                    Dim body = Await response.Content.ReadAsStringAsync()
                    Dim activated As Boolean = False
                    Dim message As String = Nothing
                    Try
                        Dim json = JObject.Parse(body)
                        activated = json.Value(Of Boolean?)("activated").GetValueOrDefault() AndAlso response.IsSuccessStatusCode
                        message = json.Value(Of String)("message")
                        If String.IsNullOrWhiteSpace(message) Then message = json.Value(Of String)("status")
                    Catch ex As JsonException
                        activated = False
                    End Try
                    If String.IsNullOrWhiteSpace(message) Then
                        message = If(activated, "Лицензия активирована.",
                                     "Сервер лицензий отказал в активации (HTTP " & CInt(response.StatusCode).ToString() & ").")
                    ElseIf Not activated Then
                        message = "Активация не выполнена (HTTP " & CInt(response.StatusCode).ToString() & "): " & message
                    End If
                    Return Tuple.Create(activated, message)
                End Using
            End Using
        End Using
    End Function

    Private Sub ShowStatus(text As String, isError As Boolean)
        statusLabel.Text = text
        statusLabel.ForeColor = If(isError, Color.FromArgb(185, 28, 28), BridgeModernDialogStyle.TextColor)
    End Sub

End Class
