' Hosts a WinForms editor for a set of projection view settings: the canonical front, top and left
' views and, in exact-identity mode, extra left views and sections. A load validates the views and
' stores them in a dictionary keyed by view id. LoadActiveView copies the active view into the
' controls. Each control handler builds a changed copy and sends it through ReplaceActive, which
' reconciles projection links, may consult the host through events, stores the result and raises
' DraftChanged. The updateDepth counter is raised around every programmatic control update so that
' handlers ignore those echoes.
Imports System.Collections.ObjectModel
Imports DalvaTec.DrawingCore

Friend NotInheritable Class ProjectionViewsEditorControl
    Inherits UserControl

    ''' <summary>
    ''' Only its length is read: three views is the exact count LoadDraft requires and the minimum
    ''' LoadDraftCore requires.
    ''' </summary>
    Private Shared ReadOnly ViewOrder As ProjectionKind() = {ProjectionKind.Front, ProjectionKind.Top, ProjectionKind.Left}

    ''' <summary>
    ''' Working copy of every view, keyed by ordinal view id. Entries are replaced wholesale by
    ''' StoreDraft, never mutated, and display or event order always comes from OrderedViewsById.
    ''' </summary>
    Private ReadOnly draft As New Dictionary(Of String, ProjectionViewSettings)(StringComparer.Ordinal)
    ''' <summary>
    ''' Per view id, the paper offset shift the ImplicitLinkBreakRequested handler applied when it
    ''' unlinked that view. CaptureAutomaticCompositionViews subtracts it; a manual offset edit or
    ''' link toggle drops it.
    ''' </summary>
    Private ReadOnly automaticCompositionCompensation As New Dictionary(Of String, PaperPoint2)(StringComparer.Ordinal)
    ''' <summary>
    ''' Per view id, the group keys whose element rows are hidden in the grid. A load fills each
    ''' view's set with every group, so all start collapsed; views added later start with an empty
    ''' set, so all start expanded. Every draft key needs an entry, because RebuildSectionGrid
    ''' indexes it directly.
    ''' </summary>
    Private ReadOnly collapsedGroups As New Dictionary(Of String, HashSet(Of String))(StringComparer.Ordinal)
    ''' <summary>
    ''' Owned by this control and disposed in Dispose.
    ''' </summary>
    Private ReadOnly modernStyle As New BridgeModernDialogStyle()

    ''' <summary>
    ''' Replaced on each load; the grid, group toggling and the elements hint all read it.
    ''' </summary>
    Private choices As IReadOnlyList(Of ProjectionElementChoice) = Array.Empty(Of ProjectionElementChoice)()
    Private drawingKind As ProjectionDrawingKind
    Private currentSourceFrame As SourceFrame
    ''' <summary>
    ''' Id of the view shown in the controls. Once a draft is loaded it must be a draft key, because
    ''' most members index draft with it.
    ''' </summary>
    Private activeViewIdValue As String = "front"
    ''' <summary>
    ''' True only after LoadDraftById. It selects the id-based link reconciler and allows adding and
    ''' removing extra views.
    ''' </summary>
    Private exactIdentityEditing As Boolean
    ''' <summary>
    ''' Nesting counter for programmatic updates. Control handlers return while it is above zero, so
    ''' filling controls from the draft never writes back into it. Every increment is paired with a
    ''' decrement in a Finally block.
    ''' </summary>
    Private updateDepth As Integer
    ''' <summary>
    ''' Sheet scale denominator, used by any view without its own override; 100 means 1:100.
    ''' </summary>
    Private globalScaleDenominatorValue As Double = 100
    ''' <summary>
    ''' Called with the front view to list the available beam rows. It may be Nothing, return
    ''' Nothing or throw, and RefreshBeamRowAvailabilityCore turns each of these cases into an empty
    ''' availability.
    ''' </summary>
    Private beamRowProvider As Func(Of ProjectionViewSettings, ProjectionBeamRowAvailability)
    Private extraSectionCandidateFactoryValue As Func(Of ProjectionExtraSectionRequest, ProjectionViewSettings)
    ''' <summary>
    ''' Starts empty so that ApplyBeamRowAvailabilityToControls and DefaultBeamRowNumber can run
    ''' before any provider has been called.
    ''' </summary>
    Private beamRowAvailability As ProjectionBeamRowAvailability = New ProjectionBeamRowAvailability(
        Array.Empty(Of Integer)(),
        String.Empty)

    Private ReadOnly viewSelectorValue As New ComboBox()
    Private ReadOnly enabledValue As New CheckBox()
    Private ReadOnly linkedToFrontValue As New CheckBox()
    Private ReadOnly linkModeLabelValue As New Label()
    Private ReadOnly offsetXValue As New NumericUpDown()
    Private ReadOnly offsetYValue As New NumericUpDown()
    Private ReadOnly hiddenModeValue As New ComboBox()
    Private ReadOnly overrideScaleValue As New CheckBox()
    Private ReadOnly viewScaleValue As New NumericUpDown()
    Private ReadOnly sectionModeValue As New ComboBox()
    Private ReadOnly sectionMetadataButtonValue As New Button()
    Private ReadOnly sectionMetadataSummaryLabelValue As New Label()
    Private ReadOnly sectionCoordinateValue As New NumericUpDown()
    Private ReadOnly beamRowNumberValue As New ComboBox()
    Private ReadOnly beamRowDiagnosticLabelValue As New Label()
    Private ReadOnly hatchEnabledValue As New CheckBox()
    Private ReadOnly hatchAngleValue As New NumericUpDown()
    Private ReadOnly hatchSpacingValue As New NumericUpDown()
    Private ReadOnly sectionElementsGridValue As New DataGridView()
    Private ReadOnly absoluteCoordinateLabelValue As New Label()
    Private ReadOnly sectionCoordinateCaptionValue As New Label()
    Private ReadOnly sectionElementsHintValue As New Label()
    Private ReadOnly extraViewsHintValue As New Label()
    Private ReadOnly addExtraViewButtonValue As New Button()
    Private ReadOnly addExtraSectionButtonValue As New Button()
    Private ReadOnly removeViewButtonValue As New Button()
    Private ReadOnly collectionErrorLabelValue As New Label()

    ''' <summary>
    ''' Raised after any accepted change to the stored draft.
    ''' </summary>
    Friend Event DraftChanged As EventHandler
    ''' <summary>
    ''' Raised before a user toggle of the projection link is stored; the handler can cancel it or
    ''' supply a replacement view.
    ''' </summary>
    Friend Event LinkToggleRequested As EventHandler(Of ProjectionViewLinkToggleEventArgs)
    ''' <summary>
    ''' Raised when a change would unlink enabled views that were linked. The handler can cancel or
    ''' supply replacement views, and their offset differences become automatic compensations.
    ''' </summary>
    Friend Event ImplicitLinkBreakRequested As EventHandler(Of ProjectionViewImplicitUnlinkEventArgs)
    ''' <summary>
    ''' Raised before an extra view is added or removed; cancelling makes that operation throw with
    ''' the handler's message.
    ''' </summary>
    Friend Event ViewCollectionChangeRequested As EventHandler(Of ProjectionViewCollectionChangeEventArgs)

    ''' <summary>
    ''' Builds and styles the controls before wiring the handlers, so the property settings in
    ''' BuildInterface fire no editor logic. No draft exists until LoadDraft or LoadDraftById is
    ''' called.
    ''' </summary>
    Friend Sub New()
        AutoScroll = True
        BackColor = BridgeModernDialogStyle.CardColor
        Font = modernStyle.RegularFont
        BuildInterface()
        WireEvents()
    End Sub

    ''' <summary>
    ''' The control properties below return the live child controls. A caller that sets their values
    ''' therefore triggers the same handlers as the user does.
    ''' </summary>
    Friend ReadOnly Property ViewSelectorControl As ComboBox
        Get
            Return viewSelectorValue
        End Get
    End Property

    Friend ReadOnly Property EnabledControl As CheckBox
        Get
            Return enabledValue
        End Get
    End Property

    Friend ReadOnly Property LinkedToFrontControl As CheckBox
        Get
            Return linkedToFrontValue
        End Get
    End Property

    Friend ReadOnly Property LinkModeLabelControl As Label
        Get
            Return linkModeLabelValue
        End Get
    End Property

    Friend ReadOnly Property OffsetXControl As NumericUpDown
        Get
            Return offsetXValue
        End Get
    End Property

    Friend ReadOnly Property OffsetYControl As NumericUpDown
        Get
            Return offsetYValue
        End Get
    End Property

    Friend ReadOnly Property HiddenModeControl As ComboBox
        Get
            Return hiddenModeValue
        End Get
    End Property

    Friend ReadOnly Property OverrideScaleCheck As CheckBox
        Get
            Return overrideScaleValue
        End Get
    End Property

    Friend ReadOnly Property ViewScaleInput As NumericUpDown
        Get
            Return viewScaleValue
        End Get
    End Property

    Friend ReadOnly Property SectionModeControl As ComboBox
        Get
            Return sectionModeValue
        End Get
    End Property

    Friend ReadOnly Property SectionMetadataButtonControl As Button
        Get
            Return sectionMetadataButtonValue
        End Get
    End Property

    Friend ReadOnly Property SectionMetadataSummaryLabelControl As Label
        Get
            Return sectionMetadataSummaryLabelValue
        End Get
    End Property

    Friend ReadOnly Property SectionCoordinateControl As NumericUpDown
        Get
            Return sectionCoordinateValue
        End Get
    End Property

    Friend ReadOnly Property BeamRowNumberControl As ComboBox
        Get
            Return beamRowNumberValue
        End Get
    End Property

    Friend ReadOnly Property BeamRowDiagnosticLabelControl As Label
        Get
            Return beamRowDiagnosticLabelValue
        End Get
    End Property

    Friend ReadOnly Property HatchEnabledControl As CheckBox
        Get
            Return hatchEnabledValue
        End Get
    End Property

    Friend ReadOnly Property HatchAngleControl As NumericUpDown
        Get
            Return hatchAngleValue
        End Get
    End Property

    Friend ReadOnly Property HatchSpacingControl As NumericUpDown
        Get
            Return hatchSpacingValue
        End Get
    End Property

    Friend ReadOnly Property SectionElementsGridControl As DataGridView
        Get
            Return sectionElementsGridValue
        End Get
    End Property

    Friend ReadOnly Property AbsoluteCoordinateLabelControl As Label
        Get
            Return absoluteCoordinateLabelValue
        End Get
    End Property

    ''' <summary>
    ''' Requires a loaded draft: before a load the dictionary is empty and the lookup throws
    ''' KeyNotFoundException.
    ''' </summary>
    Friend ReadOnly Property ActiveView As ProjectionKind
        Get
            Return draft(activeViewIdValue).View
        End Get
    End Property

    Friend ReadOnly Property ActiveViewId As String
        Get
            Return activeViewIdValue
        End Get
    End Property

    Friend ReadOnly Property GlobalScaleDenominator As Double
        Get
            Return globalScaleDenominatorValue
        End Get
    End Property

    ''' <summary>
    ''' Returns a new read-only list on each call, in canonical order followed by extra ids in
    ''' ordinal order. Later edits do not change a list that was already returned.
    ''' </summary>
    Friend ReadOnly Property DraftViews As IReadOnlyList(Of ProjectionViewSettings)
        Get
            Return New ReadOnlyCollection(Of ProjectionViewSettings)(OrderedDraftViews().ToList())
        End Get
    End Property

    ''' <summary>
    ''' Returns all choices when the settings use another selection mode. In Selected mode it keeps
    ''' only non-null choices whose reference equals one of settings.References under
    ''' FullReferenceEquals, in input order. Example: choices A, B and C with References holding
    ''' only B give [B].
    ''' </summary>
    Friend Shared Function EffectiveElementChoices(
            settings As ProjectionDrawingSettings,
            elementChoices As IEnumerable(Of ProjectionElementChoice)) As IReadOnlyList(Of ProjectionElementChoice)

        If settings Is Nothing Then
            Throw New ArgumentNullException(NameOf(settings))
        End If

        If elementChoices Is Nothing Then
            Throw New ArgumentNullException(NameOf(elementChoices))
        End If

        Dim result = elementChoices.ToList()
        If settings.SelectionMode = ProjectionSelectionMode.Selected Then
            result = result.
                Where(Function(choice) choice IsNot Nothing AndAlso
                    settings.References.Any(Function(reference) ProjectionSectionElementOverride.
                        FullReferenceEquals(reference, choice.Reference))).
                ToList()
        End If

        Return New ReadOnlyCollection(Of ProjectionElementChoice)(result)
    End Function


    Friend Property ExtraSectionCandidateFactory As Func(Of ProjectionExtraSectionRequest, ProjectionViewSettings)
        Get
            Return extraSectionCandidateFactoryValue
        End Get
        Set(value As Func(Of ProjectionExtraSectionRequest, ProjectionViewSettings))
            ' Setting the factory refreshes enablement, because the add-section button is enabled
            ' only while a factory is present.
            extraSectionCandidateFactoryValue = value
            UpdateEnabledState()
        End Set
    End Property

    ''' <summary>
    ''' Produces the draft as it would be without automatic compensations. Example: a view stored at
    ''' offset (15, 18) with compensation (5, -2) is returned at (10, 20). Views without an entry
    ''' are copied unchanged, and every other setting is carried over as is.
    ''' </summary>
    Friend Function CaptureAutomaticCompositionViews() As IReadOnlyList(Of ProjectionViewSettings)
        Dim result As New List(Of ProjectionViewSettings)()
        For Each view In OrderedDraftViews()
            Dim offset = view.PaperOffset
            Dim compensation As PaperPoint2 = Nothing
            If automaticCompositionCompensation.TryGetValue(view.ViewId, compensation) Then
                offset = New PaperPoint2(offset.X - compensation.X, offset.Y - compensation.Y)
            End If

            result.Add(New ProjectionViewSettings(
                view.ViewId,
                view.View,
                view.Enabled,
                offset,
                view.HiddenMode,
                view.SectionMode,
                view.LocalCoordinateMetres,
                view.SectionHatch,
                view.SectionElements,
                view.ScaleDenominatorOverride,
                view.LinkedToFront,
                view.BeamRowNumber,
                view.SectionDesignation,
                view.SectionCutHostViewId))
        Next

        Return New ReadOnlyCollection(Of ProjectionViewSettings)(result)
    End Function


    Friend Sub LoadDraft(kind As ProjectionDrawingKind,
                         views As IEnumerable(Of ProjectionViewSettings),
                         elementChoices As IEnumerable(Of ProjectionElementChoice),
                         frame As SourceFrame)
        ' Uses a sheet scale of 1:100 and no beam row provider.
        LoadDraft(kind, views, elementChoices, frame, 100.0R)
    End Sub


    Friend Sub LoadDraft(kind As ProjectionDrawingKind,
                         views As IEnumerable(Of ProjectionViewSettings),
                         elementChoices As IEnumerable(Of ProjectionElementChoice),
                         frame As SourceFrame,
                         scaleDenominator As Double)
        ' Loads with no beam row provider.
        LoadDraft(kind, views, elementChoices, frame, scaleDenominator, Nothing)
    End Sub

    Friend Sub LoadDraft(kind As ProjectionDrawingKind,
                         views As IEnumerable(Of ProjectionViewSettings),
                         elementChoices As IEnumerable(Of ProjectionElementChoice),
                         frame As SourceFrame,
                         scaleDenominator As Double,
                         rowProvider As Func(Of ProjectionViewSettings, ProjectionBeamRowAvailability))
        ' Accepts exactly the three canonical ids front, top and left, non-null and in any order.
        ' Anything else is rejected with NotSupportedException before the shared checks in
        ' LoadDraftCore run with exact-identity editing off.
        If views Is Nothing Then
            Throw New ArgumentNullException(NameOf(views))
        End If
        Dim viewValues = views.ToList()
        If viewValues.Count <> ViewOrder.Length Then
            Throw New NotSupportedException(
                "Этот маршрут редактора поддерживает только три канонических вида.")
        End If
        Dim orderedViewIds = New String() {"front", "top", "left"}
        If viewValues.Any(Function(item) item Is Nothing OrElse
                          Not orderedViewIds.
                              Contains(item.ViewId,
                                       StringComparer.Ordinal)) Then
            Throw New NotSupportedException(
                "Этот маршрут редактора поддерживает только три канонических вида.")
        End If
        LoadDraftCore(kind, viewValues, elementChoices, frame, scaleDenominator, rowProvider, False)
    End Sub

    ''' <summary>
    ''' Loads any id set that contains each canonical view once and turns on exact-identity editing,
    ''' which enables extra views and id-based link reconciliation.
    ''' </summary>
    Friend Sub LoadDraftById(kind As ProjectionDrawingKind,
                             views As IEnumerable(Of ProjectionViewSettings),
                             elementChoices As IEnumerable(Of ProjectionElementChoice),
                             frame As SourceFrame,
                             scaleDenominator As Double,
                             rowProvider As Func(Of ProjectionViewSettings, ProjectionBeamRowAvailability))
        If views Is Nothing Then
            Throw New ArgumentNullException(NameOf(views))
        End If
        LoadDraftCore(kind, views.ToList(), elementChoices, frame, scaleDenominator, rowProvider, True)
    End Sub

    ''' <summary>
    ''' Validates everything before touching any state, so a rejected load leaves the previous draft
    ''' intact. The reset then runs under updateDepth, so refilling the selector and the controls
    ''' raises no DraftChanged.
    ''' </summary>
    Private Sub LoadDraftCore(kind As ProjectionDrawingKind,
                              viewValues As List(Of ProjectionViewSettings),
                              elementChoices As IEnumerable(Of ProjectionElementChoice),
                              frame As SourceFrame,
                              scaleDenominator As Double,
                              rowProvider As Func(Of ProjectionViewSettings, ProjectionBeamRowAvailability),
                              exactIdentities As Boolean)

        If elementChoices Is Nothing Then
            Throw New ArgumentNullException(NameOf(elementChoices))
        End If
        If Not [Enum].IsDefined(GetType(ProjectionDrawingKind), kind) Then
            Throw New ArgumentOutOfRangeException(NameOf(kind))
        End If
        If viewValues.Count < ViewOrder.Length OrElse
           viewValues.Any(Function(item) item Is Nothing) Then
            Throw New ArgumentException("Редактору требуются настройки трёх видов.", NameOf(viewValues))
        End If
        Dim orderedViewIds = New String() {"front", "top", "left"}
        For Each viewId In orderedViewIds
            ' Each canonical id must appear exactly once; the distinct-id test below then rejects
            ' duplicates among the extra ids.
            If viewValues.AsEnumerable().Count(Function(item) String.Equals(item.ViewId, viewId, StringComparison.Ordinal)) <> 1 Then
                Throw New ArgumentException("Редактору требуются виды спереди, сверху и слева.", NameOf(viewValues))
            End If
        Next

        If viewValues.Select(Function(item) item.ViewId).Distinct(StringComparer.Ordinal).Count() <> viewValues.Count Then
            Throw New ArgumentException("Идентификатор вида повторяется.", NameOf(viewValues))
        End If
        ' Extras are accepted only on ElementOrthographic drawings and only as Left views in None
        ' or SectionOnly mode. Example: a fourth Left view in SectionOnly mode passes, but the
        ' same view in BeamRowSectionOnly mode, or any fourth view on another drawing kind,
        ' throws.
        If viewValues.Count > 3 Then
            If kind <> ProjectionDrawingKind.ElementOrthographic OrElse
               viewValues.Any(Function(item) Not orderedViewIds.Contains(item.ViewId, StringComparer.Ordinal) AndAlso
                   (item.View <> ProjectionKind.Left OrElse
                    (item.SectionMode <> ProjectionSectionMode.None AndAlso
                     item.SectionMode <> ProjectionSectionMode.SectionOnly))) Then
                Throw New NotSupportedException(
                    "Дополнительные виды доступны только для обычных видов и сечений слева.")
            End If
        End If
        ' Every number that will reach a NumericUpDown must convert to Decimal, and the section
        ' metadata links must be consistent, before any state changes.
        ValidateDisplayValues(viewValues)
        ProjectionDrawingSettings.ValidateSectionMetadataRelationships(viewValues, NameOf(viewValues))
        ValidateDisplayNumber(scaleDenominator, "масштаб листа")
        Dim choiceValues As List(Of ProjectionElementChoice) = elementChoices.ToList()
        If choiceValues.Any(Function(item) item Is Nothing) Then
            Throw New ArgumentException("Список элементов содержит пустое значение.", NameOf(elementChoices))
        End If

        updateDepth += 1
        Try
            drawingKind = kind
            exactIdentityEditing = exactIdentities
            globalScaleDenominatorValue = scaleDenominator
            currentSourceFrame = frame
            beamRowProvider = rowProvider
            choices = New ReadOnlyCollection(Of ProjectionElementChoice)(choiceValues)

            ' Compensations belong to the previous draft and are discarded. The new views are
            ' inserted in canonical order, then extras in ordinal order.
            draft.Clear()
            automaticCompositionCompensation.Clear()
            For Each view In OrderedViewsById(viewValues)
                draft.Add(view.ViewId, view)
            Next
            collapsedGroups.Clear()

            ' Every view of a fresh load starts with all element groups collapsed.
            Dim defaultGroupKeys = choiceValues.
                Select(Function(item) item.GroupKey).
                Distinct(StringComparer.Ordinal).
                ToArray()
            For Each view In OrderedDraftViews()
                collapsedGroups.Add(view.ViewId, New HashSet(Of String)(defaultGroupKeys, StringComparer.Ordinal))
            Next

            ' Bridge plans open on the top view and other drawing kinds on the front view; the
            ' checks above guarantee that both ids are present.
            activeViewIdValue = If(kind = ProjectionDrawingKind.BridgePlan, "top", "front")
            RebuildViewSelector()
            SelectComboViewId(activeViewIdValue)
            ' Beam rows are queried before LoadActiveView so the section mode list can include the
            ' beam-row mode when rows exist.
            RefreshBeamRowAvailabilityCore()
            LoadActiveView()
        Finally
            updateDepth -= 1
        End Try
    End Sub


    ''' <summary>
    ''' Changes the sheet scale and re-derives links for views that follow it. Returns False and
    ''' leaves the draft unchanged when the ImplicitLinkBreakRequested handler cancels or throws; a
    ''' thrown message is shown in the collection error label. Returns True after storing the
    ''' reconciled views and their compensations. An invalid scale or reconciled set throws to the
    ''' caller.
    ''' </summary>
    Friend Function SetGlobalScale(
            scaleDenominator As Double
    ) As Boolean

        ValidateDisplayNumber(
            scaleDenominator,
            "масштаб листа")
        Dim currentViews = OrderedDraftViews()

        Dim compatibleViews = If(exactIdentityEditing,
            ProjectionViewLinkReconciler.WithCompatibleLinksById(
                currentViews,
                scaleDenominator
            ),
            ProjectionViewLinkReconciler.WithCompatibleLinks(
                currentViews,
                scaleDenominator
            )
        )

        ValidateSectionMetadata(
            compatibleViews
        )
        Dim compensations As Dictionary(Of String, PaperPoint2) = Nothing

        Try
            ' Both the old and the new global scale go to the host, so it can judge what the
            ' change does.
            compatibleViews = RequestImplicitLinkBreaks(
                currentViews,
                compatibleViews,
                globalScaleDenominatorValue,
                scaleDenominator,
                compensations
            )
        Catch failure As Exception
            collectionErrorLabelValue.Text = failure.Message
            ReloadActiveView()
            Return False
        End Try

        ' Nothing means the host cancelled, and the controls are reloaded to undo what the user
        ' typed.
        If compatibleViews Is Nothing Then
            ReloadActiveView()
            Return False
        End If

        ' The new scale is committed only after the host has accepted, so a cancel keeps the old
        ' one.
        globalScaleDenominatorValue = scaleDenominator
        StoreDraft(compatibleViews)
        CommitAutomaticCompositionCompensations(compensations)
        ReloadActiveView()

        Return True
    End Function

    ''' <summary>
    ''' Only the absolute elevation label depends on the frame. Nothing makes it show the
    ''' waiting-for-model text.
    ''' </summary>
    Friend Sub SetSourceFrame(frame As SourceFrame)
        currentSourceFrame = frame
        UpdateAbsoluteCoordinateLabel()
    End Sub

    ''' <summary>
    ''' Does nothing before a draft is loaded, since the provider is always called with the front
    ''' view.
    ''' </summary>
    Friend Sub RefreshBeamRowAvailability()
        If draft.ContainsKey("front") Then
            RefreshBeamRowAvailabilityCore()
        End If
    End Sub

    ''' <summary>
    ''' Throws on the first view whose offsets, section coordinate, hatch angle or spacing, or scale
    ''' override is NaN, infinite or outside the Decimal range, so that SetNumber can later display
    ''' every value.
    ''' </summary>
    Friend Shared Sub ValidateDisplayValues(views As IEnumerable(Of ProjectionViewSettings))
        If views Is Nothing Then
            Throw New ArgumentNullException(NameOf(views))
        End If

        For Each view In views
            If view Is Nothing Then
                Throw New ArgumentException("Настройки вида не заданы.", NameOf(views))
            End If
            ValidateDisplayNumber(view.PaperOffset.X, "смещение X")
            ValidateDisplayNumber(view.PaperOffset.Y, "смещение Y")
            ValidateDisplayNumber(view.LocalCoordinateMetres, "координата сечения")
            ValidateDisplayNumber(view.SectionHatch.AngleDegrees, "угол штриховки")
            ValidateDisplayNumber(view.SectionHatch.SpacingMm, "шаг штриховки")
            If view.ScaleDenominatorOverride.HasValue Then
                ValidateDisplayNumber(view.ScaleDenominatorOverride.Value, "масштаб вида")
            End If
        Next
    End Sub

    Friend Sub SelectView(view As ProjectionKind)
        ' Maps the projection kind to its canonical id; extra views can only be reached through
        ' SelectViewById.
        SelectViewById(ProjectionViewIdentity.CanonicalId(view))
    End Sub

    ''' <summary>
    ''' Runs under updateDepth so the selector's own SelectedIndexChanged does not re-enter this
    ''' method. The active id is set before LoadActiveView because everything it calls reads that
    ''' id.
    ''' </summary>
    Friend Sub SelectViewById(viewId As String)
        If viewId Is Nothing Then
            Throw New ArgumentNullException(NameOf(viewId))
        End If
        If Not draft.ContainsKey(viewId) Then
            Throw New ArgumentException("Вид не загружен в редактор.", NameOf(viewId))
        End If

        updateDepth += 1
        Try
            activeViewIdValue = viewId
            SelectComboViewId(viewId)
            LoadActiveView()
        Finally
            updateDepth -= 1
        End Try
    End Sub

    ''' <summary>
    ''' Flips the collapsed state of a group in the active view only, then redraws the grid. The key
    ''' must belong to some current choice; unknown or blank keys throw ArgumentException.
    ''' </summary>
    Friend Sub ToggleGroup(groupKey As String)
        If String.IsNullOrWhiteSpace(groupKey) Then
            Throw New ArgumentException("Не указана группа.", NameOf(groupKey))
        End If

        Dim groups As HashSet(Of String) = Nothing
        If Not collapsedGroups.TryGetValue(activeViewIdValue, groups) OrElse
           Not choices.Any(Function(choice) String.Equals(choice.GroupKey, groupKey, StringComparison.Ordinal)) Then
            Throw New ArgumentException("Группа не найдена.", NameOf(groupKey))
        End If

        ' Remove returns False when the key was not collapsed, and the key is then added instead,
        ' so each call toggles.
        If Not groups.Remove(groupKey) Then
            groups.Add(groupKey)
        End If
        RebuildSectionGrid()
    End Sub

    ''' <summary>
    ''' Returns False for a key that is unknown or has no collapsed set.
    ''' </summary>
    Friend Function IsGroupCollapsed(groupKey As String) As Boolean
        Dim groups As HashSet(Of String) = Nothing
        Return collapsedGroups.TryGetValue(activeViewIdValue, groups) AndAlso groups.Contains(groupKey)
    End Function

    ''' <summary>
    ''' Creates and lays out all child controls in a two-column table, adding rows top to bottom in
    ''' call order. The numeric ranges set here are only starting limits; SetNumber widens them when
    ''' a stored value falls outside.
    ''' </summary>
    Private Sub BuildInterface()
        ConfigureCombo(viewSelectorValue, "ViewSelectorControl")
        modernStyle.ConfigureCombo(viewSelectorValue, False)
        addExtraViewButtonValue.Text = "Добавить вид"
        addExtraViewButtonValue.AutoSize = True
        addExtraSectionButtonValue.Text = "Добавить сечение"
        addExtraSectionButtonValue.AutoSize = True
        removeViewButtonValue.Text = "Удалить вид"
        removeViewButtonValue.AutoSize = True
        modernStyle.ConfigureButton(addExtraViewButtonValue, False)
        modernStyle.ConfigureButton(addExtraSectionButtonValue, False)
        modernStyle.ConfigureButton(removeViewButtonValue, False)
        collectionErrorLabelValue.AutoSize = True
        collectionErrorLabelValue.ForeColor = Drawing.Color.DarkRed
        collectionErrorLabelValue.Padding = New Padding(0, 0, 0, 5)
        extraViewsHintValue.AutoSize = True
        extraViewsHintValue.ForeColor = BridgeModernDialogStyle.MutedTextColor
        extraViewsHintValue.Padding = New Padding(0, 0, 0, 5)

        enabledValue.Name = "EnabledControl"
        enabledValue.Text = "Показывать вид"
        enabledValue.AutoSize = True
        linkedToFrontValue.Name = "LinkedToFrontControl"
        linkedToFrontValue.Text = "Проекционная связь с главным видом"
        linkedToFrontValue.AutoSize = True
        linkModeLabelValue.Name = "LinkModeLabelControl"
        linkModeLabelValue.AutoSize = True
        linkModeLabelValue.ForeColor = BridgeModernDialogStyle.MutedTextColor

        ' Offsets allow plus or minus one million with three decimals and steps of 0.5.
        ConfigureNumber(offsetXValue, "OffsetXControl", -1000000, 1000000, 3, 0.5D)
        ConfigureNumber(offsetYValue, "OffsetYControl", -1000000, 1000000, 3, 0.5D)
        ConfigureCombo(hiddenModeValue, "HiddenModeControl")
        modernStyle.ConfigureCombo(hiddenModeValue, False)
        hiddenModeValue.Items.Add(New ValueItem(Of ProjectionHiddenLineMode)(
            "По листу", ProjectionHiddenLineMode.InheritGlobal))
        hiddenModeValue.Items.Add(New ValueItem(Of ProjectionHiddenLineMode)(
            "Показать", ProjectionHiddenLineMode.Show))
        hiddenModeValue.Items.Add(New ValueItem(Of ProjectionHiddenLineMode)(
            "Скрыть", ProjectionHiddenLineMode.Hide))
        overrideScaleValue.Name = "OverrideScaleCheck"
        overrideScaleValue.Text = "Задать масштаб для вида"
        overrideScaleValue.AutoSize = True
        ConfigureNumber(viewScaleValue, "ViewScaleInput", 1, 100000, 3, 1)
        viewScaleValue.Value = 100

        ConfigureCombo(sectionModeValue, "SectionModeControl")
        modernStyle.ConfigureCombo(sectionModeValue, False)
        ' Starts with only the None and SectionOnly modes; LoadActiveView adds the beam-row mode
        ' for eligible front views.
        ConfigureSectionModes(False)
        sectionMetadataButtonValue.Name = "SectionMetadataButtonControl"
        sectionMetadataButtonValue.Text = "Обозначение и линия сечения…"
        sectionMetadataButtonValue.AutoSize = True
        modernStyle.ConfigureButton(sectionMetadataButtonValue, False)
        sectionMetadataSummaryLabelValue.Name = "SectionMetadataSummaryLabelControl"
        sectionMetadataSummaryLabelValue.AutoSize = True
        sectionMetadataSummaryLabelValue.ForeColor = BridgeModernDialogStyle.MutedTextColor
        sectionMetadataSummaryLabelValue.Padding = New Padding(0, 0, 0, 5)
        ConfigureNumber(sectionCoordinateValue, "SectionCoordinateControl", -1000000, 1000000, 3, 0.5D)
        ConfigureCombo(beamRowNumberValue, "BeamRowNumberControl")
        modernStyle.ConfigureCombo(beamRowNumberValue, False)
        beamRowDiagnosticLabelValue.Name = "BeamRowDiagnosticLabelControl"
        beamRowDiagnosticLabelValue.AutoSize = True
        beamRowDiagnosticLabelValue.ForeColor = Drawing.Color.DarkRed
        beamRowDiagnosticLabelValue.Padding = New Padding(0, 0, 0, 5)
        hatchEnabledValue.Name = "HatchEnabledControl"
        hatchEnabledValue.Text = "Штриховка"
        hatchEnabledValue.AutoSize = True
        ConfigureNumber(hatchAngleValue, "HatchAngleControl", -180, 180, 3, 1)
        ' Hatch spacing cannot go below 0.5 here, while the hatch angle spans -180 to 180.
        ConfigureNumber(hatchSpacingValue, "HatchSpacingControl", 0.5D, 20, 3, 0.5D)
        absoluteCoordinateLabelValue.Name = "AbsoluteCoordinateLabelControl"
        absoluteCoordinateLabelValue.AutoSize = True
        absoluteCoordinateLabelValue.ForeColor = BridgeModernDialogStyle.MutedTextColor
        absoluteCoordinateLabelValue.Padding = New Padding(0, 3, 0, 5)
        sectionCoordinateCaptionValue.AutoSize = True
        sectionCoordinateCaptionValue.ForeColor = BridgeModernDialogStyle.MutedTextColor
        sectionCoordinateCaptionValue.Padding = New Padding(0, 6, 0, 0)
        sectionElementsHintValue.AutoSize = True
        sectionElementsHintValue.ForeColor = BridgeModernDialogStyle.MutedTextColor
        sectionElementsHintValue.Padding = New Padding(0, 0, 0, 5)
        ConfigureGrid()

        Dim table As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .ColumnCount = 2,
            .RowCount = 0,
            .Padding = New Padding(4)
        }
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 52.0F))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 48.0F))

        AddRow(table, "Вид", viewSelectorValue)
        Dim extraViewButtons As New FlowLayoutPanel() With {
            .AutoSize = True,
            .Dock = DockStyle.Fill,
            .WrapContents = False
        }
        extraViewButtons.Controls.Add(addExtraViewButtonValue)
        extraViewButtons.Controls.Add(addExtraSectionButtonValue)
        extraViewButtons.Controls.Add(removeViewButtonValue)
        AddSpanningRow(table, extraViewButtons, True)
        AddSpanningRow(table, collectionErrorLabelValue)
        AddSpanningRow(table, extraViewsHintValue)
        AddSpanningRow(table, enabledValue)
        AddSpanningRow(table, linkedToFrontValue)
        AddSpanningRow(table, linkModeLabelValue)
        AddRow(table, "Смещение X, мм", offsetXValue)
        AddRow(table, "Смещение Y вниз, мм", offsetYValue)
        AddRow(table, "Невидимые линии", hiddenModeValue)
        AddSpanningRow(table, overrideScaleValue)
        AddRow(table, "Масштаб 1:", viewScaleValue)
        AddRow(table, "Режим", sectionModeValue)
        AddSpanningRow(table, sectionMetadataButtonValue, True)
        AddSpanningRow(table, sectionMetadataSummaryLabelValue, True)
        AddRow(table, sectionCoordinateCaptionValue, sectionCoordinateValue)
        AddRow(table, "Ряд балок", beamRowNumberValue)
        AddSpanningRow(table, beamRowDiagnosticLabelValue)
        AddSpanningRow(table, absoluteCoordinateLabelValue)
        AddSpanningRow(table, hatchEnabledValue)
        AddRow(table, "Угол штриховки, °", hatchAngleValue)
        AddRow(table, "Шаг штриховки, мм", hatchSpacingValue)
        AddSpanningRow(table, New Label() With {
            .Text = "Элементы вида",
            .AutoSize = True,
            .ForeColor = BridgeModernDialogStyle.MutedTextColor,
            .Padding = New Padding(0, 7, 0, 2)
        })
        AddSpanningRow(table, sectionElementsHintValue, True)
        ' The grid gets its own fixed 260-pixel row below the hint label, spanning both columns.
        Dim gridRowIndex = table.RowCount
        table.RowCount += 1
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 260.0F))
        table.Controls.Add(sectionElementsGridValue, 0, gridRowIndex)
        table.SetColumnSpan(sectionElementsGridValue, 2)

        Controls.Add(table)
    End Sub

    ''' <summary>
    ''' Adds an unsectioned left view with a fresh id at offset zero, linked to the front view at
    ''' the front view's scale override. It takes its hidden-line mode and hatch from the canonical
    ''' left view. Only allowed in exact-identity mode on ElementOrthographic drawings. A host veto
    ''' through ViewCollectionChangeRequested becomes an InvalidOperationException; on success the
    ''' new view is selected, DraftChanged is raised and the id is returned.
    ''' </summary>
    Friend Function AddExtraLeftView() As String
        If Not exactIdentityEditing OrElse
           drawingKind <> ProjectionDrawingKind.ElementOrthographic Then
            Throw New InvalidOperationException("Дополнительные виды недоступны в этом режиме.")
        End If

        Dim viewId = NextExtraViewId()
        Dim frontView = draft("front")
        Dim template = draft("left")
        Dim createdView = New ProjectionViewSettings(
            viewId,
            ProjectionKind.Left,
            True,
            New PaperPoint2(0.0R, 0.0R),
            template.HiddenMode,
            ProjectionSectionMode.None,
            0.0R,
            template.SectionHatch,
            Array.Empty(Of ProjectionSectionElementOverride)(),
            frontView.ScaleDenominatorOverride,
            True,
            Nothing)
        Dim candidates = OrderedDraftViews().
            Concat({createdView}).
            ToArray()
        ValidateSectionMetadata(candidates)

        Dim changeArgs As New ProjectionViewCollectionChangeEventArgs(viewId, False)
        RaiseEvent ViewCollectionChangeRequested(Me, changeArgs)
        If changeArgs.Cancel Then
            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(changeArgs.ErrorMessage),
                "Добавление вида отменено.",
                changeArgs.ErrorMessage))
        End If
        StoreDraft(candidates)
        ' Views added here start with all groups expanded, unlike views from a load.
        collapsedGroups.Add(viewId, New HashSet(Of String)(StringComparer.Ordinal))
        RebuildViewSelector()
        SelectViewById(viewId)
        RaiseEvent DraftChanged(Me, EventArgs.Empty)
        Return viewId
    End Function

    ''' <summary>
    ''' Asks the injected factory for a left section view and checks that it honours the request. It
    ''' must keep the same id and designation, be enabled, be a Left view in SectionOnly mode, be
    ''' cut on the top view, be linked to front and have no beam row. Any mismatch throws before the
    ''' host is asked. The enlarged set's display ranges, section metadata and view links are then
    ''' validated.
    ''' </summary>
    Friend Function AddExtraLeftSection() As String
        If Not exactIdentityEditing OrElse
                drawingKind <> ProjectionDrawingKind.ElementOrthographic OrElse
                extraSectionCandidateFactoryValue Is Nothing Then
            Throw New InvalidOperationException("Дополнительные сечения недоступны в этом режиме.")
        End If

        Dim viewId = NextExtraViewId()
        ' The designation is the lowest unused positive number, for example "3" when "1" and "2"
        ' are taken.
        Dim designation = NextSectionDesignation()
        Dim request = New ProjectionExtraSectionRequest(
            OrderedDraftViews(),
            globalScaleDenominatorValue,
            activeViewIdValue,
            viewId,
            designation)
        Dim candidate = extraSectionCandidateFactoryValue(request)
        If candidate Is Nothing OrElse
                Not String.Equals(candidate.ViewId, viewId, StringComparison.Ordinal) OrElse
                candidate.View <> ProjectionKind.Left OrElse
                Not candidate.Enabled OrElse
                candidate.SectionMode <> ProjectionSectionMode.SectionOnly OrElse
                Not String.Equals(candidate.SectionDesignation, designation, StringComparison.Ordinal) OrElse
                Not String.Equals(candidate.SectionCutHostViewId, "top", StringComparison.Ordinal) OrElse
                Not candidate.LinkedToFront OrElse
                candidate.BeamRowNumber.HasValue Then
            Throw New InvalidOperationException("Фабрика вернула недопустимое дополнительное сечение.")
        End If

        Dim candidates = OrderedDraftViews().
            Concat({candidate}).
            ToArray()
        ValidateDisplayValues(candidates)
        ValidateSectionMetadata(candidates)
        ProjectionDrawingSettings.ValidateViewLinks(
            candidates,
            globalScaleDenominatorValue,
            "candidateViews")
        Dim changeArgs As New ProjectionViewCollectionChangeEventArgs(viewId, False)
        RaiseEvent ViewCollectionChangeRequested(Me, changeArgs)
        If changeArgs.Cancel Then
            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(changeArgs.ErrorMessage),
                "Добавление сечения отменено.",
                changeArgs.ErrorMessage))
        End If
        StoreDraft(candidates)
        collapsedGroups.Add(viewId, New HashSet(Of String)(StringComparer.Ordinal))
        RebuildViewSelector()
        SelectViewById(viewId)
        RaiseEvent DraftChanged(Me, EventArgs.Empty)
        Return viewId
    End Function


    ''' <summary>
    ''' Removes one extra view; canonical ids and unknown ids throw. When the removed view was
    ''' active, the editor falls back to the front view. The view's collapsed groups and
    ''' compensation entry are dropped with it.
    ''' </summary>
    Friend Sub RemoveViewById(viewId As String)
        If viewId Is Nothing Then
            Throw New ArgumentNullException(NameOf(viewId))
        End If
        If String.Equals(viewId, "front", StringComparison.Ordinal) OrElse
           String.Equals(viewId, "top", StringComparison.Ordinal) OrElse
           String.Equals(viewId, "left", StringComparison.Ordinal) Then
            Throw New ArgumentException("Канонический вид нельзя удалить.", NameOf(viewId))
        End If
        If Not draft.ContainsKey(viewId) Then
            Throw New ArgumentException("Вид не загружен в редактор.", NameOf(viewId))
        End If

        Dim candidates = OrderedDraftViews().
            Where(Function(view) Not String.Equals(view.ViewId, viewId, StringComparison.Ordinal)).
            ToArray()
        ValidateSectionMetadata(candidates)
        Dim changeArgs As New ProjectionViewCollectionChangeEventArgs(viewId, True)
        RaiseEvent ViewCollectionChangeRequested(Me, changeArgs)
        If changeArgs.Cancel Then
            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(changeArgs.ErrorMessage),
                "Удаление вида отменено.",
                changeArgs.ErrorMessage))
        End If
        StoreDraft(candidates)
        collapsedGroups.Remove(viewId)
        automaticCompositionCompensation.Remove(viewId)
        If String.Equals(activeViewIdValue, viewId, StringComparison.Ordinal) Then
            activeViewIdValue = "front"
        End If
        RebuildViewSelector()
        SelectViewById(activeViewIdValue)
        RaiseEvent DraftChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Rebuilds the mode list and keeps the previous selection if that mode is still listed.
    ''' Otherwise the combo is left without a selection for the caller to set, for example after the
    ''' beam-row item is removed. Clearing the items raises SelectedIndexChanged, so callers run
    ''' this under updateDepth.
    ''' </summary>
    Private Sub ConfigureSectionModes(includeBeamRow As Boolean)
        Dim oldValue = If(sectionModeValue.SelectedItem Is Nothing,
                          New ProjectionSectionMode?(),
                          CType(sectionModeValue.SelectedItem, ValueItem(Of ProjectionSectionMode)).Value)
        sectionModeValue.Items.Clear()
        sectionModeValue.Items.Add(New ValueItem(Of ProjectionSectionMode)(
            "Обычный вид", ProjectionSectionMode.None))
        sectionModeValue.Items.Add(New ValueItem(Of ProjectionSectionMode)(
            "Только сечение", ProjectionSectionMode.SectionOnly))
        If includeBeamRow Then
            sectionModeValue.Items.Add(New ValueItem(Of ProjectionSectionMode)(
                "Продольное сечение по ряду", ProjectionSectionMode.BeamRowSectionOnly))
        End If
        If oldValue.HasValue AndAlso sectionModeValue.Items.
                Cast(Of Object)().
                Any(Function(item) CType(item, ValueItem(Of ProjectionSectionMode)).Value = oldValue.Value) Then
            SelectComboValue(sectionModeValue, oldValue.Value)
        End If
    End Sub

    ''' <summary>
    ''' Queries the provider with the front view and always stores a non-null availability. A thrown
    ''' exception becomes an empty list carrying its message, a Nothing result becomes an empty list
    ''' with a generic message, and no provider gives an empty list with no message.
    ''' </summary>
    Private Sub RefreshBeamRowAvailabilityCore()
        Dim frontView = draft("front")
        Dim result As ProjectionBeamRowAvailability = Nothing
        If beamRowProvider IsNot Nothing Then
            Try
                result = beamRowProvider(frontView)
            Catch failure As Exception
                result = New ProjectionBeamRowAvailability(
                    Array.Empty(Of Integer)(),
                    failure.Message)
            End Try
        End If
        If result Is Nothing Then
            result = New ProjectionBeamRowAvailability(
                Array.Empty(Of Integer)(),
                If(beamRowProvider Is Nothing,
                    String.Empty,
                    "Не удалось определить доступные ряды балок."))
        End If

        beamRowAvailability = result
        ApplyBeamRowAvailabilityToControls()
    End Sub

    ''' <summary>
    ''' Pushes the stored availability into the beam-row combo, the diagnostic label and the mode
    ''' list. The row list is rebuilt only when its contents differ, and the selection and modes are
    ''' reset only when they disagree with the active view. Repeated calls therefore raise no
    ''' spurious events.
    ''' </summary>
    Private Sub ApplyBeamRowAvailabilityToControls()
        Dim frontView = draft("front")
        Dim activeSettings = draft(activeViewIdValue)
        ' A row already stored on the front view stays selectable even when the provider no longer
        ' offers it. Example: available rows {1, 2} with stored row 5 list 1, 2, 5.
        Dim rows = New List(Of Integer)(beamRowAvailability.Rows)
        If frontView.SectionMode = ProjectionSectionMode.BeamRowSectionOnly AndAlso
           frontView.BeamRowNumber.HasValue AndAlso
           Not rows.Contains(frontView.BeamRowNumber.Value) Then
            rows.Add(frontView.BeamRowNumber.Value)
        End If
        Dim diagnostic = beamRowAvailability.Diagnostic
        ' When the stored row is missing and the provider gave no message, a diagnostic naming the
        ' missing row is generated.
        If frontView.SectionMode = ProjectionSectionMode.BeamRowSectionOnly AndAlso
           frontView.BeamRowNumber.HasValue AndAlso
           Not beamRowAvailability.Rows.Contains(frontView.BeamRowNumber.Value) AndAlso
           String.IsNullOrWhiteSpace(diagnostic) Then
            diagnostic = "Ряд " &
                frontView.BeamRowNumber.Value.ToString(Globalization.CultureInfo.CurrentCulture) &
                " недоступен в текущем составе элементов."
        End If
        Dim currentRows = beamRowNumberValue.Items.
            Cast(Of Object)().
            Select(Function(item) CInt(item)).
            ToList()
        Dim rowsChanged = Not currentRows.SequenceEqual(rows)
        ' With a stored row, the selection is stale if nothing or a different row is selected;
        ' without one, it is stale if anything is selected.
        Dim rowSelectionChanged = If(activeSettings.BeamRowNumber.HasValue,
            beamRowNumberValue.SelectedItem Is Nothing OrElse
                CInt(beamRowNumberValue.SelectedItem) <> activeSettings.BeamRowNumber.Value,
            beamRowNumberValue.SelectedIndex >= 0)
        ' The beam-row mode is offered only on the front view of an ElementOrthographic drawing
        ' that has available rows or already stores a row. modeChanged compares that with what the
        ' combo currently lists.
        Dim showBeamRowMode = activeSettings.View = ProjectionKind.Front AndAlso
            drawingKind = ProjectionDrawingKind.ElementOrthographic AndAlso
            (beamRowAvailability.Rows.Count > 0 OrElse activeSettings.BeamRowNumber.HasValue)
        Dim modeChanged = sectionModeValue.Items.
            Cast(Of Object)().
            Any(Function(item) CType(item, ValueItem(Of ProjectionSectionMode)).Value =
                ProjectionSectionMode.BeamRowSectionOnly) <> showBeamRowMode

        updateDepth += 1
        Try
            If rowsChanged Then
                beamRowNumberValue.Items.Clear()
                For Each row In rows
                    beamRowNumberValue.Items.Add(row)
                Next
            End If
            If rowsChanged OrElse rowSelectionChanged Then
                SelectBeamRow(activeSettings.BeamRowNumber)
            End If
            If modeChanged Then
                ConfigureSectionModes(showBeamRowMode)
                SelectComboValue(sectionModeValue, activeSettings.SectionMode)
            End If
            beamRowDiagnosticLabelValue.Text = diagnostic
            UpdateEnabledState()
        Finally
            updateDepth -= 1
        End Try
    End Sub

    ''' <summary>
    ''' Leaves the combo with no selection when the row is Nothing or not among the items.
    ''' </summary>
    Private Sub SelectBeamRow(rowNumber As Integer?)
        beamRowNumberValue.SelectedIndex = -1
        If Not rowNumber.HasValue Then
            Return
        End If
        For index = 0 To beamRowNumberValue.Items.Count - 1
            If CInt(beamRowNumberValue.Items(index)) = rowNumber.Value Then
                beamRowNumberValue.SelectedIndex = index
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Picks the available row closest to zero, breaking ties toward the lower value. Example: rows
    ''' {3, -2, 2} give -2, because |-2| = |2| and -2 &lt; 2. Widening to Long keeps Math.Abs from
    ''' overflowing on Integer.MinValue. Returns Nothing when no rows are available.
    ''' </summary>
    Private Function DefaultBeamRowNumber() As Integer?
        If beamRowAvailability.Rows.Count = 0 Then
            Return Nothing
        End If

        Return beamRowAvailability.Rows.
            OrderBy(Function(value) Math.Abs(CLng(value))).
            ThenBy(Function(value) value).
            First()
    End Function

    ''' <summary>
    ''' Defines the column layout that the grid code addresses by index: 0 is the read-only element
    ''' caption, 1 visible in view, 2 included in section, 3 allowed to be cut.
    ''' </summary>
    Private Sub ConfigureGrid()
        sectionElementsGridValue.Name = "SectionElementsGridControl"
        sectionElementsGridValue.Dock = DockStyle.Fill
        sectionElementsGridValue.AllowUserToAddRows = False
        sectionElementsGridValue.AllowUserToDeleteRows = False
        sectionElementsGridValue.AllowUserToResizeRows = False
        sectionElementsGridValue.AutoGenerateColumns = False
        sectionElementsGridValue.RowHeadersVisible = False
        sectionElementsGridValue.MultiSelect = False
        sectionElementsGridValue.SelectionMode = DataGridViewSelectionMode.CellSelect
        sectionElementsGridValue.BackgroundColor = BridgeModernDialogStyle.CardColor
        sectionElementsGridValue.BorderStyle = BorderStyle.FixedSingle
        sectionElementsGridValue.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "Element",
            .HeaderText = "Элемент",
            .FillWeight = 49.0F,
            .ReadOnly = True
        })
        sectionElementsGridValue.Columns.Add(New DataGridViewCheckBoxColumn() With {
            .Name = "Visible",
            .HeaderText = "На виде",
            .FillWeight = 17.0F,
            .ThreeState = False
        })
        sectionElementsGridValue.Columns.Add(New DataGridViewCheckBoxColumn() With {
            .Name = "Include",
            .HeaderText = "В сечении",
            .FillWeight = 17.0F,
            .ThreeState = False
        })
        sectionElementsGridValue.Columns.Add(New DataGridViewCheckBoxColumn() With {
            .Name = "AllowCut",
            .HeaderText = "Рассекать",
            .FillWeight = 17.0F,
            .ThreeState = False
        })
        sectionElementsGridValue.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        modernStyle.ConfigureGrid(sectionElementsGridValue, False)
        ' Reapplied after modernStyle.ConfigureGrid, so these values are the ones in effect.
        sectionElementsGridValue.SelectionMode = DataGridViewSelectionMode.CellSelect
        sectionElementsGridValue.AllowUserToResizeRows = False
    End Sub

    ''' <summary>
    ''' Handlers are attached only after BuildInterface, so none fires during construction.
    ''' </summary>
    Private Sub WireEvents()
        AddHandler viewSelectorValue.SelectedIndexChanged, AddressOf ViewSelectorChanged
        AddHandler addExtraViewButtonValue.Click, AddressOf AddExtraViewClicked
        AddHandler addExtraSectionButtonValue.Click, AddressOf AddExtraSectionClicked
        AddHandler removeViewButtonValue.Click, AddressOf RemoveViewClicked
        AddHandler enabledValue.CheckedChanged, AddressOf EnabledControlChanged
        AddHandler linkedToFrontValue.CheckedChanged, AddressOf LinkedToFrontChanged
        AddHandler offsetXValue.ValueChanged, AddressOf OffsetChanged
        AddHandler offsetYValue.ValueChanged, AddressOf OffsetChanged
        AddHandler hiddenModeValue.SelectedIndexChanged, AddressOf HiddenModeChanged
        AddHandler overrideScaleValue.CheckedChanged, AddressOf OverrideScaleChanged
        AddHandler viewScaleValue.ValueChanged, AddressOf ViewScaleChanged
        AddHandler sectionModeValue.SelectedIndexChanged, AddressOf SectionModeChanged
        AddHandler sectionMetadataButtonValue.Click, AddressOf SectionMetadataButtonClicked
        AddHandler sectionCoordinateValue.ValueChanged, AddressOf CoordinateChanged
        AddHandler beamRowNumberValue.SelectedIndexChanged, AddressOf BeamRowNumberChanged
        AddHandler hatchEnabledValue.CheckedChanged, AddressOf HatchEnabledChanged
        AddHandler hatchAngleValue.ValueChanged, AddressOf HatchChanged
        AddHandler hatchSpacingValue.ValueChanged, AddressOf HatchChanged
        ' Check box edits are committed as soon as the cell turns dirty, so CellValueChanged fires
        ' on the click itself rather than when the cell loses focus.
        AddHandler sectionElementsGridValue.CurrentCellDirtyStateChanged, AddressOf CommitGridEdit
        AddHandler sectionElementsGridValue.CellValueChanged, AddressOf GridValueChanged
        AddHandler sectionElementsGridValue.CellContentClick, AddressOf GridContentClicked
        AddHandler sectionElementsGridValue.KeyDown, AddressOf GridKeyDown
    End Sub

    ''' <summary>
    ''' Copies the active view into every control by writing control values directly, so it must run
    ''' with updateDepth above zero; every caller raises it first. The mode list is rebuilt before
    ''' the mode is selected because the beam-row item may need adding or removing. The grid and
    ''' labels are refreshed last because they read the settings just shown.
    ''' </summary>
    Private Sub LoadActiveView()
        Dim view = draft(activeViewIdValue)
        enabledValue.Checked = view.Enabled
        linkedToFrontValue.Checked = view.LinkedToFront
        SetNumber(offsetXValue, view.PaperOffset.X, "смещение X")
        SetNumber(offsetYValue, view.PaperOffset.Y, "смещение Y")
        SelectComboValue(hiddenModeValue, view.HiddenMode)
        overrideScaleValue.Checked = view.ScaleDenominatorOverride.HasValue
        ' Without an override, the scale box shows the sheet scale; ticking the override box then
        ' adopts that shown value.
        If view.ScaleDenominatorOverride.HasValue Then
            SetNumber(viewScaleValue, view.ScaleDenominatorOverride.Value, "масштаб вида")
        Else
            SetNumber(viewScaleValue, globalScaleDenominatorValue, "масштаб вида")
        End If
        ConfigureSectionModes(
            view.View = ProjectionKind.Front AndAlso
            drawingKind = ProjectionDrawingKind.ElementOrthographic AndAlso
            (beamRowAvailability.Rows.Count > 0 OrElse view.BeamRowNumber.HasValue))
        SelectComboValue(sectionModeValue, view.SectionMode)
        SetNumber(sectionCoordinateValue, view.LocalCoordinateMetres, "координата сечения")
        SelectBeamRow(view.BeamRowNumber)
        hatchEnabledValue.Checked = view.SectionHatch.Enabled
        SetNumber(hatchAngleValue, view.SectionHatch.AngleDegrees, "угол штриховки")
        SetNumber(hatchSpacingValue, view.SectionHatch.SpacingMm, "шаг штриховки")
        RebuildSectionGrid()
        UpdateSectionCoordinateCaption()
        UpdateSectionMetadataSummary()
        UpdateSectionElementsHint()
        UpdateEnabledState()
        UpdateLinkModeLabel()
        UpdateAbsoluteCoordinateLabel()
    End Sub

    ''' <summary>
    ''' Clears and refills the grid for the active view. Each group gets a bold read-only header row
    ''' tagged with its key, prefixed with ▶ when collapsed or ▼ when expanded, showing three-state
    ''' aggregates. An expanded group is followed by one indented row per choice, tagged with that
    ''' choice. An element without an override shows Yes in all three columns.
    ''' </summary>
    Private Sub RebuildSectionGrid()
        updateDepth += 1
        Try
            sectionElementsGridValue.Rows.Clear()
            Dim groups = collapsedGroups(activeViewIdValue)
            For Each group In choices.GroupBy(Function(item) item.GroupKey)
                Dim groupItems = group.ToArray()
                Dim index = sectionElementsGridValue.Rows.Add(
                    If(groups.Contains(group.Key), "▶ ", "▼ ") & groupItems(0).GroupCaption,
                    False,
                    False,
                    False)
                Dim row = sectionElementsGridValue.Rows(index)
                row.Tag = group.Key
                row.ReadOnly = True
                row.DefaultCellStyle.Font = modernStyle.BoldFont

                ' Only header cells become three-state, so DBNull can display the mixed state
                ' returned by AggregateValue.
                For columnIndex = 1 To 3
                    Dim checkCell = CType(row.Cells(columnIndex), DataGridViewCheckBoxCell)
                    checkCell.ThreeState = True
                    checkCell.IndeterminateValue = DBNull.Value
                Next
                row.Cells(1).Value = AggregateValue(groupItems, 1)
                row.Cells(2).Value = AggregateValue(groupItems, 2)
                row.Cells(3).Value = AggregateValue(groupItems, 3)

                If Not groups.Contains(group.Key) Then
                    For Each choice In groupItems
                        Dim existing = FindOverride(choice.Reference)
                        Dim visibleInView = existing Is Nothing OrElse existing.VisibleInView
                        Dim include = existing Is Nothing OrElse existing.IncludeInSection
                        Dim allowCut = existing Is Nothing OrElse existing.AllowCut
                        Dim elementIndex = sectionElementsGridValue.Rows.Add(
                            "    " & choice.Caption, visibleInView, include, allowCut)
                        sectionElementsGridValue.Rows(elementIndex).Tag = choice
                    Next
                End If
            Next
        Finally
            updateDepth -= 1
        End Try
    End Sub

    ''' <summary>
    ''' Combines one flag over a group: all True gives True, all False gives False and a mix gives
    ''' DBNull.Value, shown as indeterminate. Example: visible flags True, False, True give DBNull.
    ''' An element with no override counts as True, and an empty group gives True.
    ''' </summary>
    Private Function AggregateValue(groupItems As IEnumerable(Of ProjectionElementChoice), columnIndex As Integer) As Object
        Dim values = groupItems.Select(Function(choice)
                                            Dim existing = FindOverride(choice.Reference)
                                            Select Case columnIndex
                                                Case 1
                                                    Return existing Is Nothing OrElse existing.VisibleInView
                                                Case 2
                                                    Return existing Is Nothing OrElse existing.IncludeInSection
                                                Case Else
                                                    Return existing Is Nothing OrElse existing.AllowCut
                                            End Select
                                        End Function).
            ToArray()
        If values.All(Function(value) value) Then
            Return True
        End If
        If values.All(Function(value) Not value) Then
            Return False
        End If

        Return DBNull.Value
    End Function

    ''' <summary>
    ''' Returns the first override of the active view whose reference matches fully, or Nothing,
    ''' which stands for the all-Yes default.
    ''' </summary>
    Private Function FindOverride(reference As SourceElementReference) As ProjectionSectionElementOverride
        Return draft(activeViewIdValue).SectionElements.
            FirstOrDefault(Function(item) ProjectionSectionElementOverride.FullReferenceEquals(
                item.Reference, reference))
    End Function

    Private Sub ViewSelectorChanged(sender As Object, e As EventArgs)
        ' Ignored during programmatic refills and while the list has no selection.
        If updateDepth > 0 OrElse viewSelectorValue.SelectedItem Is Nothing Then
            Return
        End If

        SelectViewById(CType(viewSelectorValue.SelectedItem, ViewChoice).ViewId)
    End Sub

    ''' <summary>
    ''' These button handlers clear the error label first and show any exception message there
    ''' instead of letting it escape the event.
    ''' </summary>
    Private Sub AddExtraViewClicked(sender As Object, e As EventArgs)
        Try
            collectionErrorLabelValue.Text = String.Empty
            AddExtraLeftView()
        Catch failure As Exception
            collectionErrorLabelValue.Text = failure.Message
        End Try
    End Sub

    Private Sub AddExtraSectionClicked(sender As Object, e As EventArgs)
        Try
            collectionErrorLabelValue.Text = String.Empty
            AddExtraLeftSection()
        Catch failure As Exception
            collectionErrorLabelValue.Text = failure.Message
        End Try
    End Sub

    Private Sub RemoveViewClicked(sender As Object, e As EventArgs)
        Try
            collectionErrorLabelValue.Text = String.Empty
            RemoveViewById(activeViewIdValue)
        Catch failure As Exception
            collectionErrorLabelValue.Text = failure.Message
        End Try
    End Sub

    ''' <summary>
    ''' Toggling visibility also rebuilds the selector, whose captions mark disabled views. This
    ''' runs under updateDepth so the refill does not re-enter ViewSelectorChanged.
    ''' </summary>
    Private Sub EnabledControlChanged(sender As Object, e As EventArgs)
        If updateDepth > 0 Then
            Return
        End If

        Dim current = draft(activeViewIdValue)
        ReplaceActive(New ProjectionViewSettings(
            current.ViewId,
            current.View,
            enabledValue.Checked,
            current.PaperOffset,
            current.HiddenMode,
            current.SectionMode,
            current.LocalCoordinateMetres,
            current.SectionHatch,
            current.SectionElements,
            current.ScaleDenominatorOverride,
            current.LinkedToFront,
            current.BeamRowNumber,
            current.SectionDesignation,
            current.SectionCutHostViewId))
        updateDepth += 1
        Try
            RebuildViewSelector()
        Finally
            updateDepth -= 1
        End Try
        UpdateEnabledState()
    End Sub

    Private Sub OffsetChanged(sender As Object, e As EventArgs)
        If updateDepth > 0 Then
            Return
        End If

        Dim current = draft(activeViewIdValue)
        ' Both spin boxes share this handler. The sender decides which coordinate is read from its
        ' control; the other keeps its stored value.
        Dim x = If(ReferenceEquals(sender, offsetXValue), CDbl(offsetXValue.Value), current.PaperOffset.X)
        Dim y = If(ReferenceEquals(sender, offsetYValue), CDbl(offsetYValue.Value), current.PaperOffset.Y)
        ' A manual offset replaces any automatic compensation, so CaptureAutomaticCompositionViews
        ' no longer subtracts one for this view.
        ReplaceActive(New ProjectionViewSettings(
            current.ViewId,
            current.View,
            current.Enabled,
            New PaperPoint2(x, y),
            current.HiddenMode,
            current.SectionMode,
            current.LocalCoordinateMetres,
            current.SectionHatch,
            current.SectionElements,
            current.ScaleDenominatorOverride,
            current.LinkedToFront,
            current.BeamRowNumber,
            current.SectionDesignation,
            current.SectionCutHostViewId), clearAutomaticCompensation:=True)
    End Sub

    Private Sub HiddenModeChanged(sender As Object, e As EventArgs)
        If updateDepth > 0 OrElse hiddenModeValue.SelectedItem Is Nothing Then
            Return
        End If

        Dim current = draft(activeViewIdValue)
        ReplaceActive(New ProjectionViewSettings(
            current.ViewId,
            current.View,
            current.Enabled,
            current.PaperOffset,
            CType(hiddenModeValue.SelectedItem, ValueItem(Of ProjectionHiddenLineMode)).Value,
            current.SectionMode,
            current.LocalCoordinateMetres,
            current.SectionHatch,
            current.SectionElements,
            current.ScaleDenominatorOverride,
            current.LinkedToFront,
            current.BeamRowNumber,
            current.SectionDesignation,
            current.SectionCutHostViewId))
    End Sub

    ''' <summary>
    ''' Ticking uses the current spin-box value as the override, and unticking removes it. Either
    ''' way, the projection link is kept only if the resulting scale still equals the front view's
    ''' effective scale.
    ''' </summary>
    Private Sub OverrideScaleChanged(sender As Object, e As EventArgs)
        If updateDepth > 0 Then
            Return
        End If

        Dim current = draft(activeViewIdValue)
        Dim scaleOverride = If(overrideScaleValue.Checked,
                               New Double?(CDbl(viewScaleValue.Value)),
                               New Double?())
        ReplaceActive(New ProjectionViewSettings(
            current.ViewId,
            current.View,
            current.Enabled,
            current.PaperOffset,
            current.HiddenMode,
            current.SectionMode,
            current.LocalCoordinateMetres,
            current.SectionHatch,
            current.SectionElements,
            scaleOverride,
            LinkAllowed(current, scaleOverride),
            current.BeamRowNumber,
            current.SectionDesignation,
            current.SectionCutHostViewId))
        UpdateEnabledState()
    End Sub

    Private Sub ViewScaleChanged(sender As Object, e As EventArgs)
        ' While the override box is unticked, the spin box only displays the sheet scale, so its
        ' changes are not stored.
        If updateDepth > 0 OrElse Not overrideScaleValue.Checked Then
            Return
        End If

        Dim current = draft(activeViewIdValue)
        ReplaceActive(New ProjectionViewSettings(
            current.ViewId,
            current.View,
            current.Enabled,
            current.PaperOffset,
            current.HiddenMode,
            current.SectionMode,
            current.LocalCoordinateMetres,
            current.SectionHatch,
            current.SectionElements,
            New Double?(CDbl(viewScaleValue.Value)),
            LinkAllowed(current, New Double?(CDbl(viewScaleValue.Value))),
            current.BeamRowNumber,
            current.SectionDesignation,
            current.SectionCutHostViewId))
    End Sub

    ''' <summary>
    ''' Switching to BeamRowSectionOnly needs a row: the stored one, otherwise DefaultBeamRowNumber.
    ''' With neither, the draft is left unchanged and the controls are refreshed from the
    ''' availability. Any other mode stores no beam row. Errors from ReplaceActive are shown in the
    ''' collection error label and the controls are reloaded from the unchanged draft.
    ''' </summary>
    Private Sub SectionModeChanged(sender As Object, e As EventArgs)
        If updateDepth > 0 OrElse sectionModeValue.SelectedItem Is Nothing Then
            Return
        End If

        Dim current = draft(activeViewIdValue)
        Dim sectionMode = CType(sectionModeValue.SelectedItem, ValueItem(Of ProjectionSectionMode)).Value
        Dim beamRowNumber As Integer? = Nothing
        If sectionMode = ProjectionSectionMode.BeamRowSectionOnly Then
            beamRowNumber = If(current.BeamRowNumber, DefaultBeamRowNumber())
            If Not beamRowNumber.HasValue Then
                ApplyBeamRowAvailabilityToControls()
                Return
            End If
            ' Shows the chosen row in the combo without triggering BeamRowNumberChanged.
            updateDepth += 1
            Try
                SelectBeamRow(beamRowNumber)
            Finally
                updateDepth -= 1
            End Try
        End If
        Try
            collectionErrorLabelValue.Text = String.Empty
            ReplaceActive(New ProjectionViewSettings(
                current.ViewId,
                current.View,
                current.Enabled,
                current.PaperOffset,
                current.HiddenMode,
                sectionMode,
                current.LocalCoordinateMetres,
                current.SectionHatch,
                current.SectionElements,
                current.ScaleDenominatorOverride,
                current.LinkedToFront,
                beamRowNumber,
                current.SectionDesignation,
                current.SectionCutHostViewId))
        Catch failure As Exception
            collectionErrorLabelValue.Text = failure.Message
            ReloadActiveView()
            Return
        End Try
        ' The new mode can change which rows and modes are offered, so the availability is applied
        ' again.
        ApplyBeamRowAvailabilityToControls()
    End Sub

    ''' <summary>
    ''' Opens the metadata dialog modally, owned by the parent form when there is one. The dialog
    ''' gets a callback bound to the view id captured here, so it edits that view even if the active
    ''' view changes meanwhile.
    ''' </summary>
    Private Sub SectionMetadataButtonClicked(sender As Object, e As EventArgs)
        If updateDepth > 0 OrElse Not sectionMetadataButtonValue.Enabled Then
            Return
        End If

        Dim current = draft(activeViewIdValue)
        Dim targetViewId = current.ViewId
        Dim hostChoices = SectionHostChoices(current)
        Using dialog = New ProjectionSectionMetadataDialog(
                current.SectionDesignation,
                current.SectionCutHostViewId,
                hostChoices,
                Function(designation, hostViewId) ApplySectionMetadata(
                    targetViewId, designation, hostViewId))
            Dim owner = FindForm()
            If owner Is Nothing Then
                dialog.ShowDialog()
            Else
                dialog.ShowDialog(owner)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Applies a new designation and cut host to one view and returns True. An identical result is
    ''' accepted without storing or raising DraftChanged. Invalid metadata throws from
    ''' ValidateSectionMetadata before anything is stored. It stores directly instead of through
    ''' ReplaceActive, so no link reconciliation and no implicit-unlink request take place.
    ''' </summary>
    Private Function ApplySectionMetadata(
            targetViewId As String,
            designation As String,
            hostViewId As String) As Boolean

        Dim current = draft(targetViewId)
        Dim changed = New ProjectionViewSettings(
            current.ViewId,
            current.View,
            current.Enabled,
            current.PaperOffset,
            current.HiddenMode,
            current.SectionMode,
            current.LocalCoordinateMetres,
            current.SectionHatch,
            current.SectionElements,
            current.ScaleDenominatorOverride,
            current.LinkedToFront,
            current.BeamRowNumber,
            designation,
            hostViewId)
        If current.SemanticallyEquals(changed) Then
            Return True
        End If

        Dim replacement = OrderedDraftViews().
            Select(Function(item) If(String.Equals(item.ViewId, targetViewId, StringComparison.Ordinal),
                changed,
                item)).
            ToArray()
        ValidateSectionMetadata(replacement)
        StoreDraft(replacement)
        updateDepth += 1
        Try
            ' The selector is rebuilt because the captions of extra section views include the
            ' designation.
            RebuildViewSelector()
        Finally
            updateDepth -= 1
        End Try
        collectionErrorLabelValue.Text = String.Empty
        UpdateSectionMetadataSummary()
        RaiseEvent DraftChanged(Me, EventArgs.Empty)
        Return True
    End Function

    ''' <summary>
    ''' Only the front view in BeamRowSectionOnly mode stores the selected row; picking a row in any
    ''' other state changes nothing.
    ''' </summary>
    Private Sub BeamRowNumberChanged(sender As Object, e As EventArgs)
        If updateDepth > 0 OrElse beamRowNumberValue.SelectedItem Is Nothing OrElse
           draft(activeViewIdValue).View <> ProjectionKind.Front Then
            Return
        End If

        Dim current = draft(activeViewIdValue)
        If current.SectionMode = ProjectionSectionMode.BeamRowSectionOnly Then
            ReplaceActive(New ProjectionViewSettings(
                current.ViewId,
                current.View,
                current.Enabled,
                current.PaperOffset,
                current.HiddenMode,
                current.SectionMode,
                current.LocalCoordinateMetres,
                current.SectionHatch,
                current.SectionElements,
                current.ScaleDenominatorOverride,
                current.LinkedToFront,
                CInt(beamRowNumberValue.SelectedItem),
                current.SectionDesignation,
                current.SectionCutHostViewId))
            ApplyBeamRowAvailabilityToControls()
        End If
    End Sub

    ''' <summary>
    ''' The absolute elevation label depends on the local coordinate, so it is refreshed too.
    ''' </summary>
    Private Sub CoordinateChanged(sender As Object, e As EventArgs)
        If updateDepth > 0 Then
            Return
        End If

        Dim current = draft(activeViewIdValue)
        ReplaceActive(New ProjectionViewSettings(
            current.ViewId,
            current.View,
            current.Enabled,
            current.PaperOffset,
            current.HiddenMode,
            current.SectionMode,
            CDbl(sectionCoordinateValue.Value),
            current.SectionHatch,
            current.SectionElements,
            current.ScaleDenominatorOverride,
            current.LinkedToFront,
            current.BeamRowNumber,
            current.SectionDesignation,
            current.SectionCutHostViewId))
        UpdateAbsoluteCoordinateLabel()
    End Sub

    Private Sub HatchEnabledChanged(sender As Object, e As EventArgs)
        If updateDepth > 0 Then
            Return
        End If

        Dim current = draft(activeViewIdValue)
        ' Only the enabled flag changes; the stored angle and spacing are kept.
        ReplaceActive(New ProjectionViewSettings(
            current.ViewId,
            current.View,
            current.Enabled,
            current.PaperOffset,
            current.HiddenMode,
            current.SectionMode,
            current.LocalCoordinateMetres,
            New SupportHatchSettings(hatchEnabledValue.Checked,
                current.SectionHatch.AngleDegrees,
                current.SectionHatch.SpacingMm),
            current.SectionElements,
            current.ScaleDenominatorOverride,
            current.LinkedToFront,
            current.BeamRowNumber,
            current.SectionDesignation,
            current.SectionCutHostViewId))
    End Sub

    Private Sub HatchChanged(sender As Object, e As EventArgs)
        If updateDepth > 0 Then
            Return
        End If

        Dim current = draft(activeViewIdValue)
        ' Angle and spacing share this handler. The sender decides which value is read from its
        ' control, and the enabled flag is kept.
        Dim angle = If(ReferenceEquals(sender, hatchAngleValue), CDbl(hatchAngleValue.Value), current.SectionHatch.AngleDegrees)
        Dim spacing = If(ReferenceEquals(sender, hatchSpacingValue), CDbl(hatchSpacingValue.Value), current.SectionHatch.SpacingMm)
        ReplaceActive(New ProjectionViewSettings(
            current.ViewId,
            current.View,
            current.Enabled,
            current.PaperOffset,
            current.HiddenMode,
            current.SectionMode,
            current.LocalCoordinateMetres,
            New SupportHatchSettings(current.SectionHatch.Enabled, angle, spacing),
            current.SectionElements,
            current.ScaleDenominatorOverride,
            current.LinkedToFront,
            current.BeamRowNumber,
            current.SectionDesignation,
            current.SectionCutHostViewId))
    End Sub

    Private Sub CommitGridEdit(sender As Object, e As EventArgs)
        If sectionElementsGridValue.IsCurrentCellDirty Then
            sectionElementsGridValue.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
    End Sub

    ''' <summary>
    ''' Handles edits to element rows only. Header rows carry a string tag and are read-only, so
    ''' TryCast yields Nothing and GridContentClicked handles them instead. Empty or indeterminate
    ''' cell values are ignored.
    ''' </summary>
    Private Sub GridValueChanged(sender As Object, e As DataGridViewCellEventArgs)
        If updateDepth > 0 OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 1 OrElse e.ColumnIndex > 3 OrElse
           sectionElementsGridValue.Columns(e.ColumnIndex).ReadOnly Then
            Return
        End If

        Dim row = sectionElementsGridValue.Rows(e.RowIndex)
        Dim choice = TryCast(row.Tag, ProjectionElementChoice)
        If choice Is Nothing Then
            Return
        End If

        Dim value = row.Cells(e.ColumnIndex).Value
        If value Is Nothing OrElse Convert.IsDBNull(value) Then
            Return
        End If

        ApplyChoiceValue(choice, e.ColumnIndex, CBool(value))
    End Sub

    ''' <summary>
    ''' On a group header row, a click on the caption toggles collapse. A click on an editable check
    ''' column sets that flag for every element in the group: True when the header shows False or
    ''' mixed, False when it shows True.
    ''' </summary>
    Private Sub GridContentClicked(sender As Object, e As DataGridViewCellEventArgs)
        If updateDepth > 0 OrElse e.RowIndex < 0 Then
            Return
        End If

        Dim row = sectionElementsGridValue.Rows(e.RowIndex)
        Dim groupKey = TryCast(row.Tag, String)
        If groupKey Is Nothing Then
            Return
        End If

        If e.ColumnIndex = 0 Then
            ToggleGroup(groupKey)
        ElseIf e.ColumnIndex >= 1 AndAlso e.ColumnIndex <= 3 AndAlso
               Not sectionElementsGridValue.Columns(e.ColumnIndex).ReadOnly Then
            Dim value = row.Cells(e.ColumnIndex).Value
            ApplyGroupValue(groupKey, e.ColumnIndex, If(TypeOf value IsNot Boolean OrElse CBool(value) = False, True, False))
        End If
    End Sub

    ''' <summary>
    ''' Gives keyboard equivalents on group header rows: Enter toggles, Left collapses, Right
    ''' expands and Space sets the current check column like a click. Only these keys are marked
    ''' handled; other keys, and all keys on element rows, keep the grid's default behaviour.
    ''' </summary>
    Private Sub GridKeyDown(sender As Object, e As KeyEventArgs)
        If updateDepth > 0 OrElse sectionElementsGridValue.CurrentCell Is Nothing Then
            Return
        End If

        Dim row = sectionElementsGridValue.Rows(sectionElementsGridValue.CurrentCell.RowIndex)
        Dim groupKey = TryCast(row.Tag, String)
        If groupKey Is Nothing Then
            Return
        End If

        Select Case e.KeyCode
            Case Keys.Enter
                ToggleGroup(groupKey)
            Case Keys.Left
                If Not IsGroupCollapsed(groupKey) Then
                    ToggleGroup(groupKey)
                End If
            Case Keys.Right
                If IsGroupCollapsed(groupKey) Then
                    ToggleGroup(groupKey)
                End If
            Case Keys.Space
                Dim columnIndex = sectionElementsGridValue.CurrentCell.ColumnIndex
                If columnIndex >= 1 AndAlso columnIndex <= 3 AndAlso
                   Not sectionElementsGridValue.Columns(columnIndex).ReadOnly Then
                    Dim value = row.Cells(columnIndex).Value
                    ApplyGroupValue(groupKey, columnIndex, If(TypeOf value IsNot Boolean OrElse CBool(value) = False, True, False))
                Else
                    Return
                End If
            Case Else
                Return
        End Select

        e.Handled = True
        e.SuppressKeyPress = True
    End Sub

    ''' <summary>
    ''' Sets one flag for one element in the active view. The previous override, or the all-Yes
    ''' default, supplies the other two flags. The old override is removed before the new one is
    ''' appended, so each reference keeps a single entry. Example: with no override, setting Include
    ''' to False gives Visible True, Include False, AllowCut True.
    ''' </summary>
    Private Sub ApplyChoiceValue(choice As ProjectionElementChoice, columnIndex As Integer, value As Boolean)
        Dim current = draft(activeViewIdValue)
        Dim existing = current.SectionElements.FirstOrDefault(Function(item) ProjectionSectionElementOverride.FullReferenceEquals(item.Reference, choice.Reference))
        Dim visibleInView = existing Is Nothing OrElse existing.VisibleInView
        Dim include = existing Is Nothing OrElse existing.IncludeInSection
        Dim allowCut = existing Is Nothing OrElse existing.AllowCut
        Select Case columnIndex
            Case 1
                visibleInView = value
            Case 2
                include = value
            Case Else
                allowCut = value
        End Select

        Dim [overrides] As List(Of ProjectionSectionElementOverride) = current.SectionElements.
            Where(Function(item) Not ProjectionSectionElementOverride.FullReferenceEquals(item.Reference, choice.Reference)).
            ToList()
        [overrides].Add(New ProjectionSectionElementOverride(choice.Reference, visibleInView, include, allowCut))
        ReplaceActive(New ProjectionViewSettings(
            current.ViewId, current.View, current.Enabled, current.PaperOffset, current.HiddenMode, current.SectionMode,
            current.LocalCoordinateMetres, current.SectionHatch, [overrides], current.ScaleDenominatorOverride,
            current.LinkedToFront, current.BeamRowNumber, current.SectionDesignation,
            current.SectionCutHostViewId))
        ' Cell values are refreshed in place instead of rebuilding, so the current cell and the
        ' collapsed layout stay as they are.
        RefreshGridValues()
        UpdateSectionElementsHint()
        ' The provider is called with the front view, so changing front-view element flags can
        ' change which beam rows are available.
        If current.View = ProjectionKind.Front Then
            RefreshBeamRowAvailability()
        End If
    End Sub

    ''' <summary>
    ''' Applies one flag value to every choice in the group, merging each element as
    ''' ApplyChoiceValue does. All changes are stored with a single ReplaceActive, so the host sees
    ''' one DraftChanged. An unknown group key does nothing.
    ''' </summary>
    Private Sub ApplyGroupValue(groupKey As String, columnIndex As Integer, value As Boolean)
        Dim choicesInGroup = choices.Where(Function(choice) String.Equals(choice.GroupKey, groupKey, StringComparison.Ordinal)).ToArray()
        If choicesInGroup.Length = 0 Then
            Return
        End If

        Dim current = draft(activeViewIdValue)
        Dim [overrides] = current.SectionElements.ToList()
        For Each choice In choicesInGroup
            Dim existing = [overrides].FirstOrDefault(Function(item) ProjectionSectionElementOverride.FullReferenceEquals(item.Reference, choice.Reference))
            Dim visibleInView = existing Is Nothing OrElse existing.VisibleInView
            Dim include = existing Is Nothing OrElse existing.IncludeInSection
            Dim allowCut = existing Is Nothing OrElse existing.AllowCut
            Select Case columnIndex
                Case 1
                    visibleInView = value
                Case 2
                    include = value
                Case Else
                    allowCut = value
            End Select

            [overrides].RemoveAll(Function(item) ProjectionSectionElementOverride.FullReferenceEquals(item.Reference, choice.Reference))
            [overrides].Add(New ProjectionSectionElementOverride(choice.Reference, visibleInView, include, allowCut))
        Next

        ReplaceActive(New ProjectionViewSettings(
            current.ViewId, current.View, current.Enabled, current.PaperOffset, current.HiddenMode, current.SectionMode,
            current.LocalCoordinateMetres, current.SectionHatch, [overrides], current.ScaleDenominatorOverride,
            current.LinkedToFront, current.BeamRowNumber, current.SectionDesignation,
            current.SectionCutHostViewId))
        RefreshGridValues()
        UpdateSectionElementsHint()
        If current.View = ProjectionKind.Front Then
            RefreshBeamRowAvailability()
        End If
    End Sub

    ''' <summary>
    ''' Updates the check values of existing rows from the active view's overrides: element rows
    ''' from their own override, header rows from AggregateValue. Runs under updateDepth so setting
    ''' cells does not fire GridValueChanged.
    ''' </summary>
    Private Sub RefreshGridValues()
        updateDepth += 1
        Try
            For Each row As DataGridViewRow In sectionElementsGridValue.Rows
                Dim choice = TryCast(row.Tag, ProjectionElementChoice)
                If choice IsNot Nothing Then
                    Dim existing = FindOverride(choice.Reference)
                    row.Cells(1).Value = existing Is Nothing OrElse existing.VisibleInView
                    row.Cells(2).Value = existing Is Nothing OrElse existing.IncludeInSection
                    row.Cells(3).Value = existing Is Nothing OrElse existing.AllowCut
                    Continue For
                End If

                Dim groupKey = TryCast(row.Tag, String)
                If groupKey Is Nothing Then
                    Continue For
                End If
                Dim groupItems = choices.Where(Function(item) String.Equals(item.GroupKey, groupKey, StringComparison.Ordinal)).ToArray()
                row.Cells(1).Value = AggregateValue(groupItems, 1)
                row.Cells(2).Value = AggregateValue(groupItems, 2)
                row.Cells(3).Value = AggregateValue(groupItems, 3)
            Next
        Finally
            updateDepth -= 1
        End Try
    End Sub

    ''' <summary>
    ''' Central path for storing an edited active view; an unchanged view is a no-op. Otherwise the
    ''' view takes its entry's place in the ordered set, all links are reconciled for the sheet
    ''' scale and the metadata is validated. Unless disabled, the host is then asked about views
    ''' that would lose their link. A cancel or a handler exception reloads the controls and stores
    ''' nothing; validation errors throw to the caller.
    ''' </summary>
    Private Sub ReplaceActive(replacement As ProjectionViewSettings,
                               Optional reconcileImplicitLinks As Boolean = True,
                               Optional clearAutomaticCompensation As Boolean = False)
        If draft(activeViewIdValue).SemanticallyEquals(replacement) Then
            Return
        End If

        Dim currentViews = OrderedDraftViews()
        Dim candidates = currentViews.
            Select(Function(view) If(
                String.Equals(view.ViewId, activeViewIdValue, StringComparison.Ordinal),
                replacement,
                view
            )).ToArray()
        ' The reconciler variant follows the editing mode: the id-based one is used only for exact
        ' identities.
        candidates = If(exactIdentityEditing,
            ProjectionViewLinkReconciler.WithCompatibleLinksById(candidates, globalScaleDenominatorValue),
            ProjectionViewLinkReconciler.WithCompatibleLinks(candidates, globalScaleDenominatorValue))
        ValidateSectionMetadata(candidates)
        Dim compensations As Dictionary(Of String, PaperPoint2) = Nothing
        If reconcileImplicitLinks Then
            Try
                candidates = RequestImplicitLinkBreaks(
                    currentViews, candidates, globalScaleDenominatorValue,
                    globalScaleDenominatorValue, compensations)
            Catch failure As Exception
                collectionErrorLabelValue.Text = failure.Message
                ReloadActiveView()
                Return
            End Try
            If candidates Is Nothing Then
                ReloadActiveView()
                Return
            End If
        End If

        StoreDraft(candidates)
        ' The active view's old compensation is dropped before the new ones are committed, so a
        ' compensation produced by this very change survives.
        If clearAutomaticCompensation Then
            automaticCompositionCompensation.Remove(activeViewIdValue)
        End If
        CommitAutomaticCompositionCompensations(compensations)
        ' Re-read from the draft because reconciliation or the host may have changed the link
        ' flag, which the check box must then show.
        replacement = draft(activeViewIdValue)
        updateDepth += 1
        Try
            linkedToFrontValue.Checked = replacement.LinkedToFront
        Finally
            updateDepth -= 1
        End Try
        UpdateLinkModeLabel()
        UpdateSectionMetadataSummary()
        UpdateEnabledState()
        RaiseEvent DraftChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The front view can never be linked, so a tick there counts as no link. A link at an
    ''' incompatible scale is refused by unticking the box again. Otherwise the host may cancel or
    ''' substitute the view, and the result is stored without the implicit-unlink request, since
    ''' this is an explicit toggle. Any automatic compensation for the view is cleared.
    ''' </summary>
    Private Sub LinkedToFrontChanged(sender As Object, e As EventArgs)
        If updateDepth > 0 Then
            Return
        End If

        Dim current = draft(activeViewIdValue)
        Dim requestedLink = linkedToFrontValue.Checked AndAlso
                            current.View <> ProjectionKind.Front
        If requestedLink AndAlso Not LinkAllowed(
                current,
                current.ScaleDenominatorOverride,
                requested:=True) Then
            updateDepth += 1
            Try
                linkedToFrontValue.Checked = False
            Finally
                updateDepth -= 1
            End Try
            UpdateLinkModeLabel()
            Return
        End If

        Dim candidate = CopyView(current, current.ScaleDenominatorOverride, requestedLink)
        ValidateSectionMetadata(OrderedDraftViews().
            Select(Function(item) If(
                String.Equals(item.ViewId, activeViewIdValue, StringComparison.Ordinal),
                candidate,
                item)).
            ToArray())
        Dim changeArgs = New ProjectionViewLinkToggleEventArgs(current, candidate)
        RaiseEvent LinkToggleRequested(Me, changeArgs)
        If changeArgs.Cancel Then
            ReloadActiveView()
            Return
        End If

        Try
            ' A ReplacementView from the handler, when set, is stored in place of the candidate.
            ReplaceActive(If(changeArgs.ReplacementView, candidate), reconcileImplicitLinks:=False,
                clearAutomaticCompensation:=True)
        Catch failure As Exception
            collectionErrorLabelValue.Text = failure.Message
            ReloadActiveView()
        End Try
    End Sub

    ''' <summary>
    ''' Runs LoadActiveView under updateDepth; it reverts the controls to the stored draft after a
    ''' refused change.
    ''' </summary>
    Private Sub ReloadActiveView()
        updateDepth += 1
        Try
            LoadActiveView()
        Finally
            updateDepth -= 1
        End Try
    End Sub

    Private Function OrderedDraftViews() As ProjectionViewSettings()
        Return OrderedViewsById(draft.Values)
    End Function

    ''' <summary>
    ''' Validates and stores a complete set. OrderedViewsById requires each canonical id exactly
    ''' once, so a set missing front, top or left throws before the dictionary is cleared.
    ''' </summary>
    Private Sub StoreDraft(views As IEnumerable(Of ProjectionViewSettings))
        Dim ordered = OrderedViewsById(views)
        ValidateSectionMetadata(ordered)
        draft.Clear()
        For Each view In ordered
            draft.Add(view.ViewId, view)
        Next
    End Sub

    ''' <summary>
    ''' Finds views that are enabled in both sets, linked before and unlinked in the candidate. With
    ''' none, the candidates come back unchanged and the update dictionary stays empty. Otherwise
    ''' ImplicitLinkBreakRequested may cancel, giving Nothing, or replace the views. For each such
    ''' view still unlinked in the result, the shift the host applied is recorded. Example:
    ''' candidate offset (10, 20) and replacement (15, 18) give compensation (5, -2).
    ''' </summary>
    Private Function RequestImplicitLinkBreaks(currentViews As ProjectionViewSettings(),
                                               candidateViews As ProjectionViewSettings(),
                                               currentGlobalScale As Double,
                                               candidateGlobalScale As Double,
                                               ByRef compensationUpdates As Dictionary(Of String, PaperPoint2)
    ) As ProjectionViewSettings()

        compensationUpdates = New Dictionary(Of String,
                                              PaperPoint2)(StringComparer.Ordinal)

        If Not currentViews.Any(
                Function(current)
                    Dim item = candidateViews.SingleOrDefault(
                        Function(candidate) String.Equals(
                            candidate.ViewId,
                            current.ViewId,
                            StringComparison.Ordinal
                        )
                    )

                    Return item IsNot Nothing AndAlso
                           current.Enabled AndAlso
                           item.Enabled AndAlso
                           current.LinkedToFront AndAlso
                           Not item.LinkedToFront
                End Function
            ) Then

            Return candidateViews
        End If

        ValidateSectionMetadata(candidateViews)
        Dim changeArgs = New ProjectionViewImplicitUnlinkEventArgs(
            currentViews,
            candidateViews,
            currentGlobalScale,
            candidateGlobalScale
        )

        RaiseEvent ImplicitLinkBreakRequested(Me, changeArgs)

        If changeArgs.Cancel Then
            Return Nothing
        End If

        Dim result = If(
            changeArgs.ReplacementViews Is Nothing,
            candidateViews,
            OrderedViewsById(changeArgs.ReplacementViews)
        )
        ValidateSectionMetadata(result)

        For Each current In currentViews
            Dim candidate = candidateViews.SingleOrDefault(
                Function(item) String.Equals(item.ViewId, current.ViewId, StringComparison.Ordinal))

            If candidate IsNot Nothing AndAlso
               current.Enabled AndAlso candidate.Enabled AndAlso
               current.LinkedToFront AndAlso Not candidate.LinkedToFront Then
                ' Single throws if the result lacks this id or repeats it.
                Dim replacement = result.Single(
                    Function(item) String.Equals(item.ViewId, current.ViewId, StringComparison.Ordinal))
                If Not replacement.LinkedToFront Then
                    compensationUpdates(current.ViewId) = New PaperPoint2(
                        replacement.PaperOffset.X - candidate.PaperOffset.X,
                        replacement.PaperOffset.Y - candidate.PaperOffset.Y
                    )
                End If
            End If
        Next

        Return result
    End Function

    Private Shared Sub ValidateSectionMetadata(
            views As IReadOnlyList(Of ProjectionViewSettings)
    )
        ProjectionDrawingSettings.ValidateSectionMetadataRelationships(
            views,
            NameOf(views)
        )
    End Sub


    ''' <summary>
    ''' Overwrites or adds entries; entries for views absent from the updates are kept.
    ''' </summary>
    Private Sub CommitAutomaticCompositionCompensations(
            updates As IDictionary(Of String, PaperPoint2)
    )
        If updates Is Nothing Then
            Return
        End If

        For Each item In updates
            automaticCompositionCompensation(item.Key) = item.Value
        Next
    End Sub


    ''' <summary>
    ''' Passes the view's current link state as the request, so an unlinked view stays unlinked, and
    ''' a linked view loses its link if the new scale no longer matches.
    ''' </summary>
    Private Function LinkAllowed(current As ProjectionViewSettings,
                                 scaleOverride As Double?) As Boolean
        Return LinkAllowed(current, scaleOverride, current.LinkedToFront)
    End Function

    ''' <summary>
    ''' A link is allowed only when requested, for a non-front view, and when the view's scale
    ''' equals the front view's effective scale within 1e-9. The view's scale is its override, or
    ''' else the sheet scale. Example: sheet 1:100, front without override, view override 50
    ''' compares 50 with 100, so no link.
    ''' </summary>
    Private Function LinkAllowed(current As ProjectionViewSettings,
                                 scaleOverride As Double?,
                                 requested As Boolean) As Boolean
        If Not requested OrElse
           current.View = ProjectionKind.Front Then
            Return False
        End If
        Dim candidateScale = If(
            scaleOverride.HasValue,
            scaleOverride.Value,
            globalScaleDenominatorValue)
        Return Math.Abs(candidateScale - Me.EffectiveScale(draft("front"))) <= 0.000000001R
    End Function

    Private Function EffectiveScale(view As ProjectionViewSettings) As Double
        Return EffectiveScale(view, globalScaleDenominatorValue)
    End Function

    ''' <summary>
    ''' The view's own override wins; otherwise the given sheet denominator applies.
    ''' </summary>
    Private Shared Function EffectiveScale(view As ProjectionViewSettings,
                                           scaleDenominator As Double) As Double
        If Not view.ScaleDenominatorOverride.HasValue Then
            Return scaleDenominator
        End If

        Return view.ScaleDenominatorOverride.Value
    End Function

    ''' <summary>
    ''' Copies a view, replacing only the scale override and the link flag.
    ''' </summary>
    Private Shared Function CopyView(source As ProjectionViewSettings,
                                     scaleOverride As Double?,
                                     linkedToFront As Boolean) As ProjectionViewSettings
        Return New ProjectionViewSettings(
            source.ViewId,
            source.View,
            source.Enabled,
            source.PaperOffset,
            source.HiddenMode,
            source.SectionMode,
            source.LocalCoordinateMetres,
            source.SectionHatch,
            source.SectionElements,
            scaleOverride,
            linkedToFront,
            source.BeamRowNumber,
            source.SectionDesignation,
            source.SectionCutHostViewId)
    End Function

    ''' <summary>
    ''' Orders views as front, top, left, then every other id in ordinal order. Single throws unless
    ''' each canonical id occurs exactly once, so the result always starts with the three canonical
    ''' views. Example: ids left, view-extra~, front, top, view-extra give front, top, left,
    ''' view-extra, view-extra~.
    ''' </summary>
    Private Shared Function OrderedViewsById(
            views As IEnumerable(Of ProjectionViewSettings)
    ) As ProjectionViewSettings()
        If views Is Nothing Then
            Throw New ArgumentNullException(NameOf(views))
        End If

        Dim values = views.ToArray()
        Dim orderedIds = New String() {"front", "top", "left"}
        Dim ordered = orderedIds.Select(
            Function(viewId) values.Single(
                Function(item) String.Equals(
                    item.ViewId,
                    viewId,
                    StringComparison.Ordinal
                )
            )
        )

        Dim extras = values.
            Where(
                Function(item) Not orderedIds.Contains(
                    item.ViewId,
                    StringComparer.Ordinal
                )
            ).
            OrderBy(
                Function(item) item.ViewId,
                StringComparer.Ordinal
            )

        Return ordered.Concat(extras).ToArray()
    End Function

    ''' <summary>
    ''' Refills the selector in draft order and reselects the active id if it still exists. Extra
    ''' views are numbered from 1 in that order, section views included, and section views are
    ''' captioned with their designation twice joined by a hyphen, for example "2-2". Callers raise
    ''' updateDepth when the refill must not trigger ViewSelectorChanged.
    ''' </summary>
    Private Sub RebuildViewSelector()
        Dim activeId = activeViewIdValue
        viewSelectorValue.Items.Clear()
        Dim extraNumber As Integer
        For Each view In OrderedDraftViews()
            Dim caption As String
            Select Case view.ViewId
                Case "front"
                    caption = "Главный"
                Case "top"
                    caption = "Сверху"
                Case "left"
                    caption = "Слева"
                Case Else
                    extraNumber += 1
                    caption = If(
                        view.SectionMode = ProjectionSectionMode.SectionOnly,
                        "Сечение " & view.SectionDesignation &
                            "-" & view.SectionDesignation,
                        "Дополнительный вид слева " &
                            extraNumber.ToString(Globalization.CultureInfo.CurrentCulture))
            End Select
            If Not view.Enabled Then
                caption &= " (отключён)"
            End If
            viewSelectorValue.Items.Add(
                New ViewChoice(view.ViewId, view.View, caption))
        Next

        If draft.ContainsKey(activeId) Then
            SelectComboViewId(activeId)
        End If
    End Sub

    ''' <summary>
    ''' Selects the item with the given id and throws when the selector has none.
    ''' </summary>
    Private Sub SelectComboViewId(viewId As String)
        For index = 0 To viewSelectorValue.Items.Count - 1
            Dim item = TryCast(viewSelectorValue.Items(index), ViewChoice)
            If item IsNot Nothing AndAlso
                    String.Equals(item.ViewId, viewId, StringComparison.Ordinal) Then
                viewSelectorValue.SelectedIndex = index
                Return
            End If
        Next

        Throw New InvalidOperationException(
            "Редактор не поддерживает выбранный вид.")
    End Sub

    ''' <summary>
    ''' Creates an id that sorts after every existing extra id, so new views appear last. The first
    ''' is "view-extra"; after that, "~" is appended to the highest id, giving "view-extra~", then
    ''' "view-extra~~". Once the highest id reaches 128 characters, positions are searched from the
    ''' end for a higher valid XML character, cutting off the rest, until
    ''' ProjectionViewIdentity.Validate accepts a candidate. It throws when no position yields one.
    ''' </summary>
    Private Function NextExtraViewId() As String
        Dim extraIds = draft.Keys.
            Where(
                Function(viewId) _
                    Not String.Equals(
                        viewId,
                        "front",
                        StringComparison.Ordinal) AndAlso
                    Not String.Equals(
                        viewId,
                        "top",
                        StringComparison.Ordinal) AndAlso
                    Not String.Equals(
                        viewId,
                        "left",
                        StringComparison.Ordinal)).
            OrderBy(
                Function(viewId) viewId,
                StringComparer.Ordinal).
            ToArray()

        If extraIds.Length = 0 Then
            Return "view-extra"
        End If

        Dim highest = extraIds(extraIds.Length - 1)
        ' Below 128 characters the suffix alone always yields an id greater than the highest, and
        ' so a new one.
        If highest.Length < 128 Then
            Return highest & "~"
        End If

        For index = highest.Length - 1 To 0 Step -1
            Dim code = AscW(highest(index))
            Do
                code = NextValidXmlBmpCode(code)
                If code < 0 Then
                    Exit Do
                End If
                Dim candidate =
                    highest.Substring(0, index) & ChrW(code)
                ' Replacing position index with a higher code makes the candidate ordinally
                ' greater than highest, whatever followed it; it must also not already be a key.
                If String.CompareOrdinal(
                           candidate,
                           highest) > 0 AndAlso
                        Not draft.ContainsKey(candidate) Then
                    Try
                        ProjectionViewIdentity.Validate(
                            candidate,
                            ProjectionKind.Left,
                            "candidate")
                        Return candidate
                    Catch ex As ArgumentException
                        Continue Do
                    End Try
                End If
            Loop
        Next

        Throw New InvalidOperationException(
            "Не удалось создать следующий уникальный идентификатор вида.")
    End Function

    ''' <summary>
    ''' Returns the smallest positive integer, as invariant text, that no view uses as a
    ''' designation, comparing without case.
    ''' </summary>
    Private Function NextSectionDesignation() As String
        Dim used = New HashSet(
            Of String)(
            draft.Values.Select(
                Function(item) item.SectionDesignation),
            StringComparer.OrdinalIgnoreCase)
        Dim numeric = 1
        Do While used.Contains(
                numeric.ToString(
                    Globalization.CultureInfo.InvariantCulture))
            numeric += 1
        Loop
        Return numeric.ToString(
            Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Returns the next code point above code that XML allows in the Basic Multilingual Plane, or
    ''' -1 when none is left. The allowed codes are 9, 10, 13, 0x20 to 0xD7FF and 0xE000 to 0xFFFD.
    ''' Examples: 0x0B gives 0x0D, 0xD7FF gives 0xE000 and 0xFFFD gives -1.
    ''' </summary>
    Private Shared Function NextValidXmlBmpCode(code As Integer
    ) As Integer

        If code < &H9 Then
            Return &H9
        End If

        If code < &HA Then
            Return &HA
        End If

        If code < &HD Then
            Return &HD
        End If

        If code < &H20 Then
            Return &H20
        End If

        If code < &HD7FF Then
            Return code + 1
        End If

        If code < &HE000 Then
            Return &HE000
        End If

        If code < &HFFFD Then
            Return code + 1
        End If

        Return -1
    End Function

    ''' <summary>
    ''' Sets enablement from the active view and the editing mode. On bridge plans only the top view
    ''' can be switched on or off. A linked top view keeps X disabled and a linked left view keeps Y
    ''' disabled. The Include and AllowCut columns and the hatch inputs are editable only in
    ''' SectionOnly mode or in front-view BeamRowSectionOnly mode.
    ''' </summary>
    Private Sub UpdateEnabledState()
        If Not draft.ContainsKey(activeViewIdValue) Then
            Return
        End If

        Dim view = draft(activeViewIdValue)
        Dim canToggleActive = drawingKind <> ProjectionDrawingKind.BridgePlan OrElse
                              view.View = ProjectionKind.Top
        enabledValue.Enabled = canToggleActive
        linkedToFrontValue.Enabled = view.Enabled AndAlso
                                     view.View <> ProjectionKind.Front
        offsetXValue.Enabled = view.Enabled AndAlso
                               (Not view.LinkedToFront OrElse view.View <> ProjectionKind.Top)
        offsetYValue.Enabled = view.Enabled AndAlso
                               (Not view.LinkedToFront OrElse view.View <> ProjectionKind.Left)
        hiddenModeValue.Enabled = view.Enabled
        overrideScaleValue.Enabled = view.Enabled
        viewScaleValue.Enabled = view.Enabled AndAlso overrideScaleValue.Checked
        ' More than three entries means at least one extra view, which turns on the
        ' independent-editing hint.
        Dim hasExtraView = draft.Count > 3
        sectionModeValue.Enabled = view.Enabled
        sectionMetadataButtonValue.Enabled = view.Enabled
        Dim sectionOnlyView = view.Enabled AndAlso
            view.SectionMode = ProjectionSectionMode.SectionOnly
        Dim beamRowView = view.Enabled AndAlso
            view.View = ProjectionKind.Front AndAlso
            view.SectionMode = ProjectionSectionMode.BeamRowSectionOnly
        sectionCoordinateValue.Enabled = sectionOnlyView
        ' The row combo also needs items, so an empty availability leaves it disabled.
        beamRowNumberValue.Enabled = beamRowView AndAlso beamRowNumberValue.Items.Count > 0
        Dim supportEnabled = sectionOnlyView OrElse beamRowView
        hatchEnabledValue.Enabled = supportEnabled
        hatchAngleValue.Enabled = supportEnabled
        hatchSpacingValue.Enabled = supportEnabled
        sectionElementsGridValue.Enabled = view.Enabled
        sectionElementsGridValue.Columns("Visible").ReadOnly = False
        sectionElementsGridValue.Columns("Include").ReadOnly = Not supportEnabled
        sectionElementsGridValue.Columns("AllowCut").ReadOnly = Not supportEnabled
        addExtraViewButtonValue.Enabled = exactIdentityEditing AndAlso
            drawingKind = ProjectionDrawingKind.ElementOrthographic
        addExtraSectionButtonValue.Enabled = exactIdentityEditing AndAlso
            drawingKind = ProjectionDrawingKind.ElementOrthographic AndAlso
            extraSectionCandidateFactoryValue IsNot Nothing
        ' Removal is offered only for extra views, matching the checks in RemoveViewById.
        removeViewButtonValue.Enabled = exactIdentityEditing AndAlso
                                        Not String.Equals(view.ViewId, "front", StringComparison.Ordinal) AndAlso
                                        Not String.Equals(view.ViewId, "top", StringComparison.Ordinal) AndAlso
                                        Not String.Equals(view.ViewId, "left", StringComparison.Ordinal)
        beamRowDiagnosticLabelValue.Visible = drawingKind = ProjectionDrawingKind.ElementOrthographic AndAlso
            view.View = ProjectionKind.Front AndAlso
            Not String.IsNullOrWhiteSpace(beamRowDiagnosticLabelValue.Text)
        extraViewsHintValue.Text = If(
            hasExtraView,
            "Дополнительные виды и сечения редактируются независимо.",
            String.Empty)
    End Sub

    ''' <summary>
    ''' Lists as possible cut hosts the views whose projection kind differs from the edited one,
    ''' which excludes the view itself. If the stored host id is not among them, it is appended with
    ''' a caption. The caption marks it incompatible when it exists with the same kind and
    ''' unavailable when it is missing, so the dialog can still show the current value.
    ''' </summary>
    Private Function SectionHostChoices(
            current As ProjectionViewSettings
    ) As IReadOnlyList(Of ProjectionSectionHostChoice)

        Dim result = New List(Of ProjectionSectionHostChoice)()
        Dim extraNumber As Integer
        For Each view In OrderedDraftViews()
            ' FriendlyViewCaption runs for every view, skipped ones included, so extra-view
            ' numbers match those in the selector.
            Dim caption = FriendlyViewCaption(view, extraNumber)

            If view.View <> current.View Then
                result.Add(
                    New ProjectionSectionHostChoice(
                        view.ViewId,
                        caption))
            End If
        Next

        If Not result.Any(
                Function(item) String.Equals(
                    item.ViewId,
                    current.SectionCutHostViewId,
                    StringComparison.Ordinal)) Then

            Dim stored As ProjectionViewSettings = Nothing
            Dim found =
                draft.TryGetValue(
                    current.SectionCutHostViewId,
                    stored)

            result.Add(
                New ProjectionSectionHostChoice(
                    current.SectionCutHostViewId,
                    If(found AndAlso stored.View = current.View,
                        "Сохранённый вид несовместим",
                        "Сохранённый вид недоступен")))
        End If

        Return New ReadOnlyCollection(
            Of ProjectionSectionHostChoice)(result)
    End Function

    ''' <summary>
    ''' Summarises the active view's designation and cut host, for example "2-2" plus the host's
    ''' caption. A missing host and a host of the same kind get different wording. The text also
    ''' differs in None mode, where the metadata is kept but inactive.
    ''' </summary>
    Private Sub UpdateSectionMetadataSummary()
        If Not draft.ContainsKey(activeViewIdValue) Then
            sectionMetadataSummaryLabelValue.Text = String.Empty
            Return
        End If

        Dim view = draft(activeViewIdValue)
        Dim host As ProjectionViewSettings = Nothing
        draft.TryGetValue(
            view.SectionCutHostViewId,
            host)

        Dim hostCaption = "вид линии сечения недоступен"
        If host Is Nothing Then
            hostCaption = "вид линии сечения недоступен"
        ElseIf host.View = view.View Then
            hostCaption = "вид линии сечения несовместим"
        Else
            Dim extraNumber As Integer
            For Each item In OrderedDraftViews()
                Dim caption =
                    FriendlyViewCaption(item, extraNumber)

                If String.Equals(item.ViewId, host.ViewId,
                                 StringComparison.Ordinal) Then
                    hostCaption = caption
                    Exit For
                End If
            Next
        End If

        Dim designation =
            view.SectionDesignation & "-" & view.SectionDesignation
        Dim sectionActive = view.SectionMode <> ProjectionSectionMode.None

        sectionMetadataSummaryLabelValue.Text = If(
                sectionActive,
                "Сечение " & designation & "; " & hostCaption & ".",
                "Сохранено " & designation & "; сечение не активно; " & hostCaption & ".")
    End Sub

    ''' <summary>
    ''' Longer caption used in metadata texts. extraNumber is shared across calls so extras are
    ''' numbered in draft order, and disabled views and views in any section mode get suffixes.
    ''' </summary>
    Private Function FriendlyViewCaption(
            view As ProjectionViewSettings,
            ByRef extraNumber As Integer
    ) As String

        Dim caption As String
        Select Case view.ViewId
            Case "front"
                caption = "Главный вид"
            Case "top"
                caption = "Вид сверху"
            Case "left"
                caption = "Вид слева"
            Case Else
                extraNumber += 1
                caption =
                    If(view.SectionMode = ProjectionSectionMode.SectionOnly,
                       "Сечение " & view.SectionDesignation &
                           "-" & view.SectionDesignation,
                       "Дополнительный вид слева " &
                           extraNumber.
                               ToString(
                                   Globalization.CultureInfo.CurrentCulture))
        End Select

        If Not view.Enabled Then
            caption &= " (отключён)"
        End If

        If view.SectionMode <> ProjectionSectionMode.None Then
            caption &= " (сечение)"
        End If

        Return caption
    End Function

    ''' <summary>
    ''' Covers four cases: the front view, a linked view, an unlinked view whose effective scale
    ''' differs from the front's by more than 1e-9, and an unlinked view at the same scale.
    ''' </summary>
    Private Sub UpdateLinkModeLabel()
        If Not draft.ContainsKey(activeViewIdValue) Then
            linkModeLabelValue.Text = String.Empty
            Return
        End If

        Dim view = draft(activeViewIdValue)
        If view.View = ProjectionKind.Front Then
            linkModeLabelValue.Text = "Главный вид задаёт проекционную связь."
        ElseIf view.LinkedToFront Then
            linkModeLabelValue.Text = "Единый масштаб, проекционная связь с главным видом."
        ElseIf Math.Abs(Me.EffectiveScale(view) -
                Me.EffectiveScale(draft("front"))) > 0.000000001R Then
            linkModeLabelValue.Text = "Отдельный масштаб, свободное размещение."
        Else
            linkModeLabelValue.Text = "Свободное размещение."
        End If
    End Sub

    ''' <summary>
    ''' For the top view, the absolute elevation is the frame origin's Z plus the local section
    ''' coordinate; for example, 12.5 + 0.75 is shown as 13.25 m. Without a frame, or for other
    ''' views, an explanatory text is shown instead.
    ''' </summary>
    Private Sub UpdateAbsoluteCoordinateLabel()
        If Not draft.ContainsKey(activeViewIdValue) Then
            absoluteCoordinateLabelValue.Text = String.Empty
            Return
        End If

        If draft(activeViewIdValue).View = ProjectionKind.Top AndAlso currentSourceFrame IsNot Nothing Then
            Dim absolute = currentSourceFrame.Origin.Z + draft(activeViewIdValue).LocalCoordinateMetres
            absoluteCoordinateLabelValue.Text = "Абсолютная Z: " &
                absolute.ToString("0.###", Globalization.CultureInfo.CurrentCulture) & " м"
        ElseIf draft(activeViewIdValue).View = ProjectionKind.Top Then
            absoluteCoordinateLabelValue.Text = "Абсолютная Z станет доступна после обновления модели."
        Else
            absoluteCoordinateLabelValue.Text = "Абсолютная отметка показывается для вида сверху."
        End If
    End Sub

    ''' <summary>
    ''' The axis named depends on the projection: Y for front, Z for top and X for left.
    ''' </summary>
    Private Sub UpdateSectionCoordinateCaption()
        Select Case draft(activeViewIdValue).View
            Case ProjectionKind.Front
                sectionCoordinateCaptionValue.Text = "Локальная Y, м"
            Case ProjectionKind.Top
                sectionCoordinateCaptionValue.Text = "Локальная Z, м"
            Case ProjectionKind.Left
                sectionCoordinateCaptionValue.Text = "Локальная X, м"
        End Select
    End Sub

    ''' <summary>
    ''' Counts choices without an override, which count as Yes in all three columns, and overrides
    ''' whose reference matches no current choice. The latter stay in the settings but have no grid
    ''' row.
    ''' </summary>
    Private Sub UpdateSectionElementsHint()
        If Not draft.ContainsKey(activeViewIdValue) Then
            sectionElementsHintValue.Text = String.Empty
            Return
        End If

        Dim view = draft(activeViewIdValue)
        Dim implicitlyIncluded = choices.Where(Function(choice) Not view.SectionElements.Any(
            Function(item) ProjectionSectionElementOverride.FullReferenceEquals(item.Reference, choice.Reference))).Count()
        Dim unknown = view.SectionElements.
            Where(Function(item) Not choices.Any(
                Function(choice) ProjectionSectionElementOverride.FullReferenceEquals(item.Reference, choice.Reference))).
            Count()
        sectionElementsHintValue.Text = "Без явной настройки (Да/Да/Да): " &
            implicitlyIncluded.ToString(Globalization.CultureInfo.CurrentCulture) &
            ". Сохранено неизвестных элементов: " &
            unknown.ToString(Globalization.CultureInfo.CurrentCulture) & "."
    End Sub

    ''' <summary>
    ''' Drop-down-only combos accept no free text, so SelectedItem is always one of the added items.
    ''' </summary>
    Private Shared Sub ConfigureCombo(control As ComboBox, controlName As String)
        control.Name = controlName
        control.DropDownStyle = ComboBoxStyle.DropDownList
        control.Dock = DockStyle.Fill
    End Sub

    Private Shared Sub ConfigureNumber(
        control As NumericUpDown,
        controlName As String,
        minimum As Decimal,
        maximum As Decimal,
        decimalPlaces As Integer,
        increment As Decimal)

        control.Name = controlName
        control.Minimum = minimum
        control.Maximum = maximum
        control.DecimalPlaces = decimalPlaces
        control.Increment = increment
        control.ThousandsSeparator = True
        control.TextAlign = HorizontalAlignment.Right
        control.Dock = DockStyle.Fill
    End Sub

    Private Shared Sub AddRow(table As TableLayoutPanel, caption As String, control As Control)
        Dim label = New Label() With {
            .Text = caption,
            .AutoSize = True,
            .ForeColor = BridgeModernDialogStyle.MutedTextColor,
            .Padding = New Padding(0, 6, 0, 0)
        }
        AddRow(table, label, control)
    End Sub

    ''' <summary>
    ''' Appends a fixed 36-pixel row with the caption in column 0 and the filled control in column
    ''' 1. RowCount is raised by hand because controls are placed at explicit cells.
    ''' </summary>
    Private Shared Sub AddRow(table As TableLayoutPanel, captionLabel As Label, control As Control)
        Dim rowIndex = table.RowCount
        table.RowCount += 1
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 36.0F))
        table.Controls.Add(captionLabel, 0, rowIndex)
        control.Dock = DockStyle.Fill
        table.Controls.Add(control, 1, rowIndex)
    End Sub

    ''' <summary>
    ''' Appends a row spanning both columns, 34 pixels high unless automatic height is requested.
    ''' </summary>
    Private Shared Sub AddSpanningRow(
        table As TableLayoutPanel,
        control As Control,
        Optional automaticHeight As Boolean = False)

        Dim rowIndex = table.RowCount
        table.RowCount += 1
        If automaticHeight Then
            table.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Else
            table.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        End If
        control.Dock = DockStyle.Fill
        table.Controls.Add(control, 0, rowIndex)
        table.SetColumnSpan(control, 2)
    End Sub

    ''' <summary>
    ''' Selects the item whose ValueItem value equals the given one under the default comparer.
    ''' Throws when no item matches, for example a beam-row mode while that item is not listed.
    ''' </summary>
    Private Shared Sub SelectComboValue(Of T)(control As ComboBox, value As T)
        For index = 0 To control.Items.Count - 1
            Dim item = TryCast(control.Items(index), ValueItem(Of T))
            If item IsNot Nothing AndAlso EqualityComparer(Of T).Default.Equals(item.Value, value) Then
                control.SelectedIndex = index
                Return
            End If
        Next

        Throw New InvalidOperationException("Редактор не поддерживает выбранное значение.")
    End Sub

    ''' <summary>
    ''' NumericUpDown holds Decimal, so any Double that is NaN, infinite or beyond Decimal.MaxValue
    ''' in magnitude is refused with a message naming the field.
    ''' </summary>
    Private Shared Sub ValidateDisplayNumber(value As Double, caption As String)
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) OrElse
           value < -CDbl(Decimal.MaxValue) OrElse value > CDbl(Decimal.MaxValue) Then
            Throw New InvalidOperationException(
                "Значение «" & caption & "» не помещается в диапазон редактора.")
        End If
    End Sub

    ''' <summary>
    ''' Widens the control's range when needed, so stored values outside the default limits are
    ''' shown as they are instead of rejected. Example: an offset of 2,000,000 raises the offset
    ''' control's maximum from 1,000,000 to 2,000,000.
    ''' </summary>
    Private Shared Sub SetNumber(control As NumericUpDown, value As Double, caption As String)
        ValidateDisplayNumber(value, caption)
        Dim decimalValue = CDec(value)
        If decimalValue < control.Minimum Then
            control.Minimum = decimalValue
        End If
        If decimalValue > control.Maximum Then
            control.Maximum = decimalValue
        End If
        control.Value = decimalValue
    End Sub

    ''' <summary>
    ''' Disposes the style object this control owns along with its children.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            modernStyle.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Combo item pairing a display caption with a typed value; ToString supplies the text the
    ''' ComboBox shows.
    ''' </summary>
    Private NotInheritable Class ValueItem(Of T)
        Friend Sub New(captionValue As String, itemValue As T)
            Caption = captionValue
            Value = itemValue
        End Sub

        Friend ReadOnly Property Caption As String
        Friend ReadOnly Property Value As T

        Public Overrides Function ToString() As String
            Return Caption
        End Function
    End Class

    ''' <summary>
    ''' Selector item carrying the view id, its projection kind and the caption shown for it.
    ''' </summary>
    Private NotInheritable Class ViewChoice
        Friend Sub New(viewIdValue As String,
                       viewValue As ProjectionKind,
                       captionValue As String)
            ViewId = viewIdValue
            Value = viewValue
            Caption = captionValue
        End Sub

        Friend ReadOnly Property ViewId As String
        Friend ReadOnly Property Value As ProjectionKind
        Friend ReadOnly Property Caption As String

        Public Overrides Function ToString() As String
            Return Caption
        End Function
    End Class
End Class
