' Validates and holds the plan projection of a circle center: a fixed primitive key, a non-blank
' geometry revision and a finite world center, all unchangeable after construction.
Namespace DrawingCore

    ''' <summary>Контракт плановой проекции центра окружности.</summary>
    Public NotInheritable Class ProjectionPlanCircleAnchorPayload

        ''' <summary>Ключ единственного примитива круга в группе плановых кривых.</summary>
        Public Const SingleCirclePrimitiveKey As String = "single-circle"

        ''' <summary>Создаёт свидетельство плановой проекции центра круга.</summary>
        Public Sub New(primitiveKey As String,
                       geometryRevision As String,
                       worldCenter As ModelPoint3)

            ' A null key also fails this comparison and raises ArgumentException rather than
            ' ArgumentNullException.
            If Not String.Equals(primitiveKey, SingleCirclePrimitiveKey, StringComparison.Ordinal) Then
                Throw New ArgumentException("Неизвестный ключ примитива центра окружности.", NameOf(primitiveKey))
            End If

            If String.IsNullOrWhiteSpace(geometryRevision) Then
                Throw New ArgumentException("Не задана ревизия геометрии окружности.", NameOf(geometryRevision))
            End If

            If worldCenter Is Nothing Then
                Throw New ArgumentNullException(NameOf(worldCenter))
            End If
            ' NaN and infinite coordinates are rejected so the center can serve directly as an
            ' anchor world point.
            If Not IsFinite(worldCenter) Then
                Throw New ArgumentException("Координаты центра окружности должны быть конечными.", NameOf(worldCenter))
            End If

            _PrimitiveKey = primitiveKey
            _GeometryRevision = geometryRevision
            _WorldCenter = worldCenter

        End Sub

        ''' <summary>Получает ключ единственного примитива круга.</summary>
        Public ReadOnly Property PrimitiveKey As String

        ''' <summary>Получает ревизию геометрии группы.</summary>
        Public ReadOnly Property GeometryRevision As String

        ''' <summary>Получает мировой центр круга.</summary>
        Public ReadOnly Property WorldCenter As ModelPoint3

        ''' <summary>
        ''' True only when none of X, Y, Z is NaN or infinite.
        ''' </summary>
        Private Shared Function IsFinite(point As ModelPoint3) As Boolean
            Return Not Double.IsNaN(point.X) AndAlso Not Double.IsInfinity(point.X) AndAlso
                   Not Double.IsNaN(point.Y) AndAlso Not Double.IsInfinity(point.Y) AndAlso
                   Not Double.IsNaN(point.Z) AndAlso Not Double.IsInfinity(point.Z)
        End Function

    End Class

End Namespace
