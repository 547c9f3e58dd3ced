' Equality comparer that treats two objects as equal only when they are the same instance. It
' hashes with RuntimeHelpers.GetHashCode, so any overridden Equals or GetHashCode is ignored;
' Nothing hashes to 0 and equals only Nothing. It is shared through Instance.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Runtime.CompilerServices

Friend NotInheritable Class ReferenceObjectComparer
    Implements IEqualityComparer(Of Object)

    Public Shared ReadOnly Instance As New ReferenceObjectComparer()

    Private Sub New()
    End Sub

    Public Overloads Function Equals(x As Object, y As Object) As Boolean Implements IEqualityComparer(Of Object).Equals
        Return Object.ReferenceEquals(x, y)
    End Function

    Public Overloads Function GetHashCode(obj As Object) As Integer Implements IEqualityComparer(Of Object).GetHashCode
        If obj IsNot Nothing Then
            Return RuntimeHelpers.GetHashCode(obj)
        End If
        Return 0
    End Function
End Class
