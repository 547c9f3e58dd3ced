' Describes a named group of binding ids with optional section and cut flags, all fixed at
' construction. A Nothing flag is stored as Nothing rather than being given a default.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel

Namespace DrawingCore
Public NotInheritable Class SupportDisplayGroup
    Public Sub New(groupKey As String, caption As String, bindingIds As IEnumerable(Of String), includeInSection As Boolean?, allowCut As Boolean?)
        If bindingIds Is Nothing Then Throw New ArgumentNullException(NameOf(bindingIds))

        _GroupKey = ContractValidation.RequiredText(groupKey, NameOf(groupKey))
        _Caption = ContractValidation.RequiredText(caption, NameOf(caption))
        ' The ids are copied into a fresh list before wrapping, so later changes to the caller's
        ' sequence don't reach BindingIds. An empty sequence gives an empty group.
        Dim buffer = New List(Of String)()
        For Each bindingId As String In bindingIds
            buffer.Add(ContractValidation.RequiredText(bindingId, NameOf(bindingIds)))
        Next
        _BindingIds = New ReadOnlyCollection(Of String)(buffer)
        _IncludeInSection = includeInSection
        _AllowCut = allowCut
    End Sub

    Public ReadOnly Property GroupKey As String
    Public ReadOnly Property Caption As String
    Public ReadOnly Property BindingIds As IReadOnlyList(Of String)
    Public ReadOnly Property IncludeInSection As Boolean?
    Public ReadOnly Property AllowCut As Boolean?
End Class
End Namespace
