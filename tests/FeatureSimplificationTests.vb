Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Windows.Forms
Imports DotSpatial.Data
Imports DotSpatial.Projections
Imports DotSpatial.Symbology
Imports DotSpatial.Topology
Imports FeatureSimplification
Imports TalneTro.Spatial
Imports Xunit
Imports DsFS = TalneTro.dsUtils.FS

''' <summary>
''' The Simplifier's jobs, driven through frmSimplification's controls, menus and map clicks on
''' small shapefiles written through FeatureSet; then the rules of modSegmentCollapse and
''' scGeomUtils that they rest on.
''' </summary>
Public Class FeatureSimplificationTests
    Implements IDisposable

#Region "data and driving"

    ''' <summary>
    ''' Temporary folders made by newDir. The list is Shared, so the Dispose that xUnit calls after
    ''' each test removes every folder recorded so far, whichever test instance created it.
    ''' </summary>
    Private Shared ReadOnly dirs As New List(Of String)

    ''' <summary>
    ''' Deletes each recorded folder with everything in it, then empties the list so that a later
    ''' Dispose does not try to delete the same folders again.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each folder In dirs
            Directory.Delete(folder, True)
        Next
        dirs.Clear()
    End Sub

    ''' <summary>
    ''' A side from p to q with n inner points pushed off the straight line by a wave. It is made
    ''' from its lower end, so two polygons that share a side get the same points.
    ''' </summary>
    Private Shared Function wavySide(p As Coordinate, q As Coordinate, n As Integer, amp As Double) As List(Of Coordinate)
        ' Orders the two ends so that a is the lower point, by X and then by Y. For example, the
        ' side (1000, 1000) to (1000, 0) flips, because X is equal and p.Y is greater.
        Dim flip = p.X > q.X OrElse (p.X = q.X AndAlso p.Y > q.Y)
        Dim a = If(flip, q, p), b = If(flip, p, q)
        ' The side's length scales the offset into a unit perpendicular, so p and q must differ.
        Dim len = Math.Sqrt((b.X - a.X) ^ 2 + (b.Y - a.Y) ^ 2)
        Dim pts As New List(Of Coordinate)
        For i = 0 To n + 1
            Dim t = i / (n + 1), off = If(i = 0 OrElse i = n + 1, 0, amp * Math.Sin(i * 2.3))
            ' (-dy, dx) / len is the unit normal to a→b, so each inner point sits off the straight
            ' line by amp·sin(i·2.3) metres, never more than amp.
            pts.Add(New Coordinate(a.X + t * (b.X - a.X) - off * (b.Y - a.Y) / len, a.Y + t * (b.Y - a.Y) + off * (b.X - a.X) / len))
        Next
        ' The offsets were counted from the lower end. Reversing restores the p-to-q order without
        ' changing any point, so a shared side traversed either way gives identical coordinates.
        If flip Then pts.Reverse()
        Return pts
    End Function

    Private Shared Function newDir() As String
        ' A fresh folder named with a GUID, so tests never share files. It is recorded in dirs for
        ' Dispose.
        Dim dir = Path.Combine(Path.GetTempPath(), "simp_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        dirs.Add(dir)
        Return dir
    End Function

    Private Shared Function saved(fs As FeatureSet, dir As String, name As String) As String
        ' A metric UTM projection is set before saving, so lengths and areas are in metres;
        ' LoadLinesAndPolygons checks for this in lblUnits.
        fs.Projection = KnownCoordinateSystems.Projected.UtmNad1983.NAD1983UTMZone10N
        Dim file = Path.Combine(dir, name & ".shp")
        ' Saving with overwrite allowed lets a test write lines.shp twice into the same folder, as
        ' ErrorMetricsOfASelection does.
        fs.SaveAs(file, True)
        Return file
    End Function

    ''' <summary>
    ''' Lines in metres (UTM). By default three wavy lines: 0 (20 vertices) and 1 meet at
    ''' (1000, 0); 2 stands alone.
    ''' </summary>
    Private Shared Function lineFile(dir As String, ParamArray lines As List(Of Coordinate)()) As String
        If lines.Length = 0 Then
            lines = {wavySide(New Coordinate(0, 0), New Coordinate(1000, 0), 18, 40),
                     wavySide(New Coordinate(1000, 0), New Coordinate(1000, 1000), 14, 60),
                     wavySide(New Coordinate(0, 400), New Coordinate(700, 900), 10, 30)}
        End If
        Dim fs As New FeatureSet(FeatureType.Line)
        DsFS.addField(fs, "name", "")
        For Each l In lines
            ' Features are added in argument order, so feature index k is lines(k).
            fs.AddFeature(New Feature(FeatureType.Line, l))
        Next
        Return saved(fs, dir, "lines")
    End Function

    ''' <summary>
    ''' Two squares side by side, 1000 m wide, with wavy sides (the middle one shared); "recorded"
    ''' holds twice the first polygon's drawn area and the second's own.
    ''' </summary>
    Private Shared Function polyFile(dir As String) As String
        Dim fs As New FeatureSet(FeatureType.Polygon)
        DsFS.addField(fs, "name", "")
        DsFS.addField(fs, "recorded", 0.0)
        For k = 0 To 1
            ' The corners run (x, 0), (x, 1000), (x + 1000, 1000), (x + 1000, 0). So square 0's
            ' third side and square 1's first side are the same side, traversed in opposite
            ' directions.
            Dim c = {New Coordinate(k * 1000, 0), New Coordinate(k * 1000, 1000), New Coordinate(k * 1000 + 1000, 1000), New Coordinate(k * 1000 + 1000, 0)}
            Dim ring As New List(Of Coordinate)
            For s = 0 To 3
                ' Each side has 10 points, and Take(9) drops the last, which is the next side's
                ' first. A ring therefore has 36 distinct points. Without the shared side's 8
                ' inner points, 28 remain: one open edge of 3 × 9 + 1 points between the two
                ' nodes.
                ring.AddRange(wavySide(c(s), c((s + 1) Mod 4), 8, 25).Take(9))
            Next
            ' Repeats the first point so the ring is closed, giving 37 coordinates.
            ring.Add(ring(0))
            fs.AddFeature(New Feature(FeatureType.Polygon, ring))
            ' Replaces the whole row. Square 0 gets "p0" and twice its area; square 1 gets "p1"
            ' and its area times one. The area is of the wavy ring, not exactly 1,000,000.
            fs.DataTable.Rows(k).ItemArray = {"p" & k, fs.GetFeature(k).Area() * (2 - k)}
        Next
        Return saved(fs, dir, "polys")
    End Function

    ''' <summary>
    ''' Answers the next file or folder dialog with a path and OK. Mono's dialogs are forms whose
    ''' "owner" is the dialog; a file dialog closed by its form reads as Cancel unless told not to.
    ''' </summary>
    Private Shared Sub answerDialog(pathText As String)
        ' A WinForms timer ticks on the UI thread, and the modal dialog's message loop keeps it
        ' ticking. It must therefore be started before the action that opens the dialog, because
        ' that action blocks until the dialog closes.
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick,
            Sub()
                Dim nf = BindingFlags.NonPublic Or BindingFlags.Instance
                For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                    ' Forms that have no such private field, or whose field is empty, are passed
                    ' over.
                    Dim owner = f.GetType().GetField("owner", nf)?.GetValue(f)
                    If owner Is Nothing Then Continue For
                    ' Stops at the first dialog found, so one call answers exactly one dialog.
                    t.Stop()
                    If TypeOf owner Is FolderBrowserDialog Then
                        CType(owner, FolderBrowserDialog).SelectedPath = pathText
                    Else
                        CType(owner, FileDialog).FileName = pathText
                        GetType(FileDialog).GetField("disable_form_closed_event", nf).SetValue(owner, True)
                    End If
                    ' Setting DialogResult on the modal form closes it and ends the blocked call
                    ' that showed it.
                    f.DialogResult = DialogResult.OK
                Next
            End Sub
        t.Start()
    End Sub

    ''' <summary>
    ''' A shown form with a shapefile loaded through File > Load Features.
    ''' </summary>
    Private Shared Function openForm(file As String) As frmSimplification
        Dim f As New frmSimplification
        ' The form is shown and its pending messages are processed before any menu is used, so the
        ' map exists with a size when features are loaded.
        f.Show()
        Application.DoEvents()
        ' Queued before the click, because the load menu's dialog blocks.
        answerDialog(file)
        f.LoadFeaturesToolStripMenuItem.PerformClick()
        Return f
    End Function

    Private Shared Function orig(f As frmSimplification) As FeatureLayer
        ' Layer 0 holds the loaded features as they are.
        Return CType(f.mapMain.Layers(0), FeatureLayer)
    End Function

    Private Shared Function smpl(f As frmSimplification) As FeatureLayer
        ' Layer 1 holds the working copy that the tools change. The tests depend on this order of
        ' the layers.
        Return CType(f.mapMain.Layers(1), FeatureLayer)
    End Function

    Private Shared Function coords(layer As FeatureLayer, fid As Integer) As List(Of Coordinate)
        ' fid is the row index in the layer's feature set. The list is a snapshot, taken before
        ' any later edit.
        Return layer.DataSet.GetFeature(fid).Coordinates.ToList()
    End Function

    Private Shared Function xys(c As IEnumerable(Of Coordinate)) As String
        ' Joins the coordinates into one string, so whole vertex sequences can be compared exactly
        ' with Assert.Equal.
        Return String.Join(";", c.Select(Function(p) p.X & "," & p.Y))
    End Function

    ''' <summary>
    ''' Calls a control's protected On... method, as the user's input does.
    ''' </summary>
    Private Shared Sub raise(c As Control, name As String, e As EventArgs)
        ' The method is looked up by name and by the runtime type of e. A MouseEventArgs finds
        ' OnMouseDown(MouseEventArgs), so the control's overrides and event handlers run as they
        ' would for real input.
        c.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {e.GetType()}, Nothing).Invoke(c, {e})
    End Sub

    Private Shared Sub click(f As frmSimplification, c As Coordinate)
        ' The map coordinate becomes the screen pixel the control would receive.
        Dim p = f.mapMain.ProjToPixel(c)
        Dim e As New MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0)
        ' Down, Move and Up at one pixel: the active map tool sees a click with no drag.
        raise(f.mapMain, "OnMouseDown", e)
        raise(f.mapMain, "OnMouseMove", e)
        raise(f.mapMain, "OnMouseUp", e)
    End Sub

    ''' <summary>
    ''' Selects the features through a map location with the Select tool.
    ''' </summary>
    Private Shared Sub selectAt(f As frmSimplification, c As Coordinate)
        ' The Select radio button picks the map's tool; every later click uses whichever tool is
        ' checked.
        f.radSelect.Checked = True
        click(f, c)
    End Sub

    ''' <summary>
    ''' Presses Shift, or lets it go, in the key state that Mono's X11 keyboard keeps for
    ''' Control.ModifierKeys.
    ''' </summary>
    Private Shared Sub holdShift(down As Boolean)
        Dim x11 = GetType(Form).Assembly.GetType("System.Windows.Forms.XplatUIX11")
        ' The X11 driver's shared keyboard object, read through reflection; this works only under
        ' Mono's X11 backend.
        Dim keyboard = x11.GetField("Keyboard", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Dim state = CType(keyboard.GetType().GetField("key_state_table", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(keyboard), Byte())
        ' Keys.ShiftKey indexes the table, and the high bit &H80 marks the key as down. Callers
        ' clear it in a Finally, so a failing assertion cannot leave Shift held for later tests.
        state(Keys.ShiftKey) = If(down, &H80, 0)
    End Sub

    Private Shared Sub scrollTo(f As frmSimplification, value As Integer)
        ' Setting Value in code does not raise Scroll, so OnScroll is raised by hand to run what a
        ' user's drag would.
        f.trackTolerance.Value = value
        raise(f.trackTolerance, "OnScroll", EventArgs.Empty)
    End Sub

    Private Shared Function cell(f As frmSimplification, row As Integer, col As String) As String
        ' Reads a grid cell by column name from the error metrics grid, in which each selected
        ' feature has a row.
        Return CStr(f.dgvErrorMetrics.Rows(row).Cells(col).Value)
    End Function

    ''' <summary>
    ''' Selects line 0 of lineFile and simplifies it to n vertices with the slider and Simplify.
    ''' </summary>
    Private Shared Sub simplifyLine0(f As frmSimplification, n As Integer)
        selectAt(f, coords(smpl(f), 0)(1))
        ' Value is set without Scroll, so nothing changes until Simplify is pressed. In these
        ' tests the slider value becomes the vertex count, for example 6 gives 6 vertices.
        f.trackTolerance.Value = n
        f.btnSimplify.PerformClick()
    End Sub

    ''' <summary>
    ''' The first vertex of the simplified line 0, away from its ends, that is no vertex of the
    ''' original: a merged tree node.
    ''' </summary>
    Private Shared Function mergedVertex(f As frmSimplification) As Coordinate
        Dim o = coords(orig(f), 0), s = coords(smpl(f), 0)
        ' Skips the first two and last two positions. Coordinates are compared exactly, and First
        ' fails the test if no such vertex exists.
        Return s.Where(Function(c, i) i > 1 AndAlso i < s.Count - 2 AndAlso Not o.Any(Function(q) q.X = c.X AndAlso q.Y = c.Y)).First()
    End Function

    Private Shared Function distance(feat As IFeature, c As Coordinate) As Double
        ' Wraps the coordinate in a point feature; the distance is zero when the point lies on
        ' feat.
        Return feat.Distance(New Feature(c))
    End Function

