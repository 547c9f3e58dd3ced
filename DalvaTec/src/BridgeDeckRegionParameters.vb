' Holds the settings of one bridge deck region: a new 32-hex-digit id, a name, a side, two
' bounding element ids and two trims.
Imports System

Public Class BridgeDeckRegionParameters
    Public Property Id As String = Guid.NewGuid().ToString("N")
    Public Property Name As String = String.Empty
    Public Property Side As BridgeDeckSide
    Public Property InnerElementId As String = String.Empty
    Public Property OuterElementId As String = String.Empty
    Public Property TrimFromInner As Double
    Public Property TrimFromOuter As Double
End Class
