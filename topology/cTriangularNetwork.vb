Imports TalneTro
Imports TalneTro.Feedback
Imports TalneTro.Spatial
Imports TalneTro.Data
Imports DotSpatial.Data
Imports DotSpatial.Topology
Imports System.Drawing
Imports SpatialIndexing


''' <summary>
''' A Delaunay-style triangulation stored as a doubly connected edge list. Polygon ID -1 stands for
''' the outer region beyond the convex hull throughout. Every path that adds a node also adds it to
''' ptIndex with its node ID as the user index, and the loaders rebuild the index, because point
''' location and duplicate tests read only the index.
''' </summary>
Public Class cTriangularNetwork
    Inherits DoublyConnectedEdgeList
    ''' <summary>
    ''' Index entries carry node IDs as user indices. TriangleContainingPoint and the duplicate test
    ''' in addPoint read only this index, so it must follow every node that is added or moved.
    ''' </summary>
    Public ptIndex As twoDTree = New twoDTree
    ''' <summary>
    ''' minShapeMetric is the threshold used by allowNodeMove, triangleIsBroken and brokenTriangles:
    ''' triangles scoring below it are refused or reported.
    ''' </summary>
    Public defaultMinShapeMetric As Double = 0.0001
    Public minShapeMetric As Double = defaultMinShapeMetric


    ' General utilities ============================================================================
