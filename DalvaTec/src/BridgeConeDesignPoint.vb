''' <summary>
''' Immutable point that also serves as a vector for derivatives; DistanceTo returns the Euclidean
''' distance, so (0,0,0) to (3,4,0) gives 5.
''' </summary>
Public Structure BridgeConeDesignPoint

    Public Sub New(x As Double, y As Double, z As Double)
        _X = x
        _Y = y
        _Z = z
    End Sub

    Public ReadOnly Property X As Double

    Public ReadOnly Property Y As Double

    Public ReadOnly Property Z As Double

    Public Function DistanceTo(other As BridgeConeDesignPoint) As Double
        Return Math.Sqrt((X - other.X) * (X - other.X) + (Y - other.Y) * (Y - other.Y) + (Z - other.Z) * (Z - other.Z))
    End Function

End Structure
