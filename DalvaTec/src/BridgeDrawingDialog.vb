' Shows a modal dialog that collects sheet options for a bridge drawing, builds a preview through
' a caller-supplied builder and returns the drawing the user accepts. Every option change disposes
' the current preview and restarts a debounce timer. When the timer fires, BuildPreview reads the
' controls into BridgeDrawingOptions, calls the builder and shows the result's entities as a layer
' in the preview view. Create is enabled only while a preview built from the current options
' exists; accepting moves that Drawing to _acceptedDrawing, which Request hands to its caller
' after the dialog closes, and a failed build disables creation instead.
Imports Topomatic.Cad.View
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities

''' <summary>
''' Диалог параметров чертежа моста с предпросмотром построенного чертежа.
''' </summary>
Friend NotInheritable Partial Class BridgeDrawingDialog

    ''' <summary>
    ''' Delay after the last option change before the preview is rebuilt, so a burst of edits (for
    ''' example several clicks on the station spinner) produces one build instead of one per change.
    ''' </summary>
    Private Const PreviewDebounceMilliseconds As Integer = 180

    Private ReadOnly _kind As BridgeDrawingKind
    Private ReadOnly _defaultStation As Double
    ''' <summary>
    ''' Called once per preview build; the dialog owns each Drawing it returns and disposes it
    ''' unless the user accepts that drawing.
    ''' </summary>
    Private ReadOnly _buildDraft As Func(Of BridgeDrawingOptions, Drawing)
    ''' <summary>
    ''' Optional; when Nothing, the details button is never enabled.
    ''' </summary>
    Private ReadOnly _reportFailure As Action(Of Exception)

    Private _previewLayer As BridgeSectionDrawingLayer
    ''' <summary>
    ''' Drawing currently shown in the preview. ReleasePreviewDraft disposes it, except after
    ''' acceptance, when it is moved to _acceptedDrawing instead.
    ''' </summary>
    Private _draft As Drawing
    Private _acceptedDrawing As Drawing
    ''' <summary>
    ''' Options the current _draft was built from; Nothing whenever no successful preview matches
    ''' the controls, and AcceptCurrentDraft refuses to accept without it.
    ''' </summary>
    Private _currentOptions As BridgeDrawingOptions
    Private _previewFailure As Exception
    ''' <summary>
    ''' Stays True for the whole constructor so that assigning initial selections does not schedule
    ''' previews before the window is shown.
    ''' </summary>
    Private _initializing As Boolean = True
    ''' <summary>
    ''' Checked by the option handler and BuildPreview so that no preview work runs once it is set.
    ''' </summary>
    Private _disposing As Boolean

    ''' <summary>
    ''' Any kind other than Plan and General, including DeckCrossSection, falls to the last
    ''' identifier.
    ''' </summary>
    Friend ReadOnly Property CommandId As String
        Get
            Select Case _kind
                Case BridgeDrawingKind.Plan
                    Return "BridgeDrawingPlan"

                Case BridgeDrawingKind.General
                    Return "BridgeDrawingGeneral"

                Case Else
                    Return "BridgeDrawingDeckCrossSection"

            End Select
        End Get
    End Property

    ''' <summary>
    ''' Private, so instances are created only through Request; the whole layout is built here in
    ''' code.
    ''' </summary>
    Private Sub New(kind As BridgeDrawingKind, bridgeName As String, minimumStation As Double, maximumStation As Double, defaultStation As Double, buildDraft As Func(Of BridgeDrawingOptions, Drawing), reportFailure As Action(Of Exception))
        If buildDraft Is Nothing Then
            Throw New ArgumentNullException(NameOf(buildDraft))
        End If
        _kind = kind
        _defaultStation = defaultStation
        _buildDraft = buildDraft
        _reportFailure = reportFailure
        Text = DrawingTitle(kind)
        FormBorderStyle = FormBorderStyle.Sizable
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = True
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(1080, 640)
        MinimumSize = New Size(900, 540)
        MirobexWindowIcon.Apply(Me)

        Dim layout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 2,
            .Padding = New Padding(10)
        }
        ' Left column is a fixed 320-pixel settings panel, the right column takes the remaining
        ' width for the preview, and the 46-pixel bottom row holds the buttons.
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 320))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 46))

        Dim settingsGroup As New GroupBox With {
            .Text = "Параметры листа",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(10)
        }
        Dim settings As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 10
        }
        settings.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 126))
        settings.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        settings.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))
        settings.RowStyles.Add(New RowStyle(SizeType.Absolute, 48))
        settings.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        settings.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        settings.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
        settings.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        ' For the General kind both station rows collapse to zero height, because its station is
        ' not edited; ReadOptions then uses the default station instead.
        settings.RowStyles.Add(New RowStyle(SizeType.Absolute, If(kind = BridgeDrawingKind.General, 0, 34)))
        settings.RowStyles.Add(New RowStyle(SizeType.Absolute, If(kind = BridgeDrawingKind.General, 0, 52)))
        settings.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        settings.RowStyles.Add(New RowStyle(SizeType.Absolute, 1))

        Dim bridgeLabel As New Label With {
            .Dock = DockStyle.Fill,
            .Text = "Мост: " & If(String.IsNullOrWhiteSpace(bridgeName), "без имени", bridgeName),
            .AutoEllipsis = True,
            .TextAlign = ContentAlignment.MiddleLeft
        }
        settings.Controls.Add(bridgeLabel, 0, 0)
        settings.SetColumnSpan(bridgeLabel, 2)
        Dim kindLabel As New Label With {
            .Dock = DockStyle.Fill,
            .Text = "Тип: " & DrawingTitle(kind),
            .AutoEllipsis = True,
            .TextAlign = ContentAlignment.MiddleLeft
        }
        settings.Controls.Add(kindLabel, 0, 1)
        settings.SetColumnSpan(kindLabel, 2)

        settings.Controls.Add(CreateSettingLabel("Формат:"), 0, 2)
        _formatBox = New ComboBox With {
            .Dock = DockStyle.Fill,
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        ' Item order must match SheetDimensions and the sheet name built in ReadOptions as "A" &
        ' (4 - index): index 0 gives A4, index 3 gives A1.
        _formatBox.Items.AddRange({"A4 (297×210)", "A3 (420×297)", "A2 (594×420)", "A1 (841×594)"})
        ' Default sheet is A1 for General, A3 for Plan and A4 for any other kind.
        _formatBox.SelectedIndex = If(kind = BridgeDrawingKind.General, 3, If(kind = BridgeDrawingKind.Plan, 1, 0))
        settings.Controls.Add(_formatBox, 1, 2)

        settings.Controls.Add(CreateSettingLabel("Ориентация:"), 0, 3)
        _orientationBox = New ComboBox With {
            .Dock = DockStyle.Fill,
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        _orientationBox.Items.AddRange({"Альбомная", "Книжная"})
        ' Index 0 is landscape; ReadOptions treats any other index as portrait and swaps width and
        ' height.
        _orientationBox.SelectedIndex = 0
        settings.Controls.Add(_orientationBox, 1, 3)

        ' Starts checked, which is why the scale box below starts disabled; PreviewOptionChanged
        ' keeps the two in sync afterwards.
        _automaticScale = New CheckBox With {
            .Dock = DockStyle.Fill,
            .Text = "Автоматически вписать виды",
            .Checked = True
        }
        settings.Controls.Add(_automaticScale, 0, 4)
        settings.SetColumnSpan(_automaticScale, 2)

        settings.Controls.Add(CreateSettingLabel("Масштаб:"), 0, 5)
        _scaleBox = New ComboBox With {
            .Dock = DockStyle.Fill,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Enabled = False
        }
        ' Order must match the values array in ScaleDenominator; index 3 selects 1:100.
        _scaleBox.Items.AddRange({"1:20", "1:25", "1:50", "1:100", "1:200", "1:250", "1:500", "1:1000", "1:2000", "1:2500", "1:5000", "1:10000"})
        _scaleBox.SelectedIndex = 3
        settings.Controls.Add(_scaleBox, 1, 5)

        ' Bounds are sorted so swapped arguments still give a valid range, then limited to
        ' ±100,000,000, and the default is clamped into it. Example: minimum 50, maximum 10,
        ' default 80 gives the range 10..50 and the value 50.
        Dim minimumStationValue As Double = Math.Max(-100000000, Math.Min(minimumStation, maximumStation))
        Dim maximumStationValue As Double = Math.Min(100000000, Math.Max(minimumStation, maximumStation))
        Dim stationValue As Double = Math.Max(minimumStationValue, Math.Min(maximumStationValue, defaultStation))
        Dim stationCaption As Label = CreateSettingLabel("S по оси, м:")
        stationCaption.Visible = kind <> BridgeDrawingKind.General
        settings.Controls.Add(stationCaption, 0, 6)
        ' Minimum and Maximum are assigned before Value, and Value is already clamped, so the
        ' initial Value always lies inside the range the control requires.
        _stationBox = New NumericUpDown With {
            .Dock = DockStyle.Fill,
            .DecimalPlaces = 3,
            .Increment = CDec(0.1D),
            .Minimum = CDec(minimumStationValue),
            .Maximum = CDec(maximumStationValue),
            .Value = CDec(stationValue),
            .Visible = kind <> BridgeDrawingKind.General
        }
        settings.Controls.Add(_stationBox, 1, 6)
        Dim stationNote As New Label With {
            .Dock = DockStyle.Fill,
            .Text = "S отсчитывается от пикета начала оси моста.",
            .Visible = kind <> BridgeDrawingKind.General
        }
        settings.Controls.Add(stationNote, 0, 7)
        settings.SetColumnSpan(stationNote, 2)
        settingsGroup.Controls.Add(settings)

        Dim previewGroup As New GroupBox With {
            .Text = "Предпросмотр чертежа",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(8)
        }
        Dim previewLayout As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2
        }
        previewLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        previewLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 40))
        _previewView = New CadView With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.FromArgb(243, 246, 250),
            .MultiSelect = False,
            .ZoomBoundsAnimationTime = 0
        }
        previewLayout.Controls.Add(_previewView, 0, 0)

        Dim previewToolbar As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 1,
            .Padding = New Padding(0, 5, 0, 0)
        }
        previewToolbar.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        previewToolbar.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        previewToolbar.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        _statusLabel = New Label With {
            .Dock = DockStyle.Fill,
            .Text = "Предпросмотр будет построен после открытия окна.",
            .AutoEllipsis = True,
            .TextAlign = ContentAlignment.MiddleLeft
        }
        ' Fit and Details start disabled; BuildPreview enables Fit after a successful build, and
        ' ShowPreviewFailure enables Details after a failure.
        _fitButton = New Button With {
            .Text = "Вписать",
            .AutoSize = True,
            .Enabled = False
        }
        _detailsButton = New Button With {
            .Text = "Подробности…",
            .AutoSize = True,
            .Enabled = False
        }
        previewToolbar.Controls.Add(_statusLabel, 0, 0)
        previewToolbar.Controls.Add(_fitButton, 1, 0)
        previewToolbar.Controls.Add(_detailsButton, 2, 0)
        previewLayout.Controls.Add(previewToolbar, 0, 1)
        previewGroup.Controls.Add(previewLayout)

        ' Disabled until a preview has been built successfully, so nothing can be accepted before
        ' the first build completes.
        _createButton = New Button With {
            .Text = "Создать",
            .Width = 96,
            .Enabled = False
        }
        ' Its DialogResult closes the dialog with Cancel, so Request returns Nothing.
        Dim cancelActionButton As New Button With {
            .Text = "Отмена",
            .DialogResult = DialogResult.Cancel,
            .Width = 96
        }
        Dim buttons As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False,
            .Padding = New Padding(0, 8, 0, 0)
        }
        ' With right-to-left flow the first control added sits at the right edge, so Cancel is
        ' rightmost and Create is to its left.
        buttons.Controls.Add(cancelActionButton)
        buttons.Controls.Add(_createButton)

        layout.Controls.Add(settingsGroup, 0, 0)
        layout.Controls.Add(previewGroup, 1, 0)
        layout.Controls.Add(buttons, 0, 1)
        layout.SetColumnSpan(buttons, 2)
        Controls.Add(layout)

        ' Handlers are attached only after every control has its initial value, and _initializing
        ' is cleared last, so construction itself triggers no preview.
        _previewTimer = New Timer With {.Interval = PreviewDebounceMilliseconds}
        AddHandler _previewTimer.Tick, AddressOf PreviewTimerTick
        AddHandler _formatBox.SelectedIndexChanged, AddressOf PreviewOptionChanged
        AddHandler _orientationBox.SelectedIndexChanged, AddressOf PreviewOptionChanged
        AddHandler _automaticScale.CheckedChanged, AddressOf PreviewOptionChanged
        AddHandler _scaleBox.SelectedIndexChanged, AddressOf PreviewOptionChanged
        AddHandler _stationBox.ValueChanged, AddressOf PreviewOptionChanged
        AddHandler _fitButton.Click, AddressOf FitPreview
        AddHandler _detailsButton.Click, AddressOf ShowFailureDetails
        AddHandler _createButton.Click, AddressOf AcceptCurrentDraft
        AcceptButton = _createButton
        CancelButton = cancelActionButton
        _initializing = False
    End Sub

    ''' <summary>
    ''' Shows the dialog modally, with the owner when one is given, and returns the accepted
    ''' drawing, or Nothing for any result other than OK.
    ''' </summary>
    Friend Shared Function Request(kind As BridgeDrawingKind, bridgeName As String, minimumStation As Double, maximumStation As Double, defaultStation As Double,
                                   buildDraft As Func(Of BridgeDrawingOptions, Drawing), reportFailure As Action(Of Exception), owner As IWin32Window) As Drawing
        Dim accepted As Drawing
        Using dialog As New BridgeDrawingDialog(kind, bridgeName, minimumStation, maximumStation, defaultStation, buildDraft, reportFailure)
            If If(owner Is Nothing, dialog.ShowDialog(), dialog.ShowDialog(owner)) <> DialogResult.OK Then
                Return Nothing
            End If
            ' The drawing is taken out before the Using block disposes the dialog, so ownership
            ' passes to the caller and the dialog no longer holds a reference to it.
            accepted = dialog.TakeAcceptedDrawing()
        End Using
        Return accepted
    End Function

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' The first preview is scheduled here rather than in the constructor, so it is built once
        ' the window is visible and goes through the same debounce as later changes.
        SchedulePreview()
    End Sub

    Private Shared Function CreateSettingLabel(text As String) As Label
        Return New Label With {
            .Dock = DockStyle.Fill,
            .Text = text,
            .TextAlign = ContentAlignment.MiddleLeft
        }
    End Function

    ''' <summary>
    ''' Shared by all five option controls.
    ''' </summary>
    Private Sub PreviewOptionChanged(sender As Object, e As EventArgs)
        If _initializing OrElse _disposing Then
            Return
        End If
        ' The manual scale is editable only while automatic fitting is off.
        _scaleBox.Enabled = Not _automaticScale.Checked
        SchedulePreview()
    End Sub

    Private Sub SchedulePreview()
        ' Stopping before starting restarts the interval, so the build runs 180 ms after the last
        ' change rather than after the first one.
        _previewTimer.Stop()
        ' До готовности нового предпросмотра предыдущий результат больше не является
        ' разрешением на создание чертежа. Сразу отпускаем старый Drawing, чтобы
        ' промежуточное перерисовывание не читало уже отменённую геометрию.
        ReleasePreviewDraft()
        _currentOptions = Nothing
        _previewFailure = Nothing
        ' Create, Fit and Details stay disabled until the scheduled build either succeeds or
        ' reports a failure.
        _createButton.Enabled = False
        _fitButton.Enabled = False
        _detailsButton.Enabled = False
        _statusLabel.Text = "Обновление предпросмотра…"
        _previewView.Invalidate()
        _previewTimer.Start()
    End Sub

    Private Sub PreviewTimerTick(sender As Object, e As EventArgs)
        ' Stopped first so that each scheduling produces exactly one build.
        _previewTimer.Stop()
        BuildPreview()
    End Sub

    ''' <summary>
    ''' Builds a new preview from the current controls; on success it enables creation, and on
    ''' failure it routes to ShowPreviewFailure.
    ''' </summary>
    Private Sub BuildPreview()
        If _disposing Then
            Return
        End If
        ' Создание и замена предпросмотра выполняются строго последовательно: старый чертёж
        ' снимается с view и освобождается до построения нового набора.
        ReleasePreviewDraft()
        Dim options As BridgeDrawingOptions = ReadOptions()
        Try
            ' Exceptions from the builder are caught below and shown as a preview failure instead
            ' of escaping the timer tick.
            _draft = _buildDraft(options)
            If _draft Is Nothing Then
                Throw New InvalidOperationException("Построитель не вернул чертёж для предпросмотра.")
            End If
            ' The layer receives the entities of the draft's active space together with a
            ' reference to the draft they belong to.
            _previewLayer = New BridgeSectionDrawingLayer("Предпросмотр чертежа",
                                                          _draft.ActiveSpace.Entities.Cast(Of DwgEntity)()) With {
                .Drawing = _draft
            }
            _previewView.AddLayer(_previewLayer)
            _previewView.SolveLimits(True)
            _previewView.Unlock()
            _previewView.Invalidate()
            ' Recorded only after every previous step has succeeded, so a non-Nothing
            ' _currentOptions always matches a shown draft.
            _currentOptions = options
            _previewFailure = Nothing
            _createButton.Enabled = True
            _fitButton.Enabled = True
            _detailsButton.Enabled = False
            _statusLabel.Text = ReadyStatus(options)
        Catch ex As Exception
            ' Releases whatever was created before the failure, so the failed state holds no draft
            ' and no layer.
            ReleasePreviewDraft()
            ShowPreviewFailure(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Refits the view to the preview contents; does nothing while no draft is shown.
    ''' </summary>
    Private Sub FitPreview(sender As Object, e As EventArgs)
        If _draft Is Nothing Then
            Return
        End If
        _previewView.SolveLimits(True)
        _previewView.Invalidate()
    End Sub

    Private Sub ShowFailureDetails(sender As Object, e As EventArgs)
        ' Runs only after a failure, and only when a reporter was supplied.
        If _previewFailure IsNot Nothing AndAlso _reportFailure IsNot Nothing Then
            _reportFailure(_previewFailure)
        End If
    End Sub

    ''' <summary>
    ''' Accepts only when a draft and the options it was built from both exist, that is, after a
    ''' successful build with no change pending.
    ''' </summary>
    Private Sub AcceptCurrentDraft(sender As Object, e As EventArgs)
        If _draft Is Nothing OrElse _currentOptions Is Nothing Then
            Return
        End If
        ' Stops any pending rebuild so it cannot replace or dispose the draft being accepted.
        _previewTimer.Stop()
        Try
            ' The layer is removed and disposed before the draft leaves the dialog. If that
            ' throws, the draft is disposed and the dialog stays open showing the error.
            DetachPreviewLayer()
        Catch ex As Exception
            ReleasePreviewDraft()
            ShowPreviewFailure(ex)
            Return
        End Try
        ' Ownership moves to _acceptedDrawing; clearing _draft keeps later ReleasePreviewDraft
        ' calls from disposing the accepted drawing.
        _acceptedDrawing = _draft
        _draft = Nothing
        ' Setting DialogResult to OK is what lets Request pick the drawing up after ShowDialog
        ' returns.
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Function TakeAcceptedDrawing() As Drawing
        Dim result As Drawing = _acceptedDrawing
        _acceptedDrawing = Nothing
        Return result
    End Function

    ''' <summary>
    ''' Puts the dialog into the failed state: creation and fitting are disabled, and Details is
    ''' enabled only when there is both an exception and a reporter to pass it to.
    ''' </summary>
    Private Sub ShowPreviewFailure(failure As Exception)
        _currentOptions = Nothing
        _previewFailure = failure
        _createButton.Enabled = False
        _fitButton.Enabled = False
        _detailsButton.Enabled = failure IsNot Nothing AndAlso _reportFailure IsNot Nothing
        Dim message As String = If(failure Is Nothing, "Неизвестная ошибка.", failure.Message)
        _statusLabel.Text = "Предпросмотр не построен: " & message
    End Sub

    ''' <summary>
    ''' The field is cleared before disposal, and Finally disposes the drawing even if detaching the
    ''' layer throws. Once both fields are Nothing, further calls do nothing.
    ''' </summary>
    Private Sub ReleasePreviewDraft()
        Dim preview As Drawing = _draft
        _draft = Nothing
        Try
            DetachPreviewLayer()
        Finally
            If preview IsNot Nothing Then
                preview.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The view reference is dropped first; the layer is removed only while the view is still
    ''' alive, but the layer is disposed in every case.
    ''' </summary>
    Private Sub DetachPreviewLayer()
        Dim layer As BridgeSectionDrawingLayer = _previewLayer
        _previewLayer = Nothing
        If layer Is Nothing Then
            Return
        End If
        Try
            If _previewView IsNot Nothing AndAlso Not _previewView.IsDisposed Then
                _previewView.RemoveLayer(layer)
            End If
        Finally
            layer.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Converts the current control state into a new options object for the builder.
    ''' </summary>
    Private Function ReadOptions() As BridgeDrawingOptions
        Dim size() As Double = SheetDimensions(_formatBox.SelectedIndex)
        Dim landscape As Boolean = _orientationBox.SelectedIndex = 0
        ' Example: A3 portrait turns {420, 297} into width 297 and height 420.
        If Not landscape Then
            Dim width As Double = size(0)
            size(0) = size(1)
            size(1) = width
        End If
        ' For the General kind the station control is hidden, so the default station passed to the
        ' constructor is used instead of the control's value.
        Return New BridgeDrawingOptions() With {
            .SheetName = "A" & (4 - _formatBox.SelectedIndex).ToString(),
            .SheetWidth = size(0),
            .SheetHeight = size(1),
            .Landscape = landscape,
            .AutomaticScale = _automaticScale.Checked,
            .ScaleDenominator = ScaleDenominator(_scaleBox.SelectedIndex),
            .Station = If(_kind = BridgeDrawingKind.General, _defaultStation, CDbl(_stationBox.Value))
        }
    End Function

    Private Shared Function ReadyStatus(options As BridgeDrawingOptions) As String
        Dim orientation As String = If(options.Landscape, "альбомная", "книжная")
        ' The format "0" prints the denominator without decimals, for example 1:100.
        Dim scale As String = If(options.AutomaticScale, "автомасштаб", "масштаб 1:" & options.ScaleDenominator.ToString("0"))
        Return "Готово: " & options.SheetName & ", " & orientation & ", " & scale & "."
    End Function

    Private Shared Function DrawingTitle(kind As BridgeDrawingKind) As String
        Select Case kind
            Case BridgeDrawingKind.Plan
                Return "План моста"

            Case BridgeDrawingKind.General
                Return "Общий вид с продольным и поперечным разрезами"

            Case Else
                Return "Поперечник мостового полотна"

        End Select
    End Function

    ''' <summary>
    ''' Returns width and height in landscape order; index 3 and any other index, including -1, fall
    ''' to the A1 size.
    ''' </summary>
    Private Shared Function SheetDimensions(index As Integer) As Double()
        Select Case index
            Case 0
                Return New Double() {297, 210}

            Case 1
                Return New Double() {420, 297}

            Case 2
                Return New Double() {594, 420}

            Case Else
                Return New Double() {841, 594}

        End Select
    End Function

    ''' <summary>
    ''' The index is clamped into the array, so -1 gives 20 and any index past the end gives 10000.
    ''' </summary>
    Private Shared Function ScaleDenominator(index As Integer) As Double
        Dim values() As Double = {20, 25, 50, 100, 200, 250, 500, 1000, 2000, 2500, 5000, 10000}
        Return values(Math.Max(0, Math.Min(values.Length - 1, index)))
    End Function
End Class
