' Keeps one editable drawing book: an ordered list of page states built from a book definition,
' each of which can be rendered from a projection source into a sheet result. Work follows a
' capture, build, commit pattern. A method first reads page state, the book version and the source
' event revision under stateGate. It then does slow capture or rendering outside that lock, under
' lifecycleGate. Finally it re-takes the locks and commits only if nothing it captured has
' changed; otherwise it throws and disposes what it built. Source events mark every page stale and
' bump both counters, so work captured before an event cannot commit. Publishing and export copy
' page documents into a snapshot, which is checked again against the live book before a file is
' moved into place.
Imports System.Collections.ObjectModel
Imports System.IO

Namespace DrawingCore

    ''' <summary>
    ''' Single mutable owner of a working drawing book.
    ''' </summary>
    Public NotInheritable Class WorkingDrawingBookSession
        Implements IDisposable

        ''' <summary>
        ''' The projection source is owned by this session. Its events are subscribed in the
        ''' constructor, and it is unsubscribed and disposed in Dispose. Every call into it made
        ''' here is taken under lifecycleGate.
        ''' </summary>
        Private ReadOnly source As IProjectionDrawingSource
        ''' <summary>
        ''' Renders sheets and computes sizing for every page. All calls into it in this class are
        ''' made under lifecycleGate, and it is disposed together with the session.
        ''' </summary>
        Private ReadOnly renderer As New ProjectionSheetRenderer()
        ''' <summary>
        ''' Guards the page list, book definition, counters and flags below. In this class it is
        ''' never held across a source or renderer call, so source events can be handled while a
        ''' capture or build runs.
        ''' </summary>
        Private ReadOnly stateGate As New Object()
        ''' <summary>
        ''' Serializes source calls, renderer calls, drawing and every
        ''' ProjectionSheetBuildResult.Dispose made here, so a result is not disposed while another
        ''' thread draws or builds from it. Wherever both gates are held at once, lifecycleGate is
        ''' taken first.
        ''' </summary>
        Private ReadOnly lifecycleGate As New Object()

        ''' <summary>
        ''' Replaced as a whole collection and never mutated in place, so a list read earlier does
        ''' not change under its reader.
        ''' </summary>
        Private pagesValue As ReadOnlyCollection(Of WorkingDrawingBookPageState)
        Private definitionValue As WorkingDrawingBookDefinition
        ''' <summary>
        ''' Bumped by every change to the book or its build state, including source events, refresh
        ''' starts and committed edits. Callers capture it and compare it later to detect any change
        ''' in between.
        ''' </summary>
        Private versionValue As Long
        ''' <summary>
        ''' Bumped only by source events, so comparing against it separates source changes from
        ''' edits made through this session.
        ''' </summary>
        Private eventRevision As Long
        ''' <summary>
        ''' True between the source's UpdateStarted and UpdateFinished events. Editing, refresh and
        ''' sizing refuse to run while it is set.
        ''' </summary>
        Private sourceUpdatingValue As Boolean
        Private disposedValue As Boolean

        ''' <summary>
        ''' Both arguments are required, and the session takes ownership of the source. Page states
        ''' are created before the handlers are attached, so an event raised right after
        ''' subscription finds pages to mark stale.
        ''' </summary>
        Public Sub New(ownedSource As IProjectionDrawingSource,
                       definition As WorkingDrawingBookDefinition)
            If ownedSource Is Nothing Then Throw New ArgumentNullException(NameOf(ownedSource))
            If definition Is Nothing Then Throw New ArgumentNullException(NameOf(definition))

            source = ownedSource
            definitionValue = definition
            pagesValue = CreateStates(definition)

            AddHandler source.Changed, AddressOf OnSourceChanged
            AddHandler source.UpdateStarted, AddressOf OnUpdateStarted
            AddHandler source.UpdateFinished, AddressOf OnUpdateFinished
        End Sub

        ''' <summary>
        ''' Returns the current collection without locking. Because the field is only ever replaced,
        ''' a caller keeps a consistent list, though it may later be superseded.
        ''' </summary>
        Public ReadOnly Property Pages As IReadOnlyList(Of WorkingDrawingBookPageState)
            Get
                Return pagesValue
            End Get
        End Property

        Public ReadOnly Property Version As Long
            Get
                ' Read under stateGate so the 64-bit value is read consistently with writers that
                ' change it under the same lock.
                SyncLock stateGate
                    Return versionValue
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property IsSourceUpdating As Boolean
            Get
                SyncLock stateGate
                    Return sourceUpdatingValue
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' True only when the session is live, no source update is running, there is at least one
        ''' page and every page can publish. An empty book never publishes.
        ''' </summary>
        Public ReadOnly Property CanPublish As Boolean
            Get
                SyncLock stateGate
                    Return Not disposedValue AndAlso
                           Not sourceUpdatingValue AndAlso
                           pagesValue.Count > 0 AndAlso
                           pagesValue.All(Function(page) page.CanPublish)
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Same rule as CanPublish, but it uses each page's export readiness instead.
        ''' </summary>
        Public ReadOnly Property CanExport As Boolean
            Get
                SyncLock stateGate
                    Return Not disposedValue AndAlso
                           Not sourceUpdatingValue AndAlso
                           pagesValue.Count > 0 AndAlso
                           pagesValue.All(Function(page) page.CanExport)
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Rebuilds a book definition from the pages' current definitions rather than returning
        ''' definitionValue. This way per-page edits committed since the last ApplyDefinition are
        ''' included.
        ''' </summary>
        Public Function CaptureDefinition() As WorkingDrawingBookDefinition
            SyncLock stateGate
                ThrowIfDisposed()
                Return New WorkingDrawingBookDefinition(pagesValue.Select(Function(page) page.Definition))
            End SyncLock
        End Function

        ''' <summary>
        ''' Replaces the page list with the candidate's pages. Page states whose id matches
        ''' (ordinal) are kept so their built results survive, and every render spec is recomputed
        ''' because sheet numbers depend on position. Example: pages A, B, C replaced by B, D. B
        ''' keeps its state with spec 1 of 2, D gets a new state with spec 2 of 2, and A and C
        ''' release their results, which are then disposed.
        ''' </summary>
        Public Sub ApplyDefinition(candidate As WorkingDrawingBookDefinition)
            If candidate Is Nothing Then Throw New ArgumentNullException(NameOf(candidate))

            Dim removedResults As New List(Of ProjectionSheetBuildResult)()

            SyncLock stateGate
                ThrowIfDisposed()

                ' A semantically equal candidate leaves the book and its version untouched.
                If definitionValue.SemanticallyEquals(candidate) Then Return

                ' Keyed by page id with ordinal comparison. Duplicate ids among the current pages
                ' would make ToDictionary throw.
                Dim existing =
                    pagesValue.ToDictionary(Function(page) page.Definition.Id, StringComparer.Ordinal)
                Dim updated As New List(Of WorkingDrawingBookPageState)()

                For index = 0 To candidate.Pages.Count - 1
                    Dim pageDefinition = candidate.Pages(index)
                    Dim renderSpec = CreateRenderSpec(pageDefinition, index, candidate.Pages.Count)
                    Dim state As WorkingDrawingBookPageState = Nothing

                    ' Removing the matched entry leaves only dropped pages in the dictionary. A
                    ' second candidate page with the same id therefore gets a fresh state.
                    If existing.TryGetValue(pageDefinition.Id, state) Then
                        existing.Remove(pageDefinition.Id)
                        state.ChangeDefinition(pageDefinition, renderSpec)
                    Else
                        state = New WorkingDrawingBookPageState(pageDefinition, renderSpec)
                    End If

                    updated.Add(state)
                Next

                ' Results are taken out of dropped pages inside stateGate, but disposed only after
                ' that lock is released, under lifecycleGate.
                For Each removed In existing.Values
                    Dim result = removed.ReleaseResult()
                    If result IsNot Nothing Then removedResults.Add(result)
                Next

                definitionValue = candidate
                pagesValue = New ReadOnlyCollection(Of WorkingDrawingBookPageState)(updated)
                ' A single increment for the whole change invalidates any editor state, candidate
                ' or snapshot captured before it.
                versionValue += 1
            End SyncLock

            For Each result In removedResults
                SyncLock lifecycleGate
                    result.Dispose()
                End SyncLock
            Next
        End Sub

        ''' <summary>
        ''' Public shortcut that builds and commits an annotation candidate for one page. The Using
        ''' disposes the candidate whether or not the commit succeeds.
        ''' </summary>
        Public Sub ApplyPageAnnotations(pageId As String,
                                annotations As ProjectionAnnotationDocument)
            If annotations Is Nothing Then Throw New ArgumentNullException(NameOf(annotations))
            SyncLock stateGate
                ThrowIfDisposed()
                ' FindPage throws for a blank or unknown id. Semantically equal annotations return
                ' early, without building anything.
                If FindPage(pageId).Definition.Annotations.SemanticallyEquals(annotations) Then Return
            End SyncLock

            Using candidate = BuildAnnotationCandidate(pageId, annotations)
                CommitAnnotationCandidate(candidate)
            End Using
        End Sub

        ''' <summary>
        ''' Captures what an annotation editor needs: the page, its definition, its built session
        ''' and result, the element choices from the source, and both counters. The source is
        ''' queried outside stateGate, so every captured value is checked again afterwards, and the
        ''' call throws if any reference or counter moved in between.
        ''' </summary>
        Friend Overloads Function CaptureAnnotationEditorState(
            pageId As String) As WorkingDrawingAnnotationEditorState
            Dim pageState As WorkingDrawingBookPageState
            Dim definition As WorkingDrawingPageDefinition
            Dim capturedVersion As Long
            Dim capturedRevision As Long
            Dim runtimeSession As ProjectionDrawingSession
            Dim runtimeResult As ProjectionSheetBuildResult

            SyncLock stateGate
                ThrowIfDisposed()
                If sourceUpdatingValue Then
                    Throw New InvalidOperationException(
                        "Аннотации нельзя изменить во время обновления исходной модели.")
                End If
                pageState = FindPage(pageId)
                definition = pageState.Definition
                capturedVersion = versionValue
                capturedRevision = eventRevision
                runtimeSession = pageState.SessionForValidation
                runtimeResult = pageState.ResultForValidation
            End SyncLock

            ' Queried under lifecycleGate only. This leaves stateGate free, so source events
            ' arriving during the query can update the counters that the second check compares.
            Dim choices As IReadOnlyList(Of ProjectionElementChoice)
            SyncLock lifecycleGate
                choices = source.GetElements(definition.Settings.Scope)
            End SyncLock
            ' A null list, or a list with any null entry, is rejected before the editor state is
            ' built.
            If choices Is Nothing _
               OrElse choices.Any(Function(item) item Is Nothing) Then
                Throw New InvalidOperationException(
                    "Источник вернул недопустимый список элементов.")
            End If

            SyncLock stateGate
                ThrowIfDisposed()
                If sourceUpdatingValue Then
                    Throw New InvalidOperationException(
                        "Аннотации нельзя изменить во время обновления исходной модели.")
                End If
                ' Reference comparisons catch a replaced definition, session or result even when
                ' the new one would compare semantically equal.
                If versionValue <> capturedVersion OrElse
                   eventRevision <> capturedRevision OrElse
                   Not pagesValue.Contains(pageState) OrElse
                   Not Object.ReferenceEquals(pageState.Definition, definition) OrElse
                   Not Object.ReferenceEquals(
                       pageState.SessionForValidation, runtimeSession) OrElse
                   Not Object.ReferenceEquals(
                       pageState.ResultForValidation, runtimeResult) Then
                    Throw New InvalidOperationException(
                        "Комплект или исходная модель изменились при открытии редактора аннотаций.")
                End If
                Return New WorkingDrawingAnnotationEditorState(
                            Me, pageState, definition, choices, capturedVersion,
                            capturedRevision, runtimeSession, runtimeResult)
            End SyncLock
        End Function

        ''' <summary>
        ''' Locking wrapper for callers that do not already hold stateGate.
        ''' </summary>
        Friend Sub ValidateAnnotationEditorState(
            editorState As WorkingDrawingAnnotationEditorState)
            SyncLock stateGate
                ValidateAnnotationEditorStateLocked(editorState)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Returns False instead of throwing for a null state, a state from another session, a
        ''' disposed session or a page no longer in the book. Unlike full validation it ignores both
        ''' counters and compares definitions semantically. It therefore stays True across refreshes
        ''' that leave the page's definition equal.
        ''' </summary>
        Friend Overloads Function IsAnnotationEditorDefinitionCurrent(
            editorState As WorkingDrawingAnnotationEditorState) As Boolean
            If editorState Is Nothing OrElse
               Not Object.ReferenceEquals(editorState.Owner, Me) Then Return False
            SyncLock stateGate
                If disposedValue OrElse Not pagesValue.Contains(editorState.PageState) Then _
                    Return False
                Return editorState.Definition.SemanticallyEquals(
                    editorState.PageState.Definition)
            End SyncLock
        End Function

        ''' <summary>
        ''' Validates the editor state before building and again afterwards, because the build runs
        ''' outside stateGate. If the second check fails, the new candidate is disposed before the
        ''' exception propagates.
        ''' </summary>
        Friend Overloads Function BuildAnnotationCandidate(
            editorState As WorkingDrawingAnnotationEditorState,
            annotations As ProjectionAnnotationDocument) _
            As WorkingDrawingAnnotationCandidate
            ValidateAnnotationEditorState(editorState)
            Dim candidate = BuildAnnotationCandidate(
                editorState.PageId, annotations)
            Try
                ValidateAnnotationEditorState(editorState)
                Return candidate
            Catch
                candidate.Dispose()
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Replaces only the page's view settings; every other field of the captured settings is
        ''' copied into the new settings object. The candidate definition is built outside the lock.
        ''' The editor state is then checked again inside the lock before the page definition is
        ''' swapped, keeping the page's render spec.
        ''' </summary>
        Friend Sub ApplyPageViews(
            editorState As WorkingDrawingAnnotationEditorState,
            views As IEnumerable(Of ProjectionViewSettings))
            ValidateAnnotationEditorState(editorState)
            Dim definition = editorState.Definition
            Dim settings = definition.Settings
            Dim candidateSettings = New ProjectionDrawingSettings(
                settings.Scope, settings.Kind, settings.SelectionMode,
                settings.References, settings.ScaleDenominator,
                settings.Origin, settings.ShowHiddenLines, settings.Style,
                settings.TitleFields, settings.PlanAnnotationOptions, views,
                settings.HiddenPlanCategoryKeys, settings.PlanCategoryStyles)
            Dim candidate = definition.WithSettings(candidateSettings)
            SyncLock stateGate
                ValidateAnnotationEditorStateLocked(editorState)
                ' Equal settings return after validation without bumping the version, so the
                ' editor state stays valid.
                If settings.SemanticallyEquals(candidateSettings) Then Return
                editorState.PageState.ChangeDefinition(
                    candidate, editorState.PageState.RenderSpec)
                ' Rebuilt from the pages so that the book definition mirrors the single-page edit.
                definitionValue = New WorkingDrawingBookDefinition(
                    pagesValue.Select(Function(item) item.Definition))
                versionValue += 1
            End SyncLock
        End Sub

        ''' <summary>
        ''' Finds the binding by ordinal id in the editor's captured definition, not in the page's
        ''' current one. Plan-geometry bindings go to the plan path; all others go to the
        ''' model-reference path.
        ''' </summary>
        Friend Sub RebindPageAnnotation(
            editorState As WorkingDrawingAnnotationEditorState,
            bindingId As String, replacement As SourceElementReference)
            If String.IsNullOrWhiteSpace(bindingId) Then _
                Throw New ArgumentException("Не указана привязка.", NameOf(bindingId))
            If editorState Is Nothing Then _
                Throw New ArgumentNullException(NameOf(editorState))
            If replacement Is Nothing Then _
                Throw New ArgumentNullException(NameOf(replacement))
            Dim binding = editorState.Definition.Annotations.Bindings.
                FirstOrDefault(Function(item) String.Equals(
                    item.BindingId, bindingId, StringComparison.Ordinal))
            If binding Is Nothing Then _
                Throw New KeyNotFoundException("Привязка аннотации не найдена.")

            If binding.Reference.Representation = SourceRepresentation.PlanGeometry Then
                RebindPagePlanAnnotation(editorState, binding, replacement)
                Return
            End If
            RebindPageSourceReference(editorState, binding.Reference, replacement)
        End Sub

        ''' <summary>
        ''' A plan replacement must be plan geometry with a matching scope and the same logical
        ''' kind. It must also exist in the pick map of the page's current, intact build. Only the
        ''' one binding is replaced; an equal reference changes nothing and leaves the version as it
        ''' is.
        ''' </summary>
        Private Sub RebindPagePlanAnnotation(
            editorState As WorkingDrawingAnnotationEditorState,
            binding As SourceElementBinding, replacement As SourceElementReference)
            ValidateAnnotationEditorState(editorState)
            If replacement.Representation <> SourceRepresentation.PlanGeometry OrElse
               Not binding.Reference.Scope.Matches(replacement.Scope) OrElse
               Not String.Equals(binding.Reference.LogicalKind,
                                 replacement.LogicalKind,
                                 StringComparison.Ordinal) Then
                Throw New InvalidOperationException(
                    "Замена должна быть выведенной геометрией плана той же роли " &
                    "и сооружения.")
            End If

            Dim result = editorState.RuntimeResult
            Dim session = editorState.RuntimeSession
            ' The build captured by the editor must still exist, must not be disposed and must be
            ' intact for the page's render spec before its pick map is consulted.
            If result Is Nothing OrElse session Is Nothing OrElse
               result.IsDisposed OrElse
               Not result.IsIntact(session, editorState.PageState.RenderSpec) OrElse
               result.PickMap Is Nothing Then
                Throw New InvalidOperationException(
                    "Текущий лист недоступен для замены плановой привязки.")
            End If
            If Not result.PickMap.SupportsPlanReference(replacement) Then
                Throw New InvalidOperationException(
                    "Выбранная точка геометрии плана отсутствует в текущем виде.")
            End If
            ' The candidate is computed outside stateGate and committed only after the editor
            ' state passes validation again inside it.
            If Not ProjectionAnnotationEditing.ReferencesEqual(
                binding.Reference, replacement) Then
                Dim candidate = ProjectionAnnotationEditing.ReplaceAnnotationBinding(
                    editorState.Definition, binding.BindingId, replacement)
                SyncLock stateGate
                    ValidateAnnotationEditorStateLocked(editorState)
                    editorState.PageState.ChangeDefinition(
                        candidate, editorState.PageState.RenderSpec)
                    definitionValue = New WorkingDrawingBookDefinition(
                        pagesValue.Select(Function(item) item.Definition))
                    versionValue += 1
                End SyncLock
            End If
        End Sub

        ''' <summary>
        ''' Replaces a model reference wherever the page uses it: in the settings references, the
        ''' annotation bindings, or the section elements of any view. The old reference must be used
        ''' somewhere. The replacement must be a model reference of the same scope and logical kind,
        ''' and it must appear among the element choices captured when the editor opened.
        ''' </summary>
        Friend Sub RebindPageSourceReference(
            editorState As WorkingDrawingAnnotationEditorState,
            oldReference As SourceElementReference,
            replacement As SourceElementReference)
            If editorState Is Nothing Then Throw New ArgumentNullException(NameOf(editorState))
            If oldReference Is Nothing Then Throw New ArgumentNullException(NameOf(oldReference))
            If replacement Is Nothing Then Throw New ArgumentNullException(NameOf(replacement))
            ValidateAnnotationEditorState(editorState)
            Dim definition = editorState.Definition
            Dim uses =
                definition.Settings.References.Any(
                    Function(item) ProjectionAnnotationEditing.ReferencesEqual(
                        item, oldReference)) OrElse
                definition.Annotations.Bindings.Any(
                    Function(item) ProjectionAnnotationEditing.ReferencesEqual(
                        item.Reference, oldReference)) OrElse
                definition.Settings.Views.Any(
                    Function(view) view.SectionElements.Any(
                        Function(item) ProjectionAnnotationEditing.ReferencesEqual(
                            item.Reference, oldReference)))
            If Not uses Then Throw New InvalidOperationException(
                "Исходная ссылка не используется листом.")
            If replacement.Representation <> SourceRepresentation.Model OrElse
               Not definition.Settings.Scope.Matches(replacement.Scope) OrElse
               Not String.Equals(oldReference.LogicalKind,
                                 replacement.LogicalKind,
                                 StringComparison.Ordinal) Then
                Throw New InvalidOperationException(
                    "Замена должна быть моделью той же роли и сооружения.")
            End If
            If Not editorState.Choices.Any(
                Function(choice) ProjectionAnnotationEditing.ReferencesEqual(
                    choice.Reference, replacement)) Then
                Throw New InvalidOperationException(
                    "Выбранная замена отсутствует в текущем составе модели.")
            End If
            ' An ArgumentException from the replacement helper is rethrown as
            ' InvalidOperationException with the original kept as the inner exception. Callers
            ' therefore see one failure type for rejected replacements.
            If Not ProjectionAnnotationEditing.ReferencesEqual(
                oldReference, replacement) Then
                Dim candidate As WorkingDrawingPageDefinition
                Try
                    candidate = ProjectionAnnotationEditing.ReplaceReference(
                        definition, oldReference, replacement)
                Catch ex As ArgumentException
                    Throw New InvalidOperationException(
                        "Замена создаёт конфликт настроек элементов разреза.", ex)
                End Try
                SyncLock stateGate
                    ValidateAnnotationEditorStateLocked(editorState)
                    editorState.PageState.ChangeDefinition(
                        candidate, editorState.PageState.RenderSpec)
                    definitionValue = New WorkingDrawingBookDefinition(
                        pagesValue.Select(Function(item) item.Definition))
                    versionValue += 1
                End SyncLock
            End If
        End Sub

        ''' <summary>
        ''' Builds a presentation copy of the page's current session with the given annotations and
        ''' renders it, without touching the page. The page must be built and not stale. The
        ''' captured definition, session, result, spec and counters travel with the candidate, so
        ''' the commit can prove nothing changed.
        ''' </summary>
        Friend Overloads Function BuildAnnotationCandidate(
            pageId As String,
            annotations As ProjectionAnnotationDocument) _
            As WorkingDrawingAnnotationCandidate
            If annotations Is Nothing Then Throw New ArgumentNullException(NameOf(annotations))

            Dim pageState As WorkingDrawingBookPageState
            Dim definition As WorkingDrawingPageDefinition
            Dim runtimeSession As ProjectionDrawingSession
            Dim runtimeResult As ProjectionSheetBuildResult
            Dim renderSpec As SheetRenderSpec
            Dim capturedVersion As Long
            Dim capturedRevision As Long

            SyncLock stateGate
                ThrowIfDisposed()
                If sourceUpdatingValue Then
                    Throw New InvalidOperationException(
                        "Аннотации нельзя изменить во время обновления исходной модели.")
                End If

                pageState = FindPage(pageId)
                If pageState.IsStale OrElse Not pageState.IsBuilt Then
                    Throw New InvalidOperationException(
                        "Лист устарел. Сначала обновите комплект.")
                End If

                definition = pageState.Definition
                runtimeSession = pageState.SessionForValidation
                runtimeResult = pageState.ResultForValidation
                renderSpec = pageState.RenderSpec
                If runtimeSession Is Nothing OrElse runtimeResult Is Nothing Then
                    Throw New InvalidOperationException("Лист ещё не построен.")
                End If

                capturedVersion = versionValue
                capturedRevision = eventRevision
            End SyncLock

            ' If rendering throws, any result already created is disposed under lifecycleGate
            ' before the exception is rethrown.
            Dim presentation As ProjectionDrawingSession = Nothing
            Dim result As ProjectionSheetBuildResult = Nothing
            Try
                SyncLock lifecycleGate
                    presentation = runtimeSession.CreatePresentationCopy(annotations)
                    result = renderer.Build(presentation, renderSpec)
                End SyncLock
                Return New WorkingDrawingAnnotationCandidate(
                    Me, pageState, definition, runtimeSession, runtimeResult,
                    renderSpec, capturedVersion, capturedRevision,
                    presentation, result)
            Catch
                If result IsNot Nothing Then
                    SyncLock lifecycleGate
                        result.Dispose()
                    End SyncLock
                End If
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Installs a candidate's session and result on its page. lifecycleGate is held across the
        ''' whole commit, so the replaced result is disposed without racing a draw. The candidate is
        ''' disposed here only if the transfer did not happen; on success its result belongs to the
        ''' page.
        ''' </summary>
        Friend Sub CommitAnnotationCandidate(candidate As WorkingDrawingAnnotationCandidate)
            If candidate Is Nothing Then Throw New ArgumentNullException(NameOf(candidate))

            Dim replacedResult As ProjectionSheetBuildResult = Nothing
            Dim transferred = False
            Try
                SyncLock lifecycleGate
                    Dim runtimeSession = candidate.Session
                    Dim runtimeResult = candidate.Result
                    If candidate.IsDisposed OrElse runtimeSession Is Nothing OrElse
                       runtimeResult Is Nothing OrElse
                       Not Object.ReferenceEquals(candidate.Owner, Me) OrElse
                       Not runtimeResult.IsIntact(runtimeSession, candidate.RenderSpec) Then
                        Throw New InvalidOperationException(
                            "Кандидат аннотаций недействителен или принадлежит другому комплекту.")
                    End If

                    SyncLock stateGate
                        ThrowIfDisposed()
                        ' Every value captured at build time must still match. There must be no
                        ' source update, the same counters, the page still in the book and not
                        ' stale, and the same definition, session and result by reference. Both
                        ' the old and new results must also be intact for the spec.
                        If sourceUpdatingValue OrElse
                           eventRevision <> candidate.EventRevision OrElse
                           versionValue <> candidate.BookVersion OrElse
                           Not pagesValue.Contains(candidate.PageState) OrElse
                           candidate.PageState.IsStale OrElse
                           Not Object.ReferenceEquals(
                               candidate.PageState.Definition, candidate.OldDefinition) OrElse
                           Not Object.ReferenceEquals(
                               candidate.PageState.SessionForValidation,
                               candidate.OldSession) OrElse
                           Not Object.ReferenceEquals(
                               candidate.PageState.ResultForValidation,
                               candidate.OldResult) OrElse
                           Not candidate.OldResult.IsIntact(
                               candidate.OldSession, candidate.RenderSpec) OrElse
                           Not runtimeResult.IsIntact(
                               runtimeSession, candidate.RenderSpec) Then
                            Throw New InvalidOperationException(
                                "Комплект или исходная модель изменились после построения кандидата аннотаций.")
                        End If

                        ' The new definition takes its annotations from the candidate's session
                        ' and keeps the rest of the old definition.
                        Dim definition =
                            candidate.OldDefinition.WithAnnotations(runtimeSession.Annotations)
                        ' The result is handed from the candidate to the page state inside
                        ' stateGate, between the checks and the swap.
                        candidate.DetachResult()
                        replacedResult = candidate.PageState.SwapAnnotationBuilt(
                            definition, runtimeSession, runtimeResult)
                        definitionValue = New WorkingDrawingBookDefinition(
                            pagesValue.Select(Function(item) item.Definition))
                        versionValue += 1
                        transferred = True
                    End SyncLock

                    ' The previous result is disposed after stateGate is released, while
                    ' lifecycleGate is still held.
                    replacedResult?.Dispose()
                End SyncLock
            Finally
                If Not transferred Then candidate.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Lets collaborating types dispose a build result under the same gate as every other
        ''' result disposal in this class.
        ''' </summary>
        Friend Sub DisposeAnnotationResult(result As ProjectionSheetBuildResult)
            If result IsNot Nothing Then
                SyncLock lifecycleGate
                    result.Dispose()
                End SyncLock
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds every page from fresh source captures. Pages are marked stale and the version
        ''' bumped first, then work items are captured. Each page is captured and rendered outside
        ''' stateGate, with the counters checked around each step. All new results are swapped in
        ''' together only if nothing changed; a source event during the loop aborts the whole
        ''' refresh and disposes what was built.
        ''' </summary>
        Public Sub RefreshAll()
            Dim expectedRevision As Long
            Dim expectedVersion As Long
            Dim items As RefreshPageWorkItem()

            SyncLock stateGate
                ThrowIfDisposed()
                If sourceUpdatingValue Then
                    Throw New InvalidOperationException(
                        "Обновление комплекта недоступно во время изменения исходной модели.")
                End If

                ' Bumping the version first makes editor states and candidates captured before the
                ' refresh fail validation. Example: version 7 becomes 8 and expectedVersion is 8.
                ' A source event during the loop makes it 9, so the next check throws.
                versionValue += 1
                For Each page In pagesValue
                    page.MarkStale()
                Next

                expectedRevision = eventRevision
                expectedVersion = versionValue
                items = pagesValue.Select(
                    Function(page)
                        Dim definition = page.Definition
                        Dim renderSpec = page.RenderSpec
                        Dim frame As SourceFrame = Nothing

                        ' The previous capture frame is reused only when the existing session was
                        ' built for the same kind and a matching scope. Otherwise Nothing is
                        ' passed, and the source captures without a previous frame.
                        Dim session = page.SessionForValidation
                        If session IsNot Nothing AndAlso
                           session.Kind = definition.Settings.Kind AndAlso
                           session.SourceCapture.Scope.Matches(definition.Settings.Scope) Then
                            frame = session.SourceCapture.Frame
                        End If

                        Return New RefreshPageWorkItem(
                            page, definition, renderSpec, frame)
                    End Function).ToArray()
            End SyncLock

            Dim sessions As New List(Of ProjectionDrawingSession)()
            Dim builtResults As New List(Of ProjectionSheetBuildResult)()

            Try
                For index = 0 To items.Length - 1
                    EnsureRefreshState(expectedRevision, expectedVersion)
                    Dim item = items(index)
                    Dim definition = item.Definition
                    Dim capture As SourceCapture

                    SyncLock lifecycleGate
                        capture = source.Capture(
                            definition.Settings.Scope,
                            item.PreviousFrame,
                            definition.Settings.Kind,
                            definition.Settings.References)
                    End SyncLock

                    EnsureRefreshState(expectedRevision, expectedVersion)
                    ' After construction the session is also given the definition's full settings
                    ' and its annotations, beyond the constructor arguments.
                    Dim session = New ProjectionDrawingSession(
                        capture,
                        definition.Settings.Kind,
                        definition.Settings.SelectionMode,
                        definition.Settings.References,
                        definition.Settings.Style,
                        definition.Annotations)
                    session.ApplySettings(definition.Settings)
                    session.SetAnnotations(definition.Annotations)

                    Dim built As ProjectionSheetBuildResult
                    SyncLock lifecycleGate
                        built = renderer.Build(session, item.RenderSpec)
                    End SyncLock

                    ' Sessions and results are kept in item order, so index i of each list belongs
                    ' to items(i) at commit.
                    sessions.Add(session)
                    builtResults.Add(built)
                    EnsureRefreshState(expectedRevision, expectedVersion)
                Next

                Dim replaced As New List(Of ProjectionSheetBuildResult)()
                SyncLock lifecycleGate
                    SyncLock stateGate
                        ' The final check and the swap happen under both gates, so no source event
                        ' or other edit can fall between validation and installation.
                        EnsureRefreshStateLocked(expectedRevision, expectedVersion)
                        For index = 0 To items.Length - 1
                            replaced.Add(items(index).State.SwapBuilt(
                                sessions(index), builtResults(index)))
                        Next
                        ' Clearing the list marks the new results as owned by the pages. The Catch
                        ' below then disposes only results that were never installed.
                        builtResults.Clear()
                    End SyncLock

                    For Each oldResult In replaced
                        oldResult?.Dispose()
                    Next
                End SyncLock

            Catch
                ' On failure, results that were built but never installed are disposed. The pages
                ' stay stale from the start of the refresh.
                SyncLock lifecycleGate
                    For Each built In builtResults
                        built.Dispose()
                    Next
                End SyncLock
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Draws the page's current result while holding lifecycleGate for the whole call, so a
        ''' concurrent swap cannot dispose the result mid-draw. Stale or unbuilt pages throw instead
        ''' of drawing old geometry.
        ''' </summary>
        Public Sub DrawPage(pageId As String,
                            graphics As Graphics,
                            target As RectangleF,
                            drawPaper As Boolean,
                            Optional zoomMultiplier As Single = 1.0F,
                            Optional panX As Single = 0.0F,
                            Optional panY As Single = 0.0F)
            SyncLock lifecycleGate
                Dim result As ProjectionSheetBuildResult
                SyncLock stateGate
                    ThrowIfDisposed()
                    Dim page = FindPage(pageId)
                    If page.IsStale OrElse Not page.IsBuilt Then
                        Throw New InvalidOperationException(
                            "Лист ещё не построен или устарел.")
                    End If
                    result = page.ResultForValidation
                End SyncLock

                renderer.Draw(graphics, result, target, drawPaper,
                              zoomMultiplier, panX, panY)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Copies each page's document, definition, spec and quality notes into a snapshot tied to
        ''' this session and the current version. Both gates are held throughout, so the book cannot
        ''' change while copying. CanPublish and the final CanPublishSnapshot re-enter stateGate,
        ''' which SyncLock allows on the same thread. On failure the copied documents are disposed.
        ''' </summary>
        Public Function CapturePublishSnapshot() _
            As WorkingDrawingBookPublishSnapshot
            SyncLock lifecycleGate
                SyncLock stateGate
                    ThrowIfDisposed()
                    If Not CanPublish Then
                        Throw New InvalidOperationException(
                            "Комплект содержит устаревшие или ошибочные листы.")
                    End If

                    Dim capturedVersion = versionValue
                    Dim copied As New List(Of WorkingDrawingBookPublishPage)()
                    Try
                        For Each page In pagesValue
                            If versionValue <> capturedVersion OrElse
                               Not page.CanPublish Then
                                Throw New InvalidOperationException(
                                    "Комплект изменился во время подготовки публикации.")
                            End If

                            copied.Add(New WorkingDrawingBookPublishPage(
                                page.Definition, page.RenderSpec,
                                CubeSheetRenderer.CloneDocument(page.Document),
                                page.QualityNotes))
                        Next

                        Dim snapshot As New WorkingDrawingBookPublishSnapshot(
                            Me, capturedVersion, copied)
                        If Not CanPublishSnapshot(snapshot) Then
                            snapshot.Dispose()
                            Throw New InvalidOperationException(
                                "Комплект изменился во время подготовки публикации.")
                        End If
                        Return snapshot
                    Catch
                        For Each copiedPage In copied
                            copiedPage.Document.Dispose()
                        Next
                        Throw
                    End Try
                End SyncLock
            End SyncLock
        End Function

        ''' <summary>
        ''' Export counterpart of CapturePublishSnapshot, gated by CanExport and CanExportSnapshot
        ''' instead of the publish checks.
        ''' </summary>
        Public Function CaptureExportSnapshot() _
            As WorkingDrawingBookPublishSnapshot
            SyncLock lifecycleGate
                SyncLock stateGate
                    ThrowIfDisposed()
                    If Not CanExport Then
                        Throw New InvalidOperationException(
                            "Комплект содержит устаревшие или повреждённые листы.")
                    End If

                    Dim capturedVersion = versionValue
                    Dim copied As New List(Of WorkingDrawingBookPublishPage)()
                    Try
                        For Each page In pagesValue
                            If versionValue <> capturedVersion OrElse
                               Not page.CanExport Then
                                Throw New InvalidOperationException(
                                    "Комплект изменился во время подготовки экспорта.")
                            End If

                            copied.Add(New WorkingDrawingBookPublishPage(
                                page.Definition, page.RenderSpec,
                                CubeSheetRenderer.CloneDocument(page.Document),
                                page.QualityNotes))
                        Next

                        Dim snapshot As New WorkingDrawingBookPublishSnapshot(
                            Me, capturedVersion, copied)
                        If Not CanExportSnapshot(snapshot) Then
                            snapshot.Dispose()
                            Throw New InvalidOperationException(
                                "Комплект изменился во время подготовки экспорта.")
                        End If
                        Return snapshot
                    Catch
                        For Each copiedPage In copied
                            copiedPage.Document.Dispose()
                        Next
                        Throw
                    End Try
                End SyncLock
            End SyncLock
        End Function

        ''' <summary>
        ''' Computes a definition whose settings fit the page's views to its current sheet, without
        ''' changing the book. The page must be built and not stale, and its session must match the
        ''' definition's kind and scope. Fitting runs on a presentation copy outside stateGate. The
        ''' result is discarded with an exception if the version, staleness or session changed
        ''' meanwhile.
        ''' </summary>
        Friend Function CreateFittedPageDefinition(pageId As String) _
            As WorkingDrawingPageDefinition
            Dim pageState As WorkingDrawingBookPageState
            Dim definition As WorkingDrawingPageDefinition
            Dim runtimeSession As ProjectionDrawingSession
            Dim renderSpec As SheetRenderSpec
            Dim capturedVersion As Long
            SyncLock stateGate
                ThrowIfDisposed()
                pageState = FindPage(pageId)
                If pageState.IsStale Then
                    Throw New InvalidOperationException(
                        "Лист устарел. Сначала обновите весь комплект, затем повторите вписывание видов.")
                End If

                runtimeSession = pageState.SessionForValidation
                If Not pageState.IsBuilt OrElse runtimeSession Is Nothing Then
                    Throw New InvalidOperationException(
                        "Сначала обновите комплект, чтобы получить геометрию листа.")
                End If

                definition = pageState.Definition
                renderSpec = pageState.RenderSpec
                If runtimeSession.Kind <> definition.Settings.Kind OrElse
                   Not runtimeSession.SourceCapture.Scope.Matches(definition.Settings.Scope) Then
                    Throw New InvalidOperationException(
                        "Параметры листа не соответствуют построенной геометрии. Сначала обновите весь комплект.")
                End If

                capturedVersion = versionValue
            End SyncLock

            Dim presentation As ProjectionDrawingSession
            Dim settings As ProjectionDrawingSettings
            SyncLock lifecycleGate
                presentation = runtimeSession.CreatePresentationCopy(
                    definition.Annotations)
                settings = renderer.CreateFittedSettings(
                    presentation, renderSpec)
            End SyncLock

            SyncLock stateGate
                If disposedValue OrElse
                   versionValue <> capturedVersion OrElse
                   pageState.IsStale OrElse
                   Not Object.ReferenceEquals(
                       pageState.SessionForValidation, runtimeSession) Then
                    Throw New InvalidOperationException(
                        "Комплект изменился во время вписывания видов. Обновите комплект и повторите операцию.")
                End If
            End SyncLock

            ' Only the settings change; id, name, page format, title data and annotations are
            ' kept.
            Return definition.WithSettings(settings)
        End Function

        ''' <summary>
        ''' Like CreateFittedPageDefinition, but the renderer chooses both the settings and the page
        ''' format. It returns a new definition built from both, keeping id, name, title data and
        ''' annotations, and leaves the book unchanged.
        ''' </summary>
        Friend Function CreateAutoSizedPageDefinition(pageId As String) _
            As WorkingDrawingPageDefinition
            Dim pageState As WorkingDrawingBookPageState
            Dim definition As WorkingDrawingPageDefinition
            Dim runtimeSession As ProjectionDrawingSession
            Dim renderSpec As SheetRenderSpec
            Dim capturedVersion As Long
            SyncLock stateGate
                ThrowIfDisposed()
                pageState = FindPage(pageId)
                If pageState.IsStale Then
                    Throw New InvalidOperationException(
                        "Лист устарел. Сначала обновите весь комплект, затем " &
                        "повторите подбор размера листа.")
                End If

                runtimeSession = pageState.SessionForValidation
                If Not pageState.IsBuilt OrElse runtimeSession Is Nothing Then
                    Throw New InvalidOperationException(
                        "Сначала обновите комплект, чтобы получить геометрию листа.")
                End If

                definition = pageState.Definition
                renderSpec = pageState.RenderSpec
                If runtimeSession.Kind <> definition.Settings.Kind OrElse
                   Not runtimeSession.SourceCapture.Scope.Matches(
                       definition.Settings.Scope) Then
                    Throw New InvalidOperationException(
                        "Параметры листа не соответствуют построенной геометрии. " &
                        "Сначала обновите весь комплект.")
                End If

                capturedVersion = versionValue
            End SyncLock

            Dim presentation As ProjectionDrawingSession
            Dim result As ProjectionSheetAutoSizeResult
            SyncLock lifecycleGate
                presentation = runtimeSession.CreatePresentationCopy(
                    definition.Annotations)
                result = renderer.CreateAutoSizedSettings(
                    presentation, renderSpec)
            End SyncLock

            SyncLock stateGate
                If disposedValue OrElse
                   versionValue <> capturedVersion OrElse
                   pageState.IsStale OrElse
                   Not Object.ReferenceEquals(
                       pageState.SessionForValidation, runtimeSession) Then
                    Throw New InvalidOperationException(
                        "Комплект изменился во время подбора размера листа. " &
                        "Обновите комплект и повторите операцию.")
                End If
            End SyncLock

            Return New WorkingDrawingPageDefinition(
                definition.Id, definition.Name, result.Settings,
                result.PageFormat, definition.TitleProfile,
                definition.TitleMetadata, definition.Annotations)
        End Function

        ''' <summary>
        ''' Sizes a draft definition for one page, rebuilds the page with it and commits the result.
        ''' The draft must carry the page's id and match the built session's kind and scope. The
        ''' requested spec uses the draft's own format at the page's current position, and the old
        ''' page format is also passed to the sizing call. Sizing may pick a new format, so the
        ''' final spec is recomputed from the fitted definition before the build.
        ''' </summary>
        Friend Function AutoSizePage(pageId As String,
                                     candidateDefinition As WorkingDrawingPageDefinition) _
            As WorkingDrawingPageDefinition
            If candidateDefinition Is Nothing Then
                Throw New ArgumentNullException(NameOf(candidateDefinition))
            End If

            Dim pageState As WorkingDrawingBookPageState
            Dim oldDefinition As WorkingDrawingPageDefinition
            Dim oldSpec, newSpec As SheetRenderSpec
            Dim requestedSpec As SheetRenderSpec
            Dim oldSession As ProjectionDrawingSession
            Dim oldResult As ProjectionSheetBuildResult
            Dim index, count As Integer
            Dim capturedVersion, capturedRevision As Long

            SyncLock stateGate
                ThrowIfDisposed()
                If sourceUpdatingValue Then
                    Throw New InvalidOperationException(
                        "Подбор размера листа недоступен во время обновления исходной модели.")
                End If

                pageState = FindPage(pageId)
                If pageState.IsStale OrElse Not pageState.IsBuilt Then
                    Throw New InvalidOperationException(
                        "Лист устарел. Сначала обновите комплект.")
                End If

                oldDefinition = pageState.Definition
                If Not String.Equals(candidateDefinition.Id,
                                     oldDefinition.Id,
                                     StringComparison.Ordinal) Then
                    Throw New InvalidOperationException(
                        "Черновик относится к другому листу.")
                End If

                oldSpec = pageState.RenderSpec
                oldSession = pageState.SessionForValidation
                oldResult = pageState.ResultForValidation
                If oldSession Is Nothing OrElse oldResult Is Nothing OrElse
                   oldSession.Kind <> candidateDefinition.Settings.Kind OrElse
                   Not oldSession.SourceCapture.Scope.Matches(
                       candidateDefinition.Settings.Scope) Then
                    Throw New InvalidOperationException(
                        "Параметры листа не соответствуют построенной геометрии. " &
                        "Сначала обновите весь комплект.")
                End If

                ' Index and count are fixed here so the sheet number matches the page's position
                ' when the operation started. The later version check ensures that position has
                ' not changed.
                index = pagesValue.IndexOf(pageState)
                count = pagesValue.Count
                requestedSpec = CreateRenderSpec(candidateDefinition, index, count)
                capturedVersion = versionValue
                capturedRevision = eventRevision
            End SyncLock

            Dim newPresentation As ProjectionDrawingSession = Nothing
            Dim newBuilt As ProjectionSheetBuildResult = Nothing
            Dim fitted As WorkingDrawingPageDefinition = Nothing
            newSpec = Nothing
            Dim transferred As Boolean
            Try
                SyncLock lifecycleGate
                    ' The existing build must still be intact before it serves as the base of the
                    ' presentation copy.
                    If Not oldResult.IsIntact(oldSession, oldSpec) Then
                        Throw New InvalidOperationException(
                            "Построенный лист изменился. Обновите комплект " &
                            "и повторите операцию.")
                    End If

                    newPresentation = oldSession.CreatePresentationCopy(
                        candidateDefinition.Annotations)
                    ' Draft settings are applied first so sizing works on the drafted views. The
                    ' sizing result's settings are applied afterwards so the built sheet matches
                    ' the returned definition.
                    newPresentation.ApplySettings(candidateDefinition.Settings)
                    Dim sizing As ProjectionSheetAutoSizeResult =
                        renderer.CreateAutoSizedSettings(
                            newPresentation, requestedSpec, oldDefinition.PageFormat)
                    newPresentation.ApplySettings(sizing.Settings)

                    fitted = New WorkingDrawingPageDefinition(
                        candidateDefinition.Id,
                        candidateDefinition.Name,
                        sizing.Settings,
                        sizing.PageFormat,
                        candidateDefinition.TitleProfile,
                        candidateDefinition.TitleMetadata,
                        candidateDefinition.Annotations)
                    newSpec = CreateRenderSpec(fitted, index, count)
                    newBuilt = renderer.Build(newPresentation, newSpec)
                End SyncLock

                Dim replaced As ProjectionSheetBuildResult = Nothing
                SyncLock lifecycleGate
                    SyncLock stateGate
                        ThrowIfDisposed()
                        If sourceUpdatingValue OrElse
                           eventRevision <> capturedRevision OrElse
                           versionValue <> capturedVersion OrElse
                           Not pagesValue.Contains(pageState) OrElse
                           pageState.IsStale OrElse
                           Not Object.ReferenceEquals(
                               pageState.Definition, oldDefinition) OrElse
                           Not Object.ReferenceEquals(
                               pageState.SessionForValidation, oldSession) OrElse
                           Not Object.ReferenceEquals(
                               pageState.ResultForValidation, oldResult) OrElse
                           Not oldResult.IsIntact(oldSession, oldSpec) OrElse
                           Not newBuilt.IsIntact(newPresentation, newSpec) Then
                            Throw New InvalidOperationException(
                                "Комплект или исходная модель изменились во время " &
                                "подбора размера листа.")
                        End If

                        ' The book definition is rebuilt with the fitted definition at this page's
                        ' position, matched by reference. The other pages' definitions stay
                        ' unchanged.
                        Dim result = New WorkingDrawingBookDefinition(
                            pagesValue.Select(
                                Function(item) If(
                                    Object.ReferenceEquals(item, pageState),
                                    fitted, item.Definition)))
                        replaced = pageState.SwapBuiltDefinition(
                            fitted, newSpec, newPresentation, newBuilt)
                        definitionValue = result
                        versionValue += 1
                        transferred = True
                    End SyncLock

                    replaced?.Dispose()
                End SyncLock

                Return fitted

            Catch
                ' Until the swap succeeds the new result belongs only to this method, so any
                ' failure before transfer disposes it.
                If Not transferred AndAlso newBuilt IsNot Nothing Then
                    SyncLock lifecycleGate
                        newBuilt.Dispose()
                    End SyncLock
                End If
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Returns False instead of throwing for any mismatch. That covers a wrong owner, a
        ''' disposed snapshot or session, a different version, a book that cannot publish, a
        ''' different page count, damaged documents, or any page whose id, definition or render spec
        ''' differs at the same position. Comparison is positional, so page order matters.
        ''' </summary>
        Public Function CanPublishSnapshot(snapshot As WorkingDrawingBookPublishSnapshot) _
            As Boolean
            SyncLock stateGate
                If disposedValue OrElse snapshot Is Nothing OrElse
                   snapshot.IsDisposed OrElse
                   Not Object.ReferenceEquals(snapshot.Owner, Me) OrElse
                   snapshot.BookVersion <> versionValue OrElse
                   Not CanPublish OrElse
                   snapshot.Pages.Count <> pagesValue.Count OrElse
                   Not snapshot.DocumentsAreIntact() Then Return False

                For index = 0 To pagesValue.Count - 1
                    If Not pagesValue(index).CanPublish OrElse
                       Not String.Equals(
                           pagesValue(index).Definition.Id,
                           snapshot.Pages(index).Definition.Id,
                           StringComparison.Ordinal) OrElse
                       Not pagesValue(index).Definition.SemanticallyEquals(
                           snapshot.Pages(index).Definition) OrElse
                       Not pagesValue(index).RenderSpec.SemanticallyEquals(
                           snapshot.Pages(index).RenderSpec) Then Return False
                Next
                Return True
            End SyncLock
        End Function

        ''' <summary>
        ''' Export counterpart of CanPublishSnapshot, using export readiness and the snapshot's
        ''' exportable-documents check.
        ''' </summary>
        Public Function CanExportSnapshot(snapshot As WorkingDrawingBookPublishSnapshot) _
            As Boolean
            SyncLock stateGate
                If disposedValue OrElse snapshot Is Nothing OrElse
                   snapshot.IsDisposed OrElse
                   Not Object.ReferenceEquals(snapshot.Owner, Me) OrElse
                   snapshot.BookVersion <> versionValue OrElse
                   Not CanExport OrElse
                   snapshot.Pages.Count <> pagesValue.Count OrElse
                   Not snapshot.DocumentsAreExportable() Then Return False

                For index = 0 To pagesValue.Count - 1
                    If Not pagesValue(index).CanExport OrElse
                       Not String.Equals(
                           pagesValue(index).Definition.Id,
                           snapshot.Pages(index).Definition.Id,
                           StringComparison.Ordinal) OrElse
                       Not pagesValue(index).Definition.SemanticallyEquals(
                           snapshot.Pages(index).Definition) OrElse
                       Not pagesValue(index).RenderSpec.SemanticallyEquals(
                           snapshot.Pages(index).RenderSpec) Then Return False
                Next
                Return True
            End SyncLock
        End Function

        Friend Sub ValidatePublishSnapshot(
            snapshot As WorkingDrawingBookPublishSnapshot)
            If Not CanPublishSnapshot(snapshot) Then
                Throw New InvalidOperationException(
                    "Публикация отменена: комплект или снимок изменён.")
            End If
        End Sub

        Friend Sub ValidateExportSnapshot(
            snapshot As WorkingDrawingBookPublishSnapshot)
            If Not CanExportSnapshot(snapshot) Then
                Throw New InvalidOperationException(
                    "Экспорт отменён: комплект или снимок изменён.")
            End If
        End Sub

        ''' <summary>
        ''' Holds stateGate across both the snapshot check and the file move, so the book cannot
        ''' change between confirming the snapshot and placing the file.
        ''' </summary>
        Friend Sub CommitSnapshotFile(
            snapshot As WorkingDrawingBookPublishSnapshot,
            temporaryPath As String,
            fullPath As String)
            SyncLock stateGate
                If Not CanPublishSnapshot(snapshot) Then
                    Throw New InvalidOperationException(
                        "Публикация отменена: комплект или снимок изменён.")
                End If
                CommitSnapshotFileCore(temporaryPath, fullPath)
            End SyncLock
        End Sub

        Friend Sub CommitExportSnapshotFile(
            snapshot As WorkingDrawingBookPublishSnapshot,
            temporaryPath As String,
            fullPath As String)
            SyncLock stateGate
                If Not CanExportSnapshot(snapshot) Then
                    Throw New InvalidOperationException(
                        "Экспорт отменён: комплект или снимок изменён.")
                End If
                CommitSnapshotFileCore(temporaryPath, fullPath)
            End SyncLock
        End Sub

        ''' <summary>
        ''' An existing target is replaced by the temporary file without a backup; otherwise the
        ''' temporary file is moved into place. Either way the temporary file no longer exists
        ''' afterwards.
        ''' </summary>
        Private Shared Sub CommitSnapshotFileCore(temporaryPath As String,
                                                  fullPath As String)
            If File.Exists(fullPath) Then
                File.Replace(temporaryPath, fullPath, Nothing)
            Else
                File.Move(temporaryPath, fullPath)
            End If
        End Sub

        Private Shared Function CreateStates(
            definition As WorkingDrawingBookDefinition) _
            As ReadOnlyCollection(Of WorkingDrawingBookPageState)
            Dim states As New List(Of WorkingDrawingBookPageState)()
            For index = 0 To definition.Pages.Count - 1
                states.Add(New WorkingDrawingBookPageState(
                    definition.Pages(index),
                    CreateRenderSpec(definition.Pages(index),
                                     index,
                                     definition.Pages.Count)))
            Next
            Return New ReadOnlyCollection(Of WorkingDrawingBookPageState)(states)
        End Function

        ''' <summary>
        ''' Sheet numbers are one-based: the page at index 2 in a book of 5 gets sheet 3 of 5.
        ''' </summary>
        Private Shared Function CreateRenderSpec(
            definition As WorkingDrawingPageDefinition,
            index As Integer,
            count As Integer) As SheetRenderSpec
            Return New SheetRenderSpec(
                definition.PageFormat,
                definition.TitleProfile,
                index + 1,
                count,
                definition.TitleMetadata)
        End Function

        ''' <summary>
        ''' Caller must hold stateGate. Matching is ordinal and case-sensitive. A blank id throws
        ''' ArgumentException and an unknown id throws KeyNotFoundException.
        ''' </summary>
        Private Function FindPage(pageId As String) _
            As WorkingDrawingBookPageState
            If String.IsNullOrWhiteSpace(pageId) Then _
                Throw New ArgumentException("Не указан идентификатор листа.", NameOf(pageId))
            Dim page = pagesValue.FirstOrDefault(
                Function(item) String.Equals(item.Definition.Id, pageId, StringComparison.Ordinal))
            If page Is Nothing Then Throw New KeyNotFoundException("Лист не найден.")
            Return page
        End Function

        ''' <summary>
        ''' Caller must hold stateGate. An editor state stays valid only while both counters, the
        ''' page's membership, and the definition, session and result references are exactly those
        ''' captured when it was opened. Any book edit bumps the version and so invalidates every
        ''' open editor state.
        ''' </summary>
        Private Sub ValidateAnnotationEditorStateLocked(
            editorState As WorkingDrawingAnnotationEditorState)
            If editorState Is Nothing Then Throw New ArgumentNullException(NameOf(editorState))
            ThrowIfDisposed()
            If sourceUpdatingValue Then
                Throw New InvalidOperationException(
                    "Аннотации нельзя изменить во время обновления исходной модели.")
            End If
            If Not Object.ReferenceEquals(editorState.Owner, Me) OrElse
               versionValue <> editorState.BookVersion OrElse
               eventRevision <> editorState.EventRevision OrElse
               Not pagesValue.Contains(editorState.PageState) OrElse
               Not Object.ReferenceEquals(
                   editorState.PageState.Definition, editorState.Definition) OrElse
               Not Object.ReferenceEquals(
                   editorState.PageState.SessionForValidation,
                   editorState.RuntimeSession) OrElse
               Not Object.ReferenceEquals(
                   editorState.PageState.ResultForValidation,
                   editorState.RuntimeResult) Then
                Throw New InvalidOperationException(
                    "Комплект или исходная модель изменились после открытия редактора аннотаций.")
            End If
        End Sub

        Private Sub EnsureRefreshState(expectedRevision As Long,
                                       expectedVersion As Long)
            SyncLock stateGate
                EnsureRefreshStateLocked(expectedRevision, expectedVersion)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Disposal, a running source update, or any change to either counter aborts the refresh.
        ''' </summary>
        Private Sub EnsureRefreshStateLocked(expectedRevision As Long,
                                             expectedVersion As Long)
            If disposedValue OrElse
               sourceUpdatingValue OrElse
               eventRevision <> expectedRevision OrElse
               versionValue <> expectedVersion Then
                Throw New InvalidOperationException(
                    "Исходная модель или состав комплекта изменились во время обновления.")
            End If
        End Sub

        ''' <summary>
        ''' Takes only stateGate, which this class never holds across a source or renderer call. A
        ''' change raised while a capture or build holds lifecycleGate is therefore recorded at
        ''' once.
        ''' </summary>
        Private Sub OnSourceChanged(sender As Object, e As EventArgs)
            SyncLock stateGate
                InvalidateFromSourceLocked()
            End SyncLock
        End Sub

        ''' <summary>
        ''' A started update marks pages stale and bumps both counters. The flag then blocks
        ''' editing, refresh and sizing until the finish event arrives.
        ''' </summary>
        Private Sub OnUpdateStarted(sender As Object, e As EventArgs)
            SyncLock stateGate
                If disposedValue Then Return
                sourceUpdatingValue = True
                InvalidateFromSourceLocked()
            End SyncLock
        End Sub

        ''' <summary>
        ''' The finish event also invalidates, so work captured during the update cannot commit
        ''' afterwards.
        ''' </summary>
        Private Sub OnUpdateFinished(sender As Object, e As EventArgs)
            SyncLock stateGate
                If disposedValue Then Return
                sourceUpdatingValue = False
                InvalidateFromSourceLocked()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Caller must hold stateGate. Example: revision 3 and version 10 become 4 and 11, and
        ''' every page stays stale until the next RefreshAll.
        ''' </summary>
        Private Sub InvalidateFromSourceLocked()
            If disposedValue Then Return

            eventRevision += 1
            versionValue += 1
            For Each page In pagesValue
                page.MarkStale()
            Next
        End Sub

        Private Sub ThrowIfDisposed()
            If disposedValue Then Throw New ObjectDisposedException(
                NameOf(WorkingDrawingBookSession))
        End Sub

        ''' <summary>
        ''' Sets the disposed flag and takes results out of the pages under stateGate, so later
        ''' calls fail and late events are ignored. Handlers are then removed, and results, renderer
        ''' and source are disposed under lifecycleGate, which waits for any draw or build in
        ''' progress. A second call returns at the flag.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Dim results As New List(Of ProjectionSheetBuildResult)()
            SyncLock stateGate
                If disposedValue Then Return
                disposedValue = True
                For Each page In pagesValue
                    Dim result = page.ReleaseResult()
                    If result IsNot Nothing Then results.Add(result)
                Next
            End SyncLock

            RemoveHandler source.Changed, AddressOf OnSourceChanged
            RemoveHandler source.UpdateStarted, AddressOf OnUpdateStarted
            RemoveHandler source.UpdateFinished, AddressOf OnUpdateFinished

            SyncLock lifecycleGate
                For Each result In results
                    result.Dispose()
                Next
                renderer.Dispose()
                source.Dispose()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Per-page input for RefreshAll, captured under stateGate so the loop works from
        ''' consistent values while the lock is released.
        ''' </summary>
        Private NotInheritable Class RefreshPageWorkItem
            Friend Sub New(state As WorkingDrawingBookPageState,
                           definition As WorkingDrawingPageDefinition,
                           renderSpec As SheetRenderSpec,
                           previousFrame As SourceFrame)
                _State = state
                _Definition = definition
                _RenderSpec = renderSpec
                _PreviousFrame = previousFrame
            End Sub

            Friend ReadOnly Property State As WorkingDrawingBookPageState
            Friend ReadOnly Property Definition As WorkingDrawingPageDefinition
            Friend ReadOnly Property RenderSpec As SheetRenderSpec
            Friend ReadOnly Property PreviousFrame As SourceFrame
        End Class

    End Class

End Namespace
