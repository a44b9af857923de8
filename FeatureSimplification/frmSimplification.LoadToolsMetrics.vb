' Loads a line or polygon shapefile into two map layers, one for the original lines and one for
' the simplified lines, wires the map tool radio buttons, and registers the error metrics shown as
' target inputs and grid columns. The form Load handler runs initMetrics once, and
' LoadFeatures_Click replaces both layers on each file load. For polygons, the shared edges of a
' DCEL are used and each edge is padded to at least four vertices before both layers are built.
' After the layers exist, the simplification trees, node ID lists, scale and one constrained TIN
' per original row are computed in that order. Every metric function has the same (original,
' simplified, preCalcs) signature, so the metric tuples can hold them.
Imports DotSpatial.Symbology
Imports DotSpatial.Topology
Imports DotSpatial.Data
Imports TalneTro.dsUtils
Imports TalneTro.Spatial
Imports TalneTro.dsFCM
Imports topology
Imports FeatureSimplification.vbAdditions
Imports System.Windows.Forms

Imports DotSpatial.Controls

Partial Public Class frmSimplification
    Inherits System.Windows.Forms.Form

#Region "IO"

    Private Sub LoadFeatures_Click(sender As Object, e As EventArgs) Handles LoadFeaturesToolStripMenuItem.Click

        ' The map stays disabled while layers are swapped, and it is re-enabled at the end on
        ' every path, including Cancel.
        mapMain.Enabled = False

        Dim sfd As New OpenFileDialog()
        sfd.Title = "Select Line or Polygon Shapefile"
        sfd.Filter = "Shapefiles (*.shp)|*.shp"
        Dim dr As System.Windows.Forms.DialogResult = sfd.ShowDialog()
        ' Any dialog result other than Cancel goes on to load the chosen file.
        If dr <> Windows.Forms.DialogResult.Cancel Then

            Dim inFS As FeatureSet = loadInFeatureMode(sfd.FileName)

            If inFS.FeatureType = FeatureType.Polygon Then

                '---Load Polygons---
                panelControl.Enabled = False
                ' Kept for the area-field list; the line branch sets it to Nothing.
                origPolyFS = inFS

                mapMain.SuspendLayout()
                mapMain.Layers.Remove(origEdgeLayer)
                mapMain.Layers.Remove(smplEdgeLayer)

                polyDCEL = cTopoBuilder.buildDCELfromPolyFS(origPolyFS, progTrack, 6, 10000)
                ' Padding happens before both DuplicateFeatureSet calls, so both layers start from
                ' the padded edges.
                ensureMinimumVertices(polyDCEL.edgeFS, 4)

                origEdgeLayer = mapMain.Layers.Add(TalneTro.dsUtils.FS.DuplicateFeatureSet(polyDCEL.edgeFS, True))
                ' Only the simplified layer stays selectable, and its selection symbolizer is set
                ' in the defaults block below.
                origEdgeLayer.SelectionEnabled = False

                smplEdgeLayer = mapMain.Layers.Add(TalneTro.dsUtils.FS.DuplicateFeatureSet(polyDCEL.edgeFS, True))
                ' GetUnitText(2) is prefixed with "sq." here because the label is for area values.
                lblUnits.Text = "(sq. " & smplEdgeLayer.Projection.GetUnitText(2) & ")"
                lblCircleUnits.Text = smplEdgeLayer.Projection.GetUnitText(2)

                ' The trees are calculated after both layers are in the map, and the node ID lists
                ' are initialized after the trees.
                calcSimplificationTrees(Nothing)
                initializeNodeIDLists()

                panelControl.Enabled = True
                mapMain.ResumeLayout()

                ' Runs only for polygons, because line shapefiles leave origPolyFS as Nothing.
                loadAreaFields(origPolyFS)

            ElseIf inFS.FeatureType = FeatureType.Line Then

                '---Load Polylines---
                panelControl.Enabled = False
                mapMain.SuspendLayout()
                mapMain.Layers.Remove(origEdgeLayer)
                mapMain.Layers.Remove(smplEdgeLayer)

                origPolyFS = Nothing
                ' Unlike the polygon branch, the loaded set itself becomes the original layer, and
                ' only the simplified layer is a duplicate.
                origEdgeLayer = mapMain.Layers.Add(inFS)
                origEdgeLayer.SelectionEnabled = False
                smplEdgeLayer = mapMain.Layers.Add(TalneTro.dsUtils.FS.DuplicateFeatureSet(inFS, True))

                ' These colours are overwritten by the defaults block, which runs right after
                ' because origEdgeLayer is now set.
                origEdgeLayer.Symbolizer = New LineSymbolizer(Color.Black, 1)
                smplEdgeLayer.Symbolizer = New LineSymbolizer(Color.DarkMagenta, 1)

                lblUnits.Text = "(sq. " & smplEdgeLayer.Projection.GetUnitText(2) & ")"
                lblCircleUnits.Text = smplEdgeLayer.Projection.GetUnitText(2)

                calcSimplificationTrees(Nothing)
                initializeNodeIDLists()
                panelControl.Enabled = True
                mapMain.ResumeLayout()

            Else

                ' No layer is replaced here, but if an earlier file left origEdgeLayer set, the
                ' block below still resets that file's symbolizers and rebuilds its TINs.
                MsgBox("Selected file was not a polygon shapefile. Try again.")

            End If

            If Not origEdgeLayer Is Nothing Then

                '---Defaults---
                origEdgeLayer.Symbolizer = New LineSymbolizer(Color.Blue, 2)
                smplEdgeLayer.Symbolizer = New LineSymbolizer(Color.LightSalmon, 1.6)
                smplEdgeLayer.SelectionSymbolizer = New LineSymbolizer(Color.DarkMagenta, 2.5)

                ' Called after the layers and symbolizers are in place.
                calculateScale()

                '---Build original Feature TINs---
                origFeatTINs.Clear()
                progTrack.initializeTask("calculating TIN indexes...")
                progTrack.setTotal(origEdgeLayer.DataSet.NumRows)
                For r As Integer = 0 To origEdgeLayer.DataSet.NumRows - 1
                    Dim t As cConstrainedTIN = getFeatureTIN(origEdgeLayer.DataSet.Features(r))
                    origFeatTINs.Add(t)
                    progTrack.setCompleted(r + 1)
                Next
                progTrack.finishTask("calculating TIN indexes...")

            End If

        End If

        mapMain.Enabled = True

    End Sub

