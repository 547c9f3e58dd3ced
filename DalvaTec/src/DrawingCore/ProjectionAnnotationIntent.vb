' Holds immutable intent records for projection drawing annotations: linear dimensions, leaders,
' level marks, free sheet text, manual offsets of automatic dimensions, and alignment groups of
' dimensions. Each constructor checks every input through ProjectionAnnotationValidation,
' ContractValidation and ProjectionViewIdentity, throwing ArgumentException or
' ArgumentNullException before the object exists, so a built instance always meets those rules.
' The shorter overloads fill in missing arguments and delegate to the fullest constructor, which
' is the only place the checks and assignments run. When only a ProjectionKind is given,
' ProjectionViewIdentity.CanonicalId derives the view id from it.
Imports System.Collections.ObjectModel

Namespace DrawingCore

''' <summary>
''' Намерение создания линейного проекционного размера — ИДЕНТИФИКАТОР, НЕ ГЕОМЕТРИЯ.
''' Содержит имя вида, две привязки к точкам на одной семантической оси, а также выделенное
''' пользователем смещение размерной линии на бумаге (<see cref="PaperManualOffset"/>).
''' </summary>
Public NotInheritable Class ProjectionLinearDimensionIntent

    ''' <summary>
    ''' Overload without anchor witnesses: it delegates with Nothing for both witnesses. Its
    ''' textOverride defaults to Nothing, which the fullest constructor hands to OptionalText.
    ''' </summary>
    Public Sub New(annotationId As String,
                   view As ProjectionKind,
                   firstFeature As SemanticFeatureReference,
                   secondFeature As SemanticFeatureReference,
                   paperManualOffset As PaperPoint2,
                   Optional textOverride As String = Nothing)
        Me.New(annotationId, view, firstFeature, secondFeature, paperManualOffset, textOverride, Nothing, Nothing)
    End Sub

    Public Sub New(annotationId As String,
                   view As ProjectionKind,
                   firstFeature As SemanticFeatureReference,
                   secondFeature As SemanticFeatureReference,
                   paperManualOffset As PaperPoint2,
                   textOverride As String,
                   firstWitness As ProjectionAnchorWitness,
                   secondWitness As ProjectionAnchorWitness)
        ' Derives the view id from the view itself, so the later ProjectionViewIdentity.Validate
        ' compares a canonical id against the same kind it was built from.
        Me.New(annotationId, ProjectionViewIdentity.CanonicalId(view),
               view, firstFeature, secondFeature, paperManualOffset, textOverride,
               firstWitness, secondWitness)
    End Sub

    Public Sub New(annotationId As String,
                   viewId As String,
                   view As ProjectionKind,
                   firstFeature As SemanticFeatureReference,
                   secondFeature As SemanticFeatureReference,
                   paperManualOffset As PaperPoint2,
                   textOverride As String,
                   firstWitness As ProjectionAnchorWitness,
                   secondWitness As ProjectionAnchorWitness)
        ' The order matters: the identifier is checked first, then the kind must pass
        ' OrthographicView, and only then is viewId validated against that kind, with the returned
        ' value stored.
        _AnnotationId = ProjectionAnnotationValidation.Identifier(annotationId, NameOf(annotationId))
        ProjectionAnnotationValidation.OrthographicView(view, NameOf(view))
        _ViewId = ProjectionViewIdentity.Validate(viewId, view, NameOf(viewId))
        If firstFeature Is Nothing Then Throw New ArgumentNullException(NameOf(firstFeature))
        If secondFeature Is Nothing Then Throw New ArgumentNullException(NameOf(secondFeature))
        If paperManualOffset Is Nothing Then Throw New ArgumentNullException(NameOf(paperManualOffset))
        ' Both bounds must lie on one semantic axis, since the dimension measures along a single
        ' axis. A mismatch is reported against secondFeature.
        If firstFeature.Axis <> secondFeature.Axis Then
            Throw New ArgumentException("Обе границы размера должны использовать одну семантическую ось.",
                                        NameOf(secondFeature))
        End If
        ' Whether an axis can carry a dimension depends on the view, so the same pair of features
        ' may be valid in one view and rejected in another.
        If Not ProjectionAnnotationValidation.IsDimensionAxisAvailable(view, firstFeature.Axis) Then
            Throw New ArgumentException("Семантическая ось недоступна в выбранном виде.",
                                        NameOf(firstFeature))
        End If
        _View = view
        _FirstFeature = firstFeature
        _SecondFeature = secondFeature
        _PaperManualOffset = paperManualOffset
        _TextOverride = ProjectionAnnotationValidation.OptionalText(textOverride, NameOf(textOverride))
        ' The witnesses are checked against Me.ViewId, which was assigned above. Moving this check
        ' before the _ViewId assignment would compare against Nothing.
        ProjectionAnnotationValidation.ValidateSectionWitnessView(
            firstWitness, Me.ViewId, view, NameOf(firstWitness))
        ProjectionAnnotationValidation.ValidateSectionWitnessView(
            secondWitness, Me.ViewId, view, NameOf(secondWitness))
        _FirstWitness = firstWitness
        _SecondWitness = secondWitness
    End Sub

    Public ReadOnly Property AnnotationId As String

    ''' <summary>
    ''' Id is an alias that returns the same value as AnnotationId; each intent type here that
    ''' carries an annotation id exposes both.
    ''' </summary>
    Public ReadOnly Property Id As String
        Get
            Return AnnotationId
        End Get
    End Property

    Public ReadOnly Property ViewId As String

    Public ReadOnly Property View As ProjectionKind

    Public ReadOnly Property FirstFeature As SemanticFeatureReference

    Public ReadOnly Property SecondFeature As SemanticFeatureReference

    Public ReadOnly Property PaperManualOffset As PaperPoint2

    Public ReadOnly Property TextOverride As String

    Public ReadOnly Property FirstWitness As ProjectionAnchorWitness

    Public ReadOnly Property SecondWitness As ProjectionAnchorWitness

End Class

''' <summary>
''' Намерение аннотации выноски. Привязка использует ту же семантическую границу, что и
''' проекционный размер; выделенная пользователем точка задаёт смещение полки на бумаге,
''' а текст хранится отдельно.
''' </summary>
Public NotInheritable Class ProjectionLeaderIntent

    Public Sub New(annotationId As String,
                   view As ProjectionKind,
                   anchorFeature As SemanticFeatureReference,
                   paperManualOffset As PaperPoint2,
                   text As String)
        ' Overload without a witness: it delegates with Nothing for anchorWitness.
        Me.New(annotationId, view, anchorFeature, paperManualOffset, text, Nothing)
    End Sub

    Public Sub New(annotationId As String,
                   view As ProjectionKind,
                   anchorFeature As SemanticFeatureReference,
                   paperManualOffset As PaperPoint2,
                   text As String,
                   anchorWitness As ProjectionAnchorWitness)
        ' The view id is derived from the kind in the same way as for linear dimensions.
        Me.New(annotationId, ProjectionViewIdentity.CanonicalId(view),
               view, anchorFeature, paperManualOffset, text, anchorWitness)
    End Sub

    Public Sub New(annotationId As String,
                   viewId As String,
                   view As ProjectionKind,
                   anchorFeature As SemanticFeatureReference,
                   paperManualOffset As PaperPoint2,
                   text As String,
                   anchorWitness As ProjectionAnchorWitness)
        ' Same validation order as the linear dimension: identifier, orthographic kind, then a
        ' view id that must match that kind.
        _AnnotationId = ProjectionAnnotationValidation.Identifier(annotationId, NameOf(annotationId))
        ProjectionAnnotationValidation.OrthographicView(view, NameOf(view))
        _ViewId = ProjectionViewIdentity.Validate(viewId, view, NameOf(viewId))
        If anchorFeature Is Nothing Then
            Throw New ArgumentNullException(NameOf(anchorFeature))
        End If
        If paperManualOffset Is Nothing Then
            Throw New ArgumentNullException(NameOf(paperManualOffset))
        End If
        _View = view
        _AnchorFeature = anchorFeature
        _PaperManualOffset = paperManualOffset
        ' Unlike a dimension's override text, leader text goes through RequiredText, because a
        ' leader is stored together with its text.
        _Text = ProjectionAnnotationValidation.RequiredText(text, NameOf(text))
        ' This relies on _ViewId having been set above, exactly as in the dimension constructor.
        ProjectionAnnotationValidation.ValidateSectionWitnessView(
            anchorWitness, Me.ViewId, view, NameOf(anchorWitness))
        _AnchorWitness = anchorWitness
    End Sub

    Public ReadOnly Property AnnotationId As String

    Public ReadOnly Property Id As String
        Get
            Return AnnotationId
        End Get
    End Property

    Public ReadOnly Property ViewId As String

    Public ReadOnly Property View As ProjectionKind

    Public ReadOnly Property AnchorFeature As SemanticFeatureReference

    Public ReadOnly Property PaperManualOffset As PaperPoint2

    Public ReadOnly Property Text As String

    Public ReadOnly Property AnchorWitness As ProjectionAnchorWitness

