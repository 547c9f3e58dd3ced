' Plans where a dragged annotation or dimension should land, snapping its baseline to the nearest
' compatible dimension within a tolerance and returning an alignment guide, and picks a free lane
' offset for new dimensions. It also manages the draft: adopting, undo and redo, preview
' rebuilding, applying, basis refresh, cancellation, and starting pick modes. Draft, Basis,
' previewCandidateValue and the undo and redo stacks are shared by all of these. Snapping reads
' the preview only when its annotations semantically equal Draft. Each method that replaces the
' preview stores the new candidate first and only then disposes the old one.
Option Strict On
Imports DalvaTec.DrawingCore

Partial Friend NotInheritable Class ProjectionAnnotationWorkspace
    Implements IDisposable

    ''' <summary> Планирует сдвиг аннотации на холсте. Для размера с группой
    ''' выравнивания план строится по каталогу размеров; иначе по готовому
    ''' предварительному документу базовая линия притягивается к ближайшему
    ''' размеру того же вида и ориентации в пределах допуска. При
    ''' <paramref name="bypass" /> возвращается сырая дельта. Бросает
    ''' <see cref="ArgumentNullException" />, если <paramref name="rawDelta" /> —
    ''' <c>Nothing</c>, либо <see cref="ArgumentOutOfRangeException" />, если
    ''' <paramref name="tolerancePaperMm" /> отрицательный, NaN или
    ''' бесконечный.</summary>
    Friend Function PlanCanvasOffset(
        annotationId As String,
        rawDelta As PaperPoint2,
        tolerancePaperMm As Double,
        bypass As Boolean) As ProjectionAnnotationCanvasOffsetPlan
        ' Availability is checked before the arguments, so its exception takes precedence over the
        ' argument exceptions below.
        Me.ThrowIfUnavailable()

        If rawDelta Is Nothing Then
            Throw New ArgumentNullException(NameOf(rawDelta))
        End If

        ' The explicit NaN test is needed because NaN < 0.0 is False, so a NaN tolerance would
        ' otherwise pass the range check.
        If Double.IsNaN(tolerancePaperMm) OrElse
           Double.IsInfinity(tolerancePaperMm) OrElse
           tolerancePaperMm < 0.0 Then
            Throw New ArgumentOutOfRangeException(NameOf(tolerancePaperMm))
        End If

        ' Runs before any planning; if the basis fails validation the exception propagates and no
        ' plan is returned.
        Me.host.ValidateBasis(Me.Basis)

        ' The raw delta with no guide; every exit that cannot snap returns this.
        Dim unaligned = New ProjectionAnnotationCanvasOffsetPlan(rawDelta, Nothing)

        ' Ordinal match on AnnotationId; Nothing when the id does not name a dimension in the
        ' draft.
        Dim dimension As ProjectionLinearDimensionIntent =
            Me.Draft.Dimensions.FirstOrDefault(Function(intent) _
                                                   String.Equals(
                                                       intent.AnnotationId, annotationId,
                                                       StringComparison.Ordinal))

        ' A grouped user dimension is planned through the dimension catalog under the key "user:"
        ' plus its id. This branch comes before the bypass test, so the core method applies bypass
        ' itself, and only after confirming the source is available.
        If dimension IsNot Nothing AndAlso
           Me.GroupForDimensionKey("user:" & annotationId) IsNot Nothing Then
            Return Me.PlanDimensionOffsetCore(
                "user:" & annotationId, rawDelta, tolerancePaperMm, bypass)
        End If

        ' Bypass is honoured here only for dimensions that are not in an alignment group.
        If bypass Then
            Return unaligned
        End If

        If dimension Is Nothing Then
            Return unaligned
        End If

        Dim isVertical As Boolean
        ' An orientation that cannot be resolved leaves nothing to compare baselines against, so
        ' no snap is attempted.
        If Not Me.TryGetDimensionOrientation(
                dimension.View, dimension.FirstFeature.Axis, isVertical) Then
            Return unaligned
        End If

        ' Baselines are measured on the built preview document, so a missing or disposed preview
        ' means no snap.
        Dim candidate As IProjectionAnnotationWorkspaceCandidate = Me.PreviewCandidate
        If candidate Is Nothing OrElse candidate.IsDisposed Then
            Return unaligned
        End If

        Dim result As ProjectionSheetBuildResult = candidate.Result
        ' A result built from annotations that differ semantically from Draft would give stale
        ' baselines, so it is ignored.
        If result Is Nothing OrElse result.IsDisposed OrElse
           result.Document Is Nothing OrElse result.Annotations Is Nothing OrElse
           Not result.Annotations.SemanticallyEquals(Me.Draft) Then
            Return unaligned
        End If

        Dim sheet As SheetDocument = result.Document

        ' Базовая линия сдвигаемого размера в готовом предварительном документе.
        Dim source As DimensionBaseline = Nothing
        If Not Me.TryGetDimensionBaseline(
                sheet, annotationId, isVertical, source) Then
            Return unaligned
        End If

        ' Where the baseline would sit after the raw move. Vertical: coordinate minus Y;
        ' horizontal: coordinate plus X. Example: vertical, coordinate 40, rawDelta.Y 3, so
        ' overshoot is 37.
        Dim overshoot As Double =
            If(isVertical, source.Coordinate - rawDelta.Y, source.Coordinate + rawDelta.X)

        ' Ближайший размер того же вида и ориентации в пределах допуска;
        ' при равном расстоянии выбирается меньший Id (порядковое сравнение).
        Dim pull As ProjectionLinearDimensionIntent = Nothing
        Dim pullBaseline As DimensionBaseline = Nothing
        Dim pullSpan As Double = Double.MaxValue
        ' Candidates must share the view id and view kind. The dragged dimension itself is
        ' excluded so it cannot snap to its own baseline.
        For Each other In Me.Draft.Dimensions
            If String.Equals(other.AnnotationId, annotationId, StringComparison.Ordinal) OrElse
               Not String.Equals(other.ViewId, dimension.ViewId, StringComparison.Ordinal) OrElse
               other.View <> dimension.View Then
                Continue For
            End If

            Dim otherIsVertical As Boolean
            ' Dimensions whose orientation is unresolved or differs from the source are skipped.
            If Not Me.TryGetDimensionOrientation(
                    other.View, other.FirstFeature.Axis, otherIsVertical) OrElse
               otherIsVertical <> isVertical Then
                Continue For
            End If

            Dim otherBaseline As DimensionBaseline = Nothing
            ' A dimension with no baseline in the preview document is skipped rather than failing
            ' the plan.
            If Not Me.TryGetDimensionBaseline(
                    sheet, other.AnnotationId, isVertical, otherBaseline) Then
                Continue For
            End If

            ' Tolerance is inclusive: a span equal to the tolerance is accepted, and a tolerance
            ' of 0 snaps only on an exact match.
            Dim span As Double = Math.Abs(overshoot - otherBaseline.Coordinate)
            If span > tolerancePaperMm Then
                Continue For
            End If

            ' Accepted when it is the first candidate, strictly nearer, or equally near with an
            ' ordinally smaller id. Example: "B" at 1.5 then "A" at 1.5 means "A" replaces "B";
            ' "C" at 1.2 would then replace "A".
            If pull Is Nothing OrElse
               (Not span > pullSpan AndAlso
                (span <> pullSpan OrElse
                 String.CompareOrdinal(other.AnnotationId, pull.AnnotationId) < 0)) Then
                pull = other
                pullBaseline = otherBaseline
                pullSpan = span
            End If
        Next

        ' With a target, the delta below makes overshoot equal the target coordinate. Example:
        ' vertical, source 40, target 37.2, raw Y 3: overshoot 37, span 0.2 ≤ tolerance, snapped Y
        ' = 40 − 37.2 = 2.8, and X is kept as given.
        If pull Is Nothing Then
            Return unaligned
        End If

        ' Дельта совмещает базовую линию с целью; поперечная составляющая
        ' сырой дельты сохраняется.
        Dim delta As PaperPoint2 =
            If(isVertical,
               New PaperPoint2(rawDelta.X, source.Coordinate - pullBaseline.Coordinate),
               New PaperPoint2(pullBaseline.Coordinate - source.Coordinate, rawDelta.Y))

        ' The along-range spans both baselines. Example: source 10..30 and target 20..50 give a
        ' guide from 10 to 50.
        Dim spanStart As Double =
            Math.Min(source.MinimumAlong, pullBaseline.MinimumAlong)
        Dim spanEnd As Double =
            Math.Max(source.MaximumAlong, pullBaseline.MaximumAlong)

        ' Направляющая идёт по базовой линии цели через общий охват обоих размеров.
        Dim sourceStart As PaperPoint2 =
            If(isVertical,
               New PaperPoint2(spanStart, pullBaseline.Coordinate),
               New PaperPoint2(pullBaseline.Coordinate, spanStart))

        ' Vertical baselines put the along value in X and the baseline in Y; horizontal ones swap
        ' them.
        Dim sourceEnd As PaperPoint2 =
            If(isVertical,
               New PaperPoint2(spanEnd, pullBaseline.Coordinate),
               New PaperPoint2(pullBaseline.Coordinate, spanEnd))

        ' The guide names the dimension snapped to, not the one being moved.
        Return New ProjectionAnnotationCanvasOffsetPlan(
            delta,
            New ProjectionAnnotationAlignmentGuide(
                pull.AnnotationId, sourceStart, sourceEnd))
    End Function

    ''' <summary> Планирует сдвиг размера по ключу <paramref name="dimensionKey" />
    ''' по каталогу размеров листа. Бросает
    ''' <see cref="ArgumentNullException" />, если <paramref name="rawDelta" /> —
    ''' <c>Nothing</c>, либо <see cref="ArgumentOutOfRangeException" />,
    ''' если <paramref name="tolerancePaperMm" /> отрицательный, NaN или
    ''' бесконечный.</summary>
    Friend Function PlanDimensionOffset(
        dimensionKey As String,
        rawDelta As PaperPoint2,
        tolerancePaperMm As Double,
        bypass As Boolean) As ProjectionAnnotationCanvasOffsetPlan
        ' Both checks come before the rawDelta and tolerance checks, so an unavailable workspace
        ' or bad key is reported first.
        Me.ThrowIfUnavailable()
        ProjectionAnnotationValidation.DimensionKey(dimensionKey, NameOf(dimensionKey))

        If rawDelta Is Nothing Then
            Throw New ArgumentNullException(NameOf(rawDelta))
        End If

        If Double.IsNaN(tolerancePaperMm) OrElse
           Double.IsInfinity(tolerancePaperMm) OrElse
           tolerancePaperMm < 0.0 Then
            Throw New ArgumentOutOfRangeException(NameOf(tolerancePaperMm))
        End If

        ' The basis is validated once here; the core method does not repeat it, and
        ' PlanCanvasOffset validates before reaching the core.
        Me.host.ValidateBasis(Me.Basis)
        Return Me.PlanDimensionOffsetCore(dimensionKey, rawDelta, tolerancePaperMm, bypass)
    End Function

    Private Function PlanDimensionOffsetCore(
        dimensionKey As String,
        rawDelta As PaperPoint2,
        tolerancePaperMm As Double,
        bypass As Boolean) As ProjectionAnnotationCanvasOffsetPlan
        ' The raw delta with no guide, returned whenever no snap can be made.
        Dim unaligned = New ProjectionAnnotationCanvasOffsetPlan(rawDelta, Nothing)
        Dim alignmentGroup As ProjectionDimensionAlignmentGroup =
            Me.GroupForDimensionKey(dimensionKey)
        ' When the key yields no manual id, or the dimension is grouped, the source must be
        ' present on the current sheet. In those cases a missing source throws instead of falling
        ' back to the raw delta.
        Dim manualDimensionId As String =
            ProjectionAnnotationValidation.ManualDimensionId(dimensionKey, NameOf(dimensionKey))
        Dim requireExplicitSource As Boolean =
            alignmentGroup IsNot Nothing OrElse manualDimensionId Is Nothing
        ' A manual id that is absent from the draft gives the raw delta before any catalog is read
        ' or built.
        If manualDimensionId IsNot Nothing AndAlso
           Not Me.Draft.Dimensions.Any(Function(intent) _
                                           String.Equals(
                                               intent.AnnotationId, manualDimensionId,
                                               StringComparison.Ordinal)) Then
            Return unaligned
        End If

        ' Starts as Nothing. Whatever candidate it holds when the Try exits is disposed in the
        ' Finally block, on every path including early returns and exceptions.
        Dim candidate As IProjectionAnnotationWorkspaceCandidate = Nothing
        Try
            Dim catalog As ProjectionDimensionDescriptorCatalog = Nothing
            If requireExplicitSource Then
                catalog = Me.CurrentDimensionCatalog(candidate)
            ElseIf Not Me.TryGetLiveDimensionCatalog(catalog) Then
                Return unaligned
            End If

            ' Grouped dimensions snap by the group's anchor, so the whole group moves relative to
            ' the anchor's baseline.
            Dim anchorDimensionKey As String =
                If(alignmentGroup Is Nothing, dimensionKey, alignmentGroup.AnchorDimensionKey)
            Dim source As ProjectionDimensionCatalogEntry = Nothing
            ' The availability test runs before the bypass test, so bypass does not suppress the
            ' exception for a required source.
            If Not catalog.TryGet(anchorDimensionKey, source) OrElse
               Not source.IsAvailable Then
                If requireExplicitSource Then
                    Throw New InvalidOperationException("Размер недоступен на текущем листе.")
                End If
                Return unaligned
            End If
            ' Bypass returns the raw delta only after the source was found and available.
            If bypass Then
                Return unaligned
            End If

            ' The source baseline after the raw move, with the same sign rule as PlanCanvasOffset:
            ' vertical subtracts Y, horizontal adds X.
            Dim sourceBaseline As Double =
                If(source.Orientation = ProjectionDimensionOrientation.Vertical,
                   source.Placement.ResolvedBaseline - rawDelta.Y,
                   source.Placement.ResolvedBaseline + rawDelta.X)
            ' For a group, every member is excluded from the targets so the group cannot snap to
            ' itself. Without a group, only the anchor key is excluded, which then equals
            ' dimensionKey.
            Dim targetKeys As HashSet(Of String) = Nothing
            If alignmentGroup IsNot Nothing Then
                targetKeys =
                    New HashSet(Of String)(
                        alignmentGroup.MemberDimensionKeys,
                        StringComparer.Ordinal)
            End If
            Dim target As ProjectionDimensionCatalogEntry = Nothing
            Dim span As Double = Double.MaxValue
            ' Targets must be available and share the view id, view kind and orientation with the
            ' source.
            For Each other In catalog.Entries
                If Not other.IsAvailable OrElse
                   Not String.Equals(other.ViewId, source.ViewId,
                                     StringComparison.Ordinal) OrElse
                   other.View <> source.View OrElse
                   other.Orientation <> source.Orientation Then
                    Continue For
                End If
                If targetKeys IsNot Nothing Then
                    If targetKeys.Contains(other.DimensionKey) Then
                        Continue For
                    End If
                ElseIf String.Equals(
                        other.DimensionKey, anchorDimensionKey, StringComparison.Ordinal) Then
                    Continue For
                End If
                ' Tolerance is inclusive, as in PlanCanvasOffset.
                Dim otherSpan As Double = Math.Abs(sourceBaseline - other.Placement.ResolvedBaseline)
                If otherSpan > tolerancePaperMm Then
                    Continue For
                End If
                ' Same rule: nearest wins, and ties go to the ordinally smaller DimensionKey.
                If target Is Nothing OrElse
                   (Not otherSpan > span AndAlso
                    (otherSpan <> span OrElse
                     String.CompareOrdinal(other.DimensionKey, target.DimensionKey) < 0)) Then
                    target = other
                    span = otherSpan
                End If
            Next

            If target Is Nothing Then
                Return unaligned
            End If

            ' Example: vertical, source baseline 40, target 38.5, so Y = 1.5 and X stays raw.
            ' Horizontal uses target minus source in X, matching the plus-X sign used for
            ' sourceBaseline.
            Dim delta As PaperPoint2 =
                If(source.Orientation = ProjectionDimensionOrientation.Vertical,
                   New PaperPoint2(rawDelta.X,
                                   source.Placement.ResolvedBaseline -
                                   target.Placement.ResolvedBaseline),
                   New PaperPoint2(target.Placement.ResolvedBaseline -
                                   source.Placement.ResolvedBaseline,
                                   rawDelta.Y))
            ' The guide spans the witness points of both the source and
            ' the target dimension along the target baseline.
            Dim sourceStart As Double =
                If(source.Orientation = ProjectionDimensionOrientation.Vertical,
                   source.Placement.FirstWitness.X,
                   source.Placement.FirstWitness.Y)
            Dim sourceEnd As Double =
                If(source.Orientation = ProjectionDimensionOrientation.Vertical,
                   source.Placement.SecondWitness.X, source.Placement.SecondWitness.Y)
            Dim targetStart As Double =
                If(source.Orientation = ProjectionDimensionOrientation.Vertical,
                   target.Placement.FirstWitness.X,
                   target.Placement.FirstWitness.Y)
            Dim targetEnd As Double =
                If(source.Orientation = ProjectionDimensionOrientation.Vertical,
                   target.Placement.SecondWitness.X, target.Placement.SecondWitness.Y)
            ' Uses all four witness coordinates regardless of their order. Example: source
            ' witnesses 30 and 10, target 25 and 45, give minSpan 10 and maxSpan 45.
            Dim minSpan As Double =
                Math.Min(Math.Min(sourceStart, sourceEnd), Math.Min(targetStart, targetEnd))
            Dim maxSpan As Double =
                Math.Max(Math.Max(sourceStart, sourceEnd), Math.Max(targetStart, targetEnd))
            ' The guide endpoints lie on the target baseline; vertical puts the along value in X,
            ' horizontal puts it in Y.
            Dim sourceStartPoint As PaperPoint2 =
                If(source.Orientation = ProjectionDimensionOrientation.Vertical,
                   New PaperPoint2(minSpan, target.Placement.ResolvedBaseline),
                   New PaperPoint2(target.Placement.ResolvedBaseline, minSpan))
            Dim sourceEndPoint As PaperPoint2 =
                If(source.Orientation = ProjectionDimensionOrientation.Vertical,
                   New PaperPoint2(maxSpan, target.Placement.ResolvedBaseline),
                   New PaperPoint2(target.Placement.ResolvedBaseline, maxSpan))

            ' The guide is created from the target's catalog key, not from an annotation id.
            Return New ProjectionAnnotationCanvasOffsetPlan(
                delta,
                ProjectionAnnotationAlignmentGuide.FromDimensionKey(
                    target.DimensionKey, sourceStartPoint, sourceEndPoint))
        Finally
            ' The preview held in previewCandidateValue is never assigned to this variable, so
            ' only a candidate obtained for the catalog is disposed here.
            If candidate IsNot Nothing Then
                candidate.Dispose()
            End If
        End Try
    End Function

    ''' <summary> Возвращает <c>True</c> и каталог размеров существующего
    ''' предварительного варианта, если он построен из текущего черновика;
    ''' иначе <c>False</c>, и <paramref name="catalog" /> становится
    ''' <c>Nothing</c>.</summary>
    Private Function TryGetLiveDimensionCatalog(
        ByRef catalog As ProjectionDimensionDescriptorCatalog) As Boolean
        catalog = Nothing
        Dim candidate As IProjectionAnnotationWorkspaceCandidate =
            Me.PreviewCandidate
        If candidate Is Nothing OrElse candidate.IsDisposed Then
            Return False
        End If
        Dim result As ProjectionSheetBuildResult = candidate.Result
        ' Unlike the check in PlanCanvasOffset, no document is required here; a DimensionCatalog
        ' is enough.
        If result Is Nothing OrElse result.IsDisposed OrElse
           result.Annotations Is Nothing OrElse
           Not result.Annotations.SemanticallyEquals(Me.Draft) OrElse
           result.DimensionCatalog Is Nothing Then
            Return False
        End If
        catalog = result.DimensionCatalog
        Return True
    End Function

    ''' <summary> Возвращает ссылку на исходный элемент привязки
    ''' с указанным Id.</summary>
    Friend Function BindingReference(
        bindingId As String) As SourceElementReference
        ' Enumerable.Single throws when no binding or more than one binding matches the id
        ' ordinally.
        Return Me.Draft.Bindings.Single(
            Function(candidate) String.Equals(
                candidate.BindingId, bindingId, StringComparison.Ordinal)).Reference
    End Function

    ''' <summary> Возвращает смещение нового размера для вида и оси: первую
    ''' свободную полосу с шагом не менее 7 мм либо смещение по числу уже
    ''' имеющихся размеров. Бросает <see cref="InvalidOperationException" />,
    ''' если свободная полоса не найдена.</summary>
    Friend Function DefaultDimensionOffset(
        view As ProjectionKind,
        axis As SemanticAxis) As PaperPoint2
        ' Lane pitch is at least 7 mm, otherwise text height plus two gaps. Example: 3.5 + 2 × 1.5
        ' = 6.5 gives 7; 5 + 2 × 1.5 gives 8.
        Dim laneStep As Double = Math.Max(7.0, Me.Basis.Settings.Style.DimensionTextHeightMm +
                                               Me.Basis.Settings.Style.TextGapMm * 2.0)
        ' Counts dimensions of this view kind and first-feature axis across all view ids.
        Dim occupiedDimensions As ProjectionLinearDimensionIntent() =
            Me.Draft.Dimensions _
                .Where(Function(candidate)
                           Return candidate.View = view AndAlso
                                  candidate.FirstFeature.Axis = axis
                       End Function) _
                .ToArray()
        ' plansCanvas cases keep lanes in negated Y. downward and upward cases keep lanes in X,
        ' with downward lanes going negative.
        Dim plansCanvas As Boolean =
            (view = ProjectionKind.Front AndAlso axis = SemanticAxis.X) OrElse
            (view = ProjectionKind.Top AndAlso axis = SemanticAxis.X) OrElse
            (view = ProjectionKind.Left AndAlso axis = SemanticAxis.Y)
        Dim downward As Boolean =
            view = ProjectionKind.Front AndAlso axis = SemanticAxis.Z
        Dim upward As Boolean =
            (view = ProjectionKind.Top AndAlso axis = SemanticAxis.Y) OrElse
            (view = ProjectionKind.Left AndAlso axis = SemanticAxis.Z)

        ' Any other view and axis pair skips the lane search and stacks by count. Example: 2
        ' existing dimensions at step 7 give (0, 14).
        If Not plansCanvas AndAlso Not downward AndAlso Not upward Then
            Return New PaperPoint2(0.0, occupiedDimensions.Length * laneStep)
        End If

        ' Sorted ascending because DimensionLaneIsOccupied uses a binary search. For plansCanvas,
        ' Y is negated so lanes count upward.
        Dim occupied As Double() =
            occupiedDimensions.Select(Function(candidate) If(plansCanvas, -candidate.PaperManualOffset.Y, candidate.PaperManualOffset.X)) _
                .OrderBy(Function(value) value).ToArray()

        Dim direction As Double = If(downward, -1.0, 1.0)
        ' Lanes are at least 7 mm apart and matching uses a 1e-6 window, so each occupied value
        ' blocks at most one lane. Of these n + 1 candidates, at least one is therefore free.
        For laneIndex As Integer = 0 To occupied.Length
            ' Example: occupied [0, 7], step 7, upward: lanes 0 and 7 are blocked, so lane 14
            ' returns (14, 0).
            Dim candidateOffset As Double = direction * laneIndex * laneStep
            If Not DimensionLaneIsOccupied(occupied, candidateOffset) Then
                ' Negated back, since occupied holds −Y for these cases; lane 14 becomes (0, −14).
                If plansCanvas Then
                    Return New PaperPoint2(0.0, -candidateOffset)
                End If
                Return New PaperPoint2(candidateOffset, 0.0)
            End If
        Next

        Throw New InvalidOperationException("Не удалось выбрать свободную полосу размера.")
    End Function

    ''' <summary> То же, что и <see cref="DefaultDimensionOffset" />, но
    ''' учитываются только размеры вида с указанным Id.</summary>
    Friend Function DefaultDimensionOffsetById(
        viewId As String,
        view As ProjectionKind,
        axis As SemanticAxis) As PaperPoint2
        ' The view id and kind are validated before any settings or dimensions are read.
        Me.ValidateViewById(viewId, view)
        Dim laneStep As Double = Math.Max(7.0, Me.Basis.Settings.Style.DimensionTextHeightMm +
                                               Me.Basis.Settings.Style.TextGapMm * 2.0)
        ' Unlike DefaultDimensionOffset, only dimensions with this exact view id (ordinal) occupy
        ' lanes.
        Dim occupiedDimensions As ProjectionLinearDimensionIntent() =
            Me.Draft.Dimensions _
                .Where(Function(candidate)
                           Return String.Equals(
                               candidate.ViewId, viewId, StringComparison.Ordinal) AndAlso
                                  candidate.View = view AndAlso
                                  candidate.FirstFeature.Axis = axis
                       End Function) _
                .ToArray()
        Dim plansCanvas As Boolean =
            (view = ProjectionKind.Front AndAlso axis = SemanticAxis.X) OrElse
            (view = ProjectionKind.Top AndAlso axis = SemanticAxis.X) OrElse
            (view = ProjectionKind.Left AndAlso axis = SemanticAxis.Y)
        Dim downward As Boolean =
            view = ProjectionKind.Front AndAlso axis = SemanticAxis.Z
        Dim upward As Boolean =
            (view = ProjectionKind.Top AndAlso axis = SemanticAxis.Y) OrElse
            (view = ProjectionKind.Left AndAlso axis = SemanticAxis.Z)

        ' From here the lane rules and worked examples are the same as in DefaultDimensionOffset.
        If Not plansCanvas AndAlso Not downward AndAlso Not upward Then
            Return New PaperPoint2(0.0, occupiedDimensions.Length * laneStep)
        End If

        Dim occupied As Double() =
            occupiedDimensions.Select(Function(candidate) If(plansCanvas, -candidate.PaperManualOffset.Y, candidate.PaperManualOffset.X)) _
                .OrderBy(Function(value) value).ToArray()
        Dim direction As Double = If(downward, -1.0, 1.0)
        For laneIndex As Integer = 0 To occupied.Length
            Dim candidateOffset As Double = direction * laneIndex * laneStep
            If Not DimensionLaneIsOccupied(occupied, candidateOffset) Then
                If plansCanvas Then
                    Return New PaperPoint2(0.0, -candidateOffset)
                End If
                Return New PaperPoint2(candidateOffset, 0.0)
            End If
        Next

        Throw New InvalidOperationException("Не удалось выбрать свободную полосу размера.")
    End Function

    ' Полоса занята, если в отсортированном массиве есть то же значение
    ' или соседнее значение в пределах 1e-6.
    Private Shared Function DimensionLaneIsOccupied(
        occupied As Double(),
        coordinate As Double) As Boolean
        Const Epsilon As Double = 0.000001
        ' Array.BinarySearch needs an ascending array; both callers sort before calling.
        Dim index As Integer = Array.BinarySearch(Of Double)(occupied, coordinate)
        If index >= 0 Then
            Return True
        End If
        ' The bitwise complement of a negative result is the insertion point, so index and index −
        ' 1 are the nearest values on either side.
        index = Not index
        If index < occupied.Length AndAlso
           Math.Abs(occupied(index) - coordinate) <= Epsilon Then
            Return True
        End If
        ' Example: occupied [0, 7], coordinate 7.0000005: insertion point 2 is past the end, and
        ' occupied(1) is 5e-7 away, so the lane is occupied.
        Return index > 0 AndAlso Math.Abs(occupied(index - 1) - coordinate) <= Epsilon
    End Function

    Friend Sub AdoptDraft(candidateDocument As ProjectionAnnotationDocument, selectedId As String)
        ' Unlike the other entry points, the null check runs before the availability check.
        If candidateDocument Is Nothing Then
            Throw New ArgumentNullException(NameOf(candidateDocument))
        End If

        Me.ThrowIfUnavailable()
        Me.CancelProjectionPick()

        ' A semantically equal document creates no undo entry and no rebuild. Draft keeps its
        ' current instance; only the selection changes, followed by a single StateChanged.
        If Me.Draft.SemanticallyEquals(candidateDocument) Then
            Me.SetCurrentAnnotationIdWithoutNotification(selectedId)
            RaiseEvent StateChanged(Me, EventArgs.Empty)
            Return
        End If

        ' The build runs before any field changes, so if it throws, the draft, stacks and preview
        ' stay as they were.
        Dim candidate As IProjectionAnnotationWorkspaceCandidate =
            Me.RequiredCandidate(Me.host.BuildCandidate(Me.Basis, candidateDocument))
        Dim oldCandidate As IProjectionAnnotationWorkspaceCandidate =
            Me.previewCandidateValue

        ' The old draft goes to undo; redo is cleared because a new edit branches from the
        ' history.
        Me.undoValueStack.Push(Me.Draft)
        Me.redoValueStack.Clear()
        Me.draftValue = candidateDocument
        Me.previewCandidateValue = candidate
        Me.currentAnnotationIdValue = selectedId
        ' The old preview is disposed only after the new one is stored, so previewCandidateValue
        ' never points at a disposed candidate.
        If oldCandidate IsNot Nothing Then
            oldCandidate.Dispose()
        End If
        RaiseEvent StateChanged(Me, EventArgs.Empty)
    End Sub

    Friend Function UndoDraft() As Boolean
        Me.ThrowIfUnavailable()
        Me.CancelProjectionPick()

        If Me.undoValueStack.Count = 0 Then
            Return False
        End If

        ' Peek rather than Pop, so a failed build leaves both stacks intact; the Pop happens only
        ' after the build succeeds.
        Dim previousDraft As ProjectionAnnotationDocument = Me.undoValueStack.Peek()
        Dim candidate As IProjectionAnnotationWorkspaceCandidate =
            Me.RequiredCandidate(Me.host.BuildCandidate(Me.Basis, previousDraft))
        Dim oldCandidate As IProjectionAnnotationWorkspaceCandidate =
            Me.previewCandidateValue

        ' The current draft moves to redo so RedoDraft can restore it.
        Me.redoValueStack.Push(Me.Draft)
        Me.undoValueStack.Pop()
        Me.draftValue = previousDraft
        Me.previewCandidateValue = candidate
        If oldCandidate IsNot Nothing Then
            oldCandidate.Dispose()
        End If
        ' The selection is reconciled after the draft swap and before listeners are notified.
        Me.EnsureCurrentSelection()
        RaiseEvent StateChanged(Me, EventArgs.Empty)
        Return True
    End Function

    Friend Function RedoDraft() As Boolean
        Me.ThrowIfUnavailable()
        Me.CancelProjectionPick()

        If Me.redoValueStack.Count = 0 Then
            Return False
        End If

        ' Mirrors UndoDraft: peek, build, then move the current draft onto the undo stack and pop
        ' redo.
        Dim nextDraft As ProjectionAnnotationDocument = Me.redoValueStack.Peek()
        Dim candidate As IProjectionAnnotationWorkspaceCandidate =
            Me.RequiredCandidate(Me.host.BuildCandidate(Me.Basis, nextDraft))
        Dim oldCandidate As IProjectionAnnotationWorkspaceCandidate =
            Me.previewCandidateValue

        Me.undoValueStack.Push(Me.Draft)
        Me.redoValueStack.Pop()
        Me.draftValue = nextDraft
        Me.previewCandidateValue = candidate
        If oldCandidate IsNot Nothing Then
            oldCandidate.Dispose()
        End If
        Me.EnsureCurrentSelection()
        RaiseEvent StateChanged(Me, EventArgs.Empty)
        Return True
    End Function

    ''' <summary> Перестраивает предварительный вариант текущего черновика,
    ''' освобождает прежний и возвращает новый.</summary>
    Friend Function BuildPreviewCandidate() As IProjectionAnnotationWorkspaceCandidate
        Me.ThrowIfUnavailable()
        Me.CancelProjectionPick()
        ' The returned candidate is also stored as the preview, so a later rebuild, adopt, undo or
        ' redo disposes it.
        Dim candidate As IProjectionAnnotationWorkspaceCandidate = Me.RequiredCandidate(Me.host.BuildCandidate(Me.Basis, Me.Draft))
        Dim oldCandidate As IProjectionAnnotationWorkspaceCandidate = Me.previewCandidateValue
        Me.previewCandidateValue = candidate
        If oldCandidate IsNot Nothing Then
            oldCandidate.Dispose()
        End If
        RaiseEvent StateChanged(Me, EventArgs.Empty)
        Return candidate
    End Function

    Friend Function ApplyDraft() As Boolean
        Me.ThrowIfUnavailable()

        ' When the draft matches the basis annotations there is nothing to commit; only the basis
        ' is validated.
        If Me.Draft.SemanticallyEquals(Me.Basis.Annotations) Then
            Try
                Me.host.ValidateBasis(Me.Basis)
            Catch ex As Exception
                Me.CancelProjectionPick()
                ' Errors from clearing the preview are swallowed so the original validation
                ' exception is the one rethrown.
                Try
                    Me.ClearPreviewCandidate()
                Catch
                End Try
                Me.NotifyFailureAndRethrow(ex)
            End Try

            ' Returns True without committing or changing completedValue.
            Return True
        End If

        ' An existing preview is committed as is; a new one is built from Draft only when none
        ' exists.
        Dim candidate As IProjectionAnnotationWorkspaceCandidate = Me.previewCandidateValue
        If candidate Is Nothing Then
            candidate = Me.RequiredCandidate(Me.host.BuildCandidate(Me.Basis, Me.Draft))
            Me.previewCandidateValue = candidate
        End If

        Try
            Me.host.CommitCandidate(candidate)
        Catch ex As Exception
            ' The field is cleared before disposing so the workspace keeps no disposed candidate.
            ' Dispose errors are swallowed so the commit exception is rethrown.
            Me.CancelProjectionPick()
            Me.previewCandidateValue = Nothing
            Try
                candidate.Dispose()
            Catch
            End Try
            Me.NotifyFailureAndRethrow(ex)
        End Try
        ' After a successful commit the reference is dropped without Dispose and the workspace is
        ' marked completed.
        Me.previewCandidateValue = Nothing
        Me.completedValue = True
        Return True
    End Function

    ''' <summary> Обновляет основу аннотаций и перестраивает предварительный
    ''' вариант черновика. Возвращает <c>False</c>, если определение уже
    ''' не актуально.</summary>
    Friend Function RefreshBasis() As Boolean
        Me.ThrowIfUnavailable()
        Me.CancelProjectionPick()
        ' A definition that is no longer current drops the preview, notifies, and reports False
        ' without refreshing.
        If Not Me.host.IsDefinitionCurrent(Me.Basis) Then
            Me.ClearPreviewCandidate()
            RaiseEvent StateChanged(Me, EventArgs.Empty)
            Return False
        End If

        ' The preview is dropped before the host refresh, so a failing refresh leaves no preview
        ' built from the old basis.
        Me.ClearPreviewCandidate()

        Try
            Me.host.Refresh()
        Catch ex As Exception
            Me.NotifyFailureAndRethrow(ex)
        End Try

        ' The refresh itself can make the definition stale, so it is checked again before the
        ' basis is captured.
        If Not Me.host.IsDefinitionCurrent(Me.Basis) Then
            RaiseEvent StateChanged(Me, EventArgs.Empty)
            Return False
        End If

        Dim capturedBasis As IProjectionAnnotationWorkspaceBasis = Nothing
        Try
            capturedBasis = Me.RequiredBasis(Me.host.CaptureBasis())
        Catch ex As Exception
            Me.NotifyFailureAndRethrow(ex)
        End Try

        ' The new basis is stored and BasisChanged raised before the preview is rebuilt. If that
        ' rebuild throws, the new basis stays and the preview remains Nothing.
        Me.basisValue = capturedBasis
        RaiseEvent BasisChanged(Me, EventArgs.Empty)

        Try
            Me.previewCandidateValue = Me.RequiredCandidate(Me.host.BuildCandidate(Me.Basis, Me.Draft))
        Catch ex As Exception
            Me.NotifyFailureAndRethrow(ex)
        End Try
        RaiseEvent StateChanged(Me, EventArgs.Empty)
        Return True
    End Function

    Friend Sub CancelDraft()
        ' Silently does nothing after disposal instead of throwing; the draft and both stacks are
        ' left unchanged.
        If Me.disposedValue Then
            Return
        End If
        Me.CancelProjectionPick()
        Me.ClearPreviewCandidate()
    End Sub

    ''' <summary> Начинает выбор семантического размера на виде.</summary>
    Friend Sub BeginProjectionPick(view As ProjectionKind, axis As SemanticAxis)
        ' The path without a view id delegates to BeginDimensionPickLegacy; only the operation
        ' kind differs from BeginExactDimensionPick.
        Me.BeginDimensionPickLegacy(
            view, axis, ProjectionAnnotationPickOperation.SemanticDimensionCreate)
    End Sub

    ''' <summary> Начинает выбор семантического размера на виде с указанным
    ''' Id; секционный вид не допускается.</summary>
    Friend Sub BeginProjectionPickById(
        viewId As String,
        view As ProjectionKind,
        axis As SemanticAxis)
        Me.ValidateViewById(viewId, view)
        Me.EnsureViewEnabled(viewId)
        ' Semantic picks require SectionMode None; any section mode is rejected after the id and
        ' enabled checks pass.
        If Me.Basis.Settings.ViewSettings(viewId).SectionMode <>
           ProjectionSectionMode.None Then
            Throw New InvalidOperationException(
                "Секционный вид требует точный якорь контура сечения.")
        End If
        Me.BeginDimensionPickCore(
            viewId, view, axis, ProjectionAnnotationPickOperation.SemanticDimensionCreate)
    End Sub

    ''' <summary> Начинает выбор точного размера на виде.</summary>
    Friend Sub BeginExactDimensionPick(view As ProjectionKind, axis As SemanticAxis)
        Me.BeginDimensionPickLegacy(
            view, axis, ProjectionAnnotationPickOperation.ExactDimensionCreate)
    End Sub

    ''' <summary> Начинает выбор точного размера на виде с указанным Id;
    ''' балочное сечение не допускается.</summary>
    Friend Sub BeginExactDimensionPickById(
        viewId As String,
        view As ProjectionKind,
        axis As SemanticAxis)
        Me.ValidateViewById(viewId, view)
        Me.EnsureViewEnabled(viewId)
        ' Only BeamRowSectionOnly is rejected, so exact picks are allowed on other section modes,
        ' unlike semantic picks.
        If Me.Basis.Settings.ViewSettings(viewId).SectionMode =
           ProjectionSectionMode.BeamRowSectionOnly Then
            Throw New InvalidOperationException(
                "Балочное сечение не поддерживает ручные аннотации.")
        End If
        Me.BeginDimensionPickCore(
            viewId, view, axis, ProjectionAnnotationPickOperation.ExactDimensionCreate)
    End Sub

End Class
