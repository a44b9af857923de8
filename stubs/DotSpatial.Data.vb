' Stands in for DotSpatial.Data, which no registry serves: feature sets, features, extents and
' the vertex cache, with only the members the project calls. Shapefiles (.shp, .shx, .dbf, .prj)
' are read and written through NetTopologySuite.IO.Esri.Shapefile, and geometry measures hand on
' to NetTopologySuite. Row i of a set's DataTable always belongs to feature i.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports DotSpatial.Projections
Imports DotSpatial.Topology
Imports NetTopologySuite.IO.Esri
Imports NetTopologySuite.IO.Esri.Dbf.Fields
Imports NetTopologySuite.IO.Esri.Shapefiles.Writers

Namespace DotSpatial.Data

    Public Structure Vertex
        Public X As Double
        Public Y As Double

        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure

    ''' <summary>
    ''' One part (a ring or a line) of a shape in a vertex array.
    ''' </summary>
    Public Class PartRange
        Implements IEnumerable(Of Vertex)

        Private ReadOnly pVertex As Double()
        Private ReadOnly pOffset As Integer

        Friend Sub New(vertex As Double(), offset As Integer, startIndex As Integer, numVertices As Integer)
            pVertex = vertex
            pOffset = offset
            Me.StartIndex = startIndex
            Me.NumVertices = numVertices
        End Sub

        ''' <summary>
        ''' Index of the part's first vertex among its feature's coordinates.
        ''' </summary>
        Public ReadOnly Property StartIndex As Integer
        Public ReadOnly Property NumVertices As Integer

        Public ReadOnly Property EndIndex As Integer
            Get
                Return StartIndex + NumVertices - 1
            End Get
        End Property

        Public Iterator Function GetEnumerator() As IEnumerator(Of Vertex) Implements IEnumerable(Of Vertex).GetEnumerator
            For i = pOffset To pOffset + NumVertices - 1
                Yield New Vertex(pVertex(2 * i), pVertex(2 * i + 1))
            Next
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class ShapeRange
        Public ReadOnly Property Parts As New List(Of PartRange)

        Friend Sub New(feat As Feature, vertex As Double(), offset As Integer)
            Dim start = 0
            For Each n In feat.ringLengths().SelectMany(Function(p) p)
                Parts.Add(New PartRange(vertex, offset + start, start, n))
                start += n
            Next
        End Sub

        Public ReadOnly Property NumParts As Integer
            Get
                Return Parts.Count
            End Get
        End Property

        Public ReadOnly Property NumPoints As Integer
            Get
                Return Parts.Sum(Function(p) p.NumVertices)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A copy of a feature's geometry, from which new features are made.
    ''' </summary>
    Public Class Shape
        Friend ReadOnly Feature As Feature

        Friend Sub New(feat As Feature)
            Feature = feat
        End Sub

        ''' <summary>
        ''' The rectangle of the extent as a polygon.
        ''' </summary>
        Public Sub New(ext As Extent)
            Me.New(New Feature(FeatureType.Polygon, {New Coordinate(ext.MinX, ext.MinY), New Coordinate(ext.MinX, ext.MaxY),
                                                     New Coordinate(ext.MaxX, ext.MaxY), New Coordinate(ext.MaxX, ext.MinY),
                                                     New Coordinate(ext.MinX, ext.MinY)}))
        End Sub

        Public Sub New(geometry As IBasicGeometry)
            Me.New(DirectCast(New Feature(geometry).Copy(), Feature))
        End Sub
    End Class

    Public Class Extent
        Public Property MinX As Double
        Public Property MinY As Double
        Public Property MaxX As Double
        Public Property MaxY As Double

        Public Sub New()
        End Sub

        Public Sub New(minX As Double, minY As Double, maxX As Double, maxY As Double)
            SetValues(minX, minY, maxX, maxY)
        End Sub

        Public Sub SetValues(minX As Double, minY As Double, maxX As Double, maxY As Double)
            Me.MinX = minX
            Me.MinY = minY
            Me.MaxX = maxX
            Me.MaxY = maxY
        End Sub

        Public ReadOnly Property Width As Double
            Get
                Return MaxX - MinX
            End Get
        End Property

        Public ReadOnly Property Height As Double
            Get
                Return MaxY - MinY
            End Get
        End Property

        Public ReadOnly Property Center As Coordinate
            Get
                Return New Coordinate((MinX + MaxX) / 2, (MinY + MaxY) / 2)
            End Get
        End Property

        Public Function Contains(c As Coordinate) As Boolean
            Return c.X >= MinX AndAlso c.X <= MaxX AndAlso c.Y >= MinY AndAlso c.Y <= MaxY
        End Function

        Public Function Intersects(other As Extent) As Boolean
            Return other.MinX <= MaxX AndAlso other.MaxX >= MinX AndAlso other.MinY <= MaxY AndAlso other.MaxY >= MinY
        End Function

        ''' <summary>
        ''' Grows the extent by distance on every side.
        ''' </summary>
        Public Sub ExpandBy(distance As Double)
            SetValues(MinX - distance, MinY - distance, MaxX + distance, MaxY + distance)
        End Sub

        Public Sub ExpandToInclude(x As Double, y As Double)
            SetValues(Math.Min(MinX, x), Math.Min(MinY, y), Math.Max(MaxX, x), Math.Max(MaxY, y))
        End Sub
    End Class

    ''' <summary>
    ''' The arguments of Map.ViewExtentsChanged; its handlers read nothing from them.
    ''' </summary>
    Public Class ExtentArgs
        Inherits EventArgs
    End Class

    Public Module EnvelopeExt
        <Extension>
        Public Function ToExtent(env As IEnvelope) As Extent
            Return New Extent(env.MinX, env.MinY, env.MaxX, env.MaxY)
        End Function
    End Module

    Public Interface IProgressHandler
    End Interface

    Public Interface IFeature
        Property Coordinates As IList(Of Coordinate)
        ReadOnly Property Fid As Integer
        ReadOnly Property FeatureType As FeatureType
        ReadOnly Property NumGeometries As Integer
        ReadOnly Property NumPoints As Integer
        ReadOnly Property DataRow As DataRow
        ReadOnly Property ShapeIndex As ShapeRange
        Function GetBasicGeometryN(index As Integer) As IBasicGeometry
        Sub UpdateEnvelope()
        Function Area() As Double
        Function Distance(other As IFeature) As Double
        Function Contains(other As IFeature) As Boolean
        Function Copy() As IFeature
        Function ToShape() As Shape
    End Interface

    ''' <summary>
    ''' A point, line or polygon feature. Its coordinates are one live list, all parts end to end;
    ''' the lengths of its parts (and of each polygon's rings) say where each part starts.
    ''' </summary>
    Public Class Feature
        Implements IFeature

        Private pCoords As List(Of Coordinate)
        ''' <summary>
        ''' Per part, the vertex counts of its rings: shell then holes for a polygon, one count for
        ''' a line or a point.
        ''' </summary>
        Private pParts As List(Of Integer())
        Private ReadOnly pType As FeatureType
        ''' <summary>
        ''' Attributes kept by CopyAttributes while the feature is in no set.
        ''' </summary>
        Private pOwnRow As DataRow
        Friend pParent As FeatureSet
        Friend pFid As Integer = -1

        Public Sub New(c As Coordinate)
            Me.New(FeatureType.Point, {c})
        End Sub

        Public Sub New(featureType As FeatureType, coords As IEnumerable(Of Coordinate))
            pType = featureType
            pCoords = coords.ToList()
            pParts = New List(Of Integer()) From {New Integer() {pCoords.Count}}
        End Sub

        Public Sub New(geometry As IBasicGeometry)
            pCoords = geometry.Coordinates.ToList()
            pParts = New List(Of Integer())
            Dim polys As IEnumerable(Of Polygon) = Nothing
            Select Case True
                Case TypeOf geometry Is Polygon
                    polys = {DirectCast(geometry, Polygon)}
                Case TypeOf geometry Is MultiPolygon
                    polys = DirectCast(geometry, MultiPolygon).Polygons
                Case TypeOf geometry Is MultiLineString
                    pType = FeatureType.Line
                    pParts.AddRange(DirectCast(geometry, MultiLineString).Lines.Select(Function(l) {l.Coordinates.Count}))
                Case TypeOf geometry Is LineString
                    pType = FeatureType.Line
                    pParts.Add({pCoords.Count})
                Case Else
                    pType = If(pCoords.Count = 1, FeatureType.Point, FeatureType.MultiPoint)
                    pParts.AddRange(pCoords.Select(Function(c) {1}))
            End Select
            If polys IsNot Nothing Then
                pType = FeatureType.Polygon
                pParts.AddRange(polys.Select(Function(p) New Integer() {p.Shell.Coordinates.Count}.Concat(p.Holes.Select(Function(h) h.Coordinates.Count)).ToArray()))
            End If
        End Sub

        Public Sub New(shape As Shape)
            Me.New(shape.Feature.pType, shape.Feature.pCoords.Select(Function(c) New Coordinate(c.X, c.Y)))
            pParts = shape.Feature.ringLengths()
        End Sub

        ''' <summary>
        ''' The part structure, or one part of all coordinates once edits have changed their count.
        ''' </summary>
        Friend Function ringLengths() As List(Of Integer())
            If pParts.Sum(Function(p) p.Sum()) = pCoords.Count Then Return pParts.Select(Function(p) p.ToArray()).ToList()
            Return New List(Of Integer()) From {New Integer() {pCoords.Count}}
        End Function

        ''' <summary>
        ''' The feature's own coordinate list: edits to it, or to its coordinates, change the feature.
        ''' Setting it takes a copy of the list (not of the coordinates).
        ''' </summary>
        Public Property Coordinates As IList(Of Coordinate) Implements IFeature.Coordinates
            Get
                Return pCoords
            End Get
            Set(value As IList(Of Coordinate))
                Dim parts = ringLengths()
                pCoords = value.ToList()
                pParts = parts
            End Set
        End Property

        ''' <summary>
        ''' The feature's index in its set, which is also its row in the set's DataTable.
        ''' </summary>
        Public ReadOnly Property Fid As Integer Implements IFeature.Fid
            Get
                Return pFid
            End Get
        End Property

        Public ReadOnly Property FeatureType As FeatureType Implements IFeature.FeatureType
            Get
                Return pType
            End Get
        End Property

        Public ReadOnly Property NumGeometries As Integer Implements IFeature.NumGeometries
            Get
                Return ringLengths().Count
            End Get
        End Property

        Public ReadOnly Property NumPoints As Integer Implements IFeature.NumPoints
            Get
                Return pCoords.Count
            End Get
        End Property

        Public ReadOnly Property DataRow As DataRow Implements IFeature.DataRow
            Get
                If pParent IsNot Nothing Then Return pParent.DataTable.Rows(pFid)
                Return pOwnRow
            End Get
        End Property

        Public ReadOnly Property ShapeIndex As ShapeRange Implements IFeature.ShapeIndex
            Get
                Return New ShapeRange(Me, FeatureSet.vertexArray({Me}), 0)
            End Get
        End Property

        Public ReadOnly Property Envelope As IEnvelope
            Get
                If pCoords.Count = 0 Then Return New Envelope(0, 0, 0, 0)
                Return New Envelope(pCoords.Min(Function(c) c.X), pCoords.Min(Function(c) c.Y), pCoords.Max(Function(c) c.X), pCoords.Max(Function(c) c.Y))
            End Get
        End Property

        ''' <summary>
        ''' The envelope is measured on each read, so there is nothing to refresh.
        ''' </summary>
        Public Sub UpdateEnvelope() Implements IFeature.UpdateEnvelope
        End Sub

        ''' <summary>
        ''' Part n as a geometry whose coordinates are the feature's own: a Polygon for a polygon
        ''' feature, a LineString for a line.
        ''' </summary>
        Public Function GetBasicGeometryN(index As Integer) As IBasicGeometry Implements IFeature.GetBasicGeometryN
            Dim parts = ringLengths()
            Dim start = parts.Take(index).Sum(Function(p) p.Sum())
            Dim rings As New List(Of List(Of Coordinate))
            For Each n In parts(index)
                rings.Add(pCoords.GetRange(start, n))
                start += n
            Next
            Select Case pType
                Case FeatureType.Polygon
                    Return New Polygon(New LinearRing(rings(0)), rings.Skip(1).Select(Function(r) DirectCast(New LinearRing(r), ILinearRing)).ToArray())
                Case FeatureType.Line
                    Return New LineString(rings(0))
                Case Else
                    Return New PointSet(rings(0))
            End Select
        End Function

        Public ReadOnly Property BasicGeometry As IBasicGeometry
            Get
                Dim n = NumGeometries
                If n = 1 Then Return GetBasicGeometryN(0)
                Select Case pType
                    Case FeatureType.Polygon
                        Return New MultiPolygon(Enumerable.Range(0, n).Select(Function(i) DirectCast(GetBasicGeometryN(i), Polygon)).ToArray())
                    Case FeatureType.Line
                        Return New MultiLineString(Enumerable.Range(0, n).Select(Function(i) DirectCast(GetBasicGeometryN(i), LineString)).ToList())
                    Case Else
                        Return New PointSet(pCoords)
                End Select
            End Get
        End Property

        Friend Function ToNts() As NetTopologySuite.Geometries.Geometry
            Return DirectCast(BasicGeometry, Geometry).ToNts()
        End Function

        Public Function Area() As Double Implements IFeature.Area
            Return ToNts().Area
        End Function

        Public Function Distance(other As IFeature) As Double Implements IFeature.Distance
            Return ToNts().Distance(DirectCast(other, Feature).ToNts())
        End Function

        Public Function Contains(other As IFeature) As Boolean Implements IFeature.Contains
            Return ToNts().Contains(DirectCast(other, Feature).ToNts())
        End Function

        ''' <summary>
        ''' A copy of the geometry with new coordinates, in no set and without attributes.
        ''' </summary>
        Public Function Copy() As IFeature Implements IFeature.Copy
            Return New Feature(New Shape(Me))
        End Function

        ''' <summary>
        ''' Keeps a copy of the source's attributes; the set this feature is then added to takes
        ''' them into its new row.
        ''' </summary>
        Public Sub CopyAttributes(source As IFeature)
            Dim row = source.DataRow
            If row Is Nothing Then Return
            pOwnRow = row.Table.Clone().NewRow()
            pOwnRow.ItemArray = row.ItemArray
        End Sub

        Public Function ToShape() As Shape Implements IFeature.ToShape
            Return New Shape(CType(Copy(), Feature))
        End Function

        ''' <summary>
        ''' Fills a new row of the set this feature joins with the attributes it kept.
        ''' </summary>
        Friend Sub fillRow(row As DataRow)
            If pOwnRow Is Nothing Then Return
            For Each col As DataColumn In pOwnRow.Table.Columns
                If row.Table.Columns.Contains(col.ColumnName) Then row(col.ColumnName) = pOwnRow(col)
            Next
            pOwnRow = Nothing
        End Sub
    End Class

    Public Interface IFeatureList
        Inherits IList(Of IFeature)
        Sub SuspendEvents()
        Sub ResumeEvents()
    End Interface

    ''' <summary>
    ''' The features of a set. Each addition, insertion or removal adds, inserts or removes the
    ''' matching row of the set's DataTable.
    ''' </summary>
    Friend Class FeatureList
        Inherits ObjectModel.Collection(Of IFeature)
        Implements IFeatureList

        Friend Owner As FeatureSet

        ''' <summary>
        ''' Nothing listens to feature events here, so there is nothing to hold back.
        ''' </summary>
        Public Sub SuspendEvents() Implements IFeatureList.SuspendEvents
        End Sub

        ''' <summary>
        ''' Callers resume events after editing coordinates in place (FS.editMoveCoordinate), so the
        ''' set's vertex array is rebuilt from the features on its next read, unless it is in index
        ''' mode, where the vertex array itself holds the edits.
        ''' </summary>
        Public Sub ResumeEvents() Implements IFeatureList.ResumeEvents
            If Not Owner.IndexMode Then Owner.InvalidateVertices()
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As IFeature)
            MyBase.InsertItem(index, item)
            Dim row = Owner.DataTable.NewRow()
            DirectCast(item, Feature).fillRow(row)
            Owner.DataTable.Rows.InsertAt(row, index)
            Owner.renumber(index)
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            DirectCast(Items(index), Feature).pParent = Nothing
            MyBase.RemoveItem(index)
            If index < Owner.DataTable.Rows.Count Then Owner.DataTable.Rows.RemoveAt(index)
            Owner.renumber(index)
        End Sub
    End Class

    Public Interface IFeatureSet
        Property DataTable As DataTable
        Property Features As IFeatureList
        ReadOnly Property FeatureType As FeatureType
        Property Projection As ProjectionInfo
        ReadOnly Property Extent As Extent
        Function GetFeature(index As Integer) As IFeature
        Function NumRows() As Integer
        Sub InvalidateVertices()
        Sub SaveAs(fileName As String, overwrite As Boolean)
    End Interface

    Public Class FeatureSet
        Implements IFeatureSet

        Private ReadOnly pType As FeatureType
        Private pTable As New DataTable()
        Private pFeatures As New FeatureList()
        Private pVertex As Double()
        Private pShapeIndices As List(Of ShapeRange)

        Public Sub New(featureType As FeatureType)
            pType = featureType
            pFeatures.Owner = Me
        End Sub

        Public ReadOnly Property FeatureType As FeatureType Implements IFeatureSet.FeatureType
            Get
                Return pType
            End Get
        End Property

        Public Property Name As String

        ''' <summary>
        ''' Nothing when the set has no projection.
        ''' </summary>
        Public Property Projection As ProjectionInfo Implements IFeatureSet.Projection

        ''' <summary>
        ''' Only kept: the vertex array is not written back to the features.
        ''' </summary>
        Public Property IndexMode As Boolean

        Public Property DataTable As DataTable Implements IFeatureSet.DataTable
            Get
                Return pTable
            End Get
            Set(value As DataTable)
                pTable = value
            End Set
        End Property

        ''' <summary>
        ''' Setting it adopts another set's list: its features then belong to this set.
        ''' </summary>
        Public Property Features As IFeatureList Implements IFeatureSet.Features
            Get
                Return pFeatures
            End Get
            Set(value As IFeatureList)
                pFeatures = DirectCast(value, FeatureList)
                pFeatures.Owner = Me
                renumber(0)
            End Set
        End Property

        Friend Sub renumber(fromIndex As Integer)
            For i = fromIndex To pFeatures.Count - 1
                Dim f = DirectCast(pFeatures(i), Feature)
                f.pParent = Me
                f.pFid = i
            Next
            InvalidateVertices()
        End Sub

        Public Function GetFeature(index As Integer) As IFeature Implements IFeatureSet.GetFeature
            Return pFeatures(index)
        End Function

        Public Function NumRows() As Integer Implements IFeatureSet.NumRows
            Return pFeatures.Count
        End Function

        ''' <summary>
        ''' Appends the feature and a row for it (holding the attributes it kept, if any).
        ''' </summary>
        Public Function AddFeature(feature As IFeature) As IFeature
            pFeatures.Add(feature)
            Return feature
        End Function

        Public Function AddFeature(geometry As IBasicGeometry) As IFeature
            Return AddFeature(New Feature(geometry))
        End Function

        Public Sub RemoveShapeAt(index As Integer)
            pFeatures.RemoveAt(index)
        End Sub

        ''' <summary>
        ''' Adds the source's columns (names and types), without rows.
        ''' </summary>
        Public Sub CopyTableSchema(source As IFeatureSet)
            For Each col As DataColumn In source.DataTable.Columns
                pTable.Columns.Add(col.ColumnName, col.DataType)
            Next
        End Sub

        ''' <summary>
        ''' The extent of all features, measured on each read as the envelope of their points.
        ''' </summary>
        Public ReadOnly Property Extent As Extent Implements IFeatureSet.Extent
            Get
                Return New Feature(FeatureType.MultiPoint, pFeatures.SelectMany(Function(f) f.Coordinates)).Envelope.ToExtent()
            End Get
        End Property

        ''' <summary>
        ''' Extent is measured on each read, so there is nothing to refresh.
        ''' </summary>
        Public Sub UpdateExtent()
        End Sub

        Public Sub InvalidateEnvelope()
        End Sub

        ''' <summary>
        ''' X and Y of every vertex of every feature, in feature order: vertex n at 2n and 2n + 1.
        ''' Built from the features when first read after InvalidateVertices.
        ''' </summary>
        Public ReadOnly Property Vertex As Double()
            Get
                If pVertex Is Nothing Then InitializeVertices()
                Return pVertex
            End Get
        End Property

        ''' <summary>
        ''' One ShapeRange per feature, whose parts read their vertices from Vertex.
        ''' </summary>
        Public ReadOnly Property ShapeIndices As List(Of ShapeRange)
            Get
                If pShapeIndices Is Nothing Then InitializeVertices()
                Return pShapeIndices
            End Get
        End Property

        Public Sub InitializeVertices()
            Dim feats = pFeatures.Cast(Of Feature)().ToList()
            pVertex = vertexArray(feats)
            pShapeIndices = New List(Of ShapeRange)
            Dim offset = 0
            For Each f In feats
                pShapeIndices.Add(New ShapeRange(f, pVertex, offset))
                offset += f.NumPoints
            Next
        End Sub

        Public Sub InvalidateVertices() Implements IFeatureSet.InvalidateVertices
            pVertex = Nothing
            pShapeIndices = Nothing
        End Sub

        Friend Shared Function vertexArray(feats As IEnumerable(Of Feature)) As Double()
            Return feats.SelectMany(Function(f) f.Coordinates).SelectMany(Function(c) {c.X, c.Y}).ToArray()
        End Function

        ''' <summary>
        ''' Opens a point, line or polygon shapefile with its attributes (typed columns) and its .prj.
        ''' </summary>
        Public Shared Function OpenFile(fileName As String) As IFeatureSet
            Using reader = Shapefile.OpenRead(fileName)
                Dim fs As New FeatureSet(If(reader.ShapeType.IsPoint, FeatureType.Point,
                                         If(reader.ShapeType.IsMultiPoint, FeatureType.MultiPoint,
                                         If(reader.ShapeType.IsPolyLine, FeatureType.Line, FeatureType.Polygon))))
                fs.Name = Path.GetFileNameWithoutExtension(fileName)
                For Each fld In reader.Fields
                    fs.DataTable.Columns.Add(fld.Name, columnType(fld))
                Next
                While reader.Read()
                    fs.AddFeature(New Feature(Geometry.fromNts(reader.Geometry)))
                    Dim row = fs.DataTable.Rows(fs.NumRows - 1)
                    For i = 0 To reader.Fields.Count - 1
                        row(i) = If(reader.Fields(i).Value, DBNull.Value)
                    Next
                End While
                If Not String.IsNullOrWhiteSpace(reader.Projection) Then fs.Projection = New ProjectionInfo(reader.Projection)
                Return fs
            End Using
        End Function

        Private Shared Function columnType(fld As DbfField) As Type
            Select Case True
                Case TypeOf fld Is DbfCharacterField : Return GetType(String)
                Case TypeOf fld Is DbfLogicalField : Return GetType(Boolean)
                Case TypeOf fld Is DbfDateField : Return GetType(DateTime)
                Case TypeOf fld Is DbfNumericInt32Field : Return GetType(Integer)
                Case TypeOf fld Is DbfNumericInt64Field : Return GetType(Long)
                Case Else : Return GetType(Double)
            End Select
        End Function

        ''' <summary>
        ''' Writes .shp, .shx and .dbf (Boolean columns as logical fields, names cut to the ten
        ''' characters a dbf holds) and, when the set has a projection, the .prj; files of the same
        ''' name are replaced.
        ''' </summary>
        Public Sub SaveAs(fileName As String, overwrite As Boolean) Implements IFeatureSet.SaveAs
            Dim feats = pFeatures.Cast(Of Feature)().ToList()
            Dim shpType = If(pType = FeatureType.Point, ShapeType.Point, If(pType = FeatureType.MultiPoint, ShapeType.MultiPoint,
                          If(pType = FeatureType.Line, ShapeType.PolyLine, ShapeType.Polygon)))
            Dim types = pTable.Columns.Cast(Of DataColumn).Select(Function(c) dbfType(c.DataType)).ToList()
            Dim fields = pTable.Columns.Cast(Of DataColumn).Select(Function(c, i) DbfField.Create(Left(c.ColumnName, 10), types(i))).ToArray()
            Dim options As New ShapefileWriterOptions(shpType, fields)
            Dim prj = Path.ChangeExtension(fileName, ".prj")
            If Projection IsNot Nothing Then
                options.Projection = Projection.ToEsriString()
            ElseIf File.Exists(prj) Then
                File.Delete(prj)
            End If
            Using writer = Shapefile.OpenWrite(fileName, options)
                For r = 0 To feats.Count - 1
                    writer.Geometry = feats(r).ToNts()
                    For c = 0 To fields.Length - 1
                        Dim v = pTable.Rows(r)(c)
                        writer.Fields(c).Value = If(IsDBNull(v), Nothing, Convert.ChangeType(v, types(c)))
                    Next
                    writer.Write()
                Next
            End Using
        End Sub

        ''' <summary>
        ''' The .NET type of the dbf field that holds a column of the given type.
        ''' </summary>
        Private Shared Function dbfType(t As Type) As Type
            Select Case t
                Case GetType(Byte), GetType(SByte), GetType(Short), GetType(UShort), GetType(Integer) : Return GetType(Integer)
                Case GetType(UInteger), GetType(Long), GetType(ULong) : Return GetType(Long)
                Case GetType(Single), GetType(Decimal), GetType(Double) : Return GetType(Double)
                Case GetType(Boolean), GetType(DateTime) : Return t
                Case Else : Return GetType(String)
            End Select
        End Function
    End Class

End Namespace
