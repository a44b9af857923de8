Imports DotSpatial.Topology
Imports DotSpatial.Data
Imports TalneTro

Public Class cMedialAxis
    'Input
    Private pFSList As List(Of FeatureSet)
    'Components of the triangular network
    Private TIN As cTriangularNetwork
    Private MAT As DoublyConnectedEdgeList

    Private pFeatSetFieldID As Integer 'Data Table Field receiving Featureset ID
    Private pFeatIDFieldID As Integer 'Data Table Field recieving Feature ID
    Private pVertNumFieldID As Integer 'Data Table Field receiving Vertex Number
    Private pNodeFeatureInfoTable As DataTable

    Private Structure sNodeFeatInfo
        Dim fsName As String
        Dim featID As Integer
        Dim vertexNum As Integer
    End Structure
    'A Multi-Dictionary supporting storage of multiple entries with the same key.
    Private pNodeFeatureMD As Wintellect.PowerCollections.MultiDictionary(Of Integer, sNodeFeatInfo)
    Private Structure sNodePairRel
        Dim priorNodeID As Integer
        Dim postNodeID As Integer
        Dim FS As FeatureSet
        Dim FeatID As Integer
    End Structure


    Public insertPtFS As New FeatureSet(FeatureType.Point)
    Public Sub New(ByVal FSlist As List(Of FeatureSet))
        init(FSlist, True)
    End Sub
    Public Sub init(ByVal fsList As List(Of FeatureSet), Optional ByVal constrain As Boolean = True)
        ' A Nothing list leaves the previous state untouched. An empty list clears the state and
        ' builds nothing.
        If Not (fsList Is Nothing) Then
            'If the input list is null do nothing
            'Otherwise set up the structures
            pFSList = Nothing
            TIN = Nothing
            MAT = Nothing

            ' Integer fields take 0 from Nothing. createNodeFSrelTable sets the real column
            ' indexes.
            pFeatSetFieldID = Nothing
            pFeatIDFieldID = Nothing
            pVertNumFieldID = Nothing

            pNodeFeatureInfoTable = Nothing

            If fsList.Count > 0 Then
                'Make sure input list has > 0 members
                Dim sameProj As Boolean = True
                Dim proj As DotSpatial.Projections.ProjectionInfo = fsList(0).Projection
                For Each fs As FeatureSet In fsList
                    ' Projections are compared through their ESRI strings. One mismatch stops the
                    ' build and leaves TIN as Nothing.
                    If (Not fs.Projection.ToEsriString = proj.ToEsriString) Then
                        sameProj = False
                    End If
                Next
                If (sameProj) Then
                    'Make a table with the following columns
                    '   NodeID    FeatClass  FeatID    VertNum
                    pFSList = fsList
                    ' The table must exist before createTIN fills it. createTIN must run before
                    ' constrainTIN reads its rows.
                    createNodeFSrelTable()
                    createTIN()

                    ' prj is read later when insertion points are written out.
                    TIN.prj = proj

                    If constrain Then constrainTIN()
                Else
                    MsgBox("Error: Projections of inputs must all be the same.")
                End If
            End If
        End If
    End Sub
    ReadOnly Property TriangleFS() As FeatureSet
        Get
            Return (TIN.polygonFS(Nothing, Nothing))
        End Get
    End Property
    ReadOnly Property FeatureNodeFS() As FeatureSet
        Get
            Return (TIN.nodeFS)
        End Get
    End Property

    ReadOnly Property FeatureEdgeFS() As FeatureSet
        Get
            Return (TIN.edgeFS)
        End Get
    End Property

    Public Function saveToFolder(ByVal FolderPath As String) As Boolean
        Dim funcOK As Boolean

        ' A missing folder returns False and writes nothing. Existing files are overwritten.
        If (System.IO.Directory.Exists(FolderPath)) Then
            Dim outFNtrian, outFNnodes, outFNedges As String
            outFNtrian = FolderPath + "\" + "Triangles.shp"
            outFNnodes = FolderPath + "\" + "FeatureNodes.shp"
            outFNedges = FolderPath + "\" + "FeatureEdges.shp"
            TriangleFS.SaveAs(outFNtrian, True)
            FeatureNodeFS.SaveAs(outFNnodes, True)
            FeatureEdgeFS.SaveAs(outFNedges, True)

            funcOK = True
        Else
            funcOK = False
        End If

        Return (funcOK)
    End Function

    Private Sub createNodeFSrelTable()
        pNodeFeatureInfoTable = New DataTable
        With pNodeFeatureInfoTable.Columns
            .Add("NodeID", System.Type.GetType("System.Int32"))
            .Add("FeatClass", System.Type.GetType("System.String"))
            ' Columns are 0 NodeID, 1 FeatClass, 2 FeatID, 3 VertNum.
            pFeatSetFieldID = .Count - 1
            .Add("FeatID", System.Type.GetType("System.Int32"))
            pFeatIDFieldID = .Count - 1
            .Add("VertNum", System.Type.GetType("System.Int32"))
            pVertNumFieldID = .Count - 1
        End With
    End Sub
    Private Sub createTIN()
        TIN = New cTriangularNetwork
        ' True lets equal values sit under one key. One node can carry an entry for every feature
        ' vertex that fell on it.
        pNodeFeatureMD = New Wintellect.PowerCollections.MultiDictionary(Of Integer, sNodeFeatInfo)(True)
        For Each fs As FeatureSet In pFSList
            Dim fsName As String = fs.Name
            ' fID is the feature's position in fs.Features and is later used as that index.
            Dim fID As Integer = 0
            For Each F As IFeature In fs.Features
                Dim vertexNum As Integer = 0
                For Each Pt As Coordinate In F.Coordinates
                    ' A vertex that throws gets no table row and no dictionary entry, and
                    ' vertexNum is not advanced for it.
                    Try
                        Dim irow As DataRow = pNodeFeatureInfoTable.NewRow
                        irow("FeatClass") = fsName
                        irow("FeatID") = fID
                        irow("VertNum") = vertexNum
                        ' A result above -1 is taken to mean a new node was appended, so its ID is
                        ' the last index. Otherwise the vertex is mapped to the nearest existing
                        ' node, so coincident vertices of several features or layers share one
                        ' node ID.
                        If (TIN.addPoint(New Coordinate(Pt.X, Pt.Y), True, 0.00001) > -1) Then
                            irow("NodeID") = TIN.numNodes - 1
                        Else
                            irow("NodeID") = TIN.nearestNodeID(Pt.X, Pt.Y)
                        End If
                        pNodeFeatureInfoTable.Rows.Add(irow)
                        Dim nID As Integer = irow("NodeID")
                        Dim nodeInfo As sNodeFeatInfo
                        nodeInfo.fsName = fsName
                        nodeInfo.featID = fID
                        nodeInfo.vertexNum = vertexNum
                        pNodeFeatureMD.Add(nID, nodeInfo)
                        vertexNum += 1
                    Catch ex As Exception

                    End Try
                Next
                fID += 1
            Next
        Next
    End Sub
    Private Sub constrainTIN()
        ' Every feature vertex is joined to its successor, so the network keeps each layer
        ' boundary as edges.
        For i = 0 To pNodeFeatureInfoTable.Rows.Count - 1
            Dim buffRow As DataRow = pNodeFeatureInfoTable.Rows(i)
            Dim nodeID As Integer = buffRow("NodeID")
            Dim fsName As String = buffRow("FeatClass")
            Dim fs As FeatureSet = baseFeatureSet(fsName)
            Dim fID As Integer = buffRow("FeatID")
            Dim vNum As Integer = buffRow("VertNum")

            ' nextVertex gives -1 when the vertex has no successor, and then no edge is forced.
            Dim nextVertNum As Integer = dsUtils.FS.nextVertex(fs.Features(fID), vNum)

            If (nextVertNum > -1) Then
                Dim nextNodePt As Coordinate = fs.Features(fID).Coordinates(nextVertNum)
                ' The next vertex is resolved through nearestNodeID, the same way merged vertices
                ' were mapped when the network was built.
                Dim nextNodeID As Integer = TIN.nearestNodeID(nextNodePt.X, nextNodePt.Y)
                TIN.forceConnectNodes(nodeID, nextNodeID)
            End If
        Next
    End Sub
    Private Function baseFeatureSet(ByVal fsName As String) As FeatureSet
        baseFeatureSet = Nothing
        For Each fs As FeatureSet In pFSList
            ' No break, so with duplicate layer names the last layer in the list wins. An unknown
            ' name returns Nothing.
            If fs.Name = fsName Then baseFeatureSet = fs
        Next
    End Function
    Public Sub densifyFeatures(ByVal maxAngleInDegrees As Double)
        insertPointsByAngle(maxAngleInDegrees)
    End Sub
    Private Sub insertPointsByAngle(Optional ByVal maxAngleDegrees As Double = 45)
        Dim iTable As DataTable = blankInsertionTable()

        ' Degrees to radians: 45 becomes about 0.785.
        Dim maxAngle As Double = maxAngleDegrees / 180 * Math.PI
        For i = 0 To TIN.numEdges - 1
            If TINedgeIsFeatureEdge(i) Then
                Dim Anode As Integer = TIN.fromNode(i)
                Dim Bnode As Integer = TIN.toNode(i)
                'A is min node, B is max node
                Dim A As Drawing.PointF = dsUtils.conversion.getPointF(TIN.nodeCoordinate(Math.Min(Anode, Bnode)))
                Dim B As Drawing.PointF = dsUtils.conversion.getPointF(TIN.nodeCoordinate(Math.Max(Anode, Bnode)))

                Dim OppNodes As New List(Of Drawing.PointF)
                ' Each edge is checked on both of its neighbouring triangles.
                For Each pid As Integer In {TIN.LPoly(i), TIN.RPoly(i)}
                    ' Only triangles whose single feature edge is this one contribute an opposite
                    ' node. A triangle bounded by two or three feature edges is left out.
                    If (featureEdgeIDs(pid).Count = 1) Then
                        'Only one side feature here..
                        OppNodes.Add(dsUtils.conversion.getPointF(TIN.nodeCoordinate(TIN.oppositeNode(i, pid))))
                    End If
                Next

                Dim insertPts As List(Of Drawing.PointF) = insertionPts(A, B, OppNodes, maxAngle)

                For ipt = 0 To insertPts.Count - 1

                    addPointToInsertionTable(Math.Min(Anode, Bnode), Math.Max(Anode, Bnode), New Coordinate(insertPts(ipt).X, insertPts(ipt).Y), ipt, iTable, insertPts.Count)

                Next
            End If
        Next
        insertFeatureVertices(iTable, pFSList)
    End Sub

    Private Function insertionPts(ByVal A As Drawing.PointF, ByVal B As Drawing.PointF, ByVal OppPts As List(Of Drawing.PointF), ByVal maxAngleRadians As Double) As List(Of Drawing.PointF)
        Dim insertList As New List(Of Drawing.PointF)

        Dim maxAngle As Double = 0

        For Each pt As Drawing.PointF In OppPts
            Dim angle As Double = TalneTro.Spatial.BKGeom.angle(pt.X, pt.Y, A.X, A.Y, B.X, B.Y, False, True)
            If (angle > maxAngle) Then maxAngle = angle
        Next

        ' maxAngleRadians must be above zero. With no opposite points maxAngle stays 0, and a zero
        ' threshold would keep bisecting forever.
        If (maxAngle < maxAngleRadians) Then
            Return (insertList)
        Else
            ' Bisection: each half is tested again, so the list comes back ordered from A to B.
            ' One split gives [mid]. Two levels give [quarter, mid, three-quarter] when both
            ' halves still fail.
            Dim midPt As New Drawing.PointF((A.X + B.X) / 2, (A.Y + B.Y) / 2)
            Dim lefthalf As List(Of Drawing.PointF) = insertionPts(A, midPt, OppPts, maxAngleRadians)
            Dim righthalf As List(Of Drawing.PointF) = insertionPts(midPt, B, OppPts, maxAngleRadians)
            insertList = lefthalf
            insertList.Add(midPt)
            insertList.AddRange(righthalf)
            Return (insertList)
        End If

    End Function
    Private Sub insertPointsAtCorners(Optional ByVal p As Double = 0.25)
        'Insert new points into the featuresets to reduce violations of the right angle metric
        'Create a blank table for insertion
        Dim iTable As DataTable = blankInsertionTable()

        'Go through the TIN nodes and select out those that are at the end of  feature-boundary (feature side edge) 
        For i = 0 To TIN.numNodes - 1
            'Possible corner nodes should have only two feature-edges with the right-angle metric that form a triangle to the non-corner node.
            Dim TriList As List(Of Integer) = TIN.nodePolyIDs(i)

            'the neighborNodes are: A on T1 (shared), B on T1, A on T2 (shared) and D on T2.  We need to establish node A's neighbors. if ABD consitutes 3 points on a circular
            'curve, then we need to put the node at angle ABD/2 across from the corner.

            'if T3 is small obtuse and corner angle is also obtuse then may not have proper even for a VL curve encompassing both A & B?

            Dim nSet As New SortedSet(Of Integer)
            For Each tID As Integer In TriList
                'Look at the edges of this triangle that are feature side edges.
                Dim triEdgeList As List(Of Integer) = featureEdgeIDs(tID)
                ' A possible corner needs exactly two feature edges in the triangle.
                If (triEdgeList.Count = 2) Then

                    ' The two feature edges meet at node i, so i is the corner of this triangle.
                    If (TIN.sharedNode(triEdgeList(0), triEdgeList(1)) = i) Then
                        'We have two feature edges that meet at our point of interest in triangle tID
                        For Each tnode As Integer In TIN.polyNodeIDs(tID)
                            'find the non-shared node...
                            If (tnode = i) Then
                            Else
                                nSet.Add(tnode)
                            End If
                        Next
                    End If
                End If
            Next
            ' Nodes with no qualifying triangle get no insertion points.
            If (nSet.Count > 0) Then
                Dim dlist As New List(Of Double)
                For Each sNode As Integer In nSet
                    dlist.Add(distanceBetweenNodes(i, sNode))

                Next
                Dim Dmin As Double = dlist.Min
                ' SortedSet enumeration order matches the order dlist was filled in, so dlist(j)
                ' belongs to the j-th node.
                For j = 0 To nSet.Count - 1
                    Dim sNode As Integer = nSet(j)
                    ' Dividing by the side's own length makes the point sit p * Dmin from the
                    ' corner on every side. For example, p = 0.25, Dmin = 4 and a side of 8 give a
                    ' fraction of 0.125, which is 1 unit out.
                    addCornerInsertionPoint(i, sNode, p * Dmin / dlist(j), iTable)
                Next
            End If
        Next

        insertFeatureVertices(iTable, pFSList)
    End Sub
    ''' <summary>
    ''' One row is written per feature whose consecutive vertices lie on this node pair, so a
    ''' boundary shared by two features gets a row for each. seqAfterPrior counts the numInserted
    ''' points from priorNode; a feature running from postNode numbers them from its own end.
    ''' </summary>
    Private Sub addPointToInsertionTable(ByVal priorNode As Integer, ByVal postNode As Integer, ByVal newPt As Coordinate,
                                         ByVal seqAfterPrior As Integer, ByVal insertTable As DataTable, Optional ByVal numInserted As Integer = 1)
        'Set up the point to be added on the feature curve between priorNode and postNode
        'Looks up the above relationship in the node-feature MD
        Dim pRelList As List(Of sNodePairRel) = NodePairRelations(priorNode, postNode)
        'this should be empty or have exactly one entry
        For Each prel As sNodePairRel In pRelList
            'If there is an entry,
            Dim irow As DataRow = insertTable.NewRow
            Dim seq As Integer = seqAfterPrior
            If Not pNodeFeatureMD(priorNode).Contains(New sNodeFeatInfo With {.fsName = prel.FS.Name, .featID = prel.FeatID, .vertexNum = prel.priorNodeID}) Then seq = numInserted - 1 - seqAfterPrior
            'Before using this function we need to fill new rows with these data
            '   fsName  FeatID      PriorVertexID   InsertionSequence   X   Y
            irow.ItemArray = {prel.FS.Name, prel.FeatID, prel.priorNodeID, seq, newPt.X, newPt.Y}
            insertTable.Rows.Add(irow)
        Next
    End Sub
    Private Sub addCornerInsertionPoint(ByVal cornerNode As Integer, ByVal sideNode As Integer, ByVal p As Double, ByVal insertTable As DataTable)
        Dim sidePt As Coordinate = TIN.nodeCoordinate(sideNode)
        Dim cornerPt As Coordinate = TIN.nodeCoordinate(cornerNode)

        Dim newInsertPt As New Coordinate(cornerPt.X + p * (sidePt.X - cornerPt.X), cornerPt.Y + p * (sidePt.Y - cornerPt.Y))
        ' The side node is passed as the prior node and the corner as the post node, with sequence
        ' 0, because only one point goes on each side.
        addPointToInsertionTable(sideNode, cornerNode, newInsertPt, 0, insertTable)
    End Sub

    Private Function blankInsertionTable() As DataTable
        blankInsertionTable = New DataTable
        With blankInsertionTable.Columns
            .Add("fsName", System.Type.GetType("System.String"))
            .Add("FeatID", System.Type.GetType("System.Int32"))
            .Add("PriorVertexID", System.Type.GetType("System.Int32"))
            .Add("InsertSeq", System.Type.GetType("System.Int32"))
            .Add("X", System.Type.GetType("System.Double"))
            .Add("Y", System.Type.GetType("System.Double"))
        End With
    End Function

    Private Sub createInsertionFS(ByVal insertTab As DataTable)
        'Set up a featureset structure to hold insertion Points
        insertPtFS = New FeatureSet(FeatureType.Point)

        With insertPtFS
            insertPtFS.Projection = TIN.prj
            With .DataTable.Columns
                .Add("fsName", System.Type.GetType("System.String"))
                .Add("FeatID", System.Type.GetType("System.Int32"))
                .Add("PriorVertexID", System.Type.GetType("System.Int32"))
                .Add("InsertSeq", System.Type.GetType("System.Int32"))
                .Add("X", System.Type.GetType("System.Double"))
                .Add("Y", System.Type.GetType("System.Double"))
            End With
            For i = 0 To insertTab.Rows.Count - 1
                Dim irow As DataRow = insertTab.Rows(i)
                .AddFeature(New Feature(New Coordinate(irow("X"), irow("Y"))))
                'Update structure info
                Dim rowIndex As Integer = insertPtFS.NumRows - 1
                insertPtFS.DataTable.Rows(rowIndex).ItemArray = {irow("fsName"), irow("FeatID"), irow("PriorVertexID"), irow("InsertSeq"), irow("X"), irow("Y")}
            Next
        End With

    End Sub

    Private Sub insertFeatureVertices(ByVal insertTab As DataTable, ByVal FSList As List(Of FeatureSet))
        'Insert the points in the insertTab
        createInsertionFS(insertTab)

    End Sub
    Private Function featureEdgeIDs(ByVal TriangleID As Integer) As List(Of Integer)
        'FeatureID is a feature with one side in the triangulation with TriangleID
        'Get the feature from its feature table
        'Get its related TriangleIDs
        Dim triEdges As List(Of Integer) = TIN.polyEdgeIDs(TriangleID)
        Dim featureEdges As New List(Of Integer)

        For Each triEdge As Integer In triEdges
            'If it has an entry in the Table of feature edge IDs and triangle IDs, then it is a feature edge
            If TINedgeIsFeatureEdge(triEdge) Then
                featureEdges.Add(triEdge)
            End If
        Next

        featureEdgeIDs = featureEdges
    End Function

    Private Function TINedgeIsFeatureEdge(ByVal edgeID As Integer) As Boolean

        Dim A As Integer = TIN.fromNode(edgeID)
        Dim B As Integer = TIN.toNode(edgeID)

        ' The edge is a feature edge when at least one feature has its two nodes as consecutive
        ' vertices.
        If (NodePairRelations(A, B).Count > 0) Then
            TINedgeIsFeatureEdge = True
        Else
            TINedgeIsFeatureEdge = False
        End If
    End Function
    Private Function NodePairRelations(ByVal A As Integer, ByVal B As Integer) As List(Of sNodePairRel)
        Dim out As New List(Of sNodePairRel)

        Dim NodeAList As ICollection(Of sNodeFeatInfo) = pNodeFeatureMD(A)
        Dim NodeBList As ICollection(Of sNodeFeatInfo) = pNodeFeatureMD(B)

        ' A pair counts only when both entries belong to the same layer name and feature index.
        ' Vertices of different features never form a feature edge, even on shared nodes.
        For Each inodeA As sNodeFeatInfo In NodeAList
            For Each inodeB As sNodeFeatInfo In NodeBList
                Dim AfsName As String = inodeA.fsName
                If inodeB.fsName = AfsName Then
                    Dim AfeatID As Integer = inodeA.featID
                    If inodeB.featID = AfeatID Then
                        'match...
                        Dim bfs As FeatureSet = baseFeatureSet(AfsName)
                        Dim bfeat As Feature = bfs.Features(AfeatID)
                        'is B the neighbor to A in the feature?
                        Dim avertID As Integer = inodeA.vertexNum
                        Dim bvertID As Integer = inodeB.vertexNum
                        Dim pairRel As sNodePairRel
                        Dim pairRelEstablished As Boolean = False
                        ' Both directions are tested because either vertex may come first along
                        ' the feature. If both hold, the B-then-A result is the one kept.
                        If (dsUtils.FS.nextVertex(bfeat, avertID) = bvertID) Then
                            'yes, so it is established - A then B
                            pairRelEstablished = True
                            pairRel.priorNodeID = avertID
                            pairRel.postNodeID = bvertID
                        End If
                        If (dsUtils.FS.nextVertex(bfeat, bvertID) = avertID) Then
                            'Yes, so establisheded - B then A
                            pairRelEstablished = True
                            pairRel.priorNodeID = bvertID
                            pairRel.postNodeID = avertID
                        End If
                        If (pairRelEstablished = True) Then
                            'add the pairRel to the out list.
                            pairRel.FS = bfs
                            pairRel.FeatID = AfeatID
                            out.Add(pairRel)
                        End If
                    End If
                End If
            Next
        Next
        ' One entry per feature in which the two nodes are consecutive. Empty means the TIN edge
        ' follows no feature boundary.
        NodePairRelations = out
    End Function

    Private Function distanceBetweenNodes(ByVal A As Integer, ByVal B As Integer) As Double
        ' A negative node ID gives -1 instead of a distance.
        If ((A < 0) Or (B < 0)) Then
            distanceBetweenNodes = -1
        Else
            Dim Apt As Coordinate = TIN.nodeCoordinate(A)
            Dim Bpt As Coordinate = TIN.nodeCoordinate(B)
            distanceBetweenNodes = TalneTro.Spatial.BKGeom.distance(Apt.X, Apt.Y, Bpt.X, Bpt.Y)
        End If
    End Function
    Private Function distanceBetweenNodes(ByVal nodePairRel As sNodePairRel) As Double
        distanceBetweenNodes = distanceBetweenNodes(nodePairRel.priorNodeID, nodePairRel.postNodeID)
    End Function

End Class
