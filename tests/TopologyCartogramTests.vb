Imports System.IO
Imports DotSpatial.Data
Imports DotSpatial.Projections
Imports DotSpatial.Topology
Imports TalneTro.Feedback
Imports TalneTro.Spatial
Imports topology
Imports Xunit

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