#Region "utilities "
    ''' <summary>
    ''' The arrays take one slot per coordinate, so a closing coordinate that repeats the first is
    ''' copied too.
    ''' </summary>
    Private Sub getXYarrays(fromCoordList As IList(Of Coordinate), ByRef toX() As Double, ByRef toY As Double(), Optional removeLast As Boolean = False)

        ReDim toX(fromCoordList.Count - 1)
        ReDim toY(fromCoordList.Count - 1)

        Dim i As Integer = 0
        For Each C As Coordinate In fromCoordList
            toX(i) = C.X
            toY(i) = C.Y
            i += 1
        Next

    End Sub


    Public Sub calcTriangleDistortion(triangleFS As FeatureSet, distortionField As String)
        Dim DT As DataTable = triangleFS.DataTable
        If (Not DT.Columns.Contains(distortionField)) Then DT.Columns.Add(distortionField, GetType(Double))
        Dim distCol As Integer = DT.Columns.IndexOf(distortionField)
        Dim SQRT3 = Math.Sqrt(3)
        For iTri As Integer = 0 To triangleFS.NumRows - 1
            Dim geoCoords As List(Of geoPoint) = dsUtils.conversion.geoList(triangleFS.GetFeature(iTri).Coordinates)
            Dim triArea As Double = triangleArea(geoCoords(0), geoCoords(1), geoCoords(2))
            ' The perimeter: the closing side adds nothing when the ring repeats its first point.
            Dim e As Double = distance(geoCoords) + distance(geoCoords.Last, geoCoords(0))
            ' e * e * SQRT3 / 36 is the area of an equilateral triangle with perimeter e: its side
            ' is e / 3, and its area is that side squared times SQRT3 / 4. Example: e = 3 gives
            ' about 0.433.
            Dim regularArea As Double = e * e * SQRT3 / 36
            ' An equilateral triangle of that perimeter scores 0. Rows whose comparison area is 0
            ' are left as they were.
            If regularArea <> 0 Then DT.Rows(iTri).Item(distCol) = 1 - triArea / regularArea
        Next
    End Sub

    ''' <summary>
    ''' Returns a list of the centroids of the triangles listed in the triangleIDs vector.
    ''' </summary>
    ''' <param name="triangleIDs"></param>
    ''' <returns></returns>
    Public Function centroids(triangleIDs As IEnumerable(Of Integer)) As List(Of PointF)
        ' Coordinates are narrowed to Single for PointF, which keeps only about seven significant
        ' digits. Example: an X of 1234567.89 becomes 1234568.
        Dim result As New List(Of PointF)

        For Each triID As Integer In triangleIDs
            Dim triCoords As New List(Of PointF)
            Dim triPointIDs As List(Of Integer) = polyNodeIDs(triID)
            For Each ptID As Integer In triPointIDs
                Dim C As Coordinate = nodeCoordinate(ptID)
                triCoords.Add(New PointF(CSng(C.X), CSng(C.Y)))
            Next
            Dim centroid As PointF = polygonCentroid(triCoords.ToArray)
            result.Add(centroid)
        Next
        Return result
    End Function
    ''' <summary>
    ''' Returns level * (level + 1) / 2 points inside each triangle, with barycentric weights built
    ''' from p(i) = (i + 1) / (level + 2). Example: level 2 gives p = 0.25, 0.5 and 0.75 and three
    ''' points, one of them with weights (0.25, 0.25, 0.5). Level 0 gives no points.
    ''' </summary>
    Public Function centroids(triangleIDs As IEnumerable(Of Integer), level As Integer) As List(Of PointF)
        Dim result As New List(Of PointF)

        For Each triID As Integer In triangleIDs
            Dim triCoords As New List(Of PointF)
            Dim triPointIDs As List(Of Integer) = polyNodeIDs(triID)
            For Each ptID As Integer In triPointIDs
                Dim C As Coordinate = nodeCoordinate(ptID)
                triCoords.Add(New PointF(CSng(C.X), CSng(C.Y)))
            Next
            Dim p() As Double
            ReDim p(level + 1)
            For i As Double = 0 To level Step 1
                p(CInt(i)) = (i + 1) / (level + 2)
            Next

            ' The weights p(i), p(j) - p(i) and 1 - p(j) are all positive because j > i, and they
            ' sum to 1, so every point lies strictly inside the triangle.
            Dim bary(2) As Double
            For i As Integer = 0 To level - 1
                For j As Integer = i + 1 To level Step 1
                    bary(0) = p(i)
                    bary(1) = p(j) - p(i)
                    bary(2) = 1 - p(j)
                    Dim pt As PointF = BarycentricToEuclidean(bary, triCoords)
                    result.Add(pt)
                Next
            Next
        Next
        Return result
    End Function
    Public Function smoothNodeLoc(nodeID As Integer, Optional wt As Double = 1, Optional smoothFunc As eSmoothFunc = eSmoothFunc.random) As geoPoint
        ' This function attempts both the spring method and the kernel center method.
        ' Start by choosing a smoothing function at random (but give the kerneling function a lower chance to be called)

        If smoothFunc = eSmoothFunc.random Then
            ' The odds are 0.2 for kernelCenter, 0.1 for spring and 0.7 for angleWeightedSpring.
            Dim r As Double = Rnd()
            If r < 0.2 Then
                smoothFunc = eSmoothFunc.kernelCenter
            ElseIf r < 0.3 Then
                smoothFunc = eSmoothFunc.spring
            Else
                smoothFunc = eSmoothFunc.angleWeightedSpring
            End If
        End If

        ' Calculate the new location for the node. This is a two-step process. 
        ' First, identify a location (newLoc) that would provide the desired smoothing effect.
        ' Then apply a weight to the movement vector. A function with no branch below
        ' (boundKernelCenter, which needs the cartogram's boundaries) leaves the node where it is.
        Dim newLoc As geoPoint = nodeGeo(nodeID)
        Select Case smoothFunc
            Case eSmoothFunc.kernelCenter
                Dim edgeIDs As List(Of Integer) = nodeEdgeIDs(nodeID)
                Dim edgesAround As List(Of Integer) = surroundingEdges(nodeID, edgeIDs)
                Dim nodeIDs As List(Of Integer) = nodeSequenceAlongEdges(edgesAround)
                Dim geoCoords As List(Of geoPoint) = nodeGeos(nodeIDs)

                ' Check whether the kerneling function thinks that the polygon is reversed,
                ' in which case we reverse it.
                If polygonArea(geoCoords) < 0 Then geoCoords.Reverse()

                ' This "smooths" the node's location by resetting it to the polygon's kernel center
                Dim kernel As List(Of geoPoint) = polygonKernel(geoCoords)
                ' Unlike kernelCenter, an empty kernel leaves the node where it is.
                If kernel.Count > 0 Then
                    newLoc = polygonCentroid(kernel)
                Else
                    newLoc = nodeGeo(nodeID)
                End If

            Case eSmoothFunc.spring
                newLoc = angleBasedSmoothLoc(nodeID)
            Case eSmoothFunc.angleWeightedSpring
                newLoc = modifiedAngleBasedSmoothLoc(nodeID)
        End Select

        ' Add the weight...
        If wt = 1 Then
            smoothNodeLoc = newLoc
        Else
            ' The node moves wt of the way toward newLoc. Example: from (0, 0) toward (4, 2) with
            ' wt 0.25 it lands at (1, 0.5).
            Dim C As Coordinate = nodeCoordinate(nodeID)
            Dim x As Double = C.X
            Dim y As Double = C.Y
            Dim movementX As Double = newLoc.X - x
            Dim movementY As Double = newLoc.Y - y

            movementX *= wt
            movementY *= wt

            smoothNodeLoc = New geoPoint(x + movementX, y + movementY)
        End If
    End Function

    ''' <summary>
    ''' Splits TriID into three triangles around the new point. TriID keeps the first original edge,
    ''' and two new polygons take the second and third. Each new spoke runs from the new point to
    ''' one corner.
    ''' </summary>
    Private Sub insertPointInTriangle(ptX As Double, ptY As Double, TriID As Integer, Optional makeDelauney As Boolean = True)
        ' Find the triangle and it's nodes and edges
        Dim pID As Integer = nextNodeID()

        Dim triPointIDs As List(Of Integer) = polyNodeIDs(TriID)
        Dim triEdgeIDs As List(Of Integer) = polyEdgeIDs(TriID)

        ' Create 2 new triangles
        Dim newTriID(2) As Integer
        newTriID(0) = TriID
        Dim triEdges As New List(Of Integer)
        triEdges.Add(triEdgeIDs(1))
        Dim triEdges2 As New List(Of Integer)
        triEdges2.Add(triEdgeIDs(2))
        newTriID(1) = addPolygon(triEdges)
        newTriID(2) = addPolygon(triEdges2)

        ' Create 3 new edges connecting the the new point to each existing point
        Dim eFeats(2) As Feature
        Dim ptCrds(2) As Coordinate
        For i As Integer = 0 To 2
            ptCrds(i) = nodeCoordinate(triPointIDs(i))
            eFeats(i) = createEdgeFeature(ptX, ptY, ptCrds(i).X, ptCrds(i).Y)
        Next
        Dim newEdgeID(2) As Integer

        ' The spokes are created with the ID from nextNodeID as their from node, before the node
        ' record exists, so this relies on addNode returning that same ID. Spoke k has new
        ' triangle k on its right and triangle k + 2 (modulo 3) on its left.
        newEdgeID(0) = addEdge(eFeats(0), newTriID(2), newTriID(0), pID, triPointIDs(0), triEdgeIDs(0), -1)
        newEdgeID(1) = addEdge(eFeats(1), newTriID(0), newTriID(1), pID, triPointIDs(1), triEdgeIDs(1), -1)
        newEdgeID(2) = addEdge(eFeats(2), newTriID(1), newTriID(2), pID, triPointIDs(2), triEdgeIDs(2), newEdgeID(1))

        ' The add point function gives us the current total number of nodes.
        ' This becomes the ID value for the new node.
        pID = addNode(ptX, ptY, newEdgeID(0))
        ' The index must receive the node here, or TriangleContainingPoint and the duplicate test
        ' in addPoint would not see it.
        ptIndex.addPoint(ptX, ptY, pID, -1, -1, True, True)

        ' Fix the forward/back references for the inside edges
        ' First edge
        NextBackward(newEdgeID(0)) = newEdgeID(2)
        ' The backward links left as -1 at creation are closed here. The three spokes then link
        ' backward in a ring: 0 to 2, 1 to 0 and 2 to 1.
        NextBackward(newEdgeID(1)) = newEdgeID(0)
        ' Second edge
        If RPoly(triEdgeIDs(0)) = TriID Then
            ' Each original edge may be stored either way round relative to TriID, so the link and
            ' polygon on the side that faced TriID are the ones changed. Edge 0 stays with TriID
            ' and only gets a new link.
            NextForward(triEdgeIDs(0)) = newEdgeID(1)
        Else
            NextBackward(triEdgeIDs(0)) = newEdgeID(1)
        End If
        ' third edge
        If RPoly(triEdgeIDs(1)) = TriID Then
            NextForward(triEdgeIDs(1)) = newEdgeID(2)
            RPoly(triEdgeIDs(1)) = newTriID(1)
        Else
            NextBackward(triEdgeIDs(1)) = newEdgeID(2)
            LPoly(triEdgeIDs(1)) = newTriID(1)
        End If
        ' First edge
        If RPoly(triEdgeIDs(2)) = TriID Then
            NextForward(triEdgeIDs(2)) = newEdgeID(0)
            RPoly(triEdgeIDs(2)) = newTriID(2)
        Else
            NextBackward(triEdgeIDs(2)) = newEdgeID(0)
            LPoly(triEdgeIDs(2)) = newTriID(2)
        End If


        ' Test each new triangle to see if they are Delauney-compliant
        If makeDelauney Then
            For i As Integer = 0 To 2
                ' Only the edge opposite the new point in each new triangle is tested.
                ' forceDelauney follows any flip outward.
                Me.forceDelauney(pID, newTriID(i), 0.1)
            Next
        End If
    End Sub

    '''<summary>The forward edge (HullEdge) as seen from the triangle to the right of the edge. i.e., the right node would come
    ''' first in the right triangle.</summary>
    Public Overridable Sub insertPointOnConvexHull(ptX As Double, ptY As Double, HullEdge As Integer, Optional makeDelauney As Boolean = True)
        ' This sub is only called if we know that (ptX, ptY) falls on an edge segment on the convex hull of the TIN
        Dim LinkTriID As Integer
        If RPoly(HullEdge) <> -1 Then
            LinkTriID = RPoly(HullEdge)
        ElseIf LPoly(HullEdge) <> -1 Then
            LinkTriID = LPoly(HullEdge)
        Else
            MsgBox("cTriangularNetwork.insertPointOnConvexHull called with edge off convex hull.")
        End If

        ' HullEdge is split at the new point. HullEdge itself is shortened to run from hullNode to
        ' the new node, and newEdgeID1 takes the rest of the hull up to outerNode. newEdgeID2
        ' joins the new node to hullNode2, the apex of middleTri opposite the hull edge. middleTri
        ' keeps the hullNode half and newPolyID takes the outerNode half.
        Dim outerNode As Integer
        Dim hullNode As Integer
        Dim hullNode2 As Integer
        Dim middleTri As Integer

        ' Every role below depends on the edge's stored direction. When the outer region is on the
        ' left, middleTri is on the right and the edge is read from-to. Otherwise the from and to
        ' nodes and the forward and backward links trade places, so the rest of the method can
        ' treat both cases alike.
        If LPoly(HullEdge) = -1 Then
            middleTri = RPoly(HullEdge)
        Else
            middleTri = LPoly(HullEdge)
        End If

        If LPoly(HullEdge) = -1 Then
            outerNode = ToNode(HullEdge)
        Else
            outerNode = FromNode(HullEdge)
        End If

        If LPoly(HullEdge) = -1 Then
            hullNode = FromNode(HullEdge)
        Else
            hullNode = ToNode(HullEdge)
        End If

        Dim hullSpokeRight As Integer
        If LPoly(HullEdge) = -1 Then
            hullSpokeRight = NextForward(HullEdge)
        Else
            hullSpokeRight = NextBackward(HullEdge)
        End If
        Dim hullSpokeBack As Integer
        Dim hullSpokeLeft As Integer
        Dim outerSpokeBack As Integer
        Dim outerSpokeFore As Integer

        If LPoly(HullEdge) = -1 Then
            hullSpokeLeft = NextBackward(HullEdge)
        Else
            hullSpokeLeft = NextForward(HullEdge)
        End If

        ' hullSpokeBack is the edge that follows hullSpokeRight around hullNode2. It is
        ' middleTri's third edge, and it becomes newEdgeID2's forward link below.
        If FromNode(hullSpokeRight) = outerNode Then
            hullSpokeBack = NextForward(hullSpokeRight)
        Else
            hullSpokeBack = NextBackward(hullSpokeRight)
        End If

        ' These are the neighbouring hull edges at outerNode and at hullNode. The one at outerNode
        ' is redirected to newEdgeID1 below, because HullEdge no longer reaches outerNode.
        outerSpokeBack = polyEdgeSharingNode(HullEdge, -1, outerNode)
        outerSpokeFore = polyEdgeSharingNode(HullEdge, -1, hullNode)

        hullNode2 = oppositeNode(HullEdge, middleTri)

        ' The new node is given HullEdge as its reference straight away. nodeEdge is set again
        ' after HullEdge has been rewritten.
        Dim newNodeID As Integer = addNode(ptX, ptY, HullEdge)
        ptIndex.addPoint(ptX, ptY, newNodeID, -1, -1, True, True)

        ' numEdges is the ID the next addEdge will hand out, so the polygon is seeded with
        ' newEdgeID1 before that edge exists. The list is replaced by hullSpokeRight further down.
        Dim newPolyID As Integer = addPolygon({numEdges}.ToList)

        ' Create two new linking edge(s)
        Dim lineFeat As Feature = New Feature(FeatureType.Line, {nodeCoordinate(newNodeID), nodeCoordinate(outerNode)}.ToList)
        ' newEdgeID1 continues the hull from the new node to outerNode, with the outer region on
        ' its left and newPolyID on its right.
        Dim newEdgeID1 As Integer = addEdge(lineFeat, -1, newPolyID, newNodeID, outerNode, hullSpokeRight, HullEdge)
        lineFeat = New Feature(FeatureType.Line, {nodeCoordinate(newNodeID), nodeCoordinate(hullNode2)}.ToList)
        ' newEdgeID2 divides the old middleTri, with newPolyID on its left and middleTri on its
        ' right.
        Dim newEdgeID2 As Integer = addEdge(lineFeat, newPolyID, middleTri, newNodeID, hullNode2, hullSpokeBack, newEdgeID1)

        ' Update the convex hull edge's geometry and topology
        Dim startNodeC As Coordinate = nodeCoordinate(hullNode)
        Dim newNodeC As Coordinate = nodeCoordinate(newNodeID)

        ' The feature is rewritten rather than replaced, so the hull edge keeps its ID. The
        ' coordinates are new Coordinate objects, not the nodes' own.
        edgeFS.GetFeature(HullEdge).Coordinates = {New Coordinate(startNodeC.X, startNodeC.Y),
                                                   New Coordinate(newNodeC.X, newNodeC.Y)}

        edgeTopology(HullEdge) =
                         {-1, middleTri, hullNode, newNodeID, newEdgeID2, outerSpokeFore}

        ' Update the associations between this edge and shared resources
        If RPoly(hullSpokeRight) = middleTri Then
            RPoly(hullSpokeRight) = newPolyID
        ElseIf LPoly(hullSpokeRight) = middleTri Then
            LPoly(hullSpokeRight) = newPolyID
        Else
            MsgBox("Error in cTriangularNetwork.insertPointOnConvexHull")
        End If

        ' hullSpokeRight now bounds newPolyID, and its link that led to hullSpokeBack now leads to
        ' newEdgeID2. Each relink must find the old reference on one side. The message boxes
        ' report links that do not match what was read above.
        If NextForward(hullSpokeRight) = hullSpokeBack Then
            NextForward(hullSpokeRight) = newEdgeID2
        ElseIf NextBackward(hullSpokeRight) = hullSpokeBack Then
            NextBackward(hullSpokeRight) = newEdgeID2
        Else
            MsgBox("Error in cTriangularNetwork.insertPointOnConvexHull")
        End If

        ' The neighbouring hull edge at outerNode pointed at HullEdge and now continues into
        ' newEdgeID1.
        If NextForward(outerSpokeBack) = HullEdge Then
            NextForward(outerSpokeBack) = newEdgeID1
        ElseIf NextBackward(outerSpokeBack) = HullEdge Then
            NextBackward(outerSpokeBack) = newEdgeID1
        Else
            MsgBox("Error in cTriangularNetwork.insertPointOnConvexHull")
        End If

        ' Make sure each node has a edge
        nodeEdge(newNodeID) = HullEdge
        ' outerNode may have referenced HullEdge, which no longer reaches it.
        nodeEdge(outerNode) = newEdgeID1

        polyEdges(newPolyID) = {hullSpokeRight}.ToList
        polyEdges(middleTri) = {HullEdge}.ToList

        ' Ensure that the new triangles are Delauney compliant
        If makeDelauney Then
            ' Both triangles that touch the new node are tested. Each test works on the edge
            ' opposite the new node.
            Me.forceDelauney(newNodeID, middleTri, 0.1)
            Me.forceDelauney(newNodeID, newPolyID, 0.1)
        End If

    End Sub

    ''' <summary>
    ''' Connects a point outside the hull to a run of hull edges it can see, making one new triangle
    ''' per visible edge. Returns False, with the network unchanged, when no hull edge qualifies.
    ''' </summary>
    Private Function insertPointOutsideConvexHull(ptX As Double, ptY As Double, Optional makeDelauney As Boolean = True, Optional maxAngle As Double = 179.9) As Boolean


        ' Find all outer edges that are "visible" to the point. It has to be visible to both nodes of the edge
        Dim visTriIDs As New List(Of Integer)
        ' The grouping below and the wrap-around merge both rely on polyEdgeIDs(-1) listing the
        ' hull edges in ring order.
        Dim outerEdgeIDs As List(Of Integer) = polyEdgeIDs(-1)
        Dim OuterEdgeID As Integer
        Dim visibleEdges As New List(Of Integer)
        Dim newPoint As geoPoint = geo(ptX, ptY)

        ' First, get a list of the visible edges
        Dim edgeGroups As New List(Of List(Of Integer))
        Dim lastEdgeVisible As Boolean = False
        For Each E As Integer In outerEdgeIDs
            Dim fromNode, toNode As geoPoint
            fromNode = nodeGeo(Me.FromNode(E))
            toNode = nodeGeo(Me.ToNode(E))
            ' This holds pointRightOfLine for the edge's from node, its to node and the new point.
            Dim leftOfLineFromFirstNodeToNewPt As Boolean = pointRightOfLine(nodeGeo(Me.FromNode(E)), nodeGeo(Me.ToNode(E)), geo(ptX, ptY), True)

            Dim onOuterSide As Boolean = False
            Dim possVis As Boolean = False

            ' Is the edge on the correct side of the TIN?
            If RPoly(E) = -1 And leftOfLineFromFirstNodeToNewPt = True Then onOuterSide = True
            ' An edge faces the point only when the point lies on the same side of it as the outer
            ' region.
            If LPoly(E) = -1 And leftOfLineFromFirstNodeToNewPt = False Then onOuterSide = True

            If onOuterSide Then
                Dim angle1 As Double
                Dim angle2 As Double
                ' An edge counts as visible only when both angles between the point and the edge's
                ' ends stay below maxAngle. Edges seen almost edge-on are therefore left out.
                angle1 = angle(fromNode, newPoint, toNode, True, True)
                angle2 = angle(toNode, newPoint, fromNode, True, True)
                If angle1 < maxAngle And angle2 < maxAngle Then possVis = True
                If possVis Then
                    ' Consecutive visible edges in ring order share a group. An edge that is not
                    ' visible ends the current group.
                    If lastEdgeVisible = False Then edgeGroups.Add(New List(Of Integer))
                    Dim groupID As Integer = edgeGroups.Count - 1
                    edgeGroups(groupID).Add(E)
                End If
            End If

            ' set up for the next time through the loop
            lastEdgeVisible = possVis

        Next

        ' If there are > 1 edge groups, then we need to combine the first and last if they are adjacent
        If edgeGroups.Count > 1 Then
            ' Example: with hull edges [a, b, c, d, e] and a, b and e visible, the groups [a, b]
            ' and [e] form one run across the end of the list and become [e, a, b].
            Dim firstGroup As List(Of Integer) = edgeGroups.Item(0)
            Dim lastGroup As List(Of Integer) = edgeGroups.Item(edgeGroups.Count - 1)
            If firstGroup(0) = outerEdgeIDs(0) AndAlso lastGroup.Last = outerEdgeIDs.Last Then
                lastGroup.AddRange(firstGroup)
                edgeGroups.Item(0) = lastGroup
                edgeGroups.RemoveAt(edgeGroups.Count - 1)
            End If
        End If

        ' If there is > 1 visible group of edges, then give precedence to the "topographically" bigger group
        If edgeGroups.Count = 1 Then
            visibleEdges = edgeGroups(0)
        Else
            ' This branch also runs when there is no group at all. bestEdgeGroup then stays -1 and
            ' the method returns False before anything is changed.
            Dim bestEdgeGroup As Integer = -1
            Dim mostExtremeAngle As Double = -1
            Dim pointAsGeo As geoPoint = geo(ptX, ptY)
            ' Loop through each of the other edge groups and find the one with the most extreme angle to the new point
            For i As Integer = 0 To edgeGroups.Count - 1
                Dim groupEdgeIDs As List(Of Integer) = edgeGroups(i)
                For Each eID As Integer In groupEdgeIDs
                    Dim pt1 As geoPoint = nodeGeo(FromNode(eID))
                    Dim pt2 As geoPoint = nodeGeo(ToNode(eID))
                    ' The winning group is the one holding the edge with the largest angle between
                    ' the point and that edge's ends.
                    Dim theAngle As Double = angle(pointAsGeo, pt2, pt1, True, True)
                    If theAngle > mostExtremeAngle Then
                        mostExtremeAngle = theAngle
                        bestEdgeGroup = i
                    End If
                Next
            Next

            If bestEdgeGroup = -1 Then Return False
            visibleEdges = edgeGroups(bestEdgeGroup)

        End If

        ' Reference new points to the old node
        ' (The numbering works out such that the order of the "visible edges" also works for the referencing nodes
        Dim priorID As Integer = outerEdgeIDs.IndexOf(visibleEdges(0)) - 1
        ' priorID is the hull edge just before the visible run, wrapping to the end of the list
        ' when the run starts at index 0. At the end of the method its link is pointed at the
        ' first new spoke.
        If priorID = -1 Then priorID = outerEdgeIDs.Count - 1
        OuterEdgeID = outerEdgeIDs(priorID)


        ' The new spokes name newNodeID before the node record exists. This relies on addNode
        ' further down returning the same ID.
        Dim newNodeID As Integer = nextNodeID()

        Dim previousEdgeID As Integer = -1
        Dim firstEdgeID As Integer = -1
        Dim isfirstEdge As Boolean = True

        ' Adjacent visible edges share a node, so each triangle reuses the previous iteration's
        ' spoke as its right spoke. k visible edges give k triangles and k + 1 spokes, and only
        ' the first iteration builds the extra spoke.
        For Each OldEdgeID As Integer In visibleEdges
            Dim visEdgeID As Integer
            Dim newPolyID As Integer

            Dim currNodeID, otherNodeID As Integer
            Dim nextEdgeID As Integer

            Dim polyEdges As New List(Of Integer)
            polyEdges.Add(OldEdgeID)
            newPolyID = addPolygon(polyEdges)
            ' The visible edge gets a new triangle
            visTriIDs.Add(newPolyID)

            ' Swapping when the outer region lies on the left makes currNodeID and otherNodeID
            ' follow the ring direction whatever the edge's stored direction.
            If RPoly(OldEdgeID) = -1 Then   ' If it's on the right
                currNodeID = FromNode(OldEdgeID)
                otherNodeID = ToNode(OldEdgeID)
            Else
                currNodeID = ToNode(OldEdgeID)
                otherNodeID = FromNode(OldEdgeID)
            End If
            ' Find the next edge (which should have already been modified)
            If RPoly(OldEdgeID) = -1 Then
                nextEdgeID = NextForward(OldEdgeID)
            Else
                nextEdgeID = NextBackward(OldEdgeID)
            End If

            Dim fromC As Coordinate = nodeCoordinate(currNodeID)
            Dim otherC As Coordinate = nodeCoordinate(otherNodeID)
            Dim visEdgeFeature As Feature = createEdgeFeature(otherC.X, otherC.Y, ptX, ptY)
            ' Each spoke runs from otherNodeID to the new node with the outer region on its left.
            ' The next iteration hands that left side to its own triangle.
            visEdgeID = addEdge(visEdgeFeature, -1, newPolyID, otherNodeID, newNodeID, -1, nextEdgeID)

            Dim RightSpokeID As Integer
            If isfirstEdge Then
                Dim RightSpokeFeature As Feature = createEdgeFeature(fromC.X, fromC.Y, ptX, ptY)
                ' build a right spoke edge too
                RightSpokeID = addEdge(RightSpokeFeature, newPolyID, -1, currNodeID, newNodeID, -1, OldEdgeID)
                firstEdgeID = RightSpokeID
            Else
                RightSpokeID = previousEdgeID
            End If

            ' Now set the topology of the new edge
            NextForward(visEdgeID) = RightSpokeID

            ' Update the old edge's topology too
            If RPoly(OldEdgeID) = -1 Then
                ' The old hull edge becomes interior: its outer side now belongs to the new
                ' triangle.
                RPoly(OldEdgeID) = newPolyID
                NextForward(OldEdgeID) = visEdgeID
            Else
                LPoly(OldEdgeID) = newPolyID
                NextBackward(OldEdgeID) = visEdgeID
            End If

            If Not isfirstEdge Then
                LPoly(previousEdgeID) = newPolyID
            End If

            previousEdgeID = visEdgeID
            isfirstEdge = False
        Next

        ' finally, make sure that the right spoke is used at both the first and last triangles
        NextForward(firstEdgeID) = previousEdgeID
        ' The first spoke links forward to the last one, and the hull edge before the run links to
        ' the first spoke. The new outer boundary therefore passes through the new node.
        If RPoly(OuterEdgeID) = -1 Then
            NextForward(OuterEdgeID) = firstEdgeID
        Else
            NextBackward(OuterEdgeID) = firstEdgeID
        End If

        ' The outer region's edge list is reset to the first spoke, which lies on the new hull.
        Dim L As New List(Of Integer)
        L.Add(firstEdgeID)
        Me.polyStartEdgeList(-1) = L

        ' Update the node index
        Dim newID As Integer = addNode(ptX, ptY, firstEdgeID)
        ptIndex.addPoint(ptX, ptY, newID, -1, -1, True, True)

        ' Ensure that the new triangles are Delauney-compliant
        If makeDelauney Then
            For Each triID As Integer In visTriIDs
                Me.forceDelauney(newNodeID, triID, 0.1)
            Next
        End If
        Return True
    End Function
    ''' <summary>
    ''' Returns False for points too close to the triangle's sides relative to its size. The outer
    ''' region uses a distance test instead.
    ''' </summary>
    Private Function allowInsert(ptX As Double, ptY As Double, TriID As Integer, Optional minProportion As Double = 0.001) As Boolean
        Dim result As Boolean
        If TriID = -1 Then
            Dim seedPoly As Feature = polygon(-1)
            Dim pt As IFeature = New Feature(New Coordinate(ptX, ptY))
            Dim seedArea As Double = seedPoly.Area()
            Dim distanceToPoint As Double = seedPoly.Distance(pt)
            ' Example: with an outer polygon of area 100 and minProportion 0.001, any point closer
            ' than about 0.316 is rejected.
            If distanceToPoint * distanceToPoint / seedArea < minProportion Then
                result = False
            Else
                result = True
            End If
            Return result
        End If


        ' ======== If the new point is inside a triangle ========================================
        ' these two lists have no zero value, but they are not circular, 
        ' meaning that the list is just in clockwise or counter clockwise order.
        Dim triPointIDs As List(Of Integer) = polyNodeIDs(TriID)
        Dim triPoints As New List(Of Coordinate)
        For Each pID As Integer In triPointIDs
            triPoints.Add(nodeCoordinate(pID))
        Next

        Dim nodePtX(2) As Double
        Dim nodePtY(2) As Double

        For i As Integer = 0 To 2
            nodePtX(i) = triPoints(i).X
            nodePtY(i) = triPoints(i).Y
        Next
        ' Replacing one corner at a time with the point gives the three sub-triangles the point
        ' would create. Each must keep at least minProportion of the original area. Example: with
        ' area 2 and the default 0.001, any sub-triangle under 0.002 rejects the point.
        Dim originalArea As Double = polygonArea(nodePtX, nodePtY, False)
        For i As Integer = 0 To 2
            ' Replace one corner at a time with the new point
            Dim testX() As Double = CType(nodePtX.Clone(), Double())
            Dim testY() As Double = CType(nodePtY.Clone(), Double())
            testX(i) = ptX
            testY(i) = ptY
            Dim newArea As Double = polygonArea(testX, testY, False)
            Dim areaProportion As Double = newArea / originalArea
            If areaProportion < minProportion Then Return False

        Next
        Return True
    End Function

    ''' <summary>
    ''' Load the points in a shapefile up into the TIN's point index without attempting to build a delauney network.
    ''' i.e., create the final TIN by repeated running the temporary TIN.addPoint function to speed things up several orders of magnitude.
    ''' </summary>
    Public Sub loadTINfromPointShapefile(ptSF As String, Optional randomizeSequence As Boolean = True, Optional ByVal randomShift As Double = 0,
                      Optional ByVal minProportion As Double = 0.001, Optional PT As ProgressTracker = Nothing)
        ' if randomShift > 0 then the points will be "jittered" a bit before added to the network
        ' This can help prevent some simple errors in triangulation.

        'Load the point shapefile
        Dim ptFS As FeatureSet = dsUtils.FS.loadInFeatureMode(ptSF)
        ' A file that is not a point file returns before anything, including the index, is
        ' changed.
        If ptFS.FeatureType <> FeatureType.Point Then Exit Sub

        If PT IsNot Nothing Then
            PT.initializeTask("Loading points...")
            PT.setTotal(ptFS.NumRows)
        End If

        ' First, reset the point index
        ptIndex.clear()

        prj = ptFS.Projection

        ' modify the sequence in which the points are read from the shapefile
        ' The order of adding points can have an effect on the details of the resulting network.
        Dim rowSeq() As Integer
        If randomizeSequence Then
            rowSeq = Sorting.randomOrder(ptFS.NumRows)
        Else
            rowSeq = Sorting.sequenceVector(ptFS.NumRows)
        End If

        ' So, loop through each point in the point shapefile and add it to the network
        Dim Q As New Queue(Of Integer)
        For Each rowID As Integer In rowSeq
            Q.Enqueue(rowID)
        Next
        Dim count As Integer = 0
        While Q.Count > 0
            Dim rowID As Integer = Q.Dequeue
            Dim newPt As Coordinate = ptFS.GetFeature(rowID).Coordinates(0)

            ' Jitter the point to prevent errors due to overlapping arcs
            If randomShift > 0 Then
                ' Each coordinate shifts by a uniform amount in [-randomShift / 2, randomShift /
                ' 2). Example: randomShift 0.2 moves X and Y by up to 0.1 either way.
                newPt.X += ((Rnd() * randomShift) - randomShift / 2)
                newPt.Y += (Rnd() * randomShift - randomShift / 2)
            End If

            ' minProportion is passed as addPoint's third argument, which addPoint uses as its
            ' tolerance for the duplicate, collinear and on-edge tests. Progress counts only
            ' accepted points.
            If addPoint(newPt, True, minProportion) > -1 Then
                count += 1
            End If

            If PT IsNot Nothing Then PT.setCompleted(count)
        End While

        If PT IsNot Nothing Then PT.finishTask("Loading points...")

    End Sub

    Public Overrides Sub loadFromEdgeFeatureSet(edgeFS As FeatureSet, Optional ByVal PT As ProgressTracker = Nothing)

        ptIndex.clear()
        MyBase.loadFromEdgeFeatureSet(edgeFS, PT)
        updateNodeIndex(False)
    End Sub

    ''' <summary>
    ''' Reset all data handling constructs with data from a .shp file. Could be used to replace the File/open command
    ''' if nothing else is in the form.
    ''' </summary>
    ''' <param name="edgeShapefile"></param>
    Public Sub loadTINfromEdgeShapefile(edgeShapefile As String, Optional PT As ProgressTracker = Nothing)
        ' First, reset the network
        ptIndex.clear()

        ' re-read all the stuff for the new triangle network
        loadFromShapefile(edgeShapefile, PT)

        ' Update the node index
        updateNodeIndex(False)

    End Sub

    ''' <summary>
    ''' Returns the edge the point lies on within tolerance, or -1. An onPoly below -1 makes it
    ''' search for the triangle first. onPoly -1 means the outer region, whose edge list covers the
    ''' whole hull.
    ''' </summary>
    Public Function edgeContainingPoint(P As geoPoint, Optional onPoly As Integer = -2, Optional tolerance As Double = 0.000001,
                                        Optional maxAngleToHull As Double = 179.0) As Integer

        ' If onPoly = -2 then use the very inefficient but more robust function for 
        ' identifying the triangle containing the point.
        If onPoly < -1 Then onPoly = TriangleContainingPoint(P.X, P.Y, tolerance, -1)

        ' Loop through all of the triangle's edges and see if the point is within the tolerance 
        ' of the edge. Otherwise, if the line created by extending the edge intersects the tolerance,
        ' and lands between the edge's end nodes, return the edges's ID.
        For Each E As Integer In polyEdgeIDs(onPoly)
            ' Test 1: Test any exterior edges to make sure that the point doesn't lie outside the current
            '   convex hull. If it does, determine if the angle is small enough that it might fall on the 
            '   convex hull. If it is, return that edge. Otherwise, don't bother with the edge-specific test
            '   below, and perhaps return a "not found" result below.
            If RPoly(E) = -1 OrElse LPoly(E) = -1 Then
                Dim fromNode, toNode As geoPoint
                fromNode = nodeGeo(Me.FromNode(E))
                toNode = nodeGeo(Me.ToNode(E))
                Dim interiorAngle As Double = angle(P, fromNode, toNode, True, False)
                If interiorAngle > maxAngleToHull Then Return E
            End If
        Next

        ' Test 2: loop through all of the triangle's edges and see if the point 
        ' is within the tolerance of the edge or would land between the edge's
        ' end nodes.
        For Each E As Integer In polyEdgeIDs(onPoly)
            Dim fromNode, toNode As geoPoint
            fromNode = nodeGeo(Me.FromNode(E))
            toNode = nodeGeo(Me.ToNode(E))

            ' Easy test: does the point fall within the tolerance of the from node
            ' of the line segment?
            Dim d As Double = distance(fromNode, P)

            ' A point within tolerance of an edge's from node is assigned to that edge, even
            ' though it does not lie between the ends.
            If d <= tolerance Then Return E

            ' Harder test: is the perpendicular from the point to the line between the
            '  two nodes and within the tolerance?
            If distanceFromPointToLine(P, fromNode, toNode) <= tolerance Then
                Dim prjPt As geoPoint = projectPointToLine(P, fromNode, toNode)
                Dim pctDist As Double = lineProportion(fromNode, toNode, prjPt)
                ' The foot of the perpendicular must fall strictly between the ends, so a
                ' projection onto an end does not match here.
                If pctDist > 0 AndAlso pctDist < 1 Then Return E
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Adds one point and returns its node ID, or -1 when the point is rejected. Rejected points
    ''' are near-duplicates of the nearest indexed node, a repeat of the first point, a third point
    ''' on the first edge, or an outside point with no usable hull edges. The branch taken depends
    ''' on how many points the index already holds.
    ''' </summary>
    Public Overridable Function addPoint(C As Coordinate, Optional makeDelauney As Boolean = True,
                               Optional tolerance As Double = 0.00001) As Integer
        ' In order to prevent some errors that may cause topological breaches we look to see if the 
        ' same point or overlapping points are added. If not, the program would create a series of edges and nodes that
        ' have the same coordinates - and the neighbourhood relationship evaluations don't seem to 
        ' handle that well.
        ' Ensure that the new point does not coincide with the location of an existing point
        If ptIndex.numPoints > 0 Then
            Dim id As Integer = ptIndex.nearestNodeID(C.X, C.Y, False)
            Dim n As twoDTree.NodeInfo = ptIndex.nodeInformation(id)
            ' The duplicate test uses a box of half-width tolerance around the nearest node, not a
            ' circle. Example: with tolerance 0.00001, a point 0.000008 off in both X and Y is
            ' rejected, although it lies about 0.0000113 away.
            If Math.Abs(C.X - n.X) <= tolerance And Math.Abs(C.Y - n.Y) <= tolerance Then Return -1
        End If

        ' There are several logical paths through this function
        Dim ptCount As Integer = ptIndex.numPoints
        If ptCount <= 0 Then
            ' Adding the first point only, so there is no triangle created
            Dim newNodeID As Integer = addNode(C.X, C.Y, ptIndex.numPoints - 1)
            ptIndex.addPoint(C.X, C.Y, newNodeID, -1, -1, True, True)

        ElseIf ptCount = 1 Then
            ' ======== If it's the second point to be added, we only need to draw an edge =======================

            ' But if the points are the same, then drop it.
            If samePt(C, nodeCoordinate(0), 0.000001) Then Return -1

            ' Here the reference is 0, the ID of the edge created just below.
            Dim newNodeID As Integer = addNode(C.X, C.Y, ptIndex.numPoints - 1)
            ptIndex.addPoint(C.X, C.Y, newNodeID, -1, -1, True, True)
            Dim feat As Feature = New Feature(FeatureType.Line, {nodeCoordinate(0), nodeCoordinate(1)})
            ' The first edge runs from node 0 to node 1, with the outer region on both sides and
            ' no neighbours.
            addEdge(feat, -1, -1, 0, 1, -1, -1)
            nodeEdge(0) = 0
            nodeEdge(1) = 0
            ' New Integer(0) {} is a one-element array holding 0, so the outer region's edge list
            ' names edge 0.
            polyEdges(-1) = New Integer(0) {}

        ElseIf ptCount = 2 Then
            ' ======== If it's the third point to be added, we need to create the first triangle

            ' If the point falls on the line connecting the two existing ones, then skip it
            If pointOnLineSegment(C, nodeCoordinate(0), nodeCoordinate(1), tolerance) Then Return -1

            Dim newNodeID As Integer = addNode(C.X, C.Y, ptIndex.numPoints - 1)
            ptIndex.addPoint(C.X, C.Y, newNodeID, -1, -1, True, True)

            ' try to limit clockwise ordering
            Dim negModifier As Integer = 0
            Dim setCWorder As Integer = -1
            ' When the signed area of nodes 0, 1 and 2 is negative, polygon 0 goes on the edges'
            ' left and the outer region on their right. Otherwise the triangle is on their right.
            ' The edges always run 0 to 1, 1 to 2 and 2 to 0.
            If TalneTro.Spatial.polygonArea(New geoPoint() {nodeGeo(0), nodeGeo(1), nodeGeo(2)}) < 0 Then
                negModifier = -1
                setCWorder = 0
            End If

            ' Edge k links forward to edge k + 1 and backward to edge k + 2, modulo 3, which
            ' closes the triangle. The values are stored as Double and converted with CInt.
            Dim originPts() As Double = {1, 2, 0}
            Dim destPts() As Double = {2, 0, 1}

            ' Create 3 new edges connecting the the new point to each existing point
            setDCEL(0, 0, 1, setCWorder, negModifier, CInt(originPts(0)), CInt(destPts(0)))
            Dim Feat As Feature = New Feature(FeatureType.Line, {nodeCoordinate(1), nodeCoordinate(2)})
            Dim Feat2 As Feature = New Feature(FeatureType.Line, {nodeCoordinate(2), nodeCoordinate(0)})
            addEdge(Feat, setCWorder, negModifier, 1, 2, CInt(originPts(1)), CInt(destPts(1)))
            addEdge(Feat2, setCWorder, negModifier, 2, 0, CInt(originPts(2)), CInt(destPts(2)))


            ' Now that we have the edge list, we need to get the node and polygon indicies. 
            nodeEdge(1) = 1
            nodeEdge(2) = 2

            ' The create function also makes a null polygon to the left of the first triangle.
            ' This is needed for all functions related to the TIN once it is a complete TIN with more than 2 points.
            addPolygon(New Integer(0) {})

        ElseIf ptCount > 2 Then
            ' ===== If we've made it this far, we are dealing with a "real" TIN, with more than 2 points.
            ' ===== we need to find out if the new point is inside or outside the TIN boundaries

            ' First, we need to see if the point is inside a triangle, and if so, which one.
            Dim triangleID As Integer = Me.TriangleContainingPoint(C.X, C.Y, 0.00000001, -1)

            ' Edge containing.
            Dim edgeID As Integer = edgeContainingPoint(geo(C.X, C.Y), triangleID, tolerance, 179.0)

            If edgeID > -1 Then
                ' If the new point is on the convex hull
                If LPoly(edgeID) = -1 OrElse RPoly(edgeID) = -1 Then
                    ' A point on a hull edge extends the hull. A point on an interior edge splits
                    ' that edge into four triangles.
                    insertPointOnConvexHull(C.X, C.Y, edgeID, makeDelauney)
                Else
                    splitEdge(edgeID, geo(C.X, C.Y), makeDelauney)
                    ' splitEdge flips nothing itself, so the four triangles round the new node are
                    ' tested here, as the other insertion paths test theirs.
                    If makeDelauney Then
                        For Each triID As Integer In nodePolyIDs(numNodes - 1)
                            Me.forceDelauney(numNodes - 1, triID, 0.1)
                        Next
                    End If
                End If
            Else
                ' If the point is outside the convex hull
                If triangleID = -1 Then
                    ' Visibility here uses a fixed 179.9 as the maxAngle limit.
                    If Me.insertPointOutsideConvexHull(C.X, C.Y, makeDelauney, 179.9) = False Then
                        ' Unable to find a good connection for this point. disregard it...
                        Return -1
                    End If

                    ' if the point is inside any other triangle
                Else
                    insertPointInTriangle(C.X, C.Y, triangleID, makeDelauney)

                End If
            End If
        End If
        ' The returned ID assumes the new node is the last one in the node list.
        Return numNodes - 1
    End Function

    Public ReadOnly Property AtLeastOneTriangle As Boolean
        Get
            Return (ptIndex.numPoints > 2)
        End Get
    End Property

    ''' <summary>
    ''' The copy gets the feature sets and polygon edge lists from copyDCEL, its own copy of the
    ''' index, and the same projection. minShapeMetric is not copied and starts at the default.
    ''' </summary>
    Public Function copyTIN() As cTriangularNetwork
        Dim temp As New cTriangularNetwork
        Dim B As DoublyConnectedEdgeList = copyDCEL()
        temp.nodeFS = B.nodeFS
        temp.edgeFS = B.edgeFS
        temp.pPolyEdge = B.pPolyEdge
        temp.pNullPolyEdge = B.pNullPolyEdge
        temp.ptIndex = ptIndex.Copy
        temp.prj = prj
        Return temp
    End Function

    Private Function createEdgeFeature(N1 As Integer, N2 As Integer) As Feature
        Dim L As New List(Of Coordinate)
        With nodeFS
            L.Add(nodeCoordinate(N1))
            L.Add(nodeCoordinate(N2))
        End With

        Return New Feature(FeatureType.Line, L)
    End Function

    Private Function createEdgeFeature(X1 As Double, Y1 As Double, X2 As Double, Y2 As Double) As Feature
        ' Create the 2-node line feature for the new edge
        Dim start As New Coordinate(X1, Y1)
        Dim tmpEnd As New Coordinate(X2, Y2)

        Dim L As New List(Of Coordinate)
        L.Add(start)
        L.Add(tmpEnd)
        Return New Feature(FeatureType.Line, L)
    End Function

    ''' <summary>
    ''' Replaces the diagonal shared by two triangles with the other diagonal of their
    ''' quadrilateral, keeping the edge ID and both polygon IDs. Returns False when either side is
    ''' the outer region or when the new diagonal would not fit inside the two triangles.
    ''' </summary>
    Public Overridable Function flipEdge(edgeNum As Integer) As Boolean
        Dim oldLeftPoly As Integer = LPoly(edgeNum)
        Dim oldRightPoly As Integer = RPoly(edgeNum)

        ' Do not flip the edge if the edge does not have a triangle on each side of it.
        If oldLeftPoly = -1 Then Return (False)
        If oldRightPoly = -1 Then Return (False)

        Dim toNode As Integer = Me.ToNode(edgeNum)
        Dim fromNode As Integer = Me.FromNode(edgeNum)

        'Re-reference the nodes to avoid referencing the currently-flipped edge.
        nodeEdge(toNode) = nodeNextEdge(toNode, edgeNum)
        ' Neither end node is on the edge after the flip, so both are first pointed at another of
        ' their edges. This runs before the checks below, so a rejected flip also leaves these
        ' changed references.
        nodeEdge(fromNode) = nodeNextEdge(fromNode, edgeNum)

        ' The left polygon's lists are stored in the rightTriangle variables and the right
        ' polygon's in the leftTriangle ones. The code below keeps that pairing.
        Dim rightTriangleEdges As List(Of Integer) = polyEdgeIDs(oldLeftPoly)
        Dim leftTriangleEdges As List(Of Integer) = polyEdgeIDs(oldRightPoly)
        Dim rightTrianglePoints As List(Of Integer) = polyNodeIDs(oldLeftPoly)
        Dim leftTriangleNodes As List(Of Integer) = polyNodeIDs(oldRightPoly)

        ' Call a 2D array rotation function on the CW & CCW triangles AND the sequence of stuff
        ' Each rotation should maintain the current rotation order but start fromNode
        ' with the "from node" as if these two triangles were a "leftTriangle"
        Dim leftTriOrigNdx As Integer
        Dim rightTriOrigNdx As Integer
        ' Both lists are rotated so that the shared edge comes first. Point 2 of each rotated list
        ' is then used as the apex opposite the shared edge, and the new diagonal joins the two
        ' apexes.
        For i = 0 To 2
            If rightTriangleEdges(i) = edgeNum Then leftTriOrigNdx = i
            If leftTriangleEdges(i) = edgeNum Then rightTriOrigNdx = i

        Next

        Dim RTEdges As New List(Of Integer)
        Dim RTPoints As New List(Of Integer)
        Dim LTEdges As New List(Of Integer)
        Dim LTPoints As New List(Of Integer)

        For i = 0 To 2
            RTEdges.Add(rightTriangleEdges(((leftTriOrigNdx + i) Mod 3)))
            RTPoints.Add(rightTrianglePoints(((leftTriOrigNdx + i) Mod 3)))
            LTEdges.Add(leftTriangleEdges(((rightTriOrigNdx + i) Mod 3)))
            LTPoints.Add(leftTriangleNodes(((rightTriOrigNdx + i) Mod 3)))
        Next

        rightTriangleEdges = RTEdges
        rightTrianglePoints = RTPoints
        leftTriangleEdges = LTEdges
        leftTriangleNodes = LTPoints

        'Check that the angles of the possible new edge doesn't cross the same angle on the other side.
        'If that's the case,the triangles deform, unacceptably.
        Dim rightTriangleCoords(rightTrianglePoints.Count) As Coordinate
        Dim leftTriangleCoords(leftTriangleNodes.Count) As Coordinate

        For i = 0 To 2
            rightTriangleCoords(i) = nodeCoordinate(rightTrianglePoints(i))
            leftTriangleCoords(i) = nodeCoordinate(leftTriangleNodes(i))
        Next

        ' Either test rejects the flip, also where the new edge would run through a node, before any
        ' topology other than the node references above has changed.
        If pointRightOfLine(geo(rightTriangleCoords(2)), geo(rightTriangleCoords(1)), geo(leftTriangleCoords(2)), True) = True Then Return False
        If pointRightOfLine(geo(leftTriangleCoords(2)), geo(leftTriangleCoords(1)), geo(rightTriangleCoords(2)), True) = True Then Return False


        '=========================== If we've made it this far, we can get down to business =========================================
        ' Update the edge feature
        Dim newEdgeFeature As Feature = createEdgeFeature(rightTrianglePoints(2), leftTriangleNodes(2))

        'Rewrite the forward and backward pointers to reflect the new topology.
        Dim leftPolyID As Integer = LPoly(edgeNum)
        Dim rightPolyID As Integer = RPoly(edgeNum)
        Dim fromNodeID As Integer = Me.FromNode(edgeNum)
        Dim toNodeID As Integer = Me.ToNode(edgeNum)
        Dim nextEdgeForward As Integer = NextForward(edgeNum)
        Dim nextEdgeBack As Integer = NextBackward(edgeNum)

        dsUtils.FS.editMoveCoordinate(edgeFS, edgeNum, 0, newEdgeFeature.Coordinates(0))
        dsUtils.FS.editMoveCoordinate(edgeFS, edgeNum, 1, newEdgeFeature.Coordinates(1))

        ' The edge now runs from the left polygon's apex to the right polygon's apex. The forward
        ' and backward links set here are overwritten just below.
        setDCEL(edgeNum, rightTrianglePoints(2), leftTriangleNodes(2), leftPolyID, rightPolyID, nextEdgeForward, nextEdgeBack)

        'Now for the fun part... rewiring the rest of the triangles.

        Dim topNodeCCW As Integer = rightTriangleEdges(1)
        ' Edge 1 of the old left triangle moves to the right polygon, and edge 1 of the old right
        ' triangle moves to the left one. Both edges 2 stay where they were.
        Dim topNodeCW As Integer = rightTriangleEdges(2)
        Dim botNodeCW As Integer = leftTriangleEdges(1)
        Dim botNodeCCW As Integer = leftTriangleEdges(2)

        If RPoly(topNodeCCW) = oldLeftPoly Then
            RPoly(topNodeCCW) = oldRightPoly
        End If
        If LPoly(topNodeCCW) = oldLeftPoly Then
            LPoly(topNodeCCW) = oldRightPoly
        End If

        If RPoly(botNodeCW) = oldRightPoly Then
            RPoly(botNodeCW) = oldLeftPoly
        End If
        If LPoly(botNodeCW) = oldRightPoly Then
            LPoly(botNodeCW) = oldLeftPoly
        End If

        NextForward(edgeNum) = botNodeCCW
        NextBackward(edgeNum) = topNodeCW

        ' Each outer edge is checked on both links because its stored direction is unknown. Only
        ' the link that pointed at the old neighbour is changed.
        If NextForward(topNodeCCW) = topNodeCW Then
            NextForward(topNodeCCW) = edgeNum
        End If
        If NextBackward(topNodeCCW) = topNodeCW Then
            NextBackward(topNodeCCW) = edgeNum
        End If
        If NextForward(topNodeCW) = edgeNum Then
            NextForward(topNodeCW) = botNodeCW
        End If
        If NextBackward(topNodeCW) = edgeNum Then
            NextBackward(topNodeCW) = botNodeCW
        End If
        If NextForward(botNodeCW) = botNodeCCW Then
            NextForward(botNodeCW) = edgeNum
        End If
        If NextBackward(botNodeCW) = botNodeCCW Then
            NextBackward(botNodeCW) = edgeNum
        End If
        If NextForward(botNodeCCW) = edgeNum Then
            NextForward(botNodeCCW) = topNodeCCW
        End If
        If NextBackward(botNodeCCW) = edgeNum Then
            NextBackward(botNodeCCW) = topNodeCCW
        End If

        ' Both polygon edge lists are reset to the flipped edge, the one edge known to border
        ' both.
        Me.polyStartEdgeList(oldLeftPoly).Clear()
        Me.polyStartEdgeList(oldRightPoly).Clear()
        Me.polyStartEdgeList(oldLeftPoly).Add(edgeNum)
        Me.polyStartEdgeList(oldRightPoly).Add(edgeNum)

        Return (True)
    End Function

    ''' <summary>
    ''' This function checks to see if the the edge indicated should be flipped in order to bring the TIN a little
    ''' closer to having the Delauney triangulation criterion that no point can strictly fall inside the 
    ''' circumcircle of a triangle. This criterion helps create better triangles with angles closer to 60, and which
    ''' lead to fewer unattractive triangles.
    ''' </summary>
    ''' <param name="edgeNum">The ID number of the edge to be tested. If flipping the edge is acceptable, the point 
    ''' indicies will also be fixed before exiting the function.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function tryDelauneyFlip(edgeNum As Integer, Optional toleranceInDegrees As Double = 0.01) As Boolean
        If LPoly(edgeNum) = -1 Then Return False
        If RPoly(edgeNum) = -1 Then Return False

        ' If this edge's shape doesn't match the angle-sum criterion, attempt to flip the edge. 
        ' This computationally easy way to pick which direction to twist the edge insures that the "inner" angle will never exceed 180 degrees.
        Dim A As Coordinate = nodeCoordinate(FromNode(edgeNum))
        Dim B As Coordinate = nodeCoordinate(ToNode(edgeNum))
        Dim left As Coordinate = nodeCoordinate(leftNode(edgeNum))
        Dim right As Coordinate = nodeCoordinate(rightNode(edgeNum))
        Dim angle1 As Double = angle(left.X, left.Y, A.X, A.Y, B.X, B.Y, True, True)
        Dim angle2 As Double = angle(right.X, right.Y, B.X, B.Y, A.X, A.Y, True, True)
        ' Example: angles of 100 and 95 sum to 195, above 180.01, so flipEdge is called. Its own
        ' checks can still refuse the flip.
        If (angle1 + angle2) > (180 + toleranceInDegrees) Then
            Return flipEdge(edgeNum)
        Else
            Return False
        End If
    End Function
    Private Sub forceDelauney(fixedNode As Integer, triangle As Integer, Optional ByVal toleranceInDegrees As Double = 0.1)
        ' The edge opposite fixedNode in the triangle is tested. After a flip, both triangles on
        ' that edge contain fixedNode, and each is tested in turn. The recursion stops once no
        ' edge flips.
        Dim otherEdge As Integer = oppositeEdge(fixedNode, triangle)
        Dim flipped As Boolean = tryDelauneyFlip(otherEdge, 0.01)
        If fixedNode = 3334 And triangle = 6640 Then cTINUtils.checkTopology(Me, 179.99)

        If flipped Then
            forceDelauney(fixedNode, LPoly(otherEdge), 0.1)
            forceDelauney(fixedNode, RPoly(otherEdge), 0.1)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the index from every node, in node order or in random order. Insertion order shapes
    ''' the tree, but each entry's user index is its node ID either way. The old index is replaced
    ''' only at the end.
    ''' </summary>
    Public Sub updateNodeIndex(Optional randomize As Boolean = False)
        Dim newIndex As New twoDTree
        Dim newOrder() As Integer
        If randomize Then
            newOrder = Sorting.randomOrder(numNodes)
        Else
            newOrder = Sorting.sequenceVector(numNodes)
        End If

        For i As Integer = 0 To UBound(newOrder)
            Dim C As Coordinate = nodeCoordinate(newOrder(i))
            newIndex.addPoint(C.X, C.Y, newOrder(i), -1, -1, True, True)
        Next

        If randomize Then
            ' The newIndex has been created for the nodes in a new, random order, Fix the child/parent relationships
            Dim id2ndx(UBound(newOrder)) As Integer
            For i As Integer = 0 To UBound(newOrder)
                id2ndx(newOrder(i)) = i
            Next
            ' Create a temporary NodeInfo structure for the new index
            Dim origIndexInfo(UBound(newOrder)) As twoDTree.NodeInfo
            For i As Integer = 0 To UBound(newOrder)
                origIndexInfo(newOrder(i)) = newIndex.nodeInformation(i)
                If origIndexInfo(newOrder(i)).LeftChild > -1 Then origIndexInfo(newOrder(i)).LeftChild = newOrder(origIndexInfo(newOrder(i)).LeftChild)
                If origIndexInfo(newOrder(i)).MiddleChild > -1 Then origIndexInfo(newOrder(i)).MiddleChild = newOrder(origIndexInfo(newOrder(i)).MiddleChild)
                If origIndexInfo(newOrder(i)).RightChild > -1 Then origIndexInfo(newOrder(i)).RightChild = newOrder(origIndexInfo(newOrder(i)).RightChild)
                If origIndexInfo(newOrder(i)).Parent > -1 Then origIndexInfo(newOrder(i)).Parent = newOrder(origIndexInfo(newOrder(i)).Parent)
            Next
        End If

        ptIndex = newIndex

    End Sub

    ''' <summary>
    ''' Flips edges that cross the segment from A to B until the two nodes are neighbours. Returns
    ''' False when a crossing edge borders the outer region or when the same edge would be flipped
    ''' twice, which keeps the loop finite.
    ''' </summary>
    Public Function forceConnectNodes(A As Integer, B As Integer) As Boolean
        ' Return False if the connection was abandoned.

        ' If there are 2 or fewer nodes, then don't bother doing anything.
        If Me.numNodes <= 2 Then Return (True)

        Dim edgeID As Integer = Me.edgeBetween(A, B)
        Dim edgeID2 As Integer = Me.edgeBetween(B, A)
        Dim flippedEdges As New SortedSet(Of Integer)

        ' edgeBetween returns -1 once the nodes are neighbours and -999 when no crossing edge is
        ' found. Either value ends the loop with True.
        While edgeID > -1 And edgeID2 > -1
            ' Don't flip an edge if it has a null triangle on either side of it.

            If RPoly(edgeID) = -1 Then
                Return (False)
            End If

            If LPoly(edgeID) = -1 Then
                Return (False)
            End If

            If RPoly(edgeID2) = -1 Then
                Return (False)
            End If

            If LPoly(edgeID2) = -1 Then
                Return (False)
            End If

            ' If flipping one of the edges is harder (the angles are closes to 90 than the other edge, then start with the "easier" one
            If flipCost(edgeID) < flipCost(edgeID2) Then
                If flippedEdges.Contains(edgeID) Then Return (False)
                flippedEdges.Add(edgeID)
                ' If flipEdge refuses, the same edge comes back on the next pass, and the
                ' flippedEdges check then ends with False.
                flipEdge(edgeID)

                edgeID = Me.edgeBetween(A, B)

            Else
                If flippedEdges.Contains(edgeID2) Then Return (False)
                flippedEdges.Add(edgeID2)

                flipEdge(edgeID2)

                edgeID2 = Me.edgeBetween(B, A)

            End If


        End While
        Return (True)
    End Function

    ''' <summary>
    ''' The edge can be flipped only if neither end node lies inside the triangle formed by the
    ''' other three nodes.
    ''' </summary>
    Public Overridable Function edgeFlippable(edgeID As Integer) As Boolean
        ' If the edge does not belong to the triangles on both sides of it then the answer is no.
        If LPoly(edgeID) = -1 Then Return False
        If RPoly(edgeID) = -1 Then Return False

        ' Get the elements needed for the evaluation 
        Dim fromPt As geoPoint = geo(nodeCoordinate(FromNode(edgeID)))
        Dim toPt As geoPoint = geo(nodeCoordinate(ToNode(edgeID)))
        Dim leftPt As geoPoint = geo(nodeCoordinate(leftNode(edgeID)))
        Dim rightPt As geoPoint = geo(nodeCoordinate(rightNode(edgeID)))

        ' If either of the other two nodes falls within the triangle created by replacing the edge with 
        ' a connection between the two extra nodes, then the edge is not flippable
        If pointInPolygon(fromPt, {leftPt, toPt, rightPt}) Then Return False
        If pointInPolygon(toPt, {leftPt, rightPt, fromPt}) Then Return False

        Return True
    End Function


    ''' <summary>
    ''' Hull edges cost positive infinity, so forceConnectNodes never prefers them. Example: a
    ''' smallest angle of 30 gives a cost of 150.
    ''' </summary>
    Public Function flipCost(edgeID As Integer) As Double
        ' Returns the difference between 180 and the smallest of the conflicting angles

        ' If the edge is on the convex hull, then flipping is not an option
        If RPoly(edgeID) = -1 OrElse LPoly(edgeID) = -1 Then Return Double.PositiveInfinity
        Dim A As Coordinate = nodeCoordinate(FromNode(edgeID))
        Dim B As Coordinate = nodeCoordinate(ToNode(edgeID))
        Dim aCoord As Coordinate = nodeCoordinate(rightNode(edgeID))
        Dim bCoord As Coordinate = nodeCoordinate(leftNode(edgeID))

        Dim looseAngles As New List(Of Double) From {
            angle(bCoord.X, bCoord.Y, A.X, A.Y, aCoord.X, aCoord.Y, True, True),
            angle(bCoord.X, bCoord.Y, B.X, B.Y, aCoord.X, aCoord.Y, True, True),
            angle(aCoord.X, aCoord.Y, A.X, A.Y, bCoord.X, bCoord.Y, True, True),
            angle(aCoord.X, aCoord.Y, B.X, B.Y, bCoord.X, bCoord.Y, True, True),
            angle(A.X, A.Y, bCoord.X, bCoord.Y, aCoord.X, aCoord.Y, True, True),
            angle(B.X, B.Y, bCoord.X, bCoord.Y, aCoord.X, aCoord.Y, True, True)}

        Dim minAngle As Double = looseAngles.Min

        flipCost = 180 - minAngle
    End Function

    Friend Function getParallelogramNodes(edgeID As Integer) As Integer()
        Dim Tri1 As Integer = RPoly(edgeID)
        Dim Tri2 As Integer = LPoly(edgeID)
        Return getParallelogramNodes(Tri1, Tri2)
    End Function
    ''' <summary>
    ''' Returns the quadrilateral's corners in order: the shared edge's from node, the apex across
    ''' its backward link, its to node, and the apex across its forward link. tri1 and tri2 must
    ''' share an edge.
    ''' </summary>
    Friend Function getParallelogramNodes(tri1 As Integer, tri2 As Integer) As Integer()
        Dim edgeID As Integer
        edgeID = sharedEdge_triangles(tri1, tri2)

        Dim parNodes(3) As Integer
        parNodes(0) = FromNode(edgeID)
        Dim edgeID2 As Integer = NextBackward(edgeID)
        parNodes(1) = otherNode(parNodes(0), edgeID2)
        parNodes(2) = ToNode(edgeID)
        Dim edgeID4 As Integer = NextForward(edgeID)
        parNodes(3) = otherNode(parNodes(2), edgeID4)

        Return parNodes
    End Function
#End Region


#Region "Path/edge handlers"

    ''' <summary>
    ''' Collects the edges that cross the segment from origin to destination, in order from the
    ''' origin. The counter caps the walk at numNodes steps.
    ''' </summary>
    Public Function edgesBetween(originNodeID As Integer, destinationNodeID As Integer) As List(Of Integer)
        ' This function returns a list of edges that intersect the line segment created from originNodeID to 
        ' destinationNodeID. Given the built-in functionality of the edgeBetween function, it is a trivial matter
        ' to loop through all of the neighbouring points.
        Dim pathEdges As New List(Of Integer)
        Dim edgeID As Integer = Me.edgeBetween(originNodeID, destinationNodeID)
        Dim counter As Integer = 0
        ' The walk stops at the first edge that touches the destination, and that edge is not
        ' added.
        While (FromNode(edgeID) <> destinationNodeID) And (ToNode(edgeID) <> destinationNodeID) And (counter < numNodes)
            counter += 1
            pathEdges.Add(edgeID)
            edgeID = Me.edgeBetween(originNodeID, destinationNodeID, edgeID)
        End While

        Return pathEdges
    End Function

    ''' <summary>
    ''' Returns the nodes along a path between two points in a triangle network. 
    ''' Assumes that there is a path between the two nodes and that that the path 
    '''   is not travelling through a forking structure (as in broken triangles)
    ''' 
    ''' The path returned includes both origin and destination nodes. This routine 
    ''' provides the full list of nodes between the two points 
    '''  
    ''' </summary>
    ''' <param name="orig"></param>
    ''' <param name="dest"></param>
    ''' <returns></returns>
    Public Function pathBetween(orig As Integer, dest As Integer) As List(Of Integer)
        Dim Nodes As New List(Of Integer)
        Dim EdgeIDs As List(Of Integer) = edgesBetween(orig, dest)
        Nodes.Add(orig)

        ' There must be at least one crossing edge between the two nodes.
        Dim firstEdge As Integer = EdgeIDs(0)
        Dim furthesttoNode As Integer
        Dim lastToNode As Integer
        ' First, find the far neighbour of our starting node (current node) that is furthest along the path between orig and dest
        Dim fromTest As Integer = farNeighborOnPath(orig, dest, FromNode(firstEdge), EdgeIDs)
        Dim toTest As Integer = farNeighborOnPath(orig, dest, ToNode(firstEdge), EdgeIDs)
        Dim fromBest As Double = lineProportion(nodeGeo(orig), nodeGeo(dest), nodeGeo(fromTest))
        Dim toBest As Double = lineProportion(nodeGeo(orig), nodeGeo(dest), nodeGeo(toTest))
        ' Of the first crossed edge's two ends, the one whose furthest neighbour gets further
        ' along the path becomes the path's second node.
        If fromBest > toBest Then
            furthesttoNode = fromTest
            Nodes.Add(FromNode(firstEdge))
            firstEdge = sharedEdge_nodes(FromNode(firstEdge), fromTest)
        Else
            furthesttoNode = toTest
            Nodes.Add(ToNode(firstEdge))
            firstEdge = sharedEdge_nodes(ToNode(firstEdge), toTest)
        End If

        ' Next, add the furthesttoNode node to the list of nodes.
        Nodes.Add(furthesttoNode)
        Dim ctr As Integer = 0
        lastToNode = furthesttoNode
        ' The loop ends at the last crossing edge, or after EdgeIDs.Count + 5 steps.
        While firstEdge <> EdgeIDs.Last And ctr < EdgeIDs.Count + 5

            'now find the far neighbor for the current toNode that is closest to the destination
            furthesttoNode = farNeighborOnPath(orig, dest, lastToNode, EdgeIDs)
            Nodes.Add(furthesttoNode)
            firstEdge = sharedEdge_nodes(lastToNode, furthesttoNode)
            lastToNode = furthesttoNode
            ctr += 1

        End While
        Nodes.Add(dest)

        Return Nodes
    End Function

    ''' <summary>
    ''' Only neighbours joined to N by an edge in edgeList are considered. Returns -1 when none gets
    ''' further along than N's own projection.
    ''' </summary>
    Private Function farNeighborOnPath(orig As Integer, dest As Integer, N As Integer, edgeList As IEnumerable(Of Integer)) As Integer
        ' This function returns the node ID of the neighboring node of N that is farthest along the line between
        ' the orig and dest nodes.

        ' Get the neighbouring edges of this node; intersect it with the path edges list.
        Dim activeEdges As List(Of Integer) = nodeEdgeIDs(N)
        activeEdges = activeEdges.Intersect(edgeList).ToList
        ' Get the neighboring nodes of this node
        Dim neighborNodes As New List(Of Integer)
        For Each E As Integer In activeEdges
            neighborNodes.Add(otherNode(N, E))
        Next

        ' Find the farthest node.
        '  First find the current node's projected location and proportion of the line along the orig-dest line
        Dim Nprj As geoPoint = projectPointToLine(nodeGeo(N), nodeGeo(orig), nodeGeo(dest))
        Dim lpCurNode As Double = lineProportion(nodeGeo(orig), nodeGeo(dest), Nprj)

        ' Then find the neighbouring node that has the most advanced proportion.
        Dim lpBestNode As Double = lpCurNode
        Dim bestNodeID As Integer = -1
        For Each nnID As Integer In neighborNodes
            ' First determine whether the line between nnID and N intersects the orig-dest path.
            ' If so, then use the lineProportion of that intersection point (otherwise do not).
            Dim IPt As geoPoint
            Dim iResult As Tuple(Of geoPoint, eIntersectionType) = intersection(nodeGeo(orig), nodeGeo(dest), nodeGeo(N), nodeGeo(nnID))
            If iResult.Item2 = eIntersectionType.Successful Then
                IPt = iResult.Item1
            End If
            If iResult.Item2 = eIntersectionType.NodeIntersection Then
                IPt = nodeGeo(nnID)
            End If

            ' Progress is measured where the link from N crosses the orig-dest line, or at the
            ' neighbour itself for a node intersection.
            If iResult.Item2 <> eIntersectionType.NoIntersection Then
                Dim lpNN As Double = lineProportion(nodeGeo(orig), nodeGeo(dest), IPt)
                If lpNN > lpBestNode Then
                    lpBestNode = lpNN
                    bestNodeID = nnID
                End If
            End If
        Next

        Return bestNodeID
    End Function

    ''' <summary>
    ''' Returns the ID of a TIN edge crossing the line between the two specified nodes. If the nodes
    ''' are neighbours then return -1.
    ''' </summary>
    ''' <param name="A"></param>
    ''' <param name="B"></param>
    ''' <returns></returns>
    Public Function edgeBetween(A As Integer, B As Integer) As Integer
        ' Returns -1 of either node ID is -1
        If A = -1 Then Return (-1)
        If B = -1 Then Return (-1)

        ' This function searches through the edges along the polygon to find a line that intersects
        ' the line drawn between origin (A) and destination (B).

        Dim originNodePoint As geoPoint = nodeGeo(A)
        Dim destinationNodePoint As geoPoint = nodeGeo(B)

        Dim edgeIDs As List(Of Integer) = nodeEdgeIDs(A)

        ' If the two nodes are neighbours (share the same edge) then return -1
        For Each edgeID As Integer In edgeIDs
            If (FromNode(edgeID) = B) Or (ToNode(edgeID) = B) Then
                edgeBetween = -1
                Exit Function
            End If
        Next

        ' Get the edges surrounding node A
        Dim surroundingEdgeIDs As List(Of Integer) = surroundingEdges(A, edgeIDs)

        ' Only the far edges of the triangles around A are tested, so the result is the first edge
        ' the segment crosses on leaving A. -999 means none crossed.
        For Each edgeID As Integer In surroundingEdgeIDs

            Dim edgeFrom As geoPoint = nodeGeo(FromNode(edgeID))
            Dim edgeTo As geoPoint = nodeGeo(ToNode(edgeID))

            ' The edge crosses the line from origin to destination; return that edge
            If lineSegmentsIntersect(originNodePoint, destinationNodePoint, edgeFrom, edgeTo, False, Nothing, 0.0000001) Then
                Return (edgeID)
            End If
        Next

        Return (-999)
    End Function

    ''' <summary>
    ''' Find an edge connecting two nodes, but exclude any path through the triangle indicated by the priorEdge's right/left polygon
    ''' that would pass through the priorEdge.
    ''' i.e., the edge returned by this function will always be an edge for which the extended line from 
    ''' origin to destination intersects with the line defined by edgeID.
    ''' </summary>
    ''' <param name="startNode">Point ID of the starting point for the search</param>
    ''' <param name="targetNode">Point ID of the point to be located</param>
    ''' <param name="priorEdge">Edge ID of the edge that was crossed on the last iteration of the function.</param>
    ''' <returns></returns>
    Public Function edgeBetween(startNode As Integer, targetNode As Integer, priorEdge As Integer) As Integer
        ' Returns -1 of either node ID is -1
        If startNode < 0 Then Return (-1)
        If targetNode < 0 Then Return (-1)
        ' The walk continues from priorEdge, so the candidates are the edges of the triangles
        ' beside it.
        If priorEdge < 0 Then Return (-1)

        Dim StartNodePt As geoPoint = nodeGeo(startNode)
        Dim TargetNodePt As geoPoint = nodeGeo(targetNode)
        Dim OldEdgeFromPt, OldEdgeToPt As geoPoint
        OldEdgeFromPt = nodeGeo(FromNode(priorEdge))
        OldEdgeToPt = nodeGeo(ToNode(priorEdge))

        ' The old edge must cross the search line for the node.
        If Not lineSegmentsIntersect(StartNodePt, TargetNodePt, OldEdgeFromPt, OldEdgeToPt, False, Nothing, 0.0000001) Then Return -1

        ' Find the intersection of the old edge and the search line for the node.
        Dim iResult As Tuple(Of geoPoint, eIntersectionType) = intersection(StartNodePt, TargetNodePt, OldEdgeFromPt, OldEdgeToPt)
        If iResult.Item2 = eIntersectionType.NoIntersection Then Return -1

        Dim edgeIDs As New List(Of Integer)
        ' When the segment passes exactly through a node, the triangles on both sides of priorEdge
        ' supply candidates. Otherwise only the side the target lies on does.
        If iResult.Item2 = eIntersectionType.NodeIntersection Then
            edgeIDs.Add(forwardRight(priorEdge))
            edgeIDs.Add(backwardRight(priorEdge))
            edgeIDs.Add(forwardLeft(priorEdge))
            edgeIDs.Add(backwardLeft(priorEdge))
        ElseIf pointRightOfLine(OldEdgeFromPt, OldEdgeToPt, TargetNodePt, True) Then
            edgeIDs.Add(forwardRight(priorEdge))
            edgeIDs.Add(backwardRight(priorEdge))
        Else
            edgeIDs.Add(forwardLeft(priorEdge))
            edgeIDs.Add(backwardLeft(priorEdge))
        End If

        For Each E As Integer In edgeIDs
            Dim edgeFrom As geoPoint = nodeGeo(FromNode(E))
            Dim edgeTo As geoPoint = nodeGeo(ToNode(E))

            ' The edge crosses the line from origin to destination; return that edge
            If lineSegmentsIntersect(StartNodePt, TargetNodePt, edgeFrom, edgeTo, False, Nothing, 0.0000001) Then
                edgeBetween = E
                Exit Function
            End If
        Next

        Return (-999)
    End Function

    ''' <summary>
    ''' Picks an edge of triangleID that has the point on its far side and a triangle beyond it, so
    ''' the search can step toward the point. Returns -1 when there is none.
    ''' </summary>
    Private Function edgeTowardPoint(triangleID As Integer, ptX As Double, ptY As Double, Optional excludeEdge As Integer = -1) As Integer
        ' Examine each edge of the triangle to see which one is "toward" the point from the TIN.
        Dim edgeIDs As List(Of Integer) = polyEdgeIDs(triangleID)
        Dim bestEdge As Integer = -1
        Dim candidateEdges As New List(Of Integer)
        Dim bestDist As Double = -1

        For Each E As Integer In edgeIDs
            Dim fromNode As Integer = Me.FromNode(E)
            Dim toNode As Integer = Me.ToNode(E)
            Dim otherPoly As Integer = -1
            Dim fromAndPolyLeft As Boolean
            If LPoly(E) = triangleID Then
                fromAndPolyLeft = True
                otherPoly = RPoly(E)
            ElseIf RPoly(E) = triangleID Then
                fromAndPolyLeft = False
                otherPoly = LPoly(E)
            Else
                MsgBox("Topological error found in cTriangularNetwork.TriangleContainingPoint. Please report!")
            End If

            Dim Nfrom As Coordinate = nodeCoordinate(fromNode)
            Dim Nto As Coordinate = nodeCoordinate(toNode)
            Dim bPtToRight As Boolean = pointRightOfLine(Nfrom.X, Nfrom.Y, Nto.X, Nto.Y, ptX, ptY)


            ' An edge is a candidate if the point lies on the far side of it and there is a
            ' polygon on that side to move into.
            If ((fromAndPolyLeft = bPtToRight) AndAlso (otherPoly <> -1)) Then candidateEdges.Add(E)

        Next

        ' If there are no candidate edges, then something is wrong! Or, the new point is inside the startPoly.
        ' If there are multiple edges, then pick the best one.

        Select Case candidateEdges.Count
            Case 0
                Return (-1)

            Case 1
                Return (candidateEdges.Item(0))

            Case Else
                ' If we've made it this far, then there are multiple edges that are "toward the point" and we just need to 
                ' find the best choice.
                bestDist = -1

                For Each E As Integer In candidateEdges
                    Dim fromIndex As Integer = FromNode(E)
                    Dim toIndex As Integer = ToNode(E)

                    Dim fromCoord As Coordinate = nodeCoordinate(fromIndex)
                    Dim toCoord As Coordinate = nodeCoordinate(toIndex)

                    Dim cXs(2) As Double
                    Dim cYs(2) As Double

                    cXs(0) = fromCoord.X
                    cXs(1) = toCoord.X
                    cXs(2) = ptX
                    cYs(0) = fromCoord.Y
                    cYs(1) = toCoord.Y
                    cYs(2) = ptY

                    ' Among several candidates, the one the point lies furthest beyond wins.
                    ' triArea divided by the edge length is proportional to the point's distance
                    ' from the edge's line. Example: an edge of length 4 with triArea 6 scores
                    ' 1.5.
                    Dim triArea As Double = Math.Abs(triangleArea(cXs(0), cYs(0), cXs(1), cYs(1), ptX, ptY))
                    Dim dist As Double = distance(fromCoord.X, fromCoord.Y, toCoord.X, toCoord.Y)
                    Dim HeightToNewEdge As Double = triArea / dist

                    If HeightToNewEdge > bestDist Then
                        bestDist = HeightToNewEdge
                        bestEdge = E

                    End If
                Next
                Return bestEdge

        End Select

    End Function


    ''' <summary>
    ''' Returns the edge of onTriangle that does not touch fromNode, or -1 when every edge touches
    ''' it.
    ''' </summary>
    Private Function oppositeEdge(fromNode As Integer, onTriangle As Integer) As Integer
        Dim edgeIDs As List(Of Integer) = polyEdgeIDs(onTriangle)
        Dim returnEdge As Integer = -1
        For Each E As Integer In edgeIDs
            If Me.FromNode(E) <> fromNode AndAlso ToNode(E) <> fromNode Then
                returnEdge = E
            End If
        Next
        Return returnEdge
    End Function
