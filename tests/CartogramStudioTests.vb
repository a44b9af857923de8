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
''' The program's start and the jobs of Mesh Maker and Cartogram Studio, each driven through the
''' running form as a user would: groups expanded, buttons clicked, map clicks and moves raised on
''' the map. A file dialog gets its file name typed in and its Open or Save button pressed.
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
    ''' name box and presses its Open or Save button. Any other dialog but a message box, before or
    ''' after the file dialog, is handed to answer. A message box, over the dialog or instead of it,
    ''' is closed with the dialog, so that the test fails instead of waiting.
    ''' </summary>
    Private Shared Sub inFileDialog(fileName As String, act As Action, Optional answer As Action(Of Form) = Nothing)
        ' Mono's dialog opens in the folder it showed last and fails when that folder is gone; it
        ' may hang making thumbnails of the pictures in it, so it opens where the answer goes.
        GetType(Form).Assembly.GetType("System.Windows.Forms.MWFConfig")?.GetMethod("SetValue").Invoke(Nothing, {"FileDialog", "LastFolder", If(Path.GetDirectoryName(fileName), Path.GetTempPath())})
        Dim tmr As New Timer With {.Interval = 50}
        Dim answered As New List(Of Form)
        Dim before = Application.OpenForms.Cast(Of Form).ToList()
        AddHandler tmr.Tick,
            Sub()
                Dim dlg As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(x) Not before.Contains(x))
                If dlg Is Nothing OrElse Not dlg.Visible OrElse Not dlg.IsHandleCreated OrElse answered.Contains(dlg) Then Return
                If dlg.GetType().Name <> "DialogForm" Then
                    If answer IsNot Nothing AndAlso dlg.GetType().Name <> "MessageBoxForm" Then
                        answered.Add(dlg)
                        dlg.BeginInvoke(answer, dlg)
                        Return
                    End If
                    For Each f In Application.OpenForms.Cast(Of Form).Where(Function(x) Not before.Contains(x)).Reverse().ToList() : f.Close() : Next
                    Return
                End If
                answered.Add(dlg)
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
    Private Shared Sub tool(item As ToolStripItem)
        Dim c As Point = item.Bounds.Location + New Size(item.Width \ 2, item.Height \ 2)
        For Each onEvent In {"OnMouseMove", "OnMouseDown", "OnMouseUp"}
            GetType(ToolStrip).GetMethod(onEvent, BindingFlags.NonPublic Or BindingFlags.Instance).
                Invoke(item.Owner, {New MouseEventArgs(MouseButtons.Left, 1, c.X, c.Y, 0)})
        Next
    End Sub

    Private Shared Function TINof(frm As frmMeshMaker) As cConstrainedTIN
        Return CType(GetType(frmMeshMaker).GetField("TIN", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(frm), cConstrainedTIN)
    End Function

    ''' <summary>
    ''' Raises a map mouse event (OnMouseClick, OnMouseMove, OnMouseDown, OnMouseUp) at the pixel
    ''' of a map location.
    ''' </summary>
    Private Shared Sub mouse(map As DotSpatial.Controls.Map, onEvent As String, x As Double, y As Double)
        Dim px As Point = map.ProjToPixel(New Coordinate(x, y))
        GetType(Control).GetMethod(onEvent, BindingFlags.NonPublic Or BindingFlags.Instance).
            Invoke(map, {New MouseEventArgs(MouseButtons.Left, 1, px.X, px.Y, 0)})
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
    Private Shared Function mapShows(map As DotSpatial.Controls.Map, c As Coordinate, col As Color) As Boolean
        Using bmp As New Bitmap(map.Width, map.Height)
            map.DrawToBitmap(bmp, New Rectangle(Point.Empty, bmp.Size))
            Dim px As Point = map.ProjToPixel(c)
            Return Enumerable.Range(-1, 3).Any(Function(dx) Enumerable.Range(-1, 3).Any(
                Function(dy) bmp.GetPixel(Math.Min(Math.Max(px.X + dx, 0), bmp.Width - 1), Math.Min(Math.Max(px.Y + dy, 0), bmp.Height - 1)).ToArgb() = col.ToArgb()))
        End Using
    End Function

    ''' <summary>
    ''' Mesh Maker's export of the base features, opened in a new studio through File > Open
    ''' Transformation.
    ''' </summary>
    Private Function studio(Optional baseFile As String = Nothing) As frmCartogramStudio
        Dim fileName As String = Path.Combine(dir, "mesh.ctf")
        Using frm = meshMaker(baseFile)
            inFileDialog(fileName, Sub() press(frm.cgData, frm.btnSave))
        End Using
        Dim st As New frmCartogramStudio
        st.Show()
        Application.DoEvents()
        inFileDialog(fileName, Sub() st.mnuOpen.PerformClick())
        Return st
    End Function

    ''' <summary>
    ''' Four squares meeting at (100,100).
    ''' </summary>
    Private Function fourSquares() As String
        Dim fs As New FeatureSet(FeatureType.Polygon)
        For Each o In {New Coordinate(0, 0), New Coordinate(100, 0), New Coordinate(0, 100), New Coordinate(100, 100)}
            fs.AddFeature(New Feature(FeatureType.Polygon, {o, New Coordinate(o.X, o.Y + 100), New Coordinate(o.X + 100, o.Y + 100), New Coordinate(o.X + 100, o.Y), o}))
        Next
        fs.Projection = DotSpatial.Projections.KnownCoordinateSystems.Projected.UtmNad1983.NAD1983UTMZone10N
        Return saved(fs, "squares.shp")
    End Function

    Private Shared Function nodes(T As cTriangularNetwork) As List(Of (Double, Double))
        Return Enumerable.Range(0, T.numNodes).Select(Function(n) (T.nodeCoordinate(n).X, T.nodeCoordinate(n).Y)).ToList()
    End Function

    ''' <summary>
    ''' Where the cartogram has a node against the map.
    ''' </summary>
    Private Shared Function shift(C As cCartogram, n As Integer) As Coordinate
        Dim m = C.mapTIN.nodeCoordinate(n), t = C.cartogramTIN.nodeCoordinate(n)
        Return New Coordinate(t.X - m.X, t.Y - m.Y)
    End Function

    ''' <summary>
    ''' The Nudge tool's moves on the target map: From follows the mouse up to the first release,
    ''' then To up to the second.
    ''' </summary>
    Private Shared Sub nudge(st As frmCartogramStudio, from As Coordinate, [to] As Coordinate)
        For Each p In {from, [to]}
            mouse(st.mapTarget, "OnMouseMove", p.X, p.Y)
            mouse(st.mapTarget, "OnMouseDown", p.X, p.Y)
            mouse(st.mapTarget, "OnMouseUp", p.X, p.Y)
        Next
    End Sub

    ''' <summary>
    ''' The base polygons with 100 and 300 people, added through File > Add Data Layer.
    ''' </summary>
    Private Sub addPeople(st As frmCartogramStudio)
        Dim fs As FeatureSet = TalneTro.dsUtils.FS.loadInFeatureMode(Path.Combine(dir, "base.shp"))
        fs.DataTable.Columns.Add("POP", GetType(Double))
        fs.DataTable.Rows(0)("POP") = 100
        fs.DataTable.Rows(1)("POP") = 300
        inFileDialog(saved(fs, "people.shp"), Sub() st.mnuAddDataLayer.PerformClick(),
            Sub(box)
                box.Controls.OfType(Of TextBox)().Single().Text = "POP"
                CType(box.AcceptButton, Button).PerformClick()
            End Sub)
    End Sub

    ''' <summary>
    ''' Edit > Options, with the dialog's values chosen before OK is pressed.
    ''' </summary>
    Private Shared Sub setOptions(st As frmCartogramStudio, choose As Action(Of frmOptions))
        inFileDialog(Nothing, Sub() st.mnuOptions.PerformClick(),
            Sub(o)
                choose(CType(o, frmOptions))
                CType(o, frmOptions).btnOK.PerformClick()
            End Sub)
    End Sub

    Private Shared Function polygonLayer(map As DotSpatial.Controls.Map) As DotSpatial.Controls.MapPolygonLayer
        Return map.Layers.OfType(Of DotSpatial.Controls.MapPolygonLayer)().Single()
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

            Assert.True(mapShows(frm.mapCreate, a, Color.Red))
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
            ' Without base features there are no added points to tell apart, and nothing is saved.
            inFileDialog(Path.Combine(dir, "added.shp"), Sub() press(frm.cgData, frm.btnSaveAddedPoints))
            Assert.False(File.Exists(Path.Combine(dir, "added.shp")))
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
            tool(frm.btnSplit)
            mouse(frm.mapCreate, "OnMouseClick", 105, 60)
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

            tool(frm.btnConstrain)
            mouse(frm.mapCreate, "OnMouseClick", 105, 60)
            Dim sharedID As Integer = T.sharedEdge_nodes(T.nearestNodeID(110, 0), T.nearestNodeID(100, 120))
            Assert.Equal({sharedID}, connectedEdges(T))
            frm.cgDisconnectEdges.toggle() : frm.cgDisconnectEdges.toggle()
            Assert.Equal({CObj(sharedID)}, frm.cmbConnectedEdges.Items.Cast(Of Object))
            Assert.Equal(Str(1) & " connected edges", frm.lblConnectedCount.Text)
            Assert.True(mapShows(frm.mapCreate, midpoint(T, sharedID), Color.Red))

            press(frm.cgDisconnectEdges, frm.Button1)
            Assert.Empty(connectedEdges(T))
            Assert.Equal(Str(0) & " connected edges", frm.lblConnectedCount.Text)

            mouse(frm.mapCreate, "OnMouseClick", 55, 0)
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

            tool(frm.btnFlip)
            mouse(frm.mapCreate, "OnMouseClick", m.X, m.Y)
            Assert.Equal("successfully flipped edge " & Str(eID), frm.lblLastActionReport.Text)
            Assert.Equal(across.OrderBy(Function(n) n), {T.fromNode(eID), T.toNode(eID)}.OrderBy(Function(n) n))

            Dim target As geoPoint = T.kernelCenter(free)
            Dim at = T.nodeCoordinate(free)
            tool(frm.btnIron)
            mouse(frm.mapCreate, "OnMouseClick", at.X, at.Y)
            Assert.Equal("successfully smoothed node " & Str(free), frm.lblLastActionReport.Text)
            Assert.Equal(target.X, T.nodeCoordinate(free).X, 6)
            Assert.Equal(target.Y, T.nodeCoordinate(free).Y, 6)

            m = midpoint(T, eID)
            Dim n0 As Integer = T.numNodes, e0 As Integer = T.numEdges
            tool(frm.btnSplit)
            mouse(frm.mapCreate, "OnMouseClick", m.X, m.Y)
            Assert.Equal("successfully split edge " & Str(eID), frm.lblLastActionReport.Text)
            Assert.Equal({n0 + 1, e0 + 3}, {T.numNodes, T.numEdges})
            Assert.Equal(m.X, T.nodeCoordinate(n0).X, 6)

            tool(frm.btnConstrain)
            mouse(frm.mapCreate, "OnMouseClick", 0, 50)
            Dim side As Integer = T.sharedEdge_nodes(T.nearestNodeID(0, 0), T.nearestNodeID(0, 100))
            Assert.False(T.edgeConstrained(side))
            Assert.Equal("Edge " & Str(side) & " unconstrained", frm.lblLastActionReport.Text)
            mouse(frm.mapCreate, "OnMouseClick", 0, 50)
            Assert.True(T.edgeConstrained(side))
            Dim hullEdge As Integer = Enumerable.Range(0, T.numEdges).First(Function(e) T.LPoly(e) = -1 OrElse T.RPoly(e) = -1)
            m = midpoint(T, hullEdge)
            mouse(frm.mapCreate, "OnMouseClick", m.X, m.Y)
            Assert.Equal("unable to constrain edge " & Str(hullEdge), frm.lblLastActionReport.Text)

            ' Any other tool strip item ends the click tool.
            tool(frm.btnSmoothAll)
            Dim report As String = frm.lblLastActionReport.Text
            mouse(frm.mapCreate, "OnMouseClick", 0, 50)
            Assert.True(T.edgeConstrained(side))
            Assert.Equal(report, frm.lblLastActionReport.Text)
        End Using
    End Sub

    ''' <summary>
    ''' A smaller mesh loaded while the Flip tool marks an edge of the larger one is drawn without it.
    ''' </summary>
    <Fact>
    Public Sub LoadWithAClickToolActiveDrawsTheNewMesh()
        Dim fs As New FeatureSet(FeatureType.Polygon)
        fs.AddFeature(New Feature(FeatureType.Polygon, {New Coordinate(0, 0), New Coordinate(0, 100), New Coordinate(100, 0), New Coordinate(0, 0)}))
        Using frm = meshMaker()
            Dim T = TINof(frm)
            tool(frm.btnFlip)
            Dim m = midpoint(T, T.numEdges - 1)
            mouse(frm.mapCreate, "OnMouseMove", m.X, m.Y)
            ' The pointer rests on the Load button, off the map.
            Cursor.Position = frm.btnLoad.PointToScreen(New Point(2, 2))
            inFileDialog(saved(fs, "triangle.shp"), Sub() press(frm.cgData, frm.btnLoad))
            Assert.True(TINof(frm).numEdges < T.numEdges)
            Assert.False(mapShows(frm.mapCreate, m, Color.MediumSeaGreen))
        End Using
    End Sub

    <Fact>
    Public Sub ExpandedGroupsShowEveryControlPlacedInThem()
        Using frm As New frmMeshMaker
            frm.Show()
            For Each cg In frm.flowGroups.Controls.OfType(Of TalneTro.CollapsableGroup)()
                cg.toggle()
                Assert.All(cg.Controls.Cast(Of Control), Sub(c) Assert.True(cg.ClientRectangle.Contains(c.Bounds), c.Name))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Before any mesh is loaded, the buttons that work on one do nothing, and nothing is saved.
    ''' </summary>
    <Fact>
    Public Sub ButtonsBeforeAnyMeshIsLoadedDoNothing()
        Using frm As New frmMeshMaker
            frm.Show()
            For Each cg In frm.flowGroups.Controls.OfType(Of TalneTro.CollapsableGroup)()
                For Each b In cg.Controls.OfType(Of Button)().Where(Function(x) x IsNot frm.btnLoad AndAlso x IsNot frm.btnLoadTIN).ToList()
                    inFileDialog(Path.Combine(dir, "none"), Sub() press(cg, b))
                Next
            Next
            tool(frm.btnSmoothAll)
            Assert.Empty(Directory.GetFiles(dir))
        End Using
    End Sub

    <Fact>
    Public Sub SmoothAllMovesOnlyFreeInteriorNodes()
        Using frm = meshMaker()
            Dim T = TINof(frm)
            Dim before = Enumerable.Range(0, T.numNodes).Select(Function(n) T.nodeGeo(n)).ToList()
            tool(frm.btnSmoothAll)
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
            mouse(frm.mapCreate, "OnMouseMove", 190, 0)
            mouse(frm.mapCreate, "OnMouseMove", at.X + 1, at.Y)
            Dim p = frm.mapCreate.PixelToProj(frm.mapCreate.ProjToPixel(New Coordinate(at.X + 1, at.Y)))
            Dim tID As Integer = T.TriangleContainingPoint(p.X, p.Y, 0.00000001, -1)
            Dim eID As Integer = T.nearestEdgeID(p.X, p.Y, tID)
            Assert.Equal("Node: " & Str(free), frm.statusNode.Text)
            Assert.Equal("Edge: " & Str(eID), frm.statusEdge.Text)
            Assert.Equal("Triangle: " & Str(tID), frm.statusTriangle.Text)
            Assert.Equal(If(T.edgeConstrained(eID), "constrained", "unconstrained"), frm.statusConstrained.Text)
            Assert.Equal(TalneTro.Data.Numbers.numToText(p.X, 4), frm.statusX.Text)

            tool(frm.btnIron)
            Assert.True(mapShows(frm.mapCreate, at, Color.DarkBlue))

            mouse(frm.mapCreate, "OnMouseMove", 0, 0)
            frm.cgFixLowDegreeNodes.toggle()
            Assert.Equal(4, T.degree(free))
            Assert.True(mapShows(frm.mapCreate, at, Color.Magenta))
            frm.cgFixLowDegreeNodes.toggle()
            Assert.False(mapShows(frm.mapCreate, at, Color.Magenta))
        End Using
    End Sub

    ''' <summary>
    ''' The program starts with the picker as its main form and runs on until the last form
    ''' closes: each button opens its tool and the picker closes itself.
    ''' </summary>
    <Fact>
    Public Sub StartShowsThePickerWhoseButtonsOpenEachTool()
        Dim app As New Global.CartogramStudio.My.MyApplication
        Dim base = GetType(ApplicationServices.WindowsFormsApplicationBase)
        Assert.Equal(ApplicationServices.ShutdownMode.AfterAllFormsClose, base.GetProperty("ShutdownStyle", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(app))
        base.GetMethod("OnCreateMainForm", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(app, Nothing)
        Dim picker = CType(base.GetProperty("MainForm", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(app), AppPicker)
        Dim opened As New List(Of Type)
        For Each launch In New Func(Of AppPicker, Button)() {Function(p) p.btnLaunchCartogramStudio, Function(p) p.btnLaunchMeshMaker, Function(p) p.btnLaunchSimplifier}
            If picker Is Nothing Then picker = New AppPicker
            picker.Show()
            Dim before = Application.OpenForms.Cast(Of Form).ToList()
            launch(picker).PerformClick()
            Assert.True(picker.IsDisposed)
            Dim shown As Form = Application.OpenForms.Cast(Of Form).Single(Function(f) Not before.Contains(f))
            Assert.True(shown.Visible)
            opened.Add(shown.GetType())
            shown.Close()
            picker = Nothing
        Next
        Assert.Equal({GetType(frmCartogramStudio), GetType(frmMeshMaker), GetType(FeatureSimplification.frmSimplification)}, opened)
    End Sub

    ''' <summary>
    ''' File > Open Transformation shows Mesh Maker's export on both maps with its polygon
    ''' boundaries marked for Node Drag; File > Save Transformation writes what the studio holds.
    ''' </summary>
    <Fact>
    Public Sub OpenShowsMeshMakersExportAndSaveWritesIt()
        Using st = studio()
            Dim C = st.cartogram
            For Each shown In {(st.mapSource, C.mapTIN), (st.mapTarget, C.cartogramTIN)}
                Dim edges = shown.Item1.Layers.OfType(Of DotSpatial.Controls.MapLineLayer).Single()
                Assert.Same(shown.Item2.edgeFS, edges.DataSet)
                Assert.True(edges.IsVisible)
                Dim xt = shown.Item2.edgeFS.Extent
                Assert.True(shown.Item1.ViewExtents.Contains(New Coordinate(xt.MinX, xt.MinY)) AndAlso shown.Item1.ViewExtents.Contains(New Coordinate(xt.MaxX, xt.MaxY)))
            Next
            Assert.True(C.nodeIsJunction(C.mapTIN.nearestNodeID(100, 120)))
            Assert.True(st.btnNodeDrag.Enabled)
            Assert.False(st.mnuUndo.Enabled)

            inFileDialog(Path.Combine(dir, "saved"), Sub() st.mnuSave.PerformClick())
            Dim saved As New cCartogram(Path.Combine(dir, "saved.ctf"), New TalneTro.Feedback.ProgressTracker(New Label, Nothing))
            Assert.Equal(nodes(C.mapTIN), nodes(saved.mapTIN))
            Assert.Equal(nodes(C.cartogramTIN), nodes(saved.cartogramTIN))
        End Using
    End Sub

    ''' <summary>
    ''' A nudge on the target map from a mesh node. With the options as they start (the source map
    ''' adjusts), the map's nodes move back so that the cartogram stands moved towards To against
    ''' them, inside the nudge's circle only.
    ''' </summary>
    <Fact>
    Public Sub NudgeOnTheTargetMapMovesTheMeshInItsCircle()
        Using st = studio()
            Dim C = st.cartogram
            Dim before = nodes(C.mapTIN)
            Dim n As Integer = C.cartogramTIN.nearestNodeID(54.2, 54.37)
            Dim from = C.cartogramTIN.nodeCoordinate(n)
            tool(st.btnNudge)
            Assert.Equal("Shift space in a circle of radius = 5 times distance moved.", st.lblStatus.Text)
            nudge(st, from, New Coordinate(from.X + 8, from.Y + 6))
            Dim d = shift(C, n)
            Assert.InRange(d.X, 4, 8)
            Assert.InRange(d.Y / d.X, 0.6, 0.9)
            ' Farther nodes keep their place (the solver passes them through single precision).
            Dim after = nodes(C.mapTIN)
            For k = 0 To C.mapTIN.numNodes - 1
                If Math.Abs(before(k).Item1 - from.X) + Math.Abs(before(k).Item2 - from.Y) > 100 Then
                    Assert.True(Math.Abs(before(k).Item1 - after(k).Item1) + Math.Abs(before(k).Item2 - after(k).Item2) < 0.0001)
                End If
            Next
            Assert.True(st.mnuUndo.Enabled)
        End Using
    End Sub

    ''' <summary>
    ''' A nudge under a minimum shape metric above 0.5, which the Options dialog takes: the mesh's
    ''' triangles already fall below it, so the nudge leaves the mesh as it was. The nudge is long
    ''' enough that the repair passes push the working nodes past Single's range. Under "both maps"
    ''' the cartogram step breaks, so no map locations are proposed to repair.
    ''' </summary>
    <Theory>
    <InlineData(cCageTransform.eTransformMethod.simpleOnMap)>
    <InlineData(cCageTransform.eTransformMethod.simpleOnBoth)>
    Public Sub NudgeUnderAHighShapeMetricLeavesTheMeshWhole(method As cCageTransform.eTransformMethod)
        Using st = studio()
            setOptions(st, Sub(o)
                               o.minShapeMetric = 0.9
                               o.transferMethod = method
                           End Sub)
            Dim C = st.cartogram
            Dim from = C.cartogramTIN.nodeCoordinate(C.cartogramTIN.nearestNodeID(54.2, 54.37))
            Dim before = nodes(C.mapTIN)
            tool(st.btnNudge)
            nudge(st, from, New Coordinate(from.X + 24, from.Y + 18))
            Assert.Equal(before, nodes(C.mapTIN))
            Assert.Equal(0, C.numActions())
        End Using
    End Sub

    ''' <summary>
    ''' Node Drag on the target map: hovering marks the nearest junction on both maps; dragging it
    ''' moves it against the map the way it was dragged, and each spoke to the next junction bends
    ''' about its fixed far end.
    ''' </summary>
    <Fact>
    Public Sub NodeDragMovesABoundaryNodeAndBendsItsSpokes()
        Using st = studio(fourSquares())
            Dim C = st.cartogram
            Dim at = Function(x As Double, y As Double) C.cartogramTIN.nearestNodeID(x, y)
            Dim junction As New Coordinate(0, 100)
            tool(st.btnNodeDrag)
            Assert.Equal("Click to drag on any node or vertex.", st.lblStatus.Text)
            mouse(st.mapTarget, "OnMouseMove", 1, 101)
            Assert.True(mapShows(st.mapTarget, junction, Color.Yellow))
            Assert.True(mapShows(st.mapSource, junction, Color.Yellow))
            mouse(st.mapTarget, "OnMouseDown", 1, 101)
            mouse(st.mapTarget, "OnMouseMove", 11, 106)
            mouse(st.mapTarget, "OnMouseUp", 11, 106)
            Dim d = shift(C, at(0, 100))
            Assert.InRange(d.X, 5, 10)
            Assert.InRange(d.Y / d.X, 0.3, 0.7)
            ' The spokes (0,100)-(0,200)-(100,200) and (0,100)-(0,0)-(100,0) turn about their far ends.
            Dim up = shift(C, at(0, 200)), down = shift(C, at(0, 0))
            Assert.True(up.X > 0 AndAlso up.Y < 0)
            Assert.True(down.X > 0 AndAlso down.Y > 0)
            Assert.Equal(0, shift(C, at(100, 200)).X)
            Assert.Equal(0, shift(C, at(100, 0)).Y)
            ' The tool starts over: a press before the next hover drags nothing.
            Assert.False(mapShows(st.mapTarget, junction, Color.Yellow))
            mouse(st.mapTarget, "OnMouseDown", 11, 106)
            mouse(st.mapTarget, "OnMouseMove", 21, 111)
            mouse(st.mapTarget, "OnMouseUp", 21, 111)
            Assert.Equal(1, C.numActions())
        End Using
    End Sub

    ''' <summary>
    ''' Edit > Undo takes back one nudge at a time and is enabled while there is one to take back.
    ''' </summary>
    <Fact>
    Public Sub UndoTakesBackEachNudgeWhileAnyIsLeft()
        Using st = studio()
            Dim C = st.cartogram
            Dim from = C.cartogramTIN.nodeCoordinate(C.cartogramTIN.nearestNodeID(54.2, 54.37))
            Dim start = nodes(C.mapTIN)
            tool(st.btnNudge)
            nudge(st, from, New Coordinate(from.X + 8, from.Y + 6))
            Dim first = nodes(C.mapTIN)
            nudge(st, from, New Coordinate(from.X - 6, from.Y + 8))
            Assert.NotEqual(first, nodes(C.mapTIN))
            st.mnuUndo.PerformClick()
            Assert.Equal(first, nodes(C.mapTIN))
            Assert.True(st.mnuUndo.Enabled)
            st.mnuUndo.PerformClick()
            Assert.Equal(start, nodes(C.mapTIN))
            Assert.False(st.mnuUndo.Enabled)
        End Using
    End Sub

    ''' <summary>
    ''' File > Add Data Layer with the base polygons and their people: the source map shows them as
    ''' they are and the target map as the cartogram carries them, coloured by size ratio in
    ''' classes worked out from the data; a nudge of their shared vertex carries and colours them
    ''' anew.
    ''' </summary>
    <Fact>
    Public Sub PolygonDataLayerFollowsTheCartogramColouredBySizeRatio()
        Using st = studio()
            addPeople(st)
            Dim C = st.cartogram
            Assert.Equal(2, polygonLayer(st.mapSource).DataSet.NumRows)
            Dim trg = polygonLayer(st.mapTarget)
            Dim ratio = Function(i As Integer) CDbl(polygonLayer(st.mapTarget).DataSet.DataTable.Rows(i)(C.logRatioField))
            ' A has a quarter of the people in half the area: the largest ratio, in the last class.
            Dim A As Double = ratio(0)
            Assert.Equal(Math.Log(0.5 / 0.25), A, 1)
            Dim scheme = CType(trg.Symbology, DotSpatial.Symbology.PolygonScheme)
            Assert.Equal(11, scheme.Categories.Count)
            Assert.Equal(1, trg.DataSet.DataTable.Select(scheme.Categories(10).FilterExpression).Length)
            Assert.True(mapShows(st.mapTarget, New Coordinate(50, 55), C.logRatioColors()(10)))

            tool(st.btnNudge)
            nudge(st, New Coordinate(110, 0), New Coordinate(118, 6))
            Assert.NotSame(trg, polygonLayer(st.mapTarget))
            Assert.True(ratio(0) > A)
        End Using
    End Sub

    ''' <summary>
    ''' Edit > Options: the shape metric goes into both TINs, the outline and the class ratio into
    ''' the data layer's colours; with auto-update off, a nudge leaves the data layer as it was
    ''' until Edit > Update Data Layers.
    ''' </summary>
    <Fact>
    Public Sub OptionsSetTheMeshTheColoursAndWhenDataLayersFollow()
        Using st = studio()
            addPeople(st)
            setOptions(st, Sub(o)
                               o.minShapeMetric = 0.05
                               o.outlineColor = Color.Red
                               o.udOutlineWidth.Value = 3
                               o.radLegendDefinedRatio.Checked = True
                               o.txtLegClassRatio.Text = "1.5"
                               o.chkAutoUpdateCartogram.Checked = False
                           End Sub)
            Assert.Equal({0.05, 0.05}, {st.cartogram.mapTIN.minShapeMetric, st.cartogram.cartogramTIN.minShapeMetric})
            Dim trg = polygonLayer(st.mapTarget)
            Assert.Equal("within 1.50x correct size", CType(trg.Symbology, DotSpatial.Symbology.PolygonScheme).Categories(5).LegendText)
            Assert.True(mapShows(st.mapTarget, New Coordinate(105, 60), Color.Red))

            tool(st.btnNudge)
            nudge(st, New Coordinate(110, 0), New Coordinate(118, 6))
            Assert.Same(trg, polygonLayer(st.mapTarget))
            st.mnuUpdateDataLayers.PerformClick()
            Assert.NotSame(trg, polygonLayer(st.mapTarget))
        End Using
    End Sub

    ''' <summary>
    ''' File > Save Image writes the target map as a PNG of the map's size, or of the options'
    ''' image size where it is not 0.
    ''' </summary>
    <Fact>
    Public Sub SaveImageWritesTheTargetMapAtTheOptionsSize()
        Using st = studio()
            For Each size In {st.mapTarget.Size, New Size(300, st.mapTarget.Height)}
                setOptions(st, Sub(o) o.udImgWidth.Value = If(size = st.mapTarget.Size, 0, size.Width))
                ' Each picture in a folder of its own, which the next dialog does not show.
                Dim pngFile As String = Path.Combine(Directory.CreateDirectory(Path.Combine(dir, CStr(size.Width))).FullName, "map.png")
                inFileDialog(pngFile, Sub() st.mnuSaveImage.PerformClick())
                Using png As New Bitmap(pngFile)
                    Assert.Equal(size, png.Size)
                    ' The mesh's edges are drawn on white.
                    Assert.Contains(Enumerable.Range(0, size.Width).Select(Function(x) png.GetPixel(x, size.Height \ 2).ToArgb()), Function(argb) argb <> Color.White.ToArgb())
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The transformation is saved to the file it was opened from every autosave interval of
    ''' minutes; an interval of 0 stops it.
    ''' </summary>
    <Fact>
    Public Sub AutosaveWritesTheOpenedFileEveryIntervalOfMinutes()
        Using st = studio()
            setOptions(st, Sub(o) o.udAutoSaveInterval.Value = 2)
            Assert.True(st.tmrAutoSave.Enabled)
            Assert.Equal(120000, st.tmrAutoSave.Interval)
            Dim C = st.cartogram
            tool(st.btnNudge)
            nudge(st, New Coordinate(110, 0), New Coordinate(118, 6))
            GetType(Timer).GetMethod("OnTick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(st.tmrAutoSave, {EventArgs.Empty})
            Dim saved As New cCartogram(Path.Combine(dir, "mesh.ctf"), New TalneTro.Feedback.ProgressTracker(New Label, Nothing))
            Assert.Equal(nodes(C.mapTIN), nodes(saved.mapTIN))
            setOptions(st, Sub(o) o.udAutoSaveInterval.Value = 0)
            Assert.False(st.tmrAutoSave.Enabled)
        End Using
    End Sub

    ''' <summary>
    ''' File > Export Transformation writes the transformation and a point data layer, carried
    ''' through the cartogram with its attributes, into the folder chosen in the dialog.
    ''' </summary>
    <Fact>
    Public Sub ExportWritesTheTransformationAndEachDataLayerCarriedThroughIt()
        Using st = studio()
            tool(st.btnNudge)
            nudge(st, New Coordinate(110, 0), New Coordinate(118, 6))
            Dim pts As New FeatureSet(FeatureType.Point)
            pts.DataTable.Columns.Add("ID", GetType(Integer))
            For Each c In {New Coordinate(100, 10), New Coordinate(60, 50)}
                pts.AddFeature(New Feature(FeatureType.Point, {c}))
                pts.DataTable.Rows(pts.NumRows - 1)("ID") = CInt(c.X)
            Next
            inFileDialog(saved(pts, "pts.shp"), Sub() st.mnuAddDataLayer.PerformClick())
            Dim shown = st.mapTarget.Layers.OfType(Of DotSpatial.Controls.MapPointLayer)().Last().DataSet
            Dim out As String = Path.Combine(dir, "out")
            Directory.CreateDirectory(out)
            inFileDialog(Nothing, Sub() st.mnuExport.PerformClick(),
                Sub(f)
                    Dim ex = CType(f, frmExportTransformation)
                    Dim node = ex.tvFolder.Nodes.Add(out)
                    node.Tag = out
                    ex.tvFolder.SelectedNode = node
                    ex.btnOK.PerformClick()
                End Sub)
            Dim written As New cCartogram(Path.Combine(out, "mesh.ctf"), New TalneTro.Feedback.ProgressTracker(New Label, Nothing))
            Assert.Equal(nodes(st.cartogram.mapTIN), nodes(written.mapTIN))
            Dim exported = TalneTro.dsUtils.FS.loadInFeatureMode(Path.Combine(out, "pts_cartogram.shp"))
            Assert.NotEqual(100.0, shown.GetFeature(0).Coordinates(0).X)
            For i = 0 To 1
                Assert.Equal(shown.GetFeature(i).Coordinates(0).X, exported.GetFeature(i).Coordinates(0).X, 9)
                Assert.Equal(shown.GetFeature(i).Coordinates(0).Y, exported.GetFeature(i).Coordinates(0).Y, 9)
            Next
            Assert.Equal({100, 60}, exported.DataTable.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ID"))))
        End Using
    End Sub

    ''' <summary>
    ''' Tools > Test_FeatureClassEdit shows its demo mesh coloured by distortion. Dragging a node
    ''' moves it and the distortion of its triangles; the mode buttons set the map's mode, zoom out
    ''' and zoom to the mesh set the view, and Load TIN shows another mesh.
    ''' </summary>
    <Fact>
    Public Sub FeatureClassEditTestDragsANodeOfItsDemoMesh()
        Using st = studio()
            Dim before = Application.OpenForms.Cast(Of Form).ToList()
            st.mnuTestFeatureClassEdit.PerformClick()
            Using frm = CType(Application.OpenForms.Cast(Of Form).Single(Function(f) Not before.Contains(f)), Test_FeatureClassEdit)
                Application.DoEvents()
                Dim map = frm.mapMain
                Dim triangles = polygonLayer(map).DataSet
                Dim warp = Function() triangles.DataTable.Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("warp"))).ToList()
                Dim start = warp()
                Assert.All(start, Sub(w) Assert.InRange(w, 0, 1))
                Dim nodeFS = map.Layers.OfType(Of DotSpatial.Controls.MapPointLayer)().Single().DataSet
                Dim mid = nodeFS.Extent.Center, c = nodeFS.Features.Select(Function(f) f.Coordinates(0)).OrderBy(Function(p) Math.Abs(p.X - mid.X) + Math.Abs(p.Y - mid.Y)).First()
                Dim n As New Coordinate(c.X, c.Y)
                frm.radMoveNode.Checked = True
                Assert.Equal(DotSpatial.Controls.FunctionMode.None, map.FunctionMode)
                mouse(map, "OnMouseDown", n.X, n.Y)
                mouse(map, "OnMouseMove", n.X + 10, n.Y + 5)
                mouse(map, "OnMouseUp", n.X + 10, n.Y + 5)
                Assert.Contains(nodeFS.Features, Function(f) Math.Abs(f.Coordinates(0).X - n.X - 10) < 1 AndAlso Math.Abs(f.Coordinates(0).Y - n.Y - 5) < 1)
                Assert.True(Enumerable.Range(0, start.Count).Count(Function(i) Math.Abs(warp()(i) - start(i)) > 0.01) >= 4)

                frm.radZoom.Checked = True
                Assert.Equal(DotSpatial.Controls.FunctionMode.ZoomIn, map.FunctionMode)
                frm.radPan.Checked = True
                Assert.Equal(DotSpatial.Controls.FunctionMode.Pan, map.FunctionMode)
                Dim width As Double = map.ViewExtents.Width
                frm.btnZoomOut.PerformClick()
                Assert.True(map.ViewExtents.Width > width)
                frm.btnZoomAll.PerformClick()
                Assert.Equal(width, map.ViewExtents.Width, 6)

                Dim tinFile As String = Path.Combine(dir, "tin.shp")
                st.cartogram.mapTIN.saveEdges(tinFile, True)
                inFileDialog(tinFile, Sub() frm.btnLoadTIN.PerformClick())
                Assert.Equal(st.cartogram.mapTIN.numNodes, map.Layers.OfType(Of DotSpatial.Controls.MapPointLayer)().Single().DataSet.NumRows)
            End Using
        End Using
    End Sub

End Class
