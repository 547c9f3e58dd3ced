''' <summary>
''' Joins row tags, numeric-cell validation and optional defaults with zero for the bearing offset editor.
''' </summary>
Friend NotInheritable Class SupportBearingGrid
    ''' <summary>Ensures both bearing offset rows exist.</summary>
    Friend Shared Sub EnsureOffsets(grid As DataGridView)
        ' Only missing rows are added, so repeated calls never duplicate a row. Column 0 gets the
        ' label and every later column starts at 0.0.
        For Each tag In {"offsetX", "offsetY"}
            If Row(grid, tag) Is Nothing Then
                Dim rowIndex = grid.Rows.Add()
                grid.Rows(rowIndex).Tag = tag
                grid.Rows(rowIndex).Cells(0).Value = If(tag = "offsetX", "Вдоль ригеля X, м", "Вдоль оси балки Y, м")
                For column = 1 To grid.ColumnCount - 1
                    grid.Rows(rowIndex).Cells(column).Value = 0.0
                Next
            End If
        Next
    End Sub

    ''' <summary>Finds a support bearing offset row by its immutable semantic tag.</summary>
    Friend Shared Function Row(grid As DataGridView, tag As String) As DataGridViewRow
        ' Tags match ignoring case, and the first match wins. Untagged rows convert to an empty
        ' string and never match.
        Return grid.Rows.Cast(Of DataGridViewRow)().FirstOrDefault(Function(r) String.Equals(Convert.ToString(r.Tag), tag, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>Reads a bearing offset, returning zero when an optional value is empty.</summary>
    Friend Shared Function Read(grid As DataGridView, tag As String, column As Integer, Optional required As Boolean = False) As Double
        Dim rowData = Row(grid, tag)
        ' A missing row or a blank cell gives 0.0, unless required is set, in which case it throws
        ' instead.
        If rowData Is Nothing OrElse SupportNumericInput.IsBlank(rowData.Cells(column).Value) Then
            If required Then Throw New ArgumentException("Не задан параметр «" & tag & "».")
            Return 0.0
        End If
        Dim value As Double = Nothing
        SupportNumericInput.TryReadOptional(rowData.Cells(column).Value, tag, value)
        Return value
    End Function

    ''' <summary>Sets every bearing offset cell to zero.</summary>
    Friend Shared Sub ResetOptionalOffsets(grid As DataGridView)
        For Each tag In {"offsetX", "offsetY"}
            Dim rowData = Row(grid, tag)
            ' Missing rows are skipped here, not created, and column 0 keeps its label.
            If rowData Is Nothing Then Continue For
            For column = 1 To grid.ColumnCount - 1
                rowData.Cells(column).Value = 0.0
            Next
        Next
    End Sub

    ''' <summary>Clones a grid together with every semantic row and cell.</summary>
    Friend Shared Function CloneWithRows(grid As DataGridView) As DataGridView
        Dim clone As New DataGridView() With {.AllowUserToAddRows = False}
        For Each sourceColumn As DataGridViewColumn In grid.Columns
            clone.Columns.Add(CType(sourceColumn.Clone(), DataGridViewColumn))
        Next
        For Each sourceRow As DataGridViewRow In grid.Rows
            ' The placeholder new row is skipped so the clone holds only real rows, each keeping
            ' its tag for Row lookups.
            If sourceRow.IsNewRow Then Continue For
            Dim rowIndex = clone.Rows.Add()
            clone.Rows(rowIndex).Tag = sourceRow.Tag
        Next
        SupportPileGridState.Capture(grid).Restore(clone)
        Return clone
    End Function
End Class
