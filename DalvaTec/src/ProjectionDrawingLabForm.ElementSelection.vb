' Rebuilds the projection sheet from the model-selection tree and the form's scope, kind and mode
' controls. ElementChecked only keeps group and leaf check marks consistent and marks the settings
' as pending. ApplySelection captures the source and builds a candidate session. Where the scope,
' kind and selection match the current session, it carries over that session's views, category
' styles and annotations; it then auto-sizes the page format, builds the sheet and commits it.
' When only the selection changed within the same kind, ReconcileViewsForSelectionChange trims
' section overrides to the fresh elements and may re-derive a beam-row or plan-and-sections
' preset, merging only the front and left views. Form fields such as synchronizing, session,
' viewsWereAutoPreset, viewsWereLoadedExplicitly and pendingSettings are shared with the other
' parts of the form.
Imports DalvaTec.DrawingCore

Partial Friend NotInheritable Class ProjectionDrawingLabForm
    Inherits Form

    ''' <summary>
    ''' Setting Checked on other nodes from inside this handler raises the event again, so the
    ''' synchronizing flag makes those nested calls return at once. This stops cascades from
    ''' bouncing between parent and children, and stops each nested call from marking pending on its
    ''' own.
    ''' </summary>
    Private Sub ElementChecked(sender As Object, e As TreeViewEventArgs)
        If synchronizing Then
            Return
        End If

        ' A True result means the change is refused here, so nothing is synchronized and nothing
        ' is marked pending; ApplySelection passes False to the same check.
        If RejectAnnotationBasisMutation(True) Then
            Return
        End If

        synchronizing = True

        Try
            ' A node without a Tag is treated as a group, and its state is pushed to every child;
            ' for example, checking a group with three leaves checks all three.
            If e.Node.Tag Is Nothing Then
                For Each child As TreeNode In e.Node.Nodes
                    child.Checked = e.Node.Checked
                Next
            ElseIf e.Node.Parent IsNot Nothing Then
                ' A leaf change recomputes its parent as "all children checked"; children checked,
                ' checked, unchecked gives an unchecked parent. The parent's own event then
                ' returns early instead of pushing back down.
                e.Node.Parent.Checked = e.Node.Parent.Nodes.Cast(Of TreeNode)().All(Function(node) node.Checked)
            End If
        Finally
            ' Cleared in Finally so that an exception during the cascade cannot leave the tree
            ' ignoring every later click.
            synchronizing = False
        End Try

        ' The sheet is not rebuilt here; the new selection takes effect only when ApplySelection
        ' runs.
        MarkPending("Выбор моделей ещё не применён к листу.")
    End Sub


    ''' <summary>
    ''' Builds a candidate session for the selected scope, kind, mode and references, then
    ''' auto-sizes and commits it. Each stage name is recorded so that a failure reports where it
    ''' stopped. Form state is updated only after CommitAfterGenerationCheck returns, so a thrown
    ''' exception leaves the previous page format and flags in place.
    ''' </summary>
    Private Sub ApplySelection()
        If RejectAnnotationBasisMutation(False) Then
            Return
        End If

        ' The context keeps the current stage name; the Catch block uses it for both the failure
        ' report and the status text.
        Dim operationContext As BuildOperationContext =
            New BuildOperationContext("Формирование проекционного листа",
                                      "Проверьте исходную модель и повторите формирование листа.",
                                      "ProjectionDrawingLabForm.ApplySelection")

        Try
            Dim scope As SupportScope = RequiredScope()
            Dim kind As ProjectionDrawingKind = SelectedKind()
            Dim selectionMode As ProjectionSelectionMode = SelectedMode()
            Dim candidateReferences As IReadOnlyList(Of SourceElementReference) =
                SelectedReferences(selectionMode)
            ' The revision is read before capture and handed to EnsureStableCapture and
            ' CommitAfterGenerationCheck, so both see the value from the start of this build.
            Dim launchRevision As Long = sourceRevision
            ' The previous frame is reused only when the live session captured the same scope;
            ' otherwise capture starts with no prior frame.
            Dim previousFrame As SourceFrame =
                If(session IsNot Nothing AndAlso session.SourceCapture.Scope.Matches(scope),
                   session.SourceCapture.Frame,
                   Nothing)

            operationContext.Stage = "Захват исходной модели"
            Dim capture As SourceCapture = source.Capture(scope, previousFrame, kind, candidateReferences)

            operationContext.Stage = "Подготовка сеанса и видов"
            EnsureStableCapture(launchRevision)

            ' These defaults describe a build from scratch: no retained views, no hidden
            ' categories or styles, and empty annotations when there is no session yet.
            Dim sameKind As Boolean = False
            Dim sameSelection As Boolean = False
            Dim sameScope As Boolean = False
            Dim retainedViews As IReadOnlyList(Of ProjectionViewSettings) = Nothing
            Dim retainedHiddenCategoryKeys As IReadOnlyList(Of String) = Array.Empty(Of String)()
            Dim retainedPlanCategoryStyles As IReadOnlyList(Of ProjectionPlanCategoryStyle) =
                Array.Empty(Of ProjectionPlanCategoryStyle)()
            Dim retainedAnnotations As ProjectionAnnotationDocument = ProjectionAnnotationDocument.Empty

            If session IsNot Nothing Then
                Dim currentSettings As ProjectionDrawingSettings = session.CaptureSettings()
                ' The matches cascade. sameKind needs sameScope, and sameSelection needs sameKind,
                ' so sameSelection True implies all three. The reference comparison ignores order.
                sameScope = currentSettings.Scope.Matches(scope)
                sameKind = sameScope AndAlso currentSettings.Kind = kind
                sameSelection = sameKind AndAlso
                        currentSettings.SelectionMode = selectionMode AndAlso
                        ReferenceSetsEqual(currentSettings.References, candidateReferences)
                If sameScope Then
                    ' ToArray takes snapshots of the draft category state, so later draft edits do
                    ' not alter what is applied to the candidate. The draft state is carried over
                    ' only within the same scope.
                    retainedHiddenCategoryKeys = draftHiddenPlanCategoryKeys.ToArray()
                    retainedPlanCategoryStyles = draftPlanCategoryStyles.Values.ToArray()
                End If
                ' Annotations are carried over whenever a session exists, even when the scope
                ' changes.
                retainedAnnotations = session.Annotations

                Dim currentViews As IReadOnlyList(Of ProjectionViewSettings) = viewsEditor.CaptureAutomaticCompositionViews()
                ' Detects edits made in the views editor that have not yet been applied to the
                ' session's settings.
                Dim previewedViewsChanged As Boolean =
                    sameKind AndAlso
                    Not ViewsSemanticallyEqual(currentViews, currentSettings.Views)
                If sameKind Then
                    ' Views survive only for the same kind, and only when they were loaded
                    ' explicitly, edited in the editor, or not on legacy defaults. In every other
                    ' case retainedViews stays Nothing, and the views come from presets or
                    ' defaults further down.
                    If viewsWereLoadedExplicitly OrElse previewedViewsChanged OrElse Not currentSettings.UsesLegacyViewDefaults Then
                        retainedViews = currentViews
                    End If
                End If
            End If

            ' True only when a session already existed and the selection changed; it sends
            ' auto-sizing to CreateBestFitSettings. A first build, or an unchanged selection, uses
            ' CreateAutoSizedSettings instead.
            Dim scaleVariesByRole As Boolean = session IsNot Nothing AndAlso Not sameSelection
            Dim candidate As New ProjectionDrawingSession(capture,
                                                          kind,
                                                          selectionMode,
                                                          candidateReferences,
                                                          styleValue,
                                                          retainedAnnotations)

            candidate.SetStyle(styleValue, titleValue)
            candidate.SetShowHiddenLines(hiddenLines.Checked)
            candidate.SetLayout(CDbl(scaleInput.Value), New PaperPoint2(CDbl(originXInput.Value), CDbl(originYInput.Value)))
            candidate.SetPlanAnnotationOptions(PlanAnnotationOptionsForCapture(kind, capture))

            ' The first render spec follows the format currently chosen in the form; the final
            ' spec is derived again from the auto-sized page format.
            Dim initialRenderSpec As SheetRenderSpec = RenderSpecForFormat(SelectedPageFormat())
            Dim viewPresetDiagnostic As String = Nothing
            ' Computed before reconciliation, so it reflects whether the previous views were an
            ' auto preset; it feeds viewsWereAutoPreset after the commit.
            Dim hasSelectionRetainedViews As Boolean =
                    retainedViews IsNot Nothing AndAlso sameKind AndAlso viewsWereAutoPreset
            Dim reclassifiedViewPreset As Boolean = False

            If retainedViews IsNot Nothing Then
                ' Reconciliation runs only when the kind is the same but the selection differs;
                ' with an identical selection the retained views are applied unchanged.
                If sameKind AndAlso Not sameSelection Then
                    retainedViews = ReconcileViewsForSelectionChange(candidate,
                                                                    retainedViews,
                                                                    viewsWereAutoPreset,
                                                                    initialRenderSpec,
                                                                    viewPresetDiagnostic,
                                                                    reclassifiedViewPreset)
                End If
            End If

            If retainedViews IsNot Nothing Then
                candidate.SetViewSettings(retainedViews)
            End If

            ' ProjectionDrawingSettings is rebuilt with every captured field copied through
            ' unchanged, only to inject the retained hidden category keys and plan category
            ' styles.
            If retainedHiddenCategoryKeys.Count > 0 OrElse retainedPlanCategoryStyles.Count > 0 Then
                Dim capturedSettings As ProjectionDrawingSettings = candidate.CaptureSettings()
                candidate.ApplySettings(
                    New ProjectionDrawingSettings(
                        capturedSettings.Scope,
                        capturedSettings.Kind,
                        capturedSettings.SelectionMode,
                        capturedSettings.References,
                        capturedSettings.ScaleDenominator,
                        capturedSettings.Origin,
                        capturedSettings.ShowHiddenLines,
                        capturedSettings.Style,
                        capturedSettings.TitleFields,
                        capturedSettings.PlanAnnotationOptions,
                        capturedSettings.Views,
                        retainedHiddenCategoryKeys,
                        retainedPlanCategoryStyles))
            End If

            operationContext.Stage = "Автоподбор формата и положения видов"

            ' Beam presets are considered only when no views were retained, so user-kept views are
            ' never overwritten by a preset.
            Dim shouldAutoPresetBeamViews As Boolean =
                    ProjectionDrawingLabForm.ShouldAutoPresetBeamViews(kind, candidateReferences) AndAlso
                    retainedViews Is Nothing
            ' AndAlso short-circuits, so the beam-row preset is not even attempted when views were
            ' retained. The attempt may leave a message in viewPresetDiagnostic.
            Dim appliedFreshBeamRowPreset As Boolean =
                    retainedViews Is Nothing AndAlso
                    TryApplyFreshBeamRowPreset(candidate, initialRenderSpec, viewPresetDiagnostic)

            ' The plan-and-sections fallback runs only if the beam-row preset did not apply and
            ' produced no diagnostic. When a diagnostic exists, the candidate keeps its default
            ' views and the message reaches the status.
            If shouldAutoPresetBeamViews AndAlso Not appliedFreshBeamRowPreset AndAlso String.IsNullOrWhiteSpace(viewPresetDiagnostic) Then
                candidate.ApplySettings(renderer.CreatePlanAndSectionsSettings(candidate))
            End If

            Dim autoSized As ProjectionSheetAutoSizeResult = Nothing
            Dim viewOffsetResetApplied As Boolean = False

            ' After a preset was re-derived for a changed selection, a best fit is tried first. If
            ' it fails, the offsets of enabled canonical views are zeroed and the non-Try best fit
            ' is run on that layout, and the status mentions the automatic placement.
            If sameKind AndAlso Not sameSelection AndAlso reclassifiedViewPreset Then
                If Not renderer.TryCreateBestFitSettings(candidate, initialRenderSpec, autoSized) Then
                    candidate.SetViewSettings(ResetEnabledCanonicalViewOffsets(candidate.CaptureSettings().Views))
                    viewOffsetResetApplied = True
                    autoSized = renderer.CreateBestFitSettings(candidate, initialRenderSpec)
                End If
            ElseIf scaleVariesByRole Then
                autoSized = renderer.CreateBestFitSettings(candidate, initialRenderSpec)
            Else
                autoSized = renderer.CreateAutoSizedSettings(candidate, initialRenderSpec)
            End If

            ' The auto-size result replaces the candidate's settings, including the scale and
            ' layout set earlier from the form's inputs.
            candidate.ApplySettings(autoSized.Settings)

            Dim renderSpec As SheetRenderSpec = RenderSpecForFormat(autoSized.PageFormat)

            operationContext.Stage = "Финальная сборка листа"
            Dim buildResult As ProjectionSheetBuildResult = renderer.Build(candidate, renderSpec)

            operationContext.Stage = "Применение результата"

            ' Commit happens before any form field changes, so an exception here leaves
            ' pageFormatValue, the view flags and pendingSettings at their old values.
            CommitAfterGenerationCheck(candidate, buildResult, launchRevision, False)
            pageFormatValue = autoSized.PageFormat
            SyncFormatControls(pageFormatValue)
            ' For example, with the same kind, a changed selection and previous auto-preset views
            ' that were retained, hasSelectionRetainedViews keeps this flag True across the
            ' rebuild.
            viewsWereAutoPreset =
                shouldAutoPresetBeamViews OrElse
                appliedFreshBeamRowPreset OrElse
                hasSelectionRetainedViews
            ' The explicit-load flag survives only when it was already set, the kind is unchanged
            ' and views were retained; any other rebuild clears it.
            viewsWereLoadedExplicitly =
                (sameKind AndAlso viewsWereLoadedExplicitly AndAlso retainedViews IsNot Nothing)
            ' A scope change discards singlePageDocument; within the same scope it is kept.
            If Not sameScope Then
                singlePageDocument = Nothing
            End If
            pendingSettings = False
            UpdatePublishState()

            Dim status As String = "Выбор применён; выбран формат " & pageFormatValue.FormatCaption & "."
            If viewOffsetResetApplied Then
                status &= " Положения видов подобраны автоматически."
            End If
            If Not String.IsNullOrWhiteSpace(viewPresetDiagnostic) Then
                status &= " " & viewPresetDiagnostic
            End If
            ' The status is flagged when the built document is not valid or a preset diagnostic
            ' was reported.
            SetStatus(status, (Not buildResult.Document.IsValid) OrElse Not String.IsNullOrWhiteSpace(viewPresetDiagnostic))
        Catch exception As Exception
            ' Any earlier report and the details button are cleared first, so a failure while
            ' creating the new report cannot leave a stale report reachable.
            lastBuildFailureReport = Nothing
            qualityDetailsButton.Tag = Nothing
            qualityDetailsButton.Enabled = False
            qualitySummary.Text = "Ошибка формирования листа. Подробный отчёт недоступен."
            Try
                Dim failureReport As BuildFailureReport = operationContext.CreateReport(exception)
                BuildFailurePresenter.WriteLog(failureReport)
                lastBuildFailureReport = failureReport
                qualitySummary.Text =
                    "Ошибка формирования листа. Этап: " & operationContext.Stage & ". Нажмите «Подробнее…»."
                qualityDetailsButton.Enabled = True
            Catch
                ' Keep the primary build failure visible even if report diagnostics fail.
            End Try
            ' The status names the last stage that was set, which is the stage that threw.
            SetStatus(operationContext.Stage & ": " & exception.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Adapts retained views to a changed selection and returns them. The diagnostic is set when a
    ''' beam-row preset cannot be made. reclassifiedPreset is True only when a fresh preset was
    ''' merged in, and ApplySelection then tries a best fit on the result.
    ''' </summary>
    Private Function ReconcileViewsForSelectionChange(candidate As ProjectionDrawingSession,
                                                      retainedViews As IReadOnlyList(Of ProjectionViewSettings),
                                                      previousViewsWereAutoPreset As Boolean,
                                                      renderSpec As SheetRenderSpec,
                                                      ByRef diagnostic As String,
                                                      ByRef reclassifiedPreset As Boolean) As IReadOnlyList(Of ProjectionViewSettings)
        diagnostic = Nothing
        reclassifiedPreset = False

        ' References are taken from the candidate's effective capture, so they reflect what was
        ' actually captured rather than the requested references.
        Dim freshCapture As SourceCapture = candidate.GetEffectiveCapture()
        Dim freshReferences As IReadOnlyList(Of SourceElementReference) =
            freshCapture.Elements.Select(Function(elementValue) elementValue.Reference).ToArray()

        ' Section overrides for elements that are no longer captured are dropped; every other view
        ' setting is kept.
        retainedViews = retainedViews.
            Select(Function(view) CopyViewForSelection(view,
                view.SectionMode,
                view.LocalCoordinateMetres,
                ReconcileSectionElements(view.SectionElements, freshReferences),
                view.BeamRowNumber)).
            ToArray()

        Dim frontView As ProjectionViewSettings = retainedViews.
            FirstOrDefault(Function(view) String.Equals(view.ViewId, "front", StringComparison.Ordinal))

        ' A preset is re-derived only when a view with id "front" exists and it either used a
        ' single beam-row section or the previous views came from an auto preset; otherwise the
        ' trimmed views are returned as they are.
        Dim hadSingleBeamSection As Boolean =
                frontView IsNot Nothing AndAlso
                (frontView.SectionMode = ProjectionSectionMode.BeamRowSectionOnly OrElse previousViewsWereAutoPreset)

        If Not hadSingleBeamSection Then
            Return retainedViews
        End If

        ' Only overrides that are visible, included in the section and allowed to cut are passed
        ' on as hints for choosing eligible rows.
        Dim previousSectionElements As ProjectionSectionElementOverride() =
                frontView.SectionElements.
                    Where(Function(element) element.VisibleInView AndAlso element.IncludeInSection AndAlso element.AllowCut).
                    ToArray()
        ' The candidate is seeded before any preset is built, so the renderer builds its preset
        ' from views carrying the retained offsets and styles.
        SeedFreshSelectionPresetCandidate(candidate, retainedViews, freshReferences)

        ' The beam-row path needs at least two captured elements, all of logical kind "modelBeam".
        ' A single beam, or "modelSiteMonolitBeams" elements, fall through to the
        ' plan-and-sections check.
        Dim freshMode As Boolean =
                freshCapture.Elements.Count > 1 AndAlso
                freshCapture.Elements.All(Function(elementValue) String.Equals(elementValue.Reference.LogicalKind, "modelBeam", StringComparison.Ordinal))
        Dim eligibleRows As IReadOnlyList(Of Integer)

        If freshMode Then
            Try
                eligibleRows = BeamRowSectionGeometryBuilder.GetEligibleRows(
                    freshCapture.Elements,
                    previousSectionElements)
            Catch exception As Exception
                ' A failure to find rows does not abort the build. The message becomes the
                ' diagnostic and the views fall back to plain ones with no section mode or row.
                diagnostic = exception.Message
                Return OrdinaryViewsForSelectionChange(retainedViews)
            End Try

            If eligibleRows.Count = 0 Then
                diagnostic = "Для выбранных балок не найден доступный ряд."
                Return OrdinaryViewsForSelectionChange(retainedViews)
            End If

            ' The previous row is kept only when the views were not auto-preset, a row was set and
            ' it is still eligible. For example, a previous row 3 with eligible rows 1 and 2
            ' switches to DefaultBeamRowNumber.
            Dim selectedRow As Integer =
                    If(previousViewsWereAutoPreset OrElse
                       Not frontView.BeamRowNumber.HasValue OrElse
                       Not eligibleRows.Contains(frontView.BeamRowNumber.Value),
                       DefaultBeamRowNumber(eligibleRows),
                       frontView.BeamRowNumber.Value)

            Dim freshPreset As ProjectionDrawingSettings =
                    renderer.CreateBeamRowAndSectionsSettings(candidate, selectedRow, renderSpec)

            Dim mergedViews As IReadOnlyList(Of ProjectionViewSettings) =
                    MergeFreshSelectionPreset(retainedViews, freshPreset, freshReferences)
            reclassifiedPreset = True
            Return mergedViews
        End If

        ' This path covers selections of beam kinds that do not qualify for the beam-row path,
        ' such as a single beam.
        If ShouldAutoPresetBeamViews(candidate.CaptureSettings().Kind, freshReferences) Then
            Dim freshPreset As ProjectionDrawingSettings =
                    renderer.CreatePlanAndSectionsSettings(candidate, renderSpec)
            Dim mergedViews As IReadOnlyList(Of ProjectionViewSettings) =
                    MergeFreshSelectionPreset(retainedViews, freshPreset, freshReferences)
            reclassifiedPreset = True
            Return mergedViews
        End If

        Return OrdinaryViewsForSelectionChange(retainedViews)
    End Function

    ''' <summary>
    ''' Replaces the candidate's views with its own default views, with section mode cleared, the
    ''' row removed and overrides trimmed. Each default view is overlaid with the retained view of
    ''' the same id and kind, keeping its enabled state and layout attributes. A retained view whose
    ''' id or kind does not match leaves the default untouched.
    ''' </summary>
    Private Shared Sub SeedFreshSelectionPresetCandidate(candidate As ProjectionDrawingSession,
                                                         retainedViews As IReadOnlyList(Of ProjectionViewSettings),
                                                         freshReferences As IReadOnlyList(Of SourceElementReference))
        Dim seededViews As ProjectionViewSettings() = candidate.CaptureSettings().Views.
                Select(Function(view)
                           Dim seed As ProjectionViewSettings = CopyViewForSelection(view,
                               ProjectionSectionMode.None,
                               view.LocalCoordinateMetres,
                               ReconcileSectionElements(view.SectionElements, freshReferences),
                               Nothing)
                           Dim retainedView As ProjectionViewSettings = retainedViews.
                               FirstOrDefault(Function(retained) String.Equals(retained.ViewId, view.ViewId, StringComparison.Ordinal))
                           If retainedView Is Nothing OrElse seed.View <> retainedView.View Then
                               Return seed
                           End If

                           ' The retained paper offset is kept only for an enabled view whose id
                           ' is the canonical id for its kind; any other view starts at the zero
                           ' offset.
                           Dim retainedPaperOffset As PaperPoint2 =
                               If(retainedView.Enabled AndAlso
                                  String.Equals(retainedView.ViewId, SheetViewIdentity.CanonicalId(retainedView.View), StringComparison.Ordinal),
                                  retainedView.PaperOffset,
                                  New PaperPoint2(0R, 0R))
                           Dim retainedHiddenMode As ProjectionHiddenLineMode = retainedView.HiddenMode
                           Dim retainedHatch As SupportHatchSettings = retainedView.SectionHatch
                           Dim retainedScaleOverride As Double? = retainedView.ScaleDenominatorOverride
                           Dim retainedLinkedToFront As Boolean = retainedView.LinkedToFront
                           Dim retainedSectionDesignation As String = retainedView.SectionDesignation
                           Dim retainedSectionHostViewId As String = retainedView.SectionCutHostViewId
                           ' For the front view, only identity and Enabled come from the retained
                           ' view; its offset, hidden mode, hatch, scale, link and section naming
                           ' revert to the seed, so the preset lays it out fresh.
                           If retainedView.View = ProjectionKind.Front Then
                               retainedPaperOffset = seed.PaperOffset
                               retainedHiddenMode = seed.HiddenMode
                               retainedHatch = seed.SectionHatch
                               retainedScaleOverride = seed.ScaleDenominatorOverride
                               retainedLinkedToFront = seed.LinkedToFront
                               retainedSectionDesignation = seed.SectionDesignation
                               retainedSectionHostViewId = seed.SectionCutHostViewId
                           End If
                           Return New ProjectionViewSettings(retainedView.ViewId,
                                                             retainedView.View,
                                                             retainedView.Enabled,
                                                             retainedPaperOffset,
                                                             retainedHiddenMode,
                                                             seed.SectionMode,
                                                             seed.LocalCoordinateMetres,
                                                             retainedHatch,
                                                             seed.SectionElements,
                                                             retainedScaleOverride,
                                                             retainedLinkedToFront,
                                                             seed.BeamRowNumber,
                                                             retainedSectionDesignation,
                                                             retainedSectionHostViewId)
                       End Function).
                ToArray()

        candidate.SetViewSettings(seededViews)
    End Sub

    ''' <summary>
    ''' Merges only the "front" and "left" views from the fresh preset, and only when the retained
    ''' view has the same kind as the preset view; all other views pass through unchanged.
    ''' </summary>
    Private Shared Function MergeFreshSelectionPreset(retainedViews As IReadOnlyList(Of ProjectionViewSettings),
                                                      freshPreset As ProjectionDrawingSettings,
                                                      freshReferences As IReadOnlyList(Of SourceElementReference)) As IReadOnlyList(Of ProjectionViewSettings)
        Dim freshViews As IReadOnlyDictionary(Of String, ProjectionViewSettings) =
                New Dictionary(Of String, ProjectionViewSettings) From {
                    {"front", freshPreset.ViewSettings(ProjectionKind.Front)},
                    {"left", freshPreset.ViewSettings(ProjectionKind.Left)}
                }

        Return retainedViews.
            Select(Function(view)
                       Dim freshView As ProjectionViewSettings = Nothing
                       If Not freshViews.TryGetValue(view.ViewId, freshView) OrElse view.View <> freshView.View Then
                           Return view
                       End If

                       ' The front view takes the preset's section mode, coordinate and beam row,
                       ' and its overrides are cleared. This applies only if it was already a
                       ' beam-row section; a front view that qualified only through the
                       ' auto-preset flag is returned unchanged.
                       If view.ViewId = "front" AndAlso view.SectionMode = ProjectionSectionMode.BeamRowSectionOnly Then
                           Return New ProjectionViewSettings(view.ViewId,
                                                             view.View,
                                                             view.Enabled,
                                                             view.PaperOffset,
                                                             view.HiddenMode,
                                                             freshView.SectionMode,
                                                             freshView.LocalCoordinateMetres,
                                                             view.SectionHatch,
                                                             Nothing,
                                                             view.ScaleDenominatorOverride,
                                                             view.LinkedToFront,
                                                             freshView.BeamRowNumber,
                                                             view.SectionDesignation,
                                                             view.SectionCutHostViewId)
                       End If

                       ' The left view takes the preset's section mode, coordinate and overrides,
                       ' trimmed to the fresh references, and its row is cleared. This applies
                       ' only when it was already section-only.
                       If view.ViewId = "left" AndAlso view.SectionMode = ProjectionSectionMode.SectionOnly Then
                           Return New ProjectionViewSettings(view.ViewId,
                                                             view.View,
                                                             view.Enabled,
                                                             view.PaperOffset,
                                                             view.HiddenMode,
                                                             freshView.SectionMode,
                                                             freshView.LocalCoordinateMetres,
                                                             view.SectionHatch,
                                                             ReconcileSectionElements(
                                                                 freshView.SectionElements,
                                                                 freshReferences),
                                                             view.ScaleDenominatorOverride,
                                                             view.LinkedToFront,
                                                             Nothing,
                                                             view.SectionDesignation,
                                                             view.SectionCutHostViewId)
                       End If

                       Return view
                   End Function).
            ToArray()
    End Function

    ''' <summary>
    ''' Keeps, in their original order, the overrides whose reference fully equals some fresh
    ''' reference; with no fresh references the result is empty.
    ''' </summary>
    Private Shared Function ReconcileSectionElements(sectionElements As IEnumerable(Of ProjectionSectionElementOverride),
                                                     freshReferences As IReadOnlyList(Of SourceElementReference)) As IReadOnlyList(Of ProjectionSectionElementOverride)
        Return sectionElements.
            Where(Function(element) freshReferences.Any(Function(reference) ProjectionSectionElementOverride.FullReferenceEquals(element.Reference, reference))).
            ToArray()
    End Function

    ''' <summary>
    ''' Zeroes the paper offset of enabled views whose id is canonical for their kind; disabled and
    ''' non-canonical views keep their offsets.
    ''' </summary>
    Private Shared Function ResetEnabledCanonicalViewOffsets(views As IEnumerable(Of ProjectionViewSettings)) As IReadOnlyList(Of ProjectionViewSettings)
        Return views.
            Select(Function(view)
                       If Not view.Enabled OrElse
                          Not String.Equals(view.ViewId, SheetViewIdentity.CanonicalId(view.View), StringComparison.Ordinal) Then
                           Return view
                       End If

                       Return New ProjectionViewSettings(view.ViewId,
                                                         view.View,
                                                         view.Enabled,
                                                         New PaperPoint2(0R, 0R),
                                                         view.HiddenMode,
                                                         view.SectionMode,
                                                         view.LocalCoordinateMetres,
                                                         view.SectionHatch,
                                                         view.SectionElements,
                                                         view.ScaleDenominatorOverride,
                                                         view.LinkedToFront,
                                                         view.BeamRowNumber,
                                                         view.SectionDesignation,
                                                         view.SectionCutHostViewId)
                   End Function).
            ToArray()
    End Function

    ''' <summary>
    ''' Falls back to plain views: section mode None and no beam row, with the coordinate and
    ''' overrides kept.
    ''' </summary>
    Private Shared Function OrdinaryViewsForSelectionChange(retainedViews As IReadOnlyList(Of ProjectionViewSettings)) As IReadOnlyList(Of ProjectionViewSettings)
        Return retainedViews.
            Select(Function(view) CopyViewForSelection(view,
                ProjectionSectionMode.None,
                view.LocalCoordinateMetres,
                view.SectionElements,
                Nothing)).
            ToArray()
    End Function

    ''' <summary>
    ''' Copies every field of the source view except the section mode, coordinate, overrides and
    ''' beam row, which the caller supplies.
    ''' </summary>
    Private Shared Function CopyViewForSelection(source As ProjectionViewSettings,
                                                 sectionMode As ProjectionSectionMode,
                                                 localCoordinateMetres As Double,
                                                 sectionElements As IEnumerable(Of ProjectionSectionElementOverride),
                                                 beamRowNumber As Integer?) As ProjectionViewSettings
        Return New ProjectionViewSettings(source.ViewId,
                                          source.View,
                                          source.Enabled,
                                          source.PaperOffset,
                                          source.HiddenMode,
                                          sectionMode,
                                          localCoordinateMetres,
                                          source.SectionHatch,
                                          sectionElements,
                                          source.ScaleDenominatorOverride,
                                          source.LinkedToFront,
                                          beamRowNumber,
                                          source.SectionDesignation,
                                          source.SectionCutHostViewId)
    End Function

    ''' <summary>
    ''' Compares two reference lists as multisets. Nothing or differing counts give False. Sorted
    ''' copies make the order irrelevant, so [A, B] equals [B, A], while [A, A] against [A, B] is
    ''' False.
    ''' </summary>
    Private Shared Function ReferenceSetsEqual(left As IReadOnlyList(Of SourceElementReference),
                                               right As IReadOnlyList(Of SourceElementReference)) As Boolean
        If left Is Nothing OrElse right Is Nothing OrElse left.Count <> right.Count Then
            Return False
        End If

        Dim leftValues As SourceElementReference() = left.ToArray()
        Dim rightValues As SourceElementReference() = right.ToArray()
        Array.Sort(leftValues, Function(first As SourceElementReference, second As SourceElementReference) ProjectionSectionElementOverride.CompareReferences(first, second))
        Array.Sort(rightValues, Function(first As SourceElementReference, second As SourceElementReference) ProjectionSectionElementOverride.CompareReferences(first, second))

        For index As Integer = 0 To leftValues.Length - 1
            If Not ProjectionSectionElementOverride.FullReferenceEquals(leftValues(index), rightValues(index)) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' True only for element orthographic drawings with at least one reference, all of the two beam
    ''' logical kinds. The Count check matters because All returns True for an empty list.
    ''' </summary>
    Private Shared Function ShouldAutoPresetBeamViews(kind As ProjectionDrawingKind,
                                                      references As IReadOnlyList(Of SourceElementReference)) As Boolean
        Return kind = ProjectionDrawingKind.ElementOrthographic AndAlso
               references IsNot Nothing AndAlso
               references.Count > 0 AndAlso
               references.All(Function(reference) _
                   String.Equals(reference.LogicalKind, "modelBeam", StringComparison.Ordinal) OrElse
                   String.Equals(reference.LogicalKind, "modelSiteMonolitBeams", StringComparison.Ordinal))
    End Function


End Class
