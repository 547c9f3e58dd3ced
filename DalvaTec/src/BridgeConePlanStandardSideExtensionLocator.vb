' Stores a side, an endpoint and a guide point list in world coordinates, and keeps the guide in a
' private array that callers only receive as copies.
Imports Topomatic.Cad.Foundation

Friend NotInheritable Class BridgeConePlanStandardSideExtensionLocator

    Private ReadOnly _worldFullGuide() As Vector2D

    Friend Sub New(side As BridgeConeStandardSideExtensionSide, worldEndpoint As Vector2D, worldFullGuide As IEnumerable(Of Vector2D))

        Me.Side = side
        Me.WorldEndpoint = worldEndpoint
        ' A null guide becomes an empty array, and ToArray takes a snapshot of the sequence that
        ' is detached from the caller's collection.
        _worldFullGuide = If(worldFullGuide Is Nothing,
                             Array.Empty(Of Vector2D)(),
                             worldFullGuide.ToArray())

    End Sub

    Friend ReadOnly Property Side As BridgeConeStandardSideExtensionSide

    Friend ReadOnly Property WorldEndpoint As Vector2D

    Friend ReadOnly Property WorldFullGuide As Vector2D()
        Get
            ' Clone returns a new array, so callers cannot replace the stored points.
            Return CType(_worldFullGuide.Clone(), Vector2D())
        End Get
    End Property

    Friend Function Copy() As BridgeConePlanStandardSideExtensionLocator

        ' The constructor's ToArray gives the copy its own guide array.
        Return New BridgeConePlanStandardSideExtensionLocator(Side, WorldEndpoint, _worldFullGuide)

    End Function

End Class
