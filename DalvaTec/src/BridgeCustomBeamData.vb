' Plain data types for a custom beam: a definition holds positioned stations, each with an outer
' point ring and hole rings, and a mesh holds Vector3D vertices and kind-tagged triangles of three
' integer corners.
Imports Newtonsoft.Json
Imports Topomatic.Cad.Foundation

Public Class BridgeCustomBeamDefinition
    Public Property Version As Integer = 1
    Public Property Stations As New List(Of BridgeCustomBeamStation)
End Class

Public Class BridgeCustomBeamStation
    Public Property Position As Double
    Public Property Outer As New List(Of BridgeCustomBeamPoint)
    Public Property Holes As New List(Of List(Of BridgeCustomBeamPoint))
End Class

Public Class BridgeCustomBeamTriangle
    Public Property A As Integer
    Public Property B As Integer
    Public Property C As Integer
    Public Property Kind As BridgeCustomBeamTriangleKind

    ''' <summary>
    ''' Left out of JSON, so this value is lost on any save and reload.
    ''' </summary>
    <JsonIgnore>
    Friend Property SurfacePatchIdentity As Object

    ''' <summary>
    ''' Lets the JSON reader build an empty triangle before filling its properties.
    ''' </summary>
    Sub New()
    End Sub

    Sub New(ByVal a As Integer, ByVal b As Integer, ByVal c As Integer, ByVal kind As BridgeCustomBeamTriangleKind)
        Me.A = a
        Me.B = b
        Me.C = c
        Me.Kind = kind
    End Sub
End Class

Public Class BridgeCustomBeamMesh
    Public Property Vertices As New List(Of Vector3D)
    Public Property Triangles As New List(Of BridgeCustomBeamTriangle)
End Class
