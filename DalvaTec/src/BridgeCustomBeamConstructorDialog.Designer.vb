Partial Public NotInheritable Class BridgeCustomBeamConstructorDialog
    Inherits Form

    Private ReadOnly AlbumNameBox As New TextBox() With {.Name = "AlbumNameBox"}
    Private ReadOnly ModelNameBox As New TextBox() With {.Name = "ModelNameBox"}
    Private ReadOnly LengthBox As New TextBox() With {.Name = "LengthBox"}
    Private ReadOnly BearingABox As New TextBox() With {.Name = "BearingABox"}
    Private ReadOnly BearingBBox As New TextBox() With {.Name = "BearingBBox"}
    Private ReadOnly StationPositionBox As New TextBox() With {.Name = "StationPositionBox"}
    Private ReadOnly StationList As New ListBox() With {.Name = "StationList", .Dock = DockStyle.Fill}
    Private ReadOnly RingList As New ListBox() With {.Name = "RingList", .Dock = DockStyle.Fill}
    Private ReadOnly VertexGrid As New DataGridView() With {.Name = "VertexGrid"}
    Private ReadOnly PresetBox As New ComboBox() With {.Name = "PresetBox"}
    Private ReadOnly PresetWidthBox As New TextBox() With {.Name = "PresetWidthBox", .Text = "1200"}
    Private ReadOnly PresetHeightBox As New TextBox() With {.Name = "PresetHeightBox", .Text = "900"}
    Private ReadOnly PresetWallBox As New TextBox() With {.Name = "PresetWallBox", .Text = "120"}
    Private ReadOnly SnapBox As New TextBox() With {.Name = "SnapBox", .Text = "1"}
    Private ReadOnly FilletRadiusBox As New TextBox() With {.Name = "FilletRadiusBox", .Text = "20"}
    Private ReadOnly StatusLabel As New Label() With {.Name = "StatusLabel", .AutoEllipsis = True, .Dock = DockStyle.Fill}
    Private ReadOnly PreviewStatusLabel As New Label() With {.Name = "PreviewStatusLabel", .AutoEllipsis = True, .Dock = DockStyle.Fill, .ForeColor = Color.FromArgb(185, 28, 28)}
    Private ReadOnly IdentityLabel As New Label() With {.Name = "IdentityLabel", .AutoEllipsis = True, .Dock = DockStyle.Fill}
    Private ReadOnly SectionEditor As New BridgeCustomBeamSectionEditor() With {.Name = "SectionEditor", .Dock = DockStyle.Fill}
    Private ReadOnly PreviewHost As New Panel() With {.Name = "PreviewHost", .Dock = DockStyle.Fill, .BackColor = Color.White}
    Private ReadOnly OpenButton As New Button() With {.Name = "OpenButton", .Text = "Открыть"}
    Private ReadOnly SaveButton As New Button() With {.Name = "SaveButton", .Text = "Сохранить"}
    Private ReadOnly SaveAsButton As New Button() With {.Name = "SaveAsButton", .Text = "Сохранить как..."}
    Private ReadOnly UndoButton As New Button() With {.Name = "UndoButton", .Text = "Отменить"}
    Private ReadOnly RedoButton As New Button() With {.Name = "RedoButton", .Text = "Повторить"}
    Private ReadOnly EmbeddedApplyButton As New Button() With {.Name = "ApplyButton", .Text = "Применить"}
    Private ReadOnly EmbeddedCancelButton As New Button() With {.Name = "CancelButton", .Text = "Отмена"}

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            _updating = True
            If VertexGrid.IsCurrentCellInEditMode Then VertexGrid.EndEdit()
            VertexGrid.CurrentCell = Nothing
            _pendingVertexRow = -1
            If _preview IsNot Nothing Then
                Dim preview = _preview
                _preview = Nothing
                preview.Dispose()
            End If
            _style.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
