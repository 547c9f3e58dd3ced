' Handles the form's sheet-layout commands and its view-editor events: refreshing from the model,
' applying or fitting the layout, auto-sizing the page, building the plan-and-sections or beam-row
' preset, restoring ordinary views and committing view drags. Each command first runs a series of
' guards. These reject annotation-basis mutation, require a session, and in most commands also
' require a current source and no pending selection. The command then captures draft settings,
' builds a candidate session, asks the renderer for settings and commits them against a
' sourceRevision value read earlier. Status text is either a success message or the document
' warnings joined by spaces, and exceptions become error statuses. Editor event handlers cancel
' their event args with an ErrorMessage while annotation input or drafts are pending, and the link
' handlers pass the work to ProjectionViewLinkReconciler with ResolveLabViewOrigins.
Option Strict On

Partial Friend NotInheritable Class ProjectionDrawingLabForm
    Inherits Form

    ''' <summary>
    ''' Returns False with diagnostic left Nothing when the drawing simply does not qualify. It sets
    ''' diagnostic when the row lookup throws or finds no rows. This lets a caller tell "not
    ''' applicable" apart from "failed". On success, candidate is changed in place, and rendering
    ''' and committing are left to the caller.
    ''' </summary>
    Private Function TryApplyFreshBeamRowPreset(candidate As DrawingCore.ProjectionDrawingSession,
                                               renderSpec As DrawingCore.SheetRenderSpec,
                                               ByRef diagnostic As String) As Boolean
        ' diagnostic is ByRef, so it is reset first; otherwise a message from an earlier call
        ' could leak into a non-qualifying result.
        diagnostic = Nothing
        Dim settings = candidate.CaptureSettings()
        If settings.Kind <> DrawingCore.ProjectionDrawingKind.ElementOrthographic Then Return False
        Dim capture = candidate.GetEffectiveCapture()
        ' A single element, or any element whose LogicalKind is not exactly "modelBeam" (ordinal
        ' comparison), disqualifies the drawing without a diagnostic. ApplyPlanAndSections uses
        ' the same test to pick its beam-row branch.
        If capture.Elements.Count <= 1 _
            OrElse capture.Elements.Any(
                Function(elementValue)
                    Return Not String.Equals(elementValue.Reference.LogicalKind, "modelBeam", StringComparison.Ordinal)
                End Function) Then
            Return False
        End If
        ' Row eligibility depends on the front view's SectionElements as well as on the captured
        ' elements.
        Dim front = settings.ViewSettings(DrawingCore.ProjectionKind.Front)
        Dim eligibleRows As IReadOnlyList(Of Integer)
        ' Lookup exceptions are turned into the diagnostic instead of propagating to the caller.
        Try
            eligibleRows = DrawingCore.BeamRowSectionGeometryBuilder.GetEligibleRows(
                capture.Elements,
                front.SectionElements)
        Catch ex As Exception
            diagnostic = ex.Message
            Return False
        End Try
        If eligibleRows.Count = 0 Then
            diagnostic = "Для выбранных балок не найден доступный ряд."
            Return False
        End If
        candidate.ApplySettings(renderer.CreateBeamRowAndSectionsSettings(
                                    candidate,
                                    DefaultBeamRowNumber(eligibleRows),
                                    renderSpec))
        Return True
    End Function

    ''' <summary>
    ''' Picks the eligible row nearest zero and breaks ties toward the smaller value. Example: rows
    ''' {3, -2, 2, -2} become distinct {3, -2, 2} with absolute values 3, 2, 2; -2 and 2 tie, and
    ''' ThenBy picks -2. Widening to Long before Math.Abs avoids the OverflowException that Math.Abs
    ''' raises for Integer.MinValue. Throws on Nothing or on an empty sequence.
    ''' </summary>
    Private Shared Function DefaultBeamRowNumber(rows As IEnumerable(Of Integer)) As Integer
        If rows Is Nothing Then Throw New ArgumentNullException("rows")
        Dim values = rows.Distinct().ToArray()
        If values.Length = 0 _
            Then Throw New InvalidOperationException("Для выбранных балок не найден доступный ряд.")
        Return values.OrderBy(Function(value) Math.Abs(CLng(value))).ThenBy(Function(value) value).First()
    End Function

    ''' <summary>
    ''' Yields the eligible row numbers for the front view, or an empty list with a reason. The
    ''' reason is String.Empty only when the rows were computed. Checks run in order: no session,
    ''' changing or stale source, pending selection. A lookup exception becomes the reason instead
    ''' of escaping.
    ''' </summary>
    Private Function CurrentBeamRowAvailability(front As DrawingCore.ProjectionViewSettings) As ProjectionBeamRowAvailability
        If front Is Nothing Then Throw New ArgumentNullException("front")
        If session Is Nothing Then
            Return New ProjectionBeamRowAvailability(Array.Empty(Of Integer)(), "Сначала примените выбор моделей.")
        End If
        If sourceUpdating OrElse session.Freshness <> DrawingCore.AssociationFreshness.Current Then
            Return New ProjectionBeamRowAvailability(Array.Empty(Of Integer)(), "Источник изменён. Сначала обновите лист.")
        End If
        If pendingSelection Then
            Return New ProjectionBeamRowAvailability(Array.Empty(Of Integer)(), "Сначала примените ожидающие изменения выбора.")
        End If
        Try
            Dim rows = DrawingCore.BeamRowSectionGeometryBuilder.GetEligibleRows(
                session.GetEffectiveCapture().Elements,
                front.SectionElements)
            Return New ProjectionBeamRowAvailability(rows, String.Empty)
        Catch ex As Exception
            Return New ProjectionBeamRowAvailability(Array.Empty(Of Integer)(), ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Without a session there is nothing to refresh, so this falls through to ApplySelection,
    ''' which creates the first sheet.
    ''' </summary>
    Private Sub RefreshSource()
        If RejectAnnotationBasisMutation(False) Then Return
        If session Is Nothing Then
            ApplySelection()
            Return
        End If
        ' Pending selection or settings would be silently discarded by a recapture, so the refresh
        ' is refused.
        If pendingSelection OrElse pendingSettings Then
            SetStatus("Сначала примените ожидающие изменения выбора.", True)
            Return
        End If
        Try
            RefreshSourceCore()
            ' result is the form field set during the commit, so the error flag reflects the newly
            ' committed document.
            SetStatus("Связанный лист обновлён из модели.", Not result.Document.IsValid)
        Catch ex As Exception
            ' After a failed refresh the session is marked source-changed, the editor's source
            ' frame is cleared and publish state is recomputed, so the old sheet is no longer
            ' presented as current.
            session.MarkSourceChanged()
            viewsEditor.SetSourceFrame(Nothing)
            UpdatePublishState()
            SetStatus(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Recaptures the model using the draft's scope, kind and references but the existing capture's
    ''' Frame, so the sheet keeps its coordinate frame. Existing annotations carry over to the new
    ''' candidate.
    ''' </summary>
    Private Sub RefreshSourceCore()
        If session Is Nothing Then Throw New InvalidOperationException("Лист ещё не сформирован.")
        If pendingSelection OrElse pendingSettings _
            Then Throw New InvalidOperationException("Сначала примените ожидающие изменения выбора.")
        Dim draft = session.CaptureSettings()
        ' The revision is read before capturing, so a source change during the capture is caught
        ' by EnsureStableCapture before any rendering.
        Dim revision = sourceRevision
        Dim capture = source.Capture(
            draft.Scope,
            session.SourceCapture.Frame,
            draft.Kind,
            draft.References)
        EnsureStableCapture(revision)
        Dim candidate = CreateSessionCandidate(
            capture,
            draft,
            session.Annotations,
            False)
        ' Renders with the format already held in pageFormatValue, not the selector's current
        ' choice, because a refresh does not change the page format.
        Dim analysis = renderer.Build(candidate, RenderSpecForFormat(pageFormatValue))
        CommitAfterGenerationCheck(candidate, analysis, revision, False)
    End Sub

    ''' <summary>
    ''' Commits the editor's draft as is (all override arguments Nothing) with the page format
    ''' picked in the selector.
    ''' </summary>
    Private Sub ApplyLayout()
        If session Is Nothing OrElse RejectAnnotationBasisMutation(False) Then Return
        Try
            Dim settings = CaptureDraftSettings(Nothing, Nothing, Nothing, Nothing, Nothing)
            BuildAndCommitSettings(settings,
                                   sourceRevision,
                                   SelectedPageFormat())
            SetStatus(If(result.Document.IsValid, "Параметры листа применены.", String.Join(" ", result.Document.Warnings)), Not result.Document.IsValid)
        Catch ex As Exception
            SetStatus(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the current capture and annotations and passes the session's stale state to the
    ''' candidate. Unlike the presets, fitting is not blocked on a stale source. The renderer
    ''' computes settings that fit the views and overall dimensions into the selected format.
    ''' </summary>
    Private Sub FitDrawing()
        If session Is Nothing OrElse RejectAnnotationBasisMutation(False) Then Return
        Try
            Dim draft = CaptureDraftSettings(Nothing, Nothing, Nothing, Nothing, Nothing)
            Dim format = SelectedPageFormat()
            Dim candidate = CreateSessionCandidate(
                session.SourceCapture,
                draft,
                session.Annotations,
                session.Freshness = DrawingCore.AssociationFreshness.Stale)
            Dim settings = renderer.CreateFittedSettings(
                candidate,
                RenderSpecForFormat(format))
            BuildAndCommitSettings(settings,
                                   sourceRevision,
                                   format)
            SetStatus(If(result.Document.IsValid, "Виды и габаритные размеры вписаны в лист.", String.Join(" ", result.Document.Warnings)), Not result.Document.IsValid)
        Catch ex As Exception
            SetStatus(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' The renderer picks a page format starting from pageFormatValue, and the commit uses the
    ''' format it returns. The local result shadows the form field, so the status reads Me.result.
    ''' By then pageFormatValue holds the chosen format, which is why its caption is shown.
    ''' </summary>
    Private Sub AutoSizeDrawing()
        If session Is Nothing OrElse RejectAnnotationBasisMutation(False) Then Return
        Try
            Dim draft = CaptureDraftSettings(Nothing, Nothing, Nothing, Nothing, Nothing)
            Dim candidate = CreateSessionCandidate(
                session.SourceCapture,
                draft,
                session.Annotations,
                session.Freshness = DrawingCore.AssociationFreshness.Stale)
            Dim result = renderer.CreateAutoSizedSettings(
                candidate,
                RenderSpecForFormat(SelectedPageFormat()),
                pageFormatValue)
            BuildAndCommitSettings(result.Settings,
                                   sourceRevision,
                                   result.PageFormat)
            SetStatus(
                If(Me.result.Document.IsValid,
                   "Выбран формат " & pageFormatValue.FormatCaption & ". Масштаб сохранён.",
                   String.Join(" ", Me.result.Document.Warnings)),
                Not Me.result.Document.IsValid)
        Catch ex As Exception
            SetStatus(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a preset and then auto-sizes it. If the front view is already in BeamRowSectionOnly
    ''' mode with a row, that row is reused. Otherwise a drawing of several beams gets the beam-row
    ''' preset at the default row. Anything else gets the plan-and-sections preset.
    ''' </summary>
    Private Sub ApplyPlanAndSections()
        If IsDisposed OrElse Disposing OrElse RejectAnnotationBasisMutation(False) Then Return
        Try
            If session Is Nothing _
                Then Throw New InvalidOperationException("Сначала примените выбор.")
            If sourceUpdating OrElse session.Freshness <> DrawingCore.AssociationFreshness.Current _
                Then Throw New InvalidOperationException("Источник изменён. Сначала обновите лист.")
            If pendingSelection Then Throw New InvalidOperationException("Сначала примените ожидающие изменения выбора.")
            Dim revision = sourceRevision
            Dim draft = CaptureDraftSettings(Nothing, Nothing, Nothing, Nothing, Nothing)
            ' A view whose ViewId differs from the canonical id for its projection kind is treated
            ' as an added view, and the preset is refused while any exists.
            If draft.Views.Any(
                Function(view) Not String.Equals(view.ViewId,
                                                 DrawingCore.SheetViewIdentity.CanonicalId(view.View),
                                                 StringComparison.Ordinal)) _
                Then Throw New InvalidOperationException("Пресет сечений недоступен, пока добавлены дополнительные виды.")
            Dim candidate = CreateSessionCandidate(
                session.SourceCapture,
                draft,
                session.Annotations,
                False)
            Dim format = RenderSpecForFormat(SelectedPageFormat())
            Dim front = draft.ViewSettings(DrawingCore.ProjectionKind.Front)
            Dim listedSettings As DrawingCore.ProjectionDrawingSettings
            If front.SectionMode = DrawingCore.ProjectionSectionMode.BeamRowSectionOnly _
                AndAlso front.BeamRowNumber.HasValue Then
                listedSettings = renderer.CreateBeamRowAndSectionsSettings(
                    candidate,
                    front.BeamRowNumber.Value,
                    format)
            Else
                Dim capture = candidate.GetEffectiveCapture()
                Const modelBeamKind = "modelBeam"
                ' Same beam-only test as TryApplyFreshBeamRowPreset: more than one element, all
                ' with LogicalKind "modelBeam".
                Dim beamOnly As Boolean = capture.Elements.Count > 1 AndAlso
                    capture.Elements.All(
                        Function(elementValue)
                            Return String.Equals(
                                elementValue.Reference.LogicalKind,
                                modelBeamKind,
                                StringComparison.Ordinal)
                        End Function)
                If beamOnly Then
                    Dim eligibleRows = DrawingCore.BeamRowSectionGeometryBuilder.GetEligibleRows(
                        capture.Elements,
                        front.SectionElements)
                    ' Unlike TryApplyFreshBeamRowPreset, an empty row list here throws from
                    ' DefaultBeamRowNumber, and that message becomes the status.
                    Dim defaultRow = DefaultBeamRowNumber(eligibleRows)
                    listedSettings = renderer.CreateBeamRowAndSectionsSettings(
                        candidate,
                        defaultRow,
                        format)
                Else
                    listedSettings = renderer.CreatePlanAndSectionsSettings(
                        candidate,
                        format)
                End If
            End If
            ' The preset is applied to the candidate before auto-sizing, so page-format selection
            ' measures the preset layout rather than the draft.
            candidate.ApplySettings(listedSettings)
            Dim fitted = renderer.CreateAutoSizedSettings(
                candidate,
                format)
            ' The revision check comes after all renderer work and just before the commit, so any
            ' source change during building aborts it.
            EnsureStableCapture(revision)
            BuildAndCommitSettings(
                fitted.Settings,
                revision,
                fitted.PageFormat)
            SetStatus(
                If(result.Document.IsValid,
                   "План и два сечения сформированы; выбран формат " & Me.pageFormatValue.FormatCaption & ".",
                   String.Join(" ", result.Document.Warnings)),
                Not result.Document.IsValid)
        Catch ex As Exception
            SetStatus(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds every draft view at zero paper offset with section mode None and no beam row.
    ''' Hidden mode, local coordinates, hatch, section elements, scale override, designation and cut
    ''' host are kept. Exactly one view must have the id "front", or Single throws and the error is
    ''' shown as the status.
    ''' </summary>
    Private Sub ApplyOrdinaryViews()
        If IsDisposed OrElse Disposing OrElse RejectAnnotationBasisMutation(False) Then Return
        Try
            If session Is Nothing _
                Then Throw New InvalidOperationException("Сначала примените выбор.")
            If sourceUpdating OrElse session.Freshness <> DrawingCore.AssociationFreshness.Current _
                Then Throw New InvalidOperationException("Источник изменён. Сначала обновите лист.")
            If pendingSelection Then Throw New InvalidOperationException("Сначала примените ожидающие изменения выбора.")
            Dim revision = sourceRevision
            Dim draft = CaptureDraftSettings(Nothing, Nothing, Nothing, Nothing, Nothing)
            Dim views As New List(Of DrawingCore.ProjectionViewSettings)()
            Dim draftViews = draft.Views
            Dim front = draftViews.Single(
                Function(item) String.Equals(item.ViewId, "front", StringComparison.Ordinal))
            ' The reference scale is the front view's override when set, otherwise the global
            ' scale input.
            Dim canonicalScale As Double = If(
                front.ScaleDenominatorOverride.HasValue,
                front.ScaleDenominatorOverride.Value,
                Convert.ToDouble(scaleInput.Value))
            For Each view In draftViews
                ' The relation flag is kept on for every view of a non-element drawing, but only
                ' on the Top view of an element orthographic drawing.
                Dim allowsRelation = draft.Kind <> DrawingCore.ProjectionDrawingKind.ElementOrthographic _
                    OrElse view.View = DrawingCore.ProjectionKind.Top
                Dim viewScale As Double = If(
                    view.ScaleDenominatorOverride.HasValue,
                    view.ScaleDenominatorOverride.Value,
                    Convert.ToDouble(scaleInput.Value))
                ' The flag after the scale override is set only for non-front views of non-element
                ' drawings whose effective scale matches the front's within 1e-9. Example: input
                ' 50 and no front override; a side view overriding to 50 gets True, while one
                ' overriding to 100 gets False.
                views.Add(
                    New DrawingCore.ProjectionViewSettings(
                        view.ViewId,
                        view.View,
                        allowsRelation,
                        New DrawingCore.PaperPoint2(0.0, 0.0),
                        view.HiddenMode,
                        DrawingCore.ProjectionSectionMode.None,
                        view.LocalCoordinateMetres,
                        view.SectionHatch,
                        view.SectionElements,
                        view.ScaleDenominatorOverride,
                        draft.Kind <> DrawingCore.ProjectionDrawingKind.ElementOrthographic _
                            AndAlso view.View <> DrawingCore.ProjectionKind.Front _
                            AndAlso Math.Abs(viewScale - canonicalScale) < 0.000000001,
                        Nothing,
                        view.SectionDesignation,
                        view.SectionCutHostViewId))
            Next
            ' The rebuilt views go in as the views argument so that the other draft settings still
            ' come from the editor.
            Dim reset = CaptureDraftSettings(Nothing, Nothing, views, Nothing, Nothing)
            EnsureStableCapture(revision)
            BuildAndCommitSettings(reset, revision, SelectedPageFormat())
            SetStatus(If(result.Document.IsValid, "Обычные виды восстановлены.", String.Join(" ", result.Document.Warnings)), Not result.Document.IsValid)
        Catch ex As Exception
            SetStatus(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' A drag whose X and Y deltas are both under 1e-9 paper units counts as a click: it only
    ''' selects the view and skips any rebuild. A real move also requires no pending settings. The
    ''' move plan starts from the session's committed settings rather than the editor draft.
    ''' </summary>
    Private Sub PreviewViewDragCommitted(sender As Object, e As ProjectionViewDragEventArgs)
        If e Is Nothing OrElse IsDisposed OrElse Disposing OrElse RejectAnnotationBasisMutation(False) Then Return
        If Math.Abs(e.DeltaPaperX) < 0.000000001 AndAlso Math.Abs(e.DeltaPaperY) < 0.000000001 Then
            viewsEditor.SelectViewById(e.ViewId)
            Return
        End If
        Try
            If session Is Nothing _
                Then Throw New InvalidOperationException("Сначала примените выбор.")
            If pendingSelection _
                Then Throw New InvalidOperationException("Сначала примените ожидающие изменения выбора.")
            If pendingSettings _
                Then Throw New InvalidOperationException("Сначала примените изменения видов или листа.")
            If sourceUpdating OrElse session.Freshness <> DrawingCore.AssociationFreshness.Current _
                Then Throw New InvalidOperationException("Источник изменён. Сначала обновите лист.")
            Dim revision = sourceRevision
            Dim settings = DrawingCore.ProjectionViewLinkPolicy.CreateDragPlanById(
                session.CaptureSettings(),
                e.ViewId,
                e.DeltaPaperX,
                e.DeltaPaperY)
            BuildAndCommitDraggedViewSettings(settings, revision)
            ' The dragged view is selected again after the commit so the selection stays on the
            ' view that moved.
            viewsEditor.SelectViewById(e.ViewId)
            SetStatus(If(result.Document.IsValid, "Положение вида изменено.", String.Join(" ", result.Document.Warnings)), Not result.Document.IsValid)
        Catch ex As Exception
            SetStatus(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the same preconditions as PreviewViewDragCommitted before a drag begins, so an invalid
    ''' drag is cancelled up front. When several checks fail, the first one in this order supplies
    ''' the status.
    ''' </summary>
    Private Sub PreviewViewDragStarting(sender As Object, e As ProjectionViewDragStartingEventArgs)
        If e Is Nothing Then Return
        If RejectPendingAnnotationInput() Then
            e.Cancel = True
            Return
        End If
        If HasAnnotationDraftChanges Then
            e.Cancel = True
            SetStatus("Сначала примените или отмените изменения аннотаций.", True)
            Return
        End If
        If session Is Nothing Then
            e.Cancel = True
            SetStatus("Сначала примените выбор.", True)
        ElseIf pendingSelection Then
            e.Cancel = True
            SetStatus("Сначала примените ожидающие изменения выбора.", True)
        ElseIf pendingSettings Then
            e.Cancel = True
            SetStatus("Сначала примените изменения видов или листа.", True)
        ElseIf sourceUpdating OrElse session.Freshness <> DrawingCore.AssociationFreshness.Current Then
            e.Cancel = True
            SetStatus("Источник изменён. Сначала обновите лист.", True)
        End If
    End Sub

    ''' <summary>
    ''' Snapshots the editor's draft views with both link-related flags (the third argument and the
    ''' one after the scale override) set to False. It then reconciles the current views against
    ''' that snapshot at the unchanged global scale and hands back the reconciled copy of the
    ''' toggled view. A missing session or result cancels the change without a message.
    ''' </summary>
    Private Sub ViewsLinkToggleRequested(sender As Object, e As ProjectionViewLinkToggleEventArgs)
        If e Is Nothing Then Return
        If RejectPendingAnnotationInput() Then
            e.Cancel = True
            e.ErrorMessage = "Сначала примените или сбросьте ввод аннотации."
            SetStatus(e.ErrorMessage, True)
            Return
        End If
        If HasAnnotationDraftChanges Then
            e.Cancel = True
            e.ErrorMessage = "Сначала примените или отмените изменения аннотаций."
            SetStatus(e.ErrorMessage, True)
            Return
        End If
        If session Is Nothing OrElse result Is Nothing Then
            e.Cancel = True
            Return
        End If
        Try
            Dim currentViews = viewsEditor.DraftViews
            Dim currentSnapshot = currentViews.Select(
                Function(view)
                    Return New DrawingCore.ProjectionViewSettings(
                        view.ViewId,
                        view.View,
                        False,
                        view.PaperOffset,
                        view.HiddenMode,
                        view.SectionMode,
                        view.LocalCoordinateMetres,
                        view.SectionHatch,
                        view.SectionElements,
                        view.ScaleDenominatorOverride,
                        False,
                        view.BeamRowNumber,
                        view.SectionDesignation,
                        view.SectionCutHostViewId)
                End Function).ToArray()
            Dim candidate = ProjectionViewLinkReconciler.ReconcileById(
                currentViews,
                viewsEditor.GlobalScaleDenominator,
                currentSnapshot,
                viewsEditor.GlobalScaleDenominator,
                AddressOf ResolveLabViewOrigins)
            ' Single throws when the toggled id is absent or duplicated; the catch turns that into
            ' a cancellation with the message.
            e.ReplacementView = candidate.Single(
                Function(view) String.Equals(view.ViewId, e.CurrentView.ViewId, StringComparison.Ordinal))
        Catch ex As Exception
            e.Cancel = True
            e.ErrorMessage = ex.Message
            SetStatus(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Lets the reconciler resolve the editor's proposed view change against the current views,
    ''' with both global scales and ResolveLabViewOrigins for origins. The annotation rejections
    ''' here set ErrorMessage but not the status line, unlike the toggle handler.
    ''' </summary>
    Private Sub ViewsImplicitLinkBreakRequested(sender As Object, e As ProjectionViewImplicitUnlinkEventArgs)
        If e Is Nothing Then Return
        If RejectPendingAnnotationInput() Then
            e.Cancel = True
            e.ErrorMessage = "Сначала примените или сбросьте ввод аннотации."
            Return
        End If
        If HasAnnotationDraftChanges Then
            e.Cancel = True
            e.ErrorMessage = "Сначала примените или отмените изменения аннотаций."
            Return
        End If
        If session Is Nothing OrElse result Is Nothing Then
            e.Cancel = True
            Return
        End If
        Try
            e.ReplacementViews = ProjectionViewLinkReconciler.ReconcileById(
                e.CurrentViews,
                e.CurrentGlobalScale,
                e.CandidateViews,
                e.CandidateGlobalScale,
                AddressOf ResolveLabViewOrigins)
        Catch ex As Exception
            e.Cancel = True
            e.ErrorMessage = ex.Message
            SetStatus(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' After the annotation checks, additions are allowed without further checks. Removals need a
    ''' session, and the view must not be referenced by any annotation or dimension group.
    ''' </summary>
    Private Sub ViewsCollectionChangeRequested(sender As Object, e As ProjectionViewCollectionChangeEventArgs)
        If e Is Nothing Then Return
        If RejectPendingAnnotationInput() Then
            e.Cancel = True
            e.ErrorMessage = "Сначала примените или сбросьте ввод аннотации."
            Return
        End If
        If HasAnnotationDraftChanges Then
            e.Cancel = True
            e.ErrorMessage = "Сначала примените или отмените изменения аннотаций."
            Return
        End If
        If Not e.IsRemoval Then Return
        If session Is Nothing Then
            e.Cancel = True
            e.ErrorMessage = "Сначала примените выбор."
            SetStatus(e.ErrorMessage, True)
            Return
        End If
        ' Blocks removing a view that annotations still point to, since those annotations would be
        ' left referring to a missing view.
        If AnnotationDocumentUsesView(session.Annotations, e.ViewId) Then
            e.Cancel = True
            e.ErrorMessage = "Вид используется аннотациями или группой размеров."
            SetStatus(e.ErrorMessage, True)
        End If
    End Sub

    ''' <summary>
    ''' A view counts as used when its id, compared ordinally, is the view of a dimension, a
    ''' leader, a level mark or a dimension group (anchor witnesses always share their
    ''' annotation's view). annotations must not be Nothing.
    ''' </summary>
    Private Shared Function AnnotationDocumentUsesView(annotations As DrawingCore.ProjectionAnnotationDocument,
                                                       viewId As String) As Boolean
        Return annotations.Dimensions.Any(
                Function(item)
                    Return String.Equals(item.ViewId, viewId, StringComparison.Ordinal)
                End Function) _
            OrElse annotations.Leaders.Any(
                Function(item)
                    Return String.Equals(item.ViewId, viewId, StringComparison.Ordinal)
                End Function) _
            OrElse annotations.LevelMarks.Any(
                Function(item)
                    Return String.Equals(item.ViewId, viewId, StringComparison.Ordinal)
                End Function) _
            OrElse annotations.DimensionGroups.Any(
                Function(group)
                    Return String.Equals(group.ViewId, viewId, StringComparison.Ordinal)
                End Function)
    End Function

End Class
