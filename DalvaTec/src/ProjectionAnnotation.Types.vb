' Defines the contracts and enums of the interactive projection annotation editor, built on
' DrawingCore types. IProjectionAnnotationCanvasHost carries what the canvas works with: the
' current pick stage and preview, hit tests on paper points, acceptance of picks and placement
' points, and the plan and apply steps of annotation and dimension drags. The workspace interfaces
' split editing into a captured basis of settings, annotations and element choices, a disposable
' candidate holding a sheet build result, and a host that builds candidates from a basis and
' commits them. The remaining enums name grip kinds, palette commands, pick stages and snap
' glyphs.
Imports DalvaTec.DrawingCore

''' <summary>
''' The Graphics, client rectangle, zoom factor and offset are passed on each Draw call, not held by
''' the scene contract.
''' </summary>
Friend Interface IPreviewVectorScene
    Sub Draw(graphics As System.Drawing.Graphics, client As System.Drawing.Rectangle, zoom As Double, offset As System.Drawing.PointF)
End Interface

Friend Interface IProjectionAnnotationCanvasHost
    ReadOnly Property PickStage As ProjectionElementPickStage
    ReadOnly Property SelectedAnnotationViewId As String
    ReadOnly Property AnnotationViewSwitchVisible As Boolean
    ReadOnly Property FirstProjectionPickCandidate As ProjectionPickCandidate
    ReadOnly Property LeaderPickAnchor As ProjectionLeaderPickAnchor
    ''' <summary>
    ''' CurrentAnnotationId is the only settable property; every other property of this interface is
    ''' read-only.
    ''' </summary>
    Property CurrentAnnotationId As String
    Event CanvasInvalidated As EventHandler
    Function CanActivateAnnotationView(viewId As String) As Boolean
    Function TryActivateAnnotationView(viewId As String) As Boolean
    ''' <summary>
    ''' Grip and drag methods take the ProjectionSheetBuildResult the caller holds as
    ''' expectedResult, and CurrentPreviewResult returns the one the host now holds; this getter
    ''' fills grip through ByRef and reports success as its Boolean.
    ''' </summary>
    Function TryGetAnnotationAnchorGrip(expectedResult As ProjectionSheetBuildResult, ByRef grip As ProjectionAnnotationAnchorGrip) As Boolean
    Function TryBeginAnnotationAnchorGrip(grip As ProjectionAnnotationAnchorGrip, expectedResult As ProjectionSheetBuildResult) As Boolean
    Function TryGetAnnotationAnchorRepickGuide(candidatePaperPoint As PaperPoint2, ByRef guide As ProjectionAnnotationAnchorRepickGuide) As Boolean
    Function TryBeginAnnotationDrag(annotationId As String, expectedResult As ProjectionSheetBuildResult) As Boolean
    Function TryBeginDimensionDrag(dimensionKey As String, expectedResult As ProjectionSheetBuildResult) As Boolean
    Sub EndDimensionDrag(dimensionKey As String, expectedResult As ProjectionSheetBuildResult)
    Function CurrentPreviewResult() As ProjectionSheetBuildResult
    Function CurrentPreviewDocument() As SheetDocument
    ''' <summary>
    ''' A hit test can yield several candidates, while AcceptProjectionPick takes one
    ''' ProjectionPickCandidate, so the caller chooses among them.
    ''' </summary>
    Function HitTestProjection(paperPoint As PaperPoint2, tolerancePaperMm As Double) As IReadOnlyList(Of ProjectionPickCandidate)
    Function AcceptProjectionPick(candidate As ProjectionPickCandidate) As Boolean
    Function AcceptDimensionPlacementPoint(paperPoint As PaperPoint2) As Boolean
    Function AcceptLevelPlacementPoint(paperPoint As PaperPoint2) As Boolean
    ''' <summary>
    ''' Pairs with AcceptDimensionPlacementPoint and AcceptLevelPlacementPoint: these take the same
    ''' paper point but return a SheetDocument drawn with the given renderer instead of a Boolean.
    ''' </summary>
    Function CreateDimensionPlacementInk(inkRenderer As ProjectionSheetRenderer, paperPoint As PaperPoint2) As SheetDocument
    Function CreateLevelPlacementInk(inkRenderer As ProjectionSheetRenderer, paperPoint As PaperPoint2) As SheetDocument
    Function AcceptLeaderTextPoint(paperPoint As PaperPoint2) As Boolean
    Function AcceptFreeTextPoint(paperTopLeft As PaperPoint2) As Boolean
    ''' <summary>
    ''' Planning and applying are separate calls keyed by the same id: the Plan methods turn a raw
    ''' delta, tolerance and bypass flag into a ProjectionAnnotationCanvasOffsetPlan, and the
    ''' TryApply methods take a plain delta.
    ''' </summary>
    Function PlanCanvasOffset(annotationId As String, rawDelta As PaperPoint2, tolerancePaperMm As Double, bypass As Boolean) As ProjectionAnnotationCanvasOffsetPlan
    Function PlanDimensionOffset(dimensionKey As String, rawDelta As PaperPoint2, tolerancePaperMm As Double, bypass As Boolean) As ProjectionAnnotationCanvasOffsetPlan
    Sub ReportCanvasError(message As String)
    Function TryApplyCanvasOffset(annotationId As String, delta As PaperPoint2) As Boolean
    Function TryApplyDimensionOffset(dimensionKey As String, delta As PaperPoint2) As Boolean
    Sub CancelProjectionPick()
    Function ProjectionPickIsCurrent() As Boolean
    Function ProjectionPickCaption(candidate As ProjectionPickCandidate) As String
