' Edits a drawing style and its title-block fields while showing a live preview sheet. Each edit
' re-reads every control into a new candidate style and title pair, builds a SheetDocument from
' them and repaints the preview. SelectedStyle and SelectedTitleFields return that candidate. The
' document comes either from a factory the caller supplies or, when the dialog is built from a
' snapshot, from a copy of that snapshot with the candidate style and title swapped in and
' rendered by CubeSheetRenderer. The dialog owns the preview document and disposes the old one
' whenever it replaces it.
Imports System.Globalization
Imports DalvaTec.DrawingCore

''' <summary>
''' Диалог оформления чертежа. Все настройки пересчитываются в SheetDocument, а
''' CubeSheetRenderer показывает итоговый лист в предпросмотре.
''' </summary>
Partial Public NotInheritable Class CubeDrawingStyleDialog

    ''' <summary>
    ''' Combo item that pairs the shown title with a style font key. ToString supplies the text the
    ''' combo displays, and SyncControls and SelectedFontKey match items by Key.
    ''' </summary>
    Private NotInheritable Class FontChoice
        Public Sub New(choiceTitle As String, choiceKey As String)
            Title = choiceTitle
            Key = choiceKey
        End Sub

        Public ReadOnly Title As String
        Public ReadOnly Key As String

        Public Overrides Function ToString() As String
            Return Title
        End Function
    End Class

    ''' <summary>
    ''' Set only by the snapshot constructor. BuildPreviewDocument reads it only when
    ''' _previewFactory is Nothing, so exactly one of the two is set.
    ''' </summary>
    Private ReadOnly _source As CubeDrawingSnapshot
    Private ReadOnly _previewFactory As Func(Of CubeDrawingStyle, CubeDrawingTitleFields, SheetDocument)
    Private ReadOnly _renderer As New CubeSheetRenderer()
    Private ReadOnly _modernStyle As New BridgeModernDialogStyle()
    ''' <summary>
    ''' Numeric editors by key. AddNumber fills this map, and SetNumber and Number look editors up
    ''' by the same literal keys, so a key with no editor raises KeyNotFoundException.
    ''' </summary>
    Private ReadOnly _values As New Dictionary(Of String, TextBox)(StringComparer.Ordinal)
    Private _candidateStyle As CubeDrawingStyle
    Private _candidateTitle As CubeDrawingTitleFields
    ''' <summary>
    ''' True while SyncControls writes to the controls, so EditorChanged ignores the change events
    ''' those writes raise.
    ''' </summary>
    Private _syncing As Boolean
    ''' <summary>
    ''' The preview document currently shown. It is owned by this dialog and disposed when replaced.
    ''' </summary>
    Private _document As SheetDocument

    ''' <summary>
    ''' Starts from the snapshot's style and title. With no factory set, every preview is built from
    ''' a copy of this snapshot.
    ''' </summary>
    Public Sub New(source As CubeDrawingSnapshot)
        If source Is Nothing Then Throw New ArgumentNullException(NameOf(source))
        _source = source
        _candidateStyle = source.Style
        _candidateTitle = source.TitleFields
        Text = "Оформление чертежа"
        _modernStyle.ConfigureForm(Me, New Size(1200, 820), New Size(980, 720))
        StartPosition = FormStartPosition.CenterParent
        ' Order matters: the controls must exist before SyncControls fills them, and they must
        ' hold values before the first preview is built.
        BuildInterface()
        SyncControls()
        RefreshPreview()
    End Sub

    ''' <summary>
    ''' Preview sheets come from previewFactory instead of a snapshot, and _source stays Nothing.
    ''' </summary>
    Public Sub New(
        style As CubeDrawingStyle,
        titleFields As CubeDrawingTitleFields,
        previewFactory As Func(Of CubeDrawingStyle, CubeDrawingTitleFields, SheetDocument))
        If style Is Nothing Then Throw New ArgumentNullException(NameOf(style))
        If titleFields Is Nothing Then Throw New ArgumentNullException(NameOf(titleFields))
        If previewFactory Is Nothing Then Throw New ArgumentNullException(NameOf(previewFactory))

        _previewFactory = previewFactory
        _candidateStyle = style
        _candidateTitle = titleFields
        Text = "Оформление чертежа"
        _modernStyle.ConfigureForm(Me, New Size(1200, 820), New Size(980, 720))
        StartPosition = FormStartPosition.CenterParent
        BuildInterface()
        SyncControls()
        RefreshPreview()
    End Sub

    ''' <summary>
    ''' The last candidate read without error from the editors. It updates on every valid edit, not
    ''' only when Apply succeeds.
    ''' </summary>
    Public ReadOnly Property SelectedStyle As CubeDrawingStyle
        Get
            Return _candidateStyle
        End Get
    End Property

    Public ReadOnly Property SelectedTitleFields As CubeDrawingTitleFields
        Get
            Return _candidateTitle
        End Get
    End Property

    Private Sub BuildInterface()
        _modernStyle.ConfigureCombo(_font, False)

        Dim tabs As New TabControl() With {
            .Dock = DockStyle.Fill,
            .Margin = Padding.Empty
        }
        Dim styleTab As New TabPage("Стиль") With {.AutoScroll = True, .BackColor = BridgeModernDialogStyle.CardColor}
        Dim titleTab As New TabPage("Основная надпись") With {.AutoScroll = True, .BackColor = BridgeModernDialogStyle.CardColor}

        Dim styleTable = EditorTable()
        AddRow(styleTable, "Название стиля", _name)
        ' SyncControls finds the selected item by searching these choices for the style's FontKey.
        _font.Items.Add(New FontChoice("ГОСТ, наклонный", "gost-common-italic"))
        _font.Items.Add(New FontChoice("ГОСТ, прямой", "gost-common"))
        AddRow(styleTable, "Шрифт", _font)
        ' Each key registered here must match the keys read in SyncControls and ReadCandidate.
        AddNumber(styleTable, "visible", "Основная линия, мм")
        AddNumber(styleTable, "thin", "Тонкая линия, мм")
        AddNumber(styleTable, "dash", "Штрих скрытой линии, мм")
        AddNumber(styleTable, "gap", "Пробел скрытой линии, мм")
        AddNumber(styleTable, "dimensionText", "Текст размеров, мм")
        AddNumber(styleTable, "noteText", "Текст примечаний, мм")
        AddNumber(styleTable, "smallText", "Мелкий текст штампа, мм")
        AddNumber(styleTable, "titleText", "Заголовок штампа, мм")
        AddNumber(styleTable, "arrowLength", "Длина стрелки, мм")
        AddNumber(styleTable, "arrowHalfWidth", "Полуширина стрелки, мм")
        AddNumber(styleTable, "horizontalOffset", "Отступ горизонтального размера, мм")
        AddNumber(styleTable, "verticalOffset", "Отступ вертикального размера, мм")
        AddNumber(styleTable, "textGap", "Зазор текста размера, мм")
        styleTab.Controls.Add(styleTable)

        Dim titleTable = EditorTable()
        AddRow(titleTable, "Обозначение", _designation)
        AddRow(titleTable, "Наименование чертежа", _drawingName)
        AddRow(titleTable, "Материал", _material)
        AddRow(titleTable, "Организация", _organization)
        titleTab.Controls.Add(titleTable)

        tabs.TabPages.Add(styleTab)
        tabs.TabPages.Add(titleTab)

        _preview.Dock = DockStyle.Fill
        _preview.BackColor = BridgeModernDialogStyle.CanvasColor
        AddHandler _preview.Paint, AddressOf PaintPreview

        Dim previewHost As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .BackColor = BridgeModernDialogStyle.CanvasColor,
            .ColumnCount = 2,
            .RowCount = 1,
            .Padding = New Padding(18, 16, 18, 14)
        }
        ' The editors get a fixed 500-pixel column, and the preview takes all the remaining width.
        previewHost.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 500.0F))
        previewHost.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        previewHost.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        Dim styleCard = _modernStyle.CreateCard(10)
        styleCard.Margin = New Padding(0, 0, 12, 0)
        Dim styleBody As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2
        }
        styleBody.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        ' A fixed 46-pixel strip under the tabs holds the load and save buttons.
        styleBody.RowStyles.Add(New RowStyle(SizeType.Absolute, 46.0F))
        styleBody.Controls.Add(tabs, 0, 0)
        Dim styleActions As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .Margin = Padding.Empty,
            .Padding = New Padding(0, 6, 0, 0)
        }
        styleActions.Controls.Add(ActionButton("Загрузить стиль…", AddressOf LoadStyle))
        styleActions.Controls.Add(ActionButton("Сохранить стиль…", AddressOf SaveStyle))
        styleBody.Controls.Add(styleActions, 0, 1)
        styleCard.Controls.Add(styleBody)
        previewHost.Controls.Add(styleCard, 0, 0)

        Dim previewCard = _modernStyle.CreateCard(10)
        Dim previewBody As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3
        }
        previewBody.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        previewBody.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        previewBody.RowStyles.Add(New RowStyle(SizeType.Absolute, 58.0F))
        previewBody.Controls.Add(New Label() With {
            .Text = "Предварительный просмотр оформления",
            .Dock = DockStyle.Fill,
            .Font = _modernStyle.BoldFont,
            .ForeColor = BridgeModernDialogStyle.TextColor,
            .TextAlign = ContentAlignment.MiddleLeft
        }, 0, 0)
        previewBody.Controls.Add(_preview, 0, 1)
        _status.Dock = DockStyle.Fill
        _status.Padding = New Padding(8, 6, 8, 4)
        _status.TextAlign = ContentAlignment.MiddleLeft
        previewBody.Controls.Add(_status, 0, 2)
        previewCard.Controls.Add(previewBody)
        previewHost.Controls.Add(previewCard, 1, 0)

        ' Apply closes the dialog with OK only if AcceptChanges reads the controls and builds a
        ' document without an exception.
        Dim footer = _modernStyle.CreateFooter("Применить", Sub(sender, e) AcceptChanges(), Me, True)

        Controls.Add(_modernStyle.CreateRoot(
            _modernStyle.CreateHeader("Оформление чертежа", "Настройте линии, шрифты, размеры и поля основной надписи."),
            previewHost,
            footer))

        ' Handlers are attached only after every control is built. The numeric editors get theirs
        ' in AddNumber.
        AddHandler _name.TextChanged, AddressOf EditorChanged
        AddHandler _font.SelectedIndexChanged, AddressOf EditorChanged
        AddHandler _designation.TextChanged, AddressOf EditorChanged
        AddHandler _drawingName.TextChanged, AddressOf EditorChanged
        AddHandler _material.TextChanged, AddressOf EditorChanged
        AddHandler _organization.TextChanged, AddressOf EditorChanged
    End Sub

    Private Shared Function EditorTable() As TableLayoutPanel
        Dim table As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .ColumnCount = 2,
            .Padding = New Padding(10)
        }
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 270.0F))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        Return table
    End Function

    ''' <summary>
    ''' Dictionary.Add throws on a repeated key, so each key can be registered only once.
    ''' </summary>
    Private Sub AddNumber(table As TableLayoutPanel, key As String, title As String)
        Dim editor As New TextBox() With {.Dock = DockStyle.Fill}
        _values.Add(key, editor)
        AddRow(table, title, editor)
        AddHandler editor.TextChanged, AddressOf EditorChanged
    End Sub

    Private Shared Sub AddRow(table As TableLayoutPanel, title As String, editor As Control)
        ' The new row goes at the table's current RowCount. On an empty table the first call uses
        ' row 0 and leaves RowCount at 1, and the next call uses row 1.
        Dim rowIndex = table.RowCount
        table.RowCount += 1
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 36.0F))
        table.Controls.Add(New Label() With {
            .Text = title,
            .Dock = DockStyle.Fill,
            .ForeColor = BridgeModernDialogStyle.TextColor,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Margin = New Padding(0, 2, 8, 2)
        }, 0, rowIndex)
        editor.Margin = New Padding(0, 5, 0, 5)
        editor.Dock = DockStyle.Fill
        table.Controls.Add(editor, 1, rowIndex)
    End Sub

    Private Function ActionButton(title As String, action As Action) As Button
        Dim newButton As New Button() With {
            .Text = title,
            .AutoSize = True,
            .Height = 34,
            .Margin = New Padding(0, 2, 8, 2)
        }
        _modernStyle.ConfigureButton(newButton, False)
        ' The click handler ignores sender and event args and just runs the parameterless action.
        AddHandler newButton.Click, Sub(sender, e) action()
        Return newButton
    End Function

    ''' <summary>
    ''' Copies the candidate into every control. Without the _syncing guard, each assignment would
    ''' fire EditorChanged, which would read half-updated controls and rebuild the preview once per
    ''' field.
    ''' </summary>
    Private Sub SyncControls()
        _syncing = True
        Try
            _name.Text = _candidateStyle.Name
            ' If no choice has the candidate's FontKey, the previous selection stays. With nothing
            ' selected at all, SelectedFontKey throws on the next read.
            For i = 0 To _font.Items.Count - 1
                If CType(_font.Items(i), FontChoice).Key = _candidateStyle.FontKey Then
                    _font.SelectedIndex = i
                    Exit For
                End If
            Next
            SetNumber("visible", _candidateStyle.VisibleLineWidthMm)
            SetNumber("thin", _candidateStyle.ThinLineWidthMm)
            SetNumber("dash", _candidateStyle.HiddenDashLengthMm)
            SetNumber("gap", _candidateStyle.HiddenGapLengthMm)
            SetNumber("dimensionText", _candidateStyle.DimensionTextHeightMm)
            SetNumber("noteText", _candidateStyle.NoteTextHeightMm)
            SetNumber("smallText", _candidateStyle.SmallTextHeightMm)
            SetNumber("titleText", _candidateStyle.TitleTextHeightMm)
            SetNumber("arrowLength", _candidateStyle.ArrowLengthMm)
            SetNumber("arrowHalfWidth", _candidateStyle.ArrowHalfWidthMm)
            SetNumber("horizontalOffset", _candidateStyle.HorizontalDimensionOffsetMm)
            SetNumber("verticalOffset", _candidateStyle.VerticalDimensionOffsetMm)
            SetNumber("textGap", _candidateStyle.TextGapMm)
            _designation.Text = _candidateTitle.Designation
            _drawingName.Text = _candidateTitle.DrawingName
            _material.Text = _candidateTitle.Material
            _organization.Text = _candidateTitle.Organization
        Finally
            ' Runs in Finally, so the guard is cleared even if a control setter throws.
            _syncing = False
        End Try
    End Sub

    Private Sub SetNumber(key As String, value As Double)
        ' The "R" format with the invariant culture gives a round-trip string with '.' as the
        ' decimal separator. For example, 0.7 shows as "0.7", which Number reads back through its
        ' invariant fallback.
        _values(key).Text = value.ToString("R", CultureInfo.InvariantCulture)
    End Sub

    ''' <summary>
    ''' Any read or build error goes to the status label in red. The previous preview stays on
    ''' screen because RefreshPreview swaps documents only after a build succeeds.
    ''' </summary>
    Private Sub EditorChanged(sender As Object, e As EventArgs)
        If _syncing Then Return
        Try
            ReadCandidate()
            RefreshPreview()
        Catch ex As Exception
            _status.ForeColor = Color.DarkRed
            _status.Text = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' All Number calls run before the style constructor does, so a bad number leaves
    ''' _candidateStyle unchanged. The title fields take free text and are read after the style.
    ''' </summary>
    Private Sub ReadCandidate()
        _candidateStyle = New CubeDrawingStyle(
            _name.Text,
            SelectedFontKey(),
            Number("visible"), Number("thin"), Number("dash"), Number("gap"),
            Number("dimensionText"), Number("noteText"), Number("smallText"), Number("titleText"),
            Number("arrowLength"), Number("arrowHalfWidth"),
            Number("horizontalOffset"), Number("verticalOffset"), Number("textGap"))
        _candidateTitle = New CubeDrawingTitleFields(
            _designation.Text,
            _drawingName.Text,
            _material.Text,
            _organization.Text)
    End Sub

    ''' <summary>
    ''' Tries the current culture first and the invariant culture second. Under a culture that uses
    ''' a comma for decimals, "0,7" parses on the first try and "0.7" on the second. Empty text, or
    ''' text that matches neither culture, throws ArgumentException with the message shown to the
    ''' user.
    ''' </summary>
    Private Function Number(key As String) As Double
        Dim value As Double
        Dim input = _values(key).Text
        If Not Double.TryParse(input, NumberStyles.Float, CultureInfo.CurrentCulture, value) AndAlso
           Not Double.TryParse(input, NumberStyles.Float, CultureInfo.InvariantCulture, value) Then
            Throw New ArgumentException("Введите числовое значение для всех параметров оформления.")
        End If
        Return value
    End Function

    Private Function SelectedFontKey() As String
        Dim choice = TryCast(_font.SelectedItem, FontChoice)
        ' With no item selected, or with an item that is not a FontChoice, the candidate cannot be
        ' built, so this throws and the message appears in the status label.
        If choice Is Nothing Then Throw New ArgumentException("Выберите шрифт оформления.")
        Return choice.Key
    End Function

    ''' <summary>
    ''' Builds the new document before touching _document, so a build that throws leaves the old one
    ''' in place. The old document is disposed only after the swap. A document that is not valid is
    ''' still shown, and its warnings are joined by spaces into the status text.
    ''' </summary>
    Private Sub RefreshPreview()
        Dim document = BuildPreviewDocument()
        Dim previous = _document
        _document = document
        If previous IsNot Nothing Then previous.Dispose()
        _status.ForeColor = If(_document.IsValid, BridgeModernDialogStyle.MutedTextColor, Color.DarkRed)
        _status.Text = If(_document.IsValid,
                          "Предварительный просмотр. Стиль не заявляет полное соответствие стандарту.",
                          String.Join(" ", _document.Warnings))
        _preview.Invalidate()
    End Sub

    Private Sub PaintPreview(sender As Object, e As PaintEventArgs)
        ' Draws nothing until the first document exists. The sheet fills the whole client
        ' rectangle, and the remaining renderer arguments are fixed.
        If _document IsNot Nothing Then _renderer.Draw(e.Graphics, _document, _preview.ClientRectangle, True, 1.0F, 0.0F, 0.0F)
    End Sub

    ''' <summary>
    ''' Re-reads the controls and builds a document only to prove the candidate yields one, then
    ''' disposes it at once. Any exception keeps the dialog open and shows its message. A document
    ''' whose IsValid is false is still accepted.
    ''' </summary>
    Private Sub AcceptChanges()
        Try
            ReadCandidate()
            Using document = BuildPreviewDocument()
            End Using
            DialogResult = System.Windows.Forms.DialogResult.OK
        Catch ex As Exception
            _status.ForeColor = Color.DarkRed
            _status.Text = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' The factory path takes precedence. A factory that returns Nothing is turned into an
    ''' InvalidOperationException, so callers never receive a null document.
    ''' </summary>
    Private Function BuildPreviewDocument() As SheetDocument
        If _previewFactory IsNot Nothing Then
            Dim result = _previewFactory(_candidateStyle, _candidateTitle)
            If result Is Nothing Then
                Throw New InvalidOperationException("Фабрика предпросмотра не вернула документ.")
            End If
            Return result
        End If

        ' Creates a new snapshot that differs from _source only in its style and title. It carries
        ' over the model, both scales and the copied offsets.
        Dim candidate As New CubeDrawingSnapshot(_source.Model, _source.OrthoScale, _source.IsoScale, _source.CopyOffsets(),
                                                 _candidateStyle, _candidateTitle)
        Dim session As New CubeDrawingSession(candidate)
        Return _renderer.Build(session)
    End Function

    ''' <summary>
    ''' Replaces only the style, and the title fields keep their current candidate values.
    ''' Cancelling the file dialog changes nothing. If loading throws, the candidate is not
    ''' reassigned and the error appears in a message box. SyncControls raises no EditorChanged, so
    ''' RefreshPreview must be called here explicitly.
    ''' </summary>
    Private Sub LoadStyle()
        Using dialog As New OpenFileDialog()
            dialog.Filter = "Стиль чертежа (*.ibstyle)|*.ibstyle"
            dialog.CheckFileExists = True
            If dialog.ShowDialog(Me) <> System.Windows.Forms.DialogResult.OK Then Return
            Try
                _candidateStyle = CubeDrawingFileStore.LoadStyle(dialog.FileName)
                SyncControls()
                RefreshPreview()
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, "Оформление", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Reads the controls first so the file receives exactly what the editors show. An invalid
    ''' number or missing font shows an error before the save dialog opens.
    ''' </summary>
    Private Sub SaveStyle()
        Try
            ReadCandidate()
            Using dialog As New SaveFileDialog()
                dialog.Filter = "Стиль чертежа (*.ibstyle)|*.ibstyle"
                dialog.DefaultExt = "ibstyle"
                dialog.AddExtension = True
                dialog.FileName = "drawing-style.ibstyle"
                If dialog.ShowDialog(Me) <> System.Windows.Forms.DialogResult.OK Then Return
                CubeDrawingFileStore.SaveStyle(dialog.FileName, _candidateStyle)
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Оформление", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Sets both candidates directly, then fills the controls and rebuilds the preview in the same
    ''' order the constructors use.
    ''' </summary>
    Friend Sub SetCandidateForTesting(style As CubeDrawingStyle, titleFields As CubeDrawingTitleFields)
        _candidateStyle = style
        _candidateTitle = titleFields
        SyncControls()
        RefreshPreview()
    End Sub
End Class
