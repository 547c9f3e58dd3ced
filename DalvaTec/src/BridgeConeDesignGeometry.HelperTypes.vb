' Groups small holder types nested in BridgeConeDesignGeometry, each bundling values such as tier
' indices, fractions, elevations, points and lists so they can travel together as one object. Most
' set every property once in the constructor and expose it read-only, so an instance does not
' change after it is built. StandardAttachedRayState and the normal components of BoundarySample
' are the exceptions and can be written later. None of the types holds logic or checks its inputs,
' so the code that builds them is responsible for ranges and consistency.
Partial Public NotInheritable Class BridgeConeDesignGeometry
    Partial Private NotInheritable Class StandardDaylightContact
        ''' <summary>
        ''' Stores each argument unchanged. There are no range checks, so a negative or out-of-range
        ''' tier index or segment ordinal is kept as given.
        ''' </summary>
        Friend Sub New(tierIndex As Integer, depth As Double, segmentOrdinal As Integer, groundElevation As Double, contactPoint As BridgeConeDesignPoint, incomingPatch As StandardIncomingPatchKind)
            Me.TierIndex = tierIndex : Me.Depth = depth : Me.SegmentOrdinal = segmentOrdinal : Me.GroundElevation = groundElevation : Me.ContactPoint = contactPoint : Me.IncomingPatch = incomingPatch
        End Sub
        Friend ReadOnly Property TierIndex As Integer
        Friend ReadOnly Property Depth As Double
        Friend ReadOnly Property SegmentOrdinal As Integer
        Friend ReadOnly Property GroundElevation As Double
        Friend ReadOnly Property ContactPoint As BridgeConeDesignPoint
        Friend ReadOnly Property IncomingPatch As StandardIncomingPatchKind
    End Class
    Private NotInheritable Class StandardSegmentHit
        ''' <summary>
        ''' Nothing here limits Fraction to the range 0 to 1, so any value the caller computes is
        ''' kept, including one outside that range.
        ''' </summary>
        Friend Sub New(fraction As Double, groundElevation As Double)
            Me.Fraction = fraction : Me.GroundElevation = groundElevation
        End Sub
        Friend ReadOnly Property Fraction As Double
        Friend ReadOnly Property GroundElevation As Double
    End Class
    Private NotInheritable Class StandardPatchDirectionJet
        ''' <summary>
        ''' Holds three points passed together as one object, in the order Value, D1, D2.
        ''' </summary>
        Friend Sub New(value As BridgeConeDesignPoint, d1 As BridgeConeDesignPoint, d2 As BridgeConeDesignPoint)
            Me.Value = value : Me.D1 = d1 : Me.D2 = d2
        End Sub
        Friend ReadOnly Property Value As BridgeConeDesignPoint
        Friend ReadOnly Property D1 As BridgeConeDesignPoint
        Friend ReadOnly Property D2 As BridgeConeDesignPoint
    End Class
    ''' <summary>
    ''' Unlike the other types, this one has no constructor and its properties are writable. Both
    ''' values start at 0.0 and can be updated in place, so one instance can carry running values
    ''' from one step to the next.
    ''' </summary>
    Private NotInheritable Class StandardAttachedRayState
        Friend Property PlanLength As Double
        Friend Property ContactGround As Double
    End Class
    Private NotInheritable Class StandardAttachedPhaseRow
        ''' <summary>
        ''' RowIndex and Row are stored side by side without being checked against each other. They
        ''' agree only if the caller passes matching values.
        ''' </summary>
        Friend Sub New(rowIndex As Integer, fraction As Double, marker As Integer, row As StandardBoundaryRow)
            Me.RowIndex = rowIndex : Me.Fraction = fraction : Me.Marker = marker : Me.Row = row
        End Sub
        Friend ReadOnly Property RowIndex As Integer
        Friend ReadOnly Property Fraction As Double
        Friend ReadOnly Property Marker As Integer
        Friend ReadOnly Property Row As StandardBoundaryRow
    End Class
    Private NotInheritable Class StandardAttachedSemanticSegment
        ''' <summary>
        ''' SampleEndPoint is stored separately from EndPoint, so the two can differ.
        ''' ContactFraction is stored even when IsContact is False.
        ''' </summary>
        Friend Sub New(kind As StandardAttachedSegmentKind, tierIndex As Integer, startPoint As BridgeConeDesignPoint, endPoint As BridgeConeDesignPoint, sampleEndPoint As BridgeConeDesignPoint, isContact As Boolean, contactFraction As Double)
            Me.Kind = kind : Me.TierIndex = tierIndex : Me.StartPoint = startPoint : Me.EndPoint = endPoint : Me.SampleEndPoint = sampleEndPoint : Me.IsContact = isContact : Me.ContactFraction = contactFraction
        End Sub
        Friend ReadOnly Property Kind As StandardAttachedSegmentKind
        Friend ReadOnly Property TierIndex As Integer
        Friend ReadOnly Property StartPoint As BridgeConeDesignPoint
        Friend ReadOnly Property EndPoint As BridgeConeDesignPoint
        Friend ReadOnly Property SampleEndPoint As BridgeConeDesignPoint
        Friend ReadOnly Property IsContact As Boolean
        Friend ReadOnly Property ContactFraction As Double
    End Class
    Private NotInheritable Class StandardAttachedBuiltRow
        ''' <summary>
        ''' Each outer point has its own Reached flag. The lists are stored as references, not
        ''' copies, so later changes to the caller's lists show through these properties. ReadOnly
        ''' stops the properties from being reassigned but does not stop changes to the lists'
        ''' contents. The lengths of TierOuters and TierOuterReached are not checked to match.
        ''' </summary>
        Friend Sub New(points As List(Of BridgeConeDesignPoint), ground As List(Of BridgeConeDesignPoint), upperOuter As BridgeConeDesignPoint, upperOuterReached As Boolean, fin As BridgeConeDesignPoint, finReached As Boolean, fout As BridgeConeDesignPoint, foutReached As Boolean, tierOuters As List(Of BridgeConeDesignPoint), tierOuterReached As List(Of Boolean), diagnostic As String, phaseOrdinal As Integer)
            Me.Points = points : Me.Ground = ground : Me.UpperOuter = upperOuter : Me.UpperOuterReached = upperOuterReached : Me.Fin = fin : Me.FinReached = finReached : Me.Fout = fout : Me.FoutReached = foutReached : Me.TierOuters = tierOuters : Me.TierOuterReached = tierOuterReached : Me.Diagnostic = diagnostic : Me.PhaseOrdinal = phaseOrdinal
        End Sub
        Friend ReadOnly Property Points As List(Of BridgeConeDesignPoint)
        Friend ReadOnly Property Ground As List(Of BridgeConeDesignPoint)
        Friend ReadOnly Property UpperOuter As BridgeConeDesignPoint
        Friend ReadOnly Property UpperOuterReached As Boolean
        Friend ReadOnly Property Fin As BridgeConeDesignPoint
        Friend ReadOnly Property FinReached As Boolean
        Friend ReadOnly Property Fout As BridgeConeDesignPoint
        Friend ReadOnly Property FoutReached As Boolean
        Friend ReadOnly Property TierOuters As List(Of BridgeConeDesignPoint)
        Friend ReadOnly Property TierOuterReached As List(Of Boolean)
        Friend ReadOnly Property Diagnostic As String
        Friend ReadOnly Property PhaseOrdinal As Integer
    End Class
    Private NotInheritable Class BoundarySample
        ''' <summary>
        ''' The constructor does not normalise the normal or require the three weights to sum to
        ''' one.
        ''' </summary>
        Public Sub New(x As Double, y As Double, crestElevation As Double, normalX As Double, normalY As Double, leftWeight As Double, frontWeight As Double, rightWeight As Double)
            Me.X = x : Me.Y = y : Me.CrestElevation = crestElevation : Me.NormalX = normalX : Me.NormalY = normalY : Me.LeftWeight = leftWeight : Me.FrontWeight = frontWeight : Me.RightWeight = rightWeight
        End Sub
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property CrestElevation As Double
        ''' <summary>
        ''' Position, crest elevation and the weights are fixed once built. NormalX and NormalY have
        ''' setters, so the normal can be replaced without building a new sample.
        ''' </summary>
        Public Property NormalX As Double
        Public Property NormalY As Double
        Public ReadOnly Property LeftWeight As Double
        Public ReadOnly Property FrontWeight As Double
        Public ReadOnly Property RightWeight As Double
    End Class
    Private NotInheritable Class AttachedBoundarySample
        ''' <summary>
        ''' SlopeSample refers to a BoundarySample object. If that sample's NormalX or NormalY is
        ''' later changed, the change is visible through this property.
        ''' </summary>
        Friend Sub New(finishedInner As BridgeConeDesignPoint, finishedOuter As BridgeConeDesignPoint, sourceInner As BridgeConeDesignPoint, slopeSample As BoundarySample, shelfWidth As Double)
            Me.FinishedInner = finishedInner : Me.FinishedOuter = finishedOuter : Me.SourceInner = sourceInner : Me.SlopeSample = slopeSample : Me.ShelfWidth = shelfWidth
        End Sub
        Friend ReadOnly Property FinishedInner As BridgeConeDesignPoint
        Friend ReadOnly Property FinishedOuter As BridgeConeDesignPoint
        Friend ReadOnly Property SourceInner As BridgeConeDesignPoint
        Friend ReadOnly Property SlopeSample As BoundarySample
        Friend ReadOnly Property ShelfWidth As Double
    End Class
End Class
