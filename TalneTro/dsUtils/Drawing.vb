' Draws point markers and straight lines on a DotSpatial Map's Graphics surface. Each routine
' converts map coordinates to screen pixels with the map's ProjToPixel, draws with GDI+, and
' disposes the pen or brush it created. The PointF and geoPoint overloads only wrap their X and Y
' in a Coordinate first.
Imports System.Drawing
Imports DotSpatial.Controls
Imports DotSpatial.Topology
Namespace dsUtils
Public Class Drawing
    Public Shared Sub drawPoint(onMap As Map, ByVal G As Graphics, ByVal mapLoc As PointF, size As Integer, outlineColor As Color, fillColor As Color)
        Dim C As New Coordinate(mapLoc.X, mapLoc.Y)
        drawPoint(onMap, G, C, size, outlineColor, fillColor)
    End Sub
    Public Shared Sub drawPoint(onMap As Map, ByVal G As Graphics, C As Coordinate, size As Integer, outlineColor As Color, fillColor As Color)
        Dim pixLoc As Point = onMap.ProjToPixel(C)
        Dim mySize As Integer = Int(size / 2)
        ' The circle box is size+2 pixels across, centred on the pixel point: size 6 gives mySize
        ' 3 and a box from x-4 to x+4.
        Dim circleRect As New Rectangle(pixLoc.X - mySize - 1, pixLoc.Y - mySize - 1, size + 2, size + 2)
        Dim mybrush As New SolidBrush(fillColor)
        G.FillEllipse(mybrush, circleRect)
        ' An outline equal to Color.Transparent leaves a filled circle with no border.
        If Not outlineColor = Color.Transparent Then
            Dim drawpen As New Pen(outlineColor)
            G.FillEllipse(mybrush, circleRect)
            G.DrawEllipse(drawpen, circleRect)
            drawpen.Dispose()
        End If
        mybrush.Dispose()
    End Sub
    Public Shared Sub drawLine(onMap As Map, ByVal G As Graphics, C1 As Coordinate, C2 As Coordinate, ByVal size As Integer, penColor As Color)
        ' The size argument sets the pen width in pixels, and the pen is released right after the
        ' single DrawLine.
        Dim drawPen As New Pen(penColor, CSng(size))
        Dim p1 As Point = onMap.ProjToPixel(C1)
        Dim p2 As Point = onMap.ProjToPixel(C2)
        G.DrawLine(drawPen, p1, p2)
        drawPen.Dispose()
    End Sub
    Public Shared Sub drawLine(onMap As Map, ByVal G As Graphics, G1 As TalneTro.Spatial.geoPoint, G2 As TalneTro.Spatial.geoPoint, ByVal size As Integer, penColor As Color)
        Dim drawPen As New Pen(penColor, CSng(size))
        Dim C1 As New Coordinate(G1.X, G1.Y)
        Dim C2 As New Coordinate(G2.X, G2.Y)
        Dim p1 As Point = onMap.ProjToPixel(C1)
        Dim p2 As Point = onMap.ProjToPixel(C2)
        G.DrawLine(drawPen, p1, p2)
        drawPen.Dispose()
    End Sub

End Class
End Namespace
