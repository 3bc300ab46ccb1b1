Namespace Global.QBOSSIDAL

    ''' <summary>
    ''' The contract of the data classes: DALBase implements it for every master-data class.
    ''' </summary>
    Public Interface IDAL
        Function CreateDataSet() As DataSet
        Function CheckDuplicate(ByVal xValue As String) As Boolean
        Function UpdateData(ByVal CurrDataSet As DataSet) As Boolean
        Function GetMessage(ByVal reset As Boolean) As String
    End Interface

End Namespace
