' Runs the interactive point-picking flow for projection annotations: dimensions, level marks,
' leaders and free text. AcceptProjectionPick takes a picked point and reads pickStageValue and
' pickOperationValue. For a repick it commits at once; otherwise it stores the candidate and moves
' the stage forward (DimensionFirst → DimensionSecond → DimensionPlacement, LevelAnchor →
' LevelPlacement, LeaderAnchor → LeaderText). The Complete* methods read that stored state
' together with a final paper point and commit through ReplaceLinearDimension, ReplaceLevelMark,
' ReplaceLeader or SetFreeText. The Create*PlacementInk methods draw previews without changing
' state. Each commit path copies the pick fields into locals before ClearProjectionPick resets
' them.
Imports DalvaTec.DrawingCore

Partial Friend NotInheritable Class ProjectionAnnotationWorkspace
    Implements IDisposable

    ''' <summary>
    ''' Takes one picked point and routes it by the current stage and operation. It returns an
    ''' acceptance whose first argument is True only when an annotation was written, and False when
    ''' another pick or placement step must follow.
    ''' </summary>
    Friend Function AcceptProjectionPick(candidate As ProjectionPickCandidate) As ProjectionAnnotationPickAcceptance
        ThrowIfUnavailable()
        Dim isLeaderPick = pickStageValue = ProjectionElementPickStage.LeaderAnchor
        ' These flags are captured before any branch runs, because callees reset pickStageValue. A
        ' failed immediate pick (leader anchor, level anchor or terminal repick) abandons the
        ' whole pick in the Catch below.
        Dim isImmediateAnchorPick = isLeaderPick OrElse
            pickStageValue = ProjectionElementPickStage.LevelAnchor OrElse
            pickOperationValue = ProjectionAnnotationPickOperation.ExactDimensionTerminal
        ' Set only when the physical height check rejects the point. The Catch then keeps the pick
        ' active, so the user can try another point instead of restarting.
        Dim validationFailed = False
        Try
            ValidateProjectionPickState()
            ' Free text takes its position from CompleteFreeTextPick with a plain paper point,
            ' never from a geometric candidate.
            If pickStageValue = ProjectionElementPickStage.FreeTextPosition Then
                Throw New InvalidOperationException("Для положения текста не требуется геометрическая точка.")
            End If
            ValidateProjectionPickCandidate(candidate)
            If pickStageValue = ProjectionElementPickStage.LevelAnchor Then
                ' The map's physical-height check is consulted only when
                ' RequiresPhysicalLevelValidation returns True for this candidate.
                If RequiresPhysicalLevelValidation(candidate) AndAlso
                   Not pickMapValue.ValidatePhysicalLevelAnchor(pickViewId, pickView, candidate.Reference,
                                                                candidate.AnchorWitness) Then
                    validationFailed = True
                    Throw New InvalidOperationException("Выбранная проекционная точка не содержит достоверной физической высоты.")
                End If
                Return AcceptLevelAnchor(candidate)
            End If
            If isLeaderPick Then
                If pickOperationValue = ProjectionAnnotationPickOperation.ExactLeaderAnchor Then
                    Return AcceptLeaderAnchorRepick(candidate)
                End If
                Return AcceptLeaderAnchor(candidate)
            End If
            If pickOperationValue = ProjectionAnnotationPickOperation.ExactDimensionTerminal Then
                Return AcceptDimensionTerminalRepick(candidate)
            End If
        Catch
            ' Exceptions from the two dimension pick stages leave the pick in place. Only
            ' immediate-anchor failures clear it, and even then not for a rejected physical
            ' height.
            If isImmediateAnchorPick AndAlso Not validationFailed Then
                ClearProjectionPick()
            End If
            Throw
        End Try
        ' First dimension point: the candidate is stored and the stage moves on. No geometry is
        ' built until the second point arrives.
        If pickStageValue = ProjectionElementPickStage.DimensionFirst Then
            firstPickCandidateValue = candidate
            pickStageValue = ProjectionElementPickStage.DimensionSecond
            Return New ProjectionAnnotationPickAcceptance(
                False, candidate, Nothing, pickViewId, pickView, pickAxis, Nothing)
        End If
        Dim first = firstPickCandidateValue
        If first Is Nothing Then
            Throw New InvalidOperationException("Первая точка размера не выбрана.")
        End If
        Dim sheetView = pickView
        Dim sheetViewId = pickViewId
        Dim dimensionAxis = pickAxis
        ' Anchor witnesses are stored in the dimension only for the exact create operations. Other
        ' operations pass Nothing for both ends.
        Dim confirm =
            pickOperationValue = ProjectionAnnotationPickOperation.ExactDimensionCreate OrElse
            pickOperationValue = ProjectionAnnotationPickOperation.ExactAutoAxisDimensionCreate
        If pickOperationValue = ProjectionAnnotationPickOperation.ExactAutoAxisDimensionCreate Then
            ' The axis selected at the start (pickAutoAxisFallback, otherwise pickAxis) is used
            ' only when the two points are diagonal within tolerance.
            dimensionAxis = AutoDimensionAxis(sheetView, If(pickAutoAxisFallback, dimensionAxis),
                                              first.PaperHitPoint, candidate.PaperHitPoint)
        End If
        ' The catalog entry of the built dimension is found under the key "user:" plus this id,
        ' both here and in CompleteDimensionPick and CreateDimensionPlacementInk.
        Dim annotationId = Guid.NewGuid().ToString("N")
        Dim draft = CreateLinearDimensionDocument(
            annotationId, sheetViewId, sheetView, dimensionAxis,
            first.Reference, first.SuggestedExtremum,
            candidate.Reference, candidate.SuggestedExtremum, DefaultDimensionOffsetById(sheetViewId, sheetView, dimensionAxis),
            Nothing,
            If(confirm, first.AnchorWitness, Nothing),
            If(confirm, candidate.AnchorWitness, Nothing))
        ' Ownership of the build moves to dimensionPlacementCandidateValue only after every check
        ' passes. The local is then set to Nothing so the Finally below does not dispose the
        ' stored build. On any failure the Finally disposes it.
        Dim candidateBuild As IProjectionAnnotationWorkspaceCandidate = Nothing
        Try
            candidateBuild = RequiredCandidate(host.BuildCandidate(Basis, draft))
            Dim result = candidateBuild.Result
            Dim item As ProjectionDimensionCatalogEntry = Nothing
            ' Rejects a build that was disposed, lacks a catalog, did not reproduce exactly this
            ' draft, or has no available entry for the new dimension.
            If result.IsDisposed OrElse result.DimensionCatalog Is Nothing OrElse
               result.Annotations Is Nothing OrElse
               Not result.Annotations.SemanticallyEquals(draft) OrElse
               Not result.DimensionCatalog.TryGet($"user:{annotationId}", item) OrElse
               Not item.IsAvailable Then
                Throw New InvalidOperationException("Временный размер не был построен.")
            End If
            ' State and both candidates are checked again after the build and before any field is
            ' written. If the pick went stale during the build, nothing is stored and the build is
            ' disposed.
            ValidateProjectionPickState()
            ValidateProjectionPickCandidate(first)
            ValidateProjectionPickCandidate(candidate)
            secondPickCandidateValue = candidate
            pickAxis = dimensionAxis
            pickAnnotationIdValue = annotationId
            dimensionPlacementCandidateValue = candidateBuild
            candidateBuild = Nothing
            pickStageValue = ProjectionElementPickStage.DimensionPlacement
            Return New ProjectionAnnotationPickAcceptance(
                False, first, candidate, sheetViewId, sheetView, dimensionAxis, Nothing)
        Finally
            candidateBuild?.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Picks the axis from the larger paper extent between the two points. Example: (0,0) to (10,3)
    ''' gives dx 10 and dy 3, so X, or Y on a Left view. (0,0) to (3,10) gives Z, or Y on a Top
    ''' view. Equal extents return selectedAxis.
    ''' </summary>
    Private Shared Function AutoDimensionAxis(
        view As ProjectionKind,
        selectedAxis As SemanticAxis,
        first As PaperPoint2,
        second As PaperPoint2) As SemanticAxis
        Dim dx = Math.Abs(second.X - first.X)
        Dim dy = Math.Abs(second.Y - first.Y)
        ' Tolerance is relative to the larger extent but never below 1e-9. For dx = dy = 500 it is
        ' 5e-7.
        Dim tolerance = 0.000000001 * Math.Max(1.0, Math.Max(dx, dy))
        If Math.Abs(dx - dy) <= tolerance Then Return selectedAxis
        Return If(dx > dy,
            If(view = ProjectionKind.Left, SemanticAxis.Y, SemanticAxis.X),
            If(view = ProjectionKind.Top, SemanticAxis.Y, SemanticAxis.Z))
    End Function

    ''' <summary>
    ''' Handles level-mark anchors. A new mark only records the anchor and waits for
    ''' CompleteLevelPick. A repick (ExactLevelAnchor) rewrites the existing mark at once, keeping
    ''' the stored datum settings.
    ''' </summary>
    Private Function AcceptLevelAnchor(candidate As ProjectionPickCandidate) As ProjectionAnnotationPickAcceptance
        Dim annotationId = pickAnnotationIdValue
        Dim sheetView = pickView
        Dim sheetViewId = pickViewId
        Dim axis = pickAxis
        ' Unless a resolved repick placement recomputes it below, the repicked mark keeps the
        ' offset captured when the pick began.
        Dim offset = levelPickOffsetValue
        Dim datumMode = levelPickDatumModeValue
        Dim datumElevation = levelPickDatumElevationValue
        Dim repick = pickOperationValue = ProjectionAnnotationPickOperation.ExactLevelAnchor
        ' A repick needs the mark to still exist in Draft, since ReplaceLevelMark is given its id.
        If repick AndAlso Not Draft.LevelMarks.Any(Function(item) item.AnnotationId = annotationId) Then
            Throw New InvalidOperationException("Отметка уровня была удалена во время выбора.")
        End If
        Dim resolvedAnchorRepick = anchorRepickPlacementValue
        If resolvedAnchorRepick IsNot Nothing Then
            ' A resolved placement is valid only for a repick of this same annotation in this same
            ' view.
            If Not repick OrElse
               Not String.Equals(resolvedAnchorRepick.AnnotationId, annotationId, StringComparison.Ordinal) OrElse
               Not String.Equals(resolvedAnchorRepick.ViewId, sheetViewId, StringComparison.Ordinal) Then
                Throw New InvalidOperationException("Положение отметки устарело во время выбора.")
            End If
            If resolvedAnchorRepick.Kind = ProjectionAnnotationAnchorRepickKind.TopLevel Then
                ' Keeps the label fixed on paper while the anchor moves. Example: FixedX 50 and
                ' hit X 40 give offset X 10. Hit Y 30 and FixedY 20 give offset Y 10. The Y terms
                ' are reversed relative to X.
                offset = New PaperPoint2(
                    resolvedAnchorRepick.FixedX - candidate.PaperHitPoint.X,
                    candidate.PaperHitPoint.Y - resolvedAnchorRepick.FixedY)
            ElseIf resolvedAnchorRepick.Kind = ProjectionAnnotationAnchorRepickKind.SideLevel Then
                ' Side marks derive their rise through the renderer from the vertical gap between
                ' FixedY and the hit, using RiseSign. The Y offset is then 3.0 minus that rise.
                Dim appliedRise = ProjectionSheetRenderer.SideLevelAppliedRise(
                        resolvedAnchorRepick.FixedY - candidate.PaperHitPoint.Y,
                        resolvedAnchorRepick.RiseSign)
                offset = New PaperPoint2(
                    resolvedAnchorRepick.FixedX - candidate.PaperHitPoint.X,
                    3.0 - appliedRise)
            Else
                Throw New InvalidOperationException("Вид отметки изменился во время выбора.")
            End If
        End If
        ' New mark: the candidate becomes the anchor source that CompleteLevelPick and
        ' CreateLevelPlacementInk read.
        If Not repick Then
            firstPickCandidateValue = candidate
            pickStageValue = ProjectionElementPickStage.LevelPlacement
            Return New ProjectionAnnotationPickAcceptance(
                False, candidate, Nothing, sheetViewId, sheetView, axis, Nothing)
        End If
        ' The pick is cleared before the mark is rewritten, so it is gone even if ReplaceLevelMark
        ' throws. The Catch in AcceptProjectionPick also clears it.
        ClearProjectionPick()
        Dim objectId = ReplaceLevelMark(
            annotationId, sheetViewId, sheetView, candidate.Reference, candidate.AnchorWitness, offset,
            datumMode, datumElevation)
        Return New ProjectionAnnotationPickAcceptance(
            True, candidate, Nothing, sheetViewId, sheetView, axis, objectId)
    End Function

    ''' <summary>
    ''' Moves one end of an existing dimension. The other end, the axis, the manual offset and any
    ''' text override are copied from the current intent, and only the picked side appears in the
    ''' returned acceptance.
    ''' </summary>
    Private Function AcceptDimensionTerminalRepick(candidate As ProjectionPickCandidate) _
        As ProjectionAnnotationPickAcceptance
        Dim intent = Draft.Dimensions.FirstOrDefault(
            Function(item) String.Equals(item.AnnotationId, pickAnnotationIdValue, StringComparison.Ordinal))
        ' The dimension may have been removed from Draft after the pick started.
        If intent Is Nothing Then
            Throw New InvalidOperationException("Размер был удалён во время выбора.")
        End If
        Dim terminal = pickDimensionTerminalValue
        Dim firstPick As ProjectionPickCandidate = Nothing
        Dim secondPick As ProjectionPickCandidate = Nothing
        Dim first = BindingReference(intent.FirstFeature.BindingId)
        Dim second = BindingReference(intent.SecondFeature.BindingId)
        Dim firstExtremum = intent.FirstFeature.Extremum
        Dim secondExtremum = intent.SecondFeature.Extremum
        Dim firstWitness = intent.FirstWitness
        Dim secondWitness = intent.SecondWitness
        ' Any terminal value other than First is treated as the second end.
        If terminal = ProjectionDimensionTerminal.First Then
            firstPick = candidate
            first = candidate.Reference
            firstExtremum = candidate.SuggestedExtremum
            firstWitness = candidate.AnchorWitness
        Else
            secondPick = candidate
            second = candidate.Reference
            secondExtremum = candidate.SuggestedExtremum
            secondWitness = candidate.AnchorWitness
        End If
        Dim id = intent.AnnotationId
        Dim view = intent.View
        Dim viewId = intent.ViewId
        Dim axis = intent.FirstFeature.Axis
        Dim offset = intent.PaperManualOffset
        Dim text = intent.TextOverride
        ' Everything needed from the intent and the pick fields is read into locals before this
        ' call resets the pick.
        ClearProjectionPick()
        ReplaceLinearDimension(id, viewId, view, axis, first, firstExtremum, second, secondExtremum, offset, text,
                               firstWitness, secondWitness)
        Return New ProjectionAnnotationPickAcceptance(True, firstPick, secondPick, viewId, view, axis, id)
    End Function

    ''' <summary>
    ''' Commits a dimension whose two points were already accepted. The paper point only decides
    ''' where the dimension line sits, through the temporary build held since the second pick.
    ''' </summary>
    Friend Function CompleteDimensionPick(paperPoint As PaperPoint2) As ProjectionAnnotationPickAcceptance
        ThrowIfUnavailable()
        If paperPoint Is Nothing Then Throw New ArgumentNullException(NameOf(paperPoint))
        Try
            ValidateProjectionPickState()
            ' A build made against an outdated sheet definition cannot be trusted for placement,
            ' so the commit is refused.
            If Not host.IsDefinitionCurrent(Basis) Then
                Throw New InvalidOperationException("Исходное определение листа изменилось.")
            End If
            If pickStageValue <> ProjectionElementPickStage.DimensionPlacement OrElse
               firstPickCandidateValue Is Nothing OrElse
               secondPickCandidateValue Is Nothing OrElse
               dimensionPlacementCandidateValue Is Nothing Then
                Throw New InvalidOperationException("Точки размера не выбраны.")
            End If
            Dim firstChoice = firstPickCandidateValue
            Dim secondChoice = secondPickCandidateValue
            Dim sheetViewId = pickViewId
            Dim sheetView = pickView
            Dim dimensionAxis = pickAxis
            Dim annotationId = pickAnnotationIdValue
            Dim confirm =
                pickOperationValue = ProjectionAnnotationPickOperation.ExactDimensionCreate OrElse
                pickOperationValue = ProjectionAnnotationPickOperation.ExactAutoAxisDimensionCreate
            Dim item As ProjectionDimensionCatalogEntry = Nothing
            Dim result = dimensionPlacementCandidateValue.Result
            If result Is Nothing OrElse result.IsDisposed OrElse
               result.DimensionCatalog Is Nothing OrElse
               Not result.DimensionCatalog.TryGet($"user:{annotationId}", item) OrElse
               Not item.IsAvailable Then
                Throw New InvalidOperationException("Временный размер недоступен.")
            End If
            ' The offset is derived from the pointer position relative to the built dimension's
            ' catalog entry.
            Dim offset = ProjectionSheetRenderer.DimensionPlacementOffset(item, paperPoint)
            ClearProjectionPick()
            ReplaceLinearDimension(
                annotationId, sheetViewId, sheetView, dimensionAxis,
                firstChoice.Reference, firstChoice.SuggestedExtremum,
                secondChoice.Reference, secondChoice.SuggestedExtremum,
                offset, Nothing,
                If(confirm, firstChoice.AnchorWitness, Nothing),
                If(confirm, secondChoice.AnchorWitness, Nothing))
            Return New ProjectionAnnotationPickAcceptance(
                True, firstChoice, secondChoice, sheetViewId, sheetView, dimensionAxis, annotationId)
        Catch
            ClearProjectionPick()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Commits a new level mark from the anchor stored at LevelPlacement. Nothing is passed as the
    ''' annotation id, unlike the repick path in AcceptLevelAnchor, which passes the existing id.
    ''' </summary>
    Friend Function CompleteLevelPick(paperPoint As PaperPoint2) As ProjectionAnnotationPickAcceptance
        ThrowIfUnavailable()
        If paperPoint Is Nothing Then Throw New ArgumentNullException(NameOf(paperPoint))
        Try
            ValidateProjectionPickState()
            If Not host.IsDefinitionCurrent(Basis) Then
                Throw New InvalidOperationException("Исходное определение листа изменилось.")
            End If
            If pickStageValue <> ProjectionElementPickStage.LevelPlacement OrElse
               firstPickCandidateValue Is Nothing Then
                Throw New InvalidOperationException("Точка отметки уровня не выбрана.")
            End If
            Dim anchorSource = firstPickCandidateValue
            Dim sheetViewId = pickViewId
            Dim sheetView = pickView
            Dim axis = pickAxis
            Dim datumMode = levelPickDatumModeValue
            Dim datumElevation = levelPickDatumElevationValue
            ' The renderer turns the anchor hit point and the pointer into the mark's offset for
            ' this view kind.
            Dim offset = ProjectionSheetRenderer.LevelPlacementOffset(
                sheetView,
                anchorSource.PaperHitPoint,
                paperPoint)
            ClearProjectionPick()
            Dim objectId = ReplaceLevelMark(
                Nothing, sheetViewId, sheetView, anchorSource.Reference, anchorSource.AnchorWitness, offset,
                datumMode, datumElevation)
            Return New ProjectionAnnotationPickAcceptance(
                True, anchorSource, Nothing, sheetViewId, sheetView, axis, objectId)
        Catch
            ClearProjectionPick()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Draws the dimension-placement preview for the pointer position from the stored temporary
    ''' build. It changes no pick state and does not clear the pick when validation throws.
    ''' </summary>
    Friend Function CreateDimensionPlacementInk(
        inkRenderer As ProjectionSheetRenderer,
        paperPoint As PaperPoint2) As SheetDocument
        If inkRenderer Is Nothing Then Throw New ArgumentNullException(NameOf(inkRenderer))
        If paperPoint Is Nothing Then Throw New ArgumentNullException(NameOf(paperPoint))
        ValidateProjectionPickState()
        If pickStageValue <> ProjectionElementPickStage.DimensionPlacement OrElse
           dimensionPlacementCandidateValue Is Nothing Then
            Throw New InvalidOperationException("Размещение размера не начато.")
        End If
        Return inkRenderer.CreateDimensionPlacementInk(
            dimensionPlacementCandidateValue.Result, $"user:{pickAnnotationIdValue}", paperPoint)
    End Function

    ''' <summary>
    ''' Draws the level-mark preview from the current preview build, the stored anchor and the
    ''' pointer, without changing pick state.
    ''' </summary>
    Friend Function CreateLevelPlacementInk(
        inkRenderer As ProjectionSheetRenderer,
        paperPoint As PaperPoint2) As SheetDocument
        If inkRenderer Is Nothing Then Throw New ArgumentNullException(NameOf(inkRenderer))
        If paperPoint Is Nothing Then Throw New ArgumentNullException(NameOf(paperPoint))
        ValidateProjectionPickState()
        If pickStageValue <> ProjectionElementPickStage.LevelPlacement OrElse
           firstPickCandidateValue Is Nothing Then
            Throw New InvalidOperationException("Размещение отметки уровня не начато.")
        End If
        Dim anchorSource = firstPickCandidateValue
        ' The shown elevation is the anchor's world Z, reduced by the datum in Relative mode.
        ' Example: Z 12.5 with datum 10 shows 2.5.
        Dim elevation = anchorSource.AnchorWitness.WorldPoint.Z
        If levelPickDatumModeValue = ProjectionLevelDatumMode.Relative Then elevation -= levelPickDatumElevationValue
        Return inkRenderer.CreateLevelPlacementInk(
            PreviewCandidate.Result,
            pickView,
            anchorSource.PaperHitPoint,
            paperPoint,
            elevation,
            "user:level-placement-preview")
    End Function

    ''' <summary>
    ''' Commits a new leader. The anchor paper point was computed in AcceptLeaderAnchor, and the
    ''' text was supplied when the pick began.
    ''' </summary>
    Friend Function CompleteLeaderPick(paperPoint As PaperPoint2) As ProjectionAnnotationPickAcceptance
        ThrowIfUnavailable()
        If paperPoint Is Nothing Then Throw New ArgumentNullException(NameOf(paperPoint))
        Try
            ValidateProjectionPickState()
            If pickStageValue <> ProjectionElementPickStage.LeaderText OrElse
               leaderPickAnchorValue Is Nothing Then
                Throw New InvalidOperationException("Точка привязки выноски не выбрана.")
            End If
            Dim anchorPick = leaderPickAnchorValue
            Dim sheetView = pickView
            Dim sheetViewId = pickViewId
            Dim axis = pickAxis
            Dim text = leaderPickTextValue
            Dim confirm = pickOperationValue = ProjectionAnnotationPickOperation.ExactLeaderCreate
            ' X grows to the right and Y is reversed. Example: anchor (100, 50) and click (110,
            ' 40) give offset (10, 10).
            Dim offset = New PaperPoint2(
                paperPoint.X - anchorPick.PaperPoint.X,
                anchorPick.PaperPoint.Y - paperPoint.Y)
            ' The pick is cleared before the zero-offset check. A click exactly on the anchor
            ' therefore ends the pick instead of allowing a retry.
            ClearProjectionPick()
            If offset.X = 0.0 AndAlso offset.Y = 0.0 Then
                Throw New InvalidOperationException("Точка текста выноски должна отличаться от точки привязки.")
            End If
            Dim objectId = ReplaceLeader(
                Nothing, sheetViewId, sheetView, anchorPick.Candidate.Reference,
                axis, anchorPick.Candidate.SuggestedExtremum, offset, text,
                If(confirm, anchorPick.Candidate.AnchorWitness, Nothing))
            Return New ProjectionAnnotationPickAcceptance(
                True, anchorPick.Candidate, Nothing, sheetViewId, sheetView, axis, objectId)
        Catch
            ClearProjectionPick()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Creates a free text at the given top-left paper point and returns whatever SetFreeText
    ''' returns. Only the FreeTextCreate operation in the FreeTextPosition stage is accepted.
    ''' </summary>
    Friend Function CompleteFreeTextPick(paperTopLeft As PaperPoint2) As String
        ThrowIfUnavailable()
        If paperTopLeft Is Nothing Then Throw New ArgumentNullException(NameOf(paperTopLeft))
        Try
            ValidateProjectionPickState()
            If pickStageValue <> ProjectionElementPickStage.FreeTextPosition OrElse
               pickOperationValue <> ProjectionAnnotationPickOperation.FreeTextCreate Then
                Throw New InvalidOperationException("Выбор положения текста не начат.")
            End If
            Dim text = freeTextPickTextValue
            ClearProjectionPick()
            Return SetFreeText(Nothing, text, paperTopLeft)
        Catch
            ClearProjectionPick()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Moves the anchor of an existing leader while keeping its text, axis and view. The manual
    ''' offset is kept unless a resolved repick placement recomputes it.
    ''' </summary>
    Private Function AcceptLeaderAnchorRepick(candidate As ProjectionPickCandidate) _
        As ProjectionAnnotationPickAcceptance
        Dim intent = Draft.Leaders.FirstOrDefault(
            Function(item) String.Equals(item.AnnotationId, pickAnnotationIdValue, StringComparison.Ordinal))
        If intent Is Nothing Then
            Throw New InvalidOperationException("Выноска была удалена во время выбора.")
        End If
        Dim id = intent.AnnotationId
        Dim view = intent.View
        Dim viewId = intent.ViewId
        Dim axis = intent.AnchorFeature.Axis
        Dim offset = intent.PaperManualOffset
        Dim text = intent.Text
        Dim resolvedAnchorRepick = anchorRepickPlacementValue
        If resolvedAnchorRepick IsNot Nothing Then
            ' The resolved placement must describe a leader with this id in this view; otherwise
            ' the stored position is out of date.
            If resolvedAnchorRepick.Kind <> ProjectionAnnotationAnchorRepickKind.Leader OrElse
               Not String.Equals(resolvedAnchorRepick.AnnotationId, id, StringComparison.Ordinal) OrElse
               Not String.Equals(resolvedAnchorRepick.ViewId, viewId, StringComparison.Ordinal) Then
                Throw New InvalidOperationException("Положение выноски устарело во время выбора.")
            End If
            ' Same rule as top-level marks: the text stays at FixedX, FixedY on paper, and the
            ' offset is measured back from the new hit point.
            offset = New PaperPoint2(
                resolvedAnchorRepick.FixedX - candidate.PaperHitPoint.X,
                candidate.PaperHitPoint.Y - resolvedAnchorRepick.FixedY)
        End If
        ClearProjectionPick()
        ReplaceLeader(id, viewId, view, candidate.Reference, axis, candidate.SuggestedExtremum,
                      offset, text, candidate.AnchorWitness)
        Return New ProjectionAnnotationPickAcceptance(
            True, candidate, Nothing, viewId, view, axis, id)
    End Function

    ''' <summary>
    ''' Builds a temporary draft that contains the new leader, so the projected anchor can be
    ''' located on paper. The leader is not committed here; the stage moves to LeaderText.
    ''' </summary>
    Private Function AcceptLeaderAnchor(candidate As ProjectionPickCandidate) _
        As ProjectionAnnotationPickAcceptance
        Dim annotationId As String
        ' Ids are redrawn until they clash with no dimension or leader in Draft.
        Do
            annotationId = Guid.NewGuid().ToString("N")
        Loop While Draft.Dimensions.Any(Function(item) item.AnnotationId = annotationId) OrElse
            Draft.Leaders.Any(Function(item) item.AnnotationId = annotationId)
        ' Works on a copy of the bindings, so any binding InternReference adds goes only into the
        ' temporary draft and not into Draft.
        Dim bindings = New List(Of SourceElementBinding)(Draft.Bindings)
        Dim bindingId = InternReference(candidate.Reference, Nothing, bindings)
        ' The temporary leader starts with a paper offset of (8, 8). The offset that is committed
        ' comes from the text point in CompleteLeaderPick.
        Dim intent = New ProjectionLeaderIntent(
            annotationId, pickViewId, pickView,
            New SemanticFeatureReference(bindingId, pickAxis, candidate.SuggestedExtremum),
            New PaperPoint2(8.0, 8.0), leaderPickTextValue,
            If(pickOperationValue = ProjectionAnnotationPickOperation.ExactLeaderCreate,
               candidate.AnchorWitness, Nothing))
        Dim leaders = New List(Of ProjectionLeaderIntent)(Draft.Leaders)
        leaders.Add(intent)
        Dim leaderDraft = New ProjectionAnnotationDocument(
            bindings, Draft.Dimensions, leaders, Draft.LevelMarks, Draft.FreeTexts,
            Draft.AutomaticDimensionOffsets, Draft.DimensionGroups,
            Draft.ShowAutomaticDimensions)
        Dim anchorPaperPoint As PaperPoint2
        ' The build is needed only to resolve the anchor, so Using disposes it before the method
        ' returns.
        Using candidateBuild = RequiredCandidate(host.BuildCandidate(Basis, leaderDraft))
            Dim result = candidateBuild.Result
            If result.IsDisposed OrElse result.AnnotationResolution Is Nothing OrElse
                result.Annotations Is Nothing OrElse Not result.Annotations.SemanticallyEquals(leaderDraft) Then
                Throw New InvalidOperationException(
                    "Временная выноска не была построена.")
            End If
            Dim resolved = result.AnnotationResolution.Leaders.SingleOrDefault(
                Function(item) item.Intent.AnnotationId = annotationId)
            If resolved Is Nothing Then
                Throw New InvalidOperationException("Не удалось определить точку привязки выноски.")
            End If
            ValidateProjectionPickState()
            ValidateProjectionPickCandidate(candidate)
            Dim preview = PreviewCandidate.Result
            If preview Is Nothing OrElse preview.IsDisposed OrElse preview.Document Is Nothing Then
                Throw New InvalidOperationException("Предварительный просмотр недоступен.")
            End If
            Dim viewOrigin As PaperPoint2 = Nothing
            ' The view's paper origin is read from the current preview document, not from the
            ' temporary build.
            If Not preview.Document.ViewOriginsById.TryGetValue(pickViewId, viewOrigin) OrElse viewOrigin Is Nothing Then
                Throw New InvalidOperationException("Не найдено положение выбранного вида.")
            End If
            Dim viewSettings = Basis.Settings.ViewSettings(pickViewId)
            Dim scale = If(viewSettings.ScaleDenominatorOverride, Basis.Settings.ScaleDenominator)
            ' Projected U, V are scaled by 1000 / scale. Example: U = 0.2 with scale 50 adds 4 to
            ' origin X. Y is measured as page height minus origin Y, plus the scaled V.
            anchorPaperPoint = New PaperPoint2(
                viewOrigin.X + resolved.ProjectedAnchor.U * 1000.0 / scale,
                preview.Document.RenderSpec.PageFormat.HeightMm - viewOrigin.Y +
                    resolved.ProjectedAnchor.V * 1000.0 / scale)
        End Using
        ' CompleteLeaderPick measures the text offset from this stored anchor point.
        leaderPickAnchorValue = New ProjectionLeaderPickAnchor(candidate, anchorPaperPoint)
        pickStageValue = ProjectionElementPickStage.LeaderText
        Return New ProjectionAnnotationPickAcceptance(
                False, candidate, Nothing, pickViewId, pickView, pickAxis, Nothing)
    End Function

    ''' <summary>
    ''' Returns whether a pick was active, so callers can tell a real cancellation from one with no
    ''' effect.
    ''' </summary>
    Friend Function CancelProjectionPick() As Boolean
        If pickStageValue = ProjectionElementPickStage.None Then
            Return False
        End If
        ClearProjectionPick()
        Return True
    End Function

    ''' <summary>
    ''' Clears a pick that no longer validates, so this check can end the pick as a side effect.
    ''' </summary>
    Friend Function ProjectionPickIsCurrent() As Boolean
        If pickStageValue = ProjectionElementPickStage.None Then
            Return False
        End If
        Try
            ValidateProjectionPickState()
            Return True
        Catch
            ClearProjectionPick()
            Return False
        End Try
    End Function

End Class
