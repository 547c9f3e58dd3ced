' Provides two modal WinForms dialogs for editing bridge structure placement: one rotates or
' shifts a chosen structure, the other takes a support gap in millimetres. The placement dialog
' keeps a draft made of the target, the mode, the skew angle and the picked move points. Changing
' the target or the mode clears that draft. A plan-pick button closes the form with Retry, and
' Request names which pick was asked for; the public Apply and RestoreDraft methods feed picked
' points and the earlier choices back into the form. The gap dialog validates its text and exposes
' GapMillimeters only after a successful save.
Imports System.Globalization
Imports Topomatic.Cad.Foundation

''' <summary>
''' The caller reads SelectedTarget, TransformMode, SkewDegrees, the move points, Request and
''' ResetRequested after the form closes; DialogResult tells which of those values apply.
''' </summary>
Public Class BridgeRotateStructureDialog
    Inherits Form

    Private ReadOnly modernStyle As New BridgeModernDialogStyle
    Private ReadOnly targetCombo As New ComboBox
    Private ReadOnly modeCombo As New ComboBox
    Private ReadOnly currentSkewLabel As New Label
    Private ReadOnly skewAngle As New NumericUpDown
    Private ReadOnly planButton As New Button
    Private ReadOnly resetButton As New Button
    Private ReadOnly deltaXText As New TextBox
    Private ReadOnly deltaYText As New TextBox
    Private ReadOnly validationLabel As New Label
    Private ReadOnly resetInfoLabel As New Label
    Private headerSubtitle As Label
    ''' <summary>
    ''' ApplyMovePoints sets these three fields together and ClearMoveDraft clears them together, so
    ''' the two points mean something only while hasMovePointsValue is True.
    ''' </summary>
    Private moveSourcePointValue As Vector2D
    Private moveTargetPointValue As Vector2D
    Private hasMovePointsValue As Boolean
    ''' <summary>
    ''' Stays None except when a plan-pick button closes the dialog; it then names the pick that was
    ''' requested.
    ''' </summary>
    Private requestValue As BridgeStructureTransformRequest
    ''' <summary>
    ''' Only the reset button sets this, and every change of target or mode clears it again.
    ''' </summary>
    Private resetRequestedValue As Boolean

    Public Sub New(choices As IEnumerable(Of BridgeRotationTargetChoice))
        ' A null sequence becomes an empty list, so the dialog opens with no target and the footer
        ' accept button disabled.
        InitializeDialog((If(choices, Enumerable.Empty(Of BridgeRotationTargetChoice)())).ToList())
    End Sub

    Public ReadOnly Property SelectedTarget As BridgeRotationTargetChoice
        Get
            Return TryCast(targetCombo.SelectedItem, BridgeRotationTargetChoice)
        End Get
    End Property

    Public ReadOnly Property SkewDegrees As Double
        Get
            Return CDbl(skewAngle.Value)
        End Get
    End Property

    Public ReadOnly Property TransformMode As BridgeStructureTransformMode
        Get
            ' The indices follow the item order added in InitializeDialog; index -1 (no selection)
            ' is read as Rotate.
            Select Case modeCombo.SelectedIndex
                Case 1 : Return BridgeStructureTransformMode.Move
                Case 2 : Return BridgeStructureTransformMode.MoveVector
                Case Else : Return BridgeStructureTransformMode.Rotate
            End Select
        End Get
    End Property

    Public ReadOnly Property Request As BridgeStructureTransformRequest
        Get
            Return requestValue
        End Get
    End Property

    Public ReadOnly Property HasMovePoints As Boolean
        Get
            Return hasMovePointsValue
        End Get
    End Property

    Public ReadOnly Property MoveSourcePoint As Vector2D
        Get
            Return moveSourcePointValue
        End Get
    End Property

    Public ReadOnly Property MoveTargetPoint As Vector2D
        Get
            Return moveTargetPointValue
        End Get
    End Property

    Public ReadOnly Property ResetRequested As Boolean
        Get
            Return resetRequestedValue
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the form from saved choices. The order matters because each selection change fires
    ''' a handler that clears the move draft.
    ''' </summary>
    Public Sub RestoreDraft(target As BridgeRotationTargetChoice,
                            mode As BridgeStructureTransformMode,
                            degrees As Double,
                            hasMovePoints As Boolean,
                            sourcePoint As Vector2D,
                            targetPoint As Vector2D)
        ' Selecting the target fires TargetChanged, which clears the draft and resets the skew to
        ' the target's current value, so this must run before the skew and the points are
        ' restored.
        If target IsNot Nothing Then
            targetCombo.SelectedItem = target
        End If

        ' A changed index fires TransformModeChanged, which clears the draft again; no event fires
        ' when the index stays the same.
        Select Case mode
            Case BridgeStructureTransformMode.Move
                modeCombo.SelectedIndex = 1
            Case BridgeStructureTransformMode.MoveVector
                modeCombo.SelectedIndex = 2
            Case Else
                modeCombo.SelectedIndex = 0
        End Select

        ' The value is clamped into the control's range, for example 95 becomes 89.999 and -120
        ' becomes -89.999, because NumericUpDown rejects values outside Minimum..Maximum.
        skewAngle.Value = Math.Max(skewAngle.Minimum,
                                   Math.Min(skewAngle.Maximum, CDec(degrees)))
        ' The points are applied last so the two handlers above cannot wipe them.
        If hasMovePoints Then
            ApplyMovePoints(sourcePoint, targetPoint)
        End If
        ' For a target with a positive SupportNumber, UpdateMode forces Rotate; if that changes
        ' the index, the mode handler clears the points that were just restored.
        UpdateMode()
    End Sub

    Public Sub ApplyRotationDirection(pivot As Vector2D,
                                      controlPoint As Vector2D,
                                      tangentAngle As Double)
        ' The result is not clamped here, so it must lie within ±89.999 for the NumericUpDown to
        ' accept it.
        Dim degrees = BridgeRotationGeometry.ResolveControlPointSkewDegrees(
            pivot, controlPoint, tangentAngle)
        skewAngle.Value = CDec(degrees)
    End Sub

    Public Sub ApplyMovePoints(sourcePoint As Vector2D, targetPoint As Vector2D)
        ' Its return value is not used. Because it runs before any field is assigned, an exception
        ' from it leaves the previous draft intact.
        BridgeRotationGeometry.ResolveMovedPivot(New Vector2D(0, 0),
                                                 sourcePoint, targetPoint)
        moveSourcePointValue = sourcePoint
        moveTargetPointValue = targetPoint
        hasMovePointsValue = True
        ' Shows the shift from source to target rounded to three decimals, for example (10, 5) →
        ' (12.5, 3) gives X "2.5" and Y "-2".
        deltaXText.Text = (targetPoint.X - sourcePoint.X).ToString("0.###", CultureInfo.CurrentCulture)
        deltaYText.Text = (targetPoint.Y - sourcePoint.Y).ToString("0.###", CultureInfo.CurrentCulture)
        validationLabel.Visible = False
    End Sub

    Public Sub ApplyMoveTarget(currentPivot As Vector2D, targetPoint As Vector2D)
        ' In Move mode the current pivot serves as the source point, so the displayed delta is the
        ' shift of the pivot itself.
        ApplyMovePoints(currentPivot, targetPoint)
    End Sub

    Private Sub InitializeDialog(choices As List(Of BridgeRotationTargetChoice))
        Text = "Положение сооружения"
        modernStyle.ConfigureForm(Me, New Size(640, 740), New Size(580, 580))

        modernStyle.ConfigureCombo(targetCombo, False)
        targetCombo.DisplayMember = "DisplayName"
        ' Its own binding context fills the list now, so a draft target is selected before the dialog shows.
        targetCombo.BindingContext = New BindingContext()
        ' Binding a non-empty list selects its first item at once.
        targetCombo.DataSource = choices
        targetCombo.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        modernStyle.ConfigureCombo(modeCombo, False)
        modeCombo.Items.AddRange({"Повернуть", "Переместить", "Сдвиг по двум точкам"})
        ' This is set before the handlers are attached below, so it fires nothing.
        modeCombo.SelectedIndex = 0
        modeCombo.Anchor = AnchorStyles.Left Or AnchorStyles.Right

        skewAngle.DecimalPlaces = 3
        ' The symmetric range keeps the skew strictly inside ±90°, where 0° is perpendicular to
        ' the alignment according to the subtitle text.
        skewAngle.Minimum = -89.999D
        skewAngle.Maximum = 89.999D
        skewAngle.Increment = 0.5D
        skewAngle.Anchor = AnchorStyles.Left Or AnchorStyles.Right

        currentSkewLabel.AutoSize = True
        currentSkewLabel.Anchor = AnchorStyles.Left
        deltaXText.ReadOnly = True
        deltaYText.ReadOnly = True
        deltaXText.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        deltaYText.Anchor = AnchorStyles.Left Or AnchorStyles.Right

        planButton.AutoSize = True
        planButton.Anchor = AnchorStyles.Left
        modernStyle.ConfigureButton(planButton, False)
        resetButton.Text = "Сброс"
        resetButton.AutoSize = True
        resetButton.Anchor = AnchorStyles.Left
        modernStyle.ConfigureButton(resetButton, False)

        validationLabel.AutoSize = True
        validationLabel.ForeColor = Color.FromArgb(185, 28, 28)
        validationLabel.Text = "Укажите две разные точки на плане."
        validationLabel.Visible = False
        validationLabel.Anchor = AnchorStyles.Left
        validationLabel.MaximumSize = New Size(360, 0)

        resetInfoLabel.AutoSize = True
        resetInfoLabel.ForeColor = Color.FromArgb(86, 102, 125)
        resetInfoLabel.Text = "Исходное положение будет сохранено перед первым новым изменением."
        resetInfoLabel.Visible = False
        resetInfoLabel.MaximumSize = New Size(360, 0)
        resetInfoLabel.Anchor = AnchorStyles.Left

        Dim body = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .BackColor = BridgeModernDialogStyle.CanvasColor,
            .ColumnCount = 1,
            .RowCount = 1,
            .Padding = New Padding(18, 18, 18, 12)
        }
        body.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        body.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        Dim card = modernStyle.CreateCard(16)
        Dim form = New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .Height = 480,
            .ColumnCount = 2,
            .RowCount = 7
        }
        form.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 185.0F))
        form.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        ' The six field rows at 52 plus the 150 action row total 462, which fits inside the
        ' panel's fixed 480 height.
        For rowIndex = 0 To 5
            form.RowStyles.Add(New RowStyle(SizeType.Absolute, 52.0F))
        Next
        ' The action row holds up to four wrapped lines: the pick button, «Сброс», the
        ' validation text and the reset note.
        form.RowStyles.Add(New RowStyle(SizeType.Absolute, 150.0F))

        form.Controls.Add(FieldLabel("Сооружение"), 0, 0)
        form.Controls.Add(targetCombo, 1, 0)
        form.Controls.Add(FieldLabel("Режим"), 0, 1)
        form.Controls.Add(modeCombo, 1, 1)
        form.Controls.Add(FieldLabel("Текущий угол опоры, °"), 0, 2)
        form.Controls.Add(currentSkewLabel, 1, 2)
        form.Controls.Add(FieldLabel("Требуемый угол опоры, °"), 0, 3)
        form.Controls.Add(skewAngle, 1, 3)
        form.Controls.Add(FieldLabel("Смещение X, м"), 0, 4)
        form.Controls.Add(deltaXText, 1, 4)
        form.Controls.Add(FieldLabel("Смещение Y, м"), 0, 5)
        form.Controls.Add(deltaYText, 1, 5)
        Dim actions = New FlowLayoutPanel() With {.Dock = DockStyle.Fill}
        actions.Controls.Add(planButton)
        actions.Controls.Add(resetButton)
        actions.Controls.Add(validationLabel)
        actions.Controls.Add(resetInfoLabel)
        form.Controls.Add(actions, 1, 6)
        card.Controls.Add(form)
        body.Controls.Add(card, 0, 0)

        Dim header = modernStyle.CreateHeader("Положение сооружения", String.Empty)
        ' The subtitle is taken as the label at column 0, row 1 of the header's first table; if
        ' none is found, UpdateMode skips the subtitle updates.
        Dim shell = header.Controls.OfType(Of TableLayoutPanel)().
            FirstOrDefault()
        If shell IsNot Nothing Then
            headerSubtitle = TryCast(shell.GetControlFromPosition(0, 1), Label)
        End If

        Controls.Add(modernStyle.CreateRoot(
            header,
            body,
            modernStyle.CreateFooter("Перестроить", AddressOf AcceptChanges, Me,
                                     choices.Count > 0)))

        ' Handlers are attached only after the initial binding and index are set, so setup fires
        ' none of them; the direct TargetChanged call below fills the current skew and mode state
        ' for the first selection.
        AddHandler modeCombo.SelectedIndexChanged, AddressOf TransformModeChanged
        AddHandler targetCombo.SelectedIndexChanged, AddressOf TargetChanged
        AddHandler planButton.Click, AddressOf RequestPlanInput
        AddHandler resetButton.Click, AddressOf ResetClicked
        AddHandler Disposed, Sub() modernStyle.Dispose()
        TargetChanged(Me, EventArgs.Empty)
    End Sub

    Private Shared Function FieldLabel(text As String) As Label
        Return New Label() With {
            .Text = text,
            .AutoSize = True,
            .Anchor = AnchorStyles.Left,
            .TextAlign = ContentAlignment.MiddleLeft
        }
    End Function

    ''' <summary>
    ''' Brings the controls in line with the selected target and mode; every selection handler and
    ''' RestoreDraft end here.
    ''' </summary>
    Private Sub UpdateMode()
        Dim mode = TransformMode
        Dim transformationRequested = mode <> BridgeStructureTransformMode.Rotate
        Dim target = Me.SelectedTarget
        ' Supports with a positive number can only be rotated, so a move mode is switched back to
        ' Rotate and the mode box is disabled below.
        If target IsNot Nothing AndAlso target.SupportNumber > 0 Then
            If transformationRequested Then
                ' When the index changes, this fires TransformModeChanged, which clears the draft
                ' and runs UpdateMode again before this call continues with Rotate.
                modeCombo.SelectedIndex = 0
                mode = BridgeStructureTransformMode.Rotate
                transformationRequested = False
            End If
        End If
        modeCombo.Enabled = target Is Nothing OrElse target.SupportNumber = 0
        ' The skew can be edited only in Rotate. The delta boxes are enabled only in the move
        ' modes but stay read-only, because only plan picks fill them.
        skewAngle.Enabled = Not transformationRequested
        deltaXText.Enabled = transformationRequested
        deltaYText.Enabled = transformationRequested
        Select Case mode
            Case BridgeStructureTransformMode.Move
                planButton.Text = "Указать новое положение опоры на плане…"
            Case BridgeStructureTransformMode.MoveVector
                planButton.Text = "Указать две точки на плане…"
            Case Else
                planButton.Text = "Указать направление на плане…"
        End Select
        If headerSubtitle IsNot Nothing Then
            Select Case mode
                Case BridgeStructureTransformMode.Move
                    headerSubtitle.Text = "Укажите на плане новое положение определяющей опоры."
                Case BridgeStructureTransformMode.MoveVector
                    headerSubtitle.Text = "Сдвиг задаётся вектором от первой точки ко второй."
                Case Else
                    headerSubtitle.Text = "0° — перпендикуляр к трассе; опоры сохраняют продольные зазоры."
            End Select
        End If
        ' Plan picks need a target that supports plan interaction. Reset needs CanReset, and the
        ' info note appears exactly when reset is unavailable for a selected target.
        planButton.Enabled = target IsNot Nothing AndAlso
            target.SupportsPlanInteraction
        resetButton.Enabled = target IsNot Nothing AndAlso target.CanReset
        resetInfoLabel.Visible = target IsNot Nothing AndAlso
            Not target.CanReset
        ' Hides a validation message left over from an earlier failed accept.
        validationLabel.Visible = False
    End Sub

    Private Sub TargetChanged(sender As Object, e As EventArgs)
        Dim selected = Me.SelectedTarget
        ClearMoveDraft()
        If selected IsNot Nothing Then
            currentSkewLabel.Text = selected.CurrentSkewDegrees.ToString("0.###", CultureInfo.CurrentCulture)
            ' The same clamp as in RestoreDraft applies to the target's stored skew.
            skewAngle.Value = Math.Max(skewAngle.Minimum,
                                       Math.Min(skewAngle.Maximum, CDec(selected.CurrentSkewDegrees)))
        Else
            currentSkewLabel.Text = String.Empty
        End If
        UpdateMode()
    End Sub

    Private Sub TransformModeChanged(sender As Object, e As EventArgs)
        ClearMoveDraft()
        UpdateMode()
    End Sub

    ''' <summary>
    ''' Besides the points, this also cancels any pending pick request and reset flag, so a stale
    ''' Request cannot survive a change of selection.
    ''' </summary>
    Private Sub ClearMoveDraft()
        hasMovePointsValue = False
        moveSourcePointValue = Nothing
        moveTargetPointValue = Nothing
        deltaXText.Clear()
        deltaYText.Clear()
        requestValue = BridgeStructureTransformRequest.None
        resetRequestedValue = False
    End Sub

    Private Sub RequestPlanInput(sender As Object, e As EventArgs)
        If planButton.Enabled Then
            ' Move asks for one new pivot position, MoveVector for two points, and Rotate for a
            ' direction.
            Select Case TransformMode
                Case BridgeStructureTransformMode.Move
                    requestValue = BridgeStructureTransformRequest.PickMoveTarget
                Case BridgeStructureTransformMode.MoveVector
                    requestValue = BridgeStructureTransformRequest.PickMovePoints
                Case Else
                    requestValue = BridgeStructureTransformRequest.PickRotationDirection
            End Select
            ' The dialog closes with Retry rather than OK so the caller can tell a pick request
            ' from a confirmed change.
            DialogResult = DialogResult.Retry
            Close()
        End If
    End Sub

    ''' <summary>
    ''' A reset closes with OK, like an accept, but with ResetRequested True and Request None, so
    ''' readers must check ResetRequested before using the skew or move values.
    ''' </summary>
    Private Sub ResetClicked(sender As Object, e As EventArgs)
        If Me.SelectedTarget IsNot Nothing AndAlso Me.SelectedTarget.CanReset Then
            resetRequestedValue = True
            requestValue = BridgeStructureTransformRequest.None
            DialogResult = DialogResult.OK
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Rotate needs nothing beyond the skew value. The move modes also need plan-interaction
    ''' support and picked points, and a failed check keeps the dialog open with a message instead
    ''' of closing it.
    ''' </summary>
    Private Sub AcceptChanges(sender As Object, e As EventArgs)
        Dim selected = Me.SelectedTarget
        If selected Is Nothing Then
            Return
        End If

        If Me.TransformMode <> BridgeStructureTransformMode.Rotate Then
            If Not selected.SupportsPlanInteraction Then
                validationLabel.Text = "Перемещение доступно только в активном плане."
                validationLabel.Visible = True
                Return
            ElseIf Not hasMovePointsValue Then
                validationLabel.Text =
                    If(Me.TransformMode = BridgeStructureTransformMode.Move,
                       "Укажите новое положение определяющей опоры на плане.",
                       "Укажите две разные точки на плане.")
                validationLabel.Visible = True
                Return
            End If
        End If

        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class

