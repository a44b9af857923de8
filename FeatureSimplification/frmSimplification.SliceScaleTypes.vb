Imports System.ComponentModel
Imports TalneTro.Feedback
Imports TalneTro.Spatial
Imports DotSpatial.Controls
Imports DotSpatial.Data
Imports DotSpatial.Projections
Imports DotSpatial.Symbology
Imports DotSpatial.Topology
Imports topology
Imports spatialIndexing
Imports System.Runtime.Serialization.Formatters.Binary
Imports FeatureSimplification.modSegmentCollapse
Imports topology.cTINUtils
Partial Public Class frmSimplification
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Must stay serializable because BinaryFormatter writes and reads it as the root object of a
    ''' slice file, and its two fields are all the state that file stores.
    ''' </summary>
    <Serializable()>
    Friend Class cSimplificationSlice
        ''' <summary>
        ''' One list per feature, indexed by feature Fid, as
        ''' RecordRemoveAnglesToolStripMenuItem_Click reads ST(fid) and nodeIDList(fid).
        ''' </summary>
        Public ST() As List(Of simpleTreeNode)
        Public nodeIDList() As List(Of Integer)
    End Class

    ''' <summary>
    ''' Admits only the types a saved cSimplificationSlice holds, so reading a slice file makes no
    ''' object of any other type.
    ''' </summary>
    Private Class cSliceBinder
        Inherits System.Runtime.Serialization.SerializationBinder

        ''' <summary>
        ''' Every type in a saved slice's object graph must be listed here. A new field whose type
        ''' is not listed, whether on the slice or on simpleTreeNode, makes loading throw.
        ''' </summary>
        Private Shared ReadOnly sliceTypes As Type() = {GetType(cSimplificationSlice), GetType(List(Of simpleTreeNode)),
            GetType(simpleTreeNode), GetType(geoPoint), GetType(List(Of Integer))}

        Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
            For Each t In sliceTypes
                ' Only the simple assembly name is compared, so a file written by a build with a
                ' different version or culture of the same assembly still binds.
                If t.FullName = typeName AndAlso t.Assembly.GetName().Name = New System.Reflection.AssemblyName(assemblyName).Name Then Return t
            Next
            ' Throwing, rather than returning Nothing, stops deserialization at the first unlisted
            ' type name in the stream.
            Throw New System.Runtime.Serialization.SerializationException("A simplification slice holds no " & typeName)
        End Function
    End Class

    ''' <summary>
    ''' This handles the loading of a previously saved simplification slice
    ''' which is saved as frmSimplification.cSimplificationSlice object
    ''' with the extension ssl.
    ''' </summary>
    Private Sub loadSimplificationSlice()
        Dim openDlg As OpenFileDialog = New OpenFileDialog
        openDlg.Filter = "Simplification Slice File (*.ssl)|*.ssl"
        If openDlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
            progTrack.initializeTask("loading simplification slice...")
            Dim filename As String = openDlg.FileName

            If My.Computer.FileSystem.FileExists(filename) Then
                ' Using closes the file even when Deserialize or the cast throws. That exception
                ' still leaves this sub, so finishTask is not reached in that case.
                Using I As System.IO.Stream = New System.IO.FileStream(filename, System.IO.FileMode.Open)
                    Dim formatter As New BinaryFormatter With {.Binder = New cSliceBinder}
                    ' The binder limits which types can be built, and DirectCast then requires the
                    ' root object to be a slice.
                    Dim simpSlice As cSimplificationSlice = DirectCast(formatter.Deserialize(I), cSimplificationSlice)
                    ' Both arrays are replaced as a whole, so the form's previous tree and node
                    ' lists are dropped.
                    Me.ST = simpSlice.ST
                    Me.nodeIDList = simpSlice.nodeIDList
                End Using
            End If
            ' This runs even when the file does not exist, so the map is then redrawn from
            ' whatever ST and nodeIDList already hold.
            origEdgeLayer.SelectAll()
            applySimplificationToMap(False)
            origEdgeLayer.InvertSelection()
            progTrack.finishTask("")
        End If

    End Sub

    Private Sub testReplaceFeatureVertices()
        Dim selFeats As List(Of IFeature) = smplEdgeLayer.Selection.ToFeatureList()
        Dim FS As FeatureSet = smplEdgeLayer.DataSet
        mapMain.SuspendLayout()
        For Each feat As IFeature In selFeats
            ' Keeps only the first and last coordinates, so each selected line becomes one
            ' straight segment. A feature with a single coordinate ends up with two copies of that
            ' point.
            feat.Coordinates = {feat.Coordinates(0), feat.Coordinates.Last}
            feat.UpdateEnvelope()
        Next
        ' The feature set's cached vertex and extent data are invalidated after the coordinates
        ' change so they are rebuilt from the edited features.
        FS.InvalidateVertices()
        FS.InvalidateEnvelope()
        mapMain.ResumeLayout()
    End Sub

    Private Sub RecordRemoveAnglesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RecordRemoveAnglesToolStripMenuItem.Click
        If smplEdgeLayer.Selection Is Nothing Then
            MsgBox("Exactly one feature must be selected.")
            Return
        End If
        Dim FS As FeatureSet = smplEdgeLayer.DataSet
        ' Layout and events are suspended so the many edits below do not each trigger a redraw.
        ' Every exit path must resume all three in reverse order, as both return paths here do.
        mapMain.SuspendLayout()
        mapMain.Layers.SuspendEvents()
        FS.Features.SuspendEvents()
        Dim selFeats As List(Of IFeature) = Nothing
        Dim tolerance As Double
        Dim numVerts As Integer
        Call getSelectionInfo(selFeats, tolerance, numVerts)

        ' The count is checked only after getSelectionInfo returns, so an empty selection is
        ' caught here rather than by the Nothing test above.
        If selFeats.Count <> 1 Then
            MsgBox("Exactly one feature must be selected.")
            FS.Features.ResumeEvents()
            mapMain.Layers.ResumeEvents()
            mapMain.ResumeLayout()
            Return
        End If
        Dim fid As Integer = selFeats(0).Fid
        Dim fldBrowser As New FolderBrowserDialog
        If fldBrowser.ShowDialog = Windows.Forms.DialogResult.OK Then
            Dim startDir As String = fldBrowser.SelectedPath
            Dim sw As System.IO.StreamWriter
            ' OpenTextFileWriter is opened with append True, so rerunning into the same folder
            ' adds another header and set of rows to the existing file.
            sw = My.Computer.FileSystem.OpenTextFileWriter(startDir & "\SimplificationTree.csv", True)
            Dim treeList As List(Of simpleTreeNode) = ST(fid)
            ' The comma is passed as the format argument, giving the header
            ' ID,Parent,LeftChild,RightChild,X,Y; the appended vbCrLf adds an empty line after it.
            sw.WriteLine(String.Format("ID{0}Parent{0}LeftChild{0}RightChild{0}X{0}Y", ",") & vbCrLf)
            For i As Integer = 0 To treeList.Count - 1
                Dim node As simpleTreeNode = treeList(i)
                ' Values are written in the same order as the header columns, one row per node in
                ' list order.
                sw.WriteLine(String.Join(",", {node.ID, node.parent, node.LC, node.RC, node.XY.X, node.XY.Y}.ToArray))
            Next
            sw.Close()
            ' The True argument overwrites any existing shapefile, unlike the appended CSV files.
            Call smplEdgeLayer.DataSet.SaveAs(startDir & "\startingLine.shp", True)
            Dim sw2 As System.IO.StreamWriter
            sw2 = My.Computer.FileSystem.OpenTextFileWriter(startDir & "\startingNodeIDs.csv", True)
            sw2.WriteLine("ID")
            For Each nodeID As Integer In nodeIDList(fid)
                ' Str puts a leading space before non-negative numbers, so each ID row begins with
                ' a space.
                sw2.WriteLine(Str(nodeID))
            Next
            sw2.Close()
            ' The up-down controls supply the minimum angle and maximum point count. The lines
            ' before and after this call record the feature state on each side of it.
            Call removeAngles(udMinAngle.Value, udMaxPoints.Value)
            Call smplEdgeLayer.DataSet.SaveAs(startDir & "\finishedLine.shp", True)
            Dim sw3 As System.IO.StreamWriter
            sw3 = My.Computer.FileSystem.OpenTextFileWriter(startDir & "\finishedNodeIDs.csv", True)
            sw3.WriteLine("ID")
            ' nodeIDList(fid) is read again after removeAngles, so this file lists the node IDs as
            ' they stand after that call.
            For Each nodeID As Integer In nodeIDList(fid)
                sw3.WriteLine(Str(nodeID))
            Next
            sw3.Close()
        End If
        FS.Features.ResumeEvents()
        mapMain.Layers.ResumeEvents()
        mapMain.ResumeLayout()
    End Sub

    Private Sub mapMain_MouseLeave(sender As Object, e As EventArgs) Handles mapMain.MouseLeave
        ' Dropping the graphic when the pointer leaves the map keeps a nearest-node highlight from
        ' staying on screen.
        nearestNodeGraphic = Nothing
    End Sub

    Private Sub AutoSimplifyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AutoSimplifyToolStripMenuItem.Click
        Call autoSimplify(3, 5)

    End Sub

    Private Sub AutoCentralizeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AutoCentralizeToolStripMenuItem.Click
        Call autoCentralizeVertices(1)

    End Sub

    Private Sub calculateScale()
        ' scale based on this formula:
        ' screenWidth[mm] / viewWidth[mm] = 1 / scaleFact
        ' where scaleFact is in the form:   1:scaleFact
        If mapMain.Projection.IsLatLon Then
            lblScale.Text = "Cannot calculate scale - projection not defined."
            Return
        End If
        Dim viewWidth As Double = mapMain.ViewExtents.Width
        Dim mapUnits As String = mapMain.Projection.Unit.Name
        Dim screenWidthPix As Integer = mapMain.Width
        Dim ppi As Double = Val(txtPPI.Text)
        Dim unitToMeters As Double = mapMain.Projection.Unit.Meters
        Dim viewWidthMeters As Double = viewWidth * unitToMeters
        Dim screenWidthInches As Double = screenWidthPix / ppi
        ' 39.3701 is the number of inches in a meter. For example, a 960-pixel map at 96 ppi is 10
        ' inches, or 0.254 m. A 1000 m view then gives 1000 / 0.254, shown as 1:3937.
        Dim screenWidthMeters As Double = screenWidthInches / 39.3701
        Dim scaleFact As Double = viewWidthMeters / screenWidthMeters
        lblScale.Text = "Map Scale:" & vbCrLf
        lblScale.Text &= "   1:" & scaleFact.ToString("F0") & vbCrLf
        lblScale.Text &= "ground width: " & vbCrLf
        lblScale.Text &= "   " & viewWidth.ToString("f2") & " " & mapUnits & "s" & vbCrLf
        ' Meters are shown a second time only when the projection unit is not already meters.
        If mapUnits.ToLower <> "meter" Then
            lblScale.Text &= "   " & (viewWidthMeters).ToString("F2") & " meters" & vbCrLf
        End If
        lblScale.Text &= "screen width: " & vbCrLf
        lblScale.Text &= "   " & Str(screenWidthPix) & " pixels" & vbCrLf
        lblScale.Text &= "   " & screenWidthMeters.ToString("F2") & " meters"
    End Sub

    Private Sub zoomToTargetScale()
        Dim width0 As Double = mapMain.ViewExtents.Width  ' map units
        Dim height0 As Double = mapMain.ViewExtents.Height ' map units
        Dim mapUnits As String = mapMain.Projection.Unit.Name
        Dim screenWidthPix As Integer = mapMain.Width
        Dim ppi As Double = Val(txtPPI.Text)
        Dim unitToMeters As Double = mapMain.Projection.Unit.Meters
        Dim viewWidthMeters As Double = width0 * unitToMeters
        Dim screenWidthInches As Double = screenWidthPix / ppi
        Dim screenWidthMeters As Double = screenWidthInches / 39.3701
        Dim scaleFact As Double = viewWidthMeters / screenWidthMeters
        ' The view is sized by the ratio of target to current scale. With a current scale of 3937
        ' and a target of 10000, the ratio is about 2.54, so a 1000-unit-wide view becomes about
        ' 2540 wide.
        Dim newScaleFact As Double = CDbl(txtTargetScale.Text) / scaleFact  ' fraction of difference with target
        Dim width1 As Double = width0 * newScaleFact
        Dim height1 As Double = height0 * newScaleFact
        ' Half the size change goes to each side, so the view grows or shrinks about its centre.
        ' In the example above, about 770 units are added to each side.
        Dim xChange As Double = (width1 - width0) / 2
        Dim yChange As Double = (height1 - height0) / 2
        Dim view0 As Extent = mapMain.ViewExtents
        Dim view1 As New Extent(view0.MinX - xChange, view0.MinY - yChange, view0.MaxX + xChange, view0.MaxY + yChange)
        Dim boxCoords As New List(Of Coordinate)
        boxCoords.Add(New Coordinate(view1.MinX, view1.MinY))
        boxCoords.Add(New Coordinate(view1.MinX, view1.MaxY))
        boxCoords.Add(New Coordinate(view1.MaxX, view1.MaxY))
        boxCoords.Add(New Coordinate(view1.MaxX, view1.MinY))
        boxCoords.Add(New Coordinate(view1.MinX, view1.MinY))
        ' Five corners, the last repeating the first, close the outline as a line feature rather
        ' than a polygon.
        Dim bbox As IFeature = New Feature(FeatureType.Line, boxCoords)
        Dim bboxLayer As New FeatureSet(FeatureType.Line)
        bboxLayer.AddFeature(bbox)
        Dim lineLayer As New MapLineLayer(bboxLayer)
        lineLayer.Name = "extent layer"
        lineLayer.Projection = mapMain.Projection
        ' The previous outline is removed first, so at most one extent outline is kept in the
        ' map's layers.
        If mapMain.Layers.Contains(extentLayer) Then mapMain.Layers.Remove(extentLayer)
        extentLayer = lineLayer
        mapMain.Layers.Add(extentLayer)
        ' The ViewExtentsChanged handler recalculates the scale label when the map reports this
        ' change.
        mapMain.ViewExtents = view1
    End Sub
    Private Sub mapMain_ViewExtentsChanged(sender As Object, e As ExtentArgs) Handles mapMain.ViewExtentsChanged
        calculateScale()
    End Sub

    Private Sub txtPPI_Validating(sender As Object, e As CancelEventArgs) Handles txtPPI.Validating
        ' Cancelling keeps focus in the box until the text is numeric. Validated, and so
        ' calculateScale, runs only after validation passes.
        If Not IsNumeric(txtPPI.Text) Then
            e.Cancel = True
        End If
    End Sub

    Private Sub txtPPI_Validated(sender As Object, e As EventArgs) Handles txtPPI.Validated
        calculateScale()
    End Sub

    Private Sub txtTargetScale_Validating(sender As Object, e As CancelEventArgs) Handles txtTargetScale.Validating
        If Not IsNumeric(txtTargetScale.Text) Then
            e.Cancel = True
        Else
            ' The target must also be positive because zoomToTargetScale multiplies the view size
            ' by the target over the current scale. Zero would collapse the view, and a negative
            ' value would invert it.
            If Val(txtTargetScale.Text) <= 0 Then e.Cancel = True
        End If
    End Sub

    Private Sub txtCircleSize_Validating(sender As Object, e As CancelEventArgs) Handles txtCircleSize.Validating
        If Not IsNumeric(txtCircleSize.Text) Then
            e.Cancel = True
        End If
    End Sub

    Private Sub btnZoomToTargetScale_Click(sender As Object, e As EventArgs) Handles btnZoomToTargetScale.Click
        zoomToTargetScale()
    End Sub

    Private Sub checkShowOriginal_CheckedChanged(sender As Object, e As EventArgs) Handles checkShowOriginal.CheckedChanged
        If origEdgeLayer IsNot Nothing Then
            ' The check box state maps straight to the layer's visibility, and Invalidate repaints
            ' the map with the change.
            If checkShowOriginal.Checked Then
                origEdgeLayer.IsVisible = True
            Else
                origEdgeLayer.IsVisible = False
            End If
            mapMain.Invalidate()
        End If
    End Sub

    Private Sub handleTest(nodeLoc As Coordinate)
        Dim minNearPoints As (nearPt1 As geoPoint, nearPt2 As geoPoint, dist As Double)
        ' The flag makes the first TIN's result be taken as it is, because the tuple's default
        ' dist of 0 would otherwise never be beaten.
        Dim haveNearPoints As Boolean = False

        ' Searches every TIN for its nearest constrained edge and keeps the closest over all of
        ' them. With no TINs, the else branch reports that nothing was found.
        For i As Integer = 0 To origFeatTINs.Count - 1
            Dim ndInfo = nearestConstrainedEdge(geo(nodeLoc), origFeatTINs(i), -1)
            If haveNearPoints = False Or ndInfo.distance < minNearPoints.dist Then
                ' Only the edge's two end points and distance are kept; the nearest point on that
                ' segment is worked out once, after the loop.
                Dim frmNode As geoPoint = origFeatTINs(i).nodeGeo(origFeatTINs(i).fromNode(ndInfo.edgeID))
                Dim toNode As geoPoint = origFeatTINs(i).nodeGeo(origFeatTINs(i).toNode(ndInfo.edgeID))
                minNearPoints = (frmNode, toNode, ndInfo.distance)
                haveNearPoints = True
            End If
        Next
        If haveNearPoints Then
            Dim ptLoc As New PointGraphic(-1, geo(nodeLoc), Color.Black, Color.Yellow, 5)
            Dim nearestPt As geoPoint = nearPtOnLineSeg(geo(nodeLoc), minNearPoints.nearPt1, minNearPoints.nearPt2)
            Dim nearPtLoc As New PointGraphic(-1, nearestPt, Color.Black, Color.Green, 5)
            ' The list is cleared so only the latest click point (yellow) and its nearest point on
            ' the edge (green) are shown.
            errorLocGraphics.Clear()
            errorLocGraphics.Add(ptLoc)
            errorLocGraphics.Add(nearPtLoc)
            lblStatus.Text = "Found nearest edge To:" & vbCrLf &
        "X = " & nodeLoc.X.ToString("F2") & vbCrLf &
        "Y = " & nodeLoc.Y.ToString("f2") & vbCrLf &
        "distance: " & minNearPoints.dist.ToString("f2")

        Else
            lblStatus.Text = "Could Not find nearest edge to: " & vbCrLf &
                nodeLoc.X.ToString("F2") & vbCrLf &
                nodeLoc.Y.ToString("f2")
        End If


    End Sub

    Public Class LineGraphic
        Public featID As Integer
        Public XY1 As geoPoint
        Public XY2 As geoPoint
        Public lineColor As Color
        Public size As Integer

        ''' <summary>
        ''' handleTest passes -1 as the feature ID for graphics that mark a location rather than a
        ''' feature.
        ''' </summary>
        Public Sub New(newFeatID As Integer, newXY1 As geoPoint, newXY2 As geoPoint, newLineColor As Color, newSize As Integer)
            featID = newFeatID
            XY1 = newXY1
            XY2 = newXY2
            lineColor = newLineColor
            size = newSize
        End Sub
    End Class

    Public Class PointGraphic
        Public featID As Integer
        Public XY As geoPoint
        Public outlineColor As Color
        Public fillColor As Color
        Public size As Integer

        Public Sub New(newFeatID As Integer, newXY As geoPoint, newOutlineColor As Color, newFillColor As Color, newSize As Integer)
            featID = newFeatID
            XY = newXY
            outlineColor = newOutlineColor
            fillColor = newFillColor
            size = newSize
        End Sub
    End Class

    Public Enum eDisplacementMetric
        area
        distance
        area_times_distance
        angle_weighted_area
    End Enum

    Private Enum eMouseMode
        none
        expand
        collapse
        tuticPoint
        smoothExpand
        test
    End Enum

    ''' <summary>
    ''' simpState holds one of these values for each feature.
    ''' </summary>
    Public Enum eSimpState
        original
        segments_collapsed
        segments_expanded
        vertices_adjusted
    End Enum

    ''' <summary>
    ''' Signature of the functions stored in the metrics list: each takes an original and a
    ''' simplified feature plus precomputed values, and returns one Double.
    ''' </summary>
    Private Delegate Function metFunc(origFeat As Feature, simpFeat As Feature, preCalcs As List(Of List(Of Double))) As Double
End Class
