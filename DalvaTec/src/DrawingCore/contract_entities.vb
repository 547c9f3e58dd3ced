' Defines the input and output records for aggregating element quantities into groups and a total.
' Input records validate themselves when built. Each quantity's unit must be the one its kind
' requires. A calculated quantity carries a non-negative finite value, and a non-calculated one
' carries a reason instead. Element facts and material densities carry source keys and revisions,
' and a request pairs them with the revisions the caller expects. The result types (aggregated
' values, group results, whole result) have Friend constructors and no checks. They copy what they
' are given, so aggregation code elsewhere in the assembly builds them and callers only read them.
' QuantityContractRules holds the kind-to-unit mapping and numeric rules shared by these types.
Imports System.Collections.ObjectModel

Namespace DrawingCore
''' <summary>
''' One quantity of one kind for one element. The constructor enforces the status/value rules, so
''' any instance that exists satisfies them.
''' </summary>
Public NotInheritable Class QuantityValue
    Private _Kind As QuantityKind
    Private _Unit As QuantityUnit
    Private _Status As QuantityStatus
    Private _Value As Double?
    Private _Reason As String
    Private _Provenance As String

    Public Sub New(kind As QuantityKind, unit As QuantityUnit, status As QuantityStatus, value As Double?, reason As String, provenance As String)
        ContractValidation.ValidateEnum(Of QuantityKind)(kind, NameOf(kind))
        ContractValidation.ValidateEnum(Of QuantityUnit)(unit, NameOf(unit))
        ContractValidation.ValidateEnum(Of QuantityStatus)(status, NameOf(status))
        ' The unit is not free: it must equal the fixed unit for the kind, e.g. Area with Metre is
        ' rejected and Area needs SquareMetre.
        If unit <> QuantityContractRules.UnitFor(kind) Then
            Throw New ArgumentException("Для вида количества задана неверная единица СИ.", NameOf(unit))
        End If
        ' A Calculated status requires a finite, non-negative value. For Count the value must also
        ' be a whole number no larger than MaximumExactCount, e.g. 3.0 passes, while 2.5 and 1E16
        ' are rejected.
        If status = QuantityStatus.Calculated Then
            If Not value.HasValue Then
                Throw New ArgumentException("Рассчитанное количество должно иметь значение.", NameOf(value))
            End If
            QuantityContractRules.ValidateNonNegative(value.Value, NameOf(value))
            If kind = QuantityKind.Count AndAlso value.Value <> Math.Truncate(value.Value) Then
                Throw New ArgumentException("Количество элементов должно быть целым числом.", NameOf(value))
            End If
            If kind = QuantityKind.Count AndAlso value.Value > QuantityContractRules.MaximumExactCount Then
                Throw New ArgumentException("Количество элементов превышает точный целочисленный диапазон Double.", NameOf(value))
            End If
        Else
            If value.HasValue Then
                Throw New ArgumentException("Нерассчитанное количество не должно иметь числового значения.", NameOf(value))
            End If
            ContractValidation.RequiredText(reason, NameOf(reason))
        End If
        _Kind = kind
        _Unit = unit
        _Status = status
        _Value = value
        ' In the Calculated branch the reason is not checked and may be Nothing, which is stored
        ' as an empty string.
        _Reason = If(reason, String.Empty)
        ' Provenance is required for every status.
        _Provenance = ContractValidation.RequiredText(provenance, NameOf(provenance))
    End Sub

    Public ReadOnly Property Kind As QuantityKind
        Get
            Return _Kind
        End Get
    End Property

    Public ReadOnly Property Unit As QuantityUnit
        Get
            Return _Unit
        End Get
    End Property

    Public ReadOnly Property Status As QuantityStatus
        Get
            Return _Status
        End Get
    End Property

    Public ReadOnly Property Value As Double?
        Get
            Return _Value
        End Get
    End Property

    Public ReadOnly Property Reason As String
        Get
            Return _Reason
        End Get
    End Property

    Public ReadOnly Property Provenance As String
        Get
            Return _Provenance
        End Get
    End Property
End Class

