' Turns a box described by CuboidModel into the line segments of one drawing view, and separately
' maps a view point onto the sheet. Project builds the eight corners and keeps the twelve pairs
' that differ on one axis. It projects both ends through ProjectPoint, drops edges that shrink to
' a point, and marks an edge hidden unless a face containing it faces the viewer. Edges that land
' on the same segment are merged, and a visible copy beats a hidden one. ToPaper only offsets and
' scales one point and does not depend on Project.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Globalization

Namespace DrawingCore
    Public NotInheritable Class CubeProjector
        Private Const CoordinateTolerance As Double = 0.000000000001

        Private Sub New()
        End Sub

        Public Shared Function Project(model As CuboidModel,
                                       kind As ProjectionKind) As IReadOnlyList(Of ProjectedEdge)
            If model Is Nothing Then
                Throw New ArgumentNullException("model")
            End If
            If CInt(kind) < 0 OrElse CInt(kind) > 3 Then
                Throw New ArgumentException("Неизвестный вид проекции.", "kind")
            End If

            Dim vertices As ModelPoint3() = CreateVertices(model)
            Dim result As New List(Of ProjectedEdge)()
            ' Maps an orientation-independent text key of each projected segment to its index in
            ' result, so edges that coincide in the view end up as one entry.
            Dim indexesByKey As New Dictionary(Of String, Integer)(StringComparer.Ordinal)

            For i As Integer = 0 To vertices.Length - 1
                For j As Integer = i + 1 To vertices.Length - 1
                    Dim direction As Integer = EdgeDirection(vertices(i), vertices(j))
                    If direction < 0 Then
                        Continue For
                    End If

                    Dim p1 As ViewPoint2 = ProjectPoint(vertices(i), kind)
                    Dim p2 As ViewPoint2 = ProjectPoint(vertices(j), kind)
                    ' The squared-length limit 1E-24 is a length of 1E-12. Edges parallel to the
                    ' viewing direction fall below it and are dropped; in the Front view, edge 0-2
                    ' from (0,0,0) to (0,D,0) maps to (0,0) at both ends.
                    If DistanceSquared(p1, p2) <= 1.0E-24 Then
                        Continue For
                    End If

                    Dim hidden As Boolean = Not HasVisibleAdjacentFace(vertices(i), vertices(j), direction, model, kind)
                    Dim id As String = i.ToString(CultureInfo.InvariantCulture) & "-" & j.ToString(CultureInfo.InvariantCulture)
                    Dim key As String = EdgeKey(p1, p2)
                    Dim existingIndex As Integer
                    ' Front view example: edge 0-1 on the y = 0 face is stored visible. Edge 2-3
                    ' at y = Depth lands on the same (0,0)-(W,0) segment, is hidden and is
                    ' dropped. A visible duplicate replaces a stored hidden one, together with its
                    ' vertices and id; otherwise the first entry stays.
                    If indexesByKey.TryGetValue(key, existingIndex) Then
                        If result(existingIndex).IsHidden AndAlso Not hidden Then
                            result(existingIndex) = New ProjectedEdge(p1, p2, False, vertices(i), vertices(j), id)
                        End If
                    Else
                        indexesByKey.Add(key, result.Count)
                        result.Add(New ProjectedEdge(p1, p2, hidden, vertices(i), vertices(j), id))
                    End If
                Next
            Next

            Return result.AsReadOnly()
        End Function

        Public Shared Function ToPaper(point As ViewPoint2,
                                       origin As PaperPoint2,
                                       scaleDenominator As Double) As PaperPoint2
            If point Is Nothing Then
                Throw New ArgumentNullException("point")
            End If
            If origin Is Nothing Then
                Throw New ArgumentNullException("origin")
            End If
            ValidateScale(scaleDenominator)

            ' The factor is 1000 divided by the scale denominator. Denominator 50 gives factor 20,
            ' so view point (2.5, -1) with origin (100, 200) lands at (150, 180); V is added to Y
            ' with no sign flip.
            Dim factor As Double = 1000.0 / scaleDenominator
            Return New PaperPoint2(origin.X + point.U * factor,
                                   origin.Y + point.V * factor)
        End Function

        Private Shared Sub ValidateScale(value As Double)
            If value <= 0 OrElse Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
                Throw New ArgumentException("Знаменатель масштаба должен быть конечным положительным числом.", "value")
            End If
        End Sub

        Private Shared Function CreateVertices(model As CuboidModel) As ModelPoint3()
            Return { _
                New ModelPoint3(0.0, 0.0, 0.0), _
                New ModelPoint3(model.Width, 0.0, 0.0), _
                New ModelPoint3(0.0, model.Depth, 0.0), _
                New ModelPoint3(model.Width, model.Depth, 0.0), _
                New ModelPoint3(0.0, 0.0, model.Height), _
                New ModelPoint3(model.Width, 0.0, model.Height), _
                New ModelPoint3(0.0, model.Depth, model.Height), _
                New ModelPoint3(model.Width, model.Depth, model.Height)}
        End Function

        ''' <summary>
        ''' Returns the axis 0, 1 or 2 when exactly one coordinate differs, and -1 otherwise, which
        ''' rejects diagonals such as (0,0,0) to (W,D,0). Exact comparison works because the corners
        ''' reuse the same model values.
        ''' </summary>
        Private Shared Function EdgeDirection(a As ModelPoint3, b As ModelPoint3) As Integer
            Dim changedAxes As Integer = 0
            Dim direction As Integer = -1
            If a.X <> b.X Then
                changedAxes += 1
                direction = 0
            End If
            If a.Y <> b.Y Then
                changedAxes += 1
                direction = 1
            End If
            If a.Z <> b.Z Then
                changedAxes += 1
                direction = 2
            End If

            If changedAxes = 1 Then
                Return direction
            End If
            Return -1
        End Function

        ''' <summary>
        ''' Front keeps (X, Z), Top keeps (X, Y) and Left uses (-Y, Z). Both Isometric rows are
        ''' orthogonal to (1,1,1), so that direction collapses to a point, and corner (0,0,H) maps
        ''' to (0, 2H/√6) with height increasing the second coordinate.
        ''' </summary>
        Private Shared Function ProjectPoint(point As ModelPoint3,
                                             kind As ProjectionKind) As ViewPoint2
            Select Case kind
                Case ProjectionKind.Front
                    Return New ViewPoint2(point.X, point.Z)
                Case ProjectionKind.Top
                    Return New ViewPoint2(point.X, point.Y)
                Case ProjectionKind.Left
                    Return New ViewPoint2(-point.Y, point.Z)
                Case ProjectionKind.Isometric
                    Dim s As Double = Math.Sqrt(2.0)
                    Dim t As Double = Math.Sqrt(6.0)
                    Return New ViewPoint2((point.Y - point.X) / s,
                                          (-point.X - point.Y + 2.0 * point.Z) / t)
                Case Else
                    Throw New ArgumentException("Неизвестный вид проекции.", "kind")
            End Select
        End Function

        ''' <summary>
        ''' s points toward the viewer in each view. A face on x = 0 has outward normal -X and is
        ''' seen when -sx &gt; 0, a face on x = Width when sx &gt; 0, and likewise for Y and Z. The
        ''' edge's own axis is skipped, and only a is read because a and b share the other two
        ''' coordinates.
        ''' </summary>
        Private Shared Function HasVisibleAdjacentFace(a As ModelPoint3,
                                                       b As ModelPoint3,
                                                       direction As Integer,
                                                       model As CuboidModel,
                                                       kind As ProjectionKind) As Boolean
            Dim sx As Double = 0.0
            Dim sy As Double = 0.0
            Dim sz As Double = 0.0

            Select Case kind
                Case ProjectionKind.Front
                    sy = -1.0
                Case ProjectionKind.Top
                    sz = 1.0
                Case ProjectionKind.Left
                    sx = -1.0
                Case ProjectionKind.Isometric
                    sx = 1.0
                    sy = 1.0
                    sz = 1.0
            End Select

            If direction <> 0 AndAlso _
               (IsZero(a.X) AndAlso (-sx > 0.0) OrElse
                IsEqual(a.X, model.Width) AndAlso (sx > 0.0)) Then
                Return True
            End If

            If direction <> 1 AndAlso _
               (IsZero(a.Y) AndAlso (-sy > 0.0) OrElse
                IsEqual(a.Y, model.Depth) AndAlso (sy > 0.0)) Then
                Return True
            End If

            ' Isometric example: edge 4-5 along X at y = 0, z = Height fails the y test because
            ' -sy is -1, but it passes z = Height, so it is visible. Edge 0-1 at y = 0, z = 0
            ' passes no test and is hidden.
            If direction <> 2 AndAlso _
               (IsZero(a.Z) AndAlso (-sz > 0.0) OrElse
                IsEqual(a.Z, model.Height) AndAlso (sz > 0.0)) Then
                Return True
            End If

            Return False
        End Function

        Private Shared Function IsZero(value As Double) As Boolean
            Return Math.Abs(value) <= CoordinateTolerance
        End Function

        Private Shared Function IsEqual(left As Double, right As Double) As Boolean
            Return Math.Abs(left - right) <= CoordinateTolerance
        End Function

        Private Shared Function DistanceSquared(a As ViewPoint2,
                                                b As ViewPoint2) As Double
            Return (b.U - a.U) * (b.U - a.U) + (b.V - a.V) * (b.V - a.V)
        End Function

        Private Shared Function EdgeKey(a As ViewPoint2,
                                        b As ViewPoint2) As String
            Dim first As String = PointKey(a)
            Dim second As String = PointKey(b)
            If String.CompareOrdinal(first, second) <= 0 Then
                Return first & "|" & second
            End If
            Return second & "|" & first
        End Function

        ''' <summary>
        ''' Rounds to 12 decimal places and formats round-trip in the invariant culture. End points
        ''' differing only beyond that precision normally share a key, whatever the current culture.
        ''' </summary>
        Private Shared Function PointKey(point As ViewPoint2) As String
            Return Math.Round(point.U, 12).ToString("R", CultureInfo.InvariantCulture) & "," & _
                   Math.Round(point.V, 12).ToString("R", CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace
