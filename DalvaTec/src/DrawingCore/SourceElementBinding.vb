' Pairs a binding id with the source element reference it points at. Documents require the id to
' be unique, dimensions find elements through it, and a refresh keeps the id while replacing the
' reference.
Option Strict On
Option Explicit On
Option Infer Off
Imports System

Namespace DrawingCore
Public NotInheritable Class SourceElementBinding

    Private _BindingId As String
    Private _Reference As SourceElementReference

    Public Sub New(ByVal bindingId As String, ByVal reference As SourceElementReference)
        If reference Is Nothing Then Throw New ArgumentNullException(NameOf(reference))
        _BindingId = ContractValidation.RequiredText(bindingId, NameOf(bindingId))
        _Reference = reference
    End Sub

    Public ReadOnly Property BindingId As String
        Get
            Return _BindingId
        End Get
    End Property

    Public ReadOnly Property Reference As SourceElementReference
        Get
            Return _Reference
        End Get
    End Property

End Class
End Namespace
