' Turns bridge composition data into ribbon status numbers using only the values passed in.
' ResolveTopic maps a ribbon control id plus its header text to a topic key. Count takes that key,
' a bridge id and BridgeRibbonBuildFact rows and returns how many distinct built items of the
' topic belong to that bridge; supports are counted by support number, other topics by distinct
' object id. CountCones counts cones separately from sets of line ids.
' BridgeRibbonTopicPresentation carries a finished label and built flag.
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq

''' <summary>
''' Чистая логика presentation-статуса ленты: без доступа к документу, транзакциям и Ribbon API.
''' </summary>
Friend NotInheritable Class BridgeRibbonBuildStatus
    Private Const ControlPrefix As String = "rbproj_my_custom_tab_common_my_custom_subgroup_3item"
    ''' <summary>
    ''' Topics and Headers are paired by index, and the index is also the control id suffix, so both
    ''' arrays must keep the same order and length.
    ''' </summary>
    Private Shared ReadOnly Topics As String() = {
        "beams", "pavement", "middle", "end", "cones", "monolith",
        "slab", "transition", "fence"
    }
    Private Shared ReadOnly Headers As String() = {
        "балки", "дорожная одежда", "промежуточные опоры",
        "крайние опоры", "конусы", "уч. омонолич.",
        "монолитная плита", "переходные плиты", "ограждения"
    }

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Both the id and the header must match; for example control id ControlPrefix &amp; "3" with
    ''' header "  крайние   опоры " collapses to "крайние опоры" and yields "end". Anything
    ''' unmatched returns empty.
    ''' </summary>
    Friend Shared Function ResolveTopic(controlId As String, header As String) As String
        If String.IsNullOrWhiteSpace(controlId) OrElse String.IsNullOrWhiteSpace(header) Then
            Return String.Empty
        End If
        If controlId = "rbproj_my_custom_tab_common_bridge_constructorsitem2" AndAlso
           String.Equals(NormalizeHeader(header), "крайние консоли", StringComparison.OrdinalIgnoreCase) Then
            Return "edge-console"
        End If

        For i As Integer = 0 To Topics.Length - 1
            If String.Equals(controlId, ControlPrefix & i.ToString(CultureInfo.InvariantCulture), StringComparison.Ordinal) AndAlso
               String.Equals(NormalizeHeader(header), Headers(i), StringComparison.OrdinalIgnoreCase) Then
                Return Topics(i)
            End If
        Next
        Return String.Empty
    End Function

    Friend Shared Function Count(facts As IEnumerable(Of BridgeRibbonBuildFact), bridgeId As String, topic As String) As Integer
        Dim target As Guid
        ' A bridge id that is not a Guid gives 0 for every topic.
        If facts Is Nothing OrElse Not Guid.TryParse(If(bridgeId, String.Empty).Trim(), target) Then Return 0
        Dim normalizedTopic As String = If(topic, String.Empty).Trim().ToLowerInvariant()
        ' Supports are matched by support class, 2 for intermediate and 1 for end supports,
        ' instead of by object type.
        Select Case normalizedTopic
            Case "middle" : Return CountSupports(facts, target, 2)
            Case "end" : Return CountSupports(facts, target, 1)
        End Select
        Dim wanted As HashSet(Of Integer) = PhysicalTypes(normalizedTopic)
        ' Topics without a type set here, such as "cones", return 0; cones are counted through
        ' CountCones.
        If wanted Is Nothing Then Return 0
        Dim ids As New HashSet(Of String)(StringComparer.Ordinal)
        For Each fact As BridgeRibbonBuildFact In facts
            If fact IsNot Nothing AndAlso fact.IsModel3D AndAlso SameBridge(fact.BridgeId, target) AndAlso wanted.Contains(fact.ObjectType) Then
                ' Ids are canonicalised before deduplication, so two spellings of the same Guid
                ' count once.
                Dim canonical As String = NormalizeObjectId(fact.ObjectId)
                If canonical.Length > 0 Then ids.Add(canonical)
            End If
        Next
        Return ids.Count
    End Function

    ''' <summary>
    ''' Each record is a group of line ids. A group counts only if every id is positive and present
    ''' in existingLineIds, and groups overlapping any other distinct group are dropped. Example:
    ''' existing {1..5}, records [3,1], [1,3,1], [2,3], [5] give keys "1,3", "2,3", "5"; the first
    ''' two share 3, so the result is 3 - 2 = 1.
    ''' </summary>
    Friend Shared Function CountCones(recordLineIds As IEnumerable(Of IEnumerable(Of Integer)), existingLineIds As IEnumerable(Of Integer)) As Integer
        If recordLineIds Is Nothing OrElse existingLineIds Is Nothing Then Return 0
        Dim existing As New HashSet(Of Integer)(existingLineIds.Where(Function(uid) uid > 0))
        If existing.Count = 0 Then Return 0

        Dim exactSets As New Dictionary(Of String, HashSet(Of Integer))(StringComparer.Ordinal)
        For Each item As IEnumerable(Of Integer) In recordLineIds
            If item Is Nothing Then Continue For
            ' Sorting and removing duplicates makes identical groups in any order produce the same
            ' key.
            Dim ids As Integer() = item.Distinct().OrderBy(Function(uid) uid).ToArray()
            If ids.Length = 0 OrElse ids.Any(Function(uid) uid <= 0 OrElse Not existing.Contains(uid)) Then Continue For
            Dim key As String = String.Join(",", ids.Select(Function(uid) uid.ToString(CultureInfo.InvariantCulture)))
            If Not exactSets.ContainsKey(key) Then exactSets.Add(key, New HashSet(Of Integer)(ids))
        Next

        Dim overlapping As New HashSet(Of String)(StringComparer.Ordinal)
        Dim keys As String() = exactSets.Keys.ToArray()
        For i As Integer = 0 To keys.Length - 1
            For j As Integer = i + 1 To keys.Length - 1
                If exactSets(keys(i)).Overlaps(exactSets(keys(j))) Then
                    overlapping.Add(keys(i))
                    overlapping.Add(keys(j))
                End If
            Next
        Next
        ' Each overlapping key is in the set once, so subtracting its size never counts a group
        ' twice.
        Return exactSets.Count - overlapping.Count
    End Function

    ''' <summary>
    ''' A support number counts only if it has both a type 104 fact of the requested class and a 3D
    ''' fact of a support physical type; for example constructed {1,2,3} and physical {2,3,5} give
    ''' 2.
    ''' </summary>
    Private Shared Function CountSupports(facts As IEnumerable(Of BridgeRibbonBuildFact), targetBridge As Guid, supportClass As Integer) As Integer
        Dim constructed As New HashSet(Of Integer)()
        Dim physical As New HashSet(Of Integer)()
        For Each fact As BridgeRibbonBuildFact In facts
            ' Facts with no support number, a blank object id or another bridge are skipped for
            ' both sets.
            If fact Is Nothing OrElse fact.SupportNumber <= 0 OrElse NormalizeObjectId(fact.ObjectId).Length = 0 OrElse Not SameBridge(fact.BridgeId, targetBridge) Then Continue For
            If fact.ObjectType = 104 AndAlso fact.SupportClass = supportClass Then
                constructed.Add(fact.SupportNumber)
            ElseIf fact.IsModel3D AndAlso IsSupportPhysicalType(fact.ObjectType) Then
                physical.Add(fact.SupportNumber)
            End If
        Next
        constructed.IntersectWith(physical)
        Return constructed.Count
    End Function

    ''' <summary>
    ''' A new set is returned on each call, so callers may change it freely.
    ''' </summary>
    Private Shared Function PhysicalTypes(topic As String) As HashSet(Of Integer)
        Select Case topic
            Case "beams" : Return New HashSet(Of Integer) From {163}
            Case "pavement" : Return New HashSet(Of Integer) From {205}
            Case "monolith" : Return New HashSet(Of Integer) From {180}
            Case "slab" : Return New HashSet(Of Integer) From {207}
            Case "transition" : Return New HashSet(Of Integer) From {209}
            Case "edge-console" : Return New HashSet(Of Integer) From {227}
            Case "fence" : Return New HashSet(Of Integer) From {213, 214, 215, 216, 217, 218}
            Case Else : Return Nothing
        End Select
    End Function

    Private Shared Function IsSupportPhysicalType(objectType As Integer) As Boolean
        Return (objectType >= 164 AndAlso objectType <= 179) OrElse objectType = 203
    End Function

    Private Shared Function SameBridge(value As String, target As Guid) As Boolean
        Dim parsed As Guid
        Return Guid.TryParse(If(value, String.Empty).Trim(), parsed) AndAlso parsed.Equals(target)
    End Function

    Private Shared Function NormalizeObjectId(value As String) As String
        Dim text As String = If(value, String.Empty).Trim()
        If text.Length = 0 Then Return String.Empty
        Dim parsed As Guid
        ' Guids become "g:" plus the 32-digit form, and other text is kept with an "r:" prefix so
        ' it cannot collide with a Guid key.
        Return If(Guid.TryParse(text, parsed), "g:" & parsed.ToString("N"), "r:" & text)
    End Function

    Private Shared Function NormalizeHeader(value As String) As String
        ' A Nothing separator splits on whitespace, so runs of spaces, tabs or line breaks become
        ' one space and the ends are trimmed.
        Return String.Join(" ", If(value, String.Empty).Split(CType(Nothing, Char()), StringSplitOptions.RemoveEmptyEntries))
    End Function
