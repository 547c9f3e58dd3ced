' Implements a Windows Forms editor for a cuboid drawing laid out on an A3 sheet. The user edits
' dimensions, scale denominators and per-dimension label offsets, either in the panel or by
' clicking and dragging on the preview canvas. Edits made in the editors stay pending in flags
' until an apply, save, export or print action folds them into the CubeDrawingSession as one new
' snapshot. After every committed change, SyncControls writes the session back into the editors
' and RefreshPreview rebuilds the sheet through CubeSheetRenderer. _savedSnapshot is the baseline
' for the dirty check, which the close, open and save paths rely on.
Imports System.Globalization
Imports System.IO
Imports DalvaTec.DrawingCore

''' <summary>
''' Интерактивная лаборатория SheetDocument куба.
''' </summary>
Partial Public NotInheritable Class CubeDrawingLabForm

    ''' <summary>
    ''' Entry for the dimension combo box. ToString returns Title, so the list shows the caption. Id
    ''' is the key for offsets in the session and snapshot ("width", "height", "depth").
    ''' </summary>
    Private NotInheritable Class DimensionChoice
        Public ReadOnly Title As String
        Public ReadOnly Id As String

        Public Sub New(title As String, id As String)
            Me.Title = title
            Me.Id = id
        End Sub
        Public Overrides Function ToString() As String
            Return Title
        End Function
    End Class

    ''' <summary>
    ''' Builds every sheet: the preview, the scale probes, validation, export and print.
    ''' </summary>
    Private ReadOnly _renderer As CubeSheetRenderer
    ''' <summary>
    ''' Handles the file dialogs, the unsaved-changes prompt and error messages, so the form can be
    ''' driven without real dialogs.
    ''' </summary>
    Private ReadOnly _services As CubeDrawingLabServices
    Private ReadOnly _modernStyle As New BridgeModernDialogStyle

    ''' <summary>
    ''' Replaced as a whole when a document is opened. Every other action changes it in place.
    ''' </summary>
    Private _session As CubeDrawingSession
    ''' <summary>
    ''' Snapshot as of the last successful save or open. IsDirty compares the live session against
    ''' it semantically.
    ''' </summary>
    Private _savedSnapshot As CubeDrawingSnapshot
    Private _currentPath As String
    ''' <summary>
    ''' True while code writes values into the editors. The change handlers check it so that
    ''' programmatic writes do not look like user edits.
    ''' </summary>
    Private _syncing As Boolean
    ''' <summary>
    ''' Set when any size or scale editor changes. Nothing reaches the session until
    ''' CommitPendingState runs.
    ''' </summary>
    Private _parametersPending As Boolean
    ''' <summary>
    ''' X and Y are tracked separately, so a commit overwrites only the axis the user actually
    ''' edited.
    ''' </summary>
    Private _offsetXPending As Boolean
    Private _offsetYPending As Boolean
    ''' <summary>
    ''' Dimension the offset editors currently belong to. It starts as "width" to match combo index
    ''' 0, which BuildInterface selects.
    ''' </summary>
    Private _pendingDimensionId As String = "width"

    Public Sub New()
        Me.New(New CubeDrawingLabServices)
    End Sub

    ''' <summary>
    ''' The order matters. BuildInterface must fill the dimension combo before SyncControls reads
    ''' its selection. The baseline is captured right after the session is created, so a new form
    ''' starts clean.
    ''' </summary>
    Public Sub New(services As CubeDrawingLabServices)
        If services Is Nothing Then Throw New ArgumentNullException(NameOf(services))

        _services = services
        Text = "Лаборатория чертежей — куб"
        _modernStyle.ConfigureForm(Me, New Size(1380, 880), New Size(1080, 720))
        StartPosition = FormStartPosition.CenterParent
        _renderer = New CubeSheetRenderer

        ' The model is stored in metres. The editors multiply by 1000, so this default shows up as
        ' 1000 mm on each side.
        _session = New CubeDrawingSession(New CuboidModel(1, 1, 1))
        _savedSnapshot = _session.CaptureSnapshot
        BuildInterface()
        SyncControls()
        RefreshPreview()

        ' Closing runs the same save / discard / cancel prompt as opening a file.
        AddHandler FormClosing, AddressOf ClosingForm
    End Sub

    ''' <summary>Текущий сеанс редактирования.</summary>
    Public ReadOnly Property Session As CubeDrawingSession
        Get
            Return _session
        End Get
    End Property

    ''' <summary>Есть ли изменения после последнего подтвержденного сохранения.</summary>
    Friend ReadOnly Property IsDirty() As Boolean
        Get
            Return _parametersPending OrElse _offsetXPending OrElse _offsetYPending OrElse Not _session.CaptureSnapshot.SemanticallyEquals(_savedSnapshot)
        End Get
    End Property

    ''' <summary>Путь последнего открытого или сохраненного документа.</summary>
    Friend ReadOnly Property CurrentPath() As String
        Get
            Return _currentPath
        End Get
    End Property

    ''' <summary>
    ''' Wires the handlers, then builds a two-column layout: a scrollable tool card of fixed width
    ''' and a preview card that fills the rest, with a status bar below.
    ''' </summary>
    Private Sub BuildInterface()
        _modernStyle.ConfigureCombo(_orthoScale, True)
        _modernStyle.ConfigureCombo(_isoScale, True)
        _dimension.DropDownStyle = ComboBoxStyle.DropDownList
        _modernStyle.ConfigureCombo(_dimension, False)
        _dimension.Items.Add(New DimensionChoice("Ширина X", "width"))
        _dimension.Items.Add(New DimensionChoice("Высота Z", "height"))
        _dimension.Items.Add(New DimensionChoice("Глубина Y", "depth"))
        ' The initial index is set before the handler is attached, so this first selection does
        ' not call SelectedDimensionChanged.
        _dimension.SelectedIndex = 0
        AddHandler _dimension.SelectedIndexChanged, AddressOf SelectedDimensionChanged
        AddHandler _canvas.DimensionSelected, AddressOf CanvasDimensionSelected
        AddHandler _canvas.DimensionDragged, AddressOf CanvasDimensionDragged
        ' Size and scale editors share one handler, because they are committed together as
        ' "parameters".
        AddHandler _width.ValueChanged, AddressOf ParameterControlChanged
        AddHandler _height.ValueChanged, AddressOf ParameterControlChanged
        AddHandler _depth.ValueChanged, AddressOf ParameterControlChanged
        AddHandler _orthoScale.TextChanged, AddressOf ParameterControlChanged
        AddHandler _isoScale.TextChanged, AddressOf ParameterControlChanged
        AddHandler _offsetX.ValueChanged, AddressOf OffsetControlChanged
        AddHandler _offsetY.ValueChanged, AddressOf OffsetControlChanged

        Dim root As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .BackColor = BridgeModernDialogStyle.CanvasColor,
            .ColumnCount = 2,
            .RowCount = 1,
            .Padding = New Padding(18, 16, 18, 14)
        }
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 354))
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim toolsCard = _modernStyle.CreateCard(12)
        toolsCard.Margin = New Padding(0, 0, 12, 0)
        Dim toolsScroll As New Panel With {
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .BackColor = BridgeModernDialogStyle.CardColor
        }
        Dim table As New TableLayoutPanel With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .ColumnCount = 2,
            .Padding = New Padding(2)
        }
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 158))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        AddSection(table, "Файл и оформление")
        AddActionRow(table, {
            CommandButton("Открыть…", AddressOf OpenFromDialog),
            CommandButton("Сохранить", AddressOf SaveCurrent),
            CommandButton("Сохранить как…", AddressOf SaveAs),
            CommandButton("Оформление…", AddressOf EditAppearance),
            CommandButton("Исследование сечения…", AddressOf OpenSectionStudy)
        })

        AddSection(table, "Модель и масштабы")
        AddEditorRow(table, "X, ширина (мм)", _width)
        AddEditorRow(table, "Z, высота (мм)", _height)
        AddEditorRow(table, "Y, глубина (мм)", _depth)
        AddEditorRow(table, "Ортогонально 1:", _orthoScale)
        AddEditorRow(table, "Аксонометрия 1:", _isoScale)
        ' The button forces the parameter commit even when no editor reported a change.
        AddActionRow(table, {CommandButton("Применить параметры", AddressOf ApplyModelAndScales, primary:=True)})
        AddActionRow(table, {
            CommandButton("Куб 1000", Sub()
                                          ApplyPreset(1000D, 1000D, 1000D)
                                      End Sub),
            CommandButton("Блок 1000×800×1200", Sub()
                                                    ' The arguments are width, height, depth. Width
                                                    ' 1000, height 1200 and depth 800 read as X×Y×Z =
                                                    ' 1000×800×1200, which matches the caption.
                                                    ApplyPreset(1000D, 1200D, 800D)
                                                End Sub)
        })
        AddActionRow(table, {
            CommandButton("Подобрать масштаб", AddressOf FitScales),
            CommandButton("Вписать лист", AddressOf _canvas.ZoomToFit),
            CommandButton("Отменить", AddressOf Undo)
        })

        AddSection(table, "Размерная надпись")
        AddEditorRow(table, "Размер", _dimension)
        AddEditorRow(table, "Смещение X (мм)", _offsetX)
        AddEditorRow(table, "Смещение Y (мм)", _offsetY)
        AddActionRow(table, {CommandButton("Применить смещение", AddressOf ApplyDimensionOffset, primary:=True)})
        AddSection(table, "Вывод")
        AddActionRow(table, {
            CommandButton("Экспорт SVG", AddressOf ExportSvg),
            CommandButton("Печать A3 1:1", AddressOf PrintDrawing)
        })

        ' Mono sizes the table as if no button row wrapped, which cut off the last rows.
        table.MinimumSize = New Size(0, 860)
        toolsScroll.Controls.Add(table)
        toolsCard.Controls.Add(toolsScroll)

        Dim previewCard = _modernStyle.CreateCard(10)
        previewCard.Margin = New Padding(0)
        Dim previewTable As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2}
        previewTable.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        previewTable.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        previewTable.Controls.Add(New Label With {
            .Text = "Предварительный просмотр листа A3",
            .Dock = DockStyle.Fill,
            .Font = _modernStyle.BoldFont,
            .ForeColor = BridgeModernDialogStyle.TextColor,
            .TextAlign = ContentAlignment.MiddleLeft
        }, 0, 0)
        _canvas.BackColor = BridgeModernDialogStyle.CanvasColor
        previewTable.Controls.Add(_canvas, 0, 1)
        previewCard.Controls.Add(previewTable)

        root.Controls.Add(toolsCard, 0, 0)
        root.Controls.Add(previewCard, 1, 0)

        Dim statusPanel As New Panel With {
            .Dock = DockStyle.Fill,
            .BackColor = BridgeModernDialogStyle.CardColor,
            .Padding = New Padding(22, 12, 22, 12)
        }
        _status.Dock = DockStyle.Fill
        _status.AutoSize = False
        _status.ForeColor = BridgeModernDialogStyle.MutedTextColor
        _status.TextAlign = ContentAlignment.MiddleLeft
        statusPanel.Controls.Add(_status)

        Dim header = _modernStyle.CreateHeader("Лаборатория чертежей", "Кубоид на листе A3: меняйте геометрию, масштаб и оформление без потери ручных смещений.")
        Controls.Add(_modernStyle.CreateRoot(header, root, statusPanel))
    End Sub

    ''' <summary>
    ''' Sizes are whole millimetres from 1 to 1 000 000. ValidateForControls enforces the same
    ''' range, so loaded data can always be shown here.
    ''' </summary>
    Private Shared Function DimensionEditor() As NumericUpDown
        Return New NumericUpDown With {
            .Minimum = 1,
            .Maximum = 1000000,
            .Increment = 10,
            .DecimalPlaces = 0,
            .ThousandsSeparator = True,
            .Width = 100
        }
    End Function

    ''' <summary>
    ''' Offsets are in millimetres on paper, within ±1 000 000, with one decimal place.
    ''' SyncOffsetControlsCore rounds to that precision.
    ''' </summary>
    Private Shared Function OffsetEditor() As NumericUpDown
        Return New NumericUpDown With {
            .Minimum = -1000000,
            .Maximum = 1000000,
            .Increment = 1,
            .DecimalPlaces = 1,
            .Width = 90
        }
    End Function

    ''' <summary>
    ''' The combo is editable, so any denominator can be typed. The preset list is the same one
    ''' FitScales searches.
    ''' </summary>
    Private Shared Function ScaleEditor() As ComboBox
        Dim result As New ComboBox With {
            .DropDownStyle = ComboBoxStyle.DropDown,
            .Width = 70
        }
        result.Items.AddRange(New Object() {"10", "20", "25", "50", "100", "200", "500"})
        Return result
    End Function

    ''' <summary>
    ''' Appends a new last row: it takes the current RowCount as the index and then grows the table.
    ''' The title label spans both columns.
    ''' </summary>
    Private Sub AddSection(table As TableLayoutPanel, title As String)
        Dim index = table.RowCount
        table.RowCount += 1
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        Dim label As New Label With {
            .Text = title,
            .Dock = DockStyle.Fill,
            .Font = _modernStyle.BoldFont,
            .ForeColor = BridgeModernDialogStyle.TextColor,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(0, 7, 0, 0)
        }
        table.Controls.Add(label, 0, index)
        table.SetColumnSpan(label, 2)
    End Sub

    Private Shared Sub AddEditorRow(table As TableLayoutPanel, title As String, control As Control)
        Dim index = table.RowCount
        table.RowCount += 1
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        table.Controls.Add(New Label With {
            .Text = title,
            .Dock = DockStyle.Fill,
            .ForeColor = BridgeModernDialogStyle.TextColor,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Margin = New Padding(0, 2, 6, 2)
        }, 0, index)
        control.Dock = DockStyle.Fill
        control.Margin = New Padding(0, 5, 0, 5)
        table.Controls.Add(control, 1, index)
    End Sub

    ''' <summary>
    ''' The row auto-sizes and the buttons sit in a wrapping flow panel, so a long row breaks onto
    ''' several lines in the narrow tool column.
    ''' </summary>
    Private Shared Sub AddActionRow(table As TableLayoutPanel, buttons As IEnumerable(Of Button))
        Dim index = table.RowCount
        table.RowCount += 1
        table.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Dim itemsPanel As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .AutoSize = True,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = True,
            .Margin = New Padding(0, 3, 0, 5)
        }
        For Each button In buttons
            itemsPanel.Controls.Add(button)
        Next
        table.Controls.Add(itemsPanel, 0, index)
        table.SetColumnSpan(itemsPanel, 2)
    End Sub

    ''' <summary>
    ''' The parameterless action is wrapped in a lambda so it can handle Click, whose signature has
    ''' sender and event arguments.
    ''' </summary>
    Private Function CommandButton(title As String, action As Action, Optional primary As Boolean = False) As Button
        Dim result As New Button With {
            .Text = title,
            .AutoSize = True,
            .Height = 34,
            .Margin = New Padding(0, 2, 6, 2)
        }
        _modernStyle.ConfigureButton(result, primary)
        AddHandler result.Click, Sub() action.Invoke()
        Return result
    End Function

    ''' <summary>
    ''' Only marks the change and updates the title asterisk. Geometry and scales are applied later,
    ''' in one step.
    ''' </summary>
    Private Sub ParameterControlChanged(sender As Object, e As EventArgs)
        If _syncing Then Return

        _parametersPending = True
        UpdateWindowTitle()
    End Sub

    Private Sub OffsetControlChanged(sender As Object, e As EventArgs)
        If _syncing Then Return

        ' The sender decides which axis flag is set. An untouched axis keeps its stored value at
        ' commit time.
        If ReferenceEquals(sender, _offsetX) Then _offsetXPending = True
        If ReferenceEquals(sender, _offsetY) Then _offsetYPending = True
        UpdateWindowTitle()
    End Sub

    ''' <summary>
    ''' If parsing fails, ParseScale throws before the session changes. The pending flags then stay
    ''' set and the user's text is left in place.
    ''' </summary>
    Private Sub ApplyModelAndScales()
        Try
            ' This also commits any pending offset edit, because CommitPendingState looks at the
            ' offset flags as well.
            CommitPendingState(forceParameters:=True, forceOffset:=False)
            SyncControls()
            RefreshPreview()
        Catch failure As Exception
            ShowFailure(failure)
        End Try
    End Sub

    Private Sub ApplyPreset(widthMm As Decimal, heightMm As Decimal, depthMm As Decimal)
        ' Each assignment can raise ParameterControlChanged. The commit below is forced anyway, so
        ' setting a value that is already present still applies.
        _width.Value = widthMm
        _height.Value = heightMm
        _depth.Value = depthMm
        ApplyModelAndScales()
    End Sub

    ''' <summary>
    ''' Pending edits are committed first, so the probes measure what the user sees. The loops go
    ''' through denominators from small to large, with ortho as the outer loop. The first fitting
    ''' pair therefore has the smallest ortho denominator that works with any iso, plus the smallest
    ''' iso for that ortho. For example, if every pair with ortho 10 fails but (20, 50) fits, the
    ''' result is 1:20 and 1:50.
    ''' </summary>
    Private Sub FitScales()
        Try
            CommitPending()
            Dim candidates As Double() = {10, 20, 25, 50, 100, 200, 500}
            Dim ortho As Double = 0
            Dim iso As Double = 0
            Dim found As Boolean = False
            For Each orthoCandidate As Double In candidates
                For Each isoCandidate As Double In candidates
                    If CandidateFits(orthoCandidate, isoCandidate) Then
                        ortho = orthoCandidate
                        iso = isoCandidate
                        found = True
                        ' This leaves only the inner loop. The check on found below also ends the
                        ' outer one.
                        Exit For
                    End If
                Next

                If found Then Exit For
            Next

            ' When no pair fits, the session keeps its scales and only the status line reports it.
            ' No error dialog is shown.
            If Not found Then
                _status.ForeColor = Color.DarkRed
                _status.Text = "Не удалось подобрать стандартные масштабы без выхода за рамку или перекрытий. Текущие масштабы сохранены."
                Return
            End If

            _session.SetScales(ortho, iso)
            SyncControls()
            RefreshPreview()
        Catch failure As Exception
            ShowFailure(failure)
        End Try
    End Sub

    ''' <summary>
    ''' Probes a separate session built from the current snapshot, so the candidate scales are set
    ''' on _session only once FitScales has chosen them. The sheet is disposed as soon as IsValid
    ''' has been read.
    ''' </summary>
    Private Function CandidateFits(ortho As Double, iso As Double) As Boolean
        Dim probe As New CubeDrawingSession(_session.CaptureSnapshot)
        probe.SetScales(ortho, iso)
        Using sheet = _renderer.Build(probe)
            Return sheet.IsValid
        End Using
    End Function

    ''' <summary>
    ''' The offset is forced through even with no edited axis. In that case both axes take their
    ''' stored values, so the offset is written back unchanged.
    ''' </summary>
    Private Sub ApplyDimensionOffset()
        Try
            CommitPendingState(forceParameters:=False, forceOffset:=True)
            SyncControls()
            RefreshPreview()
        Catch failure As Exception
            ShowFailure(failure)
        End Try
    End Sub

    ''' <summary>
    ''' Writes pending offset edits straight to the session for _pendingDimensionId. Callers run it
    ''' before switching to another dimension, so the editor values are saved to the dimension they
    ''' were typed for. Example: stored (5, -3) with only X edited to 12 gives (12, -3).
    ''' </summary>
    Private Sub CommitPendingOffset(force As Boolean)
        If Not force AndAlso Not _offsetXPending AndAlso Not _offsetYPending Then Return

        Dim existing = _session.GetDimensionOffset(_pendingDimensionId)
        Dim xValue = If(_offsetXPending, Convert.ToDouble(_offsetX.Value), existing.X)
        Dim yValue = If(_offsetYPending, Convert.ToDouble(_offsetY.Value), existing.Y)
        _session.SetDimensionOffset(_pendingDimensionId, New PaperPoint2(xValue, yValue))
        _offsetXPending = False
        _offsetYPending = False
    End Sub

    Private Sub CommitPending()
        CommitPendingState(forceParameters:=False, forceOffset:=False)
    End Sub

    ''' <summary>
    ''' Starts from the current snapshot and replaces only the parts that have pending or forced
    ''' changes. The result goes back in one ApplySnapshot call, so model, scales and offset change
    ''' together. The flags are cleared only after that call succeeds. If parsing throws, nothing is
    ''' applied and the flags stay set.
    ''' </summary>
    Private Sub CommitPendingState(forceParameters As Boolean, forceOffset As Boolean)
        Dim hasParameters = forceParameters OrElse _parametersPending
        Dim hasOffset = forceOffset OrElse _offsetXPending OrElse _offsetYPending
        If Not hasParameters AndAlso Not hasOffset Then Return

        Dim snapshot = _session.CaptureSnapshot
        Dim model = snapshot.Model
        Dim orthoScale = snapshot.OrthoScale
        Dim isoScale = snapshot.IsoScale
        If hasParameters Then
            orthoScale = ParseScale(_orthoScale.Text, "ортогонального вида")
            isoScale = ParseScale(_isoScale.Text, "аксонометрии")
            ' Millimetres from the editors are converted to the metres the model stores: 1200 mm
            ' becomes 1.2.
            model = New CuboidModel(Convert.ToDouble(_width.Value) / 1000,
                                    Convert.ToDouble(_height.Value) / 1000,
                                    Convert.ToDouble(_depth.Value) / 1000)
        End If

        ' Edits are made on the copy returned by CopyOffsets, and the copy is then passed into the
        ' new snapshot.
        Dim offsets = snapshot.CopyOffsets
        If hasOffset Then
            Dim existing = offsets(_pendingDimensionId)
            Dim xValue = If(_offsetXPending, Convert.ToDouble(_offsetX.Value), existing.X)
            Dim yValue = If(_offsetYPending, Convert.ToDouble(_offsetY.Value), existing.Y)
            offsets(_pendingDimensionId) = New PaperPoint2(xValue, yValue)
        End If

        _session.ApplySnapshot(New CubeDrawingSnapshot(model,
                                                       orthoScale,
                                                       isoScale,
                                                       offsets,
                                                       snapshot.Style,
                                                       snapshot.TitleFields))
        _parametersPending = False
        _offsetXPending = False
        _offsetYPending = False
    End Sub

    ''' <summary>
    ''' Works in two steps. Uncommitted editor changes are discarded first by reloading the editors
    ''' from the session. Only when nothing is pending does it step back through the session
    ''' history.
    ''' </summary>
    Private Sub Undo()
        If _parametersPending OrElse _offsetXPending OrElse _offsetYPending Then
            _parametersPending = False
            _offsetXPending = False
            _offsetYPending = False
            SyncControls()
            RefreshPreview()
            Return
        End If

        If _session.Undo() Then
            SyncControls()
            RefreshPreview()
        Else
            _status.ForeColor = BridgeModernDialogStyle.MutedTextColor
            _status.Text = "История изменений пуста."
        End If
    End Sub

    ''' <summary>
    ''' _pendingDimensionId still names the previous dimension here, so its pending edits are
    ''' committed to it before the id moves to the new selection.
    ''' </summary>
    Private Sub SelectedDimensionChanged(sender As Object, e As EventArgs)
        If _syncing Then Return

        Try
            CommitPendingOffset(False)
            _pendingDimensionId = SelectedDimensionId()
            SyncOffsetControls()
            RefreshPreview()
        Catch failure As Exception
            ShowFailure(failure)
        End Try
    End Sub

    ''' <summary>
    ''' Changing SelectedIndex raises SelectedDimensionChanged, which reloads the editors. When the
    ''' clicked dimension is already selected, no event fires, so the editors are reloaded directly.
    ''' An id with no matching entry only commits pending edits.
    ''' </summary>
    Private Sub CanvasDimensionSelected(sender As Object, e As CubeDimensionSelectedEventArgs)
        Try
            CommitPendingOffset(False)
            For i As Integer = 0 To _dimension.Items.Count - 1
                Dim choice = CType(_dimension.Items(i), DimensionChoice)
                If choice.Id <> e.DimensionId Then Continue For

                If _dimension.SelectedIndex <> i Then
                    _dimension.SelectedIndex = i
                Else
                    SyncOffsetControls()
                End If
                Exit For
            Next
        Catch failure As Exception
            ShowFailure(failure)
        End Try
    End Sub

    ''' <summary>
    ''' The canvas reports a movement in paper units, which is added to the stored offset. For
    ''' example, (10, 0) plus a delta of (2.5, -1) gives (12.5, -1). The session is updated on every
    ''' drag event, with no pending state.
    ''' </summary>
    Private Sub CanvasDimensionDragged(sender As Object, e As CubeDimensionDraggedEventArgs)
        Try
            CommitPendingOffset(False)
            Dim current = _session.GetDimensionOffset(e.DimensionId)
            _session.SetDimensionOffset(e.DimensionId,
                                       New PaperPoint2(current.X + e.PaperDelta.X,
                                                       current.Y + e.PaperDelta.Y))
            _pendingDimensionId = e.DimensionId
            SyncOffsetControls()
            RefreshPreview()
        Catch failure As Exception
            ShowFailure(failure)
        End Try
    End Sub

    ''' <summary>
    ''' Copies session values into every editor. Validation runs first, because assigning a
    ''' NumericUpDown value outside Minimum or Maximum would throw partway through the update. The
    ''' finally block resets _syncing even on failure. The title is updated afterwards so the
    ''' asterisk reflects the cleared flags.
    ''' </summary>
    Private Sub SyncControls()
        _syncing = True
        Try
            ValidateForControls(_session.CaptureSnapshot)
            _width.Value = CDec(_session.Model.Width * 1000)
            _height.Value = CDec(_session.Model.Height * 1000)
            _depth.Value = CDec(_session.Model.Depth * 1000)
            ' The "R" format with the invariant culture writes a value that can be read back
            ' exactly. ParseScale also accepts the invariant form.
            _orthoScale.Text = _session.OrthoScale.ToString("R", CultureInfo.InvariantCulture)
            _isoScale.Text = _session.IsoScale.ToString("R", CultureInfo.InvariantCulture)
            SyncOffsetControlsCore()
            _parametersPending = False
            _offsetXPending = False
            _offsetYPending = False
        Finally
            _syncing = False
        End Try

        UpdateWindowTitle()
    End Sub

    ''' <summary>
    ''' Keeps the previous _syncing value and restores it, instead of setting it to False, so a call
    ''' made while an outer sync is running does not end that sync early.
    ''' </summary>
    Private Sub SyncOffsetControls()
        Dim wasSyncing = _syncing
        _syncing = True
        Try
            SyncOffsetControlsCore()
            _offsetXPending = False
            _offsetYPending = False
        Finally
            _syncing = wasSyncing
        End Try

        UpdateWindowTitle()
    End Sub

    Private Sub SyncOffsetControlsCore()
        ' There is nothing to show until the combo has a selection.
        If _dimension.SelectedItem Is Nothing Then Return

        Dim offset = _session.GetDimensionOffset(SelectedDimensionId())
        ' This is checked explicitly, so an out-of-range offset produces a clear message instead
        ' of the NumericUpDown range exception.
        If offset.X < Convert.ToDouble(_offsetX.Minimum) OrElse
           offset.X > Convert.ToDouble(_offsetX.Maximum) OrElse
           offset.Y < Convert.ToDouble(_offsetY.Minimum) OrElse
           offset.Y > Convert.ToDouble(_offsetY.Maximum) Then
            Throw New InvalidOperationException("Смещение размера выходит за диапазон редактора.")
        End If

        ' The value is rounded to the editor's single decimal place, so 12.34 shows as 12.3. The
        ' stored value changes only if the user then edits that axis.
        _offsetX.Value = Decimal.Round(CDec(offset.X), _offsetX.DecimalPlaces)
        _offsetY.Value = Decimal.Round(CDec(offset.Y), _offsetY.DecimalPlaces)
        _pendingDimensionId = SelectedDimensionId()
    End Sub

    ''' <summary>
    ''' The canvas gets the sheet together with the selected dimension id. An invalid sheet is still
    ''' shown, and its warnings are joined into the red status text. Build failures go to
    ''' ShowFailure instead of leaving the method.
    ''' </summary>
    Private Sub RefreshPreview()
        Try
            Dim sheet = _renderer.Build(_session)
            _canvas.SetDocument(_renderer, sheet, SelectedDimensionId())
            If sheet.IsValid Then
                _status.ForeColor = BridgeModernDialogStyle.MutedTextColor
                _status.Text = "Стиль «" & _session.Style.Name & "». Лист A3 помещается. Размер можно перетащить мышью или задать смещение числом."
            Else
                _status.ForeColor = Color.DarkRed
                _status.Text = "Стиль «" & _session.Style.Name & "». " & String.Join(" ", sheet.Warnings)
            End If
            UpdateWindowTitle()
        Catch failure As Exception
            ShowFailure(failure)
        End Try
    End Sub

    Private Sub OpenFromDialog()
        Dim path = _services.ChooseOpenPath(Me)
        If path IsNot Nothing Then OpenDocument(path)
    End Sub

    ''' <summary>
    ''' The file is loaded and checked before the unsaved-changes prompt, so an unreadable file
    ''' never prompts. It is loaded again afterwards because GuardUnsaved may have just saved,
    ''' possibly to this same path. _session is replaced only after all checks pass, so a failure
    ''' leaves the current drawing untouched. Returns False on cancel or failure.
    ''' </summary>
    Friend Function OpenDocument(path As String) As Boolean
        Try
            Dim snapshot = CubeDrawingFileStore.Load(path)
            ValidateCandidate(snapshot)
            If Not GuardUnsaved() Then Return False

            snapshot = CubeDrawingFileStore.Load(path)
            ValidateCandidate(snapshot)
            _session = New CubeDrawingSession(snapshot)
            ' The full path is stored, so later saves and the title do not depend on the current
            ' directory.
            _currentPath = IO.Path.GetFullPath(path)
            _savedSnapshot = _session.CaptureSnapshot
            _parametersPending = False
            _offsetXPending = False
            _offsetYPending = False
            SyncControls()
            RefreshPreview()
            Return True
        Catch failure As Exception
            ShowFailure(failure)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a sheet only so that any exception from the renderer is raised now. The sheet itself
    ''' is discarded. A layout that does not fit (IsValid false) still opens.
    ''' </summary>
    Private Sub ValidateCandidate(snapshot As CubeDrawingSnapshot)
        ValidateForControls(snapshot)
        Using sheet = _renderer.Build(New CubeDrawingSession(snapshot))
        End Using
    End Sub

    ''' <summary>
    ''' Applies the editor ranges to the stored data. The model is in metres, so 0.0005 m becomes
    ''' 0.5 mm and is rejected. Only the three dimension ids offered in the combo are checked.
    ''' </summary>
    Private Shared Sub ValidateForControls(snapshot As CubeDrawingSnapshot)
        Dim dimensions = {snapshot.Model.Width * 1000, snapshot.Model.Height * 1000, snapshot.Model.Depth * 1000}
        For Each value As Double In dimensions
            If value < 1 OrElse value > 1000000 Then
                Throw New InvalidDataException("Размер модели выходит за диапазон редактора 1…1 000 000 мм.")
            End If
        Next
        For Each id In {"width", "height", "depth"}
            Dim offset = snapshot.GetDimensionOffset(id)
            If offset.X < -1000000 OrElse offset.X > 1000000 OrElse
               offset.Y < -1000000 OrElse offset.Y > 1000000 Then
                Throw New InvalidDataException("Смещение размера выходит за диапазон редактора ±1 000 000 мм.")
            End If
        Next
    End Sub

    ''' <summary>
    ''' With no known path it falls back to the save dialog. A cancelled dialog (Nothing) does
    ''' nothing.
    ''' </summary>
    Private Sub SaveCurrent()
        Dim path = _currentPath
        If String.IsNullOrEmpty(path) Then path = _services.ChooseSavePath(Me, Nothing)
        If path IsNot Nothing Then SaveDocument(path)
    End Sub

    Private Sub SaveAs()
        Dim path = _services.ChooseSavePath(Me, _currentPath)
        If path IsNot Nothing Then SaveDocument(path)
    End Sub

    ''' <summary>
    ''' Pending edits are committed and the preview rebuilt first, so the file and the canvas show
    ''' the same state. The snapshot written to disk becomes the new baseline, which makes IsDirty
    ''' false. If saving fails, the previous baseline and path are kept.
    ''' </summary>
    Friend Function SaveDocument(path As String) As Boolean
        Try
            CommitPending()
            RefreshPreview()
            Dim snapshot = _session.CaptureSnapshot()
            CubeDrawingFileStore.Save(path, snapshot)
            _currentPath = IO.Path.GetFullPath(path)
            _savedSnapshot = snapshot
            UpdateWindowTitle()
            _status.ForeColor = BridgeModernDialogStyle.MutedTextColor
            _status.Text = "Чертёж сохранён: " & _currentPath
            Return True
        Catch failure As Exception
            ShowFailure(failure)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the caller may go on. Yes saves, and returns False if the save dialog is
    ''' cancelled or the save fails. No discards the changes. Any other answer, such as Cancel,
    ''' stops the caller.
    ''' </summary>
    Private Function GuardUnsaved() As Boolean
        If Not IsDirty Then Return True
        Dim result = _services.ConfirmUnsaved(Me)
        If result = DialogResult.Yes Then
            Dim path = _currentPath
            If String.IsNullOrEmpty(path) Then path = _services.ChooseSavePath(Me, Nothing)
            Return path IsNot Nothing AndAlso SaveDocument(path)
        End If

        Return result = DialogResult.No
    End Function

    Private Sub ClosingForm(sender As Object, e As FormClosingEventArgs)
        If Not GuardUnsaved() Then e.Cancel = True
    End Sub

    ''' <summary>
    ''' Pending edits are committed first, so the dialog starts from the drawing as displayed.
    ''' Returning on a non-OK result still disposes the dialog. SyncControls runs afterwards because
    ''' the title includes the style name.
    ''' </summary>
    Private Sub EditAppearance()
        Try
            CommitPending()
            Using dialog As New CubeDrawingStyleDialog(_session.CaptureSnapshot)
                If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
                _session.SetAppearance(dialog.SelectedStyle, dialog.SelectedTitleFields)
            End Using

            SyncControls()
            RefreshPreview()
        Catch failure As Exception
            ShowFailure(failure)
        End Try
    End Sub

    ''' <summary>
    ''' The dialog is modal and gets only the current style. Its result is ignored and nothing is
    ''' written back to the session.
    ''' </summary>
    Private Sub OpenSectionStudy()
        Using dialog As New SectionDrawingLabForm(_session.Style)
            dialog.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Same path as EditAppearance but without the dialog and without committing pending edits.
    ''' </summary>
    Friend Sub ApplyAppearanceForTesting(style As CubeDrawingStyle, titleFields As CubeDrawingTitleFields)
        _session.SetAppearance(style, titleFields)
        SyncControls()
        RefreshPreview()
    End Sub

    ''' <summary>
    ''' The layout check runs before the file dialog, so an overflowing sheet is refused without
    ''' asking for a file name. The renderer exports from the session and not from a sheet built
    ''' here.
    ''' </summary>
    Private Sub ExportSvg()
        Try
            CommitPending()
            EnsureValidLayout()
            Using dialog As New SaveFileDialog With {
                .Title = "Экспорт в SVG",
                .Filter = "Векторный чертёж SVG (*.svg)|*.svg",
                .DefaultExt = "svg",
                .AddExtension = True,
                .FileName = "cube-drawing.svg"
            }
                If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
                _renderer.ExportSvg(dialog.FileName, _session)
                _status.ForeColor = BridgeModernDialogStyle.MutedTextColor
                _status.Text = "SVG сохранён: " & dialog.FileName
            End Using
        Catch failure As Exception
            ShowFailure(failure)
        End Try
    End Sub

    Private Sub PrintDrawing()
        Try
            CommitPending()
            EnsureValidLayout()
            ' Only whole-document printing is offered. A fresh sheet is built after the dialog and
            ' disposed once printing returns.
            Using dialog As New PrintDialog With {
                .UseEXDialog = True,
                .AllowSomePages = False,
                .AllowSelection = False
            }
                If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
                Using sheet = _renderer.Build(_session)
                    _renderer.PrintOneToOne(sheet, dialog.PrinterSettings)
                End Using
            End Using
        Catch failure As Exception
            ShowFailure(failure)
        End Try
    End Sub

    ''' <summary>
    ''' Turns an invalid layout into an exception whose message lists the sheet warnings. The
    ''' callers' catch blocks show that message.
    ''' </summary>
    Private Sub EnsureValidLayout()
        Using sheet = _renderer.Build(_session)
            If Not sheet.IsValid Then Throw New InvalidOperationException("Экспорт или печать отменены: " & String.Join(" ", sheet.Warnings))
        End Using
    End Sub

    Private Function SelectedDimensionId() As String
        Dim choice = TryCast(_dimension.SelectedItem, DimensionChoice)
        ' Falls back to "width", the same default as _pendingDimensionId, when nothing is
        ' selected.
        Return If(choice Is Nothing, "width", choice.Id)
    End Function

    ''' <summary>
    ''' The current culture is tried first, then the invariant culture. Under a culture with a
    ''' decimal comma, "2,5" parses directly, while "2.5" fails there and is read by the invariant
    ''' attempt as 2.5. Zero, negative, NaN and infinite results are rejected with the same message.
    ''' </summary>
    Private Shared Function ParseScale(value As String, description As String) As Double
        Dim result As Double
        If Not Double.TryParse(value, NumberStyles.Float, CultureInfo.CurrentCulture, result) AndAlso
           Not Double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, result) Then
            Throw New ArgumentException("Введите положительный знаменатель масштаба для " & description & ".")
        End If

        If result <= 0 OrElse Double.IsNaN(result) OrElse Double.IsInfinity(result) Then
            Throw New ArgumentException("Введите положительный знаменатель масштаба для " & description & ".")
        End If

        Return result
    End Function

    ''' <summary>
    ''' Replaces the caption set in the constructor. A new drawing with pending edits shows "Новый
    ''' чертёж *", followed by the app name and the style name.
    ''' </summary>
    Private Sub UpdateWindowTitle()
        Dim item = If(String.IsNullOrEmpty(_currentPath), "Новый чертёж", IO.Path.GetFileName(_currentPath))
        Text = item & If(IsDirty, " *", "") & " — Лаборатория чертежей — " & _session.Style.Name
    End Sub

    ''' <summary>
    ''' Every failure is reported twice: in red on the status line and through the services error
    ''' dialog.
    ''' </summary>
    Private Sub ShowFailure(failure As Exception)
        _status.ForeColor = Color.DarkRed
        _status.Text = failure.Message
        _services.ShowError(Me, failure.Message)
    End Sub

End Class
