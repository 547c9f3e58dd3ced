' Immutable data holders for a voice runtime download. A manifest lists assets, each with its
' source, expected SHA-256 hash, size, format and placement paths. An installed asset records what
' is present by id, hash and size. A download item pairs a manifest asset with a reason text.
' Every value is set once in a constructor and exposed read-only.
Imports System
Imports System.Collections.Generic

Friend NotInheritable Class BridgeVoiceRuntimeAsset
    Friend Sub New(id As String, url As String, sha256 As String, bytes As Long, format As String, relativePath As String, extractTo As String)
        Me.Id = id
        Me.Url = url
        Me.Sha256 = sha256
        Me.Bytes = bytes
        Me.Format = format
        Me.RelativePath = relativePath
        Me.ExtractTo = extractTo
    End Sub

    Friend ReadOnly Property Id As String

    Friend ReadOnly Property Url As String

    Friend ReadOnly Property Sha256 As String

    Friend ReadOnly Property Bytes As Long

    Friend ReadOnly Property Format As String

    Friend ReadOnly Property RelativePath As String

    Friend ReadOnly Property ExtractTo As String

End Class

Friend NotInheritable Class BridgeVoiceRuntimeManifest
    Friend Sub New(schemaVersion As Integer, runtimeVersion As String, assets As IEnumerable(Of BridgeVoiceRuntimeAsset))
        Me.SchemaVersion = schemaVersion
        Me.RuntimeVersion = runtimeVersion
        ' A Nothing sequence becomes an empty array. ToArray takes a snapshot, so later changes to
        ' the caller's sequence do not reach Assets.
        Me.Assets = If(assets, Enumerable.Empty(Of BridgeVoiceRuntimeAsset)()).ToArray()
    End Sub

    Friend ReadOnly Property SchemaVersion As Integer

    Friend ReadOnly Property RuntimeVersion As String

    Friend ReadOnly Property Assets As BridgeVoiceRuntimeAsset()

End Class

Friend NotInheritable Class BridgeVoiceInstalledAsset
    Friend Sub New(id As String, sha256 As String, bytes As Long)
        Me.Id = id
        Me.Sha256 = sha256
        Me.Bytes = bytes
    End Sub

    Friend ReadOnly Property Id As String

    Friend ReadOnly Property Sha256 As String

    Friend ReadOnly Property Bytes As Long

End Class

Friend NotInheritable Class BridgeVoiceDownloadItem
    Friend Sub New(asset As BridgeVoiceRuntimeAsset, reason As String)
        Me.Asset = asset
        Me.Reason = reason
    End Sub

    Friend ReadOnly Property Asset As BridgeVoiceRuntimeAsset

    Friend ReadOnly Property Reason As String

End Class