#End Region

#Region "FORM EVENTS"

    Private Sub frmSimplification_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Progress messages from progTrack are shown in lblProgress.
        progTrack.setLabel(lblProgress)

        mapMain.SelectionEnabled = True
        mapMain.FunctionMode = FunctionMode.Select
        radSelect.Checked = True

        toolTipManager.SetToolTip(radZoom, "Zoom (right-click to zoom out)")
        toolTipManager.SetToolTip(radPan, "Pan")
        toolTipManager.SetToolTip(radSelect, "Select")

        cmbMethod.Items.Clear()
        ' The method list follows the declaration order of eDisplacementMetric, and the first
        ' member is selected by default.
        For Each v As eDisplacementMetric In [Enum].GetValues(GetType(eDisplacementMetric))
            Dim s As String = v.ToString
            cmbMethod.Items.Add(s)
        Next
        cmbMethod.SelectedIndex = 0

        '---Calibrate Scale---
        txtPPI.ValidatingType = GetType(Double)
        Using g As Graphics = Me.CreateGraphics()
            ' The screen's horizontal DPI is the default pixels-per-inch, with one decimal: 96
            ' becomes "96.0".
            txtPPI.Text = g.DpiX.ToString("F1")
        End Using

        ' initMetrics only appends controls and columns, so it must run just once per form.
        initMetrics()

    End Sub

    ''' <summary>
    ''' Fills the area-field choices with nullAreaFieldText as the selected first entry, then every
    ''' numeric column in table order.
    ''' </summary>
    Private Sub loadAreaFields(ByVal polyFS As FeatureSet)

        cmbAreaField.Items.Clear()
        cmbAreaField.Items.Add(nullAreaFieldText)

        Dim dt As System.Data.DataTable = polyFS.DataTable
        For Each col As System.Data.DataColumn In dt.Columns
            If TalneTro.Data.Table.columnIsNumeric(col) Then
                cmbAreaField.Items.Add(col.ColumnName)
            End If
        Next

        cmbAreaField.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Repeatedly splits the longest segment of each feature at its midpoint until the feature has
    ''' minVertexCount coordinates. Example with a minimum of 4: the line (0,0)-(4,0) gets (2,0);
    ''' both halves are then length 2, and the strict "&gt;" keeps the first one, so (1,0) is added
    ''' next.
    ''' </summary>
    Private Sub ensureMinimumVertices(ByVal FS As FeatureSet, ByVal minVertexCount As Integer)

        For i As Integer = 0 To FS.NumRows - 1

            Dim f As IFeature = FS.GetFeature(i)
            While f.Coordinates.Count < minVertexCount

                Dim insertIndex As Integer = -1
                Dim maxDist As Double = -1

                ' Each feature needs at least two coordinates; with fewer, no segment is found and
                ' insertIndex stays -1.
                For j As Integer = 0 To f.Coordinates.Count - 2

                    Dim p1 As geoPoint = geo(f.Coordinates(j))
                    Dim p2 As geoPoint = geo(f.Coordinates(j + 1))

                    Dim d As Double = distance(p1, p2)
                    If d > maxDist Then
                        maxDist = d
                        insertIndex = j
                    End If
                Next

                Dim newPt1 As geoPoint = geo(f.Coordinates(insertIndex))
                Dim newPt2 As geoPoint = geo(f.Coordinates(insertIndex + 1))
                Dim newPt As geoPoint = midPoint(newPt1, newPt2)
                Dim newCoord As New Coordinate(newPt.X, newPt.Y)

                ' Inserting after the start point of the longest segment keeps the vertex order
                ' along the line.
                f.Coordinates.Insert(insertIndex + 1, newCoord)
                f.UpdateEnvelope()

            End While
        Next

        ' The set's cached vertices and envelope are invalidated once, after all features have
        ' been edited.
        FS.InvalidateVertices()
        FS.InvalidateEnvelope()

    End Sub