#End Region

    Public Function nearestNodeID(fromX As Double, fromY As Double) As Integer
        ' The user index is the node ID; the tree position is one only when the index was built
        ' in node order.
        Return ptIndex.nearestNodeID(fromX, fromY, True)
    End Function
    ''' <summary>
    ''' Searches through all the nodes of one triangle (or polygon) and finds the one that is closest to the specified location.
    ''' If specified triangle is null or has no nodes, then return -1.
    ''' </summary>
    ''' <param name="fromX"></param>
    ''' <param name="fromY"></param>
    ''' <param name="inTriangle">The polygonID number of the triangle to be searched (-1 for outer polygon)</param>
    ''' <returns></returns>
    Public Function nearestNodeID(fromX As Double, fromY As Double, inTriangle As Integer) As Integer

        Dim nodeIDs() As Integer = polyNodeIDs(inTriangle).ToArray
        If nodeIDs Is Nothing Then Return -1
        If nodeIDs.Count = 0 Then Return -1


        Dim bestID As Integer = nodeIDs(0)
        Dim C As Coordinate = nodeCoordinate(bestID)
        Dim bestDist As Double = BKGeom.distance(fromX, fromY, C.X, C.Y)

        For i As Integer = 1 To nodeIDs.Length - 1
            Dim id As Integer = nodeIDs(i)
            C = nodeCoordinate(id)
            Dim alt_dist As Double = BKGeom.distance(fromX, fromY, C.X, C.Y)
            If alt_dist < bestDist Then
                bestDist = alt_dist
                bestID = id
            End If
        Next

        Return bestID
    End Function
    ''' <summary>
    ''' For the outer region, the nearest hull node is found first, then the hull edge at that node
    ''' with the smallest angle toward the point. For a triangle, the edge whose infinite line is
    ''' closest wins, so an edge can win on its extension.
    ''' </summary>
    Public Function nearestEdgeID(fromX As Double, fromY As Double, inTriangle As Integer) As Integer
        Dim bestEdge As Integer = -1
        If inTriangle = -1 Then
            ' If the triangle is the outer triangle then 
            '  first find the node closest to the test point, 
            Dim OuterIDList As List(Of Integer) = polyNodeIDs(-1)
            If OuterIDList IsNot Nothing Then
                Dim closestNodeID As Integer = -1
                Dim minDist As Double
                For Each id As Integer In OuterIDList
                    Dim C As Coordinate = nodeCoordinate(id)
                    Dim alt_dist As Double = BKGeom.distance(fromX, fromY, C.X, C.Y)
                    If (closestNodeID = -1 Or alt_dist < minDist) Then
                        minDist = alt_dist
                        closestNodeID = id
                    End If
                Next
                Dim cNC As Coordinate = nodeCoordinate(closestNodeID)
                Dim bestAngle As Double = 0

                ' Then loop through all the edges connected to this node. Find the one with the most acute angle
                For Each E As Integer In nodeEdgeIDs(closestNodeID)
                    If RPoly(E) = -1 Or LPoly(E) = -1 Then
                        ' Look only at the "outer" edges.
                        Dim otherNodeID As Integer = otherNode(closestNodeID, E)
                        Dim oNC As Coordinate = nodeCoordinate(otherNodeID)
                        Dim theAngle As Double = angle(cNC.X, cNC.Y, fromX, fromY, oNC.X, oNC.Y, False, True)

                        If bestEdge = -1 Or theAngle < bestAngle Then
                            bestAngle = theAngle
                            bestEdge = E
                        End If

                    End If

                Next
            End If

            Return bestEdge

        End If


        Dim bestDist As Double = -1

        Dim polyEdgeList As List(Of Integer) = polyEdgeIDs(inTriangle)
        For Each E As Integer In polyEdgeList
            Dim fromNode As Integer = Me.FromNode(E)
            Dim toNode As Integer = Me.ToNode(E)
            Dim fromC As Coordinate = nodeCoordinate(fromNode)
            Dim toC As Coordinate = nodeCoordinate(toNode)

            ' Get the coefficients of the line
            Dim A, B, c As Double
            lineStandardEquation(fromC.X, fromC.Y, toC.X, toC.Y, A, B, c)

            ' Find the distance of the line to the point
            Dim dist As Double = distanceFromPointToLine(fromX, fromY, A, B, c)

            If bestDist = -1 Then
                ' If this is the first valid distance, set both variables
                bestDist = dist
                bestEdge = E
            Else
                ' otherwise, keep working on a best solution until we get one with the smallest distance.
                If dist < bestDist Then
                    bestDist = dist
                    bestEdge = E
                End If
            End If

        Next

        Return bestEdge
    End Function
    ''' <summary>
    ''' True when the point is within tolerance of a corner on both axes, within a fixed 0.0000001
    ''' of an edge, or inside the triangle. A missing node list gives False.
    ''' </summary>
    Private Function pointInTriangle(ptX As Double, ptY As Double, triangleID As Integer, Optional tolerance As Double = 0.00000001) As Boolean
        Dim ptsList As List(Of Integer) = polyNodeIDs(triangleID)
        If ptsList Is Nothing Then Return False
        For Each nID As Integer In ptsList
            Dim C As Coordinate = nodeCoordinate(nID)
            If Math.Abs(C.X - ptX) <= tolerance And Math.Abs(C.Y - ptY) <= tolerance Then Return True
        Next

        Dim edgeList As List(Of Integer) = polyEdgeIDs(triangleID)
        For Each eID As Integer In edgeList
            Dim fromC As Coordinate = nodeCoordinate(FromNode(eID))
            Dim toC As Coordinate = nodeCoordinate(ToNode(eID))
            If pointOnLineSegment(ptX, ptY, fromC.X, fromC.Y, toC.X, toC.Y, 0.0000001) Then Return True
        Next

        Dim ptList As List(Of Integer) = polyNodeIDs(triangleID)
        Dim CL As New List(Of Coordinate)
        For Each nID As Integer In ptList
            CL.Add(nodeCoordinate(nID))
        Next
        Dim PXs() As Double
        Dim PYs() As Double
        getXYarrays(CL, PXs, PYs, False)
        pointInTriangle = pointInPolygon(ptX, ptY, PXs, PYs)

    End Function

#Region "data Query"

    Public Function sharedEdge_triangles(TriangleA As Integer, TriangleB As Integer) As Integer
        Dim edgeListA As List(Of Integer) = polyEdgeIDs(TriangleA)
        Dim edgeListB As List(Of Integer) = polyEdgeIDs(TriangleB)

        For Each A As Integer In edgeListA
            For Each B As Integer In edgeListB
                If A = B Then Return (A)
            Next
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Without polygon edge lists, every edge is scanned. The result is -1 when the nodes are not
    ''' neighbours.
    ''' </summary>
    Public Function sharedEdge_nodes(nodeA As Integer, nodeB As Integer) As Integer
        ' If the topology doesn't have the updated list of polygon edges, then
        '    search through the list of edges and find any lines that connect these points.
        If pPolyEdge Is Nothing OrElse pPolyEdge.Count = 0 Then
            For i As Integer = 0 To numEdges - 1
                If (FromNode(i) = nodeA And ToNode(i) = nodeB) OrElse
                   (ToNode(i) = nodeA And FromNode(i) = nodeB) Then
                    Return i
                End If
            Next


        Else
            Dim edgeListA As List(Of Integer) = nodeEdgeIDs(nodeA)
            Dim edgeListB As List(Of Integer) = nodeEdgeIDs(nodeB)
            For Each A As Integer In edgeListA
                For Each B As Integer In edgeListB
                    If A = B Then Return (A)
                Next
            Next
        End If
        Return -1
    End Function
#End Region


    'Locating and identifying =======================================================================
#Region "Locating and identifying objects"


    ''' <summary>
    ''' Tests polygons in ID order and returns the first that contains the point, or -1. The cost
    ''' grows with the number of triangles.
    ''' </summary>
    Public Function TriangleContainingPoint_brute(x As Double, y As Double) As Integer
        TriangleContainingPoint_brute = -1
        For p As Integer = 0 To polygonFS(Nothing, Nothing).NumRows - 1
            Dim coords As IList(Of Coordinate) = polygon(p).Coordinates
            Dim cX() As Double
            Dim cY() As Double
            getXYarrays(coords, cX, cY, False)
            If pointInPolygon(x, y, cX, cY) Then
                TriangleContainingPoint_brute = p
                Exit For
            End If

        Next
    End Function

    Public Function TriangleContainingPoint(x As Double, y As Double, Optional tolerance As Double = 0.00000001, Optional guessTriangle As Integer = -1) As Integer
        ' This function takes in the coordinates of a point and returns 
        ' either (1) The triangle on the TIN that contains the point, or (2) -1 if the point falls outside
        ' all the triangles.
        ' To improve the efficiency of this function, we use the nearest node to find the most likely starting
        ' triangle, then step through the neighbouring triangles toward the point.

        Dim startTriangle As Integer

        ' With an empty index there is no start node, so the point counts as outside.
        If ptIndex.numPoints = 0 Then Return -1

        Dim nearestNodeNdx As Integer = -1
        Dim nn As Integer = -1


        ' If no guess triangle is specified, then use the nearest node for picking the 
        ' triangle to start looking for our point.
        If guessTriangle = -1 Then
            nearestNodeNdx = ptIndex.nearestNodeID(x, y, False)
            ' When the point sits exactly on the nearest indexed node, the walk starts from the
            ' second-nearest node instead.
            If (ptIndex.nodeInformation(nearestNodeNdx).X = x And ptIndex.nodeInformation(nearestNodeNdx).Y = y) Then
                nearestNodeNdx = ptIndex.nearestNodeIDs(x, y, 2, False).Last.ID
            End If
            ' Index entries store the node ID as their user index. nn is therefore a node ID,
            ' while nearestNodeNdx is a position in the index.
            nn = ptIndex.nodeInformation(nearestNodeNdx).UserIndex


            ' Check the triangle immediately to the right of the nearest node
            startTriangle = Me.RPoly(Me.nodeEdge(nn))


            ' if the nodeNearestTriangle is -1 then try the other triangle.
            If startTriangle = -1 Then startTriangle = Me.LPoly(Me.nodeEdge(nn))
        Else    ' If a guess triangle is in fact passed to this sub, just use it.
            startTriangle = guessTriangle
        End If


        ' ============= From this point on, we just need to step into the neighbouring triangles 
        ' ======================================== until we get to one that contain the point.

        ' First, check whether the start triangle already contains the point
        Dim endSearch As Boolean = pointInTriangle(x, y, startTriangle, tolerance)

        ' If we don't find the triangle on the first try, then we'll have to loop through them.
        ' This search strategy is designed to find a way out of an infinite loop while stepping between two
        ' triangles - or a series of three or more.
        Dim lastTriangle As Integer
        ' The trail holds recently visited triangles. Revisits are only checked once it holds more
        ' than 500, after which the oldest entry is dropped at each step. A cycle through fewer
        ' triangles therefore repeats until the trail fills, and then returns the triangle it came
        ' back to.
        Dim crumbTrail As New Queue(Of Integer)
        Dim maxCrumbSize As Integer = 500
        While endSearch = False
            Dim edgeIDList As List(Of Integer) = polyEdgeIDs(startTriangle)

            Dim edgeToward As Integer = Me.edgeTowardPoint(startTriangle, x, y, -1)

            ' edgeTowardPoint returns -1 when no edge of the current triangle has a triangle
            ' beyond it on the point's side.
            If edgeToward = -1 Then
                Return (-1)
            Else
                ' Move from the start triangle to the next
                lastTriangle = startTriangle

                If LPoly(edgeToward) = startTriangle Then
                    startTriangle = RPoly(edgeToward)
                ElseIf RPoly(edgeToward) = startTriangle Then
                    startTriangle = LPoly(edgeToward)
                Else
                    MsgBox("Found a topological error in cTriangularNetwork.TriangleContainingPoint (L2). Please report!")
                End If

                ' Stepping into the outer region ends the walk and returns -1.
                If startTriangle = -1 Then
                    endSearch = True
                ElseIf pointInTriangle(x, y, startTriangle, tolerance) = True Then
                    endSearch = True
                End If
                If endSearch = False Then
                    If crumbTrail.Count > maxCrumbSize Then
                        If crumbTrail.Contains(startTriangle) Then
                            ' We've come this way before. Avoid an infinite loop and return the current triangle
                            Return startTriangle
                        Else
                            crumbTrail.Dequeue()
                        End If
                    End If
                    crumbTrail.Enqueue(startTriangle)
                End If

            End If
        End While

        Return (startTriangle)

    End Function

    Public Function avgEdgeLength(nodeID As Integer) As Double
        Dim edgeIDs As List(Of Integer) = nodeEdgeIDs(nodeID)
        Dim lengths As New List(Of Double)
        For Each edgeID As Integer In edgeIDs
            lengths.Add(Me.edgeLength(edgeID))
        Next

        ' A node with no edges gives an empty list, and Average then throws
        ' InvalidOperationException.
        Return lengths.Average

    End Function
    Public Function edgeLength(EdgeID As Integer) As Double
        If EdgeID = -1 Then Return -1
        Dim fromNodeID As Integer = Me.FromNode(EdgeID)
        Dim toNodeID As Integer = Me.ToNode(EdgeID)
        Dim fromC As Coordinate = nodeCoordinate(fromNodeID)
        Dim toC As Coordinate = nodeCoordinate(toNodeID)
        Return distance(fromC.X, fromC.Y, toC.X, toC.Y)
    End Function

    Public Function rightNode(EdgeID As Integer) As Integer
        ' Returns the opposite node along the right triangle of an edgeID
        ' Returns -1 if there is no right triangle
        If RPoly(EdgeID) = -1 Then Return (-1)
        ' Following the forward link from the to node reaches the next edge of the right triangle.
        ' Its other end is the right apex.
        Dim node As Integer = ToNode(EdgeID)
        Dim nextEdge As Integer = NextForward(EdgeID)
        Return otherNode(node, nextEdge)
    End Function
    Public Function leftNode(edgeID As Integer) As Integer
        ' Returns the opposite node along the left triangle of an edgeID
        ' Returns -1 if there is no left triangle
        If LPoly(edgeID) = -1 Then Return (-1)
        ' Following the backward link from the from node reaches the next edge of the left
        ' triangle. Its other end is the left apex.
        Dim node As Integer = FromNode(edgeID)
        Dim nextEdge As Integer = NextBackward(edgeID)

        Return otherNode(node, nextEdge)
    End Function

    Public Function oppositeNode(fromEdge As Integer, onTriangle As Integer) As Integer
        ' Returns the node of the triangle that is not on the edge, or -1 if the edge
        ' does not belong to the triangle.
        If RPoly(fromEdge) = onTriangle Then
            Return (Me.rightNode(fromEdge))
        ElseIf LPoly(fromEdge) = onTriangle Then
            Return (Me.leftNode(fromEdge))
        Else
            Return (-1)
        End If
    End Function

    Public Function farNode(fromNode As Integer, acrossEdge As Integer) As Integer
        If acrossEdge = -1 Then Return (-1)
        If fromNode = -1 Then Return (-1)

        ' Returns the apex on the other side of acrossEdge, or -1 if fromNode is neither apex.
        If Me.rightNode(acrossEdge) = fromNode Then
            Return Me.leftNode(acrossEdge)
        ElseIf Me.leftNode(acrossEdge) = fromNode Then
            Return Me.rightNode(acrossEdge)
        Else
            Return (-1)

        End If

    End Function

    Public Function surroundingArea(nodeID As Integer) As Double
        ' Returns the total area of the polygons around the node.
        Dim polys As List(Of Integer) = nodePolyIDs(nodeID)
        Dim totalArea As Double = 0
        For Each polyID As Integer In polys
            Dim area As Double = polygonArea(dsUtils.conversion.pointFArray(CType(Me.polygon(polyID).Coordinates, List(Of Coordinate))))
            ' Taking absolute values makes the total independent of each polygon's ring direction.
            totalArea += Math.Abs(area)
        Next
        Return totalArea
    End Function

    Public Function triangleFeature(triangleID As Integer) As Feature
        Dim nodeIDs As List(Of Integer) = polyNodeIDs(triangleID)
        Dim coords As New List(Of Coordinate)
        For Each nodeID As Integer In nodeIDs
            Dim C As Coordinate = nodeCoordinate(nodeID)
            coords.Add(New Coordinate(C.X, C.Y))
        Next
        Return New Feature(FeatureType.Polygon, coords)
    End Function
    ''' <summary>
    ''' One row per polygon 0 to numPolys - 1, holding its first three nodes. The outer region is
    ''' not included.
    ''' </summary>
    Public Function triangleNodeMatrix() As Integer(,)
        Dim result(numPolys - 1, 2) As Integer
        For i As Integer = 0 To numPolys - 1
            Dim list As List(Of Integer) = polyNodeIDs(i)
            For j As Integer = 0 To 2
                result(i, j) = list(j)
            Next
        Next
        Return result
    End Function
#End Region

    Public Function uniqueNodesAtTriangles(triangleIDs As IEnumerable(Of Integer)) As SortedSet(Of Integer)
        uniqueNodesAtTriangles = New SortedSet(Of Integer)

        For Each triangleID As Integer In triangleIDs
            Dim nodeIDs As List(Of Integer) = polyNodeIDs(triangleID)
            For Each nodeID As Integer In nodeIDs
                If Not uniqueNodesAtTriangles.Contains(nodeID) Then uniqueNodesAtTriangles.Add(nodeID)
            Next
        Next

    End Function

    ''' <summary>
    ''' A triangle is kept only when all its nodes are in workingNodes. The outer region is never
    ''' returned.
    ''' </summary>
    Public Function trianglesAtNodes(workingNodes As SortedSet(Of Integer)) As SortedSet(Of Integer)
        ' return a list of all triangles (polygonIDs) that are associated with the working nodes
        trianglesAtNodes = New SortedSet(Of Integer)

        ' But make sure that all the nodes of each triangle are within the workingnodes set, otherwise
        '  the whole triangle is not included.
        For Each node As Integer In workingNodes
            Dim polyIDs As List(Of Integer) = nodePolyIDs(node)
            For Each polyID As Integer In polyIDs
                If (polyID <> -1) AndAlso Not trianglesAtNodes.Contains(polyID) Then
                    ' Don't add the polygon to the output until we know that all nodes in the polygon are in the nodeset
                    Dim allNodesFoundinParent As Boolean = True
                    Dim triNodeList As List(Of Integer) = polyNodeIDs(polyID)
                    For Each triNode As Integer In triNodeList
                        If Not workingNodes.Contains(triNode) Then
                            allNodesFoundinParent = False
                        End If
                    Next
                    If allNodesFoundinParent = True Then trianglesAtNodes.Add(polyID)
                End If

            Next
        Next


    End Function


#Region "Node and edge tranformation"

    Public Function kernelCenter(nodeID As Integer) As geoPoint

        ' The edgeIDs that each include the node
        Dim edgeIDs As List(Of Integer) = nodeEdgeIDs(nodeID)

        ' The edgeIDs of a continuous polygon
        Dim surroundingEdgeIDs As List(Of Integer) = surroundingEdges(nodeID, edgeIDs)

        ' The nodeIDs of a polygon created along the surrounding nodes
        Dim surroundingNodeIDs As List(Of Integer) = nodeSequenceAlongEdges(surroundingEdgeIDs)

        ' The coordinates of the surrounding nodes.
        Dim geoCoords As List(Of geoPoint) = nodeGeos(surroundingNodeIDs)

        ' Check whether the kerneling function thinks that the polygon is reversed,
        ' in which case we reverse it.
        If polygonArea(geoCoords) < 0 Then geoCoords.Reverse()

        ' This "smooths" the node's location by resetting it to the polygon's kernel center
        Dim kernel As List(Of geoPoint) = polygonKernel(geoCoords)
        ' When the kernel is empty, no value is assigned and the function returns its type's
        ' default.
        If kernel.Count <> 0 Then
            Dim newLoc As geoPoint = polygonCentroid(kernel)
            Dim wasInside As Boolean = pointInPolygon(newLoc, kernel)

            kernelCenter = newLoc
        End If
    End Function

    ''' <summary>
    ''' For each neighbour, in ring order, the node is rotated about that neighbour by half the
    ''' difference of its angles to the previous and next neighbours. The rotated positions are then
    ''' averaged. The neighbours must come in ring order.
    ''' </summary>
    Public Function angleBasedSmoothLoc(nodeID As Integer) As geoPoint
        ' Angle based node smoothing algorithm

        Dim orig As geoPoint = nodeGeo(nodeID)
        Dim sumPoint As New geoPoint(0, 0)
        Dim surNodeIDs As IEnumerable(Of Integer) = surroundingNodes(nodeID)

        For i As Integer = 0 To surNodeIDs.Count - 1
            Dim nodeID1 As Integer = surNodeIDs(i)
            Dim nodeID2 As Integer

            If i = 0 Then
                nodeID2 = surNodeIDs.Last
            Else
                nodeID2 = surNodeIDs(i - 1)
            End If

            Dim nodeID3 As Integer

            If i = surNodeIDs.Count - 1 Then
                nodeID3 = surNodeIDs(0)
            Else
                nodeID3 = surNodeIDs(i + 1)
            End If

            Dim pt1 As geoPoint = nodeGeo(nodeID1)
            Dim pt2 As geoPoint = nodeGeo(nodeID2)
            Dim pt3 As geoPoint = nodeGeo(nodeID3)

            Dim v1 As New geoPoint(pt2.X - pt1.X, pt2.Y - pt1.Y)
            Dim v2 As New geoPoint(orig.X - pt1.X, orig.Y - pt1.Y)
            Dim v3 As New geoPoint(pt3.X - pt1.X, pt3.Y - pt1.Y)

            Dim zero As New geoPoint(0, 0)
            Dim v1Len As Double = distance(zero, v1)
            Dim v2Len As Double = distance(zero, v2)
            Dim v3Len As Double = distance(zero, v3)


            Dim alpha As Double = Math.Acos(((v2.X * v1.X) + (v2.Y * v1.Y)) / (v2Len * v1Len))
            Dim beta As Double = Math.Acos(((v2.X * v3.X) + (v2.Y * v3.Y)) / (v2Len * v3Len))
            ' Example: with angles of 0.6 and 0.4 radians, as Acos returns, the node turns 0.1
            ' radians about this neighbour.
            Dim theta As Double = (alpha - beta) / 2


            Dim newX As Double = pt1.X + ((orig.X - pt1.X) * Math.Cos(theta)) - ((orig.Y - pt1.Y) * Math.Sin(theta))
            Dim newY As Double = pt1.Y + ((orig.Y - pt1.Y) * Math.Cos(theta)) + ((orig.X - pt1.X) * Math.Sin(theta))

            sumPoint.X += newX
            sumPoint.Y += newY
        Next

        ' With no neighbours both sums are 0/0, and the result is NaN.
        sumPoint.X = sumPoint.X / surNodeIDs.Count
        sumPoint.Y = sumPoint.Y / surNodeIDs.Count

        Return sumPoint

    End Function

    Public Function modifiedAngleBasedSmoothLoc(nodeID As Integer) As geoPoint
        ' First, find the "target location" for the replaced point. This is the point that the node
        ' used to be at, moved inwards by the angleBased algorithm.

        Dim oldLoc As geoPoint = nodeGeo(nodeID)
        Dim sumPoint As New geoPoint(0, 0)
        Dim surNodeIDs As IEnumerable(Of Integer) = surroundingNodes(nodeID)
        Dim totalWeight As Double = 0
        For i As Integer = 0 To surNodeIDs.Count - 1
            Dim otherNodeID As Integer = surNodeIDs(i)
            Dim beforeNodeID As Integer
            Dim afterNodeID As Integer

            If i = 0 Then
                beforeNodeID = surNodeIDs.Last
            Else
                beforeNodeID = surNodeIDs(i - 1)
            End If

            If i = surNodeIDs.Count - 1 Then
                afterNodeID = surNodeIDs(0)
            Else
                afterNodeID = surNodeIDs(i + 1)
            End If

            Dim pt0 As geoPoint = nodeGeo(otherNodeID)
            Dim pt1 As geoPoint = nodeGeo(beforeNodeID)
            Dim pt2 As geoPoint = nodeGeo(afterNodeID)

            Dim v1 As New geoPoint(pt1.X - pt0.X, pt1.Y - pt0.Y)
            Dim v2 As New geoPoint(pt2.X - pt0.X, pt2.Y - pt0.Y)
            Dim zero As New geoPoint(0, 0)
            Dim v1Len As Double = distance(zero, v1)
            Dim v2Len As Double = distance(zero, v2)

            ' v2 is rescaled to v1's length, so the average of v1 and v3 points along the bisector
            ' of the angle at pt0. Example: v1 = (2, 0) and v2 = (0, 5) give v3 = (0, 2) and vAvg
            ' = (1, 1).
            Dim v3 As geoPoint = scaleVector(v2, v1Len / v2Len)

            ' average the two vectors to get an average movement vector
            Dim vAvg As New geoPoint((v1.X + v3.X) / 2, (v1.Y + v3.Y) / 2)

            ' find the "location" at the end of the vector.
            Dim tmpLocation As New geoPoint(vAvg.X + pt0.X, vAvg.Y + pt0.Y)
            Dim lcation As geoPoint
            ' The side of the bisector on which the old location lies decides whether its line
            ' runs to pt1 or to pt2. The target is where that line meets the extended bisector.
            If pointRightOfLine(pt0, tmpLocation, oldLoc, True) = pointRightOfLine(pt0, tmpLocation, pt2, True) Then
                lcation = pt1
            Else
                lcation = pt2
            End If

            Dim targetPoint As geoPoint = lineIntersection_infinite(pt0, tmpLocation, oldLoc, lcation)
            Dim ang2 As Double = angle(pt0, pt2, oldLoc, False, True)
            Dim ang1 As Double = angle(pt0, pt1, oldLoc, False, True)
            Dim minAng As Double = Math.Min(Math.Abs(ang2), Math.Abs(ang1))
            ' The floor keeps the weight finite when the node lines up with a neighbour.
            If minAng < 0.01 Then minAng = 0.01

            ' Smaller angles give larger weights. A floored angle of 0.01 weighs about 100, while
            ' an angle of 1 weighs about 0.64.
            Dim weight As Double = 1 / Math.Tan(minAng)
            sumPoint.X += weight * targetPoint.X
            sumPoint.Y += weight * targetPoint.Y
            totalWeight += weight
        Next

        sumPoint.X = sumPoint.X / totalWeight
        sumPoint.Y = sumPoint.Y / totalWeight

        ' A zero total weight or a degenerate intersection leaves NaN, and the node then keeps its
        ' old location.
        If Double.IsNaN(sumPoint.X) OrElse Double.IsNaN(sumPoint.Y) Then sumPoint = oldLoc

        Return sumPoint
    End Function

    ''' <summary>
    ''' Moves a node's coordinates for the triangular network while also cleaning up all references to the node
    ''' in all of the topological links and spatial index. This function does not and should not add any nodes or edges
    ''' to the network in order to improve the shape of the network.
    ''' </summary>
    ''' <param name="nodeID"></param>
    ''' <param name="newX"></param>
    ''' <param name="newY"></param>
    Public Function moveNode(nodeID As Integer, newX As Double, newY As Double,
                             Optional makeDelauney As Boolean = False, Optional dontUpdateIndex As Boolean = False,
                             Optional force As Boolean = False,
                             Optional outerNodeMovesAllowed As Boolean = False) As Boolean

        If ptIndex Is Nothing Then Return (False)

        If ptIndex.numPoints = 0 Then Return False

        ' force skips the shape check entirely.
        If force = False AndAlso Me.allowNodeMove(nodeID, newX, newY, outerNodeMovesAllowed) = False Then Return (False)

        editMoveNode(nodeID, New Coordinate(newX, newY), Nothing)

        ' Geometry is changed before any flips, so forceDelauney sees the new location.
        If makeDelauney Then
            Dim triPolys As List(Of Integer) = nodePolyIDs(nodeID)
            For Each triPoly As Integer In triPolys
                Me.forceDelauney(nodeID, triPoly, 0.1)
            Next
        End If

        ' Update the node index so that we can find this node later in the process.
        If dontUpdateIndex = False Then updateNodeIndex(False)
        ' Set dontUpdateIndex when moving many nodes in a row and rebuild once at the end, since
        ' every rebuild reinserts every node.
        Return (True)
    End Function
    ''' <summary>
    ''' Moves only geometry: the node feature, every edge end at the node and, when triangleFS is
    ''' given, the matching triangle vertex. Topology and the index are not touched.
    ''' </summary>
    Public Sub editMoveNode(nodeID As Integer, newLoc As Coordinate, Optional triangleFS As FeatureSet = Nothing)

        dsUtils.FS.editMoveCoordinate(nodeFS, nodeID, 0, newLoc)
        nodeFS.GetFeature(nodeID).UpdateEnvelope()

        ' For each edge that references this node, modify the appropriate point of the edge feature
        ' to ensure consistency between the DCEL and the geometry data.
        For Each edgeID As Integer In nodeEdgeIDs(nodeID)
            Dim node As Integer
            ' Vertex 0 of an edge feature is its from node and vertex 1 its to node.
            If FromNode(edgeID) = nodeID Then
                node = 0
            Else
                node = 1
            End If

            dsUtils.FS.editMoveCoordinate(edgeFS, edgeID, node, newLoc)
            edgeFS.GetFeature(edgeID).UpdateEnvelope()
        Next

        ' If a triangles shapefile is supplied, then also modify the geometry of that featureset too.
        If triangleFS IsNot Nothing Then
            For Each polyID As Integer In nodePolyIDs(nodeID)
                If polyID > -1 Then
                    ' The triangle feature's vertex order is taken to match polyNodeIDs.
                    Dim n As Integer = polyNodeIDs(polyID).IndexOf(nodeID)
                    dsUtils.FS.editMoveCoordinate(triangleFS, polyID, n, newLoc)
                    triangleFS.GetFeature(polyID).UpdateEnvelope()
                End If
            Next
        End If

    End Sub
    Public Function modifyEdgeLength(EdgeID As Integer, byProportion As Double) As Boolean
        ' Moves the end-nodes of the edge away from the center of the edge, 
        ' or toward the center of the edge according to the proportion value. 
        '   if byProportion > 1 then the edge becomes longer than before.
        '   if byProportion between 0 and 1 then the edge becomes shorter than before.


        Dim fromNodeID As Integer = FromNode(EdgeID)
        Dim toNodeID As Integer = ToNode(EdgeID)
        Dim fromC As Coordinate = nodeCoordinate(fromNodeID)
        Dim toC As Coordinate = nodeCoordinate(toNodeID)

        ' Example: from (0, 0) to (4, 0), byProportion 1.5 gives ends at (-1, 0) and (5, 0), and
        ' 0.5 gives (1, 0) and (3, 0).
        Dim centerC As New Coordinate((fromC.X + toC.X) / 2, (fromC.Y + toC.Y) / 2)
        Dim newFromCvalues As New Coordinate()
        newFromCvalues.X = centerC.X + (fromC.X - centerC.X) * byProportion
        newFromCvalues.Y = centerC.Y + (fromC.Y - centerC.Y) * byProportion
        Dim newToCvalues As New Coordinate()
        newToCvalues.X = centerC.X + (toC.X - centerC.X) * byProportion
        newToCvalues.Y = centerC.Y + (toC.Y - centerC.Y) * byProportion

        ' The first move skips the index rebuild, and the second rebuilds it for both nodes. If
        ' the second is refused, the first node is put back, again without a rebuild, so the index
        ' still holds the original positions.
        If (Me.moveNode(fromNodeID, newFromCvalues.X, newFromCvalues.Y, False, True, False, False)) Then
            If Me.moveNode(toNodeID, newToCvalues.X, newToCvalues.Y, False, False, False, False) Then
                Return (True)
            Else
                Me.moveNode(fromNodeID, fromC.X, fromC.Y, False, True, False, False)
                Return False

            End If
        Else
            Return (False)

        End If

    End Function
    Public Function rotateEdgeCW(edgeID As Integer, degrees As Double) As Boolean
        ' rotates the edge in a clockwise direction around the midpoint of the edge.


        Dim fromNodeID As Integer = FromNode(edgeID)
        Dim toNodeID As Integer = ToNode(edgeID)
        Dim fromC As Coordinate = nodeCoordinate(fromNodeID)
        Dim toC As Coordinate = nodeCoordinate(toNodeID)

        Dim centerC As New Coordinate((fromC.X + toC.X) / 2, (fromC.Y + toC.Y) / 2)

        Dim vectorFromCenterToOldFrom = New Coordinate(fromC.X - centerC.X, fromC.Y - centerC.Y)
        Dim vectorFromCenterToOldTo = New Coordinate(toC.X - centerC.X, toC.Y - centerC.Y)
        Dim theta As Double = (degrees * Math.PI / 180)

        Dim rotationMatrix(1, 1) As Double
        ' The matrix rotates by minus theta, so positive degrees turn clockwise. Example: 90
        ' degrees takes the offset (1, 0) from the midpoint to (0, -1).
        rotationMatrix(0, 0) = Math.Cos(-theta)
        rotationMatrix(1, 0) = Math.Sin(-theta)
        rotationMatrix(0, 1) = -rotationMatrix(1, 0)
        rotationMatrix(1, 1) = rotationMatrix(0, 0)

        Dim vectorNewFromMinusCenter = New Coordinate()
        vectorNewFromMinusCenter.X = (rotationMatrix(0, 0) * vectorFromCenterToOldFrom.X +
                          rotationMatrix(0, 1) * vectorFromCenterToOldFrom.Y)
        vectorNewFromMinusCenter.Y = (rotationMatrix(1, 0) * vectorFromCenterToOldFrom.X +
                          rotationMatrix(1, 1) * vectorFromCenterToOldFrom.Y)
        Dim vectorNewToMinusCenter = New Coordinate()
        vectorNewToMinusCenter.X = (rotationMatrix(0, 0) * vectorFromCenterToOldTo.X +
                          rotationMatrix(0, 1) * vectorFromCenterToOldTo.Y)
        vectorNewToMinusCenter.Y = (rotationMatrix(1, 0) * vectorFromCenterToOldTo.X +
                          rotationMatrix(1, 1) * vectorFromCenterToOldTo.Y)

        Dim newFromC As New Coordinate(centerC.X + vectorNewFromMinusCenter.X, centerC.Y + vectorNewFromMinusCenter.Y)
        Dim newToC As New Coordinate(centerC.X + vectorNewToMinusCenter.X, centerC.Y + vectorNewToMinusCenter.Y)

        If (Me.moveNode(fromNodeID, newFromC.X, newFromC.Y, False, True, False, False)) Then
            If Me.moveNode(toNodeID, newToC.X, newToC.Y, False, False, False, False) Then
                Return (True)
            Else
                Me.moveNode(fromNodeID, fromC.X, fromC.Y, False, True, False, False)
                Return False

            End If
        Else
            Return (False)


        End If


    End Function


    Public Overridable Function allowNodeMove(nodeID As Integer, toX As Double, toY As Double, Optional outerNodeMovesAllowed As Boolean = False) As Boolean
        ' A move is rejected if it touches the outer polygon (unless allowed) or if any neighbouring
        ' triangle would fall below the minimum shape metric.

        Dim neighbourPolys As List(Of Integer) = nodePolyIDs(nodeID)

        Dim allow As Boolean = True

        Dim newX(2) As Double
        Dim newY(2) As Double
        For Each polyID As Integer In neighbourPolys
            ' A node that touches the outer region is on the hull. Moving it is refused unless
            ' outerNodeMovesAllowed is set, in which case the outer region is simply skipped.
            If polyID = -1 Then
                If outerNodeMovesAllowed Then
                    Continue For
                Else
                    Return False
                End If
            End If

            Dim parentPtList As Integer() = Me.polyNodeIDs(polyID).ToArray

            ' Get a list of the xy coordinates for the triangle nodes.
            ' Modify the node that we want to move 

            For i As Integer = 0 To 2
                Dim pID As Integer = parentPtList(i)
                If pID = nodeID Then
                    newX(i) = toX
                    newY(i) = toY
                Else
                    Dim C As Coordinate = nodeCoordinate(pID)
                    newX(i) = C.X
                    newY(i) = C.Y
                End If
            Next
            ' Each triangle is scored with the node at its new place. A single score below
            ' minShapeMetric refuses the move.
            Dim test As Double = Me.triangleShapeMetric(newX, newY)
            If test < Me.minShapeMetric Then Return (False)
        Next

        Return allow
    End Function

    Public Function triangleIsBroken(triangleID As Integer) As Boolean
        ' Step 1. Get the coordinates of the points
        Dim triPtIDslist As List(Of Integer) = Me.polyNodeIDs(triangleID)
        Dim newNodeX As New List(Of Double)
        Dim newNodeY As New List(Of Double)
        For Each id As Integer In triPtIDslist
            Dim C As geoPoint = nodeGeo(id)
            newNodeX.Add(C.X)
            newNodeY.Add(C.Y)
        Next

        If triangleShapeMetric(newNodeX.ToArray, newNodeY.ToArray) < Me.minShapeMetric Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Function brokenTriangles(nodeIDs As IEnumerable(Of Integer)) As SortedSet(Of Integer)
        ' This overload compares the triangle shape of all triangles neighbouring the points
        ' in the nodeIDs array.

        ' Return values: If there is an an issue, return a null SortedSet. Otherwise
        ' a list of triangles that qualify as "broken" if they can't meet the minimum shape threshold.
        Dim result As New SortedSet(Of Integer)

        ' Nothing signals bad input: a null list, or an ID outside 0 to numNodes - 1. An empty
        ' list gives an empty set, and the outer region is never reported.
        If nodeIDs Is Nothing Then Return Nothing
        If nodeIDs.Count = 0 Then Return (result)
        If nodeIDs.Min < 0 Then Return Nothing
        If nodeIDs.Max > numNodes - 1 Then Return Nothing

        ' Make sure that the nodeFS has been initialized
        If nodeFS.Vertex.Count = 0 Then nodeFS.InitializeVertices()

        Dim workingPolys As New SortedSet(Of Integer)    ' These are the triangles to be evaluated

        ' Start by identifying polygons (triangles) incident on the indicated nodes
        Dim count As Integer = 0
        For Each id As Integer In nodeIDs

            Dim nodePolys As List(Of Integer) = nodePolyIDs(id)
            Dim origPt As Coordinate = nodeCoordinate(id)

            For Each polyID As Integer In nodePolys
                If polyID <> -1 Then workingPolys.Add(polyID)
            Next

            count += 1
        Next

        ' For each polygon incident to the nodes, evaluate the triangle shape
        For Each PID As Integer In workingPolys

            If (PID <> -1) Then
                Dim fromCoordIDs As List(Of Integer) = polyNodeIDs(PID)
                Dim polyPtsX As New List(Of Double)
                Dim polyPtsY As New List(Of Double)
                For Each node As Integer In fromCoordIDs
                    Dim C As geoPoint = nodeGeo(node)
                    polyPtsX.Add(C.X)
                    polyPtsY.Add(C.Y)
                Next
                Dim metric As Double = triangleShapeMetric(polyPtsX.ToArray, polyPtsY.ToArray)
                If (metric < Me.minShapeMetric) Then
                    result.Add(PID)
                End If
            End If

        Next

        Return result

    End Function

    Public Function brokenTriangles(nodeIDs As Integer(), toX As Double(), toY As Double()) As SortedSet(Of Integer)
        ' This overload compares the triangle shape of all triangles neighbouring the points
        ' in the nodeIDs array as if they had been built using the toX and toY coordinates.

        ' Return values: If there is an an issue, return a null SortedSet. Otherwise
        ' a list of triangles that qualify as "broken" if they can't meet the minimum shape threshold.
        Dim result As New SortedSet(Of Integer)

        If nodeIDs Is Nothing Then Return Nothing
        If toX Is Nothing Then Return Nothing
        If toY Is Nothing Then Return Nothing

        If nodeIDs.Length = 0 Then Return (result)
        If toX.Length <> nodeIDs.Length Then Return Nothing
        If toY.Length <> nodeIDs.Length Then Return Nothing

        If nodeIDs.Min < 0 Then Return Nothing
        If nodeIDs.Max > numNodes - 1 Then Return Nothing

        ' Make sure that the nodeFS has been initialized
        If nodeFS.Vertex.Count = 0 Then nodeFS.InitializeVertices()

        ' nodeFS.Vertex holds X and Y interleaved, so node n sits at slots 2n and 2n + 1; node 3,
        ' for example, uses slots 6 and 7. The clone lets the future positions be scored without
        ' touching the real ones.
        Dim futureNodeCoords() As Double = CType(nodeFS.Vertex.Clone, Double())

        ' The moved coordinates replace the current ones in the futureNodeCoords array
        For i As Integer = 0 To nodeIDs.Length - 1
            Dim nodeID As Integer = nodeIDs(i)
            futureNodeCoords(nodeID * 2) = toX(i)
            futureNodeCoords(nodeID * 2 + 1) = toY(i)
        Next
        Dim workingPolys As New SortedSet(Of Integer)    ' These are the triangles to be evaluated

        Dim count As Integer = 0
        ' Start by identifying polygons (triangles) incident on the indicated nodes
        For Each id As Integer In nodeIDs

            Dim nodePolys As List(Of Integer) = nodePolyIDs(id)
            Dim origPt As Coordinate = nodeCoordinate(id)
            Dim movedNode As Boolean

            If (origPt.X = toX(count) And origPt.Y = toY(count)) Then
                movedNode = False
            Else
                movedNode = True
            End If

            For Each polyID As Integer In nodePolys
                ' A hull node that would move puts -1 in the result, so callers see a hull move as
                ' broken.
                If movedNode = True AndAlso polyID = -1 Then result.Add(polyID)
                If polyID <> -1 Then
                    workingPolys.Add(polyID)
                End If
            Next

            count += 1
        Next

        ' For each polygon incident to the moved nodes, evaluate the triangle shape
        For Each PID As Integer In workingPolys
            If (PID <> -1) Then

                Dim fromCoordIDs As List(Of Integer) = polyNodeIDs(PID)
                Dim polyPtsX As New List(Of Double)
                Dim polyPtsY As New List(Of Double)

                For Each nodeID As Integer In fromCoordIDs
                    polyPtsX.Add(futureNodeCoords(nodeID * 2))
                    polyPtsY.Add(futureNodeCoords(nodeID * 2 + 1))
                Next

                Dim metric As Double = triangleShapeMetric(polyPtsX.ToArray, polyPtsY.ToArray)

                If (metric < Me.minShapeMetric) Then
                    result.Add(PID)
                End If
            End If
        Next

        Return (result)
    End Function

    Private Function angles(x As Double(), y As Double()) As Double()
        If x.Length = 3 Then
            x = {x(0), x(1), x(2), x(0)}
            y = {y(0), y(1), y(2), y(0)}
        End If

        ' The closed ring is padded with the last corner in front and the first corner behind.
        ' Angle k - 1 is then measured at input corner k - 1, between its two neighbours.
        x = {x(2), x(0), x(1), x(2), x(0)}
        y = {y(2), y(0), y(1), y(2), y(0)}

        Dim a(2) As Double
        For k As Integer = 1 To 3
            a(k - 1) = angle(x(k), y(k), x(k - 1), y(k - 1), x(k + 1), y(k + 1), False, False)
        Next

        Return (a)
    End Function

    Private Function perimeterToAreaSquaredRatio(x As Double(), y As Double()) As Double

        If x.Length = 3 Then
            x = {x(0), x(1), x(2), x(0)}
            y = {y(0), y(1), y(2), y(0)}
        End If

        Dim test As Double
        Dim area As Double = triangleArea(x(0), y(0), x(1), y(1), x(2), y(2))
        Dim perimeter As Double = distance(x, y, False)

        ' Avoid division by zero errors when testing for good triangles
        If perimeter <= 0 Then Return (-999)
        test = area / (perimeter * perimeter)

        Dim returnNumber As Double

        ' The sign of the area is carried through the square root, so a reversed triangle gives a
        ' negative result.
        If test < 0 Then
            returnNumber = -Math.Sqrt(-test / 0.04811252243246881)
        Else
            returnNumber = Math.Sqrt(test / 0.04811252243246881)
        End If

        Return (returnNumber)
    End Function

    Public Function triangleShapeMetric(x As Double(), y As Double()) As Double
        ' Step 1. Get the shape of the triangle.
        Dim a() As Double = angles(x, y)

        ' If the angle is negative, then something is topologically wrong with the node ordering. return 0
        If a.Min < 0 Then Return (0)

        Dim MinWeightAngle As Double = 1.0471975511965976
        ' The score is 1 - (largest angle - MinWeightAngle) / (2 * MinWeightAngle). Example: a
        ' largest angle equal to MinWeightAngle scores 1, twice it scores 0.5, and three times it
        ' scores 0.
        Dim largestDeviationFromGoodTriangle As Double = a.Max - MinWeightAngle
        Return 1 - (largestDeviationFromGoodTriangle / (2 * MinWeightAngle))

    End Function

    Public Function triangleShapeMetric(triangleID As Integer) As Double
        ' Negative IDs, including the outer region, return -1.
        If triangleID < 0 Then Return -1

        Dim X(), Y() As Double
        dsUtils.conversion.featureToXYArrays(triangleFeature(triangleID), X, Y)
        Return triangleShapeMetric(X, Y)

    End Function

    ''' <summary>
    ''' This function attempts to move the two nodes on an edge away from one another until the detrimental effect on 
    ''' triangle "shape" is minimized.
    ''' </summary>
    ''' <param name="edgeID"></param>
    ''' <param name="pctThrottle"></param>
    ''' <returns></returns>
    Public Function conditionEdge(edgeID As Integer, Optional pctThrottle As Double = 0.5) As Boolean

        ' Get the current coordinates of the nodes on the edge.
        Dim fromNodeID As Integer = FromNode(edgeID)
        Dim toNodeID As Integer = ToNode(edgeID)
        Dim fromC As New Coordinate(nodeCoordinate(fromNodeID).X, nodeCoordinate(fromNodeID).Y)
        Dim toC As New Coordinate(nodeCoordinate(toNodeID).X, nodeCoordinate(toNodeID).Y)
        Dim midC As New Coordinate((fromC.X + toC.X) / 2, (fromC.Y + toC.Y) / 2)

        ' Determine the distances from the midpoint to the two nodes.
        Dim fromDist As Double = BKGeom.distance(fromC.X, fromC.Y, midC.X, midC.Y)
        Dim toDist As Double = BKGeom.distance(toC.X, toC.Y, midC.X, midC.Y)

        ' First, find the suggested locations for the nodes in the absence of any other nodes around them.
        Dim fromNodeMovementVect As Coordinate = targetMovementVector(fromNodeID, edgeID)
        Dim toNodeMovementVect As Coordinate = targetMovementVector(toNodeID, edgeID)
        Dim targetFromC As New Coordinate(fromC.X + fromNodeMovementVect.X, fromC.Y + fromNodeMovementVect.Y)
        Dim targetToC As New Coordinate(toC.X + toNodeMovementVect.X, toC.Y + toNodeMovementVect.Y)

        ' Use the angles to the target locations to estimate the rotation angle.
        ' To prevent an infinite loop of extreme sensitivity, we also throttle the result by a 
        ' pctThrottle coefficient, which is reduced in repeated calls to this function.
        Dim currAngle As Double = angle(midC.X, midC.Y, fromC.X, fromC.Y, targetFromC.X, targetFromC.Y, False, False)
        Dim targetAngle As Double = angle(midC.X, midC.Y, toC.X, toC.Y, targetToC.X, targetToC.Y, False, False)
        ' Both nodes turn by the same angle about the midpoint, so the edge keeps its length and
        ' its midpoint.
        Dim moveAngle As Double = (currAngle + targetAngle) / 2
        moveAngle *= pctThrottle

        ' Find each point's angle away from the midpoint
        Dim fromCurrAngle As Double = Math.Atan2(fromC.Y - midC.Y, fromC.X - midC.X)
        Dim toCurrAngle As Double = Math.Atan2(toC.Y - midC.Y, toC.X - midC.X)
        Dim fromAngleForward As Double = fromCurrAngle + moveAngle
        Dim toAngleForward As Double = toCurrAngle + moveAngle
        Dim fromNewC As New Coordinate(midC.X + fromDist * Math.Cos(fromAngleForward),
                                       midC.Y + fromDist * Math.Sin(fromAngleForward))
        Dim toNewC As New Coordinate(midC.X + toDist * Math.Cos(toAngleForward),
                                     midC.Y + toDist * Math.Sin(toAngleForward))

        ' To test whether the solution created for the average rotation angle of the two nodes works,
        ' Try to move each node to the new location. If both nodes can be moved, then accept it.
        ' if only the first node can be moved, then undo the move of the first node.
        ' if neither node can move to the new location, then try again. 
        If moveNode(fromNodeID, fromNewC.X, fromNewC.Y, False, False, False, False) Then   ' First Try
            If moveNode(toNodeID, toNewC.X, toNewC.Y, False, False, False, False) Then ' Second Try
                Return True
            Else ' Undo and Quit
                ' The first node is put back when the second cannot follow, and a smaller turn is
                ' tried next.
                moveNode(fromNodeID, fromC.X, fromC.Y, False, False, False, False)
            End If
        End If

        ' If we've made it this far, then something didn't work out.
        ' Retry with a smaller movement, stopping before the throttle gets too small.
        If pctThrottle < 0.1 Then
            Return False
        Else
            ' Each retry uses 0.8 of the throttle, and the attempt made below 0.1 is the last.
            ' Starting from 0.5 that gives nine attempts, the last at about 0.084.
            Return conditionEdge(edgeID, pctThrottle * 0.8)

        End If

    End Function

    Private Function targetMovementVector(nodeID As Integer, edgeID As Integer) As Coordinate
        Dim resultantMovementVector As New Coordinate(0, 0)

        Dim nodeC As Coordinate = nodeCoordinate(nodeID)
        Dim triangles As List(Of Integer) = nodePolyIDs(nodeID)

        For Each triID As Integer In triangles
            Dim equiNode As Coordinate = equilateralLocation(triID, nodeID)
            Dim vector As New Coordinate()
            vector.X = equiNode.X - nodeC.X
            vector.Y = equiNode.Y - nodeC.Y
            resultantMovementVector.X += vector.X
            resultantMovementVector.Y += vector.Y
        Next
        Dim vectorCount As Integer = triangles.Count
        ' A node with no polygons gives 0/0 here, so the vector is NaN.
        resultantMovementVector.X = resultantMovementVector.X / vectorCount
        resultantMovementVector.Y = resultantMovementVector.Y / vectorCount

        Return resultantMovementVector
    End Function

    Private Function equilateralLocation(TriangleID As Integer, nodeToMove As Integer) As Coordinate
        ' First, confirm that the node is contained in the triangle
        Dim triangleCorners As List(Of Integer) = polyNodeIDs(TriangleID)
        ' Returns Nothing when the node is not a corner of the triangle.
        If Not triangleCorners.Contains(nodeToMove) Then Return Nothing

        ' Find the opposite edge
        Dim edgeID As Integer = oppositeEdge(nodeToMove, TriangleID)
        Dim originalFrom As Coordinate = nodeCoordinate(FromNode(edgeID))
        Dim originalTo As Coordinate = nodeCoordinate(ToNode(edgeID))
        Dim originalPointsT As Coordinate = nodeCoordinate(nodeToMove)

        ' Find the midpoint of the opposite side of the triangle.
        Dim fromCoordinate,
            toCoordinate As New Coordinate()
        fromCoordinate.X = originalFrom.X
        fromCoordinate.Y = originalFrom.Y
        toCoordinate.X = originalTo.X
        toCoordinate.Y = originalTo.Y
        Dim fromX_midpoint As Double = (fromCoordinate.X + toCoordinate.X) / 2
        Dim fromY_midpoint As Double = (fromCoordinate.Y + toCoordinate.Y) / 2

        ' Direction of the opposite edge, so we know if we are rotating left or right later.
        Dim lineDirection As Double = Math.Atan2(toCoordinate.Y - fromCoordinate.Y, toCoordinate.X - fromCoordinate.X)

        'Get the side of the line that the node is on
        Dim side As eSide = BKGeom.side(originalPointsT.X, originalPointsT.Y, fromCoordinate.X, fromCoordinate.Y,
                                        toCoordinate.X, toCoordinate.Y)

        ' The height of an equilateral triangle is the length of a side times the
        ' square root of 3 divided by 2. The third point lies on the same side of the edge as the node.

        Dim angleFromCenterOfShortSideToEquilateralPoint As Double
        Dim shortSideHigherBy As Double

        If side = eSide.right Then
            angleFromCenterOfShortSideToEquilateralPoint = lineDirection - (Math.PI / 2)
        Else
            angleFromCenterOfShortSideToEquilateralPoint = lineDirection + (Math.PI / 2)
        End If

        ' Example: for an opposite edge from (0, 0) to (2, 0) with the node above it, the
        ' equilateral point is (1, 1.732).
        shortSideHigherBy = Math.Sqrt((fromCoordinate.X - toCoordinate.X) ^ 2 +
                            (fromCoordinate.Y - toCoordinate.Y) ^ 2) * Math.Sqrt(3) / 2


        Dim DeterministicThirdEquilateralPoint As New Coordinate() With {
            .X = fromX_midpoint + (shortSideHigherBy * Math.Cos(angleFromCenterOfShortSideToEquilateralPoint)),
            .Y = fromY_midpoint + (shortSideHigherBy * Math.Sin(angleFromCenterOfShortSideToEquilateralPoint))
        }

        equilateralLocation = DeterministicThirdEquilateralPoint
    End Function

#Region "Start adding edges and Nodes"
    Public Function undoSplitEdge(splitEdgeID As Integer) As Boolean
        ' Unsplits an edge that has been split.
        ' The edge, node and two triangles created by the split are assumed to be at the end of the lists.
        Dim lastEdge = numEdges - 3
        ' This assumes the last change was splitEdge on splitEdgeID and that nothing has been
        ' added since. The last three edges, the last node and the last two triangles are taken to
        ' be the ones that split appended.
        Dim lastTriangle = numPolys - 2

        ' ===================================== Prepare for unwrapping the split ==============================
        Dim lastEdgeFromNode As Integer = FromNode(lastEdge)
        Dim splitEdgeFromNode As Integer = FromNode(splitEdgeID)
        Dim lastEdgeToNode As Integer = ToNode(lastEdge)                ' One of the outside nodes.
        Dim lastEdgePlusOneToNode As Integer = ToNode(lastEdge + 1)     ' One of the outside nodes.
        Dim lastEdgePlusTwoToNode As Integer = ToNode(lastEdge + 2)     ' One of the outside nodes.

        Dim splitLeftPoly As Integer = LPoly(splitEdgeID)
        Dim splitRightPoly As Integer = RPoly(splitEdgeID)
        Dim splitBackwardEdge As Integer = NextBackward(splitEdgeID)
        Dim splitForwardEdge As Integer = NextForward(lastEdge)

        Dim lastEdgeOppositeSplitFromNode As Integer = oppositeEdge(lastEdgeFromNode, lastTriangle)
        Dim lastEdgeOppositeSplitToNode As Integer = oppositeEdge(lastEdgeFromNode, RPoly(splitEdgeID))


        ' All neighbour IDs are read above because these deletions drop the records they come
        ' from. The remaining IDs are all lower than the deleted ones, so they keep their numbers.
        deleteLastEdge()
        deleteLastEdge()
        deleteLastEdge()
        deleteLastNode()
        deleteLastPolygon()
        deleteLastPolygon()

        ' Re-reference the original edge to point to the final node.
        ' Don't forget to change the vertices of the associated edgeFeature too
        ToNode(splitEdgeID) = lastEdgeToNode
        NextForward(splitEdgeID) = splitForwardEdge

        ' Vertex 1 of the edge feature is moved back to the restored to node so that the geometry
        ' matches the topology again.
        dsUtils.FS.editMoveCoordinate(edgeFS, splitEdgeID, 1, nodeCoordinate(lastEdgeToNode))

        If NextForward(lastEdgeOppositeSplitFromNode) = lastEdge Then
            NextForward(lastEdgeOppositeSplitFromNode) = splitEdgeID
        Else
            NextBackward(lastEdgeOppositeSplitFromNode) = splitEdgeID
        End If

        If NextForward(splitBackwardEdge) = lastEdge + 1 Then
            NextForward(splitBackwardEdge) = lastEdgeOppositeSplitFromNode
        Else
            NextBackward(splitBackwardEdge) = lastEdgeOppositeSplitFromNode
        End If

        If NextForward(splitForwardEdge) = lastEdge + 2 Then
            NextForward(splitForwardEdge) = lastEdgeOppositeSplitToNode
        Else
            NextBackward(splitForwardEdge) = lastEdgeOppositeSplitToNode
        End If

        If RPoly(lastEdgeOppositeSplitFromNode) = lastTriangle Then
            RPoly(lastEdgeOppositeSplitFromNode) = splitLeftPoly
        Else
            LPoly(lastEdgeOppositeSplitFromNode) = splitLeftPoly
        End If

        If RPoly(splitForwardEdge) = lastTriangle + 1 Then
            RPoly(splitForwardEdge) = splitRightPoly
        Else
            LPoly(splitForwardEdge) = splitRightPoly
        End If

        nodeEdge(lastEdgeToNode) = splitEdgeID
        ' The index is rebuilt because the deleted node's entry would otherwise remain in it.
        updateNodeIndex(False)
        Return True
    End Function
    ''' <summary>
    ''' Splits edgeID at newLoc, or at its midpoint when newLoc is omitted, into four triangles.
    ''' Both sides must be triangles, since leftNode and rightNode return -1 next to the outer
    ''' region. addPoint only sends interior edges here and sends hull edges to
    ''' insertPointOnConvexHull.
    ''' </summary>
    Public Overridable Function splitEdge(edgeID As Integer, Optional newLoc As geoPoint = Nothing,
                                          Optional makeDelauney As Boolean = True) As Boolean
        ' Part 1: Identify the node, edge and triangle IDs to be added to the topology
        Dim newNodeID As Integer = numNodes
        ' The new node, the three new edges and the two new triangles take the next free IDs: node
        ' numNodes, edges numEdges to numEdges + 2, and triangles numPolys and numPolys + 1. The
        ' setDCEL calls below rely on nodeFS.AddFeature, edgeFS.AddFeature and addPolygon
        ' appending in exactly that order.
        Dim newEdgeID As Integer = numEdges
        Dim newTriID As Integer = numPolys

        ' Part 2. Fetch the values of the elements that are related to the edge to be split:
        '   the "to" and "from" nodes of the edge;
        Dim fromNodeID As Integer = Me.FromNode(edgeID)
        Dim toNodeID As Integer = Me.ToNode(edgeID)

        '   the triangles on either side of the edge, the other nodes incident on each triangle,
        '   the "far" edges of the triangles and the next edges along the edge.
        Dim leftNodeID As Integer = leftNode(edgeID)
        Dim rightNodeID As Integer = rightNode(edgeID)
        Dim LeftPolyID As Integer = LPoly(edgeID)
        Dim rightPolyID As Integer = RPoly(edgeID)
        Dim nextEdgeBackwardID As Integer = NextBackward(edgeID)
        Dim nextEdgeForwardID As Integer = NextForward(edgeID)
        ' The far edges are found before any link changes, because the rewiring below alters the
        ' links they are read from.
        Dim leftFarEdgeID As Integer = oppositeEdge(fromNodeID, LeftPolyID)
        Dim rightFarEdgeID As Integer = oppositeEdge(toNodeID, rightPolyID)

        ' ======================================== Part 3: Create a new point ====================================================
        ' Step 1. Find the midpoint of the edge (the location of the new point)
        Dim fromNodeCoord As Coordinate = nodeCoordinate(fromNodeID)
        Dim toNodeCoord As Coordinate = nodeCoordinate(toNodeID)

        Dim pointCoord As New Coordinate()
        pointCoord.X = (fromNodeCoord.X + toNodeCoord.X) / 2
        pointCoord.Y = (fromNodeCoord.Y + toNodeCoord.Y) / 2         ' The new coordinate for the middle of the existing edge.

        If newLoc = Nothing Then
            pointCoord.X = (fromNodeCoord.X + toNodeCoord.X) / 2
            pointCoord.Y = (fromNodeCoord.Y + toNodeCoord.Y) / 2         ' The new coordinate for the middle of the existing edge.
        Else
            pointCoord.X = newLoc.X
            pointCoord.Y = newLoc.Y
        End If

        ' Part 4. Create the record of the new point. The new node gets the next ID number (numNodes).

        Dim newPointFeature As New Feature(New Coordinate(pointCoord.X, pointCoord.Y))
        ' The node is appended straight to nodeFS rather than through addNode. Its edge reference
        ' is only set through nodeEdge further down, and its index entry only by ptIndex.addPoint
        ' at the end.
        nodeFS.AddFeature(newPointFeature)

        ' Set the location of the original edge between the old from node and the new node.
        dsUtils.FS.editMoveCoordinate(edgeFS, edgeID, 1, New Coordinate(pointCoord.X, pointCoord.Y))
        ' The original edge keeps its ID and its from node and now ends at the new node. The half
        ' beyond the new node becomes edge newEdgeID.
        edgeFS.GetFeature(edgeID).UpdateEnvelope()

        ' ============================ Part 5: Create the new edge features ==================

        Dim leftEdgeFromC As Coordinate = nodeCoordinate(leftNodeID)
        Dim rightEdgeFromC As Coordinate = nodeCoordinate(rightNodeID)

        ' The new edge from the new point to the old to node
        Dim newEdgeFeature1 As Coordinate() = {New Coordinate(pointCoord.X, pointCoord.Y), New Coordinate(toNodeCoord.X, toNodeCoord.Y)}

        ' The new edge from the new point to the left node
        Dim newEdgeFeature2 As Coordinate() = {New Coordinate(pointCoord.X, pointCoord.Y), New Coordinate(leftEdgeFromC.X, leftEdgeFromC.Y)}

        ' The new edge from the new point to the right node
        Dim newEdgeFeature3 As Coordinate() = {New Coordinate(pointCoord.X, pointCoord.Y), New Coordinate(rightEdgeFromC.X, rightEdgeFromC.Y)}

        ' Add the new features to the FeatureSets
        Dim edgeFeature1 As New Feature(FeatureType.Line, newEdgeFeature1)
        Dim edgeFeature2 As New Feature(FeatureType.Line, newEdgeFeature2)
        Dim edgeFeature3 As New Feature(FeatureType.Line, newEdgeFeature3)

        edgeFS.AddFeature(edgeFeature1)
        edgeFS.AddFeature(edgeFeature2)
        edgeFS.AddFeature(edgeFeature3)

        ' Each new triangle is seeded with newEdgeID, which borders both of them.
        addPolygon(New List(Of Integer) From {newEdgeID})   ' The newest edge
        addPolygon(New List(Of Integer) From {newEdgeID})
        ' Take an edge from F to T with left apex L, right apex R and new node N. Afterwards
        ' LeftPolyID is F-N-L, newTriID is N-T-L, newTriID + 1 is N-T-R and rightPolyID is F-N-R.
        ' The arguments follow addEdge: edge, from, to, left polygon, right polygon, next forward,
        ' next backward.
        setDCEL(edgeID, fromNodeID, newNodeID, LeftPolyID, rightPolyID, newEdgeID + 2, nextEdgeBackwardID)
        setDCEL(newEdgeID, newNodeID, toNodeID, newTriID, newTriID + 1, nextEdgeForwardID, newEdgeID + 1)
        setDCEL(newEdgeID + 1, newNodeID, leftNodeID, LeftPolyID, newTriID, leftFarEdgeID, edgeID)
        setDCEL(newEdgeID + 2, newNodeID, rightNodeID, newTriID + 1, rightPolyID, rightFarEdgeID, newEdgeID)

        ' ============================ Part 6: The final resetting of neighbour links to complete the edge splitting process ==================
        ' BE SURE NOT TO ADD ANY EXTRA LINKS THAT MESS UP THE ANGULAR SEQUENCES


        ' Links from the new triangles to external nodes
        If NextForward(nextEdgeForwardID) = rightFarEdgeID Then
            ' The outer edges of the old triangles still link to the edge they used to meet. Each
            ' is redirected on whichever of its forward or backward links held that reference,
            ' because its stored direction is not known here.
            NextForward(nextEdgeForwardID) = newEdgeID + 2
        Else
            NextBackward(nextEdgeForwardID) = newEdgeID + 2
        End If

        ' Now, fix the edges themselves
        If NextForward(leftFarEdgeID) = edgeID Then
            NextForward(leftFarEdgeID) = newEdgeID
        Else
            NextBackward(leftFarEdgeID) = newEdgeID
        End If

        If NextForward(nextEdgeBackwardID) = leftFarEdgeID Then
            NextForward(nextEdgeBackwardID) = newEdgeID + 1
        Else
            NextBackward(nextEdgeBackwardID) = newEdgeID + 1
        End If

        ' update the polygon links to account for the new triangles
        If RPoly(nextEdgeForwardID) = rightPolyID Then
            ' These two outer edges now border the new triangles instead of the original right and
            ' left ones. Their other sides are untouched.
            RPoly(nextEdgeForwardID) = newTriID + 1
        Else
            LPoly(nextEdgeForwardID) = newTriID + 1
        End If

        If RPoly(leftFarEdgeID) = LeftPolyID Then
            RPoly(leftFarEdgeID) = newTriID
        Else
            LPoly(leftFarEdgeID) = newTriID
        End If

        ' Give the nodes an edge reference
        nodeEdge(newNodeID) = edgeID
        ' The to node may have referenced edgeID, which no longer reaches it, so it is pointed at
        ' the far half.
        nodeEdge(toNodeID) = newEdgeID
        ' Update the polyEdges array with the newly modified polys
        polyEdges(LeftPolyID) = {edgeID}.ToList
        ' The original triangles' edge lists are reset to edgeID, which still borders both of
        ' them.
        polyEdges(rightPolyID) = {edgeID}.ToList

        ' Update the neighbour index with the new node
        ptIndex.addPoint(pointCoord.X, pointCoord.Y, newNodeID, -1, -1, True, True)
        Return True
    End Function
#End Region

    ''' <summary>
    ''' Creates a deep copy of this triangular network with "triangles" created by connecting 
    ''' the nodes and edge midpoints of the triangles in the original triangular network.
    ''' </summary>
    ''' <returns></returns>
    Public Function subdivide(PT As ProgressTracker) As cTriangularNetwork
        ' Create a new triangularNetwork by creating a new featureSet. 
        ' We need to create 2*numEdges+3*numPolygons new edges to the new triangular network.
        '  2 edges for each old edge, 3 edges for each old triangle.

        PT.initializeTask("subdividing triangles...")
        ' PT must be supplied, as it is used without a null check. The result is numbered as
        ' follows, and unSubdivide relies on this layout. Old nodes keep their IDs, and the
        ' midpoint of edge e becomes node nodeCount + e. Edge e becomes half e (from node to
        ' midpoint) and half edgeCount + e (midpoint to to node). Inner edge k of triangle p is 2
        ' * edgeCount + 3 * p + k. Triangle p keeps its ID for the middle triangle, and its corner
        ' triangles are (k + 1) * polyCount + p. Example: a single triangle gives nodes 3 to 5,
        ' nine edges and triangles 0 to 3.
        Dim edgeCount As Integer = numEdges
        Dim nodeCount As Integer = numNodes
        Dim polyCount As Integer = numPolys

        ' For each edge and triangle, create new line features using the edge midpoints
        Dim numNewFeats As Integer = edgeCount * 2 + polyCount * 3
        Dim newTriLinks(numNewFeats - 1) As Feature
        Dim nodes(edgeCount - 1) As Coordinate

        ' For each edge, add two new links in the new TIN 
        For edge As Integer = 0 To edgeCount - 1

            ' Create a new point in the middle of each edge
            Dim fromNodeID As Integer = FromNode(edge)
            Dim toNodeID As Integer = ToNode(edge)
            Dim fromC As Coordinate = nodeCoordinate(fromNodeID)
            Dim toC As Coordinate = nodeCoordinate(toNodeID)
            nodes(edge) = New Coordinate((fromC.X + toC.X) / 2, (fromC.Y + toC.Y) / 2)

            ' Connects the nodes to the edge centers
            newTriLinks(edge) = New Feature(FeatureType.Line, {fromC, nodes(edge)})
            newTriLinks(edgeCount + edge) = New Feature(FeatureType.Line, {nodes(edge), toC})
        Next

        ' Create three new links connecting the edge midpoints of each triangle.
        For poly As Integer = 0 To polyCount - 1
            Dim triEdgeIDs As List(Of Integer) = Me.polyEdgeIDs(poly)

            ' Connect the edge midpoints with links of the new TIN
            For E As Integer = 0 To 2
                ' Inner edge k runs from the midpoint of triangle edge k - 1, wrapping to edge 2,
                ' to the midpoint of edge k.
                Dim cn As Integer = E - 1
                If cn = -1 Then cn = 2
                Dim cf As Integer = E

                Dim c1 As Coordinate = nodes(triEdgeIDs(cn))
                Dim c2 As Coordinate = nodes(triEdgeIDs(cf))
                newTriLinks(2 * edgeCount + 3 * poly + E) = New Feature(FeatureType.Line, {c1, c2})
            Next
        Next

        ' Create a featureset with the new links
        Dim newFS As New FeatureSet(FeatureType.Line)
        ' Feature events stay suspended while every link is added and the new network is loaded.
        ' They are resumed only near the end.
        newFS.Features.SuspendEvents()

        For N As Integer = 0 To 2 * edgeCount + 3 * polyCount - 1
            newFS.AddFeature(newTriLinks(N))
        Next

        ' Add all the topology fields for the new TIN
        Dim f As Integer()
        f = DoublyConnectedEdgeList.addEdgeDCELfields(newFS)

        Dim fLPoly As Integer = f(0)
        Dim fRPoly As Integer = f(1)
        Dim fFrom As Integer = f(2)
        Dim fTo As Integer = f(3)
        Dim fNFBE As Integer = f(4)
        Dim fNBBE As Integer = f(5)

        ' Get the datatable and update the relationships between lines for each new triangle.
        Dim dt As DataTable = newFS.DataTable
        ' Create the links for the halves of the original edges
        For oldEdge As Integer = 0 To edgeCount - 1
            Dim leftPoly As Integer = LPoly(oldEdge)
            Dim rightPoly As Integer = RPoly(oldEdge)

            Dim leftTriEdges As List(Of Integer) = polyEdgeIDs(leftPoly)
            Dim rightTriEdges As List(Of Integer) = polyEdgeIDs(rightPoly)

            Dim leftEdgeID As Integer = leftTriEdges.IndexOf(oldEdge)
            Dim rightEdgeID As Integer = rightTriEdges.IndexOf(oldEdge)

            ' These are the next positions around each triangle, wrapping from 2 to 0.
            Dim cwEdge As Integer = leftEdgeID + 1
            If cwEdge = 3 Then cwEdge = 0
            Dim ccwEdge As Integer = rightEdgeID + 1
            If ccwEdge = 3 Then ccwEdge = 0

            ' Get the listed node for the edges
            Dim fromNode As Integer = Me.FromNode(oldEdge)
            Dim toNode As Integer = Me.ToNode(oldEdge)

            ' Get the neighbour relationships for the original edge.
            Dim nFwdEdge As Integer = NextForward(oldEdge)
            Dim nBackEdge As Integer = NextBackward(oldEdge)

            ' Update the links of the first half 
            Dim rw1 As DataRow = dt.Rows(oldEdge)
            If leftPoly = -1 Then
                rw1.Item(fLPoly) = -1
            Else
                rw1.Item(fLPoly) = polyCount + cwEdge * polyCount + leftPoly
            End If
            If rightPoly = -1 Then
                rw1.Item(fRPoly) = -1
            Else
                rw1.Item(fRPoly) = polyCount + rightEdgeID * polyCount + rightPoly
            End If
            rw1.Item(fFrom) = fromNode
            rw1.Item(fTo) = nodeCount + oldEdge
            If rightPoly = -1 Then
                ' On the outer side, the first half's forward link goes to the second half of the
                ' same edge. Otherwise it goes to the right triangle's inner edge at the same
                ' position.
                rw1.Item(fNFBE) = oldEdge + edgeCount
            Else
                rw1.Item(fNFBE) = 2 * edgeCount + 3 * rightPoly + rightEdgeID
            End If
            ' The old backward link is kept as whichever half touches fromNode: the first half of
            ' nBackEdge if it starts there, otherwise its second half.
            If Me.FromNode(nBackEdge) = fromNode Then
                rw1.Item(fNBBE) = nBackEdge
            Else
                rw1.Item(fNBBE) = nBackEdge + edgeCount
            End If

            ' Update the links of the second half 
            Dim rw2 As DataRow = dt.Rows(oldEdge + edgeCount)
            If leftPoly = -1 Then
                rw2.Item(fLPoly) = -1
            Else
                rw2.Item(fLPoly) = polyCount + leftEdgeID * polyCount + leftPoly
            End If
            If rightPoly = -1 Then
                rw2.Item(fRPoly) = -1
            Else
                rw2.Item(fRPoly) = polyCount + ccwEdge * polyCount + rightPoly
            End If
            rw2.Item(fFrom) = nodeCount + oldEdge
            rw2.Item(fTo) = toNode
            If Me.FromNode(nFwdEdge) = toNode Then
                rw2.Item(fNFBE) = nFwdEdge
            Else
                rw2.Item(fNFBE) = nFwdEdge + edgeCount
            End If
            If leftPoly = -1 Then
                rw2.Item(fNBBE) = oldEdge
            Else
                rw2.Item(fNBBE) = 2 * edgeCount + 3 * leftPoly + leftEdgeID
            End If
        Next

        ' Create the inner edge Neighbour lists for edges on the new triangles
        For poly As Integer = 0 To polyCount - 1
            ' For each triangle
            Dim polyEdgeList As List(Of Integer) = polyEdgeIDs(poly)
            Dim polyNodeList As List(Of Integer) = polyNodeIDs(poly)

            ' For each edge of the triangle, create a new link to surrounding edges.
            For E As Integer = 0 To 2
                ' Get the edge and node (origin of the triangle)
                Dim oldFromNode As Integer = polyNodeList(E)
                Dim originalEdge As Integer = polyEdgeList(E)

                Dim cwEdge As Integer = E + 1
                If cwEdge = 3 Then cwEdge = 0
                Dim ccwEdge As Integer = E - 1
                If ccwEdge = -1 Then ccwEdge = 2
                Dim edgeOfOriginalEdge As Integer = polyEdgeList(cwEdge)
                Dim edgeOfOriginalEdgeBAckward As Integer = polyEdgeList(ccwEdge)

                ' Set the row corresponding to the "from" edge. 
                Dim editedID As Integer = 2 * edgeCount + 3 * poly + E
                With dt.Rows.Item(editedID)
                    .Item(fLPoly) = (E + 1) * polyCount + poly
                    .Item(fRPoly) = poly
                    .Item(fFrom) = nodeCount + edgeOfOriginalEdgeBAckward
                    .Item(fTo) = nodeCount + originalEdge
                    .Item(fNFBE) = 2 * edgeCount + 3 * poly + cwEdge

                    If FromNode(edgeOfOriginalEdgeBAckward) = oldFromNode Then
                        .Item(fNBBE) = edgeOfOriginalEdgeBAckward
                    Else
                        .Item(fNBBE) = edgeOfOriginalEdgeBAckward + edgeCount
                    End If
                End With

            Next
        Next

        ' Vertices are initialised before loading so the loader reads the coordinates of the added
        ' features.
        newFS.InitializeVertices()
        Dim T As New cTriangularNetwork()


        T.loadFromEdgeFeatureSet(newFS, PT)

        ' the spatial information doesn't get imported by loading from the featureset.
        T.prj = prj
        T.updateVertices()

        ' Retain existing labels
        T.edgeFS.Name = edgeFS.Name
        T.nodeFS.Name = nodeFS.Name


        newFS.Features.ResumeEvents()

        PT.finishTask("subdividing triangles...")
        Return T
    End Function


    ''' <summary>
    ''' Creates a copy of this triangular network in which each triangle is replaced by four triangles 
    ''' created by connecting the edge midpoints of the triangles in the original triangular network.
    ''' </summary>
    ''' <returns></returns>
    Public Function subdivide_OLD() As cTriangularNetwork
        ' Build a polygon featureset with the new triangles, then build a TIN from it.

        Dim newFS As New FeatureSet(FeatureType.Polygon)
        newFS.Features.SuspendEvents()


        ' Read over the polygons one at a time. Fetch the old triangle's shapes
        '  to create 4 new triangles.
        For p As Integer = 0 To numPolys - 1
            'Fetch original triangle
            Dim coords As List(Of Coordinate) = CType(Me.polygon(p).Coordinates, List(Of Coordinate))
            Dim a As Coordinate = CType(coords(0).Clone, Coordinate)
            Dim b As Coordinate = CType(coords(1).Clone, Coordinate)
            Dim c As Coordinate = CType(coords(2).Clone, Coordinate)

            'Find the edge midpoints
            Dim midAB As New Coordinate((a.X + b.X) / 2, (a.Y + b.Y) / 2)
            Dim midBC As New Coordinate((b.X + c.X) / 2, (b.Y + c.Y) / 2)
            Dim midCA As New Coordinate((c.X + a.X) / 2, (c.Y + a.Y) / 2)
            'Make four new triangle features
            Dim feat As Feature = New Feature(FeatureType.Polygon, {a, midAB, midCA, a})
            newFS.AddFeature(feat.BasicGeometry)
            feat = New Feature(FeatureType.Polygon, {b, midBC, midAB, b})
            newFS.AddFeature(feat.BasicGeometry)
            feat = New Feature(FeatureType.Polygon, {c, midCA, midBC, c})
            newFS.AddFeature(feat.BasicGeometry)
            feat = New Feature(FeatureType.Polygon, {midAB, midBC, midCA, midAB})
            newFS.AddFeature(feat.BasicGeometry)
        Next

        Dim newTIN As cTriangularNetwork = cTopoBuilder.buildTINfromPolyFS(newFS, 0.000001, Nothing, -1, 10000)
        newFS.Features.ResumeEvents()
        newTIN.prj = prj
        newTIN.updateNodeIndex(True)
        Return (newTIN)

    End Function

    ''' <summary>
    ''' Rebuilds the original network from a network produced by the subdivide function.
    ''' </summary>
    Public Function unSubdivide() As cTriangularNetwork
        ' This only works on a network numbered the way subdivide numbers it. Example: a
        ' subdivided single triangle has 4 polygons, 9 edges and 6 nodes, which gives 1 polygon, 3
        ' edges and 3 nodes here.
        Dim polyLength As Integer = CInt(numPolys / 4)
        Dim numOldEdges As Integer = CInt((numEdges - 3 * polyLength) / 2)
        Dim numOldNodes As Integer = numNodes - numOldEdges

        Dim newFS As New FeatureSet(FeatureType.Line)
        Call DoublyConnectedEdgeList.addEdgeDCELfields(newFS)

        Dim newTIN As New cTriangularNetwork
        ' The network starts from an empty edge set that carries the DCEL fields, and edges are
        ' then added directly.
        newTIN.loadFromEdgeFeatureSet(newFS, Nothing)

        For i As Integer = 0 To numOldEdges - 1
            Dim fromNode As Integer = Me.FromNode(i)
            ' Old edge i runs from the from node of half i to the to node of half i + numOldEdges.
            Dim toNode As Integer = Me.ToNode(i + numOldEdges)
            Dim LPoly As Integer = Me.LPoly(i)
            Dim RPoly As Integer = Me.RPoly(i)
            ' Corner triangles (k + 1) * polyLength + p reduce to p. The outer region -1 is left
            ' as it is.
            While LPoly >= polyLength
                LPoly -= polyLength
            End While
            While RPoly >= polyLength
                RPoly -= polyLength
            End While
            Dim NFBE As Integer = NextForward(i + numOldEdges)
            ' A link to a second half maps back to its edge by subtracting numOldEdges once.
            If NFBE >= numOldEdges Then NFBE -= numOldEdges
            Dim NBBE As Integer = NextBackward(i)
            If NBBE >= numOldEdges Then NBBE -= numOldEdges

            Dim fC As Coordinate = nodeCoordinate(fromNode)
            Dim tC As Coordinate = nodeCoordinate(toNode)
            Dim coords() As Coordinate = {New Coordinate(fC.X, fC.Y), New Coordinate(tC.X, tC.Y)}
            Dim feat As Feature = New Feature(FeatureType.Line, coords)
            With newTIN
                .addEdge(feat, LPoly, RPoly, fromNode, toNode, NFBE, NBBE)
            End With

        Next


        Dim newesttin As New cTriangularNetwork
        newesttin.loadFromEdgeFeatureSet(newTIN.edgeFS, Nothing)
        newesttin.prj = prj
        Return (newesttin)

    End Function

    ''' <summary>
    ''' Returns a new network with the given nodes, the triangles whose nodes are all selected, and
    ''' the edges between selected nodes that border a selected triangle.
    ''' </summary>
    Public Function subsetByNodes(nodeIDs As IEnumerable(Of Integer), Optional createCopy As Boolean = True) As cTriangularNetwork

        ' Edges are only included in the result if they connect two selected nodes and
        ' border at least one selected triangle.
        Dim nodeSet As New SortedSet(Of Integer)(nodeIDs)
        Dim edgeSet As New SortedSet(Of Integer)
        Dim polySet As New SortedSet(Of Integer)

        ' Step 1. Renumber edges, triangles and nodes
        Dim nodeRef(numNodes - 1) As Integer
        For i As Integer = 0 To numNodes - 1
            nodeRef(i) = -1
        Next
        Dim edgeRef(numEdges - 1) As Integer
        For i As Integer = 0 To numEdges - 1
            edgeRef(i) = -1
        Next
        Dim polyRef(numPolys - 1) As Integer
        For i As Integer = 0 To numPolys - 1
            polyRef(i) = -1
        Next

        Dim count As Integer = 0

        ' Add the selected nodes and everything they depend on to the 
        ' appropriate sets (edges, nodes, triangles).
        For Each nodeID As Integer In nodeIDs
            ' Add the node itself first, with a new ID
            nodeRef(nodeID) = count
            ' Nodes are numbered in the order given. A repeated ID is numbered again, which leaves
            ' an unused number in between.
            count += 1

            ' Add the polygons connected to this point
            For Each polyID As Integer In nodePolyIDs(nodeID)

                ' Only add polygons to the set of triangles to be added to the TIN if all the nodes of the triangle
                ' are contained in the set of selected nodes.
                If polyID <> -1 AndAlso Not polySet.Contains(polyID) Then
                    Dim allNodesIncluded As Boolean = True
                    For Each triNodeID As Integer In polyNodeIDs(polyID)
                        If Not nodeSet.Contains(triNodeID) Then
                            allNodesIncluded = False
                        End If
                    Next
                    If allNodesIncluded = True Then polySet.Add(polyID)
                End If
            Next

            ' Add the edges to the list
            Dim lisE As List(Of Integer) = nodeEdgeIDs(nodeID)
            ' Polygons are evaluated before the node's edges because an edge qualifies only
            ' through a triangle already in polySet. Both triangles on an edge at this node
            ' contain this node, so they have been evaluated by this point.
            For Each edgeID As Integer In lisE

                ' Only add edges that connect two selected nodes and border a selected triangle.
                If Not edgeSet.Contains(edgeID) AndAlso nodeSet.Contains(otherNode(nodeID, edgeID)) AndAlso
                    ((polySet.Contains(LPoly(edgeID))) Or polySet.Contains(RPoly(edgeID))) Then

                    edgeSet.Add(edgeID)
                End If
            Next

        Next

        ' Now, the set of edgeIDs is used to update the edgeRef with the proper sequence.
        For i As Integer = 0 To edgeSet.Count - 1
            ' Edges are renumbered in ascending original ID order, the order in which SortedSet
            ' enumerates them.
            edgeRef(edgeSet(i)) = i
        Next


        ' Update the set of triangle numbers with the new values
        For i As Integer = 0 To polySet.Count - 1
            If polySet(i) <> -1 Then polyRef(polySet(i)) = i
        Next

        'Create the output featureset
        Dim newFS As New FeatureSet(FeatureType.Line)

        ' Add the properties for the shapefile.
        Dim propInds() As Integer = DoublyConnectedEdgeList.addEdgeDCELfields(newFS)
        ' propInds(0) = ID of the lpoly feature column; propInds(1) = ID of the rpoly feature column; 
        ' propInds(2) = ID of the node1 edge feature column; propInds(3) = ID of the node2 feature column;
        ' propInds(4) = ID of the NFBE edge feature column; propInds(5) = ID of the NBBE edge feature column

        ' First, add all the selected edges to the new featureset.
        For Each edgeID As Integer In edgeSet
            Dim lineFeature As Feature
            ' createCopy builds new coordinate objects. Otherwise the feature's own Copy method is
            ' used.
            If createCopy Then
                Dim coords As New List(Of Coordinate)
                For Each C As Coordinate In edgeFS.GetFeature(edgeID).Coordinates
                    coords.Add(New Coordinate(C.X, C.Y))
                Next
                lineFeature = New Feature(FeatureType.Line, coords)
            Else
                lineFeature = CType(edgeFS.GetFeature(edgeID).Copy, Feature)
            End If
            newFS.AddFeature(lineFeature)
        Next

        'Next loop through all the line features and update the rest of the topology info.
        For i As Integer = 0 To newFS.NumRows - 1
            ' Fetch values from the original edge
            Dim initEdgeID As Integer = edgeSet(i)

            ' Construct the left/right triangles and edges for the shapefile
            With newFS.DataTable.Rows(i)
                Dim initLPoly As Integer = Me.LPoly(initEdgeID)
                If initLPoly > -1 Then initLPoly = polyRef(initLPoly)
                .Item(propInds(0)) = initLPoly
                Dim initRPoly As Integer = Me.RPoly(initEdgeID)
                If initRPoly > -1 Then initRPoly = polyRef(initRPoly)
                .Item(propInds(1)) = initRPoly
                .Item(propInds(2)) = nodeRef(FromNode(initEdgeID))
                .Item(propInds(3)) = nodeRef(ToNode(initEdgeID))

                ' Find the next forward edge that is included in the subset.
                Dim nfbe As Integer = NextForward(initEdgeID)
                ' The forward link may point at an edge that was left out. The walk then turns
                ' around the original to node, held in toNodeRef, following whichever link of each
                ' skipped edge continues at that node, until it reaches an included edge.
                Dim toNodeRef As Integer = ToNode(initEdgeID)

                While (Not edgeSet.Contains(nfbe))

                    If ToNode(nfbe) = toNodeRef Then
                        nfbe = NextForward(nfbe)
                    Else
                        nfbe = NextBackward(nfbe)
                    End If
                End While
                .Item(propInds(4)) = edgeRef(nfbe)

                ' Find the next backward edge that is included in the subset.
                Dim nbbe As Integer = NextBackward(initEdgeID)
                ' The backward link is walked the same way around the original from node.
                Dim fromNodeRef As Integer = FromNode(initEdgeID)

                While (Not edgeSet.Contains(nbbe))
                    If ToNode(nbbe) = fromNodeRef Then
                        nbbe = NextForward(nbbe)
                    Else
                        nbbe = NextBackward(nbbe)
                    End If
                End While
                .Item(propInds(5)) = edgeRef(nbbe)

            End With

        Next

        Dim newTIN As New cTriangularNetwork
        newTIN.loadFromEdgeFeatureSet(newFS, Nothing)
        ' Polygon edge lists are rebuilt from scratch. Each triangle and the outer region get the
        ' first included edge that borders them, and every node references the last included edge
        ' that touches it.
        ReDim newTIN.pPolyEdge(polySet.Count - 1)
        For i As Integer = 0 To polySet.Count - 1
            newTIN.pPolyEdge(i) = New List(Of Integer)
        Next
        newTIN.pNullPolyEdge = New List(Of Integer)

        ' Update the polygon edge lists and node edge references of the new network.
        For Each eID As Integer In edgeSet
            Dim newEdgeID As Integer = edgeRef(eID)
            Dim L_RPoly() As Integer = {newTIN.LPoly(newEdgeID), newTIN.RPoly(newEdgeID)}
            For Each polyID As Integer In L_RPoly
                ' if the poly ID is -1 and there are no sets of edges for the NULL polygon,
                '  then create the first list and populate it
                If polyID = -1 Then
                    If newTIN.pNullPolyEdge.Count = 0 Then
                        newTIN.pNullPolyEdge.Add(newEdgeID)
                    End If
                Else
                    ' if we have a normal triangle we're looking at, then add it 
                    If newTIN.pPolyEdge(polyID).Count = 0 Then
                        newTIN.pPolyEdge(polyID).Add(newEdgeID)
                    End If
                End If
            Next

            Dim FT() As Integer = {newTIN.FromNode(newEdgeID), newTIN.ToNode(newEdgeID)}
            For Each nodeID As Integer In FT
                newTIN.nodeEdge(nodeID) = newEdgeID
            Next
        Next
        Return newTIN
    End Function

    Public Sub updateVertices()
        ' This function re-initializes the vertices of the nodeFS and edgeFS

        nodeFS.InitializeVertices()
        nodeFS.InvalidateEnvelope()
        edgeFS.InitializeVertices()
        edgeFS.InvalidateEnvelope()

    End Sub
