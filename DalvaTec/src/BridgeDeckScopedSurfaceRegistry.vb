Imports System.Runtime.CompilerServices

''' <summary>
''' Remembers the deck surfaces that BridgeDeckBuilder copies out of the model surface for one
''' bridge, so they can be told apart from the model's own surfaces. Held weakly: a copy that
''' nobody uses any more leaves the registry with it.
''' </summary>
Friend NotInheritable Class BridgeDeckScopedSurfaceRegistry
    Private Shared ReadOnly marked As New ConditionalWeakTable(Of Object, Object)()

    Friend Shared Sub Mark(ByVal surface As Object)
        If surface Is Nothing Then Throw New ArgumentNullException(NameOf(surface))
        SyncLock marked
            Dim existing As Object = Nothing
            If Not marked.TryGetValue(surface, existing) Then marked.Add(surface, Nothing)
        End SyncLock
    End Sub
End Class
