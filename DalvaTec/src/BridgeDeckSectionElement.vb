''' <summary>
''' Holds one deck section element's data for one side: inner and outer offsets and elevations, a
''' reverse-slope flag, and a break point; every property accepts any value unchecked.
''' </summary>
Public Class BridgeDeckSectionElement
    Public Property ElementId As String
    Public Property Side As BridgeDeckSide
    Public Property InnerOffset As Double
    Public Property OuterOffset As Double
    Public Property InnerElevation As Double
    Public Property OuterElevation As Double
    Public Property HasReverseSlope As Boolean
    Public Property BreakOffset As Double
    Public Property BreakElevation As Double
End Class
