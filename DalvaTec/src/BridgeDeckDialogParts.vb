' Dialog for clipping a bridge structure: the user picks a subobject and structure, starts
' selecting or drawing a clip contour, clears it, or applies. Every request to the command goes
' through PublishRequest. It saves a draft clone of the working parameters, the request kind and
' both selected ids, then closes the form with DialogResult.Retry, so the caller reads Request,
' DraftParameters and the requested ids. OK runs only after ValidateForBuild returns. Choice lists
' are loaded with bindingChoices raised, so the change handlers do not publish requests during
' binding. BridgeRotationTargetChoice is a read-only value holder whose shorter constructors fill
' defaults for the longest one.
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Диалог обрезки сооружения. Он остается модальным до вызова инструмента построения контура.
''' При выборе нового значения в карточке команда получает запрос, а параметры этого запроса возвращаются в форму.
''' </summary>
Partial Public Class BridgeDeckClipDialog

  ''' <summary>
  ''' The style object lives as long as the form and is disposed from the Disposed handler added in
  ''' InitializeDialog.
  ''' </summary>
  Private ReadOnly modernStyle As BridgeModernDialogStyle = New BridgeModernDialogStyle()
  ''' <summary>
  ''' Holds the result of Clone from the constructor; ClearContour changes this object, and
  ''' Parameters and PublishRequest clone it again.
  ''' </summary>
  Private workingParameters As BridgeDeckParameters
  ''' <summary>
  ''' True only while SetSubobjectChoices or SetStructureChoices assigns DataSource and
  ''' SelectedValue. Those assignments can raise SelectedValueChanged, which would otherwise publish
  ''' a switch request and close the dialog.
  ''' </summary>
  Private bindingChoices As Boolean
  Private dialogRequest As BridgeDeckDialogRequest
  ''' <summary>
  ''' Stays Nothing until PublishRequest runs.
  ''' </summary>
  Private draftValue As BridgeDeckParameters
  Private requestedSubobject As String = String.Empty
  Private requestedStructure As String = String.Empty

  ''' <summary>Создает диалог со стабильной копией текущих параметров структуры.</summary>
  Public Sub New(parameters As BridgeDeckParameters)
    ' workingParameters must be assigned before RefreshStatus, which reads its ClipContour.
    workingParameters = BridgeDeckParametersStore.Clone(parameters)
    InitializeDialog()
    RefreshStatus()
  End Sub

  ''' <summary>Возвращает изменения, подтвержденные OK.</summary>
  Public ReadOnly Property Parameters As BridgeDeckParameters
    Get
      ' Returns a new clone on each read and does not check DialogResult, so the caller decides
      ' whether the values count as confirmed.
      Return BridgeDeckParametersStore.Clone(workingParameters)
    End Get
  End Property

  ''' <summary>Показывает команде запрос, с которым закрыт диалог.</summary>
  Public ReadOnly Property Request As BridgeDeckDialogRequest
    Get
      ' Only PublishRequest assigns this; if the dialog closes through OK or cancel without a
      ' request, it keeps the enum's default value.
      Return dialogRequest
    End Get
  End Property

  ''' <summary>Содержит копию параметров, которые пользователь успел задать до выхода в Topomatic.</summary>
  Public ReadOnly Property DraftParameters As BridgeDeckParameters
    Get
      Return draftValue
    End Get
  End Property

  ''' <summary>Запоминает подобъект, выбранный в текущем запросе переключения.</summary>
  Public ReadOnly Property RequestedSubobjectId As String
    Get
      Return requestedSubobject
    End Get
  End Property

  ''' <summary>Запоминает сооружение, выбранное в текущем запросе переключения.</summary>
  Public ReadOnly Property RequestedStructureId As String
    Get
      Return requestedStructure
    End Get
  End Property

  ''' <summary>Загружает список подобъектов и устанавливает выбранный элемент без ответного запроса.</summary>
  Public Sub SetSubobjectChoices(choices As IEnumerable(Of BridgeDeckSubobjectChoice), selectedId As String)
    bindingChoices = True
    Try
      subobjectCombo.DisplayMember = NameOf(BridgeDeckSubobjectChoice.DisplayName)
      subobjectCombo.ValueMember = NameOf(BridgeDeckSubobjectChoice.Id)
      ' A Nothing list becomes an empty list, and ToList fixes the items at bind time.
      subobjectCombo.DataSource = (If(choices, Enumerable.Empty(Of BridgeDeckSubobjectChoice)())).ToList()
      subobjectCombo.SelectedValue = selectedId
    Finally
      ' The Finally block clears the flag even if binding throws, so later user changes still
      ' publish requests.
      bindingChoices = False
    End Try
  End Sub

  ''' <summary>Отделяет служебную опцию «Новое сооружение» от реальных строительных объектов.</summary>
  Public Sub SetStructureChoices(choices As IEnumerable(Of BridgeDeckStructureChoice), selectedId As String)
    bindingChoices = True
    Try
      structureCombo.DisplayMember = NameOf(BridgeDeckStructureChoice.DisplayName)
      structureCombo.ValueMember = NameOf(BridgeDeckStructureChoice.Id)
      ' Items with IsNew are removed, so a selectedId that refers to such an item finds no match
      ' in the combo.
      structureCombo.DataSource = (If(choices, Enumerable.Empty(Of BridgeDeckStructureChoice)())).Where(Function(item) Not item.IsNew).ToList()
      structureCombo.SelectedValue = selectedId
    Finally
      bindingChoices = False
    End Try
  End Sub

  Private Sub InitializeDialog()
    Text = "Обрезать сооружение"
    modernStyle.ConfigureForm(Me, New Size(820, 450), New Size(700, 430))
    modernStyle.ConfigureCombo(subobjectCombo, False)
    modernStyle.ConfigureCombo(structureCombo, False)
    ' Each handler is attached once here and ignores events while bindingChoices is set or the
    ' form is hidden.
    AddHandler subobjectCombo.SelectedValueChanged, AddressOf SubobjectChanged
    AddHandler structureCombo.SelectedValueChanged, AddressOf StructureChanged

    Dim body As TableLayoutPanel = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .BackColor = BridgeModernDialogStyle.CanvasColor, .Padding = New Padding(18, 16, 18, 12), .ColumnCount = 1, .RowCount = 2}
    body.RowStyles.Add(New RowStyle(SizeType.Absolute, 76.0F))
    body.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
    body.Controls.Add(CreateTargetCard(), 0, 0)
    body.Controls.Add(CreateActionCard(), 0, 1)

    ' The footer's apply button calls AcceptChanges.
    Controls.Add(modernStyle.CreateRoot(modernStyle.CreateHeader("Обрезать сооружение", "Задайте замкнутый контур на плане. Полотно и дорожная одежда будут перестроены в его границах."), body, modernStyle.CreateFooter("Применить", AddressOf AcceptChanges, Me, True)))
    AddHandler Me.Disposed, Sub() modernStyle.Dispose()
  End Sub

  Private Function CreateTargetCard() As Control
    Dim panel As Panel = modernStyle.CreateCard(12)
    ' Four columns: a 120-pixel label, the subobject combo taking 45% of the remaining width, a
    ' 105-pixel label, and the structure combo taking 55%.
    Dim row As TableLayoutPanel = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 4, .RowCount = 1}
    row.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 120.0F))
    row.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 45.0F))
    row.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 105.0F))
    row.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 55.0F))
    subobjectCombo.Dock = DockStyle.Fill
    structureCombo.Dock = DockStyle.Fill
    row.Controls.Add(New Label() With {.Text = "Имя подобъекта", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 0)
    row.Controls.Add(subobjectCombo, 1, 0)
    row.Controls.Add(New Label() With {.Text = "Сооружение", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 2, 0)
    row.Controls.Add(structureCombo, 3, 0)
    panel.Controls.Add(row)
    Return panel
  End Function

  Private Function CreateActionCard() As Control
    Dim panel As Panel = modernStyle.CreateCard(16)
    Dim content As TableLayoutPanel = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2}
    content.RowStyles.Add(New RowStyle(SizeType.Absolute, 46.0F))
    content.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

    Dim buttons As FlowLayoutPanel = New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .WrapContents = False}
    AddActionButton(buttons, "Выбрать полилинию…", BridgeDeckDialogRequest.SelectClipContour)
    AddActionButton(buttons, "Нарисовать по точкам…", BridgeDeckDialogRequest.DrawClipContour)
    Dim clearButton As Button = New Button() With {.Text = "Убрать обрезку", .AutoSize = True, .Height = 32, .Margin = New Padding(5)}
    modernStyle.ConfigureButton(clearButton, False)
    AddHandler clearButton.Click, AddressOf ClearContour
    buttons.Controls.Add(clearButton)

    statusLabel.Dock = DockStyle.Fill
    statusLabel.Font = modernStyle.BoldFont
    statusLabel.ForeColor = BridgeModernDialogStyle.TextColor
    statusLabel.TextAlign = ContentAlignment.MiddleLeft
    content.Controls.Add(buttons, 0, 0)
    content.Controls.Add(statusLabel, 0, 1)
    panel.Controls.Add(content)
    Return panel
  End Function

  Private Sub AddActionButton(panel As FlowLayoutPanel, caption As String, requestValue As BridgeDeckDialogRequest)
    Dim button As Button = New Button() With {.Text = caption, .AutoSize = True, .Height = 32, .Margin = New Padding(5)}
    modernStyle.ConfigureButton(button, False)
    ' The lambda reads both combos at click time, not when the button is created; a Nothing
    ' SelectedValue becomes an empty string.
    AddHandler button.Click, Sub() PublishRequest(requestValue, If(subobjectCombo.SelectedValue, String.Empty).ToString(), If(structureCombo.SelectedValue, String.Empty).ToString())
    panel.Controls.Add(button)
  End Sub

  Private Sub ClearContour(sender As Object, e As EventArgs)
    ' Clearing changes only the working copy and publishes no request, so the dialog stays open
    ' and the status line is refreshed.
    workingParameters.ClipContour.Clear()
    RefreshStatus()
  End Sub

  Private Sub RefreshStatus()
    ' With 5 points, StartStation 12.5 and EndStation 40.1234, the format "0.###" gives "Контур: 5
    ' точек. Диапазон 12.5–40.123 м." The decimal separator follows the current culture.
    statusLabel.Text =
      If(workingParameters.ClipContour.Count = 0,
         "Обрезка не задана.",
         "Контур: " & workingParameters.ClipContour.Count.ToString() & " точек. Диапазон " & workingParameters.StartStation.ToString("0.###") & "–" & workingParameters.EndStation.ToString("0.###") & " м.")
  End Sub

  Private Sub SubobjectChanged(sender As Object, e As EventArgs)
    ' The Visible check skips events raised before the form is shown, such as those from the combo
    ' setup in the constructor.
    If bindingChoices OrElse Not Visible Then Return
    ' A subobject switch sends an empty structure id, so the command gets no structure from this
    ' request.
    PublishRequest(BridgeDeckDialogRequest.SwitchSubobject, If(subobjectCombo.SelectedValue, String.Empty).ToString(), String.Empty)
  End Sub

  Private Sub StructureChanged(sender As Object, e As EventArgs)
    If bindingChoices OrElse Not Visible Then Return
    ' A structure switch also sends the current subobject id, so the command knows which subobject
    ' the structure belongs to.
    PublishRequest(BridgeDeckDialogRequest.SwitchStructure, If(subobjectCombo.SelectedValue, String.Empty).ToString(), If(structureCombo.SelectedValue, String.Empty).ToString())
  End Sub

  Private Sub PublishRequest(requestValue As BridgeDeckDialogRequest, subobjectId As String, structureId As String)
    ' The draft is cloned first so the caller gets the user's unsaved edits along with the
    ' request.
    draftValue = BridgeDeckParametersStore.Clone(workingParameters)
    dialogRequest = requestValue
    requestedSubobject = subobjectId
    requestedStructure = structureId
    ' Retry tells the caller that the dialog closed for a request rather than for OK or cancel;
    ' Close then ends the modal loop.
    DialogResult = DialogResult.Retry
    Close()
  End Sub

  Private Sub AcceptChanges(sender As Object, e As EventArgs)
    ' If ValidateForBuild throws, the next lines do not run, so DialogResult is not set to OK and
    ' the form is not closed here.
    BridgeDeckGeometry.ValidateForBuild(workingParameters)
    DialogResult = DialogResult.OK
    Close()
  End Sub

