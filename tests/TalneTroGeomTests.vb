Imports System.Drawing
Imports System.Windows.Forms
Imports SpatialIndexing
Imports TalneTro.Spatial
Imports Xunit

''' <summary>
''' TalneTro's geometry, point index and collapsible group, through the members the other parts
''' call.
''' </summary>
Public Class TalneTroGeomTests

    Private Shared Function P(x As Double, y As Double) As geoPoint
        Return New geoPoint(x, y)
    End Function

    <Fact>
    Public Sub distanceAngleAndAreaKeepTheClockwiseSign()
        Assert.Equal(5.0, BKGeom.distance(P(0, 0), P(3, 4)), 9)
        ' Polyline length: three sides of a closed 3-4-5 ring, or two plus closeRing.
        Assert.Equal(12.0, BKGeom.distance({P(0, 0), P(3, 0), P(3, 4), P(0, 0)}), 9)
        Assert.Equal(12.0, BKGeom.distance({0.0, 3, 3}, {0.0, 0, 4}, True), 9)

        ' Clockwise rings (Y up) are positive, as FS.ringIsClockwise and the DCEL shells read them.
        Dim cw = {P(0, 0), P(0, 1), P(1, 1), P(1, 0)}
        Assert.Equal(1.0, BKGeom.polygonArea(cw), 9)
        Assert.Equal(-1.0, BKGeom.polygonArea(cw.Reverse()), 9)
        Assert.Equal(1.0, BKGeom.polygonArea({0.0, 1, 1, 0, 0}, {0.0, 0, 1, 1, 0}, True), 9)
        Assert.Equal(0.5, BKGeom.triangleArea(P(0, 0), P(0, 1), P(1, 0)), 9)

        ' Signed angles turn counter-clockwise from the first ray, so the corners of a clockwise
        ' triangle, taken as (corner, previous, next), are positive and add up to pi.
        Assert.Equal(90.0, BKGeom.angle(P(0, 0), P(1, 0), P(0, 1), True, False), 9)
        Assert.Equal(-90.0, BKGeom.angle(P(0, 0), P(0, 1), P(1, 0), True, False), 9)
        Assert.Equal(90.0, BKGeom.angle(P(0, 0), P(0, 1), P(1, 0), True, True), 9)
        Dim sum As Double = 0
        For k = 0 To 2
            sum += BKGeom.angle(cw(k), cw((k + 2) Mod 3), cw((k + 1) Mod 3), False, False)
        Next
        Assert.Equal(Math.PI, sum, 9)

        ' Bearings run clockwise from north, and followVector walks them back.
        Assert.Equal(Math.PI / 2, BKGeom.bearing(P(0, 0), P(5, 0)), 9)
        Dim back As geoPoint = BKGeom.followVector(P(1, 1), BKGeom.bearing(P(1, 1), P(4, 5)), 5)
        Assert.Equal(4.0, back.X, 9)
        Assert.Equal(5.0, back.Y, 9)
    End Sub

    <Fact>
    Public Sub segmentIntersectionTellsCrossingTouchingAndParallel()
        Dim crossing = BKGeom.intersection(P(0, 0), P(2, 2), P(0, 2), P(2, 0))
        Assert.Equal(eIntersectionType.Successful, crossing.Item2)
        Assert.Equal(P(1, 1), crossing.Item1)
        ' The path passing through an end of the link is a node intersection at that end.
        Dim throughNode = BKGeom.intersection(P(0, 0), P(4, 0), P(1, 1), P(2, 0))
        Assert.Equal(eIntersectionType.NodeIntersection, throughNode.Item2)
        Assert.Equal(P(2, 0), throughNode.Item1)
        Assert.Equal(Tuple.Create(P(2, 0), eIntersectionType.NodeIntersection), BKGeom.intersection(P(0, 0), P(4, 0), P(2, 0), P(3, 1)))
        Assert.Equal(eIntersectionType.NodeIntersection, BKGeom.intersection(P(0, 0), P(4, 0), P(1, 0), P(3, 0)).Item2)
        Assert.Equal(eIntersectionType.NoIntersection, BKGeom.intersection(P(0, 0), P(4, 0), P(0, 1), P(4, 1)).Item2)
        Assert.Equal(eIntersectionType.NoIntersection, BKGeom.intersection(P(0, 0), P(1, 1), P(3, 0), P(0, 3)).Item2)

        Dim hit As geoPoint
        Assert.True(BKGeom.lineSegmentsIntersect(P(0, 0), P(2, 2), P(0, 2), P(2, 0), False, hit, 0.0000001))
        Assert.Equal(P(1, 1), hit)
        ' A touching end counts unless touching is excluded; parallel segments apart never meet.
        Assert.True(BKGeom.lineSegmentsIntersect(P(0, 0), P(4, 0), P(1, 1), P(2, 0), False, Nothing, 0.0000001))
        Assert.False(BKGeom.lineSegmentsIntersect(P(0, 0), P(4, 0), P(1, 1), P(2, 0), True, Nothing, 0.0000001))
        Assert.False(BKGeom.lineSegmentsIntersect(P(0, 0), P(4, 0), P(0, 1), P(4, 1), False, Nothing, 0.0000001))
        Assert.True(BKGeom.lineSegmentsIntersect(P(0, 0), P(4, 0), P(3, 0), P(6, 0), False, Nothing, 0.0000001))

        Assert.True(Double.IsNaN(BKGeom.lineIntersection_infinite(P(0, 0), P(1, 0), P(0, 1), P(1, 1)).X))
        Assert.Equal(P(3, 0), BKGeom.lineIntersection_infinite(P(0, 0), P(1, 0), P(3, 1), P(3, 2)))
    End Sub

    <Fact>
    Public Sub pointInPolygonFollowsTheRing()
        ' An L-shaped ring, closed or not: the notch is outside.
        Dim L = {P(0, 0), P(0, 2), P(1, 2), P(1, 1), P(2, 1), P(2, 0)}
        Assert.True(BKGeom.pointInPolygon(P(0.5, 1.5), L))
        Assert.True(BKGeom.pointInPolygon(P(1.5, 0.5), L.Concat({L(0)})))
        Assert.False(BKGeom.pointInPolygon(P(1.5, 1.5), L))
        Assert.False(BKGeom.pointInPolygon(P(3, 0.5), L))
        Assert.True(BKGeom.pointInPolygon(0.5, 0.5, {0.0, 0, 2, 2}, {0.0, 2, 2, 0}))
        Assert.True(BKGeom.pointOnLine(1, 1.00000001, 0, 1, 2, 1, 0.000001))
        Assert.False(BKGeom.pointOnLine(3, 1, 0, 1, 2, 1, 0.000001))
    End Sub

    <Fact>
    Public Sub barycentricWeightsRoundTrip()
        Dim tri = {New PointF(0, 0), New PointF(10, 0), New PointF(0, 10)}
        ' The example of cCartogram.EuclideanToBarycentric, same corner order.
        Dim w = BKGeom.EuclideanToBarycentric(New PointF(3, 5), tri)
        Assert.Equal({0.2, 0.3, 0.5}, w.Select(Function(v) Math.Round(v, 6)))
        Dim target = {New PointF(100, 100), New PointF(120, 100), New PointF(100, 140)}
        Dim moved As PointF = BKGeom.BarycentricToEuclidean(w, target.ToList)
        Assert.Equal(106.0F, moved.X, 3)
        Assert.Equal(120.0F, moved.Y, 3)
        Dim back As PointF = BKGeom.BarycentricToEuclidean(BKGeom.EuclideanToBarycentric(moved, target), tri)
        Assert.Equal(3.0F, back.X, 3)
        Assert.Equal(5.0F, back.Y, 3)
    End Sub

    <Fact>
    Public Sub twoDTreeFindsNearestBoxedAndCoincidentPoints()
        Dim T As New twoDTree
        Dim rnd As New Random(7)
        Dim xs As New List(Of Double), ys As New List(Of Double)
        For i = 0 To 199
            xs.Add(Math.Round(rnd.NextDouble() * 100, 1))
            ys.Add(Math.Round(rnd.NextDouble() * 100, 1))
            ' User indices differ from tree positions, as after a random insertion order.
            Assert.Equal(i, T.addPoint(xs(i), ys(i), 1000 + i, -1, i, True, True))
        Next
        ' Two more points on top of point 5.
        T.addPoint(xs(5), ys(5), 2000, 9, 0, True, True)
        T.addPoint(xs(5), ys(5), 2001, 9, 1, True)

        For q = 0 To 19
            Dim x = rnd.NextDouble() * 100, y = rnd.NextDouble() * 100
            Dim ds = xs.Select(Function(v, i) Math.Sqrt((v - x) ^ 2 + (ys(i) - y) ^ 2)).ToList
            Dim pos As Integer = T.nearestNodeID(x, y, False)
            Assert.Equal(ds.Min, Math.Sqrt((T.nodeInformation(pos).X - x) ^ 2 + (T.nodeInformation(pos).Y - y) ^ 2), 9)
            Assert.Equal(T.nodeInformation(pos).UserIndex, T.nearestNodeID(x, y, True))
            Dim two = T.nearestNodeIDs(x, y, 2, False)
            Assert.True(two(0).distance <= two(1).distance)
        Next

        Dim bx As twoDTree.Box
        bx.Left = 20 : bx.Right = 60 : bx.Bottom = 30 : bx.Top = 70
        Dim inBox = Enumerable.Range(0, 200).Where(Function(i) xs(i) >= 20 AndAlso xs(i) <= 60 AndAlso ys(i) >= 30 AndAlso ys(i) <= 70)
        Assert.Equal(inBox, T.nodesInBox(bx, False).Where(Function(i) i < 200))
        Assert.Equal(inBox.Select(Function(i) 1000 + i), T.nodesInBox(bx, True).Where(Function(u) u < 2000))

        ' The coincident points of point 5 are the two added on top of it, as tree positions.
        Assert.Equal({200, 201}, T.coincidentPoints(5, False, 0))
        Assert.Equal({5, 200, 201}, T.coincidentPoints(200, True, 0))
        Assert.Equal(2, T.numCoincident(201, False, 0))
        Assert.Equal(2001, T.nodeInformation(201).UserIndex)
        Assert.Equal(5, T.nodeIDatLocation(xs(5), ys(5)))
        Assert.Equal(-1, T.nodeIDatLocation(-1, -1))

        Dim C As twoDTree = T.Copy
        T.clear()
        Assert.Equal(0, T.numPoints)
        Assert.Equal(-1, T.nearestNodeID(1, 1, False))
        Assert.Equal(202, C.numPoints)
    End Sub

    <Fact>
    Public Sub collapsableGroupHidesAndShowsItsControls()
        Using F As New Form
            Dim cg As New TalneTro.CollapsableGroup With {.headerText = "Data", .Size = New Size(200, 120)}
            Dim btn As New Button With {.Location = New Point(5, 33)}
            cg.Controls.Add(btn)
            F.Controls.Add(cg)
            F.Show()
            Dim raised As Integer = 0
            AddHandler cg.toggled, Sub() raised += 1

            cg.toggle()
            Assert.False(cg.expanded)
            Assert.False(btn.Visible)
            Assert.True(cg.Height < 33)
            cg.toggle()
            Assert.True(cg.expanded)
            Assert.True(btn.Visible)
            Assert.Equal(120, cg.Height)
            Assert.Equal(2, raised)
        End Using
    End Sub

End Class
