''' <summary>
''' Saves the editable values of a sub-fermenter grid per column, keyed by span number and column
''' identity rather than by position. Restore then puts each value back into the column with the
''' same key, even if columns moved or their number changed. Rows are told apart by their string
''' Tag.
''' </summary>
Friend NotInheritable Class SupportSubFermenterState
    ''' <summary>
    ''' Maps each (span, column identity) pair to a row-tag dictionary whose keys are compared
    ''' case-insensitively.
    ''' </summary>
    Private ReadOnly values As Dictionary(Of Tuple(Of Integer, Integer), Dictionary(Of String, Object))
    Private ReadOnly fallbackSpan As Integer?

    Private Sub New(span As Integer?)
        values = New Dictionary(Of Tuple(Of Integer, Integer), Dictionary(Of String, Object))
        fallbackSpan = span
    End Sub

    Friend Shared Function Capture(grid As DataGridView, span As Integer?) As SupportSubFermenterState
        Dim state As SupportSubFermenterState
        Dim columnIndex As Integer
        Dim key As Tuple(Of Integer, Integer)
        Dim rowValues As Dictionary(Of String, Object)

        state = New SupportSubFermenterState(span)
        ' Column 0 is skipped, and columns whose key cannot be read are not saved.
        For columnIndex = 1 To grid.Columns.Count - 1
            key = state.ColumnKey(grid, columnIndex)
            If key IsNot Nothing Then
                rowValues = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                For Each row As DataGridViewRow In grid.Rows
                    If row.IsNewRow Then Continue For
                    Dim tag As String = TryCast(row.Tag, String)
                    If IsDraftValueTag(tag) Then rowValues(tag) = row.Cells(columnIndex).Value
                Next
                state.values(key) = rowValues
            End If
        Next
        Return state
    End Function

    Friend Sub Restore(grid As DataGridView)
        Dim columnIndex As Integer
        Dim key As Tuple(Of Integer, Integer)
        Dim rowValues As Dictionary(Of String, Object) = Nothing

        For columnIndex = 1 To grid.Columns.Count - 1
            key = ColumnKey(grid, columnIndex)
            ' Columns with no key or no saved entry keep their current values, and so do rows
            ' whose tag was not saved.
            If key Is Nothing OrElse Not values.TryGetValue(key, rowValues) Then Continue For
            For Each row As DataGridViewRow In grid.Rows
                If row.IsNewRow Then Continue For
                Dim tag As String = TryCast(row.Tag, String)
                Dim value As Object = Nothing
                If IsDraftValueTag(tag) AndAlso rowValues.TryGetValue(tag, value) Then row.Cells(columnIndex).Value = value
            Next
        Next
    End Sub

    ''' <summary>
    ''' The span comes from the first numberColl or numberProlet row, or from fallbackSpan when
    ''' neither row exists. The column identity comes from the column's Tag, or else from the
    ''' numberRow row. A numberColl cell of 2 and a column Tag of 5 give the key (2, 5). If an
    ''' identity row exists but its cell is not an integer, the result is Nothing and the fallback
    ''' is not tried.
    ''' </summary>
    Private Function ColumnKey(grid As DataGridView, columnIndex As Integer) As Tuple(Of Integer, Integer)
        Dim spanColumn As Integer
        Dim identityColumn As Integer
        Dim identityRow As DataGridViewRow = FindIdentityRow(grid, "numberColl", "numberProlet")
        If identityRow IsNot Nothing Then
            If Not TryInteger(identityRow.Cells(columnIndex).Value, spanColumn) Then Return Nothing
        ElseIf fallbackSpan IsNot Nothing Then
            spanColumn = fallbackSpan.Value
        Else
            Return Nothing
        End If

        If TryInteger(grid.Columns(columnIndex).Tag, identityColumn) Then
            Return Tuple.Create(spanColumn, identityColumn)
        End If
        identityRow = FindIdentityRow(grid, "numberRow", Nothing)
        If identityRow Is Nothing OrElse Not TryInteger(identityRow.Cells(columnIndex).Value, identityColumn) Then Return Nothing
        Return Tuple.Create(spanColumn, identityColumn)
    End Function

    Private Shared Function FindIdentityRow(grid As DataGridView, firstTag As String, secondTag As String) As DataGridViewRow
        For Each row As DataGridViewRow In grid.Rows
            Dim tag As String = TryCast(row.Tag, String)
            If String.Equals(tag, firstTag, StringComparison.OrdinalIgnoreCase) OrElse (secondTag IsNot Nothing AndAlso String.Equals(tag, secondTag, StringComparison.OrdinalIgnoreCase)) Then Return row
        Next
        Return Nothing
    End Function

    Private Shared Function IsDraftValueTag(tag As String) As Boolean
        ' Calculated rows (the calc- prefix) and the three identity rows are not draft values, so
        ' they are neither saved nor overwritten.
        If String.IsNullOrEmpty(tag) OrElse tag.StartsWith("calc-", StringComparison.OrdinalIgnoreCase) Then Return False
        Return Not String.Equals(tag, "numberProlet", StringComparison.OrdinalIgnoreCase) AndAlso
               Not String.Equals(tag, "numberColl", StringComparison.OrdinalIgnoreCase) AndAlso
               Not String.Equals(tag, "numberRow", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function TryInteger(value As Object, ByRef result As Integer) As Boolean
        If value Is Nothing OrElse value Is DBNull.Value Then Return False
        ' Values are formatted with the invariant culture and must parse as whole integers: 7 or
        ' "7" succeed, while 7.5 or "7.5" fail.
        Return Integer.TryParse(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture), result)
    End Function
End Class
