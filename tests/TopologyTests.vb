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
        ' With the centre (10,10) pulled to (7,7), the quad round its spoke to (5,5) is not convex.
        Dim n = nodeAt(T, 10, 10)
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
