Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports CartogramStudio
Imports DotSpatial.Data
Imports DotSpatial.Topology
Imports TalneTro.Spatial
Imports topology
Imports Xunit

''' <summary>
''' Mesh Maker's jobs, each driven through the running form as a user would: groups expanded,
''' buttons clicked, map clicks and moves raised on the map. A file dialog gets its file name typed
''' in and its Open or Save button pressed.
''' </summary>
Public Class CartogramStudioTests
    Implements IDisposable

    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "meshmaker_" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

#Region "helpers"
    ''' <summary>
    ''' Two quadrilaterals sharing the side (110,0)-(100,120). The mesh built from them has one free
    ''' interior node of degree 4 in each.
    ''' </summary>
    Private Function twoPolygons() As String
        Dim fs As New FeatureSet(FeatureType.Polygon)
        fs.AddFeature(New Feature(FeatureType.Polygon, {New Coordinate(0, 0), New Coordinate(0, 100), New Coordinate(100, 120), New Coordinate(110, 0), New Coordinate(0, 0)}))
        fs.AddFeature(New Feature(FeatureType.Polygon, {New Coordinate(110, 0), New Coordinate(100, 120), New Coordinate(220, 90), New Coordinate(200, -10), New Coordinate(110, 0)}))
        fs.Projection = DotSpatial.Projections.KnownCoordinateSystems.Projected.UtmNad1983.NAD1983UTMZone10N
        Return saved(fs, "base.shp")
    End Function

    Private Function saved(fs As FeatureSet, name As String) As String
        fs.SaveAs(Path.Combine(dir, name), True)
        Return Path.Combine(dir, name)
    End Function

    ''' <summary>
    ''' Opens Mesh Maker and loads the two polygons as base features.
    ''' </summary>
    Private Function meshMaker(Optional baseFile As String = Nothing) As frmMeshMaker
        Dim frm As New frmMeshMaker
        frm.Show()
        Application.DoEvents()
        inFileDialog(If(baseFile, twoPolygons()), Sub() press(frm.cgData, frm.btnLoad))
        Return frm
    End Function

    ''' <summary>
    ''' Runs an action that opens a file dialog; once the dialog shows, types fileName into its file
    ''' name box and presses its Open or Save button. A message box, over the dialog or instead of
    ''' it, is closed with the dialog, so that the test fails instead of waiting.
    ''' </summary>
    Private Shared Sub inFileDialog(fileName As String, act As Action)
        ' Mono's dialog opens in the folder it showed last and fails when that folder is gone.
        GetType(Form).Assembly.GetType("System.Windows.Forms.MWFConfig")?.GetMethod("SetValue").Invoke(Nothing, {"FileDialog", "LastFolder", Path.GetTempPath()})
        Dim tmr As New Timer With {.Interval = 50}
        Dim answered As Boolean = False
        AddHandler tmr.Tick,
            Sub()
                Dim dlg As Form = Application.OpenForms.Cast(Of Form).Last()
                If TypeOf dlg Is frmMeshMaker OrElse Not dlg.Visible Then Return
                If dlg.GetType().Name <> "DialogForm" Then
                    For Each f In Application.OpenForms.Cast(Of Form).Where(Function(x) Not TypeOf x Is frmMeshMaker).Reverse().ToList() : f.Close() : Next
                    Return
                End If
                If answered Then Return
                answered = True
                Dim all As New List(Of Control)
                Dim walk As Action(Of Control) = Sub(c)
                                                     all.Add(c)
                                                     For Each k As Control In c.Controls : walk(k) : Next
                                                 End Sub
                walk(dlg)
                all.OfType(Of ComboBox).First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = fileName
                Dim ok = all.OfType(Of Button).First(Function(x) x.Text = "Open" OrElse x.Text = "Save")
                dlg.BeginInvoke(New Action(AddressOf ok.PerformClick))
            End Sub
        tmr.Start()
        act()
        tmr.Dispose()
    End Sub

    ''' <summary>
    ''' Expands the group if it is collapsed, then clicks the button in it.
    ''' </summary>
    Private Shared Sub press(group As TalneTro.CollapsableGroup, btn As Button)
        If Not group.expanded Then group.toggle()
        btn.PerformClick()
    End Sub

    ''' <summary>
    ''' Clicks a tool strip item with the mouse.
    ''' </summary>
    Private Shared Sub tool(frm As frmMeshMaker, item As ToolStripItem)
        Dim c As Point = item.Bounds.Location + New Size(item.Width \ 2, item.Height \ 2)
        For Each onEvent In {"OnMouseMove", "OnMouseDown", "OnMouseUp"}
            GetType(ToolStrip).GetMethod(onEvent, BindingFlags.NonPublic Or BindingFlags.Instance).
                Invoke(frm.toolStrip, {New MouseEventArgs(MouseButtons.Left, 1, c.X, c.Y, 0)})
        Next
    End Sub

    Private Shared Function TINof(frm As frmMeshMaker) As cConstrainedTIN
        Return CType(GetType(frmMeshMaker).GetField("TIN", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(frm), cConstrainedTIN)
    End Function

    ''' <summary>
    ''' Raises a map mouse event (OnMouseClick, OnMouseMove) at the pixel of a map location.
    ''' </summary>
    Private Shared Sub mouse(frm As frmMeshMaker, onEvent As String, x As Double, y As Double)
        Dim px As Point = frm.mapCreate.ProjToPixel(New Coordinate(x, y))
        GetType(Control).GetMethod(onEvent, BindingFlags.NonPublic Or BindingFlags.Instance).
            Invoke(frm.mapCreate, {New MouseEventArgs(MouseButtons.Left, 1, px.X, px.Y, 0)})
    End Sub

    Private Shared Function midpoint(T As cConstrainedTIN, eID As Integer) As Coordinate
        Dim a = T.nodeCoordinate(T.fromNode(eID)), b = T.nodeCoordinate(T.toNode(eID))
        Return New Coordinate((a.X + b.X) / 2, (a.Y + b.Y) / 2)
    End Function

    ''' <summary>
    ''' Node pairs of the constrained edges, each pair in order.
    ''' </summary>
    Private Shared Function constrainedPairs(T As cConstrainedTIN) As HashSet(Of String)
        Dim pairs As New HashSet(Of String)
        For e = 0 To T.numEdges - 1
            If T.edgeConstrained(e) Then pairs.Add(Math.Min(T.fromNode(e), T.toNode(e)) & "-" & Math.Max(T.fromNode(e), T.toNode(e)))
        Next
        Return pairs
    End Function

    ''' <summary>
    ''' Unconstrained edges whose two end nodes are both constrained.
    ''' </summary>
    Private Shared Function connectedEdges(T As cConstrainedTIN) As List(Of Integer)
        Return Enumerable.Range(0, T.numEdges).Where(Function(e) Not T.edgeConstrained(e) AndAlso
            T.nodeConstrained(T.fromNode(e)) AndAlso T.nodeConstrained(T.toNode(e))).ToList()
    End Function

    ''' <summary>
    ''' True when the map, drawn with the form's overlay, has the colour at the pixel of a location
    ''' or next to it.
    ''' </summary>
    Private Shared Function mapShows(frm As frmMeshMaker, c As Coordinate, col As Color) As Boolean
        Using bmp As New Bitmap(frm.mapCreate.Width, frm.mapCreate.Height)
            frm.mapCreate.DrawToBitmap(bmp, New Rectangle(Point.Empty, bmp.Size))
            Dim px As Point = frm.mapCreate.ProjToPixel(c)
            Return Enumerable.Range(-1, 3).Any(Function(dx) Enumerable.Range(-1, 3).Any(
                Function(dy) bmp.GetPixel(Math.Min(Math.Max(px.X + dx, 0), bmp.Width - 1), Math.Min(Math.Max(px.Y + dy, 0), bmp.Height - 1)).ToArgb() = col.ToArgb()))
        End Using
    End Function