''' <summary>
''' Edits one side's gap of a numbered support. GapMillimeters holds the value only after the save
''' button closes the form.
''' </summary>
Friend NotInheritable Class BridgeSupportGapDialog
    Inherits Form

    Private ReadOnly gapValue As New TextBox
    Private acceptedMillimeters As Double

    Friend Sub New(supportNumber As Integer,
                   side As BridgeSupportGapSide,
                   currentMillimeters As Double)
        ' Rejects NaN, infinities and negative values before any control is built; zero is
        ' allowed.
        If Double.IsNaN(currentMillimeters) OrElse
           Double.IsInfinity(currentMillimeters) OrElse
           currentMillimeters < 0.0R Then
            Throw New ArgumentOutOfRangeException(NameOf(currentMillimeters))
        End If

        Dim sideName = If(side = BridgeSupportGapSide.Left, "Левый", "Правый")
        Text = sideName & " зазор опоры №" & supportNumber.ToString()
        AutoScaleMode = AutoScaleMode.Dpi
        Font = SystemFonts.MessageBoxFont
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(332, 142)
        MirobexWindowIcon.Apply(Me)

        Dim label As New Label() With {
            .AutoSize = True,
            .Location = New Point(18, 18),
            .Text = sideName & " зазор, мм"
        }
        gapValue.Location = New Point(18, 45)
        gapValue.Size = New Size(296, 26)
        gapValue.TextAlign = HorizontalAlignment.Right
        ' The round-trip format "R" lets unedited text parse back to exactly the same double.
        gapValue.Text = currentMillimeters.ToString(
            "R", CultureInfo.CurrentCulture)
        ' The whole value is preselected so that typing replaces it.
        gapValue.Select(0, gapValue.Text.Length)

        ' This button has no DialogResult, so both a click and Enter go through AcceptGap, and the
        ' form closes only when the input is valid.
        Dim ok As New Button() With {
            .Text = "Сохранить",
            .Location = New Point(136, 94),
            .Size = New Size(92, 32)
        }
        AddHandler ok.Click, AddressOf AcceptGap

        ' Cancel closes the form directly and leaves GapMillimeters at 0.
        Dim cancel As New Button() With {
            .Text = "Отмена",
            .DialogResult = DialogResult.Cancel,
            .Location = New Point(236, 94),
            .Size = New Size(78, 32)
        }

        AcceptButton = ok
        CancelButton = cancel
        Controls.Add(label)
        Controls.Add(gapValue)
        Controls.Add(ok)
        Controls.Add(cancel)
    End Sub

    Friend ReadOnly Property GapMillimeters As Double
        Get
            Return acceptedMillimeters
        End Get
    End Property

    Private Sub AcceptGap(sender As Object, e As EventArgs)
        Dim value As Double = 0.0R
        ' The current culture is tried first, then the invariant one, so "12.5" is still read as
        ' 12.5 where the culture's decimal separator is a comma. NumberStyles.Float also accepts
        ' an exponent, so "1e3" gives 1000.
        Dim accepted = Double.TryParse(gapValue.Text, NumberStyles.Float,
                                       CultureInfo.CurrentCulture, value)
        If Not accepted Then
            accepted = Double.TryParse(gapValue.Text, NumberStyles.Float,
                                      CultureInfo.InvariantCulture, value)
        End If

        ' Non-finite or negative results, as well as unparsable text, keep the dialog open and
        ' reselect the text for correction.
        If Not accepted OrElse Double.IsNaN(value) OrElse
           Double.IsInfinity(value) OrElse value < 0.0R Then
            MessageBox.Show(Me,
                            "Введите неотрицательное числовое значение в миллиметрах.",
                            "Зазор опоры",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation)
            gapValue.Focus()
            gapValue.SelectAll()
            Return
        End If

        acceptedMillimeters = value
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
