' Runs an accounting close for the date in EndDate over one shared connection. CreateDataset opens
' it, then writes monthly balances from vouchers, then opening balances for the next accounting
' year, then per-department totals under the item in the acc3351 parameter. For Type "1" it then
' clears data, and finally it advances accYear and records accCloseDate. The private steps depend
' on CreateDataset having opened cnn, because their ExecuteNonQuery calls need an open connection.
' Each step returns an empty string on success, and the first non-empty result stops the chain.
Imports QBOSSIDAL
Imports System.Text

Public Class CSAccounting
    Inherits DataObject

    Dim objUti As New Utility
    ''' <summary>
    ''' Built from the inherited ConnectionString, so its server part is rewritten as DataObject
    ''' does; every step of one close shares it.
    ''' </summary>
    Dim cnn As New SqlClient.SqlConnection(ConnectionString)
    Dim dsAccounting As New DataSet
    Private mstrEndDate As String = "" '結帳日

    Private mstrType As String = ""
    Private _MessageList As StringBuilder

    Public Property EndDate() As String
        Get
            Return mstrEndDate
        End Get
        Set(ByVal Value As String)

            ' Any value that is not a date becomes the fixed far-future date below, so the
            ' procedures always receive a date-like @CloseDate.
            If IsDate(Value) = False Then
                mstrEndDate = "2070/12/31"
            Else
                mstrEndDate = Value
            End If
            mstrEndDate = Format(mstrEndDate, "Short Date")
        End Set

    End Property

    Public WriteOnly Property [Type]() As String
        Set(ByVal Value As String)
            mstrType = Value
        End Set
    End Property

    Function GetAccYear() As String

        Return objUti.GetParValue("accYear")

    End Function

    Function CreateDataset() As String

        Dim strResult As String = ""

        ' Read before any step runs; InsertYearBalance and InsertAddUpBalance read accYear again
        ' themselves and get the same value, because it is only advanced at the end.
        Dim CurrAccYear As String = GetAccYear()

        cnn.Open()

        ' Each step catches its own errors. A failed step's message is returned, and the later
        ' steps, the clearing and the new accYear are skipped; balances a failed step wrote are
        ' replaced when the close runs again.
        strResult = InsertMonBalance()
        If strResult = "" Then strResult = InsertYearBalance()
        If strResult = "" Then strResult = InsertAddUpBalance()

        If mstrType = "1" AndAlso strResult = "" Then
            strResult = ClearData()
        End If

        If strResult = "" Then
            ' Advanced only after every step succeeded, e.g. accYear "10" becomes "11", the year
            ' the opening balances were just written under; CInt throws on a non-numeric value,
            ' and nothing here catches it.
            objUti.CreateUpdateParValue("accYear", CStr(CInt(CurrAccYear) + 1))
            objUti.CreateUpdateParValue("accCloseDate", mstrEndDate)
        End If

        cnn.Close()

        Return strResult
    End Function

    ''' <summary>
    ''' Copies each row sp_SelectVoucherBal returns for the close date into the balance table
    ''' through sp_AccBalanceAddNew, keeping the row's own YY and MM as the period.
    ''' </summary>
    Private Function InsertMonBalance() As String
        Dim strResult As String = ""
        Dim cmdB As New SqlClient.SqlCommand("sp_AccBalanceAddNew", cnn)
        Dim cmdS As New SqlClient.SqlCommand("sp_SelectVoucherBal", cnn)
        Dim da As New SqlClient.SqlDataAdapter(cmdS)
        Dim ds As New DataSet
        Dim dv As DataView

        cmdB.CommandType = CommandType.StoredProcedure
        cmdS.CommandType = CommandType.StoredProcedure

        cmdS.Parameters.Add("@CloseDate", mstrEndDate)

        Try
            da.Fill(ds)
            If ds.Tables(0) Is Nothing Then Return ""

            dv = ds.Tables(0).DefaultView

            For i As Integer = 0 To dv.Count - 1
                ' One command is reused for every row, so its parameters must be cleared first, or
                ' each pass would add a second set with the same names.
                cmdB.Parameters.Clear()
                ' CStr and CDec throw on a DBNull column, which ends the loop; rows written before
                ' it stay written.
                cmdB.Parameters.Add("@Year", CStr(dv(i)("YY")))
                cmdB.Parameters.Add("@Mon", CStr(dv(i)("MM")))
                '傳票-複合-存入借貸金額
                cmdB.Parameters.Add("@ItemID", CStr(dv(i)("ItemID")))
                cmdB.Parameters.Add("@DepNo", CStr(dv(i)("DepNo")))
                cmdB.Parameters.Add("@DebitAMT", CDec(dv(i)("DAMT")))
                cmdB.Parameters.Add("@CreditAMT", CDec(dv(i)("CAMT")))
                cmdB.Parameters.Add("@Balance", CDec(dv(i)("Bal")))
                cmdB.ExecuteNonQuery()

            Next i
        Catch ex As Exception
            strResult = ex.Message
        End Try

        Return strResult
    End Function

    ''' <summary>
    ''' Writes next year's opening balances: every row from sp_GetYearBal goes under year accYear +
    ''' 1 and month "00" (accYear "10" gives "11"), keeping its item and department.
    ''' </summary>
    Private Function InsertYearBalance() As String
        Dim strResult As String = ""
        Dim cmdB As New SqlClient.SqlCommand("sp_AccBalanceAddNew", cnn)
        Dim cmdS As New SqlClient.SqlCommand("sp_GetYearBal", cnn)
        Dim da As New SqlClient.SqlDataAdapter(cmdS)
        Dim ds As New DataSet
        Dim dv As DataView

        Dim CurrAccYear As String = objUti.GetParValue("accYear")

        cmdB.CommandType = CommandType.StoredProcedure
        cmdS.CommandType = CommandType.StoredProcedure

        cmdS.Parameters.Add("@CloseDate", mstrEndDate)

        Try
            da.Fill(ds)
            If ds.Tables(0) Is Nothing Then Return ""

            dv = ds.Tables(0).DefaultView

            For i As Integer = 0 To dv.Count - 1
                cmdB.Parameters.Clear()
                cmdB.Parameters.Add("@Year", CStr(CInt(CurrAccYear) + 1))
                cmdB.Parameters.Add("@Mon", "00")
                cmdB.Parameters.Add("@ItemID", CStr(dv(i)("ItemID")))
                cmdB.Parameters.Add("@DepNo", CStr(dv(i)("DepNo")))
                cmdB.Parameters.Add("@DebitAMT", CDec(dv(i)("DAMT")))
                cmdB.Parameters.Add("@CreditAMT", CDec(dv(i)("CAMT")))
                cmdB.Parameters.Add("@Balance", CDec(dv(i)("Bal")))
                cmdB.ExecuteNonQuery()

            Next i
        Catch ex As Exception
            strResult = ex.Message
        End Try

        Return strResult
    End Function

    ''' <summary>
    ''' Same pattern as InsertYearBalance, but every row goes under the single item number stored in
    ''' acc3351, so rows differ only by department and amounts.
    ''' </summary>
    Private Function InsertAddUpBalance() As String
        Dim strResult As String = ""
        Dim cmdB As New SqlClient.SqlCommand("sp_AccBalanceAddNew", cnn)
        Dim cmdS As New SqlClient.SqlCommand("sp_GetAddUpBal", cnn)
        Dim da As New SqlClient.SqlDataAdapter(cmdS)
        Dim ds As New DataSet
        Dim dv As DataView

        Dim CurrAccYear As String = objUti.GetParValue("accYear")
        Dim Acc3351 As String = objUti.GetParValue("acc3351")

        cmdB.CommandType = CommandType.StoredProcedure
        cmdS.CommandType = CommandType.StoredProcedure

        cmdS.Parameters.Add("@CloseDate", mstrEndDate)

        Try
            da.Fill(ds)
            If ds.Tables(0) Is Nothing Then Return ""

            dv = ds.Tables(0).DefaultView

            For i As Integer = 0 To dv.Count - 1
                cmdB.Parameters.Clear()
                cmdB.Parameters.Add("@Year", CStr(CInt(CurrAccYear) + 1))
                cmdB.Parameters.Add("@Mon", "00")
                cmdB.Parameters.Add("@ItemID", Acc3351)
                cmdB.Parameters.Add("@DepNo", CStr(dv(i)("DepNo")))
                cmdB.Parameters.Add("@DebitAMT", CDec(dv(i)("DAMT")))
                cmdB.Parameters.Add("@CreditAMT", CDec(dv(i)("CAMT")))
                cmdB.Parameters.Add("@Balance", CDec(dv(i)("Bal")))
                cmdB.ExecuteNonQuery()

            Next i
        Catch ex As Exception
            strResult = ex.Message
        End Try

        Return strResult
    End Function

    ''' <summary>
    ''' CreateDataset calls this only for Type "1", and only after all three balance steps
    ''' succeeded.
    ''' </summary>
    Private Function ClearData() As String
        Dim strResult As String = ""
        Dim cmd As New SqlClient.SqlCommand("sp_ClearData", cnn)

        Try
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add("@CloseDate", mstrEndDate)
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            strResult = ex.Message
        End Try

        Return strResult
    End Function

    Protected Sub SetErrorMsg(ByVal messageText As String)
        _MessageList.Append(messageText)
    End Sub

End Class