End Class

''' <summary>Описывает вариант выбора цели поворота.</summary>
Public NotInheritable Class BridgeRotationTargetChoice

  Public Sub New(modelId As String, bridgeId As String, displayName As String)
    ' The shortest constructor enables plan interaction by default.
    Me.New(modelId, bridgeId, displayName, True)
  End Sub

  Public Sub New(modelId As String, bridgeId As String, displayName As String, supportsPlanInteraction As Boolean)
    ' Defaults to a skew of 0.0 degrees with no reset available.
    Me.New(modelId, bridgeId, displayName, supportsPlanInteraction, 0.0, False)
  End Sub

  Public Sub New(modelId As String, bridgeId As String, displayName As String, supportsPlanInteraction As Boolean, currentSkewDegrees As Double, canReset As Boolean)
    ' Defaults the support number to 0, which marks it as unknown.
    Me.New(modelId, bridgeId, displayName, supportsPlanInteraction, currentSkewDegrees, canReset, 0)
  End Sub

  Public Sub New(modelId As String, bridgeId As String, displayName As String, supportsPlanInteraction As Boolean, currentSkewDegrees As Double, canReset As Boolean, supportNumber As Integer)
    ' This is the only constructor that assigns properties; the others chain to it.
    Me.ModelId = modelId
    Me.BridgeId = bridgeId
    Me.DisplayName = displayName
    Me.SupportsPlanInteraction = supportsPlanInteraction
    Me.CurrentSkewDegrees = currentSkewDegrees
    Me.CanReset = canReset
    Me.SupportNumber = supportNumber
  End Sub

  Public ReadOnly Property ModelId As String
  Public ReadOnly Property BridgeId As String
  Public ReadOnly Property DisplayName As String
  ''' <summary>Показывает, можно ли для варианта работать на плане.</summary>
  Public ReadOnly Property SupportsPlanInteraction As Boolean
  Public ReadOnly Property CurrentSkewDegrees As Double
  Public ReadOnly Property CanReset As Boolean
  ''' <summary>Порядковый номер опоры; 0 означает неизвестный номер.</summary>
  Public ReadOnly Property SupportNumber As Integer

  ''' <summary>
  ''' ToString returns DisplayName, so a list control with no DisplayMember set shows the name.
  ''' </summary>
  Public Overrides Function ToString() As String
    Return DisplayName
  End Function
End Class
