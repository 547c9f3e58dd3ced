''' <summary>
''' One tier below the upper one. Create adds a single tier, 4.5 m high with slope 1.75.
''' </summary>
Public Class BridgeConeStandardTierParameters
  '''<summary>Высота насыпи по НП-5-07, м.</summary>
  Property Height As Double

  '''<summary>Заложение лицевого откоса насыпи.</summary>
  Property FrontSlope As Double
End Class
