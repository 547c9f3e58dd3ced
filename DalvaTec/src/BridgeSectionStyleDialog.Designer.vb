Imports System.Windows.Forms

Partial Class BridgeSectionStyleDialog
    Inherits Form

    Friend ReadOnly Property ScaleInput As NumericUpDown
    Friend ReadOnly Property LayerInput As ComboBox
    Friend ReadOnly Property TextInput As NumericUpDown
    Friend ReadOnly Property TickInput As NumericUpDown
    Friend ReadOnly Property GapInput As NumericUpDown
    Friend ReadOnly Property ExtensionOffsetInput As NumericUpDown
    Friend ReadOnly Property ExtensionBeyondInput As NumericUpDown
    Friend ReadOnly Property PrecisionInput As NumericUpDown
    Friend ReadOnly Property ApplyExistingInput As CheckBox
    Friend ReadOnly Property OkButton As Button
    Friend ReadOnly Property CancelStyleButton As Button
End Class
