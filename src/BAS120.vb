' Reads and writes account items (AccItem) and their per-department rows (AccItemDetail), and also
' supplies report and tree datasets. CreateDataSet fills both tables unfiltered and relates them
' on ItemID. SetSqlCommand then attaches write commands to the two adapter fields, which every
' save method depends on, so CreateDataSet must run first. Saves send master changes before detail
' changes, while RunDeleteData reverses that order. GetTreeData and CreateDataSet_RPT build their
' own adapters, and the range properties affect only the report query.
Imports System.Text

Public Class BAS120
    Inherits DALBase

#Region "Class Member Declarations"
    ''' <summary>
    ''' Set by CreateDataSet and given their commands by SetSqlCommand; UpdateDataSet, RunDeleteData
    ''' and UpdateMaster rely on both being set.
    ''' </summary>
    Private sdaMaster, sdaDetail As SqlClient.SqlDataAdapter 'Master and Detail table
    Private Const MasterTableName As String = "AccItem" 'Name of master table
    Private Const DetailTableName As String = "AccItemDetail"
    ''' <summary>
    ''' Item and department bounds are read only by CreateDataSet_RPT; the Chr(255) defaults leave
    ''' the upper ends open as long as the IDs sort below that character.
    ''' </summary>
    Private mStrBegID As String = "" 'Item ID start character
    Private mStrEndID As String = Chr(255) 'Item ID end character
    Private mStrBegNo As String = "" 'Department No start character
    Private mStrEndNo As String = Chr(255) 'Department No end character
    Private objUti As New Utility
#End Region

#Region "Class Property defined here:"

    Public WriteOnly Property BegID() As String
        Set(ByVal Value As String)
            Me.mStrBegID = Value
        End Set
    End Property

    Public WriteOnly Property EndID() As String
        Set(ByVal Value As String)
            ' Chr(255) is appended so EndID "1101" still admits "11010001" when that character
            ' sorts above digits.
            Me.mStrEndID = Value & Chr(255)
        End Set
    End Property

    Public WriteOnly Property BegNo() As String
        Set(ByVal Value As String)
            Me.mStrBegNo = Value
        End Set
    End Property

    Public WriteOnly Property EndNo() As String
        Set(ByVal Value As String)
            ' Unlike EndID, the department bound is stored as given, so EndNo "D02" excludes
            ' "D021", while the unset default leaves the range open.
            Me.mStrEndNo = Value
        End Set
    End Property

#End Region

