Imports System.Text.RegularExpressions
Imports TalneTro
Imports TalneTro.dsUtils
Imports TalneTro.Spatial
Imports DotSpatial.Data
Imports DotSpatial.Topology
Imports topology
Imports DotSpatial.Controls
Imports System.Math
Imports DotSpatial.Projections
Imports DotSpatial.Symbology


Partial Public Class frmSimplification
    Inherits System.Windows.Forms.Form

    Private Sub showErrorMetrics(Optional forceCalculation As Boolean = False)
        progTrack.initializeTask("Calculating error metrics...")
        Dim sel = smplEdgeLayer.Selection
        If sel Is Nothing Then
            lblStatus.Text = "nothing selected"
        ElseIf sel.Count = 0 Then
            lblStatus.Text = "nothing selected"
        Else
            If sel.Count = 1 Then
                lblStatus.Text = "1 feature selected"
            Else
                lblStatus.Text = sel.Count.ToString & " features selected"
            End If

            Dim featList = sel.ToFeatureList
            Dim totalNumVertices As Integer = 0
            For Each feat In featList
                totalNumVertices += feat.Coordinates.Count
            Next

            dgvErrorMetrics.RowCount = featList.Count
            For fx = 0 To featList.Count - 1
                Dim fid = featList(fx).Fid
                Dim origFeat = origEdgeLayer.DataSet.GetFeature(fid)
                Dim simpFeat = featList(fx)
                Dim angles = angleList(simpFeat)
                ' One distance per vertex of the simplified feature, in vertex order: how far each
                ' vertex lies from the nearest constrained edge of the original feature's TIN.
                Dim origFeatHausdorff = directedModifiedHausdorff(simpFeat, origFeatTINs(fid))
                Dim simpFeatHausdorff As List(Of Double)

                ' Building a TIN for the current geometry is the costly step. Above the vertex
                ' limit, and without a forced calculation, the simplified-to-original distances
                ' are reused in place of the original-to-simplified ones.
                If forceCalculation Or totalNumVertices < expensiveCalcVertexLimit Then
                    Dim currentTIN = getFeatureTIN(simpFeat)
                    simpFeatHausdorff = directedModifiedHausdorff(origFeat, currentTIN)
                Else
                    simpFeatHausdorff = origFeatHausdorff
                End If

                ' Metric functions receive this list, so the order angles, then
                ' original-to-simplified distances, then simplified-to-original distances must
                ' stay fixed.
                Dim allMetricData As New List(Of List(Of Double))
                allMetricData.Add(angles)
                allMetricData.Add(simpFeatHausdorff)
                allMetricData.Add(origFeatHausdorff)

                dgvErrorMetrics.Rows(fx).Cells("colFID").Value = fid.ToString
                dgvErrorMetrics.Rows(fx).Cells("colState").Value = simpState(fid).ToString

                '   Now add metrics
                For Each metric In metrics
                    ' Item4 marks a metric that is always computed. Other metrics show "-" until
                    ' the selection is small enough or the calculation is forced.
                    If metric.Item4 Or totalNumVertices < expensiveCalcVertexLimit Or forceCalculation Then
                        ' The cell name comes from getColumnName, so it must match the grid's
                        ' designer column names.
                        dgvErrorMetrics.Rows(fx).Cells(getColumnName(metric.Item1)).Value = metric.Item3(origFeat, simpFeat, allMetricData).ToString("F2")
                    Else
                        dgvErrorMetrics.Rows(fx).Cells(getColumnName(metric.Item1)).Value = "-"
                    End If
                Next

            Next
        End If

        ' The grid height fits the header and all rows plus a 5 pixel margin, but is capped at a
        ' third of the map panel's height.
        Dim textHeight As Integer = dgvErrorMetrics.ColumnHeadersHeight + 5
        For rx = 0 To dgvErrorMetrics.RowCount - 1
            textHeight += dgvErrorMetrics.Rows(rx).Height

        Next

        Dim panelHeight As Integer = panelMap.Height / 3
        If textHeight > panelHeight Then
            textHeight = panelHeight
        End If

        dgvErrorMetrics.Height = textHeight
        panelErrorMetrics.Height = textHeight + lblErrorMetrics.Height

        progTrack.finishTask("Calculating error metrics...")
    End Sub

    Private Function directedModifiedHausdorff(feat1 As DotSpatial.Data.Feature, feat2TIN As cConstrainedTIN) As List(Of Double)
        Dim ans As New List(Of Double)

        For px = 0 To feat1.Coordinates.Count - 1
            Dim p = geo(feat1.Coordinates(px))

            ' The -1 argument is passed through unchanged. Only the distance (Item2) of the
            ' nearest-edge result is kept.
            Dim closestPoint = cTINUtils.nearestConstrainedEdge(p, feat2TIN, -1)
            ans.Add(closestPoint.Item2)
        Next


        Return ans
    End Function

    ''' <summary>
    ''' Sums the lengths of consecutive segments, so a feature with fewer than two coordinates gives
    ''' 0.
    ''' </summary>
    Private Function featureLength(feat As DotSpatial.Data.Feature) As Double
        Dim ans As Double = 0.0
        For px = 0 To feat.Coordinates.Count - 2
            ans += TalneTro.Spatial.BKGeom.distance(TalneTro.Spatial.BKGeom.geo(feat.Coordinates(px)), TalneTro.Spatial.BKGeom.geo(feat.Coordinates(px + 1)))
        Next
        Return ans
    End Function

    ''' <summary>
    ''' Gives one value per interior vertex, so n coordinates yield n - 2 angles and the endpoints
    ''' get none.
    ''' </summary>
    Private Function angleList(feat As DotSpatial.Data.Feature) As List(Of Double)
        Dim ans As New List(Of Double)
        For px = 1 To feat.Coordinates.Count - 2
            Dim prevPoint = feat.Coordinates(px - 1)
            Dim currentPoint = feat.Coordinates(px)
            Dim nextPoint = feat.Coordinates(px + 1)
            ' Subtracting from 180 turns the angle at the vertex into a turning angle. A vertex
            ' angle of 150 gives 30, and a straight run gives 0.
            Dim turningAngle = 180 - TalneTro.Spatial.BKGeom.angle(geo(currentPoint), geo(prevPoint), geo(nextPoint), True, True)
            ans.Add(turningAngle)
        Next
        Return ans
    End Function

    Private Sub btnForceErrorCalc_Click(sender As Object, e As EventArgs) Handles btnForceErrorCalc.Click
        showErrorMetrics(True)
    End Sub

    Private Function getColumnName(metricName As String) As String
        '   Prepends "col" and removes invalid characters
        Dim nm As String = Regex.Replace(metricName, "[^A-Za-z0-9\-/]", "")
        Return "col" & nm
    End Function

    Private Sub mapMain_SelectionChanged(sender As Object, e As EventArgs) Handles mapMain.SelectionChanged
        If smplEdgeLayer Is Nothing Then Return
        showErrorMetrics()
        calcTrackbarTolerances()
        manageSliderEnabled()
    End Sub

    Private Sub mapMain_MouseDown(sender As Object, e As MouseEventArgs) Handles mapMain.MouseDown
        '   Deselect all if click on the background (Not shift-click or control-Click)
        If Not (mapMain.FunctionMode = FunctionMode.Select) Then Return
        If smplEdgeLayer Is Nothing Then Return
        If (ModifierKeys And (Keys.Shift Or Keys.Control)) <> Keys.None Then Return

        smplEdgeLayer.Selection.Clear()

    End Sub

    Private Sub manageSliderEnabled()
        '   The simplification slider should not be enabled if features can't be fully simplified or if they're already fully simplified
        If smplEdgeLayer Is Nothing Then
            panelSimplificationControls.Enabled = False
            Return
        End If

        Dim sel = smplEdgeLayer.Selection
        If sel Is Nothing Then
            panelSimplificationControls.Enabled = False
            Return
        End If

        If sel.Count = 0 Then
            panelSimplificationControls.Enabled = False
            Return
        End If

        Dim featList = sel.ToFeatureList

        ' A single feature can still be moved by the slider after it has been collapsed. Any state
        ' above segments_collapsed disables the controls.
        If featList.Count = 1 Then
            If simpState(featList(0).Fid) > eSimpState.segments_collapsed Then
                panelSimplificationControls.Enabled = False
            Else
                panelSimplificationControls.Enabled = True
            End If

            Return
        End If


        ' With several features, the controls are enabled only when every selected feature is
        ' still in its original state. This comparison relies on the order of the eSimpState
        ' values.
        Dim canSimplify As Boolean = True
        For Each feat In featList
            Dim featFID = feat.Fid
            If simpState(featFID) > eSimpState.original Then canSimplify = False
        Next

        panelSimplificationControls.Enabled = canSimplify
    End Sub

    Private Sub calcTrackbarTolerances()


        Dim nSelected = numSelected()

        '   Zero selected:  Hide the slider
        If nSelected <= 0 Then
            trackTolerance.Enabled = False
            Return
        End If

        '   One feature is selected
        '   Set the slider limits to match the original and minimal vertex counts
        If nSelected = 1 Then
            trackTolerance.Enabled = True
            Dim sel = smplEdgeLayer.Selection
            If sel.ToFeatureList.Count > 0 Then
                Dim selFeat = sel.ToFeatureList(0)
                Dim origFeat = origEdgeLayer.DataSet.GetFeature(selFeat.Fid)
                trackTolerance.Maximum = origFeat.Coordinates.Count

                If origFeat.Coordinates.Count > 3 Then
                    trackTolerance.Minimum = 3
                Else
                    trackTolerance.Minimum = origFeat.Coordinates.Count
                End If

                '   Build the tolerance list for the location tool
                '   We want the tolerance list to be the interal error values (from ST).  The default tolerance is in units of area.
                '   ST error values need to be inflated by the ratio of area to admin area
                Dim fid = sel.ToFeatureList(0).Fid 'should be only 1
                Dim inflator = edgeInflation(fid)
                ' NaN node values are dropped. The SortedSet removes duplicates and keeps the
                ' tolerances ascending, which indexOfHighestBelow requires.
                Dim ss As New SortedSet(Of Double)
                For Each treeNode In ST(fid)
                    If Not Double.IsNaN(treeNode.d) Then
                        ' Tree values are scaled up by the edge's area inflation here, and
                        ' simplifyFromScrollbar divides by the same factor before it queries the
                        ' tree.
                        ss.Add(treeNode.d * inflator)
                    End If

                Next

                sortedToleranceVals = ss.ToList


                '   Set the tolerance slider location
                handlingScroll = True
                Dim selFeatNV = selFeat.Coordinates.Count
                ' A TrackBar throws if Value is set outside Minimum..Maximum, so an out-of-range
                ' count leaves the position unchanged.
                If selFeatNV >= trackTolerance.Minimum And selFeatNV <= trackTolerance.Maximum Then trackTolerance.Value = selFeatNV
                handlingScroll = False


            End If

            Return
        End If

        ' With several features, the slider indexes into sortedToleranceVals, which merges the
        ' scaled tree values of all of them.
        If nSelected > 1 Then
            '   Multiple features selected
            '   Set the slider range to the number of tolerance values and its position to the number of vertices minus 3 x number of features
            '   (first and last points cannot be removed: 3 points minimum)
            Dim sel = smplEdgeLayer.Selection
            Dim sortedValSet As New SortedSet(Of Double)

            trackTolerance.Enabled = True
            Dim selFeats = sel.ToFeatureList
            If selFeats.Count > 0 Then

                '   Find the maximum ST node value over all selected features
                Dim firstFid = selFeats(0).Fid
                Dim firstTolerance As Double = ST(firstFid).Last.d

                Dim totalNumVertices As Integer = 0

                For Each selFeat In selFeats
                    totalNumVertices += selFeat.Coordinates.Count

                    Dim f = selFeat.Fid
                    Dim inflator = edgeInflation(selFeat.Fid)

                    For Each treeNode In ST(f)
                        If Not Double.IsNaN(treeNode.d) Then
                            sortedValSet.Add(treeNode.d * inflator)
                        End If
                    Next

                Next

                sortedToleranceVals = sortedValSet.ToList
                maxTolerance = sortedToleranceVals(sortedToleranceVals.Count - 1)
                trackTolerance.Maximum = sortedToleranceVals.Count - 1
                trackTolerance.Minimum = 0

                handlingScroll = True
                ' The start position is the number of removable vertices. For example, features
                ' with 10 and 8 vertices give 18 - 6 = 12, clamped to the slider range.
                Dim newVal = totalNumVertices - (3 * selFeats.Count)
                If newVal > trackTolerance.Maximum Then newVal = trackTolerance.Maximum
                If newVal < trackTolerance.Minimum Then newVal = trackTolerance.Minimum
                trackTolerance.Value = newVal
                handlingScroll = False

            End If

            Return
        End If


    End Sub

    ''' <summary>
    ''' Binary search over ascending values. sortedVals(pL) is the highest value seen so far that is
    ''' not above the target. For {1,3,5,7} and 4 it returns 1; below every value it returns 0.
    ''' </summary>
    Private Function indexOfHighestBelow(value As Double, sortedVals As IEnumerable(Of Double)) As Integer

        Dim pL As Integer = 0
        Dim pR As Integer = sortedVals.Count - 1
        While (pR - pL > 1)
            Dim pM = (pR + pL) \ 2
            If sortedVals(pM) <= value Then
                pL = pM
            Else
                pR = pM
            End If
        End While
        ' The search never reads the last value, so it is taken here when it is not above the target.
        If pR > pL AndAlso sortedVals(pR) <= value Then pL = pR

        Return pL
    End Function

    Private Sub handleScroll()

        '   Ignore the scroll event if we are configureing the tolerance slider
        If handlingScroll Then Return

        ' Set for the whole handler so that value changes made while simplifying do not re-enter
        ' it.
        handlingScroll = True

        If numSelected() = 1 Then

            '   For a CHANGE IN SELECTION the numeric entry box set to the number of vertices for the selected feature.
            '   For a CHANGE IN SLIDER POSITION the numeric entry is set by solving for Q from the threshold.
            textTolerance.Text = Str(trackTolerance.Value)
            textTolerance.Text = Str(currentTolerance)

        Else
            ' Reading currentTolerance needs a non-empty tolerance list.
            If sortedToleranceVals.Count > 0 Then
                textTolerance.Text = Str(currentTolerance)
            End If
        End If

        If checkAutoSimplify.Checked Then
            simplifyFromScrollbar()
        End If

        If mouseMode = eMouseMode.expand Or mouseMode = eMouseMode.tuticPoint Then showVertices()


        handlingScroll = False

    End Sub

    Private Sub trackTolerance_Scroll(sender As Object, e As EventArgs) Handles trackTolerance.Scroll
        '   Scroll event is called when the program itself sets the value
        '   handleScroll catches a scroll update triggered by the program itself.  We do not want THESE events to cause the tolerance text to be updated.

        '   This command is always called when the slider moves
        handleScroll()



    End Sub


    Private Sub cmbAreaField_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbAreaField.SelectedIndexChanged
        progTrack.initializeTask("Recalculating...")
        ' Inflation ratios must be recalculated before the slider tolerances, because those are
        ' multiplied by edgeInflation.
        calcAreaInflationRatios()
        calcTrackbarTolerances()
        progTrack.finishTask("")

        smplEdgeLayer.ClearSelection()

    End Sub

    ''' <summary>
    ''' An index of -1 means no polygon on that side, which contributes 0. An edge with no polygon
    ''' on either side therefore returns 0.0.
    ''' </summary>
    Private Function edgeInflation(edgeID As Integer) As Double
        '   When a feature has a RPoly/LPoly which is a simplified area polygon, then the error threshold (d) corresponding to the edge is
        '   multiplied by the max or min (depending on context) inflation value.

        '   Is there a polygon feature set with inflation values?
        If origPolyFS Is Nothing Then Return 1.0

        '   Get area inflation values for the polys on each side of the line
        Dim LPoly As Integer = polyDCEL.LPoly(edgeID)
        Dim RPoly As Integer = polyDCEL.RPoly(edgeID)

        Dim LPolyAreaInflation As Double = 0.0
        Dim RPolyAreaInflation As Double = 0.0

        ' areaInflationList is indexed by position in origPolyFS.Features, so LPoly and RPoly must
        ' use the same ordering.
        If LPoly > -1 Then LPolyAreaInflation = areaInflationList(LPoly)
        If RPoly > -1 Then RPolyAreaInflation = areaInflationList(RPoly)

        '   The LARGEST inflation value is used, since we want the tolerance to be tested against the threshold of the feature meant to be preserved: the LARGEST poly
        Return Max(LPolyAreaInflation, RPolyAreaInflation)
    End Function

    ''' <summary>
    ''' Each ratio is recorded area divided by computed area. For example, recorded 200 with actual
    ''' 100 gives 2.0. Choosing nullAreaFieldText gives 1.0 for every polygon.
    ''' </summary>
    Private Sub calcAreaInflationRatios()
        '   Calculates the fractional difference between actual polygon area and recorded admin area.

        If origPolyFS Is Nothing Then Return

        Dim areaFName As String = cmbAreaField.SelectedItem

        areaInflationList = New List(Of Double)

        For Each poly As Feature In origPolyFS.Features

            If areaFName = nullAreaFieldText Then
                areaInflationList.Add(1.0)
            Else
                Dim pArea = poly.Area
                Dim paArea = CDbl(poly.DataRow(areaFName))
                ' Double division, so a zero computed area produces Infinity or NaN rather than an
                ' exception.
                areaInflationList.Add(paArea / pArea)
            End If

        Next

    End Sub

    Private Sub btnRestore_Click(sender As Object, e As EventArgs) Handles btnRestore.Click
        '   Restore button has been clicked
        If smplEdgeLayer.Selection() Is Nothing Then Return

        '   Gather selected feature and tolerance value.
        Dim tgtFeats As List(Of IFeature) = Nothing
        Dim tolerance As Double
        Dim numVerts As Integer

        getSelectionInfo(tgtFeats, tolerance, numVerts)

        '   Restore the selected features to their prior state
        For Each feat In tgtFeats
            Dim fid = feat.Fid
            ' Only the state changes here; nodeIDList and the map coordinates are left as they
            ' are.
            simpState(fid) = eSimpState.segments_collapsed
        Next

        manageSliderEnabled()

        Return
    End Sub


    Private Sub autoSimplify(Optional minLinePts As Integer = 3, Optional minPolyPts As Integer = 5)
        '   Simplifies many or all features to the point that they cannot be simplified further (i.e. min number of points attained)
        If isSimplifying Then Return

        isSimplifying = True
        progTrack.initializeTask("simplifying features...")

        If Not smplEdgeLayer.Selection() Is Nothing Then
            '   Simplifying SELECTED features or slider features
            Dim tgtFeats As List(Of IFeature) = Nothing
            Dim tolerance As Double
            Dim numVerts As Integer

            getSelectionInfo(tgtFeats, tolerance, numVerts)

            '   Update node ID list
            '   If node can be fully collapsed, then nodeCount = tolerance
            Dim prevNV As Integer = 0
            Dim newNV = 0


            '   Simplify SELECTED features only
            For Each feat In tgtFeats
                Dim fid = feat.Fid
                Dim origFeat = origEdgeLayer.DataSet.GetFeature(fid)

                Dim isPolyEdge As Boolean

                Dim firstPt = origFeat.Coordinates(0)
                Dim lastPt = origFeat.Coordinates(origFeat.NumPoints - 1)
                ' A feature whose first and last coordinates coincide is treated as a closed
                ' polygon edge and keeps more vertices (minPolyPts).
                If firstPt.X = lastPt.X And firstPt.Y = lastPt.Y Then isPolyEdge = True Else isPolyEdge = False

                Dim minPts As Integer
                If isPolyEdge Then minPts = minPolyPts Else minPts = minLinePts

                '   Set nodecount using min number of vertices
                Dim stForFeat = ST(fid)
                ' A tolerance of -1 is passed, so the vertex count minPts is what limits the
                ' simplification.
                nodeIDList(fid) = simplifiedLineNodeIDs(stForFeat, -1, minPts)

                prevNV += feat.Coordinates.Count
                newNV += origEdgeLayer.DataSet.GetFeature(fid).Coordinates.Count
                simpState(fid) = eSimpState.segments_collapsed


            Next

            '   Write simplified feature to the map
            applySimplificationToMap()

            showErrorMetrics(False)
        End If


        progTrack.finishTask("")
        isSimplifying = False
    End Sub

    Private Sub autoCentralizeVertices(pwr As Double)
        '   Transforms all internal polygon vertices to centroid weighted by angle

        progTrack.initializeTask("centralizing vertices...")
        Dim edgeFS As FeatureSet = smplEdgeLayer.DataSet
        progTrack.setTotal(edgeFS.NumRows - 2)
        For fx = 0 To edgeFS.NumRows - 1


            Dim edge As Feature = edgeFS.GetFeature(fx)

            '   Only change the second to the second to last vertices
            For px = 1 To edge.Coordinates.Count - 2
                ' Coordinates are moved in place, so p0 is the already-moved previous vertex. Each
                ' new position depends on the vertices processed before it in this loop.
                Dim p0 = geo(edge.Coordinates(px - 1))
                Dim p1 = geo(edge.Coordinates(px))
                Dim p2 = geo(edge.Coordinates(px + 1))
                Dim p1New = scGeomUtils.angleWeightedTLPoint(p0, p1, p2, pwr)
                edge.Coordinates(px).X = p1New.X
                edge.Coordinates(px).Y = p1New.Y


                ' State is indexed by row number here and is set only for features that have
                ' interior vertices.
                simpState(fx) = eSimpState.vertices_adjusted

            Next

            edge.UpdateEnvelope()
            progTrack.setCompleted(fx)
        Next

        ' The point index and the cached vertices and envelope are rebuilt after the edit because
        ' the coordinates have moved.
        buildPtIndex()

        edgeFS.InvalidateVertices()
        edgeFS.InvalidateEnvelope()

        showVertices()

        progTrack.finishTask("centralizing vertices...")

    End Sub

    Private Sub calcSimplificationTrees(Optional featList As List(Of DotSpatial.Data.IFeature) = Nothing)
        '   If featList IS NOTHING then construct simplification tree for each feature in the origFS
        '   If featList is not nothing, then REcalculate simplification trees (not recalc due to a change in the algorithm used) for those features

        progTrack.initializeTask("Calculating simplification tables...")
        ' Only a full rebuild resizes ST and simpState. Passing a list keeps both arrays and
        ' resets only the listed features to original.
        If featList Is Nothing Then
            featList = New List(Of IFeature)
            For Each origFeat In origEdgeLayer.DataSet.Features
                featList.Add(origFeat)
            Next
            ReDim ST(featList.Count - 1)    'LIST of nodes to collapse for each feature
            ReDim simpState(ST.Length - 1)
        End If

        Dim nTasks = featList.Count
        progTrack.setTotal(nTasks)

        For Each edge In featList
            Dim fid = edge.Fid
            Dim sl = dsUtils.conversion.geoList(origEdgeLayer.DataSet.GetFeature(fid).Coordinates)
            ' ST and simpState are indexed by Fid, so Fids must run from 0 to count - 1.
            ST(fid) = SimplificationTree(sl, Nothing, currentDisplacementFunction)
            simpState(fid) = eSimpState.original
            progTrack.setCompleted(fid + 1)
        Next
        progTrack.finishTask("Calculatng simplification tables")

    End Sub

    Private Sub initializeNodeIDLists()
        '   Make a LIST of nodes that are NOT collapsed for each feature
        '   Initially, node count includes every point.  Node count 1 point (i.e. index 0) if this point collapsed during simplification.
        If origEdgeLayer Is Nothing Then Return

        Dim fs As FeatureSet = origEdgeLayer.FeatureSet

        ReDim nodeIDList(fs.NumRows - 1)
        For fx = 0 To fs.NumRows - 1
            Dim feat = fs.GetFeature(fx)

            ' Each feature starts with every vertex index listed, matching its vertex count.
            nodeIDList(fx) = TalneTro.Data.Sorting.sequenceVector(feat.Coordinates.Count).ToList
        Next

    End Sub

    Private Sub applySimplificationToMap(Optional applyToSelectionOnly As Boolean = True)
        '   Calculates a simplified coordinate array for each feature and applies this to the actual feature in the map
        progTrack.initializeTask("updating feature coordinates...")
        Dim mapFS As FeatureSet = smplEdgeLayer.DataSet

        mapMain.SuspendLayout()

        ' Events are suspended so the map does not redraw once per feature. They resume in reverse
        ' order after the invalidation.
        mapMain.Layers.SuspendEvents()
        mapFS.Features.SuspendEvents()
        Dim afList As List(Of IFeature)
        If applyToSelectionOnly Then
            afList = smplEdgeLayer.Selection.ToFeatureList
        Else
            afList = New List(Of IFeature)
            For fx = 0 To smplEdgeLayer.DataSet.NumRows - 1
                afList.Add(smplEdgeLayer.DataSet.GetFeature(fx))
            Next
        End If


        Dim prevNV As Integer = 0
        Dim newNV = 0
        For Each mapFeat In afList
            Dim fid = mapFeat.Fid
            Dim origFeat = CType(origEdgeLayer.DataSet.GetFeature(fid), Feature)


            Dim newCaList = SimplifiedLine(ST(fid), nodeIDList(fid))
            ' A simplified result with one point or none is not written, and the feature keeps its
            ' current geometry.
            If newCaList.Count > 1 Then
                mapFeat.Coordinates = dsUtils.conversion.coordList(newCaList)
                mapFeat.UpdateEnvelope()
            End If

            prevNV += origFeat.Coordinates.Count
            newNV += mapFeat.Coordinates.Count
        Next

        mapFS.InvalidateVertices()
        mapFS.InvalidateEnvelope()

        mapFS.Features.ResumeEvents()
        mapMain.Layers.ResumeEvents()
        mapMain.ResumeLayout()

        progTrack.finishTask("")
    End Sub

    Private Sub simplifyFromScrollbar()
        '   Simplifies ONLY selected features up to the amount specified but the slider

        If isSimplifying Then Return

        isSimplifying = True

        progTrack.initializeTask("simplifying features...")


        If Not smplEdgeLayer.Selection() Is Nothing Then

            Dim tgtFeats As List(Of IFeature) = Nothing
            Dim tolerance As Double
            Dim numVerts As Integer

            getSelectionInfo(tgtFeats, tolerance, numVerts)

            Dim prevNV As Integer = 0


            For Each feat In tgtFeats
                Dim fid = feat.Fid
                Dim origFeat = CType(origEdgeLayer.DataSet.GetFeature(fid), Feature)

                Dim stForFeat = ST(fid)
                ' This undoes the scaling applied when the tolerance list was built. With
                ' inflation 2, a slider tolerance of 10 is tested against the tree as 5.
                Dim adjTolerance = tolerance / edgeInflation(fid)
                nodeIDList(fid) = simplifiedLineNodeIDs(stForFeat, adjTolerance, numVerts)

                prevNV += feat.Coordinates.Count
                simpState(fid) = eSimpState.segments_collapsed

            Next

            '   Write simplified feature to the map
            applySimplificationToMap()

            showErrorMetrics(False)
        End If

        progTrack.finishTask("")

        isSimplifying = False
    End Sub

    Private Sub btnSimplify_Click(sender As Object, e As EventArgs) Handles btnSimplify.Click

        simplifyFromScrollbar()

        Return
    End Sub

    Private Sub checkAutoSimplify_CheckedChanged(sender As Object, e As EventArgs) Handles checkAutoSimplify.CheckedChanged
        If checkAutoSimplify.Checked Then
            btnSimplify.Enabled = False
        Else
            btnSimplify.Enabled = True
        End If
    End Sub


    Private Sub cmbMethod_SelectedValueChanged(sender As Object, e As EventArgs) Handles cmbMethod.SelectedValueChanged
        If numSelected() > 0 Then
            Dim sel = smplEdgeLayer.Selection
            ' Rebuilding the trees resets the selected features to original; only a single
            ' selection is re-simplified straight away.
            calcSimplificationTrees(sel.ToFeatureList)
            If numSelected() = 1 Then simplifyFromScrollbar()
        End If

    End Sub

    Public Sub showSegments()
        '   Whenever a feature is selected, displayed the collapsile segments

        If smplEdgeLayer Is Nothing Then Return

        collapsibleSegGraphics.Clear()


        Dim selFeats As List(Of IFeature) = Nothing
        Dim tolerance As Double
        Dim numVerts As Integer

        getSelectionInfo(selFeats, tolerance, numVerts)


        For Each feat In selFeats
            Dim fid = feat.Fid
            Dim segGraphics = getCollapsibleSegGraphics(fid)
            collapsibleSegGraphics.AddRange(segGraphics)
        Next

        buildPtIndex()
        mapMain.Invalidate()

    End Sub

    Private Sub showVertices()

        If smplEdgeLayer Is Nothing Then Return

        expandableNodeGraphics.Clear()

        Dim selFeats As List(Of IFeature) = Nothing
        Dim tolerance As Double
        Dim numVerts As Integer

        getSelectionInfo(selFeats, tolerance, numVerts)

        For Each feat In selFeats
            Dim fid = feat.Fid
            Dim vertGraphics = getExpandableNodeGraphics(fid, tolerance, numVerts)
            expandableNodeGraphics.AddRange(vertGraphics)
        Next

        buildPtIndex()
        mapMain.Invalidate()

    End Sub

    Private Sub hideVertices()
        expandableNodeGraphics.Clear()
        mapMain.Invalidate()
    End Sub

    Private Sub hideSegments()
        collapsibleSegGraphics.Clear()
        mapMain.Invalidate()
    End Sub

    Private Sub buildPtIndex()

        Dim tgtFeatures As List(Of IFeature) = Nothing
        Dim tolerance As Double
        Dim numVerts As Integer

        getSelectionInfo(tgtFeatures, tolerance, numVerts)

        ptIndex = New SpatialIndexing.twoDTree
        Dim fidList As New List(Of Integer)
        Dim ptxList As New List(Of Integer)
        Dim ptList As New List(Of geoPoint)

        For Each feat In tgtFeatures
            Dim fid = feat.Fid
            For px = 0 To feat.NumPoints - 1
                fidList.Add(fid)
                ptxList.Add(px)
                ptList.Add(geo(feat.Coordinates(px)))
            Next
        Next

        ' Points go in in random order so the 2D tree is not built from coordinate-ordered runs.
        ' ix is the index into the parallel lists above.
        Dim insertOrder = TalneTro.Data.Sorting.randomOrder(fidList.Count)
        For Each ix In insertOrder
            ptIndex.addPoint(ptList(ix).X, ptList(ix).Y, ix, fidList(ix), ptxList(ix), True, True)
        Next

    End Sub

End Class
