' Defines immutable value objects for a linear structure's design axis, each checked before it is
' built. A vertex holds a position and a bulge, a snapshot holds the ordered vertices and the axis
' arc length, and an anchor ties one support's beam line to the axis at an intersection point.
' Each constructor runs all its checks before it assigns any field and throws on the first
' failure, so a built object holds only finite numbers. The anchor reuses
' BridgePlanAxisVertex.ValidatePoint for its three points. Both the snapshot and the anchor
' compare squared lengths with a squared 1e-7 tolerance, which avoids a square root.
Imports System.Collections.ObjectModel

Namespace DrawingCore
''' <summary>
''' Вершина проектной оси в единицах метрической модели.
''' Неизменяемая модель защищает geometry-слой от NaN/∞.
''' </summary>
Public NotInheritable Class BridgePlanAxisVertex
    ''' <summary>
    ''' These fields are assigned only in the constructor, so a vertex does not change after it is
    ''' validated.
    ''' </summary>
    Private _Position As ModelPoint3
    Private _Bulge As Double

    ''' <summary>
    ''' Nothing is rejected here, before ValidatePoint runs, because ValidatePoint reads X, Y and Z
    ''' without a null check of its own. Bulge only has to be finite: any sign or size, including
    ''' zero, is accepted.
    ''' </summary>
    Public Sub New(ByVal position As ModelPoint3, ByVal bulge As Double)
        If position Is Nothing Then
            Throw New ArgumentNullException(NameOf(position))
        End If

        ValidatePoint(position, NameOf(position))
        ContractValidation.Finite(bulge, NameOf(bulge))

        _Position = position
        _Bulge = bulge
    End Sub

    Public ReadOnly Property Position As ModelPoint3
        Get
            Return _Position
        End Get
    End Property

    Public ReadOnly Property Bulge As Double
        Get
            Return _Bulge
        End Get
    End Property

    ''' <summary>
    ''' Callers must rule out Nothing first. A failure reports only the parameter name, not which
    ''' coordinate was NaN or infinite.
    ''' </summary>
    Friend Shared Sub ValidatePoint(ByVal point As ModelPoint3, ByVal parameterName As String)
        ContractValidation.Finite(point.X, parameterName)
        ContractValidation.Finite(point.Y, parameterName)
        ContractValidation.Finite(point.Z, parameterName)
    End Sub
End Class

''' <summary>
''' Заранее нормализованная проектная ось линейного сооружения.
''' Модель полностью иммутабельна и принимает нормальный тип координаты <see cref="ModelPoint3"/>.
''' </summary>
Public NotInheritable Class BridgePlanAxisSnapshot
    ''' <summary>
    ''' The cap is checked before each Add. Exactly 100000 vertices pass, and the 100001st throws,
    ''' which also stops enumerating an oversized source sequence early.
    ''' </summary>
    Private Const MaximumVertices As Integer = 100000
    Private Const GeometryTolerance As Double = 1.0E-7

    ''' <summary>
    ''' Wraps a list built inside the constructor, so later changes to the caller's sequence do not
    ''' reach the snapshot. The vertex objects themselves are shared, and they cannot be changed.
    ''' </summary>
    Private ReadOnly verticesValue As ReadOnlyCollection(Of BridgePlanAxisVertex)
    Private _AxisRawElementId As String
    Private _ArcLengthMetres As Double

    ''' <summary>
    ''' Checks run in this order: null sequence, finite and positive arc length, per-item null and
    ''' the size cap during the copy, at least two vertices, a nonzero plan segment, then the
    ''' identifier. The arc length is stored as given and is never compared with the vertices.
    ''' </summary>
    Public Sub New(ByVal axisRawElementId As String,
                   ByVal vertices As IEnumerable(Of BridgePlanAxisVertex),
                   ByVal arcLengthMetres As Double)

        If vertices Is Nothing Then
            Throw New ArgumentNullException(NameOf(vertices))
        End If

        ContractValidation.Finite(arcLengthMetres, NameOf(arcLengthMetres))
        If arcLengthMetres <= 0.0 Then
            Throw New ArgumentException("Длина оси должна быть положительной.", NameOf(arcLengthMetres))
        End If

        Dim copiedVertices = New List(Of BridgePlanAxisVertex)()
        For Each vertex In vertices
            If vertex Is Nothing Then
                Throw New ArgumentException("Коллекция содержит пустую вершину.", NameOf(vertices))
            End If

            If copiedVertices.Count >= MaximumVertices Then
                Throw New ArgumentException("Ось содержит слишком много вершин.", NameOf(vertices))
            End If

            copiedVertices.Add(vertex)
        Next

        If copiedVertices.Count < 2 Then
            Throw New ArgumentException("Ось должна содержать не менее двух вершин.", NameOf(vertices))
        End If

        ' Only the plan projection counts, and Z differences are ignored. Example: the vertices
        ' (0,0,0),(0,0,5) are rejected. Adding (1e-6,0,5) makes them accepted, because that last
        ' step has a plan length of 1e-6, which is greater than 1e-7. The loop stops at the first
        ' such pair.
        Dim hasPlanSegment = False
        For index = 1 To copiedVertices.Count - 1
            Dim deltaX = copiedVertices(index).Position.X - copiedVertices(index - 1).Position.X
            Dim deltaY = copiedVertices(index).Position.Y - copiedVertices(index - 1).Position.Y
            If deltaX * deltaX + deltaY * deltaY > GeometryTolerance * GeometryTolerance Then
                hasPlanSegment = True
                Exit For
            End If
        Next

        If Not hasPlanSegment Then
            Throw New ArgumentException("Ось не содержит ненулевого сегмента в плане.", NameOf(vertices))
        End If

        ' The identifier is checked last, so a bad identifier together with bad vertices reports
        ' the vertex error. The stored value is trimmed.
        _AxisRawElementId = ContractValidation.RequiredText(axisRawElementId, NameOf(axisRawElementId)).Trim()
        verticesValue = New ReadOnlyCollection(Of BridgePlanAxisVertex)(copiedVertices)
        _ArcLengthMetres = arcLengthMetres
    End Sub

    Public ReadOnly Property AxisRawElementId As String
        Get
            Return _AxisRawElementId
        End Get
    End Property

    Public ReadOnly Property Vertices As IReadOnlyList(Of BridgePlanAxisVertex)
        Get
            Return verticesValue
        End Get
    End Property

    Public ReadOnly Property ArcLengthMetres As Double
        Get
            Return _ArcLengthMetres
        End Get
    End Property
