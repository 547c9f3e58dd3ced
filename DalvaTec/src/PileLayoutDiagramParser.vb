' Turns a pile layout description for one axis into pile positions in metres, measured from the
' axis start. Single mode yields one position from a millimetre offset. Interval mode reads a
' "+"-separated diagram: a leading margin, one or more intervals (plain or "N*size"/"N×size"),
' then a trailing margin. Parse validates every term and counts positions against a cap before
' accumulating distances into positions and the total span.
Imports System.Globalization
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text.RegularExpressions

''' <summary>
''' Выполняет детерминированный разбор диаметрических схем свай по осям.
''' </summary>
Public NotInheritable Class PileLayoutDiagramParser
    Private Sub New()
    End Sub

    Private Const MillimetresPerMetre As Double = 1000.0
    ''' <summary>
    ''' Keeping the position count within this cap also lets the later Integer conversions of that
    ''' count succeed.
    ''' </summary>
    Private Const MaximumPositionCount As Long = 10000
    ''' <summary>
    ''' Accepts an optional minus sign, digits and at most one dot, including forms like "5." and
    ''' ".5"; exponents, which NumberStyles.Float would accept, are rejected here.
    ''' </summary>
    Private Shared ReadOnly DecimalPattern As New Regex("^-?(?:[0-9]+(?:\.[0-9]*)?|\.[0-9]+)$", RegexOptions.CultureInvariant)

    Public Shared Function Parse(axis As PileLayoutAxisDefinition) As PileLayoutAxisPattern
        If axis Is Nothing Then Throw New ArgumentNullException(NameOf(axis))

        ' Single mode reports no required span; an offset of 250 mm gives one position of 0.25 m.
        If axis.Mode = PileLayoutAxisMode.Single Then
            If Not IsFinite(axis.SingleOffsetMm) OrElse axis.SingleOffsetMm < 0.0 Then
                Throw New InvalidOperationException("Смещение одиночной сваи должно быть конечным неотрицательным числом.")
            End If

            Return New PileLayoutAxisPattern With {
                .PositionsM = New Double() {axis.SingleOffsetMm / MillimetresPerMetre},
                .RequiredSpanM = Nothing
            }
        End If

        If axis.Mode <> PileLayoutAxisMode.Intervals Then
            Throw New InvalidOperationException("Неизвестный режим разметки свай по оси.")
        End If

        Dim terms As String() = RemoveWhitespace(If(axis.DiagramMm, String.Empty)).Split("+"c)
        ' Fewer than three terms, such as "500+500", would leave no interval between the two
        ' margins.
        If terms.Length < 3 Then
            Throw New InvalidOperationException("Схема интервалов должна содержать два краевых отступа и хотя бы один интервал.")
        End If

        Dim firstMarginMm As Double = ParseDistance(terms(0), allowZero:=True, allowRepeat:=False)
        Dim lastMarginMm As Double = ParseDistance(terms(terms.Length - 1), allowZero:=True, allowRepeat:=False)
        Dim intervals As New List(Of IntervalTerm)()
        ' Starts at 1 for the position placed at the first margin; each interval repetition adds
        ' one more.
        Dim positionCount As Long = 1

        ' Пользовательский "+" означает разделитель; число "+3" здесь запрещено.
        For termIndex As Integer = 1 To terms.Length - 2
            Dim repeatCount As Integer = 1
            Dim distanceMm As Double
            ParseInterval(terms(termIndex), repeatCount, distanceMm)
            positionCount = positionCount + repeatCount
            ' The cap is checked while terms are read, before any position is built, so an
            ' oversized repeat fails without allocating the list.
            If positionCount > MaximumPositionCount Then
                Throw New InvalidOperationException("Схема по одной оси не может содержать более 10000 позиций.")
            End If

            intervals.Add(New IntervalTerm() With {
                .RepeatCount = repeatCount,
                .DistanceMm = distanceMm
            })
        Next

        Dim positions As New List(Of Double)(CInt(positionCount))
        positions.Add(firstMarginMm / MillimetresPerMetre)
        ' Example: "500+3*1200+300+500" gives positions 0.5, 1.7, 2.9, 4.1 and 4.4 m, and
        ' RequiredSpanM is 4.9 m; the trailing 500 mm margin adds to the span but creates no
        ' position.
        Dim currentDistanceMm As Double = firstMarginMm

        For Each intervalTerm As IntervalTerm In intervals
            For repeatIndex As Integer = 1 To intervalTerm.RepeatCount
                currentDistanceMm = currentDistanceMm + intervalTerm.DistanceMm
                ' Each step is checked because a sum of finite values can still overflow to
                ' infinity.
                If Not IsFinite(currentDistanceMm) Then
                    Throw New InvalidOperationException("Суммарный размер схемы свай должен быть конечным числом.")
                End If

                positions.Add(currentDistanceMm / MillimetresPerMetre)
            Next
        Next

        Dim totalSpanMm As Double = currentDistanceMm + lastMarginMm
        If Not IsFinite(totalSpanMm) Then
            Throw New InvalidOperationException("Суммарный размер схемы свай должен быть конечным числом.")
        End If

        Return New PileLayoutAxisPattern With {
            .PositionsM = positions.ToArray(),
            .RequiredSpanM = totalSpanMm / MillimetresPerMetre
        }
    End Function

    Private Shared Sub ParseInterval(
        value As String,
        ByRef repeatCount As Integer,
        ByRef distanceMm As Double
    )
        ' Whitespace is stripped and "×" is mapped to "*" so both signs split alike; "2*3*4" gives
        ' three parts and is rejected below.
        Dim parts As String() = RemoveWhitespace(If(value, String.Empty)).Replace("×"c, "*"c).Split("*"c)
        If parts.Length = 1 Then
            distanceMm = ParseDistance(parts(0), allowZero:=False, allowRepeat:=True)
            Return
        End If

        If parts.Length <> 2 OrElse parts(0).Length = 0 OrElse parts(1).Length = 0 Then
            Throw New InvalidOperationException("Повтор интервала должен иметь вид N*размер.")
        End If

        Dim parsedRepeatCount As Long
        ' NumberStyles.None admits digits only, so a sign or dot in the count fails; values above
        ' the cap are refused before the narrowing CInt.
        If Not Long.TryParse(parts(0), NumberStyles.None, CultureInfo.InvariantCulture, parsedRepeatCount) OrElse
            parsedRepeatCount <= 0 OrElse parsedRepeatCount > MaximumPositionCount Then
            Throw New InvalidOperationException("Число повторов интервала должно быть положительным целым числом.")
        End If

        repeatCount = CInt(parsedRepeatCount)
        distanceMm = ParseDistance(parts(1), allowZero:=False, allowRepeat:=True)
    End Sub

    Private Shared Function ParseDistance(
        value As String,
        allowZero As Boolean,
        allowRepeat As Boolean
    ) As Double
        Dim normalizedValue As String = RemoveWhitespace(If(value, String.Empty))
        ' Margins pass allowRepeat False, so a margin such as "2*500" is refused here; intervals
        ' arrive with the "*" already split off.
        If normalizedValue.Length = 0 OrElse Not allowRepeat AndAlso (normalizedValue.Contains("*") OrElse normalizedValue.Contains("×")) Then
            Throw New InvalidOperationException("Размер в схеме свай задан неверно.")
        End If

        ' A comma is read as the decimal separator, so "1,5" and "1.5" both give 1.5 mm.
        normalizedValue = normalizedValue.Replace(","c, "."c)
        If Not DecimalPattern.IsMatch(normalizedValue) Then
            Throw New InvalidOperationException("Формат числового размера в схеме свай задан неверно.")
        End If

        Dim parsedValue As Double
        ' Margins allow zero and intervals do not; negative values fail in both cases even though
        ' the pattern admits a minus sign.
        If Not Double.TryParse(normalizedValue, NumberStyles.Float, CultureInfo.InvariantCulture, parsedValue) OrElse
            Not IsFinite(parsedValue) OrElse parsedValue < 0.0 OrElse Not allowZero AndAlso parsedValue = 0.0 Then
            Throw New InvalidOperationException("Размер в схеме свай должен быть конечным положительным числом.")
        End If

        Return parsedValue
    End Function

    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    Private Shared Function RemoveWhitespace(value As String) As String
        ' Removes every Unicode whitespace character, including inside numbers, so "1 200" reads
        ' as 1200.
        Return New String(value.Where(Function(character) Not Char.IsWhiteSpace(character)).ToArray())
    End Function

    ''' <summary>
    ''' Holds one validated interval between the counting pass and the position-building pass.
    ''' </summary>
    Private Class IntervalTerm
        Public RepeatCount As Integer
        Public DistanceMm As Double
    End Class
End Class
