' Edits one standard bridge cone in the dialog, moving values between the form controls, a
' per-cone text editor state and the cone parameters in working. LoadStandardCone fills the
' controls from a cone and its editor state, SaveCurrentStandardRawState copies the text back
' unparsed, and ApplyCurrentStandardControls writes the typed control values into a cone. Rounding
' and transition previews work on a clone of working, so the live parameters stay untouched until
' CommitStandardControls runs. The loadingControls flag is raised while controls are set from code
' so change handlers ignore those changes. Side-slope extension and road transition exclude each
' other, and the toggle handlers and Update methods enforce this.
Imports System.Globalization
Imports System.ComponentModel
Imports Topomatic.Cad.Foundation
Imports Topomatic.ComponentModel.Matrix
Imports Topomatic.Core.Geometry
Imports Topomatic.Dtm.FuncSurfaces
Imports Topomatic.FoundationClasses.Traces

Partial Public NotInheritable Class BridgeConeDesignDialog
    Inherits Form

    ''' <summary>
    ''' Loads cone number index into every control, then refreshes the preview once. An index
    ''' outside working.Cones returns before any control or currentConeIndex changes.
    ''' </summary>
    Private Sub LoadStandardCone(index As Integer)
        If index < 0 OrElse index >= working.Cones.Count Then
            Return
        End If

        ' Raised so that change handlers fired by the assignments below skip their work; the
        ' Finally block clears it even if a load step throws.
        loadingControls = True
        Try
            Dim cone = working.Cones(index)
            Dim editorState = EnsureStandardConeState(cone)
            enabledCheck.Checked = cone.Enabled
            standardUpperTierHeight.Text = editorState.UpperTierHeight
            standardMinimumEmbankmentWidth.Text = editorState.MinimumEmbankmentWidth
            standardAbutmentWidth.Text = editorState.AbutmentWidth
            standardSideSlope.Text = editorState.SideSlope
            standardUpperFrontSlope.Text = editorState.UpperFrontSlope
            standardMinimumProjection.Text = editorState.MinimumProjection
            standardApproachLength.Text = editorState.ApproachLength
            standardSideExtensionLeftExtent.Text = editorState.LeftExtent
            standardSideExtensionRightExtent.Text = editorState.RightExtent
            standardSideExtensionLeftReserveLength.Text = editorState.LeftReserveLength
            standardSideExtensionRightReserveLength.Text = editorState.RightReserveLength
            standardAxisX.Text = editorState.AxisX
            standardCenterY.Text = editorState.CenterY
            standardUpperEarthCrestElevation.Text = editorState.UpperEarthCrestElevation
            standardGroundElevation.Text = editorState.GroundElevation
            Dim nasadka = cone.NasadkaConnection
            nasadkaConnectionEnabled.Checked = nasadka IsNot Nothing AndAlso nasadka.Enabled
            ' When the cone has no NasadkaConnection yet, the controls get default values instead:
            ' drop 0.2, shelf width equal to the abutment berm width, crossfall 0 and tapers
            ' capped at 2.
            SetValue(nasadkaFinishedDrop, If(nasadka Is Nothing, 0.2, nasadka.FinishedDrop))
            SetValue(nasadkaShelfWidth, If(nasadka Is Nothing, cone.AbutmentBermWidth, nasadka.ShelfWidth))
            SetValue(nasadkaShelfCrossfall, If(nasadka Is Nothing, 0.0, nasadka.ShelfCrossfallPermille))
            ' The default taper is the approach length capped at 2: for example ApproachLength 1.5
            ' gives 1.5 and ApproachLength 5 gives 2.
            SetValue(nasadkaLeftTaperLength, If(nasadka Is Nothing, Math.Min(2.0, cone.ApproachLength), nasadka.LeftTaperLength))
            SetValue(nasadkaRightTaperLength, If(nasadka Is Nothing, Math.Min(2.0, cone.ApproachLength), nasadka.RightTaperLength))
            ' The grid is bound to a new BindingList built through Clone rather than to
            ' editorState.LowerTiers, so grid edits reach the state only when
            ' SaveCurrentStandardRawState rebuilds it. AllowNew is False, so the user cannot add
            ' rows through the grid.
            standardTierRows = New BindingList(Of BridgeConeStandardTierEditorRow)(editorState.LowerTiers.Select(Function(item) BridgeConeStandardTierEditorRow.Clone(item)).ToList())
            tiersGrid.DataSource = New BindingSource With {
                .DataSource = standardTierRows,
                .AllowNew = False
            }
            ' GroundMode values start at 1 and list indices at 0, so value 1 maps to index 0.
            ' ApplyCurrentStandardControls adds the 1 back.
            groundMode.SelectedIndex = CInt(cone.GroundMode) - 1
            allowTerrainFallbackCheck.Checked = cone.AllowTerrainFallback
            ' In standalone mode the road model is selected only when the combo already holds a
            ' road model choice.
            If Not context.IsStandalone OrElse TypeOf roadReference.SelectedItem Is BridgeConeRoadModelChoice Then
                BridgeConeRoadElevationSource.SelectChoice(roadReference, cone.RoadElevationModelReference)
            End If
            UpdateStandardSideExtensionControls(cone, editorState)
            UpdateStandardRoadTransitionControls(cone)
            If Not context.IsStandalone Then
                FuncSurface.SelectSurfaceChoice(surfaceReference, working.TerrainSurfaceReference)
            End If
            SetValue(boundaryStep, working.BoundaryStep)
            SetValue(radialSegments, working.RadialSegmentCount)
            SetValue(maxRayLength, working.MaxRayLength)
            ' ToeMode and ToeTerrainConformanceMode map to list indices directly, with no offset,
            ' unlike GroundMode and ToeBottomAlignment.
            toeMode.SelectedIndex = CInt(cone.ToeMode)
            toeTerrainConformance.SelectedIndex = CInt(cone.ToeTerrainConformanceMode)
            ' Standalone mode always shows NoSubtraction, whatever the cone stores.
            supportSubtraction.SelectedIndex = If(context.IsStandalone, CInt(BridgeConeSupportSubtractionMode.NoSubtraction), CInt(cone.SupportSubtractionMode))
            SetValue(toeWidth, cone.ToeWidth)
            toeBottomWidthCheck.Checked = cone.ToeBottomWidth.HasValue
            ' With no separate bottom width stored, the spinner shows ToeWidth, so turning the
            ' check on starts from the top width.
            SetValue(toeBottomWidth, If(cone.ToeBottomWidth.HasValue, cone.ToeBottomWidth.Value, cone.ToeWidth))
            toeBottomAlignment.SelectedIndex = CInt(cone.ToeBottomAlignment) - 1
            SetValue(toeDepth, cone.ToeDepth)
            SetValue(riprapWidth, cone.RiprapWidth)
            SetValue(riprapThickness, cone.RiprapThickness)
            SetValue(protectionLongitudinalJointSpacing, cone.ProtectionLongitudinalJointSpacing)
            SetValue(protectionTransverseJointSpacing, cone.ProtectionTransverseJointSpacing)
            toeBySideCheck.Checked = cone.ToeSideTreatments.Count > 0
            LoadToeSideGrid(cone)
            layersGrid.DataSource = New BindingSource With {
                .DataSource = cone.ProtectionLayers,
                .AllowNew = False
            }
            ' Assigned only after all controls are filled, but before the Update calls that
            ' follow.
            currentConeIndex = index
            UpdateStandardGroundControls()
            UpdateToeControls()
            UpdateNasadkaControls()
        Finally
            loadingControls = False
        End Try

        RefreshPreview()
    End Sub

    ''' <summary>
    ''' Stores the current control texts verbatim, without parsing, in the cone's editor state.
    ''' Invalid text is kept and only fails later, when it is parsed during rounding or
    ''' materialization. Nothing is stored without an editor state or with no valid current cone.
    ''' </summary>
    Private Sub SaveCurrentStandardRawState()
        If standardEditorState Is Nothing OrElse currentConeIndex < 0 OrElse currentConeIndex >= working.Cones.Count Then
            Return
        End If

        Dim cone = working.Cones(currentConeIndex)
        Dim editorState = EnsureStandardConeState(cone)
        editorState.UpperTierHeight = standardUpperTierHeight.Text
        editorState.MinimumEmbankmentWidth = standardMinimumEmbankmentWidth.Text
        editorState.AbutmentWidth = standardAbutmentWidth.Text
        editorState.SideSlope = standardSideSlope.Text
        editorState.UpperFrontSlope = standardUpperFrontSlope.Text
        editorState.MinimumProjection = standardMinimumProjection.Text
        editorState.ApproachLength = standardApproachLength.Text
        editorState.LeftExtent = standardSideExtensionLeftExtent.Text
        editorState.RightExtent = standardSideExtensionRightExtent.Text
        editorState.LeftReserveLength = standardSideExtensionLeftReserveLength.Text
        editorState.RightReserveLength = standardSideExtensionRightReserveLength.Text
        editorState.AxisX = standardAxisX.Text
        editorState.CenterY = standardCenterY.Text
        editorState.UpperEarthCrestElevation = standardUpperEarthCrestElevation.Text
        editorState.GroundElevation = standardGroundElevation.Text
        ' Commits a cell still being edited so its value is read below.
        tiersGrid.EndEdit()
        editorState.LowerTiers.Clear()
        ' With no grid rows, the tiers are rebuilt from the bound standardTierRows list instead,
        ' and the method returns early.
        If tiersGrid.Rows.Count = 0 AndAlso standardTierRows IsNot Nothing Then
            editorState.LowerTiers.AddRange(standardTierRows.Select(Function(row) BridgeConeStandardTierEditorRow.Clone(row)))
            Return
        End If
        For Each row As DataGridViewRow In tiersGrid.Rows
            ' Cells 0 and 1 are read as height and front slope. An empty cell becomes an empty
            ' string, because Convert.ToString returns String.Empty for Nothing.
            editorState.LowerTiers.Add(New BridgeConeStandardTierEditorRow With {
                .StandardTierHeight = Convert.ToString(row.Cells(0).Value, CultureInfo.InvariantCulture),
                .StandardTierFrontSlope = Convert.ToString(row.Cells(1).Value, CultureInfo.InvariantCulture)
            })
        Next
    End Sub

    ''' <summary>
    ''' Rounds every numeric text of the current standard cone to digits decimals (1 to 4), checks
    ''' the result by building and validating a one-cone candidate, and only then writes the rounded
    ''' texts to the controls and the stored state.
    ''' </summary>
    Friend Sub RoundCurrentStandardParameters(digits As Integer)
        If digits < 1 OrElse digits > 4 Then Throw New ArgumentOutOfRangeException(NameOf(digits), "Число знаков после запятой должно быть от 1 до 4.")
        If Not context.IsStandardWorkflow Then Throw New InvalidOperationException("Округление доступно только для типового конуса.")
        If currentConeIndex < 0 OrElse currentConeIndex >= working.Cones.Count Then Throw New InvalidOperationException("Не выбран типовой конус для округления.")
        ' Saves first, so rounding starts from what is on screen and not from an older stored
        ' state.
        SaveCurrentStandardRawState()
        Dim cone = working.Cones(currentConeIndex)
        Dim source = EnsureStandardConeState(cone)
        Dim rounded = CloneStandardConeState(source)
        rounded.UpperTierHeight = RoundStandardNumber(source.UpperTierHeight, "Высота верхнего яруса h'", digits)
        rounded.MinimumEmbankmentWidth = RoundStandardNumber(source.MinimumEmbankmentWidth, "Минимальная ширина насыпи Pmin", digits)
        rounded.AbutmentWidth = RoundStandardNumber(source.AbutmentWidth, "Ширина устоя T", digits)
        rounded.SideSlope = RoundStandardNumber(source.SideSlope, "Боковой откос m", digits)
        rounded.UpperFrontSlope = RoundStandardNumber(source.UpperFrontSlope, "Торцевой откос n", digits)
        rounded.MinimumProjection = RoundStandardNumber(source.MinimumProjection, "Минимальная проекция gmin", digits)
        ' Only the fields the user can edit are rounded. With side extension on, the four
        ' extension fields are rounded; otherwise the approach length is. The other group keeps
        ' its text unchanged.
        If source.SideExtensionEnabled Then
            rounded.LeftExtent = RoundStandardNumber(source.LeftExtent, "Активное продление слева", digits)
            rounded.RightExtent = RoundStandardNumber(source.RightExtent, "Активное продление справа", digits)
            rounded.LeftReserveLength = RoundStandardNumber(source.LeftReserveLength, "Доступная длина направляющей слева", digits)
            rounded.RightReserveLength = RoundStandardNumber(source.RightReserveLength, "Доступная длина направляющей справа", digits)
        Else
            rounded.ApproachLength = RoundStandardNumber(source.ApproachLength, "Длина ядра к подходу", digits)
        End If
        rounded.AxisX = RoundStandardNumber(source.AxisX, "Ось X", digits)
        rounded.CenterY = RoundStandardNumber(source.CenterY, "Центр Y", digits)
        rounded.UpperEarthCrestElevation = RoundStandardNumber(source.UpperEarthCrestElevation, "Отметка верхней земляной бровки", digits)
        ' The constant ground elevation is rounded only when the ground mode list is at index 0
        ' (enum value 1) or terrain fallback is allowed. Otherwise its text is left as is.
        If groundMode.SelectedIndex + 1 = 1 OrElse allowTerrainFallbackCheck.Checked Then
            rounded.GroundElevation = RoundStandardNumber(source.GroundElevation, "Постоянная отметка земли", digits)
        End If
        ' rounded was cloned from source, so both tier lists have the same count and the same
        ' indices.
        For index = 0 To rounded.LowerTiers.Count - 1
            Dim sourceTier = source.LowerTiers(index)
            Dim roundedTier = rounded.LowerTiers(index)
            ' A tier row with both texts blank is left unchanged rather than parsed.
            If Not String.IsNullOrWhiteSpace(sourceTier.StandardTierHeight) OrElse Not String.IsNullOrWhiteSpace(sourceTier.StandardTierFrontSlope) Then
                roundedTier.StandardTierHeight = RoundStandardNumber(sourceTier.StandardTierHeight, "Высота нижнего яруса " & (index + 1).ToString(CultureInfo.InvariantCulture), digits)
                roundedTier.StandardTierFrontSlope = RoundStandardNumber(sourceTier.StandardTierFrontSlope, "Торцевой откос нижнего яруса " & (index + 1).ToString(CultureInfo.InvariantCulture), digits)
            End If
        Next

        ' The candidate is a clone reduced to just the target cone, so validation checks only this
        ' cone, and working is not changed by ApplyCurrentStandardControls or
        ' MaterializeStandardCone.
        Dim candidate = BridgeConeDesignParameters.Clone(working)
        Dim targetCone = candidate.Cones(currentConeIndex)
        candidate.Cones = New List(Of BridgeConeEndDesignParameters) From {targetCone}
        ApplyCurrentStandardControls(candidate, targetCone)
        MaterializeStandardCone(targetCone, rounded)
        ' If parsing, materialization or validation throws, the method exits before the block
        ' below, so the controls and the stored state keep their unrounded values.
        BridgeConeDesignGeometry.ValidateParameters(candidate)

        loadingControls = True
        Try
            standardUpperTierHeight.Text = rounded.UpperTierHeight
            standardMinimumEmbankmentWidth.Text = rounded.MinimumEmbankmentWidth
            standardAbutmentWidth.Text = rounded.AbutmentWidth
            standardSideSlope.Text = rounded.SideSlope
            standardUpperFrontSlope.Text = rounded.UpperFrontSlope
            standardMinimumProjection.Text = rounded.MinimumProjection
            standardApproachLength.Text = rounded.ApproachLength
            standardSideExtensionLeftExtent.Text = rounded.LeftExtent
            standardSideExtensionRightExtent.Text = rounded.RightExtent
            standardSideExtensionLeftReserveLength.Text = rounded.LeftReserveLength
            standardSideExtensionRightReserveLength.Text = rounded.RightReserveLength
            standardAxisX.Text = rounded.AxisX
            standardCenterY.Text = rounded.CenterY
            standardUpperEarthCrestElevation.Text = rounded.UpperEarthCrestElevation
            standardGroundElevation.Text = rounded.GroundElevation
            standardTierRows = New BindingList(Of BridgeConeStandardTierEditorRow)(rounded.LowerTiers.Select(Function(item) BridgeConeStandardTierEditorRow.Clone(item)).ToList())
            tiersGrid.DataSource = New BindingSource With {.DataSource = standardTierRows, .AllowNew = False}
            ' Replaces the stored editor state for this cone's Id (an empty key when Id is
            ' Nothing) with a fresh clone of rounded.
            standardEditorState.Cones(If(cone.Id, String.Empty)) = CloneStandardConeState(rounded)
        Finally
            loadingControls = False
        End Try

        ' Schedules a preview here, whereas LoadStandardCone refreshes it directly.
        SchedulePreview()
    End Sub

    ''' <summary>
    ''' Reads the digit count from the rounding combo as an invariant integer. Any failure here or
    ''' in the rounding, including validation errors, is shown through ReportInputError and not
    ''' thrown.
    ''' </summary>
    Private Sub RoundStandardButtonClick(sender As Object, e As EventArgs)
        Try
            Dim digits As Integer
            If standardRoundingDigits.SelectedItem Is Nothing OrElse Not Integer.TryParse(Convert.ToString(standardRoundingDigits.SelectedItem, CultureInfo.InvariantCulture), NumberStyles.Integer, CultureInfo.InvariantCulture, digits) Then
                Throw New InvalidOperationException("Выберите число знаков после запятой.")
            End If
            RoundCurrentStandardParameters(digits)
        Catch ex As Exception
            ReportInputError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies each editor-state field one by one, with the tiers copied through Clone. A field
    ''' added to the state type must also be added here, or rounding and saving will drop it.
    ''' </summary>
    Private Shared Function CloneStandardConeState(source As BridgeConeStandardConeEditorState) As BridgeConeStandardConeEditorState
        Return New BridgeConeStandardConeEditorState With {
            .UpperTierHeight = source.UpperTierHeight,
            .MinimumEmbankmentWidth = source.MinimumEmbankmentWidth,
            .AbutmentWidth = source.AbutmentWidth,
            .SideSlope = source.SideSlope,
            .UpperFrontSlope = source.UpperFrontSlope,
            .MinimumProjection = source.MinimumProjection,
            .ApproachLength = source.ApproachLength,
            .SideExtensionEnabled = source.SideExtensionEnabled,
            .LeftExtent = source.LeftExtent,
            .RightExtent = source.RightExtent,
            .LeftReserveLength = source.LeftReserveLength,
            .RightReserveLength = source.RightReserveLength,
            .AxisX = source.AxisX,
            .CenterY = source.CenterY,
            .UpperEarthCrestElevation = source.UpperEarthCrestElevation,
            .GroundElevation = source.GroundElevation,
            .LowerTiers = source.LowerTiers.Select(Function(item) BridgeConeStandardTierEditorRow.Clone(item)).ToList()
        }
    End Function

    ''' <summary>
    ''' Parses the text, rounds halves away from zero and formats with exactly digits decimals. For
    ''' example "1.25" with 1 digit gives "1.3", "-1.25" gives "-1.3", and "7" with 2 digits gives
    ''' "7.00".
    ''' </summary>
    Private Shared Function RoundStandardNumber(textValue As String, caption As String, digits As Integer) As String
        Return Math.Round(ParseStandardNumber(textValue, caption), digits, MidpointRounding.AwayFromZero).ToString("F" & digits.ToString(CultureInfo.InvariantCulture), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Saves the raw texts and then applies the typed control values to the live working
    ''' parameters. It throws when the protection layer grid holds an invalid edit.
    ''' </summary>
    Private Sub CommitStandardControls()
        SaveCurrentStandardRawState()
        If currentConeIndex < 0 OrElse currentConeIndex >= working.Cones.Count Then
            Return
        End If

        ' EndEdit returns False when the pending layer cell value is rejected. Throwing here stops
        ' the apply, so no typed value is written to the cone.
        If Not layersGrid.EndEdit() Then
            Throw New InvalidOperationException("Исправьте значение в таблице укрепления.")
        End If
        Dim cone = working.Cones(currentConeIndex)
        ApplyCurrentStandardControls(working, cone)
    End Sub

    ''' <summary>
    ''' Writes the control values into cone and the shared settings into target. Target may be
    ''' working or a clone, as in rounding.
    ''' </summary>
    Private Sub ApplyCurrentStandardControls(target As BridgeConeDesignParameters, cone As BridgeConeEndDesignParameters)
        ' The connection fields are read only outside standalone mode, and only when the cone
        ' already has a connection or the user enabled one.
        Dim hasSurveyNasadka = Not context.IsStandalone AndAlso
            (cone.NasadkaConnection IsNot Nothing OrElse nasadkaConnectionEnabled.Checked)
        Dim finishedDrop As Double
        Dim shelfWidth As Double
        Dim shelfCrossfall As Double
        Dim leftTaperLength As Double
        Dim rightTaperLength As Double
        ' All connection numbers are parsed before any cone field is assigned, so a parse error
        ' throws while the cone is still unchanged.
        If hasSurveyNasadka Then
            finishedDrop = ParseNasadkaNumber(nasadkaFinishedDrop, "Понижение готовой полки")
            shelfWidth = ParseNasadkaNumber(nasadkaShelfWidth, "Ширина готовой полки")
            shelfCrossfall = ParseNasadkaNumber(nasadkaShelfCrossfall, "Поперечный уклон готовой полки")
            leftTaperLength = ParseNasadkaNumber(nasadkaLeftTaperLength, "Длина схода полки слева")
            rightTaperLength = ParseNasadkaNumber(nasadkaRightTaperLength, "Длина схода полки справа")
        End If
        cone.Enabled = enabledCheck.Checked
        cone.GroundMode = CType(groundMode.SelectedIndex + 1, BridgeConeDesignGroundMode)
        cone.AllowTerrainFallback = allowTerrainFallbackCheck.Checked
        If TypeOf roadReference.SelectedItem Is BridgeConeRoadModelChoice Then
            cone.RoadElevationModelReference = BridgeConeRoadElevationSource.GetSelectedReference(roadReference).Trim()
        End If
        ' Standalone mode always stores an empty terrain surface reference.
        target.TerrainSurfaceReference = If(context.IsStandalone, String.Empty, FuncSurface.getSelectedSurfaceReference(surfaceReference).Trim())
        target.BoundaryStep = Convert.ToDouble(boundaryStep.Value)
        target.RadialSegmentCount = Convert.ToInt32(radialSegments.Value)
        target.MaxRayLength = Convert.ToDouble(maxRayLength.Value)
        cone.ToeMode = CType(toeMode.SelectedIndex, BridgeConeDesignToeMode)
        cone.ToeTerrainConformanceMode = CType(toeTerrainConformance.SelectedIndex, BridgeConeToeTerrainConformanceMode)
        ' Standalone mode writes enum value 0, matching the NoSubtraction shown by
        ' LoadStandardCone.
        cone.SupportSubtractionMode = CType(If(context.IsStandalone, 0, supportSubtraction.SelectedIndex), BridgeConeSupportSubtractionMode)
        cone.ToeWidth = Convert.ToDouble(toeWidth.Value)
        ' An unchecked bottom width stores Nothing, not the spinner value.
        cone.ToeBottomWidth = If(toeBottomWidthCheck.Checked, New Double?(Convert.ToDouble(toeBottomWidth.Value)), CType(Nothing, Double?))
        cone.ToeBottomAlignment = CType(toeBottomAlignment.SelectedIndex + 1, BridgeConeDesignToeBottomAlignment)
        cone.ToeDepth = Convert.ToDouble(toeDepth.Value)
        cone.RiprapWidth = Convert.ToDouble(riprapWidth.Value)
        cone.RiprapThickness = Convert.ToDouble(riprapThickness.Value)
        cone.ProtectionLongitudinalJointSpacing = Convert.ToDouble(protectionLongitudinalJointSpacing.Value)
        cone.ProtectionTransverseJointSpacing = Convert.ToDouble(protectionTransverseJointSpacing.Value)
        cone.ToeSideTreatments = ReadToeSideTreatments()
        ' Tier overrides are cleared on every apply.
        cone.TierOverrides.Clear()
        ' An existing connection is replaced only when hasSurveyNasadka is true. In standalone
        ' mode it is left as it was.
        If hasSurveyNasadka Then
            cone.NasadkaConnection = New BridgeConeNasadkaConnectionParameters With {
                .Enabled = nasadkaConnectionEnabled.Checked,
                .FinishedDrop = finishedDrop,
                .ShelfWidth = shelfWidth,
                .ShelfCrossfallPermille = shelfCrossfall,
                .LeftTaperLength = leftTaperLength,
                .RightTaperLength = rightTaperLength
            }
        End If

        ' Only the Enabled flag of an existing transition is synced; the transition's geometry is
        ' set through SetCurrentStandardRoadTransition.
        If cone.StandardRoadTransition IsNot Nothing Then
            cone.StandardRoadTransition.Enabled = standardRoadTransitionEnabledCheck.Checked
        End If
    End Sub

    ''' <summary>
    ''' Keeps side extension and road transition exclusive. The approach length can be edited only
    ''' while extension is off, and the toggle button works when extension is on (to turn it off) or
    ''' when no enabled transition exists.
    ''' </summary>
    Private Sub UpdateStandardSideExtensionControls(cone As BridgeConeEndDesignParameters, state As BridgeConeStandardConeEditorState)
        Dim enabled = state IsNot Nothing AndAlso state.SideExtensionEnabled
        standardApproachLength.Enabled = Not enabled
        standardSideExtensionToggleButton.Text = If(enabled, "Отключить продление боковых откосов", "Включить продление боковых откосов")
        Dim standardTransition = If(cone Is Nothing, Nothing, cone.StandardRoadTransition)
        Dim transitionEnabled = standardTransition IsNot Nothing AndAlso standardTransition.Enabled
        standardSideExtensionToggleButton.Enabled = enabled OrElse Not transitionEnabled
    End Sub

    ''' <summary>
    ''' The enable checkbox works only when a transition exists and it is either already enabled (so
    ''' it can be turned off) or extension is off. The edit button is disabled for as long as
    ''' extension is on.
    ''' </summary>
    Private Sub UpdateStandardRoadTransitionControls(cone As BridgeConeEndDesignParameters)
        Dim transition = If(cone Is Nothing, Nothing, cone.StandardRoadTransition)
        Dim state = If(cone Is Nothing, Nothing, EnsureStandardConeState(cone))
        Dim sideExtensionEnabled = state IsNot Nothing AndAlso state.SideExtensionEnabled
        standardRoadTransitionEnabledCheck.Enabled = transition IsNot Nothing AndAlso (transition.Enabled OrElse Not sideExtensionEnabled)
        standardRoadTransitionEditButton.Enabled = Not sideExtensionEnabled
        standardRoadTransitionEnabledCheck.Checked = transition IsNot Nothing AndAlso transition.Enabled
        If transition Is Nothing Then
            standardRoadTransitionSummaryLabel.Text = "Сопряжение ещё не настроено. Откройте редактор для создания начального профиля."
        Else
            ' Missing node lists count as zero in the summary.
            Dim targetCount = If(transition.TargetSection, New List(Of BridgeConeRoadTransitionPoint)).Count
            Dim leftCount = If(transition.LeftGuideNodes, New List(Of BridgeConeCrestPathPoint)).Count
            Dim rightCount = If(transition.RightGuideNodes, New List(Of BridgeConeCrestPathPoint)).Count
            standardRoadTransitionSummaryLabel.Text = If(transition.Enabled, "Включено. ", "Настроено, но выключено. ") &
                "Точек сечения: " & targetCount.ToString(CultureInfo.InvariantCulture) &
                "; направляющих: " & leftCount.ToString(CultureInfo.InvariantCulture) & "/" & rightCount.ToString(CultureInfo.InvariantCulture) & "."
        End If
        ' The hint is added to whichever summary text was set above, including the
        ' not-yet-configured text.
        If sideExtensionEnabled Then
            standardRoadTransitionSummaryLabel.Text &= " Перед включением сопряжения отключите продление вдоль бровки."
        End If
    End Sub

    ''' <summary>
    ''' Applies the checkbox to the current cone's transition, refusing to enable it while side
    ''' extension is on. The loadingControls guard also keeps the resets made here from coming back
    ''' into this handler.
    ''' </summary>
    Private Sub StandardRoadTransitionEnabledChanged(sender As Object, e As EventArgs)
        If loadingControls OrElse currentConeIndex < 0 OrElse currentConeIndex >= working.Cones.Count Then
            Return
        End If

        Dim transition = working.Cones(currentConeIndex).StandardRoadTransition
        ' With no transition to toggle, the check is forced off.
        If transition Is Nothing Then
            loadingControls = True
            standardRoadTransitionEnabledCheck.Checked = False
            loadingControls = False
            Return
        End If

        Dim state = EnsureStandardConeState(working.Cones(currentConeIndex))
        ' Enabling is refused while extension is on: the check is reset, a red status message is
        ' shown, and the transition's Enabled flag stays as it was.
        If standardRoadTransitionEnabledCheck.Checked AndAlso state.SideExtensionEnabled Then
            loadingControls = True
            Try
                standardRoadTransitionEnabledCheck.Checked = False
            Finally
                loadingControls = False
            End Try
            statusLabel.ForeColor = Drawing.Color.FromArgb(185, 28, 28)
            statusLabel.Text = "Сначала отключите продление боковых откосов."
            UpdateStandardRoadTransitionControls(working.Cones(currentConeIndex))
            Return
        End If

        transition.Enabled = standardRoadTransitionEnabledCheck.Checked
        ' Both control groups are refreshed, because each one's enabled state depends on the other
        ' feature.
        UpdateStandardSideExtensionControls(working.Cones(currentConeIndex), state)
        UpdateStandardRoadTransitionControls(working.Cones(currentConeIndex))
        SchedulePreview()
    End Sub

    ''' <summary>
    ''' Turns side extension on or off for the current cone. Turning it on is refused while the road
    ''' transition is enabled. Errors, such as an approach length that cannot be parsed, are
    ''' reported and not thrown.
    ''' </summary>
    Private Sub ToggleStandardSideExtension(sender As Object, e As EventArgs)
        If loadingControls OrElse currentConeIndex < 0 OrElse currentConeIndex >= working.Cones.Count Then
            Return
        End If

        Try
            ' Saves first, so the approach length and extension texts read below are the ones on
            ' screen.
            SaveCurrentStandardRawState()
            Dim cone = working.Cones(currentConeIndex)
            Dim state = EnsureStandardConeState(cone)
            If state.SideExtensionEnabled Then
                state.SideExtensionEnabled = False
            Else
                If cone.StandardRoadTransition IsNot Nothing AndAlso cone.StandardRoadTransition.Enabled Then
                    statusLabel.ForeColor = Drawing.Color.FromArgb(185, 28, 28)
                    statusLabel.Text = "Сначала отключите дорожное сопряжение."
                    UpdateStandardSideExtensionControls(cone, state)
                    Return
                End If
                ' When all four extension fields are blank, they are seeded from the approach
                ' length L: each extent gets StandardFormat(L) and each reserve StandardFormat(2 *
                ' L). For example, L = 3.5 gives extents from 3.5 and reserves from 7.
                If IsStandardSideExtensionRawBlank(state) Then
                    Dim approachLength = ParseStandardNumber(state.ApproachLength, "Длина ядра к подходу")
                    Dim fullReserve = approachLength * 2.0R
                    ' NaN and infinite lengths are caught by the check on fullReserve, as are
                    ' values so large that doubling them overflows to infinity. Zero and negative
                    ' lengths are caught by the first test.
                    If approachLength <= 0 OrElse Double.IsNaN(fullReserve) OrElse Double.IsInfinity(fullReserve) Then Throw New InvalidOperationException("Длина ядра к подходу должна быть положительным конечным числом.")
                    Dim activeText = StandardFormat(approachLength)
                    Dim reserveText = StandardFormat(fullReserve)
                    state.LeftExtent = activeText
                    state.RightExtent = activeText
                    state.LeftReserveLength = reserveText
                    state.RightReserveLength = reserveText
                    standardSideExtensionLeftExtent.Text = state.LeftExtent
                    standardSideExtensionRightExtent.Text = state.RightExtent
                    standardSideExtensionLeftReserveLength.Text = state.LeftReserveLength
                    standardSideExtensionRightReserveLength.Text = state.RightReserveLength
                End If
                ' Fields that already hold text are kept as they are when extension is turned back
                ' on.
                state.SideExtensionEnabled = True
            End If
            UpdateStandardSideExtensionControls(cone, state)
            UpdateStandardRoadTransitionControls(cone)
            SchedulePreview()
        Catch ex As Exception
            ReportInputError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' True for a missing state, or when all four extension texts are empty or whitespace. A single
    ''' filled field is enough to prevent seeding.
    ''' </summary>
    Private Shared Function IsStandardSideExtensionRawBlank(state As BridgeConeStandardConeEditorState) As Boolean
        Return state Is Nothing OrElse (String.IsNullOrWhiteSpace(state.LeftExtent) AndAlso
            String.IsNullOrWhiteSpace(state.RightExtent) AndAlso
            String.IsNullOrWhiteSpace(state.LeftReserveLength) AndAlso
            String.IsNullOrWhiteSpace(state.RightReserveLength))
    End Function

    ''' <summary>
    ''' Stores the value, as returned by CloneStandardRoadTransition, on the current cone. It throws
    ''' when no cone is selected, or when an enabled value would coexist with side extension.
    ''' Nothing disables the transition.
    ''' </summary>
    Friend Sub SetCurrentStandardRoadTransition(value As BridgeConeStandardRoadTransitionParameters)
        If currentConeIndex < 0 OrElse currentConeIndex >= working.Cones.Count Then
            Throw New InvalidOperationException("Не выбран типовой конус.")
        End If
        Dim state = EnsureStandardConeState(working.Cones(currentConeIndex))
        If value IsNot Nothing AndAlso value.Enabled AndAlso state.SideExtensionEnabled Then
            Throw New InvalidOperationException("Перед включением дорожного сопряжения отключите продление вдоль бровки.")
        End If
        working.Cones(currentConeIndex).StandardRoadTransition = CloneStandardRoadTransition(value)
        ' The summary is refreshed under loadingControls, so setting the checkbox from code does
        ' not start the enable handler.
        loadingControls = True
        Try
            UpdateStandardRoadTransitionControls(working.Cones(currentConeIndex))
        Finally
            loadingControls = False
        End Try
    End Sub

    ''' <summary>
    ''' Builds a preview parameter set in which only cone coneIndex is enabled and every other
    ''' cone's transition is off. It commits the controls into working first, so this can throw on
    ''' invalid input.
    ''' </summary>
    Friend Function CreateStandardRoadTransitionPreviewCandidate(coneIndex As Integer, transition As BridgeConeStandardRoadTransitionParameters) As BridgeConeDesignParameters
        CommitStandardControls()
        If coneIndex < 0 OrElse coneIndex >= working.Cones.Count Then
            Throw New ArgumentOutOfRangeException(NameOf(coneIndex))
        End If

        Dim candidate = BridgeConeDesignParameters.Clone(working)
        For index = 0 To candidate.Cones.Count - 1
            candidate.Cones(index).Enabled = index = coneIndex
            If index <> coneIndex AndAlso candidate.Cones(index).StandardRoadTransition IsNot Nothing Then
                candidate.Cones(index).StandardRoadTransition.Enabled = False
            End If
        Next

        Dim cone = candidate.Cones(coneIndex)
        ' Without a transition argument, the cone's current transition is used with Enabled off,
        ' so the preview shows the cone without it.
        If transition Is Nothing Then
            cone.StandardRoadTransition = CloneStandardRoadTransition(working.Cones(coneIndex).StandardRoadTransition)
            If cone.StandardRoadTransition IsNot Nothing Then cone.StandardRoadTransition.Enabled = False
        Else
            cone.StandardRoadTransition = CloneStandardRoadTransition(transition)
        End If
        ' The standard geometry comes from the editor state of the live cone in working, which
        ' CommitStandardControls has just saved.
        Dim state = EnsureStandardConeState(working.Cones(coneIndex))
        MaterializeStandardCone(cone, state)
        Return candidate
    End Function
End Class
