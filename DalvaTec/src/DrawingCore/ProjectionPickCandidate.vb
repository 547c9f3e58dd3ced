' Holds one immutable candidate for a pick on a projection drawing, built either from a map
' element (or a bare source reference) or from a precomputed pick point. The element overloads
' chain downward: the view id comes from ProjectionPickViewIdentity.CanonicalId, and the snap kind
' is inferred from the anchor witness with no plan-curve snap, ending in the full element
' constructor. The point overloads copy the reference, view, hit point, witness and plan-curve
' snap kind straight from the point. Every path checks the owner map and the distance and passes
' the snap kind through ModeFor before any property is set.
Namespace DrawingCore
Friend NotInheritable Class ProjectionPickCandidate

    Friend Sub New(ownerMap As ProjectionPickMap, element As ProjectionPickElement, view As ProjectionKind, axis As SemanticAxis, suggestedExtremum As SemanticExtremum, paperHitPoint As PaperPoint2, distancePaperMm As Double, isHidden As Boolean)
        Me.New(ownerMap, element, view, axis, suggestedExtremum, paperHitPoint, distancePaperMm, isHidden, Nothing)
    End Sub
    Friend Sub New(ownerMap As ProjectionPickMap, element As ProjectionPickElement, view As ProjectionKind, axis As SemanticAxis, suggestedExtremum As SemanticExtremum, paperHitPoint As PaperPoint2, distancePaperMm As Double, isHidden As Boolean, anchorWitness As ProjectionAnchorWitness)
        Me.New(ownerMap, element, ProjectionPickViewIdentity.CanonicalId(view), view, axis, suggestedExtremum, paperHitPoint, distancePaperMm, isHidden, anchorWitness)
    End Sub
    ''' <summary>
    ''' The element argument may be either a ProjectionPickElement or a SourceElementReference; any
    ''' other type fails the reference check below.
    ''' </summary>
    Friend Sub New(ownerMap As ProjectionPickMap, element As Object, viewId As String, view As ProjectionKind, axis As SemanticAxis, suggestedExtremum As SemanticExtremum, paperHitPoint As PaperPoint2, distancePaperMm As Double, isHidden As Boolean, anchorWitness As ProjectionAnchorWitness)
        Me.New(ownerMap, element, viewId, view, axis, suggestedExtremum, paperHitPoint, distancePaperMm, isHidden, anchorWitness, ProjectionSnapModeUtility.Infer(anchorWitness, ProjectionPlanCurveSnapKind.None))
    End Sub
    Friend Sub New(ownerMap As ProjectionPickMap, element As Object, viewId As String, view As ProjectionKind, axis As SemanticAxis, suggestedExtremum As SemanticExtremum, paperHitPoint As PaperPoint2, distancePaperMm As Double, isHidden As Boolean, anchorWitness As ProjectionAnchorWitness, snapKind As ProjectionSnapKind)
        If ownerMap Is Nothing Then
            Throw New ArgumentNullException(NameOf(ownerMap))
        End If
        If element Is Nothing Then
            Throw New ArgumentNullException(NameOf(element))
        End If
        ' When a ProjectionPickElement is passed, its own Reference is used, even if the object
        ' also converts to SourceElementReference.
        Dim LvrOwnerElement As ProjectionPickElement = TryCast(element, ProjectionPickElement)
        Dim LvrOwnerReference As SourceElementReference = TryCast(element, SourceElementReference)
        If LvrOwnerElement IsNot Nothing Then
            LvrOwnerReference = LvrOwnerElement.Reference
        End If
        If LvrOwnerReference Is Nothing Then
            Throw New ArgumentException("Недопустимый владелец точки выбора.", NameOf(element))
        End If
        If paperHitPoint Is Nothing Then
            Throw New ArgumentNullException(NameOf(paperHitPoint))
        End If
        ' The distance must be finite and non-negative: 0.0 is accepted, while -0.1, NaN or
        ' infinity throw.
        If Double.IsNaN(distancePaperMm) OrElse Double.IsInfinity(distancePaperMm) OrElse distancePaperMm < 0R Then
            Throw New ArgumentOutOfRangeException(NameOf(distancePaperMm))
        End If
        ' The viewId/view pair is handed to Validate before any field is assigned, so a rejected
        ' pair leaves no half-built object.
        ProjectionPickViewIdentity.Validate(viewId, view)
        ' ModeFor's result is discarded; the call runs only for its effect on snapKind, before any
        ' state is stored.
        Call ProjectionSnapModeUtility.ModeFor(snapKind)
        ' For a bare reference, the element is looked up in the owner map with ReferencesEqual,
        ' and the first match wins. If nothing matches, Element stays Nothing while Reference is
        ' still set.
        If LvrOwnerElement Is Nothing Then
            LvrOwnerElement = ownerMap.Elements.
                    FirstOrDefault(Function(item) ProjectionAnnotationValidation.ReferencesEqual(item.Reference, LvrOwnerReference))
        End If
        _OwnerMap = ownerMap
        _Element = LvrOwnerElement
        _Reference = LvrOwnerReference
        _ViewId = viewId
        _View = view
        _Axis = axis
        _SuggestedExtremum = suggestedExtremum
        _PaperHitPoint = paperHitPoint
        _DistancePaperMm = distancePaperMm
        _IsHidden = isHidden
        _AnchorWitness = anchorWitness
        ' Element-based candidates always record no plan-curve snap, whatever snapKind was passed
        ' or inferred.
        _PlanCurveSnapKind = ProjectionPlanCurveSnapKind.None
        _SnapKind = snapKind
    End Sub
    Friend Sub New(ownerMap As ProjectionPickMap, point As ProjectionPickPoint, axis As SemanticAxis, suggestedExtremum As SemanticExtremum, distancePaperMm As Double)
        ' The If keeps a null point from being dereferenced while the snap kind is inferred, so
        ' the next constructor can throw ArgumentNullException for it.
        Me.New(ownerMap, point, axis, suggestedExtremum, distancePaperMm, If(point Is Nothing, ProjectionSnapKind.Nearest, ProjectionSnapModeUtility.Infer(point.Witness, point.PlanCurveSnapKind)))
    End Sub
    Friend Sub New(ownerMap As ProjectionPickMap, point As ProjectionPickPoint, axis As SemanticAxis, suggestedExtremum As SemanticExtremum, distancePaperMm As Double, snapKind As ProjectionSnapKind)
        If ownerMap Is Nothing Then
            Throw New ArgumentNullException(NameOf(ownerMap))
        End If
        If point Is Nothing Then
            Throw New ArgumentNullException(NameOf(point))
        End If
        If Double.IsNaN(distancePaperMm) OrElse Double.IsInfinity(distancePaperMm) OrElse distancePaperMm < 0R Then
            Throw New ArgumentOutOfRangeException(NameOf(distancePaperMm))
        End If
        Call ProjectionSnapModeUtility.ModeFor(snapKind)
        _OwnerMap = ownerMap
        ' Point-based candidates carry no element, so callers must rely on Reference rather than
        ' Element.
        _Element = Nothing
        _Reference = point.Reference
        _ViewId = point.ViewId
        _View = point.View
        _Axis = axis
        _SuggestedExtremum = suggestedExtremum
        _PaperHitPoint = point.PaperPoint
        _DistancePaperMm = distancePaperMm
        ' A candidate built from a pick point is never marked hidden.
        _IsHidden = False
        _AnchorWitness = point.Witness
        _PlanCurveSnapKind = point.PlanCurveSnapKind
        _SnapKind = snapKind
    End Sub

    Friend ReadOnly Property OwnerMap As ProjectionPickMap

    ''' <summary>
    ''' Nothing for point-based candidates and for references that have no matching element in the
    ''' owner map.
    ''' </summary>
    Friend ReadOnly Property Element As ProjectionPickElement

    Friend ReadOnly Property Reference As SourceElementReference

    Friend ReadOnly Property ViewId As String

    Friend ReadOnly Property View As ProjectionKind

    Friend ReadOnly Property Axis As SemanticAxis

    Friend ReadOnly Property SuggestedExtremum As SemanticExtremum

    Friend ReadOnly Property PaperHitPoint As PaperPoint2

    ''' <summary>
    ''' Always finite and at least zero, as enforced by both base constructors.
    ''' </summary>
    Friend ReadOnly Property DistancePaperMm As Double

    Friend ReadOnly Property IsHidden As Boolean

    Friend ReadOnly Property AnchorWitness As ProjectionAnchorWitness

    Friend ReadOnly Property PlanCurveSnapKind As ProjectionPlanCurveSnapKind

    Friend ReadOnly Property SnapKind As ProjectionSnapKind

End Class
End Namespace
