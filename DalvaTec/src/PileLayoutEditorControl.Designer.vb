Partial Class PileLayoutEditorControl
    Inherits UserControl

    Private ReadOnly modeCombo As New ComboBox()
    Private ReadOnly referenceCombo As New ComboBox()
    Private ReadOnly referenceLabel As New Label() With {
        .Text = "Плановая основа:",
        .AutoSize = True,
        .Margin = New Padding(12, 7, 3, 0)
    }
    Private ReadOnly underRacksHint As New Label() With {
        .Name = "PileLayoutUnderRacksHint",
        .Text = "По одной свае на стойку. Сваи размещаются по осям стоек; положение задаётся на вкладке «Стойки».",
        .AutoSize = True,
        .Dock = DockStyle.Top,
        .Padding = New Padding(3, 4, 3, 4)
    }
    Private ReadOnly modeHint As New Label() With {
        .Name = "PileLayoutModeHint",
        .AutoSize = True,
        .Dock = DockStyle.Top,
        .Padding = New Padding(3, 4, 3, 4)
    }
    Private ReadOnly editorToolTip As New ToolTip()
    Private ReadOnly fixedTopText As New TextBox()
    Private ReadOnly fixedTopPanel As New FlowLayoutPanel()
    Private ReadOnly axesPanel As New TableLayoutPanel()
    Private ReadOnly alongModeCombo As New ComboBox()
    Private ReadOnly acrossModeCombo As New ComboBox()
    Private ReadOnly alongDiagramText As New TextBox()
    Private ReadOnly acrossDiagramText As New TextBox()
    Private ReadOnly alongSingleText As New TextBox()
    Private ReadOnly acrossSingleText As New TextBox()
    Private ReadOnly alongSummary As New Label()
    Private ReadOnly acrossSummary As New Label()
    Private ReadOnly applyButton As New Button() With {.Name = "PileLayoutApplyButton", .Text = "Применить к таблице", .AutoSize = True, .Dock = DockStyle.Bottom}

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then editorToolTip.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
