Imports System.IO
Imports DotSpatial.Data
Imports DotSpatial.Projections
Imports DotSpatial.Topology
Imports TalneTro.Feedback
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
        ' Rows of height 8.66 from y = -1 reach past the top of a 20-high extent.
        Dim small As Extent = cTopoBuilder.EquilateralTriangleGrid(New Extent(0, 0, 20, 20), 10, utm).Extent
        Assert.True(small.MinX <= 0 And small.MinY <= 0 And small.MaxX >= 20 And small.MaxY >= 20, small.MaxY.ToString)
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
        ' As frmSimplification loads polygons (6 decimals) and saves them with the source table:
        ' two squares side by side, a square with a hole, and in the hole an island that has a
        ' second part farther off.
        Dim holed As New Polygon(New LinearRing(ring(10, 0, 10, 10, 20, 10, 20, 0).Coordinates), {New LinearRing(ring(13, 3, 17, 3, 17, 7, 13, 7).Coordinates)})
        Dim island As New MultiPolygon({New Polygon(New LinearRing(ring(14, 4, 14, 6, 16, 6, 16, 4).Coordinates)), New Polygon(New LinearRing(ring(30, 0, 30, 3, 33, 3, 33, 0).Coordinates))})
        Dim fs = named(ring(0, 0, 0, 2, 2, 2, 2, 0), ring(2, 0, 2, 2, 4, 2, 4, 0), New Feature(holed), New Feature(island))
        Dim D As DoublyConnectedEdgeList = cTopoBuilder.buildDCELfromPolyFS(fs, Nothing, 6, 10000)
        Assert.Equal(4, D.numPolys)
        ' The shared side (2,0)-(2,2) is the one edge between two polygons.
        Dim inner = Enumerable.Range(0, D.numEdges).Single(Function(e) D.LPoly(e) > -1 AndAlso D.RPoly(e) > -1)
        Assert.Equal({0, 1}, {D.LPoly(inner), D.RPoly(inner)}.OrderBy(Function(p) p))
        Assert.True(D.nodeOnHull(D.FromNode(inner)))
        ' Round every polygon and the void, each edge is the one before the next.
        For p = -1 To D.numPolys - 1
            For Each e In D.polyEdgeIDs(p)
                Assert.Equal(e, D.prevEdgeAroundPoly(D.nextEdgeAroundPoly(e, p), p))
            Next
        Next

        Dim dir = tempDir()
        Try
            D.savePolys(Path.Combine(dir, "polys.shp"), True, fs.DataTable, Nothing)
            Dim back As FeatureSet = TalneTro.dsUtils.FS.loadInFeatureMode(Path.Combine(dir, "polys.shp"))
            Assert.Equal(4, back.NumRows)
            For i = 0 To 3
                Assert.Equal("p" & i, back.DataTable.Rows(i)("name"))
                Assert.Equal(fs.GetFeature(i).Area(), back.GetFeature(i).Area(), 9)
            Next
            Assert.Equal({1, 1, 2, 2}, Enumerable.Range(0, 4).Select(Function(i) CInt(back.DataTable.Rows(i)("NumParts"))))
            Assert.False(back.GetFeature(2).Contains(New Feature(New Coordinate(15, 5))))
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
        ' Delaunay: across every inner edge the two opposite angles add up to 180 degrees or less.
        For e = 0 To T.numEdges - 1
            If T.LPoly(e) > -1 And T.RPoly(e) > -1 Then
                Dim a = T.nodeGeo(T.FromNode(e)), b = T.nodeGeo(T.ToNode(e))
                Assert.True(BKGeom.angle(T.nodeGeo(T.leftNode(e)), a, b, True, True) + BKGeom.angle(T.nodeGeo(T.rightNode(e)), a, b, True, True) <= 180.01, e.ToString)
            End If
        Next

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
        Dim O = T.copyTIN(), triangles = Function(W As cTriangularNetwork) Enumerable.Range(0, W.numPolys).Select(Function(p) String.Join(",", W.polyNodeIDs(p).OrderBy(Function(n) n))).ToList
        Dim was = triangles(O)
        Assert.True(T.flipEdge(e))
        Assert.Equal({nodeAt(T, 10, 0), nodeAt(T, 10, 10)}.OrderBy(Function(n) n), {T.FromNode(e), T.ToNode(e)}.OrderBy(Function(n) n))
        Assert.Equal(-1, T.sharedEdge_nodes(c, k))
        assertWhole(T)
        ' Flipping the spokes beside it too leaves the copy's triangles as they were.
        T.flipEdge(T.sharedEdge_nodes(nodeAt(T, 10, 10), c))
        T.flipEdge(T.sharedEdge_nodes(nodeAt(T, 10, 10), k))
        Assert.Equal(was, triangles(O))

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
    Public Sub extendedNeighborsAreCountedInRingsOfEdges()
        ' Round the centre (10,10): its four corners, then the sixteen nodes two edges away, all
        ' but the grid's four outer corners.
        Dim T = gridTIN()
        Dim ring2 = T.nodeExtendedNeighbors(nodeAt(T, 10, 10), 2, False)
        Assert.Equal(16, ring2.Count)
        Assert.All(ring2, Sub(nb) Assert.Equal(2.0, nb.distance))
        Assert.Equal(21, T.nodeExtendedNeighbors(nodeAt(T, 10, 10), 2).Count)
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
        ' The nearest locked edge, as the Simplifier's error metrics ask: from (3, 4) the square's
        ' left side. The search's ring wraps round nodes of the fill on its way out.
        Dim nearest = Threading.Tasks.Task.Run(Function() cTINUtils.nearestConstrainedEdge(New geoPoint(3, 4), C))
        Assert.True(nearest.Wait(10000))
        Assert.Equal(3.0, nearest.Result.distance, 9)
    End Sub

    <Fact>
    Public Sub meshToolsFilterBufferSplitFlipAndSmooth()
        ' As frmMeshMaker's buttons: a mesh from lines, then its tools.
        Dim lines As New FeatureSet(FeatureType.Line)
        lines.AddFeature(New Feature(FeatureType.Line, {New Coordinate(0, 0), New Coordinate(5, 3), New Coordinate(10, 0)}))
        lines.AddFeature(New Feature(FeatureType.Line, {New Coordinate(0, 6), New Coordinate(10, 6)}))
        Dim C As cConstrainedTIN = CType(cTINUtils.adaptiveTIN(lines), cConstrainedTIN)
        Assert.Equal(3, cTINUtils.filterEdgesByConstraint(C, True).Count)
        Assert.Equal(C.numEdges, cTINUtils.filterEdgesByConstraint(C, False).Count + 3)
        ' The edges whose flip would join two locked nodes.
        Assert.All(cTINUtils.filterEdgesByFlipNodeConstraint(C, True, True), Sub(e) Assert.True(C.nodeConstrained(C.leftNode(e)) And C.nodeConstrained(C.rightNode(e))))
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
        ' Two more rings, as the medial axis fill lays, bring the lines' nodes inside.
        cTINUtils.bufferTIN(C, 40, Nothing, 100)
        cTINUtils.bufferTIN(C, 45, Nothing, 100)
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

        ' Flips that even out node degrees, away from the hull and never on a locked edge.
        Dim flips = cTINUtils.filterEdgesByFlipNodeEquality(C, 1, True)
        Assert.All(flips, Sub(e) Assert.True(C.LPoly(e) > -1 And C.RPoly(e) > -1))
        Dim flipped = cTINUtils.flipEdges(C, flips, True, Nothing, 10)
        Assert.InRange(flipped, 1, flips.Count)
        Assert.Equal(10 + 2 * Math.Sqrt(34), lockedLength(), 6)
        assertWhole(C)

        ' Smoothing moves free nodes only.
        Dim free = cTINUtils.filterNodesByConstraint(C, False)
        Dim lockedAt = cTINUtils.filterNodesByConstraint(C, True).Select(Function(n) C.nodeCoordinate(n).X).ToList
        Assert.True(cTINUtils.smoothNodes(C, free, eSmoothFunc.kernelCenter, Nothing, 10) > 0)
        Assert.Equal(lockedAt, cTINUtils.filterNodesByConstraint(C, True).Select(Function(n) C.nodeCoordinate(n).X).ToList)
        assertWhole(C)
    End Sub

    ' ==== faults on the jobs' paths ===============================================================

    <Fact>
    Public Sub polygonFSGivesEachPolygonItsOwnRowWhenOneIsDropped()
        ' As frmSimplification saves: the simplified edge shapes go into the DCEL, then savePolys
        ' writes the polygons with the source table. Here polygon 1, a bump on polygon 0 bounded
        ' by two edges, collapses when its outer edge is simplified to a straight line.
        Dim fs = named(ring(0, 0, 0, 2, 2, 2, 2, 0), ring(2, 0, 2, 2, 3, 1), ring(5, 0, 5, 2, 7, 2, 7, 0))
        Dim D As DoublyConnectedEdgeList = cTopoBuilder.buildDCELfromPolyFS(fs, Nothing, 6, 10000)
        Dim bump = Enumerable.Range(0, D.numEdges).Single(Function(e) D.edgeFS.GetFeature(e).Coordinates.Any(Function(c) c.X = 3))
        Dim ends = D.edgeFS.GetFeature(bump).Coordinates
        D.edgeFS.GetFeature(bump).Coordinates = {ends.First, ends.Last}
        Dim out As FeatureSet = D.polygonFS(fs.DataTable, Nothing)
        Assert.Equal(2, out.NumRows)
        Assert.Equal("p0", out.DataTable.Rows(0)("name"))
        Assert.Equal(4.0, out.GetFeature(1).Area(), 9)
        Assert.Equal("p2", out.DataTable.Rows(1)("name"))
    End Sub

    <Fact>
    Public Sub constrainedTinReadsItsLocksByNameFromAnyEdgeFile()
        ' As frmMeshMaker's Load TIN, which takes any edge shapefile.
        Dim C As New cConstrainedTIN
        C.AddFeatureSet(named(ring(0, 0, 0, 10, 10, 10, 10, 0)), Nothing, 10)
        Dim locked = cTINUtils.filterEdgesByConstraint(C, True)
        Dim T = gridTIN()
        ' A cartogram's edge file has a Boolean column "Exclude" where a mesh has "constraind".
        T.edgeFS.DataTable.Columns.Add(New System.Data.DataColumn("Exclude", GetType(Boolean)) With {.DefaultValue = True})
        Dim dir = tempDir()
        Try
            C.saveEdges(Path.Combine(dir, "mesh.shp"))
            Dim L As New cConstrainedTIN
            L.loadFromShapefile(Path.Combine(dir, "mesh.shp"))
            Assert.Equal(locked, cTINUtils.filterEdgesByConstraint(L, True))

            T.saveEdges(Path.Combine(dir, "carto.shp"))
            L = New cConstrainedTIN
            L.loadFromShapefile(Path.Combine(dir, "carto.shp"))
            Assert.Empty(cTINUtils.filterEdgesByConstraint(L, True))
            ' The lock can be set on a file that had none.
            Assert.True(L.constrainNodes(L.FromNode(0), L.ToNode(0)))
            Assert.True(L.edgeConstrained(0))
            Assert.False(L.flipEdge(0))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub smoothNodesMovesEachNodeByTheFunctionItIsGiven()
        ' The square centres touch only corners, so smoothing one leaves the others' rings as
        ' they were. Each is first pushed off its centre.
        Dim T = gridTIN()
        Dim centres = Enumerable.Range(0, T.numNodes).Where(Function(n) T.degree(n) = 4 AndAlso Not T.nodeOnHull(n)).ToList
        Assert.Equal(9, centres.Count)
        For i = 0 To centres.Count - 1
            Dim c = T.nodeCoordinate(centres(i))
            T.moveNode(centres(i), c.X + 1 + i / 4, c.Y + 2 - i / 3)
        Next
        Dim funcs = {eSmoothFunc.kernelCenter, eSmoothFunc.spring, eSmoothFunc.angleWeightedSpring}
        Dim targets = centres.Select(Function(n) funcs.Select(Function(f) T.smoothNodeLoc(n, 1, f)).ToList).ToList
        For Each f In funcs
            Dim S = T.copyTIN()
            cTINUtils.smoothNodes(S, centres, f, Nothing, 10)
            For i = 0 To centres.Count - 1
                Assert.Equal(targets(i)(f).X, S.nodeCoordinate(centres(i)).X, 9)
                Assert.Equal(targets(i)(f).Y, S.nodeCoordinate(centres(i)).Y, 9)
            Next
        Next
        ' random picks a function for each node.
        Rnd(-1)
        Randomize(5)
        cTINUtils.smoothNodes(T, centres, eSmoothFunc.random, Nothing, 10)
        Dim used As New HashSet(Of Integer)
        For i = 0 To centres.Count - 1
            Dim at = T.nodeCoordinate(centres(i))
            used.Add(targets(i).FindIndex(Function(g) Math.Abs(g.X - at.X) < 0.000000001 AndAlso Math.Abs(g.Y - at.Y) < 0.000000001))
        Next
        Assert.DoesNotContain(-1, used)
        Assert.True(used.Count > 1)
    End Sub

    <Fact>
    Public Sub subsetOfEveryHullNodeKeepsTheTriangleNumbers()
        Dim T = gridTIN()
        Dim S = T.subsetByNodes(Enumerable.Range(0, T.numNodes))
        Assert.Equal({T.numNodes, T.numEdges, T.numPolys}, {S.numNodes, S.numEdges, S.numPolys})
        For p = 0 To T.numPolys - 1
            Assert.Equal(T.polyNodeIDs(p).OrderBy(Function(n) n), S.polyNodeIDs(p).OrderBy(Function(n) n))
        Next
    End Sub

    <Fact>
    Public Sub nearestNodeIDIsTheNodeWhateverOrderTheIndexWasBuiltIn()
        ' A cartogram builds its map TIN's index in random order (createTransformation).
        Dim T = gridTIN()
        T.updateNodeIndex(True)
        For n = 0 To T.numNodes - 1
            Dim c = T.nodeCoordinate(n)
            Assert.Equal(n, T.nearestNodeID(c.X + 0.1, c.Y))
        Next
    End Sub

    <Fact>
    Public Sub buildAndAddPointRefuseWhatTheyCannotMesh()
        ' A lone triangle's ring is one edge of four coordinates, which a TIN cannot hold.
        Dim one As New FeatureSet(FeatureType.Polygon)
        one.AddFeature(ring(0, 0, 0, 1, 1, 0))
        Assert.Null(cTopoBuilder.buildTINfromPolyFS(one, 0.000001, Nothing, -1, 10000))
        ' A point within the tolerance box of a node, or a third point on the first edge.
        Dim T As New cTriangularNetwork
        T.addPoint(New Coordinate(0, 0))
        T.addPoint(New Coordinate(10, 0))
        Assert.Equal(-1, T.addPoint(New Coordinate(0.000008, -0.000008)))
        Assert.Equal(-1, T.addPoint(New Coordinate(4, 0)))
        Assert.Equal({2, 1, 0}, {T.numNodes, T.numEdges, T.numPolys})
        Assert.Equal(2, T.addPoint(New Coordinate(4, 3)))
    End Sub

    <Fact>
    Public Sub editsThatWouldBreakTheMeshOrALockAreRefused()
        Dim T = gridTIN()
        Assert.False(T.flipEdge(T.polyEdgeIDs(-1)(0)))
        ' The spoke from the centre (10,10) to (5,5) would flip to a diagonal through the centre.
        Dim n = nodeAt(T, 10, 10)
        Assert.False(T.flipEdge(T.sharedEdge_nodes(n, nodeAt(T, 5, 5))))
        ' With the centre pulled to (7,7), the quad round that spoke is not convex.
        Assert.True(T.moveNode(n, 7, 7))
        Assert.False(T.flipEdge(T.sharedEdge_nodes(n, nodeAt(T, 5, 5))))
        ' Past its ring the node would turn triangles over.
        Assert.False(T.moveNode(n, 16, 7))
        Assert.Equal(7.0, T.nodeCoordinate(n).X)
        assertWhole(T)
        ' A broken link is reported, not thrown.
        T.NextForward(0) = T.numEdges - 1
        Assert.NotNull(cTINUtils.checkTopology(T))

        ' A locked edge is not flipped and its nodes do not move, until it is unlocked.
        Dim C As New cConstrainedTIN
        Dim corners As New FeatureSet(FeatureType.Point)
        For Each q In {(0, 0), (0, 10), (10, 10), (10, 0)}
            corners.AddFeature(New Feature(New Coordinate(q.Item1, q.Item2)))
        Next
        C.AddFeatureSet(corners)
        Dim line As New FeatureSet(FeatureType.Line)
        line.AddFeature(New Feature(FeatureType.Line, {New Coordinate(3, 5), New Coordinate(7, 5)}))
        C.AddFeatureSet(line)
        Dim a = nodeAt(C, 3, 5), e = C.sharedEdge_nodes(a, nodeAt(C, 7, 5))
        Assert.True(C.edgeConstrained(e))
        Assert.False(C.edgeFlippable(e))
        Assert.False(C.flipEdge(e))
        Assert.False(C.moveNode(a, 3.5, 5))
        ' A line across it cannot be locked: its node pair is handed back.
        line = New FeatureSet(FeatureType.Line)
        line.AddFeature(New Feature(FeatureType.Line, {New Coordinate(5, 2), New Coordinate(5, 8)}))
        Dim failed = C.AddFeatureSet(line)
        Assert.Equal({nodeAt(C, 5, 2), nodeAt(C, 5, 8)}, {failed.Single.Item1, failed.Single.Item2})
        Assert.True(C.edgeConstrained(e))
        C.edgeConstrained(e) = False
        Assert.True(C.moveNode(a, 3.5, 5))
    End Sub

