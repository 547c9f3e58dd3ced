Imports System.Windows.Forms

Partial Class BridgeSectionPlacementForm
    Inherits Form

    Friend ReadOnly Property StationText As TextBox
    Friend ReadOnly Property AngleInput As NumericUpDown
    Friend ReadOnly Property WidthInput As NumericUpDown
    Friend ReadOnly Property PresetInput As ComboBox
    Friend ReadOnly Property MoveWithMouse As CheckBox
    Friend ReadOnly Property StatusLabel As Label
    Friend ReadOnly Property CreateButton As Button
    Friend ReadOnly Property CloseButton As Button
End Class