#End Region


    ''' <summary>
    ''' Two lines crossing inside a square frame: the second diagonal cannot be constrained.
    ''' </summary>
    <Fact>
    Public Sub LoadBaseFeaturesBuildsConstrainedMeshAndListsFailedConstraints()
        Dim fs As New FeatureSet(FeatureType.Line)
        fs.AddFeature(New Feature(FeatureType.Line, {New Coordinate(0, 0), New Coordinate(0, 100), New Coordinate(100, 100), New Coordinate(100, 0), New Coordinate(0, 0)}))
        fs.AddFeature(New Feature(FeatureType.Line, {New Coordinate(0, 0), New Coordinate(100, 100)}))
        fs.AddFeature(New Feature(FeatureType.Line, {New Coordinate(0, 100), New Coordinate(100, 0)}))
        Using frm = meshMaker(saved(fs, "lines.shp"))
            Dim T = TINof(frm)
            Assert.Equal(Str(1) & " edges could not be constrained.", frm.lblLastActionReport.Text)
            ' The frame and the first diagonal are constrained; the crossing one is not.
            Assert.Equal(5, constrainedPairs(T).Count)
            Assert.Equal(Str(T.numNodes), frm.lblNodeCount.Text.Substring(7))

            frm.cgFailedConstraints.toggle()
            Assert.Equal(1, frm.dgvFailedConstraints.Rows.Cast(Of DataGridViewRow).Count(Function(r) Not r.IsNewRow))
            Dim a = T.nodeCoordinate(CInt(frm.dgvFailedConstraints.Rows(0).Cells(0).Value))
            Dim b = T.nodeCoordinate(CInt(frm.dgvFailedConstraints.Rows(0).Cells(1).Value))
            Assert.Equal({0.0, 100.0, 100.0, 0.0}, {a.X, a.Y, b.X, b.Y})

            Assert.True(mapShows(frm, a, Color.Red))
            ' Selecting the row zooms the map to its two nodes.
            frm.dgvFailedConstraints.ClearSelection()
            frm.dgvFailedConstraints.Rows(0).Selected = True
            Dim ext = frm.mapCreate.ViewExtents
            Assert.True(ext.MinX <= 0 AndAlso ext.MaxX >= 100 AndAlso ext.MinY <= 0 AndAlso ext.MaxY >= 100)
            Assert.True(ext.Width < 150 OrElse ext.Height < 150)
        End Using
    End Sub

    <Fact>
    Public Sub TinSavedAndLoadedBackKeepsNodesAndConstraints()
        Dim tinFile As String = Path.Combine(dir, "tin.shp")
        Dim saved As cConstrainedTIN
        Using frm = meshMaker()
            saved = TINof(frm)
            inFileDialog(tinFile, Sub() press(frm.cgData, frm.btnSaveTIN))
        End Using
        Using frm As New frmMeshMaker
            frm.Show()
            inFileDialog(tinFile, Sub() press(frm.cgData, frm.btnLoadTIN))
            Dim T = TINof(frm)
            Assert.Equal(saved.numNodes, T.numNodes)
            Assert.Equal(saved.numEdges, T.numEdges)
            Assert.Equal(constrainedPairs(saved), constrainedPairs(T))
            Assert.Same(T.edgeFS, CType(frm.mapCreate.Layers.Last(), DotSpatial.Symbology.FeatureLayer).DataSet)
            ' A loaded TIN has no failed constraints to review.
            frm.cgFailedConstraints.toggle()
            Assert.Equal(0, frm.dgvFailedConstraints.Rows.Cast(Of DataGridViewRow).Count(Function(r) Not r.IsNewRow))
        End Using
    End Sub

    <Fact>
    Public Sub ExportMeshWritesATransformationFileTheStudioOpens()
        Using frm = meshMaker()
            Dim T = TINof(frm)
            ' The file name gets the filter's extension.
            inFileDialog(Path.Combine(dir, "mesh"), Sub() press(frm.cgData, frm.btnSave))
            Dim fileName As String = Path.Combine(dir, "mesh.ctf")
            Assert.True(File.Exists(fileName))
            Dim C As New cCartogram(fileName, New TalneTro.Feedback.ProgressTracker(New Label, Nothing))
            Assert.Equal(T.numNodes, C.mapTIN.numNodes)
            Assert.Equal(T.numEdges, C.cartogramTIN.numEdges)
        End Using
    End Sub

    ''' <summary>
    ''' Splitting the shared constrained side adds a constrained node that no base feature has.
    ''' </summary>
    <Fact>
    Public Sub SaveAddedPointsWritesConstrainedNodesThatAreNotBaseVertices()
        Using frm = meshMaker()
            Dim T = TINof(frm)
            tool(frm, frm.btnSplit)
            mouse(frm, "OnMouseClick", 105, 60)
            inFileDialog(Path.Combine(dir, "added.shp"), Sub() press(frm.cgData, frm.btnSaveAddedPoints))
            Dim pts = FeatureSet.OpenFile(Path.Combine(dir, "added.shp"))
            Assert.Equal(1, pts.NumRows)
            Dim c = pts.GetFeature(0).Coordinates(0)
            Assert.Equal({105.0, 60.0}, {c.X, c.Y})
        End Using
    End Sub

    ''' <summary>
    ''' One point per hull side, bufferPct/200 of the root of the hull area out from its midpoint.
    ''' </summary>
    <Fact>
    Public Sub BufferAddsAPointOutsideEachHullSide()
        Using frm = meshMaker()
            Dim T = TINof(frm)
            Dim hull = T.polyNodeCoords(-1).Select(Function(c) New geoPoint(c.X, c.Y)).ToList()
            Dim n0 As Integer = T.numNodes
            frm.udBufferPct.Value = 20
            press(frm.cgBuffer, frm.btnBuffer)
            Assert.Equal(n0 + hull.Count, T.numNodes)
            Dim offset As Double = Math.Sqrt(Math.Abs(BKGeom.polygonArea(hull))) * 20 / 200
            For n = n0 To T.numNodes - 1
                Dim p = T.nodeGeo(n)
                Assert.False(BKGeom.pointInPolygon(p.X, p.Y, hull.Select(Function(h) h.X).ToArray, hull.Select(Function(h) h.Y).ToArray))
                Assert.Contains(hull, Function(h) Math.Abs(BKGeom.distance(p, BKGeom.midPoint(h, hull((hull.IndexOf(h) + 1) Mod hull.Count))) - offset) < 0.000001)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Unconstraining a side between two constrained nodes makes it a connected edge; Flip
    ''' Connected and Split Connected each leave none.
    ''' </summary>
    <Fact>
    Public Sub ConnectedEdgesListedThenFlippedOrSplit()
        Using frm = meshMaker()
            Dim T = TINof(frm)
            frm.cgDisconnectEdges.toggle()
            Assert.Equal(Str(0) & " connected edges", frm.lblConnectedCount.Text)

            tool(frm, frm.btnConstrain)
            mouse(frm, "OnMouseClick", 105, 60)
            Dim sharedID As Integer = T.sharedEdge_nodes(T.nearestNodeID(110, 0), T.nearestNodeID(100, 120))
            Assert.Equal({sharedID}, connectedEdges(T))
            frm.cgDisconnectEdges.toggle() : frm.cgDisconnectEdges.toggle()
            Assert.Equal({CObj(sharedID)}, frm.cmbConnectedEdges.Items.Cast(Of Object))
            Assert.Equal(Str(1) & " connected edges", frm.lblConnectedCount.Text)
            Assert.True(mapShows(frm, midpoint(T, sharedID), Color.Red))

            press(frm.cgDisconnectEdges, frm.Button1)
            Assert.Empty(connectedEdges(T))
            Assert.Equal(Str(0) & " connected edges", frm.lblConnectedCount.Text)

            mouse(frm, "OnMouseClick", 55, 0)
            Assert.Single(connectedEdges(T))
            Dim n0 As Integer = T.numNodes
            press(frm.cgDisconnectEdges, frm.btnSplitConnected)
            Assert.Empty(connectedEdges(T))
            Assert.Equal(n0 + 1, T.numNodes)
        End Using
    End Sub

    ''' <summary>
    ''' A 12-sided polygon: its mesh has degree-4 nodes next to nodes of higher degree.
    ''' </summary>
    <Fact>
    Public Sub FlipFourRaisesInteriorDegreeFourNodes()
        Dim fs As New FeatureSet(FeatureType.Polygon)
        fs.AddFeature(New Feature(FeatureType.Polygon, Enumerable.Range(0, 13).Select(Function(k) New Coordinate(100 * Math.Cos(-k * Math.PI / 6), 100 * Math.Sin(-k * Math.PI / 6)))))
        Using frm = meshMaker(saved(fs, "dodecagon.shp"))
            Dim T = TINof(frm)
            Dim deg4 = Function() Enumerable.Range(0, T.numNodes).Count(Function(n) Not T.nodeOnHull(n) AndAlso T.degree(n) = 4)
            frm.cgFixLowDegreeNodes.toggle()
            Dim before As Integer = deg4()
            Assert.True(before > 0)
            Assert.Equal("Degree 4: " & Str(before), frm.lblDeg4Nodes.Text)
            Dim pairs = constrainedPairs(T)
            press(frm.cgFixLowDegreeNodes, frm.btnFlip4)
            Assert.True(deg4() < before)
            Assert.Equal("Degree 4: " & Str(deg4()), frm.lblDeg4Nodes.Text)
            Assert.Equal(pairs, constrainedPairs(T))
            Assert.DoesNotContain("ERROR", frm.lblLastActionReport.Text)
        End Using
    End Sub

    ''' <summary>
    ''' Designated edges are the intersection of the checked restrictions.
    ''' </summary>
    <Fact>
    Public Sub DesignatedEdgesFlippedAndSplit()
        Using frm = meshMaker()
            Dim T = TINof(frm)
            Dim pairs = constrainedPairs(T)
            frm.cgMiscellaneous.toggle()
            frm.chkConstrainedEdgesOnly.Checked = True
            frm.chkUnconstrainedEdgesOnly.Checked = True
            frm.btnAutoFlip.PerformClick()
            Assert.Equal(Str(0) & " edges flipped.", frm.lblLastActionReport.Text)

            frm.chkConstrainedEdgesOnly.Checked = False
            frm.btnAutoFlip.PerformClick()
            Assert.Matches("^ [1-9][0-9]* edges flipped\.$", frm.lblLastActionReport.Text)
            Assert.Equal(pairs, constrainedPairs(T))

            Dim n0 As Integer = T.numNodes
            frm.udMinSplitDegrees.Value = 90
            frm.btnSplitAngles.PerformClick()
            Dim split As Integer = CInt(frm.lblLastActionReport.Text.Split(" "c)(1))
            Assert.True(split > 0)
            Assert.Equal(n0 + split, T.numNodes)
            Assert.Equal(pairs, constrainedPairs(T))
        End Using
    End Sub

    <Fact>
    Public Sub ClickToolsFlipSmoothSplitAndToggleConstraint()
        Using frm = meshMaker()
            Dim T = TINof(frm)
            Dim free As Integer = T.nearestNodeID(54.2, 54.37)
            Dim eID As Integer = Enumerable.Range(0, T.numEdges).First(Function(e) T.edgeFlippable(e) AndAlso T.LPoly(e) > -1 AndAlso T.RPoly(e) > -1)
            Dim across = {T.leftNode(eID), T.rightNode(eID)}
            Dim m = midpoint(T, eID)

            tool(frm, frm.btnFlip)
            mouse(frm, "OnMouseClick", m.X, m.Y)
            Assert.Equal("successfully flipped edge " & Str(eID), frm.lblLastActionReport.Text)
            Assert.Equal(across.OrderBy(Function(n) n), {T.fromNode(eID), T.toNode(eID)}.OrderBy(Function(n) n))

            Dim target As geoPoint = T.kernelCenter(free)
            Dim at = T.nodeCoordinate(free)
            tool(frm, frm.btnIron)
            mouse(frm, "OnMouseClick", at.X, at.Y)
            Assert.Equal("successfully smoothed node " & Str(free), frm.lblLastActionReport.Text)
            Assert.Equal(target.X, T.nodeCoordinate(free).X, 6)
            Assert.Equal(target.Y, T.nodeCoordinate(free).Y, 6)

            m = midpoint(T, eID)
            Dim n0 As Integer = T.numNodes, e0 As Integer = T.numEdges
            tool(frm, frm.btnSplit)
            mouse(frm, "OnMouseClick", m.X, m.Y)
            Assert.Equal("successfully split edge " & Str(eID), frm.lblLastActionReport.Text)
            Assert.Equal({n0 + 1, e0 + 3}, {T.numNodes, T.numEdges})
            Assert.Equal(m.X, T.nodeCoordinate(n0).X, 6)

            tool(frm, frm.btnConstrain)
            mouse(frm, "OnMouseClick", 0, 50)
            Dim side As Integer = T.sharedEdge_nodes(T.nearestNodeID(0, 0), T.nearestNodeID(0, 100))
            Assert.False(T.edgeConstrained(side))
            Assert.Equal("Edge " & Str(side) & " unconstrained", frm.lblLastActionReport.Text)
            mouse(frm, "OnMouseClick", 0, 50)
            Assert.True(T.edgeConstrained(side))
            Dim hullEdge As Integer = Enumerable.Range(0, T.numEdges).First(Function(e) T.LPoly(e) = -1 OrElse T.RPoly(e) = -1)
            m = midpoint(T, hullEdge)
            mouse(frm, "OnMouseClick", m.X, m.Y)
            Assert.Equal("unable to constrain edge " & Str(hullEdge), frm.lblLastActionReport.Text)

            ' Any other tool strip item ends the click tool.
            tool(frm, frm.btnSmoothAll)
            Dim report As String = frm.lblLastActionReport.Text
            mouse(frm, "OnMouseClick", 0, 50)
            Assert.True(T.edgeConstrained(side))
            Assert.Equal(report, frm.lblLastActionReport.Text)
        End Using
    End Sub

    <Fact>
    Public Sub SmoothAllMovesOnlyFreeInteriorNodes()
        Using frm = meshMaker()
            Dim T = TINof(frm)
            Dim before = Enumerable.Range(0, T.numNodes).Select(Function(n) T.nodeGeo(n)).ToList()
            tool(frm, frm.btnSmoothAll)
            Dim moved = Enumerable.Range(0, T.numNodes).Where(Function(n) T.nodeGeo(n).X <> before(n).X OrElse T.nodeGeo(n).Y <> before(n).Y).ToList()
            Assert.NotEmpty(moved)
            ' A node counts as smoothed when its move is allowed, even if it lands where it was.
            Assert.InRange(CInt(frm.lblLastActionReport.Text.Split(" "c)(1)), moved.Count, T.numNodes)
            Assert.All(moved, Sub(n) Assert.False(T.nodeConstrained(n) OrElse T.nodeOnHull(n)))
            ' Each lands inside the ring of its neighbours.
            For Each n In moved
                Dim ring = T.surroundingNodes(n).Select(Function(k) T.nodeGeo(k)).ToList()
                Assert.True(BKGeom.pointInPolygon(T.nodeGeo(n).X, T.nodeGeo(n).Y, ring.Select(Function(g) g.X).ToArray, ring.Select(Function(g) g.Y).ToArray))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The status strip names what is under the cursor; the smooth tool marks the nearest node and
    ''' the Fix Low Degree Nodes group its degree-4 nodes, until the group is collapsed.
    ''' </summary>
    <Fact>
    Public Sub StatusReadoutAndHighlightsFollowCursorAndGroups()
        Using frm = meshMaker()
            Dim T = TINof(frm)
            Dim free As Integer = T.nearestNodeID(54.2, 54.37)
            Dim at = T.nodeCoordinate(free)
            ' From another node first: the readout changes only with the nearest node or edge, and the
            ' X pointer may already have moved it.
            mouse(frm, "OnMouseMove", 190, 0)
            mouse(frm, "OnMouseMove", at.X + 1, at.Y)
            Dim p = frm.mapCreate.PixelToProj(frm.mapCreate.ProjToPixel(New Coordinate(at.X + 1, at.Y)))
            Dim tID As Integer = T.TriangleContainingPoint(p.X, p.Y, 0.00000001, -1)
            Dim eID As Integer = T.nearestEdgeID(p.X, p.Y, tID)
            Assert.Equal("Node: " & Str(free), frm.statusNode.Text)
            Assert.Equal("Edge: " & Str(eID), frm.statusEdge.Text)
            Assert.Equal("Triangle: " & Str(tID), frm.statusTriangle.Text)
            Assert.Equal(If(T.edgeConstrained(eID), "constrained", "unconstrained"), frm.statusConstrained.Text)
            Assert.Equal(TalneTro.Data.Numbers.numToText(p.X, 4), frm.statusX.Text)

            tool(frm, frm.btnIron)
            Assert.True(mapShows(frm, at, Color.DarkBlue))

            mouse(frm, "OnMouseMove", 0, 0)
            frm.cgFixLowDegreeNodes.toggle()
            Assert.Equal(4, T.degree(free))
            Assert.True(mapShows(frm, at, Color.Magenta))
            frm.cgFixLowDegreeNodes.toggle()
            Assert.False(mapShows(frm, at, Color.Magenta))
        End Using
    End Sub

End Class
