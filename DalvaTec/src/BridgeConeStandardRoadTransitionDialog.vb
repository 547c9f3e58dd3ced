' Runs a modal editor for a standard cone's road transition: the target road cross-section (X, Y,
' absolute Z), the left and right crest guide polylines, the crest row numbers and optional active
' guide lengths. Each grid edit, text-box exit or plan click goes through TryRefreshPreview, which
' parses the controls (ReadDraft), builds a transition request (CreateRequest), resolves the plan
' and calls the injected preview builder, then feeds the plan editor, the 3D view and the status
' line. Apply stores a validated clone and closes with OK. A CAD action instead snapshots the
' request, the draft and the raw editor state and closes with Retry, so the caller can pick in
' CAD, reopen a dialog and hand the snapshot back through RestoreEditorState. The shared loading
' flag stops the grid and text-box handlers from rebuilding while grids are filled in code.
Imports System.IO
Imports Newtonsoft.Json

Partial Public NotInheritable Class BridgeConeStandardRoadTransitionDialog

    Private ReadOnly modernStyle As New BridgeModernDialogStyle()
    Private ReadOnly baseGeometry As BridgeConeDesignGeometryResult
    Private ReadOnly previewBuilder As BridgeConeStandardRoadTransitionPreviewBuilder
    Private ReadOnly terrainSampler As BridgeConeTerrainSampler
    ''' <summary>
    ''' True only while LoadDraft or RestoreEditorState fill controls, so the CellEndEdit,
    ''' RowsRemoved and Leave handlers skip a rebuild for each inserted row.
    ''' </summary>
    Private loading As Boolean
    ''' <summary>
    ''' Stays Nothing until TryApplyParameters succeeds, so Parameters returns Nothing after Cancel,
    ''' Retry or a failed apply.
    ''' </summary>
    Private acceptedValue As BridgeConeStandardRoadTransitionParameters
    ''' <summary>
    ''' The last draft whose plan resolved, or the starting draft. DraftParameters and
    ''' RequestCadAction fall back to it when the current grid text cannot be parsed.
    ''' </summary>
    Private lastTypedDraftValue As BridgeConeStandardRoadTransitionParameters
    ''' <summary>
    ''' These three are set together by RequestCadAction just before the dialog closes with Retry.
    ''' </summary>
    Private requestDraftValue As BridgeConeStandardRoadTransitionParameters
    Private requestValue As BridgeConeRoadTransitionCadRequest
    Private requestedEditorStateValue As BridgeConeRoadTransitionEditorState
    Private allowCadPickingValue As Boolean
    ''' <summary>
    ''' Carries the incoming Enabled flag through edits. Previews and requests force Enabled to True
    ''' on their own copies, so this value only reaches what callers read back as a draft.
    ''' </summary>
    Private draftEnabledValue As Boolean

    ''' <summary>
    ''' The order matters: InitializeDialog must create the grid columns before LoadDraft adds rows,
    ''' and the first preview runs only after the draft is in the controls.
    ''' </summary>
    Public Sub New(baseGeometry As BridgeConeDesignGeometryResult,
                   initial As BridgeConeStandardRoadTransitionParameters,
                   previewBuilder As BridgeConeStandardRoadTransitionPreviewBuilder,
                   Optional terrainSampler As BridgeConeTerrainSampler = Nothing)
        If baseGeometry Is Nothing Then Throw New ArgumentNullException(NameOf(baseGeometry))
        ' The default transition, the standard reference and CreateRequest all read
        ' baseGeometry.Parameters, so a missing set is rejected here rather than on the first
        ' refresh.
        If baseGeometry.Parameters Is Nothing Then Throw New InvalidDataException("Параметры типового конуса для сопряжения отсутствуют.")
        If previewBuilder Is Nothing Then Throw New ArgumentNullException(NameOf(previewBuilder))

        Me.baseGeometry = baseGeometry
        Me.previewBuilder = previewBuilder
        Me.terrainSampler = terrainSampler
        InitializeDialog()
        ' With no initial value, a default transition is derived from the base geometry and its
        ' approach length. Otherwise the caller's object is cloned so edits never touch it.
        Dim draft = If(initial Is Nothing,
                       BridgeConeDesignGeometry.CreateDefaultStandardRoadTransition(
                           baseGeometry, BridgeConeDesignGeometry.CreateStandardReference(baseGeometry.Parameters.StandardReference),
                           baseGeometry.Parameters.ApproachLength),
                       CloneTransition(initial))
        draftEnabledValue = draft.Enabled
        ' Seeding the fallback here means DraftParameters never returns Nothing, even when the
        ' very first parse fails.
        lastTypedDraftValue = CloneTransition(draft)
        LoadDraft(draft)
        TryRefreshPreview()
    End Sub

    ''' <summary>
    ''' Returns a fresh clone on each read, so callers cannot change the accepted value held by the
    ''' dialog.
    ''' </summary>
    Public ReadOnly Property Parameters As BridgeConeStandardRoadTransitionParameters
        Get
            Return If(acceptedValue Is Nothing, Nothing, CloneTransition(acceptedValue))
        End Get
    End Property

    ''' <summary>
    ''' Setting this immediately enables or disables the four CAD buttons and shows or hides their
    ''' group.
    ''' </summary>
    Friend Property AllowCadPicking As Boolean
        Get
            Return allowCadPickingValue
        End Get
        Set(value As Boolean)
            allowCadPickingValue = value
            UpdateCadButtons()
        End Set
    End Property

    ''' <summary>
    ''' Nothing unless the dialog was closed by RequestCadAction.
    ''' </summary>
    Friend ReadOnly Property Request As BridgeConeRoadTransitionCadRequest
        Get
            Return requestValue
        End Get
    End Property

    ''' <summary>
    ''' Prefers the snapshot taken at the CAD request. Otherwise it parses the live controls, and if
    ''' any cell is invalid it returns the last draft that resolved, so the caller always gets a
    ''' usable value.
    ''' </summary>
    Friend ReadOnly Property DraftParameters As BridgeConeStandardRoadTransitionParameters
        Get
            If requestDraftValue IsNot Nothing Then
                Return CloneTransition(requestDraftValue)
            End If
            Dim candidate As BridgeConeStandardRoadTransitionParameters
            Try
                candidate = ReadDraft()
                candidate.Enabled = draftEnabledValue
                Return CloneTransition(candidate)
            Catch
                Return CloneTransition(lastTypedDraftValue)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns a clone so the caller can restore it into a new dialog without sharing row arrays
    ''' with this one.
    ''' </summary>
    Friend ReadOnly Property RequestedEditorState As BridgeConeRoadTransitionEditorState
        Get
            Return If(requestedEditorStateValue Is Nothing, Nothing, requestedEditorStateValue.Clone())
        End Get
    End Property

    ''' <summary>
    ''' Builds the whole layout in code: an editor card on the left (road profile tab and two guide
    ''' tabs) and, on the right, local and CAD tool groups, the plan and 3D tabs and the status
    ''' line. It then wires every event that ends in a preview refresh.
    ''' </summary>
    Private Sub InitializeDialog()
        Text = "Дорожное сопряжение типового конуса"
        KeyPreview = True
        modernStyle.ConfigureForm(Me, New Size(1420, 900), New Size(1100, 720))
        modernStyle.ConfigureCombo(guideSideCombo, False)
        ' Index 0 means the left side and index 1 the right side; CurrentGuideSide and
        ' RestoreEditorState rely on this order.
        guideSideCombo.Items.AddRange(New Object() {"Слева", "Справа"})
        guideSideCombo.SelectedIndex = 0
        For Each styledButton In New Button() {
            addGuidePointButton, alignDaylightButton, importRoadSectionButton, pickTargetPointButton,
            pickGuidePointButton, pickExtentButton, resetGuidesButton, applyTransitionButton, cancelTransitionButton}
            ' The second argument is True only for the apply button, so it is styled apart from
            ' the rest.
            modernStyle.ConfigureButton(styledButton, styledButton Is applyTransitionButton)
        Next
        ' Only the target section carries Z. The guides are plan polylines with X and Y only,
        ' matching ReadGuide, which reads two cells.
        ConfigurePointGrid(targetSectionGrid, True)
        ConfigurePointGrid(leftGuideGrid, False)
        ConfigurePointGrid(rightGuideGrid, False)
        fullPreview.ViewMode = BridgeConeDesignPreviewViewMode.Full3D

        Dim profilePage As New TabPage("Профиль дороги") With {.BackColor = BridgeModernDialogStyle.CardColor, .Padding = New Padding(8)}
        Dim profileLayout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2}
        profileLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        ' The fixed 92-pixel bottom row holds the two-row block of crest numbers and extents under
        ' the profile grid.
        profileLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 92.0F))
        profileLayout.Controls.Add(targetSectionGrid, 0, 0)
        Dim extentLayout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 4, .RowCount = 2, .Padding = New Padding(0, 8, 0, 0)}
        For index = 0 To 3
            extentLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25.0F))
        Next
        Dim leftCrestLabel = Caption("Левая №")
        Dim rightCrestLabel = Caption("Правая №")
        Dim leftExtentLabel = Caption("Длина слева, м")
        Dim rightExtentLabel = Caption("Длина справа, м")
        extentLayout.Controls.Add(leftCrestLabel, 0, 0)
        extentLayout.Controls.Add(leftCrestIndexInput, 1, 0)
        extentLayout.Controls.Add(rightCrestLabel, 2, 0)
        extentLayout.Controls.Add(rightCrestIndexInput, 3, 0)
        extentLayout.Controls.Add(leftExtentLabel, 0, 1)
        extentLayout.Controls.Add(leftExtentInput, 1, 1)
        extentLayout.Controls.Add(rightExtentLabel, 2, 1)
        extentLayout.Controls.Add(rightExtentInput, 3, 1)
        contentToolTip.SetToolTip(leftCrestLabel, "Номер строки левой бровки в профиле дороги.")
        contentToolTip.SetToolTip(rightCrestLabel, "Номер строки правой бровки в профиле дороги.")
        contentToolTip.SetToolTip(leftExtentLabel, "Активная длина левой направляющей по плану, м.")
        contentToolTip.SetToolTip(rightExtentLabel, "Активная длина правой направляющей по плану, м.")
        profileLayout.Controls.Add(extentLayout, 0, 1)
        profilePage.Controls.Add(profileLayout)

        Dim leftPage As New TabPage("Бровка слева") With {.BackColor = BridgeModernDialogStyle.CardColor, .Padding = New Padding(8)}
        leftPage.Controls.Add(leftGuideGrid)
        Dim rightPage As New TabPage("Бровка справа") With {.BackColor = BridgeModernDialogStyle.CardColor, .Padding = New Padding(8)}
        rightPage.Controls.Add(rightGuideGrid)
        editorTabs.TabPages.Add(profilePage)
        editorTabs.TabPages.Add(leftPage)
        editorTabs.TabPages.Add(rightPage)
        ' Page buttons are generated from the tab pages already added, so every page must be added
        ' before this call.
        ConfigurePageNavigation(roadTransitionEditorNavigation, editorTabs)
        Dim editorCard = modernStyle.CreateCard(10)
        editorCard.Controls.Add(CreateTabHost(roadTransitionEditorNavigation, editorTabs))

        Dim transitionToolsLayout As New FlowLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .WrapContents = True,
            .FlowDirection = FlowDirection.LeftToRight,
            .Margin = Padding.Empty
        }

        ConfigureToolGrid(roadTransitionLocalTools)
        roadTransitionLocalTools.Controls.Add(guideSideCombo, 0, 0)
        roadTransitionLocalTools.Controls.Add(addGuidePointButton, 1, 0)
        roadTransitionLocalTools.Controls.Add(alignDaylightButton, 0, 1)
        roadTransitionLocalTools.Controls.Add(resetGuidesButton, 1, 1)

        ConfigureToolGrid(roadTransitionCadTools)
        roadTransitionCadTools.Controls.Add(importRoadSectionButton, 0, 0)
        roadTransitionCadTools.Controls.Add(pickTargetPointButton, 1, 0)
        roadTransitionCadTools.Controls.Add(pickGuidePointButton, 0, 1)
        roadTransitionCadTools.Controls.Add(pickExtentButton, 1, 1)

        transitionToolsLayout.Controls.Add(CreateToolGroup("В окне", roadTransitionLocalTools))
        ' Kept in a field so UpdateCadButtons can hide the whole CAD group when picking is not
        ' allowed.
        roadTransitionCadToolsGroup = CreateToolGroup("Из плана CAD", roadTransitionCadTools)
        transitionToolsLayout.Controls.Add(roadTransitionCadToolsGroup)

        Dim planPage As New TabPage("План") With {.BackColor = BridgeModernDialogStyle.CardColor, .Padding = New Padding(4)}
        Dim previewPage As New TabPage("3D") With {.BackColor = BridgeModernDialogStyle.CardColor, .Padding = New Padding(4)}
        planPage.Controls.Add(transitionPlanEditor)
        previewPage.Controls.Add(fullPreview)
        previewTabs.TabPages.Add(planPage)
        previewTabs.TabPages.Add(previewPage)
        ConfigurePageNavigation(roadTransitionPreviewNavigation, previewTabs)

        Dim rightLayout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3}
        rightLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        rightLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        rightLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 54.0F))
        rightLayout.Controls.Add(transitionToolsLayout, 0, 0)
        rightLayout.Controls.Add(CreateTabHost(roadTransitionPreviewNavigation, previewTabs), 0, 1)
        rightLayout.Controls.Add(statusLabel, 0, 2)
        Dim rightCard = modernStyle.CreateCard(10)
        rightCard.Controls.Add(rightLayout)

        Dim body As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1, .Padding = New Padding(18, 12, 18, 12)}
        ' The editor column keeps a fixed 470-pixel width; only the preview column grows with the
        ' window.
        body.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 470.0F))
        body.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        body.Controls.Add(editorCard, 0, 0)
        body.Controls.Add(rightCard, 1, 0)

        Dim footer As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False, .Padding = New Padding(18, 10, 18, 10), .BackColor = Color.White}
        ' The footer flows right to left, so cancel, added first, ends up at the far right with
        ' apply to its left.
        footer.Controls.Add(cancelTransitionButton)
        footer.Controls.Add(applyTransitionButton)
        Controls.Add(modernStyle.CreateRoot(modernStyle.CreateHeader("Дорожное сопряжение", "Профиль задаётся слева направо: крайние точки — выходы на землю, Z абсолютные, XY локальные."), body, footer))

        contentToolTip.SetToolTip(addGuidePointButton, "Выберите сторону, затем укажите новую точку направляющей на плане.")
        contentToolTip.SetToolTip(alignDaylightButton, "Явно обновить только две крайние Z целевого сечения по основанию или резервной отметке.")
        ' Only puts the plan editor into add mode; the clicked point comes back through
        ' GuidePointRequested.
        AddHandler addGuidePointButton.Click, Sub() transitionPlanEditor.BeginAddGuidePoint(CurrentGuideSide())
        AddHandler alignDaylightButton.Click, Sub() TryAlignDaylight()
        AddHandler importRoadSectionButton.Click, Sub() RequestCadAction(BridgeConeRoadTransitionCadRequestKind.ImportRoadSection)
        AddHandler pickTargetPointButton.Click, Sub() RequestCadAction(BridgeConeRoadTransitionCadRequestKind.MoveTargetPoint)
        AddHandler pickGuidePointButton.Click, Sub() RequestCadAction(BridgeConeRoadTransitionCadRequestKind.AppendGuidePoint)
        AddHandler pickExtentButton.Click, Sub() RequestCadAction(BridgeConeRoadTransitionCadRequestKind.SetExtent)
        AddHandler resetGuidesButton.Click, AddressOf ResetGuides
        ' The dialog closes only when the draft parses, resolves and previews. On failure it stays
        ' open, and the status line shows the reason.
        AddHandler applyTransitionButton.Click, Sub()
                                                     If TryApplyParameters() Then
                                                         DialogResult = DialogResult.OK
                                                         Close()
                                                     End If
                                                 End Sub
        AddHandler cancelTransitionButton.Click, Sub()
                                                     DialogResult = DialogResult.Cancel
                                                     Close()
                                                 End Sub
        AddHandler transitionPlanEditor.GuidePointRequested, Sub(side, x, y) AddGuidePointFromPlan(side, x, y)
        AddHandler transitionPlanEditor.ExtentPointRequested, Sub(side, x, y) ApplyExtentFromPlan(side, x, y)
        ' Deleting rows rebuilds at once; typed cell values rebuild only when the edit ends.
        For Each grid In New DataGridView() {targetSectionGrid, leftGuideGrid, rightGuideGrid}
            AddHandler grid.CellEndEdit, Sub() If Not loading Then TryRefreshPreview()
            AddHandler grid.RowsRemoved, Sub() If Not loading Then TryRefreshPreview()
        Next
        ' Text boxes rebuild on Leave rather than on each keystroke, so half-typed numbers are not
        ' reported as errors.
        For Each numericInput In New TextBox() {leftCrestIndexInput, rightCrestIndexInput, leftExtentInput, rightExtentInput}
            AddHandler numericInput.Leave, Sub() If Not loading Then TryRefreshPreview()
        Next
        UpdateCadButtons()
    End Sub

    ''' <summary>
    ''' ReadDraft reads cells by position (0 = X, 1 = Y, 2 = Z), so the columns must keep this
    ''' order.
    ''' </summary>
    Private Sub ConfigurePointGrid(grid As DataGridView, includeZ As Boolean)
        modernStyle.ConfigureGrid(grid, False)
        grid.AutoGenerateColumns = False
        grid.AllowUserToAddRows = True
        grid.AllowUserToDeleteRows = True
        grid.Columns.Clear()
        grid.Columns.Add(PointColumn("X", "X, м"))
        grid.Columns.Add(PointColumn("Y", "Y, м"))
        If includeZ Then
            grid.Columns.Add(PointColumn("Z", "Z, м"))
        End If
    End Sub

    ''' <summary>
    ''' Creates one button per tab page, with the page in Tag, and keeps the button of the selected
    ''' page highlighted.
    ''' </summary>
    Private Sub ConfigurePageNavigation(navigation As FlowLayoutPanel, tabs As TabControl)
        If tabs.TabPages.Count > 0 AndAlso tabs.SelectedIndex < 0 Then
            tabs.SelectedIndex = 0
        End If

        For Each page As TabPage In tabs.TabPages
            ' Button width is the bold text width plus 24 pixels, but at least 78. A label 40
            ' pixels wide gives 78; one 70 pixels wide gives 94.
            Dim textWidth = TextRenderer.MeasureText(page.Text, modernStyle.BoldFont, Size.Empty, TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding).Width
            Dim pageButton As New Button() With {
                .Text = page.Text,
                .Tag = page,
                .Width = Math.Max(78, textWidth + 24),
                .Height = 30,
                .Padding = New Padding(8, 0, 8, 0),
                .Margin = New Padding(0, 0, 6, 6)
            }
            modernStyle.ConfigureButton(pageButton, ReferenceEquals(page, tabs.SelectedTab))
            AddHandler pageButton.Click, Sub(sender, e)
                                             Dim targetPage = TryCast(DirectCast(sender, Button).Tag, TabPage)
                                             ' Guards against a page removed after the buttons
                                             ' were built.
                                             If targetPage IsNot Nothing AndAlso tabs.TabPages.Contains(targetPage) Then
                                                 tabs.SelectedTab = targetPage
                                             End If
                                         End Sub
            navigation.Controls.Add(pageButton)
        Next

        ' Restyles every button on each selection change, whatever caused it, so code that sets
        ' SelectedIndex (as RestoreEditorState does) also updates the highlight.
        AddHandler tabs.SelectedIndexChanged,
            Sub()
                For Each navigationButton In navigation.Controls.OfType(Of Button)()
                    modernStyle.ConfigureButton(navigationButton, ReferenceEquals(navigationButton.Tag, tabs.SelectedTab))
                Next
            End Sub
    End Sub

    ''' <summary>
    ''' Stacks the navigation strip, sized to its content, above the tab control, which takes the
    ''' rest of the height.
    ''' </summary>
    Private Shared Function CreateTabHost(navigation As FlowLayoutPanel,
                                          tabs As TabControl) As TableLayoutPanel
        Dim host As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Margin = Padding.Empty,
            .Padding = Padding.Empty
        }
        host.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        host.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        host.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        host.Controls.Add(navigation, 0, 0)
        host.Controls.Add(tabs, 0, 1)
        Return host
    End Function

    ''' <summary>
    ''' Sets up a 2 by 2 grid whose auto-sized columns and rows fit their buttons.
    ''' </summary>
    Private Shared Sub ConfigureToolGrid(toolLayout As TableLayoutPanel)
        toolLayout.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        toolLayout.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        toolLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        toolLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        toolLayout.Padding = New Padding(4)
        For Each child As Control In toolLayout.Controls
            child.Margin = New Padding(3)
        Next
    End Sub

    ''' <summary>
    ''' Wraps a tool grid in an auto-sizing group box. The content is pinned to the group's
    ''' DisplayRectangle origin, so it stays below the caption.
    ''' </summary>
    Private Function CreateToolGroup(captionValue As String, content As TableLayoutPanel) As GroupBox
        Dim group As New GroupBox() With {
            .Text = captionValue,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Font = modernStyle.RegularFont,
            .Padding = New Padding(5),
            .Margin = New Padding(0, 0, 8, 6)
        }
        group.Controls.Add(content)
        content.Location = group.DisplayRectangle.Location
        ' Re-pins the content on each layout pass, because DisplayRectangle changes with font and
        ' padding.
        AddHandler group.Layout,
            Sub()
                Dim displayLocation = group.DisplayRectangle.Location
                ' Assigns only on a real change, so moving the child does not start endless layout
                ' passes.
                If content.Location <> displayLocation Then content.Location = displayLocation
            End Sub
        Return group
    End Function

    ''' <summary>
    ''' The "0.###" format affects only display: 1.23456 shows as 1.235, but the cell keeps the full
    ''' value that ReadDraft parses.
    ''' </summary>
    Private Shared Function PointColumn(columnName As String, captionText As String) As DataGridViewTextBoxColumn
        Return New DataGridViewTextBoxColumn() With {
            .Name = columnName,
            .HeaderText = captionText,
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
            .DefaultCellStyle = New DataGridViewCellStyle() With {.Format = "0.###"}
        }
    End Function

    Private Shared Function Caption(textValue As String) As Label
        Return New Label() With {.Text = textValue, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}
    End Function

    ''' <summary>
    ''' Replaces all grid rows and text boxes with the given draft. The loading flag is cleared in
    ''' Finally, so an exception cannot leave refreshes switched off.
    ''' </summary>
    Private Sub LoadDraft(value As BridgeConeStandardRoadTransitionParameters)
        loading = True
        Try
            targetSectionGrid.Rows.Clear()
            leftGuideGrid.Rows.Clear()
            rightGuideGrid.Rows.Clear()
            If value.TargetSection IsNot Nothing Then
                For Each point In value.TargetSection
                    If point Is Nothing Then
                        ' A null point becomes an empty row. ReadDraft then rejects it as a
                        ' non-number until the user fills it in.
                        targetSectionGrid.Rows.Add(New Object(2) {})
                    Else
                        targetSectionGrid.Rows.Add(point.X, point.Y, point.Z)
                    End If
                Next
            End If
            If value.LeftGuideNodes IsNot Nothing Then
                For Each point In value.LeftGuideNodes
                    If point Is Nothing Then
                        leftGuideGrid.Rows.Add(New Object(1) {})
                    Else
                        leftGuideGrid.Rows.Add(point.X, point.Y)
                    End If
                Next
            End If
            If value.RightGuideNodes IsNot Nothing Then
                For Each point In value.RightGuideNodes
                    If point Is Nothing Then
                        rightGuideGrid.Rows.Add(New Object(1) {})
                    Else
                        rightGuideGrid.Rows.Add(point.X, point.Y)
                    End If
                Next
            End If
            ' The stored crest indices are zero-based; the boxes show one-based row numbers.
            ' TargetLeftCrestIndex 2 shows as "3", and ReadDraft subtracts 1 again.
            leftCrestIndexInput.Text = (value.TargetLeftCrestIndex + 1).ToString(Globalization.CultureInfo.InvariantCulture)
            rightCrestIndexInput.Text = (value.TargetRightCrestIndex + 1).ToString(Globalization.CultureInfo.InvariantCulture)
            ' A missing extent shows as an empty box, which ParseOptional reads back as Nothing.
            leftExtentInput.Text = FormatOptional(value.LeftExtent)
            rightExtentInput.Text = FormatOptional(value.RightExtent)
        Finally
            loading = False
        End Try
    End Sub

    ''' <summary>
    ''' Captures raw cell values and text, not parsed numbers, so invalid input survives a round
    ''' trip through CAD. EndEdit first commits any cell still being edited.
    ''' </summary>
    Friend Function CaptureEditorState() As BridgeConeRoadTransitionEditorState
        targetSectionGrid.EndEdit()
        leftGuideGrid.EndEdit()
        rightGuideGrid.EndEdit()
        Return New BridgeConeRoadTransitionEditorState() With {
            .TargetRows = CaptureRows(targetSectionGrid),
            .LeftGuideRows = CaptureRows(leftGuideGrid),
            .RightGuideRows = CaptureRows(rightGuideGrid),
            .LeftCrestIndexText = leftCrestIndexInput.Text,
            .RightCrestIndexText = rightCrestIndexInput.Text,
            .LeftExtentText = leftExtentInput.Text,
            .RightExtentText = rightExtentInput.Text,
            .Enabled = draftEnabledValue,
            .SelectedTabIndex = previewTabs.SelectedIndex,
            .SelectedTargetRow = If(targetSectionGrid.CurrentCell Is Nothing, -1, targetSectionGrid.CurrentCell.RowIndex),
            .GuideSide = CurrentGuideSide()
        }
    End Function

    ''' <summary>
    ''' Works on a clone of the state. Rows and texts are restored under the loading flag, and a
    ''' single preview refresh runs at the end.
    ''' </summary>
    Friend Sub RestoreEditorState(state As BridgeConeRoadTransitionEditorState)
        If state Is Nothing Then
            Return
        End If
        Dim normalized As BridgeConeRoadTransitionEditorState = state.Clone()
        loading = True
        Try
            RestoreRows(targetSectionGrid, normalized.TargetRows)
            RestoreRows(leftGuideGrid, normalized.LeftGuideRows)
            RestoreRows(rightGuideGrid, normalized.RightGuideRows)
            leftCrestIndexInput.Text = normalized.LeftCrestIndexText
            rightCrestIndexInput.Text = normalized.RightCrestIndexText
            leftExtentInput.Text = normalized.LeftExtentText
            rightExtentInput.Text = normalized.RightExtentText
            draftEnabledValue = normalized.Enabled
            ' An out-of-range tab index is ignored, and the current tab is kept.
            If normalized.SelectedTabIndex >= 0 AndAlso normalized.SelectedTabIndex < previewTabs.TabPages.Count Then
                previewTabs.SelectedIndex = normalized.SelectedTabIndex
            End If
            ' Any side other than Right maps to the left entry.
            guideSideCombo.SelectedIndex = If(normalized.GuideSide = BridgeConeRoadTransitionGuideSide.Right, 1, 0)
            ' The saved row is selected again only if it still exists and is not the placeholder
            ' row for new entries.
            If normalized.SelectedTargetRow >= 0 AndAlso normalized.SelectedTargetRow < targetSectionGrid.Rows.Count AndAlso
               Not targetSectionGrid.Rows(normalized.SelectedTargetRow).IsNewRow Then
                targetSectionGrid.CurrentCell = targetSectionGrid.Rows(normalized.SelectedTargetRow).Cells(0)
            End If
        Finally
            loading = False
        End Try
        TryRefreshPreview()
    End Sub

    ''' <summary>
    ''' Validates the chosen action, snapshots the editor state and a draft, then closes with Retry
    ''' so the caller performs the CAD pick. Nothing happens while CAD picking is disabled.
    ''' </summary>
    Friend Sub RequestCadAction(kind As BridgeConeRoadTransitionCadRequestKind)
        If Not allowCadPickingValue Then
            Return
        End If
        Dim state = CaptureEditorState()
        Dim target = -1
        Dim guideSide = CurrentGuideSide()
        Dim guide As List(Of BridgeConeDesignPoint) = Nothing
        Select Case kind
            Case BridgeConeRoadTransitionCadRequestKind.MoveTargetPoint
                ' Moving a target point needs a real selected profile row; the empty new-entry row
                ' does not count.
                If targetSectionGrid.CurrentCell Is Nothing OrElse targetSectionGrid.CurrentCell.OwningRow.IsNewRow Then
                    SetStatus("Выберите строку профиля дороги.", True)
                    Return
                End If
                target = targetSectionGrid.CurrentCell.RowIndex
            Case BridgeConeRoadTransitionCadRequestKind.SetExtent
                guide = transitionPlanEditor.GetFullGuide(guideSide)
                ' Picking a length means projecting onto the guide, which needs at least two
                ' points on the chosen side.
                If guide Is Nothing OrElse guide.Count < 2 Then
                    SetStatus("Направляющая бровки для выбора длины не построена.", True)
                    Return
                End If
            ' Importing a section or appending a guide point needs no extra selection.
            Case BridgeConeRoadTransitionCadRequestKind.ImportRoadSection, BridgeConeRoadTransitionCadRequestKind.AppendGuidePoint
            ' Unknown kinds are ignored without closing the dialog.
            Case Else
                Return
        End Select
        Dim draft As BridgeConeStandardRoadTransitionParameters = Nothing
        ' An unparseable grid still yields a draft: the last one that resolved is used instead.
        Try
            draft = ReadDraft()
            draft.Enabled = draftEnabledValue
        Catch
            draft = CloneTransition(lastTypedDraftValue)
        End Try
        requestValue = New BridgeConeRoadTransitionCadRequest(kind, target, guideSide, guide)
        requestDraftValue = CloneTransition(draft)
        requestedEditorStateValue = state.Clone()
        ' Retry tells the caller that this close is a CAD round trip, not an apply or a cancel.
        DialogResult = DialogResult.Retry
        Close()
    End Sub

    ''' <summary>
    ''' With the authored guides cleared, EditorGuide falls back to a straight line from the source
    ''' crest to the target crest, and the extents become unset.
    ''' </summary>
    Private Sub ResetGuides(sender As Object, e As EventArgs)
        leftGuideGrid.Rows.Clear()
        rightGuideGrid.Rows.Clear()
        leftExtentInput.Text = String.Empty
        rightExtentInput.Text = String.Empty
        TryRefreshPreview()
    End Sub

    ''' <summary>
    ''' The null check covers calls that come before InitializeDialog has created the CAD group.
    ''' </summary>
    Private Sub UpdateCadButtons()
        For Each cadButton In New Button() {
            importRoadSectionButton, pickTargetPointButton, pickGuidePointButton, pickExtentButton}
            cadButton.Enabled = allowCadPickingValue
        Next
        If roadTransitionCadToolsGroup IsNot Nothing Then
            roadTransitionCadToolsGroup.Visible = allowCadPickingValue
        End If
    End Sub

    ''' <summary>
    ''' Copies the cell values of each authored row into its own array; the placeholder row for new
    ''' entries is skipped.
    ''' </summary>
    Private Shared Function CaptureRows(grid As DataGridView) As List(Of Object())
        Dim rows As New List(Of Object())
        For Each row In AuthoredRows(grid)
            Dim values(row.Cells.Count - 1) As Object
            For index = 0 To row.Cells.Count - 1
                values(index) = row.Cells(index).Value
            Next
            rows.Add(values)
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Clears the grid first. A null list leaves it empty, and a null row array becomes an empty
    ''' row.
    ''' </summary>
    Private Shared Sub RestoreRows(grid As DataGridView, rows As List(Of Object()))
        grid.Rows.Clear()
        If rows Is Nothing Then
            Return
        End If
        For Each row In rows
            If row Is Nothing Then
                grid.Rows.Add()
            Else
                grid.Rows.Add(CType(row.Clone(), Object()))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs four stages, and a failure at any stage shows its message and leaves the editor with as
    ''' much as was built. A parse failure marks the plan editor as failed. A request failure shows
    ''' the raw points. A plan failure shows the request without a plan. A preview failure shows the
    ''' plan without 3D geometry. Returns True only when every stage succeeds.
    ''' </summary>
    Friend Function TryRefreshPreview() As Boolean
        Dim draft As BridgeConeStandardRoadTransitionParameters = Nothing
        Dim transitionRequest As BridgeConeRoadTransitionRequest = Nothing
        Dim plan As BridgeConeRoadTransitionPlanResult = Nothing
        Try
            draft = ReadDraft()
        Catch ex As Exception
            transitionPlanEditor.SetBuildSucceeded(False)
            ClearFullPreview()
            SetStatus(ex.Message, True)
            Return False
        End Try

        Try
            transitionRequest = CreateRequest(draft)
        Catch ex As Exception
            SetSemanticEditorDraft(draft)
            ClearFullPreview()
            SetStatus(ex.Message, True)
            Return False
        End Try

        Try
            plan = BridgeConeRoadTransitionGeometry.ResolvePlan(transitionRequest)
            ' The fallback draft advances only once a plan has resolved, so DraftParameters never
            ' falls back to a draft that cannot be planned.
            lastTypedDraftValue = CloneTransition(draft)
        Catch ex As Exception
            SetEditorDraft(transitionRequest, Nothing, Nothing, False)
            ClearFullPreview()
            SetStatus(ex.Message, True)
            Return False
        End Try

        Try
            Dim fullDraft = CloneTransition(draft)
            ' The preview is always built with the transition enabled, even when the stored draft
            ' is disabled.
            fullDraft.Enabled = True
            Dim previewResult = previewBuilder(fullDraft)
            If previewResult Is Nothing Then
                Throw New InvalidOperationException("Полный предпросмотр сопряжения не построен.")
            End If
            ' Assigning the geometry to the 3D control has its own handler. If only the display
            ' fails, the plan editor still gets the built geometry, and the status says the
            ' geometry exists.
            Try
                fullPreview.Geometry = previewResult
            Catch ex As Exception
                fullPreview.Geometry = Nothing
                SetEditorDraft(transitionRequest, plan, previewResult, False)
                SetStatus("Геометрия построена, но 3D-вид недоступен: " & ex.Message, True)
                Return False
            End Try
            SetEditorDraft(transitionRequest, plan, previewResult, True)
            ' A terrain fallback warning is shown as a normal message, not as an error.
            Dim warning = GetTerrainWarning(previewResult)
            SetStatus(If(String.IsNullOrWhiteSpace(warning), "План и полный предпросмотр актуальны.", warning), False)
            Return True
        Catch ex As Exception
            SetEditorDraft(transitionRequest, plan, Nothing, False)
            ClearFullPreview()
            SetStatus("Полный предпросмотр: " & ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Refreshes first, then parses and resolves again on a fresh read. Acceptance forces Enabled
    ''' to True, so applying always turns the transition on.
    ''' </summary>
    Friend Function TryApplyParameters() As Boolean
        If Not TryRefreshPreview() Then
            Return False
        End If
        Try
            Dim draft = ReadDraft()
            BridgeConeRoadTransitionGeometry.ResolvePlan(CreateRequest(draft))
            draft.Enabled = True
            acceptedValue = CloneTransition(draft)
            Return True
        Catch ex As Exception
            SetStatus(ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets Z of the first and last authored target rows to the ground height. With a
    ''' constant-elevation ground mode both take GroundElevation. Otherwise the terrain sampler is
    ''' queried at the two ends of the resolved section, and GroundElevation is used only when
    ''' coverage is missing and fallback is allowed.
    ''' </summary>
    Friend Function TryAlignDaylight() As Boolean
        Dim usedGroundFallback As Boolean
        Dim baseElevation As Double
        Dim rightGroundElevation As Double
        Dim foundLeftGroundHeight As Boolean
        Dim foundRightGroundHeight As Boolean
        Dim draft As BridgeConeStandardRoadTransitionParameters
        Dim plan As BridgeConeRoadTransitionPlanResult
        Try
            draft = ReadDraft()
            plan = BridgeConeRoadTransitionGeometry.ResolvePlan(CreateRequest(draft))
        Catch ex As Exception
            SetStatus(ex.Message, True)
            Return False
        End Try

        ' Fewer than two effective points gives no ends to align; returns False without changing
        ' the status.
        If plan.EffectiveTargetSection.Count < 2 Then
            Return False
        End If
        If baseGeometry.Parameters.GroundMode = BridgeConeDesignGroundMode.ConstantElevation Then
            baseElevation = baseGeometry.Parameters.GroundElevation
            rightGroundElevation = baseElevation
        Else
            If terrainSampler Is Nothing Then
                SetStatus("Источник ЦМР для выравнивания не подключён.", True)
                Return False
            End If
            Dim leftSampleError As Exception = Nothing
            Dim rightSampleError As Exception = Nothing
            ' Sampling uses the ends of the resolved section, while the heights are written to the
            ' first and last grid rows.
            Dim leftEndpoint = plan.EffectiveTargetSection(0)
            Dim rightEndpoint = plan.EffectiveTargetSection(plan.EffectiveTargetSection.Count - 1)
            ' Each side is sampled in its own Try, so both are attempted before an error is
            ' reported; the left error wins when both fail.
            Try
                foundLeftGroundHeight = terrainSampler(leftEndpoint.X, leftEndpoint.Y, baseElevation)
            Catch ex As Exception
                leftSampleError = ex
            End Try
            Try
                foundRightGroundHeight = terrainSampler(rightEndpoint.X, rightEndpoint.Y, rightGroundElevation)
            Catch ex As Exception
                rightSampleError = ex
            End Try
            If leftSampleError IsNot Nothing OrElse rightSampleError IsNot Nothing Then
                SetStatus((If(leftSampleError, rightSampleError)).Message, True)
                Return False
            End If
            ' AndAlso binds tighter than OrElse, so a height counts as invalid only when the
            ' sampler reported it as found.
            If foundLeftGroundHeight AndAlso Not IsFinite(baseElevation) OrElse
               foundRightGroundHeight AndAlso Not IsFinite(rightGroundElevation) Then
                SetStatus("ЦМР вернула недопустимую отметку.", True)
                Return False
            End If
            ' Missing coverage at either end replaces both heights. If the left end is found at
            ' 152.4 but the right end is not, both ends still get GroundElevation.
            If Not foundLeftGroundHeight OrElse Not foundRightGroundHeight Then
                If Not baseGeometry.Parameters.AllowTerrainFallback Then
                    SetStatus("ЦМР не покрывает обе крайние точки целевого сечения.", True)
                    Return False
                End If
                baseElevation = baseGeometry.Parameters.GroundElevation
                rightGroundElevation = baseElevation
                usedGroundFallback = True
            End If
        End If
        If Not IsFinite(baseElevation) OrElse Not IsFinite(rightGroundElevation) Then
            SetStatus("Отметка основания недопустима.", True)
            Return False
        End If
        ' Cell 2 is the Z column. Only the two end rows change; the other profile points keep
        ' their heights.
        Dim rows = AuthoredRows(targetSectionGrid)
        If rows.Count < 2 Then Return False
        rows(0).Cells(2).Value = baseElevation
        rows(rows.Count - 1).Cells(2).Value = rightGroundElevation
        ' After a fallback, the fallback note goes first, and any other message from the refresh,
        ' such as a terrain warning, is appended; the standard success text is dropped.
        If TryRefreshPreview() AndAlso usedGroundFallback Then
            Dim currentStatus = statusLabel.Text
            Dim fallbackMessage = "Крайние Z выровнены по резервной отметке основания."
            If Not String.IsNullOrWhiteSpace(currentStatus) AndAlso
               Not String.Equals(currentStatus, "План и полный предпросмотр актуальны.", StringComparison.Ordinal) Then
                fallbackMessage &= " " & currentStatus
            End If
            SetStatus(fallbackMessage, False)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Turns a plan click into an active guide length by projecting it onto that side's guide. The
    ''' "R" format keeps the exact double, so the round trip through the text box does not change
    ''' it.
    ''' </summary>
    Friend Function ApplyExtentFromPlan(side As BridgeConeRoadTransitionGuideSide, x As Double, y As Double) As Boolean
        If Not IsFinite(x) OrElse Not IsFinite(y) Then Return False
        Dim extent As Double
        If Not transitionPlanEditor.TryProjectExtent(side, x, y, extent) Then
            Return False
        End If
        If side = BridgeConeRoadTransitionGuideSide.Left Then
            leftExtentInput.Text = extent.ToString("R", Globalization.CultureInfo.InvariantCulture)
        Else
            rightExtentInput.Text = extent.ToString("R", Globalization.CultureInfo.InvariantCulture)
        End If
        TryRefreshPreview()
        Return True
    End Function

    ''' <summary>
    ''' Appends the clicked point to the end of the side's grid, so guide nodes keep the order in
    ''' which they were clicked.
    ''' </summary>
    Friend Function AddGuidePointFromPlan(side As BridgeConeRoadTransitionGuideSide, x As Double, y As Double) As Boolean
        If Not IsFinite(x) OrElse Not IsFinite(y) Then Return False
        Dim grid = If(side = BridgeConeRoadTransitionGuideSide.Left, leftGuideGrid, rightGuideGrid)
        grid.Rows.Add(x, y)
        TryRefreshPreview()
        Return True
    End Function

    ''' <summary>
    ''' Commits pending cell edits, then parses every control. It throws InvalidDataException at the
    ''' first bad value, with a caption naming the field, and TryRefreshPreview shows that message.
    ''' </summary>
    Private Function ReadDraft() As BridgeConeStandardRoadTransitionParameters
        targetSectionGrid.EndEdit()
        leftGuideGrid.EndEdit()
        rightGuideGrid.EndEdit()

        ' Row numbers typed as 1-based become zero-based indices. Crest row "1" is stored as 0.
        Dim value As New BridgeConeStandardRoadTransitionParameters() With {
            .Enabled = draftEnabledValue,
            .TargetLeftCrestIndex = ParseIndex(leftCrestIndexInput, "Левая бровка") - 1,
            .TargetRightCrestIndex = ParseIndex(rightCrestIndexInput, "Правая бровка") - 1,
            .LeftExtent = ParseOptional(leftExtentInput, "Активная длина слева"),
            .RightExtent = ParseOptional(rightExtentInput, "Активная длина справа")
        }
        For Each row In AuthoredRows(targetSectionGrid)
            value.TargetSection.Add(New BridgeConeRoadTransitionPoint() With {
                .X = ParseCell(row.Cells(0), "X целевого сечения"),
                .Y = ParseCell(row.Cells(1), "Y целевого сечения"),
                .Z = ParseCell(row.Cells(2), "Z целевого сечения")})
        Next
        ReadGuide(leftGuideGrid, value.LeftGuideNodes, "левой направляющей")
        ReadGuide(rightGuideGrid, value.RightGuideNodes, "правой направляющей")
        Return value
    End Function

    ''' <summary>
    ''' Builds the request on an enabled copy. Daylight tolerance falls back to 0.000001 when the
    ''' base value is non-finite or not positive. The step is ApproachLength/20 but at least 0.01: a
    ''' length of 12 gives 0.6, and 0.1 gives 0.005, raised to 0.01.
    ''' </summary>
    Private Function CreateRequest(candidate As BridgeConeStandardRoadTransitionParameters) As BridgeConeRoadTransitionRequest
        Dim fullCandidate = CloneTransition(candidate)
        fullCandidate.Enabled = True
        Dim tolerance = If(IsFinite(baseGeometry.DaylightTolerance) AndAlso baseGeometry.DaylightTolerance > 0.0, baseGeometry.DaylightTolerance, 0.000001)
        Return BridgeConeDesignGeometry.CreateStandardRoadTransitionRequest(
            baseGeometry, fullCandidate, BridgeConeDesignGeometry.CreateStandardReference(baseGeometry.Parameters.StandardReference),
            Math.Max(0.01, baseGeometry.Parameters.ApproachLength / 20.0), 8, tolerance)
    End Function

    ''' <summary>
    ''' Indexes the source and target sections by the request's crest indices. A request that was
    ''' built successfully is assumed to hold valid indices.
    ''' </summary>
    Private Sub SetEditorDraft(transitionRequest As BridgeConeRoadTransitionRequest,
                               plan As BridgeConeRoadTransitionPlanResult,
                               previewResult As BridgeConeDesignGeometryResult,
                               buildSucceeded As Boolean)
        Dim leftGuide = EditorGuide(transitionRequest.LeftGuide, transitionRequest.SourceSection(transitionRequest.SourceLeftCrestIndex), transitionRequest.TargetSection(transitionRequest.TargetLeftCrestIndex))
        Dim rightGuide = EditorGuide(transitionRequest.RightGuide, transitionRequest.SourceSection(transitionRequest.SourceRightCrestIndex), transitionRequest.TargetSection(transitionRequest.TargetRightCrestIndex))
        transitionPlanEditor.SetDraft(baseGeometry, transitionRequest.TargetSection, leftGuide, rightGuide, plan, previewResult, buildSucceeded)
    End Sub

    ''' <summary>
    ''' Used when no request could be built, so the plan editor still shows the typed points and
    ''' guides. No plan or preview is passed, and the build is marked as failed.
    ''' </summary>
    Private Sub SetSemanticEditorDraft(candidate As BridgeConeStandardRoadTransitionParameters)
        Dim targetSection As List(Of BridgeConeDesignPoint) = candidate.TargetSection.
            Select(Function(pointValue) New BridgeConeDesignPoint(pointValue.X, pointValue.Y, pointValue.Z)).ToList()
        Dim leftGuide As List(Of BridgeConeDesignPoint) = SemanticEditorGuide(
            candidate.LeftGuideNodes, targetSection, candidate.TargetLeftCrestIndex, True)
        Dim rightGuide As List(Of BridgeConeDesignPoint) = SemanticEditorGuide(
            candidate.RightGuideNodes, targetSection, candidate.TargetRightCrestIndex, False)
        transitionPlanEditor.SetDraft(baseGeometry, targetSection, leftGuide, rightGuide, Nothing, Nothing, False)
    End Sub

    ''' <summary>
    ''' Authored guides start at the base crest and take its Z for every node, or 0 without one.
    ''' With no authored nodes, a straight crest-to-target segment is drawn only for an interior
    ''' crest index. With five target points, index 2 gives two points; 0 or 4 gives an empty guide.
    ''' </summary>
    Private Function SemanticEditorGuide(authored As List(Of BridgeConeCrestPathPoint),
                                         target As List(Of BridgeConeDesignPoint),
                                         targetCrestIndex As Integer,
                                         leftSide As Boolean) As List(Of BridgeConeDesignPoint)
        Dim result As New List(Of BridgeConeDesignPoint)()
        Dim baseCrest As BridgeConeDesignPoint = Nothing
        Dim hasBaseCrest As Boolean = TryBaseCrest(leftSide, baseCrest)
        If authored IsNot Nothing AndAlso authored.Count > 0 Then
            If hasBaseCrest Then
                result.Add(baseCrest)
            End If
            Dim elevation As Double = If(hasBaseCrest, baseCrest.Z, 0.0)
            For Each point As BridgeConeCrestPathPoint In authored
                result.Add(New BridgeConeDesignPoint(point.X, point.Y, elevation))
            Next
        ElseIf hasBaseCrest AndAlso targetCrestIndex > 0 AndAlso targetCrestIndex < target.Count - 1 Then
            result.Add(baseCrest)
            result.Add(target(targetCrestIndex))
        End If
        Return result
    End Function

    ''' <summary>
    ''' Takes the first point of the first (left) or last (right) design-grid column. Fewer than two
    ''' columns, or an empty column, means there is no base crest.
    ''' </summary>
    Private Function TryBaseCrest(leftSide As Boolean, ByRef pointValue As BridgeConeDesignPoint) As Boolean
        If baseGeometry.DesignGrid Is Nothing OrElse baseGeometry.DesignGrid.Count < 2 Then
            Return False
        End If
        Dim column As Integer = If(leftSide, 0, baseGeometry.DesignGrid.Count - 1)
        Dim crest = baseGeometry.DesignGrid(column)
        If crest Is Nothing OrElse crest.Count = 0 Then
            Return False
        End If
        pointValue = crest(0)
        Return True
    End Function

    ''' <summary>
    ''' Authored guides are returned as they are. Otherwise a straight two-point guide runs from the
    ''' source crest to the target crest.
    ''' </summary>
    Private Shared Function EditorGuide(authored As List(Of BridgeConeDesignPoint),
                                        sourceCrest As BridgeConeDesignPoint,
                                        targetCrest As BridgeConeDesignPoint) As List(Of BridgeConeDesignPoint)
        If authored IsNot Nothing AndAlso authored.Count > 0 Then
            Return authored
        End If
        Return New List(Of BridgeConeDesignPoint)() From {sourceCrest, targetCrest}
    End Function

    ''' <summary>
    ''' Appends to the supplied list instead of replacing it; ReadDraft passes the lists of a
    ''' freshly created parameters object.
    ''' </summary>
    Private Shared Sub ReadGuide(grid As DataGridView, target As List(Of BridgeConeCrestPathPoint), captionText As String)
        For Each row In AuthoredRows(grid)
            target.Add(New BridgeConeCrestPathPoint() With {
                .X = ParseCell(row.Cells(0), "X " & captionText),
                .Y = ParseCell(row.Cells(1), "Y " & captionText)})
        Next
    End Sub

    ''' <summary>
    ''' Excludes the placeholder row that a DataGridView shows when users may add rows, so it is
    ''' never parsed or captured.
    ''' </summary>
    Private Shared Function AuthoredRows(grid As DataGridView) As List(Of DataGridViewRow)
        Return grid.Rows.Cast(Of DataGridViewRow)().Where(Function(row) Not row.IsNewRow).ToList()
    End Function

    ''' <summary>
    ''' Doubles written by code, such as aligned Z values, are used directly. Anything else is
    ''' parsed as text, so an empty cell (Nothing becomes an empty string) is rejected as a
    ''' non-number.
    ''' </summary>
    Private Shared Function ParseCell(cell As DataGridViewCell, captionText As String) As Double
        If TypeOf cell.Value Is Double Then
            Dim numericValue As Double = DirectCast(cell.Value, Double)
            If Not IsFinite(numericValue) Then
                Throw New InvalidDataException(captionText & " должна быть конечным числом.")
            End If
            Return numericValue
        End If
        Return ParseNumber(Convert.ToString(cell.Value, Globalization.CultureInfo.InvariantCulture), captionText)
    End Function

    ''' <summary>
    ''' Accepts only positive integers in invariant format; "0", "-2", "1.5" and an empty box are
    ''' all rejected with the field's caption.
    ''' </summary>
    Private Shared Function ParseIndex(inputBox As TextBox, captionText As String) As Integer
        Dim value As Integer
        If Not Integer.TryParse(inputBox.Text.Trim(), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, value) OrElse value <= 0 Then
            Throw New InvalidDataException(captionText & " должна быть задана положительным номером строки.")
        End If
        Return value
    End Function

    ''' <summary>
    ''' A blank box means no value; any other text must parse as a finite number.
    ''' </summary>
    Private Shared Function ParseOptional(inputBox As TextBox, captionText As String) As Double?
        If String.IsNullOrWhiteSpace(inputBox.Text) Then
            Return Nothing
        End If
        Return ParseNumber(inputBox.Text, captionText)
    End Function

    ''' <summary>
    ''' Tries the invariant culture first, then the current culture. "2.5" passes at once. "2,5"
    ''' fails the invariant parse and succeeds in a culture with a comma decimal separator. Strings
    ''' such as "NaN" parse but are then rejected as non-finite.
    ''' </summary>
    Private Shared Function ParseNumber(textValue As String, captionText As String) As Double
        Dim value As Double
        Dim clean = (If(textValue, String.Empty)).Trim()
        If Not Double.TryParse(clean, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value) AndAlso
           Not Double.TryParse(clean, Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, value) Then
            Throw New InvalidDataException(captionText & " должна быть конечным числом.")
        End If
        If Not IsFinite(value) Then
            Throw New InvalidDataException(captionText & " должна быть конечным числом.")
        End If
        Return value
    End Function

    Private Function CurrentGuideSide() As BridgeConeRoadTransitionGuideSide
        Return If(guideSideCombo.SelectedIndex = 1, BridgeConeRoadTransitionGuideSide.Right, BridgeConeRoadTransitionGuideSide.Left)
    End Function

    ''' <summary>
    ''' Clearing the 3D view swallows its own errors, so the message that caused the clear is not
    ''' replaced.
    ''' </summary>
    Private Sub ClearFullPreview()
        Try
            fullPreview.Geometry = Nothing
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Errors show in red, other messages in the muted text colour; the tooltip repeats the full
    ''' text when the label truncates it.
    ''' </summary>
    Private Sub SetStatus(message As String, isError As Boolean)
        statusLabel.Text = If(message, String.Empty)
        statusLabel.ForeColor = If(isError, Color.FromArgb(185, 28, 28), BridgeModernDialogStyle.MutedTextColor)
        contentToolTip.SetToolTip(statusLabel, statusLabel.Text)
    End Sub

    Private Shared Function FormatOptional(value As Double?) As String
        Return If(value.HasValue, value.Value.ToString("R", Globalization.CultureInfo.InvariantCulture), String.Empty)
    End Function

    ''' <summary>
    ''' Deep copy by a JSON round trip. Replace makes collections that the constructor already
    ''' created get replaced rather than appended to, which would otherwise double every point.
    ''' </summary>
    Private Shared Function CloneTransition(source As BridgeConeStandardRoadTransitionParameters) As BridgeConeStandardRoadTransitionParameters
        If source Is Nothing Then
            Return Nothing
        End If
        Return JsonConvert.DeserializeObject(Of BridgeConeStandardRoadTransitionParameters)(
            JsonConvert.SerializeObject(source),
            New JsonSerializerSettings() With {.ObjectCreationHandling = ObjectCreationHandling.Replace})
    End Function

    ''' <summary>
    ''' Returns text only when the preview's terrain resolution reports a fallback; otherwise an
    ''' empty string, which TryRefreshPreview treats as "no warning".
    ''' </summary>
    Private Shared Function GetTerrainWarning(previewResult As BridgeConeDesignGeometryResult) As String
        If previewResult Is Nothing OrElse previewResult.TerrainResolution Is Nothing OrElse
           Not previewResult.TerrainResolution.UsedFallback Then
            Return String.Empty
        End If
        Return If(previewResult.TerrainResolution.Warning, String.Empty)
    End Function

    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    ''' <summary>
    ''' A tab control whose header strip collapses to 1-pixel flat buttons and whose pages fill the
    ''' whole client area, so page changes must come from outside the control.
    ''' </summary>
    Private NotInheritable Class RoadTransitionTabControl
        Inherits TabControl

        Friend Sub New()
            Appearance = TabAppearance.FlatButtons
            SizeMode = TabSizeMode.Fixed
            ItemSize = New Size(1, 1)
            Padding = New Point(0, 0)
            Multiline = False
            TabStop = False
        End Sub

        ''' <summary>
        ''' Returning the full client rectangle stops the base control from reserving room for
        ''' headers or borders around the page.
        ''' </summary>
        Public Overrides ReadOnly Property DisplayRectangle As Rectangle
            Get
                Return ClientRectangle
            End Get
        End Property
    End Class
End Class
