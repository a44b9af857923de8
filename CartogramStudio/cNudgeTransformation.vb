' Builds a pair of matching triangular networks that nudge space from a From point to a To point
' picked with the mouse, and supplies the overlay drawing for the tool. Mouse input fixes From on
' the first mouse-up and To on the second, and mouse-leave clears both. getTIN_nodes places nodes
' on a chord through From and on two arcs joining the chord ends. getTIN_edgeFS joins those nodes
' into a fixed set of edge lines, and fillInDCELtable then writes each edge's face, node and
' neighbour IDs using the nodeID, edgeID and polyID numbering. SourceTIN and DestinationTIN differ
' only in the chord nodes, which the target shifts toward To, and text comparison mode makes
' string tests such as the mover type case-insensitive.
Option Compare Text

Imports TalneTro.Spatial
Imports DotSpatial.Controls
Imports DotSpatial.Data
Imports DotSpatial.Topology
Imports topology
Imports topology.DoublyConnectedEdgeList
Imports System.Drawing.Drawing2D

Public Class cNudgeTransformation
    Implements ITransformation

    '_/_/  PRIVATE MEMBER VARIABLES  _/_/

    Dim n As Integer
    ''' <summary>
    ''' n is the number of nodes strictly between the two chord ends. x sets how wide the chord is
    ''' relative to the nudge: its ends lie x times the From–To distance on either side of From.
    ''' </summary>
    Dim x As Double

    ''' <summary>
    ''' These are both ends of the nudge; every TIN and node query returns Nothing until both are
    ''' set.
    ''' </summary>
    Private pFrom As Coordinate = Nothing
    Private pTo As Coordinate = Nothing
    Private pDrawMap As Map

    ''' <summary>
    ''' These are the input phase flags: firstPointSet fixes From, then secondPointSet freezes To.
    ''' Only HandleMouseLeave clears them.
    ''' </summary>
    Private firstPointSet As Boolean = False
    Private secondPointSet As Boolean = False
    Private curMousePt As geoPoint = Nothing

    '_/_/  CONSTRUCTORS  _/_/

    Sub New(Optional ByVal nodesOnDiameter As Integer = 7, Optional ByVal ratioOfSideToMovement As Integer = 3)
        ' With the default n = 7 the mesh has 3·7+4 = 25 nodes, 7·7+5 = 54 edges and 4·7+2 = 30
        ' triangles. The Integer ratio is widened into the Double x.
        n = nodesOnDiameter
        x = ratioOfSideToMovement
    End Sub

    '/////////////////////////////////////////////////////////////////////////////////////////////////////////////////////
    '_/_/  INTEGRAL TRANSFORMATION FUNCTIONS.
    '/////////////////////////////////////////////////////////////////////////////////////////////////////////////////////

    Public ReadOnly Property SourceTIN As cTriangularNetwork Implements ITransformation.SourceTIN
        Get
            ' The network is rebuilt on every read. The source edge lines get their DCEL columns
            ' and values before cTriangularNetwork loads them, so the two DCEL steps must follow
            ' getTIN_edgeFS and precede loadFromEdgeFeatureSet.
            If pTo Is Nothing Then Return Nothing
            If pFrom Is Nothing Then Return Nothing
            Dim FS As FeatureSet = getTIN_edgeFS(0)
            addEdgeDCELfields(FS)
            fillInDCELtable(FS)
            Dim outTIN As New cTriangularNetwork
            outTIN.loadFromEdgeFeatureSet(FS, Nothing)
            If Not pDrawMap Is Nothing Then outTIN.prj = pDrawMap.Projection
            Return outTIN
        End Get
    End Property

    ''' <summary>
    ''' This follows the same pipeline as SourceTIN but with target nodes. Because node and edge
    ''' numbering and the arc nodes are shared, the two networks match element by element and differ
    ''' only where chord nodes were shifted.
    ''' </summary>
    Public ReadOnly Property DestinationTIN As cTriangularNetwork Implements ITransformation.DestinationTIN
        Get
            If pTo Is Nothing Then Return Nothing
            If pFrom Is Nothing Then Return Nothing
            '_/_/_/ Get edge featureset.
            Dim FS As FeatureSet = getTIN_edgeFS(1)
            '_/_/_/ Add DCEL table.
            addEdgeDCELfields(FS)
            fillInDCELtable(FS)
            '_/_/_/ Initialize TIN.
            Dim outTIN As New cTriangularNetwork
            outTIN.loadFromEdgeFeatureSet(FS, Nothing)
            If Not pDrawMap Is Nothing Then outTIN.prj = pDrawMap.Projection
            Return outTIN
        End Get
    End Property

    Public ReadOnly Property DrawList As IEnumerable(Of frmCartogramStudio.cDrawObj) Implements ITransformation.DrawList
        Get
            Dim outList As New List(Of frmCartogramStudio.cDrawObj)
            '_/_/_/ Draw the TIN edges.
            Dim srcNodes = getTIN_nodes(0)
            Dim trgNodes = getTIN_nodes(1)
            If Not srcNodes Is Nothing AndAlso Not trgNodes Is Nothing Then
                Dim srcCoordList As New List(Of Coordinate)
                Dim trgCoordList As New List(Of Coordinate)
                Dim ccwArcCoordList As New List(Of Coordinate)
                Dim cwArcCoordList As New List(Of Coordinate)
                ' Indices 0 to n+1 are the chord nodes, so these two polylines show the chord
                ' before and after the nudge.
                For i As Integer = 0 To n + 1
                    Dim curSrcNode = srcNodes(i)
                    srcCoordList.Add(New Coordinate(curSrcNode.X, curSrcNode.Y))
                    Dim curTrgNode = trgNodes(i)
                    trgCoordList.Add(New Coordinate(curTrgNode.X, curTrgNode.Y))
                Next
                ' Each arc runs from chord node 0 through its n+1 arc nodes to chord node n+1,
                ' closing an outline with the chord. Source nodes are enough here because
                ' getTIN_nodes places arc nodes the same way for both sides.
                ccwArcCoordList.Add(New Coordinate(srcNodes(0).X, srcNodes(0).Y))
                cwArcCoordList.Add(New Coordinate(srcNodes(0).X, srcNodes(0).Y))
                For k As Integer = 0 To n
                    Dim nextCcwNode As geoPoint = srcNodes(n + 2 + k)
                    Dim nextCwNode As geoPoint = srcNodes(2 * n + 3 + k)
                    ccwArcCoordList.Add(New Coordinate(nextCcwNode.X, nextCcwNode.Y))
                    cwArcCoordList.Add(New Coordinate(nextCwNode.X, nextCwNode.Y))
                Next
                ccwArcCoordList.Add(New Coordinate(srcNodes(n + 1).X, srcNodes(n + 1).Y))
                cwArcCoordList.Add(New Coordinate(srcNodes(n + 1).X, srcNodes(n + 1).Y))
                '_/_/_/ Draw.
                Dim srcFeat As New Feature(FeatureType.Line, srcCoordList)
                Dim trgFeat As New Feature(FeatureType.Line, trgCoordList)
                Dim ccwArcFeat As New Feature(FeatureType.Line, ccwArcCoordList)
                Dim cwArcFeat As New Feature(FeatureType.Line, cwArcCoordList)
                ' Dotted red marks the undistorted chord, solid red the shifted one, and black the
                ' fixed outer boundary.
                outList.Add(New frmCartogramStudio.cDrawObj(-1, pDrawMap, srcFeat, Color.Red, Color.Red, 3, DashStyle.Dot, False))
                outList.Add(New frmCartogramStudio.cDrawObj(-1, pDrawMap, trgFeat, Color.Red, Color.Red, 3, DashStyle.Solid, False))
                outList.Add(New frmCartogramStudio.cDrawObj(-1, pDrawMap, ccwArcFeat, Color.Black, Color.Black, 3, DashStyle.Solid, False))
                outList.Add(New frmCartogramStudio.cDrawObj(-1, pDrawMap, cwArcFeat, Color.Black, Color.Black, 3, DashStyle.Solid, False))
            End If

            '_/_/_/ Draw the 'To' point.
            If Not pTo Is Nothing Then
                Dim toF As New Feature(New Coordinate(pTo.X, pTo.Y))
                Dim toPt As New frmCartogramStudio.cDrawObj(-1, pDrawMap, toF, Color.Black, Color.Yellow, 9, Drawing2D.DashStyle.Solid, False)
                outList.Add(toPt)
            End If
            '_/_/_/ Draw the arrow.
            If (Not pTo Is Nothing AndAlso Not pFrom Is Nothing) Then
                Dim crd As Coordinate = New Coordinate(pFrom.X, pFrom.Y)
                Dim crd2 As Coordinate = New Coordinate(pTo.X, pTo.Y)
                Dim crds As Coordinate() = {crd, crd2}
                Dim feat As New Feature(FeatureType.Line, crds)
                Dim arrow As New frmCartogramStudio.cDrawObj(-1, pDrawMap, feat, Color.Red, Color.Red, 2, Drawing2D.DashStyle.Solid, True)
                outList.Add(arrow)
            End If
            '_/_/_/ Draw the 'From' point.
            If Not pFrom Is Nothing Then
                Dim fromF As New Feature(New Coordinate(pFrom.X, pFrom.Y))
                Dim fromPt As New frmCartogramStudio.cDrawObj(-1, pDrawMap, fromF, Color.Black, Color.Yellow, 7, Drawing2D.DashStyle.Dot, False)
                outList.Add(fromPt)
            End If
            Return outList
        End Get
    End Property

    Public Property drawMap As Map Implements ITransformation.drawMap
        Get
            Return pDrawMap
        End Get
        Set(value As Map)
            pDrawMap = value
        End Set
    End Property

    Public ReadOnly Property HelpText As String Implements ITransformation.HelpText
        Get
            ' The factor 5 holds for the default ratio x = 3, since the construction radius in
            ' getTIN_nodes is (1 + x²)/2 times the distance moved.
            Return "Shift space in a circle of radius = 5 times distance moved."
        End Get
    End Property

    Public ReadOnly Property Ready As Boolean Implements ITransformation.Ready
        Get
            ' It is enough for To to exist, because secondPointSet is not checked. The SourceTIN
            ' test builds a full network each time Ready is read.
            If pTo Is Nothing Then Return False
            If SourceTIN Is Nothing Then Return False
            Return True
        End Get
    End Property

    Public ReadOnly Property AOI As DotSpatial.Data.Feature Implements ITransformation.AOI
        Get
            ' This covers the whole current view of the draw map, which must already be set
            ' through drawMap or a mouse move.
            Return New Feature(New Shape(pDrawMap.ViewExtents))
        End Get
    End Property


    ''' <summary>
    ''' Does nothing; both points are committed in HandleMouseUp.
    ''' </summary>
    Public Sub HandleMouseDown(ByVal onMap As Map, ByVal loc As geoPoint) Implements ITransformation.HandleMouseDown

    End Sub

    Public Sub HandleMouseMove(ByVal onMap As Map, ByVal loc As geoPoint) Implements ITransformation.HandleMouseMove
        pDrawMap = onMap
        ' Before the first mouse-up the cursor drags From; after it, the cursor drags To until the
        ' second mouse-up fixes it.
        If firstPointSet Then
            '_/_/_/ Check that the new point is actually different.
            If Not pFrom Is Nothing AndAlso Not secondPointSet Then
                ' A cursor exactly on From leaves To unchanged, so the nudge distance used by
                ' getTIN_nodes stays non-zero.
                If (loc.X <> pFrom.X) Or (loc.Y <> pFrom.Y) Then pTo = New Coordinate(loc.X, loc.Y)
            End If
        Else
            curMousePt = loc
            pFrom = New Coordinate(loc.X, loc.Y)
            curMousePt = Nothing
            pDrawMap = onMap
        End If
    End Sub

    Public Sub HandleMouseUp(ByVal onMap As Map, ByVal loc As geoPoint) Implements ITransformation.HandleMouseUp
        If Not firstPointSet Then
            ' The first release fixes From wherever it was last moved to. The second counts only
            ' once a mouse move has produced To, so a click without dragging does not end input.
            firstPointSet = True
        ElseIf Not secondPointSet AndAlso Not pTo Is Nothing Then
            secondPointSet = True
        End If
    End Sub

    '/////////////////////////////////////////////////////////////////////////////////////////////////////////////////////
    '_/_/  NON-INTEGRAL FUNCTIONS.
    '/////////////////////////////////////////////////////////////////////////////////////////////////////////////////////

    Public Function getTIN_nodes(ByVal src0trg1 As Integer) As geoPoint()
        ' Builds 3n+4 nodes: indices 0..n+1 lie on the chord, n+2..2n+2 on one arc and 2n+3..3n+3
        ' on the other. Any src0trg1 other than 0 yields target nodes.
        If pTo Is Nothing Then Return Nothing
        If pFrom Is Nothing Then Return Nothing
        '_/_/_/ n is # of nodes other than the two nodes at the ends of the primary diameter.
        Dim outNodes() As geoPoint = New geoPoint(3 * n + 3) {}
        '_/_/_/ Create the primary diameter.
        Dim fromPt = BKGeom.geo(pFrom)
        Dim toPt = BKGeom.geo(pTo)
        Dim dist = BKGeom.distance(fromPt, toPt)
        '_/_/_/ Set the radius of the next circle.
        Dim radius As Double = (1 + x * x) * dist / 2
        Dim bearingFromTo As Double = BKGeom.bearing(fromPt, toPt)
        Dim bearingToFrom As Double = bearingFromTo + Math.PI
        Dim centerOfCir As geoPoint = BKGeom.followVector(toPt, bearingToFrom, radius)
        '_/_/_/ Get the chord of the circle.
        Dim theta As Double = Math.Atan2(x * dist, radius - dist)
        Dim chordPt1 As geoPoint = BKGeom.followVector(centerOfCir, bearingFromTo - theta, radius)
        Dim chordPt2 As geoPoint = BKGeom.followVector(centerOfCir, bearingFromTo + theta, radius)
        Dim dist_c_pd As Double = x
        Dim lenChord As Double = BKGeom.distance(chordPt1, chordPt2)
        Dim bearingChord As Double = BKGeom.bearing(chordPt1, chordPt2)
        '_/_/_/ Get the circle to subdivide.
        Dim circleMoverType As String = "sinewave"
        '_/_/_/ Create the secondary diameter equidistributing nodes
        For i As Integer = 0 To n + 1
            Dim fraction As Double = i / (n + 1)
            If src0trg1 = 0 Then
                Dim distanceFromChordPt1 As Double = fraction * lenChord
                outNodes(i) = BKGeom.followVector(chordPt1, bearingChord, distanceFromChordPt1)
            Else
                If circleMoverType = "circle" Then
                    outNodes(i) = BKGeom.moveAlongCircle(chordPt1, chordPt2, eClockDir.clockwise, fraction, centerOfCir)
                ElseIf circleMoverType = "sinewave" Then
                    Dim nudDist As Double = BKGeom.distance(fromPt, toPt)
                    Dim circPt = BKGeom.moveAlongLine(chordPt1, chordPt2, fraction)
                    Dim shiftDist As Double = BKGeom.sineWave(fraction)
                    Dim nudDir As geoPoint = BKGeom.vectorFromPtToPt(fromPt, toPt)
                    Dim shiftVector As geoPoint = BKGeom.scaleVector(nudDir, shiftDist)
                    outNodes(i) = BKGeom.addVectors(circPt, shiftVector)
                End If
            End If
        Next
        '_/_/_/ Move the rest of the nodes.
        For j As Integer = n + 2 To 2 * n + 2
            Dim fraction As Double = (j - (n + 1)) / (2 * n + 3 - (n + 1))
            outNodes(j) = BKGeom.moveAlongCircle(chordPt1, chordPt2, eClockDir.ccwise, fraction, fromPt)
        Next
        For j As Integer = 2 * n + 3 To 3 * n + 3
            Dim fraction As Double = (j - (2 * n + 2)) / (3 * n + 4 - (2 * n + 2))
            outNodes(j) = BKGeom.moveAlongCircle(chordPt1, chordPt2, eClockDir.clockwise, fraction, fromPt)
        Next
        Return outNodes
    End Function

    Public Function getTIN_edgeFS(ByVal src0trg1 As Integer) As FeatureSet
        ' Only 0 (source) and 1 (target) are accepted here.
        If src0trg1 < 0 Or src0trg1 > 1 Then Throw New Exception(errBase() & "TIN_edgeFeat 1")
        If pTo Is Nothing Then Return Nothing
        If pFrom Is Nothing Then Return Nothing

        Dim nodes() As geoPoint = getTIN_nodes(src0trg1)
        ' There are 7n+5 slots, each filled at the index edgeID gives. Group 1 holds the chord
        ' segments, groups 2 and 4 link the chord to the first arc, groups 3 and 5 link it to the
        ' second arc, and groups 6 and 7 hold the n segments of each arc.
        Dim EL((7 * n) + 4) As Feature

        For i As Integer = 0 To n
            Dim orig = nodes(nodeID(1, i))
            Dim dest = nodes(nodeID(1, i + 1))
            Dim oCrd As New Coordinate(orig.X, orig.Y)
            Dim dCrd As New Coordinate(dest.X, dest.Y)
            EL(edgeID(1, i)) = New Feature(FeatureType.Line, {oCrd, dCrd})
        Next
        For i As Integer = 0 To n
            Dim orig = nodes(nodeID(1, i + 1))
            Dim dest = nodes(nodeID(2, i))
            Dim oCrd As New Coordinate(orig.X, orig.Y)
            Dim dCrd As New Coordinate(dest.X, dest.Y)
            EL(edgeID(2, i)) = New Feature(FeatureType.Line, {oCrd, dCrd})
        Next
        For i As Integer = 0 To n
            Dim orig = nodes(nodeID(1, i + 1))
            Dim dest = nodes(nodeID(3, i))
            Dim oCrd As New Coordinate(orig.X, orig.Y)
            Dim dCrd As New Coordinate(dest.X, dest.Y)
            EL(edgeID(3, i)) = New Feature(FeatureType.Line, {oCrd, dCrd})
        Next
        For i As Integer = 0 To n
            Dim orig = nodes(nodeID(1, i))
            Dim dest = nodes(nodeID(2, i))
            Dim oCrd As New Coordinate(orig.X, orig.Y)
            Dim dCrd As New Coordinate(dest.X, dest.Y)
            EL(edgeID(4, i)) = New Feature(FeatureType.Line, {oCrd, dCrd})
        Next
        For i As Integer = 0 To n
            Dim orig = nodes(nodeID(1, i))
            Dim dest = nodes(nodeID(3, i))
            Dim oCrd As New Coordinate(orig.X, orig.Y)
            Dim dCrd As New Coordinate(dest.X, dest.Y)
            EL(edgeID(5, i)) = New Feature(FeatureType.Line, {oCrd, dCrd})
        Next
        For i As Integer = 0 To n - 1
            Dim orig = nodes(nodeID(2, i))
            Dim dest = nodes(nodeID(2, i + 1))
            Dim oCrd As New Coordinate(orig.X, orig.Y)
            Dim dCrd As New Coordinate(dest.X, dest.Y)
            EL(edgeID(6, i)) = New Feature(FeatureType.Line, {oCrd, dCrd})
        Next
        For i As Integer = 0 To n - 1
            Dim orig = nodes(nodeID(3, i))
            Dim dest = nodes(nodeID(3, i + 1))
            Dim oCrd As New Coordinate(orig.X, orig.Y)
            Dim dCrd As New Coordinate(dest.X, dest.Y)
            EL(edgeID(7, i)) = New Feature(FeatureType.Line, {oCrd, dCrd})
        Next

        Dim FS As New FeatureSet(FeatureType.Line)
        ' Features are added in edgeID order, so DataTable row k is edge k. fillInDCELtable relies
        ' on this when it writes rows by edge ID.
        For Each E In EL
            FS.AddFeature(E)
        Next
        Return FS
    End Function

    Private Sub fillInDCELtable(ByRef FS As FeatureSet)

        Dim L, R, [tO], tD, [oN], dN As Integer
        ' Each chord segment i has triangle polyID(2,i) on the first-arc side and polyID(1,i) on
        ' the other. The gaps between them are filled by polyID(4,i) and polyID(3,i), each
        ' touching two neighbouring arc nodes. The six values per row must match the column order
        ' addEdgeDCELfields creates.
        For i As Integer = 0 To n
            '_/_/_/ Set edges parallel to the diameter.
            L = polyID(1, i)
            R = polyID(2, i)
            [tO] = nodeID(1, i)
            tD = nodeID(1, i + 1)
            [oN] = edgeID(2, i)
            dN = edgeID(5, i)
            FS.DataTable.Rows(edgeID(1, i)).ItemArray = {L, R, [tO], tD, [oN], dN}
        Next

        For i As Integer = 0 To n
            ' -1 marks the outside. The end links (groups 2 and 3 at i = n, groups 4 and 5 at i =
            ' 0) and both arc groups lie on the boundary, so one of their sides is -1.
            If i = n Then L = -1 Else L = polyID(4, i)
            R = polyID(2, i)
            [tO] = nodeID(1, i + 1)
            tD = nodeID(2, i)
            [oN] = edgeID(4, i)
            If i = n Then
                dN = edgeID(3, n)
            Else
                dN = edgeID(4, i + 1)
            End If
            FS.DataTable.Rows(edgeID(2, i)).ItemArray = {L, R, [tO], tD, [oN], dN}
        Next

        For i As Integer = 0 To n
            L = polyID(1, i)
            If i = n Then R = -1 Else R = polyID(3, i)
            [tO] = nodeID(1, i + 1)
            tD = nodeID(3, i)
            If i = n Then
                [oN] = edgeID(7, n - 1)
            Else
                [oN] = edgeID(7, i)
            End If
            dN = edgeID(1, i)
            FS.DataTable.Rows(edgeID(3, i)).ItemArray = {L, R, [tO], tD, [oN], dN}
        Next

        For i As Integer = 0 To n
            L = polyID(2, i)
            If i = 0 Then R = -1 Else R = polyID(4, i - 1)
            [tO] = nodeID(1, i)
            tD = nodeID(2, i)
            If i = 0 Then
                [oN] = edgeID(6, 0)
            Else
                [oN] = edgeID(6, i - 1)
            End If
            dN = edgeID(1, i)
            FS.DataTable.Rows(edgeID(4, i)).ItemArray = {L, R, [tO], tD, [oN], dN}
        Next

        For i As Integer = 0 To n
            If i = 0 Then L = -1 Else L = polyID(3, i - 1)
            R = polyID(1, i)
            [tO] = nodeID(1, i)
            tD = nodeID(3, i)
            [oN] = edgeID(3, i)
            If i = 0 Then
                dN = edgeID(4, 0)
            Else
                dN = edgeID(3, i - 1)
            End If
            FS.DataTable.Rows(edgeID(5, i)).ItemArray = {L, R, [tO], tD, [oN], dN}
        Next

        ' Arc segments border one fan triangle and the outside. The last one points on to the
        ' closing link edgeID(2, n) rather than to another arc segment.
        For i As Integer = 0 To n - 1
            L = polyID(4, i)
            R = -1
            [tO] = nodeID(2, i)
            tD = nodeID(2, i + 1)
            If i = (n - 1) Then
                [oN] = edgeID(2, n)
            Else
                [oN] = edgeID(6, i + 1)
            End If
            dN = edgeID(2, i)
            FS.DataTable.Rows(edgeID(6, i)).ItemArray = {L, R, [tO], tD, [oN], dN}
        Next

        For i As Integer = 0 To (n - 1)
            L = -1
            R = polyID(3, i)
            [tO] = nodeID(3, i)
            tD = nodeID(3, i + 1)
            [oN] = edgeID(5, i + 1)
            If i = 0 Then
                dN = edgeID(5, 0)
            Else
                dN = edgeID(7, i - 1)
            End If
            FS.DataTable.Rows(edgeID(7, i)).ItemArray = {L, R, [tO], tD, [oN], dN}
        Next

    End Sub

    ''' <summary>
    ''' Maps group 1 (chord), 2 (first arc) and 3 (second arc) to the array index used by
    ''' getTIN_nodes; with n = 7, nodeID(2, 0) = 9 and nodeID(3, 0) = 17. Other groups return 0.
    ''' </summary>
    Private Function nodeID(ByVal grp As Integer, ByVal idInGrp As Integer) As Integer
        Dim out As Integer
        Select Case grp
            Case 1 : out = idInGrp
            Case 2 : out = n + 2 + idInGrp
            Case 3 : out = 2 * n + 3 + idInGrp
        End Select
        Return out
    End Function

    ''' <summary>
    ''' Groups 1–5 take consecutive blocks of n+1 edges and groups 6–7 blocks of n. With n = 7,
    ''' group 7 starts at 47 and the last edge is 53. Unknown groups give -1.
    ''' </summary>
    Private Function edgeID(ByVal grp As Integer, ByVal idInGrp As Integer) As Integer
        Dim out As Integer
        Select Case grp
            Case 1 : out = idInGrp
            Case 2 : out = n + 1 + idInGrp
            Case 3 : out = 2 * n + 2 + idInGrp
            Case 4 : out = 3 * n + 3 + idInGrp
            Case 5 : out = 4 * n + 4 + idInGrp
            Case 6 : out = 5 * n + 5 + idInGrp
            Case 7 : out = 6 * n + 5 + idInGrp
            Case Else : out = -1
        End Select
        Return out
    End Function

    ''' <summary>
    ''' Groups 1 and 2 each number n+1 triangles and groups 3 and 4 each number n, giving 4n+2 in
    ''' all; with n = 7, group 4 runs from 23 to 29.
    ''' </summary>
    Private Function polyID(ByVal grp As Integer, ByVal idInGrp As Integer) As Integer
        Dim out As Integer
        Select Case grp
            Case 1 : out = idInGrp
            Case 2 : out = n + 1 + idInGrp
            Case 3 : out = 2 * n + 2 + idInGrp
            Case 4 : out = 3 * n + 2 + idInGrp
            Case Else : out = -1
        End Select
        Return out
    End Function

    Private Function errBase() As String
        ' This is the prefix for exception messages raised by this class.
        Return "Error in cNudgeTransformation: "
    End Function

    Public Sub HandleMouseLeave() Implements ITransformation.HandleMouseLeave
        '_/_/_/ Reset all parameter.
        pFrom = Nothing
        pTo = Nothing
        firstPointSet = False
        secondPointSet = False
        curMousePt = Nothing
    End Sub

End Class
