' Builds and styles WinForms dialogs from one shared palette and three fonts. ConfigureForm
' prepares a form and clamps its size to the screen once it is shown. CreateRoot stacks a header,
' body and footer in a three-row table. The other Create and Configure helpers build or restyle
' headers, cards, footers, buttons, grids and combo boxes so they match. The colors are shared
' read-only fields. The fonts belong to each instance and are released by Dispose, and the
' controls styled here hold references to those same Font objects.
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Applies a consistent visual language to the structure dialogs.
''' </summary>
Public NotInheritable Class BridgeModernDialogStyle
    Implements IDisposable

    ''' <summary>
    ''' Shared palette used by every builder and Configure method, so all dialogs styled here draw
    ''' from the same seven colors.
    ''' </summary>
    Public Shared ReadOnly CanvasColor As Color = Color.FromArgb(243, 246, 250)
    Public Shared ReadOnly CardColor As Color = Color.White
    Public Shared ReadOnly TextColor As Color = Color.FromArgb(32, 50, 77)
    Public Shared ReadOnly MutedTextColor As Color = Color.FromArgb(93, 109, 133)
    Public Shared ReadOnly AccentColor As Color = Color.FromArgb(37, 99, 235)
    Public Shared ReadOnly AccentPaleColor As Color = Color.FromArgb(232, 240, 254)
    Public Shared ReadOnly BorderColor As Color = Color.FromArgb(218, 226, 237)

    ''' <summary>
    ''' Each font property returns this same instance on every call. The instance is owned by this
    ''' object and freed in Dispose, so styled controls share it rather than getting their own copy.
    ''' </summary>
    Private ReadOnly regularFontValue As New Font("Segoe UI", 9.5F, FontStyle.Regular, GraphicsUnit.Point)
    Private ReadOnly titleFontValue As New Font("Segoe UI Semibold", 17.0F, FontStyle.Bold, GraphicsUnit.Point)
    Private ReadOnly boldFontValue As New Font("Segoe UI Semibold", 9.5F, FontStyle.Bold, GraphicsUnit.Point)
    ''' <summary>
    ''' Set on the first Dispose so that later calls return without disposing the fonts a second
    ''' time.
    ''' </summary>
    Private disposedValue As Boolean

    Public ReadOnly Property RegularFont As Font
        Get
            Return regularFontValue
        End Get
    End Property

    Public ReadOnly Property TitleFont As Font
        Get
            Return titleFontValue
        End Get
    End Property

    Public ReadOnly Property BoldFont As Font
        Get
            Return boldFontValue
        End Get
    End Property

    ''' <summary>
    ''' Applies the default dialog size so it fits smaller monitors without DPI-based inflation.
    ''' </summary>
    ''' <param name="form">The dialog form being prepared for display.</param>
    ''' <param name="preferredSize">The preferred logical dialog size at 100 percent scale.</param>
    ''' <param name="minimumSize">The absolute minimum logical dialog size allowed for a constrained screen.</param>
    ''' <remarks>
    ''' The dialog still completes layout using runtime DPI scaling, but it must not enlarge the default
    ''' WinForms dialog frame on HiDPI settings. The initial size is clamped after showing to the active
    ''' screen working area so 2K displays cannot render the modal window off-screen.
    ''' </remarks>
    Public Sub ConfigureForm(form As Form, preferredSize As Size, minimumSize As Size)
        MirobexWindowIcon.Apply(form)
        ' With Dpi scaling, layout still grows with the monitor DPI at runtime, while the sizes
        ' set below are given in logical units.
        form.AutoScaleMode = Windows.Forms.AutoScaleMode.Dpi
        form.Font = RegularFont
        form.BackColor = CanvasColor
        form.ForeColor = TextColor
        form.StartPosition = FormStartPosition.CenterScreen
        ' MinimumSize is set before Size. WinForms raises a Size below the current minimum up to
        ' that minimum, so a preferredSize smaller than minimumSize ends up at the minimum.
        form.MinimumSize = minimumSize
        form.Size = preferredSize

        ' Clamping waits for Shown because only then does the form sit on a definite screen. Each
        ' dimension is capped at that screen's working area less 24 px. For example, a 1366×728
        ' working area with minimum 900×700 and preferred 1200×800 gives a minimum of 900×700 and
        ' a size of 1200×704.
        AddHandler form.Shown,
            Sub()
                Dim workingArea As Rectangle = Screen.FromControl(form).WorkingArea
                Dim minWidth As Integer = Math.Min(minimumSize.Width, workingArea.Width - 24)
                Dim minHeight As Integer = Math.Min(minimumSize.Height, workingArea.Height - 24)
                Dim preferredWidth As Integer =
                    Math.Min(preferredSize.Width, workingArea.Width - 24)
                Dim preferredHeight As Integer =
                    Math.Min(preferredSize.Height, workingArea.Height - 24)
                ' The minimum is lowered before the size is applied; otherwise an old minimum
                ' taller than the screen would push the new Size back up past the working area.
                form.MinimumSize = New Size(minWidth, minHeight)
                form.Size = New Size(preferredWidth, preferredHeight)
            End Sub
    End Sub


    ''' <summary>
    ''' Lays out a single-column table with a fixed 92 px header row, a body row taking all
    ''' remaining height, and a fixed 68 px footer row. Each passed control goes into its own row.
    ''' </summary>
    Public Function CreateRoot(header As Control, body As Control, footer As Control) As Control
        Dim root = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .BackColor = CanvasColor,
            .ColumnCount = 1,
            .RowCount = 3,
            .Margin = Padding.Empty,
            .Padding = Padding.Empty
        }
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 92.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 68.0F))
        root.Controls.Add(header, 0, 0)
        root.Controls.Add(body, 0, 1)
        root.Controls.Add(footer, 0, 2)
        Return root
    End Function

    ''' <summary>
    ''' Returns a white header panel with a 6 px accent strip on the left. The title and subtitle
    ''' share the remaining height 58/42. The title is bottom-aligned and the subtitle top-aligned,
    ''' so the two sit close to the split. A subtitle too long for its row is cut with an ellipsis.
    ''' </summary>
    Public Function CreateHeader(title As String, subtitle As String) As Control
        Dim container = New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = CardColor,
            .Margin = Padding.Empty,
            .Padding = New Padding(28, 13, 22, 10)
        }
        Dim accent = New Panel() With {
            .Dock = DockStyle.Left,
            .Width = 6,
            .BackColor = AccentColor,
            .Margin = Padding.Empty
        }
        Dim textLayout = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Margin = Padding.Empty,
            .Padding = New Padding(10, 0, 0, 0)
        }
        textLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        textLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 58.0F))
        textLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 42.0F))
        textLayout.Controls.Add(New Label() With {
            .Dock = DockStyle.Fill,
            .Font = TitleFont,
            .ForeColor = TextColor,
            .Text = title,
            .TextAlign = ContentAlignment.BottomLeft,
            .Margin = Padding.Empty
        }, 0, 0)
        textLayout.Controls.Add(New Label() With {
            .Dock = DockStyle.Fill,
            .ForeColor = MutedTextColor,
            .Text = subtitle,
            .TextAlign = ContentAlignment.TopLeft,
            .AutoEllipsis = True,
            .Margin = Padding.Empty
        }, 0, 1)
        ' The Fill layout is added before the Left-docked strip. WinForms docks later-added
        ' controls first, so the strip takes its 6 px and the text fills what is left instead of
        ' lying under it.
        container.Controls.Add(textLayout)
        container.Controls.Add(accent)
        Return container
    End Function


    ''' <summary>
    ''' Uniform inner padding on all four sides, 12 px unless the caller passes another value.
    ''' </summary>
    Public Function CreateCard(Optional paddingValue As Integer = 12) As Panel
        Return New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = CardColor,
            .Margin = Padding.Empty,
            .Padding = New Padding(paddingValue)
        }
    End Function

    ''' <summary>
    ''' Because the flow runs right to left, the first-added primary button sits at the far right
    ''' and Cancel sits to its left. The primary button becomes the form's AcceptButton, so Enter
    ''' triggers primaryHandler. It carries no DialogResult, so closing the dialog on that path is
    ''' up to the handler.
    ''' </summary>
    Public Function CreateFooter(primaryText As String,
                                 primaryHandler As EventHandler,
                                 form As Form,
                                 Optional primaryEnabled As Boolean = True) As FlowLayoutPanel
        Dim footer = New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .BackColor = CardColor,
            .FlowDirection = FlowDirection.RightToLeft,
            .Padding = New Padding(20, 16, 20, 12),
            .Margin = Padding.Empty
        }
        Dim primaryButton = New Button() With {
            .Name = "PrimaryActionButton",
            .Text = primaryText,
            .Width = 190,
            .Height = 36,
            .Enabled = primaryEnabled
        }
        ConfigureButton(primaryButton, True)
        AddHandler primaryButton.Click, primaryHandler

        ' Cancel is both the form's CancelButton and has DialogResult.Cancel, so Escape or a click
        ' closes a modal dialog with that result without any handler.
        Dim cancelButton = New Button() With {
            .Text = "Отмена",
            .Width = 105,
            .Height = 36,
            .DialogResult = DialogResult.Cancel
        }
        ConfigureButton(cancelButton, False)

        footer.Controls.Add(primaryButton)
        footer.Controls.Add(cancelButton)
        form.AcceptButton = primaryButton
        form.CancelButton = cancelButton
        Return footer
    End Function

    ''' <summary>
    ''' UseVisualStyleBackColor is turned off because WinForms otherwise paints the system button
    ''' face over BackColor. A primary button gets a solid accent fill with bold white text and no
    ''' border. Any other button gets a white face, accent text and a 1 px border.
    ''' </summary>
    Public Sub ConfigureButton(button As Button, Optional primary As Boolean = False)
        button.FlatStyle = FlatStyle.Flat
        button.Cursor = Cursors.Hand
        button.UseVisualStyleBackColor = False
        If primary Then
            button.Font = BoldFont
            button.BackColor = AccentColor
            button.ForeColor = Color.White
            button.FlatAppearance.BorderSize = 0
        Else
            button.Font = RegularFont
            button.BackColor = CardColor
            button.ForeColor = AccentColor
            button.FlatAppearance.BorderColor = BorderColor
            button.FlatAppearance.BorderSize = 1
        End If
    End Sub

    ''' <summary>
    ''' Applies the grid theme and locks row adding, row deleting and multi-selection. readOnlyValue
    ''' controls only the grid's ReadOnly flag.
    ''' </summary>
    Public Sub ConfigureGrid(grid As DataGridView, Optional readOnlyValue As Boolean = False)
        grid.Dock = DockStyle.Fill
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.MultiSelect = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.BackgroundColor = CardColor
        grid.BorderStyle = BorderStyle.None
        grid.GridColor = BorderColor
        ' Header visual styles must be off, or WinForms ignores the custom header back and fore
        ' colors set below.
        grid.EnableHeadersVisualStyles = False
        grid.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single
        grid.ColumnHeadersDefaultCellStyle.BackColor = AccentPaleColor
        grid.ColumnHeadersDefaultCellStyle.ForeColor = TextColor
        grid.ColumnHeadersDefaultCellStyle.Font = BoldFont
        ' The header selection colors match the normal header colors, so selecting a row does not
        ' highlight the column headers.
        grid.ColumnHeadersDefaultCellStyle.SelectionBackColor = AccentPaleColor
        grid.ColumnHeadersDefaultCellStyle.SelectionForeColor = TextColor
        grid.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        grid.ColumnHeadersHeight = 36
        grid.RowHeadersDefaultCellStyle.BackColor = Color.FromArgb(248, 250, 252)
        grid.RowHeadersDefaultCellStyle.ForeColor = TextColor
        grid.RowHeadersDefaultCellStyle.Font = RegularFont
        grid.RowHeadersDefaultCellStyle.SelectionBackColor = AccentPaleColor
        grid.RowHeadersDefaultCellStyle.SelectionForeColor = TextColor
        grid.RowHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.False
        grid.DefaultCellStyle.BackColor = CardColor
        grid.DefaultCellStyle.ForeColor = TextColor
        grid.DefaultCellStyle.Font = RegularFont
        grid.DefaultCellStyle.SelectionBackColor = Color.FromArgb(219, 232, 255)
        grid.DefaultCellStyle.SelectionForeColor = TextColor
        grid.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(247, 250, 255)
        grid.RowTemplate.Height = 30
        grid.RowHeadersVisible = False
        grid.ScrollBars = ScrollBars.Both
        grid.ReadOnly = readOnlyValue
        ' Combo columns already on the grid are made flat now, and the ColumnAdded handler gives
        ' the same treatment to columns added after this call.
        For Each column As DataGridViewColumn In grid.Columns
            ConfigureComboColumn(column)
        Next
        AddHandler grid.ColumnAdded,
            Sub(sender As Object, e As DataGridViewColumnEventArgs)
                ConfigureComboColumn(e.Column)
            End Sub
    End Sub

    ''' <summary>
    ''' TryCast yields Nothing for any non-combo column, so those columns are left unchanged.
    ''' </summary>
    Private Shared Sub ConfigureComboColumn(column As DataGridViewColumn)
        Dim comboColumn As DataGridViewComboBoxColumn =
            TryCast(column, DataGridViewComboBoxColumn)
        If Not IsNothing(comboColumn) Then
            comboColumn.FlatStyle = FlatStyle.Flat
        End If
    End Sub

    Public Sub ConfigureCombo(combo As ComboBox, Optional allowText As Boolean = False)
        combo.FlatStyle = FlatStyle.Flat
        ' allowText=True allows typed text (DropDown); otherwise the user can only pick an
        ' existing item (DropDownList).
        combo.DropDownStyle = If(allowText, ComboBoxStyle.DropDown, ComboBoxStyle.DropDownList)
        combo.BackColor = CardColor
        combo.ForeColor = TextColor
    End Sub


    ''' <summary>
    ''' Releases the three fonts. Controls still using them should be gone first, because the
    ''' controls reference these same Font objects.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If disposedValue Then Return
        disposedValue = True
        regularFontValue.Dispose()
        titleFontValue.Dispose()
        boldFontValue.Dispose()
    End Sub
End Class
