' Provides a WinForms panel for editing designed supports placed along the segments of a stair
' layout. A read-only grid lists the supports, and a scrolling column of field groups edits one
' support at a time. The host calls LoadSupports with a list, a layout and a construction type.
' The editor keeps a deep copy of the list, fills the grid and loads the chosen support into the
' fields. Once the user edits a field or starts a new draft, row switching, adding and deleting
' are blocked until the host reloads or the user cancels. ReadSupports parses the fields and
' merges them into a copy of the list, while the buttons only raise events for the host to handle.
Imports System.IO

Friend NotInheritable Partial Class BridgeConeStairDesignedSupportEditor

    Private Const Prefix As String = "BridgeConeStairDesignedSupport"

    ''' <summary>
    ''' Working copy of the supports; LoadSupports replaces it with a deep clone, so editing the
    ''' fields never touches the caller's objects. When the construction type is NoData it may hold
    ''' Nothing entries, so every lookup checks each item for Nothing first.
    ''' </summary>
    Private supportsValue As List(Of BridgeConeStairDesignedSupportParameters) =
                                     New List(Of BridgeConeStairDesignedSupportParameters)()

    ''' <summary>
    ''' Records that LoadSupports received Nothing rather than an empty list, so ReadSupports and
    ''' ReadPublishedSupports can give Nothing back when nothing was added.
    ''' </summary>
    Private sourceWasNothing As Boolean
    Private layoutValue As BridgeConeStairDesignedLayoutParameters
    ''' <summary>
    ''' Id of the loaded support whose values are in the fields. It is Nothing while a new draft is
    ''' open or when the grid has no rows.
    ''' </summary>
    Private selectedSupportIdValue As String
    ''' <summary>
    ''' Fresh GUID string for a new support that is not yet in the list; SelectedSupportId and
    ''' ReadDraft fall back to it when no loaded support is selected.
    ''' </summary>
    Private draftId As String
    ''' <summary>
    ''' True from AddDraft until a cancel, a row switch or a reload; together with rawDirty it makes
    ''' up HasPendingRawEdits.
    ''' </summary>
    Private newDraft As Boolean
    ''' <summary>
    ''' Set by any user edit of a field and by AddDraft; cleared by LoadSelectedSupport,
    ''' ClearFields, CancelDraft and LoadSupports.
    ''' </summary>
    Private rawDirty As Boolean
    ''' <summary>
    ''' Guard raised around programmatic updates of fields and the grid. DraftControlChanged and
    ''' GridSelectionChanged return early while it is True, so filling the fields neither marks them
    ''' dirty nor re-enters row loading.
    ''' </summary>
    Private loading As Boolean
    Private constructionTypeValue As BridgeConeStairConstructionType
    ''' <summary>
    ''' Latest check results from the host, matched to supports by Id; LoadSupports and
    ''' ClearDiagnostics reset it to Nothing.
    ''' </summary>
    Private diagnosticsValue As IList(Of BridgeConeStairDesignedSupportResult)
    ''' <summary>
    ''' Keeps RestoreSelectedGridRow from queuing a second deferred reselect while one is still
    ''' waiting to run.
    ''' </summary>
    Private selectionRestorePending As Boolean

    ''' <summary>
    ''' The buttons raise these events and do no work themselves; the handler of each event carries
    ''' out the action.
    ''' </summary>
    Friend Event ApplyRequested As EventHandler
    Friend Event DeleteRequested As EventHandler
    Friend Event CreateLayoutRequested As EventHandler
    Friend Event ShowSectionRequested As EventHandler
    Friend Event FitHeightRequested As EventHandler

    ''' <summary>
    ''' Builds the whole layout: the action buttons at the top, a grid of fixed height in the
    ''' middle, and the scrolling field groups below. The style is required because the grid, the
    ''' combos and the buttons all take their look from it.
    ''' </summary>
    Friend Sub New(style As BridgeModernDialogStyle)
        If style Is Nothing Then
            Throw New ArgumentNullException(NameOf(style))
        End If

        Name = "BridgeConeStairDesignedSupportEditor"
        Dock = DockStyle.Fill
        ConfigureGrid(style)
        For Each editor As ComboBox In {hostSegmentCombo, elevationDatumCombo, postSectionKindCombo}
            style.ConfigureCombo(editor, False)
        Next

        ' The enum values themselves are stored as items, so ReadDraft and UpdateControlState can
        ' cast SelectedItem straight back to the enum, while the Format handlers supply the
        ' captions shown.
        elevationDatumCombo.Items.AddRange(
            [Enum].GetValues(GetType(BridgeConeStairDesignedSupportDatum)).Cast(Of Object)().ToArray())
        postSectionKindCombo.Items.AddRange(
            [Enum].GetValues(GetType(BridgeConeStairSectionKind)).Cast(Of Object)().ToArray())
        ' FormattingEnabled must be True for the combos to use the text that the Format handlers
        ' return.
        elevationDatumCombo.FormattingEnabled = True
        postSectionKindCombo.FormattingEnabled = True
        AddHandler elevationDatumCombo.Format, AddressOf FormatDatum
        AddHandler postSectionKindCombo.Format, AddressOf FormatSectionKind

        Dim buttonsLayout = New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .AutoSize = True,
                                                        .AutoSizeMode = AutoSizeMode.GrowAndShrink,
                                                        .WrapContents = True}
        ' Six action buttons sit in a wrapping flow panel; fitHeightButton gets the same styling
        ' but is placed inside the post group instead.
        For Each button As Button In {addButton, deleteButton, applyButton, cancelEditButton, createLayoutButton,
                                      showSectionButton}
            style.ConfigureButton(button, False)
            button.AutoSize = True
            button.Height = 30
            buttonsLayout.Controls.Add(button)
        Next
        style.ConfigureButton(fitHeightButton, False)
        fitHeightButton.AutoSize = True
        fitHeightButton.Height = 30

        ' A single-column table stacks the five groups in rows 0 to 4 and grows with its content.
        Dim fields = New TableLayoutPanel() With {.Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 1,
                                                  .Padding = New Padding(6)}
        fields.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        fields.Controls.Add(CreateBindingGroup(), 0, 0)
        fields.Controls.Add(CreateFootingGroup(), 0, 1)
        ' The post and base plate groups are kept in fields because UpdateControlState toggles
        ' their Enabled and Visible state.
        postGroup = CreatePostGroup()
        basePlateGroup = CreateBasePlateGroup()
        fields.Controls.Add(postGroup, 0, 2)
        fields.Controls.Add(basePlateGroup, 0, 3)
        fields.Controls.Add(CreateResultGroup(), 0, 4)

        Dim fieldScroll = New Panel() With {.Dock = DockStyle.Fill, .AutoScroll = True}
        fieldScroll.Controls.Add(fields)
        ' Keeps the auto-sized field table as wide as the scroll panel minus a vertical scroll
        ' bar, so groups wrap to the visible width and only vertical scrolling appears. For a
        ' client width of 400 and a scroll bar width of 17, the table gets 383. Math.Max keeps the
        ' width at 1 or more when the panel collapses.
        Dim updateFieldWidth As MethodInvoker = Sub()
                                                    Dim targetWidth As Integer =
                                                                Math.Max(1,
                                                                         fieldScroll.ClientSize.Width -
                                                                         SystemInformation.VerticalScrollBarWidth)
                                                    ' Sizes are only assigned when they differ, so the
                                                    ' Layout handler does not keep re-triggering layout
                                                    ' with the same values.
                                                    If fields.MaximumSize.Width <> targetWidth Then
                                                        fields.MaximumSize = New Size(targetWidth, 0)
                                                    End If

                                                    If fields.Width <> targetWidth Then
                                                        fields.Width = targetWidth
                                                    End If
                                                End Sub
        ' Both events are handled because the client size can change without a layout pass, and a
        ' layout can run before the size has settled.
        AddHandler fieldScroll.ClientSizeChanged, Sub() updateFieldWidth()
        AddHandler fieldScroll.Layout, Sub() updateFieldWidth()

        Dim content = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3,
                                                   .Padding = New Padding(3)}
        content.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        content.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        ' The grid row is fixed at 142 pixels; the last row gives all remaining height to the
        ' scrolling fields.
        content.RowStyles.Add(New RowStyle(SizeType.Absolute, 142F))
        content.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        content.Controls.Add(buttonsLayout, 0, 0)
        content.Controls.Add(supportGrid, 0, 1)
        content.Controls.Add(fieldScroll, 0, 2)
        Controls.Add(content)

        helpToolTip.SetToolTip(relativeStationText, "Доля длины участка: 0 — начало, 1 — конец.")
        helpToolTip.SetToolTip(postHeightText,
                               "Высота стойки задаётся вручную. " +
                                "Проверка ниже сравнивает верх стойки или фундамента с фактической поверхностью опирания.")

        ' Handlers are wired only after every control exists. The first UpdateControlState leaves
        ' editing disabled because there is no layout and no draft yet.
        WireEvents()
        UpdateControlState()
    End Sub

    ''' <summary>
    ''' Sets the grid to read-only, full-row, single selection. RefreshGrid fills the rows and
    ''' stores each support Id in the row Tag, which is how a selected row maps back to a support.
    ''' The three column fill weights are 34, 32 and 34.
    ''' </summary>
    Private Sub ConfigureGrid(style As BridgeModernDialogStyle)
        style.ConfigureGrid(supportGrid, False)
        supportGrid.Dock = DockStyle.Fill
        supportGrid.AutoGenerateColumns = False
        supportGrid.AllowUserToAddRows = False
        supportGrid.AllowUserToDeleteRows = False
        supportGrid.AllowUserToResizeRows = False
        supportGrid.MultiSelect = False
        supportGrid.ReadOnly = True
        supportGrid.RowHeadersVisible = False
        supportGrid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        supportGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        supportGrid.Columns.Add(New DataGridViewTextBoxColumn() _
                                    With {.Name = "Mark", .HeaderText = "Марка", .FillWeight = 34})
        supportGrid.Columns.Add(New DataGridViewTextBoxColumn() _
                                    With {.Name = "Host", .HeaderText = "Участок", .FillWeight = 32})
        supportGrid.Columns.Add(New DataGridViewTextBoxColumn() _
                                    With {.Name = "Station", .HeaderText = "Положение 0–1", .FillWeight = 34})
    End Sub

    ''' <summary>
    ''' Collects the fields that place the support: host segment, relative station, lateral offset,
    ''' mark, elevation datum and reference elevation.
    ''' </summary>
    Private Function CreateBindingGroup() As GroupBox
        Dim fields = FieldLayout()
        AddField(fields, "Участок профиля", hostSegmentCombo)
        AddField(fields, "Положение на участке, 0–1", relativeStationText)
        AddField(fields, "Поперечное смещение, м", lateralOffsetText)
        AddField(fields, "Марка", markText)
        AddField(fields, "Основание отметки", elevationDatumCombo)
        AddField(fields, "Абсолютная отметка основания, м", referenceElevationText)
        Return FieldGroup("Привязка", fields)
    End Function

    Private Function CreateFootingGroup() As GroupBox
        Dim fields = FieldLayout()
        AddField(fields, "Смещение подошвы, м", footingBottomOffsetText)
        AddField(fields, "Высота, м", footingHeightText)
        AddField(fields, "Длина подошвы, м", footingBottomLengthText)
        AddField(fields, "Ширина подошвы, м", footingBottomWidthText)
        AddField(fields, "Длина верха, м", footingTopLengthText)
        AddField(fields, "Ширина верха, м", footingTopWidthText)
        Return FieldGroup("Фундамент", fields)
    End Function

    ''' <summary>
    ''' Rows with an empty caption span both columns, so the checkbox, the fit-height button and the
    ''' note take the full width.
    ''' </summary>
    Private Function CreatePostGroup() As GroupBox
        Dim fields = FieldLayout()
        AddField(fields, String.Empty, hasPostCheck)
        AddField(fields, "Сечение", postSectionKindCombo)
        AddField(fields, "Размер вдоль лестницы, м", postSectionWidthText)
        AddField(fields, "Поперечный размер, м", postSectionHeightText)
        AddField(fields, "Толщина стенки, м", postSectionWallText)
        AddField(fields, "Высота стойки, м", postHeightText)
        AddField(fields, String.Empty, fitHeightButton)
        AddField(fields, String.Empty,
                    New Label() With {.Text = "Высота стойки задаётся вручную.", .AutoSize = True,
                                      .ForeColor = BridgeModernDialogStyle.MutedTextColor})
        Return FieldGroup("Стойка", fields)
    End Function

    ''' <summary>
    ''' Base plate fields; UpdateControlState shows this group only for the Steel construction type.
    ''' </summary>
    Private Function CreateBasePlateGroup() As GroupBox
        Dim fields = FieldLayout()
        AddField(fields, "Длина, м", basePlateLengthText)
        AddField(fields, "Ширина, м", basePlateWidthText)
        AddField(fields, "Толщина, м", basePlateThicknessText)
        Return FieldGroup("Опорная плита", fields)
    End Function

    ''' <summary>
    ''' Wraps the status label in a padded panel whose width caps the label's maximum width, so long
    ''' messages wrap instead of widening the group. With a client width of 300 and padding of 4 on
    ''' each side, the label is limited to 292.
    ''' </summary>
    Private Function CreateResultGroup() As GroupBox
        Dim statusHost = New Panel() With {.Dock = DockStyle.Top, .AutoSize = True, .Padding = New Padding(4)}
        statusLabel.Dock = DockStyle.Top
        statusHost.Controls.Add(statusLabel)
        Dim updateWidth As MethodInvoker = Sub()
                                               Dim targetWidth As Integer = Math.Max(1,
                                                                                statusHost.ClientSize.Width -
                                                                                statusHost.Padding.Horizontal)
                                               If statusLabel.MaximumSize.Width <> targetWidth Then
                                                   statusLabel.MaximumSize = New Size(targetWidth, 0)
                                               End If
                                           End Sub
        AddHandler statusHost.ClientSizeChanged, Sub() updateWidth()
        AddHandler statusHost.Layout, Sub() updateWidth()
        Dim resultGroup = New GroupBox() With {.Text = "Результат проверки", .Dock = DockStyle.Top, .AutoSize = True,
                                               .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Padding = New Padding(6)}
        resultGroup.Controls.Add(statusHost)
        Return resultGroup
    End Function

    ''' <summary>
    ''' Two-column table with captions in 58 percent of the width and editors in 42 percent.
    ''' </summary>
    Private Shared Function FieldLayout() As TableLayoutPanel
        Dim result As New TableLayoutPanel() With {.Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 2,
                                                   .Padding = New Padding(4)}
        result.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 58F))
        result.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 42F))
        Return result
    End Function

    Private Shared Function FieldGroup(caption As String, content As Control) As GroupBox
        Dim group = New GroupBox() With {.Text = caption, .Dock = DockStyle.Top, .AutoSize = True,
                                         .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Padding = New Padding(5)}
        group.Controls.Add(content)
        Return group
    End Function

    ''' <summary>
    ''' Appends one auto-sized row. The new row index is read before RowCount is increased, so the
    ''' first field on a fresh panel lands in row 0. An empty caption makes the control span both
    ''' columns instead of adding a label.
    ''' </summary>
    Private Shared Sub AddField(panel As TableLayoutPanel, caption As String, control As Control)
        Dim row = panel.RowCount
        panel.RowCount += 1
        panel.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        control.Dock = DockStyle.Fill
        control.Margin = New Padding(3, 5, 3, 5)
        If caption.Length = 0 Then
            panel.Controls.Add(control, 0, row)
            panel.SetColumnSpan(control, 2)
        Else
            panel.Controls.Add(New Label() With {.Text = caption, .Dock = DockStyle.Fill, .AutoSize = True,
                                                 .TextAlign = ContentAlignment.MiddleLeft}, 0, row)
            panel.Controls.Add(control, 1, row)
        End If
    End Sub

    ''' <summary>
    ''' Every editor change goes to DraftControlChanged. Add and Cancel are handled here, and the
    ''' other buttons only raise their events.
    ''' </summary>
    Private Sub WireEvents()
        AddHandler addButton.Click, AddressOf AddDraft
        AddHandler deleteButton.Click, Sub() RaiseEvent DeleteRequested(Me, EventArgs.Empty)
        AddHandler applyButton.Click, Sub() RaiseEvent ApplyRequested(Me, EventArgs.Empty)
        AddHandler cancelEditButton.Click, AddressOf CancelDraft
        AddHandler createLayoutButton.Click, Sub() RaiseEvent CreateLayoutRequested(Me, EventArgs.Empty)
        AddHandler showSectionButton.Click, Sub() RaiseEvent ShowSectionRequested(Me, EventArgs.Empty)
        AddHandler fitHeightButton.Click, Sub() RaiseEvent FitHeightRequested(Me, EventArgs.Empty)
        ' Row changes are tracked through the current cell, which SelectGridSupport and
        ' LoadSupports set in code.
        AddHandler supportGrid.CurrentCellChanged, AddressOf GridSelectionChanged
        AddHandler elevationDatumCombo.SelectedIndexChanged, AddressOf DraftControlChanged
        AddHandler hasPostCheck.CheckedChanged, AddressOf DraftControlChanged
        AddHandler postSectionKindCombo.SelectedIndexChanged, AddressOf DraftControlChanged
        For Each editor As TextBox In {relativeStationText, lateralOffsetText, markText, referenceElevationText,
                                       footingBottomOffsetText, footingHeightText, footingBottomLengthText,
                                       footingBottomWidthText, footingTopLengthText, footingTopWidthText,
                                       postSectionWidthText, postSectionHeightText, postSectionWallText,
                                       postHeightText, basePlateLengthText, basePlateWidthText,
                                       basePlateThicknessText}
            AddHandler editor.TextChanged, AddressOf DraftControlChanged
        Next
        AddHandler hostSegmentCombo.SelectedIndexChanged, AddressOf DraftControlChanged
    End Sub

    ''' <summary>
    ''' Opens a new unsaved support filled with default values; it does nothing unless the layout
    ''' has at least one segment, because the host combo is set to index 0. The defaults are written
    ''' under the loading guard so they do not pass through DraftControlChanged. newDraft and
    ''' rawDirty are set directly so the draft still counts as pending.
    ''' </summary>
    Private Sub AddDraft(sender As Object, e As EventArgs)
        If layoutValue Is Nothing OrElse layoutValue.Segments Is Nothing OrElse layoutValue.Segments.Count = 0 Then
            Return
        End If
        loading = True
        Try
            newDraft = True
            rawDirty = True
            ' With no selected Id, ReadDraft and SelectedSupportId use draftId. No list item
            ' matches that Id, so ReadSupports appends the draft instead of replacing an entry.
            selectedSupportIdValue = Nothing
            draftId = Guid.NewGuid().ToString()
            supportGrid.ClearSelection()
            hostSegmentCombo.SelectedIndex = 0
            relativeStationText.Text = "0.5"
            lateralOffsetText.Text = "0"
            markText.Text = String.Empty
            ' The absolute datum starts with an empty elevation on purpose, so the status asks for
            ' it and ReadDraft throws until the user enters one.
            elevationDatumCombo.SelectedItem = BridgeConeStairDesignedSupportDatum.AbsoluteElevation
            referenceElevationText.Text = String.Empty
            footingBottomOffsetText.Text = "0"
            footingHeightText.Text = "0.3"
            footingBottomLengthText.Text = "1.2"
            footingBottomWidthText.Text = "0.8"
            footingTopLengthText.Text = "1"
            footingTopWidthText.Text = "0.6"
            hasPostCheck.Checked = True
            postSectionKindCombo.SelectedItem = BridgeConeStairSectionKind.SolidRectangle
            postSectionWidthText.Text = "0.2"
            postSectionHeightText.Text = "0.2"
            postSectionWallText.Text = "0"
            postHeightText.Text = "1"
            basePlateLengthText.Text = "0.3"
            basePlateWidthText.Text = "0.3"
            basePlateThicknessText.Text = "0.02"
            statusLabel.Text = "Укажите отметку основания."
            ' HasPendingRawEdits is now True, so this call disables Add and Delete and enables
            ' Cancel and Apply.
            UpdateControlState()
        Finally
            loading = False
        End Try
    End Sub

    ''' <summary>
    ''' Drops the draft and any field edits, then reloads the selected support from the working
    ''' copy. If none is selected, for example after adding to an empty list, LoadSelectedSupport
    ''' clears the fields instead.
    ''' </summary>
    Private Sub CancelDraft(sender As Object, e As EventArgs)
        loading = True
        Try
            newDraft = False
            rawDirty = False
            draftId = Nothing
            LoadSelectedSupport()
            UpdateControlState()
        Finally
            loading = False
        End Try
    End Sub

    ''' <summary>
    ''' Any user edit marks the fields dirty, refreshes the buttons and shows the message for
    ''' unapplied changes. UpdateDraftStatus checks rawDirty before it looks at its argument, so
    ''' passing Nothing is enough here.
    ''' </summary>
    Private Sub DraftControlChanged(sender As Object, e As EventArgs)
        If loading Then
            Return
        End If
        rawDirty = True
        UpdateControlState()
        UpdateDraftStatus(Nothing)
    End Sub

    ''' <summary>
    ''' Ignores rows without a string Tag and repeat notifications for the support already loaded.
    ''' While edits or a new draft are pending, the grid is put back on the previous row instead of
    ''' discarding them. Otherwise the new support is loaded and its stored check result is shown.
    ''' </summary>
    Private Sub GridSelectionChanged(sender As Object, e As EventArgs)
        If loading OrElse supportGrid.CurrentRow Is Nothing Then
            Return
        End If
        Dim id As String = TryCast(supportGrid.CurrentRow.Tag, String)
        If id Is Nothing OrElse String.Equals(id, selectedSupportIdValue, StringComparison.Ordinal) Then
            Return
        End If
        If HasPendingRawEdits Then
            RestoreSelectedGridRow()
            Return
        End If
        selectedSupportIdValue = id
        newDraft = False
        draftId = Nothing
        LoadSelectedSupport()
        UpdateControlState()
        UpdateSelectedDiagnostic()
    End Sub

    ''' <summary>
    ''' The grid rejects a change of the current cell made from inside its own current-cell
    ''' notification as a reentrant call, so the reselect is posted with BeginInvoke to run after
    ''' the handler returns. While a new draft is open the selected Id is Nothing, so
    ''' SelectGridSupport just clears the selection.
    ''' </summary>
    Private Sub RestoreSelectedGridRow()
        If selectionRestorePending Then
            Return
        End If

        selectionRestorePending = True
        Me.BeginInvoke(New MethodInvoker(
            Sub()
                ' The posted delegate can run after the control has been closed, so it is skipped
                ' once the control is disposed.
                If Not Me.IsDisposed Then
                    loading = True
                    Try
                        SelectGridSupport(selectedSupportIdValue)
                        UpdateControlState()
                    Finally
                        loading = False
                        selectionRestorePending = False
                    End Try
                End If
            End Sub))
    End Sub

    ''' <summary>
    ''' Rebuilds the host combo from the layout segments and then reselects the previous host by Id.
    ''' The caption is "mark (id)" when the segment has a mark, otherwise just the id. If the old Id
    ''' is gone, the combo is left with no selection.
    ''' </summary>
    Private Sub RefreshHostSegments()
        Dim hostId = SelectedHostId()
        hostSegmentCombo.Items.Clear()
        If layoutValue IsNot Nothing AndAlso layoutValue.Segments IsNot Nothing Then
            For Each segment In layoutValue.Segments
                hostSegmentCombo.Items.Add(New SegmentItem(segment.Id, If(String.IsNullOrWhiteSpace(segment.Mark),
                                                                          segment.Id,
                                                                          segment.Mark + " (" + segment.Id + ")")))
            Next
        End If
        SelectHost(hostId)
    End Sub

    ''' <summary>
    ''' Adds one row per support that is not Nothing, so the row count can be lower than the list
    ''' count. The first column shows the mark, or the Id when the mark is blank, and the station is
    ''' shown in round-trip format.
    ''' </summary>
    Private Sub RefreshGrid()
        supportGrid.Rows.Clear()
        For Each item In supportsValue
            If item Is Nothing Then
                Continue For
            End If
            Dim rowIndex = supportGrid.Rows.Add(
                               If(String.IsNullOrWhiteSpace(item.Mark), item.Id, item.Mark), item.HostSegmentId,
                               FormatNumber(item.RelativeStation))
            supportGrid.Rows(rowIndex).Tag = item.Id
        Next
    End Sub

    ''' <summary>
    ''' Clears the selection first, so an Id that is Nothing or matches no row leaves no row
    ''' selected. LoadSupports detects that case through CurrentRow.
    ''' </summary>
    Private Sub SelectGridSupport(id As String)
        supportGrid.ClearSelection()
        If id Is Nothing Then
            Return
        End If

        For Each row As DataGridViewRow In supportGrid.Rows
            If String.Equals(TryCast(row.Tag, String), id, StringComparison.Ordinal) Then
                ' Setting CurrentCell is what makes the row current and fires CurrentCellChanged;
                ' selecting the row alone does not.
                supportGrid.CurrentCell = row.Cells(0)
                row.Selected = True
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Copies the support with the selected Id into the fields; if the Id is Nothing or has no
    ''' match, the fields are cleared. The status shows only the placeholder without a result, and
    ''' callers that need the stored check result call UpdateSelectedDiagnostic afterwards.
    ''' </summary>
    Private Sub LoadSelectedSupport()
        Dim item = supportsValue.FirstOrDefault(
                          Function(value) value IsNot Nothing _
                                             AndAlso
                                             String.Equals(value.Id, selectedSupportIdValue, StringComparison.Ordinal))
        If item Is Nothing Then
            ClearFields()
            Return
        End If
        loading = True
        Try
            SelectHost(item.HostSegmentId)
            relativeStationText.Text = FormatNumber(item.RelativeStation)
            lateralOffsetText.Text = FormatNumber(item.LateralOffset)
            ' A mark of Nothing shows as empty text, so ReadDraft later stores an empty string
            ' rather than Nothing.
            markText.Text = If(item.Mark, String.Empty)
            elevationDatumCombo.SelectedItem = item.ElevationDatum
            referenceElevationText.Text = FormatNumber(item.ReferenceElevation)
            footingBottomOffsetText.Text = FormatNumber(item.FootingBottomOffset)
            footingHeightText.Text = FormatNumber(item.FootingHeight)
            footingBottomLengthText.Text = FormatNumber(item.FootingBottomLength)
            footingBottomWidthText.Text = FormatNumber(item.FootingBottomWidth)
            footingTopLengthText.Text = FormatNumber(item.FootingTopLength)
            footingTopWidthText.Text = FormatNumber(item.FootingTopWidth)
            hasPostCheck.Checked = item.HasPost
            ' A support without a post section shows the values of a new section object instead of
            ' failing on Nothing.
            Dim postSection = If(item.PostSection, New BridgeConeStairSectionParameters())
            postSectionKindCombo.SelectedItem = postSection.SectionKind
            postSectionWidthText.Text = FormatNumber(postSection.Width)
            postSectionHeightText.Text = FormatNumber(postSection.Height)
            postSectionWallText.Text = FormatNumber(postSection.WallThickness)
            postHeightText.Text = FormatNumber(item.PostHeight)
            basePlateLengthText.Text = FormatNumber(item.BasePlateLength)
            basePlateWidthText.Text = FormatNumber(item.BasePlateWidth)
            basePlateThicknessText.Text = FormatNumber(item.BasePlateThickness)
            rawDirty = False
            UpdateDraftStatus(Nothing)
        Finally
            loading = False
        End Try
    End Sub

    ''' <summary>
    ''' Blanks every field. The combos are set to index -1, so ReadDraft would throw until a host
    ''' and a datum are chosen.
    ''' </summary>
    Private Sub ClearFields()
        loading = True
        Try
            hostSegmentCombo.SelectedIndex = -1
            For Each editor As TextBox In {relativeStationText, lateralOffsetText, markText, referenceElevationText,
                                           footingBottomOffsetText, footingHeightText, footingBottomLengthText,
                                           footingBottomWidthText, footingTopLengthText, footingTopWidthText,
                                           postSectionWidthText, postSectionHeightText, postSectionWallText,
                                           postHeightText, basePlateLengthText, basePlateWidthText,
                                           basePlateThicknessText}
                editor.Text = String.Empty
            Next
            elevationDatumCombo.SelectedIndex = -1
            postSectionKindCombo.SelectedIndex = -1
            hasPostCheck.Checked = False
            statusLabel.Text = String.Empty
            rawDirty = False
        Finally
            loading = False
        End Try
    End Sub

    ''' <summary>
    ''' Builds a new parameters object from the fields, checking in this order: host, datum,
    ''' reference elevation, post fields, then the rest inside the initializer. The first missing or
    ''' unparsable value throws InvalidDataException, with the field caption in its message.
    ''' </summary>
    Private Function ReadDraft() As BridgeConeStairDesignedSupportParameters
        Dim hostId = SelectedHostId()
        If String.IsNullOrWhiteSpace(hostId) Then
            Throw New InvalidDataException("Выберите участок профиля для опоры.")
        End If
        If elevationDatumCombo.SelectedItem Is Nothing Then
            Throw New InvalidDataException("Выберите основание отметки опоры.")
        End If
        Dim datum = DirectCast(elevationDatumCombo.SelectedItem, BridgeConeStairDesignedSupportDatum)
        ' The support being edited supplies values that the fields may not provide: the reference
        ' elevation for other datums, and the post and plate values when those fields are off. A
        ' new draft has no match, so those values fall back to 0 and Nothing.
        Dim existing = supportsValue.FirstOrDefault(
                             Function(item) item IsNot Nothing AndAlso
                                            String.Equals(item.Id, If(selectedSupportIdValue, draftId),
                                                             StringComparison.Ordinal))

        Dim referenceElevation As Double
        ' The absolute datum requires a typed elevation. Other datums keep the previous value and
        ' override it only when the text parses. For example, with FinishedSurface and a blank
        ' field, a stored 12.5 stays 12.5, while a new draft gets 0.
        If datum = BridgeConeStairDesignedSupportDatum.AbsoluteElevation Then
            If String.IsNullOrWhiteSpace(referenceElevationText.Text) Then
                Throw New InvalidDataException("Укажите отметку основания.")
            End If
            referenceElevation = ParseNumber(referenceElevationText.Text, "Отметка основания")
        Else
            referenceElevation = If(existing Is Nothing, 0, existing.ReferenceElevation)
            Dim parsed As Double
            If TryNumber(referenceElevationText.Text, parsed) Then
                referenceElevation = parsed
            End If
        End If

        ' When the post box is unchecked, the earlier section, height and plate values are carried
        ' over unchanged. The section is cloned so the result shares no object with the working
        ' copy.
        Dim hasPost As Boolean = hasPostCheck.Checked
        Dim section = If(existing Is Nothing, Nothing, CloneSection(existing.PostSection))
        Dim postHeight = If(existing Is Nothing, 0, existing.PostHeight)
        Dim basePlateLength = If(existing Is Nothing, 0, existing.BasePlateLength)
        Dim basePlateWidth = If(existing Is Nothing, 0, existing.BasePlateWidth)
        Dim basePlateThickness = If(existing Is Nothing, 0, existing.BasePlateThickness)
        If hasPost Then
            If section Is Nothing Then
                section = New BridgeConeStairSectionParameters()
            End If
            If postSectionKindCombo.SelectedItem Is Nothing Then
                Throw New InvalidDataException("Выберите сечение стойки.")
            End If
            section.SectionKind = DirectCast(postSectionKindCombo.SelectedItem, BridgeConeStairSectionKind)
            section.Width = ParseNumber(postSectionWidthText.Text, "Размер стойки вдоль лестницы")
            section.Height = ParseNumber(postSectionHeightText.Text, "Поперечный размер стойки")
            section.WallThickness = ParseNumber(postSectionWallText.Text, "Толщина стенки стойки")
            postHeight = ParseNumber(postHeightText.Text, "Высота стойки")
            ' Plate dimensions are parsed only for Steel; for other types the carried-over values
            ' are kept even though the group is hidden.
            If constructionTypeValue = BridgeConeStairConstructionType.Steel Then
                basePlateLength = ParseNumber(basePlateLengthText.Text, "Длина опорной плиты")
                basePlateWidth = ParseNumber(basePlateWidthText.Text, "Ширина опорной плиты")
                basePlateThickness = ParseNumber(basePlateThicknessText.Text, "Толщина опорной плиты")
            End If
        End If

        ' The Id is the selected support Id or the draft Id. The mark is stored exactly as typed,
        ' and the relative station is parsed but its range is not checked here.
        Return New BridgeConeStairDesignedSupportParameters() With {.Id = If(selectedSupportIdValue, draftId),
                                                                     .HostSegmentId = hostId,
                                                                     .RelativeStation =
                                                                         ParseNumber(relativeStationText.Text,
                                                                                     "Положение опоры на участке"),
                                                                     .LateralOffset =
                                                                         ParseNumber(lateralOffsetText.Text,
                                                                                     "Поперечное смещение опоры"),
                                                                     .Mark = markText.Text,
                                                                     .ElevationDatum = datum,
                                                                     .ReferenceElevation = referenceElevation,
                                                                     .FootingBottomOffset =
                                                                         ParseNumber(footingBottomOffsetText.Text,
                                                                                     "Смещение подошвы"),
                                                                     .FootingHeight =
                                                                         ParseNumber(footingHeightText.Text,
                                                                                     "Высота фундамента"),
                                                                     .FootingBottomLength =
                                                                         ParseNumber(footingBottomLengthText.Text,
                                                                                     "Длина подошвы"),
                                                                     .FootingBottomWidth =
                                                                         ParseNumber(footingBottomWidthText.Text,
                                                                                     "Ширина подошвы"),
                                                                     .FootingTopLength =
                                                                         ParseNumber(footingTopLengthText.Text,
                                                                                     "Длина верха фундамента"),
                                                                     .FootingTopWidth =
                                                                         ParseNumber(footingTopWidthText.Text,
                                                                                     "Ширина верха фундамента"),
                                                                     .HasPost = hasPost, .PostHeight = postHeight,
                                                                     .PostSection = section,
                                                                     .BasePlateLength = basePlateLength,
                                                                     .BasePlateWidth = basePlateWidth,
                                                                     .BasePlateThickness = basePlateThickness}
    End Function

    ''' <summary>
    ''' Derives every button and field state from four things: whether the layout has segments, the
    ''' draft state, the chosen datum and post flag, and the construction type. Right after
    ''' AddDraft, for example, the selected Id is Nothing and newDraft is True. That disables Add
    ''' and Delete, enables Apply and Cancel, and keeps the fit-height button off.
    ''' </summary>
    Private Sub UpdateControlState()
        Dim hasLayout As Boolean = layoutValue IsNot Nothing AndAlso layoutValue.Segments IsNot Nothing _
                                          AndAlso layoutValue.Segments.Count > 0
        Dim hasDraft As Boolean = newDraft OrElse selectedSupportIdValue IsNot Nothing
        ' The create-layout button is shown only while no segment exists, which is also when Add
        ' stays disabled.
        createLayoutButton.Visible = Not hasLayout
        addButton.Enabled = hasLayout AndAlso Not HasPendingRawEdits
        deleteButton.Enabled = selectedSupportIdValue IsNot Nothing AndAlso Not HasPendingRawEdits
        applyButton.Enabled = hasDraft
        cancelEditButton.Enabled = hasDraft AndAlso HasPendingRawEdits
        showSectionButton.Enabled = True
        hostSegmentCombo.Enabled = hasDraft
        ' The reference elevation is editable only for the absolute datum; for the other datums
        ' ReadDraft keeps the stored value.
        Dim absolute As Boolean = elevationDatumCombo.SelectedItem IsNot Nothing _
                                  AndAlso
                                  DirectCast(elevationDatumCombo.SelectedItem, BridgeConeStairDesignedSupportDatum) _
                                  = BridgeConeStairDesignedSupportDatum.AbsoluteElevation
        referenceElevationText.Enabled = hasDraft AndAlso absolute
        postGroup.Enabled = hasDraft
        Dim post As Boolean = hasDraft AndAlso hasPostCheck.Checked
        For Each editor As Control In {postSectionKindCombo, postSectionWidthText, postSectionHeightText,
                                       postSectionWallText, postHeightText}
            editor.Enabled = post
        Next
        ' The plate group is visible only for Steel, and enabled only when a draft with a post is
        ' being edited.
        basePlateGroup.Visible = constructionTypeValue = BridgeConeStairConstructionType.Steel
        basePlateGroup.Enabled = post AndAlso basePlateGroup.Visible
        ' Fitting height looks at the loaded support, not at the checkbox, so it needs an unedited
        ' support that already has a post. It also needs a layout and a construction type other
        ' than NoData.
        Dim selectedItem As BridgeConeStairDesignedSupportParameters = supportsValue.FirstOrDefault(
                                                                       Function(item) item IsNot Nothing _
                                                                                         AndAlso
                                                                                         String.Equals(item.Id,
                                                                                             selectedSupportIdValue,
                                                                                             StringComparison.Ordinal))
        fitHeightButton.Enabled = hasLayout AndAlso Not HasPendingRawEdits _
                                  AndAlso constructionTypeValue <> BridgeConeStairConstructionType.NoData _
                                  AndAlso selectedItem IsNot Nothing _
                                  AndAlso selectedItem.HasPost
    End Sub

    ''' <summary>
    ''' Shows a height-fitting error in the status label, with a generic message when the text is
    ''' blank; the next status update overwrites it.
    ''' </summary>
    Friend Sub ShowFitHeightFailure(message As String)
        statusLabel.Text = If(String.IsNullOrWhiteSpace(message), "Не удалось подогнать высоту стойки.",
                                message.Trim())
    End Sub

    ''' <summary>
    ''' Chooses one status line by priority. A new draft with the absolute datum and a blank
    ''' elevation gets a prompt; any pending edit gets the unapplied notice. A missing result gives
    ''' empty text when nothing is selected, or a no-result notice. Otherwise the contact status
    ''' picks the message, with invariant formatting: a ratio of 0.8734 shows as 87.3 percent, and
    ''' gap or penetration uses three decimals.
    ''' </summary>
    Private Sub UpdateDraftStatus(value As BridgeConeStairDesignedSupportResult)
        If newDraft AndAlso String.IsNullOrWhiteSpace(referenceElevationText.Text) _
           AndAlso elevationDatumCombo.SelectedItem IsNot Nothing _
           AndAlso
           DirectCast(elevationDatumCombo.SelectedItem, BridgeConeStairDesignedSupportDatum) _
           = BridgeConeStairDesignedSupportDatum.AbsoluteElevation Then
            statusLabel.Text = "Укажите отметку основания."
        ElseIf rawDirty Then
            statusLabel.Text = "Изменения ещё не применены."
        ElseIf value Is Nothing Then
            statusLabel.Text =
                If(selectedSupportIdValue Is Nothing, String.Empty, "Нет рассчитанного результата проверки.")
            ' Return here only skips the end of the If block; the method has nothing after it.
            Return
        Else
            Select Case value.ContactStatus
                Case BridgeConeStairDesignedSupportContactStatus.PositiveAreaContact
                    statusLabel.Text = "Площадной контакт: " +
                                       (value.ContactRatio * 100).ToString("0.#", Globalization.CultureInfo.InvariantCulture) +
                                       " %."
                Case BridgeConeStairDesignedSupportContactStatus.Gap
                    statusLabel.Text = "Нет площадного контакта; зазор до поверхности опирания " +
                                        value.MinimumGap.ToString("0.###", Globalization.CultureInfo.InvariantCulture) +
                                        " м."
                Case BridgeConeStairDesignedSupportContactStatus.InterferenceOrNonCoplanar
                    statusLabel.Text = "Верх опоры выше поверхности опирания на " +
                                        value.MaximumPenetration.ToString("0.###", Globalization.CultureInfo.InvariantCulture) +
                                        " м; площадного контакта нет."
                Case Else
                    statusLabel.Text = "Нет перекрывающейся поверхности опирания."
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Supplies display captions for the datum values; any value not listed keeps its default enum
    ''' text.
    ''' </summary>
    Private Sub FormatDatum(sender As Object, e As ListControlConvertEventArgs)
        If e.ListItem Is Nothing Then
            Return
        End If
        Select Case CType(e.ListItem, BridgeConeStairDesignedSupportDatum)
            Case BridgeConeStairDesignedSupportDatum.FinishedSurface
                e.Value = "Готовая поверхность"
            Case BridgeConeStairDesignedSupportDatum.GroundSurface
                e.Value = "Поверхность земли"
            Case BridgeConeStairDesignedSupportDatum.AbsoluteElevation
                e.Value = "Абсолютная отметка"
        End Select
    End Sub

    ''' <summary>
    ''' Supplies display captions for the section kinds; any value not listed keeps its default enum
    ''' text.
    ''' </summary>
    Private Sub FormatSectionKind(sender As Object, e As ListControlConvertEventArgs)
        If e.ListItem Is Nothing Then
            Return
        End If
        Select Case CType(e.ListItem, BridgeConeStairSectionKind)
            Case BridgeConeStairSectionKind.SolidRectangle
                e.Value = "Сплошное"
            Case BridgeConeStairSectionKind.Channel
                e.Value = "Швеллер"
            Case BridgeConeStairSectionKind.RectangularHollow
                e.Value = "Труба"
        End Select
    End Sub

    ''' <summary>
    ''' Returns Nothing when no item is selected or the item is not a SegmentItem.
    ''' </summary>
    Private Function SelectedHostId() As String
        Dim item As SegmentItem = TryCast(hostSegmentCombo.SelectedItem, SegmentItem)
        Return If(item Is Nothing, Nothing, item.Id)
    End Function

    ''' <summary>
    ''' Resets to index -1 first, so Nothing or an unknown Id leaves the combo empty. Every item
    ''' must be a SegmentItem because of the DirectCast.
    ''' </summary>
    Private Sub SelectHost(id As String)
        hostSegmentCombo.SelectedIndex = -1
        For index = 0 To hostSegmentCombo.Items.Count - 1
            If String.Equals(DirectCast(hostSegmentCombo.Items(index), SegmentItem).Id, id, StringComparison.Ordinal) Then
                hostSegmentCombo.SelectedIndex = index
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Wraps TryNumber and throws InvalidDataException naming the field, which ReadDraft passes on
    ''' to its caller.
    ''' </summary>
    Private Shared Function ParseNumber(input As String, caption As String) As Double
        Dim value As Double
        If Not TryNumber(input, value) Then
            Throw New InvalidDataException(caption + " содержит недопустимое число.")
        End If
        Return value
    End Function

    ''' <summary>
    ''' Treats Nothing as empty, which fails to parse. Input is trimmed and a comma becomes a dot,
    ''' so "1,5" parses as 1.5, and the Float style accepts exponents such as "1e-3". A value with a
    ''' group separator such as "1,234.5" becomes "1.234.5" and fails. NaN and infinity are rejected
    ''' even when they parse.
    ''' </summary>
    Private Shared Function TryNumber(input As String, ByRef value As Double) As Boolean
        Return Double.TryParse((If(input, String.Empty)).Trim().Replace(","c, "."c),
                               Globalization.NumberStyles.Float,
                               Globalization.CultureInfo.InvariantCulture, value) _
               AndAlso
               Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    ''' <summary>
    ''' The round-trip "R" format in the invariant culture writes text that TryNumber parses back to
    ''' the same Double, so loading a support and reading it again does not change its values.
    ''' </summary>
    Private Shared Function FormatNumber(value As Double) As String
        Return value.ToString("R", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Nothing input gives an empty list; entries that are Nothing stay Nothing in the copy.
    ''' </summary>
    Private Shared Function CloneSupports(values As IEnumerable(Of BridgeConeStairDesignedSupportParameters)) _
        As List(Of BridgeConeStairDesignedSupportParameters)
        Dim result As New List(Of BridgeConeStairDesignedSupportParameters)()
        If values Is Nothing Then
            Return result
        End If
        For Each value In values
            result.Add(CloneSupport(value))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Copies each property one by one and deep-copies the post section, so the copy and the
    ''' original share no mutable object.
    ''' </summary>
    Private Shared Function CloneSupport(value As BridgeConeStairDesignedSupportParameters) _
        As BridgeConeStairDesignedSupportParameters
        If value Is Nothing Then
            Return Nothing
        End If
        Return New BridgeConeStairDesignedSupportParameters() With {.Id = value.Id,
                                                                     .HostSegmentId = value.HostSegmentId,
                                                                     .RelativeStation = value.RelativeStation,
                                                                     .LateralOffset = value.LateralOffset,
                                                                     .Mark = value.Mark,
                                                                     .ElevationDatum = value.ElevationDatum,
                                                                     .ReferenceElevation = value.ReferenceElevation,
                                                                     .FootingBottomOffset = value.FootingBottomOffset,
                                                                     .FootingHeight = value.FootingHeight,
                                                                     .FootingBottomLength = value.FootingBottomLength,
                                                                     .FootingBottomWidth = value.FootingBottomWidth,
                                                                     .FootingTopLength = value.FootingTopLength,
                                                                     .FootingTopWidth = value.FootingTopWidth,
                                                                     .HasPost = value.HasPost,
                                                                     .PostHeight = value.PostHeight,
                                                                     .PostSection = CloneSection(value.PostSection),
                                                                     .BasePlateLength = value.BasePlateLength,
                                                                     .BasePlateWidth = value.BasePlateWidth,
                                                                     .BasePlateThickness = value.BasePlateThickness}
    End Function

    Private Shared Function CloneSection(value As BridgeConeStairSectionParameters) As BridgeConeStairSectionParameters
        If value Is Nothing Then
            Return Nothing
        End If
        Return New BridgeConeStairSectionParameters() With {.SectionKind = value.SectionKind, .Width = value.Width,
                                                            .Height = value.Height,
                                                            .WallThickness = value.WallThickness}
    End Function

    ''' <summary>
    ''' Reports field edits only; HasPendingRawEdits also counts an open new draft.
    ''' </summary>
    Friend ReadOnly Property IsDirty As Boolean
        Get
            Return rawDirty
        End Get
    End Property

    Friend ReadOnly Property HasPendingRawEdits As Boolean
        Get
            Return rawDirty OrElse newDraft
        End Get
    End Property

    ''' <summary>
    ''' Returns the loaded support Id, or the draft Id while a new draft is open, or Nothing when
    ''' neither exists.
    ''' </summary>
    Friend ReadOnly Property SelectedSupportId As String
        Get
            Return If(selectedSupportIdValue, draftId)
        End Get
    End Property

    ''' <summary>
    ''' Setting the type refreshes plate visibility and button states but leaves the field values as
    ''' they are.
    ''' </summary>
    Friend Property ConstructionType As BridgeConeStairConstructionType
        Get
            Return constructionTypeValue
        End Get
        Set(value As BridgeConeStairConstructionType)
            constructionTypeValue = value
            UpdateControlState()
        End Set
    End Property

    ''' <summary>
    ''' Main entry point: replaces the working copy, layout and type, resets all draft and
    ''' diagnostic state, rebuilds the combo and grid, then selects and loads one support. The whole
    ''' body runs under the loading guard, so combo and grid events fired along the way are ignored.
    ''' </summary>
    Friend Sub LoadSupports _
        (values As List(Of BridgeConeStairDesignedSupportParameters),
         layoutParameters As BridgeConeStairDesignedLayoutParameters,
         typeValue As BridgeConeStairConstructionType,
         Optional initialSupportId As String = Nothing)

        loading = True
        Try
            sourceWasNothing = values Is Nothing
            supportsValue = CloneSupports(values)
            layoutValue = layoutParameters
            constructionTypeValue = typeValue
            ' Entries that are Nothing are accepted only for the NoData type; for any other type
            ' they raise InvalidDataException.
            If typeValue <> BridgeConeStairConstructionType.NoData AndAlso
               supportsValue.Any(Function(item As BridgeConeStairDesignedSupportParameters) item Is Nothing) Then
                Throw New InvalidDataException("Список проектных опор содержит пустой элемент.")
            End If
            diagnosticsValue = Nothing
            newDraft = False
            rawDirty = False
            draftId = Nothing
            selectedSupportIdValue = initialSupportId
            RefreshHostSegments()
            RefreshGrid()
            SelectGridSupport(selectedSupportIdValue)

            ' The requested initial Id is kept only when a grid row with that Tag actually became
            ' current; otherwise it is dropped.
            If selectedSupportIdValue IsNot Nothing AndAlso
               (supportGrid.CurrentRow Is Nothing OrElse
                Not String.Equals(TryCast(supportGrid.CurrentRow.Tag, String), selectedSupportIdValue,
                                  StringComparison.Ordinal)) Then
                selectedSupportIdValue = Nothing
            End If

            ' If no Id is selected, the first row is loaded; for example, an initial Id that
            ' matches no row falls back to row 0.
            If selectedSupportIdValue Is Nothing AndAlso supportGrid.Rows.Count > 0 Then
                supportGrid.CurrentCell = supportGrid.Rows(0).Cells(0)
                selectedSupportIdValue = CStr(supportGrid.Rows(0).Tag)
            End If
            LoadSelectedSupport()
            UpdateControlState()
        Finally
            loading = False
        End Try
    End Sub

    ''' <summary>
    ''' Returns a copy of the list with the parsed draft merged in: it replaces the entry with the
    ''' same Id, or is appended when no entry matches. Any ReadDraft exception reaches the caller.
    ''' The result is Nothing only when the source was Nothing, nothing was added and nothing is
    ''' pending.
    ''' </summary>
    Friend Function ReadSupports() As List(Of BridgeConeStairDesignedSupportParameters)
        Dim result = CloneSupports(supportsValue)
        If newDraft OrElse rawDirty Then
            Dim draft = ReadDraft()
            Dim index = result.FindIndex(
                            Function(item) item IsNot Nothing AndAlso
                                           String.Equals(item.Id, draft.Id, StringComparison.Ordinal))
            If index >= 0 Then
                result(index) = draft
            Else
                result.Add(draft)
            End If
        End If
        If sourceWasNothing AndAlso result.Count = 0 AndAlso Not newDraft AndAlso Not rawDirty Then
            Return Nothing
        End If
        Return result
    End Function

    ''' <summary>
    ''' Ignores the fields and returns the loaded list as it stands, or Nothing when the source was
    ''' Nothing and the list is empty.
    ''' </summary>
    Friend Function ReadPublishedSupports() As List(Of BridgeConeStairDesignedSupportParameters)
        If sourceWasNothing AndAlso supportsValue.Count = 0 Then
            Return Nothing
        End If
        Return CloneSupports(supportsValue)
    End Function

    ''' <summary>
    ''' Always returns a list, never Nothing, without the entry whose Id equals the selected Id.
    ''' When no support is selected, the comparison with Nothing removes only entries whose Id is
    ''' Nothing.
    ''' </summary>
    Friend Function ReadPublishedSupportsWithoutSelected() As List(Of BridgeConeStairDesignedSupportParameters)
        Dim result As List(Of BridgeConeStairDesignedSupportParameters) = CloneSupports(supportsValue)
        result.RemoveAll(Function(item) item IsNot Nothing AndAlso
                                        String.Equals(item.Id, selectedSupportIdValue, StringComparison.Ordinal))
        Return result
    End Function

    ''' <summary>
    ''' Drops stored results; the status is refreshed only outside loading, because
    ''' LoadSelectedSupport sets it itself.
    ''' </summary>
    Friend Sub ClearDiagnostics()
        diagnosticsValue = Nothing
        If Not loading Then
            UpdateDraftStatus(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Stores the new results every time, but shows them only when nothing is pending, so unapplied
    ''' edits keep their notice. A later row switch shows the stored result.
    ''' </summary>
    Friend Sub UpdateDiagnostics(values As IList(Of BridgeConeStairDesignedSupportResult))
        diagnosticsValue = values
        If Not newDraft AndAlso Not rawDirty Then
            UpdateSelectedDiagnostic()
        End If
    End Sub

    ''' <summary>
    ''' Finds the result whose Id matches the selected support and passes it to UpdateDraftStatus.
    ''' It passes Nothing when there are no results, no selection or no match.
    ''' </summary>
    Private Sub UpdateSelectedDiagnostic()
        Dim id = selectedSupportIdValue
        Dim result As BridgeConeStairDesignedSupportResult =
                If(diagnosticsValue Is Nothing OrElse id Is Nothing, Nothing,
                    diagnosticsValue.FirstOrDefault(
                        Function(item) String.Equals(item.Id, id, StringComparison.Ordinal)))
        UpdateDraftStatus(result)
    End Sub

    ''' <summary>
    ''' Combo item that pairs a segment Id with its caption. The combo displays the ToString text,
    ''' and SelectedHostId reads the Id back.
    ''' </summary>
    Private NotInheritable Class SegmentItem
        Friend Sub New(segmentId As String, segmentCaption As String)
            Me.Id = segmentId
            Me.Caption = segmentCaption
        End Sub

        Friend ReadOnly Property Id As String
        Private ReadOnly Property Caption As String

        Public Overrides Function ToString() As String
            Return Caption
        End Function
    End Class

End Class
