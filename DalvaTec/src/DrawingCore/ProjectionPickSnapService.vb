' Holds the immutable records used to pick and snap points on projected drawing views, plus
' helpers that check snap-mode masks and views. Each constructor checks its arguments at once and
' throws on bad input, so a built object always meets its rules. ProjectionPickElement carries an
' element's reference, revision and bounds. ProjectionPickSegment wraps such an element together
' with exact snap points, and each point's witness revision must match the element's revision. A
' source trace can be attached to a segment once, after construction. Views are limited to Front,
' Top and Left, and the shorter constructors derive the view id from the view kind.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic
Imports System.Collections.ObjectModel

Namespace DrawingCore

''' <summary>
''' Stateless helpers that treat ProjectionSnapModes as a bit mask and turn anchor witnesses into
''' snap kinds; the private constructor blocks instances.
''' </summary>
Friend NotInheritable Class ProjectionSnapModeUtility

    Private Sub New()
    End Sub

    Friend Shared Sub Validate(
        ByVal modes As ProjectionSnapModes,
        ByVal parameterName As String)
        ' Masking with Not All keeps only bits outside the known set, so None and any mix of known
        ' flags pass, while a mask carrying even one extra unknown bit throws.
        If (modes And Not ProjectionSnapModes.All) <> ProjectionSnapModes.None Then
            Throw New ArgumentOutOfRangeException(parameterName)
        End If
    End Sub

    ''' <summary>
    ''' Tests the single flag that ModeFor gives for the kind, so an unknown kind throws instead of
    ''' returning False.
    ''' </summary>
    Friend Shared Function IsEnabled(
        ByVal modes As ProjectionSnapModes,
        ByVal kind As ProjectionSnapKind) As Boolean
        Return (modes And ModeFor(kind)) <> ProjectionSnapModes.None
    End Function

    ''' <summary>
    ''' Maps each snap kind to its one flag; unknown values throw rather than falling back to a
    ''' default flag.
    ''' </summary>
    Friend Shared Function ModeFor(ByVal kind As ProjectionSnapKind) As ProjectionSnapModes
        Select Case kind
            Case ProjectionSnapKind.Node
                Return ProjectionSnapModes.Node
            Case ProjectionSnapKind.Endpoint
                Return ProjectionSnapModes.Endpoint
            Case ProjectionSnapKind.Midpoint
                Return ProjectionSnapModes.Midpoint
            Case ProjectionSnapKind.Center
                Return ProjectionSnapModes.Center
            Case ProjectionSnapKind.Intersection
                Return ProjectionSnapModes.Intersection
            Case ProjectionSnapKind.Nearest
                Return ProjectionSnapModes.Nearest
            Case Else
                Throw New ArgumentOutOfRangeException(NameOf(kind))
        End Select
    End Function

    ''' <summary>
    ''' Chooses the snap kind a witness stands for, and the caller can test the result with
    ''' IsEnabled. A missing witness falls back to Nearest instead of failing, but an unknown anchor
    ''' kind throws.
    ''' </summary>
    Friend Shared Function Infer(
        ByVal witness As ProjectionAnchorWitness,
        ByVal planCurveSnapKind As ProjectionPlanCurveSnapKind) As ProjectionSnapKind
        If witness Is Nothing Then
            Return ProjectionSnapKind.Nearest
        End If

        Select Case witness.Kind
            Case ProjectionAnchorKind.ModelVertex
                Return ProjectionSnapKind.Node
            Case ProjectionAnchorKind.ModelEdgeMidpoint
                Return ProjectionSnapKind.Midpoint
            ' Section contour points and edge points are arbitrary positions on geometry, so they
            ' only count as nearest-point snaps.
            Case ProjectionAnchorKind.SectionContourPoint,
                ProjectionAnchorKind.ModelEdgePoint
                Return ProjectionSnapKind.Nearest
            Case ProjectionAnchorKind.PlanCircleCenter
                Return ProjectionSnapKind.Center
            Case ProjectionAnchorKind.PlanCurvePoint
                ' Only plan curve points use the second argument. For example, a PlanCurvePoint
                ' witness with End gives Endpoint, with Vertex gives Node, and with None or any
                ' unlisted value gives Nearest.
                Select Case planCurveSnapKind
                    Case ProjectionPlanCurveSnapKind.Start,
                        ProjectionPlanCurveSnapKind.End
                        Return ProjectionSnapKind.Endpoint
                    Case ProjectionPlanCurveSnapKind.Vertex
                        Return ProjectionSnapKind.Node
                    Case ProjectionPlanCurveSnapKind.Midpoint,
                        ProjectionPlanCurveSnapKind.SegmentMidpoint
                        Return ProjectionSnapKind.Midpoint
                    Case Else
                        Return ProjectionSnapKind.Nearest
                End Select
            Case ProjectionAnchorKind.ProjectedIntersection
                Return ProjectionSnapKind.Intersection
            Case Else
                Throw New ArgumentOutOfRangeException(NameOf(witness))
        End Select
    End Function

End Class

''' <summary>
''' Axis-aligned box given as a minimum and maximum per axis; it is fixed once built. A flat box is
''' allowed, for example minimumZ = maximumZ = 0.
''' </summary>
Friend NotInheritable Class ProjectionElementBounds

    Private _MinimumX As Double
    Private _MaximumX As Double
    Private _MinimumY As Double
    Private _MaximumY As Double
    Private _MinimumZ As Double
    Private _MaximumZ As Double

    Public Sub New(
        ByVal minimumX As Double,
        ByVal maximumX As Double,
        ByVal minimumY As Double,
        ByVal maximumY As Double,
        ByVal minimumZ As Double,
        ByVal maximumZ As Double)
        ' Axes are checked in X, Y, Z order, so the first failing axis names the parameter in the
        ' exception.
        ValidateRange(minimumX, maximumX, NameOf(minimumX), NameOf(maximumX))
        ValidateRange(minimumY, maximumY, NameOf(minimumY), NameOf(maximumY))
        ValidateRange(minimumZ, maximumZ, NameOf(minimumZ), NameOf(maximumZ))
        _MinimumX = minimumX
        _MaximumX = maximumX
        _MinimumY = minimumY
        _MaximumY = maximumY
        _MinimumZ = minimumZ
        _MaximumZ = maximumZ
    End Sub

    Friend ReadOnly Property MinimumX As Double
        Get
            Return _MinimumX
        End Get
    End Property

    Friend ReadOnly Property MaximumX As Double
        Get
            Return _MaximumX
        End Get
    End Property

    Friend ReadOnly Property MinimumY As Double
        Get
            Return _MinimumY
        End Get
    End Property

    Friend ReadOnly Property MaximumY As Double
        Get
            Return _MaximumY
        End Get
    End Property

    Friend ReadOnly Property MinimumZ As Double
        Get
            Return _MinimumZ
        End Get
    End Property

    Friend ReadOnly Property MaximumZ As Double
        Get
            Return _MaximumZ
        End Get
    End Property

    ''' <summary>
    ''' Finiteness is checked before order because every comparison with NaN is False, so maximum
    ''' &lt; minimum alone would let a NaN bound through.
    ''' </summary>
    Private Shared Sub ValidateRange(
        ByVal minimum As Double,
        ByVal maximum As Double,
        ByVal minimumName As String,
        ByVal maximumName As String)
        ValidateFinite(minimum, minimumName)
        ValidateFinite(maximum, maximumName)
        ' Equal bounds pass; only a maximum strictly below its minimum is refused, and the
        ' exception names the maximum.
        If maximum < minimum Then
            Throw New ArgumentOutOfRangeException(maximumName)
        End If
    End Sub

    Private Shared Sub ValidateFinite(
        ByVal value As Double,
        ByVal parameterName As String)
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
            Throw New ArgumentOutOfRangeException(parameterName)
        End If
    End Sub

End Class

''' <summary>
''' Section contour segment placed on paper, keeping its descriptor and both end points.
''' </summary>
Friend NotInheritable Class ProjectionPickSectionSegment

    Private _Descriptor As ProjectionEmittedSectionContourSegment
    Private _PaperA As PaperPoint2
    Private _PaperB As PaperPoint2

    Friend Sub New(
        ByVal descriptor As ProjectionEmittedSectionContourSegment,
        ByVal paperA As PaperPoint2,
        ByVal paperB As PaperPoint2)
        If descriptor Is Nothing Then
            Throw New ArgumentNullException(NameOf(descriptor))
        End If
        If paperA Is Nothing Then
            Throw New ArgumentNullException(NameOf(paperA))
        End If
        If paperB Is Nothing Then
            Throw New ArgumentNullException(NameOf(paperB))
        End If
        ' The zero-length test uses exact equality, so end points that differ by any tiny amount
        ' are accepted.
        If paperA.X = paperB.X AndAlso paperA.Y = paperB.Y Then
            Throw New ArgumentException("Сегмент выбора должен иметь ненулевую длину.", NameOf(paperB))
        End If

        _Descriptor = descriptor
        _PaperA = paperA
        _PaperB = paperB
    End Sub

    Friend ReadOnly Property Descriptor As ProjectionEmittedSectionContourSegment
        Get
            Return _Descriptor
        End Get
    End Property

    Friend ReadOnly Property PaperA As PaperPoint2
        Get
            Return _PaperA
        End Get
    End Property

    Friend ReadOnly Property PaperB As PaperPoint2
        Get
            Return _PaperB
        End Get
    End Property

