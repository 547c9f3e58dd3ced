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
        ' The plain input-dialog layout of the support dialogs: rows of caption and field, then the buttons.
        Dim layout = SupportBearingDialogUi.Body(Me, "Активация лицензии", New Size(560, 320))
        layout.RowCount = 5
        For Each height As Single In New Single() {40, 40, 30}
            layout.RowStyles.Add(New RowStyle(SizeType.Absolute, height))
        Next
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 44.0F))
        userNameTextBox.Text = Environment.UserName
        layout.Controls.Add(SupportBearingDialogUi.InputRow("Имя пользователя", userNameTextBox), 0, 0)
        layout.Controls.Add(SupportBearingDialogUi.InputRow("Ключ активации", keyTextBox), 0, 1)
        serverLabel.Dock = DockStyle.Fill
        serverLabel.AutoEllipsis = True
        serverLabel.Text = If(ServerAddress.Length = 0,
                              "Адрес сервера лицензий не задан (" & ServerSetting & ").",
                              "Сервер лицензий: " & ServerAddress)
        layout.Controls.Add(serverLabel, 0, 2)
        statusLabel.Dock = DockStyle.Fill
        layout.Controls.Add(statusLabel, 0, 3)
        activateButton = New Button() With {.Text = "Активировать", .AutoSize = True}
        AddHandler activateButton.Click, AddressOf ActivateClicked
        layout.Controls.Add(SupportBearingDialogUi.Buttons(Me, activateButton), 0, 4)
        Controls.Add(layout)

        AddHandler keyTextBox.TextChanged, Sub() statusLabel.Text = String.Empty
        AddHandler Shown, Sub() keyTextBox.Focus()
    End Sub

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
        statusLabel.ForeColor = If(isError, Color.FromArgb(185, 28, 28), SystemColors.ControlText)
    End Sub

End Class
