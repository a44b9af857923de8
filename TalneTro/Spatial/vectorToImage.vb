' Both shared members have empty bodies, so LineToPixels returns Nothing.
Imports DotSpatial.Topology

Namespace Spatial
    Public Class vectorToImage

        Public Shared Function LineToPixels() As System.Drawing.Point()

        End Function

        Public Shared Sub drawTriangle()

        End Sub

    End Class
End Namespace
