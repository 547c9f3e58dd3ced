' Holds one validated segment of an emitted cross-section contour. Its parts are the view id and
' kind, the section position, a model-representation reference with its revision, contour and
' segment indexes, and the end points in both view and world coordinates. The constructor checks
' every argument and throws before any field is set. The class exposes only getters, so an
' instance does not change after construction.
Option Strict On
Option Explicit On

Namespace DrawingCore

''' <summary>
''' Anchor for one emitted independent cross-section segment. The model
''' reference identifies the constituent and the materialized segment indexes
''' identify the corresponding counterpart; neither raw drawing coordinates nor
''' a DWG entity handle may enter this identity.
''' </summary>
Friend NotInheritable Class ProjectionEmittedSectionContourSegment
    ''' <summary>
    ''' Backing fields are assigned only in the constructor, and the properties below only read
    ''' them.
    ''' </summary>
    Private _ViewId As String
    Private _View As ProjectionKind
    Private _SectionCoordinateMetres As Double
    Private _Reference As SourceElementReference
    Private _SourceRevision As String
    Private _ContourIndex As Integer
    Private _SegmentIndex As Integer
    Private _CanonicalA As ViewPoint2
    Private _CanonicalB As ViewPoint2
    Private _WorldA As ModelPoint3
    Private _WorldB As ModelPoint3

    Friend Sub New(viewId As String, view As ProjectionKind, sectionCoordinateMetres As Double,
                   reference As SourceElementReference, sourceRevision As String,
                   contourIndex As Integer, segmentIndex As Integer,
                   canonicalA As ViewPoint2, canonicalB As ViewPoint2,
                   worldA As ModelPoint3, worldB As ModelPoint3)
        ' Stores the id returned by ProjectionViewIdentity.Validate, which is given both the id
        ' and the kind.
        Me._ViewId = ProjectionViewIdentity.Validate(viewId, view, NameOf(viewId))
        If Not IsFinite(sectionCoordinateMetres) Then Throw New ArgumentException("Координата сечения должна быть конечной.", NameOf(sectionCoordinateMetres))
        ProjectionAnnotationValidation.SourceReference(reference, NameOf(reference))
        ' Only model-representation references are accepted, whereas the plan catalog's lookups
        ' accept only PlanGeometry references.
        If reference.Representation <> SourceRepresentation.Model Then Throw New ArgumentException("Сегмент сечения требует модельный источник.", NameOf(reference))
        If String.IsNullOrWhiteSpace(sourceRevision) Then Throw New ArgumentException("Не задана ревизия источника.", NameOf(sourceRevision))
        ' Indexes are zero-based: 0 is allowed and negatives throw.
        If contourIndex < 0 Then Throw New ArgumentOutOfRangeException(NameOf(contourIndex))
        If segmentIndex < 0 Then Throw New ArgumentOutOfRangeException(NameOf(segmentIndex))
        If canonicalA Is Nothing Then Throw New ArgumentNullException(NameOf(canonicalA))
        If canonicalB Is Nothing Then Throw New ArgumentNullException(NameOf(canonicalB))
        ' A must sort strictly before B by U, then V: (1,5)→(1,7) is accepted, (2,0)→(1,9) is
        ' rejected, and equal points are rejected too, so a zero-length segment cannot be stored.
        If ComparePoints(canonicalA, canonicalB) >= 0 Then Throw New ArgumentException("Концы сегмента должны быть канонически упорядочены.", NameOf(canonicalB))
        ' World end points are only checked for null; they are not compared or ordered.
        If worldA Is Nothing Then Throw New ArgumentNullException(NameOf(worldA))
        If worldB Is Nothing Then Throw New ArgumentNullException(NameOf(worldB))

        Me._View = view
        Me._SectionCoordinateMetres = sectionCoordinateMetres
        Me._Reference = reference
        Me._SourceRevision = sourceRevision
        Me._ContourIndex = contourIndex
        Me._SegmentIndex = segmentIndex
        Me._CanonicalA = canonicalA
        Me._CanonicalB = canonicalB
        Me._WorldA = worldA
        Me._WorldB = worldB
    End Sub

    Friend ReadOnly Property ViewId As String
        Get
            Return Me._ViewId
        End Get
    End Property

    Friend ReadOnly Property View As ProjectionKind
        Get
            Return Me._View
        End Get
    End Property
    Friend ReadOnly Property SectionCoordinateMetres As Double
        Get
            Return Me._SectionCoordinateMetres
        End Get
    End Property

    Friend ReadOnly Property Reference As SourceElementReference
        Get
            Return Me._Reference
        End Get
    End Property

    Friend ReadOnly Property SourceRevision As String
        Get
            Return Me._SourceRevision
        End Get
    End Property

    Friend ReadOnly Property ContourIndex As Integer
        Get
            Return Me._ContourIndex
        End Get
    End Property

    Friend ReadOnly Property SegmentIndex As Integer
        Get
            Return Me._SegmentIndex
        End Get
    End Property

    Friend ReadOnly Property CanonicalA As ViewPoint2
        Get
            Return Me._CanonicalA
        End Get
    End Property

    Friend ReadOnly Property CanonicalB As ViewPoint2
        Get
            Return Me._CanonicalB
        End Get
    End Property

    Friend ReadOnly Property WorldA As ModelPoint3
        Get
            Return Me._WorldA
        End Get
    End Property

    Friend ReadOnly Property WorldB As ModelPoint3
        Get
            Return Me._WorldB
        End Get
    End Property

    ''' <summary>
    ''' Rejects NaN and both infinities.
    ''' </summary>
    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    ''' <summary>
    ''' Lexicographic order in which U decides and V breaks ties; the constructor relies on it to
    ''' enforce canonical end order.
    ''' </summary>
    Private Shared Function ComparePoints(left As ViewPoint2, right As ViewPoint2) As Integer
        Dim result = left.U.CompareTo(right.U)
        If result <> 0 Then Return result
        Return left.V.CompareTo(right.V)
    End Function

End Class
End Namespace
