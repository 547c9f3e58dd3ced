Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Xml
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg.Entities

''' <summary>
''' One parameter row of an element grid: the row tag, its caption, the value a new column starts
''' with and the property of the element model that takes it (Nothing when only the scheme keeps it).
''' </summary>
Friend NotInheritable Class SupportParameterRow
    ''' <summary>
    ''' Keeps the four values as given, with no checks. Leaving propertyName out means ReadInto and
    ''' WriteFrom skip this row, and its values live only in the grid and the scheme file.
    ''' </summary>
    Friend Sub New(tag As String, caption As String, defaultValue As Object, Optional propertyName As String = Nothing)
        Me.Tag = tag
        Me.Caption = caption
        Me.DefaultValue = defaultValue
        Me.PropertyName = propertyName
    End Sub

    ''' <summary>
    ''' SupportParameterGrid.Row matches this tag without regard to case. The tag "number" is
    ''' special: its cells get the column index instead of DefaultValue. When a scheme is saved, a
    ''' tag that is empty, repeated or not a valid XML name is skipped.
    ''' </summary>
    Friend ReadOnly Tag As String
    Friend ReadOnly Caption As String
    ''' <summary>
    ''' The same object goes into every value column that Create builds. Columns added later by
    ''' SetColumnCount copy column 1's current value instead.
    ''' </summary>
    Friend ReadOnly DefaultValue As Object
    ''' <summary>
    ''' Looked up by reflection among public instance properties, without regard to case.
    ''' </summary>
    Friend ReadOnly PropertyName As String
End Class

