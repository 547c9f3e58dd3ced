' Holds one ellipse decomposed into a center, major and minor axis directions, the two radii, a
' parameter offset in radians and an orientation sign, fixed when constructed and only readable
' afterwards.
Namespace DrawingCore
Friend NotInheritable Class SheetEllipseDecomposition

    Private _Center As PaperPoint2
    Private _MajorUnit As PaperPoint2
    Private _MinorUnit As PaperPoint2
    Private _MajorRadius As Double
    Private _MinorRadius As Double
    Private _ParameterOffsetRadians As Double
    Private _OrientationSign As Double

    ''' <summary>
    ''' Nothing is validated here: the radii, the lengths of the unit vectors and the sign are
    ''' stored exactly as passed, so any consistency between them must come from the caller.
    ''' </summary>
    Friend Sub New(ByVal center As PaperPoint2,
                   ByVal majorUnit As PaperPoint2,
                   ByVal minorUnit As PaperPoint2,
                   ByVal majorRadius As Double,
                   ByVal minorRadius As Double,
                   ByVal parameterOffsetRadians As Double,
                   ByVal orientationSign As Double)
        ' Each point is rebuilt from its X and Y as a new PaperPoint2 rather than storing the
        ' argument object itself.
        Me._Center = New PaperPoint2(center.X, center.Y)
        Me._MajorUnit = New PaperPoint2(majorUnit.X, majorUnit.Y)
        Me._MinorUnit = New PaperPoint2(minorUnit.X, minorUnit.Y)
        Me._MajorRadius = majorRadius
        Me._MinorRadius = minorRadius
        Me._ParameterOffsetRadians = parameterOffsetRadians
        Me._OrientationSign = orientationSign
    End Sub

    ''' <summary>
    ''' The getters return the stored fields directly, and no member changes a field after
    ''' construction.
    ''' </summary>
    Friend ReadOnly Property Center() As PaperPoint2
        Get
            Return Me._Center
        End Get
    End Property

    Friend ReadOnly Property MajorUnit() As PaperPoint2
        Get
            Return Me._MajorUnit
        End Get
    End Property

    Friend ReadOnly Property MinorUnit() As PaperPoint2
        Get
            Return Me._MinorUnit
        End Get
    End Property

    Friend ReadOnly Property MajorRadius() As Double
        Get
            Return Me._MajorRadius
        End Get
    End Property

    Friend ReadOnly Property MinorRadius() As Double
        Get
            Return Me._MinorRadius
        End Get
    End Property

    Friend ReadOnly Property ParameterOffsetRadians() As Double
        Get
            Return Me._ParameterOffsetRadians
        End Get
    End Property

    Friend ReadOnly Property OrientationSign() As Double
        Get
            Return Me._OrientationSign
        End Get
    End Property

End Class
End Namespace