''' <summary>
''' One selected element and the group it is assigned to; both keys must be non-blank.
''' </summary>
Public NotInheritable Class ElementSelection
    Private _ElementKey As String
    Private _GroupKey As String

    Public Sub New(elementKey As String, groupKey As String)
        _ElementKey = ContractValidation.RequiredText(elementKey, NameOf(elementKey))
        _GroupKey = ContractValidation.RequiredText(groupKey, NameOf(groupKey))
    End Sub

    Public ReadOnly Property ElementKey As String
        Get
            Return _ElementKey
        End Get
    End Property

    Public ReadOnly Property GroupKey As String
        Get
            Return _GroupKey
        End Get
    End Property
End Class

''' <summary>
''' The quantities measured for one element, tied to the source and revision they came from.
''' </summary>
Public NotInheritable Class ElementQuantityFact
    Private ReadOnly valuesValue As ReadOnlyCollection(Of QuantityValue)
    Private ReadOnly valuesByKind As ReadOnlyDictionary(Of QuantityKind, QuantityValue)
    Private _ElementKey As String
    Private _GroupKey As String
    Private _SourceKey As String
    Private _SourceRevision As String
    Private _MaterialKey As String

    Public Sub New(elementKey As String, groupKey As String, sourceKey As String, sourceRevision As String, materialKey As String, values As IEnumerable(Of QuantityValue))
        If values Is Nothing Then
            Throw New ArgumentNullException(NameOf(values))
        End If
        _ElementKey = ContractValidation.RequiredText(elementKey, NameOf(elementKey))
        _GroupKey = ContractValidation.RequiredText(groupKey, NameOf(groupKey))
        _SourceKey = ContractValidation.RequiredText(sourceKey, NameOf(sourceKey))
        _SourceRevision = ContractValidation.RequiredText(sourceRevision, NameOf(sourceRevision))
        ' The material key is optional: Nothing is allowed, but a supplied value must pass the
        ' non-blank check.
        If materialKey IsNot Nothing Then
            ContractValidation.RequiredText(materialKey, NameOf(materialKey))
        End If
        _MaterialKey = materialKey

        Dim copied As New List(Of QuantityValue)()
        Dim byKind As New Dictionary(Of QuantityKind, QuantityValue)()
        ' A Nothing item or a second value of the same kind rejects the whole collection. This
        ' keeps valuesByKind one-to-one with the list.
        For Each item As QuantityValue In values
            If item Is Nothing Then
                Throw New ArgumentException("Коллекция содержит пустое количество.", NameOf(values))
            End If
            If byKind.ContainsKey(item.Kind) Then
                Throw New ArgumentException("Для одного элемента вид количества должен быть уникальным.", NameOf(values))
            End If
            copied.Add(item)
            ' The list keeps the caller's order, and the dictionary serves lookups by kind.
            byKind.Add(item.Kind, item)
        Next
        valuesValue = New ReadOnlyCollection(Of QuantityValue)(copied)
        valuesByKind = New ReadOnlyDictionary(Of QuantityKind, QuantityValue)(byKind)
    End Sub

    Public ReadOnly Property ElementKey As String
        Get
            Return _ElementKey
        End Get
    End Property

    Public ReadOnly Property GroupKey As String
        Get
            Return _GroupKey
        End Get
    End Property

    Public ReadOnly Property SourceKey As String
        Get
            Return _SourceKey
        End Get
    End Property

    Public ReadOnly Property SourceRevision As String
        Get
            Return _SourceRevision
        End Get
    End Property

    Public ReadOnly Property MaterialKey As String
        Get
            Return _MaterialKey
        End Get
    End Property

    Public ReadOnly Property Values As IReadOnlyList(Of QuantityValue)
        Get
            Return valuesValue
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when the element has no value of that kind; an undefined enum value is
    ''' rejected first.
    ''' </summary>
    Public Function GetValue(kind As QuantityKind) As QuantityValue
        ContractValidation.ValidateEnum(Of QuantityKind)(kind, NameOf(kind))
        Dim result As QuantityValue = Nothing
        valuesByKind.TryGetValue(kind, result)
        Return result
    End Function
End Class

