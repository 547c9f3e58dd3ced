' Provides a dialog for restoring lost source links on one drawing page. The user picks a lost
' reference and a replacement, the book session rebinds the reference, and the page is then
' refreshed. A single captured editor state is the shared snapshot. It feeds both drop-down lists
' and the affected-annotation count, and it is re-captured after every rebind or refresh attempt.
' Once a rebind succeeds, a pending flag locks the lists and turns the action button into a retry.
' The retry repeats only the refresh, never the rebind, until a built, non-stale page is read
' back.
Imports DalvaTec.DrawingCore

Partial Friend NotInheritable Class ProjectionAnnotationRepairDialog

    Private ReadOnly modernStyle As New BridgeModernDialogStyle
    Private ReadOnly book As WorkingDrawingBookSession
    Private ReadOnly pageId As String
    ''' <summary>
    ''' Snapshot that every list, count and status check reads; it is replaced, never mutated here,
    ''' each time the page is re-read.
    ''' </summary>
    Private editorState As WorkingDrawingAnnotationEditorState
    ''' <summary>
    ''' Becomes True as soon as a rebind has committed; it returns to False only in
    ''' TryCompleteCurrentRefreshState, once the page reads back as built and not stale.
    ''' </summary>
    Private pendingRefreshAfterCommittedRebind As Boolean

    Friend Sub New(ByVal book As WorkingDrawingBookSession, ByVal pageId As String)
        If book Is Nothing Then
            Throw New ArgumentNullException("book")
        End If
        If String.IsNullOrWhiteSpace(pageId) Then
            Throw New ArgumentException("Не указан лист.", "pageId")
        End If
        Me.book = book
        Me.pageId = pageId
        ' Captured before LoadReferences runs, because that method and everything it triggers read
        ' this snapshot.
        editorState = book.CaptureAnnotationEditorState(pageId)
        Text = "Восстановление связей"
        modernStyle.ConfigureForm(Me, New Size(760, 420), New Size(680, 360))
        StartPosition = FormStartPosition.CenterParent
        ' The interface is built first so the selection handler is attached before LoadReferences
        ' sets the first selection.
        BuildInterface()
        LoadReferences()
    End Sub

    Private Sub BuildInterface()
        modernStyle.ConfigureCombo(oldReferenceInput, False)
        modernStyle.ConfigureCombo(replacementInput, False)
        ' Changing the lost reference rebuilds the replacement candidates and the affected count,
        ' since both depend on that choice.
        AddHandler oldReferenceInput.SelectedIndexChanged,
            Sub(sender As Object, e As EventArgs)
                LoadReplacementReferences()
                UpdateAffectedCount()
            End Sub
        Dim content As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 4,
            .Padding = New Padding(18)
        }
        ' Fixed 190-pixel caption column; the second column takes all remaining width.
        content.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 190.0F))
        content.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        ' AddRow derives its row from the number of controls already in the table, so these two
        ' calls fill rows 0 and 1 before the label and status controls are placed in rows 2 and 3.
        AddRow(content, "Потерянная связь", oldReferenceInput)
        AddRow(content, "Новый источник", replacementInput)
        affectedLabel.Dock = DockStyle.Fill
        affectedLabel.TextAlign = ContentAlignment.MiddleLeft
        content.Controls.Add(affectedLabel, 1, 2)
        statusLabel.Dock = DockStyle.Fill
        statusLabel.AutoEllipsis = True
        content.Controls.Add(statusLabel, 0, 3)
        content.SetColumnSpan(statusLabel, 2)
        Dim buttonPanel As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.RightToLeft,
            .Padding = New Padding(18, 8, 18, 8)
        }
        ' With RightToLeft flow, the first button added sits at the far right, and the replace
        ' button appears to its left.
        buttonPanel.Controls.Add(ActionButton("Закрыть", AddressOf Close, False, 100))
        replaceActionButton.Width = 180
        replaceActionButton.Height = 34
        replaceActionButton.Margin = New Padding(7, 0, 0, 0)
        modernStyle.ConfigureButton(replaceActionButton, True)
        AddHandler replaceActionButton.Click, Sub(sender As Object, e As EventArgs) ReplaceAndRefresh()
        ' Sets the initial button caption and enables both lists; the same method later switches
        ' them into retry mode.
        SetPendingRefreshState(False)
        buttonPanel.Controls.Add(replaceActionButton)
        Controls.Add(modernStyle.CreateRoot(modernStyle.CreateHeader("Восстановление связей", "Выберите замену явно; состав листа автоматически не расширяется."), content, buttonPanel))
    End Sub

    Private Sub LoadReferences()
        oldReferenceInput.Items.Clear()
        replacementInput.Items.Clear()
        ' Settings references come first, then non-plan binding references, with duplicates
        ' removed by ReferencesEqual, so each unresolved reference appears once.
        Dim unresolved As New List(Of SourceElementReference)
        For Each reference As SourceElementReference In editorState.Definition.Settings.References
            AddDistinct(unresolved, reference)
        Next
        For Each binding As SourceElementBinding In editorState.Definition.Annotations.Bindings
            ' Plan-geometry bindings get one item per binding with its BindingId, even when two
            ' bindings share a reference, because such rebinds are done by binding id.
            If binding.Reference.Representation = SourceRepresentation.PlanGeometry Then
                oldReferenceInput.Items.Add(New ReferenceItem(binding.Reference, ReferenceCaption(binding.Reference), binding.BindingId))
            Else
                AddDistinct(unresolved, binding.Reference)
            End If
        Next
        ' Unresolved items carry no BindingId and are listed after all plan-geometry items.
        For Each reference As SourceElementReference In unresolved
            oldReferenceInput.Items.Add(New ReferenceItem(reference, ReferenceCaption(reference)))
        Next
        If oldReferenceInput.Items.Count > 0 Then
            oldReferenceInput.SelectedIndex = 0
        End If
        ' Setting SelectedIndex above already fires the handler. These explicit calls still clear
        ' the replacement list and the count label when the list is empty and no event fires.
        LoadReplacementReferences()
        UpdateAffectedCount()
    End Sub

    Private Sub LoadReplacementReferences()
        replacementInput.Items.Clear()
        Dim selected As ReferenceItem = TryCast(oldReferenceInput.SelectedItem, ReferenceItem)
        If selected Is Nothing Then Return
        If selected.Reference.Representation = SourceRepresentation.PlanGeometry Then
            ' Plan-geometry candidates come only from the pick map of the current build. If the
            ' build is missing, disposed, not intact for this session and render spec, or has no
            ' pick map, the list stays empty.
            Dim buildResult As ProjectionSheetBuildResult = editorState.RuntimeResult
            Dim session As ProjectionDrawingSession = editorState.RuntimeSession
            If buildResult Is Nothing OrElse session Is Nothing OrElse
                buildResult.IsDisposed OrElse Not buildResult.IsIntact(session, editorState.PageState.RenderSpec) OrElse
                buildResult.PickMap Is Nothing Then Return
            ' If any level mark uses this binding, a candidate point must also pass
            ' ValidatePhysicalLevelAnchor, so a level mark cannot be moved onto an unusable
            ' anchor.
            Dim levelRequired As Boolean = editorState.Definition.Annotations.LevelMarks.Any(
                Function(item As ProjectionLevelMarkIntent) String.Equals(item.BindingId, selected.BindingId, StringComparison.Ordinal))
            For Each point As ProjectionPickPoint In buildResult.PickMap.Points
                ' A candidate must match the old reference's scope and have exactly the same
                ' LogicalKind under an ordinal comparison.
                If selected.Reference.Scope.Matches(point.Reference.Scope) AndAlso
                    String.Equals(selected.Reference.LogicalKind, point.Reference.LogicalKind, StringComparison.Ordinal) AndAlso
                    (Not levelRequired OrElse buildResult.PickMap.ValidatePhysicalLevelAnchor(point.ViewId, point.View, point.Reference, point.Witness)) Then
                    replacementInput.Items.Add(New ReferenceItem(point.Reference,
                        PlanPointCaption(point) & " · " & point.Reference.LogicalKind &
                        " [" & point.Reference.RawElementId & "]"))
                End If
            Next
        Else
            ' Non-plan references may be replaced by any element choice in the snapshot, with no
            ' filtering.
            For Each choice As ProjectionElementChoice In editorState.Choices
                replacementInput.Items.Add(New ReferenceItem(choice.Reference, choice.GroupCaption & ": " & choice.Caption))
            Next
        End If
        If replacementInput.Items.Count > 0 Then
            replacementInput.SelectedIndex = 0
        End If
    End Sub

    Private Sub ReplaceAndRefresh()
        ' In retry mode the rebind has already been committed, so only the refresh is repeated;
        ' rebinding again here would apply the change twice.
        If pendingRefreshAfterCommittedRebind Then
            CompletePendingRefresh()
            Return
        End If
        Dim oldItem As ReferenceItem = TryCast(oldReferenceInput.SelectedItem, ReferenceItem)
        Dim newItem As ReferenceItem = TryCast(replacementInput.SelectedItem, ReferenceItem)
        If oldItem Is Nothing OrElse newItem Is Nothing Then
            SetStatus("Выберите исходную связь и новый источник.", True)
            Return
        End If
        Try
            ' Plan-geometry items are rebound through their binding id; unresolved items are
            ' rebound by reference.
            If oldItem.Reference.Representation = SourceRepresentation.PlanGeometry Then
                book.RebindPageAnnotation(editorState, oldItem.BindingId, newItem.Reference)
            Else
                book.RebindPageSourceReference(editorState, oldItem.Reference, newItem.Reference)
            End If
            ' Retry mode is entered right after the rebind succeeds and before any refresh. Any
            ' refresh failure below therefore leaves the dialog offering a retry rather than
            ' another rebind.
            SetPendingRefreshState(True)
        Catch ex As Exception
            SetStatus(ex.Message, True)
            Return
        End Try
        CompletePendingRefresh()
    End Sub

    Private Sub CompletePendingRefresh()
        Try
            ' The state is re-read first, because the rebind may already have left the page built
            ' and current, which makes RefreshAll unnecessary.
            editorState = book.CaptureAnnotationEditorState(pageId)
        Catch exception As Exception
            ' If the page cannot be re-read, retry mode stays on so the refresh can be attempted
            ' again.
            SetStatus("Связь заменена. Не удалось прочитать текущее состояние для обновления: " & exception.Message, True)
            Return
        End Try
        If TryCompleteCurrentRefreshState() Then Return
        Try
            book.RefreshAll()
            editorState = book.CaptureAnnotationEditorState(pageId)
            If Not TryCompleteCurrentRefreshState() Then
                ' The page is still unbuilt or stale after a full refresh, so retry mode stays on.
                SetStatus("Связь заменена, но лист после обновления не построен или устарел.", True)
            End If
        Catch rebuildError As Exception
            Try
                ' After a refresh error, the page is read once more; it may still be usable, and
                ' the lists must not keep showing the pre-rebind snapshot.
                editorState = book.CaptureAnnotationEditorState(pageId)
                If TryCompleteCurrentRefreshState() Then Return
                ' Reloads the lists from the re-read state while retry mode stays on and the lists
                ' remain disabled.
                LoadReferences()
            Catch recoveryError As Exception
                SetStatus("Связь заменена, но обновление и повторное чтение листа не выполнены: " &
                          rebuildError.Message & " " & recoveryError.Message, True)
                Return
            End Try
            SetStatus("Связь заменена. Обновление не выполнено: " & rebuildError.Message, True)
        End Try
    End Sub

    Private Function TryCompleteCurrentRefreshState() As Boolean
        ' Returns False only when the page is unbuilt or stale. In every other case the refresh
        ' counts as done, even when the annotations have problems, and True is returned.
        If Not editorState.PageState.IsBuilt OrElse editorState.PageState.IsStale Then Return False
        SetPendingRefreshState(False)
        LoadReferences()
        Dim buildResult As ProjectionSheetBuildResult = editorState.RuntimeResult
        Dim resolution As ProjectionAnnotationResolution =
            If(buildResult Is Nothing OrElse buildResult.IsDisposed, Nothing, buildResult.AnnotationResolution)
        ' Success is reported only when both the page state and the annotation resolution allow
        ' publishing.
        If editorState.PageState.CanPublish AndAlso resolution IsNot Nothing AndAlso resolution.CanPublish Then
            SetStatus("Связь заменена, комплект обновлён.", False)
            Return True
        End If
        If resolution IsNot Nothing AndAlso resolution.Issues.Count > 0 Then
            ' Collects distinct, non-empty annotation ids of issues that need an exact repick,
            ' sorted ordinally so the message is stable.
            Dim incompatible() As String = resolution.Issues.Where(
                Function(issue As ProjectionAnnotationIssue) IssueRequiresExactRepick(issue)).Select(
                    Function(issue As ProjectionAnnotationIssue) issue.AnnotationId).Where(
                        Function(value As String) Not String.IsNullOrEmpty(value)).Distinct(
                            StringComparer.Ordinal).OrderBy(
                                    Function(value As String) value,
                                    StringComparer.Ordinal).ToArray()
            If incompatible.Length > 0 Then
                SetStatus("Связь заменена, но точная физическая привязка несовместима: " &
                          String.Join(", ", incompatible) &
                          ". Перевыберите точную точку аннотации.", True)
            Else
                SetStatus("Связь заменена, но аннотации содержат ошибки и требуют исправления.", True)
            End If
        Else
            SetStatus("Связь заменена, но публикация комплекта заблокирована.", True)
        End If
        Return True
    End Function

    Private Function IssueRequiresExactRepick(ByVal issue As ProjectionAnnotationIssue) As Boolean
        ' Only Incompatible issues qualify. The annotation is looked up by id among dimensions,
        ' then leaders, then level marks, and the first kind that contains it decides the answer.
        If issue Is Nothing OrElse issue.Kind <> ProjectionAnnotationIssueKind.Incompatible Then Return False
        Dim document As ProjectionAnnotationDocument = editorState.Definition.Annotations
        Dim dimension As ProjectionLinearDimensionIntent =
            document.Dimensions.FirstOrDefault(
                Function(item As ProjectionLinearDimensionIntent) String.Equals(item.AnnotationId, issue.AnnotationId, StringComparison.Ordinal))
        If dimension IsNot Nothing Then
            ' True when the side of the dimension bound to the issue's binding has a witness. For
            ' example, FirstWitness is set and FirstFeature.BindingId is "b1", so an issue for
            ' "b1" is true. An issue for "b2" on a second side without a witness is false.
            Return (dimension.FirstWitness IsNot Nothing AndAlso String.Equals(dimension.FirstFeature.BindingId, issue.BindingId, StringComparison.Ordinal)) OrElse
                (dimension.SecondWitness IsNot Nothing AndAlso String.Equals(dimension.SecondFeature.BindingId, issue.BindingId, StringComparison.Ordinal))
        End If
        Dim leader As ProjectionLeaderIntent =
            document.Leaders.FirstOrDefault(
                Function(item As ProjectionLeaderIntent) String.Equals(item.AnnotationId, issue.AnnotationId, StringComparison.Ordinal))
        If leader IsNot Nothing Then
            ' A leader qualifies only if it has an anchor witness and its anchor binding is the
            ' one in the issue.
            Return leader.AnchorWitness IsNot Nothing AndAlso
                String.Equals(leader.AnchorFeature.BindingId, issue.BindingId, StringComparison.Ordinal)
        End If
        Dim levelMark As ProjectionLevelMarkIntent =
            document.LevelMarks.FirstOrDefault(
                Function(item As ProjectionLevelMarkIntent) String.Equals(item.AnnotationId, issue.AnnotationId, StringComparison.Ordinal))
        ' Level marks are compared on their own BindingId, not on a feature.
        Return levelMark IsNot Nothing AndAlso levelMark.AnchorWitness IsNot Nothing AndAlso
            String.Equals(levelMark.BindingId, issue.BindingId, StringComparison.Ordinal)
    End Function

    Private Sub SetPendingRefreshState(ByVal value As Boolean)
        pendingRefreshAfterCommittedRebind = value
        ' Both lists are locked while a rebind awaits refresh, so the selection cannot change
        ' until the committed change has been refreshed.
        oldReferenceInput.Enabled = Not value
        replacementInput.Enabled = Not value
        replaceActionButton.Text = If(value, "Повторить обновление", "Заменить и обновить")
    End Sub

    Private Sub UpdateAffectedCount()
        Dim selected As ReferenceItem = TryCast(oldReferenceInput.SelectedItem, ReferenceItem)
        If selected Is Nothing Then
            affectedLabel.Text = ""
            Return
        End If
        ' A plan-geometry item names exactly one binding. An unresolved item covers every binding
        ' whose reference equals the selected one.
        Dim bindingIds As New HashSet(Of String)(StringComparer.Ordinal)
        If Not String.IsNullOrEmpty(selected.BindingId) Then
            bindingIds.Add(selected.BindingId)
        Else
            For Each binding As SourceElementBinding In editorState.Definition.Annotations.Bindings
                If ProjectionAnnotationEditing.ReferencesEqual(binding.Reference, selected.Reference) Then
                    bindingIds.Add(binding.BindingId)
                End If
            Next
        End If
        ' Counting is by distinct annotation id. For example, with bindings b1 and b2, a dimension
        ' using both and a leader on b2 give a count of 2.
        Dim annotationIds As New HashSet(Of String)(StringComparer.Ordinal)
        For Each dimension As ProjectionLinearDimensionIntent In editorState.Definition.Annotations.Dimensions
            If bindingIds.Contains(dimension.FirstFeature.BindingId) OrElse
                bindingIds.Contains(dimension.SecondFeature.BindingId) Then
                annotationIds.Add(dimension.AnnotationId)
            End If
        Next
        For Each leader As ProjectionLeaderIntent In editorState.Definition.Annotations.Leaders
            If bindingIds.Contains(leader.AnchorFeature.BindingId) Then
                annotationIds.Add(leader.AnnotationId)
            End If
        Next
        For Each levelMark As ProjectionLevelMarkIntent In editorState.Definition.Annotations.LevelMarks
            If bindingIds.Contains(levelMark.BindingId) Then
                annotationIds.Add(levelMark.AnnotationId)
            End If
        Next
        affectedLabel.Text = "Затронуто аннотаций: " & annotationIds.Count.ToString()
    End Sub

    Private Shared Sub AddDistinct(ByVal values As IList(Of SourceElementReference), ByVal value As SourceElementReference)
        ' Linear scan using ReferencesEqual; the first occurrence wins and the insertion order is
        ' kept.
        If values.Any(Function(current As SourceElementReference) ProjectionAnnotationEditing.ReferencesEqual(current, value)) Then Return
        values.Add(value)
    End Sub

    Private Shared Function ReferenceCaption(ByVal reference As SourceElementReference) As String
        If reference.Representation = SourceRepresentation.PlanGeometry Then
            Return "Геометрия плана · " & reference.LogicalKind & " [" & reference.RawElementId & "]"
        End If
        Return reference.LogicalKind & " · " & reference.RawElementId
    End Function

    Private Shared Function PlanPointCaption(ByVal point As ProjectionPickPoint) As String
        ' A circle-centre witness is checked before the curve snap kind and takes precedence over
        ' it.
        If point.Witness.Kind = ProjectionAnchorKind.PlanCircleCenter Then
            Return "Центр окружности"
        End If
        Select Case point.PlanCurveSnapKind
            Case ProjectionPlanCurveSnapKind.Start
                Return "Начало линии или дуги"
            Case ProjectionPlanCurveSnapKind.End
                Return "Конец линии или дуги"
            Case ProjectionPlanCurveSnapKind.Midpoint
                Return "Середина линии или дуги"
            Case ProjectionPlanCurveSnapKind.Vertex
                Return "Вершина линии или дуги"
            Case ProjectionPlanCurveSnapKind.SegmentMidpoint
                Return "Середина сегмента линии или дуги"
            Case Else
                Return "Точка линии или дуги"
        End Select
    End Function

    Private Shared Sub AddRow(ByVal table As TableLayoutPanel, ByVal caption As String, ByVal control As Control)
        ' Assumes every earlier row added exactly two controls. For example, 2 existing controls
        ' give 2 \ 2 = 1, the second row.
        Dim row As Integer = table.Controls.Count \ 2
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 52.0F))
        table.Controls.Add(New Label With {.Text = caption, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, row)
        control.Dock = DockStyle.Fill
        control.Margin = New Padding(3, 8, 3, 8)
        table.Controls.Add(control, 1, row)
    End Sub

    Private Function ActionButton(ByVal text As String, ByVal action As Action, ByVal primary As Boolean, ByVal width As Integer) As Button
        Dim button As New Button With {
            .Text = text,
            .Width = width,
            .Height = 34,
            .Margin = New Padding(7, 0, 0, 0)
        }
        modernStyle.ConfigureButton(button, primary)
        ' Wraps the plain Action so any parameterless method can serve as the click handler.
        AddHandler button.Click, Sub(sender As Object, e As EventArgs) action()
        Return button
    End Function

    Private Sub SetStatus(ByVal message As String, ByVal isError As Boolean)
        statusLabel.Text = message
        ' Errors are shown in dark red; other messages use the style's muted text colour.
        statusLabel.ForeColor = If(isError, Color.DarkRed, BridgeModernDialogStyle.MutedTextColor)
    End Sub

    ''' <summary>
    ''' Combo box entry whose ToString supplies the displayed caption. BindingId is set only for
    ''' plan-geometry bindings in the lost-reference list and stays Nothing for unresolved
    ''' references and replacement candidates.
    ''' </summary>
    Private NotInheritable Class ReferenceItem
        Friend Sub New(ByVal reference As SourceElementReference, ByVal caption As String, Optional ByVal bindingId As String = Nothing)
            Me.Reference = reference
            Me.Caption = caption
            Me.BindingId = bindingId
        End Sub

        Friend ReadOnly Property Reference As SourceElementReference
        Friend ReadOnly Property Caption As String
        Friend ReadOnly Property BindingId As String

        Public Overrides Function ToString() As String
            Return Caption
        End Function
    End Class

End Class
