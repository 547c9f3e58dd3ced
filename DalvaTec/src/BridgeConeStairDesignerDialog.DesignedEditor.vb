' Handles the designed-profile mode of the stair designer dialog. It swaps the legacy placement
' rows for the designed fields and shows or enables each field according to the selected combo
' indices. It writes the form back into a new designed profile, converts a stair between crest and
' free-point anchoring, and runs the preview's handle drags. A drag has a fixed sequence.
' BeginDesignedDrag snapshots the stair, geometry and status label, ApplyDesignedDrag recomputes
' from that snapshot on each move, and FinishDesignedDrag or CancelDesignedDrag commits or
' restores before ClearDesignedDragState resets the fields. The shared loading flag is raised
' whenever code sets a combo, so the change handlers here do not run again.
Imports System.Globalization
Imports System.IO

Partial Public NotInheritable Class BridgeConeStairDesignerDialog
    Inherits Form

    ''' <summary>
    ''' Designed mode is on only when the stair and its DesignedProfile both exist. The method sets
    ''' the preview flags, moves the pick buttons and hides the legacy rows. It then fills the
    ''' designed fields and loads the tab, construction, profile and support editors. With Nothing
    ''' it configures and clears them for legacy mode instead. UpdateDesignedControlState runs last,
    ''' so visibility follows the combo indices just set.
    ''' </summary>
    Private Sub LoadDesignedEditor(stair As BridgeConeStairDesignParameters)
        ' Captured before designedModeActive is overwritten, so ConfigureDesignedEditorTabs
        ' receives both the old and the new mode.
        Dim previousDesignedModeActive = designedModeActive
        designedModeActive = stair IsNot Nothing AndAlso stair.DesignedProfile IsNot Nothing
        preview.StairProfileEditingEnabled = designedModeActive AndAlso Not planPlacementActive
        ' AndAlso short-circuits, so Layout is read only after designedModeActive has proved
        ' DesignedProfile is not Nothing. Internal handles and endpoint drag need a stored layout.
        preview.StairProfileInternalHandlesEnabled = designedModeActive AndAlso stair.DesignedProfile.Layout IsNot Nothing
        preview.StairProfileEndpointDragEnabled = designedModeActive AndAlso stair.DesignedProfile.Layout IsNot Nothing
        MovePlacementButtons(designedModeActive)

        ' Each legacy field is hidden together with its whole table row, labels included.
        Dim legacyControls() As Control = {
            placementModeCombo, sideCombo, offsetText, directionCombo, azimuthText,
            localAnchorXText, localAnchorYText, planRunLengthText, verticalModeCombo,
            profileUpperElevationText, profileLowerElevationText, legacyTerrainHelp,
            shiftToCrestButton
        }
        For Each control In legacyControls
            SetFormFieldVisible(control, Not designedModeActive)
        Next

        If designedModeActive Then
            Dim profile = stair.DesignedProfile
            ' Anchor, end and end-elevation modes map straight to combo indices. DirectionMode is
            ' one higher than its index, and ReadDesignedControls adds the 1 back. For example,
            ' enum value 2 loads as index 1, which is the index that shows the azimuth row.
            designedAnchorModeCombo.SelectedIndex = profile.AnchorMode
            designedCrestStationText.Text = FormatNumber(profile.CrestStation)
            designedAnchorXText.Text = FormatNumber(profile.AnchorX)
            designedAnchorYText.Text = FormatNumber(profile.AnchorY)
            designedUpperWalkingElevationText.Text = FormatNumber(profile.UpperWalkingElevation)
            designedDirectionModeCombo.SelectedIndex = CInt(profile.DirectionMode) - 1
            designedAzimuthText.Text = FormatNumber(profile.PlanAzimuthDegrees)
            designedEndModeCombo.SelectedIndex = profile.EndMode
            designedRiseAboveFootText.Text = FormatNumber(profile.RiseAboveFoot)
            designedRunLengthText.Text = FormatNumber(profile.RunLength)
            designedEndElevationModeCombo.SelectedIndex = profile.EndElevationMode
            designedEndClearanceText.Text = FormatNumber(profile.EndClearance)
            designedEndWalkingElevationText.Text = FormatNumber(profile.EndWalkingElevation)
            ConfigureDesignedEditorTabs(True, previousDesignedModeActive, stair.ConstructionType)
            ' No construction editor is loaded for LegacyMonolithic. ReadDesignedControls likewise
            ' skips construction configurations and supports for that type.
            If stair.ConstructionType <> BridgeConeStairConstructionType.LegacyMonolithic Then
                LoadDesignedConstructionEditor(stair)
            End If
            LoadDesignedProfileEditor(stair, Nothing, Nothing, Nothing)
            LoadDesignedSupportEditor(stair, Nothing)
        Else
            ConfigureDesignedEditorTabs(False, previousDesignedModeActive, BridgeConeStairConstructionType.LegacyMonolithic)
            LoadDesignedProfileEditor(Nothing, Nothing, Nothing, Nothing)
            LoadDesignedSupportEditor(Nothing, Nothing)
        End If
        UpdateDesignedControlState()
    End Sub

    ''' <summary>
    ''' Reparents the same button instances. In designed mode they go undocked into
    ''' designedActionPanel. Otherwise they go back into their legacy table rows, filled and
    ''' spanning two columns. cadPickButton moves only when allowCadPick is set, and in legacy mode
    ''' only when legacyCadPickRow is not negative. With no placementLayout in legacy mode the
    ''' buttons are left where they are.
    ''' </summary>
    Private Sub MovePlacementButtons(toDesignedPage As Boolean)
        If toDesignedPage Then
            planPickButton.Dock = DockStyle.None
            designedActionPanel.Controls.Add(planPickButton)
            If allowCadPick Then
                cadPickButton.Dock = DockStyle.None
                designedActionPanel.Controls.Add(cadPickButton)
            End If
        ElseIf placementLayout IsNot Nothing Then
            planPickButton.Dock = DockStyle.Fill
            placementLayout.Controls.Add(planPickButton, 0, legacyPlanPickRow)
            placementLayout.SetColumnSpan(planPickButton, 2)
            If allowCadPick AndAlso legacyCadPickRow >= 0 Then
                cadPickButton.Dock = DockStyle.Fill
                placementLayout.Controls.Add(cadPickButton, 0, legacyCadPickRow)
                placementLayout.SetColumnSpan(cadPickButton, 2)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Besides the control itself, every control in the same TableLayoutPanel row takes the same
    ''' visibility, so a field's label appears and disappears with it. Two fields sharing one row
    ''' are therefore always toggled together. A control outside a table only toggles itself.
    ''' </summary>
    Private Shared Sub SetFormFieldVisible(control As Control, visible As Boolean)
        control.Visible = visible
        Dim layout = TryCast(control.Parent, TableLayoutPanel)
        If layout Is Nothing Then
            Return
        End If
        Dim row = layout.GetRow(control)
        For Each sibling As Control In layout.Controls
            If layout.GetRow(sibling) = row Then
                sibling.Visible = visible
            End If
        Next
    End Sub

    ''' <summary>
    ''' Turns combo indices into field visibility and enabled state. Anchor index 0 means crest
    ''' station, and any other index shows X, Y and upper elevation. End mode 1 shows run length and
    ''' end mode 2 shows rise above foot. End-elevation index 1 shows end walking elevation instead
    ''' of clearance. For example, anchor 1 with end mode 2 shows X, Y, upper elevation and rise
    ''' above foot. It also disables the end-elevation combo and the direction and end-mode combos.
    ''' </summary>
    Private Sub UpdateDesignedControlState()
        Dim designed = designedModeActive
        Dim crestAnchor = designedAnchorModeCombo.SelectedIndex = 0
        Dim automaticDirection = designedEndModeCombo.SelectedIndex = 1
        Dim fixedClearance = designedEndModeCombo.SelectedIndex = 2
        Dim automaticBaseElevation = designedEndElevationModeCombo.SelectedIndex = 1
        Dim designedLayout = CurrentDesignedLayout()
        Dim startElevationConfirmed = designedLayout IsNot Nothing AndAlso designedLayout.StartWalkingElevation.HasValue
        Dim endElevationConfirmed = designedLayout IsNot Nothing AndAlso designedLayout.EndWalkingElevation.HasValue

        SetFormFieldVisible(designedCrestStationText, designed AndAlso crestAnchor)
        SetFormFieldVisible(designedAnchorXText, designed AndAlso Not crestAnchor)
        SetFormFieldVisible(designedAnchorYText, designed AndAlso Not crestAnchor)
        SetFormFieldVisible(designedUpperWalkingElevationText, designed AndAlso Not crestAnchor)
        SetFormFieldVisible(designedAzimuthText, designed AndAlso designedDirectionModeCombo.SelectedIndex = 1)
        SetFormFieldVisible(designedRiseAboveFootText, designed AndAlso fixedClearance)
        SetFormFieldVisible(designedRunLengthText, designed AndAlso automaticDirection)
        SetFormFieldVisible(designedEndClearanceText, designed AndAlso Not automaticBaseElevation)
        SetFormFieldVisible(designedEndWalkingElevationText, designed AndAlso automaticBaseElevation)
        designedCrestStationText.Enabled = designed AndAlso crestAnchor
        designedAnchorXText.Enabled = designed AndAlso Not crestAnchor
        designedAnchorYText.Enabled = designed AndAlso Not crestAnchor
        designedUpperWalkingElevationText.Enabled = designed AndAlso Not crestAnchor AndAlso Not startElevationConfirmed
        ' Direction and end mode can be chosen only while the stair is anchored on the crest.
        designedDirectionModeCombo.Enabled = designed AndAlso crestAnchor
        designedAzimuthText.Enabled = designed AndAlso designedDirectionModeCombo.SelectedIndex = 1
        designedEndModeCombo.Enabled = designed AndAlso crestAnchor
        designedRiseAboveFootText.Enabled = designed AndAlso fixedClearance
        designedRunLengthText.Enabled = designed AndAlso automaticDirection
        ' A fixed-clearance end mode locks the end-elevation combo. DesignedEndModeChanged also
        ' resets it to index 0 when that mode is selected.
        designedEndElevationModeCombo.Enabled = designed AndAlso Not fixedClearance
        designedEndClearanceText.Enabled = designed AndAlso Not automaticBaseElevation
        designedEndWalkingElevationText.Enabled = designed AndAlso automaticBaseElevation AndAlso Not endElevationConfirmed
        preview.DesignedStairEditingEnabled = designed AndAlso Not planPlacementActive
    End Sub

    ''' <summary>
    ''' Builds a fresh designed profile from the form and replaces result.DesignedProfile with it.
    ''' Layout, construction configurations and supports are carried over from the old profile
    ''' unless overwritten below. Outside designed mode nothing changes. Assembly is always cleared
    ''' afterwards.
    ''' </summary>
    Private Sub ReadDesignedControls(result As BridgeConeStairDesignParameters)
        If Not designedModeActive Then
            Return
        End If

        ' Pending profile edits are flushed first, so the Layout captured next already contains
        ' them.
        EnsureDesignedProfileEditsApplied()

        Dim layout = If(result.DesignedProfile Is Nothing, Nothing, result.DesignedProfile.Layout)
        Dim configurations = If(result.DesignedProfile Is Nothing, Nothing, result.DesignedProfile.ConstructionConfigurations)
        Dim supports = If(result.DesignedProfile Is Nothing, Nothing, result.DesignedProfile.Supports)
        Dim endMode = CType(designedEndModeCombo.SelectedIndex, BridgeConeStairEndMode)
        ' Rise above foot is parsed strictly only when the end mode uses it. Otherwise the text is
        ' kept if it is a finite number, with comma accepted as decimal separator, so "1,5" gives
        ' 1.5. If not, the previous value is kept, or 0 when there was no profile. A hidden,
        ' invalid field therefore cannot block reading.
        Dim riseAboveFoot = If(result.DesignedProfile Is Nothing, 0R, result.DesignedProfile.RiseAboveFoot)
        If endMode = BridgeConeStairEndMode.ElevationAboveConeFoot Then
            riseAboveFoot = ParseNumber(designedRiseAboveFootText, "Подъём над подошвой")
        Else
            Dim value As Double
            If Double.TryParse(designedRiseAboveFootText.Text.Trim().Replace(","c, "."c),
                               NumberStyles.Float,
                               CultureInfo.InvariantCulture,
                               value) AndAlso
               Not Double.IsNaN(value) AndAlso
               Not Double.IsInfinity(value) Then
                riseAboveFoot = value
            End If
        End If
        ' Combo indices are cast straight to the enums. DirectionMode adds 1, mirroring the
        ' subtraction in LoadDesignedEditor.
        Dim profile = New BridgeConeStairDesignedProfileParameters() With {
            .AnchorMode = CType(designedAnchorModeCombo.SelectedIndex, BridgeConeStairAnchorMode),
            .CrestStation = ParseNumber(designedCrestStationText, "Положение вдоль бровки"),
            .AnchorX = ParseNumber(designedAnchorXText, "Координата X начала"),
            .AnchorY = ParseNumber(designedAnchorYText, "Координата Y начала"),
            .UpperWalkingElevation = ParseNumber(designedUpperWalkingElevationText, "Верхняя отметка прохода"),
            .DirectionMode = CType(designedDirectionModeCombo.SelectedIndex + 1, BridgeConeStairDirectionMode),
            .PlanAzimuthDegrees = ParseNumber(designedAzimuthText, "Азимут"),
            .EndMode = endMode,
            .RiseAboveFoot = riseAboveFoot,
            .RunLength = ParseNumber(designedRunLengthText, "Длина лестницы"),
            .EndElevationMode = CType(designedEndElevationModeCombo.SelectedIndex, BridgeConeStairEndElevationMode),
            .EndClearance = ParseNumber(designedEndClearanceText, "Зазор в конце лестницы"),
            .EndWalkingElevation = ParseNumber(designedEndWalkingElevationText, "Конечная отметка прохода"),
            .GenerationMode = CType(designedGenerationModeCombo.SelectedIndex, BridgeConeStairDesignedGenerationMode),
            .AutomaticVerticalOffset = ParseNumber(designedAutomaticVerticalOffsetText, "Смещение нижней оболочки"),
            .ConstructionConfigurations = configurations,
            .Supports = supports,
            .Layout = layout
        }
        result.DesignedProfile = profile
        ' The configuration is replaced only when the editor is dirty. An untouched configuration,
        ' and the slot of the other construction type, keep their stored values. Steel writes the
        ' Steel slot, and every other non-legacy type writes PrecastConcrete.
        If result.ConstructionType <> BridgeConeStairConstructionType.LegacyMonolithic AndAlso designedConstructionEditor.IsDirty Then
            If profile.ConstructionConfigurations Is Nothing Then
                profile.ConstructionConfigurations = New BridgeConeStairDesignedConstructionConfigurations()
            End If
            If result.ConstructionType = BridgeConeStairConstructionType.Steel Then
                profile.ConstructionConfigurations.Steel = designedConstructionEditor.ReadConfiguration()
            Else
                profile.ConstructionConfigurations.PrecastConcrete = designedConstructionEditor.ReadConfiguration()
            End If
        End If
        If result.ConstructionType <> BridgeConeStairConstructionType.LegacyMonolithic Then
            ' Supports are re-read on every call for non-legacy types.
            ' designedSupportReadPublishedOnly chooses between the published-only read and the
            ' full read.
            profile.Supports = If(designedSupportReadPublishedOnly, designedSupportEditor.ReadPublishedSupports(), designedSupportEditor.ReadSupports())
        End If
        result.Assembly = Nothing
    End Sub

    ''' <summary>
    ''' Loads the Steel slot or the PrecastConcrete slot by construction type. It falls back to
    ''' converter defaults when the configurations or that slot are missing. The caller must pass a
    ''' stair whose DesignedProfile is not Nothing.
    ''' </summary>
    Private Sub LoadDesignedConstructionEditor(stair As BridgeConeStairDesignParameters)
        designedConstructionEditor.ConstructionType = stair.ConstructionType
        Dim configuration As BridgeConeStairDesignedConstructionParameters = Nothing
        If stair.DesignedProfile.ConstructionConfigurations IsNot Nothing Then
            configuration = If(stair.ConstructionType = BridgeConeStairConstructionType.Steel,
                               stair.DesignedProfile.ConstructionConfigurations.Steel,
                               stair.DesignedProfile.ConstructionConfigurations.PrecastConcrete)
        End If
        If configuration Is Nothing Then
            configuration = BridgeConeStairConstructionConverter.CreateDefaultDesignedConstructionParameters(stair,
                                                                                                            stair.ConstructionType)
        End If
        designedConstructionEditor.LoadConfiguration(configuration)
    End Sub

    ''' <summary>
    ''' Selecting end mode 2 replaces a rise-above-foot value of exactly 0 with 0.5 and forces the
    ''' end-elevation combo to index 0. Text that does not parse is left as it is. The loading flag
    ''' wraps these assignments so the change handlers they trigger return early.
    ''' </summary>
    Private Sub DesignedEndModeChanged(sender As Object, e As EventArgs)
        If loading Then
            Return
        End If
        If designedEndModeCombo.SelectedIndex = 2 Then
            loading = True
            Dim currentOffset As Double
            If Double.TryParse(designedRiseAboveFootText.Text.Trim().Replace(","c, "."c),
                               NumberStyles.Float,
                               CultureInfo.InvariantCulture,
                               currentOffset) AndAlso
               Not Double.IsNaN(currentOffset) AndAlso
               Not Double.IsInfinity(currentOffset) AndAlso
               currentOffset = 0R Then
                designedRiseAboveFootText.Text = FormatNumber(0.5R)
            End If
            designedEndElevationModeCombo.SelectedIndex = 0
            loading = False
        End If
        UpdateDesignedControlState()
        RefreshStairPreview()
    End Sub

    ''' <summary>
    ''' Requires a Front entry in SectionRowIndices that points at an existing, non-empty row of the
    ''' finished surface grid. Otherwise it throws InvalidDataException. The crest station is the
    ''' first point of that row projected onto the finished crest. Clearance and automatic offset
    ''' are set to 0, and every other profile field keeps the constructor's default.
    ''' </summary>
    Private Function CreateDefaultDesignedStair(name As String) As BridgeConeStairDesignParameters
        If baseGeometry.SectionRowIndices Is Nothing OrElse
           Not baseGeometry.SectionRowIndices.ContainsKey(BridgeConeDesignSectionRole.Front) Then
            Throw New InvalidDataException("Не найдена передняя точка полной бровки конуса.")
        End If
        Dim frontRow = baseGeometry.SectionRowIndices(BridgeConeDesignSectionRole.Front)
        If baseGeometry.FinishedSurfaceGrid Is Nothing OrElse
           frontRow < 0 OrElse
           frontRow >= baseGeometry.FinishedSurfaceGrid.Count OrElse
           baseGeometry.FinishedSurfaceGrid(frontRow) Is Nothing OrElse
           baseGeometry.FinishedSurfaceGrid(frontRow).Count = 0 Then
            Throw New InvalidDataException("Не найдена передняя точка полной бровки конуса.")
        End If

        Dim result = New BridgeConeStairDesignParameters()
        result.Name = name
        result.Assembly = Nothing
        result.DesignedProfile = New BridgeConeStairDesignedProfileParameters()
        result.DesignedProfile.CrestStation = BridgeConeStairResolver.ProjectToFinishedCrest(
            baseGeometry,
            baseGeometry.FinishedSurfaceGrid(frontRow)(0))
        result.DesignedProfile.EndClearance = 0R
        result.DesignedProfile.GenerationMode = BridgeConeStairDesignedGenerationMode.FollowFinishedSurface
        result.DesignedProfile.AutomaticVerticalOffset = 0R
        Return result
    End Function


    ''' <summary>
    ''' Returns False only when the current stair is not designed. Success and failure both return
    ''' True. The form is read under previousType, and the preview is built before and after the
    ''' type change. working.Stairs is assigned only after both builds succeed. On an exception the
    ''' construction combo is set back without re-entering its handler, and the error is shown.
    ''' </summary>
    Private Function TryConvertDesignedConstruction(
            targetType As BridgeConeStairConstructionType,
            previousType As BridgeConeStairConstructionType) As Boolean
        If Not IsDesignedCurrent() Then
            Return False
        End If
        Try
            Dim converted = ReadControls(working.Stairs(currentIndex).Id,
                                         False,
                                         previousType)
            RequirePreview(converted)
            converted.ConstructionType = targetType
            converted.Assembly = Nothing
            RequirePreview(converted)
            working.Stairs(currentIndex) = converted
            LoadStair(currentIndex)
            Return True
        Catch ex As Exception
            loading = True
            constructionCombo.SelectedIndex = CInt(previousType)
            loading = False
            ShowError(ex)
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Re-expresses the stored stair in the newly selected anchor mode while keeping its resolved
    ''' geometry. The combo is briefly set back to the old mode, so ReadControls interprets the form
    ''' as it was, and is then reselected. For a free point, the anchor takes the resolved start's
    ''' X, Y and Z, and the end mode becomes fixed run. The azimuth points from the start to the
    ''' last walking-profile point, and the run length is their plan distance. For example, start
    ''' (0,0) and end (-3,-4) give atan2 of about -126.87°, so 233.13° after adding 360, with run 5.
    ''' For the crest, the start is projected onto the finished crest to get a station.
    ''' </summary>
    Private Sub DesignedAnchorModeChanged(sender As Object, e As EventArgs)
        UpdateDesignedControlState()
        If loading OrElse Not IsDesignedCurrent() Then
            Return
        End If

        Dim stair = working.Stairs(currentIndex)
        Dim previousMode = stair.DesignedProfile.AnchorMode
        Dim selectedIndex = designedAnchorModeCombo.SelectedIndex
        ' Negative or undefined combo indices are ignored and the stored stair is left unchanged.
        If selectedIndex < 0 OrElse Not [Enum].IsDefined(GetType(BridgeConeStairAnchorMode), selectedIndex) Then
            Return
        End If
        Dim targetMode = CType(selectedIndex, BridgeConeStairAnchorMode)
        If previousMode = targetMode Then
            RefreshStairPreview()
            Return
        End If

        Try
            loading = True
            designedAnchorModeCombo.SelectedIndex = CInt(previousMode)
            loading = False
            Dim source = ReadControls(stair.Id, False, Nothing)
            loading = True
            designedAnchorModeCombo.SelectedIndex = selectedIndex
            loading = False
            Dim sourceGeometry = RequirePreview(source)
            If sourceGeometry Is Nothing OrElse sourceGeometry.WalkingProfile.Count = 0 Then
                Throw New InvalidDataException("Сначала исправьте текущую геометрию лестницы.")
            End If

            Dim converted = CloneStair(source)
            Dim profile = converted.DesignedProfile
            Dim start = sourceGeometry.Anchor
            If targetMode = BridgeConeStairAnchorMode.FreePoint Then
                Dim [end] = sourceGeometry.WalkingProfile(sourceGeometry.WalkingProfile.Count - 1)
                Dim dx = [end].X - start.X
                Dim dy = [end].Y - start.Y
                Dim length = Math.Sqrt(dx * dx + dy * dy)
                ' Start and end closer than 1e-8 in plan define no direction, so the conversion is
                ' refused.
                If length <= 0.00000001R Then
                    Throw New InvalidDataException("Начальная и конечная точки лестницы должны различаться.")
                End If
                profile.AnchorMode = BridgeConeStairAnchorMode.FreePoint
                profile.AnchorX = start.X
                profile.AnchorY = start.Y
                profile.UpperWalkingElevation = start.Z
                profile.DirectionMode = BridgeConeStairDirectionMode.PlanAzimuth
                profile.PlanAzimuthDegrees = Math.Atan2(dy, dx) * 180.0 / Math.PI
                If profile.PlanAzimuthDegrees < 0.0 Then
                    profile.PlanAzimuthDegrees += 360.0
                End If
                profile.EndMode = BridgeConeStairEndMode.FixedRun
                profile.RunLength = length
            Else
                profile.AnchorMode = BridgeConeStairAnchorMode.FinishedCrest
                profile.CrestStation = BridgeConeStairResolver.ProjectToFinishedCrest(baseGeometry, start)
            End If

            ' The converted stair is built once before it is stored. A failure here leaves
            ' working.Stairs untouched and reaches the catch.
            RequirePreview(converted)
            working.Stairs(currentIndex) = converted
            LoadStair(currentIndex)
        Catch ex As Exception
            ' Puts the combo back on the stored mode without re-entering this handler, then
            ' refreshes field states to match.
            loading = True
            designedAnchorModeCombo.SelectedIndex = CInt(previousMode)
            loading = False
            UpdateDesignedControlState()
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the built length, the anchor's Z and the last walking-profile point's Z to three
    ''' decimals in invariant format. The label is blank when not in designed mode, with no geometry
    ''' or with an empty profile.
    ''' </summary>
    Private Sub UpdateDesignedResolvedSummary(geometry As BridgeConeStairGeometryResult)
        If Not designedModeActive OrElse geometry Is Nothing OrElse geometry.WalkingProfile.Count = 0 Then
            designedResolvedSummaryLabel.Text = String.Empty
            Return
        End If
        Dim endPoint = geometry.WalkingProfile(geometry.WalkingProfile.Count - 1)
        designedResolvedSummaryLabel.Text =
            "Фактически: длина " & geometry.BuiltLength.ToString("0.###", CultureInfo.InvariantCulture) &
            " м; верх " & geometry.Anchor.Z.ToString("0.###", CultureInfo.InvariantCulture) &
            " м; низ " & endPoint.Z.ToString("0.###", CultureInfo.InvariantCulture) & " м."
    End Sub

    ''' <summary>
    ''' Starts with one sentence chosen by the check status, where any status not listed falls to
    ''' the "not performed" text. It then gives checked and total bearing area as checked/total m².
    ''' Cut depth, gap, check note, warning and note are appended only when present, each after a
    ''' space, and the result is trimmed. geometry must not be Nothing.
    ''' </summary>
    Private Function DesignedSupportStatus(geometry As BridgeConeStairGeometryResult) As String
        Dim coverageText = "Проверено " &
            geometry.KnownSupportBearingArea.ToString("0.###", CultureInfo.InvariantCulture) &
            "/" & geometry.SupportBearingArea.ToString("0.###", CultureInfo.InvariantCulture) & " м²."
        Dim supportStatus As String
        Select Case geometry.SupportCheckStatus
            Case BridgeConeStairSupportCheckStatus.Complete
                supportStatus = "Проверка опирания на готовую поверхность конуса выполнена. " & coverageText
            Case BridgeConeStairSupportCheckStatus.Partial
                supportStatus = "Проверка опирания на готовую поверхность конуса выполнена частично. " & coverageText
            Case BridgeConeStairSupportCheckStatus.Unavailable
                supportStatus = "Проверка опирания на готовую поверхность конуса недоступна. " & coverageText
            Case Else
                supportStatus = "Проверка опирания на готовую поверхность конуса не выполнялась. " & coverageText
        End Select
        If geometry.MaximumCutDepth.HasValue Then
            supportStatus &= " Максимальное врезание: " & geometry.MaximumCutDepth.Value.ToString("0.###", CultureInfo.InvariantCulture) & " м."
        End If
        If geometry.MaximumBearingGap.HasValue Then
            supportStatus &= " Максимальный зазор: " & geometry.MaximumBearingGap.Value.ToString("0.###", CultureInfo.InvariantCulture) & " м."
        End If
        If Not String.IsNullOrWhiteSpace(geometry.SupportCheckNote) Then
            supportStatus &= " " & geometry.SupportCheckNote
        End If
        If Not String.IsNullOrWhiteSpace(geometry.Warning) Then
            supportStatus &= " " & geometry.Warning
        End If
        If Not String.IsNullOrWhiteSpace(geometry.Note) Then
            supportStatus &= " " & geometry.Note
        End If
        Return supportStatus.Trim()
    End Function

    ''' <summary>
    ''' Accepts only kinds 3 to 5, in designed mode, with a stair selected. The activation
    ''' generation is captured before flushing. If the flush fails or the preview was reactivated in
    ''' the meantime, the preview drag is cancelled and False is returned. On success it snapshots
    ''' the stair, the current detail geometry and the status label. It also fixes the label's
    ''' minimum height at its current height until RestoreDesignedDragStatusMinimumSize.
    ''' designedDragLastValid starts as the unchanged stair.
    ''' </summary>
    Private Function BeginDesignedDrag(kind As Integer) As Boolean
        If Not designedModeActive OrElse currentIndex < 0 OrElse
           kind < 3 OrElse kind > 5 Then
            Return False
        End If
        Dim generation = previewActivationGeneration
        Try
            If Not FlushPendingPreview() OrElse generation <> previewActivationGeneration Then
                preview.CancelPlanDrag()
                Return False
            End If
            Dim stair = ReadControls(working.Stairs(currentIndex).Id, False, Nothing)
            Dim geometry = currentDetailGeometry
            If generation <> previewActivationGeneration Then
                preview.CancelPlanDrag()
                Return False
            End If
            If geometry Is Nothing OrElse geometry.DesignedResolvedProfile Is Nothing Then
                Throw New InvalidDataException("Сначала исправьте текущую геометрию лестницы.")
            End If
            designedDragKind = kind
            designedDragOriginal = stair
            designedDragGeometry = geometry
            designedDragOriginalDetailGeometry = currentDetailGeometry
            designedDragLastValid = stair
            designedDragOriginalStatus = statusLabel.Text
            designedDragOriginalStatusColor = statusLabel.ForeColor
            designedDragOriginalStatusMinimumSize = statusLabel.MinimumSize
            statusLabel.MinimumSize = New Size(
                designedDragOriginalStatusMinimumSize.Width,
                Math.Max(designedDragOriginalStatusMinimumSize.Height,
                         statusLabel.Height))
            designedDragStatusHeightReserved = True
            Return True
        Catch ex As Exception
            ClearDesignedDragState()
            preview.CancelPlanDrag()
            ShowError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Each move converts designedDragOriginal, not the previous result, so every step is measured
    ''' from the drag's start. Kind 3 moves the upper handle over the base geometry. Kind 4 first
    ''' projects the pointer onto the ray from the resolved anchor through the end, and is ignored
    ''' when that projection fails. Kind 5 changes the direction. A rejected or failing move keeps
    ''' the previous last-valid stair.
    ''' </summary>
    Private Function ApplyDesignedDrag(kind As Integer, point As BridgeConeDesignPoint) As Boolean
        Dim [end] As BridgeConeDesignPoint = Nothing
        Dim runLength As Double
        If designedDragKind = 0 OrElse kind <> designedDragKind OrElse designedDragOriginal Is Nothing Then
            Return False
        End If
        Try
            Dim resolved = designedDragGeometry.DesignedResolvedProfile
            Dim converted As BridgeConeStairDesignParameters
            Select Case kind
                Case 3
                    converted = BridgeConeStairCadPlacement.MoveUpperHandle(
                        designedDragOriginal,
                        baseGeometry,
                        point)
                Case 4
                    If Not BridgeConeStairHandleGeometry.TryProjectForwardRay(
                               resolved.Anchor,
                               resolved.EndPoint,
                               point,
                               [end],
                               runLength) Then
                        Return False
                    End If
                    converted = BridgeConeStairCadPlacement.MoveLowerExtentHandle(
                        designedDragOriginal,
                        resolved,
                        point)
                Case 5
                    converted = BridgeConeStairCadPlacement.MoveDirectionHandle(
                        designedDragOriginal,
                        resolved,
                        point)
                Case Else
                    Return False
            End Select
            ' Stored before the ghost is drawn, so FinishDesignedDrag commits the latest
            ' conversion that succeeded.
            designedDragLastValid = converted
            Select Case kind
                Case 3
                    Dim profile = converted.DesignedProfile
                    Dim upper As BridgeConeDesignPoint
                    ' A crest-anchored upper ghost is the point at CrestStation along the finished
                    ' crest path. A free-point anchor uses its own coordinates and upper
                    ' elevation.
                    If profile.AnchorMode = BridgeConeStairAnchorMode.FinishedCrest Then
                        upper = BridgeConeCrestPathGeometry.PointAtDistance(FinishedCrestPath(), profile.CrestStation)
                    Else
                        upper = New BridgeConeDesignPoint(
                            profile.AnchorX,
                            profile.AnchorY,
                            profile.UpperWalkingElevation)
                    End If
                    preview.SetDesignedUpperDragGhost(upper)
                Case 4
                    preview.SetDesignedLowerExtentDragGhost(resolved.Anchor, [end])
                Case 5
                    ' The ghost end lies the resolved run length from the anchor along the new
                    ' azimuth, at the resolved end's Z. For example, anchor (10,20), azimuth 90°
                    ' and run 4 give about (10,24).
                    Dim angleRadians = converted.DesignedProfile.PlanAzimuthDegrees * Math.PI / 180.0
                    Dim ghostEnd As New BridgeConeDesignPoint(
                        resolved.Anchor.X + Math.Cos(angleRadians) * resolved.RunLength,
                        resolved.Anchor.Y + Math.Sin(angleRadians) * resolved.RunLength,
                        resolved.EndPoint.Z)
                    preview.SetDesignedDirectionDragGhost(
                        resolved.Anchor,
                        ghostEnd,
                        BridgeConeStairHandleGeometry.DirectionHandlePoint(resolved.Anchor, ghostEnd),
                        BridgeConeStairHandleGeometry.DirectionRadians(resolved.Anchor, ghostEnd))
            End Select
            ShowDesignedDragAction(kind)
            Return True
        Catch ex As Exception
            ShowError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Each handle kind gets its own status text and colour. Other kinds leave the label unchanged.
    ''' </summary>
    Private Sub ShowDesignedDragAction(kind As Integer)
        Select Case kind
            Case 3
                statusLabel.Text = "Перемещение верха лестницы по бровке"
                statusLabel.ForeColor = Color.FromArgb(37, 99, 235)
            Case 4
                statusLabel.Text = "Изменение длины лестницы по текущему направлению"
                statusLabel.ForeColor = Color.FromArgb(249, 115, 22)
            Case 5
                statusLabel.Text = "Изменение направления лестницы"
                statusLabel.ForeColor = Color.FromArgb(22, 163, 74)
        End Select
    End Sub

    ''' <summary>
    ''' Applies the final pointer position, then copies the snapshots and clears the drag state
    ''' before committing. A later error therefore cannot leave a drag half active. The last valid
    ''' stair is built and stored, and then the editor is reloaded with loading raised so its combo
    ''' assignments do not reconvert. On failure the original stair, preview geometry and detail
    ''' geometry return. The preview is marked current, and the detail button follows whether detail
    ''' geometry exists.
    ''' </summary>
    Private Sub FinishDesignedDrag(kind As Integer, point As BridgeConeDesignPoint)
        If designedDragKind <> kind Then
            Return
        End If
        ApplyDesignedDrag(kind, point)
        preview.CancelPlanDrag()
        Dim valid = designedDragLastValid
        Dim original = designedDragOriginal
        Dim originalGeometry = designedDragGeometry
        Dim originalDetailGeometry = designedDragOriginalDetailGeometry
        ClearDesignedDragState()
        If valid Is Nothing Then
            Return
        End If
        Try
            Dim result = RequirePreview(valid)
            working.Stairs(currentIndex) = valid
            loading = True
            LoadDesignedEditor(valid)
            loading = False
            ApplyBuiltPreview(valid, result)
            stairList.Refresh()
        Catch ex As Exception
            loading = False
            If currentIndex >= 0 AndAlso original IsNot Nothing Then
                working.Stairs(currentIndex) = original
            End If
            preview.StairGeometry = originalGeometry
            currentDetailGeometry = originalDetailGeometry
            previewStale = False
            detailButton.Enabled = originalDetailGeometry IsNot Nothing
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when no drag is running. The snapshots are read before ClearDesignedDragState
    ''' clears them. That call also restores the status label's minimum size, and the stair, preview
    ''' geometry, detail geometry, status text and colour are then put back.
    ''' </summary>
    Private Function CancelDesignedDrag() As Boolean
        If designedDragKind = 0 Then
            Return False
        End If
        Dim original = designedDragOriginal
        Dim originalGeometry = designedDragGeometry
        Dim originalDetailGeometry = designedDragOriginalDetailGeometry
        Dim originalStatusText = designedDragOriginalStatus
        Dim originalStatusColor = designedDragOriginalStatusColor
        preview.CancelPlanDrag()
        ClearDesignedDragState()
        If currentIndex >= 0 AndAlso original IsNot Nothing Then
            working.Stairs(currentIndex) = original
            stairList.Refresh()
        End If
        preview.StairGeometry = originalGeometry
        currentDetailGeometry = originalDetailGeometry
        statusLabel.Text = originalStatusText
        statusLabel.ForeColor = originalStatusColor
        Return True
    End Function

    ''' <summary>
    ''' Acts only while the height is reserved, so repeated clears do not replace the label's
    ''' minimum size with Size.Empty.
    ''' </summary>
    Private Sub RestoreDesignedDragStatusMinimumSize()
        If designedDragStatusHeightReserved Then
            statusLabel.MinimumSize = designedDragOriginalStatusMinimumSize
            designedDragOriginalStatusMinimumSize = Size.Empty
            designedDragStatusHeightReserved = False
        End If
    End Sub

    ''' <summary>
    ''' A kind of 0 marks that no drag is running, and it is the value the other drag methods test.
    ''' </summary>
    Private Sub ClearDesignedDragState()
        RestoreDesignedDragStatusMinimumSize()
        designedDragKind = 0
        designedDragOriginal = Nothing
        designedDragGeometry = Nothing
        designedDragOriginalDetailGeometry = Nothing
        designedDragLastValid = Nothing
        designedDragOriginalStatus = Nothing
    End Sub

    ''' <summary>
    ''' Uses the finished crest when it has points. Otherwise it takes the first point of each
    ''' finished surface grid row. As a last resort it uses a copy of the base Crest.
    ''' </summary>
    Private Function FinishedCrestPath() As List(Of BridgeConeDesignPoint)
        If baseGeometry.FinishedCrest IsNot Nothing AndAlso baseGeometry.FinishedCrest.Count > 0 Then
            Return New List(Of BridgeConeDesignPoint)(baseGeometry.FinishedCrest)
        End If
        If baseGeometry.FinishedSurfaceGrid IsNot Nothing AndAlso baseGeometry.FinishedSurfaceGrid.Count > 0 Then
            Return baseGeometry.FinishedSurfaceGrid.Select(Function(row) row(0)).ToList()
        End If
        Return New List(Of BridgeConeDesignPoint)(baseGeometry.Crest)
    End Function
End Class
