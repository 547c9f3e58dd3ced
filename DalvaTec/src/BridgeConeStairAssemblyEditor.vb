' Provides a Windows Forms editor for one cone-stair assembly parameter object. Scalar values sit
' in keyed text boxes and a tread-kind combo on the first tab. Section profiles sit in a fixed
' six-row grid, and flights, platforms, supports and bearing beams each sit in a grid whose rows
' the user can add and delete. LoadAssembly pushes an object into every control while the loading
' flag mutes change notifications, and ReadAssembly commits pending grid edits and parses
' everything back into a new object, throwing InvalidDataException at the first bad value.
' ShiftElevations round-trips through both methods, and every input change funnels through the
' NotifyChanged overloads into AssemblyChanged.
Imports System.Globalization
Imports System.Windows.Forms

Friend NotInheritable Class BridgeConeStairAssemblyEditor
    Inherits UserControl

    ''' <summary>
    ''' Filled only by AddNumber while the main page is built, keyed by the same strings that Put,
    ''' Number and IntegerNumber use later; a key that was never registered makes those lookups
    ''' throw KeyNotFoundException.
    ''' </summary>
    Private ReadOnly fields As New Dictionary(Of String, TextBox)(StringComparer.Ordinal)
    ''' <summary>
    ''' The selected index is cast directly to and from BridgeConeStairTreadKind, so the order of
    ''' the items added in the constructor must follow the enum's numeric values.
    ''' </summary>
    Private ReadOnly treadCombo As New ComboBox() With {
        .Name = "BridgeConeStairTreadKindCombo",
        .DropDownStyle = ComboBoxStyle.DropDownList
    }
    Private ReadOnly noteText As New TextBox() With {.Name = "BridgeConeStairAssemblyNoteText", .Multiline = True, .ScrollBars = ScrollBars.Vertical}
    ''' <summary>
    ''' Holds exactly six rows created in CreateProfilesPage; LoadProfiles and ReadProfiles map row
    ''' index 0..5 to the six profile properties by position.
    ''' </summary>
    Private ReadOnly profileGrid As New DataGridView() With {.Name = "BridgeConeStairProfileGrid"}
    Private ReadOnly flightsGrid As New DataGridView() With {.Name = "BridgeConeStairFlightsGrid"}
    Private ReadOnly platformsGrid As New DataGridView() With {.Name = "BridgeConeStairPlatformsGrid"}
    Private ReadOnly supportsGrid As New DataGridView() With {.Name = "BridgeConeStairSupportsGrid"}
    Private ReadOnly beamsGrid As New DataGridView() With {.Name = "BridgeConeStairBearingBeamsGrid"}
    ''' <summary>
    ''' True only inside LoadAssembly, so that the TextChanged and grid events caused by filling
    ''' controls in code do not raise AssemblyChanged.
    ''' </summary>
    Private loading As Boolean

    Friend Sub New(style As BridgeModernDialogStyle)
        Name = "BridgeConeStairAssemblyEditor"
        Dock = DockStyle.Fill

        Dim tabs As New TabControl() With {.Dock = DockStyle.Fill}
        ' Pages must be built before the handler loops below, because CreateMainPage is what fills
        ' the fields dictionary that the TextChanged loop walks.
        tabs.TabPages.Add(CreateMainPage())
        tabs.TabPages.Add(CreateProfilesPage(style))
        ' Each column spec is "Name|Caption"; the Name part is the key later used by CellNumber,
        ' CellInteger and CellText, so it must match those calls exactly.
        tabs.TabPages.Add(CreateGridPage("Марши", flightsGrid, style, {"StartStation|Начало, м", "StepCount|Ступени", "RiserHeight|Подъём, м", "TreadSpacing|Шаг, м", "StringerMark|Марка косоура"}))
        tabs.TabPages.Add(CreateGridPage("Площадки", platformsGrid, style, {"StartStation|Начало, м", "Length|Длина, м", "TopElevation|Верх, м", "Thickness|Толщина, м", "Mark|Марка"}))
        tabs.TabPages.Add(CreateSupportsPage(style))
        tabs.TabPages.Add(CreateGridPage("Опорные балки", beamsGrid, style,
                                       {"StartStation|Начало, м", "Length|Длина вдоль, м", "TopElevation|Верх, м",
                                       "Width|Ширина поперёк, м", "Depth|Высота, м", "Mark|Марка"}))
        Controls.Add(tabs)

        ' Index 0 and 1 become the tread kind values through the casts in LoadAssembly and
        ' ReadAssembly.
        treadCombo.Items.AddRange({"Сплошная ступень", "Решётчатый настил"})
        AddHandler treadCombo.SelectedIndexChanged, AddressOf NotifyChanged
        AddHandler noteText.TextChanged, AddressOf NotifyChanged
        For Each field In fields.Values
            AddHandler field.TextChanged, AddressOf NotifyChanged
        Next
        ' Grid edits are reported when a cell edit ends, when rows are removed and when the user
        ' adds a row, not on every keystroke inside a cell.
        For Each grid In {profileGrid, flightsGrid, platformsGrid, supportsGrid, beamsGrid}
            AddHandler grid.CellEndEdit, AddressOf NotifyChanged
            AddHandler grid.RowsRemoved, AddressOf NotifyChanged
            AddHandler grid.UserAddedRow, AddressOf NotifyChanged
        Next
    End Sub

    ''' <summary>
    ''' Raised for user edits and once after ShiftElevations; changes made by LoadAssembly alone do
    ''' not raise it.
    ''' </summary>
    Friend Event AssemblyChanged As EventHandler

    ''' <summary>
    ''' A Nothing argument loads a default-constructed parameter object. The grid loaders clear
    ''' their rows first, so loading replaces the previous contents rather than appending to them.
    ''' The profile grid is the exception: it is overwritten in place.
    ''' </summary>
    Friend Sub LoadAssembly(value As BridgeConeStairAssemblyParameters)
        ' The flag is set before any control changes, so none of the handlers wired in the
        ' constructor fire AssemblyChanged during the load.
        loading = True
        Try
            Dim assembly = If(value, New BridgeConeStairAssemblyParameters())
            Put("TopElevation", assembly.TopElevation)
            Put("StartOffset", assembly.StartOffset)
            Put("StepDepth", assembly.StepDepth)
            Put("StepThickness", assembly.StepThickness)
            ' SelectedIndex accepts only -1, 0 or 1 here, so a tread kind outside the two combo
            ' items makes the setter throw an ArgumentOutOfRangeException.
            treadCombo.SelectedIndex = CInt(assembly.TreadKind)
            Put("SteelDensity", assembly.SteelDensity)
            Put("GratingBarWidth", assembly.GratingBarWidth)
            Put("GratingBarHeight", assembly.GratingBarHeight)
            Put("GratingBarSpacing", assembly.GratingBarSpacing)
            Put("StringerWidth", assembly.StringerWidth)
            Put("StringerDepth", assembly.StringerDepth)
            ' Which Put overload runs depends on the property's type; ReadAssembly reads this key
            ' back with IntegerNumber, so the text must be a plain integer.
            Put("StringerCount", assembly.StringerCount)
            Put("StringerBearingLength", assembly.StringerBearingLength)
            Put("StringerUpperBearingLength", assembly.StringerUpperBearingLength)
            Put("StringerLowerBearingLength", assembly.StringerLowerBearingLength)
            Put("SteelSeatLength", assembly.SteelSeatLength)
            Put("SteelSeatWidth", assembly.SteelSeatWidth)
            Put("SteelSeatThickness", assembly.SteelSeatThickness)
            Put("SteelSeatWebThickness", assembly.SteelSeatWebThickness)
            Put("SteelSeatClearance", assembly.SteelSeatClearance)
            Put("BasePlateWidth", assembly.BasePlateWidth)
            Put("BasePlateLength", assembly.BasePlateLength)
            Put("BasePlateThickness", assembly.BasePlateThickness)
            Put("InfillSpacing", assembly.InfillSpacing)
            Put("TerminalDrop", assembly.TerminalDrop)
            noteText.Text = If(assembly.Note, String.Empty)
            ' Only writes into the six existing rows, so it relies on CreateProfilesPage having
            ' run in the constructor.
            LoadProfiles(assembly)
            LoadFlights(assembly.Flights)
            LoadPlatforms(assembly.Platforms)
            LoadSupports(assembly.Supports)
            LoadBeams(assembly.BearingBeams)
        Finally
            ' Runs even when a load throws part way, so later user edits still notify.
            loading = False
        End Try
    End Sub

    Friend Function ReadAssembly() As BridgeConeStairAssemblyParameters
        ' Commits any cell still being edited so that its typed text is in the cell value before
        ' it is parsed; without this, the last edit would be silently lost.
        EndAllEdits()
        ' Initializer members are evaluated in the listed order, so when several fields are
        ' invalid the exception names the first one in this list. No partly built object escapes,
        ' because the exception leaves before the Return.
        Dim result As New BridgeConeStairAssemblyParameters() With {
            .TopElevation = Number("TopElevation", "Верхняя отметка"),
            .StartOffset = Number("StartOffset", "Начальный сдвиг"),
            .StepDepth = Number("StepDepth", "Глубина ступени"),
            .StepThickness = Number("StepThickness", "Толщина ступени"),
            .TreadKind = CType(Math.Max(0, treadCombo.SelectedIndex), BridgeConeStairTreadKind),
            .SteelDensity = Number("SteelDensity", "Плотность стали"),
            .GratingBarWidth = Number("GratingBarWidth", "Ширина полосы настила"),
            .GratingBarHeight = Number("GratingBarHeight", "Высота полосы настила"),
            .GratingBarSpacing = Number("GratingBarSpacing", "Шаг полос настила"),
            .StringerWidth = Number("StringerWidth", "Ширина косоура"),
            .StringerDepth = Number("StringerDepth", "Высота косоура"),
            .StringerCount = IntegerNumber("StringerCount", "Количество косоуров"),
            .StringerBearingLength = Number("StringerBearingLength", "Опорная длина косоура"),
            .StringerUpperBearingLength = Number("StringerUpperBearingLength", "Верхняя полка косоура"),
            .StringerLowerBearingLength = Number("StringerLowerBearingLength", "Нижняя полка косоура"),
            .SteelSeatLength = Number("SteelSeatLength", "Длина опоры ступени"),
            .SteelSeatWidth = Number("SteelSeatWidth", "Ширина опоры ступени"),
            .SteelSeatThickness = Number("SteelSeatThickness", "Толщина опорной полки ступени"),
            .SteelSeatWebThickness = Number("SteelSeatWebThickness", "Толщина стенки опоры ступени"),
            .SteelSeatClearance = Number("SteelSeatClearance", "Зазор над косоуром"),
            .BasePlateWidth = Number("BasePlateWidth", "Ширина опорной плиты"),
            .BasePlateLength = Number("BasePlateLength", "Длина опорной плиты"),
            .BasePlateThickness = Number("BasePlateThickness", "Толщина опорной плиты"),
            .InfillSpacing = Number("InfillSpacing", "Шаг заполнения ограждения"),
            .TerminalDrop = Number("TerminalDrop", "Остаточный перепад"),
            .Note = noteText.Text
        }
        ' Profiles get fresh objects, while the four row grids append to the collections already
        ' exposed by the new result object; any invalid cell aborts the whole read.
        ReadProfiles(result)
        ReadFlights(result.Flights)
        ReadPlatforms(result.Platforms)
        ReadSupports(result.Supports)
        ReadBeams(result.BearingBeams)
        Return result
    End Function

    ''' <summary>
    ''' Moves every absolute elevation by the same amount, so the geometry keeps its shape. Flight
    ''' rows hold only stations, step counts and relative rise, so they are left as they are. If any
    ''' field in the editor fails to parse, ReadAssembly throws before anything is changed.
    ''' </summary>
    Friend Sub ShiftElevations(newTopElevation As Double)
        ' Checked up front because NaN or an infinity would spread into every shifted elevation
        ' through the delta.
        If Double.IsNaN(newTopElevation) OrElse Double.IsInfinity(newTopElevation) Then Throw New IO.InvalidDataException("Новая верхняя отметка недопустима.")
        Dim assembly = ReadAssembly()
        ' Example: the current top is 12.5 and the new top is 10.0, so delta is -2.5; a platform
        ' top of 8.0 becomes 5.5, and a footing bottom of 3.0 becomes 0.5.
        Dim delta = newTopElevation - assembly.TopElevation
        ' Adding delta rather than assigning keeps one formula for all elevations; the result
        ' equals newTopElevation up to floating-point rounding.
        assembly.TopElevation += delta
        For Each platform In assembly.Platforms
            platform.TopElevation += delta
        Next
        For Each support In assembly.Supports
            support.FootingBottomElevation += delta
        Next
        For Each beam In assembly.BearingBeams
            beam.TopElevation += delta
        Next
        ' Reloading runs with loading set, so no events fire from the control updates; the single
        ' explicit RaiseEvent below reports the whole shift as one change.
        LoadAssembly(assembly)
        RaiseEvent AssemblyChanged(Me, EventArgs.Empty)
    End Sub

    Private Function CreateMainPage() As TabPage
        Dim page As New TabPage("Основное") With {.BackColor = BridgeModernDialogStyle.CardColor}
        Dim scroll As New Panel() With {.Dock = DockStyle.Fill, .AutoScroll = True}
        ' An auto-sized layout docked to the top inside an AutoScroll panel grows with its rows,
        ' and the panel scrolls once the rows exceed the visible height.
        Dim layout As New TableLayoutPanel() With {.Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 2, .Padding = New Padding(8)}
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 58.0F))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 42.0F))
        ' Rows appear top to bottom in call order; each AddNumber also registers its key in
        ' fields, so every key here must be unique.
        AddNumber(layout, "TopElevation", "Верхняя отметка, м")
        AddNumber(layout, "StartOffset", "Начальный сдвиг от бровки, м")
        AddNumber(layout, "StepDepth", "Глубина ступени, м")
        AddNumber(layout, "StepThickness", "Толщина ступени/листа, м")
        AddControl(layout, "Тип ступени", treadCombo)
        AddNumber(layout, "SteelDensity", "Плотность стали, кг/м³")
        AddNumber(layout, "GratingBarWidth", "Ширина полосы настила, м")
        AddNumber(layout, "GratingBarHeight", "Высота полосы настила, м")
        AddNumber(layout, "GratingBarSpacing", "Шаг полос настила, м")
        AddNumber(layout, "StringerWidth", "Ширина ж/б косоура, м")
        AddNumber(layout, "StringerDepth", "Высота ж/б косоура, м")
        AddNumber(layout, "StringerCount", "Количество косоуров")
        AddNumber(layout, "StringerBearingLength", "Предшествующая опорная длина, м")
        AddNumber(layout, "StringerUpperBearingLength", "Верхняя плоская полка, м")
        AddNumber(layout, "StringerLowerBearingLength", "Нижняя плоская полка, м")
        AddNumber(layout, "SteelSeatLength", "Длина опоры стальной ступени, м")
        AddNumber(layout, "SteelSeatWidth", "Ширина опоры стальной ступени, м")
        AddNumber(layout, "SteelSeatThickness", "Толщина опорной полки, м")
        AddNumber(layout, "SteelSeatWebThickness", "Толщина стенки опоры, м")
        AddNumber(layout, "SteelSeatClearance", "Зазор над косоуром, м")
        AddNumber(layout, "BasePlateWidth", "Ширина опорной плиты, м")
        AddNumber(layout, "BasePlateLength", "Длина опорной плиты, м")
        AddNumber(layout, "BasePlateThickness", "Толщина опорной плиты, м")
        AddNumber(layout, "InfillSpacing", "Шаг заполнения ограждения, м")
        AddNumber(layout, "TerminalDrop", "Остаточный нижний перепад, м")
        noteText.Height = 72
        ' The note row is 78 pixels high, taller than the 36-pixel default, so the multiline box
        ' shows several lines.
        AddControl(layout, "Примечание", noteText, 78)
        scroll.Controls.Add(layout)
        page.Controls.Add(scroll)
        Return page
    End Function

    Private Function CreateProfilesPage(style As BridgeModernDialogStyle) As TabPage
        Dim page As New TabPage("Профили") With {.BackColor = BridgeModernDialogStyle.CardColor}
        ' Passing False stops the user from adding or deleting rows, which keeps the six-row
        ' positional mapping intact.
        ConfigureGrid(profileGrid, style, False)
        profileGrid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Profile", .HeaderText = "Профиль", .ReadOnly = True, .Width = 145})
        Dim kind As New DataGridViewComboBoxColumn() With {.Name = "Kind", .HeaderText = "Сечение", .Width = 180}
        ' These captions must match the strings in ProfileKindCaption and ProfileKind exactly,
        ' because the cell value is stored and compared as text.
        kind.Items.AddRange({"Замкнутый прямоугольный", "Швеллер", "Сплошной прямоугольник"})
        profileGrid.Columns.Add(kind)
        AddTextColumn(profileGrid, "Width", "Ширина, м")
        AddTextColumn(profileGrid, "Height", "Высота, м")
        AddTextColumn(profileGrid, "Wall", "Стенка, м")
        ' Sorting would reorder the rows, and the profile each row belongs to is decided purely by
        ' its index, so sorting is turned off for every column.
        For Each column As DataGridViewColumn In profileGrid.Columns
            column.SortMode = DataGridViewColumnSortMode.NotSortable
        Next
        ' This order must stay in step with the profile arrays in LoadProfiles and ReadProfiles,
        ' since row 0 is the stringer profile, row 1 the support, and so on.
        For Each profileName In {"Косоур", "Стойка опоры", "Рама площадки", "Стойка ограждения", "Поручень", "Заполнение"}
            profileGrid.Rows.Add(profileName, Nothing, Nothing, Nothing, Nothing)
        Next
        page.Controls.Add(profileGrid)
        Return page
    End Function

    Private Function CreateSupportsPage(style As BridgeModernDialogStyle) As TabPage
        Dim page = CreateGridPage("Опоры", supportsGrid, style,
                                  {"Station|Ось, м", "FootingBottomElevation|Низ фундамента, м", "FootingHeight|Высота фундамента, м",
                                  "FootingBottomWidth|Низ B, м", "FootingBottomLength|Низ L, м",
                                  "FootingTopWidth|Верх B, м", "FootingTopLength|Верх L, м", "PostWidth|Стойка B, м",
                                  "PostDepth|Стойка L, м", "PostHeight|Высота стойки, м", "Mark|Марка"})
        ' Index 7 puts the check box after FootingTopLength, the seventh text column at indices
        ' 0..6, which matches the position of support.HasPost in the Rows.Add call in
        ' LoadSupports.
        supportsGrid.Columns.Insert(7, New DataGridViewCheckBoxColumn() With {.Name = "HasPost", .HeaderText = "Есть стойка", .Width = 85})
        Return page
    End Function

    ''' <summary>
    ''' Builds one tab from a list of "Name|Caption" specs. A spec without a "|" makes parts(1)
    ''' throw, because every column needs both a name and a header.
    ''' </summary>
    Private Function CreateGridPage(caption As String, grid As DataGridView, style As BridgeModernDialogStyle,
                                    columns As String()) As TabPage
        Dim page As New TabPage(caption) With {.BackColor = BridgeModernDialogStyle.CardColor}
        ConfigureGrid(grid, style, True)
        For Each item As String In columns
            Dim parts = item.Split("|"c)
            AddTextColumn(grid, parts(0), parts(1))
        Next
        page.Controls.Add(grid)
        Return page
    End Function

    Private Shared Sub ConfigureGrid(grid As DataGridView, style As BridgeModernDialogStyle, allowRows As Boolean)
        ' The shared dialog style is applied first, and the settings after it override whatever
        ' the style set for these properties.
        style.ConfigureGrid(grid, False)
        grid.Dock = DockStyle.Fill
        ' Columns are defined by hand and reached by name, so automatic columns from a data source
        ' must not appear.
        grid.AutoGenerateColumns = False
        grid.AllowUserToAddRows = allowRows
        grid.AllowUserToDeleteRows = allowRows
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        grid.ScrollBars = ScrollBars.Both
    End Sub

    ''' <summary>
    ''' Columns get a fixed width because ConfigureGrid switches column auto-sizing off.
    ''' </summary>
    Private Shared Sub AddTextColumn(grid As DataGridView, name As String, caption As String)
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = name, .HeaderText = caption, .Width = 115})
    End Sub

    Private Sub AddNumber(layout As TableLayoutPanel, key As String, caption As String)
        ' The control name is built from the key, for example
        ' "BridgeConeStairAssemblyTopElevationText"; Dictionary.Add throws if the same key is
        ' registered twice.
        Dim textBox As New TextBox() With {.Name = "BridgeConeStairAssembly" & key & "Text"}
        fields.Add(key, textBox)
        AddControl(layout, caption, textBox)
    End Sub

    Private Shared Sub AddControl(layout As TableLayoutPanel, caption As String, control As Control, Optional height As Integer = 36)
        ' RowCount is read before it is increased, so row is the zero-based index of the new row;
        ' the caption label goes in column 0 and the editor in column 1.
        Dim row = layout.RowCount
        layout.RowCount += 1
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, height))
        control.Dock = DockStyle.Fill
        control.Margin = New Padding(3, 5, 3, 5)
        layout.Controls.Add(New Label() With {.Text = caption, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, row)
        layout.Controls.Add(control, 1, row)
    End Sub

    ''' <summary>
    ''' A Nothing profile is shown with default-constructed values, so every row always gets a
    ''' section kind and three numbers.
    ''' </summary>
    Private Sub LoadProfiles(value As BridgeConeStairAssemblyParameters)
        Dim profiles As BridgeConeStairSectionParameters() = {
            value.StringerProfile, value.SupportProfile, value.PlatformFrameProfile, value.PostProfile,
            value.HandrailProfile, value.InfillProfile}
        For row As Integer = 0 To profiles.Length - 1
            Dim profile = If(profiles(row), New BridgeConeStairSectionParameters())
            profileGrid.Rows(row).Cells("Kind").Value = ProfileKindCaption(profile.SectionKind)
            profileGrid.Rows(row).Cells("Width").Value = FormatNumber(profile.Width)
            profileGrid.Rows(row).Cells("Height").Value = FormatNumber(profile.Height)
            profileGrid.Rows(row).Cells("Wall").Value = FormatNumber(profile.WallThickness)
        Next
    End Sub

    ''' <summary>
    ''' Always builds six new section objects instead of reusing the loaded ones, so the result
    ''' reflects only what the grid shows.
    ''' </summary>
    Private Sub ReadProfiles(value As BridgeConeStairAssemblyParameters)
        Dim profiles = New BridgeConeStairSectionParameters() {
            New BridgeConeStairSectionParameters(), New BridgeConeStairSectionParameters(),
            New BridgeConeStairSectionParameters(), New BridgeConeStairSectionParameters(),
            New BridgeConeStairSectionParameters(), New BridgeConeStairSectionParameters()}
        For row As Integer = 0 To profiles.Length - 1
            ' An empty or unrecognised Kind cell becomes an empty string here and falls through to
            ' RectangularHollow in ProfileKind.
            profiles(row).SectionKind = ProfileKind(Convert.ToString(profileGrid.Rows(row).Cells("Kind").Value))
            profiles(row).Width = CellNumber(profileGrid.Rows(row), "Width", "Ширина профиля")
            profiles(row).Height = CellNumber(profileGrid.Rows(row), "Height", "Высота профиля")
            profiles(row).WallThickness = CellNumber(profileGrid.Rows(row), "Wall", "Толщина стенки профиля")
        Next
        value.StringerProfile = profiles(0)
        value.SupportProfile = profiles(1)
        value.PlatformFrameProfile = profiles(2)
        value.PostProfile = profiles(3)
        value.HandrailProfile = profiles(4)
        value.InfillProfile = profiles(5)
    End Sub

    Private Sub LoadFlights(values As IEnumerable(Of BridgeConeStairAssemblyFlightParameters))
        flightsGrid.Rows.Clear()
        ' A Nothing collection loads as no rows. StepCount goes in as a raw integer, which
        ' CellInteger later turns back into text for parsing.
        For Each flight In If(values, Enumerable.Empty(Of BridgeConeStairAssemblyFlightParameters)())
            flightsGrid.Rows.Add(FormatNumber(flight.StartStation), flight.StepCount, FormatNumber(flight.RiserHeight),
                                 FormatNumber(flight.TreadSpacing), flight.StringerMark)
        Next
    End Sub

    Private Sub ReadFlights(target As List(Of BridgeConeStairAssemblyFlightParameters))
        ' DataRows skips the trailing new-row placeholder, so an untouched blank row is not parsed
        ' and does not throw.
        For Each row In DataRows(flightsGrid)
            target.Add(New BridgeConeStairAssemblyFlightParameters() With {
                       .StartStation = CellNumber(row, "StartStation", "Начало марша"),
                       .StepCount = CellInteger(row, "StepCount", "Количество ступеней"),
                       .RiserHeight = CellNumber(row, "RiserHeight", "Подъём ступени"),
                       .TreadSpacing = CellNumber(row, "TreadSpacing", "Шаг ступеней"),
                       .StringerMark = CellText(row, "StringerMark")})
        Next
    End Sub

    Private Sub LoadPlatforms(values As IEnumerable(Of BridgeConeStairAssemblyPlatformParameters))
        platformsGrid.Rows.Clear()
        For Each platform In If(values, Enumerable.Empty(Of BridgeConeStairAssemblyPlatformParameters)())
            ' Values are passed in the same order as the columns created in the constructor;
            ' Rows.Add fills cells by position, not by name.
            platformsGrid.Rows.Add(FormatNumber(platform.StartStation), FormatNumber(platform.Length),
                                   FormatNumber(platform.TopElevation), FormatNumber(platform.Thickness), platform.Mark)
        Next
    End Sub

    Private Sub ReadPlatforms(target As List(Of BridgeConeStairAssemblyPlatformParameters))
        For Each row In DataRows(platformsGrid)
            ' Every number is required, so a platform row with a blank cell fails the whole read
            ' with that cell's caption.
            target.Add(New BridgeConeStairAssemblyPlatformParameters() With {
                       .StartStation = CellNumber(row, "StartStation", "Начало площадки"),
                       .Length = CellNumber(row, "Length", "Длина площадки"),
                       .TopElevation = CellNumber(row, "TopElevation", "Отметка площадки"),
                       .Thickness = CellNumber(row, "Thickness", "Толщина площадки"),
                       .Mark = CellText(row, "Mark")})
        Next
    End Sub

    Private Sub LoadSupports(values As IEnumerable(Of BridgeConeStairAssemblySupportParameters))
        supportsGrid.Rows.Clear()
        For Each support In If(values, Enumerable.Empty(Of BridgeConeStairAssemblySupportParameters)())
            ' Twelve values for twelve columns, with HasPost in eighth place to line up with the
            ' check-box column inserted at index 7.
            supportsGrid.Rows.Add(FormatNumber(support.Station), FormatNumber(support.FootingBottomElevation),
                                  FormatNumber(support.FootingHeight), FormatNumber(support.FootingBottomWidth),
                                  FormatNumber(support.FootingBottomLength), FormatNumber(support.FootingTopWidth),
                                  FormatNumber(support.FootingTopLength), support.HasPost, FormatNumber(support.PostWidth),
                                  FormatNumber(support.PostDepth), FormatNumber(support.PostHeight), support.Mark)
        Next
    End Sub

    Private Sub ReadSupports(target As List(Of BridgeConeStairAssemblySupportParameters))
        For Each row In DataRows(supportsGrid)
            target.Add(New BridgeConeStairAssemblySupportParameters() With {
                       .Station = CellNumber(row, "Station", "Ось опоры"),
                       .FootingBottomElevation = CellNumber(row, "FootingBottomElevation", "Низ фундамента"),
                       .FootingHeight = CellNumber(row, "FootingHeight", "Высота фундамента"),
                       .FootingBottomWidth = CellNumber(row, "FootingBottomWidth", "Ширина низа фундамента"),
                       .FootingBottomLength = CellNumber(row, "FootingBottomLength", "Длина низа фундамента"),
                       .FootingTopWidth = CellNumber(row, "FootingTopWidth", "Ширина верха фундамента"),
                       .FootingTopLength = CellNumber(row, "FootingTopLength", "Длина верха фундамента"),
                       .HasPost = CellBoolean(row, "HasPost"), .PostWidth = CellNumber(row, "PostWidth", "Ширина стойки"),
                       .PostDepth = CellNumber(row, "PostDepth", "Глубина стойки"),
                       .PostHeight = CellNumber(row, "PostHeight", "Высота стойки"), .Mark = CellText(row, "Mark")})
        Next
    End Sub

    Private Sub LoadBeams(values As IEnumerable(Of BridgeConeStairAssemblyBearingBeamParameters))
        beamsGrid.Rows.Clear()
        ' A Nothing collection loads as an empty grid.
        For Each beam In If(values, Enumerable.Empty(Of BridgeConeStairAssemblyBearingBeamParameters)())
            beamsGrid.Rows.Add(FormatNumber(beam.StartStation), FormatNumber(beam.Length), FormatNumber(beam.TopElevation),
                               FormatNumber(beam.Width), FormatNumber(beam.Depth), beam.Mark)
        Next
    End Sub

    Private Sub ReadBeams(target As List(Of BridgeConeStairAssemblyBearingBeamParameters))
        For Each row In DataRows(beamsGrid)
            ' Errors on the first column name this value the beam's axis, although the column key
            ' is StartStation.
            target.Add(New BridgeConeStairAssemblyBearingBeamParameters() With {
                       .StartStation = CellNumber(row, "StartStation", "Ось опорной балки"),
                       .Length = CellNumber(row, "Length", "Длина опорной балки"),
                       .TopElevation = CellNumber(row, "TopElevation", "Отметка опорной балки"),
                       .Width = CellNumber(row, "Width", "Ширина опорной балки"),
                       .Depth = CellNumber(row, "Depth", "Высота опорной балки"),
                       .Mark = CellText(row, "Mark")})
        Next
    End Sub

    Private Sub EndAllEdits()
        ' EndEdit commits only the current cell of each grid; text boxes need no commit, because
        ' their Text is always up to date.
        For Each grid In {profileGrid, flightsGrid, platformsGrid, supportsGrid, beamsGrid}
            grid.EndEdit()
        Next
    End Sub

    Private Sub Put(key As String, value As Double)
        ' Uses the round-trip format, so reading the text back gives exactly the same Double.
        fields(key).Text = FormatNumber(value)
    End Sub

    Private Sub Put(key As String, value As Integer)
        ' Written with the invariant culture so that IntegerNumber, which parses with the same
        ' culture, accepts it.
        fields(key).Text = value.ToString(CultureInfo.InvariantCulture)
    End Sub

    Private Function Number(key As String, caption As String) As Double
        Return ParseNumber(fields(key).Text, caption)
    End Function

    Private Function IntegerNumber(key As String, caption As String) As Integer
        Dim result As Integer
        ' Leading and trailing spaces are removed, and NumberStyles.Integer allows a sign but no
        ' decimal point, so "3" passes while "3.0" or "3,0" is rejected.
        If Not Integer.TryParse(fields(key).Text.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, result) Then
            Throw New IO.InvalidDataException(caption & " должно быть целым числом.")
        End If
        Return result
    End Function

    Private Shared Function CellNumber(row As DataGridViewRow, name As String, caption As String) As Double
        ' The invariant conversion turns an empty cell into an empty string, which ParseNumber
        ' then rejects with the caption.
        Return ParseNumber(Convert.ToString(row.Cells(name).Value, CultureInfo.InvariantCulture), caption)
    End Function

    Private Shared Function CellInteger(row As DataGridViewRow, name As String, caption As String) As Integer
        Dim result As Integer
        ' Example: a StepCount cell holding "12" parses to 12, while "12.5" or an empty cell
        ' throws with the caption.
        If Not Integer.TryParse(CellText(row, name), NumberStyles.Integer, CultureInfo.InvariantCulture, result) Then
            Throw New IO.InvalidDataException(caption & " должно быть целым числом.")
        End If
        Return result
    End Function

    Private Shared Function CellText(row As DataGridViewRow, name As String) As String
        ' Convert.ToString of Nothing is an empty string, so Trim is safe for empty cells.
        Return Convert.ToString(row.Cells(name).Value, CultureInfo.InvariantCulture).Trim()
    End Function

    Private Shared Function CellBoolean(row As DataGridViewRow, name As String) As Boolean
        Dim value = row.Cells(name).Value
        ' A check-box cell in a row the user has just added can hold Nothing; that case is treated
        ' as False instead of being passed to Convert.
        Return value IsNot Nothing AndAlso Convert.ToBoolean(value, CultureInfo.InvariantCulture)
    End Function

    Private Shared Function ParseNumber(text As String, caption As String) As Double
        Dim value As Double
        ' Trimming and turning a comma into a dot accept both decimal separators: "1,5" and "1.5"
        ' both give 1.5, while "1,234.5" becomes "1.234.5" and fails. NumberStyles.Float allows a
        ' sign and an exponent but no thousands separators.
        If Not Double.TryParse((If(text, String.Empty)).Trim().Replace(","c, "."c), NumberStyles.Float, CultureInfo.InvariantCulture, value) OrElse
           Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
            Throw New IO.InvalidDataException(caption & " содержит недопустимое число.")
        End If
        Return value
    End Function

    Private Shared Function FormatNumber(value As Double) As String
        ' "R" keeps enough digits to round-trip, for example 0.1 gives "0.1", and the invariant
        ' culture always writes a dot, which ParseNumber accepts.
        Return value.ToString("R", CultureInfo.InvariantCulture)
    End Function

    Private Shared Function ProfileKindCaption(kind As BridgeConeStairSectionKind) As String
        ' Any kind not listed here, including future or out-of-range values, is shown as the
        ' closed rectangular caption, the same default that ProfileKind returns.
        Select Case kind
            Case BridgeConeStairSectionKind.Channel
                Return "Швеллер"
            Case BridgeConeStairSectionKind.SolidRectangle
                Return "Сплошной прямоугольник"
            Case Else
                Return "Замкнутый прямоугольный"
        End Select
    End Function

    Private Shared Function ProfileKind(value As String) As BridgeConeStairSectionKind
        ' Exact, case-sensitive comparison against the combo captions; any other text, including
        ' an empty string, maps to RectangularHollow.
        If value = "Швеллер" Then Return BridgeConeStairSectionKind.Channel
        If value = "Сплошной прямоугольник" Then Return BridgeConeStairSectionKind.SolidRectangle
        Return BridgeConeStairSectionKind.RectangularHollow
    End Function

    Private Sub NotifyChanged(sender As Object, e As EventArgs)
        ' Every change path ends here, so the loading check in this one place is enough to mute
        ' all notifications during LoadAssembly.
        If Not loading Then RaiseEvent AssemblyChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The typed overloads exist so that each grid event's handler signature can be matched by
    ''' AddressOf; all of them forward to the EventArgs version.
    ''' </summary>
    Private Sub NotifyChanged(sender As Object, e As DataGridViewCellEventArgs)
        NotifyChanged(sender, EventArgs.Empty)
    End Sub

    Private Sub NotifyChanged(sender As Object, e As DataGridViewRowsRemovedEventArgs)
        NotifyChanged(sender, EventArgs.Empty)
    End Sub

    Private Sub NotifyChanged(sender As Object, e As DataGridViewRowEventArgs)
        NotifyChanged(sender, EventArgs.Empty)
    End Sub

    Private Shared Iterator Function DataRows(grid As DataGridView) As IEnumerable(Of DataGridViewRow)
        For Each row As DataGridViewRow In grid.Rows
            ' IsNewRow marks the empty placeholder row that appears when adding rows is allowed;
            ' yielding it would make every read fail on its blank cells.
            If Not row.IsNewRow Then Yield row
        Next
    End Function
End Class
