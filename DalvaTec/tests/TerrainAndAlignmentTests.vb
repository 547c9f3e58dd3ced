Imports Topomatic.Alg
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg.Entities

Public Class BridgeConeTerrainConformingStripTests

    ''' <summary>
    ''' A 2 × 2 grid of points at one height over the square 0..10, so its plan area is 100.
    ''' </summary>
    Private Shared Function Grid(z As Double) As List(Of List(Of BridgeConeDesignPoint))
        Return New List(Of List(Of BridgeConeDesignPoint)) From {
            New List(Of BridgeConeDesignPoint) From {New BridgeConeDesignPoint(0, 0, z), New BridgeConeDesignPoint(0, 10, z)},
            New List(Of BridgeConeDesignPoint) From {New BridgeConeDesignPoint(10, 0, z), New BridgeConeDesignPoint(10, 10, z)}}
    End Function

    ' Terrain plane z = 20 + 0.1x + 0.2y in two triangles over the square (x0..x1, -5..15).
    Private Shared Function Terrain(x0 As Double, x1 As Double) As List(Of BridgeConeTerrainTriangle)
        ' Gives the terrain plane's z at any (x, y).
        Dim p = Function(x As Double, y As Double) New BridgeConeDesignPoint(x, y, 20 + 0.1 * x + 0.2 * y)
        Return New List(Of BridgeConeTerrainTriangle) From {
            New BridgeConeTerrainTriangle(p(x0, -5), p(x1, -5), p(x1, 15)),
            New BridgeConeTerrainTriangle(p(x0, -5), p(x1, 15), p(x0, 15))}
    End Function

    <Fact>
    Public Sub StripFollowsTheTerrainFacetsWithTheDesignThickness()
        ' Top at 0 and bottom at -0.5 give a thickness of 0.5; the terrain spans x -5..15 and y
        ' -5..15, covering the grid, so the volume is 100 × 0.5 = 50.
        Dim result = BridgeConeTerrainConformingStrip.Build(Grid(0.0), Grid(-0.5), Terrain(-5, 15), 0.001)

        Assert.Equal(100.0, result.PlanArea, 6)
        Assert.Equal(50.0, result.Volume, 6)
        For Each cell In result.Cells
            Assert.Equal(8, cell.FaceTriangles.Count)
            For index = 0 To 2
                Dim top = cell.TopTriangle(index)
                ' The top follows the terrain, not the grid's z of 0: at (10, 10) it is 20 + 1 + 2
                ' = 23 and the bottom is 22.5.
                Assert.Equal(20 + 0.1 * top.X + 0.2 * top.Y, top.Z, 9)
                Assert.Equal(top.Z - 0.5, cell.BottomTriangle(index).Z, 9)
            Next
        Next
    End Sub

    <Fact>
    Public Sub TerrainThatDoesNotCoverTheStripIsRefused()
        ' Terrain over x -5..5 covers only half of the 0..10 strip, so the build throws instead of
        ' returning a partial strip.
        Assert.Throws(Of BridgeConeTerrainCoverageException)(
            Sub() BridgeConeTerrainConformingStrip.Build(Grid(0.0), Grid(-0.5), Terrain(-5, 5), 0.001))
    End Sub

End Class

Public Class BridgeRotationGeometryTests

    ' A U-shaped plan: (0,0) -> (100,0) -> (100,50) -> (0,50); offsets are positive to the right.
    Private Shared Function UAlignment() As Alignment
        ' The legs are 100, 50 and 100 long, so stations run from 0 to 250.
        Return New Alignment(New CompoundLine(New BugleVector2D() {
            New BugleVector2D(New Vector2D(0, 0)), New BugleVector2D(New Vector2D(100, 0)),
            New BugleVector2D(New Vector2D(100, 50)), New BugleVector2D(New Vector2D(0, 50))}))
    End Function

    <Fact>
    Public Sub PlanPointProjectsToItsStationAndOffset()
        Dim station, offset As Double

        ' (105, 20) falls on the second leg, x = 100, 20 m along it: station 100 + 20 = 120, and 5
        ' m to the right of travel in +y.
        Assert.True(BridgeRotationGeometry.TryProjectPlanPoint(UAlignment(), New Vector2D(105, 20), station, offset))
        Assert.Equal(120.0, station, 6)
        Assert.Equal(5.0, offset, 6)
    End Sub

    <Fact>
    Public Sub SupportAxisPivotIsTheCrossingNearestTheReferenceStation()
        ' The line x = 50 crosses the first leg at station 50 and the third leg, which runs back
        ' from (100, 50), at 150 + 50 = 200; z rises 0.1 per metre of y, giving 101 at y = 0 and
        ' 106 at y = 50.
        Dim axis As New DwgLine() With {.StartPoint = New Vector3D(50, -10, 100), .EndPoint = New Vector3D(50, 60, 107)}
        Dim station As Double
        Dim pivot As Vector3D

        ' With reference station 190, the crossing at 200 is nearer than the one at 50.
        Assert.True(BridgeRotationGeometry.TryGetDefiningPivot(UAlignment(), axis, 190.0, station, pivot))
        Assert.Equal(200.0, station, 6)
        Assert.Equal(50.0, pivot.Y, 6)
        Assert.Equal(106.0, pivot.Z, 6)

        ' With reference station 40, the crossing at 50 is chosen, with z = 101.
        Assert.True(BridgeRotationGeometry.TryGetDefiningPivot(UAlignment(), axis, 40.0, station, pivot))
        Assert.Equal(50.0, station, 6)
        Assert.Equal(101.0, pivot.Z, 6)
    End Sub

End Class
