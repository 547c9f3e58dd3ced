' Immutable result types for resolving projection annotations against a view. Resolved linear
' dimensions and leaders pair each intent with its model-space points and the same points in view
' coordinates. ProjectionAnnotationIssue records one resolution problem together with its
' candidate references, kept in sorted order. ProjectionAnnotationResolution gathers dimensions,
' leaders, level marks and issues into read-only lists, and CanPublish is true only when the issue
' list is empty. Each constructor checks its arguments before storing anything and copies incoming
' sequences into private lists exposed only through read-only wrappers, so later changes to the
' caller's collections do not reach a finished object.
Imports System.Collections.ObjectModel

Namespace DrawingCore

  ''' <summary>
  ''' Describes one annotation that could not be resolved. The candidate list is fixed at
  ''' construction and sorted, so issues built from the same references in a different order expose
  ''' them in the same key order.
  ''' </summary>
  Public NotInheritable Class ProjectionAnnotationIssue
    Private ReadOnly candidatesValue As ReadOnlyCollection(Of SourceElementReference)

    Public Sub New(ByVal annotationId As String, ByVal bindingId As String, ByVal kind As ProjectionAnnotationIssueKind, ByVal message As String, ByVal candidates As IEnumerable(Of SourceElementReference))
      ContractValidation.ValidateEnum(kind, "kind")
      If candidates Is Nothing Then Throw New ArgumentNullException(NameOf(candidates))

      ' Null ids are stored as empty strings, so AnnotationId and BindingId are never null; blank
      ' ids are stored as given.
      Me.AnnotationId = If(annotationId, String.Empty)
      Me.BindingId = If(bindingId, String.Empty)
      Me.Kind = kind
      Me.Message = ContractValidation.RequiredText(message, NameOf(message))

      ' The sequence is enumerated once into a new list. Nulls must be rejected before sorting
      ' because CompareReferences dereferences both arguments without a check.
      Dim values As List(Of SourceElementReference) = candidates.ToList()
      If values.Any(Function(value) value Is Nothing) Then
        Throw New ArgumentException("Коллекция содержит пустую ссылку.", NameOf(candidates))
      End If

      ' Sort order is BridgeId, SupportAxisRawId, RawElementId, LogicalKind, Representation, then
      ' SemanticKey, with text compared ordinally. For example, RawElementId "A10" sorts before
      ' "A2" because '1' precedes '2'. An empty candidate sequence is allowed and gives an empty
      ' list.
      values.Sort(AddressOf ProjectionAnnotationValidation.CompareReferences)
      candidatesValue = New ReadOnlyCollection(Of SourceElementReference)(values)

    End Sub

    Public ReadOnly Property AnnotationId As String

    Public ReadOnly Property BindingId As String

    Public ReadOnly Property Kind As ProjectionAnnotationIssueKind

    Public ReadOnly Property Message As String

    Public ReadOnly Property Candidates As IReadOnlyList(Of SourceElementReference)
      Get
        Return candidatesValue
      End Get
    End Property

  End Class

  Public NotInheritable Class ResolvedProjectionLinearDimension

    Public Sub New(ByVal intent As ProjectionLinearDimensionIntent, ByVal firstLocalPoint As ModelPoint3, ByVal secondLocalPoint As ModelPoint3, ByVal firstProjectedPoint As ViewPoint2, ByVal secondProjectedPoint As ViewPoint2, ByVal measuredMetres As Double)
      ' Every point is required. The local and projected pairs are stored exactly as given.
      If intent Is Nothing Then Throw New ArgumentNullException(NameOf(intent))
      If firstLocalPoint Is Nothing Then Throw New ArgumentNullException(NameOf(firstLocalPoint))
      If secondLocalPoint Is Nothing Then Throw New ArgumentNullException(NameOf(secondLocalPoint))
      If firstProjectedPoint Is Nothing Then Throw New ArgumentNullException(NameOf(firstProjectedPoint))
      If secondProjectedPoint Is Nothing Then Throw New ArgumentNullException(NameOf(secondProjectedPoint))

      ContractValidation.Finite(measuredMetres, NameOf(measuredMetres))
      ' The measured length must be finite and not negative. Zero is accepted, so a dimension
      ' between coincident points is valid.
      If measuredMetres < 0R Then Throw New ArgumentOutOfRangeException(NameOf(measuredMetres))

      Me.Intent = intent
      Me.FirstLocalPoint = firstLocalPoint
      Me.SecondLocalPoint = secondLocalPoint
      Me.FirstProjectedPoint = firstProjectedPoint
      Me.SecondProjectedPoint = secondProjectedPoint
      Me.MeasuredMetres = measuredMetres
    End Sub

    Public ReadOnly Property Intent As ProjectionLinearDimensionIntent

    Public ReadOnly Property FirstLocalPoint As ModelPoint3

    Public ReadOnly Property SecondLocalPoint As ModelPoint3

    Public ReadOnly Property FirstProjectedPoint As ViewPoint2

    Public ReadOnly Property SecondProjectedPoint As ViewPoint2

    Public ReadOnly Property MeasuredMetres As Double
  End Class

  Public NotInheritable Class ResolvedProjectionLeader
    ''' <summary>
    ''' A leader carries its intent, one anchor in model space and the same anchor in view
    ''' coordinates; all three are required.
    ''' </summary>
    Public Sub New(ByVal intent As ProjectionLeaderIntent, ByVal localAnchor As ModelPoint3, ByVal projectedAnchor As ViewPoint2)
      If intent Is Nothing Then Throw New ArgumentNullException(NameOf(intent))
      If localAnchor Is Nothing Then Throw New ArgumentNullException(NameOf(localAnchor))
      If projectedAnchor Is Nothing Then Throw New ArgumentNullException(NameOf(projectedAnchor))

      Me.Intent = intent
      Me.LocalAnchor = localAnchor
      Me.ProjectedAnchor = projectedAnchor
    End Sub

    Public ReadOnly Property Intent As ProjectionLeaderIntent

    Public ReadOnly Property LocalAnchor As ModelPoint3

    Public ReadOnly Property ProjectedAnchor As ViewPoint2

  End Class

  ''' <summary>
  ''' Outcome of resolving one view's annotation intents. Issues do not remove resolved items, so
  ''' one result can hold dimensions and issues at the same time.
  ''' </summary>
  Public NotInheritable Class ProjectionAnnotationResolution
    Private ReadOnly dimensionsValue As ReadOnlyCollection(Of ResolvedProjectionLinearDimension)
    Private ReadOnly leadersValue As ReadOnlyCollection(Of ResolvedProjectionLeader)
    Private ReadOnly levelMarksValue As ReadOnlyCollection(Of ResolvedProjectionLevelMark)
    Private ReadOnly issuesValue As ReadOnlyCollection(Of ProjectionAnnotationIssue)

    Public Sub New(ByVal dimensions As IEnumerable(Of ResolvedProjectionLinearDimension), ByVal leaders As IEnumerable(Of ResolvedProjectionLeader), ByVal issues As IEnumerable(Of ProjectionAnnotationIssue))
      ' Callers that have no level marks go through the full constructor with an empty array, so
      ' LevelMarks is never null.
      Me.New(dimensions, leaders, Array.Empty(Of ResolvedProjectionLevelMark)(), issues)
    End Sub

    ''' <summary>
    ''' Создает результат разрешения аннотационных намерений для конкретного вида.
    ''' </summary>
    ''' <param name="dimensions">Разрешенные линейные размеры.</param>
    ''' <param name="leaders">Разрешенные выноски.</param>
    ''' <param name="levelMarks">Разрешенные аксонометрические отметки уровней.</param>
    ''' <param name="issues">Проблемы разрешения, блокирующие публикацию.</param>
    Public Sub New(
        ByVal dimensions As IEnumerable(Of ResolvedProjectionLinearDimension),
        ByVal leaders As IEnumerable(Of ResolvedProjectionLeader),
        ByVal levelMarks As IEnumerable(Of ResolvedProjectionLevelMark),
        ByVal issues As IEnumerable(Of ProjectionAnnotationIssue))
      If dimensions Is Nothing Then Throw New ArgumentNullException(NameOf(dimensions))
      If leaders Is Nothing Then Throw New ArgumentNullException(NameOf(leaders))
      If levelMarks Is Nothing Then Throw New ArgumentNullException(NameOf(levelMarks))
      If issues Is Nothing Then Throw New ArgumentNullException(NameOf(issues))

      ' Each sequence is enumerated exactly once. Copying before the null scan means a lazy query
      ' is not run twice.
      Dim dimensionValues As List(Of ResolvedProjectionLinearDimension) = dimensions.ToList()
      Dim leaderValues As List(Of ResolvedProjectionLeader) = leaders.ToList()
      Dim levelMarkValues As List(Of ResolvedProjectionLevelMark) = levelMarks.ToList()
      Dim issueValues As List(Of ProjectionAnnotationIssue) = issues.ToList()
      ' A null in any of the four sequences fails the whole construction. The exception names no
      ' parameter, so only the message hints at the problem.
      If dimensionValues.Any(Function(value) value Is Nothing) OrElse
          leaderValues.Any(Function(value) value Is Nothing) OrElse
          levelMarkValues.Any(Function(value) value Is Nothing) OrElse
          issueValues.Any(Function(value) value Is Nothing) Then
        Throw New ArgumentException("Результат разрешения содержит пустой элемент.")
      End If

      dimensionsValue = New ReadOnlyCollection(Of ResolvedProjectionLinearDimension)(dimensionValues)
      leadersValue = New ReadOnlyCollection(Of ResolvedProjectionLeader)(leaderValues)
      levelMarksValue = New ReadOnlyCollection(Of ResolvedProjectionLevelMark)(levelMarkValues)
      issuesValue = New ReadOnlyCollection(Of ProjectionAnnotationIssue)(issueValues)
    End Sub

    ''' <summary>
    ''' Publishing depends only on the issue count. A result with no dimensions, leaders or marks
    ''' and no issues still reports True, and a single issue of any kind blocks it.
    ''' </summary>
    Public ReadOnly Property CanPublish As Boolean
      Get
        Return Issues.Count = 0
      End Get
    End Property

    Public ReadOnly Property Dimensions As IReadOnlyList(Of ResolvedProjectionLinearDimension)
      Get
        Return dimensionsValue
      End Get
    End Property

    Public ReadOnly Property Leaders As IReadOnlyList(Of ResolvedProjectionLeader)
      Get
        Return leadersValue
      End Get
    End Property

    ''' <summary>
    ''' Возвращает разрешенные аксонометрические отметки уровней.
    ''' </summary>
    Public ReadOnly Property LevelMarks As IReadOnlyList(Of ResolvedProjectionLevelMark)
      Get
        Return levelMarksValue
      End Get
    End Property

    Public ReadOnly Property Issues As IReadOnlyList(Of ProjectionAnnotationIssue)
      Get
        Return issuesValue
      End Get
    End Property

  End Class

End Namespace
