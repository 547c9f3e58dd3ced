''' <summary>
''' Groups three design points as one terrain triangle named A, B and C; the constructor stores them
''' as given, with no check for null, repeated or collinear points, and the properties only read
''' them back.
''' </summary>
Public NotInheritable Class BridgeConeTerrainTriangle
    Public ReadOnly Property A As BridgeConeDesignPoint
        Get
            Return _A
        End Get
    End Property

    Public ReadOnly Property B As BridgeConeDesignPoint
        Get
            Return _B
        End Get
    End Property

    Public ReadOnly Property C As BridgeConeDesignPoint
        Get
            Return _C
        End Get
    End Property

    Private _A As BridgeConeDesignPoint
    Private _B As BridgeConeDesignPoint
    Private _C As BridgeConeDesignPoint

    Public Sub New(a As BridgeConeDesignPoint, b As BridgeConeDesignPoint, c As BridgeConeDesignPoint)
        _A = a
        _B = b
        _C = c
    End Sub
End Class
