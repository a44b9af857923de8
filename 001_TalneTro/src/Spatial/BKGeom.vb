Imports System.Drawing
Imports DotSpatial.Topology

Namespace Spatial

    ''' <summary>
    ''' Plane geometry on geoPoints. A Module, so callers reach its functions unqualified.
    ''' </summary>
    Public Module BKGeom

        Public Function geo(C As Coordinate) As geoPoint
            Return New geoPoint(C.X, C.Y)
        End Function

        Public Function geo(P As PointF) As geoPoint
            Return New geoPoint(P.X, P.Y)
        End Function

        Public Function geo(x As Double, y As Double) As geoPoint
            Return New geoPoint(x, y)
        End Function

        ''' <summary>
        ''' True when (px, py) lies within tolerance of the segment (x1, y1)-(x2, y2).
        ''' </summary>
        Public Function pointOnLine(px As Double, py As Double, x1 As Double, y1 As Double, x2 As Double, y2 As Double, tolerance As Double) As Boolean
            Dim dx As Double = x2 - x1, dy As Double = y2 - y1
            Dim lenSq As Double = dx * dx + dy * dy
            ' Proportion along the segment of the foot of the perpendicular, held to the ends.
            Dim t As Double = 0
            If lenSq > 0 Then t = Math.Max(0, Math.Min(1, ((px - x1) * dx + (py - y1) * dy) / lenSq))
            Dim ex As Double = x1 + t * dx - px, ey As Double = y1 + t * dy - py
            Return Math.Sqrt(ex * ex + ey * ey) <= tolerance
        End Function

        ''' <summary>
        ''' Signed area of the ring, positive when it runs clockwise (Y up). The last point wraps to
        ''' the first, so the ring may be closed or open.
        ''' </summary>
        Public Function polygonArea(pts As IEnumerable(Of geoPoint)) As Double
            Dim p = pts.ToArray()
            Return polygonArea(p.Select(Function(g) g.X).ToArray(), p.Select(Function(g) g.Y).ToArray(), False)
        End Function

        ''' <param name="absolute">True gives the area without its sign.</param>
        Public Function polygonArea(x() As Double, y() As Double, absolute As Boolean) As Double
            Dim sum As Double = 0
            For i As Integer = 0 To x.Length - 1
                Dim j As Integer = (i + 1) Mod x.Length
                sum += (x(j) - x(i)) * (y(i) + y(j))
            Next
            If absolute Then Return Math.Abs(sum / 2)
            Return sum / 2
        End Function

    End Module

End Namespace
