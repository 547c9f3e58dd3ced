' Handles the dialog's events, from result display and section navigation through window view
' state, layer and tier editing, and accept or switch, to CSV export. Edits first commit pending
' control input into `working` through `CommitControls`, then change the selected cone's lists,
' and `LoadCone` reloads the controls from the model. The grid and the CSV export both read
' `previewResults`. `DialogShown` restores view state from `context.ViewStatePath` and
' `DialogFormClosed` writes it back, so the stored fields must keep the same meaning in both.
' Input and build failures go to `ReportInputError`, which leaves the dialog open.
Imports System.Text

Partial Public NotInheritable Class BridgeConeDesignDialog
    Inherits Form

    ''' <summary>
    ''' In the standard workflow the standard grid takes over. Otherwise the grid is rebuilt with
    ''' one row per preview result, and the argument order must match the grid's column order.
    ''' Numbers use "0.###" in the current culture, so 12.34567 shows as 12.346 and 5 shows as 5.
    ''' </summary>
    Private Sub RefreshResults()
        If context.IsStandardWorkflow Then
            RefreshStandardResults()
            Return
        End If
        resultsGrid.Rows.Clear()
        For Each item In previewResults
            ' The stair count and the summed stair concrete come from `StairGeometries`.
            ' `Rows.Add` returns the new row's index, which is used below to reach its protection
            ' cell.
            Dim rowIndex = resultsGrid.Rows.Add(
                item.Parameters.Name,
                item.SlopeArea.ToString("0.###"),
                item.EarthworkGrossVolume.ToString("0.###"),
                item.ProtectionVolumeEstimate.ToString("0.###"),
                ProtectionGeometricDisplay(item),
                item.ConcreteToeVolume.ToString("0.###"),
                item.RiprapVolume.ToString("0.###"),
                item.StairGeometries.Count.ToString(Globalization.CultureInfo.InvariantCulture),
                item.StairGeometries.Sum(Function(stair) BridgeConeStairQuantities.Calculate(stair).ConcreteVolume).ToString("0.###"),
                item.EarthworkRemovedVolume.ToString("0.###"),
                item.EarthworkNetVolume.ToString("0.###"),
                item.ConcreteToeRemovedVolume.ToString("0.###"),
                item.ConcreteToeNetVolume.ToString("0.###"),
                item.RiprapRemovedVolume.ToString("0.###"),
                item.RiprapNetVolume.ToString("0.###"))
            ' A tooltip is set only when a reason exists, so rows with a geometric protection
            ' volume carry none.
            Dim protectionReason = ProtectionGeometricReason(item)
            If Not String.IsNullOrEmpty(protectionReason) Then
                resultsGrid.Rows(rowIndex).Cells("ProtectionGeometric").ToolTipText = protectionReason
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each tree node's Tag holds a section key that maps to a tab page through `sectionPages`.
    ''' Nodes without a string Tag, or with an unknown key, leave the current tab unchanged.
    ''' </summary>
    Private Sub SectionNavigationChanged(sender As Object, e As TreeViewEventArgs)
        If e.Node Is Nothing Then
            Return
        End If
        Dim key = TryCast(e.Node.Tag, String)
        Dim page As TabPage = Nothing
        If Not String.IsNullOrWhiteSpace(key) AndAlso sectionPages.TryGetValue(key, page) Then
            tabs.SelectedTab = page
        End If
    End Sub

    ''' <summary>
    ''' Mirrors tab changes back into the tree by taking the first node whose key maps to the
    ''' selected page. The node is assigned only when it differs from the current one, so no
    ''' redundant selection change is raised back into `SectionNavigationChanged`.
    ''' </summary>
    Private Sub SelectedTabChanged(sender As Object, e As EventArgs)
        If tabs.SelectedTab Is Nothing Then
            Return
        End If
        For Each node As TreeNode In sectionNavigation.Nodes
            Dim key = TryCast(node.Tag, String)
            Dim page As TabPage = Nothing
            If Not String.IsNullOrWhiteSpace(key) AndAlso sectionPages.TryGetValue(key, page) AndAlso
                Object.ReferenceEquals(page, tabs.SelectedTab) Then
                If Not Object.ReferenceEquals(sectionNavigation.SelectedNode, node) Then
                    sectionNavigation.SelectedNode = node
                End If
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' When no path is set or loading fails, the dialog keeps its defaults. Each restored part is
    ''' applied only if it is still valid. The end position must be a defined value that matches a
    ''' cone in `working.Cones`. The section node must exist, the preview mode must be 0 to 2, and
    ''' the section role must fall within the combo's items.
    ''' </summary>
    Private Sub DialogShown(sender As Object, e As EventArgs)
        Dim viewState As BridgeConeDesignDialogViewState = Nothing
        If Not String.IsNullOrWhiteSpace(context.ViewStatePath) AndAlso
            BridgeConeDesignDialogViewStateStore.TryLoad(context.ViewStatePath, viewState) Then
            ApplyDialogBounds(viewState)
            If [Enum].IsDefined(GetType(BridgeConeDesignEndPosition), viewState.EndPosition) Then
                Dim coneIndex = working.Cones.FindIndex(Function(item) item.EndPosition = viewState.EndPosition)
                If coneIndex >= 0 Then
                    coneCombo.SelectedIndex = coneIndex
                End If
            End If
            If Not String.IsNullOrWhiteSpace(viewState.SectionKey) Then
                ' The string indexer matches a top-level node's Name, while `DialogFormClosed`
                ' saves the key from the node's Tag. Restoring therefore works for nodes whose
                ' Name equals their Tag.
                Dim sectionNode = sectionNavigation.Nodes(viewState.SectionKey)
                If sectionNode IsNot Nothing Then
                    sectionNavigation.SelectedNode = sectionNode
                End If
            End If
            If viewState.PreviewMode >= 0 AndAlso viewState.PreviewMode <= 2 Then
                SetPreviewMode(viewState.PreviewMode)
            End If
            If [Enum].IsDefined(GetType(BridgeConeDesignSectionRole), viewState.SectionRole) Then
                ' The enum's integer value is used directly as the combo index, so the combo's
                ' items must follow the enum's order.
                Dim index = CType(viewState.SectionRole, Integer)
                If index >= 0 AndAlso index < sectionRole.Items.Count Then
                    sectionRole.SelectedIndex = index
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Screens are tried in order: the saved monitor by device name, then the screen holding the
    ''' form, then the primary screen. The saved size and offset are scaled by the DPI ratio and
    ''' clamped into the working area. For example, 1000×700 saved at 96 DPI and restored at 144 DPI
    ''' gives a ratio of 1.5, so 1500×1050. On a 1920×1040 area the height clamps to 1040, and a
    ''' saved X of 100 becomes 150, below the limit of 1920−1500=420.
    ''' </summary>
    Private Sub ApplyDialogBounds(state As BridgeConeDesignDialogViewState)
        Dim screen = System.Windows.Forms.Screen.AllScreens.FirstOrDefault(Function(item) String.Equals(item.DeviceName, state.MonitorDeviceName, StringComparison.OrdinalIgnoreCase))
        Dim monitorFound = screen IsNot Nothing
        If screen Is Nothing Then
            screen = System.Windows.Forms.Screen.FromControl(Me)
        End If
        If screen Is Nothing Then
            screen = System.Windows.Forms.Screen.PrimaryScreen
        End If
        If screen Is Nothing Then
            Return
        End If

        Dim workingArea = screen.WorkingArea
        ' The minimum size shrinks to leave a 24-pixel margin inside small working areas but never
        ' drops below 1, so the clamps below cannot force a window larger than the screen.
        MinimumSize = New Size(Math.Min(designMinimumSize.Width, Math.Max(1, workingArea.Width - 24)),
                               Math.Min(designMinimumSize.Height, Math.Max(1, workingArea.Height - 24)))
        Dim currentDpi = Math.Max(1, ScreenDpi())
        Dim savedDpi = If(state.SavedDpi > 0, state.SavedDpi, currentDpi)
        Dim dpiRatio = CDbl(currentDpi) / CDbl(savedDpi)
        ' A ratio outside 0.5–4 is treated as an unreliable saved DPI, and the size is kept
        ' unscaled.
        If Double.IsNaN(dpiRatio) OrElse Double.IsInfinity(dpiRatio) OrElse dpiRatio < 0.5 OrElse dpiRatio > 4 Then
            dpiRatio = 1
        End If
        Dim minWidth = Math.Min(Math.Max(1, MinimumSize.Width), workingArea.Width)
        Dim minHeight = Math.Min(Math.Max(1, MinimumSize.Height), workingArea.Height)
        Dim targetWidth = CInt(Math.Max(minWidth, Math.Min(workingArea.Width, state.Width * dpiRatio)))
        Dim targetHeight = CInt(Math.Max(minHeight, Math.Min(workingArea.Height, state.Height * dpiRatio)))
        ' The position is scaled relative to the working area's origin, then limited so the right
        ' and bottom edges stay inside. The outer Max keeps the left and top edges on screen even
        ' when the window fills the area.
        Dim x = CInt(Math.Max(workingArea.Left, Math.Min(workingArea.Right - targetWidth, workingArea.Left + (CDbl(state.BoundsX) - workingArea.Left) * dpiRatio)))
        Dim y = CInt(Math.Max(workingArea.Top, Math.Min(workingArea.Bottom - targetHeight, workingArea.Top + (CDbl(state.BoundsY) - workingArea.Top) * dpiRatio)))
        Dim targetBounds = New Rectangle(x, y, targetWidth, targetHeight)
        ' When the saved monitor is gone or the result lies off the area, the window is centred
        ' using integer division.
        If Not monitorFound OrElse Not workingArea.IntersectsWith(targetBounds) Then
            targetBounds.X = workingArea.Left + Math.Max(0, (workingArea.Width - targetBounds.Width) \ 2)
            targetBounds.Y = workingArea.Top + Math.Max(0, (workingArea.Height - targetBounds.Height) \ 2)
        End If

        ' The state is set to Normal before Bounds so that the bounds apply to the restored
        ' window. Maximizing afterwards keeps those bounds as the restore size.
        WindowState = FormWindowState.Normal
        StartPosition = FormStartPosition.Manual
        Bounds = targetBounds
        If state.Maximized Then
            WindowState = FormWindowState.Maximized
        End If
    End Sub

    ''' <summary>
    ''' Read apart from its callers, so that a WinForms without Control.DeviceDpi (Mono's) still
    ''' compiles them; they read it only when a view-state file is kept.
    ''' </summary>
    Private Function ScreenDpi() As Integer
        Return DeviceDpi
    End Function

    ''' <summary>
    ''' Saving is skipped without a path. When the window is maximized or minimized, `RestoreBounds`
    ''' supplies the normal-state size, and the current Bounds are used if that size is empty.
    ''' `FromRectangle` picks the monitor with the largest overlap, and its device name is what
    ''' `ApplyDialogBounds` searches for.
    ''' </summary>
    Private Sub DialogFormClosed(sender As Object, e As FormClosedEventArgs)
        If String.IsNullOrWhiteSpace(context.ViewStatePath) Then
            Return
        End If
        Dim normalBounds = If(WindowState = FormWindowState.Normal, Bounds, RestoreBounds)
        If normalBounds.Width <= 0 OrElse normalBounds.Height <= 0 Then
            normalBounds = Bounds
        End If
        Dim screen = System.Windows.Forms.Screen.FromRectangle(normalBounds)
        Dim selectedCone As BridgeConeEndDesignParameters = Nothing
        If coneCombo.SelectedIndex >= 0 AndAlso coneCombo.SelectedIndex < working.Cones.Count Then
            selectedCone = working.Cones(coneCombo.SelectedIndex)
        End If
        ' With no selection the key defaults to "geometry". A selected node whose Tag is not a
        ' string yields Nothing, which the `If` in the initializer turns into "geometry" as well.
        Dim sectionKey = If(sectionNavigation.SelectedNode Is Nothing, "geometry", TryCast(sectionNavigation.SelectedNode.Tag, String))
        ' `SavedDpi` is at least 1, which satisfies the loader's positive check. With no valid
        ' cone selected, `EndPosition` defaults to Start.
        Dim viewState = New BridgeConeDesignDialogViewState With {
            .Version = 1,
            .BoundsX = normalBounds.X,
            .BoundsY = normalBounds.Y,
            .Width = normalBounds.Width,
            .Height = normalBounds.Height,
            .SavedDpi = Math.Max(1, ScreenDpi()),
            .MonitorDeviceName = If(screen Is Nothing, String.Empty, screen.DeviceName),
            .Maximized = WindowState = FormWindowState.Maximized,
            .SectionKey = If(sectionKey, "geometry"),
            .EndPosition = If(selectedCone Is Nothing, BridgeConeDesignEndPosition.Start, selectedCone.EndPosition),
            .PreviewMode = preview.ViewMode,
            .SectionRole = preview.SectionRole}
        BridgeConeDesignDialogViewStateStore.TrySave(context.ViewStatePath, viewState)
    End Sub

    ''' <summary>
    ''' The section role selector is enabled only in mode 1. Each mode button's Tag must hold its
    ''' integer mode, and only the button matching the new mode is styled as active.
    ''' </summary>
    Private Sub SetPreviewMode(mode As Integer)
        preview.ViewMode = mode
        sectionRole.Enabled = preview.ViewMode = 1
        For Each item In previewModeButtons
            modernStyle.ConfigureButton(item, CInt(item.Tag) = preview.ViewMode)
        Next
    End Sub

    Private Sub PreviewModeClick(sender As Object, e As EventArgs)
        Dim button = DirectCast(sender, Button)
        SetPreviewMode(CInt(button.Tag))
    End Sub

    ''' <summary>
    ''' Committing first keeps pending control edits, which `LoadCone` would otherwise overwrite
    ''' when it reloads the controls. A failed commit aborts the add.
    ''' </summary>
    Private Sub AddLayer(sender As Object, e As EventArgs)
        If Not TryCommitControls() Then
            Return
        End If
        working.Cones(coneCombo.SelectedIndex).ProtectionLayers.Add(New BridgeConeProtectionLayerParameters())
        LoadCone(coneCombo.SelectedIndex)
    End Sub

    ''' <summary>
    ''' A grid row index is the layer's list index. An index outside the list removes nothing, but
    ''' the cone is still reloaded.
    ''' </summary>
    Private Sub RemoveLayer(sender As Object, e As EventArgs)
        If Not TryCommitControls() OrElse layersGrid.CurrentRow Is Nothing Then
            Return
        End If
        Dim layers = working.Cones(coneCombo.SelectedIndex).ProtectionLayers
        If layersGrid.CurrentRow.Index >= 0 AndAlso layersGrid.CurrentRow.Index < layers.Count Then
            layers.RemoveAt(layersGrid.CurrentRow.Index)
        End If
        LoadCone(coneCombo.SelectedIndex)
    End Sub

    ''' <summary>
    ''' Replaces every existing layer with a fixed pair: a crushed-stone layer followed by a
    ''' concrete layer, each with thickness 0.1.
    ''' </summary>
    Private Sub ApplyM4ProtectionPreset(sender As Object, e As EventArgs)
        If Not TryCommitControls() Then
            Return
        End If
        Dim layers = working.Cones(coneCombo.SelectedIndex).ProtectionLayers
        layers.Clear()
        layers.Add(New BridgeConeProtectionLayerParameters() With {
            .Material = "Щебень М400, фракция 20–40 мм",
            .Thickness = 0.1})
        layers.Add(New BridgeConeProtectionLayerParameters() With {
            .Material = "Монолитный бетон B25 F200 W8",
            .Thickness = 0.1})
        LoadCone(coneCombo.SelectedIndex)
    End Sub

    ''' <summary>
    ''' The flag is raised while the toe controls are filled, so handlers that check
    ''' `loadingControls` treat these changes as loading rather than edits. `Finally` clears it even
    ''' on failure, and a single preview is scheduled at the end.
    ''' </summary>
    Private Sub ApplyM4ToeExample(sender As Object, e As EventArgs)
        If Not TryCommitControls() Then
            Return
        End If
        loadingControls = True
        Try
            SetValue(toeWidth, 0.42)
            toeBottomWidthCheck.Checked = True
            SetValue(toeBottomWidth, 0.5)
            SetValue(toeDepth, 0.6)
            toeBottomAlignment.SelectedIndex = 0
            ' Per-side rows are overwritten only when per-side toe input is on. They receive the
            ' same top width, bottom width and depth, with centred alignment, as formatted text.
            If toeBySideCheck.Checked Then
                For Each row As DataGridViewRow In toeSidesGrid.Rows
                    row.Cells("TopWidth").Value = FormatFinite(0.42)
                    row.Cells("BottomWidth").Value = FormatFinite(0.5)
                    row.Cells("Depth").Value = FormatFinite(0.6)
                    row.Cells("Alignment").Value = ToeAlignmentCaption(BridgeConeDesignToeBottomAlignment.Centered)
                Next
            End If
        Finally
            loadingControls = False
        End Try
        SchedulePreview()
    End Sub

    ''' <summary>
    ''' Only the last tier has its berm fixed at zero. Before a new zero-berm tier is appended, the
    ''' previous last tier takes the berm from `tierBerm` because it now sits between two tiers.
    ''' </summary>
    Private Sub AddTier(sender As Object, e As EventArgs)
        If context.IsStandardWorkflow Then
            AddStandardTier()
            Return
        End If
        If Not TryCommitControls() Then
            Return
        End If
        Dim cone = working.Cones(coneCombo.SelectedIndex)
        If cone.TierOverrides.Count > 0 Then
            cone.TierOverrides(cone.TierOverrides.Count - 1).BermWidthAfter = tierBerm.Value
        End If
        cone.TierOverrides.Add(New BridgeConeTierDesignParameters() With {.BermWidthAfter = 0})
        LoadCone(coneCombo.SelectedIndex)
    End Sub

    ''' <summary>
    ''' Removing the last tier makes its predecessor last, possibly with a nonzero berm.
    ''' `NormalizeLastTierBerm` restores the rule that the last tier's berm is zero.
    ''' </summary>
    Private Sub RemoveTier(sender As Object, e As EventArgs)
        If context.IsStandardWorkflow Then
            RemoveStandardTier()
            Return
        End If
        If Not TryCommitControls() OrElse tiersGrid.CurrentRow Is Nothing Then
            Return
        End If
        Dim tiers = working.Cones(coneCombo.SelectedIndex).TierOverrides
        If tiersGrid.CurrentRow.Index >= 0 AndAlso tiersGrid.CurrentRow.Index < tiers.Count Then
            tiers.RemoveAt(tiersGrid.CurrentRow.Index)
        End If
        NormalizeLastTierBerm(working.Cones(coneCombo.SelectedIndex))
        LoadCone(coneCombo.SelectedIndex)
    End Sub

    ''' <summary>
    ''' Locks the berm cell of the final row, assuming the berm is the last column, because no berm
    ''' follows the top tier.
    ''' </summary>
    Private Sub TierCellBeginEdit(sender As Object, e As DataGridViewCellCancelEventArgs)
        If e.ColumnIndex = tiersGrid.Columns.Count - 1 AndAlso e.RowIndex = tiersGrid.Rows.Count - 1 Then
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' The locked cell gets a grey background and a tooltip explaining that a berm is set only
    ''' between adjacent tiers.
    ''' </summary>
    Private Sub TierCellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If e.ColumnIndex = tiersGrid.Columns.Count - 1 AndAlso e.RowIndex = tiersGrid.Rows.Count - 1 Then
            e.CellStyle.BackColor = Color.FromArgb(238, 241, 245)
            tiersGrid.Rows(e.RowIndex).Cells(e.ColumnIndex).ToolTipText = "Берма задаётся только между соседними ярусами."
        End If
    End Sub

    ''' <summary>
    ''' Safe for a null cone, a null list or an empty list. Otherwise it zeroes the berm after the
    ''' final tier.
    ''' </summary>
    Private Shared Sub NormalizeLastTierBerm(cone As BridgeConeEndDesignParameters)
        If cone IsNot Nothing AndAlso cone.TierOverrides IsNot Nothing AndAlso cone.TierOverrides.Count > 0 Then
            cone.TierOverrides(cone.TierOverrides.Count - 1).BermWidthAfter = 0
        End If
    End Sub

    ''' <summary>
    ''' Ignored while `bindingTargets` is set or the dialog is hidden. The committed model is cloned
    ''' into `draftValue` so the caller can reopen with unsaved edits, and `Retry` marks a switch
    ''' rather than an accept. A failed commit keeps the dialog open and shows the error.
    ''' </summary>
    Private Sub RequestSwitch(request As BridgeDeckDialogRequest)
        If bindingTargets OrElse Not Visible Then
            Return
        End If
        Try
            CommitControls()
            draftValue = BridgeConeDesignParameters.Clone(working)
            requestValue = request
            DialogResult = DialogResult.Retry
            Close()
        Catch ex As Exception
            ReportInputError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The timer is stopped so a scheduled preview cannot run during acceptance. The candidate is
    ''' built, previews are generated through `context.PreviewBuilder`, and each plan is built. Any
    ''' exception stops acceptance before OK is set.
    ''' </summary>
    Private Sub AcceptClick(sender As Object, e As EventArgs)
        Try
            previewTimer.Stop()
            Dim candidate As BridgeConeDesignParameters
            If context.IsStandardWorkflow Then
                candidate = CreateStandardAcceptCandidate()
            Else
                CommitControls()
                BridgeConeDesignGeometry.ValidateParameters(working)
                candidate = BridgeConeDesignParameters.Clone(working)
            End If
            ' This confirmation check runs after candidate creation and validation, so input
            ' errors are reported before the replacement prompt.
            If context.LegacyReplacementRequired AndAlso Not replacementCheck.Checked Then
                Throw New InvalidOperationException(
                    "Подтвердите замену ранее созданных конусов. Существующие конусы будут заменены после проверки нового построения.")
            End If
            previewResults = context.PreviewBuilder.Invoke(candidate)
            ' Null cones are left out of the count. Exactly one preview per enabled cone is
            ' required, and a null list also fails the check.
            Dim enabledConeCount = candidate.Cones.Where(Function(cone) cone IsNot Nothing AndAlso cone.Enabled).Count()
            If previewResults Is Nothing OrElse previewResults.Count <> enabledConeCount Then
                Throw New InvalidOperationException("Число построенных крайних конусов не соответствует числу включённых конусов.")
            End If
            For Each result In previewResults
                BridgeConePlanGeometry.Build(result)
            Next
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            ReportInputError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Turns a commit failure into False after reporting it, so the edit handlers can abort without
    ''' throwing.
    ''' </summary>
    Private Function TryCommitControls() As Boolean
        Try
            CommitControls()
            Return True
        Catch ex As Exception
            ReportInputError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The preview results are cleared with the error, so no quantities from earlier input remain
    ''' on screen next to the red message.
    ''' </summary>
    Private Sub ReportInputError(ex As Exception)
        previewTimer.Stop()
        ClearPreviewResults()
        statusLabel.ForeColor = Color.FromArgb(185, 28, 28)
        statusLabel.Text = ex.Message
    End Sub

    ''' <summary>
    ''' The preview is refreshed synchronously so the export matches the current input. With no
    ''' results, nothing is exported. The file uses semicolon separators, invariant numbers and
    ''' UTF-8 with a byte order mark.
    ''' </summary>
    Private Sub ExportCsv(sender As Object, e As EventArgs)
        previewTimer.Stop()
        RefreshPreview()
        If previewResults.Count = 0 Then
            Return
        End If
        Using dialog As New SaveFileDialog()
            dialog.Filter = "CSV (*.csv)|*.csv"
            dialog.FileName = "bridge-cones.csv"
            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If
            Dim csv = New StringBuilder(
                "Конус;Площадь откосов, м2;Объём насыпи без вычета опоры, м3;Укрепление оценка, м3;" &
                "Упор без вычета, м3;Рисберма без вычета, м3;Лестницы;Бетон лестниц, м3;" &
                "Внутренние перепады;Переходы на площадки;Внешний перепад, м;" &
                "Насыпь вычтено, м3;Насыпь остаток, м3;Упор вычтено, м3;Упор остаток, м3;" &
                "Рисберма вычтено, м3;Рисберма остаток, м3;Укрепление по сетке, м3;" &
                "Причина недоступности объёма укрепления" & vbCrLf)
            ' Each cone row has 19 fields in header order. Its column order differs from the grid,
            ' where the geometric protection volume sits fifth.
            For Each item In previewResults
                csv.AppendLine(String.Join(";",
                    CsvText(item.Parameters.Name),
                    CsvNumber(item.SlopeArea),
                    CsvNumber(item.EarthworkGrossVolume),
                    CsvNumber(item.ProtectionVolumeEstimate),
                    CsvNumber(item.ConcreteToeVolume),
                    CsvNumber(item.RiprapVolume),
                    item.StairGeometries.Count.ToString(Globalization.CultureInfo.InvariantCulture),
                    CsvNumber(item.StairGeometries.Sum(Function(stair) BridgeConeStairQuantities.Calculate(stair).ConcreteVolume)),
                    item.StairGeometries.Sum(Function(stair) stair.Flights.Sum(Function(flight) flight.InternalRiserCount)).ToString(Globalization.CultureInfo.InvariantCulture),
                    item.StairGeometries.Sum(Function(stair) stair.Flights.Sum(Function(flight) flight.LandingTransitionCount)).ToString(Globalization.CultureInfo.InvariantCulture),
                    CsvNumber(item.StairGeometries.Sum(Function(stair) stair.TerminalDrop)),
                    CsvNumber(item.EarthworkRemovedVolume),
                    CsvNumber(item.EarthworkNetVolume),
                    CsvNumber(item.ConcreteToeRemovedVolume),
                    CsvNumber(item.ConcreteToeNetVolume),
                    CsvNumber(item.RiprapRemovedVolume),
                    CsvNumber(item.RiprapNetVolume),
                    ProtectionGeometricCsv(item),
                    CsvText(ProtectionGeometricReason(item))))
                ' Each stair adds a row named "cone · stair" with only the stair concrete, riser,
                ' transition and drop fields filled. The six and eight blanks keep it at 19
                ' fields.
                For Each stair In item.StairGeometries
                    csv.AppendLine(String.Join(";",
                        CsvText(item.Parameters.Name & " · " & stair.Name),
                        "", "", "", "", "", "",
                        CsvNumber(BridgeConeStairQuantities.Calculate(stair).ConcreteVolume),
                        stair.Flights.Sum(Function(flight) flight.InternalRiserCount).ToString(Globalization.CultureInfo.InvariantCulture),
                        stair.Flights.Sum(Function(flight) flight.LandingTransitionCount).ToString(Globalization.CultureInfo.InvariantCulture),
                        CsvNumber(stair.TerminalDrop),
                        "", "", "", "", "", "", "", ""))
                Next
            Next
            ' Only I/O and access errors are caught and shown in the status bar. Other exceptions
            ' propagate out of the handler.
            Try
                System.IO.File.WriteAllText(dialog.FileName, csv.ToString(), New UTF8Encoding(True))
            Catch ex As Exception When TypeOf ex Is System.IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
                statusLabel.ForeColor = Color.FromArgb(185, 28, 28)
                statusLabel.Text = ex.Message
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The invariant culture gives a point decimal separator on every system. For example, 0.1
    ''' becomes "0.1" and 2.0004 becomes "2".
    ''' </summary>
    Private Shared Function CsvNumber(value As Double) As String
        Return value.ToString("0.###", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Shows a dash when there is no protection geometry or it has no geometric volume. The value
    ''' otherwise uses the current culture, like the grid's other cells.
    ''' </summary>
    Private Shared Function ProtectionGeometricDisplay(item As BridgeConeDesignGeometryResult) As String
        If item.ProtectionGeometry Is Nothing OrElse Not item.ProtectionGeometry.HasGeometricVolume Then
            Return "—"
        End If
        Return item.ProtectionGeometry.GeometricVolume.Value.ToString("0.###")
    End Function

    ''' <summary>
    ''' The same check as the grid display, but it yields an empty field instead of a dash so the
    ''' CSV column stays numeric or blank.
    ''' </summary>
    Private Shared Function ProtectionGeometricCsv(item As BridgeConeDesignGeometryResult) As String
        If item.ProtectionGeometry Is Nothing OrElse Not item.ProtectionGeometry.HasGeometricVolume Then
            Return String.Empty
        End If
        Return CsvNumber(item.ProtectionGeometry.GeometricVolume.Value)
    End Function

End Class
