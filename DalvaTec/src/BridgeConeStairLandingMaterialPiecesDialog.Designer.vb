Partial Class BridgeConeStairLandingMaterialPiecesDialog
    Inherits Form

    Private ReadOnly piecesGrid As New DataGridView() With {.Name = Prefix & "Grid"}
    Private ReadOnly createButton As New Button() With {.Name = Prefix & "Create", .Text = "Создать раскладку", .Width = 165, .Height = 30}
    Private ReadOnly addButton As New Button() With {.Name = Prefix & "Add", .Text = "Добавить", .Width = 105, .Height = 30}
    Private ReadOnly splitButton As New Button() With {.Name = Prefix & "Split", .Text = "Разделить", .Width = 105, .Height = 30}
    Private ReadOnly deleteButton As New Button() With {.Name = Prefix & "Delete", .Text = "Удалить", .Width = 105, .Height = 30}
    Private ReadOnly resetButton As New Button() With {.Name = Prefix & "Reset", .Text = "Сплошная площадка", .Width = 175, .Height = 30}
    Private ReadOnly applyButton As New Button() With {.Name = Prefix & "Apply", .Text = "Применить", .Width = 125, .Height = 36}
    Private ReadOnly cancelEditButton As New Button() With {.Name = Prefix & "Cancel", .Text = "Отмена", .Width = 105, .Height = 36}
    Private ReadOnly firstLengthText As New TextBox() With {.Name = Prefix & "FirstLength", .Text = "0.745"}
    Private ReadOnly jointWidthText As New TextBox() With {.Name = Prefix & "JointWidth", .Text = "0.01"}
    Private ReadOnly errorLabel As New Label() With {
        .Name = Prefix & "Error",
        .Dock = DockStyle.Fill,
        .AutoSize = True,
        .ForeColor = Color.FromArgb(185, 28, 28),
        .TextAlign = ContentAlignment.MiddleLeft
    }

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            modernStyle.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
