' Starts and retargets interactive annotation picks (dimensions, leaders, level marks, free text)
' on a projection preview, and hit-tests paper points against the preview's pick map. Each
' Begin*Core routine first cancels any running pick, then checks the basis, view, preview and pick
' map, and only after all checks pass writes the shared pick fields (map, preview, view id, kind,
' axis, operation, stage). Public entry points either forward to a core with a fixed operation, or
' look an existing annotation up in Draft and add its id afterwards. The stage field ties the two
' halves together: while it is None, hit tests use the live preview and the caller's view, and
' once a pick is running they use the stored map, view and axis.
Imports DalvaTec.DrawingCore

Partial Friend NotInheritable Class ProjectionAnnotationWorkspace
    Implements IDisposable

    ''' <summary>
    ''' Starts a dimension pick whose first axis comes from the view, not the caller. The requested
    ''' axis is kept only as the auto-axis fallback.
    ''' </summary>
    Friend Sub BeginExactAutoAxisDimensionPickById(
        viewId As String,
        view As ProjectionKind,
        axis As SemanticAxis)
        ValidateViewById(viewId, view)
        EnsureViewEnabled(viewId)
        ' This check runs before BeginDimensionPickCore cancels the current pick, so a
        ' beam-row-section view is rejected while any running pick is left untouched.
        If Basis.Settings.ViewSettings(viewId).SectionMode = ProjectionSectionMode.BeamRowSectionOnly Then
            Throw New InvalidOperationException(
                "Балочное сечение не поддерживает ручные аннотации.")
        End If

        ' Left views measure along Y and every other view along X. For example, view = Top gives
        ' firstAxis = X whatever axis was requested.
        Dim firstAxis As SemanticAxis = If(view = ProjectionKind.Left, SemanticAxis.Y, SemanticAxis.X)
        BeginDimensionPickCore(
            viewId,
            view,
            firstAxis,
            ProjectionAnnotationPickOperation.ExactAutoAxisDimensionCreate)
        ' Assigned after the core call returns, so the fallback is only recorded once the pick has
        ' actually started.
        pickAutoAxisFallback = axis
    End Sub

    ''' <summary>
    ''' Moves a running persistent creation pick to another view without calling
    ''' CancelProjectionPick. The stored pick map, preview, operation and leader text or level
    ''' settings are therefore kept, while view, axis, stage and all picked candidates are reset.
    ''' </summary>
    Friend Sub RetargetPersistentCreationPickById(
        viewId As String,
        view As ProjectionKind,
        selectedAxis As SemanticAxis)
        ThrowIfUnavailable()
        ' A pick must already be in progress, because the Select below branches on its stored
        ' operation.
        ValidateProjectionPickState()
        ValidateViewById(viewId, view)
        Dim viewSettings As ProjectionViewSettings = Basis.Settings.ViewSettings(viewId)
        If Not viewSettings.Enabled Then
            Throw New InvalidOperationException("Выбранный вид отключён.")
        End If

        If viewSettings.SectionMode = ProjectionSectionMode.BeamRowSectionOnly Then
            Throw New InvalidOperationException(
                "Балочное сечение не поддерживает ручные аннотации.")
        End If

        ' The caller's axis is checked even for auto-axis and level picks, where it is not used as
        ' the first axis.
        If Not ProjectionAnnotationValidation.IsDimensionAxisAvailable(view, selectedAxis) Then
            Throw New ArgumentException("Ось недоступна для выбранного вида.", NameOf(selectedAxis))
        End If

        Dim firstAxis As SemanticAxis
        Dim stage As ProjectionElementPickStage
        ' Each creation operation restarts at its own first stage. For example, ExactLevelCreate
        ' retargeted to a Left view gets axis Y and stage LevelAnchor, and ExactLeaderCreate uses
        ' the selected axis directly.
        Select Case pickOperationValue
            Case ProjectionAnnotationPickOperation.ExactAutoAxisDimensionCreate
                firstAxis = If(view = ProjectionKind.Left, SemanticAxis.Y, SemanticAxis.X)
                stage = ProjectionElementPickStage.DimensionFirst
            Case ProjectionAnnotationPickOperation.ExactLeaderCreate
                firstAxis = selectedAxis
                stage = ProjectionElementPickStage.LeaderAnchor
            Case ProjectionAnnotationPickOperation.ExactLevelCreate
                firstAxis = If(view = ProjectionKind.Left, SemanticAxis.Y, SemanticAxis.X)
                stage = ProjectionElementPickStage.LevelAnchor
            Case Else
                ' Terminal picks and anchor re-picks edit one existing annotation tied to its own
                ' view, so they cannot be moved to another view.
                Throw New InvalidOperationException(
                    "Перенос на другой вид доступен только для постоянного инструмента создания.")
        End Select

        pickViewId = viewId
        pickView = view
        pickAxis = firstAxis
        ' Only the auto-axis dimension keeps the selected axis as a fallback, because its pickAxis
        ' is derived from the view.
        If pickOperationValue =
            ProjectionAnnotationPickOperation.ExactAutoAxisDimensionCreate Then
            pickAutoAxisFallback = selectedAxis
        End If
        ' Candidates picked on the previous view have no meaning on the new one, so they are
        ' cleared before the stage is reset.
        ClearDimensionPlacementCandidate()
        firstPickCandidateValue = Nothing
        secondPickCandidateValue = Nothing
        leaderPickAnchorValue = Nothing
        pickAnnotationIdValue = Nothing
        pickStageValue = stage
    End Sub

    ''' <summary>
    ''' Re-picks one end of an existing dimension, reusing that dimension's view and first-feature
    ''' axis.
    ''' </summary>
    Friend Sub BeginExactDimensionTerminalPick(
        annotationId As String,
        terminal As ProjectionDimensionTerminal)
        ThrowIfUnavailable()
        ' Only the two named terminals are accepted, so any other enum value fails before any
        ' state changes.
        If terminal <> ProjectionDimensionTerminal.First AndAlso
            terminal <> ProjectionDimensionTerminal.Second Then
            Throw New ArgumentOutOfRangeException(NameOf(terminal))
        End If

        ' Looks the dimension up by annotation id. The first match wins, and a missing id throws
        ' before the running pick is cancelled.
        Dim dimension = Draft.Dimensions.FirstOrDefault(
            Function(item) item.AnnotationId = annotationId)
        If dimension Is Nothing Then Throw New KeyNotFoundException("Размер не найден.")

        BeginDimensionPickCore(
            dimension.ViewId,
            dimension.View,
            dimension.FirstFeature.Axis,
            ProjectionAnnotationPickOperation.ExactDimensionTerminal)
        ' Set after the core call so that the target annotation and terminal describe the freshly
        ' started pick.
        pickAnnotationIdValue = dimension.AnnotationId
        pickDimensionTerminalValue = terminal
    End Sub

    ''' <summary>
    ''' Same steps as BeginDimensionPickCore, except that the view id comes from
    ''' LegacyCanonicalViewId for the kind and the view id is not validated.
    ''' </summary>
    Private Sub BeginDimensionPickLegacy(
        view As ProjectionKind,
        axis As SemanticAxis,
        operation As ProjectionAnnotationPickOperation)
        ThrowIfUnavailable()
        ' Cancels before validating. If any check below throws, the previous pick has already
        ' ended and no new one has begun.
        CancelProjectionPick()
        host.ValidateBasis(Basis)
        Dim preview = PreviewCandidate
        ' A disposed preview or result would hand out a pick map that is no longer valid, so both
        ' are checked before PickMap is read.
        If preview Is Nothing OrElse preview.IsDisposed OrElse
            preview.Result Is Nothing OrElse preview.Result.IsDisposed Then
            Throw New InvalidOperationException("Предварительный просмотр недоступен.")
        End If
        Dim pickMap As ProjectionPickMap = preview.Result.PickMap
        If pickMap Is Nothing Then
            Throw New InvalidOperationException(
                "Карта выбора на виде недоступна.")
        End If
        If Not ProjectionAnnotationValidation.IsDimensionAxisAvailable(view, axis) Then
            Throw New ArgumentException("Ось недоступна для выбранного вида.", NameOf(axis))
        End If

        pickMapValue = pickMap
        pickPreviewCandidate = preview
        pickViewId = LegacyCanonicalViewId(view)
        pickView = view
        pickAxis = axis
        pickOperationValue = operation
        pickStageValue = ProjectionElementPickStage.DimensionFirst
    End Sub

    ''' <summary>
    ''' Shared start for dimension picks. All checks run before any pick field is written, so a
    ''' failure never leaves a half-initialised pick, only a cancelled one.
    ''' </summary>
    Private Sub BeginDimensionPickCore(
        viewId As String,
        view As ProjectionKind,
        axis As SemanticAxis,
        operation As ProjectionAnnotationPickOperation)
        ThrowIfUnavailable()
        CancelProjectionPick()
        host.ValidateBasis(Basis)
        ' Confirms that viewId and the view kind agree before the id is stored as the pick's view.
        ValidateViewById(viewId, view)
        Dim preview = PreviewCandidate
        If preview Is Nothing OrElse preview.IsDisposed OrElse
            preview.Result Is Nothing OrElse preview.Result.IsDisposed Then
            Throw New InvalidOperationException("Предварительный просмотр недоступен.")
        End If
        Dim pickMap As ProjectionPickMap = preview.Result.PickMap
        If pickMap Is Nothing Then
            Throw New InvalidOperationException(
                "Карта выбора на виде недоступна.")
        End If
        If Not ProjectionAnnotationValidation.IsDimensionAxisAvailable(view, axis) Then
            Throw New ArgumentException("Ось недоступна для выбранного вида.", NameOf(axis))
        End If

        ' The map and preview are captured now, so later hit tests during this pick use this
        ' snapshot rather than whatever PreviewCandidate becomes.
        pickMapValue = pickMap
        pickPreviewCandidate = preview
        pickViewId = viewId
        pickView = view
        pickAxis = axis
        pickOperationValue = operation
        ' Every dimension pick, including a terminal re-pick, starts at the first-feature stage.
        pickStageValue = ProjectionElementPickStage.DimensionFirst
    End Sub
    ''' <summary>
    ''' Overload that takes only a view kind and maps it to its canonical view id for a semantic
    ''' leader.
    ''' </summary>
    Friend Sub BeginLeaderPick(view As ProjectionKind, axis As SemanticAxis, text As String)
        BeginLeaderPickById(LegacyCanonicalViewId(view), view, axis, text)
    End Sub

    Friend Sub BeginLeaderPickById(
        viewId As String,
        view As ProjectionKind,
        axis As SemanticAxis,
        text As String)
        BeginLeaderPickCore(
            viewId,
            view,
            axis,
            text,
            ProjectionAnnotationPickOperation.SemanticLeaderCreate)
    End Sub

    ''' <summary>
    ''' Exact-leader overload that takes only a view kind and maps it to its canonical view id.
    ''' </summary>
    Friend Sub BeginExactLeaderPick(
        view As ProjectionKind,
        axis As SemanticAxis,
        text As String)
        BeginExactLeaderPickById(LegacyCanonicalViewId(view), view, axis, text)
    End Sub

    Friend Sub BeginExactLeaderPickById(
        viewId As String,
        view As ProjectionKind,
        axis As SemanticAxis,
        text As String)
        BeginLeaderPickCore(
            viewId,
            view,
            axis,
            text,
            ProjectionAnnotationPickOperation.ExactLeaderCreate)
    End Sub

    ''' <summary>
    ''' Re-picks the anchor of an existing leader, reusing its view, anchor-feature axis and current
    ''' text, so the text passes RequiredText again.
    ''' </summary>
    Friend Sub BeginExactLeaderAnchorPick(annotationId As String)
        ThrowIfUnavailable()
        Dim leader = Draft.Leaders.FirstOrDefault(
            Function(item) item.AnnotationId = annotationId)
        If leader Is Nothing Then Throw New KeyNotFoundException("Выноска не найдена.")
        BeginLeaderPickCore(
            leader.ViewId,
            leader.View,
            leader.AnchorFeature.Axis,
            leader.Text,
            ProjectionAnnotationPickOperation.ExactLeaderAnchor)
        ' Written after the core's CancelProjectionPick, so it is not wiped by the restart.
        pickAnnotationIdValue = leader.AnnotationId
    End Sub

    '\brief Start an exact leader-anchor re-pick for a manual grip.
    Friend Sub BeginExactLeaderAnchorGripPick(
        annotationId As String,
        anchorPaper As PaperPoint2)
        If anchorPaper Is Nothing Then Throw New ArgumentNullException(NameOf(anchorPaper))
        Dim leader = Draft.Leaders.FirstOrDefault(
            Function(item) item.AnnotationId = annotationId)
        If leader Is Nothing Then Throw New KeyNotFoundException("Выноска не найдена.")
        ' The leader is looked up here and again inside this call. The local copy supplies the
        ' offset for the placement below.
        BeginExactLeaderAnchorPick(annotationId)
        ' The placement is recorded after the pick starts. X adds the manual offset and Y
        ' subtracts it: anchor (100, 50) with offset (5, 8) gives (105, 42), with a last argument
        ' of 0.
        anchorRepickPlacementValue = New ProjectionAnnotationAnchorRepickPlacement(
            leader.AnnotationId,
            leader.ViewId,
            ProjectionAnnotationAnchorRepickKind.Leader,
            anchorPaper.X + leader.PaperManualOffset.X,
            anchorPaper.Y - leader.PaperManualOffset.Y,
            0.0R)
    End Sub

    Private Sub BeginLeaderPickCore(
        viewId As String,
        view As ProjectionKind,
        axis As SemanticAxis,
        text As String,
        operation As ProjectionAnnotationPickOperation)
        ThrowIfUnavailable()
        CancelProjectionPick()
        host.ValidateBasis(Basis)
        ValidateViewById(viewId, view)
        Dim viewSettings = Basis.Settings.ViewSettings(viewId)
        If Not viewSettings.Enabled Then
            Throw New InvalidOperationException("Выбранный вид отключён.")
        End If
        ' Beam-row sections reject every leader. Section-only views reject only semantic leaders,
        ' so exact leaders may still be placed on a section-only view.
        If viewSettings.SectionMode = ProjectionSectionMode.BeamRowSectionOnly OrElse
            (viewSettings.SectionMode = ProjectionSectionMode.SectionOnly AndAlso
            operation = ProjectionAnnotationPickOperation.SemanticLeaderCreate) Then
            Throw New InvalidOperationException(
                "Выноску на виде можно создать только для обычного вида.")
        End If
        If Not ProjectionAnnotationValidation.IsDimensionAxisAvailable(view, axis) Then
            Throw New ArgumentException("Ось недоступна для выбранного вида.", NameOf(axis))
        End If
        ' The text is validated after the view and axis checks but before the preview checks, and
        ' the validated result is the value stored below.
        Dim annotationText = ProjectionAnnotationValidation.RequiredText(text, NameOf(text))
        Dim preview = PreviewCandidate
        If preview Is Nothing OrElse preview.IsDisposed OrElse
            preview.Result Is Nothing OrElse preview.Result.IsDisposed Then
            Throw New InvalidOperationException("Предварительный просмотр недоступен.")
        End If
        Dim pickMap As ProjectionPickMap = preview.Result.PickMap
        If pickMap Is Nothing Then
            Throw New InvalidOperationException(
                "Карта выбора на виде недоступна.")
        End If

        pickMapValue = pickMap
        pickPreviewCandidate = preview
        pickViewId = viewId
        pickView = view
        pickAxis = axis
        leaderPickTextValue = annotationText
        pickOperationValue = operation
        ' Leader picks begin at the anchor stage, so hit tests from here on use the leader's
        ' stored axis.
        pickStageValue = ProjectionElementPickStage.LeaderAnchor
    End Sub

    ''' <summary>
    ''' Overload that takes only a view kind and maps it to its canonical view id.
    ''' </summary>
    Friend Sub BeginExactLevelMarkPick(
        view As ProjectionKind,
        offset As PaperPoint2,
        datumMode As ProjectionLevelDatumMode,
        datumElevationMetres As Double)
        BeginExactLevelMarkPickById(
            LegacyCanonicalViewId(view),
            view,
            offset,
            datumMode,
            datumElevationMetres)
    End Sub

    Friend Sub BeginExactLevelMarkPickById(
        viewId As String,
        view As ProjectionKind,
        offset As PaperPoint2,
        datumMode As ProjectionLevelDatumMode,
        datumElevationMetres As Double)
        ' Null is rejected here because BeginLevelPickCore stores the offset without checking it.
        If offset Is Nothing Then Throw New ArgumentNullException(NameOf(offset))
        BeginLevelPickCore(
            viewId,
            view,
            offset,
            datumMode,
            datumElevationMetres,
            ProjectionAnnotationPickOperation.ExactLevelCreate)
    End Sub

    ''' <summary>
    ''' Re-picks the anchor of an existing level mark, carrying over its manual offset, datum mode
    ''' and datum elevation so the core checks them again.
    ''' </summary>
    Friend Sub BeginExactLevelAnchorPick(annotationId As String)
        ThrowIfUnavailable()
        Dim level = Draft.LevelMarks.FirstOrDefault(
            Function(item) item.AnnotationId = annotationId)
        If level Is Nothing Then Throw New KeyNotFoundException("Отметка уровня не найдена.")
        BeginLevelPickCore(
            level.ViewId,
            level.View,
            level.PaperManualOffset,
            level.DatumMode,
            level.DatumElevationMetres,
            ProjectionAnnotationPickOperation.ExactLevelAnchor)
        ' Written after the core's CancelProjectionPick so that the annotation id belongs to the
        ' new pick.
        pickAnnotationIdValue = level.AnnotationId
    End Sub

    '\brief Start an exact level-anchor re-pick for a manual grip.
    Friend Sub BeginExactLevelAnchorGripPick(
        annotationId As String,
        anchorPaper As PaperPoint2)
        If anchorPaper Is Nothing Then Throw New ArgumentNullException(NameOf(anchorPaper))
        Dim level = Draft.LevelMarks.FirstOrDefault(
            Function(item) item.AnnotationId = annotationId)
        If level Is Nothing Then Throw New KeyNotFoundException("Отметка уровня не найдена.")
        BeginExactLevelAnchorPick(annotationId)
        ' Top views use the same placement rule as leaders: X plus the offset X, Y minus the
        ' offset Y, and a last argument of 0.
        If level.View = ProjectionKind.Top Then
            anchorRepickPlacementValue = New ProjectionAnnotationAnchorRepickPlacement(
                level.AnnotationId,
                level.ViewId,
                ProjectionAnnotationAnchorRepickKind.TopLevel,
                anchorPaper.X + level.PaperManualOffset.X,
                anchorPaper.Y - level.PaperManualOffset.Y,
                0.0R)
            Return
        End If

        ' Side views place the grip on an elbow. With offset Y = 0, elbowY = 3 and Y rises by 3.
        ' With offset Y = 1, elbowY = 2 is raised to the floor 2.1213203435596424. With offset Y =
        ' 5, elbowY = -2, so signY = -1 and Y drops by about 2.12.
        Dim elbowY As Double = 3.0R - level.PaperManualOffset.Y
        ' A zero elbow counts as positive, so signY is never 0 and the last placement argument is
        ' always +1 or -1.
        Dim signY As Double = If(elbowY < 0.0R, -1.0R, 1.0R)
        anchorRepickPlacementValue = New ProjectionAnnotationAnchorRepickPlacement(
            level.AnnotationId,
            level.ViewId,
            ProjectionAnnotationAnchorRepickKind.SideLevel,
            anchorPaper.X + level.PaperManualOffset.X,
            anchorPaper.Y + signY * Math.Max(Math.Abs(elbowY), 2.1213203435596424R),
            signY)
    End Sub

    Private Sub BeginLevelPickCore(
        viewId As String,
        view As ProjectionKind,
        offset As PaperPoint2,
        datumMode As ProjectionLevelDatumMode,
        datumElevationMetres As Double,
        operation As ProjectionAnnotationPickOperation)
        ThrowIfUnavailable()
        CancelProjectionPick()
        host.ValidateBasis(Basis)
        ValidateViewById(viewId, view)
        Dim viewSettings = Basis.Settings.ViewSettings(viewId)
        If Not viewSettings.Enabled Then
            Throw New InvalidOperationException("Выбранный вид отключён.")
        End If
        If viewSettings.SectionMode = ProjectionSectionMode.BeamRowSectionOnly Then
            Throw New InvalidOperationException(
                "Отметку уровня можно создать только для обычного вида.")
        End If
        ' The axis is derived from the view, as in auto-axis dimensions, so callers cannot choose
        ' a level axis.
        Dim axis As SemanticAxis = If(view = ProjectionKind.Left, SemanticAxis.Y, SemanticAxis.X)
        If datumMode <> ProjectionLevelDatumMode.Absolute AndAlso
            datumMode <> ProjectionLevelDatumMode.Relative Then
            Throw New ArgumentOutOfRangeException(NameOf(datumMode))
        End If
        ' NaN and infinities are rejected before the Absolute check, because NaN <> 0 would
        ' otherwise produce a misleading message.
        If Double.IsNaN(datumElevationMetres) OrElse
            Double.IsInfinity(datumElevationMetres) Then
            Throw New ArgumentOutOfRangeException(
                NameOf(datumElevationMetres))
        End If
        ' Absolute marks must use a zero datum. Relative 1.5 is accepted, while Absolute 1.5
        ' throws. Negative zero passes, because -0.0 <> 0.0 is False.
        If datumMode = ProjectionLevelDatumMode.Absolute AndAlso
            datumElevationMetres <> 0.0R Then
            Throw New ArgumentException(
                "Абсолютная отметка должна использовать нулевой уровень отсчёта.",
                NameOf(datumElevationMetres))
        End If
        Dim preview = PreviewCandidate
        If preview Is Nothing OrElse preview.IsDisposed OrElse
            preview.Result Is Nothing OrElse preview.Result.IsDisposed Then
            Throw New InvalidOperationException("Предварительный просмотр недоступен.")
        End If
        Dim pickMap As ProjectionPickMap = preview.Result.PickMap
        If pickMap Is Nothing Then
            Throw New InvalidOperationException(
                "Карта выбора на виде недоступна.")
        End If

        pickMapValue = pickMap
        pickPreviewCandidate = preview
        pickViewId = viewId
        pickView = view
        pickAxis = axis
        levelPickOffsetValue = offset
        levelPickDatumModeValue = datumMode
        ' Since -0.0 = 0.0 is True, this replaces negative zero with positive zero, so a stored
        ' zero datum never carries a minus sign.
        levelPickDatumElevationValue =
            If(datumElevationMetres = 0.0R, 0.0R, datumElevationMetres)
        pickOperationValue = operation
        pickStageValue = ProjectionElementPickStage.LevelAnchor
    End Sub

    ''' <summary>
    ''' Free text has no view, axis or anchor, so only the text, pick map and preview are stored,
    ''' and the pick begins directly at the position stage.
    ''' </summary>
    Friend Sub BeginFreeTextPick(text As String)
        ThrowIfUnavailable()
        ' Unlike the leader core, the text is checked before CancelProjectionPick, so empty text
        ' throws while the current pick keeps running.
        Dim freeText = ProjectionAnnotationValidation.RequiredText(text, NameOf(text))
        CancelProjectionPick()
        host.ValidateBasis(Basis)
        Dim preview = PreviewCandidate
        If preview Is Nothing OrElse preview.IsDisposed OrElse
            preview.Result Is Nothing OrElse preview.Result.IsDisposed Then
            Throw New InvalidOperationException("Предварительный просмотр недоступен.")
        End If
        Dim pickMap As ProjectionPickMap = preview.Result.PickMap
        If pickMap Is Nothing Then
            Throw New InvalidOperationException(
                "Карта выбора на виде недоступна.")
        End If

        pickMapValue = pickMap
        pickPreviewCandidate = preview
        freeTextPickTextValue = freeText
        pickOperationValue = ProjectionAnnotationPickOperation.FreeTextCreate
        pickStageValue = ProjectionElementPickStage.FreeTextPosition
    End Sub

    ''' <summary>
    ''' Convenience overload that allows every snap mode.
    ''' </summary>
    Friend Function HitTestProjection(
        paperPoint As PaperPoint2,
        tolerancePaperMm As Double,
        currentView As ProjectionKind,
        currentAxis As SemanticAxis,
        preferredExtremum As SemanticExtremum) As IReadOnlyList(Of ProjectionPickCandidate)
        Return HitTestProjection(
            paperPoint,
            tolerancePaperMm,
            currentView,
            currentAxis,
            preferredExtremum,
            ProjectionSnapModes.All)
    End Function

    ''' <summary>
    ''' Stage None means no pick is running. In that case the caller's view and axis are tested
    ''' against the live preview. Otherwise the stored map, view and axis are used, and currentView
    ''' and currentAxis are ignored.
    ''' </summary>
    Friend Function HitTestProjection(
        paperPoint As PaperPoint2,
        tolerancePaperMm As Double,
        currentView As ProjectionKind,
        currentAxis As SemanticAxis,
        preferredExtremum As SemanticExtremum,
        snapModes As ProjectionSnapModes) As IReadOnlyList(Of ProjectionPickCandidate)
        ThrowIfUnavailable()
        ' Snap modes are validated on every call, but only the exact hit test below receives them.
        ProjectionSnapModeUtility.Validate(snapModes, NameOf(snapModes))
        If pickStageValue = ProjectionElementPickStage.None Then
            host.ValidateBasis(Basis)
            Dim preview = PreviewCandidate
            If preview Is Nothing OrElse preview.IsDisposed OrElse
                preview.Result Is Nothing OrElse preview.Result.IsDisposed OrElse
                preview.Result.PickMap Is Nothing Then
                Throw New InvalidOperationException("Предварительный просмотр недоступен.")
            End If
            Return preview.Result.PickMap.HitTest(
                currentView,
                currentAxis,
                paperPoint,
                tolerancePaperMm,
                preferredExtremum)
        End If
        ValidateProjectionPickState()
        ' Placement stages choose a free paper position rather than geometry, so a hit test during
        ' them is refused.
        If pickStageValue = ProjectionElementPickStage.FreeTextPosition OrElse
            pickStageValue = ProjectionElementPickStage.DimensionPlacement OrElse
            pickStageValue = ProjectionElementPickStage.LevelPlacement Then
            Throw New InvalidOperationException(
                "Положение аннотации выбирается на листе без привязки к геометрии.")
        End If
        ' Exact operations go through HitTestExact with snap modes. Other operations use the plain
        ' HitTest.
        If PickRequiresExactWitness() Then
            Dim exact = pickMapValue.HitTestExact(
                pickViewId,
                pickView,
                pickAxis,
                paperPoint,
                tolerancePaperMm,
                preferredExtremum,
                snapModes)
            ' For level anchors, a candidate that needs physical validation is kept only when the
            ' stored map accepts its reference and witness for this view. Other candidates pass
            ' unchanged.
            If pickStageValue = ProjectionElementPickStage.LevelAnchor Then
                ' ToArray evaluates the filter immediately, so the returned list does not re-read
                ' the pick fields later.
                Return exact.Where(
                    Function(item)
                        Return Not RequiresPhysicalLevelValidation(item) OrElse
                            pickMapValue.ValidatePhysicalLevelAnchor(
                                pickViewId,
                                pickView,
                                item.Reference,
                                item.AnchorWitness)
                    End Function).ToArray()
            End If
            Return exact
        Else
            Return pickMapValue.HitTest(
                pickViewId,
                pickView,
                pickAxis,
                paperPoint,
                tolerancePaperMm,
                preferredExtremum)
        End If
    End Function

    ''' <summary>
    ''' Id-based convenience overload that allows every snap mode.
    ''' </summary>
    Friend Function HitTestProjectionById(
        paperPoint As PaperPoint2,
        tolerancePaperMm As Double,
        currentViewId As String,
        currentView As ProjectionKind,
        currentAxis As SemanticAxis,
        preferredExtremum As SemanticExtremum) As IReadOnlyList(Of ProjectionPickCandidate)
        Return HitTestProjectionById(
            paperPoint,
            tolerancePaperMm,
            currentViewId,
            currentView,
            currentAxis,
            preferredExtremum,
            ProjectionSnapModes.All)
    End Function

    ''' <summary>
    ''' Same flow as HitTestProjection. The only difference is that the no-pick branch tests the
    ''' caller's view id as well as its kind, while a running pick still uses the stored pickViewId.
    ''' </summary>
    Friend Function HitTestProjectionById(
        paperPoint As PaperPoint2,
        tolerancePaperMm As Double,
        currentViewId As String,
        currentView As ProjectionKind,
        currentAxis As SemanticAxis,
        preferredExtremum As SemanticExtremum,
        snapModes As ProjectionSnapModes) As IReadOnlyList(Of ProjectionPickCandidate)
        ThrowIfUnavailable()
        ProjectionSnapModeUtility.Validate(snapModes, NameOf(snapModes))
        If pickStageValue = ProjectionElementPickStage.None Then
            host.ValidateBasis(Basis)
            Dim preview = PreviewCandidate
            If preview Is Nothing OrElse preview.IsDisposed OrElse
                preview.Result Is Nothing OrElse preview.Result.IsDisposed OrElse
                preview.Result.PickMap Is Nothing Then
                Throw New InvalidOperationException("Предварительный просмотр недоступен.")
            End If
            ' With no pick running, the live preview map is queried for the caller's own view id.
            Return preview.Result.PickMap.HitTest(
                currentViewId,
                currentView,
                currentAxis,
                paperPoint,
                tolerancePaperMm,
                preferredExtremum)
        End If
        ValidateProjectionPickState()
        If pickStageValue = ProjectionElementPickStage.FreeTextPosition OrElse
            pickStageValue = ProjectionElementPickStage.DimensionPlacement OrElse
            pickStageValue = ProjectionElementPickStage.LevelPlacement Then
            Throw New InvalidOperationException(
                "Положение аннотации выбирается на листе без привязки к геометрии.")
        End If
        ' The exact or plain choice and the level-anchor filter match HitTestProjection above.
        If PickRequiresExactWitness() Then
            Dim exact = pickMapValue.HitTestExact(
                pickViewId,
                pickView,
                pickAxis,
                paperPoint,
                tolerancePaperMm,
                preferredExtremum,
                snapModes)
            If pickStageValue = ProjectionElementPickStage.LevelAnchor Then
                Return exact.Where(
                    Function(item)
                        Return Not RequiresPhysicalLevelValidation(item) OrElse
                            pickMapValue.ValidatePhysicalLevelAnchor(
                                pickViewId,
                                pickView,
                                item.Reference,
                                item.AnchorWitness)
                    End Function).ToArray()
            End If
            Return exact
        Else
            Return pickMapValue.HitTest(
                pickViewId,
                pickView,
                pickAxis,
                paperPoint,
                tolerancePaperMm,
                preferredExtremum)
        End If
    End Function

End Class
