''' <summary>
''' Holds four design points in the order near-left, far-left, far-right, near-right. The
''' constructor is the only place they are assigned, so the references cannot change after
''' construction.
''' </summary>
Public NotInheritable Class BridgeConeDesignCrestBoundary
    Public Sub New(ByVal nearLeft As BridgeConeDesignPoint, ByVal farLeft As BridgeConeDesignPoint, ByVal farRight As BridgeConeDesignPoint, ByVal nearRight As BridgeConeDesignPoint)
        _NearLeft = nearLeft
        _FarLeft = farLeft
        _FarRight = farRight
        _NearRight = nearRight
    End Sub

    Public ReadOnly Property NearLeft As BridgeConeDesignPoint

    Public ReadOnly Property FarLeft As BridgeConeDesignPoint

    Public ReadOnly Property FarRight As BridgeConeDesignPoint

    Public ReadOnly Property NearRight As BridgeConeDesignPoint
End Class
