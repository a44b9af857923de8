Imports System.Drawing
Imports System.IO
Imports System.Web.Script.Serialization
Imports DotSpatial.Data
Imports DotSpatial.Projections
Imports DotSpatial.Topology
Imports TalneTro.Spatial
Imports Xunit
Imports conversion = TalneTro.dsUtils.conversion
Imports DsFS = TalneTro.dsUtils.FS

''' <summary>
''' TalneTro's feature-set jobs (dsUtils.FS and dsUtils.conversion), on shapefiles written through
''' FeatureSet.
''' </summary>
Partial Public Class TalneTroTests

    Private Shared Function square(x As Double, y As Double, side As Double) As List(Of Coordinate)
        ' Clockwise (Y up) and closed, as a shapefile shell.
        Return New List(Of Coordinate) From {New Coordinate(x, y), New Coordinate(x, y + side), New Coordinate(x + side, y + side),
                                             New Coordinate(x + side, y), New Coordinate(x, y)}
    End Function

    ''' <summary>
    ''' Feature 0: a square; feature 1: two squares (multipart). Columns name, id, share, flag.
    ''' </summary>
    Private Shared Function squaresFS() As FeatureSet
        Dim polys As New FeatureSet(FeatureType.Polygon)
        DsFS.addField(polys, "name", "")
        DsFS.addField(polys, "id", 0)
        DsFS.addField(polys, "share", 0.0)
        DsFS.addField(polys, "flag", False)
        polys.AddFeature(New Feature(FeatureType.Polygon, square(1, 1, 2)))
        polys.AddFeature(New MultiPolygon({New Polygon(New LinearRing(square(10, 1, 2))), New Polygon(New LinearRing(square(20, 1, 3)))}))
        polys.DataTable.Rows(0).ItemArray = {"a", 7, 0.25, True}
        polys.DataTable.Rows(1).ItemArray = {"b", 8, 1.5, False}
        polys.Name = "squares"
        polys.Projection = KnownCoordinateSystems.Projected.UtmNad1983.NAD1983UTMZone10N
        Return polys
    End Function

    ''' <summary>
    ''' A square with a square hole (counter-clockwise) as one feature.
    ''' </summary>
    Private Shared Function holedSquare() As Feature
        Dim hole = square(2, 2, 1)
        hole.Reverse()
        Return New Feature(New Polygon(New LinearRing(square(0, 0, 5)), {New LinearRing(hole)}))
    End Function

    Private Shared Function tempDir() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "talnetro_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    <Fact>
    Public Sub LoadInFeatureModeReadsWhatWasSaved()
        Dim dir = tempDir()
        Try
            Dim file = Path.Combine(dir, "squares.shp")
            Dim polys = squaresFS()
            polys.AddFeature(holedSquare())
            polys.SaveAs(file, True)
            Dim back = DsFS.loadInFeatureMode(file)
            Assert.Equal(FeatureType.Polygon, back.FeatureType)
            Assert.Equal("squares", back.Name)
            Assert.Equal("NAD_1983_UTM_Zone_10N", back.Projection.Name)
            Assert.Equal(3, back.NumRows)
            Assert.Equal({GetType(String), GetType(Integer), GetType(Double), GetType(Boolean)},
                         back.DataTable.Columns.Cast(Of DataColumn).Select(Function(c) c.DataType))
            Assert.Equal(New Object() {"b", 8, 1.5, False}, back.GetFeature(1).DataRow.ItemArray)
            Assert.Equal(2, back.GetFeature(1).NumGeometries)
            Assert.Equal(1, CType(back.GetFeature(2).GetBasicGeometryN(0), IPolygon).NumHoles)
            For i = 0 To 2
                Assert.Equal(i, back.GetFeature(i).Fid)
                Assert.Equal(polys.GetFeature(i).Coordinates.Select(Function(c) (c.X, c.Y)),
                             back.GetFeature(i).Coordinates.Select(Function(c) (c.X, c.Y)))
            Next
            Assert.Equal(23.0, back.Extent.MaxX)

            ' Points and lines, without a projection.
            Dim pts = DsFS.pointFS({New PointF(1, 2), New PointF(3, 4)})
            pts.SaveAs(Path.Combine(dir, "pts.shp"), True)
            Dim ptsBack = DsFS.loadInFeatureMode(Path.Combine(dir, "pts.shp"))
            Assert.Equal(FeatureType.Point, ptsBack.FeatureType)
            Assert.Null(ptsBack.Projection)
            Assert.Equal(3.0, ptsBack.GetFeature(1).Coordinates(0).X)
            Dim lines = DsFS.moveVecFS({New PointF(0, 0), New PointF(5, 5)}, {New PointF(1, 1), New PointF(6, 7)})
            lines.SaveAs(Path.Combine(dir, "lines.shp"), True)
            Dim linesBack = DsFS.loadInFeatureMode(Path.Combine(dir, "lines.shp"))
            Assert.Equal(FeatureType.Line, linesBack.FeatureType)
            Assert.Equal(7.0, linesBack.GetFeature(1).Coordinates(1).Y)
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub CopiesOfFeatureSetsAndFeatures()
        Dim polys = squaresFS()
        Dim copy = DsFS.DuplicateFeatureSet(polys)
        Assert.Equal(2, copy.NumRows)
        Assert.Equal(polys.DataTable.Rows(1).ItemArray, copy.DataTable.Rows(1).ItemArray)
        Assert.Equal(2, copy.GetFeature(1).NumGeometries)
        Assert.Same(polys.Projection, copy.Projection)
        copy.GetFeature(1).Coordinates(6).X = 99
        Assert.Equal(20.0, polys.GetFeature(1).Coordinates(6).X)

        Dim lines = DsFS.moveVecFS({New PointF(0, 0)}, {New PointF(1, 1)})
        Assert.Equal(1, DsFS.DuplicateFeatureSet(lines).NumRows)

        Dim dup = DsFS.duplicatePolyFeature(holedSquare())
        Dim g As IPolygon = dup.GetBasicGeometryN(0)
        Assert.Equal(1, g.NumHoles)
        Assert.Equal({2.0, 2.0, 3.0}, g.Holes(0).Coordinates.Take(3).Select(Function(c) c.Y))
        Assert.Null(DsFS.duplicatePolyFeature(lines.GetFeature(0)))

        Dim rebuilt = polys
        DsFS.rebuildFeatureSet(rebuilt)
        Assert.NotSame(polys, rebuilt)
        Assert.Equal("b", rebuilt.GetFeature(1).DataRow("name"))
        Assert.Equal(FeatureType.Polygon, rebuilt.FeatureType)
    End Sub

    <Fact>
    Public Sub EditsOfFeatureSets()
        Dim polys = squaresFS()
        Assert.Equal(4, DsFS.addField(polys, "extra", 1L))
        Assert.Equal(GetType(Long), polys.DataTable.Columns(4).DataType)
        Assert.Equal(-1, DsFS.addField(polys, "none", Nothing))
        Assert.Equal(-1, DsFS.addField(polys, "", 1))
        Assert.Throws(Of DuplicateNameException)(Function() DsFS.addField(polys, "id", 1))

        DsFS.editMoveCoordinate(polys, 1, 5, New Coordinate(11, 0))
        Assert.Equal((11.0, 0.0), (polys.GetFeature(1).Coordinates(5).X, polys.GetFeature(1).Coordinates(5).Y))
        polys.InvalidateVertices()
        Assert.Equal(11.0, polys.Vertex(2 * 10))

        Dim ins = New List(Of List(Of DsFS.sVertexInsertion)) From {
            New List(Of DsFS.sVertexInsertion) From {New DsFS.sVertexInsertion With {.priorVertexID = 1, .newCoord = New PointF(1, 2)},
                                                      New DsFS.sVertexInsertion With {.priorVertexID = 3, .newCoord = New PointF(3, 2)}},
            New List(Of DsFS.sVertexInsertion)}
        Dim more As FeatureSet = DsFS.insertVerticesIntoFS(polys, ins)
        Assert.Equal({1.0, 2.0, 3.0, 3.0, 2.0, 1.0, 1.0}, more.GetFeature(0).Coordinates.Select(Function(c) c.Y))
        Assert.Equal(10, more.GetFeature(1).NumPoints)
        Assert.Equal(polys.DataTable.Rows(0).ItemArray, more.DataTable.Rows(0).ItemArray)

        Dim vecs = DsFS.moveVecFS({New PointF(0, 0), New PointF(5, 5), New PointF(9, 9)}, {New PointF(1, 1), New PointF(6, 7)})
        Assert.Equal(2, vecs.NumRows)
        Assert.Equal(FeatureType.Line, vecs.GetFeature(0).FeatureType)
        Dim pts = DsFS.pointFS({New PointF(1, 2), New PointF(3, 4)})
        Assert.Equal({3.0, 4.0}, {pts.GetFeature(1).Coordinates(0).X, pts.GetFeature(1).Coordinates(0).Y})
    End Sub

    <Fact>
    Public Sub PartsRingsAndVertices()
        Dim holed = holedSquare()
        Dim mp = DsFS.featureToMultiPoly(holed)
        Assert.Equal(5, mp.polys(0).shell.Length)
        Assert.Equal(New geoPoint(3, 2), mp.polys(0).holes(0)(1))
        Dim again = DsFS.multiPolyToFeature(mp)
        Assert.Equal(holed.Coordinates.Select(Function(c) (c.X, c.Y)), again.Coordinates.Select(Function(c) (c.X, c.Y)))
        Assert.Null(DsFS.featureToMultiPoly(New Feature(FeatureType.Line, square(0, 0, 1))).polys)

        Dim shell As IPolygon = holed.GetBasicGeometryN(0)
        Assert.True(DsFS.ringIsClockwise(shell.Shell))
        Assert.False(DsFS.ringIsClockwise(shell.Holes(0)))

        Dim polys = squaresFS()
        polys.InitializeVertices()
        Dim fromSet = DsFS.featureVertices(polys, 1)
        Dim fromFeature = DsFS.featureVertices(CType(polys.GetFeature(1), Feature))
        Assert.Equal(10, fromSet.Length)
        Assert.Equal(fromFeature, fromSet)
        Assert.Equal(20.0, fromSet(5).X)

        ' Parts end at 4 and 9: a polygon wraps within its part, a line stops.
        Dim two As Feature = polys.GetFeature(1)
        Assert.Equal(5, DsFS.nextVertex(two, 9))
        Assert.Equal(0, DsFS.nextVertex(two, 4))
        Assert.Equal(3, DsFS.nextVertex(two, 2))
        Assert.Equal(-1, DsFS.nextVertex(New Feature(FeatureType.Line, square(0, 0, 1)), 4))
    End Sub

    <Fact>
    Public Sub GeoJSONOfAFeatureSet()
        Dim polys = squaresFS()
        polys.DataTable.Columns.Remove("flag")
        Dim json = DsFS.featureSetToGeoJSON(polys)
        Dim doc = CType(New JavaScriptSerializer().DeserializeObject(json), Dictionary(Of String, Object))
        Assert.Equal("FeatureCollection", doc("type"))
        Assert.Equal("squares", doc("name"))
        Dim feats = CType(doc("features"), Object())
        Assert.Equal(2, feats.Length)
        Dim first = CType(feats(0), Dictionary(Of String, Object))
        Dim props = CType(first("properties"), Dictionary(Of String, Object))
        Assert.Equal("a", props("name"))
        Assert.Equal(7, props("id"))
        Assert.Equal(0.25D, props("share"))
        Dim geom = CType(CType(feats(1), Dictionary(Of String, Object))("geometry"), Dictionary(Of String, Object))
        Assert.Equal("MultiPolygon", geom("type"))
        Dim parts = CType(geom("coordinates"), Object())
        Assert.Equal(2, parts.Length)
        Assert.Equal(New Object() {20, 1}, CType(CType(CType(parts(1), Object())(0), Object())(0), Object()))
    End Sub

    <Fact>
    Public Sub ConversionsBetweenGeometryForms()
        Dim box = conversion.extentToPoly(New Extent(0, 0, 4, 2))
        Assert.Equal(FeatureType.Polygon, box.FeatureType)
        Assert.Equal(8.0, box.Area())
        Dim x(), y() As Double
        conversion.featureToXYArrays(box, x, y)
        Assert.Equal({0.0, 0.0, 4.0, 4.0, 0.0}, x)
        Assert.Equal({0.0, 2.0, 2.0, 0.0, 0.0}, y)
        conversion.ringToXYarrays(CType(box.GetBasicGeometryN(0), IPolygon).Shell, x, y)
        Assert.Equal(5, y.Length)
        Assert.Equal(x, conversion.xArray(box.Coordinates.ToArray))
        Assert.Equal(y, conversion.yArray(box.Coordinates.ToArray))

        Dim coords = {New Coordinate(1.5, 2.5), New Coordinate(3, 4)}
        Assert.Equal(New PointF(1.5, 2.5), conversion.getPointF(coords(0)))
        Dim pf = conversion.pointFArray(coords)
        Assert.Equal(pf, conversion.pointFArray({1.5, 3.0}, {2.5, 4.0}))
        Assert.Null(conversion.pointFArray(CType(Nothing, Coordinate())))
        Dim geos = conversion.geoList(coords)
        Assert.Equal(geos, conversion.geoList(pf))
        Assert.Equal(New geoPoint(3, 4), geos(1))
        Assert.Equal(coords.Select(Function(c) (c.X, c.Y)), conversion.coordList(geos).Select(Function(c) (c.X, c.Y)))
        Assert.Equal(coords.Select(Function(c) (c.X, c.Y)), conversion.coordList(pf).Select(Function(c) (c.X, c.Y)))

        Dim pts = conversion.ptIndexToPointFS({New conversion.FSptInfo With {.X = 1, .Y = 2, .PtID = 0, .ShpID = 3, .PartNum = 1, .nextID = 0, .prevID = 0}})
        Assert.Equal(FeatureType.Point, pts.FeatureType)
        Assert.Equal(New Object() {0, 3, 1, 0, 0, 1.0, 2.0}, pts.DataTable.Rows(0).ItemArray)

        Dim polys = squaresFS()
        conversion.replaceFeatureCoords(polys, 0, square(5, 5, 1))
        Assert.Equal(5.0, polys.Vertex(0))
        Assert.Equal(6.0, polys.Extent.MaxY)
    End Sub

    <Fact>
    Public Sub PointIndexOfPolygonRings()
        ' Feature 0: an anticlockwise square with its closing vertex repeated twice; feature 1: a
        ' clockwise square with an anticlockwise hole.
        Dim ccw = square(0, 0, 2)
        ccw.Reverse()
        ccw.Add(New Coordinate(0, 0))
        Dim polys As New FeatureSet(FeatureType.Polygon)
        polys.AddFeature(New Feature(FeatureType.Polygon, ccw))
        polys.AddFeature(holedSquare())

        Dim idx = conversion.FStoPtIndex(polys, Nothing, 6)
        Assert.Equal(12, idx.Length)
        Dim rings = idx.GroupBy(Function(p) (p.ShpID, p.PartNum)).ToList
        Assert.Equal({(0, 0), (1, 0), (1, 1)}, rings.Select(Function(g) g.Key))
        For Each ring In rings
            ' Each ring is a closed loop of four distinct vertices, shells clockwise and holes not.
            Dim ids = ring.Select(Function(p) p.PtID).ToList
            Assert.Equal(4, ids.Count)
            For Each p In ring
                Assert.Equal(p.PtID, idx(p.nextID).prevID)
                Assert.Contains(p.nextID, ids)
            Next
            Dim area = polygonArea(ring.Select(Function(p) New geoPoint(p.X, p.Y)))
            Assert.Equal(If(ring.Key.PartNum = 0, 1, -1), Math.Sign(area))
        Next
    End Sub

End Class
