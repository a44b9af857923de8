' A test form builds a triangular network over a 100×100 extent, or loads one from an edge
' shapefile, and shows its triangles, edges and nodes as three map layers. The user can drag a
' node with the mouse. MouseDown picks the node nearest the click, MouseMove moves it and redraws
' the region around it, and MouseUp applies the final move, recomputes the "warp" colouring and
' refreshes the node index and vertices. The fields mouseLoc and nodeID carry the drag state
' between these handlers. Radio buttons switch between node moving and the map's own zoom and pan.
Imports DotSpatial.Data
Imports DotSpatial.Symbology
Imports DotSpatial.Topology
Imports DotSpatial.Controls

Public Class Test_FeatureClassEdit
    Dim TIN As topology.cTriangularNetwork
    Dim PolyFL As DotSpatial.Controls.MapPolygonLayer
    Dim nodeLayer As DotSpatial.Controls.MapPointLayer
    Dim edgeLayer As DotSpatial.Controls.MapLineLayer
    Private Enum eMouseMode
        MoveNode
        Zoom
        Pan
    End Enum
    ''' <summary>
    ''' Defaults to MoveNode, the enum's first value, until a radio button changes it; the map's
    ''' FunctionMode is not set until determineMouseMode runs.
    ''' </summary>
    Dim mouseMode As eMouseMode
    ''' <summary>
    ''' Projected cursor position while a drag is under way; Nothing means no drag, which the Paint,
    ''' MouseMove and MouseUp handlers check.
    ''' </summary>
    Dim mouseLoc As Coordinate = Nothing
    ''' <summary>
    ''' -1 means no node is selected.
    ''' </summary>
    Dim nodeID As Integer = -1
    Dim msg As String = "- idle -"

    Private Sub Test_FeatureClassEdit_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim testExtent As New Extent(0, 0, 100, 100)
        Dim testProjection As DotSpatial.Projections.ProjectionInfo
        testProjection = DotSpatial.Projections.KnownCoordinateSystems.Projected.UtmNad1983.NAD1983UTMZone10N
        Dim testDotBounds As FeatureSet
        ' Builds a polygon feature set of equilateral triangles over the test extent, then turns
        ' it into the network that the rest of the form edits.
        testDotBounds = topology.cTopoBuilder.EquilateralTriangleGrid(testExtent, 50, testProjection)
        TIN = topology.cTopoBuilder.buildTINfromPolyFS(testDotBounds, 0.000001, Nothing, -1, 10000)

        addTINtoMap()

    End Sub
    Private Sub updateAreaSymbology()
        Me.lblStatus.Text = "updating symbology..."
        ' Lets the label repaint before the distortion calculation blocks the UI thread.
        Application.DoEvents()

        ' This must run first: it writes the "warp" field into the triangle layer's data, and the
        ' gradient scheme on the next line reads that field.
        TIN.calcTriangleDistortion(PolyFL.DataSet, "warp")

        Dim myScheme As IPolygonScheme = TalneTro.Cartography.DS.unitGradientScheme(PolyFL.DataSet, "warp", Color.White, Color.Red, 10, Color.Transparent, 0, Color.White, 2)
        PolyFL.Symbology = myScheme

        Me.lblStatus.Text = "- idle -"
    End Sub
    Private Sub addTINtoMap()
        Me.mapMain.SuspendLayout()

        'coverage bg layer: triangles
        Me.mapMain.MapFrame.SuspendEvents()
        ' Events stay suspended while layers are cleared and re-added, so the map does not redraw
        ' part-way through; each suspend is matched by a resume below.
        Me.mapMain.Layers.SuspendEvents()
        ' Clearing first means a loaded network replaces the current layers instead of stacking on
        ' top of them.
        Me.mapMain.Layers.Clear()

        Dim polyFS As FeatureSet = TIN.polygonFS(Nothing, Nothing)
        PolyFL = Me.mapMain.Layers.Add(polyFS)
        ' PolyFL has to be assigned before this call, because updateAreaSymbology reads
        ' PolyFL.DataSet.
        updateAreaSymbology()

        'TIN edge layer
        Me.edgeLayer = Me.mapMain.Layers.Add(TIN.edgeFS)
        Dim edgeSymbol As New LineSymbolizer(Color.Pink, 1.0F)
        Me.edgeLayer.Symbolizer = edgeSymbol
        Me.edgeLayer.IsVisible = True

        'TIN node layer
        Me.nodeLayer = Me.mapMain.Layers.Add(TIN.nodeFS)
        Dim nodeSymb As New PointSymbolizer(Color.Blue, PointShape.Ellipse, 3.0F)
        Me.nodeLayer.Symbolizer = nodeSymb
        Me.nodeLayer.IsVisible = True

        Me.mapMain.ViewExtents = edgeLayer.Extent

        Me.mapMain.Layers.ResumeEvents()
        Me.mapMain.MapFrame.ResumeEvents()
        Me.mapMain.ResumeLayout()

        msg = "Nodes: " & TIN.numNodes.ToString
        msg &= vbCrLf & "Index Mode: " & TIN.edgeFS.IndexMode.ToString
        lblStatus.Text = msg
    End Sub
    Private Sub loadTinFromShapefile()
        Dim dialog As New OpenFileDialog
        dialog.Title = "Edge shapefile:"
        dialog.Filter = "Shapefiles (*.shp)|*.shp"
        If dialog.ShowDialog = DialogResult.OK Then

            Dim edgeFS As FeatureSet
            edgeFS = TalneTro.dsUtils.FS.loadInFeatureMode(dialog.FileName)
            Dim myTIN As New topology.cTriangularNetwork
            myTIN.loadFromEdgeFeatureSet(edgeFS, Nothing)
            ' The form's network is replaced only after the load, and addTINtoMap then rebuilds
            ' every layer from it.
            Me.TIN = myTIN

            addTINtoMap()
        End If
    End Sub
    Private Sub updateStatusMsg()
        msg = ""
        ' With no node selected, the status label is left empty.
        If nodeID > -1 Then msg &= "Node: " & nodeID.ToString
        lblStatus.Text = msg
    End Sub
    ''' <summary>
    ''' If no radio button is checked, the mode is left unchanged.
    ''' </summary>
    Private Sub determineMouseMode()
        If radMoveNode.Checked Then
            mouseMode = eMouseMode.MoveNode
            Me.mapMain.FunctionMode = FunctionMode.None
        ElseIf radZoom.Checked Then
            mouseMode = eMouseMode.Zoom
            Me.mapMain.FunctionMode = FunctionMode.ZoomIn
        ElseIf radPan.Checked Then
            mouseMode = eMouseMode.Pan
            Me.mapMain.FunctionMode = FunctionMode.Pan
        End If
    End Sub
    Private Sub radMoveNode_CheckedChanged(sender As Object, e As EventArgs) Handles radMoveNode.CheckedChanged
        determineMouseMode()
    End Sub
    Private Sub btnZoomOut_Click(sender As Object, e As EventArgs) Handles btnZoomOut.Click
        ' Passes the current view and factor 1.1 to resizeByFactor. Layout is suspended while the
        ' extent is set, then the map is refreshed.
        Dim newExtent As Extent = TalneTro.dsUtils.ExtentUtils.resizeByFactor(Me.mapMain.ViewExtents, 1.1)
        mapMain.SuspendLayout()
        Me.mapMain.ViewExtents = newExtent
        mapMain.ResumeLayout()
        mapMain.Refresh()
    End Sub
    Private Sub radZoom_CheckedChanged(sender As Object, e As EventArgs) Handles radZoom.CheckedChanged
        determineMouseMode()
    End Sub
    Private Sub radPan_CheckedChanged(sender As Object, e As EventArgs) Handles radPan.CheckedChanged
        determineMouseMode()
    End Sub
    Private Sub btnZoomAll_Click(sender As Object, e As EventArgs) Handles btnZoomAll.Click
        mapMain.ViewExtents = TIN.edgeFS.Extent
    End Sub
    Private Sub btnLoadTIN_Click(sender As Object, e As EventArgs) Handles btnLoadTIN.Click
        loadTinFromShapefile()
    End Sub
    Private Sub btnTest_Click(sender As Object, e As EventArgs) Handles btnTest.Click
        Dim dialog As New OpenFileDialog
        dialog.Filter = "Shapefiles (*.shp)|*.shp"
        If dialog.ShowDialog = DialogResult.OK Then

            Dim fs As FeatureSet = TalneTro.dsUtils.FS.loadInFeatureMode(dialog.FileName)


            For i As Integer = 0 To fs.NumRows - 1
                Dim pCount As Integer = fs.GetFeature(i).ShapeIndex.NumParts
            Next

        End If

    End Sub
    ''' <summary>
    ''' Draws a marker at a map coordinate. For size 12, s = 6, so the fill covers (x−6, y−6) at
    ''' 12×12 pixels and the outline (x−7, y−7) at 14×14. Int floors odd sizes: for size 5, s = 2.
    ''' </summary>
    Private Sub drawPoint(onMap As DotSpatial.Controls.Map, G As Graphics, C As DotSpatial.Topology.Coordinate, size As Integer, outlineColor As Color, fillColor As Color)
        Dim pixels As Point = onMap.ProjToPixel(C)
        Dim s As Integer = Int(size / 2)

        ' draw on map
        If outlineColor <> Color.Transparent Then
            Dim r2 As New Rectangle(pixels.X - s - 1, pixels.Y - s - 1, size + 2, size + 2)
            Dim p As New Pen(outlineColor)
            G.DrawEllipse(p, r2)
            p.Dispose()
        End If
        Dim r As New Rectangle(pixels.X - s, pixels.Y - s, size, size)
        Dim b As New SolidBrush(fillColor)
        G.FillEllipse(b, r)
        b.Dispose()
    End Sub
    Private Sub mapMain_Paint(sender As Object, e As PaintEventArgs) Handles mapMain.Paint
        ' The marker appears only during a drag, while mouseLoc is set.
        If mouseLoc IsNot Nothing Then
            drawPoint(Me.mapMain, e.Graphics, mouseLoc, 12, Color.Red, Color.Pink)
        End If
    End Sub
    Private Sub mapMain_MouseDown(sender As Object, e As MouseEventArgs) Handles mapMain.MouseDown
        If mouseMode = eMouseMode.MoveNode Then
            ' Converts the click to map units, finds the nearest node, and invalidates the map so
            ' Paint draws the marker. The status update below runs in every mode.
            mouseLoc = Me.mapMain.PixelToProj(e.Location)
            nodeID = TIN.ptIndex.nearestNodeID(mouseLoc.X, mouseLoc.Y, True)
            mapMain.Invalidate()
        End If
        updateStatusMsg()
    End Sub
    Private Sub mapMain_MouseMove(sender As Object, e As MouseEventArgs) Handles mapMain.MouseMove
        ' A drag continues only after a MoveNode MouseDown has set mouseLoc.
        If mouseMode = eMouseMode.MoveNode AndAlso mouseLoc IsNot Nothing Then
            mouseLoc = Me.mapMain.PixelToProj(e.Location)

            'refresh map canvas
            Dim rgn As DotSpatial.Data.Extent
            ' The region is taken before editMoveNode. It spans the new cursor position, the
            ' node's current position and every neighbouring node, so it covers all triangles
            ' touching the node.
            rgn = Me.nodeRegion
            Me.mapMain.ProjToPixel(rgn)
            Dim rgnList As New List(Of Extent)
            rgnList.Add(rgn)


            TIN.editMoveNode(nodeID, mouseLoc, PolyFL.DataSet)
            ' Redraws only the collected region, not the whole map.
            Me.mapMain.MapFrame.Initialize(rgnList)

        End If
    End Sub
    Private Sub mapMain_MouseUp(sender As Object, e As MouseEventArgs) Handles mapMain.MouseUp
        ' Applies the move only when a drag is active and a node was found.
        If mouseLoc IsNot Nothing AndAlso nodeID > -1 Then
            'refresh map canvas
            Dim rgn As DotSpatial.Data.Extent
            rgn = Me.nodeRegion
            Me.mapMain.ProjToPixel(rgn)
            Dim rgnList As New List(Of Extent)
            rgnList.Add(rgn)

            TIN.editMoveNode(nodeID, mouseLoc, PolyFL.DataSet)
            ' Distortion and colours are recomputed once, at release, and not on each MouseMove.
            updateAreaSymbology()
            Me.mapMain.MapFrame.Initialize(rgnList)

            ' The node index and vertices are also refreshed only once per drag, here at release.
            TIN.updateNodeIndex(False)
            TIN.updateVertices()
        End If
        ' Clearing mouseLoc ends the drag even when no node was found; nodeID keeps its value
        ' until the next MouseDown.
        mouseLoc = Nothing
    End Sub
    ''' <summary>
    ''' Returns Nothing when no drag is under way. Otherwise it starts from the cursor point and
    ''' grows to include the selected node and each node joined to it by an edge. Example: cursor
    ''' (55,40), node (50,50) and neighbours (0,50) and (25,93) give x 0–55 and y 40–93.
    ''' </summary>
    Private Function nodeRegion() As Extent
        If mouseLoc Is Nothing Then
            Return Nothing
        Else
            Dim rgn As New DotSpatial.Data.Extent(mouseLoc.X, mouseLoc.Y, mouseLoc.X, mouseLoc.Y)
            If nodeID = -1 Then
                Return rgn
            Else
                'consider moved node(s)
                Dim C As Coordinate
                C = TIN.nodeCoordinate(nodeID)
                rgn.ExpandToInclude(C.X, C.Y)
                For Each eID As Integer In TIN.nodeEdgeIDs(nodeID)
                    Dim otherNodeID As Integer
                    otherNodeID = TIN.otherNode(nodeID, eID)
                    C = TIN.nodeCoordinate(otherNodeID)
                    rgn.ExpandToInclude(C.X, C.Y)
                Next
                Return rgn
            End If
        End If
    End Function
End Class
