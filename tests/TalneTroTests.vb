Imports DotSpatial.Data
Imports DotSpatial.Topology
Imports geometry = TalneTro.dsUtils.geometry
Imports Xunit

''' <summary>
''' One test per TalneTro job, through TalneTro's own code, on data the tests make.
''' </summary>
Public Class TalneTroTests

    <Fact>
    Public Sub GeometryChecksFindPointsOnABoundary()
        Dim square As New Feature(FeatureType.Polygon, {New Coordinate(0, 0), New Coordinate(0, 2), New Coordinate(2, 2), New Coordinate(2, 0), New Coordinate(0, 0)})
        Assert.True(geometry.pointOnFeatureBoundary(1, 2, square))
        Assert.True(geometry.pointOnFeatureBoundary(2, 0.5, square, 0.001))
        Assert.False(geometry.pointOnFeatureBoundary(1, 1, square))
        Assert.False(geometry.pointOnFeatureBoundary(3, 2, square, 0.5))
    End Sub

End Class
