Imports System.Drawing
Imports TalneTro
Imports TalneTro.Feedback
Imports TalneTro.Spatial
Imports TalneTro.dsUtils
Imports DotSpatial.Controls
Imports DotSpatial.Data
Imports DotSpatial.Serialization
Imports DotSpatial.Topology
''' <summary>
''' Stores a doubly connected edge list (DCEL) data representation (see e.g. de Berg et al
''' (2010) Computational Geomerty). The edge list is stored as a shapefile with integer
''' fields that code the DCEL metadata for each edge/intersection. The node list
''' is compatible with network algorithms requiring nodes...distances, shortest paths, etc.
''' </summary>
Public Class DoublyConnectedEdgeList


    ''' <summary>
    ''' stores the edge information, all attributes ... and topology.
    ''' </summary>
    ''' <remarks>not exactly a DCEL as defined by Van Kruveld et al... but computationally equivalent.</remarks>
    Dim pEdgeFS As FeatureSet

    ''' <summary>
    ''' Stores the graph nodes ... derived directly from the geometry of the edge lines
    ''' Essentially for the set of non DAG edges we ask: what is the set of coordinates at the unconnected ends?...
    ''' the number of unique coordinates at the unconnected ends defines the (index approximated by coordinate unique index)
    ''' node set... The nodeFS has its coordinates set to a one-dimensional integer index ranging from 0 to numNodes-1
    ''' </summary>
    ''' <remarks>we don't actually save these nodes... just need their geometry and a unique index</remarks>
    Dim pNodeFS As FeatureSet

    Public Property nodeFS As DotSpatial.Data.FeatureSet
        Set(value As DotSpatial.Data.FeatureSet)
            pNodeFS = value
        End Set
        Get
            Return pNodeFS
        End Get
    End Property

    Public Property edgeFS As FeatureSet
        Set(value As FeatureSet)
            pEdgeFS = value
        End Set
        Get
            Return pEdgeFS
        End Get
    End Property

    Public Property prj As DotSpatial.Projections.ProjectionInfo
        Set(value As DotSpatial.Projections.ProjectionInfo)
            pPrj = value
            ' Either feature set may be absent; the projection is applied only to those that
            ' exist.
            If pEdgeFS IsNot Nothing Then
                pEdgeFS.Projection = pPrj
            End If
            If pNodeFS IsNot Nothing Then
                pNodeFS.Projection = pPrj
            End If
        End Set
        Get
            Return pPrj
        End Get
    End Property

    ''' <summary>
    ''' gets or sets the full list of null (the unbounded plane) polygon starting edges.
    ''' </summary>
    Public pNullPolyEdge As List(Of Integer)
    ''' <summary>
    ''' gets or sets the full list of polygon edge lists.
    ''' </summary>
    Public pPolyEdge() As List(Of Integer) 'pPolyEdge(i) is the polygon i starting edge 
    ''' <summary>
    ''' These are column positions in the edge DataTable, not field names.
    ''' </summary>
    Dim LField As Integer   'pEdgeFS field # where DCEL data stored
    Dim RField As Integer
    Dim FromField As Integer
    Dim ToField As Integer
    Dim NextForwardField As Integer
    Dim NextBackwardField As Integer

    ''' <summary>
    ''' The DCEL data is stored in the nodefs datatable ... the anyEdgeField = the field that 
    ''' has the edgeID for an edge containing the node specified in a particular row.
    ''' </summary>
    Dim anyEdgeField As Integer

    Dim pPrj As DotSpatial.Projections.ProjectionInfo   'used in polygon output

    Public DCELaccessTime As TimeSpan

    Public Sub New()
        pEdgeFS = New FeatureSet(FeatureType.Line)
        ' The returned array is in the fixed order LPoly, RPoly, FromNode, ToNode, NxtFwd,
        ' NxtBack, which c(0) to c(5) rely on.
        Dim c As Integer() = addEdgeDCELfields(pEdgeFS)
        LField = c(0)
        RField = c(1)
        FromField = c(2)
        ToField = c(3)
        NextForwardField = c(4)
        NextBackwardField = c(5)
        pEdgeFS.Name = "DCEL Edges"

        pNodeFS = New FeatureSet(FeatureType.Point)
        Dim d As Integer = 1
        anyEdgeField = FS.addField(pNodeFS, "AnyEdge", d)
        pNodeFS.Name = "DCEL Nodes"
    End Sub

    Public Shared Function addEdgeDCELfields(edgeTab As DataTable) As Integer()
        'returns the field ID numbers. The fields are added only if not present.
        Dim sampInt As Integer = 1

        'topological fields
        Dim indexLPolyField As Integer = FS.addField(edgeTab, "LPoly", sampInt)
        Dim indexRPolyField As Integer = FS.addField(edgeTab, "RPoly", sampInt)
        Dim indexFromNodeField As Integer = FS.addField(edgeTab, "FromNode", sampInt)
        Dim indexToNodeField As Integer = FS.addField(edgeTab, "ToNode", sampInt)
        Dim indexNextForwardField As Integer = FS.addField(edgeTab, "NxtFwd", sampInt)
        Dim indexNextBackwardField As Integer = FS.addField(edgeTab, "NxtBack", sampInt)

        Return {indexLPolyField, indexRPolyField, indexFromNodeField, indexToNodeField, indexNextForwardField, indexNextBackwardField}
    End Function
    Public Shared Function addEdgeDCELfields(edgeFS As FeatureSet) As Integer()
        Return addEdgeDCELfields(edgeFS.DataTable)
    End Function

    Public Sub initPolyStartEdges(maxPolyID As Integer)
        'initializes the acceptable range of polygon starting edge lists (set it to the area void polygon).
        '..and initializes polygon -1!
        pNullPolyEdge = New List(Of Integer)
        ' ReDim takes an upper bound, so valid polygon IDs are 0 to maxPolyID inclusive.
        ReDim pPolyEdge(maxPolyID)
        For i = 0 To maxPolyID
            pPolyEdge(i) = New List(Of Integer)
        Next
    End Sub
    Default Property polyStartEdgeList(polyID As Integer) As List(Of Integer)
        'a list of edges starting each polygon.  Area void (null) label is -1... empty list if no starting edges.
        Get
            ' The index is a polygon ID. Only -1 maps to the void list; any other negative value
            ' indexes the array and throws.
            If polyID = -1 Then
                Return Me.pNullPolyEdge
            Else
                Return Me.pPolyEdge(polyID)
            End If
        End Get
        Set(ByVal value As List(Of Integer))
            If polyID = -1 Then
                Me.pNullPolyEdge = value
            Else
                Me.pPolyEdge(polyID) = value
            End If
        End Set
    End Property

    Public Function addNode(nodeX As Double, nodeY As Double, anyEdge As Integer) As Integer
        'adds a node to Me.nodeFS and returns the indexID for the node ... the indexID is a derived quantity.
        'anyEdge = any edgeID with a topological connection to this node.
        Dim newNode As New Feature(New Coordinate(nodeX, nodeY))
        ' IDs are row positions, so the current count is the ID the new node will get. nodeEdge is
        ' set after AddFeature because the row must exist.
        Dim nodeID As Integer = Me.numNodes
        pNodeFS.AddFeature(newNode)
        Me.nodeEdge(nodeID) = anyEdge
        Return nodeID
    End Function

    ''' <summary>
    ''' This is where the next added node would have an index .... the nodeFS is just a possible
    ''' nodeID indexing numbering NODES by coordinates.
    ''' </summary>
    Public Function nextNodeID() As Integer
        ' IDs are row positions, so the next ID equals the current node count.
        Return Me.numNodes
    End Function

    Public Function addEdge(
               Edge As DotSpatial.Data.Feature,
               Optional LPoly As Integer = -1,
               Optional RPoly As Integer = -1,
               Optional FromNode As Integer = -1,
               Optional ToNode As Integer = -1,
               Optional NextForward As Integer = -1,
               Optional NextBackward As Integer = -1) As Integer
        'adds an edge feature to the FeatureSet and the topology
        'Returns the new edge's ID
        Dim newEdgeID As Integer = Me.numEdges
        ' A non-line feature is rejected before anything is added, and -1 is returned in place of
        ' an edge ID.
        If Edge.FeatureType <> FeatureType.Line Then Return -1
        Me.pEdgeFS.AddFeature(Edge)
        ' AddFeature appends one row, so numEdges-1 is the row just added, and it equals newEdgeID
        ' taken before the add.
        Dim EdgeRow As DataRow = Me.pEdgeFS.DataTable.Rows(Me.numEdges - 1)
        EdgeRow(LField) = LPoly
        EdgeRow(RField) = RPoly
        EdgeRow(FromField) = FromNode
        EdgeRow(ToField) = ToNode
        EdgeRow(NextForwardField) = NextForward
        EdgeRow(NextBackwardField) = NextBackward
        Return newEdgeID
    End Function
    Public Function addPolygon(edgeList As IEnumerable(Of Integer)) As Integer
        'adds a polygon given its list of starting edges
        'Returns the new polygonID
        Dim newID As Integer
        If pPolyEdge Is Nothing Then
            newID = 0
        Else
            newID = pPolyEdge.Length
        End If
        ' ReDim Preserve keeps the existing start lists. Example: with 3 polygons, newID is 3 and
        ' the array grows to length 4.
        ReDim Preserve pPolyEdge(newID)
        pPolyEdge(newID) = edgeList.ToList
        Return newID

    End Function
    Protected Friend Sub deleteLastNode()
        ' Only the last node, edge or polygon can be removed. Removing any other would shift the
        ' row positions that serve as IDs.
        Me.pNodeFS.Features.RemoveAt(Me.numNodes - 1)
    End Sub
    Protected Friend Sub deleteLastPolygon()
        ' Keeps indices 0 to numPolys-2. Example: 5 polygons become 4.
        ReDim Preserve Me.pPolyEdge(Me.numPolys - 2)
    End Sub
    Protected Friend Sub deleteLastEdge()
        pEdgeFS.RemoveShapeAt(Me.numEdges - 1)
    End Sub

    Property polyEdges(polyID As Integer) As IEnumerable(Of Integer)
        'a list of polygon edge IDs.
        Get
            Return Me.pPolyEdge(polyID)
        End Get
        Set(ByVal value As IEnumerable(Of Integer))
            ' IDs below -1 are ignored by the setter, but the getter reads the array directly and
            ' so has no -1 case.
            If polyID > -1 Then
                Me.pPolyEdge(polyID) = value.ToList
            ElseIf polyID = -1 Then
                pNullPolyEdge = value.ToList
            End If
        End Set
    End Property
    Property nodeEdge(nodeID As Integer) As Integer
        'records a single edge that connects to this node.
        Get
            Return Me.pNodeFS.DataTable.Rows(nodeID).Item(anyEdgeField)
        End Get
        Set(value As Integer)
            Me.pNodeFS.DataTable.Rows(nodeID).Item(anyEdgeField) = value
        End Set
    End Property

    Private Property DCELVal(edgeID As Integer, fieldNum As Integer) As Integer
        Get
            Return CType(pEdgeFS.DataTable.Rows(edgeID).Item(fieldNum), Integer)
        End Get
        Set(ByVal newValue As Integer)
            Me.pEdgeFS.DataTable.Rows(edgeID).Item(fieldNum) = newValue
        End Set
    End Property
    ''' <summary>
    ''' Goes through the range-checked setters, so an out-of-range edgeID writes nothing.
    ''' </summary>
    Sub setDCEL(edgeID As Integer, from_node As Integer, to_node As Integer, left_poly As Integer, right_poly As Integer, next_forward As Integer, next_backward As Integer)
        'all edge numbers & node numbers start with 0
        'the left & right poly numbers can be negative: negative polygon IDs are used to show void polygonal areas
        Me.FromNode(edgeID) = from_node
        Me.ToNode(edgeID) = to_node
        Me.LPoly(edgeID) = left_poly
        Me.RPoly(edgeID) = right_poly
        Me.NextForward(edgeID) = next_forward
        Me.NextBackward(edgeID) = next_backward
    End Sub
    Public Property LPoly(edgeID As Integer) As Integer
        'polygon the edge is pointing to AND pointing from.
        Get
            ' An out-of-range edgeID reads as -1, the same value used for the void polygon and for
            ' "no edge/node". The setter silently does nothing.
            If edgeID < 0 Or edgeID >= Me.numEdges Then Return -1
            Return CType(pEdgeFS.DataTable.Rows(edgeID).Item(LField), Integer)
        End Get
        Set(value As Integer)
            If edgeID < 0 Or edgeID >= Me.numEdges Then Exit Property
            pEdgeFS.DataTable.Rows(edgeID).Item(LField) = value
        End Set
    End Property

    Property RPoly(edgeID As Integer) As Integer
        'polygon being pointed from.
        Get
            If edgeID < 0 Or edgeID >= Me.numEdges Then Return -1
            Return CType(pEdgeFS.DataTable.Rows(edgeID).Item(RField), Integer)
        End Get
        Set(value As Integer)
            If edgeID < 0 Or edgeID >= Me.numEdges Then Exit Property
            pEdgeFS.DataTable.Rows(edgeID).Item(RField) = value
        End Set
    End Property
    Property FromNode(edgeID As Integer) As Integer
        'each edge runs from a starting node to a finishing node.
        Get
            If edgeID < 0 Or edgeID >= Me.numEdges Then Return -1
            Return CType(pEdgeFS.DataTable.Rows(edgeID).Item(FromField), Integer)
        End Get
        Set(value As Integer)
            If edgeID < 0 Or edgeID >= Me.numEdges Then Exit Property
            pEdgeFS.DataTable.Rows(edgeID).Item(FromField) = value
        End Set
    End Property
    Property ToNode(edgeID As Integer) As Integer
        'each edge runs from a starting node to a finishing node.
        Get
            If edgeID < 0 Or edgeID >= Me.numEdges Then Return -1
            Return CType(pEdgeFS.DataTable.Rows(edgeID).Item(ToField), Integer)
        End Get
        Set(value As Integer)
            If edgeID < 0 Or edgeID >= Me.numEdges Then Exit Property
            pEdgeFS.DataTable.Rows(edgeID).Item(ToField) = value
        End Set
    End Property
    Property NextForward(edgeID As Integer) As Integer
        'Next edgeID going forward along the ToNode with its RIGHT polygon to the left.
        'i.e. going forward around the LEFT polygon.
        Get
            If edgeID < 0 Or edgeID >= Me.numEdges Then Return -1
            Return CType(pEdgeFS.DataTable.Rows(edgeID).Item(NextForwardField), Integer)
        End Get
        Set(value As Integer)
            If edgeID < 0 Or edgeID >= Me.numEdges Then Exit Property
            pEdgeFS.DataTable.Rows(edgeID).Item(NextForwardField) = value
        End Set
    End Property
    Property NextBackward(edgeID As Integer) As Integer
        'Next edgeID going backward around the LEFT polygon.
        'i.e. going backward around the polygon with its RIGHT side on the left.
        Get
            If edgeID < 0 Or edgeID >= Me.numEdges Then Return -1
            Return CType(pEdgeFS.DataTable.Rows(edgeID).Item(NextBackwardField), Integer)
        End Get
        Set(value As Integer)
            If edgeID < 0 Or edgeID >= Me.numEdges Then Exit Property
            pEdgeFS.DataTable.Rows(edgeID).Item(NextBackwardField) = value
        End Set
    End Property
    Public ReadOnly Property numNodes As Integer
        Get
            ' -1 signals a missing feature set rather than an empty one.
            If pNodeFS Is Nothing Then Return -1
            Return Me.pNodeFS.NumRows
        End Get
    End Property
    Public ReadOnly Property numEdges As Integer
        Get
            If pEdgeFS Is Nothing Then Return -1
            Return Me.pEdgeFS.NumRows
        End Get
    End Property


    Public Function polyNodeIDs(polyID As Integer) As List(Of Integer)
        'Returns a list of nodeIDs ordered clockwise (positive polygon) round the polygon. 
        'The first nodeID is the same as the last.
        Dim eIDs As List(Of Integer) = Me.polyEdgeIDs(polyID)
        If eIDs Is Nothing Then Return Nothing
        Dim nIDs As New List(Of Integer)
        For Each eID In eIDs
            ' Adds one node per directed edge, where that edge starts going round polyID. A
            ' polygon bounded by three edges yields three node IDs, and nodes of hole rings follow
            ' those of the outer ring.
            nIDs.Add(Me.edgeStartNodeID(eID, polyID))
        Next
        Return nIDs
    End Function
    Public Function polyNodeCoords(polyID As Integer) As List(Of DotSpatial.Topology.Coordinate)
        Dim Coords As List(Of Coordinate) = New List(Of Coordinate)
        Dim nIDs As List(Of Integer) = Me.polyNodeIDs(polyID)
        For Each nID In nIDs
            Dim NC As Coordinate = nodeCoordinate(nID)
            Coords.Add(New Coordinate(NC.X, NC.Y))
        Next
        Return Coords
    End Function
    Public Function polyVertices(polyID As Integer) As List(Of PointF)
        'Returns the node points ordered clockwise (positive polygon) round the polygon. 
        'The first point is the same as the last.
        Dim Points As List(Of PointF) = New List(Of PointF)
        Dim nIDs As List(Of Integer) = Me.polyNodeIDs(polyID)
        For Each nID In nIDs
            Dim NC As Coordinate = nodeCoordinate(nID)
            ' PointF holds Single values, so large coordinates lose precision.
            Points.Add(New PointF(NC.X, NC.Y))
        Next
        Return Points
    End Function
    Public Function polyEdgeIDs(polyID As Integer) As List(Of Integer)
        'Returns a list of ordered edges or more properly, directed
        'edgeIDs running clockwise (for anti-clockwise polygons) around the polygon.
        'A negative polyID value gives the edgeIDs around the infinite area void plane.
        Dim eIDlist As List(Of Integer)
        If Me.polyStartEdgeList(polyID) Is Nothing Then Return Nothing
        eIDlist = New List(Of Integer)
        Dim ID As Integer
        ' Each start edge is one ring, walked until it returns to itself. Rings follow one another
        ' in the list with no separator.
        For Each ID In Me.polyStartEdgeList(polyID)
            Dim nextedge As Integer = ID
            Dim loopNum As Integer
            Do
                eIDlist.Add(nextedge)
                nextedge = nextEdgeAroundPoly(nextedge, polyID)
                ' -1 means the current edge has polyID on neither side, so the ring cannot be
                ' followed.
                If nextedge = -1 Then Throw New Exception("Null edge error in DoublyConnectedEdgeList.polyEdgeIDs: input polyID = " & Str(polyID))
                ErrorChecking.loopCheckExit(loopNum, 10000)
            Loop Until nextedge = ID
        Next
        Return eIDlist
    End Function
    Public Function nodeEdgeIDs(nodeID As Integer) As List(Of Integer)
        'Returns a list of sequentially ordered edges that contain this node; usually from NW to SE, but not necesarily.
        ' start anticlockwise (NW) looking at the  node, and proceed in the clockwise dereiction going away from the node.
        Dim edges As List(Of Integer)
        edges = New List(Of Integer)
        ' -1 gives an empty list rather than an error.
        If (nodeID = -1) Then Return edges          'consider this valid....  don't throw an error.
        Dim firstEdge As Integer = nodeEdge(nodeID)
        edges.Add(firstEdge)
        Dim nextEdgeID As Integer = firstEdge
        ' Stops when nodeNextEdge gives -1 (the edge does not touch the node) or when the walk
        ' comes back to firstEdge.
        Do While nextEdgeID > -1 And Not nodeNextEdge(nodeID, nextEdgeID) = firstEdge
            nextEdgeID = nodeNextEdge(nodeID, nextEdgeID)
            edges.Add(nextEdgeID)
        Loop
        Return edges
    End Function
    Public Function nodeNextEdge(nodeID As Integer, edgeID As Integer) As Integer
        'START: ASSUME all the edges are pointing to the toNode. Searching going positively (the direction given by E=Next_Forward) for the nodeID find its 'leftmost' outgoing edge.
        'iterate.........
        'Given an incoming edgeID running into the node, return the next edgeID going the positive (clockwise) direction.
        'going forward around a node/TO node
        If Me.ToNode(edgeID) = nodeID Then
            ' An edge ending at the node moves on by NextForward; one starting there moves on by
            ' NextBackward. A loop edge matches ToNode first.
            Return Me.NextForward(edgeID)
        ElseIf Me.FromNode(edgeID) = nodeID Then
            Return Me.NextBackward(edgeID)
        Else
            Return -1
        End If
    End Function
    Public Function nodePolyIDs(nodeID As Integer) As List(Of Integer)
        'uses nodeEdgeIDs to get a list of polyID's clockwise (positive) round this node.
        Dim baseEdgeIDs As List(Of Integer)
        Dim surroundingPolyIDs As List(Of Integer)
        baseEdgeIDs = Me.nodeEdgeIDs(nodeID)
        surroundingPolyIDs = New List(Of Integer)
        For Each eID In baseEdgeIDs
            ' Edges ending at the node contribute their RPoly, edges starting there their LPoly,
            ' giving one polygon per edge.
            If Me.ToNode(eID) = nodeID Then
                surroundingPolyIDs.Add(Me.RPoly(eID))
            Else
                surroundingPolyIDs.Add(Me.LPoly(eID))
            End If
        Next
        Return surroundingPolyIDs
    End Function
    Public Function polygon(polyID As Integer) As Feature
        'Returns the polygonal shape of the polygon as a Dotspatial feature.
        'This is annoying... how do we treat holes in the polygon? Also, how are the 
        '..the polygon type ... void poly (rp/lp = -1)?

        '1. get the polygon coordinates. 
        '   a. get the list of constitutent 1-way parts (edgeList)
        '   b. get the list of coordinates of nodes making up the parts.
        '3. for nested void polygons ... get the polygon enclosing the void polygon.
        'An artificial 1-part polygon constituent list covering the unbounded plane
        Dim constituents As List(Of Integer)
        If polyID = -1 Then
            constituents = pNullPolyEdge
        Else
            constituents = pPolyEdge(polyID)
        End If
        If constituents Is Nothing Then Return Nothing
        If constituents.Count = 0 Then Return Nothing

        'run through each 1-part polygon constituent
        Dim ringList As New List(Of DotSpatial.Topology.ILinearRing)
        Dim sArea As New List(Of Double)
        Dim hols As New List(Of DotSpatial.Topology.ILinearRing)
        Dim parts As New List(Of List(Of DotSpatial.Topology.ILinearRing))
        For Each constituentID In constituents
            Dim coords As New List(Of Coordinate)
            Dim firstEdge As Integer = constituentID
            Dim an As Coordinate = Me.edgeStartCoord(firstEdge, polyID)
            Dim nextEdge As Integer = firstEdge
            'going clockwise round the positive side of the 1-part polygon
            Do
                'grab all the edge's coordinates
                Dim CA As IList(Of Coordinate) = edgeCoordinates(nextEdge, polyID)
                ' The last coordinate of an edge is the first coordinate of the next one, so it is
                ' skipped to list each shared node once. Example: edges of 3 and 4 coordinates
                ' give 2 + 3 = 5 coordinates.
                For i = 0 To CA.Count - 2 'Stop before last
                    coords.Add(CA(i))
                Next
                nextEdge = nextEdgeAroundPoly(nextEdge, polyID)
            Loop Until nextEdge = firstEdge
            If polyID = -1 Then
                ' The void polygon's rings are reversed to flip their orientation relative to the
                ' walk.
                coords.Reverse()
            End If

            '1 part polygon created
            If coords.Count < 3 Then
                'this can occur. true void polygons 
                '1. they have less than three nodes.
                '2. real polygons partially covered with a void polygon (dangles) 
                Return Nothing
            End If

            'create a new ring with this shell & get its x & y arrays
            Dim aRing As DotSpatial.Topology.ILinearRing = New DotSpatial.Topology.LinearRing(coords)
            Dim X(), Y() As Double
            TalneTro.dsUtils.conversion.ringToXYarrays(aRing, X, Y)

            Dim area As Double = BKGeom.polygonArea(X, Y, False)
            ' Rings with area of 0 or more are shells; rings with negative area from polygonArea
            ' are holes.
            If area >= 0 Then    'allows 0-area slivers... better just to give them an area!...
                ringList.Add(aRing)
                sArea.Add(area)
                parts.Add(New List(Of DotSpatial.Topology.ILinearRing))
            Else                'get the holes for the lrs
                hols.Add(aRing)
            End If
        Next

        'run through the holes

        For Each hol As DotSpatial.Topology.ILinearRing In hols
            Dim parents As List(Of Integer) = New List(Of Integer)
            'loop through each linear ring to find out if it is a parent. 

            'cycle through the potential parents. When found, create the polygon with the child ring, rather than storing the child ring
            Dim c As Coordinate = hol.Coordinates(0)
            For i = 0 To ringList.Count - 1
                Dim parentX(), parentY() As Double
                TalneTro.dsUtils.conversion.ringToXYarrays(ringList(i), parentX, parentY)
                ' A hole is tested against each shell using only its first coordinate.
                If BKGeom.pointInPolygon(c.X, c.Y, parentX, parentY) Then parents.Add(i)
            Next

            ' A hole that no shell encloses makes the whole polygon return Nothing.
            If parents.Count = 0 Then
                'assign this hole to the smallest lr which encloses it
                '  polyID < 0 ... always tries to assign the void polygon to another polygon... should be outer... but may not be.
                Return Nothing
            End If
            ' Picks the smallest enclosing shell. Example: shells of area 100 and 20 both hold the
            ' hole, so it goes to the one of area 20.
            Dim parent1 As Integer = parents(0)
            Dim area As Double = sArea(parent1)
            For Each p In parents
                If sArea(p) < area Then
                    parent1 = p
                    area = sArea(p)
                End If
            Next
            'now add the hol lr to this part lr
            parts(parent1).Add(hol)

        Next
        'now we have the parts of each polygon in a list(ILinearRing) object.
        'create a multipolygon? ... only if multiple parts!
        Dim POL(ringList.Count - 1) As DotSpatial.Topology.Polygon
        For i = 0 To ringList.Count - 1
            If parts(i).Count = 0 Then
                POL(i) = New DotSpatial.Topology.Polygon(ringList(i))
            Else
                POL(i) = New DotSpatial.Topology.Polygon(ringList(i), parts(i).ToArray)
            End If
        Next
        Dim BG As IGeometry
        ' A single shell gives a plain Polygon; two or more give a MultiPolygon.
        If POL.Count = 1 Then
            BG = POL(0)
        Else
            BG = New DotSpatial.Topology.MultiPolygon(POL)
        End If
        Return New DotSpatial.Data.Feature(BG)

    End Function
    Public Function polygonFS(Optional data As DataTable = Nothing, Optional prog As TalneTro.Feedback.ProgressTracker = Nothing) As FeatureSet
        If prog IsNot Nothing Then prog.initializeTask("Saving polygons features...")
        Dim polyFS As New FeatureSet(FeatureType.Polygon)
        Dim newPolyID As Integer = -1
        If data IsNot Nothing Then
            For Each dc As DataColumn In data.Columns
                polyFS.DataTable.Columns.Add(New DataColumn(dc.ColumnName, dc.DataType))
            Next
        End If

        ' Only the Integer type of sampInt matters; it makes both columns Int32.
        Dim sampInt As Integer = 0
        polyFS.DataTable.Columns.Add("NumParts", sampInt.GetType)
        polyFS.DataTable.Columns.Add("FirstEdge", sampInt.GetType)


        If prog IsNot Nothing Then prog.setTotal(Me.pPolyEdge.Count)
        For i = 0 To Me.pPolyEdge.Count - 1
            If prog IsNot Nothing Then prog.setCompleted(i)
            Dim poly As DotSpatial.Data.Feature = Me.polygon(i)
            If poly IsNot Nothing Then

                polyFS.AddFeature(poly)
                ' newPolyID counts only polygons actually written, so it is the output row number.
                newPolyID = newPolyID + 1
                polyFS.DataTable.Rows(newPolyID).Item("NumParts") = Me.pPolyEdge(i).Count
                ' A polygon that produced a feature has at least one start edge, so Item(0)
                ' exists.
                polyFS.DataTable.Rows(newPolyID).Item("FirstEdge") = Me.pPolyEdge(i).Item(0)
                If data IsNot Nothing Then

                    For Each dc As DataColumn In data.Columns
                        ' Data row i belongs to polygon i, whatever its output row.
                        polyFS.DataTable.Rows(newPolyID).Item(dc.ColumnName) = data.Rows(i).Item(dc.ColumnName)
                    Next

                End If
            End If
        Next
        With polyFS
            .Name = "DCEL_Poly"
            .Projection = Me.pPrj
        End With
        If prog IsNot Nothing Then prog.finishTask("saving polygon features...")
        Return polyFS
    End Function
    Public Function otherNode(firstNode As Integer, edge As Integer) As Integer
        'no error check.
        If Me.FromNode(edge) = firstNode Then
            Return Me.ToNode(edge)
        Else
            Return Me.FromNode(edge)
        End If
    End Function
    Public Function degree(nodeID As Integer) As Integer
        If nodeID < 0 Then Return 0
        ' Out-of-range node IDs have degree 0.
        If nodeID > Me.numNodes - 1 Then Return 0
        Return Me.nodeEdgeIDs(nodeID).Count
    End Function
    Public Function otherPoly(firstPolyID As Integer, edgeID As Integer) As Integer
        'no error check (other than if there are only two surrounding polygons).
        'Void polygon = -1.
        If Me.RPoly(edgeID) = firstPolyID Then
            Return Me.LPoly(edgeID)
        ElseIf Me.LPoly(edgeID) = firstPolyID Then
            Return Me.RPoly(edgeID)
        Else
            Return -1
        End If
    End Function
    Public Function nodeAsPointF(nodeID As Integer) As PointF
        Dim C As Coordinate = nodeCoordinate(nodeID)
        Return New PointF(C.X, C.Y)
    End Function
    Public Function nodeGeo(nodeid As Integer) As TalneTro.Spatial.geoPoint
        Return BKGeom.geo(nodeCoordinate(nodeid))
    End Function
    Public Function nodesAsPointF(nodeIDs As IEnumerable(Of Integer)) As List(Of PointF)
        Dim POINTS As New List(Of PointF)
        For Each id As Integer In nodeIDs
            POINTS.Add(Me.nodeAsPointF(id))
        Next
        Return POINTS
    End Function
    Public Function nodeGeos(nodeIDs As IEnumerable(Of Integer)) As List(Of geoPoint)
        Dim POINTS As New List(Of geoPoint)
        For Each id As Integer In nodeIDs
            POINTS.Add(Me.nodeGeo(id))
        Next
        Return POINTS
    End Function
    Public Function nodeCoordinate(nodeID As Integer) As Coordinate
        '  PROBLEM: if you save the shapefile the coordinates are switched around and no longer accurate
        '  work-around: get the coordinates from the shapefile.
        Dim C As Coordinate = Me.pNodeFS.GetFeature(nodeID).Coordinates(0)
        Return New Coordinate(C.X, C.Y)
    End Function
    Public Function nodeCoordinates(nodeIDs As IEnumerable(Of Integer)) As Coordinate()
        Dim Output(nodeIDs.Count - 1) As Coordinate
        For i = 0 To nodeIDs.Count - 1
            Output(i) = Me.nodeCoordinate(nodeIDs(i))
        Next
        Return Output
    End Function
    Public Function nodeVertex(nodeID As Integer) As DotSpatial.Data.Vertex
        ' The vertex array is interleaved X, Y pairs, filled by InitializeVertices. Example: node
        ' 3 is at indices 6 and 7.
        Dim X As Double = Me.pNodeFS.Vertex(nodeID * 2)
        Dim Y As Double = Me.pNodeFS.Vertex(nodeID * 2 + 1)
        Return New DotSpatial.Data.Vertex(X, Y)
    End Function

    Public Function edgeCoordinates(edgeID As Integer, Optional sequencedAroundPolyID As Integer = -1) As IList(Of Coordinate)
        'Returns the coordinates of the edge, ordered from smallest nodeID first to largest nodeID last
        'if NO input poly defined, orders them depending on the RPoly
        Dim feat As IFeature = Me.pEdgeFS.GetFeature(edgeID)
        ' A -1 argument is replaced by RPoly, so it always gives stored order. The void case in
        ' polygon() is reversed afterwards instead.
        If sequencedAroundPolyID = -1 Then sequencedAroundPolyID = Me.RPoly(edgeID)
        If sequencedAroundPolyID = Me.RPoly(edgeID) Then
            ' Stored order is used when polyID is on the right of the edge; otherwise the
            ' coordinates are reversed.
            Return feat.Coordinates.ToList
        Else
            Return feat.Coordinates.Reverse.ToList
        End If
    End Function

    Public Function prevEdgeAroundPoly(curEdgeID As Integer, polyID As Integer) As Integer
        'uses brute force for now...
        ' The previous edge ends at the node where curEdgeID starts going round polyID.
        Dim fromNode As Integer = Me.edgeStartNodeID(curEdgeID, polyID)
        'get the outmost edgeID round the FromNode
        Dim edges As List(Of Integer) = Me.nodeEdgeIDs(fromNode)
        Dim prevEdge As Integer = -1
        For Each edgeID In edges
            If Me.NextForward(edgeID) = curEdgeID And Me.RPoly(edgeID) = polyID Then
                prevEdge = edgeID
            ElseIf Me.NextBackward(edgeID) = curEdgeID And Me.LPoly(edgeID) = polyID Then
                prevEdge = edgeID
            End If
        Next
        Return prevEdge
    End Function
    Public Function nextEdgeAroundPoly(curEdgeID As Integer, polyID As Integer) As Integer
        'Returns the next edge going round a polygon. Returns -1 if no polygon is matched.
        If Me.RPoly(curEdgeID) = polyID Then
            Return Me.NextForward(curEdgeID)
        ElseIf Me.LPoly(curEdgeID) = polyID Then
            Return Me.NextBackward(curEdgeID)
        Else
            ' -1 is returned when polyID is on neither side.
            Return -1
        End If
    End Function
    Public Function nextEdgeAroundPolyAfterNode(curNodeID As Integer, polyID As Integer) As Integer
        'only call this when going round the outside of a non-void polygon.
        Dim edges As List(Of Integer) = Me.nodeEdgeIDs(curNodeID)
        Dim thisEdge As Integer = -1
        For Each edgeID In edges
            ' Takes the first edge, in nodeEdgeIDs order, that leaves the node with polyID on its
            ' right or enters it with polyID on its left.
            If Me.FromNode(edgeID) = curNodeID AndAlso Me.RPoly(edgeID) = polyID Then
                thisEdge = edgeID
                Exit For
            ElseIf Me.ToNode(edgeID) = curNodeID AndAlso Me.LPoly(edgeID) = polyID Then
                thisEdge = edgeID
                Exit For
            End If
        Next
        Return thisEdge
    End Function
    Public Function prevEdgeAroundPolyAfterNode(curNodeID As Integer, polyID As Integer) As Integer
        'only call this when going round the outside of a non-void polygon.
        Dim edges As List(Of Integer) = Me.nodeEdgeIDs(curNodeID)
        Dim thisEdge As Integer = -1
        For Each edgeID In edges
            ' This is the mirror of nextEdgeAroundPolyAfterNode: an edge leaving with polyID on
            ' its left, or entering with it on its right.
            If Me.FromNode(edgeID) = curNodeID AndAlso Me.LPoly(edgeID) = polyID Then
                thisEdge = edgeID
                Exit For
            ElseIf Me.ToNode(edgeID) = curNodeID AndAlso Me.RPoly(edgeID) = polyID Then
                thisEdge = edgeID
                Exit For
            End If
        Next
        Return thisEdge
    End Function
    Public Function edgeStartNodeID(edgeID As Integer, rPolyID As Integer) As Integer
        'Starts the edge from the node attached to the positive right side of the given polygon
        If Me.RPoly(edgeID) = rPolyID Then
            Return Me.FromNode(edgeID)
        Else
            Return Me.ToNode(edgeID)
        End If
    End Function
    Public Function edgeStartCoord(edgeID As Integer, aroundPolyID As Integer) As DotSpatial.Topology.Coordinate
        Dim coords As IList(Of Coordinate) = Me.edgeCoordinates(edgeID, -1)
        ' edgeCoordinates(edgeID, -1) always gives stored order. An edge with aroundPolyID on its
        ' left therefore starts at its last coordinate.
        If Me.LPoly(edgeID) = aroundPolyID Then
            Return coords(coords.Count - 1)
        End If
        Return coords(0)
    End Function
    Public Function edgeFinishCoord(edgeID As Integer, aroundPolyID As Integer) As Coordinate
        Dim coords As IList(Of Coordinate) = Me.edgeCoordinates(edgeID, -1)
        If Me.LPoly(edgeID) = aroundPolyID Then
            Return coords(0)
        End If
        Return coords(coords.Count - 1)
    End Function

    Private Function sameCoordinates(C1 As DotSpatial.Topology.Coordinate, C2 As DotSpatial.Topology.Coordinate) As Boolean
        'returns whether two coordinates are identical
        Dim same As Boolean = True
        ' Exact equality with no tolerance.
        If C1.X <> C2.X Then same = False
        If C1.Y <> C2.Y Then same = False
        Return same
    End Function
    Public Function DCEL_Text() As String
        Dim output As String = ""

        'each line is an edge
        'add field names as a separate line
        Dim header As String = "EdgeID, LPoly, RPoly, FromNode, ToNode, NextForward, NextBackward"
        ' Commas become tabs, and the space after each comma stays in the header.
        header = header.Replace(",", vbTab)
        output = output & header
        Dim NumLines As Integer = Me.numEdges
        For i = 0 To NumLines - 1
            header = Me.DCEL_Text(i)
            output = output & vbCrLf & header
        Next
        Return output
    End Function
    Public Function DCEL_Text(edgeID As Integer) As String
        Dim output As String = ""
        output = edgeID.ToString & vbTab &
                Me.LPoly(edgeID).ToString & vbTab &
                Me.RPoly(edgeID).ToString & vbTab &
                Me.FromNode(edgeID).ToString & vbTab &
                Me.ToNode(edgeID).ToString & vbTab &
                Me.NextForward(edgeID).ToString & vbTab &
                Me.NextBackward(edgeID).ToString
        Return output
    End Function
    Public Function DCEL_Text(edgeIDs As IEnumerable(Of Integer)) As String
        Dim output As String = ""

        'each line is an edge
        'add field names as a separate line
        Dim header As String = "EdgeID, LPoly, RPoly, FromNode, ToNode, NextForward, NextBackward"
        header = header.Replace(",", vbTab)
        output = output & header
        Dim NumLines As Integer = edgeIDs.Count
        For i = 0 To NumLines - 1
            header = Me.DCEL_Text(edgeIDs(i))
            output = output & vbCrLf & header
        Next
        Return output
    End Function
    ''' <summary>
    ''' Row i is edge i; no EdgeID column is written.
    ''' </summary>
    Public Function DCEL_Table() As DataTable
        Dim output As New DataTable
        Dim sampInt As Integer = 3
        Dim IntType As Type = sampInt.GetType
        output.Columns.Add("LPoly", IntType)
        output.Columns.Add("RPoly", IntType)
        output.Columns.Add("FromNode", IntType)
        output.Columns.Add("ToNode", IntType)
        output.Columns.Add("NextForward", IntType)
        output.Columns.Add("NextBackward", IntType)

        Dim edgeID As Integer
        For edgeID = 0 To Me.numEdges - 1
            Dim newRow As DataRow = output.NewRow
            newRow(0) = Me.LPoly(edgeID)
            newRow(1) = Me.RPoly(edgeID)
            newRow(2) = Me.FromNode(edgeID)
            newRow(3) = Me.ToNode(edgeID)
            newRow(4) = Me.NextForward(edgeID)
            newRow(5) = Me.NextBackward(edgeID)
            output.Rows.Add(newRow)
        Next

        Return output
    End Function
    Public Sub saveEdges(fileName As String, Optional overWrite As Boolean = True)

        pEdgeFS.SaveAs(fileName, overWrite)

    End Sub
    Public Sub savePolys(fileName As String, Optional overWrite As Boolean = True, Optional data As DataTable = Nothing, Optional progTrack As ProgressTracker = Nothing)
        If progTrack IsNot Nothing Then progTrack.initializeTask("Saving...")
        Me.polygonFS(data, progTrack).SaveAs(fileName, overWrite)

        If progTrack IsNot Nothing Then progTrack.finishTask("Saving...")
    End Sub
    Public Sub saveNodes(fileName As String, Optional overWrite As Boolean = True)
        pNodeFS.SaveAs(fileName, overWrite)
    End Sub
    Public Overridable Sub loadFromEdgeFeatureSet(fromEdgeFS As FeatureSet, Optional PT As ProgressTracker = Nothing)
        ' A non-line feature set is ignored and the current state is kept.
        If fromEdgeFS.FeatureType <> FeatureType.Line Then Exit Sub
        If PT IsNot Nothing Then
            PT.initializeTask("Reading edges from shapefile...")
            PT.setTotal(fromEdgeFS.NumRows)
        End If
        ' The incoming feature set is adopted as is, not copied. The field numbers from the
        ' constructor are kept, so this table must hold the DCEL fields at those same column
        ' positions.
        Me.pEdgeFS = fromEdgeFS

        If PT IsNot Nothing Then
            PT.finishTask("Reading edges from shapefile...")
            PT.initializeTask("Computing nodes & polygons...")
        End If

        ' Any previous nodes are discarded; nodes are rebuilt from the edge endpoints.
        pNodeFS = New FeatureSet(FeatureType.Point)
        Dim sampInt As Integer = 1
        anyEdgeField = TalneTro.dsUtils.FS.addField(pNodeFS, "AnyEdge", sampInt)
        pNodeFS.Name = "DCEL Nodes"

        'find max # nodes / polygons
        Dim maxNodeID As Integer = -1
        Dim maxPolyID As Integer = -1
        Dim nodeID As Integer
        Dim polyID As Integer
        For edgeID = 0 To Me.numEdges - 1
            nodeID = Me.FromNode(edgeID)
            If nodeID > maxNodeID Then maxNodeID = nodeID
            nodeID = Me.ToNode(edgeID)
            If nodeID > maxNodeID Then maxNodeID = nodeID
            polyID = Me.LPoly(edgeID)
            If polyID > maxPolyID Then maxPolyID = polyID
            polyID = Me.RPoly(edgeID)
            If polyID > maxPolyID Then maxPolyID = polyID
        Next

        ' Events stay suspended during the bulk adds and are resumed once nodes and anyEdge are
        ' set.
        pNodeFS.Features.SuspendEvents()
        pEdgeFS.Features.SuspendEvents()

        'collect all the unique nodes first (using the lower nodeid nodes)
        Dim uniqueNodes(maxNodeID) As Coordinate
        '###################################################################
        ' START Unique nodes 
        pNullPolyEdge = New List(Of Integer)
        ' Each start list gets exactly one slot holding -1. The loop below overwrites it, so a
        ' polygon with no edges keeps -1 as its start edge.
        pNullPolyEdge.Add(-1)

        ReDim pPolyEdge(maxPolyID)
        For PolyID = 0 To maxPolyID
            pPolyEdge(PolyID) = New List(Of Integer)
            pPolyEdge(PolyID).Add(-1)
        Next


        For ID = 0 To Me.numEdges - 1
            Dim f As Feature = CType(Me.pEdgeFS.GetFeature(ID), Feature)
            Dim thenode As Coordinate = f.Coordinates.First
            Dim linkNode As Coordinate = f.Coordinates.Last

            Dim N1 As Integer = Me.FromNode(ID)
            Dim N2 As Integer = Me.ToNode(ID)

            ' The first stored coordinate is taken as the FromNode position and the last as the
            ' ToNode position. A node shared by several edges is overwritten by the last edge
            ' read.
            uniqueNodes(N1) = New Coordinate(thenode.X, thenode.Y)
            uniqueNodes(N2) = New Coordinate(linkNode.X, linkNode.Y)

            Dim L As Integer = Me.LPoly(ID)
            Dim R As Integer = Me.RPoly(ID)

            'set the poly starting ID's (do we need this? YES: for moving from one polygon to the next ONE!)
            ' these are used for checking whether an edge has been used yet when an outward edge is active.
            If L = -1 Then
                ' The last edge read that borders a polygon becomes its only start edge. A polygon
                ' made of several rings therefore starts with only one of them after loading.
                Me.pNullPolyEdge(0) = ID
            Else
                Me.pPolyEdge(L)(0) = ID
            End If
            If R = -1 Then
                Me.pNullPolyEdge(0) = ID
            Else
                Me.pPolyEdge(R)(0) = ID
            End If
        Next


        'Add these unique nodes to the node featureset. The resulting nodeIDs equal the 
        'vertexIDs of the node coordinates.
        For i = 0 To maxNodeID
            Dim N As Feature = New Feature(uniqueNodes(i))
            pNodeFS.AddFeature(N)
        Next
        ' Fills the interleaved vertex array that nodeVertex reads.
        pNodeFS.InitializeVertices()

        ' END Unique nodes 
        '###################################################################


        'add a node to each edge that contains it... assume topology is not yet present!
        For i = 0 To Me.numEdges - 1
            Dim FromNode As Integer = Me.FromNode(i)
            Dim ToNode As Integer = Me.ToNode(i)
            ' anyEdge ends up as the last edge that touches each node. Any touching edge will do,
            ' since nodeEdgeIDs walks round from it.
            Me.nodeEdge(FromNode) = i
            Me.nodeEdge(ToNode) = i
        Next

        ' The prj setter also pushes the projection onto the new node feature set.
        Me.prj = Me.pEdgeFS.Projection
        pEdgeFS.Features.ResumeEvents()
        pNodeFS.Features.ResumeEvents()
        If PT IsNot Nothing Then
            PT.finishTask("Computing nodes & polygons...")
        End If
    End Sub

    Public Overridable Sub loadFromShapefile(fileName As String, Optional PT As ProgressTracker = Nothing)
        If PT IsNot Nothing Then
            PT.initializeTask("Reading edges from shapefile...")
        End If
        Dim edgeFS As FeatureSet = FS.loadInFeatureMode(fileName)
        ' The progress tracker is not passed on to loadFromEdgeFeatureSet.
        loadFromEdgeFeatureSet(edgeFS, Nothing)
    End Sub

    Public Function copyDCEL() As DoublyConnectedEdgeList
        Dim newDCEL As New DoublyConnectedEdgeList
        With newDCEL
            ' The feature sets, the start-list array and the void list are all duplicated, so
            ' editing one DCEL leaves the other as it was.
            .pEdgeFS = FS.DuplicateFeatureSet(pEdgeFS, True)
            .pNodeFS = FS.DuplicateFeatureSet(pNodeFS, True)
            .pPolyEdge = If(Me.pPolyEdge Is Nothing, Nothing, Me.pPolyEdge.Select(Function(L) New List(Of Integer)(L)).ToArray)
            .pNullPolyEdge = If(Me.pNullPolyEdge Is Nothing, Nothing, New List(Of Integer)(Me.pNullPolyEdge))
            .prj = Me.pPrj
        End With
        Return newDCEL
    End Function

    Property edgeTopology(edgeID As Integer) As Integer()
        '{LPoly, RPoly, FromNode, ToNode, NextForward, NextBackward}
        Get
            Return {Me.LPoly(edgeID), Me.RPoly(edgeID), Me.FromNode(edgeID), Me.ToNode(edgeID), Me.NextForward(edgeID), Me.NextBackward(edgeID)}
        End Get
        Set(newTopoValues As Integer())
            ' An array of any length other than 6 is ignored silently. The order is LPoly, RPoly,
            ' FromNode, ToNode, NextForward, NextBackward.
            If newTopoValues.Length <> 6 Then Exit Property
            Me.LPoly(edgeID) = newTopoValues(0)
            Me.RPoly(edgeID) = newTopoValues(1)
            Me.FromNode(edgeID) = newTopoValues(2)
            Me.ToNode(edgeID) = newTopoValues(3)
            Me.NextForward(edgeID) = newTopoValues(4)
            Me.NextBackward(edgeID) = newTopoValues(5)
        End Set
    End Property

    Public Function numPolys() As Integer
        If pPolyEdge Is Nothing Then Return 0
        Return pPolyEdge.Count
    End Function
    Public Function simplePolygonArea(polyID As Integer) As Double
        ' Valid IDs are -1 to numPolys-1; anything else gives 0.
        If polyID > Me.numPolys - 1 Or polyID < -1 Then Return 0#
        Dim gonNodes As Integer() = Me.polyNodeIDs(polyID).ToArray
        Dim gonX(gonNodes.Length - 1), gonY(gonNodes.Length - 1) As Double
        For i = 0 To gonNodes.Length - 1
            Dim gonC As Coordinate = nodeCoordinate(gonNodes(i))
            gonX(i) = gonC.X
            gonY(i) = gonC.Y
        Next
        Return BKGeom.polygonArea(gonX, gonY, False)
    End Function

    Public Function polyEdgeSharingNode(shareWithEdge As Integer, polyID As Integer, nodeID As Integer) As Integer
        'Given an edge share a vertex with a specified polygon & return the other edge containing that same vertex (node) in that polygon.
        'Goes round clockwise to find the next edge that shares that vertex.
        Dim edgeID As Integer = shareWithEdge
        ' If the edge already runs into nodeID round polyID, its next pointer is the answer.
        ' Otherwise the edges round the node are searched.
        If (Me.RPoly(edgeID) = polyID And Me.ToNode(edgeID) = nodeID) Then
            Return Me.NextForward(edgeID)
        ElseIf (Me.LPoly(edgeID) = polyID And Me.FromNode(edgeID) = nodeID) Then
            Return Me.NextBackward(edgeID)
        Else
            Dim outerEdges As List(Of Integer) = Me.nodeEdgeIDs(nodeID)
            For Each outeredgeID In outerEdges
                If outeredgeID <> edgeID Then
                    ' The fallback returns the first other edge at the node with polyID on either
                    ' side, or -1.
                    If Me.RPoly(outeredgeID) = polyID Then
                        Return outeredgeID
                    ElseIf Me.LPoly(outeredgeID) = polyID Then
                        Return outeredgeID
                    End If
                End If
            Next
            Return -1
        End If
    End Function

    Public Function nodeSequenceAlongEdges(sequentialEdges As List(Of Integer)) As List(Of Integer)
        'Returns the sequence of nodeIDs as you go sequentially along the edges 
        Dim edgeIDs As List(Of Integer) = sequentialEdges
        Dim nodeIDs As New List(Of Integer)
        Dim thisNode As Integer = Me.FromNode(edgeIDs(0))
        ' Chooses the start node as the end of the first edge that is not shared with the second
        ' edge. Example: edge 4 runs 2→1 and edge 7 runs 2→5. FromNode(4)=2 lies on edge 7, so the
        ' start is 1 and the result is 1, 2, 5. An empty list throws at edgeIDs(0).
        If edgeIDs.Count > 1 AndAlso (thisNode = Me.FromNode(edgeIDs(1)) Or thisNode = Me.ToNode(edgeIDs(1))) Then
            thisNode = Me.ToNode(edgeIDs(0))
        End If
        nodeIDs.Add(thisNode)
        For Each edgeID In sequentialEdges
            Dim newNode As Integer = Me.otherNode(thisNode, edgeID)
            nodeIDs.Add(newNode)
            thisNode = newNode
        Next
        Return nodeIDs
    End Function

    Public Function surroundingNodes(nodeID As Integer) As List(Of Integer)
        Dim output As New List(Of Integer)
        Dim edges As List(Of Integer) = Me.nodeEdgeIDs(nodeID)
        For Each edgeID In edges
            output.Add(Me.otherNode(nodeID, edgeID))
        Next
        Return output
    End Function

    Public Function surroundingNodes(nodeIDlist As IEnumerable(Of Integer)) As List(Of Integer)
        ' Input nodes are left out of the result, and the result is in ascending nodeID order, not
        ' round the nodes.
        Dim base As New SortedSet(Of Integer)(nodeIDlist)
        Dim output As New SortedSet(Of Integer)
        For Each nodeID In nodeIDlist
            Dim NB As List(Of Integer) = Me.surroundingNodes(nodeID)
            For Each nbID In NB
                If Not base.Contains(nbID) AndAlso Not output.Contains(nbID) Then
                    output.Add(nbID)
                End If
            Next
        Next
        Return output.ToList
    End Function

    Public Function nodeNeighborIDs(nodeIDs As SortedSet(Of Integer), Optional excludeIDs As SortedSet(Of Integer) = Nothing) As SortedSet(Of Integer)
        'returns of all nodes surrounding the input nodeIDs.
        Dim output As New SortedSet(Of Integer)
        'if any of the inputs are in prior, make sure they are not added to output
        If excludeIDs Is Nothing Then excludeIDs = New SortedSet(Of Integer)
        For Each inputNode In nodeIDs
            If Not excludeIDs.Contains(inputNode) Then excludeIDs.Add(inputNode)
        Next
        For Each inputNode In nodeIDs
            Dim surround As List(Of Integer) = Me.surroundingNodes(inputNode)
            For Each nID In surround
                If Not excludeIDs.Contains(nID) Then
                    output.Add(nID)
                    excludeIDs.Add(nID)
                End If
            Next
        Next
        Return output
    End Function
    Public Function nodeExtendedNeighbors(nodeIDs As SortedSet(Of Integer), nbDist As Integer, Optional cumulative As Boolean = True) As List(Of SpatialIndexing.Neighbor)
        'returns a list of neighbors composed each of a nodeID & that nodeIDs distance from 
        Dim base As SortedSet(Of Integer) = nodeIDs
        Dim nodeDist As New Dictionary(Of Integer, Double)
        For Each inputNode In nodeIDs
            nodeDist.Add(inputNode, 0)
        Next
        Dim inputNodeIDs As SortedSet(Of Integer)
        Dim newNodeIDs As SortedSet(Of Integer) = Nothing
        ' Each pass adds one ring of neighbours, so a distance is a hop count. Example: with
        ' nbDist=2 from node 5, node 5 gets 0, its neighbours get 1, and their new neighbours get
        ' 2.
        For dist = 1 To nbDist
            ' Every node already given a distance is kept out of the next ring.
            inputNodeIDs = New SortedSet(Of Integer)(nodeDist.Keys)
            newNodeIDs = Me.nodeNeighborIDs(base, inputNodeIDs)
            For Each newNode In newNodeIDs
                ' nodeDist.Add throws if a node is found a second time, so each node must first
                ' appear in only one ring.
                nodeDist.Add(newNode, dist)
            Next
            If cumulative Then
                base.UnionWith(newNodeIDs)
            Else
                base = newNodeIDs
            End If
        Next
        Dim output As New List(Of SpatialIndexing.Neighbor)
        ' The output holds every node left in base with its hop count; its order is ascending
        ' nodeID, not distance.
        For Each SNB In base
            Dim toAdd As New SpatialIndexing.Neighbor(SNB, nodeDist.Item(SNB))
            output.Add(toAdd)
        Next
        Return output
    End Function
    Public Function nodeExtendedNeighbors(nodeID As Integer, nbDist As Integer, Optional cumulative As Boolean = True) As List(Of SpatialIndexing.Neighbor)
        Dim base As New SortedSet(Of Integer)
        base.Add(nodeID)
        Return Me.nodeExtendedNeighbors(base, nbDist, cumulative)
    End Function
    Public Function nodeOnHull(nodeID As Integer) As Boolean
        If nodeID = -1 Then Return False
        ' A node lies on the hull when the void polygon -1 is one of the polygons round it.
        If Me.nodePolyIDs(nodeID).Contains(-1) Then Return True
        Return False
    End Function
End Class
