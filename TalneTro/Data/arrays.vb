' Array helpers that scale Double values to shares of their total and fill a fixed-length array
' with one value.
Namespace Data
Public Class arrays
    Public Shared Function proportions(values() As Double) As Double()
        Dim sumVal As Double = values.Sum
        ' {1,3} sums to 4 and gives {0.25,0.75}, and a zero total returns Nothing.
        If sumVal = 0 Then Return Nothing
        Dim result(UBound(values)) As Double
        For i As Integer = 0 To UBound(result)
            result(i) = values(i) / sumVal
        Next
        Return result
    End Function
    Public Shared Function arrayOfConstant(constantVal As Double, len As Integer) As Double()
        Dim result(len - 1) As Double
        For i As Integer = 0 To len - 1
            result(i) = constantVal
        Next
        Return result
    End Function
End Class
End Namespace
