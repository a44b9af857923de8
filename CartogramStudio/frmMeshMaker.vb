' Hosts a map-based editor for a constrained triangulated mesh. The mesh is built from a line or
' polygon shapefile, whose edges become constraints, or it is loaded from a saved edge shapefile.
' It is then reshaped by bulk buttons (smooth, flip, split, buffer) or by single clicks on the
' map. Every operation works on the shared TIN field, and after a change updateInfo rebuilds the
' highlight lists, the panel counts and the medial-axis symbology before the map repaints. Mouse
' moves track the nearest node and edge, which mapCreate_Paint draws over the layers along with
' the highlighted nodes and edges. A tool button sets mouseAction to pick the click tool, and any
' tool-strip click resets it to none.
Imports DotSpatial.Data
Imports DotSpatial.Symbology
Imports DotSpatial.Topology
Imports topology
Imports TalneTro
Imports TalneTro.Feedback
Imports TalneTro.Spatial
Imports TalneTro.Data
Imports TalneTro.dsUtils


Public Class frmMeshMaker
    ''' <summary>
    ''' featLayer and featFS hold the base features from btnLoad. featFS is needed later to tell
    ''' nodes added to the mesh apart from the original vertices.
    ''' </summary>
    Dim featLayer As FeatureLayer
    Dim featFS As FeatureSet

    ''' <summary>
    ''' The mesh being edited; almost every handler exits at once while it is Nothing.
    ''' </summary>
    Dim TIN As cConstrainedTIN
    ''' <summary>
    ''' The map layer drawing TIN.edgeFS. It is removed and re-added whenever the TIN is replaced,
    ''' so only the current mesh's edges are shown.
    ''' </summary>
    Dim edgeLyr As FeatureLayer
    ''' <summary>
    ''' Node-ID pairs whose connecting edge could not be constrained on load. The list is reset to
    ''' empty when a TIN is loaded from file.
    ''' </summary>
    Dim failedConstraints As List(Of Tuple(Of Integer, Integer))
    Dim PT As ProgressTracker
    ''' <summary>
    ''' Selects what a map click does; none means clicks are left to the map's own function mode.
    ''' </summary>
    Dim mouseAction As eMouseAction = eMouseAction.none
    ''' <summary>
    ''' Pairs of node or edge ID and colour. updateInfo clears and refills them, and mapCreate_Paint
    ''' draws them on top of the layers.
    ''' </summary>
    Dim highlightNodes As New List(Of Tuple(Of Integer, Color))
    Dim highlightEdges As New List(Of Tuple(Of Integer, Color))
    Dim highlightPoint As Coordinate = Nothing
    ''' <summary>
    ''' The node and edge nearest the pointer, or -1 when the pointer is outside every triangle.
    ''' Both are reset to -1 when the TIN is replaced, so IDs from the old mesh are not drawn
    ''' against the new one.
    ''' </summary>
    Dim nearNodeID As Integer = -1
    Dim nearEdgeID As Integer = -1


    ''' <summary>
    ''' Click tools. Each tool button sets one of these and switches the map to FunctionMode.None so
    ''' the map does not also act on the click.
    ''' </summary>
    Private Enum eMouseAction
        none
        flip
        iron
        split
        constrain
    End Enum

    ''' <summary>
    ''' Hides the file, selection and attribute buttons that this form does not use. It then toggles
    ''' each CollapsableGroup once; their expanded state decides which panels updateInfo refreshes.
    ''' </summary>
    Private Sub frmMeshMaker_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.SuspendLayout()
        PT = New ProgressTracker(lblProgress, Nothing)

        'tool strip
        Dim disabledButtons() As String = {"cmdNew", "cmdOpen", "cmdSave", "cmdPrint", "toolStripSeparator1", "cmdAddData", "toolStripSeparator2", "cmdSelect", "toolStripSeparator3", "cmdInfo", "cmdTable", "cmdLabel"}
        For Each b As ToolStripItem In toolStrip.Items
            Dim itemName As String = b.Name
            If disabledButtons.Contains(itemName) Then b.Visible = False
        Next

        ' Sizes the controls panel to the data group plus a 5-pixel margin.
        panelControls.Width = cgData.Width + 5

        For Each c As Control In flowGroups.Controls
            If TypeOf c Is CollapsableGroup Then
                CType(c, CollapsableGroup).toggle()
            End If
        Next

        Me.ResumeLayout()
    End Sub

    Private Sub test()
        Dim SS As New SortedSet(Of Integer)
        Call SS.Add(1)
        Call SS.Remove(1)
    End Sub


    ''' <summary>
    ''' Sets a default symbolizer by geometry type: yellow polygons with blue outlines, thin pink
    ''' lines or small black dots. Any other feature type keeps its current symbolizer.
    ''' </summary>
    Sub assignSymbology(ByVal FL As FeatureLayer)
        Select Case FL.FeatureSet.FeatureType
            Case FeatureType.Polygon
                FL.Symbolizer = New PolygonSymbolizer(Color.LightYellow, Color.SteelBlue, 3)
            Case FeatureType.Line
                FL.Symbolizer = New LineSymbolizer(Color.Pink, 1)
            Case FeatureType.Point
                FL.Symbolizer = New PointSymbolizer(Color.Black, DotSpatial.Symbology.PointShape.Ellipse, 5)

        End Select
        Call FL.ApplyScheme(FL.Symbology)

    End Sub


    Private Sub btnLoad_Click(sender As Object, e As EventArgs) Handles btnLoad.Click
        ' A fresh dialog is created each time and disposed only after a successful load.
        dlgOpen = New OpenFileDialog
        With dlgOpen
            .Filter = "Shapefiles (*.shp)|*.shp"
            .Title = "Choose Line or Polygon Shapefile:"
        End With
        If dlgOpen.ShowDialog(Me) = DialogResult.OK Then
            ' Puts the map back in select mode, so a click tool chosen earlier stops taking effect
            ' until its button is pressed again.
            mapCreate.FunctionMode = DotSpatial.Controls.FunctionMode.Select
            Dim fileName As String = dlgOpen.FileName
            featFS = loadInFeatureMode(fileName)
            featLayer = mapCreate.Layers.Add(featFS)
            assignSymbology(featLayer)

            ' A new TIN replaces any previous one; the old mesh is dropped, not merged.
            TIN = New cConstrainedTIN
            nearNodeID = -1 : nearEdgeID = -1
            ' The returned pairs are the constraints that could not be inserted. They feed the
            ' failed-constraints grid and red node highlights through updateInfo.
            failedConstraints = TIN.AddFeatureSet(featFS, PT, 10)
            TIN.autoInsertMedialAxis(Nothing)
            ' The previous edge layer is removed before the new one is added, so two meshes are
            ' not drawn at once.
            If edgeLyr IsNot Nothing Then mapCreate.Layers.Remove(edgeLyr)
            edgeLyr = mapCreate.Layers.Add(TIN.edgeFS)
            assignSymbology(edgeLyr)

            dlgOpen.Dispose()

            ' Str puts a leading space before non-negative numbers, which separates the count from
            ' the preceding text in these labels.
            lblLastActionReport.Text = Str(failedConstraints.Count) & " edges could not be constrained."
            updateInfo()
        End If
    End Sub

    ''' <summary>
    ''' Replaces the current mesh with one read from an edge shapefile. The file is read into newTIN
    ''' before TIN, edgeLyr or the IDs change, so nothing is swapped until loading returns.
    ''' </summary>
    Private Sub btnLoadTIN_Click(sender As Object, e As EventArgs) Handles btnLoadTIN.Click
        dlgOpen = New OpenFileDialog
        With dlgOpen
            .Filter = "Shapefiles (*.shp)|*.shp"
            .Title = "Choose Line Shapefile with TIN Edges:"
        End With
        If dlgOpen.ShowDialog = DialogResult.OK Then
            Dim newTIN As New cConstrainedTIN
            Call newTIN.loadFromShapefile(dlgOpen.FileName, PT)
            mapCreate.SuspendLayout()

            mapCreate.Layers.Remove(edgeLyr)
            TIN = newTIN
            nearNodeID = -1 : nearEdgeID = -1
            ' A loaded mesh has no failed constraints to report, so the grid empties on the next
            ' updateInfo.
            failedConstraints = New List(Of Tuple(Of Integer, Integer))
            edgeLyr = mapCreate.Layers.Add(TIN.edgeFS)
            assignSymbology(edgeLyr)
            mapCreate.ResumeLayout()

            updateInfo()
        End If

    End Sub

    Private Sub btnSaveTIN_Click(sender As Object, e As EventArgs) Handles btnSaveTIN.Click
        If TIN Is Nothing Then Exit Sub
        Dim sdlg As New SaveFileDialog With {.Filter = "Shapefiles (*.shp)|*.shp", .Title = "Choose Line or Polygon Shapefile:"}
        If sdlg.ShowDialog(Me) = DialogResult.OK Then
            Call TIN.saveEdges(sdlg.FileName, True)
        End If
    End Sub

    ''' <summary>
    ''' Zooms the map to cover the end nodes of every selected failed-constraint row. Columns 0 and
    ''' 1 hold the node IDs added by updatedFailedConstraints. For rows (3,7) and (9,12), the extent
    ''' starts as the point at node 3 and grows to include nodes 7, 9 and 12.
    ''' </summary>
    Private Sub dgvFailedConstraints_SelectionChanged(sender As Object, e As EventArgs) Handles dgvFailedConstraints.SelectionChanged
        'show the nodes for any rows selected
        Dim nodeIDs As New List(Of Integer)
        For Each drw As DataGridViewRow In dgvFailedConstraints.SelectedRows
            nodeIDs.Add(CInt(drw.Cells(0).Value))
            nodeIDs.Add(CInt(drw.Cells(1).Value))
        Next
        If nodeIDs.Count > 0 Then
            Dim c As Coordinate = TIN.nodeCoordinate(nodeIDs(0))
            Dim ext As New Extent(c.X, c.Y, c.X, c.Y)
            For x = 1 To nodeIDs.Count - 1
                c = TIN.nodeCoordinate(nodeIDs(x))
                ext.ExpandToInclude(c.X, c.Y)
            Next
            mapCreate.ViewExtents = ext
        End If

    End Sub


    ''' <summary>
    ''' Narrows all edge IDs to unconstrained edges, then to those passing the node-constraint
    ''' filter, and splits what remains.
    ''' </summary>
    Private Sub btnSplitConnected_Click(sender As Object, e As EventArgs) Handles btnSplitConnected.Click
        If TIN Is Nothing Then Exit Sub
        Dim eIDs As List(Of Integer) = sequenceVector(TIN.numEdges).ToList
        eIDs = cTINUtils.filterEdgesByConstraint(TIN, False, eIDs, PT, 100)
        eIDs = cTINUtils.filterEdgesByNodeConstraint(TIN, True, True, eIDs, PT, 100)
        cTINUtils.splitEdges(TIN, eIDs, PT, 100)
        updateInfo()
    End Sub
    ''' <summary>
    ''' "Flip Connected": flips the edges that btnSplitConnected splits.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If TIN Is Nothing Then Exit Sub
        Dim eIDs As List(Of Integer) = sequenceVector(TIN.numEdges).ToList
        eIDs = cTINUtils.filterEdgesByConstraint(TIN, False, eIDs, PT, 100)
        eIDs = cTINUtils.filterEdgesByNodeConstraint(TIN, True, True, eIDs, PT, 100)
        cTINUtils.flipEdges(TIN, eIDs, True, PT, 100)
        updateInfo()
    End Sub
    ''' <summary>
    ''' Every edge ID starts in the list, and each checked option narrows it further. Checked
    ''' options therefore combine as an intersection, applied in the order shown.
    ''' </summary>
    Private Function designatedEdges() As List(Of Integer)
        'return the eIDs that are designated by the current menu options
        Dim eIDs As List(Of Integer) = sequenceVector(TIN.numEdges).ToList
        If chkConstrainedEdgesOnly.Checked Then eIDs = cTINUtils.filterEdgesByConstraint(TIN, True, eIDs, PT, 100)
        If chkUnconstrainedEdgesOnly.Checked Then eIDs = cTINUtils.filterEdgesByConstraint(TIN, False, eIDs, PT, 100)
        If chkHullEdgesOnly.Checked Then eIDs = cTINUtils.filterEdgesByNullPoly(TIN, True, eIDs, PT, 100)
        If chkNonHullEdgesOnly.Checked Then eIDs = cTINUtils.filterEdgesByNullPoly(TIN, False, eIDs, PT, 100)

        If chkEdgesBtwnConstrainedNodesOnly.Checked Then eIDs = cTINUtils.filterEdgesByNodeConstraint(TIN, True, True, eIDs, PT, 100)
        If chkEdgesWontConnectConstrainedWhenFlipped.Checked Then eIDs = cTINUtils.filterEdgesByFlipNodeConstraint(TIN, False, True, eIDs, PT, 100)

        Return eIDs
    End Function

    ''' <summary>
    ''' Only unconstrained nodes are passed to smoothNodes. Map-frame events are held during the
    ''' batch and released after it.
    ''' </summary>
    Private Sub btnSmoothAll_Click(sender As Object, e As EventArgs) Handles btnSmoothAll.Click
        If TIN Is Nothing Then Exit Sub
        'smooth all free nodes
        CType(mapCreate.MapFrame, IGroup).SuspendEvents()
        Dim nIDs As List(Of Integer) = sequenceVector(TIN.numNodes).ToList
        nIDs = cTINUtils.filterNodesByConstraint(TIN, False, nIDs, PT, 100)
        Dim nodesSmoothed As Integer = cTINUtils.smoothNodes(TIN, nIDs, eSmoothFunc.random, PT, 10)
        CType(mapCreate.MapFrame, IGroup).ResumeEvents()
        ' Only counts and the map refresh here; updateInfo is not called, so highlight lists keep
        ' their previous contents.
        updateNodeEdgeTriangleCounts()
        lblLastActionReport.Text = Str(nodesSmoothed) & " nodes smoothed."

    End Sub
    Private Sub btnAutoFlip_Click(sender As Object, e As EventArgs) Handles btnAutoFlip.Click
        If TIN Is Nothing Then Exit Sub
        CType(mapCreate.MapFrame, IGroup).SuspendEvents()
        Dim eIDs As List(Of Integer) = designatedEdges()
        ' Keeps the designated edges that pass the flip-degree filter using the value of
        ' udDegreeImprovement. The count reported is what flipEdges returns.
        eIDs = cTINUtils.filterEdgesByFlipNodeEquality(TIN, CInt(udDegreeImprovement.Value), True, eIDs, PT, 100)
        Dim edgesChanged As Integer = cTINUtils.flipEdges(TIN, eIDs, True, PT, 10)
        CType(mapCreate.MapFrame, IGroup).ResumeEvents()
        updateInfo()
        lblLastActionReport.Text = Str(edgesChanged) & " edges flipped."
    End Sub

    Private Sub btnBuffer_Click(sender As Object, e As EventArgs) Handles btnBuffer.Click
        If TIN Is Nothing Then Exit Sub
        CType(mapCreate.MapFrame, IGroup).SuspendEvents()
        ' The buffer percentage comes straight from udBufferPct. updateInfo runs while events are
        ' suspended, and an explicit Refresh follows their release.
        cTINUtils.bufferTIN(TIN, CDbl(udBufferPct.Value), PT, 100)
        updateInfo()
        CType(mapCreate.MapFrame, IGroup).ResumeEvents()
        mapCreate.Refresh()
    End Sub

    Private Sub btnSplitAngles_Click(sender As Object, e As EventArgs) Handles btnSplitAngles.Click
        If TIN Is Nothing Then Exit Sub
        CType(mapCreate.MapFrame, IGroup).SuspendEvents()
        Dim eIDs As List(Of Integer) = designatedEdges()
        ' Keeps the designated edges that pass the angle filter with udMinSplitDegrees.
        eIDs = cTINUtils.filterEdgesByAngle(TIN, CDbl(udMinSplitDegrees.Value), True, eIDs, PT, 100)
        cTINUtils.splitEdges(TIN, eIDs, PT, 10)
        CType(mapCreate.MapFrame, IGroup).ResumeEvents()
        updateNodeEdgeTriangleCounts()
        ' The reported count is the number of candidate edges passed to splitEdges; its result is
        ' not used.
        lblLastActionReport.Text = Str(eIDs.Count) & " edges split."
    End Sub

    Private Sub btnFlip3_Click(sender As Object, e As EventArgs) Handles btnFlip3.Click
        autoFlipFix(3)
    End Sub
    Private Sub btnFlip4_Click(sender As Object, e As EventArgs) Handles btnFlip4.Click
        autoFlipFix(4)
    End Sub
    ''' <summary>
    ''' For each node of degree deg, one of its surrounding flippable edges may be flipped. It
    ''' chooses the edge whose end nodes have the largest smaller degree, and flips only if that
    ''' degree exceeds deg + 1. Example with deg = 3: edges with end degrees (6,5) and (7,7) score 5
    ''' and 7, so the second is chosen and flipped because 7 &gt; 4; a best score of 4 would flip
    ''' nothing.
    ''' </summary>
    Private Sub autoFlipFix(ByVal deg As Integer)
        If TIN Is Nothing Then Exit Sub
        CType(mapCreate.MapFrame, IGroup).SuspendEvents()
        ' The upper bound is fixed when the loop starts, but flips change degrees as it runs, so
        ' later nodes are judged on the updated mesh.
        For rID As Integer = 0 To TIN.numNodes - 1
            If TIN.degree(rID) = deg Then
                'get edges flipable
                Dim eIDs As List(Of Integer) = TIN.surroundingEdges(rID, TIN.nodeEdgeIDs(rID))
                'identify which edge to flip
                Dim fEid As Integer = -1, maxPartnerDeg As Integer = -1
                For Each eID As Integer In eIDs
                    If (TIN.edgeFlippable(eID)) Then
                        Dim F1deg As Integer = TIN.degree(TIN.fromNode(eID))
                        Dim F2deg As Integer = TIN.degree(TIN.toNode(eID))
                        Dim cur As Integer = Math.Min(F1deg, F2deg)
                        ' Strict comparison keeps the first edge on ties. If no edge is flippable,
                        ' maxPartnerDeg stays -1 and the test below skips the flip.
                        If cur > maxPartnerDeg Then
                            maxPartnerDeg = cur
                            fEid = eID
                        End If
                    End If
                Next
                If maxPartnerDeg > deg + 1 Then TIN.flipEdge(fEid)
            End If
        Next
        updateInfo()
        CType(mapCreate.MapFrame, IGroup).ResumeEvents()
        mapCreate.Refresh()
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        If TIN Is Nothing Then Exit Sub
        ' Builds a cCartogram from the current mesh, passed as both arguments, and writes it as a
        ' .ctf file.
        Dim T As New cCartogram(TIN, TIN)
        Dim sdlg As New SaveFileDialog With {.Title = "Save Cartogram Mesh to:", _
                                             .Filter = "Cartogram Transformation Files (*.ctf)|*.ctf"}
        If sdlg.ShowDialog = DialogResult.OK Then
            Call T.saveTransformation(sdlg.FileName, True)
        End If

    End Sub

    ''' <summary>
    ''' Writes out the constrained mesh nodes that do not sit on an original feature vertex. Every
    ''' vertex of the base features goes into a 2-D tree. A constrained node whose location lookup
    ''' in that tree returns -1 becomes a point in the output.
    ''' </summary>
    Private Sub btnSaveAddedPoints_Click(sender As Object, e As EventArgs) Handles btnSaveAddedPoints.Click
        If featFS Is Nothing Then
            MsgBox("Load the base features first.")
            Exit Sub
        End If
        'extract added nodes
        Dim locNodeTree As New SpatialIndexing.twoDTree
        For x = 0 To featFS.NumRows - 1
            Dim f As Feature = featFS.GetFeature(x)
            'add the original feature nodes...
            For Each c As DotSpatial.Topology.Coordinate In f.Coordinates
                Call locNodeTree.addPoint(c.X, c.Y, -1, -1, -1, True, True)
            Next
        Next

        Dim addedNFS As New FeatureSet(FeatureType.Point)
        For nID As Integer = 0 To TIN.numNodes - 1
            If TIN.nodeConstrained(nID) Then
                Dim loc As geoPoint = TIN.nodeGeo(nID)
                If locNodeTree.nodeIDatLocation(loc.X, loc.Y) = -1 Then
                    addedNFS.AddFeature(New Feature(New Coordinate(loc.X, loc.Y)))
                End If
            End If
        Next
        addedNFS.Projection = TIN.prj
        ' When there are no such nodes, the user is told and no save dialog is shown.
        If addedNFS.NumRows = 0 Then
            MsgBox("No additional nodes found.")
            Exit Sub
        End If
        Dim sdlg As New SaveFileDialog With {.Filter = "Shapefiles (*.shp)|*.shp"}
        If sdlg.ShowDialog = DialogResult.OK Then
            'make sure the projection of the fs matches the base features
            addedNFS.Projection = featFS.Projection
            addedNFS.SaveAs(sdlg.FileName, True)
        End If

    End Sub


    ''' <summary>
    ''' Shows the pointer's map coordinates and tracks the nearest node and edge. These are searched
    ''' only when the pointer lies in a triangle found with a 1e-8 tolerance. Otherwise both IDs
    ''' become -1.
    ''' </summary>
    Private Sub mapCreate_MouseMove(sender As Object, e As MouseEventArgs) Handles mapCreate.MouseMove
        If TIN Is Nothing Then Exit Sub


        Dim mousePt As Coordinate = mapCreate.PixelToProj(e.Location)
        statusX.Text = numToText(mousePt.X, 4)
        statusY.Text = numToText(mousePt.Y, 4)


        Dim tID As Integer = TIN.TriangleContainingPoint(mousePt.X, mousePt.Y, 0.00000001, -1)
        Dim nID As Integer, eID As Integer
        If tID = -1 Then
            nID = -1
            eID = -1
        Else
            nID = TIN.nearestNodeID(mousePt.X, mousePt.Y)
            eID = TIN.nearestEdgeID(mousePt.X, mousePt.Y, tID)
        End If

        ' Status labels and the map are updated only when the nearest node or edge changes, so
        ' ordinary moves inside one element do not repaint.
        If nID <> nearNodeID OrElse eID <> nearEdgeID Then
            'update status strip
            nearNodeID = nID
            nearEdgeID = eID
            statusNode.Text = "Node: " & Str(nearNodeID)
            statusEdge.Text = "Edge: " & Str(nearEdgeID)
            statusTriangle.Text = "Triangle: " & Str(tID)
            If eID > -1 AndAlso TIN.edgeConstrained(eID) Then
                statusConstrained.Text = "constrained"
            Else
                statusConstrained.Text = "unconstrained"
            End If

            ' Invalidate followed by Update forces the paint to run now, so the highlighted
            ' element follows the cursor.
            mapCreate.Invalidate()
            mapCreate.Update()
        End If


    End Sub

    ''' <summary>
    ''' Highlights are rebuilt from scratch, and only expanded panels add to them, so a collapsed
    ''' panel's highlights disappear. The counts step refreshes the map after the lists are rebuilt,
    ''' so the paint sees the new highlights.
    ''' </summary>
    Private Sub updateInfo()
        'update the failed constraints grid
        If TIN Is Nothing Then Exit Sub
        highlightNodes.Clear()
        highlightEdges.Clear()
        If cgFailedConstraints.expanded Then Call updatedFailedConstraints()
        If cgDisconnectEdges.expanded Then Call updateConnectedEdges()
        If cgFixLowDegreeNodes.expanded Then Call updateNodeDegrees()
        Call updateNodeEdgeTriangleCounts()
        applyMedialAxisSymbology()

        mapCreate.Invalidate()
    End Sub

    ''' <summary>
    ''' Marks each edge as medial axis in a boolean attribute column, added if missing. An edge
    ''' counts when it and both of its end nodes are unconstrained. The layer then gets a
    ''' two-category scheme: thick dark magenta for true and thin salmon for false. Row x is taken
    ''' to be edge x, so the table's row order must match edge IDs.
    ''' </summary>
    Private Sub applyMedialAxisSymbology()
        If TIN Is Nothing OrElse edgeLyr Is Nothing Then Exit Sub
        Dim fs As FeatureSet = TIN.edgeFS
        Dim dt As DataTable = fs.DataTable
        Dim attName As String = "medialAxis"
        If Not dt.Columns.Contains(attName) Then
            Dim col As New DataColumn(attName, Type.GetType("System.Boolean"))
            dt.Columns.Add(col)
        End If
        Dim iCol As Integer = dt.Columns.IndexOf(attName)

        For x = 0 To fs.NumRows - 1
            Dim isMedialAxis As Boolean = False
            If Not TIN.edgeConstrained(x) AndAlso
                Not TIN.nodeConstrained(TIN.fromNode(x)) AndAlso
                    Not TIN.nodeConstrained(TIN.toNode(x)) Then
                'this edge is a medial axis edge
                isMedialAxis = True
            End If
            dt.Rows(x).Item(iCol) = isMedialAxis
        Next

        'update the underlying symbology
        Dim medialAxisScheme As New LineScheme
        medialAxisScheme.ClearCategories()
        Dim medialAxisEdges As New LineCategory(Color.DarkMagenta, 3)
        medialAxisEdges.FilterExpression = attName & " = TRUE"
        medialAxisScheme.AddCategory(medialAxisEdges)

        Dim nonMedialAxis As New LineCategory(Color.LightSalmon, 1)
        nonMedialAxis.FilterExpression = attName & " = FALSE"
        medialAxisScheme.AddCategory(nonMedialAxis)

        edgeLyr.Symbology = medialAxisScheme
    End Sub

    ''' <summary>
    ''' Lists each failed pair in the grid and marks both of its nodes red.
    ''' </summary>
    Private Sub updatedFailedConstraints()
        dgvFailedConstraints.SuspendLayout()
        dgvFailedConstraints.Rows.Clear()
        For Each Tup As Tuple(Of Integer, Integer) In failedConstraints
            dgvFailedConstraints.Rows.Add(Tup.Item1, Tup.Item2)
            highlightNodes.Add(New Tuple(Of Integer, Color)(Tup.Item1, Color.Red))
            highlightNodes.Add(New Tuple(Of Integer, Color)(Tup.Item2, Color.Red))
        Next
        dgvFailedConstraints.ResumeLayout()

    End Sub
    ''' <summary>
    ''' Lists and marks red each unconstrained edge whose two end nodes are both constrained. These
    ''' edges join constrained nodes across the mesh.
    ''' </summary>
    Private Sub updateConnectedEdges()
        Dim cnt As Integer = 0
        cmbConnectedEdges.Items.Clear()
        With TIN
            For eID As Integer = 0 To .numEdges - 1
                If Not .edgeConstrained(eID) AndAlso .nodeConstrained(.fromNode(eID)) AndAlso .nodeConstrained(.toNode(eID)) Then
                    cmbConnectedEdges.Items.Add(eID)
                    cnt += 1
                    highlightEdges.Add(New Tuple(Of Integer, Color)(eID, Color.Red))
                End If
            Next
        End With

        lblConnectedCount.Text = Str(cnt) & " connected edges"
    End Sub
    ''' <summary>
    ''' Counts and colours interior nodes of degree 3, 4, 8 and above 8. Hull nodes and degrees 5 to
    ''' 7 are left out, and the last counter covers every degree of 9 or more.
    ''' </summary>
    Private Sub updateNodeDegrees()
        Dim cnt4 As Integer = 0, cnt3 As Integer = 0, cnt8 As Integer = 0, cnt9 As Integer = 0
        For x = 0 To TIN.numNodes - 1
            If Not TIN.nodeOnHull(x) Then
                Dim deg As Integer = TIN.degree(x)
                If deg = 3 Then
                    highlightNodes.Add(New Tuple(Of Integer, Color)(x, Color.DarkMagenta))
                    cnt3 += 1
                ElseIf deg = 4 Then
                    highlightNodes.Add(New Tuple(Of Integer, Color)(x, Color.Magenta))
                    cnt4 += 1
                ElseIf deg = 8 Then
                    highlightNodes.Add(New Tuple(Of Integer, Color)(x, Color.SeaGreen))
                    cnt8 += 1
                ElseIf deg > 8 Then
                    highlightNodes.Add(New Tuple(Of Integer, Color)(x, Color.DarkSeaGreen))
                    cnt9 += 1
                End If
            End If
        Next
        lblDeg3Nodes.Text = "Degree 3: " & Str(cnt3)
        lblDeg4Nodes.Text = "Degree 4: " & Str(cnt4)
        lblDeg8Nodes.Text = "Degree 8: " & Str(cnt8)
        lblDeg9Plus.Text = "Degree 9+: " & Str(cnt9)
    End Sub

    Private Sub updateNodeEdgeTriangleCounts()
        If TIN Is Nothing Then Exit Sub
        lblNodeCount.Text = "Nodes: " & Str(TIN.numNodes)
        lblEdgeCount.Text = "Edges: " & Str(TIN.numEdges)
        lblTriangleCount.Text = "Triangles: " & Str(TIN.numPolys)
        ' DoEvents lets the label show before the map refresh runs.
        lblProgress.Text = "Refreshing map..."
        Application.DoEvents()
        mapCreate.Refresh()
        lblProgress.Text = ""
        'check the topology
        Dim topoErr As Exception = cTINUtils.checkTopology(TIN, 179.99)
        If topoErr IsNot Nothing Then
            lblLastActionReport.Text = "ERROR !!! " & vbCrLf & topoErr.Message
        End If

    End Sub


    ''' <summary>
    ''' Toggling a panel reruns updateInfo so its grid and highlights are filled or dropped at once.
    ''' </summary>
    Private Sub cgDisconnectEdges_toggled() Handles cgDisconnectEdges.toggled
        Call updateInfo()
    End Sub


    Private Sub cgFailedConstraints_toggled() Handles cgFailedConstraints.toggled
        Call updateInfo()
    End Sub


    Private Sub cgFixLowDegreeNodes_toggled() Handles cgFixLowDegreeNodes.toggled
        Call updateInfo()
    End Sub

    ''' <summary>
    ''' Any tool-strip click, such as a pan or zoom tool, turns the click tools off so map clicks do
    ''' not edit the mesh.
    ''' </summary>
    Private Sub toolStrip_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles toolStrip.ItemClicked
        'disable any mouse actions
        mouseAction = eMouseAction.none
    End Sub

    Private Sub btnFlip_Click(sender As Object, e As EventArgs) Handles btnFlip.Click
        mapCreate.FunctionMode = DotSpatial.Controls.FunctionMode.None

        mouseAction = eMouseAction.flip
    End Sub

    Private Sub btnIron_Click(sender As Object, e As EventArgs) Handles btnIron.Click
        mapCreate.FunctionMode = DotSpatial.Controls.FunctionMode.None
        mouseAction = eMouseAction.iron
    End Sub

    Private Sub btnSplit_Click(sender As Object, e As EventArgs) Handles btnSplit.Click
        mapCreate.FunctionMode = DotSpatial.Controls.FunctionMode.None
        mouseAction = eMouseAction.split
    End Sub
    Private Sub btnConstrain_Click(sender As Object, e As EventArgs) Handles btnConstrain.Click
        mapCreate.FunctionMode = DotSpatial.Controls.FunctionMode.None
        mouseAction = eMouseAction.constrain
    End Sub

    ''' <summary>
    ''' Sends the click to the handler for the current tool; with none selected, nothing happens.
    ''' </summary>
    Private Sub mapCreate_MouseClick(sender As Object, e As MouseEventArgs) Handles mapCreate.MouseClick
        'disable if no TIN
        If TIN Is Nothing Then Exit Sub

        Select Case mouseAction
            Case eMouseAction.flip
                handleClick_flip(e.Location)
            Case eMouseAction.iron
                handleClick_iron(e.Location)
            Case eMouseAction.split
                handleClick_split(e.Location)
            Case eMouseAction.constrain
                handleClick_constrain(e.Location)
        End Select

    End Sub

    ''' <summary>
    ''' Flips the edge nearest the click inside the triangle under it. Only edges with a triangle on
    ''' both sides are tried. After a successful flip, the edge feature set's vertices and envelope
    ''' are rebuilt so the layer draws the new geometry.
    ''' </summary>
    Private Sub handleClick_flip(ByVal loc As System.Drawing.Point)
        Dim projPt As Coordinate = mapCreate.PixelToProj(loc)
        Dim tID As Integer = TIN.TriangleContainingPoint(projPt.X, projPt.Y, 0.00000001, -1)
        Dim eID As Integer = TIN.nearestEdgeID(projPt.X, projPt.Y, tID)
        If TIN.RPoly(eID) > -1 AndAlso TIN.LPoly(eID) > -1 Then
            'try to flip this edge
            CType(mapCreate.MapFrame, IGroup).SuspendEvents()
            If TIN.flipEdge(eID) Then
                TIN.edgeFS.InitializeVertices()
                TIN.edgeFS.InvalidateEnvelope()
                lblLastActionReport.Text = "successfully flipped edge " & Str(eID)
                updateInfo()
            Else
                lblLastActionReport.Text = "unable to flip edge " & Str(eID)
            End If
            CType(mapCreate.MapFrame, IGroup).ResumeEvents()
        End If
    End Sub

    ''' <summary>
    ''' Moves the node nearest the click to the location smoothNodeLoc returns with kernelCenter,
    ''' with all four moveNode flags false. Hull nodes are not moved.
    ''' </summary>
    Private Sub handleClick_iron(ByVal loc As System.Drawing.Point)
        Dim projPt As Coordinate = mapCreate.PixelToProj(loc)
        Dim nID As Integer = TIN.nearestNodeID(projPt.X, projPt.Y)
        If Not TIN.nodeOnHull(nID) Then
            CType(mapCreate.MapFrame, IGroup).SuspendEvents()
            Dim newLoc As geoPoint = TIN.smoothNodeLoc(nID, 1, eSmoothFunc.kernelCenter)
            If TIN.moveNode(nID, newLoc.X, newLoc.Y, False, False, False, False) Then
                TIN.edgeFS.InitializeVertices()
                TIN.edgeFS.InvalidateEnvelope()
                lblLastActionReport.Text = "successfully smoothed node " & Str(nID)
                updateInfo()
            Else
                lblLastActionReport.Text = "unable to smooth node" & Str(nID)
            End If
            CType(mapCreate.MapFrame, IGroup).ResumeEvents()
        End If
    End Sub
    ''' <summary>
    ''' Splits the edge nearest the click when it has a triangle on both sides, then refreshes the
    ''' edge geometry and the panels.
    ''' </summary>
    Private Sub handleClick_split(ByVal loc As System.Drawing.Point)
        Dim projPt As Coordinate = mapCreate.PixelToProj(loc)
        Dim tID As Integer = TIN.TriangleContainingPoint(projPt.X, projPt.Y, 0.00000001, -1)
        Dim eID As Integer = TIN.nearestEdgeID(projPt.X, projPt.Y, tID)
        If TIN.RPoly(eID) > -1 AndAlso TIN.LPoly(eID) > -1 Then
            CType(mapCreate.MapFrame, IGroup).SuspendEvents()
            If TIN.splitEdge(eID, Nothing, True) Then
                TIN.edgeFS.InitializeVertices()
                TIN.edgeFS.InvalidateEnvelope()
                lblLastActionReport.Text = "successfully split edge " & Str(eID)
                updateInfo()
            Else
                lblLastActionReport.Text = "unable to split edge" & Str(eID)
            End If
            CType(mapCreate.MapFrame, IGroup).ResumeEvents()
        End If
    End Sub

    ''' <summary>
    ''' Toggles the constraint on the edge nearest the click when it has a triangle on both sides. A
    ''' hull edge keeps its state, and the message names the change that was refused. updateInfo is
    ''' not called here, so counts and highlights change on the next update.
    ''' </summary>
    Private Sub handleClick_constrain(ByVal loc As System.Drawing.Point)
        Dim projPt As Coordinate = mapCreate.PixelToProj(loc)
        Dim tID As Integer = TIN.TriangleContainingPoint(projPt.X, projPt.Y, 0.00000001, -1)
        Dim eID As Integer = TIN.nearestEdgeID(projPt.X, projPt.Y, tID)
        Dim endMsg As String = ""
        If TIN.LPoly(eID) > -1 AndAlso TIN.RPoly(eID) > -1 Then
            'toggle the constraint
            TIN.edgeConstrained(eID) = Not TIN.edgeConstrained(eID)
            endMsg = "Edge " & Str(eID)
            If TIN.edgeConstrained(eID) Then
                endMsg &= " constrained"
            Else
                endMsg &= " unconstrained"
            End If
        ElseIf TIN.edgeConstrained(eID) Then
            endMsg = "unable to unconstrain edge " & Str(eID)
        Else
            endMsg = "unable to constrain edge " & Str(eID)
        End If

        lblLastActionReport.Text = endMsg
    End Sub


    ''' <summary>
    ''' Draws over the map layers in this order: highlighted nodes, then highlighted edges, then the
    ''' element under the cursor for the current tool. The iron tool shows the nearest node; flip,
    ''' split and constrain show the nearest edge as a thick green line.
    ''' </summary>
    Private Sub mapCreate_Paint(sender As Object, e As PaintEventArgs) Handles mapCreate.Paint
        If TIN Is Nothing Then Exit Sub

        'highlightednodes
        For Each tup As Tuple(Of Integer, Color) In highlightNodes
            Dim nID As Integer = tup.Item1
            Dim c As Coordinate = TIN.nodeCoordinate(nID)
            Dim col As Color = tup.Item2
            drawPoint(mapCreate, e.Graphics, c, 5, col, col)
        Next

        'highlighted edges
        For Each tup As Tuple(Of Integer, Color) In highlightEdges
            Dim eID As Integer = tup.Item1
            Dim F As Integer = TIN.fromNode(eID)
            Dim T As Integer = TIN.toNode(eID)
            Dim fc As Coordinate = TIN.nodeCoordinate(F)
            Dim tc As Coordinate = TIN.nodeCoordinate(T)
            drawLine(mapCreate, e.Graphics, fc, tc, 1, tup.Item2)
        Next

        'nearest node
        Dim iron As Boolean = False, highlightEdge As Boolean = False
        Select Case mouseAction
            Case eMouseAction.flip
                highlightEdge = True
            Case eMouseAction.iron
                iron = True
            Case eMouseAction.split
                highlightEdge = True
            Case eMouseAction.constrain
                highlightEdge = True
        End Select
        If iron AndAlso nearNodeID > -1 Then
            Dim c As Coordinate = TIN.nodeCoordinate(nearNodeID)
            drawPoint(mapCreate, e.Graphics, c, 5, Color.Black, Color.DarkBlue)
        End If

        If highlightEdge AndAlso nearEdgeID > -1 Then
            'nearest edge
            Dim ecFrom As Coordinate = TIN.nodeCoordinate(TIN.fromNode(nearEdgeID))
            Dim ecTo As Coordinate = TIN.nodeCoordinate(TIN.toNode(nearEdgeID))
            drawLine(mapCreate, e.Graphics, ecFrom, ecTo, 5, Color.MediumSeaGreen)
        End If


    End Sub
End Class
