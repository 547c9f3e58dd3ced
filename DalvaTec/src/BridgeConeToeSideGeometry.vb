''' <summary>
''' Carries the toe geometry for one side: the boundary row range it spans, its toe and riprap top
''' and bottom grids, its facet cells, and its concrete and riprap volumes. The facet lists are
''' Friend, so only code in the same assembly can read them.
''' </summary>
Public NotInheritable Class BridgeConeToeSideGeometry
    Friend Sub New()
    End Sub

    Public Property Side As BridgeConeDesignToeSide
    Public Property FirstBoundaryRowIndex As Integer
    Public Property LastBoundaryRowIndex As Integer
    Public ReadOnly Property ToeTopGrid As New List(Of List(Of BridgeConeDesignPoint))
    Public ReadOnly Property ToeBottomGrid As New List(Of List(Of BridgeConeDesignPoint))
    Public ReadOnly Property RiprapTopGrid As New List(Of List(Of BridgeConeDesignPoint))
    Public ReadOnly Property RiprapBottomGrid As New List(Of List(Of BridgeConeDesignPoint))
    Friend ReadOnly Property ToeFacets As New List(Of BridgeConeTerrainConformingCell)
    Friend ReadOnly Property RiprapFacets As New List(Of BridgeConeTerrainConformingCell)
    Public Property ConcreteVolume As Double
    Public Property RiprapVolume As Double
End Class
