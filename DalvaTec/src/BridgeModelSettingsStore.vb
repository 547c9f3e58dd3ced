Imports System.Runtime.CompilerServices
Imports Topomatic.Arrangements

''' <summary>Settings of a bridges model: its default project and ground surfaces.</summary>
Public NotInheritable Class BridgeModelSettings
    ''' <summary>Reference of the project (road) surface, relative to the model's folder.</summary>
    Public Property ProjectSurfaceRelativePath As String = String.Empty
    ''' <summary>Reference of the ground surface, relative to the model's folder.</summary>
    Public Property EarthSurfaceRelativePath As String = String.Empty
End Class

''' <summary>
''' Per-model bridge settings. They live with the arrangement object for the session; entries go
''' away with their arrangement.
''' </summary>
Public NotInheritable Class BridgeModelSettingsStore

    Private Shared ReadOnly Settings As New ConditionalWeakTable(Of ArrangementModel, BridgeModelSettings)()

    Private Sub New()
    End Sub

    ''' <summary>The settings of the model; Nothing only when there is no arrangement.</summary>
    Public Shared Function GetSettings(arrangement As ArrangementModel) As BridgeModelSettings
        If arrangement Is Nothing Then Return Nothing
        Return Settings.GetValue(arrangement, Function(key) New BridgeModelSettings())
    End Function

    Public Shared Sub SaveSettings(arrangement As ArrangementModel, value As BridgeModelSettings)
        If arrangement Is Nothing OrElse value Is Nothing Then Return
        Settings.Remove(arrangement)
        Settings.Add(arrangement, value)
    End Sub

End Class
