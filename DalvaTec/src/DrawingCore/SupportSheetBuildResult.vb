' Holds the output of one support sheet build: the sheet document, the captured source, the
' settings and read-only quality notes. Whether it may be published is decided by the renderer
' that built it, which receives the fingerprint and initial validity recorded at construction.
' Disposing releases the document once.
Imports System.Collections.ObjectModel

Namespace DrawingCore

    Public NotInheritable Class SupportSheetBuildResult
        Implements IDisposable

        Public ReadOnly Property Document As SheetDocument
        Public ReadOnly Property SourceCapture As SourceCapture
        Public ReadOnly Property Settings As SupportDrawingSettings

        Private ReadOnly owner As SupportSheetRenderer
        Private ReadOnly primitiveFingerprint As String
        Private ReadOnly initiallyValid As Boolean
        Private ReadOnly qualityNotesValue As ReadOnlyCollection(Of String)
        Private disposedValue As Boolean

        Friend Sub New(ownerValue As SupportSheetRenderer, documentValue As SheetDocument, captureValue As SourceCapture, settingsValue As SupportDrawingSettings, initiallyValidValue As Boolean, primitiveFingerprintValue As String, qualityNotes As IEnumerable(Of String))
            owner = ownerValue
            Document = documentValue
            SourceCapture = captureValue
            Settings = settingsValue
            initiallyValid = initiallyValidValue
            primitiveFingerprint = primitiveFingerprintValue
            ' ToList copies the notes at construction, so later changes to the caller's sequence
            ' don't alter QualityNotes; a Nothing qualityNotes throws here.
            qualityNotesValue = New ReadOnlyCollection(Of String)(qualityNotes.ToList())
        End Sub

        Public ReadOnly Property QualityNotes As IReadOnlyList(Of String)
            Get
                Return qualityNotesValue
            End Get
        End Property

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return disposedValue
            End Get
        End Property

        Public Function CanPublish(study As SupportDrawingStudySession) As Boolean
            ' With no owner, publishing is refused; otherwise the renderer judges using the stored
            ' fingerprint and initial validity.
            Return owner IsNot Nothing AndAlso owner.CanPublishResult(Me, study, primitiveFingerprint, initiallyValid)
        End Function

        Friend ReadOnly Property OwnerForValidation As SupportSheetRenderer
            Get
                Return owner
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Repeated calls return early, so Document is disposed at most once.
            If disposedValue Then Return
            disposedValue = True
            Document.Dispose()
        End Sub

    End Class

End Namespace
