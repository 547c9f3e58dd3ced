' Validates and holds one point on a section contour segment in an orthogonal view. It records the
' section plane coordinate, source revision, contour and segment indices, the segment's 2D
' endpoints in canonical order, a parameter in [0, 1] and a finite world point. The caller must
' supply the endpoints already ordered; the constructor checks this order but does not produce it,
' so the same segment always carries the same A and B. All values stay fixed after construction.
Namespace DrawingCore

    ''' <summary>Условная сопряжённая точка секционного сегмента.</summary>
    Public NotInheritable Class ProjectionSectionContourPointAnchorPayload

        ''' <summary>Создаёт точку на каноническом сегменте сечения.</summary>
        Public Sub New(viewId As String,
                       view As ProjectionKind,
                       sectionCoordinateMetres As Double,
                       sourceRevision As String,
                       contourIndex As Integer,
                       segmentIndex As Integer,
                       canonicalA As ViewPoint2,
                       canonicalB As ViewPoint2,
                       parameter As Double,
                       worldPoint As ModelPoint3)

            ProjectionViewIdentity.Validate(viewId, view, "viewId")
            If view <> ProjectionKind.Front AndAlso view <> ProjectionKind.Top AndAlso view <> ProjectionKind.Left Then
                Throw New ArgumentException("Секционный якорь требует ортогональный вид.", NameOf(view))
            End If

            ' Any finite value is accepted, including zero and negatives.
            If Not IsFinite(sectionCoordinateMetres) Then
                Throw New ArgumentException("Координата сечения должна быть конечной.", NameOf(sectionCoordinateMetres))
            End If

            If String.IsNullOrWhiteSpace(sourceRevision) Then
                Throw New ArgumentException("Не задана ревизия источника.", NameOf(sourceRevision))
            End If

            ' Indices are zero-based; only negatives are rejected, and no upper bound is checked
            ' here.
            If contourIndex < 0 Then Throw New ArgumentOutOfRangeException(NameOf(contourIndex))
            If segmentIndex < 0 Then Throw New ArgumentOutOfRangeException(NameOf(segmentIndex))
            If canonicalA Is Nothing Then Throw New ArgumentNullException(NameOf(canonicalA))
            If canonicalB Is Nothing Then Throw New ArgumentNullException(NameOf(canonicalB))
            ' Requires A strictly before B by U, then V, which also rules out a zero-length
            ' segment. A=(1,2), B=(1,3) passes, while A=(2,0), B=(1,5) or A equal to B throws.
            If ComparePoints(canonicalA, canonicalB) >= 0 Then
                Throw New ArgumentException("Концы сегмента должны быть различны и канонически упорядочены.", NameOf(canonicalB))
            End If

            ' Finiteness is tested first because NaN would pass the range check that follows,
            ' where both comparisons are false.
            If Not IsFinite(parameter) Then Throw New ArgumentException("Параметр сегмента должен быть конечным.", NameOf(parameter))
            ' Both ends are inclusive, so 0 and 1 name the segment endpoints themselves.
            If parameter < 0 OrElse parameter > 1 Then Throw New ArgumentOutOfRangeException(NameOf(parameter))
            If worldPoint Is Nothing Then Throw New ArgumentNullException(NameOf(worldPoint))
            If Not IsFinite(worldPoint.X) OrElse Not IsFinite(worldPoint.Y) OrElse Not IsFinite(worldPoint.Z) Then
                Throw New ArgumentException("Мировая точка должна быть конечной.", NameOf(worldPoint))
            End If

            _ViewId = viewId
            _View = view
            _SectionCoordinateMetres = sectionCoordinateMetres
            _SourceRevision = sourceRevision
            _ContourIndex = contourIndex
            _SegmentIndex = segmentIndex
            _CanonicalA = canonicalA
            _CanonicalB = canonicalB
            _Parameter = parameter
            _WorldPoint = worldPoint
        End Sub

        ''' <summary>Получает идентичность проекционного вида.</summary>
        Public ReadOnly Property ViewId As String

        ''' <summary>Получает ортогональный проекционный вид.</summary>
        Public ReadOnly Property View As ProjectionKind

        ''' <summary>Получает координату секущей плоскости.</summary>
        Public ReadOnly Property SectionCoordinateMetres As Double

        ''' <summary>Получает ревизию источника.</summary>
        Public ReadOnly Property SourceRevision As String

        ''' <summary>Получает контур среза.</summary>
        Public ReadOnly Property ContourIndex As Integer

        ''' <summary>Получает сегмент среза.</summary>
        Public ReadOnly Property SegmentIndex As Integer

        ''' <summary>Получает меньший канонический конец среза.</summary>
        Public ReadOnly Property CanonicalA As ViewPoint2

        ''' <summary>Получает больший канонический конец среза.</summary>
        Public ReadOnly Property CanonicalB As ViewPoint2

        ''' <summary>Получает нормализованный параметр.</summary>
        Public ReadOnly Property Parameter As Double

        ''' <summary>Получает мировую точку.</summary>
        Public ReadOnly Property WorldPoint As ModelPoint3

        Private Shared Function IsFinite(value As Double) As Boolean
            Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
        End Function

        ''' <summary>
        ''' Orders by U, then V; a negative result means left comes first.
        ''' </summary>
        Private Shared Function ComparePoints(left As ViewPoint2, right As ViewPoint2) As Integer
            Dim order = left.U.CompareTo(right.U)
            If order <> 0 Then Return order
            Return left.V.CompareTo(right.V)
        End Function

    End Class

End Namespace
