Imports System.Collections.ObjectModel

''' <summary>
''' Immutable outcome of a front projection, holding the 2D scene, world segments, input revision,
''' quality notes, failure text and readiness flag. The constructor copies the segment and note
''' sequences into lists, so later changes to the caller's sequences do not show here. Null
''' sequences become empty, null notes are dropped, and a null revision or message becomes an empty
''' string. Only the scene is mandatory.
''' </summary>
Friend NotInheritable Class SupportFrontProjectionResult
    Private ReadOnly visibleSegmentsValue As ReadOnlyCollection(Of SupportFrontWorldSegment)
    Private ReadOnly qualityNotesValue As ReadOnlyCollection(Of String)

    Friend Sub New(structuralScene As SupportPreviewScene, visibleWorldSegments As IEnumerable(Of SupportFrontWorldSegment), inputRevision As String, qualityNotes As IEnumerable(Of String), failureMessage As String, isReady As Boolean)
        If structuralScene Is Nothing Then
            Throw New ArgumentNullException(NameOf(structuralScene))
        End If
        Me.StructuralScene = structuralScene
        visibleSegmentsValue = New ReadOnlyCollection(Of SupportFrontWorldSegment)((If(visibleWorldSegments, Enumerable.Empty(Of SupportFrontWorldSegment)())).ToList())
        qualityNotesValue = New ReadOnlyCollection(Of String)((If(qualityNotes, Enumerable.Empty(Of String)())).Where(Function(item) item IsNot Nothing).ToList())
        Me.InputRevision = If(inputRevision, String.Empty)
        Me.FailureMessage = If(failureMessage, String.Empty)
        Me.IsReady = isReady
    End Sub

    Friend ReadOnly Property StructuralScene As SupportPreviewScene
    Friend ReadOnly Property VisibleWorldSegments As IReadOnlyList(Of SupportFrontWorldSegment)
        Get
            Return visibleSegmentsValue
        End Get
    End Property

    Friend ReadOnly Property InputRevision As String
    Friend ReadOnly Property QualityNotes As IReadOnlyList(Of String)
        Get
            Return qualityNotesValue
        End Get
    End Property

    Friend ReadOnly Property FailureMessage As String
    Friend ReadOnly Property IsReady As Boolean
End Class
