' Groups what one fence component carries: its element parameters, a part label, a beam mesh, plan
' outlines as lists of 3D points, and texture coordinates assigned after construction.
Imports System.Collections.Generic
Imports Topomatic.Cad.Foundation

Public NotInheritable Class BridgeFenceComponentGeometry
    Public Sub New(element As BridgeFenceElementParameters,
                   part As String,
                   mesh As BridgeCustomBeamMesh,
                   planBoundaries As List(Of List(Of Vector3D)))
        _Element = element
        _Part = part
        _Mesh = mesh
        ' The list is stored by reference, so later changes to the caller's list appear here.
        _PlanBoundaries = planBoundaries
    End Sub

    Public ReadOnly Property Element As BridgeFenceElementParameters
    Public ReadOnly Property Part As String
    Public ReadOnly Property Mesh As BridgeCustomBeamMesh
    Public ReadOnly Property PlanBoundaries As List(Of List(Of Vector3D))
    ''' <summary>
    ''' The only settable member; it stays Nothing after construction until a caller assigns it.
    ''' </summary>
    Public Property TextureCoordinates As List(Of Vector2D)
End Class
