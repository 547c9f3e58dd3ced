Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities
Imports Brep = Topomatic.Cad.Foundation.Brep

''' <summary>
''' Builds DWG entities and closed solids for the support elements. The entities are returned
''' without being added to the drawing; the caller adds them.
''' </summary>
Public Class CreateDwgObject

    Private Const Tolerance As Double = 0.000000001

    Private ReadOnly drawing As Drawing

    ''' <summary>The drawing may be Nothing when only solids are built.</summary>
    Public Sub New(drawing As Drawing)
        Me.drawing = drawing
    End Sub

    ''' <summary>A new 3D polyline through the points.</summary>
    Public Function createPolyline3D(points As IEnumerable(Of Vector3D), closed As Boolean) As DwgPolyline3D
        Dim result As New DwgPolyline3D() With {.Closed = closed}
        If points IsNot Nothing Then
            For Each point In points
                result.Add(point)
            Next
        End If
        Return result
    End Function

    ''' <summary>Replaces the vertices of the polyline by the points; Closed is kept.</summary>
    Public Sub reDrawPolyline3D(polyline As DwgPolyline3D, points As IEnumerable(Of Vector3D))
        If polyline Is Nothing Then Return
        polyline.Clear()
        If points Is Nothing Then Return
        For Each point In points
            polyline.Add(point)
        Next
    End Sub

    ''' <summary>
    ''' Closed solid between two closed outlines in world coordinates: the top and bottom caps
    ''' and the side faces joining them. Outlines of equal length are joined vertex to vertex;
    ''' otherwise the side is stitched along the shorter diagonals. The guide is the element axis;
    ''' the two outlines already fix the body, so it only has to be a line when given. The faces
    ''' are turned outward. Returns Nothing when an outline has fewer than three vertices or the
    ''' body has no volume.
    ''' </summary>
    Public Function createSolid3DByTwoPolylines3d(top As DwgPolyline3D, bottom As DwgPolyline3D, guide As DwgLine) As Brep.Shell
        If top Is Nothing OrElse bottom Is Nothing Then Return Nothing
        If guide IsNot Nothing AndAlso (guide.EndPoint - guide.StartPoint).Length <= Tolerance Then Return Nothing
        Return CreateLoftShell(OutlinePoints(top), OutlinePoints(bottom))
    End Function

    ''' <summary>Shared with SubFermenterModel: the solid between two outlines, or Nothing.</summary>
    Friend Shared Function CreateLoftShell(topPoints As List(Of Vector3D), bottomPoints As List(Of Vector3D)) As Brep.Shell
        If topPoints Is Nothing OrElse bottomPoints Is Nothing OrElse topPoints.Count < 3 OrElse bottomPoints.Count < 3 Then Return Nothing
        Dim faces As New List(Of Vector3D())()

        ' Caps: the top keeps the outline's winding, the bottom is reversed, and the side
        ' faces run each top edge backwards, so every edge is used once in each direction.
        ' A flat cap is one face, so a drawing of the body shows no triangulation edges.
        If IsPlanar(topPoints) Then
            faces.Add(topPoints.ToArray())
        Else
            faces.AddRange(TriangulateOutline(topPoints))
        End If
        If IsPlanar(bottomPoints) Then
            faces.Add(Enumerable.Reverse(bottomPoints).ToArray())
        Else
            For Each triangle In TriangulateOutline(bottomPoints)
                faces.Add({triangle(0), triangle(2), triangle(1)})
            Next
        End If
        Dim sideStart As Integer = faces.Count

        Dim n As Integer = topPoints.Count
        Dim m As Integer = bottomPoints.Count
        ' The bottom walk starts at the bottom vertex nearest to the first top vertex.
        Dim bottomStart As Integer = 0
        For index As Integer = 1 To m - 1
            If (bottomPoints(index) - topPoints(0)).Length < (bottomPoints(bottomStart) - topPoints(0)).Length Then bottomStart = index
        Next
        Dim topStep As Integer = 0
        Dim bottomStep As Integer = 0
        While topStep < n OrElse bottomStep < m
            Dim t0 As Vector3D = topPoints(topStep Mod n)
            Dim t1 As Vector3D = topPoints((topStep + 1) Mod n)
            Dim b0 As Vector3D = bottomPoints((bottomStart + bottomStep) Mod m)
            Dim b1 As Vector3D = bottomPoints((bottomStart + bottomStep + 1) Mod m)
            Dim advanceTop As Boolean
            If topStep >= n Then
                advanceTop = False
            ElseIf bottomStep >= m Then
                advanceTop = True
            Else
                advanceTop = (t1 - b0).Length <= (t0 - b1).Length
            End If
            If advanceTop Then
                faces.Add({t1, t0, b0})
                topStep += 1
            Else
                ' A flat side made of the last top triangle and this one is one four-sided face.
                Dim previous = If(faces.Count > sideStart, faces(faces.Count - 1), Nothing)
                If previous IsNot Nothing AndAlso previous.Length = 3 AndAlso (previous(0) - t0).Length <= Tolerance AndAlso
                   (previous(2) - b0).Length <= Tolerance AndAlso IsPlanar({t0, previous(1), b0, b1}.ToList()) Then
                    faces(faces.Count - 1) = {t0, previous(1), b0, b1}
                Else
                    faces.Add({t0, b0, b1})
                End If
                bottomStep += 1
            End If
        End While

        Dim shell As New Brep.Shell()
        For Each face In faces
            Brep.Tools.AddFace(shell, face.ToList())
        Next
        Dim volume As Double
        Dim centroid, inertia, products As Vector3D
        Brep.Tools.MassProperties(shell, volume, centroid, inertia, products)
        If Double.IsNaN(volume) OrElse Double.IsInfinity(volume) OrElse Math.Abs(volume) <= Tolerance Then Return Nothing
        If volume < 0.0 Then Brep.Tools.Flip(shell)
        Return shell
    End Function

    ''' <summary>The outline's vertices without a closing vertex that repeats the first.</summary>
    Private Shared Function OutlinePoints(polyline As DwgPolyline3D) As List(Of Vector3D)
        Dim points As New List(Of Vector3D)()
        For index As Integer = 0 To polyline.Count - 1
            Dim point As Vector3D = polyline(index)
            If points.Count > 0 AndAlso (points(points.Count - 1) - point).Length <= Tolerance Then Continue For
            points.Add(point)
        Next
        If points.Count > 1 AndAlso (points(0) - points(points.Count - 1)).Length <= Tolerance Then points.RemoveAt(points.Count - 1)
        Return points
    End Function

    ''' <summary>
    ''' Splits the outline into triangles by ear clipping in plan, keeping its winding. An
    ''' outline that is not simple in plan falls back to a fan from the first vertex.
    ''' </summary>
    Private Shared Function TriangulateOutline(points As List(Of Vector3D)) As List(Of Vector3D())
        Dim result As New List(Of Vector3D())()
        Dim area As Double = 0.0
        For index As Integer = 0 To points.Count - 1
            Dim current = points(index)
            Dim [next] = points((index + 1) Mod points.Count)
            area += current.X * [next].Y - [next].X * current.Y
        Next
        Dim orientation As Double = If(area >= 0.0, 1.0, -1.0)
        Dim remaining As List(Of Integer) = Enumerable.Range(0, points.Count).ToList()
        Dim guard As Integer = points.Count * points.Count
        While remaining.Count > 3 AndAlso guard > 0
            guard -= 1
            Dim clipped As Boolean = False
            For position As Integer = 0 To remaining.Count - 1
                Dim ia = remaining((position + remaining.Count - 1) Mod remaining.Count)
                Dim ib = remaining(position)
                Dim ic = remaining((position + 1) Mod remaining.Count)
                If orientation * Cross(points(ia), points(ib), points(ic)) <= Tolerance Then Continue For
                Dim blocked As Boolean = False
                For Each other In remaining
                    If other = ia OrElse other = ib OrElse other = ic Then Continue For
                    If InTriangle(points(other), points(ia), points(ib), points(ic), orientation) Then blocked = True : Exit For
                Next
                If blocked Then Continue For
                result.Add({points(ia), points(ib), points(ic)})
                remaining.RemoveAt(position)
                clipped = True
                Exit For
            Next
            If Not clipped Then Exit While
        End While
        If remaining.Count = 3 Then
            result.Add({points(remaining(0)), points(remaining(1)), points(remaining(2))})
        ElseIf remaining.Count > 3 Then
            For index As Integer = 1 To remaining.Count - 2
                result.Add({points(remaining(0)), points(remaining(index)), points(remaining(index + 1))})
            Next
        End If
        Return result
    End Function

    ''' <summary>True when the points span a plane and lie in it within a micrometre.</summary>
    Private Shared Function IsPlanar(points As List(Of Vector3D)) As Boolean
        Dim normal As New Vector3D(0, 0, 0)
        For index As Integer = 0 To points.Count - 1
            Dim current = points(index)
            Dim [next] = points((index + 1) Mod points.Count)
            normal += New Vector3D((current.Y - [next].Y) * (current.Z + [next].Z),
                                   (current.Z - [next].Z) * (current.X + [next].X),
                                   (current.X - [next].X) * (current.Y + [next].Y))
        Next
        If normal.Length <= Tolerance Then Return False
        normal = normal / normal.Length
        Return points.All(Function(point) Math.Abs(Vector3D.Dot(point - points(0), normal)) <= 0.000001)
    End Function

    Private Shared Function Cross(a As Vector3D, b As Vector3D, c As Vector3D) As Double
        Return (b.X - a.X) * (c.Y - a.Y) - (b.Y - a.Y) * (c.X - a.X)
    End Function

    Private Shared Function InTriangle(p As Vector3D, a As Vector3D, b As Vector3D, c As Vector3D, orientation As Double) As Boolean
        Return orientation * Cross(a, b, p) >= -Tolerance AndAlso
               orientation * Cross(b, c, p) >= -Tolerance AndAlso
               orientation * Cross(c, a, p) >= -Tolerance
    End Function

End Class
