''' <summary>
''' Input set for a standard earth cone: lengths in metres, slopes as slope ratios.
''' BridgeConeStandardDefaults fills it from the abutment edge points when a cone has no stored
''' design.
''' </summary>
Public Class BridgeConeStandardParameters
  '''<summary>Высота верхней насыпи по НП-5-07, м.</summary>
  Property UpperTierHeight As Double

  '''<summary>Минимальная ширина земляного полотна, м.</summary>
  Property MinimumEmbankmentWidth As Double

  '''<summary>Расчётная ширина насадки ОС, м.</summary>
  Property AbutmentWidth As Double

  '''<summary>Заложение откоса внешней насыпи.</summary>
  Property SideSlope As Double

  '''<summary>Заложение лицевого откоса верхней насыпи.</summary>
  Property UpperFrontSlope As Double

  '''<summary>Минимальный вылет внешней грани насадки за лицевой откос, м.</summary>
  Property MinimumProjection As Double

  '''<summary>Нижние насыпи, расположенные ниже верхней.</summary>
  Property LowerTiers As List(Of BridgeConeStandardTierParameters) = New List(Of BridgeConeStandardTierParameters)()

  ''' <summary>
  ''' MinimumEmbankmentWidth 14.6 equals AbutmentWidth 12.6 plus 1 m on each side, as Create derives
  ''' it. MinimumProjection 1.5 differs from the 0.5 that Create sets.
  ''' </summary>
  Public Shared Function CreateExample() As BridgeConeStandardParameters
    Return New BridgeConeStandardParameters With {
      .UpperTierHeight = 1.5R,
      .MinimumEmbankmentWidth = 14.6R,
      .AbutmentWidth = 12.6R,
      .SideSlope = 1.5R,
      .UpperFrontSlope = 1.25R,
      .MinimumProjection = 1.5R,
      .LowerTiers = New List(Of BridgeConeStandardTierParameters) From {
        New BridgeConeStandardTierParameters With {.Height = 4.5R, .FrontSlope = 1.75R}
      }
    }
  End Function
End Class

''' <summary>
''' Places the calculated cone in the drawing frame. Create sets all three values from the edge
''' points.
''' </summary>
Public Class BridgeConeStandardReferenceParameters
  '''<summary>Продольная привязка оси конуса (пикетаж BridgeDirection), м.</summary>
  Property AxisX As Double

  '''<summary>Поперечная привязка центра симметрии системы конуса, м.</summary>
  Property CenterY As Double

  '''<summary>Отметка, при которой плоскость верхнего откоса пересекается с существующим рельефом, м.</summary>
  Property UpperEarthCrestElevation As Double
End Class