End Class

''' <summary>
''' Pick target identity: the source reference, its revision and its local bounds.
''' </summary>
Friend NotInheritable Class ProjectionPickElement

    Private _Reference As SourceElementReference
    Private _SourceRevision As String
    Private _LocalBounds As ProjectionElementBounds

    Public Sub New(
        ByVal reference As SourceElementReference,
        ByVal sourceRevision As String,
        ByVal bounds As ProjectionElementBounds)
        If reference Is Nothing Then
            Throw New ArgumentNullException(NameOf(reference))
        End If
        If bounds Is Nothing Then
            Throw New ArgumentNullException(NameOf(bounds))
        End If

        _Reference = reference
        ' The stored revision is whatever ContractValidation.RequiredText returns for the
        ' argument. ProjectionPickSegment later compares it ordinally with witness and trace
        ' revisions.
        _SourceRevision = ContractValidation.RequiredText(sourceRevision, NameOf(sourceRevision))
        _LocalBounds = bounds
    End Sub

    Friend ReadOnly Property Reference As SourceElementReference
        Get
            Return _Reference
        End Get
    End Property

    Friend ReadOnly Property SourceRevision As String
        Get
            Return _SourceRevision
        End Get
    End Property

    Friend ReadOnly Property LocalBounds As ProjectionElementBounds
        Get
            Return _LocalBounds
        End Get
    End Property

End Class

''' <summary>
''' Pairs an anchor witness with its exact paper position. The revision is not checked here;
''' ProjectionPickSegment does that when the point is added to a segment.
''' </summary>
Friend NotInheritable Class ProjectionPickExactPoint

    Private _Witness As ProjectionAnchorWitness
    Private _ExactPaperPoint As PaperPoint2

    Public Sub New(
        ByVal witness As ProjectionAnchorWitness,
        ByVal exactPaperPoint As PaperPoint2)
        If witness Is Nothing Then
            Throw New ArgumentNullException(NameOf(witness))
        End If
        If exactPaperPoint Is Nothing Then
            Throw New ArgumentNullException(NameOf(exactPaperPoint))
        End If

        _Witness = witness
        _ExactPaperPoint = exactPaperPoint
    End Sub

    Friend ReadOnly Property Witness As ProjectionAnchorWitness
        Get
            Return _Witness
        End Get
    End Property

    Friend ReadOnly Property ExactPaperPoint As PaperPoint2
        Get
            Return _ExactPaperPoint
        End Get
    End Property

End Class

''' <summary>
''' Stateless view-id helpers limited to the Front, Top and Left projections.
''' </summary>
Friend NotInheritable Class ProjectionPickViewIdentity

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Any other projection kind yields Nothing. The convenience constructors pass that on, and
    ''' Validate then rejects the view before the Nothing id is ever examined.
    ''' </summary>
    Friend Shared Function CanonicalId(ByVal view As ProjectionKind) As String
        Select Case view
            Case ProjectionKind.Front
                Return "front"
            Case ProjectionKind.Top
                Return "top"
            Case ProjectionKind.Left
                Return "left"
            Case Else
                Return Nothing
        End Select
    End Function

    Friend Shared Function Validate(
        ByVal viewId As String,
        ByVal view As ProjectionKind) As String
        ' The view kind is checked first, so an unsupported view always raises
        ' ArgumentOutOfRangeException for view, whatever viewId holds.
        If view <> ProjectionKind.Front AndAlso
            view <> ProjectionKind.Top AndAlso
            view <> ProjectionKind.Left Then
            Throw New ArgumentOutOfRangeException(NameOf(view))
        End If
        Return SheetViewIdentity.Validate(viewId, view)
    End Function