End Class

''' <summary>
''' topology's cartogram jobs (cCartogram, cCartogramUtils, cCageTransform, cMedialAxis), through
''' the calls Mesh Maker and the studio make.
''' </summary>
Public Class TopologyCartogramTests

    Private Shared ReadOnly prj As ProjectionInfo = KnownCoordinateSystems.Projected.UtmNad1983.NAD1983UTMZone10N
    Private Shared ReadOnly PT As New ProgressTracker(Nothing, Nothing)

    ''' <summary>
    ''' Row k of the triangle grid that New cCartogram(0..100 square, side 20) lays: y = -2 + k·10√3.
    ''' </summary>
    Private Shared Function Y(k As Integer) As Double
        Return -2 + k * 10 * Math.Sqrt(3)
    End Function

    ''' <summary>
    ''' Three districts drawn on that grid's nodes: A (left, below row 3) and B (right) meet along a
    ''' zigzag (38,Y0)-(48,Y1)-(38,Y2)-(48,Y3); C is everything above row 3. POP is 100, 100, 200.
    ''' </summary>
    Private Shared Function districts() As FeatureSet
        Dim rings As Double()() = {
            New Double() {-2, Y(0), -2, Y(3), 48, Y(3), 38, Y(2), 48, Y(1), 38, Y(0)},
            New Double() {38, Y(0), 48, Y(1), 38, Y(2), 48, Y(3), 108, Y(3), 108, Y(0)},
            New Double() {-2, Y(3), -2, Y(6), 108, Y(6), 108, Y(3), 48, Y(3)}}
        Dim fs As New FeatureSet(FeatureType.Polygon) With {.Name = "districts", .Projection = prj}
        fs.DataTable.Columns.Add("POP", GetType(Double))
        For r = 0 To 2
            Dim xy = rings(r)
            Dim coords As New List(Of Coordinate)
            For i = 0 To xy.Length - 1 Step 2
                coords.Add(New Coordinate(xy(i), xy(i + 1)))
            Next
            coords.Add(New Coordinate(xy(0), xy(1)))
            fs.AddFeature(New Feature(FeatureType.Polygon, coords))
            fs.DataTable.Rows(r)("POP") = If(r = 2, 200, 100)
        Next
        Return fs
    End Function

    Private Shared Function gridCartogram() As cCartogram
        Return New cCartogram(New Extent(0, 0, 100, 100), 20.0, prj)
    End Function

    ''' <summary>
    ''' The node standing at (x, y), found by its coordinates.
    ''' </summary>
    Private Shared Function nodeAt(T As cTriangularNetwork, x As Double, yy As Double) As Integer
        For n = 0 To T.numNodes - 1
            Dim c As Coordinate = T.nodeCoordinate(n)
            If Math.Abs(c.X - x) < 0.001 AndAlso Math.Abs(c.Y - yy) < 0.001 Then Return n
        Next
        Return -1
    End Function

    Private Shared Function newFolder() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "carto_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    Private Shared Sub near(expected As Coordinate, actual As Coordinate, Optional tol As Double = 0.000001)
        Assert.True(Math.Abs(expected.X - actual.X) < tol AndAlso Math.Abs(expected.Y - actual.Y) < tol,
                    $"expected ({expected.X}, {expected.Y}), got ({actual.X}, {actual.Y})")
    End Sub

    <Fact>
    Public Sub meshOnAnExtentIsEditedAndUndoneGroupByGroup()
        Dim C As cCartogram = gridCartogram()
        Assert.Equal(42, C.cartogramTIN.numNodes)
        Assert.Equal("", C.topologyErrorReport())
        C.markNodesOnPolygonBoundaries(districts(), 0.01)
        C.markVertexPolygons(districts())

        ' Split the edge between (38,Y4) and (58,Y4) at its middle on both sides.
        Dim a As Integer = nodeAt(C.mapTIN, 38, Y(4)), b As Integer = nodeAt(C.mapTIN, 58, Y(4))
        Dim E As Integer = C.mapTIN.sharedEdge_nodes(a, b)
        Dim newN As Integer = C.splitEdge(E, New geoPoint(48, Y(4)), New geoPoint(48, Y(4)))
        Assert.Equal(42, newN)
        Assert.Equal(43, C.mapTIN.numNodes)
        Assert.Equal("", C.topologyErrorReport())

        ' Nudge (58,Y4) on the cartogram, then iron around it: one undo group.
        Dim o As New Coordinate(58, Y(4))
        Assert.Empty(C.moveNodes({b}, New List(Of Coordinate) From {New Coordinate(62, Y(4) + 3)}, False))
        near(New Coordinate(62, Y(4) + 3), C.cartogramTIN.nodeCoordinate(b))
        near(o, C.mapTIN.nodeCoordinate(b))
        C.ironInteriorNodes()
        Assert.NotEqual(62, C.cartogramTIN.nodeCoordinate(b).X)
        Assert.True(C.numActions(True) > 2)
        Assert.Equal(2, C.numActions())

        Dim xt As Extent = C.Undo(PT)
        Assert.True(xt.Contains(o))
        Assert.Equal(1, C.numActions())
        For n = 0 To C.mapTIN.numNodes - 1
            near(C.mapTIN.nodeCoordinate(n), C.cartogramTIN.nodeCoordinate(n))
        Next

        C.Undo(PT)
        Assert.False(C.undoAvailable())
        Assert.Equal(42, C.mapTIN.numNodes)
        Assert.Equal(42, C.cartogramTIN.numNodes)
        Assert.Equal("", C.topologyErrorReport())

        ' Ironing with its default grouping on the empty stack: the bottom move is grouped too.
        C.ironUnboundNeighbors(nodeAt(C.mapTIN, 48, Y(3)))
        Assert.True(C.undoAvailable())
        C.ironInteriorNodes()
    End Sub

    ''' <summary>
    ''' The grid turned 20° clockwise: buildTRN lays a lattice from (58,Y2) along its edge nearest
    ''' to +x, so every node off the hull stays where it stands.
    ''' </summary>
    <Fact>
    Public Sub regularMeshRebuiltAsALatticeStaysWhereItIs()
        Dim C As cCartogram = gridCartogram()
        Dim fixedNode As Integer = nodeAt(C.mapTIN, 58, Y(2))
        Dim a As Double = -20 * Math.PI / 180
        For n = 0 To C.mapTIN.numNodes - 1
            Dim p As Coordinate = C.mapTIN.nodeCoordinate(n)
            C.mapTIN.editMoveNode(n, New Coordinate(p.X * Math.Cos(a) - p.Y * Math.Sin(a), p.X * Math.Sin(a) + p.Y * Math.Cos(a)), Nothing)
        Next
        C.buildTRN(fixedNode)
        For n = 0 To C.mapTIN.numNodes - 1
            If Not C.mapTIN.nodeOnHull(n) Then near(C.mapTIN.nodeCoordinate(n), C.cartogramTIN.nodeCoordinate(n))
        Next
    End Sub

    ''' <summary>
    ''' Flipping an inner edge of the grid reports success and recounts the four nodes round it:
    ''' the old ends lose an edge, the new ends gain one.
    ''' </summary>
    <Fact>
    Public Sub flippedCartogramEdgeRecountsTheSurplusOfItsNodes()
        Dim C As cCartogram = gridCartogram()
        Dim E As Integer = C.mapTIN.sharedEdge_nodes(nodeAt(C.mapTIN, 38, Y(2)), nodeAt(C.mapTIN, 58, Y(2)))
        Dim ends = {C.mapTIN.FromNode(E), C.mapTIN.ToNode(E)}
        Assert.Equal("success", C.flipCartogramEdge(E))
        Assert.Equal({-1, -1, 1, 1}, ends.Concat({C.mapTIN.FromNode(E), C.mapTIN.ToNode(E)}).Select(Function(n) C.nodeSurplus(n)))
    End Sub

    ''' <summary>
    ''' The pattern-A chain stops at the hull, where an edge has a triangle on one side only: from
    ''' a hull edge it finds no pattern, and after a seed flip it flips the edges along row 2 up to
    ''' the hull edge on the right.
    ''' </summary>
    <Fact>
    Public Sub flipPatternChainStopsAtTheHull()
        Dim C As cCartogram = gridCartogram()
        Dim T As cTriangularNetwork = C.mapTIN
        Dim rowEdge = Function(x As Double) T.sharedEdge_nodes(nodeAt(T, x, Y(2)), nodeAt(T, x + 10, Y(1)))
        Dim hullEdge As Integer = T.sharedEdge_nodes(nodeAt(T, 108, Y(2)), nodeAt(T, 108, Y(1)))
        Assert.Equal("unable to find flip pattern", C.FlipPatternAExtended(hullEdge))
        Assert.Equal("success", C.flipCartogramEdge(rowEdge(18)))
        Assert.Equal("success - last edge flipped: " & hullEdge, C.FlipPatternAExtended(rowEdge(38)))
        Assert.Equal({-1, -1, -1}, {38, 58, 78}.Select(rowEdge))
        Assert.Null(cTINUtils.checkTopology(T))
    End Sub

    <Fact>
    Public Sub meshMakerExportOpensInTheStudioAndKeepsItsMoves()
        ' Mesh Maker: a constrained mesh of the districts, exported as New cCartogram(TIN, TIN).
        Dim TIN As New cConstrainedTIN
        TIN.AddFeatureSet(districts(), PT, 10)
        TIN.autoInsertMedialAxis(Nothing)
        Dim dir As String = newFolder()
        Dim file1 As String = Path.Combine(dir, "mesh.cbf")
        Assert.True(New cCartogram(TIN, TIN).saveTransformation(file1, True))

        ' Studio: open it, show it, mark the district edges, move a node and save again.
        Dim C As New cCartogram(file1, PT)
        Assert.Equal(TIN.numNodes, C.mapTIN.numNodes)
        Assert.Equal(TIN.numNodes, C.cartogramTIN.numNodes)
        Assert.Equal("", C.topologyErrorReport())
        Assert.True(C.setDisplayMaps(New DotSpatial.Controls.Map, New DotSpatial.Controls.Map, PT))
        C.markNodesFromEdgeField("constraind")
        Dim j As Integer = nodeAt(C.mapTIN, 48, Y(3))
        Assert.True(C.nodeOnPolyBoundary(j))
        Assert.True(C.nodeIsJunction(j))

        Dim n As Integer = C.cartogramTIN.TriangleContainingPoint(20, 80)
        n = C.cartogramTIN.polyNodeIDs(n)(0)
        Dim o As Coordinate = C.cartogramTIN.nodeCoordinate(n)
        Dim moved As New Coordinate(o.X + 0.5, o.Y - 0.25)
        Assert.Empty(C.moveNodes({n}, New List(Of Coordinate) From {moved}, False))
        Dim file2 As String = Path.Combine(dir, "moved.cbf")
        Assert.True(C.saveTransformation(file2, True))
        Assert.Equal({file1, file2}, Directory.GetFileSystemEntries(dir).OrderBy(Function(f) f))

        Dim C2 As New cCartogram(file2, PT)
        near(moved, C2.cartogramTIN.nodeCoordinate(n))
        near(o, C2.mapTIN.nodeCoordinate(n))
        Assert.Equal(1, C2.numActions())
        C2.Undo(PT)
        near(o, C2.cartogramTIN.nodeCoordinate(n))
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub featuresCoordinatesAndShapefilesGoFromMapToCartogram()
        Dim C As cCartogram = gridCartogram()
        Dim n As Integer = nodeAt(C.mapTIN, 48, Y(1))
        C.moveNodes({n}, New List(Of Coordinate) From {New Coordinate(52, Y(1))}, False)

        ' A node's own place goes to its new place; a point a quarter of the way to (58,Y2) keeps
        ' that share of the moved triangle.
        Dim guess As Integer = -1
        near(New Coordinate(52, Y(1)), C.transformCoordinate(New Coordinate(48, Y(1)), guess))
        Dim q As New Coordinate(48 + 2.5, Y(1) + (Y(2) - Y(1)) / 4)
        Dim qt As New Coordinate(52 + (58 - 52) / 4, q.Y)
        near(qt, C.transformCoordinate(q, guess))
        Dim g As geoPoint = cCartogramUtils.transform(New geoPoint(q.X, q.Y), C.mapTIN, C.cartogramTIN, guess)
        near(qt, New Coordinate(g.X, g.Y), 0.0001)

        ' Point, line and polygon sets: the same place for the same vertex.
        For Each ft In {FeatureType.Point, FeatureType.Line, FeatureType.Polygon}
            Dim fs As New FeatureSet(ft) With {.Projection = prj}
            Dim coords As New List(Of Coordinate) From {q, New Coordinate(30, 30), New Coordinate(60, 60), New Coordinate(q.X, q.Y)}
            If ft = FeatureType.Point Then coords = coords.Take(1).ToList
            fs.AddFeature(New Feature(ft, coords))
            Dim tfs As FeatureSet = C.transformFeatureSet(fs)
            near(qt, tfs.GetFeature(0).Coordinates(0))
            Assert.Same(prj, tfs.Projection)
        Next

        ' A shapefile keeps its attributes.
        Dim dir As String = newFolder()
        Dim pts As New FeatureSet(FeatureType.Point) With {.Projection = prj}
        pts.DataTable.Columns.Add("NAME", GetType(String))
        pts.AddFeature(New Feature(q))
        pts.DataTable.Rows(0)("NAME") = "q"
        pts.SaveAs(Path.Combine(dir, "in.shp"), True)
        Assert.True(C.transformShapefile(Path.Combine(dir, "in.shp"), Path.Combine(dir, "out.shp")))
        Dim outFS As FeatureSet = TalneTro.dsUtils.FS.loadInFeatureMode(Path.Combine(dir, "out.shp"))
        near(qt, outFS.GetFeature(0).Coordinates(0))
        Assert.Equal("q", outFS.DataTable.Rows(0)("NAME"))
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>
    ''' fastTransformFS redoes an earlier transform of two lines in place, each time from the map's
    ''' vertices; the vertex off the mesh keeps its place.
    ''' </summary>
    <Fact>
    Public Sub fastTransformRedoesAnEarlierTransformInItsVertexArray()
        Dim C As cCartogram = gridCartogram()
        Dim fs As New FeatureSet(FeatureType.Line) With {.Projection = prj}
        For Each x In {44.0, 50.0}
            fs.AddFeature(New Feature(FeatureType.Line, {New Coordinate(x, 20), New Coordinate(x + 3, 30), New Coordinate(200, 50)}))
        Next
        Dim tfs As FeatureSet = cCartogram.FScopy(fs)
        C.moveNodes({nodeAt(C.mapTIN, 48, Y(1))}, New List(Of Coordinate) From {New Coordinate(52, Y(1))}, False)
        C.fastTransformFS(fs, tfs)
        C.fastTransformFS(fs, tfs)
        Dim guess As Integer = -1, k As Integer = 0
        For Each v In fs.Features.SelectMany(Function(f) f.Coordinates)
            near(C.transformCoordinate(v, guess), New Coordinate(tfs.Vertex(k), tfs.Vertex(k + 1)))
            k += 2
        Next
    End Sub

    ''' <summary>
    ''' A cage round (58,Y4) whose middle is nudged by (3, 2), as a nudge tool hands it on.
    ''' </summary>
    Private Shared Function nudge(C As cCartogram, method As cCageTransform.eTransformMethod, Optional actionStart As Date = Nothing) As cCageTransform
        Dim src As New cTriangularNetwork
        For Each p In {New Coordinate(36, 52), New Coordinate(80, 52), New Coordinate(80, 84), New Coordinate(36, 84), New Coordinate(58, Y(4))}
            src.addPoint(p)
        Next
        Dim trg As cTriangularNetwork = src.copyTIN
        trg.moveNode(nodeAt(src, 58, Y(4)), 61, Y(4) + 2, False, False, True)
        Return New cCageTransform(src, trg, C, method, actionStart:=actionStart)
    End Function

    <Theory>
    <InlineData(cCageTransform.eTransformMethod.simpleOnMap, True, False)>
    <InlineData(cCageTransform.eTransformMethod.simpleOnMapB, True, False)>
    <InlineData(cCageTransform.eTransformMethod.optimalOnMap, True, False)>
    <InlineData(cCageTransform.eTransformMethod.simpleOnCartogram, False, True)>
    <InlineData(cCageTransform.eTransformMethod.optimalOnCartogram, False, True)>
    <InlineData(cCageTransform.eTransformMethod.simpleOnBoth, True, True)>
    Public Sub cageTransformMovesTheChosenSideAndUndoes(method As cCageTransform.eTransformMethod, mapMoves As Boolean, cartMoves As Boolean)
        Dim C As cCartogram = gridCartogram()
        Dim n As Integer = nodeAt(C.mapTIN, 58, Y(4))
        Dim cage As cCageTransform = nudge(C, method)
        Assert.Empty(cage.solve())
        Assert.Empty(cage.apply())
        Dim dm As Coordinate = C.mapTIN.nodeCoordinate(n), dc As Coordinate = C.cartogramTIN.nodeCoordinate(n)
        ' The cartogram follows the nudge; the map moves the other way to the same effect.
        Assert.Equal(mapMoves, dm.X <> 58)
        Assert.Equal(cartMoves, dc.X <> 58)
        If cartMoves Then Assert.True(dc.X > 58 AndAlso dc.Y > Y(4))
        If mapMoves AndAlso Not cartMoves Then Assert.True(dm.X < 58 AndAlso dm.Y < Y(4))
        Assert.Equal(1, C.numActions())
        C.Undo(PT)
        near(New Coordinate(58, Y(4)), C.mapTIN.nodeCoordinate(n))
        near(New Coordinate(58, Y(4)), C.cartogramTIN.nodeCoordinate(n))
    End Sub

    ''' <summary>
    ''' The fit on the map holds its hull nodes where the map has them: a map lying 1000 to the
    ''' right of its cartogram answers a nudge as the map lying under it does, 1000 to the right.
    ''' </summary>
    <Fact>
    Public Sub optimalFitOnAMapAwayFromItsCartogramMovesItTheSame()
        Dim C As cCartogram = gridCartogram()
        Dim S As New cCartogram(New cCartogram(New Extent(1000, 0, 1100, 100), 20.0, prj).mapTIN, gridCartogram().cartogramTIN)
        For Each K In {C, S}
            Dim cage As cCageTransform = nudge(K, cCageTransform.eTransformMethod.optimalOnMap)
            Assert.Empty(cage.solve())
            Assert.Empty(cage.apply())
        Next
        For n = 0 To C.mapTIN.numNodes - 1
            Dim m As Coordinate = S.mapTIN.nodeCoordinate(n)
            near(C.mapTIN.nodeCoordinate(n), New Coordinate(m.X - 1000, m.Y), 0.0001)
        Next
    End Sub

    <Fact>
    Public Sub districtBoundariesGiveJunctionsSpokesPathsAndANewMesh()
        Dim C As cCartogram = gridCartogram()
        Dim D As FeatureSet = districts()
        C.markNodesOnPolygonBoundaries(D, 0.01)
        Dim at = Function(x As Double, k As Integer) nodeAt(C.mapTIN, x, Y(k))
        ' On the boundaries: the zigzag and row 3; off them: the rest of the interior.
        For Each n In {at(38, 2), at(48, 1), at(28, 3), at(48, 3), at(68, 3), at(88, 3)}
            Assert.True(C.nodeOnPolyBoundary(n))
        Next
        For Each n In {at(28, 1), at(58, 2), at(18, 4), at(58, 4), at(48, 5)}
            Assert.False(C.nodeOnPolyBoundary(n))
        Next
        Assert.Equal(cCartogram.eNodeType.boundVertex, C.nodeType(at(68, 3)))
        Assert.Equal(cCartogram.eNodeType.boundJunction, C.nodeType(at(48, 3)))
        Assert.Equal(cCartogram.eNodeType.exteriorBoundary, C.nodeType(at(108, 3)))
        Assert.Equal(cCartogram.eNodeType.unboundJunction, C.nodeType(at(58, 4)))
        Assert.Equal({1, 2}, C.boundToPolys(at(68, 3)))
        Assert.Equal({0, 2}, C.boundToPolys(at(28, 3)))

        ' From (68,Y3) the boundary runs to the junctions on each side.
        Dim spokes = C.boundSpokes(at(68, 3)).Select(Function(s) String.Join(",", s))
        Assert.Equal({$"{at(68, 3)},{at(48, 3)}", $"{at(68, 3)},{at(88, 3)}"}, spokes.OrderBy(Function(s) s))

        ' Row 4 is free of boundaries, so the shortest way along it is straight.
        Assert.Equal({at(18, 4), at(38, 4), at(58, 4), at(78, 4)}, cCartogramUtils.shortestPath(C, at(18, 4), at(78, 4)))

        ' A new mesh for the districts, placed through this cartogram.
        C.moveNodes({at(58, 4)}, New List(Of Coordinate) From {New Coordinate(60, Y(4) + 1)}, False)
        Dim R As cCartogram = cCartogramUtils.rebuildCartogram(C, D, PT)
        Assert.Equal(R.mapTIN.numNodes, R.cartogramTIN.numNodes)
        Assert.Equal("", R.topologyErrorReport())
        Dim guess As Integer = -1
        For k = 0 To R.mapTIN.numNodes - 1
            near(C.transformCoordinate(R.mapTIN.nodeCoordinate(k), guess), R.cartogramTIN.nodeCoordinate(k), 0.0001)
        Next
    End Sub

    <Fact>
    Public Sub sizeRatiosAndAreaColours()
        Dim C As cCartogram = gridCartogram()
        ' Push the zigzag's (48,Y1) into B, so A grows and B shrinks on the cartogram.
        C.moveNodes({nodeAt(C.mapTIN, 48, Y(1))}, New List(Of Coordinate) From {New Coordinate(53, Y(1))}, False)
        Dim src As FeatureSet = districts()
        Dim cart As FeatureSet = C.transformFeatureSet(src)
        Assert.Equal(3, cart.NumRows)

        Dim total, err As Double
        cCartogram.updateLogSizeRatios(src, cart, "POP", C.logRatioField, total, err)
        Assert.Equal(400, total)
        Dim areas = Enumerable.Range(0, 3).Select(Function(i) cart.GetFeature(i).Area).ToArray
        Dim expectedErr As Double = 0
        For i = 0 To 2
            Dim share As Double = areas(i) / areas.Sum, popShare As Double = src.DataTable.Rows(i)("POP") / 400
            Assert.Equal(Math.Log(share / popShare), CDbl(cart.DataTable.Rows(i)(C.logRatioField)), 9)
            Assert.Equal(cart.DataTable.Rows(i)(C.logRatioField), src.DataTable.Rows(i)(C.logRatioField))
            expectedErr += Math.Abs(share - popShare) / 2
        Next
        Assert.Equal(expectedErr, err, 9)

        ' Eleven classes; every district falls in exactly one of them.
        Dim scheme As DotSpatial.Symbology.PolygonScheme = C.areaSymbology(cart, legendRatio:=1.05)
        Assert.Equal(11, scheme.Categories.Count)
        Assert.Equal(3, scheme.Categories.Sum(Function(k) cart.DataTable.Select(k.FilterExpression).Length))
        Assert.Equal("within 1.050x correct size", scheme.Categories(5).LegendText)
    End Sub

    <Fact>
    Public Sub medialAxisDensifiesFeaturesAndSavesItsMesh()
        Dim MA As New cMedialAxis(New List(Of FeatureSet) From {districts()})
        MA.densifyFeatures(30)
        Assert.True(MA.insertPtFS.NumRows > 0)
        Assert.Equal(MA.insertPtFS.NumRows, MA.insertPtFS.DataTable.Rows.Count)
        ' The points put after one vertex run away from it in their insertion order.
        Dim D As FeatureSet = districts()
        For Each g In MA.insertPtFS.DataTable.Rows.Cast(Of DataRow).GroupBy(Function(r) (CInt(r("FeatID")), CInt(r("PriorVertexID"))))
            Dim v As Coordinate = D.Features(g.Key.Item1).Coordinates(g.Key.Item2)
            Dim away = g.OrderBy(Function(r) CInt(r("InsertSeq"))).Select(Function(r) Math.Abs(CDbl(r("X")) - v.X) + Math.Abs(CDbl(r("Y")) - v.Y)).ToList
            Assert.Equal(away.OrderBy(Function(x) x), away)
        Next
        Dim dir As String = newFolder()
        Assert.True(MA.saveToFolder(dir))
        Dim tri As FeatureSet = TalneTro.dsUtils.FS.loadInFeatureMode(Path.Combine(dir, "Triangles.shp"))
        Assert.Equal(MA.TriangleFS.NumRows, tri.NumRows)
        Assert.True(File.Exists(Path.Combine(dir, "FeatureNodes.shp")))
        Assert.True(File.Exists(Path.Combine(dir, "FeatureEdges.shp")))
        Assert.False(MA.saveToFolder(Path.Combine(dir, "missing")))
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub refusedMovesLeaveNoTraceAndGroupsUndoTogetherAfterAReload()
        Dim C As cCartogram = gridCartogram()
        Dim n As Integer = nodeAt(C.mapTIN, 58, Y(4)), m As Integer = nodeAt(C.mapTIN, 68, Y(3))
        Assert.Null(C.Undo(PT))
        ' Unpaired positions, or a move that folds triangles over, move nothing and record nothing.
        Assert.Empty(C.moveNodes({n, m}, New List(Of Coordinate) From {New Coordinate(60, 70)}, False))
        Assert.NotEmpty(C.moveNodes({n}, New List(Of Coordinate) From {New Coordinate(58, Y(2))}, False))
        near(New Coordinate(58, Y(4)), C.cartogramTIN.nodeCoordinate(n))
        Assert.False(C.undoAvailable())

        ' A map move with a cartogram move grouped onto it, then a move of its own.
        C.moveNodes({n}, New List(Of Coordinate) From {New Coordinate(59, Y(4))}, True)
        C.moveNodes({m}, New List(Of Coordinate) From {New Coordinate(69, Y(3))}, False, True)
        C.moveNodes({n}, New List(Of Coordinate) From {New Coordinate(57, Y(4))}, False)
        Dim dir As String = newFolder()
        C.saveTransformation(Path.Combine(dir, "t.cbf"))
        Dim C2 As New cCartogram(Path.Combine(dir, "t.cbf"), PT)
        Assert.Equal(2, C2.numActions())
        Assert.Equal(3, C2.numActions(True))
        C2.Undo(PT)
        near(New Coordinate(58, Y(4)), C2.cartogramTIN.nodeCoordinate(n))
        near(New Coordinate(59, Y(4)), C2.mapTIN.nodeCoordinate(n))
        near(New Coordinate(69, Y(3)), C2.cartogramTIN.nodeCoordinate(m))
        C2.Undo(PT)
        near(New Coordinate(58, Y(4)), C2.mapTIN.nodeCoordinate(n))
        near(New Coordinate(68, Y(3)), C2.cartogramTIN.nodeCoordinate(m))
        Assert.False(C2.undoAvailable())
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub savingWithoutOverwriteKeepsTheFileAndLeavesNothingBehind()
        Dim dir As String = newFolder()
        Dim f As String = Path.Combine(dir, "t.cbf")
        File.WriteAllText(f, "keep")
        Assert.False(gridCartogram().saveTransformation(f, False))
        Assert.Equal("keep", File.ReadAllText(f))
        Assert.Equal({f}, Directory.GetFileSystemEntries(dir))
        ' Nor is a zip that cannot be written, here over a folder of the file's name.
        Directory.CreateDirectory(f & "2")
        Assert.False(gridCartogram().saveTransformation(f & "2"))
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub actionHistoriesAreCountedAndMatchedByUserAction()
        Dim C As cCartogram = gridCartogram()
        For Each x In {57.0, 59.0, 60.0}
            C.moveNodes({nodeAt(C.mapTIN, 58, Y(4))}, New List(Of Coordinate) From {New Coordinate(x, Y(4))}, False, x = 60)
        Next
        Dim A As List(Of cCartogram.IAction) = C.actionStack.ToList
        Assert.Equal(2, cCartogramUtils.countUserActions(A))
        ' A run shorter than what follows its start in A.
        Assert.Equal(1, cCartogramUtils.actionMatchIndex(A, A.Skip(1).Take(1)))
        Assert.Equal(0, cCartogramUtils.actionMatchIndex(A, A.Take(2)))
        Assert.Equal(-1, cCartogramUtils.actionMatchIndex(A, {A(1), A(0)}))
        ' A run that starts at A's last action and goes on past it.
        Assert.Equal(-1, cCartogramUtils.actionMatchIndex(A, {A(2), A(0)}))
    End Sub

    <Fact>
    Public Sub cageMovesCarryTheirTimeAndAnUnsolvedMethodMovesNothing()
        Dim C As cCartogram = gridCartogram()
        Dim cage As cCageTransform = nudge(C, cCageTransform.eTransformMethod.simpleOnCartogram, Now.AddSeconds(-75))
        cage.solve()
        Assert.Empty(cage.apply())
        Dim fields() As String = C.actionStack.Peek.Description.Split(","c)
        Assert.InRange(Val(fields(8)), 75, 600)
        Assert.Equal("cage", fields(9).Trim)

        Dim mixed As cCageTransform = nudge(C, cCageTransform.eTransformMethod.optimalMixed)
        Assert.Null(mixed.solve())
        Assert.Empty(mixed.apply())
        Assert.Equal(1, C.numActions())

        ' On one triangle every working node is on the hull: the fit on the map has nothing to solve.
        Dim T As New cTriangularNetwork
        For Each p In {New Coordinate(0, 0), New Coordinate(120, 0), New Coordinate(58, Y(4))}
            T.addPoint(p)
        Next
        Dim one As New cCartogram(T, Nothing)
        Dim fit As cCageTransform = nudge(one, cCageTransform.eTransformMethod.optimalOnMap)
        Assert.Null(fit.solve())
        Assert.Empty(fit.apply())
        Assert.Equal(0, one.numActions())
    End Sub

    <Fact>
    Public Sub pointsOffTheMeshOrInExcludedTrianglesStayPut()
        Dim C As cCartogram = gridCartogram()
        ' Exclude the hull triangle (-2,Y2), (-2,Y3), (18,Y2), then move its inner corner.
        Dim hullEdge As Integer = C.mapTIN.sharedEdge_nodes(nodeAt(C.mapTIN, -2, Y(2)), nodeAt(C.mapTIN, -2, Y(3)))
        C.edgeExcluded(hullEdge) = True
        Assert.True(C.edgeExcluded(hullEdge))
        C.moveNodes({nodeAt(C.mapTIN, 18, Y(2))}, New List(Of Coordinate) From {New Coordinate(22, Y(2))}, False)
        Dim guess As Integer = -1
        Dim inside As New Coordinate(4, Y(2) + 5)
        near(inside, C.transformCoordinate(inside, guess))
        near(New Coordinate(200, 50), C.transformCoordinate(New Coordinate(200, 50), guess))
        ' Next door, the move shows; a set with any vertex off the mesh or excluded gives Nothing.
        Assert.NotEqual(18.0, C.transformCoordinate(New Coordinate(18, Y(2) + 7), guess).X)
        For Each off In {New Coordinate(200, 50), inside}
            Dim fs As New FeatureSet(FeatureType.Line)
            fs.AddFeature(New Feature(FeatureType.Line, {New Coordinate(50, 50), off}))
            Assert.Null(C.transformFeatureSet(fs))
        Next
        ' As a shapefile, such a set is not carried either.
        Dim dir As String = newFolder()
        Dim lines As New FeatureSet(FeatureType.Line) With {.Projection = prj}
        lines.AddFeature(New Feature(FeatureType.Line, {New Coordinate(50, 50), inside}))
        lines.SaveAs(Path.Combine(dir, "in.shp"), True)
        Assert.False(C.transformShapefile(Path.Combine(dir, "in.shp"), Path.Combine(dir, "out.shp")))
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub pathsKeepOffBoundariesAndKernelCentresNeedANode()
        Dim C As cCartogram = gridCartogram()
        C.markNodesOnPolygonBoundaries(districts(), 0.01)
        Dim at = Function(x As Double, k As Integer) nodeAt(C.mapTIN, x, Y(k))
        ' From A to B every way crosses the zigzag; a path may still end on it, or cross when allowed.
        Assert.Empty(cCartogramUtils.shortestPath(C, at(28, 1), at(68, 1)))
        Assert.Equal({at(28, 1), at(48, 1)}, cCartogramUtils.shortestPath(C, at(28, 1), at(48, 1)))
        Assert.Equal({at(28, 1), at(48, 1), at(68, 1)}, cCartogramUtils.shortestPath(C, at(28, 1), at(68, 1), True, False))
        For Each bad In {-1, C.cartogramTIN.numNodes}
            Assert.True(C.boundKernelCenter(bad) = Nothing)
            Assert.Equal(cCartogram.eNodeType.invalid, C.nodeType(bad))
        Next
    End Sub

    <Fact>
    Public Sub densifyingAgainProposesTheSamePointsAfresh()
        Dim MA As New cMedialAxis(New List(Of FeatureSet) From {districts()})
        MA.densifyFeatures(30)
        Dim first As Integer = MA.insertPtFS.NumRows
        MA.densifyFeatures(30)
        Assert.Equal(first, MA.insertPtFS.NumRows)
        Assert.Equal(6, MA.insertPtFS.DataTable.Columns.Count)
    End Sub

    <Fact>
    Public Sub areaColoursNeedTheRatioFieldAndRatioOneIsOneClass()
        Dim C As cCartogram = gridCartogram()
        Dim cart As FeatureSet = C.transformFeatureSet(districts())
        Assert.Null(C.areaSymbology(cart, legendRatio:=2))
        Dim total, err As Double
        cCartogram.updateLogSizeRatios(districts(), cart, "POP", C.logRatioField, total, err)
        Dim scheme As DotSpatial.Symbology.PolygonScheme = C.areaSymbology(cart, legendRatio:=1)
        Assert.Equal("no error", scheme.Categories.Single.LegendText)
    End Sub

End Class
