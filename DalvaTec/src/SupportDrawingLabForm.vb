Imports DalvaTec.DrawingCore

''' <summary>
''' The support-linked drawing lab («Опора — связанный чертёж», opened by
''' BridgeVoiceWindowRegistry.ShowSupportDrawingLab): a support of the plan is captured through the
''' source the factory makes, studied in a SupportDrawingStudySession behind a
''' SupportDrawingController, shown as an A3 sheet (front view and section) and published as SVG or
''' printed 1:1. Its settings are kept in SupportDrawingFileStore files. The counterpart of
''' ProjectionDrawingLabForm for a single support.
''' </summary>
Partial Public Class SupportDrawingLabForm

    ''' <summary>
    ''' Dialog filter shared by the open and save settings dialogs, so both offer only *.ibsupport
    ''' files.
    ''' </summary>
    Private Const SettingsFilter As String = "Настройки чертежа опоры (*.ibsupport)|*.ibsupport"

    ''' <summary>
    ''' Called once in the constructor for the long-lived listing source, and again each time a
    ''' support opens, so every controller gets a source of its own.
    ''' </summary>
    Private ReadOnly _factory As Func(Of ISupportDrawingSource)
    Private ReadOnly _modernStyle As New BridgeModernDialogStyle()
    Private _listSource As ISupportDrawingSource
    Private _controller As SupportDrawingController
    ''' <summary>
    ''' Set while the form fills its own controls, so the support combo, the hidden-lines box and
    ''' the group grid do not take those changes as user edits and reopen the support or write back
    ''' into the study.
    ''' </summary>
    Private _syncing As Boolean
    ''' <summary>
    ''' The settings file last opened or saved for the current support. Opening a support clears it,
    ''' and the save dialog uses its file name as the default.
    ''' </summary>
    Private _currentPath As String

    Public Sub New(factory As Func(Of ISupportDrawingSource))
        If factory Is Nothing Then Throw New ArgumentNullException(NameOf(factory))
        _factory = factory

        Text = "Опора — связанный чертёж"
        _modernStyle.ConfigureForm(Me, New Size(1400, 860), New Size(1100, 720))
        ' The controls must exist before LoadSupports, because it fills _supports and drives
        ' _preview.
        BuildInterface()

        ' The listing source stays open while the window is, so the list follows the plan.
        _listSource = factory()
        AddHandler _listSource.Changed, AddressOf StateChanged
        ' On a non-empty list this selects the first support and opens a controller for it. On an
        ' empty list it shows the "no supports" status instead.
        LoadSupports()
    End Sub

#Region "Interface"

    Private Sub BuildInterface()
        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .BackColor = BridgeModernDialogStyle.CanvasColor,
            .ColumnCount = 2,
            .RowCount = 1,
            .Padding = New Padding(18, 16, 18, 14)}
        ' The controls card has a fixed width of 430 and the preview card takes the remaining
        ' width.
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 430.0F))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        Dim controlsCard = _modernStyle.CreateCard(12)
        controlsCard.Margin = New Padding(0, 0, 12, 0)
        ' Ten stacked rows. Only row 4, the group grid, is sized in percent, so it absorbs any
        ' spare height while the other rows stay fixed.
        Dim host As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 10}
        host.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F))
        host.RowStyles.Add(New RowStyle(SizeType.Absolute, 36.0F))
        host.RowStyles.Add(New RowStyle(SizeType.Absolute, 46.0F))
        host.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F))
        host.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        host.RowStyles.Add(New RowStyle(SizeType.Absolute, 32.0F))
        host.RowStyles.Add(New RowStyle(SizeType.Absolute, 46.0F))
        host.RowStyles.Add(New RowStyle(SizeType.Absolute, 46.0F))
        host.RowStyles.Add(New RowStyle(SizeType.Absolute, 46.0F))
        host.RowStyles.Add(New RowStyle(SizeType.Absolute, 48.0F))

        host.Controls.Add(SectionLabel("Опора"), 0, 0)
        _supports.Dock = DockStyle.Fill
        _supports.DropDownStyle = ComboBoxStyle.DropDownList
        _supports.DisplayMember = NameOf(SupportDrawingSelection.Caption)
        _modernStyle.ConfigureCombo(_supports)
        AddHandler _supports.SelectedIndexChanged, Sub() If Not _syncing Then OpenSelectedSupport()
        host.Controls.Add(_supports, 0, 1)
        host.Controls.Add(ActionPanel(
            CommandButton("Обновить", AddressOf RefreshFromModel),
            CommandButton("Вписать виды", AddressOf FitViews),
            CommandButton("Вписать лист", Sub() _preview.FitSheet())), 0, 2)

        host.Controls.Add(SectionLabel("Элементы опоры"), 0, 3)
        ConfigureGroupGrid()
        host.Controls.Add(_groups, 0, 4)

        _hiddenLines.Text = "Невидимые линии на главном виде"
        _hiddenLines.Dock = DockStyle.Fill
        AddHandler _hiddenLines.CheckedChanged, Sub() If Not _syncing Then ApplyHiddenLines()
        host.Controls.Add(_hiddenLines, 0, 5)

        host.Controls.Add(ActionPanel(
            CommandButton("Открыть настройки…", AddressOf OpenSettings),
            CommandButton("Сохранить настройки…", AddressOf SaveSettings)), 0, 6)
        host.Controls.Add(ActionPanel(
            CommandButton("Экспорт SVG…", AddressOf ExportSvg, True),
            CommandButton("Печать 1:1…", AddressOf PrintSheet)), 0, 7)

        _freshness.Dock = DockStyle.Fill
        _freshness.TextAlign = ContentAlignment.MiddleLeft
        host.Controls.Add(_freshness, 0, 8)
        _status.Dock = DockStyle.Fill
        _status.ForeColor = BridgeModernDialogStyle.MutedTextColor
        _status.AutoEllipsis = True
        host.Controls.Add(_status, 0, 9)
        controlsCard.Controls.Add(host)

        Dim previewCard = _modernStyle.CreateCard(6)
        previewCard.Controls.Add(_preview)
        ' Redrawing the sheet can change the preview's warnings and quality notes, so the
        ' freshness line is rebuilt each time.
        AddHandler _preview.SheetChanged, Sub() UpdateStatus()

        layout.Controls.Add(controlsCard, 0, 0)
        layout.Controls.Add(previewCard, 1, 0)
        Controls.Add(layout)
    End Sub

    Private Sub ConfigureGroupGrid()
        _modernStyle.ConfigureGrid(_groups)
        _groups.AutoGenerateColumns = False
        _groups.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        _groups.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Caption", .HeaderText = "Группа", .ReadOnly = True, .FillWeight = 60})
        ' The Include and Cut columns show IncludeInSection and AllowCut, and GroupValueChanged
        ' finds them by these names.
        _groups.Columns.Add(New DataGridViewCheckBoxColumn() With {.Name = "Include", .HeaderText = "В сечении", .FillWeight = 20})
        _groups.Columns.Add(New DataGridViewCheckBoxColumn() With {.Name = "Cut", .HeaderText = "Разрез", .FillWeight = 20})
        ' Commits a checkbox click at once, so CellValueChanged fires on the click rather than
        ' only when the cell loses focus.
        AddHandler _groups.CurrentCellDirtyStateChanged, Sub()
                                                             If _groups.IsCurrentCellDirty Then _groups.CommitEdit(DataGridViewDataErrorContexts.Commit)
                                                         End Sub
        AddHandler _groups.CellValueChanged, AddressOf GroupValueChanged
        ' Highlights the first binding of the current group in the preview. It clears the
        ' highlight when no row is current or the group has no bindings.
        AddHandler _groups.SelectionChanged, Sub()
                                                 Dim group = SelectedGroup()
                                                 _preview.SelectedBindingId = If(group Is Nothing OrElse group.BindingIds.Count = 0, Nothing, group.BindingIds(0))
                                             End Sub
    End Sub

    Private Function SectionLabel(text As String) As Label
        Return New Label() With {
            .Text = text,
            .Dock = DockStyle.Fill,
            .Font = _modernStyle.BoldFont,
            .ForeColor = BridgeModernDialogStyle.TextColor,
            .TextAlign = ContentAlignment.MiddleLeft}
    End Function

    Private Function CommandButton(text As String, action As Action, Optional primary As Boolean = False) As Button
        Dim button As New Button() With {.Text = text, .AutoSize = True, .Height = 34, .Margin = New Padding(0, 4, 8, 4)}
        _modernStyle.ConfigureButton(button, primary)
        AddHandler button.Click, Sub() action()
        Return button
    End Function

    ''' <summary>
    ''' WrapContents is off, so each panel's buttons stay on one line.
    ''' </summary>
    Private Shared Function ActionPanel(ParamArray buttons As Button()) As FlowLayoutPanel
        Dim panel As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .WrapContents = False, .Margin = Padding.Empty}
        panel.Controls.AddRange(buttons)
        Return panel
    End Function