End Class

''' <summary>
''' Exact pick point on plan geometry, keeping its view, paper position, typed witness and curve
''' snap sub-kind.
''' </summary>
Friend NotInheritable Class ProjectionPickPoint

    Private _Reference As SourceElementReference
    Private _ViewId As String
    Private _View As ProjectionKind
    Private _PaperPoint As PaperPoint2
    Private _Witness As ProjectionAnchorWitness
    Private _PlanCurveSnapKind As ProjectionPlanCurveSnapKind

    Public Sub New(
        ByVal reference As SourceElementReference,
        ByVal view As ProjectionKind,
        ByVal paperPoint As PaperPoint2,
        ByVal witness As ProjectionAnchorWitness)
        ' InferredCurveSnapKind runs before any argument check. A null witness gives None there
        ' and is rejected later by the full constructor.
        Me.New(
            reference,
            view,
            paperPoint,
            witness,
            InferredCurveSnapKind(witness))
    End Sub

    Friend Sub New(
        ByVal reference As SourceElementReference,
        ByVal view As ProjectionKind,
        ByVal paperPoint As PaperPoint2,
        ByVal witness As ProjectionAnchorWitness,
        ByVal planCurveSnapKind As ProjectionPlanCurveSnapKind)
        ' Fills in the canonical id for the view, so callers using this overload cannot supply
        ' their own view id.
        Me.New(
            reference,
            ProjectionPickViewIdentity.CanonicalId(view),
            view,
            paperPoint,
            witness,
            planCurveSnapKind)
    End Sub

    Friend Sub New(
        ByVal reference As SourceElementReference,
        ByVal viewId As String,
        ByVal view As ProjectionKind,
        ByVal paperPoint As PaperPoint2,
        ByVal witness As ProjectionAnchorWitness,
        ByVal planCurveSnapKind As ProjectionPlanCurveSnapKind)
        ' Checks run in this order: reference, plan representation, view and id, paper point,
        ' witness kind, enum range, and then whether the witness and the snap kind agree.
        If reference Is Nothing Then
            Throw New ArgumentNullException(NameOf(reference))
        End If
        If reference.Representation <> SourceRepresentation.PlanGeometry Then
            Throw New ArgumentException(
                "Точная точка плана требует ссылку на плановую геометрию.",
                NameOf(reference))
        End If
        ProjectionPickViewIdentity.Validate(viewId, view)
        If paperPoint Is Nothing Then
            Throw New ArgumentNullException(NameOf(paperPoint))
        End If
        ' Only the two plan anchor kinds are accepted, because Infer reads the sub-kind only for
        ' PlanCurvePoint and maps PlanCircleCenter to Center.
        If witness Is Nothing OrElse
            (witness.Kind <> ProjectionAnchorKind.PlanCircleCenter AndAlso
             witness.Kind <> ProjectionAnchorKind.PlanCurvePoint) Then
            Throw New ArgumentException(
                "Точная точка плана требует типизированный якорь плановой геометрии.",
                NameOf(witness))
        End If
        ContractValidation.ValidateEnum(planCurveSnapKind, NameOf(planCurveSnapKind))
        ' A circle center must carry None; for example, PlanCircleCenter with Start throws.
        ' PlanCurvePoint with None is allowed, and Infer then treats it as Nearest.
        If witness.Kind = ProjectionAnchorKind.PlanCircleCenter AndAlso
            planCurveSnapKind <> ProjectionPlanCurveSnapKind.None Then
            Throw New ArgumentException(
                "Центр окружности не может иметь вид привязки кривой.",
                NameOf(planCurveSnapKind))
        End If

        _Reference = reference
        _ViewId = viewId
        _View = view
        _PaperPoint = paperPoint
        _Witness = witness
        _PlanCurveSnapKind = planCurveSnapKind
    End Sub

    Friend ReadOnly Property Reference As SourceElementReference
        Get
            Return _Reference
        End Get
    End Property

    Friend ReadOnly Property ViewId As String
        Get
            Return _ViewId
        End Get
    End Property

    Friend ReadOnly Property View As ProjectionKind
        Get
            Return _View
        End Get
    End Property

    Friend ReadOnly Property PaperPoint As PaperPoint2
        Get
            Return _PaperPoint
        End Get
    End Property

    Friend ReadOnly Property Witness As ProjectionAnchorWitness
        Get
            Return _Witness
        End Get
    End Property

    Friend ReadOnly Property PlanCurveSnapKind As ProjectionPlanCurveSnapKind
        Get
            Return _PlanCurveSnapKind
        End Get
    End Property

    ''' <summary>
    ''' Turns the witness's curve point role into a snap sub-kind. PlanCurve is read only after Kind
    ''' is confirmed to be PlanCurvePoint. Only Start, End and Midpoint map; other roles give None,
    ''' so Vertex and SegmentMidpoint can come only from the explicit overload.
    ''' </summary>
    Private Shared Function InferredCurveSnapKind(
        ByVal witness As ProjectionAnchorWitness) As ProjectionPlanCurveSnapKind
        If witness Is Nothing OrElse
            witness.Kind <> ProjectionAnchorKind.PlanCurvePoint Then
            Return ProjectionPlanCurveSnapKind.None
        End If

        Select Case witness.PlanCurve.PointRole
            Case ProjectionPlanCurvePointRole.Start
                Return ProjectionPlanCurveSnapKind.Start
            Case ProjectionPlanCurvePointRole.End
                Return ProjectionPlanCurveSnapKind.End
            Case ProjectionPlanCurvePointRole.Midpoint
                Return ProjectionPlanCurveSnapKind.Midpoint
        End Select
        Return ProjectionPlanCurveSnapKind.None
    End Function

End Class

''' <summary>
''' Rendered plan curve ready for picking in a view, with the frame, paper origin and scale
''' denominator that go with its placement on paper.
''' </summary>
Friend NotInheritable Class ProjectionPickCurve

    Private _Reference As SourceElementReference
    Private _ViewId As String
    Private _View As ProjectionKind
    Private _Frame As SourceFrame
    Private _PaperOrigin As PaperPoint2
    Private _ScaleDenominator As Double
    Private _RenderedCurve As ProjectionPlanRenderedAnchorCurve

    Friend Sub New(
        ByVal reference As SourceElementReference,
        ByVal view As ProjectionKind,
        ByVal frame As SourceFrame,
        ByVal paperOrigin As PaperPoint2,
        ByVal scaleDenominator As Double,
        ByVal renderedCurve As ProjectionPlanRenderedAnchorCurve)
        Me.New(
            reference,
            ProjectionPickViewIdentity.CanonicalId(view),
            view,
            frame,
            paperOrigin,
            scaleDenominator,
            renderedCurve)
    End Sub

    ''' <summary>
    ''' Checks the arguments in the same order as ProjectionPickPoint and also requires a plan
    ''' geometry reference.
    ''' </summary>
    Friend Sub New(
        ByVal reference As SourceElementReference,
        ByVal viewId As String,
        ByVal view As ProjectionKind,
        ByVal frame As SourceFrame,
        ByVal paperOrigin As PaperPoint2,
        ByVal scaleDenominator As Double,
        ByVal renderedCurve As ProjectionPlanRenderedAnchorCurve)
        If reference Is Nothing Then
            Throw New ArgumentNullException(NameOf(reference))
        End If
        If reference.Representation <> SourceRepresentation.PlanGeometry Then
            Throw New ArgumentException(
                "Кривая выбора требует ссылку на плановую геометрию.",
                NameOf(reference))
        End If
        ProjectionPickViewIdentity.Validate(viewId, view)
        If frame Is Nothing Then
            Throw New ArgumentNullException(NameOf(frame))
        End If
        If paperOrigin Is Nothing Then
            Throw New ArgumentNullException(NameOf(paperOrigin))
        End If
        ' The scale denominator must be finite and strictly positive; for example, 100 passes,
        ' while 0, -1 and NaN throw.
        If Double.IsNaN(scaleDenominator) OrElse
            Double.IsInfinity(scaleDenominator) OrElse
            scaleDenominator <= 0.0R Then
            Throw New ArgumentOutOfRangeException(NameOf(scaleDenominator))
        End If
        If renderedCurve Is Nothing Then
            Throw New ArgumentNullException(NameOf(renderedCurve))
        End If

        _Reference = reference
        _ViewId = viewId
        _View = view
        _Frame = frame
        _PaperOrigin = paperOrigin
        _ScaleDenominator = scaleDenominator
        _RenderedCurve = renderedCurve
    End Sub

    Friend ReadOnly Property Reference As SourceElementReference
        Get
            Return _Reference
        End Get
    End Property

    Friend ReadOnly Property ViewId As String
        Get
            Return _ViewId
        End Get
    End Property

    Friend ReadOnly Property View As ProjectionKind
        Get
            Return _View
        End Get
    End Property

    Friend ReadOnly Property Frame As SourceFrame
        Get
            Return _Frame
        End Get
    End Property

    Friend ReadOnly Property PaperOrigin As PaperPoint2
        Get
            Return _PaperOrigin
        End Get
    End Property

    Friend ReadOnly Property ScaleDenominator As Double
        Get
            Return _ScaleDenominator
        End Get
    End Property

    Friend ReadOnly Property RenderedCurve As ProjectionPlanRenderedAnchorCurve
        Get
            Return _RenderedCurve
        End Get
    End Property

End Class

''' <summary>
''' Projected edge segment in one view, with view-space and paper end points, a hidden flag, exact
''' snap points and an optional source trace. Unlike the section segment, no zero-length check is
''' made.
''' </summary>
Friend NotInheritable Class ProjectionPickSegment

    ''' <summary>
    ''' Read-only wrapper over a list filled in the constructor, so later changes to the caller's
    ''' sequence do not reach this segment.
    ''' </summary>
    Private ReadOnly exactPointsValue As ReadOnlyCollection(Of ProjectionPickExactPoint)
    ''' <summary>
    ''' The only field that can change after construction; it is set at most once by
    ''' AttachSourceTrace.
    ''' </summary>
    Private sourceTraceValue As SupportHiddenLineSourceTrace
    Private _Element As ProjectionPickElement
    Private _ViewId As String
    Private _View As ProjectionKind
    Private _ViewA As ViewPoint2
    Private _ViewB As ViewPoint2
    Private _PaperA As PaperPoint2
    Private _PaperB As PaperPoint2
    Private _IsHidden As Boolean

    Public Sub New(
        ByVal element As ProjectionPickElement,
        ByVal view As ProjectionKind,
        ByVal viewA As ViewPoint2,
        ByVal viewB As ViewPoint2,
        ByVal paperA As PaperPoint2,
        ByVal paperB As PaperPoint2,
        ByVal isHidden As Boolean)
        ' With no exact points given, an empty array is passed, so ExactPoints is empty and never
        ' Nothing.
        Me.New(
            element, view, viewA, viewB, paperA, paperB, isHidden, Array.Empty(Of ProjectionPickExactPoint)())
    End Sub

    Public Sub New(
        ByVal element As ProjectionPickElement,
        ByVal view As ProjectionKind,
        ByVal viewA As ViewPoint2,
        ByVal viewB As ViewPoint2,
        ByVal paperA As PaperPoint2,
        ByVal paperB As PaperPoint2,
        ByVal isHidden As Boolean,
        ByVal exactPoints As IEnumerable(Of ProjectionPickExactPoint))
        Me.New(
            element,
            ProjectionPickViewIdentity.CanonicalId(view),
            view,
            viewA,
            viewB,
            paperA,
            paperB,
            isHidden,
            exactPoints)
    End Sub

    Public Sub New(
        ByVal element As ProjectionPickElement,
        ByVal viewId As String,
        ByVal view As ProjectionKind,
        ByVal viewA As ViewPoint2,
        ByVal viewB As ViewPoint2,
        ByVal paperA As PaperPoint2,
        ByVal paperB As PaperPoint2,
        ByVal isHidden As Boolean,
        ByVal exactPoints As IEnumerable(Of ProjectionPickExactPoint))
        If element Is Nothing Then
            Throw New ArgumentNullException(NameOf(element))
        End If
        ProjectionPickViewIdentity.Validate(viewId, view)
        If viewA Is Nothing Then
            Throw New ArgumentNullException(NameOf(viewA))
        End If
        If viewB Is Nothing Then
            Throw New ArgumentNullException(NameOf(viewB))
        End If
        If paperA Is Nothing Then
            Throw New ArgumentNullException(NameOf(paperA))
        End If
        If paperB Is Nothing Then
            Throw New ArgumentNullException(NameOf(paperB))
        End If
        If exactPoints Is Nothing Then
            Throw New ArgumentNullException(NameOf(exactPoints))
        End If

        Dim pickExactPoints As List(Of ProjectionPickExactPoint) =
            New List(Of ProjectionPickExactPoint)()
        ' The sequence is enumerated once. Witness cannot be Nothing here because
        ' ProjectionPickExactPoint refuses a null witness.
        For Each exactPoint As ProjectionPickExactPoint In exactPoints
            If exactPoint Is Nothing Then
                Throw New ArgumentException(
                    "Коллекция содержит пустую точную точку.",
                    NameOf(exactPoints))
            End If
            ' Revisions are compared ordinally, so "r1" and "R1" do not match. One mismatch
            ' throws, and no segment is created.
            If Not String.Equals(
                    exactPoint.Witness.OwnerSourceRevision,
                    element.SourceRevision,
                    StringComparison.Ordinal) Then
                Throw New ArgumentException(
                    "Точная точка относится к другой ревизии элемента.",
                    NameOf(exactPoints))
            End If
            pickExactPoints.Add(exactPoint)
        Next

        _Element = element
        _ViewId = viewId
        _View = view
        _ViewA = viewA
        _ViewB = viewB
        _PaperA = paperA
        _PaperB = paperB
        _IsHidden = isHidden
        exactPointsValue =
            New ReadOnlyCollection(Of ProjectionPickExactPoint)(pickExactPoints)
    End Sub

    ''' <summary>
    ''' Attaches the trace of the source edge once. Nothing is ignored, so repeated Nothing calls do
    ''' no harm. A second real trace throws, and the trace must belong to this segment's element
    ''' reference and revision.
    ''' </summary>
    Friend Sub AttachSourceTrace(
        ByVal sourceTrace As SupportHiddenLineSourceTrace)
        If sourceTrace Is Nothing Then
            Return
        End If
        ' The set-once check runs before the ownership check, so a second attach throws
        ' InvalidOperationException even when the trace belongs to another element.
        If sourceTraceValue IsNot Nothing Then
            Throw New InvalidOperationException(
                "Трасса исходного ребра уже задана.")
        End If
        ' The reference is compared with ProjectionAnnotationValidation.ReferencesEqual and the
        ' revision ordinally. Both must match, or the trace is refused and the field stays
        ' unchanged.
        If Not ProjectionAnnotationValidation.ReferencesEqual(
                sourceTrace.OwnerReference,
                Element.Reference) OrElse
            Not String.Equals(
                sourceTrace.OwnerSourceRevision,
                Element.SourceRevision,
                StringComparison.Ordinal) Then
            Throw New ArgumentException(
                "Трасса исходного ребра относится к другому элементу.",
                NameOf(sourceTrace))
        End If

        sourceTraceValue = sourceTrace
    End Sub

    Friend ReadOnly Property Element As ProjectionPickElement
        Get
            Return _Element
        End Get
    End Property

    Friend ReadOnly Property ViewId As String
        Get
            Return _ViewId
        End Get
    End Property

    Friend ReadOnly Property View As ProjectionKind
        Get
            Return _View
        End Get
    End Property

    Friend ReadOnly Property ViewA As ViewPoint2
        Get
            Return _ViewA
        End Get
    End Property

    Friend ReadOnly Property ViewB As ViewPoint2
        Get
            Return _ViewB
        End Get
    End Property

    Friend ReadOnly Property PaperA As PaperPoint2
        Get
            Return _PaperA
        End Get
    End Property

    Friend ReadOnly Property PaperB As PaperPoint2
        Get
            Return _PaperB
        End Get
    End Property

    Friend ReadOnly Property IsHidden As Boolean
        Get
            Return _IsHidden
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing until AttachSourceTrace has stored a trace.
    ''' </summary>
    Friend ReadOnly Property SourceTrace As SupportHiddenLineSourceTrace
        Get
            Return sourceTraceValue
        End Get
    End Property

    ''' <summary>
    ''' Exposes the copied exact points in the order they were supplied; the list may be empty.
    ''' </summary>
    Friend ReadOnly Property ExactPoints As IReadOnlyList(Of ProjectionPickExactPoint)
        Get
            Return exactPointsValue
        End Get
    End Property

End Class

End Namespace
