Imports System.Globalization
Imports System.IO
Imports System.Text
Imports BridgeSectionMenu.Messaging
Imports Topomatic.ApplicationPlatform
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities
Imports Topomatic.Visualization.Runtime

''' <summary>
''' The «Искусственные сооружения» palette (host common window "PanelProjectBridge_uid"): the bridges
''' of a bridges model and their elements, read from the structure records of the tagged entities,
''' with the element's properties, showing and selecting on the plan, recalculation, deletion of a
''' bridge or a category, the reports of a bridge and the pier cross-section window.
''' </summary>
Partial Public Class PanelProjectBridge

    ''' <summary>
    ''' The tree has four levels: bridge roots, category nodes, pier nodes (only under the supports
    ''' category) and element leaves. The menus, reports and deletion all check Kind to decide what
    ''' applies.
    ''' </summary>
    Private Enum NodeKind
        Bridge
        Category
        Pier
        Element
    End Enum

    ''' <summary>What a tree node stands for.</summary>
    Private NotInheritable Class NodeInfo
        Public Kind As NodeKind
        ''' <summary>
        ''' IdStructure of the tagged record, the same on every node of one bridge; PierNodes and
        ''' ResendPierWindows find a bridge's nodes by comparing it.
        ''' </summary>
        Public BridgeKey As String
        ''' <summary>The main axis record of the node's bridge (with its entity), or Nothing.</summary>
        Public Axis As StructureElement
        ''' <summary>
        ''' Set only on category nodes whose category ScopeOf maps; a value here is what enables
        ''' category deletion in the context menu and in DeleteSelected.
        ''' </summary>
        Public Scope As BridgeDeletionScope?
        ''' <summary>
        ''' Support number for nodes in the supports category and for pier nodes; 0 elsewhere.
        ''' Support records with no number also get 0 and are grouped under «Прочие элементы опор».
        ''' </summary>
        Public PierNumber As Integer
        ''' <summary>The element's record, or the pier axis record of a pier node.</summary>
        Public Data As StructureElement
        ''' <summary>
        ''' For a pier node this is the pier axis entity, which ShowOnSection and ResendPierWindows
        ''' need to be a DwgLine.
        ''' </summary>
        Public Entity As DwgEntity
    End Class

    ''' <summary>
    ''' The captions also serve as dictionary keys in CreateBridgeNode and as selectors in ScopeOf
    ''' and ClassifyByPolicy; a category node shows the caption followed by its element count.
    ''' </summary>
    Private Const CategoryStructure As String = "Сооружение"
    Private Const CategoryDeck As String = "Мостовое полотно"
    Private Const CategoryBeams As String = "Балки"
    Private Const CategoryMonolith As String = "Омоноличивание балок"
    Private Const CategorySupports As String = "Опоры"
    Private Const CategoryTransition As String = "Переходные плиты"
    Private Const CategoryFences As String = "Ограждения"
    Private Const CategoryConsoles As String = "Крайние консоли"
    Private Const CategoryCones As String = "Конусы"

    ''' <summary>
    ''' Order of the category nodes under a bridge. A category that CategoryOf returns but that is
    ''' absent here would never appear in the tree.
    ''' </summary>
    Private Shared ReadOnly CategoryOrder As String() = {
        CategoryStructure, CategoryDeck, CategoryBeams, CategoryMonolith, CategorySupports,
        CategoryTransition, CategoryFences, CategoryConsoles, CategoryCones}

    ''' <summary>
    ''' True while RefreshTree refills the combo box, so that SelectedIndexChanged does not rebuild
    ''' the tree on every change; RefreshTree then calls FillTree once itself.
    ''' </summary>
    Private _loading As Boolean
    ''' <summary>
    ''' Pier id (the support number as an invariant string) whose window currently highlights a
    ''' model, or Nothing when no highlight has been sent.
    ''' </summary>
    Private _highlightedPier As String

    ''' <summary>
    ''' The tree is first filled when the window handle is created, not here, so the host can build
    ''' the palette before a project is loaded. The other two handlers follow the pier windows and
    ''' help topics.
    ''' </summary>
    Public Sub New()
        BuildInterface()
        AddHandler HandleCreated, Sub() RefreshTree()
        AddHandler SectionMessageBus.SectionSelected, AddressOf PierWindowSelected
        AddHandler BridgeHelpSelection.SelectedTargetChanged, AddressOf HelpTargetChanged
    End Sub

#Region "Interface"

    Private Sub BuildInterface()
        Dock = DockStyle.Fill
        MinimumSize = New Size(260, 320)

        _models.Dock = DockStyle.Top
        _models.DropDownStyle = ComboBoxStyle.DropDownList
        _models.DisplayMember = NameOf(BridgeModelEntry.DisplayName)
        ' The selection of a different bridges model rebuilds the tree, except while RefreshTree
        ' is refilling the list.
        AddHandler _models.SelectedIndexChanged, Sub() If Not _loading Then FillTree()

        _toolbar.GripStyle = ToolStripGripStyle.Hidden
        _toolbar.Dock = DockStyle.Top
        ' Only buttons given an icon name receive a Name, and HelpTargetChanged highlights named
        ' items only.
        _toolbar.Items.Add(ToolButton("Обновить", "palette_refresh", Sub() RefreshTree()))
        _toolbar.Items.Add(ToolButton("Пересчёт", "palette_rebuild", Sub() RebuildSelected()))
        _toolbar.Items.Add(New ToolStripSeparator())
        _toolbar.Items.Add(ToolButton("Показать", Nothing, Sub() ShowSelected()))
        _toolbar.Items.Add(ToolButton("Выбрать", Nothing, Sub() SelectSelected()))
        _toolbar.Items.Add(New ToolStripSeparator())
        ' The same dropdown is opened from the context menu item «Отчёты» of a bridge node.
        Dim reports As New ToolStripDropDownButton("Отчёты") With {.Name = "palette_reports", .DropDown = _reportsMenu}
        _toolbar.Items.Add(reports)

        _reportsMenu.Items.Add("Точки опирания балок", Nothing, Sub() ShowReport(AddressOf BearingPointsReport))
        _reportsMenu.Items.Add("Отметки верха балок и толщина покрытия", Nothing, Sub() ShowReport(AddressOf BeamTopReport))
        _reportsMenu.Items.Add("Оси опор", Nothing, Sub() ShowReport(AddressOf SupportAxesReport))
        _reportsMenu.Items.Add("Деформационные зазоры", Nothing, Sub() ShowReport(AddressOf GapsReport))
        _reportsMenu.Items.Add(New ToolStripSeparator())
        _reportsMenu.Items.Add("Экспорт элементов в dwg…", Nothing, Sub() ExportElements())
        ' The handler runs on every opening, so the items follow the node selected at that moment.
        AddHandler _reportsMenu.Opening, Sub(sender, e)
                                             ' Reports belong to the bridge (root) nodes only.
                                             Dim info = SelectedInfo()
                                             For Each item As ToolStripItem In _reportsMenu.Items
                                                 item.Enabled = info IsNot Nothing AndAlso info.Kind = NodeKind.Bridge
                                             Next
                                         End Sub

        _tree.Dock = DockStyle.Fill
        ' The selected node stays highlighted while focus is on the plan or a dialog.
        _tree.HideSelection = False
        _tree.ContextMenuStrip = _menu
        AddHandler _tree.AfterSelect, Sub() SelectionChanged()
        ' A right click selects the node first, so that the context menu commands act on it.
        AddHandler _tree.NodeMouseClick, Sub(sender, e) If e.Button = MouseButtons.Right Then _tree.SelectedNode = e.Node
        AddHandler _tree.NodeMouseDoubleClick, Sub() ShowSelected()
        AddHandler _menu.Opening, AddressOf MenuOpening

        _properties.Dock = DockStyle.Fill
        _properties.ToolbarVisible = False
        _properties.HelpVisible = False
        _properties.PropertySort = PropertySort.Categorized

        _split.Dock = DockStyle.Fill
        _split.Orientation = Orientation.Horizontal
        _split.SplitterDistance = 260
        _split.Panel1.Controls.Add(_tree)
        _split.Panel2.Controls.Add(_properties)

        _status.Dock = DockStyle.Bottom
        _status.Height = 22
        _status.AutoEllipsis = True
        _status.TextAlign = ContentAlignment.MiddleLeft

        ' WinForms docks controls from the end of the collection backwards: the combo box takes
        ' the top edge, the toolbar sits below it, the status bar takes the bottom, and the split
        ' fills the rest. Changing this order changes the layout.
        Controls.Add(_split)
        Controls.Add(_status)
        Controls.Add(_toolbar)
        Controls.Add(_models)
    End Sub

    ''' <summary>The palette button of the help topic shown (named by its target) is highlighted; none once help clears it.</summary>
    Private Sub HelpTargetChanged(sender As Object, e As EventArgs)
        ' Color.Empty puts back the default back colour, so every named button except the one help
        ' points to loses its highlight.
        For Each item As ToolStripItem In _toolbar.Items
            If Not String.IsNullOrEmpty(item.Name) Then item.BackColor = If(BridgeHelpSelection.IsSelected(item.Name), Color.Gold, Color.Empty)
        Next
    End Sub

    ''' <summary>
    ''' Any failure to load the icon, including a missing host, is swallowed and the button stays
    ''' text only. The Name is set even when no icon is found.
    ''' </summary>
    Private Shared Function ToolButton(text As String, iconName As String, action As Action) As ToolStripButton
        Dim button As New ToolStripButton(text) With {.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText}
        If Not String.IsNullOrEmpty(iconName) Then
            button.Name = iconName
            Try
                Dim icon = If(ApplicationHost.Current Is Nothing, Nothing, ApplicationHost.Current.LoadIcon(iconName, 16))
                If icon IsNot Nothing Then button.Image = icon
            Catch
            End Try
        End If
        AddHandler button.Click, Sub() action()
        Return button
    End Function

    Private Sub MenuOpening(sender As Object, e As System.ComponentModel.CancelEventArgs)
        ' The menu is rebuilt on each opening from the selected node's NodeInfo.
        _menu.Items.Clear()
        ' The menu can open before the right-clicked node is selected (NodeMouseClick comes later on Mono).
        Dim clicked = _tree.GetNodeAt(_tree.PointToClient(Control.MousePosition))
        If clicked IsNot Nothing Then _tree.SelectedNode = clicked
        Dim info = SelectedInfo()
        ' Cancelling stops an empty menu from appearing over blank tree space.
        If info Is Nothing Then
            e.Cancel = True
            Return
        End If
        _menu.Items.Add("Показать", Nothing, Sub() ShowSelected())
        _menu.Items.Add("Выбрать элемент", Nothing, Sub() SelectSelected())
        ' Cross-section items appear for pier nodes and for 3D models of a numbered support. Only
        ' an element can be shown alone; a pier node offers only «all».
        If info.Kind = NodeKind.Pier OrElse (info.PierNumber > 0 AndAlso TypeOf info.Entity Is DwgModel3DElement) Then
            _menu.Items.Add(New ToolStripSeparator())
            If info.Kind = NodeKind.Element Then _menu.Items.Add("Показать на поперечнике", Nothing, Sub() ShowOnSection(False))
            _menu.Items.Add("Показать все на поперечнике", Nothing, Sub() ShowOnSection(True))
        End If
        ' Rebuild and the parameter commands need the bridge's axis record, which every node of a
        ' bridge without a readable axis lacks.
        If info.Axis IsNot Nothing Then
            _menu.Items.Add(New ToolStripSeparator())
            _menu.Items.Add("Пересчёт", Nothing, Sub() RebuildSelected())
            _menu.Items.Add("Параметры сооружения…", Nothing, Sub() RunCommand("BridgeStructureParameters"))
            _menu.Items.Add("Дорожная одежда…", Nothing, Sub() RunCommand("BridgeRoadPavement"))
        End If
        ' Deleting the whole bridge and the reports are offered on bridge roots only; category
        ' deletion only where ScopeOf gave a scope.
        If info.Kind = NodeKind.Bridge Then
            _menu.Items.Add(New ToolStripSeparator())
            _menu.Items.Add("Отчёты", Nothing, Sub() _reportsMenu.Show(Cursor.Position))
            _menu.Items.Add("Удалить сооружение", Nothing, Sub() DeleteSelected())
        ElseIf info.Kind = NodeKind.Category AndAlso info.Scope.HasValue Then
            _menu.Items.Add(New ToolStripSeparator())
            _menu.Items.Add("Удалить: " & _tree.SelectedNode.Text, Nothing, Sub() DeleteSelected())
        End If
    End Sub

#End Region

#Region "Tree"

    ''' <summary>Rereads the bridges models of the project and the tree of the selected one.</summary>
    Public Sub RefreshTree()
        ' The previously shown model is remembered so that it can be selected again by Id after
        ' the list is reloaded.
        Dim current = TryCast(_models.SelectedItem, BridgeModelEntry)
        Dim entries As List(Of BridgeModelEntry)
        Try
            ' A failure to read the models is shown in the status bar, and the palette goes on
            ' with an empty list, so the tree shows its «no model» message.
            entries = BridgePlanContextResolver.GetModels()
        Catch ex As Exception
            entries = New List(Of BridgeModelEntry)()
            SetStatus(ex.Message)
        End Try
        _loading = True
        Try
            _models.Items.Clear()
            For Each entry In entries
                _models.Items.Add(entry)
            Next
            ' The model is chosen in this order: the one shown before, then the one attached to
            ' the open plan view, then the first one.
            Dim selected = If(current Is Nothing, Nothing, entries.FirstOrDefault(Function(item) item.Id = current.Id))
            If selected Is Nothing Then
                Dim layer = BridgePlanContextResolver.Resolve(BridgePlanContextResolver.GetPlanView())
                If layer IsNot Nothing Then selected = entries.FirstOrDefault(Function(item) ReferenceEquals(item.Root, layer.BridgeModel))
            End If
            If selected Is Nothing Then selected = entries.FirstOrDefault()
            _models.SelectedItem = selected
        Finally
            ' Reset in Finally so that a failure here does not leave combo-box selection changes
            ' ignored for good.
            _loading = False
        End Try
        FillTree()
    End Sub

    ''' <summary>The bridges model shown in the palette, or Nothing.</summary>
    Private ReadOnly Property CurrentEntry As BridgeModelEntry
        Get
            Return TryCast(_models.SelectedItem, BridgeModelEntry)
        End Get
    End Property

    Private Sub FillTree()
        ' Under Mono a cleared tree keeps its selected node, detached: it has no path.
        Dim selectedPath = If(_tree.SelectedNode Is Nothing OrElse _tree.SelectedNode.TreeView Is Nothing, Nothing, _tree.SelectedNode.FullPath)
        _tree.BeginUpdate()
        Try
            _tree.Nodes.Clear()
            _properties.SelectedObject = Nothing
            Dim entry = CurrentEntry
            If entry Is Nothing OrElse entry.Root Is Nothing OrElse entry.Root.Drawing Is Nothing Then
                SetStatus("В проекте нет модели мостов.")
                Return
            End If
            ' Each bridge record groups the tagged entities of the drawing's active space by their
            ' structure id; the tree shows one root per record.
            Dim records = BridgeTaggedEntityIndex.Build(entry.Root.Drawing.ActiveSpace.Entities.OfType(Of DwgEntity)().ToList())
            ' Roots are sorted by caption, ignoring case, in the current culture.
            For Each record In records.Values.OrderBy(Function(item) BridgeCaption(item), StringComparer.CurrentCultureIgnoreCase)
                _tree.Nodes.Add(CreateBridgeNode(record))
            Next
            SetStatus(If(records.Count = 0, "В модели нет сооружений.", "Сооружений: " & records.Count.ToString(CultureInfo.CurrentCulture)))
            ' The earlier selection is found again by its full path. Category captions include
            ' their counts, so a path matches only while the count under that category is
            ' unchanged.
            If selectedPath IsNot Nothing Then
                Dim match = FindNode(_tree.Nodes, selectedPath)
                If match IsNot Nothing Then _tree.SelectedNode = match
            End If
        Finally
            _tree.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Depth first search that goes down only into nodes whose path is a prefix of the wanted one.
    ''' A prefix that leads nowhere, such as «Опора №1» when looking for «Опора №12», returns
    ''' Nothing and the search moves on to the next sibling.
    ''' </summary>
    Private Shared Function FindNode(nodes As TreeNodeCollection, path As String) As TreeNode
        For Each node As TreeNode In nodes
            If node.FullPath = path Then Return node
            If path.StartsWith(node.FullPath, StringComparison.Ordinal) Then
                Dim child = FindNode(node.Nodes, path)
                If child IsNot Nothing Then Return child
            End If
        Next
        Return Nothing
    End Function

    Private Shared Function BridgeCaption(record As BridgeTaggedEntityRecord) As String
        ' A blank or missing bridge name falls back to the structure id, so every root has a
        ' caption.
        If record.Bridge IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(record.Bridge.NameBridge) Then Return record.Bridge.NameBridge.Trim()
        Return record.IdStructure
    End Function

    Friend Function CreateBridgeNode(record As BridgeTaggedEntityRecord) As TreeNode
        Dim axis As StructureElement = Nothing
        ' When the axis record cannot be read, axis is set back to Nothing, and every node of the
        ' bridge carries no axis. Rebuilding, deleting and the reports are then refused for that
        ' bridge.
        If record.AxisEntity IsNot Nothing AndAlso Not BridgeTaggedEntityIndex.TryReadStructureData(record.AxisEntity, axis) Then axis = Nothing
        Dim bridgeNode As New TreeNode(BridgeCaption(record)) With {
            .Tag = New NodeInfo With {.Kind = NodeKind.Bridge, .BridgeKey = record.IdStructure, .Axis = axis, .Data = axis, .Entity = record.AxisEntity}}
        If axis Is Nothing Then bridgeNode.Text &= " (нет оси сооружения)"

        ' Elements are first collected per category caption, then added in CategoryOrder.
        Dim categories As New Dictionary(Of String, List(Of NodeInfo))(StringComparer.Ordinal)
        For Each entity In record.Entities
            Dim data As StructureElement = Nothing
            ' Entities whose structure record cannot be read are left out of the tree altogether.
            If Not BridgeTaggedEntityIndex.TryReadStructureData(entity, data) Then Continue For
            Dim category = CategoryOf(data)
            Dim items As List(Of NodeInfo) = Nothing
            If Not categories.TryGetValue(category, items) Then
                items = New List(Of NodeInfo)()
                categories.Add(category, items)
            End If
            ' The support number comes from the pier axis itself for an axis record, and from the
            ' NumberPillar key parameter for any other support record.
            items.Add(New NodeInfo With {
                .Kind = NodeKind.Element, .BridgeKey = record.IdStructure, .Axis = axis, .Data = data, .Entity = entity,
                .PierNumber = If(category <> CategorySupports, 0, If(data.Name = StructureElement.typeObject.axisPillar, Pillar.AxisNumber(data),
                                   PillarElement.ReadInteger(data.KeyParameter, "NumberPillar")))})
        Next

        For Each category In CategoryOrder
            Dim items As List(Of NodeInfo) = Nothing
            If Not categories.TryGetValue(category, items) Then Continue For
            Dim categoryNode As New TreeNode(category & " (" & items.Count.ToString(CultureInfo.CurrentCulture) & ")") With {
                .Tag = New NodeInfo With {.Kind = NodeKind.Category, .BridgeKey = record.IdStructure, .Axis = axis, .Scope = ScopeOf(category)}}
            If category = CategorySupports Then
                ' Piers are ordered by number, and the group with no positive number is sorted
                ' last by treating its key as Integer.MaxValue. For example, keys 3, 0 and 1 give
                ' «Опора №1», «Опора №3», then «Прочие элементы опор».
                For Each pier In items.GroupBy(Function(item) item.PierNumber).OrderBy(Function(group) If(group.Key > 0, group.Key, Integer.MaxValue))
                    ' The pier node takes its Data and Entity from the group's axis record. A
                    ' group without one has Entity Nothing, so ShowOnSection reports that the
                    ' support has no axis.
                    Dim pierAxis = pier.FirstOrDefault(Function(item) item.Data.Name = StructureElement.typeObject.axisPillar)
                    Dim caption = If(pier.Key > 0, "Опора №" & pier.Key.ToString(CultureInfo.CurrentCulture), "Прочие элементы опор")
                    If pierAxis IsNot Nothing AndAlso pierAxis.Data.ClassObject = StructureElement.classStructure.LastPillar Then caption &= " (крайняя)"
                    Dim pierNode As New TreeNode(caption) With {
                        .Tag = New NodeInfo With {.Kind = NodeKind.Pier, .BridgeKey = record.IdStructure, .Axis = axis, .PierNumber = pier.Key,
                                                  .Data = If(pierAxis Is Nothing, Nothing, pierAxis.Data), .Entity = If(pierAxis Is Nothing, Nothing, pierAxis.Entity)}}
                    AddElementNodes(pierNode, pier)
                    categoryNode.Nodes.Add(pierNode)
                Next
            Else
                AddElementNodes(categoryNode, items)
            End If
            bridgeNode.Nodes.Add(categoryNode)
        Next
        Return bridgeNode
    End Function

    Private Shared Sub AddElementNodes(parent As TreeNode, items As IEnumerable(Of NodeInfo))
        ' Elements are ordered by the numeric value of their type, then by caption, ignoring case.
        For Each item In items.OrderBy(Function(value) CInt(value.Data.Name)).ThenBy(Function(value) ElementCaption(value.Data), StringComparer.CurrentCultureIgnoreCase)
            parent.Nodes.Add(New TreeNode(ElementCaption(item.Data)) With {.Tag = item})
        Next
    End Sub

    Private Shared Function ElementCaption(data As StructureElement) As String
        Dim caption = StructureElement.GetDescription(data.Name)
        ' The label is appended only when it differs from the type description, ignoring case, so
        ' a label that repeats the type is not shown twice.
        If Not String.IsNullOrWhiteSpace(data.Label) AndAlso Not String.Equals(data.Label.Trim(), caption, StringComparison.CurrentCultureIgnoreCase) Then
            caption &= " — " & data.Label.Trim()
        End If
        Return caption
    End Function

    ''' <summary>The palette category of a record; the deletion scopes follow BridgeDeletionPolicy.</summary>
    Private Shared Function CategoryOf(data As StructureElement) As String
        ' The ranges written as X To Y take in every type whose numeric value lies between the
        ' two, so the grouping depends on the order of the typeObject enumeration. The explicit
        ' cases are checked before the deletion policy.
        Dim name = data.Name
        Select Case name
            Case StructureElement.typeObject.bridgeConeDesignPlan To StructureElement.typeObject.bridgeConeDesignStairRailingModel,
                 StructureElement.typeObject.bridgeConeDesignStairComponentModel
                Return CategoryCones
            Case StructureElement.typeObject.bridgeEdgeConsolePlan, StructureElement.typeObject.bridgeEdgeConsoleModel
                Return CategoryConsoles
            Case StructureElement.typeObject.transitionSlabPlan To StructureElement.typeObject.transitionSlabSleeperModel,
                 StructureElement.typeObject.axisTransitionSlab
                Return CategoryTransition
            Case StructureElement.typeObject.bridgeFencePlan To StructureElement.typeObject.bridgeFenceReflectorModel, StructureElement.typeObject.bridgeFenceRail
                Return CategoryFences
            Case StructureElement.typeObject.bridgeDeckPlan To StructureElement.typeObject.bridgeDeckSlabModel,
                 StructureElement.typeObject.bridgeDeckCoverModel, StructureElement.typeObject.bridgeDeckSlabPlan,
                 StructureElement.typeObject.axisBridgeDeck
                Return CategoryDeck
            Case StructureElement.typeObject.axisTrajectoryPlacementBeams
                Return CategoryBeams
        End Select
        Dim category As String = Nothing
        ' When ClassifyByPolicy has no body, VB drops the call and category stays Nothing. Pier
        ' axes still fall into supports below, and everything else falls into «Сооружение».
        ClassifyByPolicy(data, category)
        If category IsNot Nothing Then Return category
        If name = StructureElement.typeObject.axisPillar Then Return CategorySupports
        Return CategoryStructure
    End Function

    ''' <summary>Beams, monolith, transition slabs, fences and supports as BridgeDeletionPolicy tells them (PanelProjectBridge.Rebuild.vb).</summary>
    Partial Private Shared Sub ClassifyByPolicy(data As StructureElement, ByRef category As String)
    End Sub

    ''' <summary>
    ''' Only beams, beam monolith and supports can be deleted as a category; every other category
    ''' gets Nothing and no delete command.
    ''' </summary>
    Private Shared Function ScopeOf(category As String) As BridgeDeletionScope?
        Select Case category
            Case CategoryBeams : Return BridgeDeletionScope.Beams
            Case CategoryMonolith : Return BridgeDeletionScope.BeamMonolith
            Case CategorySupports : Return BridgeDeletionScope.Supports
            Case Else : Return Nothing
        End Select
    End Function

    Private Function SelectedInfo() As NodeInfo
        If _tree.SelectedNode Is Nothing Then Return Nothing
        Return TryCast(_tree.SelectedNode.Tag, NodeInfo)
    End Function

    ''' <summary>The entities under a node (the node's own first), without repeats.</summary>
    Private Shared Function EntitiesOf(node As TreeNode) As List(Of DwgEntity)
        Dim result As New List(Of DwgEntity)()
        Dim stack As New Stack(Of TreeNode)()
        stack.Push(node)
        While stack.Count > 0
            Dim current = stack.Pop()
            Dim info = TryCast(current.Tag, NodeInfo)
            If info IsNot Nothing AndAlso info.Entity IsNot Nothing AndAlso Not result.Contains(info.Entity) Then result.Add(info.Entity)
            For index = current.Nodes.Count - 1 To 0 Step -1
                stack.Push(current.Nodes(index))
            Next
        End While
        Return result
    End Function

    Private Sub SelectionChanged()
        Dim info = SelectedInfo()
        If info Is Nothing Then
            _properties.SelectedObject = Nothing
            Return
        End If
        ' The key is the entity's object id, or the bridge key for nodes without an entity. Nodes
        ' without a record are captioned with their tree text.
        Dim source As New BridgeSectionSource With {
            .Key = If(info.Entity Is Nothing, info.BridgeKey, info.Entity.ObjectID.ToString(CultureInfo.InvariantCulture)),
            .Entity = info.Entity,
            .Data = info.Data,
            .Caption = If(info.Data Is Nothing, _tree.SelectedNode.Text, StructureElement.GetDescription(info.Data.Name))}
        _properties.SelectedObject = New BridgeSectionSourcePropertyBag(source)
        HighlightOnSection(info)
    End Sub

#End Region

#Region "Selected bridge (ribbon status)"

    ''' <summary>
    ''' The main axis record of the bridge the selected node belongs to. False when nothing is
    ''' selected or the bridge has no readable axis.
    ''' </summary>
    Public Function TryGetSelectedBridgeAxis(ByRef axis As StructureElement) As Boolean
        axis = Nothing
        Dim info = SelectedInfo()
        ' An axis record is returned only when it still has its drawing entity.
        If info Is Nothing OrElse info.Axis Is Nothing OrElse info.Axis.DWGEntity Is Nothing Then Return False
        axis = info.Axis
        Return True
    End Function

#End Region

#Region "Plan: show and select"

    ''' <summary>The plan, its document window brought in front of a pier window or a sheet (unless bringForward is False).</summary>
    Private Function PlanView(Optional bringForward As Boolean = True) As Topomatic.Cad.View.CadView
        Dim view = BridgePlanContextResolver.GetPlanView()
        If view Is Nothing Then
            SetStatus("План проекта не открыт.")
            Return Nothing
        End If
        Dim window As IDocumentWindow = Nothing
        ' The plan window is brought to the front only when it is open and can be framed;
        ' otherwise the view is used as it stands.
        If bringForward AndAlso ApplicationHost.Current.ActiveProject.TryGetWindow(Consts.PlanWindow, window) AndAlso TypeOf window Is IFramableDocumentWindow Then DirectCast(window, IFramableDocumentWindow).Activate()
        Dim entry = CurrentEntry
        ' Attaching makes sure the plan view is bound to the model shown in the palette.
        If entry IsNot Nothing Then BridgePlanContextResolver.Attach(view, entry.Root)
        Return view
    End Function

    ''' <summary>Zooms the plan to the entities of the selected node.</summary>
    Private Sub ShowSelected()
        If _tree.SelectedNode Is Nothing Then Return
        Dim entities = EntitiesOf(_tree.SelectedNode)
        If entities.Count = 0 Then
            SetStatus("У элемента нет объектов на плане.")
            Return
        End If
        Dim view = PlanView()
        If view Is Nothing Then Return
        Dim found = False
        Dim bounds As BoundingBox2D = BoundingBox2D.Empty
        For Each entity In entities
            Dim box As BoundingBox2D
            ' An entity whose Bounds throws, or that gives NaN, infinite or negative extents, is
            ' skipped instead of spoiling the merged box.
            Try
                box = entity.Bounds
            Catch
                Continue For
            End Try
            If box.IsNan OrElse box.IsInfinity OrElse box.Width < 0 OrElse box.Height < 0 Then Continue For
            If Not found Then
                bounds = box
                found = True
            Else
                bounds = BoundingBox2D.CreateMerged(bounds, box)
            End If
        Next
        If Not found Then
            SetStatus("Границы элемента не определены.")
            Return
        End If
        ' The margin is 15 per cent of the larger side, but at least 1. A 40 by 10 box gets a
        ' margin of 6; a 4 by 2 box gets 1.
        Dim margin = Math.Max(1.0, Math.Max(bounds.Width, bounds.Height) * 0.15)
        bounds.Inflate(margin, margin)
        view.ZoomBounds(bounds)
        view.Invalidate()
    End Sub

    ''' <summary>Selects the entities of the selected node on the plan.</summary>
    Private Sub SelectSelected(Optional bringForward As Boolean = True)
        If _tree.SelectedNode Is Nothing Then Return
        Dim entities = EntitiesOf(_tree.SelectedNode)
        ' From a pier window, bringForward is False, so the pier window stays in front while the
        ' plan selection changes.
        Dim view = PlanView(bringForward)
        If view Is Nothing OrElse CurrentEntry Is Nothing Then Return
        Dim layer = BridgePlanContextResolver.Attach(view, CurrentEntry.Root)
        If layer Is Nothing Then Return
        ' The previous plan selection is replaced, not added to.
        layer.SelectionSet.Clear()
        For Each entity In entities
            layer.SelectionSet.Select(entity, True)
        Next
        view.Invalidate()
        SetStatus("Выбрано объектов: " & entities.Count.ToString(CultureInfo.CurrentCulture))
    End Sub

    ''' <summary>
    ''' A model picked in a pier window is selected as «Выбрать элемент» selects it: its tree node and
    ''' its entity on the plan, the pier window staying in front.
    ''' </summary>
    Private Sub PierWindowSelected(sender As Object, e As SectionSelectionEventArgs)
        ' The ids from the pier window are compared with the ObjectID strings of element nodes.
        Dim node = FindEntityNode(_tree.Nodes, e.ModelIds)
        ' A model drawn by a command since the tree was filled is found once the tree is refreshed.
        If node Is Nothing AndAlso e.ModelIds.Length > 0 Then
            RefreshTree()
            ' The tree is refreshed at most once per event; if the model is still not found,
            ' nothing is selected.
            node = FindEntityNode(_tree.Nodes, e.ModelIds)
        End If
        If node Is Nothing Then Return
        _tree.SelectedNode = node
        SelectSelected(False)
    End Sub

    Private Shared Function FindEntityNode(nodes As TreeNodeCollection, ids As String()) As TreeNode
        ' Pre-order search that returns the first element node whose entity id is listed; pier
        ' nodes are not matched even when they hold the same axis entity.
        For Each node As TreeNode In nodes
            Dim info = TryCast(node.Tag, NodeInfo)
            If info IsNot Nothing AndAlso info.Kind = NodeKind.Element AndAlso info.Entity IsNot Nothing AndAlso
               ids.Contains(info.Entity.ObjectID.ToString(CultureInfo.InvariantCulture)) Then Return node
            Dim child = FindEntityNode(node.Nodes, ids)
            If child IsNot Nothing Then Return child
        Next
        Return Nothing
    End Function

#End Region

#Region "Recalculation and deletion"

    Private Shared ReadOnly Property TemplateXml As String
        Get
            Dim path = IO.Path.Combine(ApplicationMessages.QuavatraFilesPath, "ProjectStyles.xml")
            ' When the styles file is missing, an empty string is passed on to the rebuild instead
            ' of a path.
            Return If(File.Exists(path), path, String.Empty)
        End Get
    End Property

    ''' <summary>Rebuilds the selected bridge from its stored parameters.</summary>
    Private Sub RebuildSelected()
        Dim info = SelectedInfo()
        Dim entry = CurrentEntry
        ' Any node of a bridge works here, because every node carries the bridge's axis record.
        If info Is Nothing OrElse info.Axis Is Nothing OrElse entry Is Nothing Then
            SetStatus("Выберите сооружение.")
            Return
        End If
        Try
            Cursor.Current = Cursors.WaitCursor
            Dim bridge = info.Axis.getBridge()
            If bridge Is Nothing Then Throw New InvalidOperationException("Не удалось прочитать параметры сооружения.")
            Dim alignment As Topomatic.Alg.Alignment = Nothing
            ' The alignment is looked up by the name stored in the bridge parameters; a name not
            ' in the project stops the rebuild with a message.
            If Not FuncAlignment.getAlignmentByName(bridge.AlignmentName, alignment) OrElse alignment Is Nothing Then
                Throw New InvalidOperationException("Трасса «" & bridge.AlignmentName & "» не найдена в проекте.")
            End If
            Dim done = False
            RebuildAll(entry.Root, info.Axis, alignment, TemplateXml, done)
            ' done stays False when RebuildAll has no body, so the user is told that the rebuild
            ' did not run.
            If Not done Then Throw New InvalidOperationException("Пересчёт сооружения недоступен в этой сборке.")
            ' The pier nodes are captured before AfterModelChange rebuilds the tree, because
            ' ResendPierWindows compares the piers before and after the change.
            Dim piers = PierNodes(info.BridgeKey)
            AfterModelChange()
            ResendPierWindows(info.BridgeKey, info.Axis, piers)
            SetStatus("Сооружение пересчитано.")
        Catch ex As Exception
            ShowError(ex)
        Finally
            ' The wait cursor is reset in Finally, so an error does not leave it showing.
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    ''' <summary>BridgeRebuildService.RebuildAll (PanelProjectBridge.Rebuild.vb); done tells that it ran.</summary>
    Partial Private Shared Sub RebuildAll(root As MirobexBridgesModel, axis As StructureElement, alignment As Topomatic.Alg.Alignment, templateXml As String, ByRef done As Boolean)
    End Sub

    ''' <summary>
    ''' BridgeRebuildService.RemoveBridge, or RemoveBridgeComponents for a scope
    ''' (PanelProjectBridge.Rebuild.vb); done tells that it ran.
    ''' </summary>
    Partial Private Shared Sub Remove(root As MirobexBridgesModel, axis As StructureElement, scope As BridgeDeletionScope?, ByRef done As Boolean)
    End Sub

    ''' <summary>Deletes the selected bridge, or the beams, supports or beam monolith of its category.</summary>
    Private Sub DeleteSelected()
        Dim info = SelectedInfo()
        Dim entry = CurrentEntry
        If info Is Nothing OrElse entry Is Nothing OrElse info.Axis Is Nothing Then Return
        Dim question As String
        ' Element and pier nodes return quietly; only bridge roots and scoped categories can be
        ' deleted.
        If info.Kind = NodeKind.Bridge Then
            question = "Удалить сооружение «" & _tree.SelectedNode.Text & "» со всеми элементами?"
        ElseIf info.Kind = NodeKind.Category AndAlso info.Scope.HasValue Then
            question = "Удалить элементы категории «" & _tree.SelectedNode.Text & "»?"
        Else
            Return
        End If
        If MessageBox.Show(FindForm(), question, "Искусственные сооружения", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Try
            Dim done = False
            ' The piers are taken before the removal, for the same reason as in RebuildSelected.
            Dim piers = PierNodes(info.BridgeKey)
            ' A bridge node passes no scope, which removes the whole bridge; a category node
            ' passes its scope.
            Remove(entry.Root, info.Axis, If(info.Kind = NodeKind.Bridge, CType(Nothing, BridgeDeletionScope?), info.Scope), done)
            If Not done Then Throw New InvalidOperationException("Удаление сооружения недоступно в этой сборке.")
            AfterModelChange()
            ResendPierWindows(info.BridgeKey, info.Axis, piers)
            SetStatus("Удалено.")
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The tree is refilled from the drawing, the plan is redrawn and the host GUI is refreshed, so
    ''' all three show the changed model.
    ''' </summary>
    Private Sub AfterModelChange()
        FillTree()
        Dim view = BridgePlanContextResolver.GetPlanView()
        If view IsNot Nothing Then view.Invalidate()
        If ApplicationHost.Current IsNot Nothing Then ApplicationHost.Current.RefreshGui()
    End Sub

    Private Sub RunCommand(commandId As String)
        Try
            If ApplicationHost.Current Is Nothing Then Return
            ApplicationHost.Current.Plugins.Execute(commandId)
            ' The tree is reread once Execute returns, so changes the command made to the model
            ' appear.
            RefreshTree()
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

#End Region

#Region "Pier cross-section window"

    ''' <summary>The support nodes of a bridge in the current tree, by support number.</summary>
    Private Function PierNodes(bridgeKey As String) As Dictionary(Of Integer, TreeNode)
        ' Only the third level of the matching bridge is scanned, and only pier nodes with a
        ' positive number are kept. Element nodes under other categories are skipped by their
        ' Kind.
        Dim result As New Dictionary(Of Integer, TreeNode)()
        For Each bridgeNode As TreeNode In _tree.Nodes
            Dim info = TryCast(bridgeNode.Tag, NodeInfo)
            If info Is Nothing OrElse info.BridgeKey <> bridgeKey Then Continue For
            For Each categoryNode As TreeNode In bridgeNode.Nodes
                For Each pierNode As TreeNode In categoryNode.Nodes
                    Dim pier = TryCast(pierNode.Tag, NodeInfo)
                    If pier IsNot Nothing AndAlso pier.Kind = NodeKind.Pier AndAlso pier.PierNumber > 0 Then result(pier.PierNumber) = pierNode
                Next
            Next
        Next
        Return result
    End Function

    Private Function FindPierNode(info As NodeInfo) As TreeNode
        ' The walk goes up from the selected node, so it finds the pier node itself or the pier
        ' above a selected element.
        Dim node = _tree.SelectedNode
        While node IsNot Nothing
            Dim current = TryCast(node.Tag, NodeInfo)
            If current IsNot Nothing AndAlso current.Kind = NodeKind.Pier Then Return node
            node = node.Parent
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' Sends the selected pier model, or all the pier's models, to the pier cross-section window,
    ''' cut along the support axis, with the project and ground surfaces of the bridge.
    ''' </summary>
    Private Sub ShowOnSection(all As Boolean)
        Dim info = SelectedInfo()
        Dim pierNode = FindPierNode(info)
        If info Is Nothing OrElse pierNode Is Nothing Then Return
        Dim pier = DirectCast(pierNode.Tag, NodeInfo)
        Dim axisLine = TryCast(pier.Entity, DwgLine)
        If axisLine Is Nothing OrElse pier.PierNumber <= 0 Then
            SetStatus("У опоры нет оси.")
            Return
        End If
        ' The support number is also the id of that support's cross-section window;
        ' ResendPierWindows looks windows up by the same id.
        Dim pierId = pier.PierNumber.ToString(CultureInfo.InvariantCulture)
        Dim projectSurface As Topomatic.Sfc.Surface = Nothing
        Dim groundSurface As Topomatic.Sfc.Surface = Nothing
        ' A surface that cannot be resolved is sent as Nothing.
        ResolveSurfaces(info.Axis, projectSurface, groundSurface)
        Try
            If all Then
                ' «Show all» sends every 3D model under the pier node, in tree order.
                Dim models = EntitiesOf(pierNode).OfType(Of DwgModel3DElement)().ToList()
                If models.Count = 0 Then
                    SetStatus("У опоры нет 3D-моделей.")
                    Return
                End If
                SectionMessageBus.RaiseShowOnWindowAllSectionModels(pierId, axisLine, models, projectSurface, groundSurface)
            Else
                Dim model = TryCast(info.Entity, DwgModel3DElement)
                If model Is Nothing Then Return
                SectionMessageBus.RaiseShowOnWindowSectionSelectedModel(pierId, axisLine, model, projectSurface, groundSurface)
            End If
            ' The window content has just been replaced, so no highlight is remembered for it any
            ' more.
            _highlightedPier = Nothing
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A rebuild or a deletion replaces the entities a pier window holds: each open window of the
    ''' bridge's piers (piers: the tree before) gets the models the pier has now, none when it is gone.
    ''' </summary>
    Private Sub ResendPierWindows(bridgeKey As String, axis As StructureElement, piers As Dictionary(Of Integer, TreeNode))
        ' Without a host or active project no window can be looked up, and nothing is sent.
        Dim project = If(ApplicationHost.Current Is Nothing, Nothing, ApplicationHost.Current.ActiveProject)
        If project Is Nothing Then Return
        Dim projectSurface As Topomatic.Sfc.Surface = Nothing
        Dim groundSurface As Topomatic.Sfc.Surface = Nothing
        ResolveSurfaces(axis, projectSurface, groundSurface)
        Dim current = PierNodes(bridgeKey)
        For Each pair In piers
            Dim pierId = pair.Key.ToString(CultureInfo.InvariantCulture)
            Dim window As IDocumentWindow = Nothing
            ' Only supports whose window is open are resent; supports that appeared with the
            ' change and had no node before are not.
            If Not project.TryGetWindow(pierId, window) Then Continue For
            Dim node As TreeNode = Nothing
            ' A support that is gone falls back to its old node. The ReferenceEquals test below
            ' then sends an empty model list, so the window is cleared but keeps the old axis line
            ' to cut along.
            If Not current.TryGetValue(pair.Key, node) Then node = pair.Value
            Dim models = If(ReferenceEquals(node, pair.Value), New List(Of DwgModel3DElement)(), EntitiesOf(node).OfType(Of DwgModel3DElement)().ToList())
            Dim line = TryCast(DirectCast(node.Tag, NodeInfo).Entity, DwgLine)
            If line IsNot Nothing Then SectionMessageBus.RaiseShowOnWindowAllSectionModels(pierId, line, models, projectSurface, groundSurface)
        Next
    End Sub

    ''' <summary>A selected pier model is highlighted in its pier's window; other nodes clear it.</summary>
    Private Sub HighlightOnSection(info As NodeInfo)
        ' Errors only reach the status bar, so a failing pier window never blocks the tree
        ' selection.
        Try
            If info.Kind = NodeKind.Element AndAlso info.PierNumber > 0 AndAlso TypeOf info.Entity Is DwgModel3DElement Then
                Dim pierId = info.PierNumber.ToString(CultureInfo.InvariantCulture)
                ' When the selection moves to another pier, that pier's window loses its highlight
                ' first; within the same pier, the new highlight is simply sent.
                If _highlightedPier IsNot Nothing AndAlso _highlightedPier <> pierId Then SectionMessageBus.RaiseClearHighlightSectionModel(_highlightedPier)
                SectionMessageBus.RaiseHighlightSectionModel(pierId, info.Entity.ObjectID)
                _highlightedPier = pierId
            ElseIf _highlightedPier IsNot Nothing Then
                SectionMessageBus.RaiseClearHighlightSectionModel(_highlightedPier)
                _highlightedPier = Nothing
            End If
        Catch ex As Exception
            SetStatus(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The project surface (the beams' surface reference, else the alignment's surface) and the
    ''' ground surface of the bridge; a surface that cannot be found stays Nothing.
    ''' </summary>
    Private Sub ResolveSurfaces(axis As StructureElement, ByRef projectSurface As Topomatic.Sfc.Surface, ByRef groundSurface As Topomatic.Sfc.Surface)
        Dim bridge As Bridges = If(axis Is Nothing, Nothing, axis.getBridge())
        Dim entry = CurrentEntry
        If bridge Is Nothing OrElse entry Is Nothing Then Return
        Try
            ' With no beam surface reference, the project surface of the bridge's alignment is
            ' used instead.
            Dim reference = FuncSurface.getBeamSurfaceReference(axis.IdStructure, bridge)
            projectSurface = If(reference.Length > 0,
                                FuncSurface.requireSurface(entry.Root.Arrangement, reference, "Проектная поверхность"),
                                FuncAlignment.getSurfaceToAlignment(bridge.AlignmentName))
        Catch
            projectSurface = Nothing
        End Try
        Try
            If Not String.IsNullOrWhiteSpace(bridge.EarthSurfaceName) Then
                groundSurface = FuncSurface.requireSurface(entry.Root.Arrangement, bridge.EarthSurfaceName.Trim(), "Поверхность земли")
            End If
        Catch
            groundSurface = Nothing
        End Try
    End Sub

#End Region

#Region "Reports"

    ''' <summary>The bridge of the selected root node and its objects, or Nothing with a message.</summary>
    Private Function SelectedBridgeObjects(ByRef bridge As Bridges) As Dictionary(Of StructureElement.typeObject, List(Of StructureElement))
        Dim info = SelectedInfo()
        ' Reports are built for bridge roots only; a child node produces a status message, not a
        ' report.
        If info Is Nothing OrElse info.Kind <> NodeKind.Bridge OrElse info.Axis Is Nothing Then
            SetStatus("Выберите сооружение (корневой узел).")
            Return Nothing
        End If
        bridge = info.Axis.getBridge()
        ' The exception is caught by ShowReport and shown to the user.
        If bridge Is Nothing Then Throw New InvalidOperationException("Не удалось прочитать параметры сооружения.")
        Return bridge.getBridgeObjects(info.Axis.DWGEntity)
    End Function

    Private Sub ShowReport(build As Func(Of Bridges, Dictionary(Of StructureElement.typeObject, List(Of StructureElement)), DataTable))
        Try
            Dim bridge As Bridges = Nothing
            Dim objects = SelectedBridgeObjects(bridge)
            If objects Is Nothing Then Return
            Dim table = build(bridge, objects)
            ' The table title gets the bridge caption added, so both the window title and the
            ' header name the bridge.
            table.TableName = table.TableName & " — " & _tree.SelectedNode.Text
            Using form As New ReportForm(table)
                form.ShowDialog(FindForm())
            End Using
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Shared Function NewTable(title As String, ParamArray columns As String()) As DataTable
        ' Every column is a string column, so the formatted numbers are shown and written to CSV
        ' exactly as built.
        Dim table As New DataTable(title)
        For Each column In columns
            table.Columns.Add(column, GetType(String))
        Next
        Return table
    End Function

    Private Shared Function Number(value As Double, Optional decimals As Integer = 3) As String
        ' NaN and infinite values become empty cells. Otherwise the value is written with three
        ' decimals by default, in the current culture, so 12.3456 shows as 12.346 or 12,346
        ' depending on the decimal separator.
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then Return String.Empty
        Return value.ToString("F" & decimals.ToString(CultureInfo.InvariantCulture), CultureInfo.CurrentCulture)
    End Function

    ''' <summary>The two ends of a line or polyline entity; False for other entities.</summary>
    Private Shared Function TryGetEnds(entity As DwgEntity, ByRef first As Vector3D, ByRef last As Vector3D) As Boolean
        Dim line = TryCast(entity, DwgLine)
        If line IsNot Nothing Then
            first = line.StartPoint
            last = line.EndPoint
            Return True
        End If
        Dim polyline = TryCast(entity, DwgPolyline)
        ' Both ends of a polyline take its single Elevation as Z. An empty polyline returns False,
        ' and the caller skips the record.
        If polyline IsNot Nothing AndAlso polyline.Count > 0 Then
            first = New Vector3D(polyline(0).Vertex, polyline.Elevation)
            last = New Vector3D(polyline(polyline.Count - 1).Vertex, polyline.Elevation)
            Return True
        End If
        Return False
    End Function

    ''' <summary>The beams by span and row with their axis records.</summary>
    Private Shared Iterator Function Beams(bridge As Bridges, objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement))) As IEnumerable(Of Tuple(Of BeamI, StructureElement))
        ' Spans, then rows, are walked in ascending key order; a record without a BeamI is
        ' skipped.
        For Each span In bridge.getBeams(objects).OrderBy(Function(pair) pair.Key)
            For Each row In span.Value.OrderBy(Function(pair) pair.Key)
                Dim beam = row.Value.getBeamI()
                If beam IsNot Nothing Then Yield Tuple.Create(beam, row.Value)
            Next
        Next
    End Function

    ''' <summary>Bearing points: the two ends of every beam axis.</summary>
    Private Shared Function BearingPointsReport(bridge As Bridges, objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement))) As DataTable
        Dim table = NewTable("Точки опирания балок", "Пролёт", "Ряд", "Марка", "Точка", "X", "Y", "Z")
        For Each item In Beams(bridge, objects)
            Dim first, last As Vector3D
            If Not TryGetEnds(item.Item2.DWGEntity, first, last) Then Continue For
            ' Two rows are added per beam, the start and the end of its axis entity.
            For Each point In {Tuple.Create("Начало", first), Tuple.Create("Конец", last)}
                table.Rows.Add(item.Item1.numberProlet.ToString(CultureInfo.CurrentCulture), item.Item1.numberRow.ToString(CultureInfo.CurrentCulture),
                               item.Item1.model, point.Item1, Number(point.Item2.X), Number(point.Item2.Y), Number(point.Item2.Z))
            Next
        Next
        Return table
    End Function

    ''' <summary>
    ''' Beam tops and cover: the top lies height plus top plate above the axis, the cover is the
    ''' beam's offset below the project surface (CalculationBeams.correctElevation).
    ''' </summary>
    Private Shared Function BeamTopReport(bridge As Bridges, objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement))) As DataTable
        Dim table = NewTable("Отметки верха балок и толщина покрытия", "Пролёт", "Ряд", "Марка", "Верх в начале, м", "Верх в конце, м", "Толщина покрытия, мм")
        For Each item In Beams(bridge, objects)
            Dim first, last As Vector3D
            If Not TryGetEnds(item.Item2.DWGEntity, first, last) Then Continue For
            ' With an axis Z of 100, a height of 1.2 and a top plate of 0.2, the top is 101.400.
            ' An offsetSurface of 0.11 m gives a cover of 110 mm.
            Dim depth = item.Item1.height + item.Item1.heightTopPlate
            table.Rows.Add(item.Item1.numberProlet.ToString(CultureInfo.CurrentCulture), item.Item1.numberRow.ToString(CultureInfo.CurrentCulture),
                           item.Item1.model, Number(first.Z + depth), Number(last.Z + depth), Number(item.Item1.offsetSurface * 1000.0, 0))
        Next
        Return table
    End Function

    Friend Shared Function SupportAxesReport(bridge As Bridges, objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement))) As DataTable
        Dim table = NewTable("Оси опор", "Опора", "Тип", "Начало X", "Начало Y", "Конец X", "Конец Y", "Длина, м")
        For Each pair In bridge.getPillars(objects, Nothing).OrderBy(Function(item) item.Key)
            ' Take(1) leaves out a support with no records, and reads only the first record of any
            ' other.
            For Each axis In pair.Value.Take(1) ' Bridges.getPillars: item 0 is the axis record
                Dim first, last As Vector3D
                If Not TryGetEnds(axis.DWGEntity, first, last) Then Continue For
                table.Rows.Add(pair.Key.ToString(CultureInfo.CurrentCulture),
                               If(axis.ClassObject = StructureElement.classStructure.LastPillar, "крайняя", "промежуточная"),
                               Number(first.X), Number(first.Y), Number(last.X), Number(last.Y),
                               Number(New Vector2D(last.X - first.X, last.Y - first.Y).Length))
            Next
        Next
        Return table
    End Function

    Private Shared Function GapsReport(bridge As Bridges, objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement))) As DataTable
        Dim table = NewTable("Деформационные зазоры", "Опора", "Зазор слева, мм", "Зазор справа, мм", "Минимальный зазор, мм")
        For Each pair In bridge.getPillars(objects, Nothing).OrderBy(Function(item) item.Key)
            ' Skip(Count - 1) yields only the last record, so each support gives at most one row.
            For Each axis In pair.Value.Skip(pair.Value.Count - 1) ' the last record carries the Pillar parameters
                Dim pillar = axis.getPillar()
                If pillar Is Nothing Then Continue For
                ' Clearances are stored in metres and shown in whole millimetres; 0.05 gives 50.
                table.Rows.Add(pair.Key.ToString(CultureInfo.CurrentCulture), Number(pillar.Clearence * 1000.0, 0),
                               Number(pillar.RightClearence * 1000.0, 0), Number(pillar.MinClearence * 1000.0, 0))
            Next
        Next
        Return table
    End Function

    ''' <summary>Writes copies of every entity of the selected bridge to a DWG file (host DWG export).</summary>
    Private Sub ExportElements()
        Dim info = SelectedInfo()
        ' Only a bridge root can be exported; the export takes every entity under it.
        If info Is Nothing OrElse info.Kind <> NodeKind.Bridge Then
            SetStatus("Выберите сооружение (корневой узел).")
            Return
        End If
        Try
            Dim entities = EntitiesOf(_tree.SelectedNode)
            If entities.Count = 0 Then
                SetStatus("У сооружения нет объектов.")
                Return
            End If
            Dim path = FuncFiles.FuncSaveFilePathName("Экспорт элементов в dwg", "AutoCAD files (*.dwg)|*.dwg|All files (*.*)|*.*")
            ' A cancelled file dialog gives an empty path, and the export stops without a message.
            If String.IsNullOrWhiteSpace(path) Then Return
            Dim provider = Topomatic.Acax.Export.DrawingExportProvider.GetProvider("DWG")
            If provider Is Nothing Then Throw New InvalidOperationException("Провайдер экспорта DWG недоступен.")
            ' Clones of the entities go into a temporary drawing, which is disposed once the DWG
            ' provider has saved it.
            Using target As New Drawing()
                For Each entity In entities
                    target.ActiveSpace.Entities.Add(entity.Clone())
                Next
                provider.SaveToFile(path, target)
            End Using
            SetStatus("Элементы экспортированы: " & path)
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>A report table with saving as CSV.</summary>
    Private NotInheritable Class ReportForm
        Inherits Form

        Private ReadOnly _table As DataTable
        Private ReadOnly _style As New BridgeModernDialogStyle()

        Public Sub New(table As DataTable)
            _table = table
            Text = table.TableName
            _style.ConfigureForm(Me, New Size(820, 560), New Size(560, 360))
            StartPosition = FormStartPosition.CenterParent
            Dim grid As New DataGridView()
            _style.ConfigureGrid(grid, True)
            grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            grid.DataSource = table
            Dim body = _style.CreateCard(8)
            body.Controls.Add(grid)
            ' The save button is enabled only when the table has rows.
            Dim footer = _style.CreateFooter("Сохранить CSV…", AddressOf SaveCsv, Me, table.Rows.Count > 0)
            Controls.Add(_style.CreateRoot(
                _style.CreateHeader(table.TableName, "Строк: " & table.Rows.Count.ToString(CultureInfo.CurrentCulture)),
                body, footer))
            ' The dialog style is disposed together with the form.
            AddHandler Disposed, Sub() _style.Dispose()
        End Sub

        Private Sub SaveCsv(sender As Object, e As EventArgs)
            Dim path = FuncFiles.FuncSaveFilePathName("Сохранить отчёт", "CSV (*.csv)|*.csv|All files (*.*)|*.*")
            If String.IsNullOrWhiteSpace(path) Then Return
            Try
                ' The file is written as UTF-8 with a byte order mark, so programs that look for
                ' it read the Cyrillic headers correctly.
                File.WriteAllText(path, ToCsv(_table), New UTF8Encoding(True))
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Sub

        Friend Shared Function ToCsv(table As DataTable) As String
            Dim builder As New StringBuilder()
            ' Semicolons separate the fields: the header row first, then one line per row, with
            ' values converted in the current culture.
            builder.AppendLine(String.Join(";", table.Columns.Cast(Of DataColumn)().Select(Function(column) Quote(column.ColumnName))))
            For Each row As DataRow In table.Rows
                builder.AppendLine(String.Join(";", row.ItemArray.Select(Function(value) Quote(Convert.ToString(value, CultureInfo.CurrentCulture)))))
            Next
            Return builder.ToString()
        End Function

        Private Shared Function Quote(value As String) As String
            If value Is Nothing Then Return String.Empty
            ' A value is quoted only if it contains a semicolon, a quote or a line break; inner
            ' quotes are doubled, so a"b becomes "a""b".
            If value.IndexOfAny({";"c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0 Then Return value
            Return """" & value.Replace("""", """""") & """"
        End Function
    End Class

#End Region

    Private Sub SetStatus(text As String)
        _status.Text = text
    End Sub

    ''' <summary>
    ''' The error goes both to the status bar and to a message box owned by the palette's form.
    ''' </summary>
    Private Sub ShowError(ex As Exception)
        SetStatus(ex.Message)
        MessageBox.Show(FindForm(), ex.Message, "Искусственные сооружения", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

End Class
