Imports TalneTro
Imports TalneTro.Spatial
Imports TalneTro.dsUtils
Imports SpatialIndexing
Imports DotSpatial.Data
Imports DotSpatial.Topology
Imports DotSpatial.Symbology

Public Module cCartogramUtils


    ''' <summary>
    ''' Builds a new cartogram from the polygons in "P", placing the cartogram TIN nodes by transforming them with cartogram "C"
    ''' </summary>
    ''' <remarks></remarks>
    Public Function rebuildCartogram(ByVal C As cCartogram, ByVal P As FeatureSet, Optional ByVal PT As TalneTro.Feedback.ProgressTracker = Nothing) As cCartogram

        Dim conTIN As New cConstrainedTIN
        conTIN.AddFeatureSet(P, PT, 10)
        ' The medial axis is inserted before copyTIN, so cartTIN has exactly the same nodes and
        ' IDs as conTIN.
        conTIN.autoInsertMedialAxis(Nothing)
        Dim cartTIN As cTriangularNetwork = conTIN.copyTIN()

        If PT IsNot Nothing Then PT.initializeTask("Placing cartogram TIN nodes...")
        Dim guessID As Integer = -1
        For i = 0 To cartTIN.numNodes - 1
            ' The guess triangle carries over from node to node, so each search starts near where
            ' the previous node was found. Positions are read from conTIN, which is never edited,
            ' so moving nodes in cartTIN cannot affect later lookups.
            Dim newCoord As Coordinate = C.transformCoordinate(conTIN.nodeCoordinate(i), guessID, 0.00000001, False)
            cartTIN.editMoveNode(i, newCoord, Nothing)
        Next
        If PT IsNot Nothing Then PT.finishTask("Placing cartogram TIN nodes...")

        Return New cCartogram(conTIN, cartTIN)
    End Function


    ''' <summary>
    ''' Finds the district that the centroid of triangle "triangleID" lies in, according to the districting represented in map to which "districtFL" belongs
    ''' </summary>
    ''' <param name="cartogram"></param>
    ''' <param name="triangleID"></param>
    ''' <param name="districtFL"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function triangleDistrict(ByVal cartogram As cCartogram, ByVal triangleID As Integer, ByVal districtFL As FeatureLayer) As Integer

        'This is a method to select the features in "districtFL" at "pt"
        districtFL.Selection.Clear()

        'Determine which district "point" lies within
        'it seems weird that DotSpatial doesn't give a more direct way to do this, but there are good reasons for such a limited API
        Dim pt As geoPoint = BKGeom.polygonCentroid(TalneTro.dsUtils.conversion.geoList(cartogram.mapTIN.polygon(triangleID).Coordinates))
        ' A zero-area envelope at the centroid selects the features containing that point.
        Dim env As DotSpatial.Topology.Envelope = New DotSpatial.Topology.Envelope(New Coordinate(pt.X, pt.Y))
        districtFL.Select(env, env)
        ' The centroid must fall inside some district. If nothing is selected, Item(0) fails on
        ' the empty list.
        Dim distID As Integer = districtFL.Selection.ToFeatureList.Item(0).Fid
        ' Clearing again leaves the layer with no selection once the lookup is done.
        districtFL.Selection.Clear()

        Return distID
    End Function


    ''' <summary>
    ''' Returns the neighboring districts in the cartogram map of the given node, according to the symbology of the district layer
    ''' </summary>
    ''' <remarks></remarks>
    Public Function neighborDistricts(ByVal mapDistrictFL As FeatureLayer, ByVal cartogram As cCartogram, ByVal nodeID As Integer) As List(Of Integer)

        Dim triangles As List(Of Integer) = cartogram.mapTIN.nodePolyIDs(nodeID)
        Dim districts As New List(Of Integer)
        For Each triangleID As Integer In triangles
            Dim districtID As Integer = triangleDistrict(cartogram, triangleID, mapDistrictFL)
            'Add the district if it is a new one
            If Not districts.Contains(districtID) Then districts.Add(districtID)
        Next

        Return districts
    End Function


