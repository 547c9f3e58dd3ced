Option Compare Text

Partial Class BridgeHelpForm
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer = Nothing
    Private treeView As TreeView
    Private listView As ListView
    Private splitter As System.Windows.Forms.Splitter
    Private leftPanel As System.Windows.Forms.Panel
    Private rightPanel As System.Windows.Forms.Panel
    Private lstTopics As ListBox
    Private lblText As Label

    Private Sub InitializeComponent()


        Me.SuspendLayout()

        ' Form
        Me.Text = "מדריך שימוש - גשרים"
        Me.Size = New System.Drawing.Size(800, 600)

        treeView = New TreeView()
        treeView.Name = "tv"
        treeView.Dock = DockStyle.Left
        treeView.HideSelection = False

        treeView.Size = New System.Drawing.Size(250, 580)
        Me.Controls.Add(treeView)

        listView = New ListView()
        listView.Dock = DockStyle.Fill
        listView.View = View.SmallIcon
        listView.Name = "lv"
        listView.MultiSelect = False
        listView.Alignment = ListViewAlignment.Top
        Me.Controls.Add(listView)
        listView.BringToFront()


        ' Label
        lblText = New Label()
        lblText.Dock = DockStyle.Fill
        lblText.Font = New System.Drawing.Font("Microsoft Sans Serif", 7, System.Drawing.FontStyle.Regular)


        Me.ResumeLayout(False)
    End Sub

End Class
