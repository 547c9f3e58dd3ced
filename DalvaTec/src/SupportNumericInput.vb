' Reads and checks numeric dimension values typed into DataGridView rows, where each row's Tag
' names a parameter. TryParseFinite is the base step: it accepts text with a point or comma
' decimal separator, or a boxed number, and rejects NaN and infinity. TryReadOptional turns a
' failed parse into an ArgumentException, and ValidateDimension adds sign rules for each tag on
' top of that. ValidateGrid checks every value column of a whole grid, taking the rack mode from
' the owning form; ValidateCell and ParseCell serve per-cell editing events.
Imports System.Windows.Forms

Friend NotInheritable Class SupportNumericInput
    ''' <summary>
    ''' The private constructor means the class is never instantiated; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Shared Function IsBlank(rawValue As Object) As Boolean
        ' Only Nothing or a whitespace-only string counts as blank, so a boxed zero is a value,
        ' not a gap.
        Return rawValue Is Nothing OrElse (TypeOf rawValue Is String AndAlso String.IsNullOrWhiteSpace(DirectCast(rawValue, String)))
    End Function

    Friend Shared Function TryParseFinite(rawValue As Object, ByRef value As Double) As Boolean
        ' The output is reset first so that every False result leaves value at 0.
        value = 0R
        If IsBlank(rawValue) Then Return False

        Dim parsed As Double
        If TypeOf rawValue Is String Then
            ' Commas become points before invariant parsing, so "1,5" and "1.5" both give 1.5, and
            ' "2e3" gives 2000 because Float allows exponents. Thousands separators fail:
            ' "1,000.5" becomes "1.000.5" and is rejected.
            If Not Double.TryParse(DirectCast(rawValue, String).Trim().Replace(","c, "."c), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, parsed) Then Return False
        Else
            ' Boxed numeric types are converted directly; Boolean, Char, DateTime and other
            ' non-numeric objects fall to Case Else and fail.
            Select Case Type.GetTypeCode(rawValue.GetType())
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.UInt16, TypeCode.Int16, TypeCode.UInt32, TypeCode.Int32,
                     TypeCode.UInt64, TypeCode.Int64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    parsed = Convert.ToDouble(rawValue, Globalization.CultureInfo.InvariantCulture)
                Case Else
                    Return False
            End Select
        End If

        ' Text such as "NaN" matches the invariant culture's symbols and parses, and a Single or
        ' Double may already hold infinity, so only finite results get through.
        If Double.IsNaN(parsed) OrElse Double.IsInfinity(parsed) Then Return False
        value = parsed
        Return True
    End Function

    ''' <summary>
    ''' There are three outcomes: blank gives False, a finite number gives True, and anything else
    ''' throws with tag as the parameter name.
    ''' </summary>
    Friend Shared Function TryReadOptional(rawValue As Object, tag As String, ByRef value As Double) As Boolean
        value = 0R
        If IsBlank(rawValue) Then Return False
        If Not TryParseFinite(rawValue, value) Then Throw New ArgumentException("Параметр «" & tag & "»: введите конечное число (десятичный разделитель — точка или запятая).", tag)
        Return True
    End Function

    ''' <summary>
    ''' This is the list of tags that cell editing treats as numeric. Pile tags that appear only in
    ''' ValidateDimension are checked by the grid-wide path, through PilePillar, and never by
    ''' ValidateCell or ParseCell.
    ''' </summary>
    Friend Shared Function IsNumericTag(tag As String) As Boolean
        Select Case tag
            Case "offsetX", "offsetY", "innerAxisSetback", "heightDrain", "sharedTopElevation",
                 "bridge_rigel_height", "bridge_rigel_width", "axisOffset", "minElevationBeams",
                 "outletLeftBeam", "outletRightBeam", "bridge_rigel_face_height", "heightRightConsole",
                 "bridge_rigel_bevel_rack_left", "bridge_rigel_bevel_rack_right", "offsetLeftRack",
                 "offsetRightRack", "bridge_nozzle_height", "firstHeight", "bridge_nozzle_width",
                 "bridge_nozzle_cabwidth", "heightLeftConsole", "lenghtLeftConsole", "lenghtRightConsole",
                 "bridge_grillage_height", "bridge_grillage_width", "bridge_grillage_laying", "offsetCenter",
                 "offsetEgeRack", "bridge_preparation_width", "offsetLenghtTop", "offsetLenghtBottom",
                 "bridge_lefthand_length", "bridge_righthand_length", "bridge_lefthand_width", "bridge_righthand_width",
                 "bridge_lefthand_height", "bridge_righthand_height", "bridge_lefthand_lk", "bridge_righthand_lk",
                 "bridge_lefthand_h1", "bridge_righthand_h1", "bridge_lefthand_h2", "bridge_righthand_h2",
                 "heightBottomNozzle", "bridge_lefthand_caplength", "bridge_righthand_caplength", "widthCornice",
                 "DeltaElevationSurface", "bridge_postcardleft_length", "bridge_postcardright_length",
                 "bridge_postcardleft_thickness", "bridge_postcardright_thickness", "bridge_postcardleft_lengthb",
                 "bridge_postcardright_lengthb", "bridge_postcardleft_heightс", "bridge_postcardright_heightс",
                 "bridge_postcardleft_heightn", "bridge_postcardright_heightn", "bridge_cabwall_width",
                 "offsetProjectSurface", "bridge_cabwall_height", "leftHeight", "rightHeight",
                 "heightTopPl", "fullLenghtPl", "lenghtPl", "widthPl", "widthUPl", "heightUPl", "heightPl",
                 "bridge_racks_diam", "bridge_trapracks_thickness", "bridge_racks_height", "topSeal",
                 "bridge_trapracks_wheightnozzle", "bridge_trapracks_wheightgrillage", "offsetAxisTopX",
                 "offsetAxisTopY", "lenght", "width", "deltaHeightBeam", "deltaHeight", "topWidthU", "bottomWidthU"
                Return True
            Case Else
                Return False
        End Select
    End Function

    Friend Shared Sub ValidateGrid(grid As DataGridView)
        ' Both mode flags are read from the hosting form at call time, so they reflect the current
        ' checkbox and rack state.
        ValidateGridForMode(grid, ResolveFixedRackHeight(grid), ResolveCustomRack(grid))
    End Sub

    Private Shared Function ResolveCustomRack(grid As DataGridView) As Boolean
        ' FindForm gives Nothing when the grid is not on a form; both TryCasts then fail and the
        ' result is False.
        Dim owner = grid.FindForm()
        Dim middle = TryCast(owner, FormCreateMiddlePillars)
        If middle IsNot Nothing Then Return middle.UsesCustomRackGeometry(grid)
        Dim last = TryCast(owner, FormCreateLastPillars)
        If last IsNot Nothing Then Return last.UsesCustomRackGeometry(grid)
        Return False
    End Function

    Private Shared Function ResolveFixedRackHeight(grid As DataGridView) As Boolean
        Dim owner = grid.FindForm()
        If owner Is Nothing Then Return False
        ' The search goes recursively through nested containers, and only the first match counts;
        ' it must be a checked CheckBox.
        Dim controls = owner.Controls.Find("ChB_fixedHeightRack", True)
        Return controls.Length > 0 AndAlso TypeOf controls(0) Is CheckBox AndAlso DirectCast(controls(0), CheckBox).Checked
    End Function

    Friend Shared Sub ValidateGridForMode(grid As DataGridView, Optional fixedRackHeight As Boolean = False, Optional customRack As Boolean = False, Optional elementKind As String = Nothing)
        ' Without an explicit kind, the grid's Name is used, and that decides the offsetLeftRack
        ' and offsetRightRack rule below.
        If String.IsNullOrEmpty(elementKind) Then elementKind = grid.Name
        For Each row As DataGridViewRow In grid.Rows
            Dim tag = Convert.ToString(row.Tag)
            ' numberRow and numberColl are excluded even when the pile check reports them as
            ' numeric.
            Dim numericProperty = PilePillar.IsNumericPilePropertyTag(tag) AndAlso tag <> "numberRow" AndAlso tag <> "numberColl"
            If IsNumericTag(tag) OrElse numericProperty Then
                ' Column 0 is never validated. Read-only cells are passed as automatic, which
                ' relaxes the positive rule.
                For columnIndex = 1 To grid.ColumnCount - 1
                    Dim cell = row.Cells(columnIndex)
                    ' The first bad cell throws and ends the whole check; later cells are not
                    ' examined.
                    ValidateDimension(cell.Value, tag, elementKind, fixedRackHeight, customRack, cell.ReadOnly)
                Next
            End If
        Next
    End Sub

    Private Shared Sub ValidateDimension(rawValue As Object, tag As String, elementKind As String, fixedRackHeight As Boolean, customRack As Boolean, automaticCell As Boolean)
        ' Both flags start False, so an unlisted tag is only checked for being a finite number.
        Dim strictlyPositive As Boolean
        Dim nonNegative As Boolean
        Select Case tag
            Case "bridge_rigel_height", "bridge_rigel_width", "bridge_nozzle_height", "firstHeight",
                 "bridge_nozzle_width", "bridge_nozzle_cabwidth", "bridge_grillage_height", "bridge_grillage_width",
                 "bridge_preparation_width", "bridge_cabwall_width", "bridge_lefthand_width", "bridge_righthand_width",
                 "bridge_lefthand_length", "bridge_righthand_length", "bridge_postcardleft_thickness",
                 "bridge_postcardright_thickness", "bridge_piles_length", "bridge_piles_diam",
                 "bridge_piles_width_m", "bridge_piles_direction", "width"
                strictlyPositive = True
            Case "bridge_racks_diam", "bridge_trapracks_thickness", "bridge_trapracks_wheightnozzle",
                 "bridge_trapracks_wheightgrillage"
                ' With custom rack geometry these sizes may be zero but never negative.
                strictlyPositive = Not customRack
                nonNegative = True
            Case "bridge_racks_height"
                ' A rack height must be above zero only when the fixed-height checkbox is ticked;
                ' otherwise zero is accepted.
                strictlyPositive = fixedRackHeight
                nonNegative = True
            Case "bridge_lefthand_height", "bridge_righthand_height", "heightDrain", "innerAxisSetback",
                 "minElevationBeams", "topSeal", "bridge_rigel_bevel_rack_left", "bridge_rigel_bevel_rack_right",
                 "lenghtLeftConsole", "lenghtRightConsole", "lenght", "bridge_cabwall_height", "leftHeight", "rightHeight",
                 "offsetProjectSurface", "heightTopPl", "fullLenghtPl", "lenghtPl", "widthPl", "widthUPl", "heightUPl",
                 "heightPl", "bridge_lefthand_lk", "bridge_righthand_lk", "bridge_lefthand_h1", "bridge_righthand_h1",
                 "bridge_lefthand_h2", "bridge_righthand_h2", "heightBottomNozzle", "bridge_lefthand_caplength",
                 "bridge_righthand_caplength", "widthCornice", "bridge_postcardleft_length",
                 "bridge_postcardright_length", "bridge_postcardleft_lengthb", "bridge_postcardright_lengthb",
                 "bridge_postcardleft_heightс", "bridge_postcardright_heightс", "bridge_postcardleft_heightn",
                 "bridge_postcardright_heightn", "bridge_piles_height", "bridge_piles_ushir_down",
                 "bridge_piles_ushir_diam", "bridge_piles_ushir_downtoushir"
                nonNegative = True
            Case "offsetLeftRack", "offsetRightRack"
                ' The sign rule applies only when the element kind contains "Grillage" in any
                ' letter case; other kinds allow negative offsets.
                nonNegative = elementKind.IndexOf("Grillage", StringComparison.OrdinalIgnoreCase) >= 0
        End Select
        ' A strictly positive size is also non-negative. For a read-only, automatically filled
        ' cell it drops to non-negative, so a computed 0 passes but -1 still fails.
        If strictlyPositive Then
            nonNegative = True
            If automaticCell Then strictlyPositive = False
        End If
        ' An empty entry passes unless the tag demands a positive size.
        If IsBlank(rawValue) Then
            If strictlyPositive Then Throw New ArgumentException("Параметр «" & tag & "»: требуется положительный размер.", tag)
            Return
        End If
        Dim value As Double
        ' The Boolean result is ignored because blanks were already handled; a non-numeric entry
        ' throws from inside the call.
        TryReadOptional(rawValue, tag, value)
        ' For example, "width" = 0 in an editable cell fails with the greater-than-zero message,
        ' while "topSeal" = -2 fails with the not-negative message.
        If (strictlyPositive AndAlso value <= 0R) OrElse (nonNegative AndAlso value < 0R) Then
            Throw New ArgumentException("Параметр «" & tag & "»: " & If(strictlyPositive, "размер должен быть больше нуля.", "значение не может быть отрицательным."), tag)
        End If
    End Sub

    Friend Shared Sub ValidateCell(grid As DataGridView, e As DataGridViewCellValidatingEventArgs)
        ' Negative indices and the first column are ignored.
        If e.RowIndex < 0 OrElse e.ColumnIndex < 1 Then Return
        Dim cell = grid.Rows(e.RowIndex).Cells(e.ColumnIndex)
        ' Only editable text cells whose row tag is on the numeric list are checked here.
        If cell.ReadOnly OrElse Not TypeOf cell Is DataGridViewTextBoxCell OrElse Not IsNumericTag(Convert.ToString(grid.Rows(e.RowIndex).Tag)) Then Return
        Try
            ' FormattedValue is the text as typed. automaticCell is False because read-only cells
            ' were already skipped.
            ValidateDimension(e.FormattedValue, Convert.ToString(grid.Rows(e.RowIndex).Tag), grid.Name, ResolveFixedRackHeight(grid), ResolveCustomRack(grid), False)
            ' Clears the error left by an earlier failed attempt once the value is accepted.
            cell.ErrorText = String.Empty
        Catch ex As ArgumentException
            ' Cancelling keeps the user in the cell until the entry is corrected, and ErrorText
            ' shows the reason.
            e.Cancel = True
            cell.ErrorText = ex.Message
        End Try
    End Sub

    Friend Shared Sub ParseCell(grid As DataGridView, e As DataGridViewCellParsingEventArgs)
        If e.RowIndex < 0 OrElse e.ColumnIndex < 1 Then Return
        Dim cell = grid.Rows(e.RowIndex).Cells(e.ColumnIndex)
        If cell.ReadOnly OrElse Not TypeOf cell Is DataGridViewTextBoxCell OrElse Not IsNumericTag(Convert.ToString(grid.Rows(e.RowIndex).Tag)) Then Return
        Dim value As Double
        ' Text that cannot be parsed is left to the grid's own parsing, and ValidateCell reports
        ' it.
        If Not TryParseFinite(e.Value, value) Then Return
        ' The value is stored as a Double, so "2,5" becomes 2.5 whatever the thread culture is;
        ' ParsingApplied stops the grid from parsing it again.
        e.Value = value
        e.ParsingApplied = True
    End Sub
End Class
