''' <summary>
''' Holds a required paper-space offset and an optional alignment guide as one immutable result, set
''' once in the constructor and exposed only through read-only properties.
''' </summary>
Friend NotInheritable Class ProjectionAnnotationCanvasOffsetPlan

    Private _AdjustedDelta As DrawingCore.PaperPoint2
    Private _Guide As ProjectionAnnotationAlignmentGuide

    Friend Sub New(ByVal adjustedDelta As DrawingCore.PaperPoint2,
                   ByVal guide As ProjectionAnnotationAlignmentGuide)
        If adjustedDelta Is Nothing Then
            Throw New ArgumentNullException(NameOf(adjustedDelta))
        End If
        _AdjustedDelta = adjustedDelta
        ' Unlike adjustedDelta, guide is not checked, so Nothing is stored and returned by Guide
        ' as is.
        _Guide = guide
    End Sub

    Friend ReadOnly Property AdjustedDelta As DrawingCore.PaperPoint2
        Get
            Return _AdjustedDelta
        End Get
    End Property

    Friend ReadOnly Property Guide As ProjectionAnnotationAlignmentGuide
        Get
            Return _Guide
        End Get
    End Property

End Class
