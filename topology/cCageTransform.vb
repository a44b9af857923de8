Imports DotSpatial.Data
Imports DotSpatial.Topology
Imports MathNet.Numerics
Imports MathNet.Numerics.LinearAlgebra
Imports MathNet.Numerics.LinearAlgebra.[Double]
Imports System.Drawing
Imports TalneTro.Spatial

''' <summary>
''' Refines pBaseTransform inside the cage pCage. The working node set and its sample points are
''' fixed in the constructor. solve picks proposed node locations, and apply moves the nodes to
''' them.
''' </summary>
Public Class cCageTransform
    Private pBaseTransform As cCartogram
    Private pCage As cCartogram

    Private origPt As IEnumerable(Of PointF)
    Private destPt As IEnumerable(Of PointF)

    Private MT As cTriangularNetwork 'local
    Private CT As cTriangularNetwork 'local, copy
    Private OT As cTriangularNetwork 'cage
    Private DT As cTriangularNetwork 'cage, copy

    Public transformMethod = eTransformMethod.simpleOnMap
    Public Enum eTransformMethod
        simpleOnMap
        simpleOnMapB
        optimalOnMap
        simpleOnCartogram
        optimalOnCartogram
        optimalMixed
        simpleOnBoth
    End Enum


    Private pEdgeSampleRate As Integer = 1
    Private pWorkingNodeBuffer As Integer

    '--------------------------------------------
    'Node ID information
    Private pNodeIDs As SortedSet(Of Integer)
    ''' <summary>
    ''' Turns a global node ID into its position in pNodeIDs. pMapNodeLocs and pCartNodeLocs are
    ''' filled in that same ascending order.
    ''' </summary>
    Private pNodeIDLookup As SortedList(Of Integer, Integer)

    Private validNodeIDs As New SortedSet(Of Integer) '<-- these are in cage triangles
    ''' <summary>
    ''' Turns a valid global node ID into its column of E and its row of the solved X.
    ''' </summary>
    Private validNodeLookup As SortedList(Of Integer, Integer)

    Private pTriIDs As SortedSet(Of Integer)
    Private pTriIDLookup As SortedList(Of Integer, Integer)

    '-------------------------------------------------------
    Private pMapNodeLocs As List(Of Coordinate)
    ''' <summary>
    ''' apply moves only a side whose flag is set. solveSimpleMap and solveSimpleMapB set it
    ''' whatever the check finds; the other solvers set it only when no triangle is broken.
    ''' </summary>
    Private pMapNodesChanged As Boolean = False
    Private pCartNodeLocs As List(Of Coordinate)
    Private pCartNodesChanged As Boolean = False
    '-------------------------------------------------

    Private pActionStart As Date

    ''' <summary>
    ''' Builds the cage from srcTIN and trgTIN, finds the working nodes, and fixes the sample points
    ''' origPt and their cage images destPt. Every later solve reuses these.
    ''' </summary>
    Public Sub New(ByVal srcTIN As cTriangularNetwork, _
                        ByVal trgTIN As cTriangularNetwork, _
                        ByVal baseTransform As cCartogram, _
                        ByVal transform_Method As eTransformMethod, _
                        Optional edgeSampleRate As Integer = 1, _
                        Optional workingNodeBuffer As Integer = 1, _
                        Optional actionStart As Date = Nothing)


        ' A Date parameter cannot default to Now, so Nothing stands for "not given". moveNodes
        ' later receives elapsed time measured from this start.
        If actionStart = Nothing Then
            actionStart = Now
        End If
        pActionStart = actionStart

        'Make the cage for this transformation
        'cTriangularNetwork: srcTIN and dstTN represent the cage!!!
        pCage = New cCartogram(srcTIN, trgTIN)
        pBaseTransform = baseTransform

        transformMethod = transform_Method
        pEdgeSampleRate = edgeSampleRate
        pWorkingNodeBuffer = workingNodeBuffer

        'Convenience references:
        MT = pBaseTransform.mapTIN
        CT = pBaseTransform.cartogramTIN
        OT = pCage.mapTIN
        DT = pCage.cartogramTIN

        '------------------------------------------------
        'First, what is the set of working nodes?
        pNodeIDs = workingNodes(CT, DT, pWorkingNodeBuffer)
        pNodeIDLookup = TalneTro.Data.Sorting.indexList(pNodeIDs)

        'extract valid nodeIDs
        For Each v In pNodeIDs
            ' Nodes touching the outer face (-1) on the map are left out of the valid set, so the
            ' least-squares solvers hold them fixed.
            If MT.nodePolyIDs(v).Contains(-1) = False Then
                validNodeIDs.Add(v)
            End If
        Next
        validNodeLookup = TalneTro.Data.Sorting.indexList(validNodeIDs)


        'Related ordered triangle set for extent of pNodeIDs 
        pTriIDs = CT.trianglesAtNodes(pNodeIDs)
        pTriIDLookup = TalneTro.Data.Sorting.indexList(pTriIDs)

        '-------------------------
        origPt = CT.centroids(pTriIDs, 2)

        '******************************************
        'SAMPLE POINTS ALONG CAGE EDGES TO FORCE BETTER SPREADING
        Dim tempset1 As List(Of PointF) = sampleEdgePoints(OT, pEdgeSampleRate)
        tempset1.AddRange(origPt)
        origPt = tempset1.ToArray
        '******************************************

        destPt = cCartogramUtils.transform(origPt, OT, DT, -1, 0.00000001) 'must in cage coordinates

    End Sub

#Region "properties & basic functions"
    Public ReadOnly Property solutionMapNodes() As IEnumerable(Of Integer)
        Get
            Return pNodeIDs
        End Get
    End Property
    Public ReadOnly Property solutionMapNodeLocations As List(Of Coordinate)
        Get
            Return pMapNodeLocs
        End Get
    End Property

    ''' <summary>
    ''' Map moves are applied before cartogram moves, and the cartogram call is told whether the map
    ''' was already moved. Returns the union of both results.
    ''' </summary>
    Public Function apply(Optional ByVal chkTopo As Boolean = True) As SortedSet(Of Integer)
        'Apply the transformation to whichever of the cartogram or map nodes were chosen:

        Dim subResult1 As New SortedSet(Of Integer)
        Dim subResult2 As New SortedSet(Of Integer)

        If pMapNodesChanged = True Then
            subResult1 = pBaseTransform.moveNodes(pNodeIDs, pMapNodeLocs, True, False, chkTopo, Now.Subtract(pActionStart).TotalSeconds, "cage")
        End If
        If pCartNodesChanged = True Then
            Dim dontMoveMap As Boolean = pMapNodesChanged
            subResult2 = pBaseTransform.moveNodes(pNodeIDs, pCartNodeLocs, False, dontMoveMap, chkTopo, Now.Subtract(pActionStart).TotalSeconds, "cage")
        End If

        ' fullResult is subResult1 itself, so subResult2 is merged into that set.
        Dim fullResult As SortedSet(Of Integer) = subResult1
        For Each j As Integer In subResult2
            fullResult.Add(j)
        Next
        Return fullResult

    End Function

#End Region