End Class

''' <summary>Одна строка состава моста; текст интерфейса сюда не входит.</summary>
Friend NotInheritable Class BridgeRibbonBuildFact
    ''' <summary>
    ''' Null ids from the constructor are stored as empty strings, so readers never see Nothing.
    ''' </summary>
    Private _ObjectId As String
    Private _BridgeId As String
    Private _ObjectType As Integer
    Private _IsModel3D As Boolean
    Private _SupportNumber As Integer
    Private _SupportClass As Integer

    Friend Sub New(objectId As String, bridgeId As String, objectType As Integer, isModel3D As Boolean, supportNumber As Integer, supportClass As Integer)
        _ObjectId = If(objectId, String.Empty)
        _BridgeId = If(bridgeId, String.Empty)
        _ObjectType = objectType
        _IsModel3D = isModel3D
        _SupportNumber = supportNumber
        _SupportClass = supportClass
    End Sub

    Friend ReadOnly Property ObjectId As String
        Get
            Return _ObjectId
        End Get
    End Property

    Friend ReadOnly Property BridgeId As String
        Get
            Return _BridgeId
        End Get
    End Property

    Friend ReadOnly Property ObjectType As Integer
        Get
            Return _ObjectType
        End Get
    End Property

    Friend ReadOnly Property IsModel3D As Boolean
        Get
            Return _IsModel3D
        End Get
    End Property

    Friend ReadOnly Property SupportNumber As Integer
        Get
            Return _SupportNumber
        End Get
    End Property

    Friend ReadOnly Property SupportClass As Integer
        Get
            Return _SupportClass
        End Get
    End Property
End Class

Friend NotInheritable Class BridgeRibbonTopicPresentation
    ''' <summary>
    ''' Null text is stored as empty.
    ''' </summary>
    Private _Text As String
    Private _Built As Boolean

    Friend Sub New(text As String, built As Boolean)
        _Text = If(text, String.Empty)
        _Built = built
    End Sub

    ''' <summary>Готовая подпись вкладки.</summary>
    Friend ReadOnly Property Text As String
        Get
            Return _Text
        End Get
    End Property

    ''' <summary>Признак построения.</summary>
    Friend ReadOnly Property Built As Boolean
        Get
            Return _Built
        End Get
    End Property
End Class