#Region "Transformation Methods"

    Public Function transformSMultiPoly(ByVal MP As FS.sMultiPoly, ByVal fromTIN As cTriangularNetwork, ByVal toTIN As cTriangularNetwork, ByRef guessTriangleID As Integer, Optional ByVal tolerance As Double = 0.00000001) As FS.sMultiPoly

        Dim transformedMP As FS.sMultiPoly

        ' For an empty input, Count - 1 is -1 and ReDim gives an empty array.
        ReDim transformedMP.polys(MP.polys.Count - 1)
        For i = 0 To transformedMP.polys.Count - 1

            ReDim transformedMP.polys(i).shell(MP.polys(i).shell.Count - 1)
            For j = 0 To transformedMP.polys(i).shell.Count - 1
                ' One guess triangle is threaded through every shell and hole vertex, so each
                ' search starts near the previous vertex.
                transformedMP.polys(i).shell(j) = transform(MP.polys(i).shell(j), fromTIN, toTIN, guessTriangleID, tolerance)
            Next

            ReDim transformedMP.polys(i).holes(MP.polys(i).holes.Count - 1)
            For j = 0 To transformedMP.polys(i).holes.Count - 1
                ReDim transformedMP.polys(i).holes(j)(MP.polys(i).holes(j).Count - 1)
                For k = 0 To transformedMP.polys(i).holes(j).Count - 1
                    transformedMP.polys(i).holes(j)(k) = transform(MP.polys(i).holes(j)(k), fromTIN, toTIN, guessTriangleID, tolerance)
                Next
            Next

        Next

        Return transformedMP
    End Function


    ''' <summary>
    ''' Uses barycentric coordinate interpolation to transform a feature in one cartogram to another cartogram.
    ''' </summary>
    ''' <param name="guessTriangleID">A guess of the triangle containing point "pt" in the fromTIN. Returns the triangleID for re-use.</param>
    ''' <param name="fromTIN"></param>
    ''' <param name="toTIN"></param>
    ''' <param name="tolerance"></param>
    ''' <param name="polyFeat"></param>
    ''' <param name="copyFirst">When true, this function returns a duplicate of "polyFeat", leaving the original unchanged</param>
    ''' <remarks></remarks>
    Public Function transformPoly(ByVal polyFeat As DotSpatial.Data.Feature, ByVal fromTIN As cTriangularNetwork, ByVal toTIN As cTriangularNetwork, ByRef guessTriangleID As Integer, Optional ByVal tolerance As Double = 0.00000001, Optional ByVal copyFirst As Boolean = True) As DotSpatial.Data.IFeature

        ' Without copying, the coordinates of the caller's feature are overwritten.
        If copyFirst Then polyFeat = FS.duplicatePolyFeature(polyFeat)

        'transform each coordinates in polyFeat in place
        For i = 0 To polyFeat.Coordinates.Count - 1
            Dim coord As DotSpatial.Topology.Coordinate = polyFeat.Coordinates(i)

            Dim newCoord As Coordinate = transform(New Coordinate(coord.X, coord.Y), fromTIN, toTIN, guessTriangleID, tolerance)
            polyFeat.Coordinates(i).X = newCoord.X
            polyFeat.Coordinates(i).Y = newCoord.Y
        Next


        Return polyFeat
    End Function


    Public Function transform(ByVal G As geoPoint, ByVal fromTIN As cTriangularNetwork, ByVal toTIN As cTriangularNetwork, ByRef guessTriangleID As Integer, Optional ByVal tolerance As Double = 0.00000001) As geoPoint

        ' CSng narrows the coordinates to Single, so the result carries only about seven
        ' significant digits.
        Dim pt As PointF = New PointF(CSng(G.X), CSng(G.Y))
        Dim ans As PointF = transform(pt, fromTIN, toTIN, guessTriangleID, tolerance)

        Return New geoPoint(ans.X, ans.Y)
    End Function


    Public Function transform(ByVal C As Coordinate, ByVal fromTIN As cTriangularNetwork, ByVal toTIN As cTriangularNetwork, ByRef guessTriangleID As Integer, Optional ByVal tolerance As Double = 0.00000001) As Coordinate

        Dim pt As PointF = New PointF(CSng(C.X), CSng(C.Y))
        Dim ans As PointF = transform(pt, fromTIN, toTIN, guessTriangleID, tolerance)

        Return New Coordinate(ans.X, ans.Y)
    End Function
    ''' <summary>
    ''' Uses barycentric coordinate interpolation to transform a point location in one cartogram to another cartogram.
    ''' </summary>
    ''' <param name="guessTriangleID">A guess of the triangle containing point "pt" in the fromTIN. Returns the triangleID for re-use.</param>
    ''' <param name="fromTIN"></param>
    ''' <param name="toTIN"></param>
    ''' <param name="tolerance"></param>
    ''' <remarks></remarks>
    Public Function transform(ByVal pt As PointF, ByVal fromTIN As cTriangularNetwork, ByVal toTIN As cTriangularNetwork, ByRef guessTriangleID As Integer, Optional ByVal tolerance As Double = 0.00000001) As PointF

        ' A return of -1 means no triangle of fromTIN contains the point within tolerance.
        ' Otherwise the found ID is written back through the ByRef argument, so the next call
        ' starts its search from this triangle.
        guessTriangleID = fromTIN.TriangleContainingPoint(pt.X, pt.Y, tolerance, guessTriangleID)


        If guessTriangleID = -1 Then
            'if "pt" is not contained in the triangulation, then just return a point with the same coordinates
            transform = New PointF(pt.X, pt.Y)
        Else
            'transform "pt" to the cartogramTIN the conventional way
            Dim nodeIDs As List(Of Integer) = fromTIN.polyNodeIDs(guessTriangleID)
            Dim fromNodes(2) As PointF
            Dim toNodes(2) As PointF
            For i1 As Integer = 0 To 2
                Dim nodeID As Integer = nodeIDs(i1)

                Dim c As Coordinate = fromTIN.nodeCoordinate(nodeID)
                fromNodes(i1) = New PointF(CSng(c.X), CSng(c.Y))
                ' The same node IDs index both networks, so fromTIN and toTIN must share node
                ' numbering and triangles. A TIN produced by copyTIN and then only moved satisfies
                ' this.
                Dim c2 As Coordinate = toTIN.nodeCoordinate(nodeID)
                toNodes(i1) = New PointF(CSng(c2.X), CSng(c2.Y))
            Next

            ' The barycentric weights of the point in the source triangle are reapplied to the
            ' target triangle. For example, the source centroid has weights (1/3, 1/3, 1/3) and
            ' maps to the target triangle's centroid.
            transform = BKGeom.BarycentricToEuclidean(BKGeom.EuclideanToBarycentric(pt, fromNodes), toNodes)
        End If
        Return transform
    End Function


    Public Function transform(ByVal pts As IEnumerable(Of PointF), ByVal fromTIN As cTriangularNetwork, ByVal toTIN As cTriangularNetwork, ByRef guessTriangleID As Integer, Optional ByVal tolerance As Double = 0.00000001) As PointF()

        Dim transPts(pts.Count - 1) As PointF
        Dim tID As Integer = guessTriangleID
        For i = 0 To pts.Count - 1

            transPts(i) = transform(pts(i), fromTIN, toTIN, tID, tolerance)
        Next

        Return transPts
    End Function