#Region "solutions by method"
    ''' <summary>
    ''' Runs the chosen solver, then makes up to 50 passes that reshape each broken triangle and
    ''' recheck. Returns an empty set once nothing is broken and Nothing if the solver gave Nothing.
    ''' Otherwise it returns the solver's first broken set, not the last.
    ''' </summary>
    Public Function solve() As SortedSet(Of Integer)

        'run potentially multiple solutions until:
        'apply a solution (to either map, cartogram or both?)
        'then check if transform is valid; if not, loop to next movement type

        Dim broken As SortedSet(Of Integer) = Nothing

        Dim onMap As Boolean = False
        Dim onCartogram As Boolean = False

        Select Case transformMethod
            Case eTransformMethod.simpleOnMap
                broken = solveSimpleMap()
                onMap = True
            Case eTransformMethod.optimalOnMap
                broken = solveOptimalMap()
                onMap = True
            Case eTransformMethod.simpleOnMapB
                broken = solveSimpleMapB()
                onMap = True
            Case eTransformMethod.simpleOnCartogram
                ' Under 50 working nodes the least-squares fit is tried first. It is replaced by
                ' the simple method if it returns Nothing or leaves more than 3 broken triangles.
                If pNodeIDs.Count < 50 Then
                    broken = solveOptimalCartogram()
                    If broken Is Nothing OrElse broken.Count > 3 Then
                        broken = solveSimpleCartogram()
                    End If
                Else
                    broken = solveSimpleCartogram()
                End If
                onCartogram = True
            Case eTransformMethod.optimalOnCartogram
                broken = solveOptimalCartogram()
                onCartogram = True
            Case eTransformMethod.simpleOnBoth
                broken = solveSimpleBoth()
                ' The map is repaired and checked only when solveSimpleBoth proposed map locations.
                onMap = pMapNodeLocs IsNot Nothing
                onCartogram = True
        End Select

        Const maxNumTries As Integer = 50
        'Returns Nothing if no good solution found

        Dim out As SortedSet(Of Integer) = broken

        ' All 50 passes always run. Once broken is empty, unravel is skipped but getBroken still
        ' rechecks on each pass.
        For i = 1 To maxNumTries
            If broken IsNot Nothing Then
                If broken.Count > 0 Then
                    'fix problem triangles on selected TINs, using eTransformMethod
                    If onMap Then unravel(broken, False)
                    If onCartogram Then unravel(broken, True)
                End If

                broken = getBroken(onMap) 'use onMap instead of transformMethod, to account for "optimal", which can be a broken map solution
            End If
        Next

        If broken IsNot Nothing Then
            If broken.Count > 0 Then
                ' After 50 passes with triangles still broken, the solver's result is returned.
                ' out still refers to the set first assigned.
                broken = out
            End If
        End If

        Return broken

    End Function

    ''' <summary>
    ''' Moves each working node's current CT coordinate through the cage, from mapTIN to
    ''' cartogramTIN. Nodes on the CT outer face keep their place. Only pCartNodeLocs is written,
    ''' and pCartNodesChanged is set only if no triangle breaks.
    ''' </summary>
    Public Function solveSimpleCartogram() As SortedSet(Of Integer)

        pMapNodesChanged = False
        pCartNodesChanged = False

        'Set map pts and obtain cartogram pts:
        Dim srcPts As New List(Of Coordinate)

        Dim myx() As Double
        Dim myy() As Double
        Dim j As Integer

        For k As Integer = 0 To pNodeIDs.Count - 1
            Dim myCoord As Coordinate = CT.nodeCoordinate(pNodeIDs(k))
            srcPts.Add(New Coordinate(myCoord.X, myCoord.Y))
        Next

        pCartNodeLocs = pBaseTransform.transformCoordinates(pCage.mapTIN, pCage.cartogramTIN, srcPts, 0.00000001)
        ReDim myx(pCartNodeLocs.Count - 1)
        ReDim myy(pCartNodeLocs.Count - 1)
        For j = 0 To pCartNodeLocs.Count - 1
            If CT.nodePolyIDs(pNodeIDs(j)).Contains(-1) Then 'perimeter node
                Dim myCoord As Coordinate = CT.nodeCoordinate(pNodeIDs(j))
                pCartNodeLocs(j) = New Coordinate(myCoord.X, myCoord.Y)
            End If
            myx(j) = pCartNodeLocs(j).X
            myy(j) = pCartNodeLocs(j).Y
        Next

        'returns all the tris that are not valid
        Dim brokenTris As SortedSet(Of Integer) = CT.brokenTriangles(pNodeIDs.ToArray, myx, myy)

        If brokenTris.Count = 0 Then pCartNodesChanged = True

        Return brokenTris 'Returns Nothing if no good solution found
    End Function

    ''' <summary>
    ''' Checks the proposed locations on one TIN. Any working node with the outer face (-1) around
    ''' it is first reset to its current coordinate, both here and in the stored list, so perimeter
    ''' nodes stay put. Sets the changed flag only when nothing is broken. The stored list for that
    ''' side must already be filled.
    ''' </summary>
    Function getBroken(ByVal onMap As Boolean) As SortedSet(Of Integer)
        Dim T As cTriangularNetwork
        Dim pts As List(Of Coordinate)

        If onMap Then
            T = MT
            pts = pMapNodeLocs
        Else
            T = CT
            pts = pCartNodeLocs
        End If

        'Brokentriangles method for checking movement of perimeter points outward if it results in back triangles in phase 1
        '--------------------------------------------------------------------------------------------------------------------

        Dim myx(pts.Count - 1) As Double
        Dim myy(pts.Count - 1) As Double
        Dim j As Integer
        '1. Check for perimeter nodes that are moved.
        For j = 0 To pts.Count - 1
            Dim moved As Boolean = False
            Dim gnid As Integer = pNodeIDs(j)

            'consider if the moved node (gnid) has a photo triangle (polyID -1) in its set of polygons
            'use this instead of checking all the nodes are in bounds of flat and spherical extent boxes
            Dim fe As Integer = T.nodeEdge(gnid)
            Dim e As Integer = fe
            Dim prevPoly As Integer = -1
            ' Walks the edges around gnid. From the from-node side it reads the left face and
            ' steps backward; otherwise it reads the right face and steps forward. It stops back
            ' at fe or at the first -1 face.
            Do
                If T.FromNode(e) = gnid Then
                    prevPoly = T.LPoly(e)
                    e = T.NextBackward(e)
                Else
                    prevPoly = T.RPoly(e)
                    e = T.NextForward(e)
                End If
                If prevPoly = -1 Then
                    moved = True
                    Exit Do
                End If
            Loop Until e = fe

            If moved Then
                Dim myCoord As Coordinate = T.nodeCoordinate(pNodeIDs(j))
                pts(j) = New Coordinate(myCoord.X, myCoord.Y)
                If onMap Then
                    pMapNodeLocs(j) = New Coordinate(myCoord.X, myCoord.Y)
                Else
                    pCartNodeLocs(j) = New Coordinate(myCoord.X, myCoord.Y)
                End If
            End If
            myx(j) = pts(j).X
            myy(j) = pts(j).Y
        Next

        Dim brokenTris As SortedSet(Of Integer) = T.brokenTriangles(pNodeIDs.ToArray, myx, myy)
        If brokenTris.Count = 0 Then
            If onMap Then
                pMapNodesChanged = True
            Else
                pCartNodesChanged = True
            End If
        End If
        Return brokenTris
        '--------------------------------------------------------------------------------------------------------------
    End Function

    ''' <summary>
    ''' Least-squares fit of the valid nodes' cartogram positions. Each row of E holds the
    ''' barycentric weights of one sample point in its CT triangle, one column per valid node, and
    ''' dX holds where that point must go (destPt). Solving EᵀE X = EᵀdX gives X with one row per
    ''' valid node. Returns Nothing if there are no valid nodes or a point's triangle has fewer than
    ''' two working nodes.
    ''' </summary>
    Function solveOptimalCartogram() As SortedSet(Of Integer)
        pMapNodesChanged = False
        pCartNodesChanged = False

        If validNodeIDs.Count = 0 Then Return Nothing

        'Returns coordinates for each relevant node:
        'Note that map can be any set of triangles, but cartogram must be related to the map in the sense that
        'the two sets are part of the same phase one transformation (not checked for here!)

        'this is the match between node local IDs and barycentric coordinates within triangles
        'otherwise origpts would always be just one node

        'origPT must contain pts for nodes of triangles with all nodes (ie, coordsOnly=false!)
        Dim dX As New DenseMatrix(origPt.Count, 2) 'deformation mat
        For i = 0 To destPt.Count - 1
            dX.SetRow(i, New Double() {destPt(i).X, destPt(i).Y})
        Next

        Dim E As New DenseMatrix(origPt.Count, validNodeIDs.Count) 'mapped coords in terms of cart coordinates

        For i As Integer = 0 To origPt.Count - 1 'for pts
            Dim ar(validNodeIDs.Count - 1) As Double 'for columns; initialized to 0.0 for each pt

            For j As Integer = 0 To validNodeIDs.Count - 1
                ar(j) = 0.0
            Next

            'Euclidean to Barycentric: relates the pt to its triangle in the cartogram
            Dim pt As PointF = origPt(i)
            Dim TID As Integer = CT.TriangleContainingPoint(pt.X, pt.Y, 0.00000001, -1)  'avoid relating points to triangles outside region...

            ' A point in no CT triangle leaves its E row all zero, so it adds nothing to EᵀE or
            ' EᵀdX.
            If TID <> -1 Then

                Dim nIDs As List(Of Integer) = CT.polyNodeIDs(TID) 'triangle nids from BIG tin object (bigger than full set of pNodeIDs) 
                Dim nodesInTri As New List(Of PointF)
                Dim E_ids As New List(Of Integer) 'for vertices in this triangle: -1 if not valid; otherwise it's local valid node id
                Dim nodeVec As New List(Of Coordinate)

                For k As Integer = 0 To 2
                    Dim nid As Integer = nIDs(k)
                    If pNodeIDs.Contains(nid) Then
                        Dim mc As Coordinate = CT.nodeCoordinate(nid)
                        nodeVec.Add(mc)
                        nodesInTri.Add(New PointF(mc.X, mc.Y))
                        If validNodeIDs.Contains(nid) Then
                            E_ids.Add(validNodeLookup(nid))
                        Else
                            E_ids.Add(-1)
                        End If
                    End If
                Next

                'Find out weights for all nodes in the relevant triangle
                Dim Wts() As Double
                If nodesInTri.Count = 3 Then
                    Wts = TalneTro.Spatial.BKGeom.EuclideanToBarycentric(pt, nodesInTri(0), nodesInTri(1), nodesInTri(2))
                ElseIf nodesInTri.Count = 2 Then
                    'point pt is on edge of map_triangles
                    Dim pr As Double = TalneTro.Spatial.BKGeom.lineProportion(TalneTro.Spatial.BKGeom.geo(nodesInTri(0)), _
                                                                                TalneTro.Spatial.BKGeom.geo(nodesInTri(1)), _
                                                                                TalneTro.Spatial.BKGeom.geo(pt))
                    Wts = New Double() {1 - pr, pr}
                Else
                    MsgBox("Error in cage transform: point located outside of working triangles.")
                    Return Nothing
                End If

                'Apply weights to deltas for all relevant triangles
                Dim rowA() As Double = dX.Row(i).ToArray
                Dim disp As Boolean = False
                For j As Integer = 0 To nodesInTri.Count - 1
                    If E_ids(j) <> -1 Then
                        ar(E_ids(j)) = Wts(j)
                    Else
                        'subtract proportion of off-solution node
                        rowA(0) = rowA(0) - Wts(j) * nodeVec(j).X
                        rowA(1) = rowA(1) - Wts(j) * nodeVec(j).Y
                        disp = True
                    End If
                Next

                'include this row in E
                E.SetRow(i, ar)

                If disp Then
                    dX.SetRow(i, rowA)
                End If

            End If

        Next
        '------------------------------------
        'Solve for points:

        Dim X As Matrix(Of Double)

        Dim solveBy As String = "cholesky" 'or "normal equations"
        If solveBy = "normal equations" Then
            Dim A = E.Transpose.Multiply(E)
            Dim b = E.Transpose.Multiply(dX)

            X = A.Solve(b)
        End If

        If solveBy = "cholesky" Then
            ' Cholesky needs EᵀE positive definite. Every valid node must get a non-zero weight
            ' from at least one sample point, or its column of E is all zero.
            Dim A = E.Transpose.Multiply(E)
            Dim chol = A.Cholesky
            Dim b = E.Transpose.Multiply(dX)

            X = chol.Solve(b)
        End If


        pCartNodeLocs = New List(Of Coordinate)
        For i As Integer = 0 To pNodeIDs.Count - 1
            ' Nodes outside validNodeIDs are held at their current CT coordinates, matching what
            ' was subtracted from dX above.
            If validNodeIDs.Contains(pNodeIDs(i)) Then 'was in valid points
                Dim j As Integer = validNodeLookup(pNodeIDs(i))

                Dim v As Vector(Of Double) = X.Row(j)
                pCartNodeLocs.Add(New Coordinate(v(0), v(1)))
            Else
                Dim myMapCoord As Coordinate = CT.nodeCoordinate(pNodeIDs(i))
                pCartNodeLocs.Add(New Coordinate(myMapCoord.X, myMapCoord.Y))
            End If
        Next

        '-----------------------------------------------

        'check for back triangles:
        Dim myx(pCartNodeLocs.Count - 1) As Double
        Dim myy(pCartNodeLocs.Count - 1) As Double

        For i = 0 To pCartNodeLocs.Count - 1
            myx(i) = pCartNodeLocs(i).X
            myy(i) = pCartNodeLocs(i).Y
        Next

        Dim brkn As SortedSet(Of Integer) = CT.brokenTriangles(pNodeIDs.ToArray, myx, myy)
        If brkn.Count = 0 Then pCartNodesChanged = True

        Return brkn 'Returns Nothing if no good solution found
    End Function

    ''' <summary>
    ''' Map-only solution. Each node's cartogram-subset position is taken back through the cage (DT
    ''' to OT). If it lands inside a cartogram-subset triangle, it is carried onto CTw, which is
    ''' built from MT here. Perimeter map nodes and misses keep their MT coordinates.
    ''' </summary>
    Function solveSimpleMapB() As SortedSet(Of Integer)
        '--------------------------------------------------------------------------------------------------
        'v2: uses shape metrics to adjust new map locations

        pMapNodesChanged = False
        pCartNodesChanged = False

        Dim CTw As cTriangularNetwork = MT.subsetByNodes(pNodeIDs, True)
        Dim TTw As cTriangularNetwork = CT.subsetByNodes(pNodeIDs, True)

        pMapNodeLocs = New List(Of Coordinate)
        For i As Integer = 0 To pNodeIDs.Count - 1
            ' Subset node i is used as pNodeIDs(i), so the subset must number its nodes in
            ' pNodeIDs order.
            Dim nid As Integer = i

            Dim orig As Coordinate = TTw.nodeCoordinate(nid)

            Dim tc As Coordinate = cCartogramUtils.transform(orig, DT, OT, -1, 0.00000001)
            Dim fc As Coordinate

            Dim fix As Boolean = True
            If MT.nodePolyIDs(pNodeIDs(i)).Contains(-1) Then
                'perimeter node on map; don't attempt to use cartogram solution points
                fix = False
            Else
                'check if the initial cartogram solution point for pNodeIDs(i) is pip with TT triangles
                Dim cTri As Integer = TTw.TriangleContainingPoint(tc.X, tc.Y, 0.00000001, -1)
                If cTri = -1 Then
                    fix = False
                End If
            End If

            If fix Then
                'move node to map coord based on orig location after moving to cartogram location
                fc = cCartogramUtils.transform(tc, TTw, CTw, -1, 0.00000001)

            Else
                'reset to original MT coordinate:
                Dim myCoord As Coordinate = MT.nodeCoordinate(pNodeIDs(i))
                fc = New Coordinate(myCoord.X, myCoord.Y)
            End If

            pMapNodeLocs.Add(New Coordinate(fc)) '<--- original destination
        Next

        pMapNodesChanged = True

        Dim myx(pMapNodeLocs.Count - 1) As Double
        Dim myy(pMapNodeLocs.Count - 1) As Double

        For i = 0 To pMapNodeLocs.Count - 1
            myx(i) = pMapNodeLocs(i).X
            myy(i) = pMapNodeLocs(i).Y
        Next

        Return MT.brokenTriangles(pNodeIDs.ToArray, myx, myy) 'Returns Nothing if no good solution found

    End Function

    ''' <summary>
    ''' Each node keeps its barycentric weights. Its CTw position is located in TTw, the cartogram
    ''' subset moved through the cage, and the same weights are applied to triangle myT of MTw. The
    ''' three subsets must share triangle IDs and vertex order.
    ''' </summary>
    Function solveSimpleMap() As SortedSet(Of Integer)
        'refined solve map: each node keeps the same barycentric coordinates in its
        'cartogram triangle when moved back to its map triangle

        'OT, DT represent relation of working node set to cages
        'TTw, CTw represent composite maps and cartograms

        '--------------------------------------------------------------------------------------------------
        pMapNodesChanged = False
        pCartNodesChanged = False

        'these are the working node sets operated on (apply); they are relevant slices of active tins.
        Dim MTw As cTriangularNetwork = MT.subsetByNodes(pNodeIDs, True)
        Dim CTw As cTriangularNetwork = CT.subsetByNodes(pNodeIDs, True)

        'this must remain with the working node set in order to establish the scale of the cartogram tin
        Dim TTw As cTriangularNetwork = CT.subsetByNodes(pNodeIDs, True)

        'translate each nodecoord in TTw to the cage coordinate system
        For c = 0 To TTw.numNodes - 1
            Dim v As Coordinate = TTw.nodeCoordinate(c)
            Dim p As Coordinate = cCartogramUtils.transform(v, OT, DT, -1, 0.00000001)
            TTw.moveNode(c, p.X, p.Y, False, True, False, False)
        Next
        TTw.updateNodeIndex(False) 'in case moveNode is called again...

        pMapNodeLocs = New List(Of Coordinate)
        'just find barycentric coordinates of each point in its cart tri, then replace that point with the bary coord equivalent pt in the map tri

        For k As Integer = 0 To pNodeIDs.Count - 1
            Dim thisP As Coordinate = CTw.nodeCoordinate(k)
            Dim myT As Integer = TTw.TriangleContainingPoint(thisP.X, thisP.Y, 0.00000001, -1)

            Dim poly1 As PointF() = TalneTro.dsUtils.conversion.pointFArray(TTw.polyNodeCoords(myT)) 'within cart-based subset of nodes
            Dim wts() As Double = TalneTro.Spatial.BKGeom.EuclideanToBarycentric(New PointF(CSng(thisP.X), CSng(thisP.Y)), poly1)

            'move to map location, same barycentric coordinates within the relevant triangle
            Dim poly2 As PointF() = TalneTro.dsUtils.conversion.pointFArray(MTw.polyNodeCoords(myT)) '<--- based on map node coordinates in map
            Dim newMapLoc As PointF = TalneTro.Spatial.BKGeom.BarycentricToEuclidean(wts, poly2)

            pMapNodeLocs.Add(New Coordinate(newMapLoc.X, newMapLoc.Y))
        Next

        pMapNodesChanged = True
        '-----------------------------------

        Dim myx(pMapNodeLocs.Count - 1) As Double
        Dim myy(pMapNodeLocs.Count - 1) As Double

        For i = 0 To pMapNodeLocs.Count - 1
            myx(i) = pMapNodeLocs(i).X
            myy(i) = pMapNodeLocs(i).Y
        Next

        Return MT.brokenTriangles(pNodeIDs.ToArray, myx, myy) 'Returns Nothing if no good solution found

    End Function

    ''' <summary>
    ''' Solves the cartogram first; the map is solved only if the cartogram has no broken triangles.
    ''' When the map result breaks, the cartogram flag is cleared, so apply moves neither side.
    ''' </summary>
    Function solveSimpleBoth() As SortedSet(Of Integer)
        'Does not allow for broken triangles in either map or cartogram tins

        '(1) Obtain unbroken Cartogram transform; find existing broken triangles,
        '(2) create new map points by reverse-transforming cartogram triangles that contain broken triangles.
        '(3) find cartogram points within these triangles,
        '(4) move these points back to the map
        '(5) Save these coordinates and return set of broken triangles (back triangles can occur here); this is the solution.

        'move cartogram points
        Dim T1brokenTris As SortedSet(Of Integer) = solveSimpleCartogram()
        If T1brokenTris.Count = 0 Then
            'for each node, reproject to map and record location
            pMapNodeLocs = New List(Of Coordinate)
            Dim triHint As Integer = -1
            For Each c As Coordinate In pCartNodeLocs
                Dim imC As Coordinate = pBaseTransform.transformCoordinate(c, triHint, 0.00000001, True)

                pMapNodeLocs.Add(imC)
            Next

            Dim myx(pMapNodeLocs.Count - 1) As Double
            Dim myy(pMapNodeLocs.Count - 1) As Double

            For i = 0 To pMapNodeLocs.Count - 1
                myx(i) = pMapNodeLocs(i).X
                myy(i) = pMapNodeLocs(i).Y
            Next

            T1brokenTris = MT.brokenTriangles(pNodeIDs.ToArray, myx, myy)

            If T1brokenTris.Count = 0 Then
                pMapNodesChanged = True
            Else
                ' Clears the flag solveSimpleCartogram set, so a broken map also discards the
                ' cartogram move.
                pCartNodesChanged = False
            End If

        End If

        Return T1brokenTris


    End Function

    ''' <summary>
    ''' Same scheme as solveOptimalCartogram with the roles swapped. Rows come from destPt located
    ''' in CT, targets are origPt carried from CT onto MT, and fixed nodes keep their MT
    ''' coordinates.
    ''' </summary>
    Function solveOptimalMap() As SortedSet(Of Integer)
        pMapNodesChanged = False
        pCartNodesChanged = False

        ' With no valid nodes there is nothing to solve, as in solveOptimalCartogram.
        If validNodeIDs.Count = 0 Then Return Nothing

        'deformation mat, from source points moved onto the map
        Dim dX As New DenseMatrix(origPt.Count, 2)
        Dim mapPts() As PointF = cCartogramUtils.transform(origPt, CT, MT, -1, 0.00000001)
        For k As Integer = 0 To mapPts.Count - 1
            dX.SetRow(k, New Double() {mapPts(k).X, mapPts(k).Y})
        Next

        Dim E As New DenseMatrix(destPt.Count, validNodeIDs.Count)

        For i As Integer = 0 To destPt.Count - 1 'for pts
            Dim ar(validNodeIDs.Count - 1) As Double 'for columns; initialized to 0.0 for each pt

            For j As Integer = 0 To validNodeIDs.Count - 1
                ar(j) = 0.0
            Next

            Dim pt As PointF = destPt(i)
            Dim TID As Integer = CT.TriangleContainingPoint(pt.X, pt.Y, 0.00000001, -1)

            If TID > -1 Then

                Dim nIDs As List(Of Integer) = CT.polyNodeIDs(TID)
                Dim nodesInTri As New List(Of PointF)
                Dim E_ids As New List(Of Integer)
                Dim nodeVec As New List(Of Coordinate)

                For k As Integer = 0 To 2
                    Dim nid As Integer = nIDs(k)
                    If pNodeIDs.Contains(nid) Then
                        Dim mc As Coordinate = CT.nodeCoordinate(nid)
                        ' A fixed node is held at its map coordinate, the space of the targets.
                        nodeVec.Add(MT.nodeCoordinate(nid))
                        nodesInTri.Add(New PointF(mc.X, mc.Y))
                        If validNodeIDs.Contains(nid) Then
                            E_ids.Add(validNodeLookup(nid))
                        Else
                            E_ids.Add(-1)
                        End If
                    End If
                Next

                Dim Wts() As Double
                If nodesInTri.Count = 3 Then
                    Wts = TalneTro.Spatial.BKGeom.EuclideanToBarycentric(pt, nodesInTri(0), nodesInTri(1), nodesInTri(2))
                ElseIf nodesInTri.Count = 2 Then
                    Dim pr As Double = TalneTro.Spatial.BKGeom.lineProportion(TalneTro.Spatial.BKGeom.geo(nodesInTri(0)), _
                                                                                TalneTro.Spatial.BKGeom.geo(nodesInTri(1)), _
                                                                                TalneTro.Spatial.BKGeom.geo(pt))
                    Wts = New Double() {1 - pr, pr}
                    ' The two-vertex case is reported but still solved with edge weights.
                    MsgBox("a point is outside of working node list")
                Else
                    MsgBox("Error in cage transform: point located outside of working triangles.")
                    Return Nothing
                End If

                Dim rowA() As Double = dX.Row(i).ToArray
                Dim disp As Boolean = False
                For j As Integer = 0 To nodesInTri.Count - 1
                    If E_ids(j) <> -1 Then
                        ar(E_ids(j)) = Wts(j)
                    Else
                        rowA(0) = rowA(0) - Wts(j) * nodeVec(j).X
                        rowA(1) = rowA(1) - Wts(j) * nodeVec(j).Y
                        disp = True
                    End If
                Next

                E.SetRow(i, ar)

                If disp Then
                    dX.SetRow(i, rowA)
                End If

            End If

        Next
        '------------------------------------
        'Solve for points:

        Dim X As Matrix(Of Double)

        Dim solveBy As String = "cholesky" 'or "normal equations"
        If solveBy = "normal equations" Then
            Dim A = E.Transpose.Multiply(E)
            Dim b = E.Transpose.Multiply(dX)

            X = A.Solve(b)
        End If

        If solveBy = "cholesky" Then
            Dim A = E.Transpose.Multiply(E)
            Dim chol = A.Cholesky
            Dim b = E.Transpose.Multiply(dX)

            X = chol.Solve(b)
        End If

        pMapNodeLocs = New List(Of Coordinate)
        For i As Integer = 0 To pNodeIDs.Count - 1
            If validNodeIDs.Contains(pNodeIDs(i)) Then
                Dim j As Integer = validNodeLookup(pNodeIDs(i))

                Dim v As Vector(Of Double) = X.Row(j)
                pMapNodeLocs.Add(New Coordinate(v(0), v(1)))
            Else
                Dim myMapCoord As Coordinate = MT.nodeCoordinate(pNodeIDs(i))
                pMapNodeLocs.Add(New Coordinate(myMapCoord.X, myMapCoord.Y))
            End If
        Next

        '-----------------------------------------------

        'check for back triangles:
        Dim myx(pMapNodeLocs.Count - 1) As Double
        Dim myy(pMapNodeLocs.Count - 1) As Double

        For i = 0 To pMapNodeLocs.Count - 1
            myx(i) = pMapNodeLocs(i).X
            myy(i) = pMapNodeLocs(i).Y
        Next

        Dim brkn As SortedSet(Of Integer) = MT.brokenTriangles(pNodeIDs.ToArray, myx, myy)
        If brkn.Count = 0 Then pMapNodesChanged = True

        Return brkn 'Returns Nothing if no good solution found
    End Function

