' Carries one diagnostic that marks an annotation group as unavailable, with a code and a message
' giving the reason.
Imports System

Namespace DrawingCore
Public NotInheritable Class BridgePlanAnnotationIssue
    Public Sub New(ByVal group As BridgePlanAnnotationGroup, ByVal code As String, ByVal message As String)
        ContractValidation.ValidateEnum(group, NameOf(group))
        _Group = group
        ' Code and message must be supplied, and both are stored with surrounding whitespace
        ' trimmed.
        _Code = ContractValidation.RequiredText(code, NameOf(code)).Trim()
        _Message = ContractValidation.RequiredText(message, NameOf(message)).Trim()
    End Sub

    Public ReadOnly Property Group As BridgePlanAnnotationGroup

    Public ReadOnly Property Code As String

    Public ReadOnly Property Message As String
End Class
End Namespace
