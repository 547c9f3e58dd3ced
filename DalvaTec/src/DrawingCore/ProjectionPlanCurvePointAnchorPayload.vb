' Validates and holds one point on a plan line or arc. The point carries the primitive key and
' group revision that identify it, its role, a parameter normalized to [0, 1] and its finite world
' point. The role constrains the parameter, and nothing changes after construction.
' ProjectionAnchorWitness takes the world point from it, and intersection arm ordering compares
' its key, revision, parameter and point.
Namespace DrawingCore

    ''' <summary>Контракт точки прямой или дуги плановой проекции.</summary>
    Public NotInheritable Class ProjectionPlanCurvePointAnchorPayload

        ''' <summary>Создаёт свидетельство конечной, средней или произвольной точки кривой.</summary>
        Public Sub New(primitiveKey As String,
                       featureGeometryRevision As String,
                       pointRole As ProjectionPlanCurvePointRole,
                       parameter As Double,
                       worldPoint As ModelPoint3)

            If String.IsNullOrWhiteSpace(primitiveKey) Then
                Throw New ArgumentException("Не задан ключ примитива кривой.", NameOf(primitiveKey))
            End If
            If String.IsNullOrWhiteSpace(featureGeometryRevision) Then
                Throw New ArgumentException("Не задана ревизия геометрии группы.", NameOf(featureGeometryRevision))
            End If

            ContractValidation.ValidateEnum(pointRole, NameOf(pointRole))
            If Double.IsNaN(parameter) OrElse Double.IsInfinity(parameter) Then
                Throw New ArgumentException("Параметр точки кривой должен быть конечным числом.", NameOf(parameter))
            End If
            ' Without the finiteness check above, NaN would pass here, since both comparisons are
            ' false for it.
            If parameter < 0 OrElse parameter > 1 Then
                Throw New ArgumentOutOfRangeException(NameOf(parameter))
            End If

            ' Start, End and Midpoint pin the parameter to 0, 1 and 0.5; any other role accepts
            ' any value in [0, 1], those three included.
            Select Case pointRole
                Case ProjectionPlanCurvePointRole.Start
                    If parameter <> 0 Then
                        Throw New ArgumentException("Начальная точка должна иметь параметр 0.", NameOf(parameter))
                    End If

                Case ProjectionPlanCurvePointRole.[End]
                    If parameter <> 1 Then
                        Throw New ArgumentException("Конечная точка должна иметь параметр 1.", NameOf(parameter))
                    End If

                Case ProjectionPlanCurvePointRole.Midpoint
                    If parameter <> 0.5 Then
                        Throw New ArgumentException("Середина кривой должна иметь параметр 0,5.", NameOf(parameter))
                    End If

            End Select

            If worldPoint Is Nothing Then
                Throw New ArgumentNullException(NameOf(worldPoint))
            End If
            ' The world point is not checked against the parameter; only its finiteness is
            ' enforced.
            If Not IsFinite(worldPoint) Then
                Throw New ArgumentException("Координаты точки кривой должны быть конечными.", NameOf(worldPoint))
            End If
            ' Replaces negative zero with positive zero: -0.0 passes the checks above because -0.0
            ' = 0 is true, and this assignment stores the literal 0 in its place.
            If parameter = 0 Then parameter = 0

            _PrimitiveKey = primitiveKey
            _FeatureGeometryRevision = featureGeometryRevision
            _PointRole = pointRole
            _Parameter = parameter
            _WorldPoint = worldPoint

        End Sub

        ''' <summary>Получает ключ примитива кривой.</summary>
        Public ReadOnly Property PrimitiveKey As String

        ''' <summary>Получает ревизию геометрии группы.</summary>
        Public ReadOnly Property FeatureGeometryRevision As String

        ''' <summary>Получает структурную роль точки.</summary>
        Public ReadOnly Property PointRole As ProjectionPlanCurvePointRole

        ''' <summary>Получает нормированный параметр точки.</summary>
        Public ReadOnly Property Parameter As Double

        ''' <summary>Получает мировую точку на кривой.</summary>
        Public ReadOnly Property WorldPoint As ModelPoint3

        Private Shared Function IsFinite(point As ModelPoint3) As Boolean
            Return Not Double.IsNaN(point.X) AndAlso Not Double.IsInfinity(point.X) AndAlso
                   Not Double.IsNaN(point.Y) AndAlso Not Double.IsInfinity(point.Y) AndAlso
                   Not Double.IsNaN(point.Z) AndAlso Not Double.IsInfinity(point.Z)
        End Function

    End Class

End Namespace