#End Region

    ''' <summary>
    ''' Gets the mean squared deviation of the internal angles of the polygons surrounding the node from the ideal angle
    ''' </summary>
    ''' <param name="T"></param>
    ''' <param name="nodeID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function nodeAnglesSD(ByVal T As cTriangularNetwork, ByVal nodeID As Integer) As Double

        Dim nodeC As Coordinate = T.nodeCoordinate(nodeID)
        Dim neighborNodes As List(Of Integer) = T.surroundingNodes(nodeID)

        Dim angs(neighborNodes.Count - 1) As Double
        For i = 0 To neighborNodes.Count - 1

            Dim C1 As Coordinate = T.nodeCoordinate(neighborNodes(i))
            ' Each neighbor is paired with the previous one in list order, and the first is paired
            ' with the last.
            Dim neighbor2index As Integer = i - 1
            If neighbor2index = -1 Then neighbor2index = neighborNodes.Count - 1
            Dim C2 As Coordinate = T.nodeCoordinate(neighborNodes(neighbor2index))

            angs(i) = BKGeom.angle(nodeC.X, nodeC.Y, C1.X, C1.Y, C2.X, C2.Y, False, True)

        Next

        ' The ideal angle is 60 degrees, as in an equilateral triangle. Six neighbors spaced
        ' evenly at 60 degrees give a result of 0.
        Dim idealAngle As Double = Math.PI / 3
        For i = 0 To neighborNodes.Count - 1
            angs(i) = (angs(i) - idealAngle) ^ 2
        Next


        ' With no neighbors the array is empty and Average throws.
        Return angs.Average()
    End Function


    ''' <summary>
    ''' Counts the number of actions as perceived by the user.  Many actions require more than one step to undo/redo, but should be readded to the stack together
    ''' </summary>
    ''' <remarks></remarks>
    Public Function countUserActions(ByVal actionList As IEnumerable(Of cCartogram.IAction)) As Integer
        countUserActions = 0
        For Each A As cCartogram.IAction In actionList
            ' Actions flagged GroupWithPrevious count together with the action before them. For
            ' example, the list [A, grouped, grouped, B] counts as 2.
            If Not A.GroupWithPrevious Then countUserActions += 1
        Next
    End Function


    ''' <summary>
    ''' Returns the index of the first action in B matched in A.  B is assumed to be a sequential series of actions, but A may or may not have this sequence
    ''' </summary>
    ''' <param name="A"></param>
    ''' <param name="B"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function actionMatchIndex(ByVal A As IEnumerable(Of cCartogram.IAction), ByVal B As IEnumerable(Of cCartogram.IAction)) As Integer

        'Find all phases of B in A
        Dim allIndex As New List(Of Integer)
        For i = 0 To A.Count - 1
            ' Only positions whose description matches the first action of B are tried as starting
            ' points.
            If A(i).Description = B(0).Description Then allIndex.Add(i)
        Next

        For Each I As Integer In allIndex

            'Check each match from beginning to end for B phases; B cannot be all present if it runs past A's end
            Dim allPresent As Boolean = B.Count <= A.Count - I
            For j = 0 To Math.Min(B.Count, A.Count - I) - 1
                If A(I + j).Description <> B(j).Description Then allPresent = False
            Next
            If allPresent Then Return I 'This is the index of the first action in B
        Next

        ' -1 is returned when no candidate start matches.
        Return -1
    End Function


    ''' <summary>
    ''' Gets a file containing a CartogramTransformation
    ''' </summary>
    ''' <param name="forOpening">If "true", then a file dialog for opening an existing file is shown to the user.  If 'false', then the dialog is for saving a new file.</param>
    ''' <param name="dialogTitle">A string for the dialog title</param>
    ''' <returns>"" if no file is chosen, else a chosen filename is returned</returns>
    ''' <remarks></remarks>
    Public Function getTransformationFile(ByVal forOpening As Boolean, Optional ByVal dialogTitle As String = "") As String

        Dim getFile As System.Windows.Forms.FileDialog

        If forOpening Then
            getFile = New System.Windows.Forms.OpenFileDialog
            ' An empty title leaves the dialog's default title in place.
            If dialogTitle <> "" Then getFile.Title = dialogTitle

            getFile.Filter = "Cartogram Transformation File (*.ctf)|*.ctf"
            If getFile.ShowDialog = System.Windows.Forms.DialogResult.OK Then Return getFile.FileName
        Else
            getFile = New System.Windows.Forms.SaveFileDialog
            If dialogTitle <> "" Then getFile.Title = dialogTitle

            getFile.Filter = "Cartogram Transformation File (*.ctf)|*.ctf"
            If getFile.ShowDialog = System.Windows.Forms.DialogResult.OK Then Return getFile.FileName
        End If

        ' Cancelling either dialog returns "".
        Return ""
    End Function


    ''' <summary>
    ''' Finds the points in the ptIndex contained within the bounding box of a Feature's envelope
    ''' </summary>
    ''' <param name="padding">The tolerance for points in the ptIndex that fall outside the bounding box of the feature</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PointsInFeatureExtent(ByVal ptIndex As twoDTree, ByVal feat As DotSpatial.Data.Feature, Optional ByVal padding As Double = 0) As List(Of Integer)

        Dim ext As DotSpatial.Data.Extent = DotSpatial.Data.EnvelopeExt.ToExtent(feat.Envelope)
        ' Padding widens the feature box on every side before the tree query.
        ext.ExpandBy(padding)
        Dim box As twoDTree.Box
        box.Left = ext.MinX
        box.Right = ext.MaxX
        box.Bottom = ext.MinY
        box.Top = ext.MaxY 'set bounding box of feature

        PointsInFeatureExtent = ptIndex.nodesInBox(box, False) 'find points in the feature bounding box

    End Function

    ''' <summary>
    ''' Finds the points in the ptIndex on the boundaries of polygons in polyFS
    ''' </summary>
    ''' <param name="tolerance">How close (in map units) the point needs to be to the boundary to be considered "on" the boundary</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function pointsOnBoundary(ByVal ptIndex As twoDTree, ByVal polyFS As FeatureSet, Optional ByVal tolerance As Double = 0, Optional ByVal PT As TalneTro.Feedback.ProgressTracker = Nothing) As SortedSet(Of Integer)()

        If PT IsNot Nothing Then
            PT.initializeTask("finding points on polygon edges...")
            PT.setTotal(polyFS.NumRows)
        End If

        ' The array is indexed by point ID, and each set holds the shape indices whose boundary
        ' passes within tolerance of that point. Every point gets a set, which stays empty if the
        ' point lies on no boundary. The set ignores duplicates when a point is near several edges
        ' of one shape.
        Dim ptsByFeature(ptIndex.numPoints - 1) As SortedSet(Of Integer)
        For i = 0 To ptsByFeature.Count - 1
            ptsByFeature(i) = New SortedSet(Of Integer)
        Next

        Dim prog As Integer = 0
        For sI = 0 To polyFS.ShapeIndices.Count - 1

            Dim shellPolyFeat As ShapeRange = polyFS.ShapeIndices.Item(sI)
            If PT IsNot Nothing Then PT.setCompleted(prog)
            prog += 1

            'extract the coords of each part of "shellPolyFeat" into a list
            For Each pR As PartRange In shellPolyFeat.Parts
                Dim coords As New List(Of Vertex)
                For Each v As Vertex In pR
                    coords.Add(v)
                Next

                For cI = 0 To coords.Count - 1

                    Dim c As Vertex = coords(cI)
                    Dim C2 As Vertex
                    ' The last vertex pairs with the first, so the closing edge of each part is
                    ' tested.
                    If cI = coords.Count - 1 Then C2 = coords(0) Else C2 = coords(cI + 1)

                    'get the bounding box of the edge
                    Dim edgeBounds As New DotSpatial.Data.Extent(Math.Min(c.X, C2.X), Math.Min(c.Y, C2.Y), Math.Max(c.X, C2.X), Math.Max(c.Y, C2.Y))
                    ' The box is grown by the tolerance so that points just off a horizontal or
                    ' vertical edge still pass this prefilter.
                    edgeBounds.ExpandBy(tolerance)

                    'get the bounding box of the edge
                    Dim edgeBox As twoDTree.Box
                    edgeBox.Left = edgeBounds.MinX
                    edgeBox.Right = edgeBounds.MaxX
                    edgeBox.Top = edgeBounds.MaxY
                    edgeBox.Bottom = edgeBounds.MinY

                    'get all points in the bounding box
                    Dim nodesInBounds As List(Of Integer) = ptIndex.nodesInBox(edgeBox, False)
                    For Each nID As Integer In nodesInBounds

                        'check each point to see if it is within "tolerance" of the segment

                        'get the info for this node in the tree
                        Dim nodeC As twoDTree.NodeInfo = ptIndex.nodeInformation(nID)
                        Dim nC As geoPoint = BKGeom.geo(nodeC.X, nodeC.Y)

                        'Since nodeC falls within the bounding box of the edge (which might be expanded by the tolerance)
                        'we calculate the orthogonal distance from nodeC to the edge by projecting nodeC to the nearest point
                        'on the segment (or to the nearest endpoint)
                        Dim P As PointF = New PointF(CSng(c.X), CSng(c.Y))
                        Dim Q As PointF = New PointF(CSng(C2.X), CSng(C2.Y))
                        Dim proj As geoPoint = BKGeom.projectPointToLine(BKGeom.geo(nC.X, nC.Y), BKGeom.geo(P), BKGeom.geo(Q))
                        Dim lp As Double = BKGeom.lineProportion(BKGeom.geo(P), BKGeom.geo(Q), BKGeom.geo(proj.X, proj.Y))
                        ' A proportion outside 0..1 means the foot of the perpendicular falls
                        ' beyond the segment, so the nearest endpoint is used. For example, with
                        ' the segment (0,0)-(10,0) and the point (12,1), lp is 1.2 and the
                        ' distance is measured to (10,0), giving about 2.24.
                        If lp < 0 Then
                            proj = BKGeom.geo(P)
                        End If
                        If lp > 1 Then
                            proj = BKGeom.geo(Q)
                        End If

                        'the orthogonal distance between the point and the edge
                        Dim odist As Double = BKGeom.distance(nC, proj)

                        ' With the default tolerance of 0, only points lying exactly on an edge
                        ' are recorded.
                        If odist <= tolerance Then ptsByFeature(nodeC.UserIndex).Add(sI)

                    Next

                Next

            Next


        Next

        If PT IsNot Nothing Then PT.finishTask("finding points on polygon edges...")
        Return ptsByFeature

    End Function


#Region "Shortest path method"

#Region "Helper class for shortest path method"

    ''' <summary>
    ''' Holds the extra information required to run Dijkstra's algorithm to find the shortest path between two nodes in the map graph
    ''' </summary>
    ''' <remarks></remarks>
    Public Class dijkstraNode
        Implements IComparable(Of dijkstraNode)

        Public d As Double 'distance to origin
        Public nodeID As Integer
        Public prevNodeID As Integer 'the node before nodeID on the shortest path
        Public visited As Boolean

        Public Sub New(ByVal distance As Double, ByVal thisNodeID As Integer)
            d = distance
            nodeID = thisNodeID
            prevNodeID = -1
            visited = False
        End Sub

        Public Function CompareTo(ByVal other As cCartogramUtils.dijkstraNode) As Integer Implements IComparable(Of cCartogramUtils.dijkstraNode).CompareTo

            ' Visited nodes sort after all unvisited ones, and unvisited nodes sort by distance,
            ' so the first unvisited element after sorting is the nearest.
            If Me.visited And other.visited Then Return 0
            If Me.visited Then Return 1
            If other.visited Then Return -1

            Return Me.d.CompareTo(other.d)
        End Function
    End Class

#End Region

    ''' <summary>
    ''' Finds the shortest path between two nodes of a planar graph
    ''' </summary>
    ''' <param name="orig">The originating node ID of the path</param>
    ''' <param name="dest">The terminating node ID of the path</param>
    ''' <param name="onMapTin">'True' means the path is determined with respect to the graph of the mapTIN.  'False' means the cartogramTIN is used.</param>
    ''' <param name="excludeBoundaryNodes">'True' means that boundary nodes other than "dest" are not used on the path</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function shortestPath(ByVal C As cCartogram, ByVal orig As Integer, ByVal dest As Integer, Optional ByVal onMapTin As Boolean = True, Optional ByVal excludeBoundaryNodes As Boolean = True) As List(Of Integer)

        'Lookup the TIN to use depending on options
        Dim T As cTriangularNetwork
        If onMapTin Then T = C.mapTIN Else T = C.cartogramTIN

        'initialize a vector of shortest distance nodes, with the shortest distance to "orig" set at 0 and all others set at infinity
        Dim distanceQueue As New List(Of dijkstraNode)
        ' Nodes are added in ID order, so distanceQueue(i) is the entry for node i.
        For i = 0 To T.numNodes - 1
            distanceQueue.Add(New dijkstraNode(Double.PositiveInfinity, i))
        Next
        distanceQueue(orig).d = 0


        Dim p As Integer = -1
        Dim n As Integer = orig

        ' At most numNodes + 1 nodes are settled, so the loop ends even if "dest" is never chosen.
        While n <> dest And p < T.numNodes

            'calculate distance from each surrounding node to "orig" though node "n"
            Dim neighbors As List(Of Integer) = T.surroundingNodes(n)
            For Each neighbor As Integer In neighbors

                Dim validRoute As Boolean = True

                ' Boundary nodes are skipped as steps on the path, but "dest" is always allowed,
                ' even when it lies on the boundary.
                If excludeBoundaryNodes And C.nodeOnPolyBoundary(neighbor) Then validRoute = False
                If neighbor = dest Then validRoute = True

                If validRoute Then
                    Dim distToNeighbor As Double = distanceQueue(n).d + BKGeom.distance(T.nodeGeo(n), T.nodeGeo(neighbor))
                    If distToNeighbor < distanceQueue(neighbor).d Then
                        distanceQueue(neighbor).d = distToNeighbor
                        'record the predecessor node as "n", the current node on the smallest path
                        distanceQueue(neighbor).prevNodeID = n
                    End If
                End If

            Next

            distanceQueue(n).visited = True

            'choose another node "n"
            'find smallest distance node
            Dim minDistance As Double = Double.PositiveInfinity
            For i = 0 To distanceQueue.Count - 1
                ' The comparison is strict, so a node still at infinity is never picked as the
                ' next node.
                If Not distanceQueue(i).visited And distanceQueue(i).d < minDistance Then
                    n = i
                    minDistance = distanceQueue(i).d
                End If
            Next

            p = p + 1
        End While

        'recreate the shortest path from Previous elements in the Queue
        Dim path As New List(Of Integer)
        ' With no predecessor recorded for "dest", the result is an empty list. This includes the
        ' case where orig equals dest.
        If distanceQueue(dest).prevNodeID <> -1 Then

            Dim curNodeID As Integer = dest
            path.Add(curNodeID)
            While curNodeID <> orig
                curNodeID = distanceQueue(curNodeID).prevNodeID
                path.Add(curNodeID)
            End While

            ' The walk collects nodes from "dest" back to "orig", so the list is reversed to start
            ' at "orig".
            path.Reverse()
        End If

        Return path

    End Function

#End Region

End Module
