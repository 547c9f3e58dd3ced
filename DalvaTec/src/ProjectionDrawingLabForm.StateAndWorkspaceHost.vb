' Tracks the editing state of a projection drawing sheet and uses it to decide which save, publish
' and plan buttons are enabled and whether to ask before closing. The state is a set of shared
' flags: pending selection, pending settings, source updating, annotation drafts and the
' synchronizing guard. Change and update events from the model source cancel any canvas
' interaction, bump a revision counter and clear the views editor frame, which invalidates earlier
' captures. The nested host class connects an annotation workspace to the form in a fixed
' sequence. The workspace captures a basis snapshot, validates it against the live session and
' result, builds a candidate rendered from a presentation copy, and commits that candidate by
' swapping the form's session and result.
Partial Friend NotInheritable Class ProjectionDrawingLabForm
    Inherits Form

    ''' <summary>
    ''' Handles edits to the page format controls. Without a session, the module inputs and the size
    ''' label are still refreshed, but nothing is marked pending. Exceptions from reading the format
    ''' are shown in the status line instead of escaping the event handler.
    ''' </summary>
    Private Sub FormatControlChanged(sender As Object, e As EventArgs)
        ' The synchronizing flag is raised while code writes to the controls itself, so those
        ' writes are not treated as user edits. When RejectAnnotationBasisMutation returns True,
        ' the edit is ignored as well.
        If synchronizing OrElse RejectAnnotationBasisMutation(True) Then Return
        If session IsNot Nothing Then
            ' A pending settings flag blocks saving, publishing and annotation capture until the
            ' sheet is applied again.
            pendingSettings = True
            UpdatePublishState()
        End If
        Try
            Dim format = SelectedPageFormat()
            ' The module column and row inputs are enabled only for the A4Modules format kind.
            ' They stay disabled for every other kind.
            Dim modulesEnabled = format.Kind = DrawingCore.SheetFormatKind.A4Modules
            moduleColumnsInput.Enabled = modulesEnabled
            moduleRowsInput.Enabled = modulesEnabled
            ' Width and height are formatted in the current culture with at most three decimals.
            ' For example, 420 and 297 are shown as the caption followed by "420×297 мм".
            formatSizeLabel.Text = String.Format(
                Globalization.CultureInfo.CurrentCulture,
                "{0}: {1:0.###}×{2:0.###} мм",
                format.FormatCaption,
                format.WidthMm,
                format.HeightMm)
            If session IsNot Nothing Then SetStatus("Формат листа изменён. Нажмите «Применить лист».", True)
        Catch ex As Exception
            SetStatus(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Settings edits need a session, unlike format edits. A scale change goes to the views editor
    ''' first, so the global scale and the input stay consistent.
    ''' </summary>
    Private Sub SettingsControlChanged(sender As Object, e As EventArgs)
        If synchronizing OrElse session Is Nothing OrElse RejectAnnotationBasisMutation(True) Then Return
        ' If the views editor rejects the new scale, the input is reset to the previous global
        ' scale and the handler returns without marking anything pending.
        If ReferenceEquals(sender, scaleInput) AndAlso viewsEditor.Enabled Then
            Dim previousGlobalScale = viewsEditor.GlobalScaleDenominator
            If Not viewsEditor.SetGlobalScale(Convert.ToDouble(scaleInput.Value)) Then
                ' Raising synchronizing keeps the reverting write from entering this handler
                ' again.
                synchronizing = True
                Try
                    ' DecimalForInput throws if the previous scale lies outside the input's range.
                    scaleInput.Value = DecimalForInput(previousGlobalScale, scaleInput, "масштаб")
                Finally
                    synchronizing = False
                End Try
                Return
            End If
        End If
        pendingSettings = True
        UpdatePublishState()
        SetStatus("Параметры листа изменены. Нажмите «Применить лист» или «Вписать масштаб в текущий лист».", True)
    End Sub

    ''' <summary>
    ''' Saving needs a session and no outstanding draft of any kind. These are the same flags
    ''' publishing checks, but no build result is required.
    ''' </summary>
    Private Function CanSaveSettings() As Boolean
        Return session IsNot Nothing AndAlso
            Not pendingSelection AndAlso
            Not pendingSettings AndAlso
            Not sourceUpdating AndAlso
            Not HasAnnotationDraftChanges AndAlso
            Not HasPendingAnnotationFields
    End Function

    ''' <summary>
    ''' Chooses the save format. Without a session, only a loaded single-page document forces the
    ''' full format. With a session, the full format is needed when any of these departs from legacy
    ''' defaults: the view settings, a page format other than legacy A3 landscape, non-default
    ''' annotations, or a single-page document.
    ''' </summary>
    Private Function RequiresFullDocumentFormat() As Boolean
        If session Is Nothing Then Return singlePageDocument IsNot Nothing
        Return Not session.CaptureSettings.UsesLegacyViewDefaults OrElse
            Not pageFormatValue.SemanticallyEquals(DrawingCore.SheetPageFormat.LegacyA3Landscape) OrElse
            Not session.Annotations.IsDefault OrElse
            singlePageDocument IsNot Nothing
    End Function

    ''' <summary>
    ''' Pending annotation fields count as unsaved even without a session. A missing baseline also
    ''' counts as unsaved. Otherwise the settings, annotations and page format are compared
    ''' semantically with their baselines.
    ''' </summary>
    Private Function HasUnsavedChanges() As Boolean
        If HasPendingAnnotationFields Then Return True
        If session Is Nothing Then Return False
        If pendingSelection OrElse pendingSettings OrElse HasAnnotationDraftChanges Then Return True
        If baselineSettings Is Nothing Then Return True
        Return Not baselineSettings.SemanticallyEquals(session.CaptureSettings()) OrElse
            Not baselineAnnotations.SemanticallyEquals(session.Annotations) OrElse
            Not baselinePageFormat.SemanticallyEquals(pageFormatValue)
    End Function

    ''' <summary>
    ''' Returns True when the caller may go on with its action. Yes saves and goes on only if
    ''' SaveDocument returns True. No discards. Cancel, or closing the dialog, returns False. The
    ''' caption is placed after "перед", so it must be given in the matching grammatical form, such
    ''' as "закрытием".
    ''' </summary>
    Private Function ConfirmDiscardOrSaveChanges(actionCaption As String) As Boolean
        If Not HasUnsavedChanges() Then Return True
        ' The extra paragraph appears only for unapplied selection, settings or annotation field
        ' values, and advises applying them first or answering No. Annotation draft changes alone
        ' do not add it.
        Dim draftWarning = If(pendingSelection OrElse pendingSettings OrElse HasPendingAnnotationFields,
            Environment.NewLine & Environment.NewLine &
            "Есть неприменённые значения редактора. Сначала примените соответствующий раздел или выберите «Нет», чтобы их отбросить.",
            String.Empty)
        Select Case MessageBox.Show(Me,
                "Сохранить изменения перед " & actionCaption & "?" & draftWarning,
                "Проекционный чертёж",
                MessageBoxButtons.YesNoCancel,
                MessageBoxIcon.Question)
            Case DialogResult.Yes
                Return SaveDocument()
            Case DialogResult.No
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Cancelling FormClosing keeps the form open when the user cancels or the save does not
    ''' succeed.
    ''' </summary>
    Private Sub ConfirmFormClosing(sender As Object, e As FormClosingEventArgs)
        If Not ConfirmDiscardOrSaveChanges("закрытием") Then e.Cancel = True
    End Sub

    ''' <summary>
    ''' Uses the same condition as UpdatePublishState, but also writes an error status when
    ''' publishing is blocked. That makes it suited to a publish action rather than to routine
    ''' refreshes.
    ''' </summary>
    Private Function CanPublish() As Boolean
        Dim canPublishResult = Not sourceUpdating AndAlso Not pendingSelection AndAlso Not pendingSettings AndAlso
            Not HasAnnotationDraftChanges AndAlso
            Not HasPendingAnnotationFields AndAlso
            result IsNot Nothing AndAlso session IsNot Nothing AndAlso result.CanPublish(session)
        If Not canPublishResult Then
            SetStatus("Публикация недоступна: примените выбор и обновите корректный лист.", True)
        End If
        Return canPublishResult
    End Function

    ''' <summary>
    ''' Recomputes every enabled state from the current flags. It is called after each flag change,
    ''' so new state-changing code must call it too.
    ''' </summary>
    Private Sub UpdatePublishState()
        Dim canPublishResult = Not sourceUpdating AndAlso Not pendingSelection AndAlso Not pendingSettings AndAlso
            Not HasAnnotationDraftChanges AndAlso
            Not HasPendingAnnotationFields AndAlso
            result IsNot Nothing AndAlso session IsNot Nothing AndAlso result.CanPublish(session)
        saveDocumentButton.Enabled = CanSaveSettings()
        ' The button caption switches between .ibwork and .ibdrawing according to
        ' RequiresFullDocumentFormat.
        saveDocumentButton.Text = If(RequiresFullDocumentFormat(),
            "Сохранить .ibwork…", "Сохранить .ibdrawing…")
        For Each button In publishButtons
            button.Enabled = canPublishResult
        Next
        If planAndSectionsButton IsNot Nothing Then
            ' The plan and sections action is allowed only when each draft view's id equals the
            ' canonical id for its view under ordinal comparison. Any view with a custom id
            ' disables the button.
            planAndSectionsButton.Enabled = session IsNot Nothing AndAlso
                Not viewsEditor.DraftViews.Any(
                    Function(view) Not String.Equals(view.ViewId,
                        DrawingCore.SheetViewIdentity.CanonicalId(view.View),
                        StringComparison.Ordinal))
        End If
        UpdatePlanLayerControlState()
        UpdateAnnotationPaletteState()
    End Sub

    ''' <summary>
    ''' Cancels drags and projection picks so none of them finishes against stale geometry.
    ''' Incrementing sourceRevision invalidates every basis or capture that recorded the old value.
    ''' </summary>
    Private Sub SourceChanged(sender As Object, e As EventArgs)
        preview.CancelInteraction()
        If annotationCanvas IsNot Nothing Then annotationCanvas.CancelInteraction()
        If annotationProperties IsNot Nothing Then annotationProperties.CancelProjectionPick()
        sourceRevision += 1
        If session IsNot Nothing Then session.MarkSourceChanged()
        viewsEditor.SetSourceFrame(Nothing)
        UpdatePublishState()
        SetStatus("Модель изменилась. Нажмите «Обновить».", True)
    End Sub

    ''' <summary>
    ''' Sets sourceUpdating, which blocks saving, publishing and annotation capture. The revision is
    ''' not bumped here; SourceUpdateFinished does that through SourceChanged.
    ''' </summary>
    Private Sub SourceUpdateStarted(sender As Object, e As EventArgs)
        preview.CancelInteraction()
        If annotationCanvas IsNot Nothing Then annotationCanvas.CancelInteraction()
        If annotationProperties IsNot Nothing Then annotationProperties.CancelProjectionPick()
        sourceUpdating = True
        viewsEditor.SetSourceFrame(Nothing)
        UpdatePublishState()
    End Sub

    Private Sub SourceUpdateFinished(sender As Object, e As EventArgs)
        ' The flag is cleared before SourceChanged runs, so the UpdatePublishState call inside it
        ' sees that the update has ended.
        sourceUpdating = False
        SourceChanged(sender, e)
    End Sub

    ''' <summary>
    ''' The caller records sourceRevision before capturing and passes that value here afterwards.
    ''' For example, if 5 was recorded and a Changed event then raised the counter to 6, this
    ''' throws. It also throws while an update is still running.
    ''' </summary>
    Private Sub EnsureStableCapture(revision As Long)
        If sourceUpdating OrElse revision <> sourceRevision Then
            Throw New InvalidOperationException(
                "Модель изменилась во время формирования снимка. Повторите обновление.")
        End If
    End Sub

    ''' <summary>
    ''' In All mode an empty list is returned and no explicit references are collected. Otherwise
    ''' only the two tree levels are scanned: support nodes and their element children. Each checked
    ''' child's Tag must be a ProjectionElementChoice, or DirectCast throws. Finding no checked
    ''' element is an error.
    ''' </summary>
    Private Function SelectedReferences(mode As DrawingCore.ProjectionSelectionMode) As IReadOnlyList(Of DrawingCore.SourceElementReference)
        If mode = DrawingCore.ProjectionSelectionMode.All Then Return Array.Empty(Of DrawingCore.SourceElementReference)()
        Dim references = New List(Of DrawingCore.SourceElementReference)()
        For Each supportNode As TreeNode In elementTree.Nodes
            For Each elementNode As TreeNode In supportNode.Nodes
                If elementNode.Checked Then references.Add(DirectCast(elementNode.Tag, DrawingCore.ProjectionElementChoice).Reference)
            Next
        Next
        If references.Count = 0 Then Throw New InvalidOperationException("Выберите хотя бы одну модель.")
        Return references
    End Function

    ''' <summary>
    ''' Returns Nothing when the bridge combo holds no SupportDrawingSelection. RequiredScope turns
    ''' that case into an error.
    ''' </summary>
    Private Function SelectedScope() As DrawingCore.SupportScope
        Dim selectedSupport = TryCast(bridgeCombo.SelectedItem, DrawingCore.SupportDrawingSelection)
        If selectedSupport IsNot Nothing Then Return selectedSupport.Scope
        Return Nothing
    End Function

    Private Function RequiredScope() As DrawingCore.SupportScope
        Dim scope = SelectedScope()
        If scope Is Nothing Then Throw New InvalidOperationException("В активной модели не найден мост с главной осью.")
        Return scope
    End Function

    ''' <summary>
    ''' Falls back to initialKind when no ChoiceItem is selected. SelectedMode falls back to
    ''' Selected in the same case.
    ''' </summary>
    Private Function SelectedKind() As DrawingCore.ProjectionDrawingKind
        Dim item = TryCast(kindCombo.SelectedItem, ChoiceItem)
        If item IsNot Nothing Then Return CType(item.Value, DrawingCore.ProjectionDrawingKind)
        Return initialKind
    End Function

    Private Function SelectedMode() As DrawingCore.ProjectionSelectionMode
        Dim item = TryCast(modeCombo.SelectedItem, ChoiceItem)
        If item IsNot Nothing Then Return CType(item.Value, DrawingCore.ProjectionSelectionMode)
        Return DrawingCore.ProjectionSelectionMode.Selected
    End Function

    Private Sub SetStatus(message As String, isError As Boolean)
        ' A null message clears the label. Errors are shown in dark red, and other messages in the
        ' muted text color.
        statusLabel.Text = If(message, String.Empty)
        statusLabel.ForeColor = If(isError, Color.DarkRed, BridgeModernDialogStyle.MutedTextColor)
    End Sub

    ''' <summary>
    ''' Shortcuts are intercepted only on the annotation tab while an open, uncompleted workspace
    ''' has both its property panel and its canvas. Returning True consumes the key, so the focused
    ''' control never sees it.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If ReferenceEquals(tabs.SelectedTab, annotationTab) AndAlso
           annotationWorkspace IsNot Nothing AndAlso
           Not annotationWorkspace.IsCompleted AndAlso
           annotationProperties IsNot Nothing AndAlso
           annotationCanvas IsNot Nothing Then
            If TryHandleAnnotationDeleteShortcut(keyData) Then
                Return True
            End If
            Dim redo As Boolean
            If ProjectionAnnotationPropertiesControl.TryGetHistoryShortcut(Me, keyData, redo) Then
                Try
                    ' The active drag is cancelled first so it cannot commit over the restored
                    ' draft. If the properties panel refuses to replace its state, the key is
                    ' still consumed and no undo or redo happens.
                    annotationCanvas.CancelActiveAnnotationDrag()
                    If Not annotationProperties.TryAllowEditorStateReplacement() Then Return True
                    annotationCanvas.CancelInteraction()
                    If redo Then
                        annotationProperties.RedoDraft()
                    Else
                        annotationProperties.UndoDraft()
                    End If
                Catch ex As Exception
                    ' Errors go through TrySetStatus, so a failure while reporting cannot escape
                    ' key processing.
                    TrySetStatus(ex.Message, True)
                End Try
                Return True
            End If
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Function TryHandleAnnotationDeleteShortcut(keyData As Keys) As Boolean
        ' Delete is left alone while a native text editor has focus, so it still edits text there.
        ' A missing or stale selection returns False, and normal key handling continues.
        If keyData <> Keys.Delete OrElse ProjectionAnnotationPropertiesControl.NativeEditorContainsFocus(Me) Then Return False
        Dim selectedId = annotationProperties.CurrentAnnotationId
        If String.IsNullOrEmpty(selectedId) OrElse Not annotationProperties.AnnotationExists(selectedId) Then Return False
        ' While input is pending or a pick is in progress, the key is consumed but nothing is
        ' deleted.
        If annotationProperties.HasPendingAnnotationInput OrElse
           annotationProperties.PickStage <> ProjectionElementPickStage.None Then Return True
        Try
            annotationCanvas.CancelActiveAnnotationDrag()
            annotationProperties.DeleteAnnotation(selectedId)
        Catch ex As Exception
            TrySetStatus(ex.Message, True)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Discards any exception thrown while setting the status. It is used in catch blocks and after
    ''' commits, where reporting must not interrupt the flow.
    ''' </summary>
    Private Sub TrySetStatus(message As String, isError As Boolean)
        Try
            SetStatus(message, isError)
        Catch
        End Try
    End Sub

    Private Function ActionButton(text As String, action As Action, primary As Boolean, Optional width As Integer = 120) As Button
        Dim button As New Button With {
            .Text = text,
            .Width = width,
            .Height = 34,
            .Margin = New Padding(0, 0, 8, 5)
        }
        modernStyle.ConfigureButton(button, primary)
        ' The click handler calls the action without sender or event arguments.
        AddHandler button.Click, Sub() action()
        Return button
    End Function

    Private Shared Function FieldLabel(text As String) As Label
        Return New Label With {
            .Text = text,
            .AutoSize = True,
            .ForeColor = BridgeModernDialogStyle.MutedTextColor,
            .Padding = New Padding(0, 5, 0, 3)
        }
    End Function

    ''' <summary>
    ''' Builds a two-column table, with labels at 55% and inputs at 45%. RowCount starts at zero
    ''' because AddEditorRow grows it one row at a time.
    ''' </summary>
    Private Shared Function EditorTable() As TableLayoutPanel
        Dim table As New TableLayoutPanel With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .ColumnCount = 2,
            .RowCount = 0
        }
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 55.0F))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 45.0F))
        Return table
    End Function

    Private Shared Sub AddEditorRow(table As TableLayoutPanel, caption As String, control As Control)
        ' The current RowCount is taken as the next row index. Rows added any other way would
        ' shift later indices. Each row is a fixed 38 pixels high.
        Dim rowIndex = table.RowCount
        table.RowCount += 1
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        table.Controls.Add(FieldLabel(caption), 0, rowIndex)
        control.Dock = DockStyle.Fill
        table.Controls.Add(control, 1, rowIndex)
    End Sub

    Private Shared Sub ConfigureNumber(control As NumericUpDown, minimum As Decimal, maximum As Decimal, decimals As Integer)
        control.Minimum = minimum
        control.Maximum = maximum
        control.DecimalPlaces = decimals
        control.ThousandsSeparator = True
        ' The step is 1 for integer inputs and 0.5 for every other precision. For example, an
        ' input with three decimals still steps by 0.5.
        control.Increment = If(decimals = 0, Decimal.One, 0.5D)
        control.TextAlign = HorizontalAlignment.Right
    End Sub

    Private Sub ConfigureAnnotationOption(control As CheckBox, caption As String)
        control.Text = caption
        control.AutoSize = True
        control.Margin = New Padding(0, 2, 0, 2)
        ' Toggling an annotation option goes through SettingsControlChanged, so it marks settings
        ' pending like any other settings edit.
        AddHandler control.CheckedChanged, AddressOf SettingsControlChanged
    End Sub

    ''' <summary>
    ''' Checks that the settings can be shown in the editor controls before loading them.
    ''' DecimalForInput is called only for its range check, and its result is not used.
    ''' </summary>
    Private Sub ValidateSettingsForUi(settings As DrawingCore.ProjectionDrawingSettings)
        If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))
        DrawingCore.ProjectionDrawingSettings.RequireSupportedNormalExtraViews(settings)
        DecimalForInput(settings.ScaleDenominator, scaleInput, "масштаб")
        DecimalForInput(settings.Origin.X, originXInput, "начало X")
        DecimalForInput(settings.Origin.Y, originYInput, "начало Y")
        ProjectionViewsEditorControl.ValidateDisplayValues(settings.Views)
    End Sub

    ''' <summary>
    ''' Rejects NaN, infinity and values outside the control's bounds. For example, with a range of
    ''' 1 to 1000, the value 2500 throws a message naming the caption. Values in range are converted
    ''' with New Decimal(Double).
    ''' </summary>
    Private Shared Function DecimalForInput(value As Double, control As NumericUpDown, caption As String) As Decimal
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) OrElse
           value < Convert.ToDouble(control.Minimum) OrElse
           value > Convert.ToDouble(control.Maximum) Then
            Throw New InvalidOperationException("Значение «" & caption & "» не помещается в допустимый диапазон редактора.")
        End If
        Return New Decimal(value)
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' The annotation workspace is closed before the source and result it depends on are
            ' disposed.
            CloseAnnotationWorkspace(False)
            If source IsNot Nothing Then
                ' Handlers are removed before the source is disposed, so no event can reach the
                ' form after that point.
                RemoveHandler source.Changed, AddressOf SourceChanged
                RemoveHandler source.UpdateStarted, AddressOf SourceUpdateStarted
                RemoveHandler source.UpdateFinished, AddressOf SourceUpdateFinished
                source.Dispose()
                source = Nothing
            End If
            If result IsNot Nothing Then result.Dispose()
            renderer.Dispose()
            modernStyle.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Capture needs a built, undisposed result, no running update, no pending drafts, a Current
    ''' session freshness and a result still intact for its render spec. The basis is created
    ''' without an owner, and the workspace host assigns itself afterwards.
    ''' </summary>
    Private Function CaptureAnnotationBasis() As LabAnnotationBasis
        If session Is Nothing OrElse result Is Nothing OrElse result.IsDisposed Then
            Throw New InvalidOperationException("Лист ещё не сформирован.")
        End If
        If sourceUpdating OrElse pendingSelection OrElse pendingSettings OrElse
           session.Freshness <> DrawingCore.AssociationFreshness.Current OrElse
           Not result.IsIntact(session, result.RenderSpec) Then
            Throw New InvalidOperationException(
                "Перед редактированием аннотаций обновите и примените лист.")
        End If
        Return New LabAnnotationBasis(Nothing, session, result, session.CaptureSettings(), session.Annotations,
            choices, pageFormatValue, result.RenderSpec, sourceRevision)
    End Function

    Private Sub ValidateAnnotationBasis(basis As LabAnnotationBasis)
        ' The basis must belong to a host whose owner is this form.
        If basis Is Nothing OrElse basis.OwnerHost Is Nothing OrElse Not ReferenceEquals(basis.OwnerHost.Owner, Me) Then
            Throw New InvalidOperationException("Основа аннотаций относится к другому листу.")
        End If
        ' Beyond equal values, the session and result must be the very same objects and the
        ' revision must be unchanged. Any source event since capture therefore fails here.
        If sourceUpdating OrElse pendingSelection OrElse pendingSettings OrElse session Is Nothing OrElse
           result Is Nothing OrElse
           Not ReferenceEquals(session, basis.Session) OrElse
           Not ReferenceEquals(result, basis.Result) OrElse
           sourceRevision <> basis.SourceRevision OrElse
           session.Freshness <> DrawingCore.AssociationFreshness.Current OrElse
           result.IsDisposed OrElse
           Not result.IsIntact(session, basis.RenderSpec) OrElse
           Not AnnotationDefinitionMatches(basis) Then
            Throw New InvalidOperationException("Лист изменился. Обновите основу аннотаций.")
        End If
    End Sub

    ''' <summary>
    ''' Compares values only, semantically. It does not check object identity, the revision or
    ''' freshness.
    ''' </summary>
    Private Function AnnotationDefinitionMatches(basis As LabAnnotationBasis) As Boolean
        Return basis IsNot Nothing AndAlso
            session IsNot Nothing AndAlso result IsNot Nothing AndAlso
            basis.Settings.SemanticallyEquals(session.CaptureSettings()) AndAlso
            basis.Annotations.SemanticallyEquals(session.Annotations) AndAlso
            basis.PageFormat.SemanticallyEquals(pageFormatValue) AndAlso
            basis.RenderSpec.SemanticallyEquals(result.RenderSpec)
    End Function

    ''' <summary>
    ''' A softer check than ValidateAnnotationBasis: it returns False instead of throwing, and
    ''' ignores the revision, freshness and object identity. After a source change, a basis can be
    ''' current by definition and still fail validation.
    ''' </summary>
    Private Function IsAnnotationDefinitionCurrent(basis As LabAnnotationBasis) As Boolean
        If basis Is Nothing OrElse basis.OwnerHost Is Nothing OrElse Not ReferenceEquals(basis.OwnerHost.Owner, Me) Then
            Return False
        End If
        If sourceUpdating OrElse pendingSelection OrElse pendingSettings Then Return False
        Return AnnotationDefinitionMatches(basis)
    End Function

    Private Function BuildAnnotationCandidate(basis As LabAnnotationBasis,
                                              annotations As DrawingCore.ProjectionAnnotationDocument) _
                                              As LabAnnotationCandidate
        ValidateAnnotationBasis(basis)
        If annotations Is Nothing Then Throw New ArgumentNullException(NameOf(annotations))

        ' The annotations are rendered onto a presentation copy of the basis session, so the
        ' form's own session and result stay untouched until commit.
        Dim renderSession As DrawingCore.ProjectionDrawingSession =
            basis.Session.CreatePresentationCopy(annotations)
        Dim renderedResult As DrawingCore.ProjectionSheetBuildResult = Nothing
        Try
            renderedResult = renderer.Build(renderSession, basis.RenderSpec)
            Return New LabAnnotationCandidate(basis.OwnerHost, basis, renderSession, renderedResult)
        Catch
            ' The result is non-null only if Build returned, so a failure in the candidate
            ' constructor disposes the rendered result before rethrowing.
            If renderedResult IsNot Nothing Then renderedResult.Dispose()
            Throw
        End Try
    End Function

    Private Sub CommitAnnotationCandidate(candidate As LabAnnotationCandidate)
        If candidate Is Nothing OrElse candidate.OwnerHost Is Nothing OrElse
           Not ReferenceEquals(candidate.OwnerHost.Owner, Me) OrElse candidate.IsDisposed Then
            Throw New InvalidOperationException("Кандидат аннотаций относится к другому листу.")
        End If
        ' The basis is checked again because the sheet may have changed between building and
        ' committing.
        ValidateAnnotationBasis(candidate.Basis)
        If Not candidate.Result.IsIntact(candidate.Session, candidate.Basis.RenderSpec) Then
            Throw New InvalidOperationException("Кандидат аннотаций изменился до применения.")
        End If
        ' The old result is kept so it can be disposed after the swap. Errors from that disposal
        ' are ignored. Baseline fields are not touched, so committed annotations that differ from
        ' the baseline count as unsaved.
        Dim obsoleteResult = result
        session = candidate.Session
        result = candidate.Result
        ' Detach is called only after the form has taken the candidate's session and result.
        candidate.Detach()
        If obsoleteResult IsNot Nothing Then
            Try
                obsoleteResult.Dispose()
            Catch
            End Try
        End If
        ' Updating the preview and refreshing the notes and buttons are wrapped separately, so a
        ' failure in one does not skip the other. Neither failure rolls back the commit.
        Try
            preview.SetResult(result, True)
        Catch ex As Exception
            TrySetStatus(ex.Message, True)
        End Try
        Try
            UpdateQualityNotes(result.QualityNotes)
            UpdatePublishState()
        Catch ex As Exception
            TrySetStatus(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Adapter between the workspace interface and the form. Every call forwards to the owner
    ''' form's private methods after confirming that the basis or candidate belongs to this host
    ''' instance.
    ''' </summary>
    Private NotInheritable Class LabAnnotationWorkspaceHost
        Implements IProjectionAnnotationWorkspaceHost

        Friend Sub New(ownerValue As ProjectionDrawingLabForm)
            If ownerValue Is Nothing Then Throw New ArgumentNullException(NameOf(ownerValue))
            Me.Owner = ownerValue
        End Sub

        Friend ReadOnly Property Owner As ProjectionDrawingLabForm

        Private Function CaptureBasis() As IProjectionAnnotationWorkspaceBasis _
            Implements IProjectionAnnotationWorkspaceHost.CaptureBasis
            Dim result = Owner.CaptureAnnotationBasis()
            ' The freshly captured basis is stamped with this host, which RequiredBasis later
            ' insists on.
            result.SetOwner(Me)
            Return result
        End Function

        Private Sub ValidateBasis(basis As IProjectionAnnotationWorkspaceBasis) _
            Implements IProjectionAnnotationWorkspaceHost.ValidateBasis
            Owner.ValidateAnnotationBasis(RequiredBasis(basis))
        End Sub

        Private Function IsDefinitionCurrent(basis As IProjectionAnnotationWorkspaceBasis) As Boolean _
            Implements IProjectionAnnotationWorkspaceHost.IsDefinitionCurrent
            Return Owner.IsAnnotationDefinitionCurrent(RequiredBasis(basis))
        End Function

        Private Function BuildCandidate(basis As IProjectionAnnotationWorkspaceBasis,
                                        annotations As DrawingCore.ProjectionAnnotationDocument) _
                                        As IProjectionAnnotationWorkspaceCandidate _
            Implements IProjectionAnnotationWorkspaceHost.BuildCandidate
            Return Owner.BuildAnnotationCandidate(RequiredBasis(basis), annotations)
        End Function

        Private Sub CommitCandidate(candidate As IProjectionAnnotationWorkspaceCandidate) _
            Implements IProjectionAnnotationWorkspaceHost.CommitCandidate
            ' Only candidates of the form's own candidate type are accepted.
            Dim labCandidate = TryCast(candidate, LabAnnotationCandidate)
            If labCandidate Is Nothing Then Throw New InvalidOperationException(
                "Кандидат аннотаций относится к другому редактору.")
            Owner.CommitAnnotationCandidate(labCandidate)
        End Sub

        Private Sub Refresh() Implements IProjectionAnnotationWorkspaceHost.Refresh
            ' The flag is set around RefreshSourceCore and reset in Finally, even when the refresh
            ' throws.
            Owner.refreshingAnnotationBasis = True
            Try
                Owner.RefreshSourceCore()
            Finally
                Owner.refreshingAnnotationBasis = False
            End Try
        End Sub

        Private Function RequiredBasis(value As IProjectionAnnotationWorkspaceBasis) _
            As LabAnnotationBasis
            ' The basis must be a LabAnnotationBasis owned by this exact host. A basis from
            ' another host instance is rejected.
            Dim result = TryCast(value, LabAnnotationBasis)
            If result Is Nothing OrElse
               Not ReferenceEquals(result.OwnerHost, Me) Then
                Throw New InvalidOperationException("Основа аннотаций относится к другому редактору.")
            End If
            Return result
        End Function
    End Class

    ''' <summary>
    ''' Holds the references whose identity matters (session and result) together with the page
    ''' format, render spec and revision. Settings, annotations and choices are kept in a snapshot
    ''' and exposed through the interface.
    ''' </summary>
    Private NotInheritable Class LabAnnotationBasis
        Implements IProjectionAnnotationWorkspaceBasis

        Private ReadOnly snapshot As ProjectionAnnotationWorkspaceBasis
        Private ownerHostValue As LabAnnotationWorkspaceHost

        Friend Sub New(ownerHost As LabAnnotationWorkspaceHost,
                       sessionValue As DrawingCore.ProjectionDrawingSession,
                       resultValue As DrawingCore.ProjectionSheetBuildResult,
                       settingsValue As DrawingCore.ProjectionDrawingSettings,
                       annotationsValue As DrawingCore.ProjectionAnnotationDocument,
                       choicesValue As IEnumerable(Of DrawingCore.ProjectionElementChoice),
                       pageFormatValue As DrawingCore.SheetPageFormat,
                       renderSpecValue As DrawingCore.SheetRenderSpec,
                       sourceRevisionValue As Long)
            ownerHostValue = ownerHost
            Session = sessionValue
            Result = resultValue
            PageFormat = pageFormatValue
            RenderSpec = renderSpecValue
            SourceRevision = sourceRevisionValue
            snapshot = New ProjectionAnnotationWorkspaceBasis(settingsValue, annotationsValue, choicesValue)
        End Sub

        Friend Sub SetOwner(value As LabAnnotationWorkspaceHost)
            If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
            ' The owner can be set once. Setting the same host again is allowed, and a different
            ' host throws.
            If ownerHostValue IsNot Nothing AndAlso Not ReferenceEquals(ownerHostValue, value) Then
                Throw New InvalidOperationException("Основа уже принадлежит другому редактору.")
            End If
            ownerHostValue = value
        End Sub

        Friend ReadOnly Property OwnerHost As LabAnnotationWorkspaceHost
            Get
                Return ownerHostValue
            End Get
        End Property

        Friend ReadOnly Property Session As DrawingCore.ProjectionDrawingSession
        Friend ReadOnly Property Result As DrawingCore.ProjectionSheetBuildResult
        Friend ReadOnly Property PageFormat As DrawingCore.SheetPageFormat
        Friend ReadOnly Property RenderSpec As DrawingCore.SheetRenderSpec
        Friend ReadOnly Property SourceRevision As Long

        Public ReadOnly Property Settings As DrawingCore.ProjectionDrawingSettings _
            Implements IProjectionAnnotationWorkspaceBasis.Settings
            Get
                Return snapshot.Settings
            End Get
        End Property

        Public ReadOnly Property Annotations As DrawingCore.ProjectionAnnotationDocument _
            Implements IProjectionAnnotationWorkspaceBasis.Annotations
            Get
                Return snapshot.Annotations
            End Get
        End Property

        Public ReadOnly Property Choices As IReadOnlyList(Of DrawingCore.ProjectionElementChoice) _
            Implements IProjectionAnnotationWorkspaceBasis.Choices
            Get
                Return snapshot.Choices
            End Get
        End Property
    End Class

    Partial Private NotInheritable Class LabAnnotationCandidate
        Implements IProjectionAnnotationWorkspaceCandidate

        Private disposedValue As Boolean

    End Class
End Class