End Class

''' <summary>
''' Намерение размещения отметки уровня. Привязка сохраняется вместе с видом; точка выделения
''' задаёт смещение значка на бумаге. Режим и уровень отсчёта отметки хранятся как независимые
''' входы; для абсолютного режима уровень отсчёта равен нулю.
''' </summary>
Public NotInheritable Class ProjectionLevelMarkIntent

    Public Sub New(annotationId As String,
                   view As ProjectionKind,
                   bindingId As String,
                   anchorWitness As ProjectionAnchorWitness,
                   paperManualOffset As PaperPoint2,
                   datumMode As ProjectionLevelDatumMode,
                   datumElevationMetres As Double)
        ' The view id is derived from the kind. Here there is no overload that drops the witness,
        ' so a level mark always receives one.
        Me.New(annotationId, ProjectionViewIdentity.CanonicalId(view),
               view, bindingId, anchorWitness, paperManualOffset, datumMode, datumElevationMetres)
    End Sub

    Public Sub New(annotationId As String,
                   viewId As String,
                   view As ProjectionKind,
                   bindingId As String,
                   anchorWitness As ProjectionAnchorWitness,
                   paperManualOffset As PaperPoint2,
                   datumMode As ProjectionLevelDatumMode,
                   datumElevationMetres As Double)
        _AnnotationId = ProjectionAnnotationValidation.Identifier(annotationId, NameOf(annotationId))
        ProjectionAnnotationValidation.OrthographicView(view, NameOf(view))
        _ViewId = ProjectionViewIdentity.Validate(viewId, view, NameOf(viewId))
        ' The binding id goes through the same identifier check as the annotation id, and the
        ' value that check returns is the one stored.
        _BindingId = ProjectionAnnotationValidation.Identifier(bindingId, NameOf(bindingId))
        ' Unlike the dimension and leader witnesses, the anchor witness is mandatory for a level
        ' mark, and null is rejected before the section-view check.
        If anchorWitness Is Nothing Then
            Throw New ArgumentNullException(NameOf(anchorWitness))
        End If
        If paperManualOffset Is Nothing Then
            Throw New ArgumentNullException(NameOf(paperManualOffset))
        End If
        ' The mode must be a defined enum value, and the elevation must be finite, so NaN and
        ' infinities are rejected before the absolute-mode rule is applied.
        ContractValidation.ValidateEnum(datumMode, NameOf(datumMode))
        ContractValidation.Finite(datumElevationMetres, NameOf(datumElevationMetres))
        ' The absolute mode allows only a zero datum. Absolute with 1.5 throws, while other modes
        ' accept any finite elevation, including zero. A negative zero passes this test because
        ' -0.0 compares equal to 0.
        If datumMode = ProjectionLevelDatumMode.Absolute AndAlso datumElevationMetres <> 0R Then
            Throw New ArgumentException(
                "Абсолютная отметка должна использовать нулевой уровень отсчёта.",
                NameOf(datumElevationMetres))
        End If
        _View = view
        ' The witness is validated against Me.ViewId, which was set at the top of the constructor.
        ProjectionAnnotationValidation.ValidateSectionWitnessView(
            anchorWitness, Me.ViewId, view, NameOf(anchorWitness))
        _AnchorWitness = anchorWitness
        _PaperManualOffset = paperManualOffset
        _DatumMode = datumMode
        ' This normalises a negative zero to positive zero, since -0.0 = 0R is true. Equal inputs
        ' therefore always store the same bit pattern.
        _DatumElevationMetres = If(datumElevationMetres = 0R, 0R, datumElevationMetres)
    End Sub

    Public ReadOnly Property AnnotationId As String

    Public ReadOnly Property Id As String
        Get
            Return AnnotationId
        End Get
    End Property

    Public ReadOnly Property ViewId As String

    Public ReadOnly Property View As ProjectionKind

    Public ReadOnly Property BindingId As String

    Public ReadOnly Property AnchorWitness As ProjectionAnchorWitness

    Public ReadOnly Property PaperManualOffset As PaperPoint2

    Public ReadOnly Property DatumMode As ProjectionLevelDatumMode

    Public ReadOnly Property DatumElevationMetres As Double

End Class

''' <summary>
''' Намерение независимого текста на листе. Текст с нормализованными переводами строк
''' хранится вместе с точкой левого верхнего угла в координатах бумаги.
''' </summary>
Public NotInheritable Class ProjectionFreeTextIntent

    ''' <summary>
    ''' Free text has no view or anchor. It is placed only by its top-left point in paper
    ''' coordinates.
    ''' </summary>
    Public Sub New(annotationId As String, text As String, paperTopLeft As PaperPoint2)
        _AnnotationId = ProjectionAnnotationValidation.Identifier(annotationId, NameOf(annotationId))
        If paperTopLeft Is Nothing Then Throw New ArgumentNullException(NameOf(paperTopLeft))
        ' Null text becomes an empty string, so it goes through RequiredText's handling of empty
        ' input. CRLF pairs are replaced first, then lone CRs, so "a\r\nb\rc" becomes "a\nb\nc".
        ' Reversing the two Replace calls would turn each CRLF into two LFs.
        Dim normalizedText As String =
            (If(text, String.Empty)).Replace(Chr(13) & Chr(10), Chr(10)).Replace(Chr(13), Chr(10))
        ' Validation runs on the normalised text, and the name of the original parameter is
        ' reported on failure.
        _Text = ProjectionAnnotationValidation.RequiredText(normalizedText, NameOf(text))
        _PaperTopLeft = paperTopLeft
    End Sub

    Public ReadOnly Property AnnotationId As String

    Public ReadOnly Property Id As String
        Get
            Return AnnotationId
        End Get
    End Property

    Public ReadOnly Property Text As String

    Public ReadOnly Property PaperTopLeft As PaperPoint2

End Class

''' <summary>
''' Намерение смещения АВТОМАТИЧЕСКОГО проекционного размера. Хранится только ключ размера
''' и ненулевое ручное смещение на бумаге.
''' </summary>
Public NotInheritable Class ProjectionAutomaticDimensionOffset

    Public Sub New(dimensionKey As String, paperManualOffset As PaperPoint2)
        ' The key is checked with the automatic-dimension rule, which is separate from the
        ' DimensionKey rule used for group members. The key stored afterwards is the argument as
        ' given.
        ProjectionAnnotationValidation.AutomaticDimensionKey(dimensionKey, NameOf(dimensionKey))
        If paperManualOffset Is Nothing Then Throw New ArgumentNullException(NameOf(paperManualOffset))
        ' An offset is rejected only when both components are zero. For example, (0, 0.5) is
        ' accepted and (0, 0) throws. A negative zero also counts as zero here.
        If paperManualOffset.X = 0R AndAlso paperManualOffset.Y = 0R Then
            Throw New ArgumentException(
                "Нулевое смещение автоматического размера не сохраняется.",
                NameOf(paperManualOffset))
        End If
        _DimensionKey = dimensionKey
        _PaperManualOffset = paperManualOffset
    End Sub

    Public ReadOnly Property DimensionKey As String

    Public ReadOnly Property PaperManualOffset As PaperPoint2

End Class

''' <summary>
''' Группа выравнивания пользовательских размеров. Якорем становится первый ключ группы,
''' порядок участников сохраняется. Объект неизменяем.
''' </summary>
Public NotInheritable Class ProjectionDimensionAlignmentGroup

    ''' <summary>
    ''' This is the upper bound on member keys, checked after the input has been copied into a list.
    ''' </summary>
    Private Const MaximumMembers As Integer = 10006

    ''' <summary>
    ''' Read-only wrapper over the private list built in the constructor. No other reference to that
    ''' list leaves the class, so the membership cannot change after construction.
    ''' </summary>
    Private ReadOnly memberDimensionKeysValue As ReadOnlyCollection(Of String)

    Public Sub New(groupId As String,
                   view As ProjectionKind,
                   orientation As ProjectionDimensionOrientation,
                   mode As ProjectionDimensionGroupMode,
                   normalSign As Integer,
                   spacingMm As Double,
                   memberDimensionKeys As IEnumerable(Of String))
        Me.New(groupId, ProjectionViewIdentity.CanonicalId(view),
               view, orientation, mode, normalSign, spacingMm, memberDimensionKeys)
    End Sub

    ''' <summary>
    ''' The checks run in this order: identifiers and view, the enums, the direction sign, spacing
    ''' against mode, and then the member keys.
    ''' </summary>
    Public Sub New(groupId As String,
                   viewId As String,
                   view As ProjectionKind,
                   orientation As ProjectionDimensionOrientation,
                   mode As ProjectionDimensionGroupMode,
                   normalSign As Integer,
                   spacingMm As Double,
                   memberDimensionKeys As IEnumerable(Of String))
        _GroupId = ProjectionAnnotationValidation.Identifier(groupId, NameOf(groupId))
        ProjectionAnnotationValidation.OrthographicView(view, NameOf(view))
        _ViewId = ProjectionViewIdentity.Validate(viewId, view, NameOf(viewId))
        ContractValidation.ValidateEnum(orientation, NameOf(orientation))
        ContractValidation.ValidateEnum(mode, NameOf(mode))
        ' normalSign only picks a side, so exactly -1 or 1 is accepted. Values such as 0 or 2
        ' throw.
        If normalSign <> -1 AndAlso normalSign <> 1 Then
            Throw New ArgumentException(
                "Направление группы размеров должно быть равно -1 или 1.", NameOf(normalSign))
        End If
        ContractValidation.Finite(spacingMm, NameOf(spacingMm))
        ' Line mode requires zero spacing, and Stair mode requires strictly positive spacing. For
        ' example, Stair with 0 throws and Line with 5 throws. Any other mode is checked only for
        ' finiteness.
        If mode = ProjectionDimensionGroupMode.Line AndAlso spacingMm <> 0R Then
            Throw New ArgumentException(
                "Линейная группа размеров должна иметь нулевой шаг.", NameOf(spacingMm))
        End If
        If mode = ProjectionDimensionGroupMode.Stair AndAlso spacingMm <= 0R Then
            Throw New ArgumentException(
                "Шаг размерной лесенки должен быть положительным.", NameOf(spacingMm))
        End If
        If memberDimensionKeys Is Nothing Then
            Throw New ArgumentNullException(NameOf(memberDimensionKeys))
        End If
        ' The sequence is enumerated once into a private list. A lazy source is not read again,
        ' and later changes to the caller's collection do not reach the group.
        Dim copy As List(Of String) = memberDimensionKeys.ToList()
        If copy.Count > MaximumMembers Then
            Throw New ArgumentException("Группа содержит слишком много размеров.", NameOf(memberDimensionKeys))
        End If
        ' A group needs at least two keys, so an empty or single-key input throws, as does one
        ' larger than MaximumMembers.
        If copy.Count < 2 Then
            Throw New ArgumentException("Группа должна содержать не менее двух размеров.", NameOf(memberDimensionKeys))
        End If
        ' Nulls are rejected before the loop, so ProjectionAnnotationValidation.DimensionKey never
        ' receives Nothing.
        If copy.Any(Function(value) value Is Nothing) Then
            Throw New ArgumentException("Коллекция содержит пустой ключ размера.", NameOf(memberDimensionKeys))
        End If
        ' The comparison is ordinal, so "A" and "a" count as different keys, and only exact
        ' repeats are rejected.
        Dim [set] As New HashSet(Of String)(StringComparer.Ordinal)
        For Each key As String In copy
            ProjectionAnnotationValidation.DimensionKey(key, NameOf(memberDimensionKeys))
            ' Each key is validated before it is added, so a duplicate that is also malformed
            ' fails on the key rule first.
            If Not [set].Add(key) Then
                Throw New ArgumentException("Ключи размеров в группе должны быть уникальны.", NameOf(memberDimensionKeys))
            End If
        Next
        _View = view
        _Orientation = orientation
        _Mode = mode
        _NormalSign = normalSign
        ' The spacing is normalised so that a negative zero allowed in Line mode is stored as
        ' positive zero.
        _SpacingMm = If(spacingMm = 0R, 0R, spacingMm)
        memberDimensionKeysValue = New ReadOnlyCollection(Of String)(copy)
        ' The first key in the caller's order becomes the anchor. Since duplicates are rejected,
        ' the anchor appears exactly once among the members.
        _AnchorDimensionKey = copy(0)
    End Sub

    Public ReadOnly Property GroupId As String

    Public ReadOnly Property ViewId As String

    Public ReadOnly Property View As ProjectionKind

    Public ReadOnly Property Orientation As ProjectionDimensionOrientation

    Public ReadOnly Property Mode As ProjectionDimensionGroupMode

    Public ReadOnly Property NormalSign As Integer

    Public ReadOnly Property SpacingMm As Double

    ''' <summary>
    ''' Exposes the wrapper as IReadOnlyList, keeping the caller's order, with the anchor at index
    ''' 0.
    ''' </summary>
    Public ReadOnly Property MemberDimensionKeys As IReadOnlyList(Of String)
        Get
            Return memberDimensionKeysValue
        End Get
    End Property

    Public ReadOnly Property AnchorDimensionKey As String

End Class

End Namespace
