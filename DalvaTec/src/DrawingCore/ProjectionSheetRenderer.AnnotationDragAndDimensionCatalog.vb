' Builds the sheet's dimension catalog and the temporary "ink" sheets shown while annotations are
' dragged or placed. Each ink method checks that the renderer and the build result are alive,
' creates a new SheetDocument with the source's style, title fields and render spec, and copies
' the view layouts into it. It then draws only the moved or placed item. If any step throws, it
' disposes the ink; otherwise the caller owns the returned ink. Dimension previews rebuild catalog
' entries with shifted placements, while leader, level-mark and free-text previews rebuild intents
' and reuse the anchors already resolved in the build result.
Option Strict On
Option Explicit On

Namespace DrawingCore
Partial Public NotInheritable Class ProjectionSheetRenderer
    Implements System.IDisposable

    ''' <summary>
    ''' Builds a drag preview for one catalog dimension, or for its whole group when the key belongs
    ''' to one, shifting each moved entry by the same paper delta.
    ''' </summary>
    Friend Function CreateDimensionDragOverlay(
        ByVal result As ProjectionSheetBuildResult,
        ByVal dimensionKey As String,
        ByVal delta As PaperPoint2) As ProjectionDimensionDragOverlay

        If result Is Nothing Then Throw New ArgumentNullException("result")
        If delta Is Nothing Then Throw New ArgumentNullException("delta")
        ' Argument checks run before the disposal checks, so a bad argument is reported even on a
        ' disposed renderer.
        ProjectionAnnotationValidation.DimensionKey(dimensionKey, "dimensionKey")
        ThrowIfDisposed()
        If result.IsDisposed Then Throw New ObjectDisposedException("ProjectionSheetBuildResult")
        If result.Document Is Nothing OrElse
           result.Annotations Is Nothing OrElse
           result.DimensionCatalog Is Nothing Then
            Throw New InvalidOperationException(
                "Результат листа не содержит каталог размеров.")
        End If

        Dim anchor As ProjectionDimensionCatalogEntry = Nothing
        ' A key missing from the catalog raises KeyNotFoundException, while a key that exists but
        ' is unavailable raises InvalidOperationException. Callers can tell the two cases apart.
        If Not result.DimensionCatalog.TryGet(dimensionKey, anchor) Then
            Throw New Collections.Generic.KeyNotFoundException(
                "Размер «" & dimensionKey & "» отсутствует в результате листа.")
        End If
        If Not anchor.IsAvailable Then
            Throw New InvalidOperationException(
                "Размер «" & dimensionKey & "» недоступен на текущем листе.")
        End If

        ' Group membership is matched ordinally and only the first group containing the key is
        ' used. A key listed in two groups drags with the first one.
        Dim group = result.Annotations.DimensionGroups.FirstOrDefault(
            Function(candidate) candidate.MemberDimensionKeys.Contains(
                dimensionKey, StringComparer.Ordinal))
        ' Without a group, only the requested dimension moves.
        Dim memberKeys As IEnumerable(Of String) = New String() {dimensionKey}
        If group IsNot Nothing Then
            Dim groupAnchor As ProjectionDimensionCatalogEntry = Nothing
            ' An unavailable group anchor rejects the whole drag, even when the dragged member
            ' itself is available.
            If Not result.DimensionCatalog.TryGet(group.AnchorDimensionKey, groupAnchor) OrElse
               Not groupAnchor.IsAvailable Then
                Throw New InvalidOperationException(
                    "Якорный размер группы недоступен на текущем листе.")
            End If
            ' Every member listed by the group is moved, including the one the user grabbed.
            memberKeys = group.MemberDimensionKeys
        End If

        Dim source = result.Document
        Dim ink = New SheetDocument(
            source.Style, source.TitleFields, source.RenderSpec)
        Try
            CopyDragLayout(source, ink)
            Dim affectedKeys = New List(Of String)()
            ' Unavailable members are skipped without error, so affectedKeys may hold fewer keys
            ' than the group lists.
            For Each memberKey In memberKeys
                Dim entry As ProjectionDimensionCatalogEntry = Nothing
                If Not result.DimensionCatalog.TryGet(memberKey, entry) OrElse
                   Not entry.IsAvailable Then
                    Continue For
                End If

                Dim placement = entry.Placement
                ' The persisted offset is the resolved manual offset plus the delta, so repeated
                ' previews from the same result do not accumulate movement.
                Dim persistedOffset = OffsetBy(
                    placement.ResolvedPaperManualOffset, delta)
                ' A horizontal dimension's baseline is a Y value and moves opposite to delta.Y. A
                ' vertical dimension's baseline is an X value and follows delta.X. For example,
                ' with baseline 50 and delta (3, 4), a horizontal baseline becomes 46 and a
                ' vertical one becomes 53.
                Dim baseline = If(
                    entry.Orientation = ProjectionDimensionOrientation.Horizontal,
                    placement.ResolvedBaseline - delta.Y,
                    placement.ResolvedBaseline + delta.X)
                ' The authored offset stays as stored. Only the placement carries the new resolved
                ' baseline and offset, so the witnesses, label and natural baseline are unchanged.
                Dim movedEntry = New ProjectionDimensionCatalogEntry(
                    entry.DimensionKey,
                    entry.ViewId,
                    entry.View,
                    entry.Orientation,
                    entry.IsAutomatic,
                    entry.AuthoredPaperManualOffset,
                    New ProjectionDimensionPlacement(
                        placement.FirstWitness,
                        placement.SecondWitness,
                        placement.Label,
                        placement.EmitterPolicy,
                        placement.NaturalBaseline,
                        placement.AuthoredBaseline,
                        baseline,
                        persistedOffset))

                ' Only moved entries are drawn into the ink. Unmoved dimensions remain visible
                ' only on the source sheet.
                AddCatalogDimension(ink, movedEntry)
                affectedKeys.Add(memberKey)
            Next
            ' The overlay takes the ink together with the list of keys it actually moved.
            Return New ProjectionDimensionDragOverlay(result, ink, affectedKeys)
        Catch
            ink.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Turns an absolute cursor position into the stored manual offset, measured from the natural
    ''' baseline on the axis across the dimension line. The other axis keeps the authored offset.
    ''' For a horizontal dimension with natural baseline 40 and cursor Y 25, the offset Y is 40 - 25
    ''' = 15. For a vertical one with natural baseline 60 and cursor X 70, the offset X is 70 - 60 =
    ''' 10.
    ''' </summary>
    Friend Shared Function DimensionPlacementOffset(
        ByVal entry As ProjectionDimensionCatalogEntry,
        ByVal cursor As PaperPoint2) As PaperPoint2

        If entry Is Nothing Then Throw New ArgumentNullException("entry")
        If cursor Is Nothing Then Throw New ArgumentNullException("cursor")
        If Not entry.IsAvailable OrElse entry.Placement Is Nothing Then
            Throw New InvalidOperationException("Размер недоступен для размещения.")
        End If

        Dim placement = entry.Placement
        If entry.Orientation = ProjectionDimensionOrientation.Horizontal Then
            Return New PaperPoint2(
                entry.AuthoredPaperManualOffset.X,
                placement.NaturalBaseline - cursor.Y)
        End If
        Return New PaperPoint2(
            cursor.X - placement.NaturalBaseline,
            entry.AuthoredPaperManualOffset.Y)
    End Function

    ''' <summary>
    ''' Previews placing one dimension at the cursor position instead of shifting it by a delta.
    ''' Group members are not moved here.
    ''' </summary>
    Friend Function CreateDimensionPlacementInk(
        ByVal result As ProjectionSheetBuildResult,
        ByVal dimensionKey As String,
        ByVal cursor As PaperPoint2) As SheetDocument

        If result Is Nothing Then Throw New ArgumentNullException("result")
        If cursor Is Nothing Then Throw New ArgumentNullException("cursor")
        ProjectionAnnotationValidation.DimensionKey(dimensionKey, "dimensionKey")
        ThrowIfDisposed()
        If result.IsDisposed Then Throw New ObjectDisposedException("ProjectionSheetBuildResult")
        If result.Document Is Nothing OrElse result.DimensionCatalog Is Nothing Then
            Throw New InvalidOperationException(
                "Результат листа не содержит каталог размеров.")
        End If

        Dim current As ProjectionDimensionCatalogEntry = Nothing
        ' Unlike the drag overlay, both a missing key and an unavailable entry raise
        ' InvalidOperationException here.
        If Not result.DimensionCatalog.TryGet(dimensionKey, current) OrElse
           Not current.IsAvailable Then
            Throw New InvalidOperationException(
                "Размер недоступен для размещения.")
        End If

        Dim persistedOffset = DimensionPlacementOffset(current, cursor)
        Dim placement = current.Placement
        ' The computed offset replaces the authored offset, and CreateDimensionPlacement
        ' recomputes the placement from the natural baseline. Any earlier drag offset is therefore
        ' discarded, not added to.
        Dim movedEntry = New ProjectionDimensionCatalogEntry(
            current.DimensionKey,
            current.ViewId,
            current.View,
            current.Orientation,
            current.IsAutomatic,
            persistedOffset,
            CreateDimensionPlacement(
                current.Orientation,
                placement.FirstWitness,
                placement.SecondWitness,
                placement.Label,
                placement.EmitterPolicy,
                placement.NaturalBaseline,
                persistedOffset))

        Dim source = result.Document
        Dim ink = New SheetDocument(
            source.Style, source.TitleFields, source.RenderSpec)
        Try
            CopyDragLayout(source, ink)
            AddCatalogDimension(ink, movedEntry)
            ' The caller receives the ink directly and must dispose it.
            Return ink
        Catch
            ink.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Enforces a minimum magnitude of 2.1213203435596424 for a side-view level rise while keeping
    ''' its sign. For example, 5 stays 5, 1 becomes 2.1213203435596424, and -0.5 becomes
    ''' -2.1213203435596424. riseSign only decides the direction when wanted is exactly zero.
    ''' </summary>
    Friend Shared Function SideLevelAppliedRise(
        ByVal wanted As Double,
        ByVal riseSign As Double) As Double

        If Math.Abs(wanted) >= 2.1213203435596424 Then Return wanted
        If wanted < 0.0 Then Return -2.1213203435596424
        If wanted > 0.0 Then Return 2.1213203435596424
        Return If(riseSign < 0.0,
            -2.1213203435596424,
            2.1213203435596424)
    End Function

    ''' <summary>
    ''' Converts a cursor position into a level-mark paper offset from the anchor. The X part is
    ''' always cursor.X - anchor.X.
    ''' </summary>
    Friend Shared Function LevelPlacementOffset(
        ByVal view As ProjectionKind,
        ByVal anchor As PaperPoint2,
        ByVal cursor As PaperPoint2) As PaperPoint2

        If anchor Is Nothing Then Throw New ArgumentNullException("anchor")
        If cursor Is Nothing Then Throw New ArgumentNullException("cursor")
        ' In the top view the Y offset is anchor.Y - cursor.Y. For anchor (100, 80) and cursor
        ' (110, 70), the offset is (10, 10).
        If view = ProjectionKind.Top Then
            Return New PaperPoint2(cursor.X - anchor.X, anchor.Y - cursor.Y)
        End If

        ' In other views the vertical distance becomes a rise with the minimum clamp applied, and
        ' the Y offset is 3.0 minus that rise. For anchor (100, 80) and cursor (104, 90), wanted
        ' is 10 and the offset is (4, -7). For a cursor at anchor height, wanted is 0, the sign
        ' passed is +1, and the offset Y is 3.0 - 2.1213203435596424.
        Dim wanted = cursor.Y - anchor.Y
        Dim rise = SideLevelAppliedRise(wanted, If(wanted < 0.0, -1.0, 1.0))
        Return New PaperPoint2(cursor.X - anchor.X, 3.0 - rise)
    End Function

    ''' <summary>
    ''' Previews a new level mark at the cursor from an anchor and elevation supplied by the caller.
    ''' No existing annotation is looked up, so annotationId only labels the drawn mark.
    ''' </summary>
    Friend Function CreateLevelPlacementInk(
        ByVal result As ProjectionSheetBuildResult,
        ByVal view As ProjectionKind,
        ByVal anchor As PaperPoint2,
        ByVal cursor As PaperPoint2,
        ByVal displayElevationMetres As Double,
        ByVal annotationId As String) As SheetDocument

        If result Is Nothing Then Throw New ArgumentNullException("result")
        If anchor Is Nothing Then Throw New ArgumentNullException("anchor")
        If cursor Is Nothing Then Throw New ArgumentNullException("cursor")
        If String.IsNullOrWhiteSpace(annotationId) Then
            Throw New ArgumentException(
                "Не задан идентификатор отметки.",
                "annotationId")
        End If
        ThrowIfDisposed()
        If result.IsDisposed Then Throw New ObjectDisposedException("ProjectionSheetBuildResult")
        If result.Document Is Nothing Then
            Throw New InvalidOperationException(
                "Результат листа не содержит документ.")
        End If

        Dim source = result.Document
        Dim ink = New SheetDocument(
            source.Style, source.TitleFields, source.RenderSpec)
        Try
            CopyDragLayout(source, ink)
            Dim paperOffset = LevelPlacementOffset(view, anchor, cursor)
            ' The text comes from the supplied display elevation, not from any resolved world
            ' elevation.
            Dim text = FormatLevelElevation(displayElevationMetres)
            ' Top views and all other views use different mark builders, matching the two offset
            ' rules in LevelPlacementOffset.
            If view = ProjectionKind.Top Then
                AddProjectionTopLevelMark(
                    ink, anchor, paperOffset, text, annotationId)
            Else
                AddProjectionSideLevelMark(
                    ink, anchor, paperOffset, text, annotationId)
            End If
            Return ink
        Catch
            ink.Dispose()
            Throw
        End Try
    End Function

    ' Чернила переноса строятся тем же resolver-ом, без удаления или перестройки
    ' аннотации в основном документе: drag остаётся обратимым preview.
    Friend Function CreateAnnotationDragInk(
        ByVal result As ProjectionSheetBuildResult,
        ByVal annotationId As String,
        ByVal delta As PaperPoint2) As SheetDocument

        If result Is Nothing Then Throw New ArgumentNullException("result")
        If delta Is Nothing Then Throw New ArgumentNullException("delta")
        If String.IsNullOrWhiteSpace(annotationId) Then
            Throw New ArgumentException(
                "Не задан идентификатор аннотации.", "annotationId")
        End If
        ThrowIfDisposed()
        If result.IsDisposed Then Throw New ObjectDisposedException("ProjectionSheetBuildResult")
        If result.Document Is Nothing OrElse
           result.Settings Is Nothing OrElse
           result.Annotations Is Nothing OrElse
           result.AnnotationResolution Is Nothing Then
            Throw New InvalidOperationException(
                "Результат листа не содержит данных аннотаций.")
        End If

        ' All four annotation collections are searched case-insensitively. This differs from the
        ' ordinal matching used for catalog dimension keys.
        Dim dimension = result.Annotations.Dimensions.FirstOrDefault(
            Function(intent) intent.AnnotationId.Equals(
                annotationId, StringComparison.OrdinalIgnoreCase))
        Dim leader = result.Annotations.Leaders.FirstOrDefault(
            Function(intent) intent.AnnotationId.Equals(
                annotationId, StringComparison.OrdinalIgnoreCase))
        Dim level = result.Annotations.LevelMarks.FirstOrDefault(
            Function(intent) intent.AnnotationId.Equals(
                annotationId, StringComparison.OrdinalIgnoreCase))
        Dim freeText = result.Annotations.FreeTexts.FirstOrDefault(
            Function(intent) intent.AnnotationId.Equals(
                annotationId, StringComparison.OrdinalIgnoreCase))
        ' Only a completely unknown ID raises KeyNotFoundException. A known ID that failed
        ' resolution fails later with InvalidOperationException.
        If dimension Is Nothing AndAlso
           leader Is Nothing AndAlso
           level Is Nothing AndAlso
           freeText Is Nothing Then
            Throw New Collections.Generic.KeyNotFoundException(
                "Аннотация «" & annotationId & "» отсутствует в результате листа.")
        End If

        Dim source = result.Document
        Dim ink = New SheetDocument(
            source.Style, source.TitleFields, source.RenderSpec)
        Try
            CopyDragLayout(source, ink)

            ' If the same ID appears in several collections, a dimension takes precedence, then a
            ' leader, then a level mark, then free text.
            If dimension IsNot Nothing Then
                ' The view must accept manual annotations and have both bounds and an origin,
                ' because DragLayout rebuilds positions from those two maps.
                EnsureDragViewAvailable(result.Settings, source, dimension.ViewId, dimension.View)
                Dim resolved = result.AnnotationResolution.Dimensions.FirstOrDefault(
                    Function(item) item.Intent.AnnotationId.Equals(
                        annotationId, StringComparison.OrdinalIgnoreCase))
                If resolved Is Nothing Then Throw UnresolvedDragAnnotation(annotationId)
                ' Only the manual offset changes; every other intent field is copied unchanged.
                Dim movedIntent = New ProjectionLinearDimensionIntent(
                    dimension.AnnotationId,
                    dimension.ViewId,
                    dimension.View,
                    dimension.FirstFeature,
                    dimension.SecondFeature,
                    OffsetBy(dimension.PaperManualOffset, delta),
                    dimension.TextOverride,
                    dimension.FirstWitness,
                    dimension.SecondWitness)
                ' The already resolved points and measured length are reused, so the drag preview
                ' does no feature resolution of its own.
                AddProjectionDimension(
                    ink,
                    New ResolvedProjectionLinearDimension(
                        movedIntent,
                        resolved.FirstLocalPoint,
                        resolved.SecondLocalPoint,
                        resolved.FirstProjectedPoint,
                        resolved.SecondProjectedPoint,
                        resolved.MeasuredMetres),
                    result.Settings,
                    DragLayout(source, result.Settings),
                    result.Annotations.ShowAutomaticDimensions)
            ElseIf leader IsNot Nothing Then
                EnsureDragViewAvailable(result.Settings, source, leader.ViewId, leader.View)
                Dim resolved = result.AnnotationResolution.Leaders.FirstOrDefault(
                    Function(item) item.Intent.AnnotationId.Equals(
                        annotationId, StringComparison.OrdinalIgnoreCase))
                If resolved Is Nothing Then Throw UnresolvedDragAnnotation(annotationId)
                Dim movedIntent = New ProjectionLeaderIntent(
                    leader.AnnotationId,
                    leader.ViewId,
                    leader.View,
                    leader.AnchorFeature,
                    OffsetBy(leader.PaperManualOffset, delta),
                    leader.Text,
                    leader.AnchorWitness)
                ' The leader's anchors come from the resolution, and only its offset text position
                ' shifts.
                AddProjectionLeader(
                    ink,
                    New ResolvedProjectionLeader(
                        movedIntent, resolved.LocalAnchor, resolved.ProjectedAnchor),
                    result.Settings,
                    DragLayout(source, result.Settings),
                    New List(Of String)())
            ElseIf level IsNot Nothing Then
                EnsureDragViewAvailable(result.Settings, source, level.ViewId, level.View)
                Dim resolved = result.AnnotationResolution.LevelMarks.FirstOrDefault(
                    Function(item) item.Intent.AnnotationId.Equals(
                        annotationId, StringComparison.OrdinalIgnoreCase))
                If resolved Is Nothing Then Throw UnresolvedDragAnnotation(annotationId)
                Dim movedIntent = New ProjectionLevelMarkIntent(
                    level.AnnotationId,
                    level.ViewId,
                    level.View,
                    level.BindingId,
                    level.AnchorWitness,
                    OffsetBy(level.PaperManualOffset, delta),
                    level.DatumMode,
                    level.DatumElevationMetres)
                ' The resolved world elevation is passed through, so the mark's text does not
                ' change during a drag.
                AddProjectionLevelMark(
                    ink,
                    New ResolvedProjectionLevelMark(
                        movedIntent,
                        resolved.LocalAnchor,
                        resolved.ProjectedAnchor,
                        resolved.WorldElevationMetres),
                    result.Settings,
                    DragLayout(source, result.Settings))
            Else
                ' Free text has no view, so no view check is done, and its top-left corner is
                ' shifted directly. Reaching this branch means freeText was found, because the
                ' earlier check rejects IDs matched by none of the four lookups.
                AddProjectionFreeText(
                    ink,
                    New ProjectionFreeTextIntent(
                        freeText.AnnotationId,
                        freeText.Text,
                        OffsetBy(freeText.PaperTopLeft, delta)))
            End If

            Return ink
        Catch
            ink.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Copies the source's view layouts so the ink shares the sheet's coordinate frame and can be
    ''' drawn over it.
    ''' </summary>
    Private Shared Sub CopyDragLayout(
        ByVal source As SheetDocument,
        ByVal target As SheetDocument)
        source.CopyViewLayoutsTo(target, False)
    End Sub

    ''' <summary>
    ''' Rebuilds a ProjectionLayout from the origins and bounds recorded on the document for each
    ''' configured view. A view missing from either map is left without that value.
    ''' </summary>
    Private Shared Function DragLayout(
        ByVal document As SheetDocument,
        ByVal settings As ProjectionDrawingSettings) As ProjectionLayout

        Dim layout = New ProjectionLayout()
        Dim origin As PaperPoint2 = Nothing
        Dim bounds As System.Drawing.RectangleF
        For Each view In settings.Views
            If document.ViewOriginsById.TryGetValue(view.ViewId, origin) Then
                layout.SetViewOrigin(view.ViewId, view.View, origin)
            End If
            If document.ViewBoundsById.TryGetValue(view.ViewId, bounds) Then
                layout.SetViewBounds(view.ViewId, view.View, bounds)
            End If
        Next
        Return layout
    End Function

    Private Shared Sub EnsureDragViewAvailable(
        ByVal settings As ProjectionDrawingSettings,
        ByVal document As SheetDocument,
        ByVal viewId As String,
        ByVal view As ProjectionKind)

        ' All three conditions must hold; otherwise the annotation's view is treated as not shown
        ' as a normal view on this sheet.
        If Not ViewSupportsManualAnnotations(settings, viewId) OrElse
           Not document.ViewBoundsById.ContainsKey(viewId) OrElse
           Not document.ViewOriginsById.ContainsKey(viewId) Then
            Throw New InvalidOperationException(
                "Аннотация недоступна в обычном виде текущего листа.")
        End If
    End Sub

    ''' <summary>
    ''' Adds the two points component by component. For example, (2, 5) offset by (1, -3) gives (3,
    ''' 2).
    ''' </summary>
    Private Shared Function OffsetBy(
        ByVal value As PaperPoint2,
        ByVal delta As PaperPoint2) As PaperPoint2

        Return New PaperPoint2(value.X + delta.X, value.Y + delta.Y)
    End Function

    ''' <summary>
    ''' Returns the exception instead of throwing it, so call sites can write Throw
    ''' UnresolvedDragAnnotation(...) inline.
    ''' </summary>
    Private Shared Function UnresolvedDragAnnotation(
        ByVal annotationId As String) As InvalidOperationException

        Return New InvalidOperationException(
            "Аннотация «" & annotationId &
            "» не разрешена в текущем результате листа.")
    End Function

    ''' <summary>
    ''' Draws the resolved manual annotations onto the sheet and records resolution issues both as
    ''' sheet warnings and as deduplicated quality notes.
    ''' </summary>
    Private Sub AddProjectionAnnotations(
        ByVal document As SheetDocument,
        ByVal resolution As ProjectionAnnotationResolution,
        ByVal settings As ProjectionDrawingSettings,
        ByVal layout As ProjectionLayout,
        ByVal annotations As ProjectionAnnotationDocument,
        ByVal dimensionCatalog As ProjectionDimensionDescriptorCatalog,
        ByVal qualityNotes As IList(Of String))

        If resolution Is Nothing Then Throw New ArgumentNullException("resolution")
        If annotations Is Nothing Then Throw New ArgumentNullException("annotations")
        If dimensionCatalog Is Nothing Then Throw New ArgumentNullException("dimensionCatalog")

        For Each issue In resolution.Issues
            Dim note = "Аннотация «" & issue.AnnotationId & "»: " & issue.Message
            AddWarning(document, note)
            ' The sheet warning is added for every issue, but a note text already in qualityNotes
            ' is not added a second time.
            If Not qualityNotes.Contains(note) Then qualityNotes.Add(note)
        Next

        ' Manual dimensions are drawn from their "user:"-prefixed catalog entries, not from the
        ' resolution. They therefore share placement logic with drag previews, and an entry that
        ' is missing or unavailable is skipped without a warning.
        For Each dimension In resolution.Dimensions
            If Not ViewSupportsManualAnnotations(settings, dimension.Intent.ViewId) Then
                Continue For
            End If
            Dim entry As ProjectionDimensionCatalogEntry = Nothing
            If dimensionCatalog.TryGet("user:" & dimension.Intent.AnnotationId, entry) AndAlso
               entry.IsAvailable Then
                AddCatalogDimension(document, entry)
            End If
        Next

        ' Leaders on views without manual annotation support are skipped silently, unlike level
        ' marks.
        For Each leader In resolution.Leaders
            If ViewSupportsManualAnnotations(settings, leader.Intent.ViewId) Then
                AddProjectionLeader(document, leader, settings, layout, qualityNotes)
            End If
        Next

        For Each mark In resolution.LevelMarks
            If Not ViewSupportsManualAnnotations(settings, mark.Intent.ViewId) Then
                ' A view that is enabled yet does not accept manual annotations is reported as
                ' used as a section; otherwise it is reported as disabled.
                Dim reason = If(settings.ViewSettings(mark.Intent.ViewId).Enabled,
                                "вид используется как сечение.",
                                "вид отключён.")
                Dim note = "Отметка уровня «" & mark.Intent.AnnotationId &
                    "» не отображена: " & reason
                AddWarning(document, note)
                If Not qualityNotes.Contains(note) Then qualityNotes.Add(note)
                Continue For
            End If
            AddProjectionLevelMark(document, mark, settings, layout)
        Next

        ' Free texts come from the annotation document, not the resolution, and are drawn without
        ' any view check.
        For Each freeText In annotations.FreeTexts
            AddProjectionFreeText(document, freeText)
        Next
    End Sub

    ''' <summary>
    ''' Builds the catalog keyed ordinally by dimension key. Automatic entries are added first, then
    ''' manual ones, and finally groups are resolved over the combined set. Because entries are
    ''' added with Dictionary.Add, a manual key that collides with an automatic one throws.
    ''' </summary>
    Private Function CreateDimensionCatalog(
        ByVal document As SheetDocument,
        ByVal resolution As ProjectionAnnotationResolution,
        ByVal settings As ProjectionDrawingSettings,
        ByVal bounds As LocalBounds,
        ByVal layout As ProjectionLayout,
        ByVal viewGeometry As ProjectionViewGeometryCatalog,
        ByVal annotations As ProjectionAnnotationDocument) _
        As ProjectionDimensionDescriptorCatalog

        Dim entries = New Dictionary(Of String, ProjectionDimensionCatalogEntry)(
            StringComparer.Ordinal)
        Dim automaticOffsets = New Dictionary(Of String, PaperPoint2)(
            StringComparer.Ordinal)
        ' Saved automatic offsets are keyed by dimension key. A duplicate key in the annotation
        ' document makes Add throw ArgumentException.
        For Each offset In annotations.AutomaticDimensionOffsets
            automaticOffsets.Add(offset.DimensionKey, offset.PaperManualOffset)
        Next
        AddAutomaticDimensionEntries(
            entries,
            automaticOffsets,
            document,
            settings,
            bounds,
            layout,
            viewGeometry,
            annotations.ShowAutomaticDimensions)
        AddManualDimensionEntries(
            entries, document, resolution, settings, layout, annotations)
        ResolveDimensionGroups(entries, annotations.DimensionGroups)

        Return New ProjectionDimensionDescriptorCatalog(entries.Values)
    End Function

    ''' <summary>
    ''' Computes up to six overall-size placements and then always adds all six automatic entries. A
    ''' placement that could not be computed stays Nothing.
    ''' </summary>
    Private Sub AddAutomaticDimensionEntries(
        ByVal entries As IDictionary(Of String, ProjectionDimensionCatalogEntry),
        ByVal automaticOffsets As IDictionary(Of String, PaperPoint2),
        ByVal document As SheetDocument,
        ByVal settings As ProjectionDrawingSettings,
        ByVal bounds As LocalBounds,
        ByVal layout As ProjectionLayout,
        ByVal viewGeometry As ProjectionViewGeometryCatalog,
        ByVal showAutomaticDimensions As Boolean)

        Dim planX As ProjectionDimensionPlacement = Nothing
        Dim planY As ProjectionDimensionPlacement = Nothing
        Dim partX As ProjectionDimensionPlacement = Nothing
        Dim partZ As ProjectionDimensionPlacement = Nothing
        Dim pictureTopX As ProjectionDimensionPlacement = Nothing
        Dim pictureTopY As ProjectionDimensionPlacement = Nothing

        ' Bridge plans measure only the top view, and only when automatic dimensions are shown,
        ' the top view renders as a normal view and its layout has bounds.
        If showAutomaticDimensions AndAlso
           settings.Kind = ProjectionDrawingKind.BridgePlan AndAlso
           ViewRendersNormal(settings, ProjectionKind.Top) AndAlso
           layout.TopHasBounds Then

            Dim topGeometry = viewGeometry(ProjectionKind.Top)
            Dim planMinX As Double
            Dim planMaxX As Double
            Dim planMinY As Double
            Dim planMaxY As Double
            Dim useBoundingBox = TryViewCoordinateBounds(
                bounds,
                topGeometry,
                planMinX,
                planMaxX,
                planMinY,
                planMaxY)
            Dim topFootprint As Drawing.RectangleF
            ' With plan composition, the footprint is the coordinate bounds projected through the
            ' top origin and the effective scale. Otherwise it is the top view's paper bounds.
            If useBoundingBox Then
                If topGeometry.PlanComposition IsNot Nothing Then
                    topFootprint = ProjectionPaperBounds(
                        planMinX,
                        planMaxX,
                        planMinY,
                        planMaxY,
                        layout.TopOrigin,
                        EffectiveViewScale(settings, ProjectionKind.Top))
                Else
                    topFootprint = layout.TopPaperBounds
                End If
            End If
            If useBoundingBox Then
                ' The X dimension sits above the higher of the footprint top and the view top, by
                ' the style's horizontal offset. A footprint that extends beyond the view
                ' therefore does not overlap its dimension line.
                planX = CreateDimensionPlacement(
                    ProjectionDimensionOrientation.Horizontal,
                    New PaperPoint2(topFootprint.Left, topFootprint.Top),
                    New PaperPoint2(topFootprint.Right, topFootprint.Top),
                    Millimetres(planMaxX - planMinX),
                    ProjectionDimensionEmitterPolicy.BasicAutomatic,
                    Math.Min(topFootprint.Top,
                    layout.TopPaperBounds.Top) - settings.Style.HorizontalDimensionOffsetMm,
                    AutomaticDimensionOffset(automaticOffsets, "gabarit-plan-x"))
                ' The Y dimension sits right of the further of the two right edges, by the style's
                ' vertical offset.
                planY = CreateDimensionPlacement(
                    ProjectionDimensionOrientation.Vertical,
                    New PaperPoint2(topFootprint.Right, topFootprint.Top),
                    New PaperPoint2(topFootprint.Right, topFootprint.Bottom),
                    Millimetres(planMaxY - planMinY),
                    ProjectionDimensionEmitterPolicy.BasicAutomatic,
                    Math.Max(topFootprint.Right,
                    layout.TopPaperBounds.Right) + settings.Style.VerticalDimensionOffsetMm,
                    AutomaticDimensionOffset(automaticOffsets, "gabarit-plan-y"))
            End If
        ElseIf showAutomaticDimensions AndAlso
               settings.Kind <> ProjectionDrawingKind.BridgePlan Then
            If ViewRendersNormal(settings, ProjectionKind.Front) AndAlso
               layout.FrontHasBounds Then
                Dim horizontalMinimum As Double
                Dim horizontalMaximum As Double
                Dim verticalMinimum As Double
                Dim verticalMaximum As Double
                If TryViewCoordinateBounds(
                    bounds,
                    viewGeometry(ProjectionKind.Front),
                    horizontalMinimum,
                    horizontalMaximum,
                    verticalMinimum,
                    verticalMaximum) Then
                    Dim footprint = layout.FrontPaperBounds
                    partX = CreateDimensionPlacement(
                        ProjectionDimensionOrientation.Horizontal,
                        New PaperPoint2(footprint.Left, footprint.Top),
                        New PaperPoint2(footprint.Right, footprint.Top),
                        Millimetres(horizontalMaximum - horizontalMinimum),
                        ProjectionDimensionEmitterPolicy.BasicAutomatic,
                        footprint.Top - settings.Style.HorizontalDimensionOffsetMm,
                        AutomaticDimensionOffset(automaticOffsets, "gabarit-part-x"))
                    ' The Z dimension runs down the front footprint's left edge, with its baseline
                    ' to the left of it.
                    partZ = CreateDimensionPlacement(
                        ProjectionDimensionOrientation.Vertical,
                        New PaperPoint2(footprint.Left, footprint.Top),
                        New PaperPoint2(footprint.Left, footprint.Bottom),
                        Millimetres(verticalMaximum - verticalMinimum),
                        ProjectionDimensionEmitterPolicy.BasicAutomatic,
                        footprint.Left - settings.Style.VerticalDimensionOffsetMm,
                        AutomaticDimensionOffset(automaticOffsets, "gabarit-part-z"))
                End If
            End If

            If ViewRendersNormal(settings, ProjectionKind.Top) AndAlso
               layout.TopHasBounds Then
                Dim horizontalMinimum As Double
                Dim horizontalMaximum As Double
                Dim verticalMinimum As Double
                Dim verticalMaximum As Double
                If TryViewCoordinateBounds(
                    bounds,
                    viewGeometry(ProjectionKind.Top),
                    horizontalMinimum,
                    horizontalMaximum,
                    verticalMinimum,
                    verticalMaximum) Then
                    Dim topFootprint = layout.TopPaperBounds
                    ' The top view gets its own horizontal size only when the front view does not
                    ' render, since the front view already carries one horizontal size. The top
                    ' view's vertical size is always added.
                    If Not ViewRendersNormal(settings, ProjectionKind.Front) Then
                        pictureTopX = CreateDimensionPlacement(
                            ProjectionDimensionOrientation.Horizontal,
                            New PaperPoint2(topFootprint.Left, topFootprint.Top),
                            New PaperPoint2(topFootprint.Right, topFootprint.Top),
                            Millimetres(horizontalMaximum - horizontalMinimum),
                            ProjectionDimensionEmitterPolicy.BasicAutomatic,
                            topFootprint.Top - settings.Style.HorizontalDimensionOffsetMm,
                            AutomaticDimensionOffset(automaticOffsets, "gabarit-part-top-x"))
                    End If
                    pictureTopY = CreateDimensionPlacement(
                        ProjectionDimensionOrientation.Vertical,
                        New PaperPoint2(topFootprint.Right, topFootprint.Top),
                        New PaperPoint2(topFootprint.Right, topFootprint.Bottom),
                        Millimetres(verticalMaximum - verticalMinimum),
                        ProjectionDimensionEmitterPolicy.BasicAutomatic,
                        topFootprint.Right + settings.Style.VerticalDimensionOffsetMm,
                        AutomaticDimensionOffset(automaticOffsets, "gabarit-part-y"))
                End If
            End If
        End If

        ' All six keys are always added, even with a Nothing placement, so lookups by these keys
        ' always find an entry; availability is left to the entry itself.
        AddAutomaticDimensionEntry(
            entries,
            automaticOffsets,
            "gabarit-plan-x",
            ProjectionKind.Top,
            ProjectionDimensionOrientation.Horizontal,
            planX)
        AddAutomaticDimensionEntry(
            entries,
            automaticOffsets,
            "gabarit-plan-y",
            ProjectionKind.Top,
            ProjectionDimensionOrientation.Vertical,
            planY)
        AddAutomaticDimensionEntry(
            entries,
            automaticOffsets,
            "gabarit-part-x",
            ProjectionKind.Front,
            ProjectionDimensionOrientation.Horizontal,
            partX)
        AddAutomaticDimensionEntry(
            entries,
            automaticOffsets,
            "gabarit-part-z",
            ProjectionKind.Front,
            ProjectionDimensionOrientation.Vertical,
            partZ)
        AddAutomaticDimensionEntry(
            entries,
            automaticOffsets,
            "gabarit-part-top-x",
            ProjectionKind.Top,
            ProjectionDimensionOrientation.Horizontal,
            pictureTopX)
        AddAutomaticDimensionEntry(
            entries,
            automaticOffsets,
            "gabarit-part-y",
            ProjectionKind.Top,
            ProjectionDimensionOrientation.Vertical,
            pictureTopY)
    End Sub

    ''' <summary>
    ''' Automatic entries are marked automatic and store the saved offset for their key, the same
    ''' value already passed into the placement, so later drags start from the stored offset.
    ''' </summary>
    Private Shared Sub AddAutomaticDimensionEntry(
        ByVal entries As IDictionary(Of String, ProjectionDimensionCatalogEntry),
        ByVal automaticOffsets As IDictionary(Of String, PaperPoint2),
        ByVal dimensionKey As String,
        ByVal view As ProjectionKind,
        ByVal orientation As ProjectionDimensionOrientation,
        ByVal placement As ProjectionDimensionPlacement)

        entries.Add(
            dimensionKey,
            New ProjectionDimensionCatalogEntry(
                dimensionKey,
                view,
                orientation,
                True,
                AutomaticDimensionOffset(automaticOffsets, dimensionKey),
                placement))
    End Sub

End Class
End Namespace
