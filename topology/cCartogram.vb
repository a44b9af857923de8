' Keeps two triangular networks, mapTIN (the undeformed grid) and cartogramTIN (its deformed
' copy), and maps geometry from one to the other by barycentric interpolation. A point is located
' in a triangle of one network, and its weights are applied to the triangle with the same ID in
' the other, so both networks must keep matching node, edge and triangle numbering. Edits such as
' moves, splits, flips and subdivisions are applied here and recorded as IAction entries on a
' stack, which Undo, saving and incremental redraw all read. Node attributes (edge surplus,
' display category, boundary and junction flags, polygon IDs) live in the networks' node
' DataTables, with each row index equal to a node ID, and edge exclusion lives in the edge table.
' setDisplayMaps must run before updateDisplayMap or updateNodeSymbology, because those two use
' the layers it creates.
Imports topology.cTriangularNetwork
Imports System.Drawing
Imports DotSpatial.Symbology
Imports DotSpatial.Data
Imports DotSpatial.Topology
Imports Ionic.Zip
Imports System.IO
Imports TalneTro
Imports TalneTro.dsUtils
Imports TalneTro.Spatial

Public Class cCartogram
    ''' <summary>
    ''' The undeformed network. The EdgeSurplus, DisplayCat, EdgeNode and PopPoly columns are read
    ''' only from this network's node table, and the Exclude column only from its edge table.
    ''' </summary>
    Public mapTIN As cTriangularNetwork
    ''' <summary>
    ''' The deformed network. nodeOnPolyBoundary, nodeIsJunction and boundToPolys read their flags
    ''' from this network's node table, so boundary marking must write to it as well.
    ''' </summary>
    Public cartogramTIN As cTriangularNetwork

    ''' <summary>
    ''' IDs of the selected nodes. NodeDisplayCat checks this list to choose a _selected category,
    ''' and addToNodeSelection skips IDs that are already present, so the list holds no duplicates.
    ''' </summary>
    Private selNodeList As New List(Of Integer)
    ''' <summary>
    ''' Height of an equilateral triangle with side 1. nextNodeCoordinate uses it for the four
    ''' diagonal lattice steps.
    ''' </summary>
    Private Const sqrt3over2 As Double = 0.866025405

    ''' <summary>
    ''' Point size that nodeBlackSymbology uses.
    ''' </summary>
    Public nodeSize As Integer = 7
    Public selNodeSize As Integer = 10
    Public surplusColor As Color = Color.Red
    Public evenColor As Color = Color.Black
    Public deficitColor As Color = Color.MediumSeaGreen
    'set edge symbolizer. The lines get a bit busy, so reduce alpha
    Public edgeColor As Color = Color.FromArgb(175, 255, 128, 40)
    ''' <summary>
    ''' Overwritten by edgeSymbolizer in the same way as edgeColor whenever a width other than -1 is
    ''' passed.
    ''' </summary>
    Public edgeWidth As Integer = 1
    Public excludedEdgeColor As Color = Color.FromArgb(255, 233, 233, 233)

    'field names
    Private onBoundaryFieldName As String = "OnBoundary"
    ''' <summary>
    ''' Node column names. createConstraintFields adds all five of them, the first being OnBoundary,
    ''' to both node tables, and the symbology filter expressions are built from the boundary and
    ''' junction names.
    ''' </summary>
    Private isJunctionFieldName As String = "IsJunction"
    Private popPolyFieldName As String = "PopPoly"
    Private poly1FieldName As String = "poly1"
    Private poly2FieldName As String = "poly2"
    ''' <summary>
    ''' Column that areaSymbology reads to classify polygons by their log size ratio.
    ''' </summary>
    Public logRatioField As String = "LogSizeRatio"

    'private storage
    Private cartogramJunctionIndex As New SpatialIndexing.twoDTree 'only used to find which junction is closest to a point

    'For display maps
    Private WithEvents srcMap As DotSpatial.Controls.Map 'Source map is the ORIGINAL grid data
    ''' <summary>
    ''' The source layers wrap mapTIN's own node and edge feature sets. updateDisplayMap replaces
    ''' both the layers and those feature sets with fresh copies.
    ''' </summary>
    Private srcNodeFL As DotSpatial.Controls.MapPointLayer
    Private srcEdgeFL As DotSpatial.Controls.MapLineLayer
    ''' <summary>
    ''' Target map layers wrap cartogramTIN's feature sets. setDisplayMaps builds them, and
    ''' updateDisplayMap does not touch them.
    ''' </summary>
    Private WithEvents trgMap As DotSpatial.Controls.Map 'Target map, changes when user moves nodes
    Private trgNodeFL As DotSpatial.Controls.MapPointLayer
    Private trgEdgeFL As DotSpatial.Controls.MapLineLayer
    ''' <summary>
    ''' Set by moveNode and subDivide, and cleared only by updateDisplayMap once it has rebuilt the
    ''' source layers.
    ''' </summary>
    Private TIN_layersNeedUpdating As Boolean = False

    'action history
    Private pActionStack As New Stack(Of IAction)
    ''' <summary>
    ''' Number of stack entries already covered by targetProcessingExtent. Entries above this count
    ''' are new. Undo decrements it once for each action it rolls back, so it follows the stack
    ''' downward.
    ''' </summary>
    Private pActionsProcessed As Integer

    'Custom class for ACTIONS / Change-History:
    Public Enum eActionType
        ''' <summary>
        ''' Kinds of recorded actions. Undo and the extent code check for Move to collect node IDs;
        ''' the other kinds only take part in rollback.
        ''' </summary>
        Move = 0
        subdivide = 1
        splitEdge = 2
        flipEdge = 3
    End Enum
    Public Enum eHexDirection
        ''' <summary>
        ''' The six lattice directions, counterclockwise from +x in 60-degree steps. getNextEdges
        ''' adds 1 for each following edge, wrapping at 6, and adding 3 gives the opposite direction
        ''' (right 0 becomes left 3).
        ''' </summary>
        right = 0
        upRight = 1
        upLeft = 2
        left = 3
        downleft = 4
        downright = 5
    End Enum
    Public Enum eTransformationSide
        source = 0
        cartogram = 1
        cartogramTransferToSource = 2
    End Enum
    Private Enum hexagonType
        Convex = 0
        Chevron = 1
        Arrow = 2
        LightningBolt = 3
        Star = 4
    End Enum
    ''' <summary>
    ''' One entry of the edit history. Description produces the comma-separated line written to
    ''' action.txt, createFromParam rebuilds an entry from that line split at commas with param(0)
    ''' as the type word, and rollBack reverses the edit on the given cartogram. GroupWithPrevious
    ''' True ties an entry to the one pushed before it, so Undo reverses both as one step.
    ''' </summary>
    Public Interface IAction
        ReadOnly Property Type As eActionType
        ReadOnly Property Description As String
        Property GroupWithPrevious As Boolean
        ReadOnly Property canRollBack As Boolean
        ReadOnly Property extent As Extent
        Sub createFromParam(param() As String)
        Sub rollBack(TIN As cCartogram)
    End Interface
    ''' <summary>
    ''' Records one node move in one of the two networks, with both positions, so the move can be
    ''' written out, reloaded and reversed.
    ''' </summary>
    Public Class CMoveAction
        Implements IAction
        Dim pNodeID As Integer
        Dim pFromCoord As Coordinate
        Dim pToCoord As Coordinate
        Dim pGroupWithPrev As Boolean
        ''' <summary>
        ''' Chooses which network rollBack moves: True selects mapTIN and False selects
        ''' cartogramTIN.
        ''' </summary>
        Dim pOnSourceMap As Boolean = True
        ''' <summary>
        ''' Stays -1 when no time is passed, and is written to the description as -1.
        ''' </summary>
        Dim pElapsedSeconds As Double = -1
        Dim pTag As String = "no_tag"

        'constructor stores the old and new coordinates
        Public Sub New(nodeID As Integer, fromCoord As Coordinate, toCoord As Coordinate,
                       groupWithPrev As Boolean, onSourceMap As Boolean,
                       Optional elapsedSeconds As Double = -1, Optional tag As String = "no_tag")
            pNodeID = nodeID
            ' New Coordinate objects are built here, so the record keeps these values even if the
            ' caller's coordinates change later.
            pFromCoord = New Coordinate(fromCoord.X, fromCoord.Y)
            pToCoord = New Coordinate(toCoord.X, toCoord.Y)
            pGroupWithPrev = groupWithPrev
            pOnSourceMap = onSourceMap
            pElapsedSeconds = elapsedSeconds
            pTag = tag
        End Sub

        ''' <summary>
        ''' Rebuilds a move from a saved action line already split at commas, as actionFromText
        ''' does.
        ''' </summary>
        Public Sub New(param() As String)

            createFromParam(param)

        End Sub

        Public ReadOnly Property Type As eActionType Implements IAction.Type
            Get
                Return eActionType.Move
            End Get

        End Property

        ''' <summary>
        ''' Str puts a leading space before non-negative numbers. For node 12 moved from (1,2) to
        ''' (3,4), grouped, on the source map and with no time, the result is "move, 12, 1, 2, 3,
        ''' 4,True,True, -1, no_tag". That gives ten fields, and createFromParam reads them back by
        ''' position.
        ''' </summary>
        Public ReadOnly Property Description As String Implements IAction.Description
            Get
                Dim s As String = "move"
                s = s & "," & Str(pNodeID)
                s = s & "," & Str(pFromCoord.X)
                s = s & "," & Str(pFromCoord.Y)
                s = s & "," & Str(pToCoord.X)
                s = s & "," & Str(pToCoord.Y)
                If pGroupWithPrev Then
                    s = s & ",True"
                Else
                    s = s & ",False"
                End If
                Dim tmpSt As String
                If pOnSourceMap = True Then
                    tmpSt = "True"
                Else
                    tmpSt = "False"
                End If
                s = s & "," & tmpSt
                s = s & ", " & Str(pElapsedSeconds)
                ' Commas in the tag are replaced with underscores, so splitting the line at commas
                ' still gives the tag as a single last field.
                s = s & ", " & pTag.Replace(",", "_")
                Return s

            End Get

        End Property

        Public ReadOnly Property nodeID As Integer
            Get
                Return pNodeID
            End Get

        End Property

        ''' <summary>
        ''' Moves the node back to its recorded start in the same network. The arguments match the
        ''' ones moveNodes uses for the forward move, so undo goes through the same network call.
        ''' </summary>
        Public Sub rollBack(tinCart As cCartogram) Implements IAction.rollBack
            If pOnSourceMap Then
                tinCart.mapTIN.moveNode(pNodeID, pFromCoord.X, pFromCoord.Y, False, True, True, False)
            Else
                tinCart.cartogramTIN.moveNode(pNodeID, pFromCoord.X, pFromCoord.Y, False, True, True, False)
            End If

        End Sub

        Public Property GroupWithPrevious As Boolean Implements IAction.GroupWithPrevious
            Get
                Return pGroupWithPrev
            End Get
            Set(value As Boolean)
                pGroupWithPrev = value
            End Set
        End Property

        Public ReadOnly Property canRollBack As Boolean Implements IAction.canRollBack    'some actions can be undone while others can not be rolled back
            Get
                Return True         'all MoveNode actions can be rolled back
            End Get
        End Property

        ''' <summary>
        ''' Fields 1 to 6 must be present. Fields 7 to 9 are read only when the line is long enough,
        ''' so shorter lines load with the defaults: source map, -1 seconds and "no_tag". CDbl and
        ''' CInt accept the leading spaces that Str wrote.
        ''' </summary>
        Public Sub createFromParam(param() As String) Implements IAction.createFromParam
            pNodeID = CInt(param(1))
            pFromCoord = New Coordinate(CDbl(param(2)), CDbl(param(3)))
            pToCoord = New Coordinate(CDbl(param(4)), CDbl(param(5)))
            GroupWithPrevious = CBool(param(6))
            If UBound(param) >= 7 Then
                ' Any value other than exactly "False" leaves the move on the source map,
                ' including " False" with a leading space.
                If param(7) = "False" Then
                    pOnSourceMap = False
                Else
                    pOnSourceMap = True
                End If
            End If
            If UBound(param) >= 8 Then
                ' A non-numeric time field is ignored, and the time stays at -1.
                If IsNumeric(param(8)) Then pElapsedSeconds = CDbl(param(8))
            End If
            If UBound(param) >= 9 Then
                pTag = param(9)
            End If
        End Sub

        ''' <summary>
        ''' Box around the start and end points. A move from (1,2) to (3,4) gives X 1 to 3 and Y 2
        ''' to 4.
        ''' </summary>
        Public ReadOnly Property extent As Extent Implements IAction.extent
            Get
                Dim xt As New Extent(pFromCoord.X, pFromCoord.Y, pFromCoord.X, pFromCoord.Y)
                xt.ExpandToInclude(pToCoord.X, pToCoord.Y)
                Return xt

            End Get
        End Property

    End Class
    ''' <summary>
    ''' Records an edge flip by edge ID only. It carries no coordinates, so extent is Nothing and
    ''' Undo adds no nodes for it to the redraw area.
    ''' </summary>
    Public Class cFlipEdgeAction
        Implements IAction
        Dim pEdgeID As Integer
        Dim pGroupWithPrev As Boolean
        Dim pElapsedSeconds As Double = -1

        Public Sub New(edgeID As Integer, groupWithPrev As Boolean, Optional elapsedSeconds As Double = -1)
            pEdgeID = edgeID
            pGroupWithPrev = groupWithPrev
            pElapsedSeconds = elapsedSeconds
        End Sub

        Public ReadOnly Property Type As eActionType Implements IAction.Type
            Get
                Return eActionType.flipEdge
            End Get

        End Property

        Public ReadOnly Property Description As String Implements IAction.Description
            Get
                ' Saved as "flipEdge, id,flag, time". actionFromText keeps only "move" lines, so
                ' flips are written out but not restored when loading.
                Dim s As String = "flipEdge"
                s = s & "," & Str(pEdgeID)
                If pGroupWithPrev Then
                    s = s & ",True"
                Else
                    s = s & ",False"
                End If
                s = s & ", " & Str(pElapsedSeconds)
                Return s

            End Get

        End Property

        Public Property GroupWithPrevious As Boolean Implements IAction.GroupWithPrevious
            Get
                Return pGroupWithPrev
            End Get
            Set(value As Boolean)
                pGroupWithPrev = value
            End Set
        End Property

        Public ReadOnly Property canRollBack As Boolean Implements IAction.canRollBack   'some actions can be undone while others can not be rolled back
            Get
                Return True         'all FlipEdge actions can be rolled back
            End Get
        End Property

        Public ReadOnly Property extent As Extent Implements IAction.extent
            Get
                Return Nothing

            End Get

        End Property

        Public Sub createFromParam(param() As String) Implements IAction.createFromParam
            pEdgeID = CInt(param(1))
            GroupWithPrevious = CBool(param(2))

        End Sub


        ''' <summary>
        ''' Reverses the flip by calling flipEdge again on the same edge ID in both networks.
        ''' </summary>
        Public Sub rollBack(cartogram As cCartogram) Implements IAction.rollBack
            cartogram.mapTIN.flipEdge(pEdgeID)
            cartogram.cartogramTIN.flipEdge(pEdgeID)

        End Sub


    End Class
    ''' <summary>
    ''' Records an edge split by the ID of the edge that was split. Like a flip, it carries no
    ''' extent and is not restored from a saved file.
    ''' </summary>
    Public Class cSplitEdgeAction
        Implements IAction
        Dim pEdgeID As Integer
        Dim pGroupWithPrev As Boolean
        Dim pElapsedSeconds As Double = -1

        Public Sub New(edgeID As Integer, groupWithPrev As Boolean, Optional elapsedSeconds As Double = -1)
            pEdgeID = edgeID
            pGroupWithPrev = groupWithPrev
            pElapsedSeconds = elapsedSeconds
        End Sub

        Public ReadOnly Property canRollBack As Boolean Implements IAction.canRollBack
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property Description As String Implements IAction.Description
            Get
                Dim s As String = "splitEdge"
                s = s & "," & Str(pEdgeID)
                If pGroupWithPrev Then
                    s = s & ",True"
                Else
                    s = s & ",False"
                End If
                s = s & ", " & Str(pElapsedSeconds)
                Return s

            End Get
        End Property

        Public ReadOnly Property extent As Extent Implements IAction.extent
            Get
                Return Nothing

            End Get

        End Property

        Public Property GroupWithPrevious As Boolean Implements IAction.GroupWithPrevious
            Get
                Return pGroupWithPrev
            End Get
            Set(value As Boolean)
                pGroupWithPrev = value
            End Set
        End Property

        Public ReadOnly Property Type As eActionType Implements IAction.Type
            Get
                Return eActionType.splitEdge
            End Get
        End Property

        Public Sub createFromParam(param() As String) Implements IAction.createFromParam
            pEdgeID = CInt(param(1))
            GroupWithPrevious = CBool(param(2))
        End Sub

        ''' <summary>
        ''' Both networks are asked to undo the split of the same edge ID, which keeps their
        ''' numbering in step.
        ''' </summary>
        Public Sub rollBack(cartogram As cCartogram) Implements IAction.rollBack
            cartogram.mapTIN.undoSplitEdge(pEdgeID)
            cartogram.cartogramTIN.undoSplitEdge(pEdgeID)

        End Sub
    End Class
    ''' <summary>
    ''' Records a grid subdivision. It has no parameters, and Description is just the type word.
    ''' </summary>
    Public Class cSubdivideAction
        Implements IAction

        Public ReadOnly Property canRollBack As Boolean Implements IAction.canRollBack
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property Description As String Implements IAction.Description
            Get
                Return "subdivide"
            End Get
        End Property

        Public ReadOnly Property extent As Extent Implements IAction.extent
            Get
                Return Nothing
            End Get
        End Property

        Public Property GroupWithPrevious As Boolean Implements IAction.GroupWithPrevious
            Get
                ' Always False, and the setter ignores its value. An undo walk that reaches a
                ' subdivide therefore stops there and includes it.
                Return False
            End Get
            Set(value As Boolean)
            End Set
        End Property

        Public ReadOnly Property Type As eActionType Implements IAction.Type
            Get
                Return eActionType.subdivide
            End Get
        End Property

        Public Sub createFromParam(param() As String) Implements IAction.createFromParam
            'there are no param
        End Sub

        Public Sub rollBack(TIN As cCartogram) Implements IAction.rollBack

            ' Both networks are replaced by the objects unSubdivide returns, and the layer names
            ' the creation paths use are then set on their feature sets.
            TIN.mapTIN = TIN.mapTIN.unSubdivide
            TIN.cartogramTIN = TIN.cartogramTIN.unSubdivide
            TIN.mapTIN.nodeFS.Name = "Map Nodes"
            TIN.mapTIN.edgeFS.Name = "Map Edges"
            TIN.cartogramTIN.nodeFS.Name = "Cartogram Nodes"
            TIN.cartogramTIN.edgeFS.Name = "Cartogram Edges"

        End Sub

    End Class

    'Constructors
    Public Sub New()
        ' Only mapTIN is created here. cartogramTIN stays Nothing until a create or load method
        ' sets it, and methods that read it need that to have happened first.
        mapTIN = New cTriangularNetwork
    End Sub
    Public Sub New(inMapTIN As cTriangularNetwork, inCartogramTIN As cTriangularNetwork)

        createTransformation(inMapTIN, inCartogramTIN)

    End Sub
    ''' <summary>
    ''' rectangleOutline goes to the squareGrid parameter of the side-length overload, so True
    ''' builds the square-based triangle grid.
    ''' </summary>
    Public Sub New(xt As Extent, sideLength As Double, prj As DotSpatial.Projections.ProjectionInfo, Optional rectangleOutline As Boolean = False)

        createTransformation(xt, sideLength, prj, rectangleOutline)

    End Sub
    ''' <summary>
    ''' mapTIN is created first because loadSourceTIN loads line and point files into the existing
    ''' object rather than replacing it.
    ''' </summary>
    Public Sub New(filename As String, PT As TalneTro.Feedback.ProgressTracker)
        mapTIN = New cTriangularNetwork

        If loadTransformation(filename, PT) Then
        Else
            mapTIN = New cTriangularNetwork
        End If
    End Sub
    ''' <summary>
    ''' The Integer argument selects the node-count overload, which works out a side length from the
    ''' extent.
    ''' </summary>
    Public Sub New(XT As Extent, targetNumNodes As Integer, prj As DotSpatial.Projections.ProjectionInfo)

        createTransformation(XT, targetNumNodes, prj, False)

    End Sub
    ''' <summary>
    ''' Extracts the zip into a new folder beside it, loads source.shp into mapTIN and target.shp
    ''' into cartogramTIN, restores the move history, and deletes the folder. PT is used without a
    ''' null check, so it must be supplied.
    ''' </summary>
    Public Function loadTransformation(filename As String, PT As TalneTro.Feedback.ProgressTracker) As Boolean

        PT.initializeTask("Creating temporary folder...")
        'get an unused folder to extract to
        Dim fname As String = filename & "_folder"
        Dim fullname As String = fname
        Dim b As Integer = 1
        ' Finds a folder name not yet in use. For "a.zip" it tries "a.zip_folder", then
        ' "a.zip_folder 1", "a.zip_folder 2" and so on, with the space coming from Str.
        Do While System.IO.Directory.Exists(fullname)
            fullname = fname & Str(b)
            b += 1
        Loop
        fname = fullname
        System.IO.Directory.CreateDirectory(fname)
        PT.finishTask("Creating temporary folder...")

        'unZip the zip file to disk
        Using zip As ZipFile = ZipFile.Read(filename)
            For Each e As ZipEntry In zip
                ' Entries whose resolved path would fall outside the extraction folder are not
                ' written.
                If entryInsideFolder(fname, e.FileName) Then
                    e.Extract(fname, ExtractExistingFileAction.OverwriteSilently)
                End If
            Next
        End Using

        'load the transformation from the shapefiles
        loadSourceTIN(fname & "\source.shp", PT)
        ' Loads the target only after the source has been loaded.
        loadTargetTIN(fname & "\target.shp", PT)

        'read action history and populate action stack
        Dim actionFileName As String = fname & "\action.txt"
        If File.Exists(actionFileName) Then readActions(actionFileName)
        ' Everything loaded counts as processed, so targetProcessingExtent looks only at edits
        ' made after loading.
        pActionsProcessed = pActionStack.Count

        'delete the temporary folder and all its contents
        TalneTro.bkFiles.deleteFolderAndContents(fname)

        Return True

    End Function
    ''' <summary>
    ''' Both paths are made absolute, and one separator is appended to the base so that
    ''' "C:\a\x_folder" does not match "C:\a\x_folder1\f". An entry such as "..\f.shp" resolves to
    ''' the parent folder and returns False. The comparison ignores case.
    ''' </summary>
    Private Shared Function entryInsideFolder(folder As String, entryName As String) As Boolean
        Dim baseFull As String = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim targetFull As String = Path.GetFullPath(Path.Combine(folder, entryName))
        Return targetFull.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' bufferPct is a percent and is passed on as a fraction, so 10 becomes 0.1.
    ''' </summary>
    Public Sub createTransformation(xt As Extent, bufferPct As Double, targetNumNodes As Integer, prj As DotSpatial.Projections.ProjectionInfo, Optional rectangleOutline As Boolean = False)

        '1. resize the extent according to the buffer size (which is a percent)
        Dim newXt As Extent = TalneTro.dsUtils.ExtentUtils.resizeByFactor(xt, bufferPct / 100)

        '2. make side length from the target size
        Dim area, sideLength As Double
        area = newXt.Width * newXt.Height
        ' Each node of an equilateral lattice with side s covers s squared times root 3 over 2 of
        ' area, so s is the square root of area divided by n times 0.866. For a 1000 by 1000
        ' extent and 10000 nodes: 1e6 / 8660.25 = 115.47, giving s of about 10.75.
        sideLength = Math.Sqrt(area / (targetNumNodes * Math.Sqrt(3) / 2))

        createTransformation(newXt, sideLength, prj, rectangleOutline)

    End Sub
    Public Sub createTransformation(xt As Extent, targetNumNodes As Integer, prj As DotSpatial.Projections.ProjectionInfo, Optional rectangleOutline As Boolean = False)

        'make side length from the target size
        Dim area, sideLength As Double
        area = xt.Width * xt.Height
        ' Same side-length formula as the buffered overload, applied to the extent unchanged.
        sideLength = Math.Sqrt(area / (targetNumNodes * Math.Sqrt(3) / 2))

        createTransformation(xt, sideLength, prj, rectangleOutline)

    End Sub
    ''' <summary>
    ''' Builds a triangle grid over the extent, turns it into mapTIN, adds the surplus and exclusion
    ''' columns, counts surplus, and copies mapTIN to cartogramTIN so that both start with identical
    ''' geometry and numbering.
    ''' </summary>
    Public Sub createTransformation(xt As Extent, sideLength As Double, prj As DotSpatial.Projections.ProjectionInfo, Optional squareGrid As Boolean = False)

        Dim sourceNet As FeatureSet
        'Make the source grid. Default = equilateral triangles, optional = Square
        If squareGrid Then
            sourceNet = cTopoBuilder.SquareTriangleGrid(xt, sideLength, prj)
        Else
            sourceNet = cTopoBuilder.EquilateralTriangleGrid(xt, sideLength, prj)
        End If

        ' Uses the same builder arguments as the other polygon-loading paths in this class.
        mapTIN = cTopoBuilder.buildTINfromPolyFS(sourceNet, 0.000001, Nothing, -1, 10000)
        mapTIN.updateNodeIndex(True)

        ' The columns are added before countSurplus, which writes EdgeSurplus, DisplayCat and
        ' EdgeNode and reads Exclude.
        addEdgeExcludeField()
        addNodeFields()
        countSurplus()

        mapTIN.nodeFS.Name = "Map Nodes"
        mapTIN.edgeFS.Name = "Map Edges"

        ' The copy is made after the fields are set up and surplus is counted on mapTIN.
        cartogramTIN = mapTIN.copyTIN
        cartogramTIN.nodeFS.Name = "Cartogram Nodes"
        cartogramTIN.edgeFS.Name = "Cartogram Edges"

    End Sub
    ''' <summary>
    ''' Builds both networks from triangle polygon shapefiles. When no cartogram file is given, the
    ''' map file is used for both.
    ''' </summary>
    Public Sub createTransformation(mapTriangleSF As String, Optional cartogramTriangleSF As String = "", Optional p As TalneTro.Feedback.ProgressTracker = Nothing)

        If cartogramTriangleSF = "" Then cartogramTriangleSF = mapTriangleSF

        Dim mapTrianglesFS As FeatureSet = CType(FeatureSet.OpenFile(mapTriangleSF), FeatureSet)
        Dim cartTrianglesFS As FeatureSet
        'can't open the SAME file twice
        If cartogramTriangleSF = mapTriangleSF Then
            ' Both networks are built from this single feature set, by two separate builder calls.
            cartTrianglesFS = mapTrianglesFS
        Else
            cartTrianglesFS = CType(FeatureSet.OpenFile(cartogramTriangleSF), FeatureSet)
        End If

        Dim mapTYN As cTriangularNetwork = cTopoBuilder.buildTINfromPolyFS(mapTrianglesFS, 0.000001, Nothing, -1, 10000)
        Dim cartTYN As cTriangularNetwork = cTopoBuilder.buildTINfromPolyFS(cartTrianglesFS, 0.000001, Nothing, -1, 10000)

        createTransformation(mapTYN, cartTYN)

    End Sub
    ''' <summary>
    ''' Does nothing when inMapTIN is Nothing, so the existing networks stay. Otherwise the map
    ''' network is set up as in the grid overload, and the cartogram is the given network or a copy
    ''' of the map.
    ''' </summary>
    Public Sub createTransformation(inMapTIN As cTriangularNetwork, inCartogramTIN As cTriangularNetwork)

        If inMapTIN IsNot Nothing Then
            mapTIN = inMapTIN

            mapTIN.updateNodeIndex(False)

            addEdgeExcludeField()
            addNodeFields()
            countSurplus()

            mapTIN.nodeFS.Name = "Map Nodes"
            mapTIN.edgeFS.Name = "Map Edges"

            If inCartogramTIN Is Nothing Then
                cartogramTIN = mapTIN.copyTIN
            Else
                cartogramTIN = inCartogramTIN
            End If

            cartogramTIN.nodeFS.Name = "Cartogram Nodes"
            cartogramTIN.edgeFS.Name = "Cartogram Edges"

        End If

    End Sub
    ''' <summary>
    ''' Writes both networks' edges and the action history into a new folder, zips its files and
    ''' deletes the folder. With overwriteIfExists False and an existing file, returns False without
    ''' writing the zip; it also returns False when the zip cannot be saved.
    ''' </summary>
    Public Function saveTransformation(filename As String, Optional overwriteIfExists As Boolean = True) As Boolean

        'get unused shapefile paths to save to
        Dim fname As String = filename & "_folder"
        ' Same unused-folder naming as in loadTransformation.
        Dim fullname As String = fname
        Dim b As Integer = 1
        Do While System.IO.Directory.Exists(fullname)
            fullname = fname & Str(b)
            b += 1
        Loop

        fname = fullname
        System.IO.Directory.CreateDirectory(fname)
        'Save the shapefiles
        Dim shpFileSource As String = fname & "\source.shp"
        ' Only the edges are written. loadSourceTIN and loadTargetTIN rebuild the networks from
        ' these line shapefiles.
        mapTIN.saveEdges(shpFileSource, True)

        Dim shpFileTarget As String = fname & "\target.shp"
        cartogramTIN.saveEdges(shpFileTarget, True)

        Dim actionFileName As String = fname & "\action.txt"
        ' A stack enumerates from the top, so action.txt lists the newest action first.
        ' readActions reverses the lines before pushing them to restore the order.
        Dim actSW As New StreamWriter(actionFileName)
        For Each act As IAction In pActionStack
            actSW.WriteLine(act.Description)
        Next
        actSW.Close()

        'check for and delete existing zip.
        If System.IO.File.Exists(filename) Then
            If overwriteIfExists = False Then
                TalneTro.bkFiles.deleteFolderAndContents(fname)
                Return False
            Else
                System.IO.File.Delete(filename)
            End If
        End If

        'zip up the shapefiles
        Dim done As Boolean = False
        Using zip As New ZipFile()
            zip.AddFiles(Directory.GetFiles(fname), False, "")  'adds files to the zip, internally in root folder
            Dim kz As Integer = 0
            ' Makes up to ten save attempts with waits of 1, 4, 9 … 100 ms, 385 ms in all. After
            ' the tenth failure the loop ends without raising the error, and False is returned.
            While done = False And kz < 10
                kz += 1
                done = True
                Try
                    System.Threading.Thread.Sleep(CInt(kz ^ 2))
                    zip.Save(filename)                          'writes the zip to disk
                Catch ex As Exception
                    done = False
                End Try
            End While

        End Using

        'delete the temporary folder and all its contents
        TalneTro.bkFiles.deleteFolderAndContents(fname)

        Return done
    End Function

    ''' <summary>
    ''' Loads mapTIN according to the feature type. Line files are read into the existing object,
    ''' polygon files become a new network with the file's projection and a built index, and point
    ''' files go to the point loader. Any other type shows a message and returns before the layer
    ''' names are set.
    ''' </summary>
    Public Sub loadSourceTIN(inputShapefile As String, Optional PT As TalneTro.Feedback.ProgressTracker = Nothing)
        If PT IsNot Nothing Then PT.initializeTask("Loading TIN...")
        Dim FS As FeatureSet = TalneTro.dsUtils.FS.loadInFeatureMode(inputShapefile)


        Select Case FS.FeatureType
            Case FeatureType.Line
                ' Loads into the current mapTIN object, so mapTIN must not be Nothing here.
                mapTIN.loadFromEdgeFeatureSet(FS, PT)
            Case FeatureType.Polygon
                mapTIN = cTopoBuilder.buildTINfromPolyFS(FS, 0.000001, PT, -1, 10000)
                mapTIN.prj = FS.Projection
                mapTIN.updateNodeIndex(True)

            Case FeatureType.Point
                mapTIN.loadTINfromPointShapefile(inputShapefile, True, 0.01, 0.001, PT)
            Case Else
                MsgBox("Error in cTriangularCartogram.loadTin: Input must be a line or polygon shapefile.")
                Exit Sub
        End Select
        mapTIN.nodeFS.Name = "Map Nodes"
        mapTIN.edgeFS.Name = "Map Edges"


        If PT IsNot Nothing Then PT.finishTask("Loading TIN...")

    End Sub
    ''' <summary>
    ''' Always starts with a new network, so it does not depend on an earlier cartogramTIN. Point
    ''' and other file types leave that new, empty network in place.
    ''' </summary>
    Public Sub loadTargetTIN(inputShapefile As String, Optional PT As TalneTro.Feedback.ProgressTracker = Nothing)


        cartogramTIN = New cTriangularNetwork
        Dim FS As FeatureSet = TalneTro.dsUtils.FS.loadInFeatureMode(inputShapefile)

        Select Case FS.FeatureType
            Case FeatureType.Line
                cartogramTIN.loadFromEdgeFeatureSet(FS, PT)
            Case FeatureType.Polygon
                cartogramTIN = cTopoBuilder.buildTINfromPolyFS(FS, 0.000001, PT, -1, 10000)
                cartogramTIN.updateNodeIndex(True)
            Case Else
                'ignore other file types
        End Select
        ' The names are set even when the file type was not recognised.
        cartogramTIN.nodeFS.Name = "Cartogram Nodes"
        cartogramTIN.edgeFS.Name = "Cartogram Edges"

    End Sub
    Public Sub indexTINs()

        mapTIN.updateNodeIndex(True)
        cartogramTIN.updateNodeIndex(True)

    End Sub

    ''' <summary>
    ''' Both networks of the result are copies of this object's cartogram, so the new transformation
    ''' starts as an identity mapping on the deformed shape. Its action stack starts empty, and no
    ''' surplus columns are added.
    ''' </summary>
    Public Function secondaryTransformation(PT As TalneTro.Feedback.ProgressTracker) As cCartogram

        Dim output As New cCartogram

        PT.initializeTask("Creating secondary transformation...")

        output.mapTIN = cartogramTIN.copyTIN
        output.cartogramTIN = cartogramTIN.copyTIN

        PT.finishTask("Creating secondary transformation...")

        Return output

    End Function

    ''' <summary>
    ''' Subdivides both networks and records a single subdivide action. addNodeFields only adds
    ''' missing columns to the new mapTIN and does not recount surplus. PT must be supplied.
    ''' </summary>
    Public Sub subDivide(PT As TalneTro.Feedback.ProgressTracker)
        PT.initializeTask("subdividing grid triangles...")
        mapTIN = mapTIN.subdivide(PT)
        addNodeFields()
        ' cartogramTIN may still be Nothing after the default constructor, in which case only the
        ' map is subdivided.
        If cartogramTIN IsNot Nothing Then cartogramTIN = cartogramTIN.subdivide(PT)
        Dim act As IAction = New cSubdivideAction
        pActionStack.Push(act)
        TIN_layersNeedUpdating = True
        PT.finishTask("subdividing...")
    End Sub
    'Functions to move nodes of the 2 triangular networks
    Public Function moveNodes(nodeList As IEnumerable(Of Integer), newC As List(Of Coordinate), Optional onSourceTIN As Boolean = True, Optional groupWithPrevious As Boolean = False, Optional checkTopology As Boolean = True, Optional elapsedSeconds As Double = -1, Optional tag As String = "no_tag") As SortedSet(Of Integer)

        ' On success this set is returned empty, which is the same result as rejected input. When
        ' the topology check finds broken triangles, their IDs are returned and no node is moved.
        Dim output As New SortedSet(Of Integer)

        'quick data checks
        If nodeList Is Nothing Then Return output
        If nodeList.Count = 0 Then Return output
        If newC Is Nothing Then Return output
        ' Each node must have exactly one target coordinate, paired by position.
        If newC.Count <> nodeList.Count Then Return output
        'which TIN?
        Dim TIN As cTriangularNetwork
        If onSourceTIN Then
            TIN = mapTIN
        Else
            TIN = cartogramTIN
        End If
        'check topology when moving these nodes
        Dim brokenList As New SortedSet(Of Integer)
        If checkTopology Then
            Dim newX(nodeList.Count - 1), newY(nodeList.Count - 1) As Double
            For k = 0 To nodeList.Count - 1
                newX(k) = newC.Item(k).X
                newY(k) = newC.Item(k).Y
            Next
            ' All the proposed moves are checked together, so a batch that is valid only as a
            ' whole is accepted.
            brokenList = TIN.brokenTriangles(nodeList.ToArray, newX, newY)
        End If
        'Move the nodes, create the actions
        If brokenList.Count = 0 Then
            For k = 0 To newC.Count - 1
                'moveNode 1 at a time, with full args.
                Dim nID As Integer = nodeList.ElementAtOrDefault(k)
                Dim fCoord As Coordinate = TIN.nodeCoordinate(nID)
                ' The old position is copied before the move, so the record keeps it after the
                ' node has moved.
                fCoord = New Coordinate(fCoord.X, fCoord.Y)

                Dim tCoord As New Coordinate(newC(k).X, newC(k).Y)

                ' Same arguments as CMoveAction.rollBack uses, so a move and its undo take the
                ' same path through the network.
                TIN.moveNode(nID, tCoord.X, tCoord.Y, False, True, True, False)

                'make the actionlist
                Dim act As IAction = New CMoveAction(nID, fCoord, tCoord, groupWithPrevious, onSourceTIN, elapsedSeconds, tag)
                pActionStack.Push(act)
                ' Only the first move uses the caller's flag; the rest are grouped behind it. For
                ' three nodes with groupWithPrevious False the flags are False, True, True, so a
                ' single Undo reverses all three. Unlike moveNode, this method does not set
                ' TIN_layersNeedUpdating.
                groupWithPrevious = True
            Next
            ' The node index is rebuilt once, after the whole batch.
            TIN.updateNodeIndex(False)
            Return brokenList

        Else
            Return brokenList
        End If


    End Function
    ''' <summary>
    ''' Moves one node in the chosen network and records the move only when the network reports
    ''' success. The updateIndex flag is passed inverted as the fifth argument, and force is passed
    ''' through unchanged.
    ''' </summary>
    Public Function moveNode(nodeID As Integer, newX As Double, newY As Double, Optional updateIndex As Boolean = True, Optional force As Boolean = False, Optional groupWithPrevious As Boolean = False, Optional onSourceMap As Boolean = True, Optional elapsedSeconds As Double = -1, Optional tag As String = "no_tag") As Boolean

        Dim TIN As cTriangularNetwork
        If onSourceMap Then
            TIN = mapTIN
        Else
            TIN = cartogramTIN
        End If

        Dim fromCoord As Coordinate = TIN.nodeCoordinate(nodeID)
        ' A copy is taken before the move, for the same reason as in moveNodes.
        Dim fromCoord2 As New Coordinate(fromCoord.X, fromCoord.Y)

        Dim result As Boolean = TIN.moveNode(nodeID, newX, newY, False, Not updateIndex, force, False)

        If result Then

            Dim toCoord As New Coordinate(newX, newY)    'constructor copies as new coord, doesn't link
            Dim act As IAction = New CMoveAction(nodeID, fromCoord2, toCoord, groupWithPrevious, onSourceMap, elapsedSeconds, tag)
            pActionStack.Push(act)

            TIN_layersNeedUpdating = True

        End If

        Return result

    End Function
    ''' <summary>
    ''' Works out a smoothed position for one node and moves it there through moveNode, so the move
    ''' is recorded and can be undone. By default it works on the cartogram, and the centre is
    ''' recalculated from the current neighbours on each call. It returns False for a NaN target or
    ''' a move the network refuses.
    ''' </summary>
    Public Function ironGridNode(nodeID As Integer, Optional method As eSmoothFunc = eSmoothFunc.boundKernelCenter, Optional wt As Double = 1, Optional groupWithPrevious As Boolean = False, Optional onSourceMap As Boolean = False, Optional updateIndex As Boolean = True) As Boolean
        'default is the Bounded Kernel Center, or optionally any of the smoothing methods of the network

        Dim TIN As cTriangularNetwork
        If onSourceMap Then
            TIN = mapTIN
        Else
            TIN = cartogramTIN
        End If

        Dim result As Boolean = False
        Dim mxy As geoPoint
        'recalculate each time, rather than set the center once and store
        If method = eSmoothFunc.boundKernelCenter Then
            ' boundKernelCenter takes a cartogram flag, so the source-map flag is inverted here.
            mxy = boundKernelCenter(nodeID, Not (onSourceMap))

        Else
            mxy = TIN.smoothNodeLoc(nodeID, wt, method)
        End If
        If Not Double.IsNaN(mxy.X) Then    'no move to NaN
            Dim fromCoord As Coordinate = TIN.nodeCoordinate(nodeID)

            ' When the target equals the current position, no action is recorded, but the call
            ' still counts as a success.
            If mxy.X <> fromCoord.X Or mxy.Y <> fromCoord.Y Then
                ' force is False, so the network's own checks can refuse the move.
                result = moveNode(nodeID, mxy.X, mxy.Y, updateIndex, False, groupWithPrevious, onSourceMap)
            Else
                result = True
            End If
        End If

        Return result

    End Function
    'Function to find the actions of the last group
    Public Function lastActionGroup() As List(Of IAction)
        ' Walks down from the top while actions are flagged GroupWithPrevious. The first unflagged
        ' action, or the bottom one, starts the group and is included. Returns Nothing, not an
        ' empty list, when the stack is empty.
        If actionStack.Count = 0 Then Return Nothing

        Dim output As New List(Of IAction)

        ' The stack enumerator starts at the most recent action, so the walk runs from newest to
        ' oldest.
        Dim stepper As Stack(Of IAction).Enumerator = actionStack.GetEnumerator
        stepper.MoveNext()
        Dim act As IAction = stepper.Current
        output.Add(act)
        While act.GroupWithPrevious
            If Not stepper.MoveNext() Then Exit While
            act = stepper.Current
            output.Add(act)
        End While
        Return output
    End Function

    'Functions to manage constrained triangular networks
    Default Public ReadOnly Property nodeOnPolyBoundary(nodeID As Integer) As Boolean
        Get
            ' Returns False for every node until a boundary-marking method has created the column.
            ' As the class's default property, it answers obj(n).
            Dim nodeData As DataTable = cartogramTIN.nodeFS.DataTable
            If nodeData.Columns.Contains(onBoundaryFieldName) Then
                Return CBool(nodeData.Rows(nodeID).Item(onBoundaryFieldName))
            Else
                Return False
            End If
        End Get

    End Property
    ''' <summary>
    ''' Reads PopPoly from the map network only, and returns -1 when the column has not been
    ''' created.
    ''' </summary>
    Public ReadOnly Property nodePopPolyID(nodeID As Integer) As Integer
        Get
            'nodeData is on the mapTin ONLY:
            If mapTIN.nodeFS.DataTable.Columns.Contains(popPolyFieldName) Then
                Return CInt(mapTIN.nodeFS.DataTable.Rows(nodeID).Item(popPolyFieldName))
            Else
                Return -1
            End If
        End Get

    End Property
    ''' <summary>
    ''' Collects the distinct PopPoly values of the neighbouring nodes. A -1 is dropped only when
    ''' other values are present: neighbours with 3, 3 and -1 give {3}, while all -1 gives {-1}.
    ''' </summary>
    Public ReadOnly Property nodePopPolyIDs(nodeID As Integer) As List(Of Integer)
        Get
            Dim output As New Wintellect.PowerCollections.Set(Of Integer)

            For Each n As Integer In mapTIN.surroundingNodes(nodeID)
                output.Add(CInt(mapTIN.nodeFS.DataTable.Rows(n).Item(popPolyFieldName)))
            Next

            If output.Count > 1 Then output.Remove(-1)

            Return output.ToList
        End Get
    End Property
    ''' <summary>
    ''' Splits edge E in both networks, each at its own location, and gives the new node attributes
    ''' taken from the edge's ends. PopPoly is read before the split as the larger of the two end
    ''' values: -1 on one end and 4 on the other gives 4.
    ''' </summary>
    Public Function splitEdge(E As Integer, mapLoc As geoPoint, cartLoc As geoPoint) As Integer
        Dim ptFc As Integer = mapTIN.fromNode(E)
        Dim ptTc As Integer = mapTIN.toNode(E)
        Dim popPolyId As Integer = CInt(Math.Max(mapTIN.nodeFS.DataTable.Rows(ptFc).Item(popPolyFieldName), mapTIN.nodeFS.DataTable.Rows(ptTc).Item(popPolyFieldName)))

        'split the edge in both maps
        mapTIN.splitEdge(E, mapLoc, True)
        cartogramTIN.splitEdge(E, cartLoc, True)
        'add the appropriate action to the stack
        Dim act As IAction = New cSplitEdgeAction(E, False)
        ' The split is pushed ungrouped, so it forms its own undo step.
        actionStack.Push(act)

        Dim newN As Integer = mapTIN.numNodes - 1  'the new node is the last one

        'put the attributes of the new node
        Dim isBndry As Boolean = Me.nodeOnPolyBoundary(ptFc) And Me.nodeOnPolyBoundary(ptTc)
        mapTIN.nodeFS.DataTable.Rows(newN).Item(onBoundaryFieldName) = isBndry
        cartogramTIN.nodeFS.DataTable.Rows(newN).Item(onBoundaryFieldName) = isBndry
        mapTIN.nodeFS.DataTable.Rows(newN).Item(isJunctionFieldName) = False
        cartogramTIN.nodeFS.DataTable.Rows(newN).Item(isJunctionFieldName) = False
        'put the Poly ID into the new node
        mapTIN.nodeFS.DataTable.Rows(newN).Item(popPolyFieldName) = popPolyId
        cartogramTIN.nodeFS.DataTable.Rows(newN).Item(popPolyFieldName) = popPolyId

        Return newN


    End Function

    ''' <summary>
    ''' The getter reads the cartogram table and returns False when the column is missing. The
    ''' setter changes only boundary nodes and only the cartogram table, and clears the flag only
    ''' when the node has fewer than three bound neighbours. Setting True is always applied to a
    ''' boundary node.
    ''' </summary>
    Public Property nodeIsJunction(nodeID As Integer) As Boolean
        Get
            Dim tinData As DataTable = cartogramTIN.nodeFS.DataTable
            If tinData.Columns.Contains(isJunctionFieldName) Then
                Return CBool(tinData.Rows(nodeID).Item(isJunctionFieldName))
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            Dim tinData As DataTable = cartogramTIN.nodeFS.DataTable
            If nodeOnPolyBoundary(nodeID) Then
                If value OrElse boundNeighbors(nodeID).Count < 3 Then tinData.Rows(nodeID).Item(isJunctionFieldName) = value
            End If
        End Set
    End Property

    'For all the unbound neighbors of a gridNode: get 1 or more tiers of nodes
    Public Function unboundNeighbors(nodeID As Integer, Optional extendOut As Integer = 1) As SortedSet(Of Integer)
        ' Breadth-first search in tiers over mapTIN adjacency. Only non-boundary nodes are added
        ' and expanded, so the search never passes through a boundary. With extendOut 2, the seed
        ' itself is added in the second tier when it is unbound, since it neighbours the first
        ' tier. With extendOut of 0 or less, the result is empty.
        Dim output As New SortedSet(Of Integer)
        Dim nbrWalker As New Queue(Of Integer)
        nbrWalker.Enqueue(nodeID)
        While extendOut > 0
            extendOut -= 1
            Dim tmpNbrWalker As New Queue(Of Integer)
            Do Until nbrWalker.Count = 0
                Dim E = nbrWalker.Dequeue
                Dim unBndNbr As List(Of Integer) = mapTIN.surroundingNodes(E)
                For Each n In unBndNbr
                    If Not nodeOnPolyBoundary(n) AndAlso Not output.Contains(n) Then
                        output.Add(n)
                        tmpNbrWalker.Enqueue(n)

                    End If
                Next
            Loop
            nbrWalker = tmpNbrWalker
        End While
        Return output

    End Function
    ''' <summary>
    ''' Irons each unbound neighbour on the cartogram. The first move uses the caller's flag and the
    ''' rest are grouped with it, so the whole pass is undone as one step.
    ''' </summary>
    Public Sub ironUnboundNeighbors(nodeID As Integer, Optional extendOut As Integer = 1, Optional groupWithPrevious As Boolean = True, Optional updateIndex As Boolean = False)
        Dim unBndNbr As IEnumerable(Of Integer) = unboundNeighbors(nodeID, extendOut)
        For Each n In unBndNbr
            ironGridNode(n, , , groupWithPrevious, , updateIndex)
            groupWithPrevious = True
        Next
    End Sub

    ''' <summary>
    ''' Smooths cartogram nodes over one or more passes and returns the nodes left unmoved on the
    ''' last pass. It returns an empty list when no boundary column exists. Nodes on the hull are
    ''' never moved, and boundary nodes move only when weights are given. All moves are grouped with
    ''' the previous action, so an Undo also reverses whatever edit preceded them.
    ''' </summary>
    Public Function ironInteriorNodes(Optional lastMoveOnly As Boolean = True, Optional nodesToIron As IEnumerable(Of Integer) = Nothing, Optional numIterations As Integer = 1, Optional boundaryMoveWts As IEnumerable(Of Double) = Nothing) As List(Of Integer)

        Dim output As New List(Of Integer)
        If Not mapTIN.nodeFS.DataTable.Columns.Contains(onBoundaryFieldName) Then Return output

        Dim ironList As New List(Of Integer)
        'either the nodes near the last move only, or the given nodes, or all the nodes
        If lastMoveOnly Then

            Dim nodeIDs As New SortedSet(Of Integer)
            ' Takes the nodes moved in the most recent undo group, then expands them to two tiers
            ' of cartogram neighbours.
            For Each act In lastActionGroup()
                If act.Type = eActionType.Move Then
                    Dim MV As CMoveAction = CType(act, CMoveAction)
                    nodeIDs.Add(MV.nodeID)
                End If
            Next
            For Each n In cartogramTIN.nodeExtendedNeighbors(nodeIDs, 2, True)
                ironList.Add(n.ID)
            Next


        Else
            If nodesToIron IsNot Nothing Then
                ironList = nodesToIron.ToList
            Else
                For n = 0 To mapTIN.numNodes - 1
                    ironList.Add(n)
                Next
            End If
        End If
        Dim nodeData As DataTable = cartogramTIN.nodeFS.DataTable
        For counter As Integer = 1 To numIterations
            ' A fresh random permutation of list positions for each pass, so no node is always
            ' smoothed before its neighbours.
            Dim shufflePos() As Integer = TalneTro.Data.Sorting.randomOrder(ironList.Count)
            For g = 0 To shufflePos.Length - 1
                Dim pointID = ironList(shufflePos(g))
                If Not cartogramTIN.nodeOnHull(pointID) Then  ' only move INTERIOR nodes
                    Dim moved As Boolean
                    If Not nodeOnPolyBoundary(pointID) Then
                        moved = ironGridNode(pointID, , , True, , False)
                    Else
                        'boundary nodes move only if weights are given
                        If Not (boundaryMoveWts Is Nothing) Then
                            ' The weight is looked up by the node's position in ironList, not by
                            ' its node ID, so boundaryMoveWts must line up with ironList.
                            moved = ironGridNode(pointID, , boundaryMoveWts(shufflePos(g)), True, , False)

                        End If
                    End If
                    'if this is the last iteration, list the nodes that did not move
                    If counter = numIterations And Not moved Then output.Add(pointID)
                End If
            Next g
        Next counter
        ' The node index is rebuilt once, after all the passes.
        cartogramTIN.updateNodeIndex(False)

        Return output

    End Function

    Public Sub updateVertices()
        mapTIN.updateVertices()
        cartogramTIN.updateVertices()
    End Sub

    ''' <summary>
    ''' Undoes the most recent action group and returns the cartogram extent around the nodes
    ''' involved, or Nothing when there is nothing to undo or the top action cannot roll back.
    ''' Grouped actions are popped and reversed until the first ungrouped one, which starts the
    ''' group. That one is reversed too if it can be. With flags True, True, False, False from the
    ''' top down, three actions are undone and the fourth stays. Feature events are suspended during
    ''' the rollbacks.
    ''' </summary>
    Public Function Undo(PT As TalneTro.Feedback.ProgressTracker) As Extent

        If pActionStack Is Nothing Then Return Nothing
        If pActionStack.Count = 0 Then Return Nothing

        'if the last action CANNOT roll back, then disable undo entirely
        If Not pActionStack.Peek.canRollBack Then Return Nothing

        mapTIN.edgeFS.Features.SuspendEvents()
        mapTIN.nodeFS.Features.SuspendEvents()
        cartogramTIN.edgeFS.Features.SuspendEvents()
        cartogramTIN.nodeFS.Features.SuspendEvents()

        'Undo ALL the actions of the group back to the first action with its GroupWithPrevious flag = FALSE
        Dim nextAction As IAction = pActionStack.Pop
        Dim nextGroup As Boolean = nextAction.GroupWithPrevious
        Dim surroundingNodes As New SortedSet(Of Integer)
        While nextGroup
            If nextAction.Type = eActionType.Move Then
                Dim MV As CMoveAction = CType(nextAction, CMoveAction)
                surroundingNodes.Add(MV.nodeID)
            End If
            nextAction.rollBack(Me)
            pActionsProcessed -= 1
            ' When the stack runs out in the middle of a group, the loop ends, and the last action
            ' popped is handled by the steps below.
            If pActionStack.Count = 0 Then
                nextGroup = False
            Else
                nextAction = pActionStack.Pop
                nextGroup = nextAction.GroupWithPrevious
            End If
        End While
        If nextAction.Type = eActionType.Move Then
            Dim MV As CMoveAction = CType(nextAction, CMoveAction)
            surroundingNodes.Add(MV.nodeID)
        End If
        ' The action that starts the group is rolled back only when it allows this. It has already
        ' been popped either way.
        If nextAction.canRollBack Then
            nextAction.rollBack(Me)
            pActionsProcessed -= 1
        End If

        ' Only the map network's node index is refreshed here.
        mapTIN.updateNodeIndex(False)
        cartogramTIN.nodeFS.Features.ResumeEvents()
        cartogramTIN.edgeFS.Features.ResumeEvents()
        mapTIN.nodeFS.Features.ResumeEvents()
        mapTIN.edgeFS.Features.ResumeEvents()

        'add the neighbors of the moved nodes
        For Each n In surroundingNodes.ToList
            ' The loop runs over a ToList snapshot because neighbours are added to the same set
            ' inside it. Only one ring of cartogram neighbours is added around each moved node.
            Dim extNbrs As List(Of Integer) = cartogramTIN.surroundingNodes(n)
            For Each e In extNbrs
                If Not surroundingNodes.Contains(e) Then surroundingNodes.Add(e)
            Next
        Next

        'Get the Extent containing entire undone action group
        Dim undoExtent As Extent = Nothing
        ' The extent stays Nothing when the undone group held no move, for example a flip on its
        ' own.
        For Each n In surroundingNodes
            Dim xy As Coordinate = cartogramTIN.nodeCoordinate(n)
            If undoExtent Is Nothing Then
                undoExtent = New Extent(xy.X, xy.Y, xy.X, xy.Y)
            Else
                undoExtent.ExpandToInclude(xy.X, xy.Y)
            End If
        Next

        Return undoExtent

    End Function
    ''' <summary>
    ''' True whenever the stack holds anything, even when Undo would refuse because the top action
    ''' cannot roll back.
    ''' </summary>
    Public Function undoAvailable() As Boolean

        If pActionStack.Count > 0 Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' With ungroup False, counts the actions that start a group. Flags True, True, False, False
    ''' from the top down give 2 undo steps.
    ''' </summary>
    Public Function numActions(Optional ungroup As Boolean = False) As Integer
        If ungroup = True Then
            Return pActionStack.Count
        Else
            Dim i As Integer = 0
            For Each act In pActionStack
                If act.GroupWithPrevious = False Then i += 1

            Next

            Return i
        End If

    End Function
    ''' <summary>
    ''' Lists the actions from newest to oldest, one per line, in the same form saveTransformation
    ''' writes.
    ''' </summary>
    Private Function actionHistoryText() As String

        Dim output As String = ""
        For Each act In pActionStack
            output = output & act.Description & vbCrLf
        Next

        Return output

    End Function
    ''' <summary>
    ''' Only "move" lines become actions. All other lines give Nothing and are skipped by
    ''' readActions, so a loaded history holds moves only.
    ''' </summary>
    Private Function actionFromText(actionLine As String) As IAction

        Dim param() As String = actionLine.Split(","c)
        Select Case param(0)
            Case "move"
                Return New CMoveAction(param)
            Case Else
                Return Nothing  'other actions are ignored
        End Select

    End Function
    ''' <summary>
    ''' The file lists the newest action first. The lines are reversed so that the oldest is pushed
    ''' first and the newest ends on top: lines C, B, A are pushed as A, B, C, leaving C on top. The
    ''' actions are added on top of any existing stack.
    ''' </summary>
    Private Sub readActions(actionFile As String)

        Dim SR As New StreamReader(actionFile)

        Dim actList As New List(Of IAction)
        While Not SR.EndOfStream
            Dim actLine As String = SR.ReadLine
            Dim act As IAction = actionFromText(actLine)
            If act IsNot Nothing Then actList.Add(act)
        End While

        actList.Reverse()

        For Each act In actList
            pActionStack.Push(act)
        Next

        SR.Close()
    End Sub

    ''' <summary>
    ''' Gives direct access to the stack object. Replacing it does not reset pActionsProcessed.
    ''' </summary>
    Public Property actionStack() As Stack(Of IAction)
        Get
            Return pActionStack
        End Get
        Set(value As Stack(Of IAction))
            pActionStack = value
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds the source map's node and edge layers over fresh copies of mapTIN's feature sets,
    ''' keeping the old symbolizers. It runs only when the refresh flag is set and both layers are
    ''' still on the map. The target map is not touched.
    ''' </summary>
    Public Sub updateDisplayMap()
        If TIN_layersNeedUpdating _
        AndAlso Not (mapTIN Is Nothing) _
        AndAlso Not mapTIN.nodeFS Is Nothing _
        AndAlso Not mapTIN.edgeFS Is Nothing _
        AndAlso srcMap.Layers.Contains(srcNodeFL) _
        AndAlso srcMap.Layers.Contains(srcEdgeFL) Then

            'NODES:
            Me.srcMap.Layers.SuspendEvents()

            Dim newNodeFS As FeatureSet = FScopy(Me.mapTIN.nodeFS)
            Dim nodeSymbolizer As PointSymbolizer = CType(Me.srcNodeFL.Symbolizer, PointSymbolizer)
            Me.srcMap.Layers.Remove(Me.srcNodeFL)
            ' mapTIN's own feature set is replaced by the copy, so the network and the new layer
            ' share the same object.
            Me.mapTIN.nodeFS = newNodeFS
            Me.srcNodeFL = CType(Me.srcMap.Layers.Add(Me.mapTIN.nodeFS), DotSpatial.Controls.MapPointLayer)
            If nodeSymbolizer IsNot Nothing Then srcNodeFL.Symbolizer = nodeSymbolizer

            'EDGES
            newNodeFS = FScopy(Me.mapTIN.edgeFS)
            Dim edgeSymbolizer As LineSymbolizer = CType(Me.srcEdgeFL.Symbolizer, LineSymbolizer)
            Me.srcMap.Layers.Remove(Me.srcEdgeFL)
            Me.mapTIN.edgeFS = newNodeFS
            Me.srcEdgeFL = CType(Me.srcMap.Layers.Add(Me.mapTIN.edgeFS), DotSpatial.Controls.MapLineLayer)
            ' The old symbolizer is put back so the edge styling carries over to the new layer.
            If edgeSymbolizer IsNot Nothing Then Me.srcEdgeFL.Symbolizer = edgeSymbolizer

            Me.srcMap.MapFrame.Invalidate()
            Me.srcMap.Invalidate()

            ' The flag is cleared before events resume, so a handler that fires on resume does not
            ' repeat the rebuild.
            TIN_layersNeedUpdating = False
            Me.srcMap.Layers.ResumeEvents()

        End If
    End Sub
    Public ReadOnly Property sourceMap As DotSpatial.Controls.Map
        Get
            Return srcMap
        End Get
    End Property
    Public ReadOnly Property targetMap As DotSpatial.Controls.Map
        Get
            Return trgMap
        End Get
    End Property
    ''' <summary>
    ''' Adds hidden edge and node layers to each map that is given, with edges added before nodes.
    ''' It returns False only when mapTIN or its feature sets are missing, and otherwise True even
    ''' if both maps are Nothing. PT must be supplied when a map is given.
    ''' </summary>
    Public Function setDisplayMaps(sourceMap As DotSpatial.Controls.Map, targetMap As DotSpatial.Controls.Map, PT As TalneTro.Feedback.ProgressTracker) As Boolean
        If mapTIN Is Nothing Then Return False
        If mapTIN.nodeFS Is Nothing Then Return False
        If mapTIN.edgeFS Is Nothing Then Return False

        srcMap = sourceMap
        trgMap = targetMap

        If srcMap IsNot Nothing Then
            PT.initializeTask("Symbolizing edges...")
            srcEdgeFL = New DotSpatial.Controls.MapLineLayer(mapTIN.edgeFS)
            srcEdgeFL.Symbolizer = edgeSymbolizer()
            srcEdgeFL.IsVisible = False
            sourceMap.Layers.Add(srcEdgeFL)
            PT.finishTask("Symbolizing edges")

            PT.initializeTask("Symbolizing nodes...")
            srcNodeFL = New DotSpatial.Controls.MapPointLayer(mapTIN.nodeFS)
            Dim srcScheme As IPointScheme = NodeSymbology_boundary()
            If srcScheme Is Nothing Then
                ' Without the OnBoundary column there is no scheme, so a single plain point style
                ' is used instead.
                srcNodeFL.Symbolizer = New PointSymbolizer(Color.FromArgb(255, 255, 128), PointShape.Ellipse, 7)
            Else
                srcNodeFL.Symbology = srcScheme
            End If
            srcNodeFL.IsVisible = False
            sourceMap.Layers.Add(srcNodeFL)
            PT.finishTask("Symbolizing nodes...")
        End If

        If trgMap IsNot Nothing Then
            PT.initializeTask("Symbolizing edges...")
            trgEdgeFL = New DotSpatial.Controls.MapLineLayer(cartogramTIN.edgeFS)
            trgEdgeFL.Symbolizer = edgeSymbolizer()
            trgMap.Layers.Add(trgEdgeFL)
            trgEdgeFL.IsVisible = False
            PT.finishTask("Symbolizing edges")

            PT.initializeTask("Symbolizing nodes...")
            trgNodeFL = New DotSpatial.Controls.MapPointLayer(cartogramTIN.nodeFS)
            Dim trgScheme As IPointScheme = NodeSymbology_boundary()
            If trgScheme Is Nothing Then
                trgNodeFL.Symbolizer = New PointSymbolizer(Color.FromArgb(255, 255, 128), PointShape.Ellipse, 7)
            Else
                trgNodeFL.Symbology = trgScheme
            End If
            trgMap.Layers.Add(trgNodeFL)
            trgNodeFL.IsVisible = False
            PT.finishTask("Symbolizing nodes...")
        End If
        Return True

    End Function
    ''' <summary>
    ''' Applies one node scheme to both the source and target node layers, so setDisplayMaps must
    ''' already have created both of them.
    ''' </summary>
    Public Sub updateNodeSymbology(Optional nodeScheme As IPointScheme = Nothing)
        If nodeScheme Is Nothing Then nodeScheme = NodeSymbology_boundary()
        If nodeScheme Is Nothing Then
            srcNodeFL.Symbolizer = New PointSymbolizer(Color.FromArgb(255, 255, 128), PointShape.Ellipse, 7)
            trgNodeFL.Symbolizer = New PointSymbolizer(Color.FromArgb(255, 255, 128), PointShape.Ellipse, 7)
        Else
            srcNodeFL.Symbology = nodeScheme
            trgNodeFL.Symbology = nodeScheme
        End If
        srcNodeFL.DataSet.InvalidateVertices()
        trgNodeFL.DataSet.InvalidateVertices()
    End Sub
    Private Sub displayMap_ViewExtentsChanged(sender As Object, e As ExtentArgs) Handles srcMap.ViewExtentsChanged

    End Sub
    ''' <summary>
    ''' Copies the schema first, then each feature with its attributes. Row r of the output takes
    ''' the values of feature r's row, which relies on AddFeature adding one row per feature in
    ''' order. The projection is copied as well.
    ''' </summary>
    Public Shared Function FScopy(FS As FeatureSet) As FeatureSet
        'copies features and attributes

        Dim output As New FeatureSet(FS.FeatureType)
        output.CopyTableSchema(FS)

        For r As Integer = 0 To FS.NumRows - 1
            Dim f1 As Feature = FS.GetFeature(r)
            Dim f2 As Feature = f1.Copy
            f2.CopyAttributes(f1)
            output.AddFeature(f2)
            output.DataTable.Rows(r).ItemArray = f2.DataRow.ItemArray
        Next
        output.Projection = FS.Projection
        Return output

    End Function
    ''' <summary>
    ''' Rows are paired by index between the two sets. Each polygon's share of cartogram area is
    ''' compared with its share of population, and log(area share / pop share) is written to both
    ''' sets. For areas 30 and 70 with populations 50 and 50, the shares are 0.3/0.7 against
    ''' 0.5/0.5, the logs are -0.511 and 0.336, and apportionmentError is (0.2 + 0.2) / 2 = 0.2.
    ''' </summary>
    Public Shared Sub updateLogSizeRatios(SrcPolyFS As FeatureSet, cartogramPolyFS As FeatureSet, popField As String, logRatioField As String, ByRef totalPop As Double, ByRef apportionmentError As Double)
        Dim numPolys As Integer = cartogramPolyFS.NumRows
        If Not SrcPolyFS.DataTable.Columns.Contains(logRatioField) Then SrcPolyFS.DataTable.Columns.Add(New DataColumn(logRatioField, GetType(Double)))
        If Not cartogramPolyFS.DataTable.Columns.Contains(logRatioField) Then cartogramPolyFS.DataTable.Columns.Add(New DataColumn(logRatioField, GetType(Double)))

        Dim areas(numPolys - 1) As Double
        Dim pops(numPolys - 1) As Double
        Dim popColumn As Integer = SrcPolyFS.DataTable.Columns.IndexOf(popField)
        Dim srcRatioColumn As Integer = SrcPolyFS.DataTable.Columns.IndexOf(logRatioField)
        Dim cartRatioColumn As Integer = cartogramPolyFS.DataTable.Columns.IndexOf(logRatioField)
        Dim areaSum, popSum As Double

        For k = 0 To numPolys - 1
            areas(k) = cartogramPolyFS.GetFeature(k).Area
            pops(k) = CDbl(SrcPolyFS.DataTable.Rows(k).Item(popColumn))
        Next
        areaSum = areas.Sum
        popSum = pops.Sum
        totalPop = popSum

        apportionmentError = 0
        For k = 0 To numPolys - 1
            areas(k) = areas(k) / areaSum
            pops(k) = pops(k) / popSum
            Dim logRatio As Double = Math.Log(areas(k) / pops(k))
            apportionmentError = apportionmentError + Math.Abs(areas(k) - pops(k))
            Dim ratioValue As Double = logRatio
            ' An infinite log, from a zero share on one side, is stored as 0. When both shares are
            ' zero, 0/0 gives NaN, which is stored unchanged.
            If Double.IsInfinity(logRatio) Then ratioValue = 0
            SrcPolyFS.DataTable.Rows(k).Item(srcRatioColumn) = ratioValue
            cartogramPolyFS.DataTable.Rows(k).Item(cartRatioColumn) = ratioValue
        Next
        ' Halving the summed differences gives 0 for exact shares and at most 1.
        apportionmentError = apportionmentError / 2
    End Sub
    ''' <summary>
    ''' Rebuilds the junction search index from the cartogram positions of the junction nodes,
    ''' storing each node ID as the user index.
    ''' </summary>
    Private Sub updateCartogramJunctionIndex()
        cartogramJunctionIndex.clear()
        Dim TIN As cTriangularNetwork = cartogramTIN
        For n = 0 To TIN.numNodes - 1
            If nodeIsJunction(n) Then
                Dim xy As geoPoint = TIN.nodeGeo(n)
                cartogramJunctionIndex.addPoint(xy.X, xy.Y, n, -1, -1, True, True)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns -1 when the index has no points. The index is rebuilt only by invalidateVertices, so
    ''' answers reflect the junctions and positions as of that call.
    ''' </summary>
    Public Function nearestJunctionID(x As Double, y As Double) As Integer
        Dim indexID As Integer = cartogramJunctionIndex.nearestNodeID(x, y, False)
        If indexID = -1 Then Return -1
        Return cartogramJunctionIndex.node(indexID).UserIndex
    End Function
    ''' <summary>
    ''' Refreshes vertex data and the node index of the given network, then rebuilds the junction
    ''' index from cartogramTIN whichever network was passed.
    ''' </summary>
    Public Sub invalidateVertices(TIN As cTriangularNetwork)
        With TIN
            .edgeFS.Features.SuspendEvents()
            .nodeFS.Features.SuspendEvents()
            .edgeFS.InvalidateVertices()
            .nodeFS.InvalidateVertices()
            .updateNodeIndex(False)
            .edgeFS.Features.ResumeEvents()
            .nodeFS.Features.ResumeEvents()
        End With
        updateCartogramJunctionIndex()
    End Sub
    Public Sub markActionsProcessed()
        pActionsProcessed = pActionStack.Count
    End Sub
    ''' <summary>
    ''' New actions are the top entries of the stack, and ToList lists newest first, so RemoveRange
    ''' drops the older tail. With 5 actions and 3 processed, numNew is 2 and [e5, e4, e3, e2, e1]
    ''' becomes [e5, e4]. Only moves contribute nodes. When no new action is a move, the extent
    ''' comes back with its infinite starting bounds.
    ''' </summary>
    Public Function targetProcessingExtent(Optional markProcessed As Boolean = False) As Extent

        'the actions that need to be processed are all the new actions
        Dim numNew As Integer = pActionStack.Count - pActionsProcessed
        Dim newActions As List(Of IAction) = pActionStack.ToList
        If pActionsProcessed > 0 Then newActions.RemoveRange(numNew, pActionsProcessed)
        If newActions.Count = 0 Then Return Nothing

        'affected nodes that need to be updated
        Dim affectedNodeIDs As New SortedList(Of Integer, Integer)

        For Each act In newActions
            If act.Type = eActionType.Move Then
                Dim MV As CMoveAction = CType(act, CMoveAction)
                Dim n As Integer = MV.nodeID
                If Not affectedNodeIDs.ContainsKey(n) Then affectedNodeIDs.Add(n, n)

            End If
        Next

        'add the nodes around the moved nodes
        For Each n In affectedNodeIDs.Keys.ToList
            ' Adds the nodes that cartogramTIN reports along the edges around each moved node.
            ' Keys already present are skipped, so each node is counted once.
            Dim nbrEdges As List(Of Integer) = cartogramTIN.nodeEdgeIDs(n)
            Dim nbrTris As List(Of Integer) = cartogramTIN.surroundingEdges(n, nbrEdges)
            Dim nbrSecondLevel As List(Of Integer) = cartogramTIN.nodeSequenceAlongEdges(nbrTris)
            For Each s In nbrSecondLevel
                If Not affectedNodeIDs.ContainsKey(s) Then
                    affectedNodeIDs.Add(s, s)

                End If
            Next
        Next
        Dim processingExtent As New Extent(Double.PositiveInfinity, Double.PositiveInfinity, Double.NegativeInfinity, Double.NegativeInfinity)
        For Each n In affectedNodeIDs
            Dim xy As Coordinate = cartogramTIN.nodeCoordinate(n.Key)
            If xy.X < processingExtent.MinX Then processingExtent.MinX = xy.X
            If xy.X > processingExtent.MaxX Then processingExtent.MaxX = xy.X
            If xy.Y < processingExtent.MinY Then processingExtent.MinY = xy.Y
            If xy.Y > processingExtent.MaxY Then processingExtent.MaxY = xy.Y
        Next

        ' Marking happens only after the extent has been built from the current state.
        If markProcessed Then markActionsProcessed()

        Return processingExtent

    End Function

    'Node and edge fields for surplus and exclusion
    Public Sub addNodeFields()

        ' The column type comes from an Int32 sample. Missing columns start as DBNull until
        ' countSurplus fills them.
        Dim sampLong As Int32 = 3
        Dim colType As Type = sampLong.GetType
        Dim nodeData As DataColumnCollection = mapTIN.nodeFS.DataTable.Columns
        If Not nodeData.Contains("EdgeSurplus") Then nodeData.Add("EdgeSurplus", colType)
        If Not nodeData.Contains("DisplayCat") Then nodeData.Add("DisplayCat", colType)
        ' countSurplus writes 1 here when the node touches polygon -1 and 0 otherwise.
        If Not nodeData.Contains("EdgeNode") Then nodeData.Add("EdgeNode", colType) ' = 1 if touching an excluded area, 0 otherwise
    End Sub
    Public Sub addEdgeExcludeField()
        ' Adds the Boolean Exclude column and sets every existing edge to 0, which is stored as
        ' False. An existing column is left untouched, so rows added later can hold DBNull, which
        ' edgeExcluded reads as False.
        Dim eData As DataTable = mapTIN.edgeFS.DataTable
        Dim sampBool As Boolean = False
        Dim colType As Type = sampBool.GetType
        If Not eData.Columns.Contains("Exclude") Then
            eData.Columns.Add("Exclude", colType)

            For k = 0 To mapTIN.numEdges - 1
                eData.Rows(k).Item("Exclude") = 0
            Next

        End If
    End Sub
    ''' <summary>
    ''' The setter ignores requests that allowExclude or allowInclude refuses, without reporting
    ''' back. An accepted change is written to the map edge table and triggers a full countSurplus.
    ''' </summary>
    Public Property edgeExcluded(edgeID As Integer) As Boolean
        Get
            If Not mapTIN.edgeFS.DataTable.Columns.Contains("Exclude") Then Call addEdgeExcludeField()

            If IsDBNull(mapTIN.edgeFS.DataTable.Rows(edgeID).Item("Exclude")) Then
                Return False
            Else
                Return CBool(mapTIN.edgeFS.DataTable.Rows(edgeID).Item("Exclude"))
            End If

        End Get
        Set(value As Boolean)
            If Not mapTIN.edgeFS.DataTable.Columns.Contains("Exclude") Then Call addEdgeExcludeField()
            If value And Not allowExclude(edgeID) Then Exit Property
            If Not value And Not allowInclude(edgeID) Then Exit Property
            If IsDBNull(mapTIN.edgeFS.DataTable.Rows(edgeID).Item("Exclude")) Then mapTIN.edgeFS.DataTable.Rows(edgeID).Item("Exclude") = False
            Dim oldExclusion As Boolean = CBool(mapTIN.edgeFS.DataTable.Rows(edgeID).Item("Exclude"))
            If value <> oldExclusion Then
                mapTIN.edgeFS.DataTable.Rows(edgeID).Item("Exclude") = value
                mapTIN.polyNodeIDs(-1)
                'recount surplus when settings change
                countSurplus()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Returns the stored value from the last count, without recomputing it.
    ''' </summary>
    Public ReadOnly Property nodeSurplus(nodeID As Integer) As Integer
        Get
            Dim columnNum As Integer = mapTIN.nodeFS.DataTable.Columns.IndexOf("EdgeSurplus")
            Return CInt(mapTIN.nodeFS.DataTable.Rows(nodeID).Item(columnNum))
        End Get
    End Property
    ''' <summary>
    ''' Adds to the stored surplus, except for nodes on the exterior boundary, which keep their
    ''' value.
    ''' </summary>
    Private Sub addNodeSurplus(nodeID As Integer, addValue As Integer)
        Dim columnNum As Integer = mapTIN.nodeFS.DataTable.Columns.IndexOf("EdgeSurplus")
        If Not Me.nodeOnExteriorBoundary(nodeID) Then
            Dim newSurplus As Integer = nodeSurplus(nodeID) + addValue
            mapTIN.nodeFS.DataTable.Rows(nodeID).Item(columnNum) = newSurplus
        End If
    End Sub
    ''' <summary>
    ''' The node's edge count in mapTIN minus those edges marked excluded.
    ''' </summary>
    Private Function nodeIncludedEdgeCount(nodeID As Integer) As Integer
        Dim nodeEdges As List(Of Integer) = mapTIN.nodeEdgeIDs(nodeID)
        Dim excludedEdgeCount As Integer = 0
        For Each E In nodeEdges
            If edgeExcluded(E) Then excludedEdgeCount += 1
        Next
        Return nodeEdges.Count - excludedEdgeCount
    End Function
    ''' <summary>
    ''' An interior node of a regular triangular lattice has 6 edges, so surplus is the included
    ''' edges minus 6: 7 gives +1 and 5 gives -1. An exterior node uses 5 and never goes below 0, so
    ''' 4 gives 0 and 7 gives 2.
    ''' </summary>
    Private Function calcNodeSurplus(nodeID As Integer) As Integer
        Dim includedEdges As Integer = nodeIncludedEdgeCount(nodeID)
        Dim surplus As Integer
        If nodeOnExteriorBoundary(nodeID) Then
            surplus = includedEdges - 5
            If surplus < 0 Then surplus = 0
        Else
            surplus = includedEdges - 6
        End If
        Return surplus
    End Function
    ''' <summary>
    ''' Chooses the category from the sign of the stored surplus and from selection. Surplus -2 on
    ''' an unselected node gives deficit_notSelected.
    ''' </summary>
    Private Function NodeDisplayCat(nodeID As Integer) As eNodeDisplayCat
        Dim surplus As Integer = nodeSurplus(nodeID)
        Dim cat As eNodeDisplayCat
        If selNodeList.Contains(nodeID) Then
            Select Case surplus
                Case Is < 0
                    cat = eNodeDisplayCat.deficit_selected
                Case 0
                    cat = eNodeDisplayCat.even_selected
                Case Is > 0
                    cat = eNodeDisplayCat.surplus_selected
            End Select
        Else
            Select Case surplus
                Case Is < 0
                    cat = eNodeDisplayCat.deficit_notSelected
                Case 0
                    cat = eNodeDisplayCat.even_notSelected
                Case Is > 0
                    cat = eNodeDisplayCat.surplus_notSelected
            End Select
        End If
        Return cat
    End Function
    ''' <summary>
    ''' The surplus is written before NodeDisplayCat runs, because that function reads the stored
    ''' value rather than the new one.
    ''' </summary>
    Private Sub updateNodeSurplusAndDisplayCat(nodeID As Integer)
        Dim nodeCols As DataColumnCollection = mapTIN.nodeFS.DataTable.Columns
        Dim surplusField As Integer = nodeCols.IndexOf("EdgeSurplus")
        Dim displayCatField As Integer = nodeCols.IndexOf("DisplayCat")
        Dim nodeRow As DataRow = mapTIN.nodeFS.DataTable.Rows(nodeID)
        Dim surplus As Integer = calcNodeSurplus(nodeID)
        nodeRow.Item(surplusField) = surplus
        Dim cat As eNodeDisplayCat = NodeDisplayCat(nodeID)
        nodeRow.Item(displayCatField) = cat
    End Sub

    ''' <summary>
    ''' Adds any missing columns, then for every node stores the surplus, then the category, which
    ''' depends on the stored surplus, and finally EdgeNode.
    ''' </summary>
    Public Sub countSurplus()
        If Not mapTIN.nodeFS.DataTable.Columns.Contains("EdgeSurplus") Then addNodeFields()
        If Not mapTIN.edgeFS.DataTable.Columns.Contains("Exclude") Then addEdgeExcludeField()

        Dim nodeData As DataColumnCollection = mapTIN.nodeFS.DataTable.Columns
        Dim surplusField As Integer = nodeData.IndexOf("EdgeSurplus")
        Dim displayCatField As Integer = nodeData.IndexOf("DisplayCat")
        Dim aTouchExcludePolyField As Integer = nodeData.IndexOf("EdgeNode")

        For n = 0 To mapTIN.numNodes - 1
            Dim surplus As Integer = calcNodeSurplus(n)
            Dim nodeRow As DataRow = mapTIN.nodeFS.DataTable.Rows(n)
            nodeRow.Item(surplusField) = surplus

            Dim cat As eNodeDisplayCat = NodeDisplayCat(n)
            nodeRow.Item(displayCatField) = cat

            ' A node touching -1 in nodePolyIDs gets EdgeNode 1.
            If mapTIN.nodePolyIDs(n).Contains(-1) Then
                nodeRow.Item(aTouchExcludePolyField) = 1
            Else
                nodeRow.Item(aTouchExcludePolyField) = 0
            End If

        Next

    End Sub
    ''' <summary>
    ''' Including an edge again is allowed when at least one of its two triangles has no excluded
    ''' triangle across its other two edges. A missing triangle (-1) on one side counts as blocked.
    ''' </summary>
    Private Function allowInclude(edgeID As Integer) As Boolean
        Dim r As Integer = mapTIN.RPoly(edgeID)
        Dim l As Integer = mapTIN.LPoly(edgeID)


        If Not oppositeTriangleExcluded(r, edgeID) Then
            Return True
        ElseIf Not oppositeTriangleExcluded(l, edgeID) Then
            Return True


        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' An edge on the hull, with -1 on one side, can always be excluded. Otherwise one adjacent
    ''' triangle must already be excluded, and the triangle on the other side must not border an
    ''' excluded triangle across its other two edges. When both are excluded, the right triangle is
    ''' the one tested.
    ''' </summary>
    Private Function allowExclude(edgeID As Integer) As Boolean
        Dim l As Integer = mapTIN.LPoly(edgeID)
        Dim r As Integer = mapTIN.RPoly(edgeID)

        If l = -1 Then Return True
        If r = -1 Then Return True
        Dim lExcluded As Boolean = triangleExcluded(l)
        Dim rExcluded As Boolean = triangleExcluded(r)

        If Not lExcluded And Not rExcluded Then Return False
        Dim oppPoly As Integer
        If lExcluded Then
            oppPoly = r
        Else
            oppPoly = l
        End If
        If oppositeTriangleExcluded(oppPoly, edgeID) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' A triangle counts as excluded when any of its edges is, so excluding one edge marks the
    ''' triangles on both sides. -1 counts as excluded only when the Exclude column exists; without
    ''' the column every result is False.
    ''' </summary>
    Private Function triangleExcluded(ByVal triID As Integer) As Boolean
        Dim eData As DataTable = mapTIN.edgeFS.DataTable
        If Not eData.Columns.Contains("Exclude") Then Return False
        If triID = -1 Then Return True

        'the triangle is excluded if any of its edges is excluded
        Dim excludeEdgeFound As Boolean = False
        For Each thisEdgeID In mapTIN.polyEdgeIDs(triID)
            If edgeExcluded(thisEdgeID) Then
                excludeEdgeFound = True
                Exit For
            End If
        Next

        Return excludeEdgeFound

    End Function
    ''' <summary>
    ''' True for -1, or when any triangle across the other two edges of triID is excluded.
    ''' </summary>
    Private Function oppositeTriangleExcluded(ByVal triID As Integer, fromEdge As Integer) As Boolean
        If triID = -1 Then Return True
        For Each oppTri In oppositeTriangles(triID, fromEdge)
            If triangleExcluded(oppTri) Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Returns the lowest-numbered included edge that touches an excluded triangle or the outside,
    ''' or -1 when there is none.
    ''' </summary>
    Private Function getFirstEdgeID() As Integer
        For E = 0 To mapTIN.numEdges - 1

            If Not edgeExcluded(E) Then
                Dim touchesExcludedTri As Boolean = False
                If triangleExcluded(mapTIN.LPoly(E)) Then touchesExcludedTri = True
                If triangleExcluded(mapTIN.RPoly(E)) Then touchesExcludedTri = True
                If touchesExcludedTri Then Return E
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Counts the nodes whose stored surplus is not zero. The function name accumulates from 0.
    ''' </summary>
    Public Function numInvalidNodes() As Integer
        For k = 0 To mapTIN.numNodes - 1
            If nodeSurplus(k) <> 0 Then numInvalidNodes = numInvalidNodes + 1
        Next
    End Function
    ''' <summary>
    ''' Counts map nodes with a non-zero surplus that lie inside the polygon's outer ring; holes are
    ''' ignored. It returns -1 for a multipart feature, and 0 for Nothing or a non-polygon feature.
    ''' </summary>
    Public Function numInvalidNodesInPolygon(polyFeat As IFeature) As Integer
        If polyFeat Is Nothing Then Return 0
        If polyFeat.NumGeometries > 1 Then Return -1
        If polyFeat.FeatureType <> FeatureType.Polygon Then Return 0
        'get the surplus nodes inside the poly
        Dim xarray(), yarray() As Double
        dsUtils.conversion.ringToXYarrays(CType(polyFeat.GetBasicGeometryN(0), IPolygon).Shell, xarray, yarray)
        Dim ct As Integer

        For m = 0 To mapTIN.numNodes - 1
            Dim xy As Coordinate = mapTIN.nodeCoordinate(m)

            If BKGeom.pointInPolygon(xy.X, xy.Y, xarray, yarray) AndAlso nodeSurplus(m) <> 0 Then ct += 1
        Next
        Return ct


    End Function
    ''' <summary>
    ''' Passing a colour or width also changes the class fields, so later calls without arguments
    ''' keep the new style. The default Color value means "not given". The symbolizer draws one
    ''' dashed stroke with round caps, the second stroke being removed.
    ''' </summary>
    Public Function edgeSymbolizer(Optional lineColor As Color = Nothing, Optional lineWidth As Integer = -1) As LineSymbolizer

        If lineColor <> Nothing Then edgeColor = lineColor
        If lineWidth <> -1 Then edgeWidth = lineWidth

        Dim LS As New LineSymbolizer(edgeColor, edgeColor, edgeWidth, Drawing2D.DashStyle.Dash, Drawing2D.LineCap.Round)
        If LS.Strokes.Count > 1 Then LS.Strokes.RemoveAt(1)
        Return LS

    End Function
    'Symbology categories
    Public Enum eNodeDisplayCat
        ''' <summary>
        ''' Stored in the DisplayCat column as integers. Each selected value is its unselected value
        ''' plus 3.
        ''' </summary>
        deficit_notSelected
        even_notSelected
        surplus_notSelected
        deficit_selected
        even_selected
        surplus_selected
    End Enum
    ''' <summary>
    ''' Switches a category between its selected and unselected forms, keeping the surplus class.
    ''' </summary>
    Private Function toggleSelection(ofCat As eNodeDisplayCat) As eNodeDisplayCat
        Dim newCat As eNodeDisplayCat
        Select Case ofCat
            Case eNodeDisplayCat.deficit_notSelected
                newCat = eNodeDisplayCat.deficit_selected
            Case eNodeDisplayCat.even_notSelected
                newCat = eNodeDisplayCat.even_selected
            Case eNodeDisplayCat.surplus_notSelected
                newCat = eNodeDisplayCat.surplus_selected
            Case eNodeDisplayCat.deficit_selected
                newCat = eNodeDisplayCat.deficit_notSelected
            Case eNodeDisplayCat.even_selected
                newCat = eNodeDisplayCat.even_notSelected
            Case eNodeDisplayCat.surplus_selected
                newCat = eNodeDisplayCat.surplus_notSelected
        End Select
        Return newCat
    End Function
    ''' <summary>
    ''' Makes a category selected, leaving already selected ones unchanged.
    ''' </summary>
    Private Function forceSelected(originalCat As eNodeDisplayCat) As eNodeDisplayCat
        Dim newCat As eNodeDisplayCat
        Select Case originalCat
            Case eNodeDisplayCat.deficit_notSelected
                newCat = eNodeDisplayCat.deficit_selected
            Case eNodeDisplayCat.even_notSelected
                newCat = eNodeDisplayCat.even_selected
            Case eNodeDisplayCat.surplus_notSelected
                newCat = eNodeDisplayCat.surplus_selected
            Case eNodeDisplayCat.deficit_selected
                newCat = originalCat
            Case eNodeDisplayCat.even_selected
                newCat = originalCat
            Case eNodeDisplayCat.surplus_selected
                newCat = originalCat
        End Select
        Return newCat
    End Function
    ''' <summary>
    ''' Makes a category unselected, leaving already unselected ones unchanged.
    ''' </summary>
    Private Function forceUnSelected(originalCat As eNodeDisplayCat) As eNodeDisplayCat
        Dim newCat As eNodeDisplayCat
        Select Case originalCat
            Case eNodeDisplayCat.deficit_notSelected
                newCat = originalCat
            Case eNodeDisplayCat.even_notSelected
                newCat = originalCat
            Case eNodeDisplayCat.surplus_notSelected
                newCat = originalCat
            Case eNodeDisplayCat.deficit_selected
                newCat = eNodeDisplayCat.deficit_notSelected
            Case eNodeDisplayCat.even_selected
                newCat = eNodeDisplayCat.even_notSelected
            Case eNodeDisplayCat.surplus_selected
                newCat = eNodeDisplayCat.surplus_notSelected
        End Select
        Return newCat
    End Function

    ''' <summary>
    ''' Adds the IDs to the selection and rewrites their stored DisplayCat. forceSelected makes
    ''' repeated IDs harmless. Each change is also written to the console.
    ''' </summary>
    Public Sub addToNodeSelection(nodeIDs As List(Of Integer))
        For Each n In nodeIDs
            If Not selNodeList.Contains(n) Then selNodeList.Add(n)
        Next
        Dim nodeTable As DataTable = mapTIN.nodeFS.DataTable
        Dim displayCatField As Integer = nodeTable.Columns.IndexOf("DisplayCat")
        For Each n In nodeIDs
            Dim oldCat As eNodeDisplayCat = CType(nodeTable.Rows(n).Item(displayCatField), eNodeDisplayCat)
            Dim newCat As eNodeDisplayCat = forceSelected(oldCat)
            nodeTable.Rows(n).Item(displayCatField) = newCat
            Console.WriteLine("Node " & n.ToString & " from " & oldCat.ToString & " to " & newCat.ToString)
        Next
    End Sub
    ''' <summary>
    ''' Clears the current selection first, so only the given nodes end up selected.
    ''' </summary>
    Public Sub replaceNodeSelection(nodeIDs As List(Of Integer))
        clearNodeSelection()
        addToNodeSelection(nodeIDs)
    End Sub
    ''' <summary>
    ''' Removes the IDs and resets their stored categories. IDs that were not selected just keep an
    ''' unselected category.
    ''' </summary>
    Public Sub removeFromNodeSelection(nodeIDs As List(Of Integer))
        For Each n In nodeIDs
            selNodeList.Remove(n)
        Next

        Dim nodeTable As DataTable = mapTIN.nodeFS.DataTable
        Dim displayCatField As Integer = nodeTable.Columns.IndexOf("DisplayCat")
        For Each n In nodeIDs
            Dim oldCat As eNodeDisplayCat = CType(nodeTable.Rows(n).Item(displayCatField), eNodeDisplayCat)
            Dim newCat As eNodeDisplayCat = forceUnSelected(oldCat)
            nodeTable.Rows(n).Item(displayCatField) = newCat
        Next

    End Sub
    ''' <summary>
    ''' Resets the category of every selected node, then empties the list.
    ''' </summary>
    Public Sub clearNodeSelection()
        Dim nodeTable As DataTable = mapTIN.nodeFS.DataTable
        Dim displayCatField As Integer = nodeTable.Columns.IndexOf("DisplayCat")
        For Each n In selNodeList
            Dim oldCat As eNodeDisplayCat = CType(nodeTable.Rows(n).Item(displayCatField), eNodeDisplayCat)
            Dim newCat As eNodeDisplayCat = forceUnSelected(oldCat)
            nodeTable.Rows(n).Item(displayCatField) = newCat
            Console.WriteLine("Node " & n.ToString & " from " & oldCat.ToString & " to " & newCat.ToString)
        Next
        selNodeList.Clear()

    End Sub
    Public Function numNodesSelected() As Integer
        Return selNodeList.Count
    End Function
    ''' <summary>
    ''' An edge may be flipped only when both networks allow it. Flipping one network alone would
    ''' break the matching numbering the transforms depend on.
    ''' </summary>
    Public Function edgeFlippable(edgeID As Integer) As Boolean
        If mapTIN Is Nothing Then Return False
        If cartogramTIN Is Nothing Then Return False
        If Not mapTIN.edgeFlippable(edgeID) Then Return False
        If Not cartogramTIN.edgeFlippable(edgeID) Then Return False
        Return True

    End Function

#Region "Cartogram Generation Methods"
#Region "triangle regular network for displaying cartogram"

    ''' <summary>
    ''' Builds a line from two map node features, using their first coordinates as they are.
    ''' </summary>
    Private Function createEdgeFeature(N1 As Integer, N2 As Integer) As Feature 'used in buildTRN
        Dim listCoord As New List(Of Coordinate)
        Dim FS As FeatureSet = mapTIN.nodeFS


        listCoord.Add(FS.GetFeature(N1).Coordinates(0))
        listCoord.Add(FS.GetFeature(N2).Coordinates(0))
        Return New Feature(FeatureType.Line, listCoord)


    End Function
    ''' <summary>
    ''' Copies both coordinates, so the new line does not share point objects with the network.
    ''' </summary>
    Private Function createEdgeFeature(C1 As Coordinate, C2 As Coordinate) As Feature 'used in buildTRN
        Dim listCoord As New List(Of Coordinate)
        Dim X1 As New Coordinate(C1.X, C1.Y)
        Dim X2 As New Coordinate(C2.X, C2.Y)

        listCoord.Add(X1)
        listCoord.Add(X2)
        Return New Feature(FeatureType.Line, listCoord)


    End Function
    ''' <summary>
    ''' Rebuilds an edge's line from the current positions of its end nodes and puts it back at the
    ''' same index. The edge's topology record is read before the replacement and written back
    ''' afterwards.
    ''' </summary>
    Private Sub updateEdgeFeatGeometry(ofTIN As cTriangularNetwork, edgeID As Integer)
        Dim topo() As Integer = ofTIN.edgeTopology(edgeID)
        Dim C1 As Coordinate = ofTIN.nodeCoordinate(ofTIN.FromNode(edgeID))
        Dim C2 As Coordinate = ofTIN.nodeCoordinate(ofTIN.ToNode(edgeID))


        Dim eFeat As Feature = createEdgeFeature(C1, C2)
        ofTIN.edgeFS.Features.RemoveAt(edgeID)
        ofTIN.edgeFS.Features.Insert(edgeID, eFeat)
        ofTIN.edgeTopology(edgeID) = topo

    End Sub ' used in buildTRN
    ''' <summary>
    ''' Replaces the node feature's coordinate list, then reads it back and shows a message box if
    ''' the values did not change.
    ''' </summary>
    Private Sub updateNodeFeatGeometry(ofTIN As cTriangularNetwork, nodeID As Integer, newCoord As Coordinate)

        Dim cList As New List(Of Coordinate)
        cList.Add(newCoord)

        ofTIN.nodeFS.GetFeature(nodeID).Coordinates = cList

        Dim c As Coordinate = ofTIN.nodeFS.GetFeature(nodeID).Coordinates(0)
        If c.X <> newCoord.X Or c.Y <> newCoord.Y Then MsgBox("Hey man, the coordinate didn't take!")


    End Sub
    ''' <summary>
    ''' Collects the triangles not excluded, using mapTIN's exclusion for the triangle IDs of either
    ''' network. The projection always comes from mapTIN. Empty or missing features are logged to
    ''' the console and are still added.
    ''' </summary>
    Private Function includedPolyFS(useTIN As cTriangularNetwork) As FeatureSet
        Dim FS As New FeatureSet(FeatureType.Polygon)

        For poln As Integer = 0 To useTIN.numPolys - 1
            If Not triangleExcluded(poln) Then
                Dim feat As Feature = useTIN.polygon(poln)
                If feat Is Nothing Then
                    Console.WriteLine("Polygon " & poln.ToString & " is nothing :(")
                ElseIf feat.Coordinates.Count = 0 Then
                    Console.WriteLine("Polygon " & poln.ToString & " has no coordinates :(")
                End If
                FS.AddFeature(feat)

            End If
        Next

        FS.Projection = mapTIN.prj

        Return FS

    End Function

    'flips an edge of the map, unless either triangle touches excluded edges
    Public Function flipCartogramEdge(EdgeID As Integer) As String

        ' Flips the edge in mapTIN only. Refused when any edge of either adjacent triangle is
        ' excluded; otherwise returns "success", or "unable to flip edge" when the network refuses.
        Dim rTriID As Integer = mapTIN.RPoly(EdgeID)
        ' Both triangles beside the edge are checked, since a flip replaces the diagonal of the
        ' four-sided shape they form together.
        Dim lTriID As Integer = mapTIN.LPoly(EdgeID)
        Dim startStr As String = ""

        Dim surroundingEdges As List(Of Integer) = mapTIN.polyEdgeIDs(rTriID)
        Dim surroundingEdgesL As List(Of Integer) = mapTIN.polyEdgeIDs(lTriID)
        For Each edge In surroundingEdges
            If edgeExcluded(edge) Then
                startStr = "parallelogram has excluded edges"
                Exit For
            End If
        Next
        If startStr = "" Then
            For Each edge In surroundingEdgesL
                If edgeExcluded(edge) Then
                    startStr = "parallelogram has excluded edges"
                    Exit For
                End If
            Next
        End If

        If startStr = "" Then
            startStr = If(mapTIN.flipEdge(EdgeID), "success", "unable to flip edge")
            If startStr = "success" Then
                'When edge is flipped, recalculate surplus on nodes
                Dim revNodes() As Integer = mapTIN.getParallelogramNodes(EdgeID)
                For Each n In revNodes
                    updateNodeSurplusAndDisplayCat(n)
                Next
            End If

        End If

        Return startStr
    End Function

    ''' <summary>
    ''' Lays the map network onto a regular triangular lattice by walking its edges from a start
    ''' node. Each edge gets a lattice direction, its far node gets a row and column, and the
    ''' lattice is rotated to follow the start edge. The resulting copy replaces cartogramTIN, and
    ''' the action stack is not changed.
    ''' </summary>
    Public Sub buildTRN(Optional fixedNode As Integer = -1, Optional gridSpacing As Double = -1)
        'walk the edges from a fixed node, placing each node on a regular triangular grid

        Dim cTIN As cTriangularNetwork = mapTIN.copyTIN
        cTIN.edgeFS.IndexMode = False
        cTIN.nodeFS.IndexMode = False

        ' One flag per edge; the array holds numEdges + 1 entries.
        Dim edgesDone(mapTIN.numEdges) As Boolean
        For x = 0 To edgesDone.Length - 1
            edgesDone(x) = False
        Next
        Dim E, ENddFrom As Integer
        Dim EStack As New Stack(Of Integer)
        Dim ETipNodeStack As New Stack(Of Integer)
        Dim dirStack As New Stack(Of eHexDirection)
        Dim nRow(mapTIN.numNodes - 1), nCol(mapTIN.numNodes - 1) As Integer


        'if no fixed node was given, start at the first edge next to an excluded triangle
        If fixedNode = -1 Then
            ' Without a given start node, the walk starts at the first included edge next to an
            ' excluded triangle.
            E = getFirstEdgeID()
            fixedNode = mapTIN.FromNode(E)
        End If


        Dim fromNode As Integer = fixedNode
        E = -1
        Dim c1 As Coordinate = mapTIN.nodeCoordinate(fromNode)
        Dim c2 As New Coordinate(c1.X + 100, c1.Y)
        Dim c3 As Coordinate
        Dim nodeEdges As List(Of Integer) = mapTIN.nodeEdgeIDs(fixedNode)
        ' Picks the edge at the smallest angle either side of the +x direction, since c2 lies 100
        ' units to the right of the start node. The angle is in radians and keeps its sign
        ' (counterclockwise positive), so the rotation below turns the lattice the edge's way. If
        ' no edge is under 180, E stays -1 and nothing is built.
        Dim maxAngle As Double = 180
        Dim angle As Double
        For Each edge As Integer In nodeEdges
            Dim nextNode As Integer = mapTIN.otherNode(fromNode, edge)
            c3 = mapTIN.nodeCoordinate(nextNode)
            angle = BKGeom.angle(c1.X, c1.Y, c2.X, c2.Y, c3.X, c3.Y, False, False)
            If Math.Abs(angle) < Math.Abs(maxAngle) Then
                maxAngle = angle
                E = edge
            End If
        Next
        If E = -1 Then Exit Sub
        ' With no spacing given, the length of the chosen start edge becomes the lattice spacing.
        If gridSpacing = -1 Then
            Dim d1 As Coordinate = mapTIN.nodeCoordinate(mapTIN.FromNode(E))
            Dim d2 As Coordinate = mapTIN.nodeCoordinate(mapTIN.ToNode(E))
            gridSpacing = BKGeom.distance(d1.X, d1.Y, d2.X, d2.Y)
        End If

        ' Rotation about the root by the start edge's angle. With an angle of pi/2, a lattice
        ' offset of (10, 0) lands at (0, 10) from the root.
        Dim cosT As Double = Math.Cos(maxAngle)
        Dim sinT As Double = Math.Sin(maxAngle)
        nRow(fromNode) = 0
        nCol(fromNode) = 0
        Dim rootOnMap As Coordinate


        If fixedNode = -1 Then
            rootOnMap = New Coordinate(0, 0)
        Else
            Dim fmcoord As Coordinate = mapTIN.nodeCoordinate(fixedNode)
            rootOnMap = New Coordinate(fmcoord.X, fmcoord.Y)
        End If

        'the topology walk uses stacks, not recursion
        updateNodeFeatGeometry(cTIN, fromNode, rootOnMap)


        ' Three stacks move together: the edge, the node at its far end, and the lattice direction
        ' from the near end to that node. Each pop takes one entry from each.
        EStack.Push(E)
        ETipNodeStack.Push(mapTIN.otherNode(fromNode, E))
        Dim direction As eHexDirection = eHexDirection.right
        dirStack.Push(direction)
        While Not EStack.Count = 0

            E = EStack.Pop()
            Dim prevENd As Integer = ETipNodeStack.Pop()
            ' The node the edge was reached from, whose row and column are already set.
            ENddFrom = mapTIN.otherNode(prevENd, E)
            direction = dirStack.Pop()
            If Not edgesDone(E) Then
                ' Steps one lattice move from the near node. upRight from (0, 0) gives row 1,
                ' column 1, and right gives row 0, column 2.
                getNextNodeRowCol(nRow(ENddFrom), nCol(ENddFrom), direction, nRow(prevENd), nCol(prevENd))
                ' With spacing 10, row 1 and column 1 lie at (5, 8.66) from the root, before the
                ' rotation is applied.
                Dim oldC As Coordinate = RowColCoordinate(nRow(prevENd), nCol(prevENd), rootOnMap, gridSpacing)
                Dim c0 As New Coordinate
                c0.X = oldC.X - rootOnMap.X
                c0.Y = oldC.Y - rootOnMap.Y

                oldC.X = rootOnMap.X + c0.X * cosT - c0.Y * sinT
                oldC.Y = rootOnMap.Y + c0.X * sinT + c0.Y * cosT
                updateNodeFeatGeometry(cTIN, prevENd, oldC)
                updateEdgeFeatGeometry(cTIN, E)
                edgesDone(E) = True

                'get the next edges from the tip node
                Dim nextEdgeID As List(Of Integer) = Nothing
                Dim nextEndNodeIDList As List(Of Integer) = Nothing
                Dim nextDirList As List(Of eHexDirection) = Nothing
                ' Lists the tip's other included edges, each with its lattice direction.
                getNextEdges(E, prevENd, direction, nextEdgeID, nextEndNodeIDList, nextDirList)

                For nidI = 0 To nextEdgeID.Count - 1
                    ' A node reached by several edges is placed again each time one of them is
                    ' processed, so its last placement stands.
                    If Not edgesDone(nextEdgeID.Item(nidI)) Then
                        EStack.Push(nextEdgeID.Item(nidI))
                        ETipNodeStack.Push(nextEndNodeIDList.Item(nidI))
                        dirStack.Push(nextDirList.Item(nidI))
                    End If
                Next

            End If

        End While

        cartogramTIN = cTIN
    End Sub
    Public Function baseTinPolyFS() As FeatureSet

        Return includedPolyFS(mapTIN)

    End Function
    Public Function TrnPolyFS() As FeatureSet
        If cartogramTIN Is Nothing Then Return Nothing
        Return includedPolyFS(cartogramTIN)

    End Function

#End Region

    ''' <summary>
    ''' Locates each point in fromTIN, starting the search from the previous point's triangle, and
    ''' applies its barycentric weights to the same triangle in toTIN. Points outside every triangle
    ''' are copied unchanged. Exclusion is not checked here.
    ''' </summary>
    Public Function transformCoordinates(fromTIN As cTriangularNetwork, toTIN As cTriangularNetwork, coord As List(Of Coordinate), Optional tolerance As Double = 0.00000001) As List(Of Coordinate)

        Dim output As New List(Of Coordinate)

        Dim currentTri As Integer = -1
        For Each c In coord

            currentTri = fromTIN.TriangleContainingPoint(c.X, c.Y, tolerance, currentTri)
            If currentTri = -1 Then
                output.Add(New Coordinate(c.X, c.Y))
            Else
                Dim BarycentricV As Vertex = BarycentricToEuclidean(EuclideanToBarycentric(c.X, c.Y, currentTri, fromTIN), currentTri, toTIN)
                Dim VCoord As New Coordinate(BarycentricV.X, BarycentricV.Y)
                output.Add(VCoord)
            End If
        Next

        Return output


    End Function
    ''' <summary>
    ''' Polygons go through transformMultiPolyFS, and lines and points through
    ''' transformSinglePointLineFS. Any other feature type resumes events and returns Nothing.
    ''' </summary>
    Public Function transformFeatureSet(origFS As FeatureSet, Optional origTransform As FeatureSet = Nothing, Optional transformXT As Extent = Nothing,
                                        Optional forceCopy As Boolean = True, Optional tolerance As Double = 0.00000001,
                                        Optional PT As TalneTro.Feedback.ProgressTracker = Nothing) As FeatureSet

        origFS.Features.SuspendEvents()
        Select Case origFS.FeatureType

            Case FeatureType.Polygon
                Return transformMultiPolyFS(origFS, origTransform, transformXT, forceCopy, tolerance, PT)

            Case FeatureType.Line
                Return transformSinglePointLineFS(origFS, tolerance, PT)

            Case FeatureType.Point
                Return transformSinglePointLineFS(origFS, tolerance, PT)
            Case Else
                origFS.Features.ResumeEvents()
        End Select

    End Function
    ''' <summary>
    ''' Updates transformFS in place, in the map-to-cartogram direction, for features whose original
    ''' or transformed envelope meets the given extents. Within such a feature, only coordinates
    ''' inside either extent are recomputed. transformFS must hold the same features and coordinate
    ''' counts as origFS, since both are indexed by pp and n. With both extents Nothing, everything
    ''' is recomputed.
    ''' </summary>
    Public Sub quickUpdateFSTransform(origFS As FeatureSet, ByRef transformFS As FeatureSet, Optional origXT As Extent = Nothing, Optional transformXT As Extent = Nothing, Optional tolerance As Double = 0.00000001,
                                        Optional PT As TalneTro.Feedback.ProgressTracker = Nothing)

        For pp = 0 To origFS.NumRows - 1
            'check the extent match so only visible features are recalculated
            Dim origFeat As Feature = origFS.Features.Item(pp)
            Dim transformFeat As Feature = transformFS.Features.Item(pp)
            Dim sendFeat As Boolean
            If origXT Is Nothing AndAlso transformXT Is Nothing Then
                sendFeat = True
            Else
                sendFeat = False
                If origXT IsNot Nothing Then
                    If origFeat.Envelope.ToExtent.Intersects(origXT) Then sendFeat = True
                End If
                If transformXT IsNot Nothing Then
                    If transformFeat.Envelope.ToExtent.Intersects(transformXT) Then sendFeat = True
                End If
            End If
            'If the feature is on the screen on either extent, recalc the coordinates.
            If sendFeat Then
                Dim triCoordNum As Integer = -1
                For n = 0 To origFeat.Coordinates.Count - 1
                    Dim C As Coordinate = origFeat.Coordinates.Item(n)
                    Dim xtTest As Boolean
                    If origXT Is Nothing AndAlso transformXT Is Nothing Then
                        xtTest = True
                    Else
                        xtTest = False
                        'Test each end of the coordinate, if there is data for it
                        If origXT IsNot Nothing Then
                            If origXT.Contains(C) Then xtTest = True

                        End If
                        If transformXT IsNot Nothing Then
                            Dim TC As Coordinate = transformFeat.Coordinates.Item(n)
                            If transformXT.Contains(TC) Then xtTest = True

                        End If
                    End If
                    If xtTest Then
                        ' The triangle found for one coordinate is the starting guess for the
                        ' next, and is reset for each feature.
                        triCoordNum = mapTIN.TriangleContainingPoint(C.X, C.Y, 0.00000001, triCoordNum)
                        Dim t2Coord As Coordinate
                        If triCoordNum > -1 Then

                            t2Coord = transformCoordinate(C, triCoordNum, 0.00000001, False)

                        Else
                            ' A coordinate outside the mesh keeps its position.
                            t2Coord = New Coordinate(C.X, C.Y)
                        End If
                        dsUtils.FS.editMoveCoordinate(transformFS, pp, n, t2Coord)
                    End If
                Next
                transformFS.GetFeature(pp).UpdateEnvelope()
            End If
        Next

        ' Rebuilds the vertex arrays and envelope after the direct coordinate edits.
        transformFS.InitializeVertices()
        transformFS.InvalidateEnvelope()

    End Sub
    'pass in the triangleID from the last point to speed up lookups of nearby points.
    Public Function transformCoordinate(C As Coordinate, ByRef guessTriangleID As Integer, Optional tolerance As Double = 0.00000001, Optional backTransform As Boolean = False) As Coordinate
        ' backTransform True maps from cartogram to map, and False maps from map to cartogram. The
        ' triangle found is written back through guessTriangleID so the next call can start from
        ' it.
        If backTransform Then
            guessTriangleID = cartogramTIN.TriangleContainingPoint(C.X, C.Y, tolerance, guessTriangleID)
        Else
            guessTriangleID = mapTIN.TriangleContainingPoint(C.X, C.Y, tolerance, guessTriangleID)
        End If

        ' The -1 test is needed as well, because triangleExcluded treats -1 as excluded only when
        ' the Exclude column exists. Points outside the mesh or in excluded triangles keep their
        ' position.
        If triangleExcluded(guessTriangleID) Or guessTriangleID = -1 Then
            Return New Coordinate(C.X, C.Y)
        End If
        Dim transformV As Vertex
        Dim nodeID As Integer
        If backTransform Then
            'Already in cartogram form, check whether it is on a node
            nodeID = -1
            For Each n In cartogramTIN.polyNodeIDs(guessTriangleID)
                Dim C2 As Coordinate = cartogramTIN.nodeCoordinate(n)
                ' A point on a corner of the triangle is mapped straight to the matching node of
                ' the other network, instead of through the weights.
                If BKGeom.samePt(C, C2, 0.000001) Then nodeID = n
            Next
            If nodeID = -1 Then
                transformV = BarycentricToEuclidean(EuclideanToBarycentric(C.X, C.Y, guessTriangleID, cartogramTIN), guessTriangleID, mapTIN)
            Else
                transformV = mapTIN.nodeVertex(nodeID)
            End If
        Else
            nodeID = -1
            For Each n In mapTIN.polyNodeIDs(guessTriangleID)
                Dim C2 As Coordinate = mapTIN.nodeCoordinate(n)
                If BKGeom.samePt(C, C2, 0.000001) Then nodeID = n
            Next
            If nodeID = -1 Then
                transformV = BarycentricToEuclidean(EuclideanToBarycentric(C.X, C.Y, guessTriangleID, mapTIN), guessTriangleID, cartogramTIN)
            Else
                transformV = cartogramTIN.nodeVertex(nodeID)
            End If
        End If
        Return New Coordinate(transformV.X, transformV.Y)

    End Function
    ''' <summary>
    ''' Map-to-cartogram only, with no corner snapping; otherwise the same as the Coordinate
    ''' overload.
    ''' </summary>
    Public Function transformCoordinate(pt As geoPoint, ByRef guessTriangleID As Integer, Optional tolerance As Double = 0.00000001) As geoPoint
        guessTriangleID = mapTIN.TriangleContainingPoint(pt.X, pt.Y, tolerance, guessTriangleID)
        If triangleExcluded(guessTriangleID) Or guessTriangleID = -1 Then
            Return New geoPoint(pt.X, pt.Y)
        End If
        Dim transformV As Vertex = BarycentricToEuclidean(EuclideanToBarycentric(pt.X, pt.Y, guessTriangleID, mapTIN), guessTriangleID, cartogramTIN)
        Return New geoPoint(transformV.X, transformV.Y)

    End Function
    ''' <summary>
    ''' Same as the geoPoint overload, with the result rounded to single precision.
    ''' </summary>
    Public Function transformCoordinate(pt As System.Drawing.PointF, ByRef guessTriangleID As Integer, Optional tolerance As Double = 0.00000001) As System.Drawing.PointF
        guessTriangleID = mapTIN.TriangleContainingPoint(pt.X, pt.Y, tolerance, guessTriangleID)
        If triangleExcluded(guessTriangleID) Or guessTriangleID = -1 Then
            Return New PointF(pt.X, pt.Y)
        End If
        Dim transformV As Vertex = BarycentricToEuclidean(EuclideanToBarycentric(pt.X, pt.Y, guessTriangleID, mapTIN), guessTriangleID, cartogramTIN)
        Return New PointF(CSng(transformV.X), CSng(transformV.Y))

    End Function
    ''' <summary>
    ''' Transforms each polygon vertex by vertex into a new feature set with the same projection.
    ''' Features outside transformXT reuse their earlier transformed feature, as a copy or as the
    ''' same object. One vertex in an excluded triangle makes the whole call return Nothing.
    ''' Attributes are not copied.
    ''' </summary>
    Public Function transformMultiPolyFS(origFS As FeatureSet, Optional origTransform As FeatureSet = Nothing, Optional transformXT As Extent = Nothing,
                                             Optional forceCopy As Boolean = True, Optional tolerance As Double = 0.00000001,
                                         Optional PT As TalneTro.Feedback.ProgressTracker = Nothing) As FeatureSet

        Dim tFeat As Feature = Nothing
        If PT IsNot Nothing Then
            PT.initializeTask("transforming feature:")
            PT.setTotal(origFS.NumRows)
        End If
        Dim transformFS As New FeatureSet(origFS.FeatureType)
        transformFS.Features.SuspendEvents()
        Dim tTriangle As Integer = -1

        Dim g As New DotSpatial.Topology.GeometryFactory
        Dim n As Integer = 0
        For Each shp In origFS.ShapeIndices
            Dim sendFeat As Boolean = True
            'skip polygons with no intersection with the current extent, keeping the old transform
            If transformXT IsNot Nothing AndAlso origTransform IsNot Nothing Then
                ' origTransform must have one feature per original shape, in the same order, since
                ' feature n is read by position.
                Dim feat As Feature = origTransform.GetFeature(n)
                If Not feat.Envelope.ToExtent.Intersects(transformXT) Then
                    If forceCopy Then
                        tFeat = feat.Copy
                    Else
                        tFeat = feat
                    End If
                    sendFeat = False
                End If

            End If
            If sendFeat Then
                Dim rings As New List(Of ILinearRing)
                For Each part In shp.Parts
                    Dim points As New List(Of Coordinate)
                    ' The triangle guess is reset for each ring and carried along its vertices.
                    Dim currentTri As Integer = -1
                    For Each vert In part
                        tTriangle = mapTIN.TriangleContainingPoint(vert.X, vert.Y, tolerance, currentTri)
                        currentTri = tTriangle
                        If triangleExcluded(tTriangle) Then
                            Return Nothing

                        End If
                        Dim V As Vertex = BarycentricToEuclidean(EuclideanToBarycentric(vert.X, vert.Y, tTriangle, mapTIN), tTriangle, cartogramTIN)
                        Dim VCoord As New Coordinate(V.X, V.Y)
                        points.Add(VCoord)
                    Next
                    Dim f As ILinearRing = g.CreateLinearRing(points)
                    rings.Add(f)
                Next
                Dim exteriorRing As ILinearRing
                Dim interiorRings As ILinearRing()
                ' With a single ring, that ring is the shell and there are no holes.
                If rings.Count = 1 Then
                    exteriorRing = rings(0)
                    interiorRings = {}
                Else
                    ' With several rings, the one with the largest area becomes the shell and the
                    ' rest become holes. For ring areas 5, 40 and 2, the ring at index 1 is the
                    ' shell.
                    Dim greatestIndex As Integer = 0
                    Dim greatestArea As Double = rings(0).Area
                    For k = 1 To rings.Count - 1
                        Dim newArea As Double = rings(k).Area
                        If newArea > greatestArea Then
                            greatestArea = newArea
                            greatestIndex = k
                        End If
                    Next
                    exteriorRing = rings(greatestIndex)
                    rings.RemoveAt(greatestIndex)
                    interiorRings = rings.ToArray
                End If
                Dim p As IPolygon = g.CreatePolygon(exteriorRing, interiorRings)
                Dim bgp As New Shape(p)
                tFeat = New Feature(bgp)
            End If
            transformFS.AddFeature(tFeat)
            If PT IsNot Nothing Then PT.setCompleted(n + 1)
            n = n + 1
        Next
        transformFS.InitializeVertices()
        transformFS.Features.ResumeEvents()
        transformFS.Projection = origFS.Projection

        If PT IsNot Nothing Then PT.finishTask("")

        Return transformFS

    End Function
    ''' <summary>
    ''' Writes the transformed positions straight into origTransform's flat vertex array, assuming
    ''' it has the same shape and point layout as origFS. Shapes whose current transformed envelope
    ''' misses transformXT are skipped.
    ''' </summary>
    Public Sub fastTransformFS(origFS As FeatureSet, ByRef origTransform As FeatureSet, Optional transformXT As Extent = Nothing, Optional tolerance As Double = 0.00000001, Optional PT As TalneTro.Feedback.ProgressTracker = Nothing)

        'writes the transformed coordinates straight into the vertex array
        origTransform.Features.SuspendEvents()
        origTransform.IndexMode = True

        If PT IsNot Nothing Then
            PT.initializeTask("transforming feature:")
            PT.setTotal(origFS.NumRows)
        End If
        Dim tTriangle As Integer = -1
        Dim tFPt As Integer = 0
        Dim shpStart As Integer = 0
        For Each shp As ShapeRange In origFS.ShapeIndices
            Dim sendFeat As Boolean = True
            If transformXT IsNot Nothing AndAlso origTransform IsNot Nothing Then
                ' The skip test uses the transformed feature's envelope, not the original's.
                If Not CType(origTransform.GetFeature(tFPt), Feature).Envelope.ToExtent.Intersects(transformXT) Then sendFeat = False
            End If
            If sendFeat Then
                For Each part In shp.Parts
                    Dim currentTri As Integer = -1
                    Dim vertStart As Integer = part.StartIndex
                    Dim pNum As Integer = 0
                    For Each vert As Vertex In part
                        tTriangle = mapTIN.TriangleContainingPoint(vert.X, vert.Y, tolerance, currentTri)
                        currentTri = tTriangle
                        ' A vertex outside the mesh or in an excluded triangle keeps its place.
                        Dim V As Vertex = vert
                        If Not (triangleExcluded(tTriangle) Or tTriangle = -1) Then V = BarycentricToEuclidean(EuclideanToBarycentric(vert.X, vert.Y, tTriangle, mapTIN), tTriangle, cartogramTIN)
                        ' StartIndex counts from the shape's first vertex, and each vertex takes two slots.
                        Dim tFCInt As Integer = 2 * (shpStart + vertStart + pNum)
                        ' If earlier shapes hold 100 points, the part starts at 10 and this is its
                        ' fourth vertex (pNum 3), X goes to slot 226 and Y to slot 227.
                        origTransform.Vertex(tFCInt) = V.X
                        vert.X = V.X

                        origTransform.Vertex(tFCInt + 1) = V.Y
                        vert.Y = V.Y

                        pNum = pNum + 1
                    Next
                Next
            End If
            If PT IsNot Nothing Then PT.setCompleted(tFPt + 1)
            tFPt = tFPt + 1
            ' Running total of the points in all earlier shapes, added to each part's start.
            shpStart += shp.NumPoints
        Next
        origTransform.Features.ResumeEvents()
        If PT IsNot Nothing Then PT.finishTask("")

    End Sub
    ''' <summary>
    ''' Transforms each feature's coordinates into a new feature of the same type, carrying the
    ''' triangle guess across features. It returns Nothing as soon as a vertex falls in an excluded
    ''' triangle. Attributes are not copied; transformShapefile attaches them.
    ''' </summary>
    Public Function transformSinglePointLineFS(origFS As FeatureSet, Optional tolerance As Double = 0.00000001, Optional PT As TalneTro.Feedback.ProgressTracker = Nothing) As FeatureSet


        If PT IsNot Nothing Then
            PT.initializeTask("transforming feature:")
            PT.setTotal(origFS.NumRows)
        End If
        Dim transformFS As New FeatureSet(origFS.FeatureType)
        Dim tTriangle As Integer = -1

        For n = 0 To origFS.NumRows - 1
            Dim shp As Feature = origFS.GetFeature(n)
            Dim tShp As IList(Of Coordinate) = shp.Coordinates
            Dim points As New List(Of Coordinate)
            For Each vert In tShp
                tTriangle = mapTIN.TriangleContainingPoint(vert.X, vert.Y, tolerance, tTriangle)
                If triangleExcluded(tTriangle) Then Return Nothing
                Dim V As Vertex = BarycentricToEuclidean(EuclideanToBarycentric(vert.X, vert.Y, tTriangle, mapTIN), tTriangle, cartogramTIN)
                Dim VCoord As New Coordinate(V.X, V.Y)
                points.Add(VCoord)
            Next

            Dim FTX As New Feature(shp.FeatureType, points)
            transformFS.AddFeature(FTX)

            If PT IsNot Nothing Then PT.setCompleted(n + 1)
        Next
        transformFS.InitializeVertices()
        transformFS.Projection = origFS.Projection

        If PT IsNot Nothing Then PT.finishTask("")
        Return transformFS
    End Function
    ''' <summary>
    ''' Returns False when the transform returns Nothing. Otherwise it attaches the input's
    ''' attribute table and overwrites any existing output file.
    ''' </summary>
    Public Function transformShapefile(inputSF As String, outputSF As String, Optional tolerance As Double = 0.00000001, Optional PT As TalneTro.Feedback.ProgressTracker = Nothing) As Boolean
        Dim dataFS As FeatureSet = TalneTro.dsUtils.FS.loadInFeatureMode(inputSF)
        'now create a transformFS and transform every feature

        Dim transformFS As FeatureSet = transformFeatureSet(dataFS, , , , tolerance, PT)
        If transformFS Is Nothing Then Return False
        transformFS.DataTable = dataFS.DataTable
        transformFS.SaveAs(outputSF, True)

        Return True

    End Function

    ''' <summary>
    ''' Splits the vertices into X and Y arrays and uses the array overload.
    ''' </summary>
    Public Shared Function BarycentricToEuclidean(BC() As Double, triV() As Vertex) As Vertex
        Dim triX(2) As Double
        Dim triY(2) As Double

        For v = 0 To 2
            triX(v) = triV(v).X
            triY(v) = triV(v).Y
        Next
        Return BarycentricToEuclidean(BC, triX, triY)

    End Function
    ''' <summary>
    ''' Uses the first three coordinates of the feature.
    ''' </summary>
    Public Shared Function BarycentricToEuclidean(BC() As Double, triFeat As Feature) As Vertex
        If triFeat Is Nothing Then Return Nothing
        If triFeat.Coordinates.Count < 3 Then Return Nothing
        Dim triC() As Coordinate = triFeat.Coordinates.ToArray

        Dim X() As Double = {triC(0).X, triC(1).X, triC(2).X}
        Dim Y() As Double = {triC(0).Y, triC(1).Y, triC(2).Y}

        Return BarycentricToEuclidean(BC, X, Y)
    End Function
    ''' <summary>
    ''' The weighted sum of the corners. Weights (0.2, 0.3, 0.5) on (0,0), (10,0), (0,10) give (3,
    ''' 5).
    ''' </summary>
    Public Shared Function BarycentricToEuclidean(BC() As Double, triX() As Double, triY() As Double) As Vertex

        If BC Is Nothing Then Return Nothing
        If triX Is Nothing Then Return Nothing
        If triY Is Nothing Then Return Nothing
        If BC.Length <> 3 Then Return Nothing
        If triX.Length < 3 Then Return Nothing
        If triY.Length < 3 Then Return Nothing

        Dim result As New Vertex With {.X = 0, .Y = 0}
        For i = 0 To 2
            result.X += triX(i) * BC(i)
            result.Y += triY(i) * BC(i)
        Next
        Return result

    End Function
    ''' <summary>
    ''' Uses the corner order that polyNodeIDs reports, the same order EuclideanToBarycentric uses,
    ''' so weights from one network land on the matching corners of the other.
    ''' </summary>
    Public Shared Function BarycentricToEuclidean(BC() As Double, TriangleID As Integer, Triangulation As cTriangularNetwork) As Vertex

        Dim nodeIDs() As Integer = Triangulation.polyNodeIDs(TriangleID).ToArray
        Dim basicTri(2) As Coordinate
        For b = 0 To 2
            basicTri(b) = Triangulation.nodeCoordinate(nodeIDs(b))
        Next

        Dim x() As Double = {basicTri(0).X, basicTri(1).X, basicTri(2).X}
        Dim y() As Double = {basicTri(0).Y, basicTri(1).Y, basicTri(2).Y}
        Return BarycentricToEuclidean(BC, x, y)

    End Function

    ''' <summary>
    ''' LinDet is twice the signed area of the triangle. For (3,5) in (0,0), (10,0), (0,10), LinDet
    ''' is 100, BC(0) = (-30 + 50) / 100 = 0.2, BC(1) = 30 / 100 = 0.3 and BC(2) = 0.5, which the
    ''' inverse turns back into (3,5). A triangle with no area divides by zero.
    ''' </summary>
    Public Shared Function EuclideanToBarycentric(V As Vertex, triV() As Vertex) As Double()
        Dim BC(2) As Double
        Dim y1my2 As Double = triV(1).Y - triV(2).Y
        Dim x0mx2 As Double = triV(0).X - triV(2).X
        Dim x2mx1 As Double = triV(2).X - triV(1).X
        Dim y2my0 As Double = triV(2).Y - triV(0).Y
        Dim xmx2 As Double = V.X - triV(2).X
        Dim ymy2 As Double = V.Y - triV(2).Y

        Dim LinDet As Double = y1my2 * x0mx2 - x2mx1 * y2my0
        BC(0) = y1my2 * xmx2
        BC(0) += x2mx1 * ymy2
        BC(0) = BC(0) / LinDet

        BC(1) = y2my0 * xmx2
        BC(1) += x0mx2 * ymy2
        BC(1) = BC(1) / LinDet

        'the three values sum to 1
        BC(2) = 1 - BC(0) - BC(1)

        Return BC

    End Function
    ''' <summary>
    ''' Reads the first three coordinates of the feature and uses the array overload.
    ''' </summary>
    Public Shared Function EuclideanToBarycentric(Coord As Coordinate, TriFeat As Feature) As Double()
        If TriFeat Is Nothing Then Return Nothing
        If TriFeat.Coordinates.Count < 3 Then Return Nothing
        Dim X As Double = Coord.X
        Dim Y As Double = Coord.Y
        Dim triC() As Coordinate = CType(TriFeat.Coordinates, Coordinate())
        Dim triX() As Double = {triC(0).X, triC(1).X, triC(2).X}
        Dim triY() As Double = {triC(0).Y, triC(1).Y, triC(2).Y}
        Return EuclideanToBarycentric(X, Y, triX, triY)

    End Function
    ''' <summary>
    ''' Same formula as the vertex overload. A weight below 0 or above 1 means the point lies
    ''' outside the triangle, and applying such weights extrapolates beyond the target triangle.
    ''' </summary>
    Public Shared Function EuclideanToBarycentric(x As Double, y As Double, triX As Double(), triY As Double()) As Double()
        'Returns the weights of the three vertices for the point
        If triX Is Nothing Then Return Nothing
        If triY Is Nothing Then Return Nothing
        If triX.Count < 3 Then Return Nothing
        If triY.Count < 3 Then Return Nothing
        Dim bc(2) As Double

        bc(0) = (triY(1) - triY(2)) * (x - triX(2)) + (triX(2) - triX(1)) * (y - triY(2))
        bc(0) = bc(0) / ((triY(1) - triY(2)) * (triX(0) - triX(2)) + (triX(2) - triX(1)) * (triY(0) - triY(2)))

        bc(1) = (triY(2) - triY(0)) * (x - triX(2)) + (triX(0) - triX(2)) * (y - triY(2))
        bc(1) = bc(1) / ((triY(1) - triY(2)) * (triX(0) - triX(2)) + (triX(2) - triX(1)) * (triY(0) - triY(2)))

        bc(2) = 1 - bc(0) - bc(1)


        Return bc
    End Function
    ''' <summary>
    ''' Reads the corners of the triangle with this ID from the given network, in polyNodeIDs order.
    ''' </summary>
    Public Shared Function EuclideanToBarycentric(X As Double, Y As Double, TriangleID As Integer, Triangulation As cTriangularNetwork) As Double()

        Dim nodeIDs() As Integer = Triangulation.polyNodeIDs(TriangleID).ToArray
        Dim basicTri(2) As Coordinate
        For b = 0 To 2
            basicTri(b) = Triangulation.nodeCoordinate(nodeIDs(b))
        Next

        Dim triX() As Double = {basicTri(0).X, basicTri(1).X, basicTri(2).X}
        Dim triY() As Double = {basicTri(0).Y, basicTri(1).Y, basicTri(2).Y}
        Return EuclideanToBarycentric(X, Y, triX, triY)

    End Function
#End Region

#Region "Calculation Tools"
    ''' <summary>
    ''' Mean of triangleShapeMetric over the map network's triangles. With no triangles this is 0/0.
    ''' </summary>
    Public Function averageTriangleShapeMetric() As Double
        Dim Triang As cTriangularNetwork = mapTIN
        For tID = 0 To Triang.numPolys - 1
            averageTriangleShapeMetric += Triang.triangleShapeMetric(tID)

        Next
        averageTriangleShapeMetric = averageTriangleShapeMetric / Triang.numPolys
        Triang = Nothing
    End Function
    ''' <summary>
    ''' Population shares come from the field, or are 1/n each when the field is missing. For four
    ''' polygons with no field and area shares 0.1, 0.2, 0.3, 0.4, the logs are -0.916, -0.223,
    ''' 0.182, 0.470, and the error is (0.15 + 0.05 + 0.05 + 0.15) / 2 = 0.2.
    ''' </summary>
    Public Shared Function logSizeRatios(areaFS As FeatureSet, popFS As FeatureSet, ByRef sorensonSizeError As Double, Optional popField As String = "", Optional minPopulation As Double = 1) As Double()
        'log of area share over population share for each polygon

        If areaFS Is Nothing Then Return New Double() {}
        If areaFS.FeatureType <> FeatureType.Polygon Then Return New Double() {}


        Dim count As Integer = areaFS.NumRows
        Dim popTable As DataTable = popFS.DataTable
        Dim popColumnNum As Integer = popTable.Columns.IndexOf(popField)
        ' A missing field is handled as if none were given.
        If popColumnNum < 0 Then popField = ""
        'create the storage and 1/n exact proportions
        Dim popFrac(count - 1) As Double
        Dim areaFrac() As Double
        Dim logRatio() As Double
        If popField = "" Then
            popFrac = TalneTro.Data.arrays.arrayOfConstant(1 / count, count)
        Else
            Dim popVals As Double() = TalneTro.Data.Table.getDblColVals(popTable, popColumnNum)
            For y = 0 To popVals.Count - 1
                ' Zero or negative populations are raised to minPopulation, so no population share
                ' is zero.
                If popVals(y) <= 0 Then popVals(y) = minPopulation
            Next
            popFrac = TalneTro.Data.arrays.proportions(popVals)
        End If
        areaFrac = New Double(count - 1) {}

        For y = 0 To count - 1
            areaFrac(y) = areaFS.GetFeature(y).Area
        Next
        areaFrac = TalneTro.Data.arrays.proportions(areaFrac)
        logRatio = New Double(count - 1) {}
        For y = 0 To count - 1
            logRatio(y) = Math.Log(areaFrac(y) / popFrac(y))
        Next


        sorensonSizeError = 0
        For y = 0 To count - 1
            sorensonSizeError += Math.Abs(areaFrac(y) - popFrac(y))
        Next
        sorensonSizeError = sorensonSizeError / 2
        Return logRatio

    End Function
#End Region

#Region "edge flipping patterns"
    'Selects the next edge to flip for pattern A
    Private Function PatternA_NextEdge(EdgeID As Integer) As Integer

        ' Works only on edges with a triangle on both sides. An end with surplus 0 and an end with
        ' positive surplus are required, and an apex with surplus 0 and an apex with negative
        ' surplus. If two nodes qualify for the same role, the one checked later is kept.
        Dim cart As cTriangularNetwork = mapTIN
        If cart.rightNode(EdgeID) = -1 Or cart.leftNode(EdgeID) = -1 Then Return -1
        Dim aNode As Integer = -1
        Dim dNode As Integer = -1
        Dim aPolyNode As Integer = -1
        Dim dPolyNode As Integer = -1

        Dim currentNode = cart.FromNode(EdgeID)
        Dim sNow As Integer = nodeSurplus(currentNode)
        If sNow = 0 Then aNode = currentNode
        If sNow > 0 Then dNode = currentNode

        currentNode = cart.ToNode(EdgeID)
        sNow = nodeSurplus(currentNode)
        If sNow = 0 Then aNode = currentNode
        If sNow > 0 Then dNode = currentNode
        currentNode = cart.rightNode(EdgeID)
        sNow = nodeSurplus(currentNode)

        If sNow = 0 Then aPolyNode = currentNode
        If sNow < 0 Then dPolyNode = currentNode
        currentNode = cart.leftNode(EdgeID)
        sNow = nodeSurplus(currentNode)
        If sNow = 0 Then aPolyNode = currentNode
        If sNow < 0 Then dPolyNode = currentNode

        If aNode = -1 Then Return -1
        If dNode = -1 Then Return -1
        If aPolyNode = -1 Then Return -1
        If dPolyNode = -1 Then Return -1

        ' From the triangle on the side of the zero-surplus apex, picks the edge chosen by which
        ' end has zero surplus. The next edge is the edge of the triangle beyond it that shares
        ' the zero-surplus apex.
        Dim dTriangleID As Integer = -1
        Dim dEdgeID As Integer = -1
        If aPolyNode = cart.leftNode(EdgeID) Then
            dTriangleID = cart.LPoly(EdgeID)
            If aNode = cart.FromNode(EdgeID) Then
                dEdgeID = cart.backwardLeft(EdgeID)
            Else
                dEdgeID = cart.forwardLeft(EdgeID)
            End If
        Else

            dTriangleID = cart.RPoly(EdgeID)
            If aNode = cart.FromNode(EdgeID) Then
                dEdgeID = cart.backwardRight(EdgeID)
            Else
                dEdgeID = cart.forwardRight(EdgeID)
            End If
        End If
        Dim surplusPoly As Integer = cart.otherPoly(dTriangleID, dEdgeID)
        If surplusPoly = -1 Then Return -1
        Return cart.polyEdgeSharingNode(dEdgeID, surplusPoly, aPolyNode)

    End Function
    ''' <summary>
    ''' Each step finds the next edge for the current one before flipping it. The chain stops when
    ''' no next edge exists or a flip fails.
    ''' </summary>
    Public Function FlipPatternAExtended(edgeID As Integer) As String
        'keeps flipping edges along the pattern, starting with the given edge
        Dim E1 As Integer = edgeID
        Dim edgeN As Integer = -1
        Dim lastEdgeFlipped As Integer = -1
        Dim result As String = "unable to find flip pattern"
        Do
            edgeN = PatternA_NextEdge(E1)
            If edgeN <> -1 Then
                If flipCartogramEdge(E1) = "success" Then
                    result = "success"
                Else
                    edgeN = -1
                End If
            End If
            lastEdgeFlipped = E1
            E1 = edgeN
        Loop Until edgeN = -1

        If result = "success" Then result = "success - last edge flipped: " & lastEdgeFlipped.ToString
        Return result
    End Function

#End Region

#Region "Informative info"
    ''' <summary>
    ''' True once mapTIN exists with both feature sets, at least 3 edges and at least one node
    ''' feature.
    ''' </summary>
    Public ReadOnly Property dataIsLoaded() As Boolean
        Get
            If mapTIN Is Nothing Then Return False
            If mapTIN.nodeFS Is Nothing Then Return False
            If mapTIN.edgeFS Is Nothing Then Return False
            If mapTIN.numEdges < 3 Then Return False
            If mapTIN.nodeFS.Features.Count = 0 Then Return False
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Computes the field on the regular edges and copies it to the irregular ones row by row, so
    ''' both sets need the same edge order and at least as many irregular rows. PT must be supplied.
    ''' </summary>
    Public Shared Sub assignEdgeDirections(regularEdgeFS As FeatureSet, irregularEdgeFS As FeatureSet, fieldName As String, PT As TalneTro.Feedback.ProgressTracker)

        PT.initializeTask("Assigning edge directions...")
        'create and populate the field in one of them
        cTopoBuilder.appendEdgeDirectionField(regularEdgeFS, fieldName)
        'Copy the values to the other
        Dim rTable As DataTable = regularEdgeFS.DataTable
        Dim rDirCount As Integer = rTable.Columns.IndexOf(fieldName)
        Dim irTable As DataTable = irregularEdgeFS.DataTable
        If Not irTable.Columns.Contains(fieldName) Then irTable.Columns.Add(fieldName, GetType(Int32))
        Dim irDirCount As Integer = irTable.Columns.IndexOf(fieldName)

        PT.setTotal(rTable.Rows.Count)
        For n = 0 To rTable.Rows.Count - 1
            irTable.Rows(n).Item(irDirCount) = rTable.Rows(n).Item(rDirCount)
            PT.setCompleted(n)
        Next

        PT.finishTask("Assigning edge directions...")
    End Sub
    ''' <summary>
    ''' Compares the six entries of the edge's topology record between the two networks. An empty
    ''' string means they match.
    ''' </summary>
    Public Function checkTopologyMatchAtEdge(edgeID As Object) As String
        Dim MT As cTriangularNetwork = mapTIN
        Dim CT As cTriangularNetwork = cartogramTIN
        Dim E As Integer = CInt(edgeID)
        Dim errorMsg As String = ""
        Dim topoMap() As Integer = MT.edgeTopology(E)
        Dim topoCart() As Integer = CT.edgeTopology(E)
        Dim edgeItems() As String = "LPoly,RPoly,FromNode, ToNode, NextForward, NextBackward".Split(","c)
        For k = 0 To 5
            If topoMap(k) <> topoCart(k) Then errorMsg += vbCrLf & "Node:" & vbTab & Str(k) & vbCrLf & "DCEL_item:" & vbTab & edgeItems(k) & vbCrLf & "Map: " & vbTab & Str(topoMap(k)) & vbCrLf & "Cartogram: " & vbTab & Str(topoCart(k))
        Next
        Return errorMsg


    End Function
    ''' <summary>
    ''' Compares the edge recorded for the node in each network. An empty string means they match.
    ''' </summary>
    Public Function checkTopologyMatchAtNode(nodeID As Object) As String
        Dim MT As cTriangularNetwork = mapTIN
        Dim CT As cTriangularNetwork = cartogramTIN
        Dim N As Integer = CInt(nodeID)
        Dim errorMsg As String = ""
        If MT.nodeEdge(N) <> CT.nodeEdge(N) Then errorMsg += vbCrLf & "Node edge: " & vbTab & Str(MT.nodeEdge(N)) & vbTab & Str(CT.nodeEdge(N))

        Return errorMsg


    End Function
    ''' <summary>
    ''' Compares the triangle's edge list in each network, first by count and then entry by entry up
    ''' to the shorter length.
    ''' </summary>
    Public Function checkTopologyMatchAtTriangle(triangleID As Object) As String
        Dim MT As cTriangularNetwork = mapTIN
        Dim CT As cTriangularNetwork = cartogramTIN
        Dim T As Integer = CInt(triangleID)
        Dim errorMsg As String = ""
        Dim topoMap As List(Of Integer) = CType(MT.polyEdges(T), List(Of Integer))
        Dim topoCart As List(Of Integer) = CType(CT.polyEdges(T), List(Of Integer))
        If topoMap.Count <> topoCart.Count Then errorMsg += vbCrLf & "Triangle: " & vbTab & Str(T) & vbCrLf & "Map edge lookups: " & vbTab & Str(topoMap.Count) & vbCrLf & "Cartogram edge lookups: " & vbTab & Str(topoCart.Count)

        For m = 0 To Math.Min(topoMap.Count, topoCart.Count) - 1
            If topoMap.Item(m) <> topoCart.Item(m) Then errorMsg += vbCrLf & "Triangle: " & vbTab & Str(T) & vbCrLf & "Lookup edge #: " & vbTab & Str(m) & vbCrLf & "Map Edge ID: " & vbTab & Str(topoMap.Item(m)) & vbCrLf & "Cartogram Edge ID: " & vbTab & Str(topoCart.Item(m))

        Next
        Return errorMsg


    End Function
    ''' <summary>
    ''' Reports differing counts, then compares every shared node, edge and triangle ID. An empty
    ''' result means the two networks have the same topology.
    ''' </summary>
    Public Function topologyErrorReport() As String
        Dim MT As cTriangularNetwork = mapTIN
        Dim CT As cTriangularNetwork = cartogramTIN
        Dim errorMsg As String = ""
        If MT.numNodes <> CT.numNodes Then errorMsg += vbCrLf & "Node count: " & vbCrLf & "Map: " & vbTab & Str(MT.numNodes) & vbCrLf & "Cartogram: " & vbTab & Str(CT.numNodes)
        If MT.numEdges <> CT.numEdges Then errorMsg += vbCrLf & "Edge count: " & vbCrLf & "Map: " & vbTab & Str(MT.numEdges) & vbCrLf & "Cartogram: " & vbTab & Str(CT.numEdges)
        If MT.numPolys <> CT.numPolys Then errorMsg += vbCrLf & "Triangle count: " & vbCrLf & "Map: " & vbTab & Str(MT.numPolys) & vbCrLf & "Cartogram: " & vbTab & Str(CT.numPolys)
        For n = 0 To Math.Min(MT.numNodes, CT.numNodes) - 1
            errorMsg += checkTopologyMatchAtNode(n)
        Next
        For e = 0 To Math.Min(MT.numEdges, CT.numEdges) - 1
            errorMsg += checkTopologyMatchAtEdge(e)
        Next
        For t = 0 To Math.Min(MT.numPolys, CT.numPolys) - 1
            errorMsg += checkTopologyMatchAtTriangle(t)
        Next

        Return errorMsg

    End Function
#End Region

#Region "Bound Junctions / Boundary nodes"
    ''' <summary>
    ''' Adds any missing constraint columns, the same ones, to both networks' node tables.
    ''' </summary>
    Private Sub createConstraintFields()
        If Not mapTIN.nodeFS.DataTable.Columns.Contains(onBoundaryFieldName) Then mapTIN.nodeFS.DataTable.Columns.Add(onBoundaryFieldName, GetType(Boolean))
        If Not cartogramTIN.nodeFS.DataTable.Columns.Contains(onBoundaryFieldName) Then cartogramTIN.nodeFS.DataTable.Columns.Add(onBoundaryFieldName, GetType(Boolean))
        If Not mapTIN.nodeFS.DataTable.Columns.Contains(isJunctionFieldName) Then mapTIN.nodeFS.DataTable.Columns.Add(isJunctionFieldName, GetType(Boolean))
        If Not cartogramTIN.nodeFS.DataTable.Columns.Contains(isJunctionFieldName) Then cartogramTIN.nodeFS.DataTable.Columns.Add(isJunctionFieldName, GetType(Boolean))
        If Not mapTIN.nodeFS.DataTable.Columns.Contains(popPolyFieldName) Then mapTIN.nodeFS.DataTable.Columns.Add(popPolyFieldName, GetType(Integer))
        If Not cartogramTIN.nodeFS.DataTable.Columns.Contains(popPolyFieldName) Then cartogramTIN.nodeFS.DataTable.Columns.Add(popPolyFieldName, GetType(Integer))
        If Not mapTIN.nodeFS.DataTable.Columns.Contains(poly1FieldName) Then mapTIN.nodeFS.DataTable.Columns.Add(poly1FieldName, GetType(Integer))
        If Not cartogramTIN.nodeFS.DataTable.Columns.Contains(poly1FieldName) Then cartogramTIN.nodeFS.DataTable.Columns.Add(poly1FieldName, GetType(Integer))
        If Not mapTIN.nodeFS.DataTable.Columns.Contains(poly2FieldName) Then mapTIN.nodeFS.DataTable.Columns.Add(poly2FieldName, GetType(Integer))
        If Not cartogramTIN.nodeFS.DataTable.Columns.Contains(poly2FieldName) Then cartogramTIN.nodeFS.DataTable.Columns.Add(poly2FieldName, GetType(Integer))
    End Sub
    ''' <summary>
    ''' Clears the boundary and junction flags, marks the ends of every edge whose given field is
    ''' True as boundary nodes, and records the triangles on either side. A node is then flagged as
    ''' a junction when more than two of its neighbours are boundary nodes. DBNull values in the
    ''' edge field are rewritten as False.
    ''' </summary>
    Public Sub markNodesFromEdgeField(edgeConstrainedFieldName As String)

        createConstraintFields()
        Dim mapNodeData As DataTable = mapTIN.nodeFS.DataTable
        Dim cartogramNodeData As DataTable = cartogramTIN.nodeFS.DataTable
        Dim edgeData As DataTable = mapTIN.edgeFS.DataTable
        'get column indices only once - both maps have same topology
        Dim mapBoundaryIndex As Integer = mapNodeData.Columns.IndexOf(onBoundaryFieldName)
        Dim cartBoundaryIndex As Integer = cartogramNodeData.Columns.IndexOf(onBoundaryFieldName)
        Dim mapJunctionIndex As Integer = mapNodeData.Columns.IndexOf(isJunctionFieldName)
        Dim cartJunctionIndex As Integer = cartogramNodeData.Columns.IndexOf(isJunctionFieldName)
        Dim mapPoly1Index As Integer = mapNodeData.Columns.IndexOf(poly1FieldName)
        Dim cartPoly1Index As Integer = cartogramNodeData.Columns.IndexOf(poly1FieldName)
        Dim mapPoly2Index As Integer = mapNodeData.Columns.IndexOf(poly2FieldName)
        Dim cartPoly2Index As Integer = cartogramNodeData.Columns.IndexOf(poly2FieldName)
        Dim edgeConstrainedIndex As Integer = mapTIN.edgeFS.DataTable.Columns.IndexOf(edgeConstrainedFieldName)

        'create a blank value for all points
        For n = 0 To mapTIN.numNodes - 1
            mapNodeData.Rows(n).Item(mapBoundaryIndex) = False
            cartogramNodeData.Rows(n).Item(cartBoundaryIndex) = False
            mapNodeData.Rows(n).Item(mapJunctionIndex) = False
            cartogramNodeData.Rows(n).Item(cartJunctionIndex) = False
        Next
        'mark both ends of each constrained edge as boundary nodes
        For e = 0 To mapTIN.numEdges - 1
            If IsDBNull(edgeData.Rows(e).Item(edgeConstrainedIndex)) Then edgeData.Rows(e).Item(edgeConstrainedIndex) = False
            If edgeData.Rows(e).Item(edgeConstrainedIndex) = True Then
                Dim fromN As Integer = mapTIN.FromNode(e)
                Dim toN As Integer = mapTIN.ToNode(e)
                mapNodeData.Rows(fromN).Item(mapBoundaryIndex) = True
                cartogramNodeData.Rows(fromN).Item(cartBoundaryIndex) = True
                mapNodeData.Rows(toN).Item(mapBoundaryIndex) = True
                cartogramNodeData.Rows(toN).Item(cartBoundaryIndex) = True
                'record the polys on each side
                Dim poly1 As Integer = mapTIN.LPoly(e)
                Dim poly2 As Integer = mapTIN.RPoly(e)
                mapNodeData.Rows(fromN).Item(mapPoly1Index) = poly1
                mapNodeData.Rows(fromN).Item(mapPoly2Index) = poly2
                cartogramNodeData.Rows(fromN).Item(cartPoly1Index) = poly1
                cartogramNodeData.Rows(fromN).Item(cartPoly2Index) = poly2
            End If
        Next
        'a boundary node is a junction if it has more than 2 boundary neighbors
        For n = 0 To mapTIN.numNodes - 1
            If mapNodeData.Rows(n).Item(mapBoundaryIndex) Then
                Dim NB As List(Of Integer) = mapTIN.surroundingNodes(n)
                Dim bndryCnt As Integer = 0
                For Each T In NB
                    If mapNodeData.Rows(T).Item(mapBoundaryIndex) = True Then bndryCnt += 1
                Next
                ' A node where three or more boundary lines meet has at least three bound
                ' neighbours; a node in the middle of one boundary line has two.
                If bndryCnt > 2 Then
                    mapNodeData.Rows(n).Item(mapJunctionIndex) = True
                    cartogramNodeData.Rows(n).Item(cartJunctionIndex) = True
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' All nodes start at -999 to mark that no polygon has been assigned. Boundary nodes get -1,
    ''' and other nodes get the index of the first polygon in polyFS that contains them, or -1 when
    ''' none does.
    ''' </summary>
    Public Sub markVertexPolygons(polyFS As FeatureSet)
        'flood fill the polygon ID of each interior node

        Dim mapTriangulation As cTriangularNetwork = Me.mapTIN
        Dim mapNodeFS As FeatureSet = mapTriangulation.nodeFS
        Dim mapNodeData As DataTable = mapNodeFS.DataTable
        Dim noPoly As Integer = -999
        For n = 0 To mapTriangulation.numNodes - 1
            mapNodeFS.DataTable.Rows(n).Item(popPolyFieldName) = noPoly
        Next
        Dim popID As Integer
        For nC = 0 To mapTriangulation.numNodes - 1
            If Not mapNodeData.Rows(nC).Item(popPolyFieldName) = Nothing Then
                If Me.nodeOnPolyBoundary(nC) Then
                    mapNodeFS.DataTable.Rows(nC).Item(popPolyFieldName) = -1
                Else
                    Dim xy As geoPoint = mapTriangulation.nodeGeo(nC)
                    Dim F As New Feature(New Coordinate(xy.X, xy.Y))
                    popID = -1
                    Dim c As Integer = -1
                    While c < polyFS.NumRows - 1 And popID = -1
                        c += 1
                        If polyFS.GetFeature(c).Contains(F) Then popID = c
                    End While
                    Dim aQ As New Queue(Of Integer)
                    aQ.Enqueue(nC)
                    Dim popNode As Integer
                    While aQ.Count > 0
                        popNode = aQ.Dequeue()
                        mapNodeData.Rows(popNode).Item(popPolyFieldName) = popID
                        For Each n In mapTriangulation.surroundingNodes(popNode)
                            If Not Me.nodeOnPolyBoundary(n) Then
                                If mapNodeData.Rows(popNode).Item(popPolyFieldName) = noPoly Then aQ.Enqueue(n)
                            End If
                        Next
                    End While

                End If
            End If
        Next


    End Sub
    ''' <summary>
    ''' Marks nodes found within the tolerance of a polygon boundary, in map units, records up to
    ''' two polygon IDs for each, and flags junctions with the same neighbour rule as
    ''' markNodesFromEdgeField. It then refreshes the node symbology on any layers that exist.
    ''' </summary>
    Public Sub markNodesOnPolygonBoundaries(polyFS As FeatureSet, Optional tolerance As Double = 5000)

        createConstraintFields()
        Dim boundList() As SortedSet(Of Integer) = cCartogramUtils.pointsOnBoundary(mapTIN.ptIndex, polyFS, tolerance, Nothing)
        Dim mapNodeData As DataTable = mapTIN.nodeFS.DataTable
        Dim cartogramNodeData As DataTable = cartogramTIN.nodeFS.DataTable
        'get column indices only once - both maps have same topology
        Dim mapBoundaryIndex As Integer = mapNodeData.Columns.IndexOf(onBoundaryFieldName)
        Dim cartBoundaryIndex As Integer = cartogramNodeData.Columns.IndexOf(onBoundaryFieldName)
        Dim mapJunctionIndex As Integer = mapNodeData.Columns.IndexOf(isJunctionFieldName)
        Dim cartJunctionIndex As Integer = cartogramNodeData.Columns.IndexOf(isJunctionFieldName)
        Dim mapPoly1Index As Integer = mapNodeData.Columns.IndexOf(poly1FieldName)
        Dim cartPoly1Index As Integer = cartogramNodeData.Columns.IndexOf(poly1FieldName)
        Dim mapPoly2Index As Integer = mapNodeData.Columns.IndexOf(poly2FieldName)
        Dim cartPoly2Index As Integer = cartogramNodeData.Columns.IndexOf(poly2FieldName)

        'mark the boundary nodes and their polygons
        For n = 0 To mapTIN.numNodes - 1
            Dim isBndryNode As Boolean = False
            mapNodeData.Rows(n).Item(mapPoly1Index) = -1
            cartogramNodeData.Rows(n).Item(cartPoly1Index) = -1
            mapNodeData.Rows(n).Item(mapPoly2Index) = -1
            cartogramNodeData.Rows(n).Item(cartPoly2Index) = -1
            If boundList(n).Count > 0 Then
                isBndryNode = True
                Dim bndryPolys As List(Of Integer) = boundList(n).ToList()
                ' The set is sorted, so poly1 gets the smallest ID and poly2 the next: {7, 2, 9}
                ' stores 2 and 7, and 9 is not recorded.
                mapNodeData.Rows(n).Item(mapPoly1Index) = bndryPolys(0)
                cartogramNodeData.Rows(n).Item(cartPoly1Index) = bndryPolys(0)
                If bndryPolys.Count > 1 Then
                    mapNodeData.Rows(n).Item(mapPoly2Index) = bndryPolys(1)
                    cartogramNodeData.Rows(n).Item(cartPoly2Index) = bndryPolys(1)
                End If


            End If
            mapNodeData.Rows(n).Item(mapBoundaryIndex) = isBndryNode
            cartogramNodeData.Rows(n).Item(cartBoundaryIndex) = isBndryNode
        Next

        'a boundary node is a junction if it has more than 2 boundary neighbors
        For n = 0 To mapTIN.numNodes - 1
            Dim isJuncNode As Boolean = False
            ' nodeOnPolyBoundary reads the cartogram table, which the loop above has just written.
            If Me.nodeOnPolyBoundary(n) Then
                Dim NB As List(Of Integer) = mapTIN.surroundingNodes(n)
                Dim bndryCnt As Integer = 0
                For Each T In NB
                    If Me.nodeOnPolyBoundary(T) Then bndryCnt += 1
                Next
                If bndryCnt > 2 Then
                    isJuncNode = True
                End If
            End If
            mapNodeData.Rows(n).Item(mapJunctionIndex) = isJuncNode
            cartogramNodeData.Rows(n).Item(cartJunctionIndex) = isJuncNode

        Next

        'update the node symbology
        Dim newSymbolizer As IPointScheme = NodeSymbology_boundary()
        If Not newSymbolizer Is Nothing Then
            If Not trgNodeFL Is Nothing Then
                Me.trgNodeFL.Symbology = newSymbolizer
            End If
            If Not srcNodeFL Is Nothing Then
                Me.srcNodeFL.Symbology = newSymbolizer
            End If
        End If

    End Sub
#End Region

#Region "general Node Symbology packages"
    ''' <summary>
    ''' Returns Nothing until the OnBoundary column exists, like the point schemes.
    ''' </summary>
    Public Function nodeBlackSymbology() As PointSymbolizer
        If Not mapTIN.nodeFS.DataTable.Columns.Contains(onBoundaryFieldName) Then Return Nothing

        Return New PointSymbolizer(Color.Black, DotSpatial.Symbology.PointShape.Ellipse, nodeSize)

    End Function
    ''' <summary>
    ''' Same three categories as the other schemes, with alpha 0 and size 1, so the nodes are drawn
    ''' invisibly.
    ''' </summary>
    Public Function NodeSymbology_none() As PointScheme
        If Not mapTIN.nodeFS.DataTable.Columns.Contains(onBoundaryFieldName) Then Return Nothing
        Dim newPS As New PointScheme
        Dim newSymb As New PointSymbolizer(Color.FromArgb(0, 255, 255, 0), PointShape.Ellipse, 1)
        Dim nodeCat As New PointCategory(newSymb)
        Dim flt As String = onBoundaryFieldName & " = TRUE AND " & isJunctionFieldName & " = TRUE"
        nodeCat.FilterExpression = flt
        nodeCat.LegendText = "Boundary Junction"
        newPS.AddCategory(nodeCat)

        newSymb = New PointSymbolizer(Color.FromArgb(0, 255, 128, 0), PointShape.Ellipse, 1)
        nodeCat = New PointCategory(newSymb)
        flt = onBoundaryFieldName & " = TRUE AND " & isJunctionFieldName & " = FALSE"
        nodeCat.FilterExpression = flt
        nodeCat.LegendText = "Boundary Vertex"
        newPS.AddCategory(nodeCat)

        newSymb = New PointSymbolizer(Color.FromArgb(0, 128, 128, 128), PointShape.Ellipse, 1)
        nodeCat = New PointCategory(newSymb)
        flt = onBoundaryFieldName & " = FALSE"
        nodeCat.FilterExpression = flt
        nodeCat.LegendText = "Interior Vertex"
        newPS.AddCategory(nodeCat)

        newPS.RemoveCategory(newPS.Categories.Item(0))
        Return newPS

    End Function
    ''' <summary>
    ''' Every node class is drawn opaque: junctions largest with a black outline, then boundary
    ''' vertices, then interior vertices.
    ''' </summary>
    Public Function NodeSymbology_all() As PointScheme

        If Not mapTIN.nodeFS.DataTable.Columns.Contains(onBoundaryFieldName) Then Return Nothing
        Dim newPS As New PointScheme
        Dim newSymb As New PointSymbolizer(Color.FromArgb(255, 255, 255, 0), PointShape.Ellipse, 9)
        newSymb.SetOutline(Color.Black, 2)
        Dim nodeCat As New PointCategory(newSymb)
        Dim flt As String = onBoundaryFieldName & " = TRUE AND " & isJunctionFieldName & " = TRUE"
        nodeCat.FilterExpression = flt
        nodeCat.LegendText = "Boundary Junction"
        newPS.AddCategory(nodeCat)

        newSymb = New PointSymbolizer(Color.FromArgb(255, 255, 128, 0), PointShape.Ellipse, 7)
        newSymb.SetOutline(Color.FromArgb(200, 55, 55, 55), 1)
        nodeCat = New PointCategory(newSymb)
        flt = onBoundaryFieldName & " = TRUE AND " & isJunctionFieldName & " = FALSE"
        nodeCat.FilterExpression = flt
        nodeCat.LegendText = "Boundary Vertex"
        newPS.AddCategory(nodeCat)

        newSymb = New PointSymbolizer(Color.FromArgb(200, 192, 192, 192), PointShape.Ellipse, 7)
        nodeCat = New PointCategory(newSymb)
        flt = onBoundaryFieldName & " = FALSE"
        nodeCat.FilterExpression = flt
        nodeCat.LegendText = "Interior Vertex"
        newPS.AddCategory(nodeCat)

        newPS.RemoveCategory(newPS.Categories.Item(0))
        Return newPS
    End Function
    ''' <summary>
    ''' Junctions are fully opaque, boundary vertices semi-transparent, and interior vertices
    ''' invisible.
    ''' </summary>
    Public Function NodeSymbology_boundary() As PointScheme
        If Not mapTIN.nodeFS.DataTable.Columns.Contains(onBoundaryFieldName) Then Return Nothing
        Dim newPS As New PointScheme
        Dim newSymb As New PointSymbolizer(Color.FromArgb(255, 255, 255, 0), PointShape.Ellipse, 9)
        newSymb.SetOutline(Color.Black, 2)
        Dim nodeCat As New PointCategory(newSymb)
        Dim flt As String = onBoundaryFieldName & " = TRUE AND " & isJunctionFieldName & " = TRUE"
        nodeCat.FilterExpression = flt
        nodeCat.LegendText = "Boundary Junction"
        newPS.AddCategory(nodeCat)

        newSymb = New PointSymbolizer(Color.FromArgb(150, 255, 128, 0), PointShape.Ellipse, 6)
        newSymb.SetOutline(Color.FromArgb(200, 55, 55, 55), 1)
        nodeCat = New PointCategory(newSymb)
        flt = onBoundaryFieldName & " = TRUE AND " & isJunctionFieldName & " = FALSE"
        nodeCat.FilterExpression = flt
        nodeCat.LegendText = "Boundary Vertex"
        newPS.AddCategory(nodeCat)

        newSymb = New PointSymbolizer(Color.FromArgb(0, 128, 128, 128), PointShape.Ellipse, 5)
        nodeCat = New PointCategory(newSymb)
        flt = onBoundaryFieldName & " = FALSE"
        nodeCat.FilterExpression = flt
        nodeCat.LegendText = "Interior Vertex"
        newPS.AddCategory(nodeCat)

        newPS.RemoveCategory(newPS.Categories.Item(0))
        Return newPS

    End Function
    ''' <summary>
    ''' Only junctions are visible; the other two categories have alpha 0.
    ''' </summary>
    Public Function NodeSymbology_junction() As PointScheme
        If Not mapTIN.nodeFS.DataTable.Columns.Contains(onBoundaryFieldName) Then Return Nothing

        Dim newPS As New PointScheme
        Dim newSymb As New PointSymbolizer(Color.FromArgb(255, 255, 255, 0), PointShape.Ellipse, 9)
        newSymb.SetOutline(Color.Black, 2)
        Dim nodeCat As New PointCategory(newSymb)
        Dim flt As String = onBoundaryFieldName & " = TRUE AND " & isJunctionFieldName & " = TRUE"
        nodeCat.FilterExpression = flt
        nodeCat.LegendText = "Boundary Junction"
        newPS.AddCategory(nodeCat)

        newSymb = New PointSymbolizer(Color.FromArgb(0, 255, 128, 0), PointShape.Ellipse, 1)
        nodeCat = New PointCategory(newSymb)
        flt = onBoundaryFieldName & " = TRUE AND " & isJunctionFieldName & " = FALSE"
        nodeCat.FilterExpression = flt
        nodeCat.LegendText = "Boundary Vertex"
        newPS.AddCategory(nodeCat)

        newSymb = New PointSymbolizer(Color.FromArgb(0, 128, 128, 128), PointShape.Ellipse, 1)
        nodeCat = New PointCategory(newSymb)
        flt = onBoundaryFieldName & " = FALSE"
        nodeCat.FilterExpression = flt
        nodeCat.LegendText = "Interior Vertex"
        newPS.AddCategory(nodeCat)

        newPS.RemoveCategory(newPS.Categories.Item(0))
        Return newPS
    End Function
#End Region

#Region "Area FeatureSets"
    ''' <summary>
    ''' Twelve breaks placed symmetrically at plus and minus ln(r to the k) for k from 1 to 6, so
    ''' there is no break at 0. For r = 2 the upper half is 0.693, 1.386, 2.079, 2.773, 3.466,
    ''' 4.159, and the lower half mirrors it.
    ''' </summary>
    Public Function breakValues(legendRatio As Double) As Double()
        Dim output(11) As Double
        For k = 0 To 5
            output(6 + k) = Math.Log(legendRatio ^ (k + 1))
            output(5 - k) = -output(6 + k)
        Next
        Return output
    End Function

    ''' <summary>
    ''' The index is the number of breaks from the second onward that lie below the value, capped at
    ''' 10 for twelve breaks. For r = 2, a value of 0.5 passes breaks 1 to 5 and stops at 0.693,
    ''' giving class 5, the middle colour.
    ''' </summary>
    Public Function logRatioColor(logRatio As Double, breakVals As Double(), catColors As List(Of Color)) As Color
        Dim o = 0
        While o < breakVals.Count - 2 AndAlso breakVals(o + 1) < logRatio
            o += 1
        End While
        Return catColors.Item(o)
    End Function
    Public Function logRatioColors() As List(Of Color)
        Return greenPurple11()
    End Function
    ''' <summary>
    ''' Builds an 11-class polygon scheme on the log ratio column, with outline colour values
    ''' clamped to 0 to 255. It returns Nothing without a data set or without that column.
    ''' </summary>
    Public Function areaSymbology(areaFS As FeatureSet, Optional outlineR As Integer = 255, Optional outlineG As Integer = 249, Optional outlineB As Integer = 235, Optional outlineWidth As Double = 1, Optional legendRatio As Double = 0) As PolygonScheme
        If areaFS Is Nothing Then Return Nothing
        If areaFS.DataTable.Columns.IndexOf(logRatioField) < 0 Then Return Nothing
        If outlineR < 0 Then outlineR = 0
        If outlineR > 255 Then outlineR = 255
        If outlineG < 0 Then outlineG = 0
        If outlineG > 255 Then outlineG = 255
        If outlineB < 0 Then outlineB = 0
        If outlineB > 255 Then outlineB = 255
        If outlineWidth <= 0 Then outlineWidth = 1

        Dim catColorList As List(Of Color) = logRatioColors()
        Dim newPS As IPolygonScheme = New PolygonScheme
        Dim srcPop As Double() = TalneTro.Data.Table.getDblColVals(areaFS.DataTable, logRatioField)
        ' A legendRatio of 0 is worked out from the data: the outermost break falls on the largest
        ' log ratio, so the classes span the values there are.
        If legendRatio = 0 Then legendRatio = Math.Exp(srcPop.Max(Function(v) Math.Abs(v)) / 6)
        Dim breakVals As Double() = breakValues(legendRatio)
        Dim minBreak As Double = breakVals(0)
        Dim maxBreak As Double = breakVals.Last
        Dim mid As Integer = 5

        ' Equal outer breaks happen when legendRatio is 1, for example when every value is 0. The
        ' scheme then has one grey category.
        If maxBreak = minBreak Then
            Dim catResult As New PolygonCategory(Color.LightGray, Color.FromArgb(outlineR, outlineG, outlineB), outlineWidth)
            catResult.LegendText = "no error"
            newPS.AddCategory(catResult)
            newPS.RemoveCategory(newPS.Categories(0))
            Return newPS
        End If
        Dim breakInterval As Double = (maxBreak - minBreak) / 11
        ' Chooses the decimal places for the legend. For breaks from -1.2 to 1.2 the interval is
        ' 0.218, 2 to that power minus 1 is 0.163, its log10 is -0.787, Int gives -1, and the
        ' format is "F2".
        Dim siCount As Double = Math.Log10(2 ^ breakInterval - 1)
        Dim decimals As Integer = CInt(1 - Int(siCount))
        Dim fmtString As String = "F" & Str(decimals).Trim

        For c = 0 To 10
            Dim catMin As Double = breakVals(c)
            Dim catMax As Double = breakVals(c + 1)
            Dim catColor As Color = catColorList.Item(c)
            Dim catResult As New PolygonCategory(catColor, Color.FromArgb(outlineR, outlineG, outlineB), outlineWidth)
            Dim filterExpression As String
            ' The two end classes are open, so values beyond the outer breaks still get a colour.
            If c = 0 Then
                filterExpression = "(" & logRatioField & " < " & Str(catMax) & ")"
            ElseIf c = 10 Then
                filterExpression = "(" & logRatioField & " >= " & Str(catMin) & ")"
            Else
                filterExpression = "(" & logRatioField & " >= " & Str(catMin) & ") And (" & logRatioField & " < " & Str(catMax) & ")"
            End If
            catResult.FilterExpression = filterExpression
            ' The legend shows the larger absolute break as a multiplier. For r = 2, class 7 spans
            ' 1.386 to 2.079 and reads "< 8.00x too large", and class 5 reads "within 2.00x
            ' correct size".
            Dim ratio As Double = Math.Max(Math.Abs(catMin), Math.Abs(catMax))
            Dim ratioText As String = Math.Exp(ratio).ToString(fmtString) & "x"
            If c > mid Then
                ratioText = "< " & ratioText & " too large"
            End If
            If c < mid Then
                ratioText = "< " & ratioText & " too small"
            End If
            If c = mid Then
                ratioText = "within " & ratioText & " correct size"
            End If
            catResult.LegendText = ratioText
            ' Classes of zero width are left out.
            If Not (catMin = catMax) Then newPS.AddCategory(catResult)

        Next
        newPS.RemoveCategory(newPS.Categories(0))
        Return newPS


    End Function
    ''' <summary>
    ''' Eleven colours from dark green through pale tones to dark purple. Index 5 is the colour for
    ''' the middle class.
    ''' </summary>
    Private Function greenPurple11() As List(Of Color)
        Return New List(Of Color)({Color.FromArgb(35, 93, 47),
                                    Color.FromArgb(80, 133, 68),
                                    Color.FromArgb(131, 184, 107),
                                    Color.FromArgb(176, 219, 165),
                                    Color.FromArgb(227, 240, 211),
                                    Color.FromArgb(245, 236, 208),
                                    Color.FromArgb(231, 215, 232),
                                    Color.FromArgb(194, 175, 207),
                                    Color.FromArgb(165, 139, 183),
                                    Color.FromArgb(134, 78, 157),
                                    Color.FromArgb(110, 60, 115)})
    End Function
#End Region

    ''' <summary>
    ''' Node roles returned by nodeType. Bound roles come from the boundary columns and unbound
    ''' roles from neighbour counts.
    ''' </summary>
    Public Enum eNodeType
        invalid = -1
        boundJunction = 0
        boundVertex = 1
        unboundJunction = 2
        unboundVertex = 3
        exteriorBoundary = 4
        other = 5
    End Enum
    ''' <summary>
    ''' Tests in order: the ID must be valid, then exterior boundary comes first, so an exterior
    ''' node is never reported as a bound type. A boundary node is a junction or vertex according to
    ''' its stored flag. An unbound node is a junction when more than two of its neighbours are
    ''' unbound.
    ''' </summary>
    Public ReadOnly Property nodeType(nodeID As Integer) As eNodeType
        Get
            If nodeID < 0 Then Return eNodeType.invalid
            If mapTIN Is Nothing Then Return eNodeType.invalid
            If mapTIN.numNodes = 0 Then Return eNodeType.invalid
            If nodeID >= mapTIN.numNodes Then Return eNodeType.invalid
            If nodeOnExteriorBoundary(nodeID) Then Return eNodeType.exteriorBoundary
            Dim isBndry As Boolean = nodeOnPolyBoundary(nodeID)
            Dim nbrList As IEnumerable(Of Integer) = mapTIN.surroundingNodes(nodeID)
            Dim bndryNbrs As Integer = 0
            Dim auNbrs As Integer = 0
            For Each n In nbrList
                If Me.nodeOnPolyBoundary(n) Then
                    bndryNbrs += 1
                Else
                    auNbrs += 1
                End If
            Next

            If isBndry Then
                If nodeIsJunction(nodeID) Then
                    Return eNodeType.boundJunction

                Else
                    Return eNodeType.boundVertex

                End If
            Else
                If auNbrs > 2 Then
                    Return eNodeType.unboundJunction
                Else
                    Return eNodeType.unboundVertex
                End If
            End If

        End Get
    End Property

    ''' <summary>
    ''' True when both ends are boundary nodes, including an edge that joins two boundary nodes
    ''' across a region.
    ''' </summary>
    Public Function edgeIsBound(edgeID As Integer) As Boolean
        If nodeOnPolyBoundary(cartogramTIN.FromNode(edgeID)) And nodeOnPolyBoundary(cartogramTIN.ToNode(edgeID)) Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Boundary neighbours in the order mapTIN.surroundingNodes gives them.
    ''' </summary>
    Public Function boundNeighbors(nodeID As Integer) As List(Of Integer)
        Dim bndNeighbors As New List(Of Integer)
        Dim neighbors As List(Of Integer) = mapTIN.surroundingNodes(nodeID)
        For Each n In neighbors
            If Me.nodeOnPolyBoundary(n) Then
                bndNeighbors.Add(n)
            End If
        Next

        Return bndNeighbors

    End Function
    ''' <summary>
    ''' Returns the next entry after boundNodeID1 in that list, wrapping round. For the list [4, 9,
    ''' 12] and boundNodeID1 = 12 it returns 4. It returns -1 when boundNodeID1 is not a boundary
    ''' neighbour.
    ''' </summary>
    Public Function boundForward(boundNodeID1 As Integer, boundNodeID2 As Integer) As Integer
        'returns the bound neighbor of boundNodeID2 that follows boundNodeID1 in its list
        Dim bndList As List(Of Integer) = boundNeighbors(boundNodeID2)
        If Not bndList.Contains(boundNodeID1) Then Return -1
        Return bndList.Item((bndList.IndexOf(boundNodeID1) + 1) Mod bndList.Count)

    End Function
    ''' <summary>
    ''' Returns the first boundary neighbour of boundB other than boundA, or -1. For a node in the
    ''' middle of a boundary line this steps one node further along the line.
    ''' </summary>
    Public Function nextBoundNeighbor(boundA As Integer, boundB As Integer) As Integer
        Dim bndLst As List(Of Integer) = boundNeighbors(boundB)
        If bndLst.Contains(boundA) Then bndLst.Remove(boundA)
        If bndLst.Count > 0 Then
            Return bndLst(0)
        Else
            Return -1
        End If
    End Function

    Public Function boundEdgeNodes(seedNodeID As Integer) As List(Of Integer)
        'returns the nodes along the boundary edge through seedNodeID, from one end to the other.
        'if seedNode is not a bound vertex, returns an empty list.
        Dim nList As New List(Of Integer)
        If Me.nodeType(seedNodeID) <> eNodeType.boundVertex Then Return New List(Of Integer)

        Dim n1 As Integer = seedNodeID
        Dim nbrs As List(Of Integer) = boundNeighbors(seedNodeID)

        If nbrs.Count > 0 Then
            Dim n2 As Integer = nbrs.Item(0)
            Dim n3 As Integer = -1
            ' walk in 1 direction
            Do Until Me.nodeType(n2) <> eNodeType.boundVertex OrElse n2 = -1 OrElse n2 = seedNodeID OrElse n3 = nbrs.Item(0)
                n3 = nextBoundNeighbor(n1, n2)
                n1 = n2
                n2 = n3
            Loop

            'add the end node and its neighbor, then go the other way
            If n2 = -1 Then Return nList
            ' The walk back starts from the end node, with the node before it listed second, and
            ' each step is appended until the far end.
            nList.Add(n2)
            nList.Add(n1)
            n2 = nList.Item(1)
            n1 = nList.Item(0)
            Do Until Me.nodeType(n2) <> eNodeType.boundVertex OrElse n2 = -1 OrElse n2 = nList.Item(0)
                n3 = nextBoundNeighbor(n1, n2)
                n1 = n2
                n2 = n3
                nList.Add(n2)
            Loop
        End If
        Return nList
    End Function
    ''' <summary>
    ''' Returns one list per boundary neighbour, each running from the seed to the first junction. A
    ''' dead end adds -1 as the final entry, and a spoke that loops back ends with the seed.
    ''' </summary>
    Public Function boundSpokes(seedNodeID As Integer) As List(Of List(Of Integer))
        'walks from the seed node along each of its bound neighbors until a junction
        Dim output As New List(Of List(Of Integer))
        Dim sT As eNodeType = nodeType(seedNodeID)
        If sT = eNodeType.boundJunction Or sT = eNodeType.boundVertex Then
            For Each mnbr In boundNeighbors(seedNodeID)
                Dim nextSpoke As New List(Of Integer)
                nextSpoke.Add(seedNodeID)
                nextSpoke.Add(mnbr)
                Dim nodeTo As Integer = mnbr
                Dim nodeFrom As Integer = seedNodeID
                While nodeType(nodeTo) <> eNodeType.boundJunction And nodeTo > -1 And nodeTo <> seedNodeID
                    Dim nodeNext As Integer = nextBoundNeighbor(nodeFrom, nodeTo)
                    nodeFrom = nodeTo
                    nodeTo = nodeNext
                    nextSpoke.Add(nodeTo)
                End While
                output.Add(nextSpoke)
            Next

        End If

        Return output
    End Function

    Public ReadOnly Property boundToPolys(nodeID As Integer) As List(Of Integer)
        Get
            Dim output As New List(Of Integer)
            ' Reads poly1 and poly2 from the cartogram node table, and returns an empty list when
            ' the columns are missing.
            If cartogramTIN.nodeFS.DataTable.Columns.IndexOf(poly1FieldName) < 0 Then Return output
            Dim poly1 As Integer = CInt(cartogramTIN.nodeFS.DataTable.Rows(nodeID).Item(poly1FieldName))
            Dim poly2 As Integer = CInt(cartogramTIN.nodeFS.DataTable.Rows(nodeID).Item(poly2FieldName))
            ' -1 means no polygon.
            If poly1 >= 0 Then output.Add(poly1)
            If poly2 >= 0 Then output.Add(poly2)

            Return output

        End Get
    End Property
    ''' <summary>
    ''' Returns Nothing for an ID out of range or a node on the hull. It first tries the centroid of
    ''' the kernel of the ring of boundary neighbours, the region from which the whole ring can be
    ''' seen. Next it tries the centroid of the full neighbour ring. If neither works it returns the
    ''' node's current position.
    ''' </summary>
    Public Function boundKernelCenter(nodeID As Integer, Optional onCartogram As Boolean = True) As geoPoint

        Dim activeTIN As cTriangularNetwork
        If onCartogram Then
            activeTIN = cartogramTIN
        Else
            activeTIN = mapTIN
        End If
        If nodeID < 0 Then Return Nothing
        If nodeID >= activeTIN.numNodes Then Return Nothing
        If activeTIN.nodeOnHull(nodeID) Then Return Nothing
        Dim nbrs As List(Of Integer) = activeTIN.surroundingNodes(nodeID)
        ' The ring is turned clockwise, as polygonKernel takes it and the area checks below expect.
        If BKGeom.polygonArea(activeTIN.nodeGeos(nbrs)) < 0 Then nbrs.Reverse()
        Dim bndNodes As New List(Of Integer)
        For Each n In nbrs
            If Me.nodeOnPolyBoundary(n) Then bndNodes.Add(n)
        Next

        'first try the centroid of the kernel of the bound neighbors
        Dim bndGeos As List(Of geoPoint) = activeTIN.nodeGeos(bndNodes)

        ' A ring of no area is skipped, and a centroid outside the ring is rejected.
        If BKGeom.polygonArea(bndGeos) > 0 Then
            Dim kernel As List(Of geoPoint) = BKGeom.polygonKernel(bndGeos)
            If kernel.Count > 0 Then
                Dim centroid As geoPoint = BKGeom.polygonCentroid(kernel)
                If BKGeom.pointInPolygon(centroid, bndGeos) Then
                    If Double.IsNaN(centroid.X) Then Return activeTIN.nodeGeo(nodeID)
                    Return centroid
                End If
            End If
        End If

        'then try the centroid of all the neighbors
        Dim clNbrs As List(Of geoPoint) = activeTIN.nodeGeos(nbrs)
        If BKGeom.polygonArea(clNbrs) > 0 Then
            Dim centroid As geoPoint = BKGeom.polygonCentroid(clNbrs)
            If BKGeom.pointInPolygon(centroid, clNbrs) Then
                If Double.IsNaN(centroid.X) Then Return activeTIN.nodeGeo(nodeID)
                Return centroid
            End If
        End If

        'if none of the above work then return the original location of the node
        Return activeTIN.nodeGeo(nodeID)

    End Function
    ''' <summary>
    ''' True when the node touches the outside (-1) or any excluded triangle.
    ''' </summary>
    Private Function nodeOnExteriorBoundary(nodeID As Integer) As Boolean
        Dim output As Boolean = False
        Dim polyIDList As List(Of Integer) = mapTIN.nodePolyIDs(nodeID)

        For Each p In polyIDList
            If p = -1 Then
                output = True
                Exit For
            End If
            If triangleExcluded(p) Then
                output = True
                Exit For
            End If
        Next

        Return output


    End Function
    ''' <summary>
    ''' For each of the triangle's other two edges, the triangle on the far side, or -1 where there
    ''' is none.
    ''' </summary>
    Private Function oppositeTriangles(triID As Integer, fromEdgeID As Integer) As List(Of Integer)
        Dim output As New List(Of Integer)
        If triID = -1 Then Return output
        Dim edgeList As List(Of Integer) = mapTIN.polyEdgeIDs(triID)
        For Each E In edgeList
            If E <> fromEdgeID Then
                Dim ot As Integer = mapTIN.RPoly(E)
                If ot = triID Then ot = mapTIN.LPoly(E)
                output.Add(ot)
            End If
        Next
        Return output

    End Function
    ''' <summary>
    ''' For a node reached along EdgeID in lattice direction Dir, returns its other included edges
    ''' with their own lattice directions. The node's edge list is taken to run one 60-degree step
    ''' per entry, in the same turning order as eHexDirection, starting after the run of excluded
    ''' triangles.
    ''' </summary>
    Public Sub getNextEdges(EdgeID As Integer, EndNodeID As Integer, Dir As eHexDirection,
                            ByRef nextEdgeIDList As List(Of Integer),
                            ByRef nextEndNodeIDList As List(Of Integer),
                            ByRef nextDirList As List(Of eHexDirection))
        nextEdgeIDList = New List(Of Integer)
        nextEndNodeIDList = New List(Of Integer)
        nextDirList = New List(Of eHexDirection)


        Dim nodeID As Integer = EndNodeID
        Dim edgeList As List(Of Integer) = mapTIN.nodeEdgeIDs(nodeID)
        Dim edgeIndex As Integer = edgeList.IndexOf(EdgeID)
        Dim startIndex As Integer = 0
        Dim thisEdgeID As Integer
        Dim Ri As Integer
        Dim LeftTriExcluded(edgeList.Count - 1) As Boolean
        Dim RighTriExcluded(edgeList.Count - 1) As Boolean


        For Ri = 0 To edgeList.Count - 1
            thisEdgeID = edgeList(Ri)
            Dim lT As Integer
            Dim rT As Integer
            ' Left and right are swapped for edges that start at this node, so both sides are
            ' measured looking outward from it.
            If mapTIN.FromNode(edgeList(Ri)) = nodeID Then
                lT = mapTIN.RPoly(thisEdgeID)
                rT = mapTIN.LPoly(thisEdgeID)
            Else
                lT = mapTIN.LPoly(thisEdgeID)
                rT = mapTIN.RPoly(thisEdgeID)
            End If
            LeftTriExcluded(Ri) = triangleExcluded(lT)
            RighTriExcluded(Ri) = triangleExcluded(rT)
        Next

        'start at the last edge before a change from excluded to included triangle
        For Ri = 0 To edgeList.Count - 1
            Dim eNext As Integer = Ri + 1
            If eNext = edgeList.Count Then eNext = 0
            If LeftTriExcluded(Ri) And Not LeftTriExcluded(eNext) Then
                startIndex = Ri
            End If
        Next

        'find the direction of the start edge from the direction of the incoming edge
        Ri = startIndex
        Dim cc1 As Integer = edgeIndex
        If cc1 < startIndex Then cc1 += edgeList.Count
        Dim toCountNodes As Integer = cc1 - startIndex
        ' Dir minus 3 points back along the incoming edge, and the count of steps from the start
        ' edge is subtracted from it. For Dir right (0), incoming index 2 and start 0: 0 - 3 - 2 =
        ' -5, which wraps to 1 (upRight). Index 1 then gets upLeft, and index 2 gets left, back
        ' along the incoming edge.
        Dim currentDir As eHexDirection = CType(Dir - 3 - toCountNodes, eHexDirection)
        currentDir = CType(currentDir Mod 6, eHexDirection)
        ' VB's Mod keeps the sign of a negative number, so 6 is added to bring the result into 0
        ' to 5.
        If currentDir < 0 Then currentDir = CType(currentDir + 6, eHexDirection)

        'then cycle the direction for each edge in order
        Dim Ei As Integer
        Do
            Dim turn As Boolean = True
            Ei = edgeList(Ri)
            ' Excluded edges and the incoming edge still advance the direction but are not
            ' returned.
            If edgeExcluded(Ei) Then turn = False
            If Ei = EdgeID Then turn = False
            If turn Then
                nextEdgeIDList.Add(Ei)
                nextEndNodeIDList.Add(mapTIN.otherNode(nodeID, Ei))
                nextDirList.Add(currentDir)
            End If
            Ri += 1
            If Ri = edgeList.Count Then Ri = 0
            currentDir += 1
            If currentDir = 6 Then currentDir = eHexDirection.right
        Loop Until Ri = startIndex
    End Sub
    ''' <summary>
    ''' Columns count in half steps, so left and right move two columns and the diagonals move one
    ''' column and one row. For any other value the outputs are left as they were.
    ''' </summary>
    Public Sub getNextNodeRowCol(fromRow As Integer, fromCol As Integer, direction As eHexDirection, ByRef toRow As Integer, ByRef toCol As Integer)
        Select Case direction
            Case eHexDirection.left
                toRow = fromRow
                toCol = fromCol - 2
            Case eHexDirection.right
                toRow = fromRow
                toCol = fromCol + 2
            Case eHexDirection.downleft
                toRow = fromRow - 1
                toCol = fromCol - 1
            Case eHexDirection.downright
                toRow = fromRow - 1
                toCol = fromCol + 1
            Case eHexDirection.upLeft
                toRow = fromRow + 1
                toCol = fromCol - 1
            Case eHexDirection.upRight
                toRow = fromRow + 1
                toCol = fromCol + 1
        End Select

    End Sub
    ''' <summary>
    ''' x is col times spacing / 2 and y is row times spacing times root 3 / 2. Spacing 10, row 1
    ''' and column 1 give (5, 8.66), a step of length 10.
    ''' </summary>
    Public Function RowColCoordinate(row As Integer, col As Integer, Origin As Coordinate, spacing As Double) As Coordinate
        Dim c1 As New Coordinate()
        Dim root3 As Double = 1.732050808
        c1.X = Origin.X + (col * spacing / 2)
        c1.Y = Origin.Y + (row * spacing * root3 / 2)
        Return c1
    End Function
    ''' <summary>
    ''' One lattice step of the given length. The distance-1 branch gives the same values as the
    ''' general formula.
    ''' </summary>
    Public Function nextNodeCoordinate(fromNodeCoord As Coordinate, direction As eHexDirection, distance As Double) As Coordinate
        Dim nextC As New Coordinate()
        If distance = 1 Then
            Select Case direction
                Case eHexDirection.right
                    nextC.X = fromNodeCoord.X + 1
                    nextC.Y = fromNodeCoord.Y
                Case eHexDirection.upRight
                    nextC.X = fromNodeCoord.X + 0.5
                    nextC.Y = fromNodeCoord.Y + sqrt3over2
                Case eHexDirection.upLeft
                    nextC.X = fromNodeCoord.X - 0.5
                    nextC.Y = fromNodeCoord.Y + sqrt3over2
                Case eHexDirection.left
                    nextC.X = fromNodeCoord.X - 1
                    nextC.Y = fromNodeCoord.Y
                Case eHexDirection.downleft
                    nextC.X = fromNodeCoord.X - 0.5
                    nextC.Y = fromNodeCoord.Y - sqrt3over2
                Case eHexDirection.downright
                    nextC.X = fromNodeCoord.X + 0.5
                    nextC.Y = fromNodeCoord.Y - sqrt3over2
            End Select
            Return nextC
        End If

        Select Case direction
            Case eHexDirection.right
                nextC.X = fromNodeCoord.X + distance
                nextC.Y = fromNodeCoord.Y
            Case eHexDirection.upRight
                nextC.X = fromNodeCoord.X + (0.5 * distance)
                nextC.Y = fromNodeCoord.Y + (sqrt3over2 * distance)
            Case eHexDirection.upLeft
                nextC.X = fromNodeCoord.X - (0.5 * distance)
                nextC.Y = fromNodeCoord.Y + (sqrt3over2 * distance)
            Case eHexDirection.left
                nextC.X = fromNodeCoord.X - distance
                nextC.Y = fromNodeCoord.Y
            Case eHexDirection.downleft
                nextC.X = fromNodeCoord.X - (0.5 * distance)
                nextC.Y = fromNodeCoord.Y - (sqrt3over2 * distance)
            Case eHexDirection.downright
                nextC.X = fromNodeCoord.X + (0.5 * distance)
                nextC.Y = fromNodeCoord.Y - (sqrt3over2 * distance)
        End Select
        Return nextC
    End Function

End Class
