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
    ''' maps. The boundary nodes that Node Drag needs come from the constrained-edge field, so
    ''' Node Drag is offered only when the mesh has that field.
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
        mnuSave.Enabled = True
        btnNudge.Enabled = True
        btnNodeDrag.Enabled = hasBoundaries
        If Not hasBoundaries AndAlso TypeOf tool Is cNodeDragTransformation Then useMapMode(btnPan, FunctionMode.Pan)
        cartogramChanged()
    End Sub

    Private Sub mnuSave_Click(sender As Object, e As EventArgs) Handles mnuSave.Click
        Dim fileName As String = cCartogramUtils.getTransformationFile(False, "Save Transformation")
        If fileName <> "" Then cartogram.saveTransformation(fileName)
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
    ''' After the cartogram's nodes moved: renews the layers' vertices and the node indexes, and
    ''' the tool starts over.
    ''' </summary>
    Private Sub cartogramChanged()
        cartogram.invalidateVertices(cartogram.mapTIN)
        cartogram.invalidateVertices(cartogram.cartogramTIN)
        mnuUndo.Enabled = cartogram.undoAvailable()
        startToolOver()
        showHelp()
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
