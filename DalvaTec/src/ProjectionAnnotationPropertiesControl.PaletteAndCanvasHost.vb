' Routes palette commands into annotation creation, undo and redo, or the automatic-dimension
' toggle, and serves the sheet canvas through IProjectionAnnotationCanvasHost for view switching,
' anchor grips and drags. Before a creation command starts, the editor state is captured in a
' PaletteCommandEditorSnapshot, and a start that fails or throws restores it. Most canvas requests
' compare the preview result the canvas holds with CurrentPreviewResult by reference and refuse a
' stale one. The methods share workspace.PickStage, pendingInputKeys,
' activePaletteCreationCommand, activeDimensionDrag and a synchronization depth counter, and
' SetLayoutMode rebuilds the root table for one of two layouts.
Imports DalvaTec.DrawingCore

Partial Friend NotInheritable Class ProjectionAnnotationPropertiesControl
    Inherits UserControl
    Implements IProjectionAnnotationCanvasHost

#Region "Palette commands"

    ''' <summary>
    ''' SelectTool is handled first and always returns True: it drops the active creation command
    ''' and, only when a pick is running, cancels it and raises both events so the canvas drops its
    ''' pick feedback. Every other command goes through the guards below before dispatch.
    ''' </summary>
    Friend Function TryExecutePaletteCommand(command As ProjectionAnnotationPaletteCommand) As Boolean
        If command = ProjectionAnnotationPaletteCommand.SelectTool Then
            activePaletteCreationCommand = Nothing
            If workspace.PickStage <> ProjectionElementPickStage.None Then
                CancelProjectionPick()
                RaiseEvent ProjectionPickCancelled(Me, EventArgs.Empty)
                RaiseEvent CanvasInvalidated(Me, EventArgs.Empty)
            End If
            Return True
        End If

        ' OrElse short-circuits, so TryAllowPaletteCommandStateReplacement and
        ' CanExecutePaletteCommand run only when no pick is in progress, and
        ' CanExecutePaletteCommand runs only after the replacement is allowed.
        If workspace.PickStage <> ProjectionElementPickStage.None OrElse
           Not TryAllowPaletteCommandStateReplacement(command) OrElse
           Not CanExecutePaletteCommand(command) Then
            Return False
        End If

        ' The snapshot is taken before pendingInputKeys is cleared, so a failed dimension start
        ' brings back the pending input as it was. Only the LinearDimension branch passes it on;
        ' other branches let TryBeginPaletteCreation capture a fresh one.
        Dim dimensionDirectionSnapshot As PaletteCommandEditorSnapshot = Nothing
        If CanConsumePaletteDimensionAxisPreference(command) Then
            dimensionDirectionSnapshot = CapturePaletteCommandEditorSnapshot()
            pendingInputKeys = EditorInputKey.None
            UpdateResetInputUi()
            PublishPendingAnnotationInputChanged()
        End If

        Select Case command
            Case ProjectionAnnotationPaletteCommand.AutomaticDimensions
                ' Автоматические размеры являются обратимым режимом отображения,
                ' а не отдельной отменяемой аннотацией: возврат к прежнему
                ' отображению выполняется повторным переключением из палитры.
                SetAutomaticDimensions(Not Draft.ShowAutomaticDimensions)
                Return True
            Case ProjectionAnnotationPaletteCommand.LinearDimension
                ' The integer passed with each command is the entry set in kindInput, here 0 for
                ' dimensions, 1 for leaders, 2 for level marks and 3 for free text.
                Return TryBeginPersistentPaletteCreation(
                    command,
                    0,
                    AddressOf BeginExactAutoAxisDimensionPick,
                    dimensionDirectionSnapshot)
            Case ProjectionAnnotationPaletteCommand.Leader
                Return TryBeginPersistentPaletteCreation(command, 1, AddressOf BeginExactLeaderPick)
            Case ProjectionAnnotationPaletteCommand.LevelMark
                Return TryBeginPersistentPaletteCreation(command, 2, AddressOf BeginExactLevelMarkPick)
            Case ProjectionAnnotationPaletteCommand.FreeText
                Return TryBeginPersistentPaletteCreation(
                    command,
                    3,
                    Function()
                        ' Free text needs no sheet pick, so focusing and selecting the text box
                        ' counts as a successful start.
                        AnnotationTextInput.Focus()
                        AnnotationTextInput.SelectAll()
                        Return True
                    End Function)
            ' Undo and redo also pass the pick and state-replacement guards above, so they are
            ' refused while a pick is running.
            Case ProjectionAnnotationPaletteCommand.Undo
                Return UndoDraft()
            Case ProjectionAnnotationPaletteCommand.Redo
                Return RedoDraft()
        End Select

        ' A command not listed in the Select Case returns False.
        Return False
    End Function

    ''' <summary>
    ''' Records the command only when creation started and clears it otherwise, so
    ''' activePaletteCreationCommand never names a command whose start failed.
    ''' AnnotationViewSwitchVisible reads it to hide view switching during free-text creation.
    ''' </summary>
    Private Function TryBeginPersistentPaletteCreation(
        command As ProjectionAnnotationPaletteCommand,
        kindIndex As Integer,
        beginCreation As Func(Of Boolean),
        Optional snapshot As PaletteCommandEditorSnapshot = Nothing) As Boolean
        Dim result = TryBeginPaletteCreation(kindIndex, beginCreation, snapshot)
        activePaletteCreationCommand = If(result, New ProjectionAnnotationPaletteCommand?(command), Nothing)
        Return result
    End Function

    ''' <summary>
    ''' Steps run in order: start a new annotation, set the kind entry, refresh the contextual UI,
    ''' then invoke the creation callback. A False result or any exception restores the snapshot; an
    ''' exception is also reported as an error status and the method returns False.
    ''' </summary>
    Private Function TryBeginPaletteCreation(
        kindIndex As Integer,
        beginCreation As Func(Of Boolean),
        Optional snapshot As PaletteCommandEditorSnapshot = Nothing) As Boolean
        ' A missing snapshot is captured here, before BeginNewAnnotation changes anything, so it
        ' describes the editor as it was before the new annotation.
        If snapshot Is Nothing Then
            snapshot = CapturePaletteCommandEditorSnapshot()
        End If

        Try
            BeginNewAnnotation()
            RunSynchronized(Sub()
                                kindInput.SelectedIndex = kindIndex
                            End Sub)
            UpdateContextualUi()

            Dim started = beginCreation.Invoke()
            If Not started Then
                RestorePaletteCommandEditorSnapshot(snapshot)
            End If

            Return started
        Catch ex As Exception
            RestorePaletteCommandEditorSnapshot(snapshot)
            RaiseStatus(ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Captures the current annotation id, creation and expansion flags, binding-details selection,
    ''' creation entry snapshot, editor input including the pending input keys, and the editor
    ''' scroll position.
    ''' </summary>
    Private Function CapturePaletteCommandEditorSnapshot() As PaletteCommandEditorSnapshot
        Return New PaletteCommandEditorSnapshot(CurrentAnnotationId,
                                                creationMode,
                                                advancedExpanded,
                                                bindingDetailsExpanded,
                                                bindingDetailsSelectionId,
                                                creationEntrySnapshot,
                                                CaptureEditorInputSnapshot(pendingInputKeys),
                                                editorHost.AutoScrollPosition)
    End Function

    ''' <summary>
    ''' The pick is cancelled before any field is restored. The annotation id is set without
    ''' notification and the list selection is synced inside Enter/ExitSynchronization, with the
    ''' exit in Finally so the depth counter returns to its previous value even if syncing throws.
    ''' </summary>
    Private Sub RestorePaletteCommandEditorSnapshot(snapshot As PaletteCommandEditorSnapshot)
        If snapshot Is Nothing Then Throw New ArgumentNullException(NameOf(snapshot))

        CancelProjectionPick()
        creationMode = snapshot.CreationMode
        advancedExpanded = snapshot.AdvancedExpanded
        bindingDetailsExpanded = snapshot.BindingDetailsExpanded
        bindingDetailsSelectionId = snapshot.BindingDetailsSelectionId
        creationEntrySnapshot = snapshot.CreationEntrySnapshot

        workspace.SetCurrentAnnotationIdWithoutNotification(snapshot.AnnotationId)
        EnterSynchronization()
        Try
            SynchronizeListSelection()
        Finally
            ExitSynchronization()
        End Try
        RestoreEditorInputSnapshot(snapshot.Input)

        ' Each lookup matches the restored id ordinally and yields Nothing when absent; for
        ' example, an id that belongs to none of the three lists gives UpdateExactControls three
        ' Nothing values.
        Dim dimension = Draft.Dimensions.FirstOrDefault(Function(item) String.Equals(item.AnnotationId, snapshot.AnnotationId, StringComparison.Ordinal))
        Dim leader = Draft.Leaders.FirstOrDefault(Function(item) String.Equals(item.AnnotationId, snapshot.AnnotationId, StringComparison.Ordinal))
        Dim levelMark = Draft.LevelMarks.FirstOrDefault(Function(item) String.Equals(item.AnnotationId, snapshot.AnnotationId, StringComparison.Ordinal))
        UpdateExactControls(dimension, leader, levelMark)
        UpdateContextualUi()
        ' WinForms reports AutoScrollPosition as negative offsets but takes positive ones when
        ' set, so the stored values are negated: a panel scrolled 120 px down reads Y = -120 and
        ' is restored by setting 120.
        editorHost.AutoScrollPosition = New Point(
            0 - snapshot.ScrollPosition.X,
            0 - snapshot.ScrollPosition.Y)
    End Sub

    ''' <summary>
    ''' Refuses a new sheet pick while view or axis input is pending, reporting an error status.
    ''' Other pending keys do not block: with only View set, the masked value is nonzero and the
    ''' method returns False; with neither bit set it returns True.
    ''' </summary>
    Private Function TryAllowExistingRepick() As Boolean
        ' Выбор новой опорной точки на листе не должен молча продолжать
        ' уже набранный ввод вида и оси.
        Const inputKeys As EditorInputKey = EditorInputKey.View _
            Or EditorInputKey.Axis
        If (Me.pendingInputKeys And inputKeys) <> EditorInputKey.None Then
            RaiseStatus("Сначала примените или сбросьте ввод аннотации.", True)
            Return False
        End If

        Return True
    End Function

