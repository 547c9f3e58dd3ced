' Plain data classes describe a bridge deck: widths measured at stations along the deck, points in
' plan, layers of the deck build-up, and per-side deck elements with slope, curb and reverse-slope
' settings. Each class has a parameterless constructor, so an instance can be created empty and
' filled through its property setters.
Imports Newtonsoft.Json

Public Class BridgeDeckWidthPoint
    Public Property Station As Double
    Public Property Width As Double

    Public Sub New()
    End Sub

    Public Sub New(station As Double, width As Double)
        Me.Station = station
        Me.Width = width
    End Sub
End Class

Public Class BridgeDeckPlanPoint
    Public Property X As Double
    Public Property Y As Double

    Public Sub New()
    End Sub

    Public Sub New(x As Double, y As Double)
        Me.X = x
        Me.Y = y
    End Sub
End Class

Public Class BridgeDeckLayer
    Public Property Id As String
    Public Property Name As String
    Public Property Thickness As Double
    Public Property IsLeveling As Boolean

    Public Sub New()
        ' Each new layer gets a fresh GUID in "N" format, which is 32 hex digits with no hyphens.
        ' The four-argument constructor takes the caller's id as given, with no uniqueness check.
        Id = Guid.NewGuid().ToString("N")
        Name = String.Empty
    End Sub

    Public Sub New(id As String, name As String, thickness As Double, isLeveling As Boolean)
        Me.Id = id
        Me.Name = name
        Me.Thickness = thickness
        Me.IsLeveling = isLeveling
    End Sub
End Class

Public Class BridgeDeckElement
    Public Property Id As String = Guid.NewGuid().ToString("N")
    Public Property Side As BridgeDeckSide
    Public Property Kind As BridgeDeckElementKind
    Public Property Name As String = String.Empty
    Public Property Enabled As Boolean
    Public Property Width As Double
    Public Property SlopePermille As Double
    Public Property CurbHeight As Double
    ''' <summary>
    ''' The reverse slope is off by default, but its width of 0.8 and slope of 20 per mille are
    ''' already preset for when it is switched on.
    ''' </summary>
    Public Property ReverseSlopeEnabled As Boolean = False
    Public Property ReverseSlopeWidth As Double = 0.8
    Public Property ReverseSlopePermille As Double = 20
    ''' <summary>
    ''' Both lists start empty rather than Nothing, so callers can add points or layers without
    ''' creating the list first.
    ''' </summary>
    Public Property Widths As New List(Of BridgeDeckWidthPoint)
    Public Property Layers As New List(Of BridgeDeckLayer)
End Class
