Namespace Data
Public Class Types
    ''' <summary>
    ''' True for the integral types, String and Char. False for floating types, Decimal, Boolean,
    ''' DateTime and any other type.
    ''' </summary>
    Public Shared Function dataTypePlausibleID(dataType As Type) As Boolean
        ' The match is on the exact Type, so nullable or enum types fall to Case Else and return
        ' False.
        Select Case dataType
            Case GetType([Byte]) ' 	1 	An unsigned byte. The unsigned value range is 0-255.
                Return True
            Case GetType(SByte) ' 	1 	A signed byte. The signed byte value range is -128-127.
                Return True
            Case GetType(Int16)  ' 	2 	An integral value whose signed range is -32,768 to 32,767.
                Return True
            Case GetType(UInt16) ' 	2 	An integral value whose unsigned range is 0 to 65,535.
                Return True
            Case GetType(Int32) ' 	4 	An integral value whose signed range is -2,147,483,648 to 2,147,483,647.
                Return True
            Case GetType(UInt32) ' 	4 	An integral value whose unsigned range is 0 to 4,294,967,295.
                Return True
            Case GetType(Int64) ' 	8 	An integral value whose signed range is -9,223,372,036,854,775,808 to 9,223,372,036,854,775,807.
                Return True
            Case GetType(UInt64) ' 	8 	An integral value whose unsigned range is 0 to 18,446,744,073,709,551,615.
                Return True
            Case GetType(Single) ' 	4 	A floating-point value whose range is -3.4028235E+38 to -1.401298E-45 for negative values, 1.401298E-45 to 3.4028235E+38 for positive values, and zero.
                Return False
            Case GetType(Double) ' 	8 	A floating-point value whose range is -1.79769313486231570E+308 to -4.94065645841246544E-324 for negative values, 4.94065645841246544E-324 to 1.79769313486231570E+308 for positive values, and 0.
                Return False
            Case GetType(Decimal) ' 	16 	A signed value with 0 to 28 places to the right of the decimal. Signed value range is +- 79,228,162,514,264,337,593,543,950,335.
                Return False
            Case GetType(Boolean) ' 	2 	
                Return False
            Case GetType(DateTime)
                Return False
            Case GetType(String)
                Return True
            Case GetType(Char)
                Return True
            Case Else
                Return False
        End Select

    End Function
    ''' <summary>
    ''' True for the integral types, Single, Double and Decimal. False for Boolean, DateTime,
    ''' String, Char and anything else.
    ''' </summary>
    Public Shared Function dataTypeNumeric(dataType As Type) As Boolean
        ' Exact Type equality: Nullable(Of Double) or an enum is not counted as numeric. The
        ' result differs from Table.columnIsNumeric for Byte, SByte and Decimal.
        Select Case dataType
            Case GetType([Byte]) ' 	1 	An unsigned byte. The unsigned value range is 0-255.
                Return True
            Case GetType(SByte) ' 	1 	A signed byte. The signed byte value range is -128-127.
                Return True
            Case GetType(Int16)  ' 	2 	An integral value whose signed range is -32,768 to 32,767.
                Return True
            Case GetType(UInt16) ' 	2 	An integral value whose unsigned range is 0 to 65,535.
                Return True
            Case GetType(Int32) ' 	4 	An integral value whose signed range is -2,147,483,648 to 2,147,483,647.
                Return True
            Case GetType(UInt32) ' 	4 	An integral value whose unsigned range is 0 to 4,294,967,295.
                Return True
            Case GetType(Int64) ' 	8 	An integral value whose signed range is -9,223,372,036,854,775,808 to 9,223,372,036,854,775,807.
                Return True
            Case GetType(UInt64) ' 	8 	An integral value whose unsigned range is 0 to 18,446,744,073,709,551,615.
                Return True
            Case GetType(Single) ' 	4 	A floating-point value whose range is -3.4028235E+38 to -1.401298E-45 for negative values, 1.401298E-45 to 3.4028235E+38 for positive values, and zero.
                Return True
            Case GetType(Double) ' 	8 	A floating-point value whose range is -1.79769313486231570E+308 to -4.94065645841246544E-324 for negative values, 4.94065645841246544E-324 to 1.79769313486231570E+308 for positive values, and 0.
                Return True
            Case GetType(Decimal) ' 	16 	A signed value with 0 to 28 places to the right of the decimal. Signed value range is +- 79,228,162,514,264,337,593,543,950,335.
                Return True
            Case GetType(Boolean) ' 	2 	
                Return False
            Case GetType(DateTime)
                Return False
            Case GetType(String)
                Return False
            Case GetType(Char)
                Return False
            Case Else
                Return False
        End Select

    End Function

    ''' <summary>
    ''' A value type, so assigning an IDpair copies both IDs instead of sharing them.
    ''' </summary>
    Structure IDpair
        Dim aID, bID As Integer
    End Structure

End Class
End Namespace
