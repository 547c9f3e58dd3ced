''' <summary>Point-picker snap result.</summary>
Friend NotInheritable Class BridgeSectionSnapResult
    Private ReadOnly _point As Double()

    Friend Sub New(kind As BridgeSectionSnapKind,
                   point As Double(),
                   Optional firstSegment As BridgeSectionSegment = Nothing,
                   Optional secondSegment As BridgeSectionSegment = Nothing)
        Me.Kind = kind
        ' Cloned here and on every read of Point, so the array passed in (for None results, the
        ' caller's own query point) stays independent of the result.
        _point = DirectCast(point.Clone(), Double())
        Me.FirstSegment = firstSegment
        ' Nearest and None results leave this Nothing; Endpoint results carry it only when the
        ' endpoint is also an intersection of two sources.
        Me.SecondSegment = secondSegment
    End Sub

    Public ReadOnly Property Kind As BridgeSectionSnapKind
    Public ReadOnly Property FirstSegment As BridgeSectionSegment
    Public ReadOnly Property SecondSegment As BridgeSectionSegment
    Public ReadOnly Property Point As Double()
        Get
            Return DirectCast(_point.Clone(), Double())
        End Get
    End Property
End Class
