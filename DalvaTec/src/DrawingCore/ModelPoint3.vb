' Immutable point in model space; any finite value, including zero and negatives, is accepted.
' CubeProjector builds box corners from it and reads the coordinates to choose edges, project them
' and test faces.
Option Strict On
Option Explicit On

Imports System

Namespace DrawingCore
    Public NotInheritable Class ModelPoint3
        Private _X As Double
        Private _Y As Double
        Private _Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            ValidateFinite(x, "x")
            ValidateFinite(y, "y")
            ValidateFinite(z, "z")

            _X = x
            _Y = y
            _Z = z
        End Sub

        Public ReadOnly Property X As Double
            Get
                Return _X
            End Get
        End Property

        Public ReadOnly Property Y As Double
            Get
                Return _Y
            End Get
        End Property

        Public ReadOnly Property Z As Double
            Get
                Return _Z
            End Get
        End Property

        ''' <summary>
        ''' Rejects only NaN and infinities, so no NaN reaches the coordinate comparisons in
        ''' CubeProjector.
        ''' </summary>
        Private Shared Sub ValidateFinite(value As Double, parameterName As String)
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
                Throw New ArgumentException("Координата должна быть конечным числом.", parameterName)
            End If
        End Sub
    End Class
End Namespace