#End Region

#Region "supporting functions"
    Private Sub unravel(ByRef bt As SortedSet(Of Integer), ByVal onCartogram As Boolean)
        For Each t As Integer In bt
            fix(t, onCartogram)
        Next
    End Sub

    ''' <summary>
    ''' Reshapes one triangle on the chosen TIN from the proposed locations, not the current TIN
    ''' coordinates. The vertex opposite the longest edge goes to a point at height H from that
    ''' edge, and is written back through setMoveCoord.
    ''' </summary>
    Private Sub fix(ByVal t As Integer, ByVal onCartogram As Boolean)

        Dim tin As cTriangularNetwork
        If onCartogram Then
            tin = CT
        Else
            tin = MT
        End If

        Dim nodesInCart As List(Of Integer) = tin.polyNodeIDs(t)
        Dim nodesInMap(2) As PointF
        Dim nodesX(2) As Double
        Dim nodesY(2) As Double

        For i As Integer = 0 To 2
            ' getCoord's onMap is the inverse of onCartogram. afterAdjustment True reads
            ' pMapNodeLocs or pCartNodeLocs, so that list must already be filled.
            nodesInMap(i) = getCoord(nodesInCart(i), Not onCartogram, True)
            nodesX(i) = nodesInMap(i).X
            nodesY(i) = nodesInMap(i).Y
        Next
        tin.nodeCoordinates(nodesInCart)

        '1. IDENTIFY THE LONGEST EDGE OF THIS TRIANGLE.
        Dim maxI As Integer = -1
        Dim maxD As Double = -1

        For i As Integer = 0 To 2
            Dim nextPt As PointF
            If i < 2 Then
                nextPt = nodesInMap(i + 1)
            Else
                nextPt = nodesInMap(0)
            End If
            Dim dist As Double = TalneTro.Spatial.BKGeom.distance(nodesInMap(i), nextPt)
            If dist > maxD Then
                maxD = dist
                maxI = i
            End If
        Next
        ' No edge has a length when the proposed nodes have overflowed Single: the triangle stays.
        If maxI = -1 Then Return

        'We will find P2', P2'' :
        Dim I1 As Integer = maxI - 1
        If I1 = -1 Then I1 = 2
        Dim P1, P2, G1 As PointF
        Dim T1 As Integer
        Dim F1 As geoPoint
        G1 = nodesInMap(I1)
        T1 = nodesInCart(I1)
        P1 = nodesInMap((I1 + 1) Mod 3)
        P2 = nodesInMap((I1 + 2) Mod 3)

        F1 = TalneTro.Spatial.BKGeom.projectPointToLine(TalneTro.Spatial.BKGeom.geo(G1), TalneTro.Spatial.BKGeom.geo(P1), TalneTro.Spatial.BKGeom.geo(P2))
        tin.triangleShapeMetric(nodesX, nodesY)
        Dim sm As Double = tin.minShapeMetric

        '(2) Determine the optimal location of the moving point along moving line.
        '    The moving line is shifted parallel to the original segment P1P2,
        '    and the moving point of the pair P1P2 which results in the most
        '    regular triangle shape must be selected.
        Dim NewShapeMetric As Double = Math.Min(2 * sm, 1)
        ' Apex angle in degrees from the doubled shape metric, at most 1: 1 gives 60°, 0.5 gives
        ' 120°, 0 gives 180°. It is then turned into radians.
        Dim alpha As Double = (1 - NewShapeMetric) * 120 + 60
        alpha = (alpha * Math.PI) / 180
        Dim A As Double = TalneTro.Spatial.BKGeom.distance(P1, P2)
        ' Height of an isosceles triangle with base A and apex angle alpha. At 60°, H = A/(2·tan
        ' 30°) ≈ 0.866·A (equilateral). At 120°, H ≈ 0.289·A, and near 180° H falls toward 0.
        Dim H As Double = A / (2 * Math.Tan(alpha / 2))
        Dim dX As Double = P2.X - P1.X
        Dim dY As Double = P2.Y - P1.Y
        ' Q1 and Q2 are P1 and P2 shifted by H along (dY, -dX)/A, the unit normal to the right of
        ' P1→P2, so the moving line runs parallel to the longest edge.
        Dim Q1 As New geoPoint(P1.X + (H * dY) / A, P1.Y - (H * dX) / A)
        Dim Q2 As New geoPoint(P2.X + (H * dY) / A, P2.Y - (H * dX) / A)
        ' The apex keeps its place along the edge: alpha1 is where its foot F1 falls on P1P2, and
        ' the same proportion is reused on Q1Q2.
        Dim alpha1 As Double = TalneTro.Spatial.BKGeom.lineProportion(TalneTro.Spatial.BKGeom.geo(P1), TalneTro.Spatial.BKGeom.geo(P2), TalneTro.Spatial.BKGeom.geo(F1.X, F1.Y))
        Dim Q As geoPoint = TalneTro.Spatial.BKGeom.moveAlongLine(Q1, Q2, alpha1)

        setMoveCoord(T1, Q, Not onCartogram)

    End Sub

    ''' <summary>
    ''' Returns every node of fromTIN plus midPointsPerEdge evenly spaced points per edge, numNodes
    ''' + numEdges × midPointsPerEdge points in all. Zero or less gives the nodes only. Coordinates
    ''' are narrowed to Single.
    ''' </summary>
    Public Function sampleEdgePoints(ByVal fromTIN As cTriangularNetwork, _
                                        Optional midPointsPerEdge As Integer = 1) As List(Of PointF)

        Dim pX As New List(Of PointF)
        'all the node coordinates
        For i As Integer = 0 To fromTIN.numNodes - 1
            Dim c As Coordinate = fromTIN.nodeCoordinate(i)
            pX.Add(New PointF(CSng(c.X), CSng(c.Y)))
        Next

        If midPointsPerEdge > 0 Then
            'and linearly sampled edgePoints, halfway by default
            'e.g., 1 new sampled point results in 50% proportion; 2 new points yield 1/3 and 2/3, all linearly sampled
            Dim prp As Double = midPointsPerEdge + 1
            With fromTIN
                For i As Integer = 0 To .numEdges - 1
                    Dim startC As Coordinate = .nodeCoordinate(.FromNode(i))
                    Dim endC As Coordinate = .nodeCoordinate(.ToNode(i))
                    For j As Integer = 1 To midPointsPerEdge
                        Dim r As Double = j / prp
                        pX.Add(New PointF(CSng(startC.X + r * (endC.X - startC.X)), _
                                          CSng(startC.Y + r * (endC.Y - startC.Y))))
                    Next
                Next
            End With
        End If

        Return pX

    End Function

    ''' <summary>
    ''' One two-vertex line per point, running from the point to its image through pCage.
    ''' </summary>
    Public Function movementVectors(ByVal fromPts As List(Of PointF)) As List(Of DotSpatial.Data.Feature)

        'convert fromPts to map coordinates:
        Dim vect As New List(Of DotSpatial.Data.Feature)
        For Each P As PointF In fromPts

            Dim p1 As New Coordinate(P.X, P.Y)
            Dim triHint As Integer = -1
            Dim p2 As Coordinate = pCage.transformCoordinate(p1, triHint, 0.00000001, False) 'from cage cartogram onto the cage map
            Dim cds As New List(Of Coordinate)
            cds.Add(p1)
            cds.Add(p2)
            Dim F As New DotSpatial.Data.Feature(FeatureType.Line, cds)
            vect.Add(F)

        Next

        Return vect

    End Function

    ''' <summary>
    ''' Collects the CT nodes inside the cage perimeter (the outer face of TT). It then grows the
    ''' set across border triangles that still touch the cage and adds bufferBy rings of neighbors;
    ''' 0 adds none.
    ''' </summary>
    Public Shared Function workingNodes(ByVal CT As cTriangularNetwork, ByVal TT As cTriangularNetwork, Optional ByVal bufferBy As Integer = 1) As SortedSet(Of Integer)

        'Perimeter of target TIN border polygon:
        Dim perim As List(Of Integer) = TT.polyNodeIDs(-1)
        perim.Reverse()

        Dim CPts As Coordinate() = TT.nodeCoordinates(perim)
        Dim lCpts As New LinearRing(CPts)
        Dim pCpts As New Polygon(lCpts)

        Dim llCpts As IEnumerable(Of geoPoint) = TalneTro.dsUtils.conversion.geoList(CPts)

        'Initialize sorted list of solution nodes.
        Dim sNIDs As New SortedSet(Of Integer) '<--- returned later

        Dim limG As IEnumerable(Of geoPoint) = TalneTro.Spatial.BKGeom.extentCorners(llCpts)

        Dim bx As SpatialIndexing.twoDTree.Box
        bx.Left = limG(0).X
        bx.Bottom = limG(0).Y
        bx.Right = limG(1).X
        bx.Top = limG(1).Y

        CT.updateNodeIndex(False)
        ' The bounding-box query narrows the candidates before the exact point-in-polygon test.
        Dim gids As List(Of Integer) = CT.ptIndex.nodesInBox(bx, False)

        For Each gid As Integer In gids
            'does this point lie in the polygon? If so, add it!
            Dim pcrd As Coordinate = CT.nodeCoordinate(gid)
            If TalneTro.Spatial.BKGeom.pointInPolygon(New geoPoint(pcrd.X, pcrd.Y), llCpts) = True Then
                sNIDs.Add(gid)
            End If
        Next

        'peripheral nodes: solution nodes with a neighbor outside the solution set
        Dim PerifP As New SortedSet(Of Integer)
        For Each p As Integer In sNIDs
            Dim found As Boolean = False
            Dim surr As List(Of Integer) = CT.surroundingNodes(p)
            For Each n As Integer In surr
                If Not found Then
                    If Not sNIDs.Contains(n) Then
                        PerifP.Add(p)
                        found = True
                    End If
                End If
            Next
        Next

        'grow the solution set across triangles at peripheral nodes that intersect the perimeter polygon
        Do While PerifP.Count > 0
            ' Takes the smallest queued ID.
            Dim v As Integer = PerifP(0)
            PerifP.Remove(v)
            Dim pl As List(Of Integer) = CT.nodePolyIDs(v)
            For Each t As Integer In pl
                If t > -1 Then
                    Dim tn As List(Of Integer) = CT.polyNodeIDs(t)
                    Dim outside As New List(Of Integer)
                    For Each n As Integer In tn
                        If Not sNIDs.Contains(n) Then
                            outside.Add(n)
                        End If
                    Next
                    If outside.Count > 0 Then
                        Dim tCrds As Coordinate() = CT.nodeCoordinates(tn)
                        Dim tRing As New LinearRing(tCrds)
                        If (New Polygon(tRing)).Intersects(pCpts) Then
                            For Each n As Integer In outside
                                sNIDs.Add(n)
                                PerifP.Add(n)
                            Next
                        End If
                    End If
                End If
            Next
        Loop

        'pad the set by bufferBy rings of neighbors
        For i As Integer = 1 To bufferBy
            Dim nids As SortedSet(Of Integer) = CT.nodeNeighborIDs(sNIDs, Nothing)
            sNIDs.UnionWith(nids)
        Next

        Return sNIDs

    End Function

    ''' <summary>
    ''' Alternative to workingNodes: it keeps adding any neighbor whose ring of surrounding nodes
    ''' intersects the cage polygon until a pass adds nothing.
    ''' </summary>
    Public Function workingNodes_smart(ByVal CT As cTriangularNetwork, ByVal TT As cTriangularNetwork, Optional ByVal bufferBy As Integer = 1) As SortedSet(Of Integer)

        'just look for polygons touching the working polygon and add indiscriminately,
        'repeat until no new polys are found
        '-----------------------------------------

        'Perimeter of target TIN border polygon:
        Dim perim As List(Of Integer) = TT.polyNodeIDs(-1)
        perim.Reverse()

        ' One extra slot repeats the first node to close the ring, so 4 perimeter nodes give 5
        ' coordinates.
        Dim pp(perim.Count) As Coordinate 'close the polygon
        For i As Integer = 0 To perim.Count
            Dim imod As Integer = i
            If i = perim.Count Then imod = 0
            Dim c As Coordinate = TT.nodeCoordinate(perim(imod))
            pp(i) = New Coordinate(c.X, c.Y)
        Next
        Dim lr As New LinearRing(pp)
        Dim mp As New Polygon(lr)

        'for initial clip:
        Dim ppGeos As IEnumerable(Of geoPoint) = TalneTro.dsUtils.conversion.geoList(pp)

        Dim ex As IEnumerable(Of geoPoint) = TalneTro.Spatial.BKGeom.extentCorners(ppGeos)

        Dim bx As SpatialIndexing.twoDTree.Box
        bx.Left = ex(0).X
        bx.Bottom = ex(0).Y
        bx.Right = ex(1).X
        bx.Top = ex(1).Y

        CT.updateNodeIndex(False)
        Dim initialSet As List(Of Integer) = CT.ptIndex.nodesInBox(bx, False)

        'clip to relevant pip nodes
        Dim pipNIDs As New SortedSet(Of Integer)
        For Each gid As Integer In initialSet
            Dim pcrd As Coordinate = CT.nodeCoordinate(gid) 'get coordinate of relevant global node
            If TalneTro.Spatial.BKGeom.pointInPolygon(New geoPoint(pcrd.X, pcrd.Y), ppGeos) = True Then
                pipNIDs.Add(gid) 'this is the initial PIP node set; add to solution set
            End If
        Next

        Dim testCset As SortedSet(Of Integer) = CT.nodeNeighborIDs(pipNIDs, Nothing)
        Dim nodeSet As New SortedSet(Of Integer)
        Dim undec As List(Of Integer) = pipNIDs.Union(testCset).ToList
        For Each n As Integer In undec
            nodeSet.Add(n)
        Next
        '----------------------------

        Dim addedPoly As Boolean = False
        Do
            addedPoly = False

            testCset = CT.nodeNeighborIDs(nodeSet, Nothing) 'all immediate neighbors of working node set

            For Each nid As Integer In testCset
                CT.nodePolyIDs(nid).Contains(-1)

                'is the polygon of surrounding nodes within perimeter?
                Dim surr As List(Of Integer) = CT.surroundingNodes(nid)

                Dim cNodes As New List(Of Coordinate)
                For Each sn As Integer In surr
                    Dim crd As Coordinate = CT.nodeCoordinate(sn)
                    cNodes.Add(New Coordinate(crd.X, crd.Y))
                Next
                Dim cLR As New LinearRing(cNodes)
                Dim cPoly As New Polygon(cLR)

                If mp.Intersects(cPoly) Then
                    nodeSet.Add(nid)
                    addedPoly = True
                End If
            Next
        Loop While addedPoly

        For i As Integer = 1 To bufferBy
            'additional padding takes in neighbor nodes
            Dim nbIDs As SortedSet(Of Integer) = CT.nodeNeighborIDs(nodeSet, Nothing)
            nodeSet.UnionWith(nbIDs)
        Next

        Return nodeSet


    End Function

    ''' <summary>
    ''' Mean of the map and cartogram changes in per-node angle spread. A side without a solution
    ''' counts as 0 but still halves the sum, so a map change of 0.04 alone gives 0.02.
    ''' </summary>
    Public Function tensionChange() As Double
        'get an outward perimeter tension index
        'calculated as difference between angle spread before and after adjustment
        'if these transition angles are off, triangles may fold

        Dim MapSD As Double
        Dim mapSD_post As Double
        Dim cartSD As Double
        Dim cartSD_post As Double
        Dim cSum As Double
        Dim mSum As Double

        If pMapNodesChanged = True Then
            MapSD = meanAngleSD(True, False)
            mapSD_post = meanAngleSD(True, True)
            mSum = mapSD_post - MapSD
        Else
            mSum = 0
        End If

        If pCartNodesChanged = True Then
            cartSD = meanAngleSD(False, False)
            cartSD_post = meanAngleSD(False, True)

            cSum = cartSD_post - cartSD
        Else
            cSum = 0
        End If

        Return (mSum + cSum) / 2
    End Function

    ''' <summary>
    ''' For each working node, takes the angles between consecutive neighbors from
    ''' MT.surroundingNodes, for map and cartogram alike, and averages their variance over nodes.
    ''' Angles 90, 90 and 180 give mean 120 and variance (900 + 900 + 3600)/3 = 1800.
    ''' </summary>
    Private Function meanAngleSD(ByVal onMap As Boolean, ByVal afterAdjustment As Boolean) As Double

        Dim meanAngle As Double 'output

        Dim angSDs As New List(Of Double) 'the mean of this list
        Dim angSDi As New List(Of Double) 'for a node i, loop through cNodes, calculating angle jik
        For Each pNodeID As Integer In pNodeIDs
            'X: the point base
            Dim X As PointF = getCoord(pNodeID, onMap, afterAdjustment)
            Dim cNodes As List(Of Integer) = MT.surroundingNodes(pNodeID)

            angSDi.Clear()
            For j As Integer = 0 To cNodes.Count - 1

                'neighbor points adjacent
                Dim y1 As Integer = cNodes(j)
                Dim l As Integer = j + 1
                If l = cNodes.Count Then l = 0
                Dim y2 As Integer = cNodes(l)

                'y1, y2 coordinates
                Dim Y1crd As PointF = getCoord(y1, onMap, afterAdjustment)
                Dim Y2crd As PointF = getCoord(y2, onMap, afterAdjustment)

                'angle
                Dim ang As Double = TalneTro.Spatial.BKGeom.angle(X.X, X.Y, Y1crd.X, Y1crd.Y, Y2crd.X, Y2crd.Y, False, False)
                angSDi.Add(ang)
            Next

            'get angSD from angSDi mean
            Dim angSDiMean As Double = angSDi.Average
            Dim angSD As Double = 0
            For Each v As Double In angSDi
                angSD = angSD + (v - angSDiMean) * (v - angSDiMean)
            Next

            ' Divides by the count and takes no square root.
            angSDs.Add(angSD / angSDi.Count)

        Next

        'Average SDs
        '----------------
        If angSDs.Count > 0 Then
            meanAngle = angSDs.Average
        Else
            meanAngle = 0.0
        End If

        Return meanAngle
    End Function

    ''' <summary>
    ''' Writes a proposed location by global node ID; IDs outside the working set are ignored.
    ''' </summary>
    Private Sub setMoveCoord(ByVal globalNodeID As Integer, ByVal toPT As geoPoint, ByVal onMap As Boolean)
        If pNodeIDLookup.ContainsKey(globalNodeID) Then

            Dim nid As Integer = pNodeIDLookup(globalNodeID)

            If onMap Then
                pMapNodeLocs(nid) = New Coordinate(toPT.X, toPT.Y)
            Else
                pCartNodeLocs(nid) = New Coordinate(toPT.X, toPT.Y)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Working nodes read their proposed location when afterAdjustment is True; all other nodes
    ''' read the current TIN coordinate. Values are narrowed to Single.
    ''' </summary>
    Private Function getCoord(ByVal globalNodeID As Integer, ByVal onMap As Boolean, ByVal afterAdjustment As Boolean) As PointF

        Dim c As Coordinate
        If onMap Then
            If afterAdjustment AndAlso pNodeIDs.Contains(globalNodeID) Then
                c = pMapNodeLocs(pNodeIDLookup(globalNodeID))
            Else
                c = MT.nodeCoordinate(globalNodeID)
            End If
        Else
            If afterAdjustment AndAlso pNodeIDs.Contains(globalNodeID) Then
                c = pCartNodeLocs(pNodeIDLookup(globalNodeID))
            Else
                c = CT.nodeCoordinate(globalNodeID)
            End If
        End If
        Return New PointF(CSng(c.X), CSng(c.Y))
    End Function

