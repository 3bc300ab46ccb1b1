' Reads, numbers and saves rows of the Bank table through one SqlDataAdapter held in a field.
' CreateDataSet fills a dsBAS160 with rows whose BankID lies between the BegID and EndID bounds,
' optionally filtered by a substring of BankAttribName. It then calls SetSqlCommand, which
' attaches insert, delete and update commands to that same adapter. The Run*Data methods all route
' through UpdateDataSet, which needs the adapter, so it calls CreateDataSet first if the adapter
' is missing. AddBankID proposes the next ID, and CheckBankID asks a stored procedure about an ID.
Imports System.Text
Imports System.Data.SqlClient
Public Class BAS160
    Inherits DALBase

    ''共同變數宣告
    Private sdaBAS160 As System.Data.SqlClient.SqlDataAdapter '設定DataSet的資料參考連接
    Private mStrBegID As String = ""                  '設定起始資料範圍的變數
    ''' <summary>
    ''' Defaults to a single Chr(255) so that, with no EndID set, the upper bound sits above IDs
    ''' beginning with lower-coded characters.
    ''' </summary>
    Private mStrEndID As String = Chr(255)           '設定結束資料範圍的變數
    Private mStrBankAttribName As String = ""
    Private objUti As New Utility

    Public WriteOnly Property BegID() As String
        Set(ByVal Value As String)
            mStrBegID = Value
        End Set
    End Property
    Public WriteOnly Property EndID() As String
        Set(ByVal Value As String)
            ' Chr(255) is appended so IDs that start with the given value stay inside the range;
            ' for example EndID "12" becomes "12" & Chr(255), which under ordinary character
            ' ordering sorts above both "12" and "1205".
            mStrEndID = Value & Chr(255)
        End Set
    End Property
    Public WriteOnly Property BankAttribName() As String
        Set(ByVal Value As String)
            mStrBankAttribName = Value
        End Set
    End Property
    Public Overrides Function CreateDataSet() As DataSet
        Dim ds As New dsBAS160
        Dim sql As New StringBuilder
        sql.Remove(0, sql.Length)
        sql.Append("SELECT * FROM Bank ")
        sql.Append("WHERE BankID>=@BegID And BankID<=@EndID ")
        ' The LIKE clause is added only when a name filter was given; the value is wrapped in %
        ' below so it matches anywhere in BankAttribName.
        If mStrBankAttribName <> "" Then
            sql.Append("AND BankAttribName LIKE @BankAttribName ")
        End If
        sql.Append("ORDER BY BankID;")
        ' Kept in the field because SetSqlCommand and UpdateDataSet reuse this adapter to write
        ' changes back.
        sdaBAS160 = New SqlDataAdapter(sql.ToString, ConnectionString)
        With sdaBAS160.SelectCommand
            .Parameters.Add("@BegID", SqlDbType.VarChar, 8)
            .Parameters.Add("@EndID", SqlDbType.VarChar, 8)
            .Parameters.Add("@BankAttribName", SqlDbType.VarChar, 102)
            .Parameters("@BegID").Value = mStrBegID
            .Parameters("@EndID").Value = mStrEndID
            .Parameters("@BankAttribName").Value = "%" & mStrBankAttribName & "%"
        End With
        sdaBAS160.Fill(ds, "Bank")                         '填入dsBAS160.Bank資料表
        ' Must follow the creation of sdaBAS160, since SetSqlCommand assigns its commands onto it.
        SetSqlCommand()
        Return ds
    End Function
    Protected Overrides Sub SetSqlCommand()
        ' The connection is open only while the commands are built; SqlDataAdapter.Update reopens
        ' this shared connection when it runs them.
        Dim Cn As New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand
        Dim P As SqlParameter
        Dim sql As New StringBuilder
        Cn.Open()                                      '開啟連接
        sql.Remove(0, sql.Length)
        sql.Append("INSERT INTO Bank(BankID, BankAttribName, BankName) ")
        sql.Append("VALUES (@BankID, @BankAttribName, @BankName) ")
        cmd = New SqlCommand(sql.ToString, Cn)
        SetCmd(cmd)      '呼叫自訂的副程式SetCmd
        sdaBAS160.InsertCommand = cmd
        sql.Remove(0, sql.Length)
        cmd = New SqlCommand("DELETE FROM Bank WHERE BankID = @BankID", Cn)
        P = cmd.Parameters.Add("@BankID", SqlDbType.VarChar, 8, "BankID")
        ' Deleted rows expose only their Original version, so the key is read from it.
        P.SourceVersion = DataRowVersion.Original
        sdaBAS160.DeleteCommand = cmd
        sql.Append("UPDATE Bank SET BankID = @BankID, BankAttribName = @BankAttribName, BankName = @BankName ")
        sql.Append("WHERE (BankID = @OldBankID)")
        cmd = New SqlCommand(sql.ToString, Cn)
        SetCmd(cmd)      '呼叫自訂的副程式SetCmd 
        ' @OldBankID takes the key as it was loaded, so an edit that changes BankID still locates
        ' the stored row, while @BankID from SetCmd writes the new value.
        cmd.Parameters.Add(New SqlParameter("@OldBankID", SqlDbType.VarChar, 8, ParameterDirection.Input, False, 0, 0, "BankID", DataRowVersion.Original, Nothing))
        P.SourceVersion = DataRowVersion.Original
        sdaBAS160.UpdateCommand = cmd
        Cn.Close()    '關閉連接
    End Sub

    ''' <summary>
    ''' Each parameter is tied to a same-named column, so the adapter fills it from each changed
    ''' row's current value; insert and update share this set.
    ''' </summary>
    Private Sub SetCmd(ByRef cmd As SqlCommand)
        cmd.Parameters.Add(New SqlParameter("@BankID", SqlDbType.VarChar, 8, "BankID"))
        cmd.Parameters.Add(New SqlParameter("@BankAttribName", SqlDbType.VarChar, 100, "BankAttribName"))
        cmd.Parameters.Add(New SqlParameter("@BankName", SqlDbType.VarChar, 100, "BankName"))
    End Sub
    Protected Overrides Sub AddDetailParameters(ByVal cmd As System.Data.SqlClient.SqlCommand)
    End Sub
    Protected Overrides Sub AddMasterParameters(ByVal cmd As System.Data.SqlClient.SqlCommand)
    End Sub
    Public Function AddBankID(ByVal strCriterial As String) As String
        Dim sCmd As SqlCommand
        Dim objUti As New Utility
        Dim Cn As New SqlConnection(ConnectionString)
        Dim sql As New StringBuilder
        Dim dr As SqlDataReader
        Dim strID As String = ""
        sql.Remove(0, sql.Length)
        sql.Append("SELECT MAX(BankID) AS MaxID  From Bank  ")
        strCriterial = strCriterial.Trim()
        If strCriterial <> "" Then
            ' Only the length is spliced into the SQL text; the criterion itself is bound as a
            ' parameter sized to that length.
            sql.Append("WHERE LEFT(BankID," & strCriterial.Length.ToString & ")=@Criterial")
        End If
        Try
            Cn.Open()
            sCmd = New SqlCommand(sql.ToString, Cn)
            If strCriterial <> "" Then
                sCmd.Parameters.Add("@Criterial", SqlDbType.VarChar, strCriterial.Length).Value = strCriterial
            End If
            dr = sCmd.ExecuteReader()
            If dr.Read Then
                ' MAX returns NULL when no row matches, which leaves strID empty for the fallback.
                If Not TypeOf (dr.Item("MaxID")) Is System.DBNull Then
                    strID = CStr(dr.Item("MaxID")).Trim() '處理右邊空白
                    strID = objUti.AutoIncreseNo(strID)
                End If
            End If
            dr.Close()
        Catch ex As Exception
            ' Errors are recorded, not thrown, so the caller still receives a fallback ID.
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
    ''' Returns True when sp_INVCheckBankID returns 0 for the ID; a Nothing result also converts to
    ''' 0 under CInt. If the call throws, the connection is closed and the exception propagates.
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
        ' Nothing converts to False for this Boolean result.
        If inDS Is Nothing Then Return Nothing
        Dim tableName As String = "Bank"

        UpdateDataSet = False
        Try
            ' CreateDataSet both builds the adapter and runs its SELECT; the DataSet it returns is
            ' not used here.
            If sdaBAS160 Is Nothing Then CreateDataSet()
            ' The adapter chooses insert, update or delete per row from its RowState, which is why
            ' RunAddData, RunDeleteData and RunModifyData all call this same method.
            sdaBAS160.Update(inDS, tableName)
            Return True
        Catch objSQLExc As SqlException
            ' SQL errors pass their error number along with the message; any error leaves the
            ' result False.
            SetErrorMsg(objSQLExc.Message, objSQLExc.Number)
        Catch ex As Exception
            SetErrorMsg(ex.Message)
        End Try
    End Function
#End Region
    Public Overrides Function CheckDuplicate(ByVal xValue As String) As Boolean
        Return objUti.RunCheckDuplicate("Bank", xValue)
    End Function
End Class
