' Holds one per-element section setting: the model element it targets, whether that element is
' shown in the view, whether it takes part in the section and whether the cutting plane may cut
' it. Only references whose Representation is Model are accepted. CompareReferences defines an
' order over references, and FullReferenceEquals reuses that order for equality.
' ProjectionViewSettings relies on both to sort override lists and reject duplicates.
Namespace DrawingCore
''' <summary>
''' Настройка вида и секущей плоскости для одного элемента модели.
''' </summary>
Public NotInheritable Class ProjectionSectionElementOverride

    Private _Reference As SourceElementReference
    Private _VisibleInView As Boolean
    Private _IncludeInSection As Boolean
    Private _AllowCut As Boolean

    ''' <summary>
    ''' Shorter form that leaves the element visible in the view.
    ''' </summary>
    Public Sub New(
        reference As SourceElementReference,
        includeInSection As Boolean,
        allowCut As Boolean)

        Me.New(reference, True, includeInSection, allowCut)

    End Sub

    Public Sub New(
        reference As SourceElementReference,
        visibleInView As Boolean,
        includeInSection As Boolean,
        allowCut As Boolean)

        If reference Is Nothing Then Throw New ArgumentNullException(NameOf(reference))
        ' Any other representation throws, so every stored Reference points at a model.
        If reference.Representation <> SourceRepresentation.Model Then _
            Throw New ArgumentException(
                "Разрез поддерживает только ссылки на модели.",
                NameOf(reference))

        _Reference = reference
        _VisibleInView = visibleInView
        _IncludeInSection = includeInSection
        _AllowCut = allowCut

    End Sub

    Public ReadOnly Property Reference As SourceElementReference
        Get
            Return _Reference
        End Get
    End Property

    Public ReadOnly Property VisibleInView As Boolean
        Get
            Return _VisibleInView
        End Get
    End Property

    Public ReadOnly Property IncludeInSection As Boolean
        Get
            Return _IncludeInSection
        End Get
    End Property

    Public ReadOnly Property AllowCut As Boolean
        Get
            Return _AllowCut
        End Get
    End Property

    ''' <summary>
    ''' Two overrides match when their references compare equal under CompareReferences and all
    ''' three flags are the same.
    ''' </summary>
    Public Function SemanticallyEquals(other As ProjectionSectionElementOverride) As Boolean

        Return other IsNot Nothing AndAlso
            FullReferenceEquals(Reference, other.Reference) AndAlso
            VisibleInView = other.VisibleInView AndAlso
            IncludeInSection = other.IncludeInSection AndAlso
            AllowCut = other.AllowCut

    End Function

    ''' <summary>
    ''' Nothing on either side yields False, even when both sides are Nothing, so CompareReferences
    ''' is never reached with a missing reference.
    ''' </summary>
    Friend Shared Function FullReferenceEquals(
        left As SourceElementReference,
        right As SourceElementReference) As Boolean

        Return left IsNot Nothing AndAlso
            right IsNot Nothing AndAlso
            CompareReferences(left, right) = 0

    End Function

    ''' <summary>
    ''' Orders references by bridge id, then support axis id, element id, semantic key, logical kind
    ''' and finally representation. Strings are compared ordinally, and the comparison stops at the
    ''' first part that differs. For example, two references on the same bridge with axis ids "A1"
    ''' and "B1" return a negative value without looking at element ids. A result of 0 means all six
    ''' parts match.
    ''' </summary>
    Friend Shared Function CompareReferences(
        left As SourceElementReference,
        right As SourceElementReference) As Integer

        Dim result = StringComparer.Ordinal.Compare(
            left.Scope.BridgeId,
            right.Scope.BridgeId)
        If result <> 0 Then Return result

        result = StringComparer.Ordinal.Compare(
            left.Scope.SupportAxisRawId,
            right.Scope.SupportAxisRawId)
        If result <> 0 Then Return result

        result = StringComparer.Ordinal.Compare(
            left.RawElementId,
            right.RawElementId)
        If result <> 0 Then Return result

        result = StringComparer.Ordinal.Compare(
            left.SemanticKey,
            right.SemanticKey)
        If result <> 0 Then Return result

        result = StringComparer.Ordinal.Compare(
            left.LogicalKind,
            right.LogicalKind)
        If result <> 0 Then Return result

        Return CInt(left.Representation).CompareTo(CInt(right.Representation))

    End Function

End Class

End Namespace
