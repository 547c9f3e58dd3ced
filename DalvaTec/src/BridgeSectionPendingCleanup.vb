''' <summary>
''' Drains a list from the front, detaching each item before removing it and disposing it only
''' afterwards; if a callback throws, the loop stops and the items not yet removed stay in the list.
''' </summary>
Friend NotInheritable Class BridgeSectionPendingCleanup
    Private Sub New()
    End Sub

    Friend Shared Sub Execute(Of T)(pending As IList(Of T), detach As Action(Of T), dispose As Action(Of T))
        If pending Is Nothing Then Throw New ArgumentNullException(NameOf(pending))
        If detach Is Nothing Then Throw New ArgumentNullException(NameOf(detach))
        If dispose Is Nothing Then Throw New ArgumentNullException(NameOf(dispose))

        Do While pending.Count > 0
            Dim item As T = pending(0)
            detach(item)
            pending.RemoveAt(0)
            dispose(item)
        Loop
    End Sub

End Class
