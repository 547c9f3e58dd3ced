' Holds a bridge cone road transition guide: its side, world endpoint and a private array of guide
' points.
Imports Topomatic.Cad.Foundation

Friend NotInheritable Class BridgeConePlanRoadTransitionLocator

  Private ReadOnly _worldFullGuide As Vector2D()
  Private _Side As BridgeConeRoadTransitionGuideSide
  Private _WorldEndpoint As Vector2D

  Friend Sub New(ByVal side As BridgeConeRoadTransitionGuideSide, ByVal worldEndpoint As Vector2D, ByVal worldFullGuide As IEnumerable(Of Vector2D))
    Me._Side = side
    Me._WorldEndpoint = worldEndpoint
    ' A Nothing guide becomes an empty array; otherwise the points are copied into a new array
    ' owned by this instance.
    Me._worldFullGuide = If(worldFullGuide Is Nothing, Array.Empty(Of Vector2D)(), worldFullGuide.ToArray())
  End Sub

  Friend ReadOnly Property Side As BridgeConeRoadTransitionGuideSide
    Get
      Return Me._Side
    End Get
  End Property

  Friend ReadOnly Property WorldEndpoint As Vector2D
    Get
      Return Me._WorldEndpoint
    End Get
  End Property

  Friend ReadOnly Property WorldFullGuide As Vector2D()
    Get
      ' Returns a clone so callers cannot change the stored points.
      Return DirectCast(Me._worldFullGuide.Clone(), Vector2D())
    End Get
  End Property

  Friend Function Copy() As BridgeConePlanRoadTransitionLocator
    ' Passes the private array, which the constructor copies again.
    Return New BridgeConePlanRoadTransitionLocator(Me.Side, Me.WorldEndpoint, Me._worldFullGuide)
  End Function

End Class
