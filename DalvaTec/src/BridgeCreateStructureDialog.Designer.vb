Partial Public Class BridgeCreateStructureDialog

    Private ReadOnly modelNameTextBox As New TextBox()
    Private ReadOnly validationLabel As New Label()

End Class