End Class

''' <summary>
''' Доказанная привязка одной ортогональной балки опоры к проектной оси.
''' Все три точки должны лежать в одном пространстве geometry-слоя.
''' </summary>
Public NotInheritable Class BridgePlanSupportAnchor
    ''' <summary>
    ''' Used as an absolute distance for the residual and elevation checks. For the projection
    ''' parameter it acts as a fraction of the beam length.
    ''' </summary>
    Private Const GeometryTolerance As Double = 1.0E-7

    Private _AxisRawElementId As String
    Private _SupportNumber As Integer
    Private _AxisStart As ModelPoint3
    Private _AxisEnd As ModelPoint3
    Private _Intersection As ModelPoint3
    Private _AxisStationMetres As Double
    Private _AxisElevationMetres As Double

    ''' <summary>
    ''' The station only has to be finite; it is not compared with any axis or vertex.
    ''' </summary>
    Public Sub New(ByVal axisRawElementId As String,
                   ByVal supportNumber As Integer,
                   ByVal axisStart As ModelPoint3,
                   ByVal axisEnd As ModelPoint3,
                   ByVal intersection As ModelPoint3,
                   ByVal axisStationMetres As Double,
                   ByVal axisElevationMetres As Double)

        If axisStart Is Nothing Then
            Throw New ArgumentNullException(NameOf(axisStart))
        End If

        If axisEnd Is Nothing Then
            Throw New ArgumentNullException(NameOf(axisEnd))
        End If

        If intersection Is Nothing Then
            Throw New ArgumentNullException(NameOf(intersection))
        End If

        BridgePlanAxisVertex.ValidatePoint(axisStart, NameOf(axisStart))
        BridgePlanAxisVertex.ValidatePoint(axisEnd, NameOf(axisEnd))
        BridgePlanAxisVertex.ValidatePoint(intersection, NameOf(intersection))
        ContractValidation.Finite(axisStationMetres, NameOf(axisStationMetres))
        ContractValidation.Finite(axisElevationMetres, NameOf(axisElevationMetres))

        If supportNumber <= 0 Then
            Throw New ArgumentException("Номер опоры должен быть положительным.", NameOf(supportNumber))
        End If

        Dim deltaX = axisEnd.X - axisStart.X
        Dim deltaY = axisEnd.Y - axisStart.Y
        Dim deltaZ = axisEnd.Z - axisStart.Z
        Dim planSquared = deltaX * deltaX + deltaY * deltaY
        Dim totalSquared = planSquared + deltaZ * deltaZ
        ' A zero 3D length is reported before a zero plan length. A vertical line, with the same X
        ' and Y but a different Z, passes this check and fails the next one. This check also keeps
        ' the division by totalSquared below away from zero.
        If totalSquared <= GeometryTolerance * GeometryTolerance Then
            Throw New ArgumentException("Ось опоры имеет нулевую длину.", NameOf(axisEnd))
        End If

        If planSquared <= GeometryTolerance * GeometryTolerance Then
            Throw New ArgumentException("Ось опоры имеет нулевую длину в плане.", NameOf(axisEnd))
        End If

        Dim relativeParameter = ((intersection.X - axisStart.X) * deltaX +
                                 (intersection.Y - axisStart.Y) * deltaY +
                                 (intersection.Z - axisStart.Z) * deltaZ) / totalSquared
        Dim projectedX = axisStart.X + relativeParameter * deltaX
        Dim projectedY = axisStart.Y + relativeParameter * deltaY
        Dim projectedZ = axisStart.Z + relativeParameter * deltaZ
        Dim residualSquared = (intersection.X - projectedX) * (intersection.X - projectedX) +
                              (intersection.Y - projectedY) * (intersection.Y - projectedY) +
                              (intersection.Z - projectedZ) * (intersection.Z - projectedZ)

        If relativeParameter < -GeometryTolerance OrElse
           relativeParameter > 1.0 + GeometryTolerance OrElse
           residualSquared > GeometryTolerance * GeometryTolerance Then
            Throw New ArgumentException("Точка пересечения не принадлежит оси опоры.", NameOf(intersection))
        End If

        ' The elevation argument must equal the intersection's Z within 1e-7, so the stored
        ' elevation always agrees with the stored point.
        If Math.Abs(intersection.Z - axisElevationMetres) > GeometryTolerance Then
            Throw New ArgumentException("Отметка оси опоры не совпадает с точкой пересечения.", NameOf(axisElevationMetres))
        End If

        _AxisRawElementId = ContractValidation.RequiredText(axisRawElementId, NameOf(axisRawElementId)).Trim()
        _SupportNumber = supportNumber
        _AxisStart = axisStart
        _AxisEnd = axisEnd
        _Intersection = intersection
        _AxisStationMetres = axisStationMetres
        _AxisElevationMetres = axisElevationMetres
    End Sub

    Public ReadOnly Property AxisRawElementId As String
        Get
            Return _AxisRawElementId
        End Get
    End Property

    Public ReadOnly Property SupportNumber As Integer
        Get
            Return _SupportNumber
        End Get
    End Property

    Public ReadOnly Property AxisStart As ModelPoint3
        Get
            Return _AxisStart
        End Get
    End Property

    Public ReadOnly Property AxisEnd As ModelPoint3
        Get
            Return _AxisEnd
        End Get
    End Property

    Public ReadOnly Property Intersection As ModelPoint3
        Get
            Return _Intersection
        End Get
    End Property

    Public ReadOnly Property AxisStationMetres As Double
        Get
            Return _AxisStationMetres
        End Get
    End Property

    Public ReadOnly Property AxisElevationMetres As Double
        Get
            Return _AxisElevationMetres
        End Get
    End Property
End Class
End Namespace