#End Region

#Region "DCEL topological navigation"
    Public Function edgesInDirection(fromEdge As Integer, inDir As TalneTro.Spatial.eCardinalDirection) As List(Of Integer)
        ' Returns the neighbouring edges that are most in the selected direction of fromEdge.
        ' If the two edges found do not share a node, only fromEdge is returned.
        Dim dirEdges As New List(Of Integer)

        Dim fromNode As Integer = Me.FromNode(fromEdge)
        Dim toNode As Integer = Me.ToNode(fromEdge)

        Dim fromPt As Coordinate = nodeCoordinate(fromNode)
        Dim toPt As Coordinate = nodeCoordinate(toNode)

        Dim x1, x2, y1, y2 As Double
        x1 = fromPt.X
        y1 = fromPt.Y
        x2 = toPt.X
        y2 = toPt.Y

        ' The two candidates are the neighbouring edges on the side of fromEdge that faces inDir.
        Dim relOrient As eRelativeOrientation = relativeOrientation(closestCardinalDirection(x1, y1, x2, y2), inDir)
        Select Case relOrient
            Case eRelativeOrientation.forward
                dirEdges.Add(forwardLeft(fromEdge))
                dirEdges.Add(forwardRight(fromEdge))
            Case eRelativeOrientation.right
                dirEdges.Add(forwardRight(fromEdge))
                dirEdges.Add(backwardRight(fromEdge))
            Case eRelativeOrientation.backward
                dirEdges.Add(backwardRight(fromEdge))
                dirEdges.Add(backwardLeft(fromEdge))
            Case eRelativeOrientation.left
                dirEdges.Add(backwardLeft(fromEdge))
                dirEdges.Add(forwardLeft(fromEdge))

        End Select
        ' When the two candidates do not share a node, only fromEdge is returned.
        If sharedNode(dirEdges(0), dirEdges(1)) = -1 Then
            dirEdges.Clear()
            dirEdges.Add(fromEdge)
        End If

        Return dirEdges
    End Function

    Public Function sharedNode(E1 As Integer, E2 As Integer) As Integer
        ' Returns the shared node bewtween two edges. If there is no shared node, return -1
        If FromNode(E1) = FromNode(E2) Or
            FromNode(E1) = ToNode(E2) Then
            ' The from node of E1 is tested first, so two identical edges return their from node.
            Return (FromNode(E1))
        ElseIf ToNode(E1) = FromNode(E2) Or
            ToNode(E1) = ToNode(E2) Then
            Return (ToNode(E1))
        Else
            Return (-1)
        End If
    End Function

    Public Function chooseEdge(E1 As Integer, E2 As Integer, selDir As eCardinalDirection) As Integer
        Dim EscapeNode As Integer = -1
        Dim dx1, dx2, dy1, dy2 As Double
        Dim dir1, dir2 As Double
        If FromNode(E1) = FromNode(E2) Or
            FromNode(E1) = ToNode(E2) Then
            EscapeNode = FromNode(E1)
        ElseIf (ToNode(E1) = FromNode(E2) Or
            ToNode(E1) = ToNode(E2)) Then
            EscapeNode = ToNode(E1)

        Else
            ' If there is no shared node, then return the edge whose center is 
            ' furthest in the selected direction.
            Dim centerX, centerY, centerX2, centerY2 As Double
            ' Without a shared node, the edge whose midpoint lies further in selDir wins.
            centerX = (Me.nodeCoordinate(FromNode(E1)).X + Me.nodeCoordinate(ToNode(E1)).X) / 2
            centerY = (Me.nodeCoordinate(FromNode(E1)).Y + Me.nodeCoordinate(ToNode(E1)).Y) / 2
            centerX2 = (Me.nodeCoordinate(FromNode(E2)).X + Me.nodeCoordinate(ToNode(E2)).X) / 2
            centerY2 = (Me.nodeCoordinate(FromNode(E2)).Y + Me.nodeCoordinate(ToNode(E2)).Y) / 2
            Select Case selDir
                Case eCardinalDirection.East
                    If centerX > centerX2 Then
                        Return (E1)
                    Else
                        Return (E2)
                    End If
                Case eCardinalDirection.West
                    If centerX < centerX2 Then
                        Return (E1)
                    Else
                        Return (E2)
                    End If
                Case eCardinalDirection.North
                    If centerY > centerY2 Then
                        Return (E1)
                    Else
                        Return (E2)
                    End If
                Case eCardinalDirection.South
                    If centerY < centerY2 Then
                        Return (E1)
                    Else
                        Return (E2)
                    End If
            End Select
        End If
        ' The two edges share the escape node; see which one is most going in the selected direction.
        Dim firstCoord As Coordinate = nodeCoordinate(EscapeNode)
        Dim moveFromNdx As Integer = otherNode(EscapeNode, E1)
        Dim secondCoord As Coordinate = nodeCoordinate(moveFromNdx)
        Dim moveToNdx As Integer = otherNode(EscapeNode, E2)
        Dim thirdCoord As Coordinate = nodeCoordinate(moveToNdx)

        dx1 = secondCoord.X - firstCoord.X
        dx2 = thirdCoord.X - firstCoord.X
        dy1 = secondCoord.Y - firstCoord.Y
        dy2 = thirdCoord.Y - firstCoord.Y

        Select Case selDir
            Case eCardinalDirection.North, eCardinalDirection.South
                ' If either edge runs exactly along the other axis, the raw differences are
                ' compared. Otherwise the rise over the absolute run is used. Example: for North,
                ' an edge going 2 across and 4 up scores 2 and beats one going 1 across and 1 up.
                If ((dx1 = 0) Or (dx2 = 0)) Then
                    dir1 = dy1
                    dir2 = dy2
                Else
                    dir1 = dy1 / Math.Abs(dx1)
                    dir2 = dy2 / Math.Abs(dx2)
                End If

            Case eCardinalDirection.East, eCardinalDirection.West
                If (dy1 = 0) Or (dy2 = 0) Then
                    dir1 = dx1
                    dir2 = dx2
                Else
                    dir1 = dx1 / Math.Abs(dy1)
                    dir2 = dx2 / Math.Abs(dy2)
                End If

        End Select

        Select Case selDir
            Case eCardinalDirection.North, eCardinalDirection.East
                ' Ties go to E1.
                If (dir1 >= dir2) Then
                    Return (E1)
                Else
                    Return (E2)
                End If
            Case eCardinalDirection.South, eCardinalDirection.West
                If (dir1 <= dir2) Then
                    Return (E1)
                Else
                    Return (E2)
                End If
        End Select
    End Function

    ''' <summary>
    ''' Returns the next forward edge of the selected edge.
    ''' </summary>
    ''' <param name="fromEdge"></param>
    ''' <returns></returns>
    Public Function forwardRight(fromEdge As Integer) As Integer
        Return (NextForward(fromEdge))
    End Function

    ''' <summary>
    ''' FORWARD_LEFT edge: the edge of the left triangle that shares the to node of the selected edge.
    ''' </summary>
    ''' <param name="fromEdge"></param>
    ''' <returns></returns>
    Public Function forwardLeft(fromEdge As Integer) As Integer

        Dim LPolygon As Integer = LPoly(fromEdge)
        ' Next to the outer region there is no left triangle to walk through. The edges at the to
        ' node are searched for the one whose link points back at fromEdge, and -1 is returned
        ' when none does.
        If LPolygon = -1 Then
            ' If to the left of this edge is the outer triangle, then we have to do something different.
            ' Examine each edgeID that also references the to node as a "from" or "to" node.
            Dim referenceNode As Integer = ToNode(fromEdge)
            Dim nodeEdges As List(Of Integer) = nodeEdgeIDs(referenceNode)
            For Each nodeEdge As Integer In nodeEdges
                If ToNode(nodeEdge) = referenceNode Then   ' If the edge is oriented with the reference node in common.
                    If NextForward(nodeEdge) = fromEdge Then Return (nodeEdge)
                Else
                    If NextBackward(nodeEdge) = fromEdge Then Return (nodeEdge)
                End If
            Next
            Return (-1)

        End If
        Dim NBBE As Integer = NextBackward(fromEdge)
        ' Otherwise the backward link is the left triangle's edge at the from node, and its link
        ' that stays in the left triangle reaches the third edge.
        If RPoly(NBBE) = LPolygon Then
            Return (NextForward(NBBE))
        Else
            Return (NextBackward(NBBE))
        End If

    End Function

    ''' <summary>
    ''' Returns the next backward edge of the selected edge.
    ''' </summary>
    ''' <param name="fromEdge"></param>
    ''' <returns></returns>
    Public Function backwardLeft(fromEdge As Integer) As Integer

        Return (NextBackward(fromEdge))
    End Function

    Public Function backwardRight(fromEdge As Integer) As Integer

        Dim RPolygon As Integer = RPoly(fromEdge)
        ' Next to the outer region the from node's edges are searched for the one whose link
        ' points back at fromEdge, or -1.
        If RPolygon = -1 Then
            ' If to the right of this edge is the outer triangle, then we have to do something different.
            ' Examine each edgeID that also references the from node as a "from" or "to" node.
            Dim referenceNode As Integer = FromNode(fromEdge)
            Dim nodeEdges As List(Of Integer) = nodeEdgeIDs(referenceNode)
            For Each nodeEdge As Integer In nodeEdges
                If ToNode(nodeEdge) = referenceNode Then   ' If the edge is oriented with the reference node in common.
                    If NextForward(nodeEdge) = fromEdge Then Return (nodeEdge)
                Else
                    If NextBackward(nodeEdge) = fromEdge Then Return (nodeEdge)
                End If
            Next
            Return (-1)

        End If
        Dim NFBE As Integer = NextForward(fromEdge)
        If RPoly(NFBE) = RPolygon Then
            Return (NextForward(NFBE))
        Else
            Return (NextBackward(NFBE))
        End If
    End Function

    ''' <summary>
    ''' For each edge at the node, the walk steps to the edge's far end and takes the next edge
    ''' there. If the edge after that returns to the node, the middle edge closes a triangle around
    ''' the node and is kept. The result follows the order of nodeEdges.
    ''' </summary>
    Public Function surroundingEdges(nodeID As Integer, nodeEdges As List(Of Integer)) As List(Of Integer)
        ' Given a nodeID and a list of nodeEdgeIDs, this function will figure out the location of the 
        ' "surrounding" edges around the node without having to resort to identifying
        ' Polygon numbers.
        Dim SurroundEdge As New List(Of Integer)
        For Each edgeID As Integer In nodeEdges
            Dim NFBE, Corner, NNFBE As Integer
            If FromNode(edgeID) = nodeID Then
                NFBE = NextForward(edgeID)
                Corner = ToNode(edgeID)
            Else
                NFBE = NextBackward(edgeID)
                Corner = FromNode(edgeID)
            End If
            ' Look for the next edge to go from the corner node
            If FromNode(NFBE) = Corner Then
                NNFBE = NextForward(NFBE)
            Else
                NNFBE = NextBackward(NFBE)
            End If

            If FromNode(NNFBE) = nodeID Or ToNode(NNFBE) = nodeID Then
                ' The edge closes a triangle around the selected node
                SurroundEdge.Add(NFBE)
            End If
        Next
        Return (SurroundEdge)
    End Function
#End Region

End Class
