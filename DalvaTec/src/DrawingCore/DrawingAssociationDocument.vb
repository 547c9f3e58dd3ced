' Holds one immutable association between a drawing and a source capture: the capture last used,
' the source element bindings, the dimension intents measured between bound elements, and the
' drawing style. The constructor checks every input before it stores anything, so any instance the
' engine or session holds already meets the binding and dimension rules below. Editing means
' building a new instance from the old one's parts.
Option Strict On
Option Explicit On
Option Infer Off
Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel

Namespace DrawingCore
Public NotInheritable Class DrawingAssociationDocument

    Private _LastKnownCapture As SourceCapture
    Private ReadOnly bindingsValue As ReadOnlyCollection(Of SourceElementBinding)
    Private ReadOnly dimensionsValue As ReadOnlyCollection(Of DrawingDimensionIntent)
    Private _Style As CubeDrawingStyle

    Public Sub New(ByVal lastKnownCapture As SourceCapture,
                   ByVal bindings As IEnumerable(Of SourceElementBinding),
                   ByVal dimensions As IEnumerable(Of DrawingDimensionIntent),
                   ByVal style As CubeDrawingStyle)
        If lastKnownCapture Is Nothing Then Throw New ArgumentNullException(NameOf(lastKnownCapture))
        If bindings Is Nothing Then Throw New ArgumentNullException(NameOf(bindings))
        If dimensions Is Nothing Then Throw New ArgumentNullException(NameOf(dimensions))
        If style Is Nothing Then Throw New ArgumentNullException(NameOf(style))
        ' Bindings are copied into a list owned by this instance, so later changes to the caller's
        ' sequence cannot alter Bindings.
        Dim bindingList As New List(Of SourceElementBinding)()
        ' Ids are compared ordinally, so ids that differ only in letter case count as two
        ' different bindings.
        Dim seenBindingIds As New HashSet(Of String)(StringComparer.Ordinal)
        For Each binding As SourceElementBinding In bindings
            If binding Is Nothing Then Throw New ArgumentException("Коллекция содержит пустую привязку.", NameOf(bindings))
            ' Every binding must belong to the capture's scope, as judged by Scope.Matches, and a
            ' single binding from another scope rejects the whole set.
            If Not lastKnownCapture.Scope.Matches(binding.Reference.Scope) Then
                Throw New ArgumentException("Привязка относится к другой опоре.", NameOf(bindings))
            End If
            If Not seenBindingIds.Add(binding.BindingId) Then
                Throw New ArgumentException("Идентификатор привязки должен быть уникальным.", NameOf(bindings))
            End If
            bindingList.Add(binding)
        Next
        ' Dimensions are checked after bindings because each of a dimension's two features must
        ' name a BindingId already collected in seenBindingIds. A dimension pointing at an id
        ' absent from bindings throws.
        Dim dimensionList As New List(Of DrawingDimensionIntent)()
        Dim seenDimensionIds As New HashSet(Of String)(StringComparer.Ordinal)
        For Each dimension As DrawingDimensionIntent In dimensions
            If dimension Is Nothing Then Throw New ArgumentException("Коллекция содержит пустой размер.", NameOf(dimensions))
            If Not seenDimensionIds.Add(dimension.DimensionId) Then
                Throw New ArgumentException("Идентификатор размера должен быть уникальным.", NameOf(dimensions))
            End If
            If Not seenBindingIds.Contains(dimension.FirstFeature.BindingId) OrElse Not seenBindingIds.Contains(dimension.SecondFeature.BindingId) Then
                Throw New ArgumentException("Размер ссылается на неизвестную привязку.", NameOf(dimensions))
            End If
            dimensionList.Add(dimension)
        Next
        _LastKnownCapture = lastKnownCapture
        ' Wrapping the private lists in ReadOnlyCollection exposes them as IReadOnlyList without
        ' giving callers a way to add or remove items.
        bindingsValue = New ReadOnlyCollection(Of SourceElementBinding)(bindingList)
        dimensionsValue = New ReadOnlyCollection(Of DrawingDimensionIntent)(dimensionList)
        _Style = style
    End Sub

    Public ReadOnly Property LastKnownCapture As SourceCapture
        Get
            Return _LastKnownCapture
        End Get
    End Property

    Public ReadOnly Property Bindings As IReadOnlyList(Of SourceElementBinding)
        Get
            Return bindingsValue
        End Get
    End Property

    Public ReadOnly Property Dimensions As IReadOnlyList(Of DrawingDimensionIntent)
        Get
            Return dimensionsValue
        End Get
    End Property

    Public ReadOnly Property Style As CubeDrawingStyle
        Get
            Return _Style
        End Get
    End Property

End Class
End Namespace
