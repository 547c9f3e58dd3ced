' Resolves the workspace's dimension state for the current Draft. It finds a dimension catalog
' that matches the Draft, turns dimension keys into concrete paper offsets, and rebuilds the
' annotation document with those offsets applied. Manual dimensions are addressed as "user:" plus
' their annotation id and keep their offset on the intent itself. Automatic dimensions keep theirs
' in a separate, ordinally sorted offset list. The alignment-group helpers decide whether a group
' survives losing a member, and reject edits that would change a grouped dimension's view,
' orientation or group-controlled normal offset.
Partial Friend NotInheritable Class ProjectionAnnotationWorkspace
    Implements IDisposable

    Private Function CurrentDimensionCatalog(ByRef Temporary As IProjectionAnnotationWorkspaceCandidate) As DrawingCore.ProjectionDimensionDescriptorCatalog

        ' Сначала используем превью; построение правки создаётся только
        ' как временный аргумент сравнения при отсутствии готового превью.
        Temporary = Nothing
        Dim Preview As IProjectionAnnotationWorkspaceCandidate = PreviewCandidate
        If Preview IsNot Nothing AndAlso Not Preview.IsDisposed Then
            Dim Result = Preview.Result
            ' The preview is reused only if it is live and was built from annotations semantically
            ' equal to Draft. A preview of an older draft would report stale placements.
            If Result IsNot Nothing AndAlso Not Result.IsDisposed AndAlso
                    Result.Annotations IsNot Nothing AndAlso
                    Result.Annotations.SemanticallyEquals(Draft) AndAlso
                    Result.DimensionCatalog IsNot Nothing Then
                Return Result.DimensionCatalog
            End If
        End If

        ' Temporary is ByRef, so the caller's variable already holds the new candidate here, even
        ' if the check below throws.
        Temporary = RequiredCandidate(host.BuildCandidate(Basis, Draft))
        Dim TemporaryResult = Temporary.Result
        ' The fresh build must reflect Draft exactly. Otherwise offsets read from it would belong
        ' to a different document, so this fails loudly rather than falling back.
        If TemporaryResult.IsDisposed OrElse TemporaryResult.Annotations Is Nothing OrElse
                Not TemporaryResult.Annotations.SemanticallyEquals(Draft) OrElse
                TemporaryResult.DimensionCatalog Is Nothing Then
            Throw New InvalidOperationException("Временный каталог размеров недоступен.")
        End If
        Return TemporaryResult.DimensionCatalog

    End Function

    Private Function MaterializedOffsets(
            keys As IEnumerable(Of String),
            catalog As DrawingCore.ProjectionDimensionDescriptorCatalog) As IDictionary(Of String, DrawingCore.PaperPoint2)

        ' Записываем в документ фактическое состояние размера. В том числе
        ' текущее автоматическое освобождённое смещение, чтобы сохранение
        ' выбранного вида не меняло конечное изображение неожиданно.
        Dim Result As New Dictionary(Of String, DrawingCore.PaperPoint2)(StringComparer.Ordinal)
        ' Keys are stored in an ordinal dictionary, so a repeated key simply rewrites the same
        ' value.
        For Each DimensionKey In keys
            Dim Entry As DrawingCore.ProjectionDimensionCatalogEntry = Nothing
            If Not catalog.TryGet(DimensionKey, Entry) Then

                ' Если размер только что указан пользователем, создаваемый
                ' документ ещё не содержит его, и каталог временного построения
                ' его честно не содержит. Его фактическое смещение остаётся авторским.
                Result(DimensionKey) = AuthoredDimensionOffset(DimensionKey)
            Else
                ' An available entry yields the offset the layout actually resolved, which is what
                ' is drawn. An unavailable one keeps the authored offset recorded in the catalog.
                Result(DimensionKey) = If(Entry.IsAvailable, Entry.Placement.ResolvedPaperManualOffset, Entry.AuthoredPaperManualOffset)
            End If
        Next

        Return Result

    End Function

    Private Function AuthoredDimensionOffset(dimensionKey As String) As DrawingCore.PaperPoint2

        ' Это нужно только для честного сравнения ещё неиндексированного
        ' созданного размера до перестроения вида.
        Dim ManualId = DrawingCore.ProjectionAnnotationValidation.ManualDimensionId(dimensionKey, NameOf(dimensionKey))
        If ManualId IsNot Nothing Then
            Dim Manual = Draft.Dimensions.FirstOrDefault(
                Function(Key) String.Equals(Key.AnnotationId, ManualId, StringComparison.Ordinal))
            If Manual Is Nothing Then
                ' A manual key with no matching intent means the caller and Draft disagree, so
                ' this throws instead of inventing an offset.
                Throw New InvalidOperationException("Пользовательский размер отсутствует в документе.")
            End If
            Return Manual.PaperManualOffset
        End If

        ' Если размер уже присутствует в документе, использовать автоматическое
        ' освобождённое смещение, которое создаёт временная готовая страница.
        Dim Offset = Draft.AutomaticDimensionOffsets.FirstOrDefault(
            Function(Value) String.Equals(Value.DimensionKey, dimensionKey, StringComparison.Ordinal))
        ' No stored entry means the automatic dimension is at its default, returned as (0, 0).
        ' This matches CreateDocumentWithDimensionState, which drops zero offsets from the list.
        Return If(Offset Is Nothing, New DrawingCore.PaperPoint2(0R, 0R), Offset.PaperManualOffset)

    End Function

    Private Function CreateDocumentWithDimensionState(
            dimensions As IEnumerable(Of DrawingCore.ProjectionLinearDimensionIntent),
            offsets As IDictionary(Of String, DrawingCore.PaperPoint2),
            groups As IEnumerable(Of DrawingCore.ProjectionDimensionAlignmentGroup),
            collectBindings As Boolean) As DrawingCore.ProjectionAnnotationDocument

        ' Смещение является мутацией, поэтому для указанных в offsets размеров
        ' создаётся новое намерение с тем же идентификатором; остальные
        ' размеры переносятся без изменений.
        Dim ReplacementDimensions As New List(Of DrawingCore.ProjectionLinearDimensionIntent)
        For Each Dimension In dimensions
            Dim Offset As DrawingCore.PaperPoint2 = Nothing
            ' Only manual dimensions whose "user:" key appears in offsets are rebuilt. Every other
            ' field is copied, so the id and witnesses stay stable across the edit.
            If offsets IsNot Nothing AndAlso offsets.TryGetValue("user:" & Dimension.AnnotationId, Offset) Then
                ReplacementDimensions.Add(
                    New DrawingCore.ProjectionLinearDimensionIntent(
                        Dimension.AnnotationId,
                        Dimension.ViewId,
                        Dimension.View,
                        Dimension.FirstFeature,
                        Dimension.SecondFeature,
                        Offset,
                        Dimension.TextOverride,
                        Dimension.FirstWitness,
                        Dimension.SecondWitness))
            Else
                ReplacementDimensions.Add(Dimension)
            End If
        Next

        ' Starts from Draft's stored automatic offsets, so keys missing from offsets keep their
        ' current values.
        Dim Merged As New Dictionary(Of String, DrawingCore.PaperPoint2)(StringComparer.Ordinal)
        For Each Offset In Draft.AutomaticDimensionOffsets
            Merged(Offset.DimensionKey) = Offset.PaperManualOffset
        Next

        If offsets IsNot Nothing Then
            For Each Offset In offsets

                ' Смещения пользовательских размеров уже перенесены в сами
                ' размеры, в смещения автоматических размеров они не попадают.
                If DrawingCore.ProjectionAnnotationValidation.ManualDimensionId(Offset.Key, NameOf(offsets)) IsNot Nothing Then
                    Continue For
                End If

                ' A zero offset is removed rather than stored, keeping the list free of default
                ' entries. For example, an offset of (0, 0) for key "k" deletes any existing entry
                ' for "k".
                If Offset.Value.X = 0R AndAlso Offset.Value.Y = 0R Then
                    Merged.Remove(Offset.Key)
                Else
                    Merged(Offset.Key) = Offset.Value
                End If
            Next
        End If

        ' With collectBindings, only bindings still referenced by the new dimensions, leaders and
        ' level marks are kept. The automatic offsets are emitted in ordinal key order, so equal
        ' states produce identical lists.
        Return New DrawingCore.ProjectionAnnotationDocument(
            If(collectBindings, CollectUsedBindings(Draft.Bindings, ReplacementDimensions, Draft.Leaders, Draft.LevelMarks), Draft.Bindings),
            ReplacementDimensions,
            Draft.Leaders,
            Draft.LevelMarks,
            Draft.FreeTexts,
            Merged.OrderBy(Function(Pair) Pair.Key, StringComparer.Ordinal).
                Select(Function(Pair) New DrawingCore.ProjectionAutomaticDimensionOffset(Pair.Key, Pair.Value)).
                ToArray(),
            groups,
            Draft.ShowAutomaticDimensions)
    End Function

    Private Shared Function GroupAfterMemberRemoval(
            group As DrawingCore.ProjectionDimensionAlignmentGroup,
            removedKey As String,
            catalog As DrawingCore.ProjectionDimensionDescriptorCatalog) As DrawingCore.ProjectionDimensionAlignmentGroup

        ' Группа распускается, если в ней остаётся меньше двух размеров
        ' или удаляется размер из середины ряда. При удалении якоря и старый,
        ' и новый якорь должны быть доступны в каталоге.
        Dim RemovedIndex = group.MemberDimensionKeys.ToList().FindIndex(Function(Key) String.Equals(Key, removedKey, StringComparison.Ordinal))
        Dim Remaining = group.MemberDimensionKeys.Where(Function(Key) Not String.Equals(Key, removedKey, StringComparison.Ordinal)).ToArray()
        ' Example: removing either member of [a, b] leaves one member, so the group is dissolved.
        If Remaining.Length <= 1 Then
            Return Nothing
        End If
        ' Example: removing b from [a, b, c] breaks the row in the middle and dissolves the group.
        ' Removing c instead yields [a, b].
        If RemovedIndex > 0 AndAlso RemovedIndex < group.MemberDimensionKeys.Count - 1 Then
            Return Nothing
        End If

        If RemovedIndex = 0 Then
            Dim Anchor As DrawingCore.ProjectionDimensionCatalogEntry = Nothing
            Dim NewAnchor As DrawingCore.ProjectionDimensionCatalogEntry = Nothing
            ' Removing the first member shifts the anchor role to Remaining(0). Both the old
            ' anchor and the new one must resolve to available catalog entries, or the group is
            ' dissolved.
            If Not catalog.TryGet(group.AnchorDimensionKey, Anchor) OrElse Not Anchor.IsAvailable OrElse
                    Not catalog.TryGet(Remaining(0), NewAnchor) OrElse Not NewAnchor.IsAvailable Then
                Return Nothing
            End If
        End If

        ' Id, view, orientation, mode, sign and spacing carry over unchanged. The members keep
        ' their original relative order.
        Return New DrawingCore.ProjectionDimensionAlignmentGroup(
            group.GroupId,
            group.ViewId,
            group.View,
            group.Orientation,
            group.Mode,
            group.NormalSign,
            group.SpacingMm,
            Remaining)
    End Function

    Private Sub ValidateGroupedDimensionReplacement(
            existing As DrawingCore.ProjectionLinearDimensionIntent,
            viewId As String,
            view As DrawingCore.ProjectionKind,
            axis As DrawingCore.SemanticAxis,
            offset As DrawingCore.PaperPoint2)

        ' Dimensions outside any alignment group pass without checks.
        Dim Group = GroupForDimensionKey("user:" & existing.AnnotationId)
        If Group IsNot Nothing Then
            Dim IsHorizontal As Boolean
            ' The new view and axis must map to the same orientation value as the group: 0 for
            ' horizontal, 1 for vertical. A failed orientation lookup is also rejected.
            If Not TryGetDimensionOrientation(view, axis, IsHorizontal) OrElse
                    Not String.Equals(viewId, Group.ViewId, StringComparison.Ordinal) OrElse
                    view <> Group.View OrElse
                    If(IsHorizontal, 0, 1) <> CInt(Group.Orientation) Then
                Throw New InvalidOperationException("Вид и ориентацию сгруппированного размера нельзя изменить.")
            End If

            ' The anchor may move freely. Other members may only slide along the row.
            If Not String.Equals(Group.AnchorDimensionKey, "user:" & existing.AnnotationId, StringComparison.Ordinal) Then
                ' Exact comparison. In a horizontal group, an offset change from (5, 10) to (8,
                ' 10) passes, but (5, 12) throws because Y is the normal coordinate.
                Dim MovesNormal = If(CInt(Group.Orientation) = 0,
                    offset.Y <> existing.PaperManualOffset.Y,
                    offset.X <> existing.PaperManualOffset.X)
                If MovesNormal Then
                    Throw New InvalidOperationException("Нормальное смещение неякорного размера задаётся группой.")
                End If
            End If
        End If

    End Sub

End Class
