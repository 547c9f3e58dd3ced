' Projects a point onto a single two-point segment, with the parameter clamped to the segment. It
' returns False for any other point count, a zero-length or non-finite segment, or a non-finite
' parameter. In those cases projected is not assigned, so the caller's own fallback stays in
' place; fraction may still be set in the last case.
Imports System.Collections.Generic

Imports Topomatic.Cad.Foundation

Friend NotInheritable Class BridgeConeStandardSideExtensionPlanProjection
    Private Sub New()
    End Sub

    Friend Shared Function TryProject(pointValue As Vector2D,
                                       worldFullGuide As IList(Of Vector2D),
                                       ByRef projected As Vector2D,
                                       ByRef fraction As Double) As Boolean
        If worldFullGuide Is Nothing OrElse worldFullGuide.Count <> 2 Then Return False

        Dim first = worldFullGuide(0)
        Dim second = worldFullGuide(1)
        Dim dx = second.X - first.X
        Dim dy = second.Y - first.Y
        Dim lengthSq = dx * dx + dy * dy
        ' Squaring can overflow to Infinity for huge coordinates, which is rejected here along
        ' with NaN and zero length.
        If Double.IsNaN(lengthSq) OrElse Double.IsInfinity(lengthSq) OrElse lengthSq <= 0.0 Then Return False

        ' Example: segment (0,0)-(0,10) and point (3,-5) give (-50)/100 = -0.5, clamped to 0.
        fraction = Math.Max(0.0, Math.Min(1.0,
                                          ((pointValue.X - first.X) * dx +
                                           (pointValue.Y - first.Y) * dy) / lengthSq))
        If Double.IsNaN(fraction) OrElse Double.IsInfinity(fraction) Then Return False

        ' Clamped ends return the stored endpoints exactly, instead of recomputing first + 1·dx
        ' with possible rounding.
        projected = If(fraction = 0.0,
                       first,
                       If(fraction = 1.0, second, New Vector2D(first.X + fraction * dx,
                                                               first.Y + fraction * dy)))
        Return True
    End Function
End Class
