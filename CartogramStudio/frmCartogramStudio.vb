Imports System.Drawing.Drawing2D
Imports DotSpatial.Controls
Imports DotSpatial.Data
Imports DotSpatial.Topology
Imports TalneTro.Feedback
Imports TalneTro.Spatial
Imports topology

''' <summary>
''' Shows a transformation on two maps, the original (source) and the cartogram (target), and
''' lets the user reshape it with one tool at a time. Mouse input on either map goes to the
''' active transformation tool; once the tool is ready, its pair of TINs is applied to the
''' cartogram as a cage transform.
''' </summary>
Public Class frmCartogramStudio

    ''' <summary>
    ''' The edge field of Mesh Maker's constrained TIN; its flagged edges are the polygon
    ''' boundaries that Node Drag moves along.
    ''' </summary>
    Private Const constrainedEdgeField As String = "constraind"

    Friend cartogram As cCartogram
    Private PT As ProgressTracker
    ''' <summary>
    ''' Nothing while the maps pan or zoom.
    ''' </summary>
    Private tool As ITransformation
    Private options As New frmOptions
    ''' <summary>
    ''' The file the transformation was opened from or last saved to; autosave writes to it.
    ''' </summary>
    Private transformationFile As String = ""
    Private dataLayers As New List(Of cDataLayer)

    ''' <summary>
    ''' A shapefile drawn as it is on the source map and, carried through the cartogram, on the
    ''' target map. A polygon layer's population field gives the size ratios that colour it on
    ''' the target map; points and lines have none.
    ''' </summary>
    Private Class cDataLayer
        Public fileName As String
        Public sourceFS As FeatureSet
        Public popField As String = ""
        Public sourceLayer As IMapLayer
        Public targetLayer As IMapLayer
        ''' <summary>
        ''' Nothing while the layer lies partly off the mesh.
        ''' </summary>
        Public targetFS As FeatureSet
    End Class

    ''' <summary>
    ''' One overlay shape of a transformation tool, drawn on its own map over the map's layers.
    ''' </summary>
    Public Class cDrawObj
        Public ReadOnly Property id As Integer
        Public ReadOnly Property map As Map
        Public ReadOnly Property feature As Feature
        Public ReadOnly Property lineColor As Color
        Public ReadOnly Property fillColor As Color
        Public ReadOnly Property size As Integer
        Public ReadOnly Property dashStyle As DashStyle
        Public ReadOnly Property arrow As Boolean

        ''' <summary>
        ''' size is the pen width of a line and the diameter of a point, in pixels. fillColor
        ''' fills a point; a line is drawn in lineColor only.
        ''' </summary>
        Public Sub New(id As Integer, map As Map, feature As Feature, lineColor As Color, fillColor As Color, size As Integer, dashStyle As DashStyle, arrow As Boolean)
            Me.id = id
            Me.map = map
            Me.feature = feature
            Me.lineColor = lineColor
            Me.fillColor = fillColor
            Me.size = size
            Me.dashStyle = dashStyle
            Me.arrow = arrow
        End Sub

        ''' <summary>
        ''' A point is a circle outlined in lineColor with dashStyle; a line runs through its
        ''' vertices and, with arrow set, ends in a filled arrow head at its last vertex.
        ''' </summary>
        Public Sub draw(G As Graphics)
            If map Is Nothing Then Return
            Dim pts() As Point = feature.Coordinates.Select(Function(c) map.ProjToPixel(c)).ToArray
            If feature.FeatureType = FeatureType.Point Then
                Dim circle As New Rectangle(pts(0).X - size \ 2, pts(0).Y - size \ 2, size, size)
                Using fill As New SolidBrush(fillColor), outline As New Pen(lineColor) With {.DashStyle = dashStyle}
                    G.FillEllipse(fill, circle)
                    G.DrawEllipse(outline, circle)
                End Using
            ElseIf pts.Length > 1 Then
                Using line As New Pen(lineColor, size) With {.DashStyle = dashStyle}
                    G.DrawLines(line, pts)
                End Using
                If arrow Then
                    ' The head is 4 line widths plus 6 pixels long, its sides 25 degrees off the line.
                    Dim tip As Point = pts(pts.Length - 1), tail As Point = pts(pts.Length - 2)
                    Dim angle As Double = Math.Atan2(tip.Y - tail.Y, tip.X - tail.X)
                    Dim length As Double = 4 * size + 6, spread As Double = 25 * Math.PI / 180
                    Dim head() As PointF = {tip,
                        New PointF(CSng(tip.X - length * Math.Cos(angle - spread)), CSng(tip.Y - length * Math.Sin(angle - spread))),
                        New PointF(CSng(tip.X - length * Math.Cos(angle + spread)), CSng(tip.Y - length * Math.Sin(angle + spread)))}
                    Using fill As New SolidBrush(lineColor)
                        G.FillPolygon(fill, head)
                    End Using
                End If
            End If
        End Sub
    End Class

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Reports the progress of long topology tasks in the status label.
        PT = New ProgressTracker(lblStatus, Nothing)
    End Sub

    Private Sub mnuOpen_Click(sender As Object, e As EventArgs) Handles mnuOpen.Click
        Dim fileName As String = cCartogramUtils.getTransformationFile(True, "Open Transformation")
        If fileName <> "" Then openTransformation(fileName)
    End Sub

    ''' <summary>
    ''' Loads a transformation file (such as Mesh Maker's export) and shows its mesh edges on both
    ''' maps, with the data layers over them. The boundary nodes that Node Drag needs come from
    ''' the constrained-edge field, so Node Drag is offered only when the mesh has that field.
    ''' </summary>
    Friend Sub openTransformation(fileName As String)
        mapSource.Layers.Clear()
        mapTarget.Layers.Clear()
        cartogram = New cCartogram(fileName, PT)
        Dim hasBoundaries As Boolean = cartogram.mapTIN.edgeFS.DataTable.Columns.Contains(constrainedEdgeField)
        If hasBoundaries Then cartogram.markNodesFromEdgeField(constrainedEdgeField)
        cartogram.setDisplayMaps(mapSource, mapTarget, PT)
        ' setDisplayMaps adds the mesh layers hidden; the edges are shown, so that each map shows
        ' its mesh.
        For Each edgeLayer In mapSource.Layers.Concat(mapTarget.Layers).OfType(Of MapLineLayer)()
            edgeLayer.IsVisible = True
        Next
        For Each d In dataLayers
            mapSource.Layers.Add(d.sourceLayer)
        Next
        transformationFile = fileName
        setAutoSave()
        For Each item In {mnuSave, mnuAddDataLayer, mnuExport, mnuSaveImage, mnuUpdateDataLayers}
            item.Enabled = True
        Next
        btnNudge.Enabled = True
        btnNodeDrag.Enabled = hasBoundaries
        If Not hasBoundaries AndAlso TypeOf tool Is cNodeDragTransformation Then useMapMode(btnPan, FunctionMode.Pan)
        cartogramChanged(True)
    End Sub

    Private Sub mnuSave_Click(sender As Object, e As EventArgs) Handles mnuSave.Click
        Dim fileName As String = cCartogramUtils.getTransformationFile(False, "Save Transformation")
        If fileName = "" Then Return
        cartogram.saveTransformation(fileName)
        transformationFile = fileName
        setAutoSave()
    End Sub

    ''' <summary>
    ''' Saves every options.autoSaveInterval minutes to the file last opened or saved; an interval
    ''' of 0 turns autosave off.
    ''' </summary>
    Private Sub setAutoSave()
        tmrAutoSave.Interval = Math.Max(options.autoSaveInterval, 1) * 60000
        tmrAutoSave.Enabled = transformationFile <> "" AndAlso options.autoSaveInterval > 0
    End Sub

    Private Sub tmrAutoSave_Tick(sender As Object, e As EventArgs) Handles tmrAutoSave.Tick
        cartogram.saveTransformation(transformationFile)
    End Sub

    ''' <summary>
    ''' A polygon layer needs the numeric field that holds each polygon's population.
    ''' </summary>
    Private Sub mnuAddDataLayer_Click(sender As Object, e As EventArgs) Handles mnuAddDataLayer.Click
        Dim fileName As String = TalneTro.Data.sfUtils.getShapefile(True, "Add Data Layer")
        If fileName = "" Then Return
        Dim d As New cDataLayer With {.fileName = fileName, .sourceFS = loadInFeatureMode(fileName)}
        If d.sourceFS.FeatureType = FeatureType.Polygon Then
            Dim numeric As List(Of String) = d.sourceFS.DataTable.Columns.Cast(Of DataColumn).Where(AddressOf TalneTro.Data.Table.columnIsNumeric).Select(Function(c) c.ColumnName).ToList
            d.popField = InputBox("Population field (" & String.Join(", ", numeric) & "):", "Add Data Layer", numeric.FirstOrDefault)
            If Not numeric.Contains(d.popField) Then Return
        End If
        dataLayers.Add(d)
        d.sourceLayer = mapSource.Layers.Add(d.sourceFS)
        updateDataLayers()
        redrawMaps()
    End Sub

    ''' <summary>
    ''' Carries every data layer through the cartogram anew onto the target map, each polygon
    ''' coloured by how far its share of the cartogram's area is from its share of the population.
    ''' A layer with a vertex off the mesh cannot be carried and is left off the target map.
    ''' </summary>
    Private Sub updateDataLayers()
        For Each d In dataLayers
            mapTarget.Layers.Remove(d.targetLayer)
            d.targetFS = cartogram.transformFeatureSet(d.sourceFS)
            If d.targetFS Is Nothing Then
                lblStatus.Text = IO.Path.GetFileName(d.fileName) & " lies partly off the mesh and is not shown on the cartogram."
                Continue For
            End If
            d.targetLayer = mapTarget.Layers.Add(d.targetFS)
            If d.popField = "" Then Continue For
            Dim totalPop, apportionmentError As Double
            cCartogram.updateLogSizeRatios(d.sourceFS, d.targetFS, d.popField, cartogram.logRatioField, totalPop, apportionmentError)
            With options
                CType(d.targetLayer, MapPolygonLayer).Symbology = cartogram.areaSymbology(d.targetFS, .outlineColor.R, .outlineColor.G, .outlineColor.B, .outlineWidth, .legendClassRatio)
            End With
        Next
    End Sub

    Private Sub mnuUpdateDataLayers_Click(sender As Object, e As EventArgs) Handles mnuUpdateDataLayers.Click
        updateDataLayers()
        redrawMaps()
    End Sub

    ''' <summary>
    ''' Writes the transformation, under its file's name, and each data layer carried through it,
    ''' as name_cartogram.shp, into the chosen folder.
    ''' </summary>
    Private Sub mnuExport_Click(sender As Object, e As EventArgs) Handles mnuExport.Click
        Using dlg As New frmExportTransformation
            If dlg.ShowDialog(Me) <> DialogResult.OK OrElse dlg.selectedFolder = "" Then Return
            cartogram.saveTransformation(IO.Path.Combine(dlg.selectedFolder, IO.Path.GetFileName(transformationFile)))
            For Each d In dataLayers.Where(Function(x) x.targetFS IsNot Nothing)
                cartogram.transformShapefile(d.fileName, IO.Path.Combine(dlg.selectedFolder, IO.Path.GetFileNameWithoutExtension(d.fileName) & "_cartogram.shp"))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Saves the target map as a PNG drawn afresh at the options' image size; a width or height
    ''' of 0 takes the map's own.
    ''' </summary>
    Private Sub mnuSaveImage_Click(sender As Object, e As EventArgs) Handles mnuSaveImage.Click
        Using dlg As New SaveFileDialog With {.Title = "Save Image", .Filter = "PNG images (*.png)|*.png"}
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim size As New Size(If(options.imageSize.Width > 0, options.imageSize.Width, mapTarget.Width),
                                 If(options.imageSize.Height > 0, options.imageSize.Height, mapTarget.Height))
            Using image As New Map With {.Size = size, .BackColor = mapTarget.BackColor}, bmp As New Bitmap(size.Width, size.Height)
                For Each layer In mapTarget.Layers
                    image.Layers.Add(layer)
                Next
                image.ViewExtents = mapTarget.ViewExtents
                image.DrawToBitmap(bmp, New Rectangle(Point.Empty, size))
                bmp.Save(dlg.FileName, Imaging.ImageFormat.Png)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The options dialog is the one kept instance, so its values stay between showings; they
    ''' apply at once.
    ''' </summary>
    Private Sub mnuOptions_Click(sender As Object, e As EventArgs) Handles mnuOptions.Click
        options.ShowDialog(Me)
        setAutoSave()
        If cartogram IsNot Nothing Then cartogramChanged(True)
    End Sub

    Private Sub mnuTestFeatureClassEdit_Click(sender As Object, e As EventArgs) Handles mnuTestFeatureClassEdit.Click
        Dim frm As New Test_FeatureClassEdit
        frm.Show()
    End Sub

    Private Sub mnuUndo_Click(sender As Object, e As EventArgs) Handles mnuUndo.Click
        cartogram.Undo(PT)
        cartogramChanged()
    End Sub

    Private Sub btnPan_Click(sender As Object, e As EventArgs) Handles btnPan.Click
        useMapMode(btnPan, FunctionMode.Pan)
    End Sub

    Private Sub btnZoom_Click(sender As Object, e As EventArgs) Handles btnZoom.Click
        useMapMode(btnZoom, FunctionMode.ZoomIn)
    End Sub

    Private Sub btnNudge_Click(sender As Object, e As EventArgs) Handles btnNudge.Click
        useTool(btnNudge, eTransformType.nudge)
    End Sub

    Private Sub btnNodeDrag_Click(sender As Object, e As EventArgs) Handles btnNodeDrag.Click
        useTool(btnNodeDrag, eTransformType.nodeDrag)
    End Sub

    Private Sub checkToolButton(button As ToolStripButton)
        For Each item In tsTools.Items.OfType(Of ToolStripButton)()
            item.Checked = item Is button
        Next
    End Sub

    ''' <summary>
    ''' Pan and zoom are the maps' own function modes; no transformation tool is active meanwhile.
    ''' </summary>
    Private Sub useMapMode(button As ToolStripButton, mode As FunctionMode)
        checkToolButton(button)
        tool = Nothing
        mapSource.FunctionMode = mode
        mapTarget.FunctionMode = mode
        showHelp()
        redrawMaps()
    End Sub

    ''' <summary>
    ''' The maps leave the mouse to the tool. Line and rectangle transformations have no
    ''' implementation and are not offered.
    ''' </summary>
    Private Sub useTool(button As ToolStripButton, type As eTransformType)
        checkToolButton(button)
        mapSource.FunctionMode = FunctionMode.None
        mapTarget.FunctionMode = FunctionMode.None
        Select Case type
            Case eTransformType.nudge
                tool = New cNudgeTransformation
            Case eTransformType.nodeDrag
                tool = New cNodeDragTransformation
        End Select
        tool.drawMap = mapTarget
        startToolOver()
        showHelp()
        redrawMaps()
    End Sub

    ''' <summary>
    ''' Node Drag indexes the cartogram's nodes when it gets the cartogram, so it gets it anew
    ''' after every change.
    ''' </summary>
    Private Sub startToolOver()
        If tool Is Nothing Then Return
        If TypeOf tool Is cNodeDragTransformation Then CType(tool, cNodeDragTransformation).setCartogram(cartogram)
        tool.HandleMouseLeave()
    End Sub

    Private Sub showHelp()
        lblStatus.Text = If(tool Is Nothing, "", tool.HelpText)
    End Sub

    Private Sub redrawMaps()
        mapSource.Invalidate()
        mapTarget.Invalidate()
    End Sub

    ''' <summary>
    ''' After the cartogram's nodes moved: renews the layers' vertices and the node indexes, gives
    ''' both TINs the options' minimum shape metric, and the tool starts over. The data layers
    ''' follow when the options update them automatically, or when asked to.
    ''' </summary>
    Private Sub cartogramChanged(Optional updateLayers As Boolean = False)
        cartogram.invalidateVertices(cartogram.mapTIN)
        cartogram.invalidateVertices(cartogram.cartogramTIN)
        cartogram.mapTIN.minShapeMetric = options.minShapeMetric
        cartogram.cartogramTIN.minShapeMetric = options.minShapeMetric
        mnuUndo.Enabled = cartogram.undoAvailable()
        startToolOver()
        showHelp()
        If updateLayers OrElse options.autoUpdateCartogram Then updateDataLayers()
        redrawMaps()
    End Sub

    ''' <summary>
    ''' Moves the cartogram by the tool's pair of TINs, with the solution method of the options.
    ''' </summary>
    Private Sub applyTool()
        Dim srcTIN As cTriangularNetwork = tool.SourceTIN
        Dim trgTIN As cTriangularNetwork = tool.DestinationTIN
        If srcTIN IsNot Nothing AndAlso trgTIN IsNot Nothing Then
            Dim cage As New cCageTransform(srcTIN, trgTIN, cartogram, options.transferMethod)
            cage.solve()
            cage.apply()
        End If
        cartogramChanged()
    End Sub

    Private Function mapLocation(onMap As Map, location As Point) As geoPoint
        Dim c As Coordinate = onMap.PixelToProj(location)
        Return New geoPoint(c.X, c.Y)
    End Function

    Private Sub map_MouseDown(sender As Object, e As MouseEventArgs) Handles mapSource.MouseDown, mapTarget.MouseDown
        If tool Is Nothing Then Return
        Dim onMap As Map = CType(sender, Map)
        tool.HandleMouseDown(onMap, mapLocation(onMap, e.Location))
        redrawMaps()
    End Sub

    Private Sub map_MouseMove(sender As Object, e As MouseEventArgs) Handles mapSource.MouseMove, mapTarget.MouseMove
        If tool Is Nothing Then Return
        Dim onMap As Map = CType(sender, Map)
        tool.HandleMouseMove(onMap, mapLocation(onMap, e.Location))
        redrawMaps()
    End Sub

    Private Sub map_MouseUp(sender As Object, e As MouseEventArgs) Handles mapSource.MouseUp, mapTarget.MouseUp
        If tool Is Nothing Then Return
        Dim onMap As Map = CType(sender, Map)
        tool.HandleMouseUp(onMap, mapLocation(onMap, e.Location))
        If tool.Ready Then applyTool()
        redrawMaps()
    End Sub

    Private Sub map_MouseLeave(sender As Object, e As EventArgs) Handles mapSource.MouseLeave, mapTarget.MouseLeave
        If tool Is Nothing Then Return
        tool.HandleMouseLeave()
        redrawMaps()
    End Sub

    ''' <summary>
    ''' Draws the tool's overlay shapes that belong to this map, after the map's layers.
    ''' </summary>
    Private Sub map_Paint(sender As Object, e As PaintEventArgs) Handles mapSource.Paint, mapTarget.Paint
        If tool Is Nothing Then Return
        Dim shapes As IEnumerable(Of cDrawObj) = tool.DrawList
        If shapes Is Nothing Then Return
        For Each shape In shapes
            If shape.map Is sender Then shape.draw(e.Graphics)
        Next
    End Sub

End Class
