' Converts DotSpatial features, rings, extents and coordinates to and from plain shapes: X/Y
' double arrays, PointF arrays, geoPoint lists and map layers. The main routine, FStoPtIndex,
' flattens a polygon feature set into one array of FSptInfo vertices. Each ring's vertices are
' linked into a circular chain through prevID and nextID, after dropping repeated and closing
' vertices. ptIndexToPointFS then turns that array into a point feature set carrying the same
' links as attributes. Repeats are detected with geometry.sameCoordinate, and the same
' decimalPrecision also rounds the stored coordinates, so rounding and duplicate tests always
' agree.
Imports TalneTro.FS
Imports TalneTro.Spatial
Imports TalneTro.Feedback

Imports DotSpatial.Topology
Imports DotSpatial.Data
Imports DotSpatial.Controls
Imports DotSpatial.Symbology
Imports DotSpatial.Projections
Imports TalneTro.dsUtils.conversion
Imports TalneTro.dsUtils


Namespace dsUtils
Public Class conversion

    '2015-01-20
    Public Shared Function replaceFeatureCoords(ByRef FS As FeatureSet, ByVal FeatID As Integer, ByVal newCoords As List(Of Coordinate))
        ' The coordinate swap and both invalidations run while the feature list's events are
        ' suspended, until ResumeEvents.
        FS.Features.SuspendEvents()
        ' FeatID is a position in the Features list, not an attribute value.
        FS.Features(FeatID).Coordinates = newCoords
        ' The cached vertex array and envelope are invalidated so they are rebuilt from the new
        ' coordinates instead of the old ones.
        FS.InvalidateVertices()
        FS.InvalidateEnvelope()
        FS.Features.ResumeEvents()
    End Function

    '2014-06-11: Added decimalPrecision argument to eliminate round-off error
    'confusing the duplicated start/end vertex in a poly ring.
    Public Structure FSptInfo
        ''' <summary>
        ''' The vertex position, rounded when FStoPtIndex is given a decimalPrecision from 0 to 15.
        ''' </summary>
        Dim X As Double
        Dim Y As Double
        ''' <summary>
        ''' Row index of the source feature in the feature set.
        ''' </summary>
        Dim ShpID As Integer
        ''' <summary>
        ''' Ring counter within one feature, starting at 0 and running across all its polygons, with
        ''' shells and holes each taking a number.
        ''' </summary>
        Dim PartNum As Integer
        ''' <summary>
        ''' Equal to this entry's own index in the array FStoPtIndex returns.
        ''' </summary>
        Dim PtID As Integer
        ''' <summary>
        ''' Index of the following vertex in the same ring; the last vertex of a ring points back to
        ''' the first.
        ''' </summary>
        Dim nextID As Integer
        Dim prevID As Integer
    End Structure

    ''' <summary>
    ''' The first pass only totals NumPoints to size the array. Those counts include closing and
    ''' repeated vertices, so the size is an upper bound, and the array is trimmed at the end.
    ''' </summary>
    Public Shared Function FStoPtIndex(ByVal polyFS As FeatureSet, Optional ByVal P As ProgressTracker = Nothing, Optional ByVal decimalPrecision As Integer = -1) As FSptInfo()
        Dim nF As Integer = 0
        Dim nPt As Integer = 0

        For shpID = 0 To polyFS.NumRows - 1
            Dim feat As IFeature = polyFS.GetFeature(shpID)
            nPt += feat.NumPoints
        Next

        Dim FSinfo = New FSptInfo(nPt - 1) {}

        For shpID As Integer = 0 To polyFS.NumRows - 1
            Dim feat As IFeature = polyFS.GetFeature(shpID)
            Dim partNum As Integer = 0
            For geomID = 0 To feat.NumGeometries - 1
                ' Each geometry is taken as a Polygon. Its shell is read as ring 0 and its holes
                ' follow, so nHoles + 1 rings are read.
                Dim poly As Polygon = feat.GetBasicGeometryN(geomID)
                Dim nHoles As Integer = poly.NumHoles

                For ringIdx As Integer = 0 To nHoles
                    Dim ring As ILinearRing
                    Dim isShell As Boolean

                    If ringIdx = 0 Then
                        ring = poly.Shell
                        isShell = True
                    Else
                        ring = poly.Holes(ringIdx - 1)
                        isShell = False
                    End If


                    Dim ringIsClock As Boolean = ringIsClockwise(ring)
                    Dim reversed As Boolean

                    ' Shells are kept in the direction ringIsClockwise reports as True and holes
                    ' in the opposite direction; a ring that does not match is read backwards.
                    If ringIsClock = isShell Then
                        reversed = False
                    Else
                        reversed = True
                    End If

                    'If ring is reversed then read it backwards,
                    '   otherwise, read it forwards.
                    Dim rngStart As Integer
                    Dim rngInc As Integer
                    Dim rngEnd As Integer
                    If reversed Then
                        ' Read backwards, the loop runs from the last coordinate down to index 0
                        ' with step -1.
                        rngStart = ring.Coordinates.Count - 1
                        rngInc = -1
                        rngEnd = 0
                    Else
                        rngStart = 0
                        rngInc = 1
                        rngEnd = ring.Coordinates.Count - 1
                    End If

                    'Deal with duplicate start/end vertices of poly

                    'FIRST deal with round-off error that may occure when determining
                    'whether an up-coming vertex is a duplicate of a previous vertex.
                    If geometry.sameCoordinate(ring.Coordinates(rngStart), ring.Coordinates(rngEnd), decimalPrecision) Then
                        ' A closing vertex equal to the first is dropped by moving rngEnd one step
                        ' back toward rngStart. A closed 5-coordinate square read forwards ends at
                        ' 3 instead of 4; read backwards it runs from 4 down to 1.
                        rngEnd -= rngInc
                    End If

                    '...then count the duplicates.
                    Dim nDups As Integer = 0
                    ' Counts vertices equal to their successor, including the wrap from rngEnd
                    ' back to rngStart, to know how many entries this ring will emit before
                    ' writing them.
                    For coordID = rngStart To rngEnd Step rngInc
                        Dim nextCoordID As Integer

                        nextCoordID = coordID + rngInc
                        If coordID = rngEnd Then
                            nextCoordID = rngStart
                        End If

                        If geometry.sameCoordinate(ring.Coordinates(nextCoordID), ring.Coordinates(coordID), decimalPrecision) Then
                            nDups += 1
                        End If
                    Next

                    Dim startIdx As Integer = nF

                    ' endIdx is the array index of this ring's last emitted entry. For the square
                    ' above, with no repeats, Abs(3 - 0) or Abs(1 - 4) gives 3, so the ring fills
                    ' startIdx to startIdx + 3.
                    Dim endIdx As Integer = startIdx + Math.Abs(rngEnd - rngStart) - nDups

                    ' Second pass, using the same test as the counting loop. A vertex equal to its
                    ' successor is skipped, so from a run of repeats only the last is kept, which
                    ' keeps the entry count equal to the prediction.
                    For i = rngStart To rngEnd Step rngInc
                        Dim isDup As Boolean = False
                        Dim nextI As Integer = i + rngInc
                        If i = rngEnd Then
                            nextI = rngStart
                        End If

                        If geometry.sameCoordinate(ring.Coordinates(nextI), ring.Coordinates(i), decimalPrecision) Then
                            isDup = True
                        End If


                        If isDup = False Then

                            ' prevID and nextID first assume plain neighbours in the array; the
                            ' ring's two ends are rewired after the loop.
                            FSinfo(nF).PtID = nF
                            FSinfo(nF).prevID = nF - 1
                            FSinfo(nF).nextID = nF + 1

                            'to remove the round off error confusing the duplicated start/end vertex, round the vertex coordinates
                            If decimalPrecision > -1 And decimalPrecision <= 15 Then
                                FSinfo(nF).X = Math.Round(ring.Coordinates(i).X, decimalPrecision)
                                FSinfo(nF).Y = Math.Round(ring.Coordinates(i).Y, decimalPrecision)
                            Else
                                FSinfo(nF).X = ring.Coordinates(i).X
                                FSinfo(nF).Y = ring.Coordinates(i).Y
                            End If

                            ' ShpID is the row index of the feature, not a stored attribute.
                            FSinfo(nF).ShpID = shpID
                            FSinfo(nF).PartNum = partNum
                            nF += 1
                        End If
                    Next


                    ' Joins the ring's two ends so that following nextID or prevID from any vertex
                    ' cycles through this ring only.
                    FSinfo(startIdx).prevID = endIdx
                    FSinfo(endIdx).nextID = startIdx
                    ' partNum rises once per ring, so a polygon with two holes takes three part
                    ' numbers.
                    partNum += 1
                Next
            Next
        Next

        ' Trims the array to the vertices actually kept. When none were kept, nF - 1 is -1 and an
        ' empty array is returned.
        ReDim Preserve FSinfo(nF - 1)
        Return FSinfo
    End Function


    ''' <summary>
    ''' Builds one point feature for each index entry, in the same order, and copies every FSptInfo
    ''' field into a matching attribute column.
    ''' </summary>
    Public Shared Function ptIndexToPointFS(ByVal pts() As conversion.FSptInfo) As FeatureSet
        Dim ptFS As New FeatureSet(FeatureType.Point)
        ptFS.Name = "Indexed Points"
        Dim int1 As New Integer
        int1 = 1
        Dim dbl1 As New Double

        ' int1 and dbl1 are passed to addField with each column name; the returned indexes locate
        ' the columns in every data row.
        Dim idxPtID As Integer = addField(ptFS, "PtID", int1)
        Dim idxShpID As Integer = addField(ptFS, "ShpID", int1)
        Dim idxPartNum As Integer = addField(ptFS, "PartNum", int1)

        Dim idxPrevPt As Integer = addField(ptFS, "PrevPt", int1)
        Dim idxNextPt As Integer = addField(ptFS, "NextPt", int1)

        Dim idxX As Integer = addField(ptFS, "X", dbl1)
        Dim idxY As Integer = addField(ptFS, "Y", dbl1)

        For PT = 0 To pts.Length - 1
            Dim C As New Coordinate(pts(PT).X, pts(PT).Y)
            Dim Ft As New Feature(C)
            ptFS.AddFeature(Ft)

            ' Row PT is written for the feature just added, relying on data rows being appended in
            ' the same order as features.
            ptFS.DataTable.Rows(PT).Item(idxPtID) = pts(PT).PtID
            ptFS.DataTable.Rows(PT).Item(idxShpID) = pts(PT).ShpID
            ptFS.DataTable.Rows(PT).Item(idxPartNum) = pts(PT).PartNum
            ptFS.DataTable.Rows(PT).Item(idxPrevPt) = pts(PT).prevID
            ptFS.DataTable.Rows(PT).Item(idxNextPt) = pts(PT).nextID

            ptFS.DataTable.Rows(PT).Item(idxX) = pts(PT).X
            ptFS.DataTable.Rows(PT).Item(idxY) = pts(PT).Y

        Next

        Return ptFS
    End Function


    Public Shared Function extentToPoly(ByVal ext As Extent) As Feature
        ' VB bounds are upper bounds, so this holds 5 coordinates: four corners plus a repeat of
        ' the first to close the ring.
        Dim ftPts(4) As Coordinate
        ' The corners run up the left edge, across the top, and down the right edge, then back to
        ' the start.
        Dim ftPt0 As New Coordinate(ext.MinX, ext.MinY)
        Dim ftPt1 As New Coordinate(ext.MinX, ext.MaxY)
        Dim ftPt2 As New Coordinate(ext.MaxX, ext.MaxY)
        Dim ftPt3 As New Coordinate(ext.MaxX, ext.MinY)
        Dim ftPt4 As New Coordinate(ext.MinX, ext.MinY)

        ftPts(0) = ftPt0
        ftPts(1) = ftPt1
        ftPts(2) = ftPt2
        ftPts(3) = ftPt3
        ftPts(4) = ftPt4

        Return New Feature(FeatureType.Polygon, ftPts)
    End Function


    Public Shared Sub featureToXYArrays(ByVal feat As Feature, ByRef X() As Double, ByRef Y() As Double)
        Dim C() As Coordinate = feat.Coordinates.ToArray()
        ' ReDim without Preserve replaces whatever arrays the caller passed, sizing both to the
        ' feature's coordinate count.
        ReDim X(UBound(C))
        ReDim Y(UBound(C))
        For Pt = 0 To UBound(C)
            X(Pt) = C(Pt).X
            Y(Pt) = C(Pt).Y
        Next

    End Sub

    ''' <summary>
    ''' PointF holds Single values, so coordinates lose precision when narrowed: 1234567.89 becomes
    ''' 1234567.875.
    ''' </summary>
    Public Shared Function getPointF(ByVal C As Coordinate) As PointF
        Return New PointF(C.X, C.Y)
    End Function
    Public Shared Function pointFArray(ByVal coordinateList As IEnumerable(Of Coordinate)) As PointF()
        ' A Nothing input gives Nothing rather than an empty array.
        If coordinateList Is Nothing Then Return Nothing

        Dim PF(coordinateList.Count - 1) As PointF

        For P = 0 To coordinateList.Count - 1
            PF(P) = New PointF(coordinateList(P).X, coordinateList(P).Y)
        Next

        Return PF
    End Function
    Public Shared Function pointFArray(ByVal X As IEnumerable(Of Double), ByVal Y As IEnumerable(Of Double)) As PointF()
        ' X sets the number of points, so Y must hold at least as many values; any extra Y values
        ' are ignored.
        Dim PF(X.Count - 1) As PointF

        For P = 0 To X.Count - 1
            PF(P) = New PointF(X(P), Y(P))
        Next

        Return PF
    End Function

    Public Shared Function geoList(ByVal coordinateList As IEnumerable(Of Coordinate)) As List(Of geoPoint)
        Dim GL As New List(Of geoPoint)

        For Each C As Coordinate In coordinateList
            ' Points are converted through BKGeom.geo in enumeration order, so the output order
            ' matches the input.
            GL.Add(BKGeom.geo(C))
        Next
        Return GL
    End Function

    Public Shared Function geoList(ByVal pointFList As IEnumerable(Of PointF)) As List(Of geoPoint)
        Dim GL As New List(Of geoPoint)

        For Each PF As PointF In pointFList
            GL.Add(BKGeom.geo(PF))
        Next
        Return GL
    End Function

    Public Shared Function coordList(ByVal geos As IEnumerable(Of geoPoint)) As List(Of Coordinate)
        Dim CL As New List(Of Coordinate)
        For Each GP As geoPoint In geos
            CL.Add(New Coordinate(GP.X, GP.Y))
        Next
        Return CL
    End Function

    Public Shared Function coordList(ByVal points As IEnumerable(Of PointF)) As List(Of Coordinate)
        Dim CL As New List(Of Coordinate)
        For Each PF As PointF In points
            ' Single values widen to Double exactly, but any precision lost earlier in a PointF is
            ' not recovered.
            CL.Add(New Coordinate(PF.X, PF.Y))
        Next
        Return CL
    End Function

    Public Shared Function xArray(ByVal C() As Coordinate) As Double()
        Dim X(C.Count - 1) As Double
        For P = 0 To C.Count - 1
            X(P) = C(P).X
        Next
        Return X
    End Function
    Public Shared Function yArray(ByVal C() As Coordinate) As Double()
        Dim Y(C.Count - 1) As Double
        For P = 0 To C.Count - 1
            Y(P) = C(P).Y
        Next
        Return Y
    End Function

    Public Shared Function createFeatureLayer(ByVal FS As FeatureSet) As IMapFeatureLayer
        ' Only Point, Line and Polygon feature sets get a layer; any other feature type returns
        ' Nothing, so callers must check the result.
        Select Case FS.FeatureType
            Case FeatureType.Point
                Return New DotSpatial.Controls.MapPointLayer(FS)
            Case FeatureType.Line
                Return New MapLineLayer(FS)
            Case FeatureType.Polygon
                Return New MapPolygonLayer(FS)
            Case Else
                Return Nothing
        End Select
    End Function

    Public Shared Sub ringToXYarrays(ByVal Ring As ILinearRing, ByRef X() As Double, ByRef Y() As Double)
        ' Like featureToXYArrays, this replaces the caller's arrays. A closed ring keeps its
        ' repeated closing coordinate as the last element.
        ReDim X(Ring.Coordinates.Count - 1)
        ReDim Y(Ring.Coordinates.Count - 1)
        For C = 0 To Ring.Coordinates.Count - 1
            X(C) = Ring.Coordinates(C).X
            Y(C) = Ring.Coordinates(C).Y
        Next
    End Sub


End Class
End Namespace
