' Moves one end cone's settings between the shared `working` parameter set and the dialog's input
' controls, and drives a delayed geometry preview. LoadCone fills the controls from the cone at an
' index while loadingControls is set, so change handlers stay quiet, then refreshes the preview.
' CommitControls parses every text field and grid first and only then writes the values back into
' the cone and into settings shared on `working`. ConeChanged commits the current cone before
' switching and restores the combo selection when the commit fails. SchedulePreview re-applies
' control enabling, clears stale results and restarts previewTimer, whose tick calls
' RefreshPreview to build geometry and set the status label; the standard workflow branches to
' separate Standard methods at each entry point.
Imports Topomatic.Alg.Roads

Partial Public NotInheritable Class BridgeConeDesignDialog
    Inherits Form

    ''' <summary>
    ''' Fills every control from working.Cones(index); an out-of-range index is ignored without
    ''' error. The loadingControls flag is set for the whole fill so the events raised by these
    ''' programmatic assignments neither schedule previews nor commit. It is cleared in Finally even
    ''' when a step throws, but the final RefreshPreview is then skipped because the exception
    ''' leaves the method.
    ''' </summary>
    Private Sub LoadCone(index As Integer)
        If context.IsStandardWorkflow Then
            LoadStandardCone(index)
            Return
        End If
        If index < 0 OrElse index >= working.Cones.Count Then Return
        loadingControls = True
        Try
            Dim cone = working.Cones(index)
            ' The elevation-mode enum is one-based and the combo is zero-based, so a mode of 3
            ' selects item 2. This check runs before any control is touched, so an unavailable
            ' mode leaves the form showing the previous cone.
            Dim elevationModeIndex = CInt(cone.CrestElevationMode) - 1
            If elevationModeIndex < 0 OrElse elevationModeIndex >= crestElevationMode.Items.Count Then
                Throw New InvalidOperationException("Выбранный источник отметок бровки недоступен в этом режиме окна.")
            End If
            ' Runs on the cone before any of its values reach the controls; CommitControls runs it
            ' again after writing the tier values back.
            NormalizeLastTierBerm(cone)
            enabledCheck.Checked = cone.Enabled
            crestMode.SelectedIndex = CInt(cone.CrestMode) - 1
            crestElevationMode.SelectedIndex = elevationModeIndex
            SetValue(approachLength, cone.ApproachLength)
            SetValue(leftWidth, cone.LeftCrestWidth)
            SetValue(rightWidth, cone.RightCrestWidth)
            SetValue(leftWidening, cone.LeftApproachWidening)
            SetValue(rightWidening, cone.RightApproachWidening)
            SetValue(abutmentBerm, cone.AbutmentBermWidth)
            Dim nasadkaConnection = cone.NasadkaConnection
            nasadkaConnectionEnabled.Checked = nasadkaConnection IsNot Nothing AndAlso nasadkaConnection.Enabled
            ' With no nasadka connection stored, defaults are shown: a drop of 0.2, a shelf as
            ' wide as the abutment berm, zero crossfall, and tapers of Math.Min(2.0,
            ' ApproachLength). For example, an approach of 1.5 gives tapers of 1.5, and an
            ' approach of 6 gives 2.0.
            SetValue(nasadkaFinishedDrop, If(nasadkaConnection Is Nothing, 0.2, nasadkaConnection.FinishedDrop))
            SetValue(nasadkaShelfWidth, If(nasadkaConnection Is Nothing, cone.AbutmentBermWidth, nasadkaConnection.ShelfWidth))
            SetValue(nasadkaShelfCrossfall, If(nasadkaConnection Is Nothing, 0.0, nasadkaConnection.ShelfCrossfallPermille))
            Dim defaultTaperLength = Math.Min(2.0, cone.ApproachLength)
            SetValue(nasadkaLeftTaperLength, If(nasadkaConnection Is Nothing, defaultTaperLength, nasadkaConnection.LeftTaperLength))
            SetValue(nasadkaRightTaperLength, If(nasadkaConnection Is Nothing, defaultTaperLength, nasadkaConnection.RightTaperLength))
            SetValue(crestElevation, cone.CrestElevation)
            ' These values go into text boxes through FormatFinite rather than numeric controls;
            ' CommitControls reads them back with ParseFinite and its Russian captions.
            crestLongitudinalGradient.Text = FormatFinite(cone.CrestLongitudinalGradientPermille)
            crestTransverseGradient.Text = FormatFinite(cone.CrestTransverseGradientPermille)
            supportWingTopOffset.Text = FormatFinite(cone.SupportWingTopOffset)
            roadProfileVerticalOffset.Text = FormatFinite(cone.RoadProfileVerticalOffset)
            negativeOffsetGradient.Text = FormatFinite(cone.NegativeOffsetGradientPermille)
            positiveOffsetGradient.Text = FormatFinite(cone.PositiveOffsetGradientPermille)
            ' Standalone mode never fills the road and surface pickers, and CommitControls then
            ' keeps the stored road reference instead of reading the picker.
            If Not context.IsStandalone Then
                BridgeConeRoadElevationSource.SelectChoice(roadReference, cone.RoadElevationModelReference)
            End If
            ' GroundMode, like CrestMode and ToeBottomAlignment, is stored one higher than its
            ' combo index, while toe mode, terrain conformance and support subtraction use the
            ' combo index directly.
            groundMode.SelectedIndex = CInt(cone.GroundMode) - 1
            SetValue(groundElevation, cone.GroundElevation)
            allowTerrainFallbackCheck.Checked = cone.AllowTerrainFallback
            If Not context.IsStandalone Then
                FuncSurface.SelectSurfaceChoice(surfaceReference, working.TerrainSurfaceReference)
            End If
            SetValue(frontSlope, cone.FrontSlopeRatio)
            SetValue(leftSlope, cone.LeftSlopeRatio)
            SetValue(rightSlope, cone.RightSlopeRatio)
            SetValue(tierCount, cone.TierCount)
            SetValue(tierHeight, cone.TierHeight)
            SetValue(tierBerm, cone.IntermediateBermWidth)
            ' BoundaryStep, RadialSegmentCount and MaxRayLength live on `working`, not on the
            ' cone, so every cone shows and commits the same three values.
            SetValue(boundaryStep, working.BoundaryStep)
            SetValue(radialSegments, working.RadialSegmentCount)
            SetValue(maxRayLength, working.MaxRayLength)
            toeMode.SelectedIndex = CInt(cone.ToeMode)
            toeTerrainConformance.SelectedIndex = CInt(cone.ToeTerrainConformanceMode)
            ' In standalone mode the combo shows NoSubtraction whatever the cone holds, and
            ' because CommitControls copies the combo back, committing stores NoSubtraction into
            ' the cone.
            supportSubtraction.SelectedIndex = CInt(If(context.IsStandalone, BridgeConeSupportSubtractionMode.NoSubtraction, cone.SupportSubtractionMode))
            SetValue(toeWidth, cone.ToeWidth)
            toeBottomWidthCheck.Checked = cone.ToeBottomWidth.HasValue
            ' When no separate bottom width is stored, the control shows the top width, so ticking
            ' the checkbox starts from that value.
            SetValue(toeBottomWidth, If(cone.ToeBottomWidth.HasValue, cone.ToeBottomWidth.Value, cone.ToeWidth))
            toeBottomAlignment.SelectedIndex = CInt(cone.ToeBottomAlignment) - 1
            SetValue(toeDepth, cone.ToeDepth)
            SetValue(riprapWidth, cone.RiprapWidth)
            SetValue(riprapThickness, cone.RiprapThickness)
            SetValue(protectionLongitudinalJointSpacing, cone.ProtectionLongitudinalJointSpacing)
            SetValue(protectionTransverseJointSpacing, cone.ProtectionTransverseJointSpacing)
            ' Per-side toe treatment counts as switched on whenever the cone holds any side
            ' entries; an empty list means common settings apply.
            toeBySideCheck.Checked = cone.ToeSideTreatments.Count > 0
            LoadToeSideGrid(cone)
            ' Both grids are bound directly to the cone's own lists with adding rows disabled, so
            ' cell edits reach those list items through the binding; CommitControls only flushes
            ' them with EndEdit.
            layersGrid.DataSource = New BindingSource With {.DataSource = cone.ProtectionLayers, .AllowNew = False}
            tiersGrid.DataSource = New BindingSource With {.DataSource = cone.TierOverrides, .AllowNew = False}
            ' The index is recorded only after all controls were filled, so CommitControls writes
            ' to this cone only after a complete load.
            currentConeIndex = index
            ' These run while loadingControls is still True, so UpdateGroundControls and
            ' UpdateElevationControls show the loaded selections instead of resetting them.
            UpdateGroundControls()
            UpdateDimensionControls()
            UpdateElevationControls()
            UpdateToeControls()
            UpdateNasadkaControls()
        Finally
            loadingControls = False
        End Try
        RefreshPreview()
    End Sub

    ''' <summary>
    ''' Writes the controls back into the cone at currentConeIndex. All text fields, the side grid
    ''' and both bound grids are read or flushed before the first assignment, so a parse or edit
    ''' error throws with the cone and `working` still unchanged. Callers such as ConeChanged and
    ''' RefreshPreview rely on that when they catch the exception.
    ''' </summary>
    Private Sub CommitControls()
        If context.IsStandardWorkflow Then
            CommitStandardControls()
            Return
        End If
        If currentConeIndex < 0 OrElse currentConeIndex >= working.Cones.Count Then Return
        Dim longitudinalGradient = ParseFinite(crestLongitudinalGradient, "Продольный уклон бровки")
        Dim transverseGradient = ParseFinite(crestTransverseGradient, "Поперечный уклон бровки")
        Dim wingOffset = ParseFinite(supportWingTopOffset, "Смещение от верха откосных крыльев")
        Dim roadVerticalOffset = ParseFinite(roadProfileVerticalOffset, "Вертикальное смещение дорожных отметок")
        Dim negativeGradient = ParseFinite(negativeOffsetGradient, "Поперечный уклон слева от оси дороги")
        Dim positiveGradient = ParseFinite(positiveOffsetGradient, "Поперечный уклон справа от оси дороги")
        Dim finishedDrop = ParseNasadkaNumber(nasadkaFinishedDrop, "Понижение готовой полки")
        Dim shelfWidth = ParseNasadkaNumber(nasadkaShelfWidth, "Ширина готовой полки")
        Dim shelfCrossfall = ParseNasadkaNumber(nasadkaShelfCrossfall, "Поперечный уклон готовой полки")
        Dim leftTaperLength = ParseNasadkaNumber(nasadkaLeftTaperLength, "Длина схода полки слева")
        Dim rightTaperLength = ParseNasadkaNumber(nasadkaRightTaperLength, "Длина схода полки справа")
        ' In standalone mode the road picker is not used, so the cone keeps its stored reference.
        Dim roadElevationReference = If(context.IsStandalone,
                                        working.Cones(currentConeIndex).RoadElevationModelReference,
                                        BridgeConeRoadElevationSource.GetSelectedReference(roadReference).Trim())
        ' Returns an empty list when per-side editing is off and throws on any bad cell, so it is
        ' read here before anything is written.
        Dim toeSideTreatments = ReadToeSideTreatments()

        ' EndEdit pushes a pending cell edit into the bound list; False means the cell value was
        ' rejected, so the commit stops with a message.
        If Not layersGrid.EndEdit() Then
            Throw New InvalidOperationException("Исправьте значение в таблице укрепления.")
        End If
        If Not tiersGrid.EndEdit() Then
            Throw New InvalidOperationException("Исправьте значение в таблице ярусов.")
        End If

        Dim cone = working.Cones(currentConeIndex)
        cone.Enabled = enabledCheck.Checked
        ' The +1 shifts undo the -1 used by LoadCone for the one-based enums.
        cone.CrestMode = CType(crestMode.SelectedIndex + 1, BridgeConeDesignCrestMode)
        cone.ApproachLength = CDbl(approachLength.Value)
        cone.LeftCrestWidth = CDbl(leftWidth.Value)
        cone.RightCrestWidth = CDbl(rightWidth.Value)
        cone.LeftApproachWidening = CDbl(leftWidening.Value)
        cone.RightApproachWidening = CDbl(rightWidening.Value)
        cone.AbutmentBermWidth = CDbl(abutmentBerm.Value)
        cone.CrestElevation = CDbl(crestElevation.Value)
        cone.CrestElevationMode = CType(crestElevationMode.SelectedIndex + 1, BridgeConeDesignCrestElevationMode)
        cone.CrestLongitudinalGradientPermille = longitudinalGradient
        cone.CrestTransverseGradientPermille = transverseGradient
        cone.SupportWingTopOffset = wingOffset
        cone.RoadElevationModelReference = roadElevationReference
        cone.RoadProfileVerticalOffset = roadVerticalOffset
        cone.NegativeOffsetGradientPermille = negativeGradient
        cone.PositiveOffsetGradientPermille = positiveGradient
        cone.GroundMode = CType(groundMode.SelectedIndex + 1, BridgeConeDesignGroundMode)
        cone.GroundElevation = CDbl(groundElevation.Value)
        cone.AllowTerrainFallback = allowTerrainFallbackCheck.Checked

        ' The terrain surface reference is stored once on `working` for all cones; standalone mode
        ' replaces it with String.Empty.
        working.TerrainSurfaceReference = If(context.IsStandalone,
                                              String.Empty,
                                              FuncSurface.getSelectedSurfaceReference(surfaceReference).Trim())
        cone.FrontSlopeRatio = CDbl(frontSlope.Value)
        cone.LeftSlopeRatio = CDbl(leftSlope.Value)
        cone.RightSlopeRatio = CDbl(rightSlope.Value)
        cone.TierCount = CInt(tierCount.Value)
        cone.TierHeight = CDbl(tierHeight.Value)
        cone.IntermediateBermWidth = CDbl(tierBerm.Value)
        working.BoundaryStep = CDbl(boundaryStep.Value)
        working.RadialSegmentCount = CInt(radialSegments.Value)
        working.MaxRayLength = CDbl(maxRayLength.Value)
        ' These three enums map to combo indices without an offset, matching LoadCone.
        cone.ToeMode = CType(toeMode.SelectedIndex, BridgeConeDesignToeMode)
        cone.ToeTerrainConformanceMode = CType(toeTerrainConformance.SelectedIndex, BridgeConeToeTerrainConformanceMode)
        cone.SupportSubtractionMode = CType(supportSubtraction.SelectedIndex, BridgeConeSupportSubtractionMode)
        cone.ToeWidth = CDbl(toeWidth.Value)
        ' An unticked checkbox stores Nothing, so the bottom width again follows the top width on
        ' the next load.
        cone.ToeBottomWidth = If(toeBottomWidthCheck.Checked, CDbl(toeBottomWidth.Value), New Double?)
        cone.ToeBottomAlignment = CType(toeBottomAlignment.SelectedIndex + 1, BridgeConeDesignToeBottomAlignment)
        cone.ToeDepth = CDbl(toeDepth.Value)
        cone.RiprapWidth = CDbl(riprapWidth.Value)
        cone.RiprapThickness = CDbl(riprapThickness.Value)
        cone.ProtectionLongitudinalJointSpacing = CDbl(protectionLongitudinalJointSpacing.Value)
        cone.ProtectionTransverseJointSpacing = CDbl(protectionTransverseJointSpacing.Value)
        cone.ToeSideTreatments = toeSideTreatments
        ' Runs after TierCount, TierHeight and IntermediateBermWidth have been assigned, so it
        ' sees the new tier values.
        NormalizeLastTierBerm(cone)
        ' A connection object is written only outside standalone mode, and only if one already
        ' exists or the box is ticked. An unticked, never-created connection therefore stays
        ' Nothing, while an existing one is replaced with Enabled False and keeps the typed
        ' values.
        If Not context.IsStandalone AndAlso
           (cone.NasadkaConnection IsNot Nothing OrElse nasadkaConnectionEnabled.Checked) Then
            cone.NasadkaConnection = New BridgeConeNasadkaConnectionParameters With {
                .Enabled = nasadkaConnectionEnabled.Checked,
                .FinishedDrop = finishedDrop,
                .ShelfWidth = shelfWidth,
                .ShelfCrossfallPermille = shelfCrossfall,
                .LeftTaperLength = leftTaperLength,
                .RightTaperLength = rightTaperLength
            }
        End If
    End Sub

    ''' <summary>
    ''' The requested index is captured before committing. If the current cone cannot be committed,
    ''' the combo is moved back under the loading guard so the resulting SelectedIndexChanged
    ''' returns at the first line instead of looping.
    ''' </summary>
    Private Sub ConeChanged(sender As Object, e As EventArgs)
        If loadingControls Then Return
        Dim requestedIndex = coneCombo.SelectedIndex
        If Not TryCommitControls() Then
            loadingControls = True
            Try
                coneCombo.SelectedIndex = currentConeIndex
            Finally
                loadingControls = False
            End Try
        Else
            LoadCone(requestedIndex)
        End If
    End Sub

    ''' <summary>
    ''' Delays the preview: stopping and restarting the timer pushes the tick back on every edit, so
    ''' a burst of changes produces one RefreshPreview. Results are cleared at once so geometry that
    ''' no longer matches the controls is not shown meanwhile.
    ''' </summary>
    Private Sub SchedulePreview()
        If loadingControls Then Return
        ' Control enabling is recomputed first, so rules such as the forced crest elevation mode
        ' apply before the preview commits the controls.
        If context.IsStandardWorkflow Then
            UpdateStandardGroundControls()
            UpdateNasadkaControls()
        Else
            UpdateGroundControls()
            UpdateDimensionControls()
            UpdateElevationControls()
            UpdateNasadkaControls()
        End If
        UpdateToeControls()
        previewTimer.Stop()
        ClearPreviewResults()
        previewTimer.Start()
    End Sub

    ''' <summary>
    ''' Rebuilds the three side rows in the fixed order Left, Front, Right. ReadToeSideTreatments
    ''' maps rows back by position as CType(index + 1), so this order and the enum numbering must
    ''' agree.
    ''' </summary>
    Private Sub LoadToeSideGrid(cone As BridgeConeEndDesignParameters)
        toeSidesGrid.Rows.Clear()
        Dim bottomWidth = If(cone.ToeBottomWidth.HasValue,
                             cone.ToeBottomWidth.Value,
                             cone.ToeWidth)
        For Each side In {BridgeConeDesignToeSide.Left, BridgeConeDesignToeSide.Front, BridgeConeDesignToeSide.Right}
            Dim selectedSide = side
            Dim treatment = cone.ToeSideTreatments.FirstOrDefault(Function(item) item.Side = selectedSide)
            ' A side with no stored entry is shown with the cone's common toe settings, so
            ' switching to per-side editing starts from consistent values.
            If treatment Is Nothing Then
                treatment = New BridgeConeToeSideTreatmentParameters With {
                    .Side = selectedSide,
                    .Mode = cone.ToeMode,
                    .ConcreteTopWidth = cone.ToeWidth,
                    .ConcreteBottomWidth = bottomWidth,
                    .ConcreteDepth = cone.ToeDepth,
                    .ConcreteBottomAlignment = cone.ToeBottomAlignment,
                    .RiprapWidth = cone.RiprapWidth,
                    .RiprapThickness = cone.RiprapThickness}
            End If
            ' Cell order must follow the grid's columns: side caption, Mode, TopWidth,
            ' BottomWidth, Depth, Alignment, RiprapWidth, RiprapThickness.
            toeSidesGrid.Rows.Add(
                ToeSideCaption(selectedSide),
                ToeModeCaption(treatment.Mode),
                FormatFinite(treatment.ConcreteTopWidth),
                FormatFinite(treatment.ConcreteBottomWidth),
                FormatFinite(treatment.ConcreteDepth),
                ToeAlignmentCaption(treatment.ConcreteBottomAlignment),
                FormatFinite(treatment.RiprapWidth),
                FormatFinite(treatment.RiprapThickness))
        Next
    End Sub

    ''' <summary>
    ''' Ticking the box overwrites all three rows with the common toe values. Unticking leaves the
    ''' rows in place, but ReadToeSideTreatments then returns an empty list, so they are not saved.
    ''' </summary>
    Private Sub ToeBySideChanged(sender As Object, e As EventArgs)
        If loadingControls Then Return
        If toeBySideCheck.Checked Then
            CopyCommonToeToSideGrid()
        End If
        UpdateToeControls()
        SchedulePreview()
    End Sub

    Private Sub CopyCommonToeToSideGrid()
        ' Works only when the grid holds exactly the three rows that LoadToeSideGrid creates.
        If toeSidesGrid.Rows.Count <> 3 Then Return
        ' Values come from the live controls, not from the stored cone, so uncommitted edits to
        ' the common toe settings are copied too.
        Dim bottomWidth = If(toeBottomWidthCheck.Checked,
                             CDbl(toeBottomWidth.Value),
                             CDbl(toeWidth.Value))
        For Each row As DataGridViewRow In toeSidesGrid.Rows
            row.Cells("Mode").Value = ToeModeCaption(CType(toeMode.SelectedIndex, BridgeConeDesignToeMode))
            row.Cells("TopWidth").Value = FormatFinite(CDbl(toeWidth.Value))
            row.Cells("BottomWidth").Value = FormatFinite(bottomWidth)
            row.Cells("Depth").Value = FormatFinite(CDbl(toeDepth.Value))
            row.Cells("Alignment").Value = ToeAlignmentCaption(CType(toeBottomAlignment.SelectedIndex + 1, BridgeConeDesignToeBottomAlignment))
            row.Cells("RiprapWidth").Value = FormatFinite(CDbl(riprapWidth.Value))
            row.Cells("RiprapThickness").Value = FormatFinite(CDbl(riprapThickness.Value))
        Next
    End Sub

    ''' <summary>
    ''' Reads the grid back by row position; the empty list returned when per-side editing is off is
    ''' what LoadCone later reads as switched off.
    ''' </summary>
    Private Function ReadToeSideTreatments() As List(Of BridgeConeToeSideTreatmentParameters)
        Dim result As New List(Of BridgeConeToeSideTreatmentParameters)()
        If Not toeBySideCheck.Checked Then
            Return result
        End If
        ' The EndEdit result is ignored here, but it pushes any open cell edit so the parse below
        ' sees the typed text.
        toeSidesGrid.EndEdit()
        If toeSidesGrid.Rows.Count <> 3 Then
            Throw New InvalidOperationException("Таблица подошвы должна содержать три стороны.")
        End If
        For index = 0 To 2
            Dim row = toeSidesGrid.Rows(index)
            Dim side = CType(index + 1, BridgeConeDesignToeSide)
            result.Add(New BridgeConeToeSideTreatmentParameters With {
                .Side = side,
                .Mode = ToeModeFromCaption(CellText(row, "Mode")),
                .ConcreteTopWidth = ParseGridFinite(row, "TopWidth", "Ширина верха упора " & ToeSideCaption(side)),
                .ConcreteBottomWidth = ParseGridFinite(row, "BottomWidth", "Ширина низа упора " & ToeSideCaption(side)),
                .ConcreteDepth = ParseGridFinite(row, "Depth", "Высота упора " & ToeSideCaption(side)),
                .ConcreteBottomAlignment = ToeAlignmentFromCaption(CellText(row, "Alignment")),
                .RiprapWidth = ParseGridFinite(row, "RiprapWidth", "Ширина рисбермы " & ToeSideCaption(side)),
                .RiprapThickness = ParseGridFinite(row, "RiprapThickness", "Толщина рисбермы " & ToeSideCaption(side))})
        Next
        Return result
    End Function

    ''' <summary>
    ''' A null cell becomes an empty string, which then fails parsing or caption matching with the
    ''' field's message.
    ''' </summary>
    Private Shared Function CellText(row As DataGridViewRow, columnName As String) As String
        Dim value = row.Cells(columnName).Value
        Return If(value Is Nothing, String.Empty, value.ToString().Trim())
    End Function

    ''' <summary>
    ''' Tries the invariant culture first, then the current culture. NumberStyles.Float does not
    ''' allow group separators, so "2,5" fails invariantly and then parses as 2.5 under a
    ''' comma-decimal culture, while "2.5" succeeds on the first try.
    ''' </summary>
    Private Shared Function ParseGridFinite(row As DataGridViewRow,
                                            columnName As String,
                                            caption As String) As Double
        Dim text = CellText(row, columnName)
        Dim value As Double
        If Not Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value) AndAlso
           Not Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, value) Then
            Throw New InvalidOperationException(caption & " должна быть конечным числом.")
        End If
        ' Text such as "NaN" or "Infinity" parses successfully, so finiteness is checked
        ' separately.
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
            Throw New InvalidOperationException(caption & " должна быть конечным числом.")
        End If
        Return value
    End Function

    ''' <summary>
    ''' Any mode not listed, including None, is shown as the fourth caption. ToeModeFromCaption must
    ''' match these strings exactly or reading the grid throws.
    ''' </summary>
    Private Shared Function ToeModeCaption(mode As BridgeConeDesignToeMode) As String
        Select Case mode
            Case BridgeConeDesignToeMode.ConcreteStop
                Return "Бетонный упор"
            Case BridgeConeDesignToeMode.Riprap
                Return "Рисберма"
            Case BridgeConeDesignToeMode.ConcreteStopAndRiprap
                Return "Упор и рисберма"
            Case Else
                Return "Нет"
        End Select
    End Function

    ''' <summary>
    ''' Exact inverse of ToeModeCaption; an unknown or empty cell throws instead of falling back to
    ''' a default.
    ''' </summary>
    Private Shared Function ToeModeFromCaption(value As String) As BridgeConeDesignToeMode
        If value = "Бетонный упор" Then Return BridgeConeDesignToeMode.ConcreteStop
        If value = "Рисберма" Then Return BridgeConeDesignToeMode.Riprap
        If value = "Упор и рисберма" Then Return BridgeConeDesignToeMode.ConcreteStopAndRiprap
        If value = "Нет" Then Return BridgeConeDesignToeMode.None
        Throw New InvalidOperationException("Не выбран тип конструкции у подошвы.")
    End Function

    ''' <summary>
    ''' Centered is the fallback caption for any value not listed.
    ''' </summary>
    Private Shared Function ToeAlignmentCaption(value As BridgeConeDesignToeBottomAlignment) As String
        Select Case value
            Case BridgeConeDesignToeBottomAlignment.InnerFaceFixed
                Return "Внутренняя грань"
            Case BridgeConeDesignToeBottomAlignment.OuterFaceFixed
                Return "Внешняя грань"
            Case Else
                Return "По центру"
        End Select
    End Function

    ''' <summary>
    ''' Exact inverse of ToeAlignmentCaption; any other text throws.
    ''' </summary>
    Private Shared Function ToeAlignmentFromCaption(value As String) As BridgeConeDesignToeBottomAlignment
        If value = "Внутренняя грань" Then Return BridgeConeDesignToeBottomAlignment.InnerFaceFixed
        If value = "Внешняя грань" Then Return BridgeConeDesignToeBottomAlignment.OuterFaceFixed
        If value = "По центру" Then Return BridgeConeDesignToeBottomAlignment.Centered
        Throw New InvalidOperationException("Не выбрано положение низа бетонного упора.")
    End Function

    ''' <summary>
    ''' Front and any other value use the fallback caption, which also appears inside grid error
    ''' messages.
    ''' </summary>
    Private Shared Function ToeSideCaption(side As BridgeConeDesignToeSide) As String
        Select Case side
            Case BridgeConeDesignToeSide.Left
                Return "слева"
            Case BridgeConeDesignToeSide.Right
                Return "справа"
            Case Else
                Return "по торцевой стороне"
        End Select
    End Function

    ''' <summary>
    ''' Ground combo index 1 is terrain mode. A fixed ground elevation stays editable outside
    ''' terrain mode, or inside it when terrain fallback is allowed.
    ''' </summary>
    Private Sub UpdateGroundControls()
        Dim terrainMode = groundMode.SelectedIndex = 1
        allowTerrainFallbackCheck.Enabled = terrainMode
        groundElevation.Enabled = Not terrainMode OrElse allowTerrainFallbackCheck.Checked
        surfaceReference.Enabled = terrainMode AndAlso Not context.IsStandalone
        toeTerrainConformance.Enabled = terrainMode AndAlso Not context.IsStandalone
        supportSubtraction.Enabled = Not context.IsStandalone
        ' Leaving terrain mode resets terrain conformance to its first item, except during
        ' LoadCone so the stored value is shown.
        If Not terrainMode AndAlso Not loadingControls Then
            toeTerrainConformance.SelectedIndex = 0
        End If
    End Sub

    Private Sub UpdateDimensionControls()
        ' Crest combo index 0 is the manual-dimension mode; the other modes lock the approach and
        ' width fields.
        Dim manualDimensions = crestMode.SelectedIndex = 0
        approachLength.Enabled = manualDimensions
        leftWidth.Enabled = manualDimensions
        rightWidth.Enabled = manualDimensions
        leftWidening.Enabled = manualDimensions
        rightWidening.Enabled = manualDimensions
    End Sub

    ''' <summary>
    ''' Elevation combo indices are 0 manual, 1 wing top, 2 road with cross offsets and 3 road
    ''' profile. Wing-top elevation is kept only when crestMode index 1 is chosen; otherwise it
    ''' falls back to manual. For example, crestMode 0 with elevation index 1 becomes index 0 and
    ''' enables the manual elevation and gradient fields.
    ''' </summary>
    Private Sub UpdateElevationControls()
        Dim crestBySupport = crestMode.SelectedIndex = 1
        Dim wingElevation = crestElevationMode.SelectedIndex = 1
        ' No fallback is forced during loading, so a stored combination is shown as saved.
        If Not loadingControls Then
            If wingElevation AndAlso Not crestBySupport Then
                crestElevationMode.SelectedIndex = 0
                wingElevation = False
            End If
        End If
        Dim manualElevation = crestElevationMode.SelectedIndex = 0
        Dim roadOffsetElevation = crestElevationMode.SelectedIndex = 2
        Dim roadProfileElevation = crestElevationMode.SelectedIndex = 3
        ' Both road-based modes use the road reference and vertical offset, but only the offset
        ' mode uses the left and right cross gradients.
        Dim roadElevation = roadOffsetElevation OrElse roadProfileElevation
        crestElevationMode.Enabled = Not context.IsStandalone
        crestElevation.Enabled = manualElevation
        crestLongitudinalGradient.Enabled = manualElevation
        crestTransverseGradient.Enabled = manualElevation
        supportWingTopOffset.Enabled = wingElevation
        roadReference.Enabled = roadElevation AndAlso Not context.IsStandalone
        roadProfileVerticalOffset.Enabled = roadElevation
        negativeOffsetGradient.Enabled = roadOffsetElevation
        positiveOffsetGradient.Enabled = roadOffsetElevation
    End Sub

    ''' <summary>
    ''' With no separate bottom width, the control is disabled and kept equal to the top width, so
    ''' later reads see a consistent value.
    ''' </summary>
    Private Sub UpdateToeControls()
        toeBottomWidth.Enabled = toeBottomWidthCheck.Checked
        toeBottomAlignment.Enabled = toeBottomWidthCheck.Checked
        If Not toeBottomWidthCheck.Checked Then
            SetValue(toeBottomWidth, CDbl(toeWidth.Value))
        End If
        toeSidesGrid.Enabled = toeBySideCheck.Checked
    End Sub

    ''' <summary>
    ''' Nasadka settings are editable only outside standalone mode with the connection ticked;
    ''' abutmentBerm is editable exactly when they are not.
    ''' </summary>
    Private Sub UpdateNasadkaControls()
        Dim available = Not context.IsStandalone
        nasadkaConnectionEnabled.Enabled = available
        Dim connectionActive = available AndAlso nasadkaConnectionEnabled.Checked
        nasadkaFinishedDrop.Enabled = connectionActive
        nasadkaShelfWidth.Enabled = connectionActive
        nasadkaShelfCrossfall.Enabled = connectionActive
        nasadkaLeftTaperLength.Enabled = connectionActive
        nasadkaRightTaperLength.Enabled = connectionActive
        abutmentBerm.Enabled = Not connectionActive
    End Sub

    Private Sub PreviewTimerTick(sender As Object, e As EventArgs)
        ' Stopping first makes each scheduled preview a single refresh rather than a repeating
        ' one.
        previewTimer.Stop()
        RefreshPreview()
    End Sub

    ''' <summary>
    ''' Builds preview geometry and sets the status line. Outside the standard workflow it commits
    ''' the controls into `working` and validates them, so any input error surfaces here through
    ''' ReportInputError. The detail button stays disabled unless a geometry for the selected cone
    ''' is found.
    ''' </summary>
    Private Sub RefreshPreview()
        previewTimer.Stop()
        coneDetailButton.Enabled = False
        Try
            Dim warning As String
            If context.IsStandardWorkflow Then
                Dim candidate = CreateStandardPreviewCandidate(coneCombo.SelectedIndex)
                If candidate Is Nothing Then
                    ClearPreviewResults()
                    statusLabel.ForeColor = BridgeModernDialogStyle.MutedTextColor
                    ' With no candidate, the message tells apart every cone being disabled from
                    ' missing input for the selected standard cone.
                    statusLabel.Text = If(working.Cones.All(Function(cone) cone IsNot Nothing AndAlso Not cone.Enabled),
                                          "Оба конуса отключены. При построении ранее созданные конусы этого моста будут удалены; настройки сохранятся.",
                                          "Заполните параметры выбранного типового конуса.")
                    Return
                End If
                previewResults = context.PreviewBuilder.Invoke(candidate)
            Else
                CommitControls()
                BridgeConeDesignGeometry.ValidateParameters(working)
                ' The builder receives the result of BridgeConeDesignParameters.Clone rather than
                ' `working` itself.
                previewResults = context.PreviewBuilder.Invoke(BridgeConeDesignParameters.Clone(working))
            End If
            Dim selectedCone = working.Cones(coneCombo.SelectedIndex)
            ' Results are matched to the selected cone by Name, so a cone that yields no result,
            ' such as a disabled one, shows the disabled message below.
            preview.Geometry = previewResults.FirstOrDefault(Function(result) result.Parameters.Name = selectedCone.Name)
            preview.StairGeometry = If(preview.Geometry Is Nothing, Nothing, preview.Geometry.StairGeometries.FirstOrDefault())
            coneDetailButton.Enabled = preview.Geometry IsNot Nothing
            ' A terrain-resolution warning is shown in a highlight colour and placed before the
            ' discretization note.
            warning = If(preview.Geometry Is Nothing OrElse preview.Geometry.TerrainResolution Is Nothing,
                         String.Empty,
                         preview.Geometry.TerrainResolution.Warning)
            statusLabel.ForeColor = If(String.IsNullOrWhiteSpace(warning), BridgeModernDialogStyle.MutedTextColor, Color.FromArgb(180, 83, 9))
            statusLabel.Text = If(preview.Geometry Is Nothing,
                                  "Этот крайний конус отключён.",
                                  If(String.IsNullOrWhiteSpace(warning),
                                     preview.Geometry.DiscretizationNote,
                                     warning & " " & preview.Geometry.DiscretizationNote))
            RefreshResults()
        Catch ex As Exception
            ReportInputError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resets every preview output at once; SchedulePreview uses it so nothing stale stays on
    ''' screen while the timer waits.
    ''' </summary>
    Private Sub ClearPreviewResults()
        previewResults = New List(Of BridgeConeDesignGeometryResult)()
        preview.Geometry = Nothing
        preview.StairGeometry = Nothing
        coneDetailButton.Enabled = False
        resultsGrid.Rows.Clear()
    End Sub

    ''' <summary>
    ''' Refreshes first so the drawing reflects the current controls, and returns if no geometry
    ''' results.
    ''' </summary>
    Private Sub OpenConeDetail(sender As Object, e As EventArgs)
        RefreshPreview()
        Dim geometry = preview.Geometry
        If geometry Is Nothing Then Return
        Dim sheets As IReadOnlyList(Of DrawingCore.SheetDocument) = Nothing
        Dim detailDialog As BridgeConeDetailDialog = Nothing
        ' Once the detail dialog exists, only the dialog is disposed here; the sheets are disposed
        ' directly only when building them succeeded but the dialog was never created.
        Try
            sheets = DrawingCore.BridgeConeDetailRenderer.Build(geometry)
            detailDialog = New BridgeConeDetailDialog("Чертёж выбранного конуса",
                                                      sheets,
                                                      DrawingCore.BridgeConeDetailFileExporter.ConeCsv(geometry),
                                                      geometry.Parameters.Name & "-cone-detail")
            detailDialog.ShowDialog(Me)
        Catch ex As Exception
            ' Drawing or export errors go to the status label in an error colour instead of
            ' propagating out of the click handler.
            statusLabel.ForeColor = Color.FromArgb(185, 28, 28)
            statusLabel.Text = ex.Message
        Finally
            If detailDialog IsNot Nothing Then
                detailDialog.Dispose()
            ElseIf sheets IsNot Nothing Then
                For Each sheet In sheets
                    sheet.Dispose()
                Next
            End If
        End Try
    End Sub

End Class
