' Stands in for DotSpatial.Topology, which no registry serves: the coordinate, envelope and
' geometry types the project calls, with only the members it calls. Measures and predicates
' hand on to NetTopologySuite, and rings are closed before NetTopologySuite sees them.
Imports NTS = NetTopologySuite.Geometries

Namespace DotSpatial.Topology

    Public Enum FeatureType
        Point = 1
        Line = 2
        Polygon = 3
        MultiPoint = 4
    End Enum

    ''' <summary>
    ''' A point in the plane. Features keep these objects as their own storage, so a change of X or
    ''' Y moves the feature's vertex.
    ''' </summary>
    Public Class Coordinate
        Public Property X As Double
        Public Property Y As Double

        Public Sub New()
        End Sub

        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub

        Public Sub New(c As Coordinate)
            Me.New(c.X, c.Y)
        End Sub

        Public Function Clone() As Object
            Return New Coordinate(X, Y)
        End Function

        ''' <summary>
        ''' Equal when X and Y are equal; Nothing equals only Nothing.
        ''' </summary>
        Public Shared Operator =(c1 As Coordinate, c2 As Coordinate) As Boolean
            If c1 Is Nothing OrElse c2 Is Nothing Then Return c1 Is c2
            Return c1.X = c2.X AndAlso c1.Y = c2.Y
        End Operator

        Public Shared Operator <>(c1 As Coordinate, c2 As Coordinate) As Boolean
            Return Not c1 = c2
        End Operator
    End Class

    Public Interface IEnvelope
        ReadOnly Property MinX As Double
        ReadOnly Property MinY As Double
        ReadOnly Property MaxX As Double
        ReadOnly Property MaxY As Double
    End Interface

    Public Class Envelope
        Implements IEnvelope

        Public ReadOnly Property MinX As Double Implements IEnvelope.MinX
        Public ReadOnly Property MinY As Double Implements IEnvelope.MinY
        Public ReadOnly Property MaxX As Double Implements IEnvelope.MaxX
        Public ReadOnly Property MaxY As Double Implements IEnvelope.MaxY

        ''' <summary>
        ''' A zero-size envelope at c.
        ''' </summary>
        Public Sub New(c As Coordinate)
            Me.New(c.X, c.Y, c.X, c.Y)
        End Sub

        Friend Sub New(minX As Double, minY As Double, maxX As Double, maxY As Double)
            Me.MinX = minX
            Me.MinY = minY
            Me.MaxX = maxX
            Me.MaxY = maxY
        End Sub
    End Class

    Public Interface IBasicGeometry
        ReadOnly Property Coordinates As IList(Of Coordinate)
    End Interface

    Public Interface IGeometry
        Inherits IBasicGeometry
        ReadOnly Property Area As Double
    End Interface

    Public Interface ILinearRing
        Inherits IGeometry
    End Interface

    Public Interface IPolygon
        Inherits IGeometry
        ReadOnly Property Shell As ILinearRing
        ReadOnly Property Holes As ILinearRing()
        ReadOnly Property NumHoles As Integer
    End Interface

    Public MustInherit Class Geometry
        Implements IGeometry

        Friend Shared ReadOnly Factory As New NTS.GeometryFactory()

        Public MustOverride ReadOnly Property Coordinates As IList(Of Coordinate) Implements IBasicGeometry.Coordinates

        Public Overridable ReadOnly Property Area As Double Implements IGeometry.Area
            Get
                Return ToNts().Area
            End Get
        End Property

        Public Function Intersects(other As IGeometry) As Boolean
            Return ToNts().Intersects(DirectCast(other, Geometry).ToNts())
        End Function

        Friend MustOverride Function ToNts() As NTS.Geometry

        Friend Shared Function ntsCoords(coords As IEnumerable(Of Coordinate)) As NTS.Coordinate()
            Return coords.Select(Function(c) New NTS.Coordinate(c.X, c.Y)).ToArray()
        End Function

        ''' <summary>
        ''' The ring as NetTopologySuite needs it: the first point repeated at the end when the
        ''' caller left the ring open.
        ''' </summary>
        Friend Shared Function ntsRing(coords As IList(Of Coordinate)) As NTS.LinearRing
            Dim pts As New List(Of NTS.Coordinate)(ntsCoords(coords))
            If pts.Count > 0 AndAlso Not pts(0).Equals2D(pts(pts.Count - 1)) Then pts.Add(pts(0).Copy())
            Return Factory.CreateLinearRing(pts.ToArray())
        End Function

        ''' <summary>
        ''' Wraps a NetTopologySuite geometry read from a file in the classes of this namespace.
        ''' </summary>
        Friend Shared Function fromNts(g As NTS.Geometry) As IBasicGeometry
            Dim own = Function(cs As NTS.Coordinate()) cs.Select(Function(c) New Coordinate(c.X, c.Y)).ToList()
            Select Case True
                Case TypeOf g Is NTS.Polygon
                    Dim p = DirectCast(g, NTS.Polygon)
                    Return New Polygon(New LinearRing(own(p.Shell.Coordinates)),
                                       p.Holes.Select(Function(h) DirectCast(New LinearRing(own(h.Coordinates)), ILinearRing)).ToArray())
                Case TypeOf g Is NTS.MultiPolygon
                    Return New MultiPolygon(Enumerable.Range(0, g.NumGeometries).Select(Function(i) DirectCast(fromNts(g.GetGeometryN(i)), Polygon)).ToArray())
                Case TypeOf g Is NTS.LineString
                    Return New LineString(own(g.Coordinates))
                Case TypeOf g Is NTS.MultiLineString
                    Return New MultiLineString(Enumerable.Range(0, g.NumGeometries).Select(Function(i) New LineString(own(g.GetGeometryN(i).Coordinates))).ToList())
                Case Else
                    Return New PointSet(own(If(g?.Coordinates, {})))
            End Select
        End Function
    End Class

    Public Class LineString
        Inherits Geometry

        Friend ReadOnly pCoords As IList(Of Coordinate)

        Public Sub New(coords As IEnumerable(Of Coordinate))
            pCoords = coords.ToList()
        End Sub

        Public Overrides ReadOnly Property Coordinates As IList(Of Coordinate)
            Get
                Return pCoords
            End Get
        End Property

        Friend Overrides Function ToNts() As NTS.Geometry
            Return Factory.CreateLineString(ntsCoords(pCoords))
        End Function
    End Class

    ''' <summary>
    ''' A ring; it may be left open, and is closed only when NetTopologySuite is asked about it.
    ''' </summary>
    Public Class LinearRing
        Inherits LineString
        Implements ILinearRing

        Public Sub New(coords As IEnumerable(Of Coordinate))
            MyBase.New(coords)
        End Sub

        ''' <summary>
        ''' The area the ring encloses, never negative.
        ''' </summary>
        Public Overrides ReadOnly Property Area As Double
            Get
                ' In DotSpatial, as in JTS, a ring is a line and its Area is 0. This stub instead
                ' closes the ring and returns the area of the polygon it bounds, so the open ring
                ' (0,0),(0,10),(10,10),(10,0) gives 100 here.
                Return Factory.CreatePolygon(ntsRing(pCoords)).Area
            End Get
        End Property

        Friend Overrides Function ToNts() As NTS.Geometry
            Return ntsRing(pCoords)
        End Function
    End Class

    Public Class Polygon
        Inherits Geometry
        Implements IPolygon

        Public Sub New(shell As ILinearRing, Optional holes As ILinearRing() = Nothing)
            Me.Shell = shell
            Me.Holes = If(holes, {})
        End Sub

        Public ReadOnly Property Shell As ILinearRing Implements IPolygon.Shell
        Public ReadOnly Property Holes As ILinearRing() Implements IPolygon.Holes

        Public ReadOnly Property NumHoles As Integer Implements IPolygon.NumHoles
            Get
                Return Holes.Length
            End Get
        End Property

        ''' <summary>
        ''' The shell's coordinates followed by each hole's.
        ''' </summary>
        Public Overrides ReadOnly Property Coordinates As IList(Of Coordinate)
            Get
                Return Shell.Coordinates.Concat(Holes.SelectMany(Function(h) h.Coordinates)).ToList()
            End Get
        End Property

        Friend Overrides Function ToNts() As NTS.Geometry
            Return Factory.CreatePolygon(ntsRing(Shell.Coordinates), Holes.Select(Function(h) ntsRing(h.Coordinates)).ToArray())
        End Function
    End Class

    Public Class MultiPolygon
        Inherits Geometry

        Friend ReadOnly Polygons As Polygon()

        Public Sub New(polygons As Polygon())
            Me.Polygons = polygons
        End Sub

        Public Overrides ReadOnly Property Coordinates As IList(Of Coordinate)
            Get
                Return Polygons.SelectMany(Function(p) p.Coordinates).ToList()
            End Get
        End Property

        Friend Overrides Function ToNts() As NTS.Geometry
            Return Factory.CreateMultiPolygon(Polygons.Select(Function(p) DirectCast(p.ToNts(), NTS.Polygon)).ToArray())
        End Function
    End Class

    ''' <summary>
    ''' A line of several parts (a multipart line feature as one geometry).
    ''' </summary>
    Public Class MultiLineString
        Inherits Geometry

        Friend ReadOnly Lines As List(Of LineString)

        Public Sub New(lines As List(Of LineString))
            Me.Lines = lines
        End Sub

        Public Overrides ReadOnly Property Coordinates As IList(Of Coordinate)
            Get
                Return Lines.SelectMany(Function(l) l.Coordinates).ToList()
            End Get
        End Property

        Friend Overrides Function ToNts() As NTS.Geometry
            Return Factory.CreateMultiLineString(Lines.Select(Function(l) DirectCast(l.ToNts(), NTS.LineString)).ToArray())
        End Function
    End Class

    ''' <summary>
    ''' The geometry of a point feature: one point, or several for a multipoint.
    ''' </summary>
    Friend Class PointSet
        Inherits Geometry

        Friend ReadOnly pCoords As IList(Of Coordinate)

        Friend Sub New(coords As IList(Of Coordinate))
            pCoords = coords
        End Sub

        Public Overrides ReadOnly Property Coordinates As IList(Of Coordinate)
            Get
                Return pCoords
            End Get
        End Property

        Friend Overrides Function ToNts() As NTS.Geometry
            If pCoords.Count = 1 Then Return Factory.CreatePoint(ntsCoords(pCoords)(0))
            Return Factory.CreateMultiPointFromCoords(ntsCoords(pCoords))
        End Function
    End Class

    Public Class GeometryFactory
        Public Function CreateLinearRing(coords As IEnumerable(Of Coordinate)) As ILinearRing
            Return New LinearRing(coords)
        End Function

        Public Function CreatePolygon(shell As ILinearRing, holes As ILinearRing()) As IPolygon
            Return New Polygon(shell, holes)
        End Function
    End Class

End Namespace
