' Holds the result of a panel geometry computation: the panel's parameters, paired top and bottom
' point grids for the panel, bedding and sleeper layers, a plan outline and a footprint polygon.
' All values are set once in the constructor and are only read afterwards.
Imports Topomatic.Alg.Survey.Core
Imports Topomatic.Cad.Foundation
Imports Topomatic.Cad.View
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Layer
Imports Topomatic.Dwg.UI
Imports Topomatic.Planchet

Public NotInheritable Class BridgeTransitionSlabPanelGeometry
    ''' <summary>
    ''' Only code in the same assembly can create an instance. Each list is stored by reference, not
    ''' copied, so later changes to a passed list show through these properties.
    ''' </summary>
    Friend Sub New(panel As BridgeTransitionSlabPanelParameters,
                   topGrid As List(Of List(Of Vector3D)),
                   bottomGrid As List(Of List(Of Vector3D)),
                   planBoundary As List(Of Vector3D),
                   footprint As NetTopologySuite.Geometries.Polygon,
                   beddingTopGrid As List(Of List(Of Vector3D)),
                   beddingBottomGrid As List(Of List(Of Vector3D)),
                   sleeperTopGrid As List(Of List(Of Vector3D)),
                   sleeperBottomGrid As List(Of List(Of Vector3D)))
        _Panel = panel
        _TopGrid = topGrid
        _BottomGrid = bottomGrid
        _PlanBoundary = planBoundary
        _Footprint = footprint
        _BeddingTopGrid = beddingTopGrid
        _BeddingBottomGrid = beddingBottomGrid
        _SleeperTopGrid = sleeperTopGrid
        _SleeperBottomGrid = sleeperBottomGrid
    End Sub

    Public ReadOnly Property Panel As BridgeTransitionSlabPanelParameters

    Public ReadOnly Property TopGrid As List(Of List(Of Vector3D))

    Public ReadOnly Property BottomGrid As List(Of List(Of Vector3D))

    Public ReadOnly Property PlanBoundary As List(Of Vector3D)

    ''' <summary>
    ''' Unlike the public members, this is Friend, so the polygon is not visible outside the
    ''' assembly.
    ''' </summary>
    Friend ReadOnly Property Footprint As NetTopologySuite.Geometries.Polygon

    ''' <summary>
    ''' Like the other grids, this is a list of rows of 3D points.
    ''' </summary>
    Public ReadOnly Property BeddingTopGrid As List(Of List(Of Vector3D))

    Public ReadOnly Property BeddingBottomGrid As List(Of List(Of Vector3D))

    Public ReadOnly Property SleeperTopGrid As List(Of List(Of Vector3D))

    Public ReadOnly Property SleeperBottomGrid As List(Of List(Of Vector3D))
End Class
