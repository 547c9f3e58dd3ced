''' <summary>
''' Collects a section designation and the view that should carry the section cut line in a modal
''' dialog, and passes both to a caller-supplied callback that decides whether they are accepted.
''' Host choices are view id and caption pairs bound to a drop-down list, and the initial view id is
''' selected in the constructor and again when the form is shown. Clicking apply, or pressing Enter,
''' passes the typed text and the selected view id to the callback. The dialog closes with OK only
''' when the callback returns True, and any exception it throws is shown in the red error label
''' instead.
''' </summary>
Friend NotInheritable Class ProjectionSectionHostChoice

    Friend Sub New(viewIdValue As String, captionValue As String)
        ViewId = viewIdValue
        Caption = captionValue
    End Sub

    Public ReadOnly Property ViewId As String

    Public ReadOnly Property Caption As String

    ''' <summary>
    ''' Returning the caption makes an item render as its caption wherever the list falls back to
    ''' ToString rather than DisplayMember.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Caption
    End Function
End Class

Friend NotInheritable Class ProjectionSectionMetadataDialog
    Inherits Form

    ''' <summary>
    ''' Receives the designation text and the selected host view id; returning False keeps the
    ''' dialog open with an empty error label.
    ''' </summary>
    Private ReadOnly applyCallback As Func(Of String, String, Boolean)
    ''' <summary>
    ''' Kept so that OnShown can reapply the same selection after the constructor has run.
    ''' </summary>
    Private ReadOnly initialSectionCutHostViewId As String

    Friend Sub New(sectionDesignation As String,
                   sectionCutHostViewId As String,
                   hostChoices As IEnumerable(Of ProjectionSectionHostChoice),
                   applyValue As Func(Of String, String, Boolean))
        If hostChoices Is Nothing Then
            Throw New ArgumentNullException(NameOf(hostChoices))
        End If
        If applyValue Is Nothing Then
            Throw New ArgumentNullException(NameOf(applyValue))
        End If

        applyCallback = applyValue
        initialSectionCutHostViewId = sectionCutHostViewId

        SectionDesignationControl = New TextBox() With {
            .Dock = DockStyle.Fill,
            .Text = sectionDesignation
        }
        ' DropDownList forbids free text, so SelectedItem is either one of the bound choices or
        ' Nothing.
        SectionCutHostControl = New ComboBox() With {
            .Dock = DockStyle.Fill,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .DisplayMember = "Caption",
            .ValueMember = "ViewId"
        }
        ' The enumerable is read once here, so the binding and every later SelectSectionCutHost
        ' lookup see the same items.
        Dim choices = hostChoices.ToList()
        SectionCutHostControl.DataSource = choices
        SelectSectionCutHost(initialSectionCutHostViewId)
        ApplyControl = New Button() With {
            .Text = "Применить",
            .AutoSize = True
        }
        ' Only this button carries a DialogResult, so it closes the modal dialog without calling
        ' the callback.
        CancelControl = New Button() With {
            .Text = "Отмена",
            .AutoSize = True,
            .DialogResult = DialogResult.Cancel
        }
        ErrorLabelControl = New Label() With {
            .AutoSize = True,
            .ForeColor = Color.DarkRed,
            .Dock = DockStyle.Fill
        }

        Text = "Обозначение и линия сечения"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MinimizeBox = False
        MaximizeBox = False
        ShowInTaskbar = False
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        ' Two columns: captions sized to their text on the left, inputs at a fixed 300 pixels on
        ' the right; the helper methods append rows in call order.
        Dim table = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .AutoSize = True,
            .ColumnCount = 2,
            .Padding = New Padding(12)
        }
        table.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 300.0F))
        AddDialogRow(table, "Обозначение", SectionDesignationControl)
        Dim hintLabel = New Label() With {
            .Text = "Введите одно обозначение: 1 → Сечение 1-1",
            .AutoSize = True,
            .ForeColor = BridgeModernDialogStyle.MutedTextColor
        }
        AddDialogSpanningRow(table, hintLabel)
        AddDialogRow(table, "Вид для линии сечения", SectionCutHostControl)
        AddDialogSpanningRow(table, ErrorLabelControl)
        Dim actions = New FlowLayoutPanel() With {
            .AutoSize = True,
            .FlowDirection = FlowDirection.RightToLeft,
            .Dock = DockStyle.Fill
        }
        ' With RightToLeft flow the first control added sits rightmost, so Cancel ends up to the
        ' right of Apply.
        actions.Controls.Add(CancelControl)
        actions.Controls.Add(ApplyControl)
        AddDialogSpanningRow(table, actions)
        Controls.Add(table)
        AcceptButton = ApplyControl
        CancelButton = CancelControl

        ' Apply has no DialogResult, so the dialog closes only when ApplyClicked succeeds.
        AddHandler ApplyControl.Click, AddressOf ApplyClicked
    End Sub

    Friend ReadOnly Property SectionDesignationControl As TextBox

    Friend ReadOnly Property SectionCutHostControl As ComboBox

    Friend ReadOnly Property ApplyControl As Button

    Friend ReadOnly Property CancelControl As Button

    Friend ReadOnly Property ErrorLabelControl As Label

    Protected Overrides Sub OnShown(e As EventArgs)
        SelectSectionCutHost(initialSectionCutHostViewId)
        MyBase.OnShown(e)
    End Sub
    ''' <summary>
    ''' Ordinal, case-sensitive linear search in which the first match wins among duplicate ids. An
    ''' id with no match leaves the current selection unchanged, and a Nothing id matches only a
    ''' choice whose ViewId is Nothing.
    ''' </summary>
    Private Sub SelectSectionCutHost(viewId As String)
        For index = 0 To SectionCutHostControl.Items.Count - 1
            ' The cast holds because the list is bound only to ProjectionSectionHostChoice items.
            Dim choice = CType(SectionCutHostControl.Items(index), ProjectionSectionHostChoice)
            If String.Equals(choice.ViewId, viewId, StringComparison.Ordinal) Then
                SectionCutHostControl.SelectedIndex = index
                Return
            End If
        Next
    End Sub

    Private Sub ApplyClicked(sender As Object, e As EventArgs)
        Try
            ' Cleared first so a message from an earlier failed attempt does not linger after a
            ' retry.
            ErrorLabelControl.Text = String.Empty
            If SectionCutHostControl.SelectedItem Is Nothing Then
                ' Thrown so this case reaches the error label through the same catch as callback
                ' failures.
                Throw New InvalidOperationException("Выберите вид для линии сечения.")
            End If
            Dim selectedHostViewId = CType(SectionCutHostControl.SelectedItem, ProjectionSectionHostChoice).ViewId
            If applyCallback.Invoke(SectionDesignationControl.Text, selectedHostViewId) Then
                DialogResult = DialogResult.OK
                Close()
            End If
        Catch exc As Exception
            Dim message = exc.Message
            ' Only the first line of an ArgumentException message is shown. For example, "Bad
            ' value" followed by a line break and "Parameter name: x" displays as "Bad value".
            ' Other exception types show their whole message.
            If TypeOf exc Is ArgumentException Then
                message = message.Split({vbCrLf, vbLf}, StringSplitOptions.None)(0)
            End If
            ErrorLabelControl.Text = message
        End Try
    End Sub

    ''' <summary>
    ''' Appends one auto-sized row at index RowCount, with the caption label in column 0 and the
    ''' control in column 1. The 6-pixel vertical label padding lines the caption up with the input
    ''' beside it.
    ''' </summary>
    Private Shared Sub AddDialogRow(table As TableLayoutPanel, caption As String, control As Control)
        Dim rowIndex = table.RowCount
        table.RowCount += 1
        table.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        table.Controls.Add(New Label() With {
            .Text = caption,
            .AutoSize = True,
            .Padding = New Padding(0, 6, 8, 6)
        }, 0, rowIndex)
        table.Controls.Add(control, 1, rowIndex)
    End Sub

    ''' <summary>
    ''' Same row bookkeeping as AddDialogRow, but the single control spans both columns, as used for
    ''' the hint, the error label and the buttons.
    ''' </summary>
    Private Shared Sub AddDialogSpanningRow(table As TableLayoutPanel, control As Control)
        Dim rowIndex = table.RowCount
        table.RowCount += 1
        table.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        table.Controls.Add(control, 0, rowIndex)
        table.SetColumnSpan(control, 2)
    End Sub

End Class
