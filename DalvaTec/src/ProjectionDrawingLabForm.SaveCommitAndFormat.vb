' Saves the lab's single sheet, opens working books, and exports or prints the current result. It
' also commits newly built session and result pairs into the form and keeps the settings, format,
' views-editor and plan-annotation controls in step with what was committed. A rebuild runs from
' BuildAndCommitSettings or BuildAndCommitDraggedViewSettings through CommitAfterGenerationCheck,
' then Commit, then ReplaceResult, which hands the new result to the preview before disposing the
' old one. These steps share the fields session, result, pageFormatValue, pendingSelection and
' pendingSettings. The sync methods raise synchronizing while they write control values.
Imports System.Globalization
Imports System.IO
Imports DalvaTec.DrawingCore

Partial Friend NotInheritable Class ProjectionDrawingLabForm
    Inherits Form

    ''' <summary>
    ''' The extension picks the format, compared case-insensitively. ".ibdrawing" stores only the
    ''' captured settings and is refused when RequiresFullDocumentFormat is true. ".ibwork" stores a
    ''' one-page book, and any other extension fails. Every error is shown in the status line and
    ''' returns False.
    ''' </summary>
    Friend Function SaveDocumentPath(ByVal path As String) As Boolean
        ' A True from RejectAnnotationBasisMutation stops the save before anything is captured or
        ' written, and no status message is set here.
        If RejectAnnotationBasisMutation(False) Then Return False
        Try
            If Not CanSaveSettings() Then
                Throw New InvalidOperationException("Состояние документа изменилось во время сохранения.")
            End If

            ' Settings are captured once, so the baseline recorded after the write matches exactly
            ' what the .ibdrawing file received.
            Dim settings = session.CaptureSettings()
            Dim extension = System.IO.Path.GetExtension(path)
            If String.Equals(extension, ".ibdrawing", StringComparison.OrdinalIgnoreCase) Then
                If RequiresFullDocumentFormat() Then
                    Throw New InvalidOperationException("Полный рабочий лист сохраняется только в .ibwork.")
                End If

                WorkingDrawingFileStore.Save(path, settings)
            ElseIf String.Equals(extension, ".ibwork", StringComparison.OrdinalIgnoreCase) Then
                Dim document = CaptureSinglePageDefinition()
                WorkingDrawingDocumentFileStore.Save(path, document)
                ' Keeping the written document lets later captures reuse its page Id, name and
                ' title data instead of seeding a fresh book.
                singlePageDocument = document
            Else
                Throw New InvalidDataException("Поддерживаются только файлы .ibdrawing и .ibwork.")
            End If
            ' The baselines and the path are updated only after the store call returned. An
            ' exception jumps to the Catch, so a failed save leaves the previous baseline and
            ' document path in place.
            baselineSettings = settings
            baselineAnnotations = session.Annotations
            baselinePageFormat = pageFormatValue
            currentDocumentPath = path
            UpdatePublishState()
            SetStatus("Документ сохранён.", False)
            Return True
        Catch ex As Exception
            SetStatus(ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' With no loaded document, a new book is seeded from the current settings, format and
    ''' annotations. Otherwise the one existing page is rebuilt: its Id, Name, TitleProfile and
    ''' TitleMetadata are kept, and its settings, page format and annotations are replaced with the
    ''' live values.
    ''' </summary>
    Friend Function CaptureSinglePageDefinition() As WorkingDrawingBookDefinition
        If session Is Nothing Then Throw New InvalidOperationException("Лист ещё не сформирован.")
        Dim settings = session.CaptureSettings()
        Dim annotations = session.Annotations
        If singlePageDocument Is Nothing Then
            Return WorkingDrawingBookForm.CreateSeedDefinition(settings, pageFormatValue, annotations)
        End If

        ' A document with zero pages or with several pages is rejected rather than truncated to
        ' its first page.
        If singlePageDocument.Pages.Count <> 1 Then
            Throw New InvalidOperationException("Лаборатория поддерживает только один рабочий лист.")
        End If

        Dim existingPage = singlePageDocument.Pages(0)
        Dim page = New WorkingDrawingPageDefinition(
            existingPage.Id,
            existingPage.Name,
            settings,
            pageFormatValue,
            existingPage.TitleProfile,
            existingPage.TitleMetadata,
            annotations)
        Return New WorkingDrawingBookDefinition({page})
    End Function

    ''' <summary>
    ''' The extension is checked before any load. The returned form is neither shown nor disposed
    ''' here, so the caller owns it.
    ''' </summary>
    Friend Function CreateWorkingBookFromPath(ByVal path As String) As WorkingDrawingBookForm
        If Not String.Equals(System.IO.Path.GetExtension(path), ".ibwork", StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException("Комплект должен иметь формат .ibwork.")
        End If

        Dim document = WorkingDrawingDocumentFileStore.Load(path)
        Dim child = New WorkingDrawingBookForm(sourceFactory, document)
        child.AdoptDocumentPath(path)
        Return child
    End Function

    Private Sub ExportSvg()
        ' Export needs CanPublish, like printing. A cancelled dialog returns without touching the
        ' status line, and write errors are reported there.
        If RejectAnnotationBasisMutation(False) OrElse Not CanPublish() Then Return
        Using dialog As New SaveFileDialog With {
            .Filter = "Векторный чертёж (*.svg)|*.svg",
            .DefaultExt = "svg",
            .AddExtension = True,
            .FileName = "bridge-projection.svg"
        }
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                renderer.ExportSvg(dialog.FileName, session, result)
                SetStatus("SVG экспортирован.", False)
            Catch ex As Exception
                SetStatus(ex.Message, True)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Pending selection and pending settings are applied first, so the book always opens from the
    ''' committed session rather than from half-edited controls.
    ''' </summary>
    Private Sub OpenWorkingDrawingBook()
        If RejectAnnotationBasisMutation(False) Then Return
        If sourceUpdating Then
            SetStatus("Исходная модель обновляется. Дождитесь завершения.", True)
            Return
        End If

        ' If ApplySelection still leaves no session or a pending selection, the method stops
        ' silently. The same recheck follows ApplyLayout for pendingSettings.
        If session Is Nothing OrElse pendingSelection Then ApplySelection()
        If session Is Nothing OrElse pendingSelection Then Return
        If pendingSettings Then ApplyLayout()
        If pendingSettings Then Return
        Try
            Dim document = CaptureSinglePageDefinition()
            ' The book is modal and is disposed when it closes. Nothing it changes is read back
            ' into this form.
            Using child As New WorkingDrawingBookForm(sourceFactory, document)
                child.ShowDialog(Me)
            End Using
        Catch ex As Exception
            SetStatus(ex.Message, True)
        End Try
    End Sub

    Private Sub PrintDrawing()
        If RejectAnnotationBasisMutation(False) OrElse Not CanPublish() Then Return
        Try
            Using dialog As New PrintDialog With {
                .UseEXDialog = True,
                .AllowSomePages = False,
                .AllowSelection = False
            }
                If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
                ' The lambda reads sourceUpdating and pendingSelection each time it is invoked,
                ' not when it is created, so it reflects the form's state at that moment.
                Using document = renderer.CreateOneToOnePrintDocument(
                    result,
                    session,
                    dialog.PrinterSettings,
                    Function() Not sourceUpdating AndAlso Not pendingSelection)
                    document.Print()
                End Using
            End Using
        Catch ex As Exception
            SetStatus(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Defaults preserveViewport to False, so an ordinary commit lets the preview reset its
    ''' viewport.
    ''' </summary>
    Private Sub Commit(ByVal candidate As ProjectionDrawingSession, ByVal candidateResult As ProjectionSheetBuildResult, ByVal pending As Boolean)
        Commit(candidate, candidateResult, pending, False)
    End Sub

    Private Sub Commit(ByVal candidate As ProjectionDrawingSession,
                       ByVal candidateResult As ProjectionSheetBuildResult,
                       ByVal pending As Boolean,
                       ByVal preserveViewport As Boolean)
        ' An annotation workspace with no draft edits, no pending fields and no basis refresh
        ' under way is closed before the swap and reopened at the end, so it rebinds to the new
        ' session. A workspace with unsaved changes is left open as it is.
        Dim preserveAnnotationDraft = annotationWorkspace IsNot Nothing AndAlso
                                      Not HasAnnotationDraftChanges AndAlso
                                      Not HasPendingAnnotationFields AndAlso
                                      Not refreshingAnnotationBasis
        ' Captured before the swap so the plan-layer sync can tell whether the scope stayed the
        ' same. With no previous session this is Nothing, which counts as a scope change.
        Dim previousSettings = If(session Is Nothing, Nothing, session.CaptureSettings())
        If preserveAnnotationDraft Then CloseAnnotationWorkspace(False)
        ' Session and pendingSelection are assigned before the control syncs, because
        ' SyncSettingsControls reads session.SourceCapture.
        session = candidate
        pendingSelection = pending
        ReplaceResult(candidateResult, preserveViewport)
        Dim committedSettings = candidate.CaptureSettings()
        styleValue = committedSettings.Style
        titleValue = committedSettings.TitleFields
        SyncSettingsControls(committedSettings)
        SyncPlanLayerControls(committedSettings, previousSettings IsNot Nothing AndAlso previousSettings.Scope.Matches(committedSettings.Scope))
        ' The editor gets the source frame only when the source is not updating and the
        ' candidate's freshness is Current. Otherwise it gets Nothing.
        Dim sourceFrame = If(sourceUpdating OrElse candidate.Freshness <> AssociationFreshness.Current,
                       Nothing,
                       candidate.SourceCapture.Frame)
        ' When the editor's draft already equals the committed views element by element, only the
        ' frame and beam-row availability are refreshed and the draft is kept. Otherwise the draft
        ' is reloaded from the committed settings.
        If viewsEditor.Enabled AndAlso ViewsSemanticallyEqual(viewsEditor.DraftViews, committedSettings.Views) Then
            viewsEditor.SetSourceFrame(sourceFrame)
            viewsEditor.RefreshBeamRowAvailability()
        Else
            viewsEditor.LoadDraftById(committedSettings.Kind,
                              committedSettings.Views,
                              ProjectionViewsEditorControl.EffectiveElementChoices(committedSettings, choices),
                              sourceFrame,
                              committedSettings.ScaleDenominator,
                              AddressOf CurrentBeamRowAvailability)
        End If
        viewsEditor.Enabled = True
        viewsHint.Visible = False
        UpdateQualityNotes(candidateResult.QualityNotes)
        UpdatePublishState()
        If preserveAnnotationDraft Then BeginAnnotationEditing()
    End Sub

    Private Sub CommitAfterGenerationCheck(ByVal candidate As ProjectionDrawingSession,
                                           ByVal candidateResult As ProjectionSheetBuildResult,
                                           ByVal expectedRevision As Long,
                                           ByVal pending As Boolean)
        ' Defaults preserveViewport to False.
        CommitAfterGenerationCheck(candidate, candidateResult, expectedRevision, pending, False)
    End Sub

    ''' <summary>
    ''' The candidate result is disposed on any failure in validation, revision check or commit,
    ''' unless ReplaceResult has already installed it, and the exception is rethrown. Otherwise the
    ''' form takes ownership through ReplaceResult.
    ''' </summary>
    Private Sub CommitAfterGenerationCheck(ByVal candidate As ProjectionDrawingSession,
                                           ByVal candidateResult As ProjectionSheetBuildResult,
                                           ByVal expectedRevision As Long,
                                           ByVal pending As Boolean,
                                           ByVal preserveViewport As Boolean)
        Try
            ValidateSettingsForUi(candidate.CaptureSettings())
            EnsureStableCapture(expectedRevision)
            Commit(candidate, candidateResult, pending, preserveViewport)
        Catch
            ' After ReplaceResult has run, result already points at candidateResult and the next
            ' replacement will dispose it. Disposing it here as well would leave the preview
            ' drawing a disposed result.
            If result IsNot candidateResult Then candidateResult.Dispose()
            Throw
        End Try
    End Sub

    Private Function CreateSessionCandidate(ByVal capture As SourceCapture,
                                        ByVal settings As ProjectionDrawingSettings,
                                        ByVal annotations As ProjectionAnnotationDocument,
                                        ByVal preserveStale As Boolean) As ProjectionDrawingSession
        ' Annotations are required. The other parts of the candidate come from settings, and the
        ' stale flag is set afterwards.
        If annotations Is Nothing Then Throw New ArgumentNullException(NameOf(annotations))
        Dim candidate = New ProjectionDrawingSession(capture,
                                                     settings.Kind,
                                                     settings.SelectionMode,
                                                     settings.References,
                                                     settings.Style,
                                                     annotations)
        ' The constructor takes only kind, selection mode, references, style and annotations.
        ' ApplySettings then carries over the rest of the settings.
        candidate.ApplySettings(settings)
        ' preserveStale re-marks the new session as source-changed, so a rebuild does not make a
        ' stale sheet look current.
        If preserveStale Then candidate.MarkSourceChanged()
        Return candidate
    End Function

    Private Sub BuildAndCommitSettings(ByVal settings As ProjectionDrawingSettings)
        ' Uses the current sourceRevision and the committed page format.
        BuildAndCommitSettings(settings, sourceRevision, pageFormatValue)
    End Sub

    Private Sub BuildAndCommitSettings(ByVal settings As ProjectionDrawingSettings,
                                       ByVal expectedRevision As Long)
        BuildAndCommitSettings(settings, expectedRevision, pageFormatValue)
    End Sub

    Private Sub BuildAndCommitSettings(ByVal settings As ProjectionDrawingSettings,
                                       ByVal expectedRevision As Long,
                                       ByVal pageFormat As SheetPageFormat)
        ' Needs an existing session, whose capture, annotations and freshness the candidate
        ' reuses.
        ValidateSettingsForUi(settings)
        If pageFormat Is Nothing Then Throw New ArgumentNullException(NameOf(pageFormat))
        ' The views are compared against the old session before the commit replaces it. Only a
        ' real change clears the auto-preset and explicitly-loaded flags.
        Dim viewsChanged = session IsNot Nothing AndAlso Not ViewsSemanticallyEqual(settings.Views, session.CaptureSettings().Views)
        Dim candidate = CreateSessionCandidate(session.SourceCapture, settings, session.Annotations, session.Freshness = AssociationFreshness.Stale)
        ' From here the built result belongs to CommitAfterGenerationCheck, which disposes it if
        ' validation, the revision check or the commit fails.
        Dim built = renderer.Build(candidate, RenderSpecForFormat(pageFormat))
        CommitAfterGenerationCheck(candidate, built, expectedRevision, pendingSelection)
        ' The new page format is stored and shown only after the commit succeeded. On an
        ' exception, pageFormatValue and pendingSettings keep their previous values.
        pageFormatValue = pageFormat
        SyncFormatControls(pageFormatValue)
        If viewsChanged Then
            viewsWereAutoPreset = False
            viewsWereLoadedExplicitly = False
        End If
        pendingSettings = False
        UpdatePublishState()
    End Sub

    ''' <summary>
    ''' A drag rebuild keeps the preview viewport. It carries the pending-selection and stale
    ''' flags over to the rebuilt session.
    ''' </summary>
    Private Sub BuildAndCommitDraggedViewSettings(ByVal settings As ProjectionDrawingSettings,
                                                  ByVal expectedRevision As Long)
        ValidateSettingsForUi(settings)
        Dim candidate = CreateSessionCandidate(session.SourceCapture, settings, session.Annotations, session.Freshness = AssociationFreshness.Stale)
        ' Always builds with the committed pageFormatValue, so a drag never changes the sheet
        ' format.
        Dim built = renderer.Build(candidate, RenderSpecForFormat(pageFormatValue))
        CommitAfterGenerationCheck(candidate, built, expectedRevision, pendingSelection, True)
        ' These flags are cleared on every drag, whereas BuildAndCommitSettings clears them only
        ' when the views actually differ.
        viewsWereAutoPreset = False
        viewsWereLoadedExplicitly = False
        pendingSettings = False
        UpdatePublishState()
    End Sub

    Private Sub ReplaceResult(ByVal candidate As ProjectionSheetBuildResult)
        ' Defaults preserveViewport to False.
        ReplaceResult(candidate, False)
    End Sub

    Private Sub ReplaceResult(ByVal candidate As ProjectionSheetBuildResult,
                              ByVal preserveViewport As Boolean)
        ' The new result is installed and handed to the preview before the old one is disposed, so
        ' the preview is never left holding a disposed result.
        Dim previous = result
        result = candidate
        preview.SetResult(candidate, preserveViewport)
        If previous IsNot Nothing Then previous.Dispose()
    End Sub

    Private Sub SyncSettingsControls(ByVal settings As ProjectionDrawingSettings)
        ' Cleared in the Finally, so an exception from DecimalForInput still leaves synchronizing
        ' False.
        synchronizing = True
        Try
            scaleInput.Value = DecimalForInput(settings.ScaleDenominator, scaleInput, "масштаб")
            originXInput.Value = DecimalForInput(settings.Origin.X, originXInput, "начало X")
            originYInput.Value = DecimalForInput(settings.Origin.Y, originYInput, "начало Y")
            hiddenLines.Checked = settings.ShowHiddenLines
            showBridgeAxis.Checked = settings.PlanAnnotationOptions.ShowBridgeAxis
            showSupportAxes.Checked = settings.PlanAnnotationOptions.ShowSupportAxes
            showSpanChain.Checked = settings.PlanAnnotationOptions.ShowSpanChain
            showAxisLength.Checked = settings.PlanAnnotationOptions.ShowAxisLength
            showSupportAxisElevations.Checked = settings.PlanAnnotationOptions.ShowSupportAxisElevations
            styleName.Text = settings.Style.Name
            ' Reads session.SourceCapture, so the session must already be committed when this
            ' runs.
            UpdateAnnotationAvailability(settings.Kind, session.SourceCapture.BridgePlanAnnotations)
        Finally
            synchronizing = False
        End Try
    End Sub

    Private Sub ViewsDraftChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' A user edit of the views marks them as neither auto-preset nor explicitly loaded. It
        ' then goes through the general settings-change path unless
        ' RejectAnnotationBasisMutation(True) blocks it.
        If RejectAnnotationBasisMutation(True) Then Return
        viewsWereAutoPreset = False
        viewsWereLoadedExplicitly = False
        SettingsControlChanged(sender, e)
    End Sub

    ''' <summary>
    ''' Compares pairwise by position, so reordered views count as different. Two empty lists are
    ''' equal. Nothing on either side, or a difference in count, is unequal, even when both are
    ''' Nothing.
    ''' </summary>
    Private Shared Function ViewsSemanticallyEqual(ByVal left As IReadOnlyList(Of ProjectionViewSettings),
                                                   ByVal right As IReadOnlyList(Of ProjectionViewSettings)) As Boolean
        If left Is Nothing OrElse right Is Nothing OrElse left.Count <> right.Count Then Return False
        For index = 0 To left.Count - 1
            If Not left(index).SemanticallyEquals(right(index)) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' The editor is enabled only when the selected scope and kind match the committed session. In
    ''' that case it reloads its own draft against the current element choices, frame and scale, so
    ''' the user's draft edits survive. Otherwise it is disabled and the hint asks the user to apply
    ''' the selection first.
    ''' </summary>
    Private Sub UpdateViewsEditorIdentityState()
        Dim scope = SelectedScope()
        Dim isCurrentIdentity = False
        If session IsNot Nothing AndAlso scope IsNot Nothing Then
            Dim activeSettings = session.CaptureSettings()
            isCurrentIdentity = activeSettings.Scope.Matches(scope) AndAlso
                                activeSettings.Kind = SelectedKind()
            If isCurrentIdentity Then
                viewsEditor.LoadDraftById(activeSettings.Kind,
                                          viewsEditor.DraftViews,
                                          ProjectionViewsEditorControl.EffectiveElementChoices(activeSettings, choices),
                                          If(sourceUpdating OrElse session.Freshness <> AssociationFreshness.Current,
                                             Nothing,
                                             session.SourceCapture.Frame),
                                          activeSettings.ScaleDenominator,
                                          AddressOf CurrentBeamRowAvailability)
            End If
        End If
        viewsEditor.Enabled = isCurrentIdentity
        viewsHint.Visible = Not isCurrentIdentity
        If Not isCurrentIdentity Then viewsHint.Text = "Сначала примените выбор."
    End Sub

    Private Sub DisableViewsEditorUntilSelectionApplied()
        ' Unlike UpdateViewsEditorIdentityState, this disables the editor without checking the
        ' scope and also clears its source frame.
        viewsEditor.Enabled = False
        viewsHint.Text = "Сначала примените выбор."
        viewsHint.Visible = True
        viewsEditor.SetSourceFrame(Nothing)
    End Sub

    Private Function PlanAnnotationOptionsForCapture(ByVal kind As ProjectionDrawingKind,
                                                     ByVal capture As SourceCapture) _
                                                     As ProjectionPlanAnnotationOptions
        ' Returns None for every kind other than BridgePlan.
        If kind <> ProjectionDrawingKind.BridgePlan Then Return ProjectionPlanAnnotationOptions.None
        ' A plan opened over a non-plan session, over no session or over a different scope gets
        ' DefaultNewBridgePlan. Only a plan that continues the same bridge reads the checkboxes.
        ' For example, switching from a section to a plan of the same scope yields the defaults.
        If session Is Nothing OrElse
           session.CaptureSettings().Kind <> ProjectionDrawingKind.BridgePlan OrElse
           Not session.SourceCapture.Scope.Matches(capture.Scope) Then
            Return ProjectionPlanAnnotationOptions.DefaultNewBridgePlan
        End If

        Return CurrentPlanAnnotationOptions(kind)
    End Function

    Private Function CurrentPlanAnnotationOptions(ByVal kind As ProjectionDrawingKind) _
                                                  As ProjectionPlanAnnotationOptions
        If kind <> ProjectionDrawingKind.BridgePlan Then Return ProjectionPlanAnnotationOptions.None
        ' The five checkbox states are passed in the constructor's positional order.
        Return New ProjectionPlanAnnotationOptions(showBridgeAxis.Checked,
                                                   showSupportAxes.Checked,
                                                   showSpanChain.Checked,
                                                   showAxisLength.Checked,
                                                   showSupportAxisElevations.Checked)
    End Function

    Private Sub UpdateAnnotationAvailability(ByVal kind As ProjectionDrawingKind,
                                             ByVal annotations As BridgePlanAnnotationSnapshot)
        ' The five checkboxes are enabled only for a bridge plan. Each other kind shows a fixed
        ' explanatory text.
        Dim available = kind = ProjectionDrawingKind.BridgePlan
        showBridgeAxis.Enabled = available
        showSupportAxes.Enabled = available
        showSpanChain.Enabled = available
        showAxisLength.Enabled = available
        showSupportAxisElevations.Enabled = available
        If Not available Then
            annotationAvailability.Text = "Обозначения доступны только для плана моста."
            Return
        End If
        If annotations Is Nothing Then
            annotationAvailability.Text = "Источник не предоставил данные осей и станций."
            Return
        End If
        ' Each message is the group caption joined to the issue text, with ordinal duplicates
        ' removed. Only the first three lines are shown, followed by a count of the rest. For
        ' example, five distinct messages show three lines plus "Ещё замечаний: 2".
        Dim messages = annotations.UnavailableGroups.
            Select(Function(issue) PlanAnnotationGroupCaption(issue.Group) & ": " & issue.Message).
            Distinct(StringComparer.Ordinal).
            ToArray()
        annotationAvailability.Text = If(messages.Length = 0,
                                         "Данные осей и станций доступны.",
                                         String.Join(Environment.NewLine, messages.Take(3)) &
                                         If(messages.Length > 3, Environment.NewLine & "Ещё замечаний: " & (messages.Length - 3).ToString(), String.Empty))
    End Sub

    Private Shared Function PlanAnnotationGroupCaption(ByVal group As BridgePlanAnnotationGroup) As String
        Select Case group
            Case BridgePlanAnnotationGroup.BridgeAxis
                Return "Ось моста"
            Case BridgePlanAnnotationGroup.SupportAxes
                Return "Оси опор"
            Case BridgePlanAnnotationGroup.SpanChain
                Return "Цепочка пролётов"
            Case BridgePlanAnnotationGroup.AxisLength
                Return "Длина по оси"
            Case BridgePlanAnnotationGroup.SupportAxisElevations
                Return "Отметки осей опор"
            Case Else
                ' Groups without a caption fall back to their enum name.
                Return group.ToString()
        End Select
    End Function

    Private Sub UpdateQualityNotes(ByVal notes As IEnumerable(Of String))
        ' Clearing the stored failure report makes the details button show these notes instead of
        ' a build failure.
        lastBuildFailureReport = Nothing
        ' Blank notes are dropped and duplicates are removed by ordinal comparison. The array is
        ' kept in the button's Tag for ShowQualityDetails.
        Dim messages = notes.Where(Function(item) Not String.IsNullOrWhiteSpace(item)).
            Distinct(StringComparer.Ordinal).
            ToArray()
        qualityDetailsButton.Tag = messages
        qualityDetailsButton.Enabled = messages.Length > 0
        If messages.Length = 0 Then
            qualitySummary.Text = "Проверка геометрии: замечаний нет."
        Else
            Dim first = messages(0)
            ' A first note longer than 150 characters becomes its first 147 characters plus an
            ' ellipsis. For example, a 200-character note is shown as 148 characters.
            If first.Length > 150 Then first = first.Substring(0, 147) & "…"
            qualitySummary.Text = "Диагностика: " & first &
                                  If(messages.Length > 1, "  (ещё " & (messages.Length - 1).ToString & ")", String.Empty)
        End If
    End Sub

    Private Sub ShowQualityDetails(ByVal sender As Object, ByVal e As EventArgs)
        ' A stored build failure report takes precedence over the quality notes.
        Dim report = lastBuildFailureReport
        If report IsNot Nothing Then
            Using dialog As New BuildFailureDialog(report)
                dialog.ShowDialog(Me)
            End Using
            Return
        End If

        Dim messages = TryCast(qualityDetailsButton.Tag, String())
        If messages Is Nothing OrElse messages.Length = 0 Then Return
        ' The dialog is built on the fly. The Using block disposes it, along with the controls it
        ' owns, after it closes.
        Using form As New Form
            modernStyle.ConfigureForm(form, New Size(760, 520), New Size(480, 300))
            form.Text = "Диагностика геометрии"
            form.StartPosition = FormStartPosition.CenterParent
            form.FormBorderStyle = FormBorderStyle.Sizable
            form.MinimizeBox = False
            Dim details As New TextBox With {
                .Dock = DockStyle.Fill,
                .Multiline = True,
                .ReadOnly = True,
                .WordWrap = True,
                .ScrollBars = ScrollBars.Vertical,
                .BackColor = BridgeModernDialogStyle.CardColor,
                .ForeColor = BridgeModernDialogStyle.TextColor,
                .Text = String.Join(Environment.NewLine & Environment.NewLine, messages)
            }
            Dim close = ActionButton("Закрыть", Sub() form.Close(), True, 120)
            Dim footer As New FlowLayoutPanel With {
                .Dock = DockStyle.Fill,
                .FlowDirection = FlowDirection.RightToLeft,
                .Padding = New Padding(10, 8, 10, 4)
            }
            footer.Controls.Add(close)
            Dim root As New TableLayoutPanel With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 1,
                .RowCount = 2,
                .Padding = New Padding(14)
            }
            root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
            root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
            root.RowStyles.Add(New RowStyle(SizeType.Absolute, 54.0F))
            root.Controls.Add(details, 0, 0)
            root.Controls.Add(footer, 0, 1)
            form.Controls.Add(root)
            form.ShowDialog(Me)
        End Using
    End Sub

    Private Sub MarkPending(ByVal message As String)
        ' The publish state is refreshed before the message is shown as an error status.
        pendingSelection = True
        UpdatePublishState()
        SetStatus(message, True)
    End Sub

    ''' <summary>
    ''' An empty selection returns the fallback. A ChoiceItem is unwrapped to its Value, and any
    ''' other item is cast directly, which throws when its type does not convert to T.
    ''' </summary>
    Private Shared Function SelectedChoiceValue(Of T)(ByVal combo As ComboBox, ByVal fallback As T) As T
        If combo.SelectedItem Is Nothing Then Return fallback
        Dim choice = TryCast(combo.SelectedItem, ChoiceItem)
        If choice IsNot Nothing Then
            Return CType(choice.Value, T)
        End If

        Return CType(combo.SelectedItem, T)
    End Function

    ''' <summary>
    ''' Selects the first item whose unwrapped value equals the given value under the default
    ''' comparer for T. When nothing matches, it throws and leaves the selection as it was.
    ''' </summary>
    Private Shared Sub SelectChoiceValue(Of T)(ByVal combo As ComboBox, ByVal value As T)
        For index = 0 To combo.Items.Count - 1
            Dim item As Object = combo.Items(index)
            Dim choice = TryCast(item, ChoiceItem)
            Dim itemValue As Object = If(choice Is Nothing, item, choice.Value)
            If EqualityComparer(Of T).Default.Equals(CType(itemValue, T), value) Then
                combo.SelectedIndex = index
                Return
            End If
        Next
        Throw New InvalidOperationException("Значение списка не найдено.")
    End Sub

    Private Function SelectedPageFormat() As SheetPageFormat
        ' Empty combos fall back to the committed format's kind and orientation.
        Dim kind = SelectedChoiceValue(formatInput, pageFormatValue.Kind)
        Dim orientation = SelectedChoiceValue(orientationInput, pageFormatValue.Orientation)
        ' Module counts are read only for A4Modules. Convert.ToInt32 rounds a fractional decimal
        ' to the nearest even integer, so 2.5 becomes 2.
        If kind = SheetFormatKind.A4Modules Then
            Return SheetPageFormat.CreateA4Modules(
                orientation,
                Convert.ToInt32(moduleColumnsInput.Value),
                Convert.ToInt32(moduleRowsInput.Value))
        End If
        Return New SheetPageFormat(kind, orientation)
    End Function

    Private Function RenderSpecForFormat(ByVal pageFormat As SheetPageFormat) As SheetRenderSpec
        If pageFormat Is Nothing Then Throw New ArgumentNullException(NameOf(pageFormat))
        ' Before any result exists, the spec uses the Legacy profile, sheet 1 of 1 and no
        ' metadata. Afterwards, the title profile, numbering and metadata are carried over from
        ' the current result, so changing the format does not reset them.
        If result Is Nothing Then Return New SheetRenderSpec(pageFormat, SheetTitleProfile.Legacy, 1, 1, Nothing)
        Return New SheetRenderSpec(pageFormat,
                                   result.RenderSpec.TitleProfile,
                                   result.RenderSpec.SheetNumber,
                                   result.RenderSpec.TotalSheets,
                                   result.RenderSpec.TitleMetadata)
    End Function

    Private Sub SyncFormatControls(ByVal pageFormat As SheetPageFormat)
        If pageFormat Is Nothing Then Return
        ' The prior flag is restored rather than cleared, so a caller that is already
        ' synchronizing keeps the flag raised.
        Dim previous = synchronizing
        synchronizing = True
        Try
            SelectChoiceValue(formatInput, pageFormat.Kind)
            SelectChoiceValue(orientationInput, pageFormat.Orientation)
            ' Module counts are written only when the format has them. A non-module format leaves
            ' the previous numbers in place and only disables the inputs.
            If pageFormat.Columns.HasValue Then moduleColumnsInput.Value = CDec(pageFormat.Columns.Value)
            If pageFormat.Rows.HasValue Then moduleRowsInput.Value = CDec(pageFormat.Rows.Value)
            Dim isModules = pageFormat.Kind = SheetFormatKind.A4Modules
            moduleColumnsInput.Enabled = isModules
            moduleRowsInput.Enabled = isModules
            ' Uses the current culture and up to three decimals. For example, 210 and 297 produce
            ' "210×297 мм" after the caption.
            formatSizeLabel.Text = String.Format(CultureInfo.CurrentCulture,
                                                 "{0}: {1:0.###}×{2:0.###} мм",
                                                 pageFormat.FormatCaption,
                                                 pageFormat.WidthMm,
                                                 pageFormat.HeightMm)
        Finally
            synchronizing = previous
        End Try
    End Sub
End Class
