Partial Class BridgeMonolithDialog

    Private ReadOnly subobjectCombo As New ComboBox()
    Private ReadOnly structureCombo As New ComboBox()
    Private ReadOnly settingsGrid As New DataGridView()
    Private ReadOnly preview As New MonolithPreviewPanel()

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then modernStyle.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
