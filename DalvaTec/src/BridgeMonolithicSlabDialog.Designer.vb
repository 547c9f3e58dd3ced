Partial Class BridgeMonolithicSlabDialog

    Private ReadOnly subobjectCombo As New ComboBox()
    Private ReadOnly structureCombo As New ComboBox()
    Private ReadOnly slabCombo As New ComboBox()
    Private ReadOnly nameBox As New TextBox()
    Private ReadOnly sideCombo As New ComboBox()
    Private ReadOnly innerCombo As New ComboBox()
    Private ReadOnly outerCombo As New ComboBox()
    Private ReadOnly trimInnerBox As New NumericUpDown()
    Private ReadOnly trimOuterBox As New NumericUpDown()
    Private ReadOnly startBox As New NumericUpDown()
    Private ReadOnly endBox As New NumericUpDown()
    Private ReadOnly thicknessBox As New NumericUpDown()
    Private ReadOnly topOffsetBox As New NumericUpDown()
    Private ReadOnly helpToolTip As New ToolTip()

End Class
