' Edits a working copy of a set of edge-console items in a two-pane dialog and hands a validated
' copy of that set back through the apply callback. A list on the left picks the current item by
' its Id. A grid on the right edits that item's scalar properties by reflection, and a sketch
' previews its section or plan. LoadSelected copies the current item into the controls and
' SaveSelected parses the controls back into a fresh item that replaces it in the draft. The
' shared loading flag stops the change events those copies raise from saving or redrawing again.
' Profile, series and reference commands replace or change the current item and then reload it,
' and the reference command rolls the draft back if its editor is not accepted.
Imports System.Globalization
Imports Newtonsoft.Json
Imports Topomatic.Cad.Foundation

Partial Friend Class BridgeEdgeConsoleDialog

    Private ReadOnly style As New BridgeModernDialogStyle()
    ''' <summary>
    ''' Working copy cloned from the constructor argument, so the caller's parameters stay untouched
    ''' until apply accepts a further clone of it.
    ''' </summary>
    Private ReadOnly draft As BridgeEdgeConsoleParameters
    ''' <summary>
    ''' Maps an item to the beam attachment it sits on, and is called on every preview, profile edit
    ''' and final check.
    ''' </summary>
    Private ReadOnly resolve As Func(Of BridgeEdgeConsoleItem, BridgeEdgeConsoleAttachment)
    Private ReadOnly apply As Func(Of BridgeEdgeConsoleParameters, Boolean)
    Private ReadOnly services As BridgeCustomBeamDialogServices
    ''' <summary>
    ''' Rebuilt on each preview refresh and only drawn by the sketch's Paint handler.
    ''' </summary>
    Private scene As SupportPreviewScene
    ''' <summary>
    ''' Id of the item shown in the controls, or Nothing when the list is empty; every lookup goes
    ''' through Item by this Id.
    ''' </summary>
    Private currentId As String
    ''' <summary>
    ''' Set while code moves values into the controls so that their change events neither save nor
    ''' refresh the preview.
    ''' </summary>
    Private loading As Boolean
    ''' <summary>
    ''' Property names in grid-row order, parallel to captions: row i edits fields(i). Rows 4 and
    ''' later hold metre values that the grid shows multiplied by 1000, so the order must match the
    ''' index checks in LoadSelected, SaveSelected and UpdateModeFields.
    ''' </summary>
    Private ReadOnly fields() As String = {"Name", "SpanNumber", "SourceBeamRow", "SourceBeamAxisId", "WidthM", "RootDepthM", "TipDepthM", "CrossSlopeRatio", "TopOffsetM", "StartOffsetM", "EndOffsetM", "LengthM"}
    Private ReadOnly captions() As String = {"Название", "Пролёт №", "Ряд балки (0 — авто)", "Идентификатор балки", "Ширина по горизонтали, мм", "Толщина у балки, мм", "Толщина наружного края, мм", "Поперечный уклон, ‰", "Смещение верха, мм", "Отступ от начала балки, мм", "Отступ от конца балки, мм", "Фиксированная длина, мм"}

    Friend Sub New(parameters As BridgeEdgeConsoleParameters, resolver As Func(Of BridgeEdgeConsoleItem, BridgeEdgeConsoleAttachment), onApply As Func(Of BridgeEdgeConsoleParameters, Boolean), Optional profileServices As BridgeCustomBeamDialogServices = Nothing)
        MyBase.New()
        ' Later edits go to this clone only.
        draft = BridgeEdgeConsoleParametersStore.Clone(parameters)
        resolve = resolver
        apply = onApply
        services = profileServices
        Me.Text = "Крайние консоли — создание и редактирование"
        style.ConfigureForm(Me, New Size(1100, 820), New Size(980, 740))
        AddHandler Me.Disposed, Sub() style.Dispose()

        Dim body As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1, .Padding = New Padding(16)}
        body.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 230))
        body.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        body.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        Dim left As New TableLayoutPanel With {.Dock = DockStyle.Fill, .RowCount = 2, .ColumnCount = 1}
        left.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        left.RowStyles.Add(New RowStyle(SizeType.Absolute, 116))
        left.Controls.Add(items)
        Dim actions As New FlowLayoutPanel With {.Dock = DockStyle.Fill}
        left.Controls.Add(actions)
        ButtonInto(actions, "Добавить", Sub() AddItem(False))
        ButtonInto(actions, "Копировать", Sub() AddItem(True))
        ButtonInto(actions, "На другую сторону", Sub() CopyOpposite())
        ' Removes every item with the current Id, then lets RefreshList select the first remaining
        ' item or clear the controls.
        ButtonInto(actions, "Удалить", Sub()
                                             If currentId Is Nothing Then Return
                                             draft.Items.RemoveAll(Function(i) i.Id = currentId)
                                             currentId = Nothing
                                             RefreshList()
                                         End Sub)
        Dim leftCard As Panel = style.CreateCard(10)
        leftCard.Controls.Add(left)
        body.Controls.Add(leftCard, 0, 0)

        Dim right As New TableLayoutPanel With {.Dock = DockStyle.Fill, .RowCount = 4, .ColumnCount = 2, .Padding = New Padding(12, 0, 0, 0)}
        right.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 53))
        right.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 47))
        right.RowStyles.Add(New RowStyle(SizeType.Absolute, 68))
        right.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        right.RowStyles.Add(New RowStyle(SizeType.Absolute, 104))
        right.RowStyles.Add(New RowStyle(SizeType.Absolute, 52))
        Dim options As New FlowLayoutPanel With {.Dock = DockStyle.Fill}
        sideBox.Items.AddRange(New Object() {"Слева", "Справа"})
        shapeBox.Items.AddRange(New Object() {"Параметрическое сечение", "Пользовательский профиль"})
        lengthBox.Items.AddRange(New Object() {"По торцам балки", "Фиксированная длина"})
        options.Controls.AddRange(New Control() {enabledBox, sideBox, shapeBox, lengthBox})
        right.Controls.Add(options, 0, 0)
        right.SetColumnSpan(options, 2)
        Dim combos As ComboBox() = New ComboBox() {sideBox, shapeBox, lengthBox, viewBox}
        For Each c As ComboBox In combos
            style.ConfigureCombo(c, False)
        Next

        values.Columns.Add("label", "Параметр")
        values.Columns.Add("value", "Значение")
        values.Columns(0).ReadOnly = True
        values.Columns(0).FillWeight = 65.0F
        values.Columns(1).FillWeight = 35.0F

        For Each column As DataGridViewColumn In values.Columns
            column.SortMode = DataGridViewColumnSortMode.NotSortable
        Next

        For i As Integer = 0 To fields.Length - 1
            values.Rows.Add(captions(i), "")
            values.Rows(i).Tag = fields(i)
        Next
        style.ConfigureGrid(values, False)
        ' Row 3 holds the beam axis identifier, which is kept in the grid for the save round-trip
        ' but hidden from the user.
        values.Rows(3).Visible = False
        Dim valueCard As Panel = style.CreateCard(6)
        valueCard.Controls.Add(values)
        right.Controls.Add(valueCard, 0, 1)
        Dim sketchCard As Panel = style.CreateCard(6)
        sketchCard.Controls.Add(sketch)
        right.Controls.Add(sketchCard, 1, 1)

        Dim commands As New FlowLayoutPanel With {.Dock = DockStyle.Fill}
        ButtonInto(commands, "Профиль и подсечения…", Sub() EditProfile())
        ButtonInto(commands, "УМК по серии…", Sub() ChooseUmk())
        ButtonInto(commands, "Сечение выпуска 2-1…", Sub() ChooseReference())
        ButtonInto(commands, "Обновить эскиз", Sub() RefreshPreview(True))
        ' Saves first so that pending grid edits survive, then clears the stored beam binding so
        ' the resolver chooses the beam again; a row of 0 is the case the caption labels
        ' automatic.
        ButtonInto(commands, "Перепривязать к крайней", Sub()
                                                             SaveSelected()
                                                             Item(currentId).SourceBeamAxisId = ""
                                                             Item(currentId).SourceBeamRow = 0
                                                             LoadSelected()
                                                         End Sub)
        viewBox.Items.AddRange(New Object() {"Сечение у начала", "Сечение у конца", "План консоли"})
        viewBox.SelectedIndex = 0
        commands.Controls.Add(viewBox)
        AddHandler viewBox.SelectedIndexChanged, Sub() RefreshPreview(True)
        right.Controls.Add(commands, 0, 2)
        right.SetColumnSpan(commands, 2)
        right.Controls.Add(message, 0, 3)
        right.SetColumnSpan(message, 2)
        body.Controls.Add(right, 1, 0)

        ' Saves the current item, then checks every enabled item of a clone by computing its
        ' interval against its resolved beam, so a failing item reports here before apply is
        ' called. The dialog closes with OK only when apply returns True; any exception leaves it
        ' open and shows the text in the message label.
        Dim footer As FlowLayoutPanel = style.CreateFooter("Построить / сохранить", Sub(sender, e)
                                                                                        Try
                                                                                            SaveSelected()
                                                                                            Dim candidate = BridgeEdgeConsoleParametersStore.Clone(draft)
                                                                                            For Each valueItem In candidate.Items.Where(Function(i) i.Enabled)
                                                                                                BridgeEdgeConsoleGeometry.Interval(valueItem, resolve(valueItem))
                                                                                            Next
                                                                                            If apply(candidate) Then
                                                                                                DialogResult = DialogResult.OK
                                                                                                Close()
                                                                                            End If
                                                                                        Catch failure As Exception
                                                                                            message.Text = failure.Message
                                                                                        End Try
                                                                                    End Sub, Me, True)
        Me.Controls.Add(style.CreateRoot(style.CreateHeader("Крайние консоли", "Выберите сторону и пролёт, задайте сечение и проверьте положение относительно крайней балки."), body, footer))
        AddHandler items.SelectedIndexChanged, AddressOf SelectionChanged
        AddHandler values.CellEndEdit, Sub() RefreshPreview(True)
        ' The side, shape and length combos redraw with a save, because the preview needs the
        ' parsed item; LoadSelected sets them under loading to avoid that.
        For Each editor In New ComboBox() {sideBox, shapeBox, lengthBox}
            AddHandler editor.SelectedIndexChanged, Sub() If Not loading Then RefreshPreview(True)
        Next
        ' A failed save reverts the checkbox to the stored Enabled value, with loading set so that
        ' this revert does not run the handler again.
        AddHandler enabledBox.CheckedChanged, Sub()
                                                  If loading Then Return
                                                  Try
                                                      SaveSelected()
                                                  Catch failure As Exception
                                                      message.Text = failure.Message
                                                      loading = True
                                                      enabledBox.Checked = currentId IsNot Nothing AndAlso Item(currentId).Enabled
                                                      loading = False
                                                  End Try
                                              End Sub
        ' Paints the last built scene at scale 1 with no offset; RefreshPreview only rebuilds the
        ' scene and invalidates.
        AddHandler sketch.Paint, Sub(sender, e)
                                     If scene IsNot Nothing Then scene.Draw(e.Graphics, sketch.ClientRectangle, 1.0, PointF.Empty)
                                 End Sub
        RefreshList()
    End Sub

    ''' <summary>
    ''' Wraps every button action so that an exception appears as a message box instead of escaping
    ''' the click handler.
    ''' </summary>
    Private Sub ButtonInto(panel As FlowLayoutPanel, text As String, action As Action)
        Dim button As New Button With {.Text = text, .AutoSize = True, .MinimumSize = New Size(0, 32)}
        style.ConfigureButton(button, False)
        AddHandler button.Click, Sub()
                                     Try
                                         action()
                                     Catch failure As Exception
                                         MessageBox.Show(panel.FindForm(), failure.Message, "Крайние консоли", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                     End Try
                                 End Sub
        panel.Controls.Add(button)
    End Sub

    ''' <summary>
    ''' Returns a clone, so callers cannot change the draft through it.
    ''' </summary>
    Friend ReadOnly Property DraftSnapshot As BridgeEdgeConsoleParameters
        Get
            Return BridgeEdgeConsoleParametersStore.Clone(draft)
        End Get
    End Property

    ''' <summary>
    ''' Throws when no item has this Id, including a Nothing Id, so callers need not test the
    ''' selection themselves. SingleOrDefault also throws if two items share an Id.
    ''' </summary>
    Private Function Item(id As String) As BridgeEdgeConsoleItem
        Dim result = draft.Items.SingleOrDefault(Function(i) i.Id = id)
        If result Is Nothing Then Throw New ArgumentException("Консоль не выбрана.")
        Return result
    End Function

    ''' <summary>
    ''' Rebinds the list to a fresh copy of the items, keeps the item whose Id matches currentId or
    ''' falls back to the first, then loads it. Clearing DataSource first forces the list to pick up
    ''' replaced item objects.
    ''' </summary>
    Private Sub RefreshList()
        loading = True
        items.DataSource = Nothing
        items.DisplayMember = "Name"
        items.DataSource = draft.Items.ToList()
        If draft.Items.Count > 0 Then
            items.SelectedItem = draft.Items.FirstOrDefault(Function(i) i.Id = currentId)
            If items.SelectedIndex < 0 Then items.SelectedIndex = 0
            currentId = DirectCast(items.SelectedItem, BridgeEdgeConsoleItem).Id
        Else
            currentId = Nothing
        End If
        loading = False
        LoadSelected()
    End Sub

    ''' <summary>
    ''' Saves the item being left before switching. The user's new selection is captured first
    ''' because SaveSelected rebinds the list and resets the selection to the saved item.
    ''' </summary>
    Private Sub SelectionChanged(sender As Object, e As EventArgs)
        If loading Then Return
        Dim selected = TryCast(items.SelectedItem, BridgeEdgeConsoleItem)
        Try
            SaveSelected()
            loading = True
            items.SelectedItem = selected
            loading = False
            currentId = If(selected Is Nothing, Nothing, selected.Id)
            LoadSelected()
        Catch failure As Exception
            message.Text = failure.Message
            loading = True
            items.SelectedItem = draft.Items.FirstOrDefault(Function(i) i.Id = currentId)
            loading = False
        End Try
    End Sub

    ''' <summary>
    ''' Fills the grid by reflection. Rows 0 to 3 show as plain text and rows 4 and later as value ×
    ''' 1000, e.g. WidthM 0.25 shows "250" and a CrossSlopeRatio of 0.02 shows "20". The combo
    ''' indexes are the enum values cast to Integer. Mode fields are updated before loading is
    ''' cleared, and the preview is drawn without saving.
    ''' </summary>
    Private Sub LoadSelected()
        loading = True
        values.Enabled = currentId IsNot Nothing
        If currentId IsNot Nothing Then
            Dim selected = Item(currentId)
            For i As Integer = 0 To fields.Length - 1
                Dim value = GetType(BridgeEdgeConsoleItem).GetProperty(fields(i)).GetValue(selected)
                values.Rows(i).Cells(1).Value =
                    If(i >= 4,
                       (CDbl(value) * 1000).ToString("0.#########", CultureInfo.CurrentCulture),
                       Convert.ToString(value, CultureInfo.CurrentCulture))
            Next
            sideBox.SelectedIndex = CInt(selected.Side)
            shapeBox.SelectedIndex = CInt(selected.ShapeMode)
            lengthBox.SelectedIndex = CInt(selected.LengthMode)
            enabledBox.Checked = selected.Enabled
        End If
        UpdateModeFields()
        loading = False
        RefreshPreview(False)
    End Sub

    Private Sub SaveSelected()
        ' Does nothing while controls are being filled or with no selection. Otherwise commits any
        ' open cell edit, so the value being typed is included.
        If loading OrElse currentId Is Nothing Then Return
        values.EndEdit()
        Dim original = Item(currentId)
        ' A JSON round-trip gives an independent copy, so a parse or validation failure leaves the
        ' stored item unchanged.
        Dim updated = JsonConvert.DeserializeObject(Of BridgeEdgeConsoleItem)(JsonConvert.SerializeObject(original))
        For i As Integer = 0 To fields.Length - 1
            Dim text = Convert.ToString(values.Rows(i).Cells(1).Value, CultureInfo.CurrentCulture)
            Dim prop = GetType(BridgeEdgeConsoleItem).GetProperty(fields(i))
            ' Rows 4 and later are entered in millimetres (or per mille for the slope) and stored
            ' divided by 1000, e.g. "250" becomes 0.25. Integer properties reject fractions such
            ' as "1.5", and other properties take the text as it is.
            If i >= 4 Then
                prop.SetValue(updated, SupportBearingDialogUi.Number(text) / 1000.0)
            ElseIf prop.PropertyType Is GetType(Integer) Then
                Dim value = SupportBearingDialogUi.Number(text)
                If value <> Math.Truncate(value) Then Throw New ArgumentException(captions(i) & ": требуется целое число.")
                prop.SetValue(updated, CInt(value))
            Else
                prop.SetValue(updated, text)
            End If
        Next
        ' Combo indexes map directly to enum values, so the order of the combo entries must match
        ' the enum order.
        updated.Side = CType(sideBox.SelectedIndex, BridgeEdgeConsoleSide)
        updated.ShapeMode = CType(shapeBox.SelectedIndex, BridgeEdgeConsoleShapeMode)
        updated.LengthMode = CType(lengthBox.SelectedIndex, BridgeEdgeConsoleLengthMode)
        updated.Enabled = enabledBox.Checked
        ' A console moved to another side or span can no longer use its old beam, so the binding
        ' is reset in both the item and the grid.
        If updated.Side <> original.Side OrElse updated.SpanNumber <> original.SpanNumber Then
            updated.SourceBeamAxisId = ""
            updated.SourceBeamRow = 0
            values.Rows(2).Cells(1).Value = "0"
            values.Rows(3).Cells(1).Value = ""
        End If
        ' Switching to custom-profile mode without a profile seeds one from the current item's
        ' geometry.
        If updated.ShapeMode = BridgeEdgeConsoleShapeMode.CustomProfile AndAlso updated.CustomProfile Is Nothing Then
            updated.CustomProfile = BridgeEdgeConsoleGeometry.Profile(original)
        End If
        BridgeEdgeConsoleGeometry.Validate(updated)
        ' Any real change to an item taken from a series preset detaches it from the preset,
        ' appends a note and renames it if its name starts with the series prefix. The comparison
        ' is on serialized JSON, so a save with nothing edited keeps the preset.
        If JsonConvert.SerializeObject(original) <> JsonConvert.SerializeObject(updated) AndAlso
           Not String.IsNullOrEmpty(updated.SeriesPresetId) Then
            updated.SourceNote &= " Изменено пользователем; произвольная консоль на основе серии."
            updated.SeriesPresetId = ""
            If updated.Name.StartsWith("УМК") Then updated.Name = "Консоль на основе " & updated.Name
        End If
        ' Replaces the item by reference position and rebinds the list under loading, so the
        ' selection does not trigger another save.
        draft.Items(draft.Items.IndexOf(original)) = updated
        loading = True
        items.DataSource = Nothing
        items.DisplayMember = "Name"
        items.DataSource = draft.Items.ToList()
        items.SelectedItem = updated
        UpdateModeFields()
        loading = False
    End Sub

    ''' <summary>
    ''' A custom profile makes rows 4 to 7 (width, both depths, slope) read-only and greyed. The
    ''' fixed length in row 11 is editable only when index 1 (fixed length) is chosen. The beam row
    ''' and axis rows are never edited by hand.
    ''' </summary>
    Private Sub UpdateModeFields()
        For i = 4 To 7
            values.Rows(i).Cells(1).ReadOnly = shapeBox.SelectedIndex = 1
            values.Rows(i).Cells(1).Style.BackColor = If(shapeBox.SelectedIndex = 1, SystemColors.Control, Color.White)
        Next
        values.Rows(11).Cells(1).ReadOnly = lengthBox.SelectedIndex = 0
        values.Rows(11).Cells(1).Style.BackColor = If(lengthBox.SelectedIndex = 0, SystemColors.Control, Color.White)
        values.Rows(2).Cells(1).ReadOnly = True
        values.Rows(3).Cells(1).ReadOnly = True
    End Sub

    ''' <summary>
    ''' Builds on the copy that AddItem has just selected. The side flip and the binding reset
    ''' change the draft item directly, and LoadSelected then shows them.
    ''' </summary>
    Private Sub CopyOpposite()
        AddItem(True)
        Dim copy = Item(currentId)
        copy.Side = If(copy.Side = BridgeEdgeConsoleSide.Left, BridgeEdgeConsoleSide.Right, BridgeEdgeConsoleSide.Left)
        copy.SourceBeamAxisId = ""
        copy.SourceBeamRow = 0
        LoadSelected()
    End Sub

    ''' <summary>
    ''' Saves the current item first, so a copy takes its latest edits. A copy with nothing selected
    ''' falls back to a new default item but still gets the name suffix. Every added item gets a new
    ''' GUID Id and becomes the selection.
    ''' </summary>
    Private Sub AddItem(copy As Boolean)
        SaveSelected()
        Dim added As BridgeEdgeConsoleItem
        If copy AndAlso currentId IsNot Nothing Then
            added = JsonConvert.DeserializeObject(Of BridgeEdgeConsoleItem)(JsonConvert.SerializeObject(Item(currentId)))
        Else
            added = New BridgeEdgeConsoleItem()
        End If
        added.Id = Guid.NewGuid().ToString("D")
        If copy Then added.Name &= " — копия"
        draft.Items.Add(added)
        currentId = added.Id
        RefreshList()
    End Sub

    ''' <summary>
    ''' The editor receives the item's current profile and the console length as the difference
    ''' between the interval ends, e.g. 2.35 − 0.35 = 2.0 m.
    ''' </summary>
    Friend Function CreateProfileEditor(itemId As String) As BridgeCustomBeamConstructorDialog
        Dim selected = Item(itemId)
        Dim interval = BridgeEdgeConsoleGeometry.Interval(selected, resolve(selected))
        Return New BridgeCustomBeamConstructorDialog(BridgeEdgeConsoleGeometry.Profile(selected),
            interval(1) - interval(0), services, BridgeCustomBeamConstructorMode.EmbeddedSnapshot)
    End Function

    ''' <summary>
    ''' Returns False without changes unless the editor closed with OK and produced a snapshot. The
    ''' root check and a trial mesh at the current length run before anything is assigned, so a
    ''' failing profile throws and leaves the item as it was.
    ''' </summary>
    Friend Function AcceptProfileEditor(itemId As String, editor As BridgeCustomBeamConstructorDialog) As Boolean
        If editor Is Nothing OrElse editor.DialogResult <> DialogResult.OK OrElse editor.EmbeddedAcceptedDefinitionSnapshot Is Nothing Then Return False
        Dim accepted = editor.EmbeddedAcceptedDefinitionSnapshot
        BridgeEdgeConsoleGeometry.ValidateRoot(accepted)
        Dim selected = Item(itemId)
        Dim interval = BridgeEdgeConsoleGeometry.Interval(selected, resolve(selected))
        BridgeCustomBeamGeometry.CreateMesh(accepted, interval(1) - interval(0))
        ' Changes the draft item in place; accepting a profile also detaches the item from any
        ' series preset.
        selected.CustomProfile = accepted
        selected.ShapeMode = BridgeEdgeConsoleShapeMode.CustomProfile
        selected.SeriesPresetId = ""
        If selected.Name.StartsWith("УМК") Then selected.Name = "Профиль на основе " & selected.Name
        LoadSelected()
        Return True
    End Function

    Private Sub EditProfile()
        SaveSelected()
        ' The Using block disposes the editor after its result has been read.
        Using editor As BridgeCustomBeamConstructorDialog = CreateProfileEditor(currentId)
            editor.ShowDialog(Me)
            AcceptProfileEditor(currentId, editor)
        End Using
    End Sub

    ''' <summary>
    ''' Replaces the item's profile with the reference section placed at the given root point and
    ''' direction and records them in the note. InvariantCulture keeps the numbers in the note
    ''' independent of the user's locale.
    ''' </summary>
    Friend Function UseReferenceProfile(itemId As String, reference As BridgeEdgeConsoleReferenceProfile, rootYM As Double, rootZM As Double, outwardSign As Integer) As Boolean
        Dim definition = BridgeEdgeConsoleProfileFactory.AttachReference(reference, rootYM, rootZM, outwardSign)
        Dim selected = Item(itemId)
        selected.CustomProfile = definition
        selected.ShapeMode = BridgeEdgeConsoleShapeMode.CustomProfile
        selected.SeriesPresetId = ""
        selected.SourceNote = reference.Caption & ". " & reference.SourceNote &
            String.Format(CultureInfo.InvariantCulture, " Корень Y={0} м, Z={1} м; направление {2}.", rootYM, rootZM, outwardSign)
        LoadSelected()
        Return True
    End Function

    Private Sub ChooseUmk()
        SaveSelected()
        ' The seed dialog in series mode supplies the width and length passed to the factory. The
        ' new item takes over the Id, span, side and beam binding of the old one, so it stays
        ' selected after RefreshList.
        Using seed As New BridgeEdgeConsoleSeedDialog(False)
            If seed.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim replacement = BridgeEdgeConsoleProfileFactory.CreateSeriesUmk(seed.WidthMm, seed.LengthCm)
            Dim selected = Item(currentId)
            replacement.Id = selected.Id
            replacement.SpanNumber = selected.SpanNumber
            replacement.Side = selected.Side
            replacement.SourceBeamAxisId = selected.SourceBeamAxisId
            replacement.SourceBeamRow = selected.SourceBeamRow
            draft.Items(draft.Items.IndexOf(selected)) = replacement
            RefreshList()
        End Using
    End Sub

    Private Sub ChooseReference()
        SaveSelected()
        Using seed As New BridgeEdgeConsoleSeedDialog(True)
            If seed.ShowDialog(Me) <> DialogResult.OK Then Return
            ' The draft is cloned before the reference is applied, so cancelling the editor or any
            ' exception restores the items from the clone.
            Dim snapshot = BridgeEdgeConsoleParametersStore.Clone(draft)
            Dim accepted = False
            Try
                UseReferenceProfile(currentId, seed.Reference, seed.RootY, seed.RootZ, seed.OutwardSign)
                Using editor = CreateProfileEditor(currentId)
                    editor.ShowDialog(Me)
                    accepted = AcceptProfileEditor(currentId, editor)
                End Using
            Finally
                If Not accepted Then
                    draft.Items = snapshot.Items
                    RefreshList()
                End If
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Any failure, such as an invalid value or an unresolvable beam, is shown in the message label
    ''' instead of a drawing, and the sketch is still invalidated.
    ''' </summary>
    Private Sub RefreshPreview(save As Boolean)
        If loading Then Return
        ' A new empty scene each time, so a failed refresh paints nothing stale.
        scene = New SupportPreviewScene()
        Try
            If save Then SaveSelected()
            If currentId Is Nothing Then
                message.Text = "Добавьте консоль. Левая и правая стороны редактируются независимо."
                sketch.Invalidate()
                Return
            End If
            Dim selected = Item(currentId)
            Dim profile = BridgeEdgeConsoleGeometry.Profile(selected)
            ' Index 1 shows the last station; index 0 and the plan view start from the first
            ' station.
            Dim station = If(viewBox.SelectedIndex = 1,
                profile.Stations.Last(), profile.Stations.First())
            ' Each contour is closed by joining its last point back to the first through the
            ' modulo index.
            For Each contour In (New List(Of List(Of BridgeCustomBeamPoint)) From {station.Outer}).Concat(station.Holes)
                For i As Integer = 0 To contour.Count - 1
                    Dim p = contour(i)
                    Dim q = contour((i + 1) Mod contour.Count)
                    scene.AddLine(p.Y, p.Z, q.Y, q.Z, SupportPreviewElementKind.MainBeam, 0)
                Next
            Next
            ' The width dimension spans Y from 0 to the outermost point and sits 0.1 m beyond the
            ' smallest Z; its text is that width in millimetres.
            Dim outer = Aggregate value In station.Outer Into Max(value.Y)
            Dim top = Aggregate value In station.Outer Into Min(value.Z)
            scene.AddDimension(0.0, top - 0.1, outer, top - 0.1, outer * 1000.0, 0)
            scene.AddLabel(0.0, 0.0, "Грань примыкания к балке", 0)

            Dim attachment = resolve(selected)
            Dim interval = BridgeEdgeConsoleGeometry.Interval(selected, attachment)
            ' The plan view replaces the section scene and draws the mesh outline in a frame local
            ' to the beam start.
            If viewBox.SelectedIndex = 2 Then
                scene = New SupportPreviewScene()
                Dim mesh = BridgeEdgeConsoleGeometry.CreateMesh(selected, attachment)
                Dim beam = attachment.At(interval(0))
                ' Axial is the outward direction turned by 90° and reversed for the right side.
                ' For example, an outward direction of (0, 1) gives (1, 0) on the left and (−1, 0)
                ' on the right, so a point offset (2, 0.5) from the beam start maps to (2, 0.5) on
                ' the left and (−2, 0.5) on the right.
                Dim axial = New Vector2D(attachment.Outward.Y, -attachment.Outward.X)
                If attachment.Side = BridgeEdgeConsoleSide.Right Then axial = axial * -1.0
                Dim map As Func(Of Vector3D, SupportPreviewPoint) =
                    Function(p As Vector3D) As SupportPreviewPoint
                        Return New SupportPreviewPoint(
                            (p.X - beam.X) * axial.X + (p.Y - beam.Y) * axial.Y,
                            (p.X - beam.X) * attachment.Outward.X + (p.Y - beam.Y) * attachment.Outward.Y)
                    End Function
                For Each boundary In BridgeEdgeConsoleBuilder.PlanBoundaries(mesh)
                    For i As Integer = 0 To boundary.Count - 1
                        Dim p = map(boundary(i))
                        Dim q = map(boundary((i + 1) Mod boundary.Count))
                        scene.AddLine(p.X, p.Y, q.X, q.Y, SupportPreviewElementKind.MainBeam, 0)
                    Next
                Next
                ' The placement axis runs from the interval start, the origin of the local frame,
                ' to the mapped interval end. The dimension below it shows the same length in
                ' millimetres.
                Dim finish = map(attachment.At(interval(1)))
                scene.AddLine(0.0, 0.0, finish.X, finish.Y, SupportPreviewElementKind.PlacementAxis, 0)
                scene.AddDimension(0.0, -0.3, interval(1) - interval(0), -0.3,
                                   (interval(1) - interval(0)) * 1000.0, 0)
                scene.AddLabel(0.0, 0.0, "Начало по ходу оси", 0)
            End If
            ' Reports the resolved span and row and the actual length between the interval ends.
            ' For example, ends at 0.35 m and 2.35 m give "2000" mm.
            message.Text = "Балка: пролёт " & attachment.SpanNumber.ToString() & ", ряд " & attachment.RowNumber.ToString() &
                ". Фактическая длина консоли " & ((interval(1) - interval(0)) * 1000.0).ToString("0.###") & " мм." & vbCrLf &
                selected.SourceNote
        Catch failure As Exception
            message.Text = failure.Message
        End Try
        sketch.Invalidate()
    End Sub

End Class
