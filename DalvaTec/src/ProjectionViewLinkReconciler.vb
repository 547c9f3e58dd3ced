' Keeps the front, top and left projection views of a drawing consistent when their link to the
' front view changes, and returns new settings arrays rather than editing the inputs. There are
' two families of entry points. The kind-based ones accept exactly the three canonical views and
' order them by ViewOrder. The ById ones order views by ViewId and place any extra views after the
' canonical three. WithCompatibleLinks and WithCompatibleLinksById drop the link of any view whose
' effective scale differs from the front view's. Reconcile and ReconcileById compare current and
' candidate settings, get sheet origins for both layouts from caller-supplied resolvers, and then
' shift the paper offset of each view whose link flag flipped, rebuilding it through CopyView.
Imports System.Collections.ObjectModel

''' <summary>
''' Приводит связи главного, верхнего и левого видов в состав документа
''' без изменения их содержимого.
''' </summary>
Friend NotInheritable Class ProjectionViewLinkReconciler
    ''' <summary>
    ''' Canonical order for every kind-based result: index 0 is Front, 1 is Top and 2 is Left.
    ''' OrderedViews builds its arrays in this order, and RequireCanonicalViews compares item counts
    ''' against its length of three.
    ''' </summary>
    Private Shared ReadOnly ViewOrder() As DrawingCore.ProjectionKind = {
        DrawingCore.ProjectionKind.Front,
        DrawingCore.ProjectionKind.Top,
        DrawingCore.ProjectionKind.Left
    }

    ''' <summary>
    ''' Private constructor, because the class holds only shared members and is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Выравнивает производные виды с главным без пересчёта их содержимого.
    ''' </summary>
    ''' <param name="views">Текущие настройки видов.</param>
    ''' <param name="globalScaleDenominator">Общий масштаб чертежа.</param>
    ''' <returns>Результирующие настройки трёх видов.</returns>
    Friend Shared Function WithCompatibleLinks(
            views As IEnumerable(Of DrawingCore.ProjectionViewSettings),
            globalScaleDenominator As Double) As DrawingCore.ProjectionViewSettings()
        ' Takes a snapshot of the input once, so the validation and the ordering below see the
        ' same items even if the sequence is lazy.
        Dim result = MaterializeViews(views)
        ' Throws NotSupportedException unless there are three non-null items whose ViewId is
        ' front, top or left. OrderedViews then throws if a projection kind is missing or
        ' repeated.
        RequireCanonicalViews(result)
        Dim orderedViews = ProjectionViewLinkReconciler.OrderedViews(result)
        ' This Single cannot fail here, because OrderedViews has already required exactly one
        ' Front item.
        Dim frontView = orderedViews.Single(Function(item) item.View =
            DrawingCore.ProjectionKind.Front)
        ' Reference scale for the loop. The front view's own scale equals it, so the loop never
        ' unlinks the front view.
        Dim frontScale = EffectiveScale(frontView, globalScaleDenominator)

        For index = 0 To orderedViews.Length - 1
            Dim view = orderedViews(index)
            ' Only linked views whose scale differs by more than 1e-9 lose the link, and the
            ' tolerance absorbs floating-point noise. Example: with global 20 and a front view
            ' without override, frontScale is 20. A linked top view with override 10 differs by 10
            ' and is unlinked, while a linked left view without override stays linked.
            If view.LinkedToFront AndAlso Math.Abs(
                    EffectiveScale(view, globalScaleDenominator) -
                    frontScale) > 0.000000001 Then
                ' The offset stays as it is, so only the flag changes. The array slot gets a new
                ' object and the original settings object is left untouched.
                orderedViews(index) = CopyView(view, view.PaperOffset, False)
            End If
        Next

        ' The array comes from OrderedViews, so it is a new array in Front, Top, Left order and
        ' not the caller's collection.
        Return orderedViews
    End Function

    ''' <summary>
    ''' Переносит новую связь без перемещения предоставленных контейнеров.
    ''' </summary>
    ''' <param name="currentViews">Текущие настройки видов.</param>
    ''' <param name="currentGlobalScale">Текущий общий масштаб.</param>
    ''' <param name="candidateViews">Новые настройки видов.</param>
    ''' <param name="candidateGlobalScale">Новый общий масштаб.</param>
    ''' <param name="originResolver">Функция, возвращающая положение каждого
    ''' вида по переданному порядку и общему масштабу.</param>
    ''' <returns>Результирующие настройки трёх видов.</returns>
    Friend Shared Function Reconcile(
            currentViews As IEnumerable(Of DrawingCore.ProjectionViewSettings),
            currentGlobalScale As Double,
            candidateViews As IEnumerable(Of DrawingCore.ProjectionViewSettings),
            candidateGlobalScale As Double,
            originResolver As Func(Of IReadOnlyList(Of DrawingCore.ProjectionViewSettings),
                                      Double,
                                      IReadOnlyDictionary(Of DrawingCore.ProjectionKind,
                                      DrawingCore.PaperPoint2))) _
            As DrawingCore.ProjectionViewSettings()
        ' Checked here so the exception names this overload's parameter before the resolver is
        ' passed twice below.
        If originResolver Is Nothing Then
            Throw New ArgumentNullException(NameOf(originResolver))
        End If

        ' The same resolver serves both layouts. Use the six-argument overload when candidate
        ' positions depend on a later document layout.
        Return Reconcile(currentViews,
                         currentGlobalScale,
                         candidateViews,
                         candidateGlobalScale,
                         originResolver,
                         originResolver)
    End Function

    ''' <summary>
    ''' Переносит новую связь, используя окончательные положения текущих
    ''' и кандидатных видов.
    ''' </summary>
    ''' <param name="currentViews">Текущие настройки видов.</param>
    ''' <param name="currentGlobalScale">Текущий общий масштаб.</param>
    ''' <param name="candidateViews">Новые настройки видов.</param>
    ''' <param name="candidateGlobalScale">Новый общий масштаб.</param>
    ''' <param name="currentOriginResolver">Функция, определяющая положение
    ''' текущих видов.</param>
    ''' <param name="candidateOriginResolver">Функция, определяющая положение
    ''' кандидатных видов после итоговой выкладки документа.</param>
    ''' <returns>Результирующие настройки трёх видов.</returns>
    Friend Shared Function Reconcile(
            currentViews As IEnumerable(Of DrawingCore.ProjectionViewSettings),
            currentGlobalScale As Double,
            candidateViews As IEnumerable(Of DrawingCore.ProjectionViewSettings),
            candidateGlobalScale As Double,
            currentOriginResolver As Func(Of IReadOnlyList(Of DrawingCore.ProjectionViewSettings),
                                             Double,
                                             IReadOnlyDictionary(
                                                 Of DrawingCore.ProjectionKind,
                                                 DrawingCore.PaperPoint2)),
            candidateOriginResolver As Func(Of IReadOnlyList(Of DrawingCore.ProjectionViewSettings),
                                                Double,
                                                IReadOnlyDictionary(
                                                    Of DrawingCore.ProjectionKind,
                                                    DrawingCore.PaperPoint2))) _
            As DrawingCore.ProjectionViewSettings()
        ' Both resolvers are required even when no link changes, because these checks run before
        ' the early return.
        If currentOriginResolver Is Nothing Then
            Throw New ArgumentNullException(NameOf(currentOriginResolver))
        End If
        If candidateOriginResolver Is Nothing Then
            Throw New ArgumentNullException(NameOf(candidateOriginResolver))
        End If

        ' Both inputs go through the same canonical checks as WithCompatibleLinks, so each side
        ' must hold exactly the three views.
        Dim currentSnapshot = MaterializeViews(currentViews)
        Dim candidateSnapshot = MaterializeViews(candidateViews)
        RequireCanonicalViews(currentSnapshot)
        RequireCanonicalViews(candidateSnapshot)
        Dim currentOrder = OrderedViews(currentSnapshot)
        Dim candidateOrder = OrderedViews(candidateSnapshot)
        ' Collects, in ViewOrder order, the kinds whose LinkedToFront flag differs between current
        ' and candidate. The Enabled flag is not consulted on this path.
        Dim changedViews() As DrawingCore.ProjectionKind = ViewOrder _
            .Where(Function(view)
                       Dim currentView = currentOrder.Single(
                           Function(item) item.View = view)
                       Dim candidateView = candidateOrder.Single(
                           Function(item) item.View = view)
                       Return currentView.LinkedToFront <>
                           candidateView.LinkedToFront
                   End Function).ToArray()
        ' When no link flipped, the ordered candidate is returned and neither resolver is called.
        If changedViews.Length = 0 Then
            Return candidateOrder
        End If

        ' Each resolver gets a read-only list in canonical order plus the global scale of its own
        ' side, so positions are computed for the layout before and after the change.
        Dim currentOrigins = currentOriginResolver(
            New ReadOnlyCollection(Of DrawingCore.ProjectionViewSettings)(
                currentOrder.ToList()),
            currentGlobalScale)
        Dim candidateOrigins = candidateOriginResolver(
            New ReadOnlyCollection(Of DrawingCore.ProjectionViewSettings)(
                candidateOrder.ToList()),
            candidateGlobalScale)
        ' A resolver that returns no dictionary is treated as a layout failure, not as an empty
        ' set of positions.
        If currentOrigins Is Nothing OrElse candidateOrigins Is Nothing Then
            Throw New InvalidOperationException(
                "Не удалось определить положение видов на листе.")
        End If

        For Each view In changedViews
            Dim currentOrigin As DrawingCore.PaperPoint2 = Nothing
            Dim candidateOrigin As DrawingCore.PaperPoint2 = Nothing
            ' Every changed view needs a non-null origin in both dictionaries, and the error
            ' message names the view by its caption. Views whose link did not change need no
            ' entry.
            If Not currentOrigins.TryGetValue(view, currentOrigin) OrElse
               currentOrigin Is Nothing OrElse
               Not candidateOrigins.TryGetValue(view, candidateOrigin) OrElse
               candidateOrigin Is Nothing Then
                Throw New InvalidOperationException(
                    "Не удалось определить положение вида «" &
                    ViewCaption(view) & "» на листе.")
            End If

            ' The index into candidateOrder lets the rebuilt settings replace the candidate in its
            ' own slot.
            Dim index = Array.FindIndex(candidateOrder,
                                        Function(item) item.View = view)
            Dim current = currentOrder.Single(Function(item) item.View = view)
            Dim candidate = candidateOrder(index)
            ' Starts from the candidate offset and adds only the correction for the flipped link.
            Dim offsetX = candidate.PaperOffset.X
            Dim offsetY = candidate.PaperOffset.Y
            ' Unlinking corrects both axes by current origin minus candidate origin. Example:
            ' current origin (100, 50), candidate origin (120, 40) and candidate offset (0, 0)
            ' give offset (-20, 10).
            If current.LinkedToFront AndAlso Not candidate.LinkedToFront Then
                offsetX += currentOrigin.X - candidateOrigin.X
                offsetY += currentOrigin.Y - candidateOrigin.Y
            ElseIf Not current.LinkedToFront AndAlso candidate.LinkedToFront Then
                If view = DrawingCore.ProjectionKind.Top Then
                    offsetY += currentOrigin.Y - candidateOrigin.Y
                ElseIf view = DrawingCore.ProjectionKind.Left Then
                    offsetX += currentOrigin.X - candidateOrigin.X
                End If
            End If

            ' The link flag is taken from the candidate, so the new link state is kept and only
            ' the offset is adjusted.
            candidateOrder(index) = CopyView(candidate,
                                             New DrawingCore.PaperPoint2(
                                                 offsetX,
                                                 offsetY),
                                             candidate.LinkedToFront)
        Next

        Return candidateOrder
    End Function

    ''' <summary>
    ''' Выравнивает производные виды с главным без пересчёта их
    ''' содержимого.
    ''' </summary>
    ''' <param name="views">Текущие настройки видов.</param>
    ''' <param name="globalScaleDenominator">Общий масштаб чертежа.</param>
    ''' <returns>Результирующие настройки видов.</returns>
    Friend Shared Function WithCompatibleLinksById(
            views As IEnumerable(Of DrawingCore.ProjectionViewSettings),
            globalScaleDenominator As Double) As DrawingCore.ProjectionViewSettings()
        ' Unlike the kind-based path, this accepts extra views beyond the three canonical IDs, and
        ' they follow front, top and left in ordinal ViewId order.
        Dim result = OrderedViewsById(views)
        ' The front view is found by its ViewId front, not by projection kind, and
        ' OrderedViewsById guarantees exactly one such item.
        Dim frontView = result.Single(
            Function(item) String.Equals(
                item.ViewId,
                "front",
                StringComparison.Ordinal))
        Dim frontScale = EffectiveScale(frontView, globalScaleDenominator)

        ' Same tolerance rule as WithCompatibleLinks, applied to every view including extensions.
        ' The front entry always matches its own scale and stays as it is.
        For index = 0 To result.Length - 1
            Dim view = result(index)
            If view.LinkedToFront AndAlso Math.Abs(
                    EffectiveScale(view, globalScaleDenominator) -
                    frontScale) > 0.000000001 Then
                result(index) = CopyView(view, view.PaperOffset, False)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Переносит новую связь видов по их идентификаторам.
    ''' </summary>
    ''' <param name="currentViews">Текущие настройки видов.</param>
    ''' <param name="currentGlobalScale">Текущий общий масштаб.</param>
    ''' <param name="candidateViews">Новые настройки видов.</param>
    ''' <param name="candidateGlobalScale">Новый общий масштаб.</param>
    ''' <returns>Результирующие настройки видов.</returns>
    Friend Shared Function ReconcileById(
            currentViews As IEnumerable(Of DrawingCore.ProjectionViewSettings),
            currentGlobalScale As Double,
            candidateViews As IEnumerable(Of DrawingCore.ProjectionViewSettings),
            candidateGlobalScale As Double,
            originResolver As Func(Of IReadOnlyList(Of DrawingCore.ProjectionViewSettings),
                                      Double,
                                      IReadOnlyDictionary(
                                          Of String,
                                          DrawingCore.PaperPoint2))) _
            As DrawingCore.ProjectionViewSettings()
        ' Checked here so the exception names this overload's parameter before the resolver is
        ' passed as both resolvers.
        If originResolver Is Nothing Then
            Throw New ArgumentNullException(NameOf(originResolver))
        End If

        Return ReconcileById(currentViews,
                             currentGlobalScale,
                             candidateViews,
                             candidateGlobalScale,
                             originResolver,
                             originResolver)
    End Function

    ''' <summary>
    ''' Переносит новую связь видов по их идентификаторам, используя
    ''' окончательные положения текущих и кандидатных видов.
    ''' </summary>
    ''' <param name="currentViews">Текущие настройки видов.</param>
    ''' <param name="currentGlobalScale">Текущий общий масштаб.</param>
    ''' <param name="candidateViews">Новые настройки видов.</param>
    ''' <param name="candidateGlobalScale">Новый общий масштаб.</param>
    ''' <param name="currentOriginResolver">Функция, определяющая положение
    ''' текущих видов.</param>
    ''' <param name="candidateOriginResolver">Функция, определяющая положение
    ''' кандидатных видов после итоговой выкладки документа.</param>
    ''' <returns>Результирующие настройки видов.</returns>
    Friend Shared Function ReconcileById(
            currentViews As IEnumerable(Of DrawingCore.ProjectionViewSettings),
            currentGlobalScale As Double,
            candidateViews As IEnumerable(Of DrawingCore.ProjectionViewSettings),
            candidateGlobalScale As Double,
            currentOriginResolver As Func(Of IReadOnlyList(Of DrawingCore.ProjectionViewSettings),
                                             Double,
                                             IReadOnlyDictionary(
                                                 Of String,
                                                 DrawingCore.PaperPoint2)),
            candidateOriginResolver As Func(Of IReadOnlyList(Of DrawingCore.ProjectionViewSettings),
                                                Double,
                                                IReadOnlyDictionary(
                                                    Of String,
                                                    DrawingCore.PaperPoint2))) _
            As DrawingCore.ProjectionViewSettings()
        If currentOriginResolver Is Nothing Then
            Throw New ArgumentNullException(NameOf(currentOriginResolver))
        End If
        If candidateOriginResolver Is Nothing Then
            Throw New ArgumentNullException(NameOf(candidateOriginResolver))
        End If

        ' OrderedViewsById rejects repeated IDs, which keeps the ToDictionary calls below from
        ' throwing on duplicate keys.
        Dim currentOrder = OrderedViewsById(currentViews)
        Dim candidateOrder = OrderedViewsById(candidateViews)
        ' Lookups by ViewId use ordinal comparison, matching OrderedViewsById, so IDs that differ
        ' only in case are different views.
        Dim currentByViewId = currentOrder.ToDictionary(Function(item) item.ViewId,
                                                        StringComparer.Ordinal)
        Dim candidateByViewId = candidateOrder.ToDictionary(
            Function(item) item.ViewId,
            StringComparer.Ordinal)
        ' A view counts as changed only if it exists in both snapshots, its link flag differs, and
        ' it is enabled on both sides. Views new in the candidate, or disabled on either side,
        ' keep their candidate offset. The result follows candidateOrder.
        Dim changedViewIds() As String = candidateOrder _
            .Where(Function(view) currentByViewId.ContainsKey(view.ViewId) AndAlso
                                 currentByViewId(view.ViewId).LinkedToFront <>
                                 view.LinkedToFront AndAlso
                                 currentByViewId(view.ViewId).Enabled AndAlso
                                 view.Enabled) _
            .Select(Function(view) view.ViewId).ToArray()
        ' When nothing qualifies, the ordered candidate is returned without calling the resolvers.
        If changedViewIds.Length = 0 Then
            Return candidateOrder
        End If

        ' Resolvers see the full ordered list including extension views, and their results are
        ' keyed by ViewId.
        Dim currentOrigins = currentOriginResolver(
            New ReadOnlyCollection(Of DrawingCore.ProjectionViewSettings)(
                currentOrder.ToList()),
            currentGlobalScale)
        Dim candidateOrigins = candidateOriginResolver(
            New ReadOnlyCollection(Of DrawingCore.ProjectionViewSettings)(
                candidateOrder.ToList()),
            candidateGlobalScale)
        If currentOrigins Is Nothing OrElse candidateOrigins Is Nothing Then
            Throw New InvalidOperationException(
                "Не удалось определить положение видов на листе.")
        End If

        For Each viewId In changedViewIds
            Dim currentOrigin As DrawingCore.PaperPoint2 = Nothing
            Dim candidateOrigin As DrawingCore.PaperPoint2 = Nothing
            ' A missing or null origin for any changed ID throws. The message has no caption,
            ' since an extension ID has no fixed kind name.
            If Not currentOrigins.TryGetValue(viewId, currentOrigin) OrElse
               currentOrigin Is Nothing OrElse
               Not candidateOrigins.TryGetValue(viewId, candidateOrigin) OrElse
               candidateOrigin Is Nothing Then
                Throw New InvalidOperationException(
                    "Не удалось определить положение вида на листе.")
            End If

            ' An ordinal match locates the slot in candidateOrder that gets the rebuilt settings.
            Dim index = Array.FindIndex(candidateOrder,
                                        Function(item) String.Equals(
                                            item.ViewId,
                                            viewId,
                                            StringComparison.Ordinal))
            Dim current = currentByViewId(viewId)
            Dim candidate = candidateByViewId(viewId)
            Dim offsetX = candidate.PaperOffset.X
            Dim offsetY = candidate.PaperOffset.Y
            ' Same offset correction as Reconcile. When linking, the axis is chosen by the
            ' candidate's projection kind, so an extension view of kind Top or Left is corrected
            ' on Y or X. Any other kind gets no correction.
            If current.LinkedToFront AndAlso Not candidate.LinkedToFront Then
                offsetX += currentOrigin.X - candidateOrigin.X
                offsetY += currentOrigin.Y - candidateOrigin.Y
            ElseIf Not current.LinkedToFront AndAlso candidate.LinkedToFront Then
                If candidate.View = DrawingCore.ProjectionKind.Top Then
                    offsetY += currentOrigin.Y - candidateOrigin.Y
                ElseIf candidate.View = DrawingCore.ProjectionKind.Left Then
                    offsetX += currentOrigin.X - candidateOrigin.X
                End If
            End If

            ' candidateByViewId holds the same object as candidateOrder(index), because both were
            ' built from one array.
            candidateOrder(index) = CopyView(candidate,
                                             New DrawingCore.PaperPoint2(
                                                 offsetX,
                                                 offsetY),
                                             candidate.LinkedToFront)
        Next

        Return candidateOrder
    End Function

    ''' <summary>
    ''' Returns a new array with one item per ViewOrder kind, and Single throws
    ''' InvalidOperationException when a kind is missing or repeated. Callers run
    ''' RequireCanonicalViews first, so no null item reaches the lambda, and with three items each
    ''' kind must occur exactly once.
    ''' </summary>
    Private Shared Function OrderedViews(
            views As IEnumerable(Of DrawingCore.ProjectionViewSettings)) As _
            DrawingCore.ProjectionViewSettings()
        If views Is Nothing Then
            Throw New ArgumentNullException(NameOf(views))
        End If

        Dim source = views.ToArray()
        Return ViewOrder.Select(
            Function(view) source.Single(Function(item) item.View = view)).ToArray()
    End Function

    ''' <summary>
    ''' Checks only the sequence itself for null before copying it. Item checks are left to
    ''' RequireCanonicalViews.
    ''' </summary>
    Private Shared Function MaterializeViews(
            views As IEnumerable(Of DrawingCore.ProjectionViewSettings)) As _
            DrawingCore.ProjectionViewSettings()
        If views Is Nothing Then
            Throw New ArgumentNullException(NameOf(views))
        End If

        Return views.ToArray()
    End Function

    ''' <summary>
    ''' Validates views and orders them by ViewId. It throws ArgumentException for a null item, a
    ''' repeated ID, or a missing front, top or left entry.
    ''' </summary>
    Private Shared Function OrderedViewsById(
            views As IEnumerable(Of DrawingCore.ProjectionViewSettings)) As _
            DrawingCore.ProjectionViewSettings()
        If views Is Nothing Then
            Throw New ArgumentNullException(NameOf(views))
        End If

        Dim source = views.ToArray()
        If source.Any(Function(item) item Is Nothing) Then
            Throw New ArgumentException(
                "Коллекция содержит пустой вид.",
                NameOf(views))
        End If

        ' If the ordinal distinct count is lower than the item count, some ID repeats.
        If source.Select(Function(item) item.ViewId).Distinct(
                StringComparer.Ordinal).Count() <> source.Length Then
            Throw New ArgumentException(
                "Идентификатор вида повторяется.",
                NameOf(views))
        End If

        Dim viewIds() As String = {"front", "top", "left"}
        For viewIndex = 0 To viewIds.Length - 1
            Dim viewId = viewIds(viewIndex)
            ' IDs are already unique at this point, so a count other than one can only mean the ID
            ' is absent.
            If source.Count(Function(item) String.Equals(
                    item.ViewId,
                    viewId,
                    StringComparison.Ordinal)) <> 1 Then
                Throw New ArgumentException(
                    "Требуются виды спереди, сверху и слева.",
                    NameOf(views))
            End If
        Next

        ' Lazy query, evaluated once by the ToArray at the end.
        Dim canonicalParts = viewIds _
            .Select(Function(viewId) source.Single(
                Function(item) String.Equals(
                    item.ViewId,
                    viewId,
                    StringComparison.Ordinal)))
        ' Extension views are sorted ordinally by ID, so the result does not depend on input
        ' order. Example: IDs section-B and section-A come out as section-A, then section-B, after
        ' left.
        Dim extensions = source _
            .Where(Function(view) Not viewIds.Contains(
                       view.ViewId,
                       StringComparer.Ordinal)) _
            .OrderBy(Function(view) view.ViewId,
                     StringComparer.Ordinal)
        Return canonicalParts.Concat(extensions).ToArray()
    End Function

    ''' <summary>
    ''' Guards the kind-based routes: exactly three items, none null, and each ViewId one of front,
    ''' top or left. Distinct IDs and agreement between ViewId and View are not checked here, and
    ''' OrderedViews enforces one item per kind.
    ''' </summary>
    Private Shared Sub RequireCanonicalViews(
            views As IEnumerable(Of DrawingCore.ProjectionViewSettings))
        If views Is Nothing Then
            Throw New ArgumentNullException(NameOf(views))
        End If

        Dim source = views.ToArray()
        Dim canonicalViewIds() As String =
            {"front", "top", "left"}
        ' The length is compared with ViewOrder, which holds three kinds.
        If source.Length <> ViewOrder.Length OrElse
           source.Any(Function(item) item Is Nothing OrElse
                                      Not canonicalViewIds.Contains(
                                          item.ViewId,
                                          StringComparer.Ordinal)) Then
            Throw New NotSupportedException(
                "Этот маршрут поддерживает только три канонических вида.")
        End If
    End Sub

    ''' <summary>
    ''' Returns the view's own scale denominator override when it is set, otherwise the global
    ''' denominator. Both link-compatibility methods compare these values against the front view's.
    ''' </summary>
    Private Shared Function EffectiveScale(view As DrawingCore.ProjectionViewSettings,
                                           globalScaleDenominator As Double) As Double
        Return If(view.ScaleDenominatorOverride, globalScaleDenominator)
    End Function

    ''' <summary>
    ''' Russian caption used in Reconcile's error message. Kinds outside the three canonical ones
    ''' fall back to the enum name.
    ''' </summary>
    Private Shared Function ViewCaption(
            view As DrawingCore.ProjectionKind) As String
        Select Case view
            Case DrawingCore.ProjectionKind.Front
                Return "Главный"
            Case DrawingCore.ProjectionKind.Top
                Return "Сверху"
            Case DrawingCore.ProjectionKind.Left
                Return "Слева"
            Case Else
                Return view.ToString()
        End Select
    End Function

    ''' <summary>
    ''' Builds a new settings object that copies every constructor argument from source except the
    ''' offset and the link flag. Every method here makes its changes only through these two values.
    ''' </summary>
    Private Shared Function CopyView(
            source As DrawingCore.ProjectionViewSettings,
            offset As DrawingCore.PaperPoint2,
            linkedToFront As Boolean) As DrawingCore.ProjectionViewSettings
        Return New DrawingCore.ProjectionViewSettings(
            source.ViewId,
            source.View,
            source.Enabled,
            offset,
            source.HiddenMode,
            source.SectionMode,
            source.LocalCoordinateMetres,
            source.SectionHatch,
            source.SectionElements,
            source.ScaleDenominatorOverride,
            linkedToFront,
            source.BeamRowNumber,
            source.SectionDesignation,
            source.SectionCutHostViewId)
    End Function
End Class