#End Region

#Region "Palette and canvas projection"

    ''' <summary>
    ''' Passes the workspace pick stage through to the canvas.
    ''' </summary>
    Friend ReadOnly Property PickStage As ProjectionElementPickStage Implements IProjectionAnnotationCanvasHost.PickStage
        Get
            Return workspace.PickStage
        End Get
    End Property

    Friend ReadOnly Property SelectedAnnotationViewId As String Implements IProjectionAnnotationCanvasHost.SelectedAnnotationViewId
        Get
            Return SelectedPaletteViewId
        End Get
    End Property

    ''' <summary>
    ''' The view switch is offered only when nothing is mid-flight: no dimension drag, no anchor
    ''' repick or its acceptance, no pending input, no free-text placement pick, and no active
    ''' free-text palette command.
    ''' </summary>
    Friend ReadOnly Property AnnotationViewSwitchVisible As Boolean Implements IProjectionAnnotationCanvasHost.AnnotationViewSwitchVisible
        Get
            Return activeDimensionDrag Is Nothing AndAlso
                   activeExistingRepick Is Nothing AndAlso
                   Not acceptingExistingRepick AndAlso
                   Not HasPendingAnnotationInput AndAlso
                   workspace.PickStage <> ProjectionElementPickStage.FreeTextPosition AndAlso
                   (Not activePaletteCreationCommand.HasValue OrElse
                    activePaletteCreationCommand.Value <> ProjectionAnnotationPaletteCommand.FreeText)
        End Get
    End Property

    ''' <summary>
    ''' Returns False for a null or empty id, for an id that matches no ViewChoice item, and for a
    ''' disabled view or one limited to BeamRowSectionOnly. Items that are not ViewChoice are
    ''' skipped, and the first match decides.
    ''' </summary>
    Friend Function CanActivateAnnotationView(viewId As String) As Boolean
        If String.IsNullOrEmpty(viewId) Then Return False
        For index As Integer = 0 To viewInput.Items.Count - 1
            Dim item = TryCast(viewInput.Items(index), ViewChoice)
            If item IsNot Nothing AndAlso
               String.Equals(item.ViewId, viewId, StringComparison.Ordinal) Then
                Return item.Enabled AndAlso item.SectionMode <> ProjectionSectionMode.BeamRowSectionOnly
            End If
        Next

        Return False
    End Function

    Private Function IProjectionAnnotationCanvasHost_CanActivateAnnotationView(viewId As String) As Boolean _
        Implements IProjectionAnnotationCanvasHost.CanActivateAnnotationView
        Return CanActivateAnnotationView(viewId)
    End Function

    ''' <summary>
    ''' Activation requires both the visible switch and an activatable view. Choosing the view
    ''' already selected returns True without touching input or raising CanvasInvalidated.
    ''' </summary>
    Friend Function TryActivateAnnotationView(viewId As String) As Boolean
        If Not AnnotationViewSwitchVisible OrElse Not CanActivateAnnotationView(viewId) Then
            Return False
        End If

        Dim target As ViewChoice = Nothing
        For index As Integer = 0 To viewInput.Items.Count - 1
            Dim item = TryCast(viewInput.Items(index), ViewChoice)
            If item IsNot Nothing AndAlso
               String.Equals(item.ViewId, viewId, StringComparison.Ordinal) Then
                target = item
                Exit For
            End If
        Next

        If target Is Nothing Then Return False
        If String.Equals(SelectedPaletteViewId, target.ViewId, StringComparison.Ordinal) Then
            Return True
        End If

        ' Both the editor input and pickInputSnapshot are saved before switching so the catch
        ' block can put them back.
        Dim snapshot = CaptureEditorInputSnapshot(pendingInputKeys)
        Dim previousPickInputSnapshot = pickInputSnapshot
        Try
            If Not SelectPaletteViewById(target.ViewId) Then Return False
            ' Captured after the switch so that the pick-cancel snapshot describes input under the
            ' new view.
            Dim targetSnapshot = CaptureEditorInputSnapshot(pendingInputKeys)
            If workspace.PickStage <> ProjectionElementPickStage.None Then
                ' Пока создание ждёт точку на листе, текущий выбор должен быть
                ' перенесён на новый вид, иначе клик будет отнесён к плоскости
                ' прежнего вида.
                workspace.RetargetPersistentCreationPickById(
                    target.ViewId,
                    target.Value,
                    SelectedAxis())
                ' Снимок ввода для отмены выбора обновляется под новый вид.
                pickInputSnapshot = targetSnapshot
            End If
        Catch ex As Exception
            ' Rollback errors are swallowed so the status shows the original exception message,
            ' not one raised while restoring.
            pickInputSnapshot = previousPickInputSnapshot
            Try
                RestoreEditorInputSnapshot(snapshot)
                UpdateContextualUi()
            Catch
            End Try
            RaiseStatus(ex.Message, True)
            Return False
        End Try

        ' Raised only after a successful switch to a different view.
        RaiseEvent CanvasInvalidated(Me, EventArgs.Empty)
        Return True
    End Function

    Private Function IProjectionAnnotationCanvasHost_TryActivateAnnotationView(viewId As String) As Boolean _
        Implements IProjectionAnnotationCanvasHost.TryActivateAnnotationView
        Return TryActivateAnnotationView(viewId)
    End Function

    Friend ReadOnly Property FirstProjectionPickCandidate As DalvaTec.DrawingCore.ProjectionPickCandidate Implements IProjectionAnnotationCanvasHost.FirstProjectionPickCandidate
        Get
            Return workspace.FirstProjectionPickCandidate
        End Get
    End Property

    Friend ReadOnly Property LeaderPickAnchor As ProjectionLeaderPickAnchor Implements IProjectionAnnotationCanvasHost.LeaderPickAnchor
        Get
            Return workspace.LeaderPickAnchor
        End Get
    End Property

    ''' <summary>
    ''' Setting the same id leaves the pick and loaded data alone and only leaves creation mode when
    ''' the annotation exists. A different id cancels any pick, sets the id without notification,
    ''' syncs the list and loads the annotation; an id for no existing annotation keeps the creation
    ''' flags.
    ''' </summary>
    Friend Property CurrentAnnotationId As String Implements IProjectionAnnotationCanvasHost.CurrentAnnotationId
        Get
            Return workspace.CurrentAnnotationId
        End Get
        Set(Value As String)
            If String.Equals(workspace.CurrentAnnotationId, Value, StringComparison.Ordinal) Then
                If AnnotationExists(Value) Then
                    creationMode = False
                    advancedExpanded = False
                End If
            Else
                CancelProjectionPick()
                If AnnotationExists(Value) Then
                    creationMode = False
                    advancedExpanded = False
                End If
                workspace.SetCurrentAnnotationIdWithoutNotification(Value)
                SynchronizeListSelection()
                LoadSelectedAnnotation()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Produces a grip only for the current annotation while the editor is idle and the canvas
    ''' holds the live preview. Leaders are searched before level marks, so a leader match wins; any
    ''' other annotation kind gets no grip and returns False.
    ''' </summary>
    Friend Function TryGetAnnotationAnchorGrip(
        expectedResult As DalvaTec.DrawingCore.ProjectionSheetBuildResult,
        ByRef grip As ProjectionAnnotationAnchorGrip) As Boolean _
        Implements IProjectionAnnotationCanvasHost.TryGetAnnotationAnchorGrip
        grip = Nothing

        ' A disposed, incomplete or replaced preview, a running pick, a drag, a repick, or pending
        ' input each return False with grip left Nothing.
        If expectedResult Is Nothing OrElse
           expectedResult.IsDisposed OrElse
           expectedResult.Document Is Nothing OrElse
           expectedResult.AnnotationResolution Is Nothing OrElse
           Not ReferenceEquals(CurrentPreviewResult(), expectedResult) OrElse
           workspace.PickStage <> ProjectionElementPickStage.None OrElse
           activeDimensionDrag IsNot Nothing OrElse
           activeExistingRepick IsNot Nothing OrElse
           acceptingExistingRepick OrElse
           HasPendingAnnotationInput Then Return False

        Dim annotationId = CurrentAnnotationId
        If String.IsNullOrEmpty(annotationId) Then Return False

        Dim leader = expectedResult.AnnotationResolution.Leaders.
            FirstOrDefault(Function(item) String.Equals(item.Intent.AnnotationId, annotationId, StringComparison.Ordinal))
        If leader IsNot Nothing Then
            Dim leaderAnchorPoint As DalvaTec.DrawingCore.PaperPoint2 = Nothing
            If Not TryProjectAnnotationAnchorToPaper(
                expectedResult,
                leader.Intent.ViewId,
                leader.ProjectedAnchor,
                leaderAnchorPoint) Then
                Return False
            End If

            grip = New ProjectionAnnotationAnchorGrip(
                annotationId,
                leader.Intent.ViewId,
                ProjectionAnnotationAnchorGripKind.Leader,
                leaderAnchorPoint)
            Return True
        End If

        Dim levelMark = expectedResult.AnnotationResolution.LevelMarks.
            FirstOrDefault(Function(item) String.Equals(item.Intent.AnnotationId, annotationId, StringComparison.Ordinal))
        If levelMark Is Nothing Then Return False

        Dim levelAnchorPoint As DalvaTec.DrawingCore.PaperPoint2 = Nothing
        If Not TryProjectAnnotationAnchorToPaper(
            expectedResult,
            levelMark.Intent.ViewId,
            levelMark.ProjectedAnchor,
            levelAnchorPoint) Then
            Return False
        End If

        ' A level mark in the top view gets the TopLevel grip kind; every other view gets
        ' SideLevel.
        grip = New ProjectionAnnotationAnchorGrip(
            annotationId,
            levelMark.Intent.ViewId,
            If(levelMark.Intent.View = ProjectionKind.Top,
               ProjectionAnnotationAnchorGripKind.TopLevel,
               ProjectionAnnotationAnchorGripKind.SideLevel),
            levelAnchorPoint)
        Return True
    End Function

    ''' <summary>
    ''' Converts a view-space anchor to a paper point. The per-view scale override wins over the
    ''' sheet-wide denominator, and NaN, infinite, zero or negative scales return False, as do a
    ''' missing view origin and a ViewSettings lookup that throws.
    ''' </summary>
    Private Function TryProjectAnnotationAnchorToPaper(
        result As DalvaTec.DrawingCore.ProjectionSheetBuildResult,
        viewId As String,
        anchor As DalvaTec.DrawingCore.ViewPoint2,
        ByRef point As DalvaTec.DrawingCore.PaperPoint2) As Boolean
        point = Nothing
        If result Is Nothing OrElse
           result.Document Is Nothing OrElse
           anchor Is Nothing Then
            Return False
        End If

        Dim viewOrigin As DalvaTec.DrawingCore.PaperPoint2 = Nothing
        If Not result.Document.ViewOriginsById.TryGetValue(viewId, viewOrigin) Then
            Return False
        End If

        Dim settings As DalvaTec.DrawingCore.ProjectionViewSettings
        Try
            settings = workspace.Basis.Settings.ViewSettings(viewId)
        Catch
            Return False
        End Try

        Dim scale = If(settings.ScaleDenominatorOverride.HasValue,
                       settings.ScaleDenominatorOverride.Value,
                       workspace.Basis.Settings.ScaleDenominator)
        If Double.IsNaN(scale) OrElse Double.IsInfinity(scale) OrElse scale <= 0.0 Then
            Return False
        End If

        ' U and V are multiplied by 1000 and divided by the scale; Y is flipped against the page
        ' height. For example, with page height 297, origin (40, 100), scale 50 and anchor (2,
        ' 0.5): X = 40 + 40 = 80 and Y = 297 - 100 + 10 = 207.
        point = New DalvaTec.DrawingCore.PaperPoint2(
            viewOrigin.X + anchor.U * 1000.0 / scale,
            result.Document.RenderSpec.PageFormat.HeightMm - viewOrigin.Y + anchor.V * 1000.0 / scale)
        Return True
    End Function

    ''' <summary>
    ''' The grip from the canvas is not trusted as is: a fresh grip is computed from the current
    ''' preview, and id, view and kind must all match. The pick then starts from the fresh grip,
    ''' whose anchor point comes from the live preview.
    ''' </summary>
    Friend Function TryBeginAnnotationAnchorGrip(
        grip As ProjectionAnnotationAnchorGrip,
        expectedResult As DalvaTec.DrawingCore.ProjectionSheetBuildResult) As Boolean _
        Implements IProjectionAnnotationCanvasHost.TryBeginAnnotationAnchorGrip
        If grip Is Nothing OrElse
           Not TryAllowEditorStateReplacement() OrElse
           workspace.PickStage <> ProjectionElementPickStage.None Then Return False

        Dim currentGrip As ProjectionAnnotationAnchorGrip = Nothing
        If Not TryGetAnnotationAnchorGrip(expectedResult, currentGrip) OrElse
           Not String.Equals(currentGrip.AnnotationId, grip.AnnotationId, StringComparison.Ordinal) OrElse
           Not String.Equals(currentGrip.ViewId, grip.ViewId, StringComparison.Ordinal) OrElse
           currentGrip.Kind <> grip.Kind Then
            Return False
        End If

        If grip.Kind = ProjectionAnnotationAnchorGripKind.Leader Then
            Return BeginExactLeaderAnchorPickCore(currentGrip)
        Else
            Return BeginExactLevelAnchorPickCore(currentGrip)
        End If
    End Function

    ''' <summary>
    ''' Delegates directly to the workspace with the candidate point.
    ''' </summary>
    Friend Function TryGetAnnotationAnchorRepickGuide(
        candidatePaperPoint As DalvaTec.DrawingCore.PaperPoint2,
        ByRef guide As ProjectionAnnotationAnchorRepickGuide) As Boolean _
        Implements IProjectionAnnotationCanvasHost.TryGetAnnotationAnchorRepickGuide
        Return workspace.TryGetAnnotationAnchorRepickGuide(candidatePaperPoint, guide)
    End Function

    ''' <summary>
    ''' Checks that the preview has not changed, then only selects the annotation; unlike dimension
    ''' drags, no drag context is stored.
    ''' </summary>
    Friend Function TryBeginAnnotationDrag(
        annotationId As String,
        expectedResult As DalvaTec.DrawingCore.ProjectionSheetBuildResult) As Boolean _
        Implements IProjectionAnnotationCanvasHost.TryBeginAnnotationDrag
        If Not TryAllowEditorStateReplacement() Then Return False

        Dim currentResult = CurrentPreviewResult()
        If expectedResult Is Nothing OrElse
           expectedResult.IsDisposed OrElse
           expectedResult.Document Is Nothing OrElse
           Not ReferenceEquals(currentResult, expectedResult) Then
            RaiseStatus("Предварительный просмотр аннотации изменился до начала перемещения.", True)
            Return False
        End If

        CurrentAnnotationId = annotationId
        Return True
    End Function

    ''' <summary>
    ''' Steps run in order: allow state replacement, require no pick, validate the catalog entry,
    ''' require an available group anchor when the dimension belongs to a group, select the owning
    ''' annotation for user dimensions, then store the drag context and disable the list and editor.
    ''' </summary>
    Friend Function TryBeginDimensionDrag(
        dimensionKey As String,
        expectedResult As DalvaTec.DrawingCore.ProjectionSheetBuildResult) As Boolean _
        Implements IProjectionAnnotationCanvasHost.TryBeginDimensionDrag
        If Not TryAllowEditorStateReplacement() Then Return False
        If workspace.PickStage <> ProjectionElementPickStage.None Then
            RaiseStatus("Сначала завершите или отмените выбор на листе.", True)
            Return False
        End If

        Dim dragEntry As DalvaTec.DrawingCore.ProjectionDimensionCatalogEntry = Nothing
        If Not TryGetDimensionDragEntry(dimensionKey, expectedResult, dragEntry) Then Return False

        Dim targetGroup = Draft.DimensionGroups.FirstOrDefault(Function(item) item.MemberDimensionKeys.Contains(dimensionKey))
        If targetGroup IsNot Nothing Then
            Dim anchorEntry As DalvaTec.DrawingCore.ProjectionDimensionCatalogEntry = Nothing
            If Not expectedResult.DimensionCatalog.TryGet(targetGroup.AnchorDimensionKey, anchorEntry) OrElse
               Not anchorEntry.IsAvailable Then
                RaiseStatus("Якорный размер группы недоступен на текущем листе.", True)
                Return False
            End If
        End If

        ' Для неавтоматического размера перед перемещением выбирается его
        ' аннотация; автоматический размер собственной аннотации не имеет.
        If Not dragEntry.IsAutomatic Then
            ' A user dimension's catalog key is "user:" followed by its annotation id; for
            ' example, annotation "d7" has the key "user:d7".
            Dim dragIntent = Draft.Dimensions.First(Function(item) String.Equals("user:" & item.AnnotationId, dimensionKey, StringComparison.Ordinal))
            CurrentAnnotationId = dragIntent.AnnotationId
            ' Repeated after the selection change, so a preview replaced while the annotation was
            ' selected refuses the drag instead of moving against stale geometry.
            If Not ReferenceEquals(CurrentPreviewResult(), expectedResult) Then
                RaiseStatus("Предварительный просмотр аннотации изменился до начала перемещения.", True)
                Return False
            End If
        End If

        ' If disabling the UI throws, the context is cleared and the UI re-enabled, with errors in
        ' that retry ignored, so a failed start never leaves the list and editor disabled.
        activeDimensionDrag = New DimensionDragContext(dimensionKey, expectedResult)
        Try
            UpdateDimensionDragUiEnabled()
        Catch ex As Exception
            activeDimensionDrag = Nothing
            Try
                UpdateDimensionDragUiEnabled()
            Catch
            End Try
            RaiseStatus(ex.Message, True)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' An end call whose key or result instance differs from the active drag is ignored, so a late
    ''' end from another drag cannot clear the current one. The UI is only touched while the control
    ''' is not disposed.
    ''' </summary>
    Friend Sub EndDimensionDrag(
        dimensionKey As String,
        expectedResult As DalvaTec.DrawingCore.ProjectionSheetBuildResult) _
        Implements IProjectionAnnotationCanvasHost.EndDimensionDrag
        Dim context = activeDimensionDrag
        If context Is Nothing OrElse
           Not String.Equals(context.DimensionKey, dimensionKey, StringComparison.Ordinal) OrElse
           Not ReferenceEquals(context.ExpectedResult, expectedResult) Then Return

        activeDimensionDrag = Nothing
        If Not disposedValue AndAlso Not Me.IsDisposed Then UpdateDimensionDragUiEnabled()
    End Sub

    ''' <summary>
    ''' The preview must be live and carry a dimension catalog, and the entry must exist, be
    ''' available and pass IsGroupCatalogCandidate; on any failure entry is reset to Nothing and an
    ''' error status is raised.
    ''' </summary>
    Private Function TryGetDimensionDragEntry(
        dimensionKey As String,
        expectedResult As DalvaTec.DrawingCore.ProjectionSheetBuildResult,
        ByRef entry As DalvaTec.DrawingCore.ProjectionDimensionCatalogEntry) As Boolean
        entry = Nothing
        Dim currentResult = CurrentPreviewResult()
        If expectedResult Is Nothing OrElse
           expectedResult.IsDisposed OrElse
           expectedResult.Document Is Nothing OrElse
           expectedResult.DimensionCatalog Is Nothing OrElse
           Not ReferenceEquals(currentResult, expectedResult) Then
            RaiseStatus("Предварительный просмотр аннотации изменился до начала перемещения.", True)
            Return False
        End If

        If Not expectedResult.DimensionCatalog.TryGet(dimensionKey, entry) OrElse
           Not entry.IsAvailable OrElse
           Not IsGroupCatalogCandidate(entry) Then
            entry = Nothing
            RaiseStatus("Размер недоступен для перемещения на текущем листе.", True)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' The list card and editor are disabled exactly while a dimension drag is active; Enabled is
    ''' assigned only when it differs.
    ''' </summary>
    Private Sub UpdateDimensionDragUiEnabled()
        Dim enabled = activeDimensionDrag Is Nothing
        If listCard.Enabled <> enabled Then listCard.Enabled = enabled
        If editorSurfaceHost.Enabled <> enabled Then editorSurfaceHost.Enabled = enabled
    End Sub

    ''' <summary>
    ''' Accepts only BookWide and LabCompact. The first call always builds the layout; later calls
    ''' with the current mode return early. Both cards are removed and re-added with fresh column
    ''' and row styles: side by side with a fixed 235 px list column, or stacked with a computed
    ''' list row height.
    ''' </summary>
    Friend Sub SetLayoutMode(mode As ProjectionAnnotationPropertiesLayoutMode)
        If mode <> ProjectionAnnotationPropertiesLayoutMode.BookWide AndAlso
           mode <> ProjectionAnnotationPropertiesLayoutMode.LabCompact Then
            Throw New ArgumentOutOfRangeException(NameOf(mode))
        End If
        If layoutInitialized AndAlso layoutModeValue = mode Then Return

        layoutRoot.SuspendLayout()
        Try
            layoutRoot.Controls.Remove(listCard)
            layoutRoot.Controls.Remove(editorSurfaceHost)
            layoutRoot.ColumnStyles.Clear()
            layoutRoot.RowStyles.Clear()
            If mode = ProjectionAnnotationPropertiesLayoutMode.BookWide Then
                layoutRoot.ColumnCount = 2
                layoutRoot.RowCount = 1
                layoutRoot.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 235.0F))
                layoutRoot.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
                layoutRoot.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
                listCard.Margin = New Padding(0, 0, 10, 0)
                editorSurfaceHost.Margin = New Padding(0)
                layoutRoot.Controls.Add(listCard, 0, 0)
                layoutRoot.Controls.Add(editorSurfaceHost, 1, 0)
                listButtonsRowStyle.Height = 78.0F
                listTitleRowStyle.Height = 32.0F
                automaticDimensionsRowStyle.Height = 32.0F
                listCard.Padding = New Padding(10)
                editorCard.Padding = New Padding(10)
                editorPrimaryRowStyle.Height = 46.0F
                groupPrimaryRowStyle.Height = 46.0F
                ConfigureListCommandLayout(False)
                ConfigureEditorDensity(False)
            Else
                layoutRoot.ColumnCount = 1
                layoutRoot.RowCount = 2
                layoutRoot.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
                listTitleRowStyle.Height = 28.0F
                automaticDimensionsRowStyle.Height = 28.0F
                listCard.Padding = New Padding(6)
                editorCard.Padding = New Padding(4)
                ' Три видимые строки списка достаточны для выбора, а остаток
                ' палитры отдаётся редактору. Базовая высота вычисляется явно,
                ' без чтения текущей ширины вкладки.
                Dim compactListHeight As Single = listCard.Padding.Vertical +
                                        CInt(listTitleRowStyle.Height) +
                                        CInt(automaticDimensionsRowStyle.Height) +
                                        39 +
                                        Math.Max(1, annotationList.ItemHeight) * 3 +
                                        30
                compactListBaseHeight = compactListHeight
                compactListRowStyle.Height = compactListHeight
                layoutRoot.RowStyles.Add(compactListRowStyle)
                layoutRoot.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
                listCard.Margin = New Padding(0, 0, 0, 8)
                editorSurfaceHost.Margin = New Padding(0)
                layoutRoot.Controls.Add(listCard, 0, 0)
                layoutRoot.Controls.Add(editorSurfaceHost, 0, 1)
                listButtonsRowStyle.Height = 39.0F
                editorPrimaryRowStyle.Height = 40.0F
                groupPrimaryRowStyle.Height = 40.0F
                ConfigureListCommandLayout(True)
                ConfigureEditorDensity(True)
                ' The compact layout always starts with binding details collapsed.
                bindingDetailsExpanded = False
            End If
            layoutModeValue = mode
            layoutInitialized = True
        Finally
            ' ResumeLayout sits in Finally so layout resumes even when restyling throws; the UI
            ' refresh calls run only after a successful rebuild.
            layoutRoot.ResumeLayout(True)
        End Try

        UpdateContextualUi()
        UpdateGroupPageUi()
        ResetEditorScroll()
    End Sub

#End Region

#Region "Synchronization"

    ''' <summary>
    ''' A depth counter rather than a flag, so nested Enter calls keep synchronization active until
    ''' every matching exit has run.
    ''' </summary>
    Private ReadOnly Property IsSynchronizing As Boolean
        Get
            Return synchronizationDepth > 0
        End Get
    End Property

    ''' <summary>
    ''' Each call must be paired with ExitSynchronization in a Finally block, as in
    ''' RestorePaletteCommandEditorSnapshot, or the depth never returns to zero.
    ''' </summary>
    Private Sub EnterSynchronization()
        synchronizationDepth += 1
    End Sub

#End Region

End Class
