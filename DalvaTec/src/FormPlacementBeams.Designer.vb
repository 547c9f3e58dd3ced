Partial Class FormPlacementBeams

    Private ReadOnly subobjectCombo As New ComboBox()
    Private ReadOnly structureCombo As New ComboBox()
    Private ReadOnly surfaceCombo As New ComboBox()
    Private ReadOnly modeCombo As New ComboBox()
    Private ReadOnly leftWidthBox As New NumericUpDown()
    Private ReadOnly rightWidthBox As New NumericUpDown()
    Private ReadOnly rowCountBox As New NumericUpDown()
    Private ReadOnly rowStepBox As New NumericUpDown()
    Private ReadOnly transverseOffsetBox As New NumericUpDown()
    Private ReadOnly startOffsetBox As New NumericUpDown()
    Private ReadOnly spanCountBox As New NumericUpDown()
    Private ReadOnly coverBox As New NumericUpDown()
    Private ReadOnly gapBox As New NumericUpDown()
    Private ReadOnly maxGapBox As New NumericUpDown()
    Private ReadOnly albumCombo As New ComboBox()
    Private ReadOnly markCombo As New ComboBox()
    Private ReadOnly spanLengthGrid As New DataGridView()
    Private ReadOnly beamGrid As New DataGridView()
    Private ReadOnly statusLabel As New Label()

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
        ' The fonts go after the controls that draw with them (Mono recreates handles while disposing).
        If disposing Then modernStyle.Dispose()
    End Sub
End Class
