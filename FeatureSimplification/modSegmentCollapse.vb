Imports DotSpatial.Projections
Imports DotSpatial.Topology
Imports TalneTro.Spatial
Imports TalneTro.Data

Module modSegmentCollapse
    ''' <summary>This function returns the larger of the two triangle areas that are displaced
    ''' when the segment BC is replaced by the point E.</summary>
    ''' <param name="A">Any geoPoint object</param>
    ''' <param name="B">Any geoPoint object</param>
    ''' <param name="C">Any geoPoint object</param>
    ''' <param name="D">Any geoPoint object</param>
    ''' <param name="E">Any geoPoint object</param>
    ''' <returns>Returns the larger of the two displaced areas.</returns>
    Public Function semiDisplacement(A As geoPoint, B As geoPoint, C As geoPoint, D As geoPoint, E As geoPoint) As Double
        Dim int1 As Tuple(Of geoPoint, scGeomUtils.eIntersectionType)
        Dim int2 As Tuple(Of geoPoint, scGeomUtils.eIntersectionType)
        Dim d1 As Double
        Dim d2 As Double
        int1 = scGeomUtils.intersection(A, E, B, C)
        int2 = scGeomUtils.intersection(D, E, C, B)
        d1 = Math.Abs(scGeomUtils.polygonArea(New geoPoint() {A, B, int1.Item1}))
        d2 = Math.Abs(scGeomUtils.polygonArea(New geoPoint() {D, C, int2.Item1}))
        ' Only the larger of the two triangles counts, so a merge is ranked by its worse side.
        Return Math.Max(d1, d2)
    End Function

    ''' <summary>This function returns the local Hausdorff distance: the largest of the distances
    ''' from E to segment BC and from B and C to segment AE.</summary>
    ''' <param name="A">Any geoPoint object</param>
    ''' <param name="B">Any geoPoint object</param>
    ''' <param name="C">Any geoPoint object</param>
    ''' <param name="D">Any geoPoint object</param>
    ''' <param name="E">Any geoPoint object</param>
    ''' <returns>Returns the largest of the three distances.</returns>
    ''' <remarks>D is ignored and maintained in this function so that it conforms to the 
    ''' displacementFunction definition.</remarks>
    Public Function localHausdorff(A As geoPoint, B As geoPoint, C As geoPoint, D As geoPoint, E As geoPoint) As Double
        Dim distances As New List(Of Double) From {
                BKGeom.distance(E, BKGeom.nearPtOnLineSeg(E, B, C)),
                BKGeom.distance(B, BKGeom.nearPtOnLineSeg(B, A, E)),
                BKGeom.distance(C, BKGeom.nearPtOnLineSeg(C, A, E))}
        Return distances.Max
    End Function

    ''' <summary>This function returns the area of the triangle ABC times the Hausdorff distance
    ''' from E to ABC. It is used to assign the priority of potential line simplifications.</summary>
    ''' <param name="A">Any geoPoint object</param>
    ''' <param name="B">Any geoPoint object</param>
    ''' <param name="C">Any geoPoint object</param>
    ''' <param name="D">Any geoPoint object</param>
    ''' <param name="E">Any geoPoint object</param>
    ''' <returns>Returns the area of the triangle ABC times the Hausdorff distance
    ''' from E to ABC.</returns>
    ''' <remarks>D is ignored and maintained in this function so that it conforms to the 
    ''' displacementFunction definition.</remarks>
    Public Function area_times_local_Hausdorff(A As geoPoint, B As geoPoint, C As geoPoint, D As geoPoint, E As geoPoint) As Double
        Return localHausdorff(A, B, C, D, E) * semiDisplacement(A, B, C, D, E)
    End Function

    Public Function angle_weighted_area(A As geoPoint, B As geoPoint, C As geoPoint, D As geoPoint, E As geoPoint) As Double
        ' For an angle between 0 and π, the factor runs from e, about 2.718, down to 1.
        Return Math.Exp(Math.Cos(BKGeom.angle(E, A, B, False, True) / 2)) * semiDisplacement(A, B, C, D, E)
    End Function

    Public Function placement_AP_EAmin(A As geoPoint, B As geoPoint, C As geoPoint, D As geoPoint) As geoPoint
        Dim areaEq As geoPoint()
        Dim B1 As geoPoint
        Dim C1 As geoPoint
        Dim int As Tuple(Of geoPoint, scGeomUtils.eIntersectionType)

        ' When A = D, a NaN point is returned, and addToPriorityQueue treats that as "do not
        ' queue".
        If A = D Then
            Return New geoPoint(Double.NaN, Double.NaN)
        End If

        areaEq = scGeomUtils.areaPreservationLine(A, B, C, D)

        If areaEq Is Nothing Then
            MsgBox("Error in placement_AP_EAmin")

        ElseIf scGeomUtils.pointToLineDistance(A, areaEq(0), areaEq(1)) = 0 Then
            ' If A already lies on the area line, A itself is the placement.
            Return A

        Else
            C1 = C
            B1 = D
            ' The default target is segment DC. When B and C are on the same side of AD and B is
            ' farther from it, segment AB is used instead.
            If scGeomUtils.isRight(A, D, B) = scGeomUtils.isRight(A, D, C) Then
                ' B and C on same side of seg EnEmin
                Dim dB As Double
                Dim dC As Double

                dB = scGeomUtils.pointToLineDistance(B, A, D)
                dC = scGeomUtils.pointToLineDistance(C, A, D)

                If dB > dC Then
                    B1 = A
                    C1 = B
                End If
            ElseIf scGeomUtils.isRight(A, D, B) = scGeomUtils.isRight(A, D, areaEq(0)) Then
                ' point closest to E has same side as B
                B1 = A
                C1 = B
            End If

            int = scGeomUtils.intersection(B1, C1, areaEq(0), areaEq(1))


            ' If the area line misses the chosen segment, the placement falls back to A.
            If int.Item2 = scGeomUtils.eIntersectionType.none Then
                Return A
            Else
                Return int.Item1
            End If

        End If
    End Function


    Public Function placement_TuticLapaine(A As geoPoint, D As geoPoint, E As geoPoint) As geoPoint
        Dim B1 As geoPoint
        Dim C1 As geoPoint
        Dim eline As geoPoint()

        If A = D Then
            Return New geoPoint(Double.NaN, Double.NaN)
        End If
        eline = scGeomUtils.areaPreservationLine(A, E, E, D)
        If eline Is Nothing Then
            ' debug
            MsgBox("Error in placement_TuticLapaine")
        End If
        ' The result is the midpoint of A and D projected onto that line.
        B1 = BKGeom.projectPointToLine(A, eline(0), eline(1))
        C1 = BKGeom.projectPointToLine(D, eline(0), eline(1))

        Return BKGeom.midPoint(B1, C1)
    End Function

#Region "segment merging algorithm"

#Region "helpers"

    ''' <summary>
    ''' This creates one leaf per point, linked to its neighbours through LS and RS. The ends get -1
    ''' on their outer side.
    ''' </summary>
    Private Function initFamilyTree(pts As IEnumerable(Of geoPoint)) _
        As List(Of simpleTreeNode)

        Dim FT As New List(Of simpleTreeNode)
        Dim cnt As Integer
        Dim i As Integer


        cnt = pts.Count
        FT.Add(New simpleTreeNode(0, pts(0), 0, -1, -1, -1, -1, 1, True))
        For i = 1 To cnt - 2
            FT.Add(New simpleTreeNode(i, pts(i), 0, -1, -1, -1, i - 1, i + 1, True))
        Next
        FT.Add(New simpleTreeNode(cnt - 1, pts(cnt - 1), 0, -1, -1, -1, cnt - 2, -1, True))


        Return FT
    End Function

    Private Sub collapse(B As Integer, C As Integer, E As Integer, E_xy As geoPoint, displacement As Double, ByRef FT As List(Of simpleTreeNode))
        ' adding a new node to the family tree
        FT.Add(New simpleTreeNode(E, E_xy, displacement, -1, B, C, FT(B).LS, FT(C).RS, True))

        ' updating node B
        FT(FT(B).LS).RS = E
        FT(FT(C).RS).LS = E
        ' B.LS and C.RS are read above to rewire the outer neighbours, so they may only be cleared
        ' after that. Afterwards LS and RS on a retired node point to its sibling: B.LS = -1 marks
        ' a left child and C.RS = -1 marks a right child. A() and D() rely on this.
        FT(B).LS = -1
        FT(B).RS = C
        FT(B).parent = E
        FT(B).current = False

        ' updating node C
        FT(C).LS = B
        FT(C).RS = -1
        FT(C).parent = E
        FT(C).current = False
    End Sub

    Private Sub addToPriorityQueue(A As Integer,
                                   B As Integer,
                                   C As Integer,
                                   D As Integer,
                                   FT As List(Of simpleTreeNode),
                                   ByRef PQ As sortedQueue(Of collapseInfo),
                                   pFunc As placementFunction,
                                   dFunc As displacementFunction)

        Dim qp As geoPoint
        Dim [error] As Double

        ' A quadruple reaching past either end is never queued, so the first and last points are
        ' never B or C and are never merged.
        If (A = -1) OrElse (B = -1) OrElse (C = -1) OrElse (D = -1) Then Exit Sub

        qp = pFunc(FT(A).realXY, FT(B).realXY, FT(C).realXY, FT(D).realXY)
        If Double.IsNaN(qp.X) Then Exit Sub

        [error] = dFunc(FT(A).realXY, FT(B).realXY, FT(C).realXY, FT(D).realXY, qp)

        ' adding an intended change to the priority queue

        PQ.Add(New collapseInfo(A, B, C, D, qp, [error]))
    End Sub

    Private Function initPriorityQueue(FT As List(Of simpleTreeNode),
                                       p_func As placementFunction,
                                       d_func As displacementFunction)
        ' considers each possible place to collapse a node in my tree or the list implementation
        ' of a tree and initializes a priority queue with all possibilities
        Dim PQ As New sortedQueue(Of collapseInfo)

        ' This queues every run of four consecutive points. For example, 5 points give 2 entries:
        ' (0,1,2,3) and (1,2,3,4).
        For i As Integer = 0 To FT.Count - 4 Step 1
            addToPriorityQueue(i, i + 1, i + 2, i + 3, FT, PQ, p_func, d_func)
        Next

        Return PQ
    End Function

#End Region

    ''' <summary>
    ''' This repeatedly merges the queued pair with the smallest ranking and re-queues every
    ''' quadruple that contains the new node.
    ''' </summary>
    Private Function growTree(pts As IEnumerable(Of geoPoint),
                              p_func As placementFunction,
                              d_func As displacementFunction) As List(Of simpleTreeNode)

        Dim FT As List(Of simpleTreeNode)
        Dim PQ As sortedQueue(Of collapseInfo)
        Dim E As Integer

        FT = initFamilyTree(pts)
        PQ = initPriorityQueue(FT, p_func, d_func)

        ' The first merged node gets ID pts.Count, which is its index once it is added to FT.
        E = pts.Count - 1
        Dim max_err As Double = 0
        While PQ.Count > 0
            Dim ci As collapseInfo
            ci = PQ.Pop
            ' Entries are never removed when they go stale. An entry is used only if all four
            ' nodes are still current. Current nodes always form one chain, so four current nodes
            ' from one entry are still adjacent.
            If FT(ci.A).current And FT(ci.B).current And FT(ci.C).current And FT(ci.D).current Then

                E += 1
                ' A running maximum keeps d non-decreasing in ID order, so a parent never has a
                ' smaller d than its children. This holds even when a later merge has a smaller
                ' error than an earlier one. simplifiedLineNodeIDs depends on this.
                max_err = Math.Max(max_err, ci.displacementError)

                collapse(ci.B, ci.C, E, ci.xy, max_err, FT)

                ' This guard is needed because FT(FT(ci.A).LS) would index -1. The two calls below
                ' may pass -1 and are dropped inside addToPriorityQueue.
                If FT(ci.A).LS > -1 Then
                    addToPriorityQueue(FT(FT(ci.A).LS).LS, FT(ci.A).LS, ci.A, E, FT, PQ, p_func, d_func)
                End If

                addToPriorityQueue(FT(ci.A).LS, ci.A, E, ci.D, FT, PQ, p_func, d_func)
                addToPriorityQueue(ci.A, E, ci.D, FT(ci.D).RS, FT, PQ, p_func, d_func)

                If FT(ci.D).RS > -1 Then
                    addToPriorityQueue(E, ci.D, FT(ci.D).RS, FT(FT(ci.D).RS).RS, FT, PQ, p_func, d_func)
                End If
            End If
        End While

        Return FT
    End Function

    Private Sub markNextRight(v As Integer, nextRight As Integer, ByRef FT As List(Of simpleTreeNode))
        ' this function marks inorder next right values for vertices stored in a list implementation of tree

        FT(v).NR = nextRight
        ' A left child's next right is its sibling, and a right child inherits its parent's NR.
        ' Recursion depth equals the tree height, which can approach the point count.
        If FT(v).LC <> -1 Then
            markNextRight(FT(v).LC, FT(v).RC, FT)
            markNextRight(FT(v).RC, nextRight, FT)
        End If

    End Sub

    ''' <summary>
    ''' The default functions are used when none are given. NR is filled in after growth, because it
    ''' depends on the finished tree.
    ''' </summary>
    Public Function SimplificationTree(pts As IEnumerable(Of geoPoint),
                                       Optional p_func As placementFunction = Nothing,
                                       Optional d_func As displacementFunction = Nothing) As List(Of simpleTreeNode)

        ' build a binary tree by linking to chlidren and setting new NRs

        If p_func Is Nothing Then p_func = AddressOf placement_AP_EAmin
        If d_func Is Nothing Then d_func = AddressOf semiDisplacement

        Dim FT As List(Of simpleTreeNode)
        FT = growTree(pts, p_func, d_func)

        ' Node 0 is never merged, so walking RS from it visits every top-level node. The walk
        ' stops at the last point, whose NR is set to -1, and that ends the loop in
        ' simplifiedLineNodeIDs.
        Dim r As Integer = 0
        While FT(r).RS <> -1
            Dim r2 As Integer = r
            r = FT(r).RS
            FT(r2).NR = r
            Dim RS_r As Integer = FT(r).RS
            markNextRight(r, RS_r, FT)
        End While

        Return FT
    End Function

#End Region

#Region "Tree (Line) Simplification"
    ''' <summary>
    ''' A node is a leaf if LC is -1, and leaves have d = 0. For merged nodes, d is the largest
    ''' displacement so far. Growth and angles use realXY.
    ''' </summary>
    <Serializable>
    Friend Class simpleTreeNode
        Public ID As Integer
        Public realXY As geoPoint
        Public d As Double
        Public parent As Integer
        Public LC As Integer
        Public RC As Integer
        Public LS As Integer
        Public RS As Integer
        Public NR As Integer
        Public current As Boolean

        Public shadowXY As geoPoint
        Public useShadow As Boolean = False
        Public Sub New(ptID As Integer, _
                       pt As geoPoint, _
                       displacement As Double, _
                       parentID As Integer,
                       leftChild As Integer,
                       rightChild As Integer,
                       leftSibling As Integer,
                       rightSibling As Integer,
                       isCurrent As Boolean)

            ID = ptID
            realXY = pt
            d = displacement
            parent = parentID
            LC = leftChild
            RC = rightChild
            LS = leftSibling
            RS = rightSibling
            current = isCurrent

        End Sub

        Public Overrides Function ToString() As String
            Return ID & " (" & d & ")"
        End Function

        ''' <summary>
        ''' Only this property switches to shadowXY, so SimplifiedLine follows useShadow while tree
        ''' building and vertexAngles do not.
        ''' </summary>
        Public Property XY As geoPoint
            Get
                If useShadow Then
                    Return shadowXY
                Else
                    Return realXY
                End If
            End Get
            Set(value As geoPoint)
                If useShadow Then
                    shadowXY = value
                Else
                    realXY = value
                End If

            End Set
        End Property

    End Class

    ''' <summary>
    ''' Entries are ordered by displacementError only, so ties carry no order.
    ''' </summary>
    Friend Class collapseInfo : Implements IComparable(Of collapseInfo), IComparable
        Public displacementError As Double
        Public A As Integer
        Public B As Integer
        Public C As Integer
        Public D As Integer
        Public xy As geoPoint
        Public Sub New(AID As Integer, BID As Integer, CID As Integer, DID As Integer, newXY As geoPoint, dispErr As Double)
            A = AID
            B = BID
            C = CID
            D = DID
            xy = newXY
            displacementError = dispErr
        End Sub


        Public Function CompareTo(other As collapseInfo) As Integer Implements IComparable(Of collapseInfo).CompareTo
            Return displacementError.CompareTo(other.displacementError)
        End Function
        Public Function CompareTo(obj As Object) As Integer Implements System.IComparable.CompareTo
            Dim co As collapseInfo
            co = TryCast(obj, collapseInfo)
            Return CompareTo(co)
        End Function

        Public Overrides Function ToString() As String
            Return displacementError.ToString
        End Function
    End Class

    ''' <summary>Returns the id numbers of all nodes in coordinate order and that are ML at 
    ''' maxDisplacement and have at most minPts vertices in the coordinate list.</summary>
    ''' <param name="ST">The List(Of simpleTreeNode) object representing the tree.</param>
    ''' <param name="maxDisplacement">The maximum allowed displacement. This is the
    '''  maximum allowed Hausdorff distance between the original and simplified
    '''  lines.  This parameter is optional.</param>
    ''' <param name="minPts">The minimum number of points. This parameter is optional.</param>
    ''' <returns>A list of ID numbers (integers) that correspond to all nodes in
    ''' finest resolution with displacement of at most maxDisplacement and at most
    ''' minPts. The order is from left to right</returns>
    Public Function simplifiedLineNodeIDs(ST As List(Of simpleTreeNode), _
                                          Optional maxDisplacement As Double = -1, _
                                          Optional minPts As Integer = -1) As List(Of Integer)


        Dim vertices As New List(Of Integer)
        Dim curNode As Integer = 0
        Dim i As Integer = 0
        Dim maxLeafID As Integer


        If maxDisplacement < 0 Then
            maxDisplacement = Double.PositiveInfinity
        End If

        ' Leaves take IDs 0 to n-1 and merges follow, so i stops at n, the leaf count.
        While (i < ST.Count) AndAlso (ST(i).LC = -1)
            i = i + 1
        End While

        maxLeafID = ST.Count
        If minPts >= 0 Then
            ' Each merge removes one point, so allowing IDs up to 2n-1-minPts leaves minPts
            ' points. For example, n = 10 and minPts = 4 give maxLeafID = 15: the six merges 10 to
            ' 15 leave 4 points.
            maxLeafID = 2 * i - 1 - minPts
        End If


        ' display mutual left lobes
        Do While curNode >= 0

            ' The first node taken on each branch is the coarsest one within both limits. NR then
            ' skips past its whole subtree.
            If ST(curNode).d <= maxDisplacement _
            AndAlso ST(curNode).ID <= maxLeafID Then
                vertices.Add(curNode)
                curNode = ST(curNode).NR
            Else
                curNode = ST(curNode).LC
            End If

        Loop

        Return vertices

    End Function

    ''' <summary>
    ''' For a merged node E, this returns the node left of E when E was formed, or -1 if E is a
    ''' leaf.
    ''' </summary>
    Public Function A(ST As List(Of simpleTreeNode), E As Integer) As Integer
        If ST(E).LC = -1 Then
            ' there is no right lobe
            Return -1
        Else

            Dim u As Integer
            Dim v As Integer

            u = E
            ' This climbs while u is a left child. It always stops at a node with an LS, because
            ' node 0 is a leaf and is never an ancestor.
            Do While ST(u).LS = -1
                'make u the left most right sibling ancestor
                u = ST(u).parent
            Loop
            v = ST(u).LS

            ' traverse v down left lobes
            Do While v > E
                ' Descent stops at the first node no newer than E, so it was present when E was
                ' formed.
                v = ST(v).RC
            Loop

            Return v
        End If
    End Function

    ''' <summary>
    ''' For a merged node E, this returns the node right of E when E was formed, or -1 if E is a
    ''' leaf.
    ''' </summary>
    Public Function D(ST As List(Of simpleTreeNode), E As Integer) As Integer
        If ST(E).LC = -1 Then
            ' there is no right lobe
            Return -1
        Else

            Dim u As Integer
            Dim v As Integer

            u = E
            ' This is the mirror of A: it climbs while u is a right child. The last point is a
            ' leaf, so the climb always stops at a node with an RS.
            Do While ST(u).RS = -1
                'make u the right most left sibling ancestor
                u = ST(u).parent
            Loop
            v = ST(u).RS

            ' traverse v down right lobes
            Do While v > E
                v = ST(v).LC
            Loop

            Return v
        End If
    End Function

    Public Function SimplifiedLine(ST As List(Of simpleTreeNode), _
                                   Optional maxDisplacement As Double = -1, _
                                   Optional minPts As Integer = -1) As List(Of geoPoint)

        Dim nodeIDs As List(Of Integer)

        nodeIDs = simplifiedLineNodeIDs(ST, maxDisplacement, minPts)

        Return SimplifiedLine(ST, nodeIDs)
    End Function

    Public Function SimplifiedLine(ST As List(Of simpleTreeNode), _
                                   nodeIDs As IEnumerable(Of Integer)) As List(Of geoPoint)


        Dim vertices As New List(Of geoPoint)

        ' display mutual left lobes
        For Each id As Integer In nodeIDs
            vertices.Add(ST(id).XY)
        Next

        Return vertices
    End Function
