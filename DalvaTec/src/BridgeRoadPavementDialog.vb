' Edits bridge road pavement layers on working copies of the deck parameters and, in zone mode, of
' the superstructure parameters. The first constructor puts the dialog in element mode, where
' layers belong to deck elements; the other two use zone mode, where layers belong to zones, each
' tied to a side region bounded by an inner and outer element. The element combo picks the element
' or zone: RefreshElementChoices rebinds it, RefreshZoneEditor fills the zone controls, and
' CaptureLayers with CaptureZoneEditorCore writes control values back, with binding flags muting
' change handlers meanwhile. The dialog closes with OK after validation, copying results into
' Parameters and SuperstructureParameters, or with Retry after storing drafts and a request the
' host must act on before reopening.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Globalization
Imports System.Linq
Imports System.Windows.Forms

Public Partial Class BridgeRoadPavementDialog

    ''' <summary>
    ''' Shared styling helper for every control built here; it is disposed together with the tooltip
    ''' in the Disposed handler added by InitializeDialog.
    ''' </summary>
    Private ReadOnly modernStyle As New BridgeModernDialogStyle()
    ''' <summary>
    ''' Rows given by SetBeamThicknessRows; while this list is empty the primary button is disabled
    ''' and AcceptDialog refuses to run.
    ''' </summary>
    Private ReadOnly beamThicknessRows As New List(Of BridgeBeamThicknessRow)()
    ''' <summary>
    ''' Set only by the three-argument constructor and passed as-is to the scheme library calls,
    ''' which exist only in zone mode.
    ''' </summary>
    Private ReadOnly libraryDirectory As String
    ''' <summary>
    ''' The deck parameters being edited, taken from BridgeDeckParametersStore.Clone of the caller's
    ''' value, so edits reach callers only through Parameters or DraftParameters.
    ''' </summary>
    Private workingParameters As BridgeDeckParameters
    Private workingSuperstructure As BridgeSuperstructureParameters
    ''' <summary>
    ''' True only for the two- and three-argument constructors; it chooses the zone card over the
    ''' element card, the larger scope row, the library toolbar and every zone branch below.
    ''' </summary>
    Private ReadOnly useSuperstructureEditor As Boolean
    ''' <summary>
    ''' True while RefreshZoneEditor fills the zone controls, so the change handlers and
    ''' CaptureZoneEditorCore do not write half-bound values back into the zone.
    ''' </summary>
    Private bindingZone As Boolean
    ''' <summary>
    ''' True while RefreshElementChoices rebinds elementCombo, so ElementChanged does not capture or
    ''' refresh in the middle of the rebind.
    ''' </summary>
    Private bindingElementChoices As Boolean
    ''' <summary>
    ''' Id of the zone whose values the editor shows. EditedZone prefers it over the combo
    ''' selection, so a capture made after the combo has moved still writes into the zone the user
    ''' was editing.
    ''' </summary>
    Private editingZoneId As String = String.Empty
    ''' <summary>
    ''' Name typed in zoneNameBox, held back from the zone until a capture runs with commitName
    ''' True.
    ''' </summary>
    Private pendingZoneName As String = String.Empty
    ''' <summary>
    ''' Set only by typing in zoneNameBox; AddZone uses it to decide whether the typed name belongs
    ''' to the new zone.
    ''' </summary>
    Private pendingZoneNameChanged As Boolean
    ''' <summary>
    ''' Footer button named PrimaryActionButton; SetBeamThicknessRows enables it only when beam rows
    ''' exist.
    ''' </summary>
    Private primaryButton As Button
    ''' <summary>
    ''' True while SetSubobjectChoices or SetStructureChoices rebinds its combo, so the rebind does
    ''' not look like a user switch and close the dialog.
    ''' </summary>
    Private bindingTargetChoices As Boolean
    ''' <summary>
    ''' The host reads these after a Retry close to learn what the user asked for; the drafts hold
    ''' the edited state at that moment.
    ''' </summary>
    Private dialogRequest As BridgeDeckDialogRequest
    Private draftValue As BridgeDeckParameters
    Private draftSuperstructureValue As BridgeSuperstructureParameters
    Private requestedSubobject As String = String.Empty
    Private requestedStructure As String = String.Empty

    ''' <summary>
    ''' Assigned only by AcceptDialog, just before the dialog closes with OK.
    ''' </summary>
    Public Property Parameters As BridgeDeckParameters
    Public Property SuperstructureParameters As BridgeSuperstructureParameters
    ''' <summary>
    ''' AcceptDialog sets this to True on success.
    ''' </summary>
    Public Property BuildLayers As Boolean = True

    Public ReadOnly Property Request As BridgeDeckDialogRequest
        Get
            Return dialogRequest
        End Get
    End Property

    Public ReadOnly Property DraftParameters As BridgeDeckParameters
        Get
            Return draftValue
        End Get
    End Property

    Public ReadOnly Property DraftSuperstructureParameters As BridgeSuperstructureParameters
        Get
            Return draftSuperstructureValue
        End Get
    End Property

    ''' <summary>
    ''' Filled only by PublishTargetRequest; a plan request leaves the previous values in place.
    ''' </summary>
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

    ''' <summary>
    ''' In element mode this is an element id, in zone mode a zone id; with nothing selected it is
    ''' an empty string.
    ''' </summary>
    Public ReadOnly Property SelectedZoneId As String
        Get
            Return CStr(If(elementCombo.SelectedValue, String.Empty))
        End Get
    End Property

    ''' <summary>
    ''' A blank id is ignored and the current selection is kept.
    ''' </summary>
    Public Sub SetSelectedZoneId(ByVal value As String)
        If Not String.IsNullOrWhiteSpace(value) Then
            elementCombo.SelectedValue = value
        End If
    End Sub

    ''' <summary>
    ''' Element mode: the superstructure is built from the legacy deck parameters but gets no
    ''' editor, there is no scheme library and LoadSchemeNames is not called.
    ''' </summary>
    Public Sub New(ByVal parameters As BridgeDeckParameters)
        ' A missing argument is replaced by default deck parameters, so workingParameters is never
        ' Nothing.
        workingParameters = BridgeDeckParametersStore.Clone(If(parameters, BridgeDeckParameters.CreateDefault()))
        ' Created after workingParameters so it is derived from the copy the dialog works on.
        workingSuperstructure = BridgeSuperstructureParameters.CreateFromLegacy(workingParameters)
        ' InitializeDialog must run before RefreshElementChoices, because the refresh binds combos
        ' and the grid configured there.
        InitializeDialog()
        RefreshElementChoices()
    End Sub

    ''' <summary>
    ''' Zone mode with an empty library directory.
    ''' </summary>
    Public Sub New(ByVal parameters As BridgeDeckParameters, ByVal superstructure As BridgeSuperstructureParameters)
        Me.New(parameters, superstructure, String.Empty)
    End Sub

    ''' <summary>
    ''' The fields read by InitializeDialog (libraryDirectory, useSuperstructureEditor) are assigned
    ''' first, because the layout depends on them.
    ''' </summary>
    Public Sub New(ByVal parameters As BridgeDeckParameters, ByVal superstructure As BridgeSuperstructureParameters, ByVal schemesDirectory As String)
        libraryDirectory = schemesDirectory
        workingParameters = BridgeDeckParametersStore.Clone(If(parameters, BridgeDeckParameters.CreateDefault()))
        ' A missing superstructure is derived from the working deck parameters, not from the raw
        ' argument.
        workingSuperstructure = BridgeSuperstructureParametersStore.Clone(If(
            superstructure, BridgeSuperstructureParameters.CreateFromLegacy(workingParameters)))
        useSuperstructureEditor = True
        InitializeDialog()
        RefreshElementChoices()
        ' Called last, after the toolbar with schemeName exists.
        LoadSchemeNames()
    End Sub

    ''' <summary>
    ''' Replaces both the kept rows and the grid rows with the given rows, sorted by span and then
    ''' row, so the table order does not depend on the caller's order.
    ''' </summary>
    Public Sub SetBeamThicknessRows(ByVal rows As IEnumerable(Of BridgeBeamThicknessRow))
        beamThicknessRows.Clear()
        beamThicknessGrid.Rows.Clear()

        If rows IsNot Nothing Then
            For Each item In rows.OrderBy(Function(value) value.Span).
                ThenBy(Function(value) value.Row)
                If item Is Nothing Then
                    Throw New ArgumentException("Строка толщины покрытия отсутствует.", NameOf(rows))
                End If

                ' A new row object is made from the item's span, row and total, and both the list
                ' and the grid get that object's values.
                Dim row As New BridgeBeamThicknessRow(item.Span, item.Row, item.TotalMillimeters)
                beamThicknessRows.Add(row)
                beamThicknessGrid.Rows.Add(
                    row.Span, row.RowCaption,
                    row.TotalMillimeters.ToString("0.###", CultureInfo.CurrentCulture))
            Next
        End If

        ' With no rows the primary button is disabled, matching the check at the start of
        ' AcceptDialog.
        If primaryButton IsNot Nothing Then
            primaryButton.Enabled = beamThicknessRows.Count > 0
        End If

        ' The empty-state label shares a panel with the grid and is docked to fill it;
        ' BringToFront puts it over the grid so the grid is hidden while empty.
        beamThicknessEmptyLabel.Visible = beamThicknessRows.Count = 0
        If beamThicknessEmptyLabel.Visible Then
            beamThicknessEmptyLabel.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Rebinds the subobject combo. The binding flag keeps TargetSubobjectChanged from treating the
    ''' rebind as a user switch, and Finally clears it even if binding throws.
    ''' </summary>
    Public Sub SetSubobjectChoices(ByVal choices As IEnumerable(Of BridgeDeckSubobjectChoice), ByVal selectedId As String)
        bindingTargetChoices = True
        Try
            subobjectCombo.DisplayMember = NameOf(BridgeDeckSubobjectChoice.DisplayName)
            subobjectCombo.ValueMember = NameOf(BridgeDeckSubobjectChoice.Id)
            ' A Nothing list binds as an empty list.
            subobjectCombo.DataSource = (If(
                choices, Enumerable.Empty(Of BridgeDeckSubobjectChoice)())).ToList()
            If Not String.IsNullOrWhiteSpace(selectedId) Then
                subobjectCombo.SelectedValue = selectedId
            End If
            ' When selectedId is blank or not in the list, the first item is selected.
            If subobjectCombo.SelectedIndex < 0 AndAlso
               subobjectCombo.Items.Count > 0 Then
                subobjectCombo.SelectedIndex = 0
            End If
        Finally
            bindingTargetChoices = False
        End Try
    End Sub

    ''' <summary>
    ''' Same binding as SetSubobjectChoices, except items marked IsNew are dropped before binding.
    ''' </summary>
    Public Sub SetStructureChoices(ByVal choices As IEnumerable(Of BridgeDeckStructureChoice), ByVal selectedId As String)
        bindingTargetChoices = True
        Try
            Dim items As List(Of BridgeDeckStructureChoice) = (If(
                choices, Enumerable.Empty(Of BridgeDeckStructureChoice)())).
                Where(Function(item) Not item.IsNew).
                ToList()
            structureCombo.DisplayMember = NameOf(BridgeDeckStructureChoice.DisplayName)
            structureCombo.ValueMember = NameOf(BridgeDeckStructureChoice.Id)
            structureCombo.DataSource = items
            If Not String.IsNullOrWhiteSpace(selectedId) Then
                structureCombo.SelectedValue = selectedId
            End If
            If structureCombo.SelectedIndex < 0 AndAlso
               structureCombo.Items.Count > 0 Then
                structureCombo.SelectedIndex = 0
            End If
        Finally
            bindingTargetChoices = False
        End Try
    End Sub

    ''' <summary>
    ''' Returns a copy of current in which each element takes its layer list from the edited element
    ''' with the same id; everything else comes from current. Both must hold the same set of
    ''' non-blank unique ids: current {A,B} with edited {B,A} merges, while edited {A,C} throws
    ''' InvalidOperationException. The result must pass BridgeDeckGeometry.ValidateForBuild.
    ''' </summary>
    Public Shared Function MergeLayers(ByVal current As BridgeDeckParameters,
                                       ByVal edited As BridgeDeckParameters) As BridgeDeckParameters
        If current Is Nothing Then Throw New ArgumentNullException(NameOf(current))
        If edited Is Nothing Then Throw New ArgumentNullException(NameOf(edited))

        Dim currentIds = GetUniqueElementIds(current, NameOf(current))
        Dim editedIds = GetUniqueElementIds(edited, NameOf(edited))
        ' GetUniqueElementIds has already ruled out duplicates, so equal counts plus set equality
        ' mean both sides have exactly the same ids, in any order.
        If currentIds.Count <> editedIds.Count OrElse
           Not New HashSet(Of String)(currentIds, StringComparer.Ordinal).SetEquals(editedIds) Then
            Throw New InvalidOperationException("Состав элементов полотна изменился. Откройте окно дорожной одежды заново.")
        End If

        ' Layers are read from a clone of edited, and the element list is indexed by id with
        ' ordinal comparison.
        Dim editedElements = BridgeDeckParametersStore.Clone(edited).Elements
        Dim layersById = editedElements.ToDictionary(Function(element) element.Id, StringComparer.Ordinal)
        Dim result = BridgeDeckParametersStore.Clone(current)
        For Each element In result.Elements
            ' The lookup cannot miss, because the id sets were shown to be equal above.
            element.Layers = layersById(element.Id).Layers
        Next
        ' The merged result is checked as a whole before it is returned.
        BridgeDeckGeometry.ValidateForBuild(result)
        Return result
    End Function

    ''' <summary>
    ''' Returns the element ids in list order. It throws when the list is missing, an element is
    ''' Nothing, an id is blank, or an id repeats; HashSet.Add returns False on a repeat.
    ''' parameterName tells which argument failed.
    ''' </summary>
    Private Shared Function GetUniqueElementIds(ByVal deckParameters As BridgeDeckParameters,
                                                ByVal parameterName As String) As List(Of String)
        If deckParameters.Elements Is Nothing Then
            Throw New InvalidOperationException("Список элементов полотна отсутствует.")
        End If

        Dim result As New List(Of String)()
        Dim uniqueIds As New HashSet(Of String)(StringComparer.Ordinal)
        For Each element In deckParameters.Elements
            If element Is Nothing OrElse
               String.IsNullOrWhiteSpace(element.Id) OrElse
               Not uniqueIds.Add(element.Id) Then
                Throw New InvalidOperationException(
                    "Идентификаторы элементов полотна должны быть непустыми и уникальными: " & parameterName & ".")
            End If
            result.Add(element.Id)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Styles the form and combos, binds the fixed enum choices, sets the numeric ranges and
    ''' tooltips, and builds a four-row layout: target card, scope card (zones or element), beam
    ''' table and layers. Only the handlers shared by both modes are attached here; the scope card
    ''' adds its own.
    ''' </summary>
    Private Sub InitializeDialog()
        Text = "Дорожная одежда"
        modernStyle.ConfigureForm(Me, New Size(980, 720), New Size(820, 600))

        modernStyle.ConfigureCombo(elementCombo, False)
        modernStyle.ConfigureCombo(sideCombo, False)
        modernStyle.ConfigureCombo(innerElementCombo, False)
        modernStyle.ConfigureCombo(outerElementCombo, False)
        modernStyle.ConfigureCombo(supportCombo, False)
        modernStyle.ConfigureCombo(slabCombo, False)
        modernStyle.ConfigureCombo(subobjectCombo, False)
        modernStyle.ConfigureCombo(structureCombo, False)
        sideCombo.DisplayMember = "Caption"
        sideCombo.ValueMember = "Value"
        ' EnumChoice items make SelectedValue the enum value itself, which CaptureZoneEditorCore
        ' and ZoneSideChanged cast back with CType.
        sideCombo.DataSource = {
            New EnumChoice(Of BridgeDeckSide)(BridgeDeckSide.Left, "Лево"),
            New EnumChoice(Of BridgeDeckSide)(BridgeDeckSide.Right, "Право")}
        supportCombo.DisplayMember = "Caption"
        supportCombo.ValueMember = "Value"
        supportCombo.DataSource = {
            New EnumChoice(Of BridgeDeckLayerSupport)(
                BridgeDeckLayerSupport.BeamTop, "Фактический верх балок"),
            New EnumChoice(Of BridgeDeckLayerSupport)(
                BridgeDeckLayerSupport.SlabTop, "Монолитная плита")}
        ' Inner trim is limited to 0..1000 m, while the outer trim, stations and leveling offsets
        ' are signed with wide symmetric ranges.
        ConfigureTrimBox(innerTrimBox)
        ConfigureSignedBox(outerTrimBox, -10000000D, 10000000D, 0.05D)
        ConfigureSignedBox(zoneStartStationBox, -10000000D, 10000000D, 1D)
        ConfigureSignedBox(zoneEndStationBox, -10000000D, 10000000D, 1D)
        ConfigureSignedBox(levelingStartOffsetBox, -10000000D, 10000000D, 0.05D)
        ConfigureSignedBox(levelingEndOffsetBox, -10000000D, 10000000D, 0.05D)
        Const levelingToolTip As String =
            "+ продлевает выравнивающий слой наружу, − укорачивает."
        zoneRangeToolTip.SetToolTip(levelingStartOffsetBox, levelingToolTip)
        zoneRangeToolTip.SetToolTip(levelingEndOffsetBox, levelingToolTip)
        Const sidewalkBoundaryToolTip As String =
            "Оба граничных элемента входят в область. Для тротуара выберите тротуар в обоих полях."
        zoneRangeToolTip.SetToolTip(innerElementCombo, sidewalkBoundaryToolTip)
        zoneRangeToolTip.SetToolTip(outerElementCombo, sidewalkBoundaryToolTip)
        AddHandler sideCombo.SelectedValueChanged, AddressOf ZoneSideChanged
        AddHandler supportCombo.SelectedValueChanged, AddressOf ZoneSupportChanged
        AddHandler subobjectCombo.SelectedValueChanged, AddressOf TargetSubobjectChanged
        AddHandler structureCombo.SelectedValueChanged, AddressOf TargetStructureChanged
        ConfigureLayersGrid()
        ConfigureBeamThicknessGrid()

        Dim content As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .BackColor = BridgeModernDialogStyle.CanvasColor,
            .ColumnCount = 1,
            .RowCount = 4,
            .Padding = New Padding(18, 16, 18, 10),
            .Margin = Padding.Empty,
            .AutoScroll = True,
            .AutoScrollMinSize = New Size(0, 760)}
        content.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        content.RowStyles.Add(New RowStyle(SizeType.Absolute, 64.0F))
        ' The zone card needs six editor rows, so its row is 250 px; the single-combo element card
        ' fits in 64 px.
        content.RowStyles.Add(New RowStyle(SizeType.Absolute, If(useSuperstructureEditor, 250.0F, 64.0F)))
        content.RowStyles.Add(New RowStyle(SizeType.Absolute, 190.0F))
        content.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        content.Controls.Add(CreateTargetCard(), 0, 0)
        Dim scopeCard As Control = If(useSuperstructureEditor, CreateZoneCard(), CreateElementCard())
        scopeCard.Margin = New Padding(0, 12, 0, 0)
        content.Controls.Add(scopeCard, 0, 1)
        Dim beamThicknessCard As Control = CreateBeamThicknessCard()
        beamThicknessCard.Margin = New Padding(0, 12, 0, 12)
        content.Controls.Add(beamThicknessCard, 0, 2)
        content.Controls.Add(CreateLayersCard(), 0, 3)

        ' The footer's primary action always calls AcceptDialog(True).
        Dim footer As Control = modernStyle.CreateFooter(
            "Построить слои",
            Sub(sender, e) AcceptDialog(True), Me, False)
        ' The footer button is found by its Name; First throws if the footer has no button with
        ' that name.
        primaryButton = footer.Controls.OfType(Of Button).
            First(Function(candidate) candidate.Name = "PrimaryActionButton")
        Controls.Add(modernStyle.CreateRoot(
            modernStyle.CreateHeader(
                "Дорожная одежда",
                "Задайте независимые области покрытия слева и справа и выберите опору слоев."),
            content,
            footer))

        ' The tooltip and style helper are released together with the form.
        AddHandler Disposed,
            Sub(sender, e)
                zoneRangeToolTip.Dispose()
                modernStyle.Dispose()
            End Sub
    End Sub

    ''' <summary>
    ''' Inner trim editor: three decimals, step 0.05 m, range 0..1000 m.
    ''' </summary>
    Private Shared Sub ConfigureTrimBox(ByVal control As NumericUpDown)
        control.DecimalPlaces = 3
        control.Increment = 0.05D
        control.Minimum = 0D
        control.Maximum = 1000D
        AlignFixedHeightEditor(control)
    End Sub

    ''' <summary>
    ''' Signed editors keep three decimals and take their range and step from the caller: 1 for
    ''' stations, 0.05 for offsets.
    ''' </summary>
    Private Shared Sub ConfigureSignedBox(ByVal control As NumericUpDown,
                                          ByVal minimum As Decimal,
                                          ByVal maximum As Decimal,
                                          ByVal increment As Decimal)
        control.DecimalPlaces = 3
        control.Increment = increment
        control.Minimum = minimum
        control.Maximum = maximum
        AlignFixedHeightEditor(control)
    End Sub

    ''' <summary>
    ''' In a TableLayoutPanel a control anchored left and right but not top or bottom stretches
    ''' across its cell and is centred vertically at its own height. Clearing Dock and the vertical
    ''' margin gives that fixed-height, centred look.
    ''' </summary>
    Private Shared Sub AlignFixedHeightEditor(ByVal control As Control)
        control.Dock = DockStyle.None
        control.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        control.Margin = New Padding(control.Margin.Left, 0, control.Margin.Right, 0)
    End Sub

    ''' <summary>
    ''' Builds the six-by-six zone editor: zone selector with add and remove buttons, side, name,
    ''' support, inner and outer bounds with trims, slab, station range with plan-pick buttons, and
    ''' leveling offsets. It runs only in zone mode, so the zone change handlers exist only then.
    ''' </summary>
    Private Function CreateZoneCard() As Control
        Dim card = modernStyle.CreateCard(10)
        Dim grid As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 6,
            .RowCount = 6}
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 115.0F))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 35.0F))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 105.0F))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 32.0F))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 95.0F))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.0F))
        For row = 0 To 5
            grid.RowStyles.Add(New RowStyle(SizeType.Percent, 16.6667F))
        Next
        AlignFixedHeightEditor(elementCombo)
        AlignFixedHeightEditor(zoneNameBox)
        AlignFixedHeightEditor(innerElementCombo)
        AlignFixedHeightEditor(outerElementCombo)
        AlignFixedHeightEditor(supportCombo)
        AlignFixedHeightEditor(slabCombo)
        AlignFixedHeightEditor(sideCombo)
        ' Every value editor except the side and support combos is routed to ZoneValueChanged,
        ' which treats the name box differently from the rest.
        AddHandler elementCombo.SelectedIndexChanged, AddressOf ElementChanged
        AddHandler zoneNameBox.TextChanged, AddressOf ZoneValueChanged
        AddHandler innerElementCombo.SelectedValueChanged, AddressOf ZoneValueChanged
        AddHandler outerElementCombo.SelectedValueChanged, AddressOf ZoneValueChanged
        AddHandler innerTrimBox.ValueChanged, AddressOf ZoneValueChanged
        AddHandler outerTrimBox.ValueChanged, AddressOf ZoneValueChanged
        AddHandler slabCombo.SelectedValueChanged, AddressOf ZoneValueChanged
        AddHandler zoneStartStationBox.ValueChanged, AddressOf ZoneValueChanged
        AddHandler zoneEndStationBox.ValueChanged, AddressOf ZoneValueChanged
        AddHandler levelingStartOffsetBox.ValueChanged, AddressOf ZoneValueChanged
        AddHandler levelingEndOffsetBox.ValueChanged, AddressOf ZoneValueChanged

        grid.Controls.Add(New Label() With {
            .Text = "Зона",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft}, 0, 0)
        grid.Controls.Add(elementCombo, 1, 0)
        Dim zoneButtons As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .WrapContents = False,
            .Margin = Padding.Empty}
        ' The minus button removes the zone selected in elementCombo.
        AddToolbarButton(zoneButtons, "+", AddressOf AddZone)
        AddToolbarButton(zoneButtons, "−", AddressOf RemoveZone)
        grid.Controls.Add(zoneButtons, 2, 0)
        grid.SetColumnSpan(zoneButtons, 2)
        grid.Controls.Add(New Label() With {
            .Text = "Сторона",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft}, 4, 0)
        grid.Controls.Add(sideCombo, 5, 0)

        grid.Controls.Add(New Label() With {
            .Text = "Название",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft}, 0, 1)
        grid.Controls.Add(zoneNameBox, 1, 1)
        grid.SetColumnSpan(zoneNameBox, 3)
        grid.Controls.Add(New Label() With {
            .Text = "Опора",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft}, 4, 1)
        grid.Controls.Add(supportCombo, 5, 1)

        grid.Controls.Add(New Label() With {
            .Text = "Внутр. элемент",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft}, 0, 2)
        grid.Controls.Add(innerElementCombo, 1, 2)
        grid.Controls.Add(New Label() With {
            .Text = "Отступ, м",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft}, 2, 2)
        grid.Controls.Add(innerTrimBox, 3, 2)
        grid.Controls.Add(New Label() With {
            .Text = "Плита",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft}, 4, 2)
        grid.Controls.Add(slabCombo, 5, 2)

        grid.Controls.Add(New Label() With {
            .Text = "Наруж. элемент",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft}, 0, 3)
        grid.Controls.Add(outerElementCombo, 1, 3)
        grid.Controls.Add(New Label() With {
            .Text = "Отступ, м",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft}, 2, 3)
        grid.Controls.Add(outerTrimBox, 3, 3)

        grid.Controls.Add(New Label() With {
            .Text = "ПК начала",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft}, 0, 4)
        grid.Controls.Add(zoneStartStationBox, 1, 4)
        grid.Controls.Add(New Label() With {
            .Text = "ПК конца",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft}, 2, 4)
        grid.Controls.Add(zoneEndStationBox, 3, 4)
        Dim rangeButtons As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .WrapContents = False,
            .Margin = Padding.Empty}
        ' Both pick buttons close the dialog with Retry so the host can take a station from the
        ' plan.
        AddToolbarButton(rangeButtons, "Начало с плана",
            Sub(sender, args) PublishPlanRequest(BridgeDeckDialogRequest.PickStartStation))
        AddToolbarButton(rangeButtons, "Конец с плана",
            Sub(sender, args) PublishPlanRequest(BridgeDeckDialogRequest.PickEndStation))
        grid.Controls.Add(rangeButtons, 4, 4)
        grid.SetColumnSpan(rangeButtons, 2)

        grid.Controls.Add(New Label() With {
            .Text = "Начало выравн., м",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft}, 0, 5)
        grid.Controls.Add(levelingStartOffsetBox, 1, 5)
        grid.Controls.Add(New Label() With {
            .Text = "Конец выравн., м",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft}, 2, 5)
        grid.Controls.Add(levelingEndOffsetBox, 3, 5)
        Dim offsetSignsLabel As New Label() With {
            .Text = "+ наружу, − внутрь",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft}
        ' The sign hint label shows the same tooltip as the leveling offset boxes.
        zoneRangeToolTip.SetToolTip(offsetSignsLabel,
                                    zoneRangeToolTip.GetToolTip(levelingStartOffsetBox))
        grid.Controls.Add(offsetSignsLabel, 4, 5)
        grid.SetColumnSpan(offsetSignsLabel, 2)

        card.Controls.Add(grid)
        Return card
    End Function

    ''' <summary>
    ''' One row with the subobject and structure combos; a user change in either closes the dialog
    ''' with a Retry request.
    ''' </summary>
    Private Function CreateTargetCard() As Control
        Dim card = modernStyle.CreateCard(10)
        Dim grid As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 4,
            .RowCount = 1}
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 120.0F))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 45.0F))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110.0F))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 55.0F))
        subobjectCombo.Dock = DockStyle.Fill
        structureCombo.Dock = DockStyle.Fill
        grid.Controls.Add(New Label() With {
            .Text = "Имя подобъекта",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft}, 0, 0)
        grid.Controls.Add(subobjectCombo, 1, 0)
        grid.Controls.Add(New Label() With {
            .Text = "Сооружение",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft}, 2, 0)
        grid.Controls.Add(structureCombo, 3, 0)
        card.Controls.Add(grid)
        Return card
    End Function

    ''' <summary>
    ''' Ignored during a rebind and while the form is not yet visible, so only a user choice made in
    ''' the open dialog sends a switch. A subobject switch sends no structure id.
    ''' </summary>
    Private Sub TargetSubobjectChanged(ByVal sender As Object, ByVal e As EventArgs)
        If bindingTargetChoices OrElse Not Visible Then Return
        PublishTargetRequest(BridgeDeckDialogRequest.SwitchSubobject,
                             If(subobjectCombo.SelectedValue, String.Empty).ToString(),
                             String.Empty)
    End Sub

    ''' <summary>
    ''' A structure switch also sends the current subobject id, so the host gets both.
    ''' </summary>
    Private Sub TargetStructureChanged(ByVal sender As Object, ByVal e As EventArgs)
        If bindingTargetChoices OrElse Not Visible Then Return
        PublishTargetRequest(BridgeDeckDialogRequest.SwitchStructure,
                             If(subobjectCombo.SelectedValue, String.Empty).ToString(),
                             If(structureCombo.SelectedValue, String.Empty).ToString())
    End Sub

    ''' <summary>
    ''' Commits the editors, including the pending zone name, saves draft copies of both parameter
    ''' sets and the requested target, then closes with Retry. The host reads Request,
    ''' RequestedSubobjectId, RequestedStructureId and the drafts to reopen the dialog on the new
    ''' target.
    ''' </summary>
    Private Sub PublishTargetRequest(ByVal requestValue As BridgeDeckDialogRequest,
                                     ByVal subobjectId As String,
                                     ByVal structureId As String)
        CaptureLayers(True)
        draftValue = BridgeDeckParametersStore.Clone(workingParameters)
        draftSuperstructureValue =
            BridgeSuperstructureParametersStore.Clone(workingSuperstructure)
        dialogRequest = requestValue
        requestedSubobject = subobjectId
        requestedStructure = structureId
        DialogResult = DialogResult.Retry
        Close()
    End Sub

    ''' <summary>
    ''' Like PublishTargetRequest, but only the request kind is set; the station is picked by the
    ''' host and the drafts keep the edits made so far.
    ''' </summary>
    Private Sub PublishPlanRequest(ByVal requestValue As BridgeDeckDialogRequest)
        CaptureLayers(True)
        draftValue = BridgeDeckParametersStore.Clone(workingParameters)
        draftSuperstructureValue =
            BridgeSuperstructureParametersStore.Clone(workingSuperstructure)
        dialogRequest = requestValue
        DialogResult = DialogResult.Retry
        Close()
    End Sub

    ''' <summary>
    ''' Element-mode scope card: one bold label and the element combo; the change handler is
    ''' attached here because CreateZoneCard is not built in this mode.
    ''' </summary>
    Private Function CreateElementCard() As Control
        Dim card = modernStyle.CreateCard(12)
        Dim grid As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1}
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 170.0F))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        grid.Controls.Add(New Label() With {
            .Text = "Элемент полотна",
            .Dock = DockStyle.Fill,
            .Font = modernStyle.BoldFont,
            .TextAlign = ContentAlignment.MiddleLeft}, 0, 0)
        elementCombo.Dock = DockStyle.Fill
        AddHandler elementCombo.SelectedIndexChanged, AddressOf ElementChanged
        grid.Controls.Add(elementCombo, 1, 0)
        card.Controls.Add(grid)
        Return card
    End Function

    ''' <summary>
    ''' The caption and the grid header depend on the mode: in zone mode the numbers are row
    ''' lowering without the shared vertical offset, otherwise the total pavement thickness over the
    ''' placed beams.
    ''' </summary>
    Private Function CreateBeamThicknessCard() As Control
        Dim card = modernStyle.CreateCard(12)
        Dim layoutPanel As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2}
        layoutPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 30.0F))
        layoutPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        layoutPanel.Controls.Add(New Label() With {
            .Text = If(
                useSuperstructureEditor,
                "Понижение рядов: (beam.offsetSurface - bridge.VerticalOffset) × 1000, мм",
                "Фактическая общая толщина покрытия по размещённым балкам, мм"),
            .Dock = DockStyle.Fill,
            .Font = modernStyle.BoldFont,
            .ForeColor = BridgeModernDialogStyle.TextColor,
            .TextAlign = ContentAlignment.MiddleLeft},
            0, 0)
        ' Grid and empty-state label share this panel so SetBeamThicknessRows can switch between
        ' them by showing or hiding the label.
        Dim placeholderPanel As New Panel() With {
            .Dock = DockStyle.Fill,
            .Margin = Padding.Empty}
        placeholderPanel.Controls.Add(beamThicknessGrid)
        beamThicknessEmptyLabel.Dock = DockStyle.Fill
        beamThicknessEmptyLabel.BackColor = BridgeModernDialogStyle.CardColor
        beamThicknessEmptyLabel.ForeColor = BridgeModernDialogStyle.MutedTextColor
        beamThicknessEmptyLabel.TextAlign = ContentAlignment.MiddleCenter
        beamThicknessEmptyLabel.Text =
            "Нет данных по балкам. Сначала выполните раскладку балок."
        placeholderPanel.Controls.Add(beamThicknessEmptyLabel)
        beamThicknessEmptyLabel.BringToFront()
        layoutPanel.Controls.Add(placeholderPanel, 0, 1)
        card.Controls.Add(layoutPanel)
        Return card
    End Function


    ''' <summary>
    ''' The layers grid goes into the card before its toolbar.
    ''' </summary>
    Private Function CreateLayersCard() As Control
        Dim card = modernStyle.CreateCard(10)
        card.Controls.Add(layersGrid)
        card.Controls.Add(CreateLayerToolbar())
        Return card
    End Function

    ''' <summary>
    ''' Layer add, remove and move buttons in every mode; the scheme library name box and save and
    ''' load buttons only in zone mode, where libraryDirectory was given.
    ''' </summary>
    Private Function CreateLayerToolbar() As Control
        Dim toolbar As New FlowLayoutPanel() With {
            .Dock = DockStyle.Top,
            .Height = 44,
            .BackColor = BridgeModernDialogStyle.AccentPaleColor,
            .WrapContents = False,
            .Padding = New Padding(4, 1, 4, 1)}
        AddToolbarButton(toolbar, "Добавить", AddressOf AddLayer)
        AddToolbarButton(toolbar, "Удалить", AddressOf RemoveLayer)
        ' Up moves the selected layer one place toward the start of the list, down one place
        ' toward the end.
        AddToolbarButton(toolbar, "Выше", Sub(sender, e) MoveLayer(-1))
        AddToolbarButton(toolbar, "Ниже", Sub(sender, e) MoveLayer(1))
        If useSuperstructureEditor Then
            toolbar.Controls.Add(New Label() With {
                .Text = "Библиотека",
                .AutoSize = True,
                .TextAlign = ContentAlignment.MiddleLeft,
                .Margin = New Padding(14, 10, 3, 0)})
            schemeName.DropDownStyle = ComboBoxStyle.DropDown
            schemeName.Width = 150
            schemeName.Margin = New Padding(3, 6, 3, 0)
            toolbar.Controls.Add(schemeName)
            AddToolbarButton(toolbar, "Сохранить", AddressOf SaveScheme)
            AddToolbarButton(toolbar, "Загрузить", AddressOf LoadScheme)
        End If
        Return toolbar
    End Function

    ''' <summary>
    ''' Makes an auto-sized styled button that runs the handler on Click and appends it to the
    ''' toolbar.
    ''' </summary>
    Private Sub AddToolbarButton(ByVal toolbar As FlowLayoutPanel,
                                 ByVal caption As String,
                                 ByVal handler As EventHandler)
        Dim toolbarButton As New Button() With {
            .Text = caption,
            .AutoSize = True,
            .Height = 30,
            .Margin = New Padding(5)}
        modernStyle.ConfigureButton(toolbarButton, False)
        AddHandler toolbarButton.Click, handler
        toolbar.Controls.Add(toolbarButton)
    End Sub

    ''' <summary>
    ''' Three columns: name, thickness as text, and the leveling flag. Validation rejects
    ''' non-numeric thickness before it reaches LayersChanged, and begin-edit blocks thickness on
    ''' leveling layers.
    ''' </summary>
    Private Sub ConfigureLayersGrid()
        modernStyle.ConfigureGrid(layersGrid, False)
        layersGrid.Top = 44
        layersGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "LayerName",
            .HeaderText = "Название",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        })
        layersGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "Thickness",
            .HeaderText = "Толщина, м",
            .Width = 150})
        layersGrid.Columns.Add(New DataGridViewCheckBoxColumn() With {
            .Name = "IsLeveling",
            .HeaderText = "Выравнивающий",
            .Width = 150
        })
        AddHandler layersGrid.CellValueChanged, AddressOf LayersChanged
        AddHandler layersGrid.CellValidating, AddressOf NumericCellValidating
        AddHandler layersGrid.CellBeginEdit, AddressOf LayerCellBeginEdit
    End Sub

    ''' <summary>
    ''' Read-only display of span, row and millimetre value; the third header follows the mode, like
    ''' the caption in CreateBeamThicknessCard.
    ''' </summary>
    Private Sub ConfigureBeamThicknessGrid()
        modernStyle.ConfigureGrid(beamThicknessGrid, True)
        beamThicknessGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "Span",
            .HeaderText = "Пролёт",
            .Width = 100
        })
        beamThicknessGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "Row",
            .HeaderText = "Ряд",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})
        beamThicknessGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "TotalMillimeters",
            .HeaderText = If(
                useSuperstructureEditor,
                "Понижение без общего смещения, мм",
                "Общая толщина, мм"),
            .Width = 230})
    End Sub

    ''' <summary>
    ''' Rebinds elementCombo to zones (zone mode) or deck elements, keeps the previous selection
    ''' when its id is still present and otherwise falls back to the first item, then refreshes the
    ''' zone editor and the layers grid. The binding flag keeps ElementChanged quiet during the
    ''' rebind.
    ''' </summary>
    Private Sub RefreshElementChoices()
        Dim selected = TryCast(elementCombo.SelectedValue, String)
        bindingElementChoices = True
        Try
            If useSuperstructureEditor Then
                elementCombo.DataSource = workingSuperstructure.ZoneLayers.Select(
                    Function(zone)
                        ' A zone whose region is missing is shown as left; for example a zone
                        ' named Новая зона on a right region reads "Право · Новая зона".
                        Dim region = workingSuperstructure.Regions.FirstOrDefault(
                            Function(candidate) candidate.Id = zone.RegionId)
                        Dim side = If(region Is Nothing, BridgeDeckSide.Left, region.Side)
                        Return New ElementChoice(zone.Id, SideCaption(side) & " · " & zone.Name)
                    End Function).ToList()
            Else
                elementCombo.DataSource = workingParameters.Elements.Select(
                    Function(element) New ElementChoice(
                        element.Id,
                        SideCaption(element.Side) & " · " & element.Name)).ToList()
            End If
            elementCombo.DisplayMember = NameOf(ElementChoice.Caption)
            elementCombo.ValueMember = NameOf(ElementChoice.Id)
            ' Restoring by id matters after AddZone, RemoveZone and LoadScheme, which rebuild the
            ' list.
            If Not String.IsNullOrEmpty(selected) Then elementCombo.SelectedValue = selected
            If elementCombo.SelectedIndex < 0 AndAlso
               elementCombo.Items.Count > 0 Then
                elementCombo.SelectedIndex = 0
            End If
        Finally
            bindingElementChoices = False
        End Try
        If useSuperstructureEditor Then RefreshZoneEditor()
        RefreshLayers()
    End Sub

    ''' <summary>
    ''' Element-mode lookup by ordinal id; Nothing when nothing is selected or the id is gone.
    ''' </summary>
    Private Function SelectedElement() As BridgeDeckElement
        Dim selected = TryCast(elementCombo.SelectedValue, String)
        Return workingParameters.Elements.FirstOrDefault(
            Function(element) String.Equals(element.Id, selected, StringComparison.Ordinal))
    End Function

    ''' <summary>
    ''' In zone mode the capture runs before RefreshZoneEditor moves editingZoneId, so EditedZone
    ''' still returns the zone the user left and its values and pending name are saved into it, not
    ''' into the newly selected zone.
    ''' </summary>
    Private Sub ElementChanged(ByVal sender As Object, ByVal e As EventArgs)
        If bindingElementChoices Then Return
        If useSuperstructureEditor Then
            CaptureLayers(True)
            RefreshZoneEditor()
        End If
        RefreshLayers()
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from the current layer list. Each row's Tag holds the layer id, which is
    ''' how LayersChanged, CaptureLayers and the toolbar find the layer again; leveling layers get a
    ''' read-only, muted thickness cell.
    ''' </summary>
    Private Sub RefreshLayers()
        layersGrid.Rows.Clear()
        Dim element = SelectedLayers()
        If element Is Nothing Then Return

        For Each layer In element
            Dim row = layersGrid.Rows.Add(
                layer.Name,
                layer.Thickness.ToString("R", CultureInfo.CurrentCulture),
                layer.IsLeveling)
            layersGrid.Rows(row).Tag = layer.Id
            layersGrid.Rows(row).Cells("Thickness").ReadOnly = layer.IsLeveling
            If layer.IsLeveling Then
                layersGrid.Rows(row).Cells("Thickness").Style.ForeColor =
                    BridgeModernDialogStyle.MutedTextColor
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes one edited cell back into the layer found through the row Tag. Header rows, unknown
    ''' rows and rows whose layer no longer exists are ignored.
    ''' </summary>
    Private Sub LayersChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 OrElse e.RowIndex >= layersGrid.Rows.Count Then Return
        Dim element = SelectedLayers()
        If element Is Nothing Then Return
        Dim row = layersGrid.Rows(e.RowIndex)
        Dim layer = element.FirstOrDefault(Function(candidate) String.Equals(candidate.Id, TryCast(row.Tag, String), StringComparison.Ordinal))
        If layer Is Nothing Then Return

        Select Case layersGrid.Columns(e.ColumnIndex).Name
            Case "LayerName"
                layer.Name = CStr(If(row.Cells(e.ColumnIndex).Value, String.Empty))
            Case "Thickness"
                ' Leveling layers keep a thickness of zero whatever the cell holds.
                If layer.IsLeveling Then Return
                layer.Thickness = ParseCellDouble(
                    row.Cells(e.ColumnIndex).Value, "Толщина слоя")
            Case "IsLeveling"
                layer.IsLeveling = CBool(If(row.Cells(e.ColumnIndex).Value, False))
                If layer.IsLeveling Then layer.Thickness = 0D
                ' Rebuilt after this handler returns: clearing the rows ends the pending edit,
                ' which raises this handler again.
                BeginInvoke(New MethodInvoker(AddressOf RefreshLayers))
        End Select
    End Sub

    ''' <summary>
    ''' Cancels thickness editing when the row's layer is a leveling layer. This checks the layer
    ''' itself, not only the cell's ReadOnly flag, which is reset only when RefreshLayers rebuilds
    ''' the rows.
    ''' </summary>
    Private Sub LayerCellBeginEdit(ByVal sender As Object,
                                   ByVal e As DataGridViewCellCancelEventArgs)
        If layersGrid.Columns(e.ColumnIndex).Name <> "Thickness" Then Return
        Dim element = SelectedLayers()
        If element Is Nothing Then Return
        Dim layerId = TryCast(layersGrid.Rows(e.RowIndex).Tag, String)
        Dim layer = element.FirstOrDefault(
            Function(candidate) candidate.Id = layerId)
        e.Cancel = layer IsNot Nothing AndAlso layer.IsLeveling
    End Sub

    ''' <summary>
    ''' Keeps the thickness cell in edit mode until its text parses in the current culture as a
    ''' finite number; NaN and infinity count as invalid, and the row shows an error text until the
    ''' value is fixed.
    ''' </summary>
    Private Sub NumericCellValidating(ByVal sender As Object, ByVal e As DataGridViewCellValidatingEventArgs)
        If layersGrid.Columns(e.ColumnIndex).Name <> "Thickness" Then Return
        Dim value As Double
        If Not Double.TryParse(CStr(e.FormattedValue), NumberStyles.Float, CultureInfo.CurrentCulture, value) OrElse
           Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
            e.Cancel = True
            layersGrid.Rows(e.RowIndex).ErrorText = "Введите конечное числовое значение."
        Else
            layersGrid.Rows(e.RowIndex).ErrorText = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' Appends a layer 0.05 m thick, rebuilds the grid and selects the new last row.
    ''' </summary>
    Private Sub AddLayer(ByVal sender As Object, ByVal e As EventArgs)
        Dim element = SelectedLayers()
        If element Is Nothing Then Return
        element.Add(New BridgeDeckLayer() With {.Name = "Новый слой", .Thickness = 0.05D})
        RefreshLayers()
        If layersGrid.Rows.Count > 0 Then layersGrid.Rows(layersGrid.Rows.Count - 1).Selected = True
    End Sub

    ''' <summary>
    ''' Removes every layer whose id matches the first selected row; without a selection nothing
    ''' happens.
    ''' </summary>
    Private Sub RemoveLayer(ByVal sender As Object, ByVal e As EventArgs)
        Dim element = SelectedLayers()
        If element Is Nothing OrElse layersGrid.SelectedRows.Count = 0 Then Return
        Dim layerId = TryCast(layersGrid.SelectedRows(0).Tag, String)
        element.RemoveAll(Function(layer) String.Equals(layer.Id, layerId, StringComparison.Ordinal))
        RefreshLayers()
    End Sub

    ''' <summary>
    ''' Swaps the selected layer with its neighbour. With layers [A,B,C], B selected and direction
    ''' −1, index 1 gives target 0, the list becomes [B,A,C] and row 0 is selected. Moving past
    ''' either end does nothing.
    ''' </summary>
    Private Sub MoveLayer(ByVal direction As Integer)
        Dim element = SelectedLayers()
        If element Is Nothing OrElse layersGrid.SelectedRows.Count = 0 Then Return
        Dim layerId = TryCast(layersGrid.SelectedRows(0).Tag, String)
        Dim index = element.FindIndex(Function(candidate) String.Equals(candidate.Id, layerId, StringComparison.Ordinal))
        Dim target = index + direction
        If index < 0 OrElse target < 0 OrElse target >= element.Count Then Return
        Dim layer = element(index)
        element.RemoveAt(index)
        element.Insert(target, layer)
        RefreshLayers()
        layersGrid.Rows(target).Selected = True
    End Sub

    ''' <summary>
    ''' Commits the grid's open edit, captures the zone editor in zone mode, then writes every row's
    ''' name, leveling flag and thickness into the matching layer. A thickness that does not parse
    ''' throws ArgumentException, and rows already handled stay updated.
    ''' </summary>
    Private Sub CaptureLayers(Optional ByVal commitZoneName As Boolean = False)
        ' Without EndEdit, a value still in the editing cell would not yet be in the cell's Value
        ' and would be lost.
        layersGrid.EndEdit()
        If useSuperstructureEditor Then CaptureZoneEditorCore(commitZoneName)
        Dim element = SelectedLayers()
        If element Is Nothing Then Return
        For Each row As DataGridViewRow In layersGrid.Rows
            Dim layerId = TryCast(row.Tag, String)
            Dim layer = element.FirstOrDefault(Function(candidate) String.Equals(candidate.Id, layerId, StringComparison.Ordinal))
            If layer Is Nothing Then Continue For
            layer.Name = CStr(If(row.Cells("LayerName").Value, String.Empty))
            layer.IsLeveling = CBool(If(row.Cells("IsLeveling").Value, False))
            layer.Thickness =
                If(layer.IsLeveling, 0D,
                   ParseCellDouble(row.Cells("Thickness").Value, "Толщина слоя"))
        Next
    End Sub

    ''' <summary>
    ''' Zone whose id is selected in elementCombo; always Nothing in element mode.
    ''' </summary>
    Private Function SelectedZone() As BridgeDeckZoneParameters
        If Not useSuperstructureEditor Then Return Nothing
        Dim selected = TryCast(elementCombo.SelectedValue, String)
        Return workingSuperstructure.ZoneLayers.FirstOrDefault(
            Function(zone) String.Equals(zone.Id, selected, StringComparison.Ordinal))
    End Function

    Private Function SelectedRegion() As BridgeDeckRegionParameters
        Dim zone = SelectedZone()
        If zone Is Nothing Then Return Nothing
        Return workingSuperstructure.Regions.FirstOrDefault(
            Function(region) String.Equals(region.Id, zone.RegionId, StringComparison.Ordinal))
    End Function

    ''' <summary>
    ''' In zone mode the layers follow EditedZone rather than the combo, so while the selection
    ''' changes, the grid still reads and writes the zone being edited.
    ''' </summary>
    Private Function SelectedLayers() As List(Of BridgeDeckLayer)
        If useSuperstructureEditor Then
            Dim zone = EditedZone()
            Return If(zone Is Nothing, Nothing, zone.Layers)
        End If
        Dim element = SelectedElement()
        Return If(element Is Nothing, Nothing, element.Layers)
    End Function

    ''' <summary>
    ''' Fills the zone editor from the selected zone and its region. Without both, every zone
    ''' control is disabled and the editing state is cleared. The pending name is reset only when
    ''' the zone changes, so a typed but uncommitted name survives refreshes of the same zone, for
    ''' example after a side or support change.
    ''' </summary>
    Private Sub RefreshZoneEditor()
        If Not useSuperstructureEditor Then Return
        bindingZone = True
        Try
            Dim zone = SelectedZone()
            Dim region = SelectedRegion()
            Dim hasZone = zone IsNot Nothing AndAlso region IsNot Nothing
            For Each control In New Control() {
                zoneNameBox, sideCombo, innerElementCombo, outerElementCombo,
                innerTrimBox, outerTrimBox, supportCombo, slabCombo,
                zoneStartStationBox, zoneEndStationBox,
                levelingStartOffsetBox, levelingEndOffsetBox}
                control.Enabled = hasZone
            Next
            If Not hasZone Then
                editingZoneId = String.Empty
                pendingZoneName = String.Empty
                pendingZoneNameChanged = False
                Exit Sub
            End If
            If Not String.Equals(editingZoneId, zone.Id, StringComparison.Ordinal) Then
                editingZoneId = zone.Id
                pendingZoneName = zone.Name
                pendingZoneNameChanged = False
            End If

            zoneNameBox.Text = pendingZoneName
            sideCombo.SelectedValue = region.Side
            BindRegionElementChoices(region)
            innerTrimBox.Value = ClampDecimal(
                region.TrimFromInner, innerTrimBox.Minimum, innerTrimBox.Maximum)
            outerTrimBox.Value = ClampDecimal(
                region.TrimFromOuter, outerTrimBox.Minimum, outerTrimBox.Maximum)
            ' A zone without its own station uses the deck's start or end station.
            zoneStartStationBox.Value = ClampDecimal(
                If(zone.StartStation.HasValue,
                   zone.StartStation.Value, workingParameters.StartStation),
                zoneStartStationBox.Minimum, zoneStartStationBox.Maximum)
            zoneEndStationBox.Value = ClampDecimal(
                If(zone.EndStation.HasValue,
                   zone.EndStation.Value, workingParameters.EndStation),
                zoneEndStationBox.Minimum, zoneEndStationBox.Maximum)
            ' Values are clamped into each editor's range, because setting NumericUpDown.Value
            ' outside Minimum or Maximum throws.
            levelingStartOffsetBox.Value = ClampDecimal(
                zone.LevelingStartOffset,
                levelingStartOffsetBox.Minimum, levelingStartOffsetBox.Maximum)
            levelingEndOffsetBox.Value = ClampDecimal(
                zone.LevelingEndOffset,
                levelingEndOffsetBox.Minimum, levelingEndOffsetBox.Maximum)
            supportCombo.SelectedValue = zone.Support
            slabCombo.DisplayMember = NameOf(ElementChoice.Caption)
            slabCombo.ValueMember = NameOf(ElementChoice.Id)
            ' Slabs with blank names get a default caption; the selection falls back to the first
            ' slab when the zone has none or it is gone.
            slabCombo.DataSource = workingSuperstructure.Slabs.
                Select(Function(slab) New ElementChoice(
                    slab.Id,
                    If(String.IsNullOrWhiteSpace(slab.Name),
                       "Монолитная плита", slab.Name))).ToList()
            If Not String.IsNullOrWhiteSpace(zone.SlabId) Then
                slabCombo.SelectedValue = zone.SlabId
            End If
            If slabCombo.SelectedIndex < 0 AndAlso
               slabCombo.Items.Count > 0 Then
                slabCombo.SelectedIndex = 0
            End If
            ' The slab combo is usable only for slab-top support and when at least one slab
            ' exists.
            slabCombo.Enabled = zone.Support = BridgeDeckLayerSupport.SlabTop AndAlso
                slabCombo.Items.Count > 0
        Finally
            bindingZone = False
        End Try
    End Sub

    ''' <summary>
    ''' Both bound combos list the enabled non-curb elements on the region's side. Each combo gets
    ''' its own list copy, because two combos bound to the same list share one position in the
    ''' form's BindingContext and would move together.
    ''' </summary>
    Private Sub BindRegionElementChoices(ByVal region As BridgeDeckRegionParameters)
        Dim choices = workingParameters.Elements.
            Where(Function(element) element.Enabled AndAlso
                                    element.Side = region.Side AndAlso
                                    element.Kind <> BridgeDeckElementKind.Curb).
            Select(Function(element) New ElementChoice(element.Id, element.Name)).
            ToList()
        innerElementCombo.DisplayMember = NameOf(ElementChoice.Caption)
        innerElementCombo.ValueMember = NameOf(ElementChoice.Id)
        outerElementCombo.DisplayMember = NameOf(ElementChoice.Caption)
        outerElementCombo.ValueMember = NameOf(ElementChoice.Id)
        innerElementCombo.DataSource = choices.ToList()
        outerElementCombo.DataSource = choices.ToList()
        innerElementCombo.SelectedValue = region.InnerElementId
        outerElementCombo.SelectedValue = region.OuterElementId
        ' When a stored bound is missing from the choices, the inner bound falls back to the first
        ' choice and the outer to the last, so the default region covers the whole side.
        If innerElementCombo.SelectedIndex < 0 AndAlso
           innerElementCombo.Items.Count > 0 Then
            innerElementCombo.SelectedIndex = 0
        End If
        If outerElementCombo.SelectedIndex < 0 AndAlso
           outerElementCombo.Items.Count > 0 Then
            outerElementCombo.SelectedIndex = outerElementCombo.Items.Count - 1
        End If
    End Sub

    ''' <summary>
    ''' Returns the zone with editingZoneId, or the selected zone when that id is empty or no longer
    ''' present, as after AddZone or LoadScheme.
    ''' </summary>
    Private Function EditedZone() As BridgeDeckZoneParameters
        If Not useSuperstructureEditor Then Return Nothing
        Return If(workingSuperstructure.ZoneLayers.FirstOrDefault(
            Function(candidate) String.Equals(
                candidate.Id, editingZoneId, StringComparison.Ordinal)), SelectedZone())
    End Function

    ''' <summary>
    ''' Region with the zone's RegionId, or Nothing for a missing zone or region.
    ''' </summary>
    Private Function RegionForZone(ByVal zone As BridgeDeckZoneParameters) As BridgeDeckRegionParameters
        If zone Is Nothing Then Return Nothing
        Return workingSuperstructure.Regions.FirstOrDefault(
            Function(region) String.Equals(
                region.Id, zone.RegionId, StringComparison.Ordinal))
    End Function

    Private Sub CaptureZoneEditor()
        CaptureZoneEditorCore(False)
    End Sub

    ''' <summary>
    ''' Writes the editor values into the edited zone and its region. It does nothing while binding,
    ''' in element mode, or without a zone and region. The name is committed only on request, and
    ''' the region name then mirrors the zone name. Stations are always stored as explicit values,
    ''' so a zone that followed the deck stations keeps the shown values from then on.
    ''' </summary>
    Private Sub CaptureZoneEditorCore(ByVal commitName As Boolean)
        If bindingZone OrElse Not useSuperstructureEditor Then Return
        Dim zone = EditedZone()
        Dim region = RegionForZone(zone)
        If zone Is Nothing OrElse region Is Nothing Then Return
        If commitName Then
            zone.Name = pendingZoneName.Trim()
            region.Name = zone.Name
        End If
        If sideCombo.SelectedValue IsNot Nothing Then
            region.Side = CType(sideCombo.SelectedValue, BridgeDeckSide)
        End If
        region.InnerElementId = CStr(If(innerElementCombo.SelectedValue, String.Empty))
        region.OuterElementId = CStr(If(outerElementCombo.SelectedValue, String.Empty))
        region.TrimFromInner = Convert.ToDouble(innerTrimBox.Value)
        region.TrimFromOuter = Convert.ToDouble(outerTrimBox.Value)
        zone.StartStation = Convert.ToDouble(zoneStartStationBox.Value)
        zone.EndStation = Convert.ToDouble(zoneEndStationBox.Value)
        zone.LevelingStartOffset = Convert.ToDouble(
            levelingStartOffsetBox.Value)
        zone.LevelingEndOffset = Convert.ToDouble(
            levelingEndOffsetBox.Value)
        If supportCombo.SelectedValue IsNot Nothing Then
            zone.Support = CType(
                supportCombo.SelectedValue, BridgeDeckLayerSupport)
        End If
        ' A slab reference is kept only for slab-top support; beam-top zones end up with an empty
        ' SlabId.
        zone.SlabId =
            If(zone.Support = BridgeDeckLayerSupport.SlabTop,
               CStr(If(slabCombo.SelectedValue, String.Empty)),
               String.Empty)
    End Sub

    ''' <summary>
    ''' Name typing only updates the pending name; every other editor change is captured into the
    ''' zone at once.
    ''' </summary>
    Private Sub ZoneValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        If bindingZone Then Return
        If ReferenceEquals(sender, zoneNameBox) Then
            pendingZoneName = zoneNameBox.Text
            pendingZoneNameChanged = True
        Else
            CaptureZoneEditor()
        End If
    End Sub

    ''' <summary>
    ''' Moves the region to the chosen side and resets its bounds to the default run there. The
    ''' region itself is left out of the occupancy check, so its old bounds do not block a run.
    ''' RefreshZoneEditor then rebinds the bound combos for the new side.
    ''' </summary>
    Private Sub ZoneSideChanged(ByVal sender As Object, ByVal e As EventArgs)
        If bindingZone OrElse sideCombo.SelectedValue Is Nothing Then Return
        Dim region = SelectedRegion()
        If region Is Nothing Then Return
        region.Side = CType(sideCombo.SelectedValue, BridgeDeckSide)
        Dim defaultElements = GetDefaultZoneElements(region.Side, pendingZoneName, region.Id)
        region.InnerElementId =
            If(defaultElements.Count = 0, String.Empty, defaultElements.First().Id)
        region.OuterElementId =
            If(defaultElements.Count = 0, String.Empty, defaultElements.Last().Id)
        RefreshZoneEditor()
    End Sub

    ''' <summary>
    ''' Capture first so the new support is stored, then refresh so the slab combo's enabled state
    ''' follows it.
    ''' </summary>
    Private Sub ZoneSupportChanged(ByVal sender As Object, ByVal e As EventArgs)
        If bindingZone Then Return
        CaptureZoneEditor()
        RefreshZoneEditor()
    End Sub

    ''' <summary>
    ''' The new zone goes on the current zone's side, or on the opposite side when the current
    ''' side has no usable elements. With none on either side it warns. The new zone starts
    ''' with BeamTop support, the deck's station range and no layers.
    ''' </summary>
    Private Sub AddZone(ByVal sender As Object, ByVal e As EventArgs)
        ' A typed name goes to the new zone rather than the current one, so the capture below runs
        ' without committing the name.
        Dim zoneName = If(pendingZoneNameChanged,
                          pendingZoneName.Trim(),
                          String.Empty)
        If String.IsNullOrWhiteSpace(zoneName) Then zoneName = "Новая зона"
        CaptureLayers()
        ' Side of the zone being edited, or left when there is none.
        Dim currentRegion = RegionForZone(EditedZone())
        Dim side = If(currentRegion Is Nothing,
                      BridgeDeckSide.Left,
                      currentRegion.Side)
        Dim defaultElements = GetDefaultZoneElements(side, zoneName)
        If defaultElements.Count = 0 Then
            defaultElements = GetDefaultZoneElements(
                If(side = BridgeDeckSide.Left,
                   BridgeDeckSide.Right,
                   BridgeDeckSide.Left),
                zoneName)
        End If
        If defaultElements.Count = 0 Then
            MessageBox.Show(
                "Нет элементов полотна для новой зоны.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim region As New BridgeDeckRegionParameters() With {
            .Name = zoneName,
            .Side = defaultElements.First().Side,
            .InnerElementId = defaultElements.First().Id,
            .OuterElementId = defaultElements.Last().Id}
        Dim zone As New BridgeDeckZoneParameters() With {
            .Name = region.Name,
            .RegionId = region.Id,
            .Support = BridgeDeckLayerSupport.BeamTop,
            .StartStation = workingParameters.StartStation,
            .EndStation = workingParameters.EndStation}
        workingSuperstructure.Regions.Add(region)
        workingSuperstructure.ZoneLayers.Add(zone)
        ' Clearing the editing state means the refresh re-reads the current zone's stored name;
        ' selecting the new zone then fires ElementChanged, which captures the old zone and moves
        ' the editor to the new one.
        editingZoneId = String.Empty
        pendingZoneName = String.Empty
        pendingZoneNameChanged = False
        RefreshElementChoices()
        elementCombo.SelectedValue = zone.Id
        zoneNameBox.Focus()
        zoneNameBox.SelectAll()
    End Sub

    ''' <summary>
    ''' Splits the side's elements, in list order, into runs of enabled non-curb elements broken by
    ''' curbs or disabled elements. A zone name containing тротуар returns the first sidewalk alone.
    ''' Otherwise it returns the first run that no other region on the side covers, or the first run
    ''' when all are covered, or an empty list when there are no runs.
    ''' </summary>
    Private Function GetDefaultZoneElements(ByVal side As BridgeDeckSide, ByVal zoneName As String, Optional ByVal excludedRegionId As String = Nothing) As List(Of BridgeDeckElement)
        Dim sideElements = workingParameters.Elements.Where(
            Function(element) element.Side = side).ToList()
        Dim groups = New List(Of List(Of BridgeDeckElement))()
        Dim current = New List(Of BridgeDeckElement)()
        ' Example: [sidewalk S, curb K, lanes L1, L2] gives runs [S] and [L1,L2]; if another
        ' region spans S..S, S is occupied and [L1,L2] is returned.
        For Each element In sideElements
            If Not element.Enabled OrElse element.Kind = BridgeDeckElementKind.Curb Then
                If current.Count > 0 Then groups.Add(current)
                current = New List(Of BridgeDeckElement)()
            Else
                current.Add(element)
            End If
        Next
        If current.Count > 0 Then groups.Add(current)
        If groups.Count = 0 Then Return New List(Of BridgeDeckElement)()

        If zoneName.IndexOf("тротуар", StringComparison.CurrentCultureIgnoreCase) >= 0 Then
            Dim sidewalk = groups.SelectMany(Function(group) group).
                FirstOrDefault(Function(element) element.Kind = BridgeDeckElementKind.Sidewalk)
            If sidewalk IsNot Nothing Then Return New List(Of BridgeDeckElement) From {sidewalk}
        End If

        Dim occupied = New HashSet(Of String)(StringComparer.Ordinal)
        For Each occupiedRegion In workingSuperstructure.Regions.Where(
            Function(candidate) candidate.Side = side AndAlso
                                Not String.Equals(candidate.Id, excludedRegionId,
                                                  StringComparison.Ordinal))
            Dim innerIndex = sideElements.FindIndex(
                Function(element) element.Id = occupiedRegion.InnerElementId)
            Dim outerIndex = sideElements.FindIndex(
                Function(element) element.Id = occupiedRegion.OuterElementId)
            ' A region is counted as occupying its inner-to-outer index range only when both ids
            ' are found and the outer index is not before the inner one.
            If innerIndex >= 0 AndAlso outerIndex >= innerIndex Then
                For ordinal = innerIndex To outerIndex
                    occupied.Add(sideElements(ordinal).Id)
                Next
            End If
        Next
        Return If(groups.FirstOrDefault(
                             Function(group) group.All(
                                 Function(element) Not occupied.Contains(element.Id))),
                         groups(0))
    End Function

    ''' <summary>
    ''' Removes the selected zone and also its region when no other zone and no slab still refers to
    ''' it, then rebuilds the choices, which selects the first remaining zone.
    ''' </summary>
    Private Sub RemoveZone(ByVal sender As Object, ByVal e As EventArgs)
        Dim zone = SelectedZone()
        If zone Is Nothing Then Return
        Dim regionId = zone.RegionId
        workingSuperstructure.ZoneLayers.Remove(zone)
        If Not workingSuperstructure.ZoneLayers.Any(
            Function(candidate) candidate.RegionId = regionId) AndAlso
           Not workingSuperstructure.Slabs.Any(
               Function(candidate) candidate.RegionId = regionId) Then
            workingSuperstructure.Regions.RemoveAll(
                Function(candidate) candidate.Id = regionId)
        End If
        RefreshElementChoices()
    End Sub

    ''' <summary>
    ''' Turns a Double into a Decimal inside [minimum, maximum]; NaN and infinity become 0, which
    ''' lies inside every range used here. For example, 2e7 gives 10,000,000 for the station boxes.
    ''' Values beyond Decimal's range make New Decimal throw OverflowException.
    ''' </summary>
    Private Shared Function ClampDecimal(ByVal value As Double,
                                         ByVal minimum As Decimal,
                                         ByVal maximum As Decimal) As Decimal
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then Return 0D
        Return Math.Max(minimum, Math.Min(maximum, New Decimal(value)))
    End Function

    ''' <summary>
    ''' Commits the editors and saves both parameter sets under the typed name, then reloads the
    ''' names; any failure is shown as a warning and the dialog stays open.
    ''' </summary>
    Private Sub SaveScheme(ByVal sender As Object, ByVal e As EventArgs)
        Try
            CaptureLayers(True)
            BridgeRoadPavementSchemeLibrary.Save(
                libraryDirectory, schemeName.Text, workingParameters, workingSuperstructure)
            LoadSchemeNames()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Commits the editors, then replaces only the superstructure with the loaded scheme, built
    ''' from the typed name and the current parameters. The editing state is reset so the old zone
    ''' id cannot pick up the new values, and everything is rebound.
    ''' </summary>
    Private Sub LoadScheme(ByVal sender As Object, ByVal e As EventArgs)
        Try
            CaptureLayers(True)
            Dim loaded = BridgeRoadPavementSchemeLibrary.Load(
                libraryDirectory, schemeName.Text, workingParameters, workingSuperstructure)
            workingSuperstructure = loaded
            editingZoneId = String.Empty
            pendingZoneName = String.Empty
            pendingZoneNameChanged = False
            RefreshElementChoices()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Assigning DataSource changes the combo text, so the typed name is saved and put back.
    ''' </summary>
    Private Sub LoadSchemeNames()
        Dim current = schemeName.Text
        schemeName.DataSource = BridgeRoadPavementSchemeLibrary.GetNames(libraryDirectory)
        schemeName.Text = current
    End Sub

    ''' <summary>
    ''' The beam-row check runs before the Try, so its exception goes to the caller instead of a
    ''' message box. Inside the Try, the editors are committed, the deck is validated for building
    ''' and, in zone mode, the superstructure against the deck; only then are copies published and
    ''' the dialog closed with OK. Any failure is shown as a warning and the dialog stays open.
    ''' </summary>
    Private Sub AcceptDialog(ByVal buildLayersValue As Boolean)
        If beamThicknessRows.Count = 0 Then
            Throw New InvalidOperationException(
                "Сначала выполните раскладку балок для выбранного сооружения.")
        End If
        Try
            CaptureLayers(True)
            BridgeDeckGeometry.ValidateForBuild(workingParameters)
            If useSuperstructureEditor Then
                BridgeSuperstructureGeometry.Validate(
                    workingParameters, workingSuperstructure)
            End If
            Parameters = BridgeDeckParametersStore.Clone(workingParameters)
            SuperstructureParameters =
                BridgeSuperstructureParametersStore.Clone(workingSuperstructure)
            BuildLayers = True
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            MessageBox.Show(
                ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Parses a cell value in the current culture and throws ArgumentException with the caption
    ''' when the text is Nothing, not numeric, NaN or infinite.
    ''' </summary>
    Private Shared Function ParseCellDouble(ByVal value As Object, ByVal caption As String) As Double
        Dim result As Double
        If Not Double.TryParse(CStr(value), NumberStyles.Float, CultureInfo.CurrentCulture, result) OrElse
           Double.IsNaN(result) OrElse Double.IsInfinity(result) Then
            Throw New ArgumentException(caption & ": введите конечное числовое значение.")
        End If
        Return result
    End Function

    ''' <summary>
    ''' Any side other than left is shown as right.
    ''' </summary>
    Private Shared Function SideCaption(ByVal side As BridgeDeckSide) As String
        Return If(side = BridgeDeckSide.Left, "Лево", "Право")
    End Function

    ''' <summary>
    ''' List item for the combos bound to ids; its property names are used as DisplayMember and
    ''' ValueMember.
    ''' </summary>
    Private NotInheritable Class ElementChoice
        Public Sub New(ByVal idValue As String, ByVal captionValue As String)
            Me.Id = idValue
            Me.Caption = captionValue
        End Sub

        Public ReadOnly Property Id As String
        Public ReadOnly Property Caption As String
    End Class

    ''' <summary>
    ''' List item pairing an enum value with its caption, so a bound combo's SelectedValue holds the
    ''' enum value itself.
    ''' </summary>
    Private NotInheritable Class EnumChoice(Of T)
        Public Sub New(ByVal itemValue As T, ByVal captionValue As String)
            Me.Value = itemValue
            Me.Caption = captionValue
        End Sub

        Public ReadOnly Property Value As T
        Public ReadOnly Property Caption As String
    End Class

End Class
