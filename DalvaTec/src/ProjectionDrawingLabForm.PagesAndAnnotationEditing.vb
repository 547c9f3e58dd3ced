' Builds the sheet, style and annotation tab pages, mirrors plan-layer settings into a checklist,
' and runs the lifecycle of an annotation editing workspace. Plan-layer data flows from a
' ProjectionDrawingSettings object into draft collections for hidden keys and category styles, and
' from there into planLayersList while the synchronizing flag is raised. Annotation editing starts
' lazily: BeginAnnotationEditing creates the workspace, properties control and canvas together and
' stores them in shared fields. Apply, cancel and refresh then either close and reopen that trio
' or update it in place. ShowAnnotationCanvas swaps the visible surface between the preview and
' the annotation canvas, carrying the captured viewport across, and source loading waits for the
' form's first Shown event.
Imports System.Drawing.Printing
Imports System.Globalization

Imports Topomatic.ApplicationPlatform
Imports Topomatic.Acax.Export

Partial Friend NotInheritable Class ProjectionDrawingLabForm
    Inherits Form

#Region "Стратегическое редактирование"

    ''' <summary>
    ''' Rebuilds both draft collections from settings and then the list items from the available
    ''' keys. Nothing is touched when settings or session is Nothing, so the drafts keep their
    ''' previous content in that case.
    ''' </summary>
    Private Sub SyncPlanLayerControls(settings As DrawingCore.ProjectionDrawingSettings,
                                      Optional preserveSelection As Boolean = True)
        ' Служебные ключи доступны как основа переопределений, но в пользовательский список попадают только категории,
        ' которые сейчас фактически есть в активном представлении.
        If settings Is Nothing OrElse session Is Nothing Then Return

        ' The selected key is read before Items.Clear, which would lose the selection. With
        ' preserveSelection False it stays Nothing, so no item is reselected.
        Dim selectedKey = If(preserveSelection, SelectedPlanCategoryKey(), Nothing)
        Dim presentation = session.GetPresentationState()
        ' This snapshot is also what UpdateUnavailablePlanLayersLabel compares the drafts against,
        ' so both methods see the same set of available categories.
        availablePlanCategoryKeys = presentation.AvailableCategoryKeys.ToArray()
        draftHiddenPlanCategoryKeys.Clear()
        ' The drafts copy settings wholesale, including keys for categories absent from the
        ' current presentation; those entries are kept and later counted as unavailable rather
        ' than dropped.
        draftHiddenPlanCategoryKeys.UnionWith(settings.HiddenPlanCategoryKeys)
        draftPlanCategoryStyles.Clear()
        For Each style In settings.PlanCategoryStyles
            ' Dictionary.Add throws on a repeated CategoryKey, so settings may hold at most one
            ' style per category; such an exception leaves the method before the list is rebuilt.
            draftPlanCategoryStyles.Add(style.CategoryKey, style)
        Next

        ' The flag stays raised for the whole rebuild and is reset in Finally, even if creating or
        ' adding an item throws.
        synchronizing = True
        planLayersList.BeginUpdate()
        Try
            planLayersList.Items.Clear()
            For Each key In availablePlanCategoryKeys
                Dim item As New ListViewItem(PlanCategoryCaption(key)) With {
                    .Tag = key,
                    .Checked = Not draftHiddenPlanCategoryKeys.Contains(key)
                }
                planLayersList.Items.Add(item)
                ' If the previously selected key is no longer among the available keys, the
                ' rebuilt list has no selection.
                If selectedKey IsNot Nothing AndAlso String.Equals(selectedKey, key, StringComparison.Ordinal) Then
                    item.Selected = True
                    planLayersList.FocusedItem = item
                End If
            Next
        Finally
            planLayersList.EndUpdate()
            synchronizing = False
        End Try

        ' Both follow-up calls run after EndUpdate and after synchronizing has been cleared.
        UpdateUnavailablePlanLayersLabel()
        SyncSelectedPlanCategoryStyleControls()
    End Sub

    ''' <summary>
    ''' Counts draft entries whose keys have no list item. Example: available {a, b}, hidden {b, c,
    ''' d}, styled {a, c} gives "скрыты — 2; оформлены — 1".
    ''' </summary>
    Private Sub UpdateUnavailablePlanLayersLabel()
        ' Редактор хранит отсутствующие override-записи в модели, но список показывает только реальные категории.
        Dim availability As New HashSet(Of String)(availablePlanCategoryKeys, StringComparer.Ordinal)
        Dim hiddenCount = draftHiddenPlanCategoryKeys.Where(Function(key) Not availability.Contains(key)).Count()
        Dim styledCount = draftPlanCategoryStyles.Keys.Where(Function(key) Not availability.Contains(key)).Count()
        unavailablePlanLayersLabel.Text =
            String.Format(CultureInfo.CurrentCulture, "Недоступно: скрыты — {0}; оформлены — {1}", hiddenCount, styledCount)
    End Sub

    ''' <summary>
    ''' Maps a category key to a caption: fixed keys first, then element-kind subkeys through the
    ''' StructureElement.typeObject enum, and otherwise a fallback that still shows the raw key.
    ''' </summary>
    Private Shared Function PlanCategoryCaption(key As String) As String
        Select Case key
            Case "axis/axisBridge" : Return "Ось моста"
            Case "axis/axisPillar" : Return "Оси опор"
            Case "axis/axisPillarBeams" : Return "Оси опирания балок"
            Case "axis/axisPile" : Return "Оси свай"
            Case "axis/axisGrillage" : Return "Оси ростверков"
            Case "deck-kind/lane" : Return "Полосы движения"
            Case "deck-kind/median" : Return "Разделительная полоса"
            Case "deck-kind/safety" : Return "Полосы безопасности"
            Case "deck-kind/sidewalk" : Return "Тротуары"
            Case "deck-kind/curb" : Return "Бордюры"
            Case "deck-kind/custom" : Return "Прочие элементы сооружения"
            Case "element-kind/modelBeam" : Return "Балки"
            Case "element-kind/modelRack" : Return "Стойки"
            Case "element-kind/modelRigel" : Return "Ригели"
            Case "element-kind/modelPile" : Return "Сваи"
            Case Else
                ' Подробные подкатегории элементов сохраняют специализацию по виду конструкции.
                If key.StartsWith("element-kind/", StringComparison.Ordinal) Then
                    ' Parsing is case-sensitive (ignoreCase False), so the suffix must match an
                    ' enum member name or a numeric value exactly.
                    Dim value = key.Substring("element-kind/".Length)
                    Dim kind As StructureElement.typeObject
                    ' IsDefined is needed because TryParse also accepts numeric strings, for
                    ' example "999", that yield values with no declared member.
                    If [Enum].TryParse(Of StructureElement.typeObject)(value, False, kind) AndAlso [Enum].IsDefined(GetType(StructureElement.typeObject), kind) Then
                        Dim caption = StructureElement.GetDescription(kind)
                        ' A description that is empty or equal to the raw suffix counts as no
                        ' description, and the key falls through to the unknown-category caption.
                        If Not String.IsNullOrWhiteSpace(caption) AndAlso
                           Not String.Equals(caption, value, StringComparison.Ordinal) Then
                            Return "Элементы: " & caption
                        End If
                    End If
                End If
                ' Reached for any unmatched key, including element-kind keys that fail to parse or
                ' have no usable description, so the user still sees the raw key.
                Return "Неизвестная категория (" & key & ")"
        End Select
    End Function

    ''' <summary>
    ''' Reuses the annotationTab and annotationPropertiesHost fields instead of creating new
    ''' controls. The properties control itself is placed in the host later by
    ''' BeginAnnotationEditing. The host fills the percent row, and the buttons sit in a fixed
    ''' 42-pixel row below it.
    ''' </summary>
    Private Function BuildAnnotationPage() As TabPage
        annotationTab.BackColor = BridgeModernDialogStyle.CardColor
        annotationTab.Padding = New Padding(4)
        annotationPropertiesHost.Dock = DockStyle.Fill

        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2
        }
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100F))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 42F))
        layout.Controls.Add(annotationPropertiesHost, 0, 0)

        Dim actions As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 1,
            .Margin = Padding.Empty,
            .Padding = New Padding(0, 4, 0, 0)
        }
        ' The 28/22/50 percent columns give the refresh button half of the row width.
        actions.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 28F))
        actions.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 22F))
        actions.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50F))
        actions.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))

        ' The lambdas call ApplyAnnotationDraft and RefreshAnnotationBasis and ignore their
        ' Boolean results.
        Dim applyButton = ActionButton("Применить", Sub()
                                                        ApplyAnnotationDraft()
                                                    End Sub, True, 110)
        Dim cancelButton = ActionButton("Отмена", AddressOf CancelAnnotationDraft, False, 110)
        Dim refreshButton = ActionButton("Обновить основу", Sub()
                                                               RefreshAnnotationBasis()
                                                           End Sub, False, 160)
        applyButton.Dock = DockStyle.Fill
        cancelButton.Dock = DockStyle.Fill
        refreshButton.Dock = DockStyle.Fill
        actions.Controls.Add(applyButton, 0, 0)
        actions.Controls.Add(cancelButton, 1, 0)
        actions.Controls.Add(refreshButton, 2, 0)

        layout.Controls.Add(actions, 0, 1)
        annotationTab.Controls.Add(layout)
        Return annotationTab
    End Function

    ''' <summary>
    ''' Rows are appended one by one. Each spanning control goes into column 0 at the current
    ''' RowCount, spans both columns, and is followed by a RowCount increment and an AutoSize row
    ''' style, so every control gets a new row of its own.
    ''' </summary>
    Private Function BuildLayoutPage() As TabPage
        Dim page As New TabPage("Лист") With {
            .BackColor = BridgeModernDialogStyle.CardColor,
            .Padding = New Padding(8),
            .AutoScroll = True
        }
        Dim layout = EditorTable()

        ' Формат и модульная сетка управляют многолистовым выводом: они задают количество A4-модулей.
        AddEditorRow(layout, "Формат", formatInput)
        AddEditorRow(layout, "Ориентация", orientationInput)
        AddEditorRow(layout, "Модулей A4 по X", moduleColumnsInput)
        AddEditorRow(layout, "Модулей A4 по Y", moduleRowsInput)
        formatSizeLabel.AutoSize = True
        formatSizeLabel.ForeColor = BridgeModernDialogStyle.MutedTextColor
        layout.Controls.Add(formatSizeLabel, 0, layout.RowCount)
        layout.SetColumnSpan(formatSizeLabel, 2)
        layout.RowCount += 1
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        ' Геометрия плана задаётся масштабом и координатами начала в мм, ось Y направлена вниз.
        AddEditorRow(layout, "Масштаб 1:", scaleInput)
        AddEditorRow(layout, "Начало X, мм", originXInput)
        AddEditorRow(layout, "Начало Y вниз, мм", originYInput)

        layout.Controls.Add(hiddenLines, 0, layout.RowCount)
        layout.SetColumnSpan(hiddenLines, 2)
        layout.RowCount += 1
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        layout.Controls.Add(planGeometryHelp, 0, layout.RowCount)
        layout.SetColumnSpan(planGeometryHelp, 2)
        layout.RowCount += 1
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        Dim annotations As New GroupBox() With {
            .Text = "Обозначения плана",
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .Padding = New Padding(10, 7, 8, 8)
        }
        ' The top-down flow with wrapping off stacks the annotation checkboxes in one column, and
        ' the 330-pixel maximum width lets the availability label wrap under them.
        Dim annotationFlow As New FlowLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False
        }
        annotationAvailability.AutoSize = True
        annotationAvailability.MaximumSize = New Size(330, 0)
        annotationAvailability.ForeColor = BridgeModernDialogStyle.MutedTextColor
        annotationAvailability.Padding = New Padding(0, 4, 0, 0)
        annotationFlow.Controls.Add(showBridgeAxis)
        annotationFlow.Controls.Add(showSupportAxes)
        annotationFlow.Controls.Add(showSpanChain)
        annotationFlow.Controls.Add(showAxisLength)
        annotationFlow.Controls.Add(showSupportAxisElevations)
        annotationFlow.Controls.Add(annotationAvailability)
        annotations.Controls.Add(annotationFlow)
        layout.Controls.Add(annotations, 0, layout.RowCount)
        layout.SetColumnSpan(annotations, 2)
        layout.RowCount += 1
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        Dim actions As New FlowLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .WrapContents = True,
            .Padding = New Padding(0, 10, 0, 0)
        }
        actions.Controls.Add(ActionButton("Применить лист", AddressOf ApplyLayout, True, 145))
        actions.Controls.Add(ActionButton("Подобрать размер листа", AddressOf AutoSizeDrawing, False, 190))
        actions.Controls.Add(ActionButton("Вписать масштаб в текущий лист", AddressOf FitDrawing, False, 235))
        ' Fitting the whole sheet acts only on the preview and does not change any settings.
        actions.Controls.Add(ActionButton("Лист целиком", Sub()
                                                            preview.FitSheet()
                                                        End Sub, False, 120))
        layout.Controls.Add(actions, 0, layout.RowCount)
        layout.SetColumnSpan(actions, 2)

        page.Controls.Add(layout)
        ' Runs after all controls are in place, so the format inputs and size label reflect
        ' pageFormatValue on first display.
        SyncFormatControls(pageFormatValue)
        Return page
    End Function

    Private Function BuildStylePage() As TabPage
        Dim page As New TabPage("Оформление") With {
            .BackColor = BridgeModernDialogStyle.CardColor,
            .Padding = New Padding(8)
        }
        Dim style As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .AutoScroll = True
        }
        style.Controls.Add(FieldLabel("Текущий стиль"))
        styleName.AutoSize = True
        styleName.ForeColor = BridgeModernDialogStyle.TextColor
        styleName.Padding = New Padding(0, 2, 0, 12)
        style.Controls.Add(styleName)
        ' Style handling and publishing share this page: the style buttons come first, then a
        ' separate top-down group of document and output actions.
        style.Controls.Add(ActionButton("Редактор стиля и штампа…", AddressOf EditStyle, True, 245))
        style.Controls.Add(ActionButton("Загрузить .ibstyle…", AddressOf LoadStyle, False, 210))
        style.Controls.Add(ActionButton("Сохранить .ibstyle…", AddressOf SaveStyle, False, 210))
        Dim dimensionInfo As New Label() With {
            .AutoSize = True,
            .MaximumSize = New Size(340, 0),
            .Padding = New Padding(0, 18, 0, 0),
            .ForeColor = BridgeModernDialogStyle.MutedTextColor,
            .Text = "Размеры показывают габариты выбранной геометрии в локальной системе моста или опоры."
        }
        style.Controls.Add(dimensionInfo)

        Dim publishActions As New FlowLayoutPanel() With {
            .AutoSize = True,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .Padding = New Padding(0, 22, 0, 0)
        }
        publishActions.Controls.Add(ActionButton("Открыть чертёж…", AddressOf OpenDocument, False, 245))
        ' saveDocumentButton is a form field configured by hand here, and its look comes from
        ' modernStyle.ConfigureButton rather than from ActionButton.
        saveDocumentButton.Text = "Сохранить .ibdrawing…"
        saveDocumentButton.Width = 245
        saveDocumentButton.Height = 34
        saveDocumentButton.Margin = New Padding(0, 0, 8, 5)
        modernStyle.ConfigureButton(saveDocumentButton, False)
        ' Any result of SaveDocument is ignored by this lambda.
        AddHandler saveDocumentButton.Click, Sub() SaveDocument()
        Dim exportSvgButton = ActionButton("Экспорт SVG…", AddressOf ExportSvg, False, 245)
        Dim printButton = ActionButton("Печать 1:1…", AddressOf PrintDrawing, False, 245)
        ' Only the SVG export and print buttons are recorded in publishButtons; the open, save and
        ' sheet-set buttons are not.
        publishButtons.Add(exportSvgButton)
        publishButtons.Add(printButton)
        publishActions.Controls.Add(saveDocumentButton)
        publishActions.Controls.Add(ActionButton("Комплект листов…", AddressOf OpenWorkingDrawingBook, False, 245))
        publishActions.Controls.Add(exportSvgButton)
        publishActions.Controls.Add(printButton)
        style.Controls.Add(publishActions)

        page.Controls.Add(style)
        Return page
    End Function

    ''' <summary>
    ''' Handler for the form's Shown event that creates the model source, subscribes to its events
    ''' and loads the bridges.
    ''' </summary>
    Private Sub InitializeSource(sender As Object, e As EventArgs)
        ' Загрузка мостов происходит после появления формы, поэтому ошибка источника видна пользователю.
        RemoveHandler Shown, AddressOf InitializeSource
        Try
            source = sourceFactory.Invoke()
            ' A Nothing factory result is turned into an exception so it is reported through the
            ' same status path as other failures.
            If source Is Nothing Then Throw New InvalidOperationException("Источник модели не создан.")
            ' The three source handlers are attached before the first ReloadBridges call.
            AddHandler source.Changed, AddressOf SourceChanged
            AddHandler source.UpdateStarted, AddressOf SourceUpdateStarted
            AddHandler source.UpdateFinished, AddressOf SourceUpdateFinished
            ReloadBridges(Nothing)
            styleName.Text = styleValue.Name
            SetStatus("Выберите состав и сформируйте лист.", False)
        Catch ex As Exception
            ' Any failure in this sequence, from the factory through ReloadBridges to reading the
            ' style name, ends up as an error status and does not propagate out of the event
            ' handler.
            SetStatus(ex.Message, True)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' True only when a workspace exists, is not completed, and its draft differs semantically from
    ''' the basis annotations. Without a workspace there is nothing to confirm.
    ''' </summary>
    Friend ReadOnly Property HasAnnotationDraftChanges As Boolean
        ' Проекционная семантика сравнивается отдельно от состояния полей, которое допускает временный ввод
        ' неполного числа. Так переключение списка не вызывает ложного подтверждения.
        Get
            Return annotationWorkspace IsNot Nothing AndAlso
                Not annotationWorkspace.IsCompleted AndAlso
                Not annotationWorkspace.Draft.SemanticallyEquals(annotationWorkspace.Basis.Annotations)
        End Get
    End Property

    ''' <summary>
    ''' Unfinished field input is tracked by the properties control; without a control this is
    ''' False.
    ''' </summary>
    Private ReadOnly Property HasPendingAnnotationFields As Boolean
        Get
            Return annotationProperties IsNot Nothing AndAlso annotationProperties.HasPendingAnnotationInput
        End Get
    End Property

    ''' <summary>
    ''' Returns True at once while a live, uncompleted workspace exists. Otherwise it builds
    ''' workspace, preview candidate, properties control and canvas in that order, because each
    ''' constructor takes the previous object. Handlers are attached before the objects are
    ''' published to the fields and the hosts.
    ''' </summary>
    Friend Function BeginAnnotationEditing() As Boolean
        If annotationWorkspace IsNot Nothing AndAlso Not annotationWorkspace.IsCompleted Then Return True

        Dim workspace As ProjectionAnnotationWorkspace = Nothing
        Dim properties As ProjectionAnnotationPropertiesControl = Nothing
        Dim canvas As ProjectionAnnotationEditorCanvas = Nothing
        Try
            Dim hostBridge As New LabAnnotationWorkspaceHost(Me)
            workspace = New ProjectionAnnotationWorkspace(hostBridge)
            workspace.BuildPreviewCandidate()
            properties = New ProjectionAnnotationPropertiesControl(workspace, modernStyle, ProjectionAnnotationPropertiesLayoutMode.LabCompact)
            ' Snap modes are copied from the palette when the properties control is created.
            properties.ActiveSnapModes = AnnotationToolPalette.SelectedSnapModes
            canvas = New ProjectionAnnotationEditorCanvas(properties)
            AddHandler properties.CanvasInvalidated, AddressOf AnnotationCanvasInvalidated
            AddHandler properties.PendingAnnotationInputChanged, AddressOf AnnotationPendingInputChanged
            AddHandler properties.ProjectionPickCancelled, AddressOf AnnotationProjectionPickCancelled
            AddHandler properties.StatusChanged, AddressOf AnnotationStatusChanged

            ' The fields are assigned before ShowAnnotationCanvas runs, so that call finds
            ' annotationCanvas set and does not call back into BeginAnnotationEditing.
            annotationWorkspace = workspace
            annotationProperties = properties
            annotationCanvas = canvas
            annotationPropertiesHost.Controls.Add(properties)
            canvasHost.Controls.Add(canvas)
            UpdateAnnotationPreview()
            UpdateAnnotationBasisControls()
            ShowAnnotationCanvas(ReferenceEquals(tabs.SelectedTab, annotationTab))
            Return True
        Catch ex As Exception
            ' Cleanup receives whatever was created so far; any of the three objects may still be
            ' Nothing, depending on where the failure happened.
            CleanupAnnotationWorkspace(workspace, properties, canvas, True)
            TrySetStatus(ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False on unfinished field input, a missing workspace, an exception from ApplyDraft,
    ''' or ApplyDraft returning False. It returns True otherwise.
    ''' </summary>
    Friend Function ApplyAnnotationDraft() As Boolean
        ' Черновик применяется через workspace, но состояние вкладки не должно расходиться с его состоянием:
        ' незавершённый ввод является отказом, а успешное завершение объявляет модель снова актуальной.
        If RejectPendingAnnotationInput() Then Return False
        Dim workspace = annotationWorkspace
        If workspace Is Nothing Then Return False
        Dim applied As Boolean
        Try
            applied = workspace.ApplyDraft()
        Catch ex As Exception
            ' Each recovery step has its own Try, so a failure while refreshing controls still
            ' lets the status be set, and no exception reaches the caller.
            Try
                UpdateAnnotationPreview()
                UpdateAnnotationBasisControls()
            Catch
            End Try
            Try
                SetStatus(ex.Message, True)
            Catch
            End Try
            Return False
        End Try

        If Not applied Then Return False
        If workspace.IsCompleted Then
            ' The visibility of the tab is captured before the workspace is closed.
            Dim keepEditingVisible = ReferenceEquals(tabs.SelectedTab, annotationTab)
            Try
                ' Successful apply is a checkpoint, not a new live draft: the completed workspace is closed
                ' and a fresh one is opened only while the annotation tab stays visible.
                CloseAnnotationWorkspace(True)
            Catch
            End Try
            ' BeginAnnotationEditing short-circuits only for an uncompleted workspace, so a
            ' completed one is always followed by a freshly built workspace here.
            If keepEditingVisible Then
                Try
                    BeginAnnotationEditing()
                Catch
                End Try
            End If
        Else
            ' The workspace is still live after the apply, so only the basis controls need
            ' refreshing.
            Try
                UpdateAnnotationBasisControls()
            Catch
            End Try
        End If
        Try
            SetStatus("Аннотации применены.", False)
        Catch
        End Try
        ' True once ApplyDraft has reported success, even if a later refresh, reopen or status
        ' step failed silently.
        Return True
    End Function

    ''' <summary>
    ''' Discards the draft by closing the workspace and, if the annotation tab was showing, opening
    ''' a new one. Unlike apply, exceptions here are not caught.
    ''' </summary>
    Friend Sub CancelAnnotationDraft()
        Dim wasVisible = ReferenceEquals(tabs.SelectedTab, annotationTab)
        CloseAnnotationWorkspace(True)
        If wasVisible Then BeginAnnotationEditing()
        SetStatus("Изменения аннотаций отменены.", False)
    End Sub

    ''' <summary>
    ''' With a workspace, returns the result of RefreshBasis. Preview and basis controls are updated
    ''' on both success and failure, and the success status appears only when the basis actually
    ''' changed.
    ''' </summary>
    Friend Function RefreshAnnotationBasis() As Boolean
        If RejectPendingAnnotationInput() Then Return False
        If annotationWorkspace Is Nothing Then Return RefreshAnnotationBasisWithoutWorkspace()

        Try
            Dim refreshed = annotationWorkspace.RefreshBasis()
            UpdateAnnotationPreview()
            UpdateAnnotationBasisControls()
            If refreshed Then SetStatus("Основа аннотаций обновлена.", False)
            Return refreshed
        Catch ex As Exception
            UpdateAnnotationPreview()
            UpdateAnnotationBasisControls()
            SetStatus(ex.Message, True)
            Return False
        End Try
    End Function

    Private Function RefreshAnnotationBasisWithoutWorkspace() As Boolean
        ' Команда может быть нажата до ленивого старта видимого workspace. Такое действие должно сразу
        ' собрать актуальную основу и затем открыть рабочий модуль с этой новой основой, а не требовать повторить
        ' нажатие после появления вкладки.
        If session Is Nothing OrElse sourceUpdating OrElse pendingSelection OrElse pendingSettings Then Return False

        Try
            RefreshSourceCore()
            ' On the annotation tab a failed start returns False; any error has already been
            ' reported by BeginAnnotationEditing.
            If ReferenceEquals(tabs.SelectedTab, annotationTab) AndAlso Not BeginAnnotationEditing() Then
                ShowCommittedPreviewIfNoWorkspace()
                Return False
            End If
            ' ShowCommittedPreviewIfNoWorkspace runs on every exit path, including after a failed
            ' start and after an exception.
            ShowCommittedPreviewIfNoWorkspace()
            TrySetStatus("Основа аннотаций обновлена.", False)
            Return True
        Catch ex As Exception
            ' Recovery marks the source as changed, clears the views editor's source frame and
            ' updates the publish state. Each step is guarded separately, so one failure does not
            ' skip the others or the error status.
            If session IsNot Nothing Then
                Try
                    session.MarkSourceChanged()
                Catch
                End Try
            End If
            Try
                viewsEditor.SetSourceFrame(Nothing)
            Catch
            End Try
            Try
                UpdatePublishState()
            Catch
            End Try
            TrySetStatus(ex.Message, True)
            ShowCommittedPreviewIfNoWorkspace()
            Return False
        End Try
    End Function

    Friend Sub ShowAnnotationCanvas(show As Boolean)
        ' Showing starts editing on demand. If that start fails, the method returns before
        ' touching any surface, and the preview stays as it was.
        If show AndAlso annotationCanvas Is Nothing AndAlso Not BeginAnnotationEditing() Then Return
        Dim viewport As ProjectionCanvasViewport = Nothing
        Try
            ' The viewport is taken from whichever surface is visible, the canvas first. A capture
            ' failure only means the camera is not carried over.
            If annotationCanvas IsNot Nothing AndAlso annotationCanvas.Visible Then
                viewport = annotationCanvas.CaptureViewport()
            ElseIf preview.Visible Then
                viewport = preview.CaptureViewport()
            End If
        Catch
            viewport = Nothing
        End Try
        ' Gestures on both surfaces and any pending projection pick are cancelled before the swap.
        preview.CancelInteraction()
        If annotationCanvas IsNot Nothing Then annotationCanvas.CancelInteraction()
        If annotationProperties IsNot Nothing Then annotationProperties.CancelProjectionPick()
        If show AndAlso annotationCanvas IsNot Nothing Then
            ' Видимый вид передаёт свою камеру рабочему модулю, чтобы переключение вкладок не сбивало масштаб.
            preview.Visible = False
            preview.Enabled = False
            annotationCanvas.Visible = True
            annotationCanvas.Enabled = True
            annotationCanvas.BringToFront()
            If viewport IsNot Nothing Then annotationCanvas.RestoreViewport(viewport)
            annotationCanvas.Focus()
        Else
            ' The hiding path disables the canvas and hands the captured viewport to the preview,
            ' so leaving the annotation tab keeps the same view scale.
            If annotationCanvas IsNot Nothing Then
                annotationCanvas.Visible = False
                annotationCanvas.Enabled = False
            End If
            preview.Visible = True
            preview.Enabled = True
            preview.BringToFront()
            If viewport IsNot Nothing Then preview.RestoreViewport(viewport)
        End If
    End Sub

    ''' <summary>
    ''' The surface is swapped first, and then the palette state is updated for the newly selected
    ''' tab.
    ''' </summary>
    Private Sub SelectedEditorTabChanged(sender As Object, e As EventArgs)
        ShowAnnotationCanvas(ReferenceEquals(tabs.SelectedTab, annotationTab))
        UpdateAnnotationPaletteState()
    End Sub

End Class
