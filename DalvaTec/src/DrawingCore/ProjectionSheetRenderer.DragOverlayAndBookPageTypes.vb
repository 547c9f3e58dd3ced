' Holds disposable objects that carry ownership of built sheet documents and build results in a
' working drawing book. A drag overlay owns a document of its own and ties it to a source build
' result. An annotation candidate either hands its new result back to the book session for
' disposal or gives it up through DetachResult. A page state swaps built session and result pairs
' and returns the previous result instead of disposing it, which leaves that result to the caller.
' A publish snapshot records a primitive fingerprint for each page document and later compares it
' with a fresh one to decide whether the pages can still be exported.
Imports System.Collections.ObjectModel
Imports System.Runtime.CompilerServices
Imports Topomatic.Cad.View

Namespace DrawingCore

    Partial Public NotInheritable Class ProjectionSheetRenderer
    End Class

    ''' <summary>
    ''' Pairs a document it owns with the build result it was derived from, plus an ordinal-sorted
    ''' set of renderer ids; ValidateForDraw checks that neither object has been disposed and that a
    ''' base document is still that result's document.
    ''' </summary>
    Friend NotInheritable Class ProjectionDimensionDragOverlay
        Implements IDisposable

        Private ReadOnly sourceResultValue As ProjectionSheetBuildResult
        Private ReadOnly documentValue As SheetDocument
        ''' <summary>
        ''' Holds distinct ids in ordinal order, so the same ids given in any order or repeated
        ''' produce equal lists; for example {"b","a","b"} becomes {"a","b"}.
        ''' </summary>
        Private ReadOnly suppressedRendererIdsValue As ReadOnlyCollection(Of String)
        Private disposedValue As Boolean

        ''' <summary>
        ''' Создаёт одноразовое наложение перетаскивания размерных линий.
        ''' </summary>
        Friend Sub New(sourceResult As ProjectionSheetBuildResult, ownedDocument As SheetDocument,
                       suppressedRendererIds As IEnumerable(Of String))
            If sourceResult Is Nothing Then Throw New ArgumentNullException(NameOf(sourceResult))
            If ownedDocument Is Nothing Then Throw New ArgumentNullException(NameOf(ownedDocument))
            If suppressedRendererIds Is Nothing Then Throw New ArgumentNullException(NameOf(suppressedRendererIds))
            ' Dispose disposes documentValue, so accepting the result's own document would let the
            ' overlay dispose a document the result still exposes.
            If Object.ReferenceEquals(ownedDocument, sourceResult.Document) Then
                Throw New ArgumentException("Документ результата нельзя передать наложению во владение.",
                                            NameOf(ownedDocument))
            End If
            ' Duplicates are removed before sorting, so a list with several Nothing entries
            ' reduces to a single one, which the next check finds wherever it was.
            Dim uniqueKeys = suppressedRendererIds.Distinct(StringComparer.Ordinal) _
                .OrderBy(Function(value) value, StringComparer.Ordinal).ToList()
            ' Only Nothing is rejected here; an empty string passes and is kept as an ordinary id.
            If uniqueKeys.Any(Function(value) value Is Nothing) Then
                Throw New ArgumentException("Список подавления содержит пустой идентификатор.",
                                            NameOf(suppressedRendererIds))
            End If
            sourceResultValue = sourceResult
            documentValue = ownedDocument
            suppressedRendererIdsValue = New ReadOnlyCollection(Of String)(uniqueKeys)
        End Sub

        Friend ReadOnly Property Document As SheetDocument
            Get
                Return documentValue
            End Get
        End Property

        Friend ReadOnly Property SuppressedRendererIds As IReadOnlyList(Of String)
            Get
                Return suppressedRendererIdsValue
            End Get
        End Property

        Friend ReadOnly Property IsDisposed As Boolean
            Get
                Return disposedValue
            End Get
        End Property

        ''' <summary>
        ''' Проверяет, что наложение всё ещё допустимо для указанного базового документа.
        ''' </summary>
        Friend Sub ValidateForDraw(baseDocument As SheetDocument)
            ' The checks run in a fixed order: overlay disposal, then source result disposal, then
            ' document identity, so the exception type shows which condition failed first.
            If disposedValue Then Throw New ObjectDisposedException(NameOf(ProjectionDimensionDragOverlay))
            If sourceResultValue.IsDisposed Then Throw New ObjectDisposedException(NameOf(ProjectionSheetBuildResult))
            ' Compares by reference, so an equal but separate document is still refused.
            If Not Object.ReferenceEquals(baseDocument, sourceResultValue.Document) Then
                Throw New InvalidOperationException("Базовый документ не принадлежит исходному результату листа.")
            End If
        End Sub

        ''' <summary>
        ''' Освобождает документ наложения.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Repeated calls do nothing; the flag is set before the document is disposed, so an
            ' exception from that Dispose does not lead to a second attempt.
            If disposedValue Then Return
            disposedValue = True
            documentValue.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' Bundles a page state, the old definition, session and result passed in, the render spec,
    ''' book version and event revision with a newly built session and result; the new result stays
    ''' owned until DetachResult or Dispose settles who releases it.
    ''' </summary>
    Friend NotInheritable Class WorkingDrawingAnnotationCandidate
        Implements IDisposable

        ''' <summary>
        ''' One lock guards ownsResult and disposedValue together, so DetachResult and Dispose on
        ''' different threads cannot both claim the result.
        ''' </summary>
        Private ReadOnly ownershipGate As New Object()
        Private ReadOnly resultValue As ProjectionSheetBuildResult
        Private ownsResult As Boolean = True
        Private disposedValue As Boolean

        Friend Sub New(ownerValue As WorkingDrawingBookSession, pageStateValue As WorkingDrawingBookPageState,
                       oldDefinitionValue As WorkingDrawingPageDefinition, oldSessionValue As ProjectionDrawingSession,
                       oldResultValue As ProjectionSheetBuildResult, renderSpecValue As SheetRenderSpec,
                       bookVersionValue As Long, eventRevisionValue As Long, sessionValue As ProjectionDrawingSession,
                       resultValue As ProjectionSheetBuildResult)
            Owner = ownerValue
            PageState = pageStateValue
            OldDefinition = oldDefinitionValue
            OldSession = oldSessionValue
            OldResult = oldResultValue
            RenderSpec = renderSpecValue
            BookVersion = bookVersionValue
            EventRevision = eventRevisionValue
            Session = sessionValue
            Me.resultValue = resultValue
            ' SourceCapture is read from the new session at construction, so a Nothing session
            ' fails here rather than later.
            SourceCapture = sessionValue.SourceCapture
        End Sub

        Friend ReadOnly Property Owner As WorkingDrawingBookSession
        Friend ReadOnly Property PageState As WorkingDrawingBookPageState
        Friend ReadOnly Property OldDefinition As WorkingDrawingPageDefinition
        Friend ReadOnly Property OldSession As ProjectionDrawingSession
        Friend ReadOnly Property OldResult As ProjectionSheetBuildResult
        Friend ReadOnly Property RenderSpec As SheetRenderSpec
        Friend ReadOnly Property BookVersion As Long
        Friend ReadOnly Property EventRevision As Long

        ''' <summary>
        ''' The page id is taken from the old definition, not from any definition built afterwards.
        ''' </summary>
        Friend ReadOnly Property PageId As String
            Get
                Return OldDefinition.Id
            End Get
        End Property

        Friend ReadOnly Property Session As ProjectionDrawingSession
        Friend ReadOnly Property Result As ProjectionSheetBuildResult
            Get
                Return resultValue
            End Get
        End Property

        Friend ReadOnly Property SourceCapture As SourceCapture

        Friend ReadOnly Property IsDisposed As Boolean
            Get
                SyncLock ownershipGate
                    Return disposedValue
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Hands result ownership to the caller and marks the candidate disposed, so a later
        ''' Dispose does not release the result; a second DetachResult, or one after Dispose,
        ''' throws.
        ''' </summary>
        Friend Sub DetachResult()
            SyncLock ownershipGate
                If disposedValue OrElse Not ownsResult Then
                    Throw New InvalidOperationException("Кандидат аннотаций уже освобождён.")
                End If
                ownsResult = False
                disposedValue = True
            End SyncLock
        End Sub

        ''' <summary>
        ''' The decision to release is made under the lock, while the owner's disposal call runs
        ''' after the lock is left, so that call never runs while the gate is held.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Dim disposeResult As Boolean
            SyncLock ownershipGate
                If disposedValue Then Return
                disposedValue = True
                disposeResult = ownsResult
                ownsResult = False
            End SyncLock
            ' The result goes back through the book session instead of being disposed here.
            If disposeResult Then Owner.DisposeAnnotationResult(resultValue)
        End Sub
    End Class

    ''' <summary>
    ''' Состояние одной страницы в рабочей технической книге.
    ''' </summary>
    Public NotInheritable Class WorkingDrawingBookPageState
        ''' <summary>
        ''' Shared empty list returned by QualityNotes while no result is held.
        ''' </summary>
        Private Shared ReadOnly EmptyNotes As IReadOnlyList(Of String) =
            New ReadOnlyCollection(Of String)(New List(Of String)())
        Private definitionValue As WorkingDrawingPageDefinition
        Private renderSpecValue As SheetRenderSpec
        Private sessionValue As ProjectionDrawingSession
        Private resultValue As ProjectionSheetBuildResult
        ''' <summary>
        ''' A new page starts stale because it has no result yet.
        ''' </summary>
        Private staleValue As Boolean = True

        Friend Sub New(definition As WorkingDrawingPageDefinition, renderSpec As SheetRenderSpec)
            definitionValue = definition
            renderSpecValue = renderSpec
        End Sub

        Public ReadOnly Property Definition As WorkingDrawingPageDefinition
            Get
                Return definitionValue
            End Get
        End Property

        Public ReadOnly Property RenderSpec As SheetRenderSpec
            Get
                Return renderSpecValue
            End Get
        End Property

        Public ReadOnly Property Document As SheetDocument
            Get
                Return resultValue?.Document
            End Get
        End Property

        Public ReadOnly Property QualityNotes As IReadOnlyList(Of String)
            Get
                Return If(resultValue IsNot Nothing, resultValue.QualityNotes, EmptyNotes)
            End Get
        End Property

        Public ReadOnly Property IsBuilt As Boolean
            Get
                Return resultValue IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property IsStale As Boolean
            Get
                ' Also stale when no result is held even if the flag is cleared; for example,
                ' after SwapBuilt(session, Nothing) staleValue is False but IsStale stays True.
                Return staleValue OrElse resultValue Is Nothing
            End Get
        End Property

        Public ReadOnly Property CanPublish As Boolean
            Get
                ' Needs a fresh result, a session, and the result's own check against the current
                ' session and render spec; CanExport below uses the same guards with IsIntact
                ' instead.
                Return Not IsStale AndAlso resultValue IsNot Nothing AndAlso sessionValue IsNot Nothing AndAlso resultValue.CanPublish(sessionValue, renderSpecValue)
            End Get
        End Property

        Public ReadOnly Property CanExport As Boolean
            Get
                Return Not IsStale AndAlso resultValue IsNot Nothing AndAlso sessionValue IsNot Nothing AndAlso resultValue.IsIntact(sessionValue, renderSpecValue)
            End Get
        End Property

        Friend ReadOnly Property SessionForValidation As ProjectionDrawingSession
            Get
                Return sessionValue
            End Get
        End Property

        Friend ReadOnly Property ResultForValidation As ProjectionSheetBuildResult
            Get
                Return resultValue
            End Get
        End Property

        ''' <summary>
        ''' Keeps the current session and result, so Document still returns the last built document;
        ''' only the session is told its source changed.
        ''' </summary>
        Friend Sub MarkStale()
            staleValue = True
            sessionValue?.MarkSourceChanged()
        End Sub

        ''' <summary>
        ''' Replaces definition and spec without rebuilding; the page stays stale until a Swap
        ''' method installs a new result.
        ''' </summary>
        Friend Sub ChangeDefinition(definition As WorkingDrawingPageDefinition, renderSpec As SheetRenderSpec)
            definitionValue = definition
            renderSpecValue = renderSpec
            MarkStale()
        End Sub

        ''' <summary>
        ''' Полностью заменяет состояние страницы в рабочей книге, сохраняя текущее определение и параметры оформления.
        ''' </summary>
        Friend Function SwapBuilt(session As ProjectionDrawingSession, result As ProjectionSheetBuildResult) As ProjectionSheetBuildResult
            ' Keeps the current definition and render spec; the returned previous result is not
            ' disposed here, so releasing it is left to the caller.
            Dim oldResult = resultValue
            sessionValue = session
            resultValue = result
            staleValue = False
            Return oldResult
        End Function

        ''' <summary>
        ''' Применяет пересобранную аннотацию вместе с её определением страницы.
        ''' </summary>
        Friend Function SwapAnnotationBuilt(definition As WorkingDrawingPageDefinition, session As ProjectionDrawingSession,
                                            result As ProjectionSheetBuildResult) As ProjectionSheetBuildResult
            ' Replaces the definition but keeps the current render spec; the previous result is
            ' returned undisposed.
            Dim oldResult = resultValue
            definitionValue = definition
            sessionValue = session
            resultValue = result
            staleValue = False
            Return oldResult
        End Function

        ''' <summary>
        ''' Применяет пересобранное определение вместе с обновлённым состоянием листа.
        ''' </summary>
        Friend Function SwapBuiltDefinition(definition As WorkingDrawingPageDefinition, renderSpec As SheetRenderSpec,
                                            session As ProjectionDrawingSession,
                                            result As ProjectionSheetBuildResult) As ProjectionSheetBuildResult
            ' Replaces definition, render spec, session and result together and clears the stale
            ' flag; the previous result is returned undisposed.
            Dim oldResult = resultValue
            definitionValue = definition
            renderSpecValue = renderSpec
            sessionValue = session
            resultValue = result
            staleValue = False
            Return oldResult
        End Function

        ''' <summary>
        ''' Переводит страницу в устаревшее состояние и отдаёт владение результатом вызывающему коду.
        ''' </summary>
        Friend Function ReleaseResult() As ProjectionSheetBuildResult
            ' Clears the session as well, so afterwards IsBuilt, CanPublish and CanExport are
            ' False and Document is Nothing.
            Dim oldResult = resultValue
            sessionValue = Nothing
            resultValue = Nothing
            staleValue = True
            Return oldResult
        End Function
    End Class

    ''' <summary>
    ''' Страница снимка рабочей книги, подготовленная к публикации.
    ''' </summary>
    Public NotInheritable Class WorkingDrawingBookPublishPage
        ''' <summary>
        ''' Captures one page for publishing; the fingerprint taken here is the reference that the
        ''' snapshot's exportability check compares against.
        ''' </summary>
        Friend Sub New(definition As WorkingDrawingPageDefinition, renderSpec As SheetRenderSpec, document As SheetDocument,
                       qualityNotes As IEnumerable(Of String))
            Me.Definition = definition
            Me.RenderSpec = renderSpec
            Me.Document = document
            ' Notes are copied into a new list, so later changes to the source sequence do not
            ' reach the page.
            Me.QualityNotes = New ReadOnlyCollection(Of String)(qualityNotes.ToList())
            ' Fingerprint of the document as it is at construction; any later change to its
            ' primitives makes the fresh fingerprint differ and the page no longer exportable.
            ExpectedFingerprint = ProjectionSheetRenderer.PrimitiveFingerprint(document)
        End Sub

        Public ReadOnly Property Definition As WorkingDrawingPageDefinition
        Public ReadOnly Property RenderSpec As SheetRenderSpec
        Public ReadOnly Property Document As SheetDocument
        Public ReadOnly Property QualityNotes As IReadOnlyList(Of String)
        Friend ReadOnly Property ExpectedFingerprint As String
    End Class

    ''' <summary>
    ''' Снимок уже построенных страниц рабочей книги для публикации.
    ''' </summary>
    Public NotInheritable Class WorkingDrawingBookPublishSnapshot
        Implements IDisposable

        ''' <summary>
        ''' Book session the snapshot was taken from; CanPublish and CanExport delegate to it.
        ''' </summary>
        Private ReadOnly ownerValue As WorkingDrawingBookSession
        Private ReadOnly pagesValue As ReadOnlyCollection(Of WorkingDrawingBookPublishPage)
        Private disposedValue As Boolean

        Friend Sub New(owner As WorkingDrawingBookSession, bookVersion As Long, pages As IEnumerable(Of WorkingDrawingBookPublishPage))
            ownerValue = owner
            Me.BookVersion = bookVersion
            ' Pages are copied into a read-only list at construction.
            pagesValue = New ReadOnlyCollection(Of WorkingDrawingBookPublishPage)(pages.ToList())
        End Sub

        Public ReadOnly Property BookVersion As Long

        Public ReadOnly Property Pages As IReadOnlyList(Of WorkingDrawingBookPublishPage)
            Get
                Return pagesValue
            End Get
        End Property

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return disposedValue
            End Get
        End Property

        ''' <summary>
        ''' Показывает, что каждый лист набора пригоден к подтверждённой публикации.
        ''' </summary>
        Public ReadOnly Property CanPublish As Boolean
            Get
                ' A snapshot without an owner always reports False.
                Return ownerValue IsNot Nothing AndAlso ownerValue.CanPublishSnapshot(Me)
            End Get
        End Property

        Public ReadOnly Property CanExport As Boolean
            Get
                Return ownerValue IsNot Nothing AndAlso ownerValue.CanExportSnapshot(Me)
            End Get
        End Property

        Friend ReadOnly Property Owner As WorkingDrawingBookSession
            Get
                Return ownerValue
            End Get
        End Property

        ''' <summary>
        ''' Adds each document's IsValid check on top of exportability; the short-circuit skips it
        ''' once a page has already failed.
        ''' </summary>
        Friend Function DocumentsAreIntact() As Boolean
            Return DocumentsAreExportable() AndAlso
                pagesValue.All(Function(page) page.Document.IsValid)
        End Function

        Friend Function DocumentsAreExportable() As Boolean
            ' A disposed snapshot has disposed its documents, so it is never exportable.
            If disposedValue Then Return False
            Try
                ' A page fails if its document is Nothing, structurally invalid, or has a
                ' fingerprint different from the one recorded; an empty page list passes, since
                ' All is True for no items.
                Return pagesValue.All(Function(page) page.Document IsNot Nothing AndAlso ProjectionSheetRenderer.DocumentIsStructurallyValid(page.Document) AndAlso
                    String.Equals(page.ExpectedFingerprint, ProjectionSheetRenderer.PrimitiveFingerprint(page.Document), StringComparison.Ordinal))
            Catch
                ' Any exception raised while validating or fingerprinting counts as not exportable
                ' instead of propagating.
                Return False
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If disposedValue Then Return
            ' The flag is set before disposing, so a second call does nothing even if disposing a
            ' document throws.
            disposedValue = True
            For Each page In pagesValue
                ' The snapshot owns each page's document and disposes it here.
                page.Document.Dispose()
            Next
        End Sub
    End Class

End Namespace
