' Hosts an interactive editor for a beam whose shape is a series of cross-section stations along
' its length, each with an outer contour and optional holes. The editor model in _editor holds the
' geometry. RefreshEditorViews rebuilds the station list, ring list, vertex grid and 2D section
' view from it, then pushes a new mesh to the 3D preview. In album-document mode the dialog opens
' and saves drafts through delegates in the services object, and tracks unsaved changes by
' comparing text fingerprints. In embedded mode the length is fixed, and the dialog ends with
' Apply or Cancel, exposing the accepted definition. Grid edits are held as pending until a row
' change, focus loss or a guarded action commits them, while _updating keeps event handlers from
' reacting to the dialog's own control updates.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Text

''' <summary>
''' Модальный визуальный конструктор пользовательской балки.
''' </summary>
Partial Public NotInheritable Class BridgeCustomBeamConstructorDialog

    Private ReadOnly _style As New BridgeModernDialogStyle()
    ''' <summary>
    ''' Never Nothing after construction. A Nothing OpenDraft or SaveDraft delegate inside it
    ''' disables the matching buttons and shortcuts.
    ''' </summary>
    Private ReadOnly _services As BridgeCustomBeamDialogServices
    ''' <summary>
    ''' Fixed at construction. It selects the album-document or embedded layout, shortcuts and
    ''' closing behaviour.
    ''' </summary>
    Private ReadOnly _mode As BridgeCustomBeamConstructorMode
    ''' <summary>
    ''' Length from the initial draft. In embedded mode the length box is reset to it and snapshots
    ''' report it, whatever the user typed.
    ''' </summary>
    Private ReadOnly _authoritativeLength As Double
    ''' <summary>
    ''' Replaced by InitializeEditor whenever a draft is opened or reloaded after saving. All
    ''' geometry edits go through this model.
    ''' </summary>
    Private _editor As BridgeCustomBeamEditorModel
    ''' <summary>
    ''' Set only by a successful ApplyEmbeddedSession. Cancelling or closing an embedded session
    ''' resets it to Nothing.
    ''' </summary>
    Private _embeddedAcceptedDefinition As BridgeCustomBeamDefinition
    Private _preview As IBridgeCustomBeamPreview
    ''' <summary>
    ''' Storage identity returned by the last open or save. The identity label shows a placeholder
    ''' while it is blank.
    ''' </summary>
    Private _identity As String
    ''' <summary>
    ''' Fingerprint of the state at the last load, open or save. IsDirty compares the current
    ''' fingerprint against it.
    ''' </summary>
    Private _checkpoint As String
    ''' <summary>
    ''' Index into the model's station list. RefreshEditorViews clamps it into range, so callers may
    ''' leave it stale or at -1.
    ''' </summary>
    Private _selectedStation As Integer
    ''' <summary>
    ''' True while the dialog itself changes lists, grid cells or selections. The selection and edit
    ''' handlers return early, which stops them from recursing or committing half-built state.
    ''' </summary>
    Private _updating As Boolean
    ''' <summary>
    ''' Set once a close has been decided, so HandleFormClosing neither prompts again nor overrides
    ''' the chosen DialogResult.
    ''' </summary>
    Private _allowClose As Boolean
    ''' <summary>
    ''' Grid row whose Y/Z cells were edited but not yet written to the model. -1 means none.
    ''' </summary>
    Private _pendingVertexRow As Integer = -1
    ''' <summary>
    ''' Ring shown in the vertex grid: 0 is the outer contour, and k greater than 0 is hole k-1 of
    ''' the selected station.
    ''' </summary>
    Private _displayedRingIndex As Integer

    ''' <summary>
    ''' Public entry point; always opens in album-document mode.
    ''' </summary>
    Public Sub New(ByVal draft As BridgeCustomBeamDraft, Optional ByVal services As BridgeCustomBeamDialogServices = Nothing)
        Me.New(draft, services, BridgeCustomBeamConstructorMode.AlbumDocument)
    End Sub

    ''' <summary>
    ''' Step order matters: mode is set before BuildInterface reads IsEmbedded, controls exist
    ''' before they are loaded and wired, and the checkpoint is taken last so the freshly loaded
    ''' state counts as clean.
    ''' </summary>
    Private Sub New(ByVal draft As BridgeCustomBeamDraft,
                    ByVal services As BridgeCustomBeamDialogServices,
                    ByVal mode As BridgeCustomBeamConstructorMode)
        If draft Is Nothing Then Throw New ArgumentNullException(NameOf(draft))
        ' Rejects integers cast to the enum that match no named mode.
        If Not [Enum].IsDefined(GetType(BridgeCustomBeamConstructorMode), mode) Then Throw New ArgumentOutOfRangeException(NameOf(mode))
        _services = If(services, New BridgeCustomBeamDialogServices())
        _mode = mode
        ' Kept even in document mode, but read only by the embedded code paths.
        _authoritativeLength = draft.Length
        InitializeEditor(draft)
        BuildInterface()
        LoadDraftIntoControls(draft)
        WireEvents()
        RefreshEditorViews(True)
        _checkpoint = CreateFingerprint()
    End Sub

    Public Sub New(ByVal definition As BridgeCustomBeamDefinition,
                   ByVal length As Double,
                   Optional ByVal services As BridgeCustomBeamDialogServices = Nothing)
        Me.New(New BridgeCustomBeamDraft() With {.Definition = definition, .Length = length}, services)
    End Sub

    ''' <summary>
    ''' The only shown constructor that lets a caller choose the mode, including EmbeddedSnapshot.
    ''' </summary>
    Friend Sub New(ByVal definition As BridgeCustomBeamDefinition,
                   ByVal length As Double,
                   ByVal services As BridgeCustomBeamDialogServices,
                   ByVal mode As BridgeCustomBeamConstructorMode)
        Me.New(New BridgeCustomBeamDraft() With {.Definition = definition, .Length = length}, services, mode)
    End Sub

    ''' <summary>
    ''' In embedded mode it reports the model geometry with the fixed length. Otherwise CaptureDraft
    ''' parses the text boxes, which can throw an ArgumentException and can also apply a changed
    ''' length to the model.
    ''' </summary>
    Friend ReadOnly Property DraftSnapshot() As BridgeCustomBeamDraft
        Get
            Return If(IsEmbedded, CreateEmbeddedDraftSnapshot(), CaptureDraft(True))
        End Get
    End Property

    ''' <summary>
    ''' Builds the embedded-style snapshot regardless of the current mode.
    ''' </summary>
    Friend ReadOnly Property EmbeddedDraftSnapshot() As BridgeCustomBeamDraft
        Get
            Return CreateEmbeddedDraftSnapshot()
        End Get
    End Property

    ''' <summary>
    ''' Nothing until an embedded session has been applied; CloneDefinition passes Nothing through.
    ''' </summary>
    Friend ReadOnly Property EmbeddedAcceptedDefinitionSnapshot() As BridgeCustomBeamDefinition
        Get
            Return CloneDefinition(_embeddedAcceptedDefinition)
        End Get
    End Property

    Private ReadOnly Property IsEmbedded() As Boolean
        Get
            Return _mode = BridgeCustomBeamConstructorMode.EmbeddedSnapshot
        End Get
    End Property

    ''' <summary>
    ''' True whenever any text box, uncommitted cell text, pending grid row, length or vertex
    ''' differs from the checkpoint. Typing a value and then restoring it makes the dialog clean
    ''' again.
    ''' </summary>
    Friend ReadOnly Property IsDirty() As Boolean
        Get
            Return Not String.Equals(_checkpoint, CreateFingerprint(), StringComparison.Ordinal)
        End Get
    End Property

    ''' <summary>
    ''' Takes coordinates in millimetres and stores metres, so 125 mm becomes 0.125. The edited
    ''' station becomes the selected one. A rejection from the model is shown in the status line and
    ''' reported as False instead of being thrown.
    ''' </summary>
    Friend Function CommitVertexCoordinates(ByVal stationIndex As Integer,
                                            ByVal ringIndex As Integer,
                                            ByVal vertexIndex As Integer,
                                            ByVal yMillimeters As Double,
                                            ByVal zMillimeters As Double) As Boolean
        Try
            _editor.SetPoint(stationIndex, ringIndex, vertexIndex, yMillimeters / 1000.0R, zMillimeters / 1000.0R)
            _selectedStation = stationIndex
            RefreshEditorViews()
            SetStatus("Координаты вершины обновлены.", False)
            Return True
        Catch ex As Exception
            SetStatus(ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Station positions are stored as fractions of the length, so 3 m on a 12 m beam becomes 0.25.
    ''' The new station is found again by a 1e-9 tolerance; if none matches, the -1 index is clamped
    ''' to the first station on refresh.
    ''' </summary>
    Friend Function InsertStationMeters(ByVal positionMeters As Double) As Boolean
        Try
            Dim normalized As Double = positionMeters / _editor.Length
            _editor.InsertStation(normalized)
            _selectedStation = _editor.Definition.Stations.FindIndex(Function(item) Math.Abs(item.Position - normalized) < 0.000000001R)
            RefreshEditorViews()
            SetStatus("Сечение добавлено.", False)
            Return True
        Catch ex As Exception
            SetStatus(ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' In embedded mode the length cannot change. The box is restored, and the result is True only
    ''' when the requested value already equals the fixed length.
    ''' </summary>
    Friend Function CommitLength(ByVal length As Double) As Boolean
        If IsEmbedded Then
            LengthBox.Text = FormatNumber(_authoritativeLength)
            Return length = _authoritativeLength
        End If
        Try
            ' The model keeps the normalised station positions, so stations stretch with the beam.
            _editor.SetLength(length)
            LengthBox.Text = FormatNumber(length)
            RefreshEditorViews()
            SetStatus("Длина балки обновлена; положения сечений сохранены пропорционально.", False)
            Return True
        Catch ex As Exception
            SetStatus(ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the key is consumed. Checks are ordered so that cancelling an in-progress
    ''' cell edit or point drag takes priority over undoing the model or closing the dialog.
    ''' </summary>
    Friend Function HandleShortcut(ByVal keyData As Keys) As Boolean
        ' Checked first, so in embedded mode Escape always ends the session as a cancel, without
        ' the drag or edit checks below.
        If IsEmbedded AndAlso keyData = Keys.Escape Then
            CancelEmbeddedSession()
            Return True
        End If
        If keyData = (Keys.Control Or Keys.Z) Then
            ' Ctrl+Z first discards uncommitted grid text. The model undo runs only when there was
            ' nothing to discard.
            If CancelPendingVertexEdit() Then Return True
            UndoEditor() : Return True
        ElseIf keyData = (Keys.Control Or Keys.Y) Then
            RedoEditor() : Return True
        ElseIf keyData = (Keys.Control Or Keys.S) Then
            ' File shortcuts are swallowed in embedded mode, so they do nothing instead of
            ' reaching child controls.
            If IsEmbedded Then Return True
            TrySave(False) : Return True
        ElseIf keyData = (Keys.Control Or Keys.Shift Or Keys.S) Then
            If IsEmbedded Then Return True
            TrySave(True) : Return True
        ElseIf keyData = (Keys.Control Or Keys.O) Then
            If IsEmbedded Then Return True
            TryOpen() : Return True
        ElseIf keyData = Keys.Enter Then
            ' Enter commits the grid cell or length box in place of any default button behaviour.
            CommitActiveEditor() : Return True
        ElseIf keyData = Keys.Escape Then
            If SectionEditor.CancelPointDrag() Then Return True
            If CancelPendingVertexEdit() Then Return True
            Close() : Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Flow: commit active edits, capture and validate the draft, hand it to the storage delegate,
    ''' then revalidate and reload what storage returns. Any failure leaves the editor unchanged and
    ''' returns False with a status message.
    ''' </summary>
    Friend Function TrySave(ByVal saveAs As Boolean) As Boolean
        If IsEmbedded Then Return False
        ' Commits first so the saved draft includes text still sitting in the grid or length box.
        If Not CommitActiveEditor() Then Return False
        If _services.SaveDraft Is Nothing Then
            SetStatus("Сохранение недоступно: обработчик хранилища не подключен.", True)
            Return False
        End If
        Dim draftToSave As BridgeCustomBeamDraft
        Try
            ' Validation fails here on a blank album or model name, bad bearings or geometry the
            ' editor model rejects.
            draftToSave = ValidateDraft(CaptureDraft(True))
        Catch ex As Exception
            SetStatus(ex.Message, True)
            Return False
        End Try
        Dim saveResult As BridgeCustomBeamSaveResult
        Try
            ' Storage receives the result of Clone rather than the captured draft object itself.
            saveResult = _services.SaveDraft(draftToSave.Clone(), If(saveAs, BridgeCustomBeamSaveMode.SaveAs, BridgeCustomBeamSaveMode.Save))
        Catch ex As Exception
            SetStatus(ex.Message, True)
            Return False
        End Try
        If saveResult Is Nothing Then
            SetStatus("Хранилище не вернуло результат сохранения.", True)
            Return False
        End If
        ' A user cancellation is reported as a normal status, not an error.
        If saveResult.Status = BridgeCustomBeamDraftStatus.Cancelled Then
            SetStatus("Сохранение отменено.", False)
            Return False
        End If
        If saveResult.Status <> BridgeCustomBeamDraftStatus.Success Then
            SetStatus(If(String.IsNullOrWhiteSpace(saveResult.ErrorMessage), "Не удалось сохранить пользовательскую балку.", saveResult.ErrorMessage), True)
            Return False
        End If
        Dim resultingDraft As BridgeCustomBeamDraft
        Try
            ' The draft returned by storage is validated again before it replaces the editor.
            resultingDraft = ValidateDraft(saveResult.Draft)
        Catch ex As Exception
            SetStatus("Хранилище вернуло недопустимый черновик: " & ex.Message, True)
            Return False
        End Try
        ' Passes False because the checkpoint is replaced explicitly below, after the identity is
        ' updated.
        ApplyDraft(resultingDraft, False)
        _identity = saveResult.Identity
        IdentityLabel.Text = If(String.IsNullOrWhiteSpace(_identity), "Черновик без имени", _identity)
        _checkpoint = CreateFingerprint()
        SetStatus("Пользовательская балка сохранена.", False)
        Return True
    End Function

    ''' <summary>
    ''' Runs the shortcuts before the focused control processes the key, so Enter and Escape are
    ''' caught even while a grid cell is being edited.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        If HandleShortcut(keyData) Then Return True
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub InitializeEditor(ByVal draft As BridgeCustomBeamDraft)
        _editor = New BridgeCustomBeamEditorModel(draft.Definition, draft.Length)
    End Sub

    ''' <summary>
    ''' The 3D preview is not built here: EnsurePreview needs a window handle, so it waits for the
    ''' Shown event.
    ''' </summary>
    Private Sub BuildInterface()
        Dim dialogTitle As String = If(IsEmbedded, "Геометрия элемента", "Конструктор пользовательской балки")
        Text = dialogTitle
        KeyPreview = True
        _style.ConfigureForm(Me, New Size(1420, 900), New Size(1080, 680))
        Dim header As Control = _style.CreateHeader(dialogTitle, "Редактируйте сечения в 2D и контролируйте форму балки в 3D.")
        Dim footer As Control = BuildFooter()
        Dim root As TableLayoutPanel = CType(_style.CreateRoot(header, BuildBody(), footer), TableLayoutPanel)
        ' Row index 2 of the root layout gets a fixed 112-pixel height, enough for the three
        ' status lines and command buttons.
        root.RowStyles(2).Height = 112.0F
        Controls.Add(root)
        AddHandler Shown, Sub() EnsurePreview()
    End Sub

    ''' <summary>
    ''' Left column is a fixed 390-pixel settings panel; the right column gives the remaining width
    ''' to the 2D and 3D views.
    ''' </summary>
    Private Function BuildBody() As Control
        Dim layoutPanel As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1, .Padding = New Padding(14), .BackColor = BridgeModernDialogStyle.CanvasColor}
        layoutPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 390.0F))
        layoutPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        layoutPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        layoutPanel.Controls.Add(BuildSettingsPanel(), 0, 0)
        layoutPanel.Controls.Add(BuildEditorsPanel(), 1, 0)
        Return layoutPanel
    End Function

    Private Function BuildSettingsPanel() As Control
        Dim tabs As New TabControl() With {.Dock = DockStyle.Fill, .Name = "SettingsTabs"}
        tabs.TabPages.Add(BuildMainTab())
        tabs.TabPages.Add(BuildStationsTab())
        tabs.TabPages.Add(BuildSectionTab())
        ' Index 2 is the contour tab, so the dialog opens on vertex editing.
        tabs.SelectedIndex = 2
        Return tabs
    End Function

    ''' <summary>
    ''' Rows are numbered through currentRow, so fields hidden in embedded mode leave no gaps in the
    ''' table.
    ''' </summary>
    Private Function BuildMainTab() As TabPage
        Dim page As New TabPage(If(IsEmbedded, "Геометрия", "Балка")) With {.Padding = New Padding(10), .BackColor = Color.White}
        Dim layoutPanel As New TableLayoutPanel() With {.Dock = DockStyle.Top, .ColumnCount = 2, .AutoSize = True}
        layoutPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 42.0F))
        layoutPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 58.0F))
        Dim currentRow As Integer = 0
        If Not IsEmbedded Then
            AddField(layoutPanel, currentRow, "Альбом", AlbumNameBox) : currentRow += 1
            AddField(layoutPanel, currentRow, "Марка", ModelNameBox) : currentRow += 1
        End If
        ' Embedded mode shows the length read-only, matching the fixed _authoritativeLength.
        LengthBox.ReadOnly = IsEmbedded
        AddField(layoutPanel, currentRow, "Длина L, м", LengthBox) : currentRow += 1
        If Not IsEmbedded Then
            AddField(layoutPanel, currentRow, "Опирание a, м", BearingABox) : currentRow += 1
            AddField(layoutPanel, currentRow, "Опирание b, м", BearingBBox) : currentRow += 1
        End If
        ' Preset size fields are in millimetres; ApplyPreset converts them to metres.
        AddField(layoutPanel, currentRow, "Шаблон", PresetBox) : currentRow += 1
        AddField(layoutPanel, currentRow, "Ширина, мм", PresetWidthBox) : currentRow += 1
        AddField(layoutPanel, currentRow, "Высота, мм", PresetHeightBox) : currentRow += 1
        AddField(layoutPanel, currentRow, "Стенка, мм", PresetWallBox) : currentRow += 1
        Dim applyButton = New Button() With {.Name = "ApplyPresetButton", .Text = "Применить шаблон", .Dock = DockStyle.Fill, .Height = 34}
        _style.ConfigureButton(applyButton, False)
        AddHandler applyButton.Click, Sub() ApplyPreset()
        layoutPanel.Controls.Add(applyButton, 0, currentRow)
        layoutPanel.SetColumnSpan(applyButton, 2)
        page.Controls.Add(layoutPanel)
        Return page
    End Function

    Private Function BuildStationsTab() As TabPage
        Dim page As New TabPage("Сечения") With {.Padding = New Padding(10), .BackColor = Color.White}
        ' The station list takes all remaining height; the position box and the two button rows
        ' have fixed heights.
        Dim layoutPanel As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .RowCount = 4, .ColumnCount = 1}
        layoutPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        layoutPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 29.0F))
        layoutPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        layoutPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        layoutPanel.Controls.Add(StationList, 0, 0)
        layoutPanel.Controls.Add(StationPositionBox, 0, 1)
        Dim addRow As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight}
        addRow.Controls.Add(CreateActionButton("StationAddButton", "Добавить", Sub() AddStation(False)))
        addRow.Controls.Add(CreateActionButton("StationCopyButton", "Копировать", Sub() AddStation(True)))
        layoutPanel.Controls.Add(addRow, 0, 2)
        Dim moveRow As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight}
        ' Moving and deleting act on the selected station, using the metre value typed in the
        ' position box for moves.
        moveRow.Controls.Add(CreateActionButton("StationMoveButton", "Перенести", Sub() RepositionStation()))
        moveRow.Controls.Add(CreateActionButton("StationDeleteButton", "Удалить", Sub() RemoveStation()))
        layoutPanel.Controls.Add(moveRow, 0, 3)
        page.Controls.Add(layoutPanel)
        Return page
    End Function

    Private Function BuildSectionTab() As TabPage
        Dim page As New TabPage("Контур") With {.Padding = New Padding(10), .BackColor = Color.White}
        ' Column order is relied on elsewhere: 0 is the read-only number, 1 is Y and 2 is Z, both
        ' shown in millimetres.
        VertexGrid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "VertexNumberColumn", .HeaderText = "№", .ReadOnly = True, .Width = 38})
        VertexGrid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "VertexYColumn", .HeaderText = "Y, мм", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})
        VertexGrid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "VertexZColumn", .HeaderText = "Z, мм", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})
        _style.ConfigureGrid(VertexGrid, False)
        Dim layoutPanel As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .RowCount = 6, .ColumnCount = 1}
        layoutPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 90.0F))
        layoutPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        layoutPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        layoutPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        layoutPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        layoutPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 29.0F))
        ' Ring list item 0 is the outer contour and each following item is one hole, matching
        ' _displayedRingIndex.
        layoutPanel.Controls.Add(RingList, 0, 0)
        Dim ringRow As New FlowLayoutPanel() With {.Dock = DockStyle.Fill}
        ringRow.Controls.Add(CreateActionButton("AddHoleButton", "+ отверстие", Sub() AddHole()))
        ringRow.Controls.Add(CreateActionButton("RemoveHoleButton", "− отверстие", Sub() RemoveHole()))
        layoutPanel.Controls.Add(ringRow, 0, 1)
        layoutPanel.Controls.Add(VertexGrid, 0, 2)
        Dim vertexRow As New FlowLayoutPanel() With {.Dock = DockStyle.Fill}
        vertexRow.Controls.Add(CreateActionButton("InsertVertexButton", "+ вершина", Sub() InsertVertex()))
        vertexRow.Controls.Add(CreateActionButton("RemoveVertexButton", "− вершина", Sub() RemoveVertex()))
        vertexRow.Controls.Add(CreateActionButton("MirrorSectionButton", "Зеркально", Sub() MirrorSection()))
        layoutPanel.Controls.Add(vertexRow, 0, 3)
        ' Three columns: an auto-sized caption, a stretching radius box and an auto-sized button.
        Dim filletRow As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 3, .Margin = Padding.Empty, .MinimumSize = New Size(0, 34)}
        filletRow.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        filletRow.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        filletRow.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        filletRow.Controls.Add(New Label() With {.Text = "Радиус, мм", .AutoSize = True, .Margin = New Padding(0, 7, 6, 0)}, 0, 0)
        FilletRadiusBox.Dock = DockStyle.Fill
        FilletRadiusBox.Margin = New Padding(0, 3, 6, 3)
        filletRow.Controls.Add(FilletRadiusBox, 1, 0)
        Dim filletButton = CreateActionButton("FilletButton", "Скруглить", Sub() ApplyFillet())
        filletButton.Margin = New Padding(3, 3, 0, 3)
        filletRow.Controls.Add(filletButton, 2, 0)
        layoutPanel.Controls.Add(filletRow, 0, 4)
        ' Snap step in millimetres, applied to the 2D editor when the box loses focus.
        Dim snapRow As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2}
        snapRow.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        snapRow.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        snapRow.Controls.Add(New Label() With {.Text = "Шаг, мм", .Dock = DockStyle.Fill, .TextAlign = System.Drawing.ContentAlignment.MiddleLeft}, 0, 0)
        snapRow.Controls.Add(SnapBox, 1, 0)
        layoutPanel.Controls.Add(snapRow, 0, 5)
        page.Controls.Add(layoutPanel)
        Return page
    End Function

    Private Function BuildEditorsPanel() As Control
        Dim layoutPanel As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .RowCount = 2, .ColumnCount = 1, .Padding = New Padding(10, 0, 0, 0)}
        layoutPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))
        layoutPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))
        ' The 2D section view and the 3D beam view split the right side in equal halves.
        layoutPanel.Controls.Add(BuildVisualCard("Сечение 2D", SectionEditor, AddressOf SectionEditor.Fit), 0, 0)
        layoutPanel.Controls.Add(BuildVisualCard("Балка 3D", PreviewHost, AddressOf FitPreview, True), 0, 1)
        Return layoutPanel
    End Function

    ''' <summary>
    ''' Builds a titled card with a fit button. includeWireframe also picks the button name and adds
    ''' a wireframe toggle.
    ''' </summary>
    Private Function BuildVisualCard(ByVal title As String, ByVal content As Control, ByVal fitAction As Action, Optional ByVal includeWireframe As Boolean = False) As Control
        Dim card = _style.CreateCard(8)
        card.Margin = New Padding(0, 0, 0, 8)
        Dim layoutPanel As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .RowCount = 2, .ColumnCount = 1}
        layoutPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 36.0F))
        layoutPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        Dim header As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight}
        header.Controls.Add(New Label() With {.Text = title, .AutoSize = True, .Font = _style.BoldFont, .Margin = New Padding(4, 8, 12, 0)})
        header.Controls.Add(CreateActionButton(If(includeWireframe, "PreviewFitButton", "SectionFitButton"), "Вписать", fitAction))
        If includeWireframe Then
            Dim wireframeBox As New CheckBox() With {.Name = "PreviewWireframeBox", .Text = "Каркас", .AutoSize = True, .Margin = New Padding(10, 8, 0, 0)}
            AddHandler wireframeBox.CheckedChanged, Sub()
                                                        ' The toggle only affects the built-in 3D preview
                                                        ' type; a factory-made preview of another type
                                                        ' ignores it.
                                                        Dim preview As BridgeCustomBeamPreview3d = TryCast(_preview, BridgeCustomBeamPreview3d)
                                                        If preview IsNot Nothing Then preview.Wireframe = wireframeBox.Checked
                                                    End Sub
            header.Controls.Add(wireframeBox)
        End If
        layoutPanel.Controls.Add(header, 0, 0)
        layoutPanel.Controls.Add(content, 0, 1)
        card.Controls.Add(layoutPanel)
        Return card
    End Function

    ''' <summary>
    ''' Document footer: identity, status and preview status lines on the left, file, history and
    ''' close commands on the right.
    ''' </summary>
    Private Function BuildFooter() As Control
        If IsEmbedded Then Return BuildEmbeddedFooter()
        Dim footer As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .BackColor = Color.White, .Padding = New Padding(18, 12, 18, 10), .Margin = Padding.Empty}
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        Dim statusLayout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .RowCount = 3, .ColumnCount = 1, .Margin = Padding.Empty}
        statusLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 22.0F))
        statusLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 22.0F))
        statusLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 22.0F))
        IdentityLabel.Margin = Padding.Empty
        StatusLabel.Margin = Padding.Empty
        PreviewStatusLabel.Margin = Padding.Empty
        statusLayout.Controls.Add(IdentityLabel, 0, 0)
        statusLayout.Controls.Add(StatusLabel, 0, 1)
        statusLayout.Controls.Add(PreviewStatusLabel, 0, 2)
        footer.Controls.Add(statusLayout, 0, 0)
        Dim commandLayout As New FlowLayoutPanel() With {.AutoSize = True, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False}
        For Each button In {OpenButton, SaveButton, SaveAsButton, UndoButton, RedoButton}
            ' Save As gets a wider button for its longer caption; Save gets the primary style.
            button.Width = If(button Is SaveAsButton, 126, 94)
            button.Height = 36
            _style.ConfigureButton(button, button Is SaveButton)
            commandLayout.Controls.Add(button)
        Next
        Dim closeButton = New Button() With {.Name = "CloseButton", .Text = "Закрыть", .Width = 94, .Height = 36}
        _style.ConfigureButton(closeButton, False)
        ' Close goes through HandleFormClosing, which may ask to save unsaved changes.
        AddHandler closeButton.Click, Sub() Close()
        commandLayout.Controls.Add(closeButton)
        footer.Controls.Add(commandLayout, 1, 0)
        Return footer
    End Function

    ''' <summary>
    ''' Embedded footer has no identity line and no file commands; Apply and Cancel end the session.
    ''' </summary>
    Private Function BuildEmbeddedFooter() As Control
        Dim footer As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .BackColor = Color.White, .Padding = New Padding(18, 12, 18, 10), .Margin = Padding.Empty}
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        Dim statusLayout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .RowCount = 2, .ColumnCount = 1, .Margin = Padding.Empty}
        statusLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 22.0F))
        statusLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 22.0F))
        StatusLabel.Margin = Padding.Empty
        PreviewStatusLabel.Margin = Padding.Empty
        statusLayout.Controls.Add(StatusLabel, 0, 0)
        statusLayout.Controls.Add(PreviewStatusLabel, 0, 1)
        footer.Controls.Add(statusLayout, 0, 0)
        Dim commandLayout As New FlowLayoutPanel() With {.AutoSize = True, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False}
        For Each button In {UndoButton, RedoButton, EmbeddedApplyButton, EmbeddedCancelButton}
            button.Width = 104
            button.Height = 36
            _style.ConfigureButton(button, button Is EmbeddedApplyButton)
            commandLayout.Controls.Add(button)
        Next
        footer.Controls.Add(commandLayout, 1, 0)
        ' Registered as the form's accept and cancel buttons.
        AcceptButton = EmbeddedApplyButton
        CancelButton = EmbeddedCancelButton
        Return footer
    End Function

    Private Sub WireEvents()
        ' These names are passed unchanged to CreatePreset, so the list must match the names the
        ' model accepts.
        PresetBox.Items.AddRange(New Object() {"I", "T", "Rectangle", "Box"})
        PresetBox.SelectedIndex = 0
        _style.ConfigureCombo(PresetBox, False)
        AddHandler StationList.SelectedIndexChanged, AddressOf OnStationSelected
        AddHandler RingList.SelectedIndexChanged, AddressOf OnRingSelected
        AddHandler VertexGrid.CellEndEdit, AddressOf OnVertexCellEndEdit
        AddHandler VertexGrid.SelectionChanged, AddressOf OnVertexGridSelectionChanged
        AddHandler VertexGrid.CurrentCellChanged, AddressOf OnVertexGridSelectionChanged
        ' Leaving a row or the grid is what turns an edited row into a model change. It is skipped
        ' while the dialog itself is rebuilding the grid.
        AddHandler VertexGrid.RowLeave, Sub(sender, args)
                                            If Not _updating Then CommitPendingVertex()
                                        End Sub
        AddHandler VertexGrid.Leave, Sub()
                                         If Not _updating Then CommitPendingVertex()
                                     End Sub
        ' The 2D editor reports metres. Multiplying by 1000 matches CommitVertexCoordinates, which
        ' expects millimetres and divides back, so 0.125 m goes through as 125 mm.
        AddHandler SectionEditor.PointCommitRequested, Sub(sender, args)
                                                           CommitVertexCoordinates(_selectedStation, args.RingIndex, args.VertexIndex, args.Y * 1000.0R, args.Z * 1000.0R)
                                                       End Sub
        AddHandler SectionEditor.SelectionChanged, AddressOf OnSectionEditorSelectionChanged
        ' In embedded mode the read-only length box gets no commit handlers.
        If Not IsEmbedded Then
            AddHandler LengthBox.KeyDown, Sub(sender, args)
                                              If args.KeyCode = Keys.Enter Then CommitLengthBox(args)
                                          End Sub
            AddHandler LengthBox.Leave, Sub() CommitLengthBox(Nothing)
        End If
        ' Only focus loss applies the snap step; Enter is intercepted by HandleShortcut.
        AddHandler SnapBox.Leave, Sub() UpdateSnap()
        AddHandler OpenButton.Click, Sub() TryOpen()
        AddHandler SaveButton.Click, Sub() TrySave(False)
        AddHandler SaveAsButton.Click, Sub() TrySave(True)
        AddHandler UndoButton.Click, Sub() UndoEditor()
        AddHandler RedoButton.Click, Sub() RedoEditor()
        AddHandler EmbeddedApplyButton.Click, Sub() ApplyEmbeddedSession()
        AddHandler EmbeddedCancelButton.Click, Sub() CancelEmbeddedSession()
        AddHandler FormClosing, AddressOf HandleFormClosing
        If Not IsEmbedded Then
            ' Buttons reflect which storage delegates were supplied. The shortcuts check the
            ' delegates again in TryOpen and TrySave.
            OpenButton.Enabled = _services.OpenDraft IsNot Nothing
            SaveButton.Enabled = _services.SaveDraft IsNot Nothing
            SaveAsButton.Enabled = _services.SaveDraft IsNot Nothing
            If Not OpenButton.Enabled AndAlso Not SaveButton.Enabled Then SetStatus("Открытие и сохранение недоступны без подключенного хранилища.", False)
        End If
    End Sub

    ''' <summary>
    ''' Creates the 3D preview once, from the services factory if set, otherwise the built-in view.
    ''' On any failure the partly built preview is disposed, _preview stays Nothing so later preview
    ''' updates do nothing, and the reason goes to the preview status line.
    ''' </summary>
    Private Sub EnsurePreview()
        ' Guards repeated Shown events and a form that has closed or has no handle yet.
        If _preview IsNot Nothing OrElse IsDisposed OrElse Not IsHandleCreated Then Return
        Dim preview As IBridgeCustomBeamPreview = Nothing
        Try
            preview = If(_services.PreviewFactory Is Nothing, DirectCast(New BridgeCustomBeamPreview3d(), IBridgeCustomBeamPreview), _services.PreviewFactory.Invoke())
            If preview Is Nothing OrElse preview.View Is Nothing Then Throw New InvalidOperationException("Фабрика 3D-вида не вернула элемент управления.")
            preview.View.Dock = DockStyle.Fill
            PreviewHost.Controls.Add(preview.View)
            _preview = preview
            UpdatePreview()
            ' Fitting is posted to the message queue so it runs after the control has been added
            ' and laid out, and is skipped if the form has gone by then.
            BeginInvoke(New Action(Sub()
                                       If Not IsDisposed AndAlso Not Disposing Then FitPreview()
                                   End Sub))
        Catch ex As Exception
            _preview = Nothing
            If preview IsNot Nothing Then preview.Dispose()
            PreviewStatusLabel.Text = "3D-предпросмотр недоступен: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds every view from the model; fitSection also resets the 2D zoom. Lists and grid are
    ''' refilled with _updating set so their change events do not re-enter; the preview is updated
    ''' after the flag is cleared and reports its own errors.
    ''' </summary>
    Private Sub RefreshEditorViews(Optional ByVal fitSection As Boolean = False)
        Dim definition As BridgeCustomBeamDefinition = _editor.Definition
        ' Clamps the station index: with 3 stations, 5 becomes 2 and -1 becomes 0. The indexing
        ' below assumes at least one station.
        _selectedStation = Math.Max(0, Math.Min(_selectedStation, definition.Stations.Count - 1))
        _updating = True
        Try
            StationList.Items.Clear()
            For stationIndex As Integer = 0 To definition.Stations.Count - 1
                ' Labels show metres: a normalised position of 0.25 on a 12 m beam prints as 3 m.
                StationList.Items.Add("Сечение " & (stationIndex + 1).ToString(CultureInfo.CurrentCulture) & " — " & FormatNumber(definition.Stations(stationIndex).Position * _editor.Length) & " м")
            Next
            StationList.SelectedIndex = _selectedStation
            StationPositionBox.Text = FormatNumber(definition.Stations(_selectedStation).Position * _editor.Length)
            RingList.Items.Clear()
            RingList.Items.Add("Наружный контур")
            For holeIndex As Integer = 0 To definition.Stations(_selectedStation).Holes.Count - 1
                RingList.Items.Add("Отверстие " & (holeIndex + 1).ToString(CultureInfo.CurrentCulture))
            Next
            ' Keeps the previously shown ring when it still exists. If hole 2 was shown and only
            ' one hole remains, the selection falls back to index 1.
            Dim selectedRing As Integer = Math.Min(Math.Max(0, _displayedRingIndex), RingList.Items.Count - 1)
            RingList.SelectedIndex = selectedRing
            SectionEditor.SetStation(definition.Stations(_selectedStation), fitSection)
            RefreshVertexGrid(selectedRing)
            UndoButton.Enabled = _editor.CanUndo
            RedoButton.Enabled = _editor.CanRedo
        Finally
            _updating = False
        End Try
        UpdatePreview()
    End Sub

    ''' <summary>
    ''' Refills the grid for one ring and drops any pending row, so values typed but not committed
    ''' are discarded. -1 reuses the displayed ring, and the index is clamped to 0..Holes.Count.
    ''' </summary>
    Private Sub RefreshVertexGrid(Optional ByVal ringIndex As Integer = -1)
        _pendingVertexRow = -1
        Dim definition As BridgeCustomBeamDefinition = _editor.Definition
        If ringIndex < 0 Then ringIndex = _displayedRingIndex
        ringIndex = Math.Max(0, Math.Min(ringIndex, definition.Stations(_selectedStation).Holes.Count))
        Dim ring As List(Of BridgeCustomBeamPoint) = If(ringIndex = 0, definition.Stations(_selectedStation).Outer, definition.Stations(_selectedStation).Holes(ringIndex - 1))
        VertexGrid.Rows.Clear()
        For vertexIndex As Integer = 0 To ring.Count - 1
            ' Model values in metres are shown in millimetres, so 0.125 displays as 125.
            VertexGrid.Rows.Add(vertexIndex + 1, FormatNumber(ring(vertexIndex).Y * 1000.0R), FormatNumber(ring(vertexIndex).Z * 1000.0R))
        Next
        _displayedRingIndex = ringIndex
        SectionEditor.SelectedRingIndex = ringIndex
        ' Keeps the grid row in step with the vertex highlighted in the 2D editor when that index
        ' exists in the new ring.
        If SectionEditor.SelectedVertexIndex >= 0 AndAlso SectionEditor.SelectedVertexIndex < VertexGrid.Rows.Count Then SelectVertexGridRow(SectionEditor.SelectedVertexIndex)
    End Sub

    ''' <summary>
    ''' Builds a complete mesh from the current definition and length on each call. Geometry errors
    ''' are shown in the preview line and do not block editing.
    ''' </summary>
    Private Sub UpdatePreview()
        If _preview Is Nothing Then Return
        Try
            _preview.SetMesh(BridgeCustomBeamGeometry.CreateMesh(_editor.Definition, _editor.Length))
            PreviewStatusLabel.Text = String.Empty
        Catch ex As Exception
            PreviewStatusLabel.Text = "3D-предпросмотр: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Safe to call from posted callbacks and the fit button: a closing form, a missing preview or
    ''' a disposed view makes it return without work.
    ''' </summary>
    Private Sub FitPreview()
        If Me.IsDisposed OrElse Me.Disposing OrElse _preview Is Nothing Then Return
        Try
            Dim previewView = _preview.View
            If previewView Is Nothing OrElse previewView.IsDisposed Then Return
            _preview.Fit()
        Catch ex As Exception
            PreviewStatusLabel.Text = "3D-предпросмотр: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Missing names become empty text. The identity label uses the current _identity, so at
    ''' construction it shows the placeholder until an open or save sets one.
    ''' </summary>
    Private Sub LoadDraftIntoControls(ByVal draft As BridgeCustomBeamDraft)
        AlbumNameBox.Text = If(draft.AlbumName, String.Empty)
        ModelNameBox.Text = If(draft.Model, String.Empty)
        LengthBox.Text = FormatNumber(draft.Length)
        BearingABox.Text = FormatNumber(draft.A)
        BearingBBox.Text = FormatNumber(draft.B)
        IdentityLabel.Text = If(String.IsNullOrWhiteSpace(_identity), "Черновик без имени", _identity)
    End Sub

    ''' <summary>
    ''' Replaces the model and shows the first station with the section refitted. Passing False
    ''' leaves the checkpoint for the caller to reset.
    ''' </summary>
    Private Sub ApplyDraft(ByVal draft As BridgeCustomBeamDraft, ByVal replaceCheckpoint As Boolean)
        InitializeEditor(draft)
        _selectedStation = 0
        LoadDraftIntoControls(draft)
        RefreshEditorViews(True)
        If replaceCheckpoint Then _checkpoint = CreateFingerprint()
    End Sub

    ''' <summary>
    ''' Uses the fixed length instead of parsing the length box, so it cannot fail on text.
    ''' </summary>
    Private Function CreateEmbeddedDraftSnapshot() As BridgeCustomBeamDraft
        Return New BridgeCustomBeamDraft() With {
            .Definition = _editor.Definition,
            .Length = _authoritativeLength
        }
    End Function

    ''' <summary>
    ''' Reuses the draft's Clone by wrapping the definition in a temporary draft and unwrapping the
    ''' result.
    ''' </summary>
    Private Shared Function CloneDefinition(ByVal source As BridgeCustomBeamDefinition) As BridgeCustomBeamDefinition
        If source Is Nothing Then Return Nothing
        Return (New BridgeCustomBeamDraft() With {.Definition = source}).Clone().Definition
    End Function

    ''' <summary>
    ''' Building a fresh editor model from the current geometry and fixed length validates it; if
    ''' that throws, the dialog stays open with the message and nothing is accepted.
    ''' </summary>
    Private Sub ApplyEmbeddedSession()
        If Not IsEmbedded OrElse Not CommitActiveEditor() Then Return
        Try
            Dim validatedEditor = New BridgeCustomBeamEditorModel(_editor.Definition, _authoritativeLength)
            _embeddedAcceptedDefinition = validatedEditor.Definition
            DialogResult = DialogResult.OK
            ' Set before Close so HandleFormClosing does not replace the OK result with Cancel.
            _allowClose = True
            Close()
        Catch ex As Exception
            _embeddedAcceptedDefinition = Nothing
            SetStatus(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Stops any drag and drops uncommitted grid text, then closes as Cancel with nothing accepted.
    ''' </summary>
    Private Sub CancelEmbeddedSession()
        If Not IsEmbedded Then Return
        SectionEditor.CancelPointDrag()
        CancelPendingVertexEdit()
        _embeddedAcceptedDefinition = Nothing
        DialogResult = DialogResult.Cancel
        _allowClose = True
        Close()
    End Sub

    ''' <summary>
    ''' Parses the length and both bearings, which throws on non-numeric text, then checks them.
    ''' With L = 12, a = 0.3 and b = 0.3 pass, while a = 6 and b = 6 fail because 12 is not below
    ''' 12. A changed length is written into the model as a side effect.
    ''' </summary>
    Private Function CaptureDraft(ByVal validateBearing As Boolean) As BridgeCustomBeamDraft
        Dim length As Double = ParseFinite(LengthBox.Text, "Длина L")
        Dim bearingA As Double = ParseFinite(BearingABox.Text, "Опирание a")
        Dim bearingB As Double = ParseFinite(BearingBBox.Text, "Опирание b")
        If length <= 0.0R Then Throw New ArgumentException("Длина L должна быть положительной.")
        If validateBearing Then
            If bearingA < 0.0R OrElse bearingB < 0.0R OrElse bearingA + bearingB >= length Then Throw New ArgumentException("Опирания должны быть неотрицательными, а сумма a + b — меньше длины L.")
        End If
        ' Keeps the model length equal to the typed value, so the draft and the geometry agree.
        If length <> _editor.Length Then _editor.SetLength(length)
        Return New BridgeCustomBeamDraft() With {.Definition = _editor.Definition, .Length = _editor.Length, .AlbumName = AlbumNameBox.Text.Trim(), .Model = ModelNameBox.Text.Trim(), .A = bearingA, .B = bearingB}
    End Function

    ''' <summary>
    ''' Checks the names and bearings, then builds a new editor model from the draft to validate its
    ''' geometry; any exception from that model propagates. The returned copy carries the model's
    ''' definition and length plus trimmed names.
    ''' </summary>
    Private Shared Function ValidateDraft(ByVal draft As BridgeCustomBeamDraft) As BridgeCustomBeamDraft
        If draft Is Nothing Then Throw New ArgumentNullException(NameOf(draft), "Черновик балки отсутствует.")
        If String.IsNullOrWhiteSpace(draft.AlbumName) Then Throw New ArgumentException("Укажите альбом балки.")
        If String.IsNullOrWhiteSpace(draft.Model) Then Throw New ArgumentException("Укажите марку балки.")
        If Not IsFinite(draft.A) OrElse Not IsFinite(draft.B) OrElse draft.A < 0.0R OrElse draft.B < 0.0R Then Throw New ArgumentException("Опирания a и b должны быть неотрицательными конечными числами.")
        Dim validatedEditor As New BridgeCustomBeamEditorModel(draft.Definition, draft.Length)
        ' Compares against the validated model's length rather than the draft's raw value.
        If draft.A + draft.B >= validatedEditor.Length Then Throw New ArgumentException("Сумма опираний a + b должна быть меньше длины L.")
        Dim validated = draft.Clone()
        validated.Definition = validatedEditor.Definition
        validated.Length = validatedEditor.Length
        ' Trim cannot see Nothing here because blank names were rejected above.
        validated.AlbumName = validated.AlbumName.Trim()
        validated.Model = validated.Model.Trim()
        Return validated
    End Function

    Private Shared Function IsFinite(ByVal value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    ''' <summary>
    ''' Builds a comparable text of everything the user could have changed. NUL separators keep
    ''' fields apart, so "AB" + "C" differs from "A" + "BC". Geometry uses the round-trip "R"
    ''' invariant format, so any change to a stored double changes the text.
    ''' </summary>
    Private Function CreateFingerprint() As String
        Dim builder As New StringBuilder()
        builder.Append(AlbumNameBox.Text).Append(ControlChars.NullChar)
        builder.Append(ModelNameBox.Text).Append(ControlChars.NullChar)
        builder.Append(LengthBox.Text).Append(ControlChars.NullChar)
        builder.Append(BearingABox.Text).Append(ControlChars.NullChar)
        builder.Append(BearingBBox.Text)
        ' Text typed into the open cell editor counts only when it differs from the cell's
        ' committed value.
        If VertexGrid.IsCurrentCellInEditMode AndAlso VertexGrid.CurrentCell IsNot Nothing Then
            Dim editor = TryCast(VertexGrid.EditingControl, TextBoxBase)
            Dim committedText As String = Convert.ToString(VertexGrid.CurrentCell.Value, CultureInfo.CurrentCulture)
            If editor IsNot Nothing AndAlso Not String.Equals(editor.Text, committedText, StringComparison.CurrentCulture) Then
                builder.Append("|ACTIVE=").Append(VertexGrid.CurrentCell.RowIndex.ToString(CultureInfo.InvariantCulture)).Append(",").Append(VertexGrid.CurrentCell.ColumnIndex.ToString(CultureInfo.InvariantCulture)).Append(ControlChars.NullChar).Append(editor.Text)
            End If
        End If
        ' A pending row counts even if the model has not yet been updated, so it shows as unsaved.
        If _pendingVertexRow >= 0 AndAlso _pendingVertexRow < VertexGrid.Rows.Count Then
            builder.Append("|PENDING=").Append(_pendingVertexRow.ToString(CultureInfo.InvariantCulture)).Append(ControlChars.NullChar).Append(Convert.ToString(VertexGrid.Rows(_pendingVertexRow).Cells(1).Value, CultureInfo.InvariantCulture)).Append(ControlChars.NullChar).Append(Convert.ToString(VertexGrid.Rows(_pendingVertexRow).Cells(2).Value, CultureInfo.InvariantCulture))
        End If
        builder.Append("|L=").Append(_editor.Length.ToString("R", CultureInfo.InvariantCulture))
        Dim definition As BridgeCustomBeamDefinition = _editor.Definition
        For Each station In definition.Stations
            builder.Append("|S=").Append(station.Position.ToString("R", CultureInfo.InvariantCulture))
            AppendRing(builder, station.Outer)
            For Each hole In station.Holes
                builder.Append("|H")
                AppendRing(builder, hole)
            Next
        Next
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Appends each vertex as ";y,z"; vertex order is part of the fingerprint.
    ''' </summary>
    Private Shared Sub AppendRing(ByVal builder As StringBuilder, ByVal ring As List(Of BridgeCustomBeamPoint))
        For Each point In ring
            builder.Append(";").Append(point.Y.ToString("R", CultureInfo.InvariantCulture)).Append(",").Append(point.Z.ToString("R", CultureInfo.InvariantCulture))
        Next
    End Sub

    ''' <summary>
    ''' Order: check the delegate, commit active edits, then ask before discarding unsaved work. A
    ''' failed commit aborts the open without prompting.
    ''' </summary>
    Private Sub TryOpen()
        If IsEmbedded Then Return
        If _services.OpenDraft Is Nothing Then
            SetStatus("Открытие недоступно: обработчик хранилища не подключен.", True)
            Return
        End If
        If Not CommitActiveEditor() Then Return
        ' IsDirty is read after the commit, so text just committed from the grid counts as an
        ' unsaved change.
        If Me.IsDirty AndAlso MessageBox.Show(Me, "Текущие изменения не сохранены. Продолжить открытие?", "Пользовательская балка", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return
        Dim openResult As BridgeCustomBeamOpenResult
        Try
            openResult = _services.OpenDraft.Invoke()
        Catch ex As Exception
            SetStatus(ex.Message, True)
            Return
        End Try
        If openResult Is Nothing Then
            SetStatus("Хранилище не вернуло результат открытия.", True)
            Return
        End If
        If openResult.Status = BridgeCustomBeamDraftStatus.Cancelled Then
            SetStatus("Открытие отменено.", False)
            Return
        End If
        If openResult.Status <> BridgeCustomBeamDraftStatus.Success Then
            SetStatus(If(String.IsNullOrWhiteSpace(openResult.ErrorMessage), "Не удалось открыть пользовательскую балку.", openResult.ErrorMessage), True)
            Return
        End If
        Dim draftToOpen As BridgeCustomBeamDraft
        Try
            ' Opened drafts pass the same validation as saved ones before they replace the editor.
            draftToOpen = ValidateDraft(openResult.Draft)
        Catch ex As Exception
            SetStatus("Хранилище вернуло недопустимый черновик: " & ex.Message, True)
            Return
        End Try
        ' Resets the checkpoint; the identity set afterwards is not part of the fingerprint.
        ApplyDraft(draftToOpen, True)
        _identity = openResult.Identity
        IdentityLabel.Text = If(String.IsNullOrWhiteSpace(_identity), "Черновик без имени", _identity)
        SetStatus("Черновик открыт.", False)
    End Sub

    ''' <summary>
    ''' Converts the preset sizes from millimetres to metres, so 300 becomes 0.3, and replaces the
    ''' whole definition. Any parse or model error leaves the geometry unchanged.
    ''' </summary>
    Private Sub ApplyPreset()
        Try
            Dim definition = BridgeCustomBeamEditorModel.CreatePreset(CStr(PresetBox.SelectedItem), ParseFinite(PresetWidthBox.Text, "Ширина") / 1000.0R, ParseFinite(PresetHeightBox.Text, "Высота") / 1000.0R, ParseFinite(PresetWallBox.Text, "Толщина") / 1000.0R)
            _editor.ReplaceDefinition(definition)
            _selectedStation = 0
            RefreshEditorViews(True)
            SetStatus("Шаблон применен.", False)
        Catch ex As Exception
            SetStatus(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' A plain add delegates to InsertStationMeters. A copy clones the selected station's contours
    ''' at the new position, so every ring keeps the same vertex count.
    ''' </summary>
    Private Sub AddStation(ByVal copySelected As Boolean)
        Dim position As Double = 0.0R
        If Not TryParseFinite(StationPositionBox.Text, position) Then SetStatus("Введите положение сечения в метрах.", True) : Return
        If Not copySelected Then InsertStationMeters(position) : Return
        Try
            Dim normalizedPosition As Double = position / _editor.Length
            Dim definition As BridgeCustomBeamDefinition = _editor.Definition
            ' Normalised positions must be strictly inside 0..1: on a 12 m beam, 12 m gives 1.0
            ' and is rejected, while 6 m gives 0.5 and is accepted unless a station sits at
            ' exactly 0.5. This check uses exact equality, not a tolerance.
            If normalizedPosition <= 0.0R OrElse normalizedPosition >= 1.0R OrElse definition.Stations.Any(Function(item) item.Position = normalizedPosition) Then Throw New ArgumentException("Новое положение должно находиться внутри балки и не совпадать с другим сечением.")
            Dim duplicate As BridgeCustomBeamStation = CloneStation(definition.Stations(_selectedStation))
            duplicate.Position = normalizedPosition
            definition.Stations.Add(duplicate)
            ' Stations stay sorted by position after the copy is appended.
            definition.Stations = definition.Stations.OrderBy(Function(item) item.Position).ToList()
            _editor.ReplaceDefinition(definition)
            ' Found by reference because sorting may have moved the copy to any index.
            _selectedStation = definition.Stations.FindIndex(Function(item) item Is duplicate)
            RefreshEditorViews()
            SetStatus("Копия сечения добавлена.", False)
        Catch ex As Exception
            SetStatus(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the selected station to the metre position in the box. The first and last stations are
    ''' fixed; other range checks are left to ReplaceDefinition. The station is then found by the
    ''' same 1e-9 tolerance as InsertStationMeters.
    ''' </summary>
    Private Sub RepositionStation()
        Try
            Dim position As Double = ParseFinite(StationPositionBox.Text, "Положение сечения")
            Dim normalizedPosition As Double = position / _editor.Length
            Dim definition As BridgeCustomBeamDefinition = _editor.Definition
            If _selectedStation = 0 OrElse _selectedStation = definition.Stations.Count - 1 Then Throw New ArgumentException("Начальное и конечное сечения перемещать нельзя.")
            definition.Stations(_selectedStation).Position = normalizedPosition
            definition.Stations = definition.Stations.OrderBy(Function(item) item.Position).ToList()
            _editor.ReplaceDefinition(definition)
            _selectedStation = definition.Stations.FindIndex(Function(item) Math.Abs(item.Position - normalizedPosition) < 0.000000001R)
            RefreshEditorViews()
            SetStatus("Положение сечения обновлено.", False)
        Catch ex As Exception
            SetStatus(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Selects the previous station afterwards: removing index 3 selects 2, and removing 0 keeps 0.
    ''' </summary>
    Private Sub RemoveStation()
        Try
            _editor.RemoveStation(_selectedStation)
            _selectedStation = Math.Max(0, _selectedStation - 1)
            RefreshEditorViews()
            SetStatus("Сечение удалено.", False)
        Catch ex As Exception
            SetStatus(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Places a rectangular hole inset 30% from each side of the selected station's outer bounding
    ''' box. For Y from -0.2 to 0.2 the hole spans -0.08 to 0.08. An empty outer contour makes Min
    ''' throw, and the message is shown.
    ''' </summary>
    Private Sub AddHole()
        Try
            Dim station = _editor.Definition.Stations(_selectedStation)
            Dim leftEdge = station.Outer.Min(Function(point) point.Y)
            Dim rightEdge = station.Outer.Max(Function(point) point.Y)
            Dim bottomEdge = station.Outer.Min(Function(point) point.Z)
            Dim topEdge = station.Outer.Max(Function(point) point.Z)
            Dim deltaY = (rightEdge - leftEdge) * 0.3
            Dim deltaZ = (topEdge - bottomEdge) * 0.3
            _editor.AddRectangularHole(leftEdge + deltaY, bottomEdge + deltaZ, rightEdge - deltaY, topEdge - deltaZ)
            RefreshEditorViews()
            ' Runs with _updating cleared, so OnRingSelected switches the grid to the new hole
            ' after committing any pending row.
            RingList.SelectedIndex = RingList.Items.Count - 1
            SetStatus("Отверстие добавлено во все сечения.", False)
        Catch ex As Exception
            SetStatus(ex.Message, True)
        End Try
    End Sub

    Private Sub RemoveHole()
        ' Ring index 0 is the outer contour, which cannot be removed, and hole k sits at list
        ' index k + 1.
        If RingList.SelectedIndex <= 0 Then SetStatus("Выберите отверстие.", True) : Return
        Try
            _editor.RemoveHole(RingList.SelectedIndex - 1)
            RefreshEditorViews()
            SetStatus("Отверстие удалено из всех сечений.", False)
        Catch ex As Exception
            SetStatus(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts at the current grid row, or at 0 with no row, in the selected ring; a ring index of
    ''' -1 falls back to the outer contour.
    ''' </summary>
    Private Sub InsertVertex()
        Dim vertexIndex As Integer = If(VertexGrid.CurrentRow Is Nothing, 0, VertexGrid.CurrentRow.Index)
        Try
            _editor.InsertVertex(Math.Max(0, RingList.SelectedIndex), vertexIndex, 0.5)
            RefreshEditorViews()
            SetStatus("Вершина добавлена во все сечения.", False)
        Catch ex As Exception
            SetStatus(ex.Message, True)
        End Try
    End Sub

    Private Sub RemoveVertex()
        If VertexGrid.CurrentRow Is Nothing Then Return
        Try
            _editor.RemoveVertex(Math.Max(0, RingList.SelectedIndex), VertexGrid.CurrentRow.Index)
            RefreshEditorViews()
            SetStatus("Вершина удалена из всех сечений.", False)
        Catch ex As Exception
            SetStatus(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Commits pending edits first so the grid row index matches the model. The radius is converted
    ''' from millimetres, so 5 becomes 0.005.
    ''' </summary>
    Private Sub ApplyFillet()
        If Not CommitActiveEditor() Then Return
        If VertexGrid.CurrentRow Is Nothing Then SetStatus("Выберите вершину для скругления.", True) : Return
        Dim radiusMillimeters As Double = 0.0R
        If Not TryParseFinite(FilletRadiusBox.Text, radiusMillimeters) OrElse radiusMillimeters <= 0.0R Then SetStatus("Радиус скругления должен быть положительным конечным числом в миллиметрах.", True) : Return
        Try
            Dim ringIndex As Integer = Math.Max(0, RingList.SelectedIndex)
            Dim vertexIndex As Integer = VertexGrid.CurrentRow.Index
            _editor.ApplyFillet(ringIndex, vertexIndex, radiusMillimeters / 1000.0R)
            RefreshEditorViews()
            SetStatus("Скругление применено к выбранной вершине во всех сечениях.", False)
        Catch ex As Exception
            SetStatus(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Negates Y of every vertex in every station and hole: (0.15, 0.3) becomes (-0.15, 0.3).
    ''' Vertex order is kept, so each ring's winding direction is reversed.
    ''' </summary>
    Private Sub MirrorSection()
        Try
            Dim definition As BridgeCustomBeamDefinition = _editor.Definition
            For Each stationItem In definition.Stations
                For Each point In stationItem.Outer
                    point.Y = -point.Y
                Next
                For Each holeItem In stationItem.Holes
                    For Each point In holeItem
                        point.Y = -point.Y
                    Next
                Next
            Next
            _editor.ReplaceDefinition(definition)
            RefreshEditorViews()
            SetStatus("Все сечения отражены относительно оси Y=0.", False)
        Catch ex As Exception
            SetStatus(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Ignores selection changes made by RefreshEditorViews itself.
    ''' </summary>
    Private Sub OnStationSelected(ByVal sender As Object, ByVal e As EventArgs)
        If _updating OrElse StationList.SelectedIndex < 0 Then Return
        _selectedStation = StationList.SelectedIndex
        RefreshEditorViews()
    End Sub

    ''' <summary>
    ''' Switches the grid to another ring only after the displayed ring's edit is committed. If the
    ''' commit fails, the list selection and 2D highlight go back to the displayed ring and editing
    ''' resumes on the rejected cell.
    ''' </summary>
    Private Sub OnRingSelected(ByVal sender As Object, ByVal e As EventArgs)
        If _updating OrElse RingList.SelectedIndex < 0 Then Return
        Dim ringSelectionIndex As Integer = RingList.SelectedIndex
        Dim displayedRing As Integer = _displayedRingIndex
        If ringSelectionIndex = displayedRing Then Return
        If Not CommitDisplayedVertexEdit() Then
            _updating = True
            Try
                RingList.SelectedIndex = displayedRing
                SectionEditor.SelectVertex(displayedRing, If(VertexGrid.CurrentRow Is Nothing, -1, VertexGrid.CurrentRow.Index))
            Finally
                _updating = False
            End Try
            RestorePendingVertexEditing()
            Return
        End If
        _updating = True
        Try
            RingList.SelectedIndex = ringSelectionIndex
            RefreshVertexGrid(ringSelectionIndex)
        Finally
            _updating = False
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors a vertex picked in the 2D editor into the ring list and grid. Changing ring requires
    ''' committing the displayed ring first, and a failed commit cancels the drag and restores the
    ''' previous selection.
    ''' </summary>
    Private Sub OnSectionEditorSelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
        If _updating Then Return
        Dim ringSelectionIndex As Integer = SectionEditor.SelectedRingIndex
        Dim vertexSelectionIndex As Integer = SectionEditor.SelectedVertexIndex
        If ringSelectionIndex < 0 OrElse ringSelectionIndex >= RingList.Items.Count OrElse vertexSelectionIndex < 0 Then Return
        ' Captured before the grid refresh, which may end the drag the user has just started.
        Dim preserveDrag As Boolean = SectionEditor.IsPointDragging
        Dim displayedRing As Integer = _displayedRingIndex
        Dim displayedVertex As Integer = If(VertexGrid.CurrentRow Is Nothing, -1, VertexGrid.CurrentRow.Index)
        If ringSelectionIndex <> displayedRing AndAlso Not CommitDisplayedVertexEdit() Then
            SectionEditor.CancelPointDrag()
            _updating = True
            Try
                RingList.SelectedIndex = displayedRing
                SectionEditor.SelectVertex(displayedRing, displayedVertex)
            Finally
                _updating = False
            End Try
            RestorePendingVertexEditing()
            Return
        End If
        _updating = True
        Try
            RingList.SelectedIndex = ringSelectionIndex
            If ringSelectionIndex <> _displayedRingIndex Then RefreshVertexGrid(ringSelectionIndex)
            SectionEditor.SelectVertex(ringSelectionIndex, vertexSelectionIndex)
            SelectVertexGridRow(vertexSelectionIndex)
            ' Restarts the drag if the refresh ended it, so picking a vertex on another ring can
            ' still drag it in one motion.
            If preserveDrag AndAlso Not SectionEditor.IsPointDragging Then SectionEditor.BeginPointDrag(ringSelectionIndex, vertexSelectionIndex)
        Finally
            _updating = False
        End Try
    End Sub

    ''' <summary>
    ''' Only marks the row as pending. The model changes later, on row or grid leave or before an
    ''' action, so both Y and Z can be edited before the point moves.
    ''' </summary>
    Private Sub OnVertexCellEndEdit(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
        If _updating OrElse e.RowIndex < 0 Then Return
        _pendingVertexRow = e.RowIndex
    End Sub

    ''' <summary>
    ''' Brings the contour tab forward when a grid row is selected by walking up to the enclosing
    ''' tab page, then highlights the same vertex in the 2D editor.
    ''' </summary>
    Private Sub OnVertexGridSelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
        If _updating OrElse VertexGrid.CurrentRow Is Nothing Then Return
        Dim tabPage = TryCast(VertexGrid.Parent, TabPage)
        Dim candidate As Control = VertexGrid.Parent
        While tabPage Is Nothing AndAlso candidate IsNot Nothing
            tabPage = TryCast(candidate, TabPage)
            candidate = candidate.Parent
        End While
        If tabPage IsNot Nothing Then
            Dim tabs = TryCast(tabPage.Parent, TabControl)
            If tabs IsNot Nothing AndAlso tabs.SelectedTab IsNot tabPage Then tabs.SelectedTab = tabPage
        End If
        SectionEditor.SelectVertex(Math.Max(0, RingList.SelectedIndex), VertexGrid.CurrentRow.Index)
    End Sub

    ''' <summary>
    ''' Returns True when nothing is pending. The marker is cleared before committing so a nested
    ''' call during the commit finds nothing pending, and it is restored on a parse or model failure
    ''' so the rejected row stays pending.
    ''' </summary>
    Private Function CommitPendingVertex() As Boolean
        If _pendingVertexRow < 0 Then Return True
        Dim rowIndex As Integer = _pendingVertexRow
        _pendingVertexRow = -1
        Dim yMillimeters As Double = 0.0R
        Dim zMillimeters As Double = 0.0R
        ' Cells are parsed in the current culture, the same culture FormatNumber uses to display
        ' them.
        If rowIndex >= VertexGrid.Rows.Count OrElse Not TryParseFinite(Convert.ToString(VertexGrid.Rows(rowIndex).Cells(1).Value, CultureInfo.CurrentCulture), yMillimeters) OrElse Not TryParseFinite(Convert.ToString(VertexGrid.Rows(rowIndex).Cells(2).Value, CultureInfo.CurrentCulture), zMillimeters) Then SetStatus("Координаты вершины должны быть конечными числами.", True) : _pendingVertexRow = rowIndex : Return False
        Dim committed As Boolean = CommitVertexCoordinates(_selectedStation, _displayedRingIndex, rowIndex, yMillimeters, zMillimeters)
        If Not committed Then _pendingVertexRow = rowIndex
        Return committed
    End Function

    ''' <summary>
    ''' Ends any open cell editor first so its text reaches the cell before the pending row is
    ''' committed.
    ''' </summary>
    Private Function CommitDisplayedVertexEdit() As Boolean
        If VertexGrid.IsCurrentCellInEditMode AndAlso Not VertexGrid.EndEdit() Then Return False
        Return CommitPendingVertex()
    End Function

    ''' <summary>
    ''' Returns False when there is nothing to cancel, which lets Ctrl+Z fall through to undo and
    ''' Escape to closing. Otherwise the grid is reloaded from the model and typed values are lost.
    ''' </summary>
    Private Function CancelPendingVertexEdit() As Boolean
        If Not VertexGrid.IsCurrentCellInEditMode AndAlso _pendingVertexRow < 0 Then Return False
        _updating = True
        Try
            If VertexGrid.IsCurrentCellInEditMode Then VertexGrid.CancelEdit()
            _pendingVertexRow = -1
            RefreshVertexGrid()
        Finally
            _updating = False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Reopens the editor on a rejected row after a refused selection change. It is posted so it
    ''' runs after the current handler has finished restoring selections. The column is clamped to
    ''' 1..2 to skip the number column, and the cell text read now is put back into the editor.
    ''' </summary>
    Private Sub RestorePendingVertexEditing()
        If _pendingVertexRow < 0 OrElse _pendingVertexRow >= VertexGrid.Rows.Count Then Return
        Dim rowIndex As Integer = _pendingVertexRow
        Dim columnIndex As Integer = If(VertexGrid.CurrentCell Is Nothing, 1, VertexGrid.CurrentCell.ColumnIndex)
        columnIndex = Math.Max(1, Math.Min(columnIndex, VertexGrid.Columns.Count - 1))
        Dim cellText As String = Convert.ToString(VertexGrid.Rows(rowIndex).Cells(columnIndex).Value, CultureInfo.CurrentCulture)
        BeginInvoke(New Action(Sub()
                                   If IsDisposed OrElse Disposing OrElse rowIndex >= VertexGrid.Rows.Count Then Return
                                   _updating = True
                                   Try
                                       VertexGrid.CurrentCell = VertexGrid.Rows(rowIndex).Cells(columnIndex)
                                       VertexGrid.Focus()
                                       VertexGrid.BeginEdit(True)
                                       Dim editor = TryCast(VertexGrid.EditingControl, TextBox)
                                       If editor IsNot Nothing Then
                                           editor.Text = cellText
                                           editor.SelectAll()
                                       End If
                                   Finally
                                       _updating = False
                                   End Try
                               End Sub))
    End Sub

    ''' <summary>
    ''' Suppresses the Enter key after handling it, so the text box does not also process it.
    ''' </summary>
    Private Sub CommitLengthBox(ByVal args As KeyEventArgs)
        If args IsNot Nothing Then args.Handled = True : args.SuppressKeyPress = True
        Dim length As Double = 0.0R
        If TryParseFinite(LengthBox.Text, length) Then CommitLength(length) Else SetStatus("Длина должна быть конечным числом.", True)
    End Sub

    ''' <summary>
    ''' Used as a gate before actions: False means a grid value or length could not be committed and
    ''' the caller must stop. The length box is committed only while it has focus.
    ''' </summary>
    Private Function CommitActiveEditor() As Boolean
        If VertexGrid.IsCurrentCellInEditMode AndAlso Not VertexGrid.EndEdit() Then Return False
        If Not CommitPendingVertex() Then Return False
        If LengthBox.Focused Then
            If IsEmbedded Then
                LengthBox.Text = FormatNumber(_authoritativeLength)
                Return True
            End If
            Dim length As Double = 0.0R
            If Not TryParseFinite(LengthBox.Text, length) Then SetStatus("Длина должна быть конечным числом.", True) : Return False
            Return CommitLength(length)
        End If
        Return True
    End Function

    ''' <summary>
    ''' The length box is reloaded because an undone step may have changed the length.
    ''' </summary>
    Private Sub UndoEditor()
        If _editor.Undo() Then LengthBox.Text = FormatNumber(_editor.Length) : RefreshEditorViews()
    End Sub

    Private Sub RedoEditor()
        If _editor.Redo() Then LengthBox.Text = FormatNumber(_editor.Length) : RefreshEditorViews()
    End Sub

    ''' <summary>
    ''' Accepts zero or any positive step; invalid or negative text reverts the box to the editor's
    ''' current step.
    ''' </summary>
    Private Sub UpdateSnap()
        Dim value As Double = 0.0R
        If TryParseFinite(SnapBox.Text, value) AndAlso value >= 0.0R Then SectionEditor.SnapMillimeters = value Else SnapBox.Text = FormatNumber(SectionEditor.SnapMillimeters)
    End Sub

    ''' <summary>
    ''' In embedded mode any close not started by Apply or Cancel, such as the title-bar button, is
    ''' turned into a cancel. In document mode unsaved changes prompt: Cancel or a failed save keeps
    ''' the form open, and No closes without saving.
    ''' </summary>
    Private Sub HandleFormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs)
        If IsEmbedded Then
            If _allowClose Then Return
            SectionEditor.CancelPointDrag()
            CancelPendingVertexEdit()
            _embeddedAcceptedDefinition = Nothing
            DialogResult = DialogResult.Cancel
            _allowClose = True
            Return
        End If
        If _allowClose OrElse Not Me.IsDirty Then Return
        Dim result = MessageBox.Show(Me, "Сохранить изменения перед закрытием?", "Пользовательская балка", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
        If result = DialogResult.Cancel Then e.Cancel = True : Return
        If result = DialogResult.Yes AndAlso Not TrySave(False) Then e.Cancel = True : Return
        _allowClose = True
    End Sub

    ''' <summary>
    ''' Out-of-range indexes are ignored. The current cell goes to the Y column because column 0 is
    ''' read-only.
    ''' </summary>
    Private Sub SelectVertexGridRow(ByVal index As Integer)
        If index < 0 OrElse index >= VertexGrid.Rows.Count Then Return
        VertexGrid.ClearSelection()
        VertexGrid.Rows(index).Selected = True
        VertexGrid.CurrentCell = VertexGrid.Rows(index).Cells(1)
    End Sub

    Private Sub SetStatus(ByVal message As String, ByVal isError As Boolean)
        StatusLabel.Text = message
        ' Errors are shown in red; normal messages use the muted style colour.
        StatusLabel.ForeColor = If(isError, Color.FromArgb(185, 28, 28), BridgeModernDialogStyle.MutedTextColor)
    End Sub

    ''' <summary>
    ''' Builds a small styled button whose click runs the given action.
    ''' </summary>
    Private Function CreateActionButton(ByVal buttonName As String, ByVal buttonText As String, ByVal handler As Action) As Button
        Dim button As New Button() With {.Name = buttonName, .Text = buttonText, .AutoSize = True, .Height = 28}
        _style.ConfigureButton(button, False)
        AddHandler button.Click, Sub() handler()
        Return button
    End Function

    ''' <summary>
    ''' Grows RowCount as needed and adds one fixed 34-pixel row style per field, placing the
    ''' caption in column 0 and the control in column 1.
    ''' </summary>
    Private Shared Sub AddField(ByVal layoutPanel As TableLayoutPanel, ByVal row As Integer, ByVal caption As String, ByVal fieldControl As Control)
        layoutPanel.RowCount = Math.Max(layoutPanel.RowCount, row + 1)
        layoutPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        layoutPanel.Controls.Add(New Label() With {.Text = caption, .Dock = DockStyle.Fill, .TextAlign = System.Drawing.ContentAlignment.MiddleLeft}, 0, row)
        fieldControl.Dock = DockStyle.Fill
        fieldControl.Margin = New Padding(3, 4, 3, 4)
        layoutPanel.Controls.Add(fieldControl, 1, row)
    End Sub

    ''' <summary>
    ''' Throws an ArgumentException naming the field when the text is not a finite number.
    ''' </summary>
    Private Shared Function ParseFinite(ByVal input As String, ByVal caption As String) As Double
        Dim value As Double = 0.0R
        If Not TryParseFinite(input, value) Then Throw New ArgumentException(caption & " должна быть конечным числом.")
        Return value
    End Function

    ''' <summary>
    ''' Parses in the current culture and accepts exponents. Values that parse to NaN or infinity
    ''' are treated as failures.
    ''' </summary>
    Private Shared Function TryParseFinite(ByVal input As String, ByRef result As Double) As Boolean
        Return Double.TryParse(input, NumberStyles.Float, CultureInfo.CurrentCulture, result) AndAlso Not Double.IsNaN(result) AndAlso Not Double.IsInfinity(result)
    End Function

    ''' <summary>
    ''' Prints up to eight decimals without trailing zeros in the current culture, so 12.5 stays
    ''' 12.5 and 0.1234567891 becomes 0.12345679; TryParseFinite reads the same format back.
    ''' </summary>
    Private Shared Function FormatNumber(ByVal value As Double) As String
        Return value.ToString("0.########", CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' Builds new point objects for every ring, so edits to the copy do not reach the source
    ''' station.
    ''' </summary>
    Private Shared Function CloneStation(ByVal source As BridgeCustomBeamStation) As BridgeCustomBeamStation
        Return New BridgeCustomBeamStation() With {.Position = source.Position, .Outer = source.Outer.Select(Function(point) New BridgeCustomBeamPoint(point.Y, point.Z)).ToList(), .Holes = source.Holes.Select(Function(hole) hole.Select(Function(point) New BridgeCustomBeamPoint(point.Y, point.Z)).ToList()).ToList()}
    End Function
End Class
