' Builds a triangulated network whose edges carry a Boolean constraint flag, kept in an extra
' column of the edge feature set's data table. AddFeatureSet inserts points directly. For lines
' and polygon rings it first collects every vertex and every consecutive vertex pair, inserts the
' vertices as nodes, and then forces each pair to become a flagged edge. The overrides for
' flipping, splitting, hull insertion and node moves consult that flag so flagged edges survive
' later edits: they are not flipped, nodes touching them do not move, and a split or hull
' insertion re-flags the two halves. The column index is set in the constructor and looked up
' again after an edge feature set is loaded.
Imports TalneTro.Feedback
Imports TalneTro.Data
Imports TalneTro.Graphics
Imports DotSpatial.Data
Imports DotSpatial.Topology
Imports TalneTro.Spatial
Public Class cConstrainedTIN
    Inherits cTriangularNetwork

    'define constraint field on edge dataTable
    Private constraintField As Integer

    Sub New()
        MyBase.New()

        'define constraint field
        Dim f As String = "constraind"
        edgeFS.DataTable.Columns.Add(f, GetType(Boolean))
        constraintField = edgeFS.DataTable.Columns.IndexOf(f)
        ' With a default of False, rows added later for new edges read as unconstrained until
        ' something flags them.
        edgeFS.DataTable.Columns(constraintField).DefaultValue = False

    End Sub

    'adds features in feature set - points are added directly - lines and polygons have constrained edges drawn in tin
    'points on start and end vertices of line are force connected; vertices of polygons are also forced in tin
    'edges and polygon boundaries will be constrained
    Public Function AddFeatureSet(FS As FeatureSet, Optional pTrack As ProgressTracker = Nothing, Optional progressDisplayInterval As Integer = 10) As List(Of Tuple(Of Integer, Integer))

        If pTrack IsNot Nothing Then pTrack.initializeTask("creating TIN...")

        ' Change events on both feature collections stay suspended until every insertion and
        ' constraint is done, and resume near the end of the method.
        edgeFS.Features.SuspendEvents()
        nodeFS.Features.SuspendEvents()

        Dim processed As Integer = 0

        'log errors while adding constrained nodes
        Dim failedToConstrainNodes As New List(Of Tuple(Of Integer, Integer))


        Select Case FS.FeatureType
            Case FeatureType.Point
                For i As Integer = 0 To FS.NumRows - 1
                    ' Only the first coordinate of each point feature is inserted, and no edges
                    ' are flagged for point input.
                    Dim fx = CType(FS.Features(i), Feature)
                    addPoint(fx.Coordinates(0), True)
                Next

            Case FeatureType.Line, FeatureType.Polygon
                Dim pointList As New List(Of geoPoint)
                Dim newEdgeList As New List(Of Tuple(Of geoPoint, geoPoint))

                For ri As Integer = 0 To FS.NumRows - 1

                    Dim f = CType(FS.Features(ri), Feature)
                    processed += 1

                    If FS.FeatureType = FeatureType.Line Then
                        For g As Integer = 0 To f.NumGeometries - 1
                            Dim geom As IList(Of Coordinate) = DirectCast(f.GetBasicGeometryN(g), LineString).Coordinates
                            ' For a line A-B-C the point list gets A, B, C and the edge list gets
                            ' (A,B) and (B,C).
                            pointList.Add(New geoPoint(geom(0).X, geom(0).Y))
                            For i As Integer = 0 To geom.Count - 2
                                Dim geoA As New geoPoint(geom(i).X, geom(i).Y)
                                Dim geoB As New geoPoint(geom(i + 1).X, geom(i + 1).Y)
                                pointList.Add(geoB)

                                newEdgeList.Add(New Tuple(Of geoPoint, geoPoint)(geoA, geoB))
                            Next
                        Next
                    Else
                        For g As Integer = 0 To f.NumGeometries - 1
                            Dim geom As IPolygon = CType(f.GetBasicGeometryN(g), IPolygon)

                            Dim linearRings As New List(Of ILinearRing)
                            linearRings.Add(geom.Shell)
                            For Each hole In geom.Holes
                                linearRings.Add(hole)
                            Next

                            For Each linearRing In linearRings
                                Dim geomRing As IList(Of Coordinate) = linearRing.Coordinates
                                ' A linear ring ends on its starting coordinate, so a square
                                ' stored as 5 coordinates adds 5 list entries, with the corner
                                ' repeated, and 4 edges, the last closing the loop.
                                pointList.Add(New geoPoint(geomRing(0).X, geomRing(0).Y))
                                For i As Integer = 0 To geomRing.Count - 2
                                    Dim geoA As New geoPoint(geomRing(i).X, geomRing(i).Y)
                                    Dim geoB As New geoPoint(geomRing(i + 1).X, geomRing(i + 1).Y)
                                    pointList.Add(geoB)

                                    newEdgeList.Add(New Tuple(Of geoPoint, geoPoint)(geoA, geoB))
                                Next
                            Next
                        Next
                    End If
                Next

                'find any line points not belonging to edges and add them as nodes
                Dim failedPointsList As New List(Of geoPoint)
                For Each pt In pointList
                    ' addPoint returns -1 when it inserts nothing; the nearest node is then
                    ' checked, and an exact coordinate match means the point is already present,
                    ' while any other result queues the point for a retry.
                    Dim nodeID As Integer = addPoint(New Coordinate(pt.X, pt.Y), True)
                    If nodeID = -1 Then
                        nodeID = ptIndex.nearestNodeID(pt.X, pt.Y, False)
                        If ptIndex.NodeList(nodeID).X <> pt.X OrElse ptIndex.NodeList(nodeID).Y <> pt.Y Then  'trying to add the same point
                            failedPointsList.Add(pt)
                        End If
                    End If
                Next

                ' Queued points are retried once, after every other collected point has been
                ' inserted.
                For Each pt In failedPointsList
                    addPoint(New Coordinate(pt.X, pt.Y), True)
                Next

                'join all edge points

                For Each gp In newEdgeList
                    ' Endpoints are matched to nodes by nearest search, not by exact position, so
                    ' a point that was inserted neither time binds to whichever node lies closest.
                    ' Pairs that cannot be flagged are returned as node ID pairs.
                    Dim nodeA As Integer = ptIndex.nearestNodeID(gp.Item1.X, gp.Item1.Y, False)
                    Dim nodeB As Integer = ptIndex.nearestNodeID(gp.Item2.X, gp.Item2.Y, False)
                    If Not constrainNodes(nodeA, nodeB) Then
                        failedToConstrainNodes.Add(New Tuple(Of Integer, Integer)(nodeA, nodeB))
                    End If
                Next

        End Select

        ' The node index and vertices are refreshed once after all insertions, and the projection
        ' is taken from the input feature set.
        updateNodeIndex(False)
        updateVertices()
        Me.prj = FS.Projection

        nodeFS.Features.ResumeEvents()
        edgeFS.Features.ResumeEvents()

        If pTrack IsNot Nothing Then pTrack.finishTask("creating TIN...")

        Return failedToConstrainNodes

    End Function

    'adds edges marking as constrained
    Public Function addEdgeMarkConstrained(pt1 As PointF, pt2 As PointF) As Boolean
        Dim nA As Integer = addPoint(New Coordinate(pt1.X, pt1.Y), True)
        ' When the point is not inserted, the node is found by exact location lookup, unlike the
        ' nearest search in AddFeatureSet.
        If nA = -1 Then nA = ptIndex.nodeIDatLocation(pt1.X, pt1.Y)

        Dim nB As Integer = addPoint(New Coordinate(pt2.X, pt2.Y), True)
        If nB = -1 Then nB = ptIndex.nodeIDatLocation(pt2.X, pt2.Y)

        Dim success As Boolean = constrainNodes(nA, nB)

        If Not success Then
            Return False
        Else
            Return success
        End If
    End Function


    'force connects nodes and sets constraint as true
    Public Function constrainNodes(nodeA As Integer, nodeB As Integer) As Boolean
        ' Two things must hold before the flag is set: the nodes must connect, and
        ' sharedEdge_nodes must then find an edge between them, which it signals as -1 when
        ' absent. If either check fails, the method returns False and nothing is flagged.
        If forceConnectNodes(nodeA, nodeB) Then
            Dim eID As Integer = sharedEdge_nodes(nodeA, nodeB)
            If eID > -1 Then
                Me.edgeConstrained(eID) = True
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Calls bufferTIN with three increasing values. It then filters all edge IDs first by edge
    ''' constraint and then by node constraint, and splits the edges that remain. Finally it runs
    ''' five rounds of node filtering and kernelCenter smoothing and rebuilds the node index.
    ''' </summary>
    Public Sub autoInsertMedialAxis(Optional PT As TalneTro.Feedback.ProgressTracker = Nothing)
        'buffer nodes to small distance
        cTINUtils.bufferTIN(Me, 35, PT, 100)
        cTINUtils.bufferTIN(Me, 40, PT, 100)
        cTINUtils.bufferTIN(Me, 45, PT, 100)

        'find constrained edges
        Dim seq As List(Of Integer) = TalneTro.Data.Sorting.sequenceVector(Me.numEdges).ToList
        seq = cTINUtils.filterEdgesByConstraint(Me, False, seq, PT, 100)
        seq = cTINUtils.filterEdgesByNodeConstraint(Me, True, True, seq, PT, 100)
        'split
        cTINUtils.splitEdges(Me, seq, PT, 10)

        'smooth
        Dim seqNODES As List(Of Integer) = TalneTro.Data.Sorting.sequenceVector(Me.numNodes).ToList
        ' Each round filters the previous round's list, so the node selection can only shrink
        ' across the five passes.
        For i As Integer = 1 To 5
            seqNODES = cTINUtils.filterNodesByConstraint(Me, False, seqNODES, PT, 100)
            cTINUtils.smoothNodes(Me, seqNODES, eSmoothFunc.kernelCenter, PT, 10)
        Next

        updateNodeIndex(False)

    End Sub

    Public Overrides Sub insertPointOnConvexHull(ptX As Double, ptY As Double, HullEdge As Integer, Optional makeDelauney As Boolean = True)
        ' The flag is cleared before the base call, so the base handles the hull edge like any
        ' other. The inserted point is then taken as node numNodes - 1, and each old endpoint is
        ' reconnected to it and flagged.
        If edgeConstrained(HullEdge) Then
            Dim fN As Integer = Me.FromNode(HullEdge)
            Dim tN As Integer = Me.ToNode(HullEdge)
            edgeConstrained(HullEdge) = False

            MyBase.insertPointOnConvexHull(ptX, ptY, HullEdge, makeDelauney)

            Dim newNode As Integer = numNodes - 1
            constrainNodes(fN, newNode)
            constrainNodes(tN, newNode)
        Else
            MyBase.insertPointOnConvexHull(ptX, ptY, HullEdge, makeDelauney)
        End If
    End Sub

    Public Overrides Function splitEdge(edgeID As Integer, Optional newLoc As geoPoint = Nothing, Optional makeDelauney As Boolean = True) As Boolean
        ' Endpoints and the flag are read before the base call, so they describe the original
        ' edge.
        Dim fN As Integer = Me.FromNode(edgeID)
        Dim tN As Integer = Me.ToNode(edgeID)
        Dim c As Boolean = edgeConstrained(edgeID)
        If c Then edgeConstrained(edgeID) = False

        Dim s As Boolean = MyBase.splitEdge(edgeID, newLoc, makeDelauney)

        ' Only a successful split of a flagged edge flags the halves fN to the new node and tN to
        ' the new node, the new node being taken as numNodes - 1.
        If s And c Then
            Dim newNode As Integer = numNodes - 1
            constrainNodes(fN, newNode)
            constrainNodes(tN, newNode)
        End If
        Return s

    End Function

    Public Overrides Function flipEdge(edgeNum As Integer) As Boolean
        ' A flagged edge reports failure without reaching the base flip.
        If Not edgeConstrained(edgeNum) Then Return MyBase.flipEdge(edgeNum)
        Return False
    End Function

    Public Overrides Function allowNodeMove(nodeID As Integer, toX As Double, toY As Double, Optional outerNodeMovesAllowed As Boolean = False) As Boolean
        ' Any node with at least one flagged edge is refused, whatever outerNodeMovesAllowed says.
        If nodeConstrained(nodeID) Then
            Return False
        Else
            Return MyBase.allowNodeMove(nodeID, toX, toY, outerNodeMovesAllowed)
        End If

    End Function

    Public Overrides Sub loadFromShapefile(fileName As String, Optional PT As ProgressTracker = Nothing)
        MyBase.loadFromShapefile(fileName, PT)
        ' The default is set again after the base load, at the index kept from the constructor.
        edgeFS.DataTable.Columns(constraintField).DefaultValue = False

    End Sub

    Public Overrides Sub loadFromEdgeFeatureSet(edgeFS As FeatureSet, Optional PT As ProgressTracker = Nothing)
        MyBase.loadFromEdgeFeatureSet(edgeFS, PT)
        ' The loaded table replaces the constructor's, so the column is found again by name, and
        ' added unconstrained when the file has none.
        If Not edgeFS.DataTable.Columns.Contains("constraind") Then edgeFS.DataTable.Columns.Add(New DataColumn("constraind", GetType(Boolean)) With {.DefaultValue = False})
        constraintField = edgeFS.DataTable.Columns.IndexOf("constraind")
        edgeFS.DataTable.Columns(constraintField).DefaultValue = False

    End Sub

    Public Overrides Function edgeFlippable(edgeID As Integer) As Boolean
        ' Flagged edges report not flippable, which matches flipEdge's refusal.
        If edgeConstrained(edgeID) Then Return False Else Return MyBase.edgeFlippable(edgeID)
    End Function

    ''' <summary>
    ''' Default property, so tin(e) reads the flag of edge e. The getter returns False for an edge
    ''' ID past numEdges - 1 or for a column index past the table's end. The setter writes straight
    ''' to the row.
    ''' </summary>
    Default Public Property edgeConstrained(edgeID As Integer) As Boolean
        Get
            If constraintField > edgeFS.DataTable.Columns.Count - 1 Then
                Return False
            ElseIf edgeID > numEdges - 1 Then
                Return False
            Else
                Return CBool(edgeFS.DataTable.Rows(edgeID).Item(constraintField))
            End If
        End Get
        Set(value As Boolean)
            edgeFS.DataTable.Rows(edgeID).Item(constraintField) = value
        End Set
    End Property

    ReadOnly Property nodeConstrained(nodeID As Integer) As Boolean
        Get
            ' Returns True at the first flagged edge among those nodeEdgeIDs lists, and False for
            ' a node with no flagged edges, including one with no edges at all.
            For Each edgeID As Integer In nodeEdgeIDs(nodeID)
                If edgeConstrained(edgeID) Then Return True
            Next
            Return False
        End Get
    End Property

End Class

''' <summary>
''' Choices of smoothing function passed to cTINUtils.smoothNodes; autoInsertMedialAxis uses
''' kernelCenter only.
''' </summary>
Public Enum eSmoothFunc
    kernelCenter
    spring
    angleWeightedSpring
    random
    boundKernelCenter
End Enum
