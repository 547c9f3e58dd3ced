' Shared guard helpers that throw argument exceptions naming the caller's parameter. The private
' constructor stops the class from being instantiated.
Imports System

Namespace DrawingCore

    Friend NotInheritable Class ContractValidation
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns the input unchanged, so a caller can validate and assign in one expression.
        ''' Null, empty and whitespace-only text all throw.
        ''' </summary>
        Friend Shared Function RequiredText(value As String, parameterName As String) As String
            If String.IsNullOrWhiteSpace(value) Then
                Throw New ArgumentException("Текстовое значение не задано.", parameterName)
            End If

            Return value
        End Function

        Friend Shared Sub Finite(value As Double, parameterName As String)
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
                Throw New ArgumentException("Значение должно быть конечным числом.", parameterName)
            End If
        End Sub

        ''' <summary>
        ''' IsDefined accepts only declared members, so a combined value such as 3 built from
        ''' members 1 and 2 throws unless 3 is itself declared.
        ''' </summary>
        Friend Shared Sub ValidateEnum(Of T As Structure)(value As T, parameterName As String)
            If Not [Enum].IsDefined(GetType(T), value) Then
                Throw New ArgumentOutOfRangeException(parameterName)
            End If
        End Sub

    End Class

End Namespace
