' Runs an interactive tool that places a bridge cross-section on the plan view and then builds it.
' The state is one frame: a station on the alignment, an origin point, a tangent direction, a skew
' angle and a half-width. Mouse moves, typed stations, the angle and width inputs and axis presets
' all rewrite that frame through SetStation. PlanDynamicDraw previews the frame as a line on the
' plan, and CreateSection re-resolves it against a refreshed context before it builds and
' registers the section. Dispose detaches every handler, restores the cursor, closes the form and
' notifies the owner through the callback.
Imports System.Drawing
Imports System.Windows.Forms
Imports Topomatic.ApplicationPlatform
Imports Topomatic.Cad.Foundation
Imports Topomatic.Cad.View
Imports Topomatic.Controls
Imports Topomatic.Dwg.Entities
Imports Topomatic.Visualization.Runtime

''' <summary>
''' Интерактивно размещает сечение на открытом плане и запускает построение в 3Д.
''' </summary>
Friend NotInheritable Class BridgeSectionPlacementController
    Implements IDisposable

    Private ReadOnly _context As BridgeSectionContext
    Private ReadOnly _planView As CadView
    Private ReadOnly _form As Form
    Private ReadOnly _stationText As TextBox
    Private ReadOnly _angleInput As NumericUpDown
    Private ReadOnly _widthInput As NumericUpDown
    Private ReadOnly _presetInput As ComboBox
    Private ReadOnly _moveWithMouse As CheckBox
    Private ReadOnly _status As Label
    Private ReadOnly _toolTip As ToolTip = New ToolTip()
    Private ReadOnly _disposedCallback As Action(Of BridgeSectionPlacementController)
    Private ReadOnly _dynamicDrawHandler As DrawCursorEvent
    Private ReadOnly _createMenuHandler As CreateMenuEventHandler

    ''' <summary>
    ''' Together with _origin, _tangent and _angle this is the current section frame; SetStation
    ''' writes the first three only after every check on the alignment has passed, so a failed
    ''' placement leaves the previous frame intact.
    ''' </summary>
    Private _station As Double
    Private _origin As Vector2D
    Private _tangent As Vector2D
    Private _angle As Double
    Private _halfWidth As Double
    Private _presetCaption As String
    ''' <summary>
    ''' Re-entrancy guard set around programmatic changes to the inputs, so their change handlers do
    ''' not treat those writes as user edits.
    ''' </summary>
    Private _updatingUi As Boolean
    ''' <summary>
    ''' True while the station box holds typed text that has not yet been parsed into _station;
    ''' CreateSection and focus loss apply it first.
    ''' </summary>
    Private _stationTextDirty As Boolean
    ''' <summary>
    ''' Only while armed do the plan handlers react and the preview draw; building a section disarms
    ''' the tool without disposing it.
    ''' </summary>
    Private _armed As Boolean
    Private _savedCursor As CursorView
    Private _disposed As Boolean

    Friend Sub New(
        context As BridgeSectionContext,
        disposedCallback As Action(Of BridgeSectionPlacementController))

        If context Is Nothing Then
            Throw New ArgumentNullException(NameOf(context))
        End If

        _context = context
        _planView = context.PlanView
        _disposedCallback = disposedCallback
        'Принудительно тип Делегата
        _dynamicDrawHandler = New DrawCursorEvent(AddressOf PlanDynamicDraw)
        _createMenuHandler = New CreateMenuEventHandler(AddressOf PlanCreateMenu)
        _halfWidth = context.DefaultHalfWidth

        ' The returned form also exposes its child controls, which are cached in the fields below.
        Dim elements = BridgeSectionUiFactory.CreatePlacementForm(context.Presets, _halfWidth)
        _form = elements
        _stationText = elements.StationText
        _angleInput = elements.AngleInput
        _widthInput = elements.WidthInput
        _presetInput = elements.PresetInput
        _moveWithMouse = elements.MoveWithMouse
        _status = elements.StatusLabel

        ConfigurePresetDropDown()

        AddHandler _stationText.TextChanged, AddressOf StationTextChanged
        AddHandler _stationText.KeyDown, AddressOf StationKeyDown
        AddHandler _stationText.Leave, AddressOf StationLeave
        AddHandler _angleInput.ValueChanged, AddressOf AngleChanged
        AddHandler _widthInput.ValueChanged, AddressOf WidthChanged
        AddHandler _presetInput.SelectedIndexChanged, AddressOf PresetChanged
        AddHandler _presetInput.MouseEnter, AddressOf PresetMouseEnter
        AddHandler _presetInput.FontChanged, AddressOf PresetFontChanged
        AddHandler elements.CreateButton.Click, AddressOf CreateButtonClicked
        AddHandler elements.CloseButton.Click, AddressOf CloseButtonClicked
        AddHandler _form.FormClosed, AddressOf ToolFormClosed
        'Чтобы не нарваться на возможно неактуальные ссылки Формы - работаем с Геометрическим видом
        AddHandler _form.KeyDown, AddressOf PlanKeyDown
        AddHandler _planView.MouseMove, AddressOf PlanMouseMove
        AddHandler _planView.MouseDown, AddressOf PlanMouseDown
        AddHandler _planView.KeyDown, AddressOf PlanKeyDown
        AddHandler _planView.DynamicDraw, _dynamicDrawHandler
        AddHandler _planView.CreateMenu, _createMenuHandler
        AddHandler _planView.Disposed, AddressOf PlanDisposed

        ' Tries the bridge's start placement plus its horizontal offset first, then falls back to
        ' half the alignment length; if both fail, the half-built tool is disposed (the callback
        ' runs) before the exception is thrown.
        Dim startStation = context.Bridge.startPlacementPosition + context.Bridge.HorizontalOffset
        If Not SetStation(startStation, False) AndAlso
           Not SetStation(context.Alignment.Plan.CompoundLine.Length / 2.0, False) Then
            Dispose()
            Throw New InvalidOperationException("Не удалось определить положение сечения на трассе.")
        End If

        SetStatus(If(String.IsNullOrWhiteSpace(context.SurfaceWarnings),
                     "Переместите линию мышью или задайте точный пикет.",
                     context.SurfaceWarnings))
    End Sub

    ''' <summary>
    ''' Widens the drop-down list to the widest item text, e.g. a 120 px box with a 300 px caption
    ''' gets 300 + scrollbar width + 24; the closed box keeps its width.
    ''' </summary>
    Private Sub ConfigurePresetDropDown()
        Dim width = _presetInput.Width
        For Each item As Object In _presetInput.Items
            width = Math.Max(width, TextRenderer.MeasureText(If(item, String.Empty).ToString(), _presetInput.Font).Width)
        Next

        _presetInput.DropDownWidth = width + SystemInformation.VerticalScrollBarWidth + 24
        UpdatePresetToolTip()
    End Sub

    Private Sub PresetFontChanged(sender As Object, e As EventArgs)
        ConfigurePresetDropDown()
    End Sub

    Private Sub PresetMouseEnter(sender As Object, e As EventArgs)
        UpdatePresetToolTip()
    End Sub

    Private Sub UpdatePresetToolTip()
        Dim selectedItem = _presetInput.SelectedItem
        _toolTip.SetToolTip(_presetInput,
                            If(selectedItem Is Nothing, String.Empty, selectedItem.ToString()))
    End Sub

    Friend ReadOnly Property IsDisposed As Boolean
        Get
            Return _disposed
        End Get
    End Property

    Friend ReadOnly Property Project As Project
        Get
            Return _context.Project
        End Get
    End Property

    Friend Sub Show()
        If _disposed Then Return

        ' Showing the form owned by the plan view's window keeps it above that window; with no
        ' owner it is shown unowned.
        Dim owner = _planView.FindForm()
        If owner Is Nothing Then
            _form.Show()
        Else
            _form.Show(owner)
        End If

        ArmPlacement()
        ' Focus returns to the plan view so its key handler receives Escape.
        _planView.Focus()
        InvalidatePlan()
    End Sub

    Friend Sub Activate()
        If _disposed Then Return

        If Not _form.Visible Then
            _form.Show()
        End If

        ArmPlacement()
        _form.Activate()
        _planView.Focus()
    End Sub

    ''' <summary>
    ''' Switching to another project ends the tool: the context belongs to one project, so any
    ''' handler that needs it disposes the tool instead of acting on a stale project.
    ''' </summary>
    Private Function EnsureCurrentProject() As Boolean
        If _disposed Then Return False

        If ReferenceEquals(ApplicationHost.Current.ActiveProject, _context.Project) Then
            Return True
        End If

        Dispose()
        Return False
    End Function

    Private Sub PlanMouseMove(sender As Object, e As MouseEventArgs)
        ' Dragging maps the cursor to a station on the alignment; the offset from the line is
        ' discarded, so the section always sits at the bridge's transverse offset.
        If Not _armed OrElse Not EnsureCurrentProject() OrElse Not _moveWithMouse.Checked Then Return

        Dim position = _planView.UnProjectPoint(e.Location)
        Dim station As Double, offset As Double
        If _context.Alignment.Plan.CompoundLine.PosToStaOffset(position, station, offset) AndAlso
           SetStation(station, True) Then
            ' A manually moved section is no longer tied to a preset axis, so the preset choice is
            ' cleared.
            ResetPresetSelection()
        End If
    End Sub

    Private Sub PlanMouseDown(sender As Object, e As MouseEventArgs)
        ' A left click places the section at the clicked station and builds it at once.
        If Not _armed OrElse Not EnsureCurrentProject() OrElse e.Button <> MouseButtons.Left OrElse Not _moveWithMouse.Checked Then Return

        Dim position = _planView.UnProjectPoint(e.Location)
        Dim station As Double, offset As Double

        If _context.Alignment.Plan.CompoundLine.PosToStaOffset(position, station, offset) AndAlso
           SetStation(station, True) Then
            ResetPresetSelection()
            _planView.Focus()
            CreateSection()
        End If
    End Sub

    Private Sub PlanKeyDown(sender As Object, e As KeyEventArgs)
        If Not _armed OrElse e.KeyCode <> Keys.Escape Then Return

        e.Handled = True
        Dispose()
    End Sub

    ''' <summary>
    ''' The preview is a line through _origin along the frame's axis, e.g. origin (10, 0), axis (0,
    ''' 1) and half-width 5 give a segment from (10, -5) to (10, 5).
    ''' </summary>
    Private Sub PlanDynamicDraw(pen As CadPen, vertex As Vector2D)
        If _disposed OrElse Not _armed Then Return

        Dim frame As New BridgeSectionFrame(_origin.X, _origin.Y, _tangent.X, _tangent.Y, _angle)
        Dim halfWidth = EffectivePreviewHalfWidth(frame)
        Dim first As New Vector2D(_origin.X - frame.AxisX * halfWidth,
                                  _origin.Y - frame.AxisY * halfWidth)
        Dim second As New Vector2D(_origin.X + frame.AxisX * halfWidth,
                                   _origin.Y + frame.AxisY * halfWidth)

        ' EndDraw sits in Finally so the pen is closed even when the drawing call throws.
        pen.BeginDraw()
        Try
            BridgeSectionCadPreview.DrawLine(pen, first, second)
        Finally
            pen.EndDraw()
        End Try
    End Sub

    Private Sub PlanCreateMenu(sender As Object, e As CreateMenuEventArgs)
        If Not _armed OrElse Not EnsureCurrentProject() Then Return

        e.Root.Add("Создать сечение", AddressOf CreateSectionMenuClicked)
    End Sub

    Private Sub CreateSectionMenuClicked(sender As Object, e As MenuActionEventArgs)
        CreateSection()
    End Sub

    Private Sub CreateButtonClicked(sender As Object, e As EventArgs)
        CreateSection()
    End Sub

    ''' <summary>
    ''' Pending typed station text is applied first; if it does not parse or lies off the alignment,
    ''' nothing is built.
    ''' </summary>
    Private Sub CreateSection()
        If Not EnsureCurrentProject() OrElse
           (_stationTextDirty AndAlso Not ApplyStationText()) Then Return

        Try
            'Оси могут быть поменяны, требуется поиск актуального решения
            _form.UseWaitCursor = True
            ' The context is rebuilt because the axes may have changed since the tool opened, so
            ' the frame is recalculated from the refreshed data.
            Dim context = BridgeSectionContextResolver.CreateRefreshed(_context)
            Dim selectedPreset = TryCast(_presetInput.SelectedItem, BridgeSectionPreset)

            Dim refreshedPreset As BridgeSectionPreset = Nothing
            ' Index 0 is the no-preset entry; any other choice is matched in the refreshed presets
            ' by support number, span number and bearing-axis flag, and a missing match aborts the
            ' build.
            If selectedPreset IsNot Nothing AndAlso _presetInput.SelectedIndex > 0 Then
                refreshedPreset = context.Presets.FirstOrDefault(
                    Function(item) item IsNot Nothing AndAlso
                                   item.SupportNumber = selectedPreset.SupportNumber AndAlso
                                   item.SpanNumber = selectedPreset.SpanNumber AndAlso
                                   item.IsBearingAxis = selectedPreset.IsBearingAxis)
                If refreshedPreset Is Nothing Then
                    Throw New InvalidOperationException(
                        "Выбранная ось привязки была удалена. Выберите ось сечения заново.")
                End If
            End If

            ' Local copies are passed ByRef so the refreshed frame never overwrites the
            ' interactive state.
            Dim station = _station
            Dim origin = _origin
            Dim tangent = _tangent
            Dim angle = _angle
            ResolveRefreshedFrame(context, refreshedPreset, station, origin, tangent, angle)

            Dim sectionNumber = BridgeSectionWindowManager.ReserveSectionNumber(_context.Project)
            Dim definition As New BridgeSectionDefinition(
                context,
                station,
                origin,
                tangent,
                angle,
                _halfWidth,
                _presetCaption,
                sectionNumber)
            definition.SetPresetIdentity(refreshedPreset)

            Dim section = BridgeSectionBuilder.Build(definition, Nothing)
            BridgeSectionWindowManager.AddSection(section)

            SetStatus("Создано " & definition.Caption &
                      ". Повторно вызовите команду для следующего сечения.")
            ' After a successful build the tool is disarmed and hidden rather than disposed, so
            ' Activate can show and arm it again.
            DisarmPlacement()
            _form.Hide()
        Catch ex As Exception
            SetStatus("Ошибка построения: " & ex.Message)
            MessageBox.Show("Не удалось построить сечение." & Environment.NewLine & ex.Message,
                            "Сечение моста",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
        Finally
            _form.UseWaitCursor = False
        End Try
    End Sub

    ''' <summary>
    ''' Recomputes a frame on the refreshed context with the same geometry as ApplyPreset, but
    ''' through ByRef parameters instead of fields. With no preset, the station and angle are kept
    ''' and only origin and tangent come from the current alignment; with a preset, all four are
    ''' derived from its axis.
    ''' </summary>
    Private Shared Sub ResolveRefreshedFrame(
        context As BridgeSectionContext,
        preset As BridgeSectionPreset,
        ByRef station As Double,
        ByRef origin As Vector2D,
        ByRef tangent As Vector2D,
        ByRef angle As Double)

        If context Is Nothing OrElse
           context.Alignment Is Nothing OrElse
           context.Bridge Is Nothing Then
            Throw New InvalidOperationException("Актуальная ось сооружения недоступна.")
        End If

        If preset IsNot Nothing Then
            Dim presetMiddlePoint As New Vector2D(
                (preset.Axis.StartPoint.X +
                 preset.Axis.EndPoint.X) / 2.0,
                (preset.Axis.StartPoint.Y +
                 preset.Axis.EndPoint.Y) / 2.0)

            Dim alignmentSource As New Polyline3D()
            CompoundLineExtentions.ToPolyLine(
                context.Alignment.Plan.CompoundLine,
                alignmentSource)

            Dim origin2D = presetMiddlePoint
            Dim intersections = alignmentSource.GetIntersections(preset.Axis.StartPoint.Pos,
                                                                 preset.Axis.EndPoint.Pos)
            ' When the preset axis crosses the alignment several times, the crossing nearest the
            ' axis midpoint is used; with no crossing, the midpoint itself is projected onto the
            ' alignment.
            If intersections IsNot Nothing AndAlso intersections.Any() Then
                origin2D = intersections.
                    OrderBy(Function(point) BridgeSectionGeometry.Distance2D(
                        point.X,
                        point.Y,
                        presetMiddlePoint.X,
                        presetMiddlePoint.Y)).
                    First()
            End If

            Dim refreshedOffset As Double
            If Not context.Alignment.Plan.CompoundLine.PosToStaOffset(
                    origin2D,
                    station,
                    refreshedOffset) Then
                Throw New InvalidOperationException("Не удалось определить пикет актуальной оси сечения.")
            End If
        End If

        If Not context.Alignment.Plan.CompoundLine.StaOffsetToPos(
                station,
                context.Bridge.TransverseOffset,
                origin) Then
            Throw New InvalidOperationException("Не удалось определить актуальное положение сечения.")
        End If

        Dim start2D As Vector2D
        Dim finish2D As Vector2D
        If Not context.Alignment.Plan.CompoundLine.GetTangentPosition(
                station,
                start2D,
                finish2D) Then
            Throw New InvalidOperationException("Не удалось определить направление трассы для сечения.")
        End If

        ' The tangent is the raw direction vector from GetTangentPosition; its length is used only
        ' to normalise it below.
        tangent = New Vector2D(finish2D.X - start2D.X, finish2D.Y - start2D.Y)

        If preset IsNot Nothing Then
            Dim axisX = preset.Axis.EndPoint.X - preset.Axis.StartPoint.X
            Dim axisY = preset.Axis.EndPoint.Y - preset.Axis.StartPoint.Y
            Dim axisLength = BridgeSectionGeometry.Distance2D(0.0, 0.0, axisX, axisY)
            Dim tangentLength = BridgeSectionGeometry.Distance2D(0.0, 0.0, tangent.X, tangent.Y)
            If axisLength <= 0.0 OrElse tangentLength <= 0.0 Then
                Throw New InvalidOperationException("Актуальная ось сечения имеет нулевую длину.")
            End If

            axisX /= axisLength
            axisY /= axisLength
            Dim normalX = -tangent.Y / tangentLength
            Dim normalY = tangent.X / tangentLength
            Dim dot = normalX * axisX + normalY * axisY
            ' The axis is flipped to the side of the alignment's left normal, so dot is never
            ' negative and the angle stays within -90..90 degrees; e.g. tangent (1, 0) and axis
            ' (1, 1) give normal (0, 1), dot 0.707, cross -0.707 and an angle of -45.
            If dot < 0.0 Then
                axisX = -axisX
                axisY = -axisY
                dot = -dot
            End If

            angle = Math.Atan2(normalX * axisY - normalY * axisX, dot) * 180.0 / Math.PI

            ' The origin is projected onto the infinite line through the axis, so the factor may
            ' fall outside 0..1; e.g. origin (2, 3) on an axis from (0, 0) to (4, 0) gives factor
            ' 0.5 and origin (2, 0). The earlier length check keeps the divisor above zero.
            Dim projectionStart = preset.Axis.StartPoint.Pos
            Dim axisDeltaX = preset.Axis.EndPoint.X - preset.Axis.StartPoint.X
            Dim axisDeltaY = preset.Axis.EndPoint.Y - preset.Axis.StartPoint.Y
            Dim squaredLength = axisDeltaX * axisDeltaX + axisDeltaY * axisDeltaY
            Dim projectionFactor = ((origin.X - projectionStart.X) * axisDeltaX +
                                    (origin.Y - projectionStart.Y) * axisDeltaY) /
                                   squaredLength
            origin = New Vector2D(
                projectionStart.X + projectionFactor * axisDeltaX,
                projectionStart.Y + projectionFactor * axisDeltaY)
        End If
    End Sub

    ''' <summary>
    ''' Typing a station switches off mouse tracking, so a later mouse move does not overwrite the
    ''' typed value.
    ''' </summary>
    Private Sub StationTextChanged(sender As Object, e As EventArgs)
        If Not _updatingUi Then
            _stationTextDirty = True
            _moveWithMouse.Checked = False
        End If
    End Sub

    Private Sub StationKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode <> Keys.Return Then Return

        If _stationTextDirty Then
            ApplyStationText()
        End If

        ' Enter is consumed here so the text box does not process it further.
        e.Handled = True
        e.SuppressKeyPress = True
    End Sub

    Private Sub StationLeave(sender As Object, e As EventArgs)
        If Not _updatingUi AndAlso _stationTextDirty Then
            ApplyStationText()
        End If
    End Sub

    ''' <summary>
    ''' On bad input the box turns pink and the frame is left unchanged. On success the preset is
    ''' cleared and the text is rewritten in display format under the guard, so the rewrite does not
    ''' mark the box dirty again.
    ''' </summary>
    Private Function ApplyStationText() As Boolean
        Dim station As Double
        If Not BridgeSectionGeometry.TryParseStation(_stationText.Text, station) OrElse
           Not SetStation(station, False) Then
            _stationText.BackColor = Color.MistyRose
            SetStatus("Пикет задан неверно или находится вне трассы.")
            Return False
        End If

        _stationText.BackColor = SystemColors.Window
        _moveWithMouse.Checked = False
        ResetPresetSelection()
        _updatingUi = True
        _stationText.Text = BridgeSectionGeometry.FormatStationDisplay(_station)
        _updatingUi = False
        _stationTextDirty = False
        Return True
    End Function

    ''' <summary>
    ''' Returns False, leaving every field untouched, for NaN or infinite stations, stations that
    ''' cannot be mapped to a position, or a zero-length tangent.
    ''' </summary>
    Private Function SetStation(station As Double, updateText As Boolean) As Boolean
        If Double.IsNaN(station) OrElse Double.IsInfinity(station) Then Return False

        Dim origin As Vector2D
        If Not _context.Alignment.Plan.CompoundLine.StaOffsetToPos(station, _context.Bridge.TransverseOffset, origin) Then
            Return False
        End If

        Dim start2D As Vector2D
        Dim finish2D As Vector2D
        If Not _context.Alignment.Plan.CompoundLine.GetTangentPosition(station, start2D, finish2D) Then Return False

        Dim tangent As New Vector2D(finish2D.X - start2D.X, finish2D.Y - start2D.Y)
        If BridgeSectionGeometry.Distance2D(0.0, 0.0, tangent.X, tangent.Y) <= 0.0 Then Return False

        _station = station
        _origin = origin
        _tangent = tangent

        ' Text the user is still typing in a focused box is not overwritten unless the caller asks
        ' for it.
        If updateText OrElse Not _stationText.Focused Then
            _updatingUi = True
            _stationText.Text = BridgeSectionGeometry.FormatStationDisplay(station)
            _updatingUi = False
            _stationTextDirty = False
        End If

        _stationText.BackColor = SystemColors.Window
        InvalidatePlan()
        Return True
    End Function

    Private Sub AngleChanged(sender As Object, e As EventArgs)
        If _updatingUi Then Return

        Dim angle = Convert.ToDouble(_angleInput.Value)
        ' Re-running SetStation at the current station puts the origin back on the alignment,
        ' which undoes any shift onto a preset axis before the manual angle takes effect.
        If Not SetStation(_station, True) Then
            SetStatus("Не удалось применить угол на текущем пикете.")
            Return
        End If

        _angle = angle
        ResetPresetSelection()
        InvalidatePlan()
    End Sub

    Private Sub WidthChanged(sender As Object, e As EventArgs)
        If _updatingUi Then Return

        _halfWidth = Convert.ToDouble(_widthInput.Value)
        InvalidatePlan()
    End Sub

    Private Sub PresetChanged(sender As Object, e As EventArgs)
        ' The tooltip is refreshed before the guard so it also follows programmatic selection
        ' changes.
        UpdatePresetToolTip()

        If _updatingUi Then Return

        ' Returning to the no-preset entry resets the frame to the alignment point with a zero
        ' angle, and the input is updated under the guard.
        If _presetInput.SelectedIndex <= 0 Then
            _presetCaption = String.Empty
            If SetStation(_station, True) Then
                _angle = 0.0
                _updatingUi = True
                _angleInput.Value = 0D
                _updatingUi = False
            End If
            Return
        End If

        Dim preset = TryCast(_presetInput.SelectedItem, BridgeSectionPreset)
        If preset Is Nothing OrElse preset.Axis Is Nothing Then Return

        If Not ApplyPreset(preset) Then
            SetStatus("Не удалось определить положение выбранной оси на трассе.")
            Return
        End If

        'Выбор преднастроенной оси не переводит джанный в режим перетаскивания ...
        _moveWithMouse.Checked = False
        _presetCaption = preset.Caption
        SetStatus("Выбрано: " & preset.Caption)
    End Sub

    ''' <summary>
    ''' Puts the section on a preset axis: it finds the station where the axis meets the alignment,
    ''' derives the skew angle between the axis and the alignment normal, then shifts the origin
    ''' onto the axis line. The station is fixed before the shift, so the later projection cannot
    ''' move the section along the alignment.
    ''' </summary>
    Private Function ApplyPreset(preset As BridgeSectionPreset) As Boolean


        Dim alignmentSource As New Polyline3D()
        CompoundLineExtentions.ToPolyLine(_context.Alignment.Plan.CompoundLine, alignmentSource)

        Dim intersections = alignmentSource.GetIntersections(preset.Axis.StartPoint.Pos, preset.Axis.EndPoint.Pos)
        Dim presetMiddlePoint = New Vector2D((preset.Axis.StartPoint.X + preset.Axis.EndPoint.X) / 2, (preset.Axis.StartPoint.Y + preset.Axis.EndPoint.Y) / 2)
        Dim middlePoint2D = presetMiddlePoint
        If intersections IsNot Nothing AndAlso intersections.Any() Then
            middlePoint2D = intersections.OrderBy(Function(point) BridgeSectionGeometry.Distance2D(point.X, point.Y, presetMiddlePoint.X, presetMiddlePoint.Y)).First()
        End If

        Dim station As Double
        Dim staOffset As Double
        If Not _context.Alignment.Plan.CompoundLine.PosToStaOffset(middlePoint2D, station, staOffset) Then Return False
        If Not SetStation(station, True) Then Return False

        Dim axisDeltaX = preset.Axis.EndPoint.X - preset.Axis.StartPoint.X
        Dim axisDeltaY = preset.Axis.EndPoint.Y - preset.Axis.StartPoint.Y
        Dim axisLength = BridgeSectionGeometry.Distance2D(0.0, 0.0, axisDeltaX, axisDeltaY)
        Dim tangentLength = BridgeSectionGeometry.Distance2D(0.0, 0.0, _tangent.X, _tangent.Y)

        If axisLength <= 0.0 OrElse tangentLength <= 0.0 Then Return False

        axisDeltaX /= axisLength
        axisDeltaY /= axisLength
        Dim tangentDeltaX = -_tangent.Y / tangentLength
        Dim tangentDeltaY = _tangent.X / tangentLength
        Dim dot = tangentDeltaX * axisDeltaX + tangentDeltaY * axisDeltaY

        If dot < 0.0 Then
            axisDeltaX = -axisDeltaX
            axisDeltaY = -axisDeltaY
            dot = -dot
        End If

        _angle = Math.Atan2(tangentDeltaX * axisDeltaY - tangentDeltaY * axisDeltaX, dot) * 180.0 / Math.PI

        'Смещаем точку сечения на среднию линую уже после определения пикета на трассе, что бы не стремилась к продолжением трасс 
        Dim projectedPoint = _origin
        Dim startPoint = preset.Axis.StartPoint.Pos
        Dim deltaX = preset.Axis.EndPoint.X - preset.Axis.StartPoint.X
        Dim deltaY = preset.Axis.EndPoint.Y - preset.Axis.StartPoint.Y
        Dim lengthSquared = deltaX * deltaX + deltaY * deltaY
        Dim projectionFactor = ((projectedPoint.X - startPoint.X) * deltaX +
                                  (projectedPoint.Y - startPoint.Y) * deltaY) / lengthSquared
        _origin = New Vector2D(startPoint.X + projectionFactor * deltaX,
                               startPoint.Y + projectionFactor * deltaY)
        _updatingUi = True
        ' The angle already lies within -90..90 because dot is never negative, so the clamp only
        ' limits it to the input's nominal range.
        _angleInput.Value = CDec(Math.Max(-180.0, Math.Min(180.0, _angle)))
        _stationText.Text = BridgeSectionGeometry.FormatStationDisplay(_station)
        _updatingUi = False
        _stationTextDirty = False
        InvalidatePlan()
        Return True
    End Function

    Private Sub InvalidatePlan()
        ' The plan view may already be disposed during teardown, so repainting is skipped then.
        If _planView.IsDisposed Then Return

        _planView.Unlock()
        _planView.Invalidate()
    End Sub

    Private Sub SetStatus(text As String)
        _status.Text = text
    End Sub

    ''' <summary>
    ''' The index change runs under the guard; otherwise PresetChanged would treat it as a user
    ''' choice and reset the angle to zero.
    ''' </summary>
    Private Sub ResetPresetSelection()
        _presetCaption = String.Empty
        If _presetInput Is Nothing OrElse _presetInput.SelectedIndex = 0 Then Return

        _updatingUi = True
        _presetInput.SelectedIndex = 0
        _updatingUi = False
    End Sub

    ''' <summary>
    ''' Widens the preview so it covers every 3D model in the record: each bounding-box corner is
    ''' projected into the frame, and its distance along the first coordinate plus a 2-unit margin
    ''' is kept if larger, e.g. half-width 5 and a corner at 7 give 9. Corners that project to NaN
    ''' or infinity and boxes that are NaN or infinite are skipped.
    ''' </summary>
    Private Function EffectivePreviewHalfWidth(frame As BridgeSectionFrame) As Double
        Dim halfWidth = _halfWidth
        For Each entity In _context.Record.Entities
            Dim model3D = TryCast(entity, DwgModel3DElement)
            If model3D Is Nothing Then Continue For

            Dim box = model3D.Bounds
            If box.IsNan OrElse box.IsInfinity Then Continue For

            For Each corner In box.GetCorners()
                Dim projected = frame.ProjectPoint(corner.X, corner.Y, 0.0)
                If Double.IsNaN(projected(0)) OrElse Double.IsInfinity(projected(0)) Then Continue For

                halfWidth = Math.Max(halfWidth, Math.Abs(projected(0)) + 2.0)
            Next
        Next

        Return halfWidth
    End Function

    Private Sub ArmPlacement()
        If _armed OrElse _disposed Then Return

        ' The cursor is saved only on the transition into the armed state, so repeated arming
        ' cannot overwrite the saved cursor with the select cursor.
        _savedCursor = _planView.CursorType
        _planView.CursorType = CursorView.Select
        _armed = True
        InvalidatePlan()
    End Sub

    Private Sub DisarmPlacement()
        If Not _armed Then Return

        _armed = False
        ' The armed flag is cleared even when the view is gone, but the cursor is restored only on
        ' a live view.
        If _planView.IsDisposed Then Return

        _planView.CursorType = _savedCursor
        InvalidatePlan()
    End Sub

    Private Sub CloseButtonClicked(sender As Object, e As EventArgs)
        Dispose()
    End Sub

    Private Sub ToolFormClosed(sender As Object, e As FormClosedEventArgs)
        Dispose()
    End Sub

    Private Sub PlanDisposed(sender As Object, e As EventArgs)
        Dispose()
    End Sub

    ''' <summary>
    ''' Repeated calls do nothing. Disarming comes before the flag is set, and the form's FormClosed
    ''' handler is removed before Close, so closing the form cannot re-enter Dispose. The owner's
    ''' callback runs last, after every handler has been detached.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return

        DisarmPlacement()
        _disposed = True
        RemoveHandler _planView.MouseMove, AddressOf PlanMouseMove
        RemoveHandler _planView.MouseDown, AddressOf PlanMouseDown
        RemoveHandler _planView.KeyDown, AddressOf PlanKeyDown
        RemoveHandler _planView.DynamicDraw, _dynamicDrawHandler
        RemoveHandler _planView.CreateMenu, _createMenuHandler
        RemoveHandler _planView.Disposed, AddressOf PlanDisposed

        If Not _form.IsDisposed Then
            RemoveHandler _form.FormClosed, AddressOf ToolFormClosed
            RemoveHandler _form.KeyDown, AddressOf PlanKeyDown
            _form.Close()
            _form.Dispose()
        End If

        _toolTip.Dispose()
        If Not _planView.IsDisposed Then
            InvalidatePlan()
        End If

        If _disposedCallback IsNot Nothing Then
            _disposedCallback(Me)
        End If
    End Sub
End Class
