''' <summary>
''' Code helpers for Product.AddProductID.
''' </summary>
Public Class Utility

    '--------------------------------------------------------------------------------
    ' 編號自動加一: the number at the end of the code goes up by one and keeps its width
    '--------------------------------------------------------------------------------
    Public Function AutoIncreseNo(ByVal strNo As String) As String
        Dim iStart As Integer = strNo.Length
        Do While iStart > 0 AndAlso Char.IsDigit(strNo.Chars(iStart - 1))
            iStart -= 1
        Loop
        If iStart = strNo.Length Then Return strNo & "1"

        Dim strDigits As String = strNo.Substring(iStart)
        Return strNo.Substring(0, iStart) & (CDec(strDigits) + 1).ToString.PadLeft(strDigits.Length, "0"c)
    End Function

    '--------------------------------------------------------------------------------
    ' 右補"0"至指定長度
    '--------------------------------------------------------------------------------
    Public Function FullString(ByVal strText As String, ByVal iLength As Integer) As String
        Return strText.PadRight(iLength, "0"c)
    End Function

End Class
