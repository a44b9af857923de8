' Lets the user edit simplified line features with the mouse and save the results. Mouse moves
' find the vertex nearest the cursor through the point index and set highlight graphics, which the
' Paint handler draws. Mouse-up passes the click to an expand, collapse, Tutic point,
' smooth-expand or test handler, chosen by mouseMode. Expand and collapse replace a feature's
' node-ID list and rebuild its coordinates from its simpleTreeNode list. Tutic and smooth-expand
' move coordinates directly and mark the feature vertices_adjusted, which from then on blocks the
' tree-based edits for it. Each edit rebuilds the point index before refreshing the error metrics,
' and the results can be saved as shapefiles or as a serialized slice.
Imports TalneTro.BKMath
Imports TalneTro.Spatial
Imports TalneTro.Spatial.BKGeom
Imports TalneTro.Feedback
Imports TalneTro.dsUtils.conversion
Imports TalneTro.dsUtils.Drawing
Imports System.IO
Imports DotSpatial.Data
Imports DotSpatial.Symbology
Imports DotSpatial.Controls
Imports DotSpatial.Topology
Imports TalneTro
Imports SpatialIndexing
Imports topology

Partial Public Class frmSimplification
    Inherits System.Windows.Forms.Form

#Region "enumerations"

#End Region

#Region "controls"
#End Region

#Region "form-level variables"

#End Region
#Region "form resizing code"

#End Region

