Imports DotSpatial.Data
Imports DotSpatial.Projections
Imports DotSpatial.Topology

Imports TalneTro.Feedback
Imports TalneTro.Feedback.ErrorChecking
Imports TalneTro.Data.Sorting

Imports TalneTro.Spatial.BKGeom
Imports TalneTro.dsUtils.conversion

Imports SpatialIndexing

Public Class cTopoBuilder

    ''' <summary>
    ''' Adds an integer direction class from 0 to 6 to each edge; an existing column of that name is
    ''' reused and overwritten.
    ''' </summary>
    Public Shared Sub appendEdgeDirectionField(ByVal edgeFS As FeatureSet, Optional ByVal fieldName As String = "edgeDir")
        Dim dt As DataTable = edgeFS.DataTable
        If Not dt.Columns.Contains(fieldName) Then
            dt.Columns.Add(fieldName, GetType(Integer))
        End If
        Dim dirColIndex = dt.Columns.IndexOf(fieldName)

        ' Feature r is written to data row r, so features and table rows must be in the same
        ' order.
        For r As Integer = 0 To edgeFS.NumRows - 1
            Dim f As Feature = edgeFS.GetFeature(r)
            Dim startPt As Coordinate = f.Coordinates(0)
            Dim endPt As Coordinate = f.Coordinates(f.Coordinates.Count - 1)
            ' Only the first and last vertex count, bends between them are ignored; the third
            ' point lies 100 units east of the start, so the angle is taken against the positive X
            ' axis and comes back in radians.
            Dim baseAngle = angle(startPt.X, startPt.Y, endPt.X, endPt.Y, startPt.X + 100, startPt.Y, False, False)
            baseAngle = baseAngle * 180 / Math.PI
            ' Folding into 0 to 180 makes opposite directions equal, so an edge gets the same
            ' class whichever end it starts from; -30 degrees becomes 150.
            If baseAngle > 180 Then baseAngle = baseAngle - 180
            If baseAngle < 0 Then baseAngle = baseAngle + 180

            'convert the angle to a 30-degree value (0-6)
            baseAngle = baseAngle / 30
            ' CInt rounds to nearest with halves going to even: 45 degrees gives 1.5 and class 2,
            ' 75 gives 2.5 and class 2, 170 gives 5.67 and class 6. Classes run 0 to 6, with 0 and
            ' 6 both near-horizontal.
            Dim convertedAngle As Integer = CInt(baseAngle)

            dt.Rows(r)(dirColIndex) = convertedAngle
        Next
    End Sub

    Private Shared Function triangleGridCoordinate(ByVal origC As Coordinate, ByVal sideLength As Double, ByVal row As Integer, ByVal col As Integer, ByVal maxRow As Integer, ByVal maxCol As Integer, Optional ByVal sqrt3 As Double = -1) As Coordinate

        ' -1 marks a root not supplied; callers in loops pass the precomputed value.
        If sqrt3 = -1 Then sqrt3 = Math.Sqrt(3)
        Dim baseVSpacing As Double = vertSpacing(sideLength, sqrt3)
        Dim baseHorizSpacing As Double = horizSpacing(sideLength)

        ' Column 1 is moved onto column 0 and column maxCol - 1 onto maxCol. With side 10
        ' (horizontal step 5), a point in column 1 lands at the origin X, not origin X + 5.
        If col = 1 Then col = 0
        If col = maxCol - 1 Then col = maxCol

        Return New Coordinate With {.X = origC.X + baseHorizSpacing * col, .Y = origC.Y + baseVSpacing * row}
    End Function


    ''' <summary>
    ''' Height of an equilateral triangle: side 10 gives a row spacing of about 8.66.
    ''' </summary>
    Private Shared Function vertSpacing(ByVal sidelength As Double, ByVal sqrt3 As Double) As Double
        Return sidelength * sqrt3 / 2
    End Function

    ''' <summary>
    ''' Half a side, so two columns span one side: side 10 gives 5.
    ''' </summary>
    Private Shared Function horizSpacing(ByVal sidelength As Double) As Double
        Return sidelength / 2
    End Function

    ''' <summary>
    ''' Only vertices are tested, so a shape crossing the extent with no vertex inside gives False;
    ''' an empty array also gives False.
    ''' </summary>
    Private Shared Function coordsOverlapExtent(ByVal coords() As Coordinate, ByVal xt As Extent) As Boolean

        For Each c As Coordinate In coords
            If pointInRectangle(c.X, c.Y, xt.MinX, xt.MinY, xt.MaxX, xt.MaxY) Then
                Return True
            End If
        Next
        Return False
    End Function


    ''' <summary>
    ''' Covers the extent with squares and splits each into four triangles meeting at its centre.
    ''' </summary>
    Public Shared Function SquareTriangleGrid(ByVal xt As Extent, ByVal squareSideLength As Double, ByVal prj As ProjectionInfo) As FeatureSet

        Dim outFS As New FeatureSet(FeatureType.Polygon)
        'calculate the offset of a square from origin
        Dim sqrt3 As Double = Math.Sqrt(3)
        ' CInt rounds to nearest, so the count is span divided by side plus one, rounded: a span
        ' of 94 with side 10 gives 10 rows.
        Dim nRows As Integer = CInt((xt.MaxY - xt.MinY) / squareSideLength + 1)
        Dim nCols As Integer = CInt((xt.MaxX - xt.MinX) / squareSideLength + 1)

        Dim sqrArrayHeight As Double = xt.MaxY - xt.MinY - nRows * squareSideLength
        Dim sqrArrayWidth As Double = xt.MaxX - xt.MinX - nCols * squareSideLength

        ' Both differences are negative (the grid is larger), so half of each overhang goes
        ' before the extent: the grid is centred on it.
        Dim origX As Double = xt.MinX + sqrArrayWidth / 2
        Dim origY As Double = xt.MinY + sqrArrayHeight / 2


        'code is simple and brute-force
        'create 4 triangles for each square
        Dim origC As New Coordinate(origX, origY)

        Dim sqrBottomLeft As Coordinate
        Dim sqrBottomRight As Coordinate
        Dim sqrTopLeft As Coordinate
        Dim sqrTopRight As Coordinate

        Dim sqrCenterX As Double
        Dim sqrCenterY As Double

        For r As Integer = 0 To nRows - 1
            For c As Integer = 0 To nCols - 1
                Dim sqrLeftX As Double = origX + c * squareSideLength
                Dim sqrRightX As Double = sqrLeftX + squareSideLength
                sqrCenterX = sqrLeftX + squareSideLength / 2
                Dim sqrBottomY As Double = origY + r * squareSideLength
                Dim sqrTopY As Double = sqrBottomY + squareSideLength
                sqrCenterY = sqrBottomY + squareSideLength / 2

                sqrBottomLeft = New Coordinate(sqrLeftX, sqrBottomY)
                sqrTopLeft = New Coordinate(sqrLeftX, sqrTopY)
                sqrTopRight = New Coordinate(sqrRightX, sqrTopY)
                sqrBottomRight = New Coordinate(sqrRightX, sqrBottomY)

                'create 4 triangle features
                Dim sqrCenter As Coordinate = New Coordinate(sqrCenterX, sqrCenterY)

                ' Four triangles per square meet at its centre, in the order left, top, right,
                ' bottom; triangle k of the square at row r, column c is feature (r * nCols + c) *
                ' 4 + k.
                Dim triToAdd As Feature = New Feature(FeatureType.Polygon, {sqrBottomLeft, sqrTopLeft, sqrCenter, sqrBottomLeft})
                outFS.AddFeature(triToAdd)

                triToAdd = New Feature(FeatureType.Polygon, {sqrTopLeft, sqrTopRight, sqrCenter})
                outFS.AddFeature(triToAdd)

                triToAdd = New Feature(FeatureType.Polygon, {sqrCenter, sqrTopRight, sqrBottomRight})
                outFS.AddFeature(triToAdd)

                triToAdd = New Feature(FeatureType.Polygon, {sqrBottomLeft, sqrCenter, sqrBottomRight})
                outFS.AddFeature(triToAdd)

            Next
        Next

        ' Rebuilds the feature set's vertex arrays from the features just added.
        outFS.InitializeVertices()
        outFS.Projection = prj
        Return outFS

    End Function

    ''' <summary>
    ''' Covers the extent with equilateral triangles of the given side.
    ''' </summary>
    Public Shared Function EquilateralTriangleGrid(ByVal xt As Extent, ByVal sideLength As Double, ByVal prj As ProjectionInfo) As FeatureSet

        Dim outFS As New FeatureSet(FeatureType.Polygon)

        Dim sqrt3 As Double = Math.Sqrt(3)

        Dim origX As Double
        Dim origY As Double

        Dim vSpacing As Double = vertSpacing(sideLength, sqrt3)
        Dim hSpacing As Double = horizSpacing(sideLength)

        ' The rows, from one tenth of a side below the extent, reach at least its top: the last
        ' row is nRows - 1 (odd nRows) or nRows (even).
        Dim nRows As Integer = CInt(Math.Ceiling((xt.MaxY - xt.MinY + sideLength * 0.1) / vSpacing)) + 1
        Dim nCols As Integer = CInt((xt.MaxX - xt.MinX) / hSpacing + 1)

        ' An odd count makes nCols - 2 the last odd column, so the loop ends on a centre column.
        If nCols Mod 2 = 0 Then nCols += 1


        'it's easier to fit the triangle polygons to this grid if the pattern is done without offsetting the columns
        'offset the origin by one tenth of a triangle side
        origX = xt.MinX - sideLength * 0.1
        origY = xt.MinY - sideLength * 0.1


        Dim origC As New Coordinate(origX, origY)

        'code is simple and brute-force
        For Tr As Integer = 1 To nRows - 1 Step 2
            For Tc As Integer = 1 To nCols - 2 Step 2
                ' in each case, find the indexes for the current, the downleft, the left, the upleft, and the up triangle
                Dim rOffset() As Integer = {1, 1, 0, -1, -1}
                Dim cOffset() As Integer = {-1, 1, 2, 1, -1}

                ' Triangle i uses the centre with offset pairs i and i + 1, giving the triangles
                ' above, upper right, lower right and below the centre, each with sides of one
                ' side length.
                For i As Integer = 0 To 3
                    Dim upTr As Integer = Tr + rOffset(i)
                    Dim upTc As Integer = Tc + cOffset(i)

                    Dim leftTr As Integer = Tr + rOffset(i + 1)
                    Dim leftTc As Integer = Tc + cOffset(i + 1)

                    Dim cC As Coordinate = triangleGridCoordinate(origC, sideLength, Tr, Tc, nRows, nCols, sqrt3)     'the center coordinate
                    Dim uC As Coordinate = triangleGridCoordinate(origC, sideLength, upTr, upTc, nRows, nCols, sqrt3)  'the tip of the triangle being formed
                    Dim lC As Coordinate = triangleGridCoordinate(origC, sideLength, leftTr, leftTc, nRows, nCols, sqrt3) 'the "farthest-down-left" point of the triangle being formed
                    ' A separate Coordinate equal to the centre closes the ring, so the first and
                    ' last vertices are distinct objects.
                    Dim firstC As Coordinate = New Coordinate(cC.X, cC.Y)

                    Dim tToAdd As New Feature(FeatureType.Polygon, {cC, uC, lC, firstC})
                    outFS.AddFeature(tToAdd)

                Next
            Next
        Next

        outFS.InitializeVertices()
        outFS.Projection = prj
        Return outFS
    End Function


    '''<remarks>Used to transform a polygon feature set into a TIN</remarks>
    Public Shared Function buildTINfromPolyFS(ByVal polyFS As FeatureSet, Optional ByVal tolerance As Double = 0.000001, Optional ByVal P As ProgressTracker = Nothing, Optional ByVal decimalPrecision As Integer = -1, Optional ByVal reportInterval As Integer = 10000) As cTriangularNetwork

        Dim ptTree As New twoDTree
        Dim TIN As New cTriangularNetwork
        ' Feature events stay suspended while nodes and edges are added in bulk and are resumed
        ' just before the network is returned.
        TIN.edgeFS.Features.SuspendEvents()
        TIN.nodeFS.Features.SuspendEvents()
        'get the point information and tree for the grid
        Dim tBuilder As New cTopoBuilder

        If Not P Is Nothing Then P.initializeTask("Building topology table...")

        ' The four steps below must run in this order: node lookup needs the tree IDs from step 1,
        ' edge building needs the point node IDs from step 2, and step 4 reads the sides set in
        ' step 3.
        Dim ptInfo() As FSptInfo = FStoPtIndex(polyFS, P, decimalPrecision)
        TIN.initPolyStartEdges(polyFS.NumRows - 1)
        Dim ptExtraInfo As cTopoBuilder.ExtraPointInfo() = Nothing
        'building the DCEL contains the following processes
        '1.  Build the tree
        tBuilder.BuildDCEL_IndexPoints(ptInfo, ptExtraInfo, ptTree, P, 100)
        '2.  Find the nodes
        tBuilder.BuildDCEL_GetNodes(ptInfo, ptExtraInfo, ptTree, TIN, P, reportInterval)
        '3.  Find the edges
        tBuilder.BuildDCEL_GetEdges(ptInfo, ptExtraInfo, ptTree, TIN, polyFS, P, reportInterval)
        '4.  Re-order the edges
        tBuilder.BuildDCEL_ReprocessEdges(ptInfo, ptExtraInfo, ptTree, TIN, P, reportInterval)

        'split every edge that has 3 coordinates into 2 edges at its middle coordinate
        'the original edge keeps the first segment and ends at a new node at the middle coordinate
        'a new edge is added for the second segment, running from the new node to the original end node
        Dim edgefs As FeatureSet = TIN.edgeFS
        ' The end bound is read once when the loop starts, so edges appended by addEdge inside the
        ' loop are never visited; only edges present after step 4 are split.
        For r As Integer = 0 To edgefs.NumRows - 1
            'check this feature
            Dim f As Feature = edgefs.GetFeature(r)
            Dim fcCount = f.Coordinates.Count
            If fcCount > 2 Then
                If fcCount = 3 Then
                    'get the next neighbor
                    Dim edgeCoords() As Coordinate = f.Coordinates.ToArray
                    Dim formerCenterPointID = TIN.forwardLeft(r)
                    ' Read before r's ToNode is overwritten below; afterwards this node is the end
                    ' of newEdge, not of r.
                    Dim formerCenterNodeID = TIN.ToNode(r)

                    'add a node at the middle coordinate
                    Dim newNodeID As Integer = TIN.addNode(edgeCoords(1).X, edgeCoords(1).Y, r)

                    'the new edge runs from the new node to the former last point of f
                    Dim newEdgeInFeature As New Feature(FeatureType.Line, {edgeCoords(1), edgeCoords(2)})
                    ' newEdge inherits r's sides, end node and forward link, so walking forward
                    ' past B continues where r used to.
                    Dim newEdge As Integer = TIN.addEdge(newEdgeInFeature, TIN.LPoly(r), TIN.RPoly(r), newNodeID, TIN.ToNode(r), TIN.NextForward(r), r)

                    'now r is shortened to end at the new node
                    Dim newEdgeFeature As New Feature(FeatureType.Line, {edgeCoords(0), edgeCoords(1)})
                    Dim newLeft As Integer = TIN.LPoly(r)
                    Dim newRight As Integer = TIN.RPoly(r)
                    Dim newFrom As Integer = TIN.FromNode(r)
                    Dim newTo As Integer = TIN.ToNode(r)
                    Dim newnF As Integer = TIN.NextForward(r)
                    Dim newnB As Integer = TIN.NextBackward(r)

                    ' Removing and inserting at r keeps the edge's index, so every stored
                    ' reference to edge r still points at it.
                    edgefs.Features.RemoveAt(r)
                    edgefs.Features.Insert(r, newEdgeFeature)
                    TIN.LPoly(r) = newLeft
                    TIN.RPoly(r) = newRight
                    TIN.FromNode(r) = newFrom
                    TIN.ToNode(r) = newNodeID
                    ' r now leads straight into newEdge; its start node, sides and backward link
                    ' keep their values.
                    TIN.NextForward(r) = newEdge
                    TIN.NextBackward(r) = newnB
                    'also, the __nextbackward value for formerCenterPoint and the __nodeEdge value for newTo need to be reset
                    'the former center Point goes from 'r' to 'newEdge' for its neighbor.
                    If TIN.NextForward(formerCenterPointID) = r Then
                        TIN.NextForward(formerCenterPointID) = newEdge
                    ElseIf TIN.NextBackward(formerCenterPointID) = r Then
                        TIN.NextBackward(formerCenterPointID) = newEdge
                    Else
                        Return Nothing
                    End If
                    'set the new to node's edge to newEdge, as this is a forward edge for the node
                    TIN.nodeEdge(formerCenterNodeID) = newEdge

                Else
                    ' Only edges with two or three coordinates pass; any longer edge ends the
                    ' build with Nothing.
                    Return Nothing
                End If
            End If
        Next
        edgefs = Nothing

        'fix all null poly values (boundaries)
        Dim i As Integer = 0
        ' The condition stops the scan as soon as the list has an entry, so only the first edge
        ' with a -1 side is recorded (twice if both sides are -1), and nothing is scanned if
        ' pNullPolyEdge already holds an entry.
        While TIN.pNullPolyEdge.Count = 0 And i < TIN.numEdges
            If TIN.LPoly(i) = -1 Then
                TIN.pNullPolyEdge.Add(i)
            End If
            If TIN.RPoly(i) = -1 Then
                TIN.pNullPolyEdge.Add(i)
            End If
            i += 1
        End While

        TIN.nodeFS.InitializeVertices()
        TIN.edgeFS.InitializeVertices()

        TIN.updateNodeIndex(False)
        TIN.prj = polyFS.Projection

        If Not P Is Nothing Then P.finishTask("")
        TIN.edgeFS.Features.ResumeEvents()
        TIN.nodeFS.Features.ResumeEvents()
        Return TIN
    End Function


    '''<remarks>Used to build a topology list (DCEL) for polygons</remarks>
    Public Shared Function buildDCELfromPolyFS(ByVal polyFS As FeatureSet, Optional ByVal P As ProgressTracker = Nothing, Optional ByVal decimalPrecision As Integer = -1, Optional ByVal reportInterval As Integer = 10000) As DoublyConnectedEdgeList

        ' Same four steps as buildTINfromPolyFS, without splitting three-coordinate edges.
        Dim ptInfo() As FSptInfo
        Dim ptExtraInfo() As cTopoBuilder.ExtraPointInfo
        Dim ptTree As New twoDTree
        Dim DCEL As New DoublyConnectedEdgeList
        'get the point information and tree for the grid
        Dim tBuilder As New cTopoBuilder

        If Not P Is Nothing Then P.initializeTask("Building topology table...")

        ptInfo = FStoPtIndex(polyFS, P, decimalPrecision)
        DCEL.initPolyStartEdges(polyFS.NumRows - 1)
        ptExtraInfo = Nothing

        'building the DCEL contains the following processes
        '1.  Build the tree
        tBuilder.BuildDCEL_IndexPoints(ptInfo, ptExtraInfo, ptTree, P, reportInterval)
        '2.  Find the nodes
        tBuilder.BuildDCEL_GetNodes(ptInfo, ptExtraInfo, ptTree, DCEL, P, reportInterval)
        '3.  Find the edges
        tBuilder.BuildDCEL_GetEdges(ptInfo, ptExtraInfo, ptTree, DCEL, polyFS, P, reportInterval)
        '4.  Re-order the edges
        tBuilder.BuildDCEL_ReprocessEdges(ptInfo, ptExtraInfo, ptTree, DCEL, P, reportInterval)

        'fix all null poly values (boundaries)
        Dim i As Integer = 0
        ' The scan stops as soon as the list has an entry, so only the first edge with a -1 side
        ' is recorded (twice if both sides are -1), and nothing is scanned if pNullPolyEdge
        ' already holds an entry.
        While DCEL.pNullPolyEdge.Count = 0 And i < DCEL.numEdges
            If DCEL.LPoly(i) = -1 Then
                DCEL.pNullPolyEdge.Add(i)
            End If
            If DCEL.RPoly(i) = -1 Then
                DCEL.pNullPolyEdge.Add(i)
            End If
            i += 1
        End While


        DCEL.nodeFS.InitializeVertices()
        DCEL.edgeFS.InitializeVertices()
        DCEL.prj = polyFS.Projection

        If Not P Is Nothing Then P.finishTask("")
        Return DCEL
    End Function


    '''Computational Geometry Note:  indexing the points is not considered to be an integral part of the topology-building algorithm.  Most recent implementation thus uses the FSptInfo array as 'given' (or handled separately/by another routine).
    Private Structure ExtraPointInfo
        ''' <summary>Extra value to help indexing in the point tree.</summary>
        Dim treeNodeID As Integer
        ''' <summary>Used to check if the point has already been assigned to a node within a DCEL structure.</summary>
        Dim AlreadyProcessed As Boolean
        ''' <summary>Contains the nodeID this point's to be assigned to, -1 if a node hasn't yet been assigned.</summary>
        Dim NodeID As Integer
    End Structure

    ''' <summary>
    ''' Pairs a sort key with a payload; ReprocessEdges uses a node ID as key and an edge ID as
    ''' payload.
    ''' </summary>
    Private Class TwoInts
        Public IndexForSorting As Integer
        Public OtherIntValue As Integer
        Public Sub New(ByVal IDforSort As Integer, ByVal otherInt As Integer)
            IndexForSorting = IDforSort
            OtherIntValue = otherInt
        End Sub
    End Class

    ''' <summary>
    ''' Compares on the key only. List.Sort is not stable, so entries with equal keys come out in no
    ''' guaranteed order, which is why ReprocessEdges searches a whole run of equal keys.
    ''' </summary>
    Private Class TwoIntComparer
        Implements IComparer(Of TwoInts)

        Function Compare(x As TwoInts, y As TwoInts) As Integer Implements IComparer(Of TwoInts).Compare
            Return x.IndexForSorting.CompareTo(y.IndexForSorting)
        End Function
    End Class

    ''' <summary>Builds a two-dimensional tree of the points.  This is step 1 of 4 for the BuildDCEL method.</summary>
    ''' <remarks></remarks>
    Private Sub BuildDCEL_IndexPoints(ByRef ptInfo() As FSptInfo, ByRef ptExtraInfo() As cTopoBuilder.ExtraPointInfo, ByRef ptTree As twoDTree, Optional ByVal P As ProgressTracker = Nothing, Optional ByVal updateInterval As Integer = 100)

        If Not P Is Nothing Then P.initializeTask("Creating spatial index...")
        ' Sized to ptInfo and fully reset, so NodeID -1 marks a point that is not yet a node.
        ReDim ptExtraInfo(ptInfo.Length - 1)

        ' Points enter the tree in randomOrder's sequence, but each gets its own ptInfo index as
        ' user index and its treeNodeID stored under that index, so tree results map back to
        ' ptInfo.
        Dim randomIDarray() As Integer = randomOrder(ptExtraInfo.Length)
        If Not P Is Nothing Then P.setTotal(randomIDarray.Length)

        Dim pi As FSptInfo
        For i As Integer = 0 To randomIDarray.Length - 1
            pi = ptInfo(randomIDarray(i))
            ptExtraInfo(randomIDarray(i)).treeNodeID = ptTree.addPoint(pi.X, pi.Y, randomIDarray(i), -1, -1, True, True)
            ptExtraInfo(randomIDarray(i)).AlreadyProcessed = False
            ptExtraInfo(randomIDarray(i)).NodeID = -1

            If (i + 1) Mod updateInterval = 0 Then If Not P Is Nothing Then P.setCompleted(i + 1)
        Next

        If Not P Is Nothing Then P.finishTask("")
    End Sub

    ''' <summary>Returns the nodes for a DCEL.  This is step 2 of 4 in the BuildDCEL method's process.  The method works by first and last points of each section of coincident points, and returning nodes for those points.  The point information array, the point index, and DCEL are all changed by virtue of ByRef passages.</summary>
    ''' <remarks></remarks>
    Private Sub BuildDCEL_GetNodes(ByRef ptInfo() As FSptInfo, ByRef ptExtraInfo() As cTopoBuilder.ExtraPointInfo, ByRef ptTree As twoDTree, ByRef DCEL As DoublyConnectedEdgeList, Optional ByVal P As ProgressTracker = Nothing, Optional ByVal updateInterval As Integer = 100, Optional ByVal precision As Double = 0)
        '1.  Scan the pointInfo array.
        'For the first point:
        Dim lastNullPt As Integer
        Dim ptsOnThisLine As Integer

        If Not P Is Nothing Then
            P.initializeTask("Creating nodes...")
            P.setTotal(ptInfo.Length)
        End If

        lastNullPt = 0
        ptsOnThisLine = 0

        For i As Integer = 0 To ptInfo.Length - 1

            If Not ptExtraInfo(i).NodeID = -1 Then 'this point has already been processed
                ptsOnThisLine += 1
            Else
                ' A point already holding a NodeID was tagged through a coincident point made a
                ' node earlier, and is only counted here.
                If isNode(i, ptInfo, ptExtraInfo, ptTree, precision) Then
                    addNode(DCEL, i, ptInfo, ptExtraInfo, ptTree)
                    ptsOnThisLine += 1
                End If
            End If


            '2.  Check whether this point ends the current polyline part.
            'For 2 coincident points to be en-node and ex-node for the same polyline PART, the two have to be neighbors.
            Dim endIFlinebreak As Boolean = False
            ' Parts are recognised by a change of ShpID or PartNum from one point to the next, so
            ' ptInfo must hold each part's points contiguously.
            If i = ptInfo.Length - 1 Then
                endIFlinebreak = True
            ElseIf Not ptInfo(i + 1).ShpID = ptInfo(i).ShpID Or Not ptInfo(i + 1).PartNum = ptInfo(i).PartNum Then
                endIFlinebreak = True
            End If
            If endIFlinebreak Then
                ' A part in which no point became a node gets its first point made a node, because
                ' createEdgesForPart walks a part from node to node and needs at least one.
                If ptsOnThisLine = 0 Then
                    ' there were no 'interior' points for this line (its only points were the first and last points, so the first and the last point are coincident, and have to be made a node for this line)
                    addNode(DCEL, lastNullPt, ptInfo, ptExtraInfo, ptTree)
                End If
                ' i + 1 is the first index of the next part.
                lastNullPt = i + 1
                ptsOnThisLine = 0
            End If


            If Not P Is Nothing Then
                If ((i + 1) Mod updateInterval = 0) Then P.setCompleted(i + 1)
            End If
        Next

        If Not P Is Nothing Then P.finishTask("")
    End Sub

    ''' <summary>
    ''' Step 3: builds each part's edges between its consecutive nodes.
    ''' </summary>
    Private Sub BuildDCEL_GetEdges(ByRef ptInfo() As FSptInfo, ByRef ptExtraInfo() As cTopoBuilder.ExtraPointInfo, ByRef ptTree As twoDTree, ByRef DCEL As DoublyConnectedEdgeList, ByVal inPolyFS As FeatureSet, Optional ByVal P As ProgressTracker = Nothing, Optional ByVal updateInterval As Integer = 100)
        'step three is to find the edges
        ' 1.  create an arraylist of nodedges - this stores the list of edges incident to each node
        'nodeEdges is the arraylist that stores the adjacent edges for each node
        Dim nodeEdges() As ArrayList
        ' One list per node of the edges touching it, used by edgeExists to find an edge already
        ' made from the other side.
        ReDim nodeEdges(DCEL.numNodes - 1)
        For i As Integer = 0 To DCEL.numNodes - 1
            nodeEdges(i) = New ArrayList
        Next

        Dim prevShpID As Integer
        Dim prevLineID As Integer
        Dim shpID As Integer
        Dim lineID As Integer

        If Not P Is Nothing Then
            P.initializeTask("Retrieving edges...")
            P.setTotal(ptInfo.Length)
            P.changeSubText("Vertex ")
        End If


        ' ptInfo must hold at least one point. createEdgesForPart runs once per part, at that
        ' part's first index.
        prevShpID = ptInfo(0).ShpID
        prevLineID = ptInfo(0).PartNum
        createEdgesForPart(0, ptInfo, ptExtraInfo, ptTree, DCEL, inPolyFS, nodeEdges, P)
        For i As Integer = 1 To ptInfo.Length - 1
            shpID = ptInfo(i).ShpID
            lineID = ptInfo(i).PartNum
            'also any new polyline or polyline part starts a new set of edges to create the clockwise and ccw-most edge for each point
            If Not shpID = prevShpID Or Not lineID = prevLineID Then
                prevShpID = shpID
                prevLineID = lineID

                createEdgesForPart(i, ptInfo, ptExtraInfo, ptTree, DCEL, inPolyFS, nodeEdges, P)
            End If

            If Not P Is Nothing Then
                If ((i + 1) Mod updateInterval = 0) Then P.setCompleted(i + 1)
            End If
        Next
        If Not P Is Nothing Then P.finishTask("")
    End Sub

    '''<remarks>Edges - like lines - are a position and an orientation.  For all new edges, the 'left' side is not defined until the next orientation can be determined.  In a complicated dataset, there will be edge segments that occur multiple times that do not form any Leaf and thus any left/right (thiessen polygon defined by an oriented line)
    ''' 
    ''' 1. Re-order the edges.
    ''' 2. Retrieve their inter-edge orientation using the NextEdgeCCWaroundX method, end result:  Next_L edge and Prev_value for each edge.  Prev_L _L and Next_L _L are undefined for new edges and Next_L_C is undefined.</remarks>
    '''<param name="DCEL">The cTriangularNetwork for which the Next_C and Next_L_L values for the edges need to be retrieved.</param>
    Private Sub BuildDCEL_ReprocessEdges(ByRef ptInfo() As FSptInfo, ByRef ptExtraInfo() As ExtraPointInfo, ByRef ptTree As twoDTree, ByRef DCEL As DoublyConnectedEdgeList, Optional ByVal PTracker As ProgressTracker = Nothing, Optional ByVal updateInterval As Integer = 100)

        'updating the next backward edge for the endpoint of each backward edge
        'this is another situation where an ordered list needs to be maintained
        'an ordered list of edges is kept and compared
        Dim backwardEdgeEndAndID As New List(Of TwoInts)
        For i As Integer = 0 To DCEL.numEdges - 1
            ' Edges still carrying LPoly -1 after step 3 were met from one polygon only; keyed by
            ' end node and sorted, all edges ending at one node form a single run.
            If DCEL.LPoly(i) = -1 Then
                backwardEdgeEndAndID.Add(New TwoInts(DCEL.ToNode(i), i))
            End If
        Next
        Dim sorter As New TwoIntComparer
        backwardEdgeEndAndID.Sort(sorter)

        Dim sortIndex As New List(Of Integer)
        For Each entry As TwoInts In backwardEdgeEndAndID
            sortIndex.Add(entry.IndexForSorting)
        Next


        Dim startOfEdge As Integer
        Dim lastIndexOfStartNode As Integer
        Dim startOfLastEdge As Integer
        Dim edgeID As Integer
        For Each backDE As TwoInts In backwardEdgeEndAndID
            edgeID = backDE.OtherIntValue
            startOfEdge = DCEL.FromNode(edgeID)
            ' Position of the last listed edge that ends where this edge starts.
            lastIndexOfStartNode = sortIndex.LastIndexOf(startOfEdge)
            startOfLastEdge = backwardEdgeEndAndID(lastIndexOfStartNode).OtherIntValue

            ' With two or more such edges, the run of equal keys is searched backwards from its
            ' last entry for the edge whose last edge counter-clockwise around the shared node is
            ' this one.
            If lastIndexOfStartNode > 0 Then
                If backwardEdgeEndAndID(lastIndexOfStartNode - 1).IndexForSorting = backwardEdgeEndAndID(lastIndexOfStartNode).IndexForSorting Then
                    'the 'startofEdge' node has at least 2 backward edges stretching away from it
                    'need to find out which one is last
                    'to do this, start at the lastindex and work back 1 index at a time.
                    Dim testIndex As Integer = lastIndexOfStartNode
                    lastIndexOfStartNode = -1
                    Dim testEdgeID As Integer
                    Dim testNextID As Integer
                    Dim cont As Boolean = True
                    While cont
                        testEdgeID = backwardEdgeEndAndID(testIndex).OtherIntValue
                        testNextID = lastEdgeCCWaroundNode(startOfEdge, testEdgeID, DCEL)
                        If testNextID = backDE.OtherIntValue Then
                            lastIndexOfStartNode = testIndex
                            cont = False
                        End If
                        If testIndex = 0 Then
                            cont = False
                        ElseIf Not backwardEdgeEndAndID(testIndex - 1).IndexForSorting = backwardEdgeEndAndID(testIndex).IndexForSorting Then
                            cont = False
                        End If
                        testIndex -= 1
                    End While
                End If
            End If
            ' This edge's NextBackward becomes the chosen edge ending at its start node.
            DCEL.NextBackward(backDE.OtherIntValue) = backwardEdgeEndAndID(lastIndexOfStartNode).OtherIntValue
        Next
    End Sub

    Private Sub createEdgesForPart(ByVal IDofPtInPart As Integer, ByRef ptInfo() As FSptInfo, ByRef ptExtraInfo() As cTopoBuilder.ExtraPointInfo, ByRef ptTree As twoDTree, ByRef DCEL As DoublyConnectedEdgeList, ByRef inPolyFS As FeatureSet, ByRef nodeEdges() As ArrayList, Optional ByVal P As ProgressTracker = Nothing, Optional ByVal updateInterval As Integer = 100, Optional ByVal errorCheckInterval As Integer = 1000000)
        'if we want to guarantee that this doesn't get in an infinite loop, go to every nth power until found a > n times or reached iterations = n.  If a < n, reached iterations should = n^2-n, and all times it'll be less than this only because of a smaller order number
        '(n+1)(n-1) - e = n^2 - n


        'first, find the first node for this part
        Dim startID As Integer
        Dim endID As Integer
        Dim lastID, i As Integer
        Dim firstNodePtID As Integer
        Dim thisID As Integer
        Dim nextID As Integer
        lastID = -1

        Dim loopCount As Integer = 0

        Dim edgecoords As List(Of Coordinate)
        Dim newC As Coordinate, newNextC As Coordinate

        Dim lastPtNumInPart, groupCount As Integer
        Dim pi As FSptInfo
        Dim firstEdgeMadeForPart() As Integer
        Dim edgeEndIsLPoly() As Boolean
        Dim firstLoop As Boolean = True
        Dim shapeID As Integer = ptInfo(IDofPtInPart).ShpID

        '4. make the edges for the unfinished ends of the network.  they need to be made from both directions.
        lastPtNumInPart = 0
        i = IDofPtInPart
        ' The first lap around the part's nextID ring counts the points holding a node; that count
        ' is the number of edges the part yields and sizes both arrays. The ring must close back
        ' on IDofPtInPart.
        Do
            If Not ptExtraInfo(i).NodeID = -1 Then
                lastPtNumInPart += 1
            End If
            i = ptInfo(i).nextID

            ' Each walk is guarded by loopCheckExit; when it signals, the method returns with the
            ' part unfinished.
            If loopCheckExit(loopCount, errorCheckInterval) Then Exit Sub


            If i = IDofPtInPart Then
                ReDim firstEdgeMadeForPart(lastPtNumInPart - 1)
                ReDim edgeEndIsLPoly(lastPtNumInPart - 1)
                loopCount = 0


                ' Edges run from node to node, so the walk has to start on a node rather than on
                ' the part's first point.
                firstNodePtID = IDofPtInPart
                Do
                    If Not (ptExtraInfo(firstNodePtID).NodeID = -1) Then
                        Exit Do
                    End If
                    firstNodePtID = ptInfo(firstNodePtID).nextID
                    If loopCheckExit(loopCount, errorCheckInterval) Then Exit Sub
                Loop
                loopCount = 0

                lastID = firstNodePtID

                Do
                    thisID = lastID
                    startID = ptExtraInfo(thisID).NodeID
                    nextID = ptInfo(thisID).nextID
                    pi = ptInfo(nextID)
                    ' The vertex right after the start node fixes the direction the edge leaves
                    ' the node; two edges leaving a node through the same neighbour vertex are
                    ' taken to be the same edge.
                    newNextC = New Coordinate(pi.X, pi.Y)
                    lastID = nextID

                    loopCount = 0
                    Do
                        If ptExtraInfo(lastID).NodeID = -1 Then
                            lastID = ptInfo(lastID).nextID
                        Else
                            Exit Do
                        End If
                        If loopCheckExit(loopCount, errorCheckInterval) Then Exit Sub
                    Loop

                    'the end node needs to be more easily accessed
                    endID = ptExtraInfo(lastID).NodeID
                    'create a linestring segment from thisID to lastID

                    If edgeExists(startID, nodeEdges(startID), newNextC.X, newNextC.Y, DCEL, firstEdgeMadeForPart(groupCount)) = True Then
                        'the edge will have already been created in this direction
                        DCEL.LPoly(firstEdgeMadeForPart(groupCount)) = ptInfo(thisID).ShpID
                        edgeEndIsLPoly(groupCount) = True

                    Else
                        edgecoords = New List(Of Coordinate)

                        i = thisID
                        newC = New Coordinate
                        newC.X = ptInfo(i).X
                        newC.Y = ptInfo(i).Y

                        edgecoords.Add(newC)
                        loopCount = 0
                        ' Collects every vertex from the start node through the next node
                        ' inclusive: ring points p0 (node), p1, p2, p3 (node) give the edge p0,
                        ' p1, p2, p3.
                        Do
                            i = ptInfo(i).nextID
                            newC = New Coordinate
                            newC.X = ptInfo(i).X
                            newC.Y = ptInfo(i).Y
                            edgecoords.Add(newC)
                            If loopCheckExit(loopCount, errorCheckInterval) Then Exit Sub
                        Loop Until i = lastID

                        Dim edgeToAdd As New Feature(FeatureType.Line, edgecoords)
                        ' A new edge has this shape on its right and -1 on its left until a
                        ' neighbouring part meets it from the other side.
                        firstEdgeMadeForPart(groupCount) = DCEL.addEdge(edgeToAdd, -1, ptInfo(i).ShpID, startID, endID, -1, -1)
                        'For the edge that starts at StartID, need to make sure it's added to startID's list of edges so that it can be checked for edge dupes.
                        nodeEdges(startID).Add(firstEdgeMadeForPart(groupCount))
                        nodeEdges(endID).Add(firstEdgeMadeForPart(groupCount))
                        DCEL.nodeEdge(startID) = firstEdgeMadeForPart(groupCount)
                        DCEL.nodeEdge(endID) = firstEdgeMadeForPart(groupCount)

                        edgeEndIsLPoly(groupCount) = False
                    End If

                    'always add the first edge for the entire shape to the point list for its shape
                    If firstLoop Then
                        DCEL(shapeID).Add(firstEdgeMadeForPart(0))
                        firstLoop = False
                    End If
                    ' groupCount starts at 0 like any Integer local and is this edge's position in
                    ' walk order, indexing both arrays.
                    groupCount += 1

                    If loopCheckExit(loopCount, errorCheckInterval) Then Exit Sub
                Loop While Not (lastID = firstNodePtID)

                Dim ip1 As Integer
                ' Links each edge to the one after it around the part, wrapping the last to the
                ' first: with three edges, 0 to 1, 1 to 2 and 2 to 0. An edge this part reused
                ' from the other side stores the link as NextBackward, one it created stores it as
                ' NextForward.
                For ip As Integer = 0 To firstEdgeMadeForPart.Length - 1
                    If ip = 0 Then
                        ip1 = firstEdgeMadeForPart.Length - 1
                    Else
                        ip1 = ip - 1
                    End If
                    Dim whichPair As Integer
                    If ip = firstEdgeMadeForPart.Length - 1 Then
                        whichPair = 0
                    Else
                        whichPair = ip + 1
                    End If

                    'ip1 is the next backward edge for whichpair
                    If edgeEndIsLPoly(ip) Then
                        DCEL.NextBackward(firstEdgeMadeForPart(ip)) = firstEdgeMadeForPart(whichPair)
                    Else
                        DCEL.NextForward(firstEdgeMadeForPart(ip)) = firstEdgeMadeForPart(whichPair)
                    End If
                Next

                'exit the loop -- leave the method, and don't check for another edge
                Exit Do
            End If
        Loop
    End Sub

    Private Function edgeExists(ByVal nodeID As Integer, ByVal edgeList As ArrayList, ByVal adjacentPointX As Double, ByVal adjacentPointY As Double, ByRef DCEL As DoublyConnectedEdgeList, ByRef duplicateEdgeID As Integer) As Boolean
        'instead of removing the edge (a processing-intensive endeavor), can just check for previous methods

        Dim edgeExisted As Boolean = False

        For Each earlyEdgeID As Integer In edgeList
            Dim earlyEdge As Feature = DCEL.edgeFS.GetFeature(earlyEdgeID)

            'make sure this edge starts at NodeID
            If DCEL.FromNode(earlyEdgeID) = nodeID Then
                Dim adjacentCoord As Coordinate = earlyEdge.Coordinates.Item(1)
                If adjacentCoord.X = adjacentPointX And adjacentCoord.Y = adjacentPointY Then
                    'the only interesting case is when equal (done):  in this case, you can pass these earlyEdgeID, pointlistA, and pointListB as the 'duplicate' edge and tell the 'forward' and 'backward' direction to store the full edge there.
                    'set the value of the forward edge to the duplicate edge ID
                    edgeExisted = True
                    duplicateEdgeID = earlyEdgeID
                End If
            End If
            If DCEL.ToNode(earlyEdgeID) = nodeID Then
                'make sure this edge ends at NodeID
                'if this edge is the same edgestep as 'earlyEdgeID', then the coordinates at the points must be the same.
                Dim adjacentCoord As Coordinate = earlyEdge.Coordinates.Item(earlyEdge.NumPoints - 2)
                If adjacentCoord.X = adjacentPointX And adjacentCoord.Y = adjacentPointY Then
                    'the only interesting case is when equal (done):  in this case, you can pass these earlyEdgeID, pointlistA, and pointListB as the 'duplicate' edge and tell the 'forward' and 'backward' direction to store the full edge there.
                    'set the value of the forward edge to the duplicate edge ID
                    edgeExisted = True
                    duplicateEdgeID = earlyEdgeID
                End If
            End If


        Next

        ' Every listed edge is checked and the last match wins; duplicateEdgeID is written only on
        ' a match and otherwise keeps the caller's value.
        Return edgeExisted


    End Function


    ''' <summary>Returns the LAST point on the line as defined by a number of points with equal coordinates.  If the inpoint is the last point, this method should return the point's ID.</summary>
    ''' <param name="inPtID">The original point ID to be tested</param>
    ''' <param name="ptInfo">The information array</param>
    ''' <returns>integer</returns>
    ''' <remarks></remarks>
    Private Function secondPointOnLine(ByVal inPtID As Integer, ByRef ptInfo() As FSptInfo, ByRef extraInfo() As cTopoBuilder.ExtraPointInfo, ByRef ptTree As twoDTree) As Integer
        'passing ptExtraInfo ByRef to the method decreases computational intensity; passing ptExtraInfo ByVal to the method increases computational intensity
        'uses the prevInPt to get the first of a group of points - [insert the meat] - until the last of the group of points
        Dim currentPt As Integer = inPtID
        Dim nextPt As Integer = ptInfo(currentPt).prevID

        ' Walks backwards through prevID while sameSegment holds and stops on returning to inPtID,
        ' so a ring where every step matches ends after one lap.
        While (Not nextPt = inPtID) And sameSegment(currentPt, nextPt, ptInfo, extraInfo, ptTree)
            currentPt = nextPt
            nextPt = ptInfo(currentPt).prevID
        End While

        Return currentPt
    End Function

    ''' <summary>tests if the point is a node (via the point trees).</summary>
    ''' <param name="ptID">The original point ID to be tested</param>
    ''' <param name="ptInfo">The information array for that point.</param>
    ''' <returns>integer</returns>
    ''' <remarks></remarks>
    Private Function isNode(ByVal ptID As Integer, ByRef ptInfo() As FSptInfo, ByRef extraInfo() As cTopoBuilder.ExtraPointInfo, ByRef ptTree As twoDTree, Optional ByVal precision As Double = 0) As Boolean
        'three cases
        '1.  more than one coincident point - it is a node
        '2.  no coincident points - it is not a node
        '3.  single point coincident to ptID, thus:
        '   find the next and previous points of ptID
        '       find any coincident points for these points and test if either of them is linked to the single coincident point - if it's neither it is a node

        Dim nextC, prevC As Integer
        'for node identification, the preC and nextC point arrays will be arrays of the preceding and following coordinate that are coincident to, respectively, the prevC and nextC coordinate and are the coordinates that form the shortest angle with the nextC or the prevC point, respectively.


        'find all coincident points
        Dim numCoincident As Integer = ptTree.numCoincident(extraInfo(ptID).treeNodeID, False, precision)

        ' More than one coincident point means three or more vertices share this location, always
        ' a node; none means only this ring passes through.
        If numCoincident > 1 Then
            Return True
        ElseIf numCoincident = 0 Then
            Return False
        ElseIf numCoincident = 1 Then
            ' With exactly one partner, the point lies inside a shared boundary only if its
            ' previous and next points also coincide with points linked to that partner; if either
            ' side diverges, the boundary splits here and the point is a node.
            Dim otherCoincPoints As Integer()
            Dim otherCoincPtID As Integer
            Dim otherPtInfoIndex As Integer
            'grab the only coincident point, call it preID or nextID as appropriate
            Dim OCPID As Integer() = ptTree.coincidentPoints(extraInfo(ptID).treeNodeID, False, precision)
            otherPtInfoIndex = ptTree.nodeInformation(OCPID(0)).UserIndex
            prevC = ptInfo(ptID).prevID

            'test if the coincident point is the previous or the next point - if the coincident point is neither, it is not a node
            otherCoincPoints = ptTree.coincidentPoints(extraInfo(prevC).treeNodeID, False, precision)

            If otherCoincPoints Is Nothing Then
                'the only point coincident to the previous point is this point - isInside - this is a node, return true;
                Return True
            ElseIf otherCoincPoints.Length = 0 Then
                'the only point coincident to the previous point is this point - isInside - this is a node, return true
                Return True
            Else
                'if the only point coincident to this point is neither the prevID or nextID, then return true
                Dim prevOCFound As Boolean = False
                For i As Integer = 0 To otherCoincPoints.Length - 1
                    otherCoincPtID = ptTree.nodeInformation(otherCoincPoints(i)).UserIndex
                    If ptInfo(otherCoincPtID).nextID = otherPtInfoIndex Then
                        prevOCFound = True
                    End If
                    If ptInfo(otherCoincPtID).prevID = otherPtInfoIndex Then
                        prevOCFound = True
                    End If
                Next
                If prevOCFound = False Then
                    Return True
                Else
                    'repeat this cascade, this time with the nextPT
                    nextC = ptInfo(ptID).nextID

                    otherCoincPoints = ptTree.coincidentPoints(extraInfo(nextC).treeNodeID, False, precision)
                    If otherCoincPoints Is Nothing Then
                        Return True
                    ElseIf otherCoincPoints.Length = 0 Then
                        'the only coincident point to this point is the next point
                        Return True
                    Else
                        'if the only point coincident to this point is neither the prevID or nextID, then return true
                        Dim nextOCFound As Boolean = False
                        For i As Integer = 0 To otherCoincPoints.Length - 1
                            otherCoincPtID = ptTree.nodeInformation(otherCoincPoints(i)).UserIndex
                            If ptInfo(otherCoincPtID).nextID = otherPtInfoIndex Then
                                nextOCFound = True
                            End If
                            If ptInfo(otherCoincPtID).prevID = otherPtInfoIndex Then
                                nextOCFound = True
                            End If
                        Next
                        If nextOCFound = False Then
                            Return True
                        Else
                            Return False
                        End If
                    End If
                End If
            End If
        ElseIf numCoincident < 0 Then
            ' A negative count shows a message box and then returns False, the function's default
            ' value.
            MsgBox("Your momma smokes weed!")
        End If
    End Function

    Private Function sameSegment(ByVal Pt1ID As Integer, ByVal Pt2ID As Integer, ByRef ptInfo() As FSptInfo, ByRef extraInfo() As cTopoBuilder.ExtraPointInfo, ByRef ptTree As twoDTree) As Boolean

        Dim ptNode1 As Integer = extraInfo(Pt1ID).treeNodeID
        Dim ptNode2 As Integer = extraInfo(Pt2ID).treeNodeID

        'three possible cases:
        '1. Neither Pt1 nor Pt2 are coincident with any other point.
        '2.  Pt1 is coincident with one other point, and that point is Pt2
        '3.  Pt1 is coincident with 2 or more points, or Pt1 is coincident with 1 other point, which is not Pt2
        Dim numCoincident1, numCoincident2 As Integer
        ' Both points uncoincident means a stretch used by one ring only; both with a single
        ' partner is a shared stretch when the partners are in the same shape and adjacent; every
        ' other mix ends the segment.
        numCoincident1 = ptTree.numCoincident(ptNode1, False, 0)
        numCoincident2 = ptTree.numCoincident(ptNode2, False, 0)
        If numCoincident1 = 0 Then
            If numCoincident2 = 0 Then
                Return True
            Else
                Return False
            End If
        ElseIf numCoincident1 = 1 Then
            If numCoincident2 = 1 Then

                'succinctly: if the points are both each others' neighbors
                'the features must be NearlySame.  If they are not, each is the other's nearest coincident point

                Dim coincPointN1(), coincPointN2() As Integer
                Dim coincPoint1, coincPoint2 As Integer
                Dim coincPtInfo1, coincPtInfo2 As FSptInfo
                coincPointN1 = ptTree.coincidentPoints(ptNode1, False, 0)
                coincPointN2 = ptTree.coincidentPoints(ptNode2, False, 0)
                coincPoint1 = ptTree.nodeInformation(coincPointN1(0)).UserIndex
                coincPoint2 = ptTree.nodeInformation(coincPointN2(0)).UserIndex
                coincPtInfo1 = ptInfo(coincPoint1)
                coincPtInfo2 = ptInfo(coincPoint2)

                If coincPtInfo1.ShpID = coincPtInfo2.ShpID Then
                    If coincPtInfo1.nextID = coincPoint2 Or coincPtInfo1.prevID = coincPoint2 Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    Private Sub addNode(ByRef DCEL As DoublyConnectedEdgeList, ByVal ptID As Integer, ByRef PtInfo() As FSptInfo, ByRef ptExtraInfo() As cTopoBuilder.ExtraPointInfo, ByRef ptTree As twoDTree)

        'create a node with the coordinate at this point, and assign its nodeID to all points coincident to ptID
        'if the point has a ID of -1 for a back edge, then this makes a dangling node
        Dim ptPt As FSptInfo = PtInfo(ptID)
        ' ptExtra is a copy of the structure and is only read for treeNodeID; writes go straight
        ' to the array.
        Dim ptExtra As cTopoBuilder.ExtraPointInfo = ptExtraInfo(ptID)
        Dim tempC As New Coordinate
        tempC.X = ptPt.X
        tempC.Y = ptPt.Y
        Dim n As New Feature(tempC)
        ' Taken before AddFeature, so it equals the index the new node receives.
        Dim newNodeID As Integer = DCEL.numNodes
        DCEL.nodeFS.AddFeature(n)
        Dim nodeID As Integer = DCEL.numNodes - 1

        Dim coincPts() As Integer
        Dim coincPointID As Integer
        coincPts = ptTree.coincidentPoints(ptExtra.treeNodeID, True, 0)
        ' Every point at this location gets the new node ID, so GetNodes counts them as done
        ' instead of making another node.
        For i As Integer = 0 To coincPts.Length - 1
            coincPointID = ptTree.nodeInformation(coincPts(i)).UserIndex
            ptExtraInfo(coincPointID).NodeID = newNodeID
        Next

    End Sub

    ''' <summary>Returns the last edge (with respect to time) for the given node when passed the node's index and any edge incidents to the node; returns -1 if there is no previous edge (dangling node).</summary>
    ''' <param name="nodeID">The ID of the node for the 'last edge' being sought.  If the node is incorrectly specified (not incident to the edge), method can return any value.</param>
    ''' <param name="edgeID">An edge incidents to the node - any edge works.</param>
    ''' <returns>integer</returns>
    ''' <remarks>Code should be checked to ensure that it works both for nodes for dangle/isolated cases, and for topologically complete nodes that have a cyclic edge list.</remarks>
    Private Function lastEdgeCCWaroundNode(ByVal nodeID As Integer, ByVal edgeID As Integer, ByVal DCEL As DoublyConnectedEdgeList) As Integer
        'code works for a dangle case - it also works for the only-one-ending case.
        If edgeID = -1 Then
            Return -1
        End If
        Dim pastEdgeID As Integer
        Dim startEdgeID As Integer = edgeID
        Dim tempEdgeID As Integer = startEdgeID
        'this do-while is to properly handle dangling and single node cases where at one node, more than one edge contain the node as ToNode and FROMNode
        Do
            pastEdgeID = tempEdgeID
            tempEdgeID = nextEdgeCCWaroundNode(nodeID, tempEdgeID, DCEL)
            If Not (tempEdgeID = -1) Then
                If (DCEL.ToNode(tempEdgeID) = nodeID) AndAlso (DCEL.FromNode(tempEdgeID) = nodeID) Then
                    'reset temp and past edges to before adjustment
                    'this only happens when there are >=2 branching edges from one node
                    pastEdgeID = tempEdgeID
                    tempEdgeID = startEdgeID
                End If
            End If
        Loop Until tempEdgeID = -1 Or tempEdgeID = startEdgeID

        Return pastEdgeID
    End Function

    ''' <summary>Returns the next edge (with respect to time) for the given node when passed the node's index and any edge incidents to the node; returns -1 if the edge is not incident to the node.</summary>
    ''' <param name="nodeID">The ID of the node for the 'next edge' being sought.  If the node is incorrectly specified (not incident to the edge), method returns -1.</param>
    ''' <param name="edgeID">An edge incidents to the node - any edge works.</param>
    ''' <returns>integer</returns>
    ''' <remarks>Code should be checked to ensure that it works both for nodes for dangle/isolated cases, and for topologically complete nodes that have a cyclic edge list.</remarks>
    Private Function nextEdgeCCWaroundNode(ByVal nodeID As Integer, ByVal edgeID As Integer, ByVal DCEL As DoublyConnectedEdgeList) As Integer
        ' ToNode is tested first, so an edge with both ends at the node always follows
        ' NextForward.
        If DCEL.ToNode(edgeID) = nodeID Then
            Return DCEL.NextForward(edgeID)
        ElseIf DCEL.FromNode(edgeID) = nodeID Then
            Return DCEL.NextBackward(edgeID)
        Else
            Return -1
        End If
    End Function

End Class
