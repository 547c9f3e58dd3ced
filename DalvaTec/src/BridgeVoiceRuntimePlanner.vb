''' <summary>
''' Compares each manifest asset, in manifest order, with the installed records and returns the
''' assets that still need downloading. Installed records are indexed by id, ignoring case. For
''' duplicate ids the first wins, and null records are skipped. An asset is queued when no record
''' has its id, or when the byte count or case-sensitive SHA-256 differs. Its reason text separates
''' a missing asset from a mismatched one. A null manifest yields an empty array.
''' </summary>
Friend NotInheritable Class BridgeVoiceRuntimePlanner
    Private Sub New()
    End Sub

    Friend Shared Function CreateDownloadPlan(ByVal manifest As BridgeVoiceRuntimeManifest, ByVal installed As IEnumerable(Of BridgeVoiceInstalledAsset)) As BridgeVoiceDownloadItem()
        If manifest Is Nothing Then Return Array.Empty(Of BridgeVoiceDownloadItem)()
        Dim installedById As New Dictionary(Of String, BridgeVoiceInstalledAsset)(StringComparer.OrdinalIgnoreCase)
        If installed IsNot Nothing Then
            For Each item In installed
                If item IsNot Nothing AndAlso Not installedById.ContainsKey(item.Id) Then installedById.Add(item.Id, item)
            Next
        End If
        Dim result As New List(Of BridgeVoiceDownloadItem)()
        For Each asset In manifest.Assets
            Dim current As BridgeVoiceInstalledAsset = Nothing
            If Not installedById.TryGetValue(asset.Id, current) OrElse current.Bytes <> asset.Bytes OrElse Not String.Equals(current.Sha256, asset.Sha256, StringComparison.Ordinal) Then result.Add(New BridgeVoiceDownloadItem(asset, If(current Is Nothing, "asset не установлен", "размер или SHA-256 не совпадает")))
        Next
        Return result.ToArray()
    End Function
End Class
