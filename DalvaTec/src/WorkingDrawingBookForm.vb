' Hosts an editor for a book of working-drawing sheets held by a WorkingDrawingBookSession. It
' shows a page list, a per-page editor for format, orientation, title profile, scale and
' title-block fields, a live preview, and buttons to refresh, fit, restyle, open, save and export.
' Editor edits stay pending (editorPending) until ApplyEditor rebuilds the whole book definition
' and hands it to the session, and most list and file actions refuse to run while edits are
' pending. The synchronizing flag mutes change handlers while code fills controls itself. A 400 ms
' timer polls the session to enable buttons and repaint the preview. The baseline definition is
' compared with the session's current one to detect unsaved work before closing or opening another
' book.
Imports System.IO
Imports DalvaTec.DrawingCore

Partial Friend NotInheritable Class WorkingDrawingBookForm

    ''' <summary>
    ''' Shared styling helper used for the form, the cards, every button and every combo box, so all
    ''' dialog chrome comes from one instance.
    ''' </summary>
    Private ReadOnly modernStyle As New BridgeModernDialogStyle()
    ''' <summary>
    ''' Owns the model source and all page definitions and build results; every structural change in
    ''' this form captures its definition, edits a copy and passes a whole new definition back
    ''' through ApplyDefinition.
    ''' </summary>
    Private ReadOnly book As WorkingDrawingBookSession
    ''' <summary>
    ''' Used only for throwaway builds on presentation copies, to compute view origins and extra
    ''' section candidates, so the session's own build results are never touched by those probes.
    ''' </summary>
    Private ReadOnly viewOriginRenderer As ProjectionSheetRenderer
    ''' <summary>
    ''' Settings of the first page of the definition passed to the constructor; AddCurrentPage
    ''' clones new sheets from these, so later edits to any page do not change what a newly added
    ''' sheet starts with.
    ''' </summary>
    Private ReadOnly seedSettings As ProjectionDrawingSettings
    ''' <summary>
    ''' Keyed by the fixed strings registered in BuildEditor; LoadSelectedPage and
    ''' CaptureEditorDefinition index with the same literals, so renaming a key in one place throws
    ''' KeyNotFoundException in the other.
    ''' </summary>
    Private ReadOnly titleInputs As New Dictionary(Of String, TextBox)(StringComparer.Ordinal)
    Private ReadOnly metadataInputs As New Dictionary(Of String, TextBox)(StringComparer.Ordinal)
    ''' <summary>
    ''' Labels are kept beside the metadata boxes so UpdateMetadataCaptions can rename them and
    ''' attach tooltips when the title profile changes.
    ''' </summary>
    Private ReadOnly metadataLabels As New Dictionary(Of String, Label)(StringComparer.Ordinal)

    ''' <summary>
    ''' Definition as of construction, the last open or the last save; HasUnsavedChanges compares it
    ''' semantically with the session's current definition.
    ''' </summary>
    Private baseline As WorkingDrawingBookDefinition
    ''' <summary>
    ''' Only feeds the save dialog's proposed file name and folder; it does not decide where
    ''' anything is written.
    ''' </summary>
    Private currentPath As String
    ''' <summary>
    ''' Set while code itself writes control values or list selection, so EditorChanged,
    ''' FormatEditorChanged and SelectedPageChanged ignore the events those writes raise.
    ''' </summary>
    Private synchronizing As Boolean
    ''' <summary>
    ''' True once the user changed an editor field that has not reached the session; cleared by
    ''' applying, by reloading a page into the editor, by auto-sizing and by opening a book.
    ''' </summary>
    Private editorPending As Boolean
    ''' <summary>
    ''' Set once closing has been confirmed, so any later FormClosing for the same close passes
    ''' without asking again.
    ''' </summary>
    Private allowClose As Boolean

    Friend Sub New(sourceFactory As Func(Of IProjectionDrawingSource), initialDefinition As WorkingDrawingBookDefinition)
        If sourceFactory Is Nothing Then Throw New ArgumentNullException(NameOf(sourceFactory))
        If initialDefinition Is Nothing Then Throw New ArgumentNullException(NameOf(initialDefinition))
        ' Every page is checked before the factory runs, so an unsupported definition never causes
        ' a model source to be created.
        For Each page In initialDefinition.Pages
            ProjectionDrawingSettings.RequireSupportedNormalExtraViews(page.Settings)
        Next

        ' The factory is invoked once; the session takes the source, and if the session
        ' constructor throws, the source is disposed here because nothing else holds it.
        Dim source = sourceFactory()
        If source Is Nothing Then Throw New InvalidOperationException("Источник модели не создан.")
        Try
            book = New WorkingDrawingBookSession(source, initialDefinition)
        Catch
            source.Dispose()
            Throw
        End Try

        ' From here on the session exists, so any failure disposes the form and rethrows instead
        ' of leaving a half-built dialog behind.
        Try
            viewOriginRenderer = New ProjectionSheetRenderer()
            ' Assumes at least one page; an empty definition throws here and goes through the
            ' disposal path above.
            seedSettings = initialDefinition.Pages(0).Settings
            baseline = initialDefinition
            ' The preview reads pages straight from the same session, so it shows applied state
            ' only, never pending editor values.
            preview = New WorkingDrawingBookPreviewControl(book)

            Text = "Комплект рабочих чертежей"
            modernStyle.ConfigureForm(Me, New Size(1540, 920), New Size(1120, 720))
            StartPosition = FormStartPosition.CenterParent
            BuildInterface()
            ' Selecting the first page also loads it into the editor and refreshes button state.
            ReloadPageList(initialDefinition.Pages(0).Id)

            ' Session state can change without any UI event (for example while the source model
            ' updates), so it is polled every 400 ms.
            stateTimer.Interval = 400
            AddHandler stateTimer.Tick, AddressOf PollState
            stateTimer.Start()
            ' Every close, including the footer button, goes through the unsaved-change
            ' confirmation.
            AddHandler FormClosing, AddressOf ConfirmClosing
        Catch
            Dispose()
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Captured fresh on each read, so callers get the applied session state and never the
    ''' unapplied editor values.
    ''' </summary>
    Friend ReadOnly Property CurrentDefinition As WorkingDrawingBookDefinition
        Get
            Return book.CaptureDefinition()
        End Get
    End Property

    ''' <summary>
    ''' Only records the path used for save-dialog defaults; the baseline is left alone, so adopting
    ''' a path does not mark the book as saved.
    ''' </summary>
    Friend Sub AdoptDocumentPath(path As String)
        If String.IsNullOrWhiteSpace(path) Then Throw New ArgumentException("Не указан путь комплекта.", NameOf(path))
        currentPath = path
    End Sub

    ''' <summary>
    ''' Convenience overload that seeds the single page with no annotations.
    ''' </summary>
    Friend Shared Function CreateSeedDefinition(settings As ProjectionDrawingSettings,
                                                Optional pageFormat As SheetPageFormat = Nothing) As WorkingDrawingBookDefinition
        Return CreateSeedDefinition(settings, pageFormat, ProjectionAnnotationDocument.Empty)
    End Function

    Friend Shared Function CreateSeedDefinition(settings As ProjectionDrawingSettings,
                                                pageFormat As SheetPageFormat,
                                                annotations As ProjectionAnnotationDocument) As WorkingDrawingBookDefinition
        If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))
        If annotations Is Nothing Then Throw New ArgumentNullException(NameOf(annotations))
        ' A missing format falls back to A3 landscape in the legacy layout.
        Dim format = If(pageFormat, SheetPageFormat.LegacyA3Landscape)
        ' Bridge plans get the SPDS title block and every other kind ESKD; ESKD on a physical A4
        ' landscape sheet is swapped for Legacy. For example a part drawing on A4 landscape gets
        ' Legacy, while a bridge plan on the same sheet stays SPDS.
        Dim profile = If(settings.Kind = ProjectionDrawingKind.BridgePlan,
                         SheetTitleProfile.Spds,
                         SheetTitleProfile.Eskd)
        If profile = SheetTitleProfile.Eskd AndAlso format.IsPhysicalA4Landscape Then profile = SheetTitleProfile.Legacy
        Dim name = If(settings.Kind = ProjectionDrawingKind.BridgePlan, "План моста", "Ортогональные виды детали")
        ' A one-page book whose page id is a new GUID in "N" form (32 hex digits without hyphens),
        ' so ids stay unique when sheets are later added or imported.
        Return New WorkingDrawingBookDefinition({
            New WorkingDrawingPageDefinition(
                Guid.NewGuid().ToString("N"),
                name,
                settings,
                format,
                profile,
                SheetTitleMetadata.Empty,
                annotations)
        })
    End Function

    Private Sub BuildInterface()
        ' Each combo lists every enum value in declaration order, with captions from EnumCaption;
        ' SelectEnum later finds entries by value, not by position.
        ConfigureCombo(formatInput, [Enum].GetValues(GetType(SheetFormatKind)).Cast(Of SheetFormatKind)())
        ConfigureCombo(orientationInput, [Enum].GetValues(GetType(SheetOrientation)).Cast(Of SheetOrientation)())
        ConfigureCombo(profileInput, [Enum].GetValues(GetType(SheetTitleProfile)).Cast(Of SheetTitleProfile)())
        ' Scale is entered as the denominator of 1:N, limited to 1–100000 with three decimals;
        ' DecimalForInput enforces the same range when a page is loaded.
        scaleInput.Minimum = New Decimal(1)
        scaleInput.Maximum = New Decimal(100000)
        scaleInput.DecimalPlaces = 3
        scaleInput.Increment = New Decimal(1)
        scaleInput.ThousandsSeparator = True
        ' Module counts range over 1–20 and only matter for the A4 modules format;
        ' UpdateFormatControls disables them otherwise.
        moduleColumnsInput.Minimum = New Decimal(1)
        moduleColumnsInput.Maximum = New Decimal(20)
        moduleColumnsInput.Value = New Decimal(1)
        moduleRowsInput.Minimum = New Decimal(1)
        moduleRowsInput.Maximum = New Decimal(20)
        moduleRowsInput.Value = New Decimal(1)
        nameInput.MaxLength = 256
        ' Format, orientation and module changes go through FormatEditorChanged so the size label
        ' is refreshed before the edit is marked pending; name, profile and scale changes mark it
        ' pending directly.
        AddHandler nameInput.TextChanged, AddressOf EditorChanged
        AddHandler formatInput.SelectedIndexChanged, AddressOf FormatEditorChanged
        AddHandler orientationInput.SelectedIndexChanged, AddressOf FormatEditorChanged
        AddHandler moduleColumnsInput.ValueChanged, AddressOf FormatEditorChanged
        AddHandler moduleRowsInput.ValueChanged, AddressOf FormatEditorChanged
        AddHandler profileInput.SelectedIndexChanged, AddressOf EditorChanged
        AddHandler scaleInput.ValueChanged, AddressOf EditorChanged
        pageList.Dock = DockStyle.Fill
        pageList.BorderStyle = BorderStyle.FixedSingle
        pageList.BackColor = BridgeModernDialogStyle.CardColor
        pageList.ForeColor = BridgeModernDialogStyle.TextColor
        AddHandler pageList.SelectedIndexChanged, AddressOf SelectedPageChanged

        ' Left card in three rows: a caption, the list stretching over the remaining height, and a
        ' fixed 210 px stack of page buttons.
        Dim listCard = modernStyle.CreateCard(10)
        Dim listLayout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3}
        listLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        listLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        listLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 210F))
        listLayout.Controls.Add(SectionLabel("Листы комплекта"), 0, 0)
        listLayout.Controls.Add(pageList, 0, 1)
        Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .Padding = New Padding(0, 8, 0, 0)}
        buttons.Controls.Add(ActionButton("Добавить текущий", AddressOf AddCurrentPage, False, 152))
        buttons.Controls.Add(ActionButton("Импорт листа…", AddressOf ImportPage, False, 152))
        buttons.Controls.Add(ActionButton("Удалить", AddressOf DeletePage, False, 105))
        ' The lambdas fix the offset, so one MovePage serves both directions.
        buttons.Controls.Add(ActionButton("Вверх", Sub() MovePage(-1), False, 105))
        buttons.Controls.Add(ActionButton("Вниз", Sub() MovePage(1), False, 105))
        listLayout.Controls.Add(buttons, 0, 2)
        listCard.Controls.Add(listLayout)

        Dim editorCard = modernStyle.CreateCard(10)
        editorCard.Controls.Add(BuildEditor())

        Dim previewCard = modernStyle.CreateCard(8)
        Dim previewLayout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2}
        previewLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        previewLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 46F))
        previewLayout.Controls.Add(preview, 0, 0)
        qualityLabel.Dock = DockStyle.Fill
        qualityLabel.TextAlign = ContentAlignment.MiddleLeft
        qualityLabel.AutoEllipsis = True
        qualityLabel.ForeColor = BridgeModernDialogStyle.MutedTextColor
        previewLayout.Controls.Add(qualityLabel, 0, 1)
        previewCard.Controls.Add(previewLayout)

        ' Three columns: 270 px for the list, 380 px for the editor, and the preview taking all
        ' remaining width.
        Dim content As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 1, .Padding = New Padding(18, 16, 18, 14), .BackColor = BridgeModernDialogStyle.CanvasColor}
        content.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 270F))
        content.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 380F))
        content.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        listCard.Margin = New Padding(0, 0, 10, 0)
        editorCard.Margin = New Padding(0, 0, 10, 0)
        content.Controls.Add(listCard, 0, 0)
        content.Controls.Add(editorCard, 1, 0)
        content.Controls.Add(previewCard, 2, 0)

        Dim footer As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1, .Padding = New Padding(22, 13, 22, 9), .BackColor = BridgeModernDialogStyle.CardColor}
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        statusLabel.Dock = DockStyle.Fill
        statusLabel.TextAlign = ContentAlignment.MiddleLeft
        statusLabel.AutoEllipsis = True
        statusLabel.ForeColor = BridgeModernDialogStyle.MutedTextColor
        footer.Controls.Add(statusLabel, 0, 0)
        ' Close() raises FormClosing, so the footer button is still subject to ConfirmClosing.
        Dim closeButton = ActionButton("Закрыть", Sub() Close(), False, 110)
        footer.Controls.Add(closeButton, 1, 0)

        ' The header mentions 50 sheets; that limit is enforced by AddCurrentPage and ImportPage,
        ' not by this layout.
        Controls.Add(modernStyle.CreateRoot(
            modernStyle.CreateHeader("Комплект рабочих чертежей",
                                     "До 50 связанных листов с общим обновлением и публикацией в PDF, DWG или DXF"),
            content,
            footer))
    End Sub

    Private Function BuildEditor() As Control
        ' Rows are appended by growing RowCount one at a time, so the order of the calls below is
        ' the on-screen order.
        Dim table As New TableLayoutPanel() With {.Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 2, .RowCount = 0, .Padding = New Padding(0, 0, 8, 8)}
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 43F))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 57F))
        AddEditorRow(table, "Название", nameInput, 40)
        AddEditorRow(table, "Формат", formatInput, 38)
        AddEditorRow(table, "Ориентация", orientationInput, 38)
        AddEditorRow(table, "Модулей A4 по X", moduleColumnsInput, 38)
        AddEditorRow(table, "Модулей A4 по Y", moduleRowsInput, 38)
        formatSizeLabel.AutoSize = True
        formatSizeLabel.ForeColor = BridgeModernDialogStyle.MutedTextColor
        ' The computed sheet size gets its own auto-sized row spanning both columns, directly
        ' under the module spinners it depends on.
        table.RowCount += 1
        table.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        table.Controls.Add(formatSizeLabel, 0, table.RowCount - 1)
        table.SetColumnSpan(formatSizeLabel, 2)
        AddEditorRow(table, "Профиль", profileInput, 38)
        AddEditorRow(table, "Масштаб 1:", scaleInput, 38)
        ' The keys passed here are the same literals read by LoadSelectedPage,
        ' CaptureEditorDefinition, CaptureMetadata and UpdateMetadataCaptions.
        AddTitleRow(table, "designation", "Обозначение")
        AddTitleRow(table, "drawingName", "Наименование")
        AddTitleRow(table, "material", "Материал")
        AddTitleRow(table, "organization", "Организация")
        AddMetadataRow(table, "projectName", "Проект")
        AddMetadataRow(table, "objectName", "Объект")
        AddMetadataRow(table, "stage", "Стадия")
        AddMetadataRow(table, "developedBy", "Разработал")
        AddMetadataRow(table, "checkedBy", "Проверил")
        AddMetadataRow(table, "normControl", "Нормоконтроль")
        AddMetadataRow(table, "approvedBy", "Утвердил")
        AddMetadataRow(table, "dateText", "Дата (дд.мм.гг)")
        AddMetadataRow(table, "inventoryNumber", "Инв. номер")
        ' Applying is the only route from the editor fields into the session, apart from
        ' AutoSizeSelectedPage, which folds them in as a draft.
        Dim applyButton = ActionButton("Применить лист", AddressOf ApplyEditor, True, 150)
        table.RowCount += 1
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 47F))
        table.Controls.Add(applyButton, 0, table.RowCount - 1)
        table.SetColumnSpan(applyButton, 2)

        Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Top, .AutoSize = True, .WrapContents = True, .Padding = New Padding(0, 8, 0, 0)}
        buttons.Controls.Add(ActionButton("Обновить все", AddressOf RefreshAll, True, 135))
        buttons.Controls.Add(ActionButton("Подобрать размер листа", AddressOf AutoSizeSelectedPage, False, 190))
        buttons.Controls.Add(ActionButton("Вписать масштаб в текущий лист", AddressOf FitSelectedPage, False, 235))
        buttons.Controls.Add(ActionButton("Виды…", AddressOf OpenViewsEditor, False, 110))
        buttons.Controls.Add(ActionButton("Аннотации листа…", AddressOf OpenAnnotationEditor, False, 180))
        buttons.Controls.Add(ActionButton("Восстановить связи…", AddressOf OpenAnnotationRepair, False, 180))
        buttons.Controls.Add(ActionButton("Открыть комплект…", AddressOf OpenBook, False, 155))
        buttons.Controls.Add(ActionButton("Загрузить стиль…", AddressOf LoadSelectedStyle, False, 155))
        buttons.Controls.Add(ActionButton("Сохранить стиль…", AddressOf SaveSelectedStyle, False, 155))
        ' Save and export buttons are form fields rather than ActionButton results so UpdateState
        ' can enable and disable them on each poll.
        saveButton.Text = "Сохранить .ibwork…"
        saveButton.Width = 165
        saveButton.Height = 34
        modernStyle.ConfigureButton(saveButton, False)
        ' SaveBook's Boolean result is only needed by ConfirmDiscardOrSave; from the button it is
        ' discarded.
        AddHandler saveButton.Click, Sub(sender, e) SaveBook()
        buttons.Controls.Add(saveButton)
        pdfButton.Text = "PDF…"
        pdfButton.Width = 80
        pdfButton.Height = 34
        dwgButton.Text = "DWG…"
        dwgButton.Width = 80
        dwgButton.Height = 34
        dxfButton.Text = "DXF…"
        dxfButton.Width = 80
        dxfButton.Height = 34
        For Each button In {pdfButton, dwgButton, dxfButton}
            modernStyle.ConfigureButton(button, False)
            buttons.Controls.Add(button)
        Next
        AddHandler pdfButton.Click, Sub(sender, e) ExportPdf()
        AddHandler dwgButton.Click, Sub(sender, e) ExportDwg()
        AddHandler dxfButton.Click, Sub(sender, e) ExportDxf()

        ' The scroll panel wraps auto-sized top-down content so the long editor scrolls vertically
        ' inside its fixed-width column.
        Dim scroll As New Panel() With {.Dock = DockStyle.Fill, .AutoScroll = True}
        Dim content As New FlowLayoutPanel() With {.Dock = DockStyle.Top, .AutoSize = True, .FlowDirection = FlowDirection.TopDown, .WrapContents = False}
        table.Width = 340
        buttons.Width = 340
        ' Mono sizes the self-sizing wrapping panel to one row; these fixed-width buttons wrap
        ' into seven rows of 39 px below the 8 px padding.
        buttons.MinimumSize = New Size(340, 281)
        content.Controls.Add(table)
        content.Controls.Add(buttons)
        scroll.Controls.Add(content)
        Return scroll
    End Function

    Private Sub AddTitleRow(table As TableLayoutPanel, key As String, caption As String)
        ' Title fields are single-line and capped at 200 characters.
        Dim input As New TextBox() With {.MaxLength = 200}
        ' Dictionary.Add throws on a repeated key, so each key can be registered only once.
        titleInputs.Add(key, input)
        AddHandler input.TextChanged, AddressOf EditorChanged
        AddEditorRow(table, caption, input, 38)
    End Sub

    Private Sub AddMetadataRow(table As TableLayoutPanel, key As String, caption As String)
        ' Metadata fields are multiline with a vertical scrollbar in taller 52 px rows, capped at
        ' 256 characters.
        Dim input As New TextBox() With {.MaxLength = 256, .Multiline = True, .ScrollBars = ScrollBars.Vertical}
        metadataInputs.Add(key, input)
        AddHandler input.TextChanged, AddressOf EditorChanged
        ' The caption label is kept under the same key so the profile can later rename it and
        ' attach a tooltip to it.
        metadataLabels.Add(key, AddEditorRow(table, caption, input, 52))
    End Sub

    ''' <summary>
    ''' Appends one fixed-height row at the current end of the table, with the caption in column 0
    ''' and the filled, docked control in column 1, and returns the caption label to the caller.
    ''' </summary>
    Private Function AddEditorRow(table As TableLayoutPanel, caption As String, control As Control, height As Integer) As Label
        Dim row = table.RowCount
        table.RowCount += 1
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, height))
        Dim label As New Label() With {.Text = caption, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .ForeColor = BridgeModernDialogStyle.MutedTextColor}
        table.Controls.Add(label, 0, row)
        control.Dock = DockStyle.Fill
        control.Margin = New Padding(3, 4, 3, 4)
        table.Controls.Add(control, 1, row)
        Return label
    End Function

    Private Sub ReloadPageList(preferredId As String)
        ' The list is rebuilt from a fresh capture; LoadSelectedPage reads book.Pages by the same
        ' index, so both are expected to list pages in the same order.
        Dim pages = book.CaptureDefinition().Pages
        ' Muted so clearing and refilling the list does not run the pending-edit prompt or load
        ' pages halfway through.
        synchronizing = True
        ' Starts at 0, so when the preferred id is not found the first page is selected.
        Dim preferredIndex As Integer
        Try
            pageList.Items.Clear()
            For index = 0 To pages.Count - 1
                ' Numbers are 1-based list positions, recomputed on every reload, so moving or
                ' deleting a page renumbers the rest.
                pageList.Items.Add(New PageItem(index + 1, pages(index)))
                If String.Equals(pages(index).Id, preferredId, StringComparison.Ordinal) Then
                    preferredIndex = index
                End If
            Next
            ' Math.Min keeps the index inside the list; an empty list leaves nothing selected.
            If pageList.Items.Count > 0 Then pageList.SelectedIndex = Math.Min(preferredIndex, pageList.Items.Count - 1)
        Finally
            synchronizing = False
        End Try
        ' The selection event was muted above, so the editor is loaded explicitly here.
        LoadSelectedPage()
        UpdateState()
    End Sub

    Private Sub SelectedPageChanged(sender As Object, e As EventArgs)
        If synchronizing Then Return
        ' With unapplied edits the user must confirm the switch; loading the newly selected page
        ' is what discards them.
        If editorPending AndAlso MessageBox.Show(Me,
                                                 "Отбросить неприменённые изменения текущего листа?",
                                                 "Комплект чертежей",
                                                 MessageBoxButtons.YesNo,
                                                 MessageBoxIcon.Question) = DialogResult.No Then
            ' Declining puts the selection back on the page the preview still shows, muted so the
            ' revert does not prompt again.
            synchronizing = True
            Try
                pageList.SelectedIndex = CurrentPageIndex()
            Finally
                synchronizing = False
            End Try
            Return
        End If
        ' Either nothing was pending or the user agreed to drop it; loading the page clears
        ' editorPending.
        LoadSelectedPage()
    End Sub

    Private Sub LoadSelectedPage()
        Dim index = pageList.SelectedIndex
        ' Bounds are checked against the session's pages rather than the list, so a mismatch just
        ' leaves the editor as it is.
        If index < 0 OrElse index >= book.Pages.Count Then Return
        Dim state = book.Pages(index)
        Dim page = state.Definition
        ' Muted so the field writes below do not mark the editor as changed.
        synchronizing = True
        Try
            nameInput.Text = page.Name
            SelectEnum(formatInput, page.PageFormat.Kind)
            SelectEnum(orientationInput, page.PageFormat.Orientation)
            ' The spinners are only overwritten when the format carries module counts; for other
            ' formats they keep their last values and are disabled.
            If page.PageFormat.Columns.HasValue Then moduleColumnsInput.Value = page.PageFormat.Columns.Value
            If page.PageFormat.Rows.HasValue Then moduleRowsInput.Value = page.PageFormat.Rows.Value
            UpdateFormatControls(page.PageFormat)
            SelectEnum(profileInput, page.TitleProfile)
            UpdateMetadataCaptions(page.TitleProfile)
            ' A page scale outside the spinner range throws here, leaving the remaining fields
            ' unfilled; the Finally still clears synchronizing.
            scaleInput.Value = DecimalForInput(page.Settings.ScaleDenominator)
            With page.Settings.TitleFields
                titleInputs("designation").Text = .Designation
                titleInputs("drawingName").Text = .DrawingName
                titleInputs("material").Text = .Material
                titleInputs("organization").Text = .Organization
            End With
            With page.TitleMetadata
                metadataInputs("projectName").Text = .ProjectName
                metadataInputs("objectName").Text = .ObjectName
                metadataInputs("stage").Text = .Stage
                metadataInputs("developedBy").Text = .DevelopedBy
                metadataInputs("checkedBy").Text = .CheckedBy
                metadataInputs("normControl").Text = .NormControl
                metadataInputs("approvedBy").Text = .ApprovedBy
                metadataInputs("dateText").Text = .DateText
                metadataInputs("inventoryNumber").Text = .InventoryNumber
            End With
            ' Cleared inside the Try, after every field has been written.
            editorPending = False
        Finally
            synchronizing = False
        End Try
        ' The preview follows the editor only after the fields are filled; CurrentPageIndex relies
        ' on preview.PageId to restore the selection when a switch is declined.
        preview.SelectPage(page.Id)
        UpdateQuality(state)
        UpdateState()
    End Sub

    Private Sub EditorChanged(sender As Object, e As EventArgs)
        If synchronizing Then Return
        ' A profile change renames and enables the metadata fields at once, before applying, so
        ' the user sees which fields the chosen profile uses.
        If ReferenceEquals(sender, profileInput) AndAlso profileInput.SelectedIndex >= 0 Then
            UpdateMetadataCaptions(SelectedEnum(Of SheetTitleProfile)(profileInput))
        End If
        editorPending = True
        ' Shown in the error colour to draw attention to the pending apply.
        SetStatus("Параметры листа изменены. Нажмите «Применить лист».", True)
        UpdateState()
    End Sub

    Private Sub FormatEditorChanged(sender As Object, e As EventArgs)
        If synchronizing Then Return
        ' An invalid module combination from SelectedPageFormat is reported in the status bar
        ' without blocking the edit; EditorChanged still marks it pending, and applying will raise
        ' the same error again.
        Try
            UpdateFormatControls(SelectedPageFormat())
        Catch ex As Exception
            SetStatus(ex.Message, True)
        End Try
        EditorChanged(sender, e)
    End Sub

    ''' <summary>
    ''' Reads the format and orientation combos; both throw through SelectedEnum when nothing is
    ''' selected.
    ''' </summary>
    Private Function SelectedPageFormat() As SheetPageFormat
        Dim kind = SelectedEnum(Of SheetFormatKind)(formatInput)
        Dim orientation = SelectedEnum(Of SheetOrientation)(orientationInput)
        ' Only the A4 modules kind uses the column and row spinners; every other kind is built
        ' from kind and orientation alone.
        If kind = SheetFormatKind.A4Modules Then
            Return SheetPageFormat.CreateA4Modules(
                orientation,
                Convert.ToInt32(moduleColumnsInput.Value),
                Convert.ToInt32(moduleRowsInput.Value))
        End If
        Return New SheetPageFormat(kind, orientation)
    End Function

    Private Sub UpdateFormatControls(pageFormat As SheetPageFormat)
        Dim isModules = pageFormat.Kind = SheetFormatKind.A4Modules
        moduleColumnsInput.Enabled = isModules
        moduleRowsInput.Enabled = isModules
        ' "0.###" drops trailing zeros, so a width of 297.5 prints as "297.5" and 420 prints as
        ' "420".
        formatSizeLabel.Text =
            $"{pageFormat.FormatCaption}: {pageFormat.WidthMm:0.###}×{pageFormat.HeightMm:0.###} мм"
    End Sub

    Private Sub UpdateMetadataCaptions(profile As SheetTitleProfile)
        Dim stageLabel As Label = Nothing
        If metadataLabels.TryGetValue("stage", stageLabel) Then
            ' ESKD calls this field "Литера"; every other profile calls it "Стадия".
            stageLabel.Text = If(profile = SheetTitleProfile.Eskd, "Литера", "Стадия")
        End If
        ' True for both Legacy and ESKD; only SPDS uses the project and object fields.
        Dim usesBlockProfile = profile <> SheetTitleProfile.Spds
        Dim projectLabel As Label = Nothing
        If metadataLabels.TryGetValue("projectName", projectLabel) Then
            projectLabel.Text = If(usesBlockProfile, "Проект (только СПДС)", "Проект")
        End If
        Dim objectLabel As Label = Nothing
        If metadataLabels.TryGetValue("objectName", objectLabel) Then
            objectLabel.Text = If(usesBlockProfile, "Объект (только СПДС)", "Объект")
        End If
        Dim legacy = profile = SheetTitleProfile.Legacy
        For Each item In metadataInputs
            ' AndAlso binds tighter than OrElse: Legacy disables every field; ESKD disables only
            ' projectName and objectName; SPDS enables all nine.
            Dim enabled As Boolean = Not legacy AndAlso
                (Not String.Equals(item.Key, "projectName", StringComparison.Ordinal) AndAlso
                 Not String.Equals(item.Key, "objectName", StringComparison.Ordinal) OrElse
                 Not usesBlockProfile)
            item.Value.Enabled = enabled
            Dim label As Label = Nothing
            metadataLabels.TryGetValue(item.Key, label)
            Dim message As String = String.Empty
            ' Tooltip priority is the Legacy notice, then the SPDS-only notice, then the
            ' date-height hint; every other field gets an empty string, which clears any tooltip
            ' left from an earlier profile.
            If legacy Then
                message = "Профиль Legacy использует существующую основную надпись; новые метаданные недоступны."
            ElseIf usesBlockProfile AndAlso
                   (String.Equals(item.Key, "projectName", StringComparison.Ordinal) OrElse
                    String.Equals(item.Key, "objectName", StringComparison.Ordinal)) Then
                message = "Поле используется только профилем СПДС."
            ElseIf String.Equals(item.Key, "dateText", StringComparison.Ordinal) Then
                message = "Высота текста даты в профилях СПДС и ЕСКД — не более 1,8 мм."
            End If
            ' The same text goes on both the box and its label, so hovering either explains why a
            ' field is disabled.
            metadataToolTip.SetToolTip(item.Value, message)
            If label IsNot Nothing Then metadataToolTip.SetToolTip(label, message)
        Next
    End Sub

    Private Sub ApplyEditor()
        ' Only the selected page is replaced; every other page in the captured definition passes
        ' through unchanged.
        Dim index = pageList.SelectedIndex
        If index < 0 Then Return
        Try
            Dim state = book.Pages(index)
            ' May throw (invalid format, link reconciliation on an unbuilt page); the Catch then
            ' keeps editorPending set, which FitSelectedPage checks after calling this method.
            Dim page = CaptureEditorDefinition(state)
            Dim pages = book.CaptureDefinition().Pages.ToList()
            pages(index) = page
            ' The session receives a whole new book definition, not a single-page patch.
            book.ApplyDefinition(New WorkingDrawingBookDefinition(pages))
            editorPending = False
            ' Reloading writes the applied values back into the editor and clears editorPending
            ' once more.
            ReloadPageList(page.Id)
            SetStatus("Параметры листа применены. Обновите комплект для построения.", False)
        Catch ex As Exception
            SetStatus(ex.Message, True)
        End Try
    End Sub

    Private Function CaptureEditorDefinition(page As WorkingDrawingBookPageState) As WorkingDrawingPageDefinition
        If page Is Nothing Then Throw New ArgumentNullException(NameOf(page))
        Dim current = page.Definition
        ' The spinner value is the 1:N denominator; it becomes the page scale and also drives link
        ' compatibility below.
        Dim requestedScale As Double = Convert.ToDouble(scaleInput.Value)
        Dim requestedFormat = SelectedPageFormat()
        Dim requestedProfile = SelectedEnum(Of SheetTitleProfile)(profileInput)
        Dim requestedMetadata = CaptureMetadata()
        ' The probe spec takes the requested format, profile and metadata but keeps the sheet's
        ' existing number and total, so origins are computed for the sheet as it would look after
        ' applying.
        Dim renderSpec = New SheetRenderSpec(
            requestedFormat,
            requestedProfile,
            page.RenderSpec.SheetNumber,
            page.RenderSpec.TotalSheets,
            requestedMetadata)
        ' First pass: each view's link to the front view is adjusted for the requested scale by
        ' view id.
        Dim requestedViews = ProjectionViewLinkReconciler.WithCompatibleLinksById(
            current.Settings.Views, requestedScale)
        Dim settings As ProjectionDrawingSettings
        ' Origins are resolved only when some view's LinkedToFront flag flips; old positions come
        ' from the current spec and new ones from the requested spec, so the reconciler can keep
        ' views in place. Resolving needs a built, current page, so such an apply on an unbuilt
        ' page fails with the status message.
        If HasLinkTransition(current.Settings.Views, requestedViews) Then
            Dim editorState = book.CaptureAnnotationEditorState(current.Id)
            requestedViews = ProjectionViewLinkReconciler.ReconcileById(
                current.Settings.Views,
                current.Settings.ScaleDenominator,
                requestedViews,
                requestedScale,
                Function(replacements, scale) ResolveBookViewOrigins(editorState, replacements, scale, page.RenderSpec),
                Function(replacements, scale) ResolveBookViewOrigins(editorState, replacements, scale, renderSpec))
        End If
        ' The title fields and the scale/views copy each rebuild the whole settings object, so
        ' their order does not matter.
        settings = WithTitleFields(
            WithScaleAndViews(current.Settings, requestedScale, requestedViews),
            New CubeDrawingTitleFields(
                titleInputs("designation").Text,
                titleInputs("drawingName").Text,
                titleInputs("material").Text,
                titleInputs("organization").Text))
        ' Name, format, profile and metadata are set through WithPresentation rather than through
        ' the settings.
        Return current.WithSettings(settings).WithPresentation(
            nameInput.Text,
            requestedFormat,
            requestedProfile,
            requestedMetadata)
    End Function

    Private Sub OpenAnnotationEditor()
        If Not EnsureEditorApplied() Then Return
        Try
            Dim index = pageList.SelectedIndex
            If index < 0 Then Return
            Dim page = book.Pages(index)
            ' The annotation editor works on built geometry, so an unbuilt or stale page is
            ' refused with a prompt to refresh first.
            If Not page.IsBuilt OrElse page.IsStale Then
                SetStatus("Сначала обновите комплект, затем откройте редактор размеров и выносок.", True)
                Return
            End If
            Using dialog As New ProjectionAnnotationEditorDialog(book, page.Definition.Id)
                If dialog.ShowDialog(Me) = DialogResult.OK Then
                    ' Only an accepted dialog reloads the list and repaints; Cancel leaves
                    ' everything as it was.
                    ReloadPageList(page.Definition.Id)
                    preview.Invalidate()
                    SetStatus("Аннотации применены.", False)
                End If
            End Using
        Catch ex As Exception
            SetStatus(ex.Message, True)
        End Try
    End Sub

    Private Sub OpenViewsEditor()
        If Not EnsureEditorApplied() Then Return
        Try
            Dim currentIndex = pageList.SelectedIndex
            If currentIndex < 0 Then Return
            Dim statePage = book.Pages(currentIndex)
            ' The captured editor state is shared by every callback below; each callback
            ' revalidates it before use, because the book may change while the dialog is open.
            Dim state = book.CaptureAnnotationEditorState(statePage.Definition.Id)
            Dim geometryFrame As SourceFrame = Nothing
            ' Geometry is passed only for a built, current page with a runtime session; otherwise
            ' the dialog opens with no frame.
            If statePage.IsBuilt AndAlso Not statePage.IsStale AndAlso
               state.RuntimeSession IsNot Nothing Then
                geometryFrame = state.RuntimeSession.SourceCapture.Frame
            End If
            Using dialog As New ProjectionViewsEditorDialog(
                state.Definition.Settings.Kind,
                state.Definition.Settings.Views,
                ProjectionViewsEditorControl.EffectiveElementChoices(state.Definition.Settings,
                                                                     state.Choices),
                geometryFrame,
                state.Definition.Settings.ScaleDenominator,
                Function(views, scale) ResolveBookViewOrigins(state, views, scale),
                Sub(views) ApplyBookPageViews(state, views),
                Function() CurrentEditorFrame(state),
                Function(front) CurrentBookBeamRowAvailability(state, front),
                Sub(change) HandleBookViewCollectionChange(state, change),
                Function(requestValue) CreateBookExtraSectionCandidate(state, requestValue))
                If dialog.ShowDialog(Me) = DialogResult.OK Then
                    ReloadPageList(state.PageId)
                    preview.Invalidate()
                    SetStatus("Настройки видов применены. Обновите комплект.", False)
                End If
            End Using
        Catch ex As Exception
            SetStatus(ex.Message, True)
        End Try
    End Sub

    Private Function CurrentEditorFrame(editorState As WorkingDrawingAnnotationEditorState) As SourceFrame
        Try
            ' Any validation failure, a source update, a missing or stale page, or no runtime
            ' session gives Nothing instead of an exception, so the dialog simply loses its
            ' geometry.
            book.ValidateAnnotationEditorState(editorState)
            If book.IsSourceUpdating Then Return Nothing
            ' The page is looked up again by id in the current pages rather than taken from the
            ' captured state, so a removed page also yields Nothing.
            Dim state = book.Pages.FirstOrDefault(Function(item) String.Equals(item.Definition.Id, editorState.PageId, StringComparison.Ordinal))
            If state Is Nothing OrElse state.IsStale OrElse Not state.IsBuilt OrElse
               editorState.RuntimeSession Is Nothing Then Return Nothing
            Return editorState.RuntimeSession.SourceCapture.Frame
        Catch
            Return Nothing
        End Try
    End Function

    Private Function CreateBookExtraSectionCandidate(editorState As WorkingDrawingAnnotationEditorState,
                                                     requestValue As ProjectionExtraSectionRequest) As ProjectionViewSettings
        If requestValue Is Nothing Then Throw New ArgumentNullException(NameOf(requestValue))

        book.ValidateAnnotationEditorState(editorState)
        Dim state = editorState.PageState
        ' The extra section is built from live runtime geometry, so the page must be built,
        ' current and intact for its render spec before anything is computed.
        If book.IsSourceUpdating OrElse state.IsStale OrElse Not state.IsBuilt OrElse
           editorState.RuntimeSession Is Nothing OrElse editorState.RuntimeResult Is Nothing OrElse
           Not editorState.RuntimeResult.IsIntact(editorState.RuntimeSession, state.RenderSpec) Then
            Throw New InvalidOperationException(
                "Дополнительное сечение недоступно: сначала обновите выбранный лист.")
        End If
        ' Uses the dialog's unapplied scale and views, not the page's applied settings.
        Dim effectiveSettings = WithScaleAndViews(
            editorState.Definition.Settings,
            requestValue.GlobalScaleDenominator,
            requestValue.CurrentViews)
        ' The active view is used only when it is a Left projection with the requested id;
        ' otherwise the settings' "left" view is used.
        Dim activeView = requestValue.CurrentViews.FirstOrDefault(
            Function(item) String.Equals(item.ViewId, requestValue.ActiveViewId, StringComparison.Ordinal) AndAlso
                           item.View = ProjectionKind.Left)
        If activeView Is Nothing Then activeView = effectiveSettings.ViewSettings("left")
        Dim candidate = viewOriginRenderer.CreateExtraLeftSectionCandidate(
            editorState.RuntimeSession,
            effectiveSettings,
            activeView,
            requestValue)

        ' Checked again after building because the page may have been rebuilt or its result
        ' disposed meanwhile; a candidate built from superseded geometry is rejected rather than
        ' returned.
        book.ValidateAnnotationEditorState(editorState)
        If state.IsStale OrElse Not state.IsBuilt OrElse
           editorState.RuntimeResult Is Nothing OrElse
           editorState.RuntimeResult.IsDisposed OrElse
           Not editorState.RuntimeResult.IsIntact(editorState.RuntimeSession, state.RenderSpec) Then
            Throw New InvalidOperationException("Лист изменился во время построения сечения.")
        End If

        Return candidate
    End Function

    Private Sub HandleBookViewCollectionChange(editorState As WorkingDrawingAnnotationEditorState,
                                               change As ProjectionViewCollectionChangeEventArgs)
        ' A missing change argument is ignored; otherwise the state is validated before the
        ' annotations are inspected.
        If change Is Nothing Then Return
        book.ValidateAnnotationEditorState(editorState)
        ' Removing a view that any annotation refers to is vetoed through the event args, with a
        ' message the dialog can show.
        If change.IsRemoval AndAlso
           AnnotationDocumentUsesView(editorState.Definition.Annotations, change.ViewId) Then
            change.Cancel = True
            change.ErrorMessage = "Вид используется аннотациями или группой размеров."
        End If
    End Sub

    Private Shared Function AnnotationDocumentUsesView(annotations As ProjectionAnnotationDocument,
                                                       viewId As String) As Boolean
        ' Dimensions, leaders, level marks and dimension groups are each searched by exact view
        ' id; a match in any of the four counts.
        Return annotations.Dimensions.Any(Function(item) String.Equals(item.ViewId, viewId, StringComparison.Ordinal)) OrElse
               annotations.Leaders.Any(Function(item) String.Equals(item.ViewId, viewId, StringComparison.Ordinal)) OrElse
               annotations.LevelMarks.Any(Function(item) String.Equals(item.ViewId, viewId, StringComparison.Ordinal)) OrElse
               annotations.DimensionGroups.Any(Function(item) String.Equals(item.ViewId, viewId, StringComparison.Ordinal))
    End Function

    Private Function CurrentBookBeamRowAvailability(editorState As WorkingDrawingAnnotationEditorState,
                                                    front As ProjectionViewSettings) As ProjectionBeamRowAvailability
        ' Only a missing front view throws; every later failure becomes an empty row set with a
        ' message, so the dialog can display the reason instead of failing.
        If front Is Nothing Then Throw New ArgumentNullException(NameOf(front))
        Try
            book.ValidateAnnotationEditorState(editorState)
            Dim state = editorState.PageState
            If book.IsSourceUpdating OrElse state.IsStale OrElse Not state.IsBuilt OrElse
               editorState.RuntimeSession Is Nothing OrElse editorState.RuntimeResult Is Nothing OrElse
               Not editorState.RuntimeResult.IsIntact(editorState.RuntimeSession, state.RenderSpec) Then
                Return New ProjectionBeamRowAvailability(
                    Array.Empty(Of Integer)(),
                    "Сначала обновите выбранный лист.")
            End If
            ' Eligible rows come from the session's effective capture elements combined with the
            ' front view's section elements.
            Dim rows = BeamRowSectionGeometryBuilder.GetEligibleRows(
                editorState.RuntimeSession.GetEffectiveCapture().Elements,
                front.SectionElements)
            Return New ProjectionBeamRowAvailability(rows, String.Empty)
        Catch ex As Exception
            Return New ProjectionBeamRowAvailability(Array.Empty(Of Integer)(), ex.Message)
        End Try
    End Function

    Private Sub ApplyBookPageViews(editorState As WorkingDrawingAnnotationEditorState,
                                   views As IReadOnlyList(Of ProjectionViewSettings))
        If views Is Nothing Then Throw New ArgumentNullException(NameOf(views))
        ' The candidate views are validated together with the page's other settings, at its
        ' applied scale, before anything is changed.
        ProjectionDrawingSettings.RequireSupportedNormalExtraViews(
            WithScaleAndViews(editorState.Definition.Settings,
                              editorState.Definition.Settings.ScaleDenominator,
                              views))
        ' Views that differ only in ways SemanticallyEquals ignores are applied without any origin
        ' check.
        If ViewsSemanticallyEqual(editorState.Definition.Settings.Views, views) Then
            book.ApplyPageViews(editorState, views)
            Return
        End If
        ' The returned origins are not used; the call only raises the "update first" error when
        ' the page is not built and intact, so beam-row-only sections cannot be applied to an
        ' unbuilt page.
        If views.Any(Function(view) view.SectionMode = ProjectionSectionMode.BeamRowSectionOnly) Then
            ResolveBookViewOrigins(editorState, views, editorState.Definition.Settings.ScaleDenominator)
        End If
        book.ApplyPageViews(editorState, views)
    End Sub

    Private Shared Function ViewsSemanticallyEqual(left As IReadOnlyList(Of ProjectionViewSettings),
                                                   right As IReadOnlyList(Of ProjectionViewSettings)) As Boolean
        ' Pairwise by position, so the same views in another order count as different; null lists
        ' or different counts are never equal.
        If left Is Nothing OrElse right Is Nothing OrElse left.Count <> right.Count Then Return False
        For index = 0 To left.Count - 1
            If Not left(index).SemanticallyEquals(right(index)) Then Return False
        Next
        Return True
    End Function

    Private Function ResolveBookViewOrigins(editorState As WorkingDrawingAnnotationEditorState,
                                            views As IReadOnlyList(Of ProjectionViewSettings),
                                            globalScaleDenominator As Double) As IReadOnlyDictionary(Of String, PaperPoint2)
        ' Resolves origins against the page's current render spec; the four-argument overload lets
        ' CaptureEditorDefinition probe a requested spec instead.
        Return ResolveBookViewOrigins(
            editorState,
            views,
            globalScaleDenominator,
            editorState.PageState.RenderSpec)
    End Function

    Private Function ResolveBookViewOrigins(editorState As WorkingDrawingAnnotationEditorState,
                                            views As IReadOnlyList(Of ProjectionViewSettings),
                                            globalScaleDenominator As Double,
                                            renderSpec As SheetRenderSpec) As IReadOnlyDictionary(Of String, PaperPoint2)
        If renderSpec Is Nothing Then Throw New ArgumentNullException(NameOf(renderSpec))

        book.ValidateAnnotationEditorState(editorState)
        Dim state = editorState.PageState
        ' Requires a built, current, intact page, since origins come from laying out runtime
        ' geometry.
        If book.IsSourceUpdating OrElse state.IsStale OrElse Not state.IsBuilt OrElse
           editorState.RuntimeSession Is Nothing OrElse editorState.RuntimeResult Is Nothing OrElse
           Not editorState.RuntimeResult.IsIntact(editorState.RuntimeSession, state.RenderSpec) Then
            Throw New InvalidOperationException(
                "Положение видов недоступно: сначала обновите выбранный лист.")
        End If
        Dim effectiveSettings = WithScaleAndViews(
            editorState.Definition.Settings, globalScaleDenominator, views)
        ' A presentation copy with the current annotations gets the candidate settings, so the
        ' session's own build result is not modified.
        Dim quickEditCopy = editorState.RuntimeSession.CreatePresentationCopy(
            editorState.Definition.Annotations)
        quickEditCopy.ApplySettings(effectiveSettings)
        Dim origins As IReadOnlyDictionary(Of String, PaperPoint2)
        ' The build result is disposed at End Using, so the origins are copied into a new
        ' dictionary of PaperPoint2 values before that.
        Using result = viewOriginRenderer.Build(quickEditCopy, renderSpec)
            origins = result.Document.ViewOriginsById.ToDictionary(
                Function(pair) pair.Key,
                Function(pair) New PaperPoint2(pair.Value.X, pair.Value.Y))
        End Using

        ' Checked again so origins computed while the page changed are not returned.
        book.ValidateAnnotationEditorState(editorState)
        Return origins
    End Function

    Private Sub OpenAnnotationRepair()
        If Not EnsureEditorApplied() Then Return
        Try
            Dim index = pageList.SelectedIndex
            If index < 0 Then Return
            Dim pageId = book.Pages(index).Definition.Id
            Using dialog As New ProjectionAnnotationRepairDialog(book, pageId)
                ' The dialog result is ignored; the list is reloaded and the preview repainted
                ' after any close, so repairs take effect regardless of how the dialog was closed.
                dialog.ShowDialog(Me)
            End Using
            ReloadPageList(pageId)
            preview.Invalidate()
        Catch ex As Exception
            SetStatus(ex.Message, True)
        End Try
    End Sub

    Private Sub AddCurrentPage()
        If Not EnsureEditorApplied() Then Return
        Try
            Dim pages = book.CaptureDefinition().Pages.ToList()
            ' With 49 pages one more is allowed, bringing the book to 50; at 50 the add is
            ' rejected.
            If pages.Count >= 50 Then Throw New InvalidOperationException("Комплект уже содержит 50 листов.")
            ' Same kind-based profile choice as CreateSeedDefinition, without the A4 fallback,
            ' because new sheets always start on A3 landscape.
            Dim profile = If(seedSettings.Kind = ProjectionDrawingKind.BridgePlan, SheetTitleProfile.Spds, SheetTitleProfile.Eskd)
            Dim page = New WorkingDrawingPageDefinition(
                Guid.NewGuid().ToString("N"),
                If(seedSettings.Kind = ProjectionDrawingKind.BridgePlan, "План моста", "Ортогональные виды детали"),
                seedSettings,
                SheetPageFormat.LegacyA3Landscape,
                profile,
                SheetTitleMetadata.Empty)
            pages.Add(page)
            book.ApplyDefinition(New WorkingDrawingBookDefinition(pages))
            ReloadPageList(page.Id)
            SetStatus("Лист добавлен. Настройте его и обновите комплект.", False)
        Catch ex As Exception
            SetStatus(ex.Message, True)
        End Try
    End Sub

    Private Sub ImportPage()
        If Not EnsureEditorApplied() Then Return
        Using dialog As New OpenFileDialog() With {
            .Filter = "Рабочие чертежи (*.ibdrawing;*.ibprojection)|*.ibdrawing;*.ibprojection|Все файлы (*.*)|*.*",
            .CheckFileExists = True}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                ' ".ibprojection" (compared case-insensitively) selects the projection loader; any
                ' other extension, including files picked with the all-files filter, goes to
                ' WorkingDrawingFileStore.
                Dim settings As ProjectionDrawingSettings = If(
                    String.Equals(Path.GetExtension(dialog.FileName), ".ibprojection", StringComparison.OrdinalIgnoreCase),
                    ProjectionDrawingFileStore.Load(dialog.FileName),
                    WorkingDrawingFileStore.Load(dialog.FileName))
                Dim pages = book.CaptureDefinition().Pages.ToList()
                ' The limit is checked after loading, so a full book still reads the file before
                ' refusing.
                If pages.Count >= 50 Then Throw New InvalidOperationException("Комплект уже содержит 50 листов.")
                ' Imported sheets are named after the file, start on A3 landscape with the Legacy
                ' profile and empty metadata, and are appended at the end.
                Dim page = New WorkingDrawingPageDefinition(
                    Guid.NewGuid().ToString("N"),
                    Path.GetFileNameWithoutExtension(dialog.FileName),
                    settings,
                    SheetPageFormat.LegacyA3Landscape,
                    SheetTitleProfile.Legacy,
                    SheetTitleMetadata.Empty)
                pages.Add(page)
                book.ApplyDefinition(New WorkingDrawingBookDefinition(pages))
                ReloadPageList(page.Id)
                SetStatus("Лист импортирован в профиле Legacy. Обновите комплект.", False)
            Catch ex As Exception
                SetStatus(ex.Message, True)
            End Try
        End Using
    End Sub

    Private Sub DeletePage()
        If Not EnsureEditorApplied() Then Return
        Dim index = pageList.SelectedIndex
        If index < 0 Then Return
        Try
            Dim pages = book.CaptureDefinition().Pages.ToList()
            ' The last remaining page cannot be deleted, so the book is never left empty.
            If pages.Count = 1 Then Throw New InvalidOperationException("В комплекте должен остаться хотя бы один лист.")
            pages.RemoveAt(index)
            book.ApplyDefinition(New WorkingDrawingBookDefinition(pages))
            ' Selects the page now at the deleted position, or the new last page. Example: with
            ' three pages, deleting index 2 leaves two, and Min(2, 1) selects index 1.
            ReloadPageList(pages(Math.Min(index, pages.Count - 1)).Id)
            SetStatus("Лист удалён.", False)
        Catch ex As Exception
            SetStatus(ex.Message, True)
        End Try
    End Sub

    Private Sub MovePage(offset As Integer)
        If Not EnsureEditorApplied() Then Return
        Dim index = pageList.SelectedIndex
        Dim target = index + offset
        ' Moves past either end are ignored, e.g. "up" on the first page gives target -1 and
        ' returns.
        If index < 0 OrElse target < 0 OrElse target >= pageList.Items.Count Then Return
        Try
            Dim pages = book.CaptureDefinition().Pages.ToList()
            ' Remove-then-insert shifts the page by exactly one position, and reloading by id
            ' keeps it selected at its new place.
            Dim page = pages(index)
            pages.RemoveAt(index)
            pages.Insert(target, page)
            book.ApplyDefinition(New WorkingDrawingBookDefinition(pages))
            ReloadPageList(page.Id)
            SetStatus("Порядок листов изменён.", False)
        Catch ex As Exception
            SetStatus(ex.Message, True)
        End Try
    End Sub

    Private Sub RefreshAll()
        If Not EnsureEditorApplied() Then Return
        Try
            SetStatus("Формирование всех листов…", False)
            Cursor = Cursors.WaitCursor
            ' Builds every page in the session; the wait cursor is restored in Finally even when
            ' this throws.
            book.RefreshAll()
            preview.Invalidate()
            ' Reloading the selected page refreshes the quality line from the new build results.
            LoadSelectedPage()
            ' CanPublish means no remarks; CanExport alone means built with remarks; neither means
            ' export is blocked, and only that last case uses the error colour.
            SetStatus(If(book.CanPublish,
                         "Все листы обновлены и готовы к публикации.",
                         If(book.CanExport,
                            "Комплект построен с замечаниями; экспорт доступен.",
                            "Комплект построен с ошибками; экспорт недоступен.")),
                      Not book.CanExport)
        Catch ex As Exception
            SetStatus(ex.Message, True)
        Finally
            Cursor = Cursors.Default
            UpdateState()
        End Try
    End Sub

    Private Sub FitSelectedPage()
        ' Pending edits are applied first; if they are still pending afterwards, ApplyEditor
        ' failed and already reported why.
        If editorPending Then ApplyEditor()
        If editorPending Then Return
        Dim index = pageList.SelectedIndex
        If index < 0 Then Return
        Try
            Dim current = book.Pages(index).Definition
            ' The session computes the fitted definition for the selected page, which replaces it
            ' before the whole book is rebuilt.
            Dim page = book.CreateFittedPageDefinition(current.Id)
            Dim pages = book.CaptureDefinition().Pages.ToList()
            pages(index) = page
            book.ApplyDefinition(New WorkingDrawingBookDefinition(pages))
            book.RefreshAll()
            ReloadPageList(page.Id)
            preview.Invalidate()
            SetStatus(If(book.CanPublish,
                         "Виды вписаны в выбранный формат.",
                         If(book.CanExport,
                            "Виды вписаны с замечаниями; экспорт доступен.",
                            "Виды вписаны, но экспорт недоступен.")),
                      Not book.CanExport)
        Catch ex As Exception
            SetStatus(ex.Message, True)
        End Try
    End Sub

    Private Sub AutoSizeSelectedPage()
        Dim index = pageList.SelectedIndex
        If index < 0 Then Return
        Try
            Dim state = book.Pages(index)
            ' The unapplied editor values are passed as a draft, so pending edits are folded into
            ' the auto-size rather than rejected.
            Dim draft = CaptureEditorDefinition(state)
            Dim page = book.AutoSizePage(state.Definition.Id, draft)
            ' Cleared only after the session accepted the draft; a throw leaves the edits pending.
            editorPending = False
            ReloadPageList(page.Id)
            preview.Invalidate()
            SetStatus(If(book.CanPublish,
                         "Выбран формат " & page.PageFormat.FormatCaption & ". Масштаб сохранён.",
                         If(book.CanExport,
                            "Размер листа подобран с замечаниями; экспорт доступен.",
                            "Размер листа подобран, но экспорт недоступен.")),
                      Not book.CanExport)
        Catch ex As Exception
            SetStatus(ex.Message, True)
        End Try
    End Sub

    Private Sub LoadSelectedStyle()
        If Not EnsureEditorApplied() Then Return
        Dim index = pageList.SelectedIndex
        If index < 0 Then Return
        Using dialog As New OpenFileDialog() With {.Filter = "Стиль чертежа (*.ibstyle)|*.ibstyle", .CheckFileExists = True}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                Dim page = book.Pages(index).Definition
                ' Only the style is replaced; scale, views and title fields of the applied
                ' settings stay as they are.
                Dim settings = WithStyle(page.Settings, CubeDrawingFileStore.LoadStyle(dialog.FileName))
                Dim updatedPage = page.WithSettings(settings)
                Dim pages = book.CaptureDefinition().Pages.ToList()
                pages(index) = updatedPage
                book.ApplyDefinition(New WorkingDrawingBookDefinition(pages))
                ReloadPageList(updatedPage.Id)
                SetStatus("Стиль выбранного листа загружен. Обновите комплект.", False)
            Catch ex As Exception
                SetStatus(ex.Message, True)
            End Try
        End Using
    End Sub

    Private Sub SaveSelectedStyle()
        If Not EnsureEditorApplied() Then Return
        Dim index = pageList.SelectedIndex
        If index < 0 Then Return
        Using dialog As New SaveFileDialog() With {.Filter = "Стиль чертежа (*.ibstyle)|*.ibstyle", .DefaultExt = "ibstyle", .AddExtension = True, .FileName = "working-drawing.ibstyle"}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                ' Saves the style of the applied page settings; unapplied edits were refused
                ' above.
                CubeDrawingFileStore.SaveStyle(dialog.FileName, book.Pages(index).Definition.Settings.Style)
                SetStatus("Стиль выбранного листа сохранён.", False)
            Catch ex As Exception
                SetStatus(ex.Message, True)
            End Try
        End Using
    End Sub

    Private Sub OpenBook()
        ' Cancel, or a save that fails or is refused, aborts before the file dialog opens.
        If Not ConfirmDiscardOrSave("открытием другого комплекта") Then Return
        Using dialog As New OpenFileDialog() With {.Filter = "Рабочий комплект (*.ibwork)|*.ibwork|Комплект без аннотаций (*.ibbook)|*.ibbook", .CheckFileExists = True}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            OpenBookPath(dialog.FileName)
        End Using
    End Sub

    ''' <summary>
    ''' Returns whether the book was opened; failures are reported in the status bar rather than
    ''' thrown.
    ''' </summary>
    Friend Function OpenBookPath(path As String) As Boolean
        Try
            Dim extension = System.IO.Path.GetExtension(path)
            Dim definition As WorkingDrawingBookDefinition
            If String.Equals(extension, ".ibwork", StringComparison.OrdinalIgnoreCase) Then
                definition = WorkingDrawingDocumentFileStore.Load(path)
            ElseIf String.Equals(extension, ".ibbook", StringComparison.OrdinalIgnoreCase) Then
                definition = WorkingDrawingBookFileStore.Load(path)
            Else
                Throw New InvalidDataException("Поддерживаются только файлы .ibwork и .ibbook.")
            End If

            ' .ibbook pages must use canonical runtime views and .ibwork pages supported normal
            ' extra views; both are checked before the session sees the definition, so a rejected
            ' file leaves the current book intact.
            For Each page In definition.Pages
                If String.Equals(extension, ".ibbook", StringComparison.OrdinalIgnoreCase) Then
                    ProjectionDrawingSettings.RequireCanonicalRuntimeViews(page.Settings)
                Else
                    ProjectionDrawingSettings.RequireSupportedNormalExtraViews(page.Settings)
                End If
            Next

            book.ApplyDefinition(definition)
            ' The opened definition becomes the baseline, so a freshly opened book counts as
            ' unchanged.
            baseline = definition
            currentPath = path
            editorPending = False
            ' Assumes the loaded book has at least one page; an empty one throws into the Catch
            ' after the session was already updated.
            ReloadPageList(definition.Pages(0).Id)
            SetStatus("Комплект открыт. Обновите листы из модели.", False)
            Return True
        Catch ex As Exception
            SetStatus(ex.Message, True)
            Return False
        End Try
    End Function

    Private Function SaveBook() As Boolean
        If Not EnsureEditorApplied() Then Return False
        Dim pages = book.CaptureDefinition().Pages
        ' The annotation-free .ibbook format is offered only when every page uses legacy view
        ' defaults and default annotations; .ibwork is always offered.
        Dim allLegacy = pages.All(Function(page) page.Settings.UsesLegacyViewDefaults AndAlso page.Annotations.IsDefault)
        Using dialog As New SaveFileDialog() With {
            .Filter = If(allLegacy,
                         "Рабочий комплект (*.ibwork)|*.ibwork|Комплект без аннотаций (*.ibbook)|*.ibbook",
                         "Рабочий комплект (*.ibwork)|*.ibwork"),
            .DefaultExt = "ibwork",
            .AddExtension = True,
            .FileName = If(String.IsNullOrWhiteSpace(currentPath), "bridge-working-drawings.ibwork", Path.GetFileNameWithoutExtension(currentPath) & ".ibwork")}
            If Not String.IsNullOrWhiteSpace(currentPath) Then dialog.InitialDirectory = Path.GetDirectoryName(currentPath)
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return False
            Return SaveBookPath(dialog.FileName)
        End Using
    End Function

    Friend Function SaveBookPath(path As String) As Boolean
        Try
            ' Captured once, so the baseline below is exactly the definition that was written.
            Dim definition = book.CaptureDefinition()
            Dim extension = System.IO.Path.GetExtension(path)
            If String.Equals(extension, ".ibwork", StringComparison.OrdinalIgnoreCase) Then
                WorkingDrawingDocumentFileStore.Save(path, definition)
            ElseIf String.Equals(extension, ".ibbook", StringComparison.OrdinalIgnoreCase) Then
                WorkingDrawingBookFileStore.Save(path, definition)
            Else
                ' The extension alone decides the format; anything other than .ibwork or .ibbook
                ' is refused before any file is written.
                Throw New InvalidDataException("Поддерживаются только файлы .ibwork и .ibbook.")
            End If
            baseline = definition
            currentPath = path
            SetStatus("Комплект сохранён.", False)
            UpdateState()
            Return True
        Catch ex As Exception
            SetStatus(ex.Message, True)
            Return False
        End Try
    End Function

    Private Sub ExportPdf()
        ' The three exports share ExportSnapshot and differ only in filter, extension, default
        ' name and exporter.
        ExportSnapshot(
            "Многостраничный PDF (*.pdf)|*.pdf",
            "pdf",
            "bridge-working-drawings.pdf",
            Sub(path, snapshot) WorkingDrawingPdfExporter.Export(path, snapshot))
    End Sub

    Private Sub ExportDwg()
        ExportSnapshot(
            "Чертёж DWG (*.dwg)|*.dwg",
            "dwg",
            "bridge-working-drawings.dwg",
            Sub(path, snapshot) WorkingDrawingDwgExporter.Export(path, snapshot))
    End Sub

    Private Sub ExportDxf()
        ExportSnapshot(
            "Чертёж DXF (*.dxf)|*.dxf",
            "dxf",
            "bridge-working-drawings.dxf",
            Sub(path, snapshot) WorkingDrawingDxfExporter.Export(path, snapshot))
    End Sub

    Private Sub ExportSnapshot(filter As String, extensionValue As String, fileName As String,
                               exportAction As Action(Of String, WorkingDrawingBookPublishSnapshot))
        ' Export needs applied edits and a session able to export; the buttons are also disabled
        ' by UpdateState, but this covers calls between polls.
        If editorPending OrElse Not book.CanExport Then
            SetStatus("Экспорт недоступен: примените параметры и обновите все листы.", True)
            Return
        End If
        Using dialog As New SaveFileDialog() With {.Filter = filter, .DefaultExt = extensionValue, .AddExtension = True, .FileName = fileName}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                ' The snapshot is disposed as soon as the exporter returns or throws.
                Using snapshot = book.CaptureExportSnapshot()
                    exportAction(dialog.FileName, snapshot)
                End Using
                SetStatus(extensionValue.ToUpperInvariant() & " экспортирован.", False)
            Catch ex As Exception
                SetStatus(ex.Message, True)
            End Try
        End Using
    End Sub

    Private Function CaptureMetadata() As SheetTitleMetadata
        ' Arguments are positional, so their order must match the SheetTitleMetadata constructor.
        Return New SheetTitleMetadata(
            metadataInputs("projectName").Text,
            metadataInputs("objectName").Text,
            metadataInputs("stage").Text,
            metadataInputs("developedBy").Text,
            metadataInputs("checkedBy").Text,
            metadataInputs("normControl").Text,
            metadataInputs("approvedBy").Text,
            metadataInputs("dateText").Text,
            metadataInputs("inventoryNumber").Text)
    End Function

    Private Shared Function WithScaleAndViews(settings As ProjectionDrawingSettings,
                                              scale As Double,
                                              views As IEnumerable(Of ProjectionViewSettings)) As ProjectionDrawingSettings
        ' Copies all thirteen settings values, replacing scale and views; WithStyle and
        ' WithTitleFields copy the same list, so a new settings property has to be added to all
        ' three.
        Return New ProjectionDrawingSettings(
            settings.Scope,
            settings.Kind,
            settings.SelectionMode,
            settings.References,
            scale,
            settings.Origin,
            settings.ShowHiddenLines,
            settings.Style,
            settings.TitleFields,
            settings.PlanAnnotationOptions,
            views,
            settings.HiddenPlanCategoryKeys,
            settings.PlanCategoryStyles)
    End Function

    Private Shared Function WithScale(settings As ProjectionDrawingSettings, scale As Double) As ProjectionDrawingSettings
        Return WithScaleAndViews(settings, scale, settings.Views)
    End Function

    Private Shared Function HasLinkTransition(
        currentViews As IEnumerable(Of ProjectionViewSettings),
        candidateViews As IEnumerable(Of ProjectionViewSettings)) As Boolean
        ' ToDictionary throws if the current views contain a repeated ViewId.
        Dim current = currentViews.ToDictionary(
            Function(item) item.ViewId, StringComparer.Ordinal)
        ' True when a view present in both lists has its LinkedToFront flag changed, e.g. a left
        ' view going from linked to unlinked; views only in the candidate list are ignored.
        Return candidateViews.Any(Function(candidate)
                                      Dim previous As ProjectionViewSettings = Nothing
                                      Return current.TryGetValue(candidate.ViewId, previous) AndAlso
                                             Not previous.LinkedToFront = candidate.LinkedToFront
                                  End Function)
    End Function

    Private Shared Function WithStyle(settings As ProjectionDrawingSettings, style As CubeDrawingStyle) As ProjectionDrawingSettings
        Return New ProjectionDrawingSettings(
            settings.Scope,
            settings.Kind,
            settings.SelectionMode,
            settings.References,
            settings.ScaleDenominator,
            settings.Origin,
            settings.ShowHiddenLines,
            style,
            settings.TitleFields,
            settings.PlanAnnotationOptions,
            settings.Views,
            settings.HiddenPlanCategoryKeys,
            settings.PlanCategoryStyles)
    End Function

    Private Shared Function WithTitleFields(settings As ProjectionDrawingSettings,
                                            titleFields As CubeDrawingTitleFields) As ProjectionDrawingSettings
        Return New ProjectionDrawingSettings(
            settings.Scope,
            settings.Kind,
            settings.SelectionMode,
            settings.References,
            settings.ScaleDenominator,
            settings.Origin,
            settings.ShowHiddenLines,
            settings.Style,
            titleFields,
            settings.PlanAnnotationOptions,
            settings.Views,
            settings.HiddenPlanCategoryKeys,
            settings.PlanCategoryStyles)
    End Function

    Private Function EnsureEditorApplied() As Boolean
        ' Pending edits block the action and tell the user to apply them first.
        If editorPending Then
            SetStatus("Сначала примените параметры выбранного листа.", True)
            Return False
        End If
        Return True
    End Function

    Private Function HasUnsavedChanges() As Boolean
        ' Unapplied edits count as unsaved even though the session has not seen them; a missing
        ' baseline also counts as changed.
        Return editorPending OrElse baseline Is Nothing OrElse Not baseline.SemanticallyEquals(book.CaptureDefinition())
    End Function

    Private Function ConfirmDiscardOrSave(actionCaption As String) As Boolean
        If Not HasUnsavedChanges() Then Return True
        ' The extra line appears only with pending edits, because SaveBook refuses in that state,
        ' so choosing Yes then returns False and the action is abandoned.
        Select Case MessageBox.Show(Me,
                                    "Сохранить изменения перед " & actionCaption & "?" & If(editorPending, Environment.NewLine & Environment.NewLine & "Сначала примените параметры выбранного листа.", String.Empty),
                                    "Комплект чертежей",
                                    MessageBoxButtons.YesNoCancel,
                                    MessageBoxIcon.Question)
            Case DialogResult.Yes
                Return SaveBook()
            Case DialogResult.No
                Return True
            ' Cancel or closing the message box keeps the user where they are.
            Case Else
                Return False
        End Select
    End Function

    Private Sub ConfirmClosing(sender As Object, e As FormClosingEventArgs)
        ' Already confirmed for this close, so no second prompt.
        If allowClose Then Return
        ' A failed or refused save also cancels the close, so work is not lost.
        If Not ConfirmDiscardOrSave("закрытием") Then
            e.Cancel = True
            Return
        End If
        allowClose = True
    End Sub

    Private Sub PollState(sender As Object, e As EventArgs)
        ' Each tick refreshes buttons, the status and the quality line, then repaints the preview.
        UpdateState()
        preview.Invalidate()
    End Sub

    Private Sub UpdateState()
        ' Saving only needs applied edits; exporting also needs a buildable book, and DWG and DXF
        ' additionally need their exporter to be available.
        Dim canSave = Not editorPending AndAlso book.CanExport
        saveButton.Enabled = Not editorPending
        pdfButton.Enabled = canSave
        dwgButton.Enabled = canSave AndAlso WorkingDrawingDwgExporter.IsAvailable
        dxfButton.Enabled = canSave AndAlso WorkingDrawingDxfExporter.IsAvailable
        ' While the source updates, this status overwrites any other message on every poll.
        If book.IsSourceUpdating Then SetStatus("Исходная модель обновляется; комплект временно заблокирован.", True)
        Dim index = pageList.SelectedIndex
        ' The index is checked against the session, which may briefly differ from the list.
        If index >= 0 AndAlso index < book.Pages.Count Then UpdateQuality(book.Pages(index))
    End Sub

    Private Sub UpdateQuality(page As WorkingDrawingBookPageState)
        ' Build state is checked first and staleness second; only a current build shows its notes.
        If Not page.IsBuilt Then
            qualityLabel.Text = "Лист ещё не построен."
            Return
        End If
        If page.IsStale Then
            qualityLabel.Text = "Лист устарел: обновите комплект."
            Return
        End If
        ' Document warnings and quality notes are merged, blanks dropped and ordinal duplicates
        ' removed, keeping first-seen order.
        Dim notes = page.Document.Warnings.Concat(page.QualityNotes).Where(Function(note) Not String.IsNullOrWhiteSpace(note)).Distinct(StringComparer.Ordinal).ToList()
        If notes.Count = 0 Then
            qualityLabel.Text = "Замечаний к листу нет."
            Return
        End If
        Dim firstNote = notes(0)
        ' A note over 180 characters is cut to its first 177 plus an ellipsis, 178 characters in
        ' all.
        If firstNote.Length > 180 Then firstNote = firstNote.Substring(0, 177) & "…"
        ' Only the first note is shown, with a count of the rest; three notes show the first
        ' followed by "  (ещё 2)".
        qualityLabel.Text = firstNote & If(notes.Count > 1, "  (ещё " & (notes.Count - 1).ToString() & ")", String.Empty)
    End Sub

    Private Function CurrentPageIndex() As Integer
        ' Falls back to the first page when the preview has no page or its id is no longer in the
        ' book.
        If preview.PageId Is Nothing Then Return 0
        For index = 0 To book.Pages.Count - 1
            If String.Equals(book.Pages(index).Definition.Id, preview.PageId, StringComparison.Ordinal) Then Return index
        Next
        Return 0
    End Function

    Private Sub SetStatus(message As String, isError As Boolean)
        ' A null message clears the label; errors are shown in dark red, everything else in the
        ' muted colour.
        statusLabel.Text = If(message, String.Empty)
        statusLabel.ForeColor = If(isError, Color.DarkRed, BridgeModernDialogStyle.MutedTextColor)
    End Sub

    Private Function ActionButton(text As String, action As Action, primary As Boolean, width As Integer) As Button
        ' Every action button has the same height and margins; only text, width and the primary
        ' styling vary.
        Dim button As New Button() With {.Text = text, .Width = width, .Height = 34, .Margin = New Padding(0, 0, 7, 5)}
        modernStyle.ConfigureButton(button, primary)
        ' The handler discards sender and event args and just invokes the supplied action.
        AddHandler button.Click, Sub(sender, e) action.Invoke()
        Return button
    End Function

    Private Shared Function SectionLabel(text As String) As Label
        Return New Label() With {.Text = text, .AutoSize = True, .Font = New Font("Segoe UI Semibold", 10.0!, FontStyle.Bold), .Padding = New Padding(0, 0, 0, 8)}
    End Function

    Private Sub ConfigureCombo(Of T)(combo As ComboBox, values As IEnumerable(Of T))
        modernStyle.ConfigureCombo(combo, False)
        For Each value In values
            ' Each entry keeps the typed value and its caption, so selection works by value
            ' whatever the caption says.
            combo.Items.Add(New EnumItem(Of T)(value, EnumCaption(value)))
        Next
    End Sub

    Private Shared Function EnumCaption(Of T)(value As T) As String
        ' The SheetFormatKind value whose integer is 5 gets a fixed caption; other format kinds
        ' fall through to ToString.
        If GetType(T) Is GetType(SheetFormatKind) AndAlso CInt(CObj(value)) = 5 Then
            Return "Дополнительный формат A4"
        ElseIf GetType(T) Is GetType(SheetOrientation) Then
            ' Orientation value 0 gets the first caption and any other value the second.
            Return If(CInt(CObj(value)) = 0, "Книжная", "Альбомная")
        ElseIf GetType(T) Is GetType(SheetTitleProfile) Then
            Select Case CType(CObj(value), SheetTitleProfile)
                Case SheetTitleProfile.Legacy
                    Return "Legacy A3"
                Case SheetTitleProfile.Spds
                    Return "СПДС (базовый)"
                Case SheetTitleProfile.Eskd
                    Return "ЕСКД (базовый)"
            End Select
        End If
        ' Values with no caption case above are shown by their enum name.
        Return value.ToString()
    End Function

    ''' <summary>
    ''' Selects the entry whose value equals the argument; a value absent from the combo throws
    ''' instead of leaving the old selection in place.
    ''' </summary>
    Private Shared Sub SelectEnum(Of T)(combo As ComboBox, value As T)
        For index = 0 To combo.Items.Count - 1
            Dim item = TryCast(combo.Items(index), EnumItem(Of T))
            If item IsNot Nothing AndAlso EqualityComparer(Of T).Default.Equals(item.Value, value) Then
                combo.SelectedIndex = index
                Return
            End If
        Next
        Throw New InvalidOperationException("Значение списка не найдено.")
    End Sub

    Private Shared Function SelectedEnum(Of T)(combo As ComboBox) As T
        ' Throws when nothing is selected or the item is of another type, so callers never get a
        ' default enum value silently.
        Dim item = TryCast(combo.SelectedItem, EnumItem(Of T))
        If item Is Nothing Then Throw New InvalidOperationException("Выберите значение из списка.")
        Return item.Value
    End Function

    Private Function DecimalForInput(value As Double) As Decimal
        ' NaN, infinities and values outside the spinner's range are refused, since assigning them
        ' to NumericUpDown.Value would fail or be meaningless.
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) OrElse
           value < Convert.ToDouble(scaleInput.Minimum) OrElse
           value > Convert.ToDouble(scaleInput.Maximum) Then
            Throw New InvalidOperationException("Масштаб листа не помещается в допустимый диапазон редактора.")
        End If
        Return CDec(value)
    End Function

    ''' <summary>
    ''' List entry pairing a 1-based position with a page definition; the list box displays its
    ''' ToString, e.g. "2. План моста".
    ''' </summary>
    Private NotInheritable Class PageItem
        Friend Sub New(number As Integer, definition As WorkingDrawingPageDefinition)
            Me.Number = number
            Me.Definition = definition
        End Sub

        Friend ReadOnly Property Number As Integer
        Friend ReadOnly Property Definition As WorkingDrawingPageDefinition

        Public Overrides Function ToString() As String
            Return Number.ToString() & ". " & Definition.Name
        End Function
    End Class

    ''' <summary>
    ''' Combo entry pairing a typed enum value with its display caption; the combo shows the caption
    ''' through ToString.
    ''' </summary>
    Private NotInheritable Class EnumItem(Of T)
        Friend Sub New(value As T, caption As String)
            Me.Value = value
            Me.Caption = caption
        End Sub
        Friend ReadOnly Property Value As T
        Friend ReadOnly Property Caption As String
        Public Overrides Function ToString() As String
            Return Caption
        End Function
    End Class
End Class
