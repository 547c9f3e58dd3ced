Partial Friend NotInheritable Class ProjectionAnnotationRepairDialog
    Inherits Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            modernStyle.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private ReadOnly oldReferenceInput As New ComboBox
    Private ReadOnly replacementInput As New ComboBox
    Private ReadOnly affectedLabel As New Label
    Private ReadOnly statusLabel As New Label
    Private ReadOnly replaceActionButton As New Button

End Class
