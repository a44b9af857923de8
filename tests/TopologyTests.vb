Imports DotSpatial.Data
Imports DotSpatial.Projections
Imports topology
Imports Xunit

''' <summary>
''' topology's jobs, through the calls the program makes.
''' </summary>
Public Class TopologyTests

    <Fact>
    Public Sub equilateralGridBecomesATinWithOneTrianglePerPolygon()
        ' As Test_FeatureClassEdit joins them: a grid over an extent, then a TIN from its polygons.
        Dim prj As ProjectionInfo = KnownCoordinateSystems.Projected.UtmNad1983.NAD1983UTMZone10N
        Dim grid As FeatureSet = cTopoBuilder.EquilateralTriangleGrid(New Extent(0, 0, 100, 100), 20, prj)
        Assert.Equal(60, grid.NumRows)

        Dim TIN As cTriangularNetwork = cTopoBuilder.buildTINfromPolyFS(grid, 0.000001, Nothing, -1, 10000)
        Assert.NotNull(TIN)
        ' 42 distinct corners and 101 distinct sides, so V - E + F = 1 for the one-piece mesh.
        Assert.Equal(42, TIN.numNodes)
        Assert.Equal(101, TIN.numEdges)
        Assert.Equal(60, TIN.numPolys())
        For t As Integer = 0 To TIN.numPolys() - 1
            ' Each triangle is bounded by three edges starting at three different nodes.
            Assert.Equal(3, TIN.polyNodeIDs(t).Distinct().Count())
        Next
        Assert.Same(prj, TIN.prj)
    End Sub

End Class
