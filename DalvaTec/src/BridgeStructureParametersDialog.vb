' Edits a private copy of a bridge deck's parameters: cross-section elements per side, each
' selected element's width points, layers and reverse slope, plus stations, alignment and
' elevation source. Every control writes its change straight into workingParameters through event
' handlers, and rows find their model objects through the ids or objects kept in each row's Tag.
' The preview is then refreshed. The host fills the choice lists through the Set methods after
' construction. The dialog closes in one of two ways: with OK after validation, leaving a clone in
' Parameters, or with Retry and a request code, a draft clone and target ids. The refreshing and
' binding flags stop events raised by code from being treated as user edits.
Imports System.Globalization

Public Partial Class BridgeStructureParametersDialog

    ''' <summary>
    ''' Assigned only in AcceptDialog, as a clone taken after validation, so the host's copy never
    ''' shares objects with the one still being edited.
    ''' </summary>
    Public Property Parameters As BridgeDeckParameters
    Public Property BuildLayers As Boolean

    ''' <summary>
    ''' Builds the styled form, cards, buttons and grids; it is disposed through the form's Disposed
    ''' handler added in InitializeDialog.
    ''' </summary>
    Private ReadOnly modernStyle As New BridgeModernDialogStyle()
    ''' <summary>
    ''' Folder passed to every BridgeDeckSchemeLibrary call (Save, Load, GetNames).
    ''' </summary>
    Private ReadOnly libraryDirectory As String
    ''' <summary>
    ''' The mutable copy that all edits write into; the constructor clones the caller's object, and
    ''' LoadScheme replaces this reference wholesale.
    ''' </summary>
    Private workingParameters As BridgeDeckParameters
    ''' <summary>
    ''' Raised while code changes the element grid selection or rebinds layerElementCombo, so the
    ''' two selection handlers do not bounce changes back and forth.
    ''' </summary>
    Private refreshingSelection As Boolean
    ''' <summary>
    ''' Raised while RefreshReverseSlopeControls fills the reverse slope controls, so their
    ''' CheckedChanged and TextChanged handlers do not write the displayed values back.
    ''' </summary>
    Private refreshingReverseSlope As Boolean
    ''' <summary>
    ''' Id of the element the reverse slope panel currently shows. The reverse slope handlers and
    ''' CaptureReverseSlopeValues look the element up by this id, not by the grid selection.
    ''' </summary>
    Private reverseSlopeElementId As String
    ''' <summary>
    ''' True while the host rebinds the subobject or structure combos. The selection events raised
    ''' by rebinding then do not close the dialog with a switch request.
    ''' </summary>
    Private bindingTargetChoices As Boolean

    ''' <summary>
    ''' Set, together with the three fields below, just before the dialog closes with Retry, so the
    ''' host can see which action was asked for and on which target.
    ''' </summary>
    Private dialogRequest As BridgeDeckDialogRequest
    Private draftValue As BridgeDeckParameters
    Private requestedSubobject As String = String.Empty
    Private requestedStructure As String = String.Empty

    Public ReadOnly Property Request As BridgeDeckDialogRequest
        Get
            Return dialogRequest
        End Get
    End Property

    ''' <summary>
    ''' Snapshot of the edits at the moment a Retry request was raised; it is Nothing until
    ''' RequestAction or PublishTargetRequest runs.
    ''' </summary>
    Public ReadOnly Property DraftParameters As BridgeDeckParameters
        Get
            Return draftValue
        End Get
    End Property

    Public ReadOnly Property RequestedSubobjectId As String
        Get
            Return requestedSubobject
        End Get
    End Property

    Public ReadOnly Property RequestedStructureId As String
        Get
            Return requestedStructure
        End Get
    End Property

    Public ReadOnly Property SelectedStructureName As String
        Get
            Return structureName.Text.Trim()
        End Get
    End Property

    ''' <summary>
    ''' Uses the bound value when the combo has a selected bound item. Otherwise it falls back to
    ''' the text, which SelectSurface sets when there are no items or no match.
    ''' </summary>
    Public ReadOnly Property SelectedSurfaceReference As String
        Get
            Return If(surfaceCombo.SelectedValue, surfaceCombo.Text).ToString()
        End Get
    End Property

    ''' <summary>
    ''' Order matters: the clone must exist before the controls are built, and LoadParameters needs
    ''' the controls from InitializeDialog. At this point the alignment and surface combos are still
    ''' empty, so SetAlignmentChoices and SetSurfaceChoices re-select the stored references later.
    ''' </summary>
    Public Sub New(parameters As BridgeDeckParameters, schemesDirectory As String)
        libraryDirectory = schemesDirectory
        ' A Nothing argument falls back to the default parameters, so workingParameters is never
        ' Nothing after construction.
        workingParameters = BridgeDeckParametersStore.Clone(If(parameters, BridgeDeckParameters.CreateDefault()))
        InitializeDialog()
        LoadParameters()
        LoadSchemeNames()
    End Sub

    ''' <summary>
    ''' DropDownList stops free typing once real choices exist; the stored surface reference is then
    ''' re-selected against the new data source.
    ''' </summary>
    Public Sub SetSurfaceChoices(choices As Object(), displayMember As String, valueMember As String)
        surfaceCombo.DropDownStyle = ComboBoxStyle.DropDownList
        surfaceCombo.DisplayMember = displayMember
        surfaceCombo.ValueMember = valueMember
        surfaceCombo.DataSource = choices
        SelectSurface(workingParameters.SurfaceReference)
    End Sub

    ''' <summary>
    ''' Matches the stored alignment by item equality. If nothing matches, the first item is
    ''' selected; an empty or Nothing list leaves the combo without a selection, and CaptureHeader
    ''' then stores an empty alignment.
    ''' </summary>
    Public Sub SetAlignmentChoices(choices As String())
        Dim current = workingParameters.AlignmentReference
        alignmentCombo.DataSource = If(choices, Array.Empty(Of String)())
        If Not String.IsNullOrWhiteSpace(current) Then alignmentCombo.SelectedItem = current
        If alignmentCombo.SelectedIndex < 0 AndAlso alignmentCombo.Items.Count > 0 Then alignmentCombo.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' A locked alignment combo keeps its selection, so CaptureHeader still stores it; the tooltip
    ''' is cleared again when the lock is removed.
    ''' </summary>
    Public Sub SetAlignmentLocked(value As Boolean)
        alignmentCombo.Enabled = Not value
        helpToolTip.SetToolTip(alignmentCombo,
                               If(value, "Ось существующего сооружения сохраняется. Для другой оси создайте новое сооружение.", String.Empty))
    End Sub

    Public Sub SetPreviewContext(transverseOffset As Double)
        sectionPreview.TransverseOffset = transverseOffset
    End Sub

    ''' <summary>
    ''' The flag is set before rebinding because assigning DataSource and SelectedValue raises
    ''' SelectedValueChanged. The Finally block clears the flag even if binding throws. If
    ''' selectedId is not among the choices, the first item is selected.
    ''' </summary>
    Public Sub SetSubobjectChoices(choices As IEnumerable(Of BridgeDeckSubobjectChoice), selectedId As String)
        bindingTargetChoices = True
        Try
            subobjectCombo.DisplayMember = "DisplayName"
            subobjectCombo.ValueMember = "Id"
            subobjectCombo.DataSource = If(choices, Enumerable.Empty(Of BridgeDeckSubobjectChoice)()).ToList()
            If Not String.IsNullOrWhiteSpace(selectedId) Then subobjectCombo.SelectedValue = selectedId
            If subobjectCombo.SelectedIndex < 0 AndAlso subobjectCombo.Items.Count > 0 Then subobjectCombo.SelectedIndex = 0
        Finally
            bindingTargetChoices = False
        End Try
    End Sub

    ''' <summary>
    ''' When no id is given, the first entry that is not marked IsNew is preferred. For example,
    ''' with [new, A, B] and an empty selectedId, A is selected. If every entry is new, the first
    ''' item is used. The name box is then set to the chosen display name.
    ''' </summary>
    Public Sub SetStructureChoices(choices As IEnumerable(Of BridgeDeckStructureChoice), selectedId As String)
        bindingTargetChoices = True
        Try
            Dim list = If(choices, Enumerable.Empty(Of BridgeDeckStructureChoice)()).ToList()
            structureCombo.DisplayMember = "DisplayName"
            structureCombo.ValueMember = "Id"
            structureCombo.DataSource = list
            Dim keepId = selectedId
            If String.IsNullOrWhiteSpace(keepId) Then
                Dim emptyCandidate = list.FirstOrDefault(Function(item) Not item.IsNew)
                If emptyCandidate IsNot Nothing Then keepId = emptyCandidate.Id
            End If
            If Not String.IsNullOrWhiteSpace(keepId) Then structureCombo.SelectedValue = keepId
            If structureCombo.SelectedIndex < 0 AndAlso structureCombo.Items.Count > 0 Then structureCombo.SelectedIndex = 0
            Dim chosen = TryCast(structureCombo.SelectedItem, BridgeDeckStructureChoice)
            structureName.Text = If(chosen Is Nothing, String.Empty, chosen.DisplayName)
        Finally
            bindingTargetChoices = False
        End Try
    End Sub

    Public Sub SetStructureName(value As String)
        structureName.Text = If(value, String.Empty)
    End Sub

    ''' <summary>
    ''' Accepts only the two station picks and the two clip contour actions; the switch requests go
    ''' through PublishTargetRequest instead. Pending grid edits and header values are committed
    ''' first, so the draft holds everything typed so far. The Retry result tells the host to
    ''' perform the action rather than accept or cancel.
    ''' </summary>
    Public Sub RequestAction(requestValue As BridgeDeckDialogRequest)
        If requestValue <> BridgeDeckDialogRequest.PickStartStation AndAlso
           requestValue <> BridgeDeckDialogRequest.PickEndStation AndAlso
           requestValue <> BridgeDeckDialogRequest.SelectClipContour AndAlso
           requestValue <> BridgeDeckDialogRequest.DrawClipContour Then
            Throw New ArgumentOutOfRangeException(NameOf(requestValue))
        End If

        ' Reads every grid cell through ParseCellDouble, which throws on a non-numeric value; in
        ' that case no request fields are set and Close is not reached.
        CaptureVisibleGridValues()
        CaptureHeader(True)
        draftValue = BridgeDeckParametersStore.Clone(workingParameters)
        dialogRequest = requestValue
        requestedSubobject = CurrentSubobjectId()
        requestedStructure = CurrentStructureId()
        DialogResult = DialogResult.Retry
        Close()
    End Sub

    ''' <summary>
    ''' Builds the whole layout once. The target combo handlers are attached here, before any
    ''' choices are bound, which is why bindingTargetChoices and the Visible check in those handlers
    ''' are needed.
    ''' </summary>
    Private Sub InitializeDialog()
        Text = "Параметры сооружения"
        modernStyle.ConfigureForm(Me, New Size(1180, 900), New Size(980, 850))
        modernStyle.ConfigureCombo(schemeName, True)
        modernStyle.ConfigureCombo(sourceCombo, False)
        modernStyle.ConfigureCombo(surfaceCombo, False)
        modernStyle.ConfigureCombo(alignmentCombo, False)
        modernStyle.ConfigureCombo(subobjectCombo, False)
        modernStyle.ConfigureCombo(structureCombo, False)
        AddHandler subobjectCombo.SelectedValueChanged, AddressOf TargetSubobjectChanged
        AddHandler structureCombo.SelectedValueChanged, AddressOf TargetStructureChanged
        ConfigureLayerGrid()

        ' Three rows: a 56-pixel target card, a 112-pixel settings card, and the geometry card
        ' taking the rest of the height.
        Dim body As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .BackColor = BridgeModernDialogStyle.CanvasColor,
            .ColumnCount = 1,
            .RowCount = 3,
            .Padding = New Padding(18, 16, 18, 10),
            .Margin = Padding.Empty
        }
        body.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        body.RowStyles.Add(New RowStyle(SizeType.Absolute, 56.0F))
        body.RowStyles.Add(New RowStyle(SizeType.Absolute, 112.0F))
        body.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        Dim targetCard = CreateTargetCard()
        targetCard.Margin = New Padding(0, 0, 0, 12)
        body.Controls.Add(targetCard, 0, 0)
        Dim settingsCard = CreateSettingsCard()
        settingsCard.Margin = New Padding(0, 0, 0, 12)
        body.Controls.Add(settingsCard, 0, 1)
        body.Controls.Add(CreateGeometryCard(), 0, 2)

        Dim header = modernStyle.CreateHeader("Параметры сооружения", "Ширины и уклоны. После изменения поверхности повторите раскладку балок и постройте дорожную одежду.")
        Controls.Add(modernStyle.CreateRoot(header, body, CreateFooter()))
        AddHandler Disposed, Sub() modernStyle.Dispose()
    End Sub

    ''' <summary>
    ''' Six columns alternate fixed label widths with percentage field widths (45, 35 and 20
    ''' percent), so the subobject combo, structure combo and name box share the free width.
    ''' </summary>
    Private Function CreateTargetCard() As Control
        Dim panel As Panel = modernStyle.CreateCard(10)
        Dim table As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 6,
            .RowCount = 1
        }
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 120.0F))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 45.0F))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110.0F))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 35.0F))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 130.0F))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 20.0F))

        subobjectCombo.Dock = DockStyle.Fill
        structureCombo.Dock = DockStyle.Fill
        table.Controls.Add(New Label() With {.Text = "Имя подобъекта", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 0)
        table.Controls.Add(subobjectCombo, 1, 0)
        table.Controls.Add(New Label() With {.Text = "Сооружение", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 2, 0)
        table.Controls.Add(structureCombo, 3, 0)
        table.Controls.Add(New Label() With {.Text = "Имя сооружения", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 4, 0)
        structureName.Dock = DockStyle.Fill
        table.Controls.Add(structureName, 5, 0)

        panel.Controls.Add(table)
        Return panel
    End Function

    Private Function CreateGeometryCard() As Control
        Dim panel As Panel = modernStyle.CreateCard(10)
        panel.Controls.Add(CreateGeometryPage())
        Return panel
    End Function

    ''' <summary>
    ''' Two equal rows: scheme name, save/load and start/end stations above, then alignment,
    ''' elevation source and surface below.
    ''' </summary>
    Private Function CreateSettingsCard() As Control
        Dim table As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .BackColor = BridgeModernDialogStyle.CardColor,
            .ColumnCount = 1,
            .RowCount = 2,
            .Padding = New Padding(12)
        }
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        table.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))
        table.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))

        Dim schemeRow As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 10, .RowCount = 1, .Margin = Padding.Empty, .Padding = Padding.Empty}
        schemeRow.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        schemeRow.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 60.0F))
        schemeRow.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        schemeRow.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 128.0F))
        schemeRow.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 128.0F))
        schemeRow.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 75.0F))
        schemeRow.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 85.0F))
        schemeRow.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 84.0F))
        schemeRow.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 70.0F))
        schemeRow.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 85.0F))
        schemeRow.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 84.0F))
        ' Left editable so a new name can be typed for SaveScheme; LoadSchemeNames fills the list
        ' and keeps the typed text.
        schemeName.DropDownStyle = ComboBoxStyle.DropDown
        schemeName.Dock = DockStyle.Fill
        schemeRow.Controls.Add(New Label() With {.Text = "Схема", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 0)
        schemeRow.Controls.Add(schemeName, 1, 0)
        Dim saveButton As New Button() With {.Text = "Сохранить схему", .Dock = DockStyle.Fill}
        modernStyle.ConfigureButton(saveButton, False)
        AddHandler saveButton.Click, AddressOf SaveScheme
        schemeRow.Controls.Add(saveButton, 2, 0)
        Dim loadButton As New Button() With {.Text = "Загрузить схему", .Dock = DockStyle.Fill}
        modernStyle.ConfigureButton(loadButton, False)
        AddHandler loadButton.Click, AddressOf LoadScheme
        schemeRow.Controls.Add(loadButton, 3, 0)
        schemeRow.Controls.Add(New Label() With {.Text = "Начало, м", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 4, 0)
        ConfigureStationInput(startStation)
        schemeRow.Controls.Add(startStation, 5, 0)
        Dim startPickPanel As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .WrapContents = False, .Margin = Padding.Empty, .Padding = Padding.Empty}
        ' Each pick button closes the dialog through RequestAction with its request code captured
        ' by the lambda in AddPlanButton.
        AddPlanButton(startPickPanel, "Начало…", BridgeDeckDialogRequest.PickStartStation)
        schemeRow.Controls.Add(startPickPanel, 6, 0)
        schemeRow.Controls.Add(New Label() With {.Text = "Конец, м", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 7, 0)
        ConfigureStationInput(endStation)
        schemeRow.Controls.Add(endStation, 8, 0)
        Dim endPickPanel As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .WrapContents = False, .Margin = Padding.Empty, .Padding = Padding.Empty}
        AddPlanButton(endPickPanel, "Конец…", BridgeDeckDialogRequest.PickEndStation)
        schemeRow.Controls.Add(endPickPanel, 9, 0)

        Dim referenceRow As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 6, .RowCount = 1, .Margin = Padding.Empty, .Padding = Padding.Empty}
        referenceRow.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        referenceRow.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 60.0F))
        referenceRow.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 30.0F))
        referenceRow.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 80.0F))
        referenceRow.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 30.0F))
        referenceRow.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 105.0F))
        referenceRow.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 40.0F))
        ' Item order is significant: index 1 means road surface in LoadParameters and
        ' CaptureHeader, and index 0 means the longitudinal profile.
        sourceCombo.Items.AddRange(New Object() {"Продольный профиль", "Поверхность дороги"})
        ' The surface combo is usable only when index 1 is chosen. LoadParameters sets
        ' SelectedIndex after this handler exists, so the initial enabled state follows the loaded
        ' elevation source.
        AddHandler sourceCombo.SelectedIndexChanged, Sub() surfaceCombo.Enabled = sourceCombo.SelectedIndex = 1
        alignmentCombo.Dock = DockStyle.Fill
        sourceCombo.Dock = DockStyle.Fill
        surfaceCombo.Dock = DockStyle.Fill
        referenceRow.Controls.Add(New Label() With {.Text = "Ось", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 0)
        referenceRow.Controls.Add(alignmentCombo, 1, 0)
        referenceRow.Controls.Add(New Label() With {.Text = "Отметки", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 2, 0)
        referenceRow.Controls.Add(sourceCombo, 3, 0)
        referenceRow.Controls.Add(New Label() With {.Text = "Поверхность", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 4, 0)
        referenceRow.Controls.Add(surfaceCombo, 5, 0)

        table.Controls.Add(schemeRow, 0, 0)
        table.Controls.Add(referenceRow, 0, 1)
        Return table
    End Function

    ''' <summary>
    ''' Elements on the left of the split, width points for the selected element on the right, with
    ''' the reverse slope strip above and the preview below. Each grid is added before its
    ''' top-docked toolbar. WinForms docks the last-added control first, so the toolbar claims the
    ''' top edge and the Fill grid takes the remaining space.
    ''' </summary>
    Private Function CreateGeometryPage() As Control
        ConfigureElementGrid()
        ConfigureWidthGrid()
        AddHandler elementsGrid.SelectionChanged, AddressOf ElementSelectionChanged
        Dim container As New SplitContainer() With {
            .Dock = DockStyle.Fill,
            .Orientation = Orientation.Vertical,
            .SplitterDistance = 760
        }
        container.BackColor = BridgeModernDialogStyle.BorderColor
        container.Panel1.BackColor = BridgeModernDialogStyle.CardColor
        container.Panel2.BackColor = BridgeModernDialogStyle.CardColor
        container.Panel1.Controls.Add(elementsGrid)
        container.Panel1.Controls.Add(CreateElementToolbar())
        container.Panel2.Controls.Add(widthsGrid)
        container.Panel2.Controls.Add(CreateWidthToolbar())
        Dim result As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 4,
            .Margin = Padding.Empty
        }
        result.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        ' Rows: 72 pixels for the reverse slope strip, the remaining height for the grids, 34
        ' pixels for the preview station, and 150 pixels for the section preview.
        result.RowStyles.Add(New RowStyle(SizeType.Absolute, 72.0F))
        result.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        result.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        result.RowStyles.Add(New RowStyle(SizeType.Absolute, 150.0F))
        result.Controls.Add(CreateReverseSlopePanel(), 0, 0)
        result.Controls.Add(container, 0, 1)
        result.Controls.Add(CreatePreviewStationPanel(), 0, 2)
        sectionPreview.Dock = DockStyle.Fill
        sectionPreview.Margin = Padding.Empty
        result.Controls.Add(sectionPreview, 0, 3)
        Return result
    End Function

    ''' <summary>
    ''' TextChanged writes each parsed value live into the shown element for the preview. Validating
    ''' keeps focus in a box whose text is not a finite number, so a bad value cannot be left behind
    ''' by tabbing away.
    ''' </summary>
    Private Function CreateReverseSlopePanel() As Control
        Dim table As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .BackColor = BridgeModernDialogStyle.AccentPaleColor,
            .ColumnCount = 6,
            .RowCount = 1,
            .Padding = New Padding(8, 6, 8, 6),
            .Margin = New Padding(0, 0, 0, 8)
        }
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 245.0F))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 85.0F))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 105.0F))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 75.0F))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 105.0F))
        reverseSlopeElementCaption.Dock = DockStyle.Fill
        reverseSlopeElementCaption.AutoEllipsis = True
        reverseSlopeElementCaption.Font = modernStyle.BoldFont
        reverseSlopeElementCaption.TextAlign = ContentAlignment.MiddleLeft
        reverseSlopeEnabled.Text = "Обратный уклон у водоотвода"
        reverseSlopeEnabled.Dock = DockStyle.Fill
        reverseSlopeEnabled.TextAlign = ContentAlignment.MiddleLeft
        reverseSlopeWidth.Dock = DockStyle.Fill
        reverseSlopePermille.Dock = DockStyle.Fill
        AddHandler reverseSlopeEnabled.CheckedChanged, AddressOf ReverseSlopeEnabledChanged
        AddHandler reverseSlopeWidth.TextChanged, AddressOf ReverseSlopeValueChanged
        AddHandler reverseSlopePermille.TextChanged, AddressOf ReverseSlopeValueChanged
        AddHandler reverseSlopeWidth.Validating, AddressOf ReverseSlopeNumericValidating
        AddHandler reverseSlopePermille.Validating, AddressOf ReverseSlopeNumericValidating
        table.Controls.Add(reverseSlopeElementCaption, 0, 0)
        table.Controls.Add(reverseSlopeEnabled, 1, 0)
        table.Controls.Add(New Label() With {.Text = "Ширина, м", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleRight}, 2, 0)
        table.Controls.Add(reverseSlopeWidth, 3, 0)
        table.Controls.Add(New Label() With {.Text = "Уклон, ‰", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleRight}, 4, 0)
        table.Controls.Add(reverseSlopePermille, 5, 0)
        helpToolTip.SetToolTip(reverseSlopeEnabled, "Выделите элемент проезжей части и включите внутренний излом у наружной границы.")
        helpToolTip.SetToolTip(reverseSlopeWidth, "Ширина участка обратного уклона входит в полную ширину выбранного элемента.")
        Return table
    End Function

    ''' <summary>
    ''' Same ±10,000,000 range and three decimals as the start and end station inputs, so
    ''' ClampDecimal treats all three alike.
    ''' </summary>
    Private Function CreatePreviewStationPanel() As Control
        Dim panel As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .BackColor = BridgeModernDialogStyle.AccentPaleColor,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .Padding = New Padding(8, 2, 8, 2)
        }
        panel.Controls.Add(New Label() With {.Text = "Поперечник на пикете, м", .AutoSize = True, .Margin = New Padding(0, 5, 8, 0)})
        previewStation.DecimalPlaces = 3
        previewStation.Minimum = -10000000
        previewStation.Maximum = 10000000
        previewStation.Width = 130
        previewStation.Margin = Padding.Empty
        AddHandler previewStation.ValueChanged, AddressOf PreviewStationChanged
        panel.Controls.Add(previewStation)
        Return panel
    End Function

    ''' <summary>
    ''' The lambda captures requestValue per button, so each button always raises its own request
    ''' code.
    ''' </summary>
    Private Sub AddPlanButton(panel As FlowLayoutPanel, caption As String, requestValue As BridgeDeckDialogRequest)
        Dim button As New Button() With {
            .Text = caption,
            .AutoSize = False,
            .Width = 78,
            .Height = 28,
            .Margin = New Padding(2)
        }
        modernStyle.ConfigureButton(button, False)
        ' Clicking a plan button closes the dialog through RequestAction.
        AddHandler button.Click, Sub() RequestAction(requestValue)
        panel.Controls.Add(button)
    End Sub

    Private Function CreateLayersPage() As Control
        ConfigureLayerGrid()
        Dim page As New Panel() With {
            .Dock = DockStyle.Fill
        }
        page.Controls.Add(layersGrid)
        page.Controls.Add(CreateLayerToolbar())
        Return page
    End Function

    Private Function CreateElementToolbar() As Control
        Dim panel As New FlowLayoutPanel() With {.Dock = DockStyle.Top, .Height = 42, .BackColor = BridgeModernDialogStyle.AccentPaleColor}
        ' Move up and down pass -1 and +1 to MoveElement, which moves only within the element's
        ' own side.
        AddToolbarButton(panel, "Добавить", AddressOf AddElement)
        AddToolbarButton(panel, "Удалить", AddressOf RemoveElement)
        AddToolbarButton(panel, "Выше", Sub() MoveElement(-1))
        AddToolbarButton(panel, "Ниже", Sub() MoveElement(1))
        AddToolbarButton(panel, "С нуля", AddressOf ClearElements)
        Return panel
    End Function

    ''' <summary>
    ''' Column 0 holds the caption at fill width; the add and remove buttons get 42 pixels each.
    ''' </summary>
    Private Function CreateWidthToolbar() As Control
        Dim panel As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .Height = 42,
            .BackColor = BridgeModernDialogStyle.AccentPaleColor,
            .ColumnCount = 3
        }
        panel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        panel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 42.0F))
        panel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 42.0F))
        Dim caption As New Label() With {
            .Text = "Уширения",
            .Dock = DockStyle.Fill,
            .AutoEllipsis = True,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(8, 0, 0, 0)
        }
        helpToolTip.SetToolTip(caption, "Абсолютная ширина элемента по заданному пикету")
        panel.Controls.Add(caption, 0, 0)

        Dim addButton As New Button() With {.Text = "+", .Dock = DockStyle.Fill, .Margin = New Padding(4, 6, 2, 6)}
        AddHandler addButton.Click, AddressOf AddWidthPoint
        panel.Controls.Add(addButton, 1, 0)
        Dim removeButton As New Button() With {.Text = "−", .Dock = DockStyle.Fill, .Margin = New Padding(2, 6, 4, 6)}
        AddHandler removeButton.Click, AddressOf RemoveWidthPoint
        panel.Controls.Add(removeButton, 2, 0)
        Return panel
    End Function

    Private Function CreateLayerToolbar() As Control
        Dim panel As New FlowLayoutPanel() With {
            .Dock = DockStyle.Top,
            .Height = 48,
            .BackColor = Color.FromArgb(232, 240, 254),
            .WrapContents = False
        }
        panel.Controls.Add(New Label() With {.Text = "Элемент", .AutoSize = True, .Margin = New Padding(8, 15, 4, 0)})
        layerElementCombo.Width = 280
        layerElementCombo.DropDownStyle = ComboBoxStyle.DropDownList
        layerElementCombo.Margin = New Padding(4, 9, 10, 0)
        ' Selecting an element here selects the matching row in elementsGrid through
        ' LayerElementChanged.
        AddHandler layerElementCombo.SelectedIndexChanged, AddressOf LayerElementChanged
        panel.Controls.Add(layerElementCombo)
        AddToolbarButton(panel, "Добавить", AddressOf AddLayer)
        AddToolbarButton(panel, "Удалить", AddressOf RemoveLayer)
        AddToolbarButton(panel, "Выше", Sub() MoveLayer(-1))
        AddToolbarButton(panel, "Ниже", Sub() MoveLayer(1))
        Return panel
    End Function

    ''' <summary>
    ''' The footer's accept action calls AcceptDialog, which validates before closing with OK.
    ''' </summary>
    Private Function CreateFooter() As Control
        Return modernStyle.CreateFooter("Построить поверхность", Sub(sender As Object, e As EventArgs) AcceptDialog(False), Me, True)
    End Function

    ''' <summary>
    ''' Column names are the keys read by ElementsChanged, CaptureVisibleGridValues and
    ''' NumericCellValidating, so renaming one means changing all three. The combo columns use the
    ''' enum types as ValueType, so cell values convert with CType back to BridgeDeckSide and
    ''' BridgeDeckElementKind.
    ''' </summary>
    Private Sub ConfigureElementGrid()
        ConfigureGrid(elementsGrid)
        elementsGrid.Columns.Add(New DataGridViewCheckBoxColumn() With {.Name = "Enabled", .HeaderText = "Вкл.", .Width = 48})
        elementsGrid.Columns.Add(New DataGridViewComboBoxColumn() With {.Name = "Side", .HeaderText = "Сторона", .DataSource = SideChoices(), .DisplayMember = "Caption", .ValueMember = "Value", .ValueType = GetType(BridgeDeckSide), .Width = 85, .FlatStyle = FlatStyle.Flat})
        elementsGrid.Columns.Add(New DataGridViewComboBoxColumn() With {.Name = "Kind", .HeaderText = "Тип", .DataSource = KindChoices(), .DisplayMember = "Caption", .ValueMember = "Value", .ValueType = GetType(BridgeDeckElementKind), .Width = 135, .FlatStyle = FlatStyle.Flat})
        elementsGrid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "ElementName", .HeaderText = "Название", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})
        elementsGrid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Width", .HeaderText = "Ширина, м", .Width = 90})
        elementsGrid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Slope", .HeaderText = "Уклон, ‰", .Width = 85})
        elementsGrid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "CurbHeight", .HeaderText = "Скачок, м", .Width = 85})
        AddHandler elementsGrid.CellValueChanged, AddressOf ElementsChanged
        AddHandler elementsGrid.CellValidating, AddressOf NumericCellValidating
    End Sub

    ''' <summary>
    ''' Both columns are numeric and checked by NumericCellValidating; each row's Tag holds the
    ''' BridgeDeckWidthPoint object itself.
    ''' </summary>
    Private Sub ConfigureWidthGrid()
        ConfigureGrid(widthsGrid)
        widthsGrid.Columns.Add("Station", "Пикет, м")
        widthsGrid.Columns.Add("Width", "Ширина, м")
        widthsGrid.Columns("Station").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        widthsGrid.Columns("Width").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        widthsGrid.Dock = DockStyle.Fill
        widthsGrid.Top = 42
        AddHandler widthsGrid.CellValueChanged, AddressOf WidthsChanged
        AddHandler widthsGrid.CellValidating, AddressOf NumericCellValidating
    End Sub

    ''' <summary>
    ''' Rows are tagged with the layer Id. Thickness is validated as numeric; IsLeveling forces
    ''' thickness to zero in LayersChanged and CaptureVisibleGridValues.
    ''' </summary>
    Private Sub ConfigureLayerGrid()
        ConfigureGrid(layersGrid)
        layersGrid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "LayerName", .HeaderText = "Название", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})
        layersGrid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Thickness", .HeaderText = "Толщина, м", .Width = 120})
        layersGrid.Columns.Add(New DataGridViewCheckBoxColumn() With {.Name = "IsLeveling", .HeaderText = "Выравнивающий", .Width = 130})
        layersGrid.Dock = DockStyle.Fill
        layersGrid.Top = 42
        AddHandler layersGrid.CellValueChanged, AddressOf LayersChanged
        AddHandler layersGrid.CellValidating, AddressOf NumericCellValidating
    End Sub

    Private Sub ConfigureGrid(grid As DataGridView)
        modernStyle.ConfigureGrid(grid, False)
        grid.Top = 42
    End Sub

    Private Sub AddToolbarButton(panel As FlowLayoutPanel, caption As String, handler As EventHandler)
        Dim button As New Button() With {.Text = caption, .AutoSize = True, .Height = 30, .Margin = New Padding(6)}
        modernStyle.ConfigureButton(button, False)
        AddHandler button.Click, handler
        panel.Controls.Add(button)
    End Sub

    ''' <summary>
    ''' Three decimals and a ±10,000,000 range; LoadParameters clamps stored stations into this
    ''' range before assigning them.
    ''' </summary>
    Private Shared Sub ConfigureStationInput(input As NumericUpDown)
        input.DecimalPlaces = 3
        input.Minimum = -10000000
        input.Maximum = 10000000
        input.Dock = DockStyle.Fill
    End Sub

    ''' <summary>
    ''' Pushes workingParameters into every control; it is used by the constructor and again after
    ''' LoadScheme replaces the working copy. Alignment selection takes effect only if the combo
    ''' already has items.
    ''' </summary>
    Private Sub LoadParameters()
        If Not String.IsNullOrWhiteSpace(workingParameters.AlignmentReference) Then
            alignmentCombo.SelectedItem = workingParameters.AlignmentReference
        End If
        startStation.Value = ClampDecimal(workingParameters.StartStation, startStation.Minimum, startStation.Maximum)
        endStation.Value = ClampDecimal(workingParameters.EndStation, endStation.Minimum, endStation.Maximum)
        ' The preview starts at the midpoint of the span; for example, start 100 and end 160 give
        ' 130.
        previewStation.Value = ClampDecimal((workingParameters.StartStation + workingParameters.EndStation) / 2.0,
                                            previewStation.Minimum,
                                            previewStation.Maximum)
        sourceCombo.SelectedIndex = If(workingParameters.ElevationSource = BridgeDeckElevationSource.RoadSurface, 1, 0)
        schemeName.Text = workingParameters.Name
        ' The default index 0 selects the first element row, which fills the width, layer and
        ' reverse slope controls for it.
        RefreshElements()
        SelectSurface(workingParameters.SurfaceReference)
        UpdatePreview()
    End Sub

    ''' <summary>
    ''' Rebuilds the element grid from the list, tagging each row with its element Id so handlers
    ''' can map rows back. The requested index is clamped into range: with 5 rows, 7 becomes 4 and
    ''' -1 becomes 0. The id is read before the grid is cleared, from the list at the requested
    ''' index; when that index is out of range it stays Nothing, and RefreshLayerElementChoices
    ''' falls back to the current selection.
    ''' </summary>
    Private Sub RefreshElements(Optional selectedIndex As Integer = 0)
        Dim selectedId As String = Nothing
        If selectedIndex >= 0 AndAlso selectedIndex < workingParameters.Elements.Count Then
            selectedId = workingParameters.Elements(selectedIndex).Id
        End If
        elementsGrid.Rows.Clear()
        For Each element In workingParameters.Elements
            ' Numbers are written with FormatNumber in the current culture, so ParseCellDouble
            ' reads them back without loss.
            Dim index = elementsGrid.Rows.Add(element.Enabled, element.Side, element.Kind, element.Name, FormatNumber(element.Width), FormatNumber(element.SlopePermille), FormatNumber(element.CurbHeight))
            elementsGrid.Rows(index).Tag = element.Id
        Next

        If elementsGrid.Rows.Count > 0 Then
            selectedIndex = Math.Max(0, Math.Min(selectedIndex, elementsGrid.Rows.Count - 1))
            elementsGrid.Rows(selectedIndex).Selected = True
        End If
        RefreshLayerElementChoices(selectedId)
        RefreshSelectedDetails()
    End Sub

    ''' <summary>
    ''' Binds one caption per element, made of the side caption, a dash and the name. The guard
    ''' keeps LayerElementChanged from reacting to the selection changes that binding raises.
    ''' </summary>
    Private Sub RefreshLayerElementChoices(selectedId As String)
        If String.IsNullOrWhiteSpace(selectedId) Then
            Dim element = SelectedElement()
            If element IsNot Nothing Then selectedId = element.Id
        End If
        refreshingSelection = True
        Try
            layerElementCombo.DisplayMember = "Caption"
            layerElementCombo.ValueMember = "Id"
            layerElementCombo.DataSource = workingParameters.Elements.Select(
                Function(element) New ElementChoice(element.Id, $"{SideCaption(element.Side)} — {element.Name}")).ToList()
            If Not String.IsNullOrWhiteSpace(selectedId) Then layerElementCombo.SelectedValue = selectedId
        Finally
            refreshingSelection = False
        End Try
    End Sub

    ''' <summary>
    ''' Clears the detail grids, then refills them from the selected element, or leaves them empty
    ''' when there is none. Width points are shown sorted by station, but the stored list keeps its
    ''' own order; each row's Tag is the point object, so cell edits write straight into it.
    ''' </summary>
    Private Sub RefreshSelectedDetails()
        widthsGrid.Rows.Clear()
        layersGrid.Rows.Clear()
        Dim element = SelectedElement()
        If element Is Nothing Then
            RefreshReverseSlopeControls(Nothing)
            UpdatePreview()
            Return
        End If

        For Each widthPoint In element.Widths.OrderBy(Function(item) item.Station)
            Dim index = widthsGrid.Rows.Add(FormatNumber(widthPoint.Station), FormatNumber(widthPoint.Width))
            widthsGrid.Rows(index).Tag = widthPoint
        Next

        For Each layer In element.Layers
            Dim index = layersGrid.Rows.Add(layer.Name, FormatNumber(layer.Thickness), layer.IsLeveling)
            layersGrid.Rows(index).Tag = layer.Id
        Next
        RefreshReverseSlopeControls(element)
        UpdatePreview()
    End Sub

    ''' <summary>
    ''' Uses only the first selected row; returns Nothing when no row is selected or its Id no
    ''' longer exists in workingParameters.
    ''' </summary>
    Private Function SelectedElement() As BridgeDeckElement
        If elementsGrid.SelectedRows.Count = 0 Then Return Nothing
        Dim selectedId = TryCast(elementsGrid.SelectedRows(0).Tag, String)
        Return workingParameters.Elements.FirstOrDefault(Function(element) element.Id = selectedId)
    End Function

    ''' <summary>
    ''' Mirrors a user selection into the layer element combo under the guard, then reloads the
    ''' detail grids and the reverse slope panel for the new element.
    ''' </summary>
    Private Sub ElementSelectionChanged(sender As Object, e As EventArgs)
        Dim element = SelectedElement()
        If element IsNot Nothing AndAlso Not refreshingSelection Then
            refreshingSelection = True
            Try
                layerElementCombo.SelectedValue = element.Id
            Finally
                refreshingSelection = False
            End Try
        End If
        RefreshSelectedDetails()
    End Sub

    ''' <summary>
    ''' Selects the grid row whose Tag equals the chosen Id; setting CurrentCell raises
    ''' SelectionChanged, which reloads the details through ElementSelectionChanged.
    ''' </summary>
    Private Sub LayerElementChanged(sender As Object, e As EventArgs)
        If refreshingSelection OrElse layerElementCombo.SelectedValue Is Nothing Then Return
        Dim selectedId = CStr(layerElementCombo.SelectedValue)
        For Each row As DataGridViewRow In elementsGrid.Rows
            If String.Equals(TryCast(row.Tag, String), selectedId, StringComparison.Ordinal) Then
                elementsGrid.ClearSelection()
                row.Selected = True
                elementsGrid.CurrentCell = row.Cells(0)
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes one edited cell into the element found by the row's Tag Id. Numeric columns reach
    ''' here only after NumericCellValidating has cancelled unparseable edits. Changing the kind to
    ''' Curb also switches off the reverse slope, and renaming rebuilds the layer combo captions.
    ''' </summary>
    Private Sub ElementsChanged(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 OrElse e.RowIndex >= elementsGrid.Rows.Count Then Return
        Dim row = elementsGrid.Rows(e.RowIndex)
        Dim rowId = TryCast(row.Tag, String)
        Dim element = workingParameters.Elements.FirstOrDefault(Function(item) item.Id = rowId)
        If element Is Nothing Then Return

        Select Case elementsGrid.Columns(e.ColumnIndex).Name
            Case "Enabled" : element.Enabled = CBool(If(row.Cells(e.ColumnIndex).Value, False))
            Case "Side" : element.Side = CType(row.Cells(e.ColumnIndex).Value, BridgeDeckSide)
            Case "Kind"
                element.Kind = CType(row.Cells(e.ColumnIndex).Value, BridgeDeckElementKind)
                If element.Kind = BridgeDeckElementKind.Curb Then element.ReverseSlopeEnabled = False
            Case "ElementName"
                element.Name = CStr(If(row.Cells(e.ColumnIndex).Value, String.Empty))
                RefreshLayerElementChoices(element.Id)
            Case "Width" : element.Width = ParseCellDouble(row.Cells(e.ColumnIndex).Value, "Ширина элемента")
            Case "Slope" : element.SlopePermille = ParseCellDouble(row.Cells(e.ColumnIndex).Value, "Уклон элемента")
            Case "CurbHeight" : element.CurbHeight = ParseCellDouble(row.Cells(e.ColumnIndex).Value, "Высота скачка")
        End Select

        ' Only the element shown in the reverse slope panel needs the panel refreshed, for
        ' instance after a kind change to Curb disables it.
        If ReferenceEquals(element, SelectedElement()) Then RefreshReverseSlopeControls(element)
        UpdatePreview()
    End Sub

    ''' <summary>
    ''' Edits the tagged point object in place; rows are not re-sorted until the next
    ''' RefreshSelectedDetails.
    ''' </summary>
    Private Sub WidthsChanged(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 OrElse e.RowIndex >= widthsGrid.Rows.Count Then Return
        Dim point = TryCast(widthsGrid.Rows(e.RowIndex).Tag, BridgeDeckWidthPoint)
        If point Is Nothing Then Return
        Select Case widthsGrid.Columns(e.ColumnIndex).Name
            Case "Station" : point.Station = ParseCellDouble(widthsGrid.Rows(e.RowIndex).Cells(e.ColumnIndex).Value, "Пикет уширения")
            Case "Width" : point.Width = ParseCellDouble(widthsGrid.Rows(e.RowIndex).Cells(e.ColumnIndex).Value, "Ширина уширения")
        End Select
        UpdatePreview()
    End Sub

    ''' <summary>
    ''' Layers belong to the selected element, so a row is mapped through that element's layer list
    ''' by Id. Marking a layer as leveling forces its thickness to 0 and rebuilds the grids so the 0
    ''' shows.
    ''' </summary>
    Private Sub LayersChanged(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 OrElse e.RowIndex >= layersGrid.Rows.Count Then Return
        Dim element = SelectedElement()
        If element Is Nothing Then Return
        Dim rowId = TryCast(layersGrid.Rows(e.RowIndex).Tag, String)
        Dim layer = element.Layers.FirstOrDefault(Function(item) item.Id = rowId)
        If layer Is Nothing Then Return
        Select Case layersGrid.Columns(e.ColumnIndex).Name
            Case "LayerName" : layer.Name = CStr(If(layersGrid.Rows(e.RowIndex).Cells(e.ColumnIndex).Value, String.Empty))
            Case "Thickness" : layer.Thickness = ParseCellDouble(layersGrid.Rows(e.RowIndex).Cells(e.ColumnIndex).Value, "Толщина слоя")
            Case "IsLeveling"
                layer.IsLeveling = CBool(If(layersGrid.Rows(e.RowIndex).Cells(e.ColumnIndex).Value, False))
                If layer.IsLeveling Then layer.Thickness = 0.0R
                RefreshSelectedDetails()
        End Select
    End Sub

    ''' <summary>
    ''' Inserts after the selected row, or appends when none is selected, and copies the selected
    ''' element's side. For example, with row 2 selected the new element goes to index 3 and
    ''' RefreshElements(3) selects it.
    ''' </summary>
    Private Sub AddElement(sender As Object, e As EventArgs)
        Dim insertIndex = If(elementsGrid.SelectedRows.Count = 0, workingParameters.Elements.Count, elementsGrid.SelectedRows(0).Index + 1)
        Dim source = SelectedElement()
        Dim side = If(source Is Nothing, BridgeDeckSide.Left, source.Side)
        Dim element As New BridgeDeckElement() With {.Enabled = True, .Side = side, .Kind = BridgeDeckElementKind.Custom, .Name = "Новый элемент", .Width = 1.0R}
        workingParameters.Elements.Insert(insertIndex, element)
        RefreshElements(insertIndex)
    End Sub

    ''' <summary>
    ''' Selects the row before the removed one; removing index 0 selects the new first row, if any
    ''' remain.
    ''' </summary>
    Private Sub RemoveElement(sender As Object, e As EventArgs)
        Dim element = SelectedElement()
        If element Is Nothing Then Return
        Dim index = workingParameters.Elements.IndexOf(element)
        workingParameters.Elements.Remove(element)
        RefreshElements(Math.Max(0, index - 1))
    End Sub

    ''' <summary>
    ''' Skips over elements of the other side, so order changes only among elements of the same
    ''' side. For example, [L0, R1, L2] with L2 moved up checks index 1 (right side), then index 0,
    ''' and gives [L2, L0, R1]. With no same-side neighbour in that direction, nothing changes.
    ''' </summary>
    Private Sub MoveElement(direction As Integer)
        Dim element = SelectedElement()
        If element Is Nothing Then Return
        Dim oldIndex = workingParameters.Elements.IndexOf(element)
        Dim newIndex = oldIndex + direction
        While newIndex >= 0 AndAlso newIndex < workingParameters.Elements.Count AndAlso workingParameters.Elements(newIndex).Side <> element.Side
            newIndex += direction
        End While
        If newIndex < 0 OrElse newIndex >= workingParameters.Elements.Count Then Return
        workingParameters.Elements.RemoveAt(oldIndex)
        workingParameters.Elements.Insert(newIndex, element)
        RefreshElements(newIndex)
    End Sub

    ''' <summary>
    ''' Empties the list without confirmation; RefreshElements then clears every grid and disables
    ''' the reverse slope panel.
    ''' </summary>
    Private Sub ClearElements(sender As Object, e As EventArgs)
        workingParameters.Elements.Clear()
        RefreshElements()
    End Sub

    ''' <summary>
    ''' Places the new point 1 m beyond the last station, or at the start station for the first
    ''' point, with the element's current width. For example, points at 100 and 120 give a new point
    ''' at 121.
    ''' </summary>
    Private Sub AddWidthPoint(sender As Object, e As EventArgs)
        Dim element = SelectedElement()
        If element Is Nothing Then Return
        Dim station = If(element.Widths.Count <> 0, element.Widths.Max(Function(point) point.Station) + 1.0R, workingParameters.StartStation)
        element.Widths.Add(New BridgeDeckWidthPoint(station, element.Width))
        RefreshSelectedDetails()
    End Sub

    ''' <summary>
    ''' Removes the tagged point by reference from the selected element.
    ''' </summary>
    Private Sub RemoveWidthPoint(sender As Object, e As EventArgs)
        Dim element = SelectedElement()
        If element Is Nothing OrElse widthsGrid.SelectedRows.Count = 0 Then Return
        Dim point = TryCast(widthsGrid.SelectedRows(0).Tag, BridgeDeckWidthPoint)
        element.Widths.Remove(point)
        RefreshSelectedDetails()
    End Sub

    ''' <summary>
    ''' New layers start at 0.05 m thickness and are appended after the existing ones.
    ''' </summary>
    Private Sub AddLayer(sender As Object, e As EventArgs)
        Dim element = SelectedElement()
        If element Is Nothing Then Return
        element.Layers.Add(New BridgeDeckLayer() With {.Name = "Новый слой", .Thickness = 0.05R})
        RefreshSelectedDetails()
    End Sub

    ''' <summary>
    ''' Removes by Id, so every layer carrying the selected row's Id goes.
    ''' </summary>
    Private Sub RemoveLayer(sender As Object, e As EventArgs)
        Dim element = SelectedElement()
        If element Is Nothing OrElse layersGrid.SelectedRows.Count = 0 Then Return
        Dim selectedId = TryCast(layersGrid.SelectedRows(0).Tag, String)
        element.Layers.RemoveAll(Function(layer) layer.Id = selectedId)
        RefreshSelectedDetails()
    End Sub

    ''' <summary>
    ''' Moves the selected layer one place, ignoring moves past either end. After the grid is
    ''' rebuilt, the moved row is selected again so repeated clicks keep moving the same layer.
    ''' </summary>
    Private Sub MoveLayer(direction As Integer)
        Dim element = SelectedElement()
        If element Is Nothing OrElse layersGrid.SelectedRows.Count = 0 Then Return
        Dim selectedId = TryCast(layersGrid.SelectedRows(0).Tag, String)
        Dim index = element.Layers.FindIndex(Function(item) item.Id = selectedId)
        Dim newIndex = index + direction
        If index < 0 OrElse newIndex < 0 OrElse newIndex >= element.Layers.Count Then Return
        Dim layer = element.Layers(index)
        element.Layers.RemoveAt(index)
        element.Layers.Insert(newIndex, layer)
        RefreshSelectedDetails()
        layersGrid.Rows(newIndex).Selected = True
    End Sub

    ''' <summary>
    ''' Commits grid and header values first so the file matches the screen, then reloads the names
    ''' so a newly saved scheme appears in the list. Parse and library errors are shown as warnings,
    ''' and the dialog stays open.
    ''' </summary>
    Private Sub SaveScheme(sender As Object, e As EventArgs)
        Try
            CaptureVisibleGridValues()
            CaptureHeader()
            BridgeDeckSchemeLibrary.Save(libraryDirectory, schemeName.Text, workingParameters)
            LoadSchemeNames()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' The loaded scheme replaces the geometry and header, but each element keeps the layers of the
    ''' current element with the same Id; elements with no match get an empty layer list. The clip
    ''' contour is copied point by point from the current state, so loading a scheme never changes
    ''' it. Layers come from the clone, so they share nothing with the replaced working copy.
    ''' </summary>
    Private Sub LoadScheme(sender As Object, e As EventArgs)
        Try
            Dim currentState = BridgeDeckParametersStore.Clone(workingParameters)
            Dim loadedState = BridgeDeckSchemeLibrary.Load(libraryDirectory, schemeName.Text)
            For Each element In loadedState.Elements
                Dim currentElement = currentState.Elements.FirstOrDefault(Function(candidate) String.Equals(candidate.Id, element.Id, StringComparison.Ordinal))
                element.Layers = If(currentElement Is Nothing, New List(Of BridgeDeckLayer)(), currentElement.Layers)
            Next
            workingParameters = loadedState
            workingParameters.ClipContour = currentState.ClipContour.Select(Function(point) New BridgeDeckPlanPoint(point.X, point.Y)).ToList()
            LoadParameters()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Assigning DataSource changes the combo's text, so the typed or selected name is read first
    ''' and restored afterwards.
    ''' </summary>
    Private Sub LoadSchemeNames()
        Dim current = schemeName.Text
        schemeName.DataSource = BridgeDeckSchemeLibrary.GetNames(libraryDirectory)
        schemeName.Text = current
    End Sub

    ''' <summary>
    ''' Order: commit grid values, read the header, run BridgeDeckGeometry.ValidateForBuild, then
    ''' refuse an elevation source that is itself a bridge deck surface. Only after every check
    ''' passes is the clone published and OK set. Any exception keeps the dialog open with a
    ''' warning.
    ''' </summary>
    Private Sub AcceptDialog(buildLayersValue As Boolean)
        Try
            CaptureVisibleGridValues()
            CaptureHeader()
            BridgeDeckGeometry.ValidateForBuild(workingParameters)
            If workingParameters.ElevationSource = BridgeDeckElevationSource.RoadSurface AndAlso
               BridgeDeckBuilder.IsSurfaceReference(workingParameters.SurfaceReference) Then
                Throw New ArgumentException("Поверхность мостового полотна нельзя использовать как источник собственных отметок.")
            End If
            Parameters = BridgeDeckParametersStore.Clone(workingParameters)
            BuildLayers = False
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the header controls into workingParameters. The surface reference is kept only for the
    ''' road surface source and cleared otherwise, so a stale surface never survives a switch to the
    ''' profile.
    ''' </summary>
    Private Sub CaptureHeader(Optional captureName As Boolean = True)
        If captureName Then workingParameters.Name = schemeName.Text.Trim()
        workingParameters.AlignmentReference = (If(alignmentCombo.SelectedItem, String.Empty)).ToString().Trim()
        workingParameters.StartStation = CDbl(startStation.Value)
        workingParameters.EndStation = CDbl(endStation.Value)
        workingParameters.ElevationSource = CType(If(sourceCombo.SelectedIndex = 1, 1, 0), BridgeDeckElevationSource)
        workingParameters.SurfaceReference = If(workingParameters.ElevationSource = BridgeDeckElevationSource.RoadSurface,
                                                SelectedSurfaceReference,
                                                String.Empty)
    End Sub

    ''' <summary>
    ''' EndEdit first commits any cell still being edited, so unfinished typing is not lost. Every
    ''' element row is then rewritten from its cells. The width and layer grids belong only to the
    ''' selected element, so they are read only when one is selected. ParseCellDouble throws
    ''' ArgumentException for a bad value, which the callers turn into a message or let propagate.
    ''' </summary>
    Private Sub CaptureVisibleGridValues()
        elementsGrid.EndEdit()
        widthsGrid.EndEdit()
        layersGrid.EndEdit()
        CaptureReverseSlopeValues()
        For Each row As DataGridViewRow In elementsGrid.Rows
            Dim rowId = TryCast(row.Tag, String)
            Dim element = workingParameters.Elements.FirstOrDefault(Function(item) item.Id = rowId)
            If element Is Nothing Then Continue For
            element.Enabled = CBool(If(row.Cells("Enabled").Value, False))
            element.Side = CType(row.Cells("Side").Value, BridgeDeckSide)
            element.Kind = CType(row.Cells("Kind").Value, BridgeDeckElementKind)
            element.Name = CStr(If(row.Cells("ElementName").Value, String.Empty))
            element.Width = ParseCellDouble(row.Cells("Width").Value, "Ширина элемента")
            element.SlopePermille = ParseCellDouble(row.Cells("Slope").Value, "Уклон элемента")
            element.CurbHeight = ParseCellDouble(row.Cells("CurbHeight").Value, "Высота скачка")
        Next

        Dim selected = SelectedElement()
        If selected Is Nothing Then Return
        For Each row As DataGridViewRow In widthsGrid.Rows
            Dim point = TryCast(row.Tag, BridgeDeckWidthPoint)
            If point Is Nothing Then Continue For
            point.Station = ParseCellDouble(row.Cells("Station").Value, "Пикет уширения")
            point.Width = ParseCellDouble(row.Cells("Width").Value, "Ширина уширения")
        Next
        For Each row As DataGridViewRow In layersGrid.Rows
            Dim rowId = TryCast(row.Tag, String)
            Dim layer = selected.Layers.FirstOrDefault(Function(item) item.Id = rowId)
            If layer Is Nothing Then Continue For
            layer.Name = CStr(If(row.Cells("LayerName").Value, String.Empty))
            layer.IsLeveling = CBool(If(row.Cells("IsLeveling").Value, False))
            ' A leveling layer always stores zero thickness, whatever its cell shows.
            layer.Thickness = If(layer.IsLeveling, 0.0R, ParseCellDouble(row.Cells("Thickness").Value, "Толщина слоя"))
        Next
    End Sub

    ''' <summary>
    ''' Fills the reverse slope controls under the guard so their change handlers ignore these
    ''' assignments. With no element, everything is cleared and disabled. Curb elements show their
    ''' values but cannot enable the reverse slope, and the width and slope boxes are usable only
    ''' while it is enabled.
    ''' </summary>
    Private Sub RefreshReverseSlopeControls(element As BridgeDeckElement)
        refreshingReverseSlope = True
        Try
            reverseSlopeElementId = If(element Is Nothing, Nothing, element.Id)
            reverseSlopeElementCaption.Text = If(element Is Nothing, "Элемент не выбран", element.Name & " · " & SideCaption(element.Side))
            If element Is Nothing Then
                reverseSlopeEnabled.Checked = False
                reverseSlopeWidth.Text = String.Empty
                reverseSlopePermille.Text = String.Empty
                reverseSlopeEnabled.Enabled = False
                reverseSlopeWidth.Enabled = False
                reverseSlopePermille.Enabled = False
                Return
            End If
            Dim canUseReverseSlope = element.Kind <> BridgeDeckElementKind.Curb
            reverseSlopeEnabled.Enabled = canUseReverseSlope
            reverseSlopeEnabled.Checked = canUseReverseSlope AndAlso element.ReverseSlopeEnabled
            reverseSlopeWidth.Text = FormatNumber(element.ReverseSlopeWidth)
            reverseSlopePermille.Text = FormatNumber(element.ReverseSlopePermille)
            reverseSlopeWidth.Enabled = canUseReverseSlope AndAlso element.ReverseSlopeEnabled
            reverseSlopePermille.Enabled = canUseReverseSlope AndAlso element.ReverseSlopeEnabled
        Finally
            refreshingReverseSlope = False
        End Try
    End Sub

    ''' <summary>
    ''' Applies the checkbox to the element shown in the panel, ignoring curbs. It also enables or
    ''' disables the width and slope boxes to match.
    ''' </summary>
    Private Sub ReverseSlopeEnabledChanged(sender As Object, e As EventArgs)
        If refreshingReverseSlope Then Return
        Dim element = workingParameters.Elements.FirstOrDefault(
            Function(item) String.Equals(item.Id, reverseSlopeElementId, StringComparison.Ordinal))
        If element Is Nothing OrElse element.Kind = BridgeDeckElementKind.Curb Then Return
        element.ReverseSlopeEnabled = reverseSlopeEnabled.Checked
        reverseSlopeWidth.Enabled = element.ReverseSlopeEnabled
        reverseSlopePermille.Enabled = element.ReverseSlopeEnabled
        UpdatePreview()
    End Sub

    ''' <summary>
    ''' Writes only values that parse as finite numbers, so partial input such as a lone minus sign
    ''' leaves the stored value unchanged until it becomes a number.
    ''' </summary>
    Private Sub ReverseSlopeValueChanged(sender As Object, e As EventArgs)
        If refreshingReverseSlope Then Return
        Dim element = workingParameters.Elements.FirstOrDefault(
            Function(item) String.Equals(item.Id, reverseSlopeElementId, StringComparison.Ordinal))
        If element Is Nothing Then Return
        Dim parsed As Double
        If ReferenceEquals(sender, reverseSlopeWidth) AndAlso TryParseFinite(reverseSlopeWidth.Text, parsed) Then
            element.ReverseSlopeWidth = parsed
        ElseIf ReferenceEquals(sender, reverseSlopePermille) AndAlso TryParseFinite(reverseSlopePermille.Text, parsed) Then
            element.ReverseSlopePermille = parsed
        End If
        UpdatePreview()
    End Sub

    ''' <summary>
    ''' Hands the live working copy, the selected element Id and the station to the preview; an
    ''' empty Id means no element is highlighted.
    ''' </summary>
    Private Sub UpdatePreview()
        sectionPreview.Parameters = workingParameters
        sectionPreview.SelectedElementId = If(SelectedElement() Is Nothing, String.Empty, SelectedElement().Id)
        sectionPreview.Station = CDbl(previewStation.Value)
    End Sub

    ''' <summary>
    ''' Changes only the preview station; parameters and selection stay as they are.
    ''' </summary>
    Private Sub PreviewStationChanged(sender As Object, e As EventArgs)
        sectionPreview.Station = CDbl(previewStation.Value)
    End Sub

    ''' <summary>
    ''' An unbound or unselected combo yields an empty string, never Nothing.
    ''' </summary>
    Private Function CurrentSubobjectId() As String
        Return If(subobjectCombo.SelectedValue, String.Empty).ToString()
    End Function

    Private Function CurrentStructureId() As String
        Return If(structureCombo.SelectedValue, String.Empty).ToString()
    End Function

    ''' <summary>
    ''' Ignored while the host rebinds choices or before the dialog is shown; otherwise the dialog
    ''' closes with a switch request for the new subobject and no structure.
    ''' </summary>
    Private Sub TargetSubobjectChanged(sender As Object, e As EventArgs)
        If bindingTargetChoices OrElse Not Visible Then Return
        PublishTargetRequest(BridgeDeckDialogRequest.SwitchSubobject, CurrentSubobjectId(), String.Empty)
    End Sub

    ''' <summary>
    ''' Sends the current subobject together with the newly chosen structure, so the host gets both
    ''' target ids.
    ''' </summary>
    Private Sub TargetStructureChanged(sender As Object, e As EventArgs)
        If bindingTargetChoices OrElse Not Visible Then Return
        PublishTargetRequest(BridgeDeckDialogRequest.SwitchStructure,
                             CurrentSubobjectId(),
                             CurrentStructureId())
    End Sub

    ''' <summary>
    ''' Same sequence as RequestAction: commit edits, read the header, snapshot the draft, record
    ''' the request and target ids, then close with Retry.
    ''' </summary>
    Private Sub PublishTargetRequest(requestValue As BridgeDeckDialogRequest, subobjectId As String, structureId As String)
        CaptureVisibleGridValues()
        CaptureHeader()
        draftValue = BridgeDeckParametersStore.Clone(workingParameters)
        dialogRequest = requestValue
        requestedSubobject = subobjectId
        requestedStructure = structureId
        DialogResult = DialogResult.Retry
        Close()
    End Sub

    ''' <summary>
    ''' Cancelling keeps focus in the box, and the tooltip shows for 2.5 seconds under it.
    ''' </summary>
    Private Sub ReverseSlopeNumericValidating(sender As Object, e As System.ComponentModel.CancelEventArgs)
        Dim parsed As Double
        If Not TryParseFinite(DirectCast(sender, TextBox).Text, parsed) Then
            e.Cancel = True
            helpToolTip.Show("Введите конечное числовое значение.", DirectCast(sender, Control), 0, DirectCast(sender, Control).Height, 2500)
        End If
    End Sub

    ''' <summary>
    ''' Reads the reverse slope controls into the element they show, keeping curbs off. It throws
    ''' through ParseCellDouble if either box holds a non-numeric value.
    ''' </summary>
    Private Sub CaptureReverseSlopeValues()
        Dim element = workingParameters.Elements.FirstOrDefault(
            Function(item) String.Equals(item.Id, reverseSlopeElementId, StringComparison.Ordinal))
        If element Is Nothing Then Return
        element.ReverseSlopeEnabled = reverseSlopeEnabled.Checked AndAlso element.Kind <> BridgeDeckElementKind.Curb
        element.ReverseSlopeWidth = ParseCellDouble(reverseSlopeWidth.Text, "Ширина обратного уклона")
        element.ReverseSlopePermille = ParseCellDouble(reverseSlopePermille.Text, "Обратный уклон")
    End Sub

    ''' <summary>
    ''' Double.TryParse accepts the culture's NaN and infinity symbols, so those are rejected here
    ''' explicitly.
    ''' </summary>
    Private Shared Function TryParseFinite(value As String, ByRef parsed As Double) As Boolean
        Return Double.TryParse(value, NumberStyles.Float, CultureInfo.CurrentCulture, parsed) AndAlso
               Not Double.IsNaN(parsed) AndAlso Not Double.IsInfinity(parsed)
    End Function

    ''' <summary>
    ''' Checks only the numeric columns of the three grids. Unparseable or non-finite input cancels
    ''' the edit, restoring the cell's previous value before CellValueChanged can reach
    ''' ParseCellDouble.
    ''' </summary>
    Private Sub NumericCellValidating(sender As Object, e As DataGridViewCellValidatingEventArgs)
        Dim grid = DirectCast(sender, DataGridView)
        Dim columnName = grid.Columns(e.ColumnIndex).Name
        Dim required = (grid Is elementsGrid AndAlso New String() {"Width", "Slope", "CurbHeight"}.Contains(columnName)) OrElse
                       (grid Is widthsGrid AndAlso New String() {"Station", "Width"}.Contains(columnName)) OrElse
                       (grid Is layersGrid AndAlso columnName = "Thickness")
        If Not required Then Return
        Dim parsed As Double
        If Not Double.TryParse(CStr(e.FormattedValue), NumberStyles.Float, CultureInfo.CurrentCulture, parsed) OrElse
           Double.IsNaN(parsed) OrElse Double.IsInfinity(parsed) Then
            grid.CancelEdit()
            grid.Rows(e.RowIndex).ErrorText = String.Empty
        Else
            grid.Rows(e.RowIndex).ErrorText = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' With no items, the value is kept as plain text so SelectedSurfaceReference still returns it.
    ''' With items, the value is matched by bound value and the text is set only when nothing
    ''' matched.
    ''' </summary>
    Private Sub SelectSurface(value As String)
        If surfaceCombo.Items.Count = 0 Then
            surfaceCombo.Text = value
            Return
        End If
        If value IsNot Nothing Then surfaceCombo.SelectedValue = value
        If surfaceCombo.SelectedIndex < 0 Then surfaceCombo.Text = value
    End Sub

    ''' <summary>
    ''' Compares as Double before converting, so the Decimal constructor never receives an
    ''' out-of-range value; for example, 2E7 returns the maximum of 10,000,000.
    ''' </summary>
    Private Shared Function ClampDecimal(value As Double, minimum As Decimal, maximum As Decimal) As Decimal
        If value < CDbl(minimum) Then Return minimum
        If value > CDbl(maximum) Then Return maximum
        Return New Decimal(value)
    End Function

    ''' <summary>
    ''' The round-trip format keeps full precision, and the current culture's decimal separator
    ''' matches ParseCellDouble, so for example 0.1 shows with the local separator and parses back
    ''' to the same Double.
    ''' </summary>
    Private Shared Function FormatNumber(value As Double) As String
        Return value.ToString("R", CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' A Nothing cell becomes an empty string and fails to parse; NaN and infinity are also
    ''' rejected. The thrown message starts with the caption so the user can tell which field
    ''' failed.
    ''' </summary>
    Private Shared Function ParseCellDouble(value As Object, caption As String) As Double
        Dim parsed As Double
        If Not Double.TryParse(CStr(value), NumberStyles.Float, CultureInfo.CurrentCulture, parsed) OrElse
           Double.IsNaN(parsed) OrElse Double.IsInfinity(parsed) Then
            Throw New ArgumentException(caption & ": введите конечное числовое значение.")
        End If
        Return parsed
    End Function

    ''' <summary>
    ''' Values are boxed BridgeDeckSide members matching the Side column's ValueType.
    ''' </summary>
    Private Shared Function SideChoices() As List(Of DeckEnumChoice)
        Return New List(Of DeckEnumChoice) From {
            New DeckEnumChoice("Лево", BridgeDeckSide.Left),
            New DeckEnumChoice("Право", BridgeDeckSide.Right)
        }
    End Function

    ''' <summary>
    ''' Values are boxed BridgeDeckElementKind members matching the Kind column's ValueType; Curb is
    ''' the kind that disables the reverse slope.
    ''' </summary>
    Private Shared Function KindChoices() As List(Of DeckEnumChoice)
        Return New List(Of DeckEnumChoice) From {
            New DeckEnumChoice("Разделительная", BridgeDeckElementKind.Median),
            New DeckEnumChoice("Полоса безопасности", BridgeDeckElementKind.Safety),
            New DeckEnumChoice("Полоса движения", BridgeDeckElementKind.Lane),
            New DeckEnumChoice("Тротуар", BridgeDeckElementKind.Sidewalk),
            New DeckEnumChoice("Бортовой камень", BridgeDeckElementKind.Curb),
            New DeckEnumChoice("Произвольный", BridgeDeckElementKind.Custom)
        }
    End Function

    ''' <summary>
    ''' Any side other than Left gets the right-side caption.
    ''' </summary>
    Private Shared Function SideCaption(side As BridgeDeckSide) As String
        Return If(side = BridgeDeckSide.Left, "Лево", "Право")
    End Function

    ''' <summary>
    ''' Row item for the enum combo columns, bound through the Caption and Value property names set
    ''' as DisplayMember and ValueMember.
    ''' </summary>
    Private NotInheritable Class DeckEnumChoice
        Public Sub New(caption As String, value As Object)
            Me.Caption = caption
            Me.Value = value
        End Sub

        Public ReadOnly Property Caption As String
        Public ReadOnly Property Value As Object
    End Class

    ''' <summary>
    ''' Row item for layerElementCombo, bound through the Id and Caption property names; Id is what
    ''' LayerElementChanged matches against the element grid's row tags.
    ''' </summary>
    Private NotInheritable Class ElementChoice
        Public Sub New(id As String, caption As String)
            Me.Id = id
            Me.Caption = caption
        End Sub

        Public ReadOnly Property Id As String
        Public ReadOnly Property Caption As String
    End Class

End Class
