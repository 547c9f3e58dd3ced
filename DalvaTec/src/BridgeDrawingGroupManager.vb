''' <summary>
''' Normalises bridge ids into the key under which the plan groups a bridge's tagged entities, the
''' same key Bridges.getBridgeObjects compares (the trimmed id, ordinal).
''' </summary>
Public NotInheritable Class BridgeDrawingGroupManager

    Private Sub New()
    End Sub

    ''' <summary>The group key of a bridge id; Nothing or a blank id gives an empty string.</summary>
    Public Shared Function GetGroupName(bridgeId As String) As String
        If String.IsNullOrWhiteSpace(bridgeId) Then Return String.Empty
        Return bridgeId.Trim()
    End Function

End Class
