' Implements a Windows Forms dialog for editing the list of stairs on a cone end, with property
' pages, a live preview and plan and profile drag editing. The constructor clones the incoming
' cone into `working`, builds the form, binds the stair list and selects the first stair or clears
' the editor when there are none. `Parameters` commits the current editor, validates every stair
' and returns a fresh clone, so callers never hold the dialog's own copy. `DraftParameters`
' returns a clone without committing or validating. The remaining state covers a timer-driven
' preview, drag snapshots and text baselines for the designed-profile editor.
Imports System.Windows.Forms
Imports System.Drawing

Partial Public NotInheritable Class BridgeConeStairDesignerDialog
    Inherits Form

    ''' <summary>
    ''' Created and owned by the dialog and released in Dispose. Field initializers run in
    ''' declaration order, so this must stay above the three editors that receive it in their
    ''' constructors.
    ''' </summary>
    Private ReadOnly modernStyle As New BridgeModernDialogStyle()

    ''' <summary>
    ''' Kept as passed, without cloning, unlike the cone, which is copied into `working`.
    ''' </summary>
    Private ReadOnly baseGeometry As BridgeConeDesignGeometryResult
    ''' <summary>
    ''' False when the dialog is built through the three-argument constructor.
    ''' </summary>
    Private ReadOnly allowCadPick As Boolean
    ''' <summary>
    ''' Nothing when the dialog is built through the three-argument constructor.
    ''' </summary>
    Private ReadOnly stairPreviewBuilder As BridgeConeStairPreviewBuilder
    ''' <summary>
    ''' Private clone of the caller's cone, so edits never touch the original object. After
    ''' construction its Stairs list is never Nothing.
    ''' </summary>
    Private working As BridgeConeEndDesignParameters
    ''' <summary>
    ''' While this is Nothing, DraftParameters falls back to `working`.
    ''' </summary>
    Private draftValue As BridgeConeEndDesignParameters
    ''' <summary>
    ''' Exposed read-only through RequestedStairPlacement; nothing in the constructor sets it, so it
    ''' starts False.
    ''' </summary>
    Private requestedPlacementValue As Boolean
    ''' <summary>
    ''' Exposed read-only through RequestedStairPlacementId and starts as Nothing.
    ''' </summary>
    Private requestedStairIdValue As String
    Private loading As Boolean
    ''' <summary>
    ''' Starts at -1, the same value a ListBox uses for "no selection".
    ''' </summary>
    Private currentIndex As Integer = -1

    ''' <summary>
    ''' With only System.Windows.Forms imported for timers, this resolves to the Forms timer, whose
    ''' ticks arrive on the UI thread every 200 ms while it runs. It is disposed in Dispose only
    ''' after CancelPendingPreview.
    ''' </summary>
    Private ReadOnly previewTimer As New Timer With {.Interval = 200}
    Private previewRevision As Integer
    Private pendingPreviewRevision As Integer
    Private pendingPreviewStairId As String
    Private pendingPreview As Boolean
    Private pendingPreviewSuspended As Boolean
    Private previewRefreshDepth As Integer
    Private previewDrainRequested As Boolean
    Private previewActivationGeneration As Integer
    Private previewStale As Boolean
    ''' <summary>
    ''' Compile-time limit of 8, kept in one place so any code using it shares the same value.
    ''' </summary>
    Private Const MaximumImmediatePreviewDrainCount As Integer = 8

    Private ReadOnly stairList As New ListBox With {.Dock = DockStyle.Fill}
    Private ReadOnly enabledCheck As New CheckBox With {.Text = "Использовать лестницу", .AutoSize = True}
    Private ReadOnly nameText As New TextBox
    ''' <summary>
    ''' A Name is set so the combo can be located by name, for example with Controls.Find.
    ''' </summary>
    Private ReadOnly constructionCombo As New ComboBox With {.Name = "BridgeConeStairConstructionTypeCombo"}
    Private ReadOnly placementModeCombo As New ComboBox
    Private ReadOnly verticalModeCombo As New ComboBox
    Private ReadOnly sideCombo As New ComboBox
    Private ReadOnly offsetText As New TextBox
    Private ReadOnly directionCombo As New ComboBox
    Private ReadOnly azimuthText As New TextBox
    Private ReadOnly localAnchorXText As New TextBox
    Private ReadOnly localAnchorYText As New TextBox
    Private ReadOnly planRunLengthText As New TextBox
    Private ReadOnly profileUpperElevationText As New TextBox
    Private ReadOnly profileLowerElevationText As New TextBox
    Private ReadOnly widthText As New TextBox
    Private ReadOnly slabText As New TextBox
    Private ReadOnly minRiserText As New TextBox
    Private ReadOnly maxRiserText As New TextBox
    Private ReadOnly minTreadText As New TextBox
    Private ReadOnly maxTreadText As New TextBox
    Private ReadOnly landingText As New TextBox
    Private ReadOnly handrailCombo As New ComboBox
    Private ReadOnly handrailHeightText As New TextBox
    Private ReadOnly postSpacingText As New TextBox
    Private ReadOnly barSizeText As New TextBox
    Private ReadOnly overridesGrid As New DataGridView
    ''' <summary>
    ''' Shares `modernStyle` with the two editors below, so all three use the same style object that
    ''' the dialog later disposes.
    ''' </summary>
    Private ReadOnly assemblyEditor As New BridgeConeStairAssemblyEditor(modernStyle)
    Private ReadOnly designedConstructionEditor As New BridgeConeStairDesignedConstructionEditor(modernStyle)
    Private ReadOnly designedSupportEditor As New BridgeConeStairDesignedSupportEditor(modernStyle)
    Private ReadOnly preview As New BridgeConeDesignPreviewControl
    ''' <summary>
    ''' Declared as the base TabControl type, but the instance is a
    ''' BridgeConeStairSectionTabControl.
    ''' </summary>
    Private ReadOnly editorTabs As TabControl = New BridgeConeStairSectionTabControl With {.Dock = DockStyle.Fill}
    Private ReadOnly sectionNavigation As New FlowLayoutPanel With {
        .Name = "BridgeConeStairSectionNavigation",
        .Dock = DockStyle.Fill,
        .AutoSize = True,
        .AutoSizeMode = AutoSizeMode.GrowAndShrink,
        .WrapContents = True,
        .Margin = Padding.Empty
    }
    ''' <summary>
    ''' Not ReadOnly and not created here, unlike most layout fields, so it stays Nothing until
    ''' assigned.
    ''' </summary>
    Private placementLayout As TableLayoutPanel
    ''' <summary>
    ''' Starts at 0, while the matching CAD row field below starts at -1.
    ''' </summary>
    Private legacyPlanPickRow As Integer
    Private legacyCadPickRow As Integer = -1
    Private ReadOnly placementPage As New TabPage("Положение") With {.BackColor = BridgeModernDialogStyle.CardColor}
    Private ReadOnly dimensionsPage As New TabPage("Размеры") With {.BackColor = BridgeModernDialogStyle.CardColor}
    Private ReadOnly overridesPage As New TabPage("Ступени") With {.BackColor = BridgeModernDialogStyle.CardColor}
    Private ReadOnly assemblyPage As New TabPage("Сборка") With {.BackColor = BridgeModernDialogStyle.CardColor}
    Private ReadOnly designedConstructionPage As New TabPage("Конструкция") With {
        .Name = "BridgeConeStairDesignedConstructionPage",
        .BackColor = BridgeModernDialogStyle.CardColor
    }
    Private ReadOnly designedSupportsPage As New TabPage("Опоры") With {
        .Name = "BridgeConeStairDesignedSupportsPage",
        .BackColor = BridgeModernDialogStyle.CardColor
    }
    ''' <summary>
    ''' The `allowCadPick` flag arrives alongside this button; the field itself sets no visibility
    ''' or enabled state.
    ''' </summary>
    Private ReadOnly cadPickButton As New Button With {.Name = "BridgeConeStairCadPickButton", .Text = "Указать в CAD…", .Width = 180, .Height = 30}
    Private ReadOnly legacyTerrainHelp As New Label With {
        .Text = "Строгий режим использует ЦМР из основного окна: отметка должна определяться во всех расчётных узлах; покрытие между узлами отдельно не проверяется.",
        .AutoSize = True,
        .ForeColor = BridgeModernDialogStyle.MutedTextColor
    }
    ''' <summary>
    ''' Docked, auto-sized and drawn in a fixed dark red, with 5 px padding.
    ''' </summary>
    Private ReadOnly statusLabel As New Label With {
        .Dock = DockStyle.Fill,
        .AutoSize = True,
        .ForeColor = Color.FromArgb(185, 28, 28),
        .Padding = New Padding(5)
    }
    ''' <summary>
    ''' Uses a fixed slate colour and the same 5 px padding as the status label, but without
    ''' AutoSize.
    ''' </summary>
    Private ReadOnly quantityLabel As New Label With {
        .Dock = DockStyle.Fill,
        .ForeColor = Color.FromArgb(51, 65, 85),
        .Padding = New Padding(5)
    }
    ''' <summary>
    ''' Tips appear after 400 ms, stay up to 30 s and reshow after 100 ms. The dialog disposes this
    ''' tooltip itself in Dispose.
    ''' </summary>
    Private ReadOnly contentToolTip As New ToolTip With {
        .AutoPopDelay = 30000,
        .InitialDelay = 400,
        .ReshowDelay = 100
    }
    ''' <summary>
    ''' Created disabled, so it stays unusable until something enables it.
    ''' </summary>
    Private ReadOnly detailButton As New Button With {
        .Name = "BridgeConeStairDetailButton",
        .Text = "Чертёж и ведомость…",
        .Width = 185,
        .Height = 30,
        .Enabled = False
    }
    Private ReadOnly previewPlanButton As New Button With {
        .Name = "BridgeConeStairPreviewPlanButton",
        .Text = "План",
        .Width = 90,
        .Height = 30
    }
    Private ReadOnly previewSectionButton As New Button With {
        .Name = "BridgeConeStairPreviewSectionButton",
        .Text = "Сечение по лестнице",
        .Width = 170,
        .Height = 30
    }
    Private ReadOnly previewThreeDimensionalButton As New Button With {
        .Name = "BridgeConeStairPreview3DButton",
        .Text = "3D",
        .Width = 90,
        .Height = 30
    }
    Private ReadOnly previewFocusButton As New Button With {
        .Name = "BridgeConeStairFocusButton",
        .Text = "Показать лестницу",
        .Width = 155,
        .Height = 30
    }
    Private ReadOnly planPickButton As New Button With {
        .Name = "BridgeConeStairPlanPickButton",
        .Text = "Указать на плане",
        .Width = 180,
        .Height = 30
    }
    ''' <summary>
    ''' Also created disabled.
    ''' </summary>
    Private ReadOnly shiftToCrestButton As New Button With {
        .Name = "BridgeConeStairShiftToCrestButton",
        .Text = "Сдвинуть все отметки к бровке",
        .Width = 280,
        .Height = 30,
        .Enabled = False
    }
    ''' <summary>
    ''' Nothing until assigned.
    ''' </summary>
    Private currentDetailGeometry As BridgeConeStairGeometryResult
    ''' <summary>
    ''' Nullable, which implies BridgeConeDesignPoint is a structure. Nothing means no pending start
    ''' point.
    ''' </summary>
    Private pendingFreePlanStart As BridgeConeDesignPoint?
    Private planPlacementActive As Boolean
    ''' <summary>
    ''' Numeric drag kind with default 0.
    ''' </summary>
    Private freePlanDragKind As Integer
    ''' <summary>
    ''' The fields from here to the candidate flag hold two sets of anchor, azimuth and run-length
    ''' values: one captured when a plan drag starts and one candidate set.
    ''' </summary>
    Private freePlanDragStart As BridgeConeDesignPoint
    Private freePlanDragAnchorX As Double
    Private freePlanDragAnchorY As Double
    Private freePlanDragAzimuth As Double
    Private freePlanDragRunLength As Double
    Private freePlanDragCandidateAnchorX As Double
    Private freePlanDragCandidateAnchorY As Double
    Private freePlanDragCandidateAzimuth As Double
    Private freePlanDragCandidateRunLength As Double
    ''' <summary>
    ''' Records whether the candidate values above have been filled; it starts False, so the
    ''' candidate fields' zeros are not meaningful on their own.
    ''' </summary>
    Private freePlanDragHasCandidate As Boolean
    ''' <summary>
    ''' Carries no Name, unlike the other designed pages.
    ''' </summary>
    Private ReadOnly designedPage As New TabPage("Проектный профиль") With {
        .BackColor = BridgeModernDialogStyle.CardColor
    }
    Private ReadOnly designedAnchorModeCombo As New ComboBox With {.Name = "BridgeConeStairDesignedAnchorModeCombo"}
    Private ReadOnly designedCrestStationText As New TextBox With {.Name = "BridgeConeStairDesignedCrestStationText"}
    Private ReadOnly designedAnchorXText As New TextBox With {.Name = "BridgeConeStairDesignedAnchorXText"}
    Private ReadOnly designedAnchorYText As New TextBox With {.Name = "BridgeConeStairDesignedAnchorYText"}
    Private ReadOnly designedUpperWalkingElevationText As New TextBox With {
        .Name = "BridgeConeStairDesignedUpperWalkingElevationText"
    }
    Private ReadOnly designedDirectionModeCombo As New ComboBox With {.Name = "BridgeConeStairDesignedDirectionModeCombo"}
    Private ReadOnly designedAzimuthText As New TextBox With {.Name = "BridgeConeStairDesignedAzimuthText"}
    Private ReadOnly designedEndModeCombo As New ComboBox With {.Name = "BridgeConeStairDesignedEndModeCombo"}
    Private ReadOnly designedRiseAboveFootText As New TextBox With {.Name = "BridgeConeStairDesignedRiseAboveFootText"}
    Private ReadOnly designedRunLengthText As New TextBox With {.Name = "BridgeConeStairDesignedRunLengthText"}
    Private ReadOnly designedEndElevationModeCombo As New ComboBox With {
        .Name = "BridgeConeStairDesignedEndElevationModeCombo"
    }
    Private ReadOnly designedEndClearanceText As New TextBox With {.Name = "BridgeConeStairDesignedEndClearanceText"}
    Private ReadOnly designedEndWalkingElevationText As New TextBox With {
        .Name = "BridgeConeStairDesignedEndWalkingElevationText"
    }
    Private ReadOnly designedResolvedSummaryLabel As New Label With {
        .Name = "BridgeConeStairDesignedResolvedSummaryLabel",
        .AutoSize = True,
        .ForeColor = BridgeModernDialogStyle.MutedTextColor
    }
    Private ReadOnly designedActionPanel As New FlowLayoutPanel With {
        .AutoSize = True,
        .AutoSizeMode = AutoSizeMode.GrowAndShrink,
        .WrapContents = True
    }
    ''' <summary>
    ''' The designedDrag fields snapshot parameters, geometry and the status label's text, colour
    ''' and minimum size.
    ''' </summary>
    Private designedModeActive As Boolean
    Private designedDragKind As Integer
    Private designedDragOriginal As BridgeConeStairDesignParameters
    Private designedDragGeometry As BridgeConeStairGeometryResult
    Private designedDragOriginalDetailGeometry As BridgeConeStairGeometryResult
    Private designedDragLastValid As BridgeConeStairDesignParameters
    Private designedDragOriginalStatus As String
    Private designedDragOriginalStatusColor As Color
    Private designedDragOriginalStatusMinimumSize As Size
    ''' <summary>
    ''' Starts False.
    ''' </summary>
    Private designedDragStatusHeightReserved As Boolean
    ''' <summary>
    ''' Matches the leading text of the Name values on the designed-profile controls. `designedPage`
    ''' and `designedActionPanel` have no Name, so a prefix search on names will not find them.
    ''' </summary>
    Private Const DesignedProfileControlPrefix As String = "BridgeConeStairDesigned"
    Private ReadOnly designedProfilePage As New TabPage("Профиль") With {
        .Name = "BridgeConeStairDesignedProfilePage",
        .BackColor = BridgeModernDialogStyle.CardColor
    }
    Private ReadOnly designedSegmentGrid As New DataGridView With {
        .Name = "BridgeConeStairDesignedSegmentGrid"
    }
    Private ReadOnly designedCreateLayoutButton As New Button With {
        .Name = "BridgeConeStairDesignedCreateLayoutButton",
        .Text = "Создать редактируемый профиль"
    }
    Private ReadOnly designedGenerationModeCombo As New ComboBox With {
        .Name = "BridgeConeStairDesignedGenerationModeCombo"
    }
    Private ReadOnly designedAutomaticVerticalOffsetText As New TextBox With {
        .Name = "BridgeConeStairDesignedAutomaticVerticalOffsetText"
    }
    Private ReadOnly designedStartWalkingElevationText As New TextBox With {
        .Name = "BridgeConeStairDesignedStartWalkingElevationText"
    }
    Private ReadOnly designedLayoutEndWalkingElevationText As New TextBox With {
        .Name = "BridgeConeStairDesignedLayoutEndWalkingElevationText"
    }
    Private ReadOnly designedApplyEndpointElevationsButton As New Button With {
        .Name = "BridgeConeStairDesignedApplyEndpointElevationsButton",
        .Text = "Применить отметки концов"
    }
    Private ReadOnly designedNodeSelector As New ComboBox With {.Name = "BridgeConeStairDesignedNodeSelector"}
    Private ReadOnly designedNodeStationText As New TextBox With {.Name = "BridgeConeStairDesignedNodeStationText"}
    Private ReadOnly designedNodeElevationText As New TextBox With {.Name = "BridgeConeStairDesignedNodeElevationText"}
    Private ReadOnly designedApplyNodeButton As New Button With {
        .Name = "BridgeConeStairDesignedApplyNodeButton",
        .Text = "Применить узел"
    }
    Private ReadOnly designedStepCountText As New TextBox With {.Name = "BridgeConeStairDesignedStepCountText"}
    Private ReadOnly designedThicknessText As New TextBox With {.Name = "BridgeConeStairDesignedThicknessText"}
    Private ReadOnly designedLandingWidthText As New TextBox With {
        .Name = "BridgeConeStairDesignedLandingWidthText"
    }
    Private ReadOnly designedMarkText As New TextBox With {.Name = "BridgeConeStairDesignedMarkText"}
    Private ReadOnly designedApplySegmentButton As New Button With {
        .Name = "BridgeConeStairDesignedApplySegmentButton",
        .Text = "Применить участок"
    }
    Private ReadOnly designedLandingLengthText As New TextBox With {
        .Name = "BridgeConeStairDesignedLandingLengthText"
    }
    Private ReadOnly designedLandingThicknessText As New TextBox With {
        .Name = "BridgeConeStairDesignedLandingThicknessText"
    }
    Private ReadOnly designedPropertySourceCombo As New ComboBox With {
        .Name = "BridgeConeStairDesignedPropertySourceCombo"
    }
    Private ReadOnly designedSplitButton As New Button With {
        .Name = "BridgeConeStairDesignedSplitButton",
        .Text = "Разделить марш"
    }
    Private ReadOnly designedInsertLandingButton As New Button With {
        .Name = "BridgeConeStairDesignedInsertLandingButton",
        .Text = "Вставить площадку"
    }
    Private ReadOnly designedMergeButton As New Button With {
        .Name = "BridgeConeStairDesignedMergeButton",
        .Text = "Объединить"
    }
    Private ReadOnly designedDeleteButton As New Button With {
        .Name = "BridgeConeStairDesignedDeleteButton",
        .Text = "Удалить площадку"
    }
    Private ReadOnly designedLandingMaterialPiecesButton As New Button With {
        .Name = "BridgeConeStairDesignedProfileLandingPiecesButton",
        .Text = "Плиты площадки…",
        .MinimumSize = New Size(148, 30)
    }
    Private ReadOnly designedFitLandingWidthsButton As New Button With {
        .Name = "BridgeConeStairDesignedFitLandingWidthsButton",
        .Text = "Расширить площадки до ширины лестницы"
    }
    ''' <summary>
    ''' Combo used to choose how many digits the designed profile shows.
    ''' </summary>
    Private ReadOnly designedDisplayPrecisionCombo As New ComboBox With {
        .Name = "BridgeConeStairDesignedDisplayPrecisionCombo"
    }
    Private ReadOnly designedRoundButton As New Button With {
        .Name = "BridgeConeStairDesignedRoundButton",
        .Text = "Округлить профиль"
    }
    ''' <summary>
    ''' Flags for the designed-profile editor; all start False.
    ''' </summary>
    Private designedProfileLoading As Boolean
    Private designedProfileOperationRead As Boolean
    Private designedProfileSegmentId As String
    Private designedProfileNodeId As String
    ''' <summary>
    ''' Integer counter paired with the pending flag below; it starts at 0.
    ''' </summary>
    Private designedSegmentRestoreGeneration As Integer
    Private designedSegmentRestorePending As Boolean
    Private designedGridStairId As String
    Private designedGridLayoutIdentity As String
    ''' <summary>
    ''' Stays Nothing until a list is assigned.
    ''' </summary>
    Private cachedDesignedGridStations As List(Of Double)
    ''' <summary>
    ''' The baseline strings start as String.Empty rather than Nothing, so they can be compared with
    ''' TextBox.Text, which returns an empty string for an empty box.
    ''' </summary>
    Private designedNodeStationBaseline As String = String.Empty
    Private designedNodeElevationBaseline As String = String.Empty
    Private designedStepCountBaseline As String = String.Empty
    Private designedThicknessBaseline As String = String.Empty
    Private designedLandingWidthBaseline As String = String.Empty
    Private designedMarkBaseline As String = String.Empty
    Private designedStartWalkingElevationBaseline As String = String.Empty
    Private designedEndWalkingElevationBaseline As String = String.Empty
    ''' <summary>
    ''' The landing-thickness flags start False.
    ''' </summary>
    Private designedLandingThicknessAuthored As Boolean
    Private designedLandingThicknessUpdating As Boolean
    Private designedSupportReadPublishedOnly As Boolean
    ''' <summary>
    ''' The profileDrag fields keep the state at the start of a profile handle drag: station,
    ''' elevation, parameters, geometry, status text, colour and the selected segment and node ids.
    ''' The LastValid pair stores the most recent accepted parameters and geometry.
    ''' </summary>
    Private profileDragActive As Boolean
    Private profileDragKind As BridgeConeStairProfileHandleKind
    Private profileDragId As String
    Private profileDragOriginalStation As Double
    Private profileDragOriginalElevation As Double
    Private profileDragOriginal As BridgeConeStairDesignParameters
    Private profileDragOriginalGeometry As BridgeConeStairGeometryResult
    Private profileDragOriginalDetailGeometry As BridgeConeStairGeometryResult
    Private profileDragLastValid As BridgeConeStairDesignParameters
    Private profileDragLastValidGeometry As BridgeConeStairGeometryResult
    Private profileDragOriginalStatus As String
    Private profileDragOriginalStatusColor As Color
    Private profileDragOriginalSegmentId As String
    Private profileDragOriginalNodeId As String

    ''' <summary>
    ''' Convenience overload that passes Nothing as the preview builder.
    ''' </summary>
    Public Sub New(cone As BridgeConeEndDesignParameters, geometry As BridgeConeDesignGeometryResult, Optional allowCadPick As Boolean = False)
        Me.New(cone, geometry, allowCadPick, Nothing)
    End Sub

    Public Sub New(
            cone As BridgeConeEndDesignParameters,
            geometry As BridgeConeDesignGeometryResult,
            allowCadPick As Boolean,
            stairPreviewBuilder As BridgeConeStairPreviewBuilder)
        ' Both arguments are checked before any field is assigned, so a null argument leaves no
        ' half-built dialog state behind.
        If cone Is Nothing Then Throw New ArgumentNullException(NameOf(cone))
        If geometry Is Nothing Then Throw New ArgumentNullException(NameOf(geometry))
        ' Cloned so the dialog edits its own copy. The caller's cone is only reflected through the
        ' clones returned by the properties.
        working = CloneCone(cone)
        ' Normalizes a missing list to an empty one, so later code can use Count and FindIndex
        ' without a null check.
        If working.Stairs Is Nothing Then working.Stairs = New List(Of BridgeConeStairDesignParameters)()
        baseGeometry = geometry
        Me.allowCadPick = allowCadPick
        Me.stairPreviewBuilder = stairPreviewBuilder
        ' Runs after every field is set, so that setup sees the cloned cone, the geometry, the CAD
        ' flag and the builder.
        InitializeDialog()
        BindList()
        If working.Stairs.Count > 0 Then
            ' A ListBox throws ArgumentOutOfRangeException when index 0 is set while it has no
            ' items, so this relies on BindList having filled it. Setting the index also raises
            ' SelectedIndexChanged.
            stairList.SelectedIndex = 0
        Else
            ' With no stairs there is nothing to select, so the editor is cleared instead.
            ClearEditor()
        End If
    End Sub
    ''' <summary>
    ''' Reading this has side effects: every read pulls the editor's pending values into `working`
    ''' and revalidates all stairs before cloning. Because a clone is returned, changes to the
    ''' result never reach the dialog.
    ''' </summary>
    Public ReadOnly Property Parameters As BridgeConeEndDesignParameters
        Get
            CommitCurrent()
            ValidateAll()
            Return CloneCone(working)
        End Get
    End Property

    ''' <summary>
    ''' Unlike Parameters, this neither commits nor validates. It returns a clone of the draft if
    ''' one exists, otherwise of `working`.
    ''' </summary>
    Public ReadOnly Property DraftParameters As BridgeConeEndDesignParameters
        Get
            Return CloneCone(If(draftValue, working))
        End Get
    End Property

    Public ReadOnly Property RequestedStairPlacement As Boolean
        Get
            Return requestedPlacementValue
        End Get
    End Property

    Public ReadOnly Property RequestedStairPlacementId As String
        Get
            Return requestedStairIdValue
        End Get
    End Property

    ''' <summary>
    ''' Friend, so only code in the same assembly can read it.
    ''' </summary>
    Friend ReadOnly Property IsPlanPlacementActive As Boolean
        Get
            Return planPlacementActive
        End Get
    End Property

    ''' <summary>
    ''' The id match ignores case, for example "a1" finds a stair with id "A1". The position in
    ''' `working.Stairs` is used directly as the ListBox index, which assumes both lists share the
    ''' same order. When no stair matches, the current selection stays as it is.
    ''' </summary>
    Public Sub SelectStair(stairId As String)
        Dim index As Integer = working.Stairs.FindIndex(Function(item) String.Equals(item.Id, stairId, StringComparison.OrdinalIgnoreCase))
        If index >= 0 Then stairList.SelectedIndex = index
    End Sub

    ''' <summary>
    ''' Pending preview work is cancelled before its timer is disposed. The style and tooltip are
    ''' disposed here because the dialog created them as plain fields; the base class then handles
    ''' the form's controls.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            CancelPendingPreview()
            previewTimer.Dispose()
            contentToolTip.Dispose()
            modernStyle.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
