' Pairs a required SupportScope with a caption, both fixed at construction. A Nothing scope throws
' ArgumentNullException.
Namespace DrawingCore
Public NotInheritable Class SupportDrawingSelection
    Public Sub New(scope As SupportScope, caption As String)
        If scope Is Nothing Then Throw New ArgumentNullException(NameOf(scope))
        _Scope = scope
        _Caption = ContractValidation.RequiredText(caption, NameOf(caption))
    End Sub

    Public ReadOnly Property Scope As SupportScope
    Public ReadOnly Property Caption As String
End Class
End Namespace
