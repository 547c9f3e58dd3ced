''' <summary>
''' Holds an array of axis positions and an optional required span, with no logic of its own.
''' </summary>
Public Class PileLayoutAxisPattern
    Public Property PositionsM As Double()
    Public Property RequiredSpanM As Double?
End Class
