' Fills the annotation list from the draft's dimensions, leaders, level marks and free texts,
' keeps the list selection matched to the workspace's current annotation id, and loads the
' selected annotation's values into the editor inputs. Reloading and loading run inside an
' EnterSynchronization/ExitSynchronization bracket, so selection events raised while items and
' fields are set are ignored. Contextual UI, measured status and pending-input publication are
' refreshed only after that bracket closes. Exact witness anchors lock the reference and extremum
' inputs, and each locked control's earlier Enabled value is kept in a shared dictionary until it
' is unlocked. Helpers convert stored doubles to the numeric editors' decimal ranges, match combo
' items by value or reference, and build captioned layout rows.
Imports System.Drawing.Drawing2D
Imports Topomatic.ApplicationPlatform
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg
Imports DalvaTec.DrawingCore

Partial Friend NotInheritable Class ProjectionAnnotationPropertiesControl
    Inherits UserControl
    Implements IProjectionAnnotationCanvasHost

    ''' <summary>
    ''' Items are rebuilt in a fixed order of dimensions, leaders, level marks and then free texts,
    ''' so an item's index depends on the counts of the earlier collections. preferredId becomes the
    ''' current id. When it matches no item, allowFallback is True and creation mode is off, the
    ''' first item is chosen instead. LoadSelectedAnnotation is called after the bracket closes
    ''' because it returns at once while IsSynchronizing is true.
    ''' </summary>
    Private Sub ReloadAnnotationList(preferredId As String, Optional allowFallback As Boolean = True)
        EnterSynchronization()
        Try
            automaticDimensionsInput.Checked = Draft.ShowAutomaticDimensions
            annotationList.Items.Clear()
            For Each item In Draft.Dimensions
                annotationList.Items.Add(New AnnotationItem(
                    item.AnnotationId,
                    "Размер · " & CompactProjectionViewCaption(item.ViewId, item.View)))
            Next
            For Each item In Draft.Leaders
                ' A leader whose ViewId equals the canonical id for its projection kind shows only
                ' its text. Any other view id puts the compact view caption between the label and
                ' the text.
                Dim itemText = If(
                    String.Equals(item.ViewId, SheetViewIdentity.CanonicalId(item.View), StringComparison.Ordinal),
                    "Выноска · " & item.Text,
                    "Выноска · " & CompactProjectionViewCaption(item.ViewId, item.View) & " · " & item.Text)
                annotationList.Items.Add(New AnnotationItem(
                    item.AnnotationId,
                    itemText))
            Next
            For Each item In Draft.LevelMarks
                ' On the canonical view, a level mark gets the longer label with the full view
                ' caption. On any other view it gets the shorter label with the compact caption.
                Dim itemText = If(
                    String.Equals(item.ViewId, SheetViewIdentity.CanonicalId(item.View), StringComparison.Ordinal),
                    "Отметка уровня · " & ProjectionViewCaption(item.View),
                    "Уровень · " & CompactProjectionViewCaption(item.ViewId, item.View))
                annotationList.Items.Add(New AnnotationItem(item.AnnotationId, itemText))
            Next
            For Each item In Draft.FreeTexts
                annotationList.Items.Add(New AnnotationItem(
                    item.AnnotationId,
                    "Текст · " & FirstTextLine(item.Text)))
            Next
            ' The id is stored without notification, so nothing is announced for a choice the
            ' fallback below may still replace. SynchronizeListSelection then looks for that id
            ' among the newly built items.
            workspace.SetCurrentAnnotationIdWithoutNotification(preferredId)
            SynchronizeListSelection()
            ' An unmatched, empty or null preferredId leaves no selection. The fallback then
            ' selects index 0 and stores that item's id as current. It is skipped in creation
            ' mode, which keeps an empty selection.
            If allowFallback AndAlso Not creationMode AndAlso annotationList.SelectedIndex < 0 AndAlso annotationList.Items.Count > 0 Then
                annotationList.SelectedIndex = 0
                workspace.SetCurrentAnnotationIdWithoutNotification(
                    DirectCast(annotationList.SelectedItem, AnnotationItem).Id)
            End If
        Finally
            ExitSynchronization()
        End Try
        ' This must stay outside the Try/Finally. Called inside it, the method would see
        ' IsSynchronizing and load nothing.
        LoadSelectedAnnotation()
    End Sub

    ''' <summary>
    ''' Clears the selection, then selects the first item whose id equals CurrentAnnotationId under
    ''' ordinal comparison. When no item matches, including when the current id is empty or null,
    ''' the list ends with nothing selected.
    ''' </summary>
    Private Sub SynchronizeListSelection()
        annotationList.ClearSelected()
        For index = 0 To annotationList.Items.Count - 1
            If String.Equals(DirectCast(annotationList.Items(index), AnnotationItem).Id, CurrentAnnotationId, StringComparison.Ordinal) Then
                annotationList.SelectedIndex = index
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' When TryAllowEditorStateReplacement refuses, the list snaps back to the current annotation
    ''' inside a synchronization bracket, so the snap-back does not re-enter this handler. Otherwise
    ''' the new id is stored, creation mode and the expanded sections are reset, the editor reloads
    ''' and its scroll is reset.
    ''' </summary>
    Private Sub AnnotationSelectionChanged(sender As Object, e As EventArgs)
        ' This ignores the events raised by ClearSelected and by programmatic selection during
        ' synchronization.
        If IsSynchronizing OrElse annotationList.SelectedItem Is Nothing Then Exit Sub
        If Not TryAllowEditorStateReplacement() Then
            EnterSynchronization()
            Try
                SynchronizeListSelection()
            Finally
                ExitSynchronization()
            End Try
            Exit Sub
        End If
        Dim selectedId = DirectCast(annotationList.SelectedItem, AnnotationItem).Id
        If Not String.Equals(CurrentAnnotationId, selectedId, StringComparison.Ordinal) Then
            ' A pending projection pick is cancelled only when the selection moves to a different
            ' id. Reselecting the same item keeps the pick.
            CancelProjectionPick()
        End If
        creationMode = False
        advancedExpanded = False
        bindingDetailsExpanded = False
        workspace.SetCurrentAnnotationIdWithoutNotification(selectedId)
        LoadSelectedAnnotation()
        ResetEditorScroll()
    End Sub

    ''' <summary>
    ''' Searches the current id in dimensions, then leaders, then level marks, then free texts, and
    ''' uses the first match; kindInput is set to 0, 1, 2 or 3 to match. When no collection holds
    ''' the id, kind and fields keep their previous values and only the exact-anchor controls are
    ''' released. pendingInputKeys is cleared because the values just loaded are not user edits.
    ''' Status and UI updates follow once synchronization has ended.
    ''' </summary>
    Private Sub LoadSelectedAnnotation()
        ' The early return prevents a nested load while a reload or another load is already
        ' synchronizing.
        If IsSynchronizing Then Exit Sub
        EnterSynchronization()
        Try
            Dim dimension = Draft.Dimensions.FirstOrDefault(Function(item) String.Equals(item.AnnotationId, CurrentAnnotationId, StringComparison.Ordinal))
            If dimension IsNot Nothing Then
                kindInput.SelectedIndex = 0
                SelectView(dimension.ViewId)
                SelectValue(axisInput, dimension.FirstFeature.Axis)
                SelectReference(
                    firstReferenceInput,
                    workspace.BindingReference(dimension.FirstFeature.BindingId))
                SelectReference(
                    secondReferenceInput,
                    workspace.BindingReference(dimension.SecondFeature.BindingId))
                SelectValue(firstExtremumInput, dimension.FirstFeature.Extremum)
                SelectValue(secondExtremumInput, dimension.SecondFeature.Extremum)
                SetOffsetInputs(dimension.PaperManualOffset)
                ' Nothing maps to text mode 0 and an empty string to mode 1; both leave the text
                ' box empty and differ only by the mode index. Any other string selects mode 2 and
                ' is shown.
                If dimension.TextOverride Is Nothing Then
                    TextModeInput.SelectedIndex = 0
                    AnnotationTextInput.Text = String.Empty
                ElseIf dimension.TextOverride.Length = 0 Then
                    TextModeInput.SelectedIndex = 1
                    AnnotationTextInput.Text = String.Empty
                Else
                    TextModeInput.SelectedIndex = 2
                    AnnotationTextInput.Text = dimension.TextOverride
                End If
                UpdateExactControls(dimension, Nothing, Nothing)
            Else
                Dim leader = Draft.Leaders.FirstOrDefault(Function(item) String.Equals(item.AnnotationId, CurrentAnnotationId, StringComparison.Ordinal))
                If leader IsNot Nothing Then
                    kindInput.SelectedIndex = 1
                    SelectView(leader.ViewId)
                    SelectValue(axisInput, leader.AnchorFeature.Axis)
                    SelectReference(
                        firstReferenceInput,
                        workspace.BindingReference(leader.AnchorFeature.BindingId))
                    SelectValue(firstExtremumInput, leader.AnchorFeature.Extremum)
                    SetOffsetInputs(leader.PaperManualOffset)
                    ' A leader's text is always loaded with explicit text mode 2.
                    TextModeInput.SelectedIndex = 2
                    AnnotationTextInput.Text = leader.Text
                    UpdateExactControls(Nothing, leader, Nothing)
                Else
                    Dim level = Draft.LevelMarks.FirstOrDefault(Function(item) String.Equals(item.AnnotationId, CurrentAnnotationId, StringComparison.Ordinal))
                    If level IsNot Nothing Then
                        kindInput.SelectedIndex = 2
                        SelectView(level.ViewId)
                        SelectReference(firstReferenceInput, workspace.BindingReference(level.BindingId))
                        SetOffsetInputs(level.PaperManualOffset)
                        ' The exact double is kept as the committed value, with a decimal for
                        ' display. DecimalForDatum throws for elevations outside ±1,000,000, which
                        ' is the range ConfigureDatumElevation gives the editor.
                        SelectValue(LevelDatumModeInput, level.DatumMode)
                        ExactNumeric(LevelDatumElevationInput) _
                            .LoadCommitted(level.DatumElevationMetres, DecimalForDatum(level.DatumElevationMetres))
                        UpdateExactControls(Nothing, Nothing, level)
                    Else
                        Dim freeText = Draft.FreeTexts.FirstOrDefault(
                            Function(item) String.Equals(item.AnnotationId, CurrentAnnotationId, StringComparison.Ordinal))
                        If freeText IsNot Nothing Then
                            kindInput.SelectedIndex = 3
                            ' Free text has no view, axis or binding to load. Its paper top-left
                            ' position is shown in the offset inputs.
                            SetOffsetInputs(freeText.PaperTopLeft)
                            AnnotationTextInput.Text = freeText.Text
                        End If
                        UpdateExactControls(Nothing, Nothing, Nothing)
                    End If
                End If
            End If
            pendingInputKeys = EditorInputKey.None
        Finally
            ExitSynchronization()
        End Try
        UpdateContextualUi()
        UpdateMeasuredStatus()
        PublishPendingAnnotationInputChanged()
    End Sub

    ''' <summary>
    ''' Locks the anchor inputs of each side that has a witness, fills the anchor info labels and
    ''' sets which repick and convert buttons show. A dimension offers conversion only when at least
    ''' one side is locked, neither witness is a section contour point, and both bindings resolve to
    ''' the Model representation. A level mark always locks its first reference and never offers
    ''' conversion. With no annotation, every lock is released and every action is hidden.
    ''' </summary>
    Private Sub UpdateExactControls(
        dimensionValue As ProjectionLinearDimensionIntent,
        leaderValue As ProjectionLeaderIntent,
        levelValue As ProjectionLevelMarkIntent)
        If dimensionValue IsNot Nothing Then
            Dim firstLocked = dimensionValue.FirstWitness IsNot Nothing
            Dim secondLocked = dimensionValue.SecondWitness IsNot Nothing
            SetExactAnchorLock(firstReferenceInput, firstLocked)
            SetExactAnchorLock(firstExtremumInput, firstLocked)
            SetExactAnchorLock(secondReferenceInput, secondLocked)
            SetExactAnchorLock(secondExtremumInput, secondLocked)
            firstAnchorInfoLabel.Visible = firstLocked
            secondAnchorInfoLabel.Visible = secondLocked
            firstAnchorInfoLabel.Text =
                If(firstLocked, FormatAnchorInfo("Первая", dimensionValue.FirstWitness), String.Empty)
            secondAnchorInfoLabel.Text =
                If(secondLocked, FormatAnchorInfo("Вторая", dimensionValue.SecondWitness), String.Empty)
            repickFirstButton.Text = "Перевыбрать первую точку"
            ' For example, a first witness of kind ModelVertex, no second witness and Model
            ' bindings on both sides give firstLocked True, so the convert button shows. If the
            ' second witness were a SectionContourPoint, it would be hidden.
            SetExactActionVisibility(True, True,
                (firstLocked OrElse secondLocked) _
                    AndAlso Not IsSectionContourWitness(dimensionValue.FirstWitness) _
                    AndAlso Not IsSectionContourWitness(dimensionValue.SecondWitness) _
                    AndAlso workspace.BindingReference(dimensionValue.FirstFeature.BindingId).Representation =
                        SourceRepresentation.Model _
                    AndAlso workspace.BindingReference(dimensionValue.SecondFeature.BindingId).Representation =
                        SourceRepresentation.Model)
        ElseIf leaderValue IsNot Nothing Then
            Dim firstLocked = leaderValue.AnchorWitness IsNot Nothing
            SetExactAnchorLock(firstReferenceInput, firstLocked)
            SetExactAnchorLock(firstExtremumInput, firstLocked)
            SetExactAnchorLock(secondReferenceInput, False)
            SetExactAnchorLock(secondExtremumInput, False)
            firstAnchorInfoLabel.Visible = firstLocked
            secondAnchorInfoLabel.Visible = False
            firstAnchorInfoLabel.Text =
                If(firstLocked, FormatAnchorInfo("Привязка", leaderValue.AnchorWitness), String.Empty)
            secondAnchorInfoLabel.Text = String.Empty
            repickFirstButton.Text = "Перевыбрать привязку"
            SetExactActionVisibility(True, False,
                firstLocked AndAlso Not IsSectionContourWitness(leaderValue.AnchorWitness) _
                    AndAlso workspace.BindingReference(leaderValue.AnchorFeature.BindingId).Representation =
                        SourceRepresentation.Model)
        ElseIf levelValue IsNot Nothing Then
            SetExactAnchorLock(firstReferenceInput, True)
            SetExactAnchorLock(firstExtremumInput, False)
            SetExactAnchorLock(secondReferenceInput, False)
            SetExactAnchorLock(secondExtremumInput, False)
            firstAnchorInfoLabel.Visible = True
            secondAnchorInfoLabel.Visible = False
            ' FormatAnchorInfo reads witness.Kind directly, so this branch needs a level mark
            ' whose AnchorWitness is not Nothing.
            firstAnchorInfoLabel.Text = FormatAnchorInfo("Привязка", levelValue.AnchorWitness)
            secondAnchorInfoLabel.Text = String.Empty
            repickFirstButton.Text = "Перевыбрать привязку"
            SetExactActionVisibility(True, False, False)
        Else
            SetExactAnchorLock(firstReferenceInput, False)
            SetExactAnchorLock(firstExtremumInput, False)
            SetExactAnchorLock(secondReferenceInput, False)
            SetExactAnchorLock(secondExtremumInput, False)
            firstAnchorInfoLabel.Visible = False
            secondAnchorInfoLabel.Visible = False
            SetExactActionVisibility(False, False, False)
        End If
    End Sub

    ''' <summary>
    ''' Nothing is treated as "not a section contour", so an unlocked side does not block
    ''' conversion.
    ''' </summary>
    Private Shared Function IsSectionContourWitness(witness As ProjectionAnchorWitness) As Boolean
        Return witness IsNot Nothing AndAlso
            witness.Kind = ProjectionAnchorKind.SectionContourPoint
    End Function

    ''' <summary>
    ''' The intended flags record the requested visibility apart from Visible, which in WinForms
    ''' reads False whenever a parent is hidden. The action row height is then recalculated from the
    ''' new state.
    ''' </summary>
    Private Sub SetExactActionVisibility(
        showFirst As Boolean,
        showSecond As Boolean,
        showConversion As Boolean)
        repickFirstIntendedVisible = showFirst
        repickSecondIntendedVisible = showSecond
        convertToSemanticIntendedVisible = showConversion
        repickFirstButton.Visible = showFirst
        repickSecondButton.Visible = showSecond
        convertToSemanticButton.Visible = showConversion
        UpdateExactActionsRowHeight()
    End Sub


    ''' <summary>
    ''' On lock, the control's Enabled value is stored only the first time, so repeated locks keep
    ''' the earliest value. On unlock, that value is restored and its entry removed. Unlocking a
    ''' control that was never locked leaves it untouched. For example, a control disabled before
    ''' locking is still disabled after unlocking.
    ''' </summary>
    Private Sub SetExactAnchorLock(control As Control, locked As Boolean)
        If locked Then
            If Not exactAnchorLockPriorEnabled.ContainsKey(control) Then
                exactAnchorLockPriorEnabled.Add(control, control.Enabled)
            End If
            control.Enabled = False
        Else
            Dim priorEnabled As Boolean
            If exactAnchorLockPriorEnabled.TryGetValue(control, priorEnabled) Then
                exactAnchorLockPriorEnabled.Remove(control)
                control.Enabled = priorEnabled
            End If
        End If
    End Sub

    ''' <summary>
    ''' A projected intersection with no physical world point is shown by its projected U and V.
    ''' Every other case, including intersections that do resolve, shows WorldPoint X, Y and Z.
    ''' Numbers use the current culture with up to six decimals, so 1.5 prints as "1.5" or "1,5".
    ''' </summary>
    Private Shared Function FormatAnchorInfo(prefix As String, witness As ProjectionAnchorWitness) As String
        If witness.Kind = ProjectionAnchorKind.ProjectedIntersection Then
            Dim payload = witness.ProjectedIntersection
            Dim physicalPoint As ModelPoint3 = Nothing
            If Not payload.TryGetPhysicalWorldPoint(physicalPoint) Then
                Return String.Format(
                    System.Globalization.CultureInfo.CurrentCulture,
                    "{0}: {1} · U={2:0.######}; V={3:0.######} м",
                    prefix, AnchorKindCaption(witness.Kind),
                    payload.ProjectedPoint.U, payload.ProjectedPoint.V)
            End If
        End If
        Dim point = witness.WorldPoint
        Return String.Format(
            System.Globalization.CultureInfo.CurrentCulture,
            "{0}: {1} · X={2:0.######}; Y={3:0.######}; Z={4:0.######} м",
            prefix, AnchorKindCaption(witness.Kind), point.X, point.Y, point.Z)
    End Function

    ''' <summary>
    ''' An unlisted kind throws instead of returning a caption. A new anchor kind therefore needs a
    ''' case here, or FormatAnchorInfo will fail for it.
    ''' </summary>
    Private Shared Function AnchorKindCaption(kind As ProjectionAnchorKind) As String
        Select Case kind
            Case ProjectionAnchorKind.ModelVertex
                Return "Вершина"
            Case ProjectionAnchorKind.ModelEdgeMidpoint
                Return "Середина ребра"
            Case ProjectionAnchorKind.PlanCircleCenter
                Return "Центр окружности"
            Case ProjectionAnchorKind.PlanCurvePoint
                Return "Точка линии или дуги"
            Case ProjectionAnchorKind.SectionContourPoint
                Return "Точка контура сечения"
            Case ProjectionAnchorKind.ModelEdgePoint
                Return "Точка ребра"
            Case ProjectionAnchorKind.ProjectedIntersection
                Return "Пересечение в проекции"
            Case Else
                Throw New ArgumentOutOfRangeException(NameOf(kind))
        End Select
    End Function

    ''' <summary>
    ''' Unlike AnchorKindCaption, an unlisted snap kind falls back to the generic line-or-arc
    ''' caption instead of throwing.
    ''' </summary>
    Private Shared Function PlanCurveSnapCaption(kind As ProjectionPlanCurveSnapKind) As String
        Select Case kind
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
            Case ProjectionPlanCurveSnapKind.Nearest
                Return "Точка линии или дуги"
            Case Else
                Return "Точка линии или дуги"
        End Select
    End Function



    ''' <summary>
    ''' Reports the preview's measured value for the current annotation. For a dimension, metres
    ''' become millimetres rounded to three decimals, so 1.2345 m is shown as "1234.5". For a level
    ''' mark, world elevation is shown in metres. For leaders, free text, a missing preview or an
    ''' empty current id, nothing is raised and the earlier status stays.
    ''' </summary>
    Private Sub UpdateMeasuredStatus()
        If PreviewCandidate Is Nothing OrElse String.IsNullOrEmpty(CurrentAnnotationId) Then Exit Sub
        Dim dimension = PreviewCandidate.Result.AnnotationResolution.Dimensions.FirstOrDefault(
            Function(item) String.Equals(item.Intent.AnnotationId, CurrentAnnotationId, StringComparison.Ordinal))
        If dimension IsNot Nothing Then
            RaiseStatus(
                "Размер по модели: " & (dimension.MeasuredMetres * 1000.0R).ToString("0.###") &
                " мм. Ручной текст задаётся отдельно.", False)
        Else
            Dim level = PreviewCandidate.Result.AnnotationResolution.LevelMarks.FirstOrDefault(
                Function(item) String.Equals(item.Intent.AnnotationId, CurrentAnnotationId, StringComparison.Ordinal))
            If level IsNot Nothing Then
                RaiseStatus("Отметка берётся из Z исходной геометрии: " &
                            level.WorldElevationMetres.ToString("0.###",
                                System.Globalization.CultureInfo.CurrentCulture) & " м.", False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' This requires a ViewChoice to be selected in viewInput. With no selection, reading Value
    ''' fails.
    ''' </summary>
    Private Function SelectedView() As ProjectionKind
        Return DirectCast(viewInput.SelectedItem, ViewChoice).Value
    End Function

    Private Function SelectedViewId() As String
        Return DirectCast(viewInput.SelectedItem, ViewChoice).ViewId
    End Function
    Private Function SelectedAxis() As SemanticAxis
        Return CType(axisInput.SelectedItem, SemanticAxis)
    End Function

    ''' <summary>
    ''' With no selected item, this falls back to Absolute.
    ''' </summary>
    Private Function SelectedLevelDatumMode() As ProjectionLevelDatumMode
        Return If(LevelDatumModeInput.SelectedItem Is Nothing,
            ProjectionLevelDatumMode.Absolute,
            CType(LevelDatumModeInput.SelectedItem, ProjectionLevelDatumMode))
    End Function

    Private Shared Function SelectedExtremum(input As ComboBox) As SemanticExtremum
        Return CType(input.SelectedItem, SemanticExtremum)
    End Function

    ''' <summary>
    ''' The message is meant for the user, so a caller can show it when no model reference item is
    ''' selected.
    ''' </summary>
    Private Shared Function SelectedReference(input As ComboBox) As SourceElementReference
        Dim item = TryCast(input.SelectedItem, ReferenceItem)
        If item Is Nothing Then Throw New InvalidOperationException("Выберите модель.")
        Return item.Reference
    End Function

    ''' <summary>
    ''' Each axis is captured through its exact editor with its own caption. If a capture throws, no
    ''' offset is built.
    ''' </summary>
    Private Function CaptureOffset() As PaperPoint2
        Return New PaperPoint2(
            ExactNumeric(offsetXInput).CaptureExactValue("Смещение X"),
            ExactNumeric(offsetYInput).CaptureExactValue("Смещение Y"))
    End Function

    ''' <summary>
    ''' Both values are converted before either editor is written. An out-of-range Y therefore
    ''' throws before X has changed.
    ''' </summary>
    Private Sub SetOffsetInputs(offset As PaperPoint2)
        Dim xDisplay = DecimalForOffset(offset.X)
        Dim yDisplay = DecimalForOffset(offset.Y)
        ExactNumeric(offsetXInput).LoadCommitted(offset.X, xDisplay)
        ExactNumeric(offsetYInput).LoadCommitted(offset.Y, yDisplay)
    End Sub

    Private Shared Function ExactNumeric(input As NumericUpDown) As ExactNumericUpDown
        Return DirectCast(input, ExactNumericUpDown)
    End Function

    ''' <summary>
    ''' The limits match ConfigureOffset's ±100000 range. A value outside it throws instead of being
    ''' clamped.
    ''' </summary>
    Private Shared Function DecimalForOffset(value As Double) As Decimal
        If value < -100000.0R OrElse value > 100000.0R Then
            Throw New InvalidOperationException("Смещение не помещается в редактор.")
        End If
        Return CDec(value)
    End Function

    ''' <summary>
    ''' The limits match ConfigureDatumElevation's ±1,000,000 range.
    ''' </summary>
    Private Shared Function DecimalForDatum(value As Double) As Decimal
        If value < -1000000.0R OrElse value > 1000000.0R Then
            Throw New InvalidOperationException("Отметка условного нуля не помещается в редактор.")
        End If
        Return CDec(value)
    End Function

    ''' <summary>
    ''' Unlike the offset and datum conversions, this one clamps to the editor's own limits. With
    ''' Minimum 0 and Maximum 1000000, -5 shows as 0 and 2e6 shows as 1000000.
    ''' </summary>
    Private Shared Function SafeGroupSpacingDisplay(value As Double, input As NumericUpDown) As Decimal
        If value <= CDbl(input.Minimum) Then Return input.Minimum
        If value >= CDbl(input.Maximum) Then Return input.Maximum
        Return CDec(value)
    End Function

    ''' <summary>
    ''' Object.Equals compares boxed items by value, so enum entries match the passed value. When
    ''' nothing matches, the current selection stays unchanged.
    ''' </summary>
    Private Shared Sub SelectValue(combo As ComboBox, value As Object)
        For index = 0 To combo.Items.Count - 1
            If Object.Equals(combo.Items(index), value) Then
                combo.SelectedIndex = index
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' An unmatched view id leaves the previous view selected.
    ''' </summary>
    Private Sub SelectView(viewId As String)
        For index = 0 To viewInput.Items.Count - 1
            Dim item = TryCast(viewInput.Items(index), ViewChoice)
            If item IsNot Nothing AndAlso String.Equals(item.ViewId, viewId, StringComparison.Ordinal) Then
                viewInput.SelectedIndex = index
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' When no item matches through ReferencesEqual, a new ReferenceItem is appended and selected.
    ''' Repeated loads of unlisted references can therefore grow the combo. Its caption is
    ''' provisionalCaption, or BindingReferenceCaption when that is Nothing.
    ''' </summary>
    Private Sub SelectReference(
        combo As ComboBox,
        reference As SourceElementReference,
        Optional provisionalCaption As String = Nothing)
        For index = 0 To combo.Items.Count - 1
            Dim item = TryCast(combo.Items(index), ReferenceItem)
            If item IsNot Nothing AndAlso ProjectionAnnotationEditing.ReferencesEqual(item.Reference, reference) Then
                combo.SelectedIndex = index
                Exit Sub
            End If
        Next
        combo.Items.Add(New ReferenceItem(
            reference, If(provisionalCaption, BindingReferenceCaption(reference))))
        combo.SelectedIndex = combo.Items.Count - 1
    End Sub

    ''' <summary>
    ''' Plan geometry is labelled with its logical kind and raw element id. Every other
    ''' representation is labelled as an unavailable link with its raw id.
    ''' </summary>
    Private Shared Function BindingReferenceCaption(reference As SourceElementReference) As String
        If reference.Representation = SourceRepresentation.PlanGeometry Then
            Return "Геометрия плана · " & reference.LogicalKind &
                " [" & reference.RawElementId & "]"
        End If
        Return "Недоступная связь · " & reference.RawElementId
    End Function

    ''' <summary>
    ''' Manual creation is available only in creation mode with the advanced section open, no pick
    ''' stage active, and an enabled view without a section mode. The manual dimension button also
    ''' needs both references to be Model, and the leader button needs the first one to be Model.
    ''' The pick-bounds buttons need only the right kind. A button that is Nothing is skipped.
    ''' </summary>
    Private Sub UpdateManualModelActions()
        Dim available = creationMode AndAlso advancedExpanded AndAlso
            workspace.PickStage = PickStage.None AndAlso
            viewInput.SelectedItem IsNot Nothing AndAlso
            DirectCast(viewInput.SelectedItem, ViewChoice).Enabled AndAlso
            DirectCast(viewInput.SelectedItem, ViewChoice).SectionMode = ProjectionSectionMode.None
        Dim pointMode = kindInput.SelectedIndex = 0
        Dim leaderMode = kindInput.SelectedIndex = 1
        If manualDimensionButton IsNot Nothing Then
            manualDimensionButton.Enabled = available AndAlso pointMode AndAlso
                SelectedReferenceOrNothing(firstReferenceInput) IsNot Nothing AndAlso
                SelectedReferenceOrNothing(firstReferenceInput).Representation = SourceRepresentation.Model AndAlso
                SelectedReferenceOrNothing(secondReferenceInput) IsNot Nothing AndAlso
                SelectedReferenceOrNothing(secondReferenceInput).Representation = SourceRepresentation.Model
        End If
        If pickDimensionBoundsButton IsNot Nothing Then
            pickDimensionBoundsButton.Enabled = available AndAlso pointMode
        End If
        If manualLeaderButton IsNot Nothing Then
            manualLeaderButton.Enabled = available AndAlso leaderMode AndAlso
                SelectedReferenceOrNothing(firstReferenceInput) IsNot Nothing AndAlso
                SelectedReferenceOrNothing(firstReferenceInput).Representation = SourceRepresentation.Model
        End If
        If pickLeaderBoundsButton IsNot Nothing Then
            pickLeaderBoundsButton.Enabled = available AndAlso leaderMode
        End If
    End Sub

    ''' <summary>
    ''' This sets the ±100000 range that DecimalForOffset checks, with three decimals.
    ''' </summary>
    Private Shared Sub ConfigureOffset(input As NumericUpDown)
        input.Minimum = -100000
        input.Maximum = 100000
        input.DecimalPlaces = 3
        input.Increment = 1
    End Sub

    ''' <summary>
    ''' This sets the ±1,000,000 range that DecimalForDatum checks, stepping by 0.1.
    ''' </summary>
    Private Shared Sub ConfigureDatumElevation(input As NumericUpDown)
        input.Minimum = -1000000
        input.Maximum = 1000000
        input.DecimalPlaces = 3
        input.Increment = 0.1D
    End Sub

    ''' <summary>
    ''' Seven decimal places let small spacing values display. SafeGroupSpacingDisplay clamps to
    ''' this 0 to 1,000,000 range.
    ''' </summary>
    Private Shared Sub ConfigureGroupSpacing(input As NumericUpDown)
        input.Minimum = 0
        input.Maximum = 1000000
        input.DecimalPlaces = 7
        input.Increment = 1
    End Sub

    ''' <summary>
    ''' The caption is taken to be the first Label in the control's parent table, which is how
    ''' AddContextRow builds rows. When the parent is not a TableLayoutPanel, or has no label,
    ''' nothing changes.
    ''' </summary>
    Private Shared Sub SetRowCaption(control As Control, caption As String)
        Dim table = TryCast(control.Parent, TableLayoutPanel)
        If table Is Nothing Then Exit Sub
        Dim label = table.Controls.OfType(Of Label)().FirstOrDefault()
        If label IsNot Nothing Then label.Text = caption
    End Sub

    ''' <summary>
    ''' Cuts at the first line feed and treats Nothing as empty. A carriage return before the line
    ''' feed is kept, so "a" &amp; vbCrLf &amp; "b" gives "a" &amp; vbCr.
    ''' </summary>
    Private Shared Function FirstTextLine(value As String) As String
        Dim result = If(value, String.Empty)
        Dim lineEnd = result.IndexOf(ChrW(10))
        If lineEnd >= 0 Then result = result.Substring(0, lineEnd)
        Return result
    End Function

    ''' <summary>
    ''' Builds a two-column row split 42/58, with the caption label in column 0 and the control
    ''' filling column 1. It is added to the table at the given height through
    ''' AddContextFullWidthRow.
    ''' </summary>
    Private Shared Function AddContextRow(
        table As TableLayoutPanel, caption As String, control As Control, height As Integer) As ContextRow
        Dim layout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1, .Margin = Padding.Empty}
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 42.0F))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 58.0F))
        layout.Controls.Add(New Label() With {.Text = caption, .Dock = DockStyle.Fill, .TextAlign = System.Drawing.ContentAlignment.MiddleLeft}, 0, 0)
        control.Dock = DockStyle.Fill
        control.Margin = New Padding(3, 4, 3, 4)
        layout.Controls.Add(control, 1, 0)
        Return AddContextFullWidthRow(table, layout, height)
    End Function

End Class
