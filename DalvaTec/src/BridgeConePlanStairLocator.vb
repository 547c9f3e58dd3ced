' Holds a bridge cone stair's id, name, upper and lower world points and optional anchor mode,
' exposed only through read-only properties.
Imports Topomatic.Cad.Foundation

Friend NotInheritable Class BridgeConePlanStairLocator

  Private _StairId As String
  Private _Name As String
  Private _WorldUpper As Vector2D
  Private _WorldLower As Vector2D
  Private _AnchorMode As BridgeConeStairAnchorMode?

  Friend Sub New(ByVal stairId As String, ByVal name As String, ByVal worldUpper As Vector2D, ByVal worldLower As Vector2D)
    ' The short constructor leaves AnchorMode as Nothing.
    Me.New(stairId, name, worldUpper, worldLower, Nothing)
  End Sub

  Friend Sub New(ByVal stairId As String, ByVal name As String, ByVal worldUpper As Vector2D, ByVal worldLower As Vector2D, ByVal anchorMode As BridgeConeStairAnchorMode?)
    ' A Nothing id or name is stored as an empty string, so readers never get Nothing back.
    _StairId = If(stairId, String.Empty)
    _Name = If(name, String.Empty)
    _WorldUpper = worldUpper
    _WorldLower = worldLower
    _AnchorMode = anchorMode
  End Sub

  Friend ReadOnly Property StairId As String
    Get
      Return _StairId
    End Get
  End Property

  Friend ReadOnly Property Name As String
    Get
      Return _Name
    End Get
  End Property

  Friend ReadOnly Property WorldUpper As Vector2D
    Get
      Return _WorldUpper
    End Get
  End Property

  Friend ReadOnly Property WorldLower As Vector2D
    Get
      Return _WorldLower
    End Get
  End Property

  ''' <summary>
  ''' Nothing means no anchor mode was given.
  ''' </summary>
  Friend ReadOnly Property AnchorMode As BridgeConeStairAnchorMode?
    Get
      Return _AnchorMode
    End Get
  End Property

  Friend Function Copy() As BridgeConePlanStairLocator
    ' Copy goes through the full constructor, so AnchorMode is kept rather than reset.
    Return New BridgeConePlanStairLocator(Me.StairId, Me.Name, Me.WorldUpper, Me.WorldLower, Me.AnchorMode)
  End Function

End Class
