' Routes edits of linear dimensions, leaders, level marks and free text from the editor control to
' the workspace object, and starts interactive picks on a projection view. Most mutating wrappers
' forward their arguments unchanged and, on any exception, call
' RestorePickControlsIfWorkspaceCancelled before rethrowing, so the caller still receives the
' original failure. ApplySelectedFields reads the form inputs, finds which draft collection holds
' the current annotation and calls the matching ById wrapper. Undo and redo snapshot the draft
' reference and UI modes first so a failure can be rolled back. Pick starters cancel any running
' pick, capture the pick controls, start the workspace pick, then update the inputs inside
' RunSynchronized.
Imports DalvaTec.DrawingCore

Partial Friend NotInheritable Class ProjectionAnnotationPropertiesControl
    Inherits UserControl
    Implements IProjectionAnnotationCanvasHost

    ''' <summary>
    ''' Each call lowers synchronizationDepth by one. At depth 0 or below it throws instead, so a
    ''' depth of 1 becomes 0, and a further unmatched call fails rather than driving the counter to
    ''' -1.
    ''' </summary>
    Private Sub ExitSynchronization()
        If Me.synchronizationDepth <= 0 Then
            Throw New InvalidOperationException("Нарушен баланс синхронизации редактора аннотаций.")
        End If
        Me.synchronizationDepth -= 1
    End Sub

    ''' <summary>
    ''' Выполняет вычисление действия под защитой флага синхронизации.
    ''' </summary>
    Private Sub RunSynchronized(ByVal action As Action)
        ' The null check runs before EnterSynchronization, so a bad argument never touches the
        ' depth counter.
        If action Is Nothing Then
            Throw New ArgumentNullException(NameOf(action))
        End If

        EnterSynchronization()
        Try
            action.Invoke()
        Finally
            ExitSynchronization()
        End Try
    End Sub

    ''' <summary>
    ''' Returns whatever string the workspace returns. On failure, pick controls are restored
    ''' through RestorePickControlsIfWorkspaceCancelled, then the same exception is rethrown with
    ''' its stack intact because Throw takes no argument.
    ''' </summary>
    Friend Function SetLinearDimension(
        ByVal annotationId As String,
        ByVal view As DrawingCore.ProjectionKind,
        ByVal axis As DrawingCore.SemanticAxis,
        ByVal firstReference As DrawingCore.SourceElementReference,
        ByVal firstExtremum As DrawingCore.SemanticExtremum,
        ByVal secondReference As DrawingCore.SourceElementReference,
        ByVal secondExtremum As DrawingCore.SemanticExtremum,
        ByVal offset As DrawingCore.PaperPoint2,
        ByVal textOverride As String) As String

        Try
            Return workspace.SetLinearDimension(annotationId, view, axis, firstReference, firstExtremum, secondReference, secondExtremum, offset, textOverride)
        Catch
            RestorePickControlsIfWorkspaceCancelled()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same as SetLinearDimension, but also passes viewId so the workspace can address a specific
    ''' view instance in addition to the projection kind.
    ''' </summary>
    Friend Function SetLinearDimensionById(
        ByVal annotationId As String,
        ByVal viewId As String,
        ByVal view As DrawingCore.ProjectionKind,
        ByVal axis As DrawingCore.SemanticAxis,
        ByVal firstReference As DrawingCore.SourceElementReference,
        ByVal firstExtremum As DrawingCore.SemanticExtremum,
        ByVal secondReference As DrawingCore.SourceElementReference,
        ByVal secondExtremum As DrawingCore.SemanticExtremum,
        ByVal offset As DrawingCore.PaperPoint2,
        ByVal textOverride As String) As String

        Try
            Return workspace.SetLinearDimensionById(annotationId, viewId, view, axis, firstReference, firstExtremum, secondReference, secondExtremum, offset, textOverride)
        Catch
            RestorePickControlsIfWorkspaceCancelled()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Forwards to the workspace's field-apply entry point with the same restore-then-rethrow
    ''' handling as the Set wrappers.
    ''' </summary>
    Friend Function ApplyLinearDimensionFields(
        ByVal annotationId As String,
        ByVal view As DrawingCore.ProjectionKind,
        ByVal axis As DrawingCore.SemanticAxis,
        ByVal firstReference As DrawingCore.SourceElementReference,
        ByVal firstExtremum As DrawingCore.SemanticExtremum,
        ByVal secondReference As DrawingCore.SourceElementReference,
        ByVal secondExtremum As DrawingCore.SemanticExtremum,
        ByVal offset As DrawingCore.PaperPoint2,
        ByVal textOverride As String) As String

        Try
            Return workspace.ApplyLinearDimensionFields(annotationId, view, axis, firstReference, firstExtremum, secondReference, secondExtremum, offset, textOverride)
        Catch
            RestorePickControlsIfWorkspaceCancelled()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Id-addressed form of ApplyLinearDimensionFields. ApplySelectedFields uses this overload for
    ''' existing dimensions.
    ''' </summary>
    Friend Function ApplyLinearDimensionFieldsById(
        ByVal annotationId As String,
        ByVal viewId As String,
        ByVal view As DrawingCore.ProjectionKind,
        ByVal axis As DrawingCore.SemanticAxis,
        ByVal firstReference As DrawingCore.SourceElementReference,
        ByVal firstExtremum As DrawingCore.SemanticExtremum,
        ByVal secondReference As DrawingCore.SourceElementReference,
        ByVal secondExtremum As DrawingCore.SemanticExtremum,
        ByVal offset As DrawingCore.PaperPoint2,
        ByVal textOverride As String) As String

        Try
            Return workspace.ApplyLinearDimensionFieldsById(annotationId, viewId, view, axis, firstReference, firstExtremum, secondReference, secondExtremum, offset, textOverride)
        Catch
            RestorePickControlsIfWorkspaceCancelled()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' A leader takes one reference, axis and extremum, unlike a dimension's two terminals. The
    ''' text is passed as given.
    ''' </summary>
    Friend Function SetLeader(
        ByVal annotationId As String,
        ByVal view As DrawingCore.ProjectionKind,
        ByVal reference As DrawingCore.SourceElementReference,
        ByVal axis As DrawingCore.SemanticAxis,
        ByVal extremum As DrawingCore.SemanticExtremum,
        ByVal offset As DrawingCore.PaperPoint2,
        ByVal text As String) As String

        Try
            Return workspace.SetLeader(annotationId, view, reference, axis, extremum, offset, text)
        Catch
            RestorePickControlsIfWorkspaceCancelled()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Id-addressed leader setter. It differs from SetLeader only by the added viewId argument.
    ''' </summary>
    Friend Function SetLeaderById(
        ByVal annotationId As String,
        ByVal viewId As String,
        ByVal view As DrawingCore.ProjectionKind,
        ByVal reference As DrawingCore.SourceElementReference,
        ByVal axis As DrawingCore.SemanticAxis,
        ByVal extremum As DrawingCore.SemanticExtremum,
        ByVal offset As DrawingCore.PaperPoint2,
        ByVal text As String) As String

        Try
            Return workspace.SetLeaderById(annotationId, viewId, view, reference, axis, extremum, offset, text)
        Catch
            RestorePickControlsIfWorkspaceCancelled()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Leader field update forwarded unchanged; failures restore pick controls and rethrow.
    ''' </summary>
    Friend Function ApplyLeaderFields(
        ByVal annotationId As String,
        ByVal view As DrawingCore.ProjectionKind,
        ByVal reference As DrawingCore.SourceElementReference,
        ByVal axis As DrawingCore.SemanticAxis,
        ByVal extremum As DrawingCore.SemanticExtremum,
        ByVal offset As DrawingCore.PaperPoint2,
        ByVal text As String) As String

        Try
            Return workspace.ApplyLeaderFields(annotationId, view, reference, axis, extremum, offset, text)
        Catch
            RestorePickControlsIfWorkspaceCancelled()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Id-addressed leader field update, called by ApplySelectedFields for existing leaders.
    ''' </summary>
    Friend Function ApplyLeaderFieldsById(
        ByVal annotationId As String,
        ByVal viewId As String,
        ByVal view As DrawingCore.ProjectionKind,
        ByVal reference As DrawingCore.SourceElementReference,
        ByVal axis As DrawingCore.SemanticAxis,
        ByVal extremum As DrawingCore.SemanticExtremum,
        ByVal offset As DrawingCore.PaperPoint2,
        ByVal text As String) As String

        Try
            Return workspace.ApplyLeaderFieldsById(annotationId, viewId, view, reference, axis, extremum, offset, text)
        Catch
            RestorePickControlsIfWorkspaceCancelled()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' A level mark is anchored by a reference plus a witness rather than an axis and extremum. The
    ''' datum mode and elevation in metres are forwarded as given.
    ''' </summary>
    Friend Function SetLevelMark(
        ByVal annotationId As String,
        ByVal view As DrawingCore.ProjectionKind,
        ByVal reference As DrawingCore.SourceElementReference,
        ByVal witness As DrawingCore.ProjectionAnchorWitness,
        ByVal offset As DrawingCore.PaperPoint2,
        ByVal datumMode As DrawingCore.ProjectionLevelDatumMode,
        ByVal datumElevationMetres As Double) As String

        Try
            Return workspace.SetLevelMark(annotationId, view, reference, witness, offset, datumMode, datumElevationMetres)
        Catch
            RestorePickControlsIfWorkspaceCancelled()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Id-addressed level-mark setter with the same restore-then-rethrow handling.
    ''' </summary>
    Friend Function SetLevelMarkById(
        ByVal annotationId As String,
        ByVal viewId As String,
        ByVal view As DrawingCore.ProjectionKind,
        ByVal reference As DrawingCore.SourceElementReference,
        ByVal witness As DrawingCore.ProjectionAnchorWitness,
        ByVal offset As DrawingCore.PaperPoint2,
        ByVal datumMode As DrawingCore.ProjectionLevelDatumMode,
        ByVal datumElevationMetres As Double) As String

        Try
            Return workspace.SetLevelMarkById(annotationId, viewId, view, reference, witness, offset, datumMode, datumElevationMetres)
        Catch
            RestorePickControlsIfWorkspaceCancelled()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Field update for a level mark. It carries only the offset and datum values, so the reference
    ''' and witness are not changed through this path.
    ''' </summary>
    Friend Function ApplyLevelMarkFields(
        ByVal annotationId As String,
        ByVal view As DrawingCore.ProjectionKind,
        ByVal offset As DrawingCore.PaperPoint2,
        ByVal datumMode As DrawingCore.ProjectionLevelDatumMode,
        ByVal datumElevationMetres As Double) As String

        Try
            Return workspace.ApplyLevelMarkFields(annotationId, view, offset, datumMode, datumElevationMetres)
        Catch
            RestorePickControlsIfWorkspaceCancelled()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Id-addressed level-mark field update, called by ApplySelectedFields after it resolves the
    ''' datum elevation.
    ''' </summary>
    Friend Function ApplyLevelMarkFieldsById(
        ByVal annotationId As String,
        ByVal viewId As String,
        ByVal view As DrawingCore.ProjectionKind,
        ByVal offset As DrawingCore.PaperPoint2,
        ByVal datumMode As DrawingCore.ProjectionLevelDatumMode,
        ByVal datumElevationMetres As Double) As String

        Try
            Return workspace.ApplyLevelMarkFieldsById(annotationId, viewId, view, offset, datumMode, datumElevationMetres)
        Catch
            RestorePickControlsIfWorkspaceCancelled()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Free text has no view or reference; only the text and a paper-space top-left point are
    ''' forwarded.
    ''' </summary>
    Friend Function SetFreeText(
        ByVal annotationId As String,
        ByVal text As String,
        ByVal paperTopLeft As DrawingCore.PaperPoint2) As String

        Try
            Return workspace.SetFreeText(annotationId, text, paperTopLeft)
        Catch
            RestorePickControlsIfWorkspaceCancelled()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Field update for free text, with the same restore-then-rethrow handling as the other
    ''' wrappers.
    ''' </summary>
    Friend Function ApplyFreeTextFields(
        ByVal annotationId As String,
        ByVal text As String,
        ByVal paperTopLeft As DrawingCore.PaperPoint2) As String

        Try
            Return workspace.ApplyFreeTextFields(annotationId, text, paperTopLeft)
        Catch
            RestorePickControlsIfWorkspaceCancelled()
            Throw
        End Try
    End Function

    '''<summary>
    ''' Преобразует выбранную линейную аннотацию с авторской подстановкой в авторизованный linear dimension.
    ''' </summary>
    Friend Function ConvertSelectedAnnotationToSemantic() As Boolean
        ' Returns False without calling the workspace when no annotation is selected. Unlike the
        ' Set and Apply wrappers, exceptions here become a status message and a False result
        ' instead of propagating.
        Dim annotationId = Me.CurrentAnnotationId
        If String.IsNullOrEmpty(annotationId) Then
            Return False
        End If

        Try
            Return workspace.ConvertAnnotationToSemantic(annotationId)
        Catch ex As Exception
            RaiseStatus(ex.Message, True)
            Return False
        End Try
    End Function

    Friend Function DeleteAnnotation(ByVal annotationId As String) As Boolean

        ' Deletion failures restore pick controls and rethrow; the Boolean result comes straight
        ' from the workspace.
        Try
            Return workspace.DeleteAnnotation(annotationId)
        Catch
            RestorePickControlsIfWorkspaceCancelled()
            Throw
        End Try
    End Function

    Friend Sub SetAutomaticDimensions(ByVal value As Boolean)
        ' Any running pick is cancelled first, so a pick never continues against a draft whose
        ' automatic dimensions have just changed.
        CancelProjectionPick()
        workspace.SetAutomaticDimensions(value)
    End Sub

    Friend Function UndoDraft() As Boolean
        ' The pick is cancelled before the snapshot, so the saved modes and draft reference
        ' describe the state with no pick running.
        CancelProjectionPick()
        Dim createModeBefore = Me.creationMode
        Dim advancedBefore = Me.advancedExpanded
        ' This stores the draft object reference, not a copy. RestoreHistoryContextAfterFailure
        ' compares it by identity to detect whether the history step replaced the draft.
        Dim draftBefore = workspace.Draft
        ' Both modes are cleared before the workspace call, so a successful undo leaves the editor
        ' outside creation mode with the advanced panel closed.
        Me.creationMode = False
        Me.advancedExpanded = False

        Try
            Dim result = workspace.UndoDraft()
            ' When there is nothing to undo, the workspace reports False. The list is still
            ' reloaded so the UI matches the modes that were just cleared.
            If Not result Then
                Me.ReloadAnnotationList(workspace.CurrentAnnotationId, True)
            End If
            Return result
        Catch
            ' Restoration runs before the rethrow, so the caller sees the original exception with
            ' the editor context already repaired.
            RestoreHistoryContextAfterFailure(draftBefore, createModeBefore, advancedBefore)
            Throw
        End Try
    End Function

    Friend Function RedoDraft() As Boolean
        ' Mirrors UndoDraft: cancel the pick, snapshot the modes and draft reference, clear both
        ' modes, then call the workspace.
        CancelProjectionPick()
        Dim createModeBefore = Me.creationMode
        Dim advancedBefore = Me.advancedExpanded
        Dim draftBefore = workspace.Draft
        Me.creationMode = False
        Me.advancedExpanded = False

        Try
            Dim result = workspace.RedoDraft()
            ' As in UndoDraft, a False result reloads the list around the workspace's current
            ' annotation.
            If Not result Then
                Me.ReloadAnnotationList(workspace.CurrentAnnotationId, True)
            End If
            Return result
        Catch
            RestoreHistoryContextAfterFailure(draftBefore, createModeBefore, advancedBefore)
            Throw
        End Try
    End Function

    Private Sub RestoreHistoryContextAfterFailure(
        ByVal draftBefore As DrawingCore.ProjectionAnnotationDocument,
        ByVal creationModeBefore As Boolean,
        ByVal advancedExpandedBefore As Boolean)

        ' If the draft is still the same instance, the failed step did not swap it, so the
        ' previous modes are put back and only the contextual UI is refreshed. Otherwise the draft
        ' changed and the whole annotation list is rebuilt.
        If ReferenceEquals(workspace.Draft, draftBefore) Then
            Me.creationMode = creationModeBefore
            Me.advancedExpanded = advancedExpandedBefore

            ' The empty Catch blocks discard secondary failures here, so the caller's rethrow
            ' reports the first exception instead of one raised during recovery.
            Try
                UpdateContextualUi()
            Catch
            End Try
        Else
            Try
                ReloadAnnotationList(workspace.CurrentAnnotationId, True)
            Catch
            End Try
        End If
    End Sub

    '''<summary>
    ''' Сохраняет поля текущей аннотации без замены карандаша 2D и 2V единственным режимом размера.
    ''' </summary>
    Friend Function ApplySelectedFields() As Boolean
        Dim annotationId = Me.CurrentAnnotationId
        If String.IsNullOrEmpty(annotationId) Then
            Return False
        End If

        Try
            ' The draft collections are searched in a fixed order: dimensions, leaders, level
            ' marks, then free texts, and the first match decides the kind. String.Equals(String)
            ' is ordinal and case-sensitive.
            If Draft.Dimensions.FirstOrDefault(
                Function(item) item.AnnotationId.Equals(annotationId)) IsNot Nothing Then
                ' kindInput indexes are fixed per kind: 0 dimension, 1 leader, 2 level mark, 3
                ' free text. A mismatch refuses the edit with a status message instead of changing
                ' the annotation's type.
                If kindInput.SelectedIndex <> 0 Then
                    RaiseStatus("Существующий размер нельзя преобразовать в выноску. Создайте новую аннотацию.", True)
                    Return False
                End If

                Dim textOverride As String
                ' TextModeInput maps to three distinct override values: index 0 passes Nothing, 1
                ' passes String.Empty, and 2 passes the text box. Any other index, such as -1 when
                ' nothing is selected, returns False without applying anything.
                Select Case TextModeInput.SelectedIndex
                    Case 0
                        textOverride = Nothing
                    Case 1
                        textOverride = String.Empty
                    Case 2
                        textOverride = AnnotationTextInput.Text
                    Case Else
                        Return False
                End Select

                ' Both terminals come from their own reference and extremum inputs. Any exception
                ' from the wrapper, after its restore step, lands in the outer Catch and becomes a
                ' status message with a False result.
                Me.ApplyLinearDimensionFieldsById(
                    annotationId,
                    Me.SelectedViewId(),
                    Me.SelectedView(),
                    Me.SelectedAxis(),
                    Me.SelectedReference(firstReferenceInput),
                    Me.SelectedExtremum(firstExtremumInput),
                    Me.SelectedReference(secondReferenceInput),
                    Me.SelectedExtremum(secondExtremumInput),
                    Me.CaptureOffset(),
                    textOverride)
                Return True
            End If

            If Draft.Leaders.FirstOrDefault(
                Function(item) item.AnnotationId.Equals(annotationId)) IsNot Nothing Then
                If kindInput.SelectedIndex <> 1 Then
                    RaiseStatus("Существующую выноску нельзя преобразовать в другой тип. Создайте новую аннотацию.", True)
                    Return False
                End If
                ' A leader reuses the first reference and extremum inputs. Its text always comes
                ' from AnnotationTextInput, whatever TextModeInput shows.
                Me.ApplyLeaderFieldsById(annotationId,
                    Me.SelectedViewId(),
                    Me.SelectedView(), Me.SelectedReference(firstReferenceInput),
                    Me.SelectedAxis(),
                    Me.SelectedExtremum(firstExtremumInput),
                    Me.CaptureOffset(), AnnotationTextInput.Text)
                Return True
            End If

            If Draft.LevelMarks.FirstOrDefault(
                Function(item) item.AnnotationId.Equals(annotationId)) IsNot Nothing Then
                If kindInput.SelectedIndex <> 2 Then
                    RaiseStatus("Существующую отметку уровня нельзя преобразовать в другой тип. Создайте новую аннотацию.", True)
                    Return False
                End If
                Dim datumMode = Me.SelectedLevelDatumMode()
                Dim datumElevation As Double
                ' In Absolute mode the elevation is fixed at 0.0 and the input is not read.
                ' Otherwise CaptureExactValue reads LevelDatumElevationInput and receives the
                ' caption string; anything it throws is reported by the outer Catch.
                If datumMode = ProjectionLevelDatumMode.Absolute Then
                    datumElevation = 0.0R
                Else
                    datumElevation = ExactNumeric(LevelDatumElevationInput).CaptureExactValue(
                            "Отметка условного нуля")
                End If
                Me.ApplyLevelMarkFieldsById(
                    annotationId,
                    Me.SelectedViewId(),
                    Me.SelectedView(),
                    Me.CaptureOffset(),
                    datumMode,
                    datumElevation)
                Return True
            End If

            ' Not … Is Nothing has the same meaning as IsNot Nothing in the branches above.
            If Not Draft.FreeTexts.FirstOrDefault(
                Function(item) item.AnnotationId.Equals(annotationId)) Is Nothing Then
                If kindInput.SelectedIndex <> 3 Then
                    RaiseStatus("Существующий текст нельзя преобразовать в другой тип. Создайте новую аннотацию.", True)
                    Return False
                End If
                ' The captured offset is passed as the paper top-left point of the text.
                ApplyFreeTextFields(annotationId, AnnotationTextInput.Text, Me.CaptureOffset())
                Return True
            End If

            ' An id found in none of the four collections yields False with no status message.
            Return False
        Catch ex As Exception
            RaiseStatus(ex.Message, True)
            Return False
        End Try
    End Function

    Friend Function BuildPreviewCandidate() As IProjectionAnnotationWorkspaceCandidate
        ' The pick is cancelled first, so the preview is built from the draft alone and not from a
        ' pick still in progress.
        CancelProjectionPick()
        Return workspace.BuildPreviewCandidate()
    End Function

    Friend Sub CancelDraft()
        CancelProjectionPick()
        ' CanvasInvalidated is raised only after the workspace discards the draft, so listeners
        ' repaint the state left after the cancellation.
        workspace.CancelDraft()
        RaiseEvent CanvasInvalidated(Me, EventArgs.Empty)
    End Sub

    Friend Sub ApplyCanvasOffset(
        ByVal annotationId As String,
        ByVal delta As DrawingCore.PaperPoint2)
        ' Used directly by TryApplyCanvasOffset; here exceptions propagate after the restore step.
        Try
            workspace.ApplyCanvasOffset(annotationId, delta)
        Catch
            RestorePickControlsIfWorkspaceCancelled()
            Throw
        End Try
    End Sub

    Friend Function TryApplyCanvasOffset(
        ByVal annotationId As String,
        ByVal delta As DrawingCore.PaperPoint2) As Boolean _
        Implements IProjectionAnnotationCanvasHost.TryApplyCanvasOffset

        ' This is the canvas-facing entry point. It turns the exception rethrown by
        ' ApplyCanvasOffset into a status message and False, so the canvas never has to catch it.
        Try
            ApplyCanvasOffset(annotationId, delta)
            Return True
        Catch ex As Exception
            RaiseStatus(ex.Message, True)
            Return False
        End Try
    End Function

    Friend Function PlanCanvasOffset(
        ByVal annotationId As String,
        ByVal rawDelta As DrawingCore.PaperPoint2,
        ByVal tolerancePaperMm As Double,
        ByVal bypass As Boolean) As ProjectionAnnotationCanvasOffsetPlan _
        Implements IProjectionAnnotationCanvasHost.PlanCanvasOffset

        ' Planning has no try block, so any exception from the workspace goes straight back to the
        ' canvas caller.
        Return workspace.PlanCanvasOffset(annotationId, rawDelta, tolerancePaperMm, bypass)
    End Function

    Friend Function PlanDimensionOffset(
        ByVal dimensionKey As String,
        ByVal rawDelta As DrawingCore.PaperPoint2,
        ByVal tolerancePaperMm As Double,
        ByVal bypass As Boolean) As ProjectionAnnotationCanvasOffsetPlan _
        Implements IProjectionAnnotationCanvasHost.PlanDimensionOffset

        ' Same forwarding as PlanCanvasOffset, but keyed by a dimension key instead of an
        ' annotation id.
        Return workspace.PlanDimensionOffset(dimensionKey, rawDelta, tolerancePaperMm, bypass)
    End Function

    Friend Function TryApplyDimensionOffset(
        ByVal dimensionKey As String,
        ByVal delta As DrawingCore.PaperPoint2) As Boolean _
        Implements IProjectionAnnotationCanvasHost.TryApplyDimensionOffset

        ' dimensionOffsetApplyDepth is raised for the duration of the workspace call. The Finally
        ' lowers it whether the call returns True, returns False or throws, so 0 becomes 1 during
        ' the call and returns to 0 afterwards.
        dimensionOffsetApplyDepth += 1
        Try
            Return workspace.ApplyDimensionOffset(dimensionKey, delta)
        Catch ex As Exception
            RaiseStatus(ex.Message, True)
            Return False
        Finally
            dimensionOffsetApplyDepth -= 1
        End Try
    End Function

    Friend Sub ReportCanvasError(ByVal message As String) _
        Implements IProjectionAnnotationCanvasHost.ReportCanvasError

        RaiseStatus(message, True)
    End Sub

    Friend Function CurrentPreviewResult() As DrawingCore.ProjectionSheetBuildResult _
        Implements IProjectionAnnotationCanvasHost.CurrentPreviewResult

        Dim candidate = PreviewCandidate
        ' A preview counts only while the candidate and its result are live, the result has both a
        ' document and annotations, and those annotations semantically equal the current Draft.
        ' For example, after an edit changes Draft, the older preview yields Nothing until a new
        ' candidate is built.
        If candidate Is Nothing OrElse candidate.IsDisposed Then Return Nothing
        Dim result = candidate.Result
        If result Is Nothing OrElse result.IsDisposed OrElse result.Document Is Nothing _
                OrElse result.Annotations Is Nothing OrElse Not result.Annotations.SemanticallyEquals(Draft) Then
            Return Nothing
        End If
        Return result
    End Function

    Friend Function CurrentPreviewDocument() As DrawingCore.SheetDocument _
        Implements IProjectionAnnotationCanvasHost.CurrentPreviewDocument

        ' Applies the same validity checks as CurrentPreviewResult, so a stale or disposed preview
        ' yields Nothing rather than an outdated document.
        Dim result = CurrentPreviewResult()
        If result Is Nothing Then Return Nothing
        Return result.Document
    End Function

    Friend Function BeginDimensionPick() As Boolean
        ' The non-exact pick uses SemanticDimensionPickControls and BeginProjectionPickById.
        Return BeginDimensionPickCore(False)
    End Function

    Friend Function BeginExactDimensionPick() As Boolean
        Return BeginDimensionPickCore(True)
    End Function

    ' Точка входа редактора для выбора пользователем: первый клик в режиме auto_2d/auto_2v
    ' означает переключение на единственный точный режим размера.
    Private Function BeginExactAutoAxisDimensionPick() As Boolean
        ' Passes exact = True and autoAxis = True; in BeginDimensionPickCore the autoAxis flag
        ' takes precedence for the workspace call.
        Return BeginDimensionPickCore(True, True)
    End Function

    Private Function BeginDimensionPickCore(ByVal exact As Boolean,
                                            Optional ByVal autoAxis As Boolean = False) As Boolean
        Try
            ' Order matters: the old pick is cancelled and announced before the view, view id and
            ' axis are read and the controls are captured, so the new pick starts from current
            ' input values.
            CancelProjectionPick()
            RaiseEvent ProjectionPickCancelled(Me, EventArgs.Empty)
            Dim view = SelectedView()
            Dim viewId = SelectedViewId()
            Dim axis = SelectedAxis()
            ' Exact picks capture EditorPickControls, while the plain semantic pick captures
            ' SemanticDimensionPickControls.
            CaptureProjectionPickControls(If(exact, EditorPickControls(), SemanticDimensionPickControls()))
            ' autoAxis is tested first, so the (True, True) call from
            ' BeginExactAutoAxisDimensionPick uses the auto-axis workspace method. The exact flag
            ' still chooses the captured controls and the status text.
            If autoAxis Then
                workspace.BeginExactAutoAxisDimensionPickById(viewId, view, axis)
            ElseIf exact Then
                workspace.BeginExactDimensionPickById(viewId, view, axis)
            Else
                workspace.BeginProjectionPickById(viewId, view, axis)
            End If
            ' The kind is forced to dimension (index 0) inside RunSynchronized, before the
            ' contextual UI is refreshed.
            RunSynchronized(Sub() kindInput.SelectedIndex = 0)
            UpdateContextualUi()
            RaiseStatus(
                If(exact,
                   "Выберите первую вершину, середину физического ребра, центр окружности или точку линии/дуги. " &
                   "Для габаритов модели откройте «Дополнительно: габариты модели».",
                   "Выберите первую габаритную точку на виде."),
                False)
            RaiseEvent CanvasInvalidated(Me, EventArgs.Empty)
            Return True
        Catch ex As Exception
            ' A failure at any step cancels the pick again to undo partial setup, then reports the
            ' message and returns False.
            CancelProjectionPick()
            RaiseStatus(ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Запускает выбор точки привязки выноски на выбранном виде.
    ''' </summary>
    Friend Function BeginLeaderPick() As Boolean
        Return BeginLeaderPickCore(False)
    End Function

    Friend Function BeginExactLeaderPick() As Boolean
        Return BeginLeaderPickCore(True)
    End Function

    Private Function BeginLeaderPickCore(ByVal exact As Boolean) As Boolean
        Try
            CancelProjectionPick()
            RaiseEvent ProjectionPickCancelled(Me, EventArgs.Empty)
            Dim view = SelectedView()
            Dim viewId = SelectedViewId()
            Dim axis = SelectedAxis()
            ' Blank or whitespace-only input is replaced by a default caption. The same text is
            ' sent to the workspace and written back to the text box.
            Dim text = If(String.IsNullOrWhiteSpace(AnnotationTextInput.Text), "Выноска",
                AnnotationTextInput.Text)
            ' Leader picks always capture EditorPickControls; only the workspace method differs
            ' between exact and non-exact.
            CaptureProjectionPickControls(EditorPickControls())
            If exact Then
                workspace.BeginExactLeaderPickById(viewId, view, axis, text)
            Else
                workspace.BeginLeaderPickById(viewId, view, axis, text)
            End If
            RunSynchronized(
                Sub()
                    ' Index 1 selects the leader kind, and text mode 2 is the mode that
                    ' ApplySelectedFields reads from AnnotationTextInput.
                    kindInput.SelectedIndex = 1
                    TextModeInput.SelectedIndex = 2
                    AnnotationTextInput.Text = text
                End Sub)
            UpdateContextualUi()
            RaiseStatus(
                If(exact,
                   "Выберите вершину, середину физического ребра, центр окружности или точку линии/дуги для выноски. " &
                   "Для габаритов модели откройте «Дополнительно: габариты модели».",
                   "Выберите точку привязки выноски на виде."),
                False)
            RaiseEvent CanvasInvalidated(Me, EventArgs.Empty)
            Return True
        Catch ex As Exception
            CancelProjectionPick()
            RaiseStatus(ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Переустанавливает существующий линейный размер по согласованной ссылке, выполняя замену вершины по актуальной геометрии листа.
    ''' </summary>
    ''' <param name="terminal">Перевыбираемая ветвь существующего linear intent.</param>
    Friend Function BeginExactDimensionTerminalPick(ByVal terminal As ProjectionDimensionTerminal) As Boolean
        Dim annotationId = Me.CurrentAnnotationId
        If String.IsNullOrEmpty(annotationId) Then
            Return False
        End If
        ' Two gates run before any pick state changes: a selected annotation id, and a True result
        ' from TryAllowExistingRepick.
        If Not TryAllowExistingRepick() Then
            Return False
        End If

        Try
            CancelProjectionPick()
            RaiseEvent ProjectionPickCancelled(Me, EventArgs.Empty)
            CaptureProjectionPickControls(EditorPickControls())
            ' The context is built after CaptureProjectionPickControls, so it holds
            ' pickInputSnapshot as it stands after that call.
            Dim context = New ExistingRepickContext(annotationId, ExistingRepickKind.Dimension, terminal, pickInputSnapshot)
            ' The preferred extremum comes from the input for the terminal being re-picked: the
            ' first extremum input for First, the second for any other value.
            pickPreferredExtremumOverride = If(terminal = ProjectionDimensionTerminal.First,
                SelectedExtremum(firstExtremumInput),
                SelectedExtremum(secondExtremumInput))
            workspace.BeginExactDimensionTerminalPick(annotationId, terminal)
            ' activeExistingRepick is assigned only after the workspace accepts the terminal pick,
            ' so a throw from BeginExactDimensionTerminalPick leaves the previous value in place.
            activeExistingRepick = context
            UpdateResetInputUi()
            RaiseStatus(
                If(terminal = ProjectionDimensionTerminal.First,
                   "Перевыберите первую вершину, середину физического ребра, центр окружности или точку линии/дуги.",
                   "Перевыберите вторую вершину, середину физического ребра, центр окружности или точку линии/дуги."),
                False)
            RaiseEvent CanvasInvalidated(Me, EventArgs.Empty)
            Return True
        Catch ex As Exception
            CancelProjectionPick()
            RaiseStatus(ex.Message, True)
            Return False
        End Try
    End Function

    Friend Function BeginExactLeaderAnchorPick() As Boolean
        ' Delegates with Nothing as the argument to the shared leader-anchor routine.
        Return BeginExactLeaderAnchorPickCore(Nothing)
    End Function

End Class
