' Geometry tests built on DotSpatial coordinates: whether two points match, optionally after
' rounding, and whether a point lies on a feature's outline.
Imports TalneTro.Spatial
Imports DotSpatial.Topology
Imports DotSpatial.Data
Namespace dsUtils
Public Class geometry

    Public Shared Function sameCoordinate(ByVal C1 As Coordinate, ByVal C2 As Coordinate, ByVal decimalPrecision As Integer) As Boolean
        ' A Nothing on either side never counts as a match.
        If C1 Is Nothing Or C2 Is Nothing Then
            Return False
        End If

        Dim X1 As Double = C1.X
        Dim X2 As Double = C2.X
        Dim Y1 As Double = C1.Y
        Dim Y2 As Double = C2.Y

        ' Rounding applies only for 0 to 15 digits; -1 or any other value compares exactly. With 3
        ' digits, 1.00049 and 0.9996 both round to 1.000 and match.
        If decimalPrecision >= 0 And decimalPrecision <= 15 Then
            X1 = Math.Round(X1, decimalPrecision)
            X2 = Math.Round(X2, decimalPrecision)
            Y1 = Math.Round(Y1, decimalPrecision)
            Y2 = Math.Round(Y2, decimalPrecision)
        End If

        If X1 = X2 And Y1 = Y2 Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Shared Function pointOnFeatureBoundary(ByVal ptX As Double, ByVal ptY As Double, ByVal Feat As Feature, Optional ByVal tolerance As Double = 0.00000001) As Boolean
        Dim coordArr() As Coordinate = Feat.Coordinates.ToArray()
        ' Consecutive coordinate pairs are tested as segments and the first hit returns True. A
        ' closing segment is tested only when the last coordinate repeats the first.
        For C = 0 To coordArr.Count - 2
            Dim C1 As Coordinate = coordArr(C)
            Dim C2 As Coordinate = coordArr(C + 1)
            If BKGeom.pointOnLine(ptX, ptY, C1.X, C1.Y, C2.X, C2.Y, tolerance) Then
                Return True
            End If
        Next
        Return False

    End Function


End Class
End Namespace