#Region "DataSet & SqlAdapter Declarations "

    'CreateDateSet and Open master table and detail table
    Public Overrides Function CreateDataSet() As DataSet
        Dim cDS As New dsBAS120

        Dim sbSql As New StringBuilder
        With sbSql
            .Remove(0, .Length)
            ' Both tables load in full with no filter; the joined FourthClassChineseName and
            ' DepName are for display only, and none of the write commands send them.
            .Append("select AccItem.*,AccFourthClass.FourthClassChineseName from AccItem ")
            .Append("LEFT  OUTER JOIN AccFourthClass ON AccItem.FourthClassID=AccFourthClass.FourthClassID ")
            .Append("ORDER BY ItemID;")
        End With

        'Init dataAdapter
        Me.sdaMaster = New SqlClient.SqlDataAdapter(sbSql.ToString, ConnectionString)
        'Fill dataset with data
        Me.sdaMaster.Fill(cDS, MasterTableName)

        With sbSql
            .Remove(0, .Length)
            ' Ordering by item, then department, keeps each item's rows together.
            .Append("SELECT AccItemDetail.*,Department.DepName FROM AccItemDetail ")
            .Append("LEFT  OUTER JOIN Department ON AccItemDetail.DepNo = Department.DepNo ")
            .Append("ORDER BY ItemID,AccItemDetail.DepNo;")
        End With

        'Init dataAdapter
        Me.sdaDetail = New SqlClient.SqlDataAdapter(sbSql.ToString, ConnectionString)
        'Fill dataset with data
        Me.sdaDetail.Fill(cDS, DetailTableName)

        Dim parentTable As DataTable = cDS.Tables(MasterTableName)
        Dim childTable As DataTable = cDS.Tables(DetailTableName)

        Dim PKColumns As String = "ItemID"
        Dim relationName As String = "MasterDetail"

        'Add relation
        Dim dr As DataRelation = CreateDataRelation(parentTable, childTable, PKColumns, relationName)
        cDS.Relations.Add(dr)
        sdaDetail.Fill(cDS, "AccItem.MasterDetailItem")

        'Set sql command for update records in table
        SetSqlCommand()

        Return cDS

    End Function

    ' Set sql for update records in table

    Protected Overrides Sub SetSqlCommand()

        Dim sbSql As New StringBuilder

        ' One connection is opened while the six commands are built and closed at the end; the
        ' adapters reopen it on Update.
        Dim cnNew As New SqlClient.SqlConnection(Me.ConnectionString)
        cnNew.Open()

        'Add new record in master table
        With sbSql
            .Remove(0, .Length)
            ' Every editable item column is written; the joined class name is left out because it
            ' belongs to AccFourthClass.
            .Append("INSERT INTO AccItem(ItemID,ItemChineseName,ItemEnglishName,Notes,AccTorF,FourthClassID,DBalance,CBalance)")
            .Append(" VALUES (@ItemID,@ItemChineseName,@ItemEnglishName,@Notes,@AccTorF,@FourthClassID,@DBalance,@CBalance) ")
        End With

        Dim cmdMasterInsert As New SqlClient.SqlCommand(sbSql.ToString, cnNew)
        AddMasterParameters(cmdMasterInsert)
        'Define Insert command for master table
        Me.sdaMaster.InsertCommand = cmdMasterInsert

        ' Sql Delete for master data
        With sbSql
            .Remove(0, .Length)
            .Append("DELETE FROM AccItem Where ItemID=@ItemID")
        End With
        Dim cmdMasterDel As New SqlClient.SqlCommand(sbSql.ToString, cnNew)
        ' Rows to delete are found by their Original ItemID, the only version a deleted row still
        ' has.
        cmdMasterDel.Parameters.Add("@ItemID", SqlDbType.VarChar, 12, "ItemID")
        cmdMasterDel.Parameters("@ItemID").SourceVersion = DataRowVersion.Original

        Me.sdaMaster.DeleteCommand = cmdMasterDel

        With sbSql
            .Remove(0, .Length)
            .Append("UPDATE AccItem set ")
            ' ItemID is not in the SET list, so a changed item ID is not written: the row is found
            ' by @oldItemID (Original), and editing "11010001" to "11010002" leaves the stored key
            ' as "11010001".
            .Append("ItemChineseName=@ItemChineseName,ItemEnglishName=@ItemEnglishName,Notes=@Notes,AccTorF=@AccTorF,FourthClassID=@FourthClassID,DBalance=@DBalance,CBalance=@CBalance")
            .Append(" Where ItemID=@oldItemID")
        End With
        Dim cmdMasterUpdate As New SqlClient.SqlCommand(sbSql.ToString, cnNew)
        AddMasterParameters(cmdMasterUpdate)
        cmdMasterUpdate.Parameters.Add(New SqlClient.SqlParameter("@oldItemID", _
                                               SqlDbType.VarChar, 12, _
                                               ParameterDirection.Input, _
                                               False, _
                                               0, 0, _
                                               "ItemID", _
                                               DataRowVersion.Original, Nothing))
        Me.sdaMaster.UpdateCommand = cmdMasterUpdate

        'For detail part
        'Add new record
        With sbSql
            .Remove(0, .Length)
            .Append("INSERT INTO AccItemDetail(ItemID,DepNo,DBalance,CBalance,Notes)")
            .Append(" VALUES (@ItemID,@DepNo,@DBalance,@CBalance,@Notes) ")
        End With
        Dim cmdDetailInsert As New SqlClient.SqlCommand(sbSql.ToString, cnNew)
        AddDetailParameters(cmdDetailInsert)
        'Define Insert command for detail table
        Me.sdaDetail.InsertCommand = cmdDetailInsert

        ' Sql Delete for detail data
        With sbSql
            .Remove(0, .Length)
            ' A detail row is identified by ItemID and DepNo together, matched here on their
            ' Original values.
            .Append("DELETE FROM AccItemDetail Where ItemID=@ItemID and DepNo=@DepNo")
        End With
        Dim cmdDetailDel As New SqlClient.SqlCommand(sbSql.ToString, cnNew)
        cmdDetailDel.Parameters.Add("@ItemID", SqlDbType.VarChar, 12, "ItemID")
        cmdDetailDel.Parameters.Add("@DepNo", SqlDbType.VarChar, 10, "DepNo")
        cmdDetailDel.Parameters("@ItemID").SourceVersion = DataRowVersion.Original
        cmdDetailDel.Parameters("@DepNo").SourceVersion = DataRowVersion.Original
        Me.sdaDetail.DeleteCommand = cmdDetailDel

        With sbSql
            .Remove(0, .Length)
            .Append("UPDATE AccItemDetail set ")
            .Append("DBalance=@DBalance,CBalance=@CBalance,Notes=@Notes")
            ' Only balances and notes change; both key columns are matched on Original values, so
            ' moving a row to another item or department is not written.
            .Append(" Where ItemID=@oldItemID and DepNo=@oldDepNo")
        End With
        Dim cmdDetailUpdate As New SqlClient.SqlCommand(sbSql.ToString, cnNew)
        AddDetailParameters(cmdDetailUpdate)
        cmdDetailUpdate.Parameters.Add(New SqlClient.SqlParameter("@oldItemID", _
                                               SqlDbType.VarChar, 12, _
                                               ParameterDirection.Input, _
                                               False, _
                                               0, 0, _
                                               "ItemID", _
                                               DataRowVersion.Original, Nothing))
        cmdDetailUpdate.Parameters.Add(New SqlClient.SqlParameter("@oldDepNo", _
                                               SqlDbType.VarChar, 10, _
                                               ParameterDirection.Input, _
                                               False, _
                                               0, 0, _
                                               "DepNo", _
                                               DataRowVersion.Original, Nothing))
        Me.sdaDetail.UpdateCommand = cmdDetailUpdate

        'Close database connection
        cnNew.Close()

    End Sub

    ''' <summary>
    ''' Binds each item column to the DataRow column of the same name. The two balances use Decimal
    ''' with precision 28, scale 0 and the Current version. Shared by the master INSERT and UPDATE.
    ''' </summary>
    Protected Overrides Sub AddMasterParameters(ByVal cmd As SqlClient.SqlCommand)
        cmd.Parameters.Add(New SqlClient.SqlParameter("@ItemID", SqlDbType.VarChar, 12, "ItemID")) 'Item ID
        cmd.Parameters.Add(New SqlClient.SqlParameter("@ItemChineseName", SqlDbType.VarChar, 100, "ItemChineseName"))
        cmd.Parameters.Add(New SqlClient.SqlParameter("@ItemEnglishName", SqlDbType.VarChar, 100, "ItemEnglishName"))
        cmd.Parameters.Add(New SqlClient.SqlParameter("@Notes", SqlDbType.VarChar, 200, "Notes"))
        cmd.Parameters.Add(New SqlClient.SqlParameter("@AccTorF", SqlDbType.Bit, 1, "AccTorF"))
        cmd.Parameters.Add(New SqlClient.SqlParameter("@FourthClassID", SqlDbType.VarChar, 4, "FourthClassID"))
        cmd.Parameters.Add(New SqlClient.SqlParameter("@VoucherID", SqlDbType.VarChar, 12, "VoucherID"))
        cmd.Parameters.Add(New SqlClient.SqlParameter("@DBalance", _
                                          SqlDbType.Decimal, 13, _
                                          ParameterDirection.Input, _
                                          False, _
                                          28, 0, _
                                          "DBalance", _
                                          DataRowVersion.Current, Nothing))

        cmd.Parameters.Add(New SqlClient.SqlParameter("@CBalance", _
                                          SqlDbType.Decimal, 13, _
                                          ParameterDirection.Input, _
                                          False, _
                                          28, 0, _
                                          "CBalance", _
                                          DataRowVersion.Current, Nothing))
    End Sub

    ''' <summary>
    ''' Same binding for the detail columns, used by the detail INSERT and UPDATE; the UPDATE adds
    ''' its own Original-version key parameters afterwards.
    ''' </summary>
    Protected Overrides Sub AddDetailParameters(ByVal cmd As SqlClient.SqlCommand)
        cmd.Parameters.Add(New SqlClient.SqlParameter("@ItemID", SqlDbType.VarChar, 12, "ItemID")) 'Item ID
        cmd.Parameters.Add(New SqlClient.SqlParameter("@DepNo", SqlDbType.VarChar, 10, "DepNo"))
        cmd.Parameters.Add(New SqlClient.SqlParameter("@DBalance", _
                                         SqlDbType.Decimal, 13, _
                                         ParameterDirection.Input, _
                                         False, _
                                         28, 0, _
                                         "DBalance", _
                                         DataRowVersion.Current, Nothing))

        cmd.Parameters.Add(New SqlClient.SqlParameter("@CBalance", _
                                          SqlDbType.Decimal, 13, _
                                          ParameterDirection.Input, _
                                          False, _
                                          28, 0, _
                                          "CBalance", _
                                          DataRowVersion.Current, Nothing))
        cmd.Parameters.Add(New SqlClient.SqlParameter("@Notes", SqlDbType.VarChar, 200, "Notes"))
    End Sub

    ''' <summary>
    ''' Builds an untyped five-level hierarchy from AccFirstClass down through the second, third and
    ''' fourth class tables to AccItem, relating each level to the next on the parent's class ID.
    ''' Each table is filled by its own local adapter, so the sdaMaster declared below shadows the
    ''' field and leaves the editing adapter untouched.
    ''' </summary>
    Public Function GetTreeData() As DataSet

        Dim ds As New DataSet
        Dim sbSql As New StringBuilder

        'Define a master table
        'Open master table of tree
        sbSql.Remove(0, sbSql.Length)
        sbSql.Append("SELECT * FROM AccFirstClass ")
        sbSql.Append("ORDER BY FirstClassID;")

        Dim sdaFirst As New SqlClient.SqlDataAdapter(sbSql.ToString, ConnectionString)
        sdaFirst.Fill(ds, "AccFirstClass")

        sbSql.Remove(0, sbSql.Length)
        sbSql.Append("SELECT * FROM AccSecondClass ")
        sbSql.Append("ORDER BY SecondClassID;")

        Dim sdaSecond As New SqlClient.SqlDataAdapter(sbSql.ToString, ConnectionString)
        sdaSecond.Fill(ds, "AccSecondClass")

        sbSql.Remove(0, sbSql.Length)
        sbSql.Append("SELECT * FROM AccThirdClass ")
        sbSql.Append("ORDER BY ThirdClassID;")

        Dim sdaThird As New SqlClient.SqlDataAdapter(sbSql.ToString, ConnectionString)
        sdaThird.Fill(ds, "AccThirdClass")


        sbSql.Remove(0, sbSql.Length)
        sbSql.Append("SELECT * FROM AccFourthClass ")
        sbSql.Append("ORDER BY FourthClassID;")

        Dim sdaFourth As New SqlClient.SqlDataAdapter(sbSql.ToString, ConnectionString)
        sdaFourth.Fill(ds, "AccFourthClass")


        sbSql.Remove(0, sbSql.Length)
        sbSql.Append("select * from AccItem ")
        sbSql.Append("ORDER BY ItemID;")

        Dim sdaMaster As New SqlClient.SqlDataAdapter(sbSql.ToString, ConnectionString)
        sdaMaster.Fill(ds, MasterTableName)

        'Define a detail table
        'Open detail table

        Dim parentTable As DataTable = ds.Tables("AccFirstClass")
        Dim childTable As DataTable = ds.Tables("AccSecondClass")

        ' All five tables are already filled, so both sides of each relation have their columns;
        ' in this untyped DataSet a table has no columns until it is filled.
        Dim PKColumns As String = "FirstClassID"
        Dim relationName As String = "FirstSecondClass"

        'Add relation
        Dim dr As DataRelation = CreateDataRelation(parentTable, childTable, PKColumns, relationName)
        ds.Relations.Add(dr)
        sdaSecond.Fill(ds, "AccFirstClass.FirstSecondClass")



        parentTable = ds.Tables("AccSecondClass")
        childTable = ds.Tables("AccThirdClass")

        PKColumns = "SecondClassID"
        relationName = "SecondThirdClass"

        'Add relation
        dr = CreateDataRelation(parentTable, childTable, PKColumns, relationName)
        ds.Relations.Add(dr)
        sdaThird.Fill(ds, "AccSecondClass.SecondThirdClass")


        parentTable = ds.Tables("AccThirdClass")
        childTable = ds.Tables("AccFourthClass")

        PKColumns = "ThirdClassID"
        relationName = "ThirdFourthClass"

        'Add relation
        dr = CreateDataRelation(parentTable, childTable, PKColumns, relationName)
        ds.Relations.Add(dr)
        sdaFourth.Fill(ds, "AccThirdClass.ThirdFourthClass")

        parentTable = ds.Tables("AccFourthClass")
        childTable = ds.Tables(MasterTableName)

        PKColumns = "FourthClassID"
        relationName = "FourthItem"

        'Add relation
        dr = CreateDataRelation(parentTable, childTable, PKColumns, relationName)
        ds.Relations.Add(dr)
        sdaMaster.Fill(ds, "AccFourthClass.FourthItem")

        Return ds

    End Function

    ''' <summary>
    ''' Picks the query by report name and fills one table named after its source. "BAS120" lists
    ''' items in the ItemID range, and "BAS121" and "BAS122" list detail rows within both ranges.
    ''' Any other name leaves sdaRPTAction as Nothing, so the Fill call throws.
    ''' </summary>
    Public Function CreateDataSet_RPT(ByVal strReportName As String) As DataSet

        Dim cDS As New DataSet
        Dim sbSql As New StringBuilder()
        Dim sdaRPTAction As SqlClient.SqlDataAdapter = Nothing
        Dim strTableName As String = ""
        Select Case strReportName
            Case "BAS120" 'Get data of item list report
                strTableName = MasterTableName
                With sbSql
                    ' Items with no matching fourth class still appear, with a null class name,
                    ' because of the LEFT OUTER JOIN.
                    .Append("select AccItem.*,AccFourthClass.FourthClassChineseName from AccItem")
                    .Append(" LEFT OUTER JOIN AccFourthClass ON AccItem.FourthClassID=AccFourthClass.FourthClassID")
                    .Append(" WHERE ItemID >=@BegID And ItemID <=@EndID ")
                    .Append(" ORDER BY ItemID")
                End With
                sdaRPTAction = New SqlClient.SqlDataAdapter(sbSql.ToString, Me.ConnectionString)
                With sdaRPTAction.SelectCommand.Parameters
                    .Add("@BegID", SqlDbType.VarChar, 12).Value = Me.mStrBegID
                    .Add("@EndID", SqlDbType.VarChar, 12).Value = Me.mStrEndID
                End With

            Case "BAS121", "BAS122" 'Get data of item detail report
                strTableName = DetailTableName
                With sbSql
                    .Append("SELECT AccItemDetail.*,Department.DepName,AccItem.ItemChineseName FROM AccItemDetail ")
                    ' The INNER JOIN keeps only detail rows whose ItemID exists in AccItem, while
                    ' the LEFT JOIN to Department also keeps rows with an unknown DepNo.
                    .Append(" INNER JOIN AccItem ON AccItemDetail.ItemID = AccItem.ItemID ")
                    .Append(" LEFT  OUTER JOIN Department ON AccItemDetail.DepNo = Department.DepNo ")
                    .Append(" WHERE AccItemDetail.ItemID >=@BegID And AccItemDetail.ItemID <=@EndID ")
                    .Append(" And AccItemDetail.DepNo >=@BegNo And AccItemDetail.DepNo <=@EndNo ")

                    ' Both reports return the same rows: BAS121 orders them by item then
                    ' department, and BAS122 by department then item.
                    If strReportName = "BAS121" Then
                        .Append(" ORDER BY AccItemDetail.ItemID,AccItemDetail.DepNo ")
                    Else
                        .Append(" ORDER BY AccItemDetail.DepNo,AccItemDetail.ItemID ")
                    End If

                End With
                sdaRPTAction = New SqlClient.SqlDataAdapter(sbSql.ToString, Me.ConnectionString)
                With sdaRPTAction.SelectCommand.Parameters
                    .Add("@BegID", SqlDbType.VarChar, 12).Value = Me.mStrBegID
                    .Add("@EndID", SqlDbType.VarChar, 12).Value = Me.mStrEndID
                    .Add("@BegNo", SqlDbType.VarChar, 10).Value = Me.mStrBegNo
                    .Add("@EndNo", SqlDbType.VarChar, 10).Value = Me.mStrEndNo
                End With
        End Select

        sdaRPTAction.Fill(cDS, strTableName)
        Return cDS

    End Function

    ' Get item id
    Public Function AddItemID(ByVal strCriterial As String) As String

        ' Returns the next item ID by passing the highest ItemID to Utility.AutoIncreseNo,
        ' searching all items or only those whose FourthClassID starts with the criterion. Without
        ' such an ID it falls back to "0001", or to the criterion passed through
        ' Utility.FullString with 8. This local Utility shadows the field.
        Dim objUti As New Utility
        ' Define and create new object for database connection
        Dim cnConnect As New SqlClient.SqlConnection(Me.ConnectionString)
        ' Declare variable
        Dim sbSql As New System.Text.StringBuilder

        Dim cmdAdd As SqlClient.SqlCommand
        Dim drAdd As SqlClient.SqlDataReader
        Dim strItemID As String = ""

        sbSql.Remove(0, sbSql.Length)
        sbSql.Append("SELECT MAX(ItemID) AS MaxID  From AccItem  ")

        ' Trimmed once here, so the query and the fallback both use the trimmed value.
        strCriterial = strCriterial.Trim
        If strCriterial <> "" Then
            ' Only the length goes into the SQL text, and the criterion itself is a parameter: "
            ' 1101 " gives LEFT(FourthClassID,4)=@Criterial with @Criterial = "1101".
            sbSql.Append("WHERE LEFT(FourthClassID," & strCriterial.Length.ToString & ")=@Criterial")
        End If

        Try

            'Open sql connection
            cnConnect.Open()
            cmdAdd = New SqlClient.SqlCommand(sbSql.ToString, cnConnect)
            If strCriterial <> "" Then
                cmdAdd.Parameters.Add("@Criterial", SqlDbType.VarChar, strCriterial.Length).Value = strCriterial
            End If
            ' Get data by reader
            drAdd = cmdAdd.ExecuteReader(CommandBehavior.CloseConnection)
            If drAdd.Read Then
                ' MAX over no matching rows still returns one row holding NULL, so Read succeeds
                ' but strItemID stays empty and the fallback below applies.
                If Not drAdd("MaxID") Is System.DBNull.Value Then
                    strItemID = CStr(drAdd("MaxID")).Trim
                    strItemID = objUti.AutoIncreseNo(strItemID)
                End If
            End If
            drAdd.Close()
        Catch ex As Exception
            SetErrorMsg(ex.Message)
        Finally
            cnConnect.Close()
        End Try
        ' Also reached when an exception occurred before strItemID was set; the error is only
        ' recorded, so the caller still receives a fallback ID.
        If strItemID = "" Then
            If strCriterial = "" Then
                ' No criterion and no existing item ID, so numbering starts at "0001".
                strItemID = "0001"
            Else
                strItemID = strCriterial
                strItemID = objUti.FullString(strItemID, 8)
            End If
        End If
        Return strItemID
    End Function


    ''' <summary>
    ''' Adds and modifies go through UpdateDataSet, which sends master changes first so that new
    ''' items exist before their detail rows.
    ''' </summary>
    Protected Overrides Function RunAddData(ByRef inDS As DataSet) As Boolean
        Dim bolTmp As Boolean
        Try
            bolTmp = UpdateDataSet(inDS)
        Catch ex As Exception
            SetErrorMsg(ex.Message)
            bolTmp = False
        End Try
        Return bolTmp
    End Function

    ''' <summary>
    ''' Deletes reverse the UpdateDataSet order: detail rows are sent before master rows, so an
    ''' item's department rows are removed before the item. All pending changes in each table are
    ''' sent, not only deletions.
    ''' </summary>
    Protected Overrides Function RunDeleteData(ByRef inDS As DataSet) As Boolean
        Try
            'Delete all child data under parent data
            If Not (inDS.Tables(DetailTableName).GetChanges Is Nothing) Then
                ' The two Update calls are separate, so if the master step throws, detail changes
                ' already sent stay applied and False is returned.
                sdaDetail.Update(inDS, DetailTableName)
            End If

            'Delete parent data
            If Not (inDS.Tables(MasterTableName).GetChanges Is Nothing) Then
                sdaMaster.Update(inDS, MasterTableName)
            End If
        Catch ex As Exception
            SetErrorMsg(ex.Message)
            Return False
        End Try

        Return True
    End Function

    Protected Overrides Function RunModifyData(ByRef inDS As DataSet) As Boolean
        Dim bolTmp As Boolean
        Try
            bolTmp = UpdateDataSet(inDS)
        Catch ex As Exception
            SetErrorMsg(ex.Message)
            bolTmp = False
        End Try
        Return bolTmp
    End Function

