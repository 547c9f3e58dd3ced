' Maps cone design coordinates, measured along an outward axis and a rightward axis from an
' origin, into drawing coordinates and back. BridgeConeWorldGeometry pairs one frame with a
' locally computed design result and converts its polylines and point grids into world points. It
' also carries a support-subtraction snapshot, which is set only after construction.
' BridgeConeStructureLineLayer supplies the hidden layer used for structure lines.
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg

Friend NotInheritable Class BridgeConeWorldFrame

    Public Sub New(origin As Vector3D, outwardX As Double, outwardY As Double, rightX As Double, rightY As Double, leftWidth As Double, rightWidth As Double)
        Me.Origin = origin
        Me.OutwardX = outwardX
        Me.OutwardY = outwardY
        Me.RightX = rightX
        Me.RightY = rightY
        Me.LeftWidth = leftWidth
        Me.RightWidth = rightWidth
    End Sub

    Public ReadOnly Property Origin As Vector3D

    Public ReadOnly Property OutwardX As Double

    Public ReadOnly Property OutwardY As Double

    Public ReadOnly Property RightX As Double

    Public ReadOnly Property RightY As Double

    Public ReadOnly Property LeftWidth As Double

    Public ReadOnly Property RightWidth As Double

    Public ReadOnly Property ReferenceElevation As Double
        Get
            Return Origin.Z
        End Get
    End Property

    ''' <summary>
    ''' The horizontal position is the origin plus x times the outward axis plus y times the right
    ''' axis, while z passes through as an absolute elevation; with origin (100, 200), outward (1,
    ''' 0) and right (0, -1), local (5, 3) gives (105, 197, z).
    ''' </summary>
    Public Function ToWorld(x As Double, y As Double, z As Double) As Vector3D
        Return New Vector3D(Origin.X + OutwardX * x + RightX * y, Origin.Y + OutwardY * x + RightY * y, z)
    End Function

    ''' <summary>
    ''' Projects the offset from the origin onto each axis with dot products, so it undoes ToWorld
    ''' only when the two axes are perpendicular unit vectors; Z is copied unchanged.
    ''' </summary>
    Public Function ToLocal(point As Vector3D) As BridgeConeDesignPoint
        Dim dx As Double = point.X - Origin.X
        Dim dy As Double = point.Y - Origin.Y
        Return New BridgeConeDesignPoint(dx * OutwardX + dy * OutwardY, dx * RightX + dy * RightY, point.Z)
    End Function

End Class

Friend NotInheritable Class BridgeConeWorldGeometry

    Private _SupportSubtractionSnapshot As BridgeConeSupportSubtractionSnapshot

    Public Sub New(frame As BridgeConeWorldFrame, localGeometry As BridgeConeDesignGeometryResult)
        Me.Frame = frame
        Me.Local = localGeometry
    End Sub

    Public ReadOnly Property Frame As BridgeConeWorldFrame

    Public ReadOnly Property Local As BridgeConeDesignGeometryResult

    Friend Property SupportSubtractionSnapshot As BridgeConeSupportSubtractionSnapshot
        Get
            Return _SupportSubtractionSnapshot
        End Get
        Set(value As BridgeConeSupportSubtractionSnapshot)
            _SupportSubtractionSnapshot = value
        End Set
    End Property

    Public Function TransformLine(points As IEnumerable(Of BridgeConeDesignPoint)) As List(Of Vector3D)
        Return points.Select(Function(point) Frame.ToWorld(point.X, point.Y, point.Z)).ToList()
    End Function

    Public Function TransformGrid(grid As List(Of List(Of BridgeConeDesignPoint))) As List(Of List(Of Vector3D))
        Return grid.Select(Function(row) TransformLine(row)).ToList()
    End Function

End Class

Friend NotInheritable Class BridgeConeStructureLineLayer

    Friend Const LayerName As String = "ИССО-П_Конусы (структурные линии)"

    Private Sub New()
    End Sub

    Friend Shared Function Ensure(drawing As Drawing) As DwgLayer
        If drawing Is Nothing Then Throw New ArgumentNullException(NameOf(drawing))

        Dim layer As DwgLayer
        If drawing.Layers.Names.ContainsKey(LayerName) Then
            layer = drawing.Layers(LayerName)
        Else
            layer = drawing.Layers.Add(LayerName)
        End If

        ' Visibility is forced off on every call, including for an existing layer that the user
        ' has turned back on.
        layer.Visible = False
        Return layer
    End Function

End Class