''' <summary>
''' Element grids of the support forms: column 0 holds the captions, column k the k-th element. Rows
''' are found by their tag, values go into the model through the property the row names.
''' </summary>
Friend NotInheritable Class SupportParameterGrid
    ''' <summary>
    ''' Only shared members are used, so no instance is ever made.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' A columns value below 1 still gives one value column, so column 1 always exists for
    ''' SetColumnCount to clone. For example, columns = 3 with header "Опора" gives headers "Опора
    ''' 1" to "Опора 3", named name_Column_1 to name_Column_3.
    ''' </summary>
    Friend Shared Function Create(name As String, rows As IEnumerable(Of SupportParameterRow), columns As Integer, header As String) As DataGridView
        Dim grid As New DataGridView() With {
            .Name = name, .Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
            .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .SelectionMode = DataGridViewSelectionMode.CellSelect}
        grid.Columns.Add(name & "_Caption", "Параметр")
        ' The caption column can't be edited. Its weight of 160 against the default 100 gives it a
        ' wider share under Fill sizing.
        grid.Columns(0).ReadOnly = True
        grid.Columns(0).FillWeight = 160
        For index = 1 To Math.Max(1, columns)
            grid.Columns.Add(name & "_Column_" & index, header & " " & index)
        Next
        For Each spec In rows
            Dim rowIndex = grid.Rows.Add()
            grid.Rows(rowIndex).Tag = spec.Tag
            grid.Rows(rowIndex).Cells(0).Value = spec.Caption
            For column = 1 To grid.ColumnCount - 1
                ' The "number" row numbers the elements: with three columns it holds 1, 2 and 3.
                ' Every other row gets its DefaultValue.
                grid.Rows(rowIndex).Cells(column).Value = If(spec.Tag = "number", CObj(column), spec.DefaultValue)
            Next
        Next
        ' Numbers are parsed with either separator, and a wrong value keeps the user in the cell.
        AddHandler grid.CellParsing, Sub(sender, e) SupportNumericInput.ParseCell(grid, e)
        AddHandler grid.CellValidating, Sub(sender, e) SupportNumericInput.ValidateCell(grid, e)
        Return grid
    End Function

    ''' <summary>
    ''' Sets the number of value columns; new columns copy column 1, each with a header cell and a
    ''' place of its own (a clone under Mono shares column 1's header cell and display index).
    ''' </summary>
    Friend Shared Sub SetColumnCount(grid As DataGridView, count As Integer, header As String)
        ' The count is clamped to 1, as in Create, so column 1 survives to serve as the template
        ' for cloning.
        count = Math.Max(1, count)
        ' Columns are removed from the right end, so the remaining elements keep their values.
        While grid.ColumnCount - 1 > count
            grid.Columns.RemoveAt(grid.ColumnCount - 1)
        End While
        While grid.ColumnCount - 1 < count
            Dim column = CType(grid.Columns(1).Clone(), DataGridViewColumn)
            column.HeaderCell = New DataGridViewColumnHeaderCell()
            Dim index = grid.Columns.Add(column)
            ' Placing the new column at its own index puts it last in visual order.
            grid.Columns(index).DisplayIndex = index
            grid.Columns(index).Name = grid.Name & "_Column_" & index
            grid.Columns(index).HeaderText = header & " " & index
            For Each row As DataGridViewRow In grid.Rows
                ' Example: growing from 2 to 4 columns, the "number" row gets 3 and 4, and every
                ' other row copies element 1's current value into both new columns.
                row.Cells(index).Value = If(Convert.ToString(row.Tag) = "number", CObj(index), row.Cells(1).Value)
            Next
        End While
    End Sub

    ''' <summary>
    ''' Returns the first row whose tag matches without regard to case, or Nothing if none does. A
    ''' row with no tag compares as an empty string.
    ''' </summary>
    Friend Shared Function Row(grid As DataGridView, tag As String) As DataGridViewRow
        Return grid.Rows.Cast(Of DataGridViewRow)().FirstOrDefault(Function(item) String.Equals(Convert.ToString(item.Tag), tag, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Returns Nothing for an unknown tag or a column past the last one. Column 0 returns the
    ''' caption.
    ''' </summary>
    Friend Shared Function Value(grid As DataGridView, tag As String, column As Integer) As Object
        Dim found = Row(grid, tag)
        Return If(found Is Nothing OrElse column >= grid.ColumnCount, Nothing, found.Cells(column).Value)
    End Function

    ''' <summary>
    ''' Returns the fallback whenever SupportNumericInput.TryReadOptional returns False for the cell
    ''' value. The tag is passed along with the value.
    ''' </summary>
    Friend Shared Function Number(grid As DataGridView, tag As String, column As Integer, Optional fallback As Double = 0R) As Double
        Dim result As Double
        If SupportNumericInput.TryReadOptional(Value(grid, tag, column), tag, result) Then Return result
        Return fallback
    End Function

    ''' <summary>
    ''' An unknown tag or a column out of range is ignored without error.
    ''' </summary>
    Friend Shared Sub SetValue(grid As DataGridView, tag As String, column As Integer, value As Object)
        Dim found = Row(grid, tag)
        If found IsNot Nothing AndAlso column < grid.ColumnCount Then found.Cells(column).Value = value
    End Sub

    ''' <summary>
    ''' Writes the column into the model: each row that names a property of the model's type sets
    ''' it (numbers, whole numbers and flags); rows without such a property stay in the scheme only.
    ''' </summary>
    Friend Shared Sub ReadInto(grid As DataGridView, column As Integer, specs As IEnumerable(Of SupportParameterRow), target As Object)
        For Each spec In specs
            If String.IsNullOrEmpty(spec.PropertyName) Then Continue For
            Dim member = target.GetType().GetProperty(spec.PropertyName, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.IgnoreCase)
            ' Properties that are missing or read-only are skipped, so a row may name a property
            ' that only some model types have.
            If member Is Nothing OrElse Not member.CanWrite Then Continue For
            Dim raw = Value(grid, spec.Tag, column)
            ' When a numeric read fails, the property keeps its previous value rather than being
            ' zeroed.
            If member.PropertyType Is GetType(Double) Then
                Dim number As Double
                If SupportNumericInput.TryReadOptional(raw, spec.Tag, number) Then member.SetValue(target, number)
            ElseIf member.PropertyType Is GetType(Integer) Then
                Dim number As Double
                ' Math.Round rounds halves to even by default: 2.5 becomes 2 and 3.5 becomes 4.
                If SupportNumericInput.TryReadOptional(raw, spec.Tag, number) Then member.SetValue(target, CInt(Math.Round(number)))
            ElseIf member.PropertyType.IsEnum Then
                Dim number As Double
                ' The rounded number becomes the enum's underlying value; for example, 1.0 gives
                ' the member whose value is 1.
                If SupportNumericInput.TryReadOptional(raw, spec.Tag, number) Then member.SetValue(target, [Enum].ToObject(member.PropertyType, CInt(Math.Round(number))))
            ElseIf member.PropertyType Is GetType(Boolean) Then
                ' An empty cell (Nothing) gives False. Any other value goes through
                ' Convert.ToBoolean, which throws on text other than True or False.
                member.SetValue(target, raw IsNot Nothing AndAlso Convert.ToBoolean(raw, CultureInfo.InvariantCulture))
            ElseIf member.PropertyType Is GetType(String) Then
                ' An empty cell becomes an empty string, because Convert.ToString turns Nothing
                ' into String.Empty.
                member.SetValue(target, Convert.ToString(raw, CultureInfo.InvariantCulture))
            End If
        Next
    End Sub

    ''' <summary>Fills the column from the model (the reverse of ReadInto).</summary>
    Friend Shared Sub WriteFrom(grid As DataGridView, column As Integer, specs As IEnumerable(Of SupportParameterRow), source As Object)
        ' A missing model leaves the column exactly as it was.
        If source Is Nothing Then Return
        For Each spec In specs
            If String.IsNullOrEmpty(spec.PropertyName) Then Continue For
            Dim member = source.GetType().GetProperty(spec.PropertyName, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.IgnoreCase)
            If member Is Nothing OrElse Not member.CanRead Then Continue For
            Dim current = member.GetValue(source)
            ' Enums are written as Int32, so ReadInto's rounding path reads them back. For
            ' example, a member with value 2 appears as 2 in the cell.
            If current IsNot Nothing AndAlso current.GetType().IsEnum Then current = Convert.ToInt32(current, CultureInfo.InvariantCulture)
            ' Values of any other type, and Nothing, leave the cell unchanged.
            If TypeOf current Is Double OrElse TypeOf current Is Integer OrElse TypeOf current Is Boolean OrElse TypeOf current Is String Then SetValue(grid, spec.Tag, column, current)
        Next
    End Sub
End Class

''' <summary>
''' A support scheme file: the values of the named controls of the form under Properties (a
''' control as an element with its value in Field, a grid as an element with one attribute per row
''' tag, the column values joined by ';'), and the pile layout block.
''' </summary>
Friend NotInheritable Class SupportSchemeFile
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The folder is created first so XmlWriter.Create can open the file. Properties is written
    ''' before the layout block, and both sit inside the SupportScheme root that Load hands to
    ''' PileLayoutXmlCodec.TryRead.
    ''' </summary>
    Friend Shared Sub Save(path As String, root As Control, layout As PileLayoutDefinition)
        Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        Dim settings As New XmlWriterSettings() With {.Indent = True}
        Using writer = XmlWriter.Create(path, settings)
            writer.WriteStartElement("SupportScheme")
            writer.WriteStartElement("Properties")
            WriteControls(writer, root)
            writer.WriteEndElement()
            PileLayoutXmlCodec.Write(writer, layout)
            writer.WriteEndElement()
        End Using
    End Sub

    ''' <summary>
    ''' Walks the control tree depth-first in Controls order, so nested panels and tabs are covered
    ''' too.
    ''' </summary>
    Private Shared Sub WriteControls(writer As XmlWriter, parent As Control)
        For Each child As Control In parent.Controls
            If Not String.IsNullOrEmpty(child.Name) AndAlso IsSchemeControl(child.Name) Then
                Dim grid = TryCast(child, DataGridView)
                If grid IsNot Nothing Then
                    writer.WriteStartElement(child.Name)
                    ' Duplicates are detected by exact case. The first row with a tag wins, and
                    ' later rows with the same tag are not written.
                    Dim seen As New HashSet(Of String)(StringComparer.Ordinal)
                    For Each row As DataGridViewRow In grid.Rows
                        Dim tag = Convert.ToString(row.Tag)
                        If String.IsNullOrEmpty(tag) OrElse Not seen.Add(tag) OrElse Not IsXmlName(tag) Then Continue For
                        ' Values are written in the invariant culture, so decimals always use '.'.
                        ' An empty cell becomes an empty item: 1.5, Nothing and 3 give "1.5;;3".
                        Dim values = Enumerable.Range(1, grid.ColumnCount - 1).Select(Function(index) Convert.ToString(row.Cells(index).Value, CultureInfo.InvariantCulture))
                        writer.WriteAttributeString(tag, String.Join(";", values))
                    Next
                    writer.WriteEndElement()
                Else
                    Dim text As String = Nothing
                    ' Checked.ToString gives "True" or "False", which Boolean.TryParse in
                    ' ReadControl reads back.
                    If TypeOf child Is CheckBox Then text = DirectCast(child, CheckBox).Checked.ToString()
                    If TypeOf child Is NumericUpDown Then text = DirectCast(child, NumericUpDown).Value.ToString(CultureInfo.InvariantCulture)
                    If TypeOf child Is ComboBox Then text = DirectCast(child, ComboBox).Text
                    ' A control whose name matches but whose type is none of the three writes no
                    ' element.
                    If text IsNot Nothing Then
                        writer.WriteStartElement(child.Name)
                        writer.WriteAttributeString("Field", text)
                        writer.WriteEndElement()
                    End If
                End If
            End If
            ' The walk descends into every container, whether or not it matched, but never into a
            ' grid, whose children are its editing controls.
            If child.HasChildren AndAlso Not TypeOf child Is DataGridView Then WriteControls(writer, child)
        Next
    End Sub

    ''' <summary>Pier and bridge choices belong to the drawing, not to the scheme.</summary>
    Private Shared Function IsSchemeControl(name As String) As Boolean
        ' The prefix checks are ordinal and case-sensitive. Only ChB_SurfaceFromStructure is
        ' excluded by its full name.
        Return (name.StartsWith("DGV_", StringComparison.Ordinal) OrElse name.StartsWith("ChB_", StringComparison.Ordinal) OrElse
                name.StartsWith("NUpD_", StringComparison.Ordinal) OrElse name.StartsWith("CB_Model", StringComparison.Ordinal)) AndAlso
               name <> "ChB_SurfaceFromStructure"
    End Function

    Private Shared Function IsXmlName(text As String) As Boolean
        Try
            ' Tags become attribute names, so they must pass this check. XmlConvert.VerifyName
            ' throws XmlException for an invalid name, and that is turned into False.
            XmlConvert.VerifyName(text)
            Return True
        Catch ex As XmlException
            Return False
        End Try
    End Function

    ''' <summary>Loads the scheme into the form; returns the pile layout stored with it.</summary>
    Friend Shared Function Load(path As String, root As Control) As PileLayoutDefinition
        Dim document As New XmlDocument()
        ' A missing file or malformed XML throws here, before any control is touched.
        document.Load(path)
        ' When there is no Properties element, the form is left as it is and only the layout is
        ' read.
        Dim properties = document.DocumentElement.ChildNodes.OfType(Of XmlElement)().FirstOrDefault(Function(item) item.Name = "Properties")
        If properties IsNot Nothing Then
            ' Counts first, so the grids have their columns when their values arrive.
            For Each pass In {0, 1}
                For Each node In properties.ChildNodes.OfType(Of XmlElement)()
                    ' Controls are searched through all descendants and the first match is used.
                    ' Elements without a matching control are ignored.
                    Dim found = root.Controls.Find(node.Name, True)
                    If found.Length = 0 Then Continue For
                    Dim control = found(0)
                    If pass = 0 AndAlso TypeOf control Is DataGridView Then Continue For
                    If pass = 1 AndAlso Not TypeOf control Is DataGridView Then Continue For
                    ' On pass 0 only grids are skipped, and on pass 1 only grids are read, so each
                    ' element is applied exactly once.
                    ReadControl(node, control)
                Next
            Next
        End If
        Dim layout As PileLayoutDefinition = Nothing
        Dim errorText As String = Nothing
        ' A bad layout block throws with the codec's message after the controls are already
        ' loaded, so the form keeps the scheme's values.
        If Not PileLayoutXmlCodec.TryRead(document.DocumentElement, layout, errorText) Then Throw New InvalidOperationException(errorText)
        Return layout
    End Function

    Private Shared Sub ReadControl(node As XmlElement, control As Control)
        ' GetAttribute returns an empty string when Field is absent. The parses below then fail
        ' and leave the control unchanged, but a ComboBox does get empty text.
        Dim field = node.GetAttribute("Field")
        If TypeOf control Is CheckBox Then
            Dim flag As Boolean
            If Boolean.TryParse(field, flag) Then DirectCast(control, CheckBox).Checked = flag
        ElseIf TypeOf control Is NumericUpDown Then
            Dim numeric = DirectCast(control, NumericUpDown)
            Dim number As Decimal
            ' Out-of-range values are clamped: with Maximum 10, a saved 25 loads as 10.
            If Decimal.TryParse(field, NumberStyles.Number, CultureInfo.InvariantCulture, number) Then numeric.Value = Math.Max(numeric.Minimum, Math.Min(numeric.Maximum, number))
        ElseIf TypeOf control Is ComboBox Then
            DirectCast(control, ComboBox).Text = field
        ElseIf TypeOf control Is DataGridView Then
            Dim grid = DirectCast(control, DataGridView)
            For Each attribute As XmlAttribute In node.Attributes
                ' Attributes are matched to rows without regard to case, and unknown attributes
                ' are skipped.
                Dim row = SupportParameterGrid.Row(grid, attribute.Name)
                If row Is Nothing Then Continue For
                Dim values = attribute.Value.Split(";"c)
                ' Only as many values are applied as both sides allow. Five saved values into
                ' three columns drop the last two, and two values into three columns leave column
                ' 3 as it was.
                For index = 0 To Math.Min(values.Length, grid.ColumnCount - 1) - 1
                    Dim number As Double
                    ' "1.5" becomes the Double 1.5, an empty item becomes Nothing, and other text
                    ' such as "abc" stays a string. A whole number such as "3" is also stored as
                    ' the Double 3.0.
                    row.Cells(index + 1).Value = If(Double.TryParse(values(index), NumberStyles.Float, CultureInfo.InvariantCulture, number), CObj(number), If(values(index).Length = 0, Nothing, CObj(values(index))))
                Next
            Next
        End If
    End Sub
End Class

''' <summary>A preview pane that draws a support scene; the mouse wheel zooms, dragging pans.</summary>
Friend NotInheritable Class SupportScenePanel
    Inherits Panel

    Private sceneValue As SupportPreviewScene
    ''' <summary>
    ''' Shown until the first ShowScene, and again after ShowMessage.
    ''' </summary>
    Private messageValue As String = "Нажмите «Расчёт», чтобы построить вид."
    ''' <summary>
    ''' The zoom is kept within 0.1 to 40 by the wheel handler and survives scene changes, as does
    ''' the pan offset.
    ''' </summary>
    Private zoom As Double = 1.0R
    Private offset As PointF
    ''' <summary>
    ''' Holds a value only while the left button is down; MouseMove pans only then.
    ''' </summary>
    Private dragStart As Point?

    Friend Sub New(name As String)
        Me.Name = name
        Dock = DockStyle.Fill
        BackColor = Color.White
        ' Double buffering keeps repeated redraws during a drag or zoom from flickering.
        DoubleBuffered = True
        AddHandler MouseWheel, Sub(sender, e)
                                   ' Each wheel step multiplies or divides by 1.2, so from 1 two
                                   ' steps up give 1.44. The clamp stops the zoom at 0.1 and 40.
                                   zoom = Math.Max(0.1R, Math.Min(40.0R, zoom * If(e.Delta > 0, 1.2R, 1 / 1.2R)))
                                   Invalidate()
                               End Sub
        AddHandler MouseDown, Sub(sender, e)
                                  ' Taking focus on click lets the panel receive wheel events,
                                  ' which go to the focused control.
                                  Focus()
                                  If e.Button = MouseButtons.Left Then dragStart = e.Location
                              End Sub
        AddHandler MouseMove, Sub(sender, e)
                                  If Not dragStart.HasValue Then Return
                                  ' Only the movement since the last event is added, and the start
                                  ' point then moves along. Going from x = 10 to 15 and then to 18
                                  ' adds 5 and then 3.
                                  offset = New PointF(offset.X + e.X - dragStart.Value.X, offset.Y + e.Y - dragStart.Value.Y)
                                  dragStart = e.Location
                                  Invalidate()
                              End Sub
        ' Releasing any button ends the drag.
        AddHandler MouseUp, Sub(sender, e) dragStart = Nothing
    End Sub

    Friend ReadOnly Property Scene As SupportPreviewScene
        Get
            Return sceneValue
        End Get
    End Property

    ''' <summary>
    ''' A scene and a message are never shown together: each call clears the other one.
    ''' </summary>
    Friend Sub ShowScene(scene As SupportPreviewScene)
        sceneValue = scene
        messageValue = Nothing
        Invalidate()
    End Sub

    Friend Sub ShowMessage(text As String)
        sceneValue = Nothing
        messageValue = text
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.Clear(BackColor)
        If sceneValue IsNot Nothing Then
            Try
                ' The drawing gets the client area, zoom and offset. An exception while drawing is
                ' printed in the top-left corner instead of escaping from OnPaint.
                sceneValue.Draw(e.Graphics, ClientRectangle, zoom, offset)
            Catch ex As Exception
                e.Graphics.DrawString(ex.Message, Font, Brushes.Firebrick, 8, 8)
            End Try
        ElseIf Not String.IsNullOrEmpty(messageValue) Then
            ' The message wraps inside an 8-pixel margin. The width and height stay at least 1
            ' even when the panel is very small.
            Dim bounds As New RectangleF(8, 8, Math.Max(1, Width - 16), Math.Max(1, Height - 16))
            e.Graphics.DrawString(messageValue, Font, Brushes.DimGray, bounds)
        End If
    End Sub
End Class
