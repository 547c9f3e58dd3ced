Partial Class FormCreateMiddlePillars

    Private ReadOnly CB_ModelRigel As New ComboBox() With {.Name = "CB_ModelRigel", .DropDownStyle = ComboBoxStyle.DropDownList, .Width = 220}
    Private DGV_Rigel As DataGridView

End Class
