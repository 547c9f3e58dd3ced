' Sums per-element quantity facts (count, length, area, volume, mass) over an explicit list of
' selected elements, once for each group and once more as an overall total. Aggregate first builds
' ordinal-keyed lookups of facts, densities and selections, and throws ArgumentException on
' duplicates, revision mismatches or group conflicts before anything is summed. AggregateGroup
' sorts a group's selections by element key and calls AggregateKind for each kind. AggregateKind
' resolves each element's value through ResolveMetric, which can derive mass from volume and
' density. It also gathers source revisions and provenance, and returns either a compensated sum
' or a NotCalculated result that names the elements that failed.
Namespace DrawingCore
''' <summary>
''' Выполняет чистую агрегацию количеств по явно выбранным физическим элементам.
''' </summary>
Public NotInheritable Class QuantityAggregator

    ''' <summary>
    ''' Fixed list of kinds evaluated for every group, so each group result and the total hold
    ''' exactly these five kinds.
    ''' </summary>
    Private Shared ReadOnly Kinds() As QuantityKind = {
        QuantityKind.Count,
        QuantityKind.Length,
        QuantityKind.Area,
        QuantityKind.Volume,
        QuantityKind.Mass
    }

    ''' <summary>
    ''' Private constructor: the class exposes only shared members and is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Суммирует выбранные количества по требуемым группам и примененным источникам.
    ''' </summary>
    ''' <param name="request">Полный неизменяемый запрос выбора и исходных фактов.</param>
    ''' <returns>Детерминированный результат по всем группам и общий итог.</returns>
    Public Shared Function Aggregate(request As QuantityAggregationRequest) As QuantityAggregationResult
        If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))

        ' Facts must be validated before selections, because ValidateSelections checks each
        ' selection's group against the fact dictionary built here. Any validation failure throws
        ' before a single group is aggregated.
        Dim factsByElement As Dictionary(Of String, ElementQuantityFact) = ValidateFacts(request)
        Dim densitiesByMaterial As Dictionary(Of String, MaterialDensity) = ValidateDensities(request)
        Dim selectionsByGroup As Dictionary(Of String, List(Of ElementSelection)) =
            ValidateSelections(request, factsByElement)
        Dim groups As New Dictionary(Of String, QuantityGroupResult)(StringComparer.Ordinal)

        ' Only groups that appear in the selections get a result; facts whose elements are not
        ' selected are ignored entirely.
        For Each pair As KeyValuePair(Of String, List(Of ElementSelection)) In selectionsByGroup
            groups.Add(pair.Key, AggregateGroup(pair.Key, pair.Value, factsByElement, densitiesByMaterial))
        Next

        ' The total runs over the whole selection list under an empty group key. Each element may
        ' be selected only once, so every element is counted once. If any selected element fails
        ' for a kind, that kind is also NotCalculated in the total.
        Dim total As QuantityGroupResult = AggregateGroup(
            String.Empty,
            request.Selections,
            factsByElement,
            densitiesByMaterial)
        Return New QuantityAggregationResult(groups, total)
    End Function

    Private Shared Function ValidateFacts(
        request As QuantityAggregationRequest) As Dictionary(Of String, ElementQuantityFact)

        Dim factsByElement As New Dictionary(Of String, ElementQuantityFact)(StringComparer.Ordinal)
        For Each fact As ElementQuantityFact In request.Facts
            ' A second fact for the same element key is rejected even if it is identical to the
            ' first.
            If factsByElement.ContainsKey(fact.ElementKey) Then
                Throw New ArgumentException("Для физического элемента задано несколько наборов количеств.", NameOf(request))
            End If

            Dim expectedRevision As String = Nothing
            ' The fact's source must be listed in ExpectedSourceRevisions with exactly the same
            ' revision (ordinal comparison). A missing source key fails too, so one stale fact
            ' rejects the whole request.
            If Not request.ExpectedSourceRevisions.TryGetValue(fact.SourceKey, expectedRevision) OrElse
                    Not String.Equals(expectedRevision, fact.SourceRevision, StringComparison.Ordinal) Then
                Throw New ArgumentException("Ревизия источника количества не совпадает с ожидаемой.", NameOf(request))
            End If
            factsByElement.Add(fact.ElementKey, fact)
        Next

        Return factsByElement
    End Function

    Private Shared Function ValidateDensities(
        request As QuantityAggregationRequest) As Dictionary(Of String, MaterialDensity)

        Dim densitiesByMaterial As New Dictionary(Of String, MaterialDensity)(StringComparer.Ordinal)
        For Each density As MaterialDensity In request.Densities
            ' Each material may have only one density. The revision check below mirrors the one
            ' for facts, using ExpectedDensityRevisions.
            If densitiesByMaterial.ContainsKey(density.MaterialKey) Then
                Throw New ArgumentException("Для материала задано несколько источников плотности.", NameOf(request))
            End If

            Dim expectedRevision As String = Nothing
            If Not request.ExpectedDensityRevisions.TryGetValue(density.SourceKey, expectedRevision) OrElse
                    Not String.Equals(expectedRevision, density.SourceRevision, StringComparison.Ordinal) Then
                Throw New ArgumentException("Ревизия источника плотности не совпадает с ожидаемой.", NameOf(request))
            End If
            densitiesByMaterial.Add(density.MaterialKey, density)
        Next

        Return densitiesByMaterial
    End Function

    Private Shared Function ValidateSelections(
        request As QuantityAggregationRequest,
        factsByElement As IDictionary(Of String, ElementQuantityFact)) As Dictionary(Of String, List(Of ElementSelection))

        Dim selectionsByGroup As New Dictionary(Of String, List(Of ElementSelection))(StringComparer.Ordinal)
        Dim selectedElements As New HashSet(Of String)(StringComparer.Ordinal)
        For Each selection As ElementSelection In request.Selections
            ' HashSet.Add returns False for a key already seen, which catches an element selected
            ' twice, even under different groups.
            If Not selectedElements.Add(selection.ElementKey) Then
                Throw New ArgumentException("Физический элемент выбран несколько раз.", NameOf(request))
            End If

            Dim fact As ElementQuantityFact = Nothing
            ' The group is checked only when a fact exists. A selection without a fact passes
            ' validation and is later reported as excluded with a missing-source reason.
            If factsByElement.TryGetValue(selection.ElementKey, fact) AndAlso
                    Not String.Equals(selection.GroupKey, fact.GroupKey, StringComparison.Ordinal) Then
                Throw New ArgumentException("Группа выбранного элемента не совпадает с группой его количества.", NameOf(request))
            End If

            Dim selections As List(Of ElementSelection) = Nothing
            ' Group lists are created lazily the first time a group key is seen.
            If Not selectionsByGroup.TryGetValue(selection.GroupKey, selections) Then
                selections = New List(Of ElementSelection)()
                selectionsByGroup.Add(selection.GroupKey, selections)
            End If
            selections.Add(selection)
        Next

        Return selectionsByGroup
    End Function

    Private Shared Function AggregateGroup(
        groupKey As String,
        selections As IEnumerable(Of ElementSelection),
        factsByElement As IDictionary(Of String, ElementQuantityFact),
        densitiesByMaterial As IDictionary(Of String, MaterialDensity)) As QuantityGroupResult

        ' The selections are copied before sorting, so request.Selections (passed directly for the
        ' total) is never reordered. Ordinal sorting by element key makes the included and
        ' excluded lists and the failure text independent of input order.
        Dim orderedSelections As New List(Of ElementSelection)(selections)
        orderedSelections.Sort(Function(left, right) StringComparer.Ordinal.Compare(left.ElementKey, right.ElementKey))

        Dim byKind As New Dictionary(Of QuantityKind, AggregatedQuantityValue)()
        For Each kind As QuantityKind In Kinds
            byKind.Add(kind, AggregateKind(kind, orderedSelections, factsByElement, densitiesByMaterial))
        Next
        Return New QuantityGroupResult(groupKey, byKind)
    End Function

    Private Shared Function AggregateKind(
        kind As QuantityKind,
        selections As IEnumerable(Of ElementSelection),
        factsByElement As IDictionary(Of String, ElementQuantityFact),
        densitiesByMaterial As IDictionary(Of String, MaterialDensity)) As AggregatedQuantityValue

        Dim included As New List(Of String)()
        Dim excluded As New List(Of String)()
        Dim sources As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Dim provenance As New HashSet(Of String)(StringComparer.Ordinal)
        Dim failureReasons As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Dim values As New List(Of Double)()

        For Each selection As ElementSelection In selections
            Dim fact As ElementQuantityFact = Nothing
            ' An element with no fact is excluded for every kind and contributes no revision or
            ' provenance.
            If Not factsByElement.TryGetValue(selection.ElementKey, fact) Then
                excluded.Add(selection.ElementKey)
                failureReasons.Add(selection.ElementKey, "Источник количества отсутствует.")
                Continue For
            End If

            ' Revisions and provenance are recorded even when the metric turns out unavailable, so
            ' a failed result still shows which sources were consulted. AddRevision throws if a
            ' source key already recorded, for example by a fact, reappears with a different
            ' revision, such as from a density.
            Dim metric As ResolvedMetric = ResolveMetric(kind, fact, densitiesByMaterial)
            AddRevision(sources, fact.SourceKey, fact.SourceRevision)
            For Each revision As KeyValuePair(Of String, String) In metric.AdditionalRevisions
                AddRevision(sources, revision.Key, revision.Value)
            Next
            For Each lineageKey As String In metric.Provenance
                provenance.Add(lineageKey)
            Next

            If Not metric.Available Then
                excluded.Add(selection.ElementKey)
                failureReasons.Add(selection.ElementKey, metric.Reason)
            Else
                included.Add(selection.ElementKey)
                values.Add(metric.Value)
            End If
        Next

        included.Sort(StringComparer.Ordinal)
        excluded.Sort(StringComparer.Ordinal)
        Dim sortedProvenance As New List(Of String)(provenance)
        sortedProvenance.Sort(StringComparer.Ordinal)

        ' A single exclusion means no partial sum is reported. For example, if three elements are
        ' selected and one lacks a length, Length is NotCalculated with a null value, the two
        ' others stay in included, and the reason names only the failing element.
        If excluded.Count <> 0 Then
            Return New AggregatedQuantityValue(
                kind,
                QuantityStatus.NotCalculated,
                Nothing,
                BuildFailureReason(excluded, failureReasons),
                included,
                excluded,
                sources,
                sortedProvenance,
                failureReasons)
        End If

        Dim sum As Double = 0.0R
        If Not TryCompensatedSum(values, sum) Then
            ' The "$aggregate" key is not an element key, so the message is passed directly
            ' instead of through BuildFailureReason, which looks up element keys only.
            failureReasons.Add("$aggregate", "Сумма количества вышла за диапазон конечных чисел.")
            Return New AggregatedQuantityValue(
                kind,
                QuantityStatus.NotCalculated,
                Nothing,
                "Сумма количества вышла за диапазон конечных чисел.",
                included,
                excluded,
                sources,
                sortedProvenance,
                failureReasons)
        End If

        ' 2^53 − 1 is the largest integer up to which every integer is exactly representable as a
        ' Double. A count above it could be off by one, so every included element is tagged with
        ' the reason, overwriting through the indexer rather than Add.
        If kind = QuantityKind.Count AndAlso sum > 9007199254740991.0R Then
            For Each elementKey As String In included
                failureReasons(elementKey) = "Суммарное количество вышло за точный целочисленный диапазон Double."
            Next
            Return New AggregatedQuantityValue(
                kind,
                QuantityStatus.NotCalculated,
                Nothing,
                BuildFailureReason(included, failureReasons),
                included,
                excluded,
                sources,
                sortedProvenance,
                failureReasons)
        End If

        ' On success the reason is empty and failureReasons is empty, because any earlier entry
        ' would have caused a return above.
        Return New AggregatedQuantityValue(
            kind,
            QuantityStatus.Calculated,
            sum,
            String.Empty,
            included,
            excluded,
            sources,
            sortedProvenance,
            failureReasons)
    End Function

    Private Shared Function ResolveMetric(
        kind As QuantityKind,
        fact As ElementQuantityFact,
        densitiesByMaterial As IDictionary(Of String, MaterialDensity)) As ResolvedMetric

        ' A calculated direct value always wins, including a directly supplied mass, which then
        ' overrides derivation from volume and density.
        Dim directValue As QuantityValue = fact.GetValue(kind)
        If directValue IsNot Nothing AndAlso directValue.Status = QuantityStatus.Calculated Then
            Return ResolvedMetric.Known(directValue.Value.Value, directValue.Provenance)
        End If
        ' Only mass has a fallback. Other kinds report the direct value's own reason and
        ' provenance, or a generic reason when the kind is absent.
        If kind <> QuantityKind.Mass Then
            If directValue Is Nothing Then
                Return ResolvedMetric.Unknown("Количество этого вида не предоставлено.")
            End If
            Return ResolvedMetric.Unknown(directValue.Reason, directValue.Provenance)
        End If

        Dim volume As QuantityValue = fact.GetValue(QuantityKind.Volume)
        Dim provenance As New List(Of String)()
        ' Provenance from a non-calculated direct mass is kept first, followed by the volume's
        ' provenance.
        If directValue IsNot Nothing Then provenance.Add(directValue.Provenance)
        If volume Is Nothing Then
            Return ResolvedMetric.Unknown("Объем для расчета массы не предоставлен.", provenance)
        End If
        provenance.Add(volume.Provenance)
        If volume.Status <> QuantityStatus.Calculated Then
            Return ResolvedMetric.Unknown("Объем для расчета массы не рассчитан: " & volume.Reason, provenance)
        End If

        If String.IsNullOrWhiteSpace(fact.MaterialKey) Then
            Return ResolvedMetric.Unknown("Материал для расчета массы не задан.", provenance)
        End If

        Dim density As MaterialDensity = Nothing
        If Not densitiesByMaterial.TryGetValue(fact.MaterialKey, density) Then
            Return ResolvedMetric.Unknown("Явная плотность материала не задана.", provenance)
        End If

        ' Example: a volume of 0.5 with a density of 7850 gives a mass of 3925. A NaN, infinite or
        ' negative product is turned into Unknown instead of being summed.
        Dim massValue As Double = volume.Value.Value * density.KilogramsPerCubicMetre
        ' The density's source revision is returned on both the success path and the failure path,
        ' so AggregateKind records it either way.
        Dim revisions As New Dictionary(Of String, String)(StringComparer.Ordinal) From {
            {density.SourceKey, density.SourceRevision}
        }
        If Double.IsNaN(massValue) OrElse Double.IsInfinity(massValue) OrElse massValue < 0.0R Then
            provenance.Add("density:" & density.MaterialKey)
            Return ResolvedMetric.Unknown(
                "Производная масса вышла за диапазон конечных чисел.",
                provenance,
                revisions)
        End If
        Dim derived As ResolvedMetric = ResolvedMetric.Known(
            massValue,
            volume.Provenance,
            "density:" & density.MaterialKey,
            revisions)
        ' When a direct mass existed but was not calculated, its provenance is put first, giving
        ' the order: direct mass, volume, density.
        If directValue IsNot Nothing Then derived.Provenance.Insert(0, directValue.Provenance)
        Return derived
    End Function

    ''' <summary>
    ''' Joins "key: reason" for the given keys in their given order, separated by "; ". Keys with no
    ''' recorded reason are skipped, and a generic message is returned when none match.
    ''' </summary>
    Private Shared Function BuildFailureReason(
        elementKeys As IEnumerable(Of String),
        failureReasons As IDictionary(Of String, String)) As String

        Dim parts As New List(Of String)()
        For Each elementKey As String In elementKeys
            Dim reason As String = Nothing
            If failureReasons.TryGetValue(elementKey, reason) Then
                parts.Add(elementKey & ": " & reason)
            End If
        Next
        If parts.Count = 0 Then Return "Количество не рассчитано."
        Return String.Join("; ", parts)
    End Function

    ''' <summary>
    ''' The first revision seen for a source is kept. A different revision for the same source
    ''' throws, and that exception escapes Aggregate without any partial result.
    ''' </summary>
    Private Shared Sub AddRevision(
        target As IDictionary(Of String, String), sourceKey As String, sourceRevision As String)

        Dim existingRevision As String = Nothing
        If target.TryGetValue(sourceKey, existingRevision) Then
            If Not String.Equals(existingRevision, sourceRevision, StringComparison.Ordinal) Then
                Throw New ArgumentException("В результате обнаружены разные ревизии одного источника.")
            End If
        Else
            target.Add(sourceKey, sourceRevision)
        End If
    End Sub

    ''' <summary>
    ''' Kahan summation: compensation holds the low-order part lost when the previous addend was
    ''' rounded into sum, and subtracts it from the next addend, reducing error when many values of
    ''' different sizes are added. An empty sequence yields 0.
    ''' </summary>
    Private Shared Function TryCompensatedSum(
        values As IEnumerable(Of Double), ByRef result As Double) As Boolean

        Dim sum As Double = 0.0R
        Dim compensation As Double = 0.0R
        For Each value As Double In values
            Dim addend As Double = value - compensation
            Dim nextSum As Double = sum + addend
            ' Stops at the first non-finite intermediate sum, so the caller reports overflow
            ' rather than summing further.
            If Double.IsNaN(nextSum) OrElse Double.IsInfinity(nextSum) Then Return False
            compensation = (nextSum - sum) - addend
            sum = nextSum
        Next

        result = sum
        Return Not Double.IsNaN(result) AndAlso Not Double.IsInfinity(result)
    End Function

    ''' <summary>
    ''' Result of resolving one element for one kind: either Known with a value, or Unknown with a
    ''' reason. Both forms carry provenance and any revisions of extra sources used.
    ''' </summary>
    Private NotInheritable Class ResolvedMetric
        Private Sub New(
            available As Boolean,
            value As Double,
            reason As String,
            provenance As IEnumerable(Of String),
            additionalRevisions As IDictionary(Of String, String))

            _Available = available
            _Value = value
            _Reason = reason
            ' Provenance and revisions are copied into new collections, so the Insert on
            ' Provenance in ResolveMetric never changes a caller's list.
            _Provenance = New List(Of String)(provenance)
            _AdditionalRevisions = New Dictionary(Of String, String)(additionalRevisions, StringComparer.Ordinal)
        End Sub

        Friend ReadOnly Property Available As Boolean

        Friend ReadOnly Property Value As Double

        Friend ReadOnly Property Reason As String

        Friend ReadOnly Property Provenance As IList(Of String)

        Friend ReadOnly Property AdditionalRevisions As IDictionary(Of String, String)

        ''' <summary>
        ''' ParamArray overload for the common cases; calling it with no provenance arguments
        ''' produces an empty provenance list.
        ''' </summary>
        Friend Shared Function Unknown(reason As String, ParamArray provenance() As String) As ResolvedMetric
            Return Unknown(
                reason,
                provenance,
                New Dictionary(Of String, String)(StringComparer.Ordinal))
        End Function

        Friend Shared Function Unknown(
            reason As String,
            provenance As IEnumerable(Of String),
            Optional additionalRevisions As IDictionary(Of String, String) = Nothing) As ResolvedMetric

            ' A missing revisions dictionary is replaced with an empty one, so AggregateKind can
            ' always enumerate AdditionalRevisions.
            If additionalRevisions Is Nothing Then
                additionalRevisions = New Dictionary(Of String, String)(StringComparer.Ordinal)
            End If
            Return New ResolvedMetric(
                False,
                0.0R,
                ContractValidation.RequiredText(reason, NameOf(reason)),
                provenance,
                additionalRevisions)
        End Function

        Friend Shared Function Known(
            value As Double,
            provenance As String,
            Optional secondProvenance As String = Nothing,
            Optional additionalRevisions As IDictionary(Of String, String) = Nothing) As ResolvedMetric

            ' The first provenance entry is always added, even if blank, while the second is added
            ' only when it is non-blank, as with the density key for derived mass.
            Dim lineage As New List(Of String) From {provenance}
            If Not String.IsNullOrWhiteSpace(secondProvenance) Then lineage.Add(secondProvenance)
            If additionalRevisions Is Nothing Then
                additionalRevisions = New Dictionary(Of String, String)(StringComparer.Ordinal)
            End If
            Return New ResolvedMetric(True, value, String.Empty, lineage, additionalRevisions)
        End Function
    End Class
End Class
End Namespace
