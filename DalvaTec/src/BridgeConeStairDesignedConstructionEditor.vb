' Hosts an editor for the designed construction of a cone stair, covering the precast-concrete and
' steel families. Numeric text boxes are registered in a keyed dictionary, alongside a tread-kind
' combo and a five-row grid of member profiles. LoadConfiguration fills these controls under the
' loading flag, so the change handlers stay silent during the load. ReadConfiguration parses the
' controls back and throws InvalidDataException naming the first bad field. ConstructionType and
' the tread kind decide which groups and grid rows are visible, and any user edit sets IsDirty and
' raises ConfigurationChanged.
Option Strict Off
Option Explicit On

Imports System.Globalization

Friend NotInheritable Class BridgeConeStairDesignedConstructionEditor
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Filled by AddNumber while the groups are built. The keys are the same literals used by Put,
    ''' Number and IntegerNumber, and matching is ordinal, so a key must match exactly, including
    ''' case.
    ''' </summary>
    Private ReadOnly fields As New Dictionary(Of String, Windows.Forms.TextBox)(StringComparer.Ordinal)
    ''' <summary>
    ''' The selected index is cast straight to and from BridgeConeStairTreadKind, so the item order
    ''' fixes the mapping: index 1 is the grating deck.
    ''' </summary>
    Private ReadOnly treadKindCombo As New Windows.Forms.ComboBox With {
        .Name = "BridgeConeStairConstructionTreadKindCombo",
        .DropDownStyle = Windows.Forms.ComboBoxStyle.DropDownList
    }
    ''' <summary>
    ''' Holds five fixed rows, whose order is the section order used by LoadProfiles and
    ''' ReadProfiles.
    ''' </summary>
    Private ReadOnly profilesGrid As New Windows.Forms.DataGridView With {.Name = "BridgeConeStairConstructionProfilesGrid"}
    Private ReadOnly precastGroup As Windows.Forms.GroupBox
    Private ReadOnly steelGroup As Windows.Forms.GroupBox
    Private ReadOnly gratingGroup As Windows.Forms.GroupBox
    Private ReadOnly helpToolTip As New Windows.Forms.ToolTip With {
        .AutoPopDelay = 30000,
        .InitialDelay = 400,
        .ReshowDelay = 100
    }
    ''' <summary>
    ''' True only inside LoadConfiguration. NotifyChanged checks it so that programmatic writes to
    ''' the controls neither set dirty nor raise ConfigurationChanged.
    ''' </summary>
    Private loading As Boolean
    Private dirty As Boolean
    Private constructionTypeValue As BridgeConeStairConstructionType = BridgeConeStairConstructionType.PrecastConcrete

    ''' <summary>
    ''' Raised for user edits, not while a configuration is being loaded.
    ''' </summary>
    Friend Event ConfigurationChanged As EventHandler

    ''' <summary>
    ''' The groups must be built before the handlers are wired, because the loop over fields only
    ''' reaches text boxes that AddNumber has already registered.
    ''' </summary>
    Friend Sub New(style As BridgeModernDialogStyle)
        Name = "BridgeConeStairDesignedConstructionEditor"
        Dock = Windows.Forms.DockStyle.Fill

        Dim outer As New Windows.Forms.TableLayoutPanel With {
            .Dock = Windows.Forms.DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2
        }
        outer.RowStyles.Add(New Windows.Forms.RowStyle(Windows.Forms.SizeType.Percent, 100.0F))
        ' The profiles grid gets a fixed 215-pixel strip at the bottom, and the scrolling field
        ' groups take the rest of the height.
        outer.RowStyles.Add(New Windows.Forms.RowStyle(Windows.Forms.SizeType.Absolute, 215.0F))

        Dim scroll As New Windows.Forms.Panel With {
            .Dock = Windows.Forms.DockStyle.Fill,
            .AutoScroll = True
        }
        Dim groups As New Windows.Forms.TableLayoutPanel With {
            .Dock = Windows.Forms.DockStyle.Top,
            .AutoSize = True,
            .ColumnCount = 1,
            .Padding = New Windows.Forms.Padding(6)
        }
        groups.ColumnStyles.Add(New Windows.Forms.ColumnStyle(Windows.Forms.SizeType.Percent, 100.0F))
        groups.Controls.Add(CreateCommonGroup(), 0, 0)
        ' The family groups are kept in fields so UpdateFamilyVisibility can toggle them later.
        ' The common group is never hidden, so it is not stored.
        precastGroup = CreatePrecastGroup()
        steelGroup = CreateSteelGroup()
        gratingGroup = CreateGratingGroup()
        groups.Controls.Add(precastGroup, 0, 1)
        groups.Controls.Add(steelGroup, 0, 2)
        groups.Controls.Add(gratingGroup, 0, 3)
        scroll.Controls.Add(groups)
        outer.Controls.Add(scroll, 0, 0)

        ConfigureProfilesGrid(style)
        outer.Controls.Add(profilesGrid, 0, 1)
        Controls.Add(outer)

        ' The items are added before the handler is attached, so filling the combo raises no
        ' change notification.
        treadKindCombo.Items.AddRange(New Object() {"Сплошная ступень", "Решётчатый настил"})
        AddHandler treadKindCombo.SelectedIndexChanged, AddressOf TreadKindChanged
        For Each field In fields.Values
            AddHandler field.TextChanged, AddressOf NotifyChanged
        Next
        AddHandler profilesGrid.CellFormatting, AddressOf FormatProfileCell
        AddHandler profilesGrid.EditingControlShowing, AddressOf ShowFullProfileValueForEditing
        AddHandler profilesGrid.CellEndEdit, AddressOf ProfileCellEndEdit
        ' Applies the default precast layout, which hides the steel group and the first two grid
        ' rows.
        UpdateFamilyVisibility()
    End Sub

    Friend Property ConstructionType As BridgeConeStairConstructionType
        Get
            Return constructionTypeValue
        End Get
        Set(value As BridgeConeStairConstructionType)
            ' Only the two supported families are accepted. Any other value throws, and the
            ' current type and visibility stay unchanged.
            If value <> BridgeConeStairConstructionType.PrecastConcrete AndAlso
               value <> BridgeConeStairConstructionType.Steel Then
                Throw New System.IO.InvalidDataException("Редактор конструкции доступен только для сборной и стальной лестницы.")
            End If
            constructionTypeValue = value
            UpdateFamilyVisibility()
        End Set
    End Property

    Friend ReadOnly Property IsDirty As Boolean
        Get
            Return dirty
        End Get
    End Property

    ''' <summary>
    ''' A null argument throws before loading starts. Setting the combo index raises
    ''' TreadKindChanged, which refreshes visibility, while its notification is suppressed by the
    ''' loading flag. An out-of-range TreadKind makes the ComboBox throw.
    ''' </summary>
    Friend Sub LoadConfiguration(value As BridgeConeStairDesignedConstructionParameters)
        If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))

        loading = True
        Try
            Put("StepDepth", value.StepDepth)
            Put("StepThickness", value.StepThickness)
            treadKindCombo.SelectedIndex = CInt(value.TreadKind)
            Put("SteelDensity", value.SteelDensity)
            Put("GratingBarWidth", value.GratingBarWidth)
            Put("GratingBarHeight", value.GratingBarHeight)
            Put("GratingBarSpacing", value.GratingBarSpacing)
            Put("StringerWidth", value.StringerWidth)
            Put("StringerDepth", value.StringerDepth)
            Put("StringerCount", value.StringerCount)
            Put("StringerBearingLength", value.StringerBearingLength)
            Put("StringerUpperBearingLength", value.StringerUpperBearingLength)
            Put("StringerLowerBearingLength", value.StringerLowerBearingLength)
            Put("SteelSeatLength", value.SteelSeatLength)
            Put("SteelSeatWidth", value.SteelSeatWidth)
            Put("SteelSeatThickness", value.SteelSeatThickness)
            Put("SteelSeatWebThickness", value.SteelSeatWebThickness)
            Put("SteelSeatClearance", value.SteelSeatClearance)
            Put("InfillSpacing", value.InfillSpacing)
            LoadProfiles(value)
            ' Cleared only after every write succeeds. If a write throws, Finally still resets
            ' loading, but the previous dirty state is kept.
            dirty = False
            UpdateFamilyVisibility()
        Finally
            loading = False
        End Try
    End Sub

    ''' <summary>
    ''' EndEdit first commits any grid cell still being edited, so its typed text is the value that
    ''' gets parsed. All fields are read, including those in hidden groups, and the first invalid
    ''' one throws with its caption.
    ''' </summary>
    Friend Function ReadConfiguration() As BridgeConeStairDesignedConstructionParameters
        profilesGrid.EndEdit()
        Dim result As New BridgeConeStairDesignedConstructionParameters With {
            .StepDepth = Number("StepDepth", "Глубина ступени"),
            .StepThickness = Number("StepThickness", "Толщина ступени"),
            .TreadKind = CType(Math.Max(0, treadKindCombo.SelectedIndex), BridgeConeStairTreadKind),
            .SteelDensity = Number("SteelDensity", "Плотность стали"),
            .GratingBarWidth = Number("GratingBarWidth", "Ширина полосы настила"),
            .GratingBarHeight = Number("GratingBarHeight", "Высота полосы настила"),
            .GratingBarSpacing = Number("GratingBarSpacing", "Шаг полос настила"),
            .StringerWidth = Number("StringerWidth", "Ширина ж/б косоура"),
            .StringerDepth = Number("StringerDepth", "Высота ж/б косоура"),
            .StringerCount = IntegerNumber("StringerCount", "Количество косоуров"),
            .StringerBearingLength = Number("StringerBearingLength", "Опорная длина косоура"),
            .StringerUpperBearingLength = Number("StringerUpperBearingLength", "Верхняя полка косоура"),
            .StringerLowerBearingLength = Number("StringerLowerBearingLength", "Нижняя полка косоура"),
            .SteelSeatLength = Number("SteelSeatLength", "Длина опоры ступени"),
            .SteelSeatWidth = Number("SteelSeatWidth", "Ширина опоры ступени"),
            .SteelSeatThickness = Number("SteelSeatThickness", "Толщина полки опоры"),
            .SteelSeatWebThickness = Number("SteelSeatWebThickness", "Толщина стенки опоры"),
            .SteelSeatClearance = Number("SteelSeatClearance", "Зазор над косоуром"),
            .InfillSpacing = Number("InfillSpacing", "Шаг заполнения ограждения")
        }
        ReadProfiles(result)
        Return result
    End Function

    Private Function CreateCommonGroup() As Windows.Forms.GroupBox
        Dim layout = FieldLayout()
        AddNumber(layout, "StepDepth", "Глубина ступени, м")
        AddNumber(layout, "StepThickness", "Начальная толщина, м")
        helpToolTip.SetToolTip(fields("StepThickness"), "Используется для новых участков. Толщину существующих участков задавайте на вкладке «Профиль».")
        AddNumber(layout, "StringerCount", "Количество косоуров")
        AddNumber(layout, "InfillSpacing", "Шаг заполнения ограждения, м")
        Return FieldGroup("Общие параметры", layout)
    End Function

    Private Function CreatePrecastGroup() As Windows.Forms.GroupBox
        Dim layout = FieldLayout()
        AddNumber(layout, "StringerWidth", "Ширина ж/б косоура, м")
        AddNumber(layout, "StringerDepth", "Высота ж/б косоура, м")
        AddNumber(layout, "StringerBearingLength", "Опорная длина, м")
        AddNumber(layout, "StringerUpperBearingLength", "Верхняя полка, м")
        AddNumber(layout, "StringerLowerBearingLength", "Нижняя полка, м")
        Return FieldGroup("Сборный железобетон", layout)
    End Function

    Private Function CreateSteelGroup() As Windows.Forms.GroupBox
        Dim layout = FieldLayout()
        ' The tread-kind combo sits in the steel group, so it can only be changed for a steel
        ' stair.
        AddControl(layout, "Тип ступени", treadKindCombo)
        AddNumber(layout, "SteelDensity", "Плотность стали, кг/м³")
        AddNumber(layout, "SteelSeatLength", "Длина опоры ступени, м")
        AddNumber(layout, "SteelSeatWidth", "Ширина опоры ступени, м")
        AddNumber(layout, "SteelSeatThickness", "Толщина полки опоры, м")
        AddNumber(layout, "SteelSeatWebThickness", "Толщина стенки опоры, м")
        AddNumber(layout, "SteelSeatClearance", "Зазор над косоуром, м")
        Return FieldGroup("Стальная конструкция", layout)
    End Function

    Private Function CreateGratingGroup() As Windows.Forms.GroupBox
        Dim layout = FieldLayout()
        AddNumber(layout, "GratingBarWidth", "Ширина полосы настила, м")
        AddNumber(layout, "GratingBarHeight", "Начальная высота полосы, м")
        helpToolTip.SetToolTip(fields("GratingBarHeight"), "Используется для новых участков с решётчатым настилом. Толщину существующих участков задавайте на вкладке «Профиль».")
        AddNumber(layout, "GratingBarSpacing", "Шаг полос настила, м")
        Return FieldGroup("Решётчатый настил", layout)
    End Function

    ''' <summary>
    ''' The style is applied first, so the grid settings assigned after it take precedence over the
    ''' same settings from the style.
    ''' </summary>
    Private Sub ConfigureProfilesGrid(style As BridgeModernDialogStyle)
        style.ConfigureGrid(profilesGrid, False)
        profilesGrid.Dock = Windows.Forms.DockStyle.Fill
        profilesGrid.AutoGenerateColumns = False
        profilesGrid.AllowUserToAddRows = False
        profilesGrid.AllowUserToDeleteRows = False
        profilesGrid.AutoSizeColumnsMode = Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        profilesGrid.AutoSizeRowsMode = Windows.Forms.DataGridViewAutoSizeRowsMode.AllCellsExceptHeaders
        profilesGrid.ColumnHeadersHeightSizeMode = Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize

        ' Read-only caption column naming each structural member; users edit only the kind and the
        ' dimensions.
        Dim profileColumn As New Windows.Forms.DataGridViewTextBoxColumn With {
            .Name = "Profile",
            .HeaderText = "Профиль",
            .ReadOnly = True,
            .MinimumWidth = 80,
            .FillWeight = 29.0F
        }
        profileColumn.DefaultCellStyle.WrapMode = Windows.Forms.DataGridViewTriState.True
        profilesGrid.Columns.Add(profileColumn)

        Dim kindColumn As New Windows.Forms.DataGridViewComboBoxColumn With {
            .Name = "Kind",
            .HeaderText = "Сечение",
            .MinimumWidth = 96,
            .FillWeight = 34.0F
        }
        ' These short captions must match ProfileKindCaption and ProfileKind exactly, or loading
        ' and reading the grid will misclassify the section.
        kindColumn.Items.AddRange(New Object() {"Труба", "Швеллер", "Сплошное"})
        profilesGrid.Columns.Add(kindColumn)
        profilesGrid.Columns.Add(ProfileNumberColumn("Width", "b, м", "Ширина, м"))
        profilesGrid.Columns.Add(ProfileNumberColumn("Height", "h, м", "Высота, м"))
        profilesGrid.Columns.Add(ProfileNumberColumn("Wall", "t, м", "Стенка, м"))
        ' The row order defines the section indexes 0 to 4. Rows 0 and 1, the stringer and the
        ' platform frame, are shown only for steel.
        Dim sectionCaptions = {"Косоур", "Рама площадки", "Стойка ограждения", "Поручень", "Заполнение"}
        For Each caption In sectionCaptions
            ' The Kind cell starts as Nothing. Until a configuration is loaded, ProfileKind reads
            ' it as an empty string, which means a hollow rectangle.
            Dim row = profilesGrid.Rows.Add(New Object() {caption, Nothing, Nothing, Nothing, Nothing})
            profilesGrid.Rows(row).Cells("Profile").ToolTipText = caption
        Next
    End Sub

    ''' <summary>
    ''' Each of the three dimension columns has a fill weight of 12.33. Added to 29 for the caption
    ''' column and 34 for the kind column, this gives about 100 in total (29 + 34 + 3 × 12.33 =
    ''' 99.99).
    ''' </summary>
    Private Shared Function ProfileNumberColumn(name As String, caption As String, fullCaption As String) As Windows.Forms.DataGridViewTextBoxColumn
        Dim column As New Windows.Forms.DataGridViewTextBoxColumn With {
            .Name = name,
            .HeaderText = caption,
            .MinimumWidth = 54,
            .FillWeight = 12.33F
        }
        column.HeaderCell.ToolTipText = fullCaption
        Return column
    End Function

    ''' <summary>
    ''' A missing section is shown as a default BridgeConeStairSectionParameters. Cells store
    ''' round-trip text; FormatProfileCell only shortens what is displayed, and the tooltips carry
    ''' the full value.
    ''' </summary>
    Private Sub LoadProfiles(value As BridgeConeStairDesignedConstructionParameters)
        Dim sections = {value.StringerProfile, value.PlatformFrameProfile, value.PostProfile, value.HandrailProfile, value.InfillProfile}
        For index = 0 To sections.Length - 1
            Dim section = If(sections(index), New BridgeConeStairSectionParameters)
            profilesGrid.Rows(index).Cells("Kind").Value = ProfileKindCaption(section.SectionKind)
            profilesGrid.Rows(index).Cells("Width").Value = FormatNumber(section.Width)
            profilesGrid.Rows(index).Cells("Height").Value = FormatNumber(section.Height)
            profilesGrid.Rows(index).Cells("Wall").Value = FormatNumber(section.WallThickness)
            UpdateProfileCellToolTip(profilesGrid.Rows(index).Cells("Kind"))
            UpdateProfileCellToolTip(profilesGrid.Rows(index).Cells("Width"))
            UpdateProfileCellToolTip(profilesGrid.Rows(index).Cells("Height"))
            UpdateProfileCellToolTip(profilesGrid.Rows(index).Cells("Wall"))
        Next
    End Sub

    ''' <summary>
    ''' Dim sections(4) declares five elements, one per grid row. Hidden rows are read too. A kind
    ''' caption that isn't recognised falls back to a hollow rectangle.
    ''' </summary>
    Private Sub ReadProfiles(value As BridgeConeStairDesignedConstructionParameters)
        Dim sections(4) As BridgeConeStairSectionParameters
        For index = 0 To sections.Length - 1
            Dim row = profilesGrid.Rows(index)
            sections(index) = New BridgeConeStairSectionParameters With {
                .SectionKind = ProfileKind(Convert.ToString(row.Cells("Kind").Value)),
                .Width = CellNumber(row, "Width", "Ширина профиля"),
                .Height = CellNumber(row, "Height", "Высота профиля"),
                .WallThickness = CellNumber(row, "Wall", "Толщина стенки профиля")
            }
        Next
        value.StringerProfile = sections(0)
        value.PlatformFrameProfile = sections(1)
        value.PostProfile = sections(2)
        value.HandrailProfile = sections(3)
        value.InfillProfile = sections(4)
    End Sub

    Private Sub UpdateFamilyVisibility()
        ' Returns early while the groups are not yet created.
        If precastGroup Is Nothing OrElse steelGroup Is Nothing OrElse gratingGroup Is Nothing Then Return
        Dim steel = constructionTypeValue = BridgeConeStairConstructionType.Steel
        precastGroup.Visible = Not steel
        steelGroup.Visible = steel
        ' The grating group needs both the steel family and the grating tread (combo index 1).
        gratingGroup.Visible = steel AndAlso treadKindCombo.SelectedIndex = 1
        If profilesGrid.Rows.Count >= 2 Then
            ' For precast, the current cell is cleared first when it lies in row 0 or 1, so it
            ' never sits in a row that is about to be hidden.
            If Not steel AndAlso profilesGrid.CurrentCell IsNot Nothing AndAlso profilesGrid.CurrentCell.RowIndex < 2 AndAlso profilesGrid.CurrentCell.OwningRow.Visible Then profilesGrid.CurrentCell = Nothing
            profilesGrid.Rows(0).Visible = steel
            profilesGrid.Rows(1).Visible = steel
        End If
    End Sub

    ''' <summary>
    ''' Two-column layout with captions on the left (58%) and input controls on the right (42%).
    ''' </summary>
    Private Shared Function FieldLayout() As Windows.Forms.TableLayoutPanel
        Dim result As New Windows.Forms.TableLayoutPanel With {
            .Dock = Windows.Forms.DockStyle.Top,
            .AutoSize = True,
            .ColumnCount = 2,
            .Padding = New Windows.Forms.Padding(5)
        }
        result.ColumnStyles.Add(New Windows.Forms.ColumnStyle(Windows.Forms.SizeType.Percent, 58.0F))
        result.ColumnStyles.Add(New Windows.Forms.ColumnStyle(Windows.Forms.SizeType.Percent, 42.0F))
        Return result
    End Function

    Private Shared Function FieldGroup(caption As String, layout As Windows.Forms.TableLayoutPanel) As Windows.Forms.GroupBox
        Dim result As New Windows.Forms.GroupBox With {
            .Text = caption,
            .Dock = Windows.Forms.DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink,
            .Padding = New Windows.Forms.Padding(5)
        }
        result.Controls.Add(layout)
        Return result
    End Function

    ''' <summary>
    ''' The text box name is derived from the key; for example, "StepDepth" becomes
    ''' "BridgeConeStairConstructionStepDepthText". Registering the same key twice throws from
    ''' Dictionary.Add.
    ''' </summary>
    Private Sub AddNumber(layout As Windows.Forms.TableLayoutPanel, key As String, caption As String)
        Dim field As New Windows.Forms.TextBox With {.Name = "BridgeConeStairConstruction" & key & "Text"}
        fields.Add(key, field)
        AddControl(layout, caption, field)
    End Sub

    ''' <summary>
    ''' Appends a row at the current RowCount. On a fresh layout, the first call uses row 0, the
    ''' next row 1, and so on, each 36 pixels high.
    ''' </summary>
    Private Shared Sub AddControl(layout As Windows.Forms.TableLayoutPanel, caption As String, control As Windows.Forms.Control)
        Dim row = layout.RowCount
        layout.RowCount += 1
        layout.RowStyles.Add(New Windows.Forms.RowStyle(Windows.Forms.SizeType.Absolute, 36.0F))
        control.Dock = Windows.Forms.DockStyle.Fill
        control.Margin = New Windows.Forms.Padding(3, 5, 3, 5)
        layout.Controls.Add(New Windows.Forms.Label With {
            .Text = caption,
            .Dock = Windows.Forms.DockStyle.Fill,
            .TextAlign = Drawing.ContentAlignment.MiddleLeft
        }, 0, row)
        layout.Controls.Add(control, 1, row)
    End Sub

    ''' <summary>
    ''' Uses round-trip formatting, so ParseNumber later recovers exactly the same Double; for
    ''' example, 0.1 is written as "0.1".
    ''' </summary>
    Private Sub Put(key As String, value As Double)
        fields(key).Text = FormatNumber(value)
    End Sub

    Private Sub Put(key As String, value As Integer)
        fields(key).Text = value.ToString(CultureInfo.InvariantCulture)
    End Sub

    Private Function Number(key As String, caption As String) As Double
        Return ParseNumber(fields(key).Text, caption)
    End Function

    ''' <summary>
    ''' Trimmed text is parsed with invariant culture. A leading sign is allowed, but "3.0" or an
    ''' empty field throws. No range check is made, so zero or negative counts pass.
    ''' </summary>
    Private Function IntegerNumber(key As String, caption As String) As Integer
        Dim value As Integer
        If Not Integer.TryParse(fields(key).Text.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, value) Then
            Throw New System.IO.InvalidDataException(caption & " должно быть целым числом.")
        End If
        Return value
    End Function

    Private Shared Function CellNumber(row As Windows.Forms.DataGridViewRow, name As String, caption As String) As Double
        Return ParseNumber(Convert.ToString(row.Cells(name).Value, CultureInfo.InvariantCulture), caption)
    End Function

    ''' <summary>
    ''' Null is treated as empty text and so fails. A comma is replaced by a dot, so "0,25" gives
    ''' 0.25, but "1,000.5" becomes "1.000.5" and is rejected. NaN and infinity are rejected even
    ''' when the text parses, and no sign or range check is made.
    ''' </summary>
    Private Shared Function ParseNumber(text As String, caption As String) As Double
        Dim value As Double
        If Not Double.TryParse(If(text, String.Empty).Trim().Replace(","c, "."c), NumberStyles.Float, CultureInfo.InvariantCulture, value) OrElse
           Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
            Throw New System.IO.InvalidDataException(caption & " содержит недопустимое число.")
        End If
        Return value
    End Function

    Private Shared Function FormatNumber(value As Double) As String
        Return value.ToString("R", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Shows at most four decimals; for example, 0.12345 is shown as "0.1235". If that rounding
    ''' would show 0 for a non-zero value, scientific notation is used instead: 0.00004 rounds to
    ''' "0", so "4E-5" is returned.
    ''' </summary>
    Private Shared Function CompactProfileNumber(value As Double) As String
        If value = 0.0 Then Return "0"
        Dim rounded = value.ToString("0.####", CultureInfo.InvariantCulture)
        Dim roundedValue As Double
        If Double.TryParse(rounded, NumberStyles.Float, CultureInfo.InvariantCulture, roundedValue) AndAlso roundedValue = 0.0 Then
            Return value.ToString("0.###E+0", CultureInfo.InvariantCulture)
        End If
        Return rounded
    End Function

    ''' <summary>
    ''' Short captions used as combo values. Any kind other than channel or solid, including the
    ''' hollow rectangle, maps to the tube caption.
    ''' </summary>
    Private Shared Function ProfileKindCaption(kind As BridgeConeStairSectionKind) As String
        Select Case kind
            Case BridgeConeStairSectionKind.Channel : Return "Швеллер"
            Case BridgeConeStairSectionKind.SolidRectangle : Return "Сплошное"
            Case Else : Return "Труба"
        End Select
    End Function

    ''' <summary>
    ''' Longer captions used only for the Kind cell tooltip.
    ''' </summary>
    Private Shared Function FullProfileKindCaption(kind As BridgeConeStairSectionKind) As String
        Select Case kind
            Case BridgeConeStairSectionKind.Channel : Return "Швеллер"
            Case BridgeConeStairSectionKind.SolidRectangle : Return "Сплошной прямоугольник"
            Case Else : Return "Замкнутый прямоугольный"
        End Select
    End Function

    ''' <summary>
    ''' Accepts both the short and the full solid caption. Any other text, including empty, becomes
    ''' a hollow rectangle, matching the fallback in ProfileKindCaption.
    ''' </summary>
    Private Shared Function ProfileKind(value As String) As BridgeConeStairSectionKind
        If value = "Швеллер" Then Return BridgeConeStairSectionKind.Channel
        If value = "Сплошное" OrElse value = "Сплошной прямоугольник" Then Return BridgeConeStairSectionKind.SolidRectangle
        Return BridgeConeStairSectionKind.RectangularHollow
    End Function

    ''' <summary>
    ''' Changes only the displayed text of the dimension cells; the stored value stays the full
    ''' round-trip string. Values that cannot be parsed are shown unchanged.
    ''' </summary>
    Private Sub FormatProfileCell(sender As Object, e As Windows.Forms.DataGridViewCellFormattingEventArgs)
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
        Select Case profilesGrid.Columns(e.ColumnIndex).Name
            Case "Width", "Height", "Wall"
                Dim value As Double
                If Double.TryParse(Convert.ToString(e.Value, CultureInfo.InvariantCulture).Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, value) _
                        AndAlso Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value) Then
                    e.Value = CompactProfileNumber(value)
                    e.FormattingApplied = True
                End If
        End Select
    End Sub

    ''' <summary>
    ''' The text-box editor would otherwise open with the compacted display text. Loading the raw
    ''' cell value here keeps the full precision from being replaced by the rounded text when the
    ''' edit is committed.
    ''' </summary>
    Private Sub ShowFullProfileValueForEditing(sender As Object, e As Windows.Forms.DataGridViewEditingControlShowingEventArgs)
        If profilesGrid.CurrentCell Is Nothing OrElse TypeOf e.Control IsNot Windows.Forms.DataGridViewTextBoxEditingControl Then Return
        Select Case profilesGrid.CurrentCell.OwningColumn.Name
            Case "Width", "Height", "Wall"
                CType(e.Control, Windows.Forms.DataGridViewTextBoxEditingControl).Text = Convert.ToString(profilesGrid.CurrentCell.Value, CultureInfo.InvariantCulture)
        End Select
    End Sub

    ''' <summary>
    ''' The tooltip is refreshed before notifying. Any finished cell edit counts as a change,
    ''' whether or not the value differs.
    ''' </summary>
    Private Sub ProfileCellEndEdit(sender As Object, e As Windows.Forms.DataGridViewCellEventArgs)
        If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
            UpdateProfileCellToolTip(profilesGrid.Rows(e.RowIndex).Cells(e.ColumnIndex))
        End If
        NotifyChanged(sender, e)
    End Sub

    ''' <summary>
    ''' Kind cells show the full section name, and dimension cells show the unrounded stored value
    ''' behind the compact display.
    ''' </summary>
    Private Shared Sub UpdateProfileCellToolTip(cell As Windows.Forms.DataGridViewCell)
        If cell.OwningColumn.Name = "Kind" Then
            cell.ToolTipText = FullProfileKindCaption(ProfileKind(Convert.ToString(cell.Value)))
        ElseIf cell.OwningColumn.Name = "Width" OrElse cell.OwningColumn.Name = "Height" OrElse cell.OwningColumn.Name = "Wall" Then
            cell.ToolTipText = "Полное значение: " & Convert.ToString(cell.Value, CultureInfo.InvariantCulture)
        End If
    End Sub

    ''' <summary>
    ''' Every user-facing change funnels through this handler. It sets dirty and raises
    ''' ConfigurationChanged unless a load is in progress.
    ''' </summary>
    Private Sub NotifyChanged(sender As Object, e As EventArgs)
        If loading Then Return
        dirty = True
        RaiseEvent ConfigurationChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Visibility is updated before notifying, so listeners see the grating group already matching
    ''' the new tread kind.
    ''' </summary>
    Private Sub TreadKindChanged(sender As Object, e As EventArgs)
        UpdateFamilyVisibility()
        NotifyChanged(sender, e)
    End Sub

    ''' <summary>
    ''' Adapts the grid's cell-event signature to the shared NotifyChanged; ProfileCellEndEdit
    ''' resolves to this overload.
    ''' </summary>
    Private Sub NotifyChanged(sender As Object, e As Windows.Forms.DataGridViewCellEventArgs)
        NotifyChanged(sender, EventArgs.Empty)
    End Sub
End Class
