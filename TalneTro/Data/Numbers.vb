' Numeric helpers, all Shared: the maximum of several Doubles, a wrap-around counter,
' significant-digit text formatting, and an inclusive random integer drawn from one generator kept
' between calls.
Namespace Data
Public Class Numbers
    Public Shared Function maxVal(v1 As Double, v2 As Double) As Double
        If v1 > v2 Then
            Return v1
        Else
            Return v2
        End If
    End Function
    Public Shared Function maxVal(v1 As Double, v2 As Double, v3 As Double) As Double
        Return maxVal(maxVal(v1, v2), v3)
    End Function
    Public Shared Function maxVal(v1 As Double, v2 As Double, v3 As Double, v4 As Double) As Double
        Dim t1 As Double = maxVal(v1, v2)
        Dim t2 As Double = maxVal(v3, v4)
        Return maxVal(t1, t2)
    End Function
    ''' <summary>
    ''' Elements are compared late-bound and converted to Double, and a Nothing array returns 0,
    ''' which is the Double value of Nothing.
    ''' </summary>
    Public Shared Function maxVal(v() As Object) As Double
        If v Is Nothing Then Return Nothing
        Dim res As Double = v(0)
        For i As Integer = 1 To v.Length - 1
            If v(i) > res Then res = CDbl(v(i))
        Next
        Return res
    End Function
    ''' <summary>
    ''' Cycles through 0..maxInt: with maxInt 3, input 2 gives 3 and input 3 gives 0.
    ''' </summary>
    Public Shared Function nextInt(prevInt As Integer, maxInt As Integer) As Integer
        If prevInt = maxInt Then
            Return 0
        Else
            Return prevInt + 1
        End If
    End Function
    Public Shared Function numToText(value As Double, ByVal significantDigits As Integer) As String
        If Double.IsNaN(value) Then
            Return "NaN"
        End If

        Dim digitBeforeDecimal As Integer
        Dim digitAfterDecimal As Integer
        Dim formatString As String
        If value = 0 Then
            digitAfterDecimal = significantDigits
        Else
            digitBeforeDecimal = 0
            ' The integer digit count comes from the decimal exponent. For example, 123.456 gives
            ' Floor(2.09)+1 = 3, so 5 significant digits leave F2 and "123.46", while 0.0123 gives
            ' -1, so 3 digits leave F4 and "0.0123".
            digitBeforeDecimal = CInt(Math.Floor(Math.Log10(System.Math.Abs(value)))) + 1
            digitAfterDecimal = significantDigits - digitBeforeDecimal
            ' Values with more integer digits than requested, such as 12345 at 3 digits, print
            ' whole as F0.
            If digitAfterDecimal < 0 Then digitAfterDecimal = 0
        End If
        formatString = "F" + digitAfterDecimal.ToString
        Return value.ToString(formatString)
    End Function

    Public Shared Function GenRandomInt(min As Integer, max As Integer) As Integer
        ' The Static Random is created on first use and reused by later calls, and max + 1 makes
        ' max itself a possible result.
        Static randomClass As New Random
        Return randomClass.Next(min, max + 1)
    End Function

End Class
End Namespace