#End Region

#Region "Tree Iterator Services"

    ''' <summary>
    ''' This replaces one node by its two children and returns a new list. A leaf returns curNodeIDs
    ''' unchanged.
    ''' </summary>
    Public Function expandNode(ST As List(Of simpleTreeNode), _
                               curNodeIDs As IEnumerable(Of Integer), _
                               ByRef expandPos As Integer, _
                               Optional extendToNeighbors As Boolean = False) _
                               As List(Of Integer)

        'assuming that currentNode is not a leaf, splice in the next right sibling.


        If ST(curNodeIDs(expandPos)).LC = -1 Then
            ' node is already expanded to finest resolution
            Return curNodeIDs
        End If

        ' A neighbour with a larger ID blocks the plain split below, so neighbours are expanded
        ' first, recursively. Leaves have the smallest IDs, so the line ends never block, and the
        ' recursion ends.
        If extendToNeighbors Then
            ' this constitutes a special case.
            ' expand everything until neighbors are larger
            Do While curNodeIDs(expandPos - 1) > curNodeIDs(expandPos)
                Dim leftPos As Integer = expandPos - 1
                curNodeIDs = expandNode(ST, curNodeIDs, leftPos, True)
                ' The left expansion inserts one entry before this node, so this node has moved
                ' one place right.
                expandPos = leftPos + 1
            Loop
            Do While curNodeIDs(expandPos + 1) > curNodeIDs(expandPos)
                ' expandPos + 1 is passed as an expression, so the ByRef update goes to a
                ' temporary. The insertion lies to the right, so expandPos still points at this
                ' node.
                curNodeIDs = expandNode(ST, curNodeIDs, expandPos + 1, True)
            Loop

            Return expandNode(ST, curNodeIDs, expandPos, False)
        End If

        ' A split is allowed only when both neighbours have smaller IDs, that is, when both were
        ' formed before this node.
        If expandPos < 1 Then
            Return curNodeIDs
        ElseIf expandPos >= curNodeIDs.Count - 1 Then
            Return curNodeIDs
        ElseIf curNodeIDs(expandPos - 1) > curNodeIDs(expandPos) Then
            ' the other side is larger, can't expand.
            Return curNodeIDs
        ElseIf curNodeIDs(expandPos + 1) > curNodeIDs(expandPos) Then
            ' the other side is larger, can't expand.
            Return curNodeIDs
        Else
            Dim leftNodeID As Integer
            Dim rightNodeID As Integer
            ' simplest expansion.
            leftNodeID = ST(curNodeIDs(expandPos)).LC
            rightNodeID = ST(curNodeIDs(expandPos)).RC

            Dim returnList As List(Of Integer) = curNodeIDs.ToList
            returnList.RemoveAt(expandPos)
            returnList.InsertRange(expandPos, New Integer() {leftNodeID, rightNodeID})
            ' On return, expandPos points at the right child.
            expandPos = expandPos + 1
            Return returnList
        End If


    End Function

    ''' <summary>
    ''' Only two adjacent siblings can be merged, and only when the result is a state that occurred
    ''' while the tree was grown.
    ''' </summary>
    Public Function isCollapsible(ST As List(Of simpleTreeNode),
                                  curNodeIDs As IEnumerable(Of Integer),
                                  collapsePos As Integer) As Boolean


        ' collapsing only works on a coherent line segment.
        ' you cannot collapse a single point, only a line segment
        ' so you need to collapse the point immediately right of the cursor.
        ' a point can only be collapsed if it's parent node is now a node
        ' on the simplified line.

        If collapsePos = 0 Then
            Return False  ' very first point cannot collapse

        ElseIf collapsePos = curNodeIDs.Count - 2 Then
            ' This also keeps the read at collapsePos + 2 below within range.
            Return False  ' very last point cannot collapse

        ElseIf ST(curNodeIDs(collapsePos)).parent <> ST(curNodeIDs(collapsePos + 1)).parent Then
            Return False   ' sibling nodes do not share a commone parent. are further apart than rappresented by procedure

        Else

            Dim collapsedNodeID As Integer
            Dim curNodePID As Integer    ' must use this before updating
            Dim leftPID As Integer
            Dim rightPID As Integer

            collapsedNodeID = curNodeIDs(collapsePos)
            curNodePID = ST(collapsedNodeID).parent

            leftPID = ST(curNodeIDs(collapsePos - 1)).parent
            rightPID = ST(curNodeIDs(collapsePos + 2)).parent

            ' A node is current from its own creation until its parent's. A neighbour whose parent
            ' has a smaller ID had therefore already been merged away when this pair's parent
            ' formed. A top-level neighbour has parent -1, so a pair next to either end point is
            ' never collapsible.
            If leftPID < curNodePID Then
                ' the parent of the current node will be collapsed,
                ' collapsing the neighbor will haven't effect
                Return False
            ElseIf rightPID < curNodePID Then
                ' the parent of the current node will be collapsed,
                ' collapsing the neighbor will haven't effect
                Return False
            Else
                Return True
            End If

        End If
    End Function

    Public Function collapseSegment(ST As List(Of simpleTreeNode), _
                                    curNodeIDs As IEnumerable(Of Integer), _
                                    collapsePos As Integer) As List(Of Integer)

        ' collapsing only works on a coherent line segment.
        ' you cannot collapse a single point, only a line segment
        ' so you need to collapse the point immediately right of the cursor.
        ' a point can only be collapsed if it's parent node is now a node
        ' on the simplified line.

        ' find the current node PID, the left node PID and the right node PID.
        ' if leftPID or rightPID is smaller than the current node PID, then
        ' then the parent of currentNode will be merged and left or right neighbors
        ' can be ignored

        'perform test, find current PID and left and right neighbors, expand pos is at current node.
        Dim retVal As List(Of Integer) = curNodeIDs.ToList

        If isCollapsible(ST, curNodeIDs, collapsePos) Then
            ' if the neighbors of the PID are included with PID, they can be ignored
            Dim collapsedNodeID As Integer
            Dim curNodePID As Integer    ' must use this before updating

            collapsedNodeID = curNodeIDs(collapsePos)
            curNodePID = ST(collapsedNodeID).parent

            ' The later index is removed first so that collapsePos still refers to the left
            ' sibling.
            retVal.RemoveAt(collapsePos + 1) ' remove both siblings
            retVal.RemoveAt(collapsePos)
            retVal.Insert(collapsePos, curNodePID)

        End If

        Return retVal
    End Function

    Private Function vertexAngles(ST As List(Of simpleTreeNode),
                                  curNodeIDs As IEnumerable(Of Integer)) As List(Of Double)
        ' this function returns a list of all interior angles to the simplified line
        ' defined by ST and curNodeIDs. The interior angles are always positive and range
        ' between 0 and PI. In this variation, the interior angle is measured on the two
        ' lines that make the vertex. While this is not the internal angle of the visible
        ' vertex, it is a simpler angle to compute and gives rise to a smaller interior
        ' angle between adjacent verticies.


        Dim returnList As New List(Of Double)
        Dim tmpAngle As Double

        ' Assigning π to the end points means they never fall below a smoothing threshold.
        returnList.Add(Math.PI) ' can't smooth the end points, so rather than Double.nan
        For k As Integer = 1 To curNodeIDs.Count - 2
            ' first, test to see if the two line segments at the vertex are well outside th threshold
            Dim vertexPt As geoPoint = ST(curNodeIDs(k)).realXY
            Dim previousPt As geoPoint = ST(curNodeIDs(k - 1)).realXY
            Dim nextPt As geoPoint = ST(curNodeIDs(k + 1)).realXY
            tmpAngle = BKGeom.angle(vertexPt.X, vertexPt.Y,
                                    previousPt.X, previousPt.Y,
                                    nextPt.X, nextPt.Y, False, False)

            If tmpAngle < 0 Then
                ' counter clockwise (interior) angles are returned as negative values
                tmpAngle = -1 * tmpAngle
            End If

            ' A NaN or infinite angle becomes 0, which makes that vertex a smoothing candidate.
            If Double.IsNaN(tmpAngle) Or Double.IsInfinity(tmpAngle) Then
                ' should not happen, but if it does, treat it as a zero angle.
                tmpAngle = 0
            End If

            Do While tmpAngle > 2 * Math.PI
                tmpAngle = tmpAngle - 2 * Math.PI
            Loop

            ' This folds the angle into 0 to π. For example, 5π/3 becomes π/3.
            If tmpAngle > Math.PI Then
                tmpAngle = 2 * Math.PI - tmpAngle
            End If
            returnList.Add(tmpAngle)
        Next
        returnList.Add(Math.PI) ' can't smooth the end points, so rather than Double.nan

        Return returnList
    End Function

    Private Function distanceToPeak(curNodeIDs As IEnumerable(Of Integer), _
                                    nodePosition As Integer, _
                                    direction As Integer) As Integer
        ' assumes that direction is either -1 or +1 and represents if the node at 
        ' nodePosition is increasing in coordinate order or not.
        ' if the current node is not a peak (-1 < nodePostion < Max) and also acending 
        ' then return the distance to the peak. Otherwise, return zero.

        Dim i As Integer = 0

        ' This counts steps while the next ID in the given direction is larger, and it stops at
        ' either end. For example, with IDs {0, 12, 15, 11, 9}, starting at position 1 with
        ' direction +1 gives 1.
        Do While nodePosition > 0 AndAlso
                 nodePosition < curNodeIDs.Count - 1 AndAlso
                 curNodeIDs(nodePosition) < curNodeIDs(nodePosition + direction)

            i = i + 1
            nodePosition = nodePosition + direction
        Loop

        Return i
    End Function

    Public Function eliminateSharpAngles(ST As List(Of simpleTreeNode), _
                                         curNodeIDs As IEnumerable(Of Integer), _
                                         Optional minDegrees As Double = 20, _
                                         Optional maxAddedVertices As Integer = 5, _
                                         Optional allowSmaller As Boolean = True) _
                                         As List(Of Integer)

        'this function takes the curNodeIDs and produces a smooth verseion of it by looking at the angles
        ' of the resulting Simplified curve. The algorithm might be better understood in an application
        ' The concept related to the smooth point inserters seen in 2d graph drawing applications. 
        ' like Photoshop, CAD or Inkscape.  Implementations might include algorithms like Chaikin,
        ' B-Spline, Catmul-Rom, Hermite or Bezier. The difference here is minor vertex shortening and 
        ' edge smoothing is achieved by inserting verticies in the tree hierarchy until all angles
        ' are at least the value of minDegrees or until no expansion adds at most
        ' maxAddedVertices vertices.

        ' the algorithm is quite simple.  First identify all verticies with angles less than minDegrees 
        ' and place them in a list. Then identify the two child nodes of the smoothed vertex.
        ' Then try to expand the two nodes until the maxAddedVertices is reached or an addidtional expanded node
        ' is off to the side of the line. Off to the side means that addition of the expanded node coordinate
        ' creates a U shaped hump in the simplified line joining the parent of the expanded node at the two 
        ' sides. Expand the code to each vertext in original positoin and also two vertices to either side
        ' and the new max angle is greater than the minimum angle on any of the vertices examined.  
        ' If it is, update the simplified line node list and continue searching for all verticies that need to be smoothed.

        Dim threshold As Double
        Dim anglelist As List(Of Double)
        Dim smoothCandidates As List(Of Integer)

        ' compute the angle threshold
        threshold = minDegrees * Math.PI / 180

        ' compute the candidate list
        anglelist = vertexAngles(ST, curNodeIDs)

        ' Candidates are positions in curNodeIDs, and the two ends are excluded.
        smoothCandidates = New List(Of Integer)
        For i As Integer = 1 To anglelist.Count - 2
            If anglelist(i) < threshold Then
                smoothCandidates.Add(i)
            End If
        Next

        Dim candidatePosition As Integer
        Dim nodeX As Integer
        Dim originalAngle As Double
        Dim bestAngle As Double
        Dim bestReplacementNodeIDs As List(Of Integer)
        Dim leftPeakDistance As Integer, rightPeakDistance As Integer
        Dim numAdded As Integer, bestReplaced As Integer

        ' for each candidate
        Do While smoothCandidates.Count > 0
            candidatePosition = TalneTro.Data.Numbers.GenRandomInt(0, smoothCandidates.Count - 1)
            ' Taking the rightmost candidate first means later insertions shift only positions to
            ' its right. Smaller positions outside the replaced run still index the same vertices.
            candidatePosition = smoothCandidates.Count - 1
            nodeX = smoothCandidates(candidatePosition)
            smoothCandidates.RemoveAt(candidatePosition)
            ' This is recomputed on the current list, because an earlier smoothing may already
            ' have changed this vertex.
            originalAngle = vertexAngles(ST, curNodeIDs.ToList.GetRange(nodeX - 1, 3))(1)
            If originalAngle < threshold Then
                ' expand inward, maintaining the old node X

                ' search for better angle. smaller angle, smaller the improvement
                bestAngle = 0
                ' Because bestAngle starts at 0, an option whose smallest angle is 0 is never
                ' chosen.
                bestReplacementNodeIDs = Nothing
                For j As Integer = -1 To 1
                    Dim k As Integer
                    ' the replaced vertex and the nodes on either side of it
                    k = nodeX + j
                    If (k > 0) And (k < curNodeIDs.Count - 1) Then
                        ' colapse line sepearately on both sides of current line
                        Dim i As Integer = k
                        Dim newCurNodeIDs As List(Of Integer) = expandNode(ST, curNodeIDs, i, True)
                        Dim numNewVertices As Integer
                        ' determine if new shape uses an acceptable number of vertices
                        numNewVertices = newCurNodeIDs.Count - curNodeIDs.Count

                        ' An expansion that added nothing, because of a leaf or a blocking
                        ' neighbour, is skipped. So is one that adds more than maxAddedVertices.
                        If (numNewVertices > 0) And (numNewVertices <= maxAddedVertices) Then

                            Dim replacementNodes As List(Of Integer)
                            Dim replacementLastPos As Integer, replacementFirstPos As Integer
                            Dim replacementCount As Integer
                            Dim leftDistance As Integer, rightDistance As Integer

                            leftDistance = distanceToPeak(curNodeIDs, k, -1)
                            rightDistance = distanceToPeak(curNodeIDs, k, +1)

                            ' The window covers the run up to the ID peaks on both sides, the new
                            ' vertices, and one vertex beyond each end. For example, k = 5,
                            ' leftDistance = 1, rightDistance = 0 and two new vertices give first
                            ' = 3, count = 6 and last = 8.
                            replacementFirstPos = k - leftDistance - 1
                            replacementCount = rightDistance + leftDistance + numNewVertices + 3
                            replacementLastPos = replacementFirstPos + replacementCount - 1

                            ' the code below is weird when either end of the simplified line is concerned
                            ' because the internal anglw has already been computed for all interior verticies
                            ' but not for either end.  So the computation engine doesn't know if the end point
                            ' of the original or smoothed lines affect the vertex angle.
                            ' it assumes they do, and includes those vertices in the measurement.
                            ' but when the expanded list does not include one of the neighbors, the angle
                            ' measurement is slightly off.

                            If replacementFirstPos = nodeX Then
                                ' The window is widened so that nodeX is interior and its angle is
                                ' measured instead of the fixed π given to window ends.
                                replacementFirstPos -= 1
                                replacementCount += 1
                            Else
                                If replacementLastPos = nodeX Then
                                    replacementCount += 1
                                    replacementLastPos += 1
                                End If


                            End If

                            ' An option whose window does not fit the expanded list is not scored.
                            If Not ((replacementFirstPos < 0 Or replacementLastPos >= newCurNodeIDs.Count)) Then
                                ' don't let nodes in this list have angles of less than pi
                                replacementNodes = newCurNodeIDs.GetRange(replacementFirstPos, replacementCount)
                                Dim anglecomp As List(Of Double)
                                anglecomp = vertexAngles(ST, replacementNodes)
                                ' This drops the two end values, which are always π.
                                anglecomp = anglecomp.GetRange(1, anglecomp.Count - 2)
                                Dim newAngle As Double
                                newAngle = anglecomp.Min
                                If newAngle > bestAngle Then
                                    bestAngle = newAngle
                                    bestReplacementNodeIDs = newCurNodeIDs
                                    bestReplaced = k
                                    leftPeakDistance = leftDistance
                                    rightPeakDistance = rightDistance
                                    numAdded = numNewVertices
                                End If
                            End If
                        End If
                    End If

                Next

                If Not (bestReplacementNodeIDs Is Nothing) Then
                    ' When allowSmaller is True, the best option is taken even if its smallest
                    ' angle is below the original.
                    If allowSmaller OrElse bestAngle > originalAngle Then
                        curNodeIDs = bestReplacementNodeIDs

                        ' remove from smoothCandidates all verts replaced
                        For k As Integer = candidatePosition + rightPeakDistance To candidatePosition - leftPeakDistance Step -1
                            If (k >= 0) And (k < smoothCandidates.Count) Then
                                If smoothCandidates(k) >= bestReplaced - leftPeakDistance And
                                    smoothCandidates(k) <= bestReplaced + rightPeakDistance + numAdded Then

                                    smoothCandidates.RemoveAt(k)
                                End If
                            End If

                        Next

                    End If
                End If

            End If
        Loop


        Return curNodeIDs
    End Function


    ''' <summary>
    ''' A placement returns the merged point for B and C given A to D. A NaN X means the merge is
    ''' not queued.
    ''' </summary>
    Public Delegate Function placementFunction(A As geoPoint, B As geoPoint, C As geoPoint, D As geoPoint) As geoPoint
    Public Delegate Function displacementFunction(A As geoPoint, B As geoPoint, C As geoPoint, D As geoPoint, E As geoPoint) As Double

#End Region


End Module
