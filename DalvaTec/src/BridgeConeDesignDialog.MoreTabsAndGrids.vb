' Builds the dialog's protection, toe, results and stairs tab pages, sets up its layer, tier,
' per-side toe and results grids, and wires edits so that they schedule a preview. The tab
' builders place controls that are already fields of the form, such as layersGrid, toeSidesGrid,
' resultsGrid and coneDetailButton, so those fields must exist before the builders run. When
' context.IsStandardWorkflow is set, the tier grid, results grid, stair designer and some preview
' wiring go to the standard-workflow routines, and the results tab gains a caption row. The stair
' path clones the working parameters and builds base geometry for the current cone alone. It then
' either writes accepted stairs back, or closes this dialog with Retry and records a placement
' request in fields.
Partial Public NotInheritable Class BridgeConeDesignDialog
    Inherits Form

    ''' <summary>
    ''' Uses a five-row layout. The hint label gets a fixed 26 px and the layer grid takes all
    ''' remaining height. Three AutoSize rows follow for the spacing caption, the spacing fields and
    ''' the button strip.
    ''' </summary>
    Private Function CreateProtectionTab() As TabPage
        Dim tab As New TabPage("Укрепление") With {.BackColor = BridgeModernDialogStyle.CardColor}
        Dim panel As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 5, .Padding = New Padding(8)}
        panel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 26))
        panel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        panel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        panel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        panel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        panel.Controls.Add(New Label With {.Text = "Слои перечислены снизу вверх: от земляного тела наружу.", .Dock = DockStyle.Fill, .ForeColor = BridgeModernDialogStyle.MutedTextColor, .TextAlign = ContentAlignment.MiddleLeft}, 0, 0)
        panel.Controls.Add(layersGrid, 0, 1)

        ' AutoSize is off and the height is pinned to 70 through MinimumSize. When the tab is too
        ' narrow for the three buttons (120+120+210 px plus margins), they wrap onto a second line
        ' and stay visible.
        Dim rows As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .Margin = Padding.Empty, .AutoSize = False, .Height = 70, .MinimumSize = New Size(0, 70), .FlowDirection = FlowDirection.LeftToRight, .WrapContents = True}
        Dim addLayer As New Button With {.Text = "Добавить слой", .Width = 120, .Height = 30}
        Dim removeLayer As New Button With {.Text = "Удалить слой", .Width = 120, .Height = 30}
        Dim applyM4Layers As New Button With {.Text = "Набор М4: щебень + бетон", .Width = 210, .Height = 30}
        modernStyle.ConfigureButton(addLayer, False)
        modernStyle.ConfigureButton(removeLayer, False)
        modernStyle.ConfigureButton(applyM4Layers, False)
        ' The Me. qualifier is required. VB names are case-insensitive, so the locals addLayer and
        ' removeLayer would otherwise hide the form's AddLayer and RemoveLayer methods.
        AddHandler addLayer.Click, AddressOf Me.AddLayer
        AddHandler removeLayer.Click, AddressOf Me.RemoveLayer
        AddHandler applyM4Layers.Click, AddressOf ApplyM4ProtectionPreset
        rows.Controls.Add(addLayer)
        rows.Controls.Add(removeLayer)
        rows.Controls.Add(applyM4Layers)
        panel.Controls.Add(New Label With {.Text = "Сетка оформления (шаги в плане).", .AutoSize = True, .ForeColor = BridgeModernDialogStyle.MutedTextColor, .Margin = New Padding(0, 6, 0, 2)}, 0, 2)
        ' Padding and margin are cleared so that the spacing fields line up flush with the grid
        ' above, not indented inside the outer 8 px padding.
        Dim protectionSpacingLayout = FormLayout()
        protectionSpacingLayout.Padding = Padding.Empty
        protectionSpacingLayout.Margin = Padding.Empty
        AddField(protectionSpacingLayout, "Шаг вдоль контура, м", protectionLongitudinalJointSpacing)
        AddField(protectionSpacingLayout, "Шаг по откосу, м", protectionTransverseJointSpacing)
        panel.Controls.Add(protectionSpacingLayout, 0, 3)
        ' The button strip goes to row 4 even though it is added after row 3's fields. The cell
        ' coordinates decide the position, not the order of Add calls.
        panel.Controls.Add(rows, 0, 4)
        tab.Controls.Add(panel)
        Return tab
    End Function

    ''' <summary>
    ''' Splits the toe settings across a nested TabControl. Shared values sit on a scrollable
    ''' general page, and per-side overrides sit in toeSidesGrid on a second page.
    ''' </summary>
    Private Function CreateToeTab() As TabPage
        Dim tab As New TabPage("Подошва") With {.BackColor = BridgeModernDialogStyle.CardColor}
        Dim toeTabs As New TabControl With {.Dock = DockStyle.Fill}
        Dim generalTab As New TabPage("Общие") With {.BackColor = BridgeModernDialogStyle.CardColor}
        ' AutoScroll lets the long list of toe fields scroll when the dialog is short, instead of
        ' clipping the rows at the bottom.
        Dim generalScroll As New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True}
        Dim generalLayout = FormLayout()
        AddField(generalLayout, "Конструкция у подошвы", toeMode)
        AddField(generalLayout, "Сопряжение с рельефом", toeTerrainConformance)
        AddField(generalLayout, "Учёт существующей опоры", supportSubtraction)
        ' An empty caption puts the note in the field column. A MaximumSize width of 330 with
        ' height 0 makes the AutoSize label wrap with no limit on height.
        AddField(generalLayout, String.Empty, New Label With {.Text = "Вычитание затрагивает только внутреннее земляное тело, бетонный упор и рисберму. Откос, укрепление и лестницы не вычитаются.", .AutoSize = True, .MaximumSize = New Size(330, 0), .ForeColor = BridgeModernDialogStyle.MutedTextColor})
        AddField(generalLayout, "Ширина верха упора, м", toeWidth)
        ' The checkbox sits just above the bottom-width field it governs. Its CheckedChanged is
        ' wired to OnToeSettingChanged in AddHandlersForPreview, not straight to SchedulePreview.
        AddField(generalLayout, String.Empty, toeBottomWidthCheck)
        AddField(generalLayout, "Ширина низа упора, м", toeBottomWidth)
        AddField(generalLayout, "Положение низа", toeBottomAlignment)
        AddField(generalLayout, "Глубина упора, м", toeDepth)
        AddField(generalLayout, "Ширина рисбермы, м", riprapWidth)
        AddField(generalLayout, "Толщина рисбермы, м", riprapThickness)
        Dim applyM4Toe As New Button With {.Text = "Размеры упора 420/500×600", .Width = 230, .Height = 30}
        modernStyle.ConfigureButton(applyM4Toe, False)
        AddHandler applyM4Toe.Click, AddressOf ApplyM4ToeExample
        AddField(generalLayout, String.Empty, applyM4Toe)
        generalScroll.Controls.Add(generalLayout)
        generalTab.Controls.Add(generalScroll)

        Dim sidesTab As New TabPage("По сторонам") With {.BackColor = BridgeModernDialogStyle.CardColor}
        ' The rows are a fixed 32 px for the by-side checkbox, the grid filling the rest, and a
        ' fixed 38 px for the note.
        Dim sidesLayout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .Padding = New Padding(8)}
        sidesLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
        sidesLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        sidesLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        sidesLayout.Controls.Add(toeBySideCheck, 0, 0)
        sidesLayout.Controls.Add(toeSidesGrid, 0, 1)
        sidesLayout.Controls.Add(New Label With {.Text = "При включении значения копируются из вкладки «Общие». Строки сторон фиксированы.", .Dock = DockStyle.Fill, .ForeColor = BridgeModernDialogStyle.MutedTextColor, .TextAlign = ContentAlignment.MiddleLeft}, 0, 2)
        sidesTab.Controls.Add(sidesLayout)
        toeTabs.TabPages.Add(generalTab)
        toeTabs.TabPages.Add(sidesTab)
        tab.Controls.Add(toeTabs)
        Return tab
    End Function

    ''' <summary>
    ''' The standard workflow has three rows: grid, caption and buttons. Otherwise there are two
    ''' rows: grid and a fixed 42 px button strip.
    ''' </summary>
    Private Function CreateResultsTab() As TabPage
        Dim tab As New TabPage("Результаты") With {.BackColor = BridgeModernDialogStyle.CardColor}
        Dim resultsLayout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = If(context.IsStandardWorkflow, 3, 2), .Padding = New Padding(8)}
        resultsLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        If context.IsStandardWorkflow Then
            resultsLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            resultsLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Else
            resultsLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 42))
        End If
        resultsLayout.Controls.Add(resultsGrid, 0, 0)
        Dim exportButton As New Button With {.Text = "Экспорт CSV…", .Width = 130, .Height = 34}
        modernStyle.ConfigureButton(exportButton, False)
        AddHandler exportButton.Click, AddressOf ExportCsv
        ' coneDetailButton is a form field, so it is styled and gets its Click handler here.
        ' AddHandler adds another subscription on each call, so this builder should run only once
        ' per dialog.
        modernStyle.ConfigureButton(coneDetailButton, False)
        AddHandler coneDetailButton.Click, AddressOf OpenConeDetail
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False, .Margin = Padding.Empty}
        ' In the standard workflow the button strip sizes to its content, docks to the top and may
        ' wrap, so it can grow to several lines inside its AutoSize row. Otherwise it stays a
        ' single unwrapped line inside the fixed 42 px row.
        If context.IsStandardWorkflow Then
            buttons.AutoSize = True
            buttons.AutoSizeMode = AutoSizeMode.GrowAndShrink
            buttons.Dock = DockStyle.Top
            buttons.WrapContents = True
        End If
        buttons.Controls.Add(exportButton)
        buttons.Controls.Add(coneDetailButton)
        If context.IsStandardWorkflow Then
            ' Caps the caption and button strip at the client width minus the horizontal padding
            ' (8+8). For example, a client width of 600 gives 584. Math.Max keeps the cap at least
            ' 1 when the panel collapses. A height of 0 leaves the height free, so the content
            ' wraps downward instead of widening the column. The cap only updates when
            ' ClientSizeChanged fires.
            AddHandler resultsLayout.ClientSizeChanged, Sub()
                                                            Dim availableWidth = Math.Max(1, resultsLayout.ClientSize.Width - resultsLayout.Padding.Horizontal)
                                                            standardCalculationCaption.MaximumSize = New Size(availableWidth, 0)
                                                            buttons.MaximumSize = New Size(availableWidth, 0)
                                                        End Sub
            resultsLayout.Controls.Add(standardCalculationCaption, 0, 1)
            resultsLayout.Controls.Add(buttons, 0, 2)
        Else
            resultsLayout.Controls.Add(buttons, 0, 1)
        End If
        tab.Controls.Add(resultsLayout)
        Return tab
    End Function

    ''' <summary>
    ''' The tab only explains the workflow and launches the separate stair designer. The closing
    ''' warning is drawn in a fixed amber color so it stands out from the muted hints.
    ''' </summary>
    Private Function CreateStairsTab() As TabPage
        Dim tab As New TabPage("Лестницы") With {.BackColor = BridgeModernDialogStyle.CardColor}
        Dim panel As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .Padding = New Padding(16)}
        panel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 56))
        panel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        panel.Controls.Add(New Label With {.Text = "Лестничные сходы проектируются в отдельном окне: положение задаётся на плане, а сечение строится по фактической оси лестницы.", .Dock = DockStyle.Top, .AutoSize = True, .MaximumSize = New Size(520, 0), .ForeColor = BridgeModernDialogStyle.MutedTextColor}, 0, 0)
        Dim openStairs As New Button With {.Text = "Открыть инструментарий лестниц…", .Width = 270, .Height = 34}
        modernStyle.ConfigureButton(openStairs, True)
        AddHandler openStairs.Click, AddressOf OpenStairDesigner
        panel.Controls.Add(openStairs, 0, 1)
        panel.Controls.Add(New Label With {.Text = "Фактический внешний перепад в конце лестницы показывается отдельно и требует проектного сопряжения.", .Dock = DockStyle.Top, .AutoSize = True, .MaximumSize = New Size(520, 0), .ForeColor = Color.FromArgb(180, 83, 9)}, 0, 2)
        tab.Controls.Add(panel)
        Return tab
    End Function

    ''' <summary>
    ''' The standard workflow hands off entirely. The other path commits UI edits into working
    ''' first, so the designer sees current values. It bails out silently if the commit fails or
    ''' currentConeIndex is outside working.Cones.
    ''' </summary>
    Private Sub OpenStairDesigner(sender As Object, e As EventArgs)
        If context.IsStandardWorkflow Then
            OpenStandardStairDesigner()
            Return
        End If

        If Not TryCommitControls() OrElse currentConeIndex < 0 OrElse currentConeIndex >= working.Cones.Count Then Return
        Try
            ' Works on a clone, so disabling other cones and clearing stairs never alters working
            ' itself.
            Dim stairParameters = BridgeConeDesignParameters.Clone(working)
            For coneIndex = 0 To stairParameters.Cones.Count - 1
                ' Leaves only the selected cone enabled and strips every cone's stairs. The base
                ' geometry therefore contains just that cone without stairs. With exactly one cone
                ' enabled, PreviewBuilder is expected to return one result, and any other count is
                ' treated as a failure.
                stairParameters.Cones(coneIndex).Enabled = coneIndex = currentConeIndex
                stairParameters.Cones(coneIndex).Stairs.Clear()
            Next
            Dim baseResults = context.PreviewBuilder(stairParameters)
            If baseResults.Count <> 1 Then
                Throw New InvalidOperationException("Не удалось подготовить базовую геометрию выбранного конуса.")
            End If
            ' Copies the index into a local so that the lambda below keeps targeting the cone
            ' chosen at open time, even if currentConeIndex changes while the designer is open.
            Dim selectedConeIndex = currentConeIndex
            ' Each draft preview rebuilds from the stair-free single-cone clone with the draft
            ' stairs injected for that cone. It takes the first stair geometry of result 0, or
            ' Nothing if there is none.
            Dim stairPreviewBuilder As New BridgeConeStairPreviewBuilder(Function(draftParameters) context.PreviewBuilder(stairParameters.WithDraftStairs(selectedConeIndex, draftParameters))(0).StairGeometries.FirstOrDefault())
            Using stairDialog As New BridgeConeStairDesignerDialog(working.Cones(currentConeIndex), baseResults(0), Not context.IsStandalone, stairPreviewBuilder)
                ' When a stair id was stored from an earlier placement round, the designer opens
                ' with that stair already selected.
                If Not String.IsNullOrWhiteSpace(reopenStairId) Then
                    stairDialog.SelectStair(reopenStairId)
                End If
                Dim result = stairDialog.ShowDialog(Me)
                ' On OK, the designer's stairs replace the cone's stairs in working, and LoadCone
                ' refreshes the controls from them. On Retry with a placement request, this dialog
                ' saves the draft stairs and which cone and stair to place, snapshots working into
                ' draftValue, and closes itself with Retry. Any other result leaves working as it
                ' was.
                If result = DialogResult.OK Then
                    working.Cones(currentConeIndex).Stairs = stairDialog.Parameters.Stairs
                    LoadCone(currentConeIndex)
                ElseIf result = DialogResult.Retry AndAlso stairDialog.RequestedStairPlacement Then
                    working.Cones(currentConeIndex).Stairs = stairDialog.DraftParameters.Stairs
                    requestedStairPlacementValue = True
                    requestedStairConeIdValue = working.Cones(currentConeIndex).Id
                    requestedStairIdValue = stairDialog.RequestedStairPlacementId
                    draftValue = BridgeConeDesignParameters.Clone(working)
                    DialogResult = DialogResult.Retry
                    Close()
                End If
            End Using
        Catch ex As Exception
            ' Every exception in this block goes to ReportInputError, including the base-result
            ' count check and any PreviewBuilder failure.
            ReportInputError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The layer grid binds through DataPropertyName to Material and Thickness. Built-in row adding
    ''' and deleting are off, so rows change only through the Add and Remove buttons. Any committed
    ''' cell edit schedules a preview.
    ''' </summary>
    Private Sub ConfigureLayersGrid()
        modernStyle.ConfigureGrid(layersGrid, False)
        layersGrid.AutoGenerateColumns = False
        layersGrid.AllowUserToAddRows = False
        layersGrid.AllowUserToDeleteRows = False
        layersGrid.Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = "Материал", .DataPropertyName = "Material", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})
        layersGrid.Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = "Толщина, м", .DataPropertyName = "Thickness", .Width = 120})
        AddHandler layersGrid.CellValueChanged, Sub() SchedulePreview()
    End Sub

    ''' <summary>
    ''' The standard workflow gets its own tier grid setup. Otherwise five bound columns are added:
    ''' height, three slope ratios and berm width. The berm column fills the leftover width.
    ''' </summary>
    Private Sub ConfigureTiersGrid()
        If context.IsStandardWorkflow Then
            ConfigureStandardTiersGrid()
            Return
        End If
        modernStyle.ConfigureGrid(tiersGrid, False)
        tiersGrid.AutoGenerateColumns = False
        tiersGrid.AllowUserToAddRows = False
        tiersGrid.AllowUserToDeleteRows = False
        tiersGrid.Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = "Высота, м", .DataPropertyName = "Height", .Width = 82})
        tiersGrid.Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = "Торец 1:m", .DataPropertyName = "FrontSlopeRatio", .Width = 82})
        tiersGrid.Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = "Слева 1:m", .DataPropertyName = "LeftSlopeRatio", .Width = 88})
        tiersGrid.Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = "Справа 1:m", .DataPropertyName = "RightSlopeRatio", .Width = 88})
        tiersGrid.Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = "Берма между ярусами, м", .DataPropertyName = "BermWidthAfter", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})
        AddHandler tiersGrid.CellValueChanged, Sub() OnTierCellChanged()
        AddHandler tiersGrid.CellBeginEdit, AddressOf TierCellBeginEdit
        AddHandler tiersGrid.CellFormatting, AddressOf TierCellFormatting
    End Sub

    ''' <summary>
    ''' The per-side toe grid uses unbound, named columns and has no row headers or user column
    ''' reordering. EditOnEnter lets a combo cell open on the first click rather than after a
    ''' separate selection click.
    ''' </summary>
    Private Sub ConfigureToeSidesGrid()
        modernStyle.ConfigureGrid(toeSidesGrid, False)
        toeSidesGrid.AutoGenerateColumns = False
        toeSidesGrid.AllowUserToAddRows = False
        toeSidesGrid.AllowUserToDeleteRows = False
        toeSidesGrid.AllowUserToOrderColumns = False
        toeSidesGrid.RowHeadersVisible = False
        toeSidesGrid.EditMode = DataGridViewEditMode.EditOnEnter

        ' The side column is read-only and frozen, so the side name stays visible while the wide
        ' row scrolls horizontally.
        toeSidesGrid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Side", .HeaderText = "Сторона", .ReadOnly = True, .Frozen = True, .Width = 76})
        Dim modeColumn As New DataGridViewComboBoxColumn With {.Name = "Mode", .HeaderText = "Конструкция", .Width = 126, .FlatStyle = FlatStyle.Flat}
        ' The combo cells hold these display strings as their values. A value outside the list
        ' triggers the DataError handler below.
        modeColumn.Items.AddRange(New Object() {"Нет", "Бетонный упор", "Рисберма", "Упор и рисберма"})
        toeSidesGrid.Columns.Add(modeColumn)
        toeSidesGrid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "TopWidth", .HeaderText = "Верх, м", .Width = 72})
        toeSidesGrid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "BottomWidth", .HeaderText = "Низ, м", .Width = 72})
        toeSidesGrid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Depth", .HeaderText = "Высота, м", .Width = 76})
        Dim alignmentColumn As New DataGridViewComboBoxColumn With {.Name = "Alignment", .HeaderText = "Положение низа", .Width = 176, .FlatStyle = FlatStyle.Flat}
        alignmentColumn.Items.AddRange(New Object() {"По центру", "Внутренняя грань", "Внешняя грань"})
        toeSidesGrid.Columns.Add(alignmentColumn)
        toeSidesGrid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "RiprapWidth", .HeaderText = "Рисберма, м", .Width = 90})
        toeSidesGrid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "RiprapThickness", .HeaderText = "Толщина, м", .Width = 84})

        AddHandler toeSidesGrid.CellValueChanged, Sub() OnToeSideCellChanged()
        ' Commits dirty cells at once, so CellValueChanged fires as soon as a combo item is
        ' picked, not only when the user leaves the cell.
        AddHandler toeSidesGrid.CurrentCellDirtyStateChanged, Sub()
                                                                  If toeSidesGrid.IsCurrentCellDirty Then toeSidesGrid.CommitEdit(DataGridViewDataErrorContexts.Commit)
                                                              End Sub
        ' Suppresses the grid's default exception. It clears the preview and shows a red status
        ' message asking to fix the per-side toe table.
        AddHandler toeSidesGrid.DataError, Sub(sender As Object, e As DataGridViewDataErrorEventArgs)
                                               e.ThrowException = False
                                               ClearPreviewResults()
                                               statusLabel.ForeColor = Color.FromArgb(185, 28, 28)
                                               statusLabel.Text = "Исправьте значение в таблице подошвы по сторонам."
                                           End Sub
    End Sub

    ''' <summary>
    ''' The standard workflow gets its own results setup. Otherwise fifteen read-only-style columns
    ''' are added, covering gross volumes, stair figures, and removed and net amounts after the
    ''' support subtraction.
    ''' </summary>
    Private Sub ConfigureResultsGrid()
        If context.IsStandardWorkflow Then
            ConfigureStandardResultsGrid()
            Return
        End If
        modernStyle.ConfigureGrid(resultsGrid, True)
        resultsGrid.Columns.Add("Cone", "Конус")
        resultsGrid.Columns.Add("Area", "Площадь откосов, м²")
        resultsGrid.Columns.Add("Earth", "Объём насыпи без вычета опоры, м³")
        resultsGrid.Columns.Add("Protection", "Укрепление, оценка, м³")
        resultsGrid.Columns.Add("ProtectionGeometric", "Укрепление, по сетке, м³")
        resultsGrid.Columns.Add("Toe", "Упор без вычета, м³")
        resultsGrid.Columns.Add("Riprap", "Рисберма без вычета, м³")
        resultsGrid.Columns.Add("Stairs", "Лестницы")
        resultsGrid.Columns.Add("StairConcrete", "Бетон лестниц, м³")
        resultsGrid.Columns.Add("EarthRemoved", "Насыпь: вычтено, м³")
        resultsGrid.Columns.Add("EarthNet", "Насыпь: остаток, м³")
        resultsGrid.Columns.Add("ToeRemoved", "Упор: вычтено, м³")
        resultsGrid.Columns.Add("ToeNet", "Упор: остаток, м³")
        resultsGrid.Columns.Add("RiprapRemoved", "Рисберма: вычтено, м³")
        resultsGrid.Columns.Add("RiprapNet", "Рисберма: остаток, м³")
        ' Column auto-sizing is off, so the widths set below stick. Wrapped headers with auto
        ' height let the long captions take several lines instead of forcing wider columns.
        resultsGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        resultsGrid.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.True
        resultsGrid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Dim coneColumn = resultsGrid.Columns("Cone")
        coneColumn.MinimumWidth = 140
        coneColumn.Width = 160
        coneColumn.Frozen = True
        ' Sets the final widths. The cone column is frozen at 160, with a minimum of 140. The
        ' stairs column is 80. Earth and both protection columns are 150, and all the rest are
        ' 140, each with a minimum of 120.
        For Each column As DataGridViewColumn In resultsGrid.Columns
            If column.Name <> "Cone" AndAlso column.Name <> "Stairs" Then
                column.MinimumWidth = 120
                column.Width = If(column.Name = "Earth" OrElse column.Name = "Protection" OrElse column.Name = "ProtectionGeometric", 150, 140)
            End If
        Next
        resultsGrid.Columns("Stairs").MinimumWidth = 80
        resultsGrid.Columns("Stairs").Width = 80
    End Sub

    ''' <summary>
    ''' Picks the controls whose changes should refresh the preview. The standard list has no crest,
    ''' road-profile, ground-elevation, slope or tier controls. It also calls
    ''' AddStandardPreviewHandlers first.
    ''' </summary>
    Private Sub AddHandlersForPreview()
        Dim controls As Control()
        If context.IsStandardWorkflow Then
            AddStandardPreviewHandlers()
            controls = {
                enabledCheck, groundMode, allowTerrainFallbackCheck, surfaceReference,
                boundaryStep, radialSegments, maxRayLength,
                nasadkaConnectionEnabled, nasadkaFinishedDrop, nasadkaShelfWidth, nasadkaShelfCrossfall,
                nasadkaLeftTaperLength, nasadkaRightTaperLength,
                toeMode, toeTerrainConformance, supportSubtraction, toeWidth, toeBottomWidth, toeBottomAlignment, toeDepth, riprapWidth, riprapThickness,
                protectionLongitudinalJointSpacing, protectionTransverseJointSpacing}
        Else
            controls = {
                enabledCheck, crestMode, crestElevationMode, approachLength, leftWidth, rightWidth, leftWidening, rightWidening, abutmentBerm,
                crestElevation, crestLongitudinalGradient, crestTransverseGradient, supportWingTopOffset, roadReference, roadProfileVerticalOffset,
                negativeOffsetGradient, positiveOffsetGradient,
                groundMode, groundElevation, allowTerrainFallbackCheck, surfaceReference, frontSlope, leftSlope, rightSlope, tierCount, tierHeight, tierBerm,
                boundaryStep, radialSegments, maxRayLength,
                toeMode, toeTerrainConformance, supportSubtraction, toeWidth, toeBottomWidth, toeBottomAlignment, toeDepth, riprapWidth, riprapThickness,
                nasadkaConnectionEnabled, nasadkaFinishedDrop, nasadkaShelfWidth, nasadkaShelfCrossfall, nasadkaLeftTaperLength, nasadkaRightTaperLength,
                protectionLongitudinalJointSpacing, protectionTransverseJointSpacing}
        End If
        ' Chooses the change event by control type. A control of any other type in the list gets
        ' no handler and no error.
        For Each control In controls
            If TypeOf control Is NumericUpDown Then
                AddHandler DirectCast(control, NumericUpDown).ValueChanged, Sub() SchedulePreview()
            ElseIf TypeOf control Is ComboBox Then
                AddHandler DirectCast(control, ComboBox).SelectedIndexChanged, Sub() SchedulePreview()
            ElseIf TypeOf control Is CheckBox Then
                AddHandler DirectCast(control, CheckBox).CheckedChanged, Sub() SchedulePreview()
            ElseIf TypeOf control Is TextBox Then
                AddHandler DirectCast(control, TextBox).TextChanged, Sub() SchedulePreview()
            End If
        Next
        ' These two checkboxes are not in either list, so their changes go through their own
        ' handlers instead of only scheduling a preview.
        AddHandler toeBottomWidthCheck.CheckedChanged, Sub() OnToeSettingChanged()
        AddHandler toeBySideCheck.CheckedChanged, AddressOf ToeBySideChanged
    End Sub

End Class