#End Region

#Region "Update DataBase"
    ''' <summary>
    ''' Uses sdaMaster and sdaDetail directly, so CreateDataSet must have run. When GetChanges
    ''' returns Nothing the table has no pending changes and its Update is skipped. When inDS is
    ''' Nothing the function ends without a value and returns False.
    ''' </summary>
    Protected Overrides Function UpdateDataSet(ByRef inDS As DataSet) As Boolean

        If Not (inDS Is Nothing) Then
            Try
                ' Master goes first; if an item and its detail rows are both deleted, this order
                ' would send the item delete first, which is why RunDeleteData keeps its own
                ' order.
                If Not (inDS.Tables(MasterTableName).GetChanges Is Nothing) Then
                    sdaMaster.Update(inDS, MasterTableName)
                End If


                If Not (inDS.Tables(DetailTableName).GetChanges Is Nothing) Then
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
    ''' Saves only the AccItem table and returns True only when at least one row was affected. A
    ''' missing table or zero affected rows gives False. An exception is recorded through
    ''' SetErrorMsg and also gives False, because UpdateMaster is never assigned on that path.
    ''' </summary>
    Public Function UpdateMaster(ByRef inDS As DataSet) As Boolean

        Dim intCount As Integer

        Try
            Dim dtbTmp As DataTable = inDS.Tables(MasterTableName)
            If Not dtbTmp Is Nothing Then
                intCount = sdaMaster.Update(dtbTmp)
            End If

            UpdateMaster = (intCount > 0)
        Catch ex As Exception
            SetErrorMsg(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Delegates the check for xValue in AccItem to Utility.RunCheckDuplicate.
    ''' </summary>
    Public Overrides Function CheckDuplicate(ByVal xValue As String) As Boolean
        Return objUti.RunCheckDuplicate(MasterTableName, xValue)
    End Function
#End Region

End Class
