' Holds one immutable measured anchor in one of five shapes. The shape is either a point on a
' model edge or a wrapper around a plan circle, plan curve point, section contour point or
' projected intersection payload. Each constructor fills exactly one shape and sets Kind. The
' model-edge constructor validates and canonicalizes its edge and precomputes the world point,
' while the payload constructors take the point from their payload. Edge-only properties guard
' themselves through EnsureModelWitness, so reading them on a payload anchor throws, and
' WorldPoint defers to the intersection payload because that anchor stores no point of its own.
Namespace DrawingCore

    ''' <summary>Неизменяемое структурное свидетельство измеренного якоря.</summary>
    Public NotInheritable Class ProjectionAnchorWitness
        ''' <summary>
        ''' Precomputed point returned by WorldPoint; it stays Nothing for a projected-intersection
        ''' anchor, whose point comes from its payload instead.
        ''' </summary>
        Private ReadOnly worldPointValue As ModelPoint3
        Private ReadOnly ownerSourceRevisionValue As String
        Private ReadOnly worldAValue As ModelPoint3
        Private ReadOnly worldBValue As ModelPoint3
        Private ReadOnly parameterValue As Double
        ''' <summary>
        ''' The matching constructor sets at most one of these four payload fields. All four are
        ''' Nothing for a model-edge anchor, which is exactly what EnsureModelWitness tests.
        ''' </summary>
        Private ReadOnly planCircleValue As ProjectionPlanCircleAnchorPayload
        Private ReadOnly planCurveValue As ProjectionPlanCurvePointAnchorPayload
        Private ReadOnly sectionContourPointValue As ProjectionSectionContourPointAnchorPayload
        Private ReadOnly projectedIntersectionValue As ProjectionProjectedIntersectionAnchorPayload

        ''' <summary>Создаёт якорь модельного ребра.</summary>
        Public Sub New(kind As ProjectionAnchorKind,
                       ownerSourceRevision As String,
                       worldA As ModelPoint3,
                       worldB As ModelPoint3,
                       parameter As Double)
            ' Only the three model-edge kinds are accepted here; every payload kind has its own
            ' constructor, so passing one of them is rejected instead of building an anchor with
            ' no payload.
            ContractValidation.ValidateEnum(kind, NameOf(kind))
            If kind <> ProjectionAnchorKind.ModelVertex AndAlso
               kind <> ProjectionAnchorKind.ModelEdgeMidpoint AndAlso
               kind <> ProjectionAnchorKind.ModelEdgePoint Then
                Throw New ArgumentException("Для плановой геометрии требуется типизированное описание якоря.", NameOf(kind))
            End If
            If String.IsNullOrWhiteSpace(ownerSourceRevision) Then
                Throw New ArgumentException("Не задана ревизия источника якоря.", NameOf(ownerSourceRevision))
            End If
            If worldA Is Nothing Then Throw New ArgumentNullException(NameOf(worldA))
            If worldB Is Nothing Then Throw New ArgumentNullException(NameOf(worldB))
            If Not IsFinite(worldA) Then
                Throw New ArgumentException("Координаты начала ребра должны быть конечными.", NameOf(worldA))
            End If
            If Not IsFinite(worldB) Then
                Throw New ArgumentException("Координаты конца ребра должны быть конечными.", NameOf(worldB))
            End If
            ' Exact coordinate equality rejects a zero-length edge, on which a parameter would not
            ' pick out one point; it also means ComparePoints below never returns zero for these
            ' endpoints.
            If PointsEqual(worldA, worldB) Then
                Throw New ArgumentException("Концы ребра якоря должны различаться.", NameOf(worldB))
            End If

            If Double.IsNaN(parameter) OrElse Double.IsInfinity(parameter) Then
                Throw New ArgumentException("Параметр якоря должен быть конечным числом.", NameOf(parameter))
            End If

            ' Each kind owns a disjoint set of parameters, so a point on an edge has one valid
            ' kind: 0 or 1 for a vertex, exactly 0.5 for the midpoint, and any other value
            ' strictly inside (0, 1) for an edge point. For example, 0.5 passed as ModelEdgePoint
            ' throws.
            Select Case kind
                Case ProjectionAnchorKind.ModelVertex
                    If parameter <> 0 AndAlso parameter <> 1 Then
                        Throw New ArgumentException("Якорь вершины должен указывать один из концов ребра.", NameOf(parameter))
                    End If

                Case ProjectionAnchorKind.ModelEdgeMidpoint
                    If parameter <> 0.5 Then
                        Throw New ArgumentException("Якорь середины ребра должен иметь параметр 0,5.", NameOf(parameter))
                    End If

                Case ProjectionAnchorKind.ModelEdgePoint
                    If parameter <= 0 OrElse parameter >= 1 OrElse parameter = 0.5 Then
                        Throw New ArgumentException("Произвольная точка ребра не может совпадать с концом или серединой.", NameOf(parameter))
                    End If

            End Select
            ' Endpoints are stored in lexicographic X, Y, Z order so the same edge given in either
            ' direction yields equal fields, and the parameter is mirrored to keep the same point.
            ' For example, A=(5,0,0), B=(1,0,0), p=0.25 becomes A=(1,0,0), B=(5,0,0), p=0.75, and
            ' both give X = 4.
            Dim orderedA = worldA
            Dim orderedB = worldB
            Dim orderedParameter = parameter
            If ComparePoints(orderedA, orderedB) > 0 Then
                orderedA = worldB
                orderedB = worldA
                orderedParameter = 1 - parameter
            End If
            _Kind = kind
            ownerSourceRevisionValue = ownerSourceRevision
            worldAValue = orderedA
            worldBValue = orderedB
            parameterValue = orderedParameter
            ' Endpoint parameters take the stored endpoint itself instead of interpolating, so
            ' vertex anchors reproduce the input coordinates exactly.
            If orderedParameter = 0 Then
                worldPointValue = orderedA
            ElseIf orderedParameter = 1 Then
                worldPointValue = orderedB
            Else
                worldPointValue = New ModelPoint3(
                    InterpolateFiniteCoordinate(orderedA.X, orderedB.X, orderedParameter),
                    InterpolateFiniteCoordinate(orderedA.Y, orderedB.Y, orderedParameter),
                    InterpolateFiniteCoordinate(orderedA.Z, orderedB.Z, orderedParameter))
            End If
        End Sub

        ''' <summary>
        ''' Linear interpolation between two finite coordinates, using first + (last - first) * p
        ''' unless the difference overflows. With first = -1E308 and last = 1E308, delta is
        ''' infinity, so the weighted form (1 - p) * first + p * last is used, which stays finite
        ''' for p in [0, 1].
        ''' </summary>
        Private Shared Function InterpolateFiniteCoordinate(first As Double,
                                                           last As Double,
                                                           parameter As Double) As Double
            Dim delta = last - first
            If Not Double.IsInfinity(delta) Then Return first + delta * parameter
            Return (1.0 - parameter) * first + parameter * last
        End Function

        ''' <summary>Создаёт контракт центра круга плановой группы.</summary>
        Public Sub New(planCircle As ProjectionPlanCircleAnchorPayload)
            If planCircle Is Nothing Then
                Throw New ArgumentNullException(NameOf(planCircle))
            End If

            _Kind = ProjectionAnchorKind.PlanCircleCenter
            planCircleValue = planCircle
            worldPointValue = planCircle.WorldCenter
        End Sub

        ''' <summary>Создаёт якорь прямой или дуги плановой кривой.</summary>
        Public Sub New(planCurve As ProjectionPlanCurvePointAnchorPayload)
            If planCurve Is Nothing Then Throw New ArgumentNullException(NameOf(planCurve))

            _Kind = ProjectionAnchorKind.PlanCurvePoint
            ' No edge data is set for this kind, so OwnerSourceRevision, WorldA, WorldB and
            ' Parameter throw on this anchor.
            planCurveValue = planCurve
            worldPointValue = planCurve.WorldPoint
        End Sub

        ''' <summary>Создаёт условную точку секционного сегмента.</summary>
        Public Sub New(sectionContourPoint As ProjectionSectionContourPointAnchorPayload)
            If sectionContourPoint Is Nothing Then
                Throw New ArgumentNullException(NameOf(sectionContourPoint))
            End If

            _Kind = ProjectionAnchorKind.SectionContourPoint
            sectionContourPointValue = sectionContourPoint
            ' The section payload has already validated this point as finite.
            worldPointValue = sectionContourPoint.WorldPoint
        End Sub

        ''' <summary>Создаёт свидетельство кажущегося пересечения.</summary>
        Public Sub New(projectedIntersection As ProjectionProjectedIntersectionAnchorPayload)
            If projectedIntersection Is Nothing Then
                Throw New ArgumentNullException(NameOf(projectedIntersection))
            End If
            ' No world point is stored. WorldPoint asks the payload on each read, because an
            ' intersection has one only when both arms are model geometry and meet in space.
            _Kind = ProjectionAnchorKind.ProjectedIntersection
            projectedIntersectionValue = projectedIntersection
        End Sub

        ''' <summary>Получает вид якоря.</summary>
        Public ReadOnly Property Kind As ProjectionAnchorKind

        ''' <summary>Получает идентичность исходной геометрии.</summary>
        Public ReadOnly Property OwnerSourceRevision As String
            Get
                ' Edge-only data: reading it on a payload anchor throws InvalidOperationException
                ' instead of returning Nothing.
                EnsureModelWitness()
                Return ownerSourceRevisionValue
            End Get
        End Property

        ''' <summary>Получает начало ребра.</summary>
        Public ReadOnly Property WorldA As ModelPoint3
            Get
                EnsureModelWitness()
                Return worldAValue
            End Get
        End Property

        ''' <summary>Получает конец ребра.</summary>
        Public ReadOnly Property WorldB As ModelPoint3
            Get
                EnsureModelWitness()
                Return worldBValue
            End Get
        End Property

        ''' <summary>Получает параметр на ребре.</summary>
        Public ReadOnly Property Parameter As Double
            Get
                EnsureModelWitness()
                Return parameterValue
            End Get
        End Property

        ''' <summary>Получает мировую точку свидетельства.</summary>
        Public ReadOnly Property WorldPoint As ModelPoint3
            Get
                ' For an intersection anchor the point comes from TryGetPhysicalWorldPoint, so a
                ' crossing with a plan arm, or of arms that do not meet in the model, throws here
                ' instead of returning Nothing.
                If projectedIntersectionValue IsNot Nothing Then
                    Dim physical As ModelPoint3 = Nothing
                    If Not projectedIntersectionValue.TryGetPhysicalWorldPoint(physical) Then
                        Throw New InvalidOperationException("Кажущееся пересечение не имеет единственной мировой точки.")
                    End If
                    Return physical
                End If
                Return worldPointValue
            End Get
        End Property

        ''' <summary>Получает свидетельство центра круга плановой геометрии.</summary>
        Public ReadOnly Property PlanCircle As ProjectionPlanCircleAnchorPayload
            Get
                ' Each payload getter returns Nothing when the anchor has a different kind; Kind
                ' tells which one is set.
                Return planCircleValue

            End Get
        End Property

        ''' <summary>Получает контракт плановой точки кривой.</summary>
        Public ReadOnly Property PlanCurve As ProjectionPlanCurvePointAnchorPayload
            Get
                Return planCurveValue
            End Get
        End Property

        ''' <summary>Получает условную точку секционного сегмента.</summary>
        Public ReadOnly Property SectionContourPoint As ProjectionSectionContourPointAnchorPayload
            Get
                Return sectionContourPointValue
            End Get
        End Property

        ''' <summary>Получает свидетельство кажущегося пересечения.</summary>
        Public ReadOnly Property ProjectedIntersection As ProjectionProjectedIntersectionAnchorPayload
            Get
                Return projectedIntersectionValue
            End Get
        End Property

        ''' <summary>
        ''' Passes only for anchors built by the model-edge constructor, the one constructor that
        ''' leaves every payload field Nothing.
        ''' </summary>
        Private Sub EnsureModelWitness()
            If planCircleValue IsNot Nothing OrElse
               planCurveValue IsNot Nothing OrElse
               sectionContourPointValue IsNot Nothing OrElse
               projectedIntersectionValue IsNot Nothing Then

                Throw New InvalidOperationException("Плановый якорь не содержит модельного ребра.")
            End If
        End Sub

        Private Shared Function IsFinite(point As ModelPoint3) As Boolean
            Return Not Double.IsNaN(point.X) AndAlso Not Double.IsInfinity(point.X) AndAlso
                   Not Double.IsNaN(point.Y) AndAlso Not Double.IsInfinity(point.Y) AndAlso
                   Not Double.IsNaN(point.Z) AndAlso Not Double.IsInfinity(point.Z)
        End Function

        ''' <summary>
        ''' Exact equality with no tolerance, so edges whose endpoints differ by any amount in one
        ''' coordinate count as distinct.
        ''' </summary>
        Private Shared Function PointsEqual(left As ModelPoint3, right As ModelPoint3) As Boolean
            Return left.X = right.X AndAlso left.Y = right.Y AndAlso left.Z = right.Z
        End Function

        ''' <summary>
        ''' Lexicographic order on X, then Y, then Z; for example (1,9,9) sorts before (2,0,0)
        ''' because X decides first.
        ''' </summary>
        Private Shared Function ComparePoints(left As ModelPoint3,
                                             right As ModelPoint3) As Integer
            Dim order = left.X.CompareTo(right.X)
            If order <> 0 Then Return order

            order = left.Y.CompareTo(right.Y)
            If order <> 0 Then Return order
            Return left.Z.CompareTo(right.Z)
        End Function

    End Class

End Namespace
