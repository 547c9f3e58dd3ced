Partial Class BridgeConeStairDesignedSupportEditor
    Inherits UserControl

    Private ReadOnly supportGrid As New DataGridView With {.Name = Prefix + "Grid"}
    Private ReadOnly addButton As New Button With {.Name = Prefix + "AddButton", .Text = "Добавить"}
    Private ReadOnly deleteButton As New Button With {.Name = Prefix + "DeleteButton", .Text = "Удалить"}
    Private ReadOnly applyButton As New Button With {.Name = Prefix + "ApplyButton", .Text = "Применить"}
    Private ReadOnly cancelEditButton As New Button With {.Name = Prefix + "CancelEditButton",
                                                          .Text = "Отменить правку"}
    Private ReadOnly createLayoutButton As New Button With {.Name = Prefix + "CreateLayoutButton",
                                                            .Text = "Создать редактируемый профиль"}
    Private ReadOnly showSectionButton As New Button With {.Name = Prefix + "ShowSectionButton",
                                                           .Text = "Показать продольный вид"}
    Private ReadOnly fitHeightButton As New Button With {.Name = Prefix + "FitHeight", .Text = "Подогнать высоту к низу"}
    Private ReadOnly hostSegmentCombo As New ComboBox With {.Name = Prefix + "HostSegmentCombo",
                                                            .DropDownStyle = ComboBoxStyle.DropDownList}

    Private ReadOnly relativeStationText As New TextBox With {.Name = Prefix + "RelativeStationText"}
    Private ReadOnly lateralOffsetText As New TextBox With {.Name = Prefix + "LateralOffsetText"}
    Private ReadOnly markText As New TextBox With {.Name = Prefix + "MarkText"}
    Private ReadOnly elevationDatumCombo As New ComboBox With {.Name = Prefix + "ElevationDatumCombo",
                                                               .DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly referenceElevationText As New TextBox With {.Name = Prefix + "ReferenceElevationText"}
    Private ReadOnly footingBottomOffsetText As New TextBox With {.Name = Prefix + "FootingBottomOffsetText"}
    Private ReadOnly footingHeightText As New TextBox With {.Name = Prefix + "FootingHeightText"}
    Private ReadOnly footingBottomLengthText As New TextBox With {.Name = Prefix + "FootingBottomLengthText"}
    Private ReadOnly footingBottomWidthText As New TextBox With {.Name = Prefix + "FootingBottomWidthText"}
    Private ReadOnly footingTopLengthText As New TextBox With {.Name = Prefix + "FootingTopLengthText"}
    Private ReadOnly footingTopWidthText As New TextBox With {.Name = Prefix + "FootingTopWidthText"}
    Private ReadOnly hasPostCheck As New CheckBox With {.Name = Prefix + "HasPostCheck", .Text = "Добавить стойку",
                                                        .AutoSize = True}
    Private ReadOnly postSectionKindCombo As New ComboBox With {.Name = Prefix + "PostSectionKindCombo",
                                                                .DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly postSectionWidthText As New TextBox With {.Name = Prefix + "PostSectionWidthText"}
    Private ReadOnly postSectionHeightText As New TextBox With {.Name = Prefix + "PostSectionHeightText"}
    Private ReadOnly postSectionWallText As New TextBox With {.Name = Prefix + "PostSectionWallText"}
    Private ReadOnly postHeightText As New TextBox With {.Name = Prefix + "PostHeightText"}
    Private ReadOnly basePlateLengthText As New TextBox With {.Name = Prefix + "BasePlateLengthText"}
    Private ReadOnly basePlateWidthText As New TextBox With {.Name = Prefix + "BasePlateWidthText"}
    Private ReadOnly basePlateThicknessText As New TextBox With {.Name = Prefix + "BasePlateThicknessText"}
    Private ReadOnly statusLabel As New Label With {.Name = Prefix + "StatusLabel", .AutoSize = True,
                                                     .ForeColor = BridgeModernDialogStyle.MutedTextColor,
                                                     .Padding = New Padding(4)}
    Private ReadOnly helpToolTip As New ToolTip With {.AutoPopDelay = 30000, .InitialDelay = 400, .ReshowDelay = 100}
    Private ReadOnly postGroup As GroupBox
    Private ReadOnly basePlateGroup As GroupBox

End Class
