Partial Public Class FormRegistration

    Private ReadOnly userNameTextBox As New TextBox()
    Private ReadOnly keyTextBox As New TextBox()
    Private ReadOnly serverLabel As New Label()
    Private ReadOnly statusLabel As New Label()

End Class
