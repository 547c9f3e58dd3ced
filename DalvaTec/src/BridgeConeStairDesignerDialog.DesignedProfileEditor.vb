' Builds and drives the designed-profile tab of the stair designer dialog: it lays out the profile
' editor controls and wires their events, switches the set of editor tabs between designed and
' ordinary stairs, and refills the segment grid, node selector and endpoint fields from the
' current stair and its computed geometry. Plan clicks in designed mode become a stair placement,
' in one click when the profile is anchored to the finished crest and in two clicks otherwise. The
' designedProfileLoading flag is raised around the programmatic refills so that text and selection
' handlers can tell user edits from loading, and methods that may run nested save and restore its
' previous value. Editable layouts are shown one row per segment with the segment Id in the row
' Tag, while automatic profiles are shown as a read-only projection of the compiled profile.
Partial Public NotInheritable Class BridgeConeStairDesignerDialog
    Inherits Form

    ''' <summary>
    ''' Returns False only when designed mode is off or no stair is selected, leaving the point to
    ''' the caller; every other path consumes the point and returns True. The stair is rebuilt from
    ''' the current control values, so unsaved edits in the dialog are carried into the placement.
    ''' </summary>
    Private Function HandleDesignedPlanPoint(point As BridgeConeDesignPoint) As Boolean
        If Not designedModeActive OrElse currentIndex < 0 Then Return False

        Dim current = ReadControls(working.Stairs(currentIndex).Id, False, Nothing)
        ' A finished-crest anchor needs one point only, so the second point argument is Nothing
        ' and the placement completes on this click.
        If current.DesignedProfile.AnchorMode = BridgeConeStairAnchorMode.FinishedCrest Then
            Dim inserted = BridgeConeStairCadPlacement.Apply(current, baseGeometry, point, Nothing)
            ' The placed stair goes through RequirePreview before it replaces the entry in
            ' working.Stairs; LoadStair then runs last so the controls show the placed values
            ' rather than the pre-click ones.
            RequirePreview(inserted)
            working.Stairs(currentIndex) = inserted
            FinishPlanPlacement(True)
            LoadStair(currentIndex)
            Return True
        End If

        ' Free placement takes two clicks: the first is only remembered here, and the status text
        ' asks for the second point, which sets the direction and length of the stair.
        If Not pendingFreePlanStart.HasValue Then
            pendingFreePlanStart = point
            statusLabel.Text = "Укажите вторую точку — направление и длину лестницы."
            Return True
        End If

        ' On the second click the remembered start and this point together define the placement;
        ' the steps after it follow the same store, finish, reload order as the crest case.
        Dim placed = BridgeConeStairCadPlacement.Apply(current, baseGeometry, pendingFreePlanStart.Value, point)
        RequirePreview(placed)
        working.Stairs(currentIndex) = placed
        FinishPlanPlacement(True)
        LoadStair(currentIndex)
        Return True
    End Function

    ''' <summary>
    ''' Sets up the profile grid, combos and buttons, stacks the field groups into a seven-row table
    ''' inside a scrolling panel, and registers every event handler of the tab. Columns, combo items
    ''' and handlers are added unconditionally, so calling it again would add them all a second
    ''' time.
    ''' </summary>
    Private Sub InitializeDesignedProfileEditor()
        modernStyle.ConfigureGrid(designedSegmentGrid, False)
        designedSegmentGrid.AllowUserToAddRows = False
        designedSegmentGrid.AllowUserToDeleteRows = False
        designedSegmentGrid.AllowUserToResizeRows = False
        designedSegmentGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        designedSegmentGrid.MultiSelect = False
        ' The grid is display-only; values are changed through the node, segment and endpoint
        ' fields below it, and a row selection only picks which segment those fields edit.
        designedSegmentGrid.ReadOnly = True
        designedSegmentGrid.RowHeadersVisible = False
        designedSegmentGrid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        designedSegmentGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "Kind", .HeaderText = "Тип", .ReadOnly = True, .AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells})
        designedSegmentGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "Span", .HeaderText = "Диапазон, м", .ReadOnly = True, .AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells})
        designedSegmentGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "Summary", .HeaderText = "Параметры", .ReadOnly = True, .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})

        For Each combo In {designedNodeSelector, designedPropertySourceCombo, designedDisplayPrecisionCombo, designedGenerationModeCombo}
            modernStyle.ConfigureCombo(combo, False)
            combo.DropDownStyle = ComboBoxStyle.DropDownList
        Next
        ' Display precision offers 1 to 4 decimal places with 3 as the default; the items are
        ' boxed Integers, so assigning SelectedItem = 3 selects the matching entry by value.
        designedDisplayPrecisionCombo.Items.AddRange(New Object() {1, 2, 3, 4})
        designedDisplayPrecisionCombo.SelectedItem = 3
        ' Entry order matters: LoadDesignedProfileEditor sets SelectedIndex from CInt of the
        ' stored generation mode, and UpdateAutomaticProfileControlState treats index 1, the
        ' surface-following entry, as the only mode that enables the vertical offset field.
        designedGenerationModeCombo.Items.AddRange(New Object() {
            "Хорда между концами",
            "По готовой поверхности"})
        For Each commandButton In {designedCreateLayoutButton, designedApplyNodeButton, designedApplySegmentButton, designedSplitButton, designedInsertLandingButton, designedMergeButton, designedDeleteButton, designedLandingMaterialPiecesButton, designedFitLandingWidthsButton, designedRoundButton}
            modernStyle.ConfigureButton(commandButton, False)
            commandButton.AutoSize = True
            commandButton.Height = 30
        Next
        ' The endpoint-elevation button gets the same look as the command buttons but lives in the
        ' endpoint group rather than a command row.
        modernStyle.ConfigureButton(designedApplyEndpointElevationsButton, False)
        designedApplyEndpointElevationsButton.AutoSize = True
        designedApplyEndpointElevationsButton.Height = 30

        ' The top row holds the create-layout button, the precision label and combo, and the round
        ' button, wrapping when the tab is narrow.
        Dim commandLine As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .WrapContents = True}
        commandLine.Controls.Add(designedCreateLayoutButton)
        Dim precisionPanel As New FlowLayoutPanel() With {
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .Margin = New Padding(0)}
        precisionPanel.Controls.Add(New Label() With {
            .Text = "Знаки:",
            .AutoSize = True,
            .TextAlign = Drawing.ContentAlignment.MiddleLeft,
            .Margin = New Padding(12, 8, 3, 3)})
        designedDisplayPrecisionCombo.Width = 54
        precisionPanel.Controls.Add(designedDisplayPrecisionCombo)
        commandLine.Controls.Add(precisionPanel)
        commandLine.Controls.Add(designedRoundButton)

        ' Each group is a one-column table that AddCompactProfileField extends one auto-sized row
        ' at a time, so fields appear in call order.
        Dim generationGroup = CompactProfileGroupLayout()
        AddCompactProfileField(generationGroup, "Режим", designedGenerationModeCombo)
        AddCompactProfileField(generationGroup, "Смещение нижней оболочки, м", designedAutomaticVerticalOffsetText)
        Dim endpointGroup = CompactProfileGroupLayout()
        AddCompactProfileField(endpointGroup, "Верхняя отметка прохода, м", designedStartWalkingElevationText)
        AddCompactProfileField(endpointGroup, "Нижняя отметка прохода, м", designedLayoutEndWalkingElevationText)
        ' An empty caption places the button straight into the group row with no label above it.
        AddCompactProfileField(endpointGroup, "", designedApplyEndpointElevationsButton)
        Dim nodeGroup = CompactProfileGroupLayout()
        AddCompactProfileField(nodeGroup, "Узел", designedNodeSelector)
        AddCompactProfileField(nodeGroup, "Положение, м", designedNodeStationText)
        AddCompactProfileField(nodeGroup, "Отметка, м", designedNodeElevationText)
        AddCompactProfileField(nodeGroup, "", designedApplyNodeButton)
        Dim segmentGroup = CompactProfileGroupLayout()
        AddCompactProfileField(segmentGroup, "Число ступеней", designedStepCountText)
        AddCompactProfileField(segmentGroup, "Толщина, м", designedThicknessText)
        ' The caption tells the user that leaving landing width blank means the stair width is
        ' used.
        AddCompactProfileField(segmentGroup, "Ширина площадки, м (пусто — ширина лестницы)", designedLandingWidthText)
        AddCompactProfileField(segmentGroup, "Марка", designedMarkText)
        AddCompactProfileField(segmentGroup, "", designedApplySegmentButton)
        Dim operationGroup = CompactProfileGroupLayout()
        AddCompactProfileField(operationGroup, "Длина площадки, м", designedLandingLengthText)
        AddCompactProfileField(operationGroup, "Толщина площадки, м", designedLandingThicknessText)
        AddCompactProfileField(operationGroup, "Свойства взять из", designedPropertySourceCombo)
        Dim operationButtons As New FlowLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .WrapContents = True}
        operationButtons.Controls.Add(designedSplitButton)
        operationButtons.Controls.Add(designedInsertLandingButton)
        operationButtons.Controls.Add(designedMergeButton)
        operationButtons.Controls.Add(designedDeleteButton)
        operationButtons.Controls.Add(designedLandingMaterialPiecesButton)
        operationButtons.Controls.Add(designedFitLandingWidthsButton)
        AddCompactProfileField(operationGroup, "", operationButtons)

        ' Rows in order: command line, automatic-profile group, segment grid, endpoints, nodes,
        ' segment, operations. Only the grid row has a fixed 178-pixel height; every other row
        ' sizes to its content.
        Dim profileTable As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .ColumnCount = 1,
            .RowCount = 7,
            .Padding = New Padding(8)}
        profileTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        profileTable.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        profileTable.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        profileTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 178.0F))
        profileTable.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        profileTable.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        profileTable.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        profileTable.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        profileTable.Controls.Add(commandLine, 0, 0)
        profileTable.Controls.Add(ProfileGroup("Автоматический профиль", generationGroup), 0, 1)
        profileTable.Controls.Add(designedSegmentGrid, 0, 2)
        profileTable.Controls.Add(ProfileGroup("Концы редактируемого профиля", endpointGroup), 0, 3)
        profileTable.Controls.Add(ProfileGroup("Узлы", nodeGroup), 0, 4)
        profileTable.Controls.Add(ProfileGroup("Участок", segmentGroup), 0, 5)
        profileTable.Controls.Add(ProfileGroup("Операции", operationGroup), 0, 6)

        ' The table is docked to the top and auto-sizes, so its height grows with content and the
        ' panel scrolls vertically.
        Dim scrollHost As New Panel() With {
            .Dock = DockStyle.Fill,
            .AutoScroll = True}
        scrollHost.Controls.Add(profileTable)
        ' Pins the table to the panel's client width minus the vertical scroll bar width, setting
        ' both minimum and maximum so auto-sizing cannot widen it into a horizontal scroll.
        ' Example: client width 400 and a 17-pixel scroll bar give a 383-pixel table. Math.Max
        ' keeps the width at 0 when the panel is narrower than the scroll bar, and a height of 0
        ' leaves the height unconstrained.
        Dim scrollSynchronization As MethodInvoker =
            Sub()
                Dim width = Math.Max(0, scrollHost.ClientSize.Width - SystemInformation.VerticalScrollBarWidth)
                profileTable.MinimumSize = New Size(width, 0)
                profileTable.MaximumSize = New Size(width, 0)
                profileTable.PerformLayout()
            End Sub
        ' The width is resynchronised both on client resize and on each layout pass of the panel,
        ' so showing or hiding the scroll bar also refits the table.
        AddHandler scrollHost.ClientSizeChanged, Sub(sender As Object, ea As EventArgs)
                                                     scrollSynchronization()
                                                 End Sub
        AddHandler scrollHost.Layout, Sub(sender As Object, ea As LayoutEventArgs)
                                          scrollSynchronization()
                                      End Sub

        designedProfilePage.Controls.Add(scrollHost)
        editorTabs.TabPages.Add(designedProfilePage)
        AddHandler designedSegmentGrid.CurrentCellChanged, AddressOf DesignedProfileSegmentSelectionChanged
        AddHandler designedNodeSelector.SelectedIndexChanged, AddressOf DesignedProfileNodeSelectionChanged
        ' A new precision only changes the number format, so the rows are rebuilt with the same
        ' segment selected.
        AddHandler designedDisplayPrecisionCombo.SelectedIndexChanged, Sub() RefreshDesignedSegmentGrid()
        AddHandler designedCreateLayoutButton.Click, AddressOf CreateDesignedLayout
        AddHandler designedApplyEndpointElevationsButton.Click, AddressOf ApplyDesignedEndpointElevations
        AddHandler designedGenerationModeCombo.SelectedIndexChanged, Sub() UpdateAutomaticProfileControlState()
        ' Offset edits refresh the preview only when neither the dialog nor the profile editor is
        ' filling fields, so loading a stair does not trigger a preview.
        AddHandler designedAutomaticVerticalOffsetText.TextChanged, Sub(sender, e)
                                                                        If Not loading AndAlso Not designedProfileLoading Then PreviewTextChanged(sender, e)
                                                                    End Sub
        AddHandler designedApplyNodeButton.Click, AddressOf ApplyDesignedNode
        AddHandler designedApplySegmentButton.Click, AddressOf ApplyDesignedSegment
        AddHandler designedSplitButton.Click, AddressOf SplitDesignedFlight
        AddHandler designedInsertLandingButton.Click, AddressOf InsertDesignedLanding
        ' Text changes made while the profile is loading or while the construction settings
        ' refill the field do not set the flag. Only ClearDesignedProfileFields resets it.
        AddHandler designedLandingThicknessText.TextChanged, Sub()
                                                                 If Not designedProfileLoading AndAlso Not designedLandingThicknessUpdating Then designedLandingThicknessAuthored = True
                                                             End Sub
        AddHandler designedMergeButton.Click, AddressOf MergeDesignedSegments
        AddHandler designedDeleteButton.Click, AddressOf DeleteDesignedLanding
        AddHandler designedLandingMaterialPiecesButton.Click, AddressOf EditDesignedLandingMaterialPieces
        AddHandler designedFitLandingWidthsButton.Click, AddressOf FitDesignedLandingWidths
        AddHandler designedRoundButton.Click, AddressOf RoundDesignedLayout
        ' The side view of the preview raises these requests from its context menu, as the tooltip
        ' below tells the user.
        AddHandler preview.SectionInsertNodeRequested, AddressOf ProfileSectionInsertNodeRequested
        AddHandler preview.SectionInsertLandingRequested, AddressOf ProfileSectionInsertLandingRequested
        AddHandler preview.SectionCreateEditableRequested, AddressOf ProfileSectionCreateEditableRequested
        contentToolTip.SetToolTip(preview,
            "В боковом виде нажмите правой кнопкой для вставки узла или площадки.")
    End Sub


    ''' <summary>
    ''' Returns an empty one-column table at full width with no rows yet; AddCompactProfileField
    ''' adds the rows.
    ''' </summary>
    Private Shared Function CompactProfileGroupLayout() As TableLayoutPanel
        Dim groupLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .ColumnCount = 1}
        groupLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        Return groupLayout
    End Function

    ''' <summary>
    ''' Appends one row at the current RowCount: the first call fills row 0 and leaves RowCount at
    ''' 1. With a caption, the label and the control are nested in a two-row table, label above
    ''' control; without one, the control goes into the row directly. The control's Dock is
    ''' overwritten to Top either way. Callers pass an empty string rather than Nothing because
    ''' caption.Length is read directly.
    ''' </summary>
    Private Shared Sub AddCompactProfileField(layout As TableLayoutPanel, caption As String, control As Control)
        Dim row = layout.RowCount
        layout.RowCount += 1
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        If caption.Length > 0 Then
            Dim container As New TableLayoutPanel() With {
                .Dock = DockStyle.Top,
                .AutoSize = True,
                .ColumnCount = 1}
            container.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
            container.Controls.Add(New Label() With {
                .Text = caption,
                .AutoSize = True,
                .Dock = DockStyle.Fill}, 0, 0)
            control.Dock = DockStyle.Top
            container.Controls.Add(control, 0, 1)
            layout.Controls.Add(container, 0, row)
        Else
            control.Dock = DockStyle.Top
            layout.Controls.Add(control, 0, row)
        End If
    End Sub


    ''' <summary>
    ''' Wraps content in a captioned GroupBox that is docked to the top and shrinks or grows with
    ''' its content.
    ''' </summary>
    Private Shared Function ProfileGroup(caption As String, content As Control) As GroupBox
        Dim group As New GroupBox() With {
            .Text = caption,
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Padding = New Padding(7)}
        group.Controls.Add(content)
        Return group
    End Function

    ''' <summary>
    ''' Rebuilds the tab strip from the same page objects for the designed or the ordinary editor
    ''' and renames the shared pages to fit the mode. The previous tab is kept only when the mode is
    ''' unchanged and that page is still present; otherwise the mode's default page is selected.
    ''' Section navigation is rebuilt last, from the final page set.
    ''' </summary>
    Private Sub ConfigureDesignedEditorTabs(designed As Boolean, wasDesigned As Boolean,
                                            Optional constructionType As BridgeConeStairConstructionType =
                                                BridgeConeStairConstructionType.LegacyMonolithic)
        ' Track tabs by page identity, so reordering and optional
        ' construction/support pages cannot redirect a live dialog to the wrong editor.
        Dim selectedPage = editorTabs.SelectedTab
        editorTabs.SuspendLayout()
        ' Clear only detaches the pages; they stay alive in fields and are re-added below.
        editorTabs.TabPages.Clear()
        If designed Then
            placementPage.Text = "Лестница"
            designedPage.Text = "Размещение"
            designedProfilePage.Text = "Профиль"
            dimensionsPage.Text = "Размеры"
            editorTabs.TabPages.Add(placementPage)
            editorTabs.TabPages.Add(designedPage)
            editorTabs.TabPages.Add(designedProfilePage)
            editorTabs.TabPages.Add(dimensionsPage)
            ' With the default LegacyMonolithic type, and any type other than precast concrete or
            ' steel, the construction and supports pages stay hidden.
            If constructionType = BridgeConeStairConstructionType.PrecastConcrete OrElse
                    constructionType = BridgeConeStairConstructionType.Steel Then
                editorTabs.TabPages.Add(designedConstructionPage)
                editorTabs.TabPages.Add(designedSupportsPage)
            End If
            ' Example: switching an ordinary stair to designed passes wasDesigned False, so the
            ' placement page selected before is dropped and the placement-of-profile page opens
            ' instead.
            If wasDesigned AndAlso selectedPage IsNot Nothing AndAlso editorTabs.TabPages.Contains(selectedPage) Then
                editorTabs.SelectedTab = selectedPage
            Else
                editorTabs.SelectedTab = designedPage
            End If
        Else
            placementPage.Text = "Положение"
            designedPage.Text = "Проектный профиль"
            dimensionsPage.Text = "Размеры"
            editorTabs.TabPages.Add(placementPage)
            editorTabs.TabPages.Add(dimensionsPage)
            editorTabs.TabPages.Add(overridesPage)
            editorTabs.TabPages.Add(assemblyPage)
            If Not wasDesigned AndAlso selectedPage IsNot Nothing AndAlso editorTabs.TabPages.Contains(selectedPage) Then
                editorTabs.SelectedTab = selectedPage
            Else
                editorTabs.SelectedTab = placementPage
            End If
        End If
        ' Suspending layout during the rebuild avoids a relayout for every page added.
        editorTabs.ResumeLayout()
        RebuildSectionNavigation()
    End Sub

    ''' <summary>
    ''' Fully reloads the profile tab for a stair: clears rows, node and source lists and fields,
    ''' then refills them from the layout, restoring the given segment and node selections by Id.
    ''' designedProfileLoading stays True throughout and is reset in Finally even if a load step
    ''' throws.
    ''' </summary>
    Private Sub LoadDesignedProfileEditor(stair As BridgeConeStairDesignParameters,
                                          geometry As BridgeConeStairGeometryResult,
                                          selectedSegmentId As String, selectedNodeId As String)
        ' A pending segment selection restore must be cancelled before the
        ' grid rows are replaced.
        CancelDesignedSegmentSelectionRestore()
        designedProfileLoading = True
        Try
            ' The remembered segment and node Ids are dropped first, so the field loads below
            ' start from no selection unless the restore picks one.
            designedProfileSegmentId = Nothing
            designedProfileNodeId = Nothing
            designedSegmentGrid.Rows.Clear()
            designedNodeSelector.Items.Clear()
            designedPropertySourceCombo.Items.Clear()
            ClearDesignedProfileFields()
            Dim layout As BridgeConeStairDesignedLayoutParameters = Nothing
            If stair IsNot Nothing AndAlso stair.DesignedProfile IsNot Nothing Then
                layout = stair.DesignedProfile.Layout
                designedGenerationModeCombo.SelectedIndex = CInt(stair.DesignedProfile.GenerationMode)
                designedAutomaticVerticalOffsetText.Text = FormatNumber(stair.DesignedProfile.AutomaticVerticalOffset)
            End If
            LoadDesignedEndpointFields(stair, geometry)
            UpdateAutomaticProfileControlState()
            ResetDesignedGridCacheIfNeeded(stair, layout)
            ' A layout can be created only in designed mode and only while the stair has no
            ' editable layout yet.
            designedCreateLayoutButton.Enabled = designedModeActive AndAlso layout Is Nothing
            ' Without an editable layout, only the landing defaults are filled and the profile
            ' buttons are updated with no segment (index -1); this method leaves the grid empty.
            If layout Is Nothing Then
                designedLandingLengthText.Text = If(stair Is Nothing, String.Empty, FormatNumber(stair.MinimumLandingLength))
                ' Because designedProfileLoading is True here, this default thickness does not
                ' mark the landing thickness as authored.
                designedLandingThicknessText.Text = If(stair Is Nothing, String.Empty, FormatNumber(CurrentDesignedLandingThickness(stair)))
                UpdateDesignedProfileButtons(Nothing, -1)
                Return
            End If

            ' Node entries are numbered from 1 and labelled with their station, but are matched by
            ' node Id, not by text.
            For nodeIndex As Integer = 0 To layout.InteriorNodes.Count - 1
                Dim node = layout.InteriorNodes(nodeIndex)
                designedNodeSelector.Items.Add(New DesignedProfileIdentityItem(
                    node.Id, "Узел " & (nodeIndex + 1).ToString(Globalization.CultureInfo.InvariantCulture) &
                    " — " & FormatNumber(node.Station) & " м"))
            Next
            ' Selection is attempted only when at least one interior node exists.
            If designedNodeSelector.Items.Count > 0 Then SelectDesignedIdentity(designedNodeSelector, selectedNodeId, 0)
            ' The grid and node selection are set before LoadDesignedNodeFields and
            ' LoadDesignedSegmentFields run.
            FillDesignedSegmentGrid(stair, geometry, selectedSegmentId)
            LoadDesignedNodeFields()
            LoadDesignedSegmentFields()
        Finally
            designedProfileLoading = False
        End Try
    End Sub

    ''' <summary>
    ''' Empties every profile field and resets each baseline to the same empty text, so fields and
    ''' baselines agree after a clear.
    ''' </summary>
    Private Sub ClearDesignedProfileFields()
        designedNodeStationText.Text = String.Empty
        designedNodeElevationText.Text = String.Empty
        designedStepCountText.Text = String.Empty
        designedThicknessText.Text = String.Empty
        designedLandingWidthText.Text = String.Empty
        designedMarkText.Text = String.Empty
        designedLandingLengthText.Text = String.Empty
        designedLandingThicknessText.Text = String.Empty
        designedStartWalkingElevationText.Text = String.Empty
        designedLayoutEndWalkingElevationText.Text = String.Empty
        designedNodeStationBaseline = String.Empty
        designedNodeElevationBaseline = String.Empty
        designedStepCountBaseline = String.Empty
        designedThicknessBaseline = String.Empty
        designedLandingWidthBaseline = String.Empty
        designedMarkBaseline = String.Empty
        designedStartWalkingElevationBaseline = String.Empty
        designedEndWalkingElevationBaseline = String.Empty
        ' This must stay after the text clears. Clearing designedLandingThicknessText raises its
        ' TextChanged handler, which may set this flag to True.
        designedLandingThicknessAuthored = False
    End Sub

    ''' <summary>
    ''' Fills the two walking-elevation fields by priority: an explicit layout value wins, then the
    ''' resolved profile from geometry, then the stored profile values. Example: stored 10.5,
    ''' resolved 10.62 and no layout value show 10.62; a layout value of 10.7 shows 10.7. The
    ''' loading flag is saved and restored rather than cleared, so a call nested inside
    ''' LoadDesignedProfileEditor leaves the outer load marked as loading.
    ''' </summary>
    Private Sub LoadDesignedEndpointFields(stair As BridgeConeStairDesignParameters,
                                           geometry As BridgeConeStairGeometryResult)
        Dim wasLoading = designedProfileLoading
        designedProfileLoading = True
        Try
            If stair Is Nothing OrElse stair.DesignedProfile Is Nothing Then
                designedStartWalkingElevationText.Text = String.Empty
                designedLayoutEndWalkingElevationText.Text = String.Empty
            Else
                ' Editing starts from the resolved profile so omitted compatibility
                ' walking elevations open as their drawing values rather than as blank.
                Dim startElevation = stair.DesignedProfile.UpperWalkingElevation
                Dim endElevation = stair.DesignedProfile.EndWalkingElevation
                If geometry IsNot Nothing AndAlso geometry.DesignedResolvedProfile IsNot Nothing Then
                    startElevation = geometry.DesignedResolvedProfile.UpperWalkingElevation
                    endElevation = geometry.DesignedResolvedProfile.EndWalkingElevation
                End If
                Dim layout = stair.DesignedProfile.Layout
                If layout IsNot Nothing Then
                    If layout.StartWalkingElevation.HasValue Then startElevation = layout.StartWalkingElevation.Value
                    If layout.EndWalkingElevation.HasValue Then endElevation = layout.EndWalkingElevation.Value
                End If
                designedStartWalkingElevationText.Text = FormatNumber(startElevation)
                designedLayoutEndWalkingElevationText.Text = FormatNumber(endElevation)
            End If
            ' The baselines take the text as formatted, so they compare equal to the untouched
            ' fields.
            designedStartWalkingElevationBaseline = designedStartWalkingElevationText.Text
            designedEndWalkingElevationBaseline = designedLayoutEndWalkingElevationText.Text
        Finally
            designedProfileLoading = wasLoading
        End Try
    End Sub

    ''' <summary>
    ''' Keeps two exclusive control sets: generation mode and offset are editable only while there
    ''' is no editable layout, and the endpoint elevations only once one exists; outside designed
    ''' mode all are disabled. The offset additionally needs the surface-following mode at index 1.
    ''' </summary>
    Private Sub UpdateAutomaticProfileControlState()
        Dim locked = CurrentDesignedLayout() IsNot Nothing
        designedGenerationModeCombo.Enabled = designedModeActive AndAlso Not locked
        designedAutomaticVerticalOffsetText.Enabled =
            designedModeActive AndAlso Not locked AndAlso designedGenerationModeCombo.SelectedIndex = 1
        designedStartWalkingElevationText.Enabled = designedModeActive AndAlso locked
        designedLayoutEndWalkingElevationText.Enabled = designedModeActive AndAlso locked
        designedApplyEndpointElevationsButton.Enabled = designedModeActive AndAlso locked
    End Sub

    ''' <summary>
    ''' Requires stair.DesignedProfile.Layout to be non-null, since it is read without a check. The
    ''' stations list holds one more entry than there are segments: row i spans stations(i) to
    ''' stations(i+1), so stations {0, 3.2, 4.4} give two rows, 0–3.2 and 3.2–4.4. The segment Id
    ''' goes into the row Tag so rows can be matched later by Id. The loading flag is left to the
    ''' callers.
    ''' </summary>
    Private Sub FillDesignedSegmentGrid(stair As BridgeConeStairDesignParameters,
                                        geometry As BridgeConeStairGeometryResult, selectedSegmentId As String)
        designedSegmentGrid.Rows.Clear()
        Dim layout = stair.DesignedProfile.Layout
        Dim stations = DesignedGridStations(stair, geometry)
        Dim precision = DesignedDisplayPrecision()
        For index As Integer = 0 To layout.Segments.Count - 1
            Dim segment = layout.Segments(index)
            Dim kind = If(segment.Kind = BridgeConeStairDesignedSegmentKind.Flight, "Марш", "Площадка")
            Dim span = DisplayNumber(stations(index), precision) & "–" & DisplayNumber(stations(index + 1), precision)
            Dim summary As String
            If segment.Kind = BridgeConeStairDesignedSegmentKind.Flight Then
                summary = "N=" & segment.StepCount.ToString(Globalization.CultureInfo.InvariantCulture) &
                    "; t=" & DisplayNumber(segment.Thickness, precision) & " м"
            Else
                summary = "t=" & DisplayNumber(segment.Thickness, precision) & " м"
            End If
            Dim rowIndex = designedSegmentGrid.Rows.Add(kind, span, summary)
            designedSegmentGrid.Rows(rowIndex).Tag = segment.Id
        Next
        SelectDesignedSegment(selectedSegmentId)
    End Sub

    ''' <summary>
    ''' Rebuilds the grid for the current stair with the current segment kept selected; an
    ''' out-of-range currentIndex or a stair without a designed profile does nothing. Without an
    ''' editable layout the compiled profile of the current geometry is shown instead, and a Nothing
    ''' geometry gives an empty grid. The flag is set to False in Finally rather than restored.
    ''' </summary>
    Private Sub RefreshDesignedSegmentGrid()
        If currentIndex < 0 OrElse currentIndex >= working.Stairs.Count Then Return
        Dim stair = working.Stairs(currentIndex)
        If stair.DesignedProfile Is Nothing Then Return
        If stair.DesignedProfile.Layout Is Nothing Then
            FillDesignedCompiledSegmentGrid(currentDetailGeometry?.DesignedCompiledProfile)
            Return
        End If
        Dim segmentIdentity = CurrentDesignedSegmentId()
        designedProfileLoading = True
        Try
            FillDesignedSegmentGrid(stair, currentDetailGeometry, segmentIdentity)
            RefreshDesignedPropertySourceCaptions()
        Finally
            designedProfileLoading = False
        End Try
    End Sub

    ' Keeps the same grid rows alive while adjusting an editable interval.
    Private Sub RefreshDesignedProfileBuiltGrid(stair As BridgeConeStairDesignParameters,
                                                geometry As BridgeConeStairGeometryResult)
        LoadDesignedEndpointFields(stair, geometry)
        UpdateAutomaticProfileControlState()
        If stair Is Nothing OrElse stair.DesignedProfile Is Nothing Then Return
        If stair.DesignedProfile.Layout Is Nothing Then
            FillDesignedCompiledSegmentGrid(geometry?.DesignedCompiledProfile)
            Return
        End If
        If geometry Is Nothing Then Return
        Dim layout = stair.DesignedProfile.Layout
        Dim stations = DesignedGridStations(stair, geometry)
        ' A differing row count means segments were added or removed, which this in-place update
        ' does not handle, so it returns and leaves the grid as it was.
        If designedSegmentGrid.Rows.Count <> layout.Segments.Count Then Return
        Dim precision = DesignedDisplayPrecision()
        Dim wasLoading = designedProfileLoading
        designedProfileLoading = True
        Try
            For Each row As DataGridViewRow In designedSegmentGrid.Rows
                If row.IsNewRow Then Continue For
                Dim segmentId = TryCast(row.Tag, String)
                Dim index = layout.Segments.FindIndex(Function(s) s.Id = segmentId)
                If index < 0 OrElse index + 1 >= stations.Count Then Continue For
                Dim segment = layout.Segments(index)
                row.Cells(0).Value = If(segment.Kind = BridgeConeStairDesignedSegmentKind.Flight, "Марш", "Площадка")
                row.Cells(1).Value = DisplayNumber(stations(index), precision) & "–" & DisplayNumber(stations(index + 1), precision)
                row.Cells(2).Value = If(segment.Kind = BridgeConeStairDesignedSegmentKind.Flight,
                    "N=" & segment.StepCount.ToString(Globalization.CultureInfo.InvariantCulture) &
                    "; t=" & DisplayNumber(segment.Thickness, precision) & " м",
                    "t=" & DisplayNumber(segment.Thickness, precision) & " м")
            Next
            RefreshDesignedPropertySourceCaptions()
        Finally
            designedProfileLoading = wasLoading
        End Try
    End Sub

    ''' <summary>
    ''' Shows an automatic profile as read-only rows without Tags, and needs at least two nodes. Any
    ''' segment whose node indices are out of order or out of range clears all rows and stops, so a
    ''' partial table is never shown; example: with 3 nodes, a segment from node 1 to node 3 has
    ''' endIndex 3 &gt;= 3 and empties the grid. The endpoint fields take the first and last node
    ''' walking elevations at display precision, with baselines set to match.
    ''' </summary>
    Private Sub FillDesignedCompiledSegmentGrid(compiled As BridgeConeStairCompiledProfile)
        Dim wasLoading = designedProfileLoading
        designedProfileLoading = True
        Try
            ' The rows are projected from an automatic profile; an editable interval
            ' selected from the document must not survive into this read-only view.
            CancelDesignedSegmentSelectionRestore()
            designedProfileSegmentId = Nothing
            designedProfileNodeId = Nothing
            designedNodeSelector.Items.Clear()
            designedPropertySourceCombo.Items.Clear()
            designedSegmentGrid.Rows.Clear()
            If compiled IsNot Nothing AndAlso compiled.Nodes IsNot Nothing AndAlso compiled.Nodes.Count >= 2 AndAlso
               compiled.Segments IsNot Nothing Then
                Dim precision = DesignedDisplayPrecision()
                For Each segment In compiled.Segments
                    Dim startIndex = segment.StartNodeIndex
                    Dim endIndex = segment.EndNodeIndex
                    If startIndex < 0 OrElse endIndex <= startIndex OrElse endIndex >= compiled.Nodes.Count Then
                        designedSegmentGrid.Rows.Clear()
                        Exit For
                    End If
                    Dim kind = If(segment.Kind = BridgeConeStairDesignedSegmentKind.Flight, "Марш", "Площадка")
                    Dim span = DisplayNumber(compiled.Nodes(startIndex).Station, precision) &
                        "–" & DisplayNumber(compiled.Nodes(endIndex).Station, precision)
                    Dim summary = If(segment.Kind = BridgeConeStairDesignedSegmentKind.Flight,
                        "N=" & segment.StepCount.ToString(Globalization.CultureInfo.InvariantCulture) &
                        "; t=" & DisplayNumber(segment.Thickness, precision) & " м",
                        "t=" & DisplayNumber(segment.Thickness, precision) & " м")
                    designedSegmentGrid.Rows.Add(kind, span, summary)
                Next
                designedStartWalkingElevationText.Text = DisplayNumber(compiled.Nodes(0).WalkingElevation, precision)
                designedLayoutEndWalkingElevationText.Text =
                    DisplayNumber(compiled.Nodes(compiled.Nodes.Count - 1).WalkingElevation, precision)
                designedStartWalkingElevationBaseline = designedStartWalkingElevationText.Text
                designedEndWalkingElevationBaseline = designedLayoutEndWalkingElevationText.Text
            End If
            ' No row is left current, so the node and segment field loads that follow see no
            ' selection and show nothing to edit.
            designedSegmentGrid.ClearSelection()
            designedSegmentGrid.CurrentCell = Nothing
            LoadDesignedNodeFields()
            LoadDesignedSegmentFields()
        Finally
            designedProfileLoading = wasLoading
        End Try
    End Sub


    ''' <summary>
    ''' Repopulates the property-source list for the remembered segment only while that segment
    ''' still exists in the layout; otherwise the list is left untouched.
    ''' </summary>
    Private Sub RefreshDesignedPropertySourceCaptions()
        Dim segmentIndex As Integer
        If FindDesignedSegment(designedProfileSegmentId, segmentIndex) Is Nothing Then Return
        PopulateDesignedPropertySources(segmentIndex)
    End Sub

End Class
