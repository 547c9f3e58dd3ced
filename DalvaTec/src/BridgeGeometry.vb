Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg.Entities

''' <summary>
''' Plan outlines and line edits used by the support and beam services.
''' </summary>
Public NotInheritable Class BridgeGeometry

    Private Const Tolerance As Double = 0.000000001

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Lengthens the line by startExtension before its start and endExtension past its end,
    ''' along its own 3D direction, rounding the new ends to digits decimals. Returns False for a
    ''' missing or zero-length line, which is left as it is.
    ''' </summary>
    Public Shared Function extendLine(line As DwgLine, startExtension As Double, endExtension As Double, digits As Integer) As Boolean
        If line Is Nothing Then Return False
        Dim startPoint As Vector3D = line.StartPoint
        Dim endPoint As Vector3D = line.EndPoint
        If (endPoint - startPoint).Length <= Tolerance Then Return False
        MathFunction.FuncExtendPos(startPoint, endPoint, startExtension, endExtension, digits)
        line.StartPoint = startPoint
        line.EndPoint = endPoint
        Return True
    End Function

    ''' <summary>
    ''' Corners of a length × width rectangle centred on center, its length turned by rotation
    ''' (radians, counterclockwise from +X). The corners run counterclockwise. Example: centre
    ''' (0,0), 2 × 1, rotation 0 gives (-1,-0.5), (1,-0.5), (1,0.5), (-1,0.5).
    ''' </summary>
    Public Shared Function createRotatedRectangle(center As Vector2D, length As Double, width As Double, rotation As Double) As List(Of Vector2D)
        Dim along As New Vector2D(Math.Cos(rotation), Math.Sin(rotation))
        Dim across As New Vector2D(-along.Y, along.X)
        Dim halfLength As Vector2D = along * (length / 2.0)
        Dim halfWidth As Vector2D = across * (width / 2.0)
        Return New List(Of Vector2D) From {
            center - halfLength - halfWidth,
            center + halfLength - halfWidth,
            center + halfLength + halfWidth,
            center - halfLength + halfWidth}
    End Function

    ''' <summary>
    ''' Vertices of a regular polygon with the given circumradius around center, in plan at the
    ''' centre's elevation. The first vertex lies at angle rotation (radians); the rest follow
    ''' counterclockwise.
    ''' </summary>
    Public Shared Function calculateVertexPolygon(center As Vector3D, radius As Double, count As Integer, rotation As Double) As List(Of Vector3D)
        Dim result As New List(Of Vector3D)()
        If count < 3 Then Return result
        For index As Integer = 0 To count - 1
            Dim angle As Double = rotation + 2.0 * Math.PI * index / count
            result.Add(New Vector3D(center.X + radius * Math.Cos(angle), center.Y + radius * Math.Sin(angle), center.Z))
        Next
        Return result
    End Function

End Class
