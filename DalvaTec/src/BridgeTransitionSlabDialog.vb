' Edits a list of bridge transition slab panels in a Windows Forms dialog, and redraws a plan and
' section preview of the selected panel after each change. The dialog works on a private clone of
' the incoming parameters, and callers only ever receive further clones. Selecting a panel pushes
' its values into the controls while the binding flag is set. User edits flow back through
' CaptureAndPreview into the same panel object, and the preview is rebuilt from a one-panel copy.
' Every action that changes the panel list captures the current editors first, so pending edits
' are not lost. Accepting validates the whole set and builds its geometry before returning OK.
' Switching subobject or structure snapshots a draft and closes with Retry.
Imports System.Globalization

Partial Public NotInheritable Class BridgeTransitionSlabDialog

    ''' <summary>
    ''' Shared helper that styles the form, cards, combos, grid, buttons and footer built in this
    ''' dialog.
    ''' </summary>
    Private ReadOnly modernStyle As New BridgeModernDialogStyle()
    ''' <summary>
    ''' Bridge axis, bridge data and structure objects are kept only to pass to
    ''' BridgeTransitionSlabGeometry.Build for previews and the final check.
    ''' </summary>
    Private ReadOnly axisEntity As Topomatic.Dwg.Entities.DwgEntity
    Private ReadOnly bridge As Bridges
    Private ReadOnly bridgeObjects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement))

    ''' <summary>
    ''' Clone of the caller's parameters that all edits mutate in place; panelList indices line up
    ''' one-to-one with working.Panels.
    ''' </summary>
    Private working As BridgeTransitionSlabParameters
    ''' <summary>
    ''' True while controls are filled from code, so change events do not write half-bound values
    ''' back into the panel or mark fields as edited.
    ''' </summary>
    Private binding As Boolean
    ''' <summary>
    ''' Set while the target combos are repopulated, so RequestSwitch ignores selection events
    ''' raised during that data binding.
    ''' </summary>
    Private bindingTargets As Boolean
    ''' <summary>
    ''' NumericUpDown controls the user changed since the last bind; only these are read back, and
    ''' all others keep the panel's exact stored double.
    ''' </summary>
    Private ReadOnly editedNumbers As New HashSet(Of NumericUpDown)()
    ''' <summary>
    ''' Which switch the user asked for, readable through Request after the dialog closes with
    ''' Retry.
    ''' </summary>
    Private requestValue As BridgeDeckDialogRequest
    ''' <summary>
    ''' Snapshot taken at a switch request; DraftParameters falls back to working when no switch
    ''' happened.
    ''' </summary>
    Private draftValue As BridgeTransitionSlabParameters

    ''' <summary>
    ''' Clones the input so that cancelling leaves the caller's object untouched, builds the layout,
    ''' then selects the first panel, if there is one, and binds it.
    ''' </summary>
    Public Sub New(parameters As BridgeTransitionSlabParameters,
                   bridgeAxis As Topomatic.Dwg.Entities.DwgEntity,
                   bridgeParameters As Bridges,
                   objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)))
        If parameters Is Nothing Then Throw New ArgumentNullException(NameOf(parameters))
        axisEntity = bridgeAxis
        bridge = bridgeParameters
        bridgeObjects = objects
        working = BridgeTransitionSlabParametersStore.Clone(parameters)
        InitializeDialog()
        RefreshPanelList(0)
    End Sub

    Public ReadOnly Property Parameters As BridgeTransitionSlabParameters
        Get
            ' Returns a fresh clone on each read, so callers cannot mutate the dialog's working
            ' copy.
            Return BridgeTransitionSlabParametersStore.Clone(working)
        End Get
    End Property

    Public ReadOnly Property DraftParameters As BridgeTransitionSlabParameters
        Get
            Return BridgeTransitionSlabParametersStore.Clone(If(draftValue, working))
        End Get
    End Property

    Public ReadOnly Property Request As BridgeDeckDialogRequest
        Get
            Return requestValue
        End Get
    End Property

    Public ReadOnly Property RequestedSubobjectId As String
        Get
            ' Reads the ValueMember (Id) of the selected choice, formatted with the invariant
            ' culture.
            Return Convert.ToString(subobjectCombo.SelectedValue, CultureInfo.InvariantCulture)
        End Get
    End Property

    Public ReadOnly Property RequestedStructureId As String
        Get
            Return Convert.ToString(structureCombo.SelectedValue, CultureInfo.InvariantCulture)
        End Get
    End Property

    ''' <summary>
    ''' Replaces the subobject choices. A null sequence becomes an empty list, and an id not found
    ''' in the list falls back to the first item. bindingTargets stays set for the whole rebind,
    ''' even when an exception is thrown.
    ''' </summary>
    Public Sub SetSubobjectChoices(choices As IEnumerable(Of BridgeDeckSubobjectChoice), selectedId As String)
        bindingTargets = True
        Try
            subobjectCombo.DisplayMember = NameOf(BridgeDeckSubobjectChoice.DisplayName)
            subobjectCombo.ValueMember = NameOf(BridgeDeckSubobjectChoice.Id)
            subobjectCombo.DataSource = If(choices, Enumerable.Empty(Of BridgeDeckSubobjectChoice)()).ToList()
            subobjectCombo.SelectedValue = selectedId
            If subobjectCombo.SelectedIndex < 0 AndAlso subobjectCombo.Items.Count > 0 Then subobjectCombo.SelectedIndex = 0
        Finally
            bindingTargets = False
        End Try
    End Sub

    Public Sub SetStructureChoices(choices As IEnumerable(Of BridgeDeckStructureChoice), selectedId As String)
        bindingTargets = True
        Try
            structureCombo.DisplayMember = NameOf(BridgeDeckStructureChoice.DisplayName)
            structureCombo.ValueMember = NameOf(BridgeDeckStructureChoice.Id)
            ' Choices flagged IsNew are filtered out, so only existing structures can be picked
            ' here.
            structureCombo.DataSource = If(choices, Enumerable.Empty(Of BridgeDeckStructureChoice)()).Where(Function(item) Not item.IsNew).ToList()
            structureCombo.SelectedValue = selectedId
            If structureCombo.SelectedIndex < 0 AndAlso structureCombo.Items.Count > 0 Then structureCombo.SelectedIndex = 0
        Finally
            bindingTargets = False
        End Try
    End Sub

    ''' <summary>
    ''' Builds the layout once from the constructor: a top card with target combos, then a split
    ''' between the panel list and the editor, then the footer.
    ''' </summary>
    Private Sub InitializeDialog()
        Text = "Переходные плиты"
        modernStyle.ConfigureForm(Me, New Size(1320, 840), New Size(1040, 680))

        For Each combo In {subobjectCombo, structureCombo, endCombo, anchorCombo, elevationCombo, offsetModeCombo, sectionModeCombo}
            modernStyle.ConfigureCombo(combo, False)
        Next
        ' Item order in these combos must match the enum order, because binding maps an enum value
        ' v to index v - 1 and capture maps it back.
        endCombo.Items.AddRange(New Object() {"Начало моста", "Конец моста"})
        anchorCombo.Items.AddRange(New Object() {"Автоматически по верхней грани зуба", "Вручную от конца оси"})
        elevationCombo.Items.AddRange(New Object() {"Относительно отметки опирания", "Абсолютные отметки"})
        offsetModeCombo.Items.AddRange(New Object() {"Нормализованное 0…1", "Смещение от левого края, м"})
        ' The selected index of this combo is passed as the section mode to
        ' sectionPreview.SetGeometry, so its three items are positional.
        sectionModeCombo.Items.AddRange(New Object() {"Продольное по выбранной точке", "Поперечное у опоры", "Поперечное на дальнем торце"})
        sectionModeCombo.SelectedIndex = 0

        ConfigureProfileGrid()

        Dim topCard As Panel = modernStyle.CreateCard(10)
        Dim topGrid As TableLayoutPanel = MakeTable(4, 1)
        topGrid.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        topGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        topGrid.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        topGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        topGrid.Controls.Add(Caption("Подобъект"), 0, 0)
        topGrid.Controls.Add(subobjectCombo, 1, 0)
        topGrid.Controls.Add(Caption("Сооружение"), 2, 0)
        topGrid.Controls.Add(structureCombo, 3, 0)
        subobjectCombo.Dock = DockStyle.Fill
        structureCombo.Dock = DockStyle.Fill
        topCard.Controls.Add(topGrid)

        ' Size is assigned before SplitterDistance and the minimum sizes. A SplitContainer with
        ' its small default size would reject a Panel2MinSize of 680 as out of range.
        Dim split As New SplitContainer() With {
            .Dock = DockStyle.Fill,
            .Size = New Size(1000, 600),
            .SplitterDistance = 235,
            .Panel1MinSize = 210,
            .Panel2MinSize = 680
        }
        split.Panel1.Controls.Add(CreatePanelListCard())
        split.Panel2.Controls.Add(CreateEditor())

        Dim body As TableLayoutPanel = MakeTable(1, 2)
        body.Padding = New Padding(18, 12, 18, 12)
        body.RowStyles.Add(New RowStyle(SizeType.Absolute, 54.0F))
        body.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        body.Controls.Add(topCard, 0, 0)
        body.Controls.Add(split, 0, 1)

        ' The footer's accept button runs AcceptDialog, which decides whether the form closes with
        ' OK.
        Dim footer As FlowLayoutPanel = modernStyle.CreateFooter("Построить и сохранить", AddressOf AcceptDialog, Me, True)
        Controls.Add(modernStyle.CreateRoot(modernStyle.CreateHeader("Переходные плиты", "Отдельные плиты в начале и конце моста с точным поперечным профилем и опиранием."), body, footer))

        AddHandler panelList.SelectedIndexChanged, AddressOf PanelSelectionChanged
        ' Changing subobject or structure does not edit here; it closes the dialog with a Retry
        ' result carrying the draft and the request.
        AddHandler subobjectCombo.SelectionChangeCommitted, Sub() RequestSwitch(BridgeDeckDialogRequest.SwitchSubobject)
        AddHandler structureCombo.SelectionChangeCommitted, Sub() RequestSwitch(BridgeDeckDialogRequest.SwitchStructure)
        AddHandler sectionModeCombo.SelectedIndexChanged, Sub() UpdatePreview()
        AddHandler sectionIndex.ValueChanged, Sub() UpdatePreview()
        AddHandler profileGrid.CellValueChanged, Sub() CaptureAndPreview()
        ' Commits the cell as soon as it turns dirty, so CellValueChanged, and with it capture and
        ' preview, fires without waiting for the user to leave the cell.
        AddHandler profileGrid.CurrentCellDirtyStateChanged, Sub()
                                                                  If profileGrid.IsCurrentCellDirty Then
                                                                      profileGrid.CommitEdit(DataGridViewDataErrorContexts.Commit)
                                                                  End If
                                                              End Sub
    End Sub

    ''' <summary>
    ''' Left card: a caption, the panel list filling the middle row, and Add, Copy and Delete
    ''' buttons in a wrapping bottom row.
    ''' </summary>
    Private Function CreatePanelListCard() As Control
        Dim card As Panel = modernStyle.CreateCard(10)
        Dim grid As TableLayoutPanel = MakeTable(1, 3)
        grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 32.0F))
        grid.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 78.0F))
        grid.Controls.Add(Caption("Плиты начала и конца"), 0, 0)
        panelList.Dock = DockStyle.Fill
        panelList.BorderStyle = BorderStyle.FixedSingle
        grid.Controls.Add(panelList, 0, 1)
        Dim actions As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = True}
        actions.Controls.Add(Secondary("Добавить", AddressOf AddPanel, 70))
        actions.Controls.Add(Secondary("Копия", AddressOf ClonePanel, 65))
        actions.Controls.Add(Secondary("Удалить", AddressOf DeletePanel, 70))
        grid.Controls.Add(actions, 0, 2)
        card.Controls.Add(grid)
        Return card
    End Function

    ''' <summary>
    ''' Right side: settings tabs over the preview card in a 58/42 height split.
    ''' </summary>
    Private Function CreateEditor() As Control
        Dim grid As TableLayoutPanel = MakeTable(1, 2)
        grid.RowStyles.Add(New RowStyle(SizeType.Percent, 58.0F))
        grid.RowStyles.Add(New RowStyle(SizeType.Percent, 42.0F))
        Dim tabs As New TabControl() With {.Dock = DockStyle.Fill, .Name = "TransitionSettingsTabs"}
        tabs.TabPages.Add(CreateBasicTab())
        tabs.TabPages.Add(CreateProfileTab())
        ' Opens on the second tab, the cross-section profile, rather than the basic parameters.
        tabs.SelectedIndex = 1
        grid.Controls.Add(tabs, 0, 0)
        grid.Controls.Add(CreatePreviewCard(), 0, 1)
        Return grid
    End Function

    Private Function CreateBasicTab() As TabPage
        Dim page As New TabPage("Основные параметры") With {.BackColor = BridgeModernDialogStyle.CardColor, .AutoScroll = True}
        ' Twelve rows in four columns of caption, editor, caption and editor; caption columns
        ' autosize, and editor columns share the width equally.
        Dim grid As TableLayoutPanel = MakeTable(4, 12)
        grid.AutoScroll = True
        grid.Padding = New Padding(12)
        For index = 0 To 3
            grid.ColumnStyles.Add(New ColumnStyle(If(index Mod 2 = 0, SizeType.AutoSize, SizeType.Percent), If(index Mod 2 = 0, 0.0F, 50.0F)))
        Next
        AddField(grid, 0, "Наименование", nameText, "Конец моста", endCombo)
        AddField(grid, 1, "Привязка", anchorCombo, "Отметки профиля", elevationCombo)
        AddField(grid, 2, "Ширина, м", widthValue, "Поперечное смещение, м", transverseValue)
        AddField(grid, 3, "Зазор от зуба, мм", gapValue, "Косина, °", skewValue)
        AddField(grid, 4, "Длина слева, м", leftLengthValue, "Длина справа, м", rightLengthValue)
        ' This row has only one field; an empty caption and a blank Label fill the right-hand pair
        ' of cells.
        AddField(grid, 5, "Ручное смещение наружу, м", manualStationValue, "", New Label())
        AddField(grid, 6, "Ручная отметка низа слева, м", manualBottomLeftValue, "Справа, м", manualBottomRightValue)
        grid.Controls.Add(enabledCheck, 1, 7)
        enabledCheck.Dock = DockStyle.Fill
        grid.SetColumnSpan(enabledCheck, 3)
        grid.Controls.Add(beddingCheck, 1, 8)
        grid.Controls.Add(Caption("Толщина подготовки, м"), 2, 8)
        grid.Controls.Add(beddingThicknessValue, 3, 8)
        grid.Controls.Add(sleeperCheck, 1, 9)
        grid.Controls.Add(Caption("Расстояние до лежня, м"), 2, 9)
        grid.Controls.Add(sleeperDistanceValue, 3, 9)
        AddField(grid, 10, "Ширина лежня, м", sleeperWidthValue, "Высота лежня, м", sleeperHeightValue)
        Dim hint As New Label() With {.Dock = DockStyle.Fill, .AutoSize = True, .ForeColor = BridgeModernDialogStyle.MutedTextColor,
            .Text = "При автоматической привязке низ плиты опирается на верх зуба. Подготовка располагается под плитой, лежень — под подготовкой."}
        grid.Controls.Add(hint, 0, 11)
        grid.SetColumnSpan(hint, 4)
        page.Controls.Add(grid)
        ' Wiring walks the finished grid, so it covers every editor placed on this tab but not the
        ' profile tab or the top combos.
        WireBasicEvents(grid)
        Return page
    End Function

    Private Function CreateProfileTab() As TabPage
        Dim page As New TabPage("Поперечный профиль") With {.BackColor = BridgeModernDialogStyle.CardColor}
        Dim grid As TableLayoutPanel = MakeTable(1, 3)
        grid.Padding = New Padding(10)
        grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 42.0F))
        grid.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 42.0F))
        Dim header As TableLayoutPanel = MakeTable(2, 1)
        header.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        header.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        header.Controls.Add(Caption("Координата профиля"), 0, 0)
        header.Controls.Add(offsetModeCombo, 1, 0)
        offsetModeCombo.Dock = DockStyle.Fill
        grid.Controls.Add(header, 0, 0)
        grid.Controls.Add(profileGrid, 0, 1)
        Dim actions As New FlowLayoutPanel() With {.Dock = DockStyle.Fill}
        actions.Controls.Add(Secondary("Добавить перелом", AddressOf AddProfilePoint, 135))
        actions.Controls.Add(Secondary("Удалить точку", AddressOf DeleteProfilePoint, 120))
        actions.Controls.Add(Secondary("Профиль по краям", AddressOf GenerateEdgeProfile, 140))
        grid.Controls.Add(actions, 0, 2)
        page.Controls.Add(grid)
        ' The offset mode combo lives on the profile tab, outside WireBasicEvents, so it is wired
        ' here by hand.
        AddHandler offsetModeCombo.SelectionChangeCommitted, Sub() CaptureAndPreview()
        Return page
    End Function

    ''' <summary>
    ''' Preview card: the section mode and 1-based point selector sit above side-by-side plan and
    ''' section views.
    ''' </summary>
    Private Function CreatePreviewCard() As Control
        Dim card As Panel = modernStyle.CreateCard(8)
        Dim grid As TableLayoutPanel = MakeTable(1, 2)
        grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 38.0F))
        grid.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        Dim modeGrid As TableLayoutPanel = MakeTable(4, 1)
        modeGrid.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        modeGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        modeGrid.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        modeGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 70.0F))
        modeGrid.Controls.Add(Caption("Сечение"), 0, 0)
        modeGrid.Controls.Add(sectionModeCombo, 1, 0)
        modeGrid.Controls.Add(Caption("Точка"), 2, 0)
        modeGrid.Controls.Add(sectionIndex, 3, 0)
        sectionModeCombo.Dock = DockStyle.Fill
        grid.Controls.Add(modeGrid, 0, 0)
        Dim previews As TableLayoutPanel = MakeTable(2, 1)
        previews.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        previews.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        planPreview.Dock = DockStyle.Fill
        sectionPreview.Dock = DockStyle.Fill
        previews.Controls.Add(planPreview, 0, 0)
        previews.Controls.Add(sectionPreview, 1, 0)
        grid.Controls.Add(previews, 0, 1)
        card.Controls.Add(grid)
        Return card
    End Function

    ''' <summary>
    ''' The five columns are read by position in CaptureSelectedPanel and AddProfilePoint as offset,
    ''' top near, top far, bottom near and bottom far, so their order matters.
    ''' </summary>
    Private Sub ConfigureProfileGrid()
        modernStyle.ConfigureGrid(profileGrid, False)
        profileGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        profileGrid.Columns.Add("Offset", "Координата, 0…1 или м")
        profileGrid.Columns.Add("TopNear", "Верх у опоры, м")
        profileGrid.Columns.Add("TopFar", "Верх вдали, м")
        profileGrid.Columns.Add("BottomNear", "Низ у опоры, м")
        profileGrid.Columns.Add("BottomFar", "Низ вдали, м")
    End Sub

    ''' <summary>
    ''' Hooks every NumericUpDown, CheckBox, TextBox and ComboBox under the owner, nested ones
    ''' included, to capture and preview.
    ''' </summary>
    Private Sub WireBasicEvents(owner As Control)
        For Each control In EnumerateControls(owner)
            If TypeOf control Is NumericUpDown Then
                AddHandler DirectCast(control, NumericUpDown).ValueChanged, Sub(sender, e)
                                                                                ' A numeric field counts as edited only when the
                                                                                ' user changed it. Values set during binding must
                                                                                ' not be marked, or ReadNumber would replace exact
                                                                                ' stored doubles with Decimal round trips.
                                                                                If Not binding Then editedNumbers.Add(DirectCast(sender, NumericUpDown))
                                                                                CaptureAndPreview()
                                                                            End Sub
            End If
            ' ComboBoxes use SelectionChangeCommitted, which is raised for user choices and not
            ' for SelectedIndex set from code.
            If TypeOf control Is CheckBox Then AddHandler DirectCast(control, CheckBox).CheckedChanged, Sub() CaptureAndPreview()
            If TypeOf control Is TextBox Then AddHandler DirectCast(control, TextBox).TextChanged, Sub() CaptureAndPreview()
            If TypeOf control Is ComboBox Then AddHandler DirectCast(control, ComboBox).SelectionChangeCommitted, Sub() CaptureAndPreview()
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the list from working.Panels and clamps the requested index into range; for
    ''' example, a request of 5 with three panels selects index 2. The clamp is skipped when the
    ''' list is empty, so nothing is selected.
    ''' </summary>
    Private Sub RefreshPanelList(selectedIndex As Integer)
        ' Binding suppresses PanelSelectionChanged while items are replaced, and the single
        ' explicit bind below then runs exactly once.
        binding = True
        Try
            panelList.Items.Clear()
            For Each panel In working.Panels
                panelList.Items.Add(New PanelListItem(panel))
            Next
            If panelList.Items.Count > 0 Then panelList.SelectedIndex = Math.Max(0, Math.Min(selectedIndex, panelList.Items.Count - 1))
        Finally
            binding = False
        End Try
        BindSelectedPanel()
    End Sub

    Private Sub PanelSelectionChanged(sender As Object, e As EventArgs)
        If Not binding Then BindSelectedPanel()
    End Sub

    ''' <summary>
    ''' Pushes the selected panel into every editor. editedNumbers is cleared first, so edits from a
    ''' previously selected panel never leak into this one.
    ''' </summary>
    Private Sub BindSelectedPanel()
        Dim panel = SelectedPanel()
        editedNumbers.Clear()
        binding = True
        Try
            ' Returning inside Try still runs Finally, so binding is reset even when there is no
            ' selection.
            If panel Is Nothing Then Return
            enabledCheck.Checked = panel.Enabled
            nameText.Text = panel.Name
            ' Enums are 1-based relative to the combos; an EndPosition value of 1 selects the
            ' first item.
            endCombo.SelectedIndex = CInt(panel.EndPosition) - 1
            anchorCombo.SelectedIndex = CInt(panel.AnchorMode) - 1
            elevationCombo.SelectedIndex = CInt(panel.ElevationMode) - 1
            offsetModeCombo.SelectedIndex = CInt(panel.ProfileOffsetMode) - 1
            SetNumber(widthValue, panel.Width)
            SetNumber(transverseValue, panel.TransverseOffset)
            ' Gap is stored in metres but edited in millimetres; 0.02 m shows as 20.
            SetNumber(gapValue, panel.Gap * 1000.0#)
            SetNumber(skewValue, panel.SkewDegrees)
            SetNumber(leftLengthValue, panel.LeftLength)
            SetNumber(rightLengthValue, panel.RightLength)
            SetNumber(manualStationValue, panel.ManualStationOffset)
            SetNumber(manualBottomLeftValue, panel.ManualNearBottomLeft)
            SetNumber(manualBottomRightValue, panel.ManualNearBottomRight)
            beddingCheck.Checked = panel.BeddingEnabled
            SetNumber(beddingThicknessValue, panel.BeddingThickness)
            sleeperCheck.Checked = panel.SleeperEnabled
            SetNumber(sleeperDistanceValue, panel.SleeperDistance)
            SetNumber(sleeperWidthValue, panel.SleeperWidth)
            SetNumber(sleeperHeightValue, panel.SleeperHeight)
            profileGrid.Rows.Clear()
            For Each point In panel.ProfilePoints
                ' Cells hold round-trip text in the current culture, which ParseCell reads back to
                ' the same double.
                profileGrid.Rows.Add(FormatNumber(point.Offset), FormatNumber(point.TopNear), FormatNumber(point.TopFar), FormatNumber(point.BottomNear), FormatNumber(point.BottomFar))
            Next
            ' The point selector is 1-based and never drops below 1, even for an empty profile.
            ' The value is clamped when the profile has shrunk below it.
            sectionIndex.Maximum = Math.Max(1, panel.ProfilePoints.Count)
            If sectionIndex.Value > sectionIndex.Maximum Then sectionIndex.Value = sectionIndex.Maximum
            UpdateEnabledState(panel)
        Finally
            binding = False
        End Try
        UpdatePreview()
    End Sub

    ''' <summary>
    ''' Any exception from capture, such as a bad profile cell, is shown in both preview panes
    ''' instead of a message box, so typing can continue.
    ''' </summary>
    Private Sub CaptureAndPreview()
        If binding Then Return
        Try
            CaptureSelectedPanel()
            RefreshSelectedCaption()
            UpdatePreview()
        Catch ex As Exception
            planPreview.SetError(ex.Message)
            sectionPreview.SetError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the editors back into the selected panel object in place. Unedited numbers keep their
    ''' stored values through ReadNumber. The profile list is rebuilt from every grid row and throws
    ''' on the first unparseable cell.
    ''' </summary>
    Private Sub CaptureSelectedPanel()
        Dim panel = SelectedPanel()
        If panel Is Nothing Then Return
        panel.Enabled = enabledCheck.Checked
        panel.Name = nameText.Text.Trim()
        panel.EndPosition = CType(endCombo.SelectedIndex + 1, BridgeTransitionSlabEndPosition)
        panel.AnchorMode = CType(anchorCombo.SelectedIndex + 1, BridgeTransitionSlabAnchorMode)
        panel.ElevationMode = CType(elevationCombo.SelectedIndex + 1, BridgeTransitionSlabElevationMode)
        panel.ProfileOffsetMode = CType(offsetModeCombo.SelectedIndex + 1, BridgeTransitionSlabProfileOffsetMode)
        panel.Width = ReadNumber(widthValue, panel.Width)
        panel.TransverseOffset = ReadNumber(transverseValue, panel.TransverseOffset)
        ' Gap converts mm back to metres only when edited; entering 35 stores 0.035. An unedited
        ' Gap is never recomputed from the rounded display.
        If editedNumbers.Contains(gapValue) Then
            panel.Gap = Convert.ToDouble(gapValue.Value) / 1000.0#
        End If
        panel.SkewDegrees = ReadNumber(skewValue, panel.SkewDegrees)
        panel.LeftLength = ReadNumber(leftLengthValue, panel.LeftLength)
        panel.RightLength = ReadNumber(rightLengthValue, panel.RightLength)
        panel.ManualStationOffset = ReadNumber(manualStationValue, panel.ManualStationOffset)
        panel.ManualNearBottomLeft = ReadNumber(manualBottomLeftValue, panel.ManualNearBottomLeft)
        panel.ManualNearBottomRight = ReadNumber(manualBottomRightValue, panel.ManualNearBottomRight)
        panel.BeddingEnabled = beddingCheck.Checked
        panel.BeddingThickness = ReadNumber(beddingThicknessValue, panel.BeddingThickness)
        panel.SleeperEnabled = sleeperCheck.Checked
        panel.SleeperDistance = ReadNumber(sleeperDistanceValue, panel.SleeperDistance)
        panel.SleeperWidth = ReadNumber(sleeperWidthValue, panel.SleeperWidth)
        panel.SleeperHeight = ReadNumber(sleeperHeightValue, panel.SleeperHeight)
        Dim points As New List(Of BridgeTransitionSlabProfilePoint)
        For Each row As DataGridViewRow In profileGrid.Rows
            points.Add(New BridgeTransitionSlabProfilePoint(ParseCell(row.Cells(0)), ParseCell(row.Cells(1)), ParseCell(row.Cells(2)), ParseCell(row.Cells(3)), ParseCell(row.Cells(4))))
        Next
        panel.ProfilePoints = points
        ' Refreshes which inputs are enabled now that the anchor and checkbox values may have
        ' changed.
        UpdateEnabledState(panel)
    End Sub

    ''' <summary>
    ''' Manual station and bottom elevations are enabled only for ManualAxis anchoring. Bedding
    ''' thickness and the three sleeper sizes follow their checkboxes.
    ''' </summary>
    Private Sub UpdateEnabledState(panel As BridgeTransitionSlabPanelParameters)
        Dim manual = panel.AnchorMode = BridgeTransitionSlabAnchorMode.ManualAxis
        manualStationValue.Enabled = manual
        manualBottomLeftValue.Enabled = manual
        manualBottomRightValue.Enabled = manual
        beddingThicknessValue.Enabled = panel.BeddingEnabled
        sleeperDistanceValue.Enabled = panel.SleeperEnabled
        sleeperWidthValue.Enabled = panel.SleeperEnabled
        sleeperHeightValue.Enabled = panel.SleeperEnabled
    End Sub

    ''' <summary>
    ''' Previews a JSON copy of the panel wrapped in a one-panel parameter set, so the build never
    ''' mutates the edited panel.
    ''' </summary>
    Private Sub UpdatePreview()
        Dim panel = SelectedPanel()
        If panel Is Nothing Then
            planPreview.Geometry = Nothing
            sectionPreview.Geometry = Nothing
            Return
        End If
        Try
            Dim previewPanel = ClonePanel(panel)
            ' Preview forces the copy to enabled, so the panel is drawn regardless of its
            ' checkbox.
            previewPanel.Enabled = True
            Dim preview As New BridgeTransitionSlabParameters()
            preview.Panels.Add(previewPanel)
            ' Single throws unless Build returns exactly one geometry for this one-panel set. Any
            ' such failure or build error is shown as text in both panes.
            Dim geometry = BridgeTransitionSlabGeometry.Build(axisEntity, bridge, bridgeObjects, preview).Single()
            planPreview.Geometry = geometry
            ' sectionIndex is 1-based in the UI, so point 1 is passed as index 0.
            sectionPreview.SetGeometry(geometry, sectionModeCombo.SelectedIndex, CInt(sectionIndex.Value) - 1)
        Catch ex As Exception
            planPreview.SetError(ex.Message)
            sectionPreview.SetError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Captures the current panel first, aborting with a warning if its fields are invalid. It then
    ''' appends a new panel and selects it.
    ''' </summary>
    Private Sub AddPanel(sender As Object, e As EventArgs)
        Try
            CaptureSelectedPanel()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        Dim item As New BridgeTransitionSlabPanelParameters() With {.Name = "Новая переходная плита"}
        ' A new panel takes the end position of the last panel in the list; with an empty list it
        ' keeps the type's default.
        If working.Panels.Count > 0 Then item.EndPosition = working.Panels.Last().EndPosition
        working.Panels.Add(item)
        RefreshPanelList(working.Panels.Count - 1)
    End Sub

    ''' <summary>
    ''' Copies the selected panel into the slot after it. This overload is the button handler; the
    ''' one-argument Shared overload does the JSON copy.
    ''' </summary>
    Private Sub ClonePanel(sender As Object, e As EventArgs)
        Dim source = SelectedPanel()
        If source Is Nothing Then Return
        Try
            ' Capture must come first, because source is the same object the editors write into
            ' and the copy has to include pending edits.
            CaptureSelectedPanel()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        Dim item = ClonePanel(source)
        ' The copy gets a new 32-hex-digit id in GUID "N" format, so the two panels do not share
        ' an Id. It also starts disabled.
        item.Id = Guid.NewGuid().ToString("N")
        item.Name = If(String.IsNullOrWhiteSpace(item.Name), "Копия переходной плиты", item.Name & " — копия")
        item.Enabled = False
        working.Panels.Insert(panelList.SelectedIndex + 1, item)
        RefreshPanelList(panelList.SelectedIndex + 1)
    End Sub

    ''' <summary>
    ''' Removes the selected panel without capturing; its unsaved edits go with it. The neighbour
    ''' that moves into the index is selected, or the previous one when the last panel was removed.
    ''' </summary>
    Private Sub DeletePanel(sender As Object, e As EventArgs)
        If panelList.SelectedIndex < 0 Then Return
        Dim index = panelList.SelectedIndex
        working.Panels.RemoveAt(index)
        RefreshPanelList(Math.Min(index, working.Panels.Count - 1))
    End Sub

    ''' <summary>
    ''' Inserts a row holding the column-wise midpoint of the current row and the next one. The row
    ''' index is clamped so a next row exists. For example, offsets 0 and 1 give a new row with
    ''' offset 0.5 at position 1. If the last row is current, the midpoint of the last two rows is
    ''' used.
    ''' </summary>
    Private Sub AddProfilePoint(sender As Object, e As EventArgs)
        Dim index = If(profileGrid.CurrentRow Is Nothing, profileGrid.Rows.Count - 1, profileGrid.CurrentRow.Index)
        ' At least two rows are needed to interpolate, so a one-row or empty profile is left
        ' unchanged.
        If profileGrid.Rows.Count < 2 Then Return
        index = Math.Max(0, Math.Min(index, profileGrid.Rows.Count - 2))
        Dim values(4) As String
        Try
            For column = 0 To 4
                Dim first = ParseCell(profileGrid.Rows(index).Cells(column))
                Dim second = ParseCell(profileGrid.Rows(index + 1).Cells(column))
                values(column) = FormatNumber((first + second) / 2.0#)
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        ' Values are inserted as formatted strings, matching how BindSelectedPanel fills the grid.
        profileGrid.Rows.Insert(index + 1, values)
        CaptureAndPreview()
    End Sub

    ''' <summary>
    ''' Removes the current interior row only. The first and last points stay, and so the profile
    ''' keeps at least two rows.
    ''' </summary>
    Private Sub DeleteProfilePoint(sender As Object, e As EventArgs)
        If profileGrid.Rows.Count <= 2 OrElse profileGrid.CurrentRow Is Nothing Then Return
        Dim index = profileGrid.CurrentRow.Index
        If index = 0 OrElse index = profileGrid.Rows.Count - 1 Then
            MessageBox.Show("Крайние точки профиля удалять нельзя.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        profileGrid.Rows.RemoveAt(index)
        CaptureAndPreview()
    End Sub

    ''' <summary>
    ''' Collapses the profile to its first and last rows. Raw cell values are copied, so an unparsed
    ''' entry is carried over and only reported by the capture that follows.
    ''' </summary>
    Private Sub GenerateEdgeProfile(sender As Object, e As EventArgs)
        If profileGrid.Rows.Count < 2 Then Return
        Dim leftValues() As Object = profileGrid.Rows(0).Cells.Cast(Of DataGridViewCell)().Select(Function(cell) cell.Value).ToArray()
        Dim rightValues() As Object = profileGrid.Rows(profileGrid.Rows.Count - 1).Cells.Cast(Of DataGridViewCell)().Select(Function(cell) cell.Value).ToArray()
        profileGrid.Rows.Clear()
        profileGrid.Rows.Add(leftValues)
        profileGrid.Rows.Add(rightValues)
        CaptureAndPreview()
    End Sub

    ''' <summary>
    ''' Captures the editors, validates the stored parameters, then builds geometry for all panels
    ''' only to surface errors; the built result is not kept here. Any exception shows a warning and
    ''' leaves the dialog open, without setting DialogResult.
    ''' </summary>
    Private Sub AcceptDialog(sender As Object, e As EventArgs)
        Try
            CaptureSelectedPanel()
            BridgeTransitionSlabGeometry.ValidateStoredContract(working)
            BridgeTransitionSlabGeometry.Build(axisEntity, bridge, bridgeObjects, working)
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Captures, snapshots working into draftValue, records the request and closes with Retry. A
    ''' capture error shows a warning and keeps the dialog open.
    ''' </summary>
    Private Sub RequestSwitch(request As BridgeDeckDialogRequest)
        If bindingTargets Then Return
        Try
            CaptureSelectedPanel()
            draftValue = BridgeTransitionSlabParametersStore.Clone(working)
            requestValue = request
            DialogResult = DialogResult.Retry
            Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the live object from working.Panels, not a copy, so callers mutate the panel
    ''' directly. An out-of-range or missing selection yields Nothing.
    ''' </summary>
    Private Function SelectedPanel() As BridgeTransitionSlabPanelParameters
        If panelList.SelectedIndex < 0 OrElse panelList.SelectedIndex >= working.Panels.Count Then Return Nothing
        Return working.Panels(panelList.SelectedIndex)
    End Function

    ''' <summary>
    ''' Replacing the list item makes the ListBox redraw its ToString text after a name, end or
    ''' enabled edit. Binding stops the reselect from rebinding the editors mid-edit.
    ''' </summary>
    Private Sub RefreshSelectedCaption()
        If panelList.SelectedIndex < 0 Then Return
        Dim index = panelList.SelectedIndex
        binding = True
        Try
            panelList.Items(index) = New PanelListItem(working.Panels(index))
            panelList.SelectedIndex = index
        Finally
            binding = False
        End Try
    End Sub

    ''' <summary>
    ''' Deep-copies through a Newtonsoft.Json serialize/deserialize round trip, so the copy shares
    ''' no nested objects with the source. Only state that Json.NET serializes is carried over.
    ''' </summary>
    Private Shared Function ClonePanel(panel As BridgeTransitionSlabPanelParameters) As BridgeTransitionSlabPanelParameters
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of BridgeTransitionSlabPanelParameters)(
            Newtonsoft.Json.JsonConvert.SerializeObject(panel))
    End Function

    ''' <summary>
    ''' Two-decimal boxes step by 0.1, and every other precision steps by 0.01.
    ''' </summary>
    Private Shared Function NumberBox(minimum As Decimal, maximum As Decimal, Optional decimals As Integer = 3) As NumericUpDown
        Return New NumericUpDown() With {
            .Minimum = minimum,
            .Maximum = maximum,
            .DecimalPlaces = decimals,
            .Increment = If(decimals = 2, 0.1D, 0.01D),
            .Dock = DockStyle.Fill
        }
    End Function

    ''' <summary>
    ''' Rejects NaN and infinities and converts to Decimal, rethrowing overflow as a dialog error.
    ''' Minimum and Maximum are widened to fit the value instead of letting the control throw; a
    ''' value of 250 in a box with maximum 100 raises the maximum to 250.
    ''' </summary>
    Private Shared Sub SetNumber(control As NumericUpDown, value As Double)
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
            Throw New InvalidOperationException("Параметр переходной плиты должен быть конечным числом.")
        End If
        Dim decimalValue As Decimal
        Try
            decimalValue = CDec(value)
        Catch ex As OverflowException
            Throw New InvalidOperationException("Параметр переходной плиты выходит за числовой диапазон окна.", ex)
        End Try
        If decimalValue < control.Minimum Then control.Minimum = decimalValue
        If decimalValue > control.Maximum Then control.Maximum = decimalValue
        control.Value = decimalValue
    End Sub

    ''' <summary>
    ''' Returns the stored double untouched unless the user edited this control, so a value like 1/3
    ''' is not truncated by a Decimal round trip through the box.
    ''' </summary>
    Private Function ReadNumber(control As NumericUpDown, originalValue As Double) As Double
        If Not editedNumbers.Contains(control) Then Return originalValue
        Return Convert.ToDouble(control.Value)
    End Function

    ''' <summary>
    ''' Accepts the current culture first, then the invariant culture. In a comma-decimal culture,
    ''' both "1,5" and "1.5" read as 1.5. Text that fails both, including an empty cell, throws with
    ''' the offending text.
    ''' </summary>
    Private Shared Function ParseCell(cell As DataGridViewCell) As Double
        Dim text = Convert.ToString(cell.Value, CultureInfo.CurrentCulture)
        Dim value As Double
        If Not Double.TryParse(text, NumberStyles.Float, CultureInfo.CurrentCulture, value) AndAlso
           Not Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, value) Then
            Throw New InvalidOperationException("Профиль содержит некорректное число: «" & text & "».")
        End If
        Return value
    End Function

    Private Shared Function FormatNumber(value As Double) As String
        ' "R" keeps the digits needed to round-trip the double, so re-parsing in ParseCell gives
        ' back the same value.
        Return value.ToString("R", CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' Column and row styles are left to the caller; only counts, fill docking and zero margin are
    ''' set.
    ''' </summary>
    Private Shared Function MakeTable(columns As Integer, rows As Integer) As TableLayoutPanel
        Return New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = columns, .RowCount = rows, .Margin = Padding.Empty}
    End Function

    Private Shared Function Caption(text As String) As Label
        Return New Label() With {.Text = text, .AutoSize = True, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Margin = New Padding(4)}
    End Function

    ''' <summary>
    ''' Adds an absolute 34-pixel row style on each call. Rows placed directly elsewhere get no
    ''' style of their own from this method.
    ''' </summary>
    Private Sub AddField(grid As TableLayoutPanel, row As Integer, firstText As String, first As Control, secondText As String, second As Control)
        grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        grid.Controls.Add(Caption(firstText), 0, row)
        grid.Controls.Add(first, 1, row)
        grid.Controls.Add(Caption(secondText), 2, row)
        grid.Controls.Add(second, 3, row)
        first.Dock = DockStyle.Fill
        second.Dock = DockStyle.Fill
    End Sub

    ''' <summary>
    ''' Secondary-styled button 31 pixels tall that calls the given handler on click.
    ''' </summary>
    Private Function Secondary(text As String, handler As EventHandler, width As Integer) As Button
        Dim button As New Button() With {.Text = text, .Width = width, .Height = 31}
        modernStyle.ConfigureButton(button, False)
        AddHandler button.Click, handler
        Return button
    End Function

    ''' <summary>
    ''' ListBox item wrapping a live panel reference. ToString shows a filled or hollow dot for
    ''' enabled or disabled, the end, and the name, or the Id when the name is blank.
    ''' </summary>
    Private NotInheritable Class PanelListItem
        Friend ReadOnly Property Value As BridgeTransitionSlabPanelParameters
        Friend Sub New(panel As BridgeTransitionSlabPanelParameters)
            Value = panel
        End Sub
        Public Overrides Function ToString() As String
            Dim end_ = If(Value.EndPosition = BridgeTransitionSlabEndPosition.Start, "Начало", "Конец")
            Dim state = If(Value.Enabled, "●", "○")
            Return state & " " & end_ & " · " & If(String.IsNullOrWhiteSpace(Value.Name), Value.Id, Value.Name)
        End Function
    End Class

    ''' <summary>
    ''' Depth-first, pre-order walk that yields each child before its descendants, recursing through
    ''' every nested container.
    ''' </summary>
    Private Shared Iterator Function EnumerateControls(owner As Control) As IEnumerable(Of Control)
        For Each child As Control In owner.Controls
            Yield child
            For Each descendant In EnumerateControls(child)
                Yield descendant
            Next
        Next
    End Function
End Class
