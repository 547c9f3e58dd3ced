Partial Public NotInheritable Class BridgeTransitionSlabDialog
    Inherits Form

    Private ReadOnly subobjectCombo As New ComboBox() With {.Name = "SubobjectCombo"}
    Private ReadOnly structureCombo As New ComboBox() With {.Name = "StructureCombo"}
    Private ReadOnly panelList As New ListBox() With {.Name = "PanelList"}
    Private ReadOnly enabledCheck As New CheckBox() With {.Text = "Строить эту плиту"}
    Private ReadOnly nameText As New TextBox()
    Private ReadOnly endCombo As New ComboBox()
    Private ReadOnly anchorCombo As New ComboBox()
    Private ReadOnly elevationCombo As New ComboBox()
    Private ReadOnly offsetModeCombo As New ComboBox()
    Private ReadOnly sectionModeCombo As New ComboBox() With {.Name = "SectionModeCombo"}
    Private ReadOnly sectionIndex As New NumericUpDown() With {.Minimum = 1, .Maximum = 100, .Value = 1D}
    Private ReadOnly widthValue As NumericUpDown = NumberBox(-10000D, 10000D, 3)
    Private ReadOnly transverseValue As NumericUpDown = NumberBox(-10000D, 10000D, 3)
    Private ReadOnly gapValue As NumericUpDown = NumberBox(0D, 100000D, 3)
    Private ReadOnly skewValue As NumericUpDown = NumberBox(-88D, 88D, 2)
    Private ReadOnly leftLengthValue As NumericUpDown = NumberBox(0D, 10000D, 3)
    Private ReadOnly rightLengthValue As NumericUpDown = NumberBox(0D, 10000D, 3)
    Private ReadOnly manualStationValue As NumericUpDown = NumberBox(-10000D, 10000D, 3)
    Private ReadOnly manualBottomLeftValue As NumericUpDown = NumberBox(-10000D, 10000D, 3)
    Private ReadOnly manualBottomRightValue As NumericUpDown = NumberBox(-10000D, 10000D, 3)
    Private ReadOnly beddingCheck As New CheckBox() With {.Text = "Бетонная подготовка"}
    Private ReadOnly beddingThicknessValue As NumericUpDown = NumberBox(0D, 100D, 3)
    Private ReadOnly sleeperCheck As New CheckBox() With {.Text = "Лежень"}
    Private ReadOnly sleeperDistanceValue As NumericUpDown = NumberBox(0D, 10000D, 3)
    Private ReadOnly sleeperWidthValue As NumericUpDown = NumberBox(0D, 10000D, 3)
    Private ReadOnly sleeperHeightValue As NumericUpDown = NumberBox(0D, 100D, 3)
    Private ReadOnly profileGrid As New DataGridView() With {.Name = "ProfileGrid"}
    Private ReadOnly planPreview As New TransitionPlanPreviewPanel() With {.Name = "PlanPreview"}
    Private ReadOnly sectionPreview As New TransitionSectionPreviewPanel() With {.Name = "SectionPreview"}

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then modernStyle.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
