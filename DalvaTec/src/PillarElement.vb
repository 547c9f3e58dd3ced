Imports Topomatic.Cad.Foundation

''' <summary>
''' What every pier element record carries in its KeyParameter: the support number, the element
''' number within it and its coded points.
''' </summary>
<Serializable()>
Public Class PillarElement
    Public Property Number As Integer
    Public Property NumberPillar As Integer
    Public _elementBridgePoint As New PointsCollections()

    ''' <summary>
    ''' Point of the first outline with the given code: the top point, or with top False the
    ''' bottom one (X - dx, Y - dy, Z + dz). A missing code throws.
    ''' </summary>
    Public Function getPointByCode(code As String, Optional top As Boolean = True) As Vector3D
        Return FindPoint(If(_elementBridgePoint Is Nothing, Nothing, _elementBridgePoint.ListPointModel), code, top)
    End Function

    ''' <summary>The same for the second outline (plate, cornice, widening).</summary>
    Public Function getPointByCodeSecond(code As String, Optional top As Boolean = True) As Vector3D
        Return FindPoint(If(_elementBridgePoint Is Nothing, Nothing, _elementBridgePoint.ListPointSecondModel), code, top)
    End Function

    Private Shared Function FindPoint(points As Dictionary(Of Integer, PointStructure), code As String, top As Boolean) As Vector3D
        If points IsNot Nothing Then
            For Each item In points.OrderBy(Function(pair) pair.Key)
                Dim point As PointStructure = item.Value
                If point Is Nothing OrElse Not String.Equals(point.Code, code, StringComparison.Ordinal) Then Continue For
                If top Then Return New Vector3D(point.X, point.Y, point.Z)
                Return New Vector3D(point.X - point.dx, point.Y - point.dy, point.Z + point.dz)
            Next
        End If
        Throw New InvalidOperationException("Точка элемента опоры не найдена: " & code & ".")
    End Function

    ''' <summary>
    ''' Records of the given roles whose parameters name this support and sub-support. A
    ''' sub-number of 0 or less matches any; a stored sub-number of 0 counts as 1.
    ''' </summary>
    Friend Shared Function FindElements(objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                                        numberPillar As Integer, subNumber As Integer,
                                        subKeys As String(),
                                        ParamArray roles As StructureElement.typeObject()) As List(Of StructureElement)
        Dim result As New List(Of StructureElement)()
        If objects Is Nothing Then Return result
        For Each role In roles
            Dim items As List(Of StructureElement) = Nothing
            If Not objects.TryGetValue(role, items) OrElse items Is Nothing Then Continue For
            For Each item In items
                If item Is Nothing OrElse ReadInteger(item.KeyParameter, "NumberPillar") <> numberPillar Then Continue For
                If subNumber > 0 AndAlso Math.Max(1, ReadFirstInteger(item.KeyParameter, subKeys)) <> subNumber Then Continue For
                result.Add(item)
            Next
        Next
        Return result
    End Function

    ''' <summary>The records of one side of a sub-support (0: every sub-support): the left or right role, any other side both.</summary>
    Friend Shared Function FindSideElements(objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                                            numberPillar As Integer, side As Pillar.SidePillarElement, numberSubPillar As Integer,
                                            leftRole As StructureElement.typeObject, rightRole As StructureElement.typeObject) As List(Of StructureElement)
        Dim roles As StructureElement.typeObject()
        Select Case side
            Case Pillar.SidePillarElement.Left : roles = {leftRole}
            Case Pillar.SidePillarElement.Right : roles = {rightRole}
            Case Else : roles = {leftRole, rightRole}
        End Select
        Return FindElements(objects, numberPillar, numberSubPillar, {"NumberSubPillar", "NumberSubPillars", "Number"}, roles)
    End Function

    Friend Shared Function ReadInteger(json As String, key As String) As Integer
        Dim value As Integer
        If Integer.TryParse(FuncJson.getValue(json, key), Globalization.NumberStyles.Integer,
                            Globalization.CultureInfo.InvariantCulture, value) Then Return value
        Return 0
    End Function

    ''' <summary>The first of the keys that holds a positive integer, or 0.</summary>
    Friend Shared Function ReadFirstInteger(json As String, keys As String()) As Integer
        For Each key In keys
            Dim value As Integer = ReadInteger(json, key)
            If value > 0 Then Return value
        Next
        Return 0
    End Function

    ''' <summary>Reads each record's parameters as T, ordered by element number.</summary>
    Friend Shared Function ReadAll(Of T As PillarElement)(items As List(Of StructureElement)) As T()
        If items Is Nothing OrElse items.Count = 0 Then Return Nothing
        Dim values As New List(Of T)()
        For Each item In items
            Dim value As T = Nothing
            If item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.KeyParameter) Then
                Try
                    value = Newtonsoft.Json.JsonConvert.DeserializeObject(Of T)(item.KeyParameter)
                Catch ex As Newtonsoft.Json.JsonException
                    value = Nothing
                End Try
            End If
            values.Add(value)
        Next
        Return values.OrderBy(Function(value) If(value Is Nothing, Integer.MaxValue, value.Number)).ToArray()
    End Function
End Class
