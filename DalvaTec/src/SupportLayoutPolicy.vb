''' <summary>
''' Decides how a pillar's beam rows are split among supports and which support numbers to drop.
''' SupportBeamSelection then picks the beam elements a support covers. CreateInitialDefinitions
''' gives either one support with range 0 to 0, or two supports splitting the sorted rows. Includes
''' and Filter share the rule that a 0 bound is open, so 0 to 0 means every row. HasAny and
''' HasSpanCount check whether a filtered result has enough non-empty spans.
''' </summary>
Public NotInheritable Class SupportLayoutPolicy
    Private Sub New()
    End Sub

    Public Shared Function CreateInitialDefinitions(rows As IEnumerable(Of Integer), mode As SupportLayoutMode) As List(Of SupportInstanceDefinition)
        ' A null row set counts as empty. Duplicates are dropped and the rows sorted, so the split
        ' below works on distinct ascending rows.
        Dim orderedRows As List(Of Integer) = If(rows, Enumerable.Empty(Of Integer)()).Distinct().OrderBy(Function(value) value).ToList()
        ' Rows are ignored in this mode. Any other mode takes the two-way split below.
        If mode = SupportLayoutMode.SingleFullWidth Then
            Return New List(Of SupportInstanceDefinition) From {New SupportInstanceDefinition With {.Number = 1, .BeamFrom = 0, .BeamTo = 0}}
        ElseIf orderedRows.Count < 2 Then
            Throw New InvalidOperationException("Для двух независимых опор нужны как минимум два ряда балок.")
        End If

        ' The first support gets the extra row when the count is odd. Rows 1–5 give first = 3, so
        ' 1..3 and 4..5. Rows 1–4 give 1..2 and 3..4.
        Dim first As Integer = (orderedRows.Count + 1) \ 2
        Return New List(Of SupportInstanceDefinition) From {
            New SupportInstanceDefinition With {.Number = 1, .BeamFrom = orderedRows.First(), .BeamTo = orderedRows(first - 1), .BeamRows = orderedRows.Take(first).ToList()},
            New SupportInstanceDefinition With {.Number = 2, .BeamFrom = orderedRows(first), .BeamTo = orderedRows.Last(), .BeamRows = orderedRows.Skip(first).ToList()}
        }
    End Function

    Public Shared Function SupportNumbersToRetire(pillar As Pillar, explicitMode As SupportLayoutMode, validationSucceeded As Boolean) As List(Of Integer)
        ' Nothing is retired when the pillar is null or validation failed.
        If pillar Is Nothing OrElse Not validationSucceeded Then Return New List(Of Integer)()
        Dim retainedNumbers As Integer = If(explicitMode = SupportLayoutMode.DualIndependent, 2, 1)
        Dim numbers As New HashSet(Of Integer)(
            pillar.SupportInstances.
                Where(Function(item) item IsNot Nothing).
                Select(Function(item) item.Number)
        )
        ' Numbers 1..CountSubPillars are added even if no instance exists for them. With
        ' DualIndependent, instances {1,4} and CountSubPillars 3, the set becomes {1,2,3,4} and 3
        ' and 4 are retired.
        For number As Integer = 1 To Math.Max(1, pillar.CountSubPillars)
            numbers.Add(number)
        Next

        Return numbers.
            Where(Function(number) number > retainedNumbers).
            OrderBy(Function(number) number).
            ToList()
    End Function
End Class

Public NotInheritable Class SupportBeamSelection
    Private Sub New()
    End Sub

    ''' <summary>
    ''' A 0 bound is open on that side. From 0 to 3 keeps rows up to 3; from 4 to 0 keeps rows from
    ''' 4 up.
    ''' </summary>
    Public Shared Function Includes(numberRow As Integer, beamFrom As Integer, beamTo As Integer) As Boolean
        If beamFrom = 0 AndAlso beamTo = 0 Then Return True

        Dim first As Integer = beamFrom
        Dim last As Integer = beamTo
        ' Reversed bounds are swapped only when both are set, because 0 marks an open end. From 5
        ' to 2 tests as 2..5.
        If first <> 0 AndAlso last <> 0 AndAlso first > last Then
            Dim swap As Integer = first
            first = last
            last = swap
        End If

        Return (first = 0 OrElse numberRow >= first) AndAlso
               (last = 0 OrElse numberRow <= last)
    End Function

    Public Shared Function Filter(source As List(Of Dictionary(Of Integer, StructureElement)), beamFrom As Integer, beamTo As Integer) As List(Of Dictionary(Of Integer, StructureElement))
        Return Filter(source, beamFrom, beamTo, Nothing)
    End Function

    ''' <summary>
    ''' Returns one dictionary per source span in the same order, empty for null spans, so span
    ''' indexes still line up. A non-null exactRows replaces the range test entirely; an empty one
    ''' selects nothing.
    ''' </summary>
    Public Shared Function Filter(source As List(Of Dictionary(Of Integer, StructureElement)), beamFrom As Integer, beamTo As Integer, exactRows As IEnumerable(Of Integer)) As List(Of Dictionary(Of Integer, StructureElement))
        Dim result As New List(Of Dictionary(Of Integer, StructureElement))()
        Dim exactSet As HashSet(Of Integer) = If(exactRows Is Nothing, Nothing, New HashSet(Of Integer)(exactRows))
        If source Is Nothing Then Return result

        For Each span As Dictionary(Of Integer, StructureElement) In source
            Dim filteredSpan As New Dictionary(Of Integer, StructureElement)()
            If span IsNot Nothing Then
                ' Keys are inserted in ascending order, so enumerating a filtered span yields rows
                ' in order.
                For Each pair As KeyValuePair(Of Integer, StructureElement) In span.OrderBy(Function(item) item.Key)
                    If If(exactSet Is Nothing, Includes(pair.Key, beamFrom, beamTo), exactSet.Contains(pair.Key)) Then filteredSpan.Add(pair.Key, pair.Value)
                Next
            End If
            result.Add(filteredSpan)
        Next

        Return result
    End Function

    Public Shared Function HasAny(source As List(Of Dictionary(Of Integer, StructureElement))) As Boolean
        Return source IsNot Nothing AndAlso source.Any(Function(span) span IsNot Nothing AndAlso span.Count > 0)
    End Function

    ''' <summary>
    ''' A required count of 0 or less is met even by a null source. Otherwise only non-empty spans
    ''' are counted.
    ''' </summary>
    Public Shared Function HasSpanCount(source As List(Of Dictionary(Of Integer, StructureElement)), requiredCount As Integer) As Boolean
        If requiredCount <= 0 Then Return True
        Return source IsNot Nothing AndAlso source.Where(Function(span) span IsNot Nothing AndAlso span.Count > 0).Count >= requiredCount
    End Function
End Class
