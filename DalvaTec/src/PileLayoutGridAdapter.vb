' Keeps a pile parameter grid in step with a pile layout: each grid column from index 1 onward
' describes one pile, identified by the values in the rows tagged "numberRow" and "numberColl".
' CreateKeys turns a layout into an ordered list of row/column keys. In UnderRacks mode, the rack
' numbers come from ReadRackNumbers or ReadTemplateRackNumbers, which read a rack grid or an XML
' template. TryApply rebuilds the grid columns to match those keys and reuses existing column data
' where a key already exists. The TryValidate functions check a grid, or a template's stored
' numbers, against the same keys without changing anything. Every public entry point turns
' exceptions into a False result plus a message.
Imports System.Globalization
Imports System.Linq
Imports System.Windows.Forms
Imports System.Xml

''' <summary>
''' Адаптер синхронизации табличной части свай со схемой их размещения.
''' </summary>
Friend NotInheritable Class PileLayoutGridAdapter

  ''' <summary>
  ''' Shared upper bound for the number of piles and for the number of racks; each reader enforces
  ''' it, so a layout never produces more than 10000 grid columns.
  ''' </summary>
  Private Const MaximumCount As Integer = 10000

  ''' <summary>
  ''' Номер конкретной сваи в сетке.
  ''' </summary>
  Private Structure PileKey

    Friend ReadOnly Row As Integer
    Friend ReadOnly Column As Integer

    Friend Sub New(rowNumber As Integer, columnNumber As Integer)
      Row = rowNumber
      Column = columnNumber
    End Sub
  End Structure

  ''' <summary>
  ''' All members are Shared, so the private constructor keeps the class from being instantiated.
  ''' </summary>
  Private Sub New()
  End Sub

  Friend Shared Function TryReadRackNumbers(grid As DataGridView,
                                            countRack As Integer,
                                            ByRef rackNumbers As IEnumerable(Of Integer),
                                            ByRef errorText As String) As Boolean

    ' On failure rackNumbers is not assigned and keeps whatever the caller passed in; only
    ' errorText and the False result report the problem.
    Try
      rackNumbers = ReadRackNumbers(grid, countRack)
      errorText = Nothing
      Return True
    Catch [error] As Exception
      errorText = [error].Message
      Return False
    End Try
  End Function

  Friend Shared Function TryReadTemplateRackNumbers(root As XmlElement,
                                                    grid As DataGridView,
                                                    fallbackCount As Integer,
                                                    ByRef rackNumbers As IEnumerable(Of Integer),
                                                    ByRef errorText As String) As Boolean

    ' On failure rackNumbers is not assigned and keeps whatever the caller passed in; only
    ' errorText and the False result report the problem.
    Try
      rackNumbers = ReadTemplateRackNumbers(root, grid, fallbackCount)
      errorText = Nothing
      Return True
    Catch [error] As Exception
      errorText = [error].Message
      Return False
    End Try
  End Function

  Friend Shared Function TryValidateMatchingGrid(grid As DataGridView,
                                                 layout As PileLayoutDefinition,
                                                 rackNumbers As IEnumerable(Of Integer),
                                                 ByRef errorText As String) As Boolean

    Try
      If grid Is Nothing Then Throw New InvalidOperationException("Не найдена таблица параметров свай.")
      ' Compares the keys stored in the grid with the keys the layout would produce, so the grid
      ' passes only if it already matches the layout exactly.
      ValidateMatchingKeys(ReadGridKeys(grid), CreateKeys(layout, rackNumbers))
      errorText = Nothing
      Return True
    Catch [error] As Exception
      errorText = [error].Message
      Return False
    End Try
  End Function

  Friend Shared Function TryValidateTemplateGrid(root As XmlElement,
                                                 grid As DataGridView,
                                                 layout As PileLayoutDefinition,
                                                 rackNumbers As IEnumerable(Of Integer),
                                                 ByRef errorText As String) As Boolean

    Try
      If root Is Nothing Then Throw New InvalidOperationException("Не найден корневой элемент шаблона опоры.")
      If grid Is Nothing Then Throw New InvalidOperationException("Не найдена таблица параметров свай.")
      ' Checks the template's stored pile numbers when the template has them; otherwise
      ' ReadTemplateKeys falls back to the live grid.
      ValidateMatchingKeys(ReadTemplateKeys(root, grid), CreateKeys(layout, rackNumbers))
      errorText = Nothing
      Return True
    Catch [error] As Exception
      errorText = [error].Message
      Return False
    End Try
  End Function

  Friend Shared Function TryApply(grid As DataGridView,
                                  layout As PileLayoutDefinition,
                                  rackNumbers As IEnumerable(Of Integer),
                                  ByRef errorText As String) As Boolean

    ' A missing or Legacy layout is not an error: returning False with errorText set to Nothing
    ' lets the caller tell "not applied" apart from a failure.
    If layout Is Nothing OrElse layout.Mode = PileLayoutMode.Legacy Then
      errorText = Nothing
      Return False
    End If

    Try
      If grid Is Nothing Then Throw New InvalidOperationException("Не найдена таблица параметров свай.")
      If layout.Version <> 1 Then Throw New InvalidOperationException("Версия схемы свай не поддерживается.")

      ' Keys are computed before the grid is touched, so a bad layout throws while the grid is
      ' still unchanged.
      Dim keys As List(Of PileKey) = CreateKeys(layout, rackNumbers)
      If keys.Count = 0 OrElse keys.Count > MaximumCount Then Throw New InvalidOperationException("Количество свай должно быть от 1 до 10000.")

      Dim rowNumbers As DataGridViewRow = FindTaggedRow(grid, "numberRow")
      Dim columnNumbers As DataGridViewRow = FindTaggedRow(grid, "numberColl")
      If rowNumbers Is Nothing OrElse columnNumbers Is Nothing Then Throw New InvalidOperationException("В таблице свай отсутствуют строки номера ряда или столбца.")
      If grid.Columns.Count < 2 Then Throw New InvalidOperationException("В таблице свай отсутствует столбец-шаблон.")

      ' Maps "row,column" text to a deep copy of that column's cells, so data survives when the
      ' same pile reappears at a new column position.
      Dim sourceColumns As New Dictionary(Of String, Object())(StringComparer.Ordinal)
      For index As Integer = 1 To grid.Columns.Count - 1
        ' Column 1 is always read because it doubles as the template; any other column whose cells
        ' are all Nothing is skipped, so its missing numbers do not raise an error.
        If index <= 1 OrElse Not grid.Rows.Cast(Of DataGridViewRow)().All(Function(row) row.Cells(index).Value Is Nothing) Then
          Dim row As Integer = ReadPositiveInteger(rowNumbers.Cells(index).Value)
          Dim column As Integer = ReadPositiveInteger(columnNumbers.Cells(index).Value)
          Dim key As String = KeyText(row, column)
          If sourceColumns.ContainsKey(key) Then Throw New InvalidOperationException("В таблице свай повторяется номер ячейки " & key & ".")
          sourceColumns.Add(key, SnapshotColumn(grid, index))
        End If
      Next

      ' The template snapshot is taken before any column is removed or added; keys with no
      ' existing column get a fresh copy of it.
      Dim template As Object() = SnapshotColumn(grid, 1)
      Dim targetColumns As New List(Of Object())()
      For Each key As PileKey In keys
        Dim source As Object() = Nothing
        If sourceColumns.TryGetValue(KeyText(key.Row, key.Column), source) Then
          targetColumns.Add(CloneValues(source))
        Else
          targetColumns.Add(CloneValues(template))
        End If
      Next

      ' Extra columns are trimmed from the right end; column 0 is never counted, so the grid ends
      ' up with keys.Count + 1 columns.
      While grid.Columns.Count - 1 > keys.Count
        grid.Columns.RemoveAt(grid.Columns.Count - 1)
      End While

      While grid.Columns.Count - 1 < keys.Count
        ' New columns are cloned from column 1 to keep its cell type and style, each with a header
        ' cell and a place of its own (a clone under Mono shares them with column 1). With three
        ' columns present, the new one is named "Pile3".
        Dim column As DataGridViewColumn = DirectCast(grid.Columns(1).Clone(), DataGridViewColumn)
        column.Name = "Pile" & grid.Columns.Count.ToString(CultureInfo.InvariantCulture)
        column.HeaderCell = New DataGridViewColumnHeaderCell()
        grid.Columns.Add(column)
        column.DisplayIndex = column.Index
      End While

      ' Example: a ByIntervals layout with 2 positions across and 3 along gives keys
      ' (1,1),(1,2),(1,3),(2,1),(2,2),(2,3), so columns 1 to 6 get the headers "Свая 1" to "Свая
      ' 6".
      For index As Integer = 0 To keys.Count - 1
        Dim columnIndex As Integer = index + 1
        grid.Columns(columnIndex).HeaderText = "Свая " & columnIndex.ToString(CultureInfo.CurrentCulture)
        For rowIndex As Integer = 0 To grid.Rows.Count - 1
          ' Every row is overwritten, including the number rows, which still hold the source
          ' column's old numbers at this point.
          grid.Rows(rowIndex).Cells(columnIndex).Value = targetColumns(index)(rowIndex)
        Next

        ' The number rows are written after the copied values so that they always hold the new
        ' key, whatever the source column contained.
        rowNumbers.Cells(columnIndex).Value = keys(index).Row
        columnNumbers.Cells(columnIndex).Value = keys(index).Column
      Next

      errorText = Nothing
      Return True
    Catch [error] As Exception
      errorText = [error].Message
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Key order sets the column order in TryApply: row-major for ByIntervals, and the input order of
  ''' the rack numbers for UnderRacks.
  ''' </summary>
  Private Shared Function CreateKeys(layout As PileLayoutDefinition,
                                     rackNumbers As IEnumerable(Of Integer)) As List(Of PileKey)

    Dim result As New List(Of PileKey)()
    If layout.Mode = PileLayoutMode.ByIntervals Then
      Dim rowCount As Integer = PileLayoutDiagramParser.Parse(layout.AcrossAxis).PositionsM.Length
      Dim columnCount As Integer = PileLayoutDiagramParser.Parse(layout.AlongAxis).PositionsM.Length
      ' The product is computed in Long so that two large position counts cannot overflow Integer
      ' before the limit check.
      If CLng(rowCount) * CLng(columnCount) > MaximumCount Then Throw New InvalidOperationException("Схема содержит более 10000 свай.")
      For rowIndex As Integer = 1 To rowCount
        For columnIndex As Integer = 1 To columnCount
          result.Add(New PileKey(rowIndex, columnIndex))
        Next
      Next

      Return result
    ElseIf layout.Mode = PileLayoutMode.UnderRacks Then
      If rackNumbers Is Nothing Then Throw New InvalidOperationException("Не заданы номера стоек.")
      Dim uniqueNumbers As New HashSet(Of Integer)()
      ' Example: rack numbers 3 and 5 give keys (1,3) and (1,5); a repeated 3, a 0 or a negative
      ' number throws.
      For Each number As Integer In rackNumbers
        If number <= 0 OrElse Not uniqueNumbers.Add(number) Then Throw New InvalidOperationException("Номера стоек должны быть уникальными положительными числами.")
        If uniqueNumbers.Count > MaximumCount Then Throw New InvalidOperationException("Количество стоек не может превышать 10000.")
        result.Add(New PileKey(1, number))
      Next

      If result.Count = 0 Then Throw New InvalidOperationException("Не задано ни одной стойки.")

      Return result
    End If

    Throw New InvalidOperationException("Неизвестный режим размещения свай.")
  End Function

  ''' <summary>
  ''' Returns 1..countRack when no row is tagged "number"; otherwise it reads that row's cells in
  ''' columns 1..countRack.
  ''' </summary>
  Private Shared Function ReadRackNumbers(grid As DataGridView,
                                          countRack As Integer) As IEnumerable(Of Integer)

    If grid Is Nothing Then Throw New InvalidOperationException("Не найдена таблица параметров стоек.")
    If countRack <= 0 OrElse countRack > MaximumCount Then _
      Throw New InvalidOperationException("Количество стоек должно быть от 1 до 10000.")

    Dim rackRows As DataGridViewRow() = grid.Rows.Cast(Of DataGridViewRow)() _
      .Where(Function(row) String.Equals(TryCast(row.Tag, String), "number", StringComparison.Ordinal)) _
      .ToArray()

    If rackRows.Length = 0 Then Return Enumerable.Range(1, countRack).ToArray()
    ' Column 0 is skipped, so countRack = 3 needs at least 4 grid columns; more than one tagged
    ' row is also rejected.
    If rackRows.Length <> 1 OrElse grid.Columns.Count <= countRack Then _
      Throw New InvalidOperationException("Строка номеров стоек задана неверно.")

    Return ReadRackNumberValues(Enumerable.Range(1, countRack).Select(Function(columnIndex) rackRows(0).Cells(columnIndex).Value))
  End Function

  ''' <summary>
  ''' Reads rack numbers from the single "Properties" element of the template and falls back to the
  ''' live rack grid when the template has no such element.
  ''' </summary>
  Private Shared Function ReadTemplateRackNumbers(root As XmlElement,
                                                  grid As DataGridView,
                                                  fallbackCount As Integer) As IEnumerable(Of Integer)

    If root Is Nothing Then Throw New InvalidOperationException("Не найден корневой элемент шаблона опоры.")

    Dim platforms As XmlElement() = root.ChildNodes.Cast(Of XmlNode)() _
      .Where(Function(node) node.NodeType = XmlNodeType.Element AndAlso node.Name = "Properties").Cast(Of XmlElement)().ToArray()
    If platforms.Length = 0 Then Return ReadRackNumbers(grid, fallbackCount)
    If platforms.Length <> 1 Then Throw New InvalidOperationException("Шаблон содержит несколько разделов Properties.")

    Dim countRacks As XmlElement() = platforms(0).ChildNodes.Cast(Of XmlNode)() _
      .Where(Function(node) node.NodeType = XmlNodeType.Element AndAlso node.Name = "NUpD_CountRack").Cast(Of XmlElement)().ToArray()
    If countRacks.Length > 1 Then Throw New InvalidOperationException("Шаблон содержит несколько значений количества стоек.")
    ' Without an NUpD_CountRack element, fallbackCount sets the count, and the later count check
    ' is skipped.
    Dim count As Integer = fallbackCount
    If countRacks.Length = 1 Then
      ' The Field value is parsed with the invariant culture and must lie between 1 and 10000.
      If Not countRacks(0).HasAttribute("Field") OrElse
         Not Integer.TryParse(countRacks(0).GetAttribute("Field"), NumberStyles.Integer, CultureInfo.InvariantCulture, count) OrElse
         count <= 0 OrElse count > MaximumCount Then
        Throw New InvalidOperationException("Количество стоек в шаблоне задано неверно.")
      End If
    End If

    Dim grids As XmlElement() = platforms(0).ChildNodes.Cast(Of XmlNode)() _
      .Where(Function(node) node.NodeType = XmlNodeType.Element AndAlso node.Name = "DGV_Rack").Cast(Of XmlElement)().ToArray()
    If grids.Length > 1 Then Throw New InvalidOperationException("Шаблон содержит несколько таблиц параметров стоек.")
    If grids.Length = 1 AndAlso grids(0).HasAttribute("number") Then
      ' Example: number="2;4;6" with Field="3" yields 2, 4 and 6.
      Dim values As String() = grids(0).GetAttribute("number").Split(";"c)
      Dim numbers As IEnumerable(Of Integer) = ReadRackNumberValues(values.Cast(Of Object)())
      ' The values are validated before the count comparison, so a bad number is reported before a
      ' count mismatch.
      If countRacks.Length = 1 AndAlso values.Length <> count Then Throw New InvalidOperationException("Количество номеров стоек в шаблоне не совпадает с количеством стоек.")

      Return numbers
    End If

    ' Without a DGV_Rack "number" attribute, racks are numbered 1..count in sequence.
    Return Enumerable.Range(1, count).ToArray()
  End Function

  ''' <summary>
  ''' Each value is turned into text with the invariant culture and must parse as a unique positive
  ''' integer; the result keeps the input order.
  ''' </summary>
  Private Shared Function ReadRackNumberValues(values As IEnumerable(Of Object)) As IEnumerable(Of Integer)
    Dim result As New List(Of Integer)()
    Dim unique As New HashSet(Of Integer)()
    For Each value In values
      Dim number As Integer
      If Not Integer.TryParse(Convert.ToString(value, CultureInfo.InvariantCulture), NumberStyles.Integer, CultureInfo.InvariantCulture, number) OrElse
         number <= 0 OrElse Not unique.Add(number) Then
        Throw New InvalidOperationException("Номера стоек должны быть уникальными положительными числами.")
      End If

      result.Add(number)
    Next

    If result.Count = 0 OrElse result.Count > MaximumCount Then Throw New InvalidOperationException("Количество стоек должно быть от 1 до 10000.")
    Return result.ToArray()
  End Function

  ''' <summary>
  ''' Reads one key per column from index 1 onward, including the template column; any column whose
  ''' number cells are missing or not positive makes the whole read fail.
  ''' </summary>
  Private Shared Function ReadGridKeys(grid As DataGridView) As List(Of PileKey)
    Dim rowNumbers As DataGridViewRow = FindTaggedRow(grid, "numberRow")
    Dim columnNumbers As DataGridViewRow = FindTaggedRow(grid, "numberColl")
    If rowNumbers Is Nothing OrElse columnNumbers Is Nothing Then Throw New InvalidOperationException("В таблице свай отсутствуют строки номера ряда или столбца.")
    If grid.Columns.Count < 2 Then Throw New InvalidOperationException("В таблице свай отсутствует столбец-шаблон.")

    Dim result As New List(Of PileKey)()
    For columnIndex As Integer = 1 To grid.Columns.Count - 1
      result.Add(New PileKey(ReadPositiveInteger(rowNumbers.Cells(columnIndex).Value), ReadPositiveInteger(columnNumbers.Cells(columnIndex).Value)))
    Next

    Return result
  End Function

  ''' <summary>
  ''' The template's own pile numbers take priority; if there is no Properties or DGV_Piles element,
  ''' the keys come from the live grid.
  ''' </summary>
  Private Shared Function ReadTemplateKeys(root As XmlElement, grid As DataGridView) As List(Of PileKey)
    Dim platforms As New List(Of XmlElement)()
    For Each node As XmlNode In root.ChildNodes
      If node.NodeType = XmlNodeType.Element AndAlso node.Name = "Properties" Then platforms.Add(DirectCast(node, XmlElement))
    Next

    If platforms.Count = 0 Then Return ReadGridKeys(grid)
    If platforms.Count <> 1 Then Throw New InvalidOperationException("Шаблон содержит несколько разделов Properties.")

    Dim grids As New List(Of XmlElement)()
    For Each node As XmlNode In platforms(0).ChildNodes
      If node.NodeType = XmlNodeType.Element AndAlso node.Name = "DGV_Piles" Then grids.Add(DirectCast(node, XmlElement))
    Next
    If grids.Count = 0 Then Return ReadGridKeys(grid)
    If grids.Count <> 1 Then Throw New InvalidOperationException("Шаблон содержит несколько таблиц параметров свай.")
    Dim pilesGrid As XmlElement = grids(0)
    If Not pilesGrid.HasAttribute("numberRow") OrElse Not pilesGrid.HasAttribute("numberColl") Then
      Throw New InvalidOperationException("В шаблоне свай отсутствуют номера рядов или столбцов.")
    End If

    ' Example: numberRow="1;1;2" and numberColl="1;2;1" give keys (1,1), (1,2) and (2,1).
    Dim rows As String() = pilesGrid.GetAttribute("numberRow").Split(";"c)
    Dim columns As String() = pilesGrid.GetAttribute("numberColl").Split(";"c)
    If rows.Length <> columns.Length OrElse rows.Length = 0 Then
      Throw New InvalidOperationException("Число номеров рядов и столбцов свай в шаблоне не совпадает.")
    End If

    ' Every attribute of DGV_Piles, not just the two number attributes, must hold as many
    ' ';'-separated values as there are piles.
    For Each attribute As XmlAttribute In pilesGrid.Attributes
      If attribute.Value.Split(";"c).Length <> rows.Length Then Throw New InvalidOperationException("Число значений параметров свай в шаблоне не совпадает.")
    Next

    Dim result As New List(Of PileKey)()
    For index As Integer = 0 To rows.Length - 1
      result.Add(New PileKey(ReadPositiveInteger(rows(index)), ReadPositiveInteger(columns(index))))
    Next

    Return result
  End Function

  ''' <summary>
  ''' Duplicates on the actual side throw; duplicates on the expected side fold together in the set.
  ''' Order does not matter, only the set of keys.
  ''' </summary>
  Private Shared Sub ValidateMatchingKeys(actual As IEnumerable(Of PileKey), expected As IEnumerable(Of PileKey))
    Dim actualKeys As New HashSet(Of String)(StringComparer.Ordinal)
    For Each key As PileKey In actual
      If Not actualKeys.Add(KeyText(key.Row, key.Column)) Then _
        Throw New InvalidOperationException("В таблице свай повторяется номер ячейки " & KeyText(key.Row, key.Column) & ".")
    Next

    Dim expectedKeys As New HashSet(Of String)(expected.Select(Function(key) KeyText(key.Row, key.Column)), StringComparer.Ordinal)
    If actualKeys.Count <> expectedKeys.Count OrElse Not actualKeys.SetEquals(expectedKeys) Then
      Throw New InvalidOperationException("Номера свай в таблице не соответствуют активной схеме размещения.")
    End If
  End Sub

  ''' <summary>
  ''' Only rows whose Tag is a String equal to the given tag under ordinal comparison match; returns
  ''' the first such row or Nothing.
  ''' </summary>
  Private Shared Function FindTaggedRow(grid As DataGridView, tag As String) As DataGridViewRow
    Return grid.Rows.Cast(Of DataGridViewRow)().FirstOrDefault(Function(row) String.Equals(TryCast(row.Tag, String), tag, StringComparison.Ordinal))
  End Function

  ''' <summary>
  ''' Accepts numbers or numeric text parsed with the invariant culture; Nothing, 0, negative values
  ''' and non-numeric text all throw.
  ''' </summary>
  Private Shared Function ReadPositiveInteger(value As Object) As Integer
    Dim result As Integer
    If value Is Nothing OrElse Not Integer.TryParse(Convert.ToString(value, CultureInfo.InvariantCulture), NumberStyles.Integer, CultureInfo.InvariantCulture, result) OrElse result <= 0 Then
      Throw New InvalidOperationException("Номер ряда или столбца сваи задан неверно.")
    End If

    Return result
  End Function

  ''' <summary>
  ''' Copies one column into an array indexed by row, cloning each value so later edits to the grid
  ''' do not change the snapshot.
  ''' </summary>
  Private Shared Function SnapshotColumn(grid As DataGridView, columnIndex As Integer) As Object()
    Dim result(grid.Rows.Count - 1) As Object
    For rowIndex As Integer = 0 To grid.Rows.Count - 1
      result(rowIndex) = CloneValue(grid.Rows(rowIndex).Cells(columnIndex).Value)
    Next

    Return result
  End Function

  Private Shared Function CloneValues(values As Object()) As Object()
    Return values.Select(Function(value) CloneValue(value)).ToArray()
  End Function

  ''' <summary>
  ''' Values that implement ICloneable are cloned; all others, including value types and Nothing,
  ''' are returned as they are.
  ''' </summary>
  Private Shared Function CloneValue(value As Object) As Object
    Dim cloneable As ICloneable = TryCast(value, ICloneable)

    Return If(cloneable Is Nothing, value, cloneable.Clone())
  End Function

  ''' <summary>
  ''' Builds the text key used in dictionaries and sets, for example "2,3" for row 2, column 3; the
  ''' invariant culture keeps the text the same under any UI culture.
  ''' </summary>
  Private Shared Function KeyText(rowNumber As Integer, columnNumber As Integer) As String
    Return rowNumber.ToString(CultureInfo.InvariantCulture) & "," & columnNumber.ToString(CultureInfo.InvariantCulture)
  End Function
End Class
