' Builds drawing settings from the committed session plus the form's draft controls, and uses them
' to render candidates, previews and commits, and to load and save styles and documents.
' CaptureDraftSettings is the hub: its overloads swap in views or scale, and style changes reach
' BuildAndCommitSettings through it. The open paths work in a fixed order. They load and validate
' the file, snapshot the source's bridges and elements, and capture the model under the current
' sourceRevision. They then check that the revision did not move, build, commit, sync the controls
' and reset the baselines. Most mutating entry points first consult RejectAnnotationBasisMutation
' and stop quietly when it refuses.
Imports System.ComponentModel
Imports System.IO
Imports DalvaTec.DrawingCore

Partial Friend NotInheritable Class ProjectionDrawingLabForm
    Inherits Form

    ''' <summary>
    ''' Replaces only the views; global scale and origin still come from scaleInput and the origin
    ''' inputs.
    ''' </summary>
    Private Function SettingsWithDraftViews(views As IEnumerable(Of ProjectionViewSettings)) As ProjectionDrawingSettings
        Return CaptureDraftSettings(viewsOverride:=views)
    End Function

    ''' <summary>
    ''' Builds an extra section candidate without committing it. It is refused unless the sheet is
    ''' fully applied, current and intact, and it is re-checked after building because the source or
    ''' sheet may change meanwhile.
    ''' </summary>
    Private Function CreateLabExtraSectionCandidate(requestValue As ProjectionExtraSectionRequest) As ProjectionViewSettings
        If requestValue Is Nothing Then Throw New ArgumentNullException(NameOf(requestValue))
        ' Any missing or disposed result, a source update in progress, pending selection or
        ' settings changes, a stale association or a non-intact result blocks the request with the
        ' same "update and apply first" error.
        If session Is Nothing OrElse result Is Nothing OrElse result.IsDisposed _
            OrElse sourceUpdating OrElse pendingSelection OrElse pendingSettings _
            OrElse session.Freshness <> AssociationFreshness.Current _
            OrElse Not result.IsIntact(session, result.RenderSpec) Then
            Throw New InvalidOperationException("Дополнительное сечение недоступно: сначала обновите и примените лист.")
        End If
        ' Read before any source-dependent work so that EnsureStableCapture can detect a source
        ' revision change during candidate construction.
        Dim revision = sourceRevision
        ' Uses the request's own scale denominator, not scaleInput, so the candidate matches the
        ' views the request describes.
        Dim settings = SettingsWithDraftViews(requestValue.CurrentViews, requestValue.GlobalScaleDenominator)
        ' Picks the first non-null view whose ViewId equals ActiveViewId by ordinal comparison.
        ' For example, an ActiveViewId of "Front" does not match "front", and then the "left" view
        ' from the built settings is used.
        Dim sourceView = If(requestValue.CurrentViews.FirstOrDefault(
            Function(view) view IsNot Nothing AndAlso String.Equals(view.ViewId, requestValue.ActiveViewId, StringComparison.Ordinal)),
                            settings.ViewSettings("left"))
        Dim candidate = renderer.CreateExtraLeftSectionCandidate(session,
                                                                 settings,
                                                                 sourceView,
                                                                 requestValue)
        ' Revision stability is checked only after the candidate exists, because the renderer call
        ' is the step that may overlap a source change.
        EnsureStableCapture(revision)
        ' The result may have been disposed or altered while the section was built, so integrity
        ' is checked again before returning.
        If result.IsDisposed OrElse Not result.IsIntact(session, result.RenderSpec) Then
            Throw New InvalidOperationException("Лист изменился во время построения сечения.")
        End If
        Return candidate
    End Function

    ''' <summary>
    ''' Overrides both views and global scale; origin, style, title and plan layers still come from
    ''' the form.
    ''' </summary>
    Private Function SettingsWithDraftViews(views As IEnumerable(Of ProjectionViewSettings),
                                            globalScaleDenominator As Double) As ProjectionDrawingSettings
        Return CaptureDraftSettings(viewsOverride:=views, globalScaleDenominatorOverride:=globalScaleDenominator)
    End Function

    ''' <summary>
    ''' Scope, kind, selection mode and references always come from the committed session, never
    ''' from draft controls. Every other value takes its override when one is given, else the
    ''' current control or field. It throws when no session exists.
    ''' </summary>
    Private Function CaptureDraftSettings(Optional styleOverride As CubeDrawingStyle = Nothing,
                                          Optional titleFieldsOverride As CubeDrawingTitleFields = Nothing,
                                          Optional viewsOverride As IEnumerable(Of ProjectionViewSettings) = Nothing,
                                          Optional globalScaleDenominatorOverride As Double? = Nothing,
                                          Optional originOverride As PaperPoint2 = Nothing) As ProjectionDrawingSettings
        If session Is Nothing Then Throw New InvalidOperationException("Лист ещё не сформирован.")
        Dim current = session.CaptureSettings()
        Dim views = If(viewsOverride, viewsEditor.DraftViews)
        ' A Double? override wins whenever it has a value. For example, an override of 50 yields
        ' 50 even if scaleInput shows 100; with no override, the spinner value is used.
        Dim globalScale = If(globalScaleDenominatorOverride, CDbl(scaleInput.Value))
        ' Origin falls back to the X and Y spinners only when no override point is passed.
        Dim origin = If(originOverride, New PaperPoint2(CDbl(originXInput.Value), CDbl(originYInput.Value)))
        ' Plan annotation options are derived from the committed kind, so they match the kind
        ' carried in the same settings.
        Return New ProjectionDrawingSettings(current.Scope,
                                             current.Kind,
                                             current.SelectionMode,
                                             current.References,
                                             globalScale,
                                             origin,
                                             hiddenLines.Checked,
                                             If(styleOverride, styleValue),
                                             If(titleFieldsOverride, titleValue),
                                             CurrentPlanAnnotationOptions(current.Kind),
                                             views,
                                             draftHiddenPlanCategoryKeys,
                                             draftPlanCategoryStyles.Values)
    End Function


    ''' <summary>
    ''' Returns each view's paper origin, keyed by view id, for the given draft views and scale. It
    ''' renders them once in a separate presentation session with the current render spec, so draft
    ''' layouts can be measured before anything is committed.
    ''' </summary>
    Private Function ResolveLabViewOrigins(views As IReadOnlyList(Of ProjectionViewSettings),
                                           globalScaleDenominator As Double) As IReadOnlyDictionary(Of String, PaperPoint2)
        If session Is Nothing OrElse result Is Nothing Then
            Throw New InvalidOperationException("Лист ещё не сформирован.")
        End If
        Dim settings = SettingsWithDraftViews(views, globalScaleDenominator)
        ' Settings are applied to the object returned by CreatePresentationCopy, not to session
        ' itself, and the current annotations are carried over.
        Dim resolutionSession = session.CreatePresentationCopy(session.Annotations)
        resolutionSession.ApplySettings(settings)
        Using resolutionResult = renderer.Build(resolutionSession, result.RenderSpec)
            ' The dictionary is built inside the Using block and each point is rebuilt from X and
            ' Y, so the returned values do not refer to the document disposed at End Using.
            Return resolutionResult.Document.ViewOriginsById.ToDictionary(
                Function(pair) pair.Key,
                Function(pair) New PaperPoint2(pair.Value.X, pair.Value.Y))
        End Using
    End Function

    ''' <summary>
    ''' Opens the style dialog with the current style, title fields and a live preview callback. A
    ''' cancel returns without a status message; any exception is shown in the status bar instead of
    ''' propagating.
    ''' </summary>
    Private Sub EditStyle()
        If session Is Nothing OrElse RejectAnnotationBasisMutation(False) Then Return
        Try
            Using dialog As New CubeDrawingStyleDialog(
                    styleValue,
                    titleValue,
                    AddressOf CreateStylePreview)
                If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
                ApplyStyleSettings(dialog.SelectedStyle, dialog.SelectedTitleFields)
            End Using
            ' Flags the status as an error when the rebuilt document reports itself invalid, even
            ' though the style was applied.
            SetStatus("Оформление и основная надпись применены.", Not result.Document.IsValid)
        Catch ex As Exception
            SetStatus(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Callable from outside the form. It throws with no session but returns silently when a
    ''' mutation is rejected, and commits at the current sourceRevision with the selected page
    ''' format.
    ''' </summary>
    Friend Sub ApplyStyleSettings(style As CubeDrawingStyle,
                                  titleFields As CubeDrawingTitleFields)
        If session Is Nothing Then Throw New InvalidOperationException("Лист ещё не сформирован.")
        If RejectAnnotationBasisMutation(False) Then Return
        Dim settings = CaptureDraftSettings(style, titleFields)
        BuildAndCommitSettings(settings, sourceRevision, SelectedPageFormat())
    End Sub

    ''' <summary>
    ''' Renders a throwaway sheet for the style dialog. It uses a new session over the same source
    ''' capture and annotations and a separate renderer, so the preview does not go through the
    ''' form's renderer or result.
    ''' </summary>
    Private Function CreateStylePreview(style As CubeDrawingStyle,
                                        titleFields As CubeDrawingTitleFields) _
        As SheetDocument
        If session Is Nothing Then Throw New InvalidOperationException("Лист ещё не сформирован.")
        Dim current = session.CaptureSettings()
        Dim candidate = CaptureDraftSettings(style, titleFields)
        Dim previewSession As New ProjectionDrawingSession(
            session.SourceCapture,
            current.Kind,
            current.SelectionMode,
            current.References,
            style,
            session.Annotations)
        ' The candidate already carries the chosen style and title fields and the form's draft
        ' views, scale and origin, so the preview reflects unsaved draft edits as well.
        previewSession.ApplySettings(candidate)
        Using previewRenderer As New ProjectionSheetRenderer()
            Using previewResult = previewRenderer.Build(
                previewSession,
                RenderSpecForFormat(SelectedPageFormat()))
                ' Cloned before both Using blocks dispose the preview result and renderer, so the
                ' dialog gets a document that outlives them.
                Return CubeSheetRenderer.CloneDocument(previewResult.Document)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Without a session the loaded style is only stored and its name shown. With a session it is
    ''' applied and rendered at once, keeping the current title fields.
    ''' </summary>
    Private Sub LoadStyle()
        If RejectAnnotationBasisMutation(False) Then Return
        Using dialog As New OpenFileDialog With {
            .Filter = "Стиль чертежа (*.ibstyle)|*.ibstyle",
            .CheckFileExists = True
        }
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                Dim style = CubeDrawingFileStore.LoadStyle(dialog.FileName)
                If session Is Nothing Then
                    styleValue = style
                    styleName.Text = styleValue.Name
                Else
                    ApplyStyleSettings(style, titleValue)
                End If
                SetStatus("Стиль загружен.", False)
            Catch ex As Exception
                SetStatus(ex.Message, True)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Writes styleValue as currently held by the form; unapplied dialog choices are not included.
    ''' </summary>
    Private Sub SaveStyle()
        If RejectAnnotationBasisMutation(False) Then Return
        Using dialog As New SaveFileDialog With {
            .Filter = "Стиль чертежа (*.ibstyle)|*.ibstyle",
            .DefaultExt = "ibstyle",
            .AddExtension = True,
            .FileName = "projection-drawing.ibstyle"
        }
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                CubeDrawingFileStore.SaveStyle(dialog.FileName, styleValue)
                SetStatus("Стиль сохранён.", False)
            Catch ex As Exception
                SetStatus(ex.Message, True)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Opens .ibwork books, .ibdrawing working drawings or .ibprojection drawings and rebinds them
    ''' to the active model. Load and binding errors end up as status messages.
    ''' </summary>
    Private Sub OpenDocument()
        If RejectAnnotationBasisMutation(False) Then Return
        Using dialog As New OpenFileDialog With {
            .Filter = "Рабочий комплект (*.ibwork)|*.ibwork|Рабочий чертёж (*.ibdrawing)|*.ibdrawing|Проекционный чертёж (*.ibprojection)|*.ibprojection",
            .CheckFileExists = True
        }
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                ' Extension checks ignore case, so "PLAN.IBWORK" is treated as a book.
                If String.Equals(Path.GetExtension(dialog.FileName), ".ibwork", StringComparison.OrdinalIgnoreCase) Then
                    If Not ConfirmDiscardOrSaveChanges("открытием комплекта") Then Return
                    ' A book with exactly one page loads into this form. Any other page count
                    ' falls through to a separate modal book window, after the discard prompt
                    ' already shown.
                    If LoadSinglePageWorkingDrawingPath(dialog.FileName) Then Return
                    Using workBook = CreateWorkingBookFromPath(dialog.FileName)
                        workBook.ShowDialog(Me)
                    End Using
                    Return
                End If
                Dim definition As ProjectionDrawingSettings
                Dim isWorkingDrawing = String.Equals(Path.GetExtension(dialog.FileName), ".ibdrawing", StringComparison.OrdinalIgnoreCase)
                If isWorkingDrawing Then
                    definition = WorkingDrawingFileStore.Load(dialog.FileName)
                Else
                    definition = ProjectionDrawingFileStore.Load(dialog.FileName)
                End If
                ' Validation runs before the discard prompt, so a bad file fails without asking
                ' the user to save or discard.
                ValidateSettingsForUi(definition)
                If Not ConfirmDiscardOrSaveChanges("открытием другого документа") Then Return
                ' Snapshotting the bridges guards against a null list or null entries, and the
                ' file's scope must match one of them or loading stops.
                Dim bridges = FreezeSourceInventory(source.GetBridges(), "Источник вернул недопустимый список мостов.")
                If Not bridges.Any(Function(item) ProjectionScopeResolver.Matches(definition.Scope, item)) Then
                    Throw New InvalidOperationException("Мост из файла не найден в активной модели.")
                End If
                Dim loadedChoices = FreezeSourceInventory(source.GetElements(definition.Scope), "Источник вернул недопустимый список элементов.")
                Dim revision = sourceRevision
                Dim capture = source.Capture(definition.Scope, Nothing, definition.Kind, definition.References)
                EnsureStableCapture(revision)
                ' These single-drawing formats start with no annotations.
                Dim newSession = CreateSessionCandidate(capture, definition, ProjectionAnnotationDocument.Empty, False)
                Dim buildResult = renderer.Build(newSession)
                CommitAfterGenerationCheck(newSession, buildResult, revision, False)
                ' The page format is reset to the legacy A3 landscape default for these formats.
                pageFormatValue = SheetPageFormat.LegacyA3Landscape
                SyncFormatControls(pageFormatValue)
                viewsWereAutoPreset = False
                viewsWereLoadedExplicitly = True
                pendingSettings = False
                SyncLoadedControls(bridges,
                                   loadedChoices,
                                   definition.Scope,
                                   newSession.CaptureSettings())
                ' Baselines are taken from the freshly committed session, so the just-opened
                ' document counts as unchanged.
                baselineSettings = newSession.CaptureSettings()
                baselineAnnotations = ProjectionAnnotationDocument.Empty
                baselinePageFormat = pageFormatValue
                ' Only an .ibdrawing keeps its path. An .ibprojection leaves it empty, so the next
                ' save asks for a new .ibdrawing name.
                currentDocumentPath = If(isWorkingDrawing, dialog.FileName, Nothing)
                singlePageDocument = Nothing
                UpdatePublishState()
                SetStatus(If(isWorkingDrawing,
                             "Рабочий чертёж открыт и связан с текущей моделью.",
                             "Проекционный чертёж открыт. При сохранении будет создан файл .ibdrawing."),
                          Not result.Document.IsValid)
            Catch ex As Exception
                SetStatus(ex.Message, True)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Returns False when a mutation is rejected or the book does not have exactly one page,
    ''' leaving state untouched; a wrong extension throws. It neither asks to discard changes nor
    ''' catches errors, so callers must do both.
    ''' </summary>
    Friend Function LoadSinglePageWorkingDrawingPath(path As String) As Boolean
        If RejectAnnotationBasisMutation(False) Then Return False
        If Not String.Equals(IO.Path.GetExtension(path), ".ibwork", StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException("Комплект должен иметь формат .ibwork.")
        End If
        Dim bookDefinition = WorkingDrawingDocumentFileStore.Load(path)
        ' For example, a three-page book returns False here and nothing in the form changes.
        If bookDefinition.Pages.Count <> 1 Then Return False
        Dim workingPage = bookDefinition.Pages(0)
        Dim definition = workingPage.Settings
        ValidateSettingsForUi(definition)
        Dim bridges = FreezeSourceInventory(source.GetBridges(), "Источник вернул недопустимый список мостов.")
        If Not bridges.Any(Function(item) ProjectionScopeResolver.Matches(definition.Scope, item)) Then
            Throw New InvalidOperationException("Мост из файла не найден в активной модели.")
        End If
        Dim loadedChoices = FreezeSourceInventory(source.GetElements(definition.Scope), "Источник вернул недопустимый список элементов.")
        Dim revision = sourceRevision
        Dim capture = source.Capture(definition.Scope, Nothing, definition.Kind, definition.References)
        EnsureStableCapture(revision)
        ' Unlike the single-drawing path, the page's own annotations and page format are restored.
        Dim newSession = CreateSessionCandidate(capture, definition, workingPage.Annotations, False)
        Dim renderSpec = New SheetRenderSpec(workingPage.PageFormat,
                                             workingPage.TitleProfile,
                                             1,
                                             1,
                                             workingPage.TitleMetadata)
        Dim buildResult = renderer.Build(newSession, renderSpec)
        CommitAfterGenerationCheck(newSession, buildResult, revision, False)
        pageFormatValue = workingPage.PageFormat
        SyncFormatControls(pageFormatValue)
        viewsWereAutoPreset = False
        viewsWereLoadedExplicitly = True
        pendingSettings = False
        SyncLoadedControls(bridges, loadedChoices, definition.Scope, newSession.CaptureSettings())
        baselineSettings = newSession.CaptureSettings()
        ' The annotation baseline is the loaded page's annotations, so only later edits count as
        ' changes.
        baselineAnnotations = newSession.Annotations
        baselinePageFormat = pageFormatValue
        currentDocumentPath = path
        ' The book definition is kept so the form still knows it holds a one-page book.
        singlePageDocument = bookDefinition
        UpdatePublishState()
        SetStatus("Рабочий лист открыт и связан с текущей моделью.", Not result.Document.IsValid)
        Return True
    End Function

    ''' <summary>
    ''' Materialises the sequence once, so later use does not enumerate the source again. It rejects
    ''' a null sequence or any null element with the supplied message; an empty sequence gives an
    ''' empty read-only list.
    ''' </summary>
    Private Shared Function FreezeSourceInventory(Of T As Class)(values As IEnumerable(Of T),
                                                                 invalidMessage As String) As IReadOnlyList(Of T)
        If values Is Nothing Then Throw New InvalidOperationException(invalidMessage)
        Dim result = values.ToArray()
        If result.Any(Function(value) value Is Nothing) Then Throw New InvalidOperationException(invalidMessage)
        Return Array.AsReadOnly(result)
    End Function

    Private Sub SyncLoadedControls(bridges As IReadOnlyList(Of SupportDrawingSelection),
                                   loadedChoices As IReadOnlyList(Of ProjectionElementChoice),
                                   scope As SupportScope,
                                   settings As ProjectionDrawingSettings)
        ' Raised while the controls are refilled and always cleared in Finally, even if refilling
        ' throws.
        synchronizing = True
        Try
            bridgeCombo.Items.Clear()
            For Each bridge In bridges
                bridgeCombo.Items.Add(bridge)
            Next
            ' Enumerable.First throws if no bridge matches the scope; both open paths check this
            ' with Any before calling.
            bridgeCombo.SelectedIndex = Enumerable.First(Enumerable.Range(0, bridgeCombo.Items.Count),
                                                         Function(index) ProjectionScopeResolver.Matches(
                                                             scope,
                                                             DirectCast(bridgeCombo.Items(index), SupportDrawingSelection)))
            ' ElementOrthographic maps to index 1 and every other kind to 0; Selected mode maps to
            ' 1 and any other mode to 0.
            kindCombo.SelectedIndex = If(settings.Kind = ProjectionDrawingKind.ElementOrthographic, 1, 0)
            modeCombo.SelectedIndex = If(settings.SelectionMode = ProjectionSelectionMode.Selected, 1, 0)
            choices = loadedChoices
            elementTree.Nodes.Clear()
            ' One parent node per GroupKey takes its caption from the group's first choice; each
            ' child carries its choice in Tag for the check pass below.
            For Each group In choices.GroupBy(Function(item) item.GroupKey)
                Dim first = group.First()
                Dim node = New TreeNode(first.GroupCaption)
                For Each choice In group
                    node.Nodes.Add(New TreeNode(choice.Caption) With {.Tag = choice})
                Next
                elementTree.Nodes.Add(node)
            Next
            ' A child is checked when any loaded reference matches it. A group is checked only if
            ' it has children and all are checked, so a group with one of two children referenced
            ' stays unchecked.
            For Each groupNode As TreeNode In elementTree.Nodes
                For Each child As TreeNode In groupNode.Nodes
                    Dim childChoice = DirectCast(child.Tag, ProjectionElementChoice)
                    child.Checked = settings.References.Any(
                        Function(reference) childChoice.MatchesReference(reference))
                Next
                groupNode.Checked = groupNode.Nodes.Count > 0 AndAlso
                    groupNode.Nodes.Cast(Of TreeNode)().All(Function(child) child.Checked)
            Next
            elementTree.Enabled = settings.SelectionMode = ProjectionSelectionMode.Selected
        Finally
            synchronizing = False
        End Try
        ' Loaded after synchronizing is cleared. The source frame is passed only when no source
        ' update is running and the association is current; otherwise Nothing is passed.
        viewsEditor.LoadDraftById(settings.Kind,
                                  settings.Views,
                                  ProjectionViewsEditorControl.EffectiveElementChoices(settings, loadedChoices),
                                  If(sourceUpdating OrElse session.Freshness <> AssociationFreshness.Current,
                                     Nothing,
                                     session.SourceCapture.Frame),
                                  settings.ScaleDenominator,
                                  AddressOf CurrentBeamRowAvailability)
        viewsEditor.Enabled = True
        viewsHint.Visible = False
        SyncPlanLayerControls(settings, False)
    End Sub

    ''' <summary>
    ''' Returns True only when a file was chosen and SaveDocumentPath reports success. It refuses
    ''' while selection changes are pending.
    ''' </summary>
    Private Function SaveDocument() As Boolean
        If RejectAnnotationBasisMutation(False) Then Return False
        If Not CanSaveSettings() Then
            SetStatus("Сначала примените или отмените ожидающие изменения выбора.", True)
            Return False
        End If
        ' When the full book format is required, .ibwork is the only choice; otherwise .ibdrawing
        ' is the default and .ibwork is offered second.
        Dim asWorkingBook = RequiresFullDocumentFormat()
        Using dialog As New SaveFileDialog With {
            .Filter = If(asWorkingBook,
                         "Рабочий комплект (*.ibwork)|*.ibwork",
                         "Рабочий чертёж (*.ibdrawing)|*.ibdrawing|Рабочий комплект (*.ibwork)|*.ibwork"),
            .DefaultExt = If(asWorkingBook, "ibwork", "ibdrawing"),
            .AddExtension = True,
            .FileName = If(String.IsNullOrWhiteSpace(currentDocumentPath),
                           If(asWorkingBook, "bridge-working-drawing.ibwork", "bridge-working-drawing.ibdrawing"),
                           If(asWorkingBook,
                              Path.GetFileNameWithoutExtension(currentDocumentPath) & ".ibwork",
                              Path.GetFileName(currentDocumentPath)))
        }
            ' Reopens the dialog in the current document's folder when one is known.
            If Not String.IsNullOrWhiteSpace(currentDocumentPath) Then
                dialog.InitialDirectory = Path.GetDirectoryName(currentDocumentPath)
            End If
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return False
            Return SaveDocumentPath(dialog.FileName)
        End Using
    End Function

End Class
