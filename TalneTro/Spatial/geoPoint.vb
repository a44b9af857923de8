Namespace Spatial

''' <summary>
''' Represents a simple geometric point in 2D space, as a struct for performance.
''' </summary>
<DebuggerDisplay("{X},{Y}")>
<Serializable>
Public Structure geoPoint

    Public X As Double
    Public Y As Double

    Public Sub New(ByVal newX As Double,
                   ByVal newY As Double)
        X = newX
        Y = newY
    End Sub

    Public Shared Operator =(ByVal P1 As geoPoint,
                             ByVal P2 As geoPoint) As Boolean
        ' Comparison is exact with no tolerance, so 0.1 + 0.2 and 0.3 differ, and a point with a
        ' NaN coordinate never equals anything, itself included.
        If P1.X = P2.X AndAlso P1.Y = P2.Y Then
            Return True
        Else
            Return False
        End If
    End Operator

    Public Shared Operator <>(ByVal P1 As geoPoint,
                              ByVal P2 As geoPoint) As Boolean
        Return Not (P1 = P2)
    End Operator

End Structure

End Namespace
