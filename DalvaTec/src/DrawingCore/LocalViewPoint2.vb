Option Strict On
Option Explicit On

Namespace DrawingCore

    ''' <summary>
    ''' Точка проекционного вида в его локальных двумерных координатах U и V.
    ''' </summary>
    Friend NotInheritable Class LocalViewPoint2

        ''' <summary>
        ''' Создаёт проверенную локальную двумерную точку вида чертежа.
        ''' </summary>
        ''' <param name="u">Координата U в плоскости локального вида.</param>
        ''' <param name="v">Координата V в плоскости локального вида.</param>
        Friend Sub New(ByVal u As Double, ByVal v As Double)
            ' Both coordinates are checked at construction and the properties are read-only, so
            ' every instance holds a finite U and V.
            If Not Finite(u) Then Throw New ArgumentException("Координата U должна быть конечной.", NameOf(u))
            If Not Finite(v) Then Throw New ArgumentException("Координата V должна быть конечной.", NameOf(v))
            _U = u
            _V = v
        End Sub

        Friend ReadOnly Property U As Double
        Friend ReadOnly Property V As Double

        ''' <summary>
        ''' NaN and both infinities fail this test.
        ''' </summary>
        Private Shared Function Finite(ByVal value As Double) As Boolean
            Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
        End Function

    End Class

End Namespace