''' <summary>
''' The density of one material with its source key and revision. The density must be finite and
''' strictly greater than zero.
''' </summary>
Public NotInheritable Class MaterialDensity
    Private _MaterialKey As String
    Private _KilogramsPerCubicMetre As Double
    Private _SourceKey As String
    Private _SourceRevision As String

    Public Sub New(materialKey As String, kilogramsPerCubicMetre As Double, sourceKey As String, sourceRevision As String)
        QuantityContractRules.ValidateNonNegative(kilogramsPerCubicMetre, NameOf(kilogramsPerCubicMetre))
        ' ValidateNonNegative lets zero through, so zero is rejected separately here.
        If kilogramsPerCubicMetre = 0.0 Then
            Throw New ArgumentOutOfRangeException(NameOf(kilogramsPerCubicMetre))
        End If
        _MaterialKey = ContractValidation.RequiredText(materialKey, NameOf(materialKey))
        _KilogramsPerCubicMetre = kilogramsPerCubicMetre
        _SourceKey = ContractValidation.RequiredText(sourceKey, NameOf(sourceKey))
        _SourceRevision = ContractValidation.RequiredText(sourceRevision, NameOf(sourceRevision))
    End Sub

    Public ReadOnly Property MaterialKey As String
        Get
            Return _MaterialKey
        End Get
    End Property

    Public ReadOnly Property KilogramsPerCubicMetre As Double
        Get
            Return _KilogramsPerCubicMetre
        End Get
    End Property

    Public ReadOnly Property SourceKey As String
        Get
            Return _SourceKey
        End Get
    End Property

    Public ReadOnly Property SourceRevision As String
        Get
            Return _SourceRevision
        End Get
    End Property
End Class

''' <summary>
''' Everything one aggregation run needs: the selections, the facts, the material densities, and the
''' source and density revisions the caller expects. Each collection is copied on construction.
''' </summary>
Public NotInheritable Class QuantityAggregationRequest
    Private ReadOnly selectionsValue As ReadOnlyCollection(Of ElementSelection)
    Private ReadOnly factsValue As ReadOnlyCollection(Of ElementQuantityFact)
    Private ReadOnly expectedSourcesValue As ReadOnlyDictionary(Of String, String)
    Private ReadOnly densitiesValue As ReadOnlyCollection(Of MaterialDensity)
    Private ReadOnly expectedDensitiesValue As ReadOnlyDictionary(Of String, String)

    Public Sub New(
        selections As IEnumerable(Of ElementSelection),
        facts As IEnumerable(Of ElementQuantityFact),
        expectedSourceRevisions As IDictionary(Of String, String),
        densities As IEnumerable(Of MaterialDensity),
        expectedDensityRevisions As IDictionary(Of String, String)
    )
        ' The copies are taken in argument order, so when several arguments are invalid, the first
        ' failing one is reported.
        selectionsValue = CopyItems(Of ElementSelection)(selections, NameOf(selections))
        factsValue = CopyItems(Of ElementQuantityFact)(facts, NameOf(facts))
        expectedSourcesValue = CopyRevisions(expectedSourceRevisions, NameOf(expectedSourceRevisions))
        densitiesValue = CopyItems(Of MaterialDensity)(densities, NameOf(densities))
        expectedDensitiesValue = CopyRevisions(expectedDensityRevisions, NameOf(expectedDensityRevisions))
    End Sub

    Public ReadOnly Property Selections As IReadOnlyList(Of ElementSelection)
        Get
            Return selectionsValue
        End Get
    End Property

    Public ReadOnly Property Facts As IReadOnlyList(Of ElementQuantityFact)
        Get
            Return factsValue
        End Get
    End Property

    Public ReadOnly Property ExpectedSourceRevisions As IReadOnlyDictionary(Of String, String)
        Get
            Return expectedSourcesValue
        End Get
    End Property

    Public ReadOnly Property Densities As IReadOnlyList(Of MaterialDensity)
        Get
            Return densitiesValue
        End Get
    End Property

    Public ReadOnly Property ExpectedDensityRevisions As IReadOnlyDictionary(Of String, String)
        Get
            Return expectedDensitiesValue
        End Get
    End Property

    ''' <summary>
    ''' Rejects a Nothing source or any Nothing item, then returns a read-only copy that keeps order
    ''' and duplicates.
    ''' </summary>
    Private Shared Function CopyItems(Of T As Class)(source As IEnumerable(Of T), parameterName As String) As ReadOnlyCollection(Of T)
        If source Is Nothing Then
            Throw New ArgumentNullException(parameterName)
        End If
        Dim result As New List(Of T)()
        For Each item As T In source
            If item Is Nothing Then
                Throw New ArgumentException("Коллекция содержит пустой элемент.", parameterName)
            End If
            result.Add(item)
        Next
        Return New ReadOnlyCollection(Of T)(result)
    End Function

    ''' <summary>
    ''' Builds an ordinal (case-sensitive) key-to-revision map. Both key and revision must pass
    ''' RequiredText, and any failure is reported under the dictionary's parameter name.
    ''' </summary>
    Private Shared Function CopyRevisions(source As IDictionary(Of String, String), parameterName As String) As ReadOnlyDictionary(Of String, String)
        If source Is Nothing Then
            Throw New ArgumentNullException(parameterName)
        End If
        Dim result As New Dictionary(Of String, String)(StringComparer.Ordinal)
        For Each pair As KeyValuePair(Of String, String) In source
            Dim key As String = ContractValidation.RequiredText(pair.Key, parameterName)
            Dim revision As String = ContractValidation.RequiredText(pair.Value, parameterName)
            ' Keys are checked as RequiredText returns them and compared ordinally, so two source
            ' entries that become the same key here are rejected rather than overwritten.
            If result.ContainsKey(key) Then
                Throw New ArgumentException("Ключ ревизии должен быть уникальным.", parameterName)
            End If
            result.Add(key, revision)
        Next
        Return New ReadOnlyDictionary(Of String, String)(result)
    End Function
