' Keeps at most one live section window host per project and routes each built section to it,
' creating a new host when none exists or the stored one is disposed. Hosts remove themselves from
' the map through the OnHostClosed callback when they dispose.
Imports Topomatic.ApplicationPlatform

Friend NotInheritable Class BridgeSectionWindowManager

    Friend Const WindowUid As String = "Mirobex.BridgeSections"

    Private Shared ReadOnly Hosts As New Dictionary(Of Project, BridgeSectionWindowHost)()

    Private Sub New()
    End Sub

    ''' <summary>
    ''' On failure a host created by this call is disposed, the result is disposed, and the
    ''' exception is rethrown.
    ''' </summary>
    Friend Shared Sub AddSection(result As BridgeSectionBuildResult)
        If result Is Nothing OrElse result.Definition Is Nothing OrElse result.Definition.Context.Project Is Nothing Then
            Throw New ArgumentException("Не задано построенное сечение.", NameOf(result))
        End If

        Dim sectionProject = result.Definition.Context.Project
        Dim host As BridgeSectionWindowHost = Nothing
        Dim hostCreated = False
        Try
            If Not Hosts.TryGetValue(sectionProject, host) OrElse host.IsDisposed Then
                host = New BridgeSectionWindowHost(sectionProject, WindowUid, AddressOf OnHostClosed)
                Hosts(sectionProject) = host
                hostCreated = True
            End If

            host.AddSection(result)
        Catch
            If hostCreated AndAlso host IsNot Nothing Then host.Dispose()
            result.Dispose()
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns 1 when the project has no live host; otherwise it returns one more than the current
    ''' number of tabs.
    ''' </summary>
    Friend Shared Function ReserveSectionNumber(project As Project) As Integer
        If project Is Nothing Then Throw New ArgumentNullException(NameOf(project))

        Dim host As BridgeSectionWindowHost = Nothing
        If Hosts.TryGetValue(project, host) AndAlso Not host.IsDisposed Then
            Return host.NextSectionNumber
        End If

        Return 1
    End Function

    Private Shared Sub OnHostClosed(host As BridgeSectionWindowHost)
        If host Is Nothing Then Return
        ' Entries are matched by reference. When no entry matches, FirstOrDefault returns a
        ' default pair whose Key is Nothing, so nothing is removed.
        Dim item = Hosts.FirstOrDefault(Function(kv) kv.Value Is host)
        If item.Key IsNot Nothing Then
            Hosts.Remove(item.Key)
        End If
    End Sub

End Class
