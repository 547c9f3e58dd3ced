''' <summary>
''' Вычисляет профильные отметки красной поверхности дорожных фрагментов моста.
''' </summary>
Public NotInheritable Class BridgeConeRoadElevation
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Adds a per-mille cross-slope to the centre elevation: negative offsets use the negative-side
    ''' gradient, zero and positive offsets use the positive-side gradient. Example: centerZ 100,
    ''' offset −3.5 and gradient 20 give 100 − 0.07 = 99.93, and verticalOffset 0.1 then gives
    ''' 100.03.
    ''' </summary>
    Public Shared Function CalculateRedProfileElevation(
        centerZ As Double,
        signedOffset As Double,
        negativeGradientPermille As Double,
        positiveGradientPermille As Double,
        verticalOffset As Double) As Double
        RequireFinite(centerZ, NameOf(centerZ))
        RequireFinite(signedOffset, NameOf(signedOffset))
        RequireFinite(negativeGradientPermille, NameOf(negativeGradientPermille))
        RequireFinite(positiveGradientPermille, NameOf(positiveGradientPermille))
        RequireFinite(verticalOffset, NameOf(verticalOffset))

        Dim gradient As Double = If(signedOffset < 0.0, negativeGradientPermille, positiveGradientPermille)
        Dim result As Double = centerZ + signedOffset * gradient / 1000.0 + verticalOffset
        ' Checked again because finite inputs can still overflow to infinity.
        RequireFinite(result, NameOf(result))
        Return result
    End Function

    Private Shared Sub RequireFinite(value As Double, parameterName As String)
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
            Throw New ArgumentOutOfRangeException(parameterName)
        End If
    End Sub

End Class
