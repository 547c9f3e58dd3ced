Partial Class FormCreateLastPillars

    Private ReadOnly CB_ModelNozzle As New ComboBox() With {.Name = "CB_ModelNozzle", .DropDownStyle = ComboBoxStyle.DropDownList, .Width = 220}
    Private ReadOnly ChB_FixedHeightCabinetWall As New CheckBox() With {.Name = "ChB_FixedHeightCabinetWall", .Text = "Фиксированная высота", .AutoSize = True}
    Private ReadOnly ChB_HandsNozzleThickness As New CheckBox() With {.Name = "ChB_HandsNozzleThickness", .Text = "Толщина насадки", .AutoSize = True}
    Private DGV_Nozzle As DataGridView
    Private DGV_CabinetWall As DataGridView
    Private DGV_LeftHand As DataGridView
    Private DGV_RightHand As DataGridView
    Private DGV_LeftPostcard As DataGridView
    Private DGV_RightPostcard As DataGridView

End Class
