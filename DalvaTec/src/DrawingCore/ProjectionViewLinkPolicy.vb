' Produces ProjectionDrawingSettings for dragging views on paper and for toggling an extra view's
' link to the front view. A linked top view takes its X position from the front and a linked left
' view takes its Y position. Dragging the front carries linked views along that shared axis, while
' dragging a linked view moves it only along its free axis. The kind-based methods work on the
' canonical front/top/left views, and the id-based methods walk the full view list matching ViewId
' ordinally. Each change rebuilds view records and passes them to CopySettings. The input settings
' are returned unchanged when a link flag already has the requested value.
Namespace DrawingCore
''' <summary>Управляет связью дополнительных видов с главным видом.</summary>
Public NotInheritable Class ProjectionViewLinkPolicy
    Private Sub New()
    End Sub

    ''' <summary>Создаёт план перемещения связанного дополнительного вида.</summary>
    Public Shared Function CreateDragPlan(settings As ProjectionDrawingSettings, view As ProjectionKind,
        deltaPaperX As Double, deltaPaperY As Double) As ProjectionDrawingSettings
        ' Non-finite deltas and inconsistent view links are rejected before any offset is applied.
        ' An invalid layout is never moved.
        If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))
        ContractValidation.ValidateEnum(view, NameOf(view))
        ContractValidation.Finite(deltaPaperX, NameOf(deltaPaperX))
        ContractValidation.Finite(deltaPaperY, NameOf(deltaPaperY))
        ProjectionDrawingSettings.ValidateViewLinks(settings.Views, settings.ScaleDenominator, NameOf(settings))
        ProjectionDrawingSettings.RequireCanonicalRuntimeViews(settings)

        ' The result holds exactly these three views, because CopySettings receives only them as
        ' the new view list.
        Dim front = settings.ViewSettings(ProjectionKind.Front)
        Dim top = settings.ViewSettings(ProjectionKind.Top)
        Dim leftView = settings.ViewSettings(ProjectionKind.Left)
        Select Case view
            Case ProjectionKind.Front
                front = OffsetView(front, deltaPaperX, deltaPaperY)
                ' Example: the front is dragged by (5, −3). A linked top moves by (5, 0) and a
                ' linked left by (0, −3), so both stay aligned with the front.
                If top.LinkedToFront Then top = OffsetView(top, deltaPaperX, 0)
                If leftView.LinkedToFront Then leftView = OffsetView(leftView, 0, deltaPaperY)
            Case ProjectionKind.Top
                ' For a linked top, X belongs to the front, so only Y changes. An unlinked top
                ' takes the full delta.
                top = OffsetView(top, If(top.LinkedToFront, 0, deltaPaperX), deltaPaperY)
            Case ProjectionKind.Left
                ' Mirror of the top case: for a linked left, Y is fixed by the front, so only X
                ' moves.
                leftView = OffsetView(leftView, deltaPaperX, If(leftView.LinkedToFront, 0, deltaPaperY))
            Case Else
                Throw New ArgumentException("Вид не поддерживает перемещение.", NameOf(view))
        End Select
        Return CopySettings(settings, {front, top, leftView})
    End Function

    ''' <summary>Создаёт план включения или отключения связи с главным видом.</summary>
    Public Shared Function SetLinkedToFront(settings As ProjectionDrawingSettings,
        view As ProjectionKind, linked As Boolean,
        currentRenderedOrigin As PaperPoint2, candidateRenderedOrigin As PaperPoint2) As ProjectionDrawingSettings
        If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))
        If currentRenderedOrigin Is Nothing Then Throw New ArgumentNullException(NameOf(currentRenderedOrigin))
        If candidateRenderedOrigin Is Nothing Then Throw New ArgumentNullException(NameOf(candidateRenderedOrigin))
        ContractValidation.ValidateEnum(view, NameOf(view))
        If view = ProjectionKind.Front Then
            Throw New ArgumentException("Главный вид не может быть связан сам с собой.", NameOf(view))
        End If

        ' The same instance is returned when the flag already matches, and the scale check below
        ' is then skipped.
        Dim target = settings.ViewSettings(view)
        ProjectionDrawingSettings.RequireCanonicalRuntimeViews(settings)
        If target.LinkedToFront = linked Then Return settings
        If linked Then
            Dim front = settings.ViewSettings(ProjectionKind.Front)
            Dim frontScale = EffectiveScale(settings, front)
            ' Linking needs equal effective scales, compared exactly. Example: the drawing is at
            ' 100 and the top view overrides it with 50. Since 50 ≠ 100, the call throws.
            If EffectiveScale(settings, target) <> frontScale Then
                Throw New InvalidOperationException("Связь доступна только при одинаковом масштабе с главным видом.")
            End If
        End If

        ' The difference between the current and candidate rendered origins is added to the stored
        ' offset. This keeps the view where it was on paper once the link state changes. Example:
        ' current (120, 40) and candidate (100, 40) give a delta of (20, 0).
        Dim deltaX = currentRenderedOrigin.X - candidateRenderedOrigin.X
        Dim deltaY = currentRenderedOrigin.Y - candidateRenderedOrigin.Y
        Dim offsetX = target.PaperOffset.X
        Dim offsetY = target.PaperOffset.Y
        ' When linking, only the free axis is corrected: X for a left view, Y for a top view. The
        ' other axis is taken over by the front. When unlinking, both axes are corrected.
        If Not linked OrElse view = ProjectionKind.Left Then offsetX += deltaX
        If Not linked OrElse view = ProjectionKind.Top Then offsetY += deltaY
        ' Every field except the paper offset and the link flag is copied from the target
        ' unchanged.
        Dim changedView As New ProjectionViewSettings(target.ViewId, target.View, target.Enabled,
            New PaperPoint2(offsetX, offsetY), target.HiddenMode,
            target.SectionMode, target.LocalCoordinateMetres, target.SectionHatch, target.SectionElements,
            target.ScaleDenominatorOverride, linked, target.BeamRowNumber, target.SectionDesignation, target.SectionCutHostViewId)
        ' Replaces entries by View kind, not by ViewId.
        Dim views = settings.Views.Select(Function(item) If(item.View = view, changedView, item)).ToArray()
        Return CopySettings(settings, views)
    End Function

    ''' <summary>Создаёт план перемещения обычного дополнительного вида по переданному идентификатору.</summary>
    Public Shared Function CreateDragPlanById(settings As ProjectionDrawingSettings,
        viewId As String, deltaPaperX As Double, deltaPaperY As Double) As ProjectionDrawingSettings
        If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))
        If viewId Is Nothing Then Throw New ArgumentNullException(NameOf(viewId))
        ContractValidation.Finite(deltaPaperX, NameOf(deltaPaperX))
        ContractValidation.Finite(deltaPaperY, NameOf(deltaPaperY))
        ProjectionDrawingSettings.ValidateViewLinks(settings.Views, settings.ScaleDenominator, NameOf(settings))
        ProjectionDrawingSettings.RequireSupportedNormalExtraViews(settings)
        ' Unlike CreateDragPlan, every view in the list is kept, including extra ones, and only
        ' the matching entries are replaced.
        Dim selected = settings.ViewSettings(viewId)
        Dim views = settings.Views.ToArray()
        If selected.View = ProjectionKind.Front Then
            ' When the front is dragged, the entry with the given id gets the full delta. Every
            ' linked top gets X only and every linked left gets Y only. Unlinked views and other
            ' kinds stay where they are.
            For i = 0 To views.Length - 1
                Dim item = views(i)
                If String.Equals(item.ViewId, viewId, StringComparison.Ordinal) Then
                    views(i) = OffsetView(item, deltaPaperX, deltaPaperY)
                ElseIf item.LinkedToFront AndAlso item.View = ProjectionKind.Top Then
                    views(i) = OffsetView(item, deltaPaperX, 0)
                ElseIf item.LinkedToFront AndAlso item.View = ProjectionKind.Left Then
                    views(i) = OffsetView(item, 0, deltaPaperY)
                End If
            Next
        ElseIf selected.View = ProjectionKind.Top Then
            ' Same axis rule as the kind-based drag, but the entry is replaced by ViewId through
            ' ReplaceById.
            ReplaceById(views, selected, If(selected.LinkedToFront, 0, deltaPaperX), deltaPaperY)
        ElseIf selected.View = ProjectionKind.Left Then
            ReplaceById(views, selected, deltaPaperX, If(selected.LinkedToFront, 0, deltaPaperY))
        Else
            ' Views of any other kind, for example sections, cannot be dragged this way.
            Throw New ArgumentException("Вид не поддерживает перемещение.", NameOf(viewId))
        End If
        Return CopySettings(settings, views)
    End Function

    ''' <summary>Создаёт план включения или отключения связи обычного дополнительного вида по идентификатору.</summary>
    Public Shared Function SetLinkedToFrontById(settings As ProjectionDrawingSettings,
        viewId As String, linked As Boolean,
        currentRenderedOrigin As PaperPoint2, candidateRenderedOrigin As PaperPoint2) As ProjectionDrawingSettings
        If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))
        If viewId Is Nothing Then Throw New ArgumentNullException(NameOf(viewId))
        If currentRenderedOrigin Is Nothing Then Throw New ArgumentNullException(NameOf(currentRenderedOrigin))
        If candidateRenderedOrigin Is Nothing Then Throw New ArgumentNullException(NameOf(candidateRenderedOrigin))
        ProjectionDrawingSettings.RequireSupportedNormalExtraViews(settings)
        Dim target = settings.ViewSettings(viewId)
        If target.View = ProjectionKind.Front Then
            Throw New ArgumentException("Главный вид не может быть связан сам с собой.", NameOf(viewId))
        End If
        ' The instance is returned unchanged when the flag already matches, so no scale check or
        ' offset correction happens.
        If target.LinkedToFront = linked Then Return settings
        If linked Then
            Dim front = settings.ViewSettings(ProjectionKind.Front)
            If EffectiveScale(settings, target) <> EffectiveScale(settings, front) Then
                Throw New InvalidOperationException("Связь доступна только при одинаковом масштабе с главным видом.")
            End If
        End If
        Dim deltaX = currentRenderedOrigin.X - candidateRenderedOrigin.X
        Dim deltaY = currentRenderedOrigin.Y - candidateRenderedOrigin.Y
        Dim offsetX = target.PaperOffset.X
        Dim offsetY = target.PaperOffset.Y
        ' Same correction rule as SetLinkedToFront. When linking, only the free axis is adjusted;
        ' when unlinking, both are.
        If Not linked OrElse target.View = ProjectionKind.Left Then offsetX += deltaX
        If Not linked OrElse target.View = ProjectionKind.Top Then offsetY += deltaY
        Dim changed As New ProjectionViewSettings(target.ViewId, target.View, target.Enabled,
            New PaperPoint2(offsetX, offsetY), target.HiddenMode, target.SectionMode,
            target.LocalCoordinateMetres, target.SectionHatch, target.SectionElements,
            target.ScaleDenominatorOverride, linked, target.BeamRowNumber, target.SectionDesignation, target.SectionCutHostViewId)
        ' Entries are matched by ordinal ViewId, so other views of the same kind keep their
        ' settings.
        Return CopySettings(settings, settings.Views.Select(
            Function(item) If(String.Equals(item.ViewId, viewId, StringComparison.Ordinal), changed, item)).ToArray())
    End Function

    ''' <summary>
    ''' Replaces the first entry whose ViewId matches the source, then stops. If no entry matches,
    ''' the array is left unchanged.
    ''' </summary>
    Private Shared Sub ReplaceById(views As ProjectionViewSettings(),
        source As ProjectionViewSettings, deltaX As Double, deltaY As Double)
        For i = 0 To views.Length - 1
            If String.Equals(views(i).ViewId, source.ViewId, StringComparison.Ordinal) Then
                views(i) = OffsetView(source, deltaX, deltaY)
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' A per-view scale override wins, otherwise the drawing's scale denominator is used. Both
    ''' link-toggling methods compare this value.
    ''' </summary>
    Private Shared Function EffectiveScale(settings As ProjectionDrawingSettings,
        view As ProjectionViewSettings) As Double
        Return If(view.ScaleDenominatorOverride.HasValue, view.ScaleDenominatorOverride.Value, settings.ScaleDenominator)
    End Function

    ''' <summary>
    ''' Rebuilds the view with its paper offset shifted by the deltas. LinkedToFront and every other
    ''' field are carried over.
    ''' </summary>
    Private Shared Function OffsetView(source As ProjectionViewSettings,
        deltaX As Double, deltaY As Double) As ProjectionViewSettings
        Return New ProjectionViewSettings(source.ViewId, source.View, source.Enabled,
            New PaperPoint2(source.PaperOffset.X + deltaX, source.PaperOffset.Y + deltaY),
            source.HiddenMode, source.SectionMode, source.LocalCoordinateMetres,
            source.SectionHatch, source.SectionElements, source.ScaleDenominatorOverride,
            source.LinkedToFront, source.BeamRowNumber, source.SectionDesignation, source.SectionCutHostViewId)
    End Function

    ''' <summary>
    ''' Copies every drawing-level field from the source and swaps in only the given view list.
    ''' </summary>
    Private Shared Function CopySettings(source As ProjectionDrawingSettings,
        views As IEnumerable(Of ProjectionViewSettings)) As ProjectionDrawingSettings
        Return New ProjectionDrawingSettings(source.Scope, source.Kind, source.SelectionMode,
            source.References, source.ScaleDenominator, source.Origin, source.ShowHiddenLines,
            source.Style, source.TitleFields, source.PlanAnnotationOptions, views,
            source.HiddenPlanCategoryKeys, source.PlanCategoryStyles)
    End Function
End Class
End Namespace
