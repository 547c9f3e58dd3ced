' Edits the monolithic slabs of a bridge superstructure in a modal form. It works on objects
' returned by the stores' Clone methods. Choosing a slab in the slab combo loads that slab and its
' linked region into the editor fields. Each edit goes back through CaptureEditor into the working
' object, and the binding flag stops that write-back while the fields are being filled. The dialog
' closes with OK after validation and exposes SuperstructureParameters. It closes with Retry when
' the host must switch target or pick on the plan, and then exposes a draft snapshot and a request
' code so the host can reopen it with the draft.
Imports System.Drawing
Imports System.Windows.Forms

Public Partial Class BridgeMonolithicSlabDialog
    Inherits Form

    ''' <summary>
    ''' Deck parameters. This code only reads them, for the element lists, the default stations of a
    ''' new slab and validation.
    ''' </summary>
    Private ReadOnly deck As BridgeDeckParameters
    ''' <summary>
    ''' Superstructure being edited. Its Slabs, Regions and ZoneLayers lists are changed in place,
    ''' and OK and Retry hand out clones of it.
    ''' </summary>
    Private ReadOnly working As BridgeSuperstructureParameters
    Private ReadOnly modernStyle As New BridgeModernDialogStyle()

    ''' <summary>
    ''' True while editor controls are filled from the model. Change events raised by those
    ''' assignments then do not write half-filled values back or rebind again.
    ''' </summary>
    Private binding As Boolean
    ''' <summary>
    ''' True while the host fills the subobject and structure combos. Without it, assigning
    ''' DataSource fires SelectedValueChanged and PublishTarget would close the dialog with Retry.
    ''' </summary>
    Private bindingTarget As Boolean
    Private requestValue As BridgeDeckDialogRequest
    Private requestedSubobject As String = String.Empty
    Private requestedStructure As String = String.Empty
    ''' <summary>
    ''' Snapshot of working taken just before a Retry close, so the host can reopen the dialog with
    ''' unsaved edits.
    ''' </summary>
    Private draftValue As BridgeSuperstructureParameters

    Public Sub New(parameters As BridgeDeckParameters, superstructure As BridgeSuperstructureParameters)
        If parameters Is Nothing Then Throw New ArgumentNullException(NameOf(parameters))
        Me.deck = BridgeDeckParametersStore.Clone(parameters)
        Me.working = BridgeSuperstructureParametersStore.Clone(If(superstructure, BridgeSuperstructureParameters.CreateFromLegacy(Me.deck)))
        InitializeDialog()
        RefreshSlabs(Nothing)
    End Sub

    ''' <summary>
    ''' Assigned here only by AcceptDialog, after validation has passed.
    ''' </summary>
    Public Property SuperstructureParameters As BridgeSuperstructureParameters

    Public ReadOnly Property DraftSuperstructureParameters As BridgeSuperstructureParameters
        Get
            Return draftValue
        End Get
    End Property

    Public ReadOnly Property Request As BridgeDeckDialogRequest
        Get
            Return requestValue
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

    Public ReadOnly Property SelectedSlabId As String
        Get
            ' SelectedValue is Nothing when the list is empty or nothing is selected, and then
            ' this yields an empty string.
            Return CStr(If(slabCombo.SelectedValue, String.Empty))
        End Get
    End Property

    ''' <summary>
    ''' Setting SelectedValue raises SelectedIndexChanged, and through that RefreshEditor loads the
    ''' chosen slab. Blank ids are ignored.
    ''' </summary>
    Public Sub SetSelectedSlabId(value As String)
        If Not String.IsNullOrWhiteSpace(value) Then slabCombo.SelectedValue = value
    End Sub

    ''' <summary>
    ''' Null choices bind an empty list. A blank or unmatched selectedId falls back to the first
    ''' item, so a non-empty list ends with a selection.
    ''' </summary>
    Public Sub SetSubobjectChoices(choices As IEnumerable(Of BridgeDeckSubobjectChoice), selectedId As String)
        bindingTarget = True
        Try
            subobjectCombo.DisplayMember = NameOf(BridgeDeckSubobjectChoice.DisplayName)
            subobjectCombo.ValueMember = NameOf(BridgeDeckSubobjectChoice.Id)
            subobjectCombo.DataSource = If(choices, Enumerable.Empty(Of BridgeDeckSubobjectChoice)()).ToList()
            If Not String.IsNullOrWhiteSpace(selectedId) Then subobjectCombo.SelectedValue = selectedId
            If subobjectCombo.SelectedIndex < 0 AndAlso subobjectCombo.Items.Count > 0 Then subobjectCombo.SelectedIndex = 0
        Finally
            bindingTarget = False
        End Try
    End Sub

    Public Sub SetStructureChoices(choices As IEnumerable(Of BridgeDeckStructureChoice), selectedId As String)
        bindingTarget = True
        Try
            structureCombo.DisplayMember = NameOf(BridgeDeckStructureChoice.DisplayName)
            structureCombo.ValueMember = NameOf(BridgeDeckStructureChoice.Id)
            ' Structures flagged IsNew are left out, so only existing structures can be chosen as
            ' a target.
            structureCombo.DataSource = If(choices, Enumerable.Empty(Of BridgeDeckStructureChoice)()).Where(Function(item) Not item.IsNew).ToList()
            If Not String.IsNullOrWhiteSpace(selectedId) Then structureCombo.SelectedValue = selectedId
            If structureCombo.SelectedIndex < 0 AndAlso structureCombo.Items.Count > 0 Then structureCombo.SelectedIndex = 0
        Finally
            bindingTarget = False
        End Try
    End Sub

    Private Sub InitializeDialog()
        Text = "Монолитная плита"
        modernStyle.ConfigureForm(Me, New Size(980, 650), New Size(820, 560))
        For Each combo In {subobjectCombo, structureCombo, slabCombo, sideCombo, innerCombo, outerCombo}
            modernStyle.ConfigureCombo(combo, False)
        Next
        sideCombo.DisplayMember = NameOf(SideChoice.Caption)
        sideCombo.ValueMember = NameOf(SideChoice.Value)
        ' Value holds the enum itself, so SelectedValue returns a BridgeDeckSide, which
        ' CaptureEditor and SideChanged cast directly.
        sideCombo.DataSource = New SideChoice() {
            New SideChoice(BridgeDeckSide.Left, "Лево"),
            New SideChoice(BridgeDeckSide.Right, "Право")}
        ' Inner trim cannot be negative, but outer trim can. Model values outside these ranges are
        ' clamped when shown, and the next edit captures the clamped value.
        ConfigureNumber(trimInnerBox, 0D, 1000D, 3, 0.05D)
        ConfigureNumber(trimOuterBox, -1000D, 1000D, 3, 0.05D)
        ConfigureNumber(startBox, -10000000D, 10000000D, 3, 1D)
        ConfigureNumber(endBox, -10000000D, 10000000D, 3, 1D)
        ' The lower bound of 0.001 keeps zero thickness from being entered.
        ConfigureNumber(thicknessBox, 0.001D, 100D, 3, 0.01D)
        ConfigureNumber(topOffsetBox, 0D, 100D, 3, 0.01D)
        Dim topOffsetHelp = "Это суммарная толщина дорожной одежды над плитой. Низ плиты должен быть " _
            & "не ниже фактического верха балок. При коллизии увеличьте понижение балок или " _
            & "скорректируйте отметку либо толщину плиты."
        ' Set here, before CreateEditorCard runs, because CreateEditorCard copies this text onto
        ' the field's label.
        helpToolTip.SetToolTip(topOffsetBox, topOffsetHelp)
        ' Target combos take effect at once: any user change closes the dialog with a Retry
        ' request.
        AddHandler subobjectCombo.SelectedValueChanged, Sub() PublishTarget(BridgeDeckDialogRequest.SwitchSubobject)
        AddHandler structureCombo.SelectedValueChanged, Sub() PublishTarget(BridgeDeckDialogRequest.SwitchStructure)
        ' During RefreshSlabs this call exits on the binding flag, and RefreshSlabs calls
        ' RefreshEditor itself once the list is bound.
        AddHandler slabCombo.SelectedIndexChanged, Sub() RefreshEditor()
        ' Side has its own handler because a new side also resets the inner and outer elements.
        AddHandler sideCombo.SelectedValueChanged, AddressOf SideChanged
        ' Every other field goes through SlabValueChanged, which writes all fields back on any
        ' single change.
        AddHandler nameBox.TextChanged, AddressOf SlabValueChanged
        AddHandler innerCombo.SelectedValueChanged, AddressOf SlabValueChanged
        AddHandler outerCombo.SelectedValueChanged, AddressOf SlabValueChanged
        AddHandler trimInnerBox.ValueChanged, AddressOf SlabValueChanged
        AddHandler trimOuterBox.ValueChanged, AddressOf SlabValueChanged
        AddHandler startBox.ValueChanged, AddressOf SlabValueChanged
        AddHandler endBox.ValueChanged, AddressOf SlabValueChanged
        AddHandler thicknessBox.ValueChanged, AddressOf SlabValueChanged
        AddHandler topOffsetBox.ValueChanged, AddressOf SlabValueChanged
        Dim content As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .BackColor = BridgeModernDialogStyle.CanvasColor,
            .ColumnCount = 1,
            .RowCount = 3,
            .Padding = New Padding(18, 16, 18, 10),
            .AutoScroll = True,
            .AutoScrollMinSize = New Size(0, 440)
        }
        ' Two fixed 64-pixel cards for target and slab selection, with the editor card taking the
        ' remaining height.
        content.RowStyles.Add(New RowStyle(SizeType.Absolute, 64))
        content.RowStyles.Add(New RowStyle(SizeType.Absolute, 64))
        content.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        content.Controls.Add(CreateTargetCard(), 0, 0)
        content.Controls.Add(CreateSlabSelectorCard(), 0, 1)
        content.Controls.Add(CreateEditorCard(), 0, 2)
        Dim footer = modernStyle.CreateFooter("Построить плиту",
            Sub() AcceptDialog(), Me, True)
        Controls.Add(modernStyle.CreateRoot(modernStyle.CreateHeader("Монолитная плита",
            "Задайте поперечные границы, пикеты, толщину и положение верха плиты."), content, footer))
        ' Tooltip and style resources are released when the form is disposed.
        AddHandler Disposed, AddressOf DisposeDialogResources
    End Sub

    Private Function CreateTargetCard() As Control
        Dim card = modernStyle.CreateCard(10)
        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 4,
            .RowCount = 1
        }
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 120))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 45))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 55))
        subobjectCombo.Dock = DockStyle.Fill
        structureCombo.Dock = DockStyle.Fill
        layout.Controls.Add(New Label() With {.Text = "Имя подобъекта", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 0)
        layout.Controls.Add(subobjectCombo, 1, 0)
        layout.Controls.Add(New Label() With {.Text = "Сооружение", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 2, 0)
        layout.Controls.Add(structureCombo, 3, 0)
        card.Controls.Add(layout)
        Return card
    End Function

    Private Function CreateSlabSelectorCard() As Control
        Dim card = modernStyle.CreateCard(10)
        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 1
        }
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 190))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        slabCombo.Dock = DockStyle.Fill
        layout.Controls.Add(New Label() With {.Text = "Монолитная плита", .Dock = DockStyle.Fill,
            .Font = modernStyle.BoldFont, .ForeColor = BridgeModernDialogStyle.TextColor,
            .TextAlign = ContentAlignment.MiddleLeft}, 0, 0)
        layout.Controls.Add(slabCombo, 1, 0)
        ' Add and Remove change working directly and rebuild the slab list.
        Dim actions As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .WrapContents = False}
        AddAction(actions, "Добавить", AddressOf AddSlab)
        AddAction(actions, "Удалить", AddressOf RemoveSlab)
        layout.Controls.Add(actions, 2, 0)
        card.Controls.Add(layout)
        Return card
    End Function

    Private Function CreateEditorCard() As Control
        Dim card = modernStyle.CreateCard(12)
        Dim layout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 4, .RowCount = 7}
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 180))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 180))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        ' Seven equal rows: 100 / 7 ≈ 14.2857 percent each.
        For i = 0 To 6
            layout.RowStyles.Add(New RowStyle(SizeType.Percent, 14.2857F))
        Next
        AddField(layout, "Название", nameBox, 0, 0)
        AddField(layout, "Сторона", sideCombo, 2, 0)
        AddField(layout, "Внутренний элемент", innerCombo, 0, 1)
        AddField(layout, "Наружный элемент", outerCombo, 2, 1)
        AddField(layout, "Отступ изнутри, м", trimInnerBox, 0, 2)
        AddField(layout, "Отступ снаружи, м", trimOuterBox, 2, 2)
        AddField(layout, "Пикет начала", startBox, 0, 3)
        AddField(layout, "Пикет конца", endBox, 2, 3)
        AddField(layout, "Толщина, м", thicknessBox, 0, 4)
        Dim topOffsetLabel = AddField(layout, "Верх ниже покрытия, м ⓘ", topOffsetBox, 2, 4)
        ' The caption shows the same help as the box, so hovering the ⓘ label also explains the
        ' field.
        helpToolTip.SetToolTip(topOffsetLabel, helpToolTip.GetToolTip(topOffsetBox))
        Dim planActions As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .WrapContents = False}
        ' Plan picks close the dialog with Retry. The host is expected to do the pick and reopen
        ' the dialog.
        AddAction(planActions, "Начало с плана", Sub() PublishPlanRequest(BridgeDeckDialogRequest.PickStartStation))
        AddAction(planActions, "Конец с плана", Sub() PublishPlanRequest(BridgeDeckDialogRequest.PickEndStation))
        layout.Controls.Add(planActions, 0, 5)
        layout.SetColumnSpan(planActions, 4)
        Dim contourActions As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .WrapContents = False}
        AddAction(contourActions, "Выбрать косой контур", Sub() PublishPlanRequest(BridgeDeckDialogRequest.SelectClipContour))
        AddAction(contourActions, "Нарисовать контур", Sub() PublishPlanRequest(BridgeDeckDialogRequest.DrawClipContour))
        ' Clearing the contour stays inside the dialog and changes the selected slab directly.
        AddAction(contourActions, "Очистить контур", AddressOf ClearContour)
        layout.Controls.Add(contourActions, 0, 6)
        layout.SetColumnSpan(contourActions, 4)
        card.Controls.Add(layout)
        Return card
    End Function

    ''' <summary>
    ''' Places the caption at column and the control at column + 1. The label is returned so callers
    ''' can attach a tooltip to it.
    ''' </summary>
    Private Shared Function AddField(layout As TableLayoutPanel, caption As String, control As Control,
                                     column As Integer, row As Integer) As Label
        control.Dock = DockStyle.Fill
        Dim label As New Label() With {.Text = caption, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}
        layout.Controls.Add(label, column, row)
        layout.Controls.Add(control, column + 1, row)
        Return label
    End Function

    Private Sub AddAction(panel As FlowLayoutPanel, caption As String, handler As EventHandler)
        Dim button As New Button() With {.Text = caption, .AutoSize = True, .Height = 30, .Margin = New Padding(4)}
        modernStyle.ConfigureButton(button, False)
        AddHandler button.Click, handler
        panel.Controls.Add(button)
    End Sub

    ''' <summary>
    ''' Also docks the box to fill its cell. The ranges set here are what Clamp uses when values are
    ''' loaded.
    ''' </summary>
    Private Shared Sub ConfigureNumber(control As NumericUpDown, minimum As Decimal, maximum As Decimal,
                                       decimals As Integer, increment As Decimal)
        control.Minimum = minimum
        control.Maximum = maximum
        control.DecimalPlaces = decimals
        control.Increment = increment
        control.Dock = DockStyle.Fill
    End Sub

    ''' <summary>
    ''' Rebuilds the slab list from working.Slabs, showing a default caption for unnamed slabs. It
    ''' selects selectedId if found, otherwise the first slab. The binding flag suppresses
    ''' RefreshEditor during the rebind, and then RefreshEditor runs once at the end.
    ''' </summary>
    Private Sub RefreshSlabs(selectedId As String)
        binding = True
        Try
            slabCombo.DisplayMember = NameOf(ItemChoice.Caption)
            slabCombo.ValueMember = NameOf(ItemChoice.Id)
            slabCombo.DataSource = working.Slabs.Select(
                Function(slab) New ItemChoice(slab.Id,
                    If(String.IsNullOrWhiteSpace(slab.Name), "Монолитная плита", slab.Name))).ToList()
            If Not String.IsNullOrWhiteSpace(selectedId) Then slabCombo.SelectedValue = selectedId
            If slabCombo.SelectedIndex < 0 AndAlso slabCombo.Items.Count > 0 Then slabCombo.SelectedIndex = 0
        Finally
            binding = False
        End Try
        RefreshEditor()
    End Sub

    ''' <summary>
    ''' Loads the selected slab and its region into the editor. Controls are disabled when the slab
    ''' or its region cannot be found. Filling happens with binding set, so the ValueChanged and
    ''' SelectedValueChanged events raised here do not capture.
    ''' </summary>
    Private Sub RefreshEditor()
        If binding Then Exit Sub
        binding = True
        Try
            Dim slab = SelectedSlab()
            Dim region = SelectedRegion(slab)
            Dim hasSlab = slab IsNot Nothing AndAlso region IsNot Nothing
            For Each control In {CType(nameBox, Control), sideCombo, innerCombo, outerCombo,
                trimInnerBox, trimOuterBox, startBox, endBox, thicknessBox, topOffsetBox}
                control.Enabled = hasSlab
            Next
            If Not hasSlab Then Exit Sub
            nameBox.Text = slab.Name
            ' This raises SideChanged, which exits because binding is set.
            sideCombo.SelectedValue = region.Side
            BindElements(region)
            ' Clamp keeps out-of-range values from throwing on assignment. For example, a
            ' TrimFromInner of -0.2 shows as 0 and a Thickness of 0 shows as 0.001.
            trimInnerBox.Value = Clamp(region.TrimFromInner, trimInnerBox.Minimum, trimInnerBox.Maximum)
            trimOuterBox.Value = Clamp(region.TrimFromOuter, trimOuterBox.Minimum, trimOuterBox.Maximum)
            startBox.Value = Clamp(slab.StartStation, startBox.Minimum, startBox.Maximum)
            endBox.Value = Clamp(slab.EndStation, endBox.Minimum, endBox.Maximum)
            thicknessBox.Value = Clamp(slab.Thickness, thicknessBox.Minimum, thicknessBox.Maximum)
            topOffsetBox.Value = Clamp(slab.TopOffsetFromFinishedDeck, topOffsetBox.Minimum, topOffsetBox.Maximum)
        Finally
            binding = False
        End Try
    End Sub

    ''' <summary>
    ''' Candidates are the enabled, non-curb elements on the region's side, in deck order. Each
    ''' combo gets its own list, because combos bound to the same list instance share a currency
    ''' manager and would move together.
    ''' </summary>
    Private Sub BindElements(region As BridgeDeckRegionParameters)
        Dim choices = deck.Elements.Where(
            Function(element) element.Enabled AndAlso element.Side = region.Side AndAlso Not (element.Kind = BridgeDeckElementKind.Curb)
            ).Select(Function(element) New ItemChoice(element.Id, element.Name)).ToList()
        innerCombo.DisplayMember = NameOf(ItemChoice.Caption)
        innerCombo.ValueMember = NameOf(ItemChoice.Id)
        outerCombo.DisplayMember = NameOf(ItemChoice.Caption)
        outerCombo.ValueMember = NameOf(ItemChoice.Id)
        innerCombo.DataSource = choices.ToList()
        outerCombo.DataSource = choices.ToList()
        innerCombo.SelectedValue = region.InnerElementId
        outerCombo.SelectedValue = region.OuterElementId
        ' An unmatched inner id falls back to the first candidate and an unmatched outer id falls
        ' back to the last, so the region spans every candidate.
        If innerCombo.SelectedIndex < 0 AndAlso innerCombo.Items.Count > 0 Then innerCombo.SelectedIndex = 0
        If outerCombo.SelectedIndex < 0 AndAlso outerCombo.Items.Count > 0 Then _
            outerCombo.SelectedIndex = outerCombo.Items.Count - 1
    End Sub

    ''' <summary>
    ''' Writes every editor field into the selected slab and its region. It does nothing while
    ''' binding or when no slab or region is selected. The trimmed slab name is also copied onto the
    ''' region.
    ''' </summary>
    Private Sub CaptureEditor()
        If binding Then Exit Sub
        Dim slab = SelectedSlab(), region = SelectedRegion(slab)
        If slab Is Nothing OrElse region Is Nothing Then Exit Sub
        slab.Name = nameBox.Text.Trim()
        region.Name = slab.Name
        If sideCombo.SelectedValue IsNot Nothing Then region.Side = DirectCast(sideCombo.SelectedValue, BridgeDeckSide)
        region.InnerElementId = CStr(If(innerCombo.SelectedValue, String.Empty))
        region.OuterElementId = CStr(If(outerCombo.SelectedValue, String.Empty))
        ' NumericUpDown values are Decimal, and the model stores Double.
        region.TrimFromInner = CDbl(trimInnerBox.Value)
        region.TrimFromOuter = CDbl(trimOuterBox.Value)
        slab.StartStation = CDbl(startBox.Value)
        slab.EndStation = CDbl(endBox.Value)
        slab.Thickness = CDbl(thicknessBox.Value)
        slab.TopOffsetFromFinishedDeck = CDbl(topOffsetBox.Value)
    End Sub

    ''' <summary>
    ''' Applies the new side and resets the inner and outer elements to the first and last usable
    ''' elements on that side, or to empty strings if there are none. RefreshEditor then rebinds the
    ''' element combos to match.
    ''' </summary>
    Private Sub SideChanged(sender As Object, e As EventArgs)
        If binding OrElse sideCombo.SelectedValue Is Nothing Then Exit Sub
        Dim slab = SelectedSlab(), region = SelectedRegion(slab)
        If region Is Nothing Then Exit Sub
        region.Side = DirectCast(sideCombo.SelectedValue, BridgeDeckSide)
        Dim first = deck.Elements.Where(Function(element) element.Enabled AndAlso element.Side = region.Side AndAlso Not (element.Kind = BridgeDeckElementKind.Curb)).ToList()
        region.InnerElementId = If(first.Count = 0, String.Empty, first.First().Id)
        region.OuterElementId = If(first.Count = 0, String.Empty, first.Last().Id)
        RefreshEditor()
    End Sub

    Private Sub SlabValueChanged(sender As Object, e As EventArgs)
        CaptureEditor()
    End Sub

    ''' <summary>
    ''' Pending edits are captured first, because RefreshSlabs reloads the editor from the model.
    ''' The new region takes the side of the current region, or Left when there is none. The new
    ''' slab spans the deck's start and end stations and links to the region through RegionId.
    ''' </summary>
    Private Sub AddSlab(sender As Object, e As EventArgs)
        CaptureEditor()
        Dim currentRegion = SelectedRegion(SelectedSlab())
        Dim side = If(currentRegion Is Nothing, BridgeDeckSide.Left, currentRegion.Side)
        Dim elements = DefaultSlabElements(side)
        ' If the current side has no usable element, the other side is tried. A warning is
        ' shown only when neither side has one.
        If elements.Count = 0 Then elements = DefaultSlabElements(If(side = BridgeDeckSide.Left, BridgeDeckSide.Right, BridgeDeckSide.Left))
        If elements.Count = 0 Then
            MessageBox.Show("Нет элементов полотна для монолитной плиты.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' Side comes from the elements found, so it may be the side opposite the current one.
        Dim region As New BridgeDeckRegionParameters() With {
            .Name = "Монолитная плита",
            .Side = elements.First().Side,
            .InnerElementId = elements.First().Id,
            .OuterElementId = elements.Last().Id
        }
        Dim slab As New BridgeMonolithicSlabParameters() With {
            .Name = region.Name,
            .RegionId = region.Id,
            .StartStation = deck.StartStation,
            .EndStation = deck.EndStation
        }
        ' Region is added before the slab, so SelectedRegion resolves when RefreshSlabs selects
        ' the new slab.
        working.Regions.Add(region)
        working.Slabs.Add(slab)
        RefreshSlabs(slab.Id)
    End Sub

    ''' <summary>
    ''' Returns the first unbroken run of enabled, non-curb elements on the side, in deck order.
    ''' Unusable elements before the run are skipped, and the first unusable one after it ends the
    ''' scan. Example: [curb, A, B, curb, C] gives [A, B], and [disabled, A, disabled, B] gives [A].
    ''' </summary>
    Private Function DefaultSlabElements(side As BridgeDeckSide) As List(Of BridgeDeckElement)
        Dim elements As New List(Of BridgeDeckElement)()
        For Each candidate In deck.Elements.Where(Function(element) element.Side = side)
            If candidate.Enabled AndAlso Not (candidate.Kind = BridgeDeckElementKind.Curb) Then
                elements.Add(candidate)
            ElseIf elements.Count > 0 Then
                Exit For
            End If
        Next
        Return elements
    End Function

    ''' <summary>
    ''' Removal is refused while a zone layer supported on this slab's top still refers to it. The
    ''' slab's region is removed only when no remaining zone layer or slab refers to it, and
    ''' RemoveAll drops every region with that id.
    ''' </summary>
    Private Sub RemoveSlab(sender As Object, e As EventArgs)
        Dim slab = SelectedSlab()
        If slab Is Nothing Then Exit Sub
        If working.ZoneLayers.Any(Function(zone) zone.Support = BridgeDeckLayerSupport.SlabTop AndAlso zone.SlabId = slab.Id) Then
            MessageBox.Show("Сначала переназначьте или удалите зоны слоев, связанные с этой плитой.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' Read before removal, because the slab is needed for the region check that follows.
        Dim regionId = slab.RegionId
        working.Slabs.Remove(slab)
        If Not working.ZoneLayers.Any(Function(zone) zone.RegionId = regionId) AndAlso
           Not working.Slabs.Any(Function(candidate) candidate.RegionId = regionId) Then
            working.Regions.RemoveAll(Function(region) region.Id = regionId)
        End If
        RefreshSlabs(Nothing)
    End Sub

    ''' <summary>
    ''' The editor has no contour field, so there is nothing to refresh after clearing.
    ''' </summary>
    Private Sub ClearContour(sender As Object, e As EventArgs)
        Dim slab = SelectedSlab()
        If slab IsNot Nothing Then slab.SkewClipContour.Clear()
    End Sub

    ''' <summary>
    ''' Ignored while the host binds targets, and while the form is not visible, such as during
    ''' construction. Both target ids are recorded so the host knows what to open next.
    ''' </summary>
    Private Sub PublishTarget(request As BridgeDeckDialogRequest)
        If bindingTarget OrElse Not Visible Then Exit Sub
        CaptureEditor()
        draftValue = BridgeSuperstructureParametersStore.Clone(working)
        requestValue = request
        requestedSubobject = CStr(If(subobjectCombo.SelectedValue, String.Empty))
        requestedStructure = CStr(If(structureCombo.SelectedValue, String.Empty))
        DialogResult = DialogResult.Retry
        Close()
    End Sub

    ''' <summary>
    ''' Unlike PublishTarget, this leaves the requested subobject and structure ids as they were.
    ''' </summary>
    Private Sub PublishPlanRequest(request As BridgeDeckDialogRequest)
        CaptureEditor()
        draftValue = BridgeSuperstructureParametersStore.Clone(working)
        requestValue = request
        DialogResult = DialogResult.Retry
        Close()
    End Sub

    ''' <summary>
    ''' Validate is expected to throw on bad input. Any exception shows its message and keeps the
    ''' dialog open, and the captured edits stay in working.
    ''' </summary>
    Private Sub AcceptDialog()
        Try
            CaptureEditor()
            ' Only a successful Validate call lets the dialog close with OK.
            BridgeSuperstructureGeometry.Validate(deck, working)
            SuperstructureParameters = BridgeSuperstructureParametersStore.Clone(working)
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when no slab is selected or the id is no longer in working.Slabs.
    ''' </summary>
    Private Function SelectedSlab() As BridgeMonolithicSlabParameters
        Dim selectedId = CStr(If(slabCombo.SelectedValue, String.Empty))
        Return working.Slabs.FirstOrDefault(Function(slab) slab.Id = selectedId)
    End Function

    ''' <summary>
    ''' Finds the region by the slab's RegionId. Nothing here disables the editor in RefreshEditor.
    ''' </summary>
    Private Function SelectedRegion(slab As BridgeMonolithicSlabParameters) As BridgeDeckRegionParameters
        If slab Is Nothing Then Return Nothing
        Return working.Regions.FirstOrDefault(Function(region) region.Id = slab.RegionId)
    End Function

    ''' <summary>
    ''' NaN and infinities map to minimum. Other values are limited to the range; for example, 150
    ''' with a range of 0 to 100 gives 100, and 12.5 with a range of 0.001 to 100 stays 12.5.
    ''' </summary>
    Private Shared Function Clamp(value As Double, minimum As Decimal, maximum As Decimal) As Decimal
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then Return minimum
        Return Math.Max(minimum, Math.Min(maximum, CDec(value)))
    End Function

    Private Sub DisposeDialogResources(sender As Object, e As EventArgs)
        helpToolTip.Dispose()
        modernStyle.Dispose()
    End Sub

    ''' <summary>
    ''' Binding rows for the slab and element combos. DisplayMember and ValueMember refer to these
    ''' properties through NameOf, so renaming them keeps the binding in step.
    ''' </summary>
    Private NotInheritable Class ItemChoice
        Public Sub New(id As String, caption As String)
            Me.Id = id
            Me.Caption = caption
        End Sub

        Public ReadOnly Property Id As String

        Public ReadOnly Property Caption As String
    End Class

    ''' <summary>
    ''' Binding row for the side combo. Value is the enum that SelectedValue returns.
    ''' </summary>
    Private NotInheritable Class SideChoice
        Public Sub New(value As BridgeDeckSide, caption As String)
            Me.Value = value
            Me.Caption = caption
        End Sub

        Public ReadOnly Property Value As BridgeDeckSide

        Public ReadOnly Property Caption As String
    End Class
End Class
