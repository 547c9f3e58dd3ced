' Captures an immutable set of bridge-plan inputs (the bridge axis, the support anchors placed
' along it and the annotation groups reported as unavailable) and checks their consistency once,
' in the constructor. After validation it fixes a SHA-256 revision string over all of that data.
' IsAvailable combines the explicitly unavailable groups with the support count to decide which
' annotation groups may be drawn. Construction order matters: Axis and both collections must be
' assigned before CreateRevision runs, because it reads them through the public properties.
Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace DrawingCore
Public NotInheritable Class BridgePlanAnnotationSnapshot
    ''' <summary>
    ''' The cap is inclusive because the check runs before each add, so 10000 supports pass and the
    ''' 10001st throws.
    ''' </summary>
    Private Const MaximumSupports As Integer = 10000

    Private ReadOnly supportsValue As ReadOnlyCollection(Of BridgePlanSupportAnchor)
    Private ReadOnly unavailableGroupsValue As ReadOnlyCollection(Of BridgePlanAnnotationIssue)
    Private ReadOnly unavailableSet As HashSet(Of BridgePlanAnnotationGroup)

    Public Sub New(
                    ByVal axis As BridgePlanAxisSnapshot,
                    ByVal supports As IEnumerable(Of BridgePlanSupportAnchor),
                    ByVal unavailableGroups As IEnumerable(Of BridgePlanAnnotationIssue))
        If axis Is Nothing Then Throw New ArgumentNullException(NameOf(axis))
        If supports Is Nothing Then Throw New ArgumentNullException(NameOf(supports))
        If unavailableGroups Is Nothing Then Throw New ArgumentNullException(NameOf(unavailableGroups))
        Dim supportList = New List(Of BridgePlanSupportAnchor)()
        ' The set is seeded with the bridge axis id, so no support may reuse it, and support ids
        ' must also differ from one another under case-sensitive ordinal comparison.
        Dim rawIds = New HashSet(Of String)(StringComparer.Ordinal) From {
            axis.AxisRawElementId
        }

        Dim numbers = New HashSet(Of Integer)()
        Dim support As BridgePlanSupportAnchor
        Using elements = supports.GetEnumerator()
            While elements.MoveNext()
                support = elements.Current
                If support Is Nothing Then
                    Throw New ArgumentException("Коллекция содержит пустую опору.", NameOf(supports))
                End If

                If supportList.Count >= MaximumSupports Then
                    Throw New ArgumentException("Снимок содержит слишком много опор.", NameOf(supports))
                End If

                If rawIds.Add(support.AxisRawElementId) = False Then
                    Throw New ArgumentException("Идентификатор исходной оси повторяется.", NameOf(supports))
                End If

                ' Support numbers must be unique, but nothing sorts them, so supports keep the
                ' caller's sequence.
                If numbers.Add(support.SupportNumber) = False Then
                    Throw New ArgumentException("Номер опоры повторяется.", NameOf(supports))
                End If

                ' A station must fall between 0 and the axis arc length, ends included; for
                ' example, with a 120 m axis, 0 and 120 pass and 120.5 throws.
                If support.AxisStationMetres < 0.0R OrElse support.AxisStationMetres > axis.ArcLengthMetres Then
                    Throw New ArgumentException(
                        "Пикет опоры находится за пределами оси моста.",
                        NameOf(supports))
                End If

                supportList.Add(support)
            End While
        End Using
        Dim unavailableList = New List(Of BridgePlanAnnotationIssue)()
        unavailableSet = New HashSet(Of BridgePlanAnnotationGroup)()
        Using elements = unavailableGroups.GetEnumerator()
            While elements.MoveNext()
                Dim issue = elements.Current
                If issue Is Nothing Then
                    Throw New ArgumentException("Коллекция содержит пустую диагностику.", NameOf(unavailableGroups))
                End If

                ' Each group may be reported at most once, and the same set later answers the
                ' lookup in IsAvailable.
                If unavailableSet.Add(issue.Group) = False Then
                    Throw New ArgumentException("Группа недоступности повторяется.", NameOf(unavailableGroups))
                End If

                unavailableList.Add(issue)
            End While
        End Using
        Me.Axis = axis
        supportsValue = New ReadOnlyCollection(Of BridgePlanSupportAnchor)(supportList)
        unavailableGroupsValue = New ReadOnlyCollection(Of BridgePlanAnnotationIssue)(unavailableList)
        ' This call must stay last, because CreateRevision reads Axis, Supports and
        ' UnavailableGroups, which are assigned only in the lines above.
        AnnotationRevision = CreateRevision()
    End Sub

    Public ReadOnly Property Axis As BridgePlanAxisSnapshot

    Public ReadOnly Property Supports As IReadOnlyList(Of BridgePlanSupportAnchor)
        Get
            Return supportsValue
        End Get
    End Property

    Public ReadOnly Property UnavailableGroups As IReadOnlyList(Of BridgePlanAnnotationIssue)
        Get
            Return unavailableGroupsValue
        End Get
    End Property

    Friend ReadOnly Property AnnotationRevision As String

    ''' <summary>
    ''' A reported issue overrides everything else. Otherwise the support-axis groups need at least
    ''' one support and SpanChain needs two; for example, a single support makes SupportAxes
    ''' available but not SpanChain. Enum members not listed return False.
    ''' </summary>
    Public Function IsAvailable(ByVal group As BridgePlanAnnotationGroup) As Boolean
        ContractValidation.ValidateEnum(group, NameOf(group))
        If unavailableSet.Contains(group) Then Return False
        Select Case group
            Case BridgePlanAnnotationGroup.BridgeAxis, BridgePlanAnnotationGroup.AxisLength
                Return Axis IsNot Nothing
            Case BridgePlanAnnotationGroup.SupportAxes, BridgePlanAnnotationGroup.SupportAxisElevations
                Return Supports.Count > 0
            Case BridgePlanAnnotationGroup.SpanChain
                Return Supports.Count > 1
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Writes the axis, then the supports, then the issues, with each list preceded by its count so
    ''' the boundaries are fixed, and returns the lowercase hex SHA-256 of those bytes (64
    ''' characters). Strings are written length-prefixed in UTF-8, and the same supports in a
    ''' different order give a different revision.
    ''' </summary>
    Private Function CreateRevision() As String
        Using stream = New MemoryStream()
            Using writer = New BinaryWriter(stream, Encoding.UTF8, True)
                writer.Write(Axis.AxisRawElementId)
                writer.Write(Axis.ArcLengthMetres)
                writer.Write(Axis.Vertices.Count)
                Dim vertex As BridgePlanAxisVertex
                Using elements = Axis.Vertices.GetEnumerator()
                    While elements.MoveNext()
                        vertex = elements.Current
                        WritePoint(writer, vertex.Position)
                        writer.Write(vertex.Bulge)
                    End While
                End Using

                writer.Write(Supports.Count)
                Dim support As BridgePlanSupportAnchor
                Using elements = Supports.GetEnumerator()
                    While elements.MoveNext()
                        support = elements.Current
                        writer.Write(support.AxisRawElementId)
                        writer.Write(support.SupportNumber)
                        WritePoint(writer, support.AxisStart)
                        WritePoint(writer, support.AxisEnd)
                        WritePoint(writer, support.Intersection)
                        writer.Write(support.AxisStationMetres)
                        writer.Write(support.AxisElevationMetres)
                    End While
                End Using

                writer.Write(UnavailableGroups.Count)
                Dim issue As BridgePlanAnnotationIssue
                Using elements = UnavailableGroups.GetEnumerator()
                    While elements.MoveNext()
                        issue = elements.Current
                        writer.Write(CInt(issue.Group))
                        writer.Write(issue.Code)
                        writer.Write(issue.Message)
                    End While
                End Using

                ' Flush moves the buffered bytes into the stream, and the rewind lets ComputeHash
                ' read from the start; without either step the hash would cover incomplete or no
                ' data.
                writer.Flush()
                stream.Position = 0
                Using hash As SHA256 = SHA256.Create()
                    Return BitConverter.
                        ToString(hash.ComputeHash(stream)).
                        Replace("-", String.Empty).
                        ToLowerInvariant()
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Coordinates are written in X, Y, Z order, and every axis vertex and all three support points
    ''' share this fixed layout.
    ''' </summary>
    Private Shared Sub WritePoint(ByVal writer As BinaryWriter, ByVal point As ModelPoint3)
        writer.Write(point.X)
        writer.Write(point.Y)
        writer.Write(point.Z)
    End Sub
End Class
End Namespace
