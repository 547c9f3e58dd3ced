''' <summary>
''' Batch styling of bridge elements on the plan and in 3D: a checked tree of elements (bridge →
''' class → type → element) and the values to set; empty values stay as they are. Apply styles
''' the checked elements and keeps the dialog open, OK applies and closes.
''' </summary>
Public Class BridgeAppearanceDialog
    Inherits Form

    Private ReadOnly _tree As New TreeView() With {.CheckBoxes = True, .Dock = DockStyle.Fill, .HideSelection = False}
    Private ReadOnly _grid As New PropertyGrid() With {.Dock = DockStyle.Fill, .ToolbarVisible = False, .HelpVisible = True}
    Private ReadOnly _status As New Label() With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .AutoEllipsis = True}
    ''' <summary>
    ''' The dialog never touches entities itself: this delegate gets the checked elements and the
    ''' shared values, and its AppliedCount and SkippedBodyLabels become the status line.
    ''' </summary>
    Private ReadOnly _apply As Func(Of IList(Of BridgeAppearanceItem), BridgeAppearanceValues, BridgeAppearanceApplyResult)
    ''' <summary>
    ''' One instance serves the property grid and every Apply. It is not reset after applying, so a
    ''' second Apply sends the same values again, and OK after Apply re-applies them.
    ''' </summary>
    Private _values As New BridgeAppearanceValues()
    ''' <summary>
    ''' Re-entrancy guard for TreeAfterCheck. Setting node.Checked inside SetChecked raises
    ''' AfterCheck again for every child, and this flag makes those nested events return at once.
    ''' </summary>
    Private _checking As Boolean

    Friend Sub New(items As IEnumerable(Of BridgeAppearanceItem),
                   apply As Func(Of IList(Of BridgeAppearanceItem), BridgeAppearanceValues, BridgeAppearanceApplyResult))
        If apply Is Nothing Then Throw New ArgumentNullException(NameOf(apply))
        _apply = apply
        MirobexWindowIcon.Apply(Me)
        Text = "Оформление моста"
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(900, 600)
        MinimumSize = New Size(640, 420)

        Dim split As New SplitContainer() With {.Dock = DockStyle.Fill, .SplitterDistance = 480}
        split.Panel1.Controls.Add(_tree)
        split.Panel2.Controls.Add(_grid)
        ' Column 0 takes whatever width is left and holds the status label. Columns 1 to 3 are
        ' fixed at 96 px each and hold the three buttons.
        Dim bottom As New TableLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 40, .ColumnCount = 4, .Padding = New Padding(6)}
        bottom.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        For index = 1 To 3
            bottom.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 96.0F))
        Next
        Dim applyButton As New Button() With {.Text = "Применить", .Dock = DockStyle.Fill}
        Dim okButton As New Button() With {.Text = "ОК", .Dock = DockStyle.Fill}
        ' Only Cancel carries a DialogResult. OK sets its result by hand after a successful apply,
        ' so a failed apply leaves the dialog open.
        Dim cancelButton As New Button() With {.Text = "Отмена", .Dock = DockStyle.Fill, .DialogResult = DialogResult.Cancel}
        bottom.Controls.Add(_status, 0, 0)
        bottom.Controls.Add(applyButton, 1, 0)
        bottom.Controls.Add(okButton, 2, 0)
        bottom.Controls.Add(cancelButton, 3, 0)
        Controls.Add(split)
        Controls.Add(bottom)
        CancelButton = cancelButton

        ' Null items give an empty tree, not an exception.
        FillTree(If(items, Enumerable.Empty(Of BridgeAppearanceItem)()))
        _grid.SelectedObject = _values
        AddHandler _tree.AfterCheck, AddressOf TreeAfterCheck
        AddHandler _tree.AfterSelect, AddressOf TreeAfterSelect
        ' Apply ignores the returned Boolean, so the dialog stays open whether or not anything was
        ' applied.
        AddHandler applyButton.Click, Sub() ApplyChecked()
        AddHandler okButton.Click,
            Sub()
                ' OK closes only when ApplyChecked reports success. An empty selection, empty
                ' values or an exception from the delegate keep the dialog open with the reason
                ' shown.
                If ApplyChecked() Then
                    DialogResult = DialogResult.OK
                    Close()
                End If
            End Sub
        _status.Text = "Отметьте элементы и задайте свойства; пустое значение не меняется."
    End Sub

    Private Sub FillTree(items As IEnumerable(Of BridgeAppearanceItem))
        _tree.BeginUpdate()
        Try
            ' GroupBy keeps the order of first appearance. The bridge caption is the first item's
            ' BridgeLabel, or BridgeId when that label is Nothing. Class and type levels group by
            ' label text, so equal labels merge into one node.
            For Each bridgeGroup In items.GroupBy(Function(item) item.BridgeId)
                Dim bridgeNode = _tree.Nodes.Add(If(bridgeGroup.First().BridgeLabel, bridgeGroup.Key))
                For Each classGroup In bridgeGroup.GroupBy(Function(item) item.ClassLabel)
                    Dim classNode = bridgeNode.Nodes.Add(classGroup.Key)
                    For Each typeGroup In classGroup.GroupBy(Function(item) item.TypeLabel)
                        Dim typeNode = classNode.Nodes.Add(typeGroup.Key)
                        For Each item In typeGroup
                            Dim node = typeNode.Nodes.Add(item.ItemLabel)
                            ' Only element nodes carry a Tag. CheckedItems and TreeAfterSelect use
                            ' it to tell elements from group nodes.
                            node.Tag = item
                        Next
                    Next
                Next
                ' Only bridge nodes are expanded; class and type nodes start collapsed.
                bridgeNode.Expand()
            Next
        Finally
            ' In Finally, so the tree repaints even if building it throws.
            _tree.EndUpdate()
        End Try
    End Sub

    ''' <summary>Checking a node checks everything under it.</summary>
    Private Sub TreeAfterCheck(sender As Object, e As TreeViewEventArgs)
        If _checking Then Return
        _checking = True
        Try
            ' Propagation runs downward only. Checking or unchecking a parent sets all its
            ' descendants, but checking a single child leaves its parents as they were.
            SetChecked(e.Node.Nodes, e.Node.Checked)
        Finally
            _checking = False
        End Try
    End Sub

    Private Shared Sub SetChecked(nodes As TreeNodeCollection, value As Boolean)
        For Each node As TreeNode In nodes
            node.Checked = value
            SetChecked(node.Nodes, value)
        Next
    End Sub

    ''' <summary>Selecting one element shows its current values for reference in the status line.</summary>
    Private Sub TreeAfterSelect(sender As Object, e As TreeViewEventArgs)
        ' Group nodes have no item in Tag and leave the status line unchanged.
        Dim item = TryCast(e.Node.Tag, BridgeAppearanceItem)
        If item Is Nothing OrElse item.Values Is Nothing Then Return
        Dim v = item.Values
        _status.Text = String.Format("Сейчас: цвет {0}, слой {1}, тип линии {2}, вес {3}", v.CadColorValue, v.LayerName, v.LinetypeName, v.Lineweight)
    End Sub

    ''' <summary>
    ''' Depth-first over the whole tree. Only tagged, checked nodes are yielded, so a leaf checked
    ''' on its own counts even when its parents are unchecked.
    ''' </summary>
    Private Iterator Function CheckedItems(nodes As TreeNodeCollection) As IEnumerable(Of BridgeAppearanceItem)
        For Each node As TreeNode In nodes
            Dim item = TryCast(node.Tag, BridgeAppearanceItem)
            If item IsNot Nothing AndAlso node.Checked Then Yield item
            For Each child In CheckedItems(node.Nodes)
                Yield child
            Next
        Next
    End Function

    Private Function ApplyChecked() As Boolean
        ' Materialised so that the empty check and the delegate see the same list.
        Dim items = CheckedItems(_tree.Nodes).ToList()
        If items.Count = 0 Then
            _status.Text = "Не отмечено ни одного элемента."
            Return False
        End If
        If _values.IsEmpty Then
            _status.Text = "Не задано ни одного свойства."
            Return False
        End If
        Try
            Dim result = _apply(items, _values)
            Dim text = "Изменено элементов: " & result.AppliedCount.ToString()
            ' For example, AppliedCount 3 with skipped labels B1 and B2 gives "Изменено элементов:
            ' 3; без тела: B1, B2".
            If result.SkippedBodyLabels.Count > 0 Then text &= "; без тела: " & String.Join(", ", result.SkippedBodyLabels)
            _status.Text = text
            Return True
        Catch ex As Exception
            ' Any exception from the delegate is shown to the user and turned into False.
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

End Class
