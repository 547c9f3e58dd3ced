' Starts, finishes and cancels the interactive picks that place new dimensions, leaders, level
' marks and free text, or re-anchor existing ones on a projection view, and builds the annotation
' list card. Each Begin method cancels any running pick, snapshots the editor controls and arms a
' pick stage in workspace. The canvas then calls the host members to hit-test, accept candidates
' and complete placements. Each completion restores the controls, reloads the list on the new
' annotation and may rearm the same palette command. Any failure routes through
' CancelProjectionPick, so the workspace and the controls drop back to the idle state together.
Imports System.Globalization
Imports DalvaTec.DrawingCore

Partial Friend NotInheritable Class ProjectionAnnotationPropertiesControl
    Inherits System.Windows.Forms.UserControl
    Implements IProjectionAnnotationCanvasHost

#Region "Проекция: визуальный замер на виде"

    ''' <summary>
    ''' Re-anchors the leader of the current annotation, either at a fresh point (grip is Nothing)
    ''' or by moving one existing grip from its paper point. When no annotation is current, no
    ''' branch runs and the function ends with VB's default False.
    ''' </summary>
    Private Function BeginExactLeaderAnchorPickCore(grip As ProjectionAnnotationAnchorGrip) As Boolean
        Dim annotationId = CurrentAnnotationId
        If Not String.IsNullOrEmpty(annotationId) Then
            ' TryAllowExistingRepick can veto the repick, and the method then returns False
            ' without touching any pick state.
            If Not TryAllowExistingRepick() Then
                Return False
            End If
            Try
                ' Order matters: the running pick is cancelled and listeners are told before the
                ' controls are captured, so the snapshot holds the controls in their restored
                ' state.
                CancelProjectionPick()
                RaiseEvent ProjectionPickCancelled(Me, EventArgs.Empty)
                CaptureProjectionPickControls(EditorPickControls)
                ' The context is built first but stored in activeExistingRepick only after the
                ' workspace call succeeds, so a throwing Begin call never leaves a half-armed
                ' repick behind.
                Dim repick = New ExistingRepickContext(
                    annotationId,
                    ExistingRepickKind.Leader,
                    Nothing,
                    pickInputSnapshot)
                If grip Is Nothing Then
                    workspace.BeginExactLeaderAnchorPick(annotationId)
                Else
                    workspace.BeginExactLeaderAnchorGripPick(annotationId, grip.PaperPoint)
                End If
                ' AcceptProjectionPick reads this field to set acceptingExistingRepick, and its
                ' Finally block clears it.
                activeExistingRepick = repick
                UpdateResetInputUi()
                RaiseStatus(If(grip Is Nothing,
                               "Перевыберите вершину, середину физического ребра, центр окружности или точку линии/дуги для выноски.",
                               "Перенесите опору; сторона подписи и минимальный зазор подбираются автоматически."), False)
                RaiseEvent CanvasInvalidated(Me, EventArgs.Empty)
                Return True
            Catch ex As Exception
                CancelProjectionPick()
                RaiseStatus(ex.Message, True)
                Return False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Starts a new level mark pick on the selected view and switches the kind selector to the
    ''' level mark entry (index 2, the same index the palette rearm uses).
    ''' </summary>
    Friend Function BeginExactLevelMarkPick() As Boolean
        Try
            CancelProjectionPick()
            RaiseEvent ProjectionPickCancelled(Me, EventArgs.Empty)
            Dim datumMode = SelectedLevelDatumMode()
            CaptureProjectionPickControls(EditorPickControls)
            ' In Absolute datum mode the elevation argument is 0. Otherwise the typed
            ' conditional-zero elevation is captured, and a capture failure lands in the Catch
            ' like any workspace error.
            workspace.BeginExactLevelMarkPickById(SelectedViewId(), SelectedView(), New PaperPoint2(12, -8), datumMode, If(datumMode = ProjectionLevelDatumMode.Absolute, 0, ExactNumeric(LevelDatumElevationInput).CaptureExactValue("Отметка условного нуля")))
            RunSynchronized(Sub()
                                kindInput.SelectedIndex = 2
                            End Sub)
            UpdateContextualUi()
            RaiseStatus("Выберите вершину, середину физического ребра, центр окружности или точку линии/дуги. Отметка берётся из Z исходной геометрии.", False)
            RaiseEvent CanvasInvalidated(Me, EventArgs.Empty)
            Return True
        Catch ex As Exception
            CancelProjectionPick()
            RaiseStatus(ex.Message, True)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Public entry for a fresh level anchor repick, with no grip to move.
    ''' </summary>
    Friend Function BeginExactLevelAnchorPick() As Boolean
        Return BeginExactLevelAnchorPickCore(Nothing)
    End Function

    ''' <summary>
    ''' Mirrors BeginExactLeaderAnchorPickCore for level marks: same veto, cancel, capture and
    ''' late-assignment order, but with the LevelMark repick kind and the level workspace calls.
    ''' </summary>
    Private Function BeginExactLevelAnchorPickCore(grip As ProjectionAnnotationAnchorGrip) As Boolean
        Dim annotationId = CurrentAnnotationId
        If String.IsNullOrEmpty(annotationId) Then
            Return False
        End If
        If Not TryAllowExistingRepick() Then
            Return False
        End If
        Try
            CancelProjectionPick()
            RaiseEvent ProjectionPickCancelled(Me, EventArgs.Empty)
            CaptureProjectionPickControls(EditorPickControls)
            Dim repick = New ExistingRepickContext(
                annotationId,
                ExistingRepickKind.LevelMark,
                Nothing,
                pickInputSnapshot)
            If grip Is Nothing Then
                workspace.BeginExactLevelAnchorPick(annotationId)
            Else
                workspace.BeginExactLevelAnchorGripPick(annotationId, grip.PaperPoint)
            End If
            activeExistingRepick = repick
            UpdateResetInputUi()
            RaiseStatus(If(grip Is Nothing,
                           "Перевыберите вершину, середину физического ребра, центр окружности или точку линии/дуги. Отметка берётся из Z исходной геометрии.",
                           "Перенесите опору; сторона подписи и минимальный зазор подбираются автоматически."), False)
            RaiseEvent CanvasInvalidated(Me, EventArgs.Empty)
            Return True
        Catch ex As Exception
            CancelProjectionPick()
            RaiseStatus(ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Starts a free text placement pick using the current annotation text and selects kind index
    ''' 3.
    ''' </summary>
    Friend Function BeginFreeTextPick() As Boolean
        Dim starterAtCrossroads = activePaletteCreationCommand.HasValue AndAlso
            activePaletteCreationCommand.Value = ProjectionAnnotationPaletteCommand.FreeText
        Try
            CancelProjectionPick()
            RaiseEvent ProjectionPickCancelled(Me, EventArgs.Empty)
            CaptureProjectionPickControls(EditorPickControls)
            workspace.BeginFreeTextPick(AnnotationTextInput.Text)
            If starterAtCrossroads Then
                activePaletteCreationCommand = ProjectionAnnotationPaletteCommand.FreeText
            End If
            RunSynchronized(Sub()
                                kindInput.SelectedIndex = 3
                            End Sub)
            UpdateContextualUi()
            RaiseStatus("Укажите положение текста на листе.", False)
            RaiseEvent CanvasInvalidated(Me, EventArgs.Empty)
            Return True
        Catch ex As Exception
            CancelProjectionPick()
            RaiseStatus(ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists every editor control whose state is captured when a pick starts and put back by
    ''' RestoreProjectionPickControls, including the page and group buttons.
    ''' </summary>
    Private Function EditorPickControls() As Control()
        Return New Control() {
            SnapModeInput, kindInput, viewInput, axisInput, firstReferenceInput, firstExtremumInput,
            secondReferenceInput, secondExtremumInput, offsetXInput, offsetYInput, TextModeInput,
            AnnotationTextInput, LevelDatumModeInput, LevelDatumElevationInput,
            annotationsPageButton, dimensionsPageButton,
            newGroupButton, resetGroupButton, ungroupButton, applyGroupButton, GroupSelectorInput, GroupCandidatesInput,
            GroupAnchorInput, GroupOrderList, GroupModeInput, GroupDirectionInput, GroupSpacingInput}
    End Function

    ''' <summary>
    ''' Narrower snapshot set that covers only snap mode, kind, view and axis.
    ''' </summary>
    Private Function SemanticDimensionPickControls() As Control()
        Return New Control() {SnapModeInput, kindInput, viewInput, axisInput}
    End Function

    ''' <summary>
    ''' Dispatches to the right first-anchor pick by looking up the current ID with ordinal
    ''' comparison. Level marks are checked before leaders, and any ID found in neither list is
    ''' treated as a dimension's first terminal.
    ''' </summary>
    Private Sub BeginExactFirstAnchorPick()
        If Draft.LevelMarks.Any(Function(item) String.Equals(item.AnnotationId, CurrentAnnotationId, StringComparison.Ordinal)) Then
            BeginExactLevelAnchorPick()
        ElseIf Draft.Leaders.Any(Function(item) String.Equals(item.AnnotationId, CurrentAnnotationId, StringComparison.Ordinal)) Then
            BeginExactLeaderAnchorPick()
        Else
            BeginExactDimensionTerminalPick(ProjectionDimensionTerminal.First)
        End If
    End Sub

    Friend Function HitTestProjection(paperPoint As PaperPoint2, tolerancePaperMm As Double) As IReadOnlyList(Of ProjectionPickCandidate) _
        Implements IProjectionAnnotationCanvasHost.HitTestProjection
        Try
            ' The extremum override wins when set. Otherwise the DimensionSecond stage uses the
            ' second extremum selector and every other stage uses the first.
            Dim extremum = If(pickPreferredExtremumOverride.HasValue,
                              pickPreferredExtremumOverride.Value,
                              If(workspace.PickStage = ProjectionElementPickStage.DimensionSecond, SelectedExtremum(secondExtremumInput), SelectedExtremum(firstExtremumInput)))
            Return workspace.HitTestProjectionById(
                paperPoint,
                tolerancePaperMm,
                SelectedViewId(),
                SelectedView(),
                SelectedAxis(),
                extremum,
                activeSnapModesValue)
        Catch
            ' Any hit-test failure cancels the pick before rethrowing, so the canvas never keeps a
            ' stage whose hit-testing fails.
            CancelProjectionPick()
            Throw
        End Try
    End Function

    Friend Function AcceptProjectionPick(candidate As ProjectionPickCandidate) As Boolean _
        Implements IProjectionAnnotationCanvasHost.AcceptProjectionPick
        ' Rejects a snapped candidate whose snap kind is disabled in the active modes. Candidates
        ' without an anchor witness skip this check.
        If candidate IsNot Nothing AndAlso candidate.AnchorWitness IsNot Nothing AndAlso
           Not ProjectionSnapModeUtility.IsEnabled(activeSnapModesValue, candidate.SnapKind) Then
            RaiseStatus("Выбранный режим привязки отключён.", False)
            Return False
        End If
        ' existingRepickCommitObserved is reset here and read only after the workspace call, so
        ' only that call (and whatever it triggers) can set it. acceptingExistingRepick marks that
        ' window.
        existingRepickCommitObserved = False
        acceptingExistingRepick = activeExistingRepick IsNot Nothing
        Try
            Dim acceptance = workspace.AcceptProjectionPick(candidate)
            acceptingExistingRepick = False
            ' The pick has more stages: the status names the next one, and control snapshots and
            ' list state stay as they are.
            If Not acceptance.Completed Then
                Dim currentStage = workspace.PickStage
                Select Case currentStage
                    Case ProjectionElementPickStage.LeaderText : RaiseStatus("Укажите положение текста выноски.", False)
                    Case ProjectionElementPickStage.DimensionPlacement : RaiseStatus("Укажите положение размерной линии.", False)
                    Case ProjectionElementPickStage.LevelPlacement : RaiseStatus("Укажите положение полки отметки уровня.", False)
                    Case Else : RaiseStatus("Выберите вторую габаритную точку на виде.", False)
                End Select
                RaiseEvent CanvasInvalidated(Me, EventArgs.Empty)
                Return True
            End If
            ' When a repick commit was already observed during the workspace call, the control
            ' restore and list reload are skipped here.
            If Not existingRepickCommitObserved Then
                RestoreProjectionPickControls()
            End If
            creationMode = False
            advancedExpanded = False
            If Not existingRepickCommitObserved Then
                ReloadAnnotationList(acceptance.NewAnnotationId, True)
            End If
            RearmPaletteCreationIfNeeded()
            RaiseEvent CanvasInvalidated(Me, EventArgs.Empty)
            Return True
        Catch ex As Exception
            acceptingExistingRepick = False
            CancelProjectionPick()
            RaiseStatus(ex.Message, True)
            Return False
        Finally
            acceptingExistingRepick = False
            existingRepickCommitObserved = False
            activeExistingRepick = Nothing
            PublishPendingAnnotationInputChanged()
        End Try
    End Function

    ''' <summary>
    ''' Finishes a dimension at the placement point. The sequence is restore controls, leave
    ''' creation mode, collapse the advanced section, reload the list selecting the new ID, then
    ''' possibly rearm the palette command.
    ''' </summary>
    Friend Function AcceptDimensionPlacementPoint(paperPoint As PaperPoint2) As Boolean _
        Implements IProjectionAnnotationCanvasHost.AcceptDimensionPlacementPoint
        Try
            Dim acceptance = workspace.CompleteDimensionPick(paperPoint)
            RestoreProjectionPickControls()
            creationMode = False
            advancedExpanded = False
            ReloadAnnotationList(acceptance.NewAnnotationId, True)
            ' Rearming comes after the restore, so the next Begin call snapshots the controls in
            ' their normal state.
            RearmPaletteCreationIfNeeded()
            RaiseEvent CanvasInvalidated(Me, EventArgs.Empty)
            Return True
        Catch ex As Exception
            CancelProjectionPick()
            RaiseStatus(ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same completion sequence as dimensions, applied to the level mark placement stage.
    ''' </summary>
    Friend Function AcceptLevelPlacementPoint(paperPoint As PaperPoint2) As Boolean _
        Implements IProjectionAnnotationCanvasHost.AcceptLevelPlacementPoint
        Try
            Dim acceptance = workspace.CompleteLevelPick(paperPoint)
            RestoreProjectionPickControls()
            creationMode = False
            advancedExpanded = False
            ReloadAnnotationList(acceptance.NewAnnotationId, True)
            RearmPaletteCreationIfNeeded()
            RaiseEvent CanvasInvalidated(Me, EventArgs.Empty)
            Return True
        Catch ex As Exception
            CancelProjectionPick()
            RaiseStatus(ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Preview geometry for the dimension line at the cursor, delegated to workspace without any
    ''' state change.
    ''' </summary>
    Friend Function CreateDimensionPlacementInk(inkRenderer As ProjectionSheetRenderer, paperPoint As PaperPoint2) As SheetDocument _
        Implements IProjectionAnnotationCanvasHost.CreateDimensionPlacementInk
        Return workspace.CreateDimensionPlacementInk(inkRenderer, paperPoint)
    End Function

    Friend Function CreateLevelPlacementInk(inkRenderer As ProjectionSheetRenderer, paperPoint As PaperPoint2) As SheetDocument _
        Implements IProjectionAnnotationCanvasHost.CreateLevelPlacementInk
        Return workspace.CreateLevelPlacementInk(inkRenderer, paperPoint)
    End Function

    ''' <summary>
    ''' Same completion sequence for a leader once its text position is given.
    ''' </summary>
    Friend Function AcceptLeaderTextPoint(paperPoint As PaperPoint2) As Boolean _
        Implements IProjectionAnnotationCanvasHost.AcceptLeaderTextPoint
        Try
            Dim acceptance = workspace.CompleteLeaderPick(paperPoint)
            RestoreProjectionPickControls()
            creationMode = False
            advancedExpanded = False
            ReloadAnnotationList(acceptance.NewAnnotationId, True)
            RearmPaletteCreationIfNeeded()
            RaiseEvent CanvasInvalidated(Me, EventArgs.Empty)
            Return True
        Catch ex As Exception
            CancelProjectionPick()
            RaiseStatus(ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Free text completes from its top-left paper point, and the workspace returns the new ID
    ''' directly rather than an acceptance object.
    ''' </summary>
    Friend Function AcceptFreeTextPoint(paperTopLeft As PaperPoint2) As Boolean _
        Implements IProjectionAnnotationCanvasHost.AcceptFreeTextPoint
        Try
            Dim newId = workspace.CompleteFreeTextPick(paperTopLeft)
            RestoreProjectionPickControls()
            creationMode = False
            advancedExpanded = False
            ReloadAnnotationList(newId, True)
            RearmPaletteCreationIfNeeded()
            RaiseEvent CanvasInvalidated(Me, EventArgs.Empty)
            Return True
        Catch ex As Exception
            CancelProjectionPick()
            RaiseStatus(ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Clearing the palette command first means that any cancel, including the one at the start of
    ''' every Begin method, ends palette chaining unless the caller puts the command back.
    ''' </summary>
    Friend Sub CancelProjectionPick() _
        Implements IProjectionAnnotationCanvasHost.CancelProjectionPick
        activePaletteCreationCommand = Nothing
        workspace.CancelProjectionPick()
        RestoreProjectionPickControls()
        UpdateContextualUi()
    End Sub

    ''' <summary>
    ''' Maps each palette command to its kind index (0 linear, 1 leader, 2 level mark, 3 free text)
    ''' and Begin method. The command is kept only if TryBeginPaletteCreation reports success, and
    ''' an unmatched command leaves executed False.
    ''' </summary>
    Private Sub RearmPaletteCreationIfNeeded()
        '    Если редактируем из палитры, то надо сразу самоактиировать следующую команду и указатель
        If activePaletteCreationCommand Is Nothing Then
            Return
        End If
        Dim command = activePaletteCreationCommand.Value
        Dim executed = False
        Select Case command
            Case ProjectionAnnotationPaletteCommand.LinearDimension
                executed = TryBeginPaletteCreation(0, AddressOf BeginExactAutoAxisDimensionPick, Nothing)
            Case ProjectionAnnotationPaletteCommand.Leader
                executed = TryBeginPaletteCreation(1, AddressOf BeginExactLeaderPick, Nothing)
            Case ProjectionAnnotationPaletteCommand.LevelMark
                executed = TryBeginPaletteCreation(2, AddressOf BeginExactLevelMarkPick, Nothing)
            Case ProjectionAnnotationPaletteCommand.FreeText
                executed = TryBeginPaletteCreation(3, AddressOf BeginFreeTextPick, Nothing)
        End Select
        activePaletteCreationCommand = If(executed, command, CType(Nothing, ProjectionAnnotationPaletteCommand?))
    End Sub

    Friend Function ProjectionPickIsCurrent() As Boolean _
        Implements IProjectionAnnotationCanvasHost.ProjectionPickIsCurrent
        ' When workspace reports the pick as stale, only the local state is reset; workspace
        ' itself is not cancelled here.
        Dim current = workspace.ProjectionPickIsCurrent()
        If Not current Then
            activePaletteCreationCommand = Nothing
            RestoreProjectionPickControls()
        End If
        Return current
    End Function

    ''' <summary>
    ''' Builds the hover caption as snap caption · source caption · optional Z, followed by the raw
    ''' element ID in brackets. Plan geometry always uses the logical kind, while other sources
    ''' prefer the matching basis choice's group and caption.
    ''' </summary>
    Friend Function ProjectionPickCaption(candidate As ProjectionPickCandidate) As String _
        Implements IProjectionAnnotationCanvasHost.ProjectionPickCaption
        If candidate Is Nothing Then Throw New ArgumentNullException(NameOf(candidate))
        Dim choice = workspace.Basis.Choices.FirstOrDefault(Function(item) item.MatchesReference(candidate.Reference))
        Dim caption As String
        If candidate.Reference.Representation = SourceRepresentation.PlanGeometry Then
            caption = candidate.Reference.LogicalKind
        Else
            caption = If(choice Is Nothing, candidate.Reference.LogicalKind, choice.GroupCaption + " · " + choice.Caption)
        End If
        If candidate.AnchorWitness IsNot Nothing Then
            caption = ProjectionSnapFeedback.Describe(candidate).ShortCaption + " · " + caption
        End If
        ' Elevation is shown only during the level anchor stage. For a projected intersection the
        ' Z is the midpoint of the two world anchors: Z 2 and 3 give "Z=2.5 м", with up to six
        ' decimals in the current culture.
        If workspace.PickStage = ProjectionElementPickStage.LevelAnchor AndAlso candidate.AnchorWitness IsNot Nothing Then
            Dim witness = candidate.AnchorWitness
            Dim anchorPoint As ModelPoint3
            If witness.Kind = ProjectionAnchorKind.ProjectedIntersection Then
                Dim intersection = witness.ProjectedIntersection
                Dim first = intersection.FirstAnchor.WorldPoint
                Dim second = intersection.SecondAnchor.WorldPoint
                anchorPoint = New ModelPoint3(first.X * 0.5 + second.X * 0.5, first.Y * 0.5 + second.Y * 0.5, first.Z * 0.5 + second.Z * 0.5)
            Else
                anchorPoint = witness.WorldPoint
            End If
            caption += String.Format(CultureInfo.CurrentCulture, " · Z={0:0.######} м", anchorPoint.Z)
        End If
        ' In VB, + binds tighter than &, so the bracketed ID is assembled first and then appended
        ' to caption.
        Return caption & " [" + candidate.Reference.RawElementId + "]"
    End Function

    ''' <summary>
    ''' Builds the list card as a one-column table with four rows: page buttons, the list (the 100%
    ''' percent row), the automatic dimensions checkbox and the wrapping action buttons. The title,
    ''' checkbox and button row styles are fields rather than new objects.
    ''' </summary>
    Private Function BuildListCard() As Panel
        annotationList.Dock = DockStyle.Fill
        annotationList.Font = modernStyle.RegularFont
        annotationList.IntegralHeight = False
        AddHandler annotationList.SelectedIndexChanged, AddressOf AnnotationSelectionChanged
        GroupSelectorInput.Dock = DockStyle.Top
        GroupSelectorInput.Visible = False
        automaticDimensionsInput.Text = "Автоматические размеры"
        automaticDimensionsInput.AutoSize = True
        ' The checkbox starts from the draft's current setting before its handler is attached, so
        ' this initial assignment does not go through AutomaticDimensionsChanged.
        automaticDimensionsInput.Checked = Draft.ShowAutomaticDimensions
        AddHandler automaticDimensionsInput.CheckedChanged, AddressOf AutomaticDimensionsChanged
        Dim card = modernStyle.CreateCard(10)
        card.Dock = DockStyle.Fill
        Dim table = New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 4}
        table.RowStyles.Add(listTitleRowStyle)
        table.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        table.RowStyles.Add(automaticDimensionsRowStyle)
        table.RowStyles.Add(listButtonsRowStyle)
        listTitlePanel.Dock = DockStyle.Fill
        listTitlePanel.WrapContents = False
        listTitlePanel.AutoScroll = False
        listTitlePanel.Margin = System.Windows.Forms.Padding.Empty
        annotationsPageButton = CompactPageButton("Аннотации", AddressOf ShowAnnotationsPage)
        dimensionsPageButton = CompactPageButton("Размеры", AddressOf ShowDimensionsPage)
        listTitlePanel.Controls.Add(annotationsPageButton)
        listTitlePanel.Controls.Add(dimensionsPageButton)
        table.Controls.Add(listTitlePanel, 0, 0)
        listContentHost.Dock = DockStyle.Fill
        listContentHost.Margin = System.Windows.Forms.Padding.Empty
        listContentHost.Padding = New System.Windows.Forms.Padding(3)
        listContentHost.Controls.Add(GroupSelectorInput)
        listContentHost.Controls.Add(annotationList)
        table.Controls.Add(listContentHost, 0, 1)
        automaticDimensionsInput.Dock = DockStyle.Fill
        automaticDimensionsInput.Margin = New System.Windows.Forms.Padding(0, 4, 0, 4)
        table.Controls.Add(automaticDimensionsInput, 0, 2)
        listButtonsPanel.Dock = DockStyle.Fill
        listButtonsPanel.WrapContents = True
        listButtonsPanel.AutoScroll = False
        listButtonsPanel.Margin = New System.Windows.Forms.Padding(0)
        AddHandler listButtonsPanel.SizeChanged, AddressOf ListButtonsPanelSizeChanged
        newAnnotationButton = ActionButton("Новая", AddressOf BeginNewAnnotation, True, 88)
        ' The lambda reads CurrentAnnotationId at click time, not when the button is built.
        deleteAnnotationButton = ActionButton("Удалить", Sub() RunGuardedUiAction(Sub() DeleteAnnotation(CurrentAnnotationId)), False, 88)
        undoButton = ActionButton("Отменить", Sub() RunGuardedUiAction(Sub() UndoDraft()), False, 88)
        redoButton = ActionButton("Повторить", Sub() RunGuardedUiAction(Sub() RedoDraft()), False, 88)
        newGroupButton = ActionButton("Новая группа", AddressOf BeginNewGroup, True, 110)
        ' Each button goes through a different runner (guarded, dimension-drag or plain UI
        ' action), so exceptions and drag state are handled per action.
        resetGroupButton = ActionButton("Сбросить параметры", Sub() RunDimensionDragUiAction(AddressOf ResetGroupInput), False, 145)
        ungroupButton = ActionButton("Разгруппировать", Sub() RunUiAction(AddressOf UngroupSelectedGroup), False, 125)
        listButtonsPanel.Controls.Add(newAnnotationButton)
        listButtonsPanel.Controls.Add(deleteAnnotationButton)
        listButtonsPanel.Controls.Add(undoButton)
        listButtonsPanel.Controls.Add(redoButton)
        listButtonsPanel.Controls.Add(newGroupButton)
        listButtonsPanel.Controls.Add(resetGroupButton)
        listButtonsPanel.Controls.Add(ungroupButton)
        ' Changing either reference selector refreshes the manual model actions that depend on
        ' both references.
        AddHandler firstReferenceInput.SelectedIndexChanged, Sub(sender, e) UpdateManualModelActions()
        AddHandler secondReferenceInput.SelectedIndexChanged, Sub(sender, e) UpdateManualModelActions()
        table.Controls.Add(listButtonsPanel, 0, 3)
        card.Controls.Add(table)
        Return card
    End Function

    ''' <summary>
    ''' Makes a small auto-sized page tab styled as a non-primary button, wrapping the parameterless
    ''' action as its Click handler.
    ''' </summary>
    Private Function CompactPageButton(caption As String, clickAction As Action) As Button
        Dim pageButton = New Button With {
            .Text = caption,
            .AutoSize = True,
            .Height = 26,
            .Margin = New System.Windows.Forms.Padding(0, 0, 4, 1),
            .Padding = New System.Windows.Forms.Padding(6, 0, 6, 0)}
        modernStyle.ConfigureButton(pageButton, False)
        AddHandler pageButton.Click, Sub(sender, e) clickAction()
        Return pageButton
    End Function

#End Region

End Class
