' Hosts the projection views editor in a resizable modal dialog and answers the editor's requests
' with caller-supplied callbacks. The public constructors chain into one private constructor. The
' last public one selects exact mode, which loads the draft by id, reconciles links through the
' id-keyed origin resolver and forwards view collection changes; the others use the kind-keyed
' resolver. A 400 ms timer polls the optional frame provider and pushes the frame into the editor.
' Apply hands the editor's draft views to the apply action and closes with OK only if that action
' does not throw.
Friend NotInheritable Partial Class ProjectionViewsEditorDialog

    Private ReadOnly modernStyle As BridgeModernDialogStyle = New BridgeModernDialogStyle()
    ''' <summary>
    ''' Receives editor.DraftViews on apply; if it throws, the dialog stays open and shows the
    ''' exception message.
    ''' </summary>
    Private ReadOnly applyAction As Action(Of IReadOnlyList(Of DrawingCore.ProjectionViewSettings))
    ''' <summary>
    ''' Optional; when Nothing, the freshness timer is never started and the source frame is never
    ''' refreshed.
    ''' </summary>
    Private ReadOnly currentFrame As Func(Of DrawingCore.SourceFrame)
    ''' <summary>
    ''' Through the public constructors at most one of the two resolvers is non-Nothing, and
    ''' exactIdentities decides which one the link handlers pass to the reconciler.
    ''' </summary>
    Private ReadOnly originResolver As Func(Of IReadOnlyList(Of DrawingCore.ProjectionViewSettings), Double, IReadOnlyDictionary(Of DrawingCore.ProjectionKind, DrawingCore.PaperPoint2))
    Private ReadOnly originResolverById As Func(Of IReadOnlyList(Of DrawingCore.ProjectionViewSettings), Double, IReadOnlyDictionary(Of String, DrawingCore.PaperPoint2))
    Private ReadOnly collectionChangeAction As Action(Of ProjectionViewCollectionChangeEventArgs)
    ''' <summary>
    ''' True only through the constructor that takes the id-keyed resolver and the collection change
    ''' action.
    ''' </summary>
    Private ReadOnly exactIdentities As Boolean
    ''' <summary>
    ''' Once set, it stays True for the life of the dialog, and the frame provider is no longer
    ''' called.
    ''' </summary>
    Private frameInvalidated As Boolean

    ''' <summary>
    ''' Uses a global scale denominator of 100 and passes no origin resolver or row provider, so
    ''' link requests are not handled by this dialog.
    ''' </summary>
    Friend Sub New(kind As DrawingCore.ProjectionDrawingKind, views As IEnumerable(Of DrawingCore.ProjectionViewSettings), choices As IEnumerable(Of DrawingCore.ProjectionElementChoice), frame As DrawingCore.SourceFrame, applyViews As Action(Of IReadOnlyList(Of DrawingCore.ProjectionViewSettings)), Optional frameProvider As Func(Of DrawingCore.SourceFrame) = Nothing)
        Me.New(kind, views, choices, frame, 100.0, CType(Nothing, Func(Of IReadOnlyList(Of DrawingCore.ProjectionViewSettings), Double, IReadOnlyDictionary(Of DrawingCore.ProjectionKind, DrawingCore.PaperPoint2))), applyViews, frameProvider, CType(Nothing, Func(Of DrawingCore.ProjectionViewSettings, ProjectionBeamRowAvailability)))
    End Sub
    ''' <summary>
    ''' Adds a caller-chosen scale and a kind-keyed origin resolver, still without a row provider.
    ''' </summary>
    Friend Sub New(kind As DrawingCore.ProjectionDrawingKind, views As IEnumerable(Of DrawingCore.ProjectionViewSettings), choices As IEnumerable(Of DrawingCore.ProjectionElementChoice), frame As DrawingCore.SourceFrame, globalScaleDenominator As Double, viewOriginResolver As Func(Of IReadOnlyList(Of DrawingCore.ProjectionViewSettings), Double, IReadOnlyDictionary(Of DrawingCore.ProjectionKind, DrawingCore.PaperPoint2)), applyViews As Action(Of IReadOnlyList(Of DrawingCore.ProjectionViewSettings)), Optional frameProvider As Func(Of DrawingCore.SourceFrame) = Nothing)
        Me.New(kind, views, choices, frame, globalScaleDenominator, viewOriginResolver, applyViews, frameProvider, CType(Nothing, Func(Of DrawingCore.ProjectionViewSettings, ProjectionBeamRowAvailability)))
    End Sub
    ''' <summary>
    ''' Non-exact mode: there is no id-keyed resolver, no collection change action and no extra
    ''' section factory, and the last argument False keeps kind-keyed identities.
    ''' </summary>
    Friend Sub New(kind As DrawingCore.ProjectionDrawingKind, views As IEnumerable(Of DrawingCore.ProjectionViewSettings), choices As IEnumerable(Of DrawingCore.ProjectionElementChoice), frame As DrawingCore.SourceFrame, globalScaleDenominator As Double, viewOriginResolver As Func(Of IReadOnlyList(Of DrawingCore.ProjectionViewSettings), Double, IReadOnlyDictionary(Of DrawingCore.ProjectionKind, DrawingCore.PaperPoint2)), applyViews As Action(Of IReadOnlyList(Of DrawingCore.ProjectionViewSettings)), frameProvider As Func(Of DrawingCore.SourceFrame), rowProvider As Func(Of DrawingCore.ProjectionViewSettings, ProjectionBeamRowAvailability))
        Me.New(kind, views, choices, frame, globalScaleDenominator, viewOriginResolver, CType(Nothing, Func(Of IReadOnlyList(Of DrawingCore.ProjectionViewSettings), Double, IReadOnlyDictionary(Of String, DrawingCore.PaperPoint2))), applyViews, frameProvider, rowProvider, CType(Nothing, Action(Of ProjectionViewCollectionChangeEventArgs)), CType(Nothing, Func(Of DrawingCore.ProjectionExtraSectionRequest, DrawingCore.ProjectionViewSettings)), False)
    End Sub
    ''' <summary>
    ''' Exact mode: the resolver keyed by view id is passed in the exact slot, the kind-keyed slot
    ''' gets Nothing, and the last argument True switches on id-based loading and collection change
    ''' forwarding.
    ''' </summary>
    Friend Sub New(kind As DrawingCore.ProjectionDrawingKind, views As IEnumerable(Of DrawingCore.ProjectionViewSettings), choices As IEnumerable(Of DrawingCore.ProjectionElementChoice), frame As DrawingCore.SourceFrame, globalScaleDenominator As Double, viewOriginResolver As Func(Of IReadOnlyList(Of DrawingCore.ProjectionViewSettings), Double, IReadOnlyDictionary(Of String, DrawingCore.PaperPoint2)), applyViews As Action(Of IReadOnlyList(Of DrawingCore.ProjectionViewSettings)), frameProvider As Func(Of DrawingCore.SourceFrame), rowProvider As Func(Of DrawingCore.ProjectionViewSettings, ProjectionBeamRowAvailability), collectionChanged As Action(Of ProjectionViewCollectionChangeEventArgs), Optional extraSectionCandidateFactory As Func(Of DrawingCore.ProjectionExtraSectionRequest, DrawingCore.ProjectionViewSettings) = Nothing)
        Me.New(kind, views, choices, frame, globalScaleDenominator, CType(Nothing, Func(Of IReadOnlyList(Of DrawingCore.ProjectionViewSettings), Double, IReadOnlyDictionary(Of DrawingCore.ProjectionKind, DrawingCore.PaperPoint2))), viewOriginResolver, applyViews, frameProvider, rowProvider, collectionChanged, extraSectionCandidateFactory, True)
    End Sub
    ''' <summary>
    ''' Only applyViews is required. Every other delegate may be Nothing and is checked before use:
    ''' the frame provider before starting the timer, the resolvers before subscribing and the
    ''' collection action inside its handler.
    ''' </summary>
    Private Sub New(kind As DrawingCore.ProjectionDrawingKind, views As IEnumerable(Of DrawingCore.ProjectionViewSettings), choices As IEnumerable(Of DrawingCore.ProjectionElementChoice), frame As DrawingCore.SourceFrame, globalScaleDenominator As Double, legacyViewOriginResolver As Func(Of IReadOnlyList(Of DrawingCore.ProjectionViewSettings), Double, IReadOnlyDictionary(Of DrawingCore.ProjectionKind, DrawingCore.PaperPoint2)), exactViewOriginResolver As Func(Of IReadOnlyList(Of DrawingCore.ProjectionViewSettings), Double, IReadOnlyDictionary(Of String, DrawingCore.PaperPoint2)), applyViews As Action(Of IReadOnlyList(Of DrawingCore.ProjectionViewSettings)), frameProvider As Func(Of DrawingCore.SourceFrame), rowProvider As Func(Of DrawingCore.ProjectionViewSettings, ProjectionBeamRowAvailability), collectionChanged As Action(Of ProjectionViewCollectionChangeEventArgs), extraSectionCandidateFactory As Func(Of DrawingCore.ProjectionExtraSectionRequest, DrawingCore.ProjectionViewSettings), useExactIdentities As Boolean)
        If applyViews Is Nothing Then
            Throw New ArgumentNullException(NameOf(applyViews))
        End If

        Me.applyAction = applyViews
        Me.currentFrame = frameProvider
        Me.originResolver = legacyViewOriginResolver
        Me.originResolverById = exactViewOriginResolver
        Me.collectionChangeAction = collectionChanged
        Me.exactIdentities = useExactIdentities
        Text = "Настройки видов"
        modernStyle.ConfigureForm(Me, New Size(900, 700), New Size(620, 520))
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.Sizable
        MinimizeBox = False
        MaximizeBox = False

        editor.Dock = DockStyle.Fill

        editor.ExtraSectionCandidateFactory = extraSectionCandidateFactory
        ' The id-based load path is paired with ReconcileById in the link handlers, so both follow
        ' the same identity rule.
        If Me.exactIdentities Then
            editor.LoadDraftById(kind, views, choices, frame, globalScaleDenominator, rowProvider)
        Else
            editor.LoadDraft(kind, views, choices, frame, globalScaleDenominator, rowProvider)
        End If
        ' With neither resolver present, link toggles and implicit link breaks get no
        ' reconciliation from this dialog.
        If originResolver IsNot Nothing OrElse originResolverById IsNot Nothing Then
            AddHandler editor.LinkToggleRequested, AddressOf LinkToggleRequested
            AddHandler editor.ImplicitLinkBreakRequested, AddressOf ImplicitLinkBreakRequested
        End If
        ' Collection change requests are subscribed to only in exact mode, and the handler still
        ' returns early when no action was supplied.
        If Me.exactIdentities Then
            AddHandler editor.ViewCollectionChangeRequested, AddressOf ViewCollectionChangeRequested
        End If

        errorLabel.Dock = DockStyle.Fill
        errorLabel.ForeColor = Color.DarkRed
        errorLabel.TextAlign = ContentAlignment.MiddleLeft
        ' The footer cell is fixed by the table layout, so long messages are cut off with an
        ' ellipsis rather than wrapped.
        errorLabel.AutoEllipsis = True

        Dim applyButton = New Button() With {.Text = "Применить", .Width = 120, .Height = 34}
        Dim cancelDialogButton = New Button() With {.Text = "Отмена", .Width = 110, .Height = 34, .DialogResult = DialogResult.Cancel}
        AddHandler applyButton.Click, AddressOf ApplyAndClose
        modernStyle.ConfigureButton(applyButton, True)
        modernStyle.ConfigureButton(cancelDialogButton, False)

        Dim actionFlow = New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False,
            .Padding = New Padding(8, 7, 8, 4)
        }
        actionFlow.Controls.Add(cancelDialogButton)
        actionFlow.Controls.Add(applyButton)

        Dim footer = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1
        }
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        ' The error label takes all width left after a fixed 255-pixel column for the two buttons.
        footer.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 255.0F))
        footer.Controls.Add(errorLabel, 0, 0)
        footer.Controls.Add(actionFlow, 1, 0)
        footer.BackColor = BridgeModernDialogStyle.CardColor
        Dim editorCard = modernStyle.CreateCard(12)
        editorCard.Controls.Add(editor)
        Controls.Add(modernStyle.CreateRoot(
            modernStyle.CreateHeader("Настройки видов", "Положение, видимость и параметры сечения выбранного листа"),
            editorCard,
            footer))
        Me.AcceptButton = applyButton
        Me.CancelButton = cancelDialogButton
        ' The timer ticks only when a frame provider exists; without one the interval is set but
        ' never used.
        freshnessTimer.Interval = 400
        If currentFrame IsNot Nothing Then
            AddHandler freshnessTimer.Tick, AddressOf RefreshSourceFrame
            freshnessTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Builds a snapshot of the draft in which the candidate replaces the view with the same
    ''' ViewId, using ordinal comparison. It reconciles the draft against that snapshot at the
    ''' editor's single global scale and returns the reconciled view with the candidate's id. For
    ''' example, draft A, B, C with candidate B' gives snapshot A, B', C, and the reconciled B is
    ''' handed back.
    ''' </summary>
    Private Sub LinkToggleRequested(sender As Object, e As ProjectionViewLinkToggleEventArgs)
        Try
            Dim currentViews = editor.DraftViews
            Dim currentViewsSnapshot = currentViews.Select(Function(view) If(String.Equals(view.ViewId, e.CandidateView.ViewId, StringComparison.Ordinal), e.CandidateView, view)).ToArray()
            Dim reconciledViews = If(exactIdentities,
                ProjectionViewLinkReconciler.ReconcileById(
                    currentViews, editor.GlobalScaleDenominator,
                    currentViewsSnapshot, editor.GlobalScaleDenominator,
                    originResolverById),
                ProjectionViewLinkReconciler.Reconcile(
                    currentViews, editor.GlobalScaleDenominator,
                    currentViewsSnapshot, editor.GlobalScaleDenominator,
                    originResolver))
            ' Single throws when the reconciled list has no view with that id or more than one;
            ' the catch below turns that into a cancelled request.
            e.ReplacementView = reconciledViews.Single(Function(view) String.Equals(view.ViewId, e.CandidateView.ViewId, StringComparison.Ordinal))
            errorLabel.Text = String.Empty
        Catch ex As Exception
            ' Cancelling with a message tells the editor to reject the toggle, and the same text
            ' is shown in the footer.
            e.Cancel = True
            e.ErrorMessage = ex.Message
            errorLabel.Text = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Unlike LinkToggleRequested, the two sides come from the event and may carry different global
    ''' scales. The whole reconciled list becomes the replacement rather than a single view.
    ''' </summary>
    Private Sub ImplicitLinkBreakRequested(sender As Object, e As ProjectionViewImplicitUnlinkEventArgs)
        Try
            e.ReplacementViews = If(exactIdentities,
                ProjectionViewLinkReconciler.ReconcileById(
                    e.CurrentViews, e.CurrentGlobalScale,
                    e.CandidateViews, e.CandidateGlobalScale,
                    originResolverById),
                ProjectionViewLinkReconciler.Reconcile(
                    e.CurrentViews, e.CurrentGlobalScale,
                    e.CandidateViews, e.CandidateGlobalScale,
                    originResolver))
            errorLabel.Text = String.Empty
        Catch ex As Exception
            e.Cancel = True
            e.ErrorMessage = ex.Message
            errorLabel.Text = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' The action may cancel the request itself by setting Cancel and ErrorMessage, which are then
    ''' shown in the footer. An exception is converted into the same cancelled state.
    ''' </summary>
    Private Sub ViewCollectionChangeRequested(sender As Object, e As ProjectionViewCollectionChangeEventArgs)
        If collectionChangeAction Is Nothing Then
            Return
        End If
        Try
            collectionChangeAction(e)
            If e.Cancel Then
                errorLabel.Text = e.ErrorMessage
            End If
        Catch ex As Exception
            e.Cancel = True
            e.ErrorMessage = ex.Message
            errorLabel.Text = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' On failure the dialog stays open with the draft intact, so the user can correct it and apply
    ''' again.
    ''' </summary>
    Private Sub ApplyAndClose(sender As Object, e As EventArgs)
        Try
            applyAction(editor.DraftViews)
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            errorLabel.Text = ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Each tick asks the provider for the current frame until a call returns Nothing or throws.
    ''' Either outcome sets frameInvalidated for good, and from then on every tick passes Nothing to
    ''' the editor without calling the provider.
    ''' </summary>
    Private Sub RefreshSourceFrame(sender As Object, e As EventArgs)
        Dim frame As DrawingCore.SourceFrame = Nothing
        If Not frameInvalidated Then
            Try
                frame = currentFrame()
            Catch
                ' Modal dialog ticks have no asynchronous caller to report to.
                ' Invalidate the dialog instead of replacing the draft with an
                ' implicit alignment frame.
                frame = Nothing
            End Try

            If frame Is Nothing Then
                frameInvalidated = True
            End If
        End If

        ' Runs on every tick, including after invalidation, so the editor is given Nothing and its
        ' beam row availability is recalculated each time.
        editor.SetSourceFrame(frame)
        editor.RefreshBeamRowAvailability()
    End Sub

End Class
