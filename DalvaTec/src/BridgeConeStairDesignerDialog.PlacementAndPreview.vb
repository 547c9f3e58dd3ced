' Handles the stair editor's placement and construction-type switches, clicks and drags in the
' plan preview, and cancellation on Escape, deactivation and closing, all feeding one debounced
' preview pipeline. Edits call QueuePendingPreview, which bumps a revision and starts the timer;
' FlushPendingPreview or a tick then builds through BuildAndPublishPreview. That build is checked
' against the revision, the current stair id and an activation generation. A refresh depth counter
' stops builds from re-entering: requests made during a build set a drain flag, and the finishing
' build loops to pick them up. Mode changes flush pending edits before acting, and the loading
' flag suppresses the handlers that programmatic control writes would otherwise fire.
Imports System.IO

Partial Public NotInheritable Class BridgeConeStairDesignerDialog
    Inherits Form
    Private Sub ConstructionTypeChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Any profile-section drag is dropped first, and control enabling follows the new combo
        ' value even when the change is then ignored below.
        CancelDesignedProfileSectionDrag()
        UpdatePlacementControls()
        If loading OrElse currentIndex < 0 OrElse currentIndex >= working.Stairs.Count Then Return
        Dim previousType = working.Stairs(currentIndex).ConstructionType
        Dim requestedIndex = constructionCombo.SelectedIndex
        ' Combo indexes map straight onto the enum, so an index with no defined enum member is
        ' ignored rather than cast.
        If requestedIndex < 0 OrElse Not [Enum].IsDefined(GetType(BridgeConeStairConstructionType), requestedIndex) Then Return
        Dim requestedType = CType(requestedIndex, BridgeConeStairConstructionType)
        ' The combo is put back to the old type before the flush, so the pending edits are read
        ' and enabled as they were under that type; loading makes the nested SelectedIndexChanged
        ' return early. The requested type is then reapplied. If the flush fails, the combo is
        ' reverted again and the switch is abandoned.
        If pendingPreview Then
            loading = True
            constructionCombo.SelectedIndex = CInt(previousType)
            loading = False
            UpdatePlacementControls()
            Dim committed = FlushPendingPreview()
            loading = True
            constructionCombo.SelectedIndex = requestedIndex
            loading = False
            UpdatePlacementControls()
            If Not committed Then
                loading = True
                constructionCombo.SelectedIndex = CInt(previousType)
                loading = False
                UpdatePlacementControls()
                Return
            End If
        Else
            CancelPendingPreview()
        End If
        ' Reselecting the same type only rebuilds the preview.
        If previousType = requestedType Then
            RefreshStairPreview()
            Return
        End If
        ' When this call handles the change itself, the generic conversion below is skipped.
        If TryConvertDesignedConstruction(requestedType, previousType) Then Return
        CancelActiveFreePlanDrag()
        CancelPlanPlacement()
        Try
            ' Parameters are read under the previous type, since the controls still describe that
            ' construction.
            Dim editorParameters = ReadControls(working.Stairs(currentIndex).Id, False, previousType)
            Dim converted = BridgeConeStairConstructionConverter.Convert(ConversionSeed(editorParameters, requestedType), requestedType)
            ' The seed's placement only feeds the converter; the stored stair keeps the editor's
            ' authored placement fields.
            RestoreAuthoredPlacement(converted, editorParameters)
            ' The preview is built before the stair is replaced, so a conversion that cannot be
            ' built throws with working.Stairs untouched and the combo reverted in the handler.
            BuildPreview(converted)
            working.Stairs(currentIndex) = converted
            LoadStair(currentIndex)
        Catch ex As Exception
            loading = True
            constructionCombo.SelectedIndex = CInt(previousType)
            loading = False
            UpdatePlacementControls()
            ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the source unchanged when the target is Mifi, when the source already has assembly
    ''' flights, or when it is already free-plan with an explicit straight profile. Otherwise it
    ''' clones the source into a free-plan, explicit-profile stair taken from the last built
    ''' geometry. Example: built length 6.0 with bearing Z running from 3.2 to 0.0 gives
    ''' PlanRunLength 6.0, upper 3.2 and lower 0.0.
    ''' </summary>
    Private Function ConversionSeed(ByVal source As BridgeConeStairDesignParameters, ByVal targetType As BridgeConeStairConstructionType) As BridgeConeStairDesignParameters
        Dim hasMifiAssembly = source.Assembly IsNot Nothing AndAlso source.Assembly.Flights IsNot Nothing AndAlso source.Assembly.Flights.Count > 0
        If targetType = BridgeConeStairConstructionType.Mifi OrElse hasMifiAssembly OrElse (source.PlacementMode = BridgeConeStairPlacementMode.FreePlan AndAlso source.VerticalMode = BridgeConeStairVerticalMode.ExplicitStraightProfile) Then Return source
        ' The seed needs a successful last build, so a stale or failed preview
        ' (currentDetailGeometry cleared) raises an error here instead of converting.
        If currentDetailGeometry Is Nothing OrElse currentDetailGeometry.BearingProfile.Count < 2 OrElse currentDetailGeometry.BuiltLength <= 0.00000001 Then Throw New InvalidDataException("Сначала исправьте текущую геометрию лестницы.")
        Dim result = CloneStair(source)
        result.PlacementMode = BridgeConeStairPlacementMode.FreePlan
        result.VerticalMode = BridgeConeStairVerticalMode.ExplicitStraightProfile
        result.PlanRunLength = currentDetailGeometry.BuiltLength
        result.ProfileUpperElevation = currentDetailGeometry.BearingProfile.First().Z
        result.ProfileLowerElevation = currentDetailGeometry.BearingProfile.Last().Z
        Return result
    End Function
    ''' <summary>
    ''' Copies only the placement and vertical fields; anchor and azimuth come from whatever the
    ''' converter produced.
    ''' </summary>
    Private Shared Sub RestoreAuthoredPlacement(ByVal target As BridgeConeStairDesignParameters, ByVal source As BridgeConeStairDesignParameters)
        target.PlacementMode = source.PlacementMode
        target.VerticalMode = source.VerticalMode
        target.PlanRunLength = source.PlanRunLength
        target.ProfileUpperElevation = source.ProfileUpperElevation
        target.ProfileLowerElevation = source.ProfileLowerElevation
    End Sub
    Private Sub ShiftAssemblyToCrest(ByVal sender As Object, ByVal e As EventArgs)
        ' Acts only in non-zero construction types, matching the button enabling in
        ' UpdatePlacementControls.
        If currentIndex < 0 OrElse constructionCombo.SelectedIndex <= 0 Then Return
        Try
            ' A side combo with no selection (-1) is clamped to the first side.
            Dim side = CType(Math.Max(0, sideCombo.SelectedIndex), BridgeConeDesignSectionRole)
            Dim crest = BridgeConeCrestPathGeometry.CrestPath(baseGeometry, side)
            If BridgeConeCrestPathGeometry.Length(crest) <= 0.000000001 Then Throw New InvalidDataException("Выбранная сторона бровки имеет нулевую длину.")
            Dim offset = ParseNumber(offsetText, "Смещение вдоль бровки")
            ' The crest elevation at the entered offset becomes the new reference for the
            ' assembly's elevations.
            Dim crestElevation = BridgeConeCrestPathGeometry.PointAtDistance(crest, offset).Z
            assemblyEditor.ShiftElevations(crestElevation)
            RefreshStairPreview()
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' A plan click has three meanings. In designed mode it feeds an active plan placement. In
    ''' free-plan mode it feeds two-point input. In crest mode it sets the offset along the selected
    ''' crest side.
    ''' </summary>
    Private Sub PreviewPlanClick(ByVal screenPoint As Point)
        If currentIndex < 0 Then Return
        If designedModeActive Then
            ' Outside an active placement, designed-mode clicks are ignored so they cannot clash
            ' with designed drags.
            If Not planPlacementActive Then Return
            Dim point As BridgeConeDesignPoint
            If Not preview.TryGetPlanPlacementPoint(screenPoint, point) Then
                statusLabel.Text = "Укажите точку внутри области плана."
                Return
            End If
            Try
                HandleDesignedPlanPoint(point)
            Catch ex As Exception
                ShowError(ex)
            End Try
            Return
        End If
        ' Index 1 of the placement combo is free-plan placement; clicks do nothing there unless
        ' two-point input was started.
        If placementModeCombo.SelectedIndex = 1 Then
            If planPlacementActive Then
                Dim point As BridgeConeDesignPoint
                If preview.TryGetPlanPlacementPoint(screenPoint, point) Then HandleFreePlanPoint(point) Else statusLabel.Text = "Укажите точку внутри области плана."
            End If
            Return
        End If
        Dim crestOffset As Double
        Dim selectedSide = CType(Math.Max(0, sideCombo.SelectedIndex), BridgeConeDesignSectionRole)
        ' Only a click that projects onto the selected side updates the offset; otherwise the
        ' offset text is left as it was.
        If preview.TryProjectPlanPoint(screenPoint, selectedSide, crestOffset) Then
            offsetText.Text = FormatNumber(crestOffset)
            RefreshStairPreview()
        Else
            statusLabel.Text = "Щёлкните не далее 8 пикселей от выбранной стороны бровки."
        End If
    End Sub
    ''' <summary>
    ''' Follows the same flush-then-reapply sequence as ConstructionTypeChanged, but reads the
    ''' previous mode from the stored stair. When no stair is selected it falls back to the
    ''' requested index, so the revert writes the same value.
    ''' </summary>
    Private Sub PlacementModeChanged(ByVal sender As Object, ByVal e As EventArgs)
        CancelDesignedProfileSectionDrag()
        If loading Then
            UpdatePlacementControls()
            Return
        End If
        Dim requestedIndex = placementModeCombo.SelectedIndex
        Dim previousModeIndex = If(currentIndex >= 0 AndAlso currentIndex < working.Stairs.Count, CInt(working.Stairs(currentIndex).PlacementMode), requestedIndex)
        If pendingPreview Then
            loading = True
            placementModeCombo.SelectedIndex = previousModeIndex
            loading = False
            Dim committed = FlushPendingPreview()
            loading = True
            placementModeCombo.SelectedIndex = requestedIndex
            loading = False
            If Not committed Then
                loading = True
                placementModeCombo.SelectedIndex = previousModeIndex
                loading = False
                UpdatePlacementControls()
                Return
            End If
        Else
            CancelPendingPreview()
        End If
        CancelActiveFreePlanDrag()
        CancelPlanPlacement()
        ' Switching a stair stored as legacy crest to free plan seeds the free-plan fields from
        ' its built geometry, so the stair keeps its position. If seeding fails, the combo goes
        ' back to index 0 (crest) and the user is asked to fix the old parameters first.
        If placementModeCombo.SelectedIndex = 1 AndAlso currentIndex >= 0 AndAlso currentIndex < working.Stairs.Count AndAlso working.Stairs(currentIndex).PlacementMode = BridgeConeStairPlacementMode.LegacyCrest Then
            If Not SeedFreePlanFromCurrentGeometry() Then
                loading = True
                placementModeCombo.SelectedIndex = 0
                loading = False
                UpdatePlacementControls()
                statusLabel.Text = "Сначала исправьте параметры старой лестницы, чтобы перенести её фактическую геометрию."
                Return
            End If
        End If
        UpdatePlacementControls()
        RefreshStairPreview()
    End Sub
    ''' <summary>
    ''' Fills the free-plan and elevation fields from the last built geometry and returns False,
    ''' changing nothing, when that geometry is missing or unusable. The caller does the refresh.
    ''' </summary>
    Private Function SeedFreePlanFromCurrentGeometry() As Boolean
        Dim geometry = currentDetailGeometry
        If geometry Is Nothing OrElse geometry.WalkingProfile.Count < 2 OrElse geometry.BearingProfile.Count < 2 Then Return False
        Dim walkingWorkingStart = geometry.WalkingProfile.First()
        Dim walkingWorkingEnd = geometry.WalkingProfile.Last()
        Dim bearingWorkingStart = geometry.BearingProfile.First()
        Dim bearingWorkingEnd = geometry.BearingProfile.Last()
        Dim pointPlacement As BridgeConeFreeStairPlacementResult = Nothing
        ' Mifi geometry takes its plan line from the walking profile's end points. Other types
        ' project the anchor along the direction by the built length. Example: anchor (10, 5),
        ' direction (0.6, 0.8) and length 5 give the end point (13, 9).
        If geometry.ConstructionType = BridgeConeStairConstructionType.Mifi Then
            If Not BridgeConeStairPlacement.TryResolveFreePlan(walkingWorkingStart, walkingWorkingEnd, pointPlacement) Then Return False
        Else
            Dim locallyVerifiableRun = geometry.BuiltLength
            If Double.IsNaN(locallyVerifiableRun) OrElse Double.IsInfinity(locallyVerifiableRun) OrElse locallyVerifiableRun <= 0.00000001 Then Return False
            Dim walkingAnchor = geometry.Anchor
            Dim endpoint = New BridgeConeDesignPoint(walkingAnchor.X + geometry.DirectionX * locallyVerifiableRun, walkingAnchor.Y + geometry.DirectionY * locallyVerifiableRun, walkingAnchor.Z)
            If Not BridgeConeStairPlacement.TryResolveFreePlan(walkingAnchor, endpoint, pointPlacement) Then Return False
        End If
        ' The bearing profile must fall from start to end by more than 1e-8; a flat or rising
        ' profile cannot be given as upper and lower elevations.
        If bearingWorkingStart.Z <= bearingWorkingEnd.Z + 0.00000001 Then Return False
        ' Fields are written under loading so their change handlers do not queue previews;
        ' vertical mode index 1 is the one that enables the fixed elevation fields.
        loading = True
        localAnchorXText.Text = FormatNumber(pointPlacement.AnchorX)
        localAnchorYText.Text = FormatNumber(pointPlacement.AnchorY)
        azimuthText.Text = FormatNumber(pointPlacement.PlanAzimuthDegrees)
        planRunLengthText.Text = FormatNumber(pointPlacement.PlanRunLength)
        profileUpperElevationText.Text = FormatNumber(bearingWorkingStart.Z)
        profileLowerElevationText.Text = FormatNumber(bearingWorkingEnd.Z)
        verticalModeCombo.SelectedIndex = 1
        loading = False
        Return True
    End Function
    ''' <summary>
    ''' Index 1 of the placement combo means free plan. While two-point placement is active, all
    ''' drag editing in the preview is disabled so clicks are read only as placement points.
    ''' Vertical mode and the elevation fields apply only to construction index 0.
    ''' </summary>
    Private Sub UpdatePlacementControls()
        Dim free = placementModeCombo.SelectedIndex = 1
        preview.PlanStairEditingEnabled = Not designedModeActive AndAlso free AndAlso Not planPlacementActive
        preview.DesignedStairEditingEnabled = designedModeActive AndAlso Not planPlacementActive
        preview.StairProfileEditingEnabled = designedModeActive AndAlso Not planPlacementActive
        sideCombo.Enabled = Not free
        offsetText.Enabled = Not free
        directionCombo.Enabled = Not free
        localAnchorXText.Enabled = free
        localAnchorYText.Enabled = free
        planRunLengthText.Enabled = free
        verticalModeCombo.Enabled = free AndAlso constructionCombo.SelectedIndex = 0
        Dim fixedElevations = free AndAlso verticalModeCombo.SelectedIndex = 1 AndAlso constructionCombo.SelectedIndex = 0
        profileUpperElevationText.Enabled = fixedElevations
        profileLowerElevationText.Enabled = fixedElevations
        ' Shifting to the crest needs both crest placement and a non-zero construction, the same
        ' conditions ShiftAssemblyToCrest checks.
        shiftToCrestButton.Enabled = Not free AndAlso constructionCombo.SelectedIndex > 0
        UpdateDesignedControlState()
    End Sub
    Private Sub HandleFreePlanPoint(ByVal point As BridgeConeDesignPoint)
        ' The first click only stores the start point and widens the plan view around it by the
        ' built length, at least 1.0. The second click completes the stair.
        If pendingFreePlanStart Is Nothing Then
            pendingFreePlanStart = point
            If planPlacementActive AndAlso currentDetailGeometry IsNot Nothing Then preview.IncludePlanPlacementNeighborhood(point, Math.Max(1.0, currentDetailGeometry.BuiltLength))
            statusLabel.Text = "Укажите вторую точку — направление и длину лестницы."
            Return
        End If
        Dim placement As BridgeConeFreeStairPlacementResult = Nothing
        ' Coincident points keep the stored start, so the next click is tried again as the end
        ' point.
        If Not BridgeConeStairPlacement.TryResolveFreePlan(pendingFreePlanStart.Value, point, placement) Then
            statusLabel.Text = "Начальная и конечная точки лестницы должны различаться."
            Return
        End If
        localAnchorXText.Text = FormatNumber(placement.AnchorX)
        localAnchorYText.Text = FormatNumber(placement.AnchorY)
        azimuthText.Text = FormatNumber(placement.PlanAzimuthDegrees)
        planRunLengthText.Text = FormatNumber(placement.PlanRunLength)
        ' Passing True keeps the widened plan neighbourhood; the refresh then builds at once,
        ' cancelling any queued request.
        FinishPlanPlacement(True)
        RefreshStairPreview()
    End Sub
    Private Sub StartPlanPlacement(ByVal sender As Object, ByVal e As EventArgs)
        ' Pending edits must be built first; if that fails, placement does not start.
        If currentIndex < 0 OrElse Not FlushPendingPreview() Then Return
        If designedModeActive Then
            CancelDesignedDrag()
            preview.EndPlanPlacementNeighborhood(False)
            pendingFreePlanStart = Nothing
            planPlacementActive = True
            UpdatePlacementControls()
            SetPreviewMode(BridgeConeDesignPreviewViewMode.Plan)
            preview.Cursor = Cursors.Cross
            ' Designed anchor mode 0 needs one click for a new start; other modes take a start and
            ' an end point.
            statusLabel.Text = If(designedAnchorModeCombo.SelectedIndex = 0, "Укажите новое положение начала на плане. Esc — отмена.", "Укажите начальную и конечную точки лестницы. Esc — отмена.")
            Return
        End If
        If placementModeCombo.SelectedIndex <> 1 Then
            statusLabel.Text = "Выберите размещение «По плану»."
            Return
        End If
        CancelActiveFreePlanDrag()
        ' Any neighbourhood left from an earlier placement is discarded before starting.
        preview.EndPlanPlacementNeighborhood(False)
        pendingFreePlanStart = Nothing
        planPlacementActive = True
        UpdatePlacementControls()
        SetPreviewMode(BridgeConeDesignPreviewViewMode.Plan)
        preview.Cursor = Cursors.Cross
        statusLabel.Text = "Укажите на плане начальную и конечную точки лестницы. Esc — отмена."
    End Sub
    ''' <summary>
    ''' Called with True only after a completed two-point input; every cancel path passes False.
    ''' </summary>
    Private Sub FinishPlanPlacement(Optional ByVal acceptGeometry As Boolean = False)
        pendingFreePlanStart = Nothing
        planPlacementActive = False
        preview.EndPlanPlacementNeighborhood(acceptGeometry)
        UpdatePlacementControls()
        preview.Cursor = Cursors.Default
    End Sub
    Private Sub CancelPlanPlacement()
        FinishPlanPlacement(False)
    End Sub
    ''' <summary>
    ''' Drops a half-entered start point but leaves placement mode active.
    ''' </summary>
    Private Sub CancelFreePlanGesture()
        pendingFreePlanStart = Nothing
    End Sub
    ''' <summary>
    ''' Offsets the anchor fields by a plan delta, in free-plan mode only; each field write may fire
    ''' its own change handler before the refresh.
    ''' </summary>
    Private Sub TranslateFreePlanBy(ByVal deltaX As Double, ByVal deltaY As Double)
        If placementModeCombo.SelectedIndex <> 1 Then Return
        localAnchorXText.Text = FormatNumber(ParseNumber(localAnchorXText, "Координата X") + deltaX)
        localAnchorYText.Text = FormatNumber(ParseNumber(localAnchorYText, "Координата Y") + deltaY)
        RefreshStairPreview()
    End Sub
    ''' <summary>
    ''' Drag kinds 3 and above belong to the designed-stair editor; kind 1 moves the whole stair and
    ''' kind 2 re-aims its end from the fixed anchor.
    ''' </summary>
    Private Sub PreviewPlanDragStarted(ByVal kind As Integer, ByVal point As BridgeConeDesignPoint)
        If kind >= 3 Then
            BeginDesignedDrag(kind)
            Return
        End If
        If placementModeCombo.SelectedIndex <> 1 Then Return

        ' The activation generation is captured before the flush, because the form can be
        ' deactivated during it. A drag is refused if the flush fails, the form lost activation,
        ' or no built geometry exists to size the ghost.
        Dim activationGeneration = previewActivationGeneration
        If Not FlushPendingPreview() OrElse activationGeneration <> previewActivationGeneration OrElse currentDetailGeometry Is Nothing Then
            preview.CancelPlanDrag()
            Return
        End If
        CancelFreePlanGesture()
        Dim originalX = ParseNumber(localAnchorXText, "Координата X")
        Dim originalY = ParseNumber(localAnchorYText, "Координата Y")
        Dim originalAzimuth = ParseNumber(azimuthText, "Азимут")
        Dim originalRun = ParseNumber(planRunLengthText, "Длина лестницы на плане")
        ' Parsing can throw and end the handler, so the generation is rechecked afterwards before
        ' any drag state is set.
        If activationGeneration <> previewActivationGeneration Then
            preview.CancelPlanDrag()
            Return
        End If

        freePlanDragKind = kind
        freePlanDragStart = point
        freePlanDragAnchorX = originalX
        freePlanDragAnchorY = originalY
        freePlanDragAzimuth = originalAzimuth
        freePlanDragRunLength = originalRun
        ' The candidate starts equal to the original, so releasing without movement writes back
        ' the same values.
        freePlanDragCandidateAnchorX = freePlanDragAnchorX
        freePlanDragCandidateAnchorY = freePlanDragAnchorY
        freePlanDragCandidateAzimuth = freePlanDragAzimuth
        freePlanDragCandidateRunLength = freePlanDragRunLength
        freePlanDragHasCandidate = True
    End Sub
    Private Sub PreviewPlanDragMoved(ByVal kind As Integer, ByVal point As BridgeConeDesignPoint)
        If kind >= 3 Then
            ApplyDesignedDrag(kind, point)
            Return
        End If
        If freePlanDragKind = 0 OrElse kind <> freePlanDragKind Then Return

        ' Kind 1 applies the pointer delta to the original anchor. Example: anchor (10, 5), drag
        ' start (12, 6) and pointer (14, 9) give a candidate anchor of (12, 8) with azimuth and
        ' run unchanged.
        If kind = 1 Then
            freePlanDragCandidateAnchorX = freePlanDragAnchorX + point.X - freePlanDragStart.X
            freePlanDragCandidateAnchorY = freePlanDragAnchorY + point.Y - freePlanDragStart.Y
            freePlanDragCandidateAzimuth = freePlanDragAzimuth
            freePlanDragCandidateRunLength = freePlanDragRunLength
            freePlanDragHasCandidate = True
        ElseIf kind = 2 Then
            Dim candidate As BridgeConeFreeStairPlacementResult = Nothing
            ' Kind 2 resolves azimuth and run from the original anchor to the pointer; a pointer
            ' on the anchor fails to resolve and the previous candidate stays.
            If BridgeConeStairPlacement.TryResolveFreePlan(New BridgeConeDesignPoint(freePlanDragAnchorX, freePlanDragAnchorY, 0.0), point, candidate) Then
                freePlanDragCandidateAnchorX = candidate.AnchorX
                freePlanDragCandidateAnchorY = candidate.AnchorY
                freePlanDragCandidateAzimuth = candidate.PlanAzimuthDegrees
                freePlanDragCandidateRunLength = candidate.PlanRunLength
                freePlanDragHasCandidate = True
            End If
        End If

        ' Only a ghost is drawn during the drag; the text fields and the stair stay unchanged
        ' until the drag finishes.
        If freePlanDragHasCandidate Then preview.SetFreePlanDragGhost(freePlanDragCandidateAnchorX, freePlanDragCandidateAnchorY, freePlanDragCandidateAzimuth, freePlanDragCandidateRunLength, currentDetailGeometry.Width)
    End Sub
    Private Sub PreviewPlanDragFinished(ByVal kind As Integer, ByVal point As BridgeConeDesignPoint)
        If kind >= 3 Then
            FinishDesignedDrag(kind, point)
            Return
        End If
        ' The release point is applied as a final move before the drag state is reset.
        If freePlanDragKind = kind Then PreviewPlanDragMoved(kind, point)
        freePlanDragKind = 0
        preview.CancelPlanDrag()
        If freePlanDragHasCandidate Then
            ' The candidate is copied out and the flag cleared before the fields are written, so
            ' it is applied once.
            Dim x = freePlanDragCandidateAnchorX, y = freePlanDragCandidateAnchorY, a = freePlanDragCandidateAzimuth, run = freePlanDragCandidateRunLength
            freePlanDragHasCandidate = False
            SetFreePlanPlanValues(x, y, a, run)
        End If
    End Sub
    Private Sub PreviewPlanDragCancelled()
        If Not CancelDesignedDrag() Then CancelActiveFreePlanDrag()
    End Sub
    ''' <summary>
    ''' A designed drag takes precedence. Otherwise the preview's plan drag is cancelled even when
    ''' no free-plan drag is recorded, so a drag refused in PreviewPlanDragStarted is also ended.
    ''' </summary>
    Private Sub CancelActiveFreePlanDrag()
        If CancelDesignedDrag() Then Return
        If freePlanDragKind = 0 Then
            preview.CancelPlanDrag()
            Return
        End If
        freePlanDragKind = 0
        freePlanDragHasCandidate = False
        preview.CancelPlanDrag()
    End Sub
    ''' <summary>
    ''' Writes all four fields under loading so no preview is queued per field, then refreshes once.
    ''' </summary>
    Private Sub SetFreePlanPlanValues(ByVal anchorX As Double, ByVal anchorY As Double, ByVal azimuth As Double, ByVal runLength As Double)
        loading = True
        localAnchorXText.Text = FormatNumber(anchorX)
        localAnchorYText.Text = FormatNumber(anchorY)
        azimuthText.Text = FormatNumber(azimuth)
        planRunLengthText.Text = FormatNumber(runLength)
        loading = False
        RefreshStairPreview()
    End Sub
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        ' Escape cancels the innermost active gesture first: a profile-section drag, then a
        ' designed drag, then a free-plan drag, then plan placement. Only a cancelled gesture
        ' consumes the key; otherwise it goes to the base form.
        If keyData = Keys.Escape Then
            If CancelDesignedProfileSectionDrag() Then Return True
            If CancelDesignedDrag() Then
                If planPlacementActive Then CancelPlanPlacement()
                Return True
            End If
            If freePlanDragKind <> 0 Then
                CancelActiveFreePlanDrag()
                If planPlacementActive Then CancelPlanPlacement()
                Return True
            End If
            If planPlacementActive OrElse pendingFreePlanStart IsNot Nothing Then
                CancelPlanPlacement()
                statusLabel.Text = "Двухточечный ввод отменён."
                Return True
            End If
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
    Protected Overrides Sub OnDeactivate(ByVal e As EventArgs)
        ' Bumping the generation first makes any preview build or drag start already under way
        ' treat its request as outdated.
        previewActivationGeneration += 1
        SuspendPendingPreview()
        CancelDesignedProfileSectionDrag()
        CancelDesignedDrag()
        CancelActiveFreePlanDrag()
        CancelPlanPlacement()
        MyBase.OnDeactivate(e)
    End Sub
    Protected Overrides Sub OnActivated(ByVal e As EventArgs)
        MyBase.OnActivated(e)
        ' Resumes after base activation handling; only a request suspended at deactivation is
        ' restarted.
        ResumePendingPreview()
    End Sub
    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' Cancelling also clears suspension and bumps the revision, so no later timer tick builds
        ' for a closing form.
        CancelPendingPreview()
        CancelDesignedProfileSectionDrag()
        CancelDesignedDrag()
        CancelActiveFreePlanDrag()
        CancelPlanPlacement()
        MyBase.OnFormClosing(e)
    End Sub
    Private Sub RequestCadPlacement(ByVal sender As Object, ByVal e As EventArgs)
        ' The current stair must commit first. DialogResult.Retry, the stair id and a cloned draft
        ' of the whole set let the caller return to the drawing for placement and reopen with the
        ' draft.
        If currentIndex < 0 OrElse Not TryCommitCurrent() Then Return
        requestedPlacementValue = True
        requestedStairIdValue = working.Stairs(currentIndex).Id
        draftValue = CloneCone(working)
        DialogResult = DialogResult.Retry
        Close()
    End Sub
    Private Sub AcceptClick(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' Any commit or validation error keeps the dialog open and is shown instead.
            CommitCurrent()
            ValidateAll()
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub
    Private Sub PreviewTextChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Not loading AndAlso currentIndex >= 0 Then
            If profileDragActive Then Return
            ' Changes made during a profile drag are not queued; the timer debounces edits, so
            ' typing restarts the delay.
            QueuePendingPreview(True)
        End If
    End Sub

    ''' <summary>
    ''' The vertical mode decides which elevation fields are enabled, so they are updated before
    ''' the preview is queued.
    ''' </summary>
    Private Sub VerticalModeChanged(ByVal sender As Object, ByVal e As EventArgs)
        CancelDesignedProfileSectionDrag()
        UpdatePlacementControls()
        PreviewTextChanged(sender, e)
    End Sub

    Private Sub AssemblyEditorChanged(ByVal sender As Object, ByVal e As EventArgs)
        PreviewTextChanged(sender, e)
    End Sub

    ''' <summary>
    ''' Like the designed text boxes: dependent control state first, then the preview request.
    ''' </summary>
    Private Sub PreviewComboChanged(ByVal sender As Object, ByVal e As EventArgs)
        If loading Then Return
        UpdateDesignedControlState()
        PreviewTextChanged(sender, e)
    End Sub

    Private Sub PendingPreviewTimerTick(ByVal sender As Object, ByVal e As EventArgs)
        ' The timer acts as one-shot: each tick stops it before flushing.
        previewTimer.Stop()
        If Not pendingPreviewSuspended Then FlushPendingPreview()
    End Sub

    ''' <summary>
    ''' Returns whether the preview matches the controls after the call. Suspension and a build
    ''' already in progress give False; in the second case the running build is asked to drain
    ''' again. With nothing pending the result is True unless the last build failed and left the
    ''' preview stale.
    ''' </summary>
    Private Function FlushPendingPreview() As Boolean
        previewTimer.Stop()
        If pendingPreviewSuspended Then Return False
        If previewRefreshDepth > 0 Then
            previewDrainRequested = True
            Return False
        End If
        If Not pendingPreview Then Return Not previewStale
        Return BuildAndPublishPreview(pendingPreviewRevision, pendingPreviewStairId)
    End Function

    ''' <summary>
    ''' Loops while edits arrive during a build: each pass rebuilds at the latest pending revision
    ''' and stair. After 8 passes it stops, restarts the timer and reports False, so constant edits
    ''' cannot hold the UI thread.
    ''' </summary>
    Private Function BuildAndPublishPreview(ByVal revision As Integer, ByVal stairId As String) As Boolean
        If previewRefreshDepth > 0 Then
            previewDrainRequested = True
            Return False
        End If
        Dim currentRevision = revision
        Dim currentStairId = stairId
        Dim iteration = 0
        Do
            previewDrainRequested = False
            Dim result = BuildAndPublishPreviewCore(currentRevision, currentStairId)
            ' A deactivation during the build suspends the pipeline; the result is then discarded
            ' as False.
            If pendingPreviewSuspended Then Return False
            If Not previewDrainRequested OrElse Not pendingPreview Then Return result
            iteration += 1
            If iteration >= 8 Then
                previewTimer.Stop()
                previewTimer.Start()
                Return False
            End If
            currentRevision = pendingPreviewRevision
            currentStairId = pendingPreviewStairId
        Loop
    End Function

    ''' <summary>
    ''' The request is checked before reading, after reading and after building; a step that
    ''' outdates it publishes nothing and returns False. The depth counter makes refresh requests
    ''' during the build queue a drain instead of re-entering.
    ''' </summary>
    Private Function BuildAndPublishPreviewCore(ByVal revision As Integer, ByVal stairId As String) As Boolean
        Dim activationGeneration = previewActivationGeneration
        If Not IsPreviewRequestCurrent(revision, stairId, activationGeneration) Then Return False

        previewRefreshDepth += 1
        Try
            Dim candidate = ReadControls(stairId, True, Nothing)
            If Not IsPreviewRequestCurrent(revision, stairId, activationGeneration) Then Return False
            ' A disabled stair completes the request without building geometry and counts as
            ' success.
            If Not candidate.Enabled Then
                CompletePendingPreview()
                ApplyDisabledPreview()
                Return True
            End If
            Dim geometry = RequirePreview(candidate)
            If Not IsPreviewRequestCurrent(revision, stairId, activationGeneration) Then Return False
            CompletePendingPreview()
            ApplyBuiltPreview(candidate, geometry)
            Return True
        Catch ex As Exception
            ' Only a failure of the still-current request marks the preview stale and ends that
            ' request; an outdated failure is ignored.
            If IsPreviewRequestCurrent(revision, stairId, activationGeneration) Then
                CompletePendingPreview()
                MarkPreviewStale("Последний корректный предпросмотр устарел. " & FriendlyErrorMessage(ex.Message))
            End If
            Return False
        Finally
            previewRefreshDepth -= 1
        End Try
    End Function

    ''' <summary>
    ''' Bumping the revision makes any build in progress outdated. During a build, a drain is
    ''' requested instead of starting the timer. The preview is marked stale at once. Needs a valid
    ''' currentIndex.
    ''' </summary>
    Private Sub QueuePendingPreview(ByVal startTimer As Boolean)
        previewRevision += 1
        pendingPreviewRevision = previewRevision
        pendingPreviewStairId = working.Stairs(currentIndex).Id
        pendingPreview = True
        previewTimer.Stop()
        If previewRefreshDepth > 0 Then
            previewDrainRequested = True
        ElseIf startTimer AndAlso Not pendingPreviewSuspended Then
            previewTimer.Start()
        End If
        MarkPreviewStale("Предпросмотр устарел: изменения ещё не рассчитаны.")
    End Sub

    ''' <summary>
    ''' Leaves the revision alone, so only the pending flag and stair id are cleared.
    ''' </summary>
    Private Sub CompletePendingPreview()
        pendingPreview = False
        pendingPreviewStairId = Nothing
    End Sub

    ''' <summary>
    ''' Current means no newer revision has been issued and the same stair, compared by ordinal id,
    ''' is still selected.
    ''' </summary>
    Private Function IsPreviewRequestCurrent(ByVal revision As Integer, ByVal stairId As String) As Boolean
        Return revision = previewRevision AndAlso
            currentIndex >= 0 AndAlso currentIndex < working.Stairs.Count AndAlso
            String.Equals(working.Stairs(currentIndex).Id, stairId, StringComparison.Ordinal)
    End Function

    Private Function IsPreviewRequestCurrent(ByVal revision As Integer, ByVal stairId As String, ByVal activationGeneration As Integer) As Boolean
        Return activationGeneration = previewActivationGeneration AndAlso IsPreviewRequestCurrent(revision, stairId)
    End Function

    ''' <summary>
    ''' The revision bump discards any build in progress; suspension and drain requests are also
    ''' cleared.
    ''' </summary>
    Private Sub CancelPendingPreview()
        previewTimer.Stop()
        previewRevision += 1
        pendingPreview = False
        pendingPreviewSuspended = False
        pendingPreviewStairId = Nothing
        previewDrainRequested = False
    End Sub

    Private Sub SuspendPendingPreview()
        previewTimer.Stop()
        ' Deactivation has already bumped the generation, so a build in progress will be
        ' discarded. When nothing else is pending, a rebuild is queued without the timer so
        ' reactivation redoes it.
        If previewRefreshDepth > 0 AndAlso Not pendingPreview AndAlso currentIndex >= 0 AndAlso currentIndex < working.Stairs.Count Then
            QueuePendingPreview(False)
        ElseIf previewRefreshDepth > 0 Then
            previewDrainRequested = True
        End If
        ' Only an actual pending request is marked suspended; an empty queue stays unsuspended.
        pendingPreviewSuspended = pendingPreview
    End Sub

    Private Sub ResumePendingPreview()
        If pendingPreviewSuspended AndAlso pendingPreview Then
            pendingPreviewSuspended = False
            ' A suspended request that another stair or newer edit has outdated is dropped rather
            ' than restarted.
            If IsPreviewRequestCurrent(pendingPreviewRevision, pendingPreviewStairId) Then
                previewTimer.Start()
            Else
                CancelPendingPreview()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clearing currentDetailGeometry makes seeding, conversion and free-plan drags refuse until a
    ''' build succeeds. The drawn geometry in the preview is kept. The amber status colour marks the
    ''' stale state.
    ''' </summary>
    Private Sub MarkPreviewStale(ByVal message As String)
        previewStale = True
        currentDetailGeometry = Nothing
        detailButton.Enabled = False
        quantityLabel.Text = String.Empty
        designedResolvedSummaryLabel.Text = String.Empty
        designedSupportEditor.ClearDiagnostics()
        statusLabel.ForeColor = Color.FromArgb(180, 83, 9)
        statusLabel.Text = message
    End Sub

    ''' <summary>
    ''' Builds at once unless a build is running or the pipeline is suspended; in those cases it
    ''' only queues, without the timer. Ignored while loading, without a stair, or during a profile
    ''' drag.
    ''' </summary>
    Private Sub RefreshStairPreview()
        If loading OrElse currentIndex < 0 OrElse profileDragActive Then Return
        If previewRefreshDepth > 0 OrElse pendingPreviewSuspended Then
            QueuePendingPreview(False)
            Return
        End If
        ' Cancelling first bumps the revision, so the build below runs at a fresh revision and any
        ' older request is outdated.
        CancelPendingPreview()
        Dim stairId = working.Stairs(currentIndex).Id
        BuildAndPublishPreview(previewRevision, stairId)
    End Sub
    ''' <summary>
    ''' Unlike MarkPreviewStale, this removes the drawn geometry and leaves the preview not stale,
    ''' with a neutral slate status colour.
    ''' </summary>
    Private Sub ApplyDisabledPreview()
        preview.StairGeometry = Nothing
        previewStale = False
        currentDetailGeometry = Nothing
        detailButton.Enabled = False
        quantityLabel.Text = String.Empty
        designedResolvedSummaryLabel.Text = String.Empty
        designedSupportEditor.ClearDiagnostics()
        statusLabel.ForeColor = Color.FromArgb(71, 85, 105)
        statusLabel.Text = "Лестница отключена. Геометрия предпросмотра не строится."
    End Sub

End Class
