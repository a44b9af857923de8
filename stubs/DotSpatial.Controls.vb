' Stands in for DotSpatial.Controls, which no registry serves: the Map control, its layer list and
' frame, and the Legend and strip controls, with only the members the project calls. The map is
' a plain renderer (not a GIS): it draws each visible layer's features in its symbolizer's colours,
' then raises Paint so that forms can draw on top, and it pans, zooms and selects with the mouse.
Imports System.Drawing
Imports System.Windows.Forms
Imports DotSpatial.Data
Imports DotSpatial.Projections
Imports DotSpatial.Symbology
Imports DotSpatial.Topology

Namespace DotSpatial.Controls

    ''' <summary>
    ''' What a mouse click on the map does. Select must be 4.
    ''' </summary>
    Public Enum FunctionMode
        Info = 0
        Pan = 3
        [Select] = 4
        ZoomIn = 5
        None = 8
    End Enum

    Public Enum ActionMode
        Prompt
    End Enum

    Public Interface IMapLayer
    End Interface

    Public Interface IMapFeatureLayer
        Inherits IMapLayer
    End Interface

    Public Class MapPointLayer
        Inherits PointLayer
        Implements IMapFeatureLayer

        Public Sub New(featureSet As IFeatureSet)
            MyBase.New(featureSet)
        End Sub
    End Class

    Public Class MapLineLayer
        Inherits LineLayer
        Implements IMapFeatureLayer

        Public Sub New(featureSet As IFeatureSet)
            MyBase.New(featureSet)
        End Sub
    End Class

    Public Class MapPolygonLayer
        Inherits PolygonLayer
        Implements IMapFeatureLayer

        Public Sub New(featureSet As IFeatureSet)
            MyBase.New(featureSet)
        End Sub
    End Class

    ''' <summary>
    ''' The map's layers, drawn first to last. Adding the first layer to an empty map shows all
    ''' of it.
    ''' </summary>
    Public Class MapLayerCollection
        Inherits ObjectModel.Collection(Of IMapLayer)

        Private ReadOnly pMap As Map

        Friend Sub New(map As Map)
            pMap = map
        End Sub

        ''' <summary>
        ''' Adds a layer of the set's feature type (MapPointLayer, MapLineLayer or MapPolygonLayer).
        ''' </summary>
        Public Overloads Function Add(featureSet As IFeatureSet) As IMapLayer
            Dim layer As IMapLayer
            Select Case featureSet.FeatureType
                Case FeatureType.Point, FeatureType.MultiPoint
                    layer = New MapPointLayer(featureSet)
                Case FeatureType.Line
                    layer = New MapLineLayer(featureSet)
                Case Else
                    layer = New MapPolygonLayer(featureSet)
            End Select
            Add(layer)
            Return layer
        End Function

        ''' <summary>
        ''' Nothing listens to layer events here, so there is nothing to hold back.
        ''' </summary>
        Public Sub SuspendEvents()
        End Sub

        Public Sub ResumeEvents()
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As IMapLayer)
            MyBase.InsertItem(index, item)
            If Count = 1 Then pMap.ZoomToMaxExtent()
            pMap.Invalidate()
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index)
            pMap.Invalidate()
        End Sub

        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            pMap.Invalidate()
        End Sub
    End Class

    ''' <summary>
    ''' The map's drawing frame: every request to redraw redraws the whole map.
    ''' </summary>
    Public Class MapFrame
        Implements IGroup

        Private ReadOnly pMap As Map

        Friend Sub New(map As Map)
            pMap = map
        End Sub

        Public Sub Invalidate()
            pMap.Invalidate()
        End Sub

        Public Sub Initialize(regions As List(Of Extent))
            pMap.Invalidate()
        End Sub

        Public Sub SuspendEvents() Implements IGroup.SuspendEvents
        End Sub

        Public Sub ResumeEvents() Implements IGroup.ResumeEvents
        End Sub
    End Class

    ''' <summary>
    ''' Shows its layers inside ViewExtents, widened to the control's shape, with Y up. Pan drags
    ''' the view; ZoomIn zooms in on a left click and out on a right click;
    ''' the wheel zooms in every mode but None; Select selects the features under a click in the
    ''' layers that allow it (adding to the selection with Shift or Control held) and raises
    ''' SelectionChanged. Mouse events reach the form in every mode.
    ''' </summary>
    Public Class Map
        Inherits Control

        ''' <summary>
        ''' Pixels around a click within which a feature is selected.
        ''' </summary>
        Private Const selectTolerance As Integer = 3
        Private pView As New Extent(-180, -90, 180, 90)
        Private dragStart As Point?
        Private dragView As Extent

        Public Sub New()
            SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or ControlStyles.Selectable, True)
            Layers = New MapLayerCollection(Me)
            MapFrame = New MapFrame(Me)
        End Sub

        Public ReadOnly Property Layers As MapLayerCollection
        Public ReadOnly Property MapFrame As MapFrame
        Public Property FunctionMode As FunctionMode
        Public Property SelectionEnabled As Boolean = True

        ' Set by the designer and only kept.
        Public Property CollectAfterDraw As Boolean
        Public Property CollisionDetection As Boolean
        Public Property ExtendBuffer As Boolean
        Public Property IsBusy As Boolean
        Public Property IsZoomedToMaxExtent As Boolean
        Public Property Legend As Legend
        Public Property ProgressHandler As IProgressHandler
        Public Property ProjectionModeDefine As ActionMode
        Public Property ProjectionModeReproject As ActionMode
        Public Property RedrawLayersWhileResizing As Boolean
        Public Property ZoomOutFartherThanMaxExtent As Boolean

        Public Event ViewExtentsChanged As EventHandler(Of ExtentArgs)
        Public Event SelectionChanged As EventHandler

        ''' <summary>
        ''' The first layer's projection; geographic when there is no layer or the layer's set has
        ''' no projection.
        ''' </summary>
        Public ReadOnly Property Projection As ProjectionInfo
            Get
                Dim first = Layers.OfType(Of FeatureLayer)().FirstOrDefault()
                If first Is Nothing Then Return FeatureLayer.undefinedProjection
                Return first.Projection
            End Get
        End Property

        ''' <summary>
        ''' The area shown: the extent that was set, widened about its centre to the control's
        ''' shape. Setting it redraws the map and raises ViewExtentsChanged.
        ''' </summary>
        Public Property ViewExtents As Extent
            Get
                If ClientSize.Width <= 0 OrElse ClientSize.Height <= 0 Then Return New Extent(pView.MinX, pView.MinY, pView.MaxX, pView.MaxY)
                Dim s = unitsPerPixel()
                Dim c = pView.Center
                Dim halfW = s * ClientSize.Width / 2, halfH = s * ClientSize.Height / 2
                Return New Extent(c.X - halfW, c.Y - halfH, c.X + halfW, c.Y + halfH)
            End Get
            Set(value As Extent)
                pView = New Extent(value.MinX, value.MinY, value.MaxX, value.MaxY)
                Invalidate()
                RaiseEvent ViewExtentsChanged(Me, New ExtentArgs())
            End Set
        End Property

        ''' <summary>
        ''' Shows the extent of all layers.
        ''' </summary>
        Public Sub ZoomToMaxExtent()
            Dim all As Extent = Nothing
            For Each layer In Layers.OfType(Of FeatureLayer)().Where(Function(l) l.DataSet.NumRows > 0)
                Dim e = layer.Extent
                If all Is Nothing Then all = New Extent(e.MinX, e.MinY, e.MaxX, e.MaxY)
                all.ExpandToInclude(e.MinX, e.MinY)
                all.ExpandToInclude(e.MaxX, e.MaxY)
            Next
            If all IsNot Nothing Then ViewExtents = all
        End Sub

        Private Function unitsPerPixel() As Double
            Dim s = Math.Max(pView.Width / Math.Max(ClientSize.Width, 1), pView.Height / Math.Max(ClientSize.Height, 1))
            Return If(s > 0, s, 1)
        End Function

        Public Function PixelToProj(position As Point) As Coordinate
            Dim v = ViewExtents, s = unitsPerPixel()
            Return New Coordinate(v.MinX + position.X * s, v.MaxY - position.Y * s)
        End Function

        Public Function ProjToPixel(location As Coordinate) As Point
            Dim v = ViewExtents, s = unitsPerPixel()
            Return New Point(CInt(Math.Round((location.X - v.MinX) / s)), CInt(Math.Round((v.MaxY - location.Y) / s)))
        End Function

        Public Function ProjToPixel(env As Extent) As Rectangle
            Dim topLeft = ProjToPixel(New Coordinate(env.MinX, env.MaxY))
            Dim bottomRight = ProjToPixel(New Coordinate(env.MaxX, env.MinY))
            Return Rectangle.FromLTRB(topLeft.X, topLeft.Y, bottomRight.X, bottomRight.Y)
        End Function

        ''' <summary>
        ''' Draws the layers, first to last, then raises Paint.
        ''' </summary>
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            For Each layer In Layers.OfType(Of FeatureLayer)()
                layer.draw(e.Graphics, AddressOf ProjToPixel)
            Next
            MyBase.OnPaint(e)
        End Sub

        ''' <summary>
        ''' Scales the view about a pixel, which stays over the same map location.
        ''' </summary>
        Private Sub zoomAt(position As Point, factor As Double)
            Dim v = ViewExtents, c = PixelToProj(position)
            ViewExtents = New Extent(c.X - (c.X - v.MinX) * factor, c.Y - (c.Y - v.MinY) * factor,
                                     c.X + (v.MaxX - c.X) * factor, c.Y + (v.MaxY - c.Y) * factor)
        End Sub

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            Focus()
            If FunctionMode = FunctionMode.Pan AndAlso e.Button = MouseButtons.Left Then
                dragStart = e.Location
                dragView = ViewExtents
            End If
            MyBase.OnMouseDown(e)
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            If dragStart.HasValue Then
                Dim s = unitsPerPixel()
                Dim dx = (e.X - dragStart.Value.X) * s, dy = (e.Y - dragStart.Value.Y) * s
                ViewExtents = New Extent(dragView.MinX - dx, dragView.MinY + dy, dragView.MaxX - dx, dragView.MaxY + dy)
            End If
            MyBase.OnMouseMove(e)
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            dragStart = Nothing
            Select Case FunctionMode
                Case FunctionMode.ZoomIn
                    zoomAt(e.Location, If(e.Button = MouseButtons.Right, 2, 0.5))
                Case FunctionMode.Select
                    If SelectionEnabled AndAlso e.Button = MouseButtons.Left Then selectAt(e.Location)
            End Select
            MyBase.OnMouseUp(e)
        End Sub

        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
            If FunctionMode <> FunctionMode.None Then zoomAt(e.Location, If(e.Delta > 0, 0.5, 2))
            MyBase.OnMouseWheel(e)
        End Sub

        ''' <summary>
        ''' Selects the features within a few pixels of the position in each visible layer that
        ''' allows selection; without Shift or Control the earlier selection is dropped first.
        ''' </summary>
        Private Sub selectAt(position As Point)
            Dim c = PixelToProj(position), d = selectTolerance * unitsPerPixel()
            Dim region As New Envelope(c.X - d, c.Y - d, c.X + d, c.Y + d)
            Dim adding = (ModifierKeys And (Keys.Shift Or Keys.Control)) <> Keys.None
            For Each layer In Layers.OfType(Of FeatureLayer)().Where(Function(l) l.IsVisible AndAlso l.SelectionEnabled)
                If Not adding Then layer.ClearSelection()
                layer.Select(region, region)
            Next
            Invalidate()
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class Legend
        Inherits Control

        ' Set by the designer and only kept.
        Public Property ControlRectangle As Rectangle
        Public Property DocumentRectangle As Rectangle
        Public Property HorizontalScrollEnabled As Boolean
        Public Property Indentation As Integer
        Public Property IsInitialized As Boolean
        Public Property ProgressHandler As IProgressHandler
        Public Property ResetOnResize As Boolean
        Public Property SelectionFontColor As Color
        Public Property SelectionHighlight As Color
        Public Property VerticalScrollEnabled As Boolean
    End Class

    Public Class SpatialToolStrip
        Inherits ToolStrip

        Public Sub New()
            MyBase.New()
        End Sub

        ' Set by the designer and only kept.
        Public Property Map As Map
        Public Property ApplicationManager As Object
    End Class

    Public Class SpatialStatusStrip
        Inherits StatusStrip

        ' Set by the designer and only kept.
        Public Property ProgressBar As ToolStripProgressBar
        Public Property ProgressLabel As ToolStripStatusLabel
    End Class

End Namespace
