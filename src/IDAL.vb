Namespace SBPIDAL

    ''' <summary>
    ''' What a data access class offers its caller: load a DataSet, save its changes, read the
    ''' error text.
    ''' </summary>
    Public Interface IDAL
        Function CreateDataSet() As DataSet
        Function GetMessage(ByVal reset As Boolean) As String
        Function UpdateData(ByVal CurrDataSet As DataSet) As Boolean
    End Interface

End Namespace