#End Region

#Region "Tools"

    ''' <summary>
    ''' Both overlays are hidden first, and the checked tool then shows only the one it needs. Map
    ''' navigation tools set mouseMode to none, while editing tools switch the map to
    ''' FunctionMode.Info and record their own eMouseMode. The first checked button in the If chain
    ''' wins. If none is checked, the modes stay as they were but the overlays remain hidden.
    ''' </summary>
    Private Sub setMouseMode()

        hideSegments()
        hideVertices()

        If radZoom.Checked Then
            mapMain.FunctionMode = FunctionMode.ZoomIn
            mouseMode = eMouseMode.none
        ElseIf radPan.Checked Then
            mapMain.FunctionMode = FunctionMode.Pan
            mouseMode = eMouseMode.none
        ElseIf radSelect.Checked Then
            mapMain.FunctionMode = FunctionMode.Select
            mouseMode = eMouseMode.none
        ElseIf radExpand.Checked Then
            mapMain.FunctionMode = FunctionMode.Info
            mouseMode = eMouseMode.expand
            showVertices()
        ElseIf radCollapse.Checked Then
            mapMain.FunctionMode = FunctionMode.Info
            mouseMode = eMouseMode.collapse
            showSegments()
        ElseIf radSmoothTuticLapaine.Checked Then
            mapMain.FunctionMode = FunctionMode.Info
            mouseMode = eMouseMode.tuticPoint
            showVertices()
        ElseIf radSmoothExpand.Checked Then
            mapMain.FunctionMode = FunctionMode.Info
            mouseMode = eMouseMode.smoothExpand
            showVertices()
        ElseIf radTest.Checked Then
            mapMain.FunctionMode = FunctionMode.Info
            mouseMode = eMouseMode.test
            hideVertices()
        End If

    End Sub

    ''' <summary>
    ''' CheckedChanged fires for both the button being unchecked and the one being checked, so
    ''' setMouseMode may run twice per switch; it re-reads every button, so the result is the same.
    ''' </summary>
    Private Sub radZoom_CheckedChanged(sender As Object, e As EventArgs) Handles radZoom.CheckedChanged
        setMouseMode()
    End Sub

    Private Sub radPan_CheckedChanged(sender As Object, e As EventArgs) Handles radPan.CheckedChanged
        setMouseMode()
    End Sub

    Private Sub radSelect_CheckedChanged(sender As Object, e As EventArgs) Handles radSelect.CheckedChanged
        setMouseMode()
    End Sub

    Private Sub radExpand_CheckedChanged(sender As Object, e As EventArgs) Handles radExpand.CheckedChanged
        setMouseMode()
    End Sub

    Private Sub radCollapse_CheckedChanged(sender As Object, e As EventArgs) Handles radCollapse.CheckedChanged
        setMouseMode()
    End Sub

    Private Sub radSmoothTuticLapaine_CheckedChanged(sender As Object, e As EventArgs) Handles radSmoothTuticLapaine.CheckedChanged
        setMouseMode()
    End Sub

    Private Sub radSmoothExpand_CheckedChanged(sender As Object, e As EventArgs) Handles radSmoothExpand.CheckedChanged
        setMouseMode()
    End Sub

    Private Sub radTest_CheckedChanged(sender As Object, e As EventArgs) Handles radTest.CheckedChanged
        setMouseMode()
    End Sub