End Class

''' <summary>
''' The aggregate of one quantity kind for a group or the total. It lists contributing and missing
''' element keys, the source revisions used, provenance entries, and failure reasons keyed by
''' string.
''' </summary>
Public NotInheritable Class AggregatedQuantityValue
    Private ReadOnly contributingValue As ReadOnlyCollection(Of String)
    Private ReadOnly missingValue As ReadOnlyCollection(Of String)
    Private ReadOnly revisionsValue As ReadOnlyDictionary(Of String, String)
    Private ReadOnly provenanceValue As ReadOnlyCollection(Of String)
    Private ReadOnly failureReasonsValue As ReadOnlyDictionary(Of String, String)
    Private _Kind As QuantityKind
    Private _Unit As QuantityUnit
    Private _Status As QuantityStatus
    Private _Value As Double?
    Private _Reason As String

    Friend Sub New(
        kind As QuantityKind,
        status As QuantityStatus,
        value As Double?,
        reason As String,
        contributingElementKeys As IList(Of String),
        missingElementKeys As IList(Of String),
        contributingSourceRevisions As IDictionary(Of String, String),
        provenance As IList(Of String),
        failureReasons As IDictionary(Of String, String)
    )
        ' No validation runs here. The unit is derived from the kind, and an unknown kind makes
        ' UnitFor throw.
        _Kind = kind
        _Unit = QuantityContractRules.UnitFor(kind)
        _Status = status
        _Value = value
        _Reason = If(reason, String.Empty)
        ' Each collection argument is copied before wrapping, so later changes to the builder's
        ' lists or dictionaries do not alter this result. Nothing collections are not accepted by
        ' these copy constructors.
        contributingValue = New ReadOnlyCollection(Of String)(New List(Of String)(contributingElementKeys))
        missingValue = New ReadOnlyCollection(Of String)(New List(Of String)(missingElementKeys))
        ' The copied dictionaries use ordinal keys whatever comparer the source used, so a source
        ' holding keys that differ only by case-insensitive rules keeps them apart here.
        revisionsValue = New ReadOnlyDictionary(Of String, String)(New Dictionary(Of String, String)(contributingSourceRevisions, StringComparer.Ordinal))
        provenanceValue = New ReadOnlyCollection(Of String)(New List(Of String)(provenance))
        failureReasonsValue = New ReadOnlyDictionary(Of String, String)(New Dictionary(Of String, String)(failureReasons, StringComparer.Ordinal))
    End Sub

    Public ReadOnly Property Kind As QuantityKind
        Get
            Return _Kind
        End Get
    End Property

    Public ReadOnly Property Unit As QuantityUnit
        Get
            Return _Unit
        End Get
    End Property

    Public ReadOnly Property Status As QuantityStatus
        Get
            Return _Status
        End Get
    End Property

    Public ReadOnly Property Value As Double?
        Get
            Return _Value
        End Get
    End Property

    Public ReadOnly Property Reason As String
        Get
            Return _Reason
        End Get
    End Property

    Public ReadOnly Property ContributingElementKeys As IReadOnlyList(Of String)
        Get
            Return contributingValue
        End Get
    End Property

    Public ReadOnly Property MissingElementKeys As IReadOnlyList(Of String)
        Get
            Return missingValue
        End Get
    End Property

    Public ReadOnly Property ContributingSourceRevisions As IReadOnlyDictionary(Of String, String)
        Get
            Return revisionsValue
        End Get
    End Property

    Public ReadOnly Property Provenance As IReadOnlyList(Of String)
        Get
            Return provenanceValue
        End Get
    End Property

    Public ReadOnly Property FailureReasons As IReadOnlyDictionary(Of String, String)
        Get
            Return failureReasonsValue
        End Get
    End Property
End Class

''' <summary>
''' Aggregated values for one group key, one entry per quantity kind supplied by the builder.
''' </summary>
Public NotInheritable Class QuantityGroupResult
    Private ReadOnly valuesValue As ReadOnlyDictionary(Of QuantityKind, AggregatedQuantityValue)
    Private _GroupKey As String

    Friend Sub New(groupKey As String, values As IDictionary(Of QuantityKind, AggregatedQuantityValue))
        _GroupKey = groupKey
        ' The values are copied with the default enum key comparison.
        valuesValue = New ReadOnlyDictionary(Of QuantityKind, AggregatedQuantityValue)(New Dictionary(Of QuantityKind, AggregatedQuantityValue)(values))
    End Sub

    Public ReadOnly Property GroupKey As String
        Get
            Return _GroupKey
        End Get
    End Property

    Public ReadOnly Property Values As IReadOnlyDictionary(Of QuantityKind, AggregatedQuantityValue)
        Get
            Return valuesValue
        End Get
    End Property

    ''' <summary>
    ''' Unlike ElementQuantityFact.GetValue, a kind that is defined but absent from the dictionary
    ''' throws KeyNotFoundException instead of returning Nothing.
    ''' </summary>
    Public Function GetValue(kind As QuantityKind) As AggregatedQuantityValue
        ContractValidation.ValidateEnum(Of QuantityKind)(kind, NameOf(kind))
        Return valuesValue(kind)
    End Function
