Partial Friend NotInheritable Class WorkingDrawingBookForm
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            stateTimer.Stop()
            stateTimer.Dispose()
            metadataToolTip.Dispose()
            If viewOriginRenderer IsNot Nothing Then viewOriginRenderer.Dispose()
            If book IsNot Nothing Then book.Dispose()
            modernStyle.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private ReadOnly pageList As New ListBox()
    Private ReadOnly nameInput As New TextBox()
    Private ReadOnly formatInput As New ComboBox()
    Private ReadOnly orientationInput As New ComboBox()
    Private ReadOnly moduleColumnsInput As New NumericUpDown()
    Private ReadOnly moduleRowsInput As New NumericUpDown()
    Private ReadOnly formatSizeLabel As New Label()
    Private ReadOnly profileInput As New ComboBox()
    Private ReadOnly scaleInput As New NumericUpDown()
    Private ReadOnly metadataToolTip As New ToolTip()
    Private ReadOnly preview As WorkingDrawingBookPreviewControl
    Private ReadOnly statusLabel As New Label()
    Private ReadOnly qualityLabel As New Label()
    Private ReadOnly saveButton As New Button()
    Private ReadOnly pdfButton As New Button()
    Private ReadOnly dwgButton As New Button()
    Private ReadOnly dxfButton As New Button()
    Private ReadOnly stateTimer As New Timer()
End Class
