' Evaluates a cap's extension curves as second-order jets (point, first and second derivative)
' built from its two finished end points. The constructor precomputes the end-to-end chord divided
' by planLength and by transverseSpan, and every later evaluation reuses these two vectors.
' EvaluateExtension chooses by role: Front interpolates linearly across the span between the ends.
' Left and Right take a scalar jet from the matching arc and lay it along the chord line from the
' left or right end. Every non-finite or out-of-range input or result raises InvalidDataException.
Imports System.IO

Friend NotInheritable Class BridgeConeStandardActualCapReference

    ''' <summary>
    ''' Chord divided by planLength; scalar arc values are multiplied by it, so a value equal to
    ''' planLength moves a point by one full chord from its origin.
    ''' </summary>
    Private ReadOnly direction As BridgeConeDesignPoint
    ''' <summary>
    ''' Chord divided by transverseSpan, the constant derivative of the front line per unit of chart
    ''' parameter: a chord of (10,0,0) over a span of 10 gives (1,0,0).
    ''' </summary>
    Private ReadOnly frontDerivative As BridgeConeDesignPoint
    Private ReadOnly transverseSpan As Double

    Friend Sub New(finishedLeft As BridgeConeDesignPoint,
                   finishedRight As BridgeConeDesignPoint,
                   planLength As Double,
                   transverseSpan As Double,
                   leftArc As BridgeConeStandardFinishedB0Arc,
                   rightArc As BridgeConeStandardFinishedB0Arc)
        _FinishedLeft = finishedLeft
        _FinishedRight = finishedRight
        _PlanLength = planLength
        _LeftArc = leftArc
        _RightArc = rightArc
        Me.transverseSpan = transverseSpan
        direction = New BridgeConeDesignPoint((finishedRight.X - finishedLeft.X) / planLength,
                                              (finishedRight.Y - finishedLeft.Y) / planLength,
                                              (finishedRight.Z - finishedLeft.Z) / planLength)
        frontDerivative = New BridgeConeDesignPoint((finishedRight.X - finishedLeft.X) / transverseSpan,
                                                    (finishedRight.Y - finishedLeft.Y) / transverseSpan,
                                                    (finishedRight.Z - finishedLeft.Z) / transverseSpan)
    End Sub

    Friend ReadOnly Property FinishedLeft As BridgeConeDesignPoint

    Friend ReadOnly Property FinishedRight As BridgeConeDesignPoint

    Friend ReadOnly Property PlanLength As Double

    Friend ReadOnly Property LeftArc As BridgeConeStandardFinishedB0Arc

    Friend ReadOnly Property RightArc As BridgeConeStandardFinishedB0Arc

    ''' <summary>
    ''' Sums the counts reported by both arcs.
    ''' </summary>
    Friend ReadOnly Property CachedNodeCount As Integer
        Get
            Return LeftArc.CachedNodeCount + RightArc.CachedNodeCount
        End Get
    End Property

    Friend Function EvaluateExtension(role As BridgeConeDesignSectionRole, chartParameter As Double) As BridgeConeStandardCurveJet2
        ' Checked before dispatch, so the Front branch also receives only finite parameters.
        RequireFinite(chartParameter, "Параметр продолжения фактической насадки")

        Dim value As Double
        Dim d1 As Double
        Dim d2 As Double
        ' Defaults to the left end; only the Right case moves it to the right end.
        Dim origin As BridgeConeDesignPoint = FinishedLeft

        Select Case role
            Case BridgeConeDesignSectionRole.Front
                Return EvaluateFront(chartParameter)
            Case BridgeConeDesignSectionRole.Left
                Dim leftJet As BridgeConeStandardArcLengthJet2 = LeftArc.Evaluate(chartParameter)
                ' The left jet is negated so that a positive arc value moves away from the right
                ' end: with ends (0,0,0) and (10,0,0) and planLength 10, an arc value of 2 gives
                ' -2 and the point (-2,0,0), while the Right case with value 2 gives (12,0,0).
                value = -leftJet.Value
                d1 = -leftJet.D1
                d2 = -leftJet.D2
            Case BridgeConeDesignSectionRole.Right
                Dim rightJet As BridgeConeStandardArcLengthJet2 = RightArc.Evaluate(chartParameter)
                origin = FinishedRight
                value = rightJet.Value
                d1 = rightJet.D1
                d2 = rightJet.D2
            Case Else
                Throw New InvalidDataException("Роль продолжения фактической насадки недопустима.")
        End Select

        RequireFinite(value, "Координата продолжения фактической насадки")
        RequireFinite(d1, "Первая производная продолжения фактической насадки")
        RequireFinite(d2, "Вторая производная продолжения фактической насадки")

        Dim point As BridgeConeDesignPoint
        ' A value of exactly zero returns the stored end point itself, avoiding any rounding from
        ' the multiply-add.
        If value = 0.0 Then
            point = origin
        Else
            point = SafePoint(origin.X + direction.X * value,
                              origin.Y + direction.Y * value,
                              origin.Z + direction.Z * value,
                              "Продолжение фактической насадки")
        End If

        ' The point is linear in the scalar value, so each scalar derivative times the direction
        ' gives the curve derivative (chain rule).
        Dim firstDerivative As BridgeConeDesignPoint =
            SafePoint(direction.X * d1, direction.Y * d1, direction.Z * d1, "Первая производная продолжения фактической насадки")
        Dim secondDerivative As BridgeConeDesignPoint =
            SafePoint(direction.X * d2, direction.Y * d2, direction.Z * d2, "Вторая производная продолжения фактической насадки")

        Return New BridgeConeStandardCurveJet2(point, firstDerivative, secondDerivative)
    End Function

    ''' <summary>
    ''' Front chart parameter runs from -halfSpan at the left end to +halfSpan at the right end,
    ''' centred on the midpoint; values outside this range are rejected.
    ''' </summary>
    Private Function EvaluateFront(chartParameter As Double) As BridgeConeStandardCurveJet2
        Dim halfSpan As Double = transverseSpan * 0.5
        If chartParameter < -halfSpan OrElse chartParameter > halfSpan Then
            Throw New InvalidDataException("Параметр фронтального продолжения выходит за ширину насадки.")
        End If

        Dim point As BridgeConeDesignPoint
        ' The exact end values return the stored points, so both ends match without rounding.
        If chartParameter = -halfSpan Then
            point = FinishedLeft
        ElseIf chartParameter = halfSpan Then
            point = FinishedRight
        Else
            ' Maps -halfSpan to 0 and +halfSpan to 1; with a span of 10, a parameter of 2.5 gives
            ' 0.75.
            Dim fraction As Double = chartParameter / transverseSpan + 0.5
            RequireFinite(fraction, "Доля фронтального продолжения фактической насадки")
            point = SafePoint(FinishedLeft.X + (FinishedRight.X - FinishedLeft.X) * fraction,
                              FinishedLeft.Y + (FinishedRight.Y - FinishedLeft.Y) * fraction,
                              FinishedLeft.Z + (FinishedRight.Z - FinishedLeft.Z) * fraction,
                              "Фронтальное продолжение фактической насадки")
        End If

        ' The front line is straight, so the first derivative is constant and the second is zero.
        Return New BridgeConeStandardCurveJet2(point, frontDerivative, New BridgeConeDesignPoint(0.0, 0.0, 0.0))
    End Function

    ''' <summary>
    ''' Checks each coordinate for finiteness, then rejects any coordinate whose magnitude exceeds
    ''' the fixed bound; the caption names the failing quantity in the message.
    ''' </summary>
    Private Shared Function SafePoint(x As Double, y As Double, z As Double, caption As String) As BridgeConeDesignPoint
        RequireFinite(x, caption & " X")
        RequireFinite(y, caption & " Y")
        RequireFinite(z, caption & " Z")
        If Math.Abs(x) > 5.6177910464447366E+306 OrElse
           Math.Abs(y) > 5.6177910464447366E+306 OrElse
           Math.Abs(z) > 5.6177910464447366E+306 Then
            Throw New InvalidDataException(caption & " выходит за безопасный диапазон координат.")
        End If
        Return New BridgeConeDesignPoint(x, y, z)
    End Function

    Private Shared Sub RequireFinite(value As Double, caption As String)
        ' NaN and both infinities are rejected.
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
            Throw New InvalidDataException(caption & " содержит недопустимое число.")
        End If
    End Sub

End Class
