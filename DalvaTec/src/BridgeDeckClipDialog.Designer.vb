Imports System.Windows.Forms

Partial Public Class BridgeDeckClipDialog
  Inherits Form

  Private ReadOnly subobjectCombo As ComboBox = New ComboBox()
  Private ReadOnly structureCombo As ComboBox = New ComboBox()
  Private ReadOnly statusLabel As Label = New Label()

End Class
