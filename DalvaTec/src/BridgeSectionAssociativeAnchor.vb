''' <summary>
''' Stores a normalized position of a geometric result inside a source construct.
''' </summary>
Friend NotInheritable Class BridgeSectionAssociativeAnchor
    ''' <summary>
    ''' All members are mutable. Doubles default to 0 and strings and SecondaryAnchor to Nothing, so
    ''' unset optional anchoring reads as zero coordinates.
    ''' </summary>
    Friend Property SourceKey As String
    Friend Property GeometryRole As String
    Friend Property SegmentParameter As Double
    ' Optional second-level anchoring for a point inside a generated rectangle:
    ' root side -> NormalizedStart/End, section -> OverallNormalizedStart/End,
    ' resulting point -> NormalizedPoint and OverallNormalizedPoint.
    Friend Property NormalizedStartX As Double
    Friend Property NormalizedStartY As Double
    Friend Property NormalizedEndX As Double
    Friend Property NormalizedEndY As Double
    Friend Property OverallNormalizedStartX As Double
    Friend Property OverallNormalizedStartY As Double
    Friend Property OverallNormalizedEndX As Double
    Friend Property OverallNormalizedEndY As Double
    Friend Property NormalizedPointX As Double
    Friend Property NormalizedPointY As Double
    Friend Property OverallNormalizedPointX As Double
    Friend Property OverallNormalizedPointY As Double
    Friend Property OriginalPointX As Double

    Friend Property OriginalPointY As Double
    ''' <summary>
    ''' Nested anchor of the same type. It is Nothing unless assigned.
    ''' </summary>
    Friend Property SecondaryAnchor As BridgeSectionAssociativeAnchor

End Class
