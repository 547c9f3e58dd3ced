' Turns a pile plan frame into preview data: four corner points as a 4×3 array of X, Y and Z, plus
' the frame's nominal size. It returns False and leaves both outputs untouched when the frame, its
' points or any corner is absent.
Option Strict On
Option Explicit On

Friend NotInheritable Class PilePlanFramePreviewAdapter
    Private Sub New()
    End Sub

    Friend Shared Function TryRead(frame As PilePlanFrame,
                                   ByRef corners As Double(,),
                                   ByRef nominalSize As Double()) As Boolean
        If frame Is Nothing Then Return False
        Dim points = frame.Points
        If points Is Nothing OrElse points.ListPointModel Is Nothing Then Return False
        Dim codes = New String() {"leftPt1", "leftPt2", "rightPt2", "rightPt1"}
        Dim rectangle = New Double(3, 2) {}
        For i = 0 To codes.Length - 1
            Dim code = codes(i)
            ' SingleOrDefault throws if two points share a code. X and Y subtract their offsets
            ' while Z adds dz.
            Dim point = points.ListPointModel.Values.SingleOrDefault(Function(candidate) candidate IsNot Nothing AndAlso candidate.Code = code)
            If point Is Nothing Then Return False
            rectangle(i, 0) = point.X - point.dx
            rectangle(i, 1) = point.Y - point.dy
            rectangle(i, 2) = point.Z + point.dz
        Next
        corners = rectangle
        nominalSize = frame.NominalSize
        Return True
    End Function
End Class
