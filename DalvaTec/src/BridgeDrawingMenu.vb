''' <summary>
''' Контекстные меню выбора типа чертежа моста.
''' </summary>
Friend NotInheritable Class BridgeDrawingMenu
    ''' <summary>
    ''' Private, so the class is used only through its shared factory methods.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds a menu with one item per bridge drawing kind; each click calls onSelected with that
    ''' item's kind.
    ''' </summary>
    Friend Shared Function Create(onSelected As Action(Of BridgeDrawingKind)) As ContextMenuStrip
        If onSelected Is Nothing Then
            Throw New ArgumentNullException(NameOf(onSelected))
        End If
        Dim menu As New ContextMenuStrip()
        AddItem(menu, "План моста", BridgeDrawingKind.Plan, onSelected)
        AddItem(menu, "Общий вид с продольным и поперечным разрезами", BridgeDrawingKind.General, onSelected)
        AddItem(menu, "Поперечник мостового полотна", BridgeDrawingKind.DeckCrossSection, onSelected)
        Return menu
    End Function

    ''' <summary>
    ''' Меню строительства моста с технологической командой в стандартной лаборатории.
    ''' </summary>
    Friend Shared Function CreateWithCube(onSelected As Action(Of BridgeDrawingKind), onCube As Action) As ContextMenuStrip
        ' Only onCube is checked here, because Create checks onSelected. A separator and the cube
        ' laboratory item follow the three drawing kinds.
        If onCube Is Nothing Then
            Throw New ArgumentNullException(NameOf(onCube))
        End If
        Dim menu As ContextMenuStrip = Create(onSelected)
        menu.Items.Add(New ToolStripSeparator())
        Dim laboratory As New ToolStripMenuItem("Лаборатория чертежей — куб")
        AddHandler laboratory.Click, Sub(sender As Object, e As EventArgs) onCube()
        menu.Items.Add(laboratory)
        Return menu
    End Function

    ''' <summary>
    ''' Меню строительства с технологическими командами в стандартной лаборатории чертежей.
    ''' </summary>
    Friend Shared Function CreateWithSupport(onSelected As Action(Of BridgeDrawingKind), onCube As Action, onSupport As Action) As ContextMenuStrip
        ' Builds on CreateWithCube and appends the support item directly after the cube item, with
        ' no separator in between.
        If onSupport Is Nothing Then
            Throw New ArgumentNullException(NameOf(onSupport))
        End If
        Dim menu As ContextMenuStrip = CreateWithCube(onSelected, onCube)
        Dim laboratory As New ToolStripMenuItem("Опора — связанный чертёж")
        AddHandler laboratory.Click, Sub(sender As Object, e As EventArgs) onSupport()
        menu.Items.Add(laboratory)
        Return menu
    End Function

    ''' <summary>
    ''' Меню строительства: чертежи моста и технологические команды лаборатории.
    ''' </summary>
    Friend Shared Function CreateWithProjection(onSelected As Action(Of BridgeDrawingKind), onCube As Action, onSupport As Action, onProjection As Action(Of DalvaTec.DrawingCore.ProjectionDrawingKind)) As ContextMenuStrip
        If onProjection Is Nothing Then
            Throw New ArgumentNullException(NameOf(onProjection))
        End If
        ' The resulting order is the three drawing kinds, a separator, the cube and support items,
        ' and then a submenu whose two items pass their projection kind to onProjection.
        Dim menu As ContextMenuStrip = CreateWithSupport(onSelected, onCube, onSupport)
        Dim projectionGroup As New ToolStripMenuItem("Проекционные чертежи")
        Dim bridgePlan As New ToolStripMenuItem("План моста — вид сверху")
        AddHandler bridgePlan.Click, Sub(sender As Object, e As EventArgs) onProjection(DalvaTec.DrawingCore.ProjectionDrawingKind.BridgePlan)
        projectionGroup.DropDownItems.Add(bridgePlan)
        Dim elementOrthographic As New ToolStripMenuItem("Деталь — главный вид, сверху и слева")
        AddHandler elementOrthographic.Click, Sub(sender As Object, e As EventArgs) onProjection(DalvaTec.DrawingCore.ProjectionDrawingKind.ElementOrthographic)
        projectionGroup.DropDownItems.Add(elementOrthographic)
        menu.Items.Add(projectionGroup)
        Return menu
    End Function

    ''' <summary>
    ''' Упрощённое меню открытия стандартной лаборатории чертежей.
    ''' </summary>
    Friend Shared Function CreateLaboratory(onLaboratory As Action) As ContextMenuStrip
        ' Builds a menu with a single item whose click calls onLaboratory.
        If onLaboratory Is Nothing Then
            Throw New ArgumentNullException(NameOf(onLaboratory))
        End If

        Dim menu As New ContextMenuStrip()
        Dim laboratory As New ToolStripMenuItem("Лаборатория чертежей")
        AddHandler laboratory.Click, Sub(sender As Object, e As EventArgs) onLaboratory()
        menu.Items.Add(laboratory)
        Return menu
    End Function

    ''' <summary>
    ''' Validates all three callbacks, but the returned menu has only the single laboratory item,
    ''' whose click calls onProjection with BridgePlan; onSelected and onSupport are not attached to
    ''' any item.
    ''' </summary>
    Friend Shared Function CreateLaboratory(onSelected As Action(Of BridgeDrawingKind),
                                            onSupport As Action,
                                            onProjection As Action(Of DalvaTec.DrawingCore.ProjectionDrawingKind)) As ContextMenuStrip
        If onSelected Is Nothing Then Throw New ArgumentNullException(NameOf(onSelected))
        If onSupport Is Nothing Then Throw New ArgumentNullException(NameOf(onSupport))
        If onProjection Is Nothing Then Throw New ArgumentNullException(NameOf(onProjection))
        Return CreateLaboratory(Sub() onProjection(DalvaTec.DrawingCore.ProjectionDrawingKind.BridgePlan))
    End Function

    ''' <summary>
    ''' The lambda captures this call's kind parameter, so each item reports its own kind rather
    ''' than the last one added.
    ''' </summary>
    Private Shared Sub AddItem(menu As ContextMenuStrip, title As String, kind As BridgeDrawingKind, onSelected As Action(Of BridgeDrawingKind))
        Dim item As New ToolStripMenuItem(title)
        AddHandler item.Click, Sub(sender As Object, e As EventArgs) onSelected(kind)
        menu.Items.Add(item)
    End Sub
End Class
