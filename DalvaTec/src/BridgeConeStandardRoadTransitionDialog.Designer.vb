Partial Public NotInheritable Class BridgeConeStandardRoadTransitionDialog
    Inherits Form

    Private ReadOnly contentToolTip As New ToolTip() With {.AutoPopDelay = 30000, .InitialDelay = 400, .ReshowDelay = 100}
    Private ReadOnly targetSectionGrid As New DataGridView() With {.Name = "targetSectionGrid", .Dock = DockStyle.Fill}
    Private ReadOnly leftGuideGrid As New DataGridView() With {.Name = "leftGuideGrid", .Dock = DockStyle.Fill}
    Private ReadOnly rightGuideGrid As New DataGridView() With {.Name = "rightGuideGrid", .Dock = DockStyle.Fill}
    Private ReadOnly editorTabs As TabControl = New RoadTransitionTabControl() With {.Dock = DockStyle.Fill}
    Private ReadOnly previewTabs As TabControl = New RoadTransitionTabControl() With {.Dock = DockStyle.Fill}
    Private ReadOnly roadTransitionEditorNavigation As New FlowLayoutPanel() With {
        .Name = "roadTransitionEditorNavigation",
        .Dock = DockStyle.Fill,
        .AutoSize = True,
        .AutoSizeMode = AutoSizeMode.GrowAndShrink,
        .WrapContents = True,
        .Margin = Padding.Empty
    }
    Private ReadOnly roadTransitionPreviewNavigation As New FlowLayoutPanel() With {
        .Name = "roadTransitionPreviewNavigation",
        .Dock = DockStyle.Fill,
        .AutoSize = True,
        .AutoSizeMode = AutoSizeMode.GrowAndShrink,
        .WrapContents = True,
        .Margin = Padding.Empty
    }
    Private ReadOnly roadTransitionLocalTools As New TableLayoutPanel() With {
        .Name = "roadTransitionLocalTools",
        .AutoSize = True,
        .AutoSizeMode = AutoSizeMode.GrowAndShrink,
        .ColumnCount = 2,
        .RowCount = 2,
        .Margin = Padding.Empty
    }
    Private ReadOnly roadTransitionCadTools As New TableLayoutPanel() With {
        .Name = "roadTransitionCadTools",
        .AutoSize = True,
        .AutoSizeMode = AutoSizeMode.GrowAndShrink,
        .ColumnCount = 2,
        .RowCount = 2,
        .Margin = Padding.Empty
    }
    Private roadTransitionCadToolsGroup As GroupBox
    Private ReadOnly leftCrestIndexInput As New TextBox() With {.Name = "leftCrestIndexInput", .Dock = DockStyle.Fill}
    Private ReadOnly rightCrestIndexInput As New TextBox() With {.Name = "rightCrestIndexInput", .Dock = DockStyle.Fill}
    Private ReadOnly leftExtentInput As New TextBox() With {.Name = "leftExtentInput", .Dock = DockStyle.Fill}
    Private ReadOnly rightExtentInput As New TextBox() With {.Name = "rightExtentInput", .Dock = DockStyle.Fill}
    Private ReadOnly transitionPlanEditor As New BridgeConeRoadTransitionPlanEditor() With {.Name = "transitionPlanEditor", .Dock = DockStyle.Fill}
    Private ReadOnly fullPreview As New BridgeConeDesignPreviewControl() With {.Name = "roadTransitionFullPreview", .Dock = DockStyle.Fill}
    Private ReadOnly guideSideCombo As New ComboBox() With {.Name = "guideSideCombo", .DropDownStyle = ComboBoxStyle.DropDownList, .Width = 120}
    Private ReadOnly addGuidePointButton As New Button() With {.Name = "addGuidePointButton", .Text = "Добавить точку на плане", .Width = 190, .Height = 30}
    Private ReadOnly alignDaylightButton As New Button() With {.Name = "alignDaylightButton", .Text = "Выровнять крайние Z", .Width = 175, .Height = 30}
    Private ReadOnly importRoadSectionButton As New Button() With {.Name = "importRoadSectionButton", .Text = "Импорт сечения", .Width = 145, .Height = 30}
    Private ReadOnly pickTargetPointButton As New Button() With {.Name = "pickTargetPointButton", .Text = "Точка профиля", .Width = 132, .Height = 30}
    Private ReadOnly pickGuidePointButton As New Button() With {.Name = "pickGuidePointButton", .Text = "Точка бровки", .Width = 124, .Height = 30}
    Private ReadOnly pickExtentButton As New Button() With {.Name = "pickExtentButton", .Text = "Длина по плану", .Width = 138, .Height = 30}
    Private ReadOnly resetGuidesButton As New Button() With {.Name = "resetGuidesButton", .Text = "Сбросить бровки", .Width = 145, .Height = 30}
    Private ReadOnly applyTransitionButton As New Button() With {.Name = "applyTransitionButton", .Text = "Применить и включить", .Width = 200, .Height = 36}
    Private ReadOnly cancelTransitionButton As New Button() With {.Name = "cancelTransitionButton", .Text = "Отмена", .Width = 100, .Height = 36}
    Private ReadOnly statusLabel As New Label() With {
        .Name = "roadTransitionStatusLabel",
        .Dock = DockStyle.Fill,
        .AutoEllipsis = True,
        .ForeColor = Color.FromArgb(185, 28, 28),
        .Padding = New Padding(4)
    }

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The fonts outlive the grids: disposing the grids still raises RowsRemoved, which lays out the status text.
        MyBase.Dispose(disposing)
        If disposing Then
            contentToolTip.Dispose()
            modernStyle.Dispose()
        End If
    End Sub
End Class
