<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Writes and reads the tests' rows through the SQL Server stand-in, as the library does.
''' </summary>
Module Db

    Public Function Query(ByVal strSql As String, ByVal ParamArray values As Object()) As DataTable
        Dim sda As New SqlDataAdapter(strSql, New DataObject().ConnectionString)
        For i As Integer = 0 To values.Length - 1
            sda.SelectCommand.Parameters.AddWithValue("@p" & i, values(i))
        Next
        Dim dt As New DataTable
        sda.Fill(dt)
        Return dt
    End Function

    Public Sub Insert(ByVal strTable As String, ByVal ParamArray values As Object())
        Query("INSERT INTO " & strTable & " VALUES (" & String.Join(", ", values.Select(Function(value, i) "@p" & i)) & ")", values)
    End Sub

End Module
