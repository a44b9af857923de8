' Lets the user hover over a cartogram to pick a node on a polygon boundary, then drag it,
' previewing the node's bound spokes on both the drawing map and the source map. setCartogram must
' run first: it stores the cartogram and indexes its boundary nodes in a 2-D tree that mouse-move
' uses for snapping. Mouse-down switches to dragging and records the press point. Later moves
' compute newCenter and bend each spoke so that it starts at the new centre but keeps its far end.
' SourceTIN and DestinationTIN rebuild constrained triangulations from the shared spokes and
' newCenter on every read, and return Nothing until Ready holds. Mouse-leave clears the selection
' and the drag.
Imports  TalneTro.Spatial
Imports  TalneTro.Spatial.BKGeom
Imports  TalneTro.dsUtils

Public Class cNodeDragTransformation
    Implements ITransformation

    Private pDrawMap As DotSpatial.Controls.Map
    ''' <summary>
    ''' Cartogram given to setCartogram; while Nothing, mouse-move does nothing and Ready is False.
    ''' </summary>
    Private C As topology.cCartogram = Nothing
    ''' <summary>
    ''' Holds only boundary nodes; each entry's UserIndex is the node's ID in the cartogram TIN.
    ''' </summary>
    Private cIndex As SpatialIndexing.twoDTree
    ''' <summary>
    ''' -1 means no node is selected; Ready, HandleMouseDown and nodeSelectionDrawList all test for
    ''' it.
    ''' </summary>
    Private centerNodeID As Integer = -1
    ''' <summary>
    ''' Coordinates of the selected node's bound spokes in the cartogram TIN; replaced on each new
    ''' selection and again inside createTIN.
    ''' </summary>
    Private spokes As List(Of List(Of geoPoint))
    Private newspokes As List(Of List(Of geoPoint))
    Private pDrawList As List(Of frmCartogramStudio.cDrawObj)
    ''' <summary>
    ''' Mouse location at mouse-down; the drag translation is measured from here, not from the node
    ''' itself.
    ''' </summary>
    Private dragOrigin As geoPoint
    ''' <summary>
    ''' Stays NaN until the first drag move, and Ready tests X for NaN, so no TIN can be built
    ''' before then.
    ''' </summary>
    Private newCenter As New geoPoint(Double.NaN, Double.NaN)

    ''' <summary>
    ''' selectingNode lets hovering change the selection; draggingNode lasts from mouse-down until
    ''' mouse-leave, because mouse-up leaves it unchanged.
    ''' </summary>
    Private Enum eDrawState
        selectingNode
        draggingNode
    End Enum
    Private drawState As eDrawState = eDrawState.selectingNode

    ''' <summary>
    ''' Builds a new geoPoint for every point, so the result shares no points with the spokes passed
    ''' in.
    ''' </summary>
    Private Function copySpokes(S As List(Of List(Of geoPoint))) As List(Of List(Of geoPoint))
        copySpokes = New List(Of List(Of geoPoint))
        For Each spoke In S
            Dim copy As New List(Of geoPoint)
            For Each P In spoke
                copy.Add(New geoPoint(P.X, P.Y))
            Next
            copySpokes.Add(copy)
        Next
    End Function

    ''' <summary>
    ''' Maps the tree's own node number back to the cartogram node ID that setCartogram stored as
    ''' UserIndex, so hovering only ever selects boundary nodes.
    ''' </summary>
    Private Function nearestNodeID(loc As geoPoint) As Integer
        Dim nearestIndexNode = cIndex.nearestNodeID(loc.X, loc.Y, False)
        Return cIndex.nodeInformation(nearestIndexNode).UserIndex
    End Function

    ''' <summary>
    ''' Turns spokes of node IDs into coordinates from the given TIN and drops -1 entries, so {4,
    ''' -1, 9} yields two points. This lets the same ID spokes be drawn against either the cartogram
    ''' TIN or the map TIN.
    ''' </summary>
    Private Function spokesFromIDs(spokeIDs As List(Of List(Of Integer)), T As topology.cTriangularNetwork) As List(Of List(Of geoPoint))
        spokesFromIDs = New List(Of List(Of geoPoint))
        For Each spoke In spokeIDs
            Dim newspoke As New List(Of geoPoint)
            For Each nodeID In spoke
                If nodeID <> -1 Then
                    newspoke.Add(T.nodeGeo(nodeID))
                End If
            Next
            spokesFromIDs.Add(newspoke)
        Next
    End Function

    ''' <summary>
    ''' Draws every edge of the destination TIN as a thin green line. Each call rebuilds that TIN
    ''' through DestinationTIN, and the method returns Nothing rather than an empty list when not
    ''' Ready.
    ''' </summary>
    Private Function TINdrawList() As IEnumerable(Of frmCartogramStudio.cDrawObj)
        If Not Ready Then Return Nothing
        Dim result As New List(Of frmCartogramStudio.cDrawObj)
        Dim T = DestinationTIN
        For edgeID = 0 To T.numEdges - 1
            Dim P1 = T.nodeGeo(T.fromNode(edgeID))
            Dim P2 = T.nodeGeo(T.toNode(edgeID))
            Dim P1coordinate As New DotSpatial.Topology.Coordinate(P1.X, P1.Y)
            Dim P2coordinate As New DotSpatial.Topology.Coordinate(P2.X, P2.Y)
            Dim F As New DotSpatial.Data.Feature(DotSpatial.Topology.FeatureType.Line, {P1coordinate, P2coordinate})
            Dim DO_TIN_edge As New frmCartogramStudio.cDrawObj(-1, pDrawMap, F, Color.Green, Color.Green, 1, Drawing2D.DashStyle.Solid, False)
            result.Add(DO_TIN_edge)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Builds the preview for both maps. Pass 0 draws the given (possibly dragged) coordinate
    ''' spokes on the drawing map. Pass 1 redraws the original spoke IDs on the source map using the
    ''' map TIN.
    ''' </summary>
    Private Function nodeSelectionDrawList(spokes As List(Of List(Of geoPoint)), SpokeIDs As List(Of List(Of Integer))) As IEnumerable(Of frmCartogramStudio.cDrawObj)
        Dim result As New List(Of frmCartogramStudio.cDrawObj)
        ' With no selection the caller gets an empty list, not Nothing.
        If centerNodeID = -1 Then Return result
        Dim T As topology.cTriangularNetwork
        Dim map As DotSpatial.Controls.Map
        Dim drawSpokes As List(Of List(Of geoPoint))
        For drawpass = 0 To 1 'First pass corresponds to the destination tin, second to the source TIN
            If drawpass = 0 Then
                T = C.cartogramTIN
                map = pDrawMap
                drawSpokes = spokes
            Else
                T = C.mapTIN
                map = C.sourceMap
                drawSpokes = spokesFromIDs(SpokeIDs, T)
            End If
            For Each spoke In drawSpokes
                ' Each spoke needs at least one point; a spoke of n points gives n-1 red edges and
                ' n-1 grey vertex markers, since its first point gets no marker.
                Dim currentCoordinate As geoPoint = spoke.First
                Dim currentco As New DotSpatial.Topology.Coordinate(currentCoordinate.X, currentCoordinate.Y)
                For i = 1 To spoke.Count - 1
                    Dim nextcoordinate As geoPoint = spoke(i)
                    Dim nextco As New DotSpatial.Topology.Coordinate(nextcoordinate.X, nextcoordinate.Y)
                    Dim fNewEdge As New DotSpatial.Data.Feature(DotSpatial.Topology.FeatureType.Line, {currentco, nextco})
                    Dim DOedge As New frmCartogramStudio.cDrawObj(-1, map, fNewEdge, Color.Red, Color.Red, 3, Drawing2D.DashStyle.Solid, False)
                    result.Add(DOedge)
                    Dim fNewVertex As New DotSpatial.Data.Feature(nextco)
                    Dim DOVertex As New frmCartogramStudio.cDrawObj(-1, map, fNewVertex, Color.Gray, Color.Gray, 7, Drawing2D.DashStyle.Solid, False)
                    result.Add(DOVertex)
                    ' The segment's end becomes the next segment's start, chaining the spoke into
                    ' consecutive edges.
                    currentco = New DotSpatial.Topology.Coordinate(nextco.X, nextco.Y)
                Next
            Next
            ' While selecting, both maps mark the node at its TIN position. While dragging, only
            ' the source map keeps that position, and the drawing map marks newCenter instead.
            ' Junction nodes get a larger yellow marker (12) than other nodes (orange, 9).
            If drawState = eDrawState.selectingNode Or drawpass = 1 Then
                Dim selectedNodeCoordinate = T.nodeGeo(centerNodeID)
                Dim selectedNodeFeature As New DotSpatial.Data.Feature(New DotSpatial.Topology.Coordinate(selectedNodeCoordinate.X, selectedNodeCoordinate.Y))
                Dim selectedNodeDO As frmCartogramStudio.cDrawObj
                If C.nodeIsJunction(centerNodeID) Then
                    selectedNodeDO = New frmCartogramStudio.cDrawObj(-1, map, selectedNodeFeature, Color.Black, Color.Yellow, 12, Drawing2D.DashStyle.Solid, False)
                Else
                    selectedNodeDO = New frmCartogramStudio.cDrawObj(-1, map, selectedNodeFeature, Color.Black, Color.Orange, 9, Drawing2D.DashStyle.Solid, False)
                End If
                result.Add(selectedNodeDO)
            Else
                Dim selectedNewFeature As New DotSpatial.Data.Feature(New DotSpatial.Topology.Coordinate(newCenter.X, newCenter.Y))
                Dim selectedNewDO As New frmCartogramStudio.cDrawObj(-1, map, selectedNewFeature, Color.Black, Color.Yellow, 9, Drawing2D.DashStyle.Solid, False)
                result.Add(selectedNewDO)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Builds a constrained TIN covering the selected node's neighbourhood. The spoke segments
    ''' become constraint lines, and each sector between neighbouring spokes is closed either by its
    ''' boundary path or by an auxiliary point. For the destination TIN, every spoke node is then
    ''' moved to its bent position. The triangulation is built from cartogram TIN positions in both
    ''' cases.
    ''' </summary>
    Private Function createTIN(createSrcTIN As Boolean) As topology.cTriangularNetwork
        Dim result As New List(Of DotSpatial.Data.Feature)
        Dim T = C.cartogramTIN
        Dim centerNodeLoc As geoPoint = C.cartogramTIN.nodeGeo(centerNodeID)
        Dim auxiliaryNodeLoc As New List(Of geoPoint)
        Dim allSpokes = C.boundSpokes(centerNodeID)
        For Each spoke In allSpokes
            ' A spoke holding -1 aborts the build, so SourceTIN and DestinationTIN can return
            ' Nothing even when Ready is True.
            If spoke.Contains(-1) Then Return Nothing
        Next
        ' Overwrites the shared spokes field, so reading either TIN property refreshes the spokes
        ' used by later drags.
        spokes = spokesFromIDs(allSpokes, C.cartogramTIN)
        'Step 1 - make a set of lines from the spokes, dividing into triangles.
        'loop though all spokes, splitting into triangles between neighbours.
        For Each spoke In allSpokes
            For k = 0 To spoke.Count - 2
                Dim P1 = T.nodeCoordinate(spoke(k))
                Dim P2 = T.nodeCoordinate(spoke(k + 1))
                result.Add(New DotSpatial.Data.Feature(DotSpatial.Topology.FeatureType.Line, {P1, P2}))
            Next
        Next

        'Step 2 - fill each area between two neighbouring spokes
        For i = 0 To allSpokes.Count - 1
            Dim spoke1 = allSpokes(i)
            ' Mod wraps the last spoke back to the first, so n spokes give n sectors.
            Dim spoke2 = allSpokes((i + 1) Mod allSpokes.Count)
            Dim nodeID1 = spoke1.Last
            Dim nodeID2 = spoke2.Last
            Dim startNodeID = nodeID2
            ' The node before spoke2's end is passed as the previous node, which fixes the
            ' direction of the boundary walk from spoke2's end; spoke2 therefore needs at least
            ' two entries.
            Dim lastNodeID = spoke2(spoke2.Count - 2)
            Dim spokeBoundary As New List(Of Integer)({nodeID2})
            Dim spokeEdge As New List(Of geoPoint)({T.nodeGeo(nodeID2)})
            ' Walks node by node until it reaches spoke1's end. spokeBoundary and spokeEdge both
            ' start and finish with the two spoke ends.
            While nodeID2 <> nodeID1
                Dim previousNode = nodeID2
                nodeID2 = C.boundForward(lastNodeID, nodeID2)
                lastNodeID = previousNode
                spokeBoundary.Add(nodeID2)
                spokeEdge.Add(T.nodeGeo(nodeID2))
            End While
            'Based on this notion: the area of the polygon defined by a point set will be negative if ordered anticlockwise
            'and positive if ordered clockwise.
            If polygonArea(spokeEdge) < 0 Then
                ' For a negative-area sector, the walked boundary edges are added as constraints,
                ' closing the sector along the real boundary.
                For j = 0 To spokeBoundary.Count - 2
                    Dim P1 = T.nodeCoordinate(spokeBoundary(j))
                    Dim P2 = T.nodeCoordinate(spokeBoundary(j + 1))
                    result.Add(New DotSpatial.Data.Feature(DotSpatial.Topology.FeatureType.Line, {P1, P2}))
                Next
            Else
                ' Otherwise the sector gets a single auxiliary point between the two spoke ends
                ' instead of boundary edges.
                Dim node1Geo = T.nodeGeo(nodeID1)
                Dim node2Geo = T.nodeGeo(startNodeID)
                Dim beary1 As Double = bearing(centerNodeLoc, node1Geo)
                Dim beary2 As Double = bearing(centerNodeLoc, node2Geo)
                ' Adding 2π keeps the mean bearing inside the sector. For example, bearings 0.2
                ' and 6.0 become 6.483 and 6.0, giving a mean of 6.24 rather than 3.1.
                If beary1 < beary2 Then beary1 += 2 * Math.PI
                Dim beary As Double = (beary1 + beary2) / 2
                Dim dist1 As Double = distance(centerNodeLoc, node1Geo)
                Dim dist2 As Double = distance(centerNodeLoc, node2Geo)
                ' Twice the sum is four times the mean distance; with ends 3 and 5 units away, the
                ' point lands 16 units from the centre.
                Dim dist As Double = (dist1 + dist2) * 2
                ' X uses Sin and Y uses Cos, so bearing 0 points along +Y and π/2 along +X.
                Dim mid As New geoPoint(centerNodeLoc.X + dist * Math.Sin(beary), centerNodeLoc.Y + dist * Math.Cos(beary))
                auxiliaryNodeLoc.Add(mid)
            End If
        Next

        Dim fs As New DotSpatial.Data.FeatureSet(DotSpatial.Topology.FeatureType.Line)
        For Each F In result
            fs.AddFeature(F)
        Next

        Dim B As New topology.cConstrainedTIN
        ' All constraint lines go in first, and the auxiliary points are added afterwards.
        B.AddFeatureSet(fs, Nothing, 10)
        For Each P In auxiliaryNodeLoc
            B.addPoint(New DotSpatial.Topology.Coordinate(P.X, P.Y), False, 0.00001)
        Next
        ' The source TIN keeps every node where it is; only the destination TIN is deformed.
        If Not createSrcTIN Then
            For Each spoke In spokes
                Dim spokeEnd As geoPoint = spoke.Last
                Dim oldFinalVector = New Tuple(Of geoPoint, geoPoint)(centerNodeLoc, spokeEnd)
                Dim newFinalVector = New Tuple(Of geoPoint, geoPoint)(newCenter, spokeEnd)
                ' Uses the same bend as HandleMouseMove, so the destination TIN matches the red
                ' preview.
                Dim newSpoke As List(Of geoPoint) = VectorToVectorTransform(spoke, oldFinalVector, newFinalVector)
                For k = 0 To spoke.Count - 1
                    Dim oldPoint As geoPoint = spoke(k)
                    ' Spoke points are found in B by nearest node to their old position, relying
                    ' on the spoke segments having been added as constraint lines above.
                    Dim nodeID = B.nearestNodeID(oldPoint.X, oldPoint.Y)
                    Dim newPoint As geoPoint = newSpoke(k)
                    B.moveNode(nodeID, newPoint.X, newPoint.Y, False, True, True, False)
                Next
            Next
            B.updateNodeIndex(False)
        End If
        Return B
    End Function

    ''' <summary>
    ''' Builds a fan around the apex (the node for the source, newCenter otherwise). It has rays to
    ''' each spoke end, a mid-direction ray per neighbouring pair, and an outer ring joining the ray
    ''' ends in list order.
    ''' </summary>
    Private Function createTIN_old(createSrcTIN As Boolean) As topology.cTriangularNetwork
        Dim centerNodeLoc As geoPoint = C.cartogramTIN.nodeGeo(centerNodeID)
        Dim fs As New List(Of DotSpatial.Data.Feature)
        Dim apex As geoPoint
        If createSrcTIN Then
            apex = centerNodeLoc
        Else
            apex = newCenter
        End If
        For Each spoke In spokes
            fs.Add(New DotSpatial.Data.Feature(DotSpatial.Topology.FeatureType.Line, conversion.coordList({apex, spoke.Last})))
        Next

        ' Runs backwards so that inserting at spokeNum never shifts spokes still to be processed.
        ' With three spokes, fs ends as [m0, s0, m1, s1, m2, s2], where m_k lies between spoke k
        ' and spoke k+1.
        For spokeNum = spokes.Count - 1 To 0 Step -1
            Dim spoke1 = spokes(spokeNum)
            Dim spoke2 = spokes((spokeNum + 1) Mod spokes.Count)
            Dim end1 = spoke1.Last
            Dim end2 = spoke2.Last
            Dim beary1 As Double = bearing(centerNodeLoc, end1)
            Dim beary2 As Double = bearing(centerNodeLoc, end2)
            If beary1 < beary2 Then beary1 += 2 * Math.PI
            Dim beary As Double = (beary1 + beary2) / 2
            Dim dist1 As Double = distance(centerNodeLoc, end1)
            Dim dist2 As Double = distance(centerNodeLoc, end2)
            Dim dist As Double = (dist1 + dist2) / 2
            Dim angleDiff = beary1 - beary2
            'This algorithm won't work when the beay1 -beary2 is greater than 90 degrees.
            'In such a case, it will become non-convex, whereas the new TIN must be convex.
            'If the angle > 90 degrees but less than 180 degrees then the distance needs to be scaled by cos(angle - 90)
            If angleDiff > 1.5707963267948966 And angleDiff < Math.PI Then
                dist *= 0.25 + 0.75 * Math.Cos(angleDiff - 1.5707963267948966)
            End If
            If angleDiff >= Math.PI Then
                dist *= 0.25
            End If
            Dim mid As New geoPoint(centerNodeLoc.X + dist * Math.Sin(beary), centerNodeLoc.Y + dist * Math.Cos(beary))
            ' When the check is true, the mid point is shifted by the same vector the centre was
            ' dragged by.
            If vectorClockwiseBetween(centerNodeLoc, end2, newCenter, end1) Then
                mid = addVectors(mid, vectorFromPtToPt(centerNodeLoc, newCenter))
            End If
            fs.Insert(spokeNum, New DotSpatial.Data.Feature(DotSpatial.Topology.FeatureType.Line, conversion.coordList({apex, mid})))
        Next

        Dim outerFS As New List(Of DotSpatial.Data.IFeature)
        ' Mod joins the last ray end back to the first, closing the outer ring.
        For fNum = 0 To fs.Count - 1
            Dim start As geoPoint = conversion.geoList({fs(fNum).Coordinates.Last}).First
            Dim ending As geoPoint = conversion.geoList({fs((fNum + 1) Mod fs.Count).Coordinates.Last}).First
            outerFS.Add(New DotSpatial.Data.Feature(DotSpatial.Topology.FeatureType.Line, conversion.coordList({start, ending})))
        Next

        Dim newFS As New List(Of DotSpatial.Data.IFeature)
        newFS.AddRange(fs)
        newFS.AddRange(outerFS)
        Dim polyFS As New DotSpatial.Data.FeatureSet(DotSpatial.Topology.FeatureType.Line)
        For Each F In newFS
            polyFS.AddFeature(F)
        Next
        Dim B = New topology.cConstrainedTIN
        B.AddFeatureSet(polyFS, Nothing, 10)
        Return B
    End Function

    ''' <summary>
    ''' Must be called before the mouse handlers do anything. Only nodes on polygon boundaries are
    ''' indexed, with their node ID as user index, so hovering snaps only to those.
    ''' </summary>
    Public Sub setCartogram(cartogram As topology.cCartogram)
        C = cartogram
        cIndex = New SpatialIndexing.twoDTree
        For n = 0 To C.cartogramTIN.numNodes - 1
            If C.nodeOnPolyBoundary(n) Then
                Dim p = C.cartogramTIN.nodeGeo(n)
                cIndex.addPoint(p.X, p.Y, n, -1, -1, True)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Covers the whole current view of the drawing map, so drawMap must already be set.
    ''' </summary>
    Public ReadOnly Property AOI As DotSpatial.Data.Feature Implements ITransformation.AOI
        Get
            Return New DotSpatial.Data.Feature(New DotSpatial.Data.Shape(pDrawMap.ViewExtents))
        End Get
    End Property

    Public ReadOnly Property SourceTIN As topology.cTriangularNetwork Implements ITransformation.SourceTIN
        Get
            If Not Ready Then Return Nothing
            ' A fresh TIN is built on every read, and each read also rewrites spokes.
            Return createTIN(True)
        End Get
    End Property

    Public ReadOnly Property DestinationTIN As topology.cTriangularNetwork Implements ITransformation.DestinationTIN
        Get
            If Not Ready Then Return Nothing
            Return createTIN(False)
        End Get
    End Property

    Public ReadOnly Property DrawList As IEnumerable(Of frmCartogramStudio.cDrawObj) Implements ITransformation.DrawList
        Get
            ' Stays Nothing until the first hover selects a node or a mouse-leave resets it.
            Return pDrawList
        End Get
    End Property

    Public ReadOnly Property HelpText As String Implements ITransformation.HelpText
        Get
            Return "Click to drag on any node or vertex."
        End Get
    End Property

    ''' <summary>
    ''' newCenter is set only by a drag move, so Ready becomes True only once a node has been
    ''' pressed and the mouse has moved.
    ''' </summary>
    Public ReadOnly Property Ready As Boolean Implements ITransformation.Ready
        Get
            If C Is Nothing Then Return False
            If centerNodeID = -1 Then Return False
            If spokes Is Nothing Then Return False
            If Double.IsNaN(newCenter.X) Then Return False
            Return True
        End Get
    End Property

    Public Property drawMap As DotSpatial.Controls.Map Implements ITransformation.drawMap
        Get
            Return pDrawMap
        End Get
        Set(value As DotSpatial.Controls.Map)
            pDrawMap = value
        End Set
    End Property

    Public Sub HandleMouseDown(onMap As DotSpatial.Controls.Map, loc As TalneTro.Spatial.geoPoint) Implements ITransformation.HandleMouseDown
        ' A press with nothing selected leaves the state in selectingNode.
        If centerNodeID = -1 Then Return
        drawState = eDrawState.draggingNode
        dragOrigin = loc
        ' Gives newspokes a copy straight away; the next drag move replaces it with bent spokes.
        newspokes = copySpokes(spokes)
    End Sub

    Public Sub HandleMouseMove(onMap As DotSpatial.Controls.Map, loc As TalneTro.Spatial.geoPoint) Implements ITransformation.HandleMouseMove
        If C Is Nothing Then Return
        Select Case drawState
            Case eDrawState.selectingNode
                Dim nearestID = nearestNodeID(loc)
                ' Returning early when the nearest node is unchanged avoids rebuilding the spokes
                ' and the draw list on every small move.
                If nearestID = centerNodeID Then Exit Sub
                centerNodeID = nearestID
                Dim allBoundSpokes = C.boundSpokes(centerNodeID)
                spokes = spokesFromIDs(allBoundSpokes, C.cartogramTIN)
                pDrawList = nodeSelectionDrawList(spokes, allBoundSpokes)
            Case eDrawState.draggingNode
                ' The node moves by the mouse offset rather than jumping to the cursor. Pressing
                ' at (10,10), moving to (13,8), with the node at (100,50), gives newCenter
                ' (103,48).
                Dim translationVector As geoPoint = vectorFromPtToPt(dragOrigin, loc)
                Dim originalCenterLoc As geoPoint = C.cartogramTIN.nodeGeo(centerNodeID)
                newCenter = addVectors(translationVector, originalCenterLoc)
                newspokes = New List(Of List(Of geoPoint))
                For Each spoke In spokes
                    ' Each spoke keeps its far end fixed while its centre end follows newCenter.
                    Dim oldFinalVector = New Tuple(Of geoPoint, geoPoint)(originalCenterLoc, spoke.Last)
                    Dim newFinalVector = New Tuple(Of geoPoint, geoPoint)(newCenter, spoke.Last)
                    Dim newSpoke As List(Of geoPoint) = VectorToVectorTransform(spoke, oldFinalVector, newFinalVector)
                    newspokes.Add(newSpoke)
                Next
                Dim allBoundSpokes = C.boundSpokes(centerNodeID)
                ' The bent spokes go to the drawing map, while the source map still gets the
                ' original spoke IDs.
                pDrawList = nodeSelectionDrawList(newspokes, allBoundSpokes)
        End Select
    End Sub

    ''' <summary>
    ''' Because drawState stays draggingNode, moves after release keep dragging until the mouse
    ''' leaves.
    ''' </summary>
    Public Sub HandleMouseUp(onMap As DotSpatial.Controls.Map, loc As TalneTro.Spatial.geoPoint) Implements ITransformation.HandleMouseUp
        'Nothing to do, for this transformation!
    End Sub

    ''' <summary>
    ''' Clears the selection and puts newCenter back to NaN, so Ready is False again and the preview
    ''' is emptied.
    ''' </summary>
    Public Sub HandleMouseLeave() Implements ITransformation.HandleMouseLeave
        centerNodeID = -1
        newCenter = New geoPoint(Double.NaN, Double.NaN)
        drawState = eDrawState.selectingNode
        pDrawList = New List(Of frmCartogramStudio.cDrawObj)
    End Sub

End Class
