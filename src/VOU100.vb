' Loads voucher headers from AccVoucher and their lines from AccVoucherDetail into a dsVOU100,
' using a voucher ID range, a date range and an optional type. It relates the two tables on
' VoucherID and writes changes back through two adapters. CreateDataSet must run before any save
' method, because it creates the adapters and then calls SetSqlCommand to give them their insert,
' update and delete commands. Adds and edits save headers before lines, while deletes remove lines
' before headers. AddID works out the next voucher number from a date-based prefix. GetProfile
' hands out one shared instance.
Imports System
Imports System.Text
Imports System.Data.SqlClient

Public Class VOU100
    Inherits DALBase

#Region " 類別變數宣告 "
    Private sdaMaster As SqlDataAdapter
    Private sdaDetail As SqlDataAdapter

    Private Const MasterTableName As String = "AccVoucher"
    Private Const DetailTableName As String = "AccVoucherDetail"
#End Region

#Region "屬性設定"
    Private mStrBegID As String = ""                                '起值
    Private mStrEndID As String = Chr(255)                              '迄值
    Private mstrBegDate As String = "1911/1/1"
    Private mstrEndDate As String = "9999/12/31"
    Private mStrType As String = ""
#End Region

    Private objUti As New Utility
    ''' <summary>
    ''' Created on the first GetProfile call and then reused, so property values and the adapters
    ''' built by CreateDataSet carry over between callers.
    ''' </summary>
    Private Shared MyProfile As VOU100

    Public Shared Function GetProfile() As VOU100
        If MyProfile Is Nothing Then
            MyProfile = New VOU100
        End If
        Return MyProfile
    End Function

    Public WriteOnly Property BegID() As String
        Set(ByVal Value As String)
            mStrBegID = Value
        End Set
    End Property

    Public WriteOnly Property EndID() As String
        Set(ByVal Value As String)
            ' Chr(255) is appended so that IDs which begin with the given value and run longer
            ' still pass the <= test.
            mStrEndID = Value & Chr(255)
        End Set
    End Property

    Public WriteOnly Property BegDate() As String
        Set(ByVal Value As String)
            ' An invalid or empty date falls back to the widest bound for that side.
            mstrBegDate = CStr(IIf(IsDate(Value), Value, "1911/1/1"))
            mstrBegDate = Format(mstrBegDate, "Short Date")
        End Set
    End Property

    Public WriteOnly Property EndDate() As String
        Set(ByVal Value As String)
            mstrEndDate = CStr(IIf(IsDate(Value), Value, "9999/12/31"))
            mstrEndDate = Format(mstrEndDate, "Short Date")
        End Set
    End Property

    Public WriteOnly Property Type() As String
        Set(ByVal Value As String)
            ' "0" and "" both mean all types; any other value becomes the VoucherType filter,
            ' which the SQL adds only when this field is non-empty.
            mStrType = CStr(IIf(Value = "0", "", Value))
        End Set
    End Property

    ''' <summary>
    ''' Runs two queries with identical parameters. The first returns headers, newest date first.
    ''' The second returns the lines of those same headers, filtered through a join on AccVoucher
    ''' and ordered by voucher and SEQ. The tables are then related on VoucherID, and SetSqlCommand
    ''' attaches the write commands.
    ''' </summary>
    Public Overrides Function CreateDataSet() As DataSet
        Dim ds As New dsVOU100, dtMaster, dtDetail As DataTable
        Dim strKeyColumnName, strRelationName As String, drRelationA As DataRelation
        Dim sb As New System.Text.StringBuilder

        sb.Remove(0, sb.Length)
        sb.Append("select VoucherID,VoucherType,VoucherDate,Status,SysUser,SysDate,AppUser,AppDate,Amount,Notes,Source,VouCount from AccVoucher ")
        sb.Append(" WHERE VoucherID >=@BegID And VoucherID <=@EndID ")
        sb.Append(" AND VoucherDate >=@BegDate And VoucherDate <=@EndDate ")
        If mStrType <> "" Then sb.Append(" AND VoucherType=@Type ")
        sb.Append(" ORDER BY VoucherDate DESC;")


        sdaMaster = New SqlDataAdapter(sb.ToString, ConnectionString)
        With sdaMaster.SelectCommand.Parameters
            .Add("@BegID", SqlDbType.VarChar, 12).Value = mStrBegID
            .Add("@EndID", SqlDbType.VarChar, 12).Value = mStrEndID
            .Add("@BegDate", SqlDbType.DateTime, 8).Value = mstrBegDate
            .Add("@EndDate", SqlDbType.DateTime, 8).Value = mstrEndDate
            .Add("@Type", SqlDbType.VarChar, 1).Value = mStrType
        End With

        ' The rows land in the dsVOU100 table named AccVoucher.
        sdaMaster.Fill(ds, MasterTableName)

        sb.Remove(0, sb.Length)
        sb.Append("SELECT AccVoucherDetail.*,Department.DepName,AccItem.ItemChineseName FROM AccVoucherDetail ")
        sb.Append(" INNER JOIN AccVoucher ON AccVoucher.VoucherID = AccVoucherDetail.VoucherID ")
        sb.Append(" LEFT  OUTER JOIN Department ON AccVoucherDetail.DepNo = Department.DepNo ")
        sb.Append(" LEFT  OUTER JOIN AccItem ON AccVoucherDetail.ItemID = AccItem.ItemID ")
        sb.Append(" WHERE AccVoucher.VoucherID >=@BegID And AccVoucher.VoucherID <=@EndID ")
        sb.Append(" AND AccVoucher.VoucherDate >=@BegDate And AccVoucher.VoucherDate <=@EndDate ")
        If mStrType <> "" Then sb.Append(" AND AccVoucher.VoucherType=@Type ")
        sb.Append(" ORDER BY AccVoucherDetail.VoucherID,AccVoucherDetail.SEQ;")

        sdaDetail = New SqlDataAdapter(sb.ToString, ConnectionString)
        With sdaDetail.SelectCommand.Parameters
            .Add("@BegID", SqlDbType.VarChar, 12).Value = mStrBegID
            .Add("@EndID", SqlDbType.VarChar, 12).Value = mStrEndID
            .Add("@BegDate", SqlDbType.DateTime, 8).Value = mstrBegDate
            .Add("@EndDate", SqlDbType.DateTime, 8).Value = mstrEndDate
            .Add("@Type", SqlDbType.VarChar, 1).Value = mStrType
        End With

        sdaDetail.Fill(ds, DetailTableName)

        dtMaster = ds.Tables(MasterTableName)
        dtDetail = ds.Tables(DetailTableName)
        strKeyColumnName = "VoucherID"
        strRelationName = "MasterDetail"
        ' CreateDataRelation pairs each header with its lines through VoucherID, and the result is
        ' added to ds under the name MasterDetail.
        drRelationA = CreateDataRelation(dtMaster, dtDetail, strKeyColumnName, strRelationName)
        ds.Relations.Add(drRelationA)
        sdaDetail.Fill(ds, "AccVoucher.MasterDetail")


        SetSqlCommand()
        Return ds
    End Function

    ''' <summary>
    ''' All six commands share cnn, which is opened here and closed at the end.
    ''' SqlDataAdapter.Update opens a closed connection for each call and closes it again
    ''' afterwards.
    ''' </summary>
    Protected Overrides Sub SetSqlCommand()
        Dim cmdInsert As SqlCommand, cmdDelete As SqlCommand, cmdUpdate As SqlCommand
        Dim sb As New System.Text.StringBuilder
        Dim cnn As SqlConnection
        cnn = New SqlConnection(ConnectionString)
        cnn.Open()

        '插入Master
        sb.Remove(0, sb.Length)
        sb.Append("INSERT INTO AccVoucher(VoucherID,VoucherDate,VoucherType,Status,SysUser,SysDate,Amount,Notes,Source,VouCount)")
        sb.Append(" VALUES (@VoucherID,@VoucherDate,@VoucherType,@Status,@SysUser,@SysDate,@Amount,@Notes,@Source,@VouCount) ")
        cmdInsert = New SqlCommand(sb.ToString, cnn)
        AddMasterParameters(cmdInsert)
        ' AddMasterParameters binds each parameter to the same-named column at its current value.
        sdaMaster.InsertCommand = cmdInsert


        '刪除Master
        sb.Remove(0, sb.Length)
        sb.Append("DELETE FROM AccVoucher Where VoucherID=@VoucherID")
        cmdDelete = New SqlCommand(sb.ToString, cnn)
        cmdDelete.Parameters.Add("@VoucherID", SqlDbType.VarChar, 12, "VoucherID")
        ' Deleted rows keep only their original values, so the key must be read from the Original
        ' version.
        cmdDelete.Parameters("@VoucherID").SourceVersion = DataRowVersion.Original
        sdaMaster.DeleteCommand = cmdDelete

        '更新Master
        sb.Remove(0, sb.Length)
        sb.Append("UPDATE AccVoucher set ")
        sb.Append("VoucherDate=@VoucherDate,VoucherType=@VoucherType,Status=@Status,SysUser=@SysUser,SysDate=@SysDate,Amount=@Amount,Notes=@Notes,VouCount=@VouCount")
        ' The row is found by its original VoucherID. Neither VoucherID nor Source is in the SET
        ' list, so both keep the values written at insert.
        sb.Append(" Where VoucherID=@oldID")
        cmdUpdate = New SqlCommand(sb.ToString, cnn)
        AddMasterParameters(cmdUpdate)
        cmdUpdate.Parameters.Add(New SqlParameter("@oldID", SqlDbType.VarChar, 12, ParameterDirection.Input, False, 0, 0, "VoucherID", DataRowVersion.Original, Nothing))
        sdaMaster.UpdateCommand = cmdUpdate

        '插入Detail
        sb.Remove(0, sb.Length)
        sb.Append("INSERT INTO AccVoucherDetail(VoucherID,SEQ,ItemID,DepNo,Notes,DAmount,CAmount)")
        sb.Append(" VALUES (@VoucherID,@SEQ,@ItemID,@DepNo,@Notes,@DAmount,@CAmount) ")
        cmdInsert = New SqlCommand(sb.ToString, cnn)
        AddDetailParameters(cmdInsert)
        sdaDetail.InsertCommand = cmdInsert

        '刪除Detail
        sb.Remove(0, sb.Length)
        ' Lines are keyed by VoucherID plus SEQ, and both values are read from the Original
        ' version, as for headers.
        sb.Append("DELETE FROM AccVoucherDetail Where VoucherID=@VoucherID and SEQ=@SEQ")
        cmdDelete = New SqlCommand(sb.ToString, cnn)
        cmdDelete.Parameters.Add("@VoucherID", SqlDbType.VarChar, 12, "VoucherID")
        cmdDelete.Parameters.Add("@SEQ", SqlDbType.Int, 4, "SEQ")
        cmdDelete.Parameters("@VoucherID").SourceVersion = DataRowVersion.Original
        cmdDelete.Parameters("@SEQ").SourceVersion = DataRowVersion.Original
        sdaDetail.DeleteCommand = cmdDelete

        '更新Detail
        sb.Remove(0, sb.Length)
        sb.Append("UPDATE AccVoucherDetail set ")
        sb.Append("DepNo=@DepNo,ItemID=@ItemID,Notes=@Notes,DAmount=@DAmount,CAmount=@CAmount")
        ' An update changes only department, item, notes and amounts; the line keeps its VoucherID
        ' and SEQ.
        sb.Append(" Where VoucherID=@oldID and SEQ=@oldSEQ")
        cmdUpdate = New SqlCommand(sb.ToString, cnn)
        AddDetailParameters(cmdUpdate)
        cmdUpdate.Parameters.Add(New SqlParameter("@oldID", SqlDbType.VarChar, 12, ParameterDirection.Input, False, 0, 0, "VoucherID", DataRowVersion.Original, Nothing))
        cmdUpdate.Parameters.Add(New SqlParameter("@oldSEQ", SqlDbType.Int, 4, ParameterDirection.Input, False, 0, 0, "SEQ", DataRowVersion.Original, Nothing))
        sdaDetail.UpdateCommand = cmdUpdate

        cnn.Close()
    End Sub

    Protected Overrides Sub AddMasterParameters(ByVal cmd As SqlCommand)
        cmd.Parameters.Add(New SqlParameter("@VoucherID", SqlDbType.VarChar, 12, "VoucherID"))
        cmd.Parameters.Add(New SqlParameter("@VoucherDate", SqlDbType.DateTime, 8, "VoucherDate"))
        cmd.Parameters.Add(New SqlParameter("@VoucherType", SqlDbType.VarChar, 1, "VoucherType"))
        cmd.Parameters.Add(New SqlParameter("@Status", SqlDbType.VarChar, 1, "Status"))
        cmd.Parameters.Add(New SqlParameter("@SysUser", SqlDbType.VarChar, 10, "SysUser"))
        cmd.Parameters.Add(New SqlParameter("@SysDate", SqlDbType.DateTime, 8, "SysDate"))
        cmd.Parameters.Add(New SqlParameter("@Amount", SqlDbType.Decimal, 13, "Amount"))
        cmd.Parameters.Add(New SqlParameter("@Notes", SqlDbType.NVarChar, 200, "Notes"))
        cmd.Parameters.Add(New SqlParameter("@Source", SqlDbType.NVarChar, 50, "Source"))
        cmd.Parameters.Add(New SqlParameter("@VouCount", SqlDbType.Int, 4, "VouCount"))

    End Sub

    ''' <summary>
    ''' Each parameter maps to the same-named detail column. The two amounts are declared with
    ''' explicit precision and scale and are read from current values.
    ''' </summary>
    Protected Overrides Sub AddDetailParameters(ByVal cmd As SqlCommand)
        cmd.Parameters.Add(New SqlParameter("@VoucherID", SqlDbType.VarChar, 12, "VoucherID"))
        cmd.Parameters.Add(New SqlParameter("@SEQ", SqlDbType.Int, 4, "SEQ"))
        cmd.Parameters.Add(New SqlParameter("@ItemID", SqlDbType.VarChar, 12, "ItemID"))
        cmd.Parameters.Add(New SqlParameter("@DepNo", SqlDbType.VarChar, 10, "DepNo"))
        cmd.Parameters.Add(New SqlParameter("@Notes", SqlDbType.VarChar, 200, "Notes"))
        cmd.Parameters.Add(New SqlParameter("@DAmount", SqlDbType.Decimal, 13, ParameterDirection.Input, False, 28, 0, "DAmount", DataRowVersion.Current, Nothing))
        cmd.Parameters.Add(New SqlParameter("@CAmount", SqlDbType.Decimal, 13, ParameterDirection.Input, False, 28, 0, "CAmount", DataRowVersion.Current, Nothing))
    End Sub

    ''' <summary>
    ''' An empty argument means today and a date string means that date; any other text gives no
    ''' prefix, so the maximum is taken over all IDs. Existing IDs are matched on their first intLen
    ''' characters, and AutoIncreseNo yields the number after the highest match. When nothing
    ''' matches, or the query fails, the prefix is padded to 12 characters by FullString and
    ''' returned.
    ''' </summary>
    Public Function AddID(ByVal strCriterial As String) As String
        Dim sqlcmd As SqlCommand, strID As String = "", cnn As SqlConnection
        Dim strPrefix As String = ""
        Dim intLen As Integer
        Dim objUti As New Utility

        If strCriterial = "" Then
            strPrefix = objUti.AutoDateToString(Today)
        ElseIf IsDate(strCriterial) Then
            strPrefix = objUti.AutoDateToString(CDate(strCriterial))
        End If

        ' With accDateStyle "E" a date prefix is rebuilt from the same date (today for an empty
        ' argument) shifted back 1911 years, replacing the one made above.
        If objUti.GetParValue("accDateStyle") = "E" AndAlso strPrefix <> "" Then
            strPrefix = objUti.AutoDateToString(CDate(IIf(strCriterial = "", Today, strCriterial)).AddYears(-1911))
        End If

        '計算前置長值
        intLen = Len(strPrefix)

        Try
            cnn = New SqlConnection(ConnectionString)
            cnn.Open()
            Dim strMaxID As String

            strMaxID = ""
            strMaxID &= "SELECT Max(VoucherID) As MaxID FROM AccVoucher "
            ' intLen is measured from the prefix, so the LEFT width and the parameter size both
            ' equal the prefix length.
            If strPrefix <> "" Then strMaxID &= "WHERE LEFT(VoucherID," & intLen.ToString & ") = @Prefix "
            sqlcmd = New SqlCommand(strMaxID, cnn)
            If strPrefix <> "" Then sqlcmd.Parameters.Add("@Prefix", SqlDbType.VarChar, intLen).Value = strPrefix

            Dim sdr As SqlDataReader
            ' CloseConnection makes sdr.Close close cnn too; the cnn.Close in Finally then
            ' has nothing left to do unless the read failed.
            sdr = sqlcmd.ExecuteReader(CommandBehavior.CloseConnection)
            If sdr.Read Then
                ' MAX over no rows returns a single NULL row. That leaves strID empty and sends
                ' control to the prefix fallback below.
                If Not TypeOf (sdr("MaxID")) Is DBNull Then
                    strID = sdr.GetString(0)                    '取回最大值
                    strID = objUti.AutoIncreseNo(strID)     '取回下一號碼
                End If
            End If
            sdr.Close()
        Catch ex As Exception
            SetErrorMsg(ex.Message)
        Finally
            If cnn IsNot Nothing Then cnn.Close()
        End Try

        '先將前置值放入，以確定該號碼是否存在
        If strID = "" Then
            strID = strPrefix
            strID = objUti.FullString(strID, 12)
        End If
        Return strID
    End Function

    ''' <summary>
    ''' Runs sp_SelectVoucherDetail for one voucher ID and returns whatever result sets it yields,
    ''' in tables named by Fill's defaults. The connection is opened beforehand, so Fill leaves it
    ''' open until the Close below. A failed fill is discarded and an empty DataSet is returned.
    ''' </summary>
    Public Function SelectVoucherDetail(ByVal ID As String) As DataSet
        Dim sqlcmd As SqlCommand
        Dim cnn As SqlConnection
        Dim da As SqlDataAdapter
        Dim ds As DataSet
        cnn = New SqlConnection(ConnectionString)

        sqlcmd = New SqlCommand("sp_SelectVoucherDetail", cnn)
        da = New SqlDataAdapter(sqlcmd)
        ds = New DataSet
        cnn.Open()

        With sqlcmd
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add("@VoucherID", ID)

            Try
                da.Fill(ds)
            Catch ex As Exception

            End Try
        End With
        cnn.Close()

        Return ds
    End Function

    Public Function SelectRecordDetail(ByVal ID As String) As DataSet
        Dim sqlcmd As SqlCommand
        Dim cnn As SqlConnection
        Dim da As SqlDataAdapter
        Dim ds As DataSet
        cnn = New SqlConnection(ConnectionString)

        sqlcmd = New SqlCommand("sp_SelectRecordDetail", cnn)
        da = New SqlDataAdapter(sqlcmd)
        ds = New DataSet
        cnn.Open()

        With sqlcmd
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add("@RecordID", ID)

            Try
                da.Fill(ds)
            Catch ex As Exception

            End Try
        End With
        cnn.Close()

        Return ds
    End Function

    ''' <summary>
    ''' Adding and modifying both go through UpdateDataSet. Any exception raised outside it is
    ''' recorded by SetErrorMsg and reported as False.
    ''' </summary>
    Protected Overrides Function RunAddData(ByRef inDS As System.Data.DataSet) As Boolean
        Try
            Return UpdateDataSet(inDS)
        Catch ex As Exception
            SetErrorMsg(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends detail changes before header changes, the reverse of UpdateDataSet, so lines are
    ''' removed before their voucher. Each table is sent only when GetChanges finds pending rows.
    ''' </summary>
    Protected Overrides Function RunDeleteData(ByRef inDS As System.Data.DataSet) As Boolean
        Try

            If Not inDS.Tables(DetailTableName).GetChanges Is Nothing Then
                sdaDetail.Update(inDS, DetailTableName)
            End If
            If Not inDS.Tables(MasterTableName).GetChanges Is Nothing Then
                sdaMaster.Update(inDS, MasterTableName)
            End If
        Catch ex As Exception
            SetErrorMsg(ex.Message)
            Return False
        End Try
        Return True
    End Function

    Protected Overrides Function RunModifyData(ByRef inDS As System.Data.DataSet) As Boolean
        Try
            Return UpdateDataSet(inDS)

        Catch ex As Exception
            SetErrorMsg(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Saves header changes before detail changes, so new headers exist before their lines are
    ''' inserted. A Nothing DataSet skips the body, and the function returns the Boolean default,
    ''' False.
    ''' </summary>
    Protected Overrides Function UpdateDataSet(ByRef inDS As System.Data.DataSet) As Boolean
        If Not inDS Is Nothing Then
            Try

                If Not inDS.Tables(MasterTableName).GetChanges Is Nothing Then
                    sdaMaster.Update(inDS, MasterTableName)
                End If
                If Not inDS.Tables(DetailTableName).GetChanges Is Nothing Then
                    sdaDetail.Update(inDS, DetailTableName)
                End If

                Return True
            Catch ex As Exception
                SetErrorMsg(ex.Message)
                Return False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Sends only header changes through sdaMaster and returns True only when at least one row was
    ''' affected. A missing table gives 0 rows and False. An exception is recorded and also ends
    ''' with the default False.
    ''' </summary>
    Public Function UpdateMaster(ByRef inDS As DataSet) As Boolean
        Dim dt As DataTable
        Dim intRows As Integer
        Try
            dt = inDS.Tables(MasterTableName)
            If Not dt Is Nothing Then
                intRows = sdaMaster.Update(dt)
            End If
            Return (intRows > 0)
        Catch ex As Exception
            SetErrorMsg(ex.Message)
        End Try
    End Function

    Public Overrides Function CheckDuplicate(ByVal xValue As String) As Boolean
        ' Delegates to Utility with the AccVoucher table name and the value to check.
        Return objUti.RunCheckDuplicate(MasterTableName, xValue)
    End Function

End Class
