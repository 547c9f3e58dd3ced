' Connects the annotation tool palette to the annotation editing workspace, and keeps the
' source-selection controls (bridge, drawing kind, selection mode, element tree, page and plan
' options) matched to the committed session settings. A palette command enters through
' BeginAnnotationPaletteCommand. It checks the lab state and opens the workspace through
' BeginAnnotationEditing when needed. It then switches to the annotation tab and runs the command.
' If the command is not handled, it restores the tab, the focus and any workspace it opened.
' Workspace events arrive at handlers that end in UpdateAnnotationPaletteState, which recomputes
' every button's state. The synchronizing flag keeps the change handlers from reacting while code
' fills controls.
Imports DalvaTec.DrawingCore

Partial Friend NotInheritable Class ProjectionDrawingLabForm
    Inherits Form

#Region "Fields"

#End Region

#Region "Annotation palette"

    ''' <summary>
    ''' Returns True only when the command was handled. SelectTool acts only on an already open
    ''' properties control and skips the lab-state checks. Every other command needs current lab
    ''' state. It also records the preferred view, tab and focus before anything opens, so a failure
    ''' can put them back.
    ''' </summary>
    Friend Function BeginAnnotationPaletteCommand(ByVal command As ProjectionAnnotationPaletteCommand) As Boolean
        ' Rejects undefined values, such as an arbitrary integer cast to the enum, before any UI
        ' state changes.
        If Not [Enum].IsDefined(GetType(ProjectionAnnotationPaletteCommand), command) Then Return False
        If command = ProjectionAnnotationPaletteCommand.SelectTool Then
            If annotationProperties Is Nothing Then Return False
            Dim handled = annotationProperties.TryExecutePaletteCommand(command)
            UpdateAnnotationPaletteState()
            Return handled
        End If
        If Not AnnotationPaletteLabStateAvailable() Then
            SetStatus("Сначала примените изменения и обновите связанный лист.", True)
            UpdateAnnotationPaletteState()
            Return False
        End If
        ' True when no editor is open at entry. BeginAnnotationEditing below will then create one,
        ' and any later failure must close it again.
        Dim reopenViaPalette = annotationProperties Is Nothing
        ' Captured before editing begins so it can be pushed into a newly opened properties
        ' control further down.
        Dim paletteSelectedViewId = PreferredAnnotationPaletteViewId()
        Dim originalTab = tabs.SelectedTab
        Dim originalFocus = FocusedAnnotationPaletteControl()
        If Not reopenViaPalette Then
            ' An element pick in progress, or pending state that refuses replacement, blocks the
            ' command until the user finishes or cancels it.
            If annotationProperties.PickStage <> ProjectionElementPickStage.None OrElse
               Not annotationProperties.TryAllowPaletteCommandStateReplacement(command) Then
                UpdateAnnotationPaletteState()
                Return False
            End If
        End If
        ' Checked before opening the workspace, so a disabled or sectioned view does not cause a
        ' workspace to be opened and then closed.
        If IsViewBoundPaletteCommand(command) AndAlso
           Not AnnotationPaletteViewIsEligible(paletteSelectedViewId) Then
            SetStatus("Команда аннотации недоступна для отключённого вида или сечения.", True)
            UpdateAnnotationPaletteState()
            Return False
        End If
        ' Only an editor that was already open can be asked. A freshly opened one is checked
        ' implicitly when the command runs.
        If Not reopenViaPalette AndAlso Not annotationProperties.CanExecutePaletteCommand(command) Then
            UpdateAnnotationPaletteState()
            Return False
        End If
        If Not BeginAnnotationEditing() Then
            UpdateAnnotationPaletteState()
            Return False
        End If
        If reopenViaPalette AndAlso Not String.IsNullOrEmpty(paletteSelectedViewId) Then
            annotationProperties.SelectPaletteViewById(paletteSelectedViewId)
        End If
        ' Checked again because, once the workspace is open, eligibility is judged against the
        ' workspace basis views. These can differ from the committed views used by the first
        ' check.
        If IsViewBoundPaletteCommand(command) AndAlso
           Not AnnotationPaletteViewIsEligible(annotationProperties.SelectedPaletteViewId) Then
            ' Passing Not reopenViaPalette as propertiesAlreadyOpen makes only a workspace opened
            ' by this call get closed.
            RestoreAnnotationPaletteCommandFailure(Not reopenViaPalette, originalTab, originalFocus)
            UpdateAnnotationPaletteState()
            Return False
        End If
        Dim handledToolLeaseCommand As Boolean
        ' The tab is switched before the command runs. Any exception becomes a status error, and
        ' the command counts as unhandled, so the rollback below still happens.
        Try
            tabs.SelectedTab = annotationTab
            handledToolLeaseCommand = annotationProperties.TryExecutePaletteCommand(command)
        Catch ex As Exception
            SetStatus(ex.Message, True)
            handledToolLeaseCommand = False
        End Try
        If Not handledToolLeaseCommand Then
            RestoreAnnotationPaletteCommandFailure(Not reopenViaPalette, originalTab, originalFocus)
        End If
        ' A failure while refreshing the palette is reported through TrySetStatus, so it cannot
        ' replace the command's result.
        Try
            UpdateAnnotationPaletteState()
        Catch ex As Exception
            TrySetStatus(ex.Message, True)
        End Try
        Return handledToolLeaseCommand
    End Function

    ''' <summary>
    ''' Undoes the visible side effects of a failed command. A workspace is closed, with the
    ''' committed preview shown again, only when it was opened by the failed call. The tab is
    ''' restored only if it still exists. Focus is restored only to a control that is not disposed
    ''' and can take focus.
    ''' </summary>
    Private Sub RestoreAnnotationPaletteCommandFailure(
        ByVal propertiesAlreadyOpen As Boolean,
        ByVal originalTab As TabPage,
        ByVal originalFocus As Control)
        If Not propertiesAlreadyOpen AndAlso annotationWorkspace IsNot Nothing Then
            CloseAnnotationWorkspace(True)
        End If
        If originalTab IsNot Nothing AndAlso tabs.TabPages.Contains(originalTab) Then
            tabs.SelectedTab = originalTab
        End If
        If originalFocus IsNot Nothing AndAlso Not originalFocus.IsDisposed AndAlso
            originalFocus.CanFocus Then
            originalFocus.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Follows the ActiveControl chain through nested ContainerControls to the innermost focused
    ''' control. For example, form to split container to text box returns the text box. Returns
    ''' Nothing when the form has no active control.
    ''' </summary>
    Private Function FocusedAnnotationPaletteControl() As Control
        Dim focused = ActiveControl
        Dim container = TryCast(focused, ContainerControl)
        While container?.ActiveControl IsNot Nothing
            focused = container.ActiveControl
            container = TryCast(focused, ContainerControl)
        End While
        Return focused
    End Function

    Private Sub AnnotationPaletteViewChanged(ByVal sender As Object, ByVal e As EventArgs)
        UpdateAnnotationPaletteState()
    End Sub

    ''' <summary>
    ''' Lab state is usable only when all of these hold: a session and a result exist, no source
    ''' update is running, no selection or settings change is waiting to be applied, and the
    ''' association is Current.
    ''' </summary>
    Private Function AnnotationPaletteLabStateAvailable() As Boolean
        Return session IsNot Nothing AndAlso result IsNot Nothing AndAlso Not sourceUpdating AndAlso
            Not pendingSelection AndAlso Not pendingSettings AndAlso
            session.Freshness = AssociationFreshness.Current
    End Function

    ''' <summary>
    ''' Priority order: the view already chosen in the properties control, then the preview's
    ''' selected view, then the views editor's active view (only while that editor is enabled).
    ''' Returns Nothing when none applies.
    ''' </summary>
    Private Function PreferredAnnotationPaletteViewId() As String
        If annotationProperties IsNot Nothing AndAlso
            Not String.IsNullOrEmpty(annotationProperties.SelectedPaletteViewId) Then
            Return annotationProperties.SelectedPaletteViewId
        End If
        If Not String.IsNullOrEmpty(preview.SelectedViewId) Then Return preview.SelectedViewId
        If viewsEditor.Enabled Then Return viewsEditor.ActiveViewId
        Return Nothing
    End Function

    ''' <summary>
    ''' Two stages. With a session, the view must exist and be enabled in the committed capture
    ''' settings. Then, in the working set (an open, uncompleted workspace's basis, otherwise the
    ''' committed settings), it must be enabled with section mode None or SectionOnly. So a view
    ''' enabled only in a workspace draft is still rejected.
    ''' </summary>
    Private Function AnnotationPaletteViewIsEligible(ByVal viewId As String) As Boolean
        If String.IsNullOrEmpty(viewId) Then Return False
        If session IsNot Nothing Then
            Dim committedCaptureView = session.CaptureSettings().Views.FirstOrDefault(
            Function(captureView As ProjectionViewSettings) captureView IsNot Nothing AndAlso
                String.Equals(captureView.ViewId, viewId, StringComparison.Ordinal))
            If committedCaptureView Is Nothing OrElse Not committedCaptureView.Enabled Then Return False
        End If
        Dim views As IReadOnlyList(Of ProjectionViewSettings)
        ' A completed workspace no longer counts, so the committed settings are used instead.
        If annotationWorkspace IsNot Nothing AndAlso Not annotationWorkspace.IsCompleted Then
            views = annotationWorkspace.Basis.Settings.Views
        ElseIf session IsNot Nothing Then
            views = session.CaptureSettings().Views
        Else
            Return False
        End If
        Dim view = views.FirstOrDefault(
        Function(candidate As ProjectionViewSettings) candidate IsNot Nothing AndAlso
                String.Equals(candidate.ViewId, viewId, StringComparison.Ordinal))
        Return view IsNot Nothing AndAlso view.Enabled AndAlso
            (view.SectionMode = ProjectionSectionMode.None OrElse
             view.SectionMode = ProjectionSectionMode.SectionOnly)
    End Function

    ''' <summary>
    ''' Only these three commands need a target view. All others ignore view eligibility.
    ''' </summary>
    Private Shared Function IsViewBoundPaletteCommand(ByVal command As ProjectionAnnotationPaletteCommand) As Boolean
        Return command = ProjectionAnnotationPaletteCommand.LinearDimension OrElse
            command = ProjectionAnnotationPaletteCommand.Leader OrElse
            command = ProjectionAnnotationPaletteCommand.LevelMark
    End Function

    ''' <summary>
    ''' Sets enabled and pressed for every command value. SelectTool needs an open editor. Other
    ''' commands need usable lab state. Without an editor, everything except Undo and Redo is
    ''' allowed. With an editor, the editor decides. View-bound commands additionally need an
    ''' eligible preferred view.
    ''' </summary>
    Private Sub UpdateAnnotationPaletteState()
        If AnnotationToolPalette Is Nothing OrElse AnnotationToolPalette.IsDisposed Then Return

        Dim stateAvailable = AnnotationPaletteLabStateAvailable()
        Dim activeCommand = ProjectionAnnotationPaletteCommand.SelectTool
        Dim automaticDimensionsEnabled = False
        If annotationProperties IsNot Nothing Then
            activeCommand = annotationProperties.ActivePaletteCommand
            automaticDimensionsEnabled = annotationProperties.Draft.ShowAutomaticDimensions
        ElseIf session IsNot Nothing Then
            automaticDimensionsEnabled = session.Annotations.ShowAutomaticDimensions
        End If

        ' Enumerating all enum values means a newly added command still receives a state here.
        For Each command As ProjectionAnnotationPaletteCommand In [Enum].GetValues(GetType(ProjectionAnnotationPaletteCommand)) _
        .Cast(Of ProjectionAnnotationPaletteCommand)()
            Dim enabled As Boolean
            If command = ProjectionAnnotationPaletteCommand.SelectTool Then
                enabled = annotationProperties IsNot Nothing
            ElseIf Not stateAvailable Then
                enabled = False
            ElseIf annotationProperties Is Nothing Then
                enabled = command <> ProjectionAnnotationPaletteCommand.Undo AndAlso
                command <> ProjectionAnnotationPaletteCommand.Redo
            Else
                enabled = annotationProperties.CanExecutePaletteCommand(command)
            End If
            If enabled AndAlso IsViewBoundPaletteCommand(command) Then
                enabled = AnnotationPaletteViewIsEligible(PreferredAnnotationPaletteViewId())
            End If
            Dim isActiveCommand = command = activeCommand
            ' AutomaticDimensions is shown as a toggle, not as the active tool. Its pressed state
            ' follows the draft flag while editing, otherwise the committed session annotations,
            ' and otherwise stays off.
            If command = ProjectionAnnotationPaletteCommand.AutomaticDimensions Then
                isActiveCommand = automaticDimensionsEnabled
            End If
            AnnotationToolPalette.SetCommandState(command, enabled, isActiveCommand)
        Next
    End Sub

    ''' <summary>
    ''' Order matters: the preview picks up the candidate result first, then the canvas redraws.
    ''' After that, the basis controls update their lock and the palette refreshes.
    ''' </summary>
    Private Sub AnnotationCanvasInvalidated(ByVal sender As Object, ByVal e As EventArgs)
        UpdateAnnotationPreview()
        If annotationCanvas IsNot Nothing Then annotationCanvas.Invalidate()
        UpdateAnnotationBasisControls()
        UpdateAnnotationPaletteState()
    End Sub

    Private Sub AnnotationProjectionPickCancelled(ByVal sender As Object, ByVal e As EventArgs)
        If annotationCanvas IsNot Nothing Then annotationCanvas.CancelProjectionPickVisuals()
        UpdateAnnotationPaletteState()
    End Sub

    Private Sub AnnotationPendingInputChanged(ByVal sender As Object, ByVal e As EventArgs)
        If annotationCanvas IsNot Nothing Then annotationCanvas.Invalidate()
        UpdatePublishState()
        UpdateAnnotationPaletteState()
    End Sub

    ''' <summary>
    ''' Stale snap feedback is cleared so the canvas does not keep showing hits for modes that were
    ''' just switched off.
    ''' </summary>
    Private Sub AnnotationSnapModesChanged(ByVal modes As ProjectionSnapModes)
        If annotationProperties IsNot Nothing Then annotationProperties.ActiveSnapModes = modes
        If annotationCanvas IsNot Nothing Then annotationCanvas.ClearProjectionSnapFeedback()
    End Sub

    Private Sub AnnotationStatusChanged(ByVal sender As Object, ByVal e As ProjectionAnnotationStatusEventArgs)
        If e IsNot Nothing Then SetStatus(e.Message, e.IsError)
    End Sub

    ''' <summary>
    ''' Shows the workspace's preview candidate when one exists and is not disposed, otherwise the
    ''' committed result. SetResult is called only when the reference differs, which avoids needless
    ''' reloads. A Nothing value leaves the preview unchanged.
    ''' </summary>
    Private Sub UpdateAnnotationPreview()
        Dim value = result
        If annotationWorkspace IsNot Nothing Then
            Dim candidate = annotationWorkspace.PreviewCandidate
            If candidate IsNot Nothing AndAlso Not candidate.IsDisposed Then value = candidate.Result
        End If
        If value IsNot Nothing AndAlso Not ReferenceEquals(preview.Result, value) Then
            preview.SetResult(value, True)
        End If
    End Sub

    ''' <summary>
    ''' Snapshots the three fields before cleanup. The committed preview is restored when the caller
    ''' asks for it, or whenever a workspace existed.
    ''' </summary>
    Private Sub CloseAnnotationWorkspace(ByVal showCommittedResult As Boolean)
        Dim properties = annotationProperties
        Dim workspaceCanvas = annotationCanvas
        Dim workspaceValue = annotationWorkspace

        CleanupAnnotationWorkspace(
        workspaceValue,
        properties,
        workspaceCanvas,
        showCommittedResult OrElse workspaceValue IsNot Nothing)
    End Sub

    ''' <summary>
    ''' Each field is cleared only if it still holds the object passed in, so a newer workspace
    ''' assigned in the meantime is kept. Each teardown step has its own Try, so one failure does
    ''' not skip the rest. The order is: detach handlers, restore preview, cancel pick, hide canvas,
    ''' remove from hosts, dispose.
    ''' </summary>
    Private Sub CleanupAnnotationWorkspace(
                                          ByVal workspaceValue As ProjectionAnnotationWorkspace,
                                          ByVal propertiesValue As ProjectionAnnotationPropertiesControl,
                                          ByVal canvasValue As ProjectionAnnotationEditorCanvas,
                                          ByVal restoreCommittedPreview As Boolean)
        If ReferenceEquals(annotationProperties, propertiesValue) Then annotationProperties = Nothing
        If ReferenceEquals(annotationCanvas, canvasValue) Then annotationCanvas = Nothing
        If ReferenceEquals(annotationWorkspace, workspaceValue) Then annotationWorkspace = Nothing

        ' Handlers are detached first so later teardown steps cannot raise events back into this
        ' form.
        If propertiesValue IsNot Nothing Then
            Try
                RemoveHandler propertiesValue.CanvasInvalidated, AddressOf AnnotationCanvasInvalidated
                RemoveHandler propertiesValue.PendingAnnotationInputChanged, AddressOf AnnotationPendingInputChanged
                RemoveHandler propertiesValue.ProjectionPickCancelled, AddressOf AnnotationProjectionPickCancelled
                RemoveHandler propertiesValue.StatusChanged, AddressOf AnnotationStatusChanged
            Catch
            End Try
        End If

        ' The committed result is put back before the editor controls are hidden and disposed.
        If restoreCommittedPreview AndAlso result IsNot Nothing Then
            Try
                preview.SetResult(result, True)
            Catch
            End Try
        End If

        If propertiesValue IsNot Nothing Then
            Try
                propertiesValue.CancelProjectionPick()
            Catch
            End Try
        End If

        If canvasValue IsNot Nothing Then
            Try
                canvasValue.Visible = False
                canvasValue.Enabled = False
            Catch
            End Try
            Try
                canvasValue.CancelInteraction()
            Catch
            End Try
        End If

        If propertiesValue IsNot Nothing Then
            Try
                annotationPropertiesHost.Controls.Remove(propertiesValue)
            Catch
            End Try
        End If
        If canvasValue IsNot Nothing Then
            Try
                canvasHost.Controls.Remove(canvasValue)
            Catch
            End Try
        End If
        ' Disposal comes only after both controls have left their hosts.
        If workspaceValue IsNot Nothing Then
            Try
                workspaceValue.Dispose()
            Catch
            End Try
        End If
        If canvasValue IsNot Nothing Then
            Try
                canvasValue.Dispose()
            Catch
            End Try
        End If
        If propertiesValue IsNot Nothing Then
            Try
                propertiesValue.Dispose()
            Catch
            End Try
        End If
        Try
            UpdateAnnotationBasisControls()
        Catch
        End Try
        ' Runs after the fields are cleared, so the palette shows the no-editor state.
        UpdateAnnotationPaletteState()
        ShowCommittedPreviewIfNoWorkspace()
    End Sub

    ''' <summary>
    ''' The workspace field is checked again between steps. If setting Visible or Enabled leads to a
    ''' workspace being opened, the preview is then not brought in front of it.
    ''' </summary>
    Private Sub ShowCommittedPreviewIfNoWorkspace()
        If annotationWorkspace IsNot Nothing Then Return

        Try
            preview.Visible = True
        Catch
        End Try
        If annotationWorkspace IsNot Nothing Then Return

        Try
            preview.Enabled = True
        Catch
        End Try
        If annotationWorkspace IsNot Nothing Then Return

        Try
            preview.BringToFront()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' True means an open editor refused to let its pending input be replaced.
    ''' </summary>
    Private Function RejectPendingAnnotationInput() As Boolean
        Return annotationProperties IsNot Nothing AndAlso Not annotationProperties.TryAllowEditorStateReplacement()
    End Function

    ''' <summary>
    ''' True means the basis change must be blocked. Either pending input was refused (no status is
    ''' set here), or the draft has unapplied annotation changes. With restoreCommittedControls, the
    ''' controls are reset to committed values so the rejected edit is visibly undone.
    ''' </summary>
    Private Function RejectAnnotationBasisMutation(Optional ByVal restoreCommittedControls As Boolean = False) As Boolean
        If RejectPendingAnnotationInput() Then
            If restoreCommittedControls Then
                RestoreCommittedBasisControls()
                UpdateAnnotationBasisControls()
            End If
            Return True
        End If
        If Not HasAnnotationDraftChanges Then Return False
        If restoreCommittedControls Then
            RestoreCommittedBasisControls()
            UpdateAnnotationBasisControls()
        End If
        SetStatus("Сначала примените или отмените изменения размеров и выносок.", True)
        Return True
    End Function

    ''' <summary>
    ''' Every basis input is locked while the draft has changes. Some also depend on context: the
    ''' element tree needs Selected mode, the module inputs need the A4Modules format, and the plan
    ''' options need the BridgePlan kind.
    ''' </summary>
    Private Sub UpdateAnnotationBasisControls()
        Dim enabled = Not HasAnnotationDraftChanges
        bridgeCombo.Enabled = enabled
        kindCombo.Enabled = enabled
        modeCombo.Enabled = enabled
        elementTree.Enabled = enabled AndAlso SelectedMode() = ProjectionSelectionMode.Selected
        formatInput.Enabled = enabled
        orientationInput.Enabled = enabled
        Dim modulesEnabled = pageFormatValue.Kind = SheetFormatKind.A4Modules
        moduleColumnsInput.Enabled = enabled AndAlso modulesEnabled
        moduleRowsInput.Enabled = enabled AndAlso modulesEnabled
        scaleInput.Enabled = enabled
        originXInput.Enabled = enabled
        originYInput.Enabled = enabled
        hiddenLines.Enabled = enabled
        showBridgeAxis.Enabled = enabled AndAlso SelectedKind() = ProjectionDrawingKind.BridgePlan
        showSupportAxes.Enabled = enabled AndAlso SelectedKind() = ProjectionDrawingKind.BridgePlan
        showSpanChain.Enabled = enabled AndAlso SelectedKind() = ProjectionDrawingKind.BridgePlan
        showAxisLength.Enabled = enabled AndAlso SelectedKind() = ProjectionDrawingKind.BridgePlan
        showSupportAxisElevations.Enabled = enabled AndAlso SelectedKind() = ProjectionDrawingKind.BridgePlan
        ' When unlocked, the views editor's state is recomputed rather than simply enabled.
        If enabled Then UpdateViewsEditorIdentityState() Else viewsEditor.Enabled = False
        UpdatePublishState()
    End Sub

    ''' <summary>
    ''' Fills the basis controls from the committed capture settings while synchronizing is set, so
    ''' the change handlers do not treat the updates as user edits. The page format inputs are taken
    ''' from pageFormatValue, not from the settings.
    ''' </summary>
    Private Sub RestoreCommittedBasisControls()
        If session Is Nothing Then Return

        Dim settings = session.CaptureSettings()
        synchronizing = True
        Try
            ' If no bridge matches the committed scope, the current combo selection stays as it
            ' is.
            For index = 0 To bridgeCombo.Items.Count - 1
                Dim item = TryCast(bridgeCombo.Items(index), SupportDrawingSelection)
                If item IsNot Nothing AndAlso item.Scope.Matches(settings.Scope) Then
                    bridgeCombo.SelectedIndex = index
                    Exit For
                End If
            Next
            ' Relies on item order: index 1 means ElementOrthographic and Selected respectively,
            ' and every other value maps to index 0.
            kindCombo.SelectedIndex = If(settings.Kind = ProjectionDrawingKind.ElementOrthographic, 1, 0)
            modeCombo.SelectedIndex = If(settings.SelectionMode = ProjectionSelectionMode.Selected, 1, 0)
            For Each group As TreeNode In elementTree.Nodes
                For Each child As TreeNode In group.Nodes
                    Dim choice = TryCast(child.Tag, ProjectionElementChoice)
                    child.Checked = choice IsNot Nothing AndAlso
                        settings.References.Any(
                    Function(reference) choice.MatchesReference(reference))
                Next
                ' A group is checked only when it has children and all of them are checked. An
                ' empty group stays unchecked.
                group.Checked = group.Nodes.Count > 0 AndAlso
                    group.Nodes.Cast(Of TreeNode)().All(
                    Function(child As TreeNode) child.Checked)
            Next
            SelectChoiceValue(formatInput, pageFormatValue.Kind)
            SelectChoiceValue(orientationInput, pageFormatValue.Orientation)
            If pageFormatValue.Columns.HasValue Then moduleColumnsInput.Value = pageFormatValue.Columns.Value
            If pageFormatValue.Rows.HasValue Then moduleRowsInput.Value = pageFormatValue.Rows.Value
            scaleInput.Value = DecimalForInput(settings.ScaleDenominator, scaleInput, "масштаб")
            originXInput.Value = DecimalForInput(settings.Origin.X, originXInput, "начало X")
            originYInput.Value = DecimalForInput(settings.Origin.Y, originYInput, "начало Y")
            hiddenLines.Checked = settings.ShowHiddenLines
            showBridgeAxis.Checked = settings.PlanAnnotationOptions.ShowBridgeAxis
            showSupportAxes.Checked = settings.PlanAnnotationOptions.ShowSupportAxes
            showSpanChain.Checked = settings.PlanAnnotationOptions.ShowSpanChain
            showAxisLength.Checked = settings.PlanAnnotationOptions.ShowAxisLength
            showSupportAxisElevations.Checked = settings.PlanAnnotationOptions.ShowSupportAxisElevations
        Finally
            synchronizing = False
        End Try
        ' Loaded after synchronizing is cleared. The source frame is passed only when no update is
        ' running and the association is Current, otherwise Nothing.
        viewsEditor.LoadDraftById(settings.Kind,
                                  settings.Views,
                                  ProjectionViewsEditorControl.EffectiveElementChoices(settings, choices),
                                  If(sourceUpdating OrElse session.Freshness <> AssociationFreshness.Current,
                                     Nothing,
                                     session.SourceCapture.Frame),
                                  settings.ScaleDenominator,
                                  AddressOf CurrentBeamRowAvailability)
        SyncPlanLayerControls(settings, True)
    End Sub

    ''' <summary>
    ''' Refills the bridge list from the source. Selects the first item whose scope matches the
    ''' preferred one, else the first item, else -1 for an empty list. The element choices are then
    ''' reloaded for whatever ends up selected.
    ''' </summary>
    Private Sub ReloadBridges(ByVal preferred As SupportScope)
        Dim bridges = source.GetBridges()
        Dim selected = -1

        synchronizing = True
        Try
            bridgeCombo.Items.Clear()
            For Each bridge In bridges
                bridgeCombo.Items.Add(bridge)
            Next
            If preferred IsNot Nothing Then
                For index = 0 To bridgeCombo.Items.Count - 1
                    If CType(bridgeCombo.Items(index), SupportDrawingSelection).Scope.Matches(preferred) Then
                        selected = index
                        Exit For
                    End If
                Next
            End If
            If selected < 0 AndAlso bridgeCombo.Items.Count > 0 Then selected = 0
            bridgeCombo.SelectedIndex = selected
        Finally
            synchronizing = False
        End Try

        LoadElementChoices()
    End Sub

    ''' <summary>
    ''' Ignored while synchronizing, without a source, or when the basis change is rejected (which
    ''' also restores the committed controls). Otherwise it disables the views editor until the
    ''' selection is applied, reloads the elements and reports errors as status.
    ''' </summary>
    Private Sub BridgeChanged(ByVal sender As Object, ByVal e As EventArgs)
        If synchronizing OrElse source Is Nothing OrElse
            RejectAnnotationBasisMutation(True) Then Return
        DisableViewsEditorUntilSelectionApplied()
        MarkPending("Выбран другой мост. Нажмите «Применить выбор».")
        Try
            LoadElementChoices()
            UpdateViewsEditorIdentityState()
        Catch ex As Exception
            SetStatus(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Choosing ElementOrthographic forces Selected mode (index 1) under synchronizing and enables
    ''' the element tree. Annotation availability is then recomputed with the session's bridge plan
    ''' annotations, or Nothing when there is no session.
    ''' </summary>
    Private Sub KindChanged(ByVal sender As Object, ByVal e As EventArgs)
        If synchronizing OrElse RejectAnnotationBasisMutation(True) Then Return
        DisableViewsEditorUntilSelectionApplied()
        If SelectedKind() = ProjectionDrawingKind.ElementOrthographic Then
            synchronizing = True
            modeCombo.SelectedIndex = 1
            synchronizing = False
            elementTree.Enabled = True
        End If
        UpdateAnnotationAvailability(SelectedKind(),
                                     If(session Is Nothing, Nothing, session.SourceCapture.BridgePlanAnnotations))
        MarkPending("Тип листа изменён. Примените выбор для нового локального базиса.")
        UpdateViewsEditorIdentityState()
    End Sub

    ''' <summary>
    ''' While the kind is ElementOrthographic, the mode cannot leave Selected. The combo is set back
    ''' to index 1 without re-entering this handler.
    ''' </summary>
    Private Sub ModeChanged(ByVal sender As Object, ByVal e As EventArgs)
        If synchronizing OrElse RejectAnnotationBasisMutation(True) Then Return
        If SelectedKind() = ProjectionDrawingKind.ElementOrthographic AndAlso
            SelectedMode() <> ProjectionSelectionMode.Selected Then
            synchronizing = True
            modeCombo.SelectedIndex = 1
            synchronizing = False
        End If
        elementTree.Enabled = SelectedMode() = ProjectionSelectionMode.Selected
        MarkPending("Состав изменён. Нажмите «Применить выбор».")
    End Sub

    ''' <summary>
    ''' An empty array is used when no scope is selected. The tree is rebuilt with one parent per
    ''' GroupKey, captioned from the group's first item. Each child is tagged with its choice, which
    ''' is what RestoreCommittedBasisControls matches against. Rebuilding clears all check marks.
    ''' </summary>
    Private Sub LoadElementChoices()
        Dim scope = SelectedScope()
        choices = If(scope Is Nothing,
            New ProjectionElementChoice() {},
            source.GetElements(scope))

        synchronizing = True
        Try
            elementTree.Nodes.Clear()
            For Each group In choices.GroupBy(Function(item) item.GroupKey)
                Dim first = group.First()
                Dim parent = New TreeNode(first.GroupCaption)
                For Each item In group
                    parent.Nodes.Add(New TreeNode(item.Caption) With {.Tag = item})
                Next
                elementTree.Nodes.Add(parent)
            Next
            elementTree.Enabled = SelectedMode() = ProjectionSelectionMode.Selected
        Finally
            synchronizing = False
        End Try
    End Sub

#End Region

End Class
