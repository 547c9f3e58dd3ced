' Packages the result of planning a refresh: whether it can be applied, the document it proposes,
' and the issues that block it. A plan always holds a document, and for failures the engine
' supplies the unchanged input document.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel


Namespace DrawingCore
Public NotInheritable Class RefreshPlan

    Private ReadOnly issuesValue As ReadOnlyCollection(Of RefreshIssue)
    Private _CanApply As Boolean
    Private _ProposedDocument As DrawingAssociationDocument

    Public Sub New(ByVal canApply As Boolean,
                   ByVal proposedDocument As DrawingAssociationDocument,
                   ByVal issues As IEnumerable(Of RefreshIssue))
        If proposedDocument Is Nothing Then Throw New System.ArgumentNullException(NameOf(proposedDocument))
        If issues Is Nothing Then Throw New System.ArgumentNullException(NameOf(issues))
        ' Issues are copied into a private list, and any Nothing entry is rejected, so the exposed
        ' collection cannot change after construction.
        Dim issueList As New List(Of RefreshIssue)()
        For Each issue As RefreshIssue In issues
            If issue Is Nothing Then Throw New System.ArgumentException("Коллекция содержит пустую ошибку обновления.", NameOf(issues))
            issueList.Add(issue)
        Next
        ' An applicable plan must have no issues. A plan that cannot be applied may still have
        ' none, because the constructor does not require at least one.
        If canApply AndAlso issueList.Count <> 0 Then Throw New System.ArgumentException("Применимый план не должен содержать ошибок.", NameOf(issues))
        _CanApply = canApply
        _ProposedDocument = proposedDocument
        issuesValue = New ReadOnlyCollection(Of RefreshIssue)(issueList)
    End Sub

    Public ReadOnly Property CanApply As Boolean
        Get
            Return _CanApply
        End Get
    End Property

    Public ReadOnly Property ProposedDocument As DrawingAssociationDocument
        Get
            Return _ProposedDocument
        End Get
    End Property

    Public ReadOnly Property Issues As IReadOnlyList(Of RefreshIssue)
        Get
            Return issuesValue
        End Get
    End Property

End Class
End Namespace
