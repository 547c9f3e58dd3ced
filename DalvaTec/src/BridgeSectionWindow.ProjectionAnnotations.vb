' Deletes annotations from the draft projection annotation document and shifts their paper
' placement. Each edit reads the current Draft, builds a replacement ProjectionAnnotationDocument,
' and passes it to AdoptDraft along with the annotation id to keep as current. Manual dimensions
' are addressed as "user:" plus their annotation id. A dimension that belongs to a group is edited
' through that group, so all its members regroup or move together. Edits that need the dimension
' catalog get it from CurrentDimensionCatalog and dispose any non-null candidate once the new
' document is built.
Imports DalvaTec.DrawingCore

Partial Friend NotInheritable Class ProjectionAnnotationWorkspace

    ''' <summary>
    ''' Returns False without touching the draft when the id is null, empty or matches no
    ''' annotation. Otherwise it rebuilds the draft without that id and returns True.
    ''' </summary>
    Friend Function DeleteAnnotation(annotationId As String) As Boolean
        ThrowIfUnavailable()
        If String.IsNullOrEmpty(annotationId) Then
            Return False
        End If

        Dim hasDimension = Draft.Dimensions.Any(Function(item) item.AnnotationId = annotationId)
        Dim hasLeader = Draft.Leaders.Any(Function(item) item.AnnotationId = annotationId)
        Dim hasLevelMark = Draft.LevelMarks.Any(Function(item) item.AnnotationId = annotationId)
        Dim hasFreeText = Draft.FreeTexts.Any(Function(item) item.AnnotationId = annotationId)
        If Not hasDimension AndAlso Not hasLeader AndAlso Not hasLevelMark AndAlso
           Not hasFreeText Then
            Return False
        End If
        ' Only a dimension can be a group member, and groups key members as "user:" plus the
        ' annotation id. A leader, level mark or free text therefore always takes the plain path
        ' further down.
        Dim group = If(
            hasDimension,
            GroupForDimensionKey("user:" & annotationId),
            Nothing)

        If group IsNot Nothing Then
            ThrowIfProjectionPickActive()

            ' The candidate is disposed in Finally whether or not the catalog work throws.
            ' nextDocument is read only after the Try completes, so it is always assigned by then.
            Dim candidate As IProjectionAnnotationWorkspaceCandidate = Nothing
            Dim nextDocument As ProjectionAnnotationDocument
            Dim draftPrimaryAnnotationId As String
            Try
                Dim catalog = CurrentDimensionCatalog(candidate)
                ' Offsets of every group member are materialized before the removal, so the
                ' remaining members keep their current paper positions in the new document.
                Dim offsets = MaterializedOffsets(group.MemberDimensionKeys, catalog)
                Dim nextGroup = GroupAfterMemberRemoval(
                    group,
                    "user:" & annotationId,
                    catalog)
                Dim remainingDimensions = Draft.Dimensions.Where(
                    Function(item) item.AnnotationId <> annotationId).ToArray()
                ' The old group is dropped by reference. The reduced group from
                ' GroupAfterMemberRemoval takes its place, or no group remains when that call
                ' returns Nothing.
                Dim remainingGroups = Draft.DimensionGroups.Where(
                    Function(value) value IsNot group).ToList()
                If nextGroup IsNot Nothing Then
                    remainingGroups.Add(nextGroup)
                End If
                nextDocument = CreateDocumentWithDimensionState(
                    remainingDimensions,
                    offsets,
                    remainingGroups,
                    True)
            Finally
                If candidate IsNot Nothing Then
                    candidate.Dispose()
                End If
            End Try
            ' The new current annotation is the ordinally smallest remaining id. For example,
            ' "b2", "a1" and "A1" give "A1", because uppercase code units sort first. With no
            ' annotations left it is Nothing.
            draftPrimaryAnnotationId =
                nextDocument.Dimensions.Select(Function(item) item.AnnotationId).Concat(
                    nextDocument.Leaders.Select(Function(item) item.AnnotationId)).Concat(
                    nextDocument.LevelMarks.Select(Function(item) item.AnnotationId)).Concat(
                    nextDocument.FreeTexts.Select(Function(item) item.AnnotationId)).OrderBy(
                    Function(value) value,
                    StringComparer.Ordinal).FirstOrDefault()

            AdoptDraft(
                nextDocument,
                draftPrimaryAnnotationId)

            Return True
        End If

        Dim nextDimensions = Draft.Dimensions.Where(
            Function(item) item.AnnotationId <> annotationId).ToList()
        Dim nextLeaders = Draft.Leaders.Where(
            Function(item) item.AnnotationId <> annotationId).ToList()
        Dim nextLevelMarks = Draft.LevelMarks.Where(
            Function(item) item.AnnotationId <> annotationId).ToList()
        Dim nextFreeTexts = Draft.FreeTexts.Where(
            Function(item) item.AnnotationId <> annotationId).ToList()
        ' Bindings are pruned to those still referenced by dimensions, leaders and level marks.
        ' Free texts are not passed, so they never keep a binding alive.
        Dim nextBindings = CollectUsedBindings(
            Draft.Bindings,
            nextDimensions,
            nextLeaders,
            nextLevelMarks)
        ' Automatic offsets, groups and automatic-dimension visibility carry over unchanged, since
        ' removing an ungrouped annotation does not affect them.
        Dim document = New ProjectionAnnotationDocument(
            nextBindings,
            nextDimensions,
            nextLeaders,
            nextLevelMarks,
            nextFreeTexts,
            Draft.AutomaticDimensionOffsets,
            Draft.DimensionGroups,
            Draft.ShowAutomaticDimensions)
        Dim primaryAnnotationId = nextDimensions.Select(
            Function(item) item.AnnotationId).Concat(
            nextLeaders.Select(Function(item) item.AnnotationId)).Concat(
            nextLevelMarks.Select(Function(item) item.AnnotationId)).Concat(
            nextFreeTexts.Select(Function(item) item.AnnotationId)).OrderBy(
            Function(value) value,
            StringComparer.Ordinal).FirstOrDefault()

        AdoptDraft(
            document,
            primaryAnnotationId)

        Return True
    End Function

    ''' <summary>
    ''' Searches dimensions, leaders, level marks and free texts in that order, and only the first
    ''' match receives the shift. An id found in none of them is ignored without error.
    ''' </summary>
    Friend Sub ApplyCanvasOffset(
            annotationId As String,
            delta As PaperPoint2)
        ThrowIfUnavailable()
        Dim dimension = Draft.Dimensions.FirstOrDefault(
            Function(item) item.AnnotationId = annotationId)

        If dimension IsNot Nothing Then
            ' A grouped dimension goes through ApplyDimensionOffset, so every member of its group
            ' moves by the same delta, not just this one.
            If GroupForDimensionKey("user:" & annotationId) IsNot Nothing Then
                ApplyDimensionOffset(
                    "user:" & annotationId,
                    delta)
                Return
            End If

            ' The manual offset is shifted and all other fields are passed back unchanged. For
            ' example, an offset of (5, -2) with a delta of (1.5, 3) becomes (6.5, 1).
            ApplyLinearDimensionFieldsById(
                annotationId,
                dimension.ViewId,
                dimension.View,
                dimension.FirstFeature.Axis,
                BindingReference(dimension.FirstFeature.BindingId),
                dimension.FirstFeature.Extremum,
                BindingReference(dimension.SecondFeature.BindingId),
                dimension.SecondFeature.Extremum,
                New PaperPoint2(
                    dimension.PaperManualOffset.X + delta.X,
                    dimension.PaperManualOffset.Y + delta.Y),
                dimension.TextOverride)

            Return
        End If

        Dim leader = Draft.Leaders.FirstOrDefault(
            Function(item) item.AnnotationId = annotationId)

        If leader IsNot Nothing Then
            ApplyLeaderFieldsById(
                annotationId,
                leader.ViewId,
                leader.View,
                BindingReference(leader.AnchorFeature.BindingId),
                leader.AnchorFeature.Axis,
                leader.AnchorFeature.Extremum,
                New PaperPoint2(
                    leader.PaperManualOffset.X + delta.X,
                    leader.PaperManualOffset.Y + delta.Y),
                leader.Text)

            Return
        End If

        Dim levelMark = Draft.LevelMarks.FirstOrDefault(
            Function(item) item.AnnotationId = annotationId)

        If levelMark IsNot Nothing Then
            ApplyLevelMarkFieldsById(
                annotationId,
                levelMark.ViewId,
                levelMark.View,
                New PaperPoint2(
                    levelMark.PaperManualOffset.X + delta.X,
                    levelMark.PaperManualOffset.Y + delta.Y),
                levelMark.DatumMode,
                levelMark.DatumElevationMetres)

            Return
        End If

        Dim freeText = Draft.FreeTexts.FirstOrDefault(
            Function(item) item.AnnotationId = annotationId)

        ' Free text has no manual offset, so its top-left corner itself moves by the delta.
        If freeText IsNot Nothing Then
            ApplyFreeTextFields(
                annotationId,
                freeText.Text,
                New PaperPoint2(
                    freeText.PaperTopLeft.X + delta.X,
                    freeText.PaperTopLeft.Y + delta.Y))
        End If
    End Sub

    ''' <summary>
    ''' Returns False when nothing changes: a zero delta, or a manual key whose dimension is no
    ''' longer in the draft. Throws when the key or delta is invalid, or when the dimension cannot
    ''' be placed on the current sheet.
    ''' </summary>
    Friend Function ApplyDimensionOffset(
            dimensionKey As String,
            delta As PaperPoint2) As Boolean
        ThrowIfUnavailable()
        ProjectionAnnotationValidation.DimensionKey(
            dimensionKey,
            NameOf(dimensionKey))
        If delta Is Nothing Then
            Throw New ArgumentNullException(NameOf(delta))
        End If

        If delta.X = 0.0R AndAlso delta.Y = 0.0R Then
            Return False
        End If

        ' A non-null id means the key names a manual dimension. Nothing means an automatic key,
        ' which is checked against the catalog further down.
        Dim annotationId = ProjectionAnnotationValidation.ManualDimensionId(
            dimensionKey,
            NameOf(dimensionKey))
        Dim dimension As ProjectionLinearDimensionIntent = Nothing

        If annotationId IsNot Nothing Then
            dimension = Draft.Dimensions.FirstOrDefault(
                Function(item) item.AnnotationId = annotationId)

            If dimension Is Nothing Then
                Return False
            End If
        End If

        ' This check sits after the no-op returns, so calls that change nothing do not fail while
        ' a projection pick is active.
        ThrowIfProjectionPickActive()

        Dim group = GroupForDimensionKey(dimensionKey)

        If group Is Nothing AndAlso dimension IsNot Nothing Then
            ApplyLinearDimensionFieldsById(
                annotationId,
                dimension.ViewId,
                dimension.View,
                dimension.FirstFeature.Axis,
                BindingReference(dimension.FirstFeature.BindingId),
                dimension.FirstFeature.Extremum,
                BindingReference(dimension.SecondFeature.BindingId),
                dimension.SecondFeature.Extremum,
                AddPaperPoints(
                    dimension.PaperManualOffset,
                    delta),
                dimension.TextOverride)

            Return True
        End If

        ' An ungrouped automatic dimension can only be moved while automatic dimensions are shown.
        ' A grouped key skips this check and is validated through its group's anchor instead.
        If group Is Nothing AndAlso Not Draft.ShowAutomaticDimensions Then
            Throw New InvalidOperationException(
                "Автоматический размер недоступен на текущем листе.")
        End If

        Dim candidate As IProjectionAnnotationWorkspaceCandidate = Nothing
        Dim nextDocument As ProjectionAnnotationDocument
        Try
            Dim catalog = CurrentDimensionCatalog(candidate)
            If group IsNot Nothing Then
                Dim anchor As ProjectionDimensionCatalogEntry = Nothing
                If Not catalog.TryGet(group.AnchorDimensionKey, anchor) OrElse
                   Not anchor.IsAvailable Then
                    Throw New InvalidOperationException(
                        "Якорный размер группы недоступен на текущем листе.")
                End If

                ' Every member's current offset is materialized and shifted by the same delta,
                ' which keeps their relative layout. For example, members at (0, 10) and (0, 20)
                ' with a delta of (2, 0) end at (2, 10) and (2, 20).
                Dim offsets = MaterializedOffsets(
                    group.MemberDimensionKeys,
                    catalog)
                For Each key In group.MemberDimensionKeys
                    offsets(key) = AddPaperPoints(
                        offsets(key),
                        delta)
                Next

                nextDocument = CreateDocumentWithDimensionState(
                    Draft.Dimensions,
                    offsets,
                    Draft.DimensionGroups,
                    False)
            Else
                Dim automatic As ProjectionDimensionCatalogEntry = Nothing
                If Not catalog.TryGet(dimensionKey, automatic) OrElse
                   Not automatic.IsAvailable Then
                    Throw New InvalidOperationException(
                        "Автоматический размер недоступен на текущем листе.")
                End If

                ' Only this key gets an entry, starting from the offset the catalog already
                ' resolved for it. The shift is therefore relative to where the dimension is drawn
                ' now.
                Dim offsets As New Dictionary(Of String, PaperPoint2)(
                    StringComparer.Ordinal) From {
                        {dimensionKey, AddPaperPoints(automatic.Placement.ResolvedPaperManualOffset, delta)}
                    }
                nextDocument = CreateDocumentWithDimensionState(
                    Draft.Dimensions,
                    offsets,
                    Draft.DimensionGroups,
                    False)
            End If
        Finally
            If candidate IsNot Nothing Then
                candidate.Dispose()
            End If
        End Try
        ' CurrentAnnotationId is passed, so moving a dimension leaves the current annotation
        ' unchanged.
        AdoptDraft(
            nextDocument,
            CurrentAnnotationId)

        Return True
    End Function

    ''' <summary>
    ''' Component-wise sum with no null checks, so callers must supply both points. For example, (1,
    ''' 2) plus (3, -1) gives (4, 1).
    ''' </summary>
    Private Shared Function AddPaperPoints(
            first As PaperPoint2,
            second As PaperPoint2) As PaperPoint2
        Return New PaperPoint2(
            first.X + second.X,
            first.Y + second.Y)
    End Function

End Class
