Partial Class BridgeRoadPavementDialog
    Inherits System.Windows.Forms.Form

    Private ReadOnly elementCombo As New ComboBox()
    Private ReadOnly zoneNameBox As New TextBox()
    Private ReadOnly sideCombo As New ComboBox()
    Private ReadOnly innerElementCombo As New ComboBox()
    Private ReadOnly outerElementCombo As New ComboBox()
    Private ReadOnly innerTrimBox As New NumericUpDown()
    Private ReadOnly outerTrimBox As New NumericUpDown()
    Private ReadOnly supportCombo As New ComboBox()
    Private ReadOnly slabCombo As New ComboBox()
    Private ReadOnly zoneStartStationBox As New NumericUpDown()
    Private ReadOnly zoneEndStationBox As New NumericUpDown()
    Private ReadOnly levelingStartOffsetBox As New NumericUpDown()
    Private ReadOnly levelingEndOffsetBox As New NumericUpDown()
    Private ReadOnly zoneRangeToolTip As New ToolTip()
    Private ReadOnly subobjectCombo As New ComboBox()
    Private ReadOnly structureCombo As New ComboBox()
    Private ReadOnly layersGrid As New DataGridView()
    Private ReadOnly beamThicknessGrid As New DataGridView()
    Private ReadOnly beamThicknessEmptyLabel As New Label()
    Private ReadOnly schemeName As New ComboBox()
End Class
