' Holds the shared vocabulary of the drawing core: enums for annotation freshness and grouping,
' model topology, projection anchors and issues, dimensions, snapping, sections, quantities,
' sheets and reference resolution. Two disposable source interfaces supply the data drawings read;
' both raise Changed, UpdateStarted and UpdateFinished and offer Capture, which takes a
' SupportScope and the previous SourceFrame and returns a SourceCapture. The projection source
' also passes a drawing kind and element references to Capture and can list selectable elements
' per scope.
Namespace DrawingCore

    Public Enum AssociationFreshness
        Current = 0
        Stale = 1
    End Enum

    Public Enum BridgePlanAnnotationGroup
        BridgeAxis = 0
        SupportAxes = 1
        SpanChain = 2
        AxisLength = 3
        SupportAxisElevations = 4
    End Enum

    Public Interface IProjectionDrawingSource
        Inherits IDisposable

        Event Changed As EventHandler
        Event UpdateStarted As EventHandler
        Event UpdateFinished As EventHandler
        ''' <summary>
        ''' Returns SupportDrawingSelection items, the same type ISupportDrawingSource.GetSupports
        ''' returns, so bridge and support lists share one item type.
        ''' </summary>
        Function GetBridges() As IReadOnlyList(Of SupportDrawingSelection)
        Function GetElements(scope As SupportScope) As IReadOnlyList(Of ProjectionElementChoice)
        ''' <summary>
        ''' Takes the frame from the previous capture along with the scope, drawing kind and element
        ''' references; ISupportDrawingSource.Capture takes the same first two arguments.
        ''' </summary>
        Function Capture(scope As SupportScope, previousFrame As SourceFrame, kind As ProjectionDrawingKind, references As IEnumerable(Of SourceElementReference)) As SourceCapture
    End Interface

    Public Interface ISupportDrawingSource
        Inherits IDisposable

        Event Changed As EventHandler
        Event UpdateStarted As EventHandler
        Event UpdateFinished As EventHandler
        Function GetSupports() As IReadOnlyList(Of SupportDrawingSelection)
        Function Capture(scope As SupportScope, previousFrame As SourceFrame) As SourceCapture
    End Interface

    ''' <summary>
    ''' SmoothSeam (1) and AuthorHidden (2) are separate bits, so an edge with both has value 3;
    ''' None is 0.
    ''' </summary>
    <Flags>
    Public Enum ModelTopologyEdgeFlags
        None = 0
        SmoothSeam = 1
        AuthorHidden = 2
    End Enum

    Public Enum ModelTopologyKind
        Unknown = 0
        CompleteBrep = 1
    End Enum

    ''' <summary>
    ''' ModelEdgePoint (5) and ProjectedIntersection (6) come after the plan and section kinds, so
    ''' any code that stores these numbers must keep each value fixed.
    ''' </summary>
    Public Enum ProjectionAnchorKind
        ModelVertex = 0
        ModelEdgeMidpoint = 1
        PlanCircleCenter = 2
        PlanCurvePoint = 3
        SectionContourPoint = 4
        ModelEdgePoint = 5
        ProjectedIntersection = 6
    End Enum

    ''' <summary>
    ''' Shares names with ReferenceResolutionKind but not numbers: Missing is 0 here and 2 there,
    ''' and [Error] is 7 against 5, so convert by name rather than by casting.
    ''' </summary>
    Public Enum ProjectionAnnotationIssueKind
        Missing = 0
        ReplacementCandidate = 1
        Ambiguous = 2
        Incompatible = 3
        NotInView = 4
        ViewUnavailable = 5
        EmptyGeometry = 6
        [Error] = 7
    End Enum

    Friend Enum ProjectionDimensionEmitterPolicy
        BasicAutomatic = 0
        ProjectionWithOverrun = 1
    End Enum

    Public Enum ProjectionDimensionGroupMode
        Line = 0
        Stair = 1
    End Enum

    Public Enum ProjectionDimensionOrientation
        Horizontal = 0
        Vertical = 1
    End Enum

    Public Enum ProjectionDrawingKind
        BridgePlan = 0
        ElementOrthographic = 1
    End Enum

    ''' <summary>
    ''' InheritGlobal is 0, so a mode left unset takes that value.
    ''' </summary>
    Public Enum ProjectionHiddenLineMode
        InheritGlobal = 0
        Show = 1
        Hide = 2
    End Enum

    Public Enum ProjectionKind
        Front = 0
        Top = 1
        Left = 2
        Isometric = 3
    End Enum

    Public Enum ProjectionLevelDatumMode
        Absolute = 0
        Relative = 1
    End Enum

    Public Enum ProjectionPlanCurvePointRole
        Start = 0
        [End] = 1
        Midpoint = 2
        Parameter = 3
    End Enum

    ''' <summary>
    ''' Only partly aligned with ProjectionPlanCurvePointRole: None takes 0 here, so Start is 1 here
    ''' but 0 in the role enum.
    ''' </summary>
    Friend Enum ProjectionPlanCurveSnapKind
        None = 0
        Start = 1
        [End] = 2
        Midpoint = 3
        Vertex = 4
        SegmentMidpoint = 5
        Nearest = 6
    End Enum

    Public Enum ProjectionPlanLinePattern
        Solid = 0
        Dashed = 1
        DashDot = 2
    End Enum

    Public Enum ProjectionPlanOwnershipMode
        ExactOwners = 0
        RequiresAllOwners = 1
        AllOnly = 2
        [Global] = 3
    End Enum

    Public Enum ProjectionPlanSourceKind
        SpecialPlan = 0
        TopContour = 1
        GlobalAxis = 2
    End Enum

    Public Enum ProjectionSectionMode
        None = 0
        SectionOnly = 1
        BeamRowSectionOnly = 2
    End Enum

    Public Enum ProjectionSelectionMode
        All = 0
        Selected = 1
    End Enum

    Friend Enum ProjectionSnapKind
        Node = 0
        Endpoint = 1
        Midpoint = 2
        Center = 3
        Intersection = 4
        Nearest = 5
    End Enum

    ''' <summary>
    ''' Each ProjectionSnapKind has a bit here at 2 to the power of its value: Node 0 is 1, Center 3
    ''' is 8, Nearest 5 is 32; All = 63 sets all six bits.
    ''' </summary>
    <Flags>
    Friend Enum ProjectionSnapModes
        None = 0
        Node = 1
        Endpoint = 2
        Midpoint = 4
        Center = 8
        Intersection = 16
        Nearest = 32
        All = 63
    End Enum

    Public Enum QuantityKind
        Count = 0
        Length = 1
        Area = 2
        Volume = 3
        Mass = 4
    End Enum

    Public Enum QuantityStatus
        Calculated = 0
        NotCalculated = 1
    End Enum

    ''' <summary>
    ''' Matches QuantityKind value for value: Count 0 with Piece 0, Length 1 with Metre 1, up to
    ''' Mass 4 with Kilogram 4.
    ''' </summary>
    Public Enum QuantityUnit
        Piece = 0
        Metre = 1
        SquareMetre = 2
        CubicMetre = 3
        Kilogram = 4
    End Enum

    ''' <summary>
    ''' Exact is 0, so a default value reads as an exact match.
    ''' </summary>
    Public Enum ReferenceResolutionKind
        Exact = 0
        ReplacementCandidate = 1
        Missing = 2
        Ambiguous = 3
        Incompatible = 4
        ''' <summary>
        ''' [Error] is bracketed because Error is a Visual Basic keyword.
        ''' </summary>
        [Error] = 5
    End Enum

    Public Enum SectionAxis
        X = 0
        Y = 1
        Z = 2
    End Enum

    Public Enum SectionDirection
        Positive = 0
        Negative = 1
    End Enum

    Public Enum SectionElementRole
        CutSurface = 0
        VisibleBeyondPlane = 1
        ShownUncut = 2
    End Enum

    Public Enum SectionViewMode
        SectionOnly = 0
        CutWithBackground = 1
    End Enum

    ''' <summary>
    ''' Same three values 0 to 2 as SectionAxis, but a separate type, so converting between them
    ''' needs an explicit cast.
    ''' </summary>
    Public Enum SemanticAxis
        X = 0
        Y = 1
        Z = 2
    End Enum

    Public Enum SemanticExtremum
        Minimum = 0
        Maximum = 1
    End Enum

    Friend Enum SheetCurveClearanceResult
        Clear = 0
        Intersects = 1
        Unresolved = 2
    End Enum

    Public Enum SheetFormatKind
        A4 = 0
        A3 = 1
        A2 = 2
        A1 = 3
        A0 = 4
        A4Modules = 5
    End Enum

    Public Enum SheetOrientation
        Portrait = 0
        Landscape = 1
    End Enum

    ''' <summary>
    ''' Legacy is 0, so an unset title profile reads as Legacy.
    ''' </summary>
    Public Enum SheetTitleProfile
        Legacy = 0
        Spds = 1
        Eskd = 2
    End Enum

    Public Enum SourceRepresentation
        SupportAxis = 0
        Model = 1
        Metadata = 2
        PlanGeometry = 3
    End Enum

    Public Enum SupportViewKind
        Front = 0
        Section = 1
    End Enum

End Namespace
