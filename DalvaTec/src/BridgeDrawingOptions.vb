''' <summary>
''' Plain settings holder for sheet size, name, orientation, scale choice and a station value, with
''' no behaviour or validation.
''' </summary>
Friend NotInheritable Class BridgeDrawingOptions
    Friend Property SheetWidth As Double
    Friend Property SheetHeight As Double
    Friend Property SheetName As String
    Friend Property Landscape As Boolean
    Friend Property AutomaticScale As Boolean
    Friend Property ScaleDenominator As Double
    Friend Property Station As Double
End Class