End Class

''' <summary>
''' Per-group results keyed by group key, plus a separate total result.
''' </summary>
Public NotInheritable Class QuantityAggregationResult
    Private ReadOnly groupsValue As ReadOnlyDictionary(Of String, QuantityGroupResult)
    Private _Total As QuantityGroupResult

    Friend Sub New(groups As IDictionary(Of String, QuantityGroupResult), total As QuantityGroupResult)
        ' Group keys are copied into an ordinal dictionary, so "A" and "a" are separate groups.
        groupsValue = New ReadOnlyDictionary(Of String, QuantityGroupResult)(New Dictionary(Of String, QuantityGroupResult)(groups, StringComparer.Ordinal))
        _Total = total
    End Sub

    Public ReadOnly Property Groups As IReadOnlyDictionary(Of String, QuantityGroupResult)
        Get
            Return groupsValue
        End Get
    End Property

    Public ReadOnly Property Total As QuantityGroupResult
        Get
            Return _Total
        End Get
    End Property
End Class

''' <summary>
''' Rules shared by the quantity types: the fixed unit for each kind and the numeric limits.
''' </summary>
Friend NotInheritable Class QuantityContractRules
    ''' <summary>
    ''' 2^53 − 1, the largest integer above which not every whole number can be represented exactly
    ''' as a Double.
    ''' </summary>
    Friend Const MaximumExactCount As Double = 9007199254740991.0R

    Private Sub New()
    End Sub

    ''' <summary>
    ''' One fixed unit per kind: Count to Piece, Length to Metre, Area to SquareMetre, Volume to
    ''' CubicMetre, Mass to Kilogram. Any other value throws ArgumentOutOfRangeException.
    ''' </summary>
    Friend Shared Function UnitFor(kind As QuantityKind) As QuantityUnit
        ContractValidation.ValidateEnum(Of QuantityKind)(kind, NameOf(kind))
        Dim unit As QuantityUnit
        Select Case kind
            Case QuantityKind.Count
                unit = QuantityUnit.Piece
            Case QuantityKind.Length
                unit = QuantityUnit.Metre
            Case QuantityKind.Area
                unit = QuantityUnit.SquareMetre
            Case QuantityKind.Volume
                unit = QuantityUnit.CubicMetre
            Case QuantityKind.Mass
                unit = QuantityUnit.Kilogram
            Case Else
                Throw New ArgumentOutOfRangeException(NameOf(kind))
        End Select
        Return unit
    End Function

    ''' <summary>
    ''' Finiteness is checked first, so NaN and infinities are rejected before the sign test.
    ''' Because -0.0 &lt; 0.0 is false, negative zero passes.
    ''' </summary>
    Friend Shared Sub ValidateNonNegative(value As Double, parameterName As String)
        ContractValidation.Finite(value, parameterName)
        If value < 0.0 Then
            Throw New ArgumentOutOfRangeException(parameterName)
        End If
    End Sub
End Class
End Namespace
