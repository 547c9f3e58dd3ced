' Turns a stair's editor state into parameters and shows built geometry for it. ReadControls
' copies the selected stair in working.Stairs, overwrites the copy from the form, and can validate
' it. CommitCurrent stores that result back at currentIndex. BuildPreview and RequirePreview
' produce geometry, and ApplyBuiltPreview puts it on the preview, the status and quantity labels,
' and currentDetailGeometry, which OpenDetail then draws. The methods share currentIndex, working,
' previewStale, currentDetailGeometry and the loading flag. The rest are shared helpers: form
' layout, number parsing and formatting, error-text translation, JSON deep copies, and setup of
' the designed-profile tab.
Imports System.Globalization
Imports System.IO

Imports DalvaTec.DrawingCore

Partial Public NotInheritable Class BridgeConeStairDesignerDialog
    Inherits Form

    ''' <summary>
    ''' Marks the preview fresh and stores the geometry as the one the detail button draws. It then
    ''' fills the status and quantity labels. Later steps overwrite earlier ones: Note replaces the
    ''' default text, and an axis-section warning at the end is appended in amber whatever colour
    ''' was chosen before.
    ''' </summary>
    Private Sub ApplyBuiltPreview(candidate As BridgeConeStairDesignParameters, geometry As BridgeConeStairGeometryResult)
        preview.StairGeometry = geometry
        previewStale = False
        currentDetailGeometry = geometry
        detailButton.Enabled = True
        RefreshDesignedProfileBuiltGrid(candidate, geometry)
        UpdateDesignedResolvedSummary(geometry)
        designedSupportEditor.UpdateDiagnostics(geometry.DesignedSupports)
        If candidate.DesignedProfile IsNot Nothing Then
            ' For a designed profile the status is green only when the support check is Complete
            ' and no end connection is needed; any other case is amber.
            statusLabel.ForeColor = If(geometry.SupportCheckStatus = BridgeConeStairSupportCheckStatus.Complete AndAlso Not geometry.RequiresEndConnection, Color.FromArgb(22, 101, 52), Color.FromArgb(180, 83, 9))
            statusLabel.Text = DesignedSupportStatus(geometry)
        Else
            statusLabel.ForeColor = If(geometry.RequiresEndConnection, Color.FromArgb(180, 83, 9), Color.FromArgb(22, 101, 52))
            ' Without a designed profile, the colour and text both depend on
            ' RequiresEndConnection.
            statusLabel.Text = If(geometry.RequiresEndConnection, geometry.Warning, "Геометрия лестницы построена без внешнего неподготовленного перепада.")
            ' A non-blank Note replaces even the end-connection warning, but the amber colour
            ' chosen above stays.
            If Not String.IsNullOrWhiteSpace(geometry.Note) Then statusLabel.Text = geometry.Note
        End If
        ' These three sums feed only the no-component summary below. For example, flights with
        ' RiserCount 8 and 6 give an N of 14.
        Dim sourceNumber = geometry.Flights.Sum(Function(item) item.RiserCount)
        Dim internalNumber = geometry.Flights.Sum(Function(item) item.InternalRiserCount)
        Dim landingTransitions = geometry.Flights.Sum(Function(item) item.LandingTransitionCount)
        ' Quantities are calculated once here. The body count adds BodyWedgeCount to every row's
        ' SolidCount, so 3 wedges plus rows with 2 and 4 solids shows 9.
        If geometry.Components.Count > 0 Then
            Dim quantities = BridgeConeStairQuantities.Calculate(geometry)
            quantityLabel.Text = "Компонентов: " & quantities.ComponentRows.Count &
                                 "; тел: " & (quantities.BodyWedgeCount + quantities.ComponentRows.Sum(Function(item) item.SolidCount)) &
                                 "; бетон: " & quantities.ConcreteVolume.ToString("0.###", CultureInfo.InvariantCulture) & " м³" &
                                 "; сталь: " & quantities.SteelVolume.ToString("0.###", CultureInfo.InvariantCulture) & " м³" &
                                 "; масса стали: " & quantities.SteelMass.ToString("0.###", CultureInfo.InvariantCulture) & " кг"
        Else
            ' StartSetback is listed only above 1e-8, so floating-point residue near zero is
            ' hidden. TerminalDrop is listed only when an end connection is required.
            quantityLabel.Text = "Маршей: " & geometry.Flights.Count &
                                 "; расчётное N: " & sourceNumber &
                                 "; внутренних перепадов: " & internalNumber &
                                 "; переходов на площадки: " & landingTransitions &
                                 "; площадок: " & geometry.Landings.Count &
                                 "; бетон: " & BridgeConeStairQuantities.Calculate(geometry).ConcreteVolume.ToString("0.###", CultureInfo.InvariantCulture) & " м³" &
                                 If(geometry.StartSetback > 0.00000001, "; отступ начала: " & geometry.StartSetback.ToString("0.###", CultureInfo.InvariantCulture) & " м", String.Empty) &
                                 If(geometry.RequiresEndConnection, "; внешний перепад: " & geometry.TerminalDrop.ToString("0.###", CultureInfo.InvariantCulture) & " м", String.Empty)
        End If
        ' This runs after both branches, so the section warning always ends up appended to
        ' whatever text was set and turns the label amber.
        If Not String.IsNullOrWhiteSpace(preview.StairAxisSectionWarning) Then
            statusLabel.ForeColor = Color.FromArgb(180, 83, 9)
            statusLabel.Text &= " " & preview.StairAxisSectionWarning
        End If
    End Sub

    ''' <summary>
    ''' Does nothing if the pending preview cannot be flushed or no geometry has been built yet. The
    ''' sheets, the CSV and the file name all come from the same currentDetailGeometry.
    ''' </summary>
    Private Sub OpenDetail(sender As Object, e As EventArgs)
        If Not FlushPendingPreview() OrElse currentDetailGeometry Is Nothing Then Return
        Dim sheets As IReadOnlyList(Of SheetDocument) = Nothing
        Dim dialog As BridgeConeDetailDialog = Nothing
        Try
            sheets = BridgeConeStairDetailRenderer.Build(currentDetailGeometry)
            dialog = New BridgeConeDetailDialog("Чертёж и ведомость лестницы", sheets, BridgeConeDetailFileExporter.StairCsv(currentDetailGeometry), currentDetailGeometry.Name & "-stair-detail")
            dialog.ShowDialog(Me)
        Catch ex As Exception
            statusLabel.ForeColor = Color.FromArgb(185, 28, 28)
            ShowError(ex)
        Finally
            ' When a dialog was created, only the dialog is disposed here. The sheets are disposed
            ' one by one only when the dialog was never constructed, for example when the dialog
            ' constructor or the CSV export threw after Build succeeded.
            If dialog IsNot Nothing Then
                dialog.Dispose()
            ElseIf sheets IsNot Nothing Then
                For Each sheet In sheets
                    sheet.Dispose()
                Next
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Non-throwing wrapper for callers that need a yes/no answer: any failure in CommitCurrent is
    ''' shown in the status label and reported as False.
    ''' </summary>
    Private Function TryCommitCurrent() As Boolean
        Try
            CommitCurrent()
            Return True
        Catch ex As Exception
            ShowError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Does nothing when no stair is selected (-1). If the pending preview cannot be calculated,
    ''' this throws before anything is written, so the stored stair is left unchanged.
    ''' </summary>
    Private Sub CommitCurrent()
        If currentIndex < 0 Then Return
        If Not FlushPendingPreview() Then Throw New InvalidDataException("Текущие параметры лестницы не рассчитаны. Исправьте отмеченные значения.")
        CancelActiveFreePlanDrag()
        ' The stored Id is carried over, so committing never changes the stair's identifier even
        ' though ReadControls builds a new object.
        Dim id = working.Stairs(currentIndex).Id
        working.Stairs(currentIndex) = ReadControls(id, validate:=True)
        ' BindList rebuilds the list, so the selection is restored inside a loading=True window;
        ' handlers that test loading, like the text handlers wired below, ignore this change.
        BindList()
        loading = True
        stairList.SelectedIndex = currentIndex
        loading = False
    End Sub

    ''' <summary>
    ''' Starts from a JSON copy of the selected stair, so fields the form does not show survive;
    ''' currentIndex must point at a valid stair. ParseNumber throws on the first bad field, so
    ''' reading stops there with that field's caption.
    ''' </summary>
    Private Function ReadControls(id As String, Optional validate As Boolean = True, Optional constructionTypeOverride As BridgeConeStairConstructionType? = Nothing) As BridgeConeStairDesignParameters
        ' Commits a cell still being edited so its value is in the grid when the override rows are
        ' read.
        overridesGrid.EndEdit()
        Dim result = CloneStair(working.Stairs(currentIndex))
        result.Id = id
        result.Name = nameText.Text
        result.Enabled = enabledCheck.Checked
        ' A supplied override wins over the combo. Math.Max maps "no selection" (-1) to the enum's
        ' 0 value, as it does for placement and vertical mode.
        result.ConstructionType = If(constructionTypeOverride, CType(Math.Max(0, constructionCombo.SelectedIndex), BridgeConeStairConstructionType))
        result.PlacementMode = CType(Math.Max(0, placementModeCombo.SelectedIndex), BridgeConeStairPlacementMode)
        result.CrestSide = CType(sideCombo.SelectedIndex, BridgeConeDesignSectionRole)
        result.OffsetAlongCrest = ParseNumber(offsetText, "Смещение вдоль бровки")
        ' The combo is offset by one: item 0 becomes enum value 1.
        result.DirectionMode = CType(directionCombo.SelectedIndex + 1, BridgeConeStairDirectionMode)
        result.PlanAzimuthDegrees = ParseNumber(azimuthText, "Азимут")
        result.LocalAnchorX = ParseNumber(localAnchorXText, "Координата X начала")
        result.LocalAnchorY = ParseNumber(localAnchorYText, "Координата Y начала")
        result.PlanRunLength = ParseNumber(planRunLengthText, "Длина лестницы на плане")
        result.VerticalMode = CType(Math.Max(0, verticalModeCombo.SelectedIndex), BridgeConeStairVerticalMode)
        result.ProfileUpperElevation = ParseNumber(profileUpperElevationText, "Верхняя отметка основания")
        result.ProfileLowerElevation = ParseNumber(profileLowerElevationText, "Нижняя отметка основания")
        result.Width = ParseNumber(widthText, "Ширина лестницы")
        result.SlabThickness = ParseNumber(slabText, "Толщина тела лестницы")
        result.MinimumRiserHeight = ParseNumber(minRiserText, "Минимальная высота подступенка")
        result.MaximumRiserHeight = ParseNumber(maxRiserText, "Максимальная высота подступенка")
        result.MinimumTreadDepth = ParseNumber(minTreadText, "Минимальная глубина проступи")
        result.MaximumTreadDepth = ParseNumber(maxTreadText, "Максимальная глубина проступи")
        result.MinimumLandingLength = ParseNumber(landingText, "Минимальная площадка")
        result.HandrailSide = CType(handrailCombo.SelectedIndex, BridgeConeStairHandrailSide)
        result.HandrailHeight = ParseNumber(handrailHeightText, "Высота перил")
        result.PostSpacing = ParseNumber(postSpacingText, "Шаг стоек")
        result.BarSize = ParseNumber(barSizeText, "Размер стержня")
        ' In designed mode the designed controls are read and the method returns early, so
        ' Assembly and FlightOverrides keep the copied values and the grid is not read.
        If designedModeActive Then
            ReadDesignedControls(result)
            If validate Then BridgeConeStairGeometry.Validate(result)
            Return result
        End If
        ' Outside designed mode any designed profile is dropped, so the stair returns to the
        ' parametric path.
        result.DesignedProfile = Nothing
        ' A Reinforced stair with no assembly keeps Nothing. Every other case takes the assembly
        ' editor's contents.
        If result.ConstructionType <> BridgeConeStairConstructionType.Reinforced OrElse result.Assembly IsNot Nothing Then
            result.Assembly = assemblyEditor.ReadAssembly()
        End If
        ' Overrides are rebuilt from the grid each time, so rows deleted in the grid also vanish
        ' from the stair.
        result.FlightOverrides.Clear()
        For Each row As DataGridViewRow In overridesGrid.Rows
            If row.IsNewRow Then Continue For
            Dim flightText = Convert.ToString(row.Cells.Item(0).Value, CultureInfo.InvariantCulture).Trim()
            Dim riserText = Convert.ToString(row.Cells.Item(1).Value, CultureInfo.InvariantCulture).Trim()
            ' Rows with both cells blank are skipped; an empty or Nothing cell reads as an empty
            ' string here.
            If flightText.Length = 0 AndAlso riserText.Length = 0 Then Continue For
            Dim flight As Integer
            Dim riser As Integer
            ' The flight must be a positive integer, but the riser count may be any integer,
            ' including zero or negative.
            If Not Integer.TryParse(flightText, NumberStyles.Integer, CultureInfo.InvariantCulture, flight) OrElse flight <= 0 OrElse
               Not Integer.TryParse(riserText, NumberStyles.Integer, CultureInfo.InvariantCulture, riser) Then
                Throw New InvalidDataException("Номер марша должен быть положительным целым числом, расчётное N — целым числом.")
            End If
            ' The stored index is zero-based: a row of "2" and "5" becomes FlightIndex 1 with
            ' RiserCount 5.
            result.FlightOverrides.Add(New BridgeConeStairFlightOverrideParameters() With {
                .FlightIndex = flight - 1,
                .RiserCount = riser
            })
        Next
        If validate Then BridgeConeStairGeometry.Validate(result)
        Return result
    End Function

    ''' <summary>
    ''' Checks every stair and throws on the first problem. Ids are compared ordinally, so "A" and
    ''' "a" count as different. Every stair is validated, but only enabled stairs are built. The
    ''' current stair is rebuilt only if its preview is stale or no geometry exists, so a fresh
    ''' preview is not built twice.
    ''' </summary>
    Private Sub ValidateAll()
        Dim ids As New HashSet(Of String)(StringComparer.Ordinal)
        For index As Integer = 0 To working.Stairs.Count - 1
            Dim stair = working.Stairs(index)
            BridgeConeStairGeometry.Validate(stair)
            If Not ids.Add(stair.Id) Then
                Throw New InvalidDataException("Идентификаторы лестниц повторяются.")
            End If
            If stair.Enabled AndAlso (index <> currentIndex OrElse previewStale OrElse currentDetailGeometry Is Nothing) Then
                If BuildPreview(stair) Is Nothing Then
                    Throw New InvalidDataException("Не удалось построить геометрию лестницы.")
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' An injected builder, when set, replaces the standard build. Otherwise the stair is built
    ''' against baseGeometry.
    ''' </summary>
    Private Function BuildPreview(stair As BridgeConeStairDesignParameters) As BridgeConeStairGeometryResult
        If stairPreviewBuilder IsNot Nothing Then Return stairPreviewBuilder(stair)
        Return BridgeConeStairGeometry.Build(stair, baseGeometry, Nothing)
    End Function

    Private Function RequirePreview(stair As BridgeConeStairDesignParameters) As BridgeConeStairGeometryResult
        ' A pending preview is cancelled only outside a nested refresh (depth 0). Unlike
        ' BuildPreview, this throws instead of returning Nothing.
        If previewRefreshDepth = 0 Then CancelPendingPreview()
        Dim result = BuildPreview(stair)
        If result Is Nothing Then
            Throw New InvalidDataException("Не удалось построить геометрию лестницы.")
        End If
        Return result
    End Function

    ''' <summary>
    ''' Two columns split 52/48 for captions and editors. AutoSize with top docking lets the panel
    ''' grow with its rows inside a scrolling parent.
    ''' </summary>
    Private Shared Function FormLayout() As TableLayoutPanel
        Dim layout = New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .ColumnCount = 2,
            .Padding = New Padding(10)
        }
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 52.0F))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 48.0F))
        Return layout
    End Function

    ''' <summary>
    ''' Appends one auto-sized row. An empty caption puts the control across both columns with no
    ''' label, which is how action panels and summaries are added.
    ''' </summary>
    Private Shared Sub AddField(layout As TableLayoutPanel, caption As String, control As Control)
        Dim row = layout.RowCount
        layout.RowCount += 1
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        control.Dock = DockStyle.Fill
        control.Margin = New Padding(3, 6, 3, 6)
        If caption.Length = 0 Then
            layout.Controls.Add(control, 0, row)
            layout.SetColumnSpan(control, 2)
            Return
        End If
        layout.Controls.Add(New Label() With {
            .Text = caption,
            .Dock = DockStyle.Fill,
            .AutoSize = True,
            .TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        }, 0, row)
        layout.Controls.Add(control, 1, row)
    End Sub

    ''' <summary>
    ''' Commas become dots, so "1,5" reads as 1.5 under the invariant culture. A thousands-style
    ''' "1,000" therefore reads as 1. Non-finite results are rejected, and the error names the
    ''' field.
    ''' </summary>
    Private Shared Function ParseNumber(control As TextBox, caption As String) As Double
        Dim value As Double
        If Not Double.TryParse(control.Text.Trim().Replace(","c, "."c), NumberStyles.Float, CultureInfo.InvariantCulture, value) OrElse
           Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
            Throw New InvalidDataException(caption & " содержит недопустимое число.")
        End If
        Return value
    End Function

    ''' <summary>
    ''' Round-trip format under the invariant culture, so ParseNumber reads the text back as the
    ''' same Double.
    ''' </summary>
    Private Shared Function FormatNumber(value As Double) As String
        Return value.ToString("R", CultureInfo.InvariantCulture)
    End Function

    Private Shared Function CrestLength(geometry As BridgeConeDesignGeometryResult, side As BridgeConeDesignSectionRole) As Double
        Return BridgeConeCrestPathGeometry.Length(BridgeConeCrestPathGeometry.CrestPath(geometry, side))
    End Function

    ''' <summary>
    ''' Returns the two boundary corners that bound the given crest side, in order. Left runs
    ''' NearLeft to FarLeft and Front runs NearLeft to NearRight. Any other role, not only Right,
    ''' runs FarRight to NearRight.
    ''' </summary>
    Private Shared Sub CrestEdge(boundary As BridgeConeDesignCrestBoundary, side As BridgeConeDesignSectionRole,
                                 ByRef first As BridgeConeDesignPoint, ByRef last As BridgeConeDesignPoint)
        If boundary Is Nothing Then Throw New ArgumentNullException(NameOf(boundary))
        Select Case side
            Case BridgeConeDesignSectionRole.Left
                first = boundary.NearLeft
                last = boundary.FarLeft
            Case BridgeConeDesignSectionRole.Front
                first = boundary.NearLeft
                last = boundary.NearRight
            Case Else
                first = boundary.FarRight
                last = boundary.NearRight
        End Select
    End Sub

    ''' <summary>
    ''' Shows the error in red with property names replaced by their captions; it does not rethrow.
    ''' </summary>
    Private Sub ShowError(ex As Exception)
        statusLabel.ForeColor = Color.FromArgb(185, 28, 28)
        statusLabel.Text = FriendlyErrorMessage(ex.Message)
    End Sub

    ''' <summary>
    ''' A Nothing message falls back to a generic text. Each key is replaced wherever it occurs, in
    ''' list order, so qualified keys must come before the shorter ones they contain. For example,
    ''' "BearingBeam.Width" becomes "Ширина опорной балки"; if "Width" came first, the result would
    ''' be "BearingBeam.Ширина".
    ''' </summary>
    Private Shared Function FriendlyErrorMessage(message As String) As String
        Dim result = If(message, "Не удалось проверить параметры лестницы.")
        For Each item In New List(Of KeyValuePair(Of String, String)) From {
            Pair("BearingBeam.StartStation", "Начало опорной балки"),
            Pair("BearingBeam.TopElevation", "Отметка опорной балки"),
            Pair("BearingBeam.Length", "Длина опорной балки"),
            Pair("BearingBeam.Width", "Ширина опорной балки"),
            Pair("BearingBeam.Depth", "Высота опорной балки"),
            Pair("Flight.StartStation", "Начало марша"),
            Pair("Flight.RiserHeight", "Высота подъёма"),
            Pair("Flight.TreadSpacing", "Шаг ступеней"),
            Pair("Platform.StartStation", "Начало площадки"),
            Pair("Platform.TopElevation", "Отметка площадки"),
            Pair("Platform.Thickness", "Толщина площадки"),
            Pair("Platform.Length", "Длина площадки"),
            Pair("Support.FootingBottomElevation", "Нижняя отметка фундамента"),
            Pair("Support.FootingBottomLength", "Длина низа фундамента"),
            Pair("Support.FootingBottomWidth", "Ширина низа фундамента"),
            Pair("Support.FootingTopLength", "Длина верха фундамента"),
            Pair("Support.FootingTopWidth", "Ширина верха фундамента"),
            Pair("Support.FootingHeight", "Высота фундамента"),
            Pair("Support.PostHeight", "Высота стойки"),
            Pair("Support.PostWidth", "Ширина стойки"),
            Pair("Support.PostDepth", "Глубина стойки"),
            Pair("Support.Station", "Ось опоры"),
            Pair("PlatformFrameProfile", "Профиль рамы площадки"),
            Pair("StringerUpperBearingLength", "Верхняя опорная полка косоура"),
            Pair("StringerLowerBearingLength", "Нижняя опорная полка косоура"),
            Pair("StringerBearingLength", "Опорная длина косоура"),
            Pair("StringerProfile", "Профиль косоура"),
            Pair("SteelSeatLength", "Длина опоры ступени"),
            Pair("SteelSeatWidth", "Ширина опоры ступени"),
            Pair("SteelSeatThickness", "Толщина опорной полки ступени"),
            Pair("SteelSeatWebThickness", "Толщина стенки опоры ступени"),
            Pair("SteelSeatClearance", "Зазор над косоуром"),
            Pair("SupportProfile", "Профиль стойки опоры"),
            Pair("HandrailProfile", "Профиль поручня"),
            Pair("PostProfile", "Профиль стойки ограждения"),
            Pair("InfillProfile", "Профиль заполнения"),
            Pair("BasePlateThickness", "Толщина опорной плиты"),
            Pair("BasePlateLength", "Длина опорной плиты"),
            Pair("BasePlateWidth", "Ширина опорной плиты"),
            Pair("GratingBarSpacing", "Шаг полос настила"),
            Pair("GratingBarHeight", "Высота полос настила"),
            Pair("GratingBarWidth", "Ширина полос настила"),
            Pair("HandrailHeight", "Высота перил"),
            Pair("PostSpacing", "Шаг стоек"),
            Pair("StepThickness", "Толщина ступени"),
            Pair("StepDepth", "Глубина ступени"),
            Pair("StringerDepth", "Высота косоура"),
            Pair("StringerWidth", "Ширина косоура"),
            Pair("InfillSpacing", "Шаг заполнения ограждения"),
            Pair("SteelDensity", "Плотность стали"),
            Pair("TerminalDrop", "Нижний перепад"),
            Pair("TopElevation", "Верхняя отметка"),
            Pair("StartOffset", "Начальный сдвиг"),
            Pair("Assembly", "Сборка"),
            Pair("Width", "Ширина")
        }
            ' String.Replace is ordinal and case-sensitive, so only exact-case property names are
            ' translated.
            result = result.Replace(item.Key, item.Value)
        Next
        Return result
    End Function

    Private Shared Function Pair(key As String, value As String) As KeyValuePair(Of String, String)
        Return New KeyValuePair(Of String, String)(key, value)
    End Function

    ''' <summary>
    ''' Deep copy by a JSON round trip; only what the serializer writes is carried over. Replace
    ''' makes collections built by the constructor be replaced instead of appended to, which would
    ''' otherwise duplicate their items.
    ''' </summary>
    Private Shared Function CloneCone(value As BridgeConeEndDesignParameters) As BridgeConeEndDesignParameters
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of BridgeConeEndDesignParameters)(
            Newtonsoft.Json.JsonConvert.SerializeObject(value),
            New Newtonsoft.Json.JsonSerializerSettings() With {
                .ObjectCreationHandling = Newtonsoft.Json.ObjectCreationHandling.Replace
            })
    End Function

    ''' <summary>
    ''' Same round-trip copy for stairs. ReadControls relies on it so edits to the copy never touch
    ''' the stored stair before commit.
    ''' </summary>
    Private Shared Function CloneStair(value As BridgeConeStairDesignParameters) As BridgeConeStairDesignParameters
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of BridgeConeStairDesignParameters)(
            Newtonsoft.Json.JsonConvert.SerializeObject(value),
            New Newtonsoft.Json.JsonSerializerSettings() With {
                .ObjectCreationHandling = Newtonsoft.Json.ObjectCreationHandling.Replace
            })
    End Function

    ''' <summary>
    ''' Builds the designed-profile tab: it fills the combos, adds the fields as rows in display
    ''' order inside a scrolling panel, then sets up the profile editor and drag handling. Handlers
    ''' are attached last.
    ''' </summary>
    Private Sub InitializeDesignedEditor()
        modernStyle.ConfigureCombo(designedAnchorModeCombo, False)
        modernStyle.ConfigureCombo(designedDirectionModeCombo, False)
        modernStyle.ConfigureCombo(designedEndModeCombo, False)
        modernStyle.ConfigureCombo(designedEndElevationModeCombo, False)
        designedAnchorModeCombo.Items.AddRange(New Object() {"На бровке", "Свободно на плане"})
        designedDirectionModeCombo.Items.AddRange(New Object() {"Перпендикулярно бровке", "По азимуту"})
        designedEndModeCombo.Items.AddRange(New Object() {"До подошвы", "Заданная длина", "Выше подошвы"})
        designedEndElevationModeCombo.Items.AddRange(New Object() {"От поверхности", "Заданная отметка"})

        Dim layout = FormLayout()
        AddField(layout, "Начало", designedAnchorModeCombo)
        AddField(layout, "Положение вдоль бровки, м", designedCrestStationText)
        AddField(layout, "Локальная X начала, м", designedAnchorXText)
        AddField(layout, "Локальная Y начала, м", designedAnchorYText)
        AddField(layout, "Верхняя отметка прохода, м", designedUpperWalkingElevationText)
        AddField(layout, "Направление", designedDirectionModeCombo)
        AddField(layout, "Азимут от локальной X, °", designedAzimuthText)
        AddField(layout, "Окончание", designedEndModeCombo)
        AddField(layout, "Подъём над подошвой, м", designedRiseAboveFootText)
        AddField(layout, "Заданная длина, м", designedRunLengthText)
        AddField(layout, "Отметка окончания", designedEndElevationModeCombo)
        AddField(layout, "Зазор над поверхностью в конце, м", designedEndClearanceText)
        AddField(layout, "Конечная отметка прохода, м", designedEndWalkingElevationText)
        AddField(layout, String.Empty, designedActionPanel)
        AddField(layout, String.Empty, designedResolvedSummaryLabel)
        Dim scrollPanel = New Panel() With {.Dock = DockStyle.Fill, .AutoScroll = True}
        scrollPanel.Controls.Add(layout)
        designedPage.Controls.Add(scrollPanel)
        editorTabs.TabPages.Add(designedPage)
        InitializeDesignedProfileEditor()
        InitializeDesignedProfileDrag()
        contentToolTip.SetToolTip(designedAnchorModeCombo, "Начало: на полной бровке готовой поверхности или свободно на плане.")
        contentToolTip.SetToolTip(designedEndModeCombo, "Окончание: автоматически до подошвы конуса, на заданной длине или на заданной высоте выше подошвы конуса.")
        contentToolTip.SetToolTip(designedResolvedSummaryLabel, "Синий маркер двигает верх по бровке, оранжевый меняет длину по направлению, зелёный поворачивает лестницу.")
        contentToolTip.SetToolTip(designedDirectionModeCombo, "Перпендикулярно полной бровке или по заданному азимуту.")

        ' Text boxes refresh enabled states and the preview, but only when not loading. Anchor and
        ' end mode combos are excluded here because they get their own handlers below. The
        ' remaining combos use the shared combo preview handler.
        For Each control In New Control() {designedAnchorModeCombo, designedCrestStationText, designedAnchorXText, designedAnchorYText,
                   designedUpperWalkingElevationText, designedDirectionModeCombo, designedAzimuthText, designedEndModeCombo,
                   designedRiseAboveFootText, designedRunLengthText, designedEndElevationModeCombo, designedEndClearanceText,
                   designedEndWalkingElevationText}
            If TypeOf control Is TextBox Then
                AddHandler DirectCast(control, TextBox).TextChanged, Sub(sender, e)
                                                                         If Not loading Then
                                                                             UpdateDesignedControlState()
                                                                             PreviewTextChanged(sender, e)
                                                                         End If
                                                                     End Sub
            ElseIf control IsNot designedAnchorModeCombo AndAlso control IsNot designedEndModeCombo Then
                AddHandler DirectCast(control, ComboBox).SelectedIndexChanged, AddressOf PreviewComboChanged
            End If
        Next
        AddHandler designedAnchorModeCombo.SelectedIndexChanged, AddressOf DesignedAnchorModeChanged
        AddHandler designedEndModeCombo.SelectedIndexChanged, AddressOf DesignedEndModeChanged
    End Sub

    ''' <summary>
    ''' The bounds are checked first, so no selection or an index past the list returns False
    ''' without indexing. Otherwise the result is whether the stored stair, not the form, has a
    ''' designed profile.
    ''' </summary>
    Private Function IsDesignedCurrent() As Boolean
        Return currentIndex >= 0 AndAlso currentIndex < working.Stairs.Count AndAlso Not working.Stairs(currentIndex).DesignedProfile Is Nothing
    End Function

End Class
