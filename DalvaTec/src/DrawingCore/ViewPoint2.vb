' Immutable finite point in a view's 2D plane, U being the first projected coordinate and V the
' second. It is produced by CubeProjector.Project and scaled to the sheet by ToPaper.
Option Strict On
Option Explicit On

Imports System

Namespace DrawingCore
    Public NotInheritable Class ViewPoint2
        Private _U As Double
        Private _V As Double

        Public Sub New(u As Double, v As Double)
            ValidateFinite(u, "u")
            ValidateFinite(v, "v")

            _U = u
            _V = v
        End Sub

        Public ReadOnly Property U As Double
            Get
                Return _U
            End Get
        End Property

        Public ReadOnly Property V As Double
            Get
                Return _V
            End Get
        End Property

        ''' <summary>
        ''' NaN and infinities throw here, so every projected coordinate that reaches ToPaper is
        ''' finite.
        ''' </summary>
        Private Shared Sub ValidateFinite(value As Double, parameterName As String)
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
                Throw New ArgumentException("Координата должна быть конечным числом.", parameterName)
            End If
        End Sub
    End Class
End Namespace
