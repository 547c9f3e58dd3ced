' Holds the editable settings for bridge edge consoles and the helper types used to place them.
' BridgeEdgeConsoleParameters carries a version number and a list of BridgeEdgeConsoleItem
' entries, each describing one console's span, side, shape, depths and length options.
' BridgeEdgeConsoleAttachment stores an ordered chain of BridgeEdgeConsoleRootKnot values, each a
' station paired with a 3D point. Its At method turns a station into a point along that chain.
' BridgeEdgeConsoleReferenceProfile bundles a custom beam definition with its overall dimensions
' and optional extra sizes.
Imports System.Collections.Generic

Public Class BridgeEdgeConsoleItem
    ''' <summary>
    ''' Each new item gets its own identifier, a GUID in hyphenated "D" format, unless a caller
    ''' overwrites it.
    ''' </summary>
    Public Property Id As String = Guid.NewGuid.ToString("D")
    Public Property Name As String = "Крайняя консоль"
    Public Property Enabled As Boolean = True
    Public Property SpanNumber As Integer = 1
    Public Property Side As BridgeEdgeConsoleSide
    Public Property SourceBeamAxisId As String = ""
    Public Property SourceBeamRow As Integer
    Public Property ShapeMode As BridgeEdgeConsoleShapeMode
    Public Property WidthM As Double = 0.92
    Public Property RootDepthM As Double = 0.17
    Public Property TipDepthM As Double = 0.1
    Public Property CrossSlopeRatio As Double
    Public Property TopOffsetM As Double
    Public Property LengthMode As BridgeEdgeConsoleLengthMode
    Public Property StartOffsetM As Double
    Public Property EndOffsetM As Double
    Public Property LengthM As Double = 12
    Public Property CustomProfile As BridgeCustomBeamDefinition
    Public Property SeriesPresetId As String = ""
    Public Property SourceNote As String = ""
End Class

Public Class BridgeEdgeConsoleParameters
    Public Property Version As Integer = 1
    Public Property Items As New List(Of BridgeEdgeConsoleItem)
End Class

Friend Class BridgeEdgeConsoleRootKnot
    Friend Sub New(station As Double, point As Topomatic.Cad.Foundation.Vector3D)
        StationM = station
        Me.Point = point
    End Sub

    Public ReadOnly Property StationM As Double
    Public ReadOnly Property Point As Topomatic.Cad.Foundation.Vector3D
End Class

Friend Class BridgeEdgeConsoleAttachment
    Public ReadOnly Property SourceBeamAxisId As String
    Public ReadOnly Property SpanNumber As Integer
    Public ReadOnly Property RowNumber As Integer
    Public ReadOnly Property Side As BridgeEdgeConsoleSide
    Public ReadOnly Property Fingerprint As String
    Public ReadOnly Property RootKnots As IReadOnlyList(Of BridgeEdgeConsoleRootKnot)
    Friend ReadOnly Outward As Topomatic.Cad.Foundation.Vector2D
    ''' <summary>
    ''' Reads the first knot, so an attachment built from an empty knot sequence throws here; the
    ''' knots are expected to be in ascending station order.
    ''' </summary>
    Public ReadOnly Property AvailableStartM As Double
        Get
            Return RootKnots(0).StationM
        End Get
    End Property

    Public ReadOnly Property AvailableEndM As Double
        Get
            Return RootKnots(RootKnots.Count - 1).StationM
        End Get
    End Property

    Friend Sub New(knots As IEnumerable(Of BridgeEdgeConsoleRootKnot), outward As Topomatic.Cad.Foundation.Vector2D, side As BridgeEdgeConsoleSide, fingerprint As String, Optional id As String = "", Optional span As Integer = 0, Optional row As Integer = 0)
        ' ToList copies the incoming knots, so later changes to the caller's collection do not
        ' reach this attachment.
        _RootKnots = knots.ToList.AsReadOnly()
        Me.Outward = outward
        _Side = side
        _Fingerprint = fingerprint
        _SourceBeamAxisId = id
        _SpanNumber = span
        _RowNumber = row
    End Sub

    ''' <summary>
    ''' Interpolates linearly between the first pair of knots whose upper station reaches the
    ''' requested station. For example, with knots at stations 0 and 10, station 2.5 returns the
    ''' first point plus a quarter of the difference. A station before the first knot extrapolates
    ''' backwards along the first segment, because the fraction becomes negative.
    ''' </summary>
    Friend Function At(station As Double) As Topomatic.Cad.Foundation.Vector3D
        For index = 1 To RootKnots.Count - 1
            ' The 1e-8 tolerance lets a station that equals a knot's station, apart from rounding,
            ' stay on the segment that ends at that knot.
            If station <= RootKnots(index).StationM + 0.00000001 Then
                Dim first = RootKnots(index - 1)
                Dim second = RootKnots(index)
                Return first.Point + (second.Point - first.Point) * ((station - first.StationM) / (second.StationM - first.StationM))
            End If
        Next
        ' A station past the last knot, or a chain with only one knot, returns the last knot's
        ' point unchanged.
        Return RootKnots(RootKnots.Count - 1).Point
    End Function
End Class

Friend Class BridgeEdgeConsoleReferenceProfile
    Public Property Definition As BridgeCustomBeamDefinition
    Public Property Caption As String
    Public Property SourceNote As String
    Public Property IsFullProduct As Boolean
    Public Property OverallWidthM As Double
    Public Property OverallHeightM As Double
    Public Property PassageWidthM As Double?
    Public Property NominalBaseLengthM As Double?
    Public Property RaisedPartEndSetbackM As Double?
End Class
