' Describes one elliptical arc on the sheet as Center + U·cos t + V·sin t, for t running from the
' start angle through a signed sweep. It also carries a stroke thickness, an optional dash pattern
' and phase, an optional id, and an optional stroke value in 0 to &HFFFFFF. The constructor
' validates and copies every input and normalizes the start angle; only then does it compute
' Bounds, an axis-aligned RectangleF widened by half the thickness and rounded outward to Single.
' SemanticallyEquals, IsStructurallyValid and AppendFingerprint read the same stored fields to
' compare, recheck and serialize a curve.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Globalization
Imports System.Linq
Imports System.Text

Namespace DrawingCore
    Public NotInheritable Class SheetCurve
        Private Const TwoPi As Double = 2.0 * Math.PI
        Private Const AngleTolerance As Double = 0.000000000001

        Private ReadOnly dashPatternValue As Double()
        Private _Center As PaperPoint2
        Private _U As PaperPoint2
        Private _V As PaperPoint2
        Private _StartAngleRadians As Double
        Private _SweepAngleRadians As Double
        Private _Thickness As Double
        Private _DashPhaseMm As Double
        Private _DimensionId As String
        Private _StrokeRgb As Integer?
        Private _Bounds As RectangleF

        Public Sub New(center As PaperPoint2,
                       u As PaperPoint2,
                       v As PaperPoint2,
                       startAngleRadians As Double,
                       sweepAngleRadians As Double,
                       thickness As Double,
                       Optional dashPatternMm As IEnumerable(Of Double) = Nothing,
                       Optional dashPhaseMm As Double = 0.0,
                       Optional dimensionId As String = Nothing)
            Me.New(center, u, v, startAngleRadians, sweepAngleRadians, thickness, dashPatternMm, dashPhaseMm, dimensionId, Nothing)
        End Sub

        Public Sub New(center As PaperPoint2,
                       u As PaperPoint2,
                       v As PaperPoint2,
                       startAngleRadians As Double,
                       sweepAngleRadians As Double,
                       thickness As Double,
                       dashPatternMm As IEnumerable(Of Double),
                       dashPhaseMm As Double,
                       dimensionId As String,
                       strokeRgb As Integer?)
            If center Is Nothing Then
                Throw New ArgumentNullException("center")
            End If
            If u Is Nothing Then
                Throw New ArgumentNullException("u")
            End If
            If v Is Nothing Then
                Throw New ArgumentNullException("v")
            End If
            ' Finiteness is checked first because NaN fails every comparison below; a NaN
            ' thickness, for example, would pass thickness <= 0.
            ValidateFinite(startAngleRadians, "startAngleRadians")
            ValidateFinite(sweepAngleRadians, "sweepAngleRadians")
            ValidateFinite(thickness, "thickness")
            ValidateFinite(dashPhaseMm, "dashPhaseMm")
            ' The sweep keeps its sign, so -π/2 runs the parameter backwards from the start. Any
            ' magnitude up to and including 2π is accepted, and exactly 2π makes IsFull true.
            If sweepAngleRadians = 0.0 OrElse Math.Abs(sweepAngleRadians) > TwoPi Then
                Throw New ArgumentException("Угол дуги должен быть ненулевым и не превышать полный оборот.", "sweepAngleRadians")
            End If
            If thickness <= 0.0 Then
                Throw New ArgumentException("Толщина кривой должна быть положительным числом.", "thickness")
            End If
            If strokeRgb.HasValue AndAlso (strokeRgb.Value < 0 OrElse strokeRgb.Value > &HFFFFFF) Then
                Throw New ArgumentOutOfRangeException("strokeRgb")
            End If
            ' U and V must be nonzero and not parallel; otherwise the curve collapses to a segment
            ' or a point. The failure is reported against v.
            If Not HasRankTwo(u, v) Then
                Throw New ArgumentException("Базис кривой должен иметь ранг 2.", "v")
            End If

            ' Nothing becomes an empty pattern. Otherwise entries come in pairs and each must be
            ' finite and positive: {3, 1} is accepted, while {3} or {3, 0} is rejected.
            Dim dashes As Double() = If(dashPatternMm, Enumerable.Empty(Of Double)()).ToArray()
            If dashes.Length Mod 2 <> 0 Then
                Throw New ArgumentException("Штриховой шаблон должен содержать чётное число элементов.", "dashPatternMm")
            End If
            For Each dash As Double In dashes
                If Not Finite(dash) OrElse dash <= 0.0 Then
                    Throw New ArgumentException("Элементы штрихового шаблона должны быть конечными положительными числами.", "dashPatternMm")
                End If
            Next

            ' Fresh PaperPoint2 copies, so the stored points are not the caller's instances.
            _Center = New PaperPoint2(center.X, center.Y)
            _U = New PaperPoint2(u.X, u.Y)
            _V = New PaperPoint2(v.X, v.Y)
            ' Only the start is normalized into [0, 2π): -π/2 is stored as 3π/2, and 2π becomes 0.
            _StartAngleRadians = NormalizeAngle(startAngleRadians)
            _SweepAngleRadians = sweepAngleRadians
            _Thickness = thickness
            dashPatternValue = CType(dashes.Clone(), Double())
            _DashPhaseMm = dashPhaseMm
            _DimensionId = dimensionId
            _StrokeRgb = strokeRgb
            ' Must run last, because CalculateBounds reads Center, U, V, both angles and Thickness
            ' through the properties set just above.
            _Bounds = CalculateBounds()
        End Sub

        Public ReadOnly Property Center As PaperPoint2
            Get
                Return _Center
            End Get
        End Property

        Public ReadOnly Property U As PaperPoint2
            Get
                Return _U
            End Get
        End Property

        Public ReadOnly Property V As PaperPoint2
            Get
                Return _V
            End Get
        End Property

        Public ReadOnly Property StartAngleRadians As Double
            Get
                Return _StartAngleRadians
            End Get
        End Property

        Public ReadOnly Property SweepAngleRadians As Double
            Get
                Return _SweepAngleRadians
            End Get
        End Property

        Public ReadOnly Property Thickness As Double
            Get
                Return _Thickness
            End Get
        End Property

        Public ReadOnly Property DashPhaseMm As Double
            Get
                Return _DashPhaseMm
            End Get
        End Property

        Public ReadOnly Property DimensionId As String
            Get
                Return _DimensionId
            End Get
        End Property

        Public ReadOnly Property StrokeRgb As Integer?
            Get
                Return _StrokeRgb
            End Get
        End Property

        Public ReadOnly Property Bounds As RectangleF
            Get
                Return _Bounds
            End Get
        End Property

        Public ReadOnly Property DashPatternMm As Double()
            Get
                Return CType(dashPatternValue.Clone(), Double())
            End Get
        End Property

        Public ReadOnly Property IsFull As Boolean
            Get
                Return Math.Abs(SweepAngleRadians) = TwoPi
            End Get
        End Property

        ''' <summary>
        ''' Accepts any finite angle, not only those on the arc. The result can still overflow for
        ''' huge U or V, and that overflow is reported against angleRadians.
        ''' </summary>
        Public Function Evaluate(angleRadians As Double) As PaperPoint2
            ValidateFinite(angleRadians, "angleRadians")

            Dim cosine As Double = Math.Cos(angleRadians)
            Dim sine As Double = Math.Sin(angleRadians)
            Dim x As Double = Center.X + U.X * cosine + V.X * sine
            Dim y As Double = Center.Y + U.Y * cosine + V.Y * sine

            If Not Finite(x) OrElse Not Finite(y) Then
                Throw New ArgumentException("Точка кривой должна иметь конечные координаты.", "angleRadians")
            End If

            Return New PaperPoint2(x, y)
        End Function

        ''' <summary>
        ''' Exact field-by-field equality, including the dash pattern and a null-aware comparison of
        ''' StrokeRgb. Bounds is skipped because it is derived from the other fields. Since the
        ''' start is stored normalized, curves built with start 0 and start 2π compare equal.
        ''' </summary>
        Public Function SemanticallyEquals(other As SheetCurve) As Boolean
            Return other IsNot Nothing AndAlso _
                   Center.X = other.Center.X AndAlso _
                   Center.Y = other.Center.Y AndAlso _
                   U.X = other.U.X AndAlso _
                   U.Y = other.U.Y AndAlso _
                   V.X = other.V.X AndAlso _
                   V.Y = other.V.Y AndAlso _
                   StartAngleRadians = other.StartAngleRadians AndAlso _
                   SweepAngleRadians = other.SweepAngleRadians AndAlso _
                   Thickness = other.Thickness AndAlso _
                   DashPhaseMm = other.DashPhaseMm AndAlso _
                   String.Equals(DimensionId, other.DimensionId, StringComparison.Ordinal) AndAlso _
                   StrokeRgb.Equals(other.StrokeRgb) AndAlso _
                   Enumerable.SequenceEqual(dashPatternValue, other.dashPatternValue)
        End Function

        ''' <summary>
        ''' Rechecks the invariants the constructor enforces, including a start in [0, 2π) and
        ''' finite Bounds, and returns False instead of throwing.
        ''' </summary>
        Friend Function IsStructurallyValid() As Boolean
            If Center Is Nothing OrElse _
               U Is Nothing OrElse _
               V Is Nothing OrElse _
               Not Finite(Center.X) OrElse _
               Not Finite(Center.Y) OrElse _
               Not Finite(U.X) OrElse _
               Not Finite(U.Y) OrElse _
               Not Finite(V.X) OrElse _
               Not Finite(V.Y) OrElse _
               Not Finite(StartAngleRadians) OrElse _
               StartAngleRadians < 0.0 OrElse _
               StartAngleRadians >= TwoPi OrElse _
               Not Finite(SweepAngleRadians) OrElse _
               SweepAngleRadians = 0.0 OrElse _
               Math.Abs(SweepAngleRadians) > TwoPi OrElse _
               Not Finite(Thickness) OrElse _
               Thickness <= 0.0 OrElse _
               StrokeRgb.HasValue AndAlso (StrokeRgb.Value < 0 OrElse StrokeRgb.Value > &HFFFFFF) OrElse _
               Not Finite(DashPhaseMm) OrElse _
               Not Finite(Bounds.Left) OrElse _
               Not Finite(Bounds.Top) OrElse _
               Not Finite(Bounds.Right) OrElse _
               Not Finite(Bounds.Bottom) Then
                Return False
            End If

            If Not HasRankTwo(U, V) OrElse dashPatternValue.Length Mod 2 <> 0 Then
                Return False
            End If

            Return dashPatternValue.All(Function(value) Finite(value) AndAlso value > 0.0)
        End Function

        ''' <summary>
        ''' Writes one newline-terminated, pipe-separated record: index, centre, U, V, start, sweep,
        ''' IsFull, thickness, phase, dash count and dashes. The count prefix marks where the dash
        ''' list ends, so patterns of different lengths cannot produce the same text.
        ''' </summary>
        Friend Sub AppendFingerprint(builder As StringBuilder, index As Integer)
            If builder Is Nothing Then
                Throw New ArgumentNullException("builder")
            End If

            builder.Append("c|").
                    Append(index.ToString(CultureInfo.InvariantCulture)).
                    Append("|").
                    Append(Number(Center.X)).
                    Append("|").
                    Append(Number(Center.Y)).
                    Append("|").
                    Append(Number(U.X)).
                    Append("|").
                    Append(Number(U.Y)).
                    Append("|").
                    Append(Number(V.X)).
                    Append("|").
                    Append(Number(V.Y)).
                    Append("|").
                    Append(Number(StartAngleRadians)).
                    Append("|").
                    Append(Number(SweepAngleRadians)).
                    Append("|").
                    Append(IsFull.ToString()).
                    Append("|").
                    Append(Number(Thickness)).
                    Append("|").
                    Append(Number(DashPhaseMm)).
                    Append("|").
                    Append(dashPatternValue.Length.ToString(CultureInfo.InvariantCulture))

            For Each dash As Double In dashPatternValue
                builder.Append("|").Append(Number(dash))
            Next

            ' The id is written as its length followed by its text, so a pipe inside an id does
            ' not shift the fields. A null id is written as -1, which no length can be.
            builder.Append("|id|")
            If DimensionId Is Nothing Then
                builder.Append("-1|")
            Else
                builder.Append(DimensionId.Length.ToString(CultureInfo.InvariantCulture)).
                        Append("|").
                        Append(DimensionId)
            End If
            ' X6 always gives six upper-case hex digits because the value is limited to 0 through
            ' &HFFFFFF; 255 becomes 0000FF. The rgb segment is omitted when there is no value.
            If StrokeRgb.HasValue Then
                builder.Append("|rgb|").
                        Append(StrokeRgb.Value.ToString("X6", CultureInfo.InvariantCulture))
            End If
            builder.AppendLine()
        End Sub

        ''' <summary>
        ''' Candidates are the two arc ends plus, for x and for y, the parameters where -U·sin t +
        ''' V·cos t is zero: atan2(V, U) and that angle plus π, kept only if they lie on the arc.
        ''' Example: centre (0,0), U (10,0), V (0,10), start 0, sweep π/2 and thickness 0.5 give
        ''' candidates 0 and π/2. These yield points (10,0) and about (0,10), and a box from about
        ''' -0.25 to 10.25 on both axes before rounding.
        ''' </summary>
        Private Function CalculateBounds() As RectangleF
            Dim angles As New List(Of Double)() From {StartAngleRadians,
                                                      StartAngleRadians + SweepAngleRadians}
            AddExtremumAngles(angles, Math.Atan2(V.X, U.X))
            AddExtremumAngles(angles, Math.Atan2(V.Y, U.Y))

            Dim minX As Double = Double.PositiveInfinity
            Dim minY As Double = Double.PositiveInfinity
            Dim maxX As Double = Double.NegativeInfinity
            Dim maxY As Double = Double.NegativeInfinity
            For Each angle As Double In angles
                Dim point As PaperPoint2 = Evaluate(angle)
                minX = Math.Min(minX, point.X)
                minY = Math.Min(minY, point.Y)
                maxX = Math.Max(maxX, point.X)
                maxY = Math.Max(maxY, point.Y)
            Next

            Dim radius As Double = Thickness * 0.5
            Dim left As Double = minX - radius
            Dim top As Double = minY - radius
            Dim right As Double = maxX + radius
            Dim bottom As Double = maxY + radius
            ValidateRectangle(left, top, right, bottom)

            ' Each side is rounded away from the box interior when narrowed to Single, and the
            ' width and height are rounded up, so the float rectangle covers the double one. The
            ' check below throws if Single arithmetic in Right or Bottom still falls short.
            Dim floatLeft As Single = RoundOutward(left, False)
            Dim floatTop As Single = RoundOutward(top, False)
            Dim floatRight As Single = RoundOutward(right, True)
            Dim floatBottom As Single = RoundOutward(bottom, True)
            Dim floatWidth As Single = RoundOutward(CDbl(floatRight) - CDbl(floatLeft), True)
            Dim floatHeight As Single = RoundOutward(CDbl(floatBottom) - CDbl(floatTop), True)
            Dim result As New RectangleF(floatLeft, floatTop, floatWidth, floatHeight)
            If Not Finite(result.X) OrElse Not Finite(result.Y) OrElse
               Not Finite(result.Width) OrElse Not Finite(result.Height) OrElse
               Not Finite(result.Right) OrElse Not Finite(result.Bottom) OrElse
               result.Left > left OrElse result.Top > top OrElse
               result.Right < right OrElse result.Bottom < bottom Then
                Throw New ArgumentException("Границы кривой не представимы конечным RectangleF.")
            End If
            Return result
        End Function

        ''' <summary>
        ''' Adds a critical angle and its opposite, both normalized, when they lie on the arc; a
        ''' full curve takes both.
        ''' </summary>
        Private Sub AddExtremumAngles(angles As ICollection(Of Double), first As Double)
            Dim firstAngle As Double = NormalizeAngle(first)
            If IsFull OrElse ContainsAngle(firstAngle) Then
                angles.Add(firstAngle)
            End If

            Dim second As Double = NormalizeAngle(firstAngle + Math.PI)
            If IsFull OrElse ContainsAngle(second) Then
                angles.Add(second)
            End If
        End Sub

        ''' <summary>
        ''' Measures how far the angle lies from the start in the sweep's direction and accepts it
        ''' up to |sweep| plus a tiny tolerance. Example: start 0.5, sweep -1 and angle 6.0 give
        ''' offset 0.5 - 6.0 + 2π ≈ 0.78, which is within 1.
        ''' </summary>
        Private Function ContainsAngle(angle As Double) As Boolean
            If IsFull Then
                Return True
            End If

            Dim offset As Double
            If SweepAngleRadians > 0.0 Then
                offset = NormalizeAngle(angle - StartAngleRadians)
            Else
                offset = NormalizeAngle(StartAngleRadians - angle)
            End If
            Return offset <= Math.Abs(SweepAngleRadians) + AngleTolerance
        End Function

        ''' <summary>
        ''' Maps any finite value into [0, 2π). Mod keeps the sign of the dividend, so negative
        ''' results get 2π added. A tiny negative remainder can round up to exactly 2π, and negative
        ''' zero compares equal to 0, so both come back as 0.
        ''' </summary>
        Private Shared Function NormalizeAngle(value As Double) As Double
            ValidateFinite(value, "value")

            Dim result As Double = value Mod TwoPi
            If result < 0.0 Then
                result += TwoPi
            End If
            If result = 0.0 OrElse result = TwoPi Then
                Return 0.0
            End If
            Return result
        End Function

        ''' <summary>
        ''' Checks that each edge, the width and the height fit in Single before any narrowing, so
        ''' the conversions in RoundOutward stay within Single range.
        ''' </summary>
        Private Shared Sub ValidateRectangle(left As Double,
                                             top As Double,
                                             right As Double,
                                             bottom As Double)
            If Not Finite(left) OrElse Not Finite(top) OrElse
               Not Finite(right) OrElse Not Finite(bottom) OrElse
               left < Single.MinValue OrElse top < Single.MinValue OrElse
               right > Single.MaxValue OrElse bottom > Single.MaxValue Then
                Throw New ArgumentException("Границы кривой не представимы конечным RectangleF.")
            End If

            Dim width As Double = right - left
            Dim height As Double = bottom - top
            If Not Finite(width) OrElse Not Finite(height) OrElse
               width < 0.0 OrElse height < 0.0 OrElse
               width > Single.MaxValue OrElse height > Single.MaxValue Then
                Throw New ArgumentException("Размер кривой не представим конечным RectangleF.")
            End If
        End Sub

        Private Shared Sub ValidateFinite(value As Double, parameterName As String)
            If Not Finite(value) Then
                Throw New ArgumentException("Значение должно быть конечным числом.", parameterName)
            End If
        End Sub

        ''' <summary>
        ''' Tests that U and V are linearly independent. Each vector is first divided by its largest
        ''' absolute component, so the determinant neither underflows nor overflows. For U (1E-200,
        ''' 0) and V (0, 1E-200), the raw determinant underflows to 0 but the scaled one is 1. Any
        ''' nonzero result passes, with no tolerance for nearly parallel vectors.
        ''' </summary>
        Private Shared Function HasRankTwo(first As PaperPoint2, second As PaperPoint2) As Boolean
            If first Is Nothing OrElse second Is Nothing OrElse
               Not Finite(first.X) OrElse Not Finite(first.Y) OrElse
               Not Finite(second.X) OrElse Not Finite(second.Y) Then
                Return False
            End If

            Dim firstScale As Double = Math.Max(Math.Abs(first.X), Math.Abs(first.Y))
            Dim secondScale As Double = Math.Max(Math.Abs(second.X), Math.Abs(second.Y))
            If firstScale = 0.0 OrElse secondScale = 0.0 Then
                Return False
            End If

            Dim determinant As Double = first.X / firstScale * (second.Y / secondScale) -
                                        first.Y / firstScale * (second.X / secondScale)
            Return Finite(determinant) AndAlso determinant <> 0.0
        End Function

        ''' <summary>
        ''' Narrows to Single and, if rounding to nearest moved the value inward, steps one Single
        ''' outward. Example: 0.1 becomes 0.100000001490116 as Single, which is above 0.1, so for a
        ''' left or top edge it steps down to 0.0999999940395355. Stepping past Single.MaxValue
        ''' yields infinity, which the final check rejects.
        ''' </summary>
        Private Shared Function RoundOutward(value As Double, towardPositive As Boolean) As Single
            If Not Finite(value) OrElse
               value < Single.MinValue OrElse
               value > Single.MaxValue Then
                Throw New ArgumentException("Границы кривой не представимы конечным RectangleF.")
            End If

            Dim result As Single = CSng(value)
            If towardPositive Then
                If result < value Then
                    result = AdjacentSingle(result, True)
                End If
            ElseIf result > value Then
                result = AdjacentSingle(result, False)
            End If

            If Not Finite(result) Then
                Throw New ArgumentException("Границы кривой не представимы конечным RectangleF.")
            End If
            Return result
        End Function

        ''' <summary>
        ''' Moves one representable Single by stepping the raw bit pattern. For positive values +1
        ''' moves away from zero; for negative values -1 moves toward zero, and comparing the sign
        ''' with the direction picks between them. Zero of either sign steps to ±Single.Epsilon.
        ''' Example: -1.0 toward positive gives -0.99999994.
        ''' </summary>
        Private Shared Function AdjacentSingle(value As Single, towardPositive As Boolean) As Single
            If value = 0.0F Then
                Return If(towardPositive, Single.Epsilon, -Single.Epsilon)
            End If

            Dim bits As Integer = BitConverter.ToInt32(BitConverter.GetBytes(value), 0)
            If ((value > 0.0F) = towardPositive) Then
                bits += 1
            Else
                bits -= 1
            End If
            Return BitConverter.ToSingle(BitConverter.GetBytes(bits), 0)
        End Function

        Private Shared Function Finite(value As Double) As Boolean
            Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
        End Function

        Private Shared Function Finite(value As Single) As Boolean
            Return Not Single.IsNaN(value) AndAlso Not Single.IsInfinity(value)
        End Function

        ''' <summary>
        ''' Negative zero compares equal to zero, so it is replaced by positive zero before
        ''' round-trip formatting, keeping the sign of zero out of the fingerprint.
        ''' </summary>
        Private Shared Function Number(value As Double) As String
            If value = 0.0 Then
                value = 0.0
            End If
            Return value.ToString("R", CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace
