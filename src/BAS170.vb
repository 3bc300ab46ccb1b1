' Reads, numbers and saves BankAccount rows through one SqlDataAdapter kept in a field.
' CreateDataSet fills a dsBAS170 with accounts whose AccountID lies between the BegID and EndID
' bounds. The rows are joined to AccItem and Bank for ItemChineseName and BankAttribName. It then
' calls SetSqlCommand, which hangs insert, delete and update commands on the same adapter. Add,
' delete and modify requests all go through UpdateDataSet, which calls CreateDataSet to build the
' adapter when it is missing. AddAcccountID proposes the next AccountID, and CheckBankID asks a
' stored procedure about a BankID.
Imports System.Text
Imports System.Data.SqlClient
Public Class BAS170
    Inherits DALBase

    ''共同變數宣告
    Private sdaBAS170 As System.Data.SqlClient.SqlDataAdapter '設定DataSet的資料參考連接
    Private mStrBegID As String = ""                  '設定起始資料範圍的變數
    ''' <summary>
    ''' A lone Chr(255) default keeps the upper bound above IDs beginning with lower-coded
    ''' characters when no EndID is given.
    ''' </summary>
    Private mStrEndID As String = Chr(255)           '設定結束資料範圍的變數
    Private objUti As New Utility

    Public WriteOnly Property BegID() As String
        Set(ByVal Value As String)
            mStrBegID = Value
        End Set
    End Property
    Public WriteOnly Property EndID() As String
        Set(ByVal Value As String)
            ' Appending Chr(255) widens the bound to every ID that starts with the given value:
            ' EndID "A1" becomes "A1" & Chr(255), which under ordinary character ordering sorts
            ' above both "A1" and "A105".
            mStrEndID = Value & Chr(255)
        End Set
    End Property
    Public Overrides Function CreateDataSet() As DataSet
        Dim ds As New dsBAS170
        Dim sql As New StringBuilder
        sql.Remove(0, sql.Length)
        sql.Append("SELECT AccountID,BankAccount.BankID,AccountNo,BankAccount.ItemID,BankAddress,BankTEL,BankMan,BankAccount.Notes,StartBalance,EndBalance,SafeBalance,")
        ' BankAttribName and ItemChineseName come from the joined tables for display; the insert
        ' and update commands do not write them.
        sql.Append("Bank.BankAttribName,AccItem.ItemChineseName")
        sql.Append(" FROM BankAccount ")
        ' LEFT OUTER joins keep accounts whose ItemID or BankID has no match, with the looked-up
        ' names then NULL.
        sql.Append("LEFT  OUTER JOIN AccItem ON BankAccount.ItemID = AccItem.ItemID ")
        sql.Append("LEFT  OUTER JOIN Bank  ON BankAccount.BankID = Bank.BankID ")
        sql.Append("WHERE AccountID>=@BegID And AccountID<=@EndID ")
        sql.Append("ORDER BY AccountID;")
        ' Kept in the field so SetSqlCommand and UpdateDataSet reuse this adapter.
        sdaBAS170 = New SqlDataAdapter(sql.ToString, ConnectionString)
        With sdaBAS170.SelectCommand
            .Parameters.Add("@BegID", SqlDbType.VarChar, 10)
            .Parameters.Add("@EndID", SqlDbType.VarChar, 10)
            .Parameters("@BegID").Value = mStrBegID
            .Parameters("@EndID").Value = mStrEndID
        End With
        sdaBAS170.Fill(ds, "BankAccount")                         '填入dsBAS170.BankAccount資料表
        ' Runs after the adapter exists, because the write commands are assigned onto it.
        SetSqlCommand()
        Return ds
    End Function
    Protected Overrides Sub SetSqlCommand()
        ' The connection is open only while the commands are built; the adapter reopens it when
        ' Update executes them.
        Dim Cn As New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand
        Dim P As SqlParameter
        Dim sql As New StringBuilder
        Cn.Open()                                      '開啟連接
        sql.Remove(0, sql.Length)
        sql.Append("INSERT INTO BankAccount(AccountID,BankID,AccountNo,ItemID,BankAddress,BankTEL,BankMan,Notes,StartBalance,EndBalance,SafeBalance) ")
        sql.Append("VALUES (@AccountID,@BankID,@AccountNo,@ItemID,@BankAddress,@BankTEL,@BankMan,@Notes,@StartBalance,@EndBalance,@SafeBalance) ")
        cmd = New SqlCommand(sql.ToString, Cn)
        SetCmd(cmd)      '呼叫自訂的副程式SetCmd
        sdaBAS170.InsertCommand = cmd
        sql.Remove(0, sql.Length)
        cmd = New SqlCommand("DELETE FROM BankAccount WHERE AccountID = @AccountID", Cn)
        P = cmd.Parameters.Add("@AccountID", SqlDbType.VarChar, 10, "AccountID")
        ' Deleted rows keep only their Original values, so the key is taken from that version.
        P.SourceVersion = DataRowVersion.Original
        sdaBAS170.DeleteCommand = cmd
        ' AccountID is not in the SET list, so an update never changes an account's ID.
        sql.Append("UPDATE BankAccount SET BankID=@BankID,AccountNo=@AccountNo,ItemID=@ItemID,BankAddress=@BankAddress,BankTEL=@BankTEL,")
        sql.Append("BankMan=@BankMan,Notes=@Notes,StartBalance=@StartBalance,EndBalance=@EndBalance,SafeBalance=@SafeBalance ")
        sql.Append(" WHERE (AccountID = @OldAccountID)")
        cmd = New SqlCommand(sql.ToString, Cn)
        SetCmd(cmd)      '呼叫自訂的副程式SetCmd 
        ' @OldAccountID reads the key as it was loaded, so the WHERE clause matches the stored
        ' row.
        cmd.Parameters.Add(New SqlParameter("@OldAccountID", SqlDbType.VarChar, 10, ParameterDirection.Input, False, 0, 0, "AccountID", DataRowVersion.Original, Nothing))
        P.SourceVersion = DataRowVersion.Original
        sdaBAS170.UpdateCommand = cmd
        Cn.Close()    '關閉連接
    End Sub

    ''' <summary>
    ''' Parameters are bound by column name, so the adapter fills each one from the changed row; the
    ''' INSERT uses all eleven, and the UPDATE shares the same set.
    ''' </summary>
    Private Sub SetCmd(ByRef cmd As SqlCommand)
        cmd.Parameters.Add(New SqlParameter("@AccountID", SqlDbType.VarChar, 10, "AccountID"))
        cmd.Parameters.Add(New SqlParameter("@BankID", SqlDbType.VarChar, 8, "BankID"))
        cmd.Parameters.Add(New SqlParameter("@AccountNo", SqlDbType.VarChar, 30, "AccountNo"))
        cmd.Parameters.Add(New SqlParameter("@ItemID", SqlDbType.VarChar, 12, "ItemID"))
        cmd.Parameters.Add(New SqlParameter("@BankAddress", SqlDbType.VarChar, 100, "BankAddress"))
        cmd.Parameters.Add(New SqlParameter("@BankTEL", SqlDbType.VarChar, 20, "BankTEL"))
        cmd.Parameters.Add(New SqlParameter("@BankMan", SqlDbType.VarChar, 10, "BankMan"))
        cmd.Parameters.Add(New SqlParameter("@Notes", SqlDbType.VarChar, 200, "Notes"))
        cmd.Parameters.Add(New SqlParameter("@StartBalance", SqlDbType.Decimal, 13, "StartBalance"))
        cmd.Parameters.Add(New SqlParameter("@EndBalance", SqlDbType.Decimal, 13, "EndBalance"))
        cmd.Parameters.Add(New SqlParameter("@SafeBalance", SqlDbType.Decimal, 13, "SafeBalance"))
    End Sub
    Protected Overrides Sub AddDetailParameters(ByVal cmd As System.Data.SqlClient.SqlCommand)
    End Sub

    Protected Overrides Sub AddMasterParameters(ByVal cmd As System.Data.SqlClient.SqlCommand)
    End Sub
    Public Function AddAcccountID(ByVal strCriterial As String) As String
        Dim sCmd As SqlCommand
        Dim objUti As New Utility
        Dim Cn As New SqlConnection(ConnectionString)
        Dim sql As New StringBuilder
        Dim dr As SqlDataReader
        Dim strID As String = ""
        sql.Remove(0, sql.Length)
        sql.Append("SELECT MAX(AccountID) AS MaxID  From BankAccount  ")
        strCriterial = strCriterial.Trim()
        If strCriterial <> "" Then
            ' Only the trimmed criterion's length enters the SQL text; its value is bound as a
            ' parameter of that size.
            sql.Append("WHERE LEFT(AccountID," & strCriterial.Length.ToString & ")=@Criterial")
        End If
        Try
            Cn.Open()
            sCmd = New SqlCommand(sql.ToString, Cn)
            If strCriterial <> "" Then
                sCmd.Parameters.Add("@Criterial", SqlDbType.VarChar, strCriterial.Length).Value = strCriterial
            End If
            dr = sCmd.ExecuteReader()
            If dr.Read Then
                ' MAX yields NULL when nothing matches, leaving strID empty so the fallback
                ' applies.
                If Not TypeOf (dr.Item("MaxID")) Is System.DBNull Then
                    strID = CStr(dr.Item("MaxID")).Trim() '處理右邊空白
                    strID = objUti.AutoIncreseNo(strID)
                End If
            End If
            dr.Close()
        Catch ex As Exception
            ' Errors are recorded rather than thrown, so a fallback ID is still returned.
            SetErrorMsg(ex.Message)
        Finally
            Cn.Close()
        End Try
        If strID = "" Then
            If strCriterial = "" Then
                strID = "0001"
            Else
                strID = strCriterial
                strID = objUti.FullString(strID, 7)
            End If
        End If
        Return strID
    End Function

    ''' <summary>
    ''' Checks a BankID, not an AccountID, through sp_INVCheckBankID. It returns True when the
    ''' procedure returns 0, including a Nothing result that CInt turns into 0. Exceptions propagate
    ''' after the connection closes.
    ''' </summary>
    Public Function CheckBankID(ByVal CurrentID As String) As Boolean
        Dim sCmd As SqlCommand
        Dim Cn As New SqlConnection(ConnectionString)
        sCmd = New SqlCommand("sp_INVCheckBankID", Cn)
        Cn.Open()
        sCmd.CommandType = Data.CommandType.StoredProcedure
        sCmd.Parameters.Add("@BankID", SqlDbType.VarChar, 8)
        sCmd.Parameters("@BankID").Value = CurrentID
        Try
            CheckBankID = (CInt(sCmd.ExecuteScalar) = 0)
        Finally
            Cn.Close()
        End Try
    End Function

#Region "DataSet更新資料"
    ''' <summary>
    ''' 新增資料
    ''' </summary>
    ''' <param name="inDS">傳入的DataSet</param>
    ''' <returns>執行結果</returns>
    ''' <remarks></remarks>
    Protected Overrides Function RunAddData(ByRef inDS As DataSet) As Boolean
        Try
            RunAddData = UpdateDataSet(inDS)
        Catch ex As Exception
            SetErrorMsg(ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' 刪除資料
    ''' </summary>
    ''' <param name="inDS">傳入的DataSet</param>
    ''' <returns>執行結果</returns>
    ''' <remarks></remarks>
    Protected Overrides Function RunDeleteData(ByRef inDS As DataSet) As Boolean
        Try
            RunDeleteData = UpdateDataSet(inDS)
        Catch ex As Exception
            SetErrorMsg(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 修改資料
    ''' </summary>
    ''' <param name="inDS">傳入的DataSet</param>
    ''' <returns>執行結果</returns>
    ''' <remarks></remarks>
    Protected Overrides Function RunModifyData(ByRef inDS As DataSet) As Boolean
        Try
            RunModifyData = UpdateDataSet(inDS)
        Catch ex As Exception
            SetErrorMsg(ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' 更新資料
    ''' </summary>
    ''' <param name="inDS">傳入的DataSet</param>
    ''' <returns>執行結果</returns>
    ''' <remarks></remarks>
    Protected Overrides Function UpdateDataSet(ByRef inDS As DataSet) As Boolean
        ' Returning Nothing from a Boolean function yields False.
        If inDS Is Nothing Then Return Nothing
        Dim tableName As String = "BankAccount"

        UpdateDataSet = False
        Try
            ' CreateDataSet builds the adapter and its commands but also runs its SELECT; its
            ' DataSet is discarded here.
            If sdaBAS170 Is Nothing Then CreateDataSet()
            ' Only the BankAccount table is written. Each row's RowState picks the insert, update
            ' or delete command, so the three Run*Data wrappers can share this call.
            sdaBAS170.Update(inDS, tableName)
            Return True
        Catch objSQLExc As SqlException
            ' A SqlException also reports its error number; on any failure the result stays False.
            SetErrorMsg(objSQLExc.Message, objSQLExc.Number)
        Catch ex As Exception
            SetErrorMsg(ex.Message)
        End Try
    End Function
#End Region
    Public Overrides Function CheckDuplicate(ByVal xValue As String) As Boolean
        Return objUti.RunCheckDuplicate("BankAccount", xValue)
    End Function
End Class