#End Region

#Region "Support and study"

    ''' <summary>
    ''' Nothing when no controller is open or it has been disposed, so each caller checks for
    ''' Nothing before touching the study.
    ''' </summary>
    Private ReadOnly Property Study As SupportDrawingStudySession
        Get
            Return If(_controller Is Nothing OrElse _controller.IsDisposed, Nothing, _controller.Study)
        End Get
    End Property

    ''' <summary>
    ''' Remembers the current choice, reads the list again, and reselects the same support by scope,
    ''' falling back to the first entry. A support is opened only if the controller is missing or
    ''' holds a different scope.
    ''' </summary>
    Private Sub LoadSupports()
        Dim current = TryCast(_supports.SelectedItem, SupportDrawingSelection)
        Dim supports As IReadOnlyList(Of SupportDrawingSelection)
        Try
            supports = _listSource.GetSupports()
        Catch ex As Exception
            ' A failed listing is shown as an error and then treated as an empty list, so the
            ' window still ends in a consistent state.
            supports = Array.Empty(Of SupportDrawingSelection)()
            ShowFailure(ex)
        End Try
        ' Setting SelectedItem below would otherwise raise SelectedIndexChanged and open the
        ' support. Whether to open it is decided after the Finally block.
        _syncing = True
        Try
            _supports.Items.Clear()
            For Each item In supports
                _supports.Items.Add(item)
            Next
            ' Items are matched by scope, not by object identity. Example: if the list comes back
            ' with the same bridge and axis ids, that support stays selected.
            Dim match = If(current Is Nothing, Nothing, supports.FirstOrDefault(Function(item) SameScope(item.Scope, current.Scope)))
            ' If no earlier choice matches, the first support is taken. On an empty list this sets
            ' Nothing.
            _supports.SelectedItem = If(match, supports.FirstOrDefault())
        Finally
            _syncing = False
        End Try
        If supports.Count = 0 Then
            CloseController()
            _preview.SetStudy(Nothing)
            SyncControls()
            SetStatus("На плане нет промежуточных опор с осью и 3D-моделями.")
        ElseIf _controller Is Nothing OrElse Not SameScope(_controller.Selection.Scope, DirectCast(_supports.SelectedItem, SupportDrawingSelection).Scope) Then
            OpenSelectedSupport()
        End If
    End Sub

    ''' <summary>
    ''' Both the bridge id and the support axis id must match exactly, compared ordinally.
    ''' </summary>
    Private Shared Function SameScope(left As SupportScope, right As SupportScope) As Boolean
        Return String.Equals(left.BridgeId, right.BridgeId, StringComparison.Ordinal) AndAlso
               String.Equals(left.SupportAxisRawId, right.SupportAxisRawId, StringComparison.Ordinal)
    End Function

    ''' <summary>Captures the selected support through a new source and shows its sheet.</summary>
    Private Sub OpenSelectedSupport()
        Dim selection = TryCast(_supports.SelectedItem, SupportDrawingSelection)
        ' The previous controller is disposed first, even when nothing is selected or the new
        ' controller fails to start.
        CloseController()
        If selection Is Nothing Then Return
        Try
            Cursor.Current = Cursors.WaitCursor
            ' The controller owns the source and disposes it, also when it fails to start.
            _controller = New SupportDrawingController(_factory(), selection, CubeDrawingStyle.CreateDefault())
            AddHandler _controller.StateChanged, AddressOf StateChanged
            ' Any settings file belonged to the previous support, so the save dialog goes back to
            ' its default name.
            _currentPath = Nothing
            ShowStudy()
            SetStatus("Опора загружена: " & selection.Caption)
        Catch ex As Exception
            ' On failure the sheet and controls are cleared, so nothing from the old support stays
            ' on screen.
            CloseController()
            _preview.SetStudy(Nothing)
            SyncControls()
            ShowFailure(ex)
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    Private Sub CloseController()
        If _controller Is Nothing Then Return
        ' The handler is detached before Dispose, so no event from the closing controller reaches
        ' the form.
        RemoveHandler _controller.StateChanged, AddressOf StateChanged
        _controller.Dispose()
        _controller = Nothing
    End Sub

    ''' <summary>Rebuilds the sheet of the current study and the controls.</summary>
    Private Sub ShowStudy()
        ' The grid and checkbox are refreshed before the sheet. When there is no study, this alone
        ' empties and disables them.
        SyncControls()
        Dim current = Study
        If current Is Nothing Then Return
        Try
            ' Set before SetStudy, so the sheet is built with the study's hidden-line choice.
            _preview.ShowHiddenLines = current.ShowHiddenLines
            _preview.SetStudy(current)
        Catch ex As Exception
            ShowFailure(ex)
        End Try
        ' Runs even if building the sheet failed, so the freshness line still reflects the
        ' controller.
        UpdateStatus()
    End Sub

    Private Sub SyncControls()
        _syncing = True
        Try
            ' The rows are rebuilt from the study each time. Each row's Tag holds its
            ' SupportDisplayGroup for SelectedGroup and GroupValueChanged.
            _groups.Rows.Clear()
            Dim current = Study
            _hiddenLines.Enabled = current IsNot Nothing
            _hiddenLines.Checked = current IsNot Nothing AndAlso current.ShowHiddenLines
            ' Returning here still runs Finally, so _syncing is always reset.
            If current Is Nothing Then Return
            For Each group In current.Groups
                ' Groups whose flags are Nothing show as unchecked.
                Dim index = _groups.Rows.Add(group.Caption, group.IncludeInSection.GetValueOrDefault(), group.AllowCut.GetValueOrDefault())
                _groups.Rows(index).Tag = group
            Next
        Finally
            _syncing = False
        End Try
    End Sub

    Private Function SelectedGroup() As SupportDisplayGroup
        If _groups.CurrentRow Is Nothing Then Return Nothing
        Return TryCast(_groups.CurrentRow.Tag, SupportDisplayGroup)
    End Function

    Private Sub GroupValueChanged(sender As Object, e As DataGridViewCellEventArgs)
        ' Skips the header row (index -1), rows filled by SyncControls, and edits made while no
        ' study is open.
        If _syncing OrElse e.RowIndex < 0 OrElse Study Is Nothing Then Return
        Dim row = _groups.Rows(e.RowIndex)
        Dim group = TryCast(row.Tag, SupportDisplayGroup)
        If group Is Nothing Then Return
        Try
            Dim include = CBool(row.Cells("Include").Value)
            Dim cut = CBool(row.Cells("Cut").Value)
            ' Only the flag of the edited column is passed; the other is Nothing. Example: ticking
            ' Cut sends (Nothing, True).
            Study.SetGroupDisplay(group.GroupKey,
                                  If(e.ColumnIndex = row.Cells("Include").ColumnIndex, include, CType(Nothing, Boolean?)),
                                  If(e.ColumnIndex = row.Cells("Cut").ColumnIndex, cut, CType(Nothing, Boolean?)))
            ' ShowStudy clears and refills the grid's rows, so it is deferred until the grid has
            ' finished handling its own cell event.
            BeginInvoke(New Action(AddressOf ShowStudy))
        Catch ex As Exception
            ShowFailure(ex)
        End Try
    End Sub

    Private Sub ApplyHiddenLines()
        If Study Is Nothing Then Return
        ' The new flag is written into the study, then the sheet and controls are rebuilt from it.
        Study.ShowHiddenLines = _hiddenLines.Checked
        ShowStudy()
    End Sub

    ''' <summary>Captures the support again; a refused capture leaves the sheet marked stale.</summary>
    Private Sub RefreshFromModel()
        ' With no open controller, Refresh reloads the support list instead, which can open the
        ' first support.
        If _controller Is Nothing Then
            LoadSupports()
            Return
        End If
        Try
            ' The sheet is rebuilt whether or not the plan can apply. A refused plan lists its
            ' issue messages as an error.
            Dim plan = _controller.Refresh()
            ShowStudy()
            If plan.CanApply Then
                SetStatus("Чертёж обновлён по модели.")
            Else
                SetStatus(String.Join(" ", plan.Issues.Select(Function(issue) issue.Message)), True)
            End If
        Catch ex As Exception
            ShowFailure(ex)
        End Try
    End Sub

    Private Sub FitViews()
        If Study Is Nothing Then Return
        Try
            ' The preview computes fitted views from the study. Each one is written back into the
            ' study, then the sheet is rebuilt and refitted.
            For Each view In _preview.CreateFittedViews(Study)
                Study.SetView(view)
            Next
            ShowStudy()
            _preview.FitSheet()
        Catch ex As Exception
            ShowFailure(ex)
        End Try
    End Sub

    ''' <summary>The controller's state or the listing source changed: the status is refreshed on the UI thread.</summary>
    Private Sub StateChanged(sender As Object, e As EventArgs)
        ' Events can still arrive while or after the window closes; they are then ignored.
        If IsDisposed Then Return
        ' The sources may raise events off the UI thread, so the update is marshalled with
        ' BeginInvoke.
        If InvokeRequired Then
            BeginInvoke(New Action(AddressOf UpdateStatus))
        Else
            UpdateStatus()
        End If
    End Sub

    Private Sub UpdateStatus()
        Dim current = Study
        If current Is Nothing Then
            _freshness.Text = String.Empty
            Return
        End If
        ' Study is not Nothing here, so _controller is open.
        If _controller.IsUpdating Then
            _freshness.Text = "Модель опоры обновляется…"
            _freshness.ForeColor = Color.DarkOrange
        ElseIf current.Freshness = AssociationFreshness.Stale Then
            _freshness.Text = "Модель изменилась: нажмите «Обновить»."
            _freshness.ForeColor = Color.DarkRed
        Else
            _freshness.Text = "Чертёж соответствует модели."
            _freshness.ForeColor = Color.DarkGreen
        End If
        ' The preview's sheet warnings and quality notes follow the freshness text, separated by
        ' spaces.
        Dim warnings = _preview.SheetWarnings.Concat(_preview.SheetQualityNotes).ToList()
        If warnings.Count > 0 Then _freshness.Text &= " " & String.Join(" ", warnings)
    End Sub

