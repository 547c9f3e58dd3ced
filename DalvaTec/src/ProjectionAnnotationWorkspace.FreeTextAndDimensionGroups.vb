' Edits level marks, free texts and dimension alignment groups on the annotation Draft. No edit
' changes the Draft in place: each one builds a new ProjectionAnnotationDocument in which only the
' affected collection is replaced, then hands it to AdoptDraft. Items are found by ordinal
' identifier comparison. An item is replaced by filtering its id out of the list and appending the
' new intent, so an edited item moves to the end of its list. Group edits validate the request and
' check it against the Draft and other groups. They refuse to run while a point pick is in
' progress. They then read a dimension catalog through a candidate, which is disposed in a Finally
' block before the new document is adopted.
Imports DalvaTec.DrawingCore

Partial Friend NotInheritable Class ProjectionAnnotationWorkspace
    Implements IDisposable

    ''' <summary>
    ''' Changes only the placement fields of an existing level mark: view, offset and datum. Its
    ''' binding and anchor witness are carried over unchanged. Throws KeyNotFoundException when no
    ''' mark has this id.
    ''' </summary>
    Friend Function ApplyLevelMarkFieldsById(
            annotationId As String,
            viewId As String,
            view As ProjectionKind,
            offset As PaperPoint2,
            datumMode As ProjectionLevelDatumMode,
            datumElevationMetres As Double) As String
        ThrowIfUnavailable()
        Dim levelMark = Draft.LevelMarks.FirstOrDefault(Function(intent) String.Equals(intent.AnnotationId, annotationId, StringComparison.Ordinal))
        If levelMark Is Nothing Then Throw New KeyNotFoundException("Отметка уровня не найдена.")
        ' The anchor is not picked again here, so the retained witness must already suit the
        ' target view. For example, a section-contour anchor cannot move into an ordinary view.
        EnsureRetainedWitnessesCompatibleWithTarget(viewId, view, levelMark.AnchorWitness)
        Return ReplaceLevelMark(levelMark.AnnotationId, viewId, view, BindingReference(levelMark.BindingId), levelMark.AnchorWitness, offset, datumMode, datumElevationMetres)
    End Function

    ''' <summary>
    ''' Creates or overwrites a level mark. A Nothing annotationId means create: it gets a new GUID
    ''' in "N" format (32 hex digits, no hyphens), and that id is returned.
    ''' </summary>
    Private Function ReplaceLevelMark(
            annotationId As String,
            viewId As String,
            view As ProjectionKind,
            reference As SourceElementReference,
            anchorWitness As ProjectionAnchorWitness,
            offset As PaperPoint2,
            datumMode As ProjectionLevelDatumMode,
            datumElevationMetres As Double) As String
        ThrowIfUnavailable()
        If reference Is Nothing Then Throw New ArgumentNullException(NameOf(reference))
        If anchorWitness Is Nothing Then Throw New ArgumentNullException(NameOf(anchorWitness))
        If offset Is Nothing Then Throw New ArgumentNullException(NameOf(offset))
        ValidateViewById(viewId, view)
        annotationId = If(annotationId, Guid.NewGuid().ToString("N"))
        Dim existing = Draft.LevelMarks.FirstOrDefault(Function(item) String.Equals(item.AnnotationId, annotationId, StringComparison.Ordinal))
        ' Works on a copy of the bindings, so Draft.Bindings is left as is while InternReference
        ' receives a list it can modify.
        Dim bindings = New List(Of SourceElementBinding)(Draft.Bindings)
        ' An existing mark passes its current binding id to InternReference, and a new mark passes
        ' Nothing. The id InternReference returns is the one stored in the intent.
        Dim bindingId = If(existing Is Nothing, Nothing, existing.BindingId)
        bindingId = InternReference(reference, bindingId, bindings)
        Dim intent = New ProjectionLevelMarkIntent(annotationId, viewId, view, bindingId, anchorWitness, offset, datumMode, datumElevationMetres)
        ' Drops any mark with the same id before appending. If the id is not present, this is a
        ' plain add.
        Dim levelMarks = Draft.LevelMarks.Where(Function(item) Not String.Equals(item.AnnotationId, annotationId, StringComparison.Ordinal)).ToList()
        levelMarks.Add(intent)
        ' The binding set is recomputed from the new level-mark list together with the unchanged
        ' dimensions and leaders.
        Dim usedBindings = CollectUsedBindings(bindings, Draft.Dimensions, Draft.Leaders, levelMarks)
        Dim nextDraft = New ProjectionAnnotationDocument(usedBindings, Draft.Dimensions, Draft.Leaders, levelMarks, Draft.FreeTexts, Draft.AutomaticDimensionOffsets, Draft.DimensionGroups, Draft.ShowAutomaticDimensions)
        ' The edited mark's id is passed to AdoptDraft along with the document.
        AdoptDraft(nextDraft, annotationId)
        Return annotationId
    End Function

    ''' <summary>
    ''' Create-or-overwrite entry point with no existence check. A Nothing id creates a new text; an
    ''' unknown id adds a text under that id.
    ''' </summary>
    Friend Function SetFreeText(annotationId As String, text As String, paperTopLeft As PaperPoint2) As String
        Return ReplaceFreeText(annotationId, text, paperTopLeft)
    End Function

    ''' <summary>
    ''' Unlike SetFreeText, this only edits a text that already exists and throws
    ''' KeyNotFoundException otherwise, so an unknown or Nothing id never creates one.
    ''' </summary>
    Friend Function ApplyFreeTextFields(annotationId As String, text As String, paperTopLeft As PaperPoint2) As String
        ThrowIfUnavailable()
        If Not Draft.FreeTexts.Any(Function(intent) String.Equals(intent.AnnotationId, annotationId, StringComparison.Ordinal)) Then
            Throw New KeyNotFoundException("Текстовая аннотация не найдена.")
        End If
        Return ReplaceFreeText(annotationId, text, paperTopLeft)
    End Function

    ''' <summary>
    ''' Only paperTopLeft is null-checked here; text goes straight into the intent. Bindings are
    ''' copied unchanged because a free text carries no source reference.
    ''' </summary>
    Private Function ReplaceFreeText(annotationId As String, text As String, paperTopLeft As PaperPoint2) As String
        ThrowIfUnavailable()
        If paperTopLeft Is Nothing Then Throw New ArgumentNullException(NameOf(paperTopLeft))
        annotationId = If(annotationId, Guid.NewGuid().ToString("N"))
        Dim intent = New ProjectionFreeTextIntent(annotationId, text, paperTopLeft)
        Dim freeTexts = Draft.FreeTexts.Where(Function(item) Not String.Equals(item.AnnotationId, annotationId, StringComparison.Ordinal)).ToList()
        freeTexts.Add(intent)
        Dim nextDraft = New ProjectionAnnotationDocument(Draft.Bindings, Draft.Dimensions, Draft.Leaders, Draft.LevelMarks, freeTexts, Draft.AutomaticDimensionOffsets, Draft.DimensionGroups, Draft.ShowAutomaticDimensions)
        AdoptDraft(nextDraft, annotationId)
        Return annotationId
    End Function

    ''' <summary>
    ''' Rebuilds a witness-anchored dimension or leader through the semantic replace path, keeping
    ''' the same id. Dimensions are searched first, then leaders. Returns False for an empty id, an
    ''' unknown id, an item with no witness, any section-contour witness, or a feature whose binding
    ''' is plan geometry. Otherwise it returns True.
    ''' </summary>
    Friend Function ConvertAnnotationToSemantic(annotationId As String) As Boolean
        ThrowIfUnavailable()
        If String.IsNullOrEmpty(annotationId) Then Return False
        Dim dimension = Draft.Dimensions.FirstOrDefault(Function(intent) String.Equals(intent.AnnotationId, annotationId, StringComparison.Ordinal))
        If dimension IsNot Nothing Then
            ' Both witnesses must be missing to refuse. A dimension with only FirstWitness set
            ' passes this check and can still be converted.
            If dimension.FirstWitness Is Nothing AndAlso dimension.SecondWitness Is Nothing Then Return False
            If IsSectionContourWitness(dimension.FirstWitness) OrElse IsSectionContourWitness(dimension.SecondWitness) Then Return False
            If BindingReference(dimension.FirstFeature.BindingId).Representation = SourceRepresentation.PlanGeometry OrElse
               BindingReference(dimension.SecondFeature.BindingId).Representation = SourceRepresentation.PlanGeometry Then
                Return False
            End If
            ' Reuses the item's view, features, manual offset and text override, with Nothing for
            ' the last two arguments. Only the first feature's axis is passed on, and the replace
            ' method's return value is not used.
            ReplaceLinearDimension(annotationId, dimension.ViewId, dimension.View, dimension.FirstFeature.Axis, BindingReference(dimension.FirstFeature.BindingId), dimension.FirstFeature.Extremum, BindingReference(dimension.SecondFeature.BindingId), dimension.SecondFeature.Extremum, dimension.PaperManualOffset, dimension.TextOverride, Nothing, Nothing)
            Return True
        End If
        Dim leader = Draft.Leaders.FirstOrDefault(Function(intent) String.Equals(intent.AnnotationId, annotationId, StringComparison.Ordinal))
        ' Also returns False when the id belongs to neither a dimension nor a leader.
        If leader Is Nothing OrElse leader.AnchorWitness Is Nothing Then Return False
        If IsSectionContourWitness(leader.AnchorWitness) Then Return False
        If BindingReference(leader.AnchorFeature.BindingId).Representation = SourceRepresentation.PlanGeometry Then Return False
        ReplaceLeader(annotationId, leader.ViewId, leader.View, BindingReference(leader.AnchorFeature.BindingId), leader.AnchorFeature.Axis, leader.AnchorFeature.Extremum, leader.PaperManualOffset, leader.Text, Nothing)
        Return True
    End Function

    ''' <summary>
    ''' Rules for keeping anchors when retargeting a view. A BeamRowSectionOnly view rejects manual
    ''' annotations outright, whatever the witnesses. A SectionOnly view needs every witness to be a
    ''' section-contour point of that same viewId and view. Any other mode rejects section-contour
    ''' witnesses. A Nothing witness fails in SectionOnly mode but passes in every other mode.
    ''' </summary>
    Private Sub EnsureRetainedWitnessesCompatibleWithTarget(
            viewId As String,
            view As ProjectionKind,
            ParamArray witnesses() As ProjectionAnchorWitness)
        ValidateViewById(viewId, view)
        ' ValidateViewById runs first, so the settings lookup uses an id that has already been
        ' checked.
        Dim settings = Basis.Settings.ViewSettings(viewId)
        If settings.SectionMode = ProjectionSectionMode.BeamRowSectionOnly Then
            Throw New InvalidOperationException("Балочное сечение не поддерживает ручные аннотации.")
        End If
        For Each witness In witnesses
            If settings.SectionMode = ProjectionSectionMode.SectionOnly Then
                If Not IsSectionContourWitness(witness) OrElse Not String.Equals(witness.SectionContourPoint.ViewId, viewId, StringComparison.Ordinal) OrElse witness.SectionContourPoint.View <> view Then
                    Throw New InvalidOperationException("Секционный вид требует точный якорь своего контура сечения.")
                End If
            ElseIf IsSectionContourWitness(witness) Then
                Throw New InvalidOperationException("Секционный якорь нельзя перенести в обычный вид без явного перевыбора.")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Treats Nothing as not a section-contour witness, so callers can pass optional witnesses
    ''' directly.
    ''' </summary>
    Private Shared Function IsSectionContourWitness(witness As ProjectionAnchorWitness) As Boolean
        Return witness IsNot Nothing AndAlso witness.Kind = ProjectionAnchorKind.SectionContourPoint
    End Function

    ''' <summary>
    ''' Adds a new group. Checks run in this order: request shape, that manual keys exist, that the
    ''' id is unused, that no key is already in any group, and that no pick is active. Each failure
    ''' throws; success returns True.
    ''' </summary>
    Friend Function CreateDimensionGroup(
            groupId As String,
            mode As ProjectionDimensionGroupMode,
            normalSign As Integer,
            spacingMm As Double,
            orderedKeys As IEnumerable(Of String)) As Boolean
        ThrowIfUnavailable()
        Dim keys = ValidateDimensionGroupRequest(groupId, mode, normalSign, spacingMm, orderedKeys)
        EnsureKnownDimensionKeys(keys)
        If FindDimensionGroup(groupId) IsNot Nothing Then Throw New InvalidOperationException("Группа размеров с таким идентификатором уже существует.")
        EnsureMembersAreNotForeign(keys, Nothing)
        ThrowIfProjectionPickActive()
        Return CreateOrReplaceDimensionGroupCore(groupId, mode, normalSign, spacingMm, keys, Nothing)
    End Function

    ''' <summary>
    ''' Returns False without touching the Draft when the group does not exist or the request equals
    ''' it exactly. Both checks come before the pick-stage check, so a no-op request succeeds even
    ''' during a pick. Keys already in this same group are allowed.
    ''' </summary>
    Friend Function ReplaceDimensionGroup(
            groupId As String,
            mode As ProjectionDimensionGroupMode,
            normalSign As Integer,
            spacingMm As Double,
            orderedKeys As IEnumerable(Of String)) As Boolean
        ThrowIfUnavailable()
        Dim keys = ValidateDimensionGroupRequest(groupId, mode, normalSign, spacingMm, orderedKeys)
        Dim existing = FindDimensionGroup(groupId)
        If existing Is Nothing Then Return False
        ' The comparison is order-sensitive: the same keys in reversed order count as a change.
        If DimensionGroupMatches(existing, mode, normalSign, spacingMm, keys) Then Return False
        EnsureKnownDimensionKeys(keys)
        EnsureMembersAreNotForeign(keys, groupId)
        ThrowIfProjectionPickActive()
        Return CreateOrReplaceDimensionGroupCore(groupId, mode, normalSign, spacingMm, keys, existing)
    End Function

    ''' <summary>
    ''' Removes a group and returns True, or returns False if the id is unknown. The former members'
    ''' offsets are taken from the catalog by MaterializedOffsets and stored in the new document
    ''' together with the remaining groups.
    ''' </summary>
    Friend Function UngroupDimensionGroup(groupId As String) As Boolean
        ThrowIfUnavailable()
        ValidateDimensionGroupId(groupId, NameOf(groupId))
        Dim existing = FindDimensionGroup(groupId)
        If existing Is Nothing Then Return False
        ThrowIfProjectionPickActive()
        Dim currentCandidate As IProjectionAnnotationWorkspaceCandidate = Nothing
        Dim document As ProjectionAnnotationDocument
        Try
            ' CurrentDimensionCatalog sets currentCandidate through its ByRef argument. The
            ' Finally block disposes the candidate even when building the document throws, and
            ' AdoptDraft runs only after that disposal.
            Dim catalog = CurrentDimensionCatalog(currentCandidate)
            Dim offsets = MaterializedOffsets(existing.MemberDimensionKeys, catalog)
            Dim nextGroups = Draft.DimensionGroups.Where(Function(item) Not String.Equals(item.GroupId, groupId, StringComparison.Ordinal)).ToArray()
            document = CreateDocumentWithDimensionState(Draft.Dimensions, offsets, nextGroups, False)
        Finally
            If currentCandidate IsNot Nothing Then
                currentCandidate.Dispose()
            End If
        End Try
        AdoptDraft(document, CurrentAnnotationId)
        Return True
    End Function

    ''' <summary>
    ''' Returns False when the group is unknown or does not contain the key. Offsets are
    ''' materialized for every original member, including the one being removed.
    ''' </summary>
    Friend Function RemoveDimensionGroupMember(groupId As String, dimensionKey As String) As Boolean
        ThrowIfUnavailable()
        ValidateDimensionGroupId(groupId, NameOf(groupId))
        ProjectionAnnotationValidation.DimensionKey(dimensionKey, NameOf(dimensionKey))
        Dim existing = FindDimensionGroup(groupId)
        If existing Is Nothing OrElse Not existing.MemberDimensionKeys.Contains(dimensionKey, StringComparer.Ordinal) Then Return False
        ThrowIfProjectionPickActive()
        Dim currentCandidate As IProjectionAnnotationWorkspaceCandidate = Nothing
        Dim document As ProjectionAnnotationDocument
        Try
            Dim catalog = CurrentDimensionCatalog(currentCandidate)
            Dim offsets = MaterializedOffsets(existing.MemberDimensionKeys, catalog)
            Dim nextGroup = GroupAfterMemberRemoval(existing, dimensionKey, catalog)
            Dim groups = Draft.DimensionGroups.Where(Function(item) Not String.Equals(item.GroupId, groupId, StringComparison.Ordinal)).ToList()
            ' GroupAfterMemberRemoval may return Nothing, in which case the group is dropped
            ' entirely instead of being re-added.
            If nextGroup IsNot Nothing Then groups.Add(nextGroup)
            document = CreateDocumentWithDimensionState(Draft.Dimensions, offsets, groups, False)
        Finally
            If currentCandidate IsNot Nothing Then
                currentCandidate.Dispose()
            End If
        End Try
        AdoptDraft(document, CurrentAnnotationId)
        Return True
    End Function

    ''' <summary>
    ''' Shared core for creating and replacing a group. The group's view id, view and orientation
    ''' are not taken from the caller; they come from the catalog entry of the first key.
    ''' </summary>
    Private Function CreateOrReplaceDimensionGroupCore(
            groupId As String,
            mode As ProjectionDimensionGroupMode,
            normalSign As Integer,
            spacingMm As Double,
            keys As IReadOnlyList(Of String),
            existing As ProjectionDimensionAlignmentGroup) As Boolean
        Dim currentCandidate As IProjectionAnnotationWorkspaceCandidate = Nothing
        Dim document As ProjectionAnnotationDocument
        Dim catalog As ProjectionDimensionDescriptorCatalog
        Dim viewId As String
        Dim view As ProjectionKind
        Dim orientation As ProjectionDimensionOrientation
        Try
            catalog = CurrentDimensionCatalog(currentCandidate)
            ' Reset before the ByRef call. ValidateAvailableGroupMembers fills these from the
            ' first key, or throws.
            viewId = Nothing
            ValidateAvailableGroupMembers(catalog, keys, viewId, view, orientation)
            Dim savedKeys As IEnumerable(Of String) = keys
            If existing IsNot Nothing Then
                ' On replace, offsets are materialized for the union of the old and new keys. For
                ' old {a,b,c} and new {a,d}, offsets cover a, b, c and d, while the group itself
                ' stores only a and d.
                savedKeys = existing.MemberDimensionKeys.Concat(keys).Distinct(StringComparer.Ordinal).ToArray()
            End If
            Dim offsets = MaterializedOffsets(savedKeys, catalog)
            Dim groups = Draft.DimensionGroups.Where(Function(item) Not String.Equals(item.GroupId, groupId, StringComparison.Ordinal)).ToList()
            ' The group is removed by id and appended, so a replaced group moves to the end of the
            ' list.
            groups.Add(New ProjectionDimensionAlignmentGroup(groupId, viewId, view, orientation, mode, normalSign, spacingMm, keys))
            document = CreateDocumentWithDimensionState(Draft.Dimensions, offsets, groups, False)
        Finally
            If currentCandidate IsNot Nothing Then
                currentCandidate.Dispose()
            End If
        End Try
        AdoptDraft(document, CurrentAnnotationId)
        Return True
    End Function

    ''' <summary>
    ''' Checks the request shape without consulting the Draft. normalSign must be -1 or 1. Line mode
    ''' requires a spacing of exactly 0 and Stair mode a positive spacing. The group needs 2 to
    ''' 10006 unique, valid keys. Returns the keys as a list in the caller's order.
    ''' </summary>
    Private Shared Function ValidateDimensionGroupRequest(
            groupId As String,
            mode As ProjectionDimensionGroupMode,
            normalSign As Integer,
            spacingMm As Double,
            orderedKeys As IEnumerable(Of String)) As List(Of String)
        ValidateDimensionGroupId(groupId, NameOf(groupId))
        ContractValidation.ValidateEnum(mode, NameOf(mode))
        If normalSign <> -1 AndAlso normalSign <> 1 Then Throw New ArgumentException("Направление группы размеров должно быть равно -1 или 1.", NameOf(normalSign))
        ContractValidation.Finite(spacingMm, NameOf(spacingMm))
        If mode = ProjectionDimensionGroupMode.Line AndAlso spacingMm <> 0.0 Then Throw New ArgumentException("Линейная группа размеров должна иметь нулевой шаг.", NameOf(spacingMm))
        If mode = ProjectionDimensionGroupMode.Stair AndAlso spacingMm <= 0.0 Then Throw New ArgumentException("Шаг размерной лесенки должен быть положительным.", NameOf(spacingMm))
        If orderedKeys Is Nothing Then Throw New ArgumentNullException(NameOf(orderedKeys))
        ' Takes at most one key past the limit, so an oversized sequence is not enumerated in
        ' full. For 20000 keys, only 10007 are read, and the count check below then throws.
        Dim keys = orderedKeys.Take(10007).ToList()
        If keys.Count > 10006 Then Throw New ArgumentException("Группа содержит слишком много размеров.", NameOf(orderedKeys))
        If keys.Count < 2 Then Throw New ArgumentException("Группа должна содержать не менее двух размеров.", NameOf(orderedKeys))
        Dim uniqueKeys = New HashSet(Of String)(StringComparer.Ordinal)
        For Each key In keys
            ProjectionAnnotationValidation.DimensionKey(key, NameOf(orderedKeys))
            If Not uniqueKeys.Add(key) Then Throw New ArgumentException("Ключи размеров в группе должны быть уникальны.", NameOf(orderedKeys))
        Next
        Return keys
    End Function

    Private Shared Sub ValidateDimensionGroupId(groupId As String, parameterName As String)
        ProjectionAnnotationValidation.Identifier(groupId, parameterName)
    End Sub

    ''' <summary>
    ''' Only keys for which ManualDimensionId yields a local id are checked against
    ''' Draft.Dimensions. Other keys pass here and are checked later against the catalog.
    ''' </summary>
    Private Sub EnsureKnownDimensionKeys(keys As IEnumerable(Of String))
        For Each key In keys
            Dim localId = ProjectionAnnotationValidation.ManualDimensionId(key, NameOf(keys))
            If localId IsNot Nothing AndAlso Not Draft.Dimensions.Any(Function(item) String.Equals(item.AnnotationId, localId, StringComparison.Ordinal)) Then
                Throw New InvalidOperationException("Группа ссылается на отсутствующий пользовательский размер.")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Keeps each key in at most one group. The group named ownGroupId is skipped so a replace can
    ''' keep its own members, and Nothing skips no real group on create.
    ''' </summary>
    Private Sub EnsureMembersAreNotForeign(keys As IEnumerable(Of String), ownGroupId As String)
        For Each existing In Draft.DimensionGroups
            If String.Equals(existing.GroupId, ownGroupId, StringComparison.Ordinal) Then Continue For
            If existing.MemberDimensionKeys.Any(Function(item) keys.Contains(item, StringComparer.Ordinal)) Then Throw New InvalidOperationException("Размер уже входит в другую группу.")
        Next
    End Sub

    ''' <summary>
    ''' Every key must be present and available in the catalog. All keys must share the first key's
    ''' view id, view and orientation, which are returned through the ByRef parameters.
    ''' </summary>
    Private Shared Sub ValidateAvailableGroupMembers(
            catalog As ProjectionDimensionDescriptorCatalog,
            keys As IEnumerable(Of String),
            ByRef viewId As String,
            ByRef view As ProjectionKind,
            ByRef orientation As ProjectionDimensionOrientation)
        Dim first = True
        For Each key In keys
            Dim entry As ProjectionDimensionCatalogEntry = Nothing
            If Not catalog.TryGet(key, entry) OrElse Not entry.IsAvailable Then Throw New InvalidOperationException("Размер недоступен на текущем листе.")
            If first Then
                viewId = entry.ViewId
                view = entry.View
                orientation = entry.Orientation
                first = False
            ElseIf Not String.Equals(entry.ViewId, viewId, StringComparison.Ordinal) OrElse entry.View <> view OrElse entry.Orientation <> orientation Then
                Throw New InvalidOperationException("Размеры группы должны иметь один вид и ориентацию.")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Exact match check: mode, sign, spacing (compared as raw Double values) and keys in the same
    ''' order.
    ''' </summary>
    Private Shared Function DimensionGroupMatches(
            group As ProjectionDimensionAlignmentGroup,
            mode As ProjectionDimensionGroupMode,
            normalSign As Integer,
            spacingMm As Double,
            keys As IReadOnlyList(Of String)) As Boolean
        If group.Mode <> mode OrElse group.NormalSign <> normalSign OrElse group.SpacingMm <> spacingMm OrElse group.MemberDimensionKeys.Count <> keys.Count Then
            Return False
        End If
        For index = 0 To keys.Count - 1
            If Not String.Equals(group.MemberDimensionKeys(index), keys(index), StringComparison.Ordinal) Then Return False
        Next
        Return True
    End Function

    Private Function FindDimensionGroup(groupId As String) As ProjectionDimensionAlignmentGroup
        Return Draft.DimensionGroups.FirstOrDefault(Function(item) String.Equals(item.GroupId, groupId, StringComparison.Ordinal))
    End Function

    ''' <summary>
    ''' Returns the first group containing the key. This depends on the one-group-per-key rule that
    ''' EnsureMembersAreNotForeign maintains.
    ''' </summary>
    Private Function GroupForDimensionKey(dimensionKey As String) As ProjectionDimensionAlignmentGroup
        Return Draft.DimensionGroups.FirstOrDefault(Function(item) item.MemberDimensionKeys.Contains(dimensionKey, StringComparer.Ordinal))
    End Function

    ''' <summary>
    ''' Any pick stage other than None blocks group edits until the pick is finished or cancelled.
    ''' </summary>
    Private Sub ThrowIfProjectionPickActive()
        If pickStageValue <> ProjectionElementPickStage.None Then
            Throw New InvalidOperationException("Завершите или отмените выбор точки.")
        End If
    End Sub

End Class