#End Region

#Region "form jobs"

    <Fact>
    Public Sub LoadLinesAndPolygons()
        Dim dir = newDir()
        Using f = openForm(lineFile(dir))
            ' Loading a file enables the control panel.
            Assert.True(f.panelControl.Enabled)
            ' The simplified layer starts with one feature for each of the three lines.
            Assert.Equal(3, smpl(f).DataSet.NumRows)
            Assert.NotSame(orig(f).DataSet, smpl(f).DataSet)
            ' Before any simplifying, the copy has the same vertices as the original.
            Assert.Equal(xys(coords(orig(f), 1)), xys(coords(smpl(f), 1)))
            Assert.Equal("(sq. Meters)", f.lblUnits.Text)
        End Using
        Using f = openForm(polyFile(dir))
            ' The shared side and each square's outer boundary, as edges between the two nodes.
            Assert.Equal({10, 28, 28}, Enumerable.Range(0, 3).Select(Function(i) coords(orig(f), i).Count))
            ' The second square's outer edge is also copied unchanged.
            Assert.Equal(xys(coords(orig(f), 2)), xys(coords(smpl(f), 2)))
            ' Only the numeric field is offered as an area field; the text field "name" is not.
            Assert.Equal({"<none>", "recorded"}, f.cmbAreaField.Items.Cast(Of String)())
        End Using
    End Sub

    <Fact>
    Public Sub SimplifyByButtonAndBySlider()
        Dim dir = newDir()
        Using f = openForm(lineFile(dir))
            simplifyLine0(f, 6)
            Dim c = coords(smpl(f), 0)
            Assert.Equal(6, c.Count)
            Assert.Equal({0.0, 1000.0}, {c.First.X, c.Last.X})
            Assert.Equal("segments_collapsed", cell(f, 0, "colState"))

            f.checkAutoSimplify.Checked = True
            ' With auto simplify on, Simplify is disabled.
            Assert.False(f.btnSimplify.Enabled)
            scrollTo(f, 9)
            Assert.Equal(9, coords(smpl(f), 0).Count)
        End Using
        Using f = openForm(polyFile(dir))
            ' A click on a node selects the three edges that meet there; the slider then picks a
            ' tolerance among their merged trees' values.
            selectAt(f, New Coordinate(1000, 0))
            ' One grid row for each selected edge.
            Assert.Equal(3, f.dgvErrorMetrics.RowCount)
            Assert.True(f.panelSimplificationControls.Enabled)
            f.checkAutoSimplify.Checked = True
            ' Integer division puts the slider at its midpoint.
            scrollTo(f, f.trackTolerance.Maximum \ 2)
            Assert.True(Val(f.textTolerance.Text) > 0)
            For i = 0 To 2
                ' Each edge lost at least one vertex but kept at least three.
                Assert.InRange(coords(smpl(f), i).Count, 3, coords(orig(f), i).Count - 1)
                Assert.Equal("segments_collapsed", cell(f, i, "colState"))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' A Shift-click adds a line to the selection; the slider then runs over the tolerances of
    ''' both, and Simplify simplifies both at once.
    ''' </summary>
    <Fact>
    Public Sub ShiftClickAddsToTheSelectionAndSimplifiesBoth()
        Using f = openForm(lineFile(newDir()))
            selectAt(f, coords(smpl(f), 0)(1))
            holdShift(True)
            Try
                click(f, coords(smpl(f), 2)(1))
            Finally
                holdShift(False)
            End Try
            ' Both lines are now listed, so the second click extended the selection instead of
            ' replacing it.
            Assert.Equal(2, f.dgvErrorMetrics.RowCount)
            f.trackTolerance.Value = f.trackTolerance.Maximum \ 2
            f.btnSimplify.PerformClick()
            For Each fid In {0, 2}
                Assert.InRange(coords(smpl(f), fid).Count, 3, coords(orig(f), fid).Count - 1)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub RestoreReenablesTheSliderOfAnEditedFeature()
        Using f = openForm(lineFile(newDir()))
            simplifyLine0(f, 8)
            f.radExpand.Checked = True
            click(f, mergedVertex(f))
            selectAt(f, coords(smpl(f), 0)(1))
            Assert.False(f.panelSimplificationControls.Enabled)
            f.btnRestore.PerformClick()
            Assert.True(f.panelSimplificationControls.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub EachDisplacementMetricRebuildsTheTreesOfTheSelection()
        Using f = openForm(lineFile(newDir()))
            selectAt(f, coords(smpl(f), 0)(1))
            ' The slider is set to 8 without Scroll. Only the method changes below rebuild the
            ' line.
            f.trackTolerance.Value = 8
            Dim results As New List(Of String)
            For Each k In {1, 2, 3, 0}
                ' Selecting a metric rebuilds the trees and re-applies the current slider, so each
                ' metric still yields 8 vertices without pressing Simplify.
                f.cmbMethod.SelectedIndex = k
                Assert.Equal(8, coords(smpl(f), 0).Count)
                results.Add(xys(coords(smpl(f), 0)))
            Next
            ' Area and distance rank the merges differently.
            Assert.NotEqual(results(3), results(0))
        End Using
    End Sub

    <Fact>
    Public Sub AreaFieldInflatesTheToleranceOfItsPolygonsEdges()
        Using f = openForm(polyFile(newDir()))
            ' Edge 1 bounds the first square alone, whose recorded area is twice its own.
            Dim tolerance = Function()
                                ' Vertex 5 lies inside edge 1, away from both nodes, so only that
                                ' edge is selected.
                                selectAt(f, coords(smpl(f), 1)(5))
                                f.checkAutoSimplify.Checked = True
                                scrollTo(f, 20)
                                ' Val parses with a "." decimal point whatever the culture, and
                                ' stops at the first character that is not part of a number.
                                Return Val(f.textTolerance.Text)
                            End Function
            Dim plain = tolerance()
            f.cmbAreaField.SelectedItem = "recorded"
            ' Changing the area field clears the selection, so tolerance() selects edge 1 again.
            Assert.Equal(0, smpl(f).Selection.Count)
            ' Square 0's recorded area is twice its drawn area, so slider position 20 maps to
            ' twice the tolerance, to 6 decimal places.
            Assert.Equal(2 * plain, tolerance(), 6)
        End Using
    End Sub

    <Fact>
    Public Sub RemoveSharpAnglesOpensTreeNodesAtSharpVertices()
        Using f = openForm(lineFile(newDir()))
            simplifyLine0(f, 6)
            f.tabGroupLeft.SelectedTab = f.tabOptions
            f.udMinAngle.Value = 150
            ' With a minimum angle of 150°, tree nodes at sharper vertices are opened again, so
            ' the count rises above 6.
            f.btnRemoveAngles.PerformClick()
            Dim c = coords(smpl(f), 0)
            Assert.True(c.Count > 6)
            Assert.Equal({0.0, 1000.0}, {c.First.X, c.Last.X})
            ' A feature whose vertices were moved by hand is left alone.
            f.radSmoothTuticLapaine.Checked = True
            ' A Tutic-Lapaine click on vertex 2 moves it by hand.
            click(f, c(2))
            Dim moved = xys(coords(smpl(f), 0))
            f.btnRemoveAngles.PerformClick()
            Assert.Equal(moved, xys(coords(smpl(f), 0)))
        End Using
    End Sub

    <Fact>
    Public Sub AutoSimplifyToTheMinimum()
        Using f = openForm(lineFile(newDir()))
            selectAt(f, coords(smpl(f), 1)(3))
            f.AutoSimplifyToolStripMenuItem.PerformClick()
            Dim o = coords(orig(f), 1), c = coords(smpl(f), 1)
            Assert.Equal(xys({o.First, o.Last}), xys({c.First, c.Last}))
            Assert.Equal(3, c.Count)
            Assert.Equal("segments_collapsed", cell(f, 0, "colState"))
            Assert.Equal(20, coords(smpl(f), 0).Count)
        End Using
    End Sub

    <Fact>
    Public Sub AutoCentralizeMovesEveryInnerVertex()
        Using f = openForm(lineFile(newDir()))
            ' With nothing selected, auto centralize runs on all three lines.
            f.AutoCentralizeToolStripMenuItem.PerformClick()
            For i = 0 To 2
                Dim o = coords(orig(f), i), s = coords(smpl(f), i)
                Assert.Equal(xys({o.First, o.Last}), xys({s.First, s.Last}))
                ' Ends stay, and every inner vertex k gets a new position.
                Assert.All(Enumerable.Range(1, o.Count - 2), Sub(k) Assert.NotEqual(xys({o(k)}), xys({s(k)})))
            Next
            selectAt(f, coords(smpl(f), 2)(1))
            Assert.Equal("vertices_adjusted", cell(f, 0, "colState"))
        End Using
    End Sub

    <Fact>
    Public Sub ExpandNodeClick()
        Using f = openForm(lineFile(newDir()))
            ' With nothing selected, a click finds no vertex and changes nothing.
            f.radExpand.Checked = True
            ' Nothing is selected, so the Expand click finds no vertex.
            click(f, coords(smpl(f), 0)(1))
            Assert.Equal(20, coords(smpl(f), 0).Count)
            simplifyLine0(f, 8)
            f.radExpand.Checked = True
            Dim node = mergedVertex(f)
            click(f, node)
            Dim c = coords(smpl(f), 0)
            ' The merged node is replaced by its two children, one vertex more: 8 + 1 = 9.
            Assert.Equal(9, c.Count)
            ' The node's own coordinate leaves the line.
            Assert.DoesNotContain(xys({node}), c.Select(Function(p) xys({p})))
            Assert.Equal("segments_expanded", cell(f, 0, "colState"))
        End Using
    End Sub

    <Fact>
    Public Sub CollapseSegmentClickUndoesAnExpansion()
        Using f = openForm(lineFile(newDir()))
            simplifyLine0(f, 8)
            Dim before = xys(coords(smpl(f), 0))
            f.radExpand.Checked = True
            click(f, mergedVertex(f))
            ' The vertices the expansion added are those whose text is missing from the earlier
            ' line: the node's two children.
            Dim added = coords(smpl(f), 0).Where(Function(c) Not before.Contains(xys({c}))).ToList()
            f.radCollapse.Checked = True
            ' A click halfway between the two children hits the segment joining them. Collapsing
            ' it restores the line exactly as before.
            click(f, New Coordinate((added(0).X + added(1).X) / 2, (added(0).Y + added(1).Y) / 2))
            Assert.Equal(before, xys(coords(smpl(f), 0)))
            ' A line whose vertices were moved by hand no longer follows its tree: a click leaves it.
            f.radSmoothExpand.Checked = True
            click(f, coords(smpl(f), 0)(3))
            Dim moved = coords(smpl(f), 0)
            f.radCollapse.Checked = True
            ' A Collapse click there leaves the edited line unchanged.
            click(f, moved.Last)
            Assert.Equal(xys(moved), xys(coords(smpl(f), 0)))
        End Using
    End Sub

    ''' <summary>
    ''' The highlighted segment follows the cursor from one side of a vertex to the other.
    ''' </summary>
    <Fact>
    Public Sub CollapseHighlightFollowsTheCursorAroundAVertex()
        Using f = openForm(lineFile(newDir()))
            simplifyLine0(f, 8)
            Dim before = xys(coords(smpl(f), 0))
            f.radExpand.Checked = True
            click(f, mergedVertex(f))
            Dim c = coords(smpl(f), 0)
            ' k is the index of the first child the expansion added, and c(k + 1) is its sibling.
            Dim k = c.FindIndex(Function(p) Not before.Contains(xys({p})))
            f.radCollapse.Checked = True
            Dim m = f.mapMain
            ' A point 30% of the way from c(k) toward q. For q = c(k + 1) the cursor lies on the
            ' children's segment, and for q = c(k − 1) on the segment before it.
            Dim near = Function(q As Coordinate) m.ProjToPixel(New Coordinate(0.7 * c(k).X + 0.3 * q.X, 0.7 * c(k).Y + 0.3 * q.Y))
            Dim lit = Function(p As Drawing.Point)
                          ' A mouse move with no button held changes only the highlight.
                          raise(m, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, p.X, p.Y, 0))
                          Dim mid = m.ProjToPixel(New Coordinate((c(k).X + c(k + 1).X) / 2, (c(k).Y + c(k + 1).Y) / 2))
                          Using bmp As New Drawing.Bitmap(m.Width, m.Height)
                              m.DrawToBitmap(bmp, New Drawing.Rectangle(0, 0, m.Width, m.Height))
                              ' The map is rendered to a bitmap, and the pixel at the midpoint of
                              ' c(k)–c(k + 1) is checked for the highlight colour.
                              Return bmp.GetPixel(mid.X, mid.Y).ToArgb() = Drawing.Color.DarkTurquoise.ToArgb()
                          End Using
                      End Function
            ' The pair the expansion added collapses; the segment before it does not.
            Assert.True(lit(near(c(k + 1))))
            ' The cursor is over the segment before the pair, which does not collapse, so the pair
            ' is not lit.
            Assert.False(lit(near(c(k - 1))))
            ' Moving back lights the pair again.
            Assert.True(lit(near(c(k + 1))))
        End Using
    End Sub

    <Fact>
    Public Sub TuticLapaineClickMovesOneVertex()
        Using f = openForm(lineFile(newDir()))
            simplifyLine0(f, 8)
            Dim before = coords(smpl(f), 0)
            f.radSmoothTuticLapaine.Checked = True
            ' Vertex 3 is clicked with the Tutic-Lapaine tool.
            click(f, before(3))
            Dim after = coords(smpl(f), 0)
            Dim tl = scGeomUtils.TuticLapainePoint(BKGeom.geo(before(2)), BKGeom.geo(before(3)), BKGeom.geo(before(4)))
            ' Only vertex 3 changes, to the point computed from vertices 2, 3 and 4. All other
            ' vertices and the count stay the same.
            Assert.Equal(xys(before.Take(3).Concat({New Coordinate(tl.X, tl.Y)}).Concat(before.Skip(4))), xys(after))
            Assert.Equal("vertices_adjusted", cell(f, 0, "colState"))
        End Using
    End Sub

    <Fact>
    Public Sub SmoothExpandClickReplacesAVertexByTwo()
        Using f = openForm(lineFile(newDir()))
            simplifyLine0(f, 8)
            Dim before = coords(smpl(f), 0)
            f.radSmoothExpand.Checked = True
            ' Vertex 3 is clicked with the smooth expand tool.
            click(f, before(3))
            Dim after = coords(smpl(f), 0)
            Dim two = scGeomUtils.apSmoothExpand(BKGeom.geo(before(2)), BKGeom.geo(before(3)), BKGeom.geo(before(4)), 0.2)
            ' Vertex 3 gives way to the two points that apSmoothExpand, with fraction 0.2,
            ' computes from vertices 2, 3 and 4.
            Assert.Equal(xys({two.Item1, two.Item2}.Select(Function(p) New Coordinate(p.X, p.Y))), xys(after.Skip(3).Take(2)))
            ' The tail moves one place right, so the count grows by one.
            Assert.Equal(xys(before.Skip(4)), xys(after.Skip(5)))
            Assert.Equal("vertices_adjusted", cell(f, 0, "colState"))
        End Using
    End Sub

    <Fact>
    Public Sub TestClickFindsTheNearestOriginalEdge()
        Using f = openForm(lineFile(newDir()))
            simplifyLine0(f, 4)
            f.radTest.Checked = True
            ' Rounding the point through a pixel and back makes the expected distance use the same
            ' map point the click produces.
            Dim at = f.mapMain.PixelToProj(f.mapMain.ProjToPixel(New Coordinate(500, 300)))
            click(f, at)
            ' The expected value is the smallest distance to any of the three original lines.
            Dim nearest = Enumerable.Range(0, 3).Min(Function(i) distance(orig(f).DataSet.GetFeature(i), at))
            ' The status text ends with that distance, formatted to two decimals.
            Assert.EndsWith("distance: " & nearest.ToString("f2"), f.lblStatus.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ErrorMetricsOfASelection()
        Dim dir = newDir()
        Using f = openForm(lineFile(dir))
            simplifyLine0(f, 6)
            Dim o = orig(f).DataSet.GetFeature(0), s = smpl(f).DataSet.GetFeature(0)
            Assert.Equal({"0", "6.00", "30.00"}, {cell(f, 0, "colFID"), cell(f, 0, "colVertexCount"), cell(f, 0, "colVertices")})
            ' The producer's Hausdorff is the farthest original vertex from the simplified line.
            Assert.Equal(o.Coordinates.Max(Function(c) distance(s, c)), Val(cell(f, 0, "colProducersHausdorff")), 2)
            ' The user's Hausdorff is the reverse: the farthest simplified vertex from the
            ' original line.
            Assert.Equal(s.Coordinates.Max(Function(c) distance(o, c)), Val(cell(f, 0, "colUsersHausdorff")), 2)
        End Using
        ' Above 500 vertices in all, the asterisked metrics wait for Force Calculation.
        Using f = openForm(lineFile(dir, wavySide(New Coordinate(0, 0), New Coordinate(5000, 0), 520, 20)))
            ' A single line of 522 vertices, above the limit of 500.
            selectAt(f, coords(smpl(f), 0)(1))
            Assert.Equal("-", cell(f, 0, "colProducersHausdorff"))
            f.btnForceErrorCalc.PerformClick()
            ' Nothing has been simplified, so the line lies on its original and the distance is
            ' 0.00.
            Assert.Equal("0.00", cell(f, 0, "colProducersHausdorff"))
        End Using
    End Sub

    <Fact>
    Public Sub ShowOriginalToggle()
        Using f = openForm(lineFile(newDir()))
            f.checkShowOriginal.Checked = False
            ' The checkbox hides and shows layer 0.
            Assert.False(orig(f).IsVisible)
            f.checkShowOriginal.Checked = True
            Assert.True(orig(f).IsVisible)
        End Using
    End Sub

    <Fact>
    Public Sub ReferenceCircleAroundTheCursor()
        Using f = openForm(lineFile(newDir()))
            f.chkShowReferenceCircle.Checked = True
            ' A diameter of 200 m is a radius of 100, so the circle passes through (600, 500)
            ' around a cursor at (500, 500).
            f.txtCircleSize.Text = "200"
            Dim m = f.mapMain
            Dim p = m.ProjToPixel(New Coordinate(500, 500)), r = m.ProjToPixel(New Coordinate(600, 500))
            raise(m, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, p.X, p.Y, 0))
            Using bmp As New Drawing.Bitmap(m.Width, m.Height)
                m.DrawToBitmap(bmp, New Drawing.Rectangle(0, 0, m.Width, m.Height))
                ' The circle's edge is looked for within two pixels either side of the expected
                ' column.
                Assert.Contains(Enumerable.Range(r.X - 2, 5), Function(x) bmp.GetPixel(x, r.Y).ToArgb() = Drawing.Color.Red.ToArgb())
                ' Only the outline is drawn; the cursor point is not red.
                Assert.NotEqual(Drawing.Color.Red.ToArgb(), bmp.GetPixel(p.X, p.Y).ToArgb())
            End Using
            ' A diameter that is no number is refused, and meanwhile the map draws no circle.
            f.txtCircleSize.Text = "wide"
            Dim e As New CancelEventArgs
            ' Validating with non-numeric text sets Cancel.
            raise(f.txtCircleSize, "OnValidating", e)
            Assert.True(e.Cancel)
            Using bmp As New Drawing.Bitmap(m.Width, m.Height)
                m.DrawToBitmap(bmp, New Drawing.Rectangle(0, 0, m.Width, m.Height))
                Assert.DoesNotContain(Enumerable.Range(r.X - 2, 5), Function(x) bmp.GetPixel(x, r.Y).ToArgb() = Drawing.Color.Red.ToArgb())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ScaleReadoutAndZoomToTargetScale()
        Using f = openForm(lineFile(newDir()))
            Dim m = f.mapMain
            ' Ground metres across the extent, divided by the screen width in metres: pixels / PPI
            ' gives inches, and /39.3701 gives metres. For example, 1000 px at 96 PPI is about
            ' 0.2646 m, so a 2000 m extent reads about 1:7559.
            Dim scale = Function() m.ViewExtents.Width / (m.Width / Val(f.txtPPI.Text) / 39.3701)
            Assert.Contains("1:" & scale().ToString("F0"), f.lblScale.Text)
            f.txtPPI.Text = "192"
            ' The new PPI takes effect on Validated, and the readout is recomputed from it.
            raise(f.txtPPI, "OnValidated", EventArgs.Empty)
            Assert.Contains("1:" & scale().ToString("F0"), f.lblScale.Text)

            f.txtTargetScale.Text = "50000"
            f.btnZoomToTargetScale.PerformClick()
            ' After zooming, the readout shows exactly the target scale, followed by a line break.
            Assert.Contains("1:50000" & vbCrLf, f.lblScale.Text)
            f.txtTargetScale.Text = "20000"
            f.btnZoomToTargetScale.PerformClick()
            Assert.Contains("1:20000" & vbCrLf, f.lblScale.Text)
            ' One extent box, replaced at each zoom.
            Assert.Equal(3, m.Layers.Count)
        End Using
    End Sub

    <Fact>
    Public Sub SaveSimplifiedLinesAndPolygons()
        Dim dir = newDir()
        Using f = openForm(lineFile(dir))
            simplifyLine0(f, 6)
            ' The save dialog is answered before the menu opens it.
            answerDialog(Path.Combine(dir, "simpleLines.shp"))
            f.SaveSimplifiedFeaturesToolStripMenuItem.PerformClick()
            Dim fs = FeatureSet.OpenFile(Path.Combine(dir, "simpleLines.shp"))
            Assert.Equal({6, 16, 12}, Enumerable.Range(0, 3).Select(Function(i) fs.GetFeature(i).Coordinates.Count))
        End Using
        Using f = openForm(polyFile(dir))
            ' Selects the three edges at node (1000, 0) and simplifies them at mid tolerance.
            selectAt(f, New Coordinate(1000, 0))
            f.trackTolerance.Value = f.trackTolerance.Maximum \ 2
            f.btnSimplify.PerformClick()
            answerDialog(Path.Combine(dir, "simplePolys.shp"))
            f.SaveSimplifiedFeaturesToolStripMenuItem.PerformClick()
            Dim fs = FeatureSet.OpenFile(Path.Combine(dir, "simplePolys.shp"))
            Assert.Equal(2, fs.NumRows)
            Dim source = FeatureSet.OpenFile(Path.Combine(dir, "polys.shp"))
            For k = 0 To 1
                ' Each saved polygon keeps its source row's name and recorded area.
                Assert.Equal({source.DataTable.Rows(k)("name"), source.DataTable.Rows(k)("recorded")}, {fs.DataTable.Rows(k)("name"), fs.DataTable.Rows(k)("recorded")})
            Next
            ' Each square is the shared edge and its outer edge joined at the two nodes; the
            ' original edges stay as they were.
            Dim n = Enumerable.Range(0, 3).Select(Function(i) coords(smpl(f), i).Count).ToList()
            ' The shared node is counted once. Unsimplified, this is 10 + 28 − 1 = 37, the ring's
            ' 36 points plus its closing repeat.
            Assert.Equal({n(0) + n(1) - 1, n(0) + n(2) - 1}, {fs.GetFeature(0).Coordinates.Count, fs.GetFeature(1).Coordinates.Count})
            ' The original layer still holds 10, 28 and 28 vertices.
            Assert.Equal({10, 28, 28}, Enumerable.Range(0, 3).Select(Function(i) coords(orig(f), i).Count))
        End Using
    End Sub

    <Fact>
    Public Sub SliceSavedAndLoadedAgain()
        Dim dir = newDir(), lines = lineFile(dir), slice = Path.Combine(dir, "six.ssl")
        Dim simplified As String
        Using f = openForm(lines)
            simplifyLine0(f, 6)
            simplified = xys(coords(smpl(f), 0))
            answerDialog(slice)
            f.SaveSimplificationSliceToolStripMenuItem.PerformClick()
        End Using
        Using f = openForm(lines)
            answerDialog(slice)
            ' A fresh form over the same file applies the saved slice.
            f.LoadSimplificationSliceToolStripMenuItem.PerformClick()
            Assert.Equal(simplified, xys(coords(smpl(f), 0)))
            Assert.Equal(xys(coords(orig(f), 2)), xys(coords(smpl(f), 2)))
            ' A file holding anything else is refused before what it holds is made.
            Using s = File.Create(Path.Combine(dir, "other.ssl"))
                ' A serialized string list, valid for BinaryFormatter but not a slice.
                Call New BinaryFormatter().Serialize(s, New List(Of String) From {"no slice"})
            End Using
            answerDialog(Path.Combine(dir, "other.ssl"))
            ' The SerializationException reaches the caller through PerformClick.
            Assert.Throws(Of SerializationException)(Sub() f.LoadSimplificationSliceToolStripMenuItem.PerformClick())
        End Using
    End Sub

    <Fact>
    Public Sub RecordRemoveAnglesIntoAFolder()
        Dim dir = newDir(), rec = Path.Combine(dir, "record")
        ' The record folder must exist before it is chosen in the folder dialog.
        Directory.CreateDirectory(rec)
        Using f = openForm(lineFile(dir))
            simplifyLine0(f, 6)
            f.udMinAngle.Value = 150
            answerDialog(rec)
            f.RecordRemoveAnglesToolStripMenuItem.PerformClick()
            Assert.Equal(6, FeatureSet.OpenFile(Path.Combine(rec, "startingLine.shp")).GetFeature(0).Coordinates.Count)
            Dim finished = FeatureSet.OpenFile(Path.Combine(rec, "finishedLine.shp")).GetFeature(0).Coordinates.Count
            ' finishedLine.shp matches the line left on the map.
            Assert.Equal(coords(smpl(f), 0).Count, finished)
            Assert.True(finished > 6)
            Assert.Equal(1 + 6, File.ReadAllLines(Path.Combine(rec, "startingNodeIDs.csv")).Length)
            ' Each node-ID file has a header row plus one row per vertex: 1 + 6 for the start, and
            ' 1 + finished at the end.
            Assert.Equal(1 + finished, File.ReadAllLines(Path.Combine(rec, "finishedNodeIDs.csv")).Length)
            ' Header, a blank line, then the 20 leaves and 17 merges of line 0's tree.
            Assert.Equal(2 + 37, File.ReadAllLines(Path.Combine(rec, "SimplificationTree.csv")).Length)
        End Using
    End Sub

#End Region

#Region "rules"

    ''' <summary>
    ''' The ten-point line of SegmentCollapseUnitTests.
    ''' </summary>
    Private Shared Function tenPointLine() As List(Of geoPoint)
        ' x, y pairs: (0, 0), (3, 1), (2, 5), (4, 6), (5, 5), (7, 4), (7, 2), (5, −1), (6, −4),
        ' (8, −1).
        Dim xy = {0, 0, 3, 1, 2, 5, 4, 6, 5, 5, 7, 4, 7, 2, 5, -1, 6, -4, 8, -1}
        Return Enumerable.Range(0, 10).Select(Function(i) New geoPoint(xy(2 * i), xy(2 * i + 1))).ToList()
    End Function

    <Fact>
    Public Sub TreeMergesInnerPointsInOrderOfDisplacement()
        Dim st = modSegmentCollapse.SimplificationTree(tenPointLine())
        ' 10 leaves and 7 merges. Merging stops at three points, the two ends and the root, so 10
        ' points give 10 − 3 merges.
        Assert.Equal(17, st.Count)
        ' Leaves occupy indices 0 to 9 in point order, with no left child (−1).
        Assert.All(st.Take(10), Sub(n) Assert.Equal(-1, n.LC))
        ' The ends are never merged; every merge is its children's parent; d never falls.
        Assert.Equal({-1, -1}, {st(0).parent, st(9).parent})
        For e = 10 To 16
            ' Each merge's two children name it as their parent.
            Assert.Equal({e, e}, {st(st(e).LC).parent, st(st(e).RC).parent})
            ' Merges are stored in order of their displacement d, so d never decreases from one
            ' merge to the next.
            Assert.True(st(e).d >= st(e - 1).d)
        Next
        ' The distance metric: the farthest of E from B-C and of B and C from A-E, here B at 3.
        Dim g = Function(x As Double, y As Double) New geoPoint(x, y)
        ' B lies 3 from A–E and C lies 2. E is under 3 from B–C, whether measured to the segment
        ' (about 2.83, at C) or to its line (about 1.46), so the result is 3.
        Assert.Equal(3.0, modSegmentCollapse.localHausdorff(g(0, 0), g(2, 3), g(6, 2), g(10, 0), g(8, 0)))
    End Sub

    <Fact>
    Public Sub SimplifiedLineToAPointCountOrATolerance()
        Dim st = modSegmentCollapse.SimplificationTree(tenPointLine())
        For n = 3 To 10
            ' A tolerance of −1 with a count asks for exactly that many points.
            Dim ids = modSegmentCollapse.simplifiedLineNodeIDs(st, -1, n)
            Assert.Equal(n, ids.Count)
            ' The ends, nodes 0 and 9, bound every result.
            Assert.Equal({0, 9}, {ids.First, ids.Last})
        Next
        ' A tolerance of 0 keeps all ten leaves.
        Assert.Equal(Enumerable.Range(0, 10), modSegmentCollapse.simplifiedLineNodeIDs(st, 0))
        For e = 10 To 16
            Dim tol = st(e).d
            Dim ids = modSegmentCollapse.simplifiedLineNodeIDs(st, tol)
            ' Each merge with d ≤ tol turns two points into one. If only node 10 qualifies, 10 − 1
            ' = 9 points remain.
            Assert.Equal(10 - st.Skip(10).Count(Function(m) m.d <= tol), ids.Count)
            ' No kept node has a displacement above the tolerance.
            Assert.All(ids, Sub(id) Assert.True(st(id).d <= tol))
        Next
        ' SimplifiedLine returns the XY of the same node IDs, in the same order.
        Assert.Equal(modSegmentCollapse.simplifiedLineNodeIDs(st, -1, 5).Select(Function(id) st(id).XY), modSegmentCollapse.SimplifiedLine(st, -1, 5))
        ' Three points give a tree without merges, which keeps all three.
        Dim three = modSegmentCollapse.SimplificationTree(tenPointLine().Take(3))
        ' Three points need no merge, so all three remain.
        Assert.Equal({0, 1, 2}, modSegmentCollapse.simplifiedLineNodeIDs(three, -1, 3))
    End Sub

    <Fact>
    Public Sub ExpandAndCollapseNodes()
        ' The ten-point line's tree: 10 = (3, 4), 11 = (5, 6), 12 = (2, 10), 13 = (7, 8),
        ' 14 = (1, 12), 15 = (14, 11), 16 = (15, 13); at six points it reads 0, 1, 12, 11, 13, 9.
        Dim st = modSegmentCollapse.SimplificationTree(tenPointLine())
        Dim six = modSegmentCollapse.simplifiedLineNodeIDs(st, -1, 6)
        Assert.Equal({0, 1, 12, 11, 13, 9}, six)
        ' A node between older neighbours splits into its children in place.
        Dim pos = 2
        ' pos is passed by reference and returns at 3, the index of node 12's right child, 10.
        Dim seven = modSegmentCollapse.expandNode(st, six, pos)
        Assert.Equal({0, 1, 2, 10, 11, 13, 9}, seven)
        Assert.Equal(3, pos)
        ' A leaf stays; a node between newer ones splits only when its neighbours are opened first.
        Assert.Same(six, modSegmentCollapse.expandNode(st, six, 1))
        ' Node 11's neighbours, 12 and 13, are newer, so without forcing nothing is opened.
        Assert.Same(six, modSegmentCollapse.expandNode(st, six, 3))
        ' With forcing, neighbours 12 and 13 are opened (to 2, 10 and 7, 8) and then 11 (to 5, 6).
        ' Node 10 stays closed.
        Assert.Equal({0, 1, 2, 10, 5, 6, 7, 8, 9}, modSegmentCollapse.expandNode(st, six, 3, True))
        ' Collapsing the two children gives the node back; a pair next to an end never collapses.
        Assert.Equal(six, modSegmentCollapse.collapseSegment(st, seven, 2))
        Assert.False(modSegmentCollapse.isCollapsible(st, seven, 1))
        ' A segment that cannot collapse returns an equal list.
        Assert.Equal(seven, modSegmentCollapse.collapseSegment(st, seven, 1))
    End Sub

    <Fact>
    Public Sub IntersectionOfTwoLines()
        Dim g = Function(x As Double, y As Double) New geoPoint(x, y)
        ' Each case holds two segments, the expected kind and the expected point. Parallel
        ' segments give none with (0, 0). Segments on one line give line with the first segment's
        ' start, even when apart as in (0, 0)–(0, 5) and (0, 7)–(0, 9).
        Dim cases = {({g(0, 0), g(5, 5), g(5, 0), g(0, 5)}, scGeomUtils.eIntersectionType.point, g(2.5, 2.5)),
                     ({g(0, 0), g(5, 0), g(0, 5), g(5, 5)}, scGeomUtils.eIntersectionType.none, g(0, 0)),
                     ({g(0, 0), g(0, 5), g(5, 0), g(5, 5)}, scGeomUtils.eIntersectionType.none, g(0, 0)),
                     ({g(0, 0), g(5, 0), g(2, 5), g(2, -5)}, scGeomUtils.eIntersectionType.point, g(2, 0)),
                     ({g(0, 0), g(0, 5), g(2, 5), g(2, 7)}, scGeomUtils.eIntersectionType.none, g(0, 0)),
                     ({g(1, 1), g(5, 5), g(3, 3), g(7, 7)}, scGeomUtils.eIntersectionType.line, g(1, 1)),
                     ({g(0, 0), g(0, 5), g(0, 7), g(0, 9)}, scGeomUtils.eIntersectionType.line, g(0, 0)),
                     ({g(0, 0), g(5, 0), g(2, 0), g(7, 0)}, scGeomUtils.eIntersectionType.line, g(0, 0))}
        For Each c In cases
            Dim r = scGeomUtils.intersection(c.Item1(0), c.Item1(1), c.Item1(2), c.Item1(3))
            Assert.Equal(c.Item2, r.Item2)
            ' Coordinates are compared exactly, so (2.5, 2.5) and (2, 0) must come out without
            ' rounding error.
            Assert.Equal({c.Item3.X, c.Item3.Y}, {r.Item1.X, r.Item1.Y})
        Next
    End Sub

    <Fact>
    Public Sub SmoothedPointsKeepTheAreaUnderTheVertex()
        Dim A As New geoPoint(0, 0), E As New geoPoint(3, 4), D As New geoPoint(10, 0)
        Dim tl = scGeomUtils.TuticLapainePoint(A, E, D)
        ' The point keeps E's height of 4 over A–D, so triangle area 10 × 4 / 2 = 20 is unchanged;
        ' x = 5 is halfway between A and D.
        Assert.Equal({5.0, 4.0}, {tl.X, tl.Y})
        Dim two = scGeomUtils.apSmoothExpand(A, E, D, 0.2)
        ' The quadrilateral A, two points, D keeps the triangle's area of 20, to 9 decimal places.
        Assert.Equal(scGeomUtils.polygonArea({A, E, D}), scGeomUtils.polygonArea({A, two.Item1, two.Item2, D}), 9)
        ' The angle-weighted point lies between the vertex and the Tutic-Lapaine point.
        Dim w = scGeomUtils.angleWeightedTLPoint(A, E, D, 1)
        Assert.Equal(4.0, w.Y, 9)
        ' With weight 1 the point stays at height 4, and its x lies between E's 3 and the
        ' Tutic-Lapaine point's 5.
        Assert.InRange(w.X, E.X, tl.X)
        ' A vertex between coincident neighbours stays; one on a straight line splits along it.
        Dim still = scGeomUtils.TuticLapainePoint(A, E, A)
        ' With both neighbours at A, E is returned unchanged.
        Assert.Equal({3.0, 4.0}, {still.X, still.Y})
        Dim flat = scGeomUtils.apSmoothExpand(A, New geoPoint(5, 0), D, 0.2)
        ' Both sides are 5 long, and each new point lies 1 from (5, 0), that is 0.2 × 5, along the
        ' line.
        Assert.Equal({4.0, 0.0, 6.0, 0.0}, {flat.Item1.X, flat.Item1.Y, flat.Item2.X, flat.Item2.Y})
    End Sub

#End Region

End Class
