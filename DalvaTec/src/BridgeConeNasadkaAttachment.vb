''' <summary>
''' Holds a fixed pair of top-left and top-right design points, set once by the constructor and
''' exposed read-only.
''' </summary>
Public NotInheritable Class BridgeConeNasadkaAttachment

    Sub New(topLeft As BridgeConeDesignPoint, topRight As BridgeConeDesignPoint)
        _TopLeft = topLeft
        _TopRight = topRight
    End Sub

    Public ReadOnly Property TopLeft As BridgeConeDesignPoint
    Public ReadOnly Property TopRight As BridgeConeDesignPoint

End Class
