' Immutable box dimensions, each required to be a finite positive number. CubeProjector places
' Width along X, Depth along Y and Height along Z, with one corner at the origin.
Option Strict On
Option Explicit On

Imports System

Namespace DrawingCore
    Public NotInheritable Class CuboidModel
        Private _Width As Double
        Private _Height As Double
        Private _Depth As Double

        Public Sub New(width As Double, height As Double, depth As Double)
            ValidateDimension(width, "width")
            ValidateDimension(height, "height")
            ValidateDimension(depth, "depth")

            _Width = width
            _Height = height
            _Depth = depth
        End Sub

        Public ReadOnly Property Width As Double
            Get
                Return _Width
            End Get
        End Property

        Public ReadOnly Property Height As Double
            Get
                Return _Height
            End Get
        End Property

        Public ReadOnly Property Depth As Double
            Get
                Return _Depth
            End Get
        End Property

        ''' <summary>
        ''' NaN fails the &lt;= 0 test, so it is checked separately; zero, negatives and infinities
        ''' are rejected too. This keeps every edge of the box longer than zero, so CubeProjector
        ''' finds exactly twelve of them.
        ''' </summary>
        Private Shared Sub ValidateDimension(value As Double, parameterName As String)
            If value <= 0 OrElse Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
                Throw New ArgumentException("Размер должен быть конечным положительным числом.", parameterName)
            End If
        End Sub
    End Class
End Namespace
