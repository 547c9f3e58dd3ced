' Shows help topics in a window: a TreeView mirrors the BridgeHelpTopic hierarchy passed in, and a
' ListView lists the direct children of the selected tree node. The constructor builds the tree
' recursively and selects the first root, and after that each tree selection refills the list
' through LoadListView.
Option Compare Text

Public NotInheritable Partial Class BridgeHelpForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly _roots As List(Of BridgeHelpTopic)
    Private ReadOnly _idToNode As New Dictionary(Of String, TreeNode)
    Private ReadOnly _idToTopic As New Dictionary(Of String, BridgeHelpTopic)


    Public Sub New(roots As List(Of BridgeHelpTopic))


        InitializeComponent()

        Me.Icon = Icon.ExtractAssociatedIcon(ApplicationMessages.QuavatraFilesPath & "\Structures.ico")
        ' A null list is treated as empty, which leaves both the tree and the list blank.
        Me._roots = If(roots, New List(Of BridgeHelpTopic)())

        Me.Size = New System.Drawing.Size(800, 600)

        ' The tree below is built from the roots argument, not from the service's own data.
        BridgeHelpService.Instance.Initialize()

        ' מאכלס את העץ הקיים מה‑XML

        PopulateTreeFromRoots()

        ' אירועים
        AddHandler treeView.AfterSelect, AddressOf OnTreeAfterSelect
        ' Handlers are attached after the tree is filled, so the initial selection raises no
        ' AfterSelect; SetTreeSelectedNode fills the list itself.
        AddHandler listView.SelectedIndexChanged, AddressOf OnListSelectedIndexChanged
    End Sub

    ''' <summary>
    ''' בונה עץ TreeView מרשימת הנושאים.
    ''' </summary>
    Private Sub PopulateTreeFromRoots()
        If _roots IsNot Nothing AndAlso _roots.Count > 0 Then
            For Each r As BridgeHelpTopic In _roots
                Dim p As TreeNode = CreateTreeViewNode(r)
                treeView.Nodes.Add(p)
                n_PopulateTree(p, r)
            Next
        End If


        ' The first root in insertion order is selected before Sort runs.
        SetTreeSelectedNode()

        treeView.Sort()
    End Sub


    Private Sub SetTreeSelectedNode()

        If treeView.Nodes.Count = 0 Then Return

        Dim node As TreeNode = treeView.Nodes(0)
        treeView.SelectedNode = node
        LoadListView(node.Tag)

    End Sub

    ''' <summary>
    ''' Depth-first: each child node is attached before its own children are added.
    ''' </summary>
    Private Sub n_PopulateTree(ByVal node As TreeNode, ByVal t_BridgeTopic As BridgeHelpTopic)

        If t_BridgeTopic IsNot Nothing AndAlso t_BridgeTopic.Children IsNot Nothing AndAlso t_BridgeTopic.Children.Count > 0 Then
            For Each ch As BridgeHelpTopic In t_BridgeTopic.Children
                Dim p As TreeNode = CreateTreeViewNode(ch)
                node.Nodes.Add(p)
                n_PopulateTree(p, ch)
            Next
        End If


    End Sub

    Private Function CreateTreeViewNode(ByVal t_node As BridgeHelpTopic) As TreeNode

        Dim p As New TreeNode(t_node.Title)
        p.Name = t_node.Id
        p.Tag = t_node
        ' Both maps are keyed by Id with overwrite, so a later topic with the same Id replaces the
        ' earlier entry.
        _idToNode(t_node.Id) = p
        _idToTopic(t_node.Id) = t_node

        Return p

    End Function

    Private Sub OnTreeAfterSelect(sender As Object, e As TreeViewEventArgs)

        LoadListView(e.Node.Tag)

    End Sub

    ''' <summary>
    ''' Tag holds the topic, so e.Node.Tag converts to BridgeHelpTopic here; a null topic or one
    ''' without children just clears the list.
    ''' </summary>
    Private Sub LoadListView(ByVal t_BridgeTopic As BridgeHelpTopic)

        Me.listView.Items.Clear()

        Dim t_LstLst As New List(Of ListViewItem)
        If (t_BridgeTopic IsNot Nothing AndAlso t_BridgeTopic.Children IsNot Nothing AndAlso t_BridgeTopic.Children.Count > 0) Then

            For Each ch As BridgeHelpTopic In t_BridgeTopic.Children
                n_GetChildren(t_LstLst, ch)
            Next

        End If
        Me.listView.Items.AddRange(t_LstLst.ToArray)

        If Me.listView.Items.Count > 0 Then
            Me.listView.Items(0).Selected = True
        End If

    End Sub

    ''' <summary>
    ''' Adds at most one row for the given topic, without descending into its children; the image
    ''' key is IconName and the Tag is TargetId. Topics from the service never have a null TargetId,
    ''' because missing attributes become empty strings.
    ''' </summary>
    Private Sub n_GetChildren(ByVal t_LstLst As List(Of ListViewItem), ByVal t_bridgeTopic As BridgeHelpTopic)

        If (t_bridgeTopic IsNot Nothing) AndAlso (t_bridgeTopic.TargetId IsNot Nothing) Then

            t_LstLst.Add(New ListViewItem(t_bridgeTopic.Title, t_bridgeTopic.IconName) With {.Tag = t_bridgeTopic.TargetId})

        End If

    End Sub

    Private Sub OnListSelectedIndexChanged(sender As Object, e As EventArgs)

    End Sub

End Class
