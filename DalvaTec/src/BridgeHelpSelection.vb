' Keeps one process-wide help target id in static state guarded by a single lock. SelectTarget
' trims the id and stores it only if it belongs to the fixed set, storing empty otherwise;
' CurrentTarget and IsSelected read that same value, and Clear is just a selection of empty.
Imports System

Public NotInheritable Class BridgeHelpSelection
    ''' <summary>
    ''' Only these ids can become the selection, matched exactly and case-sensitively after
    ''' trimming.
    ''' </summary>
    Private Shared ReadOnly KnownTargets As New HashSet(Of String)(StringComparer.Ordinal) From {
        "create_structure", "parameters", "clip", "rotate", "beams",
        "middle", "end", "pavement", "slab", "section", "drawings",
        "constructor", "rack_constructor", "appearance", "updates",
        "settings", "license", "cones", "monolith", "transition",
        "fence", "palette_refresh", "palette_rebuild", "palette_reports"}
    Private Shared ReadOnly SyncRoot As New Object()
    ''' <summary>
    ''' Empty means nothing is selected; read and written only under SyncRoot.
    ''' </summary>
    Private Shared _selectedTarget As String = String.Empty

    Public Shared Event SelectedTargetChanged As EventHandler

    Public Shared ReadOnly Property CurrentTarget As String
        Get
            SyncLock SyncRoot
                Return _selectedTarget
            End SyncLock
        End Get
    End Property

    Private Sub New()
    End Sub

    Public Shared Sub SelectTarget(targetId As String)
        Dim normalized As String = If(targetId, String.Empty).Trim()
        ' An unknown id becomes empty, so selecting it clears the current selection instead of
        ' being ignored.
        Dim known As String = If(KnownTargets.Contains(normalized), normalized, String.Empty)
        Dim changed As Boolean
        SyncLock SyncRoot
            changed = Not String.Equals(_selectedTarget, known, StringComparison.Ordinal)
            _selectedTarget = known
        End SyncLock

        ' Raised outside the lock, with no sender, and only when the stored value changed, so
        ' reselecting the same id or clearing twice fires nothing.
        If changed Then RaiseEvent SelectedTargetChanged(Nothing, EventArgs.Empty)
    End Sub

    Public Shared Function IsSelected(targetId As String) As Boolean
        Dim normalized As String = If(targetId, String.Empty).Trim()
        SyncLock SyncRoot
            ' A blank id never counts as selected, even while the selection is empty.
            Return normalized.Length > 0 AndAlso String.Equals(_selectedTarget, normalized, StringComparison.Ordinal)
        End SyncLock
    End Function

    Public Shared Sub Clear()
        SelectTarget(String.Empty)
    End Sub
End Class
