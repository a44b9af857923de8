' Scales a DotSpatial Extent about its own centre by a multiplier and returns the result as a new
' Extent rather than changing the one passed in.
Imports DotSpatial.Topology
Imports DotSpatial.Data
Imports DotSpatial.Controls
Namespace dsUtils
Public Class ExtentUtils

    Public Shared Function resizeByFactor(ByVal baseXT As Extent, ByVal multFac As Double) As Extent
        Dim C As Coordinate = baseXT.Center
        Dim halfW As Double = baseXT.Width / 2
        Dim halfH As Double = baseXT.Height / 2


        Dim newXT As New Extent
        ' Each half-size is scaled, so the centre stays fixed: X from 0 to 10 with multFac 1.5
        ' gives centre 5 and half-width 7.5, so the range becomes -2.5 to 12.5.
        Dim newMinX As Double = C.X - halfW * multFac
        Dim newMaxX As Double = C.X + halfW * multFac
        Dim newMinY As Double = C.Y - halfH * multFac
        Dim newMaxY As Double = C.Y + halfH * multFac
        newXT.SetValues(newMinX, newMinY, newMaxX, newMaxY)

        Return newXT
    End Function


End Class
End Namespace
