''' <summary>
''' Attaches the given handlers to the change events of input controls under a root, recursing into
''' nested containers. Any edit raises changed, and committed grid cell values raise gridChanged.
''' Each call adds the handlers again, so wiring the same tree twice raises them twice.
''' </summary>
Friend NotInheritable Class SupportPreviewInvalidation
    Private Sub New()
    End Sub

    Friend Shared Sub Wire(root As Control,
                           changed As EventHandler,
                           gridChanged As DataGridViewCellEventHandler)
        For Each child As Control In root.Controls
            ' The section selector and everything inside it are skipped, because Continue For also
            ' bypasses the recursion at the end of the loop.
            If child.Name = "SupportSectionSelector" Then Continue For
            If child.Name <> "SupportGroupBox" AndAlso child.Name <> "SupportLayoutModeBox" Then
                If TypeOf child Is TextBoxBase OrElse TypeOf child Is ComboBox Then
                    AddHandler child.TextChanged, changed
                ElseIf TypeOf child Is CheckedListBox Then
                    ' ItemCheck is adapted to the EventHandler signature, and it fires before the
                    ' item's check state changes.
                    AddHandler DirectCast(child, CheckedListBox).ItemCheck, Sub(sender, args) changed(sender, EventArgs.Empty)
                ElseIf TypeOf child Is NumericUpDown Then
                    AddHandler DirectCast(child, NumericUpDown).ValueChanged, changed
                ElseIf TypeOf child Is CheckBox Then
                    AddHandler DirectCast(child, CheckBox).CheckedChanged, changed
                ElseIf TypeOf child Is DataGridView Then
                    Dim grid As DataGridView = DirectCast(child, DataGridView)
                    AddHandler grid.CellValueChanged, gridChanged
                    AddHandler grid.CurrentCellDirtyStateChanged, changed
                End If
            End If
            If child.HasChildren Then Wire(child, changed, gridChanged)
        Next
    End Sub
End Class