End Interface

''' <summary>
''' Bundles the settings, annotations and element choices that BuildCandidate receives as one basis.
''' </summary>
Friend Interface IProjectionAnnotationWorkspaceBasis
    ReadOnly Property Settings As ProjectionDrawingSettings
    ReadOnly Property Annotations As ProjectionAnnotationDocument
    ReadOnly Property Choices As IReadOnlyList(Of ProjectionElementChoice)
End Interface

''' <summary>
''' Exposes IsDisposed beside Result, so a holder can check the candidate's state before reading it.
''' </summary>
Friend Interface IProjectionAnnotationWorkspaceCandidate
    Inherits IDisposable

    ReadOnly Property Result As ProjectionSheetBuildResult
    ReadOnly Property IsDisposed As Boolean
End Interface

''' <summary>
''' The methods chain by type: CaptureBasis returns the basis that ValidateBasis,
''' IsDefinitionCurrent and BuildCandidate accept, and BuildCandidate returns the candidate
''' CommitCandidate accepts; annotations are passed separately from the basis.
''' </summary>
Friend Interface IProjectionAnnotationWorkspaceHost
    Function CaptureBasis() As IProjectionAnnotationWorkspaceBasis
    Sub ValidateBasis(basis As IProjectionAnnotationWorkspaceBasis)
    Function IsDefinitionCurrent(basis As IProjectionAnnotationWorkspaceBasis) As Boolean
    Function BuildCandidate(basis As IProjectionAnnotationWorkspaceBasis, annotations As ProjectionAnnotationDocument) As IProjectionAnnotationWorkspaceCandidate
    Sub CommitCandidate(candidate As IProjectionAnnotationWorkspaceCandidate)
    Sub Refresh()
End Interface

''' <summary>
''' Leader is 0, so an unset grip kind reads as Leader.
''' </summary>
Friend Enum ProjectionAnnotationAnchorGripKind
    Leader = 0
    TopLevel = 1
    SideLevel = 2
End Enum

Friend Enum ProjectionAnnotationPaletteCommand
    SelectTool = 0
    AutomaticDimensions = 1
    LinearDimension = 2
    Leader = 3
    LevelMark = 4
    FreeText = 5
    Undo = 6
    Redo = 7
End Enum

Friend Enum ProjectionAnnotationPropertiesLayoutMode
    BookWide = 0
    LabCompact = 1
End Enum

''' <summary>
''' First = 0 and Second = 1 are one below the DimensionFirst (1) and DimensionSecond (2) pick
''' stages.
''' </summary>
Friend Enum ProjectionDimensionTerminal
    First = 0
    Second = 1
End Enum

''' <summary>
''' None is 0, the stage PickStage reads when no pick is under way; each other value names one step
''' of a multi-click placement.
''' </summary>
Friend Enum ProjectionElementPickStage
    None = 0
    DimensionFirst = 1
    DimensionSecond = 2
    LeaderAnchor = 3
    LeaderText = 4
    LevelAnchor = 5
    FreeTextPosition = 6
    DimensionPlacement = 7
    LevelPlacement = 8
End Enum

''' <summary>
''' Seven glyph shapes, 0 to 6, set against six ProjectionSnapKind values, so there is no one-to-one
''' cast between the two.
''' </summary>
Friend Enum ProjectionSnapGlyphKind
    CirclePlus = 0
    Square = 1
    Triangle = 2
    Circle = 3
    Hourglass = 4
    Cross = 5
    BoxedCross = 6
End Enum