#Region "form methods"

    ''' <summary>
    ''' Splits a point-index node record into a feature index and a vertex position, then reads that
    ''' vertex's coordinate from the simplified feature set. nodeXY is assigned only when vertexID
    ''' is below the length of the feature's node-ID list; otherwise the caller's variable keeps the
    ''' value it had.
    ''' </summary>
    Private Sub getVertexInfo(ByVal nodeInf As twoDTree.NodeInfo, ByRef featID As Integer, ByRef vertexID As Integer, ByRef nodeXY As geoPoint)
        featID = nodeInf.ShapeIndex
        vertexID = nodeInf.PointIndex

        Dim fs As FeatureSet = smplEdgeLayer.DataSet
        If vertexID < nodeIDList(featID).Count Then nodeXY = geo(fs.GetFeature(featID).Coordinates(vertexID))
    End Sub

    ''' <summary>
    ''' Rebuilds the hover highlights and then repaints. The nearest vertex is highlighted while
    ''' expandable node graphics exist, and the nearest collapsible segment while collapsible
    ''' segment graphics exist. mouseLocation is stored on every move because Paint centres the
    ''' reference circle on it.
    ''' </summary>
    Private Sub mapMain_MouseMove(sender As Object, e As MouseEventArgs) Handles mapMain.MouseMove


        Dim mouseXY As Coordinate = mapMain.PixelToProj(New System.Drawing.Point(e.X, e.Y)) 'map location of mouse click
        mouseLocation = geo(mouseXY)
        'determine closest point to mouse
        If expandableNodeGraphics.Count > 0 Then
            ' The lookup uses the projected cursor position, so the highlight snaps to whichever
            ' indexed vertex is closest, in any feature.
            Dim nodeInf = ptIndex.nodeInformation(ptIndex.nearestNodeID(mouseXY.X, mouseXY.Y, False))
            Dim featID As Integer
            Dim vertexID As Integer
            Dim nodeXY As geoPoint
            getVertexInfo(nodeInf, featID, vertexID, nodeXY)

            ' lastNodeXY belongs to this highlight, so it is rebuilt only when the nearest vertex
            ' changes.
            If nodeXY <> lastNodeXY Then
                If featID < nodeIDList.Count AndAlso vertexID < nodeIDList(featID).Count Then
                    ' Size 7 with a transparent fill draws a ring around the node markers, which
                    ' are sizes 3 to 5.
                    nearestNodeGraphic = New PointGraphic(featID, nodeXY, System.Drawing.Color.Red, System.Drawing.Color.Transparent, 7)
                    lastNodeXY = nodeXY
                End If
            End If
        End If

        If collapsibleSegGraphics.Count > 0 Then 'determine closest segment to mouse
            Dim nodeInf = ptIndex.nodeInformation(ptIndex.nearestNodeID(mouseXY.X, mouseXY.Y, False))
            Dim featID As Integer
            Dim vertexID As Integer
            Dim nodeXY As geoPoint
            getVertexInfo(nodeInf, featID, vertexID, nodeXY)
            ' The segment is worked out on every move, as the cursor can cross to the other side of
            ' the same vertex. A feature whose vertices were moved by hand no longer follows its tree.
            If simpState(featID) <> eSimpState.vertices_adjusted Then
                Dim featTree As List(Of modSegmentCollapse.simpleTreeNode) = ST(featID)
                Dim lineNodeIDs As List(Of Integer) = nodeIDList(featID)
                ' Both neighbours are read, so only interior vertices qualify. Over an end vertex,
                ' nearestSegGraphic keeps whatever it held before.
                If vertexID < lineNodeIDs.Count - 1 And vertexID > 0 Then
                    Dim triIndex As Integer
                    Dim segXY As geoPoint = featTree(lineNodeIDs(vertexID)).XY
                    Dim xy1 As geoPoint = featTree(lineNodeIDs(vertexID - 1)).XY
                    Dim xy2 As geoPoint = featTree(lineNodeIDs(vertexID + 1)).XY
                    ' nearSegXY is the point on the chord between the two neighbours that lies
                    ' nearest the vertex. The line from the vertex to it divides the area into the
                    ' side of the next neighbour and the side of the previous one.
                    Dim nearSegXY As geoPoint = BKGeom.nearPtOnLineSeg(segXY, xy1, xy2)
                    ' If the cursor is on the same side as xy2, the segment from this vertex to
                    ' the next one (triangle vertexID) is chosen. Otherwise the endpoints shift
                    ' back one, giving the segment from the previous vertex (triangle vertexID -
                    ' 1). For example, at vertex 4 with the cursor toward vertex 3, triIndex is 3
                    ' and the line runs from vertex 3 to vertex 4. handleCollapse makes the same
                    ' test, so a click collapses the segment that is highlighted.
                    If BKGeom.pointRightOfLine(segXY, nearSegXY, geo(mouseXY), True) = BKGeom.pointRightOfLine(segXY, nearSegXY, xy2, True) Then
                        triIndex = vertexID
                    Else
                        triIndex = vertexID - 1
                        xy2 = segXY
                        segXY = xy1
                    End If
                    If featID < nodeIDList.Count AndAlso vertexID < nodeIDList(featID).Count Then
                        ' A segment whose triangle is not collapsible clears the highlight, so
                        ' hovering over it shows nothing.
                        If isCollapsible(featTree, lineNodeIDs, triIndex) Then
                            nearestSegGraphic = New LineGraphic(featID, segXY, xy2, System.Drawing.Color.DarkTurquoise, 5)
                        Else
                            nearestSegGraphic = Nothing
                        End If
                    End If
                End If
            End If
        End If

        ' Paint redraws every overlay from the graphic fields, so the highlights set above appear
        ' only after this call.
        mapMain.Invalidate() 'seems to have the effect of calling mapMain_Paint
    End Sub

    ''' <summary>
    ''' Returns one orange line for each interior position i whose triangle is collapsible. The line
    ''' runs from node i to node i + 1, using realXY. This matches the mouse-move convention, where
    ''' triangle i maps to the segment after vertex i. Features in vertices_adjusted state, and
    ''' lines with fewer than three nodes, yield an empty list.
    ''' </summary>
    Private Function getCollapsibleSegGraphics(featID As Integer) As List(Of LineGraphic)
        Dim out As New List(Of LineGraphic)
        Dim tree As List(Of modSegmentCollapse.simpleTreeNode) = ST(featID)
        Dim lineNodeIDs As List(Of Integer) = nodeIDList(featID)

        If simpState(featID) = eSimpState.vertices_adjusted Then Return out '5/10/2013

        Dim lineFeat As Feature = smplEdgeLayer.DataSet.GetFeature(featID)
        'determine if triangle centered on point i is collapsible. 

        For i = 1 To lineNodeIDs.Count - 2
            If isCollapsible(tree, lineNodeIDs, i) Then
                Dim node1 As modSegmentCollapse.simpleTreeNode = tree(lineNodeIDs(i))
                Dim node2 As modSegmentCollapse.simpleTreeNode = tree(lineNodeIDs(i + 1))
                Dim lineGr As New LineGraphic(featID, node1.realXY, node2.realXY, System.Drawing.Color.DarkOrange, 3)
                out.Add(lineGr)
            End If
        Next
        Return out
    End Function

    ''' <summary>
    ''' Builds a marker for each interior vertex. For vertices_adjusted features, the feature's
    ''' current coordinates are drawn in chartreuse, because its node IDs no longer describe the
    ''' line. For other features, each node is classed by comparing its node ID with its neighbours'
    ''' IDs. Higher than both gives sea green, size 5; lower than both gives pale violet red, size
    ''' 4; anything else gives dark gray, size 3. For example, the IDs 2, 9, 5 make the middle node
    ''' sea green.
    ''' </summary>
    Private Function getExpandableNodeGraphics(featID As Integer, Optional maxDisplacement As Double = -1, Optional minPts As Integer = -1) As List(Of PointGraphic)

        Dim out As New List(Of PointGraphic)
        Dim tree As List(Of modSegmentCollapse.simpleTreeNode) = ST(featID)
        Dim lineNodeIDs As List(Of Integer) = nodeIDList(featID)

        If simpState(featID) = eSimpState.vertices_adjusted Then
            'draw original vertices that have not been snapped to tree
            Dim lineFeat As Feature = smplEdgeLayer.DataSet.GetFeature(featID)
            For i = 1 To lineFeat.Coordinates.Count - 2 'do not include end point
                Dim itemGr As New PointGraphic(featID, geo(lineFeat.Coordinates(i)), System.Drawing.Color.Black, System.Drawing.Color.Chartreuse, 4)
                out.Add(itemGr)  'draw point to screen
            Next i
        Else
            For i = 1 To lineNodeIDs.Count - 2 'do not include end points
                Dim nodeIDi As Integer = lineNodeIDs(i)
                Dim node = tree(nodeIDi)
                If lineNodeIDs(i) > lineNodeIDs(i - 1) AndAlso lineNodeIDs(i) > lineNodeIDs(i + 1) Then
                    Dim itemGr As New PointGraphic(featID, node.realXY, System.Drawing.Color.Black, System.Drawing.Color.SeaGreen, 5)
                    out.Add(itemGr)  'draw point to screen
                ElseIf lineNodeIDs(i) < lineNodeIDs(i - 1) AndAlso lineNodeIDs(i) < lineNodeIDs(i + 1) Then
                    Dim itemGr As New PointGraphic(featID, node.realXY, System.Drawing.Color.Black, System.Drawing.Color.PaleVioletRed, 4)
                    out.Add(itemGr)
                Else
                    Dim itemGr As New PointGraphic(featID, node.realXY, System.Drawing.Color.DarkGray, System.Drawing.Color.DarkGray, 3)
                    out.Add(itemGr)
                End If
            Next i
        End If

        Return out
    End Function

    ''' <summary>
    ''' Returns the interior positions whose node ID is higher than both neighbours, the same test
    ''' as the sea-green markers. For example, the IDs [0, 7, 3, 8, 1] give positions 1 and 3.
    ''' </summary>
    Private Function expandableNodePositions(lineNodeIDs As List(Of Integer), ST As List(Of modSegmentCollapse.simpleTreeNode)) As List(Of Integer)
        Dim out As New List(Of Integer)
        'find positions of maximum of ST on the simplified output line
        For i As Integer = 1 To lineNodeIDs.Count - 2
            If lineNodeIDs(i) > lineNodeIDs(i - 1) AndAlso lineNodeIDs(i) > lineNodeIDs(i + 1) Then out.Add(i)
        Next
        Return out
    End Function

    ''' <summary>
    ''' Expands the line at the vertex nearest the click, using the list that expandNode returns. If
    ''' that list has the same length, nothing changed, so the feature is not rebuilt. The new list
    ''' is still stored in nodeIDList.
    ''' </summary>
    Private Sub handleExpand(nodeLoc As Coordinate)
        If ptIndex Is Nothing OrElse ptIndex.numPoints = 0 OrElse mouseMode <> eMouseMode.expand Then Return 'quit if no index exists, it holds no vertex (nothing selected) or not in the right mode
        Dim nodeInf = ptIndex.nodeInformation(ptIndex.nearestNodeID(nodeLoc.X, nodeLoc.Y, False)) 'this will contain the featureset index and vertexID
        Dim featID As Integer
        Dim vertexID As Integer
        Dim nodeXY As geoPoint
        getVertexInfo(nodeInf, featID, vertexID, nodeXY)

        Dim featureSetIn As FeatureSet = smplEdgeLayer.DataSet
        Dim feat As Feature = featureSetIn.GetFeature(featID)
        If simpState(featID) = eSimpState.vertices_adjusted Then
            lblStatus.Text = "can't expand feature " + Str(featID) + " vertices, they've been manually adjusted"
            Return
        End If
        Dim simpTree As List(Of modSegmentCollapse.simpleTreeNode) = ST(featID)
        Dim lineNodeIDs As List(Of Integer) = nodeIDList(featID)
        Dim updateSimpFeat As Boolean = True
        Dim newNodeIDs As List(Of Integer) = modSegmentCollapse.expandNode(simpTree, lineNodeIDs, vertexID, True)
        ' The count must be compared before the next line replaces the stored list.
        If nodeIDList(featID).Count = newNodeIDs.Count Then updateSimpFeat = False
        nodeIDList(featID) = newNodeIDs

        'don't reduce vertices here or change this to simplified
        If updateSimpFeat Then
            Dim newSimpLine As List(Of geoPoint) = modSegmentCollapse.SimplifiedLine(simpTree, newNodeIDs)
            feat.Coordinates = coordList(newSimpLine)
            ' UpdateEnvelope refreshes the feature's own extent, and InvalidateVertices marks the
            ' feature set's cached vertices as stale, so the new coordinates get drawn.
            feat.UpdateEnvelope()
            featureSetIn.InvalidateVertices()
            featureSetIn.InvalidateEnvelope() 'this line is important to cause the extents to be updated
            showVertices()
            Dim featPtCount As Integer = Str(origEdgeLayer.DataSet.GetFeature(featID).Coordinates.Count)
            Dim simpPtCount As Integer = Str(feat.Coordinates.Count)
            ' The index still holds the old vertex positions and count. Without a rebuild, the
            ' next nearest lookup would return vertexIDs that no longer match the line.
            buildPtIndex()
            ' The state records that the feature was edited through its tree, so later expand and
            ' collapse clicks still accept it.
            simpState(featID) = eSimpState.segments_expanded
            showErrorMetrics(False)
        End If
    End Sub

    Private Sub handleCollapse(mapC As Coordinate)
        'see if we're collapsing a previously expanded segment and the corresponding
        'triangle centered at point i is collapsible.  if so, collapse it, record 
        'straight line error, update the error accumulation array and make any 
        'necessary changes to the data grid, buffer to be recontoured and to
        'the dcel.  Redo the point index.

        If ptIndex.numPoints = 0 Then Return 'quit if the index holds no vertex (nothing selected)
        ' Called only from mapMain_MouseUp while mouseMode is collapse.
        Dim nodeInfo As twoDTree.NodeInfo = ptIndex.nodeInformation(ptIndex.nearestNodeID(mapC.X, mapC.Y, False))
        Dim featID As Integer
        Dim vertexID As Integer
        Dim nodeXY As geoPoint
        getVertexInfo(nodeInfo, featID, vertexID, nodeXY)
        If simpState(featID) = eSimpState.vertices_adjusted Then
            lblStatus.Text = "can't collapse feature " + Str(featID) + " segments, its vertices have been manually adjusted"
            Return
        End If

        Dim featTree As List(Of modSegmentCollapse.simpleTreeNode) = ST(featID)
        Dim lineNodeIDs As List(Of Integer) = nodeIDList(featID)
        ' An end vertex has only one neighbour, so no triangle is centred there and a click on it
        ' does nothing.
        If vertexID <> lineNodeIDs.Count - 1 And vertexID <> 0 Then '0 is start node, length -1 is end node
            Dim segXY As geoPoint = featTree(lineNodeIDs(vertexID)).XY
            Dim xy1 As geoPoint = featTree(lineNodeIDs(vertexID - 1)).XY
            Dim xy2 As geoPoint = featTree(lineNodeIDs(vertexID + 1)).XY
            Dim nearSegXY As geoPoint = BKGeom.nearPtOnLineSeg(segXY, xy1, xy2)

            Dim triIndex As Integer
            ' This is the same side-of-line test as in mapMain_MouseMove, so the triangle
            ' collapsed is the one that was highlighted.
            If BKGeom.pointRightOfLine(segXY, nearSegXY, geo(mapC), True) = BKGeom.pointRightOfLine(segXY, nearSegXY, xy2, True) Then
                triIndex = vertexID
            Else
                triIndex = vertexID - 1
                xy2 = segXY
                segXY = xy1
            End If
            If isCollapsible(featTree, lineNodeIDs, triIndex) Then
                Dim newNodeIDList As List(Of Integer) =
                    modSegmentCollapse.collapseSegment(featTree, lineNodeIDs, triIndex)
                nodeIDList(featID) = newNodeIDList
                'update the display for this feature only
                Dim featureSetOut As FeatureSet = smplEdgeLayer.DataSet
                Dim simpFeat As Feature = featureSetOut.GetFeature(featID)
                Dim newSimpleLine As List(Of geoPoint) = modSegmentCollapse.SimplifiedLine(featTree, newNodeIDList)
                simpFeat.Coordinates = coordList(newSimpleLine)
                simpFeat.UpdateEnvelope()
                featureSetOut.InvalidateVertices()
                featureSetOut.InvalidateEnvelope()
                ' In collapse mode the segment graphics are refreshed here, whereas handleExpand
                ' refreshes the vertex graphics.
                showSegments()
                Dim origPts As Integer = Str(origEdgeLayer.DataSet.GetFeature(featID).Coordinates.Count)
                Dim newPts As Integer = Str(simpFeat.Coordinates.Count)
                buildPtIndex()
                ' The feature is left in a tree-editable state, since it is not marked
                ' vertices_adjusted.
                simpState(featID) = eSimpState.segments_expanded
                showErrorMetrics(False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves the interior vertex nearest the click to the TuticLapainePoint of that vertex and its
    ''' two neighbours. The points come from the simplified feature's current coordinates, not from
    ''' its tree, and the vertex count does not change. The feature is then marked
    ''' vertices_adjusted, after which expand, collapse and angle removal refuse it.
    ''' </summary>
    Private Sub handleTutic(nodeLoc As Coordinate)
        If mouseMode <> eMouseMode.tuticPoint OrElse ptIndex.numPoints = 0 Then Return 'quit if not in the right mode or nothing is selected
        Dim nodeInf = ptIndex.nodeInformation(ptIndex.nearestNodeID(nodeLoc.X, nodeLoc.Y, False))
        Dim featID As Integer
        Dim vertexID As Integer
        Dim nodeXY As geoPoint
        getVertexInfo(nodeInf, featID, vertexID, nodeXY)

        Dim featureSetOut As FeatureSet = smplEdgeLayer.DataSet
        Dim smplFeat As Feature = featureSetOut.GetFeature(featID)
        ' Positions 0 and Count - 1 are the end vertices, which have only one neighbour each.
        If vertexID < 1 Or vertexID >= smplFeat.Coordinates.Count - 1 Then
            lblStatus.Text = "Unable to move end vertices."
            Return
        End If
        Dim pt1 As geoPoint = geo(smplFeat.Coordinates(vertexID - 1))
        Dim pt2 As geoPoint = geo(smplFeat.Coordinates(vertexID))
        Dim pt3 As geoPoint = geo(smplFeat.Coordinates(vertexID + 1))
        Dim pt0 As geoPoint = scGeomUtils.TuticLapainePoint(pt1, pt2, pt3)
        smplFeat.Coordinates(vertexID) = New Coordinate(pt0.X, pt0.Y)
        smplFeat.UpdateEnvelope()
        featureSetOut.InvalidateVertices()
        featureSetOut.InvalidateEnvelope()
        simpState(featID) = eSimpState.vertices_adjusted
        showVertices()
        buildPtIndex()
        showErrorMetrics(False)
    End Sub

    ''' <summary>
    ''' Replaces the interior vertex nearest the click with the two points that apSmoothExpand
    ''' returns for it and its neighbours, using the factor 0.2. The feature gains one vertex and is
    ''' marked vertices_adjusted.
    ''' </summary>
    Private Sub handleSmoothExpand(nodeLoc As Coordinate)
        If mouseMode <> eMouseMode.smoothExpand OrElse ptIndex.numPoints = 0 Then Return 'quit if not in the right mode or nothing is selected
        Dim nodeInf = ptIndex.nodeInformation(ptIndex.nearestNodeID(nodeLoc.X, nodeLoc.Y, False))
        Dim featID As Integer
        Dim vertexID As Integer
        Dim nodeXY As geoPoint
        getVertexInfo(nodeInf, featID, vertexID, nodeXY)

        Dim featureSetOut As FeatureSet = smplEdgeLayer.DataSet
        Dim smplFeat As Feature = featureSetOut.GetFeature(featID)
        If vertexID < 1 Or vertexID >= smplFeat.Coordinates.Count - 1 Then
            lblStatus.Text = "Unable to move end vertices."
            Return
        End If
        Dim pt1 As geoPoint = geo(smplFeat.Coordinates(vertexID - 1))
        Dim pt2 As geoPoint = geo(smplFeat.Coordinates(vertexID))
        Dim pt3 As geoPoint = geo(smplFeat.Coordinates(vertexID + 1))
        Dim ptResults = scGeomUtils.apSmoothExpand(pt1, pt2, pt3, 0.2)
        Dim nearPt As geoPoint = ptResults.Item1
        Dim outPt As geoPoint = ptResults.Item2

        ' Each Insert at the same index pushes the point inserted before it one place right. For
        ' example, with [A, B, C] and B at position 1, removing B gives [A, C]; inserting outPt
        ' gives [A, outPt, C]; inserting nearPt gives [A, nearPt, outPt, C].
        smplFeat.Coordinates.RemoveAt(vertexID)
        '3/12/2016 have to insert in reverse order
        smplFeat.Coordinates.Insert(vertexID, New Coordinate(outPt.X, outPt.Y))
        smplFeat.Coordinates.Insert(vertexID, New Coordinate(nearPt.X, nearPt.Y))

        smplFeat.UpdateEnvelope()
        featureSetOut.InvalidateVertices()
        featureSetOut.InvalidateEnvelope()
        simpState(featID) = eSimpState.vertices_adjusted
        showVertices()
        buildPtIndex()
        showErrorMetrics(False)
    End Sub

    Private Sub mapMain_MouseUp(sender As Object, e As MouseEventArgs) Handles mapMain.MouseUp
        ' The click's pixel position is converted to map coordinates once, and each handler finds
        ' its own nearest vertex from that point.
        Dim mapC As Coordinate = mapMain.PixelToProj(e.Location)
        If mouseMode = eMouseMode.expand Then handleExpand(mapC)
        If mouseMode = eMouseMode.collapse Then handleCollapse(mapC)
        If mouseMode = eMouseMode.tuticPoint Then handleTutic(mapC)
        If mouseMode = eMouseMode.smoothExpand Then handleSmoothExpand(mapC)
        If mouseMode = eMouseMode.test Then handleTest(mapC)
    End Sub

    ''' <summary>
    ''' For each selected feature, eliminateSharpAngles returns a new node-ID list, passed minAngle
    ''' and maxPtsAdded as given. The feature's coordinates are then rebuilt from that list.
    ''' Features in vertices_adjusted state are left unchanged and their IDs are listed in the
    ''' status label.
    ''' </summary>
    Private Sub removeAngles(Optional minAngle As Double = 30, Optional maxPtsAdded As Integer = 5)
        If smplEdgeLayer.Selection Is Nothing Then Return
        Dim smplEdgeFS As FeatureSet = smplEdgeLayer.DataSet
        ' Events are suspended for the map layout, the layers and the features, and resumed in
        ' reverse order once the loop ends.
        mapMain.SuspendLayout()
        mapMain.Layers.SuspendEvents()
        smplEdgeFS.Features.SuspendEvents()

        Dim selFeat As List(Of IFeature) = Nothing
        Dim displacementLimit As Double
        Dim ptsKept As Integer
        Dim numVertices As Integer
        getSelectionInfo(selFeat, displacementLimit, numVertices)
        ptsKept = 0
        Dim errIDList As New List(Of Integer)

        For Each feat0 In selFeat
            Dim featID As Integer = feat0.Fid
            If simpState(featID) = eSimpState.vertices_adjusted Then
                errIDList.Add(featID)
            Else
                Dim origFeat As Feature = origEdgeLayer.DataSet.GetFeature(featID)
                Dim simpTree As List(Of modSegmentCollapse.simpleTreeNode) = ST(featID)
                Dim simpLineNodeIDs As List(Of Integer) = nodeIDList(featID)
                Dim newSimpLineIDs As List(Of Integer) = modSegmentCollapse.eliminateSharpAngles(simpTree, simpLineNodeIDs, minAngle, maxPtsAdded, True)
                nodeIDList(featID) = newSimpLineIDs
                Dim newLn As List(Of geoPoint) = modSegmentCollapse.SimplifiedLine(simpTree, newSimpLineIDs)

                feat0.Coordinates = coordList(newLn)
                feat0.UpdateEnvelope()
            End If
            ptsKept += feat0.Coordinates.Count
        Next
        ' The IDs are joined with commas; for example, features 3 and 7 give "3,7".
        If errIDList.Count > 0 Then lblStatus.Text =
            "Could not perform angle expand on features " + String.Join(",", errIDList)
        smplEdgeFS.InvalidateVertices()
        smplEdgeFS.InvalidateEnvelope()
        smplEdgeFS.Features.ResumeEvents()
        mapMain.Layers.ResumeEvents()
        mapMain.ResumeLayout()
        showErrorMetrics(False)
    End Sub

    Private Sub btnRemoveAngles_Click(sender As Object, e As EventArgs) Handles btnRemoveAngles.Click
        ' The up-down controls hold Decimal values, which are converted implicitly to the Double
        ' and Integer parameters.
        removeAngles(udMinAngle.Value, udMaxPoints.Value)
    End Sub

    ''' <summary>
    ''' Besides blocking tree-based edits for this feature, this disables the whole simplification
    ''' panel.
    ''' </summary>
    Private Sub markManuallyAdjusted(featID As Integer)
        simpState(featID) = eSimpState.vertices_adjusted
        panelSimplificationControls.Enabled = False
    End Sub

    ''' <summary>
    ''' A drag starts only when the left button is pressed while the cursor already shows SizeWE.
    ''' MouseMove sets that cursor when the pointer is within resizeborderThickness of the panel's
    ''' right edge.
    ''' </summary>
    Private Sub panelOptions_MouseDown(sender As Object, e As MouseEventArgs) Handles panelOptions.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left And Me.Cursor = Cursors.SizeWE Then
            startPoint = e.Location
            isInResizing = True
        End If
    End Sub

    ' Change the Size of panelLeft as the mouse moves.
    Private Sub panelOptions_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles panelOptions.MouseMove
        With panelOptions
            If Not isInResizing Then
                If (e.X > .Width - resizeborderThickness) Then
                    Me.Cursor = Cursors.SizeWE
                Else
                    Me.Cursor = Cursors.Default
                End If
            Else
                If Me.Cursor = Cursors.SizeWE Then
                    ' The width grows by the pointer's horizontal movement since the last event,
                    ' and startPoint is reset so each move adds only its own change. For example,
                    ' startPoint.X = 300 and e.X = 310 widen the panel by 10.
                    .Width += (e.X - startPoint.X)
                    startPoint = e.Location
                End If
            End If
        End With
    End Sub

    Private Sub panelOptions_MouseUp(sender As Object, e As MouseEventArgs) Handles panelOptions.MouseUp
        isInResizing = False
    End Sub

    Private Sub panelOptions_mouseLeave(sender As Object, e As EventArgs) Handles panelOptions.MouseLeave
        Me.Cursor = Cursors.Default
    End Sub


    ''' <summary>
    ''' Keeps the map control the same size as panelMap.
    ''' </summary>
    Private Sub resizeMap()
        Me.SuspendLayout()
        mapMain.Width = panelMap.Width
        mapMain.Height = panelMap.Height
        Me.ResumeLayout()
    End Sub

    Private Sub panelMap_SizeChanged(sender As Object, e As EventArgs) Handles panelMap.SizeChanged
        resizeMap()
    End Sub


    ''' <summary>
    ''' Maps the combo box text to a displacement function by parsing it as an eDisplacementMetric
    ''' name. Text that is not an enum member name makes Enum.Parse throw. Members not listed fall
    ''' back to semiDisplacement.
    ''' </summary>
    Private Function currentDisplacementFunction() As modSegmentCollapse.displacementFunction
        Select Case CType([Enum].Parse(GetType(eDisplacementMetric), CStr(cmbMethod.SelectedItem)), eDisplacementMetric)
            Case eDisplacementMetric.area
                Return AddressOf semiDisplacement
            Case eDisplacementMetric.distance
                Return AddressOf localHausdorff
            Case eDisplacementMetric.area_times_distance
                Return AddressOf area_times_local_Hausdorff
            Case eDisplacementMetric.angle_weighted_area
                Return AddressOf angle_weighted_area
            Case Else '' semi area displacement function
                Return AddressOf semiDisplacement
        End Select
    End Function

    ''' <summary>
    ''' With a single selected feature, there is no displacement limit (-1) and minPts takes the
    ''' tracker value. With several features, the limit comes from currentTolerance and minPts is
    ''' -1. When there is no selection, the ByRef arguments are left unchanged.
    ''' </summary>
    Private Sub getSelectionInfo(ByRef selFeat As List(Of IFeature), ByRef maxDisplacement As Double, ByRef minPts As Double)

        Dim selSmplEdge = smplEdgeLayer.Selection
        If selSmplEdge Is Nothing Then Return

        selFeat = selSmplEdge.ToFeatureList
        If selFeat.Count = 1 Then
            maxDisplacement = -1
            minPts = trackTolerance.Value
        Else
            maxDisplacement = currentTolerance()
            minPts = -1
        End If
    End Sub

    Private Function numSelected() As Integer
        If smplEdgeLayer Is Nothing Then Return 0
        Dim selFeat = smplEdgeLayer.Selection
        If selFeat Is Nothing Then Return 0
        Return selFeat.NumRows
    End Function

    ''' <summary>
    ''' Reverses the slider so that its maximum picks the first entry of sortedToleranceVals. For
    ''' example, with Minimum 0 and Maximum 100, a value of 100 gives index 0 and a value of 0 gives
    ''' index 100. An index past the end of the list returns 0.
    ''' </summary>
    Private Function currentTolerance() As Double
        Dim trackMax As Integer = trackTolerance.Maximum
        Dim trackMin As Integer = trackTolerance.Minimum
        Dim trackVal As Integer = trackTolerance.Value
        Dim displacementID As Integer = trackMax - trackVal + trackMin
        If displacementID < sortedToleranceVals.Count Then
            Return sortedToleranceVals.Item(displacementID)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' The overlays are drawn only when a mouse mode is active. Points are drawn in this order:
    ''' expandable nodes, the nearest node, then error locations. Lines follow, so each later item
    ''' is drawn over the earlier ones.
    ''' </summary>
    Private Sub mapMain_Paint(sender As Object, e As PaintEventArgs) Handles mapMain.Paint
        If mouseMode <> eMouseMode.none Then

            Dim pointGraphicsList As New List(Of PointGraphic)
            pointGraphicsList.AddRange(expandableNodeGraphics)
            If nearestNodeGraphic IsNot Nothing Then pointGraphicsList.Add(nearestNodeGraphic)
            pointGraphicsList.AddRange(errorLocGraphics)

            Dim FS As FeatureSet = smplEdgeLayer.DataSet 'simplified features
            Dim origFS As FeatureSet = origEdgeLayer.DataSet 'orig features
            For Each pnt In pointGraphicsList
                Dim xy = pnt.XY
                drawPoint(mapMain, e.Graphics, New PointF(xy.X, xy.Y), pnt.size, pnt.outlineColor, pnt.fillColor)
            Next

            Dim lineGraphicsList As New List(Of LineGraphic)
            lineGraphicsList.AddRange(collapsibleSegGraphics)
            If nearestSegGraphic IsNot Nothing Then lineGraphicsList.Add(nearestSegGraphic)

            For Each segm In lineGraphicsList
                drawLine(mapMain, e.Graphics, segm.XY1, segm.XY2, segm.size, segm.lineColor)
            Next
        End If
        'draw the reference circle, while the box holds a number
        If chkShowReferenceCircle.Checked AndAlso IsNumeric(txtCircleSize.Text) Then
            ' The text box value is treated as a diameter. With n = 25 the loop makes 26 points,
            ' and the last one coincides with the first, so the 25 chords close the circle.
            ' Because sine gives X and cosine gives Y, the circle starts directly above the
            ' cursor.
            Dim rad = txtCircleSize.Text / 2
            Dim n As Integer = 25
            Dim circ As New List(Of geoPoint)
            For i = 0 To n
                Dim theta As Double = i * 2 * Math.PI / n
                circ.Add(geo(mouseLocation.X + rad * Math.Sin(theta), mouseLocation.Y + rad * Math.Cos(theta)))
            Next
            For i = 0 To n - 1
                drawLine(mapMain, e.Graphics, circ(i), circ(i + 1), 1, System.Drawing.Color.Red)
            Next
        End If

    End Sub

    ''' <summary>
    ''' The polygon path takes precedence over the line path. It copies each simplified edge's
    ''' coordinates, by row index, into the edge feature set of polyDCEL, so both sets must share
    ''' the same row order. The polygons are then saved with the original attribute table. Otherwise
    ''' the simplified line feature set is saved directly.
    ''' </summary>
    Private Sub SaveSimplifiedFeaturesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveSimplifiedFeaturesToolStripMenuItem.Click
        Dim SaveFileDialog1 As New SaveFileDialog
        SaveFileDialog1.Filter = "Shapefiles (*.shp)|*.shp"
        Dim result = SaveFileDialog1.ShowDialog()
        If result = DialogResult.OK Then
            If origPolyFS IsNot Nothing Then 'dealing with polygonal layer
                progTrack.initializeTask("saving simplified features...")
                Dim simpEdgeFS As FeatureSet = smplEdgeLayer.DataSet
                Dim elDataFS As FeatureSet = polyDCEL.edgeFS
                For i = 0 To simpEdgeFS.NumRows - 1
                    elDataFS.GetFeature(i).Coordinates = simpEdgeFS.GetFeature(i).Coordinates
                Next
                polyDCEL.savePolys(SaveFileDialog1.FileName, True, origPolyFS.DataTable, progTrack)
                progTrack.finishTask("")
                Exit Sub
            End If
            If origEdgeLayer IsNot Nothing Then
                progTrack.initializeTask("saving simplified lines...")
                smplEdgeLayer.DataSet.SaveAs(SaveFileDialog1.FileName, True)
                progTrack.finishTask("")
                Exit Sub
            End If
        End If

    End Sub

    Private Sub LoadSimplificationSliceToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LoadSimplificationSliceToolStripMenuItem.Click
        loadSimplificationSlice()
    End Sub

    Private Sub SaveSimplificationSliceToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveSimplificationSliceToolStripMenuItem.Click
        saveSimplificationSlice()
    End Sub

    ''' <summary>
    ''' The slice holds the per-feature simpleTreeNode lists and the node-ID lists, which are all
    ''' the expand and collapse edits change. Any existing file with the chosen name is deleted
    ''' before a new one is created.
    ''' </summary>
    Private Sub saveSimplificationSlice()
        Dim SaveFileDialog1 As New SaveFileDialog
        SaveFileDialog1.Filter = "Simplification Slice File (*.ssl)|*.ssl"
        Dim result = SaveFileDialog1.ShowDialog()
        If result = DialogResult.OK Then
            progTrack.initializeTask("saving simplification slice...")
            Dim fileNM = SaveFileDialog1.FileName
            If My.Computer.FileSystem.FileExists(fileNM) Then My.Computer.FileSystem.DeleteFile(fileNM)

            Dim theSlice As New cSimplificationSlice
            theSlice.ST = ST
            theSlice.nodeIDList = nodeIDList

            Dim stream As IO.Stream = New IO.FileStream(fileNM, IO.FileMode.Create)
            Dim BF As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            ' The file holds theSlice serialized with BinaryFormatter, the form in which
            ' loadSimplificationSlice reads it back.
            BF.Serialize(stream, theSlice)
            stream.Close()
            progTrack.finishTask("")
        End If

    End Sub

#End Region

End Class
