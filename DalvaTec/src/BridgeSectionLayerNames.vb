''' <summary>Builds ordered, deduplicated layer-menu candidates.</summary>
Friend NotInheritable Class BridgeSectionLayerNames
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Group order sets precedence: section names, then source names, then the current name.
    ''' Entries are trimmed and blanks dropped. A later duplicate differing only in case is skipped,
    ''' so the first spelling and position win.
    ''' </summary>
    Friend Shared Function Merge(sectionNames As IEnumerable(Of String),
                                 sourceNames As IEnumerable(Of String),
                                 currentName As String) As IEnumerable(Of String)
        Dim result As New List(Of String)()
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim groups As IEnumerable(Of String)() = {
            sectionNames, sourceNames, New String() {currentName}
        }
        For Each group As IEnumerable(Of String) In groups
            If group Is Nothing Then Continue For
            For Each item As String In group
                Dim name As String = If(item, String.Empty).Trim()
                If name.Length > 0 AndAlso seen.Add(name) Then result.Add(name)
            Next
        Next
        Return result
    End Function
End Class
