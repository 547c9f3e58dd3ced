' Builds the working context for a bridge cross-section: it picks one bridge from the active
' bridge model layer on the plan, finds its alignment, groups the bridge's tagged structure
' elements by name, resolves the project and earth surfaces, and produces the list of section
' presets. Resolve creates a context the first time and may ask the user to choose a bridge;
' Refresh and CreateRefreshed rebuild the same data later by looking up the tracked bridge id in
' the current drawing. The private steps must run in the order ReadStructureData, ResolveSurfaces,
' BuildPresets, because the presets are built from StructureData and every step needs Record
' already set.
Imports System.Drawing
Imports System.Windows.Forms
Imports Topomatic.Alg
Imports Topomatic.ApplicationPlatform
Imports Topomatic.Cad.View
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities

Friend NotInheritable Class BridgeSectionContextResolver

    ''' <summary>
    ''' Private constructor: every member is Shared, so the class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns Nothing only when the user cancels the choice dialog. A missing model, a drawing
    ''' with no bridge or an unknown alignment throws InvalidOperationException instead. The bridge
    ''' is taken first from the plan selection, then as the only bridge in the drawing, and last
    ''' from the dialog.
    ''' </summary>
    Friend Shared Function Resolve(ByVal planView As CadView, ByVal owner As IWin32Window) As BridgeSectionContext

        ' Мост выбирается из активной модели, а не из всех загруженных корпусов.
        Dim layer = BridgePlanContextResolver.Resolve(planView)
        If layer Is Nothing OrElse layer.BridgeModel Is Nothing OrElse layer.Drawing Is Nothing Then Throw New InvalidOperationException("Активируйте модель мостов на плане.")
        Dim model = layer.Drawing
        ' The index covers the entities of every block in the drawing and is keyed by group name,
        ' so a bridge id must go through GetGroupName before it is looked up.
        Dim indexByName = BridgeTaggedEntityIndex.Build(model.Blocks.SelectMany(Function(block) block.Entities))
        ' Кандидаты — только реальные записи главных осей.
        Dim bridges = indexByName.Values.Where(Function(item) item IsNot Nothing AndAlso item.Bridge IsNot Nothing).OrderBy(Function(item) If(item.Bridge.NameBridge, String.Empty), StringComparer.CurrentCultureIgnoreCase).ToList()
        If bridges.Count = 0 Then Throw New InvalidOperationException("В активной модели не найден мост с главной осью.")

        ' Предварительно используется активный объект плана; диалог выбора
        ' показывается только при отсутствии определённой сущности и
        ' нескольких мостах в модели.
        Dim selectedId = SelectedBridgeId(planView)
        Dim selectedRecord As BridgeTaggedEntityRecord = Nothing
        ' A selected id with no matching record in this drawing leaves selectedRecord as Nothing,
        ' so control falls through to the single-bridge and dialog cases.
        If selectedId.Length > 0 Then indexByName.TryGetValue(BridgeDrawingGroupManager.GetGroupName(selectedId), selectedRecord)
        If selectedRecord Is Nothing AndAlso bridges.Count = 1 Then selectedRecord = bridges(0)
        If selectedRecord Is Nothing Then selectedRecord = SelectBridge(bridges, owner)
        If selectedRecord Is Nothing Then Return Nothing
        Dim alignment As Alignment = Nothing
        ' The alignment is returned through the ByRef argument and stays Nothing if the name is
        ' not found.
        Call FuncAlignment.getAlignmentByName(selectedRecord.Bridge.AlignmentName, alignment)
        If alignment Is Nothing Then Throw New InvalidOperationException("Трасса «" & selectedRecord.Bridge.AlignmentName & "» не найдена.")

        ' TrackedBridgeId is the id that CreateRefreshed later searches for.
        Dim context As New BridgeSectionContext With {.Project = ApplicationHost.Current.ActiveProject, .PlanView = planView, .Layer = layer, .Arrangement = layer.BridgeModel.Arrangement, .Drawing = layer.Drawing, .Record = selectedRecord, .Alignment = alignment, .TrackedBridgeId = selectedRecord.IdStructure}
        ReadStructureData(context)
        ResolveSurfaces(context)
        BuildPresets(context)
        Return context
    End Function

    ''' <summary>
    ''' Updates the existing context in place, so code that holds a reference to it sees the new
    ''' data. If CreateRefreshed throws or finds no record, nothing is assigned and the last working
    ''' section stays as it was. Project, PlanView, Layer and the tracked id are never overwritten.
    ''' </summary>
    Friend Shared Sub Refresh(ByVal context As BridgeSectionContext)
        Dim refreshed = CreateRefreshed(context)
        If refreshed.Record Is Nothing Then Return
        context.Arrangement = refreshed.Arrangement
        context.Drawing = refreshed.Drawing
        context.Record = refreshed.Record
        context.Alignment = refreshed.Alignment
        context.ProjectSurface = refreshed.ProjectSurface
        context.EarthSurface = refreshed.EarthSurface
        context.ProjectSurfaceName = refreshed.ProjectSurfaceName
        context.EarthSurfaceName = refreshed.EarthSurfaceName
        context.SurfaceWarnings = refreshed.SurfaceWarnings
        ' The collections are cleared and refilled rather than replaced, so the same instances
        ' stay shared with their readers.
        context.FailedSurfaceKeys.Clear()
        context.FailedSurfaceKeys.UnionWith(refreshed.FailedSurfaceKeys)
        context.StructureData.Clear()
        For Each item In refreshed.StructureData
            context.StructureData(item.Key) = item.Value
        Next
        context.Presets.Clear()
        context.Presets.AddRange(refreshed.Presets)
    End Sub

    ''' <summary>
    ''' Builds a separate context from the current drawing. The layer's current drawing and
    ''' arrangement are preferred, and the values stored in the context are used only when the layer
    ''' or its bridge model is gone.
    ''' </summary>
    Friend Shared Function CreateRefreshed(ByVal context As BridgeSectionContext) As BridgeSectionContext
        If context Is Nothing Then Throw New InvalidOperationException("Исходный чертёж сечения недоступен.")
        Dim currentLayer = If(context.Layer Is Nothing, Nothing, context.Layer.Drawing)
        Dim currentArrangement = If(context.Layer Is Nothing OrElse context.Layer.BridgeModel Is Nothing, Nothing, context.Layer.BridgeModel.Arrangement)
        Dim currentDrawing = If(currentLayer, context.Drawing)
        Dim currentDrawingArrangement = If(currentArrangement, context.Arrangement)
        If currentDrawing Is Nothing Then Throw New InvalidOperationException("Исходный чертёж сечения недоступен.")
        ' The old alignment is copied here, so a result that returns early without a record still
        ' carries the previous alignment.
        Dim refreshed As New BridgeSectionContext With {.Project = context.Project, .PlanView = context.PlanView, .Layer = context.Layer, .Arrangement = currentDrawingArrangement, .Drawing = currentDrawing, .TrackedBridgeId = context.BridgeId, .SourceSelected = context.SourceSelected, .Alignment = context.Alignment}
        ' Мост всегда ищется по отслеживаемому идентификатору. Если редактирование
        ' временно удалило текущую запись, это допустимая пауза, а не основание
        ' отбрасывать последнее рабочее сечение.
        Dim indexByName = BridgeTaggedEntityIndex.Build(currentDrawing.Blocks.SelectMany(Function(block) block.Entities))
        Dim record As BridgeTaggedEntityRecord = Nothing
        Call indexByName.TryGetValue(BridgeDrawingGroupManager.GetGroupName(context.BridgeId), record)
        refreshed.Record = record
        ' A missing record is not an error: the result comes back with Record Nothing, and Refresh
        ' treats that as a no-op.
        If record Is Nothing Then Return refreshed
        If record.Bridge Is Nothing Then Throw New InvalidOperationException("Главная ось моста временно недоступна; прежнее сечение сохранено.")
        Dim alignment As Alignment = Nothing
        Call FuncAlignment.getAlignmentByName(record.Bridge.AlignmentName, alignment)
        If alignment Is Nothing Then Throw New InvalidOperationException("Трасса моста не найдена; прежнее сечение сохранено.")
        refreshed.Alignment = alignment
        ReadStructureData(refreshed)
        ResolveSurfaces(refreshed)
        BuildPresets(refreshed)
        Return refreshed
    End Function

    ''' <summary>
    ''' Returns the id from the first selected item that yields one, or an empty string.
    ''' Presentation objects carry the id directly; entities, and sub-entities through their owner,
    ''' are read through their structure data.
    ''' </summary>
    Private Shared Function SelectedBridgeId(ByVal planView As CadView) As String
        If planView Is Nothing OrElse planView.SelectionSet Is Nothing Then Return String.Empty
        For Each item In planView.SelectionSet
            Dim presentation = TryCast(item, BridgePresentationObject)
            If presentation IsNot Nothing Then Return presentation.IdStructure
            Dim entity = TryCast(item, DwgEntity)
            Dim subEntity = TryCast(item, DwgSubEntity)
            If entity Is Nothing AndAlso subEntity IsNot Nothing Then entity = subEntity.Owner
            Dim element As StructureElement = Nothing
            If BridgeTaggedEntityIndex.TryReadStructureData(entity, element) Then Return element.IdStructure
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Shows a modal dialog with one entry per record. The list must not be empty because
    ''' SelectedIndex is set to 0; Resolve only calls this with two or more records. Cancel returns
    ''' Nothing.
    ''' </summary>
    Private Shared Function SelectBridge(ByVal records As IList(Of BridgeTaggedEntityRecord), ByVal owner As IWin32Window) As BridgeTaggedEntityRecord
        Using form As New Form()
            MirobexWindowIcon.Apply(form)
            form.Text = "Выбор моста для сечения"
            form.FormBorderStyle = FormBorderStyle.FixedDialog
            form.StartPosition = FormStartPosition.CenterParent
            form.MinimizeBox = False
            form.MaximizeBox = False
            form.ShowInTaskbar = False
            form.ClientSize = New Size(420, 108)
            Dim combo As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Left = 12, .Top = 14, .Width = 396}
            For Each item In records
                combo.Items.Add(New BridgeChoice(item))
            Next
            combo.SelectedIndex = 0
            Dim okButton As New Button() With {.Text = "ОК", .DialogResult = DialogResult.OK, .Left = 252, .Top = 62, .Width = 75}
            Dim cancelButton As New Button() With {.Text = "Отмена", .DialogResult = DialogResult.Cancel, .Left = 333, .Top = 62, .Width = 75}
            form.Controls.AddRange(New Control() {combo, okButton, cancelButton})
            form.AcceptButton = okButton
            form.CancelButton = cancelButton
            ' Closing the dialog by any means other than OK counts as cancelling.
            If form.ShowDialog(owner) <> DialogResult.OK Then Return Nothing
            Return DirectCast(combo.SelectedItem, BridgeChoice).Record
        End Using
    End Function

    ''' <summary>
    ''' Groups the record's tagged elements by element name, keeping entity order within each list.
    ''' Entities without structure data are skipped. Requires context.Record to be set.
    ''' </summary>
    Private Shared Sub ReadStructureData(ByVal context As BridgeSectionContext)
        context.StructureData.Clear()
        For Each entity As DwgEntity In context.Record.Entities
            Dim element As StructureElement = Nothing
            If BridgeTaggedEntityIndex.TryReadStructureData(entity, element) Then
                Dim elements As List(Of StructureElement) = Nothing
                If Not context.StructureData.TryGetValue(element.Name, elements) Then
                    elements = New List(Of StructureElement)()
                    context.StructureData.Add(element.Name, elements)
                End If
                elements.Add(element)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Resolves the two surfaces and records problems instead of throwing. Exception messages
    ''' become warnings joined with spaces, and the refresh policy decides which surface keys are
    ''' marked as failed.
    ''' </summary>
    Private Shared Sub ResolveSurfaces(ByVal context As BridgeSectionContext)
        context.FailedSurfaceKeys.Clear()
        Dim settings = BridgeModelSettingsStore.GetSettings(context.Arrangement)
        Dim projectSurfaceName = FuncSurface.getBeamSurfaceReference(context.BridgeId, context.Bridge)
        If projectSurfaceName.Length = 0 Then
            ' Model settings supply the project surface only when the bridge leaves
            ' UseStructureParametersSurface unset.
            If Not context.Bridge.UseStructureParametersSurface.HasValue AndAlso settings IsNot Nothing Then projectSurfaceName = (If(settings.ProjectSurfaceRelativePath, String.Empty)).Trim()
        End If
        Dim earthSurfaceName = (If(context.Bridge.EarthSurfaceName, String.Empty)).Trim()
        If earthSurfaceName.Length = 0 AndAlso settings IsNot Nothing Then earthSurfaceName = (If(settings.EarthSurfaceRelativePath, String.Empty)).Trim()
        Dim warnings As New List(Of String)()
        context.ProjectSurfaceName = projectSurfaceName
        ' Пустая ссылка проектной поверхности может означать умышленную
        ' вторую стратегию «по трассе» — не ошибку рабочего чертежа.
        Dim automaticProjectStrategy = projectSurfaceName.Length > 0 OrElse Not String.IsNullOrWhiteSpace(context.Bridge.AlignmentName)
        Dim projectResolutionDiagnostic As Boolean
        If projectSurfaceName.Length > 0 Then
            Try
                context.ProjectSurface = FuncSurface.requireSurface(context.Arrangement, projectSurfaceName, "Проектная поверхность")
            Catch ex As Exception
                projectResolutionDiagnostic = True
                warnings.Add(ex.Message)
            End Try
        Else
            context.ProjectSurface = FuncAlignment.getSurfaceToAlignment(context.Bridge.AlignmentName)
            ' Without a named surface, the display name is built from the alignment name.
            context.ProjectSurfaceName = "Поверхность трассы " & context.Bridge.AlignmentName
            If context.ProjectSurface Is Nothing Then warnings.Add("Проектная поверхность трассы не найдена.")
        End If
        ' "surface:project" and "surface:earth" are the keys that callers find in
        ' FailedSurfaceKeys.
        If BridgeSectionSurfaceRefreshPolicy.Decide(automaticProjectStrategy, context.ProjectSurface IsNot Nothing, projectResolutionDiagnostic) = BridgeSectionSurfaceResolutionStatus.Failed Then context.FailedSurfaceKeys.Add("surface:project")
        context.EarthSurfaceName = earthSurfaceName
        Dim earthResolutionDiagnostic As Boolean
        If earthSurfaceName.Length > 0 Then
            Try
                context.EarthSurface = FuncSurface.requireSurface(context.Arrangement, earthSurfaceName, "Поверхность земли")
            Catch ex As Exception
                earthResolutionDiagnostic = True
                warnings.Add(ex.Message)
            End Try
        Else
            ' With no earth surface name, Decide below is told that no earth surface is
            ' configured.
            warnings.Add("Поверхность земли не назначена.")
        End If
        If BridgeSectionSurfaceRefreshPolicy.Decide(earthSurfaceName.Length > 0, context.EarthSurface IsNot Nothing, earthResolutionDiagnostic) = BridgeSectionSurfaceResolutionStatus.Failed Then context.FailedSurfaceKeys.Add("surface:earth")
        context.SurfaceWarnings = String.Join(" ", warnings)
    End Sub

    ''' <summary>
    ''' The preset order is: the chainage preset, which has no axis; then support axes by support
    ''' number; then bearing axes by support and span; then fallback bearing axes for the end
    ''' supports.
    ''' </summary>
    Private Shared Sub BuildPresets(ByVal context As BridgeSectionContext)
        context.Presets.Clear()
        context.Presets.Add(New BridgeSectionPreset() With {.Caption = "По пикету"})
        Dim supports As New List(Of BridgeSectionPreset)()

        Dim pillarLines As List(Of StructureElement) = Nothing
        If context.StructureData.TryGetValue(StructureElement.typeObject.axisPillar, pillarLines) Then
            For Each pillarLine In pillarLines
                Dim pillar = pillarLine.getPillar()
                Dim axis = TryCast(pillarLine.DWGEntity, DwgLine)
                ' Only line entities with positive length become presets, so zero-length or
                ' non-line axes are dropped silently.
                If pillar IsNot Nothing AndAlso axis IsNot Nothing AndAlso axis.Length > 0 Then supports.Add(New BridgeSectionPreset() With {.Caption = "Ось опоры №" & pillar.Number.ToString(), .Axis = axis, .SupportNumber = pillar.Number})
            Next
        End If
        context.Presets.AddRange(supports.OrderBy(Function(item) item.SupportNumber))

        Dim bearings As New List(Of BridgeSectionPreset)()
        Dim beamLines As List(Of StructureElement) = Nothing
        If context.StructureData.TryGetValue(StructureElement.typeObject.axisPillarBeams, beamLines) Then
            For Each beamLine In beamLines
                Dim data = beamLine.getAxisBeamsPillar()
                Dim axis = TryCast(beamLine.DWGEntity, DwgLine)
                If data IsNot Nothing AndAlso axis IsNot Nothing AndAlso axis.Length > 0 Then
                    ' A span numbered below its support lies before it. For example, support 3
                    ' with span 2 gives "предыдущая", and support 3 with span 3 gives "следующая".
                    Dim side = If(data.numberProlet < data.numberPillar, "предыдущая", "следующая")
                    bearings.Add(New BridgeSectionPreset() With {.Caption = "Ось опирания балок: опора №" & data.numberPillar.ToString() & ", " & side & " (пролет №" & data.numberProlet.ToString() & ")", .Axis = axis, .SupportNumber = data.numberPillar, .SpanNumber = data.numberProlet, .IsBearingAxis = True})
                End If
            Next
        End If
        context.Presets.AddRange(bearings.OrderBy(Function(item) item.SupportNumber).ThenBy(Function(item) item.SpanNumber))
        ' N spans have N+1 supports; with ProletCount = 4, the last support is number 5 and its
        ' previous span is 4.
        Dim lastSpanNumber = context.Bridge.ProletCount + 1
        ' Для крайних опор при отсутствии оси опирания балок
        ' используется ось самой опоры.
        If context.Bridge.ProletCount > 0 Then
            AddBearingFallback(context, supports, bearings, 1, 1, "следующая")
            AddBearingFallback(context, supports, bearings, lastSpanNumber, context.Bridge.ProletCount, "предыдущая")
        End If
    End Sub

    ''' <summary>
    ''' Adds nothing when a real bearing axis already exists for the support and span pair, or when
    ''' that support has no axis preset. The fallback reuses the support's own axis and is appended
    ''' after the sorted lists.
    ''' </summary>
    Private Shared Sub AddBearingFallback(ByVal context As BridgeSectionContext, ByVal supports As IEnumerable(Of BridgeSectionPreset), ByVal bearings As IEnumerable(Of BridgeSectionPreset), ByVal supportNumber As Integer, ByVal spanNumber As Integer, ByVal side As String)
        If bearings.Any(Function(item) item.SupportNumber = supportNumber AndAlso item.SpanNumber = spanNumber) Then Return
        Dim support = supports.FirstOrDefault(Function(item) item.SupportNumber = supportNumber)
        If support Is Nothing OrElse support.Axis Is Nothing Then Return
        context.Presets.Add(New BridgeSectionPreset() With {.Caption = "Ось опирания балок: опора №" & supportNumber.ToString() & ", " & side & " (пролет №" & spanNumber.ToString() & ", по оси опоры)", .Axis = support.Axis, .SupportNumber = supportNumber, .SpanNumber = spanNumber, .IsBearingAxis = True})
    End Sub

    ''' <summary>
    ''' Combo box item wrapping a record; ToString supplies the visible text.
    ''' </summary>
    Private NotInheritable Class BridgeChoice
        Friend ReadOnly Property Record As BridgeTaggedEntityRecord
        Friend Sub New(ByVal record As BridgeTaggedEntityRecord)
            Me.Record = record
        End Sub
        Public Overrides Function ToString() As String
            ' A blank or null bridge name falls back to the structure id, so every entry shows
            ' some text.
            Dim value = (If(Record.Bridge.NameBridge, String.Empty)).Trim()
            Return If(value.Length = 0, Record.IdStructure, value)
        End Function
    End Class

End Class
