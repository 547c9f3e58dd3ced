''' <summary>
''' Pairs an anchor resolution status with an optional point, cloning any supplied array so later
''' changes by the caller do not alter it.
''' </summary>
Friend NotInheritable Class BridgeSectionAnchorResolution
    Friend Sub New(status As BridgeSectionAnchorResolutionStatus, point As Double())
        Me.Status = status
        Me.Point = If(point Is Nothing, Nothing, CType(point.Clone(), Double()))
    End Sub

    Friend ReadOnly Property Status As BridgeSectionAnchorResolutionStatus

    Friend ReadOnly Property Point As Double()

End Class