#End Region

#Region "Error Calculations"

    ''' <summary>
    ''' Builds a new line feature from the coordinates, round-tripped through geoPoint, and does not
    ''' attach it to any feature set.
    ''' </summary>
    Private Function lineCopy(ByVal lineFeat As Feature) As Feature

        Dim coordList As List(Of geoPoint) = TalneTro.dsUtils.conversion.geoList(lineFeat.Coordinates)
        Dim coordEnumerable As List(Of Coordinate) = TalneTro.dsUtils.conversion.coordList(coordList)
        Return New Feature(FeatureType.Line, coordEnumerable)

    End Function

    ''' <summary>
    ''' Wraps the copied line in a one-feature temporary set, because cConstrainedTIN is filled
    ''' through AddFeatureSet.
    ''' </summary>
    Private Function getFeatureTIN(ByVal feat As Feature) As cConstrainedTIN

        Dim c As Feature = lineCopy(feat)

        Dim fsTemp As New FeatureSet(FeatureType.Line)
        fsTemp.AddFeature(c)

        Dim cTin As New cConstrainedTIN
        cTin.AddFeatureSet(fsTemp, Nothing, 10)

        Return cTin

    End Function

#Region "Metrics"

    ''' <summary>
    ''' Ignores the original feature and preCalcs; all metric functions share this signature so each
    ''' can be stored as a metFunc.
    ''' </summary>
    Private Function metVertices(ByVal origFeat As Feature, ByVal simpFeat As Feature, ByVal preCalcs As List(Of List(Of Double))) As Double

        Return simpFeat.Coordinates.Count

    End Function

    Private Function metVerticesPct(ByVal origFeat As Feature, ByVal simpFeat As Feature, ByVal preCalcs As List(Of List(Of Double))) As Double

        ' The percentage of original vertices kept: 25 of 100 vertices gives 25.
        Return 100 * simpFeat.Coordinates.Count / origFeat.Coordinates.Count

    End Function

    Private Function metModH(ByVal origFeat As Feature, ByVal simpFeat As Feature, ByVal preCalcs As List(Of List(Of Double))) As Double
        'EQ. 3.6
        Dim prods As List(Of Double) = preCalcs(1)
        Dim users As List(Of Double) = preCalcs(2)
        ' The larger of the producer and user maxima; both lists must be non-empty, because LINQ
        ' Max throws on an empty sequence.
        Return {prods.Max, users.Max}.Max

    End Function

    Private Function metProdH(ByVal origFeat As Feature, ByVal simpFeat As Feature, ByVal preCalcs As List(Of List(Of Double))) As Double
        'EQ. 3.4
        Dim prods As List(Of Double) = preCalcs(1)
        Return prods.Max()

    End Function

    Private Function metUserH(ByVal origFeat As Feature, ByVal simpFeat As Feature, ByVal preCalcs As List(Of List(Of Double))) As Double
        'EQ. 3.5
        Dim users As List(Of Double) = preCalcs(2)
        Return users.Max()

    End Function

    Private Function metSinuosityPreservation(ByVal origFeat As Feature, ByVal simpFeat As Feature, ByVal preCalcs As List(Of List(Of Double))) As Double
        'EQ. 3.2 and 3.3
        Return 100 * featureLength(simpFeat) / featureLength(origFeat)

    End Function

    Private Function metAvgAngle(ByVal origFeat As Feature, ByVal simpFeat As Feature, ByVal preCalcs As List(Of List(Of Double))) As Double

        ' The average and maximum angle metrics both read preCalcs(0).
        Dim avgAngs As List(Of Double) = preCalcs(0)
        Return avgAngs.Average()

    End Function

    Private Function metMaxAngle(ByVal origFeat As Feature, ByVal simpFeat As Feature, ByVal preCalcs As List(Of List(Of Double))) As Double

        Dim maxAngs As List(Of Double) = preCalcs(0)
        Return maxAngs.Max()

    End Function

    Private Sub initMetrics()

        ' Each tuple holds the display name, the default target, the function, and a flag; a False
        ' flag adds "*" to the column header.
        metrics.Add(("Vertex Count", 1, AddressOf metVertices, True))
        metrics.Add(("Vertices (%)", 10, AddressOf metVerticesPct, True))
        metrics.Add(("Modified Hausdorff", 50, AddressOf metModH, False))
        metrics.Add(("Producer's Hausdorff", 50, AddressOf metProdH, False))
        metrics.Add(("User's Hausdorff", 50, AddressOf metUserH, True))
        metrics.Add(("Sinuosity Preservation (%)", 90, AddressOf metSinuosityPreservation, True))
        metrics.Add(("Avg Angle Deflection", 30, AddressOf metAvgAngle, True))
        metrics.Add(("Max Angle Deflection", 90, AddressOf metMaxAngle, True))

        ' Controls and columns are added in metrics order, so index i means the same metric in
        ' metrics, metUDs and metCols.
        For Each m As (String, Integer, metFunc, Boolean) In metrics

            Dim l As New System.Windows.Forms.Label
            l.AutoSize = False
            ' A label and its NumericUpDown together take 90% of the panel width.
            l.Width = flowTargets.Width * 0.6
            l.Height = 45
            l.Font = New Font(FontFamily.GenericSansSerif, 12.5)
            l.Text = m.Item1
            l.TextAlign = ContentAlignment.MiddleLeft
            flowTargets.Controls.Add(l)

            Dim ud As New NumericUpDown
            ud.Width = flowTargets.Width * 0.3
            ' Every default target is at most 100, the default Maximum of a NumericUpDown, so this
            ' assignment stays in range.
            ud.Value = m.Item2
            ud.Font = New Font(FontFamily.GenericSansSerif, 15)
            flowTargets.Controls.Add(ud)
            metUDs.Add(ud)

            Dim colMet As New DataGridViewTextBoxColumn
            colMet.Name = getColumnName(m.Item1)
            If m.Item4 Then
                colMet.HeaderText = m.Item1
            Else
                colMet.HeaderText = m.Item1 & "*"
            End If
            dgvErrorMetrics.Columns.Add(colMet)
            metCols.Add(colMet)

        Next

    End Sub

#End Region

#End Region

End Class
