Partial Class BridgeStructureParametersDialog
    Inherits Form

    Private ReadOnly elementsGrid As New DataGridView()
    Private ReadOnly widthsGrid As New DataGridView()
    Private ReadOnly layersGrid As New DataGridView()
    Private ReadOnly schemeName As New ComboBox()
    Private ReadOnly sourceCombo As New ComboBox()
    Private ReadOnly surfaceCombo As New ComboBox()
    Private ReadOnly alignmentCombo As New ComboBox()
    Private ReadOnly subobjectCombo As New ComboBox()
    Private ReadOnly structureCombo As New ComboBox()
    Private ReadOnly structureName As New TextBox()
    Private ReadOnly layerElementCombo As New ComboBox()
    Private ReadOnly startStation As New NumericUpDown()
    Private ReadOnly endStation As New NumericUpDown()
    Private ReadOnly previewStation As New NumericUpDown()
    Private ReadOnly reverseSlopeEnabled As New CheckBox()
    Private ReadOnly reverseSlopeWidth As New TextBox()
    Private ReadOnly reverseSlopePermille As New TextBox()
    Private ReadOnly reverseSlopeElementCaption As New Label()
    Private ReadOnly sectionPreview As New BridgeDeckSectionPreviewControl()
    Private ReadOnly helpToolTip As New ToolTip()

End Class
