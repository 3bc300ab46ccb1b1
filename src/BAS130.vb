' Loads accounting records and their detail lines from SQL Server into one typed DataSet, and
' writes edits from that DataSet back to the database. CreateDataSet fills the master and detail
' tables through two adapters, using the ID range and name filter set through the write-only
' properties. It links the two tables with a relation on RecordID, then calls SetSqlCommand to
' give both adapters their insert, update and delete commands. The save methods reuse those
' adapters, so CreateDataSet must run before any of them. Saves write master before detail, and
' deletes remove detail before master.
Imports System.data
Imports System.Data.SqlClient
Imports System.Text

Public Class BAS130
    Inherits DALBase
    ''' <summary>
    ''' Created in CreateDataSet and reused by every save method, so they stay Nothing until a
    ''' DataSet has been built.
    ''' </summary>
    Private sdaMaster As SqlDataAdapter
    Private sdaDetail As SqlDataAdapter
    Private Const MasterTableName As String = "AccRecord"
    Private Const DetailTableName As String = "AccRecordDetail"
    Private mStrBegID As String = ""
    ''' <summary>
    ''' Default upper bound when EndID is never set.
    ''' </summary>
    Private mStrEndID As String = Chr(255)
    Private mStrName As String = ""
    Private objUti As New Utility

    WriteOnly Property BegID() As String
        Set(ByVal Value As String)
            mStrBegID = Value
        End Set
    End Property
    WriteOnly Property EndID() As String
        Set(ByVal Value As String)
            ' The appended Chr(255) makes the bound compare above the given ID itself. For
            ' example, "0005" becomes "0005" & Chr(255), so RecordID "0005" still satisfies
            ' RecordID <= @EndID.
            mStrEndID = Value & Chr(255)
        End Set
    End Property
    WriteOnly Property Name1() As String
        Set(ByVal Value As String)
            mStrName = Value
        End Set
    End Property
    Public Overrides Function CreateDataSet() As DataSet
        Dim myDataSet As New dsBAS130 '建立DataSet容器
        Dim myDTMaster As DataTable '/* 建立資料表類別的容器 */
        Dim myDTDetail As DataTable
        Dim strMasterChildName As String
        Dim strMasterChildFieldName As String
        Dim mymasterDetailDataRelation As DataRelation
        Dim strSQL As New StringBuilder '/* 建立字串型別的容器 */

        '讀取AccRecord的所有資料置DataAdapter中, 再將與DataTable的結構同化
        strSQL.Remove(0, strSQL.Length) '清空字串內容
        strSQL.Append("select * from AccRecord ")
        strSQL.Append(" WHERE RecordID >=@BegID And RecordID <=@EndID ")
        ' The name filter is only added when a name was given; otherwise every record in the ID
        ' range is returned.
        If mStrName <> "" Then
            strSQL.Append(" AND RecordName LIKE @Name1 ")
        End If
        strSQL.Append(" ORDER BY RecordID;")
        sdaMaster = New SqlDataAdapter(strSQL.ToString, ConnectionString)
        With sdaMaster.SelectCommand.Parameters
            .Add("@BegID", SqlDbType.VarChar, 10).Value = mStrBegID
            .Add("@EndID", SqlDbType.VarChar, 10).Value = mStrEndID
            ' This parameter is added even when the SQL has no @Name1, where it is simply not
            ' referenced. The value is wrapped in % so the match can fall anywhere in RecordName,
            ' e.g. "rent" becomes "%rent%".
            .Add("@Name1", SqlDbType.NVarChar, 22).Value = "%" & mStrName & "%"
        End With
        sdaMaster.Fill(myDataSet, MasterTableName) '將所有的資料讀入容器內

        '讀取AccRecordDetail的所有資料置DataAdapter中, 再將與DataTable的結構同化
        strSQL.Remove(0, strSQL.Length) '清空字串內容
        strSQL.Append("SELECT AccRecordDetail.*,Department.DepName,AccItem.ItemChineseName FROM AccRecordDetail ")
        ' The join to AccRecord lets the detail rows be filtered by the same ID range and
        ' RecordName as the master rows, so every detail row loaded has its parent loaded too.
        strSQL.Append(" INNER JOIN AccRecord ON AccRecord.RecordID = AccRecordDetail.RecordID ")
        ' Left joins keep detail lines whose DepNo or ItemID has no match, with DepName or
        ' ItemChineseName left null.
        strSQL.Append(" LEFT  OUTER JOIN Department ON AccRecordDetail.DepNo = Department.DepNo ")
        strSQL.Append(" LEFT  OUTER JOIN AccItem ON AccRecordDetail.ItemID = AccItem.ItemID ")
        strSQL.Append(" WHERE AccRecord.RecordID >=@BegID And AccRecord.RecordID <=@EndID ")
        If mStrName <> "" Then
            strSQL.Append(" AND RecordName LIKE @Name1 ")
        End If
        strSQL.Append(" ORDER BY AccRecordDetail.RecordID,AccRecordDetail.SEQ;")
        sdaDetail = New SqlDataAdapter(strSQL.ToString, ConnectionString)
        With sdaDetail.SelectCommand.Parameters
            .Add("@BegID", SqlDbType.VarChar, 10).Value = mStrBegID
            .Add("@EndID", SqlDbType.VarChar, 10).Value = mStrEndID
            .Add("@Name1", SqlDbType.NVarChar, 22).Value = "%" & mStrName & "%"
        End With
        sdaDetail.Fill(myDataSet, DetailTableName) '將所有的資料讀入容器內

        myDTMaster = myDataSet.Tables(MasterTableName)
        myDTDetail = myDataSet.Tables(DetailTableName)

        '準備設定父子關聯
        strMasterChildFieldName = "RecordID" '關聯Field
        strMasterChildName = "MasterDetail" '關聯名稱
        ' Relates master and detail on RecordID under the name "MasterDetail", so each AccRecord
        ' row can reach its AccRecordDetail rows.
        mymasterDetailDataRelation = CreateDataRelation(myDTMaster, myDTDetail, strMasterChildFieldName, strMasterChildName) '設定關聯物件

        '將關聯性加入資料集, 再重新讀取詳細檔
        myDataSet.Relations.Add(mymasterDetailDataRelation)
        ' Runs the detail query a second time, now with the table name "AccRecord.MasterDetail".
        sdaDetail.Fill(myDataSet, "AccRecord.MasterDetail")
        ' Must run after both adapters exist, because SetSqlCommand assigns commands to sdaMaster
        ' and sdaDetail.
        SetSqlCommand()

        CreateDataSet = myDataSet
    End Function
    Protected Overrides Sub SetSqlCommand()
        Dim strSQl As New StringBuilder '設定SQL, 先假設所有資料庫前置名稱都相同
        ' One connection object is shared by all six commands. It is closed again at the end, so
        ' each adapter Update opens and closes it itself.
        Dim xConn As New SqlConnection(ConnectionString) '設定共用之資料庫
        Dim xcmd As SqlCommand

        xConn.Open() '開啟一個共用的資料庫連線

        '設定主檔的新增指令參數
        strSQl.Remove(0, strSQl.Length)
        strSQl.Append("INSERT INTO AccRecord(RecordID,RecordName,VoucherType)")
        strSQl.Append(" VALUES (@RecordID,@RecordName,@VoucherType) ")
        xcmd = New SqlCommand(strSQl.ToString, xConn)
        AddMasterParameters(xcmd)
        sdaMaster.InsertCommand = xcmd

        '設定主檔的刪除指令參數
        strSQl.Remove(0, strSQl.Length)
        ' Deletes by the Original RecordID, because a deleted row has no Current version to read
        ' the key from.
        strSQl.Append("DELETE FROM AccRecord Where RecordID=@RecordID")
        xcmd = New SqlCommand(strSQl.ToString, xConn)
        xcmd.Parameters.Add("@RecordID", SqlDbType.VarChar, 4, "RecordID")
        xcmd.Parameters("@RecordID").SourceVersion = DataRowVersion.Original
        sdaMaster.DeleteCommand = xcmd

        '設定主檔的修改指令參數
        strSQl.Remove(0, strSQl.Length)
        strSQl.Append("UPDATE AccRecord set ")
        ' RecordID is not in the SET list, so the @RecordID parameter added by AddMasterParameters
        ' is not referenced by this statement.
        strSQl.Append("RecordName=@RecordName,VoucherType=@VoucherType")
        strSQl.Append(" Where RecordID=@oldID")
        xcmd = New SqlCommand(strSQl.ToString, xConn)
        AddMasterParameters(xcmd)
        ' @oldID reads the Original RecordID, so the WHERE clause finds the row by the key it was
        ' loaded with.
        xcmd.Parameters.Add(New SqlParameter("@oldID", SqlDbType.VarChar, 4, ParameterDirection.Input, False, 0, 0, "RecordID", DataRowVersion.Original, Nothing))
        sdaMaster.UpdateCommand = xcmd

        '設定明細檔的新增指令參數
        strSQl.Remove(0, strSQl.Length)
        strSQl.Append("INSERT INTO AccRecordDetail(RecordID,SEQ,ItemID,DepNo,Notes,DAmount,CAmount)")
        strSQl.Append(" VALUES (@RecordID,@SEQ,@ItemID,@DepNo,@Notes,@DAmount,@CAmount) ")
        xcmd = New SqlCommand(strSQl.ToString, xConn)
        AddDetailParameters(xcmd)
        sdaDetail.InsertCommand = xcmd

        '設定明細檔的刪除指令參數
        strSQl.Remove(0, strSQl.Length) '清空字串內容
        ' Detail rows are keyed by RecordID plus SEQ. Both values come from the Original version,
        ' as in the master delete.
        strSQl.Append("DELETE FROM AccRecordDetail Where RecordID=@RecordID and SEQ=@SEQ")
        xcmd = New SqlCommand(strSQl.ToString, xConn)
        xcmd.Parameters.Add("@RecordID", SqlDbType.VarChar, 4, "RecordID")
        xcmd.Parameters.Add("@SEQ", SqlDbType.Int, 4, "SEQ")

        xcmd.Parameters("@RecordID").SourceVersion = DataRowVersion.Original
        xcmd.Parameters("@SEQ").SourceVersion = DataRowVersion.Original
        sdaDetail.DeleteCommand = xcmd

        '設定明細檔的修改指令參數
        strSQl.Remove(0, strSQl.Length) '清空字串內容
        strSQl.Append("UPDATE AccRecordDetail set ")
        strSQl.Append("DepNo=@DepNo,ItemID=@ItemID,Notes=@Notes,DAmount=@DAmount,CAmount=@CAmount")
        strSQl.Append(" Where RecordID=@oldID and SEQ=@oldSEQ")
        xcmd = New SqlCommand(strSQl.ToString, xConn)
        AddDetailParameters(xcmd)
        xcmd.Parameters.Add(New SqlParameter("@oldID", SqlDbType.VarChar, 4, ParameterDirection.Input, False, 0, 0, "RecordID", DataRowVersion.Original, Nothing))
        ' The Original SEQ goes with the Original RecordID so the row is found by its key as
        ' loaded.
        xcmd.Parameters.Add(New SqlParameter("@oldSEQ", SqlDbType.Int, 4, ParameterDirection.Input, False, 0, 0, "SEQ", DataRowVersion.Original, Nothing))
        sdaDetail.UpdateCommand = xcmd
        xConn.Close() '關閉共用之資料庫連線
    End Sub
    ''' <summary>
    ''' Shared by the master INSERT and UPDATE commands. Each parameter is bound to the DataTable
    ''' column of the same name.
    ''' </summary>
    Protected Overrides Sub AddMasterParameters(ByVal cmd As System.Data.SqlClient.SqlCommand)
        cmd.Parameters.Add(New SqlParameter("@RecordID", SqlDbType.VarChar, 4, "RecordID"))
        cmd.Parameters.Add(New SqlParameter("@RecordName", SqlDbType.VarChar, 50, "RecordName"))
        cmd.Parameters.Add(New SqlParameter("@VoucherType", SqlDbType.VarChar, 1, "VoucherType"))
    End Sub
    Protected Overrides Sub AddDetailParameters(ByVal cmd As System.Data.SqlClient.SqlCommand)
        cmd.Parameters.Add(New SqlParameter("@RecordID", SqlDbType.VarChar, 4, "RecordID"))
        cmd.Parameters.Add(New SqlParameter("@SEQ", SqlDbType.Int, 4, "SEQ"))
        cmd.Parameters.Add(New SqlParameter("@ItemID", SqlDbType.VarChar, 12, "ItemID"))
        cmd.Parameters.Add(New SqlParameter("@DepNo", SqlDbType.VarChar, 10, "DepNo"))
        cmd.Parameters.Add(New SqlParameter("@Notes", SqlDbType.VarChar, 200, "Notes"))
        ' The constructor arguments here set precision 28 and scale 0 and read the Current row
        ' value.
        cmd.Parameters.Add(New SqlParameter("@DAmount", SqlDbType.Decimal, 13, ParameterDirection.Input, False, 28, 0, "DAmount", DataRowVersion.Current, Nothing))
        cmd.Parameters.Add(New SqlParameter("@CAmount", SqlDbType.Decimal, 13, ParameterDirection.Input, False, 28, 0, "CAmount", DataRowVersion.Current, Nothing))
    End Sub
    ''' <summary>
    ''' Returns the next RecordID, based on the largest RecordID already stored.
    ''' </summary>
    Function AddID(ByVal strCriterial As String) As String
        'strCriterial='0001' return='0002'
        Dim strSQL As New StringBuilder
        Dim sdrResult As SqlDataReader
        Dim xCmd As SqlCommand
        Dim xConn As New SqlConnection(ConnectionString)
        Dim objUti As New Utility
        Dim mId As String = ""

        '先查出目前檔案裡面最大的RecordID
        strSQL.Remove(0, strSQL.Length) 'Clear string() content
        strSQL.Append("SELECT MAX(RecordID) AS MaxID  From AccRecord  ")
        ' strCriterial is only used when no ID can be derived from the table.
        strCriterial = strCriterial.Trim()
        Try
            xConn.Open()
            xCmd = New SqlCommand(strSQL.ToString, xConn) '與其中的sring, connection發生關係
            ' CloseConnection closes the connection as soon as the reader is closed. The Finally
            ' block also closes it, which covers the case where an exception is thrown.
            sdrResult = xCmd.ExecuteReader(CommandBehavior.CloseConnection) '執行這個SQL指令
            If sdrResult.Read Then
                ' MAX returns NULL on an empty table, which leaves mId blank and sends control to
                ' the fallback below.
                If Not (TypeOf (sdrResult.Item("MaxID")) Is DBNull) Then
                    mId = CType(sdrResult.Item("MaxID"), String).Trim()
                    'Convert String() to Integer,increase it,and convert from Integer to String() 
                    mId = objUti.AutoIncreseNo(mId)
                End If
            End If
            sdrResult.Close() '關閉Reader
        Catch objException As Exception
            ' A query error is recorded but not rethrown. mId stays blank and the fallback still
            ' produces a value.
            SetErrorMsg(objException.Message)
        Finally
            xConn.Close() '關閉連線
        End Try

        ' Fallback when the table is empty or the query failed. With a blank criterion the result
        ' is "0001"; otherwise the trimmed criterion is passed through FullString with length 4.
        If mId = "" Then
            If strCriterial = "" Then
                mId = "0001"
            Else
                mId = strCriterial
                mId = objUti.FullString(mId, 4)
            End If
        End If

        Return mId
    End Function
    Protected Overrides Function RunAddData(ByRef inDS As System.Data.DataSet) As Boolean
        Try
            ' Inserts and modifications share the same path: master first, then detail.
            RunAddData = UpdateDataSet(inDS)
        Catch objException As Exception
            SetErrorMsg(objException.Message)
            RunAddData = False
        End Try
    End Function

    Protected Overrides Function RunDeleteData(ByRef inDS As System.Data.DataSet) As Boolean
        Try
            '先刪除明細檔,再刪除主檔
            If Not (inDS.Tables(DetailTableName).GetChanges Is Nothing) Then
                sdaDetail.Update(inDS, DetailTableName)
            End If
            If Not (inDS.Tables(MasterTableName).GetChanges Is Nothing) Then
                sdaMaster.Update(inDS, MasterTableName)
            End If
        Catch objException As Exception
            SetErrorMsg(objException.Message)
            Return False
        End Try
        Return True
    End Function
    Protected Overrides Function RunModifyData(ByRef inDS As System.Data.DataSet) As Boolean
        Try
            RunModifyData = UpdateDataSet(inDS)
        Catch objException As Exception
            SetErrorMsg(objException.Message)
            RunModifyData = False
        End Try
    End Function

    Protected Overrides Function UpdateDataSet(ByRef inDS As System.Data.DataSet) As Boolean
        ' When inDS is Nothing the function returns its default value, False, without touching the
        ' database.
        If Not (inDS Is Nothing) Then
            Try
                '先新增、修改主檔,再新增、修改明細檔
                If Not (inDS.Tables(MasterTableName).GetChanges Is Nothing) Then
                    ' The master is saved before the detail so a newly inserted parent exists
                    ' before its detail rows are inserted.
                    sdaMaster.Update(inDS, MasterTableName)
                End If
                If Not (inDS.Tables(DetailTableName).GetChanges Is Nothing) Then
                    sdaDetail.Update(inDS, DetailTableName)
                End If
                UpdateDataSet = True
            Catch objException As Exception
                SetErrorMsg(objException.Message)
                UpdateDataSet = False
            End Try
        End If
    End Function
    Public Function UpdateMaster(ByRef inDS As DataSet) As Boolean
        Dim dtblMaster As DataTable
        Dim intReturn As Integer
        Try
            dtblMaster = inDS.Tables(MasterTableName)
            If Not dtblMaster Is Nothing Then
                ' Only the master table is sent; pending detail changes are left untouched.
                intReturn = sdaMaster.Update(dtblMaster)
            End If
            ' True only if at least one master row was affected. A missing table leaves intReturn
            ' at 0, giving False. After an exception the message is recorded and the function
            ' returns its default, False.
            UpdateMaster = (intReturn > 0)
        Catch objException As Exception
            SetErrorMsg(objException.Message)
        End Try
    End Function
    Public Overrides Function CheckDuplicate(ByVal xValue As String) As Boolean
        ' The duplicate check is delegated to Utility and run against the AccRecord table.
        Return objUti.RunCheckDuplicate(MasterTableName, xValue)
    End Function
End Class
