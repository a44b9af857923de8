Imports System.Drawing
Imports DotSpatial.Controls
Imports DotSpatial.Data
Imports DotSpatial.Topology
Imports TalneTro.Cartography
Imports TalneTro.dsUtils
Imports Xunit

''' <summary>
''' TalneTro's map jobs (dsUtils.Drawing, conversion.createFeatureLayer, Cartography.DS) on a map
''' that shows 0..100 in both directions on 100 x 100 pixels.
''' </summary>
Partial Public Class TalneTroTests

    Private Shared Function squareMap() As Map
        Dim map As New Map With {.Size = New Size(100, 100), .BackColor = Color.White}
        map.ViewExtents = New Extent(0, 0, 100, 100)
        Return map
    End Function

    <Fact>
    Public Sub DrawPointAndLineLandAtTheirPixels()
        Dim map = squareMap()
        Using bmp As New Bitmap(100, 100), g = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            Dim pt As New Coordinate(20, 70)
            Drawing.drawPoint(map, g, pt, 5, Color.Transparent, Color.Red)
            Dim a As New Coordinate(10, 10), b As New Coordinate(90, 30)
            Drawing.drawLine(map, g, a, b, 3, Color.Blue)

            Dim px = map.ProjToPixel(pt)
            Assert.Equal(New Point(20, 30), px)
            Assert.Equal(Color.Red.ToArgb(), bmp.GetPixel(px.X, px.Y).ToArgb())
            Dim mid = map.ProjToPixel(New Coordinate(50, 20))
            Assert.Equal(Color.Blue.ToArgb(), bmp.GetPixel(mid.X, mid.Y).ToArgb())
            Assert.Equal(Color.White.ToArgb(), bmp.GetPixel(mid.X, mid.Y - 10).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub FeatureLayerForEachFeatureType()
        Dim kinds As New Dictionary(Of FeatureType, Type) From {
            {FeatureType.Point, GetType(MapPointLayer)}, {FeatureType.Line, GetType(MapLineLayer)}, {FeatureType.Polygon, GetType(MapPolygonLayer)}}
        For Each kind In kinds
            Dim fs As New FeatureSet(kind.Key)
            Dim layer = conversion.createFeatureLayer(fs)
            Assert.IsType(kind.Value, layer)
            Assert.Same(fs, CType(layer, DotSpatial.Symbology.FeatureLayer).DataSet)
        Next
        Assert.Null(conversion.createFeatureLayer(New FeatureSet(FeatureType.MultiPoint)))
    End Sub

    ''' <summary>
    ''' Five squares side by side with values below, inside and above 0..1 and one with none, drawn
    ''' with a three-band scheme from blue to red.
    ''' </summary>
    <Fact>
    Public Sub GradedSchemeColoursEachValueBand()
        Dim polys As New FeatureSet(FeatureType.Polygon)
        FS.addField(polys, "warp", 0.0)
        Dim values() As Object = {-0.5, 0.2, 0.5, 1.5, DBNull.Value}
        For i = 0 To values.Length - 1
            polys.AddFeature(New Feature(FeatureType.Polygon, {New Coordinate(i * 20, 0), New Coordinate(i * 20, 20), New Coordinate(i * 20 + 20, 20),
                                                              New Coordinate(i * 20 + 20, 0), New Coordinate(i * 20, 0)}))
            polys.DataTable.Rows(i)("warp") = values(i)
        Next

        Dim scheme = DS.unitGradientScheme(polys, "warp", Color.Blue, Color.Red, 3, Color.Transparent, 0, Color.Lime, 2)
        Assert.Equal(4, scheme.Categories.Count)
        Assert.Equal("No Data", scheme.Categories(0).LegendText)
        Assert.Equal({"0.00 - 0.33", "0.33 - 0.67", "0.67 - 1.0"}, scheme.Categories.Skip(1).Select(Function(c) c.LegendText))
        Dim rowsOf = Function(k As Integer) polys.DataTable.Select(scheme.Categories(k).FilterExpression).Select(Function(r) polys.DataTable.Rows.IndexOf(r))
        Assert.Equal({0, 1}, rowsOf(1))
        Assert.Equal({2}, rowsOf(2))
        Assert.Equal({3}, rowsOf(3))

        Dim map = squareMap()
        Dim layer As DotSpatial.Symbology.FeatureLayer = map.Layers.Add(polys)
        map.ViewExtents = New Extent(0, 0, 100, 100)
        layer.Symbology = scheme
        Using bmp As New Bitmap(100, 100)
            map.DrawToBitmap(bmp, New Rectangle(0, 0, 100, 100))
            Dim colourAt = Function(i As Integer)
                               Dim p = map.ProjToPixel(New Coordinate(i * 20 + 10, 10))
                               Return bmp.GetPixel(p.X, p.Y).ToArgb()
                           End Function
            Assert.Equal({Color.Blue.ToArgb(), Color.Blue.ToArgb(), Colors.blendColors(Color.Blue, Color.Red, 0.5).ToArgb(), Color.Red.ToArgb(), Color.Lime.ToArgb()},
                         Enumerable.Range(0, 5).Select(colourAt))
        End Using
    End Sub

End Class
