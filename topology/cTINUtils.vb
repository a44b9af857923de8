Option Explicit On
Option Strict On

Imports DotSpatial.Projections
Imports System.Drawing
Imports System.Drawing.Drawing2D

Imports VB = Microsoft.VisualBasic
Imports BKU = TalneTro.Data
Imports dn = DotSpatial.Topology
Imports ds = DotSpatial.Data
Imports BK = TalneTro.Spatial
Imports BKD = TalneTro.Data

Imports DotSpatial.Topology
Imports DotSpatial.Data
Imports TalneTro.Spatial
Imports System.Runtime.CompilerServices

Public Module cTINUtils

    ''' <summary> Returns index and distance to edge in CTIN closest edge to G </summary>
    ''' <param name="guessTri"> OPTIONAL: Optimize search by initially looking at first tri. </param>
    Public Function nearestConstrainedEdge(G As geoPoint, T As cConstrainedTIN, Optional guessTri As Integer = -1) As (edgeID As Integer, distance As Double)
        'when CTIN has fewer than 3 nodes, just do a simple search across all edges
        If T.numNodes < 3 Then
            Dim bID As Integer = -1
            Dim bestDist As Double = Double.PositiveInfinity
            For e = 0 To T.numEdges - 1
                If T.edgeConstrained(e) Then
                    Dim d As Double = BKGeom.distanceToSegment(G, T.nodeGeo(T.FromNode(e)), T.nodeGeo(T.ToNode(e)))
                    If d < bestDist Then
                        bestDist = d : bID = e
                    End If
                End If
            Next
            Return (bID, bestDist)
        End If


        'ordered linked list of edges to evaluate for nearness 
        '  if edge is selected for flip-on-swap and is found to be constrainsed, the poly on that side is converted to 3 edges and added to list
        Dim ll As New LinkedList(Of (edgeID As Integer, distance As Double, onFromSide As Boolean, isPending As Boolean))

        'fill list starting with edges in enclosed poly
        '  if G is not inside a poly, (may be close when CTINs have just few nodes), use closest node's poly
        Dim containingPoly As Integer = T.TriangleContainingPoint(G.X, G.Y, 0.00000001, guessTri)
        If containingPoly = -1 Then
            Dim node As Integer = T.nearestNodeID(G.X, G.Y)
            ' Poly -1 is outside the hull. Max therefore takes a real triangle touching the
            ' nearest node whenever one exists, and gives -1 only when the node touches none.
            containingPoly = T.nodePolyIDs(node).Max
            If containingPoly = -1 Then Return (-1, Double.PositiveInfinity)
        End If

        'get closest edge in containing poly
        Dim pEdge() As Integer = T.polyEdgeIDs(containingPoly).ToArray
        Dim pNode() As Integer = T.polyNodeIDs(containingPoly).ToArray

        For e = 0 To 2
            Dim d As Double = BKGeom.distanceToSegment(G, T.nodeGeo(T.FromNode(pEdge(e))), T.nodeGeo(T.ToNode(pEdge(e))))
            ' The third item is True when the edge runs in the triangle's own node order. The loop
            ' treats the far side of such an edge as lPoly.
            ll.AddLast((pEdge(e), d, T.FromNode(pEdge(e)) = pNode(e), True))
        Next

        Dim bestE As (edgeID As Integer, distance As Double) = (-1, Double.PositiveInfinity)
        Dim ec As Integer = 3
        Dim llN As LinkedListNode(Of (edgeID As Integer, distance As Double, onFromSide As Boolean, isPending As Boolean))
        llN = ll.First
        ' ec counts the entries still pending. The list is a ring of edges around G, read in
        ' circular order, until no entry is pending.
        Do While ec > 0
            Dim pq As (edgeID As Integer, distance As Double, onFromSide As Boolean, isPending As Boolean) = llN.Value
            If pq.isPending Then
                Dim d As Double = pq.distance
                If T.edgeConstrained(pq.edgeID) Then
                    llN.Value = (pq.edgeID, pq.distance, pq.onFromSide, False)
                    ec -= 1
                    If d < bestE.distance Then
                        bestE = (pq.edgeID, d)
                    End If
                Else
                    ' An unconstrained edge closer than the best constrained edge so far is
                    ' opened. It leaves the ring and the edges of the triangle behind it take its
                    ' place. An edge no closer than the best is closed without opening it.
                    If d < bestE.distance Then
                        Dim oThreshPoly As Integer
                        ' onFromSide True means the unexplored side of the edge is lPoly, and
                        ' False means rPoly. New edges get the flag by the same rule further down.
                        If pq.onFromSide Then oThreshPoly = T.lPoly(pq.edgeID) Else oThreshPoly = T.rPoly(pq.edgeID)
                        ' -1 is the area outside the hull. An edge facing it has nothing behind it
                        ' to open, so it is simply closed.
                        If oThreshPoly = -1 Then
                            llN.Value = (pq.edgeID, pq.distance, pq.onFromSide, False)
                            ec -= 1
                        Else
                            Dim ef As List(Of Integer) = T.polyEdgeIDs(oThreshPoly)
                            ' Drop the opened edge. Remove does nothing for an ID not in the list.
                            ef.Remove(pq.edgeID)

                            Dim fromLL As LinkedListNode(Of (edgeID As Integer, distance As Double, onFromSide As Boolean, isPending As Boolean))
                            ' The ring wraps, so the head's predecessor is the tail and the tail's
                            ' successor is the head.
                            If llN.Previous Is Nothing Then fromLL = ll.Last Else fromLL = llN.Previous
                            Dim toLL As LinkedListNode(Of (edgeID As Integer, distance As Double, onFromSide As Boolean, isPending As Boolean))
                            If llN.Next Is Nothing Then toLL = ll.First Else toLL = llN.Next

                            Dim cn As Integer
                            ' cn is the ring node where insertion starts. Each inserted edge must
                            ' begin at cn, so the new edges join the ring in order after fromLL.
                            If pq.onFromSide Then cn = T.FromNode(pq.edgeID) Else cn = T.ToNode(pq.edgeID)

                            ' A ring neighbour that is an edge of the new triangle, as when the ring
                            ' wraps around a node, is now inside the ring: it leaves both ef and the
                            ' ring, a pending constrained one counting first. Sharing fromLL's edge,
                            ' the chain starts at that edge's far node.
                            For Each nb In {fromLL, toLL}
                                If ef.Remove(nb.Value.edgeID) Then
                                    If nb.Value.isPending Then
                                        ec -= 1
                                        If T.edgeConstrained(nb.Value.edgeID) AndAlso nb.Value.distance < bestE.distance Then bestE = (nb.Value.edgeID, nb.Value.distance)
                                    End If
                                    If nb Is fromLL Then
                                        cn = T.otherNode(cn, nb.Value.edgeID)
                                        If fromLL.Previous Is Nothing Then fromLL = ll.Last Else fromLL = fromLL.Previous
                                    End If
                                    ll.Remove(nb)
                                End If
                            Next

                            Dim eq As Queue(Of Integer) = New Queue(Of Integer)(ef)
                            Do While eq.Count > 0
                                Dim qEdge As Integer = eq.Dequeue
                                Dim onFromSide As Boolean
                                ' The opened triangle is now inside the ring. If it is this edge's
                                ' rPoly, the edge's open side is lPoly, matching how the flag is
                                ' read above.
                                If T.rPoly(qEdge) = oThreshPoly Then onFromSide = True Else onFromSide = False
                                If (onFromSide And T.FromNode(qEdge) = cn) Or (Not onFromSide And T.ToNode(qEdge) = cn) Then
                                    Dim td As Double = BKGeom.distanceToSegment(G, T.nodeGeo(T.FromNode(qEdge)), T.nodeGeo(T.ToNode(qEdge)))
                                    ' fromLL advances with each insert, so after the loop it
                                    ' points at the last new edge.
                                    fromLL = ll.AddAfter(fromLL, (qEdge, td, onFromSide, True))
                                    If onFromSide Then cn = T.ToNode(qEdge) Else cn = T.FromNode(qEdge)
                                Else
                                    ' An edge that does not touch cn yet is queued again until the
                                    ' chain reaches it.
                                    eq.Enqueue(qEdge)
                                End If
                            Loop

                            'replace pending llNode with new peeps
                            ll.Remove(llN)
                            ' Continue from the last inserted edge. The step below moves past it,
                            ' and the new edges are reached again when the walk wraps.
                            llN = fromLL
                            ' One pending entry was removed and ef.Count pending entries were
                            ' added. For example, two new edges give ec += 1.
                            ec += ef.Count - 1
                        End If
                    Else
                        llN.Value = (pq.edgeID, pq.distance, pq.onFromSide, False)
                        ec -= 1
                    End If
                End If
            End If
            ' Reaching the tail's edge ID wraps the walk back to the head.
            If llN.Value.edgeID = ll.Last.Value.edgeID Then
                llN = ll.First
            Else
                llN = llN.Next
            End If

            If ec = 0 Then Exit Do
        Loop

        ' This is (-1, +Infinity) when every ring edge was closed before a constrained edge was
        ' reached.
        Return bestE
    End Function

    ''' <returns> cTriangularNetwork from a FeatureSet of polygons and/or polylines </returns>
    <Extension()>
    Public Function adaptiveTIN(lineOrPolyFS As ds.FeatureSet, Optional progTrack As TalneTro.Feedback.ProgressTracker = Nothing,
                                Optional progressDisplayInterval As Integer = 100) As cTriangularNetwork
        If Not progTrack Is Nothing Then progTrack.initializeTask("creating adaptive TIN...") : progTrack.displayInterval = progressDisplayInterval
        Dim CTIN As New cConstrainedTIN
        CTIN.AddFeatureSet(lineOrPolyFS, progTrack, progressDisplayInterval)
        If Not progTrack Is Nothing Then progTrack.finishTask("creating adaptive TIN...")
        ' Vertices are updated after every feature has been added and the progress task has been
        ' closed.
        CTIN.updateVertices()
        Return CTIN
    End Function

    <Extension()>
    Public Function checkTopology(TIN As cTriangularNetwork, Optional largeAngleFlagThreshold As Double = 179.99) As Exception
        If TIN.numNodes < 3 Then Return Nothing
        Try
            ' Building the node and edge lists of every poly, the -1 outside poly included, makes
            ' any failure there come back through the Catch.
            For p = -1 To TIN.numPolys - 1
                Dim nodeIDs As List(Of Integer) = TIN.polyNodeIDs(p)
                Dim edgeIDs As List(Of Integer) = TIN.polyEdgeIDs(p)
            Next

            'check totally active edge topology
            For e = 0 To TIN.numEdges - 1
                Dim cn As Integer

                'check next links
                cn = TIN.ToNode(e)
                Dim nextF As Integer = TIN.nextForward(e)
                If Not (TIN.FromNode(nextF) = cn Or TIN.ToNode(nextF) = cn) Then
                    Throw New Exception("Edge " & Str(e) & " problem w/ nextForward")
                End If
                cn = TIN.FromNode(e)
                Dim nextR As Integer = TIN.nextBackward(e)
                If Not (TIN.FromNode(nextR) = cn Or TIN.ToNode(nextR) = cn) Then
                    Throw New Exception("Edge " & Str(e) & " problem w/ nextBackward")
                End If
            Next

            'all poly nodes should reciprocate their edges
            For n = 0 To TIN.numNodes - 1
                Dim edges As List(Of Integer) = TIN.nodeEdgeIDs(n)
                Dim nodeE As Integer = TIN.nodeEdge(n)
                ' nodeEdge must have n as one of its endpoints.
                If Not (TIN.FromNode(nodeE) = n Or TIN.ToNode(nodeE) = n) Then
                    Throw New Exception("Edge " & Str(nodeE) & " doesn't reciprocate node " & Str(n))
                End If

                ' Only interior nodes are angle-checked, since a hull node is not enclosed by its
                ' neighbours.
                If Not TIN.nodeOnHull(n) Then
                    Dim ctr As geoPoint = TIN.kernelCenter(n)
                    Dim ef As List(Of Integer) = TIN.surroundingEdges(n, edges)
                    For Each e In ef
                        Dim G1 As geoPoint = TIN.nodeGeo(n)
                        Dim G2 As geoPoint = TIN.nodeGeo(TIN.FromNode(e))
                        Dim G3 As geoPoint = TIN.nodeGeo(TIN.ToNode(e))
                        ' This is the angle at n facing a surrounding edge, in degrees to match
                        ' the threshold. A value near 180 means n lies almost on that edge. The
                        ' default of 179.99 flags only such near-flat triangles.
                        Dim a As Double = BKGeom.angle(G1, G2, G3, True, True)

                        If a > largeAngleFlagThreshold Then
                            Throw New Exception("Angle in TIN greater than " & Str(largeAngleFlagThreshold) & " degrees.")
                        End If
                    Next
                End If
            Next

        Catch ex As Exception
            Return ex
        End Try
        Return Nothing
    End Function

    ''' <summary> Returns indices of nodes w/ constrained or unconstrained state equal to "keepConstrained" param</summary>
    ''' <param name="CTIN"></param>
    ''' <param name="keepConstrained"> True identifies constrained nodes. False flags unconstrained modes</param>
    ''' <param name="fromNodes"> OPTIONAL: Use as node-id IEnumerable in nodes to perform check from (i.e. test just boundary nodes) </param>
    ''' <returns> list of node IDs </returns>
    <Extension()>
    Public Function filterNodesByConstraint(CTIN As cConstrainedTIN, Optional keepConstrained As Boolean = True,
                                           Optional fromNodes As IEnumerable(Of Integer) = Nothing,
                                           Optional progTrack As TalneTro.Feedback.ProgressTracker = Nothing, Optional displayInterval As Integer = 100) As List(Of Integer)

        If Not progTrack Is Nothing Then progTrack.initializeTask("identifying edges with large angles...") : progTrack.displayInterval = displayInterval

        Dim flagNodes As New List(Of Integer)

        If fromNodes Is Nothing Then fromNodes = BKD.Sorting.sequenceVector(CTIN.numNodes)
        With CTIN
            If Not progTrack Is Nothing Then progTrack.setTotal(fromNodes.Count)
            ' Indexing an IEnumerable goes through ElementAtOrDefault, and Count also enumerates.
            ' A lazy sequence is walked again on every lookup, so pass a List or array for large
            ' inputs.
            For n = 0 To fromNodes.Count - 1
                Dim ni As Integer = fromNodes(n)
                If CTIN.nodeConstrained(ni) = keepConstrained Then flagNodes.Add(ni)
                If Not progTrack Is Nothing Then progTrack.setCompleted(n + 1)
            Next
        End With
        If Not progTrack Is Nothing Then progTrack.finishTask("identifying edges with large angles...")
        Return flagNodes
    End Function

    ''' <summary> Returns indices of edges whose opposite angles are above (or below) a threshold </summary>
    ''' <param name="TIN"></param>
    ''' <param name="degreeThreshold"> angle threshold in degrees </param>
    ''' <param name="keepAbove"> True (default) returns locations where angles are above degree threshold. False return values below threshold.</param>
    <Extension()>
    Public Function filterEdgesByAngle(TIN As cTriangularNetwork, Optional degreeThreshold As Double = 100, Optional keepAbove As Boolean = True,
                                           Optional fromEdges As IEnumerable(Of Integer) = Nothing,
                                           Optional progTrack As TalneTro.Feedback.ProgressTracker = Nothing,
                                           Optional displayInterval As Integer = 100) As List(Of Integer)
        If Not progTrack Is Nothing Then progTrack.initializeTask("identifying edges with large angles...") : progTrack.displayInterval = displayInterval

        'angle check interior edges
        Dim largeAngleIdx As New List(Of Integer)
        ' The angle is called with False here and compared in radians, so degrees are converted:
        ' 100 degrees is about 1.745.
        Dim thresholdRange As Double = degreeThreshold * Math.PI / 180

        If fromEdges Is Nothing Then fromEdges = BKD.Sorting.sequenceVector(TIN.numEdges)
        With TIN
            If Not progTrack Is Nothing Then progTrack.setTotal(fromEdges.Count)
            For n = 0 To fromEdges.Count - 1
                Dim e As Integer = fromEdges(n)
                Dim fromN As Integer = .FromNode(e)
                Dim toN As Integer = .ToNode(e)
                Dim leftN As Integer = .leftNode(e)
                Dim rightN As Integer = .rightNode(e)

                'test angles for new edge
                Dim fa As PointF = .nodeAsPointF(fromN)
                Dim ta As PointF = .nodeAsPointF(toN)
                Dim f As geoPoint = .nodeGeo(fromN)
                Dim t As geoPoint = .nodeGeo(toN)

                Dim largeAngle As Boolean = False
                Dim a As Double

                ' -1 means there is no opposite node on that side, at the hull, and that side is
                ' skipped. The left side is tested only when the right side did not already exceed
                ' the threshold.
                If rightN > -1 Then
                    Dim r As PointF = .nodeAsPointF(rightN)
                    ' This is the angle at the opposite node between the edge's endpoints, that
                    ' is, the angle facing edge e.
                    a = BKGeom.angle(r.X, r.Y, fa.X, fa.Y, ta.X, ta.Y, False, True)
                    If a > thresholdRange Then largeAngle = True
                End If
                If largeAngle = False And leftN > -1 Then
                    Dim l As PointF = .nodeAsPointF(.leftNode(e))
                    a = BKGeom.angle(l.X, l.Y, fa.X, fa.Y, ta.X, ta.Y, False, True)
                    If a > thresholdRange Then largeAngle = True
                End If

                ' An angle exactly at the threshold does not count as large. With keepAbove False,
                ' an edge is kept only when no opposite angle exceeds the threshold.
                If largeAngle = keepAbove Then largeAngleIdx.Add(e)

                If Not progTrack Is Nothing Then progTrack.setCompleted(n + 1)
            Next
        End With
        If Not progTrack Is Nothing Then progTrack.finishTask("identifying edges with large angles...")
        Return largeAngleIdx

    End Function

    ''' <summary> Returns indices of triangulation edges on lPoly or rPoly = -1</summary>
    <Extension()>
    Public Function filterEdgesByNullPoly(TIN As cTriangularNetwork, Optional keepNullPolyEdges As Boolean = True,
                                           Optional fromEdges As IEnumerable(Of Integer) = Nothing,
                                           Optional progTrack As TalneTro.Feedback.ProgressTracker = Nothing, Optional displayInterval As Integer = 100) As List(Of Integer)
        If Not progTrack Is Nothing Then progTrack.initializeTask("identifying edges on or off null polygon...") : progTrack.displayInterval = displayInterval

        Dim flagEdges As New List(Of Integer)
        If fromEdges Is Nothing Then fromEdges = BKD.Sorting.sequenceVector(TIN.numEdges)
        With TIN
            If Not progTrack Is Nothing Then progTrack.setTotal(fromEdges.Count)
            For n = 0 To fromEdges.Count - 1
                Dim nullPoly As Boolean = False
                Dim e As Integer = fromEdges(n)
                ' An edge with -1 on either side lies on the hull. Interior edges have triangles
                ' on both sides.
                If .rPoly(e) = -1 Then nullPoly = True
                If .lPoly(e) = -1 Then nullPoly = True

                If nullPoly = keepNullPolyEdges Then flagEdges.Add(e)
                If Not progTrack Is Nothing Then progTrack.setCompleted(n + 1)
            Next
        End With
        If Not progTrack Is Nothing Then progTrack.finishTask("identifying edges on or off null polygon...")
        Return flagEdges
    End Function

    ''' <summary> Returns indices of edges whose constraint state equals keepConstrained.</summary>
    ''' <param name="CTIN"></param>
    ''' <param name="keepConstrained">(default True) Flags egdes that ARE flagged. If false, returns edges that ARE NOT flagged</param>
    ''' <param name="fromEdges"> OPTIONAL: Use as edge-id IEnumerable indicating edges to perform check from (i.e. test within a distance of another edge) </param>
    <Extension()>
    Public Function filterEdgesByConstraint(CTIN As cConstrainedTIN, Optional keepConstrained As Boolean = True,
                                           Optional fromEdges As IEnumerable(Of Integer) = Nothing,
                                           Optional progTrack As TalneTro.Feedback.ProgressTracker = Nothing,
                                           Optional displayInterval As Integer = 100) As List(Of Integer)

        If Not progTrack Is Nothing Then progTrack.initializeTask("identifying (un)constrained edges...") : progTrack.displayInterval = displayInterval

        Dim flagEdges As New List(Of Integer)
        If fromEdges Is Nothing Then
            fromEdges = BKD.Sorting.sequenceVector(CTIN.numEdges)
        End If
        With CTIN
            If Not progTrack Is Nothing Then progTrack.setTotal(fromEdges.Count)
            For n = 0 To fromEdges.Count - 1
                Dim e As Integer = fromEdges(n)
                If .edgeConstrained(e) = keepConstrained Then flagEdges.Add(e)
                If Not progTrack Is Nothing Then progTrack.setCompleted(n + 1)
            Next
        End With
        If Not progTrack Is Nothing Then progTrack.finishTask("identifying (un)constrained edges...")
        Return flagEdges
    End Function

    ''' <summary> Returns edges a specified number of constrained edges</summary>
    ''' <param name="CTIN">Must be CTIN (cotrained TIN)</param>
    ''' <param name="keepConstrained">(default True) True identifies edges that have exactly "numConstrainedNodes" constrained nodes </param>
    ''' <param name="requireBothNodes">(default True) True identifies edges that have exactly "numConstrainedNodes" constrained nodes 
    ''' False: Augments else-portion of the requirement "If requireBothNodes=False & numConstrainedNodes=1, a the number of constrained nodes
    ''' required to flag edge could be 0 (unconstrained edge for which both nodes are. 2 edges with same constrained node or 2 with 
    ''' both nodes constrained</param>
    ''' <param name="fromEdges"></param>
    ''' <param name="progTrack">Feedback object</param>
    ''' <param name="displayInterval">Update of progress interval</param>
    <Extension()>
    Public Function filterEdgesByNodeConstraint(CTIN As cConstrainedTIN, Optional keepConstrained As Boolean = True,
                                           Optional requireBothNodes As Boolean = True,
                                           Optional fromEdges As IEnumerable(Of Integer) = Nothing,
                                           Optional progTrack As TalneTro.Feedback.ProgressTracker = Nothing,
                                           Optional displayInterval As Integer = 100) As List(Of Integer)

        If Not progTrack Is Nothing Then progTrack.initializeTask("identifying edges that meet node constraint...") : progTrack.displayInterval = displayInterval

        Dim flagEdges As New List(Of Integer)
        If fromEdges Is Nothing Then fromEdges = BKD.Sorting.sequenceVector(CTIN.numEdges)
        With CTIN
            If Not progTrack Is Nothing Then progTrack.setTotal(fromEdges.Count)
            For n = 0 To fromEdges.Count - 1
                Dim e As Integer = fromEdges(n)

                Dim numConstrainedNodes As Integer = 0
                If .nodeConstrained(.FromNode(e)) Then numConstrainedNodes += 1
                If .nodeConstrained(.ToNode(e)) Then numConstrainedNodes += 1

                Dim flagFound As Boolean = False
                '2
                If numConstrainedNodes = 2 Then flagFound = True
                'both nodes or either
                If Not requireBothNodes And numConstrainedNodes = 1 Then flagFound = True
                If flagFound = keepConstrained Then flagEdges.Add(e)
                If Not progTrack Is Nothing Then progTrack.setCompleted(n + 1)
            Next
        End With
        If Not progTrack Is Nothing Then progTrack.finishTask("identifying edges that meet node constraint...")
        Return flagEdges

    End Function

    ''' <summary> Returns edges whose flip nodes are constrained. </summary>
    ''' <param name="CTIN">ConstrainedTIN </param>
    ''' <param name="keepConstrained">(default True) True identifies edges that have exactly "numConstrainedNodes" constrained nodes </param>
    ''' <param name="requireBothNodes">(default True) True identifies edges that have exactly "numConstrainedNodes" constrained nodes 
    ''' False: Augments else-portion of the requirement "If requireBothNodes=False & numConstrainedNodes=1, a the number of constrained nodes
    ''' required to flag edge could be 0 (unconstrained edge for which both nodes are. 2 edges with same constrained node or 2 with 
    ''' both nodes constrained</param>
    ''' <param name="fromEdges"></param>
    ''' <param name="progTrack">Feedback object</param>
    ''' <param name="displayInterval">Update of progress interval</param>
    <Extension()>
    Public Function filterEdgesByFlipNodeConstraint(CTIN As cConstrainedTIN, Optional keepConstrained As Boolean = True,
                                           Optional requireBothNodes As Boolean = True,
                                           Optional fromEdges As IEnumerable(Of Integer) = Nothing,
                                           Optional progTrack As TalneTro.Feedback.ProgressTracker = Nothing,
                                           Optional displayInterval As Integer = 100) As List(Of Integer)
        If Not progTrack Is Nothing Then progTrack.initializeTask("identifying edges that meet flip node constraint condition...") : progTrack.displayInterval = displayInterval

        Dim flagEdges As New List(Of Integer)
        If fromEdges Is Nothing Then fromEdges = BKD.Sorting.sequenceVector(CTIN.numEdges)
        With CTIN
            If Not progTrack Is Nothing Then progTrack.setTotal(fromEdges.Count)
            For n = 0 To fromEdges.Count - 1
                Dim e As Integer = fromEdges(n)

                ' Hull edges lack a node on one side and are left out whichever way
                ' keepConstrained is set.
                If .lPoly(e) > -1 And .rPoly(e) > -1 Then
                    Dim numConstrainedNodes As Integer = 0
                    ' These are the two nodes opposite the edge, which a flip would join.
                    If .nodeConstrained(.leftNode(e)) Then numConstrainedNodes += 1
                    If .nodeConstrained(.rightNode(e)) Then numConstrainedNodes += 1

                    Dim flagFound As Boolean = False
                    '2
                    If numConstrainedNodes = 2 Then flagFound = True
                    'required both nodes or either
                    If Not requireBothNodes And numConstrainedNodes = 1 Then flagFound = True
                    If flagFound = keepConstrained Then flagEdges.Add(e)
                End If
                If Not progTrack Is Nothing Then progTrack.setCompleted(n + 1)
            Next
        End With
        If Not progTrack Is Nothing Then progTrack.finishTask("identifying edges that meet flip node constraint condition...")
        Return flagEdges
    End Function

    ''' <summary> Returns edges whose flip would change the node degree balance.</summary>
    ''' <param name="TIN">TIN</param>
    ''' <param name="equalityImprovementThreshold"> Indicates difference between sum: fromdegree + todegree - 2* flip nodes degs.
    '''         1 - requires any improvement
    '''         2 - requires that two nodes be evened out: from = 5, to = 7, l = 6, r = 6 (improvement of 4 node degree - 2 flip node degree)
    '''         3 - ...
    ''' </param>
    ''' <param name="keepEdgesWhereFlipWouldImproveEquality">True (default) returns edges that should be flipped. False return edges that should NOT be flipped (already optimal)</param>
    ''' <param name="fromEdges"> Optional array of eges. If provided only those edges are considered. If not then all edges in TIN are considered.</param>
    ''' <param name="progTrack"></param>
    ''' <param name="updateInterval"></param>
    <Extension()>
    Public Function filterEdgesByFlipNodeEquality(TIN As cTriangularNetwork, Optional equalityImprovementThreshold As Integer = 1,
                                               Optional keepEdgesWhereFlipWouldImproveEquality As Boolean = True,
                                           Optional fromEdges As IEnumerable(Of Integer) = Nothing,
                                           Optional progTrack As TalneTro.Feedback.ProgressTracker = Nothing, Optional updateInterval As Integer = 100) As List(Of Integer)
        If Not progTrack Is Nothing Then progTrack.initializeTask("identifying edges that should(n't) be flipped to improve node degree...") : progTrack.displayInterval = updateInterval

        Dim flagEdges As New List(Of Integer)
        If fromEdges Is Nothing Then fromEdges = BKD.Sorting.sequenceVector(TIN.numEdges)
        With TIN
            If Not progTrack Is Nothing Then progTrack.setTotal(fromEdges.Count)
            For n = 0 To fromEdges.Count - 1
                Dim e As Integer = fromEdges(n)
                Dim f As Integer = .degree(.FromNode(e))
                Dim t As Integer = .degree(.ToNode(e))
                Dim l As Integer = .degree(.leftNode(e))
                Dim r As Integer = .degree(.rightNode(e))

                ' A flip takes one edge from the from and to nodes and gives one each to left and
                ' right, so x = f + t - l - r drops by 4. The improvement |x| - |x - 4| is 4 for x
                ' >= 4, -4 for x <= 0, and -2, 0 or 2 in between. So thresholds 1 and 2 act the
                ' same, and above 4 nothing passes. Example: f=7, t=7, l=5, r=5 gives x = 4,
                ' current 4, flipped 0, improvement 4.
                Dim currI As Integer = Math.Abs(f + t - l - r)
                Dim flpI As Integer = Math.Abs(f + t - l - r - 4)
                Dim improvement = currI - flpI
                ' Negated so that, with the flag False, the threshold selects edges whose flip
                ' would worsen the balance by at least that much.
                If Not keepEdgesWhereFlipWouldImproveEquality Then improvement = -improvement

                ' A hull edge has no node on one side (degree 0) and cannot be flipped, so it is
                ' left out whichever way the flag is set.
                If improvement >= equalityImprovementThreshold And .lPoly(e) > -1 And .rPoly(e) > -1 Then
                    flagEdges.Add(e)
                End If
                If Not progTrack Is Nothing Then progTrack.setCompleted(n + 1)
            Next
        End With
        If Not progTrack Is Nothing Then progTrack.finishTask("identifying edges that should(n't) be flipped to improve node degree...")
        Return flagEdges
    End Function

    ''' <summary> Adds vertices bufferPct% outside the CTIN convex hull</summary>
    Public Sub bufferTIN(TIN As cConstrainedTIN, Optional bufferPct As Double = 10,
                         Optional progTrack As TalneTro.Feedback.ProgressTracker = Nothing,
                         Optional progressDisplayInterval As Integer = 100)
        If Not progTrack Is Nothing Then progTrack.initializeTask("adding buffer points...") : progTrack.displayInterval = progressDisplayInterval
        ' The ring around the outside poly is read once, before any point is added, so buffer
        ' points never extend this loop.
        Dim b As List(Of geoPoint) = TalneTro.dsUtils.conversion.geoList(TIN.polyNodeCoords(-1))
        ' The offset is bufferPct/200 of the square root of the hull area. Example: area 10,000 at
        ' 10 percent gives 100 * 10 / 200 = 5. Abs keeps the offset the same whatever sign
        ' polygonArea returns for the ring.
        Dim bufferVal As Double = Math.Sqrt(Math.Abs(BKGeom.polygonArea(b))) * bufferPct / 200
        If Not progTrack Is Nothing Then progTrack.setTotal(b.Count)
        For v = 0 To b.Count - 1
            Dim P1 As geoPoint = b(v)
            Dim P2 As geoPoint
            If v = b.Count - 1 Then
                ' The last vertex pairs with the first to close the ring.
                P2 = b(0)
            Else
                P2 = b(v + 1)
            End If
            ' A repeated consecutive vertex gives a zero-length side with no defined
            ' perpendicular, so it adds no point.
            If P1.X <> P2.X OrElse P1.Y <> P2.Y Then
                Dim mPt As geoPoint = BKGeom.midPoint(P1, P2)
                Dim bufferPt As geoPoint = BKGeom.perpendicularPoint(P1, mPt, bufferVal)
                TIN.addPoint(New Coordinate(bufferPt.X, bufferPt.Y), True, 0.00001)
            End If

            If Not progTrack Is Nothing Then progTrack.setCompleted(v + 1)
        Next
        If Not progTrack Is Nothing Then progTrack.finishTask("adding buffer layers...")
        ' Vertices are updated once, after all buffer points are in.
        TIN.updateVertices()
    End Sub

    Public Sub splitEdges(TIN As cTriangularNetwork, Optional edges As IEnumerable(Of Integer) = Nothing,
                         Optional progTrack As TalneTro.Feedback.ProgressTracker = Nothing, Optional progressDisplayInterval As Integer = 100)
        If Not progTrack Is Nothing Then progTrack.initializeTask("splitting angles...") : progTrack.displayInterval = progressDisplayInterval
        ' Edge IDs are fixed before splitting starts. Each edge's endpoints are read just before
        ' its midpoint is added, so earlier inserts are reflected.
        If edges Is Nothing Then edges = BKU.Sorting.sequenceVector(TIN.numEdges)

        With TIN
            If Not progTrack Is Nothing Then progTrack.setTotal(edges.Count)
            For n = 0 To edges.Count - 1
                Dim ei As Integer = edges(n)
                Dim P1 As geoPoint = TIN.nodeGeo(.FromNode(ei))
                Dim P2 As geoPoint = TIN.nodeGeo(.ToNode(ei))
                Dim mPt As geoPoint = BKGeom.midPoint(P1, P2)
                .addPoint(New Coordinate(mPt.X, mPt.Y), True, 0.00001)
                If Not progTrack Is Nothing Then progTrack.setCompleted(n + 1)
            Next
            If Not progTrack Is Nothing Then progTrack.finishTask("splitting angles...")
            ' The node index and vertices are rebuilt once at the end, not after each point.
            .updateNodeIndex(False)
            .updateVertices()
        End With
    End Sub

    ''' <summary> Flips indicated Edges and returns number flipped</summary>
    ''' <param name="TIN"></param>
    ''' <param name="edges">Indices of edges. If not specified, method uses all edges in TIN</param>
    ''' <param name="avoidHull"></param>
    ''' <param name="progTrack"></param>
    ''' <param name="progressDisplayInterval"></param>
    ''' <returns></returns>
    <Extension()>
    Public Function flipEdges(TIN As cTriangularNetwork, Optional edges As IEnumerable(Of Integer) = Nothing,
                         Optional avoidHull As Boolean = True,
                         Optional progTrack As TalneTro.Feedback.ProgressTracker = Nothing,
                         Optional progressDisplayInterval As Integer = 100) As Integer
        If Not progTrack Is Nothing Then progTrack.initializeTask("flipping edges...") : progTrack.displayInterval = progressDisplayInterval
        If edges Is Nothing Then edges = BKU.Sorting.sequenceVector(TIN.numEdges)

        Dim num As Integer = 0
        With TIN
            If Not progTrack Is Nothing Then progTrack.setTotal(edges.Count)
            For n = 0 To edges.Count - 1
                Dim ei As Integer = edges(n)
                Dim isHull As Boolean = False
                ' With avoidHull, an edge is flipped only when none of the four nodes of its two
                ' triangles lies on the hull.
                If avoidHull AndAlso (.nodeOnHull(.FromNode(ei)) Or .nodeOnHull(.ToNode(ei)) Or .nodeOnHull(.leftNode(ei)) Or .nodeOnHull(.rightNode(ei))) Then isHull = True
                If Not isHull Then
                    ' num counts only the flips that flipEdge reports as done.
                    Dim flipped As Boolean = .flipEdge(ei)
                    If flipped Then num += 1
                End If
                If Not progTrack Is Nothing Then progTrack.setCompleted(n + 1)
            Next
            If Not progTrack Is Nothing Then progTrack.finishTask("flipping edges...")
            .updateVertices()
        End With
        Return num
    End Function

    ''' <summary> Moves nodes to be more centrally located among their border nodes</summary>
    ''' <param name="nodes"> OPTIONAL: (default: all TIN nodes) </param>
    ''' <param name="smoothFunc"> OPTIONAL: (default kernel center averafing of surrounding (kernelCenter Smooth) </param>
    <Extension()>
    Public Function smoothNodes(TIN As cTriangularNetwork, Optional nodes As IEnumerable(Of Integer) = Nothing, Optional smoothFunc As eSmoothFunc = eSmoothFunc.kernelCenter,
                                Optional progTrack As TalneTro.Feedback.ProgressTracker = Nothing,
                                 Optional progressDisplayInterval As Integer = 100) As Integer
        If Not progTrack Is Nothing Then progTrack.initializeTask("splitting angles...") : progTrack.displayInterval = progressDisplayInterval
        If nodes Is Nothing Then nodes = BKU.Sorting.sequenceVector(TIN.numNodes)

        Dim num As Integer = 0
        With TIN
            If Not progTrack Is Nothing Then progTrack.setTotal(nodes.Count)
            For n = 0 To nodes.Count - 1
                Dim ni As Integer = nodes(n)
                ' Hull nodes never move, and progress advances only for non-hull nodes.
                If Not .nodeOnHull(ni) Then
                    ' random draws a function for each node, leaving smoothFunc as given.
                    Dim func As eSmoothFunc = smoothFunc
                    If func = eSmoothFunc.random Then
                        ' Int(Rnd * 3) gives 0, 1 or 2, one for each smoothing function.
                        Dim r As Integer = CInt(Int(VB.Rnd * 3))
                        If r = 0 Then func = eSmoothFunc.angleWeightedSpring
                        If r = 1 Then func = eSmoothFunc.kernelCenter
                        If r = 2 Then func = eSmoothFunc.spring
                    End If
                    Dim newLoc As geoPoint = .smoothNodeLoc(ni, 1, func)

                    ' A NaN X means no new location was found, so the node stays where it is.
                    If Not Double.IsNaN(newLoc.X) Then
                        ' A node moves only when allowNodeMove accepts the new spot. The returned
                        ' count is the number of nodes actually moved.
                        If .allowNodeMove(ni, newLoc.X, newLoc.Y, False) Then
                            .editMoveNode(ni, New Coordinate(newLoc.X, newLoc.Y), Nothing)
                            num += 1
                        End If
                    End If

                    If Not progTrack Is Nothing Then progTrack.setCompleted(n + 1)
                End If
            Next
            If Not progTrack Is Nothing Then progTrack.finishTask("splitting angles...")
            ' The index and vertices are rebuilt once, after all moves.
            .updateNodeIndex(False)
            .updateVertices()
        End With
        Return num
    End Function

End Module
