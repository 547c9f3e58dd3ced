' Holds small immutable holders used by the standard cone evaluation, plus private enums nested in
' the partial geometry class. Each holder takes all its values in its constructor and exposes them
' only through read-only properties. A descriptor or jet passed between the evaluation context,
' the geometry kernels and the B0 arc therefore cannot change after it is built. Descriptors go
' into the miter kernel, and jets come back from the kernels and from the arc's Evaluate.
Partial Public NotInheritable Class BridgeConeDesignGeometry

    Private Enum StandardAttachedSegmentKind
        Upper
        Connector
        Shelf
        Lower
    End Enum

    Private Enum StandardBoundaryKind
        LeftArc
        Front
        RightArc
        LeftExtension
        RightExtension
    End Enum

    Private Enum StandardIncomingPatchKind
        None
        Slope
        HorizontalWedge
    End Enum

End Class

Friend NotInheritable Class BridgeConeStandardPatchDescriptor

    ''' <summary>
    ''' No check is made on tierIndex: the evaluation context builds descriptors with index 0 or 1
    ''' for slope patches and -1 for a horizontal wedge.
    ''' </summary>
    Friend Sub New(ByVal kind As BridgeConeStandardPatchKind, ByVal tierIndex As Integer)
        _Kind = kind
        _TierIndex = tierIndex
    End Sub

    Friend ReadOnly Property Kind As BridgeConeStandardPatchKind

    Friend ReadOnly Property TierIndex As Integer

End Class

Friend NotInheritable Class BridgeConeStandardBaselineJet

    Friend Sub New(ByVal point As BridgeConeDesignPoint,
                   ByVal d1 As BridgeConeDesignPoint,
                   ByVal d2 As BridgeConeDesignPoint,
                   ByVal d3 As BridgeConeDesignPoint,
                   ByVal dDepth As BridgeConeDesignPoint,
                   ByVal d1Depth As BridgeConeDesignPoint,
                   ByVal d2Depth As BridgeConeDesignPoint)
        _Point = point
        _D1 = d1
        _D2 = d2
        _D3 = d3
        _DDepth = dDepth
        _D1Depth = d1Depth
        _D2Depth = d2Depth
    End Sub

    Friend ReadOnly Property Point As BridgeConeDesignPoint

    Friend ReadOnly Property D1 As BridgeConeDesignPoint

    Friend ReadOnly Property D2 As BridgeConeDesignPoint

    Friend ReadOnly Property D3 As BridgeConeDesignPoint

    Friend ReadOnly Property DDepth As BridgeConeDesignPoint

    Friend ReadOnly Property D1Depth As BridgeConeDesignPoint

    Friend ReadOnly Property D2Depth As BridgeConeDesignPoint

End Class

Friend NotInheritable Class BridgeConeStandardDirectionJet

    Friend Sub New(ByVal value As BridgeConeDesignPoint,
                   ByVal d1 As BridgeConeDesignPoint,
                   ByVal d2 As BridgeConeDesignPoint)
        _Value = value
        _D1 = d1
        _D2 = d2
    End Sub

    Friend ReadOnly Property Value As BridgeConeDesignPoint

    Friend ReadOnly Property D1 As BridgeConeDesignPoint

    Friend ReadOnly Property D2 As BridgeConeDesignPoint

End Class

''' <summary>
''' The B0 arc fills this with a station and two rates, both negated there because the station
''' shrinks as theta grows.
''' </summary>
Friend NotInheritable Class BridgeConeStandardArcLengthJet2

    Friend Sub New(ByVal value As Double, ByVal d1 As Double, ByVal d2 As Double)
        _Value = value
        _D1 = d1
        _D2 = d2
    End Sub

    Friend ReadOnly Property Value As Double

    Friend ReadOnly Property D1 As Double

    Friend ReadOnly Property D2 As Double

End Class
