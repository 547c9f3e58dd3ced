' Adjusts tree expansion when selection moves. Branches of the previous node not shared with the
' target are collapsed, the target's ancestors are expanded, and the target itself is collapsed.
Option Strict On
Option Explicit On
Friend NotInheritable Class BridgeSectionTreeSelection
    Private Sub New()
    End Sub

    Friend Shared Sub PrepareLogicalSelection(previous As TreeNode, target As TreeNode)
        If target Is Nothing Then Return
        Dim targetPath As New HashSet(Of TreeNode)
        Dim parent = target.Parent
        While parent IsNot Nothing
            targetPath.Add(parent)
            parent = parent.Parent
        End While

        parent = previous
        ' Stops at the first common ancestor, so shared branches stay open.
        While parent IsNot Nothing AndAlso Not targetPath.Contains(parent)
            parent.Collapse()
            parent = parent.Parent
        End While

        For Each node In targetPath.Reverse()
            node.Expand()
        Next
        target.Collapse()
    End Sub
End Class
