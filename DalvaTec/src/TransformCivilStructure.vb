Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg.Entities

''' <summary>
''' Support coordinates: X along the support axis in plan from its start, Y a quarter turn
''' counterclockwise from X, Z the point's own elevation (as SupportPreviewProjector measures).
''' </summary>
Public Class TransformCivilStructure

    Private ReadOnly origin As Vector3D
    Private ReadOnly along As Vector2D
    Private ReadOnly across As Vector2D

    ''' <summary>A missing or vertical axis gives the drawing's own X and Y about the origin.</summary>
    Public Sub New(axis As DwgLine)
        along = New Vector2D(1.0, 0.0)
        If axis IsNot Nothing Then
            origin = axis.StartPoint
            Dim direction As Vector2D = axis.EndPoint.Pos - axis.StartPoint.Pos
            If direction.Length > 0.0000001 Then along = Vector2D.Normalize(direction)
        End If
        across = New Vector2D(-along.Y, along.X)
    End Sub

    ''' <summary>Example: axis (10,0)-(10,5) takes (11, 2, 7) to (2, -1, 7).</summary>
    Public Function transformUserPoint(vertex As Vector3D) As Vector3D
        Dim offset As Vector2D = vertex.Pos - origin.Pos
        Return New Vector3D(Vector2D.Dot(offset, along), Vector2D.Dot(offset, across), vertex.Z)
    End Function

End Class