#End Region

    ''' <summary>
    ''' Runs solve() and apply(True), so the base transform's nodes are moved. Files written before
    ''' apply show the old state, and files written after it show the moved one.
    ''' </summary>
    Public Sub saveSnapshot(ByVal baseFile As String)
        '--------------------------------------------
        'Saves the following objects:
        solve()

        ' Strips the extension only when the last dot follows the last backslash. "d\run.shp"
        ' becomes "d\run", while "d.v\run" is kept.
        Dim strLoc As Integer = baseFile.LastIndexOf(".")
        Dim endLoc As Integer = baseFile.LastIndexOf("\")
        If strLoc > endLoc Then baseFile = Left(baseFile, strLoc)

        Dim f3 As String = baseFile & "_cartSrcEdges.shp"
        pCage.mapTIN.saveEdges(f3, True)

        Dim f4 As String = baseFile & "_cartSrcNodes.shp"
        pCage.mapTIN.saveNodes(f4, True)

        Dim f3a As String = baseFile & "_cartTrgEdges.shp"
        Dim f4a As String = baseFile & "_cartTrgNodes.shp"
        pCage.cartogramTIN.saveEdges(f3a, True)
        pCage.cartogramTIN.saveNodes(f4a, True)

        'map edges and nodes of the working node set
        Dim fileX As String
        Dim ctSubset As cTriangularNetwork = pBaseTransform.mapTIN.subsetByNodes(pNodeIDs, True)
        fileX = baseFile & "_mapEdges.shp"
        ctSubset.saveEdges(fileX, True)
        fileX = baseFile & "_mapNodes.shp"
        ctSubset.saveNodes(fileX, True)

        Dim f5, f6 As String
        Dim f5a, f6a As String
        Dim brks As SortedSet(Of Integer)

        If pMapNodesChanged Then

            Dim tvx() As PointF = TalneTro.dsUtils.conversion.pointFArray(pMapNodeLocs)
            Dim mvP1FS As FeatureSet = TalneTro.dsUtils.FS.pointFS(tvx)
            Dim mapNodes As FeatureSet = pBaseTransform.mapTIN.subsetByNodes(pNodeIDs, True).nodeFS

            Dim mapNodePts As New List(Of Coordinate)
            For Each f In mapNodes.Features
                mapNodePts.Add(f.Coordinates(0))
            Next

            Dim tbx() As PointF = TalneTro.dsUtils.conversion.pointFArray(mapNodePts)

            'map of movement vecs
            Dim mvF As FeatureSet = TalneTro.dsUtils.FS.moveVecFS(tbx, tvx)

            'version one on map
            mvP1FS.SaveAs(baseFile & "_mapAdjNodes_attempted.shp", True)
            mvF.SaveAs(baseFile & "_mapNodeAdjustment.shp", True)
        End If

        If pCartNodesChanged Then

            Dim tvx() As PointF = TalneTro.dsUtils.conversion.pointFArray(pCartNodeLocs)
            Dim mvP1FS As FeatureSet = TalneTro.dsUtils.FS.pointFS(tvx)
            Dim cartNodes As FeatureSet = pBaseTransform.cartogramTIN.subsetByNodes(pNodeIDs, True).nodeFS

            Dim cartNodesPts As New List(Of Coordinate)
            For Each f In cartNodes.Features
                cartNodesPts.Add(f.Coordinates(0))
            Next

            Dim tbx() As PointF = TalneTro.dsUtils.conversion.pointFArray(cartNodesPts)

            'map of movement vecs
            Dim mvF As FeatureSet = TalneTro.dsUtils.FS.moveVecFS(tbx, tvx)

            'version one on cart
            mvP1FS.SaveAs(baseFile & "_cartAdjNodes_attempted.shp", True)
            mvF.SaveAs(baseFile & "_cartNodeAdjustment.shp", True)
        End If

        'version two: actual coordinates at the map for cartogram nodes
        Dim ctSubsetCart As cTriangularNetwork = pBaseTransform.cartogramTIN.subsetByNodes(pNodeIDs, True)
        f5 = baseFile & "_cartEdges.shp"
        f6 = baseFile & "_cartNodes.shp"
        ctSubsetCart.saveEdges(f5, True)
        ctSubsetCart.saveNodes(f6, True)

        ' origPt is carried onto the map before the move and back again after apply below, so
        ' _cartActualMoveVecs shows where the samples really land.
        Dim mapSrc() As PointF = cCartogramUtils.transform(origPt, pBaseTransform.cartogramTIN, pBaseTransform.mapTIN, -1, 0.00000001)
        Dim FOmapSrc As FeatureSet = TalneTro.dsUtils.FS.pointFS(mapSrc)
        FOmapSrc.SaveAs(baseFile & "_mapSrcPts.shp", True)

        'Save Shapefiles:

        Dim origPTS As FeatureSet = TalneTro.dsUtils.FS.pointFS(origPt)
        Dim destPTS As FeatureSet = TalneTro.dsUtils.FS.pointFS(destPt)

        Dim mv As FeatureSet = TalneTro.dsUtils.FS.moveVecFS(origPt, destPt)

        origPTS.SaveAs(baseFile & "_cartSrcPts.shp", True)
        destPTS.SaveAs(baseFile & "_cartTrgDestPts.shp", True)
        mv.SaveAs(baseFile & "_cartTrgMoveVecs.shp", True)

        'Identify broken triangles:
        brks = apply(True)

        If brks.Count > 0 Then
            'show map broken triangles
            Dim mbx As SortedSet(Of Integer) = pBaseTransform.mapTIN.uniqueNodesAtTriangles(brks)
            Dim mtin As cTriangularNetwork = pBaseTransform.mapTIN.subsetByNodes(mbx.ToList, True)
            mtin.saveEdges(baseFile & "_mapBrokenTriangles.shp", True)
        End If

        Dim mapRes() As PointF = cCartogramUtils.transform(mapSrc, pBaseTransform.mapTIN, pBaseTransform.cartogramTIN, -1, 0.00000001)
        Dim FOMapRes As FeatureSet = TalneTro.dsUtils.FS.pointFS(mapRes)
        Dim mv2FS As FeatureSet = TalneTro.dsUtils.FS.moveVecFS(origPt, mapRes)

        FOMapRes.SaveAs(baseFile & "_cartActualDestPts.shp", True)
        mv2FS.SaveAs(baseFile & "_cartActualMoveVecs.shp", True)

        'Adjusted map tin after movement
        '-----------------------------
        Dim ctSubsetAdj As cTriangularNetwork = pBaseTransform.mapTIN.subsetByNodes(pNodeIDs, True)
        f5 = baseFile & "_mapAdjEdges.shp"
        f6 = baseFile & "_mapAdjNodes.shp"
        ctSubsetAdj.saveEdges(f5, True)
        ctSubsetAdj.saveNodes(f6, True)

        '----------------------------------
        'Final version: should be the same

        Dim ctSubsetCartAdj As cTriangularNetwork = pBaseTransform.cartogramTIN.subsetByNodes(pNodeIDs, True)
        f5a = baseFile & "_cartAdjEdges.shp"
        f6a = baseFile & "_cartAdjNodes.shp"
        ctSubsetCartAdj.saveEdges(f5a, True)
        ctSubsetCartAdj.saveNodes(f6a, True)

        MsgBox("Done saving snapshot.")
        '--------------------------------------------

    End Sub

End Class
