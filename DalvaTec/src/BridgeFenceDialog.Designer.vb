Partial Class BridgeFenceDialog
    Inherits Form

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            previewTimer.Stop()
            previewTimer.Dispose()
            modernStyle.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private ReadOnly elementList As New ListBox With {.Name = "FenceList", .Dock = DockStyle.Fill}
    Private ReadOnly editorTabs As New TabControl With {.Name = "FenceEditorTabs", .Dock = DockStyle.Fill}
    Private ReadOnly enabledCheck As New CheckBox With {.Text = "Строить это ограждение", .AutoSize = True}
    Private ReadOnly nameText As New TextBox()
    Private ReadOnly kindCombo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly sideCombo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly deckElementCombo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly anchorCombo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly referenceCombo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly detailCombo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly materialCombo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly placementModeCombo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly startText As New TextBox()
    Private ReadOnly endText As New TextBox()
    Private ReadOnly lateralText As New TextBox()
    Private ReadOnly verticalText As New TextBox()
    Private ReadOnly postLengthNumber As New NumericUpDown With {.Name = "FencePostLength"}
    Private ReadOnly postEmbedmentNumber As New NumericUpDown With {.Name = "FencePostEmbedment"}
    Private ReadOnly postHeightNumber As New NumericUpDown With {.Name = "FencePostHeight", .ReadOnly = True}
    Private ReadOnly postSpacingNumber As New NumericUpDown With {.Name = "FencePostSpacing"}
    Private ReadOnly postSectionCombo As New ComboBox With {.Name = "FencePostSection", .DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly postWidthNumber As New NumericUpDown With {.Name = "FencePostWidth"}
    Private ReadOnly postDepthNumber As New NumericUpDown With {.Name = "FencePostDepth"}
    Private ReadOnly postWebThicknessNumber As New NumericUpDown With {.Name = "FencePostWebThickness"}
    Private ReadOnly postFlangeThicknessNumber As New NumericUpDown With {.Name = "FencePostFlangeThickness"}
    Private ReadOnly railCenterHeightNumber As New NumericUpDown With {.Name = "FenceRailCenterHeight"}
    Private ReadOnly railHeightNumber As New NumericUpDown With {.Name = "FenceRailHeight"}
    Private ReadOnly railDepthNumber As New NumericUpDown With {.Name = "FenceRailDepth"}
    Private ReadOnly railThicknessNumber As New NumericUpDown With {.Name = "FenceRailThickness"}
    Private ReadOnly consoleLengthNumber As New NumericUpDown With {.Name = "FenceConsoleLength"}
    Private ReadOnly consoleHeightNumber As New NumericUpDown With {.Name = "FenceConsoleHeight"}
    Private ReadOnly manualProfileCheck As New CheckBox With {
        .Name = "FenceManualRailProfile",
        .Text = "Редактировать точки Y/Z вручную",
        .AutoSize = True
    }
    Private ReadOnly secondaryRailCheck As New CheckBox With {.Text = "Вторая балка", .AutoSize = True}
    Private ReadOnly secondaryRailHeight As New NumericUpDown()
    Private ReadOnly railingCheck As New CheckBox With {.Text = "Добавить перильное ограждение", .AutoSize = True}
    Private ReadOnly railingStyleCombo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly railingHeight As New NumericUpDown()
    Private ReadOnly railingSpacing As New NumericUpDown()
    Private ReadOnly railingBarSize As New NumericUpDown()
    Private ReadOnly railingRailCount As New NumericUpDown()
    Private ReadOnly propertyGrid As New PropertyGrid With {
        .Dock = DockStyle.Fill,
        .HelpVisible = True,
        .ToolbarVisible = False
    }
    Private ReadOnly profileGrid As New DataGridView With {.Name = "FenceProfileGrid"}
    Private ReadOnly skipGrid As New DataGridView With {.Name = "FenceSkipGrid"}
    Private ReadOnly placementContextCombo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly walkwayCombo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly sectionRoleCombo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly productText As New TextBox()
    Private ReadOnly manufacturerText As New TextBox()
    Private ReadOnly protocolText As New TextBox()
    Private ReadOnly advisoryText As New RichTextBox With {.ReadOnly = True, .BorderStyle = BorderStyle.FixedSingle, .BackColor = Color.White}
    Private ReadOnly planPreview As New BridgeFencePlanPreviewControl With {.Name = "FencePlanPreview"}
    Private ReadOnly preview3d As New BridgeFencePreview3d With {.Name = "FencePreview3d"}
    Private ReadOnly sectionPreview As New BridgeFenceSectionPreviewControl With {.Name = "FenceSectionPreview"}
    Private ReadOnly previewTabs As New TabControl With {.Dock = DockStyle.Fill, .Name = "FencePreviewTabs"}
    Private ReadOnly sectionModeCombo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly previewStatus As New Label With {.AutoSize = False, .Height = 34, .Dock = DockStyle.Bottom, .ForeColor = Color.Firebrick}
    Private ReadOnly previewTimer As New Timer With {.Interval = 250}
End Class
