' Builds a Windows Forms lab for editing an orthogonal section study: plane axis, coordinate and
' viewing side, view mode, and which elements are shown or cut, with a live preview and SVG
' export. Every edit from a control goes to the SectionStudySession, then RefreshPreview rebuilds
' the sheet through the shared renderer and updates the status line and window title. SyncControls
' works the other way, copying the session document into the controls while _syncing keeps the
' change handlers from writing back. Dirtiness is found by comparing the session document with
' _savedDocument, which is replaced on open and save. Open and close both pass through
' GuardUnsaved, so unsaved work can be saved or kept.
Imports DalvaTec.DrawingCore

''' <summary>
''' Исследовательская форма для проверки ортогональной плоскости, выбора элементов
''' и безопасного рассечения до выпуска листа чертежа.
''' </summary>
Public NotInheritable Partial Class SectionDrawingLabForm

    ''' <summary>
    ''' Pairs a combo box caption with the enum value it stands for, so the selected item can be
    ''' cast straight back to the document value.
    ''' </summary>
    Private NotInheritable Class ValueChoice
        Public ReadOnly Title As String
        Public ReadOnly Value As Object

        Public Sub New(ByVal title As String, ByVal value As Object)
            Me.Title = title
            Me.Value = value
        End Sub

        ''' <summary>
        ''' The combo box shows an item's ToString, so only the caption appears in the list.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Title
        End Function
    End Class

    Private ReadOnly _modernStyle As New BridgeModernDialogStyle()
    ''' <summary>
    ''' The same renderer builds the preview, test-renders a file before it is opened, and writes
    ''' SVG exports.
    ''' </summary>
    Private ReadOnly _renderer As New SectionSheetRenderer()

    Private _session As SectionStudySession
    ''' <summary>
    ''' Baseline for IsDirty; only the constructor, OpenDocument and SaveDocument replace it.
    ''' </summary>
    Private _savedDocument As SectionStudyDocument
    ''' <summary>
    ''' Stays Nothing until a study is opened or saved; while it is empty, Save behaves like Save
    ''' As.
    ''' </summary>
    Private _currentPath As String
    ''' <summary>
    ''' True while SyncControls fills the editors, so the change handlers ignore the events that
    ''' filling raises.
    ''' </summary>
    Private _syncing As Boolean

    ''' <summary>
    ''' Создаёт проверочную форму с образцом из трёх тел и стилем чертежа по умолчанию.
    ''' </summary>
    Public Sub New()
        Me.New(CubeDrawingStyle.CreateDefault())
    End Sub

    ''' <summary>
    ''' Создаёт проверочную форму с начальным редактируемым стилем листа.
    ''' </summary>
    Public Sub New(ByVal initialStyle As CubeDrawingStyle)
        ' Rejected before any state is built, since the default document is created from this
        ' style.
        If initialStyle Is Nothing Then Throw New ArgumentNullException(NameOf(initialStyle))

        _session = New SectionStudySession(SectionStudyDocument.CreateDefault(initialStyle))
        ' The new form starts clean: the baseline is the session's own document, so IsDirty is
        ' False until the first edit.
        _savedDocument = _session.Document

        Text = "Исследование ортогонального сечения"
        _modernStyle.ConfigureForm(Me, New Size(1320, 820), New Size(1080, 720))
        StartPosition = FormStartPosition.CenterParent

        ' The combo items must exist before SyncControls runs, because SelectValue throws when no
        ' item matches the document value.
        BuildInterface()
        SyncControls()
        RefreshPreview()

        ' Closing is cancelled whenever GuardUnsaved returns False.
        AddHandler FormClosing, AddressOf ClosingForm
    End Sub

    Friend ReadOnly Property Session() As SectionStudySession
        Get
            Return _session
        End Get
    End Property

    Friend ReadOnly Property IsDirty() As Boolean
        Get
            ' Uses semantic equality, so an edit that is later undone or set back to the same
            ' value leaves the study clean.
            Return Not _session.Document.SemanticallyEquals(_savedDocument)
        End Get
    End Property

    Friend ReadOnly Property CurrentPath() As String
        Get
            Return _currentPath
        End Get
    End Property

    Private Sub BuildInterface()
        ConfigureChoices()
        ConfigureElementGrid()

        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .BackColor = BridgeModernDialogStyle.CanvasColor,
            .ColumnCount = 2,
            .RowCount = 1,
            .Padding = New Padding(18, 16, 18, 14)}
        ' A fixed 470 px left column holds the editors; the preview takes the rest of the width.
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 470F))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))

        Dim controlsCard = _modernStyle.CreateCard(12)
        controlsCard.Margin = New Padding(0, 0, 12, 0)
        Dim controlsHost As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 6}
        controlsHost.RowStyles.Add(New RowStyle(SizeType.Absolute, 32F))
        controlsHost.RowStyles.Add(New RowStyle(SizeType.Absolute, 50F))
        controlsHost.RowStyles.Add(New RowStyle(SizeType.Absolute, 158F))
        controlsHost.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        ' Room for two rows: with a wider font the four buttons wrap in the 470 px column.
        controlsHost.RowStyles.Add(New RowStyle(SizeType.Absolute, 88F))
        controlsHost.RowStyles.Add(New RowStyle(SizeType.Absolute, 34F))

        controlsHost.Controls.Add(SectionLabel("Файл исследования"), 0, 0)
        ' Row 1 holds the file commands; rows 2–5 hold the plane editors, element grid,
        ' sample/undo/fit/export buttons and the style name.
        controlsHost.Controls.Add(ActionPanel(New Button() {
            CommandButton("Открыть…", AddressOf OpenFromDialog),
            CommandButton("Сохранить", AddressOf SaveCurrent),
            CommandButton("Сохранить как…", AddressOf SaveAs)}), 0, 1)

        Dim planeTable As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 4}
        planeTable.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 190F))
        planeTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))

        AddEditorRow(planeTable, 0, "Ось плоскости", _axis)
        AddEditorRow(planeTable, 1, "Координата (мм)", _coordinateMm)
        AddEditorRow(planeTable, 2, "Сторона наблюдателя", _direction)
        AddEditorRow(planeTable, 3, "Режим вида", _mode)
        controlsHost.Controls.Add(planeTable, 0, 2)

        ' Keeps the grid at least 140 px tall even when the form is at its minimum height.
        _elements.MinimumSize = New Size(0, 140)
        controlsHost.Controls.Add(_elements, 0, 3)
        controlsHost.Controls.Add(ActionPanel(New Button() {
            CommandButton("Образец из 3 тел", AddressOf LoadDefaultSample),
            CommandButton("Отменить", AddressOf Undo),
            CommandButton("Вписать вид", AddressOf _preview.ZoomToFit),
            CommandButton("Экспорт SVG", AddressOf ExportSvg, True)}), 0, 4)
        _styleName.Dock = DockStyle.Fill
        _styleName.ForeColor = BridgeModernDialogStyle.MutedTextColor
        _styleName.TextAlign = Drawing.ContentAlignment.MiddleLeft
        controlsHost.Controls.Add(_styleName, 0, 5)

        controlsCard.Controls.Add(controlsHost)
        layout.Controls.Add(controlsCard, 0, 0)

        Dim previewCard = _modernStyle.CreateCard(10)
        Dim previewHost As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3}
        previewHost.RowStyles.Add(New RowStyle(SizeType.Absolute, 34F))
        previewHost.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        previewHost.RowStyles.Add(New RowStyle(SizeType.Absolute, 64F))
        previewHost.Controls.Add(SectionLabel("Исследовательский ортогональный вид"), 0, 0)
        _preview.BackColor = BridgeModernDialogStyle.CanvasColor
        previewHost.Controls.Add(_preview, 0, 1)
        _status.Dock = DockStyle.Fill
        _status.Padding = New Padding(8, 6, 8, 4)
        _status.TextAlign = Drawing.ContentAlignment.MiddleLeft
        previewHost.Controls.Add(_status, 0, 2)
        previewCard.Controls.Add(previewHost)
        layout.Controls.Add(previewCard, 1, 0)

        Dim note As New Panel() With {.Dock = DockStyle.Fill, .BackColor = BridgeModernDialogStyle.CardColor, .Padding = New Padding(22, 12, 22, 12)}
        note.Controls.Add(New Label() With {
            .Text = "Прототип без удаления скрытых линий. Единицы модели — метры, координата плоскости вводится в миллиметрах.",
            .Dock = DockStyle.Fill,
            .ForeColor = BridgeModernDialogStyle.MutedTextColor,
            .TextAlign = Drawing.ContentAlignment.MiddleLeft})

        Controls.Add(_modernStyle.CreateRoot(
            _modernStyle.CreateHeader("Исследование сечения", "Проверяйте плоскость, состав элементов и допустимость их рассечения до выпуска чертежа."),
            layout,
            note))
    End Sub

    Private Sub ConfigureChoices()
        _modernStyle.ConfigureCombo(_axis, False)
        _axis.Items.Add(New ValueChoice("X", SectionAxis.X))
        _axis.Items.Add(New ValueChoice("Y", SectionAxis.Y))
        _axis.Items.Add(New ValueChoice("Z", SectionAxis.Z))

        _modernStyle.ConfigureCombo(_direction, False)
        _direction.Items.Add(New ValueChoice("со стороны + оси", SectionDirection.Positive))
        _direction.Items.Add(New ValueChoice("со стороны − оси", SectionDirection.Negative))

        _modernStyle.ConfigureCombo(_mode, False)
        _mode.Items.Add(New ValueChoice("Сечение", SectionViewMode.SectionOnly))
        _mode.Items.Add(New ValueChoice("Разрез", SectionViewMode.CutWithBackground))

        ' The range −1e9…1e9 mm matches the bounds in ValidateEditable, and six decimals in
        ' millimetres resolve a nanometre in model metres.
        With _coordinateMm
            .Minimum = -1000000000D
            .Maximum = 1000000000D
            .DecimalPlaces = 6
            .Increment = 10D
            .ThousandsSeparator = True
        End With

        ' Axis, coordinate and side all rebuild the whole plane, so they share one handler; the
        ' view mode is stored separately.
        AddHandler _axis.SelectedIndexChanged, AddressOf PlaneChanged
        AddHandler _coordinateMm.ValueChanged, AddressOf PlaneChanged
        AddHandler _direction.SelectedIndexChanged, AddressOf PlaneChanged
        AddHandler _mode.SelectedIndexChanged, AddressOf ModeChanged
    End Sub

    Private Sub ConfigureElementGrid()
        _elements.AutoGenerateColumns = False
        _elements.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "ElementName",
            .HeaderText = "Элемент",
            .DataPropertyName = "Name",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
            .ReadOnly = True})
        ' Checkbox columns 1 and 2 are read by name in DisplayChanged; column 0 is the read-only
        ' name.
        _elements.Columns.Add(New DataGridViewCheckBoxColumn() With {
            .Name = "Include",
            .HeaderText = "Показывать",
            .Width = 88})
        _elements.Columns.Add(New DataGridViewCheckBoxColumn() With {
            .Name = "AllowCut",
            .HeaderText = "Рассекать",
            .Width = 82})
        _modernStyle.ConfigureGrid(_elements, False)
        _elements.AllowUserToAddRows = False
        _elements.AllowUserToDeleteRows = False
        _elements.RowHeadersVisible = False

        ' A checkbox click only marks the cell dirty; committing at once makes CellValueChanged
        ' fire on the click rather than when the cell loses focus.
        AddHandler _elements.CurrentCellDirtyStateChanged,
            Sub()
                If _elements.IsCurrentCellDirty Then _elements.CommitEdit(DataGridViewDataErrorContexts.Commit)
            End Sub
        AddHandler _elements.CellValueChanged, AddressOf DisplayChanged
    End Sub

    Private Function SectionLabel(ByVal text As String) As Label
        Return New Label() With {
            .Text = text,
            .Dock = DockStyle.Fill,
            .Font = _modernStyle.BoldFont,
            .ForeColor = BridgeModernDialogStyle.TextColor,
            .TextAlign = Drawing.ContentAlignment.MiddleLeft}
    End Function

    ''' <summary>
    ''' Each call adds a 38 px row to the table and puts a caption in column 0 and the docked editor
    ''' in column 1.
    ''' </summary>
    Private Shared Sub AddEditorRow(ByVal table As TableLayoutPanel, ByVal row As Integer, ByVal title As String, ByVal editor As Control)
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 38F))
        table.Controls.Add(New Label() With {
            .Text = title,
            .Dock = DockStyle.Fill,
            .ForeColor = BridgeModernDialogStyle.TextColor,
            .TextAlign = Drawing.ContentAlignment.MiddleLeft}, 0, row)
        editor.Dock = DockStyle.Fill
        editor.Margin = New Padding(0, 5, 0, 5)
        table.Controls.Add(editor, 1, row)
    End Sub

    ''' <summary>
    ''' Wrapping lets the buttons fall onto a second line when they do not fit the width.
    ''' </summary>
    Private Shared Function ActionPanel(ByVal buttons As IEnumerable(Of Button)) As FlowLayoutPanel
        Dim panel As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .WrapContents = True, .FlowDirection = FlowDirection.LeftToRight, .Padding = New Padding(0, 5, 0, 3)}
        For Each button In buttons
            panel.Controls.Add(button)
        Next
        Return panel
    End Function

    ''' <summary>
    ''' The Action is wrapped in a click handler that ignores sender and arguments; primary only
    ''' changes the button's styling.
    ''' </summary>
    Private Function CommandButton(ByVal title As String, ByVal action As Action, Optional ByVal primary As Boolean = False) As Button
        Dim button As New Button() With {.Text = title, .AutoSize = True, .Height = 34, .Margin = New Padding(0, 2, 7, 2)}
        _modernStyle.ConfigureButton(button, primary)
        AddHandler button.Click, Sub() action()
        Return button
    End Function

    ''' <summary>
    ''' Rebuilds all editor values and grid rows from the session document; it is used after
    ''' construction, sample load, undo and open.
    ''' </summary>
    Private Sub SyncControls()
        _syncing = True
        Try
            SelectValue(_axis, _session.Document.Plane.Axis)
            SelectValue(_direction, _session.Document.Plane.Direction)
            SelectValue(_mode, _session.Document.ViewMode)
            ' The document stores metres and the editor shows millimetres, e.g. 2.5 m becomes 2500
            ' mm.
            Dim coordinate = _session.Document.Plane.Coordinate * 1000.0
            ' Setting a NumericUpDown value outside Minimum/Maximum would throw a less clear
            ' error, so the range is checked here first.
            If coordinate < Convert.ToDouble(_coordinateMm.Minimum) OrElse coordinate > Convert.ToDouble(_coordinateMm.Maximum) Then
                Throw New InvalidOperationException("Координата плоскости выходит за диапазон редактора.")
            End If
            ' Rounding to the editor's six decimals keeps Value within what the control can
            ' display.
            _coordinateMm.Value = Decimal.Round(CDec(coordinate), _coordinateMm.DecimalPlaces)

            _elements.Rows.Clear()
            For Each element In _session.Document.Assembly.Elements
                Dim display = _session.Document.GetDisplay(element.Id)
                ' Row cells follow the column order: name, Include, AllowCut.
                Dim row = _elements.Rows.Add(element.Name, display.IncludeInSectionView, display.AllowSectionCut)
                ' The element Id in the row Tag is how DisplayChanged finds which element a row
                ' stands for.
                _elements.Rows(row).Tag = element.Id
            Next

            _styleName.Text = "Стиль листа: «" & _session.Document.Style.Name & "»"
        Finally
            ' Reset in Finally so a throw during sync does not leave every change handler switched
            ' off.
            _syncing = False
        End Try
        ' Runs after sync because replacing the session or baseline can change the dirty marker.
        UpdateWindowTitle()
    End Sub

    Private Shared Sub SelectValue(ByVal combo As ComboBox, ByVal value As Object)
        For i As Integer = 0 To combo.Items.Count - 1
            ' Boxed enum values compare equal only when both type and value match, so an axis
            ' value cannot select a direction item.
            If Object.Equals(DirectCast(combo.Items(i), ValueChoice).Value, value) Then
                combo.SelectedIndex = i
                Return
            End If
        Next
        Throw New InvalidOperationException("Редактор не поддерживает значение документа.")
    End Sub

    ''' <summary>
    ''' Builds a new plane from the current axis and side selections and hands it to the session.
    ''' </summary>
    Private Sub PlaneChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Skips events raised while items are still missing during setup, as well as sync events.
        If _syncing OrElse _axis.SelectedItem Is Nothing OrElse _direction.SelectedItem Is Nothing Then Return
        Try
            ' Only a change in the coordinate editor reads its millimetre value; changing axis or
            ' side keeps the document's exact metre value, not the rounded editor value.
            Dim coordinate = _session.Document.Plane.Coordinate
            If Object.ReferenceEquals(sender, _coordinateMm) Then
                ' e.g. 1234.5 mm in the editor gives 1.2345 m in the plane.
                coordinate = Convert.ToDouble(_coordinateMm.Value) / 1000.0
            End If
            _session.SetPlane(New OrthogonalSectionPlane(
                DirectCast(DirectCast(_axis.SelectedItem, ValueChoice).Value, SectionAxis),
                coordinate,
                DirectCast(DirectCast(_direction.SelectedItem, ValueChoice).Value, SectionDirection)))
            RefreshPreview()
        Catch ex As Exception
            ShowFailure(ex)
        End Try
    End Sub

    Private Sub ModeChanged(ByVal sender As Object, ByVal e As EventArgs)
        If _syncing OrElse _mode.SelectedItem Is Nothing Then Return
        Try
            _session.SetViewMode(DirectCast(DirectCast(_mode.SelectedItem, ValueChoice).Value, SectionViewMode))
            RefreshPreview()
        Catch ex As Exception
            ShowFailure(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies both checkbox states of the edited row into the session at once, whichever one
    ''' changed.
    ''' </summary>
    Private Sub DisplayChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
        ' Column 0 is the read-only name, so only the two checkbox columns update the session.
        If _syncing OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 1 Then Return
        Try
            Dim row = _elements.Rows(e.RowIndex)
            _session.SetDisplay(CStr(row.Tag), CBool(row.Cells("Include").Value), CBool(row.Cells("AllowCut").Value))
            RefreshPreview()
        Catch ex As Exception
            ShowFailure(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the document through the session, keeping the current sheet style; the baseline is
    ''' not touched, so the study can become dirty.
    ''' </summary>
    Private Sub LoadDefaultSample()
        _session.Apply(SectionStudyDocument.CreateDefault(_session.Document.Style))
        SyncControls()
        RefreshPreview()
    End Sub

    Private Sub Undo()
        ' When there is nothing to undo, only the status line changes and the controls stay as
        ' they are.
        If _session.Undo() Then
            SyncControls()
            RefreshPreview()
        Else
            _status.ForeColor = BridgeModernDialogStyle.MutedTextColor
            _status.Text = "История изменений пуста."
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the sheet from the current session document after each change; failures go to the
    ''' status line rather than out of the handler.
    ''' </summary>
    Private Sub RefreshPreview()
        Try
            Dim document = _renderer.Build(_session.Document)
            _preview.SetDocument(_renderer, document)
            ' A valid sheet shows the colour legend; otherwise all renderer warnings are joined
            ' into the red status text.
            If document.IsValid Then
                _status.ForeColor = BridgeModernDialogStyle.MutedTextColor
                _status.Text = "Перекрытий проекций нет. Голубым показано сечение, серым — элементы за плоскостью, штрихом — элементы без рассечения."
            Else
                _status.ForeColor = Drawing.Color.DarkRed
                _status.Text = String.Join(" ", document.Warnings)
            End If
            ' Refreshed here so the dirty asterisk follows each edit.
            UpdateWindowTitle()
        Catch ex As Exception
            ShowFailure(ex)
        End Try
    End Sub

    Private Sub OpenFromDialog()
        Using dialog As New OpenFileDialog()
            dialog.Title = "Открыть исследование сечения"
            dialog.Filter = "Исследование сечения (*.ibsection)|*.ibsection"
            dialog.CheckFileExists = True
            If dialog.ShowDialog(Me) = DialogResult.OK Then OpenDocument(dialog.FileName)
        End Using
    End Sub

    ''' <summary>
    ''' Returns True only when the file replaced the current session; a failed load, failed check or
    ''' a cancelled save prompt leaves the current study in place.
    ''' </summary>
    Friend Function OpenDocument(ByVal path As String) As Boolean
        Try
            Dim document As SectionStudyDocument = SectionStudyFileStore.Load(path)
            ' The file is checked and test-rendered before the user is asked about unsaved work,
            ' so a bad file never costs a prompt.
            ValidateEditable(document)
            ' The built result is only disposed; if Build throws, the catch reports it and the
            ' session is unchanged.
            Using ProbarRecorteAntesDeConfirmar = _renderer.Build(document)
            End Using
            ' Cancelling the prompt, or failing the save it starts, stops the open here.
            If Not GuardUnsaved() Then Return False
            ' The file is read again after the prompt, so if the prompt saved to this same path
            ' the session gets what is now on disk.
            document = SectionStudyFileStore.Load(path)
            ValidateEditable(document)
            _session = New SectionStudySession(document)
            _savedDocument = document
            ' The full path is stored so later saves and the title do not depend on the working
            ' directory.
            _currentPath = IO.Path.GetFullPath(path)
            SyncControls()
            RefreshPreview()
            Return True
        Catch ex As Exception
            ShowFailure(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the known path when there is one, otherwise asks; cancelling the dialog gives Nothing
    ''' and nothing is saved.
    ''' </summary>
    Private Sub SaveCurrent()
        Dim path = _currentPath
        If String.IsNullOrEmpty(path) Then path = ChooseSavePath()
        If path IsNot Nothing Then SaveDocument(path)
    End Sub

    Private Sub SaveAs()
        Dim path = ChooseSavePath()
        If path IsNot Nothing Then SaveDocument(path)
    End Sub

    ''' <summary>
    ''' Returns Nothing on cancel; the suggested name is the current file name or a default when no
    ''' path exists yet.
    ''' </summary>
    Private Function ChooseSavePath() As String
        Using dialog As New SaveFileDialog() With {
            .Title = "Сохранить исследование сечения",
            .Filter = "Исследование сечения (*.ibsection)|*.ibsection",
            .DefaultExt = "ibsection",
            .AddExtension = True,
            .FileName = If(String.IsNullOrEmpty(_currentPath), "section-study.ibsection", IO.Path.GetFileName(_currentPath))}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return Nothing
            Return dialog.FileName
        End Using
    End Function

    ''' <summary>
    ''' Path and baseline are updated only after the store's Save returns, so a failed write leaves
    ''' the study dirty and on its old path.
    ''' </summary>
    Friend Function SaveDocument(ByVal path As String) As Boolean
        Try
            SectionStudyFileStore.Save(path, _session.Document)
            _currentPath = IO.Path.GetFullPath(path)
            ' The saved document becomes the baseline, so IsDirty is False until the next edit.
            _savedDocument = _session.Document
            _status.ForeColor = BridgeModernDialogStyle.MutedTextColor
            _status.Text = "Исследование сохранено: " & _currentPath
            UpdateWindowTitle()
            Return True
        Catch ex As Exception
            ShowFailure(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Export writes the current session document to SVG but changes neither the current path nor
    ''' the saved baseline.
    ''' </summary>
    Private Sub ExportSvg()
        Try
            Using dialog As New SaveFileDialog()
                dialog.Title = "Экспорт исследовательского вида"
                dialog.Filter = "Векторный вид SVG (*.svg)|*.svg"
                dialog.DefaultExt = "svg"
                dialog.AddExtension = True
                dialog.FileName = "section-study.svg"
                If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
                _renderer.ExportSvg(dialog.FileName, _session.Document)
                _status.ForeColor = BridgeModernDialogStyle.MutedTextColor
                _status.Text = "SVG сохранён: " & dialog.FileName
            End Using
        Catch ex As Exception
            ShowFailure(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the caller may discard the current study: it is clean, the user declined
    ''' to save, or the save succeeded.
    ''' </summary>
    Private Function GuardUnsaved() As Boolean
        If Not IsDirty Then Return True
        Select Case MessageBox.Show(Me, "Сохранить изменения исследования сечения?", "Исследование сечения", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
            Case DialogResult.Yes
                Dim path = _currentPath
                If String.IsNullOrEmpty(path) Then path = ChooseSavePath()
                ' False when the save dialog is cancelled or the write fails, so the pending open
                ' or close is blocked.
                Return path IsNot Nothing AndAlso SaveDocument(path)
            Case DialogResult.No
                Return True
            Case Else
                ' Cancel and closing the message box both keep the current study.
                Return False
        End Select
    End Function

    Private Sub ClosingForm(ByVal sender As Object, ByVal e As FormClosingEventArgs)
        If Not GuardUnsaved() Then e.Cancel = True
    End Sub

    ''' <summary>
    ''' Applies the same millimetre bounds as the coordinate editor, so an opened document cannot
    ''' make SyncControls throw later.
    ''' </summary>
    Private Shared Sub ValidateEditable(ByVal document As SectionStudyDocument)
        Dim coordinateMm = document.Plane.Coordinate * 1000.0
        If coordinateMm < -1000000000.0 OrElse coordinateMm > 1000000000.0 Then
            ' InvalidDataException marks the file content as unusable; OpenDocument catches it and
            ' shows the message.
            Throw New IO.InvalidDataException("Координата плоскости выходит за диапазон редактора.")
        End If
    End Sub

    ''' <summary>
    ''' Gives e.g. "model.ibsection * — Исследование ортогонального сечения" for an edited study
    ''' that has been saved before.
    ''' </summary>
    Private Sub UpdateWindowTitle()
        Dim name = If(String.IsNullOrEmpty(_currentPath), "Новое исследование", IO.Path.GetFileName(_currentPath))
        Text = name & If(IsDirty, " *", "") & " — Исследование ортогонального сечения"
    End Sub

    ''' <summary>
    ''' Always writes the message to the status line; the message box is skipped while the form is
    ''' not shown, such as during construction.
    ''' </summary>
    Private Sub ShowFailure(ByVal failure As Exception)
        _status.ForeColor = Drawing.Color.DarkRed
        _status.Text = failure.Message
        If Visible Then MessageBox.Show(Me, failure.Message, "Исследование сечения", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub
End Class
