' Carries the inputs for adding an extra section view: a snapshot of the current view settings,
' the global scale denominator, the active view's id, the id for the new view and the section
' designation. The constructor checks every argument before storing anything. A constructed
' instance therefore always holds a non-null view list, non-empty ids, a non-blank designation and
' a positive scale denominator, and none of these values can change afterwards.
Imports System.Collections.ObjectModel

Namespace DrawingCore
Friend NotInheritable Class ProjectionExtraSectionRequest

    Friend Sub New(
        currentViewsValue As IEnumerable(Of ProjectionViewSettings),
        globalScaleDenominatorValue As Double,
        activeViewIdValue As String,
        newViewIdValue As String,
        sectionDesignationValue As String)

        ' Validation runs before any field is set, so a failed check leaves no partly built
        ' object. The two view ids are rejected only when null or empty, while the designation is
        ' also rejected when it is whitespace only.
        If currentViewsValue Is Nothing Then _
            Throw New ArgumentNullException(NameOf(currentViewsValue))
        If String.IsNullOrEmpty(activeViewIdValue) Then _
            Throw New ArgumentException(
                "Идентификатор активного вида не задан.",
                NameOf(activeViewIdValue))
        If String.IsNullOrEmpty(newViewIdValue) Then _
            Throw New ArgumentException(
                "Идентификатор нового вида не задан.",
                NameOf(newViewIdValue))
        If String.IsNullOrWhiteSpace(sectionDesignationValue) Then _
            Throw New ArgumentException(
                "Обозначение сечения не задано.",
                NameOf(sectionDesignationValue))
        ContractValidation.Finite(
            globalScaleDenominatorValue,
            NameOf(globalScaleDenominatorValue))
        ' The denominator must be strictly greater than zero, so 0.0 or -5.0 throws while 100.0 is
        ' stored as given.
        If globalScaleDenominatorValue <= 0.0 Then _
            Throw New ArgumentOutOfRangeException(
                NameOf(globalScaleDenominatorValue))

        ' ToList copies the sequence once, so later changes to the caller's collection do not
        ' reach CurrentViews, and the read-only wrapper stops callers from modifying the copy.
        _CurrentViews = New ReadOnlyCollection(
            Of ProjectionViewSettings)(currentViewsValue.ToList())
        _GlobalScaleDenominator = globalScaleDenominatorValue
        _ActiveViewId = activeViewIdValue
        _NewViewId = newViewIdValue
        _SectionDesignation = sectionDesignationValue
    End Sub

    Private _CurrentViews As IReadOnlyList(Of ProjectionViewSettings)
    Friend ReadOnly Property CurrentViews As IReadOnlyList(Of ProjectionViewSettings)
        Get
            Return _CurrentViews
        End Get
    End Property

    Private _GlobalScaleDenominator As Double
    Friend ReadOnly Property GlobalScaleDenominator As Double
        Get
            Return _GlobalScaleDenominator
        End Get
    End Property

    Private _ActiveViewId As String
    Friend ReadOnly Property ActiveViewId As String
        Get
            Return _ActiveViewId
        End Get
    End Property

    Private _NewViewId As String
    Friend ReadOnly Property NewViewId As String
        Get
            Return _NewViewId
        End Get
    End Property

    Private _SectionDesignation As String
    Friend ReadOnly Property SectionDesignation As String
        Get
            Return _SectionDesignation
        End Get
    End Property
End Class
End Namespace
