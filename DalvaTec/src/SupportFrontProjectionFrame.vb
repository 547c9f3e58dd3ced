' Builds the local coordinate frame for a support's front projection from a DWG line taken as the
' support axis. Create checks that both endpoints are finite and orders them lexicographically, so
' the same line drawn in either direction gives the same frame. The frame's origin is the segment
' midpoint and its direction runs from the smaller endpoint to the larger.
Imports Topomatic.Dwg.Entities

Friend NotInheritable Class SupportFrontProjectionFrame
    Private Sub New()
    End Sub

    Friend Shared Function Create(axis As DwgLine) As DrawingCore.SourceFrame
        If axis Is Nothing Then
            Throw New ArgumentNullException(NameOf(axis))
        End If

        Dim first = New DrawingCore.ModelPoint3(axis.StartPoint.X, axis.StartPoint.Y, axis.StartPoint.Z)
        Dim second = New DrawingCore.ModelPoint3(axis.EndPoint.X, axis.EndPoint.Y, axis.EndPoint.Z)
        ValidateFinite(first, NameOf(axis))
        ValidateFinite(second, NameOf(axis))
        ' Lexicographic order by X, then Y, then Z; NaN cannot reach CompareTo because validation
        ' ran first. Start (5,0,0) and end (1,0,0) are swapped, giving origin (3,0,0) and
        ' direction (4,0,0).
        If ComparePoints(first, second) > 0 Then
            Dim temp As DrawingCore.ModelPoint3 = first
            first = second
            second = temp
        End If

        ' Each coordinate is halved before adding to get the midpoint; the third argument is
        ' passed as Nothing.
        Return DrawingCore.SourceFrame.CreateFromOriginAndDirection(New DrawingCore.ModelPoint3(first.X * 0.5 + second.X * 0.5, first.Y * 0.5 + second.Y * 0.5, first.Z * 0.5 + second.Z * 0.5), New DrawingCore.ModelPoint3(second.X - first.X, second.Y - first.Y, second.Z - first.Z), Nothing)
    End Function

    Private Shared Sub ValidateFinite(point As DrawingCore.ModelPoint3, parameterName As String)
        If Double.IsNaN(point.X) OrElse Double.IsInfinity(point.X) OrElse Double.IsNaN(point.Y) OrElse Double.IsInfinity(point.Y) OrElse Double.IsNaN(point.Z) OrElse Double.IsInfinity(point.Z) Then
            Throw New ArgumentException("Ось опоры содержит некорректные координаты.", parameterName)
        End If
    End Sub

    Private Shared Function ComparePoints(first As DrawingCore.ModelPoint3, second As DrawingCore.ModelPoint3) As Integer
        Dim comparison = first.X.CompareTo(second.X)
        If comparison <> 0 Then
            Return comparison
        End If

        comparison = first.Y.CompareTo(second.Y)
        If comparison <> 0 Then
            Return comparison
        End If

        Return first.Z.CompareTo(second.Z)
    End Function
End Class
