' Implements a modal help browser for bridge structures: a searchable topic tree on the left and
' the selected topic's article, illustration and ribbon hint on the right. The constructor builds
' every control, loads one icon per distinct icon name, then fills the tree from the topic catalog
' and shows the first topic. Searching rebuilds the tree as a filtered copy and remembers the
' pre-search selection in shared state, so clearing the query can restore it. Each displayed topic
' also drives an external selection object and a host GUI refresh, so the matching ribbon or
' palette button is highlighted; closing the dialog clears that highlight.
Imports System.IO
Imports Topomatic.ApplicationPlatform

Public NotInheritable Partial Class BridgeHelpDialog

    ''' <summary>
    ''' Root topics of the catalog, kept for the dialog's lifetime; every tree rebuild, full or
    ''' filtered, starts from this list.
    ''' </summary>
    Private ReadOnly _topics As List(Of BridgeHelpTopic)
    Private ReadOnly _treeImages As ImageList
    ''' <summary>
    ''' Holds the same bitmaps that were added to the tree's image list, one per distinct icon name
    ''' that loaded.
    ''' </summary>
    Private ReadOnly _treeImageSources As List(Of Image)
    ''' <summary>
    ''' Collects every font created through OwnFont, so the dialog keeps a reference to each font it
    ''' made itself.
    ''' </summary>
    Private ReadOnly _ownedFonts As List(Of Font)
    ''' <summary>
    ''' Set only while SelectTopic clears the search box, so the resulting TextChanged does not run
    ''' the restore-after-search path.
    ''' </summary>
    Private _updatingSearch As Boolean
    ''' <summary>
    ''' True from the first non-empty query until the query is cleared; guards the one-time capture
    ''' of the pre-search selection.
    ''' </summary>
    Private _searchActive As Boolean
    ''' <summary>
    ''' Id of the topic selected when the search began, possibly empty; used to reselect that topic
    ''' once the query is cleared.
    ''' </summary>
    Private _selectionBeforeSearch As String

    Public ReadOnly Property SelectedTopicId As String
        Get
            ' Yields the selected topic's Id, or an empty string when the tree does not exist yet,
            ' nothing is selected, or the node's Tag is not a topic.
            Dim selectedTopic As BridgeHelpTopic =
                TryCast(If(TopicTree Is Nothing OrElse TopicTree.SelectedNode Is Nothing,
                              Nothing,
                              TopicTree.SelectedNode.Tag), BridgeHelpTopic)
            If selectedTopic IsNot Nothing Then
                Return selectedTopic.Id
            End If

            Return String.Empty
        End Get
    End Property

    Public Sub New()
        MirobexWindowIcon.Apply(Me)
        _topics = BridgeHelpCatalog.CreateTopics()
        _ownedFonts = New List(Of Font)()
        Text = "Справка Mirobex — мостовые сооружения"
        StartPosition = FormStartPosition.CenterScreen
        Size = New Size(1100, 740)
        MinimumSize = New Size(800, 540)
        KeyPreview = True
        AutoScaleMode = AutoScaleMode.Dpi
        Font = OwnFont(New Font("Segoe UI", 9.0F))
        BackColor = Color.FromArgb(246, 248, 252)

        Dim header As New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 78,
            .BackColor = Color.White
        }
        ' Vertical accent bar drawn to the left of the title text.
        Dim headerAccent As New Panel() With {
            .Left = 24,
            .Top = 16,
            .Width = 5,
            .Height = 46,
            .BackColor = Color.FromArgb(37, 99, 235)
        }
        Dim title As New Label() With {
            .AutoSize = True,
            .Left = 43,
            .Top = 14,
            .Text = "Справка",
            .Font = OwnFont(New Font(Me.Font.FontFamily, 18.0F, FontStyle.Regular)),
            .ForeColor = Color.FromArgb(18, 48, 88)
        }
        Dim subtitle As New Label() With {
            .AutoEllipsis = True,
            .Left = 44,
            .Top = 47,
            .Height = 22,
            .Text = "Команды, окна и последовательность построения мостового сооружения",
            .ForeColor = Color.FromArgb(83, 102, 133),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        ' Keeps the ellipsis label 20 px short of the header's right edge, with a 40 px floor; for
        ' example a 1084 px header gives 1084 − 44 − 20 = 1020 px.
        AddHandler header.Resize, Sub() subtitle.Width = Math.Max(40, header.ClientSize.Width - subtitle.Left - 20)
        header.Controls.AddRange(New Control() {headerAccent, title, subtitle})
        Controls.Add(header)

        Dim split As New SplitContainer() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.FromArgb(230, 235, 244)
        }
        Controls.Add(split)
        ' Docked controls are laid out from the back of the z-order, so bringing the fill
        ' container to the front makes it take only the space left below the header.
        split.BringToFront()
        ' The size limits and splitter position are set after the container is docked into the
        ' already sized form, so they are checked against a real width.
        split.Panel1MinSize = 260
        split.Panel2MinSize = 400
        split.SplitterDistance = 355

        ' Fixed 94 px strip: caption row, search box row and expand/collapse button row.
        Dim leftLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .Height = 94,
            .Padding = New Padding(12, 8, 12, 8),
            .ColumnCount = 1,
            .RowCount = 3,
            .BackColor = Color.White
        }
        leftLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 20.0F))
        leftLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 30.0F))
        leftLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F))

        Dim treeCaption As New Label() With {
            .Text = "Поиск по справке",
            .AutoSize = True,
            .ForeColor = Color.FromArgb(83, 102, 133)
        }
        SearchBox = New TextBox() With {
            .Name = "HelpSearchBox",
            .Dock = DockStyle.Fill,
            .AccessibleName = "Поиск по справке"
        }

        Dim treeToolbar As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .Margin = New Padding(0)
        }
        Dim expandButton As New Button() With {
            .Name = "ExpandHelpTreeButton",
            .Text = "Развернуть",
            .AutoSize = True,
            .FlatStyle = FlatStyle.Flat
        }
        Dim collapseButton As New Button() With {
            .Name = "CollapseHelpTreeButton",
            .Text = "Свернуть",
            .AutoSize = True,
            .FlatStyle = FlatStyle.Flat
        }
        treeToolbar.Controls.AddRange(New Control() {expandButton, collapseButton})

        leftLayout.Controls.Add(treeCaption, 0, 0)
        leftLayout.Controls.Add(SearchBox, 0, 1)
        leftLayout.Controls.Add(treeToolbar, 0, 2)
        split.Panel1.Controls.Add(leftLayout)

        TopicTree = New TreeView() With {
            .Name = "HelpTopicTree",
            .Dock = DockStyle.Fill,
            .BorderStyle = BorderStyle.None,
            .HideSelection = False,
            .FullRowSelect = True,
            .ShowNodeToolTips = True,
            .BackColor = Color.White
        }
        _treeImages = New ImageList() With {
            .ColorDepth = ColorDepth.Depth32Bit,
            .ImageSize = New Size(16, 16)
        }
        _treeImageSources = New List(Of Image)()
        ' Walks every topic at every depth, keeps each icon name once (case-insensitive), and adds
        ' only the icons that actually loaded; each is stored under its name, which is the key
        ' CreateNode later assigns to nodes.
        For Each iconName As String In EnumerateTopics(_topics).Select(Function(topic) topic.IconName).Distinct(StringComparer.OrdinalIgnoreCase)
            Dim treeImage As Image = LoadTopicImage(iconName)
            If treeImage IsNot Nothing Then
                _treeImages.Images.Add(iconName, treeImage)
                _treeImageSources.Add(treeImage)
            End If
        Next
        TopicTree.ImageList = _treeImages
        split.Panel1.Controls.Add(TopicTree)
        ' Brings the tree in front of the top-docked search strip so it fills the remaining height
        ' below it.
        TopicTree.BringToFront()

        Dim articlePanel As New Panel() With {
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .BackColor = Color.White,
            .Padding = New Padding(28, 26, 28, 26)
        }
        split.Panel2.Controls.Add(articlePanel)
        ' Two columns: a fixed 48 px column for the icon and a stretching column for the title;
        ' the rows below span both columns.
        Dim articleHost As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .ColumnCount = 2,
            .RowCount = 5,
            .BackColor = Color.White
        }
        articleHost.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 48.0F))
        articleHost.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        ArticleIcon = New PictureBox() With {
            .Name = "HelpArticleIcon",
            .Size = New Size(32, 32),
            .SizeMode = PictureBoxSizeMode.CenterImage,
            .Margin = New Padding(0, 2, 12, 12)
        }
        ArticleTitle = New Label() With {
            .Name = "HelpArticleTitle",
            .AutoSize = True,
            .Dock = DockStyle.Fill,
            .Font = OwnFont(New Font(Me.Font.FontFamily, 16.0F)),
            .ForeColor = Color.FromArgb(18, 48, 88),
            .Margin = New Padding(0, 0, 0, 14)
        }
        ArticleText = New Label() With {
            .Name = "HelpArticleText",
            .AutoSize = True,
            .Dock = DockStyle.Fill,
            .Font = OwnFont(New Font(Me.Font.FontFamily, 10.5F)),
            .ForeColor = Color.FromArgb(35, 48, 68),
            .Padding = New Padding(0, 0, 0, 20)
        }
        IllustrationView = New BridgeHelpIllustrationView() With {
            .Dock = DockStyle.Top,
            .Margin = New Padding(0, 4, 0, 14)
        }
        RibbonStatus = New Label() With {
            .Name = "HelpRibbonStatus",
            .AutoSize = True,
            .Dock = DockStyle.Fill,
            .ForeColor = Color.FromArgb(37, 99, 235),
            .Font = OwnFont(New Font(Me.Font.FontFamily, 9.5F, FontStyle.Bold)),
            .Padding = New Padding(0, 10, 0, 0)
        }
        ' The article label's wrap width has to follow the scrolling panel's width, so it is
        ' recalculated on every client-size change.
        AddHandler articlePanel.ClientSizeChanged, Sub() UpdateArticleMaximumWidth(articlePanel)

        articleHost.Controls.Add(ArticleIcon, 0, 0)
        articleHost.Controls.Add(ArticleTitle, 1, 0)
        articleHost.SetColumnSpan(ArticleText, 2)
        articleHost.Controls.Add(ArticleText, 0, 1)
        articleHost.SetColumnSpan(IllustrationView, 2)
        articleHost.Controls.Add(IllustrationView, 0, 2)
        articleHost.SetColumnSpan(RibbonStatus, 2)
        articleHost.Controls.Add(RibbonStatus, 0, 3)
        articlePanel.Controls.Add(articleHost)
        ' Initial call so the wrap width is correct before the first resize event.
        UpdateArticleMaximumWidth(articlePanel)

        ' Handlers are attached before the tree is first filled, so the selection made below
        ' already goes through the normal event path.
        AddHandler SearchBox.TextChanged, AddressOf SearchBox_TextChanged
        AddHandler TopicTree.AfterSelect, AddressOf TopicTree_AfterSelect
        AddHandler expandButton.Click, Sub() TopicTree.ExpandAll()
        AddHandler collapseButton.Click, Sub() TopicTree.CollapseAll()
        AddHandler KeyDown, AddressOf BridgeHelpDialog_KeyDown
        AddHandler FormClosed, AddressOf BridgeHelpDialog_FormClosed

        ' PopulateTree adds roots in catalog order, so Nodes(0) and _topics(0) are the same topic.
        ' DisplayTopic is also called directly so the first article appears whether or not setting
        ' SelectedNode raised AfterSelect at this point.
        PopulateTree(_topics)
        If TopicTree.Nodes.Count > 0 Then
            TopicTree.SelectedNode = TopicTree.Nodes(0)
            TopicTree.Nodes(0).Expand()
            DisplayTopic(_topics(0))
        End If
    End Sub

    ''' <summary>
    ''' Registers a font in _ownedFonts and passes it back unchanged, so it can wrap a constructor
    ''' argument inline.
    ''' </summary>
    Private Function OwnFont(value As Font) As Font
        _ownedFonts.Add(value)
        Return value
    End Function

    ''' <summary>
    ''' Caps the auto-sized article label at the panel's inner width so long text wraps instead of
    ''' widening the layout; a height of 0 leaves the height unbounded. For example, a client width
    ''' of 800 minus 56 px of horizontal padding gives 744; anything under 100 is raised to 100.
    ''' </summary>
    Private Sub UpdateArticleMaximumWidth(articleHost As Control)
        Dim contentWidth As Integer = articleHost.ClientSize.Width - articleHost.Padding.Horizontal
        ArticleText.MaximumSize = New Size(Math.Max(100, contentWidth), 0)
    End Sub

    Private Sub SearchBox_TextChanged(sender As Object, e As EventArgs)
        If _updatingSearch Then
            Return
        End If

        ' Whitespace-only input counts as an empty query because of the trim.
        Dim query As String = SearchBox.Text.Trim()
        If query.Length = 0 Then
            ' Without an active search the full tree and its selection are already shown.
            If Not _searchActive Then
                Return
            End If
            ' Restores the full tree and then the topic selected before the search began. When
            ' that topic is gone or was never set, the first root is selected instead.
            Dim previousSelection As String = _selectionBeforeSearch
            _selectionBeforeSearch = Nothing
            _searchActive = False
            PopulateTree(_topics)
            Dim selectedNode As TreeNode =
                    If(String.IsNullOrWhiteSpace(previousSelection), Nothing,
                       FindNode(TopicTree.Nodes, previousSelection))
            If selectedNode Is Nothing AndAlso TopicTree.Nodes.Count > 0 Then
                selectedNode = TopicTree.Nodes(0)
            End If
            If selectedNode IsNot Nothing Then
                TopicTree.SelectedNode = selectedNode
                selectedNode.EnsureVisible()
                ' The article is shown explicitly as well as through AfterSelect, so the right
                ' pane never keeps the "no results" text after restoring.
                DisplayTopic(DirectCast(selectedNode.Tag, BridgeHelpTopic))
            End If
            Return
        End If

        ' The selection is captured only on the first keystroke of a search; later keystrokes
        ' would otherwise record a search result as the "previous" topic.
        If Not _searchActive Then
            _selectionBeforeSearch = Me.SelectedTopicId
            _searchActive = True
        End If
        PopulateSearchTree(query)
    End Sub

    ''' <summary>
    ''' Replaces the whole tree with full copies of the given topics and all their descendants.
    ''' BeginUpdate/EndUpdate stop repainting during the rebuild, and Finally makes sure painting
    ''' resumes even if node creation throws.
    ''' </summary>
    Private Sub PopulateTree(topics As IEnumerable(Of BridgeHelpTopic))
        TopicTree.BeginUpdate()
        Try
            TopicTree.Nodes.Clear()
            For Each topic As BridgeHelpTopic In topics
                TopicTree.Nodes.Add(CreateNode(topic, True))
            Next
        Finally
            TopicTree.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' The node's Name holds the topic Id, which is what FindNode matches on, and its Tag holds the
    ''' topic itself, which AfterSelect and SelectedTopicId read back.
    ''' </summary>
    Private Function CreateNode(topic As BridgeHelpTopic, includeChildren As Boolean) As TreeNode
        Dim node As New TreeNode(topic.Title) With {
            .Name = topic.Id,
            .Tag = topic,
            .ToolTipText = topic.Title,
            .ImageKey = topic.IconName,
            .SelectedImageKey = topic.IconName
        }
        If includeChildren Then
            For Each childTopic As BridgeHelpTopic In topic.Children
                node.Nodes.Add(CreateNode(childTopic, True))
            Next
        End If
        Return node
    End Function

    ''' <summary>
    ''' Rebuilds the tree from only the branches that match the query, expands everything and
    ''' selects the first leaf, which raises AfterSelect and shows that article. When nothing
    ''' matches, the article pane switches to a "nothing found" message.
    ''' </summary>
    Private Sub PopulateSearchTree(query As String)
        TopicTree.BeginUpdate()
        Try
            TopicTree.Nodes.Clear()
            For Each topic As BridgeHelpTopic In _topics
                Dim matchNode As TreeNode = CreateFilteredNode(topic, query)
                If matchNode IsNot Nothing Then
                    TopicTree.Nodes.Add(matchNode)
                End If
            Next
        Finally
            TopicTree.EndUpdate()
        End Try

        If TopicTree.Nodes.Count > 0 Then
            TopicTree.ExpandAll()
            TopicTree.SelectedNode = FirstArticleNode(TopicTree.Nodes(0))
        Else
            DisplayNoSearchResults()
        End If
    End Sub

    ''' <summary>
    ''' Clears the tree selection and the external ribbon highlight, then fills the article pane
    ''' with guidance text and no illustration or icon.
    ''' </summary>
    Private Sub DisplayNoSearchResults()
        TopicTree.SelectedNode = Nothing
        BridgeHelpSelection.Clear()

        ArticleTitle.Text = "Ничего не найдено"
        ArticleText.Text =
            "Измените запрос: используйте часть названия команды, окна, параметра или действия. " &
            "Очистите поле поиска, чтобы вернуться к полному дереву справки."
        IllustrationView.ShowIllustration(Nothing)
        RibbonStatus.Text = "Кнопки на ленте не подсвечены, пока в результатах поиска нет выбранной статьи."

        ' The icon is detached before being disposed, so the picture box never holds a disposed
        ' image.
        Dim oldImage As Image = ArticleIcon.Image
        ArticleIcon.Image = Nothing
        If oldImage IsNot Nothing Then
            oldImage.Dispose()
        End If

        RefreshRibbon()
    End Sub

    ''' <summary>
    ''' Returns a node when the topic's title or text contains the query (ordinal, case-insensitive)
    ''' or when any descendant does; otherwise it returns Nothing. Children are added only if they
    ''' survive filtering themselves. For example, if the query matches only a grandchild, the root
    ''' and that child are kept with just that one path under them, and siblings that do not match
    ''' are dropped.
    ''' </summary>
    Private Function CreateFilteredNode(topic As BridgeHelpTopic, query As String) As TreeNode
        Dim titleOrTextMatch As Boolean =
            topic.Title.IndexOf(query, StringComparison.OrdinalIgnoreCase) >= 0 OrElse
            topic.Text.IndexOf(query, StringComparison.OrdinalIgnoreCase) >= 0

        ' The node is built without children and is simply discarded when neither it nor any child
        ' matches.
        Dim node As TreeNode = CreateNode(topic, False)
        For Each childTopic As BridgeHelpTopic In topic.Children
            Dim childNode As TreeNode = CreateFilteredNode(childTopic, query)
            If childNode IsNot Nothing Then
                node.Nodes.Add(childNode)
            End If
        Next

        Return If(titleOrTextMatch OrElse node.Nodes.Count > 0, node, Nothing)
    End Function

    ''' <summary>
    ''' Follows the first child at each level down to a leaf. That leaf need not match the query
    ''' itself when a matching ancestor has kept children.
    ''' </summary>
    Private Shared Function FirstArticleNode(node As TreeNode) As TreeNode
        If node.Nodes.Count = 0 Then
            Return node
        End If

        Return FirstArticleNode(node.Nodes(0))
    End Function

    ''' <summary>
    ''' Shows the topic with the given Id (trimmed, matched case-sensitively) in the full,
    ''' unfiltered tree and returns True. It returns False for blank or unknown Ids, and in that
    ''' case the search state is left untouched.
    ''' </summary>
    Public Function SelectTopic(topicId As String) As Boolean
        If String.IsNullOrWhiteSpace(topicId) OrElse
           FindTopic(_topics, topicId.Trim()) Is Nothing Then
            Return False
        End If

        ' The flag suppresses the restore logic in SearchBox_TextChanged, because the tree is
        ' rebuilt here and the pre-search selection must not override the requested topic.
        _updatingSearch = True
        SearchBox.Clear()
        _updatingSearch = False
        _searchActive = False
        _selectionBeforeSearch = Nothing
        PopulateTree(_topics)

        Dim node As TreeNode = FindNode(TopicTree.Nodes, topicId.Trim())
        If node Is Nothing Then
            Return False
        End If

        ' Setting SelectedNode raises AfterSelect, which displays the article and updates the
        ' ribbon highlight.
        TopicTree.SelectedNode = node
        node.EnsureVisible()
        Return True
    End Function

    ''' <summary>
    ''' Depth-first, parent before children. When Ids are duplicated, the first one found in that
    ''' order wins.
    ''' </summary>
    Private Shared Function FindTopic(topics As IEnumerable(Of BridgeHelpTopic),
                                      topicId As String) As BridgeHelpTopic
        For Each topic As BridgeHelpTopic In topics
            If String.Equals(topic.Id, topicId, StringComparison.Ordinal) Then
                Return topic
            End If

            Dim childMatch As BridgeHelpTopic = FindTopic(topic.Children, topicId)
            If childMatch IsNot Nothing Then
                Return childMatch
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Same pre-order search as FindTopic, but over the tree's nodes by Name, so it finds only
    ''' topics present in the current, possibly filtered, tree.
    ''' </summary>
    Private Shared Function FindNode(nodes As TreeNodeCollection, topicId As String) As TreeNode
        For Each node As TreeNode In nodes
            If String.Equals(node.Name, topicId, StringComparison.Ordinal) Then
                Return node
            End If

            Dim childMatch As TreeNode = FindNode(node.Nodes, topicId)
            If childMatch IsNot Nothing Then
                Return childMatch
            End If
        Next

        Return Nothing
    End Function

    Private Sub TopicTree_AfterSelect(sender As Object, e As TreeViewEventArgs)
        Dim topic As BridgeHelpTopic = TryCast(e.Node.Tag, BridgeHelpTopic)
        If topic Is Nothing Then
            Return
        End If

        DisplayTopic(topic)
    End Sub

    ''' <summary>
    ''' Fills the article pane and then points the external selection at the topic's target,
    ''' refreshing the host so the highlight appears. An empty target means there is no dedicated
    ''' button; an Id starting with "palette_" refers to the palette; any other Id refers to the
    ''' ribbon tab.
    ''' </summary>
    Private Sub DisplayTopic(topic As BridgeHelpTopic)
        ArticleTitle.Text = topic.Title
        ArticleText.Text = topic.Text
        IllustrationView.ShowIllustration(
            BridgeHelpIllustrationCatalog.GetIllustration(topic.Id))

        ' LoadTopicImage returns a fresh bitmap on every call, so the previous one belongs to this
        ' picture box and is disposed once it has been replaced.
        Dim oldImage As Image = ArticleIcon.Image
        ArticleIcon.Image = LoadTopicImage(topic.IconName)
        If oldImage IsNot Nothing Then
            oldImage.Dispose()
        End If

        BridgeHelpSelection.SelectTarget(topic.TargetId)
        If String.IsNullOrWhiteSpace(topic.TargetId) Then
            RibbonStatus.Text =
                "Палитра «Искусственные сооружения». Для этого раздела нет отдельной кнопки на ленте."
        ElseIf topic.TargetId.StartsWith("palette_", StringComparison.Ordinal) Then
            RibbonStatus.Text =
                "Соответствующая кнопка подсвечена в палитре «Искусственные сооружения»."
        Else
            RibbonStatus.Text =
                "Соответствующая кнопка подсвечена на вкладке «Torvonix»."
        End If
        RefreshRibbon()
    End Sub

    ''' <summary>
    ''' Tries the host's 32 px icon first, then a "&lt;name&gt;_32dp_1x.png" file in the candidate
    ''' folders, and returns Nothing when neither works. Each result is a new Bitmap copy, so
    ''' callers can dispose it without affecting the host's icon or keeping the file locked.
    ''' Failures at any source are swallowed and the next source is tried.
    ''' </summary>
    Private Shared Function LoadTopicImage(iconName As String) As Image
        Try
            If ApplicationHost.Current IsNot Nothing Then
                Dim sharedIcon As Image = ApplicationHost.Current.LoadIcon(iconName, 32)
                If sharedIcon IsNot Nothing Then
                    Return New Bitmap(sharedIcon)
                End If
            End If
        Catch
        End Try

        For Each candidate As String In CandidateIconPaths(iconName & "_32dp_1x.png")
            Try
                If File.Exists(candidate) Then
                    ' The file image is copied and then released by Using, so the file on disk is
                    ' not held open afterwards.
                    Using fileImage As Image = Image.FromFile(candidate)
                        Return New Bitmap(fileImage)
                    End Using
                End If
            Catch
            End Try
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Receives keys before the focused child because KeyPreview is on. Ctrl+F jumps to search; Esc
    ''' clears a non-empty query, which restores the full tree through TextChanged; Enter toggles
    ''' the selected node's expansion when the tree has focus.
    ''' </summary>
    Private Sub BridgeHelpDialog_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Control AndAlso e.KeyCode = Keys.F Then
            SearchBox.Focus()
            SearchBox.SelectAll()
            e.SuppressKeyPress = True
            Return
        End If

        If e.KeyCode = Keys.Escape AndAlso SearchBox.TextLength > 0 Then
            SearchBox.Clear()
            e.SuppressKeyPress = True
            Return
        End If

        If e.KeyCode = Keys.Enter AndAlso TopicTree.Focused AndAlso TopicTree.SelectedNode IsNot Nothing Then
            If TopicTree.SelectedNode.IsExpanded Then
                TopicTree.SelectedNode.Collapse()
            Else
                TopicTree.SelectedNode.Expand()
            End If
            e.SuppressKeyPress = True
        End If
    End Sub

    ''' <summary>
    ''' Asks the host to redraw its GUI so highlight changes show up; it does nothing without a
    ''' host, and exceptions from the host are ignored.
    ''' </summary>
    Private Shared Sub RefreshRibbon()
        Try
            If ApplicationHost.Current IsNot Nothing Then ApplicationHost.Current.RefreshGui()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Removes the ribbon highlight this dialog set, then releases the article icon that the dialog
    ''' owns.
    ''' </summary>
    Private Sub BridgeHelpDialog_FormClosed(sender As Object, e As FormClosedEventArgs)
        BridgeHelpSelection.Clear()
        RefreshRibbon()
        Dim oldImage As Image = ArticleIcon.Image
        ArticleIcon.Image = Nothing
        If oldImage IsNot Nothing Then
            oldImage.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Lazy pre-order walk yielding every topic at every depth, parents before their children.
    ''' </summary>
    Private Shared Iterator Function EnumerateTopics(
            topics As IEnumerable(Of BridgeHelpTopic)) As IEnumerable(Of BridgeHelpTopic)
        For Each topic As BridgeHelpTopic In topics
            Yield topic

            For Each child As BridgeHelpTopic In EnumerateTopics(topic.Children)
                Yield child
            Next
        Next
    End Function

    ''' <summary>
    ''' Lazy sequence: the folder of this assembly, then the application base folder, then the
    ''' current directory and each of its ancestors up to the root, each with an "Icons" subfolder.
    ''' Because LoadTopicImage returns on the first existing file, later paths are never generated
    ''' once one is found.
    ''' </summary>
    Private Shared Iterator Function CandidateIconPaths(fileName As String) As IEnumerable(Of String)
        Yield Path.Combine(Path.GetDirectoryName(GetType(BridgeHelpDialog).Assembly.Location),
                           "Icons", fileName)
        Yield Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Icons", fileName)

        Dim directory As DirectoryInfo = New DirectoryInfo(Environment.CurrentDirectory)
        While directory IsNot Nothing
            Yield Path.Combine(directory.FullName, "Icons", fileName)
            directory = directory.Parent
        End While
    End Function
End Class
