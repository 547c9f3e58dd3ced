' Hosts an editor for the annotations of one page of a working-drawing book session. The
' constructor builds a chain of objects: a book annotation host over the session and page, a
' workspace over that host, a properties control over the workspace, and a tool palette and
' preview canvas that both work with that control. Nearly every member, including the whole
' IProjectionAnnotationCanvasHost implementation, forwards to the properties control unchanged.
' Events raised by the control come back here to repaint the canvas, refresh the palette buttons
' and update the status label. The footer buttons and the undo/redo keys first ask the control,
' through TryAllowEditorStateReplacement, whether the editor state may be replaced, and only then
' apply, refresh, undo or redo.
Imports System.Drawing
Imports System.Windows.Forms
Imports DalvaTec.DrawingCore

Partial Friend NotInheritable Class ProjectionAnnotationEditorDialog
    Implements IProjectionAnnotationCanvasHost

    ''' <summary>
    ''' One style instance is shared by the form, the properties control, the cards, the header and
    ''' every footer button, so they all look the same.
    ''' </summary>
    Private ReadOnly modernStyle As New BridgeModernDialogStyle()
    Private ReadOnly book As WorkingDrawingBookSession
    Private ReadOnly pageId As String
    ''' <summary>
    ''' Translates between the native working-drawing types and the workspace types; NativeState and
    ''' NativeCandidate below both go through it.
    ''' </summary>
    Private ReadOnly bookHost As WorkingDrawingBookAnnotationHost
    ''' <summary>
    ''' Owns the basis and the undo/redo stacks. It must be created after bookHost and before the
    ''' properties control, because each takes the one before it.
    ''' </summary>
    Private ReadOnly workspace As ProjectionAnnotationWorkspace

    ''' <summary>
    ''' A null book throws ArgumentNullException; a null, empty or whitespace-only page id throws
    ''' ArgumentException. No other state is touched before these checks.
    ''' </summary>
    Friend Sub New(book As WorkingDrawingBookSession, pageId As String)
        If book Is Nothing Then
            Throw New ArgumentNullException(NameOf(book))
        End If
        If String.IsNullOrWhiteSpace(pageId) Then
            Throw New ArgumentException("Не указан лист.", NameOf(pageId))
        End If

        Me.book = book
        Me.pageId = pageId
        bookHost = New WorkingDrawingBookAnnotationHost(book, pageId)
        workspace = New ProjectionAnnotationWorkspace(bookHost)
        ' BookWide layout mode with the shared style. Everything after this depends on
        ' propertiesControl, so it must be created first.
        propertiesControl = New ProjectionAnnotationPropertiesControl(
            workspace,
            modernStyle,
            ProjectionAnnotationPropertiesLayoutMode.BookWide)
        ' Clicks on palette commands route to BeginAnnotationPaletteCommand and snap toggles route
        ' to AnnotationSnapModesChanged. The control's snap modes are then seeded from the
        ' palette, so both agree before the first pick.
        AnnotationToolPalette = New ProjectionAnnotationToolPalette(
            AddressOf BeginAnnotationPaletteCommand,
            AddressOf AnnotationSnapModesChanged)
        propertiesControl.ActiveSnapModes = AnnotationToolPalette.SelectedSnapModes
        ' Both canvas invalidation and changes to pending input go to the same handler: repaint,
        ' refresh the palette, then re-raise CanvasInvalidated.
        AddHandler propertiesControl.CanvasInvalidated, AddressOf PropertiesCanvasInvalidated
        AddHandler propertiesControl.PendingAnnotationInputChanged,
            AddressOf PropertiesCanvasInvalidated
        AddHandler propertiesControl.ProjectionPickCancelled,
            AddressOf PropertiesProjectionPickCancelled
        AddHandler propertiesControl.StatusChanged, AddressOf PropertiesStatusChanged
        ' The canvas takes the properties control, so it can only be built once the control exists
        ' and its handlers are attached.
        preview = New ProjectionAnnotationEditorCanvas(propertiesControl)
        Text = "Аннотации листа"
        modernStyle.ConfigureForm(Me, New Size(1280, 820), New Size(1120, 720))
        StartPosition = FormStartPosition.CenterParent
        ' With KeyPreview on, form-level key events run before the focused child control gets
        ' them.
        KeyPreview = True

        ' Adds the palette, the canvas, the properties control and the status label to layouts, so
        ' all of them must already exist.
        BuildInterface()

        ' If the first preview build fails, the dialog still opens: the exception text is shown as
        ' an error status. The palette state is refreshed either way.
        Try
            BuildPreviewCandidate()
        Catch ex As Exception
            SetStatus(ex.Message, True)
        End Try
        UpdateAnnotationPaletteState()
    End Sub

    ''' <summary>
    ''' Returns the properties control's current working document, not the applied one.
    ''' </summary>
    Friend ReadOnly Property Draft() As ProjectionAnnotationDocument
        Get
            Return propertiesControl.Draft
        End Get
    End Property

    ''' <summary>
    ''' Worked out again on every read from the workspace's current basis, so it follows
    ''' RefreshBasis.
    ''' </summary>
    Private ReadOnly Property editorState() As WorkingDrawingAnnotationEditorState
        Get
            Return bookHost.NativeState(workspace.Basis)
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when the control has no candidate. Otherwise it converts the existing
    ''' candidate to the native type without rebuilding it, unlike BuildPreviewCandidate.
    ''' </summary>
    Friend ReadOnly Property PreviewCandidate() As WorkingDrawingAnnotationCandidate
        Get
            Return If(propertiesControl.PreviewCandidate Is Nothing,
                      Nothing,
                      bookHost.NativeCandidate(propertiesControl.PreviewCandidate))
        End Get
    End Property

    ''' <summary>
    ''' These are the workspace's live stacks, so a push or pop through either property changes the
    ''' workspace history itself.
    ''' </summary>
    Private ReadOnly Property undoValues() As Stack(Of ProjectionAnnotationDocument)
        Get
            Return workspace.UndoValues
        End Get
    End Property

    Private ReadOnly Property redoValues() As Stack(Of ProjectionAnnotationDocument)
        Get
            Return workspace.RedoValues
        End Get
    End Property

    ''' <summary>
    ''' These accessors expose the properties control's input controls under dialog-level names. The
    ''' Friend ones can be reached from elsewhere in the assembly; the Private ones only from here.
    ''' </summary>
    Private ReadOnly Property annotationList() As ListBox
        Get
            Return propertiesControl.annotationList
        End Get
    End Property

    Private ReadOnly Property kindInput() As ComboBox
        Get
            Return propertiesControl.kindInput
        End Get
    End Property

    Private ReadOnly Property viewInput() As ComboBox
        Get
            Return propertiesControl.viewInput
        End Get
    End Property

    Private ReadOnly Property axisInput() As ComboBox
        Get
            Return propertiesControl.axisInput
        End Get
    End Property

    Friend ReadOnly Property SnapModeInput() As ComboBox
        Get
            Return propertiesControl.SnapModeInput
        End Get
    End Property

    Private ReadOnly Property firstReferenceInput() As ComboBox
        Get
            Return propertiesControl.firstReferenceInput
        End Get
    End Property

    Private ReadOnly Property firstExtremumInput() As ComboBox
        Get
            Return propertiesControl.firstExtremumInput
        End Get
    End Property

    Private ReadOnly Property secondReferenceInput() As ComboBox
        Get
            Return propertiesControl.secondReferenceInput
        End Get
    End Property

    Private ReadOnly Property secondExtremumInput() As ComboBox
        Get
            Return propertiesControl.secondExtremumInput
        End Get
    End Property

    Private ReadOnly Property offsetXInput() As NumericUpDown
        Get
            Return propertiesControl.offsetXInput
        End Get
    End Property

    Private ReadOnly Property offsetYInput() As NumericUpDown
        Get
            Return propertiesControl.offsetYInput
        End Get
    End Property

    Private ReadOnly Property automaticDimensionsInput() As CheckBox
        Get
            Return propertiesControl.automaticDimensionsInput
        End Get
    End Property

    Friend ReadOnly Property TextModeInput() As ComboBox
        Get
            Return propertiesControl.TextModeInput
        End Get
    End Property

    Friend ReadOnly Property AnnotationTextInput() As TextBox
        Get
            Return propertiesControl.AnnotationTextInput
        End Get
    End Property

    Friend ReadOnly Property LevelDatumModeInput() As ComboBox
        Get
            Return propertiesControl.LevelDatumModeInput
        End Get
    End Property

    Friend ReadOnly Property LevelDatumElevationInput() As NumericUpDown
        Get
            Return propertiesControl.LevelDatumElevationInput
        End Get
    End Property

    ''' <summary>
    ''' Raised by PropertiesCanvasInvalidated, after the dialog has already repainted the preview
    ''' and refreshed the palette.
    ''' </summary>
    Friend Event CanvasInvalidated As EventHandler Implements IProjectionAnnotationCanvasHost.CanvasInvalidated

    ''' <summary>
    ''' From here on, the host-interface members pass straight through to the properties control;
    ''' the dialog adds no state and no checks of its own.
    ''' </summary>
    Friend ReadOnly Property PickStage() As ProjectionElementPickStage _
        Implements IProjectionAnnotationCanvasHost.PickStage
        Get
            Return propertiesControl.PickStage
        End Get
    End Property

    Friend ReadOnly Property SelectedAnnotationViewId() As String _
        Implements IProjectionAnnotationCanvasHost.SelectedAnnotationViewId
        Get
            Return propertiesControl.SelectedAnnotationViewId
        End Get
    End Property

    Friend ReadOnly Property AnnotationViewSwitchVisible() As Boolean _
        Implements IProjectionAnnotationCanvasHost.AnnotationViewSwitchVisible
        Get
            Return propertiesControl.AnnotationViewSwitchVisible
        End Get
    End Property

    Friend Function CanActivateAnnotationView(viewId As String) As Boolean _
        Implements IProjectionAnnotationCanvasHost.CanActivateAnnotationView
        Return propertiesControl.CanActivateAnnotationView(viewId)
    End Function

    Friend Function TryActivateAnnotationView(viewId As String) As Boolean _
        Implements IProjectionAnnotationCanvasHost.TryActivateAnnotationView
        Return propertiesControl.TryActivateAnnotationView(viewId)
    End Function

    Friend ReadOnly Property FirstProjectionPickCandidate() As ProjectionPickCandidate _
        Implements IProjectionAnnotationCanvasHost.FirstProjectionPickCandidate
        Get
            Return propertiesControl.FirstProjectionPickCandidate
        End Get
    End Property

    Friend ReadOnly Property LeaderPickAnchor() As ProjectionLeaderPickAnchor _
        Implements IProjectionAnnotationCanvasHost.LeaderPickAnchor
        Get
            Return propertiesControl.LeaderPickAnchor
        End Get
    End Property

    Friend Property CurrentAnnotationId() As String _
        Implements IProjectionAnnotationCanvasHost.CurrentAnnotationId
        Get
            Return propertiesControl.CurrentAnnotationId
        End Get
        Set(value As String)
            propertiesControl.CurrentAnnotationId = value
        End Set
    End Property

    ''' <summary>
    ''' expectedResult is the build result the caller believes is current, and the control checks
    ''' against it. On success the ByRef grip is filled by the control.
    ''' </summary>
    Friend Function TryGetAnnotationAnchorGrip(
            expectedResult As ProjectionSheetBuildResult,
            ByRef grip As ProjectionAnnotationAnchorGrip) As Boolean _
        Implements IProjectionAnnotationCanvasHost.TryGetAnnotationAnchorGrip
        Return propertiesControl.TryGetAnnotationAnchorGrip(expectedResult, grip)
    End Function

    Friend Function TryBeginAnnotationAnchorGrip(
            grip As ProjectionAnnotationAnchorGrip,
            expectedResult As ProjectionSheetBuildResult) As Boolean _
        Implements IProjectionAnnotationCanvasHost.TryBeginAnnotationAnchorGrip
        Return propertiesControl.TryBeginAnnotationAnchorGrip(grip, expectedResult)
    End Function

    Friend Function TryGetAnnotationAnchorRepickGuide(
            candidatePaperPoint As PaperPoint2,
            ByRef guide As ProjectionAnnotationAnchorRepickGuide) As Boolean _
        Implements IProjectionAnnotationCanvasHost.TryGetAnnotationAnchorRepickGuide
        Return propertiesControl.TryGetAnnotationAnchorRepickGuide(candidatePaperPoint, guide)
    End Function

    Friend Function TryBeginAnnotationDrag(
            annotationId As String,
            expectedResult As ProjectionSheetBuildResult) As Boolean _
        Implements IProjectionAnnotationCanvasHost.TryBeginAnnotationDrag
        Return propertiesControl.TryBeginAnnotationDrag(annotationId, expectedResult)
    End Function

    Friend Function TryBeginDimensionDrag(
            dimensionKey As String,
            expectedResult As ProjectionSheetBuildResult) As Boolean _
        Implements IProjectionAnnotationCanvasHost.TryBeginDimensionDrag
        Return propertiesControl.TryBeginDimensionDrag(dimensionKey, expectedResult)
    End Function

    Friend Sub EndDimensionDrag(
            dimensionKey As String,
            expectedResult As ProjectionSheetBuildResult) _
        Implements IProjectionAnnotationCanvasHost.EndDimensionDrag
        propertiesControl.EndDimensionDrag(dimensionKey, expectedResult)
    End Sub

    ''' <summary>
    ''' Returns whatever string the properties control returns. The other Set* methods below behave
    ''' the same way.
    ''' </summary>
    Friend Function SetLinearDimension(
            annotationId As String,
            view As ProjectionKind,
            axis As SemanticAxis,
            firstReference As SourceElementReference,
            firstExtremum As SemanticExtremum,
            secondReference As SourceElementReference,
            secondExtremum As SemanticExtremum,
            offset As PaperPoint2,
            textOverride As String) As String
        Return propertiesControl.SetLinearDimension(
            annotationId,
            view,
            axis,
            firstReference,
            firstExtremum,
            secondReference,
            secondExtremum,
            offset,
            textOverride)
    End Function

    Friend Function SetLeader(
            annotationId As String,
            view As ProjectionKind,
            reference As SourceElementReference,
            axis As SemanticAxis,
            extremum As SemanticExtremum,
            offset As PaperPoint2,
            text As String) As String
        Return propertiesControl.SetLeader(annotationId, view, reference, axis, extremum, offset, text)
    End Function

    Friend Function SetLevelMark(
            annotationId As String,
            view As ProjectionKind,
            reference As SourceElementReference,
            witness As ProjectionAnchorWitness,
            offset As PaperPoint2,
            datumMode As ProjectionLevelDatumMode,
            datumElevationMetres As Double) As String
        Return propertiesControl.SetLevelMark(
            annotationId,
            view,
            reference,
            witness,
            offset,
            datumMode,
            datumElevationMetres)
    End Function

    Friend Function SetFreeText(annotationId As String, text As String, paperTopLeft As PaperPoint2) As String
        Return propertiesControl.SetFreeText(annotationId, text, paperTopLeft)
    End Function

    Friend Function DeleteAnnotation(annotationId As String) As Boolean
        Return propertiesControl.DeleteAnnotation(annotationId)
    End Function

    Friend Sub SetAutomaticDimensions(value As Boolean)
        propertiesControl.SetAutomaticDimensions(value)
    End Sub

    ''' <summary>
    ''' Unlike the keyboard path in ProcessCmdKey, these calls do not cancel a drag and do not ask
    ''' TryAllowEditorStateReplacement first.
    ''' </summary>
    Friend Function UndoDraft() As Boolean
        Return propertiesControl.UndoDraft()
    End Function

    Friend Function RedoDraft() As Boolean
        Return propertiesControl.RedoDraft()
    End Function

    Friend Function ApplySelectedFields() As Boolean
        Return propertiesControl.ApplySelectedFields()
    End Function

    ''' <summary>
    ''' Rebuilds the candidate through the control, then converts it to the native type. It can
    ''' throw, which is why the constructor wraps its call.
    ''' </summary>
    Friend Function BuildPreviewCandidate() As WorkingDrawingAnnotationCandidate
        Dim candidate As IProjectionAnnotationWorkspaceCandidate = propertiesControl.BuildPreviewCandidate()
        Return bookHost.NativeCandidate(candidate)
    End Function

    ''' <summary>
    ''' If ApplyDraft returns False, this returns False without changing the status. If ApplyDraft
    ''' throws, any pending pick is cancelled, the preview is repainted and the message is shown as
    ''' an error; returning False keeps the dialog open in ApplyAndClose.
    ''' </summary>
    Friend Function TryApplyDraft() As Boolean
        Try
            If Not workspace.ApplyDraft() Then
                Return False
            End If
            SetStatus("Аннотации применены.", False)
            Return True
        Catch ex As Exception
            propertiesControl.CancelProjectionPick()
            preview.Invalidate()
            SetStatus(ex.Message, True)
            Return False
        End Try
    End Function

    Friend Sub CancelDraft()
        propertiesControl.CancelDraft()
    End Sub

    ''' <summary>
    ''' The pick is cancelled before the Try, so it stays cancelled whether the refresh succeeds,
    ''' reports False or throws. Each of those outcomes sets its own status message.
    ''' </summary>
    Friend Function RefreshBasis() As Boolean
        propertiesControl.CancelProjectionPick()
        Try
            If Not workspace.RefreshBasis() Then
                SetStatus("Лист изменён. Закройте редактор и откройте его снова.", True)
                Return False
            End If
            SetStatus("Основа листа обновлена; локальные правки сохранены.", False)
            Return True
        Catch ex As Exception
            SetStatus(ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same forwarding as TryApplyCanvasOffset, but the control's result is discarded.
    ''' </summary>
    Friend Sub ApplyCanvasOffset(annotationId As String, delta As PaperPoint2)
        propertiesControl.ApplyCanvasOffset(annotationId, delta)
    End Sub

    Friend Function TryApplyCanvasOffset(annotationId As String, delta As PaperPoint2) As Boolean _
        Implements IProjectionAnnotationCanvasHost.TryApplyCanvasOffset
        Return propertiesControl.TryApplyCanvasOffset(annotationId, delta)
    End Function

    Friend Function TryApplyDimensionOffset(dimensionKey As String, delta As PaperPoint2) As Boolean _
        Implements IProjectionAnnotationCanvasHost.TryApplyDimensionOffset
        Return propertiesControl.TryApplyDimensionOffset(dimensionKey, delta)
    End Function

    ''' <summary>
    ''' tolerancePaperMm and bypass are passed through untouched; the control alone decides how they
    ''' shape the plan.
    ''' </summary>
    Friend Function PlanCanvasOffset(
            annotationId As String,
            rawDelta As PaperPoint2,
            tolerancePaperMm As Double,
            bypass As Boolean) As ProjectionAnnotationCanvasOffsetPlan _
        Implements IProjectionAnnotationCanvasHost.PlanCanvasOffset
        Return propertiesControl.PlanCanvasOffset(annotationId, rawDelta, tolerancePaperMm, bypass)
    End Function

    Friend Function PlanDimensionOffset(
            dimensionKey As String,
            rawDelta As PaperPoint2,
            tolerancePaperMm As Double,
            bypass As Boolean) As ProjectionAnnotationCanvasOffsetPlan _
        Implements IProjectionAnnotationCanvasHost.PlanDimensionOffset
        Return propertiesControl.PlanDimensionOffset(dimensionKey, rawDelta, tolerancePaperMm, bypass)
    End Function

    Friend Sub ReportCanvasError(message As String) _
        Implements IProjectionAnnotationCanvasHost.ReportCanvasError
        propertiesControl.ReportCanvasError(message)
    End Sub

    Friend Function CurrentPreviewResult() As ProjectionSheetBuildResult _
        Implements IProjectionAnnotationCanvasHost.CurrentPreviewResult
        Return propertiesControl.CurrentPreviewResult()
    End Function

    Friend Function CurrentPreviewDocument() As SheetDocument _
        Implements IProjectionAnnotationCanvasHost.CurrentPreviewDocument
        Return propertiesControl.CurrentPreviewDocument()
    End Function

    ''' <summary>
    ''' Each Begin* call starts a pick mode on the control and returns the control's answer on
    ''' whether it started.
    ''' </summary>
    Friend Function BeginDimensionPick() As Boolean
        Return propertiesControl.BeginDimensionPick()
    End Function

    Friend Function BeginExactDimensionPick() As Boolean
        Return propertiesControl.BeginExactDimensionPick()
    End Function

    Friend Function BeginExactLeaderPick() As Boolean
        Return propertiesControl.BeginExactLeaderPick()
    End Function

    Friend Function BeginExactLevelMarkPick() As Boolean
        Return propertiesControl.BeginExactLevelMarkPick()
    End Function

    Friend Function BeginFreeTextPick() As Boolean
        Return propertiesControl.BeginFreeTextPick()
    End Function

    Friend Function BeginExactDimensionTerminalPick(terminal As ProjectionDimensionTerminal) As Boolean
        Return propertiesControl.BeginExactDimensionTerminalPick(terminal)
    End Function

    Friend Function BeginExactLeaderAnchorPick() As Boolean
        Return propertiesControl.BeginExactLeaderAnchorPick()
    End Function

    Friend Function ConvertSelectedAnnotationToSemantic() As Boolean
        Return propertiesControl.ConvertSelectedAnnotationToSemantic()
    End Function

    ''' <summary>
    ''' Returns the candidates that the control finds within tolerancePaperMm of the given paper
    ''' point.
    ''' </summary>
    Friend Function HitTestProjection(
            paperPoint As PaperPoint2,
            tolerancePaperMm As Double) As IReadOnlyList(Of ProjectionPickCandidate) _
        Implements IProjectionAnnotationCanvasHost.HitTestProjection
        Return propertiesControl.HitTestProjection(paperPoint, tolerancePaperMm)
    End Function

    Friend Function AcceptProjectionPick(candidate As ProjectionPickCandidate) As Boolean _
        Implements IProjectionAnnotationCanvasHost.AcceptProjectionPick
        Return propertiesControl.AcceptProjectionPick(candidate)
    End Function

    Friend Function AcceptDimensionPlacementPoint(paperPoint As PaperPoint2) As Boolean _
        Implements IProjectionAnnotationCanvasHost.AcceptDimensionPlacementPoint
        Return propertiesControl.AcceptDimensionPlacementPoint(paperPoint)
    End Function

    Friend Function AcceptLevelPlacementPoint(paperPoint As PaperPoint2) As Boolean _
        Implements IProjectionAnnotationCanvasHost.AcceptLevelPlacementPoint
        Return propertiesControl.AcceptLevelPlacementPoint(paperPoint)
    End Function

    Friend Function CreateDimensionPlacementInk(
            inkRenderer As ProjectionSheetRenderer,
            paperPoint As PaperPoint2) As SheetDocument _
        Implements IProjectionAnnotationCanvasHost.CreateDimensionPlacementInk
        Return propertiesControl.CreateDimensionPlacementInk(inkRenderer, paperPoint)
    End Function

    Friend Function CreateLevelPlacementInk(
            inkRenderer As ProjectionSheetRenderer,
            paperPoint As PaperPoint2) As SheetDocument _
        Implements IProjectionAnnotationCanvasHost.CreateLevelPlacementInk
        Return propertiesControl.CreateLevelPlacementInk(inkRenderer, paperPoint)
    End Function

    Friend Function AcceptLeaderTextPoint(paperPoint As PaperPoint2) As Boolean _
        Implements IProjectionAnnotationCanvasHost.AcceptLeaderTextPoint
        Return propertiesControl.AcceptLeaderTextPoint(paperPoint)
    End Function

    Friend Function AcceptFreeTextPoint(paperTopLeft As PaperPoint2) As Boolean _
        Implements IProjectionAnnotationCanvasHost.AcceptFreeTextPoint
        Return propertiesControl.AcceptFreeTextPoint(paperTopLeft)
    End Function

    Friend Sub CancelProjectionPick() _
        Implements IProjectionAnnotationCanvasHost.CancelProjectionPick
        propertiesControl.CancelProjectionPick()
    End Sub

    Friend Function ProjectionPickIsCurrent() As Boolean _
        Implements IProjectionAnnotationCanvasHost.ProjectionPickIsCurrent
        Return propertiesControl.ProjectionPickIsCurrent()
    End Function

    Friend Function ProjectionPickCaption(candidate As ProjectionPickCandidate) As String _
        Implements IProjectionAnnotationCanvasHost.ProjectionPickCaption
        Return propertiesControl.ProjectionPickCaption(candidate)
    End Function

    ''' <summary>
    ''' The body has two columns: the properties control at a fixed 570 px on the left, and the
    ''' preview card taking the rest. Inside the card, the palette sits in a fixed 34 px row above a
    ''' canvas that fills the remaining height.
    ''' </summary>
    Private Sub BuildInterface()
        Dim previewCard As Panel = modernStyle.CreateCard(8)
        Dim previewLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2
        }
        previewLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        previewLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        previewLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        previewLayout.Controls.Add(AnnotationToolPalette, 0, 0)
        previewLayout.Controls.Add(preview, 0, 1)
        previewCard.Controls.Add(previewLayout)

        Dim body As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Padding = New Padding(16),
            .BackColor = BridgeModernDialogStyle.CanvasColor
        }
        body.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 570.0F))
        body.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        ' A 10 px right margin keeps a gap between the properties column and the preview card.
        propertiesControl.Margin = New Padding(0, 0, 10, 0)
        body.Controls.Add(propertiesControl, 0, 0)
        body.Controls.Add(previewCard, 1, 0)

        Dim footer As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .Padding = New Padding(18, 10, 18, 8)
        }
        ' The status label takes all the spare width, and the button strip is sized to its
        ' buttons; AutoEllipsis cuts long messages short instead of pushing the buttons out.
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        statusLabel.Dock = DockStyle.Fill
        statusLabel.AutoEllipsis = True
        footer.Controls.Add(statusLabel, 0, 0)

        Dim buttons As New FlowLayoutPanel() With {
            .AutoSize = True,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False
        }
        ' Three buttons: refresh basis, apply (the only primary one) and cancel, each with its own
        ' fixed width.
        buttons.Controls.Add(ActionButton("Обновить основу", AddressOf RefreshBasisFromUi, False, 145))
        buttons.Controls.Add(ActionButton("Применить", AddressOf ApplyAndClose, True, 110))
        buttons.Controls.Add(ActionButton("Отмена", AddressOf CancelAndClose, False, 100))
        footer.Controls.Add(buttons, 1, 0)

        ' The root stacks the header, the body and the footer. The header subtitle lists the
        ' wheel, middle-button and Home navigation gestures.
        Me.Controls.Add(modernStyle.CreateRoot(
            modernStyle.CreateHeader(
                "Аннотации листа",
                "Оформление листа · колесо — масштаб · средняя кнопка — панорама · Home — весь лист"),
            body,
            footer))
    End Sub

    ''' <summary>
    ''' Each button is 34 px high with a 6 px right and 5 px bottom margin. Its Click handler
    ''' ignores sender and args and simply calls the given action.
    ''' </summary>
    Private Function ActionButton(text As String, action As Action, primary As Boolean, width As Integer) As Button
        Dim button As New Button() With {
            .Text = text,
            .Width = width,
            .Height = 34,
            .Margin = New Padding(0, 0, 6, 5)
        }
        modernStyle.ConfigureButton(button, primary)
        AddHandler button.Click, Sub(sender, e) action()
        Return button
    End Function

    ''' <summary>
    ''' If the control refuses the state replacement, nothing happens and the dialog stays open. It
    ''' closes with OK only when TryApplyDraft succeeds; on failure the error status is left
    ''' visible.
    ''' </summary>
    Private Sub ApplyAndClose()
        If Not propertiesControl.TryAllowEditorStateReplacement() Then
            Return
        End If
        If TryApplyDraft() Then
            DialogResult = DialogResult.OK
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Uses the same gate as applying. RefreshBasis's result is ignored because it already reports
    ''' the outcome in the status label.
    ''' </summary>
    Private Sub RefreshBasisFromUi()
        If Not propertiesControl.TryAllowEditorStateReplacement() Then
            Return
        End If
        RefreshBasis()
    End Sub

    ''' <summary>
    ''' There is no gate here: canvas interaction is cancelled first, then the draft, and the dialog
    ''' always closes with Cancel.
    ''' </summary>
    Private Sub CancelAndClose()
        preview.CancelInteraction()
        CancelDraft()
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    ' ProcessCmdKey intercepts undo/redo and Escape before any child control's
    ' KeyDown handler sees them.
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' Delete is checked before history shortcuts; when it is not handled, processing continues
        ' below.
        If TryHandleAnnotationDeleteShortcut(keyData) Then
            Return True
        End If

        ' Filled by TryGetHistoryShortcut to tell redo apart from undo.
        Dim isRedo As Boolean
        If ProjectionAnnotationPropertiesControl.TryGetHistoryShortcut(
                Me,
                keyData,
                isRedo) Then
            Try
                ' A drag in progress is cancelled before the gate is asked, so it is dropped even
                ' if the undo or redo is then refused.
                preview.CancelActiveAnnotationDrag()
                If Not propertiesControl.TryAllowEditorStateReplacement() Then
                    Return True
                End If
                preview.CancelInteraction()
                If isRedo Then
                    propertiesControl.RedoDraft()
                Else
                    propertiesControl.UndoDraft()
                End If
            Catch ex As Exception
                ' Reporting runs in its own Try so that a failure while reporting cannot escape
                ' from key processing.
                Try
                    propertiesControl.ReportCanvasError(ex.Message)
                Catch
                End Try
            End Try
            ' Any history shortcut is consumed, even when the gate refuses or undo/redo throws, so
            ' it never reaches child controls.
            Return True
        End If
        ' Escape with no active pick falls through to base handling. With an active pick, if the
        ' canvas has focus, the key is passed on so the canvas handles it itself; otherwise the
        ' dialog cancels the pick and consumes the key.
        If keyData = Keys.Escape AndAlso propertiesControl.PickStage <> ProjectionElementPickStage.None Then
            If preview.ContainsFocus Then
                Return MyBase.ProcessCmdKey(msg, keyData)
            End If
            propertiesControl.CancelProjectionPick()
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' Returns False (not handled) when the key is not Delete or a native editor has focus, so a
    ''' text box still deletes characters. It also returns False when there is no current annotation
    ''' or that annotation no longer exists.
    ''' </summary>
    Private Function TryHandleAnnotationDeleteShortcut(keyData As Keys) As Boolean
        If keyData <> Keys.Delete OrElse
           ProjectionAnnotationPropertiesControl.NativeEditorContainsFocus(Me) Then
            Return False
        End If

        Dim annotationId = propertiesControl.CurrentAnnotationId
        If String.IsNullOrEmpty(annotationId) OrElse
           Not propertiesControl.AnnotationExists(annotationId) Then
            Return False
        End If
        ' While annotation input is pending or a pick is active, Delete is consumed but nothing is
        ' deleted.
        If propertiesControl.HasPendingAnnotationInput OrElse
           propertiesControl.PickStage <> ProjectionElementPickStage.None Then
            Return True
        End If

        ' Any active drag is cancelled before deleting. A failure is reported as a canvas error,
        ' and the key still counts as handled.
        Try
            preview.CancelActiveAnnotationDrag()
            propertiesControl.DeleteAnnotation(annotationId)
        Catch ex As Exception
            propertiesControl.ReportCanvasError(ex.Message)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The palette is refreshed after every command, whether or not the control accepted it.
    ''' </summary>
    Private Sub BeginAnnotationPaletteCommand(command As ProjectionAnnotationPaletteCommand)
        propertiesControl.TryExecutePaletteCommand(command)
        UpdateAnnotationPaletteState()
    End Sub

    ''' <summary>
    ''' Old snap markers are cleared from the canvas so none are left showing for modes just
    ''' switched off.
    ''' </summary>
    Private Sub AnnotationSnapModesChanged(modes As ProjectionSnapModes)
        propertiesControl.ActiveSnapModes = modes
        preview.ClearProjectionSnapFeedback()
    End Sub

    ''' <summary>
    ''' Goes through every palette command. Each one is enabled per CanExecutePaletteCommand and
    ''' marked active when it equals the control's active command. AutomaticDimensions is the
    ''' exception: it reflects the draft's ShowAutomaticDimensions, so if another command is active
    ''' and that flag is True, both appear active.
    ''' </summary>
    Private Sub UpdateAnnotationPaletteState()
        For Each command As ProjectionAnnotationPaletteCommand In [Enum].GetValues(
                GetType(ProjectionAnnotationPaletteCommand))
            Dim active = command = propertiesControl.ActivePaletteCommand
            If command = ProjectionAnnotationPaletteCommand.AutomaticDimensions Then
                active = propertiesControl.Draft.ShowAutomaticDimensions
            End If
            AnnotationToolPalette.SetCommandState(
                command,
                propertiesControl.CanExecutePaletteCommand(command),
                active)
        Next
    End Sub

    ''' <summary>
    ''' Handles both CanvasInvalidated and PendingAnnotationInputChanged. The preview is repainted
    ''' and the palette refreshed before outside listeners are notified.
    ''' </summary>
    Private Sub PropertiesCanvasInvalidated(sender As Object, e As EventArgs)
        preview.Invalidate()
        UpdateAnnotationPaletteState()
        RaiseEvent CanvasInvalidated(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Only the canvas's pick visuals are cleared here; there is no full invalidate. The palette is
    ''' refreshed because the active command may have changed.
    ''' </summary>
    Private Sub PropertiesProjectionPickCancelled(sender As Object, e As EventArgs)
        preview.CancelProjectionPickVisuals()
        UpdateAnnotationPaletteState()
    End Sub

    Private Sub PropertiesStatusChanged(sender As Object, e As ProjectionAnnotationStatusEventArgs)
        SetStatus(e.Message, e.IsError)
    End Sub

    ''' <summary>
    ''' A Nothing message clears the label. Errors are shown in dark red, and other messages in the
    ''' style's muted text colour.
    ''' </summary>
    Private Sub SetStatus(message As String, isError As Boolean)
        statusLabel.Text = If(message, String.Empty)
        statusLabel.ForeColor = If(isError, Color.DarkRed, BridgeModernDialogStyle.MutedTextColor)
    End Sub
End Class
