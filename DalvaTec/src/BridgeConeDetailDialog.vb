' Shows a preview of a set of 1 to 50 validated drawing sheets, one sheet at a time, and exports
' them to files. The constructor copies and checks the sheets. InitializeDialog then builds the
' layout and wires the handlers before BindPages fills the sheet selector. Selecting index 0
' raises PageChanged, which renders the first sheet. Each export button opens a save dialog and
' hands the write to RunExport, which shows either the saved file name or the error text in the
' status label. SVG exports only the current sheet, CSV exports the text given at construction,
' and DWG exports every sheet.
Imports System.Globalization
Imports System.Windows.Forms
Imports DalvaTec.DrawingCore

Public NotInheritable Partial Class BridgeConeDetailDialog
    Inherits Form

    Private ReadOnly modernStyle As New BridgeModernDialogStyle()
    Private ReadOnly renderer As New CubeSheetRenderer()
    ''' <summary>
    ''' Holds a new list built from the caller's sheets, so later changes to the caller's list do
    ''' not reach the dialog, although the sheet objects themselves are shared.
    ''' </summary>
    Private ReadOnly pages As List(Of SheetDocument)
    Private ReadOnly csvText As String
    Private ReadOnly suggestedBaseName As String

    Public Sub New(title As String, ownedPages As IReadOnlyList(Of SheetDocument), csv As String, suggestedName As String)
        If ownedPages Is Nothing Then Throw New ArgumentNullException(NameOf(ownedPages))
        ' Rejecting an empty set guarantees that BindPages can always select index 0.
        If ownedPages.Count = 0 OrElse ownedPages.Count > 50 Then Throw New ArgumentException("Комплект должен содержать от 1 до 50 листов.", NameOf(ownedPages))

        ' Validation runs over the copied list, so the null and validity checks apply to exactly
        ' the sheets the dialog keeps.
        pages = ownedPages.ToList()
        For Each page As SheetDocument In pages
            If page Is Nothing Then Throw New ArgumentException("Комплект содержит пустой лист.", NameOf(ownedPages))
            ' A single invalid sheet stops construction, and the message joins that sheet's
            ' warnings with spaces.
            If Not page.IsValid Then Throw New InvalidOperationException("Лист деталировки содержит ошибки: " & String.Join(" ", page.Warnings))
        Next

        ' A null csv becomes empty text, which leaves the CSV export button disabled.
        csvText = If(csv, String.Empty)
        suggestedBaseName = BridgeConeDetailFileExporter.SuggestedBaseName(suggestedName)
        ' InitializeDialog must run before BindPages, because it subscribes PageChanged; otherwise
        ' setting the first selection would draw nothing. A blank or whitespace title falls back
        ' to the default caption.
        InitializeDialog(If(String.IsNullOrWhiteSpace(title), "Чертёж и ведомость", title))
        BindPages()
    End Sub

    Private Sub InitializeDialog(title As String)
        Text = title
        modernStyle.ConfigureForm(Me, New Size(1420, 900), New Size(1100, 720))
        modernStyle.ConfigureCombo(pageSelector, False)
        AddHandler pageSelector.SelectedIndexChanged, AddressOf PageChanged

        Dim fitButton = New Button() With {.Name = "BridgeConeDetailFitButton", .Text = "Вписать лист", .Width = 120, .Height = 30}
        modernStyle.ConfigureButton(fitButton, False)
        AddHandler fitButton.Click, Sub() canvas.ZoomToFit()

        Dim toolbar = New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False, .Margin = Padding.Empty}
        toolbar.Controls.Add(New Label() With {.Text = "Лист:", .AutoSize = True, .Margin = New Padding(0, 7, 6, 0)})
        toolbar.Controls.Add(pageSelector)
        toolbar.Controls.Add(fitButton)

        Dim card = modernStyle.CreateCard(10)
        Dim content = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3}
        content.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        content.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        content.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        content.Controls.Add(toolbar, 0, 0)
        content.Controls.Add(canvas, 0, 1)
        content.Controls.Add(statusLabel, 0, 2)
        card.Controls.Add(content)

        ' With right-to-left flow, the first control added sits at the right edge, so the buttons
        ' read SVG, CSV, DWG, Close from left to right.
        Dim footer = New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .BackColor = BridgeModernDialogStyle.CardColor, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(20, 16, 20, 12), .Margin = Padding.Empty}
        Dim closeButton = New Button() With {.Name = "BridgeConeDetailCloseButton", .Text = "Закрыть", .Width = 110, .Height = 36, .DialogResult = DialogResult.OK}
        Dim dwgButton = New Button() With {.Name = "BridgeConeDetailDwgButton", .Text = "DWG · все листы…", .Width = 175, .Height = 36, .Enabled = BridgeConeDetailFileExporter.IsDwgAvailable}
        Dim csvButton = New Button() With {.Name = "BridgeConeDetailCsvButton", .Text = "CSV · вся ведомость…", .Width = 185, .Height = 36, .Enabled = csvText.Length > 0}
        Dim svgButton = New Button() With {.Name = "BridgeConeDetailSvgButton", .Text = "SVG · текущий лист…", .Width = 180, .Height = 36}
        modernStyle.ConfigureButton(closeButton, True)
        modernStyle.ConfigureButton(dwgButton, False)
        modernStyle.ConfigureButton(csvButton, False)
        modernStyle.ConfigureButton(svgButton, False)
        AddHandler svgButton.Click, AddressOf ExportSvg
        AddHandler csvButton.Click, AddressOf ExportCsv
        AddHandler dwgButton.Click, AddressOf ExportDwg
        footer.Controls.Add(closeButton)
        footer.Controls.Add(dwgButton)
        footer.Controls.Add(csvButton)
        footer.Controls.Add(svgButton)
        ' Using Close for both roles lets Enter and Esc each close the dialog with an OK result.
        AcceptButton = closeButton
        CancelButton = closeButton

        Controls.Add(modernStyle.CreateRoot(modernStyle.CreateHeader(title, "A3 · СПДС · предварительный просмотр фактической геометрии"), card, footer))
    End Sub

    Private Sub BindPages()
        pageSelector.Items.Clear()
        For i = 0 To pages.Count - 1
            ' For the second of three sheets the entry reads "Лист 2 из 3 · " followed by the
            ' sheet's drawing name. Numbers use the invariant culture.
            pageSelector.Items.Add("Лист " & (i + 1).ToString(CultureInfo.InvariantCulture) & " из " & pages.Count.ToString(CultureInfo.InvariantCulture) & " · " & pages(i).TitleFields.DrawingName)
        Next
        ' This assignment raises SelectedIndexChanged, so PageChanged draws the first sheet.
        pageSelector.SelectedIndex = 0
    End Sub

    Private Sub PageChanged(sender As Object, e As EventArgs)
        ' Ignores the -1 index reported while the selector has no selection.
        If pageSelector.SelectedIndex < 0 OrElse pageSelector.SelectedIndex >= pages.Count Then Return
        ' The canvas receives a clone, so the kept sheet instance is never handed to the canvas.
        canvas.SetDocument(renderer, CubeSheetRenderer.CloneDocument(pages(pageSelector.SelectedIndex)), Nothing)
        canvas.ZoomToFit()
        ' Any earlier export message is replaced here, while the label colour keeps its last
        ' value.
        statusLabel.Text = "Лист " & (pageSelector.SelectedIndex + 1).ToString(CultureInfo.InvariantCulture) & " из " & pages.Count.ToString(CultureInfo.InvariantCulture)
    End Sub

    Private Sub ExportSvg(sender As Object, e As EventArgs)
        If pageSelector.SelectedIndex < 0 Then Return
        ' With a base name "x" and the second sheet selected, the proposed file name is
        ' "x-sheet-2.svg".
        Using dialog = New SaveFileDialog() With {.Filter = "SVG (*.svg)|*.svg", .FileName = suggestedBaseName & "-sheet-" & (pageSelector.SelectedIndex + 1).ToString(CultureInfo.InvariantCulture) & ".svg"}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            ' The selected index is read when the export runs, immediately after the modal save
            ' dialog closes.
            RunExport(Sub() BridgeConeDetailFileExporter.ExportSvg(dialog.FileName, pages(pageSelector.SelectedIndex)), dialog.FileName)
        End Using
    End Sub

    Private Sub ExportCsv(sender As Object, e As EventArgs)
        Using dialog = New SaveFileDialog() With {.Filter = "CSV (*.csv)|*.csv", .FileName = suggestedBaseName & ".csv"}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            RunExport(Sub() BridgeConeDetailFileExporter.ExportCsv(dialog.FileName, csvText), dialog.FileName)
        End Using
    End Sub

    Private Sub ExportDwg(sender As Object, e As EventArgs)
        Using dialog = New SaveFileDialog() With {.Filter = "DWG (*.dwg)|*.dwg", .FileName = suggestedBaseName & ".dwg"}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            ' Every kept sheet goes into a single DWG file. The button is enabled only when
            ' IsDwgAvailable was true while the dialog was being built.
            RunExport(Sub() BridgeConeDetailFileExporter.ExportDwg(dialog.FileName, pages), dialog.FileName)
        End Using
    End Sub

    ''' <summary>
    ''' Catches any exception from the export so that a failed write shows its message in red
    ''' instead of leaving the dialog. Success shows only the file name, without the folder, in
    ''' green.
    ''' </summary>
    Private Sub RunExport(action As Action, path As String)
        Try
            action()
            statusLabel.ForeColor = Color.FromArgb(22, 101, 52)
            statusLabel.Text = "Сохранено: " & IO.Path.GetFileName(path)
        Catch ex As Exception
            statusLabel.ForeColor = Color.FromArgb(185, 28, 28)
            statusLabel.Text = ex.Message
        End Try
    End Sub
End Class
