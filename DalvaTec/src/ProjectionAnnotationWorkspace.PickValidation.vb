' Validates interactive picks in the annotation workspace, checks picked anchors and resets pick
' state. An active pick is held in fields: the stage, the pick map, the preview candidate, the
' view id, view and axis. ValidateProjectionPickState and ValidateProjectionPickCandidate compare
' the live preview and each picked candidate against those fields by reference, so any change of
' preview means the pick must start again. Other helpers work out dimension orientation and
' baselines from sheet lines, reuse or create source bindings, and keep the current annotation id
' pointing at an existing item. The disposed and completed flags, checked by ThrowIfUnavailable
' and set by Dispose, guard the public paths.
Imports System.Runtime.ExceptionServices
Imports DalvaTec.DrawingCore

Partial Friend NotInheritable Class ProjectionAnnotationWorkspace
    Implements IDisposable

    ''' <summary>Служебное хранимое размещение размера после перевыбора якоря.</summary>
    Private NotInheritable Class ProjectionAnnotationAnchorRepickPlacement
        ''' <summary>
        ''' Immutable record of a size placement after an anchor repick: the annotation, its view,
        ''' the repick kind, a fixed X/Y point and a rise sign. ClearProjectionPick discards it
        ''' together with the rest of the pick state.
        ''' </summary>
        Friend Sub New(ByVal annotationId As String,
                       ByVal viewId As String,
                       ByVal kind As ProjectionAnnotationAnchorRepickKind,
                       ByVal fixedX As Double,
                       ByVal fixedY As Double,
                       ByVal riseSign As Double)
            Me.AnnotationId = annotationId
            Me.ViewId = viewId
            Me.Kind = kind
            Me.FixedX = fixedX
            Me.FixedY = fixedY
            Me.RiseSign = riseSign
        End Sub

        Friend ReadOnly Property AnnotationId As String
        Friend ReadOnly Property ViewId As String
        Friend ReadOnly Property Kind As ProjectionAnnotationAnchorRepickKind
        Friend ReadOnly Property FixedX As Double
        Friend ReadOnly Property FixedY As Double
        Friend ReadOnly Property RiseSign As Double
    End Class

    ''' <summary>
    ''' Throws unless a pick is active and still tied to the same preview object it began with. In
    ''' the dimension placement stage, the temporary placement candidate must also still be alive.
    ''' </summary>
    Private Sub ValidateProjectionPickState()
        If pickStageValue = ProjectionElementPickStage.None OrElse
           pickMapValue Is Nothing OrElse
           pickPreviewCandidate Is Nothing Then
            Throw New InvalidOperationException("Выбор на виде не начат.")
        End If

        ' The host checks the basis first, so a stale basis fails before the preview comparison
        ' below.
        host.ValidateBasis(Basis)
        ' Reference equality, not value equality: a rebuilt preview or pick map fails here even if
        ' its content is identical, because picked candidates point into the old map.
        If PreviewCandidate Is Nothing OrElse
           PreviewCandidate.IsDisposed OrElse
           PreviewCandidate.Result Is Nothing OrElse
           PreviewCandidate.Result.IsDisposed OrElse
           Not ReferenceEquals(PreviewCandidate, pickPreviewCandidate) OrElse
           Not ReferenceEquals(PreviewCandidate.Result.PickMap, pickMapValue) Then
            Throw New InvalidOperationException("Предварительный просмотр изменился. Начните выбор заново.")
        End If

        ' Only the DimensionPlacement stage depends on the temporary dimension; other stages skip
        ' this check.
        If pickStageValue = ProjectionElementPickStage.DimensionPlacement AndAlso
           (dimensionPlacementCandidateValue Is Nothing OrElse
            dimensionPlacementCandidateValue.IsDisposed OrElse
            dimensionPlacementCandidateValue.Result Is Nothing OrElse
            dimensionPlacementCandidateValue.Result.IsDisposed) Then
            Throw New InvalidOperationException("Временный размер недоступен.")
        End If
    End Sub

    ''' <summary>
    ''' Accepts a picked point only if it belongs to the captured pick map, view id, view and axis,
    ''' and its anchor witness fits the view's section mode and the source representation.
    ''' Violations throw rather than return false.
    ''' </summary>
    Private Sub ValidateProjectionPickCandidate(candidate As DalvaTec.DrawingCore.ProjectionPickCandidate)
        If candidate Is Nothing Then
            Throw New ArgumentNullException(NameOf(candidate))
        End If

        ' The view id is compared ordinally, so ids that differ only in case count as different
        ' views.
        If Not ReferenceEquals(candidate.OwnerMap, pickMapValue) OrElse
           Not String.Equals(candidate.ViewId, pickViewId, StringComparison.Ordinal) OrElse
           candidate.View <> pickView OrElse
           candidate.Axis <> pickAxis Then
            Throw New InvalidOperationException("Точка относится к другому предварительному просмотру.")
        End If

        ' The seven Exact* operations listed in PickRequiresExactWitness need a witness; other
        ' operations may pass a candidate without one, subject to the checks below.
        If PickRequiresExactWitness() AndAlso candidate.AnchorWitness Is Nothing Then
            Throw New InvalidOperationException("Выбранная точка не содержит точной физической привязки.")
        End If

        ' A projected intersection is valid only in a view with SectionMode None and only if the
        ' map confirms it. The early Return skips the representation checks, so the Model and
        ' PlanGeometry rules never apply to intersections.
        If candidate.AnchorWitness IsNot Nothing AndAlso
           candidate.AnchorWitness.Kind = DalvaTec.DrawingCore.ProjectionAnchorKind.ProjectedIntersection Then
            If Basis.Settings _
                    .ViewSettings(pickViewId) _
                    .SectionMode <> DalvaTec.DrawingCore.ProjectionSectionMode.None OrElse
                Not pickMapValue.ValidateProjectedIntersectionAnchor(pickViewId,
                                                                     pickView,
                                                                     candidate.Reference,
                                                                     candidate.AnchorWitness) Then
                Throw New InvalidOperationException("Пересечение отсутствует в текущем предварительном просмотре.")
            End If
            Return
        End If

        ' Only Model and PlanGeometry sources can be annotated; any other representation is
        ' rejected.
        Select Case candidate.Reference.Representation
            Case DalvaTec.DrawingCore.SourceRepresentation.Model
                ' In a SectionOnly view a model point must carry a map-confirmed section contour
                ' witness. In every other mode, including section modes other than SectionOnly, a
                ' section contour witness is rejected.
                If Basis.Settings.ViewSettings(pickViewId).SectionMode =
                     DalvaTec.DrawingCore.ProjectionSectionMode.SectionOnly Then
                    If candidate.AnchorWitness Is Nothing OrElse
                       candidate.AnchorWitness.Kind <>
                       DalvaTec.DrawingCore.ProjectionAnchorKind.SectionContourPoint OrElse
                       Not pickMapValue.ValidateSectionAnchor(pickViewId,
                                                              pickView,
                                                              candidate.Reference,
                                                              candidate.AnchorWitness) Then
                        Throw New InvalidOperationException("Точка контура сечения отсутствует в текущем предварительном просмотре.")
                    End If
                ElseIf candidate.AnchorWitness IsNot Nothing AndAlso
                       candidate.AnchorWitness.Kind =
                         DalvaTec.DrawingCore.ProjectionAnchorKind.SectionContourPoint Then
                    Throw New InvalidOperationException("Секционный якорь не относится к обычному виду.")
                End If
                ' Runs after the section check: a model point may never carry a plan circle centre
                ' or plan curve witness, whatever the view mode.
                If candidate.AnchorWitness IsNot Nothing AndAlso
                   (candidate.AnchorWitness.Kind =
                     DalvaTec.DrawingCore.ProjectionAnchorKind.PlanCircleCenter OrElse
                    candidate.AnchorWitness.Kind =
                     DalvaTec.DrawingCore.ProjectionAnchorKind.PlanCurvePoint) Then
                    Throw New InvalidOperationException("Модельная точка не может содержать якорь геометрии плана.")
                End If
            ' Plan geometry always needs a plan circle centre or plan curve point witness that the
            ' map confirms for this view, even when the operation is not an exact one.
            Case DalvaTec.DrawingCore.SourceRepresentation.PlanGeometry
                If candidate.AnchorWitness Is Nothing OrElse
                   (candidate.AnchorWitness.Kind <>
                    DalvaTec.DrawingCore.ProjectionAnchorKind.PlanCircleCenter AndAlso
                    candidate.AnchorWitness.Kind <>
                    DalvaTec.DrawingCore.ProjectionAnchorKind.PlanCurvePoint) OrElse
                   Not pickMapValue.ValidatePlanAnchor(pickViewId,
                                                       pickView,
                                                       candidate.Reference,
                                                       candidate.AnchorWitness) Then
                    Throw New InvalidOperationException("Точка геометрии плана отсутствует в текущем предварительном просмотре.")
                End If
            Case Else
                Throw New InvalidOperationException("Выбран недопустимый источник аннотации.")
        End Select
    End Sub

    ''' <summary>
    ''' True for plan geometry sources and for projected intersections. Example: a Model reference
    ''' with a SectionContourPoint witness gives False, and the same reference with a
    ''' ProjectedIntersection witness gives True.
    ''' </summary>
    Private Shared Function RequiresPhysicalLevelValidation(
        candidate As DalvaTec.DrawingCore.ProjectionPickCandidate) As Boolean

        Return candidate.Reference.Representation =
                  DalvaTec.DrawingCore.SourceRepresentation.PlanGeometry OrElse
               (candidate.AnchorWitness IsNot Nothing AndAlso
                candidate.AnchorWitness.Kind =
                  DalvaTec.DrawingCore.ProjectionAnchorKind.ProjectedIntersection)
    End Function

    ''' <summary>
    ''' Checks in a fixed order: workspace availability, drawing kind and orientation of the view
    ''' id, Enabled, and finally that the view is not a section view. Section views are refused
    ''' because they need an exact contour anchor.
    ''' </summary>
    Private Sub EnsureSemanticAnnotationView(viewId As String,
                                             view As DalvaTec.DrawingCore.ProjectionKind)
        ThrowIfUnavailable()
        ValidateViewById(viewId, view)
        Dim settings = Basis.Settings.ViewSettings(viewId)
        If Not settings.Enabled Then
            Throw New InvalidOperationException("Выбранный вид отключён.")
        End If
        If settings.SectionMode <>
           DalvaTec.DrawingCore.ProjectionSectionMode.None Then
            Throw New InvalidOperationException("Секционный вид требует точный якорь контура сечения.")
        End If
    End Sub

    ''' <summary>
    ''' Lists the seven exact create and anchor operations that ValidateProjectionPickCandidate
    ''' holds to a mandatory anchor witness.
    ''' </summary>
    Private Function PickRequiresExactWitness() As Boolean
        Return pickOperationValue = ProjectionAnnotationPickOperation.ExactDimensionCreate OrElse
               pickOperationValue = ProjectionAnnotationPickOperation.ExactAutoAxisDimensionCreate OrElse
               pickOperationValue = ProjectionAnnotationPickOperation.ExactDimensionTerminal OrElse
               pickOperationValue = ProjectionAnnotationPickOperation.ExactLeaderCreate OrElse
               pickOperationValue = ProjectionAnnotationPickOperation.ExactLeaderAnchor OrElse
               pickOperationValue = ProjectionAnnotationPickOperation.ExactLevelCreate OrElse
               pickOperationValue = ProjectionAnnotationPickOperation.ExactLevelAnchor
    End Function

    ''' <summary>
    ''' The field is cleared before Dispose is called, so code reached during disposal, or after
    ''' Dispose throws, never sees a disposed candidate still stored.
    ''' </summary>
    Private Sub ClearDimensionPlacementCandidate()
        Dim placementCandidate = dimensionPlacementCandidateValue
        dimensionPlacementCandidateValue = Nothing
        If placementCandidate IsNot Nothing Then
            placementCandidate.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Returns every pick field to its idle default: stage None, datum mode Absolute, elevation 0,
    ''' terminal First, and Nothing for references. After this, ValidateProjectionPickState throws
    ''' until a new pick starts.
    ''' </summary>
    Private Sub ClearProjectionPick()
        pickStageValue = ProjectionElementPickStage.None
        ' Disposes the temporary placement dimension; the other pick references are only dropped,
        ' not disposed.
        ClearDimensionPlacementCandidate()
        pickMapValue = Nothing
        pickPreviewCandidate = Nothing
        pickViewId = Nothing
        firstPickCandidateValue = Nothing
        secondPickCandidateValue = Nothing
        leaderPickAnchorValue = Nothing
        leaderPickTextValue = Nothing
        levelPickOffsetValue = Nothing
        levelPickDatumModeValue = ProjectionLevelDatumMode.Absolute
        levelPickDatumElevationValue = 0.0
        freeTextPickTextValue = Nothing
        pickAutoAxisFallback = Nothing
        pickOperationValue = ProjectionAnnotationPickOperation.None
        pickAnnotationIdValue = Nothing
        pickDimensionTerminalValue = ProjectionDimensionTerminal.First
        anchorRepickPlacementValue = Nothing
    End Sub

    ''' <summary>
    ''' If the current id matches no dimension, leader, level mark or free text in the draft, it
    ''' moves to the ordinally smallest id across all four lists. Example: ids "b2", "a7" and "B1"
    ''' give "B1", since uppercase sorts first in ordinal order; with an empty draft it becomes
    ''' Nothing.
    ''' </summary>
    Private Sub EnsureCurrentSelection()
        If Not Draft.Dimensions.Any(
                Function(item) item.AnnotationId = currentAnnotationIdValue) AndAlso
           Not Draft.Leaders.Any(
                Function(item) item.AnnotationId = currentAnnotationIdValue) AndAlso
           Not Draft.LevelMarks.Any(
                Function(item) item.AnnotationId = currentAnnotationIdValue) AndAlso
           Not Draft.FreeTexts.Any(
                Function(item) item.AnnotationId = currentAnnotationIdValue) Then
            currentAnnotationIdValue = Draft.Dimensions.Select(Function(item) item.AnnotationId).
                Concat(Draft.Leaders.Select(Function(item) item.AnnotationId)).
                Concat(Draft.LevelMarks.Select(Function(item) item.AnnotationId)).
                Concat(Draft.FreeTexts.Select(Function(item) item.AnnotationId)).
                OrderBy(Function(value) value, StringComparer.Ordinal).
                FirstOrDefault()
        End If
    End Sub

    Partial Private NotInheritable Class DimensionBaseline
        ''' <summary>
        ''' Stores the common offset of the dimension line and the extent it covers along its
        ''' direction.
        ''' </summary>
        Friend Sub New(coordinate As Double, minimumAlong As Double, maximumAlong As Double)
            Me.Coordinate = coordinate
            Me._MinimumAlong = minimumAlong
            Me._MaximumAlong = maximumAlong
        End Sub

        Friend ReadOnly Property Coordinate As Double
    End Class

    ''' <summary>
    ''' Maps a view and a semantic axis to dimension direction: Front/X, Top/X and Left/Y are
    ''' horizontal; Front/Z, Top/Y and Left/Z are vertical. Any other pair returns False and leaves
    ''' horizontal as the caller passed it.
    ''' </summary>
    Private Shared Function TryGetDimensionOrientation(view As DalvaTec.DrawingCore.ProjectionKind,
                                                       axis As DalvaTec.DrawingCore.SemanticAxis,
                                                       ByRef horizontal As Boolean) As Boolean
        If (view = DalvaTec.DrawingCore.ProjectionKind.Front AndAlso
            axis = DalvaTec.DrawingCore.SemanticAxis.X) OrElse
           (view = DalvaTec.DrawingCore.ProjectionKind.Top AndAlso
            axis = DalvaTec.DrawingCore.SemanticAxis.X) OrElse
           (view = DalvaTec.DrawingCore.ProjectionKind.Left AndAlso
            axis = DalvaTec.DrawingCore.SemanticAxis.Y) Then
            horizontal = True
            Return True
        End If

        If (view = DalvaTec.DrawingCore.ProjectionKind.Front AndAlso
            axis = DalvaTec.DrawingCore.SemanticAxis.Z) OrElse
           (view = DalvaTec.DrawingCore.ProjectionKind.Top AndAlso
            axis = DalvaTec.DrawingCore.SemanticAxis.Y) OrElse
           (view = DalvaTec.DrawingCore.ProjectionKind.Left AndAlso
            axis = DalvaTec.DrawingCore.SemanticAxis.Z) Then
            horizontal = False
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Finds the baseline of a user dimension from its sheet lines. For a horizontal dimension,
    ''' only segments that are horizontal within 1e-6 count. Their mid Y values must agree within
    ''' 1e-6, and their X extents are merged. On False, baseline is not assigned.
    ''' </summary>
    Private Shared Function TryGetDimensionBaseline(document As DalvaTec.DrawingCore.SheetDocument,
                                                    annotationId As String,
                                                    horizontal As Boolean,
                                                    ByRef baseline As DimensionBaseline) As Boolean
        If document Is Nothing OrElse String.IsNullOrEmpty(annotationId) Then
            Return False
        End If

        ' Sheet lines of user annotations carry the dimension id with a "user:" prefix, so only
        ' lines of this annotation are gathered.
        Dim dimensionId = "user:" & annotationId
        Dim coordinates = New List(Of Double)()
        ' Start values chosen so the first accepted segment replaces them both.
        Dim minimumAlong = Double.MaxValue
        Dim maximumAlong = Double.MinValue
        For Each line In document.Lines
            If line Is Nothing OrElse line.A Is Nothing OrElse line.B Is Nothing OrElse
               Not String.Equals(line.DimensionId, dimensionId, StringComparison.Ordinal) Then
                Continue For
            End If

            ' Segments shorter than 1e-6 in both directions, and diagonal segments, fall through
            ' both branches and are ignored.
            Dim dx = Math.Abs(line.B.X - line.A.X)
            Dim dy = Math.Abs(line.B.Y - line.A.Y)
            If horizontal Then
                If dy <= 0.000001 AndAlso dx > 0.000001 Then
                    coordinates.Add((line.A.Y + line.B.Y) * 0.5)
                    minimumAlong = Math.Min(minimumAlong, Math.Min(line.A.X, line.B.X))
                    maximumAlong = Math.Max(maximumAlong, Math.Max(line.A.X, line.B.X))
                End If
            ElseIf dx <= 0.000001 AndAlso dy > 0.000001 Then
                coordinates.Add((line.A.X + line.B.X) * 0.5)
                minimumAlong = Math.Min(minimumAlong, Math.Min(line.A.Y, line.B.Y))
                maximumAlong = Math.Max(maximumAlong, Math.Max(line.A.Y, line.B.Y))
            End If
        Next

        ' Example: horizontal segments at y=10 over x 0..5 and at y=10 over x 3..12 give the
        ' baseline 10 with range 0..12. A third segment at y=10.5 spreads the values by 0.5, so
        ' the result is False.
        If coordinates.Count = 0 OrElse
           coordinates.Max() - coordinates.Min() > 0.000001 Then
            Return False
        End If
        baseline = New DimensionBaseline(coordinates.Average(), minimumAlong, maximumAlong)
        Return True
    End Function

    ''' <summary>
    ''' Returns a binding id for the reference and may add a new binding to the list. The preferred
    ''' id wins only if that binding refers to an equal reference. Otherwise the ordinally smallest
    ''' id among equal references is reused, so repeated calls stay deterministic.
    ''' </summary>
    Private Shared Function InternReference(reference As DalvaTec.DrawingCore.SourceElementReference,
                                            preferredBindingId As String,
                                            bindings As IList(Of DalvaTec.DrawingCore.SourceElementBinding)) As String
        If reference Is Nothing Then
            Throw New ArgumentNullException(NameOf(reference))
        End If

        ' A preferred id that exists but points at a different reference is ignored, not
        ' overwritten.
        If Not String.IsNullOrEmpty(preferredBindingId) Then
            Dim existing = bindings.FirstOrDefault(
                    Function(candidate) String.Equals(candidate.BindingId,
                                                      preferredBindingId,
                                                      StringComparison.Ordinal))
            If existing IsNot Nothing AndAlso
               ProjectionAnnotationEditing.ReferencesEqual(existing.Reference, reference) Then
                Return existing.BindingId
            End If
        End If

        Dim match = bindings.
            Where(Function(candidate) ProjectionAnnotationEditing.ReferencesEqual(
                candidate.Reference,
                reference)).
            OrderBy(Function(candidate) candidate.BindingId, StringComparer.Ordinal).
            FirstOrDefault()
        If match IsNot Nothing Then
            Return match.BindingId
        End If

        ' Format "N" gives 32 hex digits without hyphens. The new binding is appended, so the
        ' caller's list changes.
        Dim bindingId = Guid.NewGuid().ToString("N")
        bindings.Add(New DalvaTec.DrawingCore.SourceElementBinding(bindingId, reference))
        Return bindingId
    End Function

    ''' <summary>
    ''' Keeps only bindings referenced by the given intents: both features of each dimension, the
    ''' anchor of each leader and the binding of each level mark. The order of the input bindings is
    ''' kept. Free texts take no part.
    ''' </summary>
    Private Shared Function CollectUsedBindings(
        bindings As IEnumerable(Of DalvaTec.DrawingCore.SourceElementBinding),
        dimensions As IEnumerable(Of DalvaTec.DrawingCore.ProjectionLinearDimensionIntent),
        leaders As IEnumerable(Of DalvaTec.DrawingCore.ProjectionLeaderIntent),
        levels As IEnumerable(Of DalvaTec.DrawingCore.ProjectionLevelMarkIntent)) _
        As IEnumerable(Of DalvaTec.DrawingCore.SourceElementBinding)

        ' The ordinal set matches the ordinal id comparisons used in InternReference; duplicate
        ' ids are added only once.
        Dim used = New HashSet(Of String)(StringComparer.Ordinal)
        For Each item In dimensions
            used.Add(item.FirstFeature.BindingId)
            used.Add(item.SecondFeature.BindingId)
        Next

        For Each leader In leaders
            used.Add(leader.AnchorFeature.BindingId)
        Next

        For Each level In levels
            used.Add(level.BindingId)
        Next

        ' ToArray evaluates the filter once, so later changes to the inputs do not alter the
        ' returned sequence.
        Return bindings.Where(Function(binding) used.Contains(binding.BindingId)).ToArray()
    End Function

    ''' <summary>
    ''' Limits views by drawing kind: a bridge plan allows only Top, and an element orthographic
    ''' drawing allows Front, Top and Left. Other drawing kinds are not restricted here.
    ''' </summary>
    Private Sub ValidateView(view As DalvaTec.DrawingCore.ProjectionKind)
        Dim kind = Basis.Settings.Kind
        If kind = DalvaTec.DrawingCore.ProjectionDrawingKind.BridgePlan AndAlso
           view <> DalvaTec.DrawingCore.ProjectionKind.Top Then
            Throw New ArgumentException(
                "Для плана доступен только вид сверху.",
                NameOf(view))
        End If

        If kind = DalvaTec.DrawingCore.ProjectionDrawingKind.ElementOrthographic AndAlso
           view <> DalvaTec.DrawingCore.ProjectionKind.Front AndAlso
           view <> DalvaTec.DrawingCore.ProjectionKind.Top AndAlso
           view <> DalvaTec.DrawingCore.ProjectionKind.Left Then
            Throw New ArgumentException(
                "Для детали доступны виды спереди, сверху и слева.",
                NameOf(view))
        End If
    End Sub

    ''' <summary>
    ''' Maps the three orthographic views to fixed lowercase ids; any other view gives Nothing.
    ''' </summary>
    Private Shared Function LegacyCanonicalViewId(
        view As DalvaTec.DrawingCore.ProjectionKind) As String
        Select Case view
            Case DalvaTec.DrawingCore.ProjectionKind.Front
                Return "front"
            Case DalvaTec.DrawingCore.ProjectionKind.Top
                Return "top"
            Case DalvaTec.DrawingCore.ProjectionKind.Left
                Return "left"
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' The drawing-kind check runs first. After it, the configured orientation of the view id must
    ''' equal the stated view, so a mismatched pair such as a "top" id with Front fails.
    ''' </summary>
    Private Sub ValidateViewById(viewId As String,
                                 view As DalvaTec.DrawingCore.ProjectionKind)
        ValidateView(view)
        If Basis.Settings.ViewSettings(viewId).View <> view Then
            Throw New ArgumentException(
                "Идентификатор вида не соответствует его ориентации.",
                NameOf(viewId))
        End If
    End Sub

    Private Sub EnsureViewEnabled(viewId As String)
        If Not Basis.Settings.ViewSettings(viewId).Enabled Then
            Throw New InvalidOperationException("Выбранный вид отключён.")
        End If
    End Sub

    ''' <summary>
    ''' Switching to a different id cancels any active pick, because its state belongs to the
    ''' previous annotation. Setting the same id, by ordinal comparison, keeps the pick.
    ''' StateChanged is not raised.
    ''' </summary>
    Friend Sub SetCurrentAnnotationIdWithoutNotification(value As String)
        ThrowIfUnavailable()
        If Not String.Equals(currentAnnotationIdValue, value, StringComparison.Ordinal) Then
            CancelProjectionPick()
        End If
        currentAnnotationIdValue = value
    End Sub

    ''' <summary>
    ''' Clears the field before disposing, as ClearDimensionPlacementCandidate does.
    ''' </summary>
    Private Sub ClearPreviewCandidate()
        Dim candidate = previewCandidateValue
        previewCandidateValue = Nothing
        If candidate IsNot Nothing Then
            candidate.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Accepts a basis only if Settings, Annotations and Choices are present and no Choices entry
    ''' is Nothing; the same object is returned for inline use.
    ''' </summary>
    Private Shared Function RequiredBasis(value As IProjectionAnnotationWorkspaceBasis) As IProjectionAnnotationWorkspaceBasis
        If value Is Nothing Then
            Throw New InvalidOperationException("Источник не вернул состояние редактора аннотаций.")
        End If

        If value.Settings Is Nothing OrElse
           value.Annotations Is Nothing OrElse
           value.Choices Is Nothing OrElse
           value.Choices.Any(Function(item) item Is Nothing) Then
            Throw New InvalidOperationException("Источник вернул недопустимое состояние редактора аннотаций.")
        End If
        Return value
    End Function

    ''' <summary>
    ''' Ownership passes to this method: a rejected candidate that is not Nothing is disposed before
    ''' the throw, so callers do not need to clean it up.
    ''' </summary>
    Private Shared Function RequiredCandidate(value As IProjectionAnnotationWorkspaceCandidate) _
        As IProjectionAnnotationWorkspaceCandidate

        If value Is Nothing OrElse value.Result Is Nothing OrElse value.IsDisposed Then
            If value IsNot Nothing Then
                value.Dispose()
            End If
            Throw New InvalidOperationException("Источник не вернул предварительный просмотр аннотаций.")
        End If
        Return value
    End Function

    ''' <summary>
    ''' Lets listeners refresh after a failure, then rethrows the original exception with its stack
    ''' trace kept by ExceptionDispatchInfo.
    ''' </summary>
    Private Sub NotifyFailureAndRethrow(failure As Exception)
        ' Any exception from a StateChanged handler is swallowed, so the original failure is the
        ' one that propagates.
        Try
            RaiseEvent StateChanged(Me, EventArgs.Empty)
        Catch
        End Try
        ExceptionDispatchInfo.Capture(failure).Throw()
        ' Capture(...).Throw always throws, so this line is never reached; it only ends the method
        ' with a throw.
        Throw New InvalidOperationException("Недостижимый код.")
    End Sub

    ''' <summary>
    ''' Disposal is checked before completion, so a disposed workspace reports
    ''' ObjectDisposedException even after its changes were applied.
    ''' </summary>
    Private Sub ThrowIfUnavailable()
        If disposedValue Then
            Throw New ObjectDisposedException(NameOf(ProjectionAnnotationWorkspace))
        End If
        If completedValue Then
            Throw New InvalidOperationException("Изменения аннотаций уже применены.")
        End If
    End Sub

    ''' <summary>
    ''' Repeated calls do nothing. The flag is set first, so ThrowIfUnavailable rejects calls during
    ''' cleanup. The pick is cleared, disposing its placement candidate, before the preview
    ''' candidate is disposed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If disposedValue Then
            Return
        End If
        disposedValue = True
        ClearProjectionPick()
        ClearPreviewCandidate()
    End Sub
End Class