#End Region

#Region "Files, SVG and print"

    Private Sub OpenSettings()
        ' Settings are applied to the open study, so without one there is nothing to load into.
        If Study Is Nothing Then Return
        Using dialog As New OpenFileDialog() With {.Filter = SettingsFilter, .CheckFileExists = True}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                Dim settings = SupportDrawingFileStore.Load(dialog.FileName)
                Study.ApplySettings(settings)
                ' The path is remembered only after Load and ApplySettings succeed.
                _currentPath = dialog.FileName
                ShowStudy()
                SetStatus("Настройки загружены: " & dialog.FileName)
            Catch ex As Exception
                ShowFailure(ex)
            End Try
        End Using
    End Sub

    Private Sub SaveSettings()
        If Study Is Nothing Then Return
        Using dialog As New SaveFileDialog() With {
            .Filter = SettingsFilter,
            .DefaultExt = "ibsupport",
            .AddExtension = True,
            .FileName = If(String.IsNullOrEmpty(_currentPath), "support-drawing.ibsupport", IO.Path.GetFileName(_currentPath))}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                ' Captures the study's current settings at the moment of saving. The path is
                ' updated only when the write succeeds.
                SupportDrawingFileStore.Save(dialog.FileName, Study.CaptureSettings())
                _currentPath = dialog.FileName
                SetStatus("Настройки сохранены: " & dialog.FileName)
            Catch ex As Exception
                ShowFailure(ex)
            End Try
        End Using
    End Sub

    ''' <summary>Publishing needs a current sheet that matches the model and the settings.</summary>
    Private Function EnsurePublishable() As Boolean
        If Study Is Nothing Then Return False
        ' The preview decides whether the current study's sheet can be published. If not, the
        ' reason goes to the status line and nothing is exported or printed.
        If _preview.CanPublish(Study) Then Return True
        SetStatus("Лист не соответствует модели или содержит ошибки: обновите чертёж перед выпуском.", True)
        Return False
    End Function

    Private Sub ExportSvg()
        If Not EnsurePublishable() Then Return
        Using dialog As New SaveFileDialog() With {
            .Title = "Экспорт в SVG",
            .Filter = "Векторный чертёж SVG (*.svg)|*.svg",
            .DefaultExt = "svg",
            .AddExtension = True,
            .FileName = "support-drawing.svg"}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                _preview.ExportSvg(dialog.FileName, Study)
                SetStatus("SVG сохранён: " & dialog.FileName)
            Catch ex As Exception
                ShowFailure(ex)
            End Try
        End Using
    End Sub

    Private Sub PrintSheet()
        If Not EnsurePublishable() Then Return
        Try
            ' Page range and selection options are turned off, since one sheet is printed.
            Using dialog As New PrintDialog() With {.UseEXDialog = True, .AllowSomePages = False, .AllowSelection = False}
                If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
                Dim current = Study
                ' The document gets the study captured in current and a callback that checks
                ' CanPublish for that same study.
                Using document = _preview.CreatePrintDocument(current, dialog.PrinterSettings, Function() _preview.CanPublish(current))
                    document.Print()
                End Using
                SetStatus("Лист отправлен на печать в масштабе 1:1.")
            End Using
        Catch ex As Exception
            ShowFailure(ex)
        End Try
    End Sub

#End Region

    Private Sub SetStatus(text As String, Optional isError As Boolean = False)
        ' Errors show in dark red, and ordinary messages in the muted text colour.
        _status.ForeColor = If(isError, Color.DarkRed, BridgeModernDialogStyle.MutedTextColor)
        _status.Text = text
    End Sub

    Private Sub ShowFailure(ex As Exception)
        ' Only the exception's message is shown, as an error on the status line.
        SetStatus(ex.Message, True)
    End Sub

End Class
