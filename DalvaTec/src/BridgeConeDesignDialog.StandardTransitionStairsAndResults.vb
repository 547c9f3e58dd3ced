' Covers the standard-cone mode of the bridge cone design dialog: it opens the road-transition and
' stair sub-editors, turns the per-cone text editor state into numeric cone parameters, and fills
' the results grid from the preview results. Candidates follow one path: CommitStandardControls
' pushes control edits into the editor state, EnsureStandardConeState supplies it,
' MaterializeStandardCone parses it with ParseStandardNumber, and
' BridgeConeDesignGeometry.ValidateParameters checks the clone before it goes to
' context.PreviewBuilder. Sub-editors end with OK, which writes into working and reloads the cone,
' or Retry, which hands a CAD request outward. The methods share working, currentConeIndex, the
' reopen* fields and previewResults.
Option Strict On
Imports System.ComponentModel
Imports System.Globalization
Imports System.Linq
Imports System.Windows.Forms
Imports Newtonsoft.Json
Partial Public NotInheritable Class BridgeConeDesignDialog
    Inherits Form

    ''' <summary>
    ''' Builds a preview candidate, runs the preview builder and looks up the current cone's result
    ''' by Id to use as base geometry for the road transition editor. OK stores the edited
    ''' parameters and reloads the cone. Retry with a request forwards the request, draft and editor
    ''' state. Any exception, including a missing base result, goes to ReportInputError rather than
    ''' propagating.
    ''' </summary>
    Private Sub OpenStandardRoadTransitionEditor(ByVal sender As Object, ByVal e As EventArgs)
        If currentConeIndex < 0 OrElse currentConeIndex >= working.Cones.Count Then Return
        Try
            ' The index is copied once, so every later step, including the closing LoadCone or
            ' publish call, refers to the same cone.
            Dim coneIndex As Integer = currentConeIndex
            Dim currentStandardCone As BridgeConeEndDesignParameters
            Dim previewCandidate = CreateStandardRoadTransitionPreviewCandidate(
                coneIndex,
                Nothing)
            Dim baseResults = context.PreviewBuilder.Invoke(previewCandidate)
            ' The cone is read from the candidate rather than from working, so it carries the same
            ' parameters the base geometry was built from.
            currentStandardCone = previewCandidate.Cones(coneIndex)
            ' The result is matched by Id, not by position. When no result carries this cone's Id,
            ' the throw below lands in the catch and the editor never opens.
            Dim baseResult = baseResults.FirstOrDefault(
                Function(candidate) candidate.Parameters.Id = currentStandardCone.Id)
            If baseResult Is Nothing Then
                Throw New InvalidOperationException(
                    "Не удалось построить базовую геометрию для редактора сопряжения.")
            End If

            ' The preview source bundles the cone, its index and this form. Its Build method is
            ' passed as a delegate, so the transition dialog can request previews through it while
            ' it is open.
            Dim previewSource As New RoadTransitionPreviewBuilder With {.Cone = currentStandardCone, .ConeIndex = coneIndex, .Owner = Me}
            Dim roadTransitionPreview As New BridgeConeStandardRoadTransitionPreviewBuilder(AddressOf previewSource.Build)
            Dim terrainSampler As BridgeConeTerrainSampler = Nothing
            ' The terrain sampler is optional. Without a factory the dialog receives Nothing.
            If context.RoadTransitionTerrainSamplerFactory IsNot Nothing Then
                terrainSampler = context.RoadTransitionTerrainSamplerFactory.Invoke(previewCandidate, currentStandardCone)
            End If
            Using dialog = New BridgeConeStandardRoadTransitionDialog(
                    baseResult,
                    working.Cones(coneIndex).StandardRoadTransition,
                    roadTransitionPreview,
                    terrainSampler)
                dialog.AllowCadPicking = context.AllowRoadTransitionCad
                ' Saved editor state is restored only when it belongs to this same cone, compared
                ' by ordinal Id. State saved for another cone is ignored.
                If reopenRoadTransitionEditorState IsNot Nothing AndAlso
                   String.Equals(
                       working.Cones(coneIndex).Id,
                       reopenRoadTransitionConeId,
                       StringComparison.Ordinal) Then
                    dialog.RestoreEditorState(reopenRoadTransitionEditorState)
                End If
                Dim result = dialog.ShowDialog(Me)
                If result = DialogResult.OK Then
                    ' LoadCone runs after the parameters are stored, so the controls show the
                    ' updated transition.
                    SetCurrentStandardRoadTransition(dialog.Parameters)
                    LoadCone(coneIndex)
                ElseIf result = DialogResult.Retry AndAlso dialog.Request IsNot Nothing Then
                    PublishRoadTransitionCadRequest(
                        coneIndex,
                        dialog.Request,
                        dialog.DraftParameters,
                        dialog.RequestedEditorState)
                End If
            End Using
        Catch ex As Exception
            ReportInputError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Deep-copies through a JSON round trip; Nothing in gives Nothing out.
    ''' ObjectCreationHandling.Replace makes the deserializer replace objects and lists the
    ''' constructor already created instead of adding into them, so default collection items are not
    ''' duplicated in the copy.
    ''' </summary>
    Private Shared Function CloneStandardRoadTransition(
        ByVal source As BridgeConeStandardRoadTransitionParameters) As BridgeConeStandardRoadTransitionParameters
        Return If(
            source Is Nothing,
            Nothing,
            JsonConvert.DeserializeObject(Of BridgeConeStandardRoadTransitionParameters)(
                JsonConvert.SerializeObject(source),
                New JsonSerializerSettings With {.ObjectCreationHandling = ObjectCreationHandling.Replace}))
    End Function

    ''' <summary>
    ''' Ground mode index 1 is treated as the terrain-driven mode. The constant elevation stays
    ''' editable outside that mode, or inside it when terrain fallback is allowed. Surface reference
    ''' and toe conformance need both terrain mode and a non-standalone context. Support subtraction
    ''' depends only on the context.
    ''' </summary>
    Private Sub UpdateStandardGroundControls()
        Dim terrainRequired = groundMode.SelectedIndex = 1
        allowTerrainFallbackCheck.Enabled = terrainRequired
        standardGroundElevation.Enabled = Not terrainRequired OrElse allowTerrainFallbackCheck.Checked
        surfaceReference.Enabled = terrainRequired AndAlso Not context.IsStandalone
        toeTerrainConformance.Enabled = terrainRequired AndAlso Not context.IsStandalone
        supportSubtraction.Enabled = Not context.IsStandalone
        ' Toe conformance resets to its first item only on a user change. The loadingControls
        ' check keeps a stored value from being overwritten while a cone is loaded.
        If Not terrainRequired AndAlso Not loadingControls Then
            toeTerrainConformance.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Pending edits are saved before the row is added, so they are not lost. The new row has blank
    ''' texts, which IsStandardStateBlank and MaterializeStandardCone skip until filled.
    ''' </summary>
    Private Sub AddStandardTier()
        SaveCurrentStandardRawState()
        standardTierRows.Add(New BridgeConeStandardTierEditorRow With {
            .StandardTierHeight = String.Empty,
            .StandardTierFrontSlope = String.Empty
        })
        SchedulePreview()
    End Sub

    ''' <summary>
    ''' Removes the grid's current row from the backing list and then saves the state. The bounds
    ''' check covers a grid row index that has no matching list entry.
    ''' </summary>
    Private Sub RemoveStandardTier()
        If tiersGrid.CurrentRow Is Nothing OrElse standardTierRows Is Nothing Then Return
        Dim tierIndex As Integer = tiersGrid.CurrentRow.Index
        If tierIndex >= 0 AndAlso tierIndex < standardTierRows.Count Then standardTierRows.RemoveAt(tierIndex)
        SaveCurrentStandardRawState()
        SchedulePreview()
    End Sub

    ''' <summary>
    ''' The stair designer gets base geometry built without stairs and edits a JSON copy of the
    ''' cone's stairs, so working changes only on OK or on a placement Retry. A Retry closes this
    ''' form with DialogResult.Retry after recording which cone and stair need placement.
    ''' </summary>
    Private Sub OpenStandardStairDesigner()
        If currentConeIndex < 0 OrElse currentConeIndex >= working.Cones.Count Then Return
        Try
            Dim coneIndex As Integer = currentConeIndex
            Dim standardCandidate = CreateStandardPreviewCandidate(coneIndex)
            ' CreateStandardPreviewCandidate returns Nothing for a disabled or blank cone, and
            ' that becomes this error message.
            If standardCandidate Is Nothing Then Throw New InvalidOperationException("Заполните параметры выбранного типового конуса перед редактированием лестниц.")
            ' Stairs are cleared on every cone of the candidate, so the base geometry contains no
            ' stairs.
            For Each coneParameters In standardCandidate.Cones
                coneParameters.Stairs.Clear()
            Next
            Dim baseResults = context.PreviewBuilder.Invoke(standardCandidate)
            ' The candidate enables only the selected cone, so exactly one result is expected. Any
            ' other count is treated as a failure.
            If baseResults.Count <> 1 Then Throw New InvalidOperationException("Не удалось подготовить базовую геометрию выбранного типового конуса.")
            ' Each draft preview builds a fresh candidate from the current controls, adds the
            ' draft stairs, and takes the first stair geometry of the single result. That result
            ' is read by index 0, relying on the one-result rule above.
            Dim stairPreviewBuilder As New BridgeConeStairPreviewBuilder(Function(draft) context.PreviewBuilder.Invoke(CreateStandardPreviewCandidate(coneIndex).WithDraftStairs(coneIndex, draft))(0).StairGeometries.FirstOrDefault())
            Dim selectedCone = standardCandidate.Cones(coneIndex)
            ' The JSON round trip copies each stair, so edits in the designer do not touch working
            ' until they are accepted.
            selectedCone.Stairs = working.Cones(coneIndex).Stairs.Select(
                Function(item) JsonConvert.DeserializeObject(Of BridgeConeStairDesignParameters)(
                    JsonConvert.SerializeObject(item))).ToList()
            Using dialog = New BridgeConeStairDesignerDialog(selectedCone, baseResults(0), Not context.IsStandalone, stairPreviewBuilder)
                If Not String.IsNullOrWhiteSpace(reopenStairId) Then dialog.SelectStair(reopenStairId)
                Dim result = dialog.ShowDialog(Me)
                If result = DialogResult.OK Then
                    working.Cones(coneIndex).Stairs = dialog.Parameters.Stairs
                    LoadCone(coneIndex)
                ElseIf result = DialogResult.Retry AndAlso dialog.RequestedStairPlacement Then
                    ' The draft stairs are written into working before closing, so they survive
                    ' the CAD placement round trip.
                    working.Cones(coneIndex).Stairs = dialog.DraftParameters.Stairs
                    requestedStairPlacementValue = True
                    requestedStairConeIdValue = working.Cones(coneIndex).Id
                    requestedStairIdValue = dialog.RequestedStairPlacementId
                    ' The candidate enables only this cone. The loop copies each cone's Enabled
                    ' flag back from working, so the draft keeps the user's on/off choices for
                    ' every cone.
                    draftValue = CreateStandardPreviewCandidate(coneIndex)
                    For i = 0 To draftValue.Cones.Count - 1
                        draftValue.Cones(i).Enabled = working.Cones(i).Enabled
                    Next
                    DialogResult = DialogResult.Retry
                    Close()
                End If
            End Using
        Catch ex As Exception
            ReportInputError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Commits control edits first, then clones working with only the chosen cone enabled and
    ''' materialized, and validates the clone. With three cones and coneIndex 1, the clone's Enabled
    ''' flags are False, True, False. Returns Nothing when the chosen cone is disabled or its state
    ''' is blank. An index outside the cone list raises ArgumentOutOfRangeException.
    ''' </summary>
    Friend Function CreateStandardPreviewCandidate(ByVal coneIndex As Integer) As BridgeConeDesignParameters
        CommitStandardControls()
        If coneIndex < 0 OrElse coneIndex >= working.Cones.Count Then
            Throw New ArgumentOutOfRangeException(NameOf(coneIndex))
        End If
        Dim cone = working.Cones(coneIndex)
        Dim state = EnsureStandardConeState(cone)
        If Not cone.Enabled OrElse IsStandardStateBlank(state) Then Return Nothing
        Dim candidate = BridgeConeDesignParameters.Clone(working)
        For i = 0 To candidate.Cones.Count - 1
            candidate.Cones(i).Enabled = i = coneIndex
        Next
        MaterializeStandardCone(candidate.Cones(coneIndex), state)
        BridgeConeDesignGeometry.ValidateParameters(candidate)
        Return candidate
    End Function

    ''' <summary>
    ''' Materializes every cone with a non-blank state into one clone for acceptance. A blank cone
    ''' loses its standard design and reference, and throws if it is enabled.
    ''' </summary>
    Friend Function CreateStandardAcceptCandidate() As BridgeConeDesignParameters
        CommitStandardControls()
        Dim candidate = BridgeConeDesignParameters.Clone(working)
        For i = 0 To candidate.Cones.Count - 1
            Dim state = EnsureStandardConeState(working.Cones(i))
            If IsStandardStateBlank(state) Then
                candidate.Cones(i).StandardDesign = Nothing
                candidate.Cones(i).StandardReference = Nothing
                If candidate.Cones(i).Enabled Then Throw New InvalidOperationException("Заполните параметры типового конуса «" & candidate.Cones(i).Name & "».")
            Else
                Dim materializedCone = candidate.Cones(i)
                ' MaterializeStandardCone assigns fields one after another. A parse failure
                ' partway can leave StandardDesign replaced while later fields are still old, so
                ' these values are snapshotted first.
                Dim previousStandardDesign = materializedCone.StandardDesign
                Dim previousStandardReference = materializedCone.StandardReference
                Dim previousSideExtension = materializedCone.StandardSideExtension
                Dim previousApproachLength = materializedCone.ApproachLength
                Dim previousGroundElevation = materializedCone.GroundElevation
                Dim previousTierOverrides = materializedCone.TierOverrides
                Dim previousNasadkaConnection = materializedCone.NasadkaConnection
                Dim previousCrestPath = materializedCone.CrestPath
                Dim previousSupportSubtractionMode = materializedCone.SupportSubtractionMode
                Try
                    MaterializeStandardCone(materializedCone, state)
                Catch ex As InvalidOperationException When Not materializedCone.Enabled
                    materializedCone.StandardDesign = previousStandardDesign
                    materializedCone.StandardReference = previousStandardReference
                    materializedCone.StandardSideExtension = previousSideExtension
                    materializedCone.ApproachLength = previousApproachLength
                    materializedCone.GroundElevation = previousGroundElevation
                    materializedCone.TierOverrides = previousTierOverrides
                    materializedCone.NasadkaConnection = previousNasadkaConnection
                    materializedCone.CrestPath = previousCrestPath
                    materializedCone.SupportSubtractionMode = previousSupportSubtractionMode
                End Try
            End If
        Next
        BridgeConeDesignGeometry.ValidateParameters(candidate)
        Return candidate
    End Function

    ''' <summary>
    ''' A state counts as blank when it is Nothing, all eleven scalar texts are empty or whitespace,
    ''' and every lower tier row is Nothing or has both texts blank. The side-extension texts and
    ''' flag are not part of this test.
    ''' </summary>
    Private Shared Function IsStandardStateBlank(ByVal state As BridgeConeStandardConeEditorState) As Boolean
        If state Is Nothing Then Return True
        If {state.UpperTierHeight, state.MinimumEmbankmentWidth, state.AbutmentWidth, state.SideSlope, state.UpperFrontSlope,
            state.MinimumProjection, state.ApproachLength, state.AxisX, state.CenterY, state.UpperEarthCrestElevation, state.GroundElevation
           }.Any(Function(value) Not String.IsNullOrWhiteSpace(value)) Then Return False
        Return state.LowerTiers Is Nothing OrElse state.LowerTiers.All(Function(row) row Is Nothing OrElse String.IsNullOrWhiteSpace(row.StandardTierHeight) AndAlso
                                                                                   String.IsNullOrWhiteSpace(row.StandardTierFrontSlope))
    End Function

    ''' <summary>
    ''' Parses the editor texts and writes the numeric parameters onto the cone. It throws
    ''' InvalidOperationException at the first unusable field, naming its caption. An active side
    ''' extension cannot coexist with an enabled road transition. With the extension on,
    ''' ApproachLength is left unchanged instead of parsed.
    ''' </summary>
    Private Sub MaterializeStandardCone(ByVal cone As BridgeConeEndDesignParameters,
                                        ByVal state As BridgeConeStandardConeEditorState)
        Dim sideExtension As BridgeConeStandardSideExtensionParameters = Nothing
        If state.SideExtensionEnabled Then
            If cone.StandardRoadTransition IsNot Nothing AndAlso cone.StandardRoadTransition.Enabled Then
                Throw New InvalidOperationException(
                    "Перед включением продления отключите дорожное сопряжение.")
            End If
            Dim leftExtent = ParseStandardNumber(state.LeftExtent, "Активное продление слева")
            Dim rightExtent = ParseStandardNumber(state.RightExtent, "Активное продление справа")
            Dim leftReserve = ParseStandardNumber(state.LeftReserveLength, "Доступная длина направляющей слева")
            Dim rightReserve = ParseStandardNumber(state.RightReserveLength, "Доступная длина направляющей справа")
            sideExtension = New BridgeConeStandardSideExtensionParameters With {
                .LeftExtent = leftExtent,
                .RightExtent = rightExtent,
                .LeftReserveLength = leftReserve,
                .RightReserveLength = rightReserve
            }
        End If
        Dim standardDesign = New BridgeConeStandardParameters With {
            .UpperTierHeight = ParseStandardNumber(state.UpperTierHeight, "Высота верхнего яруса h'"),
            .MinimumEmbankmentWidth = ParseStandardNumber(state.MinimumEmbankmentWidth, "Минимальная ширина насыпи Pmin"),
            .AbutmentWidth = ParseStandardNumber(state.AbutmentWidth, "Ширина устоя T"),
            .SideSlope = ParseStandardNumber(state.SideSlope, "Боковой откос m"),
            .UpperFrontSlope = ParseStandardNumber(state.UpperFrontSlope, "Торцевой откос n"),
            .MinimumProjection = ParseStandardNumber(state.MinimumProjection, "Минимальная проекция gmin")
        }
        ' The new design's LowerTiers list is cleared before filling, so only rows parsed here end
        ' up in it.
        standardDesign.LowerTiers.Clear()
        ' With no tier list the upper bound is -1 and the loop body never runs.
        For i = 0 To If(state.LowerTiers Is Nothing, -1, state.LowerTiers.Count - 1)
            Dim row = state.LowerTiers(i)
            Dim heightText = If(row Is Nothing, String.Empty, row.StandardTierHeight)
            Dim slopeText = If(row Is Nothing, String.Empty, row.StandardTierFrontSlope)
            ' Fully blank rows are skipped, but captions keep the row's own position. If row 1 is
            ' blank and row 2 has only a height, the error names the front slope of lower tier 2.
            If String.IsNullOrWhiteSpace(heightText) AndAlso String.IsNullOrWhiteSpace(slopeText) Then Continue For
            standardDesign.LowerTiers.Add(New BridgeConeStandardTierParameters With {
                .Height = ParseStandardNumber(heightText, "Высота нижнего яруса " & (i + 1).ToString(CultureInfo.InvariantCulture)),
                .FrontSlope = ParseStandardNumber(slopeText, "Торцевой откос нижнего яруса " & (i + 1).ToString(CultureInfo.InvariantCulture))
            })
        Next
        cone.StandardDesign = standardDesign
        cone.StandardReference = New BridgeConeStandardReferenceParameters With {
            .AxisX = ParseStandardNumber(state.AxisX, "Ось X"),
            .CenterY = ParseStandardNumber(state.CenterY, "Центр Y"),
            .UpperEarthCrestElevation = ParseStandardNumber(state.UpperEarthCrestElevation, "Отметка верхней земляной бровки")
        }
        If Not state.SideExtensionEnabled Then
            cone.ApproachLength = ParseStandardNumber(
                state.ApproachLength,
                "Длина ядра к подходу")
        End If
        cone.StandardSideExtension = sideExtension
        ' The constant elevation is parsed only when it is used: in constant-elevation mode or as
        ' a terrain fallback. Otherwise the stored value stays.
        If cone.GroundMode = BridgeConeDesignGroundMode.ConstantElevation OrElse cone.AllowTerrainFallback Then cone.GroundElevation = ParseStandardNumber(state.GroundElevation, "Постоянная отметка земли")
        cone.TierOverrides.Clear()
        ' In standalone mode, subtraction is forced off, matching the control that
        ' UpdateStandardGroundControls disables.
        If context.IsStandalone Then cone.SupportSubtractionMode = BridgeConeSupportSubtractionMode.NoSubtraction
    End Sub

    ''' <summary>
    ''' Tries the invariant culture first, then the current culture. "2.5" parses directly. "2,5"
    ''' fails the invariant attempt, because NumberStyles.Float has no thousands separator, and is
    ''' then read by a culture that uses a decimal comma. Empty or null text and NaN or infinite
    ''' results all throw, with the caption in the message.
    ''' </summary>
    Private Shared Function ParseStandardNumber(ByVal textValue As String, ByVal caption As String) As Double
        Dim trimmed = If(textValue, String.Empty).Trim()
        Dim value As Double
        If trimmed.Length = 0 OrElse (Not Double.TryParse(trimmed, NumberStyles.Float, CultureInfo.InvariantCulture, value) AndAlso
                                      Not Double.TryParse(trimmed, NumberStyles.Float, CultureInfo.CurrentCulture, value)) OrElse
           Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
            Throw New InvalidOperationException(caption & " должен быть конечным числом.")
        End If
        Return value
    End Function

    ''' <summary>
    ''' The Cone column stays hidden but still holds the cone name for each row. Value is fixed at
    ''' 105 pixels, while Parameter and Scope share the remaining width 60:40. Wrapping with
    ''' all-cells row sizing lets long captions grow rows instead of being cut off.
    ''' </summary>
    Private Sub ConfigureStandardResultsGrid()
        modernStyle.ConfigureGrid(resultsGrid, True)
        resultsGrid.Columns.Clear()
        resultsGrid.Columns.Add("Cone", "Конус")
        resultsGrid.Columns.Add("Parameter", "Расчётный показатель")
        resultsGrid.Columns.Add("Value", "Значение")
        resultsGrid.Columns.Add("Scope", "Область")
        resultsGrid.Columns("Cone").Visible = False
        resultsGrid.Columns("Parameter").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        resultsGrid.Columns("Parameter").FillWeight = 60.0F
        resultsGrid.Columns("Value").Width = 105
        resultsGrid.Columns("Scope").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        resultsGrid.Columns("Scope").FillWeight = 40.0F
        resultsGrid.DefaultCellStyle.WrapMode = DataGridViewTriState.[True]
        resultsGrid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from previewResults and skips results without a standard calculation. Each
    ''' cone gets analytic values, the vertex position, ten rows per tier, then mesh-based volumes
    ''' and areas, protection, toe, riprap and stair quantities.
    ''' </summary>
    Private Sub RefreshStandardResults()
        resultsGrid.Rows.Clear()
        For Each result In previewResults
            Dim calculation = result.StandardCalculation
            If calculation Is Nothing Then
                Continue For
            End If
            AddStandardResult(result.Parameters.Name, "h0", calculation.AxisHeightH0, "аналитика")
            AddStandardResult(result.Parameters.Name, "hm", calculation.IntersectionHeightHm, "аналитика")
            AddStandardResult(result.Parameters.Name, "d", calculation.AxisOffsetD, "аналитика")
            AddStandardResult(result.Parameters.Name, "P", calculation.EmbankmentWidthP, "аналитика")
            AddStandardResult(result.Parameters.Name, "g", calculation.ActualProjectionG, "аналитика")
            resultsGrid.Rows.Add(New Object() {
                result.Parameters.Name,
                "Положение вершины",
                StandardVertexCaption(calculation.VertexCase),
                "аналитика"
            })
            For index = 0 To calculation.Tiers.Count - 1
                Dim tier = calculation.Tiers(index)
                Dim prefix = "Ярус " & (index + 1).ToString(CultureInfo.InvariantCulture) & ": "
                AddStandardResult(result.Parameters.Name, prefix & "H", tier.OuterDepth, "аналитика")
                AddStandardResult(result.Parameters.Name, prefix & "h", tier.InnerDepth, "аналитика")
                AddStandardResult(result.Parameters.Name, prefix & "m", tier.SideSlope, "аналитика")
                AddStandardResult(result.Parameters.Name, prefix & "q", tier.FrontSlope, "аналитика")
                AddStandardResult(result.Parameters.Name, prefix & "K", tier.K, "аналитика")
                AddStandardResult(result.Parameters.Name, prefix & "Delta", tier.Delta, "аналитика")
                AddStandardResult(result.Parameters.Name, prefix & "f", tier.F, "аналитика")
                ' S and V are labelled as a quarter of the cone, unlike the full-mesh totals
                ' further down.
                AddStandardResult(result.Parameters.Name, prefix & "S", tier.SurfaceArea, "1/4 конуса")
                AddStandardResult(result.Parameters.Name, prefix & "V", tier.EarthVolume, "1/4 конуса")
                AddStandardResult(result.Parameters.Name, prefix & "U", tier.OuterArcLength, "аналитика")
            Next
            AddStandardResult(result.Parameters.Name, "Объём земляного тела по сетке", result.EarthworkGrossVolume, "полная геометрическая сетка")
            AddStandardResult(result.Parameters.Name, "Площадь откосов по сетке, м²", result.SlopeArea, "полная геометрическая сетка")
            AddStandardResult(result.Parameters.Name, "Укрепление: оценка S×t, м³", result.ProtectionVolumeEstimate, "оценка по площади полной сетки")
            Dim protectionVolume = result.ProtectionGeometricVolume
            ' When no geometric protection volume exists, the row shows display text in place of a
            ' number. The reason, if any, becomes the cell tooltip.
            If protectionVolume.HasValue Then
                AddStandardResult(result.Parameters.Name, "Укрепление: объём по сетке, м³", protectionVolume.Value, "полная геометрическая сетка")
            Else
                Dim rowIndex = resultsGrid.Rows.Add(New Object() {result.Parameters.Name, "Укрепление: объём по сетке, м³", ProtectionGeometricDisplay(result), "полная геометрическая сетка"})
                Dim protectionReason = ProtectionGeometricReason(result)
                If Not String.IsNullOrWhiteSpace(protectionReason) Then resultsGrid.Rows(rowIndex).Cells("Value").ToolTipText = protectionReason
            End If
            AddStandardResult(result.Parameters.Name, "Бетонный упор, м³", result.ConcreteToeVolume, "полная геометрия")
            AddStandardResult(result.Parameters.Name, "Рисберма, м³", result.RiprapVolume, "полная геометрия")
            AddStandardResult(result.Parameters.Name, "Количество лестниц", result.StairGeometries.Count, "полная геометрия")
            ' Stair concrete is summed per stair through BridgeConeStairQuantities. With no stairs
            ' the sum is 0.
            AddStandardResult(result.Parameters.Name, "Бетон лестниц, м³", result.StairGeometries.Sum(Function(stair) BridgeConeStairQuantities.Calculate(stair).ConcreteVolume), "полная геометрия")
        Next
    End Sub

    Private Sub AddStandardResult(ByVal coneName As String,
                                  ByVal parameterName As String,
                                  ByVal value As Double,
                                  ByVal scope As String)
        ' The "0.########" format gives at most eight decimals, drops trailing zeros and always
        ' uses a dot. 3 shows as "3", 12.50 as "12.5", and 0.123456789 as "0.12345679".
        resultsGrid.Rows.Add(New Object() {
            coneName,
            parameterName,
            value.ToString("0.########", CultureInfo.InvariantCulture),
            scope
        })
    End Sub

    ''' <summary>
    ''' Any value other than Above or Below falls to the Case Else caption.
    ''' </summary>
    Private Shared Function StandardVertexCaption(ByVal value As BridgeConeStandardVertexCase) As String
        Select Case value
            Case BridgeConeStandardVertexCase.Above
                Return "выше"
            Case BridgeConeStandardVertexCase.Below
                Return "ниже"
            Case Else
                Return "совпадает"
        End Select
    End Function

End Class
