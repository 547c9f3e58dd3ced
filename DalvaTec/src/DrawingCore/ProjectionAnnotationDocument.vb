Imports System.Collections.ObjectModel

Namespace DrawingCore

''' <summary>
''' The annotations of one projection sheet: element bindings, user dimensions, leaders, level
''' marks, free texts, offsets of automatic dimensions and dimension alignment groups. Immutable.
''' Each collection is kept in ordinal order of its ids, the order WorkingDrawingDocumentFileStore
''' writes and requires on reading, so a document reads back as it was saved.
''' </summary>
Public NotInheritable Class ProjectionAnnotationDocument

    ''' <summary>
    ''' The shared empty instance is built through the public constructor, so it gets the same
    ''' sorting and checks. Its final True means automatic dimensions are shown, and IsDefault
    ''' compares against that flag too.
    ''' </summary>
    Private Shared ReadOnly EmptyValue As New ProjectionAnnotationDocument(
        Enumerable.Empty(Of SourceElementBinding)(),
        Enumerable.Empty(Of ProjectionLinearDimensionIntent)(),
        Enumerable.Empty(Of ProjectionLeaderIntent)(),
        Enumerable.Empty(Of ProjectionLevelMarkIntent)(),
        Enumerable.Empty(Of ProjectionFreeTextIntent)(),
        Enumerable.Empty(Of ProjectionAutomaticDimensionOffset)(),
        Enumerable.Empty(Of ProjectionDimensionAlignmentGroup)(),
        True)

    ''' <summary>
    ''' Each collection is copied, checked for null entries and repeated ids, and sorted by its own
    ''' key. The first collection that fails throws with its own parameter name.
    ''' </summary>
    Public Sub New(bindings As IEnumerable(Of SourceElementBinding),
                   dimensions As IEnumerable(Of ProjectionLinearDimensionIntent),
                   leaders As IEnumerable(Of ProjectionLeaderIntent),
                   levelMarks As IEnumerable(Of ProjectionLevelMarkIntent),
                   freeTexts As IEnumerable(Of ProjectionFreeTextIntent),
                   automaticDimensionOffsets As IEnumerable(Of ProjectionAutomaticDimensionOffset),
                   dimensionGroups As IEnumerable(Of ProjectionDimensionAlignmentGroup),
                   showAutomaticDimensions As Boolean)
        ' Ids only have to be unique within one collection, so a leader and a dimension may share
        ' an AnnotationId.
        _Bindings = Canonical(bindings, Function(item) item.BindingId, NameOf(bindings))
        _Dimensions = Canonical(dimensions, Function(item) item.AnnotationId, NameOf(dimensions))
        _Leaders = Canonical(leaders, Function(item) item.AnnotationId, NameOf(leaders))
        _LevelMarks = Canonical(levelMarks, Function(item) item.AnnotationId, NameOf(levelMarks))
        _FreeTexts = Canonical(freeTexts, Function(item) item.AnnotationId, NameOf(freeTexts))
        _AutomaticDimensionOffsets = Canonical(automaticDimensionOffsets, Function(item) item.DimensionKey, NameOf(automaticDimensionOffsets))
        _DimensionGroups = Canonical(dimensionGroups, Function(item) item.GroupId, NameOf(dimensionGroups))
        _ShowAutomaticDimensions = showAutomaticDimensions
    End Sub

    ''' <summary>
    ''' No annotations, with automatic dimensions shown: what a sheet without annotations shows.
    ''' </summary>
    Public Shared ReadOnly Property Empty As ProjectionAnnotationDocument
        Get
            Return EmptyValue
        End Get
    End Property

    Public ReadOnly Property Bindings As IReadOnlyList(Of SourceElementBinding)

    Public ReadOnly Property Dimensions As IReadOnlyList(Of ProjectionLinearDimensionIntent)

    Public ReadOnly Property Leaders As IReadOnlyList(Of ProjectionLeaderIntent)

    Public ReadOnly Property LevelMarks As IReadOnlyList(Of ProjectionLevelMarkIntent)

    Public ReadOnly Property FreeTexts As IReadOnlyList(Of ProjectionFreeTextIntent)

    Public ReadOnly Property AutomaticDimensionOffsets As IReadOnlyList(Of ProjectionAutomaticDimensionOffset)

    Public ReadOnly Property DimensionGroups As IReadOnlyList(Of ProjectionDimensionAlignmentGroup)

    Public ReadOnly Property ShowAutomaticDimensions As Boolean

    ''' <summary>
    ''' True when the document says nothing beyond Empty.
    ''' </summary>
    Public ReadOnly Property IsDefault As Boolean
        Get
            ' A document with every collection empty but ShowAutomaticDimensions False is not
            ' default, because the flag differs from the empty instance.
            Return SemanticallyEquals(EmptyValue)
        End Get
    End Property

    ''' <summary>
    ''' Every binding must point into the given support scope; a document without bindings
    ''' matches any scope.
    ''' </summary>
    Public Function MatchesScope(scope As SupportScope) As Boolean
        If scope Is Nothing Then Throw New ArgumentNullException(NameOf(scope))
        Return Bindings.All(Function(item) item.Reference.Scope.Matches(scope))
    End Function

    ''' <summary>
    ''' Same content as the other document: the same scopes and the same persisted form.
    ''' </summary>
    Public Function SemanticallyEquals(other As ProjectionAnnotationDocument) As Boolean
        If other Is Nothing Then Return False
        If Object.ReferenceEquals(Me, other) Then Return True
        ' The flag and the counts are compared first, so a mismatch returns False before any XML
        ' is built.
        If ShowAutomaticDimensions <> other.ShowAutomaticDimensions OrElse
           Bindings.Count <> other.Bindings.Count OrElse
           Dimensions.Count <> other.Dimensions.Count OrElse
           Leaders.Count <> other.Leaders.Count OrElse
           LevelMarks.Count <> other.LevelMarks.Count OrElse
           FreeTexts.Count <> other.FreeTexts.Count OrElse
           AutomaticDimensionOffsets.Count <> other.AutomaticDimensionOffsets.Count OrElse
           DimensionGroups.Count <> other.DimensionGroups.Count Then
            Return False
        End If
        ' Both lists are in ordinal BindingId order, so each index pairs the bindings at the same
        ' sorted position. Their scopes are compared here as well as in the XML below.
        For index = 0 To Bindings.Count - 1
            If Not Bindings(index).Reference.Scope.Matches(other.Bindings(index).Reference.Scope) Then Return False
        Next
        ' Both documents are turned into their persisted elements and compared with
        ' XNode.DeepEquals. Since every collection is already sorted, documents built from the
        ' same items in a different order give equal elements.
        Return XNode.DeepEquals(WorkingDrawingDocumentFileStore.CreateAnnotationsElement(Me),
                                WorkingDrawingDocumentFileStore.CreateAnnotationsElement(other))
    End Function

    Private Shared Function Canonical(Of T)(items As IEnumerable(Of T),
                                           key As Func(Of T, String),
                                           parameterName As String) As ReadOnlyCollection(Of T)
        If items Is Nothing Then Throw New ArgumentNullException(parameterName)
        ' The content is copied once, so later changes to the caller's sequence do not reach the
        ' document. Null entries are rejected before sorting, so key is never called on Nothing.
        Dim copy As List(Of T) = items.ToList()
        If copy.Any(Function(item) item Is Nothing) Then
            Throw New ArgumentException("Коллекция аннотаций содержит пустой элемент.", parameterName)
        End If
        ' List.Sort is not stable, but ties are rejected just below, so the keys alone fix the
        ' final order. Ordinal comparison uses character codes, so ids "b", "A", "a" sort as "A",
        ' "a", "b". A null key sorts before every other key.
        copy.Sort(Function(left, right) String.CompareOrdinal(key(left), key(right)))
        ' After sorting, equal keys sit next to each other, so one pass over neighbours finds any
        ' repeat. Ids that differ only in case, such as "A" and "a", count as distinct, but two
        ' null keys count as a repeat. With zero or one item the loop does not run.
        For index = 1 To copy.Count - 1
            If String.Equals(key(copy(index - 1)), key(copy(index)), StringComparison.Ordinal) Then
                Throw New ArgumentException("Идентификаторы аннотаций повторяются.", parameterName)
            End If
        Next
        ' The wrapped list is the private copy and nothing else holds it, so the exposed
        ' collection cannot change after construction.
        Return New ReadOnlyCollection(Of T)(copy)
    End Function

End Class

End Namespace
