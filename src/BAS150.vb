' Queries, adds, edits and deletes rows of the Supplier table through a single SqlDataAdapter.
' Callers set the write-only filter properties, then call CreateDataSet. It builds a filtered
' SELECT, fills a dsBAS150, and has SetSqlCommand attach INSERT, DELETE and UPDATE commands to the
' same adapter. RunAddData, RunDeleteData and RunModifyData all go through UpdateDataSet, which
' sends every pending change in the Supplier table through those commands; if no query has run
' yet, it builds the adapter first. AddSupplierID proposes the next ID, and CheckSupplierID and
' CheckSupplierUnifyNo ask stored procedures whether a value is already in use.
Imports System.Data.SqlClient
Imports System.Text
Public Class BAS150
    Inherits DALBase
    ''' <summary>
    ''' Shared by CreateDataSet, SetSqlCommand and UpdateDataSet; it stays Nothing until the first
    ''' CreateDataSet, and SetSqlCommand needs it to be set.
    ''' </summary>
    Private sdaBAS150 As SqlDataAdapter
    ''' <summary>
    ''' An empty start and a Chr(255) end leave the ID range open on both sides until BegID and
    ''' EndID are set, provided the database collation sorts Chr(255) after the characters used in
    ''' IDs.
    ''' </summary>
    Private mStrBegID As String = ""
    Private mStrEndID As String = Chr(255)
    ''' <summary>
    ''' An empty string in any of these filter fields means its WHERE condition is left out of the
    ''' query.
    ''' </summary>
    Private mStrUnifyNo As String = ""
    Private mStrSupplierAttribName As String = ""
    Private mStrCompanyAddress As String = ""
    Private mStrContactPhone1 As String = ""
    Private mStrContactPhone2 As String = ""
    Private mStrBegPurDate As String = ""
    Private mStrEndPurDate As String = ""
    Private objUti As New Utility

    '廠商編號
    Public WriteOnly Property BegID() As String
        Set(ByVal Value As String)
            mStrBegID = Value
        End Set
    End Property

    '廠商編號
    Public WriteOnly Property EndID() As String
        Set(ByVal Value As String)
            ' Appending Chr(255) keeps IDs that begin with the given end value inside the range,
            ' such as "A0012" for an end of "A001", under a collation that sorts Chr(255) last.
            mStrEndID = Value & Chr(255)
        End Set
    End Property

    '統一編號
    Public WriteOnly Property UnifyNo() As String
        Set(ByVal Value As String)
            mStrUnifyNo = Value
        End Set
    End Property

    '聯絡電話(一)
    Public WriteOnly Property ContactPhone1() As String
        Set(ByVal Value As String)
            mStrContactPhone1 = Value
        End Set
    End Property

    '聯絡電話(二)
    Public WriteOnly Property ContactPhone2() As String
        Set(ByVal Value As String)
            mStrContactPhone2 = Value
        End Set
    End Property

    '最近進貨日
    Public WriteOnly Property BegPurDate() As String
        Set(ByVal Value As String)
            mStrBegPurDate = Value
        End Set
    End Property

    '最近進貨日
    Public WriteOnly Property EndPurDate() As String
        Set(ByVal Value As String)
            mStrEndPurDate = Value
        End Set
    End Property

    '廠商簡稱-關鍵字
    Public WriteOnly Property Name1() As String
        Set(ByVal Value As String)
            mStrSupplierAttribName = Value
        End Set
    End Property

    '公司地址
    Public WriteOnly Property CompanyAddress() As String
        Set(ByVal Value As String)
            mStrCompanyAddress = Value
        End Set
    End Property
    ''' <summary>
    '''依照要求建立一個DataSet並傳回
    ''' </summary>
    ''' <returns>傳回DataSet物件</returns>
    Public Overrides Function CreateDataSet() As DataSet
        Dim objDS As New dsBAS150
        Dim sbSql As New StringBuilder

        sbSql.Remove(0, sbSql.Length)
        ' Style 111 converts LastPurchaseDate to a yyyy/mm/dd string, so the dataset receives text
        ' rather than a date.
        sbSql.Append("SELECT SupplierID, SupplierAttribName, SupplierName, InvoiceNo, Owner, RocID, Phone1, Phone2, Fax, ContactName1, ContactName2, CompanyAddress, DeliveryAddress, InvoiceAddress, CONVERT(varchar,LastPurchaseDate,111) AS LastPurchaseDate, PayDays, Prepaid,Supplier.Notes,")
        sbSql.Append("ARItemID,a.ItemChineseName ARItemName,BLItemID,b.ItemChineseName BLItemName,PRItemID,c.ItemChineseName PRItemName")
        sbSql.Append(" FROM Supplier  ")
        ' Each of the three AccItem aliases supplies the name for one account item ID. Because
        ' these are outer joins, a supplier with a missing or unknown item ID still appears, with
        ' a null name.
        sbSql.Append("LEFT  OUTER JOIN AccItem a ON Supplier.ARItemID = a.ItemID ")
        sbSql.Append("LEFT  OUTER JOIN AccItem b ON Supplier.BLItemID = b.ItemID ")
        sbSql.Append("LEFT  OUTER JOIN AccItem c ON Supplier.PRItemID = c.ItemID ")
        ' The ID range always applies. Each condition below is appended only when its field is
        ' nonempty and starts with AND, so the clause stays valid in any combination.
        sbSql.Append("WHERE SupplierID>=@BegID And SupplierID<=@EndID ")
        If mStrBegPurDate <> "" Then
            sbSql.Append("AND LastPurchaseDate>=@BegPurDate ")
        End If
        If mStrEndPurDate <> "" Then
            sbSql.Append("AND LastPurchaseDate <=@EndPurDate ")
        End If
        If mStrUnifyNo <> "" Then
            sbSql.Append("AND InvoiceNo = @UnifyNo ")
        End If
        If mStrSupplierAttribName <> "" Then
            sbSql.Append("AND SupplierAttribName LIKE @SupplierAttribName ")
        End If
        If mStrContactPhone1 <> "" Then
            sbSql.Append("AND Phone1 LIKE @ContactPhone1 ")
        End If
        If mStrContactPhone2 <> "" Then
            sbSql.Append("AND Phone2 LIKE @ContactPhone2 ")
        End If
        If mStrCompanyAddress <> "" Then
            sbSql.Append("AND CompanyAddress LIKE @CompanyAddress ")
        End If
        sbSql.Append("ORDER BY SupplierID;")
        ' A new adapter is built on each call, so SetSqlCommand below replaces the commands from
        ' any earlier call.
        sdaBAS150 = New SqlDataAdapter(sbSql.ToString, ConnectionString)
        With sdaBAS150.SelectCommand
            ' All nine parameters are added even when their condition was left out of the text; an
            ' unused parameter is sent but never referenced.
            .Parameters.Add("@BegID", SqlDbType.VarChar, 8)
            .Parameters.Add("@EndID", SqlDbType.VarChar, 8)
            .Parameters.Add("@UnifyNo", SqlDbType.VarChar, 8)
            ' These sizes are two more than the matching column sizes in SetCmd (10, 20, 20 and
            ' 50), leaving room for the two % characters added around the value below.
            .Parameters.Add("@SupplierAttribName", SqlDbType.VarChar, 12)
            .Parameters.Add("@ContactPhone1", SqlDbType.VarChar, 22)
            .Parameters.Add("@ContactPhone2", SqlDbType.VarChar, 22)
            .Parameters.Add("@CompanyAddress", SqlDbType.VarChar, 52)
            .Parameters.Add("@BegPurDate", SqlDbType.DateTime, 10)
            .Parameters.Add("@EndPurDate", SqlDbType.DateTime, 10)

            .Parameters("@BegID").Value = mStrBegID
            .Parameters("@EndID").Value = mStrEndID
            .Parameters("@UnifyNo").Value = mStrUnifyNo
            ' Wrapping the value in % turns each filter into a substring match: a Name1 of "AB"
            ' becomes "%AB%" and matches any name that contains AB. A % or _ typed by the user
            ' still acts as a LIKE wildcard.
            .Parameters("@SupplierAttribName").Value = "%" & mStrSupplierAttribName & "%"
            .Parameters("@ContactPhone1").Value = "%" & mStrContactPhone1 & "%"
            .Parameters("@ContactPhone2").Value = "%" & mStrContactPhone2 & "%"
            .Parameters("@CompanyAddress").Value = "%" & mStrCompanyAddress & "%"
            ' An empty date becomes DBNull, and its condition is also absent from the text, so the
            ' null is never compared. A nonempty string is handed to the DateTime parameter as it
            ' stands.
            .Parameters("@BegPurDate").Value = IIf(mStrBegPurDate = "", DBNull.Value, mStrBegPurDate)
            .Parameters("@EndPurDate").Value = IIf(mStrEndPurDate = "", DBNull.Value, mStrEndPurDate)
        End With

        ' Fills the "Supplier" table of the typed dataset. SetSqlCommand must run after this
        ' because it attaches its commands to this adapter instance.
        sdaBAS150.Fill(objDS, "Supplier")
        SetSqlCommand()
        Return (objDS)
    End Function

    ''' <summary>
    ''' 設定更新資料用的Command, Insert, Delete, Update
    ''' </summary>

    Protected Overrides Sub SetSqlCommand()
        Dim sbSql As New StringBuilder
        ' The connection is open only while the commands are built and is closed at the end;
        ' DataAdapter.Update opens and closes a closed connection by itself.
        Dim cnn As New SqlConnection(Me.ConnectionString)
        Dim cmdNew As SqlCommand
        Dim prNew As SqlParameter
        cnn.Open()
        sbSql.Remove(0, sbSql.Length)
        ' INSERT and UPDATE write the same 21 columns, using the parameters from SetCmd; the item
        ' names from the joins are never written back.
        sbSql.Append("INSERT INTO Supplier(SupplierID, SupplierAttribName, SupplierName, InvoiceNo, Owner, RocID, Phone1, Phone2, Fax, ContactName1, ContactName2, CompanyAddress, DeliveryAddress, InvoiceAddress, LastPurchaseDate, PayDays, Prepaid,Notes,ARItemID,BLItemID,PRItemID) ")
        sbSql.Append("VALUES (@SupplierID, @SupplierAttribName, @SupplierName, @InvoiceNo, @Owner, @RocID, @Phone1, @Phone2, @Fax, @ContactName1, @ContactName2, @CompanyAddress, @DeliveryAddress, @InvoiceAddress, @LastPurchaseDate, @PayDays, @Prepaid,@Notes,@ARItemID,@BLItemID,@PRItemID) ")
        cmdNew = New SqlCommand(sbSql.ToString(), cnn)
        SetCmd(cmdNew)
        sdaBAS150.InsertCommand = cmdNew

        sbSql.Remove(0, sbSql.Length)
        ' The delete matches on the original SupplierID, so a row whose ID was edited before it
        ' was deleted still finds its stored record.
        cmdNew = New SqlCommand("DELETE FROM Supplier WHERE SupplierID = @SupplierID", cnn)
        prNew = cmdNew.Parameters.Add("@SupplierID", SqlDbType.VarChar, 8, "SupplierID")
        prNew.SourceVersion = DataRowVersion.Original
        sdaBAS150.DeleteCommand = cmdNew

        ' SupplierID itself can change: SET takes the current value through SetCmd, while WHERE
        ' uses @OldSupplierID, the value as loaded. Editing "A001" to "A002" sends
        ' SupplierID='A002' WHERE SupplierID='A001'.
        sbSql.Append("UPDATE Supplier SET SupplierID = @SupplierID, SupplierAttribName = @SupplierAttribName, SupplierName = @SupplierName, InvoiceNo = @InvoiceNo, Owner = @Owner, RocID = @RocID, Phone1 = @Phone1, Phone2 = @Phone2, Fax = @Fax, ContactName1 = @ContactName1, ContactName2 = @ContactName2, CompanyAddress = @CompanyAddress, DeliveryAddress = @DeliveryAddress, InvoiceAddress = @InvoiceAddress, LastPurchaseDate = @LastPurchaseDate, PayDays = @PayDays, Prepaid = @Prepaid,Notes=@Notes,ARItemID=@ARItemID,BLItemID=@BLItemID,PRItemID=@PRItemID ")
        sbSql.Append("WHERE (SupplierID = @OldSupplierID)")
        cmdNew = New SqlCommand(sbSql.ToString(), cnn)
        SetCmd(cmdNew)
        cmdNew.Parameters.Add(New SqlParameter("@OldSupplierID", SqlDbType.VarChar, 8, ParameterDirection.Input, False, _
            0, 0, "SupplierID", DataRowVersion.Original, Nothing))
        prNew.SourceVersion = DataRowVersion.Original
        sdaBAS150.UpdateCommand = cmdNew

        cnn.Close()
    End Sub

    ''' <summary>
    ''' Adds one parameter for each column that INSERT and UPDATE write, each bound by source column
    ''' name so the adapter copies the row's current value; the sizes cap what is sent. PayDays is a
    ''' decimal of precision 3 and Prepaid a decimal of precision 12, both with scale 0.
    ''' </summary>
    Private Sub SetCmd(ByRef cmd As SqlCommand)
        cmd.Parameters.Add(New SqlParameter("@SupplierID", SqlDbType.VarChar, 8, "SupplierID"))
        cmd.Parameters.Add(New SqlParameter("@SupplierAttribName", SqlDbType.VarChar, 10, "SupplierAttribName"))
        cmd.Parameters.Add(New SqlParameter("@SupplierName", SqlDbType.VarChar, 60, "SupplierName"))
        cmd.Parameters.Add(New SqlParameter("@InvoiceNo", SqlDbType.VarChar, 8, "InvoiceNo"))
        cmd.Parameters.Add(New SqlParameter("@Owner", SqlDbType.VarChar, 8, "Owner"))
        cmd.Parameters.Add(New SqlParameter("@RocID", SqlDbType.VarChar, 10, "RocID"))
        cmd.Parameters.Add(New SqlParameter("@Phone1", SqlDbType.VarChar, 20, "Phone1"))
        cmd.Parameters.Add(New SqlParameter("@Phone2", SqlDbType.VarChar, 20, "Phone2"))
        cmd.Parameters.Add(New SqlParameter("@Fax", SqlDbType.VarChar, 20, "Fax"))
        cmd.Parameters.Add(New SqlParameter("@ContactName1", SqlDbType.VarChar, 8, "ContactName1"))
        cmd.Parameters.Add(New SqlParameter("@ContactName2", SqlDbType.VarChar, 8, "ContactName2"))
        cmd.Parameters.Add(New SqlParameter("@CompanyAddress", SqlDbType.VarChar, 50, "CompanyAddress"))
        cmd.Parameters.Add(New SqlParameter("@DeliveryAddress", SqlDbType.VarChar, 50, "DeliveryAddress"))
        cmd.Parameters.Add(New SqlParameter("@InvoiceAddress", SqlDbType.VarChar, 50, "InvoiceAddress"))
        cmd.Parameters.Add(New SqlParameter("@LastPurchaseDate", SqlDbType.DateTime, 8, "LastPurchaseDate"))
        cmd.Parameters.Add(New SqlParameter("@PayDays", SqlDbType.Decimal, 5, ParameterDirection.Input, False, _
                    3, 0, "PayDays", DataRowVersion.Current, Nothing))
        cmd.Parameters.Add(New SqlParameter("@Prepaid", SqlDbType.Decimal, 9, ParameterDirection.Input, False, _
            12, 0, "Prepaid", DataRowVersion.Current, Nothing))
        cmd.Parameters.Add(New SqlParameter("@Notes", SqlDbType.VarChar, 100, "Notes"))
        cmd.Parameters.Add(New SqlParameter("@ARItemID", SqlDbType.VarChar, 12, "ARItemID"))
        cmd.Parameters.Add(New SqlParameter("@BLItemID", SqlDbType.VarChar, 12, "BLItemID"))
        cmd.Parameters.Add(New SqlParameter("@PRItemID", SqlDbType.VarChar, 12, "PRItemID"))
    End Sub

    ''' <summary>
    ''' Left empty; this class builds all its parameters in SetCmd.
    ''' </summary>
    Protected Overrides Sub AddDetailParameters(ByVal cmd As SqlCommand)

    End Sub

    Protected Overrides Sub AddMasterParameters(ByVal cmd As SqlCommand)

    End Sub

    ''' <summary>
    '''新增序號前檢查是否已有序號存全,如無則給予編號後,傳回一個持有最大號碼如"0001"的ID編號
    ''' </summary>
    ''' <param name="strCriterial">Value:字串</param>
    ''' <returns>回傳String值,以AddID區分是否新增成功</returns>
    Public Function AddSupplierID(ByVal strCriterial As String) As String
        Dim cnn As New SqlConnection(Me.ConnectionString)
        Dim clsUtility As New Utility
        Dim cmd As SqlCommand
        Dim sqlReader As SqlDataReader
        Dim sbSql As New StringBuilder
        Dim strMdNo As String = ""
        sbSql.Remove(0, sbSql.Length)
        ' With no criterion the query takes the highest ID in the whole table. With a criterion it
        ' looks only at IDs whose first characters equal it, using the trimmed criterion's length:
        ' "AB" gives LEFT(SupplierID,2)=@Criterial.
        sbSql.Append("SELECT MAX(SupplierID) AS MaxID  From Supplier  ")
        ' The criterion is trimmed before its length goes into the SQL text and before it becomes
        ' the parameter, so the two agree.
        strCriterial = strCriterial.Trim
        If strCriterial <> "" Then
            sbSql.Append("WHERE LEFT(SupplierID," & strCriterial.Length.ToString & ")=@Criterial")
        End If
        Try
            cnn.Open()
            cmd = New SqlCommand(sbSql.ToString, cnn)
            If strCriterial <> "" Then
                cmd.Parameters.AddWithValue("@Criterial", strCriterial)
            End If
            sqlReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            If sqlReader.Read Then
                ' MAX returns one row holding null when nothing matches, so this null check, not
                ' Read, detects an empty match. A found ID is passed to Utility.AutoIncreseNo.
                If Not TypeOf sqlReader("MaxID") Is DBNull Then
                    strMdNo = CType(sqlReader("MaxID"), String).Trim
                    strMdNo = clsUtility.AutoIncreseNo(strMdNo)
                End If
            End If
            sqlReader.Close()
        Catch SQLex As Exception
            ' The error is only recorded; strMdNo stays empty, so the default below is returned as
            ' if no ID existed.
            SetErrorMsg(SQLex.Message)
        Finally
            cnn.Close()
        End Try

        ' Covers no match, a failed query and an empty result from AutoIncreseNo. Without a
        ' criterion the answer is "0001"; otherwise the criterion is passed with 8 to
        ' Utility.FullString.
        If strMdNo = "" Then
            If strCriterial = "" Then
                strMdNo = "0001"
            Else
                strMdNo = strCriterial
                strMdNo = clsUtility.FullString(strMdNo, 8)
            End If
        End If
        Return (strMdNo)
    End Function

    ''' <summary>
    '''檢查廠商編號是否重複
    ''' </summary>
    ''' <param name="CurrentID">CurrentID:字串</param>
    ''' <returns>回傳布林值</returns>
    Public Function CheckSupplierID(ByVal CurrentID As String) As Boolean
        Dim cnn As New SqlConnection(Me.ConnectionString)
        Dim cmd As New SqlCommand("sp_INVCheckSupplierID", cnn)
        cnn.Open()
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@SupplierID", SqlDbType.VarChar, 8)
        cmd.Parameters("@SupplierID").Value = CurrentID
        Try
            ' True means the procedure's scalar was 0; a Nothing result (no row) also converts to
            ' 0 through CInt and gives True. The connection is opened outside the Try, so a failed
            ' open throws to the caller.
            CheckSupplierID = (CInt(cmd.ExecuteScalar()) = 0)
        Finally
            cnn.Close()
        End Try
    End Function

    ''' <summary>
    '''檢查廠商統一編號是否重複
    ''' </summary>
    ''' <param name="CurrentUnifyNo">CurrentUnifyNo:字串</param>
    ''' <returns>回傳布林值</returns>
    Public Function CheckSupplierUnifyNo(ByVal CurrentUnifyNo As String) As Boolean
        Dim cnn As New SqlConnection(Me.ConnectionString)
        Dim cmd As New SqlCommand("sp_INVCheckSupplierUnifyNo", cnn)
        cnn.Open()
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@UnifyNo", SqlDbType.VarChar, 8)
        cmd.Parameters("@UnifyNo").Value = CurrentUnifyNo
        Try
            ' Follows the same rule as CheckSupplierID, applied to the unified number.
            CheckSupplierUnifyNo = (CInt(cmd.ExecuteScalar()) = 0)
        Finally
            cnn.Close()
        End Try
    End Function
    ''' <summary>
    '''新增資料庫資料
    ''' </summary>
    ''' <param name="inDS">DataSet物件</param>
    ''' <returns>回傳布林值</returns>
    Protected Overrides Function RunAddData(ByRef inDS As System.Data.DataSet) As Boolean
        Try
            ' Add, delete and modify share one path: Update sends every pending insert, delete and
            ' change in the Supplier table, whichever of the three was called.
            Return UpdateDataSet(inDS)
        Catch ex As Exception
            SetErrorMsg(ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    '''刪除資料庫之資料
    ''' </summary>
    ''' <param name="inDS">DataSet物件</param>
    ''' <returns>回傳布林值</returns>
    Protected Overrides Function RunDeleteData(ByRef inDS As System.Data.DataSet) As Boolean
        Try
            Return UpdateDataSet(inDS)
        Catch ex As Exception
            SetErrorMsg(ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    '''修改資料庫資料
    ''' </summary>
    ''' <param name="inDS">DataSet物件</param>
    ''' <returns>回傳布林值</returns>
    Protected Overrides Function RunModifyData(ByRef inDS As System.Data.DataSet) As Boolean
        Try
            Return UpdateDataSet(inDS)
        Catch ex As Exception
            SetErrorMsg(ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' 更新資料庫資料
    ''' </summary>
    ''' <param name="inDS">DataSet工件</param>
    ''' <returns>回傳布林值</returns>
    Protected Overrides Function UpdateDataSet(ByRef inDS As System.Data.DataSet) As Boolean
        ' A Nothing dataset leaves the return value at its default, False, and records no error.
        If Not inDS Is Nothing Then
            Dim strTbName As String = "Supplier"
            UpdateDataSet = False
            Try
                ' When no query has run yet, CreateDataSet builds the adapter and its commands
                ' using the current filter fields. The dataset it fills is discarded, and only
                ' inDS is saved.
                If sdaBAS150 Is Nothing Then CreateDataSet()
                sdaBAS150.Update(inDS, strTbName)
                UpdateDataSet = True
            Catch SQLex As SqlException
                ' A SqlException passes its error number to SetErrorMsg along with the message;
                ' any other exception passes only the message. In both cases the result stays
                ' False.
                SetErrorMsg(SQLex.Message, SQLex.Number)
            Catch ex As Exception
                SetErrorMsg(ex.Message)
            End Try
        End If
    End Function

    Public Overrides Function CheckDuplicate(ByVal xValue As String) As Boolean
        ' Delegates to Utility.RunCheckDuplicate with the table name "Supplier"; that method
        ' decides what counts as a duplicate.
        Return objUti.RunCheckDuplicate("Supplier", xValue)
    End Function
End Class
