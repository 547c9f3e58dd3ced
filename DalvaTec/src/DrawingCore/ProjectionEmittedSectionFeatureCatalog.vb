' Indexes emitted cross-section segments by a value identity of view id, kind, model reference and
' contour and segment indexes, so a caller can find the segment for a given constituent without
' drawing coordinates. The constructor walks the input once. It rejects null items, a view id used
' with two kinds and repeated identities, and keeps the accepted segments in input order. TryGet
' builds the same identity from its arguments and does a dictionary lookup, so its answers depend
' on SectionSegmentIdentity's equality and hash agreeing.
Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel

Namespace DrawingCore

''' <summary>
''' Canonical section-segment registry. Identity is built from the view, the
''' model reference and the contour and segment indexes instead of the raw
''' vector displayed in the view.
''' </summary>
Friend NotInheritable Class ProjectionEmittedSectionFeatureCatalog
    ''' <summary>
    ''' Accepted segments in input order.
    ''' </summary>
    Private ReadOnly segmentsValue As ReadOnlyCollection(Of ProjectionEmittedSectionContourSegment)
    ''' <summary>
    ''' Lookup used by TryGet; holds exactly the segments in segmentsValue.
    ''' </summary>
    Private ReadOnly segmentsByIdentityValue As Dictionary(Of SectionSegmentIdentity, ProjectionEmittedSectionContourSegment)

    Friend Sub New(segments As IEnumerable(Of ProjectionEmittedSectionContourSegment))
        If segments Is Nothing Then Throw New ArgumentNullException(NameOf(segments))

        Dim validSegments = New List(Of ProjectionEmittedSectionContourSegment)()
        Dim identities = New Dictionary(Of SectionSegmentIdentity, ProjectionEmittedSectionContourSegment)()
        ' Used only during construction to keep each view id on one ProjectionKind; it is not kept
        ' afterwards.
        Dim kinds = New Dictionary(Of String, ProjectionKind)(StringComparer.Ordinal)
        For Each value In segments
            If value Is Nothing Then Throw New ArgumentException("Каталог содержит пустой сегмент.", NameOf(segments))
            Dim existingKind As ProjectionKind
            If kinds.TryGetValue(value.ViewId, existingKind) Then
                If existingKind <> value.View Then Throw New ArgumentException("Идентификатор вида относится к разным ориентациям.", NameOf(segments))
            Else
                kinds.Add(value.ViewId, value.View)
            End If
            ' Coordinates, section position and revision are not part of the identity, so two
            ' segments that differ only in those count as duplicates.
            Dim identity = New SectionSegmentIdentity(value)
            If identities.ContainsKey(identity) Then Throw New ArgumentException("Каталог содержит повторный сегмент.", NameOf(segments))
            identities.Add(identity, value)
            validSegments.Add(value)
        Next

        Me.segmentsValue = New ReadOnlyCollection(Of ProjectionEmittedSectionContourSegment)(validSegments)
        Me.segmentsByIdentityValue = identities
    End Sub

    Friend ReadOnly Property Segments As IReadOnlyList(Of ProjectionEmittedSectionContourSegment)
        Get
            Return Me.segmentsValue
        End Get
    End Property

    ''' <summary>
    ''' Does no argument checks of its own; segment is set by TryGetValue and is Nothing when no
    ''' identity matches.
    ''' </summary>
    Friend Function TryGet(
            viewId As String,
            view As ProjectionKind,
            reference As SourceElementReference,
            contourIndex As Integer,
            segmentIndex As Integer,
            ByRef segment As ProjectionEmittedSectionContourSegment) As Boolean

        Return Me.segmentsByIdentityValue.TryGetValue(
            New SectionSegmentIdentity(viewId, view, reference, contourIndex, segmentIndex),
            segment)
    End Function

    ''' <summary>
    ''' Value key for a section segment: view id compared ordinally, kind, reference and the two
    ''' indexes.
    ''' </summary>
    Private Structure SectionSegmentIdentity
        Implements IEquatable(Of SectionSegmentIdentity)

        Private ReadOnly ViewId As String
        Private ReadOnly View As ProjectionKind
        Private ReadOnly Reference As SourceElementReference
        Private ReadOnly ContourIndex As Integer
        Private ReadOnly SegmentIndex As Integer

        Friend Sub New(segment As ProjectionEmittedSectionContourSegment)
            Me.New(segment.ViewId, segment.View, segment.Reference, segment.ContourIndex, segment.SegmentIndex)
        End Sub

        Friend Sub New(
                viewId As String,
                view As ProjectionKind,
                reference As SourceElementReference,
                contourIndex As Integer,
                segmentIndex As Integer)

            Me.ViewId = viewId
            Me.View = view
            Me.Reference = reference
            Me.ContourIndex = contourIndex
            Me.SegmentIndex = segmentIndex
        End Sub

        Public Overloads Function Equals(other As SectionSegmentIdentity) As Boolean _
            Implements IEquatable(Of SectionSegmentIdentity).Equals
            ' The reference is compared with ProjectionSectionElementOverride.FullReferenceEquals
            ' rather than by object identity.
            Return String.Equals(Me.ViewId, other.ViewId, StringComparison.Ordinal) AndAlso
                   Me.View = other.View AndAlso
                   ProjectionSectionElementOverride.FullReferenceEquals(Me.Reference, other.Reference) AndAlso
                   Me.ContourIndex = other.ContourIndex AndAlso
                   Me.SegmentIndex = other.SegmentIndex
        End Function

        Public Overrides Function Equals(value As Object) As Boolean
            Return TypeOf value Is SectionSegmentIdentity AndAlso Equals(DirectCast(value, SectionSegmentIdentity))
        End Function

        ''' <summary>
        ''' The hash reads the reference's scope ids, raw id, semantic key, logical kind and
        ''' representation, so Reference must be non-null. Equal identities must hash alike, so
        ''' these fields must stay consistent with what FullReferenceEquals compares.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Dim hash = AddHash(StringComparer.Ordinal.GetHashCode(If(Me.ViewId, String.Empty)) And Integer.MaxValue, CInt(Me.View))
            hash = AddHash(hash, StringComparer.Ordinal.GetHashCode(If(Me.Reference.Scope.BridgeId, String.Empty)))
            hash = AddHash(hash, StringComparer.Ordinal.GetHashCode(If(Me.Reference.Scope.SupportAxisRawId, String.Empty)))
            hash = AddHash(hash, StringComparer.Ordinal.GetHashCode(If(Me.Reference.RawElementId, String.Empty)))
            hash = AddHash(hash, StringComparer.Ordinal.GetHashCode(If(Me.Reference.SemanticKey, String.Empty)))
            hash = AddHash(hash, StringComparer.Ordinal.GetHashCode(If(Me.Reference.LogicalKind, String.Empty)))
            hash = AddHash(hash, CInt(Me.Reference.Representation))
            hash = AddHash(hash, Me.ContourIndex)
            Return CInt(AddHash(hash, Me.SegmentIndex))
        End Function

        ''' <summary>
        ''' Multiplies by 31, adds the value cut to 31 bits and reduces modulo 2147483647. Current 2
        ''' with value 3 gives 2*31+3 = 65, and -1 becomes 2147483647 before adding. The result is
        ''' always below 2147483647, so the final CInt fits.
        ''' </summary>
        Private Shared Function AddHash(current As Long, value As Integer) As Long
            Return (((current * 31L) + (value And 2147483647L)) Mod 2147483647L)
        End Function
    End Structure
End Class

End Namespace
