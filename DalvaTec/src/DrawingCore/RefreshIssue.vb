' Records one problem found while planning a refresh: the binding it concerns, the resolution
' kind, and a required message.
Imports System

Namespace DrawingCore
Public NotInheritable Class RefreshIssue

    Private _BindingId As String
    Private _ResolutionKind As ReferenceResolutionKind
    Private _Message As String

    Public Sub New(ByVal bindingId As String, ByVal resolutionKind As ReferenceResolutionKind, ByVal message As String)
        ContractValidation.ValidateEnum(resolutionKind, NameOf(resolutionKind))
        ' Nothing becomes an empty id. The engine also passes an empty id for issues that concern
        ' the whole document, such as a scope mismatch or an exception.
        _BindingId = If(bindingId, String.Empty)
        _ResolutionKind = resolutionKind
        _Message = ContractValidation.RequiredText(message, NameOf(message))
    End Sub

    Public ReadOnly Property BindingId As String
        Get
            Return _BindingId
        End Get
    End Property

    Public ReadOnly Property ResolutionKind As ReferenceResolutionKind
        Get
            Return _ResolutionKind
        End Get
    End Property

    Public ReadOnly Property Message As String
        Get
            Return _Message
        End Get
    End Property

End Class
End Namespace
