Imports System.IO
Imports DotSpatial.Data
Imports DotSpatial.Projections
Imports DotSpatial.Topology
Imports TalneTro.Spatial
Imports topology
Imports Xunit

''' <summary>
''' topology's TIN and DCEL jobs, through the calls the program makes.
''' </summary>
Public Class TopologyTests

    Private Shared ReadOnly utm As ProjectionInfo = KnownCoordinateSystems.Projected.UtmNad1983.NAD1983UTMZone10N

    Private Shared Function tempDir() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "topology_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>
    ''' A closed polygon through the x, y pairs (clockwise with Y up, as a shapefile shell).
    ''' </summary>
    Private Shared Function ring(ParamArray xy() As Double) As Feature
        Dim c As New List(Of Coordinate)
        For i = 0 To xy.Length - 1 Step 2
            c.Add(New Coordinate(xy(i), xy(i + 1)))
        Next
        c.Add(New Coordinate(xy(0), xy(1)))
        Return New Feature(FeatureType.Polygon, c)
    End Function

    ''' <summary>
    ''' Polygons with a "name" column holding "p0", "p1", ...
    ''' </summary>
    Private Shared Function named(ParamArray feats() As Feature) As FeatureSet
        Dim fs As New FeatureSet(FeatureType.Polygon)
        fs.DataTable.Columns.Add("name", GetType(String))
        For i = 0 To feats.Length - 1
            fs.AddFeature(feats(i))
            fs.DataTable.Rows(i)("name") = "p" & i
        Next
        fs.Projection = utm
        Return fs
    End Function

    ''' <summary>
    ''' The square grid over (0, 0)-(20, 20) with side 10, as a TIN: corners at -5, 5, 15 and 25,
    ''' square centres at 0, 10 and 20.
    ''' </summary>
    Private Shared Function gridTIN() As cTriangularNetwork
        Dim grid As FeatureSet = cTopoBuilder.SquareTriangleGrid(New Extent(0, 0, 20, 20), 10, utm)
        Return cTopoBuilder.buildTINfromPolyFS(grid, 0.000001, Nothing, -1, 10000)
    End Function

    Private Shared Function nodeAt(T As cTriangularNetwork, x As Double, y As Double) As Integer
        Return Enumerable.Range(0, T.numNodes).First(Function(n) T.nodeCoordinate(n).X = x AndAlso T.nodeCoordinate(n).Y = y)
    End Function

    Private Shared Function ringOf(T As cTriangularNetwork, n As Integer) As List(Of geoPoint)
        Return T.nodeGeos(T.surroundingNodes(n))
    End Function

    Private Shared Sub assertWhole(T As cTriangularNetwork)
        Dim fault As Exception = cTINUtils.checkTopology(T)
        Assert.True(fault Is Nothing, If(fault Is Nothing, "", fault.Message))
        ' Euler for a triangulated disc: V - E + F = 1, F counting triangles only.
        Assert.Equal(1, T.numNodes - T.numEdges + T.numPolys)
    End Sub

    ' ==== jobs ====================================================================================

    <Fact>
    Public Sub equilateralGridBecomesATinWithOneTrianglePerPolygon()
        ' As Test_FeatureClassEdit joins them: a grid over an extent, then a TIN from its polygons.
        Dim grid As FeatureSet = cTopoBuilder.EquilateralTriangleGrid(New Extent(0, 0, 100, 100), 20, utm)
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
        Assert.Same(utm, TIN.prj)
    End Sub

    <Fact>
    Public Sub squareGridCoversItsExtentWithFourTrianglesPerSquare()
        Dim grid As FeatureSet = cTopoBuilder.SquareTriangleGrid(New Extent(0, 0, 20, 20), 10, utm)
        ' 3 x 3 squares of side 10 (30 wide), centred on the 20-wide extent.
        Assert.Equal(36, grid.NumRows)
        Assert.Equal({-5.0, -5.0, 25.0, 25.0}, {grid.Extent.MinX, grid.Extent.MinY, grid.Extent.MaxX, grid.Extent.MaxY})

        Dim T As cTriangularNetwork = cTopoBuilder.buildTINfromPolyFS(grid, 0.000001, Nothing, -1, 10000)
        Assert.Equal({25, 60, 36}, {T.numNodes, T.numEdges, T.numPolys})
        assertWhole(T)
        ' Every corner of the extent lies in a triangle.
        For Each c In {(0, 0), (0, 20), (20, 20), (20, 0)}
            Assert.NotEqual(-1, T.TriangleContainingPoint(c.Item1 + 0.5, c.Item2 + 0.25))
        Next
    End Sub

    <Fact>
    Public Sub polygonsBecomeADcelAndAreSavedBackWithTheirAttributes()
        ' As frmSimplification loads polygons (6 decimals) and saves them with the source table.
        Dim fs = named(ring(0, 0, 0, 2, 2, 2, 2, 0), ring(2, 0, 2, 2, 4, 2, 4, 0), ring(10, 0, 10, 3, 13, 3, 13, 0))
        Dim D As DoublyConnectedEdgeList = cTopoBuilder.buildDCELfromPolyFS(fs, Nothing, 6, 10000)
        Assert.Equal(3, D.numPolys)
        ' The shared side (2,0)-(2,2) is one edge between polygons 0 and 1.
        Dim inner = Enumerable.Range(0, D.numEdges).Single(Function(e) D.LPoly(e) > -1 AndAlso D.RPoly(e) > -1)
        Assert.Equal({0, 1}, {D.LPoly(inner), D.RPoly(inner)}.OrderBy(Function(p) p))
        Assert.True(D.nodeOnHull(D.FromNode(inner)))

        Dim dir = tempDir()
        Try
            D.savePolys(Path.Combine(dir, "polys.shp"), True, fs.DataTable, Nothing)
            Dim back As FeatureSet = TalneTro.dsUtils.FS.loadInFeatureMode(Path.Combine(dir, "polys.shp"))
            Assert.Equal(3, back.NumRows)
            For i = 0 To 2
                Assert.Equal("p" & i, back.DataTable.Rows(i)("name"))
                Assert.Equal(fs.GetFeature(i).Area(), back.GetFeature(i).Area(), 9)
                Assert.True(fs.GetFeature(i).Contains(New Feature(back.GetFeature(i).Envelope.ToExtent().Center)))
            Next
            Assert.Equal(1, back.DataTable.Rows(2)("NumParts"))
            Assert.Equal(utm.Name, back.Projection.Name)
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub pointsBecomeATinByHandAndFromAPointShapefile()
        Dim pts = {(0.0, 0.0), (10.0, 0.0), (10.0, 10.0), (0.0, 10.0), (4.0, 6.0), (7.0, 3.0), (15.0, 5.0), (5.0, 0.0), (3.0, 2.0)}
        Dim T As New cTriangularNetwork
        For Each p In pts
            T.addPoint(New Coordinate(p.Item1, p.Item2))
        Next
        ' 9 nodes, 6 of them on the hull ((5,0) lies on its side): 2n - 2 - h triangles.
        Assert.Equal(9, T.numNodes)
        Assert.Equal(2 * 9 - 2 - 6, T.numPolys)
        assertWhole(T)
        ' The triangles tile the hull: their areas add up to its area, 125.
        Dim area = Enumerable.Range(0, T.numPolys).Sum(Function(p) Math.Abs(BKGeom.polygonArea(T.nodeGeos(T.polyNodeIDs(p)))))
        Assert.Equal(125, area, 9)

        Dim dir = tempDir()
        Try
            Dim ptFS As New FeatureSet(FeatureType.Point) With {.Projection = utm}
            For Each p In pts
                ptFS.AddFeature(New Feature(New Coordinate(p.Item1, p.Item2)))
            Next
            ptFS.SaveAs(Path.Combine(dir, "pts.shp"), True)
            Dim L As New cTriangularNetwork
            L.loadTINfromPointShapefile(Path.Combine(dir, "pts.shp"), False)
            Assert.Equal({T.numNodes, T.numEdges, T.numPolys}, {L.numNodes, L.numEdges, L.numPolys})
            Assert.Equal(utm.Name, L.prj.Name)
            assertWhole(L)
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub tinSavedAsAnEdgeShapefileLoadsBackTheSame()
        Dim T = gridTIN()
        Dim dir = tempDir()
        Try
            T.saveEdges(Path.Combine(dir, "edges.shp"))
            Dim L As New cTriangularNetwork
            L.loadFromShapefile(Path.Combine(dir, "edges.shp"))
            Assert.Equal({T.numNodes, T.numEdges, T.numPolys}, {L.numNodes, L.numEdges, L.numPolys})
            For n = 0 To T.numNodes - 1
                Assert.Equal(T.nodeCoordinate(n).X, L.nodeCoordinate(n).X)
                Assert.Equal(T.nodeCoordinate(n).Y, L.nodeCoordinate(n).Y)
            Next
            ' The index is rebuilt, so point queries find the same triangles.
            Assert.Equal(T.TriangleContainingPoint(11, 3), L.TriangleContainingPoint(11, 3))
            Assert.Equal(utm.Name, L.prj.Name)
            assertWhole(L)
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub flipSplitAndMoveEditTheMeshInPlace()
        Dim T = gridTIN()
        ' The side (5,5)-(15,5) between two squares flips to the diagonal of the diamond round it,
        ' from centre (10,10) to centre (10,0).
        Dim c = nodeAt(T, 5, 5), k = nodeAt(T, 15, 5)
        Dim e = T.sharedEdge_nodes(c, k)
        Assert.True(T.flipEdge(e))
        Assert.Equal({nodeAt(T, 10, 0), nodeAt(T, 10, 10)}.OrderBy(Function(n) n), {T.FromNode(e), T.ToNode(e)}.OrderBy(Function(n) n))
        Assert.Equal(-1, T.sharedEdge_nodes(c, k))
        assertWhole(T)

        ' Splitting an interior edge adds a node at its middle, three edges and two triangles.
        Dim counts = {T.numNodes, T.numEdges, T.numPolys}
        Dim s = T.sharedEdge_nodes(nodeAt(T, 20, 10), nodeAt(T, 15, 15))
        Assert.True(T.splitEdge(s, Nothing, True))
        Assert.Equal({counts(0) + 1, counts(1) + 3, counts(2) + 2}, {T.numNodes, T.numEdges, T.numPolys})
        Assert.Equal(17.5, T.nodeCoordinate(T.numNodes - 1).X)
        assertWhole(T)

        ' Moving a node moves the ends of its edges and the index with it.
        Dim m = nodeAt(T, 0, 10)
        Assert.True(T.moveNode(m, 1, 11))
        For Each edge In T.nodeEdgeIDs(m)
            Dim at = If(T.FromNode(edge) = m, 0, 1)
            Assert.Equal(1.0, T.edgeFS.GetFeature(edge).Coordinates(at).X)
        Next
        Assert.Equal(m, T.nearestNodeID(1.1, 11.1))
        ' A hull node stays where it is.
        Assert.False(T.moveNode(nodeAt(T, -5, -5), -4, -4))
        assertWhole(T)
    End Sub

    <Fact>
    Public Sub subdivideAndSubsetMakeNewMeshes()
        Dim T = gridTIN()
        Dim PT As New TalneTro.Feedback.ProgressTracker(New System.Windows.Forms.Label, New System.Windows.Forms.ProgressBar)
        Dim S As cTriangularNetwork = T.subdivide(PT)
        ' Each triangle becomes four; each edge gets a midpoint node.
        Assert.Equal({T.numNodes + T.numEdges, 4 * T.numPolys}, {S.numNodes, S.numPolys})
        assertWhole(S)
        Dim U As cTriangularNetwork = S.unSubdivide()
        Assert.Equal({T.numNodes, T.numEdges, T.numPolys}, {U.numNodes, U.numEdges, U.numPolys})

        ' The four triangles of the square round (10,10): its five nodes, renumbered in the order
        ' given, eight edges.
        Dim sq = {nodeAt(T, 10, 10), nodeAt(T, 5, 5), nodeAt(T, 5, 15), nodeAt(T, 15, 15), nodeAt(T, 15, 5)}
        Dim B As cTriangularNetwork = T.subsetByNodes(sq)
        Assert.Equal({5, 8, 4}, {B.numNodes, B.numEdges, B.numPolys})
        Assert.Equal(10.0, B.nodeCoordinate(0).X)
        Assert.Equal(4, B.degree(0))
        assertWhole(B)
    End Sub

    <Fact>
    Public Sub eachSmoothingFunctionKeepsANodeInsideItsRing()
        Dim T = gridTIN()
        Dim n = nodeAt(T, 10, 10)
        Assert.True(T.moveNode(n, 13, 12))
        For Each f As eSmoothFunc In [Enum].GetValues(GetType(eSmoothFunc))
            Dim g As geoPoint = T.smoothNodeLoc(n, 1, f)
            Assert.True(BKGeom.pointInPolygon(g, ringOf(T, n)), f.ToString & " gave " & g.X & "," & g.Y)
            ' Half the weight moves the node half the way (random picks its own function).
            If f <> eSmoothFunc.random Then
                Dim h As geoPoint = T.smoothNodeLoc(n, 0.5, f)
                Assert.Equal((13 + g.X) / 2, h.X, 9)
                Assert.Equal((12 + g.Y) / 2, h.Y, 9)
            End If
        Next
        ' The square ring's kernel is the square itself, whose centre is (10,10).
        Assert.Equal(10, T.smoothNodeLoc(n, 1, eSmoothFunc.kernelCenter).X, 9)
    End Sub

    <Fact>
    Public Sub queriesFindTheTriangleNodeAndEdgeUnderAPoint()
        ' As frmMeshMaker's mouse handlers ask them.
        Dim T = gridTIN()
        Dim tri = T.TriangleContainingPoint(10, 13, 0.00000001, -1)
        Assert.Equal({nodeAt(T, 10, 10), nodeAt(T, 5, 15), nodeAt(T, 15, 15)}.OrderBy(Function(n) n), T.polyNodeIDs(tri).OrderBy(Function(n) n))
        Assert.Equal(tri, T.TriangleContainingPoint(10, 13, 0.00000001, 0))
        Assert.Equal(-1, T.TriangleContainingPoint(30, 27, 0.00000001, -1))
        Assert.Equal(nodeAt(T, 15, 15), T.nearestNodeID(14, 14))
        ' In the triangle, the top side is nearest; outside, a hull edge at the nearest hull node.
        Dim top = T.nearestEdgeID(10, 14, tri)
        Assert.Equal(15.0, T.nodeCoordinate(T.FromNode(top)).Y)
        Assert.Equal(15.0, T.nodeCoordinate(T.ToNode(top)).Y)
        Dim hull = T.nearestEdgeID(26, 0, -1)
        Assert.True(T.LPoly(hull) = -1 Or T.RPoly(hull) = -1)
        Assert.Equal(25.0, T.nodeCoordinate(T.FromNode(hull)).X)
        Assert.Equal(25.0, T.nodeCoordinate(T.ToNode(hull)).X)
    End Sub

    <Fact>
    Public Sub constrainedMeshKeepsPolygonOutlinesThroughTheMedialAxisFill()
        ' As frmMeshMaker's Load: the features, then the medial axis fill.
        Dim fs = named(ring(0, 0, 0, 10, 10, 10, 10, 0), ring(10, 0, 10, 10, 20, 5))
        Dim C As New cConstrainedTIN
        Dim failed = C.AddFeatureSet(fs, Nothing, 10)
        Assert.Empty(failed)
        Assert.Equal(5, C.numNodes)
        ' The six outline sides are locked; only the square's diagonal is free.
        Assert.Equal(6, cTINUtils.filterEdgesByConstraint(C, True).Count)
        Assert.Same(utm, C.prj)

        C.autoInsertMedialAxis(Nothing)
        Assert.True(C.numNodes > 5)
        assertWhole(C)
        ' The outlines are still locked: the locked edges add up to the two perimeters less the
        ' shared side.
        Dim locked = cTINUtils.filterEdgesByConstraint(C, True)
        Dim length = locked.Sum(Function(e) C.edgeLength(e))
        Assert.Equal(40 + 2 * Math.Sqrt(125), length, 6)
        ' No original corner moved.
        Assert.Equal(20.0, C.nodeCoordinate(4).X)
    End Sub

    <Fact>
    Public Sub meshToolsFilterBufferSplitFlipAndSmooth()
        ' As frmMeshMaker's buttons: a mesh from lines, then its tools.
        Dim lines As New FeatureSet(FeatureType.Line)
        lines.AddFeature(New Feature(FeatureType.Line, {New Coordinate(0, 0), New Coordinate(5, 3), New Coordinate(10, 0)}))
        lines.AddFeature(New Feature(FeatureType.Line, {New Coordinate(0, 6), New Coordinate(10, 6)}))
        Dim C As cConstrainedTIN = CType(cTINUtils.adaptiveTIN(lines), cConstrainedTIN)
        Assert.Equal(3, cTINUtils.filterEdgesByConstraint(C, True).Count)
        Dim all = Enumerable.Range(0, C.numEdges).ToList
        Assert.Equal(C.numEdges, cTINUtils.filterEdgesByConstraint(C, False).Count + 3)
        Dim hull = cTINUtils.filterEdgesByNullPoly(C, True)
        Assert.All(hull, Sub(e) Assert.True(C.LPoly(e) = -1 Or C.RPoly(e) = -1))
        Assert.Equal(C.numEdges, hull.Count + cTINUtils.filterEdgesByNullPoly(C, False).Count)

        ' One buffer node outside each side of the hull.
        Dim oldHull = C.nodeGeos(C.polyNodeIDs(-1))
        Dim nodes = C.numNodes
        cTINUtils.bufferTIN(C, 25, Nothing, 100)
        Assert.Equal(nodes + oldHull.Count, C.numNodes)
        For n = nodes To C.numNodes - 1
            Assert.False(BKGeom.pointInPolygon(C.nodeGeo(n), oldHull))
        Next
        assertWhole(C)

        ' Splitting the edges that face an angle over 100 degrees adds a node to each; a locked
        ' edge stays locked in both halves.
        Dim wide = cTINUtils.filterEdgesByAngle(C, 100, True)
        Assert.NotEmpty(wide)
        nodes = C.numNodes
        cTINUtils.splitEdges(C, wide, Nothing, 10)
        Assert.Equal(nodes + wide.Count, C.numNodes)
        Dim lockedLength = Function() cTINUtils.filterEdgesByConstraint(C, True).Sum(Function(e) C.edgeLength(e))
        Assert.Equal(10 + 2 * Math.Sqrt(34), lockedLength(), 6)
        ' Free edges between two locked nodes are split too, as Split Connected does.
        Dim connecting = cTINUtils.filterEdgesByNodeConstraint(C, True, True, cTINUtils.filterEdgesByConstraint(C, False))
        Assert.NotEmpty(connecting)
        nodes = C.numNodes
        cTINUtils.splitEdges(C, connecting, Nothing, 10)
        Assert.Equal(nodes + connecting.Count, C.numNodes)
        Assert.Empty(cTINUtils.filterEdgesByNodeConstraint(C, True, True, cTINUtils.filterEdgesByConstraint(C, False)))
        assertWhole(C)

        ' Flips that even out node degrees, never on a locked edge.
        Dim flips = cTINUtils.filterEdgesByFlipNodeEquality(C, 1, True)
        Assert.Equal(flips.Where(Function(e) Not C.edgeConstrained(e) AndAlso Not {C.FromNode(e), C.ToNode(e), C.leftNode(e), C.rightNode(e)}.Any(Function(n) C.nodeOnHull(n)) AndAlso C.edgeFlippable(e)).Count,
                     cTINUtils.flipEdges(C, flips, True, Nothing, 10))
        Assert.Equal(10 + 2 * Math.Sqrt(34), lockedLength(), 6)
        assertWhole(C)

        ' Smoothing moves free nodes only.
        Dim free = cTINUtils.filterNodesByConstraint(C, False)
        Dim lockedAt = cTINUtils.filterNodesByConstraint(C, True).Select(Function(n) C.nodeCoordinate(n).X).ToList
        Assert.True(cTINUtils.smoothNodes(C, free, eSmoothFunc.kernelCenter, Nothing, 10) > 0)
        Assert.Equal(lockedAt, cTINUtils.filterNodesByConstraint(C, True).Select(Function(n) C.nodeCoordinate(n).X).ToList)
        assertWhole(C)
    End Sub

End Class
