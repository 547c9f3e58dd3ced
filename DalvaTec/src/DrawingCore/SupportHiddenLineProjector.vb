' Holds the output of hidden-line projection. Each segment has a binding id, two model points, a
' hidden flag and an optional internal trace back to its source edge. A result bundles the
' segments with textual quality notes as read-only lists.
Imports System.Collections.ObjectModel

Namespace DrawingCore

    Public NotInheritable Class SupportHiddenLineSegment

        ''' <summary>
        ''' Public callers get segments without a source trace.
        ''' </summary>
        Public Sub New(bindingId As String, a As ModelPoint3, b As ModelPoint3, isHidden As Boolean)
            Me.New(bindingId, a, b, isHidden, Nothing)
        End Sub

        ''' <summary>
        ''' The trace may be Nothing; the id must not be blank and both endpoints must be present.
        ''' </summary>
        Friend Sub New(bindingId As String, a As ModelPoint3, b As ModelPoint3, isHidden As Boolean, sourceTrace As SupportHiddenLineSourceTrace)
            If String.IsNullOrWhiteSpace(bindingId) Then
                Throw New ArgumentException("Идентификатор элемента не задан.", NameOf(bindingId))
            End If
            If a Is Nothing Then
                Throw New ArgumentNullException(NameOf(a))
            End If
            If b Is Nothing Then
                Throw New ArgumentNullException(NameOf(b))
            End If
            Me.BindingId = bindingId
            Me.A = a
            Me.B = b
            Me.IsHidden = isHidden
            Me.SourceTrace = sourceTrace
        End Sub

        Public ReadOnly Property BindingId As String
        Public ReadOnly Property A As ModelPoint3
        Public ReadOnly Property B As ModelPoint3
        Public ReadOnly Property IsHidden As Boolean
        Friend ReadOnly Property SourceTrace As SupportHiddenLineSourceTrace

    End Class

    Public NotInheritable Class SupportHiddenLineProjectionResult

        Friend Sub New(segments As IEnumerable(Of SupportHiddenLineSegment), qualityNotes As IEnumerable(Of String))
            ' ToList copies both sequences, so later changes to the caller's collections do not
            ' reach the result; elements themselves are not checked for Nothing.
            segmentsValue = New ReadOnlyCollection(Of SupportHiddenLineSegment)(segments.ToList())
            qualityNotesValue = New ReadOnlyCollection(Of String)(qualityNotes.ToList())
        End Sub

        Public ReadOnly Property Segments As IReadOnlyList(Of SupportHiddenLineSegment)
            Get
                Return segmentsValue
            End Get
        End Property

        Public ReadOnly Property QualityNotes As IReadOnlyList(Of String)
            Get
                Return qualityNotesValue
            End Get
        End Property

        Private ReadOnly segmentsValue As ReadOnlyCollection(Of SupportHiddenLineSegment)
        Private ReadOnly qualityNotesValue As ReadOnlyCollection(Of String)

    End Class

End Namespace
