' Holds an immutable snapshot of a topology kind, its outer edges, its interior edges and an
' optional diagnostic code, and checks all of them in the constructor. The short constructor
' passes an empty interior list to the full one. Both edge sequences are copied into new lists and
' wrapped as read-only collections, so later changes to the caller's sequences do not reach the
' snapshot. An Unknown kind must come with no edges at all.
Imports System.Collections.ObjectModel

Namespace DrawingCore
''' <summary>Описывает реальное топологическое разбиение горизонтального AutoCAD BRep.</summary>
Public NotInheritable Class ModelTopologySnapshot

    Private ReadOnly edgesValue As ReadOnlyCollection(Of ModelTopologyEdge)
    Private ReadOnly interiorEdgesValue As ReadOnlyCollection(Of ModelTopologyEdge)
    Public ReadOnly Property Kind As ModelTopologyKind
    Public ReadOnly Property Edges As IReadOnlyList(Of ModelTopologyEdge)
        Get
            Return edgesValue
        End Get
    End Property
    Public ReadOnly Property InteriorEdges As IReadOnlyList(Of ModelTopologyEdge)
        Get
            Return interiorEdgesValue
        End Get
    End Property
    Public ReadOnly Property DiagnosticCode As String

    ''' <summary>
    ''' The empty array satisfies the full constructor's null check on interiorEdges and produces an
    ''' empty InteriorEdges list.
    ''' </summary>
    Public Sub New(kind As ModelTopologyKind, edges As IEnumerable(Of ModelTopologyEdge), Optional diagnosticCode As String = Nothing)
        Me.New(kind, edges, diagnosticCode, {})
    End Sub

    Public Sub New(kind As ModelTopologyKind, edges As IEnumerable(Of ModelTopologyEdge), diagnosticCode As String,
                   interiorEdges As IEnumerable(Of ModelTopologyEdge))
        ContractValidation.ValidateEnum(kind, "kind")
        If edges Is Nothing Then Throw New ArgumentNullException(NameOf(edges))
        If interiorEdges Is Nothing Then Throw New ArgumentNullException(NameOf(interiorEdges))

        ' Each input sequence is enumerated only once, so a lazy or single-pass enumerable works,
        ' and the stored list does not depend on the caller's source.
        Dim edgeList As New List(Of ModelTopologyEdge)()
        For Each edge In edges
            If edge Is Nothing Then
                Throw New ArgumentException("Коллекция содержит пустое ребро топологии.", NameOf(edges))
            End If
            edgeList.Add(edge)
        Next

        Dim interiorEdgeList As New List(Of ModelTopologyEdge)()
        For Each edge In interiorEdges
            If edge Is Nothing Then Throw New ArgumentException("Коллекция содержит пустое внутреннее ребро топологии.", NameOf(interiorEdges))
            ' Interior edges must carry exactly ModelTopologyEdgeFlags.None; any flag makes the whole
            ' snapshot invalid.
            If edge.Flags <> ModelTopologyEdgeFlags.[None] Then
                Throw New ArgumentException("Внутреннее ребро грани не может содержать флаги BRep.", NameOf(interiorEdges))
            End If
            interiorEdgeList.Add(edge)
        Next

        ' Unknown is all-or-nothing. Unknown with zero edges and zero interior edges passes, while
        ' Unknown with one interior edge throws, and the error is reported against edges.
        If kind = ModelTopologyKind.Unknown AndAlso (edgeList.Count <> 0 OrElse interiorEdgeList.Count <> 0) Then
            Throw New ArgumentException("Неизвестная топология не может содержать частичный набор ребер.", NameOf(edges))
        End If
        ' Nothing means no reason and is allowed. An empty or whitespace-only string is rejected,
        ' and a non-blank code is stored untrimmed.
        If diagnosticCode IsNot Nothing AndAlso String.IsNullOrWhiteSpace(diagnosticCode) Then
            Throw New ArgumentException("Код причины топологии не задан.", NameOf(diagnosticCode))
        End If

        Me.Kind = kind
        edgesValue = New ReadOnlyCollection(Of ModelTopologyEdge)(edgeList)
        interiorEdgesValue = New ReadOnlyCollection(Of ModelTopologyEdge)(interiorEdgeList)
        Me.DiagnosticCode = diagnosticCode
    End Sub

End Class
End Namespace
