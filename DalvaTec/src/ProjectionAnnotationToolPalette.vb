' A horizontal tool strip for projection annotation with eight command buttons and a drop-down of
' snap-mode check items. Each button draws its own vector glyph and sends its command to the
' handler given to the constructor. Snap items toggle flags and report the combined value through
' an optional callback. The caller keeps button enabled and checked state in step through
' SetCommandState. A nested renderer paints the flat card background, two group separators and a
' bottom rule, and ScaleLogical and DpiOf scale sizes and pen widths to the control's DPI.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Friend NotInheritable Class ProjectionAnnotationToolPalette
    Inherits ToolStrip

	''' <summary>
	''' Maps each command to its button so SetCommandState can find it; Dictionary.Add throws if a
	''' command is added twice.
	''' </summary>
	Private ReadOnly buttons As Dictionary(Of ProjectionAnnotationPaletteCommand, PaletteButton) = New Dictionary(Of ProjectionAnnotationPaletteCommand, PaletteButton)()
	''' <summary>
	''' Keyed by the snap flag each item stands for; SelectedSnapModes ORs together the keys of the
	''' checked items.
	''' </summary>
	Private ReadOnly snapItems As Dictionary(Of DrawingCore.ProjectionSnapModes, ToolStripMenuItem) = New Dictionary(Of DrawingCore.ProjectionSnapModes, ToolStripMenuItem)()
	Private ReadOnly snapDropDown As ToolStripDropDownButton

    ''' <summary>
    ''' Without a snap callback the snap items still toggle, but nothing is notified, so the owner
    ''' has to read SelectedSnapModes itself.
    ''' </summary>
    Friend Sub New(ByVal commandHandler As Action(Of ProjectionAnnotationPaletteCommand))
        Me.New(commandHandler, Nothing)
    End Sub

    Friend Sub New(
        ByVal commandHandler As Action(Of ProjectionAnnotationPaletteCommand),
        ByVal snapModesChanged As Action(Of DrawingCore.ProjectionSnapModes))
        MyBase.New()
        ' Every button click calls commandHandler, so it must not be Nothing; snapModesChanged may
        ' be Nothing and is tested on each click.
        If commandHandler Is Nothing Then Throw New ArgumentNullException(NameOf(commandHandler))

        Me.AutoSize = False
        Me.CanOverflow = True
        Me.Dock = DockStyle.Fill
        Me.GripStyle = ToolStripGripStyle.Hidden
        Me.LayoutStyle = ToolStripLayoutStyle.HorizontalStackWithOverflow
        Me.BackColor = BridgeModernDialogStyle.CardColor
        Me.Renderer = New PaletteRenderer()
        Me.Margin = Padding.Empty
        Me.Padding = New Padding(1)
        ' Height is given in 96-DPI units: at 144 DPI, 34 * 144 / 96 = 51 pixels.
        Me.Height = Me.ScaleLogical(34)

        ' The order of these calls fixes the item indices. PaletteRenderer draws separators after
        ' indices 1 (AutomaticDimensions) and 5 (FreeText), so reordering or inserting items moves
        ' the separators.
        Me.AddButton(ProjectionAnnotationPaletteCommand.SelectTool, "paletteSelect",
            "Выбор и отмена текущего указания", commandHandler)
        Me.AddButton(ProjectionAnnotationPaletteCommand.AutomaticDimensions, "paletteAutomaticDimensions",
            "Автоматические размеры", commandHandler)
        Me.AddButton(ProjectionAnnotationPaletteCommand.LinearDimension, "paletteLinearDimension",
            "Линейный размер", commandHandler)
        Me.AddButton(ProjectionAnnotationPaletteCommand.Leader, "paletteLeader",
            "Выноска", commandHandler)
        Me.AddButton(ProjectionAnnotationPaletteCommand.LevelMark, "paletteLevelMark",
            "Отметка уровня", commandHandler)
        Me.AddButton(ProjectionAnnotationPaletteCommand.FreeText, "paletteFreeText",
            "Текст", commandHandler)
        Me.AddButton(ProjectionAnnotationPaletteCommand.Undo, "paletteUndo",
            "Отменить", commandHandler)
        Me.AddButton(ProjectionAnnotationPaletteCommand.Redo, "paletteRedo",
            "Повторить", commandHandler)
        ' The drop-down is built first so AddSnapItem can add to it, and it is added to Items
        ' last, after all eight buttons.
        Me.snapDropDown = New ToolStripDropDownButton("Привязки") With {
            .Name = "projectionSnapModes",
            .AccessibleName = "Режимы привязки",
            .ToolTipText = "Режимы привязки",
            .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .AutoSize = True,
            .Margin = New Padding(Me.ScaleLogical(5), 0, 0, 0),
            .Overflow = ToolStripItemOverflow.AsNeeded
        }
        ' Every snap item starts checked, so SelectedSnapModes initially returns the OR of all six
        ' modes.
        Me.AddSnapItem("Узел", DrawingCore.ProjectionSnapModes.Node, snapModesChanged)
        Me.AddSnapItem("Конец", DrawingCore.ProjectionSnapModes.Endpoint, snapModesChanged)
        Me.AddSnapItem("Середина", DrawingCore.ProjectionSnapModes.Midpoint, snapModesChanged)
        Me.AddSnapItem("Центр", DrawingCore.ProjectionSnapModes.Center, snapModesChanged)
        Me.AddSnapItem("Пересечение", DrawingCore.ProjectionSnapModes.Intersection, snapModesChanged)
        Me.AddSnapItem("Ближайшая", DrawingCore.ProjectionSnapModes.Nearest, snapModesChanged)
        Me.Items.Add(Me.snapDropDown)

    End Sub

    ''' <summary>
    ''' Computed from the check marks on every read. With only Node and Midpoint checked it returns
    ''' Node Or Midpoint; with nothing checked it returns None.
    ''' </summary>
    Friend ReadOnly Property SelectedSnapModes As DrawingCore.ProjectionSnapModes
        Get
            Dim result As DrawingCore.ProjectionSnapModes = DrawingCore.ProjectionSnapModes.None
            For Each item As KeyValuePair(Of DrawingCore.ProjectionSnapModes, ToolStripMenuItem) In Me.snapItems
                If item.Value.Checked Then result = result Or item.Key
            Next
            Return result
        End Get
    End Property

    ''' <summary>
    ''' A command with no button is ignored. Buttons never toggle themselves (CheckOnClick is
    ''' False), so Checked changes only here. Invalidate repaints because the glyph colour depends
    ''' on Enabled and the background on Checked.
    ''' </summary>
    Friend Sub SetCommandState(ByVal command As ProjectionAnnotationPaletteCommand,
        ByVal enabled As Boolean, ByVal checked As Boolean)
        Dim button As PaletteButton = Nothing
        If Not Me.buttons.TryGetValue(command, button) Then Return
        button.Enabled = enabled
        button.Checked = checked
        button.Invalidate()
    End Sub

	Private Sub AddSnapItem(ByVal caption As String,
		ByVal mode As DrawingCore.ProjectionSnapModes,
		ByVal snapModesChanged As Action(Of DrawingCore.ProjectionSnapModes))
		Dim item As New ToolStripMenuItem(caption) With {
			.CheckOnClick = True,
			.Checked = True,
			.Tag = mode
		}
		' WinForms toggles Checked before raising Click when CheckOnClick is set, so the callback
		' receives the combination that includes this item's new state.
		AddHandler item.Click, Sub() If snapModesChanged IsNot Nothing Then snapModesChanged(Me.SelectedSnapModes)
		' Each mode may be added only once; a duplicate key throws from Dictionary.Add.
		Me.snapItems.Add(mode, item)
		Me.snapDropDown.DropDownItems.Add(item)

	End Sub

    ''' <summary>
    ''' DisplayStyle None and no Image leave the content area empty for PaletteButton.OnPaint to
    ''' draw the glyph. The extra right margin on AutomaticDimensions and FreeText makes room for
    ''' the renderer's separators.
    ''' </summary>
    Private Sub AddButton(ByVal command As ProjectionAnnotationPaletteCommand,
        ByVal name As String, ByVal accessibleText As String,
        ByVal commandHandler As Action(Of ProjectionAnnotationPaletteCommand))
        Dim button As New PaletteButton(command) With {
            .Name = name,
            .AccessibleName = accessibleText,
            .ToolTipText = accessibleText,
            .DisplayStyle = ToolStripItemDisplayStyle.None,
            .Image = Nothing,
            .AutoSize = False,
            .Size = New Size(Me.ScaleLogical(32), Me.ScaleLogical(30)),
            .Margin = If(command = ProjectionAnnotationPaletteCommand.AutomaticDimensions OrElse
                command = ProjectionAnnotationPaletteCommand.FreeText,
                New Padding(0, 0, Me.ScaleLogical(5), 0), Padding.Empty),
            .Overflow = ToolStripItemOverflow.AsNeeded,
            .CheckOnClick = False
        }
        ' The lambda captures this call's command, so each button reports its own command.
        AddHandler button.Click, Sub() commandHandler(command)
        Me.buttons.Add(command, button)
        Me.Items.Add(button)

    End Sub

    ''' <summary>
    ''' Converts 96-DPI units to pixels. CInt rounds to the nearest integer, with halves going to
    ''' the even neighbour, and the result is never below 1. For example, 32 at 120 DPI gives 40,
    ''' and 5 at 120 DPI gives 6.25, which rounds to 6.
    ''' </summary>
    Private Function ScaleLogical(ByVal value As Integer) As Integer
        Return Math.Max(1, CInt(value * DpiOf(Me) / 96.0R))
    End Function

    ''' <summary>The control's DPI; a WinForms without Control.DeviceDpi (Mono's) gives 96.</summary>
    Private Shared Function DpiOf(control As Control) As Integer
        ' The property is looked up by reflection and then read late-bound through CObj, so the
        ' code also compiles and runs where Control has no DeviceDpi.
        If GetType(Control).GetProperty("DeviceDpi") Is Nothing Then Return 96
        Return CObj(control).DeviceDpi
    End Function

    Private NotInheritable Class PaletteRenderer
        Inherits ToolStripProfessionalRenderer

		''' <summary>
		''' Drop-downs, such as the snap menu, keep the professional look; only the palette strip
		''' itself is painted flat.
		''' </summary>
		Protected Overrides Sub OnRenderToolStripBackground(ByVal e As ToolStripRenderEventArgs)
			If TypeOf e.ToolStrip Is ToolStripDropDown Then
				MyBase.OnRenderToolStripBackground(e)
				Return
			End If
			e.Graphics.Clear(BridgeModernDialogStyle.CardColor)
			' Items 1 and 5 are indexed below, so with fewer than six items no separators are
			' drawn.
			If e.ToolStrip.Items.Count < 6 Then Return
			Using pen As New Pen(BridgeModernDialogStyle.BorderColor)
				For Each groupEnd In {1, 5}
					Dim item = e.ToolStrip.Items(groupEnd)
					' The separator sits halfway into the item's right margin. At 96 DPI the
					' margin is 5, 5 \ 2 = 2, so the line is at Right + 2; a zero margin still
					' gives Right + 1.
					Dim x As Integer = item.Bounds.Right + Math.Max(1, item.Margin.Right \ 2)
					' The line runs from 7 pixels below the top to 8 above the bottom; Math.Max
					' keeps the end from rising above the start on a strip shorter than 15 pixels.
					e.Graphics.DrawLine(pen, x, 7, x, Math.Max(7, e.ToolStrip.Height - 8))
				Next
			End Using
		End Sub

		''' <summary>
		''' On the palette only a bottom rule is drawn; the other three edges stay borderless.
		''' </summary>
		Protected Overrides Sub OnRenderToolStripBorder(ByVal e As ToolStripRenderEventArgs)
			If TypeOf e.ToolStrip Is ToolStripDropDown Then
				MyBase.OnRenderToolStripBorder(e)
				Return
			End If
			Using pen As New Pen(BridgeModernDialogStyle.BorderColor)
				' Drawn at Bottom - 1 so the one-pixel rule falls inside the affected area.
				e.Graphics.DrawLine(pen, 0, e.AffectedBounds.Bottom - 1,
					e.AffectedBounds.Right, e.AffectedBounds.Bottom - 1)
			End Using
		End Sub

        ''' <summary>
        ''' Items that are not ToolStripButton get no background from this override.
        ''' </summary>
        Protected Overrides Sub OnRenderButtonBackground(ByVal e As ToolStripItemRenderEventArgs)
            Dim button As ToolStripButton = TryCast(e.Item, ToolStripButton)
            If button Is Nothing Then Return
            ' Coordinates are local to the button. A 32 by 30 button yields a fill rectangle at
            ' (2, 2) sized 28 by 26.
            Dim bounds As New Rectangle(Point.Empty, button.Size)
            bounds.Inflate(-2, -2)
            Dim backColor As Color = BridgeModernDialogStyle.CardColor
            ' Checked or pressed gets the pale accent fill with an accent outline, hover gets a
            ' light blue fill with the ordinary border colour, and an idle button is plain card
            ' colour with no outline.
            If button.Checked OrElse button.Pressed Then
                backColor = BridgeModernDialogStyle.AccentPaleColor
            ElseIf button.Selected Then
                backColor = Color.FromArgb(246, 249, 255)
            End If
            Using brush As New SolidBrush(backColor)
                e.Graphics.FillRectangle(brush, bounds)
            End Using
            If button.Checked OrElse button.Pressed OrElse button.Selected Then
                Using pen As New Pen(
                    If(button.Checked OrElse button.Pressed,
                    BridgeModernDialogStyle.AccentColor,
                    BridgeModernDialogStyle.BorderColor))
                    e.Graphics.DrawRectangle(pen, bounds)
                End Using
            End If
        End Sub

    End Class

    ''' <summary>
    ''' The button keeps its command only to choose which glyph to draw.
    ''' </summary>
    Private NotInheritable Class PaletteButton
        Inherits ToolStripButton

        Private ReadOnly command As ProjectionAnnotationPaletteCommand

        Friend Sub New(ByVal commandValue As ProjectionAnnotationPaletteCommand)
            Me.command = commandValue
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            ' The base call paints the background through PaletteRenderer first, so the glyph is
            ' drawn on top of it.
            MyBase.OnPaint(e)
            Dim bounds As Rectangle = Me.ContentRectangle
            If bounds.Width <= 0 OrElse bounds.Height <= 0 Then Return
            ' The glyph is a square 62% of the shorter content side, centred. A 24 by 22 content
            ' area gives a side of 13.64 offset 5.18 across and 4.18 down.
            Dim side As Single = Math.Min(bounds.Width, bounds.Height) * 0.62!
            Dim iconBounds As New RectangleF(bounds.Left + (bounds.Width - side) / 2.0F,
                bounds.Top + (bounds.Height - side) / 2.0F, side, side)
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
            e.Graphics.PixelOffsetMode = PixelOffsetMode.HighQuality
            Dim strokeColor As Color = If(Me.Enabled,
                BridgeModernDialogStyle.TextColor, SystemColors.GrayText)
            ' The stroke width is 1.35 at 96 DPI and grows with the owner's DPI (2.7 at 192 DPI),
            ' but is never thinner than 1.35.
            Dim width As Single = Math.Max(1.35!, DpiOf(Me.Owner) / 96.0F * 1.35!)
            Using pen As New Pen(strokeColor, width)
                pen.StartCap = LineCap.Round
                pen.EndCap = LineCap.Round
                pen.LineJoin = LineJoin.Round
                Me.DrawGlyph(e.Graphics, pen, iconBounds)
            End Using
        End Sub

        Private Sub DrawGlyph(ByVal graphics As Graphics, ByVal pen As Pen,
            ByVal bounds As RectangleF)
            ' A command without a case gets only its background. Undo and Redo share one glyph,
            ' with Redo drawn mirrored.
            Select Case command
                Case ProjectionAnnotationPaletteCommand.SelectTool
                    PaletteButton.DrawSelect(graphics, pen, bounds)
                Case ProjectionAnnotationPaletteCommand.AutomaticDimensions
                    PaletteButton.DrawAutomatic(graphics, pen, bounds)
                Case ProjectionAnnotationPaletteCommand.LinearDimension
                    PaletteButton.DrawDimension(graphics, pen, bounds)
                Case ProjectionAnnotationPaletteCommand.Leader
                    PaletteButton.DrawLeader(graphics, pen, bounds)
                Case ProjectionAnnotationPaletteCommand.LevelMark
                    PaletteButton.DrawLevelMark(graphics, pen, bounds)
                Case ProjectionAnnotationPaletteCommand.FreeText
                    PaletteButton.DrawFreeText(graphics, pen, bounds)
                Case ProjectionAnnotationPaletteCommand.Undo
                    PaletteButton.DrawHistory(graphics, pen, bounds, False)
                Case ProjectionAnnotationPaletteCommand.Redo
                    PaletteButton.DrawHistory(graphics, pen, bounds, True)
            End Select
        End Sub

        ''' <summary>
        ''' Maps fractions of the glyph square to points. For bounds at (10, 10) sized 20 by 20,
        ''' P(bounds, 0.5, 0.25) is (20, 15).
        ''' </summary>
        Private Shared Function P(ByVal bounds As RectangleF, ByVal x As Single,
            ByVal y As Single) As PointF
            Return New PointF(bounds.Left + bounds.Width * x, bounds.Top + bounds.Height * y)
        End Function

        Private Shared Sub DrawSelect(ByVal graphics As Graphics, ByVal pen As Pen, ByVal bounds As RectangleF)
            ' A closed seven-point outline of a pointer arrow with its tip at the upper left.
            Dim arrow As PointF() = {
            P(bounds, 0.18F, 0.12F), P(bounds, 0.75F, 0.6F), P(bounds, 0.49F, 0.63F),
            P(bounds, 0.62F, 0.91F), P(bounds, 0.45F, 0.98F), P(bounds, 0.33F, 0.69F),
            P(bounds, 0.15F, 0.86F)}
            graphics.DrawPolygon(pen, arrow)
        End Sub

        ''' <summary>
        ''' The linear-dimension glyph plus an eight-spoke mark in the upper right. The diagonals
        ''' use 0.7 of the radius, so their ends lie about one radius from the centre, like the
        ''' straight spokes.
        ''' </summary>
        Private Shared Sub DrawAutomatic(ByVal graphics As Graphics, ByVal pen As Pen, ByVal bounds As RectangleF)
            PaletteButton.DrawDimension(graphics, pen, bounds)
            Dim markCenter As PointF = P(bounds, 0.72F, 0.25F)
            Dim radius As Single = bounds.Width * 0.15F
            graphics.DrawLine(pen, markCenter.X - radius, markCenter.Y, markCenter.X + radius, markCenter.Y)
            graphics.DrawLine(pen, markCenter.X, markCenter.Y - radius, markCenter.X, markCenter.Y + radius)
            graphics.DrawLine(pen,
                markCenter.X - radius * 0.7F, markCenter.Y - radius * 0.7F,
                markCenter.X + radius * 0.7F, markCenter.Y + radius * 0.7F)
            graphics.DrawLine(pen,
                markCenter.X - radius * 0.7F, markCenter.Y + radius * 0.7F,
                markCenter.X + radius * 0.7F, markCenter.Y - radius * 0.7F)
        End Sub

        Private Shared Sub DrawDimension(ByVal graphics As Graphics, ByVal pen As Pen, ByVal bounds As RectangleF)
            ' Two extension lines at 0.12 and 0.88 of the width, then a dimension line at
            ' mid-height with a two-stroke arrowhead at each end.
            graphics.DrawLine(pen, P(bounds, 0.12F, 0.26F), P(bounds, 0.12F, 0.78F))
            graphics.DrawLine(pen, P(bounds, 0.88F, 0.26F), P(bounds, 0.88F, 0.78F))
            graphics.DrawLine(pen, P(bounds, 0.17F, 0.52F), P(bounds, 0.83F, 0.52F))
            graphics.DrawLine(pen, P(bounds, 0.17F, 0.52F), P(bounds, 0.31F, 0.4F))
            graphics.DrawLine(pen, P(bounds, 0.17F, 0.52F), P(bounds, 0.31F, 0.64F))
            graphics.DrawLine(pen, P(bounds, 0.83F, 0.52F), P(bounds, 0.69F, 0.4F))
            graphics.DrawLine(pen, P(bounds, 0.83F, 0.52F), P(bounds, 0.69F, 0.64F))
        End Sub

        Private Shared Sub DrawLeader(ByVal graphics As Graphics, ByVal pen As Pen, ByVal bounds As RectangleF)
            ' A slanted leader from the lower left up to a shelf, an arrowhead at its start, and a
            ' shorter stroke above the shelf.
            graphics.DrawLine(pen, P(bounds, 0.12F, 0.78F), P(bounds, 0.5F, 0.38F))
            graphics.DrawLine(pen, P(bounds, 0.5F, 0.38F), P(bounds, 0.9F, 0.38F))
            graphics.DrawLine(pen, P(bounds, 0.12F, 0.78F), P(bounds, 0.18F, 0.58F))
            graphics.DrawLine(pen, P(bounds, 0.12F, 0.78F), P(bounds, 0.32F, 0.72F))
            graphics.DrawLine(pen, P(bounds, 0.58F, 0.23F), P(bounds, 0.9F, 0.23F))
        End Sub

        Private Shared Sub DrawLevelMark(ByVal graphics As Graphics, ByVal pen As Pen, ByVal bounds As RectangleF)
            ' A triangle with a vertical line through its apex that extends past both the base and
            ' the apex.
            graphics.DrawLine(pen, P(bounds, 0.12F, 0.78F), P(bounds, 0.88F, 0.78F))
            graphics.DrawLine(pen, P(bounds, 0.12F, 0.78F), P(bounds, 0.5F, 0.28F))
            graphics.DrawLine(pen, P(bounds, 0.5F, 0.28F), P(bounds, 0.88F, 0.78F))
            graphics.DrawLine(
                pen,
                P(bounds, 0.5F, 0.15F),
                P(bounds, 0.5F, 0.91F)
            )
        End Sub

        Private Shared Sub DrawFreeText(ByVal graphics As Graphics, ByVal pen As Pen, ByVal bounds As RectangleF)
            ' A letter T built from three strokes: top bar, stem and foot.
            graphics.DrawLine(pen, P(bounds, 0.18F, 0.2F), P(bounds, 0.82F, 0.2F))
            graphics.DrawLine(pen, P(bounds, 0.5F, 0.2F), P(bounds, 0.5F, 0.84F))
            graphics.DrawLine(pen, P(bounds, 0.32F, 0.84F), P(bounds, 0.68F, 0.84F))
        End Sub

        Private Shared Sub DrawHistory(
			ByVal graphics As Graphics,
			ByVal pen As Pen,
			ByVal bounds As RectangleF,
			ByVal mirrored As Boolean
		)
			' Graphics.Transform returns a copy, which is restored in Finally so mirroring cannot
			' leak into later painting, and then disposed.
			Dim originalTransform As Matrix = graphics.Transform
			Try
				If mirrored Then
					' Translating by Left + Right and scaling x by -1 maps each x to (Left +
					' Right) - x, flipping the square onto itself. With Left 10 and Right 30, x =
					' 12 lands at 28.
					graphics.TranslateTransform(bounds.Left + bounds.Right, 0.0F)
					graphics.ScaleTransform(-1.0F, 1.0F)
				End If
				' An open arc starting at 205 degrees and sweeping 255 degrees clockwise; the two
				' lines below form its arrowhead on the left.
				graphics.DrawArc(
					pen,
					bounds.Left + bounds.Width * 0.2F,
					bounds.Top + bounds.Height * 0.22F,
					bounds.Width * 0.67F,
					bounds.Height * 0.62F,
					205.0F, 255.0F
				)
				graphics.DrawLine(pen, P(bounds, 0.12F, 0.52F), P(bounds, 0.35F, 0.5F))
				graphics.DrawLine(pen, P(bounds, 0.12F, 0.52F), P(bounds, 0.23F, 0.73F))
			Finally
				graphics.Transform = originalTransform
				originalTransform.Dispose()
			End Try
		End Sub


	End Class

End Class
