''' <summary>
''' Copies a pile grid's columns after the first, together with the values of its real rows, and
''' puts them back later. Restore keeps the grid's first column, replaces all others with clones of
''' the saved ones, then writes saved values into overlapping rows and blanks the rest. DeepClone
''' gives the independent copies that SupportFormState keeps as drafts.
''' </summary>
Friend NotInheritable Class SupportPileGridState
    Private ReadOnly columns As List(Of DataGridViewColumn)
    Private ReadOnly rows As List(Of Object())

    Private Sub New()
        columns = New List(Of DataGridViewColumn)()
        rows = New List(Of Object())()
    End Sub

    Friend Shared Function Capture(grid As DataGridView) As SupportPileGridState
        Dim state As SupportPileGridState
        Dim columnIndex As Integer
        state = New SupportPileGridState()
        ' Column 0 is not saved because Restore keeps the grid's own first column. The saved row
        ' arrays still include its cell.
        For columnIndex = 1 To grid.Columns.Count - 1
            state.columns.Add(CType(grid.Columns(columnIndex).Clone(), DataGridViewColumn))
        Next
        For Each row As DataGridViewRow In grid.Rows
            If Not row.IsNewRow Then state.rows.Add(row.Cells.Cast(Of DataGridViewCell)().Select(Function(cell) cell.Value).ToArray())
        Next
        Return state
    End Function

    Friend Function DeepClone() As SupportPileGridState
        Dim snapshot As SupportPileGridState
        Dim column As DataGridViewColumn

        snapshot = New SupportPileGridState()
        For Each column In columns
            snapshot.columns.Add(CType(column.Clone(), DataGridViewColumn))
        Next
        For Each row As Object() In rows
            ' Array cloning copies each row array, but the cell value objects inside it are shared
            ' with the source.
            snapshot.rows.Add(CType(row.Clone(), Object()))
        Next
        Return snapshot
    End Function

    Friend Sub Restore(grid As DataGridView)
        Dim rowIndex As Integer
        Dim commonColumnCount As Integer
        Dim commonRowCount As Integer
        ' A grid with no columns is left unchanged, since it has no first column to keep.
        If grid.Columns.Count = 0 Then Return
        While grid.Columns.Count > 1
            grid.Columns.RemoveAt(grid.Columns.Count - 1)
        End While
        For Each column As DataGridViewColumn In columns
            grid.Columns.Add(CType(column.Clone(), DataGridViewColumn))
        Next
        ' Rows are never added, so 4 saved rows restored into a grid of 2 write only the first 2.
        commonRowCount = Math.Min(rows.Count, grid.Rows.Count)
        For rowIndex = 0 To commonRowCount - 1
            commonColumnCount = Math.Min(rows(rowIndex).Length, grid.Columns.Count)
            For columnIndex = 0 To commonColumnCount - 1
                grid.Rows(rowIndex).Cells(columnIndex).Value = rows(rowIndex)(columnIndex)
            Next
        Next
        For rowIndex = rows.Count To grid.Rows.Count - 1
            If grid.Rows(rowIndex).IsNewRow Then Continue For
            For columnIndex = 0 To grid.Columns.Count - 1
                grid.Rows(rowIndex).Cells(columnIndex).Value = Nothing
            Next
        Next
    End Sub
End Class
