' Immutable finite point on the sheet, returned by CubeProjector.ToPaper and used by SheetCurve
' for its centre and both axis vectors. The constructor throws on NaN or infinity, so an
' overflowing ToPaper result surfaces as an ArgumentException here.
Option Strict On
Option Explicit On

Imports System

Namespace DrawingCore
    Public NotInheritable Class PaperPoint2
        Private _X As Double
        Private _Y As Double

        Public Sub New(x As Double, y As Double)
            ValidateFinite(x, "x")
            ValidateFinite(y, "y")

            _X = x
            _Y = y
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

        Private Shared Sub ValidateFinite(value As Double, parameterName As String)
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
                Throw New ArgumentException("Координата должна быть конечным числом.", parameterName)
            End If
        End Sub
    End Class
End Namespace
