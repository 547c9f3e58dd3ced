''' <summary>
''' Immutable carriers for derivative data, each storing its constructor arguments in read-only
''' properties without validation. Curve jets hold a point and its first and second derivatives.
''' Scalar jets hold a value with two derivatives and a taper position. Attached-surface jets hold a
''' point, two partial derivatives, an active flag and an optional unit normal. The first-order
''' result groups three surface jets with two further points.
''' </summary>
Friend NotInheritable Class BridgeConeStandardFinishedBaselineJet

    ''' <summary>
    ''' Adds DDepth and D1Depth vectors to the usual point and two derivatives; all five are stored
    ''' as given.
    ''' </summary>
    Friend Sub New(point As BridgeConeDesignPoint,
                   d1 As BridgeConeDesignPoint,
                   d2 As BridgeConeDesignPoint,
                   dDepth As BridgeConeDesignPoint,
                   d1Depth As BridgeConeDesignPoint)
        _Point = point
        _D1 = d1
        _D2 = d2
        _DDepth = dDepth
        _D1Depth = d1Depth
    End Sub

    Friend ReadOnly Property Point As BridgeConeDesignPoint

    Friend ReadOnly Property D1 As BridgeConeDesignPoint

    Friend ReadOnly Property D2 As BridgeConeDesignPoint

    Friend ReadOnly Property DDepth As BridgeConeDesignPoint

    Friend ReadOnly Property D1Depth As BridgeConeDesignPoint

End Class

''' <summary>
''' EvaluateExtension returns this type, with D1 and D2 taken per unit of chart parameter; for the
''' front role D2 is always the zero vector.
''' </summary>
Friend NotInheritable Class BridgeConeStandardCurveJet2

    Friend Sub New(point As BridgeConeDesignPoint, d1 As BridgeConeDesignPoint, d2 As BridgeConeDesignPoint)
        _Point = point
        _D1 = d1
        _D2 = d2
    End Sub

    Friend ReadOnly Property Point As BridgeConeDesignPoint

    Friend ReadOnly Property D1 As BridgeConeDesignPoint

    Friend ReadOnly Property D2 As BridgeConeDesignPoint

End Class

Friend NotInheritable Class BridgeConeStandardScalarJet2

    ''' <summary>
    ''' Chains to the full constructor with Unspecified, so callers that do not track taper position
    ''' get that default.
    ''' </summary>
    Friend Sub New(value As Double, d1 As Double, d2 As Double)
        Me.New(value, d1, d2, BridgeConeStandardTaperPosition.Unspecified)
    End Sub

    Friend Sub New(value As Double, d1 As Double, d2 As Double, position As BridgeConeStandardTaperPosition)
        _Value = value
        _D1 = d1
        _D2 = d2
        _Position = position
    End Sub

    Friend ReadOnly Property Value As Double

    Friend ReadOnly Property D1 As Double

    Friend ReadOnly Property D2 As Double

    Friend ReadOnly Property Position As BridgeConeStandardTaperPosition

End Class

Friend NotInheritable Class BridgeConeStandardAttachedSurfaceJet

    ''' <summary>
    ''' UnitNormal is nullable, so a jet may carry no normal; nothing here ties its presence to
    ''' IsActive.
    ''' </summary>
    Friend Sub New(point As BridgeConeDesignPoint,
                   dAlong As BridgeConeDesignPoint,
                   dTransverse As BridgeConeDesignPoint,
                   isActive As Boolean,
                   unitNormal As BridgeConeDesignPoint?)
        _Point = point
        _DAlong = dAlong
        _DTransverse = dTransverse
        _IsActive = isActive
        _UnitNormal = unitNormal
    End Sub

    Friend ReadOnly Property Point As BridgeConeDesignPoint

    Friend ReadOnly Property DAlong As BridgeConeDesignPoint

    Friend ReadOnly Property DTransverse As BridgeConeDesignPoint

    Friend ReadOnly Property IsActive As Boolean

    Friend ReadOnly Property UnitNormal As BridgeConeDesignPoint?

End Class

Friend NotInheritable Class BridgeConeStandardAttachedFirstOrderResult

    ''' <summary>
    ''' Stores the connector, shelf and lower jets together with the Fin and Fout points exactly as
    ''' passed, with no null checks.
    ''' </summary>
    Friend Sub New(connector As BridgeConeStandardAttachedSurfaceJet,
                   shelf As BridgeConeStandardAttachedSurfaceJet,
                   lower As BridgeConeStandardAttachedSurfaceJet,
                   fin As BridgeConeDesignPoint,
                   fout As BridgeConeDesignPoint)
        _Connector = connector
        _Shelf = shelf
        _Lower = lower
        _Fin = fin
        _Fout = fout
    End Sub

    Friend ReadOnly Property Connector As BridgeConeStandardAttachedSurfaceJet

    Friend ReadOnly Property Shelf As BridgeConeStandardAttachedSurfaceJet

    Friend ReadOnly Property Lower As BridgeConeStandardAttachedSurfaceJet

    Friend ReadOnly Property Fin As BridgeConeDesignPoint

    Friend ReadOnly Property Fout As BridgeConeDesignPoint

End Class
