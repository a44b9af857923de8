' Moves Double values between arrays and a DataTable column, addressed by name or index, and
' classifies columns by their type name text. The name overloads resolve the index with
' Columns.IndexOf and pass it on, so an unknown name becomes -1 and is caught by the index
' overload's range checks.
Namespace Data
Public Class Table
    Public Shared Sub setDblColVals(dataTab As DataTable, colName As String, newVals() As Double)
        Dim colID As Integer = dataTab.Columns.IndexOf(colName)
        setDblColVals(dataTab, colID, newVals)
    End Sub
    Public Shared Sub setDblColVals(dataTab As DataTable, colID As Integer, newVals() As Double)
        ' Every guard returns silently and leaves the table unchanged, and the target column must
        ' already have Double as its type.
        If dataTab Is Nothing Then Exit Sub
        If colID < 0 OrElse colID >= dataTab.Columns.Count Then Exit Sub
        If newVals Is Nothing OrElse newVals.Length = 0 Then Exit Sub
        If dataTab.Columns(colID).DataType IsNot GetType(Double) Then Exit Sub
        Dim upper As Integer = UBound(newVals)
        ' Only the overlap is written: 5 values into a 3-row table fill rows 0 to 2, and with
        ' fewer values the extra rows keep their old contents.
        If upper > dataTab.Rows.Count - 1 Then upper = dataTab.Rows.Count - 1
        For i As Integer = 0 To upper
            dataTab.Rows(i)(colID) = newVals(i)
        Next
    End Sub
    Public Shared Function getDblColVals(dataTab As DataTable, colName As String) As Double()
        Dim colID As Integer = dataTab.Columns.IndexOf(colName)
        Return getDblColVals(dataTab, colID)
    End Function
    Public Shared Function getDblColVals(dataTab As DataTable, colID As Integer) As Double()
        ' An out-of-range index returns Nothing, while a table with no rows gives an empty array.
        If colID < 0 Then Return Nothing
        If colID >= dataTab.Columns.Count Then Return Nothing
        Dim results(dataTab.Rows.Count - 1) As Double
        For i As Integer = 0 To dataTab.Rows.Count - 1
            ' Each cell goes through CDbl, so every cell must convert to Double, and a DBNull cell
            ' throws InvalidCastException.
            results(i) = CDbl(dataTab.Rows(i)(colID))
        Next
        Return results
    End Function

    Public Shared Function columnIsBoolean(DC As DataColumn) As Boolean
        If DC.DataType.ToString = "System.Boolean" Then Return True
        Return False
    End Function
    Public Shared Function columnIsStringInJSON(DC As DataColumn) As Boolean
        Dim typeString As String = DC.DataType.ToString
        ' String, DateTime and Char columns give True; everything else, Boolean and numeric types
        ' included, gives False.
        Select Case typeString
            Case "System.String"
                Return True
            Case "System.DateTime"
                Return True
            Case "System.Char"
                Return True
            Case Else
                Return False
        End Select
    End Function
    Public Shared Function columnIsNumeric(DC As DataColumn) As Boolean
        Dim typeString As String = DC.DataType.ToString
        ' Decimal, Byte and SByte columns fall to Case Else and give False.
        Select Case typeString
            Case "System.Double"
                Return True
            Case "System.Single"
                Return True
            Case "System.Integer"
                Return True
            Case "System.Int16"
                Return True
            Case "System.Int32"
                Return True
            Case "System.Int64"
                Return True
            Case "System.UInt16"
                Return True
            Case "System.UInt32"
                Return True
            Case "System.UInt64"
                Return True
            Case Else
                Return False
        End Select
    End Function

End Class
End Namespace
