' Edits a layout of separate slabs along a landing of known length in a modal WinForms dialog. The
' working layout is held in the draft list and shown in a grid whose rows are tagged with each
' piece's Id. Every editing action first captures the grid back into a fresh list through
' TryCaptureGridDraft, changes that list, assigns it to draft and rebuilds the grid with
' RefreshGrid, selecting the affected row. A null draft means no slab layout at all: Create makes
' one full-length piece, and Reset returns to null. Apply hands the captured list, or null, to the
' caller-supplied validate function and closes with OK only when it returns True.
Imports System.Globalization

Friend NotInheritable Partial Class BridgeConeStairLandingMaterialPiecesDialog

    Private Const Prefix As String = "BridgeConeStairLandingPieces"
    ''' <summary>
    ''' Cap on the length of a piece made by AddPiece; the piece is shorter when less free landing
    ''' remains.
    ''' </summary>
    Private Const DefaultPieceLength As Double = 0.745R
    ''' <summary>
    ''' Gap left between the furthest existing piece end and a piece appended by AddPiece.
    ''' </summary>
    Private Const DefaultJointWidth As Double = 0.01R
    ''' <summary>
    ''' Free or remaining lengths at or below this count as no room in AddPiece and SplitPiece.
    ''' </summary>
    Private Const Tolerance As Double = 0.00000001R

    Private ReadOnly modernStyle As New BridgeModernDialogStyle()
    Private ReadOnly landingLengthValue As Double
    Private ReadOnly landingMarkValue As String
    ''' <summary>
    ''' Runs on Apply with the captured list or Nothing. A False result or an exception keeps the
    ''' dialog open and shows a message.
    ''' </summary>
    Private ReadOnly validateValue As Func(Of List(Of BridgeConeStairDesignedLandingMaterialPieceParameters), Boolean)
    ''' <summary>
    ''' Nothing means no slab layout. Otherwise the grid rows mirror its non-null items by Id, and
    ''' each action replaces it with a newly captured list instead of editing items in place.
    ''' </summary>
    Private draft As List(Of BridgeConeStairDesignedLandingMaterialPieceParameters)

    ''' <summary>
    ''' Rejects a non-positive, NaN or infinite landing length and a missing validator; landingMark
    ''' may be Nothing and becomes the mark of created pieces. The pieces are copied before the grid
    ''' is built, since RefreshGrid reads draft and needs the columns that InitializeDialog adds.
    ''' </summary>
    Friend Sub New(landingLength As Double,
                   landingMark As String,
                   pieces As IEnumerable(Of BridgeConeStairDesignedLandingMaterialPieceParameters),
                   validate As Func(Of List(Of BridgeConeStairDesignedLandingMaterialPieceParameters), Boolean))
        If Not IsFinite(landingLength) OrElse landingLength <= 0R Then
            Throw New ArgumentOutOfRangeException(NameOf(landingLength))
        End If
        If validate Is Nothing Then
            Throw New ArgumentNullException(NameOf(validate))
        End If
        landingLengthValue = landingLength
        landingMarkValue = landingMark
        validateValue = validate
        draft = ClonePieces(pieces)
        InitializeDialog()
        RefreshGrid(Nothing)
    End Sub

    ''' <summary>
    ''' Builds the columns, wires the handlers and lays out the controls; it must run before any
    ''' RefreshGrid call.
    ''' </summary>
    Private Sub InitializeDialog()
        Text = "Плиты площадки"
        modernStyle.ConfigureForm(Me, New Size(960, 640), New Size(760, 520))
        modernStyle.ConfigureGrid(piecesGrid, False)
        piecesGrid.AutoGenerateColumns = False
        piecesGrid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        piecesGrid.Columns.Clear()
        ' Column order Mark, StartOffset, Length, Interval must match the order of values
        ' RefreshGrid passes to Rows.Add, and the other methods look these names up as strings.
        piecesGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "Mark",
            .HeaderText = "Марка",
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
            .MinimumWidth = 150
        })
        piecesGrid.Columns.Add(NumericColumn("StartOffset", "Начало, м"))
        piecesGrid.Columns.Add(NumericColumn("Length", "Длина, м"))
        ' Interval is derived and read-only; RefreshGrid and UpdateIntervalCell rewrite it from
        ' the start and length.
        piecesGrid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "Interval",
            .HeaderText = "Интервал, м",
            .Width = 190,
            .ReadOnly = True
        })

        Dim buttons = New Button() {createButton, addButton, splitButton, deleteButton, resetButton, cancelEditButton}
        For Each button In buttons
            modernStyle.ConfigureButton(button, False)
        Next
        modernStyle.ConfigureButton(applyButton, True)
        AddHandler createButton.Click, AddressOf CreateFullPiece
        AddHandler addButton.Click, AddressOf AddPiece
        AddHandler splitButton.Click, AddressOf SplitPiece
        AddHandler deleteButton.Click, AddressOf DeletePiece
        AddHandler resetButton.Click, AddressOf ResetToLegacy
        AddHandler applyButton.Click, AddressOf ApplyDraft
        AddHandler piecesGrid.EditingControlShowing, AddressOf GridEditingControlShowing
        AddHandler piecesGrid.CellEndEdit, AddressOf GridCellEndEdit
        ' Cancel closes without calling the validator, so the caller gets DialogResult.Cancel.
        AddHandler cancelEditButton.Click, Sub()
                                              DialogResult = DialogResult.Cancel
                                              Close()
                                          End Sub

        Dim actions = New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .WrapContents = True,
            .Margin = Padding.Empty
        }
        actions.Controls.Add(createButton)
        actions.Controls.Add(addButton)
        actions.Controls.Add(deleteButton)
        actions.Controls.Add(resetButton)

        ' Split inputs sit in one row: caption, first-length box, caption, joint box, split
        ' button. The two text columns share spare width evenly.
        Dim splitRow = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .AutoSize = True,
            .ColumnCount = 5,
            .Margin = New Padding(0, 6, 0, 6)
        }
        splitRow.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        splitRow.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        splitRow.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        splitRow.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        splitRow.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        firstLengthText.Dock = DockStyle.Fill
        jointWidthText.Dock = DockStyle.Fill
        splitRow.Controls.Add(Caption("Длина первой части, м"), 0, 0)
        splitRow.Controls.Add(firstLengthText, 1, 0)
        splitRow.Controls.Add(Caption("Ширина шва, м"), 2, 0)
        splitRow.Controls.Add(jointWidthText, 3, 0)
        splitRow.Controls.Add(splitButton, 4, 0)

        Dim card = modernStyle.CreateCard(12)
        Dim content = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 4
        }
        content.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        content.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        ' Only the grid row stretches; the action bar, split row and error label keep their
        ' natural height.
        content.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        content.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        content.Controls.Add(actions, 0, 0)
        content.Controls.Add(splitRow, 0, 1)
        content.Controls.Add(piecesGrid, 0, 2)
        content.Controls.Add(errorLabel, 0, 3)
        card.Controls.Add(content)

        ' RightToLeft flow puts the first added control, cancel, at the far right, with apply to
        ' its left.
        Dim footer = New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .BackColor = BridgeModernDialogStyle.CardColor,
            .FlowDirection = FlowDirection.RightToLeft,
            .Padding = New Padding(20, 16, 20, 12),
            .Margin = Padding.Empty
        }
        footer.Controls.Add(cancelEditButton)
        footer.Controls.Add(applyButton)
        ' Enter triggers ApplyDraft and Escape triggers the cancel handler.
        AcceptButton = applyButton
        CancelButton = cancelEditButton
        Controls.Add(modernStyle.CreateRoot(modernStyle.CreateHeader(
            "Плиты площадки",
            "Задайте отдельные плиты; промежутки между ними остаются монтажными швами."), card, footer))
    End Sub

    ''' <summary>
    ''' The display format rounds to three decimals; GridEditingControlShowing restores full
    ''' precision once a cell is edited.
    ''' </summary>
    Private Shared Function NumericColumn(name As String, captionValue As String) As DataGridViewTextBoxColumn
        Return New DataGridViewTextBoxColumn() With {
            .Name = name,
            .HeaderText = captionValue,
            .Width = 115,
            .DefaultCellStyle = New DataGridViewCellStyle() With {.Format = "0.###"}
        }
    End Function

    Private Shared Function Caption(textValue As String) As Label
        Return New Label() With {
            .Text = textValue,
            .AutoSize = True,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Margin = New Padding(3, 7, 6, 3)
        }
    End Function

    ''' <summary>
    ''' Rebuilds all rows from draft, skipping null items, and tags each row with its piece Id so
    ''' that capture and selection can find the piece. The row matching selectedId becomes current,
    ''' falling back to the first row when selectedId is Nothing or absent. Any shown error is
    ''' cleared, so callers show errors only after refreshing.
    ''' </summary>
    Private Sub RefreshGrid(selectedId As String)
        piecesGrid.Rows.Clear()
        If draft IsNot Nothing Then
            For Each piece In draft
                If piece Is Nothing Then
                    Continue For
                End If
                Dim endOffset = piece.StartOffset + piece.Length
                ' For example, start 1.31 and length 0.435 show as 1.31–1.745 in Interval.
                Dim rowIndex = piecesGrid.Rows.Add(
                    piece.Mark,
                    piece.StartOffset,
                    piece.Length,
                    piece.StartOffset.ToString("0.###", CultureInfo.InvariantCulture) & "–" & endOffset.ToString("0.###", CultureInfo.InvariantCulture))
                piecesGrid.Rows(rowIndex).Tag = piece.Id
            Next
        End If

        If piecesGrid.Rows.Count > 0 Then
            Dim selectedIndex = 0
            If selectedId IsNot Nothing Then
                For i = 0 To piecesGrid.Rows.Count - 1
                    If String.Equals(TryCast(piecesGrid.Rows(i).Tag, String), selectedId, StringComparison.Ordinal) Then
                        selectedIndex = i
                        Exit For
                    End If
                Next
            End If
            piecesGrid.CurrentCell = piecesGrid.Rows(selectedIndex).Cells(0)
            piecesGrid.Rows(selectedIndex).Selected = True
        End If

        createButton.Enabled = draft Is Nothing
        addButton.Enabled = draft IsNot Nothing
        ' Split and delete need a current row whose Tag matches a piece in draft.
        splitButton.Enabled = SelectedPieceIndex() >= 0
        deleteButton.Enabled = SelectedPieceIndex() >= 0
        errorLabel.Text = String.Empty
    End Sub

    ''' <summary>
    ''' Works only when there is no layout. It replaces Nothing with one piece covering the whole
    ''' landing from offset 0, carrying the landing mark.
    ''' </summary>
    Private Sub CreateFullPiece(sender As Object, e As EventArgs)
        If draft IsNot Nothing Then
            Return
        End If
        draft = New List(Of BridgeConeStairDesignedLandingMaterialPieceParameters) From {
            New BridgeConeStairDesignedLandingMaterialPieceParameters() With {
                .Id = NewId(),
                .StartOffset = 0R,
                .Length = landingLengthValue,
                .Mark = landingMarkValue
            }
        }
        RefreshGrid(draft(0).Id)
    End Sub

    ''' <summary>
    ''' Appends a piece after the furthest end among current grid values plus DefaultJointWidth,
    ''' limited to the remaining landing. Example: a 3.0 landing with pieces ending at most at 1.5
    ''' gives start 1.51, free 1.49 and length 0.745. If the furthest end were 2.69, the free 0.3
    ''' would become the length.
    ''' </summary>
    Private Sub AddPiece(sender As Object, e As EventArgs)
        If draft Is Nothing Then
            ShowError("Сначала создайте раскладку плит площадки.")
            Return
        End If
        Dim capturedDraft As List(Of BridgeConeStairDesignedLandingMaterialPieceParameters) = Nothing
        ' Capturing first keeps unsaved cell edits and bases the new start on them.
        If Not TryCaptureGridDraft(capturedDraft) Then
            Return
        End If
        Dim occupiedEnd = 0R
        ' An empty layout starts the new piece at offset 0 with no joint.
        If capturedDraft.Count > 0 Then
            occupiedEnd = capturedDraft.Max(Function(item) item.StartOffset + item.Length) + DefaultJointWidth
        End If
        Dim freeLength = landingLengthValue - occupiedEnd
        If Not IsFinite(occupiedEnd) OrElse Not IsFinite(freeLength) OrElse freeLength <= Tolerance Then
            ShowError("На площадке не осталось места для новой плиты.")
            Return
        End If
        Dim pieceLength = Math.Min(DefaultPieceLength, freeLength)
        ' Rejects a positive length too small to change the start in floating point, which would
        ' give an end equal to the start.
        If occupiedEnd + pieceLength <= occupiedEnd Then
            ShowError("Размер новой плиты не представим численно.")
            Return
        End If
        Dim piece = New BridgeConeStairDesignedLandingMaterialPieceParameters() With {
            .Id = NewId(),
            .StartOffset = occupiedEnd,
            .Length = pieceLength,
            .Mark = landingMarkValue
        }
        capturedDraft.Add(piece)
        draft = capturedDraft
        RefreshGrid(piece.Id)
    End Sub

    ''' <summary>
    ''' Splits the current piece in two. The first part keeps the source Id, start and mark with the
    ''' typed length; the second starts after the typed joint and takes the rest. Example: start
    ''' 1.0, length 0.745, first 0.3 and joint 0.01 give a second piece of 0.435 starting at 1.31.
    ''' </summary>
    Private Sub SplitPiece(sender As Object, e As EventArgs)
        Dim pieceId = SelectedPieceId()
        If pieceId Is Nothing OrElse draft Is Nothing Then
            ShowError("Выберите плиту для разделения.")
            Return
        End If
        Dim capturedDraft As List(Of BridgeConeStairDesignedLandingMaterialPieceParameters) = Nothing
        If Not TryCaptureGridDraft(capturedDraft) Then
            Return
        End If

        ' The piece is looked up by Id in the captured list, since grid values may have changed
        ' since draft was last set.
        Dim index = capturedDraft.FindIndex(Function(item) String.Equals(item.Id, pieceId, StringComparison.Ordinal))
        If index < 0 Then
            ShowError("Выберите плиту для разделения.")
            Return
        End If

        Dim firstLength As Double
        Dim jointWidth As Double
        If Not TryParseNumber(firstLengthText.Text, firstLength) OrElse firstLength <= 0R Then
            ShowError("Длина первой части должна быть положительным числом.")
            Return
        End If
        If Not TryParseNumber(jointWidthText.Text, jointWidth) OrElse jointWidth < 0R Then
            ShowError("Ширина шва должна быть неотрицательным числом.")
            Return
        End If

        Dim source = capturedDraft(index)

        Dim secondLength As Double
        ' Decimal arithmetic keeps 0.745 − 0.3 − 0.01 at exactly 0.435; plain doubles are used
        ' only when a value falls outside Decimal range.
        If Not TrySubtractDecimal(source.Length, firstLength, jointWidth, secondLength) Then
            secondLength = source.Length - (firstLength + jointWidth)
        End If
        Dim secondStart = source.StartOffset + firstLength + jointWidth
        ' A first length plus joint at or above the source length leaves no second part. The start
        ' checks catch sums lost to rounding.
        If Not IsFinite(secondLength) OrElse Not IsFinite(secondStart) OrElse
           secondLength <= Tolerance OrElse secondStart <= source.StartOffset OrElse
           secondStart + secondLength <= secondStart Then
            ShowError("Заданные размеры не оставляют положительной второй части.")
            Return
        End If

        Dim first = New BridgeConeStairDesignedLandingMaterialPieceParameters() With {
            .Id = source.Id,
            .StartOffset = source.StartOffset,
            .Length = firstLength,
            .Mark = source.Mark
        }
        Dim second = New BridgeConeStairDesignedLandingMaterialPieceParameters() With {
            .Id = NewId(),
            .StartOffset = secondStart,
            .Length = secondLength,
            .Mark = source.Mark
        }
        ' The second piece goes right after the first so the pair stays adjacent in the grid, and
        ' it becomes the selected row.
        capturedDraft(index) = first
        capturedDraft.Insert(index + 1, second)
        draft = capturedDraft
        RefreshGrid(second.Id)
    End Sub

    ''' <summary>
    ''' Removes the current piece from a fresh capture, and selection falls back to the first
    ''' remaining row. Deleting the last piece leaves an empty but non-null layout, which differs
    ''' from no layout.
    ''' </summary>
    Private Sub DeletePiece(sender As Object, e As EventArgs)
        Dim pieceId = SelectedPieceId()
        If pieceId Is Nothing OrElse draft Is Nothing Then
            ShowError("Выберите плиту для удаления.")
            Return
        End If
        Dim capturedDraft As List(Of BridgeConeStairDesignedLandingMaterialPieceParameters) = Nothing
        If Not TryCaptureGridDraft(capturedDraft) Then
            Return
        End If
        Dim index = capturedDraft.FindIndex(
            Function(item) String.Equals(item.Id, pieceId, StringComparison.Ordinal))
        If index < 0 Then
            ShowError("Выберите плиту для удаления.")
            Return
        End If
        capturedDraft.RemoveAt(index)
        draft = capturedDraft
        RefreshGrid(Nothing)
    End Sub

    ''' <summary>
    ''' Switches to no layout. The capture result is discarded; the capture runs only so that a grid
    ''' that cannot be committed or read stops the reset and leaves its error visible.
    ''' </summary>
    Private Sub ResetToLegacy(sender As Object, e As EventArgs)
        If draft IsNot Nothing Then
            Dim capturedDraft As List(Of BridgeConeStairDesignedLandingMaterialPieceParameters) = Nothing
            If Not TryCaptureGridDraft(capturedDraft) Then
                Return
            End If
        End If
        draft = Nothing
        RefreshGrid(Nothing)
    End Sub

    ''' <summary>
    ''' With no layout the validator receives Nothing. Otherwise it gets the captured list rather
    ''' than draft, so pending edits count. A validator exception is shown by its message instead of
    ''' escaping the click handler.
    ''' </summary>
    Private Sub ApplyDraft(sender As Object, e As EventArgs)
        Try
            Dim finalDraft As List(Of BridgeConeStairDesignedLandingMaterialPieceParameters) = Nothing
            If draft IsNot Nothing Then
                If Not TryCaptureGridDraft(finalDraft) Then
                    Return
                End If
            End If
            If Not validateValue.Invoke(finalDraft) Then
                ShowError("Проверка раскладки плит площадки не пройдена.")
                Return
            End If
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            ShowError(If(String.IsNullOrWhiteSpace(ex.Message), "Не удалось проверить раскладку плит площадки.", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' For the two numeric columns, this puts the round-trip form in the editor in place of the
    ''' three-decimal display text. Editing 0.7456 therefore starts from 0.7456 rather than 0.746,
    ''' and an untouched cell keeps its value.
    ''' </summary>
    Private Sub GridEditingControlShowing(sender As Object, e As DataGridViewEditingControlShowingEventArgs)
        If piecesGrid.CurrentCell Is Nothing Then
            Return
        End If
        Dim columnName = piecesGrid.CurrentCell.OwningColumn.Name
        If Not String.Equals(columnName, "StartOffset", StringComparison.Ordinal) AndAlso
           Not String.Equals(columnName, "Length", StringComparison.Ordinal) Then
            Return
        End If

        Dim textControl = TryCast(e.Control, TextBox)
        If textControl Is Nothing OrElse Not TypeOf piecesGrid.CurrentCell.Value Is Double Then
            Return
        End If

        textControl.Text = CDbl(piecesGrid.CurrentCell.Value).ToString("R", CultureInfo.InvariantCulture)
        textControl.SelectAll()
    End Sub

    ''' <summary>
    ''' Converts typed numeric text back to a Double so the cell formats like the others.
    ''' Unparseable text stays as typed and later makes TryCaptureGridDraft fail. The interval is
    ''' refreshed after every edit.
    ''' </summary>
    Private Sub GridCellEndEdit(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 OrElse e.RowIndex >= piecesGrid.Rows.Count Then
            Return
        End If
        Dim row = piecesGrid.Rows(e.RowIndex)
        Dim columnName = piecesGrid.Columns(e.ColumnIndex).Name
        If String.Equals(columnName, "StartOffset", StringComparison.Ordinal) OrElse
           String.Equals(columnName, "Length", StringComparison.Ordinal) Then
            Dim number As Double
            If TryReadCellNumber(row.Cells(e.ColumnIndex).Value, number) Then
                row.Cells(e.ColumnIndex).Value = number
            End If
        End If
        UpdateIntervalCell(row)
    End Sub

    ''' <summary>
    ''' Leaves Interval empty when either value is unreadable, the length is not positive or is lost
    ''' to rounding, or the end is not finite.
    ''' </summary>
    Private Sub UpdateIntervalCell(row As DataGridViewRow)
        Dim startOffset As Double
        Dim length As Double
        If Not TryReadCellNumber(row.Cells("StartOffset").Value, startOffset) OrElse
           Not TryReadCellNumber(row.Cells("Length").Value, length) OrElse
           startOffset + length <= startOffset OrElse
           Not IsFinite(startOffset + length) Then
            row.Cells("Interval").Value = String.Empty
            Return
        End If
        row.Cells("Interval").Value = startOffset.ToString("0.###", CultureInfo.InvariantCulture) &
                                      "–" & (startOffset + length).ToString("0.###", CultureInfo.InvariantCulture)
    End Sub

    ''' <summary>
    ''' Commits any open cell edit, then turns every row into a new piece, checking that its Tag Id
    ''' exists in draft and that start and length read as finite numbers. It returns True with
    ''' Nothing when there is no layout. On failure it shows the error and leaves result unchanged.
    ''' Null items in draft are dropped, since they had no rows.
    ''' </summary>
    Private Function TryCaptureGridDraft(ByRef result As List(Of BridgeConeStairDesignedLandingMaterialPieceParameters)) As Boolean
        If draft Is Nothing Then
            result = Nothing
            Return True
        End If
        If Not piecesGrid.EndEdit() Then
            ShowError("Не удалось завершить редактирование ячейки.")
            Return False
        End If
        Dim captured = New List(Of BridgeConeStairDesignedLandingMaterialPieceParameters)(piecesGrid.Rows.Count)
        For Each row As DataGridViewRow In piecesGrid.Rows
            Dim id = TryCast(row.Tag, String)
            If String.IsNullOrEmpty(id) OrElse Not draft.Any(Function(item) item IsNot Nothing AndAlso
                                                                     String.Equals(item.Id, id, StringComparison.Ordinal)) Then
                ShowError("Не удалось сопоставить строку с плитой площадки.")
                Return False
            End If
            Dim startOffset As Double
            If Not TryReadCellNumber(row.Cells("StartOffset").Value, startOffset) Then
                ShowError("Начало плиты должно быть конечным числом.")
                Return False
            End If
            Dim length As Double
            If Not TryReadCellNumber(row.Cells("Length").Value, length) Then
                ShowError("Длина плиты должна быть конечным числом.")
                Return False
            End If
            Dim mark As String = Nothing
            ' A cell with no value gives a Nothing mark.
            If row.Cells("Mark").Value IsNot Nothing Then
                mark = Convert.ToString(row.Cells("Mark").Value, CultureInfo.CurrentCulture)
            End If
            captured.Add(New BridgeConeStairDesignedLandingMaterialPieceParameters() With {
                .Id = id,
                .StartOffset = startOffset,
                .Length = length,
                .Mark = mark
            })
        Next
        result = captured
        Return True
    End Function

    Private Function SelectedPieceId() As String
        Return If(piecesGrid.CurrentRow Is Nothing, Nothing, TryCast(piecesGrid.CurrentRow.Tag, String))
    End Function

    ''' <summary>
    ''' Returns an index in draft, not in the grid, and -1 when no row is current or its Id is not
    ''' in draft. The two indices differ when draft holds nulls.
    ''' </summary>
    Private Function SelectedPieceIndex() As Integer
        If piecesGrid.CurrentRow Is Nothing OrElse piecesGrid.CurrentRow.Tag Is Nothing OrElse draft Is Nothing Then
            Return -1
        End If
        Dim pieceId = TryCast(piecesGrid.CurrentRow.Tag, String)
        Return draft.FindIndex(Function(item) item IsNot Nothing AndAlso String.Equals(item.Id, pieceId, StringComparison.Ordinal))
    End Function

    Private Sub ShowError(message As String)
        errorLabel.Text = message
    End Sub

    ''' <summary>
    ''' Tries the current culture, then the invariant culture, then invariant with commas turned
    ''' into dots, and accepts only finite results. So "0,5" and "0.5" both read as 0.5 whether the
    ''' current culture uses a comma or a dot. Nothing or blank text fails.
    ''' </summary>
    Private Shared Function TryParseNumber(text As String, ByRef result As Double) As Boolean
        Dim normalized = If(text, String.Empty).Trim()
        Return (Double.TryParse(normalized, NumberStyles.Float, CultureInfo.CurrentCulture, result) AndAlso IsFinite(result)) OrElse
               (Double.TryParse(normalized, NumberStyles.Float, CultureInfo.InvariantCulture, result) AndAlso IsFinite(result)) OrElse
               (Double.TryParse(normalized.Replace(","c, "."c), NumberStyles.Float, CultureInfo.InvariantCulture, result) AndAlso IsFinite(result))
    End Function

    ''' <summary>
    ''' A Double value passes through if it is finite. Anything else, including a text cell, is
    ''' parsed as text, and a null value becomes empty text and fails.
    ''' </summary>
    Private Shared Function TryReadCellNumber(value As Object, ByRef result As Double) As Boolean
        If TypeOf value Is Double Then
            result = CDbl(value)
            Return IsFinite(result)
        End If
        Return TryParseNumber(Convert.ToString(value, CultureInfo.CurrentCulture), result)
    End Function

    ''' <summary>
    ''' Computes value − first − second in Decimal. It returns False when an input is outside
    ''' Decimal range, NaN or infinite, since CDec rejects these with OverflowException.
    ''' </summary>
    Private Shared Function TrySubtractDecimal(value As Double,
                                              first As Double,
                                              second As Double,
                                              ByRef result As Double) As Boolean
        Try
            result = Convert.ToDouble(Decimal.Subtract(Decimal.Subtract(CDec(value), CDec(first)), CDec(second)))
            Return IsFinite(result)
        Catch ex As OverflowException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies each piece into a new object so grid edits never change the caller's instances. A
    ''' Nothing source gives no layout, and null items are kept as Nothing.
    ''' </summary>
    Private Shared Function ClonePieces(source As IEnumerable(Of BridgeConeStairDesignedLandingMaterialPieceParameters)) _
        As List(Of BridgeConeStairDesignedLandingMaterialPieceParameters)
        If source Is Nothing Then
            Return Nothing
        End If
        Dim result = New List(Of BridgeConeStairDesignedLandingMaterialPieceParameters)()
        For Each item In source
            If item Is Nothing Then
                result.Add(Nothing)
            Else
                result.Add(New BridgeConeStairDesignedLandingMaterialPieceParameters() With {
                    .Id = item.Id,
                    .StartOffset = item.StartOffset,
                    .Length = item.Length,
                    .Mark = item.Mark
                })
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Fresh Ids keep rows and pieces distinct for the ordinal Id matching used throughout.
    ''' </summary>
    Private Shared Function NewId() As String
        Return Guid.NewGuid().ToString()
    End Function

    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function
End Class
