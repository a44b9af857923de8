' Stands in for DotSpatial.Symbology, which no registry serves: feature layers, their symbolizers,
' schemes and categories, and the layer's selection, with only the members the project calls.
' A layer draws its features plainly with GDI+ for the Map of DotSpatial.Controls (a renderer
' stand-in, not a GIS).
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports DotSpatial.Data
Imports DotSpatial.Projections
Imports DotSpatial.Topology

Namespace DotSpatial.Symbology

    Public Enum PointShape
        Ellipse = 1
    End Enum

    ''' <summary>
    ''' How a feature is drawn: its fill and outline (points and polygons) or its strokes (lines).
    ''' </summary>
    Public MustInherit Class FeatureSymbolizer
        Friend fillColor As Color
        Friend outlineColor As Color = Color.Transparent
        Friend outlineWidth As Double

        Public Sub SetFillColor(color As Color)
            fillColor = color
        End Sub

        Public Sub SetOutline(outlineColor As Color, width As Double)
            Me.outlineColor = outlineColor
            outlineWidth = width
        End Sub

        Friend Function outlinePen() As Pen
            If outlineColor.A = 0 OrElse outlineWidth <= 0 Then Return Nothing
            Return New Pen(outlineColor, CSng(outlineWidth))
        End Function

        ''' <summary>
        ''' Draws one feature whose parts (rings of a polygon, parts of a line, points) are given in
        ''' pixels.
        ''' </summary>
        Friend MustOverride Sub draw(g As Graphics, parts As List(Of Point()))
    End Class

    Public Class PointSymbolizer
        Inherits FeatureSymbolizer

        Friend ReadOnly size As Double

        Public Sub New(color As Color, shape As PointShape, size As Double)
            fillColor = color
            Me.size = size
        End Sub

        Friend Overrides Sub draw(g As Graphics, parts As List(Of Point()))
            Using brush As New SolidBrush(fillColor), pen = outlinePen()
                For Each p In parts.SelectMany(Function(pts) pts)
                    Dim box As New RectangleF(CSng(p.X - size / 2), CSng(p.Y - size / 2), CSng(size), CSng(size))
                    g.FillEllipse(brush, box)
                    If pen IsNot Nothing Then g.DrawEllipse(pen, box)
                Next
            End Using
        End Sub
    End Class

    Public Class LineSymbolizer
        Inherits FeatureSymbolizer

        ''' <summary>
        ''' The pens a line is drawn with, one over the other in list order.
        ''' </summary>
        Public ReadOnly Property Strokes As New List(Of Pen)

        Public Sub New(color As Color, width As Double)
            fillColor = color
            Strokes.Add(New Pen(color, CSng(width)))
        End Sub

        ''' <summary>
        ''' An outline stroke two pixels wider than the line, then the line itself.
        ''' </summary>
        Public Sub New(color As Color, outlineColor As Color, width As Double, dashStyle As DashStyle, caps As LineCap)
            fillColor = color
            For Each p In {New Pen(outlineColor, CSng(width + 2)), New Pen(color, CSng(width))}
                p.DashStyle = dashStyle
                p.SetLineCap(caps, caps, DashCap.Flat)
                Strokes.Add(p)
            Next
        End Sub

        Friend Overrides Sub draw(g As Graphics, parts As List(Of Point()))
            For Each pen In Strokes
                For Each pts In parts.Where(Function(p) p.Length > 1)
                    g.DrawLines(pen, pts)
                Next
            Next
        End Sub
    End Class

    Public Class PolygonSymbolizer
        Inherits FeatureSymbolizer

        Public Sub New(fillColor As Color, outlineColor As Color, outlineWidth As Double)
            Me.fillColor = fillColor
            SetOutline(outlineColor, outlineWidth)
        End Sub

        ''' <summary>
        ''' All rings in one path, so holes stay empty.
        ''' </summary>
        Friend Overrides Sub draw(g As Graphics, parts As List(Of Point()))
            Using path As New GraphicsPath(FillMode.Alternate), brush As New SolidBrush(fillColor), pen = outlinePen()
                For Each ring In parts.Where(Function(p) p.Length > 2)
                    path.AddPolygon(ring)
                Next
                g.FillPath(brush, path)
                If pen IsNot Nothing Then g.DrawPath(pen, path)
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' Features whose rows match FilterExpression (a DataTable.Select expression; empty matches all)
    ''' are drawn with the category's symbolizer.
    ''' </summary>
    Public MustInherit Class FeatureCategory
        Public Property FilterExpression As String
        Public Property LegendText As String
        Friend MustOverride ReadOnly Property drawnBy As FeatureSymbolizer
    End Class

    Public MustInherit Class FeatureCategory(Of TSymbolizer As FeatureSymbolizer)
        Inherits FeatureCategory

        Public Property Symbolizer As TSymbolizer

        Friend Overrides ReadOnly Property drawnBy As FeatureSymbolizer
            Get
                Return Symbolizer
            End Get
        End Property
    End Class

    Public Class PointCategory
        Inherits FeatureCategory(Of PointSymbolizer)

        Public Sub New(symbolizer As PointSymbolizer)
            Me.Symbolizer = symbolizer
        End Sub
    End Class

    Public Class LineCategory
        Inherits FeatureCategory(Of LineSymbolizer)

        Public Sub New(color As Color, width As Double)
            Symbolizer = New LineSymbolizer(color, width)
        End Sub
    End Class

    Public Class PolygonCategory
        Inherits FeatureCategory(Of PolygonSymbolizer)

        Public Sub New(fillColor As Color, outlineColor As Color, outlineWidth As Double)
            Symbolizer = New PolygonSymbolizer(fillColor, outlineColor, outlineWidth)
        End Sub
    End Class

    ''' <summary>
    ''' A layer's categories. Each feature is drawn by the last category whose filter its row
    ''' matches; features that match none are not drawn.
    ''' </summary>
    Public MustInherit Class FeatureScheme
        Friend MustOverride Function categoryList() As IEnumerable(Of FeatureCategory)
    End Class

    Public Interface IFeatureScheme(Of TCategory)
        ReadOnly Property Categories As List(Of TCategory)
        Sub AddCategory(category As TCategory)
        Sub RemoveCategory(category As TCategory)
    End Interface

    ''' <summary>
    ''' A new scheme holds one default category, which matches every feature.
    ''' </summary>
    Public MustInherit Class FeatureScheme(Of TCategory As FeatureCategory)
        Inherits FeatureScheme
        Implements IFeatureScheme(Of TCategory)

        Public ReadOnly Property Categories As New List(Of TCategory) Implements IFeatureScheme(Of TCategory).Categories

        Protected Sub New(defaultCategory As TCategory)
            Categories.Add(defaultCategory)
        End Sub

        Public Sub AddCategory(category As TCategory) Implements IFeatureScheme(Of TCategory).AddCategory
            Categories.Add(category)
        End Sub

        Public Sub RemoveCategory(category As TCategory) Implements IFeatureScheme(Of TCategory).RemoveCategory
            Categories.Remove(category)
        End Sub

        Public Sub ClearCategories()
            Categories.Clear()
        End Sub

        Friend Overrides Function categoryList() As IEnumerable(Of FeatureCategory)
            Return Categories
        End Function
    End Class

    Public Interface IPointScheme
        Inherits IFeatureScheme(Of PointCategory)
    End Interface

    Public Interface IPolygonScheme
        Inherits IFeatureScheme(Of PolygonCategory)
    End Interface

    Public Class PointScheme
        Inherits FeatureScheme(Of PointCategory)
        Implements IPointScheme

        Public Sub New()
            MyBase.New(New PointCategory(New PointSymbolizer(Color.Black, PointShape.Ellipse, 4)))
        End Sub
    End Class

    Public Class LineScheme
        Inherits FeatureScheme(Of LineCategory)

        Public Sub New()
            MyBase.New(New LineCategory(Color.Black, 1))
        End Sub
    End Class

    Public Class PolygonScheme
        Inherits FeatureScheme(Of PolygonCategory)
        Implements IPolygonScheme

        Public Sub New()
            MyBase.New(New PolygonCategory(Color.LightGray, Color.Black, 1))
        End Sub
    End Class

    Public Interface IGroup
        Sub SuspendEvents()
        Sub ResumeEvents()
    End Interface

    ''' <summary>
    ''' The selected features of a layer, kept as their indices in the layer's feature set.
    ''' </summary>
    Public Class FeatureSelection
        Private ReadOnly pLayer As FeatureLayer
        Friend ReadOnly indices As New SortedSet(Of Integer)

        Friend Sub New(layer As FeatureLayer)
            pLayer = layer
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return indices.Count
            End Get
        End Property

        Public Function NumRows() As Integer
            Return indices.Count
        End Function

        Public Sub Clear()
            indices.Clear()
        End Sub

        ''' <summary>
        ''' The selected features in row order.
        ''' </summary>
        Public Function ToFeatureList() As List(Of IFeature)
            Return indices.Select(Function(i) pLayer.DataSet.GetFeature(i)).ToList()
        End Function
    End Class

    ''' <summary>
    ''' A feature set shown on a map. It draws with Symbology when a scheme is set, otherwise with
    ''' Symbolizer; the selected features are drawn again with SelectionSymbolizer.
    ''' </summary>
    Public MustInherit Class FeatureLayer
        Private pSymbolizer As FeatureSymbolizer
        Private pScheme As FeatureScheme

        ''' <summary>
        ''' The projection of a layer whose data set has none: geographic (WGS 1984), as in
        ''' DotSpatial.
        ''' </summary>
        Friend Shared ReadOnly undefinedProjection As New ProjectionInfo("GEOGCS[""GCS_WGS_1984"",DATUM[""D_WGS_1984"",SPHEROID[""WGS_1984"",6378137.0,298.257223563]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]]")

        Protected Sub New(featureSet As IFeatureSet, symbolizer As FeatureSymbolizer, selectionSymbolizer As FeatureSymbolizer)
            DataSet = featureSet
            pSymbolizer = symbolizer
            Me.SelectionSymbolizer = selectionSymbolizer
            Selection = New FeatureSelection(Me)
        End Sub

        Public ReadOnly Property DataSet As IFeatureSet

        Public ReadOnly Property FeatureSet As IFeatureSet
            Get
                Return DataSet
            End Get
        End Property

        Public Property Name As String
        Public Property IsVisible As Boolean = True
        Public Property SelectionEnabled As Boolean = True
        Public Property SelectionSymbolizer As FeatureSymbolizer
        Public ReadOnly Property Selection As FeatureSelection

        Public Property Symbolizer As FeatureSymbolizer
            Get
                Return pSymbolizer
            End Get
            Set(value As FeatureSymbolizer)
                pSymbolizer = value
                pScheme = Nothing
            End Set
        End Property

        Public Property Symbology As FeatureScheme
            Get
                Return pScheme
            End Get
            Set(value As FeatureScheme)
                pScheme = value
            End Set
        End Property

        ''' <summary>
        ''' Draws the layer with the scheme from now on; Nothing keeps the symbolizer.
        ''' </summary>
        Public Sub ApplyScheme(scheme As FeatureScheme)
            If scheme IsNot Nothing Then pScheme = scheme
        End Sub

        ''' <summary>
        ''' The data set's projection, or the geographic one when it has none. Setting it sets the
        ''' data set's.
        ''' </summary>
        Public Property Projection As ProjectionInfo
            Get
                Return If(DataSet.Projection, undefinedProjection)
            End Get
            Set(value As ProjectionInfo)
                DataSet.Projection = value
            End Set
        End Property

        Public ReadOnly Property Extent As Extent
            Get
                Return DataSet.Extent
            End Get
        End Property

        Public Sub ClearSelection()
            Selection.Clear()
        End Sub

        Public Sub SelectAll()
            Selection.indices.UnionWith(Enumerable.Range(0, DataSet.NumRows))
        End Sub

        Public Sub InvertSelection()
            Selection.indices.SymmetricExceptWith(Enumerable.Range(0, DataSet.NumRows))
        End Sub

        ''' <summary>
        ''' Adds to the selection the features that touch the tolerant envelope (for a zero-size
        ''' envelope, the features that hold its point).
        ''' </summary>
        Public Sub [Select](tolerant As IEnvelope, strict As IEnvelope)
            Dim region As Feature
            If tolerant.MinX = tolerant.MaxX AndAlso tolerant.MinY = tolerant.MaxY Then
                region = New Feature(New Coordinate(tolerant.MinX, tolerant.MinY))
            Else
                region = New Feature(New Shape(tolerant.ToExtent()))
            End If
            For i = 0 To DataSet.NumRows - 1
                If DataSet.GetFeature(i).Distance(region) = 0 Then Selection.indices.Add(i)
            Next
        End Sub

        ''' <summary>
        ''' Draws the visible layer's features, each with its symbolizer, then the selected ones
        ''' with the selection symbolizer.
        ''' </summary>
        Friend Sub draw(g As Graphics, toPixel As Func(Of Coordinate, Point))
            If Not IsVisible Then Return
            Dim symbs = featureSymbolizers()
            For i = 0 To DataSet.NumRows - 1
                If symbs(i) IsNot Nothing Then symbs(i).draw(g, pixelParts(DataSet.GetFeature(i), toPixel))
            Next
            If SelectionSymbolizer Is Nothing Then Return
            For Each i In Selection.indices.Where(Function(s) s < DataSet.NumRows)
                SelectionSymbolizer.draw(g, pixelParts(DataSet.GetFeature(i), toPixel))
            Next
        End Sub

        ''' <summary>
        ''' The symbolizer of each feature: the last scheme category whose filter its row matches,
        ''' or the layer's symbolizer when there is no scheme.
        ''' </summary>
        Private Function featureSymbolizers() As FeatureSymbolizer()
            Dim n = DataSet.NumRows
            Dim symbs(n - 1) As FeatureSymbolizer
            If pScheme Is Nothing Then
                For i = 0 To n - 1
                    symbs(i) = pSymbolizer
                Next
                Return symbs
            End If
            Dim table = DataSet.DataTable
            Dim rowIndex As New Dictionary(Of DataRow, Integer)
            For i = 0 To table.Rows.Count - 1
                rowIndex(table.Rows(i)) = i
            Next
            For Each cat In pScheme.categoryList()
                For Each row In table.Select(cat.FilterExpression)
                    Dim i = rowIndex(row)
                    If i < n Then symbs(i) = cat.drawnBy
                Next
            Next
            Return symbs
        End Function

        Private Shared Function pixelParts(feat As IFeature, toPixel As Func(Of Coordinate, Point)) As List(Of Point())
            Dim coords = feat.Coordinates
            Return feat.ShapeIndex.Parts.Select(Function(p) Enumerable.Range(p.StartIndex, p.NumVertices).Select(Function(k) toPixel(coords(k))).ToArray()).ToList()
        End Function
    End Class

    Public Class PointLayer
        Inherits FeatureLayer

        Public Sub New(featureSet As IFeatureSet)
            MyBase.New(featureSet, New PointSymbolizer(Color.Black, PointShape.Ellipse, 4), New PointSymbolizer(Color.Cyan, PointShape.Ellipse, 4))
        End Sub
    End Class

    Public Class LineLayer
        Inherits FeatureLayer

        Public Sub New(featureSet As IFeatureSet)
            MyBase.New(featureSet, New LineSymbolizer(Color.Black, 1), New LineSymbolizer(Color.Cyan, 1))
        End Sub
    End Class

    Public Class PolygonLayer
        Inherits FeatureLayer

        Public Sub New(featureSet As IFeatureSet)
            MyBase.New(featureSet, New PolygonSymbolizer(Color.LightGray, Color.Black, 1), New PolygonSymbolizer(Color.Cyan, Color.Black, 1))
        End Sub
    End Class

End Namespace
