' Describes an apparent crossing of two source elements in one orthogonal view: two arms, each a
' source reference paired with an anchor, plus the measured 2D crossing point. The constructor
' validates each arm against its reference representation and the view, and requires both arms to
' be in matching scopes and distinct. It then stores the arms in a canonical order fixed by
' CompareArms, so the order the caller passes them in does not matter. A single world point exists
' only for two model arms whose anchor points coincide; TryGetPhysicalWorldPoint reports that
' case, and WorldPoint throws otherwise.
Imports System.StringComparer

Namespace DrawingCore

    ''' <summary>Строит середину только по паре одного физического пересечения.</summary>
    Public NotInheritable Class ProjectionProjectedIntersectionAnchorPayload

        ''' <summary>Создаёт идентифицированное кажущееся пересечение.</summary>
        Public Sub New(viewId As String, view As ProjectionKind, firstReference As SourceElementReference, firstAnchor As ProjectionAnchorWitness, secondReference As SourceElementReference, secondAnchor As ProjectionAnchorWitness, projectedPoint As ViewPoint2)

            ProjectionViewIdentity.Validate(viewId, view, "viewId")
            ' Only front, top and left views are accepted, after the view id has been checked
            ' against the view.
            If view <> ProjectionKind.Front AndAlso view <> ProjectionKind.Top AndAlso view <> ProjectionKind.Left Then
                Throw New ArgumentException("Пересечение требует ортогональный вид.", NameOf(view))
            End If

            ' Arm validation runs before anything reads Representation or Scope, so a null
            ' reference or anchor fails with ArgumentNullException first.
            ValidateArm(firstReference, firstAnchor, view, NameOf(firstAnchor))
            ValidateArm(secondReference, secondAnchor, view, NameOf(secondAnchor))
            If Not firstReference.Scope.Matches(secondReference.Scope) Then
                Throw New ArgumentException("Плечи пересечения относятся к разным областям.", NameOf(secondReference))
            End If

            ' Zero means the arms match on reference, kind and every anchor field CompareArms
            ' inspects, that is, one element crossing itself, which is rejected.
            Dim armOrder = CompareArms(firstReference, firstAnchor, secondReference, secondAnchor)
            If armOrder = 0 Then
                Throw New ArgumentException("Пересечение требует два разных плеча.", NameOf(secondReference))
            End If

            ' The projected point is only checked for NaN and infinity; it is stored as measured
            ' and not compared with the arms.
            If projectedPoint Is Nothing Then Throw New ArgumentNullException(NameOf(projectedPoint))
            If Not IsFinite(projectedPoint.U) OrElse Not IsFinite(projectedPoint.V) Then
                Throw New ArgumentException("Проекционная точка должна быть конечной.", NameOf(projectedPoint))
            End If

            ' Swapping when the first arm sorts after the second keeps the lesser arm first, so
            ' building with arms (x, y) or (y, x) stores the same fields.
            If armOrder > 0 Then
                Dim referenceValue = firstReference
                firstReference = secondReference
                secondReference = referenceValue

                Dim anchorValue = firstAnchor
                firstAnchor = secondAnchor
                secondAnchor = anchorValue
            End If

            _ViewId = viewId
            _View = view
            _FirstReference = firstReference
            _FirstAnchor = firstAnchor
            _SecondReference = secondReference
            _SecondAnchor = secondAnchor
            _ProjectedPoint = projectedPoint

        End Sub

        ''' <summary>Получает идентичность проекционного вида.</summary>
        Public ReadOnly Property ViewId As String

        ''' <summary>Получает ортогональный проекционный вид.</summary>
        Public ReadOnly Property View As ProjectionKind

        ''' <summary>Получает ссылку первого плеча.</summary>
        Public ReadOnly Property FirstReference As SourceElementReference

        ''' <summary>Получает свидетельство первого плеча.</summary>
        Public ReadOnly Property FirstAnchor As ProjectionAnchorWitness

        ''' <summary>Получает ссылку второго плеча.</summary>
        Public ReadOnly Property SecondReference As SourceElementReference

        ''' <summary>Получает свидетельство второго плеча.</summary>
        Public ReadOnly Property SecondAnchor As ProjectionAnchorWitness

        ''' <summary>Получает измеренную точку проекции.</summary>
        Public ReadOnly Property ProjectedPoint As ViewPoint2

        ''' <summary>Получает середину фактического пересечения в мире.</summary>
        Public ReadOnly Property WorldPoint As ModelPoint3
            Get
                ' Throws instead of returning Nothing; callers that need to test first use
                ' TryGetPhysicalWorldPoint.
                Dim physical As ModelPoint3 = Nothing
                If Not TryGetPhysicalWorldPoint(physical) Then
                    Throw New InvalidOperationException("Кажущееся пересечение не имеет единственной мировой точки.")
                End If
                Return physical
            End Get
        End Property

        ''' <summary>Возвращает мировую точку только для модельного пересечения.</summary>
        Public Function TryGetPhysicalWorldPoint(ByRef point As ModelPoint3) As Boolean
            ' Any arm that is not model geometry means there is no physical point, and the call
            ' reports False.
            If FirstReference.Representation <> SourceRepresentation.Model OrElse
               SecondReference.Representation <> SourceRepresentation.Model Then
                point = Nothing
                Return False
            End If

            ' ValidateArm guarantees model-edge anchors for model references, so each WorldPoint
            ' is the precomputed point on its edge.
            Dim firstPoint = FirstAnchor.WorldPoint
            Dim secondPoint = SecondAnchor.WorldPoint
            ' Coincidence is judged per axis with ProjectionCoordinateCoincidence.AreEqual. Arms
            ' that cross only in projection, for example differing in depth, fail here.
            If Not ProjectionCoordinateCoincidence.AreEqual(firstPoint.X, secondPoint.X) OrElse
               Not ProjectionCoordinateCoincidence.AreEqual(firstPoint.Y, secondPoint.Y) OrElse
               Not ProjectionCoordinateCoincidence.AreEqual(firstPoint.Z, secondPoint.Z) Then
                point = Nothing
                Return False
            End If

            ' Halving each coordinate before adding keeps the midpoint finite near
            ' Double.MaxValue, where (x + y) / 2 would overflow; 1E308 and 1E308 give 1E308.
            point = New ModelPoint3(
                firstPoint.X * 0.5 + secondPoint.X * 0.5,
                firstPoint.Y * 0.5 + secondPoint.Y * 0.5,
                firstPoint.Z * 0.5 + secondPoint.Z * 0.5)
            Return True
        End Function

        ''' <summary>
        ''' Model references need one of the three edge anchor kinds, plan geometry needs a plan
        ''' curve point in the top view, and any other representation is rejected.
        ''' </summary>
        Private Shared Sub ValidateArm(referenceValue As SourceElementReference,
                                       anchor As ProjectionAnchorWitness,
                                       view As ProjectionKind,
                                       parameterName As String)
            If referenceValue Is Nothing Then Throw New ArgumentNullException(NameOf(referenceValue))
            If anchor Is Nothing Then Throw New ArgumentNullException(parameterName)
            ' Nested intersections get their own message here; the representation cases below
            ' would reject that kind as well.
            If anchor.Kind = ProjectionAnchorKind.ProjectedIntersection Then
                Throw New ArgumentException("Вложенное пересечение недопустимо.", parameterName)
            End If

            Select Case referenceValue.Representation
                Case SourceRepresentation.Model
                    If anchor.Kind <> ProjectionAnchorKind.ModelVertex AndAlso
                       anchor.Kind <> ProjectionAnchorKind.ModelEdgeMidpoint AndAlso
                       anchor.Kind <> ProjectionAnchorKind.ModelEdgePoint Then
                        Throw New ArgumentException("Модельное плечо требует якорь модельного ребра.", parameterName)
                    End If

                Case SourceRepresentation.PlanGeometry
                    ' Plan arms are allowed only in the top view, even though the constructor also
                    ' admits front and left.
                    If view <> ProjectionKind.Top OrElse anchor.Kind <> ProjectionAnchorKind.PlanCurvePoint Then
                        Throw New ArgumentException("Плановое плечо требует прямую плановую кривую вида сверху.", parameterName)
                    End If

                Case Else
                    Throw New ArgumentException("Недопустимый источник плеча пересечения.", parameterName)
            End Select
        End Sub

        Private Shared Function IsFinite(value As Double) As Boolean
            Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
        End Function

        ''' <summary>
        ''' Total order on arms: reference first, then anchor kind, then the anchor's identifying
        ''' fields. Past the kind check both anchors share a kind, and ValidateArm leaves only plan
        ''' curve points or model-edge kinds. The edge getters read below therefore never reach
        ''' EnsureModelWitness's throw.
        ''' </summary>
        Private Shared Function CompareArms(firstReference As SourceElementReference,
                                            firstAnchor As ProjectionAnchorWitness,
                                            secondReference As SourceElementReference,
                                            secondAnchor As ProjectionAnchorWitness) As Integer
            Dim order = ProjectionAnnotationValidation.CompareReferences(firstReference, secondReference)
            If order <> 0 Then Return order

            order = firstAnchor.Kind.CompareTo(secondAnchor.Kind)
            If order <> 0 Then Return order

            If firstAnchor.Kind = ProjectionAnchorKind.PlanCurvePoint Then
                ' Ordinal comparison keeps the order independent of culture.
                order = Ordinal.Compare(firstAnchor.PlanCurve.PrimitiveKey, secondAnchor.PlanCurve.PrimitiveKey)
                If order <> 0 Then Return order

                order = Ordinal.Compare(firstAnchor.PlanCurve.FeatureGeometryRevision, secondAnchor.PlanCurve.FeatureGeometryRevision)
                If order <> 0 Then Return order

                ' Parameter and then world point separate two points on the same curve primitive
                ' and revision.
                order = firstAnchor.PlanCurve.Parameter.CompareTo(secondAnchor.PlanCurve.Parameter)
                If order <> 0 Then Return order

                Return ComparePoints(firstAnchor.PlanCurve.WorldPoint, secondAnchor.PlanCurve.WorldPoint)
            End If

            ' Model-edge anchors store canonically ordered endpoints, so comparing revision,
            ' WorldA, WorldB and then Parameter gives the same result whichever direction the edge
            ' was built in.
            order = Ordinal.Compare(firstAnchor.OwnerSourceRevision, secondAnchor.OwnerSourceRevision)
            If order <> 0 Then Return order

            order = ComparePoints(firstAnchor.WorldA, secondAnchor.WorldA)
            If order <> 0 Then Return order

            order = ComparePoints(firstAnchor.WorldB, secondAnchor.WorldB)
            If order <> 0 Then Return order

            Return firstAnchor.Parameter.CompareTo(secondAnchor.Parameter)
        End Function

        ''' <summary>
        ''' Lexicographic on X, Y, Z, the same endpoint order ProjectionAnchorWitness uses.
        ''' </summary>
        Private Shared Function ComparePoints(first As ModelPoint3, second As ModelPoint3) As Integer
            Dim order = first.X.CompareTo(second.X)
            If order <> 0 Then Return order

            order = first.Y.CompareTo(second.Y)
            If order <> 0 Then Return order
            Return first.Z.CompareTo(second.Z)
        End Function

    End Class

End Namespace
